Namespace Payment
	''' <summary>
	''' A payment gateway: Send builds what takes the buyer to the gateway for an order, and Recive
	''' reads the gateway's notice from the page's request.
	''' </summary>
	Public Interface IPayment
		Function Recive(ByVal page As System.Web.UI.Page) As TeltaDex.Library.Order.OrderTransactionInfo
		Function Send(ByVal orderID As Integer) As String
	End Interface

	''' <summary>
	''' The gateway a payment method goes through. gwBank is the bank card gateway of ChinaBank and
	''' shares its value, so LoadPayment routes it to pmChinaBank.
	''' </summary>
	Public Enum PaymentGateway
		gw99Bill = 1
		gwAlipay = 2
		gwChinaBank = 3
		gwBank = 3
		gwAdvance = 4
		gwCash = 5
		gwPayPal = 6
	End Enum
End Namespace
