' Stand-in for Microsoft Sync Framework 2.1 (Microsoft.Synchronization.Files): a small working file
' replica. A session copies the files that are missing at the destination (Create) or older there
' (Update); it keeps no metadata and makes no deletes or renames.
Imports System.Collections.ObjectModel
Imports Microsoft.Synchronization

Namespace Microsoft.Synchronization.Files

    <Flags> Public Enum FileSyncOptions
        None = 0
        ExplicitDetectChanges = 1
        RecycleDeletedFiles = 2
        RecyclePreviousFileOnUpdates = 4
        RecycleConflictLoserFiles = 8
    End Enum

    Public Enum ChangeType
        Create
        Delete
        Update
        Rename
    End Enum

    Public Enum SkipReason
        ApplicationRequest
        DestinationFileError
    End Enum

    Public Class FileSyncScopeFilter
        Public Property AttributeExcludeMask As FileAttributes
        Public ReadOnly Property FileNameExcludes As New Collection(Of String)
    End Class

    Public Class FileData
        Public Sub New(file As FileInfo)
            Size = file.Length
        End Sub
        Public ReadOnly Property Size As Long
    End Class

    Public Class DetectedChangesEventArgs
        Inherits EventArgs
        Public Sub New(totalFilesFound As Long, totalFileSize As Long)
            Me.TotalFilesFound = totalFilesFound
            Me.TotalFileSize = totalFileSize
        End Sub
        Public ReadOnly Property TotalFilesFound As Long
        Public ReadOnly Property TotalFileSize As Long
    End Class

    Public Class ApplyingChangeEventArgs
        Inherits EventArgs
        Public Sub New(changeType As ChangeType, currentFileData As FileData, newFileData As FileData)
            Me.ChangeType = changeType
            Me.CurrentFileData = currentFileData
            Me.NewFileData = newFileData
        End Sub
        Public ReadOnly Property ChangeType As ChangeType
        Public ReadOnly Property CurrentFileData As FileData
        Public ReadOnly Property NewFileData As FileData
        Public Property SkipChange As Boolean
    End Class

    Public Class AppliedChangeEventArgs
        Inherits EventArgs
        Public Sub New(changeType As ChangeType, oldFilePath As String, newFilePath As String)
            Me.ChangeType = changeType
            Me.OldFilePath = oldFilePath
            Me.NewFilePath = newFilePath
        End Sub
        Public ReadOnly Property ChangeType As ChangeType
        Public ReadOnly Property OldFilePath As String
        Public ReadOnly Property NewFilePath As String
    End Class

    Public Class SkippedChangeEventArgs
        Inherits EventArgs
        Public Sub New(changeType As ChangeType, currentFilePath As String, newFilePath As String, skipReason As SkipReason, exception As Exception)
            Me.ChangeType = changeType
            Me.CurrentFilePath = currentFilePath
            Me.NewFilePath = newFilePath
            Me.SkipReason = skipReason
            Me.Exception = exception
        End Sub
        Public ReadOnly Property ChangeType As ChangeType
        Public ReadOnly Property CurrentFilePath As String
        Public ReadOnly Property NewFilePath As String
        Public ReadOnly Property SkipReason As SkipReason
        Public ReadOnly Property Exception As Exception
    End Class

    Public Class FileSyncProvider
        Inherits KnowledgeSyncProvider
        Implements IDisposable

        Private ReadOnly _root As String
        Private ReadOnly _filter As FileSyncScopeFilter

        ''' <summary>
        ''' The configuration argument is dropped in this stub, so the recycling options have no
        ''' effect. The library's FileSyncProvider applies them when it deletes or overwrites files.
        ''' </summary>
        Public Sub New(rootDirectoryPath As String, scopeFilter As FileSyncScopeFilter, configuration As FileSyncOptions)
            _root = rootDirectoryPath
            _filter = scopeFilter
        End Sub

        ''' <summary>The stand-in keeps no metadata, so the metadata and temp folders are not used.</summary>
        Public Sub New(rootDirectoryPath As String, scopeFilter As FileSyncScopeFilter, configuration As FileSyncOptions, metadataDirectoryPath As String, metadataFileName As String, tempDirectoryPath As String, pathToSaveConflictLoserFiles As String)
            Me.New(rootDirectoryPath, scopeFilter, configuration)
        End Sub

        Public Event DetectedChanges As EventHandler(Of DetectedChangesEventArgs)
        Public Event ApplyingChange As EventHandler(Of ApplyingChangeEventArgs)
        Public Event AppliedChange As EventHandler(Of AppliedChangeEventArgs)
        Public Event SkippedChange As EventHandler(Of SkippedChangeEventArgs)

        ''' <summary>
        ''' Here DetectChanges only counts the filtered files and sums their sizes for the event.
        ''' The library also records the changes in its metadata.
        ''' </summary>
        Public Sub DetectChanges()
            Dim files = IncludedFiles().Select(Function(f) New FileInfo(Path.Combine(_root, f))).ToList()
            RaiseEvent DetectedChanges(Me, New DetectedChangesEventArgs(files.Count, files.Sum(Function(f) f.Length)))
        End Sub

        ''' <summary>Paths, relative to the root, of the files that the filter lets through.</summary>
        Private Function IncludedFiles() As List(Of String)
            Return Directory.GetFiles(_root, "*", SearchOption.AllDirectories).
                Where(Function(f) (File.GetAttributes(f) And _filter.AttributeExcludeMask) = 0 AndAlso
                                  Not _filter.FileNameExcludes.Any(Function(pattern) LCase(Path.GetFileName(f)) Like LCase(pattern))).
                Select(Function(f) f.Substring(_root.Length).TrimStart(Path.DirectorySeparatorChar)).ToList()
        End Function

        Public Overrides ReadOnly Property IdFormats As SyncIdFormatGroup = New SyncIdFormatGroup()

        Public Overrides Sub BeginSession(position As SyncProviderPosition, syncSessionContext As SyncSessionContext)
        End Sub

        Public Overrides Sub EndSession(syncSessionContext As SyncSessionContext)
        End Sub

        Public Overrides Sub GetSyncBatchParameters(ByRef batchSize As UInteger, ByRef knowledge As SyncKnowledge)
            knowledge = New SyncKnowledge()
        End Sub

        ''' <summary>
        ''' This stub ignores batchSize and destinationKnowledge, lists every filtered file each
        ''' time, and passes its root folder on as the retriever. The library enumerates only the
        ''' changes that the destination's knowledge lacks, in batches of that size.
        ''' </summary>
        Public Overrides Function GetChangeBatch(batchSize As UInteger, destinationKnowledge As SyncKnowledge, ByRef changeDataRetriever As Object) As ChangeBatch
            Dim batch As New ChangeBatch()
            batch.Items.AddRange(IncludedFiles())
            changeDataRetriever = _root
            Return batch
        End Function

        Public Overrides Sub ProcessChangeBatch(resolutionPolicy As ConflictResolutionPolicy, sourceChanges As ChangeBatch, changeDataRetriever As Object, syncCallbacks As SyncCallbacks, sessionStatistics As SyncSessionStatistics)
            For Each relativePath In sourceChanges.Items
                Dim source As New FileInfo(Path.Combine(CStr(changeDataRetriever), relativePath))
                Dim target As New FileInfo(Path.Combine(_root, relativePath))
                Dim change = ChangeType.Create
                ' Here write times alone decide, so a destination file that is as new as the
                ' source, to the second, is passed over with no event. The library compares
                ' versions from its metadata and reports concurrent edits as conflicts.
                If target.Exists Then
                    ' To the second: a copy's write time may keep no finer part.
                    If source.LastWriteTimeUtc.Ticks \ TimeSpan.TicksPerSecond <= target.LastWriteTimeUtc.Ticks \ TimeSpan.TicksPerSecond Then Continue For
                    change = ChangeType.Update
                End If

                Dim applying As New ApplyingChangeEventArgs(change, If(target.Exists, New FileData(target), Nothing), New FileData(source))
                RaiseEvent ApplyingChange(Me, applying)
                If applying.SkipChange Then
                    sessionStatistics.ChangesFailed += 1UI
                    RaiseEvent SkippedChange(Me, New SkippedChangeEventArgs(change, relativePath, relativePath, SkipReason.ApplicationRequest, Nothing))
                    Continue For
                End If

                Try
                    Directory.CreateDirectory(target.DirectoryName)
                    source.CopyTo(target.FullName, True)
                    File.SetLastWriteTimeUtc(target.FullName, source.LastWriteTimeUtc)
                    sessionStatistics.ChangesApplied += 1UI
                    RaiseEvent AppliedChange(Me, New AppliedChangeEventArgs(change, relativePath, relativePath))
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    sessionStatistics.ChangesFailed += 1UI
                    RaiseEvent SkippedChange(Me, New SkippedChangeEventArgs(change, relativePath, relativePath, SkipReason.DestinationFileError, ex))
                End Try
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
