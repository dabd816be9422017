' Keeps a local SQL Server database and a remote one in step through the Sync Framework, runs a
' daily document copy, and reports progress to an ISyncView. MPSync owns the timers and background
' workers. The appointment timer compares row counts and last-update times on both sides, then
' either syncs notes or flags the view. SyncGroup hands a scope group to a worker that calls the
' nested SyncMaster once per scope. SyncMaster builds a local provider plus a LAN or WEB remote
' provider for each scope, provisions the local scope when it is absent, and synchronizes both
' ways. Settings sit in the shared _MPSettings, so the shared helpers read whatever the latest
' constructed instance stored there.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports Microsoft.Synchronization
Imports Microsoft.Synchronization.Data
Imports Microsoft.Synchronization.Data.SqlServer
Imports System.Text.RegularExpressions
Imports vellaLix.MPPresenter

Public Class MPSync

#Region "Properties & Global Variables"


    ''' <summary>
    ''' Shared, so SyncFiles attaches the view's handler just before a run and each end path
    ''' detaches it again; a handler left attached would also receive every later completion.
    ''' </summary>
    Public Shared Event FileSyncCompleted(ByVal message As String, ByVal success As Boolean)
    ''' <summary>
    ''' Set by SyncGroup for each run. The worker reads it afterwards to pick DBSyncCompleteStartup
    ''' instead of DBSyncComplete, so a recreate run neither re-checks appointments nor restarts the
    ''' appointment timer.
    ''' </summary>
    Private _recreatingDB As Boolean
    ''' <summary>
    ''' Created lazily by whichever drive or document worker runs first and then reused, so its
    ''' in-progress flag and last message carry over between runs.
    ''' </summary>
    Private fs As FileSync
    ''' <summary>
    ''' Rebuilt by CreateSyncMaster; SyncGroup and SyncScope also create it when it is still
    ''' Nothing.
    ''' </summary>
    Private sm As SyncMaster
    Private WithEvents _bgwConnectDrive As System.ComponentModel.BackgroundWorker
    Private WithEvents _syncBGWorker As System.ComponentModel.BackgroundWorker
    Private WithEvents _bgwDocs As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Shared across instances. The constructor overwrites it, and the shared connection-string and
    ''' upload helpers read it.
    ''' </summary>
    Public Shared Property _MPSettings As MPSettings
    ''' <summary>
    ''' Ticks every 60 seconds once OnStart runs; only a tick whose hour and minute match the
    ''' configured daily time starts a document sync.
    ''' </summary>
    Private WithEvents Docs_tmr As System.Timers.Timer
    ''' <summary>
    ''' Replaced rather than restarted after each check. Because the field is WithEvents, assigning
    ''' a new timer wires Appt_tmr_Elapsed to it, and assigning Nothing unhooks the old one.
    ''' </summary>
    Private WithEvents Appt_tmr As System.Timers.Timer
    Private ReadOnly _MainView As ISyncView
    Private _todaysDBLog As String
    Private _todaysFileLog As String
    ''' <summary>
    ''' Fixed at construction as the calendar date this instance started.
    ''' </summary>
    Private ReadOnly currentLogDate As Date = Nothing
    ''' <summary>
    ''' These two offsets hold the byte length of today's database and file-sync logs when each Init
    ''' method first measured them; each stays 0 until then.
    ''' </summary>
    Private lastMaxOffsetDBLog As Long = 0
    Private lastMaxOffsetFileLog As Long = 0

    ''' <summary>
    ''' Each watcher filters on one file name, so it sees only today's log in the SyncLog folder;
    ''' the Init methods replace them.
    ''' </summary>
    Private WithEvents _fswDBLog As FileSystemWatcher
    Private WithEvents _fswFileLog As FileSystemWatcher

    ''' <summary>
    ''' Time of the last completed appointment comparison; Appt_tmr_Elapsed skips a check that
    ''' starts less than 60 seconds after it.
    ''' </summary>
    Private LastTimerCheck As Date

    Private _scopeGroup As ScopeGroup 'Passed when user selects Sync Now or Docs Now

    ''' <summary>
    ''' Groups that SyncGroup accepts. ProcessSyncGroup maps each one to one or more scopes, and
    ''' None maps to no work.
    ''' </summary>
    Enum ScopeGroup

        None = 0
        Appointments = 1
        Clients = 2
        Others = 3
        All = 4
        Notes = 5
        Maintenance = 6
        Invoices = 7

    End Enum

    ''' <summary>
    ''' Each name, via ToString, becomes the Sync Framework scope name for the providers. Scope.All
    ''' syncs every other member in ascending value order, which puts AuditLog last.
    ''' SyncMasterProcess relies on that to mark the final scope, so a member valued above AuditLog
    ''' would sync after the completion message.
    ''' </summary>
    Enum Scope

        All = 1
        Appointments = 2
        Clients = 3
        Consultations = 4
        Notes = 5
        Referral = 6
        Maintenance = 7
        Invoices = 8
        Other = 10
        AuditLog = 11

    End Enum

    Enum SQLSyncArchitecture

        SQL_SQLCE
        SQL_SQL
        SQLAZURE_SQLCE
        SQLAZURE_SQL

    End Enum

#End Region

#Region "MPSync - Constructor"

    ''' <summary>
    ''' Order matters here. The settings must be stored before the logger loads them, and the logger
    ''' must be loaded before InitLogFiles, which may write a "New log file created" line.
    ''' </summary>
    Public Sub New(ByVal MainView As ISyncView)

        _MainView = MainView

        _MPSettings = _MainView.Settings

        Logger.LoadLogger(_MPSettings)

        currentLogDate = Now.Date 'set Date when this instance of MpSync was created

        InitLogFiles()

    End Sub

#End Region

