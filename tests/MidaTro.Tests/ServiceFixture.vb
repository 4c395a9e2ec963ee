' Starts the stand-in rewards service in-process on a free port and points the library at it.
Public Class ServiceFixture
    Implements IDisposable

    Public Const Email As String = "cashier@store-one.example"
    Public Const Password As String = "one-secret"
    Public Const PinCode As String = "1234"

    Private ReadOnly m_rsServer As RewardsService.RewardsServer
    Public ReadOnly BaseUri As String

    Public Sub New()
        Dim tlFree As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        tlFree.Start()
        Dim intPort As Integer = CType(tlFree.LocalEndpoint, Net.IPEndPoint).Port
        tlFree.Stop()
        m_rsServer = New RewardsService.RewardsServer(intPort)
        m_rsServer.Start()
        BaseUri = "http://127.0.0.1:" & intPort & "/"
        Environment.SetEnvironmentVariable("LOYALTY_API_BASE_URI", BaseUri)
    End Sub

    ' A staging session of the first account in the stand-in's accounts.json.
    Public Function OpenSession(Optional ByVal strPinCode As String = Nothing) As LoyaltyApiStaging
        Dim api As New LoyaltyApiStaging With {.DeviceUid = Guid.NewGuid()}
        api.OpenSession(Email, Password, strPinCode)
        Return api
    End Function

    ' What the customer's own app does: accepts an order. The library never calls this.
    Public Sub Accept(ByVal tTransaction As Transaction)
        Using hcClient As New Net.Http.HttpClient
            hcClient.PostAsync(BaseUri & "user/orders/" & tTransaction.TransactionID & "/accept", New Net.Http.StringContent("")).Result.EnsureSuccessStatusCode()
        End Using
    End Sub

    ' Calls fCall with the current culture set to Thai, whose calendar counts years from another era.
    Public Shared Function InThaiCulture(Of T)(ByVal fCall As Func(Of T)) As T
        Dim ciCurrent As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("th-TH")
        Try
            Return fCall()
        Finally
            Globalization.CultureInfo.CurrentCulture = ciCurrent
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("LOYALTY_API_BASE_URI", Nothing)
        m_rsServer.Stop()
    End Sub

End Class

<CollectionDefinition("Service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
