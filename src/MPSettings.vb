Namespace Global.vellaLix.MPPresenter

    ''' <summary>
    ''' The program's settings. Serialiser stores them whole; VistaTools writes and reads them as
    ''' "Name|value" lines, so every property can be set from its text.
    ''' </summary>
    <Serializable()>
    Public Class MPSettings
        Public Property ApptCheckFreq As Integer
        Public Property DailyDocSyncTimeHour As Integer
        Public Property DailyDocSyncTimeMinute As Integer
        Public Property Domain As String = ""
        Public Property FileUploadOnly As Boolean
        Public Property LocalDBName As String = ""
        Public Property LocalDBPassword As String = ""
        Public Property LocalDBUsername As String = ""
        Public Property LocalDocumentFolder As String = ""
        Public Property LocalSQLServer As String = ""
        Public Property NetworkDBName As String = ""
        Public Property NetworkDBPassword As String = ""
        Public Property NetworkDBUsername As String = ""
        Public Property NetworkSQLServer As String = ""
        Public Property RemoteDocumentPath As String = ""
        Public Property SyncLog As String = ""
        Public Property SyncP As String = ""
        Public Property SyncTransport As String = ""
        Public Property SyncU As String = ""
        Public Property UsePersonalClientLayout As Integer
        Public Property VerboseLogging As Boolean
    End Class

End Namespace
