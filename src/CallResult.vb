#Region "CallResult"

' Represents a call result
Friend Class CallResult
    ''' <summary>
    ''' This is the body of 4xx responses. HandleErrors reads it and passes it whole to
    ''' LoyaltyException, so a body that fails to parse gives a plain Exception instead.
    ''' </summary>
    Public Property success As Boolean
    Public Property error_code As String
    Public Property errors As List(Of String)

End Class

#End Region

#Region "MerchantGetOrdersMetadata"

Friend Class MerchantGetOrdersMetadataPaginationResponse
    ''' <summary>
    ''' The paging loops compare total_count with the collected list to decide whether to
    ''' restart from page 1.
    ''' </summary>
    Public Property total_count As Integer
    Public Property total_pages As Integer

End Class

Friend Class MerchantGetOrdersMetadataResponse
    Public Property pagination As MerchantGetOrdersMetadataPaginationResponse

End Class

#End Region

#Region "MerchantOrders"

Friend Class MerchantOrdersOrderRequest
    Public Property amount As Decimal
    Public Property order_type As String
    ''' <summary>
    ''' Stays Nothing except on refunds, where BeginRefund sets the earlier transaction's id.
    ''' </summary>
    Public Property refund_id As Integer?

End Class

#End Region

#Region "MerchantDeleteOrders"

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
