' Declares the WCF contract a client proxy uses to run a Sync Framework relational sync against a
' remote service, plus queries about scope, appointments, notes, time zone and database version.
' All calls run on one session because SessionMode is Required, and Cleanup ends that session
' because it is marked terminating. The first block carries the sync protocol itself: set up,
' exchange knowledge and change batches, move batch files as byte arrays, and end. The later
' operations declare a typed fault, so their service-side errors reach the caller with a
' WebSyncFaultException detail.
Namespace SyncService
    
    ''' <summary>
    ''' ConfigurationName must match the contract name on the client endpoint in configuration, and
    ''' SessionMode Required makes opening a channel fail on a binding that cannot carry sessions.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="SyncService.ISqlSyncContract", SessionMode:=System.ServiceModel.SessionMode.Required)>  _
    Public Interface ISqlSyncContract
        
        ''' <summary>
        ''' Dispatch goes by these Action strings, not by the method name, so they must match the
        ''' service exactly; this block keeps the IRelationalSyncContract prefix, so renaming the
        ''' interface changes nothing on the wire.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRelationalSyncContract/Initialize", ReplyAction:="http://tempuri.org/IRelationalSyncContract/InitializeResponse")>  _
        Sub Initialize(ByVal scopeName As String, ByVal hostName As String)
        
        ''' <summary>
        ''' The SyncProviderPosition value tells the service whether it plays the local or the
        ''' remote side of this session.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRelationalSyncContract/BeginSession", ReplyAction:="http://tempuri.org/IRelationalSyncContract/BeginSessionResponse")>  _
        Sub BeginSession(ByVal position As Microsoft.Synchronization.SyncProviderPosition)
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRelationalSyncContract/GetKnowledge", ReplyAction:="http://tempuri.org/IRelationalSyncContract/GetKnowledgeResponse")>  _
        Function GetKnowledge() As SyncBatchParameters
        
        ''' <summary>
        ''' batchSize is unsigned, so a negative size cannot be sent; destinationKnowledge is the
        ''' other side's knowledge, which Sync Framework uses to leave out changes that side already
        ''' has.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRelationalSyncContract/GetChanges", ReplyAction:="http://tempuri.org/IRelationalSyncContract/GetChangesResponse")>  _
        Function GetChanges(ByVal batchSize As UInteger, ByVal destinationKnowledge As Microsoft.Synchronization.SyncKnowledge) As GetChangesParameters
        
        ''' <summary>
        ''' changeData is typed Object, so the serializer can only carry runtime types named in the
        ''' ServiceKnownType list below; an array needs its own entry beside its element type, and a
        ''' value of any unlisted type fails to serialize. The returned statistics report how many
        ''' changes were applied or failed.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRelationalSyncContract/ApplyChanges", ReplyAction:="http://tempuri.org/IRelationalSyncContract/ApplyChangesResponse")>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(GetChangesParameters))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(WebSyncFaultException))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(SyncBatchParameters))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.ChangeBatch))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.SyncIdFormatGroup))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.ForgottenKnowledge))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.SyncKnowledge))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.SyncProviderPosition))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.ConflictResolutionPolicy))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.SyncSessionStatistics))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.Data.DbSyncContext))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.Data.DbSyncScopeProgress))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.Data.DbSyncTableProgress()))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.Data.DbSyncTableProgress))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.Data.SyncSchema))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.Data.DbSyncScopeDescription))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.Data.DbSyncTableDescription()))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.Data.DbSyncTableDescription))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.Data.DbSyncColumnDescription()))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.Data.DbSyncColumnDescription))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.Data.DbSyncForeignKeyConstraint()))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(Microsoft.Synchronization.Data.DbSyncForeignKeyConstraint))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(System.Data.Rule))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(System.Exception))>  _
        <System.ServiceModel.ServiceKnownTypeAttribute(GetType(String()))>  _
        Function ApplyChanges(ByVal resolutionPolicy As Microsoft.Synchronization.ConflictResolutionPolicy, ByVal sourceChanges As Microsoft.Synchronization.ChangeBatch, ByVal changeData As Object) As Microsoft.Synchronization.SyncSessionStatistics
        
        ''' <summary>
        ''' Takes the same batch id and peer id pair as UploadBatchFile, so a client can ask about a
        ''' batch before sending its bytes.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRelationalSyncContract/HasUploadedBatchFile", ReplyAction:="http://tempuri.org/IRelationalSyncContract/HasUploadedBatchFileResponse")>  _
        Function HasUploadedBatchFile(ByVal batchFileid As String, ByVal remotePeerId As String) As Boolean
        
        ''' <summary>
        ''' The whole batch file goes in one message as a byte array, so the binding's maximum
        ''' message size caps how large one batch file can be.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRelationalSyncContract/UploadBatchFile", ReplyAction:="http://tempuri.org/IRelationalSyncContract/UploadBatchFileResponse")>  _
        Sub UploadBatchFile(ByVal batchFileid As String, ByVal batchFile() As Byte, ByVal remotePeerId As String)
        
        ''' <summary>
        ''' Takes only the batch id with no peer id, and the whole file comes back in one reply, so
        ''' the same message size limit applies to downloads.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRelationalSyncContract/DownloadBatchFile", ReplyAction:="http://tempuri.org/IRelationalSyncContract/DownloadBatchFileResponse")>  _
        Function DownloadBatchFile(ByVal batchFileId As String) As Byte()
        
        ''' <summary>
        ''' Unlike Cleanup this is not terminating, so the session channel stays open and usable
        ''' after it returns.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IRelationalSyncContract/EndSession", ReplyAction:="http://tempuri.org/IRelationalSyncContract/EndSessionResponse")>  _
        Sub EndSession()
        
        ''' <summary>
        ''' IsTerminating closes the session once the reply is sent, so any further call on this
        ''' channel fails; it is only allowed because the contract requires sessions.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(IsTerminating:=true, Action:="http://tempuri.org/IRelationalSyncContract/Cleanup", ReplyAction:="http://tempuri.org/IRelationalSyncContract/CleanupResponse")>  _
        Sub Cleanup()
        
        ''' <summary>
        ''' From here on the Action strings use the ISqlSyncContract prefix, and each operation
        ''' declares WebSyncFaultException as a fault, so errors arrive as a typed FaultException
        ''' carrying that detail; the fault Name and Namespace must match the service's data
        ''' contract, and the split Action literal still has to join into the exact name.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISqlSyncContract/CreateScopeDescription", ReplyAction:="http://tempuri.org/ISqlSyncContract/CreateScopeDescriptionResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(WebSyncFaultException), Action:="http://tempuri.org/ISqlSyncContract/CreateScopeDescriptionWebSyncFaultExceptionFa"& _ 
            "ult", Name:="WebSyncFaultException", Namespace:="http://schemas.datacontract.org/2004/07/MPWebSyncContract")>  _
        Sub CreateScopeDescription(ByVal scopeDescription As Microsoft.Synchronization.Data.DbSyncScopeDescription)
        
        ''' <summary>
        ''' Returns the DbSyncScopeDescription, the tables and columns the service holds for the
        ''' named scope; CreateScopeDescription sends one of these in the other direction.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISqlSyncContract/GetScopeDescription", ReplyAction:="http://tempuri.org/ISqlSyncContract/GetScopeDescriptionResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(WebSyncFaultException), Action:="http://tempuri.org/ISqlSyncContract/GetScopeDescriptionWebSyncFaultExceptionFaul"& _ 
            "t", Name:="WebSyncFaultException", Namespace:="http://schemas.datacontract.org/2004/07/MPWebSyncContract")>  _
        Function GetScopeDescription(ByVal scope As String) As Microsoft.Synchronization.Data.DbSyncScopeDescription
        
        ''' <summary>
        ''' Takes no arguments, so what it reports depends on state held on the service side of the
        ''' session, not on anything passed in this call.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISqlSyncContract/NeedsScope", ReplyAction:="http://tempuri.org/ISqlSyncContract/NeedsScopeResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(WebSyncFaultException), Action:="http://tempuri.org/ISqlSyncContract/NeedsScopeWebSyncFaultExceptionFault", Name:="WebSyncFaultException", Namespace:="http://schemas.datacontract.org/2004/07/MPWebSyncContract")>  _
        Function NeedsScope() As Boolean
        
        ''' <summary>
        ''' Date carries no offset of its own, so the value alone does not say which zone it is in.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISqlSyncContract/LastAppointmentUpdate", ReplyAction:="http://tempuri.org/ISqlSyncContract/LastAppointmentUpdateResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(WebSyncFaultException), Action:="http://tempuri.org/ISqlSyncContract/LastAppointmentUpdateWebSyncFaultExceptionFaul"& _ 
            "t", Name:="WebSyncFaultException", Namespace:="http://schemas.datacontract.org/2004/07/MPWebSyncContract")>  _
        Function LastAppointmentUpdate() As Date
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISqlSyncContract/LastNotesUpdate", ReplyAction:="http://tempuri.org/ISqlSyncContract/LastNotesUpdateResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(WebSyncFaultException), Action:="http://tempuri.org/ISqlSyncContract/LastNotesUpdateWebSyncFaultExceptionFault", Name:="WebSyncFaultException", Namespace:="http://schemas.datacontract.org/2004/07/MPWebSyncContract")>  _
        Function LastNotesUpdate() As Date
        
        ''' <summary>
        ''' Returns a plain Integer count; a typed fault, not a sentinel value, signals a failure.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISqlSyncContract/AppointmentCount", ReplyAction:="http://tempuri.org/ISqlSyncContract/AppointmentCountResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(WebSyncFaultException), Action:="http://tempuri.org/ISqlSyncContract/AppointmentCountWebSyncFaultExceptionFault", Name:="WebSyncFaultException", Namespace:="http://schemas.datacontract.org/2004/07/MPWebSyncContract")>  _
        Function AppointmentCount() As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISqlSyncContract/NotesCount", ReplyAction:="http://tempuri.org/ISqlSyncContract/NotesCountResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(WebSyncFaultException), Action:="http://tempuri.org/ISqlSyncContract/NotesCountWebSyncFaultExceptionFault", Name:="WebSyncFaultException", Namespace:="http://schemas.datacontract.org/2004/07/MPWebSyncContract")>  _
        Function NotesCount() As Integer
        
        ''' <summary>
        ''' The zone travels as a plain string, so its format is whatever client and service agree
        ''' on; nothing in this contract checks it.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISqlSyncContract/SetClientTimeZone", ReplyAction:="http://tempuri.org/ISqlSyncContract/SetClientTimeZoneResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(WebSyncFaultException), Action:="http://tempuri.org/ISqlSyncContract/SetClientTimeZoneWebSyncFaultExceptionFault", Name:="WebSyncFaultException", Namespace:="http://schemas.datacontract.org/2004/07/MPWebSyncContract")>  _
        Sub SetClientTimeZone(ByVal tzi As String)
        
        ''' <summary>
        ''' NetworkDBVersion and NetworkDBVersionV5 have separate Actions, so each is dispatched on
        ''' its own; a service endpoint without the V5 action answers that call with a fault rather
        ''' than falling back to the older one.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISqlSyncContract/NetworkDBVersion", ReplyAction:="http://tempuri.org/ISqlSyncContract/NetworkDBVersionResponse"),  _
         System.ServiceModel.FaultContractAttribute(GetType(WebSyncFaultException), Action:="http://tempuri.org/ISqlSyncContract/NetworkDBVersionWebSyncFaultExceptionFault", Name:="WebSyncFaultException", Namespace:="http://schemas.datacontract.org/2004/07/MPWebSyncContract")>  _
        Function NetworkDBVersion() As Integer
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/ISqlSyncContract/NetworkDBVersionV5", ReplyAction:="http://tempuri.org/ISqlSyncContract/NetworkDBVersionV5Response"),  _
         System.ServiceModel.FaultContractAttribute(GetType(WebSyncFaultException), Action:="http://tempuri.org/ISqlSyncContract/NetworkDBVersionV5WebSyncFaultExceptionFault", Name:="WebSyncFaultException", Namespace:="http://schemas.datacontract.org/2004/07/MPWebSyncContract")>  _
        Function NetworkDBVersionV5() As Integer
        
    End Interface
    
End Namespace
