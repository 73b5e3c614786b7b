' Answers a Telegram user's request for account history by sending one fixed-width text table per
' account. Each function first finds the customer row whose TelegramID matches the shared uid in
' the cached dsTBLNasabah, then loads that customer's accounts, then each account's transactions,
' and pads the amounts into columns. The shared dvTBLNasabah view is rebuilt on every call. A user
' with no customer row is sent the registration keyboard, and a customer with no accounts is sent
' the default keyboard.
Imports System.Data.SqlClient
Imports Telegram.Bot
Imports Telegram.Bot.Args
Imports Telegram.Bot.Types.ReplyMarkups


Partial Module Telegrams
#Region "CEK"


    ''' <summary>
    ''' Lists the automatic interest postings (amount and tax) of every TBJ account the customer
    ''' holds, newest first, with no date limit.
    ''' </summary>
    Private Async Function CEK_Mutasi_TBJ_Bunga() As Task
        Dim str, str1 As String
        str = "TelegramID='" & uid & "'"
        dvTBLNasabah = New DataView(dsTBLNasabah.Tables(0), str, "No_ID ASC", DataViewRowState.CurrentRows)
        If dvTBLNasabah.Count > 0 Then
            Dim tblTBJNasabah As New DataTable
            ' Row(0) is the first column of the first matching row; because the view sorts by
            ' No_ID ascending, the smallest No_ID wins when several rows share a TelegramID.
            str = "SELECT * FROM TBJ_Nasabah_Q WHERE No_ID = '" & Replace(dvTBLNasabah(0).Row(0).ToString, "'", "''") & "'"
            DataTableCreate(str, tblTBJNasabah)
            If tblTBJNasabah.Rows.Count > 0 Then
                'ketemu data
                Dim tblTBJTmp As DataTable
                For Each r As DataRow In tblTBJNasabah.Rows
                    tblTBJTmp = New DataTable
                    str = "SELECT  No_Trx, No_Rek, Tgl_Trx, Jumlah,Pajak FROM TBJ_Bunga_Auto WHERE No_Rek='" & Replace(r("No_Rek").ToString, "'", "''") & "'  Order By Tgl_Trx DESC,No_Trx DESC"
                    DataTableCreate(str, tblTBJTmp)
                    ' Failures are caught per account, so one bad account is logged and the loop
                    ' goes on to send the next account's table.
                    Try
                        Dim strTelegram As String
                        strTelegram = "No Rek   : " & r("No_Rek") & "" & vbNewLine & ""
                        strTelegram = strTelegram & " Dalam Ribuan Rupiah" & vbNewLine & ""
                        strTelegram = strTelegram & "---------------------------" & vbNewLine & ""
                        strTelegram = strTelegram & "Tgl        Jumlah     Pajak" & vbNewLine & ""
                        strTelegram = strTelegram & "---------------------------" & vbNewLine & ""
                        For Each R1 As DataRow In tblTBJTmp.Rows
                            ' Amounts are shown in thousands and right-padded to 9 characters; for
                            ' example 1234567 becomes 1234.567, is formatted as "1,235" and gets 4
                            ' leading spaces.
                            str = Format(R1("Jumlah") / 1000, "###,##0")
                            If Len(str) < 9 Then
                                str = Space(9 - Len(str)) & str
                            End If
                            Try
                                ' If Pajak cannot be divided or formatted, the column shows 0
                                ' instead, padded like any other value.
                                str1 = Format(R1("Pajak") / 1000, "###,##0")
                            Catch ex As Exception
                                str1 = 0
                            End Try
                            If Len(str1) < 9 Then
                                str1 = Space(9 - Len(str1)) & str1
                            End If
                            ' An 8-character date plus two 9-character columns gives a
                            ' 26-character line, which fits under the 27-character header and
                            ' dashes.
                            strTelegram = strTelegram & Format(R1("Tgl_Trx"), "dd.MM.yy") & str & str1 & vbNewLine & ""
                        Next
                        ' The table is wrapped in triple backticks, a Markdown code block, so the
                        ' padded columns can line up in fixed width.
                        Await sendMessage(uid, "``` " & strTelegram & "```", RKM_TBJ)
                    Catch ex As Exception
                        Logging(Now.ToString & ": ERROR Cek Mutasi TBB " & ex.Message)
                    End Try
                Next
            Else
                'nasabah belum mempunyai rekening
                Await sendMessage(uid, "Oops, Anda belum mempunyai Rekening Tabungan Berjangka", RKM_Default)
            End If
        Else
            'Belum terdaftar dan belum ber rek
            Await sendMessage(uid, "Oops, Anda belum Terdaftar." & vbNewLine & "Silahkan Mendaftar Terlebih Dahulu", RKM_Register)
        End If
    End Function
    ''' <summary>
    ''' Lists the current month's KRK transactions, from the first of the month through today, for
    ''' each account, together with a header showing name, limit and balance.
    ''' </summary>
    Private Async Function CEK_Mutasi_RC() As Task
        Dim str, str1 As String
        str = "TelegramID='" & uid & "'"
        dvTBLNasabah = New DataView(dsTBLNasabah.Tables(0), str, "No_ID ASC", DataViewRowState.CurrentRows)
        If dvTBLNasabah.Count > 0 Then
            Dim tblKRKNasabah As New DataTable
            str = "SELECT * FROM KRK_Nasabah_Q WHERE No_ID = '" & Replace(dvTBLNasabah(0).Row(0).ToString, "'", "''") & "'"
            DataTableCreate(str, tblKRKNasabah)
            If tblKRKNasabah.Rows.Count > 0 Then
                'ketemu data
                Dim tblKRKTmp As DataTable
                For Each r As DataRow In tblKRKNasabah.Rows
                    tblKRKTmp = New DataTable
                    ' Dates are compared as yyyyMMdd strings and rows with Kode_Trx 1002 are left
                    ' out. Nominal adds Debet and Kredit, and Kode is D when Debet is positive and
                    ' K otherwise.
                    str = "SELECT  No_Trx, No_Rek, Tgl_Trx, Debet + Kredit AS Nominal, CASE WHEN (Debet > 0) THEN 'D' ELSE 'K' END AS Kode, Saldo FROM KRK_Transaksi WHERE No_Rek='" & Replace(r("No_Rek").ToString, "'", "''") & "' AND Kode_Trx<>'1002' AND Tgl_Trx Between '" & Format(GetFirstDayOfMonth(), "yyyyMMdd") & "' AND '" & Format(Date.Today.Date, "yyyyMMdd") & "' Order By Tgl_Trx DESC,No_Trx DESC"
                    Try
                        ' Unlike the TBJ version, the query runs inside the Try, so a failed query
                        ' for one account is also logged and skipped.
                        DataTableCreate(str, tblKRKTmp)
                        str1 = "No Rek   : " & r("No_Rek") & "" & vbNewLine & ""
                        str1 = str1 & " Nama     : " & r("Nama") & "" & vbNewLine & ""
                        ' Limit and Saldo in the header are full amounts, while the rows below are
                        ' divided by 1000.
                        str1 = str1 & " " & "Limit    : " & Format(r("Limit"), "###,##0") & "" & vbNewLine & ""
                        str1 = str1 & " Saldo    : " & Format(r("Saldo"), "###,##0") & "" & vbNewLine & ""
                        str1 = str1 & " Periode  : " & Format(GetFirstDayOfMonth(), "dd.MM.yyy") & "" & vbNewLine & ""
                        str1 = str1 & "            " & Format(Date.Today.Date, "dd.MM.yyy") & "" & vbNewLine & ""
                        str1 = str1 & " Dalam Ribuan Rupiah" & vbNewLine & ""
                        str1 = str1 & "---------------------------" & vbNewLine & ""
                        str1 = str1 & "Tgl       Nominal     Saldo" & vbNewLine & ""
                        str1 = str1 & "---------------------------" & vbNewLine & ""
                        Dim str2 As String
                        For Each R1 As DataRow In tblKRKTmp.Rows
                            str = Format(R1("Nominal") / 1000, "###,##0")
                            If Len(str) < 9 Then
                                str = Space(9 - Len(str)) & str
                            End If
                            str2 = Format(R1("Saldo") / 1000, "###,##0")
                            If Len(str2) < 10 Then
                                str2 = Space(10 - Len(str2)) & str2
                            End If

                            ' The row is a 5-character date, a space, the one-letter code, a
                            ' 9-character nominal and a 10-character balance, 26 characters in
                            ' all.
                            str1 = str1 & Format(R1("Tgl_Trx"), "dd.MM") & " " & R1("Kode") & str & str2 & "" & vbNewLine & ""

                        Next
                        Await sendMessage(uid, "``` " & str1 & "```", RKM_RC)
                    Catch ex As Exception
                        Logging(Now.ToString & ": ERROR Cek Mutasi TBS " & ex.Message)
                    End Try

                Next
            Else
                'nasabah belum mempunyai rekening
                Await sendMessage(uid, "Oops, Anda belum mempunyai Rekening Tabungan", RKM_Default)
            End If
        Else
            'Belum terdaftar dan belum ber rek
            Await sendMessage(uid, "Oops, Anda belum Terdaftar." & vbNewLine & "Silahkan Mendaftar Terlebih Dahulu", RKM_Register)
        End If
    End Function

#End Region

End Module
