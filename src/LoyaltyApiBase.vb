Imports Newtonsoft.Json

''' <summary>
''' Subclasses only supply BaseUri. A token that is not Nothing means a session is open, and
''' most public methods throw InvalidOperationException without one.
''' </summary>
Public MustInherit Class LoyaltyApiBase
    Implements ILoyaltyApi

    '-------------------------------------------------------------------------------
    ' Private attributes
    '-------------------------------------------------------------------------------

    Private m_strAuthenticationToken As String = Nothing
    ''' <summary>
    ''' OpenSession sets both store values and CloseSession resets them to 0. Later, only the
    ''' balance is refreshed, by UpdateStoreBalance.
    ''' </summary>
    Private m_decStoreMultiplier As Decimal
    Private m_decStoreBalance As Decimal
    ''' <summary>
    ''' Every serialize and deserialize call uses these settings. Formatting.None keeps each
    ''' request body on one line.
    ''' </summary>
    Private m_jssSettings As New JsonSerializerSettings With {.Formatting = Formatting.None}

    '-------------------------------------------------------------------------------
    ' Abstract methods
    '-------------------------------------------------------------------------------

    ''' <summary>
    ''' BaseUri property. Must be implemented by sub-classes.
    ''' </summary>
    Protected MustOverride ReadOnly Property BaseUri As String

    '-------------------------------------------------------------------------------
    ' Public properties
    '-------------------------------------------------------------------------------

    ''' <summary>
    ''' IsSessionOpen property. If True, then user is logged in, otherwise logged out.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisibleAttribute(True)>
    Public ReadOnly Property IsSessionOpen As Boolean Implements ILoyaltyApi.IsSessionOpen
        Get
            ' Nothing means logged out. CloseSession sets the token back to Nothing only after
            ' the service accepts the delete.
            Return m_strAuthenticationToken IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' DeviceUid property.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisibleAttribute(True)>
    Public Property DeviceUid As Guid Implements ILoyaltyApi.DeviceUid

    ''' <summary>
    ''' StoreMultiplier property.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisibleAttribute(True)>
    Public ReadOnly Property StoreMultiplier As Decimal Implements ILoyaltyApi.StoreMultiplier
        Get
            Return m_decStoreMultiplier
        End Get
    End Property

    ''' <summary>
    ''' StoreBalance property.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisibleAttribute(True)>
    Public ReadOnly Property StoreBalance As Decimal Implements ILoyaltyApi.StoreBalance
        Get
            Return m_decStoreBalance
        End Get
    End Property

    '-------------------------------------------------------------------------------
    ' Public methods
    '-------------------------------------------------------------------------------

    ''' <summary>
    ''' OpenSession method. Logs the user in.
    ''' </summary>
    ''' <param name="strEmail">Email address</param>
    ''' <param name="strPassword">Password</param>
    ''' <param name="strPinCode">Optional staff pin code. If NULL, then the parameter is not passed to the web service.</param>
    <System.Runtime.InteropServices.ComVisibleAttribute(True)>
    Public Sub OpenSession(ByVal strEmail As String, strPassword As String, Optional ByVal strPinCode As String = Nothing) Implements ILoyaltyApi.OpenSession

        ' An empty email or password is rejected the same as Nothing, still as
        ' ArgumentNullException.
        If String.IsNullOrEmpty(strEmail) Then
            Throw New ArgumentNullException("strEmail")
        End If
        If String.IsNullOrEmpty(strPassword) Then
            Throw New ArgumentNullException("strPassword")
        End If
        ' A second login is refused so an open token is never overwritten. CloseSession must
        ' run first.
        If m_strAuthenticationToken IsNot Nothing Then
            Throw New InvalidOperationException("Merchant session is already open.")
        End If

        Dim reqPost As New MerchantSessionsRequest
        ' Only Nothing picks the request without pin_code_verification. An empty PIN is still
        ' sent.
        If strPinCode IsNot Nothing Then
            reqPost.staff = New MerchantSessionsStaffPinRequest
            DirectCast(reqPost.staff, MerchantSessionsStaffPinRequest).pin_code_verification = strPinCode
        Else
            reqPost.staff = New MerchantSessionsStaffRequest
        End If

        reqPost.staff.device_os = Environment.OSVersion.Platform.ToString() & " " & Environment.OSVersion.VersionString
        reqPost.staff.device_token = ""
        ' device_uid is the hyphenated Guid text without braces.
        reqPost.staff.device_uid = Me.DeviceUid.ToString().Replace("{", "").Replace("}", "")
        reqPost.staff.email = strEmail
        reqPost.staff.password = strPassword

        ' Send merchant sessions request
        Dim wsrResponse As WebRequestor.WebServiceResult = WebRequestor.SendRequest(BaseUri, "merchant/sessions", "POST", JsonConvert.SerializeObject(reqPost, m_jssSettings))
        ' This must run before deserializing. For 4xx and 5xx it throws, so an error body is
        ' never read as a session resource.
        HandleErrors(wsrResponse)

        ' Interprete merchant sessions response
        Dim resResponse As MerchantSessionsResponse = JsonConvert.DeserializeObject(Of MerchantSessionsResponse)(wsrResponse.Result, m_jssSettings)

        ' Process success
        m_strAuthenticationToken = resResponse.resource.authentication_token
        ' The session fields are set only after a successful response, so a failed login
        ' leaves IsSessionOpen False.
        m_decStoreMultiplier = resResponse.resource.store_multiplier
        m_decStoreBalance = resResponse.resource.store_balance

    End Sub

    ''' <summary>
    ''' CloseSession method. Logs the user out.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisibleAttribute(True)>
    Public Sub CloseSession() Implements ILoyaltyApi.CloseSession

        ' Logging out with no session is an error, not a no-op.
        If m_strAuthenticationToken Is Nothing Then
            Throw New InvalidOperationException("No merchant session to close.")
        End If

        Dim reqPost As New MerchantDeleteSessionsRequest
        reqPost.authentication_token = m_strAuthenticationToken

        ' Send merchant delete sessions request
        Dim wsrResponse As WebRequestor.WebServiceResult = WebRequestor.SendRequest(BaseUri, "merchant/sessions", "DELETE", JsonConvert.SerializeObject(reqPost, m_jssSettings))
        ' If the delete fails, this throws before the token is cleared. The session stays open
        ' and CloseSession can be retried.
        HandleErrors(wsrResponse)

        ' Process success
        m_strAuthenticationToken = Nothing
        ' Assigning Nothing to a Decimal stores 0.
        m_decStoreMultiplier = Nothing
        m_decStoreBalance = Nothing

    End Sub

    ''' <summary>
    ''' VerifyPinCode method. Verifies the staff pin-code.
    ''' </summary>
    ''' <param name="strPinCode">Staff pin-code</param>
    ''' <returns>True if pin-code is verified, otherwise false.</returns>
    <System.Runtime.InteropServices.ComVisibleAttribute(True)>
    Public Function VerifyPinCode(ByVal strPinCode As String) As Boolean Implements ILoyaltyApi.VerifyPinCode

        ' Only Nothing is rejected. An empty PIN is sent to the service.
        If strPinCode Is Nothing Then
            Throw New ArgumentNullException("strPinCode")
        End If
        If m_strAuthenticationToken Is Nothing Then
            Throw New InvalidOperationException("Merchant session is not open.")
        End If

        Dim reqPost As New UserProfileVerifyPinCodeRequest
        reqPost.authentication_token = m_strAuthenticationToken
        reqPost.pin_code = strPinCode

        ' Send user profile verify pincode request
        Dim wsrResponse As WebRequestor.WebServiceResult = WebRequestor.SendRequest(BaseUri, "user/profile/verify_pin_code", "POST", JsonConvert.SerializeObject(reqPost, m_jssSettings))
        ' HandleErrors is not used here. 401 and 422 bodies are read as a verify result, so a
        ' rejection with success False returns False instead of throwing.
        Select Case wsrResponse.StatusCode

            Case 200, 201, 401, 422

                ' Interprete user profile verify pincode response
                Dim resResponse As UserProfileVerifyPinCodeResponse = JsonConvert.DeserializeObject(Of UserProfileVerifyPinCodeResponse)(wsrResponse.Result, m_jssSettings)

                If resResponse.success Then
                    ' Return success
                    Return True
                Else
                    ' If verifying pin code failed, then sleep (1) second and return failure. This is to prevent brute-forcing.
                    Threading.Thread.Sleep(1000)
                    Return False
                End If

            ' Any other status, including other 4xx and all 5xx codes, throws without reading
            ' the body.
            Case Else
                Throw New Exception("Web service returned error: HTTP/" & wsrResponse.StatusCode)

        End Select

    End Function

    ''' <summary>
    ''' UpdateStoreBalance method. Updates the store balance.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisibleAttribute(True)>
    Public Sub UpdateStoreBalance() Implements ILoyaltyApi.UpdateStoreBalance
        Dim rqp As New Dictionary(Of String, String)

        If m_strAuthenticationToken Is Nothing Then
            Throw New InvalidOperationException("Merchant session is not open.")
        End If

        ' Add packaged parameters to the request parameters
        rqp.Add("authentication_token", m_strAuthenticationToken)

        ' Send merchant me request
        Dim wsrResponse As WebRequestor.WebServiceResult = WebRequestor.SendGetRequest(BaseUri, "merchant/me", rqp)
        HandleErrors(wsrResponse)

        ' Interprete merchant me response
        Dim resResponse As MerchantMeResponse = JsonConvert.DeserializeObject(Of MerchantMeResponse)(wsrResponse.Result, m_jssSettings)

        ' Process success
        m_decStoreBalance = resResponse.staff.store_balance

    End Sub

    ''' <summary>
    ''' BeginPayWithCash method. Begins a Pay-With-Cash transaction. The user is credited points immediately, but the store is yet to pay at this time.
    ''' </summary>
    ''' <param name="decAmount">Transaction amount</param>
    ''' <returns>Transaction object</returns>
    <System.Runtime.InteropServices.ComVisibleAttribute(True)>
    Public Function BeginPayWithCash(ByVal decAmount As Decimal) As Transaction Implements ILoyaltyApi.BeginPayWithCash

        ' Zero and negative amounts are rejected. Refunds go through BeginRefund with a
        ' negative amount.
        If decAmount <= 0 Then
            Throw New ArgumentException("Amount must be greater than zero.", "decAmount")
        End If
        If m_strAuthenticationToken Is Nothing Then
            Throw New InvalidOperationException("Merchant session is not open.")
        End If

        Dim reqPost As New MerchantOrdersRequest
        reqPost.authentication_token = m_strAuthenticationToken

        reqPost.order = New MerchantOrdersOrderRequest
        reqPost.order.amount = decAmount
        ' order_type picks the kind of order: counter for cash, loyalty for points, refund for
        ' refunds. GetTransactions uses the same strings as filters.
        reqPost.order.order_type = "counter"

        ' Send merchant orders request
        Dim wsrResponse As WebRequestor.WebServiceResult = WebRequestor.SendRequest(BaseUri, "merchant/orders", "POST", JsonConvert.SerializeObject(reqPost, m_jssSettings))
        HandleErrors(wsrResponse)

        ' Interprete merchant orders response
        Dim resResponse As MerchantOrdersResponse = JsonConvert.DeserializeObject(Of MerchantOrdersResponse)(wsrResponse.Result, m_jssSettings)

        ' Process success
        Return New Transaction(resResponse.order)

    End Function

    ''' <summary>
    ''' BeginPayWithPoints method. Begins a Pay-With-Points transaction. The store is credited upfront, while the user's points are not reduced immediately.
    ''' </summary>
    ''' <param name="decAmount">Transaction amount</param>
    ''' <returns>Transaction object</returns>
    <System.Runtime.InteropServices.ComVisibleAttribute(True)>
    Public Function BeginPayWithPoints(ByVal decAmount As Decimal) As Transaction Implements ILoyaltyApi.BeginPayWithPoints

        If decAmount <= 0 Then
            Throw New ArgumentException("Amount must be greater than zero.", "decAmount")
        End If
        If m_strAuthenticationToken Is Nothing Then
            Throw New InvalidOperationException("Merchant session is not open.")
        End If

        Dim reqPost As New MerchantOrdersRequest
        reqPost.authentication_token = m_strAuthenticationToken

        reqPost.order = New MerchantOrdersOrderRequest
        reqPost.order.amount = decAmount
        reqPost.order.order_type = "loyalty"

        ' Send merchant orders request
        Dim wsrResponse As WebRequestor.WebServiceResult = WebRequestor.SendRequest(BaseUri, "merchant/orders", "POST", JsonConvert.SerializeObject(reqPost, m_jssSettings))
        HandleErrors(wsrResponse)

        ' Interprete merchant orders response
        Dim resResponse As MerchantOrdersResponse = JsonConvert.DeserializeObject(Of MerchantOrdersResponse)(wsrResponse.Result, m_jssSettings)

        ' Process success
        Return New Transaction(resResponse.order)

    End Function

    ''' <summary>
    ''' BeginRefund method. Begins a refund.
    ''' </summary>
    ''' <param name="decAmount">Transaction amount (negative)</param>
    ''' <param name="intTransactionID">Transaction reference (A TransactionID of an existing Pay-With-Points transaction)</param>
    ''' <returns>Transaction object</returns>
    <System.Runtime.InteropServices.ComVisibleAttribute(True)>
    Public Function BeginRefund(ByVal decAmount As Decimal, intTransactionID As Integer) As Transaction Implements ILoyaltyApi.BeginRefund

        ' Refund amounts carry the sign: -12.50 refunds 12.50. Zero or positive values are
        ' rejected.
        If decAmount >= 0 Then
            Throw New ArgumentException("Amount must be less than zero.", "decAmount")
        End If
        If intTransactionID <= 0 Then
            Throw New ArgumentException("TransactionID must be greater than zero.", "intTransactionID")
        End If
        If m_strAuthenticationToken Is Nothing Then
            Throw New InvalidOperationException("Merchant session is not open.")
        End If

        Dim reqPost As New MerchantOrdersRequest
        reqPost.authentication_token = m_strAuthenticationToken

        reqPost.order = New MerchantOrdersOrderRequest
        reqPost.order.amount = decAmount
        reqPost.order.order_type = "refund"
        ' refund_id is nullable and stays Nothing for cash and points orders, so only refunds
        ' point at an earlier transaction.
        reqPost.order.refund_id = intTransactionID

        ' Send merchant orders request
        Dim wsrResponse As WebRequestor.WebServiceResult = WebRequestor.SendRequest(BaseUri, "merchant/orders", "POST", JsonConvert.SerializeObject(reqPost, m_jssSettings))
        HandleErrors(wsrResponse)

        ' Interprete merchant orders response
        Dim resResponse As MerchantOrdersResponse = JsonConvert.DeserializeObject(Of MerchantOrdersResponse)(wsrResponse.Result, m_jssSettings)

        ' Process success
        Return New Transaction(resResponse.order)

    End Function

    ''' <summary>
    ''' CancelTransaction method. Cancels a transaction. This can be used when a transaction begins successfully (the order is created), but the EndTransaction method returns an exception.
    ''' </summary>
    ''' <param name="intTransactionID">Transaction id</param>
    <System.Runtime.InteropServices.ComVisibleAttribute(True)>
    Public Sub CancelTransaction(intTransactionID As Integer) Implements ILoyaltyApi.CancelTransaction

        ' Zero and negative IDs are rejected before any request is sent.
        If intTransactionID <= 0 Then
            Throw New ArgumentException("TransactionID must be greater than zero.", "intTransactionID")
        End If
        If m_strAuthenticationToken Is Nothing Then
            Throw New InvalidOperationException("Merchant session is not open.")
        End If

        Dim reqDelete As New MerchantDeleteOrdersRequest
        reqDelete.authentication_token = m_strAuthenticationToken

        ' Send merchant delete orders request
        Dim wsrResponse As WebRequestor.WebServiceResult = WebRequestor.SendRequest(BaseUri, "merchant/orders/" & intTransactionID, "DELETE", JsonConvert.SerializeObject(reqDelete, m_jssSettings))
        ' The order id goes in the path and the token in the DELETE body.
        HandleErrors(wsrResponse)

    End Sub

