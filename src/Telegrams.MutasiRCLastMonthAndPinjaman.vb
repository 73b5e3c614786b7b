' Two async handlers reply to the current Telegram user, held in uid, with account statements.
' Each one finds the user's row in dsTBLNasabah by TelegramID, takes that row's first column as
' the customer No_ID, and loads that customer's accounts through Fungsi.DataTableCreate. For each
' account it builds a fixed-width text table and sends it as its own message. Both handlers
' overwrite the shared dvTBLNasabah. A user who is not registered gets a registration prompt, and
' a user with no matching accounts gets a message sent with RKM_Default.
Imports Telegram.Bot
Imports Telegram.Bot.Args
Imports Telegram.Bot.Types
Imports Telegram.Bot.Types.ReplyMarkups

Partial Module Telegrams


	''' <summary>
	''' Sends one message per KRK account with last month's transactions, excluding Kode_Trx 1002.
	''' The date range comes from the Fungsi first/last-day helpers, formatted yyyyMMdd for the
	''' BETWEEN.
	''' </summary>
	Private Async Function CEK_Mutasi_RC_LastMonth() As Task
		Dim sFind As String
		sFind = "TelegramID='" & uid & "'"
		dvTBLNasabah = New DataView(dsTBLNasabah.Tables(0), sFind, "No_ID ASC", DataViewRowState.CurrentRows)
		If dvTBLNasabah.Count > 0 Then
			Dim dt As New DataTable
			Dim SQLQuery As String

			' Row(0) is the first column of the lowest No_ID match, because the view is sorted by
			' No_ID ascending.
			SQLQuery = "SELECT * FROM KRK_Nasabah_Q WHERE No_ID = '" & dvTBLNasabah.Item(0).Row(0).ToString & "'"
			Fungsi.DataTableCreate(SQLQuery, dt)
			If dt.Rows.Count > 0 Then
				For Each row As DataRow In dt.Rows
					Dim dt1 As New DataTable
					SQLQuery = "SELECT  No_Trx, No_Rek, Tgl_Trx, Debet + Kredit AS Nominal, CASE WHEN (Debet > 0) THEN 'D' ELSE 'K' END AS Kode, Saldo FROM KRK_Transaksi WHERE No_Rek='" & row.Item("No_Rek") & "' AND Kode_Trx<>'1002' AND Tgl_Trx Between '" & Format(Fungsi.GetFirstDayOfLastMonth(), "yyyyMMdd") & "' AND '" & Format(Fungsi.GetLastDayOfLastMonth(), "yyyyMMdd") & "' Order By Tgl_Trx DESC,No_Trx DESC"
					' The Try sits inside the account loop, so a failed query or send for one
					' account is logged and the loop moves on to the next account.
					Try
						Fungsi.DataTableCreate(SQLQuery, dt1)

						Dim msg As String
						msg = "" &
							"No Rek   : " & row.Item("No_Rek") & "" & vbCrLf &
							"" & " Nama     : " & row.Item("Nama") & "" & vbCrLf &
							" " & "Limit    : " & Format(row.Item("Limit"), "###,##0") & "" & vbCrLf &
							"" & " Saldo    : " & Format(row.Item("Saldo"), "###,##0") & "" & vbCrLf &
							"" & " Periode  : " & Format(Fungsi.GetFirstDayOfLastMonth(), "dd.MM.yyy") & "" & vbCrLf &
							"" & "            " & Format(Fungsi.GetLastDayOfLastMonth(), "dd.MM.yyy") & "" & vbCrLf &
							"" & " Dalam Ribuan Rupiah" & vbCrLf &
							"" & "---------------------------" & vbCrLf &
							"" & "Tgl       Nominal     Saldo" & vbCrLf &
							"" & "---------------------------" & vbCrLf &
							""
						' Rows arrive newest first, because the query orders by Tgl_Trx and No_Trx
						' descending.
						For Each row1 As DataRow In dt1.Rows
							Dim STR_Nominal As String = ""
							' Amounts are shown in thousands and left-padded to 9 characters, with
							' Saldo padded to 10, so the columns line up under the header. For
							' example, a Nominal of 1500000 becomes "1,500", which gets 4 leading
							' spaces. Longer values are not cut, so they push the columns right.
							STR_Nominal = Format(row1.Item("Nominal") / 1000, "###,##0")
							If Len(STR_Nominal) < 9 Then
								STR_Nominal = Space(9 - Len(STR_Nominal)) & STR_Nominal
							End If
							Dim STR_Saldo As String = ""
							STR_Saldo = Format(row1.Item("Saldo") / 1000, "###,##0")
							If Len(STR_Saldo) < 10 Then
								STR_Saldo = Space(10 - Len(STR_Saldo)) & STR_Saldo
							End If
							' The Kode column is D when Debet > 0 and K otherwise, as set by the
							' SQL CASE.
							msg = msg & Format(row1.Item("Tgl_Trx"), "dd.MM") & " " & row1.Item("Kode") & "" & STR_Nominal & "" & STR_Saldo & "" & vbCrLf & ""
						Next

						' The triple-backtick block lets the padded columns display in fixed
						' width.
						Await sendMessage(uid, "``` " & msg & "```", RKM_RC)
					Catch ex As Exception
						Logging(Now.ToString & ": ERROR Cek Mutasi TBS " &
									ex.Message)
					End Try
				Next
			Else
				Await sendMessage(uid, "Oops, Anda belum mempunyai Rekening Tabungan", RKM_Default)
			End If
		Else
			Await sendMessage(uid, "Oops, Anda belum Terdaftar." & vbCrLf &
						"Silahkan Mendaftar Terlebih Dahulu", RKM_Register)
		End If
	End Function
	''' <summary>
	''' Sends one message per loan whose Sisa is over 1000, listing all of that loan's payments
	''' newest first. Bunga here is Bunga+Denda.
	''' </summary>
	Private Async Function CEK_Mutasi_Pinjaman() As Task
		Dim sFind As String
		sFind = "TelegramID='" & uid & "'"
		dvTBLNasabah = New DataView(dsTBLNasabah.Tables(0), sFind, "No_ID ASC", DataViewRowState.CurrentRows)
		If dvTBLNasabah.Count > 0 Then
			Dim dt As New DataTable
			Dim SQLQuery As String

			SQLQuery = "SELECT * FROM Piutang_B_Nasabah_Q WHERE No_ID = '" & dvTBLNasabah.Item(0).Row(0).ToString & "' AND Sisa>1000"
			Fungsi.DataTableCreate(SQLQuery, dt)
			If dt.Rows.Count > 0 Then
				' dtHead is created once and reused for every loan, not created per iteration.
				Dim dtHead As New DataTable
				For Each row As DataRow In dt.Rows
					SQLQuery = "SELECT No_Trx, No_Rek,Nama_Nasabah, No_Angsuran,Tgl_Bayar, Pokok,(Bunga+Denda) AS Bunga,Jumlah FROM Piutang_B_Header_Q WHERE No_Rek='" & row.Item("No_Rek") & "' Order By Tgl_Bayar DESC,No_Trx DESC"
					Try
						Fungsi.DataTableCreate(SQLQuery, dtHead)

						Dim str_Angsuran As String
						Dim str_Rincian As String
						str_Rincian = ""
						' Column widths are installment number 2, Pokok 6, Bunga 6 and Jumlah 7,
						' with the date formatted ddMMyy. For example, a Pokok of 250000 becomes
						' "250", padded to "   250".
						For Each row1 As DataRow In dtHead.Rows
							str_Angsuran = row1.Item("No_Angsuran")
							If Len(str_Angsuran) < 2 Then
								str_Angsuran = Space(2 - Len(str_Angsuran)) & str_Angsuran
							End If
							Dim str_Pokok As String = ""
							str_Pokok = Format(row1.Item("Pokok") / 1000, "###,##0")
							If Len(str_Pokok) < 6 Then
								str_Pokok = Space(6 - Len(str_Pokok)) & str_Pokok
							End If
							Dim str_Bunga As String = ""
							str_Bunga = Format(row1.Item("Bunga") / 1000, "###,##0")
							If Len(str_Bunga) < 6 Then
								str_Bunga = Space(6 - Len(str_Bunga)) & str_Bunga
							End If
							Dim str_Jumlah As String = ""
							str_Jumlah = Format(row1.Item("Jumlah") / 1000, "###,##0")
							If Len(str_Jumlah) < 7 Then
								str_Jumlah = Space(7 - Len(str_Jumlah)) & str_Jumlah
							End If
							str_Rincian = str_Rincian & IIf(str_Angsuran IsNot Nothing, str_Angsuran & " ", " ") & IIf(Format(row1.Item("Tgl_Bayar"), "ddMMyy") IsNot Nothing, Format(row1.Item("Tgl_Bayar"), "ddMMyy"), "") & "" & str_Pokok & "" & str_Bunga & "" & str_Jumlah & vbCrLf & "" & ""
						Next
						Dim msg As String
						msg = "" &
							"No Rek: " & row.Item("No_Rek") & "" & vbCrLf &
							"" & " Nama  : " & row.Item("Nama_Nasabah") & "" & vbCrLf &
							"" & " Dalam Ribuan Rupiah" & vbCrLf &
							"" & "-----------------------------" & vbCrLf &
							"" & "No Tgl    Pokok Bunga Jumlah " & vbCrLf &
							"" & "-----------------------------" & vbCrLf &
							"" & str_Rincian & ""
						' The message goes out only after every payment row for this loan has been
						' added to str_Rincian.
						Await sendMessage(uid, "``` " & msg & "```", RKM_Kredit)
					Catch ex As Exception
						Logging(Now.ToString & ": ERROR Cek Mutasi Pinjaman " &
						   ex.Message)
					End Try

				Next
			Else
				' This message is sent when the customer has no loan with Sisa above 1000.
				Await sendMessage(uid, "Oops, Anda belum mempunyai Rekening Pinjaman", RKM_Default)
			End If
		Else
			Await sendMessage(uid, "Oops, Anda belum Terdaftar." & vbCrLf &
						"Silahkan Mendaftar Terlebih Dahulu", RKM_Register)
		End If
	End Function

End Module
