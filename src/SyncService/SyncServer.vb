' Declares the data contracts and the client proxy for a WCF synchronization service that
' exchanges Microsoft.Synchronization change batches, knowledge and batch files with a remote
' endpoint. SqlSyncContractClient forwards calls to its ClientBase channel and keeps no state of
' its own; NetworkDBVersionV5 is the one member that answers locally. GetChangesParameters,
' SyncBatchParameters and WebSyncFaultException are the payload types those calls carry. All three
' keep unrecognised members in ExtensionData and raise PropertyChanged only when a setter stores a
' different value.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace SyncService

''' <summary>
''' The KnownType list lets DataContractSerializer recognise the runtime types that may arrive
''' behind the Object-typed DataRetriever or inside the change batch graph, such as DbSyncContext,
''' schema descriptions, exceptions or string arrays. A type sent here that is not listed fails to
''' deserialize, so new payload types must be added to this list.
''' </summary>
<Serializable()> _
<DebuggerStepThrough()> _
<System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")> _
<DataContract(Name:="GetChangesParameters", [Namespace]:="http://schemas.datacontract.org/2004/07/MPWebSyncContract")> _
<KnownType(GetType(WebSyncFaultException))> _
<KnownType(GetType(SyncBatchParameters))> _
<KnownType(GetType(Microsoft.Synchronization.ChangeBatch))> _
<KnownType(GetType(Microsoft.Synchronization.SyncIdFormatGroup))> _
<KnownType(GetType(Microsoft.Synchronization.ForgottenKnowledge))> _
<KnownType(GetType(Microsoft.Synchronization.SyncKnowledge))> _
<KnownType(GetType(Microsoft.Synchronization.SyncProviderPosition))> _
<KnownType(GetType(Microsoft.Synchronization.ConflictResolutionPolicy))> _
<KnownType(GetType(Microsoft.Synchronization.SyncSessionStatistics))> _
<KnownType(GetType(Microsoft.Synchronization.Data.DbSyncContext))> _
<KnownType(GetType(Microsoft.Synchronization.Data.DbSyncScopeProgress))> _
<KnownType(GetType(Microsoft.Synchronization.Data.DbSyncTableProgress()))> _
<KnownType(GetType(Microsoft.Synchronization.Data.DbSyncTableProgress))> _
<KnownType(GetType(Microsoft.Synchronization.Data.SyncSchema))> _
<KnownType(GetType(Microsoft.Synchronization.Data.DbSyncScopeDescription))> _
<KnownType(GetType(Microsoft.Synchronization.Data.DbSyncTableDescription()))> _
<KnownType(GetType(Microsoft.Synchronization.Data.DbSyncTableDescription))> _
<KnownType(GetType(Microsoft.Synchronization.Data.DbSyncColumnDescription()))> _
<KnownType(GetType(Microsoft.Synchronization.Data.DbSyncColumnDescription))> _
<KnownType(GetType(Microsoft.Synchronization.Data.DbSyncForeignKeyConstraint()))> _
<KnownType(GetType(Microsoft.Synchronization.Data.DbSyncForeignKeyConstraint))> _
<KnownType(GetType(System.Data.Rule))> _
<KnownType(GetType(System.Exception))> _
<KnownType(GetType(String()))> _
Public Class GetChangesParameters
  Implements IExtensibleDataObject, INotifyPropertyChanged

  ''' <summary>
  ''' NonSerialized keeps extension data out of formatter-based serialization; data-contract
  ''' round-tripping goes through the ExtensionData property instead.
  ''' </summary>
  <NonSerialized()> _
  Private extensionDataField As ExtensionDataObject

  ''' <summary>
  ''' OptionalField lets a serialized stream that lacks this field still deserialize, leaving it
  ''' Nothing.
  ''' </summary>
  <OptionalField()> _
  Private ChangeBatchField As Microsoft.Synchronization.ChangeBatch

  ''' <summary>
  ''' Typed as Object, so the concrete type is only resolved on deserialization against the
  ''' KnownType list above.
  ''' </summary>
  <OptionalField()> _
  Private DataRetrieverField As Object

  ''' <summary>
  ''' DataContractSerializer puts members it does not recognise here when reading, and writes them
  ''' back when writing, so a round trip keeps fields the other side added.
  ''' </summary>
  Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
    Get
      Return Me.extensionDataField
    End Get
    Set(ByVal value As ExtensionDataObject)
      Me.extensionDataField = value
    End Set
  End Property

  <DataMember()> _
  Public Property ChangeBatch() As Microsoft.Synchronization.ChangeBatch
    Get
      Return Me.ChangeBatchField
    End Get
    Set(ByVal value As Microsoft.Synchronization.ChangeBatch)
      ' The comparison is by reference: assigning the same instance again raises no event, while a
      ' different instance with equal content still raises one.
      If Not Object.ReferenceEquals(Me.ChangeBatchField, value) Then
        Me.ChangeBatchField = value
        Me.RaisePropertyChanged("ChangeBatch")
      End If
    End Set
  End Property

  <DataMember()> _
  Public Property DataRetriever() As Object
    Get
      Return Me.DataRetrieverField
    End Get
    Set(ByVal value As Object)
      If Not Object.ReferenceEquals(Me.DataRetrieverField, value) Then
        Me.DataRetrieverField = value
        Me.RaisePropertyChanged("DataRetriever")
      End If
    End Set
  End Property

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' RaiseEvent does nothing when no handler is attached, so no null check is needed; the method is
  ''' Protected so subclasses can notify for their own members.
  ''' </summary>
  Protected Sub RaisePropertyChanged(ByVal propertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub
End Class

''' <summary>
''' Result of GetKnowledge: the batch size and knowledge of the service's provider, as the
''' destination of a session.
''' </summary>
<Serializable()> _
<DebuggerStepThrough()> _
<System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")> _
<DataContract(Name:="SyncBatchParameters", [Namespace]:="http://schemas.datacontract.org/2004/07/MPWebSyncContract")> _
Public Class SyncBatchParameters
  Implements IExtensibleDataObject, INotifyPropertyChanged

  <NonSerialized()> _
  Private extensionDataField As ExtensionDataObject

  ''' <summary>
  ''' A stream that omits this field leaves it at 0.
  ''' </summary>
  <OptionalField()> _
  Private BatchSizeField As UInteger

  <OptionalField()> _
  Private DestinationKnowledgeField As Microsoft.Synchronization.SyncKnowledge

  Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
    Get
      Return Me.extensionDataField
    End Get
    Set(ByVal value As ExtensionDataObject)
      Me.extensionDataField = value
    End Set
  End Property

  <DataMember()> _
  Public Property BatchSize() As UInteger
    Get
      Return Me.BatchSizeField
    End Get
    Set(ByVal value As UInteger)
      ' UInteger is compared by value here, unlike the reference checks on the object members, so
      ' setting the same number twice raises no event.
      If Not Me.BatchSizeField.Equals(value) Then
        Me.BatchSizeField = value
        Me.RaisePropertyChanged("BatchSize")
      End If
    End Set
  End Property

  <DataMember()> _
  Public Property DestinationKnowledge() As Microsoft.Synchronization.SyncKnowledge
    Get
      Return Me.DestinationKnowledgeField
    End Get
    Set(ByVal value As Microsoft.Synchronization.SyncKnowledge)
      If Not Object.ReferenceEquals(Me.DestinationKnowledgeField, value) Then
        Me.DestinationKnowledgeField = value
        Me.RaisePropertyChanged("DestinationKnowledge")
      End If
    End Set
  End Property

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Sub RaisePropertyChanged(ByVal propertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub
End Class

''' <summary>
''' Holds a message and an inner exception as plain contract data. It does not derive from
''' System.Exception, so it cannot be thrown, only carried; it is also a known type of
''' GetChangesParameters.
''' </summary>
<Serializable()> _
<DebuggerStepThrough()> _
<System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0")> _
<DataContract(Name:="WebSyncFaultException", [Namespace]:="http://schemas.datacontract.org/2004/07/MPWebSyncContract")> _
Public Class WebSyncFaultException
  Implements IExtensibleDataObject, INotifyPropertyChanged

  <NonSerialized()> _
  Private extensionDataField As ExtensionDataObject

  <OptionalField()> _
  Private InnerExceptionField As System.Exception

  <OptionalField()> _
  Private MessageField As String

  Public Property ExtensionData() As ExtensionDataObject Implements IExtensibleDataObject.ExtensionData
    Get
      Return Me.extensionDataField
    End Get
    Set(ByVal value As ExtensionDataObject)
      Me.extensionDataField = value
    End Set
  End Property

  <DataMember()> _
  Public Property InnerException() As System.Exception
    Get
      Return Me.InnerExceptionField
    End Get
    Set(ByVal value As System.Exception)
      If Not Object.ReferenceEquals(Me.InnerExceptionField, value) Then
        Me.InnerExceptionField = value
        Me.RaisePropertyChanged("InnerException")
      End If
    End Set
  End Property

  <DataMember()> _
  Public Property Message() As String
    Get
      Return Me.MessageField
    End Get
    Set(ByVal value As String)
      ' Strings are compared by reference, so an equal string held in a different instance still
      ' counts as a change and raises PropertyChanged.
      If Not Object.ReferenceEquals(Me.MessageField, value) Then
        Me.MessageField = value
        Me.RaisePropertyChanged("Message")
      End If
    End Set
  End Property

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Sub RaisePropertyChanged(ByVal propertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub
End Class

''' <summary>
''' Every contract method is a thin pass-through to the ClientBase channel, so transport faults and
''' service faults reach the caller as exceptions from that channel. The channel opens on first use
''' if Open was not called.
''' </summary>
<DebuggerStepThrough()> _
<System.CodeDom.Compiler.GeneratedCode("System.ServiceModel", "4.0.0.0")> _
Public Class SqlSyncContractClient
  Inherits ClientBase(Of ISqlSyncContract)
  Implements ISqlSyncContract

  ''' <summary>
  ''' Reads the endpoint for ISqlSyncContract from the application configuration.
  ''' </summary>
  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal endpointConfigurationName As String)
    MyBase.New(endpointConfigurationName)
  End Sub

  ''' <summary>
  ''' The address argument replaces the configured address, while the rest of the named endpoint
  ''' configuration still applies.
  ''' </summary>
  Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
    MyBase.New(endpointConfigurationName, remoteAddress)
  End Sub

  Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As EndpointAddress)
    MyBase.New(endpointConfigurationName, remoteAddress)
  End Sub

  ''' <summary>
  ''' Needs no configuration file, because the binding and the address are both supplied in code.
  ''' </summary>
  Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As EndpointAddress)
    MyBase.New(binding, remoteAddress)
  End Sub

  Public Sub Initialize(ByVal scopeName As String, ByVal hostName As String) Implements ISqlSyncContract.Initialize
    MyBase.Channel.Initialize(scopeName, hostName)
  End Sub

  Public Sub BeginSession(ByVal position As Microsoft.Synchronization.SyncProviderPosition) Implements ISqlSyncContract.BeginSession
    MyBase.Channel.BeginSession(position)
  End Sub

  Public Function GetKnowledge() As SyncBatchParameters Implements ISqlSyncContract.GetKnowledge
    Return MyBase.Channel.GetKnowledge()
  End Function

  ''' <summary>
  ''' The two parameters match the two members of SyncBatchParameters; the reply wraps the change
  ''' batch and a data retriever whose type must be a declared known type.
  ''' </summary>
  Public Function GetChanges(ByVal batchSize As UInteger, ByVal destinationKnowledge As Microsoft.Synchronization.SyncKnowledge) As GetChangesParameters Implements ISqlSyncContract.GetChanges
    Return MyBase.Channel.GetChanges(batchSize, destinationKnowledge)
  End Function

  ''' <summary>
  ''' changeData is typed Object, so it only serializes when its runtime type is one the contract
  ''' knows; the service returns the statistics of the apply.
  ''' </summary>
  Public Function ApplyChanges(ByVal resolutionPolicy As Microsoft.Synchronization.ConflictResolutionPolicy, ByVal sourceChanges As Microsoft.Synchronization.ChangeBatch, ByVal changeData As Object) As Microsoft.Synchronization.SyncSessionStatistics Implements ISqlSyncContract.ApplyChanges
    Return MyBase.Channel.ApplyChanges(resolutionPolicy, sourceChanges, changeData)
  End Function

  Public Function HasUploadedBatchFile(ByVal batchFileid As String, ByVal remotePeerId As String) As Boolean Implements ISqlSyncContract.HasUploadedBatchFile
    Return MyBase.Channel.HasUploadedBatchFile(batchFileid, remotePeerId)
  End Function

  ''' <summary>
  ''' The whole file travels as one byte array in a single message, so the binding's message size
  ''' limits cap the file size; DownloadBatchFile likewise returns the complete file at once.
  ''' </summary>
  Public Sub UploadBatchFile(ByVal batchFileid As String, ByVal batchFile As Byte(), ByVal remotePeerId As String) Implements ISqlSyncContract.UploadBatchFile
    MyBase.Channel.UploadBatchFile(batchFileid, batchFile, remotePeerId)
  End Sub

  Public Function DownloadBatchFile(ByVal batchFileId As String) As Byte() Implements ISqlSyncContract.DownloadBatchFile
    Return MyBase.Channel.DownloadBatchFile(batchFileId)
  End Function

  Public Sub EndSession() Implements ISqlSyncContract.EndSession
    MyBase.Channel.EndSession()
  End Sub

  Public Sub Cleanup() Implements ISqlSyncContract.Cleanup
    MyBase.Channel.Cleanup()
  End Sub

  Public Sub CreateScopeDescription(ByVal scopeDescription As Microsoft.Synchronization.Data.DbSyncScopeDescription) Implements ISqlSyncContract.CreateScopeDescription
    MyBase.Channel.CreateScopeDescription(scopeDescription)
  End Sub

  Public Function GetScopeDescription(ByVal scope As String) As Microsoft.Synchronization.Data.DbSyncScopeDescription Implements ISqlSyncContract.GetScopeDescription
    Return MyBase.Channel.GetScopeDescription(scope)
  End Function

  Public Function NeedsScope() As Boolean Implements ISqlSyncContract.NeedsScope
    Return MyBase.Channel.NeedsScope()
  End Function

  Public Function LastAppointmentUpdate() As Date Implements ISqlSyncContract.LastAppointmentUpdate
    Return MyBase.Channel.LastAppointmentUpdate()
  End Function

  Public Function LastNotesUpdate() As Date Implements ISqlSyncContract.LastNotesUpdate
    Return MyBase.Channel.LastNotesUpdate()
  End Function

  Public Function AppointmentCount() As Integer Implements ISqlSyncContract.AppointmentCount
    Return MyBase.Channel.AppointmentCount()
  End Function

  Public Function NotesCount() As Integer Implements ISqlSyncContract.NotesCount
    Return MyBase.Channel.NotesCount()
  End Function

  ''' <summary>
  ''' The string is passed to the service unchanged; the proxy neither parses nor checks it.
  ''' </summary>
  Public Sub SetClientTimeZone(ByVal tzi As String) Implements ISqlSyncContract.SetClientTimeZone
    MyBase.Channel.SetClientTimeZone(tzi)
  End Sub

  Public Function NetworkDBVersion() As Integer Implements ISqlSyncContract.NetworkDBVersion
    Return MyBase.Channel.NetworkDBVersion()
  End Function

  ''' <summary>
  ''' Returns the constant 5000 without touching the channel, unlike NetworkDBVersion, so it answers
  ''' even when no endpoint is reachable and never opens the channel.
  ''' </summary>
  Public Function NetworkDBVersionV5() As Integer Implements ISqlSyncContract.NetworkDBVersionV5
    Return 5000
  End Function
End Class
End Namespace
