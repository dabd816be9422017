Imports vellaLix.MPPresenter

Module Program

    Sub Main()
        Application.EnableVisualStyles()
        ' VistaTools.ReadMPUpdateData is given a fresh MPSettings holding the property defaults.
        ' The object it returns is the one settings instance the window keeps and hands to MPSync
        ' through ISyncView.Settings.
        Application.Run(New MainWindow(VistaTools.ReadMPUpdateData(New MPSettings)))
    End Sub

End Module

''' <summary>
''' The main window: it starts MPSync when it loads, stops it when it closes, and shows what MPSync
''' tells the view.
''' </summary>
Public Class MainWindow
    Inherits Form
    Implements ISyncView

    Friend WithEvents SyncNowButton As New Button With {.Text = "Sync Now", .AutoSize = True}
    Friend WithEvents DocsNowButton As New Button With {.Text = "Docs Now", .AutoSize = True}
    Friend ReadOnly NextCheckLabel As New Label With {.AutoSize = True, .Padding = New Padding(0, 8, 0, 0)}
    Friend ReadOnly SyncNeededLabel As New Label With {.AutoSize = True, .Padding = New Padding(0, 8, 0, 0), .Text = "Sync needed", .ForeColor = Color.Red, .Visible = False}
    Friend ReadOnly StatusList As New ListBox With {.Dock = DockStyle.Fill, .HorizontalScrollbar = True}
    Private ReadOnly _settings As MPSettings
    ''' <summary>
    ''' _sync is set only in the Load handler. The button and FormClosing handlers use it without a
    ''' check, so they rely on Load having run.
    ''' </summary>
    Private _sync As MPSync
    Private _nextApptCheckStartTime As DateTime

    Public Sub New(settings As MPSettings)
        _settings = settings
        Text = "MPSync"
        Size = New Size(900, 500)
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        bar.Controls.AddRange({SyncNowButton, DocsNowButton, NextCheckLabel, SyncNeededLabel})
        Controls.Add(StatusList)
        Controls.Add(bar)
    End Sub

    ''' <summary>
    ''' MPSync is made here because the window handle exists by now, and OnWindowThread needs that
    ''' handle for InvokeRequired and BeginInvoke.
    ''' </summary>
    Private Sub MainWindow_Load(sender As Object, e As EventArgs) Handles Me.Load
        _sync = New MPSync(Me)
        _sync.OnStart()
    End Sub

    ''' <summary>
    ''' Stops MPSync on every close, and this handler never cancels the close.
    ''' </summary>
    Private Sub MainWindow_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        _sync.OnStop()
    End Sub

    Private Sub SyncNowButton_Click(sender As Object, e As EventArgs) Handles SyncNowButton.Click
        _sync.SyncNow(False)
    End Sub

    Private Sub DocsNowButton_Click(sender As Object, e As EventArgs) Handles DocsNowButton.Click
        _sync.SyncDocs()
    End Sub

    ''' <summary>MPSync calls the view from its worker and timer threads too.</summary>
    Private Sub OnWindowThread(action As Action)
        ' BeginInvoke queues the action and returns at once, so a worker or timer thread never
        ' waits on the window.
        If InvokeRequired Then
            BeginInvoke(action)
        Else
            action()
        End If
    End Sub

    Public Sub UpdateUI(message As String) Implements ISyncView.UpdateUI
        ' Lines are only ever added, so the list grows for as long as the window is open.
        OnWindowThread(Sub() StatusList.Items.Add(message))
    End Sub

    Public Sub SyncCompleted() Implements ISyncView.SyncCompleted
        UpdateUI("Sync completed")
    End Sub

    ''' <summary>
    ''' success is not used, so a failed file sync is listed like any other message.
    ''' </summary>
    Public Sub FileSyncCompleted(message As String, success As Boolean) Implements ISyncView.FileSyncCompleted
        UpdateUI(message)
    End Sub

    Public Sub UpdateSyncUI(SyncRequired As Boolean) Implements ISyncView.UpdateSyncUI
        OnWindowThread(Sub() SyncNeededLabel.Visible = SyncRequired)
    End Sub

    Public ReadOnly Property Settings As MPSettings Implements ISyncView.Settings
        Get
            Return _settings
        End Get
    End Property

    Public Property NextApptCheckStartTime As DateTime Implements ISyncView.NextApptCheckStartTime
        Get
            Return _nextApptCheckStartTime
        End Get
        Set(value As DateTime)
            ' The field changes at once on the calling thread, so the getter gives the new value
            ' before the label shows it.
            _nextApptCheckStartTime = value
            OnWindowThread(Sub() NextCheckLabel.Text = $"Next appointment check: {value}")
        End Set
    End Property

    ''' <summary>
    ''' These two values are stored for MPSync, and the window does not show them.
    ''' </summary>
    Public Property NextFullSyncStartTime As DateTime Implements ISyncView.NextFullSyncStartTime

    Public Property SyncInProgress As Boolean Implements ISyncView.SyncInProgress

    Public ReadOnly Property IsOnline As Boolean Implements ISyncView.IsOnline
        Get
            ' This is true when any network connection is up, which says nothing about whether the
            ' sync servers answer.
            Return My.Computer.Network.IsAvailable
        End Get
    End Property

End Class
