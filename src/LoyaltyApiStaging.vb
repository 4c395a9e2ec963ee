''' <summary>
''' LoyaltyApiStaging class (POS API version 1.0). Allows you to use the Staging web service endpoint in order to integrate with your Pay-With-Points provider.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ComVisibleAttribute(True)>
Public Class LoyaltyApiStaging
    Inherits LoyaltyApiBase

    '-------------------------------------------------------------------------------
    ' Public properties
    '-------------------------------------------------------------------------------

    Protected Overrides ReadOnly Property BaseUri As String
        Get
            ' Fixed endpoint for this subclass. Every request in LoyaltyApiBase adds a
            ' relative path with no leading slash, such as merchant/sessions.
            Return "https://staging.rewards-service.example/"
        End Get
    End Property

End Class
