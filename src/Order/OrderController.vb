' Reads and writes orders, their line items and their notes through stored procedures. Each method
' builds its own database object and command from the Enterprise Library factory, so no connection
' or command is shared between calls. Reads hand each IDataReader row to a Fill helper that copies
' named columns into an info object, and a Finally block disposes the reader. CreateOrder writes
' the order header first and then each line item under the ID that AddOrder assigned. The insert
' helpers write their new keys back into the objects passed in. Status helpers map an OrderStatus
' to the actions offered to users or admins, to a payment flag, and to Chinese display text.
Imports System.Data
Imports System.Data.Common
Imports System.Collections.Generic
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports Microsoft.Practices.EnterpriseLibrary.Data.Sql


Imports TeltaDex.Common

Namespace Order
''' <summary>
''' Every member is Shared, so the class holds no instance state. The only shared field is the
''' random generator used for order numbers.
''' </summary>
Public Class OrderController
#Region "Order"
    ''' <summary>
    ''' Gets a page of Orders.
    ''' </summary>
    ''' <returns>List of OrderInfo.</returns>
    Public Shared Function GetOrderList(ByVal pageSize As Integer, ByVal pageIndex As Integer, Optional ByVal sqlWhere As String = "", Optional ByVal isDesc As Boolean = True) As List(Of OrderInfo)
        ' The rows come back through FillOrderInfo one at a time. A result with no rows gives an
        ' empty list, never Nothing. isDesc travels to the procedure as the Boolean @OrderType
        ' parameter.
        Dim orders As New List(Of OrderInfo)
        Dim database As Database = DatabaseFactory.CreateDatabase()
        Dim query As DbCommand = database.GetStoredProcCommand("nsf_Order_GetOrderListByPage")
        database.AddInParameter(query, "@pagesize", DbType.Int32, pageSize)
        database.AddInParameter(query, "@pageindex", DbType.Int32, pageIndex)
        database.AddInParameter(query, "@OrderType", DbType.Boolean, isDesc)

        ' sqlWhere must not be Nothing, because its Length is read. An empty string leaves
        ' @SqlWhere off the command entirely rather than sending an empty value.
        If sqlWhere.Length > 0 Then
            database.AddInParameter(query, "@SqlWhere", DbType.String, sqlWhere)
        End If

        Dim dr As IDataReader = database.ExecuteReader(query)
        Try
            While dr.Read()
                orders.Add(FillOrderInfo(dr))
            End While
        Finally
            ' The Finally block runs even when FillOrderInfo throws on a bad column, so the reader
            ' is released on failure as well.
            If dr IsNot Nothing Then
                dr.Dispose()
            End If
        End Try
        Return orders
    End Function
    Public Shared Function GetOrderNumberByPage(ByVal sqlWhere As String) As Integer
        Dim database As Database = DatabaseFactory.CreateDatabase()
        Dim query As DbCommand = database.GetStoredProcCommand("nsf_Order_GetOrderListByPage")

        database.AddInParameter(query, "@IsCount", DbType.Boolean, True) 'Ö»·µ»ØÊıÁ¿
        ' As in GetOrderList, an empty filter omits @SqlWhere and a Nothing filter throws at
        ' Length.
        If sqlWhere.Length > 0 Then
            database.AddInParameter(query, "@SqlWhere", DbType.String, sqlWhere)
        End If
        Return CInt(database.ExecuteScalar(query))
    End Function
    Public Shared Function GetOrder(ByVal orderID As Integer) As OrderInfo
        Dim database As Database = DatabaseFactory.CreateDatabase()
        Dim query As DbCommand = database.GetStoredProcCommand("nsf_Order_GetOrder")
        database.AddInParameter(query, "@orderID", DbType.String, orderID)
        Dim dr As IDataReader = database.ExecuteReader(query)
        Try
            ' The loop body returns on the first row, so at most one row is read. The Finally
            ' block still disposes the reader before that value leaves the method. When no row
            ' matches, control reaches Return Nothing, so callers must check for Nothing.
            While dr.Read()
                Return FillOrderInfo(dr)
            End While
        Finally
            If dr IsNot Nothing Then
                dr.Dispose()
            End If
        End Try
        Return Nothing
    End Function

