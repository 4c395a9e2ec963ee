''' <summary>
''' ILoyaltyApi interface. The members that COM callers reach on LoyaltyApiProduction and LoyaltyApiStaging.
''' </summary>
<System.Runtime.InteropServices.ComVisibleAttribute(True)>
Public Interface ILoyaltyApi

    ReadOnly Property IsSessionOpen As Boolean
    ''' <summary>
    ''' DeviceUid is the only member here that a caller sets; the example and ServiceFixture give it
    ''' a new Guid before OpenSession.
    ''' </summary>
    Property DeviceUid As Guid
    ReadOnly Property StoreMultiplier As Decimal
    ReadOnly Property StoreBalance As Decimal

    Sub OpenSession(ByVal strEmail As String, strPassword As String, Optional ByVal strPinCode As String = Nothing)
    Sub CloseSession()
    Function VerifyPinCode(ByVal strPinCode As String) As Boolean
    Sub UpdateStoreBalance()
    Function BeginPayWithCash(ByVal decAmount As Decimal) As Transaction
    Function BeginPayWithPoints(ByVal decAmount As Decimal) As Transaction
    ''' <summary>
    ''' In the tests the refund amount is negative, and intTransactionID names a Pay-With-Points
    ''' transaction.
    ''' </summary>
    Function BeginRefund(ByVal decAmount As Decimal, intTransactionID As Integer) As Transaction
    Sub CancelTransaction(intTransactionID As Integer)

End Interface
