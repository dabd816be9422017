Imports vellaLix.MPPresenter

''' <summary>Document sync, uploads, logs and the post-recreate step.</summary>
<Collection("StandIns")>
Public Class DocumentTests

    ''' <summary>
    ''' Both sides keep their documents in a "documents" subfolder. The side "local" picks
    ''' LocalDocumentFolder, and any other string, such as "network", picks RemoteDocumentPath.
    ''' </summary>
    Private Shared Function Docs(settings As MPSettings, side As String) As String
        Return Path.Combine(If(side = "local", settings.LocalDocumentFolder, settings.RemoteDocumentPath), "documents")
    End Function

    ''' <summary>
    ''' The parent folders are created first, so a name with subfolders such as "Letters/letter.pdf"
    ''' is written in one call. WriteAllText overwrites an existing file.
    ''' </summary>
    Private Shared Sub Put(folder As String, name As String, text As String)
        Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(folder, name)))
        File.WriteAllText(Path.Combine(folder, name), text)
    End Sub

    ''' <summary>Runs Docs Now and waits for the view to hear that it ended.</summary>
    Private Shared Function SyncDocs(settings As MPSettings) As TestView
        Dim view As New TestView(settings)
        Dim sync As New MPSync(view)
        sync.SyncDocs()
        ' The 30-second limit makes a sync that never reports its end fail the test instead of
        ' hanging it.
        Assert.True(view.FilesCompleted.Wait(30000))
        Return view
    End Function

    <Fact>
    Public Sub DocsNow_CopiesNewAndNewerFilesBothWays_AndLeavesFilteredOnes()
        Dim settings = NewSettings()
        Dim local = Docs(settings, "local"), network = Docs(settings, "network")
        Put(local, "Letters/letter.pdf", "letter")
        ' Both texts are nine characters, so the two a.txt files have the same size, and the
        ' network copy is made an hour older. The upload therefore offers an Update, which the
        ' test expects to be skipped at the application's request, leaving the network text
        ' unchanged.
        Put(local, "a.txt", "same size")
        Put(network, "a.txt", "same-size")
        File.SetLastWriteTime(Path.Combine(network, "a.txt"), Now.AddHours(-1))
        ' None of these may reach the network: the listing check below allows only Letters, Scans,
        ' a.txt and b.doc there.
        For Each excluded In {"x.tmp", "Trigger1.txt", "mysync.txt", "link.lnk", ".hidden"}
            Put(local, excluded, "stays")
        Next
        Put(network, "Scans/scan.jpg", "scan")
        ' The network b.doc is newer and its text longer. The download's Update of the local copy
        ' is expected in the log as OVERWRITE.
        Put(network, "b.doc", "newer and longer")
        Put(local, "b.doc", "older")
        File.SetLastWriteTime(Path.Combine(local, "b.doc"), Now.AddHours(-1))

        Dim view = SyncDocs(settings)

        Assert.Equal("File Sync completed successfully", view.FileSyncMessage)
        Assert.Equal("letter", File.ReadAllText(Path.Combine(network, "Letters", "letter.pdf")))
        Assert.Equal("scan", File.ReadAllText(Path.Combine(local, "Scans", "scan.jpg")))
        Assert.Equal("newer and longer", File.ReadAllText(Path.Combine(local, "b.doc")))
        Assert.Equal("same-size", File.ReadAllText(Path.Combine(network, "a.txt")))
        ' Ordinal order puts the capitalised folder names before the lower-case file names,
        ' because 'L' and 'S' sort below 'a', so the expected array is written in that order.
        Assert.Equal({"Letters", "Scans", "a.txt", "b.doc"}, Directory.GetFileSystemEntries(network).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n, StringComparer.Ordinal))
        Dim log = LogText(settings, "FileSynclog")
        Assert.Contains("Applied CREATE for file Letters/letter.pdf", log)
        Assert.Contains("Applied OVERWRITE for file b.doc", log)
        Assert.Contains("Skipped applying UPDATE for a.txt - ApplicationRequest", log)
    End Sub

    <Fact>
    Public Sub DocsNow_UploadOnly_CarriesTheSharedClientLayoutFile()
        Dim settings = NewSettings()
        settings.FileUploadOnly = True
        ' With uploads only and UsePersonalClientLayout at 0, the layout file must still go up.
        ' The network-only file must not come down, and no network-to-local pass may appear in the
        ' log.
        settings.UsePersonalClientLayout = 0
        Put(Docs(settings, "local"), "PracticeClientDetailsLayout.xml", "<layout/>")
        Put(Docs(settings, "network"), "network only.doc", "stays on the network")
        Dim view = SyncDocs(settings)
        Assert.Equal("<layout/>", File.ReadAllText(Path.Combine(Docs(settings, "network"), "PracticeClientDetailsLayout.xml")))
        Assert.False(File.Exists(Path.Combine(Docs(settings, "local"), "network only.doc")))
        Dim log = LogText(settings, "FileSynclog")
        Assert.DoesNotContain("network > local", log)
        Assert.DoesNotContain("copy error", log)
    End Sub

    <Fact>
    Public Sub DocsNow_RunsDailyAtTheSetTime()
        Dim settings = NewSettings()
        Put(Docs(settings, "local"), "daily.txt", "daily")
        Dim view As New TestView(settings)
        Dim sync As New MPSync(view)
        ' The daily time is set from a moment a minute ahead, so it falls after OnStart. For
        ' example, at 10:15:40 the time is 10:16, about 20 seconds away. The 90-second wait covers
        ' up to a full minute plus the sync.
        Dim due = Now.AddSeconds(60)
        settings.DailyDocSyncTimeHour = due.Hour
        settings.DailyDocSyncTimeMinute = due.Minute
        sync.OnStart()
        Try
            Assert.True(view.FilesCompleted.Wait(90000))
            Assert.True(File.Exists(Path.Combine(Docs(settings, "network"), "daily.txt")))
        Finally
            ' OnStop runs in Finally so that the scheduled run stops even when an assertion fails.
            sync.OnStop()
        End Try
    End Sub

    <Fact>
    Public Sub DocsNow_RefusesUnsetSameOrMissingFolders()
        Dim unset = NewSettings()
        unset.LocalDocumentFolder = ""
        SyncDocs(unset)
        Assert.Contains("File Sync aborted Local Document folder location is not set", LogText(unset, "FileSynclog"))

        Dim same = NewSettings()
        ' A trailing backslash alone must not make the paths count as different. The sync is
        ' expected to abort just as for identical folders.
        same.RemoteDocumentPath = same.LocalDocumentFolder & "\"
        SyncDocs(same)
        Assert.Contains("File Sync aborted Local and Remote Document folders are the same", LogText(same, "FileSynclog"))

        Dim missing = NewSettings()
        Dim view As New TestView(missing)
        Dim sync As New MPSync(view)
        sync.SyncDocs()
        Assert.True(view.Saw("File Sync completed successfully"))
        ' Directory.Delete without recursion throws on a folder with content. This step relies on
        ' the network documents folder staying empty after a sync with no documents.
        Directory.Delete(Docs(missing, "network"))
        sync.SyncDocs()
        Assert.True(view.Saw("Network folder not available. Please check Options."))
        Assert.Contains("Network folder not available. Please check Options.", LogText(missing, "FileSynclog"))
    End Sub

    <Fact>
    Public Sub DocsNow_WhileASyncRuns_IsTurnedAway()
        Dim settings = NewSettings()
        ' Two thousand files keep the first sync busy long enough that the second call, made once
        ' the log shows changes being synchronized, arrives while it is still running.
        For i = 1 To 2000
            Put(Docs(settings, "local"), $"many/{i}.txt", "x")
        Next
        Dim view As New TestView(settings)
        Dim sync As New MPSync(view)
        sync.SyncDocs()
        Assert.True(SpinWait.SpinUntil(Function() LogText(settings, "FileSynclog").Contains("Synchronizing changes"), 30000))
        sync.SyncDocs()
        Assert.True(view.Has("**Aborting FileSync Start - another sync already in progress**"))
        Assert.True(view.Saw("File Sync completed successfully", 60))
    End Sub

    <Fact>
    Public Sub DocsNow_WithCredentials_LogsThatTheDriveCouldNotBeMapped()
        Dim settings = NewSettings()
        ' With both credentials set, the sync is expected to try to map a drive. The test expects
        ' that attempt to fail, to be logged, and to be reported to the view as a lost connection.
        settings.SyncU = "user"
        settings.SyncP = "secret"
        Dim view = SyncDocs(settings)
        Assert.Contains("Error mapping drive - ", LogText(settings, "FileSynclog"))
        Assert.Equal("Unable to connect to Network Storage location", view.FileSyncMessage)
    End Sub

    <Fact>
    Public Sub UploadFile_CopiesIntoTheFilesFolderOnTheNetwork_OrLogsWhyNot()
        Dim settings = NewSettings()
        Dim sync As New MPSync(New TestView(settings))
        Put(settings.LocalDocumentFolder, "Letters/up.pdf", "upload")
        ' The path keeps its subfolder. The copy is expected directly under RemoteDocumentPath,
        ' not in its documents subfolder.
        MPSync.UploadFile(settings.LocalDocumentFolder & "\Letters\up.pdf")
        Assert.Equal("upload", File.ReadAllText(Path.Combine(settings.RemoteDocumentPath, "Letters", "up.pdf")))

        ' A bare name with no folder is expected to fail, and the failure is logged to Synclog
        ' rather than FileSynclog.
        MPSync.UploadFile("nofolder.pdf")
        Assert.Contains("Unable to upload file nofolder.pdf - ", LogText(settings, "Synclog"))
    End Sub

    <Fact>
    Public Sub ClearLogs_MovesTheDaysLogsAside_AndStartsNewOnes()
        Dim settings = NewSettings()
        Dim sync As New MPSync(New TestView(settings))
        Logger.ClearLogs()
        ' Each log is expected to be moved aside under its name, the day as yyyy-MM-dd and the
        ' suffix ".txt_0.txt", with a new log started in its place. The moved file and the new one
        ' are checked for different wordings, "log file" and "logfile".
        Dim day = Format(Today, "yyyy-MM-dd")
        For Each name In {"Synclog", "FileSynclog"}
            Assert.Contains("New log file created", File.ReadAllText(Path.Combine(settings.SyncLog, $"{name}_{day}.txt_0.txt")))
            Assert.Contains("New logfile created", LogText(settings, name))
        Next
    End Sub

    <Fact>
    Public Sub PostRecreateTasks_RunsTheDatabaseUpdaterWithTheLocalDatabase()
        Dim settings = NewSettings()
        Dim sync As New MPSync(New TestView(settings))
        Dim log = Path.Combine(Path.GetTempPath(), "MPNetworkDBUpdater.log")
        ' The updater's command line is expected in this temp file. Deleting the file first keeps
        ' a line from an earlier run from passing the check.
        File.Delete(log)
        sync.PostRecreateTasks()
        Assert.Contains($"/I {SqlServer} /D {settings.LocalDBName} /U sa /P pw /POSTRECREATE", File.ReadAllText(log))
    End Sub

End Class
