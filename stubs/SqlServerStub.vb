' Stand-in for the bank's SQL Server (no SQL Server can be had here): a TCP server on loopback
' that speaks the part of TDS that Mono's System.Data.SqlClient uses (PRELOGIN without
' encryption, LOGIN7, SQL batches, sp_executesql RPC calls) and hands every statement to SQLite.
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class SqlServerStub
    Private ReadOnly Listener As TcpListener
    Private ReadOnly Db As SqliteConnection
    Private ReadOnly DbLock As New Object
    Public ReadOnly Port As Integer

    ''' <summary>
    ''' Serves dbFile; when T-SQL scripts are given, the database is made anew from them first.
    ''' </summary>
    Public Sub New(port As Integer, dbFile As String, ParamArray scripts() As String)
        If scripts.Length > 0 AndAlso File.Exists(dbFile) Then File.Delete(dbFile)
        Db = New SqliteConnection("Data Source=" & dbFile)
        Db.Open()
        For Each script In scripts
            For Each batch In Regex.Split(File.ReadAllText(script), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                If batch.Trim <> "" Then
                    Using cmd = Db.CreateCommand()
                        cmd.CommandText = Translate(batch)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
            Next
        Next
        Listener = New TcpListener(IPAddress.Loopback, port)
        Listener.Start()
        Me.Port = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub AcceptLoop()
        Do
            Dim client = Listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim s = client.GetStream()
            Try
                Do
                    Dim type As Byte
                    Dim msg = ReadMessage(s, type)
                    If msg Is Nothing Then Exit Do
                    ' Packet types other than these five, such as a transaction manager request,
                    ' get no reply here, whereas SQL Server answers each request.
                    Select Case type
                        Case &H12 : Send(s, PreloginReply())
                        ' The LOGIN7 body is not read, so any user name, password and database are
                        ' accepted and the database reported is always the same name; SQL Server
                        ' refuses a bad login with error 18456 and opens the database asked for.
                        Case &H10 : Send(s, LoginReply())
                        Case &H1
                            Dim skip = BitConverter.ToInt32(msg, 0)
                            Send(s, Execute(Encoding.Unicode.GetString(msg, skip, msg.Length - skip), Nothing, False))
                        Case &H3 : Send(s, Rpc(msg))
                        Case &H6 : Send(s, Done(&HFD, &H20, 0))
                    End Select
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>Reads the packets of one message up to the one marked end-of-message.</summary>
    Private Shared Function ReadMessage(s As Stream, ByRef type As Byte) As Byte()
        Dim body As New MemoryStream
        Do
            Dim head = ReadExactly(s, 8)
            If head Is Nothing Then Return Nothing
            type = head(0)
            body.Write(ReadExactly(s, (head(2) * 256 + head(3)) - 8), 0, (head(2) * 256 + head(3)) - 8)
            If (head(1) And 1) = 1 Then Return body.ToArray()
        Loop
    End Function

    Private Shared Function ReadExactly(s As Stream, count As Integer) As Byte()
        Dim buf(count - 1) As Byte
        Dim got = 0
        While got < count
            Dim n = s.Read(buf, got, count - got)
            If n = 0 Then Return Nothing
            got += n
        End While
        Return buf
    End Function

    Private Shared Sub Send(s As Stream, data As Byte())
        Dim pos = 0
        Do
            Dim size = Math.Min(4088, data.Length - pos)
            Dim last = pos + size = data.Length
            Dim head() As Byte = {4, CByte(If(last, 1, 0)), CByte((size + 8) \ 256), CByte((size + 8) Mod 256), 0, 0, 1, 0}
            s.Write(head, 0, 8)
            s.Write(data, pos, size)
            pos += size
            If last Then Exit Do
        Loop
    End Sub

    Private Shared Function PreloginReply() As Byte()
        ' VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID (empty), MARS (off).
        Dim options = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim head As New List(Of Byte)
        Dim data As New List(Of Byte)
        Dim offset = options.Length * 5 + 1
        For i = 0 To options.Length - 1
            head.AddRange({CByte(i), CByte((offset + data.Count) \ 256), CByte((offset + data.Count) Mod 256), 0, CByte(options(i).Length)})
            data.AddRange(options(i))
        Next
        head.Add(&HFF)
        Return head.Concat(data).ToArray()
    End Function

    Private Shared Function LoginReply() As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        ' Collation Latin1_General_CI_AS, then the database.
        w.Write({&HE3, 8, 0, 7, 5, &H9, &H4, &HD0, 0, &H34, 0})
        Dim db = Encoding.Unicode.GetBytes("ZenraVia")
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + db.Length)) : w.Write(CByte(1))
        w.Write(CByte(db.Length \ 2)) : w.Write(db) : w.Write(CByte(0))
        Dim prog = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        w.Write(CByte(&HAD)) : w.Write(CUShort(10 + prog.Length)) : w.Write(CByte(1))
        w.Write({&H74, 0, 0, 4}) : w.Write(CByte(prog.Length \ 2)) : w.Write(prog) : w.Write({11, 0, 0, 0})
        w.Write(Done(&HFD, 0, 0))
        Return ms.ToArray()
    End Function

    Private Shared Function Done(token As Byte, status As UShort, count As Long) As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(token) : w.Write(status) : w.Write(CUShort(0)) : w.Write(count)
        Return ms.ToArray()
    End Function

    ''' <summary>An sp_executesql call: the statement, the declarations, then the values.</summary>
    Private Function Rpc(msg As Byte()) As Byte()
        Dim skip = BitConverter.ToInt32(msg, 0)
        Dim r As New BinaryReader(New MemoryStream(msg, skip, msg.Length - skip))
        Dim nameLength = r.ReadUInt16()
        ' The procedure name or id is skipped, so every RPC call runs as sp_executesql: the first
        ' parameter is the statement and the second, the declarations, is ignored, whereas SQL
        ' Server runs the procedure named.
        If nameLength = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(nameLength * 2)
        r.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        Return Execute(values(0).Value, values.Skip(2), True)
    End Function

    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &HE7, &HEF, &HA7, &HAF
                Dim max = r.ReadUInt16()
                r.ReadBytes(5)
                Dim bytes As Byte()
                If max = &HFFFF Then
                    bytes = ReadPlp(r)
                Else
                    Dim n = r.ReadUInt16()
                    bytes = If(n = &HFFFF, Nothing, r.ReadBytes(n))
                End If
                If bytes Is Nothing Then Return DBNull.Value
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(bytes)
            Case &H26, &H6D, &H6F, &H68
                r.ReadByte()
                Dim n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim b = r.ReadBytes(n)
                If type = &H26 Then Return If(n = 1, CLng(b(0)), If(n = 2, BitConverter.ToInt16(b, 0), If(n = 4, BitConverter.ToInt32(b, 0), BitConverter.ToInt64(b, 0))))
                If type = &H6D Then Return If(n = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                If type = &H68 Then Return CLng(b(0))
                If n = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0))
            Case Else
                ' Any other parameter type, such as decimal or uniqueidentifier, is refused by
                ' this exception, whereas SQL Server accepts it.
                Throw New NotSupportedException("TDS type " & type)
        End Select
    End Function

    Private Shared Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = UInt64.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = r.ReadUInt32()
            If n = 0 Then Return ms.ToArray()
            ms.Write(r.ReadBytes(n), 0, n)
        Loop
    End Function

    ''' <summary>
    ''' Runs one statement on SQLite and answers with its rows and count, or with an ERROR token.
    ''' </summary>
    Private Function Execute(sql As String, params As IEnumerable(Of KeyValuePair(Of String, Object)), rpc As Boolean) As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        Dim token As Byte = If(rpc, &HFF, &HFD)
        Dim more As UShort = If(rpc, 1, 0)
        Try
            SyncLock DbLock
                Using cmd = Db.CreateCommand()
                    cmd.CommandText = Translate(sql)
                    If params IsNot Nothing Then
                        For Each p In params
                            cmd.Parameters.AddWithValue(p.Key.ToLowerInvariant(), If(TypeOf p.Value Is DateTime, CDate(p.Value).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture), p.Value))
                        Next
                    End If
                    Using rd = cmd.ExecuteReader()
                        If rd.FieldCount > 0 Then
                            w.Write(Done(token, &H10 Or more, WriteRows(w, rd)))
                        Else
                            w.Write(Done(token, &H10 Or more, Math.Max(rd.RecordsAffected, 0)))
                        End If
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception When TypeOf ex Is SqliteException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentOutOfRangeException
            ms.SetLength(0)
            Dim text = Encoding.Unicode.GetBytes(ex.Message)
            w.Write(CByte(&HAA)) : w.Write(CUShort(14 + text.Length)) : w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
            w.Write(CUShort(text.Length \ 2)) : w.Write(text) : w.Write(CByte(0)) : w.Write(CByte(0)) : w.Write(1)
            w.Write(Done(token, 2 Or more, 0))
        End Try
        If rpc Then
            w.Write(CByte(&H79)) : w.Write(0)
            w.Write(Done(&HFE, 0, 0))
        End If
        Return ms.ToArray()
    End Function

    Private Shared ReadOnly IsoDate As New Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}$")

    ''' <summary>
    ''' COLMETADATA and ROW tokens. Each column's type follows its values: text, whole numbers,
    ''' floating point or datetime (text in the stored datetime form counts as datetime).
    ''' </summary>
    Private Shared Function WriteRows(w As BinaryWriter, rd As SqliteDataReader) As Integer
        Dim n = rd.FieldCount
        Dim rows As New List(Of Object())
        While rd.Read()
            Dim row(n - 1) As Object
            For i = 0 To n - 1
                Dim v = rd.GetValue(i)
                If TypeOf v Is String AndAlso IsoDate.IsMatch(v) Then v = DateTime.Parse(v, Globalization.CultureInfo.InvariantCulture)
                If TypeOf v Is Boolean Then v = If(v, 1L, 0L)
                If TypeOf v Is Decimal OrElse TypeOf v Is Single Then v = CDbl(v)
                If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then v = CLng(v)
                row(i) = If(TypeOf v Is DBNull, Nothing, v)
            Next
            rows.Add(row)
        End While
        ' Kinds: 0 NULL only, 1 int, 2 bigint, 3 float, 4 datetime, 5 text.
        Dim kinds(n - 1) As Integer
        For i = 0 To n - 1
            For Each row In rows
                Dim v = row(i)
                ' A column's type follows the values returned, not its declaration. A bigint
                ' column whose values all fit 32 bits comes back as int, decimal values as float,
                ' booleans as int, and a column of only NULLs as nvarchar.
                Dim kind = If(v Is Nothing, 0, If(TypeOf v Is Long, If(v >= Integer.MinValue AndAlso v <= Integer.MaxValue, 1, 2), If(TypeOf v Is Double, 3, If(TypeOf v Is DateTime, 4, 5))))
                kinds(i) = Math.Max(kinds(i), kind)
            Next
            If kinds(i) = 0 Then kinds(i) = 5
        Next
        w.Write(CByte(&H81)) : w.Write(CUShort(n))
        For i = 0 To n - 1
            w.Write(0) : w.Write(CUShort(1))
            Select Case kinds(i)
                Case 1 : w.Write({&H26, 4})
                Case 2 : w.Write({&H26, 8})
                Case 3 : w.Write({&H6D, 8})
                Case 4 : w.Write({&H6F, 8})
                Case 5 : w.Write({&HE7, &H40, &H1F, &H9, &H4, &HD0, 0, &H34})
            End Select
            Dim name = rd.GetName(i)
            w.Write(CByte(name.Length)) : w.Write(Encoding.Unicode.GetBytes(name))
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                Dim v = row(i)
                Select Case kinds(i)
                    Case 5
                        If v Is Nothing Then
                            w.Write(UShort.MaxValue)
                        Else
                            Dim b = Encoding.Unicode.GetBytes(If(TypeOf v Is DateTime, CDate(v).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
                            w.Write(CUShort(b.Length)) : w.Write(b)
                        End If
                    Case Else
                        If v Is Nothing Then
                            w.Write(CByte(0))
                        ElseIf kinds(i) = 1 Then
                            w.Write(CByte(4)) : w.Write(CInt(v))
                        ElseIf kinds(i) = 2 Then
                            w.Write(CByte(8)) : w.Write(CLng(v))
                        ElseIf kinds(i) = 3 Then
                            w.Write(CByte(8)) : w.Write(CDbl(v))
                        Else
                            Dim d As DateTime = v
                            w.Write(CByte(8)) : w.Write((d.Date - New DateTime(1900, 1, 1)).Days)
                            w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                        End If
                End Select
            Next
        Next
        Return rows.Count
    End Function

    Private Shared ReadOnly UsDate As New Regex("^(\d{1,2})/(\d{1,2})/(\d{4})(?: (\d{1,2}):(\d{2})(?::(\d{2}))?(?: ?([AP]M))?)?$", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' The SQL as SQL Server reads it, for SQLite: ISNULL becomes IFNULL, parameter names are
    ''' matched without regard to case, and date literals (month-day-year, SQL Server's default
    ''' reading, or year-month-day with or without dashes) take the stored form yyyy-MM-dd HH:mm:ss;
    ''' a month-day-year one that is no date, such as month 16, is refused.
    ''' </summary>
    Public Shared Function Translate(sql As String) As String
        Dim sb As New StringBuilder
        Dim i = 0
        While i < sql.Length
            Dim c = sql(i)
            If c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                Dim lineEnd = sql.IndexOf(vbLf, i)
                If lineEnd < 0 Then lineEnd = sql.Length
                sb.Append(sql, i, lineEnd - i)
                i = lineEnd
            ElseIf c = "'"c Then
                Dim literal As New StringBuilder
                i += 1
                While i < sql.Length AndAlso Not (sql(i) = "'"c AndAlso Not (i + 1 < sql.Length AndAlso sql(i + 1) = "'"c))
                    If sql(i) = "'"c Then i += 1
                    literal.Append(sql(i))
                    i += 1
                End While
                i += 1
                ' Every quoted literal that reads as a date is rewritten, even one meant for a
                ' text column, so '12/31/2020' is stored as '2020-12-31 00:00:00' where SQL Server
                ' would keep the text as typed.
                sb.Append("'"c).Append(DateText(literal.ToString).Replace("'", "''")).Append("'"c)
            ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c Then
                Dim start = i
                i += 1
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c)
                    i += 1
                End While
                Dim word = sql.Substring(start, i - start)
                If c = "@"c Then word = word.ToLowerInvariant()
                sb.Append(If(word.Equals("ISNULL", StringComparison.OrdinalIgnoreCase), "IFNULL", word))
            Else
                sb.Append(c)
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    Private Shared Function DateText(s As String) As String
        Dim day As DateTime
        If DateTime.TryParseExact(s, {"yyyy-MM-dd", "yyyyMMdd"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, day) Then Return day.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Dim m = UsDate.Match(s)
        If Not m.Success Then Return s
        Dim hour = If(m.Groups(4).Success, CInt(m.Groups(4).Value), 0)
        If m.Groups(7).Success Then hour = hour Mod 12 + If(m.Groups(7).Value.ToUpperInvariant() = "PM", 12, 0)
        ' A month-day-year literal with an impossible part, such as '16/01/2020' (month 16),
        ' throws here, and Execute reports it as an error even when the value goes to a text
        ' column, which SQL Server would accept.
        Dim d As New DateTime(CInt(m.Groups(3).Value), CInt(m.Groups(1).Value), CInt(m.Groups(2).Value), hour,
                              If(m.Groups(5).Success, CInt(m.Groups(5).Value), 0), If(m.Groups(6).Success, CInt(m.Groups(6).Value), 0))
        Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
