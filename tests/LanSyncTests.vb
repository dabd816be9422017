Imports vellaLix.MPPresenter

''' <summary>The database jobs over LAN: local and network databases are catalogs of the SQL Server stand-in.</summary>
<Collection("StandIns")>
Public Class LanSyncTests

    ''' <summary>
    ''' Builds a TestView over the settings and an MPSync that reports to it, then calls
    ''' CreateSyncMaster; the timer loop does not run until a caller invokes OnStart on the returned
    ''' Sync.
    ''' </summary>
    Private Shared Function Started(settings As MPSettings) As (Sync As MPSync, View As TestView)
        Dim view As New TestView(settings)
        Dim sync As New MPSync(view)
        sync.CreateSyncMaster()
        Return (sync, view)
    End Function

    Private Shared Function CheckAppointments(settings As MPSettings) As TestView
        ' Lowers ApptCheckFreq from the 300 that NewSettings sets to 1, so an appointment check
        ' comes round within the wait below.
        settings.ApptCheckFreq = 1
        Dim s = Started(settings)
        s.Sync.OnStart()
        Try
            ' An appointment check ends in one of three kinds of message. Has matches substrings,
            ' so "Appointment Count" also catches a line such as "Could not get Local Appointment
            ' Count".
            Assert.True(SpinWait.SpinUntil(Function() {"Appointments need", "Appointments checked", "Appointment Count"}.Any(AddressOf s.View.Has), 30000), "no appointment check ran")
            ' The answer reaches UpdateSyncUI separately from the message, so there is a short
            ' extra wait for SyncRequired. It is not asserted here because when a database is down
            ' it stays Nothing.
            SpinWait.SpinUntil(Function() s.View.SyncRequired.HasValue, 2000)
            Return s.View
        Finally
            ' A check that found differing books starts a Notes sync. Waiting for SyncCompleted
            ' before OnStop keeps the stop from landing in the middle of that sync.
            If s.View.Has("Start Notes sync") Then s.View.Completed.Wait(30000)
            s.Sync.OnStop()
        End Try
    End Function

    <Fact>
    Public Sub AppointmentCheck_DifferingBooks_NeedSyncing_AndStartANotesSync()
        Dim settings = NewSettings()
        ' The network book has 3 appointments and 2 notes, while the local book has 2 and 1. The
        ' counts differ, which is the case the check reports as needing syncing.
        Book("MPNetwork", 3, 2, #2026-12-01 10:00#)
        Book(settings.LocalDBName, 2, 1, #2026-12-01 10:00#)
        Dim view = CheckAppointments(settings)
        Assert.True(view.Has("Appointments need syncing"))
        Assert.True(view.SyncRequired)
        ' Saw polls rather than checking once, because the Notes sync reports its total after the
        ' check has already answered.
        Assert.True(view.Saw("Total records updated - Notes = 0"))
    End Sub

    <Fact>
    Public Sub AppointmentCheck_SameBooks_AreChecked()
        Dim settings = NewSettings()
        ' Both catalogs get the same counts and the same last-update time, so the check has
        ' nothing to sync.
        Book("MPNetwork", 2, 1, #2026-12-01 10:00#)
        Book(settings.LocalDBName, 2, 1, #2026-12-01 10:00#)
        Dim view = CheckAppointments(settings)
        Assert.True(view.Has("Appointments checked: "))
        Assert.False(view.SyncRequired)
        Assert.False(view.Has("Start Notes sync"))
    End Sub

    <Fact>
    Public Sub AppointmentCheck_LocalDatabaseDown_IsReported()
        Dim settings = NewSettings()
        ' Gives the network side its own catalog, named after this test's local catalog, so the
        ' shared MPNetwork catalog is not read.
        settings.NetworkDBName = "Empty" & settings.LocalDBName
        ' Points the local connection at port 1 on loopback, where the test expects no server to
        ' answer. Both local counts therefore fail.
        settings.LocalSQLServer = "127.0.0.1,1"
        Dim view = CheckAppointments(settings)
        Assert.True(view.Has("Could not get Local Note Count"))
        Assert.True(view.Has("Could not get Local Appointment Count"))
        ' SyncRequired staying Nothing shows that UpdateSyncUI was not called when the counts
        ' could not be read.
        Assert.Null(view.SyncRequired)
    End Sub

    <Fact>
    Public Sub SyncNow_ProvisionsMissingLocalScopes_AndSyncsEveryScope()
        Dim settings = NewSettings()
        Dim s = Started(settings)
        ' SyncNow runs without the timer loop, and its end is seen through SyncCompleted setting
        ' Completed.
        s.Sync.SyncNow(False)
        Assert.True(s.View.Completed.Wait(60000))
        ' These nine scope names match the nine scope_info rows counted at the end of this test,
        ' one per provisioned scope.
        For Each scope In {"Appointments", "Clients", "Consultations", "Notes", "Referral", "Maintenance", "Invoices", "Other", "AuditLog"}
            Assert.True(s.View.Has($"Total records updated - {scope} = 0"), scope)
        Next
        Assert.True(s.View.Has("Sync Completed"))
        Assert.True(s.View.Has("Finished sync"))
        Assert.False(s.View.SyncInProgress)
        Assert.Equal(9, CInt(Sql(settings.LocalDBName, "SELECT COUNT(*) FROM scope_info")))
    End Sub

    <Fact>
    Public Sub SyncNow_ScopeMissingOrNetworkDown_IsLogged_AndTheRunGoesOn()
        Dim settings = NewSettings()
        settings.VerboseLogging = True
        settings.NetworkDBName = "Partial" & settings.LocalDBName
        ' The network catalog gets a scope_info holding only two rows, Appointments (on table
        ' AppointmentNotes) and AuditLog. Any other scope, such as Referral, is reported as
        ' missing.
        Sql(settings.NetworkDBName, "CREATE TABLE scope_info(scope_name nvarchar(100), table_name nvarchar(100)); INSERT INTO scope_info VALUES('Appointments', 'AppointmentNotes'), ('AuditLog', 'AuditLog')")
        Dim s = Started(settings)
        s.Sync.SyncNow(False)
        Assert.True(s.View.Completed.Wait(60000))
        Assert.True(s.View.Has("The scope 'Referral' does not exist"))
        Assert.True(s.View.Has("Sync Completed"))
        ' VerboseLogging was set above, which is what puts the per-table "Looking for changes" and
        ' scope summary lines into the Synclog file.
        Dim log = LogText(settings, "Synclog")
        Assert.Contains("Looking for changes on Local - Appointment Notes", log)
        Assert.Contains("Scope summary: AuditLog", log)
        Assert.False(s.View.Has("Total records updated"))

        Dim down = NewSettings()
        ' With the network server unreachable, every scope-exists check fails. The AuditLog check
        ' is expected to log its retry message exactly three times.
        down.NetworkSQLServer = "127.0.0.1,1"
        Dim d = Started(down)
        d.Sync.SyncNow(False)
        Assert.True(d.View.Completed.Wait(60000))
        Assert.Equal(3, d.View.Messages.Where(Function(m) m = "Error checking if Scope Exists - Retry - AuditLog").Count())
    End Sub

    <Fact>
    Public Sub SyncNow_WithoutLocalDatabase_DoesNotSync_AndTheChecksGoOn()
        Dim settings = NewSettings()
        settings.LocalSQLServer = "127.0.0.1,1"
        Dim s = Started(settings)
        s.Sync.OnStart()
        ' Resets the property to the default Date, so the NotEqual at the end proves that the
        ' check loop set a new next-check time after the failed sync.
        s.View.NextApptCheckStartTime = Nothing
        s.Sync.SyncNow(False)
        Assert.True(s.View.Has("Failed Connection to local db"))
        ' Without a local database no sync starts, so Completed is never set and Wait returns
        ' False after 2 seconds.
        Assert.False(s.View.Completed.Wait(2000))
        Assert.False(s.View.SyncInProgress)
        Assert.NotEqual(Nothing, s.View.NextApptCheckStartTime)
        s.Sync.OnStop()
    End Sub

    <Theory>
    <InlineData(MPSync.ScopeGroup.Appointments, "Clients,Referral,Appointments,Consultations")>
    <InlineData(MPSync.ScopeGroup.Clients, "Clients,Consultations,Referral")>
    <InlineData(MPSync.ScopeGroup.Others, "Other")>
    <InlineData(MPSync.ScopeGroup.Invoices, "Invoices")>
    <InlineData(MPSync.ScopeGroup.Maintenance, "Maintenance")>
    <InlineData(MPSync.ScopeGroup.Notes, "Notes")>
    Public Sub SyncGroup_SyncsTheGroupsScopes_AndTurnsAwayASecondSync(group As MPSync.ScopeGroup, scopes As String)
        Dim s = Started(NewSettings())
        ' The second SyncGroup call comes while the first is still running, and it must be turned
        ' away with "Sync already in progress - skipping".
        s.Sync.SyncGroup(group)
        s.Sync.SyncGroup(MPSync.ScopeGroup.All)
        Assert.True(s.View.Completed.Wait(60000))
        Assert.True(s.View.Has("Sync already in progress - skipping"))
        ' Substring(9) removes the nine characters of "Syncing: ". For the Appointments group, the
        ' rest of each message joins in order to "Clients,Referral,Appointments,Consultations".
        Dim synced = s.View.Messages.Where(Function(m) m.StartsWith("Syncing: ")).Select(Function(m) m.Substring(9))
        Assert.Equal(scopes, String.Join(",", synced))
    End Sub

    <Fact>
    Public Sub CanConnectToWebSyncDB_AnswersWhetherTheNetworkVersionIsRead()
        Dim settings = NewSettings()
        Dim s = Started(settings)
        Assert.True(s.Sync.CanConnectToWebSyncDB())
        ' Changes NetworkSQLServer on the same settings object that MPSync already holds. The
        ' False answer that follows shows that the server name is read at call time.
        settings.NetworkSQLServer = "127.0.0.1,1"
        Assert.False(s.Sync.CanConnectToWebSyncDB())
        Assert.True(s.View.Has("Error getting Remote DB Version: "))
    End Sub

    <Fact>
    Public Sub CreateVersionTable_MakesTheVersionTableAnew()
        Dim settings = NewSettings()
        Dim s = Started(settings)
        ' Puts old values in the existing row and adds a second row. CreateVersionTable must leave
        ' a single row holding 4000 and 5000.
        Sql(settings.LocalDBName, "UPDATE Version SET DBVersion = '1', DBVersionV5 = 1; INSERT INTO Version VALUES('2', 2)")
        s.Sync.CreateVersionTable()
        Assert.Equal(1, CInt(Sql(settings.LocalDBName, "SELECT COUNT(*) FROM Version")))
        Assert.Equal("4000", Sql(settings.LocalDBName, "SELECT DBVersion FROM Version"))
        Assert.Equal(5000, CInt(Sql(settings.LocalDBName, "SELECT DBVersionV5 FROM Version")))
    End Sub

End Class
