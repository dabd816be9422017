' Stand-in for Microsoft Sync Framework 2.1 (Microsoft.Synchronization): the orchestrator and the
' provider base class, with only the members that MPSync and its stand-ins call.
Namespace Microsoft.Synchronization

    Public Enum SyncDirectionOrder
        Upload
        Download
        UploadAndDownload
        DownloadAndUpload
    End Enum

    ''' <summary>The working states follow SyncDirectionOrder's order, one after Ready.</summary>
    Public Enum SyncOrchestratorState
        Ready
        Uploading
        Downloading
        UploadingAndDownloading
        DownloadingAndUploading
        Canceling
    End Enum

    Public Enum SyncProviderPosition
        Unknown
        Local
        Remote
    End Enum

    Public Enum ConflictResolutionPolicy
        ApplicationDefined
        DestinationWins
        SourceWins
    End Enum

    Public Enum SessionProgressStage
        ChangeDetection
        ChangeEnumeration
        ChangeApplication
    End Enum

    ''' <summary>
    ''' Empty in this stub, so knowledge carries nothing between providers. The library's
    ''' SyncKnowledge records what a replica has already seen.
    ''' </summary>
    <Serializable> Public Class SyncKnowledge
    End Class

    <Serializable> Public Class ForgottenKnowledge
    End Class

    <Serializable> Public Class SyncIdFormatGroup
    End Class

    Public Class SyncSessionContext
    End Class

    Public Class SyncCallbacks
    End Class

    ''' <summary>The names of the items a source offers: relative file paths, none for a database.</summary>
    <Serializable> Public Class ChangeBatch
        ''' <summary>
        ''' The library's ChangeBatch holds item changes with versions and a last-batch flag; here
        ''' it holds names only.
        ''' </summary>
        Public ReadOnly Property Items As New List(Of String)
    End Class

    <Serializable> Public Class SyncSessionStatistics
        Public Property ChangesApplied As UInteger
        Public Property ChangesFailed As UInteger
    End Class

    Public Class SyncOperationStatistics
        Public Property SyncStartTime As DateTime
        Public Property SyncEndTime As DateTime
        Public Property UploadChangesApplied As Integer
        Public Property UploadChangesFailed As Integer
        Public Property DownloadChangesApplied As Integer
        Public Property DownloadChangesFailed As Integer

        Public ReadOnly Property UploadChangesTotal As Integer
            Get
                Return UploadChangesApplied + UploadChangesFailed
            End Get
        End Property

        Public ReadOnly Property DownloadChangesTotal As Integer
            Get
                Return DownloadChangesApplied + DownloadChangesFailed
            End Get
        End Property
    End Class

    Public Class SyncOrchestratorStateChangedEventArgs
        Inherits EventArgs
        Public Sub New(newState As SyncOrchestratorState, oldState As SyncOrchestratorState)
            Me.NewState = newState
            Me.OldState = oldState
        End Sub
        Public ReadOnly Property NewState As SyncOrchestratorState
        Public ReadOnly Property OldState As SyncOrchestratorState
    End Class

    Public Class SyncStagedProgressEventArgs
        Inherits EventArgs
        Public Sub New(stage As SessionProgressStage, completedWork As UInteger, totalWork As UInteger)
            Me.Stage = stage
            Me.CompletedWork = completedWork
            Me.TotalWork = totalWork
        End Sub
        Public ReadOnly Property Stage As SessionProgressStage
        Public ReadOnly Property CompletedWork As UInteger
        Public ReadOnly Property TotalWork As UInteger
    End Class

    Public MustInherit Class KnowledgeSyncProvider
        Public MustOverride ReadOnly Property IdFormats As SyncIdFormatGroup
        Public MustOverride Sub BeginSession(position As SyncProviderPosition, syncSessionContext As SyncSessionContext)
        Public MustOverride Sub EndSession(syncSessionContext As SyncSessionContext)
        Public MustOverride Sub GetSyncBatchParameters(ByRef batchSize As UInteger, ByRef knowledge As SyncKnowledge)
        Public MustOverride Function GetChangeBatch(batchSize As UInteger, destinationKnowledge As SyncKnowledge, ByRef changeDataRetriever As Object) As ChangeBatch
        Public MustOverride Sub ProcessChangeBatch(resolutionPolicy As ConflictResolutionPolicy, sourceChanges As ChangeBatch, changeDataRetriever As Object, syncCallbacks As SyncCallbacks, sessionStatistics As SyncSessionStatistics)
    End Class

    ''' <summary>
    ''' Runs one session per direction: Upload sends the local provider's changes to the remote one,
    ''' Download the remote one's to the local one.
    ''' </summary>
    Public Class SyncOrchestrator
        Public Property LocalProvider As KnowledgeSyncProvider
        Public Property RemoteProvider As KnowledgeSyncProvider
        Public Property Direction As SyncDirectionOrder = SyncDirectionOrder.UploadAndDownload
        Public ReadOnly Property State As SyncOrchestratorState = SyncOrchestratorState.Ready

        Public Event StateChanged As EventHandler(Of SyncOrchestratorStateChangedEventArgs)
        Public Event SessionProgress As EventHandler(Of SyncStagedProgressEventArgs)

        Public Function Synchronize() As SyncOperationStatistics
            Dim stats As New SyncOperationStatistics With {.SyncStartTime = Now}
            Dim uploadFirst = Direction <> SyncDirectionOrder.Download AndAlso Direction <> SyncDirectionOrder.DownloadAndUpload
            Dim both = Direction = SyncDirectionOrder.UploadAndDownload OrElse Direction = SyncDirectionOrder.DownloadAndUpload
            ChangeState(CType(Direction + 1, SyncOrchestratorState))
            Try
                For Each upload In If(both, {uploadFirst, Not uploadFirst}, {uploadFirst})
                    If upload Then
                        Dim session = RunSession(LocalProvider, RemoteProvider, SyncProviderPosition.Local)
                        stats.UploadChangesApplied += session.ChangesApplied
                        stats.UploadChangesFailed += session.ChangesFailed
                    Else
                        Dim session = RunSession(RemoteProvider, LocalProvider, SyncProviderPosition.Remote)
                        stats.DownloadChangesApplied += session.ChangesApplied
                        stats.DownloadChangesFailed += session.ChangesFailed
                    End If
                Next
            Finally
                stats.SyncEndTime = Now
                ChangeState(SyncOrchestratorState.Ready)
            End Try
            Return stats
        End Function

        Private Function RunSession(source As KnowledgeSyncProvider, destination As KnowledgeSyncProvider, sourcePosition As SyncProviderPosition) As SyncSessionStatistics
            Dim context As New SyncSessionContext()
            Dim stats As New SyncSessionStatistics()
            Dim batchSize As UInteger
            Dim knowledge As SyncKnowledge = Nothing
            Dim retriever As Object = Nothing

            source.BeginSession(sourcePosition, context)
            destination.BeginSession(If(sourcePosition = SyncProviderPosition.Local, SyncProviderPosition.Remote, SyncProviderPosition.Local), context)
            ' Each session here has a single batch. The library keeps asking the source for
            ' batches until one is marked as the last.
            destination.GetSyncBatchParameters(batchSize, knowledge)
            Dim changes = source.GetChangeBatch(batchSize, knowledge, retriever)
            destination.ProcessChangeBatch(ConflictResolutionPolicy.ApplicationDefined, changes, retriever, New SyncCallbacks(), stats)
            ' SessionProgress is raised once per session, for the application stage only, with
            ' applied plus failed counted against the items offered. The library reports every
            ' stage as it goes.
            RaiseEvent SessionProgress(Me, New SyncStagedProgressEventArgs(SessionProgressStage.ChangeApplication, stats.ChangesApplied + stats.ChangesFailed, CUInt(changes.Items.Count)))
            destination.EndSession(context)
            source.EndSession(context)
            Return stats
        End Function

        Private Sub ChangeState(newState As SyncOrchestratorState)
            Dim oldState = _State
            _State = newState
            RaiseEvent StateChanged(Me, New SyncOrchestratorStateChangedEventArgs(newState, oldState))
        End Sub
    End Class

End Namespace
