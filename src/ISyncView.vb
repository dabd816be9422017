' Lets sync code push status text and completion results to a view, read its settings and online
' state, and keep next-run times.
Imports vellaLix.MPPresenter

Public Interface ISyncView
    Sub UpdateUI(ByVal message As String)
    Sub SyncCompleted()

    Sub UpdateSyncUI(ByVal SyncRequired As Boolean)
    ReadOnly Property Settings() As MPSettings
    Property NextApptCheckStartTime() As DateTime
    Property NextFullSyncStartTime() As DateTime
    Property SyncInProgress() As Boolean
    ReadOnly Property IsOnline() As Boolean
    Sub FileSyncCompleted(ByVal message As String, ByVal success As Boolean)
End Interface
