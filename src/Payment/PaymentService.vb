Imports System.Web.UI
Imports TeltaDex.Library.Order
Namespace Payment
	''' <summary>
	''' Routes each IPayment call to the class for one gateway, chosen anew on every call.
	''' </summary>
	Public Class PaymentService
		Implements IPayment
		Private _Payment As IPayment
		''' <summary>
		''' Each access builds a new gateway object and returns it through _Payment. A value with no
		''' matching Case leaves _Payment holding the previous object, or Nothing on first use.
		''' </summary>
		Private ReadOnly Property Instance(ByVal paymentMethodID As Integer) As IPayment
			Get
				LoadPayment(CType(paymentMethodID, PaymentGateway))
				Return _Payment
			End Get
		End Property
		Private Sub LoadPayment(ByVal paymentGateway As PaymentGateway)
			Select Case paymentGateway
				Case PaymentGateway.gw99Bill
					_Payment = New pm99Bil
				Case PaymentGateway.gwAdvance
					_Payment = New pmAdvance
				Case PaymentGateway.gwAlipay
					_Payment = New pmAlipay
				Case PaymentGateway.gwBank
					_Payment = New pmChinaBank
				Case PaymentGateway.gwCash
					_Payment = New pmOffline
				Case PaymentGateway.gwPayPal
					_Payment = New pmPaypalCN
			End Select
		End Sub
		Public Function Recive(ByVal page As System.Web.UI.Page) As TeltaDex.Library.Order.OrderTransactionInfo Implements IPayment.Recive
			' PayType comes from the request, and pm99Bil.Send puts it in its return URL; CInt
			' throws if it is missing or not numeric.
			Dim paymentGateway As PaymentGateway = CType(CInt(page.Request("PayType")), PaymentGateway)
			Return Me.Instance(paymentGateway).Recive(page)
		End Function

		Public Function Send(ByVal orderID As Integer) As String Implements IPayment.Send
			Dim paymentCtl As PaymentController = New PaymentController
			Dim order As OrderInfo = OrderController.GetOrder(orderID)
			' The order's string PaymentMethodID is converted with CInt, and the method's gateway,
			' not its ID, picks the class.
			Dim payMethod As PaymentMethodInfo = paymentCtl.GetPaymentMethodInfo(CInt(order.PaymentMethodID))
			Return Me.Instance(payMethod.PaymentGateway).Send(orderID)
		End Function

	End Class
End Namespace
