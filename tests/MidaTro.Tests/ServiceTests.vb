' Each job of the library through LoyaltyApiStaging, against the stand-in rewards service.
<Collection("Service")>
Public Class ServiceTests

    Private ReadOnly m_sfService As ServiceFixture

    Public Sub New(ByVal sfService As ServiceFixture)
        m_sfService = sfService
    End Sub

    Private Shared Function IDs(ByVal lstTransactions As List(Of Transaction)) As List(Of Integer)
        Return lstTransactions.Select(Function(t) t.TransactionID).ToList()
    End Function

    <Fact>
    Public Sub OpenSessionWithAndWithoutPinReadsTheStore()
        Dim apiPlain As LoyaltyApiStaging = m_sfService.OpenSession()
        Assert.True(apiPlain.IsSessionOpen)
        ' The test expects the fixture account's multiplier to be 1.5, the same figure
        ' UpdateStoreBalanceReadsTheBalanceAfterOrders relies on.
        Assert.Equal(1.5D, apiPlain.StoreMultiplier)
        apiPlain.BeginPayWithPoints(10D)

        Dim apiPin As LoyaltyApiStaging = m_sfService.OpenSession(ServiceFixture.PinCode)
        Assert.True(apiPin.IsSessionOpen)
        Assert.Equal(apiPlain.StoreBalance + 10D, apiPin.StoreBalance)
    End Sub

    <Fact>
    Public Sub CloseSessionEndsItAndClearsTheStore()
        Dim api As LoyaltyApiStaging = m_sfService.OpenSession()
        api.CloseSession()
        Assert.False(api.IsSessionOpen)
        ' Closing resets the multiplier and the balance to zero, and the same object can then open
        ' a new session.
        Assert.Equal(0D, api.StoreMultiplier)
        Assert.Equal(0D, api.StoreBalance)
        api.OpenSession(ServiceFixture.Email, ServiceFixture.Password)
        Assert.True(api.IsSessionOpen)
    End Sub

    <Fact>
    Public Sub VerifyPinCodeTellsRightFromWrong()
        Dim api As LoyaltyApiStaging = m_sfService.OpenSession()
        Assert.True(api.VerifyPinCode(ServiceFixture.PinCode))
        Assert.False(api.VerifyPinCode("0000"))
    End Sub

    <Fact>
    Public Sub UpdateStoreBalanceReadsTheBalanceAfterOrders()
        Dim api As LoyaltyApiStaging = m_sfService.OpenSession()
        Dim decBefore As Decimal = api.StoreBalance
        Dim apiOther As LoyaltyApiStaging = m_sfService.OpenSession()
        apiOther.BeginPayWithCash(10D)
        apiOther.BeginPayWithPoints(20D)
        ' The orders go through a second session, so this session's StoreBalance stays as it was
        ' read at open until UpdateStoreBalance asks the service.
        Assert.Equal(decBefore, api.StoreBalance)
        api.UpdateStoreBalance()
        ' Worked: the cash order takes 10 x 1.5 = 15 off and the points order adds 20, a net
        ' change of +5.
        Assert.Equal(decBefore - 10D * 1.5D + 20D, api.StoreBalance)
    End Sub

    <Fact>
    Public Sub BeginTransactionsReturnPendingOrders()
        Dim api As LoyaltyApiStaging = m_sfService.OpenSession()
        Dim tCash As Transaction = api.BeginPayWithCash(12.5D)
        Dim tPoints As Transaction = api.BeginPayWithPoints(3D)
        Dim tRefund As Transaction = api.BeginRefund(-3D, tPoints.TransactionID)

        Assert.Equal(TransactionTypeEnum.PayWithCash, tCash.TransactionType)
        Assert.Equal(TransactionTypeEnum.PayWithPoints, tPoints.TransactionType)
        Assert.Equal(TransactionTypeEnum.Refund, tRefund.TransactionType)
        Assert.All({tCash, tPoints, tRefund}, Sub(t) Assert.Equal(TransactionStatusEnum.Pending, t.TransactionStatus))
        Assert.True(tCash.TransactionID < tPoints.TransactionID AndAlso tPoints.TransactionID < tRefund.TransactionID)
        Assert.InRange(tRefund.TransactionTimestamp, DateTime.Now.AddMinutes(-1), DateTime.Now)
    End Sub

    <Fact>
    Public Sub CancelTransactionRemovesTheOrderAndItsBalanceChange()
        Dim api As LoyaltyApiStaging = m_sfService.OpenSession()
        Dim decBefore As Decimal = api.StoreBalance
        Dim tCash As Transaction = api.BeginPayWithCash(4D)
        api.CancelTransaction(tCash.TransactionID)

        api.UpdateStoreBalance()
        ' The cash order of 4 took 4 x 1.5 = 6 off; cancelling puts the 6 back, so the balance
        ' equals the one read before.
        Assert.Equal(decBefore, api.StoreBalance)
        Assert.DoesNotContain(tCash.TransactionID, IDs(api.GetTransactions()))
        Dim ex As LoyaltyException = Assert.Throws(Of LoyaltyException)(Sub() api.CancelTransaction(tCash.TransactionID))
        Assert.Equal("order_not_found", ex.ErrorCode)
    End Sub

    <Fact>
    Public Sub GetTransactionsListsEveryPage()
        Dim api As LoyaltyApiStaging = m_sfService.OpenSession()
        Dim intBefore As Integer = api.GetTransactions().Count
        Dim lstNew As List(Of Integer) = Enumerable.Range(1, 11).Select(Function(i) api.BeginPayWithPoints(i).TransactionID).ToList()

        Dim lstAll As List(Of Integer) = IDs(api.GetTransactions())
        Assert.Equal(intBefore + 11, lstAll.Count)
        Assert.Equal(lstAll.Count, lstAll.Distinct().Count())
        Assert.All(lstNew, Sub(intID) Assert.Contains(intID, lstAll))
    End Sub

    <Fact>
    Public Sub GetTransactionsAppliesTheFilters()
        Dim api As LoyaltyApiStaging = m_sfService.OpenSession()
        Dim tCash As Transaction = api.BeginPayWithCash(1D)
        Dim tPoints As Transaction = api.BeginPayWithPoints(2D)
        ' Accepting the points order makes it complete, while the cash order stays pending.
        m_sfService.Accept(tPoints)

        Dim lstCash As List(Of Transaction) = api.GetTransactions(New Filter With {.TransactionType = TransactionFilterTypeEnum.PayWithCash})
        Assert.Contains(tCash.TransactionID, IDs(lstCash))
        Assert.All(lstCash, Sub(t) Assert.Equal(TransactionTypeEnum.PayWithCash, t.TransactionType))

        Dim lstPending As List(Of Transaction) = api.GetTransactions(Filter.Pending())
        Assert.Contains(tCash.TransactionID, IDs(lstPending))
        Assert.DoesNotContain(tPoints.TransactionID, IDs(lstPending))

        Dim lstComplete As List(Of Transaction) = api.GetTransactions(Filter.Complete())
        Assert.Contains(tPoints.TransactionID, IDs(lstComplete))
        Assert.All(lstComplete, Sub(t) Assert.Equal(TransactionStatusEnum.Complete, t.TransactionStatus))

        Dim lstToday As List(Of Integer) = IDs(api.GetTransactions(Filter.Today()))
        Assert.Contains(tCash.TransactionID, lstToday)
        Assert.Contains(tPoints.TransactionID, lstToday)
        ' The Thai calendar counts years from another era; the order must still be found, so the
        ' dates sent for the filter must not follow the current culture's calendar.
        Assert.Contains(tCash.TransactionID, IDs(ServiceFixture.InThaiCulture(Function() api.GetTransactions(Filter.Today()))))
    End Sub

    <Fact>
    Public Sub GetTransactionStausFollowsTheOrder()
        Dim api As LoyaltyApiStaging = m_sfService.OpenSession()
        Dim tPoints As Transaction = api.BeginPayWithPoints(5D)
        Assert.Equal(TransactionStatusEnum.Pending, api.GetTransactionStaus(tPoints))
        m_sfService.Accept(tPoints)
        Assert.Equal(TransactionStatusEnum.Complete, api.GetTransactionStaus(tPoints))
        Assert.Equal(TransactionStatusEnum.Complete, ServiceFixture.InThaiCulture(Function() api.GetTransactionStaus(tPoints)))
        Assert.Equal(TransactionStatusEnum.Pending, api.GetTransactionStaus(api.BeginRefund(-5D, tPoints.TransactionID)))
    End Sub

    <Fact>
    Public Sub ServiceAndSessionErrorsThrow()
        Dim apiRefused As New LoyaltyApiStaging
        ' A wrong password gets 401 invalid_credentials, raised as a LoyaltyException.
        Dim ex As LoyaltyException = Assert.Throws(Of LoyaltyException)(Sub() apiRefused.OpenSession(ServiceFixture.Email, "wrong"))
        Assert.Equal("invalid_credentials", ex.ErrorCode)
        ex = Assert.Throws(Of LoyaltyException)(Sub() apiRefused.OpenSession(ServiceFixture.Email, ServiceFixture.Password, "0000"))
        Assert.Equal("invalid_pin_code", ex.ErrorCode)
        Assert.False(apiRefused.IsSessionOpen)
        ex = Assert.Throws(Of LoyaltyException)(Function() apiRefused.GetTransactions())
        ' Unlike the Begin calls in ClientCheckTests, GetTransactions without a session is
        ' expected to reach the service, which refuses the missing token as invalid_token.
        Assert.Equal("invalid_token", ex.ErrorCode)

        Dim api As LoyaltyApiStaging = m_sfService.OpenSession()
        Assert.Throws(Of InvalidOperationException)(Sub() api.OpenSession(ServiceFixture.Email, ServiceFixture.Password))
        ex = Assert.Throws(Of LoyaltyException)(Function() api.BeginRefund(-1D, api.BeginPayWithCash(1D).TransactionID))
        Assert.Equal("invalid_refund", ex.ErrorCode)
        ' amount x store_multiplier overflows Decimal in the service, which answers 500.
        ex = Assert.Throws(Of LoyaltyException)(Function() api.BeginPayWithCash(Decimal.MaxValue))
        ' A 5xx body has a status but no error_code, so ErrorCode holds the status as text.
        Assert.Equal("500", ex.ErrorCode)

        Dim tCancelled As Transaction = api.BeginPayWithCash(2D)
        api.CancelTransaction(tCancelled.TransactionID)
        ex = Assert.Throws(Of LoyaltyException)(Function() api.GetTransactionStaus(tCancelled))
        Assert.Equal("no_transaction", ex.ErrorCode)
    End Sub

End Class
