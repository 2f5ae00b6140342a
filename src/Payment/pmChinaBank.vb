Imports System.Web
Imports System.Web.Security
Imports TeltaDex.Common

Namespace Payment
''' <summary>
''' ChinaBank gateway adapter. Send posts a signed form for an order. Recive validates the returned
''' notice by recomputing an MD5 over order number, status, amount, currency and merchant key.
''' </summary>
Public Class pmChinaBank
    Implements IPayment

    ''' <summary>
    ''' page.Request looks in the query string, form, cookies and server variables in turn, so the
    ''' notice fields may arrive by GET or POST.
    ''' </summary>
    Public Function Recive(ByVal page As System.Web.UI.Page) As Order.OrderTransactionInfo Implements IPayment.Recive
        Dim v_md5 As Boolean
        Dim controller As New PaymentController
        Dim paymentInfo As PaymentMethodInfo = controller.GetPaymentMethodInfo(PaymentGateway.gwChinaBank)
        Dim md5key As String = paymentInfo.MerchantKey
        Dim v_oid As String = page.Request("v_oid") '订单号(我们自己的订单号)
        Dim v_pstatus As String = page.Request("v_pstatus")     '支付结果代码
        Dim v_pstring As String = page.Request("v_pstring")
        Dim v_pmode As String = page.Request("v_pmode")         '支付方式("中行长城信用卡支付","招商一网通支付","VISA国际卡支付"等等)
        Dim v_md5info As String = page.Request("v_md5str")     '对字符串做md5 之后的值
        Dim v_amount As String = page.Request("v_amount")       '订单实际支付金额
        Dim v_moneytype As String = page.Request("v_moneytype") '币种

        Dim remark1 As String = page.Request("remark1") '备注1
        Dim remark2 As String = page.Request("remark2") '备注2
        '以下这些是我们自己定的，以不同的组合给不同的终端使用。
        Dim WaitSignStr As String = v_oid & v_pstatus & v_amount & v_moneytype & md5key  '已签名字符串

        Dim SignStr As String 'Md5签名字符串

        ' HashPasswordForStoringInConfigFile returns uppercase hex, and Equals is case-sensitive,
        ' so v_md5str must be uppercase to match.
        SignStr = System.Web.Security.FormsAuthentication.HashPasswordForStoringInConfigFile _
                      (WaitSignStr, "MD5") '调用md5编码函数
        v_md5 = SignStr.Equals(v_md5info) ' 确认无误说明是不是有人在搞鬼


        'proc是处理你网站加值或者购物车“已付款”的程序

        Dim msg As String
        ' A matching signature alone is not enough: only v_pstatus "20" yields a transaction, and
        ' every other path returns Nothing.
        If v_md5 = True Then
            msg = "ok"
            If v_pstatus.Equals("20") Then
                Dim tranInfo As New Order.OrderTransactionInfo
                tranInfo.Amount = CDec(v_amount)
                tranInfo.OrderNumber = v_oid
                tranInfo.PaymentTypeID = PaymentGateway.gwChinaBank
                ' None of the fields read here carries a payment time, so the date is set to
                ' Date.MinValue.
                tranInfo.TransactionDate = Date.MinValue
                Return tranInfo
            End If
        Else
            msg = "error"
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Signs amount, currency, order number, merchant id, return URL and key, concatenated in that
    ''' order. The same values are then posted as form fields, so changing one without the other
    ''' breaks the pair.
    ''' </summary>
    Public Function Send(ByVal orderID As Integer) As String Implements IPayment.Send
        Dim controller As New PaymentController
        Dim orderInfo As Order.OrderInfo = Order.OrderController.GetOrder(orderID)
        Dim paymentInfo As PaymentMethodInfo = controller.GetPaymentMethodInfo(PaymentGateway.gwChinaBank)
        Dim parameters As New Dictionary(Of String, String)     '表单域
        Dim url, key, md5str As String
        url = "https://pay3.chinabank.com.cn/PayGate"
        key = paymentInfo.MerchantKey
        '将组合好的字符串进行md5加密，并将其赋于changeme对象的v_md5info属性。
        Dim remark As String = HttpUtility.UrlEncode(String.Format("NO:{0}", orderInfo.OrderNumber))
        Dim v_url, v_amount, v_oid, v_mid As String
        Dim v_moneytype As Object
        Dim WaitSign As String

        ' v_url appears both in the signature and in the posted form, so both must use this exact
        ' string.
        v_url = Utility.GetSiteRoot() & "/PaymetRecive.aspx?PayType=" & CInt(paymentInfo.PaymentGateway).ToString
        v_amount = orderInfo.TotalFee
        v_moneytype = "CNY"
        v_oid = orderInfo.OrderNumber
        v_mid = paymentInfo.MerchantID
        WaitSign = v_amount + _
                        v_moneytype + _
                        v_oid + _
                        v_mid + _
                        v_url + _
                        paymentInfo.MerchantKey
        md5str = FormsAuthentication.HashPasswordForStoringInConfigFile(WaitSign, "MD5")

        Dim v_name, remark1 As String
        v_name = "chinabank"
        remark1 = "teltadex"

        parameters.Add("v_md5info", md5str)
        parameters.Add("v_mid", v_mid)
        parameters.Add("v_oid", v_oid)
        parameters.Add("v_amount", v_amount)
        parameters.Add("v_moneytype", v_moneytype)
        parameters.Add("v_url", v_url)
        parameters.Add("remark1", remark1)
        ' remark2 carries the URL-encoded "NO:" text plus the order number. Dictionary.Add throws
        ' on a repeated key, so each field name may appear only once.
        parameters.Add("remark2", remark)

        Return controller.WriteSendString(url, parameters)
    End Function

End Class
End Namespace
