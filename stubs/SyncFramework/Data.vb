' Stand-in for Microsoft Sync Framework 2.1 (Microsoft.Synchronization.Data and .Data.SqlServer).
' SqlSyncProvider stands in for the database sync engine: it opens its connection, reports each table
' of its scope and moves no rows. Scopes are rows of a table scope_info(scope_name, table_name).
Imports Microsoft.Synchronization

Namespace Microsoft.Synchronization.Data

    Public Enum DbSyncStage
        ReadingSchema
        SelectingChanges
        ApplyingInserts
        ApplyingUpdates
        ApplyingDeletes
    End Enum

    <Serializable> Public Class DbSyncTableProgress
        Public Sub New(tableName As String)
            Me.TableName = tableName
        End Sub
        Public Property TableName As String
        Public Property Inserts As Integer
        Public Property Updates As Integer
        Public Property Deletes As Integer
        Public Property ChangesApplied As Integer
        Public Property TotalChanges As Integer
    End Class

    Public Class DbSyncProgressEventArgs
        Inherits EventArgs
        Public Sub New(stage As DbSyncStage, tableProgress As DbSyncTableProgress)
            Me.Stage = stage
            Me.TableProgress = tableProgress
        End Sub
        Public ReadOnly Property Stage As DbSyncStage
        Public ReadOnly Property TableProgress As DbSyncTableProgress
    End Class

    <Serializable> Public Class DbSyncContext
    End Class

    <Serializable> Public Class DbSyncScopeProgress
    End Class

    <Serializable> Public Class SyncSchema
    End Class

    <Serializable> Public Class DbSyncColumnDescription
    End Class

    <Serializable> Public Class DbSyncForeignKeyConstraint
    End Class

    <Serializable> Public Class DbSyncTableDescription
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
        Public Property GlobalName As String
    End Class

    <Serializable> Public Class DbSyncScopeDescription
        Public Sub New(scopeName As String)
            Me.ScopeName = scopeName
        End Sub
        Public Property ScopeName As String
        Public ReadOnly Property Tables As New List(Of DbSyncTableDescription)
    End Class

    Public MustInherit Class RelationalSyncProvider
        Inherits KnowledgeSyncProvider
        Public Property ScopeName As String
        Public Property Connection As IDbConnection
        Public Property MemoryDataCacheSize As UInteger
        Public Property BatchingDirectory As String
        Public Property CleanupBatchingDirectory As Boolean
        Public Event SyncProgress As EventHandler(Of DbSyncProgressEventArgs)

        Protected Sub OnSyncProgress(e As DbSyncProgressEventArgs)
            RaiseEvent SyncProgress(Me, e)
        End Sub
    End Class

End Namespace

