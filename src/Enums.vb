''' <summary>
''' TransactionFilterTypeEnum. Filter uses it for both the transaction type and the transaction status.
''' </summary>
Public Enum TransactionFilterTypeEnum
    Any
    PayWithCash
    PayWithPoints
End Enum

''' <summary>
''' TransactionTypeEnum. Order types counter, loyalty and refund.
''' </summary>
Public Enum TransactionTypeEnum
    PayWithCash
    PayWithPoints
    Refund
End Enum

''' <summary>
''' TransactionStatusEnum. Order states pending and accepted.
''' </summary>
Public Enum TransactionStatusEnum
    Pending
    Complete
End Enum