#Region "MPSync - Events & Session Handling Methods"

    ''' <summary>
    ''' Database-sync log: every message goes to Logger.Log, but only non-verbose ones also reach
    ''' the view, so verbose detail stays in the log file.
    ''' </summary>
    Friend Sub DLog(message As String, Optional verboseLog As Boolean = False)
        Logger.Log(message, verboseLog)
        If verboseLog = False Then
            _MainView.UpdateUI(message)
        End If

    End Sub

    ''' <summary>
    ''' Same split as DLog, but written through Logger.fLog for the file-sync log.
    ''' </summary>
    Friend Sub FileLog(message As String, Optional verboseLog As Boolean = False)

        Logger.fLog(message, verboseLog)

        If verboseLog = False Then
            _MainView.UpdateUI(message)
        End If

    End Sub

    ''' <summary>
    ''' Startup order: the SyncMaster exists before the appointment timer can fire, and the drive
    ''' check runs on its own worker so startup does not wait for it. Both timers start after that.
    ''' </summary>
    Friend Sub OnStart()

        CreateSyncMaster()

        FileLog(String.Format("Startup - RemoteServer: {0} RemoteDB: {1}", _MPSettings.NetworkSQLServer, _MPSettings.NetworkDBName), False)

        FileLog(String.Format("Startup - LocalServer: {0} LocalDB: {1}", _MPSettings.LocalSQLServer, _MPSettings.LocalDBName), False)

        ConnectDrive()

        ' An interval of 60000 ms gives about one tick per minute, matching the minute-level
        ' comparison in Docs_tmr_Elapsed.
        Docs_tmr = New System.Timers.Timer(60000) With {
            .Enabled = True
        }

        Docs_tmr.Start()

        StartApptCheckTimer()

    End Sub

    ''' <summary>
    ''' Each timer stop sits in its own Try because either field can already be Nothing, for example
    ''' after SyncNow or midway through an appointment check; the error goes only to the verbose
    ''' log.
    ''' </summary>
    Friend Sub OnStop()

        Try
            Docs_tmr.Stop()
            Docs_tmr = Nothing
        Catch ex As Exception
            DLog("ERR: stopping Docs Timer", True)
        End Try

        Try
            Appt_tmr.Stop()
            Appt_tmr = Nothing
        Catch ex As Exception
            DLog("ERR: stopping Appt Timer", True)
        End Try

        DLog("Service stopped", False)

    End Sub

#End Region

#Region "MPSync - Event handlers"

    ''' <summary>
    ''' Completion path for normal runs, called on the worker thread after SyncInProgress is
    ''' cleared. It re-compares appointments, restarts the appointment timer and tells the view.
    ''' </summary>
    Private Sub DBSyncComplete()

        DLog(String.Format("Note: Appointment Book is checked every {0} seconds", _MPSettings.ApptCheckFreq), True)

        AppointmentsLastUpdated()

        ' SyncNow stopped the appointment checks for the run; they start again here.
        StartApptCheckTimer()

        _MainView.SyncCompleted()


    End Sub

    ''' <summary>
    ''' Completion path for a recreate run: it only informs the view and leaves the appointment
    ''' timer stopped.
    ''' </summary>
    Private Sub DBSyncCompleteStartup()
        _MainView.SyncCompleted()
    End Sub

#End Region