#Region "GetTransactions"

    ''' <summary>
    ''' GetTransactions method. Returns a list of the latest transactions.
    ''' </summary>
    ''' <returns>Transaction list</returns>
    <System.Runtime.InteropServices.ComVisibleAttribute(True)>
    Public Function GetTransactions() As List(Of Transaction)

        Dim rqp As New Dictionary(Of String, String)
        Dim wsrResponse As WebRequestor.WebServiceResult
        Dim resResponse As MerchantGetOrdersResponse
        Dim lstTransactions As List(Of Transaction)

        ' Add packaged parameters to the request parameters
        rqp.Add("authentication_token", m_strAuthenticationToken)
        ' The loop below sets page on every request, starting at 1.
        rqp.Add("page", "1")

        ' Loop through the result pages
        Dim intCurrentPage As Integer
        ' The outer loop drops what it collected and starts again from page 1 whenever the
        ' count differs from total_count of the last page read. So the returned list always
        ' has exactly that many entries.
        Do
            lstTransactions = New List(Of Transaction)
            ' This is reset together with the list, so each pass re-reads every page.
            intCurrentPage = 0

            ' Loop through the results within this page
            Do
                ' Increment current page and pass it to the query
                intCurrentPage += 1
                rqp("page") = intCurrentPage.ToString

                ' Send merchant orders request
                wsrResponse = WebRequestor.SendGetRequest(BaseUri, "merchant/orders", rqp)
                HandleErrors(wsrResponse)

                ' Interprete merchant orders response
                resResponse = JsonConvert.DeserializeObject(Of MerchantGetOrdersResponse)(wsrResponse.Result, m_jssSettings)

                ' Process success
                ' Map merchant orders orders result objects into transaction objects
                For Each mgoo As MerchantGetOrdersOrdersResponse In resResponse.orders
                    lstTransactions.Add(New Transaction(mgoo))
                Next

            Loop While (intCurrentPage < resResponse.metadata.pagination.total_pages)

        Loop While (lstTransactions.Count <> resResponse.metadata.pagination.total_count)

        Return lstTransactions

    End Function

    ''' <summary>
    ''' GetTransactions method. Returns a list of the latest transactions (filtered).
    ''' </summary>
    ''' <param name="fFilter">Filter object</param>
    ''' <returns>Transaction list</returns>
    <System.Runtime.InteropServices.ComVisibleAttribute(True)>
    Public Function GetTransactions(ByVal fFilter As Filter) As List(Of Transaction)

        Dim rqp As New Dictionary(Of String, String)
        Dim wsrResponse As WebRequestor.WebServiceResult
        Dim resResponse As MerchantGetOrdersResponse
        Dim lstTransactions As List(Of Transaction)

        ' Add packaged parameters to the request parameters
        rqp.Add("authentication_token", m_strAuthenticationToken)
        rqp.Add("page", "1")

        ' Add filtered parameters to the request parameters
        Select Case fFilter.TransactionType
            ' Any, or any other value, adds no order_type, so all types are listed.
            Case TransactionFilterTypeEnum.PayWithCash
                rqp.Add("order_type", "counter")
            Case TransactionFilterTypeEnum.PayWithPoints
                rqp.Add("order_type", "loyalty")
        End Select
        Select Case fFilter.TransactionStatus
            ' TransactionStatus reuses TransactionFilterTypeEnum: PayWithCash sends state
            ' pending and PayWithPoints sends state accepted. Filter.Pending and
            ' Filter.Complete depend on this mapping.
            Case TransactionFilterTypeEnum.PayWithCash
                rqp.Add("state", "pending")
            Case TransactionFilterTypeEnum.PayWithPoints
                rqp.Add("state", "accepted")
        End Select
        ' MinValue and MaxValue are the Filter defaults and mean no bound, so those sides are
        ' left out of the query.
        If fFilter.StartTimestamp > DateTime.MinValue Then
            ' The format has minute precision, so seconds are dropped. K adds the offset for
            ' Local values, Z for Utc, and nothing for Unspecified.
            rqp.Add("start_at", fFilter.StartTimestamp.ToString("yyyy-MM-ddTHH:mmK", Globalization.CultureInfo.InvariantCulture))
        End If
        If fFilter.EndTimestamp < DateTime.MaxValue Then
            rqp.Add("end_at", fFilter.EndTimestamp.ToString("yyyy-MM-ddTHH:mmK", Globalization.CultureInfo.InvariantCulture))
        End If

        ' Loop through the result pages
        Dim intCurrentPage As Integer
        ' Paging and restarts work as in the unfiltered overload. The filter parameters stay
        ' in rqp for every page.
        Do
            lstTransactions = New List(Of Transaction)
            intCurrentPage = 0

            ' Loop through the results within this page
            Do
                ' Increment current page and pass it to the query
                intCurrentPage += 1
                rqp("page") = intCurrentPage.ToString

                ' Send merchant orders request
                wsrResponse = WebRequestor.SendGetRequest(BaseUri, "merchant/orders", rqp)
                HandleErrors(wsrResponse)

                ' Interprete merchant orders response
                resResponse = JsonConvert.DeserializeObject(Of MerchantGetOrdersResponse)(wsrResponse.Result, m_jssSettings)

                ' Process success
                ' Map merchant orders orders result objects into transaction objects
                For Each mgoo As MerchantGetOrdersOrdersResponse In resResponse.orders
                    lstTransactions.Add(New Transaction(mgoo))
                Next

            Loop While (intCurrentPage < resResponse.metadata.pagination.total_pages)

        Loop While (lstTransactions.Count <> resResponse.metadata.pagination.total_count)

        Return lstTransactions

    End Function

#End Region

    ''' <summary>
    ''' GetTransactionStaus method. Returns the current status of an existing transaction.
    ''' </summary>
    ''' <param name="tTransaction">Transaction object</param>
    ''' <returns>TransactionStatusEnum member</returns>
    Public Function GetTransactionStaus(ByVal tTransaction As Transaction) As TransactionStatusEnum

        Dim rqp As New Dictionary(Of String, String)
        Dim wsrResponse As WebRequestor.WebServiceResult
        Dim resResponse As MerchantGetOrdersResponse
        Dim lstTransactions As List(Of Transaction)

        ' Add packaged parameters to the request parameters
        rqp.Add("authentication_token", m_strAuthenticationToken)
        rqp.Add("page", "1")

        ' Add filtered parameters to the request parameters
        Select Case tTransaction.TransactionType
            ' Refunds and other types add no order_type, so the search covers all types in the
            ' window.
            Case TransactionTypeEnum.PayWithCash
                rqp.Add("order_type", "counter")
            Case TransactionTypeEnum.PayWithPoints
                rqp.Add("order_type", "loyalty")
        End Select
        ' The search window runs from one minute before to one minute after the transaction
        ' time, at minute precision. Results are then matched by TransactionID below.
        rqp.Add("start_at", tTransaction.TransactionTimestamp.AddMinutes(-1).ToString("yyyy-MM-ddTHH:mmK", Globalization.CultureInfo.InvariantCulture))
        rqp.Add("end_at", tTransaction.TransactionTimestamp.AddMinutes(1).ToString("yyyy-MM-ddTHH:mmK", Globalization.CultureInfo.InvariantCulture))

        ' Loop through the result pages
        Dim intCurrentPage As Integer
        Do
            lstTransactions = New List(Of Transaction)
            intCurrentPage = 0

            ' Loop through the results within this page
            Do
                ' Increment current page and pass it to the query
                intCurrentPage += 1
                rqp("page") = intCurrentPage.ToString

                ' Send merchant orders request
                wsrResponse = WebRequestor.SendGetRequest(BaseUri, "merchant/orders", rqp)
                HandleErrors(wsrResponse)

                ' Interprete merchant orders response
                resResponse = JsonConvert.DeserializeObject(Of MerchantGetOrdersResponse)(wsrResponse.Result, m_jssSettings)

                ' Process success
                ' Map merchant orders orders result objects into transaction objects
                For Each mgoo As MerchantGetOrdersOrdersResponse In resResponse.orders
                    lstTransactions.Add(New Transaction(mgoo))
                Next

            Loop While (intCurrentPage < resResponse.metadata.pagination.total_pages)

        Loop While (lstTransactions.Count <> resResponse.metadata.pagination.total_count)

        ' The window can return several orders, and only an exact TransactionID match counts.
        For Each t As Transaction In lstTransactions
            If t.TransactionID = tTransaction.TransactionID Then
                Return t.TransactionStatus
            End If
        Next

        ' This is also reached when the order exists but its timestamp falls outside the
        ' window.
        Throw New LoyaltyException("no_transaction", "Transaction was not found.")

    End Function

    '-------------------------------------------------------------------------------
    ' Utilities
    '-------------------------------------------------------------------------------

    Private Sub HandleErrors(ByVal wsrResponse As WebRequestor.WebServiceResult)

        ' Only 4xx and 5xx throw. Any other status returns, and the caller reads the body as a
        ' success.
        If wsrResponse.StatusCode >= 400 AndAlso wsrResponse.StatusCode < 500 Then
            ' Status code in range (400-500). This is an application error.
            Dim caResponse As CallResult
            Try
                caResponse = JsonConvert.DeserializeObject(Of CallResult)(wsrResponse.Result, m_jssSettings)
            Catch ex As Exception
                ' A body that is not the expected JSON becomes a plain Exception that carries
                ' only the status code.
                Throw New Exception("Web service returned error: HTTP/" & wsrResponse.StatusCode)
            End Try

            ' Throw error
            Throw New LoyaltyException(caResponse)

        ElseIf wsrResponse.StatusCode >= 500 And wsrResponse.StatusCode < 600 Then
            ' Status code in range (500-600). This is a server error.
            Dim ceResponse As CallError
            Try
                ' 5xx bodies use the error and status shape of CallError, not CallResult.
                ceResponse = JsonConvert.DeserializeObject(Of CallError)(wsrResponse.Result, m_jssSettings)
            Catch ex As Exception
                Throw New Exception("Web service returned error: HTTP/" & wsrResponse.StatusCode)
            End Try

            ' Throw error
            Throw New LoyaltyException(ceResponse)
        End If


    End Sub


End Class
