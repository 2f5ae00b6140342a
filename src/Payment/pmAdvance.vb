Namespace Payment
	''' <summary>
	''' Both IPayment methods return Nothing, so Recive yields no transaction and Send yields no
	''' form HTML.
	''' </summary>
	Public Class pmAdvance
		Implements IPayment

		Public Function Recive(ByVal page As System.Web.UI.Page) As TeltaDex.Library.Order.OrderTransactionInfo Implements IPayment.Recive
			Return Nothing
		End Function

		Public Function Send(ByVal orderID As Integer) As String Implements IPayment.Send
			Return Nothing
		End Function
	End Class
End Namespace
