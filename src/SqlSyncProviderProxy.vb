Imports Microsoft.Synchronization
Imports Microsoft.Synchronization.Data
Imports vellaLix.MPPresenter
Imports MPSync.SyncService

''' <summary>
''' The remote side of a WEB sync: a provider that forwards each session call to the web sync
''' service through SqlSyncContractClient, whose endpoint is set in app.config. The service is told
''' the scope and network database when the proxy is made.
''' </summary>
Public Class SqlSyncProviderProxy
    Inherits KnowledgeSyncProvider

    Private ReadOnly _client As New SqlSyncContractClient()
    Private ReadOnly _timeZone As String
    ''' <summary>
    ''' True only once Initialize has succeeded. Otherwise CloseProxy skips the service cleanup.
    ''' </summary>
    Private _initialized As Boolean

    Public Sub New(scopeName As String, connectionString As String, timeZone As String, settings As MPSettings)
        ' The time zone is only kept here. It reaches the service only when SetClientTimeZone is
        ' called.
        _timeZone = timeZone
        Try
            _client.Initialize(scopeName, connectionString)
            _initialized = True
        Catch ex As Exception
            ' A service that can't be reached fails again on the first call made through the proxy,
            ' which reports it.
        End Try
    End Sub

    Public Sub SetClientTimeZone()
        _client.SetClientTimeZone(_timeZone)
    End Sub

    ''' <summary>
    ''' Cleanup is sent to the service before the channel closes. If either call throws, Abort tears
    ''' the channel down instead, because a WCF client whose close failed can't be closed again.
    ''' </summary>
    Public Sub CloseProxy()
        If Not _initialized Then Return
        Try
            _client.Cleanup()
            _client.Close()
        Catch ex As Exception
            _client.Abort()
        End Try
    End Sub

    ''' <summary>
    ''' This property and the counts below make a service call on every read. Nothing is cached, so
    ''' two reads cost two round trips.
    ''' </summary>
    Public ReadOnly Property LastAppointmentUpdate As Date
        Get
            Return _client.LastAppointmentUpdate()
        End Get
    End Property

    Public ReadOnly Property AppointmentCount As Integer
        Get
            Return _client.AppointmentCount()
        End Get
    End Property

    Public ReadOnly Property NotesCount As Integer
        Get
            Return _client.NotesCount()
        End Get
    End Property

    Public ReadOnly Property NetworkDBVersion As Integer
        Get
            Return _client.NetworkDBVersion()
        End Get
    End Property

    Public ReadOnly Property NetworkDBVersionV5 As Integer
        Get
            Return _client.NetworkDBVersionV5()
        End Get
    End Property

    Public Function GetScopeDescription(scope As String) As DbSyncScopeDescription
        Return _client.GetScopeDescription(scope)
    End Function

    ''' <summary>
    ''' The initializer runs once, so every read gives the same empty SyncIdFormatGroup.
    ''' </summary>
    Public Overrides ReadOnly Property IdFormats As SyncIdFormatGroup = New SyncIdFormatGroup()

    ''' <summary>
    ''' Only the position is sent, and the session context stays on this side.
    ''' </summary>
    Public Overrides Sub BeginSession(position As SyncProviderPosition, syncSessionContext As SyncSessionContext)
        _client.BeginSession(position)
    End Sub

    ''' <summary>
    ''' One service call yields both ByRef results that the sync orchestrator reads: the batch size
    ''' and the destination's knowledge.
    ''' </summary>
    Public Overrides Sub GetSyncBatchParameters(ByRef batchSize As UInteger, ByRef knowledge As SyncKnowledge)
        Dim parameters = _client.GetKnowledge()
        batchSize = parameters.BatchSize
        knowledge = parameters.DestinationKnowledge
    End Sub

    ''' <summary>
    ''' The retriever comes back with the batch so that the orchestrator can pass it to the other
    ''' provider's ProcessChangeBatch.
    ''' </summary>
    Public Overrides Function GetChangeBatch(batchSize As UInteger, destinationKnowledge As SyncKnowledge, ByRef changeDataRetriever As Object) As ChangeBatch
        Dim changes = _client.GetChanges(batchSize, destinationKnowledge)
        changeDataRetriever = changes.DataRetriever
        Return changes.ChangeBatch
    End Function

    ''' <summary>
    ''' The service applies the changes. syncCallbacks is not forwarded, and only the applied and
    ''' failed counts are copied into the session statistics.
    ''' </summary>
    Public Overrides Sub ProcessChangeBatch(resolutionPolicy As ConflictResolutionPolicy, sourceChanges As ChangeBatch, changeDataRetriever As Object, syncCallbacks As SyncCallbacks, sessionStatistics As SyncSessionStatistics)
        Dim applied = _client.ApplyChanges(resolutionPolicy, sourceChanges, changeDataRetriever)
        sessionStatistics.ChangesApplied = applied.ChangesApplied
        sessionStatistics.ChangesFailed = applied.ChangesFailed
    End Sub

    ''' <summary>
    ''' Ends the service session but leaves the channel open, so CloseProxy still has to be called.
    ''' </summary>
    Public Overrides Sub EndSession(syncSessionContext As SyncSessionContext)
        _client.EndSession()
    End Sub

End Class