#End Region

#Region "Order Detail"
    ''' <summary>
    ''' Returns every line item of one order through FillOrderDetailInfo, or an empty list when the
    ''' order has none.
    ''' </summary>
    Public Shared Function GetOrderDetailList(ByVal orderID As Integer) As List(Of OrderDetailInfo)
        Dim myList As New List(Of OrderDetailInfo)
        Dim database As Database = DatabaseFactory.CreateDatabase()
        Dim query As DbCommand = database.GetStoredProcCommand("nsf_Order_GetOrderDetailList")
        database.AddInParameter(query, "@OrderID", DbType.Int32, orderID)
        Dim dr As IDataReader = database.ExecuteReader(query)
        Try
            While dr.Read()
                myList.Add(FillOrderDetailInfo(dr))
            End While
        Finally
            If dr IsNot Nothing Then
                dr.Dispose()
            End If
        End Try
        Return myList
    End Function

#End Region

#Region "Order Process"
    ''' <summary>
    ''' Random instance methods are not thread-safe, so every use of this field goes through the
    ''' SyncLock in GetCurrentTimeOrder.
    ''' </summary>
    Private Shared ReadOnly rand As New Random()
    Private Shared Function GetCurrentTimeOrder() As String
        ' The result is 14 digits of local time followed by a 4-digit suffix. Next(0, 9999) yields
        ' 0 to 9998, and the format pads with zeros, so 7 becomes "0007" and the result is always
        ' 18 characters. One shared generator, so orders made in the same tick get different suffixes.
        SyncLock rand
            Return Now.ToString("yyyyMMddHHmmss") & rand.Next(0, 9999).ToString("####0000")
        End SyncLock
    End Function
    ''' <summary>
    ''' Builds the filter text OrderStatus=N, where N is the integer value of OrderStatus.Created,
    ''' and counts the matching orders through GetOrderNumberByPage.
    ''' </summary>
    Public Shared Function GetNotProcessedOrder() As Integer
        Dim where As String = String.Format("OrderStatus={0}", CInt(OrderStatus.Created))
        Return GetOrderNumberByPage(where)
    End Function

    Public Shared Function CreateOrder(ByVal provisionOrder As OrderInfo, ByVal provisionOrderDeteails As List(Of OrderDetailInfo)) As Integer
        ' The header must be written first, because each detail needs the ID that AddOrder
        ' returns. Each insert runs as its own command, so if a detail insert throws, the order
        ' row and any details already written stay in the database.
        Dim orderID As Integer = AddOrder(provisionOrder)
        ' The list must not be Nothing. An empty list creates an order with no details.
        ' AddOrderDetail overwrites each item's OrderID and OrderDetailID, so values already set
        ' on the items are replaced.
        For Each oItem As OrderDetailInfo In provisionOrderDeteails
            AddOrderDetail(oItem, orderID)
        Next
        Return orderID
    End Function

#End Region

