Imports System.Web.UI
Imports TeltaDex.Library.Order
Namespace Payment
	''' <summary>
	''' Builds the gateway payment form for an order and checks the gateway's reply. In both
	''' directions the fields are signed with an MD5 hash over a fixed text that ends with the
	''' stored merchant key.
	''' </summary>
	Public Class pm99Bil
		Implements IPayment

		Public Function Recive(ByVal page As System.Web.UI.Page) As TeltaDex.Library.Order.OrderTransactionInfo Implements IPayment.Recive
			'https://www.99bill.com/webapp/recieveMerchantInfoAction.do 
			Dim merchant_id As String = page.Request("merchant_id")
			Dim Key As String
			Dim orderid As String = page.Request("orderid")
			Dim amount As String = page.Request("amount")
			Dim couponid As String
			Dim couponvalue As String
			Dim date1 As String = page.Request("date")
			Dim succeed As String = page.Request("succeed")
			Dim mac1 As String
			Dim mac As String = page.Request("mac")

			Dim merchant_param As String = page.Request("merchant_param")
			couponid = page.Request("couponid")
			couponvalue = page.Request("couponvalue")
			Dim paymentCtl As PaymentController = New PaymentController
			' The key is looked up by gateway, so the reply is checked against the first method
			' row for this gateway, whichever method the order used.
			Dim pmInf As PaymentMethodInfo = paymentCtl.GetPaymentMethodInfo(PaymentGateway.gw99Bill)
			Key = pmInf.MerchantKey
			' The field order in this text must match what the gateway signed; any reordering or
			' changed name gives a different hash.
			Dim strTemp As String = "merchant_id=" & merchant_id & "&orderid=" & orderid & "&amount=" & amount & "&date=" & date1 & "&succeed=" & succeed & "&merchant_key=" & Key
			' HashPasswordForStoringInConfigFile returns the MD5 hash as uppercase hex, and the
			' comparison below is exact and case-sensitive.
			mac1 = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(strTemp, "MD5")
			Dim so As String = "失败"
			' A transaction is returned only when the MAC matches and succeed is exactly Y; every
			' other case gives Nothing.
			If mac = mac1 Then
				If succeed = "Y" Then
					so = "成功"
					Dim tri As OrderTransactionInfo = New OrderTransactionInfo
					' CDec and CDate use the current culture and throw on text they cannot
					' convert.
					tri.Amount = CDec(amount)
					' The result carries the echoed order number, not the numeric OrderID.
					tri.OrderNumber = orderid
					tri.PaymentTypeID = PaymentGateway.gw99Bill
					tri.TransactionDate = CDate(date1)
					Return tri
				End If
			End If
			Return Nothing
		End Function

		Public Function Send(ByVal orderID As Integer) As String Implements IPayment.Send
			Dim paymentCtl As PaymentController = New PaymentController
			Dim order As OrderInfo = OrderController.GetOrder(orderID)
			Dim pmInf As PaymentMethodInfo = paymentCtl.GetPaymentMethodInfo(PaymentGateway.gw99Bill)
			Dim paras As Dictionary(Of String, String) = New Dictionary(Of String, String)

			Dim gatewayURL As String = "https://www.99bill.com/webapp/receiveMerchantInfoAction.do"
			Dim cmk As String = pmInf.MerchantKey
			Dim commodity_info As String = System.Web.HttpUtility.UrlEncode(String.Format("NO:{0}", order.OrderNumber))
			' PayType in the return URL carries the gateway number so that PaymentService.Recive
			' can route the reply back to this class.
			Dim merchant_url As String = Common.Utility.GetSiteRoot & "/PaymetRecive.aspx?PayType=" + CInt(pmInf.PaymentGateway).ToString
			' The signed text covers merchant_id, orderid, amount and merchant_url in this order,
			' plus the key; amount uses the same CStr form as the amount field, so the two agree.
			Dim strTemp As String = "merchant_id=" & pmInf.MerchantID & "&orderid=" & order.OrderNumber & "&amount=" & CStr(order.TotalFee) & "&merchant_url=" & merchant_url & "&merchant_key=" & cmk
			Dim cmv As String = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile(strTemp, "MD5")

			'商家网站的唯一订单号 
			paras.Add("merchant_id", pmInf.MerchantID)
			paras.Add("orderid", order.OrderNumber)
			paras.Add("amount", CStr(order.TotalFee))
			paras.Add("currency", "1")
			paras.Add("isSupportDES", "2")
			paras.Add("mac", cmv)
			paras.Add("merchant_url", merchant_url)
			' pname is URL-encoded here and then HTML-encoded again by WriteSendString.
			paras.Add("pname", System.Web.HttpUtility.UrlEncode(order.BillingName))
			paras.Add("commodity_info", commodity_info)
			paras.Add("merchant_param", "")
			paras.Add("pemail", "")
			paras.Add("pid", "")
			' Returns a form that submits itself, posting every field to the gateway URL.
			Return paymentCtl.WriteSendString(gatewayURL, paras)
		End Function
	End Class
End Namespace
