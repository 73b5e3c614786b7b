' Sends a member their savings statement through Telegram, one message per account. Each function
' finds the member row whose TelegramID matches uid in the cached member table, loads that
' member's accounts, queries each account's transactions and sends them as a padded, fixed-width
' table. The regular savings version covers only last calendar month; the TBB version covers every
' transaction. Both overwrite the shared dvTBLNasabah view, and both send a registration or
' no-account prompt instead when the lookup finds nothing.
Imports System.Data.SqlClient
Imports Telegram.Bot
Imports Telegram.Bot.Args
Imports Telegram.Bot.Types
Imports Telegram.Bot.Types.Enums
Imports Telegram.Bot.Types.InputFiles
Imports Telegram.Bot.Types.ReplyMarkups

Partial Module Telegrams
    'CEK MUTASI TABUNGAN BULAN LALU
    Private Async Function CEK_Mutasi_Tabungan_LastMonth() As Task
        ' Single quotes in uid are doubled so the DataView filter expression stays one string
        ' literal.
        Dim sql As String = "TelegramID='" & Replace(uid, "'", "''") & "'"
        ' Sorting by No_ID means that if several rows share a TelegramID, the one with the lowest
        ' No_ID is the one used below.
        dvTBLNasabah = New DataView(dsTBLNasabah.Tables(0), sql, "No_ID ASC", DataViewRowState.CurrentRows)
        If dvTBLNasabah.Count > 0 Then
            Dim dtRekening As New DataTable
            ' The member ID is taken from column 0 of the first matching row.
            sql = "SELECT * FROM TBS_Nasabah_Q WHERE No_ID = '" & dvTBLNasabah.Item(0).Row.Item(0).ToString.Replace("'", "''") & "'"
            DataTableCreate(sql, dtRekening)
            If dtRekening.Rows.Count > 0 Then
                For Each row As DataRow In dtRekening.Rows
                    Dim dtMutasi As New DataTable
                    ' Nominal is Debet plus Kredit, and Kode is D when Debet is positive,
                    ' otherwise K. Rows with Kode_Trx 1002 are dropped, and the inclusive yyyyMMdd
                    ' range spans the first to last day of last month, newest first.
                    sql = "SELECT  No_Trx, No_Rek, Tgl_Trx, Debet + Kredit AS Nominal, CASE WHEN (Debet > 0) THEN 'D' ELSE 'K' END AS Kode, Saldo FROM TBS_Transaksi " &
                    "WHERE No_Rek='" & row("No_Rek").ToString.Replace("'", "''") & "' AND Kode_Trx<>'1002' AND Tgl_Trx Between '" & Format(GetFirstDayOfLastMonth(), "yyyyMMdd") & "' AND '" & Format(GetLastDayOfLastMonth(), "yyyyMMdd") & "' Order By Tgl_Trx DESC,No_Trx DESC"
                    Try
                        DataTableCreate(sql, dtMutasi)
                        Dim msg As String = "No Rek   : " & row("No_Rek") & "" & vbCrLf & "" & " Nama     : " & row("Nama_Nasabah") & "" & vbCrLf & " " & "Saldo    : " & Format(row("Saldo"), "###,##0") & "" & vbCrLf & "" & " Periode  : " & Format(GetFirstDayOfLastMonth(), "dd.MM.yyy") & "" & vbCrLf & "" & "            " & Format(GetLastDayOfLastMonth(), "dd.MM.yyy") & "" & vbCrLf & "" & " Dalam Ribuan Rupiah" & vbCrLf & "" & "---------------------------" & vbCrLf & "" & "Tgl       Nominal     Saldo" & vbCrLf & "" & "---------------------------" & vbCrLf & ""
                        For Each rowMutasi As DataRow In dtMutasi.Rows
                            ' Amounts are shown in thousands. For example, 1,500,000 becomes
                            ' "1,500" (5 characters), which is left-padded with 4 spaces to width
                            ' 9.
                            Dim Nominal As String = Format((rowMutasi("Nominal") / 1000), "###,##0")
                            If Len(Nominal) < 9 Then
                                Nominal = Space(9 - Len(Nominal)) + Nominal
                            End If
                            Dim Saldo As String = Format((rowMutasi("Saldo") / 1000), "###,##0")
                            ' Saldo is right-aligned to width 10. For example, 12,345,000 gives
                            ' "12,345" (6 characters) plus 4 spaces.
                            If Len(Saldo) < 10 Then
                                Saldo = Space(10 - Len(Saldo)) + Saldo
                            End If
                            ' Each line is "dd.MM" (5), a space, the D/K letter, then 9 and 10
                            ' padded characters, for 26 in all.
                            msg = msg & Format(rowMutasi("Tgl_Trx"), "dd.MM") & " " & rowMutasi("Kode") & "" & Nominal & "" & Saldo & "" & vbCrLf & ""
                        Next
                        ' The triple backticks are the Markdown code-block marker, which keeps the
                        ' space padding aligned in a monospaced font.
                        Await sendMessage(uid, "``` " & msg & "```", RKM_Tabungan)
                    Catch ex As Exception
                        ' A failure skips only this account. The error goes to ErrorLog.txt
                        ' and the member gets nothing for it.
                        Logging(Now.ToString & ": ERROR Cek Mutasi TBS Last Month " & ex.Message)
                    End Try
                Next
            Else
                Await sendMessage(uid, "Oops, Anda belum mempunyai Rekening Tabungan", RKM_Default)
            End If
        Else
            ' Reached when no cached member row carries this TelegramID.
            Await sendMessage(uid, "Oops, Anda belum Terdaftar." & vbCrLf & "Silahkan Mendaftar Terlebih Dahulu", RKM_Register)
        End If
    End Function
    'CEK MUTASI TBB
    Private Async Function CEK_Mutasi_TBB() As Task
        Dim sql As String = "TelegramID='" & Replace(uid, "'", "''") & "'"
        dvTBLNasabah = New DataView(dsTBLNasabah.Tables(0), sql, "No_ID ASC", DataViewRowState.CurrentRows)
        If dvTBLNasabah.Count > 0 Then
            Dim dtRekening As New DataTable
            sql = "SELECT * FROM TBB_Nasabah_Q WHERE No_ID = '" & dvTBLNasabah.Item(0).Row.Item(0).ToString.Replace("'", "''") & "'"
            DataTableCreate(sql, dtRekening)
            If dtRekening.Rows.Count > 0 Then
                For Each row As DataRow In dtRekening.Rows
                    Dim dtMutasi As New DataTable
                    ' Unlike the monthly savings query, this one has no date range, so it returns
                    ' the account's full history, newest first.
                    sql = "SELECT  No_Trx, No_Rek, Tgl_Trx, Debet + Kredit AS Nominal, CASE WHEN (Debet > 0) THEN 'D' ELSE 'K' END AS Kode, Saldo FROM TBB_Transaksi " &
                    "WHERE No_Rek='" & row("No_Rek").ToString.Replace("'", "''") & "' AND Kode_Trx<>'1002' Order By Tgl_Trx DESC,No_Trx DESC"
                    DataTableCreate(sql, dtMutasi)
                    Try
                        Dim msg As String = "No Rek   : " & row("No_Rek") & "" & vbCrLf & "" & " Nama     : " & row("Nama") & "" & vbCrLf & " " & "Saldo    : " & Format(row("Saldo"), "###,##0") & "" & vbCrLf & "" & " Dalam Ribuan Rupiah" & vbCrLf & "" & "---------------------------" & vbCrLf & "" & "Tgl       Nominal     Saldo" & vbCrLf & "" & "---------------------------" & vbCrLf & ""
                        For Each rowMutasi As DataRow In dtMutasi.Rows
                            Dim Nominal As String = Format((rowMutasi("Nominal") / 1000), "###,##0")
                            ' The widths are narrower here (7 and 9) because the date uses the
                            ' longer "dd.MM.yy" form. That gives 8 + 1 + 1 + 7 + 9 = 26
                            ' characters, the same line width as the savings table.
                            If Len(Nominal) < 7 Then
                                Nominal = Space(7 - Len(Nominal)) + Nominal
                            End If
                            Dim Saldo As String = Format((rowMutasi("Saldo") / 1000), "###,##0")
                            If Len(Saldo) < 9 Then
                                Saldo = Space(9 - Len(Saldo)) + Saldo
                            End If
                            msg = msg & Format(rowMutasi("Tgl_Trx"), "dd.MM.yy") & " " & rowMutasi("Kode") & "" & Nominal & "" & Saldo & "" & vbCrLf & ""
                        Next
                        Await sendMessage(uid, "``` " & msg & "```", RKM_TBB)
                    Catch ex As Exception
                        Logging(Now.ToString & ": ERROR Cek Mutasi TBB " & ex.Message)
                    End Try
                Next
            Else
                ' Sent when the member exists but has no rows in TBB_Nasabah_Q.
                Await sendMessage(uid, "Oops, Anda belum mempunyai Rekening Tabungan Berjangka", RKM_Default)
            End If
        Else
            Await sendMessage(uid, "Oops, Anda belum Terdaftar." & vbCrLf & "Silahkan Mendaftar Terlebih Dahulu", RKM_Register)
        End If
    End Function
End Module