#Region "Order Note"
    Public Shared Function GetOrderNoteList(ByVal orderID As Integer, ByVal Actions As OrderAction()) As List(Of OrderNoteInfo)
        Dim wherecondition As String
        ' Actions must not be Nothing, because its Length is read. An empty array filters on the
        ' order ID alone, so every note of that order is returned.
        If Actions.Length = 0 Then
            wherecondition = String.Format("OrderID={0} ", orderID.ToString())
        Else
            wherecondition = String.Format("OrderID={0} ", orderID.ToString())
            Dim s As String = ""
            For Each ac As OrderAction In Actions
                ' Each action is written as its integer value, with a comma in front of every
                ' entry.
                s += String.Format(",{0}", CInt(ac).ToString())
            Next
            ' Drops the leading comma. This only works because Actions is non-empty here. For
            ' example, two actions with values 3 and 5 give " AND Action IN (3,5)".
            s = s.Substring(1)
            wherecondition &= " AND Action IN (" & s & ")"
        End If
        Return GetOrderNoteList(wherecondition)
    End Function

    Private Shared Function GetOrderNoteList(ByVal WhereCondition As String) As List(Of OrderNoteInfo)
        Dim myList As New List(Of OrderNoteInfo)
        Dim database As Database = DatabaseFactory.CreateDatabase()
        Dim query As DbCommand = database.GetStoredProcCommand("nsf_Order_GetOrderNoteList")
        ' The caller's condition text is passed whole as @WhereCondition.
        database.AddInParameter(query, "@WhereCondition", DbType.String, WhereCondition)

        ' Notes are requested ordered by the Date column, the same column FillOrderNoteInfo reads
        ' into NoteDate and AddOrderNote writes through @Date.
        database.AddInParameter(query, "@OrderByExpression", DbType.String, "Date")
        Dim dr As IDataReader = database.ExecuteReader(query)
        Try
            While dr.Read()
                myList.Add(FillOrderNoteInfo(dr))
            End While
        Finally
            If dr IsNot Nothing Then
                dr.Dispose()
            End If
        End Try
        Return myList
    End Function

#End Region

#Region "Delete Order"
    Public Shared Sub DeleteOrder(ByVal orderID As Integer)
        Dim database As Database = DatabaseFactory.CreateDatabase()
        Dim query As DbCommand = database.GetStoredProcCommand("nsf_Order_DeleteOrder")
        database.AddInParameter(query, "@OrderID", DbType.Int32, orderID)
        ' The affected row count from ExecuteNonQuery is not used, so deleting an ID that does not
        ' exist raises no error here.
        database.ExecuteNonQuery(query)
    End Sub
#End Region

#Region "Order Action"
    Public Shared Function GetOrderActionsForUser(ByVal status As OrderStatus) As List(Of OrderAction)
        Dim list As New List(Of OrderAction)
        ' Every status starts with ViewDetail and B_Review. For example, Confirmed yields
        ' ViewDetail, B_Review, B_Cancel and Pay.
        list.Add(OrderAction.ViewDetail)
        list.Add(OrderAction.B_Review)
        Select Case status
            ' VB Select Case never falls through, so the empty Preparing case does not run the
            ' Created branch. Preparing, Cancelled, Completed and Refunded each end with only the
            ' two base actions, and so does any status not named here, such as Rejected.
            Case OrderStatus.Preparing
            Case OrderStatus.Created
                list.Add(OrderAction.B_Cancel)
                list.Add(OrderAction.B_Modify)
            Case OrderStatus.Cancelled, OrderStatus.Completed, OrderStatus.Refunded
            Case OrderStatus.Confirmed
                list.Add(OrderAction.B_Cancel)
                list.Add(OrderAction.Pay)
            Case OrderStatus.PaymentReceived
                list.Add(OrderAction.B_Cancel)
            Case OrderStatus.Shipped
                list.Add(OrderAction.B_Received)
        End Select

        Return list
    End Function
    Public Shared Function GetOrderActionsForAdmin(ByVal status As OrderStatus) As List(Of OrderAction)
        Dim list As New List(Of OrderAction)
        ' Only ViewDetail is common to every status on the admin side. For example,
        ' PaymentReceived yields ViewDetail, S_Cancel and S_Shipped, and Shipped yields ViewDetail
        ' and S_Complete.
        list.Add(OrderAction.ViewDetail)

        Select Case status
            Case OrderStatus.Preparing
                list.Add(OrderAction.S_Cancel)
                list.Add(OrderAction.S_Shipped)
            Case OrderStatus.Created
                list.Add(OrderAction.S_Cancel)
                list.Add(OrderAction.S_Modify)
                list.Add(OrderAction.S_Received)
            ' Cancelled, Completed and Refunded share this empty case, so they get ViewDetail
            ' alone. Rejected is not named, so it also gets ViewDetail alone.
            Case OrderStatus.Cancelled, OrderStatus.Completed, OrderStatus.Refunded
            Case OrderStatus.Confirmed
                list.Add(OrderAction.S_Cancel)
                list.Add(OrderAction.S_ReceivedPay)
            Case OrderStatus.PaymentReceived
                list.Add(OrderAction.S_Cancel)
                list.Add(OrderAction.S_Shipped)
            Case OrderStatus.Shipped
                list.Add(OrderAction.S_Complete)

        End Select
        Return list
    End Function
