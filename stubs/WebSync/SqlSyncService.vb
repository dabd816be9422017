' Stand-in for the practice's web sync service: one instance a client session.
Imports System.ServiceModel
Imports Microsoft.Synchronization
Imports Microsoft.Synchronization.Data
Imports Microsoft.Synchronization.Data.SqlServer
Imports MPSync.SyncService

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerSession, IncludeExceptionDetailInFaults:=True)>
Public Class SqlSyncService
    Implements ISqlSyncContract

    Private _scopeName As String
    Private _connectionString As String
    Private _provider As SqlSyncProvider
    Private _clientTimeZone As TimeZoneInfo

    Public Sub Initialize(scopeName As String, hostName As String) Implements ISqlSyncContract.Initialize
        _scopeName = scopeName
        _connectionString = hostName
        _provider = New SqlSyncProvider(scopeName, New SqlConnection(hostName))
    End Sub

    Private Function Scalar(sql As String) As Object
        Using connection As New SqlConnection(_connectionString), cmd As New SqlCommand(sql, connection)
            connection.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>An empty table has no last update: Date.MinValue.</summary>
    Private Function LastUpdate(sql As String) As Date
        Dim value = Scalar(sql)
        Return If(IsDBNull(value), Date.MinValue, value)
    End Function

    Public Function LastAppointmentUpdate() As Date Implements ISqlSyncContract.LastAppointmentUpdate
        Return LastUpdate("SELECT MAX(AppointmentLastUpdated) FROM Appointments")
    End Function

    Public Function LastNotesUpdate() As Date Implements ISqlSyncContract.LastNotesUpdate
        Return LastUpdate("SELECT MAX(NoteLastUpdated) FROM Notes")
    End Function

    Public Function AppointmentCount() As Integer Implements ISqlSyncContract.AppointmentCount
        Return Scalar("SELECT COUNT(*) FROM Appointments")
    End Function

    Public Function NotesCount() As Integer Implements ISqlSyncContract.NotesCount
        Return Scalar("SELECT COUNT(*) FROM Notes")
    End Function

    Public Function NetworkDBVersion() As Integer Implements ISqlSyncContract.NetworkDBVersion
        Return Scalar("SELECT DBVersion FROM Version")
    End Function

    Public Function NetworkDBVersionV5() As Integer Implements ISqlSyncContract.NetworkDBVersionV5
        Return Scalar("SELECT DBVersionV5 FROM Version")
    End Function

    Public Sub SetClientTimeZone(tzi As String) Implements ISqlSyncContract.SetClientTimeZone
        _clientTimeZone = TimeZoneInfo.FromSerializedString(tzi)
    End Sub

    Public Function GetScopeDescription(scope As String) As DbSyncScopeDescription Implements ISqlSyncContract.GetScopeDescription
        Return SqlSyncDescriptionBuilder.GetDescriptionForScope(scope, New SqlConnection(_connectionString))
    End Function

    Public Function NeedsScope() As Boolean Implements ISqlSyncContract.NeedsScope
        Return Not New SqlSyncScopeProvisioning().ScopeExists(_scopeName, New SqlConnection(_connectionString))
    End Function

    Public Sub CreateScopeDescription(scopeDescription As DbSyncScopeDescription) Implements ISqlSyncContract.CreateScopeDescription
        Dim provisioning As New SqlSyncScopeProvisioning()
        provisioning.PopulateFromScopeDescription(scopeDescription)
        provisioning.Apply(New SqlConnection(_connectionString))
    End Sub

    Public Sub BeginSession(position As SyncProviderPosition) Implements ISqlSyncContract.BeginSession
        _provider.BeginSession(position, New SyncSessionContext())
    End Sub

    Public Function GetKnowledge() As SyncBatchParameters Implements ISqlSyncContract.GetKnowledge
        Dim batchSize As UInteger
        Dim knowledge As SyncKnowledge = Nothing
        _provider.GetSyncBatchParameters(batchSize, knowledge)
        Return New SyncBatchParameters() With {.BatchSize = batchSize, .DestinationKnowledge = knowledge}
    End Function

    Public Function GetChanges(batchSize As UInteger, destinationKnowledge As SyncKnowledge) As GetChangesParameters Implements ISqlSyncContract.GetChanges
        Dim retriever As Object = Nothing
        Dim changes = _provider.GetChangeBatch(batchSize, destinationKnowledge, retriever)
        Return New GetChangesParameters() With {.ChangeBatch = changes, .DataRetriever = retriever}
    End Function

    Public Function ApplyChanges(resolutionPolicy As ConflictResolutionPolicy, sourceChanges As ChangeBatch, changeData As Object) As SyncSessionStatistics Implements ISqlSyncContract.ApplyChanges
        Dim statistics As New SyncSessionStatistics()
        _provider.ProcessChangeBatch(resolutionPolicy, sourceChanges, changeData, New SyncCallbacks(), statistics)
        Return statistics
    End Function

    Public Sub EndSession() Implements ISqlSyncContract.EndSession
        _provider.EndSession(New SyncSessionContext())
    End Sub

    Public Sub Cleanup() Implements ISqlSyncContract.Cleanup
    End Sub

    Public Function HasUploadedBatchFile(batchFileid As String, remotePeerId As String) As Boolean Implements ISqlSyncContract.HasUploadedBatchFile
        Return File.Exists(Path.Combine(BatchFolder, batchFileid))
    End Function

    Public Sub UploadBatchFile(batchFileid As String, batchFile As Byte(), remotePeerId As String) Implements ISqlSyncContract.UploadBatchFile
        File.WriteAllBytes(Path.Combine(BatchFolder, batchFileid), batchFile)
    End Sub

    Public Function DownloadBatchFile(batchFileId As String) As Byte() Implements ISqlSyncContract.DownloadBatchFile
        Return File.ReadAllBytes(Path.Combine(BatchFolder, batchFileId))
    End Function

End Class
