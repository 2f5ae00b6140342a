Imports TeltaDex.Library.Order

Public Class OrderTests

    ''' <summary>
    ''' Creates an order for a fixed user with the given payment method and total. It returns the
    ''' same object, into which CreateOrder writes the generated id and number; the lines are
    ''' optional.
    ''' </summary>
    Friend Shared Function NewOrder(ByVal paymentMethodID As Integer, ByVal total As Decimal, ParamArray lines As OrderDetailInfo()) As OrderInfo
        Dim order As New OrderInfo With {.UserName = "ann", .ProductSubtotalFee = total, .TotalFee = total, .ShippingFee = 5D,
            .PaymentMethodID = paymentMethodID.ToString(), .ShippingMethodID = 1, .OrderDate = New Date(2026, 3, 1, 10, 30, 0), .BillingName = "Ann",
            .ShipName = "Ann", .ShipCity = "Paris", .ShipPostalCode = "100010"}
        ' The lines are copied into a new list, but the line objects themselves are shared, so
        ' CreateOrder can set their OrderID and OrderDetailID for the caller to check.
        OrderController.CreateOrder(order, New List(Of OrderDetailInfo)(lines))
        Return order
    End Function

    <Fact>
    Public Sub OrdersAreCreatedWithTheirLinesReadAndDeleted()
        ' The product is created first so the stored line can report the product's name.
        Dim productID As Integer = ProductTests.NewProduct("Teapot", -1, 12D)
        Dim line As New OrderDetailInfo With {.ProductID = productID, .Quantity = 2, .UnitCost = 12D, .Discount = 1D, .ProductOptions = "blue"}
        Dim order As OrderInfo = NewOrder(1, 23D, line)
        Assert.True(order.OrderID > 0)
        Assert.Matches("^[0-9]{18}$", order.OrderNumber)
        ' Each line receives the new order's id as a string.
        Assert.Equal(order.OrderID.ToString(), line.OrderID)
        Assert.NotNull(line.OrderDetailID)

        Dim read As OrderInfo = OrderController.GetOrder(order.OrderID)
        ' The order date keeps its time of day through storage, and a new order starts as Created.
        Assert.Equal(New Object() {order.OrderNumber, "ann", 23D, "Paris", "100010", OrderStatus.Created, New Date(2026, 3, 1, 10, 30, 0)},
                     New Object() {read.OrderNumber, read.UserName, read.TotalFee, read.ShipCity, read.ShipPostalCode, read.OrderStatus, read.OrderDate})
        Dim detail As OrderDetailInfo = OrderController.GetOrderDetailList(order.OrderID).Single()
        Assert.Equal(New Object() {line.OrderDetailID, productID, 2, "Teapot", "blue"},
                     New Object() {detail.OrderDetailID, detail.ProductID, detail.Quantity, detail.ProductName, detail.ProductOptions})

        OrderController.UpdateOrderStatus(order.OrderID, OrderStatus.Shipped)
        Assert.Equal(OrderStatus.Shipped, OrderController.GetOrder(order.OrderID).OrderStatus)
        OrderController.DeleteOrder(order.OrderID)
        Assert.Null(OrderController.GetOrder(order.OrderID))
        ' Deleting the order removes its lines as well, so the detail list is empty.
        Assert.Empty(OrderController.GetOrderDetailList(order.OrderID))
    End Sub

    <Fact>
    Public Sub OrderListsPageAndCount()
        ' Other tests may leave unprocessed orders behind, so the count is compared against this
        ' starting value.
        Dim waiting As Integer = OrderController.GetNotProcessedOrder()
        Dim first As OrderInfo = NewOrder(1, 1D)
        Dim second As OrderInfo = NewOrder(1, 2D)
        Dim third As OrderInfo = NewOrder(1, 3D)
        OrderController.UpdateOrderStatus(third.OrderID, OrderStatus.Confirmed)
        ' The two Created orders count as not processed, while the Confirmed third one does not.
        Assert.Equal(waiting + 2, OrderController.GetNotProcessedOrder())

        Dim where As String = String.Format("OrderID IN ({0},{1},{2})", first.OrderID, second.OrderID, third.OrderID)
        Assert.Equal(3, OrderController.GetOrderNumberByPage(where))
        ' With page size 2, page 1 holds the two newest ids in descending order and page 2 holds
        ' the remaining first order. Passing False sorts ascending.
        Assert.Equal({third.OrderID, second.OrderID}, OrderController.GetOrderList(2, 1, where).Select(Function(o) o.OrderID))
        Assert.Equal({first.OrderID}, OrderController.GetOrderList(2, 2, where).Select(Function(o) o.OrderID))
        Assert.Equal({first.OrderID, second.OrderID}, OrderController.GetOrderList(2, 1, where, False).Select(Function(o) o.OrderID))
        Assert.True(OrderController.GetOrderList(1000, 1).Count >= 3)
    End Sub

    <Fact>
    Public Sub NotesAreListedAllOrByTheirActions()
        Dim order As OrderInfo = NewOrder(1, 1D)
        Dim first As New OrderNoteInfo With {.OrderID = order.OrderID, .Note = "placed", .OrderStatus = OrderStatus.Created, .NoteDate = New Date(2026, 1, 1), .Action = OrderAction.CustomerNote}
        OrderController.AddOrderNote(first)
        OrderController.AddOrderNote(New OrderNoteInfo With {.OrderID = order.OrderID, .Note = "paid", .OrderStatus = OrderStatus.PaymentReceived, .NoteDate = New Date(2026, 1, 1, 18, 0, 0), .Action = OrderAction.Pay})
        OrderController.AddOrderNote(New OrderNoteInfo With {.OrderID = order.OrderID, .Note = "asked", .OrderStatus = OrderStatus.Created, .NoteDate = New Date(2026, 1, 1, 9, 0, 0), .Action = OrderAction.AdminNote})
        Assert.True(first.NoteID > 0)
        ' An empty action array applies no filter, so every note of the order is listed.
        Dim all As List(Of OrderNoteInfo) = OrderController.GetOrderNoteList(order.OrderID, New OrderAction() {})
        ' Notes of one day keep their time and come in its order.
        Assert.Equal({"placed", "asked", "paid"}, all.Select(Function(n) n.Note))
        Assert.Equal(New Object() {OrderAction.Pay, New Date(2026, 1, 1, 18, 0, 0)}, New Object() {all(2).Action, all(2).NoteDate})
        ' Notes are chosen by their Action column, not by the status they were written under.
        Assert.Equal({"placed"}, OrderController.GetOrderNoteList(order.OrderID, {OrderAction.CustomerNote}).Select(Function(n) n.Note))
        ' No note has the View action, so this filter gives an empty list.
        Assert.Empty(OrderController.GetOrderNoteList(order.OrderID, {OrderAction.View}))
    End Sub

    <Fact>
    Public Sub ActionsAndPaymentFollowTheOrderStatus()
        ' A buyer may still cancel or modify a Created order. Once it is Shipped, confirming
        ' receipt replaces those actions, alongside viewing and reviewing.
        Assert.Equal({OrderAction.ViewDetail, OrderAction.B_Review, OrderAction.B_Cancel, OrderAction.B_Modify}, OrderController.GetOrderActionsForUser(OrderStatus.Created).ToArray())
        Assert.Equal({OrderAction.ViewDetail, OrderAction.B_Review, OrderAction.B_Received}, OrderController.GetOrderActionsForUser(OrderStatus.Shipped).ToArray())
        ' A confirmed order waits for the buyer's payment; only the shop completes an order.
        Assert.Equal({OrderAction.ViewDetail, OrderAction.B_Review, OrderAction.B_Cancel, OrderAction.Pay}, OrderController.GetOrderActionsForUser(OrderStatus.Confirmed).ToArray())
        Assert.Equal({OrderAction.ViewDetail, OrderAction.B_Review}, OrderController.GetOrderActionsForUser(OrderStatus.Completed).ToArray())
        ' The shop's action lists differ from the buyer's. A created order can be cancelled,
        ' modified or marked received, while a refunded one can only be viewed.
        Assert.Equal({OrderAction.ViewDetail, OrderAction.S_Cancel, OrderAction.S_Modify, OrderAction.S_Received}, OrderController.GetOrderActionsForAdmin(OrderStatus.Created).ToArray())
        Assert.Equal({OrderAction.ViewDetail, OrderAction.S_Cancel, OrderAction.S_Shipped}, OrderController.GetOrderActionsForAdmin(OrderStatus.PaymentReceived).ToArray())
        Assert.Equal({OrderAction.ViewDetail, OrderAction.S_Complete}, OrderController.GetOrderActionsForAdmin(OrderStatus.Shipped).ToArray())
        Assert.Equal({OrderAction.ViewDetail}, OrderController.GetOrderActionsForAdmin(OrderStatus.Refunded).ToArray())

        ' IsPay is False until payment is received and stays True for later statuses such as
        ' Shipped.
        Assert.False(OrderController.IsPay(OrderStatus.Created))
        Assert.False(OrderController.IsPay(OrderStatus.Confirmed))
        Assert.True(OrderController.IsPay(OrderStatus.PaymentReceived))
        Assert.True(OrderController.IsPay(OrderStatus.Shipped))

        Assert.Equal("交易已创建,等待确认", OrderController.GetChineseOrderStatus(OrderStatus.Created))
        Assert.Equal("订单没有通过审核", OrderController.GetChineseOrderStatus(OrderStatus.Rejected))
        Assert.Equal("取消", OrderController.GetChineseOrderAction(OrderAction.B_Cancel))
        ' S_Shipped has no text, so it maps to an empty string.
        Assert.Equal("", OrderController.GetChineseOrderAction(OrderAction.S_Shipped))
    End Sub

End Class