#End Region

    Public Shared Function IsPay(ByVal status As OrderStatus) As Boolean
        ' The result starts as True, and only Created and Confirmed set it to False. The empty
        ' cases leave True in place, and statuses not named, such as Completed or Rejected, also
        ' return True. So IsPay(Confirmed) is False, while IsPay(PaymentReceived) is True.
        Dim result As Boolean = True
        Select Case status
            Case OrderStatus.Shipped
            Case OrderStatus.Created
                result = False
            Case OrderStatus.Cancelled
            Case OrderStatus.Refunded
            Case OrderStatus.Confirmed
                result = False
            Case OrderStatus.PaymentReceived
            Case OrderStatus.Preparing
        End Select
        Return result
    End Function

#Region "show chinese status"
    Public Shared Function GetChineseOrderStatus(ByVal status As OrderStatus) As String
        ' Each named status maps to a fixed label. A value outside these cases returns the empty
        ' string this variable starts with.
        Dim result As String = ""
        Select Case status
            Case OrderStatus.Preparing
                result = "准备发货"
            Case OrderStatus.Created
                result = "交易已创建,等待确认"
            Case OrderStatus.Cancelled
                result = "订单已取消"
            Case OrderStatus.Completed
                result = "订单完成"
            Case OrderStatus.Refunded
                result = "退款"
            Case OrderStatus.PaymentReceived
                result = "收到付款,处理订单"
            Case OrderStatus.Confirmed
                result = "订单确认,等待付款"
            Case OrderStatus.Shipped
                result = "已发货"
            Case OrderStatus.Rejected
                result = "订单没有通过审核"
        End Select

        Return result
    End Function
#End Region
    Public Shared Function GetChineseOrderAction(ByVal action As OrderAction) As String
        Dim result As String = ""
        ' Combined Case lines give some actions a shared label, such as Close with B_Cancel and
        ' Modify with B_Modify. Refund and RefundPayment also return the same text. Any action not
        ' named reaches the empty Case Else and returns an empty string.
        Select Case action
            Case OrderAction.Pay
                result = "付款"
            Case OrderAction.Receive
                result = "收货"
            Case OrderAction.Refund
                result = "退款"
            Case OrderAction.Close, OrderAction.B_Cancel
                result = "取消"
            Case OrderAction.Modify, OrderAction.B_Modify
                result = "修改"
            Case OrderAction.AdminNote
                result = "管理员留言"
            Case OrderAction.CustomerNote
                result = "顾客留言"
            Case OrderAction.Confirm
                result = "确认"
            Case OrderAction.PaymentArrived
                result = "到款"
            Case OrderAction.RefundPayment
                result = "退款"
            Case OrderAction.Ship
                result = "发货"
            Case OrderAction.View
                result = "查看"
            Case Else

        End Select
        Return result

    End Function

