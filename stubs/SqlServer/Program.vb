' Stand-in for SQL Server, used for development and tests only. It listens on 127.0.0.1, speaks the
' part of TDS that Mono's SqlClient uses (no encryption; the NTLM sign-in is answered but not
' checked) and runs the SQL on SQLite, one file per catalog. It translates only the T-SQL listed in
' Translator.vb, and has no transactions, attention, MARS, output parameters, or procedures other
' than sp_executesql.
'
' dotnet SqlServer.dll --port 14330 --data <folder> [--create <Catalog>=<schema.sql>]...

Module Program

    ''' <summary>
    ''' Folder that holds one SQLite file per catalog, named catalog.db.
    ''' </summary>
    Public sDataFolder As String

    Sub Main(ByVal args As String())
        Dim iPort As Integer = 14330
        Dim creates As New List(Of String)
        For i As Integer = 0 To args.Length - 1 Step 2
            Select Case If(i + 1 < args.Length, args(i), "")
                Case "--port" : iPort = CInt(args(i + 1))
                Case "--data" : sDataFolder = Path.GetFullPath(args(i + 1))
                Case "--create" : creates.Add(args(i + 1))
                Case Else
                    Console.Error.WriteLine("usage: SqlServer --port <port> --data <folder> [--create <Catalog>=<schema.sql>]...")
                    Environment.Exit(2)
            End Select
        Next
        If sDataFolder Is Nothing Then sDataFolder = Path.GetFullPath("data")
        Directory.CreateDirectory(sDataFolder)

        For Each sCreate As String In creates
            Dim parts As String() = sCreate.Split("="c, 2)
            Dim sFile As String = CatalogFile(parts(0))
            If Not File.Exists(sFile) Then CreateCatalog(sFile, File.ReadAllText(parts(1)))
        Next

        Dim listener As New TcpListener(IPAddress.Loopback, iPort)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & iPort)
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient())
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Creates the catalog file and runs the schema on it, batch by batch (split on GO lines).
    ''' </summary>
    Private Sub CreateCatalog(ByVal sFile As String, ByVal sSchema As String)
        Try
            Using con As SqliteConnection = OpenCatalog(sFile, True)
                For Each sBatch As String In Regex.Split(sSchema, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    For Each sStatement As String In Translator.Translate(sBatch)
                        Using cmd As New SqliteCommand(sStatement, con)
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                Next
            End Using
        Catch
            File.Delete(sFile)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The file of a catalog; names match without regard to case, as SQL Server's do.
    ''' </summary>
    Public Function CatalogFile(ByVal sName As String) As String
        For Each sFile As String In Directory.GetFiles(sDataFolder, "*.db")
            If String.Equals(Path.GetFileNameWithoutExtension(sFile), sName, StringComparison.OrdinalIgnoreCase) Then Return sFile
        Next
        Return Path.Combine(sDataFolder, sName & ".db")
    End Function

    ''' <summary>
    ''' Opens a catalog file; bCreate makes it when it is missing, otherwise opening a missing file fails.
    ''' </summary>
    Public Function OpenCatalog(ByVal sFile As String, ByVal bCreate As Boolean) As SqliteConnection
        Dim builder As New SqliteConnectionStringBuilder With {.DataSource = sFile, .Pooling = False,
            .Mode = If(bCreate, SqliteOpenMode.ReadWriteCreate, SqliteOpenMode.ReadWrite)}
        Dim con As New SqliteConnection(builder.ToString())
        con.Open()
        Return con
    End Function

End Module
