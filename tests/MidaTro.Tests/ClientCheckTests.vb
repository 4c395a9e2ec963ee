' The checks that stop a call before any request is sent, and the rules of Filter.
Public Class ClientCheckTests

    <Fact>
    Public Sub ChecksStopCallsBeforeAnyRequest()
        ' This class uses no service fixture, so each call below is expected to fail before any
        ' request is made.
        Dim api As New LoyaltyApiStaging

        ' Empty strings, not only Nothing, are expected to give ArgumentNullException, with the
        ' parameter named.
        Assert.Throws(Of ArgumentNullException)("strEmail", Sub() api.OpenSession("", "secret"))
        Assert.Throws(Of ArgumentNullException)("strPassword", Sub() api.OpenSession("staff@example.com", ""))
        Assert.Throws(Of ArgumentNullException)("strPinCode", Function() api.VerifyPinCode(Nothing))

        ' These arguments would pass the argument checks (BeginRefund takes a negative amount), so
        ' only the missing session can make these calls throw.
        Assert.Throws(Of InvalidOperationException)(Sub() api.CloseSession())
        Assert.Throws(Of InvalidOperationException)(Function() api.VerifyPinCode("1234"))
        Assert.Throws(Of InvalidOperationException)(Sub() api.UpdateStoreBalance())
        Assert.Throws(Of InvalidOperationException)(Function() api.BeginPayWithCash(1D))
        Assert.Throws(Of InvalidOperationException)(Function() api.BeginRefund(-1D, 1))
        Assert.Throws(Of InvalidOperationException)(Sub() api.CancelTransaction(1))

        ' These calls throw ArgumentException even though no session is open, so the argument
        ' checks come before the session check.
        Assert.Throws(Of ArgumentException)("decAmount", Function() api.BeginPayWithCash(0D))
        Assert.Throws(Of ArgumentException)("decAmount", Function() api.BeginPayWithPoints(-1D))
        Assert.Throws(Of ArgumentException)("decAmount", Function() api.BeginRefund(0D, 1))
        ' A refund of -1 passes the amount check; the transaction ID 0 is what fails.
        Assert.Throws(Of ArgumentException)("intTransactionID", Function() api.BeginRefund(-1D, 0))
        Assert.Throws(Of ArgumentException)("intTransactionID", Sub() api.CancelTransaction(0))
        Assert.False(api.IsSessionOpen)
    End Sub

    <Fact>
    Public Sub ThisWeekStartsOnTheGivenDayAndHoldsToday()
        ' All seven DayOfWeek values are tried as the first day of the week.
        For Each dowFirst As DayOfWeek In [Enum].GetValues(GetType(DayOfWeek))
            Dim fFilter As Filter = Filter.ThisWeek(dowFirst)
            Assert.Equal(dowFirst, fFilter.StartTimestamp.DayOfWeek)
            Assert.Equal(TimeSpan.Zero, fFilter.StartTimestamp.TimeOfDay)
            ' For example, on a Wednesday with Monday first, the week starts Monday 00:00 and ends
            ' the next Monday 00:00, and Wednesday lies between.
            Assert.InRange(DateTime.Today, fFilter.StartTimestamp, fFilter.StartTimestamp.AddDays(6))
            Assert.Equal(fFilter.StartTimestamp.AddDays(7), fFilter.EndTimestamp)
        Next
    End Sub

    <Fact>
    Public Sub TodayAndThisMonthSpanTheirPeriod()
        Dim fToday As Filter = Filter.Today()
        Assert.Equal(DateTime.Today, fToday.StartTimestamp)
        Assert.Equal(DateTime.Today.AddDays(1), fToday.EndTimestamp)
        Assert.Equal(DateTimeKind.Local, fToday.StartTimestamp.Kind)

        Dim fMonth As Filter = Filter.ThisMonth()
        Assert.Equal(New DateTime(DateTime.Today.Year, DateTime.Today.Month, 1), fMonth.StartTimestamp)
        Assert.Equal(fMonth.StartTimestamp.AddMonths(1), fMonth.EndTimestamp)
    End Sub

End Class
