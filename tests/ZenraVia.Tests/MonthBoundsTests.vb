''' <summary>
''' Checks the month helpers: last month ends the day before this month's first day and begins on
''' day 1.
''' </summary>
Public Class MonthBoundsTests
    <Fact>
    Public Sub LastMonthEndsTheDayBeforeThisMonthBegins()
        Assert.Equal(Global.ZenraVia.Fungsi.GetFirstDayOfMonth().AddDays(-1), Global.ZenraVia.Fungsi.GetLastDayOfLastMonth())
        Assert.Equal(1, Global.ZenraVia.Fungsi.GetFirstDayOfLastMonth().Day)
    End Sub
End Class
