' Stand-in for two servers that cannot run here:
' - the newsroom's SQL Server: it speaks as much TDS as SqlClient uses (PRELOGIN without
'   encryption, LOGIN7, SQL batches) and runs each batch on a SQLite file per database name in
'   the data folder (News.db for Initial Catalog=News), made from schema.sql when missing;
' - the web endpoint that takes the published stories: it keeps each accepted story as a JSON
'   file in the data folder's "published" folder.
' Usage: NewsServer <data folder> <SQL port> <HTTP port> <HTTP password>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Data.Sqlite

Module Program

    Private Const PACKET_SIZE As Integer = 4096

    Private _DataFolder As String
    Private _Password As String

    Sub Main(ByVal args As String())
        _DataFolder = Path.GetFullPath(args(0))
        _Password = args(3)
        Directory.CreateDirectory(Path.Combine(_DataFolder, "published"))

        Dim web As New HttpListener
        web.Prefixes.Add("http://127.0.0.1:" & args(2) & "/")
        web.Start()
        Dim webThread As New Threading.Thread(Sub() ServeHttp(web)) With {.IsBackground = True}
        webThread.Start()

        Dim sql As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        sql.Start()
        Console.WriteLine("NewsServer ready: SQL on port " & args(1) & ", HTTP on port " & args(2))
        Do
            Dim client As TcpClient = sql.AcceptTcpClient()
            Dim session As New Threading.Thread(Sub() ServeTds(client)) With {.IsBackground = True}
            session.Start()
        Loop
    End Sub

#Region "Web endpoint"
    ''' <summary>
    ''' 400 when the body is not a JSON object, 403 when its pass is not the password, else the
    ''' story is kept and the answer is 200.
    ''' </summary>
    Private Sub ServeHttp(ByVal web As HttpListener)
        Do
            Dim context As HttpListenerContext = web.GetContext()
            Dim body As String
            Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            Dim status As Integer = 200
            Try
                Using story As Text.Json.JsonDocument = Text.Json.JsonDocument.Parse(body)
                    Dim pass As Text.Json.JsonElement
                    If Not story.RootElement.TryGetProperty("pass", pass) OrElse pass.ValueKind <> Text.Json.JsonValueKind.String OrElse pass.GetString() <> _Password Then status = 403
                End Using
            Catch ex As Exception When TypeOf ex Is Text.Json.JsonException OrElse TypeOf ex Is InvalidOperationException
                status = 400
            End Try
            If status = 200 Then
                File.WriteAllText(Path.Combine(_DataFolder, "published", Now.ToString("yyyyMMdd-HHmmss-fffffff") & ".json"), body)
            End If
            context.Response.StatusCode = status
            context.Response.Close()
        Loop
    End Sub
#End Region

#Region "TDS"
    Private Sub ServeTds(ByVal client As TcpClient)
        Dim database As SqliteConnection = Nothing
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Do
                    Dim type As Byte
                    Dim message As Byte() = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    ' Only PRELOGIN, LOGIN7, SQL batch and attention get an answer. Any other
                    ' request is dropped without a reply, such as the RPC call that SqlClient
                    ' sends for a parameterized command, whereas SQL Server executes it.
                    Select Case type
                        Case &H12 ' PRELOGIN
                            SendMessage(stream, PreloginResponse())
                        Case &H10 ' LOGIN7
                            ' No user name or password is read or checked, so every login succeeds
                            ' and only the database name is taken, unlike SQL Server, which
                            ' rejects a bad login.
                            Dim name As String = LoginDatabase(message)
                            database = OpenDatabase(name)
                            SendMessage(stream, LoginResponse(name))
                        Case &H1 ' SQL batch: ALL_HEADERS, then the text
                            Dim headers As Integer = BitConverter.ToInt32(message, 0)
                            SendMessage(stream, RunBatch(database, Encoding.Unicode.GetString(message, headers, message.Length - headers)))
                        Case &H6 ' attention
                            SendMessage(stream, Done(&H20, 0, 0))
                    End Select
                Loop
            End Using
        Catch ex As IOException
        Finally
            If database IsNot Nothing Then database.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' One whole message from its packets; Nothing when the client has gone.
    ''' </summary>
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadExactly(stream, header) Then Return Nothing
            type = header(0)
            Dim payload((header(2) * 256 + header(3)) - 9) As Byte
            If Not ReadExactly(stream, payload) Then Return Nothing
            message.Write(payload, 0, payload.Length)
        Loop Until (header(1) And 1) = 1
        Return message.ToArray()
    End Function

    Private Function ReadExactly(ByVal stream As Stream, ByVal buffer As Byte()) As Boolean
        Dim done As Integer = 0
        While done < buffer.Length
            Dim count As Integer = stream.Read(buffer, done, buffer.Length - done)
            If count = 0 Then Return False
            done += count
        End While
        Return True
    End Function

    ''' <summary>
    ''' Sends a tabular result, split into packets of the size that the client starts with.
    ''' </summary>
    Private Sub SendMessage(ByVal stream As Stream, ByVal message As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            ' Every reply uses a fixed 4096-byte packet. The packet size a client asks for at
            ' login is ignored and no packet-size change is sent back, unlike SQL Server.
            Dim count As Integer = Math.Min(PACKET_SIZE - 8, message.Length - offset)
            Dim last As Boolean = (offset + count = message.Length)
            Dim length As Integer = count + 8
            stream.Write(New Byte() {&H4, If(last, 1, 0), CByte(length >> 8), CByte(length And &HFF), 0, 0, packetId, 0}, 0, 8)
            stream.Write(message, offset, count)
            offset += count
            packetId = CByte((packetId + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Function PreloginResponse() As Byte()
        ' Options VERSION, ENCRYPTION (not supported), INSTOPT, THREADID and MARS, then their data.
        Dim data As Byte() = {12, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0}
        Dim lengths As Integer() = {6, 1, 1, 4, 1}
        Dim result As New MemoryStream
        Dim offset As Integer = lengths.Length * 5 + 1
        For i As Integer = 0 To lengths.Length - 1
            result.Write(New Byte() {CByte(i), CByte(offset >> 8), CByte(offset And &HFF), 0, CByte(lengths(i))}, 0, 5)
            offset += lengths(i)
        Next
        result.WriteByte(&HFF)
        result.Write(data, 0, data.Length)
        Return result.ToArray()
    End Function

    Private Function LoginDatabase(ByVal login As Byte()) As String
        Dim offset As Integer = BitConverter.ToUInt16(login, 68)
        Dim chars As Integer = BitConverter.ToUInt16(login, 70)
        Return Encoding.Unicode.GetString(login, offset, chars * 2)
    End Function

    Private Function OpenDatabase(ByVal name As String) As SqliteConnection
        Dim file As String = Path.Combine(_DataFolder, name & ".db")
        Dim isNew As Boolean = Not IO.File.Exists(file)
        Dim connection As New SqliteConnection("Data Source=" & file)
        connection.Open()
        If isNew Then
            Using create As SqliteCommand = connection.CreateCommand()
                create.CommandText = IO.File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql"))
                create.ExecuteNonQuery()
            End Using
        End If
        Return connection
    End Function

    Private Function LoginResponse(ByVal database As String) As Byte()
        Dim tokens As New MemoryStream
        Dim change As New MemoryStream ' ENVCHANGE: database
        change.WriteByte(1)
        WriteBVarChar(change, database)
        WriteBVarChar(change, "")
        WriteToken(tokens, &HE3, change)
        change = New MemoryStream ' ENVCHANGE: collation
        change.Write(New Byte() {7, 5, 9, 4, &HD0, 0, &H34, 0}, 0, 8)
        WriteToken(tokens, &HE3, change)
        Dim ack As New MemoryStream ' LOGINACK: TDS 7.4
        ack.Write(New Byte() {1, &H74, 0, 0, 4}, 0, 5)
        WriteBVarChar(ack, "NewsServer")
        ack.Write(New Byte() {12, 0, 7, &HD0}, 0, 4)
        WriteToken(tokens, &HAD, ack)
        Dim finish As Byte() = Done(0, 0, 0)
        tokens.Write(finish, 0, finish.Length)
        Return tokens.ToArray()
    End Function

    ''' <summary>
    ''' Runs one batch on SQLite: every column goes back as NVARCHAR(MAX) text, NULL as NULL. A
    ''' failing statement gives an ERROR token.
    ''' </summary>
    Private Function RunBatch(ByVal database As SqliteConnection, ByVal sql As String) As Byte()
        Dim result As New MemoryStream
        ' SQLite has no TOP: SELECT TOP n ... becomes SELECT ... LIMIT n.
        Dim top As RegularExpressions.Match = RegularExpressions.Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*?)\s*;?\s*$", RegularExpressions.RegexOptions.IgnoreCase Or RegularExpressions.RegexOptions.Singleline)
        ' Only a batch that is a single SELECT TOP n statement is rewritten. Any other T-SQL
        ' reaches SQLite as it stands and runs under SQLite's grammar, not SQL Server's, including
        ' TOP (n) with brackets or TOP inside a subquery.
        If top.Success Then sql = "SELECT " & top.Groups(2).Value & " LIMIT " & top.Groups(1).Value
        Try
            Using command As SqliteCommand = database.CreateCommand()
                command.CommandText = sql
                ' Only the first result set is sent, since NextResult is never called, whereas SQL
                ' Server returns one result for each statement in a batch.
                Using reader As SqliteDataReader = command.ExecuteReader()
                    If reader.FieldCount = 0 Then
                        Dim finish As Byte() = Done(&H10, 0, Math.Max(0, reader.RecordsAffected))
                        result.Write(finish, 0, finish.Length)
                        Return result.ToArray()
                    End If
                    Dim writer As New BinaryWriter(result, Encoding.Unicode)
                    writer.Write(CByte(&H81)) ' COLMETADATA
                    writer.Write(CUShort(reader.FieldCount))
                    For i As Integer = 0 To reader.FieldCount - 1
                        writer.Write(0UI)
                        writer.Write(CUShort(1)) ' nullable
                        writer.Write(New Byte() {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34})
                        WriteBVarChar(result, reader.GetName(i))
                    Next
                    Dim rows As Long = 0
                    While reader.Read()
                        writer.Write(CByte(&HD1)) ' ROW, each value as PLP
                        For i As Integer = 0 To reader.FieldCount - 1
                            If reader.IsDBNull(i) Then
                                writer.Write(ULong.MaxValue)
                            Else
                                Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(reader.GetValue(i), Globalization.CultureInfo.InvariantCulture))
                                writer.Write(CULng(text.Length))
                                If text.Length > 0 Then
                                    writer.Write(CUInt(text.Length))
                                    writer.Write(text)
                                End If
                                writer.Write(0UI)
                            End If
                        Next
                        rows += 1
                    End While
                    writer.Write(Done(&H10, &HC1, rows))
                End Using
            End Using
        Catch ex As SqliteException
            result = New MemoryStream
            Dim [error] As New MemoryStream
            Dim writer As New BinaryWriter([error], Encoding.Unicode)
            writer.Write(50000)
            writer.Write(New Byte() {1, 16})
            writer.Write(CUShort(ex.Message.Length))
            writer.Write(Encoding.Unicode.GetBytes(ex.Message))
            WriteBVarChar([error], "NewsServer")
            WriteBVarChar([error], "")
            writer.Write(1)
            WriteToken(result, &HAA, [error])
            Dim finish As Byte() = Done(2, 0, 0)
            result.Write(finish, 0, finish.Length)
        End Try
        Return result.ToArray()
    End Function

    Private Function Done(ByVal status As Integer, ByVal command As Integer, ByVal rows As Long) As Byte()
        Dim result As New MemoryStream
        result.WriteByte(&HFD)
        result.Write(BitConverter.GetBytes(CUShort(status)), 0, 2)
        result.Write(BitConverter.GetBytes(CUShort(command)), 0, 2)
        result.Write(BitConverter.GetBytes(rows), 0, 8)
        Return result.ToArray()
    End Function

    Private Sub WriteToken(ByVal target As Stream, ByVal token As Byte, ByVal data As MemoryStream)
        target.WriteByte(token)
        target.Write(BitConverter.GetBytes(CUShort(data.Length)), 0, 2)
        data.WriteTo(target)
    End Sub

    Private Sub WriteBVarChar(ByVal target As Stream, ByVal text As String)
        target.WriteByte(CByte(text.Length))
        Dim bytes As Byte() = Encoding.Unicode.GetBytes(text)
        target.Write(bytes, 0, bytes.Length)
    End Sub
#End Region

End Module
