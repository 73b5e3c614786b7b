Imports Fungsi = ZenraVia.Fungsi

''' <summary>
''' xUnit hands this class the one BotFixture shared by the "bot" collection through the
''' constructor.
''' </summary>
<Collection("bot")>
Public Class MemberInfoTests
    Private ReadOnly Fx As BotFixture
    Private Shared ReadOnly Today As Date = Date.Today
    ''' <summary>
    ''' Taken from the program's own date helper, so the expected periods use the same first day the
    ''' bot computes.
    ''' </summary>
    Private Shared ReadOnly LastMonth As Date = Fungsi.GetFirstDayOfLastMonth()

    Public Sub New(fx As BotFixture)
        Me.Fx = fx
    End Sub

    ''' <summary>Member 3004 has no account of any kind.</summary>
    Private Function NoAccount(menu As String) As String
        ' No test inserts any account for 3004, so each account menu gives its no-account answer.
        Return Fx.Chat(3004).Ask(menu).Text
    End Function

    <Fact>
    Public Sub InfoSaya()
        Dim reply = Fx.Chat(3004).Ask("INFO SAYA")
        ' The card is built from the fixture's row for 3004: name, address, identity and phone
        ' "08" & id.
        Assert.Contains("ID Nasabah    : 3004" & vbCrLf & "Nama          : Anggota 3004" & vbCrLf & "Alamat        : Jl. Uji 3004" & vbCrLf & "No. Identitas : ID3004" & vbCrLf & "Phone         : 083004", reply.Text)
        Assert.Equal("TABUNGAN", reply.Buttons(0))
    End Sub

    ''' <summary>
    ''' Each menu answers with a keyboard whose first button is given here; KEMBALI goes back to the
    ''' keyboard that starts with TABUNGAN.
    ''' </summary>
    <Theory>
    <InlineData("TABUNGAN", "SALDO TABUNGAN")>
    <InlineData("DEPOSITO", "SALDO DEPOSITO")>
    <InlineData("TABUNGAN BERJANGKA", "SALDO TAB. BERJANGKA")>
    <InlineData("RC/GIRO", "SALDO RC/GIRO")>
    <InlineData("KREDIT", "SALDO PINJAMAN")>
    <InlineData("KEMBALI", "TABUNGAN")>
    Public Sub MenusOpenTheirKeyboards(menu As String, firstButton As String)
        Dim reply = Fx.Chat(3004).Ask(menu)
        Assert.Equal("Silahkan pilih menu", reply.Text)
        Assert.Equal(firstButton, reply.Buttons(0))
    End Sub

    <Fact>
    Public Sub OtherMenuIsNotYetAvailable()
        Assert.Equal("Oops menu belum tersedia", NoAccount("LAIN LAIN"))
    End Sub

    <Fact>
    Public Sub ExpiredAnswersEveryMemberMenuWithTheNotice()
        ' Expired is shared program state, so it is reset in Finally for the later tests in the
        ' collection; the notice carries the Naper name "BPR Uji" set by the fixture.
        Global.ZenraVia.Public_Var.Expired = True
        Try
            Dim reply = Fx.Chat(3005).Ask("SALDO TABUNGAN")
            Assert.StartsWith("Oops.. Terjadi Kesalahan pada server", reply.Text)
            Assert.Contains("BPR Uji", reply.Text)
            Assert.Equal("TABUNGAN", reply.Buttons(0))
        Finally
            Global.ZenraVia.Public_Var.Expired = False
        End Try
    End Sub

    Private Sub Savings(account As String, owner As String, ParamArray rows()() As Object)
        Fx.Exec("INSERT INTO TBS_Nasabah VALUES (@p0,@p1,'Umum',3.5)", account, owner)
        For Each row In rows
            Fx.Exec("INSERT INTO TBS_Transaksi (No_Trx,No_Rek,Tgl_Trx,Kode_Trx,Debet,Kredit,Saldo) VALUES (@p0,@p1,@p2,@p3,@p4,@p5,@p6)", {row(0), account}.Concat(row.Skip(1)).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub SaldoTabunganSendsOneMessagePerAccount()
        ' T3006A ends at 1,500,000 less 250,000 = 1,250,000, the balance expected; T3006B has no
        ' rows and is expected at 0.
        Savings("T3006A", "3006", {"A1", Today, "1001", 0, 1500000, 1500000}, {"A2", Today, "2001", 250000, 0, 1250000})
        Savings("T3006B", "3006")
        Dim replies = Fx.Chat(3006).Say("SALDO TABUNGAN", 2)
        Assert.Contains("Rekening   : T3006A", replies(0).Text)
        Assert.Contains("Suku Bunga : 3.50%" & vbCrLf & " Saldo      : 1,250,000```", replies(0).Text)
        Assert.Contains(" Saldo      : 0```", replies(1).Text)
        Assert.Equal("SALDO TABUNGAN", replies(0).Buttons(0))
        ' 3004 is registered with no savings; 9004 is not in TBLNasabah at all.
        Assert.Equal("Oops, Anda belum mempunyai Rekening Tabungan", NoAccount("SALDO TABUNGAN"))
        Assert.StartsWith("Oops, Anda belum Terdaftar.", Fx.Chat(9004).Ask("SALDO TABUNGAN").Text)
    End Sub

    <Fact>
    Public Sub MutasiTabunganListsThisMonthNewestFirst()
        ' B1 falls before this month and is left out; of today's rows only B4 (code 2001) is
        ' expected, and amounts show in thousands, 1,305,000 as "1,305".
        Savings("T3008", "3008", {"B1", LastMonth, "1001", 0, 1000000, 1000000}, {"B2", Fungsi.GetFirstDayOfMonth(), "1001", 0, 500000, 1500000},
                {"B3", Today, "1002", 0, 5000, 1505000}, {"B4", Today, "2001", 200000, 0, 1305000})
        Dim text = Fx.Chat(3008).Ask("MUTASI TABUNGAN").Text
        ' The period runs from the first of this month to today, the second date indented on its
        ' own line.
        Assert.Contains(" Periode  : " & Format(Fungsi.GetFirstDayOfMonth(), "dd.MM.yyyy") & vbNewLine & "            " & Format(Today, "dd.MM.yyyy"), text)
        Assert.EndsWith("---" & vbNewLine & Format(Today, "dd.MM") & " D      200     1,305" & vbNewLine &
                        Format(Fungsi.GetFirstDayOfMonth(), "dd.MM") & " K      500     1,500" & vbNewLine & "```", text)
    End Sub

    <Fact>
    Public Sub MutasiBulanLaluListsLastMonthUnderItsPeriod()
        ' Only C1 falls in last month; C2, dated today, is expected to be left out.
        Savings("T3009", "3009", {"C1", LastMonth, "1001", 0, 1000000, 1000000}, {"C2", Today, "1001", 0, 500000, 1500000})
        Dim text = Fx.Chat(3009).Ask("MUTASI BULAN LALU").Text
        ' Last month's period ends on its last day, taken from the program's helper.
        Assert.Contains(" Periode  : " & Format(LastMonth, "dd.MM.yyyy") & vbCrLf & "            " & Format(Fungsi.GetLastDayOfLastMonth(), "dd.MM.yyyy"), text)
        Assert.EndsWith("---" & vbCrLf & Format(LastMonth, "dd.MM") & " K    1,000     1,000" & vbCrLf & "```", text)
    End Sub

    <Fact>
    Public Sub SaldoDeposito()
        ' Fixed open and due dates are expected back as dd-MM-yyyy, and the 6.25 rate with two
        ' decimals.
        Fx.Exec("INSERT INTO TBJ_Nasabah_Q VALUES ('D3010','3010','Anggota 3010',6.25,@p0,@p1,50000000)", New Date(2026, 6, 1), New Date(2027, 6, 1))
        Dim reply = Fx.Chat(3010).Ask("SALDO DEPOSITO")
        Assert.Contains("Suku Bunga : 6.25%" & vbNewLine & " Tg. Buka   : 01-06-2026" & vbNewLine & " J.Tempo    : 01-06-2027" & vbNewLine & " Saldo      : 50,000,000", reply.Text)
        Assert.Equal("SALDO DEPOSITO", reply.Buttons(0))
        Assert.Equal("Oops, Anda belum mempunyai Rekening Deposito", NoAccount("SALDO DEPOSITO"))
    End Sub

    <Fact>
    Public Sub BungaDepositoListsInterestNewestFirst()
        ' @p0 fills both dates with today; only the interest rows below matter.
        Fx.Exec("INSERT INTO TBJ_Nasabah_Q VALUES ('D3011','3011','Anggota 3011',6,@p0,@p0,10000000)", Today)
        Fx.Exec("INSERT INTO TBJ_Bunga_Auto VALUES ('E1','D3011',@p0,50000,10000)", LastMonth)
        ' E2's 1,234,567 is expected as "1,235" in thousands and its NULL second amount as 0; E1
        ' gives 50 and 10, listed after E2.
        Fx.Exec("INSERT INTO TBJ_Bunga_Auto VALUES ('E2','D3011',@p0,1234567,NULL)", Today)
        Dim text = Fx.Chat(3011).Ask("BUNGA DEPOSITO").Text
        Assert.EndsWith("---" & vbNewLine & Format(Today, "dd.MM.yy") & "    1,235        0" & vbNewLine &
                        Format(LastMonth, "dd.MM.yy") & "       50       10" & vbNewLine & "```", text)
    End Sub

    <Fact>
    Public Sub SaldoTabunganBerjangka()
        Fx.Exec("INSERT INTO TBB_Nasabah_Q VALUES ('B3012','3012','Anggota 3012','Berjangka',5.5,@p0,@p1,200000,2400000)", New Date(2026, 1, 10), New Date(2027, 1, 10))
        Dim reply = Fx.Chat(3012).Ask("SALDO TAB. BERJANGKA")
        Assert.Contains("Tg. Buka   : 10-01-2026" & vbNewLine & " J.Tempo    : 10-01-2027" & vbNewLine & " Premi      : 200,000" & vbNewLine & " Saldo      : 2,400,000", reply.Text)
        Assert.Equal("SALDO TAB. BERJANGKA", reply.Buttons(0))
        Assert.Equal("Oops, Anda belum mempunyai Rekening Tabungan Berjangka", NoAccount("SALDO TAB. BERJANGKA"))
    End Sub

    <Fact>
    Public Sub MutasiTabunganBerjangkaListsTheWholeHistory()
        ' F1, a year old, is still expected in the list; F2, with code 1002, is not.
        Fx.Exec("INSERT INTO TBB_Nasabah_Q VALUES ('B3013','3013','Anggota 3013','Berjangka',5.5,@p0,@p0,200000,400000)", Today)
        Fx.Exec("INSERT INTO TBB_Transaksi VALUES ('F1','B3013',@p0,'1001',0,200000,200000)", Today.AddYears(-1))
        Fx.Exec("INSERT INTO TBB_Transaksi VALUES ('F2','B3013',@p0,'1002',0,1000,201000)", Today)
        Fx.Exec("INSERT INTO TBB_Transaksi VALUES ('F3','B3013',@p0,'1001',0,200000,400000)", Today)
        Dim text = Fx.Chat(3013).Ask("MUTASI TAB. BERJANGKA").Text
        Assert.EndsWith("---" & vbCrLf & Format(Today, "dd.MM.yy") & " K    200      400" & vbCrLf &
                        Format(Today.AddYears(-1), "dd.MM.yy") & " K    200      200" & vbCrLf & "```", text)
    End Sub

    ''' <summary>
    ''' Each account gets a 50,000,000 limit, rates 12 and 2, both dates 1 March 2026, the active
    ''' flag, and two debits: 10,000,000 last month and 2,500,000 today, running to 12,500,000.
    ''' </summary>
    Private Sub Giro(account As String, owner As String, Optional active As Integer = 1)
        Fx.Exec("INSERT INTO KRK_Nasabah_Q VALUES (@p0,@p1,'Anggota',50000000,12,2,@p2,@p2,12500000,@p3)", account, owner, New Date(2026, 3, 1), active)
        Fx.Exec("INSERT INTO KRK_Transaksi VALUES (@p0,@p1,@p2,'3001',10000000,0,10000000)", account & "-1", account, LastMonth)
        Fx.Exec("INSERT INTO KRK_Transaksi VALUES (@p0,@p1,@p2,'3001',2500000,0,12500000)", account & "-2", account, Today)
    End Sub

    <Fact>
    Public Sub SaldoRcGiroShowsTheRemainingLimitOfActiveAccounts()
        Giro("G3014A", "3014")
        ' The inactive account must not appear, or Ask would get a second reply.
        Giro("G3014B", "3014", 0)
        Dim reply = Fx.Chat(3014).Ask("SALDO RC/GIRO")
        Assert.Contains("Rekening      : G3014A", reply.Text)
        Assert.Contains("Bunga Kredit  : 12.00%" & vbNewLine & " Bunga Giro    : 2.00%", reply.Text)
        ' The remaining limit is 50,000,000 less the 12,500,000 balance: 37,500,000.
        Assert.Contains("Saldo         : 12,500,000" & vbNewLine & " Sisa Limit    : 37,500,000", reply.Text)
        Assert.Equal("SALDO RC/GIRO", reply.Buttons(0))
        Assert.Equal("Oops, Anda belum mempunyai Rekening Pinjaman", NoAccount("SALDO RC/GIRO"))
    End Sub

    <Fact>
    Public Sub MutasiRcGiroListsThisMonth()
        Giro("G3015", "3015")
        ' Also where dates are written day first.
        For Each culture In {Globalization.CultureInfo.InvariantCulture, New Globalization.CultureInfo("en-GB")}
            ' Sets the default culture for threads that have none of their own; Finally clears it
            ' so later tests run without it.
            Globalization.CultureInfo.DefaultThreadCurrentCulture = culture
            Try
                Dim text = Fx.Chat(3015).Ask("MUTASI RC/GIRO").Text
                ' Only today's 2,500,000 debit falls this month, shown in thousands as "2,500"
                ' with balance "12,500".
                Assert.EndsWith("---" & vbNewLine & Format(Today, "dd.MM") & " D    2,500    12,500" & vbNewLine & "```", text)
            Finally
                Globalization.CultureInfo.DefaultThreadCurrentCulture = Nothing
            End Try
        Next
    End Sub

    <Fact>
    Public Sub MutasiRcGiroBulanLaluListsLastMonthUnderItsPeriod()
        Giro("G3016", "3016")
        Dim text = Fx.Chat(3016).Ask("MUTASI RC/GIRO BULAN LALU").Text
        Assert.Contains(" Periode  : " & Format(LastMonth, "dd.MM.yyyy") & vbCrLf & "            " & Format(Fungsi.GetLastDayOfLastMonth(), "dd.MM.yyyy"), text)
        ' Only last month's 10,000,000 debit is expected, with balance 10,000.
        Assert.EndsWith("---" & vbCrLf & Format(LastMonth, "dd.MM") & " D   10,000    10,000" & vbCrLf & "```", text)
    End Sub

    Private Sub Loan(account As String, owner As String, sisa As Double)
        ' Every loan row gets the same fixed values, 12,000,000 and 1.5 "Flat"; only the last
        ' column, sisa, which the bot shows as Saldo, varies.
        Fx.Exec("INSERT INTO Piutang_B_Nasabah_Q VALUES (@p0,@p1,'Anggota',12000000,1.5,'Flat',@p2)", account, owner, sisa)
    End Sub

    <Fact>
    Public Sub SaldoPinjamanShowsLoansAbove1000()
        Loan("L3017A", "3017", 8000000)
        ' 1000 is not above 1000, so L3017B is left out and Ask gets one reply.
        Loan("L3017B", "3017", 1000)
        Dim reply = Fx.Chat(3017).Ask("SALDO PINJAMAN")
        Assert.Contains("Rekening      : L3017A", reply.Text)
        Assert.Contains("Suku Bunga    : 1.50% Flat" & vbNewLine & " Saldo         : 8,000,000", reply.Text)
        Assert.Equal("SALDO PINJAMAN", reply.Buttons(0))
        Assert.Equal("Oops, Anda belum mempunyai Rekening Pinjaman", NoAccount("SALDO PINJAMAN"))
    End Sub

    <Fact>
    Public Sub MutasiPinjamanListsInstalmentsNewestFirst()
        Loan("L3018", "3018", 8000000)
        Fx.Exec("INSERT INTO Piutang_B_Header_Q VALUES ('H1','L3018','Anggota',1,@p0,1000000,180000,0,1180000)", LastMonth)
        ' H2's 180,000 and 20,000 are expected together as "200", beside the 1,200,000 total as
        ' "1,200".
        Fx.Exec("INSERT INTO Piutang_B_Header_Q VALUES ('H2','L3018','Anggota',2,@p0,1000000,180000,20000,1200000)", Today)
        Dim text = Fx.Chat(3018).Ask("MUTASI PINJAMAN").Text
        Assert.EndsWith("---" & vbCrLf & " 2 " & Format(Today, "ddMMyy") & " 1,000   200  1,200" & vbCrLf &
                        " 1 " & Format(LastMonth, "ddMMyy") & " 1,000   180  1,180" & vbCrLf & "```", text)
    End Sub

    <Fact>
    Public Sub TagihanAddsLastPeriodsShortfallToThisBill()
        ' L3019 has a shortfall from last period, L3019B no arrears, L3019C no shortfall, and
        ' L3019D's row lacks its loan type.
        For Each account In {"L3019", "L3019B", "L3019C", "L3019D"}
            Loan(account, "3019", 8000000)
        Next
        ' L3019: 2 instalments, 1,000,000 and 180,000, a NULL penalty shown as 0, plus the 150,000
        ' shortfall below: 1,180,000 + 150,000 = 1,330,000.
        Fx.Exec("INSERT INTO PIUTANG_B_Tunggakan_Bln_2 VALUES ('L3019','Anggota',12000000,1.5,'Flat',8000000,2,1000000,180000,NULL,1180000,10)")
        Fx.Exec("INSERT INTO Piutang_B_Kurang_Sum VALUES ('L3019',150000)")
        ' L3019C has no shortfall row, so its total stays 1,180,000.
        Fx.Exec("INSERT INTO PIUTANG_B_Tunggakan_Bln_2 VALUES ('L3019C','Anggota',12000000,1.5,'Flat',8000000,1,1000000,180000,0,1180000,3)")
        Fx.Exec("INSERT INTO PIUTANG_B_Tunggakan_Bln_2 VALUES ('L3019D','Anggota',12000000,1.5,NULL,8000000,1,1000000,180000,0,1180000,3)")
        ' Two replies, for L3019 and L3019C; L3019B has no arrears row and L3019D ends in the
        ' error log.
        Dim replies = Fx.Chat(3019).Say("TAGIHAN", 2)
        Assert.Contains("Jumlah Angsuran : 2 Kali" & vbNewLine & "    Pokok           : 1,000,000" & vbNewLine & "    Bunga           : 180,000" & vbNewLine &
                        "    Denda           : 0" & vbNewLine & "    Tunggakan Lalu  : 150,000" & vbNewLine & "    Tagihan Total   : 1,330,000", replies(0).Text)
        Assert.Equal("SALDO PINJAMAN", replies(0).Buttons(0))
        Assert.Contains("Rekening        : L3019C", replies(1).Text)
        Assert.Contains("Tunggakan Lalu  : 0" & vbNewLine & "    Tagihan Total   : 1,180,000", replies(1).Text)
        ' The failed account is written to the program's error log rather than answered.
        Assert.Contains(": ERROR Cek Tagihan L3019D ", File.ReadAllText(BotFixture.LogFile))
    End Sub
End Class
