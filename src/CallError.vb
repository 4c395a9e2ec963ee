#Region "CallError"

' Represents a call error
Friend Class CallError
    ''' <summary>
    ''' HandleErrors reads this from the body of 5xx responses.
    ''' </summary>
    Public Property [error] As String
    Public Property status As String

End Class

#End Region
