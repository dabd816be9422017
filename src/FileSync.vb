Imports System.IO
Imports Microsoft.Synchronization
Imports Microsoft.Synchronization.Files
Imports Microsoft.VisualBasic.FileIO
Imports vellaLix.MPPresenter

''' <summary>
''' Keeps a local documents folder and a network documents folder in step through Sync Framework
''' file providers: SyncFiles checks settings and connectivity, SyncFiles_Internal detects changes
''' on both sides then runs an upload pass and, unless upload-only, a download pass, and the outcome
''' is left in FileSyncMsg and FileSyncResult for callers to read.
''' </summary>
Public Class FileSync
   Implements IDisposable

    ''' <summary>
    ''' FileSyncMsg and FileSyncResult are written on connection failure, missing folders, success
    ''' and exceptions; the early exits in SyncFiles only log, leaving whatever the previous run
    ''' stored.
    ''' </summary>
    Public FileSyncMsg As String
    Public FileSyncResult As Boolean
    Private ReadOnly networkStorage As String
    Private ReadOnly localStorage As String
    Private localRootPath As String
    Private networkRootPath As String
    Private downloadStatistics As SyncOperationStatistics
    Private uploadStatistics As SyncOperationStatistics
    ''' <summary>
    ''' True while providers run; CheckConnection short-circuits to True and SyncFiles refuses a new
    ''' run while it is set.
    ''' </summary>
    Public filesyncInProgress As Boolean
    Private ReadOnly MPS As MPSettings
    ''' <summary>
    ''' Direction labels set by SyncFileSystemReplicaOneWay and read only by the applied-change log
    ''' lines.
    ''' </summary>
    Private _target As String = ""
    Private _source As String = ""

   Public Sub New(Settings As MPSettings)
      MPS = Settings
      localStorage = MPS.LocalDocumentFolder
      networkStorage = MPS.RemoteDocumentPath

      ' Trailing separators are trimmed so the "documents" suffix test and the "/documents" string
      ' join in SyncFiles_Internal see a clean path, e.g. "D:\Docs\" becomes "D:\Docs"; the local
      ' path only drops a backslash, the network path drops either slash.
      If localStorage.EndsWith("\") Then localStorage = Left(localStorage, Len(localStorage) - 1)
      If networkStorage.EndsWith("\") Or networkStorage.EndsWith("/") Then networkStorage = Left(networkStorage, Len(networkStorage) - 1)

   End Sub
   ''' <summary>
   ''' Being private, this leaves the settings constructor as the only way to create an instance
   ''' from outside.
   ''' </summary>
   Private Sub New()
      ' Explicit parameterless constructor to 
      ' prevent default parameterless constructor creation
   End Sub

   ''' <summary>
   ''' A running sync is taken as proof of connectivity; otherwise the trimmed network path is
   ''' mapped, and only a failed mapping writes the message and result fields.
   ''' </summary>
   Public Function CheckConnection() As Boolean
      CheckConnection = False
      If filesyncInProgress Then
         CheckConnection = True
      Else
         If ConnectToNetworkStorage(networkStorage) Then
            CheckConnection = True
         Else
            FileSyncMsg = "Unable to connect to Network Storage location"
            FileSyncResult = False
         End If
      End If
   End Function

   Public Sub SyncFiles()

      ' These guards all run before CheckConnection, so a missing or duplicate setting never
      ' triggers drive mapping.
      If String.IsNullOrEmpty(localStorage) Then
         fileLog("File Sync aborted Local Document folder location is not set")
         Exit Sub
      End If

      If String.IsNullOrEmpty(networkStorage) Then
         fileLog("File Sync aborted Network Document folder location is not set")
         Exit Sub
      End If

      ' Plain case-sensitive equality on the trimmed strings, so "C:\Docs" and "c:\docs" are
      ' treated as different folders.
      If localStorage = networkStorage Then
         fileLog("File Sync aborted Local and Remote Document folders are the same")
         Exit Sub
      End If

      If filesyncInProgress Then
         fileLog("File Sync in progress - aborting new sync")
         Exit Sub
      End If

      If CheckConnection() Then
         fileLog("******************** New file sync initiated ********************")
         ' The layout step below runs whatever SyncFiles_Internal concluded; the root paths it
         ' uses are assigned at the top of that method, before any of its early exits.
         SyncFiles_Internal()

         Try
            ' The layout XML is reconciled by hand only in upload-only mode when
            ' UsePersonalClientLayout is 0; in that mode the download pass in SyncFiles_Internal
            ' is skipped.
            If MPS.FileUploadOnly AndAlso MPS.UsePersonalClientLayout = 0 Then
               'copy Layout file from local to remote
               Dim localLayoutFile As String = Path.Combine(localRootPath, "PracticeClientDetailsLayout.xml")
               Dim remoteLayoutFile As String
               If MPS.SyncTransport.ToUpper = "LAN" Then
                  remoteLayoutFile = Path.Combine(networkRootPath, "PracticeClientDetailsLayout.xml")
               Else
                  ' For WEB, networkRootPath has already been turned into a backslash UNC path, so
                  ' this yields mixed separators such as
                  ' \\host\share\documents/PracticeClientDetailsLayout.xml, which Windows path
                  ' handling accepts.
                  remoteLayoutFile = networkRootPath + "/PracticeClientDetailsLayout.xml" ' join URL with forward slashes
               End If

               If My.Computer.FileSystem.FileExists(remoteLayoutFile) Then
                  If My.Computer.FileSystem.FileExists(localLayoutFile) Then
                     ' Only a length difference triggers a copy, and then the newer timestamp
                     ' wins: a 2048-byte remote file newer than a 1900-byte local one is copied
                     ' down; equal lengths copy nothing even if the contents differ.
                     If FileLen(remoteLayoutFile) <> FileLen(localLayoutFile) Then
                        If FileDateTime(remoteLayoutFile) > FileDateTime(localLayoutFile) Then
                           FileIO.FileSystem.CopyFile(remoteLayoutFile, localLayoutFile, True)
                        Else
                           FileIO.FileSystem.CopyFile(localLayoutFile, remoteLayoutFile, True)
                        End If
                     End If
                  Else
                     ' When only one side has the file it is copied to the other side.
                     FileIO.FileSystem.CopyFile(remoteLayoutFile, localLayoutFile, True)
                  End If
               Else
                  If My.Computer.FileSystem.FileExists(localLayoutFile) Then
                     FileIO.FileSystem.CopyFile(localLayoutFile, remoteLayoutFile, True)
                  End If
               End If
            End If
         Catch ex As Exception
            ' A copy failure is only logged and does not touch FileSyncResult.
            fileLog("PracticeClientDetailsLayout.xml copy error: " + ex.Message)
         End Try
      End If
   End Sub

   ''' <summary>
   ''' Derives both documents roots, verifies them, then performs detection and the one-way passes;
   ''' failures set FileSyncMsg and FileSyncResult and are logged rather than rethrown.
   ''' </summary>
   Private Sub SyncFiles_Internal()

      Dim uploadOnly As Boolean = MPS.FileUploadOnly

      localRootPath = ""
      ' Any path already ending in "documents" in any case is used as is, so "D:\MyDocuments" is
      ' kept while "D:\Data" becomes "D:\Data\documents".
      If localStorage.ToLower.EndsWith("documents") Then
         localRootPath = localStorage
      Else
         localRootPath = Path.Combine(localStorage, "documents")
      End If

      If networkStorage.ToLower.EndsWith("documents") Then
         networkRootPath = networkStorage
      Else
         If MPS.SyncTransport.ToUpper = "LAN" Then
            networkRootPath = Path.Combine(networkStorage, "documents")
         Else
            ' Non-LAN transports join with a forward slash as a URL; the WEB branch below rewrites
            ' the result.
            networkRootPath = networkStorage + "/documents"
         End If
      End If

      ' It is localStorage, not the derived documents subfolder, whose existence is checked here.
      If Not Directory.Exists(localStorage) Then
         FileSyncMsg = String.Format("Local folder not available or not selected - {0}. Please check Options.", localStorage)
         FileSyncResult = False
         fileLog(FileSyncMsg)
         Exit Sub
      End If

      If MPS.SyncTransport = "WEB" Then
         networkRootPath = networkRootPath.Replace("http://", "\\")
         networkRootPath = networkRootPath.Replace("https://", "\\")
         networkRootPath = networkRootPath.Replace("/", "\")
      End If

      If Not Directory.Exists(networkRootPath) Then
         FileSyncMsg = "Network folder not available. Please check Options."
         FileSyncResult = False
         fileLog(FileSyncMsg)
         Exit Sub
      End If

      Try
         ' Set before any provider is created; the Finally in SyncFileSystemReplicaOneWay and the
         ' Catch below are the places that clear it.
         filesyncInProgress = True

         ' Specify options for file synchronization.
         Dim options As FileSyncOptions
         ' ExplicitDetectChanges stops the providers from scanning during Synchronize, so the two
         ' DetectChanges calls below must run first; the Recycle options send deleted, overwritten
         ' and conflict-losing files to the Recycle Bin.
         options = FileSyncOptions.ExplicitDetectChanges Or FileSyncOptions.RecycleDeletedFiles Or FileSyncOptions.RecyclePreviousFileOnUpdates Or FileSyncOptions.RecycleConflictLoserFiles

         'Set file filters
         Dim filter As New FileSyncScopeFilter()
         ' Hidden and temporary files and these patterns are excluded on both replicas;
         ' "*.metadata" matches the per-machine metadata file named from My.Computer.Name.
         filter.AttributeExcludeMask = FileAttributes.Hidden Or FileAttributes.Temporary
         filter.FileNameExcludes.Add("*.lnk")
         filter.FileNameExcludes.Add("*.metadata")
         filter.FileNameExcludes.Add("Trigger*.txt")
         filter.FileNameExcludes.Add("*.tmp")
         filter.FileNameExcludes.Add("*sync*.txt")

         fileLog("Starting local file change detection - " + localRootPath)
         ' The local replica uses the provider's default metadata placement, while the network
         ' replica's metadata is written into localRootPath under the machine name, so each
         ' machine keeps its own record of the share.
         DetectChangesOnFileSystemReplica(localRootPath, filter, options, False)

         fileLog("Starting network file change detection - " + networkRootPath)
         DetectChangesOnFileSystemReplica(networkRootPath, filter, options, True)

         uploadStatistics = SyncFileSystemReplicaOneWay(localRootPath, networkRootPath, filter, options, True)

         fileLog(String.Format("Local - Upload {0} Download {1}", uploadStatistics.UploadChangesTotal, uploadStatistics.DownloadChangesTotal))


         If Not uploadOnly Then
            fileLog("Starting file sync - network > local")
            ' Same path arguments with Local False: SyncFileSystemReplicaOneWay swaps the
            ' providers so this pass carries network changes into the local root.
            downloadStatistics = SyncFileSystemReplicaOneWay(localRootPath, networkRootPath, filter, options, False)


            fileLog(String.Format("Remote - Upload {0} Download {1}", downloadStatistics.UploadChangesTotal, downloadStatistics.DownloadChangesTotal))
         End If

         ' Reached only when no pass threw; changes the providers skipped still count as success.
         FileSyncMsg = "File Sync completed successfully"
         FileSyncResult = True

      Catch ex As Exception
         ' Clearing here covers failures raised during detection, before any Finally that would
         ' reset the flag has run.
         filesyncInProgress = False
         FileSyncMsg = "Sync Failed - Error: " + ex.Message
         FileSyncResult = False
         fileLog($"{vbLf}Exception from File Sync Provider:{vbLf}{ex.Message}")
      End Try
   End Sub

   ''' <summary>
   ''' Hold the providers of the most recent pass so Dispose can release them as well.
   ''' </summary>
   Private WithEvents sourceProvider As FileSyncProvider
   Private WithEvents targetProvider As FileSyncProvider

   Friend Function ConnectToNetworkStorage(NetworkLocationAndFolder As String) As Boolean

      Logger.fLog("Network Location And Folder: " + NetworkLocationAndFolder)
      ' Mapping is skipped only when both user and password are empty and the transport is exactly
      ' "LAN"; any other combination maps with Domain\User credentials.
      If String.IsNullOrEmpty(MPS.SyncU) And String.IsNullOrEmpty(MPS.SyncP) AndAlso MPS.SyncTransport = "LAN" Then
         Logger.fLog("No credentials supplied - LAN Sync - Skip Mapping Drive")
         Return True
      Else
         Dim md As New MapDrive()

         Try
            If md.MapDrive(NetworkLocationAndFolder, $"{MPS.Domain}\{MPS.SyncU}", MPS.SyncP) Then
               Logger.fLog("Drive connected")
               Return True
            Else
               Logger.fLog("Error mapping drive")
               Return False
            End If
         Catch ex As Exception
            ' An exception while mapping is logged and reported as an unreachable share, never
            ' rethrown.
            Logger.fLog("Error mapping drive - " & ex.Message)
            Return False
         End Try
      End If
   End Function

   ''' <summary>
   ''' Creates a short-lived provider for one replica, records its changes into the metadata store,
   ''' logs the counts through the matching DetectedChanges handler and disposes it.
   ''' </summary>
   Sub DetectChangesOnFileSystemReplica(replicaRootPath As String, filter As FileSyncScopeFilter, options As FileSyncOptions, Network As Boolean)

      Dim provider As FileSyncProvider = Nothing

      Try
         ' Instantiate a file sync provider for the FileSystemSyncScopeName
         ' the FileSystemSyncScopeName constant represents the single scope that is created
         ' on-the-fly by the FileSyncProvider.

         If Network Then
            ' Metadata directory localRootPath, file name <machine>.metadata, temp directory
            ' localRootPath, and no folder for conflict losers.
            provider = New FileSyncProvider(replicaRootPath, filter, options, localRootPath, My.Computer.Name & ".metadata", localRootPath, Nothing)
            AddHandler provider.DetectedChanges, AddressOf OnDetectedChangesTarget
         Else
            provider = New FileSyncProvider(replicaRootPath, filter, options)
            AddHandler provider.DetectedChanges, AddressOf OnDetectedChangesSource
         End If

         ' Recording of changes occurs inside a sync session.
         provider.DetectChanges()
      Finally

         ' Dispose the provider to release resources held by the change enumerators.
         ' If filters are used in determining which files to be scanned, the filtering
         ' details also need to be disposed of. An example of filtering details is
         ' FileSyncScopeFilter instance.

         If provider IsNot Nothing Then
            ' The handler removed must mirror the branch chosen above, or the one that was
            ' attached would stay on the disposed provider.
            If Network Then
               RemoveHandler provider.DetectedChanges, AddressOf OnDetectedChangesTarget
            Else
               RemoveHandler provider.DetectedChanges, AddressOf OnDetectedChangesSource
            End If
            provider.Dispose()
         End If
      End Try
   End Sub

   Private WithEvents agent As SyncOrchestrator

   ''' <summary>
   ''' Runs one Upload session and returns its statistics; Local decides which root acts as source,
   ''' while the network replica's metadata stays in the local root either way.
   ''' </summary>
   Function SyncFileSystemReplicaOneWay(sourceReplicaRootPath As String, destinationReplicaRootPath As String, filter As FileSyncScopeFilter, options As FileSyncOptions, Local As Boolean) As SyncOperationStatistics
      Try
         Dim metadataFileName As String = My.Computer.Name & ".metadata"
         ' Instantiate file sync providers for the source and destination.
         If Local Then
            _target = "Server"
            _source = "Client"

            sourceProvider = New FileSyncProvider(sourceReplicaRootPath, filter, options)
            targetProvider = New FileSyncProvider(destinationReplicaRootPath, filter, options, sourceReplicaRootPath, metadataFileName, sourceReplicaRootPath, Nothing)
            fileLog("Synchronizing changes to : " & destinationReplicaRootPath)
         Else
            _target = "Client"
            _source = "Server"

            ' Reverse pass: the network root is now the LocalProvider, so Upload carries network
            ' changes into the local root.
            sourceProvider = New FileSyncProvider(destinationReplicaRootPath, filter, options, sourceReplicaRootPath, metadataFileName, sourceReplicaRootPath, Nothing)
            targetProvider = New FileSyncProvider(sourceReplicaRootPath, filter, options)
            fileLog("Synchronizing changes to : " & sourceReplicaRootPath)
         End If

         ' Subscribe for FileSyncProvider events.
         AddHandler targetProvider.ApplyingChange, AddressOf Provider_ApplyingChange
         AddHandler targetProvider.AppliedChange, AddressOf OnAppliedChangeTarget
         AddHandler targetProvider.SkippedChange, AddressOf OnSkippedChangeTarget

         ' Both providers share the Provider_ApplyingChange skip rule; the applied and skipped
         ' handlers differ only in their log prefixes.
         AddHandler sourceProvider.ApplyingChange, AddressOf Provider_ApplyingChange
         AddHandler sourceProvider.AppliedChange, AddressOf OnAppliedChangeSource
         AddHandler sourceProvider.SkippedChange, AddressOf OnSkippedChangeSource

         ' Create a sync agent to synchronize the providers.
         agent = New SyncOrchestrator()
         agent.LocalProvider = sourceProvider
         agent.RemoteProvider = targetProvider
         ' Upload applies changes from LocalProvider to RemoteProvider, so the provider placed in
         ' LocalProvider above is this pass's source.
         agent.Direction = SyncDirectionOrder.Upload
         AddHandler agent.StateChanged, AddressOf OnSyncAgentStateChanged
         AddHandler agent.SessionProgress, AddressOf OnSyncAgentSessionProgress

         ' Initiate the synchronization.
         Return agent.Synchronize()
      Finally

         ' Release resources.
         If sourceProvider IsNot Nothing Then
            RemoveHandler sourceProvider.ApplyingChange, AddressOf Provider_ApplyingChange
            RemoveHandler sourceProvider.AppliedChange, AddressOf OnAppliedChangeSource
            RemoveHandler sourceProvider.SkippedChange, AddressOf OnSkippedChangeSource
            sourceProvider.Dispose()
         End If

         If targetProvider IsNot Nothing Then
            RemoveHandler targetProvider.ApplyingChange, AddressOf Provider_ApplyingChange
            RemoveHandler targetProvider.AppliedChange, AddressOf OnAppliedChangeTarget
            RemoveHandler targetProvider.SkippedChange, AddressOf OnSkippedChangeTarget
            targetProvider.Dispose()
         End If
         ' Cleared after every pass, so in a two-pass run it is already False while the download
         ' pass runs.
         filesyncInProgress = False
         fileLog("******************** File Sync Completed ********************")

      End Try
   End Function

   Private Sub OnSyncAgentSessionProgress(sender As Object, e As SyncStagedProgressEventArgs)
      fileLog(String.Format("Session progress: {0} {1}/{2}", e.Stage.ToString(), e.CompletedWork, e.TotalWork))
   End Sub

   Private Sub OnSyncAgentStateChanged(sender As Object, e As SyncOrchestratorStateChangedEventArgs)
      fileLog(String.Format("State changed from: {0} to: {1}", e.OldState.ToString(), e.NewState.ToString()))
   End Sub

   Private Sub OnDetectedChangesSource(sender As Object, e As DetectedChangesEventArgs)
      fileLog(String.Format("Source files: {0} Files ({1})", e.TotalFilesFound, e.TotalFileSize))
   End Sub

   Private Sub OnDetectedChangesTarget(sender As Object, e As DetectedChangesEventArgs)
      fileLog(String.Format("Target files: {0} Files ({1})", e.TotalFilesFound, e.TotalFileSize))
   End Sub

   ''' <summary>
   ''' Creates are logged with the new path, deletes and overwrites with the old path, renames with
   ''' both; _source and _target name the direction of the current pass.
   ''' </summary>
   Public Sub OnAppliedChangeTarget(sender As Object, args As AppliedChangeEventArgs)
      Select Case args.ChangeType
         Case ChangeType.Create
            fileLog($"Source {_source} - Target {_target} -- Applied CREATE for file {args.NewFilePath}")
         Case ChangeType.Delete
            fileLog($"Source {_source} - Target {_target} -- Applied DELETE for file {args.OldFilePath}")
         Case ChangeType.Update
            fileLog($"Source {_source} - Target {_target} -- Applied OVERWRITE for file {args.OldFilePath}")
         Case ChangeType.Rename
            fileLog($"Source {_source} - Target {_target} -- Applied RENAME for file {args.OldFilePath} as {args.NewFilePath}")
      End Select
   End Sub

   Public Sub OnSkippedChangeTarget(sender As Object, args As SkippedChangeEventArgs)
      ' CurrentFilePath is preferred and NewFilePath used when it is empty; the exception line is
      ' added only when the skip carried one.
      fileLog($"Target -- Skipped applying {args.ChangeType.ToString().ToUpper()} for {(If(Not String.IsNullOrEmpty(args.CurrentFilePath), args.CurrentFilePath, args.NewFilePath))} - {args.SkipReason}")
      If args.Exception IsNot Nothing Then
         fileLog($"[Target - {args.Exception.Message} - {args.SkipReason}] on file {(If(Not String.IsNullOrEmpty(args.CurrentFilePath), args.CurrentFilePath, args.NewFilePath))}")
      End If
   End Sub

   Public Sub OnAppliedChangeSource(sender As Object, args As AppliedChangeEventArgs)
      Select Case args.ChangeType
         Case ChangeType.Create
            fileLog($"Source {_source} - Target {_target} -- Applied CREATE for file {args.NewFilePath}")
         Case ChangeType.Delete
            fileLog($"Source {_source} - Target {_target} -- Applied DELETE for file {args.OldFilePath}")
         Case ChangeType.Update
            fileLog($"Source {_source} - Target {_target} -- Applied OVERWRITE for file {args.OldFilePath}")
         Case ChangeType.Rename
            fileLog($"Source {_source} - Target {_target} -- Applied RENAME for file {args.OldFilePath} as {args.NewFilePath}")
      End Select
   End Sub

   Public Sub OnSkippedChangeSource(sender As Object, args As SkippedChangeEventArgs)
      fileLog($"Source -- Skipped applying {args.ChangeType.ToString().ToUpper()} for {(If(Not String.IsNullOrEmpty(args.CurrentFilePath), args.CurrentFilePath, args.NewFilePath))} - {args.SkipReason}")
      If args.Exception IsNot Nothing Then
         fileLog($" [Source - {args.Exception.Message} - {args.SkipReason}] on file {(If(Not String.IsNullOrEmpty(args.CurrentFilePath), args.CurrentFilePath, args.NewFilePath))}")
      End If
   End Sub

   ''' <summary>
   ''' Routes to the file-sync log via Logger.fLog, honouring its verbose filter.
   ''' </summary>
   Private Sub fileLog(message As String, Optional verboseMessage As Boolean = False)
      Logger.fLog(message, verboseMessage)
   End Sub

#Region "IDisposable Support"
   ''' <summary>
   ''' Set after the first Dispose call; later calls skip releasing the providers.
   ''' </summary>
   Private disposedValue As Boolean ' To detect redundant calls

   ' IDisposable
   Protected Overridable Sub Dispose(disposing As Boolean)
      If Not Me.disposedValue Then
         If disposing Then
            If Not IsNothing(sourceProvider) Then sourceProvider.Dispose()
            If Not IsNothing(targetProvider) Then targetProvider.Dispose()
         End If
      End If
      Me.disposedValue = True
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
   End Sub
#End Region

   ''' <summary>
   ''' Updates are skipped when the incoming file is empty or the same size as the existing one:
   ''' 5120 bytes replacing 5120 bytes is skipped even if contents differ, and 0 bytes never
   ''' overwrites a file; creates, deletes and renames pass through.
   ''' </summary>
   Private Sub Provider_ApplyingChange(sender As Object, e As ApplyingChangeEventArgs)
      If e.ChangeType = ChangeType.Update Then
         If e.NewFileData.Size = 0 OrElse e.NewFileData.Size = e.CurrentFileData.Size Then e.SkipChange = True
      End If
   End Sub
End Class
