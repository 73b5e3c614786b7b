Imports System.Data.SqlClient
Imports Telegram.Bot
Imports Telegram.Bot.Types.ReplyMarkups
Imports System.Data
Imports System.Threading.Tasks

Partial Module Telegrams

    ''' <summary>
    ''' PilihNominal loads one operator's price list sorted by Harga, removes a fixed set of product
    ''' codes, and replies to the current message (msgid) with one inline button per remaining
    ''' product. Any failure while loading is logged and the function returns without sending
    ''' anything.
    ''' </summary>
    Public Async Function PilihNominal(destID As String, Text As String, PulsaOP As String) As Task
        Public_Var.strSQLPrepaidOP = "SELECT Kode,Nominal,Harga,HPP,Operator FROM MoPulPriceList WHERE Operator=@Operator Order By Harga"
        Try
            Public_Var.cmdPrepaidOP = New SqlCommand
            Public_Var.cmdPrepaidOP.Connection = Public_Var.SQL_Conn.Open
            Public_Var.cmdPrepaidOP.CommandType = CommandType.Text
            Public_Var.cmdPrepaidOP.CommandText = Public_Var.strSQLPrepaidOP
            ' A Nothing operator is passed as an empty string, so the query then matches only rows
            ' whose Operator is empty.
            Public_Var.cmdPrepaidOP.Parameters.AddWithValue("@Operator", If(PulsaOP, ""))
            Public_Var.daPrepaidOP = New SqlDataAdapter(Public_Var.cmdPrepaidOP)
            ' The shared dataset is cleared first so rows from an earlier operator's lookup do not
            ' mix into this table.
            Public_Var.dsPrepaidOP.Clear()
            Public_Var.daPrepaidOP.Fill(Public_Var.dsPrepaidOP, "MDT_PrepaidOP")

            Public_Var.dtPrepaidOP = Public_Var.dsPrepaidOP.Tables("MDT_PrepaidOP")
            Dim dr As DataRow()

            ' Each Select matches one product code and its rows are only marked deleted here; a
            ' code that is not in the list gives an empty array, and nothing happens.
            dr = Public_Var.dtPrepaidOP.Select("Kode='htelkomselTEL3HR'")
            For Each row As DataRow In dr
                row.Delete()
            Next

            dr = Public_Var.dtPrepaidOP.Select("Kode='xld150AN30'")
            For Each row As DataRow In dr
                row.Delete()
            Next

            dr = Public_Var.dtPrepaidOP.Select("Kode='xld250AN30'")
            For Each row As DataRow In dr
                row.Delete()
            Next

            dr = Public_Var.dtPrepaidOP.Select("Kode='xld300AN90'")
            For Each row As DataRow In dr
                row.Delete()
            Next

            dr = Public_Var.dtPrepaidOP.Select("Kode='xld325AN30'")
            For Each row As DataRow In dr
                row.Delete()
            Next

            dr = Public_Var.dtPrepaidOP.Select("Kode='xld400AN7'")
            For Each row As DataRow In dr
                row.Delete()
            Next

            dr = Public_Var.dtPrepaidOP.Select("Kode='xld500AN30'")
            For Each row As DataRow In dr
                row.Delete()
            Next

            dr = Public_Var.dtPrepaidOP.Select("Kode='xld500AN90'")
            For Each row As DataRow In dr
                row.Delete()
            Next
            ' Removes the deleted rows from Rows, which the buttons below are built from.
            Public_Var.dtPrepaidOP.AcceptChanges()

        Catch ex As Exception
            Call Logging(Now.ToString + ": ERROR Pilih Nominal " + ex.Message)
            ' Leaving here skips the keyboard entirely, so a partly loaded list is never offered.
            Exit Function
        End Try

        Dim buttonNominal As New List(Of String)
        Dim buttonKode As New List(Of String)
        ' Each row gives a label and matching callback data. For example, Nominal 10000, Harga
        ' 11500 and HPP 11000 give the label "10000#Rp.11,500" in an en-US style culture and the
        ' data "10000#11500#11000".
        For Each DtRow As DataRow In Public_Var.dtPrepaidOP.Rows
            buttonNominal.Add(DtRow("Nominal").ToString + "#" + "Rp." + Format(DtRow("Harga"), "###,##0"))
            buttonKode.Add(DtRow("Nominal").ToString + "#" + DtRow("Harga").ToString + "#" + DtRow("HPP").ToString)
        Next
        Dim marKup As InlineKeyboardMarkup = GetInlineKeyboard(buttonNominal.ToArray, buttonKode.ToArray)

        Try
            ' AllowSendingWithoutReply lets the message go out even when msgid no longer points to
            ' a message. A send error is only logged.
            Await BOT.SendMessage(
            chatId:=destID,
            replyParameters:=New Types.ReplyParameters With {.MessageId = msgid, .AllowSendingWithoutReply = True},
            text:=Text,
            parseMode:=Types.Enums.ParseMode.Markdown,
            replyMarkup:=marKup)
        Catch ex As Exception
            Call Logging(Now.ToString + ": ERROR Send " + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' PilihTBS reloads the savings accounts, finds the member whose TelegramID is destID, and
    ''' offers one button per savings account, ordered by No_Rek.
    ''' </summary>
    Public Async Function PilihTBS(destID As String, Text As String) As Task
        Dim buttonNoRek As New List(Of String)
        Dim strcom As String
        Dim strsearchTBS As String

        ' The reload runs before dsTBS_Nasabah is read, so the account view below is built from
        ' the refreshed data.
        Call Load_TBS_Nasabah()
        strcom = "TelegramID='" + destID + "'"
        Public_Var.dvTBLNasabah = New DataView(Public_Var.dsTBLNasabah.Tables(0), strcom, "No_ID ASC", DataViewRowState.CurrentRows)
        If Public_Var.dvTBLNasabah.Count > 0 Then
            ' The first column of the lowest-No_ID member row is matched against No_ID in the
            ' savings accounts.
            strsearchTBS = "No_ID='" + Public_Var.dvTBLNasabah.Item(0).Row.Item(0).ToString + "'"
            Public_Var.dvTBS_Nasabah = New DataView(Public_Var.dsTBS_Nasabah.Tables(0), strsearchTBS, "No_Rek ASC", DataViewRowState.CurrentRows)
            If Public_Var.dvTBS_Nasabah.Count > 0 Then
                Dim row As DataRow
                For Each drv As DataRowView In Public_Var.dvTBS_Nasabah
                    row = drv.Row
                    buttonNoRek.Add(row.Item("No_Rek").ToString + "#" + "Saldo : " + Format(row.Item("Saldo"), "###,##0"))
                Next

                ' The same strings serve as both label and callback data, so a pressed button
                ' returns the account number together with its "Saldo : " text.
                Dim marKup As InlineKeyboardMarkup = GetInlineKeyboard(buttonNoRek.ToArray, buttonNoRek.ToArray)

                Try
                    Await BOT.SendMessage(
                    chatId:=destID,
                    replyParameters:=New Types.ReplyParameters With {.MessageId = msgid, .AllowSendingWithoutReply = True},
                    text:=Text,
                    parseMode:=Types.Enums.ParseMode.Markdown,
                    replyMarkup:=marKup)
                Catch ex As Exception
                    Call Logging(Now.ToString + ": ERROR Send " + ex.Message)
                End Try
            Else
                ' Both not-found replies go to uid, while the keyboard above goes to destID.
                Await sendMessage(uid, "Oops, Anda belum mempunyai Rekening Tabungan", RKM_Default)
            End If
        Else
            Await sendMessage(uid, "Oops, Anda belum Terdaftar." & vbCrLf & "Silahkan Mendaftar Terlebih Dahulu", RKM_Register)
        End If
    End Function

    ''' <summary>
    ''' REGISTER treats the incoming text msg as a phone number and writes the sender's uid into the
    ''' one member row holding that number. RegisteringID is cleared on every outcome except a
    ''' duplicate number.
    ''' </summary>
    Private Async Function REGISTER() As Task
        Dim strsearch As String

        Call Load_TBLNasabah()

        ' The phone text is upper-cased and its single quotes are doubled before it goes into the
        ' filter literal.
        strsearch = "Telephone='" + msg.ToUpper.Replace("'", "''") + "'"
        Public_Var.dvTBLNasabah = New DataView(Public_Var.dsTBLNasabah.Tables(0), strsearch, "No_ID ASC", DataViewRowState.CurrentRows)
        If Public_Var.dvTBLNasabah.Count > 0 Then
            ' When two or more members share the number, registration stops and RegisteringID
            ' stays set, so the next message is treated as another registration attempt.
            If Public_Var.dvTBLNasabah.Count > 1 Then
                Await sendMessage(uid, "Oops, Lebih dari 1 Nasabah ditemukan dengan No.HP " & msg & "." & vbCrLf & "Mohon hubungi " & My.Settings.Naper & " untuk info lebih lanjut", RKM_Register)
                Exit Function
            End If
            Dim row As DataRow
            Dim NoID As String
            Dim NamaNasabah As String
            Dim Alamat As String
            Dim NoIdentitas As String
            ' Exactly one row remains at this point, so the loop only copies that row's fields.
            For Each drv As DataRowView In Public_Var.dvTBLNasabah
                row = drv.Row
                NoID = row.Item("No_ID")
                NamaNasabah = row.Item("Nama_Nasabah")
                Alamat = row.Item("Alamat")
                NoIdentitas = row.Item("No_Identitas")
            Next

            Dim cmdNasabah As New SqlClient.SqlCommand
            Dim pesan As String
            Try
                With cmdNasabah
                    .Connection = Public_Var.SQL_Conn.Open
                    ' uid and NoID travel as parameters, so their values need no quoting.
                    .CommandText = "UPDATE TBLNasabah SET TelegramID=@TelegramID WHERE No_ID=@NoID"
                    .Parameters.AddWithValue("@TelegramID", uid)
                    .Parameters.AddWithValue("@NoID", NoID)
                    .ExecuteNonQuery()
                End With
                ' The member table is reloaded so that later TelegramID lookups see the new link
                ' at once.
                Call Load_TBLNasabah()
                RegisteringID = Nothing
                pesan = "``` " & vbCrLf
                pesan = pesan + "Nasabah dengan" & vbCrLf
                pesan = pesan + "" & vbCrLf
                pesan = pesan + "Nomor HP     : " & msg & vbCrLf
                pesan = pesan + "Nama         : " & NamaNasabah & vbCrLf
                pesan = pesan + "Alamat       : " & Alamat & vbCrLf
                pesan = pesan + "No Identitas : " & NoIdentitas & vbCrLf
                pesan = pesan + "" & vbCrLf
                pesan = pesan + "Berhasil didaftarkan." & "```"
                Await sendMessage(uid, pesan, RKM_Default)
            Catch ex As Exception
                ' On a database error the error is logged and the user gets no reply.
                RegisteringID = Nothing
                Logging(Now.ToString & ": ERROR Register " & ex.Message)
            End Try
        Else
            ' No member holds the number, so registration is reset and the user is asked to check
            ' the number.
            RegisteringID = Nothing
            Await sendMessage(uid, "Oops, Nasabah dengan No.HP " & msg & " tidak ditemukan." & vbCrLf & "Mohon lebih teliti", RKM_Register)
        End If
    End Function

End Module
