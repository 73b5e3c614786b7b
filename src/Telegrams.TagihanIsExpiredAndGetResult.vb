' Runs inside the Telegrams module and shares its state: uid names the chat user, doc holds a
' parsed XML provider reply, and status, message, sn, balance, tr_id and Result are written here
' for other code to read. CEK_Tunggakan_Pinjaman finds the user in the cached customer table,
' loads their loan accounts whose remaining balance is over 1000, and sends one arrears summary
' per account. isExpired only sends a notice when the Expired flag is set. GET_Result reads the
' reply's status and, by source and operator, saves or updates the transaction, posts the debit,
' and answers with success, pending or failure text. After any of its three branches it calls
' Save_Status.
Imports System
Imports System.Data.SqlClient

Imports Telegram.Bot
Imports Telegram.Bot.Args
Imports Telegram.Bot.Types
Imports Telegram.Bot.Types.ReplyMarkups
Imports ZenraVia.SP_Telegram

Partial Module Telegrams


    Private Async Function CEK_Tunggakan_Pinjaman() As Task
        Dim Filter As String
        Dim Query As String
        ' Keeps only cached customer rows whose TelegramID matches uid. Sorting by No_ID means the
        ' first match is the one used.
        Filter = "TelegramID='" & uid & "'"
        dvTBLNasabah = New DataView(dsTBLNasabah.Tables(0), Filter, "No_ID ASC", DataViewRowState.CurrentRows)
        ' No matching row means the user is not registered, and the register keyboard is sent
        ' instead.
        If dvTBLNasabah.Count > 0 Then
            Dim dt_Rek As New DataTable
            ' The first column of the matched row is used as No_ID, with quotes doubled. Accounts
            ' whose Sisa is 1000 or less are left out. If none remain, the user gets the "no loan
            ' account" reply.
            Query = "SELECT * FROM Piutang_B_Nasabah_Q WHERE No_ID = '" & dvTBLNasabah.Item(0).Row(0).ToString.Replace("'", "''") & "' AND Sisa>1000"
            DataTableCreate(Query, dt_Rek) : If dt_Rek.Rows.Count > 0 Then
                Dim Pesan As String
                Dim dt_Tunggakan As New DataTable
                For Each dr As DataRow In dt_Rek.Rows
                    Pesan = ""
                    ' The LEFT OUTER JOIN keeps accounts that have no earlier shortfall; TLalu is
                    ' then null. ISNULL turns a missing Pokok, Bunga_Rp or Denda into 0.
                    Query = "SELECT PIUTANG_B_Tunggakan_Bln_2.No_Rek , PIUTANG_B_Tunggakan_Bln_2.Nama_Nasabah, PIUTANG_B_Tunggakan_Bln_2.Pinjaman, PIUTANG_B_Tunggakan_Bln_2.Bunga,PIUTANG_B_Tunggakan_Bln_2.Jenis, PIUTANG_B_Tunggakan_Bln_2.Sisa, PIUTANG_B_Tunggakan_Bln_2.Bulan,ISNULL( PIUTANG_B_Tunggakan_Bln_2.Pokok_Rp,0) AS Pokok,ISNULL( PIUTANG_B_Tunggakan_Bln_2.Bunga_Rp,0) AS Bunga_Rp,ISNULL( PIUTANG_B_Tunggakan_Bln_2.Denda,0) as Denda, PIUTANG_B_Tunggakan_Bln_2.Jumlah, PIUTANG_B_Tunggakan_Bln_2.Hari, Piutang_B_Kurang_Sum.Jumlah AS TLalu FROM PIUTANG_B_Tunggakan_Bln_2 LEFT OUTER JOIN Piutang_B_Kurang_Sum Piutang_B_Kurang_Sum ON PIUTANG_B_Tunggakan_Bln_2.No_Rek = Piutang_B_Kurang_Sum.No_Rek WHERE PIUTANG_B_Tunggakan_Bln_2.No_Rek='" & dr("No_Rek").ToString.Replace("'", "''") & "'"
                    ' An error for one account, including a failed send, is logged, and the loop
                    ' moves on to the next account.
                    Try
                        DataTableCreate(Query, dt_Tunggakan)
                        For Each dr_Tunggakan As DataRow In dt_Tunggakan.Rows
                            Dim No_Rek As String = dr_Tunggakan("No_Rek")
                            Dim Nama_Nasabah As String = dr_Tunggakan("Nama_Nasabah")
                            Dim Jenis_Pinjaman As String = dr_Tunggakan("Jenis")
                            ' "###,##0" groups thousands and always shows at least one digit, so
                            ' 1500000 becomes 1,500,000 with the current culture's separator. The
                            ' rate pattern keeps two decimals, so 1.5 becomes 1.50.
                            Dim Pinjaman As String = Format(dr_Tunggakan("Pinjaman"), "###,##0")
                            Dim Bunga As String = Format(dr_Tunggakan("Bunga"), "###,##0.#0")
                            Dim Sisa As String = Format(dr_Tunggakan("Sisa"), "###,##0")
                            Dim Pokok As String = Format(dr_Tunggakan("Pokok"), "###,##0")
                            Dim Bunga_Pokok As String = Format(dr_Tunggakan("Bunga_Rp"), "###,##0")
                            Dim Denda As String = Format(dr_Tunggakan("Denda"), "###,##0")
                            Dim Tagihan As String = Format(dr_Tunggakan("Jumlah"), "###,##0")
                            ' Last period's shortfall, 0 when there is none.
                            Dim TLalu As Double = If(IsDBNull(dr_Tunggakan("Tlalu")), 0, dr_Tunggakan("Tlalu"))
                            Dim SBulan As String = Format(TLalu, "###,##0")
                            ' The total owed is last period's shortfall plus this period's Jumlah.
                            ' For example, 50,000 + 200,000 gives 250,000.
                            Dim Total_Tagihan As String = Format(TLalu + dr_Tunggakan("Jumlah"), "###,##0")
                            Dim Bulan As String = Format(dr_Tunggakan("Bulan"), "###,##0")
                            ' Pesan is overwritten on each row, so only the last row of this
                            ' account is sent; an account without rows sends nothing.
                            Pesan = "``` Rekening        : " & No_Rek & vbNewLine & " Nama            : " & Nama_Nasabah & vbNewLine & " Pinjaman Awal   : " & Pinjaman & vbNewLine & " Suku Bunga      : " & Bunga & "% " & Jenis_Pinjaman & vbNewLine & " Sisa Kredit     : " & Sisa & vbNewLine & "    Jumlah Angsuran : " & Bulan & " Kali" & vbNewLine & "    Pokok           : " & Pokok & vbNewLine & "    Bunga           : " & Bunga_Pokok & vbNewLine & "    Denda           : " & Denda & vbNewLine & "    Tunggakan Lalu  : " & SBulan & vbNewLine & "    Tagihan Total   : " & Total_Tagihan & "```"
                        Next
                        ' Pesan is reset before each account, so an empty string here means the
                        ' account had no arrears rows.
                        If Pesan <> "" Then Await sendMessage(uid, Pesan, RKM_Kredit)
                    Catch ex As Exception
                        ' The log line carries a timestamp and the account number, so the failing
                        ' account can be traced.
                        Logging(Now.ToString & ": ERROR Cek Tagihan " & dr("No_Rek").ToString & " " & ex.Message)
                    End Try

                Next
            Else
                Await sendMessage(uid, "Oops, Anda belum mempunyai Rekening Pinjaman", RKM_Default)
            End If
        Else
            Await sendMessage(uid, "Oops, Anda belum Terdaftar." & vbNewLine & "Silahkan Mendaftar Terlebih Dahulu", RKM_Register)
        End If


    End Function
    ''' <summary>
    ''' Sends the expiry notice only when Expired is True. It returns nothing, so it does not stop
    ''' the caller's later handling.
    ''' </summary>
    Private Async Function isExpired() As Task
        If Expired = True Then
            Await sendMessage(uid, Expired_Message, RKM_Default)

        Else

        End If
    End Function
    ''' <summary>
    ''' Harga is the sale price and HPP the cost. Their difference is recorded as margin, so Harga
    ''' 10,500 and HPP 10,000 give 500.
    ''' </summary>
    Private Async Function GET_Result(ByVal Source As String, ByVal ReffID As String, ByVal PulsaOP As String, ByVal Number As String, ByVal Harga As Double, ByVal HPP As Double, ByVal Kode As String, ByVal TBSRek As String, ByVal Saldo As Double) As Task
        status = doc.DocumentElement.GetElementsByTagName("status").Item(0).InnerText & vbNewLine
        ' Status 1 is treated as success, 0 as still processing, and any other value as failure.
        If status = 1 Then
            message = doc.DocumentElement.GetElementsByTagName("message").Item(0).InnerText & vbNewLine
            sn = doc.DocumentElement.GetElementsByTagName("sn").Item(0).InnerText & vbNewLine
            balance = doc.DocumentElement.GetElementsByTagName("balance").Item(0).InnerText & vbNewLine
            tr_id = doc.DocumentElement.GetElementsByTagName("tr_id").Item(0).InnerText & vbNewLine
            If PulsaOP = "PLN" Then
                CekCount = 0
                Dim TOKEN_Pesan As String
                ' For PLN, sn is split on "/" and must yield at least five parts, or indexing
                ' throws. Part 0 is the token, 1 the name, 2 and 3 the tariff, and 4 the kWh.
                Dim TOKEN() As String = sn.Split("/")
                If Source = "Topup" Then
                    TOKEN_Pesan = vbNewLine & "IDPEL       : " & Number & vbNewLine & "NAMA        : " & TOKEN(1) & vbNewLine & "TARIF       : " & TOKEN(2) & "/" & TOKEN(3) & vbNewLine & "KWH         : " & TOKEN(4) & vbNewLine & vbNewLine & "TOKEN       : " & TOKEN(0) & ""


                    Await sendMessage(uid, "``` " & TOKEN_Pesan & "```", RKM_Default)
                    ' The same save, numbering, balance update and journal insert run for any
                    ' successful Topup and for a pending one. Keep these sequences in step.
                    SAVE_Trx("SAVE", ReffID, Number, Kode)
                    GET_NUM()
                    INS_NUM()
                    UPDATE_TBS_Transaksi(TBSRek, Harga, Saldo)
                    INSERT_Transaksi(HPP, Harga, Harga - HPP, Kode, TBSRek, TBSTrx)
                Else
                    ' A PLN result that is not from Topup only updates the stored transaction and
                    ' sends the user nothing.
                    SAVE_Trx("UPDATE", ReffID, Number, Kode)
                End If
            Else
                ' Like a PLN token, a Topup that succeeds at once is saved and debited here.
                SAVE_Trx(If(Source = "Topup", "SAVE", "UPDATE"), ReffID, Number, Kode)
                If Source = "Topup" Then
                    GET_NUM()
                    INS_NUM()
                    UPDATE_TBS_Transaksi(TBSRek, Harga, Saldo)
                    INSERT_Transaksi(HPP, Harga, Harga - HPP, Kode, TBSRek, TBSTrx)
                End If
                Await sendMessage(uid, "Transaksi Sukses", RKM_Default)
            End If
            ' No separator is needed before "SALDO" because tr_id already ends with a newline.
            Result = message & "SN : " & sn & vbNewLine & "TR_ID : " & tr_id & "SALDO : " & balance
        ElseIf status = 0 Then

            message = doc.DocumentElement.GetElementsByTagName("message").Item(0).InnerText & vbNewLine
            ' A pending reply clears sn and balance but does not assign Result, so Result keeps
            ' its earlier value.
            sn = ""
            balance = ""
            tr_id = doc.DocumentElement.GetElementsByTagName("tr_id").Item(0).InnerText & vbNewLine
            ' A pending Topup is recorded and debited now, just like a success. For other sources,
            ' nothing is saved in this branch.
            If Source = "Topup" Then
                SAVE_Trx("SAVE", ReffID, Number, Kode)
                GET_NUM()
                INS_NUM()
                UPDATE_TBS_Transaksi(TBSRek, Harga, Saldo)
                INSERT_Transaksi(HPP, Harga, Harga - HPP, Kode, TBSRek, TBSTrx)
                Await sendMessage(uid, "Transaksi Sedang Diproses", RKM_Default)
            Else

            End If
        Else
            ' On failure, nothing is debited. A Topup is saved and any other source is updated, so
            ' the attempt stays on record.
            message = doc.DocumentElement.GetElementsByTagName("message").Item(0).InnerText & vbNewLine
            balance = ""
            tr_id = ""
            sn = ""
            Result = message & "SN : " & sn & vbNewLine & "TR_ID : " & tr_id & "SALDO : " & balance
            If Source = "Topup" Then
                SAVE_Trx("SAVE", ReffID, Number, Kode)
            Else
                SAVE_Trx("UPDATE", ReffID, Number, Kode)
            End If

            Await sendMessage(uid, "Transaksi Gagal", RKM_Default)
        End If
        ' Runs after whichever branch was taken. An exception thrown earlier skips it.
        Save_Status(uid)
    End Function

End Module
