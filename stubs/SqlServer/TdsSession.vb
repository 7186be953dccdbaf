''' <summary>
''' One client connection: reads TDS messages, signs the client in and answers its SQL from the
''' catalog's SQLite file (one SQLite connection per TDS connection).
''' </summary>
Public Class TdsSession

    Private Shared ReadOnly Epoch As New DateTime(1900, 1, 1)
    Private Shared ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>
    ''' Only these SQLite message fragments get a SQL Server number; any other failure goes out as
    ''' 50000, where SQL Server would send that error's own number.
    ''' </summary>
    Private Shared ReadOnly ErrorNumbers As (Pattern As String, Number As Integer)() = {
        ("no such table", 208), ("no such column", 207), ("already exists", 2714), ("UNIQUE constraint", 2627), ("syntax error", 102)}

    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly reply As New MemoryStream
    Private ReadOnly w As New BinaryWriter(reply)
    Private con As SqliteConnection
    Private sCatalog As String = "master"
    Private bPacketId As Byte
    Private bClose As Boolean

    ''' <summary>
    ''' An error to send with the SQL Server number it has.
    ''' </summary>
    Private Class SqlError
        Inherits Exception
        Public ReadOnly Number As Integer
        Public Sub New(ByVal iNumber As Integer, ByVal sMessage As String)
            MyBase.New(sMessage)
            Number = iNumber
        End Sub
    End Class

    Public Sub New(ByVal tcpClient As TcpClient)
        client = tcpClient
        stream = tcpClient.GetStream()
    End Sub

    ''' <summary>
    ''' Serves the connection until the client closes it or its login fails.
    ''' </summary>
    Public Sub Run()
        Try
            Dim iType As Integer, bReset As Boolean
            Do Until bClose
                Dim data As Byte() = ReadMessage(iType, bReset)
                If data Is Nothing Then Exit Do
                Select Case iType
                    Case 18 : Prelogin()
                    Case 16 : Login7(data)
                    Case 17 : FinishLogin()
                    Case 1 : Batch(data, bReset)
                    Case 3 : Rpc(data, bReset)
                End Select
                Send()
            Loop
        Catch ex As IOException
        Finally
            If con IsNot Nothing Then con.Dispose()
            client.Close()
        End Try
    End Sub

    Private Function ReadMessage(ByRef iType As Integer, ByRef bReset As Boolean) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Dim bFirst As Boolean = True
        Do
            If Not ReadFull(header) Then Return Nothing
            If bFirst Then iType = header(0) : bReset = (header(1) And 8) <> 0 : bFirst = False
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFull(body) Then Return Nothing
            message.Write(body, 0, body.Length)
        Loop Until (header(1) And 1) <> 0
        Return message.ToArray()
    End Function

    Private Function ReadFull(ByVal buffer As Byte()) As Boolean
        Dim iRead As Integer = 0
        Do While iRead < buffer.Length
            Dim n As Integer = stream.Read(buffer, iRead, buffer.Length - iRead)
            If n = 0 Then Return False
            iRead += n
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Sends what was written to the reply, in packets of at most 4096 bytes.
    ''' </summary>
    Private Sub Send()
        w.Flush()
        Dim data As Byte() = reply.ToArray()
        reply.SetLength(0)
        Dim iPos As Integer = 0
        Do While iPos < data.Length
            ' Packets are always cut at 4096 bytes and the size the client asks for at login is
            ' ignored, whereas SQL Server uses the packet size agreed in LOGIN7.
            Dim n As Integer = Math.Min(4088, data.Length - iPos)
            Dim packet(n + 7) As Byte
            packet(0) = 4
            packet(1) = If(iPos + n = data.Length, 1, 0)
            packet(2) = (n + 8) >> 8
            packet(3) = (n + 8) And 255
            packet(6) = bPacketId
            bPacketId = (bPacketId + 1) And 255
            Buffer.BlockCopy(data, iPos, packet, 8, n)
            stream.Write(packet, 0, packet.Length)
            iPos += n
        Loop
    End Sub

    Private Shared Function Bytes(ByVal ParamArray values As Byte()) As Byte()
        Return values
    End Function

    Private Shared Function BVarChar(ByVal sText As String) As Byte()
        Return Bytes(sText.Length).Concat(Encoding.Unicode.GetBytes(sText)).ToArray()
    End Function

    ''' <summary>
    ''' Writes a token with a USHORT length before its body.
    ''' </summary>
    Private Sub Token(ByVal bToken As Byte, ByVal ParamArray parts As Byte()())
        Dim body As Byte() = parts.SelectMany(Function(p) p).ToArray()
        w.Write(bToken)
        w.Write(CUShort(body.Length))
        w.Write(body)
    End Sub

    Private Sub Done(ByVal bToken As Byte, ByVal iStatus As Integer, ByVal iCommand As Integer, ByVal lCount As Long)
        w.Write(bToken)
        w.Write(CUShort(iStatus))
        w.Write(CUShort(iCommand))
        w.Write(lCount)
    End Sub

    Private Sub WriteError(ByVal iNumber As Integer, ByVal bClass As Byte, ByVal sMessage As String)
        Token(&HAA, BitConverter.GetBytes(iNumber), Bytes(1, bClass), BitConverter.GetBytes(CUShort(sMessage.Length)),
              Encoding.Unicode.GetBytes(sMessage), BVarChar("SQLSTUB"), BVarChar(""), BitConverter.GetBytes(1))
    End Sub

    Private Sub Prelogin()
        Dim options = {(0, Bytes(15, 0, 7, 208, 0, 0)), (1, Bytes(2)), (2, Bytes(0)), (3, Bytes()), (4, Bytes(0))}
        Dim iOffset As Integer = options.Length * 5 + 1
        For Each o In options
            w.Write(Bytes(o.Item1, iOffset >> 8, iOffset And 255, 0, o.Item2.Length))
            iOffset += o.Item2.Length
        Next
        w.Write(CByte(&HFF))
        For Each o In options
            w.Write(o.Item2)
        Next
    End Sub

    ''' <summary>
    ''' Takes the catalog from LOGIN7 and answers its SPNEGO/NTLM negotiate with a challenge.
    ''' </summary>
    Private Sub Login7(ByVal data As Byte())
        Dim sDatabase As String = Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, 68), BitConverter.ToUInt16(data, 70) * 2)
        If sDatabase <> "" Then sCatalog = sDatabase
        ' With no SSPI data (a SQL login) the sign-in is accepted at once; the user name and
        ' password are never read, whereas SQL Server checks them.
        If BitConverter.ToUInt16(data, 80) = 0 Then
            FinishLogin()
            Return
        End If
        Dim oid As Byte() = Bytes(&H2B, 6, 1, 4, 1, &H82, &H37, 2, 2, &HA)
        Dim spnego As Byte() = Der(&HA1, Der(&H30, Der(&HA0, Der(&HA, Bytes(1))).Concat(Der(&HA1, Der(6, oid))).Concat(Der(&HA2, Der(4, NtlmChallenge()))).ToArray()))
        Token(&HED, spnego)
    End Sub

    Private Shared Function Der(ByVal bTag As Byte, ByVal content As Byte()) As Byte()
        Dim length As Byte() = If(content.Length < 128, Bytes(content.Length),
            If(content.Length < 256, Bytes(&H81, content.Length), Bytes(&H82, content.Length >> 8, content.Length And 255)))
        Return Bytes(bTag).Concat(length).Concat(content).ToArray()
    End Function

    Private Shared Function NtlmChallenge() As Byte()
        Dim target As Byte() = Encoding.Unicode.GetBytes("WORKGROUP")
        Dim info As New MemoryStream, iw As New BinaryWriter(info)
        For Each pair In {(2, "WORKGROUP"), (1, "SQLSTUB"), (4, ""), (3, "sqlstub")}
            Dim value As Byte() = Encoding.Unicode.GetBytes(pair.Item2)
            iw.Write(CUShort(pair.Item1)) : iw.Write(CUShort(value.Length)) : iw.Write(value)
        Next
        iw.Write(CUShort(7)) : iw.Write(CUShort(8)) : iw.Write(DateTime.UtcNow.ToFileTimeUtc())
        iw.Write(0)
        Dim challenge(7) As Byte
        Random.Shared.NextBytes(challenge)
        Dim message As New MemoryStream, mw As New BinaryWriter(message)
        mw.Write(Encoding.ASCII.GetBytes("NTLMSSP" & vbNullChar)) : mw.Write(2)
        mw.Write(CUShort(target.Length)) : mw.Write(CUShort(target.Length)) : mw.Write(56)
        mw.Write(&HE2898235UI) : mw.Write(challenge) : mw.Write(0L)
        mw.Write(CUShort(info.Length)) : mw.Write(CUShort(info.Length)) : mw.Write(56 + target.Length)
        mw.Write(Bytes(&HA, 0, &H7C, &H4F, 0, 0, 0, &HF))
        mw.Write(target) : mw.Write(info.ToArray())
        Return message.ToArray()
    End Function

    ''' <summary>
    ''' Accepts the sign-in (any NTLM answer) when the catalog exists; otherwise fails as SQL Server
    ''' does (error 4060) and ends the connection.
    ''' </summary>
    Private Sub FinishLogin()
        Dim sFile As String = CatalogFile(sCatalog)
        ' A missing master file is made empty here, so master holds none of the system objects SQL
        ' Server keeps there.
        Dim bMaster As Boolean = sCatalog.Equals("master", StringComparison.OrdinalIgnoreCase)
        If Not bMaster AndAlso Not File.Exists(sFile) Then
            WriteError(4060, 11, "Cannot open database """ & sCatalog & """ requested by the login. The login failed.")
            Done(&HFD, 2, 0, 0)
            bClose = True
            Return
        End If
        con = OpenCatalog(sFile, bMaster)
        sCatalog = Path.GetFileNameWithoutExtension(sFile)
        Token(&HAD, Bytes(1, &H74, 0, 0, 4), BVarChar("Microsoft SQL Server"), Bytes(15, 0, 7, 208))
        Token(&HE3, Bytes(1), BVarChar(sCatalog), BVarChar("master"))
        Token(&HE3, Bytes(7, 5, 9, 4, &HD0, 0, &H34, 0))
        Token(&HE3, Bytes(2), BVarChar("us_english"), BVarChar(""))
        Token(&HE3, Bytes(4), BVarChar("4096"), BVarChar("4096"))
        Done(&HFD, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Offset of the data after ALL_HEADERS.
    ''' </summary>
    Private Shared Function SkipHeaders(ByVal data As Byte()) As Integer
        If data.Length < 4 Then Return 0
        Dim iLength As UInteger = BitConverter.ToUInt32(data, 0)
        Return If(iLength >= 4 AndAlso iLength <= data.Length, CInt(iLength), 0)
    End Function

    Private Sub Batch(ByVal data As Byte(), ByVal bReset As Boolean)
        Dim iPos As Integer = SkipHeaders(data)
        Dim bOk As Boolean = Execute(Encoding.Unicode.GetString(data, iPos, data.Length - iPos), New Dictionary(Of String, Object), &HFD, bReset)
        Done(&HFD, If(bOk, 0, 2), 0, 0)
    End Sub

    ''' <summary>
    ''' Runs sp_executesql: the first parameter is the SQL, the second its declarations, the rest the values.
    ''' </summary>
    Private Sub Rpc(ByVal data As Byte(), ByVal bReset As Boolean)
        Dim bOk As Boolean = False
        Try
            Dim iPos As Integer = SkipHeaders(data)
            Dim iNameLength As Integer = BitConverter.ToUInt16(data, iPos)
            Dim sProcedure As String = "sp_executesql"
            If iNameLength = &HFFFF Then
                If BitConverter.ToUInt16(data, iPos + 2) <> 10 Then sProcedure = "#" & BitConverter.ToUInt16(data, iPos + 2)
                iPos += 6
            Else
                sProcedure = Encoding.Unicode.GetString(data, iPos + 2, iNameLength * 2)
                iPos += 4 + iNameLength * 2
            End If
            If Not sProcedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                Throw New SqlError(2812, "Could not find stored procedure '" & sProcedure & "'.")
            End If
            Dim values As New List(Of Object)
            Dim params As New Dictionary(Of String, Object)
            Do While iPos < data.Length
                Dim sName As String = Encoding.Unicode.GetString(data, iPos + 1, data(iPos) * 2).ToLowerInvariant()
                iPos += 2 + data(iPos) * 2
                values.Add(ReadParameter(data, iPos))
                If values.Count > 2 Then params(sName) = values.Last()
            Loop
            bOk = Execute(CStr(values(0)), params, &HFF, bReset)
        Catch ex As Exception
            WriteError(ErrorNumber(ex), 16, ex.Message)
        End Try
        w.Write(CByte(&H79))
        w.Write(0)
        Done(&HFE, If(bOk, 0, 2), 0, 0)
    End Sub

    ''' <summary>
    ''' Reads one RPC parameter value (TYPE_INFO, then the value) as SQLite takes it: dates as
    ''' text yyyy-MM-dd HH:mm:ss.fff, decimal and money as Double.
    ''' </summary>
    Private Shared Function ReadParameter(ByVal data As Byte(), ByRef iPos As Integer) As Object
        Dim bType As Byte = data(iPos)
        Select Case bType
            Case &H26, &H68, &H6D, &H6F, &H6E ' INTN, BITN, FLTN, DATETIMN, MONEYN
                Dim n As Integer = data(iPos + 2)
                Dim p As Integer = iPos + 3
                iPos = p + n
                If n = 0 Then Return DBNull.Value
                Select Case bType
                    Case &H26
                        Select Case n
                            Case 1 : Return CInt(data(p))
                            Case 2 : Return CInt(BitConverter.ToInt16(data, p))
                            Case 4 : Return BitConverter.ToInt32(data, p)
                            Case Else : Return BitConverter.ToInt64(data, p)
                        End Select
                    Case &H68 : Return data(p) <> 0
                    Case &H6D : Return If(n = 8, BitConverter.ToDouble(data, p), CDbl(BitConverter.ToSingle(data, p)))
                    Case &H6F
                        Dim d As DateTime = If(n = 8, Epoch.AddDays(BitConverter.ToInt32(data, p)).AddMilliseconds(BitConverter.ToUInt32(data, p + 4) / 0.3),
                                               Epoch.AddDays(BitConverter.ToUInt16(data, p)).AddMinutes(BitConverter.ToUInt16(data, p + 2)))
                        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Invariant)
                    Case Else
                        Return If(n = 8, (CLng(BitConverter.ToInt32(data, p)) << 32) Or BitConverter.ToUInt32(data, p + 4), BitConverter.ToInt32(data, p)) / 10000.0
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                Dim iScale As Byte = data(iPos + 3)
                Dim n As Integer = data(iPos + 4)
                Dim p As Integer = iPos + 5
                iPos = p + n
                If n = 0 Then Return DBNull.Value
                Dim value As Decimal = CType(New BigInteger(data.Skip(p + 1).Take(n - 1).Concat(Bytes(0)).ToArray()), Decimal) * New Decimal(1, 0, 0, False, iScale)
                Return CDbl(If(data(p) = 1, value, -value))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                Dim bBinary As Boolean = (bType = &HA5 OrElse bType = &HAD)
                Dim iMax As Integer = BitConverter.ToUInt16(data, iPos + 1)
                iPos += If(bBinary, 3, 8)
                Dim value As Byte()
                If iMax = &HFFFF Then
                    value = ReadPlp(data, iPos)
                Else
                    Dim n As Integer = BitConverter.ToUInt16(data, iPos)
                    iPos += 2
                    value = If(n = &HFFFF, Nothing, data.Skip(iPos).Take(n).ToArray())
                    If value IsNot Nothing Then iPos += n
                End If
                If value Is Nothing Then Return DBNull.Value
                If bBinary Then Return value
                ' The collation bytes skipped above are not used: VARCHAR and CHAR are always read
                ' as Latin-1, whereas SQL Server decodes them by the collation's code page.
                Return If(bType = &HE7 OrElse bType = &HEF, Encoding.Unicode, Encoding.Latin1).GetString(value)
            Case Else
                ' Types outside this list, such as uniqueidentifier, date or datetime2, fail here,
                ' while SQL Server accepts them as parameters.
                Throw New SqlError(50000, "Parameter type 0x" & bType.ToString("X2") & " is not handled by the stand-in.")
        End Select
    End Function

    Private Shared Function ReadPlp(ByVal data As Byte(), ByRef iPos As Integer) As Byte()
        Dim lTotal As ULong = BitConverter.ToUInt64(data, iPos)
        iPos += 8
        If lTotal = ULong.MaxValue Then Return Nothing
        Dim value As New MemoryStream
        Do
            Dim n As Integer = BitConverter.ToInt32(data, iPos)
            iPos += 4
            If n = 0 Then Exit Do
            value.Write(data, iPos, n)
            iPos += n
        Loop
        Return value.ToArray()
    End Function

    Private Shared Function ErrorNumber(ByVal ex As Exception) As Integer
        If TypeOf ex Is SqlError Then Return DirectCast(ex, SqlError).Number
        Dim known = ErrorNumbers.FirstOrDefault(Function(e) ex.Message.Contains(e.Pattern))
        Return If(known.Pattern Is Nothing, 50000, known.Number)
    End Function

    ''' <summary>
    ''' Runs each statement of the batch; the first error stops the batch and is sent as an ERROR
    ''' token in place of that statement's partial results. bReset (a pooled connection's reuse)
    ''' opens the catalog file anew, as it may have been dropped and made again.
    ''' </summary>
    Private Function Execute(ByVal sSql As String, ByVal params As Dictionary(Of String, Object), ByVal bDone As Byte, ByVal bReset As Boolean) As Boolean
        w.Flush()
        Dim lStart As Long = reply.Length
        Try
            If bReset Then
                con?.Dispose()
                con = Nothing
                con = OpenCatalog(CatalogFile(sCatalog), sCatalog.Equals("master", StringComparison.OrdinalIgnoreCase))
            End If
            ' After an error no later statement of the batch runs; for many errors, such as a
            ' constraint violation, SQL Server ends only the failing statement and goes on with
            ' the rest.
            For Each sStatement As String In Translator.Translate(sSql)
                w.Flush()
                lStart = reply.Length
                Statement(sStatement, params, bDone)
            Next
            Return True
        Catch ex As Exception
            w.Flush()
            reply.SetLength(lStart)
            WriteError(ErrorNumber(ex), 16, ex.Message)
            Return False
        End Try
    End Function

    Private Sub Statement(ByVal sStatement As String, ByVal params As Dictionary(Of String, Object), ByVal bDone As Byte)
        Dim database As Match = Regex.Match(sStatement, "^(CREATE|DROP)\s+DATABASE\s+\[?([^\]\s]+)\]?$", RegexOptions.IgnoreCase)
        If database.Success Then
            Dim sFile As String = CatalogFile(database.Groups(2).Value)
            If database.Groups(1).Value.ToUpperInvariant() = "CREATE" Then
                If File.Exists(sFile) Then Throw New SqlError(1801, "Database '" & database.Groups(2).Value & "' already exists. Choose a different database name.")
                OpenCatalog(sFile, True).Dispose()
            Else
                If Not File.Exists(sFile) Then Throw New SqlError(3701, "Cannot drop the database '" & database.Groups(2).Value & "', because it does not exist or you do not have permission.")
                File.Delete(sFile)
            End If
            Done(bDone, 1, 0, 0)
            Return
        End If
        Using cmd As New SqliteCommand(sStatement, con)
            For Each param In params
                cmd.Parameters.AddWithValue(param.Key, param.Value)
            Next
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                If reader.FieldCount > 0 Then
                    Done(bDone, &H11, &HC1, ResultSet(reader))
                Else
                    ' A rows-affected count is sent only for statements whose first word is
                    ' INSERT, DELETE or UPDATE; any other statement that changes rows reports no
                    ' count, unlike SQL Server.
                    Dim iCommand As Integer = Array.IndexOf({"INSERT", "DELETE", "UPDATE"}, Regex.Match(sStatement, "^\w+").Value.ToUpperInvariant())
                    If iCommand >= 0 Then Done(bDone, &H11, &HC3 + iCommand, reader.RecordsAffected) Else Done(bDone, 1, 0, 0)
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Sends COLMETADATA and the rows; returns the row count. A table column goes by its declared
    ''' type, a computed one by its values.
    ''' </summary>
    Private Function ResultSet(ByVal reader As SqliteDataReader) As Long
        Dim n As Integer = reader.FieldCount
        Dim schema As DataTable = reader.GetSchemaTable()
        Dim sDeclared(n - 1) As String
        For i As Integer = 0 To n - 1
            sDeclared(i) = If(schema.Rows(i)("IsExpression").Equals(True), "", schema.Rows(i)("DataTypeName").ToString())
        Next
        Dim rows As New List(Of Object())
        Do While reader.Read()
            Dim values(n - 1) As Object
            reader.GetValues(values)
            rows.Add(values)
        Loop
        Dim sKinds(n - 1) As String
        Dim scales(n - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(n))
        For i As Integer = 0 To n - 1
            Dim iColumn As Integer = i
            Dim present As List(Of Object) = rows.Select(Function(r) r(iColumn)).Where(Function(v) Not IsDBNull(v)).ToList()
            sKinds(i) = ColumnKind(sDeclared(i), present)
            If sKinds(i) = "decimal" Then
                scales(i) = If(sDeclared(i).ToLowerInvariant().EndsWith("money"), 4,
                    present.Select(Function(v) CByte((Decimal.GetBits(Convert.ToDecimal(v, Invariant))(3) >> 16) And 255)).DefaultIfEmpty(CByte(0)).Max())
            End If
            w.Write(0)
            w.Write(CUShort(1))
            Select Case sKinds(i)
                Case "int" : w.Write(Bytes(&H26, 4))
                Case "bigint" : w.Write(Bytes(&H26, 8))
                Case "bit" : w.Write(Bytes(&H68, 1))
                Case "datetime" : w.Write(Bytes(&H6F, 8))
                ' Decimal columns are always described with precision 38 and a scale taken from
                ' the values (4 for money), not with the declared precision and scale SQL Server
                ' sends.
                Case "decimal" : w.Write(Bytes(&H6A, 17, 38, scales(i)))
                Case "float" : w.Write(Bytes(&H6D, 8))
                Case "varbinary" : w.Write(Bytes(&HA5, &H40, &H1F))
                ' Every other column is described as nvarchar with a fixed length and collation,
                ' whatever its declared type; SQL Server reports each column's own type and sends
                ' max values in chunks.
                Case Else : w.Write(Bytes(&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34))
            End Select
            Dim sName As String = reader.GetName(i)
            w.Write(BVarChar(If(sName.Length > 128, sName.Substring(0, 128), sName)))
        Next
        For Each row As Object() In rows
            w.Write(CByte(&HD1))
            For i As Integer = 0 To n - 1
                WriteValue(sKinds(i), scales(i), row(i))
            Next
        Next
        Return rows.Count
    End Function

    Private Shared Function ColumnKind(ByVal sDeclared As String, ByVal present As List(Of Object)) As String
        If sDeclared = "" Then
            If present.Count = 0 Then Return "nvarchar"
            ' A computed integer, such as COUNT(*) or a literal number, comes back as bigint here,
            ' where SQL Server types it int.
            If present.All(Function(v) TypeOf v Is Long) Then Return "bigint"
            If present.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then Return "float"
            If present.All(Function(v) TypeOf v Is Byte()) Then Return "varbinary"
            Return "nvarchar"
        End If
        Select Case sDeclared.ToLowerInvariant()
            Case "int", "integer", "smallint", "tinyint" : Return "int"
            Case "bigint" : Return "bigint"
            Case "bit" : Return "bit"
            ' date, smalldatetime and datetime2 all go out as datetime, so their own type and
            ' datetime2's finer fractions are lost, unlike with SQL Server.
            Case "datetime", "date", "smalldatetime", "datetime2" : Return "datetime"
            Case "decimal", "numeric", "money", "smallmoney" : Return "decimal"
            Case "float", "real" : Return "float"
            Case Else : Return "nvarchar"
        End Select
    End Function

    Private Sub WriteValue(ByVal sKind As String, ByVal bScale As Byte, ByVal value As Object)
        If IsDBNull(value) Then
            If sKind = "nvarchar" OrElse sKind = "varbinary" Then w.Write(&HFFFFUS) Else w.Write(CByte(0))
            Return
        End If
        Select Case sKind
            Case "int" : w.Write(CByte(4)) : w.Write(Convert.ToInt32(value, Invariant))
            Case "bigint" : w.Write(CByte(8)) : w.Write(Convert.ToInt64(value, Invariant))
            Case "bit" : w.Write(Bytes(1, If(Convert.ToBoolean(value, Invariant), 1, 0)))
            Case "float" : w.Write(CByte(8)) : w.Write(Convert.ToDouble(value, Invariant))
            Case "datetime"
                Dim d As DateTime = Convert.ToDateTime(value, Invariant)
                w.Write(CByte(8))
                w.Write((d.Date - Epoch).Days)
                w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            Case "decimal"
                Dim d As Decimal = Decimal.Round(Convert.ToDecimal(value, Invariant), bScale)
                Dim magnitude As Byte() = BigInteger.Abs(New BigInteger(d * CDec(Math.Pow(10, bScale)))).ToByteArray()
                w.Write(Bytes(17, If(d < 0, 0, 1)))
                w.Write(magnitude.Take(16).ToArray())
                w.Write(New Byte(15 - Math.Min(16, magnitude.Length)) {})
            Case "varbinary"
                Dim data As Byte() = DirectCast(value, Byte())
                w.Write(CUShort(data.Length)) : w.Write(data)
            Case Else
                Dim data As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, Invariant))
                w.Write(CUShort(data.Length)) : w.Write(data)
        End Select
    End Sub

End Class
