Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Threading
Imports System.Windows
Imports MetroFramework
Imports Telegram.Bot
Imports Telegram.Bot.Args
Imports Telegram.Bot.Exceptions
Imports Telegram.Bot.Types
Imports Telegram.Bot.Types.Enums
Imports Telegram.Bot.Types.InlineQueryResults
Imports Telegram.Bot.Types.InputFiles
Imports Telegram.Bot.Types.ReplyMarkups

Partial Module Telegrams
    ''' <summary>
    ''' Routes one polled update. A callback query goes to CallbackQuery. A text message first
    ''' stores its chat id and text in uid and msg, the same variables CallbackQuery sets, and then
    ''' goes to MessageHandler. Any other kind of update is dropped.
    ''' </summary>
    Public Async Function HandleUpdateAsync(botClient As ITelegramBotClient, update As Update, cancellationToken As CancellationToken) As Task
        If update.Type = UpdateType.CallbackQuery Then
            Await CallbackQuery(update.CallbackQuery)
        ElseIf update.Message IsNot Nothing AndAlso update.Message.Type = MessageType.Text Then
            uid = update.Message.Chat.Id
            msg = update.Message.Text
            If uid <> Nothing And msg <> Nothing Then
                Await MessageHandler(uid, msg)
            End If
        End If
    End Function
    ''' <summary>
    ''' Sends Markdown text with a reply keyboard, passing msgid, last set by CallbackQuery, as the
    ''' thread id; a failed send is logged instead of thrown.
    ''' </summary>
    Public Async Function sendMessage(destID As String, Text As String, RKM As ReplyKeyboardMarkup) As Task
        Try
            Await BOT.SendMessage(destID, Text, messageThreadId:=msgid, parseMode:=ParseMode.Markdown, replyMarkup:=RKM)
        Catch ex As Exception
            Logging(Now.ToString & ": ERROR Send " & ex.Message & "")
        End Try
    End Function
    Public Async Function sendInlineMessage(destID As String, Text As String, RKM As InlineKeyboardMarkup) As Task
        Try
            Await BOT.SendMessage(destID, Text, messageThreadId:=msgid, parseMode:=ParseMode.Markdown, replyMarkup:=RKM)
        Catch ex As Exception
            Logging(Now.ToString & ": ERROR Send " & ex.Message & "")
        End Try
    End Function
    ''' <summary>
    ''' Moves a member through a purchase by button presses. The step saved for the member picks the
    ''' branch, and each branch saves the choice with the next step's name before showing the next
    ''' choice, so the order is operator, nominal, account, then a typed phone or customer number.
    ''' </summary>
    Private Async Function CallbackQuery(e As CallbackQuery) As Task
        Dim STP As String = ""
        uid = e.From.Id.ToString
        msg = e.Data
        msgid = e.Message.MessageId
        If uid <> Nothing And msg <> Nothing Then
            ''ANSWER
            Try
                ' The pressed message is deleted so its buttons cannot be pressed again; errors
                ' from answering or deleting are swallowed so the step still runs.
                Await BOT.AnswerCallbackQuery(e.Id, "Meminta Data....")
                Await BOT.DeleteMessage(uid, msgid)
            Catch exp As Exception

            End Try

            ''MENU


            If msg = "BELI" Then
                DELETE_UsucessTrx(uid)
                Await PREPAID(uid, "Silahkan Pilih Operator")
            ElseIf msg = "BAYAR" Then

            ElseIf msg = "KEMBALI" Then
            Else
                ' No saved step means no open order, so the pressed data is taken as an operator
                ' name from the PREPAID keyboard.
                STP = CEK_Steps(uid, "Steps")
                If STP = "" Then
                    ''PAKETDATA
                    Save_PulsaOP(uid, msg, "Request Nominal")
                    Await PilihNominal(uid, "Pilih Nominal :", msg)

                ElseIf STP = "Request Nominal" Then
                    ' Button data is read as nominal#price#HPP, so "10000#Rp.10500#10200" gives
                    ' Nom 10000, Harga 10500 and HPP 10200; data with fewer than three parts
                    ' throws here.
                    Dim Data() As String = msg.Split("#")
                    Dim Nom As String = Data(0)
                    Harga = Data(1).Replace("Rp.", "")
                    HPP = Data(2)

                    Save_Nominal(uid, Nom, Harga, "Request TBS_Rek", HPP)

                    Await PilihTBS(uid, "Pilih Rekening :")

                ElseIf STP = "Request TBS_Rek" Then
                    ' The price of this member's own open order (Steps, PulsaOP, Nominal, IDPEL, Harga, ...).
                    Dim Harga As Double = CEK_Steps(uid, "All").Split("#")(4)
                    Dim Data() As String = msg.Split("#")
                    Dim TBS As String = Data(0)
                    ' Account data is read as account#Saldo : balance. With balance 50000 and
                    ' price 10500 the check passes and 39500 is saved as what is left, while a
                    ' balance equal to the price is refused.
                    Dim saldo As Double = Data(1).Replace("Saldo : ", "")

                    If saldo > Harga Then

                        Save_TBSRek(uid, TBS, "Request IDPEL", saldo - Harga)

                        Await sendMessage(uid, "Masukan No. HP/ID Pelanggan :", RKM_Default)
                    Else
                        Await sendMessage(uid, "Saldo Tidak Cukup", RKM_Default)
                    End If
                End If
            End If

        End If

    End Function
    Public Async Function PREPAID(destID As String, Text As String) As Task
        Dim Keys As New List(Of String)

        ' One button per price-list row, its label and callback data both the operator name, so an
        ' operator on several rows gets several buttons.
        For Each row As DataRow In dtMopul_Pricelist.Rows
            Keys.Add(row.Item("Operator").ToString)
        Next

        Dim RKM As InlineKeyboardMarkup = GetInlineKeyboard(Keys.ToArray, Keys.ToArray)

        Try

            Await BOT.SendMessage(destID, Text, messageThreadId:=msgid, parseMode:=ParseMode.Markdown, replyMarkup:=RKM)
        Catch ex As Exception
            Logging(Now.ToString & ": ERROR Send " & ex.Message & "")
        End Try

    End Function


End Module
