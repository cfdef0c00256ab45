Imports Valtatia.Common

Public Class DueDateTests

    <Fact>
    Public Sub DueDateFollowsTheCreditTerms()
        Dim dtmInvoice As New Date(2026, 1, 15, 10, 30, 0)
        Dim dtmToday = Date.Today
        ' Month-end terms are measured from today's month, not the invoice's, and end at 23:59:59
        ' on its last day.
        Dim dtmMonthEnd = New Date(dtmToday.Year, dtmToday.Month, Date.DaysInMonth(dtmToday.Year, dtmToday.Month), 23, 59, 59)

        ' A plain number and "Net 14" both add that many days to the invoice date and keep its
        ' time of day, so text around the number is ignored.
        Assert.Equal(dtmInvoice.AddDays(30), SMSDBOrders.GetDueDateFromCompanyCreditsDays(dtmInvoice, "30"))
        Assert.Equal(dtmInvoice.AddDays(14), SMSDBOrders.GetDueDateFromCompanyCreditsDays(dtmInvoice, "Net 14"))
        Assert.Equal(dtmMonthEnd, SMSDBOrders.GetDueDateFromCompanyCreditsDays(dtmInvoice, "e.o.m."))
        Assert.Equal(dtmMonthEnd.AddDays(10), SMSDBOrders.GetDueDateFromCompanyCreditsDays(dtmInvoice, "10EOM"))
        ' Terms with no number fall back to today, end of day.
        Assert.Equal(dtmToday.AddDays(1).AddSeconds(-1), SMSDBOrders.GetDueDateFromCompanyCreditsDays(dtmInvoice, "ACCOUNT"))
    End Sub

End Class
