' Starts the Telegram bot with the token and API server from settings, connects the update and
' error handlers, and checks the connection before logging success. The keyboard setup runs after
' the Try block, so it happens even when startup fails.
Imports System.Net
Imports System.Runtime.Versioning
Imports Telegram.Bot
Imports Telegram.Bot.Exceptions
Imports Telegram.Bot.Polling
Imports Telegram.Bot.Types
Imports Telegram.Bot.Types.Enums
Imports Telegram.Bot.Types.InlineQueryResults
Imports Telegram.Bot.Types.ReplyMarkups

Partial Module Telegrams
    Public Async Sub InitBot()
        Try
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            BOT = New TelegramBotClient(New TelegramBotClientOptions(My.Settings.TelegramToken, My.Settings.BotApiServer), Nothing)

            'Run BOT receive mode
            BOT.StartReceiving(AddressOf HandleUpdateAsync, AddressOf HandleErrorAsync, Nothing, Nothing)

            ' GetMe confirms that the token and server work; if it throws, the Catch runs, so "Bot
            ' Started" is logged only after it succeeds.
            Await BOT.GetMe()
            Logging(Now.ToString & ": " & "Bot Started")
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Logging(Now.ToString & ": " & ex.Message)
        End Try

        ' Two rows of buttons, BELI and BAYAR, then KEMBALI; each button's callback data is its
        ' own label.
        IRKM_ECommerce = New InlineKeyboardMarkup(New InlineKeyboardButton()() {
            New InlineKeyboardButton() {
            InlineKeyboardButton.WithCallbackData("BELI"),
            InlineKeyboardButton.WithCallbackData("BAYAR")
            },
            New InlineKeyboardButton() {
            InlineKeyboardButton.WithCallbackData("KEMBALI")
            }
        })

        ' ResizeKeyboard lets Telegram shrink each reply keyboard to fit its buttons.
        RKM_Default.ResizeKeyboard = True
        RKM_Tabungan.ResizeKeyboard = True
        RKM_Kredit.ResizeKeyboard = True
        RKM_Register.ResizeKeyboard = True
        RKM_ECommerce.ResizeKeyboard = True
    End Sub

End Module
