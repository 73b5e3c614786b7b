' Starts one stand-in from the command line:
'   sql PORT DBFILE [SCRIPT.sql ...]   SQL Server (TDS) on SQLite; scripts make DBFILE anew
'   bot PORT TOKEN                     Telegram Bot API and its user side
'   topup PORT USER KEY PRODUCTS       the top-up provider
Module Program
    Sub Main(args As String())
        Select Case args(0)
            Case "sql" : Dim s As New SqlServerStub(CInt(args(1)), args(2), args.Skip(3).ToArray())
            Case "bot" : Dim s As New BotApiStub(CInt(args(1)), args(2))
            Case "topup" : Dim s As New TopupStub(CInt(args(1)), args(2), args(3), args(4))
        End Select
        Console.WriteLine(args(0) & " listening on 127.0.0.1:" & args(1))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
