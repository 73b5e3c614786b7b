Imports System.Data.SqlClient
Imports System.Net
Imports System.Text.Json
Imports ZenraVia.Stubs

''' <summary>
''' The stand-ins on free loopback ports, the settings pointed at them, the test members loaded,
''' and the program started through AppContext, once for all tests.
''' </summary>
Public Class BotFixture
    Public ReadOnly Sql As SqlServerStub
    Public ReadOnly Bot As BotApiStub
    Public ReadOnly Provider As TopupStub
    Public ReadOnly Context As Global.ZenraVia.AppContext
    ''' <summary>
    ''' Found once when the type is first used; the schema file and the product list are both
    ''' resolved from this directory.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' The program's error log beside the test binaries: the constructor deletes it and waits for
    ''' "Bot Started" in it, and tests read it for logged errors.
    ''' </summary>
    Public Shared ReadOnly LogFile As String = Windows.Forms.Application.StartupPath & "\ErrorLog.txt"

    ''' <summary>
    ''' Climbs from the test binaries' directory one parent at a time until it reaches a directory
    ''' that holds src/Database/Schema.sql.
    ''' </summary>
    Private Shared Function FindRoot() As String
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "src", "Database", "Schema.sql"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    ''' <summary>
    ''' Binding port 0 lets the system pick an unused loopback port; the listener is stopped at once
    ''' so the stub that gets the number can bind it.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>
    ''' The program's own default settings object; the constructor writes into it before AppContext
    ''' is created, so the program reads the stubs' addresses and credentials.
    ''' </summary>
    Friend Shared Function Settings() As Global.ZenraVia.My.MySettings
        Return Global.ZenraVia.My.MySettings.Default
    End Function

    Public Sub New()
        ' Port 0 is passed and Port is read back below; the database file carries the process id,
        ' so two test runs get separate files.
        Sql = New SqlServerStub(0, Path.Combine(Path.GetTempPath(), "zenravia-tests-" & Process.GetCurrentProcess().Id & ".db"),
                                Path.Combine(Root, "src", "Database", "Schema.sql"))
        Bot = New BotApiStub(FreePort(), "424242:TEST-TOKEN")
        Provider = New TopupStub(FreePort(), "testuser", "testkey", Path.Combine(Root, "stubs", "products.txt"))
        Settings()("SQLConnection") = "Data Source=127.0.0.1," & Sql.Port & ";Initial Catalog=ZenraVia;User ID=sa;Password=test;Pooling=False"
        Settings()("BotApiServer") = "http://127.0.0.1:" & Bot.Port
        Settings()("TelegramToken") = "424242:TEST-TOKEN"
        Settings()("TopupURL") = "http://127.0.0.1:" & Provider.Port & "/"
        ' User and key match the TopupStub, which refuses a request unless its sign equals the MD5
        ' of user, key and ref_id.
        Settings()("TopupUser") = "testuser"
        Settings()("TopupKey") = "testkey"
        Settings()("Naper") = "BPR Uji"
        ' Members 3001 to 3030 are registered (odd ids men, even ids women); the program loads
        ' the members once at its start.
        For id = 3001 To 3030
            ' @p0 fills both the first and the last column; for id 3004 this gives name "Anggota
            ' 3004", phone "083004" and "Wanita".
            Exec("INSERT INTO TBLNasabah VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p0)", CStr(id), "Anggota " & id, "Jl. Uji " & id, "ID" & id, "08" & id, If(id Mod 2 = 1, "Pria", "Wanita"))
        Next
        Exec("INSERT INTO TBLNasabah VALUES ('4001','Calon Satu','Jl. Baru 1','ID4001','0811000001','Pria',NULL)")
        Exec("INSERT INTO TBLNasabah VALUES ('4002','Kembar Satu','Jl. Baru 2','ID4002','0811000002','Pria',NULL)")
        Exec("INSERT INTO TBLNasabah VALUES ('4003','Kembar Dua','Jl. Baru 2','ID4003','0811000002','Wanita',NULL)")
        ' htelkomselTEL3HR is one of the codes the bot leaves out of the nominal menu.
        For Each row In {"PLN20,20000,21500,20500,PLN", "TSEL10,10000,11500,10200,TELKOMSEL", "htelkomselTEL3HR,3000,4000,3500,TELKOMSEL", "XLD10,10000,11000,10300,XL"}
            Exec("INSERT INTO MoPulPriceList VALUES (@p0,@p1,@p2,@p3,@p4)", row.Split(","c))
        Next
        ' The stand-in types an empty answer's columns as text, and dsTBS_Nasabah keeps the types of
        ' its first load: the bank has a savings account before the start, as a real one would.
        Exec("INSERT INTO TBS_Nasabah VALUES ('S3030','3030','Umum',3.5)")
        Exec("INSERT INTO TBS_Transaksi (No_Trx,No_Rek,Tgl_Trx,Kode_Trx,Debet,Kredit,Saldo) VALUES ('S3030','S3030',@p0,'1001',0,1000.5,1000.5)", Date.Today)
        ' The TopupStub's deposit starts at 0 and it refuses a top-up whose price exceeds the
        ' deposit, so 1,000,000 is paid in first.
        Post("http://127.0.0.1:" & Provider.Port & "/deposit?amount=1000000")
        File.Delete(LogFile)
        Context = New Global.ZenraVia.AppContext()
        WaitFor(Function() File.Exists(LogFile) AndAlso File.ReadAllText(LogFile).Contains("Bot Started"))
    End Sub

    ''' <summary>
    ''' Checks the condition before the deadline, then every 100 ms; throws TimeoutException once
    ''' more than the given seconds have passed, 15 by default.
    ''' </summary>
    Public Shared Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 15)
        Dim until = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > until Then Throw New TimeoutException("condition not met in " & seconds & " s")
            Thread.Sleep(100)
        Loop
    End Sub

    Public Shared Function Post(url As String) As String
        Using web As New WebClient
            Return web.UploadString(url, "")
        End Using
    End Function

    Private Function Command(text As String, values() As Object) As SqlCommand
        Dim cmd As New SqlCommand(text, New SqlConnection(Settings.SQLConnection))
        cmd.Connection.Open()
        For i = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function

    ''' <summary>Runs the test's own SQL with values @p0, @p1, ...</summary>
    Public Sub Exec(text As String, ParamArray values() As Object)
        Using cmd = Command(text, values)
            cmd.ExecuteNonQuery()
            cmd.Connection.Close()
        End Using
    End Sub

    Public Function Query(text As String, ParamArray values() As Object) As DataTable
        Dim table As New DataTable
        Using cmd = Command(text, values)
            table.Load(cmd.ExecuteReader())
            cmd.Connection.Close()
        End Using
        Return table
    End Function

    Public Function Chat(id As Long) As Member
        Return New Member(Me, id)
    End Function
