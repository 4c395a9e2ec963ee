''' <summary>
''' LoyaltyException class. Thrown when the web service answers with an error, or when GetTransactionStaus() finds no transaction.
''' </summary>
Public Class LoyaltyException
    Inherits Exception

    Private m_strErrorCode As String

    ' From a 4xx body: the error code and the error messages.
    Friend Sub New(ByVal caResponse As CallResult)
        Me.New(caResponse.error_code, String.Join(" ", If(caResponse.errors, New List(Of String))))
    End Sub

    ' From a 5xx body: the status and the error message.
    Friend Sub New(ByVal ceResponse As CallError)
        Me.New(ceResponse.status, ceResponse.error)
    End Sub

    Friend Sub New(ByVal strErrorCode As String, ByVal strMessage As String)
        MyBase.New(strMessage)
        m_strErrorCode = strErrorCode
    End Sub

    ''' <summary>
    ''' ErrorCode property. The web service's error code or status.
    ''' </summary>
    Public ReadOnly Property ErrorCode As String
        Get
            Return m_strErrorCode
        End Get
    End Property

End Class
