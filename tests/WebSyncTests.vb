Imports Microsoft.Synchronization
Imports Microsoft.Synchronization.Data
Imports vellaLix.MPPresenter
Imports MPSync.SyncService

''' <summary>The database jobs over WEB, through SqlSyncProviderProxy and the web sync service stand-in.</summary>
<Collection("StandIns")>
Public Class WebSyncTests

    <Fact>
    Public Sub AppointmentCheck_ReadsTheNetworkSideFromTheService()
        Dim settings = NewSettings("WEB")
        settings.ApptCheckFreq = 1
        ' Appointment counts and times match, but notes are 2 against 1. The test expects a Notes
        ' sync to start while the appointment book is still reported as checked, with no sync
        ' required.
        Book("MPNetwork", 3, 2, #2026-12-02 09:00#)
        Book(settings.LocalDBName, 3, 1, #2026-12-02 09:00#)
        Dim view As New TestView(settings)
        Dim sync As New MPSync(view)
        sync.OnStart()
        Try
            Assert.True(view.Saw("Start Notes sync"))
            Assert.True(view.Completed.Wait(30000))
            ' Waits for the answer only after the Notes sync has completed, and allows 30 seconds
            ' for it.
            Assert.True(SpinWait.SpinUntil(Function() view.SyncRequired.HasValue, 30000))
            Assert.True(view.Has("Appointments checked: "))
            Assert.False(view.SyncRequired)
        Finally
            sync.OnStop()
        End Try
    End Sub

    <Fact>
    Public Sub SyncNow_ProvisionsFromTheServicesDescription_AndSyncsThroughTheProxy()
        SynchronizationContext.SetSynchronizationContext(Nothing)
        Dim settings = NewSettings("WEB")
        Dim view As New TestView(settings)
        Dim sync As New MPSync(view)
        sync.SyncNow(False)
        Assert.True(view.Completed.Wait(60000))
        Assert.True(view.Has("Total records updated - Invoices = 0"))
        Assert.True(view.Has("Sync Completed"))
        ' All nine local scopes are provisioned from the descriptions that the service hands back.
        Assert.Equal(9, CInt(Sql(settings.LocalDBName, "SELECT COUNT(*) FROM scope_info")))
    End Sub

    <Fact>
    Public Sub ServiceDown_CanConnectToWebSyncDBIsFalse_AndTheChecksReportItAndGoOn()
        Dim settings = NewSettings("WEB")
        Dim view As New TestView(settings)
        Dim sync As New MPSync(view)
        sync.CreateSyncMaster()
        Assert.True(sync.CanConnectToWebSyncDB())
        ' Stops the service partway through the test. The Finally block starts it again so that
        ' later tests in the collection find it running.
        StopWebSync()
        Try
            Assert.False(sync.CanConnectToWebSyncDB())
            Assert.True(view.Has("Connection to server Failed"))

            settings.ApptCheckFreq = 1
            sync.OnStart()
            Assert.True(view.Saw("Could not get Remote Note Count"))
            Assert.True(view.Saw("Could not get Remote Appointment Count"))
            ' With both remote counts failing, the check skips the book comparison and the loop
            ' carries on.
            Assert.True(view.Saw("skipping Appointment Book check"))
            sync.OnStop()
        Finally
            StartWebSync()
        End Try
    End Sub

    <Fact>
    Public Sub SqlSyncContractClient_EveryOperationAnswersFromTheService()
        Dim catalog = NewSettings().LocalDBName
        Book(catalog, 2, 1, #2026-12-03 08:30#)
        ' Calls the service client directly, without MPSync, against a fresh catalog that Book has
        ' just filled.
        Dim client As New SqlSyncContractClient()
        client.Initialize("Notes", $"Data Source={SqlServer};Initial Catalog={catalog};User ID=sa;Password=pw")
        ' NeedsScope is True until a description with a single Notes table is created, and False
        ' afterwards.
        Assert.True(client.NeedsScope())
        Dim description As New DbSyncScopeDescription("Notes")
        description.Tables.Add(New DbSyncTableDescription("Notes"))
        client.CreateScopeDescription(description)
        Assert.False(client.NeedsScope())
        Assert.Equal("Notes", client.GetScopeDescription("Notes").Tables.Single().GlobalName)

        ' Counts follow from the Book call above, which wrote 2 appointments and 1 note.
        Assert.Equal({2, 1}, {client.AppointmentCount(), client.NotesCount()})
        Assert.Equal({#2026-12-03 08:30#, #2026-12-03 08:30#}, {client.LastAppointmentUpdate(), client.LastNotesUpdate()})
        ' These are the same version values that CreateVersionTable writes in LanSyncTests.
        Assert.Equal({4000, 5000}, {client.NetworkDBVersion(), client.NetworkDBVersionV5()})
        client.SetClientTimeZone(TimeZoneInfo.Local.ToSerializedString())

        ' Runs one sync session with no changes: GetChanges returns an empty batch, and applying
        ' it reports 0 changes.
        client.BeginSession(SyncProviderPosition.Remote)
        Dim parameters = client.GetKnowledge()
        Dim changes = client.GetChanges(parameters.BatchSize, parameters.DestinationKnowledge)
        Assert.Empty(changes.ChangeBatch.Items)
        Assert.Equal(0UI, client.ApplyChanges(ConflictResolutionPolicy.ApplicationDefined, changes.ChangeBatch, changes.DataRetriever).ChangesApplied)
        client.EndSession()

        ' The batch name includes the catalog, so each run checks a name that no earlier upload
        ' used before asserting False.
        Dim batch As Byte() = {1, 2, 3}
        Assert.False(client.HasUploadedBatchFile("batch" & catalog, "peer"))
        client.UploadBatchFile("batch" & catalog, batch, "peer")
        Assert.True(client.HasUploadedBatchFile("batch" & catalog, "peer"))
        Assert.Equal(batch, client.DownloadBatchFile("batch" & catalog))
        ' Cleanup runs before Close, while the channel is still open.
        client.Cleanup()
        client.Close()
    End Sub

End Class
