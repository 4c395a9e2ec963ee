' Stand-in for the rewards web service that the MidaTro library talks to; it is not that service. It serves, on
' 127.0.0.1, the routes that LoyaltyApiBase calls, with the staff accounts of accounts.json and with sessions and
' orders in memory. POST user/orders/{id}/accept stands for the customer's own app and is only for runs and tests.
Public Class RewardsServer

    Private Const PageSize As Integer = 10

    Friend Class Account
        Public Property email As String
        Public Property password As String
        Public Property pin_code As String
        Public Property store_multiplier As Decimal
        Public Property store_balance As Decimal
    End Class

    Private Class Order
        Public Property id As Integer
        Public Property amount As Decimal
        Public Property order_type As String
        Public Property state As String
        Public Property created_at As DateTimeOffset
        Public Property Store As Account
        Public Property BalanceChange As Decimal
    End Class

    ' A 4xx answer, with a CallResult body.
    Private Class CallFailure
        Inherits Exception
        Public ReadOnly Property StatusCode As Integer
        Public ReadOnly Property ErrorCode As String
        Public Sub New(ByVal intStatusCode As Integer, ByVal strErrorCode As String, ByVal strMessage As String)
            MyBase.New(strMessage)
            StatusCode = intStatusCode
            ErrorCode = strErrorCode
        End Sub
    End Class

    Private ReadOnly m_hlListener As New HttpListener
    Private ReadOnly m_lstAccounts As List(Of Account)
    Private ReadOnly m_dicSessions As New Dictionary(Of String, Account)
    Private ReadOnly m_lstOrders As New List(Of Order)
    Private m_intLastOrderID As Integer
    Private ReadOnly m_jssSettings As New JsonSerializerSettings With {.FloatParseHandling = FloatParseHandling.Decimal}

    Public Sub New(ByVal intPort As Integer)
        m_hlListener.Prefixes.Add("http://127.0.0.1:" & intPort & "/")
        Dim strAccounts As String = IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "accounts.json"))
        m_lstAccounts = JsonConvert.DeserializeObject(Of List(Of Account))(strAccounts, m_jssSettings)
    End Sub

    Public Sub Start()
        m_hlListener.Start()
        Dim thrServe As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        thrServe.Start()
    End Sub

    Public Sub [Stop]()
        m_hlListener.Close()
    End Sub

    ' Requests are answered one at a time, so the state needs no lock.
    Private Sub Serve()
        Do
            Dim hlcContext As HttpListenerContext
            Try
                hlcContext = m_hlListener.GetContext()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            Try
                Answer(hlcContext)
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                ' The listener had answered it already (a POST with no length), or the caller left.
            End Try
        Loop
    End Sub

    Private Sub Answer(ByVal hlcContext As HttpListenerContext)
        Dim intStatusCode As Integer = 200
        Dim objBody As Object
        Try
            Dim strText As String = New IO.StreamReader(hlcContext.Request.InputStream).ReadToEnd()
            Dim joBody As JObject = If(strText = "", New JObject, JsonConvert.DeserializeObject(Of JObject)(strText, m_jssSettings))
            objBody = Route(hlcContext.Request.HttpMethod & " " & hlcContext.Request.Url.AbsolutePath.Trim("/"c), hlcContext.Request.QueryString, joBody)
        Catch ex As CallFailure
            intStatusCode = ex.StatusCode
            objBody = New With {.success = False, .error_code = ex.ErrorCode, .errors = {ex.Message}}
        Catch ex As Exception
            intStatusCode = 500
            objBody = New With {.[error] = ex.Message, .status = intStatusCode}
        End Try
        Dim bytBody As Byte() = Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(objBody))
        hlcContext.Response.StatusCode = intStatusCode
        hlcContext.Response.ContentType = "application/json"
        hlcContext.Response.OutputStream.Write(bytBody, 0, bytBody.Length)
        hlcContext.Response.Close()
    End Sub

    Private Function Route(ByVal strRoute As String, ByVal nvcQuery As Specialized.NameValueCollection, ByVal joBody As JObject) As Object
        Dim strSegments As String() = strRoute.Split("/"c)
        Select Case True
            Case strRoute = "POST merchant/sessions"
                Return OpenSession(joBody("staff"))
            Case strRoute = "DELETE merchant/sessions"
                FindStore(CStr(joBody("authentication_token")))
                m_dicSessions.Remove(CStr(joBody("authentication_token")))
                Return New With {.success = True}
            Case strRoute = "POST user/profile/verify_pin_code"
                If CStr(joBody("pin_code")) <> FindStore(CStr(joBody("authentication_token"))).pin_code Then
                    Throw New CallFailure(422, "invalid_pin_code", "The PIN code is not valid.")
                End If
                Return New With {.success = True}
            Case strRoute = "GET merchant/me"
                Return New With {.staff = New With {.store_balance = FindStore(nvcQuery("authentication_token")).store_balance}}
            Case strRoute = "POST merchant/orders"
                Return New With {.order = OrderBody(CreateOrder(FindStore(CStr(joBody("authentication_token"))), joBody("order")))}
            Case strRoute = "GET merchant/orders"
                Return ListOrders(FindStore(nvcQuery("authentication_token")), nvcQuery)
            Case strRoute Like "DELETE merchant/orders/*" AndAlso strSegments.Length = 3
                Return New With {.order = OrderBody(CancelOrder(FindOrder(strSegments(2), FindStore(CStr(joBody("authentication_token"))))))}
            Case strRoute Like "POST user/orders/*/accept" AndAlso strSegments.Length = 4
                Dim ordAccepted As Order = FindOrder(strSegments(2), Nothing)
                ordAccepted.state = "accepted"
                Return New With {.order = OrderBody(ordAccepted)}
        End Select
        Throw New CallFailure(404, "not_found", "No such route: " & strRoute)
    End Function

    Private Function OpenSession(ByVal jtStaff As JToken) As Object
        Dim accStore As Account = m_lstAccounts.FirstOrDefault(Function(a) a.email = CStr(jtStaff("email")) AndAlso a.password = CStr(jtStaff("password")))
        If accStore Is Nothing Then
            Throw New CallFailure(401, "invalid_credentials", "The email or password is not valid.")
        End If
        ' The PIN is checked only when the request carries pin_code_verification.
        If jtStaff("pin_code_verification") IsNot Nothing AndAlso CStr(jtStaff("pin_code_verification")) <> accStore.pin_code Then
            Throw New CallFailure(401, "invalid_pin_code", "The PIN code is not valid.")
        End If
        Dim strToken As String = Guid.NewGuid().ToString("N")
        m_dicSessions(strToken) = accStore
        Return New With {.resource = New With {.authentication_token = strToken, .store_multiplier = accStore.store_multiplier, .store_balance = accStore.store_balance}}
    End Function

    Private Function FindStore(ByVal strToken As String) As Account
        If strToken Is Nothing OrElse Not m_dicSessions.ContainsKey(strToken) Then
            Throw New CallFailure(401, "invalid_token", "The authentication token is not valid.")
        End If
        Return m_dicSessions(strToken)
    End Function

    ' Finds an order by the id in the path; accStore Nothing means an order of any store.
    Private Function FindOrder(ByVal strID As String, ByVal accStore As Account) As Order
        Dim ordFound As Order = m_lstOrders.FirstOrDefault(Function(o) o.id.ToString() = strID AndAlso (accStore Is Nothing OrElse o.Store Is accStore))
        If ordFound Is Nothing Then
            Throw New CallFailure(404, "order_not_found", "Order " & strID & " was not found.")
        End If
        Return ordFound
    End Function

    ' A loyalty order credits the store its amount, a refund its (negative) amount, and a counter order takes
    ' amount x store_multiplier off.
    Private Function CreateOrder(ByVal accStore As Account, ByVal jtOrder As JToken) As Order
        Dim ordNew As New Order With {.amount = CDec(jtOrder("amount")), .order_type = CStr(jtOrder("order_type")), .state = "pending", .Store = accStore}
        Select Case ordNew.order_type
            Case "loyalty"
                ordNew.BalanceChange = ordNew.amount
            Case "refund"
                Dim intRefundID As Integer? = CType(jtOrder("refund_id"), Integer?)
                If Not m_lstOrders.Any(Function(o) o.id = intRefundID AndAlso o.order_type = "loyalty" AndAlso o.Store Is accStore) Then
                    Throw New CallFailure(422, "invalid_refund", "refund_id does not name a Pay-With-Points order of this store.")
                End If
                ordNew.BalanceChange = ordNew.amount
            Case "counter"
                ordNew.BalanceChange = -(ordNew.amount * accStore.store_multiplier)
            Case Else
                Throw New CallFailure(422, "invalid_order_type", "order_type is not valid.")
        End Select
        accStore.store_balance += ordNew.BalanceChange
        m_intLastOrderID += 1
        ordNew.id = m_intLastOrderID
        ordNew.created_at = DateTimeOffset.Now
        m_lstOrders.Add(ordNew)
        Return ordNew
    End Function

    Private Function CancelOrder(ByVal ordCancelled As Order) As Order
        ordCancelled.Store.store_balance -= ordCancelled.BalanceChange
        m_lstOrders.Remove(ordCancelled)
        Return ordCancelled
    End Function

    ' start_at is inclusive and end_at exclusive; a time without an offset is this machine's local time.
    Private Function ListOrders(ByVal accStore As Account, ByVal nvcQuery As Specialized.NameValueCollection) As Object
        Dim strType As String = nvcQuery("order_type")
        Dim strState As String = nvcQuery("state")
        Dim dtoStart As DateTimeOffset = If(nvcQuery("start_at") Is Nothing, DateTimeOffset.MinValue, DateTimeOffset.Parse(nvcQuery("start_at"), Globalization.CultureInfo.InvariantCulture))
        Dim dtoEnd As DateTimeOffset = If(nvcQuery("end_at") Is Nothing, DateTimeOffset.MaxValue, DateTimeOffset.Parse(nvcQuery("end_at"), Globalization.CultureInfo.InvariantCulture))
        Dim lstMatches As List(Of Order) = m_lstOrders.Where(Function(o) o.Store Is accStore AndAlso
                                                                 (strType Is Nothing OrElse o.order_type = strType) AndAlso
                                                                 (strState Is Nothing OrElse o.state = strState) AndAlso
                                                                 o.created_at >= dtoStart AndAlso o.created_at < dtoEnd).ToList()
        Dim intPage As Integer = If(nvcQuery("page") Is Nothing, 1, Integer.Parse(nvcQuery("page")))
        Return New With {
            .orders = lstMatches.Skip((intPage - 1) * PageSize).Take(PageSize).Select(AddressOf OrderBody).ToList(),
            .metadata = New With {.pagination = New With {.total_count = lstMatches.Count, .total_pages = (lstMatches.Count + PageSize - 1) \ PageSize}}}
    End Function

    Private Function OrderBody(ByVal ordShown As Order) As Object
        Return New With {.id = ordShown.id, .amount = ordShown.amount, .order_type = ordShown.order_type, .state = ordShown.state, .created_at = ordShown.created_at}
    End Function

End Class
