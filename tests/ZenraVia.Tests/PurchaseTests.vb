Imports ZenraVia.Stubs

''' <summary>
''' Runs in the "bot" collection with the shared BotFixture, so all tests share one bot and database
''' and each test uses its own member ids to keep its rows apart.
''' </summary>
<Collection("bot")>
Public Class PurchaseTests
    Private ReadOnly Fx As BotFixture

    Public Sub New(fx As BotFixture)
        Me.Fx = fx
    End Sub

    ''' <summary>
    ''' Creates account "P" &amp; id with an opening '1001' credit whose balance equals saldo, then
    ''' returns the chat for id. Member(3020, 100000) yields the account button "P3020#Saldo :
    ''' 100,000".
    ''' </summary>
    Private Function Member(id As Integer, saldo As Double) As Member
        Fx.Exec("INSERT INTO TBS_Nasabah VALUES (@p0,@p1,'Umum',3.5)", "P" & id, CStr(id))
        Fx.Exec("INSERT INTO TBS_Transaksi (No_Trx,No_Rek,Tgl_Trx,Kode_Trx,Debet,Kredit,Saldo) VALUES (@p0,@p0,@p1,'1001',0,@p2,@p2)", "P" & id, Date.Today, saldo)
        Return Fx.Chat(id)
    End Function

    ''' <summary>
    ''' E-COMMERCE, BELI, the operator, the nominal, then (after what another member does meanwhile)
    ''' the savings account's button.
    ''' </summary>
    Private Function Order(chat As Member, op As String, nominal As String, account As String, Optional meanwhile As Action = Nothing) As Reply
        ' Each step asserts the exact buttons offered, and Single() requires exactly one reply per
        ' press.
        Assert.Equal({"BELI", "BAYAR", "KEMBALI"}, chat.Ask("E-COMMERCE").Buttons)
        Assert.Equal({"PLN", "TELKOMSEL", "XL"}, chat.Press("BELI").Single().Buttons)
        Assert.Equal({nominal}, chat.Press(op).Single().Buttons)
        Dim accounts = chat.Press(nominal).Single()
        Assert.Equal("Pilih Rekening :", accounts.Text)
        Assert.Equal({account}, accounts.Buttons)
        ' Runs after the account list is shown and before the account is pressed, so another
        ' member's order can interleave at that point.
        meanwhile?.Invoke()
        Return chat.Press(account).Single()
    End Function

    Private Sub WaitForClosedOrder(uid As String)
        ' Polls until exactly one order row for this UID has Status 1. Each test waits only once
        ' per UID.
        BotFixture.WaitFor(Function() Fx.Query("SELECT * FROM Telegram_Prepaid WHERE UID=@p0 AND Status=1", uid).Rows.Count = 1)
    End Sub

    Private Function Debits(account As String) As DataTable
        ' Only '5001' rows are debits, so the opening '1001' credit from Member is excluded.
        Return Fx.Query("SELECT No_Trx, Debet, Saldo FROM TBS_Transaksi WHERE No_Rek=@p0 AND Kode_Trx='5001'", account)
    End Function

    <Fact>
    Public Sub PlnTokenPurchaseDebitsSavingsAndShowsTheToken()
        Dim chat = Member(3020, 100000)
        Assert.Equal("Masukan No. HP/ID Pelanggan :", Order(chat, "PLN", "20000#Rp.21,500", "P3020#Saldo : 100,000").Text)
        Dim token = chat.Ask("123456789012").Text
        Assert.Contains("IDPEL       : 123456789012" & vbNewLine & "NAMA        : PELANGGAN 123456789012" & vbNewLine & "TARIF       : R1/1300VA" & vbNewLine & "KWH         : 13.84", token)
        Assert.Matches("TOKEN       : \d{4}-\d{4}-\d{4}-\d{4}-\d{4}```$", token)
        WaitForClosedOrder("3020")
        Dim sale = Fx.Query("SELECT Kode, HPP, Harga, Laba, TBS_Trx FROM MoPul_Transaksi WHERE TBS_Rek='P3020'").Rows.Cast(Of DataRow).Single()
        ' Laba is Harga minus HPP: 21,500 - 20,500 = 1,000.
        Assert.Equal({"PLN20", 20500.0, 21500.0, 1000.0}, sale.ItemArray.Take(4))
        ' The savings transaction number is TT, then today's yyMMdd, then five digits.
        Assert.Matches("^TT" & Format(Date.Today, "yyMMdd") & "\d{5}$", sale("TBS_Trx"))
        Dim debit = Debits("P3020").Rows.Cast(Of DataRow).Single()
        ' The debit reuses that number, and 100,000 - 21,500 leaves 78,500.
        Assert.Equal({sale("TBS_Trx"), 21500.0, 78500.0}, debit.ItemArray)
        Assert.Equal(1, Fx.Query("SELECT * FROM MoPulPrepaid WHERE Tujuan='123456789012' AND Code='PLN20'").Rows.Count)
        Assert.Contains("Saldo      : 78,500", chat.Ask("SALDO TABUNGAN").Text)
    End Sub

    <Fact>
    Public Sub PhoneCreditIsInProcessAndTheNextOrderSeesTheNewBalance()
        Dim chat = Member(3021, 100000)
        Order(chat, "TELKOMSEL", "10000#Rp.11,500", "P3021#Saldo : 100,000")
        Assert.Equal("Transaksi Sedang Diproses", chat.Ask("0813&0001").Text)
        WaitForClosedOrder("3021")
        Assert.Equal(11500.0, Debits("P3021").Rows(0)("Debet"))
        ' The second account list shows 100,000 - 11,500 = 88,500, so the menu reads the balance
        ' after the first debit.
        Order(chat, "TELKOMSEL", "10000#Rp.11,500", "P3021#Saldo : 88,500")
    End Sub

    <Fact>
    Public Sub ProviderRefusalSavesTheAnswerAndDebitsNothing()
        ' A second provider stub on a free port. TopupURL is pointed at it and restored in
        ' Finally, because the settings are shared with the other tests.
        Dim unfunded As New TopupStub(BotFixture.FreePort(), "testuser", "testkey", Path.Combine(BotFixture.Root, "stubs", "products.txt"))
        Dim funded = BotFixture.Settings.TopupURL
        BotFixture.Settings()("TopupURL") = "http://127.0.0.1:" & unfunded.Port & "/"
        Try
            Dim chat = Member(3022, 100000)
            Order(chat, "PLN", "20000#Rp.21,500", "P3022#Saldo : 100,000")
            Assert.Equal("Transaksi Gagal", chat.Ask("555555555555").Text)
            WaitForClosedOrder("3022")
            Assert.StartsWith("Saldo deposit tidak cukup", Fx.Query("SELECT Message FROM MoPulPrepaid WHERE Tujuan='555555555555'").Rows(0)(0))
            ' A refused purchase leaves the savings account undebited.
            Assert.Equal(0, Debits("P3022").Rows.Count)
            ' A provider that cannot be reached logs a connection error, not the last answer.
            BotFixture.Settings()("TopupURL") = "http://127.0.0.1:" & BotFixture.FreePort() & "/"
            Order(chat, "PLN", "20000#Rp.21,500", "P3022#Saldo : 100,000")
            chat.Say("555555555555", 0)
            BotFixture.WaitFor(Function() File.ReadAllText(BotFixture.LogFile).Contains("KONEKSI ERROR"))
            ' The newest log line must not carry the earlier refusal answer.
            Assert.DoesNotContain("Saldo deposit tidak cukup", File.ReadAllLines(BotFixture.LogFile).Last())
        Finally
            BotFixture.Settings()("TopupURL") = funded
        End Try
    End Sub

    <Fact>
    Public Sub AccountHoldingLessThanThePriceIsRefused()
        ' Meanwhile another member picks a nominal below this account's balance.
        Dim other = Member(3025, 5000)
        ' 15,000 is below the 21,500 price, so the account choice is refused. The other member's
        ' order runs between listing and pressing this member's account.
        Assert.Equal("Saldo Tidak Cukup", Order(Member(3023, 15000), "PLN", "20000#Rp.21,500", "P3023#Saldo : 15,000",
                                                Sub() Order(other, "TELKOMSEL", "10000#Rp.11,500", "P3025#Saldo : 5,000")).Text)
    End Sub

    <Fact>
    Public Sub DataPackageDoneAtOnceIsSavedAndDebited()
        Dim chat = Member(3026, 100000)
        Order(chat, "XL", "10000#Rp.11,000", "P3026#Saldo : 100,000")
        Assert.Equal("Transaksi Sukses", chat.Ask("081700000001").Text)
        WaitForClosedOrder("3026")
        ' Skip(1) drops No_Trx: a debit of 11,000 leaves 89,000.
        Assert.Equal({11000.0, 89000.0}, Debits("P3026").Rows.Cast(Of DataRow).Single().ItemArray.Skip(1))
        ' The provider row's Status must begin with 1.
        Assert.Equal(1, Fx.Query("SELECT * FROM MoPulPrepaid WHERE Tujuan='081700000001' AND Status LIKE '1%'").Rows.Count)
    End Sub

    <Fact>
    Public Sub ButtonOrNumberAndAnotherMembersMessageAtOnceAreAnsweredEach()
        Dim buyer = Member(3028, 100000)
        Dim menu = buyer.Ask("E-COMMERCE")
        Dim other = Fx.Chat(3029)
        ' Post sends without waiting, so the button press and the other chat's /start are in
        ' flight together.
        buyer.Post("press", "BELI")
        other.Post("send", "/start")
        ' Waits until each chat has exactly one reply, then checks that each got its own answer.
        BotFixture.WaitFor(Function() buyer.Read(menu.Id).Count = 1 AndAlso other.Read(0).Count = 1)
        Assert.Equal("Silahkan Pilih Operator", buyer.Read(menu.Id).Single().Text)
        Assert.Contains("Anggota 3029", other.Read(0).Single().Text)
        ' A fresh handle for the same chat goes through the purchase menus again.
        Order(Fx.Chat(3028), "PLN", "20000#Rp.21,500", "P3028#Saldo : 100,000")
        ' The number and another /start are again posted together, and the order must still close.
        buyer.Post("send", "123456789028")
        other.Post("send", "/start")
        WaitForClosedOrder("3028")
    End Sub

    <Fact>
    Public Sub KembaliRemovesTheMenu()
        Dim chat = Fx.Chat(3024)
        Dim menu = chat.Ask("E-COMMERCE")
        ' The test then polls until the E-COMMERCE menu message is flagged Deleted.
        chat.Press("KEMBALI", 0)
        BotFixture.WaitFor(Function() chat.Read(0).Single(Function(r) r.Id = menu.Id).Deleted)
    End Sub
End Class
