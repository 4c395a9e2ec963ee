''' <summary>
''' WebRequestor class. Sends the JSON requests of LoyaltyApiBase and returns the status code and body of every answer,
''' error statuses included.
''' </summary>
Friend Class WebRequestor

    ''' <summary>
    ''' When this environment variable is set, it stands in place of the base URI passed in.
    ''' </summary>
    Private Const BaseUriSetting As String = "LOYALTY_API_BASE_URI"

    Private Shared ReadOnly m_hcClient As New System.Net.Http.HttpClient

    ''' <summary>
    ''' WebServiceResult class. The status code and the body text of an answer.
    ''' </summary>
    Friend Class WebServiceResult
        Public Property StatusCode As Integer
        Public Property Result As String
    End Class

    ''' <summary>
    ''' SendRequest method. Sends strBody as application/json with strMethod (POST or DELETE).
    ''' </summary>
    Friend Shared Function SendRequest(ByVal strBaseUri As String, ByVal strPath As String, ByVal strMethod As String, ByVal strBody As String) As WebServiceResult
        Dim hrmRequest As New System.Net.Http.HttpRequestMessage(New System.Net.Http.HttpMethod(strMethod), GetUri(strBaseUri, strPath))
        hrmRequest.Content = New System.Net.Http.StringContent(strBody, System.Text.Encoding.UTF8, "application/json")
        Return Send(hrmRequest)
    End Function

    ''' <summary>
    ''' SendGetRequest method. Sends a GET with the request parameters as an escaped query string.
    ''' </summary>
    Friend Shared Function SendGetRequest(ByVal strBaseUri As String, ByVal strPath As String, ByVal rqp As Dictionary(Of String, String)) As WebServiceResult
        Dim strQuery As String = String.Join("&", rqp.Select(Function(kvp) Uri.EscapeDataString(kvp.Key) & "=" & Uri.EscapeDataString(If(kvp.Value, ""))))
        Return Send(New System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Get, GetUri(strBaseUri, strPath) & "?" & strQuery))
    End Function

    Private Shared Function GetUri(ByVal strBaseUri As String, ByVal strPath As String) As String
        Dim strSetting As String = Environment.GetEnvironmentVariable(BaseUriSetting)
        If Not String.IsNullOrEmpty(strSetting) Then strBaseUri = strSetting
        Return New Uri(New Uri(strBaseUri), strPath).ToString()
    End Function

    Private Shared Function Send(ByVal hrmRequest As System.Net.Http.HttpRequestMessage) As WebServiceResult
        Using hrmResponse As System.Net.Http.HttpResponseMessage = m_hcClient.Send(hrmRequest)
            Using srBody As New IO.StreamReader(hrmResponse.Content.ReadAsStream())
                Return New WebServiceResult With {.StatusCode = CInt(hrmResponse.StatusCode), .Result = srBody.ReadToEnd()}
            End Using
        End Using
    End Function

End Class
