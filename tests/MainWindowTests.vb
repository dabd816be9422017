''' <summary>
''' Opens a MainWindow on fresh settings and checks that the startup lines reach the status list,
''' the next-check label and both log files, and that closing the window writes "Service stopped" to
''' Synclog.
''' </summary>
<Collection("StandIns")>
Public Class MainWindowTests

    <Fact>
    Public Sub MainWindow_StartsMPSyncWhenItOpens_AndStopsItWhenItCloses()
        Dim settings = NewSettings()
        Dim window As New MainWindow(settings)
        window.Show()
        ' DoEvents runs the window's queued messages, so the startup output is in StatusList
        ' before it is read.
        Application.DoEvents()
        Dim lines = window.StatusList.Items.Cast(Of String)().ToList()
        Assert.Contains($"Startup - RemoteServer: {SqlServer} RemoteDB: MPNetwork", lines)
        Assert.Contains($"Startup - LocalServer: {SqlServer} LocalDB: {settings.LocalDBName}", lines)
        Assert.StartsWith("Next appointment check: ", window.NextCheckLabel.Text)
        Assert.Contains("Startup - LocalServer", LogText(settings, "FileSynclog"))
        Assert.Contains("New log file created", LogText(settings, "Synclog"))

        window.Close()
        Assert.Contains("Service stopped", LogText(settings, "Synclog"))
    End Sub

End Class
