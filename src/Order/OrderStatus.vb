Namespace Order
    ''' <summary>The state of an order. A new order starts as Created (0).</summary>
    Public Enum OrderStatus
        Created = 0
        Confirmed = 1
        PaymentReceived = 2
        Preparing = 3
        Shipped = 4
        Completed = 5
        Cancelled = 6
        Refunded = 7
        Rejected = 8
    End Enum

    ''' <summary>What a buyer (B_), the shop (S_) or a note does to an order.</summary>
    Public Enum OrderAction
        View = 0
        ViewDetail = 1
        Pay = 2
        Receive = 3
        Refund = 4
        Close = 5
        Modify = 6
        AdminNote = 7
        CustomerNote = 8
        Confirm = 9
        PaymentArrived = 10
        RefundPayment = 11
        Ship = 12
        B_Review = 13
        B_Cancel = 14
        B_Modify = 15
        B_Received = 16
        S_Cancel = 17
        S_Modify = 18
        S_Received = 19
        S_ReceivedPay = 20
        S_Shipped = 21
        S_Complete = 22
    End Enum
End Namespace
