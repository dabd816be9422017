Imports System
Imports Microsoft.Synchronization
Imports Microsoft.Synchronization.Files
Imports Microsoft.Synchronization.Data
Imports Microsoft.Synchronization.Data.SqlServer
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.IO
Imports MPLicense
Imports System.Security.Cryptography
Imports System.Text
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Data
Imports myPractice.MPPresenter

''' <summary>
''' Writes timestamped log lines to per-day text files and runs a file synchronisation between a
''' local document folder and a network or web share, and separately encrypts and decrypts strings.
''' LoadLogger must be called with the settings before any logging, because both log paths are built
''' from the settings' SyncLog folder on every call. FileSync checks its settings and the share
''' connection, detects changes on both replicas, then runs one Sync Framework session from local to
''' network and, unless upload-only is set, a second one from network to local. Every step of a sync
''' is reported through fLog into the file-sync log. CryptorEngine uses TripleDES with a key read
''' from a resource and returns or accepts Base64 text.
''' </summary>
Module Logger

    ''' <summary>
    ''' Stores the settings that sl, fsl and Log read; calling Log, fLog or ClearLogs before this
    ''' fails on the unset reference, and that error is not one the write calls catch.
    ''' </summary>
    Sub LoadLogger(MPS As MPSettings)
        _mPS = MPS
    End Sub

    ''' <summary>
    ''' Starts False and is the only switch fLog checks for verbose messages; Log checks the
    ''' settings' VerboseLogging instead.
    ''' </summary>
    Public VerboseLoggingOn As New Boolean

    ''' <summary>
    ''' The date is read on every access, so messages after midnight go to a new file. With no name
    ''' the file is "&lt;SyncLog&gt;\Synclog_yyyy-MM-dd.txt"; with a name such as "Main" it is
    ''' "&lt;SyncLog&gt;\Main_Synclog_yyyy-MM-dd.txt".
    ''' </summary>
    Private ReadOnly Property sl(Optional ByVal dbname As String = "") As String
        Get
            Dim logpath As String = _mPS.SyncLog
            Select Case dbname.Length
                Case 0
                    Return String.Format("{0}\Synclog_{1}.txt", logpath, Format(Date.Now, "yyyy-MM-dd"))
                Case Else
                    Return String.Format("{0}\{2}_Synclog_{1}.txt", logpath, Format(Date.Now, "yyyy-MM-dd"), dbname)
            End Select
        End Get
    End Property

    Private _mPS As MPSettings

    ''' <summary>
    ''' Non-verbose messages are always written; verbose ones are written only when the settings
    ''' enable verbose logging. Each line is "&lt;current date and time&gt; - &lt;message&gt;"
    ''' followed by CRLF.
    ''' </summary>
    Public Sub Log(ByVal message As String, Optional ByVal verboseMessage As Boolean = False)
        If verboseMessage = False OrElse _mPS.VerboseLogging = True Then
            Try
                ' AppendAllText creates the day's file if it does not exist yet, so no setup step
                ' is needed.
                File.AppendAllText(sl, String.Format("{0} - {1}{2}", Date.Now, message, vbCrLf))
            Catch ex As IOException
            Catch ex2 As UnauthorizedAccessException
                ' An IOException is dropped without any notice, while a denied write shows a
                ' message box, which blocks the calling thread until it is closed.
                MsgBox(String.Concat("Error - unable to write to the Sync Log File at ", sl), MsgBoxStyle.Critical, "MelreLio")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Renames today's sync log and today's file-sync log out of the way so that new ones start
    ''' fresh. Each loop ends at once if its file does not exist.
    ''' </summary>
    Public Sub ClearLogs()
        Dim i As Integer = 0
        Dim complete As Boolean = Not File.Exists(sl)
        Do Until complete = True
            Try
                Dim newFile = My.Computer.FileSystem.GetFileInfo(sl)
                ' The new name keeps the full old name and adds a suffix. For example
                ' Synclog_yyyy-MM-dd.txt becomes Synclog_yyyy-MM-dd.txt_0.txt, or _1.txt if _0 is
                ' already taken, and so on.
                My.Computer.FileSystem.MoveFile(sl, Path.Combine(newFile.DirectoryName, $"{newFile.Name}_{i}.txt"))
                ' The original path no longer exists after the move, so this write creates a new
                ' file holding only this line.
                Log("New logfile created")
                complete = True
            Catch ex As Exception
                ' Only a name already taken is tried again, under the next number.
                If Not File.Exists($"{sl}_{i}.txt") Then Exit Do
                i += 1
            End Try
        Loop

        i = 0
        ' Same rename-and-retry loop for the file-sync log, restarting the suffix count at 0.
        complete = Not File.Exists(fsl)
        Do Until complete = True
            Try
                Dim newFile = My.Computer.FileSystem.GetFileInfo(fsl)
                My.Computer.FileSystem.MoveFile(fsl, Path.Combine(newFile.DirectoryName, $"{newFile.Name}_{i}.txt"))
                fLog("New logfile created")
                complete = True
            Catch ex As Exception
                If Not File.Exists($"{fsl}_{i}.txt") Then Exit Do
                i += 1
            End Try
        Loop

    End Sub

    ''' <summary>
    ''' Same line format as Log but written to the file-sync log, and verbose messages depend on
    ''' VerboseLoggingOn rather than on the settings.
    ''' </summary>
    Public Sub fLog(ByVal message As String, Optional ByVal verboseMessage As Boolean = False)

        If verboseMessage = False OrElse VerboseLoggingOn = True Then
            Try
                File.AppendAllText(fsl, String.Format("{0} - {1}{2}", Date.Now, message, vbCrLf))
            Catch ex As IOException
            Catch ex2 As UnauthorizedAccessException
                MsgBox("Error - unable to write to the Sync Log File at " & fsl, MsgBoxStyle.Critical, "MelreLio")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Gives "&lt;SyncLog&gt;\FileSynclog_yyyy-MM-dd.txt" for the current day, rebuilt on each
    ''' access.
    ''' </summary>
    Private ReadOnly Property fsl() As String
        Get
            Dim logpath As String = _mPS.SyncLog
            Return String.Format("{0}\FileSynclog_{1}.txt", logpath, Format(Date.Now, "yyyy-MM-dd"))
        End Get
    End Property

