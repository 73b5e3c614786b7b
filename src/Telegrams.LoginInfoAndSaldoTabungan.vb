' Answers a Telegram user's login, profile and savings-balance requests. Each method finds the
' user by filtering the cached customer table on TelegramID equal to uid. It copies the customer
' fields into module-level variables shared with the rest of the module. It then replies through
' sendMessage with a reply keyboard. The balance request also reads account rows from the database
' through DataTableCreate.
Imports System.Data.OleDb
Imports Telegram.Bot
Imports Telegram.Bot.Args
Imports Telegram.Bot.Types
Imports Telegram.Bot.Types.Enums
Imports Telegram.Bot.Types.ReplyMarkups
Partial Module Telegrams
    ''' <summary>
    ''' SendMsg only changes what happens to an unregistered user. True sends a registration prompt.
    ''' False stores uid in RegisteringID and asks for the registered phone number.
    ''' </summary>
    Private Async Function LOGIN(Optional SendMsg As Boolean = True) As Task
        Dim tfilter As String

        tfilter = "TelegramID='" & uid & "'"
        ' The view holds current rows sorted by No_ID ascending. If several rows match, the loop
        ' leaves the fields from the last row, which has the highest No_ID.
        dvTBLNasabah = New DataView(dsTBLNasabah.Tables(0), tfilter, "No_ID ASC", DataViewRowState.CurrentRows)
        If dvTBLNasabah.Count > 0 Then 'Sudah terdaftar
            For Each rowView As DataRowView In dvTBLNasabah
                Dim row As DataRow = rowView.Row
                'Get DATA Nasabah
                IDLogin = row("No_ID")
                NamaLogin = row("Nama_Nasabah")
                AlamatLogin = row("Alamat")
                IdentitasLogin = row("No_Identitas")
                PhoneLogin = row("Telephone")
                SexLogin = row("Sex")
                ' Sex is mapped to an honorific for the greeting. Any value other than the two
                ' checked, including an empty one, gets the combined form.
                If SexLogin = "Pria" Then
                    SexLogin = "Bapak"
                ElseIf SexLogin = "Wanita" Then
                    SexLogin = "Ibu"
                Else
                    SexLogin = "Bapak/Ibu"
                End If
            Next
            Wellcome = "Selamat Datang" + vbCrLf +
                " " + SexLogin + " " + NamaLogin + vbCrLf +
                " Saya adalah Robot" + vbCrLf +
                " " + My.Settings.Naper + vbCrLf & " Apa yang bisa saya bantu?"
            Await sendMessage(uid, "``` " + Wellcome + "```", RKM_Default)

        Else 'Validi Belum Terdaftar
            If SendMsg = True Then
                Await sendMessage(uid, "Oops, Anda belum Terdaftar." & vbCrLf & "Silahkan Mendaftar Terlebih Dahulu", RKM_Register)
                Exit Function
            Else
                ' RegisteringID records which user was asked for a phone number, so a later reply
                ' can be tied to that user.
                RegisteringID = uid
                Await sendMessage(uid, "Masukan Nomor HP yang terdaftar", RKM_Register)
                Exit Function
            End If
        End If
    End Function

    Private Async Function My_Info() As Task
        Dim tfilter As String
        'Get DATA Nasabah
        tfilter = "TelegramID='" & uid & "'"
        dvTBLNasabah = New DataView(dsTBLNasabah.Tables(0), tfilter, "No_ID ASC", DataViewRowState.CurrentRows)
        If dvTBLNasabah.Count > 0 Then 'Sudah terdaftar
            For Each rowView As DataRowView In dvTBLNasabah
                Dim row As DataRow = rowView.Row
                ' Unlike LOGIN, this method does not refresh SexLogin.
                IDLogin = row("No_ID")
                NamaLogin = row("Nama_Nasabah")
                AlamatLogin = row("Alamat")
                IdentitasLogin = row("No_Identitas")
                PhoneLogin = row("Telephone")
            Next

            ' The labels are padded to the same width so the colons line up when shown inside the
            ' backtick block.
            Dim srespon As String = "" +
                    vbCrLf + "INFO SAYA" + vbCrLf +
                    "ID Nasabah    : " & IDLogin & vbCrLf +
                    "Nama          : " & NamaLogin & vbCrLf +
                    "Alamat        : " & AlamatLogin & vbCrLf +
                    "No. Identitas : " & IdentitasLogin & vbCrLf +
                    "Phone         : " & PhoneLogin & ""
            Await sendMessage(uid, "``` " + srespon + "```", RKM_Default)
        Else
            Await sendMessage(uid, "Oops, Anda belum Terdaftar." & vbCrLf & "Silahkan Mendaftar Terlebih Dahulu", RKM_Register)
        End If
    End Function

    Private Async Function CEK_Saldo_Tabungan() As Task
        Dim tfilter As String

        tfilter = "TelegramID='" & uid & "'"
        dvTBLNasabah = New DataView(dsTBLNasabah.Tables(0), tfilter, "No_ID ASC", DataViewRowState.CurrentRows)
        If dvTBLNasabah.Count > 0 Then 'Sudah terdaftar 

            Dim dt As New DataTable

            'TBL_NASABAH
            Dim sSQL As String = "SELECT * FROM TBS_Nasabah_Q WHERE No_ID = '" & dvTBLNasabah(0).Row.Item(0).ToString.Replace("'", "''") & "'"
            DataTableCreate(sSQL, dt)
            If dt.Rows.Count > 0 Then
                ' Each account row gets its own message, so a customer with two accounts receives
                ' two replies.
                For Each r As DataRow In dt.Rows
                    Await sendMessage(uid, "``` Rekening   : " & r("No_Rek") & " " & vbCrLf &
                                      " Nama       : " & r("Nama_Nasabah") & "" & vbCrLf &
                                      " Jenis      : " & r("Jenis") & "" & vbCrLf &
                                      " Suku Bunga : " & Format(r("Suku_Bunga"), "###,##0.#0") & "%" & vbCrLf &
                                      " Saldo      : " & Format(r("Saldo"), "###,##0") & "```", RKM_Tabungan)
                Next r
                Exit Function
            Else
                ' The user is registered but the query returned no account rows.
                Await sendMessage(uid, "Oops, Anda belum mempunyai Rekening Tabungan", RKM_Default)
                Exit Function
            End If
        Else 'Belum terdaftar at all
            Await sendMessage(uid, "Oops, Anda belum Terdaftar." & vbCrLf & "Silahkan Mendaftar Terlebih Dahulu", RKM_Register)
            Exit Function
        End If

    End Function

End Module
