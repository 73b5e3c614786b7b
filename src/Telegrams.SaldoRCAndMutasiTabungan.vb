' Two chat commands for a registered customer: one replies with the customer's active loan
' accounts, the other with each savings account's transactions for the current month. Both first
' find the customer by matching uid against TelegramID in the cached table in
' Public_Var.dsTBLNasabah, storing the filtered view in the shared Public_Var.dvTBLNasabah. Both
' then take the customer key from that view, load account rows with DataTableCreate and send one
' sendMessage reply per account. Each command falls back to a register prompt or a no-account
' message.
Imports System.Drawing.Imaging
Imports System.Net.Http
Imports Telegram.Bot
Imports Telegram.Bot.Args
Imports Telegram.Bot.Types
Imports Telegram.Bot.Types.InputFiles
Imports Telegram.Bot.Types.ReplyMarkups

Partial Module Telegrams
    Private Async Function CEK_Saldo_RC() As Task
        Dim sWhere = "TelegramID='" & uid & "'"
        ' The view is sorted by No_ID ascending, so if several rows share one TelegramID, row 0 is
        ' the one with the lowest No_ID.
        Public_Var.dvTBLNasabah = New DataView(Public_Var.dsTBLNasabah.Tables(0), sWhere, "No_ID ASC", DataViewRowState.CurrentRows)
        If Public_Var.dvTBLNasabah.Count > 0 Then

            Dim m_RK_QUE As New DataTable
            ' The first column of the matched customer row is used as No_ID. Quotes are doubled so
            ' the value stays inside the SQL string literal. Only accounts with Aktif=1 are
            ' returned.
            Dim sSQL = "SELECT * FROM KRK_Nasabah_Q WHERE No_ID = '" & Public_Var.dvTBLNasabah(0).Row(0).ToString.Replace("'", "''") & "' AND Aktif=1"
            Call DataTableCreate(sSQL, m_RK_QUE)
            If m_RK_QUE.Rows.Count > 0 Then
                For Each dr_RK_QUE As DataRow In m_RK_QUE.Rows
                    Dim sisa_limit As Double
                    ' If the subtraction throws, for example on a missing value, the remaining
                    ' limit is shown as 0 rather than stopping the whole reply. With Limit
                    ' 10,000,000 and Saldo 3,500,000 it is 6,500,000.
                    Try
                        sisa_limit = dr_RK_QUE("Limit") - dr_RK_QUE("Saldo")
                    Catch ex As Exception
                        sisa_limit = 0
                    End Try
                    ' The triple backticks make the text a code block, so the padded labels line
                    ' up in a fixed-width font. "###,##0" prints whole numbers with thousands
                    ' separators.
                    Await sendMessage(uid, "``` Rekening      : " & dr_RK_QUE("No_Rek") & " " & vbNewLine _
                                                   & " " & "Nama          : " & dr_RK_QUE("Nama") & "" & vbNewLine _
                                                   & " " & "Limit         : " & Format(dr_RK_QUE("Limit"), "###,##0") & "" & vbNewLine _
                                                   & " " & "Bunga Kredit  : " & Format(dr_RK_QUE("Suku_Bunga"), "###,##0.#0") & "%" & vbNewLine _
                                                   & " " & "Bunga Giro    : " & Format(dr_RK_QUE("Bunga_Giro"), "###,##0.#0") & "%" & vbNewLine _
                                                   & " " & "Tg. Buka      : " & Format(dr_RK_QUE("Tgl_Buka"), "dd-MM-yyy") & "" & vbNewLine _
                                                   & " " & "J.Tempo       : " & Format(dr_RK_QUE("JT"), "dd-MM-yyy") & "" & vbNewLine _
                                                   & " " & "Saldo         : " & Format(dr_RK_QUE("Saldo"), "###,##0") & "" & vbNewLine _
                                                   & " " & "Sisa Limit    : " & Format(sisa_limit, "###,##0") & "```", RKM_RC)

                Next
            Else
                Await sendMessage(uid, "Oops, Anda belum mempunyai Rekening Pinjaman", RKM_Default)
            End If
        Else
            Await sendMessage(uid, "Oops, Anda belum Terdaftar." & vbNewLine &
                                   "Silahkan Mendaftar Terlebih Dahulu", RKM_Register)
        End If
    End Function
    Private Async Function CEK_Mutasi_Tabungan() As Task
        Dim sWhere = "TelegramID='" & uid & "'"
        Public_Var.dvTBLNasabah = New DataView(Public_Var.dsTBLNasabah.Tables(0), sWhere, "No_ID ASC", DataViewRowState.CurrentRows)
        If Public_Var.dvTBLNasabah.Count > 0 Then

            Dim dtRekening As New DataTable
            ' Unlike the loan query, there is no Aktif filter here, so every savings account of
            ' the customer is listed.
            Dim sSQL = "SELECT * FROM TBS_Nasabah_Q WHERE No_ID = '" & Public_Var.dvTBLNasabah(0).Row(0).ToString.Replace("'", "''") & "'"
            Call DataTableCreate(sSQL, dtRekening)
            If dtRekening.Rows.Count > 0 Then
                For Each drRekening As DataRow In dtRekening.Rows
                    Dim dtMutasi As New DataTable
                    ' Nominal is Debet plus Kredit, and Kode is D when Debet is positive,
                    ' otherwise K. The date range runs from the first day of this month to today,
                    ' written as yyyyMMdd text. Rows come newest first.
                    sSQL = "SELECT  No_Trx, No_Rek, Tgl_Trx, Debet + Kredit AS Nominal, CASE WHEN (Debet > 0) THEN 'D' ELSE 'K' END AS Kode, Saldo FROM TBS_Transaksi WHERE No_Rek='" & drRekening("No_Rek").ToString.Replace("'", "''") & "' AND Kode_Trx<>'1002' AND Tgl_Trx Between '" & Format(GetFirstDayOfMonth(), "yyyyMMdd") & "' AND '" & Format(DateTime.Today.Date, "yyyyMMdd") & "' Order By Tgl_Trx DESC,No_Trx DESC"
                    ' A failure on one account is written to ErrorLog.txt and sends nothing
                    ' for that account, then the loop goes on to the next.
                    Try
                        Call DataTableCreate(sSQL, dtMutasi)
                        Dim msg As String = "No Rek   : " & drRekening("No_Rek") & "" & vbNewLine _
                                          & "" & " Nama     : " & drRekening("Nama_Nasabah") & "" & vbNewLine _
                                          & " " & "Saldo    : " & Format(drRekening("Saldo"), "###,##0") & "" & vbNewLine _
                                          & "" & " Periode  : " & Format(GetFirstDayOfMonth(), "dd.MM.yyy") & "" & vbNewLine _
                                          & "" & "            " & Format(DateTime.Today.Date, "dd.MM.yyy") & "" & vbNewLine _
                                          & "" & " Dalam Ribuan Rupiah" & vbNewLine _
                                          & "" & "---------------------------" & vbNewLine _
                                          & "" & "Tgl       Nominal     Saldo" & vbNewLine _
                                          & "" & "---------------------------" & vbNewLine & ""
                        ' If the account has no transactions this month, the loop adds nothing and
                        ' the message holds only the header.
                        For Each drMutasi As DataRow In dtMutasi.Rows
                            ' Amounts are divided by 1000 to match the "Dalam Ribuan Rupiah"
                            ' header, then left-padded to 9 characters. For example, 1,250,000
                            ' becomes "1,250", which is padded with four spaces. Longer values are
                            ' not cut, so they push the columns out of line.
                            Dim sNominal = Format(drMutasi("Nominal") / 1000, "###,##0")
                            If Len(sNominal) < 9 Then sNominal = Space(9 - Len(sNominal)) + sNominal
                            Dim sSaldo = Format(drMutasi("Saldo") / 1000, "###,##0")
                            ' Saldo is padded to 10 characters, so a row reads like "05.03 D
                            ' 1,250    12,345".
                            If Len(sSaldo) < 10 Then sSaldo = Space(10 - Len(sSaldo)) + sSaldo

                            msg &= Format(drMutasi("Tgl_Trx"), "dd.MM") & " " & drMutasi("Kode") & "" & sNominal & "" & sSaldo & "" & vbNewLine & ""

                        Next
                        Await sendMessage(uid, "``` " & msg & "```", RKM_Tabungan)
                    Catch ex As Exception
                        Logging(Now.ToString & ": ERROR Cek Mutasi TBS " & ex.Message)
                    End Try

                Next
            Else
                Await sendMessage(uid, "Oops, Anda belum mempunyai Rekening Tabungan", RKM_Default)
            End If
        Else
            Await sendMessage(uid, "Oops, Anda belum Terdaftar." & vbNewLine &
                                   "Silahkan Mendaftar Terlebih Dahulu", RKM_Register)
        End If
    End Function
End Module