#Region "Steps"
    ''' <summary>
    ''' Copies columns by name from the current row. Every conversion except SendDate assumes a
    ''' non-null value, since CStr, CDec, CBool, CDate and CInt throw InvalidCastException on
    ''' DBNull.
    ''' </summary>
    Private Shared Function FillOrderInfo(ByVal dr As IDataReader) As OrderInfo
        Dim o As New OrderInfo()
        o.BillingArea = CStr(dr("BillingArea"))
        o.BillingAddress = CStr(dr("BillingAddress"))
        o.BillingCity = CStr(dr("BillingCity"))
        o.BillingCounTry = CStr(dr("BillingCountry"))
        o.BillingName = CStr(dr("BillingName"))
        o.BillingPhone = CStr(dr("BillingPhone"))
        o.BillingPostalCode = CStr(dr("BillingPostalCode"))
        o.BillingState = CStr(dr("BillingState"))
        o.CouponFee = CDec(dr("CouponFee"))
        o.CustomerNote = CStr(dr("CustomerNote"))
        o.DiscountFee = CDec(dr("DiscountFee"))
        o.InvoiceTitle = CStr(dr("InvoiceTitle"))
        o.IsCancel = CBool(dr("IsCancel"))
        o.NeedInvoice = CBool(dr("NeedInvoice"))
        o.OrderDate = CDate(dr("OrderDate"))
        o.OrderID = CInt(dr("OrderID"))
        o.OrderNumber = CStr(dr("OrderNumber"))
        o.PaymentMethodID = CStr(dr("PaymentMethodID"))
        o.ProductSubtotalFee = CDec(dr("ProductSubtotalFee"))
        ' A null SendDate is skipped, so the property keeps whatever default the new OrderInfo
        ' has.
        If Not IsDBNull(dr("SendDate")) Then
            o.SendDate = CDate(dr("SendDate"))
        End If
        o.ShipAddress = CStr(dr("ShipAddress"))
        o.ShipAddress2 = CStr(dr("ShipAddress2"))
        o.ShipArea = CStr(dr("ShipArea"))
        o.ShipAreaID = CStr(dr("ShipAreaID"))
        o.ShipCity = CStr(dr("ShipCity"))
        o.ShipCountry = CStr(dr("ShipCounTry"))
        o.ShipName = CStr(dr("ShipName"))
        o.ShippingFee = CDec(dr("ShippingFee"))
        o.ShippingMethodID = CInt(dr("ShippingMethodID"))
        o.ShipState = CStr(dr("ShipState"))
        o.ShipPhone = CStr(dr("ShipPhone"))
        o.ShipPostalCode = CStr(dr("ShipPostalCode"))
        ' The stored number is cast to the enum without a range check, so a value with no matching
        ' member still converts and then falls into the empty or default branches of the status
        ' helpers.
        o.OrderStatus = CType(CInt(dr("OrderStatus")), OrderStatus)
        o.TotalFee = CDec(dr("TotalFee"))
        o.UserName = CStr(dr("UserName"))
        Return o
    End Function

    ''' <summary>
    ''' OrderDetailID and OrderID are read as strings, matching the string form that AddOrderDetail
    ''' gives them. ProductName is filled here but is not sent by AddOrderDetail.
    ''' </summary>
    Private Shared Function FillOrderDetailInfo(ByVal dr As IDataReader) As OrderDetailInfo
        Dim o As New OrderDetailInfo()
        o.Discount = CDec(dr("Discount"))
        o.OrderDetailID = CStr(dr("OrderDetailID"))
        o.OrderID = CStr(dr("OrderID"))
        o.ProductID = CInt(dr("ProductID"))
        o.ProductOptions = CStr(dr("ProductOptions"))
        o.Quantity = CInt(dr("Quantity"))
        o.UnitCost = CDec(dr("UnitCost"))
        o.ProductName = CStr(dr("ProductName"))
        Return o
    End Function
    ''' <summary>
    ''' Action and OrderStatus come back as integers and are cast to their enums, the reverse of the
    ''' CInt conversions in AddOrderNote.
    ''' </summary>
    Private Shared Function FillOrderNoteInfo(ByVal dr As IDataReader) As OrderNoteInfo
        Dim o As New OrderNoteInfo()
        o.Action = CType(CInt(dr("Action")), OrderAction)
        o.Note = CStr(dr("Note"))
        o.NoteDate = CDate(dr("Date"))
        o.NoteID = CInt(dr("NoteID"))
        o.OrderID = CInt(dr("OrderID"))
        o.OrderStatus = CType(CInt(dr("OrderStatus")), OrderStatus)
        Return o

    End Function

    '/// <summary>
    '/// Adds a new OrderInfo item to the Database and returns the new
    '/// OrderInfo.OrderID.
    '/// </summary>
    '/// <param name="O">OrderInfo not yet saved.</param>
    '/// <returns>Integer OrderInfo.OrderID of new OrderInfo.</returns>
    Private Shared Function AddOrder(ByVal O As OrderInfo) As Integer
        Dim database As Database = DatabaseFactory.CreateDatabase()
        Dim query As DbCommand = database.GetStoredProcCommand("nsf_Order_AddOrder")
        ' The key and the order number are written into the caller's OrderInfo before the
        ' parameters read them. After the call, the passed object carries the same OrderID and
        ' OrderNumber that were inserted.
        O.OrderID = Globals.GetKeys("OrderID", "")
        ' The number comes from GetCurrentTimeOrder, so it follows that method's fixed
        ' time-plus-suffix form.
        O.OrderNumber = GetCurrentTimeOrder()

        database.AddInParameter(query, "@OrderID", DbType.Int32, O.OrderID)
        database.AddInParameter(query, "@OrderNumber", DbType.String, O.OrderNumber)
        database.AddInParameter(query, "@UserName", DbType.String, O.UserName)
        database.AddInParameter(query, "@ProductSubtotalFee", DbType.Decimal, O.ProductSubtotalFee)
        database.AddInParameter(query, "@DiscountFee", DbType.Decimal, O.DiscountFee)
        database.AddInParameter(query, "@CouponFee", DbType.Decimal, O.CouponFee)
        database.AddInParameter(query, "@ShippingFee", DbType.Decimal, O.ShippingFee)
        database.AddInParameter(query, "@TotalFee", DbType.Decimal, O.TotalFee)
        ' The enum value is passed as-is under DbType.Int32, so it is stored as its integer value,
        ' which FillOrderInfo later casts back.
        database.AddInParameter(query, "@OrderStatus", DbType.Int32, O.OrderStatus)
        database.AddInParameter(query, "@NeedInvoice", DbType.Boolean, O.NeedInvoice)
        database.AddInParameter(query, "@InvoiceTitle", DbType.String, O.InvoiceTitle)
        database.AddInParameter(query, "@ShippingMethodID", DbType.Int32, O.ShippingMethodID)
        database.AddInParameter(query, "@PaymentMethodID", DbType.Int32, O.PaymentMethodID)
        database.AddInParameter(query, "@OrderDate", DbType.DateTime, O.OrderDate)
        database.AddInParameter(query, "@SendDate", DbType.DateTime, O.SendDate)


        database.AddInParameter(query, "@CustomerNote", DbType.String, O.CustomerNote)

        database.AddInParameter(query, "@ShipName", DbType.String, O.ShipName)
        database.AddInParameter(query, "@ShipAddress", DbType.String, O.ShipAddress)
        database.AddInParameter(query, "@ShipAddress2", DbType.String, O.ShipAddress2)
        database.AddInParameter(query, "@ShipAreaID", DbType.String, O.ShipAreaID)
        database.AddInParameter(query, "@ShipArea", DbType.String, O.ShipArea)
        database.AddInParameter(query, "@ShipCity", DbType.String, O.ShipCity)
        database.AddInParameter(query, "@ShipState", DbType.String, O.ShipState)
        database.AddInParameter(query, "@ShipPostalCode", DbType.String, O.ShipPostalCode)
        database.AddInParameter(query, "@ShipCountry", DbType.String, O.ShipCountry)
        database.AddInParameter(query, "@ShipPhone", DbType.String, O.ShipPhone)

        database.AddInParameter(query, "@BillingName", DbType.String, O.BillingName)
        database.AddInParameter(query, "@BillingCountry", DbType.String, O.BillingCounTry)
        database.AddInParameter(query, "@BillingState", DbType.String, O.BillingState)
        database.AddInParameter(query, "@BillingCity", DbType.String, O.BillingCity)
        database.AddInParameter(query, "@BillingArea", DbType.String, O.BillingArea)
        database.AddInParameter(query, "@BillingAddress", DbType.String, O.BillingAddress)
        database.AddInParameter(query, "@BillingPostalCode", DbType.String, O.BillingPostalCode)
        database.AddInParameter(query, "@BillingPhone", DbType.String, O.BillingPhone)

        database.AddInParameter(query, "@IsCancel", DbType.Boolean, O.IsCancel)

        ' The method returns the ID it assigned before the insert, not a value read back from the
        ' database.
        database.ExecuteNonQuery(query)
        Return O.OrderID
    End Function

    '/// <summary>
    '/// Adds a new OrderDetailInfo item to the Database.
    '/// </summary>
    '/// <param name="oItem">OrderDetailInfo not yet saved.</param>
    Private Shared Sub AddOrderDetail(ByVal oItem As OrderDetailInfo, ByVal orderID As Integer)
        Dim database As Database = DatabaseFactory.CreateDatabase()
        Dim query As DbCommand = database.GetStoredProcCommand("nsf_Order_AddOrderDetail")


        ' As in AddOrder, this method writes into the object passed in. It stores a new key as
        ' OrderDetailID and the parent orderID as a string, before the parameters read them back.
        oItem.OrderDetailID = CStr(Globals.GetKeys("OrderDetailID", ""))
        oItem.OrderID = CStr(orderID)

        database.AddInParameter(query, "@OrderDetailID", DbType.Int32, oItem.OrderDetailID)
        database.AddInParameter(query, "@OrderID", DbType.String, oItem.OrderID)
        ' ProductName is not among the parameters, so it is not stored by this insert.
        database.AddInParameter(query, "@ProductID", DbType.String, oItem.ProductID)
        database.AddInParameter(query, "@Quantity", DbType.Decimal, oItem.Quantity)
        database.AddInParameter(query, "@UnitCost", DbType.Decimal, oItem.UnitCost)
        database.AddInParameter(query, "@Discount", DbType.Decimal, oItem.Discount)
        database.AddInParameter(query, "@ProductOptions", DbType.String, oItem.ProductOptions)

        database.ExecuteNonQuery(query)
    End Sub

    Public Shared Sub AddOrderNote(ByVal note As OrderNoteInfo)
        Dim provider As Database = DatabaseFactory.CreateDatabase
        Dim cmd As DbCommand = provider.GetStoredProcCommand("nsf_Order_AddOrderNote")
        ' The new key is written into the caller's note before the insert, so after the call the
        ' note carries the NoteID that was stored. The caller must already have set OrderID, Note,
        ' OrderStatus, NoteDate and Action.
        note.NoteID = Globals.GetKeys("OrderNoteID", "")
        provider.AddInParameter(cmd, "@NoteID", DbType.Int32, note.NoteID)
        provider.AddInParameter(cmd, "@OrderID", DbType.Int32, note.OrderID)
        provider.AddInParameter(cmd, "@Note", DbType.String, note.Note)
        ' Both enums are converted to integers for the Int32 parameters, which FillOrderNoteInfo
        ' casts back when reading.
        provider.AddInParameter(cmd, "@OrderStatus", DbType.Int32, CInt(note.OrderStatus))
        provider.AddInParameter(cmd, "@Date", DbType.DateTime, note.NoteDate)
        provider.AddInParameter(cmd, "@Action", DbType.Int32, CInt(note.Action))
        provider.ExecuteNonQuery(cmd)

    End Sub


    ''' <summary>
    ''' Changes only the order's status through a single procedure call. It does not call
    ''' AddOrderNote, so no note is recorded unless the caller adds one.
    ''' </summary>
    Public Shared Sub UpdateOrderStatus(ByVal orderID As Integer, ByVal orderStatus As OrderStatus)
        Dim provider As Database = DatabaseFactory.CreateDatabase
        Dim cmd As DbCommand = provider.GetStoredProcCommand("nsf_Order_UpdateOrderStatus")
        provider.AddInParameter(cmd, "@OrderID", DbType.Int32, orderID)
        provider.AddInParameter(cmd, "@OrderStatus", DbType.Int32, CInt(orderStatus))
        provider.ExecuteNonQuery(cmd)
    End Sub
#End Region


End Class
End Namespace
