' Holds the shared state and data helpers behind a Telegram banking bot: reply keyboards for its
' menus, per-user purchase progress kept in the Telegram_Prepaid table, a signed XML top-up
' request sent over HTTP, and the bookkeeping rows written after a purchase. Save_PulsaOP opens a
' pending purchase row for a UID with Status 0. The other Save_* methods fill that row step by
' step, CEK_Steps reads it back, and Save_Status closes it or DELETE_UsucessTrx removes it. Topup
' posts the order and passes the loaded reply on to GET_Result. Ledger rows are written in the
' order GET_NUM, INS_NUM, UPDATE_TBS_Transaksi, and those three share the TBSTrx field.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Telegram.Bot
Imports Telegram.Bot.Types.Enums
Imports Telegram.Bot.Types
Imports Telegram.Bot.Types.ReplyMarkups
Imports System.IO
Imports System.Reflection
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Net
Imports System.Xml

Partial Module Telegrams
#Region "TELEGRAM PARAMETER"
    ''' <summary>
    ''' Module fields are shared by every caller, so each field here holds one value at a time no
    ''' matter which chat is being served.
    ''' </summary>
    Dim BOT As TelegramBotClient
    Dim msgid As Integer
    Dim Wellcome As String
    Dim signature As String
    Dim Result As String
