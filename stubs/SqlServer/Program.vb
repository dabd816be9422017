' Stand-in for SQL Server, which can't be had here: a console TDS server on 127.0.0.1 that hands the
' SQL it gets to SQLite. Each catalog is one SQLite file in the data folder, made on first use from
' the schema file and, where one lies beside it, the catalog's own <catalog>.sql; any login is let
' in; no TLS.
' Usage: SqlServer.exe <port> <data folder> <schema file>
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Mono.Data.Sqlite

Module Program

    Friend DataFolder As String
    Friend SchemaFile As String
    Private ReadOnly CatalogLock As New Object()

    Sub Main(args As String())
        DataFolder = args(1)
        SchemaFile = args(2)
        Directory.CreateDirectory(DataFolder)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine($"SQL Server stand-in listening on 127.0.0.1:{args(0)}")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New TdsSession(client)
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ''' <summary>Opens a catalog's SQLite file, making it from the schema file the first time.</summary>
    Function OpenCatalog(catalog As String) As SqliteConnection
        Dim file = Path.Combine(DataFolder, catalog & ".db")
        SyncLock CatalogLock
            Dim isNew = Not IO.File.Exists(file)
            Dim connection As New SqliteConnection($"Data Source={file};Version=3;Default Timeout=30")
            connection.Open()
            If isNew Then
                Dim seed = Path.Combine(Path.GetDirectoryName(SchemaFile), catalog & ".sql")
                For Each statement In Statements(IO.File.ReadAllText(SchemaFile) & ";" & If(IO.File.Exists(seed), IO.File.ReadAllText(seed), ""))
                    Using cmd As New SqliteCommand(Translate(statement), connection)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End If
            Return connection
        End SyncLock
    End Function

    ''' <summary>A batch's statements, split at semicolons outside string literals.</summary>
    Function Statements(sql As String) As List(Of String)
        Dim parts As New List(Of String)
        Dim start = 0
        Dim quoted = False
        For i = 0 To sql.Length - 1
            If sql(i) = "'"c Then quoted = Not quoted
            If sql(i) = ";"c AndAlso Not quoted Then
                parts.Add(sql.Substring(start, i - start))
                start = i + 1
            End If
        Next
        parts.Add(sql.Substring(start))
        Return parts.Where(Function(p) p.Trim() <> "").ToList()
    End Function

    ''' <summary>The T-SQL that the program sends, in SQLite's dialect.</summary>
    Function Translate(sql As String) As String
        Const Options = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Dim dropIfExists = Regex.Match(sql, "^\s*IF\s+EXISTS\s*\(.*?OBJECT_ID\(N?'(?:\[?dbo\]?\.)?\[?(\w+)\]?'\).*?\)\s*DROP\s+TABLE\b", Options)
        If dropIfExists.Success Then Return $"DROP TABLE IF EXISTS [{dropIfExists.Groups(1).Value}]"
        sql = Regex.Replace(sql, "\[dbo\]\.|\bdbo\.", "", Options)
        sql = Regex.Replace(sql, "\bN'", "'")
        sql = Regex.Replace(sql, "\[(\w+)\](?=\s*\(\s*\d+|\s+(NOT\s+)?NULL\b|\s*[,)])", "$1", Options)
        Dim top = Regex.Match(sql, "^\s*SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s+(.*)$", Options)
        If top.Success Then sql = $"SELECT {top.Groups(2).Value} LIMIT {top.Groups(1).Value}"
        Return sql
    End Function

End Module
