''' <summary>
''' Transaction class. An order of the web service, as returned by the Begin... methods and GetTransactions().
''' </summary>
Public Class Transaction

    '-------------------------------------------------------------------------------
    ' Private attributes
    '-------------------------------------------------------------------------------

    Private m_intTransactionID As Integer
    ''' <summary>
    ''' Set only in the constructor; an order_type other than counter, loyalty or refund leaves the
    ''' default value, PayWithCash.
    ''' </summary>
    Private m_ttTransactionType As TransactionTypeEnum
    ''' <summary>
    ''' Likewise, a state other than pending or accepted leaves the default value, Pending.
    ''' </summary>
    Private m_tsTransactionStatus As TransactionStatusEnum
    Private m_dtmTransactionTimestamp As DateTime

    '-------------------------------------------------------------------------------
    ' Constructors
    '-------------------------------------------------------------------------------

    Friend Sub New(ByVal mgoo As MerchantGetOrdersOrdersResponse)
        m_intTransactionID = mgoo.id
        ' Each known order_type maps to one TransactionTypeEnum value; there is no Case Else, so
        ' an unknown name throws nothing.
        Select Case mgoo.order_type
            Case "counter"
                m_ttTransactionType = TransactionTypeEnum.PayWithCash
            Case "loyalty"
                m_ttTransactionType = TransactionTypeEnum.PayWithPoints
            Case "refund"
                m_ttTransactionType = TransactionTypeEnum.Refund
        End Select
        Select Case mgoo.state
            Case "pending"
                m_tsTransactionStatus = TransactionStatusEnum.Pending
            Case "accepted"
                m_tsTransactionStatus = TransactionStatusEnum.Complete
        End Select
        m_dtmTransactionTimestamp = mgoo.created_at
    End Sub

    '-------------------------------------------------------------------------------
    ' Public properties
    '-------------------------------------------------------------------------------

    Public ReadOnly Property TransactionID As Integer
        Get
            ' Every field is set only in the constructor, so a Transaction keeps the status it had
            ' when it was read; ServiceTests sees an accept only through a new GetTransactionStaus
            ' call.
            Return m_intTransactionID
        End Get
    End Property

    Public ReadOnly Property TransactionType As TransactionTypeEnum
        Get
            Return m_ttTransactionType
        End Get
    End Property

    Public ReadOnly Property TransactionStatus As TransactionStatusEnum
        Get
            Return m_tsTransactionStatus
        End Get
    End Property

    ''' <summary>
    ''' ServiceTests expects a new order's timestamp to fall within the last minute of local
    ''' DateTime.Now.
    ''' </summary>
    Public ReadOnly Property TransactionTimestamp As DateTime
        Get
            Return m_dtmTransactionTimestamp
        End Get
    End Property

End Class
