Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports TeltaDex.Library.Order
Imports TeltaDex.Library.Payment

''' <summary>
''' Checks PaymentController's method rows and form writing, then drives PaymentService.Send and
''' Recive for each gateway inside WebHost pages, building every expected signature itself with Hash
''' and the merchant key stored by MethodFor.
''' </summary>
Public Class PaymentTests

    ''' <summary>
    ''' Shared by all tests of the class, so at most one server is created per test domain, on the
    ''' first read of Gateway.
    ''' </summary>
    Private Shared _gateway As AlipayGateway.NotifyVerifyServer

    ''' <summary>Alipay's notify_verify on 127.0.0.1:18931, where Site.config's proxy sends it; started in this domain only.</summary>
    Private Shared ReadOnly Property Gateway As AlipayGateway.NotifyVerifyServer
        Get
            ' Created on first use, so tests that never read Gateway never start the server.
            If _gateway Is Nothing Then _gateway = New AlipayGateway.NotifyVerifyServer(18931)
            Return _gateway
        End Get
    End Property

    ''' <summary>The method row that a gateway's code reads, made once.</summary>
    Private Shared Function MethodFor(ByVal gateway As PaymentGateway) As PaymentMethodInfo
        ' Looks the row up by gateway and adds it only when missing, so repeated calls and tests
        ' share one row per gateway; an added row takes its merchant ID and key from the gateway's
        ' integer value, e.g. a value of 4 gives "M4" and "key4".
        Dim controller As New PaymentController()
        If controller.GetPaymentMethodInfo(gateway) Is Nothing Then
            controller.AddPaymentMethod(New PaymentMethodInfo With {.PaymentGateway = gateway, .PaymentMethodName = gateway.ToString(),
                .MerchantID = "M" & CInt(gateway), .MerchantKey = "key" & CInt(gateway), .IsValid = True})
        End If
        ' Read back instead of returning the new object, so the caller gets the PaymentMethodID
        ' assigned on insert.
        Return controller.GetPaymentMethodInfo(gateway)
    End Function

    Private Shared Function Hash(ByVal text As String, ByVal encoding As Encoding) As String
        ' MD5 of the text's bytes in the given encoding, written as lowercase hex with two digits
        ' per byte (32 characters); the 99Bill and ChinaBank callers uppercase it, while Alipay
        ' uses it as is with gb2312 bytes.
        Return String.Concat(System.Security.Cryptography.MD5.Create().ComputeHash(encoding.GetBytes(text)).Select(Function(b) b.ToString("x2")))
    End Function

    <Fact>
    Public Sub PaymentMethodsAreAddedListedAndUpdated()
        Dim controller As New PaymentController()
        Dim id As Integer = controller.AddPaymentMethod(New PaymentMethodInfo With {.PaymentGateway = PaymentGateway.gwPayPal, .PaymentMethodName = "PayPal",
            .MerchantID = "pp", .MerchantKey = "k", .Currency = "USD", .Button = 2, .IsValid = True, .Description = "card", .Expressions = "x"})
        ' A second, sparse row, so the list calls below have more than one method to return.
        Dim other As Integer = controller.AddPaymentMethod(New PaymentMethodInfo With {.PaymentGateway = PaymentGateway.gwCash, .PaymentMethodName = "Cash"})
        Dim method As PaymentMethodInfo = controller.GetPaymentMethodInfo(id)
        Assert.Equal(New Object() {PaymentGateway.gwPayPal, "PayPal", "USD", 2, True}, New Object() {method.PaymentGateway, method.PaymentMethodName, method.Currency, method.Button, method.IsValid})
        Assert.Equal(id, controller.GetPaymentMethodInfo(PaymentGateway.gwPayPal).PaymentMethodID)
        Assert.Contains(controller.GetPaymentMethodList(), Function(m) m.PaymentMethodID = other)
        ' The string ID list holds a non-numeric "x", and only the two real IDs are expected back;
        ' sorting makes the check independent of the order the list comes back in.
        Assert.Equal({id, other}, controller.GetPaymentMethodList({other.ToString(), "x", id.ToString()}).Select(Function(m) m.PaymentMethodID).OrderBy(Function(i) i))

        method.PaymentMethodName = "PayPal CN"
        controller.UpdatePaymentMethod(method)
        ' The quick update sets IsValid and ItemOrder; the assertion below also confirms that the
        ' name from the full update survives it.
        controller.UpdatePaymentMethodQuick(id, False, 9)
        method = controller.GetPaymentMethodInfo(id)
        Assert.Equal(New Object() {"PayPal CN", False, 9}, New Object() {method.PaymentMethodName, method.IsValid, method.ItemOrder})
    End Sub

    <Fact>
    Public Sub SendStringsPostAFormOrGoToAUrl()
        Dim controller As New PaymentController()
        Dim values As New Dictionary(Of String, String) From {{"a", "1"}}
        ' Exact markup is asserted, including the double space before value, so any change to the
        ' writer's spacing or attribute order breaks this check.
        Assert.Equal("<form name=""paymentpost"" method=""post"" action=""http://pay/"">" &
                     "<input id=""a"" name=""a"" type=""hidden""  value=""1""></form><script language=""JavaScript"">document.paymentpost.submit();</script>",
                     controller.WriteSendString("http://pay/", values))
        ' An empty field set produces no form at all, not an empty form.
        Assert.Equal("", controller.WriteSendString("http://pay/", New Dictionary(Of String, String)))
        ' A value is written HTML-encoded, so a quote or markup in it stays inside its field.
        Assert.Contains("value=""Tea &quot;Oolong&quot; &lt;b&gt;""", controller.WriteSendString("http://pay/", New Dictionary(Of String, String) From {{"body", "Tea ""Oolong"" <b>"}}))
        ' The overload without fields writes a script redirect instead of a form.
        Assert.Equal("<script language='javascript'>location='http://pay/?x=1'</script>", controller.WriteSendString("http://pay/?x=1"))
    End Sub

    Private Shared Function Send(ByVal page As Page) As Object
        ' The order ID comes from the page's query string, so each Run passes "order=" plus the
        ' ID.
        Return New PaymentService().Send(CInt(page.Request("order")))
    End Function

    Private Shared Function Recive(ByVal page As Page) As Object
        Dim transaction As OrderTransactionInfo = New PaymentService().Recive(page)
        ' "none" marks a notice the service refused; otherwise the transaction is flattened into
        ' number|amount|type|date, so one string comparison checks all four.
        If transaction Is Nothing Then Return "none"
        Return String.Join("|", transaction.OrderNumber, transaction.Amount, transaction.PaymentTypeID, transaction.TransactionDate.ToString("yyyy-MM-dd"))
    End Function

    <Fact>
    Public Sub NinetyNineBillSendsASignedFormAndChecksTheNoticesSignature()
        Dim method As PaymentMethodInfo = MethodFor(PaymentGateway.gw99Bill)
        Dim order As OrderInfo = OrderTests.NewOrder(method.PaymentMethodID, 30D)
        Dim form As String = WebHost.Instance.Run(AddressOf Send, "order=" & order.OrderID)
        Dim returnUrl As String = "http://127.0.0.1/PaymetRecive.aspx?PayType=1"
        ' The expected mac is the uppercase MD5 of the fields in this fixed order with
        ' merchant_key last; the amount is written as 30 for the order's 30D.
        Dim mac As String = Hash(String.Format("merchant_id={0}&orderid={1}&amount=30&merchant_url={2}&merchant_key={3}", method.MerchantID, order.OrderNumber, returnUrl, method.MerchantKey), Encoding.UTF8).ToUpper()
        Assert.StartsWith("<form name=""paymentpost"" method=""post"" action=""https://www.99bill.com/webapp/receiveMerchantInfoAction.do"">", form)
        Assert.Contains(String.Format("name=""mac"" type=""hidden""  value=""{0}""", mac), form)
        Assert.Contains(String.Format("name=""merchant_url"" type=""hidden""  value=""{0}""", returnUrl), form)

        Dim notice As String = String.Format("merchant_id={0}&orderid={1}&amount=30&date=2026-05-04&succeed=Y", method.MerchantID, order.OrderNumber)
        ' A notice is signed by appending merchant_key to the notice's own fields, in the order
        ' they are sent.
        Dim signed As String = Hash(notice & "&merchant_key=" & method.MerchantKey, Encoding.UTF8).ToUpper()
        ' PayType=1 in the query picks the 99Bill path; the expected record takes its date from
        ' the notice's date field.
        Assert.Equal(order.OrderNumber & "|30|1|2026-05-04", WebHost.Instance.Run(AddressOf Recive, "PayType=1&" & notice & "&mac=" & signed))
        ' Only the amount changes while the old mac stays, so the signature no longer matches and
        ' the notice must be refused.
        Assert.Equal("none", WebHost.Instance.Run(AddressOf Recive, "PayType=1&" & notice.Replace("amount=30", "amount=1") & "&mac=" & signed))
    End Sub

    <Fact>
    Public Sub ChinaBankSendsASignedFormAndChecksTheNoticesSignature()
        Dim method As PaymentMethodInfo = MethodFor(PaymentGateway.gwChinaBank)
        Dim order As OrderInfo = OrderTests.NewOrder(method.PaymentMethodID, 45.5D)
        Dim form As String = WebHost.Instance.Run(AddressOf Send, "order=" & order.OrderID)
        Dim returnUrl As String = "http://127.0.0.1/PaymetRecive.aspx?PayType=3"
        ' The outgoing sign joins amount, currency, order number, merchant ID, return URL and key
        ' with no separators, e.g. "45.5CNY" followed directly by the order number.
        Dim sign As String = Hash("45.5CNY" & order.OrderNumber & method.MerchantID & returnUrl & method.MerchantKey, Encoding.UTF8).ToUpper()
        Assert.StartsWith("<form name=""paymentpost"" method=""post"" action=""https://pay3.chinabank.com.cn/PayGate"">", form)
        Assert.Contains(String.Format("name=""v_md5info"" type=""hidden""  value=""{0}""", sign), form)

        ' The notice signature covers order number, status 20, amount, currency and key, again
        ' with nothing between them.
        Dim signed As String = Hash(order.OrderNumber & "20" & "45.5" & "CNY" & method.MerchantKey, Encoding.UTF8).ToUpper()
        Dim notice As String = String.Format("PayType=3&v_oid={0}&v_pstatus=20&v_amount=45.5&v_moneytype=CNY&v_md5str=", order.OrderNumber)
        ' The expected date part is the default Date value, as this notice carries no date field.
        Assert.Equal(order.OrderNumber & "|45.5|3|0001-01-01", WebHost.Instance.Run(AddressOf Recive, notice & signed))
        ' Every occurrence of the signature's first character becomes "0", or "1" when it already
        ' was "0", so the forged signature always differs from the real one.
        Assert.Equal("none", WebHost.Instance.Run(AddressOf Recive, notice & signed.Replace(signed(0), If(signed(0) = "0"c, "1"c, "0"c))))
    End Sub

    <Fact>
    Public Sub AlipaySendsASignedUrlAndTrustsOnlyVerifiedSignedNotices()
        Dim method As PaymentMethodInfo = MethodFor(PaymentGateway.gwAlipay)
        Dim order As OrderInfo = OrderTests.NewOrder(method.PaymentMethodID, 60D)
        Dim script As String = WebHost.Instance.Run(AddressOf Send, "order=" & order.OrderID)
        ' Takes the text between "location='" (10 characters, hence the +10) and the last quote,
        ' which is the redirect URL.
        Dim url As String = script.Substring(script.IndexOf("location='") + 10, script.LastIndexOf("'"c) - script.IndexOf("location='") - 10)
        ' The signed part is the query between "?" and "&sign=", which the sign is expected to
        ' cover.
        Dim signedPart As String = url.Substring(url.IndexOf("?"c) + 1, url.IndexOf("&sign=") - url.IndexOf("?"c) - 1)
        Assert.StartsWith("http://www.alipay.com/cooperate/gateway.do?", url)
        Assert.Contains("&notify_url=http://127.0.0.1/PaymetRecive.aspx?PayType=2&", url)
        Assert.Contains("&out_trade_no=" & order.OrderNumber & "&", url)
        ' Unlike the other gateways, the sign stays lowercase and is hashed from gb2312 bytes,
        ' with sign_type=MD5 at the very end.
        Assert.EndsWith("&sign=" & Hash(signedPart & method.MerchantKey, Encoding.GetEncoding("gb2312")) & "&sign_type=MD5", url)

        ' The notify_id is built from the order ID, so the verify server can be told exactly which
        ' notice to confirm.
        Dim fields As String = String.Format("notify_id={0}&notify_time=2026-06-07 08:09:10&out_trade_no={1}&total_fee=60&trade_status=TRADE_FINISHED",
                                             "n" & order.OrderID, order.OrderNumber)
        Dim form As String = fields & "&sign=" & Hash(fields & method.MerchantKey, Encoding.GetEncoding("gb2312")) & "&sign_type=MD5"
        ' With the server set to confirm a different notify_id, the test expects even this
        ' correctly signed notice to be refused.
        Gateway.Verify("other")
        ' The second argument is posted as the form body, so the notice arrives as form fields
        ' rather than in the query.
        Assert.Equal("none", WebHost.Instance.Run(AddressOf Recive, "PayType=2", form))
        ' Once the server confirms this notice's own id, the same post is accepted.
        Gateway.Verify("n" & order.OrderID)
        Assert.Equal(order.OrderNumber & "|60|2|2026-06-07", WebHost.Instance.Run(AddressOf Recive, "PayType=2", form))
        ' A changed total_fee under the old sign is refused even though the notify_id is
        ' confirmed.
        Assert.Equal("none", WebHost.Instance.Run(AddressOf Recive, "PayType=2", form.Replace("total_fee=60", "total_fee=6")))
        ' A genuine, signed notice of a trade that still waits for payment is no payment.
        Dim unpaid As String = fields.Replace("TRADE_FINISHED", "WAIT_BUYER_PAY")
        Assert.Equal("none", WebHost.Instance.Run(AddressOf Recive, "PayType=2", unpaid & "&sign=" & Hash(unpaid & method.MerchantKey, Encoding.GetEncoding("gb2312")) & "&sign_type=MD5"))
    End Sub

    <Fact>
    Public Sub CashOrdersGoThroughTheOfflinePayment()
        Dim method As PaymentMethodInfo = MethodFor(PaymentGateway.gwCash)
        Dim order As OrderInfo = OrderTests.NewOrder(method.PaymentMethodID, 1D)
        ' Send is expected to return Nothing for a cash order rather than a form or a script.
        Assert.Null(New PaymentService().Send(order.OrderID))
    End Sub

End Class