#Region "Instance Access Methods"

    ''' <summary>
    ''' GetDBVersion returns the integer version as text, with -1 for any failure, so any other
    ''' value means the remote side answered.
    ''' </summary>
    Public Function CanConnectToWebSyncDB() As Boolean

        Return Not sm.GetDBVersion.Equals("-1")

    End Function

    ''' <summary>
    ''' Rebuilds the Version table in the database reached through MPLicense.Config.getDBCommand and
    ''' seeds one row with '4000' and 5000, the values GetDBVersion and GetDBVersionV5 later read.
    ''' Any failure is rethrown to the caller after the Finally closes the connection.
    ''' </summary>
    Public Sub CreateVersionTable()

        Dim Cmd As IDbCommand = MPLicense.Config.getDBCommand

        Try

            With Cmd

                .CommandType = CommandType.Text

                .Connection.Open()

                'doing Select top query before Drop, to eliminate any Transaction conflicts from MPNetwork
                Try
                    .CommandText = "SELECT TOP 1 ClientGUID FROM Client"
                    .ExecuteScalar()
                Catch ex As Exception
                    DLog("Create Version Table Query Err - continuing", True)
                End Try

                ' The probe's error is swallowed. If the probe left the connection closed it is
                ' reopened here, since opening a connection that is already open throws.
                If (.Connection.State <> ConnectionState.Open) Then
                    .Connection.Open()
                End If

                'drop it if it's already there
                .CommandText = _
                "IF  EXISTS (SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[Version]') AND type in (N'U')) DROP TABLE [dbo].[Version]"
                ' Dropping first makes the method repeatable: a second call leaves the same
                ' single-row table.
                .ExecuteNonQuery()

                .CommandText = _
                "CREATE TABLE [Version]([DBVersion] [nvarchar](100) NOT NULL, [DBVersionV5] [int] NULL)"
                .ExecuteNonQuery()

                .CommandText = _
                "INSERT INTO [Version](DBVersion, DBVersionV5) VALUES('4000', 5000)"
                .ExecuteNonQuery()
            End With

        Catch ex As Exception
            Throw
        Finally
            Cmd.Connection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing while a timer exists, so repeated calls never stack timers. Example: an
    ''' ApptCheckFreq of 30 gives a 30000 ms interval, and the view shows the next check as now plus
    ''' 30 seconds.
    ''' </summary>
    Private Sub StartApptCheckTimer()

        If IsNothing(Appt_tmr) Then

            Dim freq = _MPSettings.ApptCheckFreq
            Appt_tmr = New System.Timers.Timer(freq * 1000) With {
                .Enabled = True
            }

            Appt_tmr.Start()

            _MainView.NextApptCheckStartTime = DateAdd(DateInterval.Second, freq, Now())

        End If

    End Sub


    ''' <summary>
    ''' Runs on a thread-pool thread. A tick whose local hour and minute equal DailyDocSyncTimeHour
    ''' and DailyDocSyncTimeMinute calls SyncFiles; with 60-second ticks, usually one tick meets
    ''' both tests. SyncFiles refuses a second run while one is in progress.
    ''' </summary>
    Private Sub Docs_tmr_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Docs_tmr.Elapsed

        If TimeOfDay.Hour = _MPSettings.DailyDocSyncTimeHour Then
            If TimeOfDay.Minute = _MPSettings.DailyDocSyncTimeMinute Then
                SyncFiles()
            End If
        End If

    End Sub


    ''' <summary>
    ''' Each check stops and discards the current timer first and starts a new one at the end, so
    ''' checks cannot overlap and the next interval counts from the end of this check. When offline
    ''' the method leaves before that point, so the running timer keeps ticking at its normal rate.
    ''' </summary>
    Private Sub Appt_tmr_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Appt_tmr.Elapsed

        If IsNothing(LastTimerCheck) Then
            LastTimerCheck = DateAdd(DateInterval.Hour, -1, Now())
        End If

        If Not _MainView.IsOnline Then
            DLog("Appointments check skipped - currently Offline", False)
            Exit Sub
        End If

        ' The Nothing branch only restarts the timer, with no check.
        If IsNothing(Appt_tmr) Then
            StartApptCheckTimer()
        Else

            Appt_tmr.Stop()
            Appt_tmr = Nothing

            'Skip the check if another sync process is already running
            If Me._MainView.SyncInProgress Then
                DLog("Sync already in progress - skipping Appointment Book check", True)

            ElseIf DateDiff(DateInterval.Second, LastTimerCheck, Now()) < 60 Then
                'Don't do any check if already done within the last minute
                DLog(String.Format("Last check at {0} - skipping Appointment Book check", LastTimerCheck.ToShortTimeString), False)

            Else

                ' Both counts are -1 when they cannot be read. Example: local 120 against remote
                ' 118 starts a Notes-only sync, while a local -1 logs the failure and syncs
                ' nothing.
                Dim LocalNoteCount As Integer = GetNotesCount()
                Dim RemoteNoteCount = sm.GetNotesCount(_MPSettings.SyncTransport)

                DLog("***Notes Check***", True)

                If Not (LocalNoteCount.Equals(RemoteNoteCount)) AndAlso LocalNoteCount <> -1 AndAlso RemoteNoteCount <> -1 Then
                    DLog("Start Notes sync", False)
                    SyncGroup(ScopeGroup.Notes)
                ElseIf LocalNoteCount = -1 Then
                    DLog("Could not get Local Note Count", False)
                ElseIf RemoteNoteCount = -1 Then
                    DLog("Could not get Remote Note Count", False)
                Else
                    DLog("Notes up-to-date", True)

                End If

                ' Runs even when a notes sync was just queued. SyncGroup returns at once and that
                ' sync runs on its worker, so this comparison can see data from before the sync.
                AppointmentsLastUpdated()

            End If

            StartApptCheckTimer()

            'Connect drive if required / migrate back from Alt access
            ConnectDrive()

        End If

    End Sub


    ''' <summary>
    ''' Compares the newest AppointmentLastUpdated value and the row count on each side, then tells
    ''' the view whether a sync is needed. Differing times alone are enough. Differing counts only
    ''' count when both are valid, so local 50 against remote 52 with equal times flags a sync,
    ''' while a count of -1 with equal times only logs the failure. A failed time read on either
    ''' side gives the minimum date, so one failed side makes the times differ.
    ''' </summary>
    Private Sub AppointmentsLastUpdated()

        'Get result of last appt book update from both sites
        Dim myLastAppointmentUpdate As Date = GetLastAppointmentUpdateTimeLocal()
        Dim netLastAppointmentUpdate As Date = sm.GetLastAppointmentUpdate(_MPSettings.SyncTransport)

        Dim localAppointmentCount As Integer = GetAppointmentCount()
        Dim remoteAppointmentCount = sm.GetAppointmentCount(_MPSettings.SyncTransport)

        DLog("***Appointment Check***", True)

        DLog($"Last server update - {netLastAppointmentUpdate} Count: {remoteAppointmentCount}", True)
        DLog($"Last local update - {myLastAppointmentUpdate} Count: {localAppointmentCount}", True)

        If Not (myLastAppointmentUpdate.Equals(netLastAppointmentUpdate)) OrElse
        (Not localAppointmentCount.Equals(remoteAppointmentCount) AndAlso localAppointmentCount <> -1 AndAlso remoteAppointmentCount <> -1) Then

            DLog("Appointments need syncing", False)
            _MainView.UpdateSyncUI(True)

        Else

            If localAppointmentCount = -1 Then
                DLog("Could not get Local Appointment Count", False)
            ElseIf remoteAppointmentCount = -1 Then
                DLog("Could not get Remote Appointment Count", False)
            Else
                DLog("Appointments checked: " & Now.ToString(), False)
                _MainView.UpdateSyncUI(False)

            End If

        End If

        ' Set on every outcome, including read failures, which starts the 60-second skip window.
        LastTimerCheck = Now

    End Sub

    ''' <summary>
    ''' Returns the default Date (Date.MinValue) on any failure. This includes a NULL MAX from an
    ''' empty table, since DBNull cannot convert to Date.
    ''' </summary>
    Private Shared Function GetLastAppointmentUpdateTimeLocal() As Date
        Dim cm As New SqlCommand("SELECT MAX([AppointmentLastUpdated]) FROM [Appointments]", New SqlConnection(SyncMaster.GetLocalConnectionString))
        Dim result As Date

        Try
            cm.Connection.Open()
            result = cm.ExecuteScalar

            cm.Connection.Close()
            Return result

        Catch
            Return Nothing

        Finally
            cm.Connection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Local row count, or -1 when the query fails; callers treat -1 as unknown rather than as a
    ''' difference.
    ''' </summary>
    Private Shared Function GetAppointmentCount() As Integer

        Dim cm As New SqlCommand("SELECT COUNT(*) FROM [Appointments]", New SqlConnection(SyncMaster.GetLocalConnectionString))
        Dim result As Integer

        Try
            cm.Connection.Open()
            result = cm.ExecuteScalar

            cm.Connection.Close()
            Return result

        Catch
            Return -1
        Finally
            cm.Connection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same pattern as GetAppointmentCount, for the local Notes table.
    ''' </summary>
    Private Shared Function GetNotesCount() As Integer

        Dim cm As New SqlCommand("SELECT COUNT(*) FROM [Notes]", New SqlConnection(SyncMaster.GetLocalConnectionString))
        Dim result As Integer

        Try
            cm.Connection.Open()
            result = cm.ExecuteScalar

            cm.Connection.Close()
            Return result

        Catch
            Return -1
        Finally
            cm.Connection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Stops the appointment timer so no check runs during the full sync. DBSyncComplete starts it
    ''' again, as does SyncGroup when the local database is unreachable.
    ''' </summary>
    Friend Sub SyncNow(RecreatingDB As Boolean)

        If Not IsNothing(Appt_tmr) Then
            Appt_tmr.Stop()
            Appt_tmr = Nothing
        End If

        SyncGroup(ScopeGroup.All, RecreatingDB)

    End Sub

    Protected Friend Sub SyncDocs()

        SyncFiles()

    End Sub

    ''' <summary>
    ''' Entry point for every database sync. It exits when a sync is already in progress, checks the
    ''' local database unless recreating, then marks the view busy and hands the group to a fresh
    ''' worker. When recreating, neither check runs, and SyncScope creates the SyncMaster if needed.
    ''' </summary>
    Public Sub SyncGroup(SyncGroup As ScopeGroup, Optional ByVal RecreatingDB As Boolean = False)
        If Me._MainView.SyncInProgress Then 'Exit if another sync process is already running
            DLog("Sync already in progress - skipping", False)
            Exit Sub
        End If

        _recreatingDB = RecreatingDB

        If Not RecreatingDB Then
            If IsNothing(sm) Then
                CreateSyncMaster()
            End If

            'Exit if we can't connect to the database. No sync runs to start the appointment checks
            'again after SyncNow, so they start here.
            If Not sm.CanConnectToLocalDatabase() Then
                StartApptCheckTimer()
                Exit Sub
            End If
        End If

        ' Set on the calling thread before the worker starts, so a second call arriving meanwhile
        ' is turned away.
        _MainView.SyncInProgress = True

        _scopeGroup = SyncGroup
        ' A new worker for each run; assigning it to the WithEvents field attaches
        ' _syncBGWorker_DoWork.
        _syncBGWorker = New System.ComponentModel.BackgroundWorker() With {
            .WorkerReportsProgress = True
        }
        _syncBGWorker.RunWorkerAsync()

    End Sub

    ''' <summary>
    ''' Runs one scope synchronously on the caller's thread. On failure it clears _scopeGroup and
    ''' rethrows, which ends the group in ProcessSyncGroup and lands in the worker's Catch.
    ''' </summary>
    Public Sub SyncScope(_scope As Scope)

        Try
            If IsNothing(sm) Then CreateSyncMaster() 'Initialise Sync Master Class
            DLog($"Syncing: {_scope.ToString}")
            sm.SyncMasterProcess(_scope)

        Catch ex As Exception
            _scopeGroup = ScopeGroup.None
            Throw ex
        End Try

    End Sub

    Public Sub CreateSyncMaster()
        sm = New SyncMaster(Me)
    End Sub

    ''' <summary>
    ''' Scopes run one after another in the listed order, and an exception from any of them skips
    ''' the rest of the group. None matches no case and does nothing.
    ''' </summary>
    Private Sub ProcessSyncGroup()

        Select Case _scopeGroup

            Case ScopeGroup.Appointments
                SyncScope(Scope.Clients)
                SyncScope(Scope.Referral)
                SyncScope(Scope.Appointments)
                SyncScope(Scope.Consultations)

            Case ScopeGroup.Clients
                SyncScope(Scope.Clients)
                SyncScope(Scope.Consultations)
                SyncScope(Scope.Referral)

            Case ScopeGroup.Others
                SyncScope(Scope.Other)

            Case ScopeGroup.All
                SyncScope(Scope.All)

            Case ScopeGroup.Invoices
                SyncScope(Scope.Invoices)

            Case ScopeGroup.Maintenance
                SyncScope(Scope.Maintenance)

            Case ScopeGroup.Notes
                SyncScope(Scope.Notes)

        End Select

    End Sub

#End Region

#Region "BGWorker - Event Handlers (DBSync)"

    ''' <summary>
    ''' Runs on a worker thread. Errors are logged rather than rethrown, and SyncInProgress is
    ''' cleared before the completion path so the checks it restarts are not turned away.
    ''' </summary>
    Private Sub _syncBGWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _syncBGWorker.DoWork

        Try
            ProcessSyncGroup()
            e.Result = 0
        Catch ex As Exception
            DLog(ex.Message)
        End Try

        _MainView.SyncInProgress = False

        If _recreatingDB Then
            DBSyncCompleteStartup()
        Else
            DBSyncComplete()
        End If

    End Sub

#End Region

#Region "BGWorker - Event Handlers (FileSync)"

    ''' <summary>
    ''' Lazily creates the FileSync and checks the drive connection off the calling thread.
    ''' </summary>
    Private Sub _bgwConnectDrive_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _bgwConnectDrive.DoWork
        If IsNothing(fs) Then fs = New FileSync(_MPSettings)
        fs.CheckConnection()

    End Sub

    Private Sub _bgwConnectDrive_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _bgwConnectDrive.RunWorkerCompleted

        ' Clearing the WithEvents field unhooks this worker's handlers; ConnectDrive makes a fresh
        ' worker each time.
        _bgwConnectDrive = Nothing

    End Sub

    Private Sub _bgwDocs_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles _bgwDocs.DoWork
        If IsNothing(fs) Then fs = New FileSync(_MPSettings)
        fs.SyncFiles()
    End Sub

    ''' <summary>
    ''' Clears the in-progress flag, then logs and raises the result. It then removes the view
    ''' handler that SyncFiles added, so the view hears once per run.
    ''' </summary>
    Private Sub _bgwDocs_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles _bgwDocs.RunWorkerCompleted

        fs.filesyncInProgress = False

        DLog(fs.FileSyncMsg)
        RaiseEvent FileSyncCompleted(fs.FileSyncMsg, fs.FileSyncResult)

        RemoveHandler FileSyncCompleted, AddressOf _MainView.FileSyncCompleted

    End Sub

    ''' <summary>
    ''' Copies a local file to RemoteDocumentPath and keeps only its immediate parent folder.
    ''' Example: C:\Docs\Client12\letter.pdf goes to RemoteDocumentPath\Client12\letter.pdf and
    ''' overwrites any file there. A path without a backslash makes the parent lookup throw, which
    ''' is logged like a failed copy.
    ''' </summary>
    Public Shared Sub UploadFile(File As String)

        Try

            Dim SplitArray() As String = Split(File, "\")
            Dim FileName As String = SplitArray.Last
            Dim subFolder As String = SplitArray.ElementAt(SplitArray.Count - 2)
            My.Computer.FileSystem.CopyFile(File, Path.Combine(_MPSettings.RemoteDocumentPath, String.Format("{0}\{1}", subFolder, FileName)), True)

        Catch ex As Exception
            Logger.Log(String.Format("Unable to upload file {0} - ", File) & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The view handler is attached first so that both the worker's completion and the abort path
    ''' can raise the event and then detach it. A run starts when there is no FileSync yet or when
    ''' its flag shows no run in progress.
    ''' </summary>
    Private Sub SyncFiles()

        AddHandler MPSync.FileSyncCompleted, AddressOf _MainView.FileSyncCompleted ' run View sub when announcing sync completion

        If IsNothing(fs) OrElse fs.filesyncInProgress = False Then
            DLog("**FileSync Started**")
            _bgwDocs = New System.ComponentModel.BackgroundWorker
            _bgwDocs.RunWorkerAsync()
        Else
            DLog("**Aborting FileSync Start - another sync already in progress**")
            RaiseEvent FileSyncCompleted("**Aborting FileSync Start - another sync already in progress**", False)
            RemoveHandler FileSyncCompleted, AddressOf _MainView.FileSyncCompleted

        End If

    End Sub

    ''' <summary>
    ''' Called at startup and after each appointment check, so the drive check repeats on that
    ''' schedule.
    ''' </summary>
    Friend Sub ConnectDrive()
        _bgwConnectDrive = New System.ComponentModel.BackgroundWorker()
        _bgwConnectDrive.RunWorkerAsync()

    End Sub

#End Region

#Region "Logs"

    ''' <summary>
    ''' Initializes the database log first, then the file log.
    ''' </summary>
    Private Sub InitLogFiles()
        DBLogInit()
        FileLogInit()
    End Sub

    ''' <summary>
    ''' Points at today's file-sync log, FileSyncLog_ plus the date as yyyy-MM-dd in the SyncLog
    ''' folder. It records the file's current length once and then watches that one file.
    ''' </summary>
    Private Sub FileLogInit()

        _todaysFileLog = $"{_MPSettings.SyncLog}\FileSyncLog_{Format(Today, "yyyy-MM-dd")}.txt"

        If (Not My.Computer.FileSystem.FileExists(_todaysFileLog)) Then
            FileLog("New log file created", False)
        End If

        ' FileMode.Open throws if the file is missing, so the file must exist by now.
        ' FileShare.ReadWrite lets the logger keep writing while the length is read.
        If lastMaxOffsetFileLog = 0 Then
            Using sw As New StreamReader(New FileStream(_todaysFileLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                lastMaxOffsetFileLog = sw.BaseStream.Length
            End Using
        End If

        ' Events are turned off before the old watcher is dropped, so only the new watcher reports
        ' changes.
        If Not IsNothing(_fswFileLog) Then
            _fswFileLog.EnableRaisingEvents = False
            _fswFileLog = Nothing
        End If

        _fswFileLog = New FileSystemWatcher(_MPSettings.SyncLog, My.Computer.FileSystem.GetName(_todaysFileLog)) With {
             .EnableRaisingEvents = True
        }

    End Sub

    ''' <summary>
    ''' Same steps as FileLogInit, for the database log named SyncLog_ plus the date.
    ''' </summary>
    Private Sub DBLogInit()

        _todaysDBLog = $"{_MPSettings.SyncLog}\SyncLog_{Format(Today, "yyyy-MM-dd")}.txt"

        If (Not My.Computer.FileSystem.FileExists(_todaysDBLog)) Then
            DLog("New log file created", False)
        End If

        If lastMaxOffsetDBLog = 0 Then
            Using sw As New StreamReader(New FileStream(_todaysDBLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                lastMaxOffsetDBLog = sw.BaseStream.Length
            End Using
        End If

        If Not IsNothing(_fswDBLog) Then
            _fswDBLog.EnableRaisingEvents = False
            _fswDBLog = Nothing
        End If

        _fswDBLog = New FileSystemWatcher(_MPSettings.SyncLog, My.Computer.FileSystem.GetName(_todaysDBLog)) With {
            .EnableRaisingEvents = True
        }

    End Sub

#End Region

    ''' <summary>
    ''' Does the database work one scope at a time: it builds providers, provisions the local scope
    ''' if needed, synchronizes and records statistics. It also answers version, count and
    ''' last-update queries against the remote side over LAN or WEB.
    ''' </summary>
    Private Class SyncMaster

        Private _abortingSync As Boolean
        Private _scopesyncing As Boolean
        Private _syncStats As SyncOperationStatistics

        Private _clientCn As IDbConnection
        Private _currentTable As String

        Sub New(syncView As MPSync)
            _syncView = syncView
        End Sub

#Region "Properties"

        ''' <summary>
        ''' Owning MPSync, used for logging.
        ''' </summary>
        Private WithEvents _syncView As MPSync
        ''' <summary>
        ''' WithEvents so that SyncProgress from the local provider reaches Report.
        ''' </summary>
        Private WithEvents _localProvider As RelationalSyncProvider
        Private WithEvents _remoteProxy As SqlSyncProviderProxy

        Private WithEvents _remoteProvider As SqlServer.SqlSyncProvider
        Private _sqlClientConnStr As String
        Private _sqlServerConnStr As String
        ''' <summary>
        ''' Recreated for each scope in CreateProviders; its StateChanged event drives the
        ''' completion message.
        ''' </summary>
        Private WithEvents _orchestrator As SyncOrchestrator
        Private Property OrchestratorState As SyncOrchestratorState
        ''' <summary>
        ''' True only while the AuditLog scope runs.
        ''' </summary>
        Private _lastScope As Boolean

#End Region

        Public Property CurrentScope As Scope

#Region "Methods"

#Region "Private - Create Providers"

        ''' <summary>
        ''' Rebuilds the orchestrator and providers for CurrentScope, so that property must be set
        ''' first. The local side is a SqlSyncProvider, and the remote side is a WCF proxy for WEB
        ''' or a direct SqlSyncProvider for LAN. An early exit leaves the orchestrator without a
        ''' remote provider.
        ''' </summary>
        Private Sub CreateProviders()

            _syncView.DLog("CreateProviders", True)

            'create a new orchestrator
            Try
                _orchestrator = New SyncOrchestrator() With {
                    .LocalProvider = Nothing,
                    .RemoteProvider = Nothing
                }
            Catch ex As Exception
            End Try

            ' Cleared so a remote object from an earlier scope or transport is never reused; the
            ' Finally in SyncMasterProcess closes the proxy only when this run set one.
            _localProvider = Nothing
            _remoteProxy = Nothing
            _remoteProvider = Nothing

            _sqlClientConnStr = GetLocalConnectionString()
            _sqlServerConnStr = GetNetworkConnectionString()

            _syncView.DLog("Pre-Local Provider creation", True)

            _clientCn = New SqlConnection(_sqlClientConnStr) ' for use in sync operation
            _localProvider = New SqlServer.SqlSyncProvider(CurrentScope.ToString(), _clientCn)

            'set batchsize and batching direcory for both sides
            Dim batchDir As String = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, "Batch")

            Try
                ' A non-zero memory cache size turns on Sync Framework batching, with batch files
                ' spooled to batchDir. The local side keeps its batch files, while the LAN remote
                ' provider cleans up its own.
                _localProvider.MemoryDataCacheSize = 16384

                If My.Computer.FileSystem.DirectoryExists(batchDir) = False Then My.Computer.FileSystem.CreateDirectory(batchDir)
                _localProvider.BatchingDirectory = batchDir
                _localProvider.CleanupBatchingDirectory = False
            Catch ex As Exception
                _syncView.DLog(ex.Message)
                _scopesyncing = False
                Exit Sub
            End Try

            _orchestrator.LocalProvider = _localProvider

            Select Case _MPSettings.SyncTransport

                Case "WEB" 'via WCF

                    _syncView.DLog("Pre Remote Proxy creation (WEB)", True)
                    ' The proxy gets the remote connection string, the local time zone in
                    ' serialized form, and the settings.
                    _remoteProxy = New SqlSyncProviderProxy(CurrentScope.ToString(), _sqlServerConnStr, TimeZoneInfo.Local.ToSerializedString, _MPSettings)

                    'the client does not need to set local time - but it does need to have a valid Converter Timezone set to handle non BLL inserted or updated rows (dbSYNC)
                    _syncView.DLog("TimeZone = " & TimeZoneInfo.Local.StandardName, True)
                    _remoteProxy.SetClientTimeZone()
                    _syncView.DLog("Post-Remote Proxy creation", True)

                    _orchestrator.RemoteProvider = _remoteProxy


                Case "LAN"

                    _syncView.DLog("Pre Remote Provider creation (LAN)", True)
                    ' A separate SqlConnection for the remote side; CheckIfSQLProviderNeedsSchema
                    ' reads the scope description through it.
                    _remoteProvider = New SqlServer.SqlSyncProvider(CurrentScope.ToString(), New SqlConnection(_sqlServerConnStr)) With {
                        .BatchingDirectory = batchDir,
                        .CleanupBatchingDirectory = True
                    }
                    _orchestrator.RemoteProvider = _remoteProvider

                ' Any other SyncTransport value leaves RemoteProvider unset.
                Case Else
                    _syncView.DLog("Sync Transport method not defined - aborting")
                    Exit Sub
            End Select

        End Sub

#End Region

#Region "Public"

        ''' <summary>
        ''' Syncs one scope, or for Scope.All calls itself once for each other scope. Scope.All
        ''' resets TotalChanges, and each single scope adds its upload plus download total through
        ''' RecordSyncSummary, so the final line reports the sum for the run.
        ''' </summary>
        Public Sub SyncMasterProcess(_scope As Scope)

            CurrentScope = _scope

            ' For Scope All, sync every other scope in turn, recursively, and get a total to report
            If CurrentScope = Scope.All Then

                Try
                    TotalChanges = 0
                    ' GetValues returns members in ascending value order, so AuditLog, the highest
                    ' value, syncs last.
                    For Each sc As Scope In [Enum].GetValues(GetType(Scope))

                        If sc = Scope.All Then Continue For

                        _syncView.DLog("Syncing " & sc.ToString, False)

                        _scopesyncing = True

                        SyncMasterProcess(sc)

                    Next

                    _syncView.DLog($"Finished sync {Now.ToLocalTime}: Total Changes = {TotalChanges}", False)

                Catch ex As Exception
                    _syncView.DLog(ex.Message)
                End Try

                Exit Sub

            End If

            CreateProviders()

            'execute the synchronize method
            Try

                ' Synchronize is only called when the orchestrator is Ready or Canceling; in any
                ' other state the scope is skipped without a log line.
                If _orchestrator.State = SyncOrchestratorState.Ready Or _orchestrator.State = SyncOrchestratorState.Canceling Then

                    ' Marking AuditLog as the last scope lets Orchestrator_StateChanged log Sync
                    ' Completed once per full run.
                    If CurrentScope = Scope.AuditLog Then
                        _lastScope = True
                    Else
                        _lastScope = False
                    End If

                    ' Statistics are recorded only after Synchronize returns; an exception skips
                    ' RecordSyncSummary and is logged in the Catch.
                    _syncStats = SynchronizeProviders()

                    RecordSyncSummary(_syncStats)

                End If

            Catch ex As Exception

                _syncView.DLog(ex.Message)

            Finally

                ' Only WEB runs have a proxy; LAN runs leave it Nothing after CreateProviders.
                If Not IsNothing(_remoteProxy) Then
                    _remoteProxy.CloseProxy()
                End If

            End Try

        End Sub

        ''' <summary>
        ''' Reads DBVersion from the remote Version table directly for LAN or through a proxy for
        ''' WEB. The integer result is returned as text and stays -1 on failure or for any other
        ''' transport.
        ''' </summary>
        Friend Function GetDBVersion() As String

            Dim DBVersion As Integer = -1

            Select Case MPSync._MPSettings.SyncTransport

                Case "LAN" 'network DB

                    Dim cm As New SqlCommand("SELECT DBVersion FROM [Version]", New SqlConnection(GetNetworkConnectionString))

                    Try
                        cm.Connection.Open()
                        DBVersion = cm.ExecuteScalar
                        cm.Connection.Close()

                    Catch ex As Exception
                        _syncView.DLog("Error getting Remote DB Version: " & ex.Message)
                        DBVersion = -1

                    Finally
                        cm.Connection.Close()
                    End Try

                Case "WEB" 'via proxy
                    Dim remoteProxy As New SqlSyncProviderProxy("Appointments", GetNetworkConnectionString(), TimeZoneInfo.Local.ToSerializedString, _MPSettings)

                    Try
                        DBVersion = remoteProxy.NetworkDBVersion
                    Catch ex As Exception
                        _syncView.DLog("Connection to server Failed")
                    Finally
                        remoteProxy.CloseProxy()
                    End Try

            End Select

            'Return result
            Return DBVersion

        End Function

        ''' <summary>
        ''' Same as GetDBVersion, for the DBVersionV5 column.
        ''' </summary>
        Friend Function GetDBVersionV5() As String

            Dim DBVersion As Integer = -1

            Select Case MPSync._MPSettings.SyncTransport

                Case "LAN" 'network DB

                    Dim cm As New SqlCommand("SELECT DBVersionV5 FROM [Version]", New SqlConnection(GetNetworkConnectionString))

                    Try
                        cm.Connection.Open()
                        DBVersion = cm.ExecuteScalar
                        cm.Connection.Close()

                    Catch ex As Exception
                        _syncView.DLog("Error getting Remote DB Version V5: " & ex.Message)
                        DBVersion = -1

                    Finally
                        cm.Connection.Close()
                    End Try

                Case "WEB" 'via proxy
                    Dim remoteProxy As New SqlSyncProviderProxy("Appointments", GetNetworkConnectionString(), TimeZoneInfo.Local.ToSerializedString, _MPSettings)

                    Try
                        DBVersion = remoteProxy.NetworkDBVersionV5
                    Catch ex As Exception
                        _syncView.DLog("Connection to server Failed")
                    Finally
                        remoteProxy.CloseProxy()
                    End Try

            End Select

            'Return result
            Return DBVersion

        End Function

#End Region

#End Region

        ''' <summary>
        ''' UploadAndDownload sends local changes first and then pulls remote ones. The schema check
        ''' runs first so the local scope exists when Synchronize starts.
        ''' </summary>
        Public Function SynchronizeProviders() As SyncOperationStatistics

            'set syncdirection to bidirectional sync
            _orchestrator.Direction = SyncDirectionOrder.UploadAndDownload

            _syncView.DLog("Check Schema", True)

            CheckIfSQLProviderNeedsSchema(TryCast(_orchestrator.LocalProvider, SqlServer.SqlSyncProvider))

            _syncView.DLog("Sync Start", True)
            _syncStats = _orchestrator.Synchronize()

            Return _syncStats

        End Function

        ''' <summary>
        ''' Provisions the local database for the scope when it is absent, taking the scope
        ''' description from the remote side through the LAN provider's connection or the WEB proxy.
        ''' A local provider that is not a SqlSyncProvider arrives as Nothing and is skipped.
        ''' Example: a first Notes run on a new local database reads the Notes description remotely
        ''' and applies it under dbo.
        ''' </summary>
        Private Sub CheckIfSQLProviderNeedsSchema(localProvider As SqlServer.SqlSyncProvider)

            If Not IsNothing(localProvider) Then
                Dim localConnection As SqlConnection = DirectCast(localProvider.Connection, SqlConnection)
                Dim provisioning As New SqlServer.SqlSyncScopeProvisioning() With {
                    .ObjectSchema = "dbo"
                }
                Dim ScopeName As String = localProvider.ScopeName

                ' The loop repeats on a SqlException up to three times. A further one, or any other
                ' exception type, leaves the loop and reaches the Catch in SyncMasterProcess.
                Dim retries As Integer = 0
                Do While True
                    Try

                        If Not provisioning.ScopeExists(ScopeName, localConnection) Then

                            _syncView.DLog("AfterSetCredentials - ScopeName: " & ScopeName, True)

                            Dim desc As DbSyncScopeDescription = Nothing

                            Select Case MPSync._MPSettings.SyncTransport

                                Case "LAN"
                                    ' Only the remote object for the current transport exists
                                    ' here, because CreateProviders built just that one.
                                    desc = SqlSyncDescriptionBuilder.GetDescriptionForScope(ScopeName, DirectCast(_remoteProvider.Connection, SqlConnection))

                                Case "WEB"
                                    desc = _remoteProxy.GetScopeDescription(ScopeName)

                            End Select

                            _syncView.DLog("PrePopulateScope - ScopeName: " & ScopeName, True)

                            provisioning.PopulateFromScopeDescription(desc)

                            _syncView.DLog("PostPopulateScope - ScopeName: " & ScopeName, True)

                            provisioning.Apply(localConnection)

                            _syncView.DLog("Post Apply Scope - ScopeName: " & ScopeName, True)

                        End If

                        Exit Do

                    Catch ex As SqlException When retries < 3

                        retries += 1
                        _syncView.DLog($"Error checking if Scope Exists - Retry - {CurrentScope.ToString}")

                        Continue Do

                    End Try

                Loop

            End If


        End Sub

        ''' <summary>
        ''' Running total for a Scope.All run, reset when that run starts.
        ''' </summary>
        Private TotalChanges As Integer
        ''' <summary>
        ''' Example: 4 uploaded and 6 downloaded add 10 to TotalChanges. With verbose logging the
        ''' full per-scope statistics go to the log; otherwise one line with the row count reaches
        ''' the view.
        ''' </summary>
        Private Sub RecordSyncSummary(syncStats As SyncOperationStatistics)

            Dim rowcount As Integer = syncStats.UploadChangesTotal + syncStats.DownloadChangesTotal
            TotalChanges += rowcount

            If Logger.VerboseLoggingOn Then
                _syncView.DLog(($"{vbCrLf}************** Scope summary: {CurrentScope.ToString} ****************{vbCrLf}" &
            $"Started: {syncStats.SyncStartTime}{vbCrLf}" &
            $"Downloaded records Applied: {syncStats.DownloadChangesApplied}{vbCrLf}" &
            $"Downloaded records Failed: {syncStats.DownloadChangesFailed}{vbCrLf}" &
            $"Uploaded records Applied: {syncStats.UploadChangesApplied}{vbCrLf}" &
            $"Uploaded records Failed: {syncStats.UploadChangesFailed}{vbCrLf}" &
            $"Ended: {syncStats.SyncEndTime}{vbCrLf}"), True)

            Else
                _syncView.DLog($"Total records updated - {CurrentScope.ToString} = {rowcount}", False)
            End If

        End Sub

        ''' <summary>
        ''' Logs completion and clears the run flags; called from Orchestrator_StateChanged.
        ''' </summary>
        Private Sub SyncComplete()

            _syncView.DLog("Sync Completed", False)

            _scopesyncing = False
            _abortingSync = False
        End Sub

#Region "Event Handlers"

        Public Property CurrentSyncTable As String

        Private _currentSyncStage As DbSyncStage = 0

        ''' <summary>
        ''' Logs per-table progress only when verbose logging is on. The table name is split into
        ''' words and kept in CurrentSyncTable, so an event with no table name reuses the previous
        ''' name. Example: 3 of 10 changes applied gives Progress "3/10". Stages outside the four
        ''' cases log an empty verbose line.
        ''' </summary>
        Private Sub Report(args As DbSyncProgressEventArgs, SyncProviderType As String)

            If Not (_MPSettings.VerboseLogging) Then Exit Sub

            Dim logText As String = String.Empty

            _currentTable = args.TableProgress.TableName
            If _currentTable IsNot Nothing Then
                _currentTable = SplitCamelCase(_currentTable)
                CurrentSyncTable = _currentTable
            End If

            If args.Stage <> _currentSyncStage Then
                _currentSyncStage = args.Stage
            End If

            Dim Progress As String = String.Format("{0}/{1}", args.TableProgress.ChangesApplied, args.TableProgress.TotalChanges)

            Select Case args.Stage

                Case DbSyncStage.ApplyingDeletes
                    logText = String.Format("Applying deletions ({2}) : {0} : Deletions: {1} : Total Changes: {3} ",
                                         CurrentSyncTable,
                                         args.TableProgress.Deletes,
                                         SyncProviderType,
                                         Progress
                                         )

                Case DbSyncStage.ApplyingInserts
                    logText = String.Format("Applying insertions ({2}) : {0} : Inserts: {1} : Total Changes: {3}",
                                         CurrentSyncTable,
                                         args.TableProgress.Inserts,
                                         SyncProviderType,
                                         Progress
                                         )

                Case DbSyncStage.ApplyingUpdates
                    logText = String.Format("Applying updates ({2}) : {0} : Updates:{1}: Total Changes: {3}",
                                         CurrentSyncTable,
                                         args.TableProgress.Updates,
                                         SyncProviderType,
                                         Progress
                                         )

                Case DbSyncStage.SelectingChanges
                    logText = $"Looking for changes on {SyncProviderType} - {CurrentSyncTable}" 'Log progress

                Case Else

            End Select

            _syncView.DLog(logText, True)

        End Sub

        ''' <summary>
        ''' Inserts a space before each capital letter and trims, so ClientNotes becomes "Client
        ''' Notes" and AuditLog becomes "Audit Log".
        ''' </summary>
        Public Shared Function SplitCamelCase(input As String) As String
            Return Regex.Replace(input, "([A-Z])", " $1", RegexOptions.Compiled).Trim()
        End Function

        ''' <summary>
        ''' Fires Sync Completed only for the AuditLog scope, and only on a move from an active
        ''' state back to Ready or Canceling. The start of that scope leaves Ready rather than
        ''' entering it, so it does not trigger the message.
        ''' </summary>
        Private Sub Orchestrator_StateChanged(sender As Object, e As SyncOrchestratorStateChangedEventArgs) Handles _orchestrator.StateChanged

            OrchestratorState = e.NewState

            If _lastScope AndAlso (e.OldState <> SyncOrchestratorState.Canceling AndAlso e.OldState <> SyncOrchestratorState.Ready) AndAlso (e.NewState = SyncOrchestratorState.Canceling Or e.NewState = SyncOrchestratorState.Ready) Then
                SyncComplete()
            End If

        End Sub

        ''' <summary>
        ''' Only the local provider's progress is reported.
        ''' </summary>
        Private Sub _localProvider_SyncProgress(ByVal sender As Object, ByVal e As Microsoft.Synchronization.Data.DbSyncProgressEventArgs) Handles _localProvider.SyncProgress
            Report(e, "Local")
        End Sub

#End Region
        ''' Method to check if it is possible to connect https://msdn.microsoft.com/en-us/library/5ka6wt3a(v=vs.110).aspx
        Friend Function CanConnectToLocalDatabase() As Boolean

            ' Succeeds only when a query on the Version table runs, so a reachable database
            ' without that table counts as unreachable. The Using disposes the command, and the
            ' Finally closes its connection.
            Using Cmd As IDbCommand = GetLocalDBCommand()

                Try
                    Cmd.CommandType = CommandType.Text
                    Cmd.CommandText = "Select * from Version"
                    With Cmd.Connection
                        .Open()
                        Cmd.ExecuteScalar()
                        Return True
                    End With

                Catch ex As Exception
                    _syncView.DLog("Failed Connection to local db")
                    Return False

                Finally
                    Cmd.Connection.Close()
                End Try

            End Using

        End Function

        ''' <summary>
        ''' Each call gives a new command on a new, unopened local connection.
        ''' </summary>
        Friend Shared Function GetLocalDBCommand() As IDbCommand

            Return New SqlCommand() With {.Connection = New SqlConnection(GetLocalConnectionString())}

        End Function

        ''' <summary>
        ''' Built from the shared settings with a SQL Server login; GetNetworkConnectionString does
        ''' the same for the remote server.
        ''' </summary>
        Friend Shared Function GetLocalConnectionString() As String
            Return $"Data Source={MPSync._MPSettings.LocalSQLServer};Initial Catalog={MPSync._MPSettings.LocalDBName};Persist Security Info=True;User ID={MPSync._MPSettings.LocalDBUsername};Password={MPSync._MPSettings.LocalDBPassword}"
        End Function

        Friend Shared Function GetNetworkConnectionString() As String
            Return $"Data Source={MPSync._MPSettings.NetworkSQLServer};Initial Catalog={MPSync._MPSettings.NetworkDBName};Persist Security Info=True;User ID={MPSync._MPSettings.NetworkDBUsername};Password={MPSync._MPSettings.NetworkDBPassword}"
        End Function

        ''' <summary>
        ''' Newest AppointmentLastUpdated on the remote side, read directly for LAN or through a
        ''' proxy for WEB. Failure gives DateTime.MinValue, which AppointmentsLastUpdated sees as a
        ''' difference unless the local read also failed.
        ''' </summary>
        Friend Function GetLastAppointmentUpdate(SyncTransport As String) As DateTime

            Dim result As DateTime

            Select Case SyncTransport

                Case "LAN" 'Network DB

                    Dim cm As New SqlCommand("SELECT MAX(AppointmentLastUpdated) FROM [Appointments]", New SqlConnection(GetNetworkConnectionString))

                    Try

                        cm.Connection.Open()
                        result = cm.ExecuteScalar
                        cm.Connection.Close()

                    Catch ex As Exception
                        _syncView.DLog("Error getting Remote Last Appointment Update: " & ex.Message)
                        result = DateTime.MinValue

                    Finally
                        cm.Connection.Close()
                    End Try

                Case "WEB" 'via proxy

                    Dim remoteProxy = New SqlSyncProviderProxy("Appointments", GetNetworkConnectionString(), TimeZoneInfo.Local.ToSerializedString, MPSync._MPSettings)
                    Try
                        result = remoteProxy.LastAppointmentUpdate
                    Catch ex As Exception
                        _syncView.DLog("Connection to server Failed")
                        result = DateTime.MinValue
                    Finally
                        remoteProxy.CloseProxy()
                    End Try

            End Select

            Return result

        End Function

        ''' <summary>
        ''' Remote appointment count by the same LAN or WEB route; -1 on failure or for any other
        ''' transport.
        ''' </summary>
        Friend Function GetAppointmentCount(SyncTransport As String) As Integer

            Dim result As Integer = -1
            Select Case SyncTransport

                Case "LAN" 'Network DB

                    Dim cm As New SqlCommand("SELECT COUNT(*) FROM [Appointments]", New SqlConnection(GetNetworkConnectionString))

                    Try
                        cm.Connection.Open()
                        result = cm.ExecuteScalar
                        cm.Connection.Close()

                    Catch ex As Exception
                        _syncView.DLog("Error getting Remote Appointment Count: " & ex.Message)
                        result = -1
                    Finally
                        cm.Connection.Close()
                    End Try

                Case "WEB" 'via proxy

                    Dim remoteProxy = New SqlSyncProviderProxy("Appointments", GetNetworkConnectionString(), TimeZoneInfo.Local.ToSerializedString, MPSync._MPSettings)
                    Try
                        result = remoteProxy.AppointmentCount
                    Catch ex As Exception
                        _syncView.DLog("Connection to server Failed")
                        result = -1
                    Finally
                        remoteProxy.CloseProxy()
                    End Try

            End Select

            Return result

        End Function

        ''' <summary>
        ''' Remote Notes count by the same route, -1 on failure. The result starts at 0, so a
        ''' transport other than LAN or WEB returns 0.
        ''' </summary>
        Friend Function GetNotesCount(SyncTransport As String) As Integer

            Dim result As Integer

            Select Case SyncTransport

                Case "LAN" 'Network DB

                    Dim cm As New SqlCommand("SELECT COUNT(*) FROM [Notes]", New SqlConnection(GetNetworkConnectionString))

                    Try
                        cm.Connection.Open()
                        result = cm.ExecuteScalar
                        cm.Connection.Close()

                    Catch ex As Exception
                        _syncView.DLog("Error getting Remote Notes Count: " & ex.Message)
                        result = -1
                    Finally
                        cm.Connection.Close()
                    End Try

                Case "WEB" 'via proxy

                    Dim remoteProxy = New SqlSyncProviderProxy("Notes", GetNetworkConnectionString(), TimeZoneInfo.Local.ToSerializedString, MPSync._MPSettings)
                    Try
                        result = remoteProxy.NotesCount
                    Catch ex As Exception
                        _syncView.DLog("Connection to server Failed")
                        result = -1
                    Finally
                        remoteProxy.CloseProxy()
                    End Try

            End Select

            Return result

        End Function

    End Class

    ''' <summary>
    ''' Runs the updater executable from the application folder against the local database with the
    ''' post-recreate switch, in a hidden window, and blocks the calling thread until it exits. Its
    ''' connection values come from MPLicense.Config rather than _MPSettings.
    ''' </summary>
    Public Sub PostRecreateTasks()


        Dim ProcessInfo = New ProcessStartInfo

        With ProcessInfo

            .FileName = Path.Combine(Application.StartupPath, "MPNetworkDBUpdater.exe")
            .Arguments = $" /I {MPLicense.Config.getLocalSQLServer} /D {MPLicense.Config.getLocalDBName} /U {MPLicense.Config.getLocalDBUsername} /P {MPLicense.Config.getLocalDBPassword} /POSTRECREATE"
            .WindowStyle = ProcessWindowStyle.Hidden

        End With

        Dim ReapplyRoutine As Process = Process.Start(ProcessInfo)
        ReapplyRoutine.WaitForExit()


    End Sub

End Class
