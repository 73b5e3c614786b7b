' Answers a Telegram user's balance requests for term savings (TBB), deposit (TBJ) and loan
' accounts. Each function filters the customer table in dsTBLNasabah by the caller's uid as
' TelegramID, takes the first match's key, loads the matching accounts through DataTableCreate,
' and sends one formatted message per row via sendMessage. Each call replaces the shared
' dvTBLNasabah view. An unregistered caller gets a registration prompt, and a registered caller
' with no rows gets a not-found notice.
Imports Telegram.Bot
Imports Telegram.Bot.Args
Imports Telegram.Bot.Types.Enums
Imports Telegram.Bot.Types
Imports System.Reflection
Partial Module Telegrams

    Private Async Function CEK_Saldo_TBB() As Task
        Dim Teks As String
        ' Single quotes are doubled so the uid stays inside the filter literal; for example O'x
        ' gives TelegramID='O''x'.
        Teks = "TelegramID='" + Replace(uid, "'", "''") + "'"
        ' Matches are sorted by No_ID ascending, so if several rows share one TelegramID, index 0
        ' below is the one with the lowest No_ID.
        dvTBLNasabah = New DataView(dsTBLNasabah.Tables(0), Teks, "No_ID ASC",
        DataViewRowState.CurrentRows)
        If dvTBLNasabah.Count > 0 Then
            Dim dtRekening As New DataTable
            Dim Bacateks As String
            ' The key is the first column of that matched row. It is quoted the same way, so a
            ' quote inside it cannot end the SQL literal.
            Bacateks = "SELECT * FROM TBB_Nasabah_Q WHERE No_ID = '" +
                Replace(dvTBLNasabah(0).Row(0).ToString, "'", "''") + "'"
            DataTableCreate(Bacateks, dtRekening)
            If dtRekening.Rows.Count > 0 Then
                For Each row As DataRow In dtRekening.Rows
                    ' Each account row gets its own message, and each send is awaited so messages
                    ' go out in table order. The triple backticks form a Markdown code block that
                    ' keeps the padded labels aligned. The rate always shows two decimals, so 5.5
                    ' becomes 5.50. Amounts show no decimals and group thousands, so 1234567 gives
                    ' 1,234,567.
                    Await sendMessage(uid, "``` Rekening   : " & row.Item("No_Rek") & " " & vbNewLine &
                                      " " & "Nama       : " & row.Item("Nama") & "" & vbNewLine &
                                      " " & "Jenis      : " & row.Item("Jenis") & "" & vbNewLine &
                                      " " & "Suku Bunga : " & Format(row.Item("Suku_Bunga"), "###,##0.#0") & "%" & vbNewLine &
                                      " " & "Tg. Buka   : " & Format(row.Item("Tgl_Buka"), "dd-MM-yyy") & "" & vbNewLine &
                                      " " & "J.Tempo    : " & Format(row.Item("JT"), "dd-MM-yyy") & "" & vbNewLine &
                                      " " & "Premi      : " & Format(row.Item("Premi"), "###,##0") & "" & vbNewLine &
                                      " " & "Saldo      : " & Format(row.Item("Saldo"), "###,##0") & "```", RKM_TBB)
                Next
            Else
                Await sendMessage(uid, "Oops, Anda belum mempunyai Rekening Tabungan Berjangka",
                          RKM_Default)
            End If
        Else
            ' Reached when no customer row carries this TelegramID, so no account query runs.
            Await sendMessage(uid, "Oops, Anda belum Terdaftar." + vbNewLine + "Silahkan Mendaftar Terlebih Dahulu",
                          RKM_Register)
        End If
    End Function
    Private Async Function CEK_Saldo_TBJ() As Task
        Dim Teks As String
        Teks = "TelegramID='" + Replace(uid, "'", "''") + "'"
        dvTBLNasabah = New DataView(dsTBLNasabah.Tables(0), Teks, "No_ID ASC",
        DataViewRowState.CurrentRows)
        If dvTBLNasabah.Count > 0 Then
            Dim dtRekening As New DataTable
            Dim Bacateks As String
            Bacateks = "SELECT * FROM TBJ_Nasabah_Q WHERE No_ID = '" +
                Replace(dvTBLNasabah(0).Row(0).ToString, "'", "''") + "'"
            DataTableCreate(Bacateks, dtRekening)
            If dtRekening.Rows.Count > 0 Then
                For Each row As DataRow In dtRekening.Rows
                    ' Same layout as the term savings message, but this view supplies
                    ' Nama_Nasabah, Tgl_Simpan and Sisa, and there are no Jenis or Premi lines.
                    Await sendMessage(uid, "``` Rekening   : " & row.Item("No_Rek") & " " & vbNewLine &
                                      " " & "Nama       : " & row.Item("Nama_Nasabah") & "" & vbNewLine &
                                      " " & "Suku Bunga : " & Format(row.Item("Suku_Bunga"), "###,##0.#0") & "%" & vbNewLine &
                                      " " & "Tg. Buka   : " & Format(row.Item("Tgl_Simpan"), "dd-MM-yyy") & "" & vbNewLine &
                                      " " & "J.Tempo    : " & Format(row.Item("JT"), "dd-MM-yyy") & "" & vbNewLine &
                                      " " & "Saldo      : " & Format(row.Item("Sisa"), "###,##0") & "```", RKM_TBJ)
                Next
            Else
                Await sendMessage(uid, "Oops, Anda belum mempunyai Rekening Deposito",
                          RKM_Default)
            End If
        Else
            Await sendMessage(uid, "Oops, Anda belum Terdaftar." + vbNewLine + "Silahkan Mendaftar Terlebih Dahulu",
                              RKM_Register)
        End If
    End Function
    Private Async Function CEK_Saldo_Pinjaman() As Task
        Dim Teks As String
        Teks = "TelegramID='" + Replace(uid, "'", "''") + "'"
        dvTBLNasabah = New DataView(dsTBLNasabah.Tables(0), Teks, "No_ID ASC",
        DataViewRowState.CurrentRows)
        If dvTBLNasabah.Count > 0 Then
            Dim dtKredit As New DataTable
            Dim Bacateks As String
            Bacateks = "SELECT * FROM Piutang_B_Nasabah_Q WHERE No_ID = '" +
                Replace(dvTBLNasabah(0).Row(0).ToString, "'", "''") + "' AND Sisa>1000"
            DataTableCreate(Bacateks, dtKredit)
            If dtKredit.Rows.Count > 0 Then
                For Each row As DataRow In dtKredit.Rows
                    Await sendMessage(uid, "``` Rekening      : " & row.Item("No_Rek") & " " & vbNewLine &
                                      " " & "Nama          : " & row.Item("Nama_Nasabah") & "" & vbNewLine &
                                      " " & "Pinjaman Awal : " & Format(row.Item("Pinjaman"), "###,##0") & "" & vbNewLine &
                                      " " & "Suku Bunga    : " & Format(row.Item("Bunga"), "###,##0.#0") & "% " & row.Item("Jenis") & "" & vbNewLine &
                                      " " & "Saldo         : " & Format(row.Item("Sisa"), "###,##0") & "```", RKM_Kredit)
                Next
            Else
                Await sendMessage(uid, "Oops, Anda belum mempunyai Rekening Pinjaman",
                          RKM_Default)
            End If
        Else
            Await sendMessage(uid, "Oops, Anda belum Terdaftar." + vbNewLine + "Silahkan Mendaftar Terlebih Dahulu",
                          RKM_Register)
        End If
    End Function

End Module
