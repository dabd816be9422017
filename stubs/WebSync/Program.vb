' Stand-in for the practice's web sync service: hosts the project's own SyncService.ISqlSyncContract
' over net.tcp (binary, no security, as the client's app.config) and does each operation against
' the database that Initialize names, through the SQL Server and Sync Framework stand-ins.
' Usage: WebSync.exe <net.tcp address> <batch file folder>
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceModel
Imports System.Threading

Module Program

    Friend BatchFolder As String

    Sub Main(args As String())
        BatchFolder = args(1)
        Directory.CreateDirectory(BatchFolder)
        Dim address As New Uri(args(0))
        Dim inner As New UriBuilder(address) With {.Port = address.Port + 1}
        Dim host As New ServiceHost(GetType(SqlSyncService))
        host.AddServiceEndpoint(GetType(MPSync.SyncService.ISqlSyncContract), New Channels.CustomBinding(New Channels.BinaryMessageEncodingBindingElement(), New Channels.TcpTransportBindingElement()), address, inner.Uri)
        host.Open()

        Dim listener As New TcpListener(IPAddress.Loopback, address.Port)
        listener.Start()
        Console.WriteLine($"Web sync service stand-in listening on {args(0)}")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Forward(client, inner.Port)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Mono's net.tcp listener now and then takes a new connection and never answers it. Each
    ''' client connection is handed on to the service host, and its preamble sent again on a new
    ''' connection when the host has not answered it within two seconds.
    ''' </summary>
    Private Sub Forward(client As TcpClient, port As Integer)
        Dim preamble(4095) As Byte
        Dim length = client.GetStream().Read(preamble, 0, preamble.Length)
        Dim host As TcpClient
        Do
            host = New TcpClient("127.0.0.1", port)
            host.GetStream().Write(preamble, 0, length)
            If host.Client.Poll(2000000, SelectMode.SelectRead) Then Exit Do
            host.Close()
        Loop
        Dim upstream As New Thread(Sub() Pump(client, host)) With {.IsBackground = True}
        upstream.Start()
        Pump(host, client)
    End Sub

    Private Sub Pump(source As TcpClient, target As TcpClient)
        Try
            source.GetStream().CopyTo(target.GetStream())
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Finally
            source.Close()
            target.Close()
        End Try
    End Sub

End Module