End Class

Public Class Reply
    Public Id As Integer
    Public Text As String
    Public Deleted As Boolean
    Public Inline As Boolean
    Public Buttons As String()
End Class

''' <summary>A member talking to the bot through the Bot API stand-in's user side.</summary>
Public Class Member
    Private ReadOnly Fx As BotFixture
    Private ReadOnly Id As Long
    Private Seen As Integer

    Public Sub New(fx As BotFixture, id As Long)
        Me.Fx = fx
        Me.Id = id
        ' Starting at the chat's newest existing message skips replies left by earlier tests on
        ' the same chat id; DefaultIfEmpty(0) gives 0 for an empty chat, where Max would throw.
        Seen = Read(0).Select(Function(r) r.Id).DefaultIfEmpty(0).Max()
    End Sub

    Private Function Url(action As String) As String
        Return "http://127.0.0.1:" & Fx.Bot.Port & "/user/" & action & "?chat=" & Id
    End Function

    Public Function Read(after As Integer) As List(Of Reply)
        Using web As New WebClient
            Dim doc = JsonDocument.Parse(web.DownloadString(Url("read") & "&after=" & after))
            Return doc.RootElement.EnumerateArray().Select(Function(m) New Reply With {
                .Id = m.GetProperty("id").GetInt32(), .Text = m.GetProperty("text").GetString(),
                .Deleted = m.GetProperty("deleted").GetBoolean(), .Inline = m.GetProperty("inline").GetBoolean(),
                .Buttons = m.GetProperty("buttons").EnumerateArray().Select(Function(b) b.GetString()).ToArray()}).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Sends a text or presses a button, waits for the given number of new replies, and makes
    ''' sure no more follow.
    ''' </summary>
    Private Function Act(action As String, value As String, count As Integer) As List(Of Reply)
        Post(action, value)
        ' Waits for at least count new replies, then sleeps 300 ms and reads again so a reply
        ' arriving late shows up and fails the equality check; with count 0 the wait ends at once
        ' and only the pause remains.
        BotFixture.WaitFor(Function() Read(Seen).Count >= count)
        Thread.Sleep(300)
        Dim got = Read(Seen)
        Assert.Equal(count, got.Count)
        ' Moving Seen to the last reply makes the next call count only replies after this one.
        If count > 0 Then Seen = got.Last().Id
        Return got
    End Function

    ''' <summary>Sends a text ("send") or presses a button ("press") without waiting.</summary>
    Public Sub Post(action As String, value As String)
        Using web As New WebClient
            ' A text goes as text=, a button as button=; escaping keeps labels such as "SALDO
            ' RC/GIRO" intact in the query.
            web.DownloadString(Url(action) & "&" & If(action = "send", "text", "button") & "=" & Uri.EscapeDataString(value))
        End Using
    End Sub

    Public Function Say(text As String, Optional count As Integer = 1) As List(Of Reply)
        Return Act("send", text, count)
    End Function

    Public Function Press(label As String, Optional count As Integer = 1) As List(Of Reply)
        Return Act("press", label, count)
    End Function

    Public Function Ask(text As String) As Reply
        Return Say(text).Single()
    End Function
End Class

''' <summary>
''' Test classes marked Collection("bot") share one BotFixture and, under xUnit, run one after
''' another, never in parallel with each other.
''' </summary>
<CollectionDefinition("bot")>
Public Class BotCollection
    Implements ICollectionFixture(Of BotFixture)
End Class
