' Stand-in for the practice's web sync service: hosts the project's own SyncService.ISqlSyncContract
' over net.tcp (binary, no security, as the client's app.config) and does each operation against
' the database that Initialize names, through the SQL Server and Sync Framework stand-ins.
' Usage: WebSync.exe <net.tcp address> <batch file folder>
Imports System.ServiceModel
Imports System.Threading

Module Program

    Friend BatchFolder As String

    Sub Main(args As String())
        BatchFolder = args(1)
        Directory.CreateDirectory(BatchFolder)
        Dim host As New ServiceHost(GetType(SqlSyncService))
        host.AddServiceEndpoint(GetType(MPSync.SyncService.ISqlSyncContract), New Channels.CustomBinding(New Channels.BinaryMessageEncodingBindingElement(), New Channels.TcpTransportBindingElement()), args(0))
        host.Open()
        Console.WriteLine($"Web sync service stand-in listening on {args(0)}")
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module
