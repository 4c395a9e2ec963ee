#Region "CallResult"

' Represents a call result
Friend Class CallResult
    ''' <summary>
    ''' HandleErrors fills this only from 4xx response bodies and throws it inside a
    ''' LoyaltyException; the lower-case property names are kept because Newtonsoft.Json binds JSON
    ''' keys to them by name.
    ''' </summary>
    Public Property success As Boolean
    Public Property error_code As String
    Public Property errors As List(Of String)

End Class

#End Region

#Region "MerchantGetOrdersMetadata"

''' <summary>
''' The GetTransactions loops fetch pages 1 to total_pages. If the number of orders collected is not
''' equal to total_count, they start again from page 1. For example, total_pages 3 yielding 48
''' orders against a total_count of 50 causes a full refetch.
''' </summary>
Friend Class MerchantGetOrdersMetadataPaginationResponse
    Public Property total_count As Integer
    Public Property total_pages As Integer

End Class

Friend Class MerchantGetOrdersMetadataResponse
    Public Property pagination As MerchantGetOrdersMetadataPaginationResponse

End Class

#End Region

#Region "MerchantOrders"

''' <summary>
''' The Begin methods send a positive amount for "counter" and "loyalty" orders, and a negative
''' amount for "refund" orders.
''' </summary>
Friend Class MerchantOrdersOrderRequest
    Public Property amount As Decimal
    Public Property order_type As String
    ''' <summary>
    ''' This stays Nothing except for refunds. With the default serializer settings it is still
    ''' written out as null.
    ''' </summary>
    Public Property refund_id As Integer?

End Class

#End Region

#Region "MerchantDeleteOrders"

''' <summary>
''' The order ID goes in the URL path, so only the token travels in the DELETE body.
''' </summary>
Friend Class MerchantDeleteOrdersRequest
    Public Property authentication_token As String

End Class

#End Region

#Region "MerchantOrders"

Friend Class MerchantOrdersRequest
    Public Property authentication_token As String
    Public Property order As MerchantOrdersOrderRequest

End Class

#End Region

#Region "MerchantSessions"

Friend Class MerchantSessionsStaffRequest
    Public Property device_os As String
    Public Property device_token As String
    Public Property device_uid As String
    Public Property email As String
    Public Property password As String

End Class

''' <summary>
''' OpenSession stores this in a base-typed field. Newtonsoft serializes the runtime type, so
''' pin_code_verification is sent only when a pin is given.
''' </summary>
Friend Class MerchantSessionsStaffPinRequest
    Inherits MerchantSessionsStaffRequest
    Public Property pin_code_verification As String

End Class

Friend Class MerchantSessionsRequest
    Public Property staff As MerchantSessionsStaffRequest

End Class

''' <summary>
''' OpenSession copies all three values. A non-Nothing token is what marks the session as open.
''' </summary>
Friend Class MerchantSessionsResourceResponse
    Public Property authentication_token As String
    Public Property store_multiplier As Decimal
    Public Property store_balance As Decimal

End Class

Friend Class MerchantSessionsResponse
    Public Property resource As MerchantSessionsResourceResponse

End Class

#End Region

#Region "MerchantDeleteSessions"

Friend Class MerchantDeleteSessionsRequest
    Public Property authentication_token As String

End Class

#End Region

#Region "UserProfileVerifyPinCode"

Friend Class UserProfileVerifyPinCodeRequest
    Public Property authentication_token As String
    Public Property pin_code As String

End Class

Friend Class UserProfileVerifyPinCodeResponse
    Public Property success As Boolean

End Class

#End Region

#Region "MerchantMe"

Friend Class MerchantMeStaffResponse
    Public Property store_balance As Decimal

End Class

Friend Class MerchantMeResponse
    Public Property staff As MerchantMeStaffResponse

End Class

#End Region

#Region "MerchantGetOrders"

Friend Class MerchantGetOrdersOrdersResponse
    Public Property id As Integer
    Public Property amount As Decimal
    Public Property order_type As String
    Public Property state As String
    Public Property created_at As DateTime

End Class

Friend Class MerchantGetOrdersResponse
    Public Property orders As List(Of MerchantGetOrdersOrdersResponse)
    Public Property metadata As MerchantGetOrdersMetadataResponse

End Class

#End Region

#Region "MerchantOrders"

Friend Class MerchantOrdersResponse
    ''' <summary>
    ''' The created order has the same shape as each order of MerchantGetOrdersResponse.
    ''' </summary>
    Public Property order As MerchantGetOrdersOrdersResponse

End Class

#End Region
