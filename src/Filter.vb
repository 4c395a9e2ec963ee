''' <summary>
''' Filter class. Provides methods for configuring filters for GetTransactions() or GetTransactionStatus().
''' </summary>
Public Class Filter

    ' Transaction type
    Public Property TransactionType As TransactionFilterTypeEnum = TransactionFilterTypeEnum.Any

    ' Transaction status
    Public Property TransactionStatus As TransactionFilterTypeEnum = TransactionFilterTypeEnum.Any

    ' Start timestamp
    Public Property StartTimestamp As DateTime = DateTime.MinValue

    ' End timestamp
    Public Property EndTimestamp As DateTime = DateTime.MaxValue

    ''' <summary>
    ''' Pending method. Filters for Pending transactions only.
    ''' </summary>
    ''' <returns>Filter object (Pending)</returns>
    Public Shared Function Pending() As Filter
        ' The status reuses the type enum. GetTransactions sends PayWithCash as state pending.
        Return New Filter With {.TransactionStatus = TransactionFilterTypeEnum.PayWithCash}
    End Function

    ''' <summary>
    ''' Complete method. Filters for Complete transactions only.
    ''' </summary>
    ''' <returns>Filter object (Complete)</returns>
    Public Shared Function Complete() As Filter
        ' The status reuses the type enum. GetTransactions sends PayWithPoints as state
        ' accepted.
        Return New Filter With {.TransactionStatus = TransactionFilterTypeEnum.PayWithPoints}
    End Function

    ''' <summary>
    ''' Today method. Filters for transactions from Today only. Timeframe is configured.
    ''' </summary>
    ''' <returns>Filter object (Today)</returns>
    Public Shared Function Today() As Filter
        ' The range runs from local midnight today to the next midnight. Both values keep Kind
        ' Local from DateTime.Now, so the query carries the offset.
        Dim fFilter As New Filter
        Dim dtmToday As DateTime = DateTime.Now
        fFilter.StartTimestamp = dtmToday.Date
        fFilter.EndTimestamp = dtmToday.Date.AddDays(1)
        Return fFilter
    End Function

    ''' <summary>
    ''' ThisWeek method. Filters for transactions from This Week only. Timeframe is configured according the the current culture's week start.
    ''' </summary>
    ''' <returns>Filter object (ThisWeek)</returns>
    Public Shared Function ThisWeek() As Filter
        Return ThisWeek(Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek)
    End Function

    ''' <summary>
    ''' ThisWeek method. Filters for transactions from This Week only. Timeframe is configured according to the dowFirstDayOfWeek parameter.
    ''' </summary>
    ''' <returns>Filter object (ThisWeek)</returns>
    Public Shared Function ThisWeek(ByVal dowFirstDayOfWeek As DayOfWeek) As Filter
        Dim fFilter As New Filter
        Dim dtmThisWeek As DateTime = DateTime.Now
        ' DayOfWeek runs from Sunday 0 to Saturday 6. With Wednesday (3) and a Saturday start
        ' (6): 3-6=-3, plus 7 gives 4, so the week began four days ago.
        Dim intDayDifference As Integer = dtmThisWeek.Date.DayOfWeek - dowFirstDayOfWeek
        If intDayDifference < 0 Then intDayDifference += 7
        dtmThisWeek = dtmThisWeek.Date.AddDays(-intDayDifference)
        fFilter.StartTimestamp = dtmThisWeek
        fFilter.EndTimestamp = dtmThisWeek.AddDays(7)
        Return fFilter
    End Function

    ''' <summary>
    ''' ThisMonth method. Filters for transactions from This Month only. 
    ''' </summary>
    ''' <returns>Filter object (ThisMonth)</returns>
    Public Shared Function ThisMonth() As Filter
        Dim fFilter As New Filter
        Dim dtmThisMonth As DateTime = DateTime.Now
        ' This constructor gives Kind Unspecified, so this filter's query timestamps carry no
        ' offset.
        dtmThisMonth = New DateTime(dtmThisMonth.Year, dtmThisMonth.Month, 1)
        fFilter.StartTimestamp = dtmThisMonth
        fFilter.EndTimestamp = dtmThisMonth.AddMonths(1)
        Return fFilter
    End Function

End Class
