''' <summary>
''' The start: loads the members, their savings accounts and the operators, then starts the bot.
''' </summary>
Public Class AppContext
    Inherits ApplicationContext

    Public Sub New()
        Load_TBLNasabah()
        Load_TBS_Nasabah()
        DataTableCreate("SELECT Operator FROM MoPulPriceList GROUP BY Operator ORDER BY Operator", dtMopul_Pricelist)
        InitBot()
    End Sub
End Class