Namespace Microsoft.Synchronization.Data.SqlServer

    Friend Module ScopeInfo
        ''' <summary>The tables of a scope in scope_info; none where the table does not exist.</summary>
        Function TablesOf(scopeName As String, connection As SqlConnection) As List(Of String)
            Dim tables As New List(Of String)
            Dim opened = connection.State <> ConnectionState.Open
            If opened Then connection.Open()
            Try
                Using cmd As New SqlCommand("SELECT table_name FROM scope_info WHERE scope_name = @scope", connection)
                    cmd.Parameters.AddWithValue("@scope", scopeName)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            tables.Add(reader.GetString(0))
                        End While
                    End Using
                End Using
            Catch ex As SqlException When ex.Number = 208 ' Invalid object name: no scope_info yet
            Finally
                If opened Then connection.Close()
            End Try
            Return tables
        End Function
    End Module

    Public Class SqlSyncProvider
        Inherits RelationalSyncProvider

        Private _tables As List(Of String)

        Public Sub New(scopeName As String, connection As SqlConnection)
            Me.ScopeName = scopeName
            Me.Connection = connection
        End Sub

        Public Overrides ReadOnly Property IdFormats As SyncIdFormatGroup = New SyncIdFormatGroup()

        Public Overrides Sub BeginSession(position As SyncProviderPosition, syncSessionContext As SyncSessionContext)
            If Connection.State <> ConnectionState.Open Then Connection.Open()
            _tables = TablesOf(ScopeName, Connection)
            ' An unprovisioned scope throws InvalidOperationException here, where the real
            ' provider throws DbNotProvisionedException.
            If _tables.Count = 0 Then Throw New InvalidOperationException($"The scope '{ScopeName}' is not provisioned in database '{Connection.Database}'.")
        End Sub

        Public Overrides Sub EndSession(syncSessionContext As SyncSessionContext)
            Connection.Close()
        End Sub

        Public Overrides Sub GetSyncBatchParameters(ByRef batchSize As UInteger, ByRef knowledge As SyncKnowledge)
            batchSize = MemoryDataCacheSize
            ' The knowledge is always new and empty, where the real provider returns the knowledge
            ' it has stored for the scope.
            knowledge = New SyncKnowledge()
        End Sub

        Public Overrides Function GetChangeBatch(batchSize As UInteger, destinationKnowledge As SyncKnowledge, ByRef changeDataRetriever As Object) As ChangeBatch
            For Each table In _tables
                OnSyncProgress(New DbSyncProgressEventArgs(DbSyncStage.SelectingChanges, New DbSyncTableProgress(table)))
            Next
            ' No rows move, so there is no change data to retrieve.
            changeDataRetriever = Nothing
            Return New ChangeBatch()
        End Function

        ''' <summary>
        ''' The body is empty, so nothing is applied and the statistics stay at zero, unlike the
        ''' real provider, which writes the incoming changes.
        ''' </summary>
        Public Overrides Sub ProcessChangeBatch(resolutionPolicy As ConflictResolutionPolicy, sourceChanges As ChangeBatch, changeDataRetriever As Object, syncCallbacks As SyncCallbacks, sessionStatistics As SyncSessionStatistics)
        End Sub
    End Class

    Public Class SqlSyncScopeProvisioning
        Private _description As DbSyncScopeDescription

        Public Property ObjectSchema As String

        Public Function ScopeExists(scopeName As String, connection As SqlConnection) As Boolean
            Return TablesOf(scopeName, connection).Count > 0
        End Function

        Public Sub PopulateFromScopeDescription(scopeDescription As DbSyncScopeDescription)
            _description = scopeDescription
        End Sub

        ''' <summary>
        ''' Only rows of scope_info are written. The real Apply also makes tracking tables, triggers
        ''' and stored procedures for each table, in ObjectSchema where it is set, which is ignored
        ''' here.
        ''' </summary>
        Public Sub Apply(connection As SqlConnection)
            Dim opened = connection.State <> ConnectionState.Open
            If opened Then connection.Open()
            Try
                Using cmd As New SqlCommand("CREATE TABLE scope_info(scope_name nvarchar(100) NOT NULL, table_name nvarchar(100) NOT NULL)", connection)
                    Try
                        cmd.ExecuteNonQuery()
                    Catch ex As SqlException When ex.Number = 2714 ' already there
                    End Try
                    cmd.CommandText = "INSERT INTO scope_info(scope_name, table_name) VALUES(@scope, @table)"
                    cmd.Parameters.AddWithValue("@scope", _description.ScopeName)
                    Dim table = cmd.Parameters.Add("@table", SqlDbType.NVarChar, 100)
                    For Each description In _description.Tables
                        table.Value = description.GlobalName
                        cmd.ExecuteNonQuery()
                    Next
                End Using
            Finally
                If opened Then connection.Close()
            End Try
        End Sub
    End Class

    Public NotInheritable Class SqlSyncDescriptionBuilder
        Public Shared Function GetDescriptionForScope(scopeName As String, connection As SqlConnection) As DbSyncScopeDescription
            Dim tables = TablesOf(scopeName, connection)
            If tables.Count = 0 Then Throw New ArgumentException($"The scope '{scopeName}' does not exist in database '{connection.Database}'.")
            Dim description As New DbSyncScopeDescription(scopeName)
            ' The table descriptions carry only names. The real builder also fills in each table's
            ' columns.
            description.Tables.AddRange(tables.Select(Function(t) New DbSyncTableDescription(t)))
            Return description
        End Function
    End Class

End Namespace
