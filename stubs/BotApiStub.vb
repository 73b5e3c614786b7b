' Stand-in for Telegram's Bot API (it cannot be reached here): HTTP on loopback serving
' /bot<token>/<method> for the methods the bot calls, and a user side under /user/ through which
' a member sends texts, presses inline buttons and reads what the bot sent.
Imports System.Text.Json.Nodes

Public Class BotApiStub
    Private ReadOnly Listener As New HttpListener
    Private ReadOnly Token As String
    Private ReadOnly BotId As Long
    Private ReadOnly Gate As New Object
    Private ReadOnly Updates As New List(Of JsonObject)
    Private ReadOnly Chats As New Dictionary(Of Long, List(Of JsonObject))
    Private NextUpdate As Integer = 1
    Public ReadOnly Port As Integer

    ''' <summary>Accepts only the given token; the bot's id is the token's number before ":".</summary>
    Public Sub New(port As Integer, token As String)
        Me.Port = port
        Me.Token = token
        BotId = CLng(token.Split(":"c)(0))
        Listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        Listener.Start()
        Dim t As New Thread(AddressOf Loop_) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Loop_()
        Do
            Dim ctx = Listener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub() Handle(ctx))
        Loop
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim status = 200
        Dim answer As String
        Try
            Dim parts = ctx.Request.Url.AbsolutePath.Trim("/"c).Split("/"c)
            Dim q = ctx.Request.QueryString
            If parts(0) = "user" Then
                Select Case parts(1)
                    Case "send" : answer = UserSend(CLng(q("chat")), q("text"))
                    Case "press" : answer = UserPress(CLng(q("chat")), q("button"), status)
                    Case Else : answer = UserRead(CLng(q("chat")), CInt(If(q("after"), "0")))
                End Select
            ElseIf parts(0) <> "bot" & Token Then
                status = 401
                answer = Refusal(401, "Unauthorized")
            Else
                Dim body = New StreamReader(ctx.Request.InputStream).ReadToEnd()
                Dim args = If(body.Trim = "", New JsonObject, JsonNode.Parse(body).AsObject())
                answer = Api(parts(1), args, status)
            End If
        Catch ex As Exception
            status = 400
            answer = Refusal(400, "Bad Request: " & ex.Message)
        End Try
        Dim bytes = Encoding.UTF8.GetBytes(answer)
        Try
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is HttpListenerException
            ' The caller has gone, e.g. a bot stopped in the middle of a long poll.
        End Try
    End Sub

    Private Shared Function Refusal(code As Integer, description As String) As String
        Return New JsonObject From {{"ok", False}, {"error_code", code}, {"description", description}}.ToJsonString()
    End Function

    Private Shared Function Ok(result As JsonNode) As String
        Return New JsonObject From {{"ok", True}, {"result", result}}.ToJsonString()
    End Function

    Private Function Api(method As String, args As JsonObject, ByRef status As Integer) As String
        Select Case method
            Case "getMe"
                Return Ok(New JsonObject From {{"id", BotId}, {"is_bot", True}, {"first_name", "Bot"}, {"username", "bot" & BotId}})
            Case "getUpdates"
                ' Every pending update is returned at once and limit and allowed_updates are
                ' ignored, whereas Telegram returns at most 100 updates per call by default.
                Dim offset = If(args("offset") Is Nothing, 0, CInt(args("offset")))
                Dim until = Date.Now.AddSeconds(If(args("timeout") Is Nothing, 0, CInt(args("timeout"))))
                SyncLock Gate
                    Updates.RemoveAll(Function(u) CInt(u("update_id")) < offset)
                    While Updates.Count = 0 AndAlso Date.Now < until
                        Monitor.Wait(Gate, until - Date.Now)
                    End While
                    Return Ok(New JsonArray(Updates.Select(Function(u) u.DeepClone()).ToArray()))
                End SyncLock
            Case "sendMessage"
                Dim chat = CLng(args("chat_id").ToString())
                SyncLock Gate
                    Dim reply = args("reply_parameters")
                    If reply IsNot Nothing AndAlso reply("allow_sending_without_reply") Is Nothing Then
                        Dim replied = Find(chat, Function(x) CInt(x("message_id")) = CInt(reply("message_id")))
                        If replied Is Nothing OrElse replied("deleted") IsNot Nothing Then
                            status = 400
                            Return Refusal(400, "Bad Request: replied message not found")
                        End If
                    End If
                    Dim m = NewMessage(chat, New JsonObject From {{"id", BotId}, {"is_bot", True}, {"first_name", "Bot"}})
                    ' The text is stored as sent and parse_mode is only recorded, so Markdown that
                    ' Telegram would refuse with 400 "can't parse entities" is accepted here and
                    ' no entities come back.
                    m("text") = CStr(args("text"))
                    If args("parse_mode") IsNot Nothing Then m("parse_mode") = CStr(args("parse_mode"))
                    If args("reply_markup") IsNot Nothing Then m("reply_markup") = args("reply_markup").DeepClone()
                    Return Ok(AsSent(m))
                End SyncLock
            Case "answerCallbackQuery"
                ' Answers true without checking the query id or showing the text, whereas Telegram
                ' refuses an unknown or expired query id with a 400 error.
                Return Ok(True)
            Case "deleteMessage"
                SyncLock Gate
                    Dim m = Find(CLng(args("chat_id").ToString()), Function(x) CInt(x("message_id")) = CInt(args("message_id")))
                    If m Is Nothing OrElse m("deleted") IsNot Nothing Then
                        status = 400
                        Return Refusal(400, "Bad Request: message to delete not found")
                    End If
                    ' A message of any age can be deleted here, whereas Telegram refuses to delete
                    ' a message sent more than 48 hours ago.
                    m("deleted") = True
                    Return Ok(True)
                End SyncLock
            Case Else
                status = 404
                Return Refusal(404, "Not Found")
        End Select
    End Function

    Private Function NewMessage(chat As Long, from As JsonObject) As JsonObject
        If Not Chats.ContainsKey(chat) Then Chats(chat) = New List(Of JsonObject)
        Dim m As New JsonObject From {
            {"message_id", Chats(chat).Count + 1}, {"from", from},
            {"chat", New JsonObject From {{"id", chat}, {"type", "private"}, {"first_name", "Member"}}},
            {"date", CLng((Date.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds)}}
        Chats(chat).Add(m)
        Return m
    End Function

    ''' <summary>The message as the Bot API returns it: only an inline keyboard comes back.</summary>
    Private Shared Function AsSent(m As JsonObject) As JsonObject
        Dim copy = m.DeepClone().AsObject()
        copy.Remove("parse_mode")
        copy.Remove("deleted")
        copy.Remove("mine")
        If copy("reply_markup") IsNot Nothing AndAlso copy("reply_markup")("inline_keyboard") Is Nothing Then copy.Remove("reply_markup")
        Return copy
    End Function

    Private Function Find(chat As Long, test As Func(Of JsonObject, Boolean)) As JsonObject
        If Not Chats.ContainsKey(chat) Then Return Nothing
        Return Chats(chat).LastOrDefault(test)
    End Function

    Private Sub Queue(update As JsonObject)
        update("update_id") = NextUpdate
        NextUpdate += 1
        Updates.Add(update)
        Monitor.PulseAll(Gate)
    End Sub

    Private Function Member(chat As Long) As JsonObject
        Return New JsonObject From {{"id", chat}, {"is_bot", False}, {"first_name", "Member"}}
    End Function

    Private Function UserSend(chat As Long, text As String) As String
        SyncLock Gate
            Dim m = NewMessage(chat, Member(chat))
            m("text") = text
            m("mine") = True
            Queue(New JsonObject From {{"message", AsSent(m)}})
            Return Ok(CInt(m("message_id")))
        End SyncLock
    End Function

    Private Shared Function Labels(m As JsonObject, kind As String) As IEnumerable(Of JsonNode)
        If m("reply_markup") Is Nothing OrElse m("reply_markup")(kind) Is Nothing Then Return New JsonNode() {}
        Return m("reply_markup")(kind).AsArray().SelectMany(Function(row) row.AsArray())
    End Function

    ''' <summary>
    ''' Presses the button with that label on the newest message of the chat that shows it; a
    ''' press on a deleted message is refused.
    ''' </summary>
    Private Function UserPress(chat As Long, label As String, ByRef status As Integer) As String
        SyncLock Gate
            Dim m = Find(chat, Function(x) Labels(x, "inline_keyboard").Any(Function(b) CStr(b("text")) = label))
            If m Is Nothing OrElse m("deleted") IsNot Nothing Then
                status = 400
                Return Refusal(400, If(m Is Nothing, "no message shows the button ", "the message is deleted: ") & label)
            End If
            Dim button = Labels(m, "inline_keyboard").First(Function(b) CStr(b("text")) = label)
            Queue(New JsonObject From {{"callback_query", New JsonObject From {
                {"id", CStr(NextUpdate)}, {"from", Member(chat)}, {"chat_instance", CStr(chat)},
                {"data", CStr(button("callback_data"))}, {"message", AsSent(m)}}}})
            Return Ok(True)
        End SyncLock
    End Function

    ''' <summary>What the bot sent to the chat after message id "after", with the buttons' labels.</summary>
    Private Function UserRead(chat As Long, after As Integer) As String
        Dim list As New JsonArray
        SyncLock Gate
            If Chats.ContainsKey(chat) Then
                For Each m In Chats(chat).Where(Function(x) x("mine") Is Nothing AndAlso CInt(x("message_id")) > after)
                    Dim kind = If(Labels(m, "inline_keyboard").Any(), "inline_keyboard", "keyboard")
                    list.Add(New JsonObject From {
                        {"id", CInt(m("message_id"))}, {"text", CStr(m("text"))}, {"deleted", m("deleted") IsNot Nothing},
                        {"inline", kind = "inline_keyboard"},
                        {"buttons", New JsonArray(Labels(m, kind).Select(Function(b) JsonValue.Create(If(b.GetValueKind() = Text.Json.JsonValueKind.String, CStr(b), CStr(b("text"))))).ToArray())}})
                Next
            End If
        End SyncLock
        Return list.ToJsonString(New Text.Json.JsonSerializerOptions With {.Encoder = Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping})
    End Function
End Class
