Imports vellaLix.MPPresenter

''' <summary>Every test class is in this collection, so tests run one at a time with the stand-ins up.</summary>
<CollectionDefinition("StandIns")>
Public Class StandInsCollection
    Implements ICollectionFixture(Of StandInsCollection), IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        StandIns.Stop()
    End Sub
End Class

''' <summary>
''' Starts the SQL Server and web sync service stand-ins once for all tests, and makes the settings,
''' folders and data that a test needs.
''' </summary>
Public Module StandIns

    Public Const SqlServer = "127.0.0.1,14331"
    ''' <summary>
    ''' The process id in the folder name keeps data and logs of separate test runs apart.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "MPSync.Tests." & Process.GetCurrentProcess().Id)
    ''' <summary>
    ''' Climbs four folders up from the test binary's folder to the folder that holds src and stubs.
    ''' </summary>
    Private ReadOnly Repo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Private _sqlServer As Process
    Private _webSync As Process
    ''' <summary>
    ''' Numbers each NewSettings call and gives it its own catalog and folder, for example Local3
    ''' and case3 on the third call.
    ''' </summary>
    Private _count As Integer

    Public Sub Start()
        ' Start returns at once after the first launch, so every NewSettings call may call it.
        If _sqlServer IsNot Nothing Then Return
        _sqlServer = Run("SqlServer", "14331", Path.Combine(Root, "data"), Path.Combine(Repo, "src", "schema.sql"))
        StartWebSync()
    End Sub

    Public Sub [Stop]()
        If _sqlServer Is Nothing Then Return
        _sqlServer.Kill()
        StopWebSync()
    End Sub

    Public Sub StartWebSync()
        _webSync = Run("WebSync", "net.tcp://127.0.0.1:8733/SyncService", Path.Combine(Root, "batches"))
    End Sub

    Public Sub StopWebSync()
        _webSync.Kill()
        _webSync.WaitForExit()
    End Sub

    ''' <summary>Starts a stand-in and waits for the line that says it listens.</summary>
    Private Function Run(name As String, ParamArray args As String()) As Process
        Dim exe = Path.Combine(Repo, "stubs", name, "bin", "Debug", "net48", name & ".exe")
        Dim p = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {String.Join(" ", args.Select(Function(a) $"""{a}"""))}") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        p.StandardOutput.ReadLine()
        Return p
    End Function

    ''' <summary>Settings of a fresh local catalog beside the network catalog MPNetwork, with their own folders.</summary>
    Public Function NewSettings(Optional transport As String = "LAN") As MPSettings
        Start()
        _count += 1
        Dim folder = Path.Combine(Root, "case" & _count)
        ' CreateDirectory also makes intermediate folders, so "local/documents" creates both local
        ' and its documents folder.
        For Each subFolder In {"logs", "local/documents", "network/documents"}
            Directory.CreateDirectory(Path.Combine(folder, subFolder))
        Next
        ' Both sides use the same server and login and differ only by catalog. MPNetwork is shared
        ' by all tests, so a test that relies on its rows writes them first with Book.
        Return New MPSettings With {
            .SyncTransport = transport, .ApptCheckFreq = 300, .DailyDocSyncTimeHour = 25,
            .LocalSQLServer = SqlServer, .LocalDBName = "Local" & _count, .LocalDBUsername = "sa", .LocalDBPassword = "pw",
            .NetworkSQLServer = SqlServer, .NetworkDBName = "MPNetwork", .NetworkDBUsername = "sa", .NetworkDBPassword = "pw",
            .SyncLog = Path.Combine(folder, "logs"), .LocalDocumentFolder = Path.Combine(folder, "local"),
            .RemoteDocumentPath = Path.Combine(folder, "network"), .UsePersonalClientLayout = 1}
    End Function

    ''' <summary>Runs SQL on a catalog of the SQL Server stand-in; values are @p0, @p1, ...</summary>
    Public Function Sql(catalog As String, text As String, ParamArray values As Object()) As Object
        ' Uses the same sa login as NewSettings, with the catalog chosen per call.
        Using connection As New SqlConnection($"Data Source={SqlServer};Initial Catalog={catalog};User ID=sa;Password=pw"), cmd As New SqlCommand(text, connection)
            For i = 0 To values.Length - 1
                ' Values are positional, so values(0) binds to @p0 and values(1) to @p1.
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            connection.Open()
            ' ExecuteScalar returns the first column of the first row. Callers use it both for
            ' COUNT queries and for plain statements whose result they ignore.
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Appointments and notes of a catalog, replaced by the given numbers of rows.</summary>
    Public Sub Book(catalog As String, appointments As Integer, notes As Integer, lastUpdate As Date)
        ' Clearing both tables first makes the counts equal the arguments. Rows are numbered from
        ' 1, so Book(c, 3, 2, t) leaves appointment IDs 1 to 3 and note IDs 1 to 2.
        Sql(catalog, "DELETE FROM Appointments; DELETE FROM Notes")
        For i = 1 To appointments
            Sql(catalog, "INSERT INTO Appointments(AppointmentID, AppointmentLastUpdated) VALUES(@p0, @p1)", i, lastUpdate)
        Next
        For i = 1 To notes
            Sql(catalog, "INSERT INTO Notes(NoteID, NoteLastUpdated) VALUES(@p0, @p1)", i, lastUpdate)
        Next
    End Sub

    Public Function LogText(settings As MPSettings, name As String) As String
        ' The log file name is the given name, an underscore, today's date as yyyy-MM-dd and
        ' ".txt", inside SyncLog.
        Return File.ReadAllText(Path.Combine(settings.SyncLog, $"{name}_{Format(Today, "yyyy-MM-dd")}.txt"))
    End Function

End Module

''' <summary>A view that records what MPSync tells it.</summary>
Public Class TestView
    Implements ISyncView

    ''' <summary>
    ''' Has and UpdateUI both lock Messages, because MPSync may report from a thread other than the
    ''' one the test polls from.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Completed is set by SyncCompleted and never reset, so it stays signalled for the rest of the
    ''' view's life.
    ''' </summary>
    Public ReadOnly Completed As New ManualResetEventSlim()
    Public ReadOnly FilesCompleted As New ManualResetEventSlim()
    ''' <summary>
    ''' Stays Nothing until UpdateSyncUI reports, which lets tests tell "no answer" apart from
    ''' False.
    ''' </summary>
    Public SyncRequired As Boolean?
    Public FileSyncMessage As String

    Public Sub New(settings As MPSettings)
        Me.Settings = settings
    End Sub

    ''' <summary>Waits until a message with the text has come.</summary>
    Public Function Saw(text As String, Optional seconds As Integer = 30) As Boolean
        ' Polls Has until it matches or the timeout passes, which is 30 seconds unless a value is
        ' given.
        Return SpinWait.SpinUntil(Function() Has(text), seconds * 1000)
    End Function

    Public Function Has(text As String) As Boolean
        SyncLock Messages
            ' The match is on a substring, so a prefix such as "Appointments checked: " matches
            ' the whole message line.
            Return Messages.Any(Function(m) m.Contains(text))
        End SyncLock
    End Function

    Public Sub UpdateUI(message As String) Implements ISyncView.UpdateUI
        SyncLock Messages
            Messages.Add(message)
        End SyncLock
    End Sub

    Public Sub SyncCompleted() Implements ISyncView.SyncCompleted
        Completed.Set()
    End Sub

    Public Sub UpdateSyncUI(required As Boolean) Implements ISyncView.UpdateSyncUI
        SyncRequired = required
    End Sub

    Public Sub FileSyncCompleted(message As String, success As Boolean) Implements ISyncView.FileSyncCompleted
        FileSyncMessage = message
        FilesCompleted.Set()
    End Sub

    Public ReadOnly Property Settings As MPSettings Implements ISyncView.Settings
    Public Property NextApptCheckStartTime As Date Implements ISyncView.NextApptCheckStartTime
    Public Property NextFullSyncStartTime As Date Implements ISyncView.NextFullSyncStartTime
    Public Property SyncInProgress As Boolean Implements ISyncView.SyncInProgress
    ''' <summary>
    ''' IsOnline always answers True, so MPSync's online checks pass in every test.
    ''' </summary>
    Public ReadOnly Property IsOnline As Boolean = True Implements ISyncView.IsOnline
End Class
