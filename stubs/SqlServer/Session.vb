' Part of the SQL Server stand-in (see Program.vb): one client connection, its TDS messages and
' the statements it runs. Replies are built as tokens in `out` and sent in packets of 4096 bytes.
Public Class Session
    Public ReadOnly Spid As Integer
    Public Database As String = "master"
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly out As New MemoryStream
    Private ReadOnly w As New BinaryWriter(out)

    Public Sub New(client As TcpClient, spid As Integer)
        Me.client = client
        Me.Spid = spid
        stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim data = ReadMessage(type)
                Select Case type
                    Case &H12 : Prelogin()
                    Case &H10 : Login(data)
                    Case &H1 : Execute(Encoding.Unicode.GetString(data, Headers(data), data.Length - Headers(data)),
                                       New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
                    Case &H3 : Rpc(data)
                End Select
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Finally
            Close()
        End Try
    End Sub

    ' Ends the session, as KILL or the client's disconnect does.
    Public Sub Close()
        SyncLock Sessions
            Sessions.Remove(Me)
        End SyncLock
        client.Close()
    End Sub

#Region "TDS"
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header = ReadBytes(8)
            type = header(0)
            Dim body = ReadBytes((CInt(header(2)) << 8 Or header(3)) - 8)
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadBytes(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim got = 0
        While got < count
            Dim n = stream.Read(buffer, got, count - got)
            If n = 0 Then Throw New IOException("closed")
            got += n
        End While
        Return buffer
    End Function

    ' Sends the tokens written so far; the last packet ends the message unless more follows.
    Private Sub Send(Optional last As Boolean = True)
        Dim body = out.ToArray()
        out.SetLength(0)
        Dim pos = 0
        Do
            Dim n = Math.Min(4096 - 8, body.Length - pos)
            Dim status = If(last AndAlso pos + n = body.Length, 1, 0)
            Dim header = New Byte() {4, CByte(status), CByte((n + 8) >> 8), CByte((n + 8) And 255),
                                     CByte(Spid >> 8), CByte(Spid And 255), 1, 0}
            stream.Write(header, 0, 8)
            stream.Write(body, pos, n)
            pos += n
        Loop While pos < body.Length
    End Sub

    ' The offset past ALL_HEADERS, which starts SQL batches and RPC calls.
    Private Shared Function Headers(data As Byte()) As Integer
        Return BitConverter.ToInt32(data, 0)
    End Function

    Private Sub Text(s As String, Optional wide As Boolean = False)
        If wide Then w.Write(CUShort(s.Length)) Else w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ' A token whose body follows a 2-byte length.
    Private Sub Token(id As Byte, body As Action)
        w.Write(id)
        Dim at = out.Position
        w.Write(0US)
        body()
        Dim [end] = out.Position
        out.Position = at
        w.Write(CUShort([end] - at - 2))
        out.Position = [end]
    End Sub

    ' INFO (&HAB) or ERROR (&HAA).
    Private Sub Message(id As Byte, number As Integer, level As Byte, s As String)
        Token(id, Sub()
                      w.Write(number)
                      w.Write(CByte(1))
                      w.Write(level)
                      Text(s, True)
                      Text(Dns.GetHostName())
                      Text("")
                      w.Write(1)
                  End Sub)
    End Sub

    Private Sub Done(status As Short, count As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(0S)
        w.Write(count)
    End Sub

    Private Sub Prelogin()
        ' VERSION at offset 11 (6 bytes), ENCRYPTION at 17 (1 byte): 2, not supported.
        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, 208, 0, 0, 2})
        Send()
    End Sub

    ''' <summary>
    ''' Every login succeeds here without any check of user name or password, while SQL Server
    ''' authenticates the login. Only the database name is read, from the offset and length at 68
    ''' and 70; an empty name keeps "master".
    ''' </summary>
    Private Sub Login(data As Byte())
        Dim length = BitConverter.ToUInt16(data, 70)
        If length > 0 Then Database = Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, 68), length * 2)
        Token(&HE3, Sub()
                        w.Write(CByte(1))
                        Text(Database)
                        Text("master")
                    End Sub)
        ' Japanese_CI_AS
        Token(&HE3, Sub() w.Write(New Byte() {7, 5, &H11, 4, &HD0, 0, 0, 0}))
        Token(&HE3, Sub()
                        w.Write(CByte(4))
                        Text("4096")
                        Text("4096")
                    End Sub)
        Token(&HAD, Sub()
                        w.Write(New Byte() {1, &H74, 0, 0, 4})
                        Text("SQL Server stand-in")
                        w.Write(New Byte() {15, 0, 7, 208})
                    End Sub)
        Done(0, 0)
        Send()
    End Sub

    ' A call of sp_executesql: the statement, its declarations, then the named NVARCHAR values.
    Private Sub Rpc(data As Byte())
        Dim pos = Headers(data)
        Dim nameLength = BitConverter.ToUInt16(data, pos)
        pos += If(nameLength = &HFFFF, 4, 2 + nameLength * 2) + 2
        Dim values As New List(Of String)
        Dim args As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        While pos < data.Length
            Dim name = Encoding.Unicode.GetString(data, pos + 1, data(pos) * 2)
            pos += 1 + data(pos) * 2 + 1
            If data(pos) <> &HE7 Then Throw New IOException("parameter type " & data(pos) & " is not NVARCHAR")
            pos += 8
            Dim length = BitConverter.ToUInt16(data, pos)
            Dim value = If(length = &HFFFF, Nothing, Encoding.Unicode.GetString(data, pos + 2, length))
            pos += 2 + If(length = &HFFFF, 0, length)
            values.Add(value)
            If values.Count > 2 Then args(If(name.StartsWith("@"), name, "@" & name)) = value
        End While
        Execute(values(0), args)
    End Sub

    ' A result set: columns as "name type, ..." with type int or nvarchar, then its rows.
    Private Sub Result(columns As String, rows As IEnumerable(Of Object()))
        Dim cols = columns.Split(","c).Select(Function(c) c.Trim().Split(" "c)).ToArray()
        w.Write(CByte(&H81))
        w.Write(CUShort(cols.Length))
        For Each c In cols
            w.Write(0)
            w.Write(1S)
            If c(1) = "int" Then
                w.Write(New Byte() {&H26, 4})
            Else
                w.Write(New Byte() {&HE7, &H40, &H1F, &H11, 4, &HD0, 0, 0})
            End If
            Text(c(0))
        Next
        Dim count = 0
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To cols.Length - 1
                If cols(i)(1) = "int" Then
                    w.Write(CByte(4))
                    w.Write(CInt(row(i)))
                Else
                    Dim bytes = Encoding.Unicode.GetBytes(CStr(row(i)))
                    w.Write(CUShort(bytes.Length))
                    w.Write(bytes)
                End If
            Next
            count += 1
        Next
        Done(&H10, count)
    End Sub
#End Region

#Region "Statements"
    ''' <summary>
    ''' Only the statement shapes matched below are understood, after whitespace is collapsed to
    ''' single spaces; anything else gets error 102. SQL Server parses the full T-SQL language.
    ''' </summary>
    Private Sub Execute(sql As String, args As Dictionary(Of String, String))
        Dim s = Regex.Replace(sql.Trim(), "\s+", " ")
        Dim arg = Function(found As Match, g As Integer) As String
                      If Not args.ContainsKey(found.Groups(g).Value) Then
                          Throw New ServerError(137, "スカラー変数 """ & found.Groups(g).Value & """ を宣言してください。")
                      End If
                      Return args(found.Groups(g).Value)
                  End Function
        Dim match = Function(pattern As String) Regex.Match(s, "^" & pattern & "$", RegexOptions.IgnoreCase)
        Dim m As Match
        Try
            SyncLock Sessions
                m = match("select \* from sysservers where srvproduct ?= ?'([^']*)'")
                If m.Success Then
                    Result("srvname nvarchar, srvproduct nvarchar",
                           From x In LoadCatalogue().Root.Elements("server")
                           Where Same(x.@product, m.Groups(1).Value) Select New Object() {x.@name, x.@product})
                    Exit Try
                End If
                m = match("select \* from sysdatabases")
                If m.Success Then
                    Result("name nvarchar", From d In LoadCatalogue().Root.Elements("database") Select New Object() {d.@name})
                    Exit Try
                End If
                m = match("SELECT name, physical_name FROM sys\.master_files WHERE database_id = DB_ID\((@\w+)\)")
                If m.Success Then
                    Dim d = FindDatabase(LoadCatalogue(), arg(m, 1))
                    Result("name nvarchar, physical_name nvarchar",
                           If(d Is Nothing, {}, From f In d.Elements("file") Select New Object() {f.@name, f.@path}))
                    Exit Try
                End If
                m = match("RESTORE HEADERONLY FROM DISK = (@\w+)")
                If m.Success Then
                    Result("DatabaseName nvarchar, Position int",
                           ReadBackup(arg(m, 1), "RESTORE HEADERONLY").Select(Function(x, i) New Object() {x.@database, i + 1}))
                    Exit Try
                End If
                m = match("SELECT spid FROM master\.\.sysprocesses, ?master\.\.sysdatabases WHERE master\.\.sysprocesses\.dbid = " &
                          "master\.\.sysdatabases\.dbid AND name = (@\w+);?")
                If m.Success Then
                    Dim name = arg(m, 1)
                    Result("spid int", From x In Sessions Where Same(x.Database, name) Select New Object() {x.Spid})
                    Exit Try
                End If
                m = match("KILL (\d+)")
                If m.Success Then
                    ' A session can KILL its own spid here, whereas SQL Server refuses to kill the
                    ' caller's own process.
                    Dim victim = Sessions.FirstOrDefault(Function(x) x.Spid = CInt(m.Groups(1).Value))
                    If victim Is Nothing Then Throw New ServerError(6106, "プロセス ID " & m.Groups(1).Value & " は実行中のプロセスではありません。")
                    victim.Close()
                    Done(0, 0)
                    Exit Try
                End If
                m = match("RESTORE DATABASE (@\w+) FROM DISK = (@\w+) WITH FILE = (\d+)((?:, MOVE @\w+ TO @\w+)*), NOUNLOAD, REPLACE, STATS = (\d+)")
                If m.Success Then
                    Restore(arg(m, 1), arg(m, 2), CInt(m.Groups(3).Value), CInt(m.Groups(5).Value),
                            Regex.Matches(m.Groups(4).Value, "MOVE (@\w+) TO (@\w+)").Cast(Of Match).
                                Select(Function(x) {arg(x, 1), arg(x, 2)}).ToList())
                    Exit Try
                End If
                Throw New ServerError(102, "このサーバーでは処理できないステートメントです: " & s)
            End SyncLock
        Catch ex As ServerError
            out.SetLength(0)
            Message(&HAA, ex.Number, 16, ex.Message)
            If ex.Statement IsNot Nothing Then Message(&HAA, 3013, 16, ex.Statement & " が異常終了しています。")
            Done(2, 0)
        End Try
        Send()
    End Sub

    ' The backup sets of a .bak file, in order: <backup><set database><file name>content</file>.
    Private Shared Function ReadBackup(bakFile As String, statement As String) As List(Of XElement)
        Try
            Return XDocument.Load(bakFile).Root.Elements("set").ToList()
        Catch ex As Exception
            Throw New ServerError(3201, "バックアップ デバイス '" & bakFile & "' を開けません。" & ex.Message, statement)
        End Try
    End Function

    ''' <summary>
    ''' Only the logical files named in MOVE are written, and each gets the UTF-8 text of its
    ''' element in the set; then the XML catalogue is rewritten. SQL Server restores every file of
    ''' the set and uses the original paths for files that are not moved.
    ''' </summary>
    Private Sub Restore(name As String, bakFile As String, fileNumber As Integer, stats As Integer, moves As List(Of String()))
        Const statement = "RESTORE DATABASE"
        Dim sets = ReadBackup(bakFile, statement)
        If fileNumber < 1 OrElse fileNumber > sets.Count Then
            Throw New ServerError(4038, "デバイス '" & bakFile & "' にファイル ID " & fileNumber & " が見つかりません。", statement)
        End If
        Dim backupSet = sets(fileNumber - 1)
        Dim contents As New List(Of Byte())
        For Each move In moves
            Dim file = backupSet.Elements("file").FirstOrDefault(Function(f) Same(f.@name, move(0)))
            If file Is Nothing Then
                Throw New ServerError(3234, "論理ファイル '" & move(0) & "' はデータベース '" & backupSet.@database &
                                      "' に含まれていません。", statement)
            End If
            contents.Add(Encoding.UTF8.GetBytes(file.Value))
        Next
        If Sessions.Any(Function(x) x IsNot Me AndAlso Same(x.Database, name)) Then
            Throw New ServerError(3101, "データベースが使用中なので、排他アクセスを獲得できませんでした。", statement)
        End If

        ' Each step writes its share of every file, then reports the percent in a packet of its own.
        Dim total = contents.Sum(Function(c) CLng(c.Length))
        Dim files = moves.Select(Function(move) New FileStream(move(1), FileMode.Create)).ToList()
        Try
            Dim percent = 0, written = 0L
            Do
                Thread.Sleep(100)
                percent = Math.Min(100, percent + Math.Max(1, stats))
                Dim upTo = total * percent \ 100, start = 0L
                For k = 0 To contents.Count - 1
                    Dim from = Math.Max(written, start) - start, [to] = Math.Min(upTo, start + contents(k).Length) - start
                    If [to] > from Then files(k).Write(contents(k), CInt(from), CInt([to] - from))
                    files(k).Flush()
                    start += contents(k).Length
                Next
                written = upTo
                Message(&HAB, 3211, 0, percent & " パーセント処理されました。")
                Send(False)
            Loop Until percent = 100
        Finally
            files.ForEach(Sub(f) f.Dispose())
        End Try

        Dim master = LoadCatalogue()
        Dim database = FindDatabase(master, name)
        If database IsNot Nothing Then database.Remove()
        master.Root.Add(<database name=<%= name %>>
                            <%= From move In moves Select <file name=<%= move(0) %> path=<%= move(1) %>/> %>
                        </database>)
        master.Save(Catalogue)
        Message(&HAB, 3014, 0, "RESTORE DATABASE により、" & total & " バイトが正常に処理されました。")
        Done(0, 0)
    End Sub
#End Region
End Class
