''' <summary>
''' Tests the bot's start, greeting and registration replies through the shared "bot" fixture,
''' checking reply text, keyboard buttons and the saved TBLNasabah row. The refused-token test
''' starts a second copy of the program in its own AppDomain via RefusedTokenStart and checks only
''' the log text that copy appended. Registration tests send DAFTAR and then a phone number, and the
''' same chat's next /start greets the newly linked member.
''' </summary>
<Collection("bot")>
Public Class StartAndLoginTests
    Private ReadOnly Fx As BotFixture
    ''' <summary>
    ''' The exact button order of a registered member's main keyboard.
    ''' </summary>
    Private Shared ReadOnly MainKeyboard As String() = {"TABUNGAN", "DEPOSITO", "TABUNGAN BERJANGKA", "KREDIT", "RC/GIRO", "INFO SAYA", "RESTART"}

    Public Sub New(fx As BotFixture)
        Me.Fx = fx
    End Sub

    <Fact>
    Public Sub StartLogsBotStarted()
        Assert.Contains(": Bot Started", File.ReadAllText(BotFixture.LogFile))
    End Sub

    <Fact>
    Public Sub StartWithARefusedTokenShowsAndLogsTheFailure()
        ' Reusing this domain's setup lets the new domain load the test assembly.
        Dim domain = AppDomain.CreateDomain("refused", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Dim start = CType(domain.CreateInstanceAndUnwrap(GetType(RefusedTokenStart).Assembly.FullName, GetType(RefusedTokenStart).FullName), RefusedTokenStart)
            ' The new domain gets this fixture's database and Bot API server from these arguments.
            Dim logged = start.Run(BotFixture.Settings.SQLConnection, BotFixture.Settings.BotApiServer)
            Assert.Contains(": Unauthorized", logged)
            Assert.DoesNotContain("Bot Started", logged)
        Finally
            ' Unloaded in Finally, even when an assertion fails.
            AppDomain.Unload(domain)
        End Try
    End Sub

    <Fact>
    Public Sub RegisteredMembersAreWelcomedByTitleAndName()
        Dim man = Fx.Chat(3001).Ask("/start")
        Assert.Contains("Selamat Datang" & vbCrLf & " Bapak Anggota 3001", man.Text)
        Assert.Contains("BPR Uji", man.Text)
        Assert.Equal(MainKeyboard, man.Buttons)
        ' LOGIN and RESTART greet the member the same way /start does.
        Assert.Contains(" Ibu Anggota 3002", Fx.Chat(3002).Ask("LOGIN").Text)
        Assert.Contains(" Bapak Anggota 3003", Fx.Chat(3003).Ask("RESTART").Text)
    End Sub

    <Fact>
    Public Sub UnregisteredChatIsAskedToRegister()
        Dim reply = Fx.Chat(9001).Ask("/start")
        Assert.StartsWith("Oops, Anda belum Terdaftar.", reply.Text)
        Assert.Equal({"LOGIN", "DAFTAR"}, reply.Buttons)
    End Sub

    <Fact>
    Public Sub RegistrationSavesTheChatForThatMember()
        Dim chat = Fx.Chat(9002)
        Assert.Equal("Masukan Nomor HP yang terdaftar", chat.Ask("DAFTAR").Text)
        Dim done = chat.Ask("0811000001")
        Assert.Contains("Nama         : Calon Satu", done.Text)
        Assert.Contains("Alamat       : Jl. Baru 1", done.Text)
        Assert.Contains("No Identitas : ID4001", done.Text)
        Assert.Contains("Berhasil didaftarkan.", done.Text)
        ' Phone 0811000001 belongs to No_ID 4001, whose TelegramID becomes this chat's id.
        Assert.Equal("9002", Fx.Query("SELECT TelegramID FROM TBLNasabah WHERE No_ID='4001'").Rows(0)(0))
        Assert.Contains(" Bapak Calon Satu", chat.Ask("/start").Text)
    End Sub

    <Fact>
    Public Sub RegistrationRefusesUnknownAndSharedNumbers()
        Dim chat = Fx.Chat(9003)
        chat.Ask("DAFTAR")
        Dim unknown = chat.Ask("0899999999")
        Assert.StartsWith("Oops, Nasabah dengan No.HP 0899999999 tidak ditemukan.", unknown.Text)
        Assert.Equal({"LOGIN", "DAFTAR"}, unknown.Buttons)
        ' The refusal returns to the LOGIN/DAFTAR buttons, so DAFTAR is sent again before the next
        ' number.
        chat.Ask("DAFTAR")
        Assert.StartsWith("Oops, Lebih dari 1 Nasabah ditemukan dengan No.HP 0811000002.", chat.Ask("0811000002").Text)
        ' Neither refused number linked this chat.
        Assert.Equal(0, Fx.Query("SELECT * FROM TBLNasabah WHERE TelegramID='9003'").Rows.Count)
    End Sub
End Class