#End Region

    ''' <summary>
    ''' Each inner array is one keyboard row. This main menu therefore shows two buttons, then one,
    ''' then two, then two.
    ''' </summary>
    Public RKM_Default As New ReplyKeyboardMarkup(New KeyboardButton()() {New KeyboardButton() {"TABUNGAN", "DEPOSITO"}, New KeyboardButton() {"TABUNGAN BERJANGKA"}, New KeyboardButton() {"KREDIT", "RC/GIRO"}, New KeyboardButton() {"INFO SAYA", "RESTART"}})
    Public RKM_Tabungan As New ReplyKeyboardMarkup(New KeyboardButton()() {New KeyboardButton() {"SALDO TABUNGAN"}, New KeyboardButton() {"MUTASI TABUNGAN"}, New KeyboardButton() {"MUTASI BULAN LALU"}, New KeyboardButton() {"KEMBALI"}})
    Public RKM_TBJ As New ReplyKeyboardMarkup(New KeyboardButton()() {New KeyboardButton() {"SALDO DEPOSITO"}, New KeyboardButton() {"BUNGA DEPOSITO"}, New KeyboardButton() {"KEMBALI"}})
    Public RKM_TBB As New ReplyKeyboardMarkup(New KeyboardButton()() {New KeyboardButton() {"SALDO TAB. BERJANGKA"}, New KeyboardButton() {"MUTASI TAB. BERJANGKA"}, New KeyboardButton() {"KEMBALI"}})
    Public RKM_RC As New ReplyKeyboardMarkup(New KeyboardButton()() {New KeyboardButton() {"SALDO RC/GIRO"}, New KeyboardButton() {"MUTASI RC/GIRO"}, New KeyboardButton() {"MUTASI RC/GIRO BULAN LALU"}, New KeyboardButton() {"KEMBALI"}})
    Public RKM_Kredit As New ReplyKeyboardMarkup(New KeyboardButton()() {New KeyboardButton() {"SALDO PINJAMAN"}, New KeyboardButton() {"MUTASI PINJAMAN"}, New KeyboardButton() {"TAGIHAN"}, New KeyboardButton() {"KEMBALI"}})
    Public RKM_Register As New ReplyKeyboardMarkup(New KeyboardButton()() {New KeyboardButton() {"LOGIN"}, New KeyboardButton() {"DAFTAR"}})
    ''' <summary>
    ''' This field is declared without a value and is not assigned anywhere in this module.
    ''' </summary>
    Public IRKM_ECommerce As InlineKeyboardMarkup
    Public RKM_ECommerce As New ReplyKeyboardMarkup(New KeyboardButton()() {New KeyboardButton() {"BELI"}, New KeyboardButton() {"BAYAR"}, New KeyboardButton() {"KEMBALI"}})

    Dim uid As String = Nothing
    Dim msg As String = Nothing
    ''' <summary>
    ''' The path is fixed once, when the module is first used, relative to the running executable's
    ''' folder.
    ''' </summary>
    Dim LogFile As String = Application.StartupPath & "\ErrorLog.txt"

    Dim SexLogin As String = ""
    Dim IDLogin As String = ""
    Dim NamaLogin As String = ""
    Dim AlamatLogin As String = ""
    Dim IdentitasLogin As String = ""
    Dim PhoneLogin As String = ""
    Dim RegisteringID As String = Nothing
    ''' <summary>
    ''' The text is built once, when the module initializes, so a later change to the Naper setting
    ''' is not picked up.
    ''' </summary>
    Dim Expired_Message As String = "Oops.. Terjadi Kesalahan pada server" & vbNewLine &
                                        "Silahkan hubungi" & vbNewLine &
                                        My.Settings.Naper & vbNewLine &
                                      "untuk info lebih lanjut"
    Dim Registering As Boolean = False
    Dim status As String = ""
    Dim message As String = ""
    Dim tr_id As String = ""
    Dim balance As String = ""
    Dim sn As String = ""
    Dim sn2 As String = ""
    Dim response_code As String = ""
    Dim doc As XmlDocument
    Dim InquiryResult As DataTable
    Dim PaymentResponse As String
    Private CekCount As Integer
    ''' <summary>
    ''' Appends one line to the error log file. If the write itself fails, a modal message box
    ''' reports the failure and the exception is not passed on.
    ''' </summary>
    Public Sub Logging(Text As String)
        Try
            File.AppendAllText(LogFile, Text & Environment.NewLine)
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Polling errors go only to the debug output. They are not written to the error log, and the
    ''' returned completed task lets the caller continue.
    ''' </summary>
    Private Function HandleErrorAsync(botClient As ITelegramBotClient, exception As Exception, cancellationToken As CancellationToken) As Task
        Debug.WriteLine(exception.ToString)
        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Pairs the label and callback data at the same index and puts each button on its own row. For
    ''' example, labels {"A","B"} give rows [[A],[B]]. stringArray2 must be at least as long as
    ''' stringArray. An empty array produces zero rows.
    ''' </summary>
    Private Function GetInlineKeyboard(stringArray() As String, stringArray2() As String) As InlineKeyboardButton()()
        Dim rows(stringArray.Length - 1)() As InlineKeyboardButton
        Dim group(stringArray.Length - 1) As InlineKeyboardButton

        For i = 0 To stringArray.Length - 1
            group(i) = InlineKeyboardButton.WithCallbackData(stringArray(i), stringArray2(i))
        Next

        ' Each pass moves the first remaining button into a row and drops it from group, so the
        ' buttons keep their input order.
        For i = 1 To stringArray.Length
            rows(i - 1) = group.Take(1).ToArray
            group = group.Skip(1).ToArray
        Next

        Return rows
    End Function

    Private dtResponse As DataTable
    Private dtResponsePrepaid As DataTable

    ''' <summary>
    ''' Removes every pending (Status 0) purchase row for the UID, which discards a purchase that
    ''' was started but not finished.
    ''' </summary>
    Private Sub DELETE_UsucessTrx(UID As String)
        Dim Cmd As New SqlCommand
        With Cmd
            .Connection = SQL_Conn.Open
            .CommandText = "DELETE FROM Telegram_Prepaid WHERE UID=@UID AND Status=0"
            .Parameters.AddWithValue("@UID", UID)
            .ExecuteNonQuery()
        End With
    End Sub

    ''' <summary>
    ''' Starts a pending purchase row for the UID. The later Save_* updates match on UID and Status
    ''' 0, so they change every pending row the UID still has.
    ''' </summary>
    Private Sub Save_PulsaOP(UID As String, PulsaOP As String, Steps As String)
        Dim Cmd As New SqlCommand
        With Cmd
            .Connection = SQL_Conn.Open
            .CommandText = "INSERT INTO Telegram_Prepaid (Tanggal,UID,PulsaOP,Status,Steps) " &
                                   "VALUES (@Tanggal,@UID,@PulsaOP,0,@Steps)"
            ' Tanggal is stored as the culture-formatted text of the current time, not as a date
            ' value.
            .Parameters.AddWithValue("@Tanggal", CStr(Date.Now))
            .Parameters.AddWithValue("@UID", UID)
            .Parameters.AddWithValue("@PulsaOP", PulsaOP)
            .Parameters.AddWithValue("@Steps", Steps)

            .ExecuteNonQuery()
        End With
    End Sub

    ''' <summary>
    ''' Records the chosen nominal value, the selling price Harga and the cost HPP on the pending
    ''' row, and advances its Steps marker.
    ''' </summary>
    Private Sub Save_Nominal(UID As String, Nominal As String, Harga As Double, Steps As String, HPP As Double)
        Dim Cmd As New SqlCommand
        With Cmd
            .Connection = SQL_Conn.Open
            .CommandText = "UPDATE Telegram_Prepaid SET Nominal=@Nominal,Harga=@Harga,Steps=@Steps,HPP=@HPP " &
                                   "WHERE UID=@UID AND Status=0 "
            .Parameters.AddWithValue("@Nominal", Nominal)
            .Parameters.AddWithValue("@Harga", Harga)
            .Parameters.AddWithValue("@Steps", Steps)
            .Parameters.AddWithValue("@HPP", HPP)
            .Parameters.AddWithValue("@UID", UID)

            .ExecuteNonQuery()
        End With
    End Sub

    ''' <summary>
    ''' Stores the paying TBS account and its balance at this step. The balance is read back later
    ''' through CEK_Steps("All").
    ''' </summary>
    Private Sub Save_TBSRek(UID As String, TBS_Rek As String, Steps As String, Saldo As Double)
        Dim Cmd As New SqlCommand
        With Cmd
            .Connection = SQL_Conn.Open
            .CommandText = "UPDATE Telegram_Prepaid SET TBS_Rek=@TBS_Rek,Steps=@Steps,SaldoTBS=@SaldoTBS " &
                                   "WHERE UID=@UID AND Status=0 "
            .Parameters.AddWithValue("@TBS_Rek", TBS_Rek)
            .Parameters.AddWithValue("@Steps", Steps)
            .Parameters.AddWithValue("@SaldoTBS", Saldo)
            .Parameters.AddWithValue("@UID", UID)

            .ExecuteNonQuery()
        End With
    End Sub

    Private Sub Save_IDPel(UID As String, IDPEL As String, Steps As String, Kode As String)
        Dim Cmd As New SqlCommand
        With Cmd
            .Connection = SQL_Conn.Open
            .CommandText = "UPDATE Telegram_Prepaid SET IDPEL=@IDPEL,Kode=@Kode,Steps=@Steps " &
                                   "WHERE UID=@UID AND Status=0 "
            .Parameters.AddWithValue("@IDPEL", IDPEL)
            .Parameters.AddWithValue("@Kode", Kode)
            .Parameters.AddWithValue("@Steps", Steps)
            .Parameters.AddWithValue("@UID", UID)

            .ExecuteNonQuery()
        End With
    End Sub

    ''' <summary>
    ''' Marks the pending row as done. After this, CEK_Steps and the Save_* updates no longer see
    ''' it.
    ''' </summary>
    Private Sub Save_Status(UID As String)
        Dim Cmd As New SqlCommand
        With Cmd
            .Connection = SQL_Conn.Open
            .CommandText = "UPDATE Telegram_Prepaid SET Status=1 " &
                                   "WHERE UID=@UID AND Status=0 "
            .Parameters.AddWithValue("@UID", UID)

            .ExecuteNonQuery()
        End With
    End Sub

    ''' <summary>
    ''' The function has no declared return type, so it returns Object. "Steps" returns the current
    ''' step. "All" returns nine columns joined by '#' in the order Steps, PulsaOP, Nominal, IDPEL,
    ''' Harga, TBS_Rek, Tanggal, HPP, SaldoTBS. With no pending row, or any other ValuetoRead value,
    ''' it returns Nothing.
    ''' </summary>
    Private Function CEK_Steps(UID As String, ValuetoRead As String)
        Dim Cmd As New SqlCommand
        Dim Reader As SqlDataReader
        With Cmd
            .Connection = SQL_Conn.Open
            .CommandText = "SELECT * FROM Telegram_Prepaid WHERE UID=@UID AND Status=0"
            .Parameters.AddWithValue("@UID", UID)
            Reader = Cmd.ExecuteReader
            Using Reader
                While Reader.Read
                    If Reader.HasRows Then
                        If ValuetoRead = "Steps" Then
                            ' Returning inside the loop reads only the first pending row, even if
                            ' the UID has several.
                            Return Reader("Steps")
                        ElseIf ValuetoRead = "All" Then
                            Return Reader("Steps") & "#" & Reader("PulsaOP") & "#" & Reader("Nominal") & "#" & Reader("IDPEL") & "#" & Reader("Harga") & "#" & Reader("TBS_Rek") & "#" & Reader("Tanggal") & "#" & Reader("HPP") & "#" & Reader("SaldoTBS")
                        End If
                    Else
                        Return ""
                    End If
                End While
            End Using
        End With
        Return Nothing
    End Function

    ''' <summary>
    ''' Gives the MD5 digest as 32 lowercase hex characters. "x2" writes each byte as two digits, so
    ''' byte 10 becomes "0a".
    ''' </summary>
    Private Function GetMd5Hash(md5Hash As MD5, input As String) As String
        Dim data As Byte() = md5Hash.ComputeHash(Encoding.UTF8.GetBytes(input))
        Dim sBuilder As StringBuilder = New StringBuilder()
        For i As Integer = 0 To data.Length - 1
            sBuilder.Append(data(i).ToString("x2"))
        Next
        Return sBuilder.ToString()
    End Function

    ''' <summary>
    ''' Signs the request with the MD5 of username, pass and ref_id joined together, then posts the
    ''' XML order. It returns the module-level Result, which this method assigns only in its failure
    ''' path.
    ''' </summary>
    Private Function Topup(ref_id As String, Number As String, Kode As String, PulsaOP As String, Harga As Double, HPP As Double, TBSRek As String, Saldo As Double)
        Using md5Hash As MD5 = MD5.Create()
            signature = GetMd5Hash(md5Hash, username & pass & ref_id)
        End Using
        Dim Str As String = "<?xml version=""1.0""?>" & vbNewLine &
                                       "<mp>" & vbNewLine &
                                       "<commands>topup</commands>" & vbNewLine &
                                       "<username>" & username & "</username>" & vbNewLine &
                                       "<ref_id>" & ref_id & "</ref_id>" & vbNewLine &
                                       "<hp>" & System.Security.SecurityElement.Escape(Number) & "</hp>" & vbNewLine &
                                       "<pulsa_code>" & Kode & "</pulsa_code>" & vbNewLine &
                                       "<sign>" & signature & "</sign>" & vbNewLine &
                                       "</mp>"

        ' Clearing doc first keeps a response from an earlier call from being reported by the
        ' catch block below.
        doc = Nothing
        Try
            Dim req As HttpWebRequest = WebRequest.Create(URL)
            Dim byteArray As Byte() = Encoding.ASCII.GetBytes(Str)

            req.Method = "POST"
            req.ContentType = "application/xml"
            req.ContentLength = byteArray.Length
            ' The request gives up after 30 seconds. A timeout raises an exception, which the
            ' catch block handles.
            req.Timeout = 30000

            Using dataStream As Stream = req.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using

            Using res As HttpWebResponse = req.GetResponse()

                doc = New XmlDocument()
                Dim xmlReader As New XmlTextReader(res.GetResponseStream())
                ' With no resolver, the reader does not fetch external DTDs or entities named in
                ' the reply.
                xmlReader.XmlResolver = Nothing
                doc.Load(xmlReader)
            End Using

            ' Wait blocks this thread until GET_Result finishes. An exception from it is wrapped
            ' and then handled by the catch below.
            GET_Result("Topup", ref_id, PulsaOP, Number, Harga, HPP, Kode, TBSRek, Saldo).Wait()
        Catch ex As Exception
            ' This runs for any failure, including one inside GET_Result. If this request loaded no
            ' response, doc is Nothing and the result is "KONEKSI ERROR".
            Try
                Result = doc.InnerText
            Catch ex2 As Exception
                Result = "KONEKSI ERROR"
            End Try
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Writes the provider reply fields (status, message, sn, balance, tr_id) from the module
    ''' state, so those fields must be set before this is called. "SAVE" inserts a new row, and any
    ''' other value updates the row with the same Ref_ID.
    ''' </summary>
    Private Sub SAVE_Trx(SaveTipe As String, ReffID As String, Number As String, Kode As String)
        Dim Cmd As New SqlCommand
        With Cmd
            .Connection = SQL_Conn.Open
            .Parameters.AddWithValue("@Ref_ID", ReffID)
            .Parameters.AddWithValue("@Tujuan", Number)
            .Parameters.AddWithValue("@Code", Kode)
            .Parameters.AddWithValue("@Status", status)
            .Parameters.AddWithValue("@Message", message)
            .Parameters.AddWithValue("@SN", sn)
            .Parameters.AddWithValue("@Balance", balance)
            .Parameters.AddWithValue("@tr_id", tr_id)
            ' Tgl_Trx is used only by the insert, so an update keeps the original date.
            .Parameters.AddWithValue("@Tgl_Trx", Date.Today.Date)
            .Parameters.AddWithValue("@Pay_Tipe", "Prepaid")

            If SaveTipe = "SAVE" Then
                .CommandText = "INSERT INTO MoPulPrepaid (Ref_ID,Tujuan,Code,Status,Message,SN,Balance,tr_id,Tgl_Trx,Pay_Tipe) " &
                        "Values (@Ref_ID,@Tujuan,@Code,@Status,@Message,@SN,@Balance,@tr_id,@Tgl_Trx,@Pay_Tipe)"
            Else
                .CommandText = "UPDATE MoPulPrepaid SET " &
                                        "Tujuan=@Tujuan,Code=@Code,Status=@Status,Message=@Message,SN=@SN,Balance=@Balance,tr_id=@tr_id " &
                                        "WHERE Ref_ID=@Ref_ID"
            End If
            .ExecuteNonQuery()
        End With
    End Sub

    ''' <summary>
    ''' The insert gives no column list, so the ten values must match the table's column order.
    ''' No_Trx comes from the module field tr_id. Failures are logged and not rethrown.
    ''' </summary>
    Public Sub INSERT_Transaksi(HPP As Double, Harga As Double, Laba As Double, Kode As String, TBSRek As String, TBSTrx As String)
        Try
            Dim Cmd As New SqlCommand
            With Cmd
                .Connection = SQL_Conn.Open
                .Parameters.AddWithValue("@No_Trx", tr_id)
                .Parameters.AddWithValue("@Tgl", Date.Today.Date)
                .Parameters.AddWithValue("@Tipe", "Tabungan")
                .Parameters.AddWithValue("@Kode", Kode)
                .Parameters.AddWithValue("@HPP", HPP)
                .Parameters.AddWithValue("@Harga", Harga)
                .Parameters.AddWithValue("@Laba", Laba)
                .Parameters.AddWithValue("@CaraBayar", "Tabungan")
                .Parameters.AddWithValue("@TBS_Rek", TBSRek)
                .Parameters.AddWithValue("@TBS_Trx", TBSTrx)
                .CommandText = "INSERT INTO MoPul_Transaksi VALUES (" &
                                                "@No_Trx," &
                                                "@Tgl," &
                                                "@Tipe," &
                                                "@Kode," &
                                                "@HPP," &
                                                "@Harga," &
                                                "@Laba," &
                                                "@CaraBayar," &
                                                "@TBS_Rek," &
                                                "@TBS_Trx)"
                .ExecuteNonQuery()
            End With
        Catch ex As Exception
            Logging(Now.ToString & ": ERROR INSERT_Transaksi " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the next ledger number as "TT" plus yyMMdd plus a five-digit counter, and stores it
    ''' in TBSTrx. For example, if today's highest number ends in 00042, the result ends in 00043.
    ''' With no row for today, the counter starts at 00001.
    ''' </summary>
    Private Sub GET_NUM()
        Dim digits As Integer
        Dim strZeros As String
        Dim LastNumber As Integer
        Dim TempNum As String
        ' The MAX over text finds the highest number only because the counter is zero-padded to a
        ' fixed width.
        Dim GetNum As SqlCommand = New SqlCommand("SELECT MAX([No_Trx]) AS MaxID FROM TBS_Transaksi WHERE No_Trx LIKE 'TT" & Format(Today, "yyMMdd") & "%'", SQL_Conn.Open)
        Dim NumResult As Object = GetNum.ExecuteScalar
        If NumResult Is DBNull.Value Then
            LastNumber = 1
            TempNum = 1
        Else
            ' Removing the first 8 characters drops "TT" and the six date digits, which leaves
            ' only the counter.
            LastNumber = NumResult.Remove(0, 8)
            LastNumber += 1
            TempNum = LastNumber.ToString
        End If

        ' The padding brings the counter to five digits. For example, 43 has 2 digits and gets
        ' "000".
        digits = TempNum.Length
        If digits = 1 Then
            strZeros = "0000"
        ElseIf digits = 2 Then
            strZeros = "000"
        ElseIf digits = 3 Then
            strZeros = "00"
        ElseIf digits = 4 Then
            strZeros = "0"
        ElseIf digits = 5 Then
            strZeros = ""
        End If

        TempNum = "TT" & Format(Date.Today, "yyMMdd") & strZeros & LastNumber.ToString
        TBSTrx = TempNum
    End Sub

    ''' <summary>
    ''' Inserts a row holding only the number from GET_NUM and Kas. This reserves the number so the
    ''' next GET_NUM sees it, and UPDATE_TBS_Transaksi fills in the rest of the row afterwards.
    ''' </summary>
    Public Sub INS_NUM()
        Dim Cmd As New SqlCommand

        With Cmd
            .Connection = SQL_Conn.Open
            .CommandText = "Insert Into TBS_Transaksi (No_Trx,Kas_ID) " _
            & "VALUES(@No_Trx,@Kas_ID)"
            .Parameters.Clear()
            .Parameters.AddWithValue("@No_Trx", TBSTrx)
            .Parameters.AddWithValue("@Kas_ID", Kas)
            Try
                .ExecuteNonQuery()
            Catch ex As Exception
                Logging(Now.ToString & ": ERROR INS_NUM " & TBSTrx & " " & ex.Message)
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Completes the row created by INS_NUM for TBSTrx as a debit of Harga with code 5001 and the
    ''' given resulting balance. If no such row exists, nothing changes.
    ''' </summary>
    Public Sub UPDATE_TBS_Transaksi(TBSRek As String, Harga As Double, Saldo As Double)
        Dim Cmd As New SqlCommand

        With Cmd
            .Connection = SQL_Conn.Open
            .Parameters.AddWithValue("@No_Trx", TBSTrx)
            .Parameters.AddWithValue("@No_Rek", TBSRek)
            .Parameters.AddWithValue("@Tgl_Trx", Today.Date)
            .Parameters.AddWithValue("@Kode_Trx", "5001")
            .Parameters.AddWithValue("@Debet", Harga)
            .Parameters.AddWithValue("@Kredit", 0)
            .Parameters.AddWithValue("@Saldo", Saldo)
            .Parameters.AddWithValue("@Keterangan", "Telegram E-Comerce")
            .Parameters.AddWithValue("@Jurnal_ID", "Auto")
            .Parameters.AddWithValue("@User_ID", "Self")
            .CommandText = "UPDATE TBS_Transaksi SET " _
                & "No_Trx=@No_Trx,No_Rek=@No_Rek,Tgl_Trx=@Tgl_Trx,Kode_Trx=@Kode_trx,Debet=@Debet," _
                & "Kredit=@Kredit,Saldo=@Saldo,Keterangan=@Keterangan," _
                & "Jurnal_ID=@Jurnal_ID,User_ID=@User_ID " _
                & "WHERE No_Trx=@No_Trx"
        End With
        Try
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            Logging(Now.ToString & ": ERROR Update Transaksi " & TBSTrx & " " & ex.Message)
        End Try
    End Sub


#Region "PAYMENT NEW"
    ''' <summary>
    ''' TBSTrx is set by GET_NUM and read by INS_NUM and UPDATE_TBS_Transaksi. Harga and HPP are
    ''' hidden inside every method here that has parameters with the same names.
    ''' </summary>
    Private TBSTrx As String
    Private Harga As Double
    Private HPP As Double
#End Region

End Module
