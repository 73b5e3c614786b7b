''' <summary>
''' Starts the program in an AppDomain of its own (its module state apart from the running bot)
''' with a token the Bot API refuses, closes the message box it shows, and returns its log.
''' </summary>
Public Class RefusedTokenStart
    Inherits MarshalByRefObject

    Public Function Run(sqlConnection As String, botApiServer As String) As String
        Dim settings = Global.ZenraVia.My.MySettings.Default
        settings("SQLConnection") = sqlConnection
        settings("BotApiServer") = botApiServer
        settings("TelegramToken") = "999:REFUSED"
        Dim logFile = Windows.Forms.Application.StartupPath & "\ErrorLog.txt"
        Dim before = If(File.Exists(logFile), File.ReadAllText(logFile).Length, 0)
        Dim context As New Global.ZenraVia.AppContext()
        BotFixture.WaitFor(Function() Windows.Forms.Application.OpenForms.Count > 0)
        Dim box = Windows.Forms.Application.OpenForms(0)
        box.Invoke(New Action(AddressOf box.Close))
        BotFixture.WaitFor(Function() File.ReadAllText(logFile).Length > before)
        Return File.ReadAllText(logFile).Substring(before)
    End Function
End Class