End Module

''' <summary>
''' The result of the most recent sync is reported in FileSyncMsg and FileSyncResult. The two
''' providers are kept in fields so that the change handlers and Dispose can reach them.
''' </summary>
Public Class FileSync
    Implements IDisposable
    Public FileSyncMsg As String
    Public FileSyncResult As Boolean

    Private ReadOnly networkStorage As String
    Private ReadOnly localStorage As String
    Private downloadStatistics As SyncOperationStatistics
    Private uploadStatistics As SyncOperationStatistics
    ''' <summary>
    ''' Set while a sync runs and cleared in the Finally of each one-way pass or in the failure
    ''' path. SyncFiles refuses to start while it is set.
    ''' </summary>
    Public filesyncInProgress As Boolean
    Private ReadOnly MPSettings As MPSettings

#Region "File sync"

    ''' <summary>
    ''' The two folder paths are fixed here, so any change of the settings after construction needs
    ''' a new instance.
    ''' </summary>
    Sub New(ByVal Settings As MPSettings)
        MPSettings = Settings
        localStorage = MPSettings.LocalDocumentFolder
        networkStorage = MPSettings.RemoteDocumentPath
    End Sub

    ''' <summary>
    ''' Private, so that callers outside the class cannot build an instance without settings.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Reports success without mapping anything while a sync is running. Otherwise it tries to
    ''' reach the share and sets the failure message when that does not work.
    ''' </summary>
    Function CheckConnection() As Boolean
        If filesyncInProgress Then Return True
        If ConnectToNetworkStorage(networkStorage) = True Then Return True
        FileSyncMsg = "Unable to connect to Network Storage location"
        FileSyncResult = False
        Return False
    End Function

    ''' <summary>
    ''' The checks run in order, and each one ends the call after a log line without setting
    ''' FileSyncMsg. An unset path, identical paths or a running sync all stop here before any
    ''' network access.
    ''' </summary>
    Public Sub SyncFiles()
        If String.IsNullOrEmpty(localStorage) Then
            Me.fileLog("File Sync aborted Local Document folder location is not set")
            Return
        End If
        If String.IsNullOrEmpty(networkStorage) Then
            Me.fileLog("File Sync aborted Network Document folder location is not set")
            Return
        End If
        ' This is an exact, case-sensitive string compare. "C:\Docs" and "c:\docs\" count as
        ' different folders.
        If localStorage = networkStorage Then
            Me.fileLog("File Sync aborted Local and Remote Document folders are the same")
            Return
        End If
        If filesyncInProgress = True Then
            Me.fileLog("File Sync in progress - aborting new sync")
            Return
        End If

        If CheckConnection() = False Then Return

        Me.fileLog("******************** New file sync initiated ********************")
        SyncFiles_Internal()
    End Sub

    ''' <summary>
    ''' Works out the network replica path, checks that both folders exist, then runs detection and
    ''' the one-way passes. Any exception is caught here and turned into FileSyncMsg and
    ''' FileSyncResult.
    ''' </summary>
    Private Sub SyncFiles_Internal()
        ' When FileUploadOnly is set, only the local-to-network pass runs.
        Dim makeTombstones As Boolean = MPSettings.FileUploadOnly
        Dim replicaAPath As String = ""
        replicaAPath = localStorage

        Dim replicaBPath As String
        If networkStorage.ToLower.EndsWith("documents") Then
            replicaBPath = networkStorage
        ElseIf MPSettings.SyncTransport = "LAN" Then
            replicaBPath = Path.Combine(networkStorage, "documents")
        Else
            replicaBPath = networkStorage & "/documents"
        End If

        If Directory.Exists(localStorage) = False Then
            FileSyncMsg = String.Format("Local folder not available or not selected - {0}. Please check Options.", localStorage)
            FileSyncResult = False
            Me.fileLog(FileSyncMsg)
            Return
        End If
        If MPSettings.SyncTransport = "WEB" Then
            replicaBPath = replicaBPath.Replace("http://", "\\")
            replicaBPath = replicaBPath.Replace("https://", "\\")
            replicaBPath = replicaBPath.Replace("/", "\")
        End If


        If Directory.Exists(replicaBPath) = False Then
            FileSyncMsg = "Network folder not available. Please check Options."
            FileSyncResult = False
            Me.fileLog(FileSyncMsg)
            Return
        End If
        Try
            ' Set before the first provider is created, so that a SyncFiles call arriving during
            ' the sync is refused.
            filesyncInProgress = True
            Dim dirSyncOptions As FileSyncOptions
#If FILESYNC_EXPLICITDETECTCHANGES Then
            dirSyncOptions = FileSyncOptions.ExplicitDetectChanges Or _
                             FileSyncOptions.RecycleDeletedFiles Or _
                             FileSyncOptions.RecyclePreviousFileOnUpdates Or _
                             FileSyncOptions.RecycleConflictLoserFiles Or _
                             FileSyncOptions.CompareFileStreams
#Else
            dirSyncOptions = FileSyncOptions.RecycleDeletedFiles Or FileSyncOptions.RecyclePreviousFileOnUpdates Or FileSyncOptions.RecycleConflictLoserFiles Or FileSyncOptions.CompareFileStreams
#End If
            ' Setup filter for file synchronization
            Dim dirSyncFilter As New FileSyncScopeFilter
            ' Hidden and temporary files are skipped. The name excludes keep metadata files
            ' (including the per-computer ".metadata" files created below), shortcuts, temp files
            ' and sync log or trigger text files out of both replicas.
            dirSyncFilter.AttributeExcludeMask = FileAttributes.Hidden Or FileAttributes.Temporary
            dirSyncFilter.FileNameExcludes.Add("*.lnk")
            dirSyncFilter.FileNameExcludes.Add("*.metadata")
            dirSyncFilter.FileNameExcludes.Add("Trigger*.txt")
            dirSyncFilter.FileNameExcludes.Add("*.tmp")
            dirSyncFilter.FileNameExcludes.Add("*sync*.txt")

            Me.fileLog("Starting local file change detection - " & replicaAPath)

            ' The local replica is scanned with default metadata settings. The network replica is
            ' scanned with its metadata kept in the local folder, matching the provider settings
            ' used by the one-way passes.
            DetectChangesOnFileSystemReplica(replicaAPath, dirSyncFilter, dirSyncOptions, False)
            Me.fileLog("Starting network file change detection - " & replicaBPath)

            DetectChangesOnFileSystemReplica(replicaBPath, dirSyncFilter, dirSyncOptions, True)

            'First we need to send all the files that are TOMBSTONED from the local machine to server/application

            uploadStatistics = SyncFileSystemReplicaOneWay(replicaAPath, replicaBPath, dirSyncFilter, dirSyncOptions, True)

            ' The statistics come from the local-to-network session.
            Me.fileLog($"Local - Upload {uploadStatistics.UploadChangesTotal} Download {uploadStatistics.DownloadChangesTotal}")


            'Upload updated files from local - Server

            'Download files updated on the server
            If makeTombstones = False Then
                Me.fileLog("Starting file sync - network > local")

                ' The paths are passed in the same order as in the upload call; the False flag
                ' makes SyncFileSystemReplicaOneWay swap the roles, so the network replica becomes
                ' the source and the local folder the target.
                downloadStatistics = SyncFileSystemReplicaOneWay(replicaAPath, replicaBPath, dirSyncFilter, dirSyncOptions, False)

                Me.fileLog($"Remote - Upload {downloadStatistics.UploadChangesTotal} Download {downloadStatistics.DownloadChangesTotal}")

            End If


            FileSyncMsg = "File Sync completed successfully"
            FileSyncResult = True
        Catch ex As System.Exception
            ' A failure in the first pass skips the second. Both messages are set here, so callers
            ' see the exception text in FileSyncMsg.
            filesyncInProgress = False
            FileSyncMsg = "Sync Failed - Error: " & ex.Message
            FileSyncResult = False
            Me.fileLog(vbLf & $"Exception from File Sync Provider:{vbLf}{ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Kept as fields so that the handlers and Dispose can reach the providers of the current pass.
    ''' </summary>
    Private WithEvents sourceProvider As FileSyncProvider
    Private WithEvents targetProvider As FileSyncProvider
    ''' <summary>
    ''' Returns True without mapping on LAN when neither a user name nor a password is set. In every
    ''' other case the result of MapDrv decides, and any exception counts as False.
    ''' </summary>
    Friend Function ConnectToNetworkStorage(ByVal NetworkLocationAndFolder As String) As Boolean
        fileLog("Network Location And Folder: " & NetworkLocationAndFolder)

        If String.IsNullOrEmpty(MPSettings.SyncU) And String.IsNullOrEmpty(MPSettings.SyncP) AndAlso MPSettings.SyncTransport = "LAN" Then
            fileLog("No credentials supplied - LAN Sync - Skip Mapping Drive")
            Return True
        End If
        Dim mp As New MapDrive
        Try
            Dim mpsu As String = MPSettings.SyncU
            Dim mpsp As String = MPSettings.SyncP

            Dim acct As String = String.Format("{0}\{1}", MPSettings.Domain, mpsu)
            Dim pass As String = mpsp

            If mp.MapDrv(NetworkLocationAndFolder, acct, pass) = True Then
                fileLog("Drive connected")
                Return True
            Else
                fileLog("Error mapping drive")
                Return False
            End If
        Catch e As Exception
            fileLog("Error mapping drive - " & e.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A provider is created only for the scan and always released in the Finally. The Network flag
    ''' picks both the metadata location and which count handler logs the result.
    ''' </summary>
    Public Sub DetectChangesOnFileSystemReplica(ByVal replicaRootPath As String, ByVal filter As FileSyncScopeFilter, ByVal options As FileSyncOptions, Network As Boolean)
        Dim fileSystemProvider As FileSyncProvider = Nothing

        Try
            ' Instantiate a file system provider for the replica and detect changes

            If Network = True Then

                ' The network replica's metadata file is named after this computer and stored in
                ' the local document folder, as is the temporary folder. Each client therefore
                ' keeps its own record of the shared folder. These paths must match those in
                ' SyncFileSystemReplicaOneWay, or that pass would read different metadata.
                fileSystemProvider = New FileSyncProvider(replicaRootPath, filter, options, MPSettings.LocalDocumentFolder, My.Computer.Name & ".metadata", MPSettings.LocalDocumentFolder, Nothing)
                AddHandler fileSystemProvider.DetectedChanges, AddressOf Me.OnDetectedChangesTarget
            Else
                fileSystemProvider = New FileSyncProvider(replicaRootPath, filter, options)
                AddHandler fileSystemProvider.DetectedChanges, AddressOf Me.OnDetectedChangesSource
            End If
            ' Scans the replica and updates its metadata. The DetectedChanges handler logs the
            ' file count and total size.
            fileSystemProvider.DetectChanges()

        Finally
            ' Release the resources
            If fileSystemProvider IsNot Nothing Then
                ' Remove the event handlers
                If Network = True Then
                    RemoveHandler fileSystemProvider.DetectedChanges, AddressOf Me.OnDetectedChangesTarget
                Else
                    RemoveHandler fileSystemProvider.DetectedChanges, AddressOf Me.OnDetectedChangesSource
                End If

                ' Then dispose the provider
                fileSystemProvider.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' _target and _source are only labels, "Client" or "Server", that the applied-change log lines
    ''' use to tell the two passes apart.
    ''' </summary>
    Private WithEvents agent As SyncOrchestrator
    Private _target As String = ""
    Private _source As String = ""

    ''' <summary>
    ''' Runs one upload-direction session from LocalProvider to RemoteProvider. With Local True the
    ''' local folder is the source and the network folder the target; with Local False the two are
    ''' swapped. In both cases the network replica's metadata lives in the local folder under this
    ''' computer's name. The returned statistics give the upload and download change counts.
    ''' </summary>
    Public Function SyncFileSystemReplicaOneWay(ByVal sourceReplicaRootPath As String, ByVal destinationReplicaRootPath As String, ByVal filter As FileSyncScopeFilter, ByVal options As FileSyncOptions, Local As Boolean) As SyncOperationStatistics
        Try
            'Making a note of the fact the 'metadata' file may change when moving between different client machines
            Dim destinationReplicaIdFormatFileName As String = (My.Computer.Name & ".metadata")

            ' set the agents provider to the remote and local servers
            If Local = True Then
                ' The labels must be set before Synchronize, since the handlers read them while
                ' changes are applied.
                _target = "Server"
                _source = "Client"

                'The meta data file is stored on the source server - allowing for tombstones to be passed back.
                sourceProvider = New FileSyncProvider(sourceReplicaRootPath, filter, options)

                'This is the tricky bit. We need to pass the source path in as the metadata location so we dont get the metadata conflict error

                targetProvider = New FileSyncProvider(destinationReplicaRootPath, filter, options, sourceReplicaRootPath, destinationReplicaIdFormatFileName, sourceReplicaRootPath, Nothing)
                fileLog("Synchronizing changes to : " & destinationReplicaRootPath)
            Else
                _target = "Client"
                _source = "Server"
                ' The network replica is built with the same metadata settings as in the True
                ' branch, so both passes and DetectChanges share one metadata file for it.
                sourceProvider = New FileSyncProvider(destinationReplicaRootPath, filter, options, sourceReplicaRootPath, destinationReplicaIdFormatFileName, sourceReplicaRootPath, Nothing)
                targetProvider = New FileSyncProvider(sourceReplicaRootPath, filter, options)
                fileLog("Synchronizing changes to : " & sourceReplicaRootPath)
            End If

            ' ApplyingChange will be raised before the item changes are applied. 
            ' Similarly the event SkippedChange will be called if the item changes were skipped for some reason. 

            AddHandler targetProvider.ApplyingChange, AddressOf Provider_ApplyingChange
            AddHandler targetProvider.AppliedChange, AddressOf Me.OnAppliedChangeTarget
            AddHandler targetProvider.SkippedChange, AddressOf Me.OnSkippedChangeTarget
            AddHandler sourceProvider.ApplyingChange, AddressOf Provider_ApplyingChange
            AddHandler sourceProvider.AppliedChange, AddressOf Me.OnAppliedChangeSource
            AddHandler sourceProvider.SkippedChange, AddressOf Me.OnSkippedChangeSource

            ' Instantiate the synchronization agent and handle the progress events
            agent = New SyncOrchestrator
            agent.LocalProvider = sourceProvider
            agent.RemoteProvider = targetProvider

            ' Upload sends changes from LocalProvider to RemoteProvider only, so which provider
            ' fills each slot above sets the direction of the pass.
            agent.Direction = SyncDirectionOrder.Upload

            ' Provide callback for progress changed
            AddHandler agent.StateChanged, AddressOf OnSyncAgentStateChanged
            AddHandler agent.SessionProgress, AddressOf Me.OnSyncAgentSessionProgress
            'Kick off the whole process
            Return agent.Synchronize()
        Finally
            ' Runs whether Synchronize succeeds or throws; the handlers are detached before each
            ' provider is disposed.
            If sourceProvider IsNot Nothing Then
                ' Then remove the event handlers

                RemoveHandler sourceProvider.ApplyingChange, AddressOf Provider_ApplyingChange
                RemoveHandler sourceProvider.AppliedChange, AddressOf Me.OnAppliedChangeSource
                RemoveHandler sourceProvider.SkippedChange, AddressOf Me.OnSkippedChangeSource

                ' And dispose the provider
                sourceProvider.Dispose()

            End If

            If targetProvider IsNot Nothing Then
                ' Then remove the event handlers

                RemoveHandler targetProvider.ApplyingChange, AddressOf Provider_ApplyingChange
                RemoveHandler targetProvider.AppliedChange, AddressOf Me.OnAppliedChangeTarget
                RemoveHandler targetProvider.SkippedChange, AddressOf Me.OnSkippedChangeTarget

                ' And dispose the provider
                targetProvider.Dispose()

            End If
            ' Cleared at the end of every pass, including the first of the two, and the completion
            ' banner is logged even when the pass threw.
            filesyncInProgress = False
            fileLog("******************** File Sync Completed ********************")
        End Try
    End Function

    ''' <summary>
    ''' Logs each stage with its completed and total work, for example "3/10".
    ''' </summary>
    Private Sub OnSyncAgentSessionProgress(ByVal sender As Object, ByVal e As SyncStagedProgressEventArgs)
        fileLog($"Session progress: {e.Stage.ToString()} {e.CompletedWork}/{e.TotalWork}")
    End Sub

    Private Sub OnSyncAgentStateChanged(ByVal sender As Object, ByVal e As SyncOrchestratorStateChangedEventArgs)
        fileLog($"State changed from: {e.OldState.ToString()} to: {e.NewState.ToString()}")
    End Sub

#Region "knowledge changed event handlers"

    ''' <summary>
    ''' Logs the counts found by the scan of the local replica; the Target handler does the same for
    ''' the network replica.
    ''' </summary>
    Private Sub OnDetectedChangesSource(ByVal sender As Object, ByVal args As DetectedChangesEventArgs)
        fileLog($"Source files: {args.TotalFilesFound} Files ({args.TotalFileSize})")

    End Sub

    Private Sub OnDetectedChangesTarget(ByVal sender As Object, ByVal args As DetectedChangesEventArgs)
        fileLog($"Target files: {args.TotalFilesFound} Files ({args.TotalFileSize})")

    End Sub

#End Region

#Region "apply change event handlers"

    ''' <summary>
    ''' Create logs the new path, Delete and Overwrite log the old path, and Rename logs both. The
    ''' labels show which pass applied the change.
    ''' </summary>
    Public Sub OnAppliedChangeTarget(ByVal sender As Object, ByVal args As AppliedChangeEventArgs)
        Select Case args.ChangeType
            Case ChangeType.Create
                fileLog($"Source {_source} - Target {_target} -- Applied CREATE for file {args.NewFilePath}")
            Case ChangeType.Delete
                fileLog($"Source {_source} - Target {_target} -- Applied DELETE for file {args.OldFilePath}")
            Case ChangeType.Overwrite
                fileLog($"Source {_source} - Target {_target} -- Applied OVERWRITE for file {args.OldFilePath}")
            Case ChangeType.Rename
                fileLog($"Source {_source} - Target {_target} -- Applied RENAME for file {args.OldFilePath} as {args.NewFilePath}")
        End Select
    End Sub

    Public Sub OnSkippedChangeTarget(ByVal sender As Object, ByVal args As SkippedChangeEventArgs)
        ' Uses CurrentFilePath when it is set and falls back to NewFilePath, for example for a
        ' create that has no current file yet.
        fileLog($"Target -- Skipped applying {args.ChangeType.ToString().ToUpper()} for {If(Not String.IsNullOrEmpty(args.CurrentFilePath), args.CurrentFilePath, args.NewFilePath)} - {args.SkipReason}")
        If args.Exception IsNot Nothing Then
            fileLog($"[Target - {args.Exception.Message} - {args.SkipReason}] on file {If(Not String.IsNullOrEmpty(args.CurrentFilePath), args.CurrentFilePath, args.NewFilePath)}")
        End If
    End Sub

    Public Sub OnAppliedChangeSource(ByVal sender As Object, ByVal args As AppliedChangeEventArgs)
        Select Case args.ChangeType
            Case ChangeType.Create
                fileLog($"Source {_source} - Target {_target} -- Applied CREATE for file {args.NewFilePath}")
            Case ChangeType.Delete
                fileLog($"Source {_source} - Target {_target} -- Applied DELETE for file {args.OldFilePath}")
            Case ChangeType.Overwrite
                fileLog($"Source {_source} - Target {_target} -- Applied OVERWRITE for file {args.OldFilePath}")
            Case ChangeType.Rename
                fileLog($"Source {_source} - Target {_target} -- Applied RENAME for file {args.OldFilePath} as {args.NewFilePath}")
        End Select
    End Sub

    Public Sub OnSkippedChangeSource(ByVal sender As Object, ByVal args As SkippedChangeEventArgs)
        fileLog($"Source -- Skipped applying {args.ChangeType.ToString().ToUpper()} for {If(Not String.IsNullOrEmpty(args.CurrentFilePath), args.CurrentFilePath, args.NewFilePath)} - {args.SkipReason}")
        If args.Exception IsNot Nothing Then
            fileLog($" [Source - {args.Exception.Message} - {args.SkipReason}] on file {If(Not String.IsNullOrEmpty(args.CurrentFilePath), args.CurrentFilePath, args.NewFilePath)}")
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Sends every FileSync message to the file-sync log, not to the general sync log.
    ''' </summary>
    Private Sub fileLog(ByVal message As String, Optional ByVal verboseMessage As Boolean = False)
        Logger.fLog(message, verboseMessage)
    End Sub

#End Region
#Region "IDisposable Support"
    ''' <summary>
    ''' Guards Dispose so that the providers are disposed only on the first call.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Providers are disposed only on an explicit Dispose call; when disposing is False,
        ' nothing is released.
        If Not Me.disposedValue Then
            If disposing Then
                ' Call the Dispose method of the sync providers
                If IsNothing(sourceProvider) = False Then sourceProvider.Dispose()
                If IsNothing(targetProvider) = False Then targetProvider.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Attached to both providers, so it vets every change the target of an upload session applies.
    ''' </summary>
    Private Sub Provider_ApplyingChange(ByVal sender As Object, ByVal e As ApplyingChangeEventArgs)


        If e.ChangeType = ChangeType.Overwrite Then
            ' Only overwrites are filtered. An incoming file of 0 bytes, or one the same size as
            ' the current file, is skipped. For example, current 1,024 bytes and incoming 1,024
            ' bytes is skipped, while incoming 1,500 bytes is applied.
            If e.NewFileData.Size = 0 OrElse e.NewFileData.Size = e.CurrentFileData.Size Then
                e.SkipChange = True
            End If
        End If
    End Sub


End Class

''' <summary>
''' Encrypt and Decrypt are inverses only when both are given the same useHashing value, since that
''' value decides the key bytes.
''' </summary>
Public Class CryptorEngine
    Public Shared Function Encrypt(ByVal toEncrypt As String, ByVal useHashing As Boolean) As String
        Return EncryptExtracted(toEncrypt, useHashing)
    End Function

    ''' <summary>
    ''' The text is encoded as UTF-8 and encrypted in one block with PKCS7 padding, so the output
    ''' length is the input rounded up to the next multiple of 8 bytes. For example, "abc" (3 bytes)
    ''' becomes 8 bytes, or 12 Base64 characters, and 8 bytes become 16.
    ''' </summary>
    Private Shared Function EncryptExtracted(toEncrypt As String, useHashing As Boolean) As String
        Dim keyArray As Byte()
        Dim toEncryptArray As Byte() = UTF8Encoding.UTF8.GetBytes(toEncrypt)

        ' The same resource key is read by DecryptExtracted; if it changes, text encrypted before
        ' the change can no longer be decrypted.
        Dim key As String = My.Resources.sk

        If useHashing Then
            'If hashing use get hashcode regards to your key
            Dim hashmd5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
            'Always release the resources and flush data
            ' of the Cryptographic service provide. Best Practice

            keyArray = hashmd5.ComputeHash(UTF8Encoding.UTF8.GetBytes(key))
            ' With hashing the key is always the 16-byte MD5 digest. Without it, the UTF-8 bytes
            ' of the resource must already be a length TripleDES accepts, 16 or 24 bytes, or
            ' setting Key throws.
            hashmd5.Clear()
        Else
            'If not hashing then get the character regards to the key
            keyArray = UTF8Encoding.UTF8.GetBytes(key)
        End If

        Dim tdes As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()
        'Set the secret key for the tripleDES algorithm
        tdes.Key = keyArray
        'Mode of operation. there are other 4 modes.
        'We choose ECB(Electronic code Book)
        tdes.Mode = CipherMode.ECB
        'Padding mode(if any extra byte added)
        tdes.Padding = PaddingMode.PKCS7
        ' ECB with no IV means equal input and key always give the same Base64 text.
        Dim cTransform As ICryptoTransform = tdes.CreateEncryptor()
        'transform the specified region of bytes array to resultArray
        Dim resultArray As Byte() = cTransform.TransformFinalBlock(toEncryptArray, 0, toEncryptArray.Length)
        'Release resources of TripleDesCryptoServiceProvider
        tdes.Clear()
        'Return the encrypted data into unreadable string format
        Return Convert.ToBase64String(resultArray, 0, resultArray.Length)

    End Function

    ''' <summary>
    ''' Expects Base64 text produced by Encrypt with the same useHashing flag.
    ''' </summary>
    Public Shared Function Decrypt(ByVal cipherString As String, ByVal useHashing As Boolean) As String
        Return DecryptExtracted(cipherString, useHashing)
    End Function

    'Decrypt
    Private Shared Function DecryptExtracted(cipherString As String, useHashing As Boolean) As String
        ' Builds the key exactly as EncryptExtracted does, which is what lets the two round-trip.
        Dim keyArray As Byte()
        'get the byte code of the string
        Dim toEncryptArray As Byte() = Convert.FromBase64String(cipherString)

        ' Must be the same resource key that was used to encrypt the text.
        Dim key As String = My.Resources.sk

        If useHashing Then
            'if hashing was used get the hash code with regards to your key
            Dim hashmd5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()
            'release any resource held by the MD5CryptoServiceProvider

            keyArray = hashmd5.ComputeHash(UTF8Encoding.UTF8.GetBytes(key))
            hashmd5.Clear()
        Else
            'if hashing was not implemented get the byte code of the key
            keyArray = UTF8Encoding.UTF8.GetBytes(key)
        End If

        Dim tdes As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()
        'set the secret key for the tripleDES algorithm
        tdes.Key = keyArray
        'mode of operation. there are other 4 modes.
        'We choose ECB(Electronic code Book)
        tdes.Mode = CipherMode.ECB
        'padding mode(if any extra byte added)
        tdes.Padding = PaddingMode.PKCS7

        Dim cTransform As ICryptoTransform = tdes.CreateDecryptor()
        ' Text that is not valid Base64 fails in Convert.FromBase64String, and a wrong key or flag
        ' usually fails here on the padding check with a CryptographicException.
        Dim resultArray As Byte() = cTransform.TransformFinalBlock(toEncryptArray, 0, toEncryptArray.Length)
        'Release resources of TripleDesCryptoServiceProvider
        tdes.Clear()
        'return the Clear decrypted TEXT
        Return UTF8Encoding.UTF8.GetString(resultArray)

    End Function

End Class
