Imports TeltaDex.Common

Namespace Payment
''' <summary>
''' Alipay gateway adapter. Send builds a signed redirect URL for an order. Recive checks an
''' asynchronous payment notice in two ways: it asks Alipay to confirm the notify_id, and it
''' recomputes the MD5 signature from the posted fields and the merchant key.
''' </summary>
Public Class pmAlipay
    Implements IPayment

    ''' <summary>
    ''' Returns an OrderTransactionInfo only when three checks pass: Alipay confirms the notify_id,
    ''' the recomputed signature equals the posted sign, and trade_status is neither WAIT_BUYER_PAY
    ''' nor TRADE_CLOSED. Every other case returns Nothing.
    ''' </summary>
    Public Function Recive(ByVal page As System.Web.UI.Page) As Order.OrderTransactionInfo Implements IPayment.Recive
        Dim url As String
        Dim controller As New PaymentController
        Dim paymentInfo As PaymentMethodInfo = controller.GetPaymentMethodInfo(PaymentGateway.gwAlipay)
        url = "http://www.alipay.com/cooperate/gateway.do?"
        ' partner 是卖家的支付宝ID 
        Dim partner As String = paymentInfo.MerchantID
        ' 拼接出用于签名GETURL (顺序不能乱) 
        url = url & "service=notify_verify&partner=" & partner & "&" & "notify_id=" & page.Request.Form("notify_id")

        ' 获取验证的返回信息 (不能小于3秒, 超时为服务器故障)
        Dim verify_result As String = Get_Http(url, 120000)

        ' 把签名参数放入一个队列里面 
        Dim key As String = paymentInfo.MerchantKey
        ' These fields are read before the checks but used only after they pass. CDec and CDate
        ' below throw if total_fee or notify_time cannot be parsed.
        Dim total_fee As String = page.Request.Form("total_fee")
        Dim sn As String = page.Request.Form("out_trade_no")
        Dim payDateStr As String = page.Request.Form("notify_time")
        Dim trade_status As String = page.Request.Form("trade_status")

        Dim s As Collections.Specialized.NameValueCollection = page.Request.Form
        ' All posted keys are candidates, not a fixed list, so the signed string follows whatever
        ' fields the notice carries.
        Dim AR As String() = s.AllKeys
        ' 把所有数据进行排序 (升序)
        Dim sortedKeys As String() = BubbleSort(AR)
        Dim kvl As String = ""
        Dim i As Integer
        For i = 0 To sortedKeys.Length - 1
            ' Empty values and the sign and sign_type fields are left out. Example: form a=1, b=,
            ' c=3, sign=x gives kvl "a=1&c=3". The merchant key is then appended with no separator
            ' before hashing.
            If page.Request.Form(sortedKeys(i)) <> "" And _
            sortedKeys(i) <> "sign" And sortedKeys(i) <> "sign_type" Then
                If kvl <> "" Then kvl &= "&"
                kvl &= sortedKeys(i) & "=" & page.Request.Form(sortedKeys(i))
            End If
        Next
        ' 拼接上KEY
        kvl += key
        ' 生成我们的sign签名 
        Dim mysign As String = GetMD5(kvl)
        ' 获取支付宝post过来的sign签名
        Dim Md5 As String = page.Request.Form("sign")

        ' 两个条件必须同时成立 (验证通过, md5值等于签名返回信息) 
        ' A notice for a trade still waiting for payment, or closed, is no payment.
        If (mysign = Md5 And verify_result = "true" And trade_status <> "WAIT_BUYER_PAY" And trade_status <> "TRADE_CLOSED") Then
            ' 自己的处理过程
            Dim transactionInfo As New Order.OrderTransactionInfo()
            transactionInfo.Amount = CDec(total_fee)
            transactionInfo.OrderNumber = sn
            transactionInfo.PaymentTypeID = PaymentGateway.gwAlipay
            transactionInfo.TransactionDate = CDate(payDateStr)

            Return transactionInfo
        Else
            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Builds the signed gateway URL for the order and hands it to
    ''' PaymentController.WriteSendString, whose result is returned unchanged.
    ''' </summary>
    Public Function Send(ByVal orderID As Integer) As String Implements IPayment.Send
        Dim controller As New PaymentController
        Dim orderInfo As Order.OrderInfo = Order.OrderController.GetOrder(orderID)
        Dim paymentInfo As PaymentMethodInfo = controller.GetPaymentMethodInfo(PaymentGateway.gwAlipay)
        Dim url As String = Me.CreatUrl("seller@shop.example", orderInfo, paymentInfo)

        Return controller.WriteSendString(url)
    End Function

    ''' <summary>
    ''' Hashes the gb2312 bytes of s, so the result for non-ASCII text depends on that encoding. The
    ''' output is lowercase hex.
    ''' </summary>
    Private Function GetMD5(ByVal s As String) As String
        Dim provider As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Dim bytes As Byte() = provider.ComputeHash(System.Text.Encoding.GetEncoding("gb2312").GetBytes(s))
        Dim sb As New System.Text.StringBuilder(32)

        For i As Integer = 0 To bytes.Length - 1
            ' PadLeft keeps each byte at two digits: byte 10 formats as "a" and becomes "0a", so
            ' the 16 MD5 bytes always give 32 characters.
            sb.Append(bytes(i).ToString("x").PadLeft(2, "0"c)) '小写x表示输出小写字母，如果大写X则表示输出字符都为大写
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Sorts R in place and returns the same array, so the caller's array is reordered too. Trace
    ''' {"c","a","b"}: pass 0 bubbles "a" to the front, giving {"a","c","b"}. Pass 1 swaps to
    ''' {"a","b","c"}. Pass 2 makes no swap and exits early.
    ''' </summary>
    Public Overloads Shared Function BubbleSort(ByVal R() As String) As String()
        Dim i As Integer
        Dim j As Integer
        Dim temp As String

        For i = 0 To R.Length - 1
            Dim exchange As Boolean = False
            For j = R.Length - 2 To i Step -1
                ' Ordinal comparison orders by character code, so "Z" sorts before "a", and the
                ' order does not depend on the server culture.
                If String.CompareOrdinal(R(j + 1), R(j)) < 0 Then
                    temp = R(j + 1)
                    R(j + 1) = R(j)
                    R(j) = temp
                    exchange = True
                End If
            Next

            If Not exchange Then
                Exit For
            End If
        Next
        Return R
    End Function


    ''' <summary>
    ''' Whole "name=value" strings are sorted, not just names. The same sorted pairs are used twice:
    ''' joined with "&amp;" plus the key for the MD5 sign, and joined again into the query string.
    ''' That keeps the signed text and the sent parameters identical.
    ''' </summary>
    Private Function CreatUrl(ByVal sellerEmail As String, ByVal order As Order.OrderInfo, ByVal payInfo As PaymentMethodInfo) As String
        Dim url As String = "http://www.alipay.com/cooperate/gateway.do?" '基本URL 
        Dim i As Integer

        ' 支付宝网关 
        ' 服务名,一般不用改变
        Dim service As String = "trade_create_by_buyer"
        ' 卖家的支付宝ID   ** 需要修改 **
        Dim partner As String = payInfo.MerchantID
        ' 参数编码, 一般不用改变
        Dim _input_charset As String = "MD5"
        ' 订单关键字 ** 需要修改**
        Dim subject As String = String.Format("订单号:{0}", order.OrderNumber)
        ' 商品详情 ** 需要修改 **
        Dim body As String = "TELTADEX订单"
        ' 总金额 ** 需要修改 **
        Dim total_fee As String = order.ProductSubtotalFee
        Dim discount As String = order.DiscountFee

        ' 这边需要写完整的URL (不包含主机部分, 包含域名或者IP) (不能重定向) 
        Dim show_url As String = Utility.GetSiteRoot() & "/PaymetRecive.aspx?OrderID=1"

        ' 购买数量, 虚拟商品必须
        Dim quantity As String = "1"
        ' 付款类型,1为即时到账. 
        Dim payment_type As String = "1"
        ' 物流配送方式 ** 需要修改 **
        Dim logistics_type As String = "EXPRESS"
        ' 物流配送费
        Dim logistics_fee As String = order.ShippingFee
        ' 物流支付方式,
        Dim logistics_payment As String = "SELLER_PAY"
        ' 卖家的邮箱
        Dim seller_email As String = sellerEmail
        ' 交易密钥,和md5加密在一起 ** 需要修改 **
        Dim key As String = payInfo.MerchantKey
        ' 异步通知地址
        Dim notifyUrl As String = Utility.GetSiteRoot() & "/PaymetRecive.aspx?PayType=" & CInt(payInfo.PaymentGateway).ToString

        ' 建立请求 (先生成一个url, 然后修订url) 
        Dim rg() As String = {"service=" & service, "partner=" & partner, "subject=" & subject, "body=" & body, _
        "out_trade_no=" & order.OrderNumber, "price=" & total_fee, "discount=" & discount, _
        "show_url=" & show_url, "quantity=" & quantity, "payment_type=" & payment_type, _
        "logistics_type=" & logistics_type, "logistics_fee=" & logistics_fee, "logistics_payment=" & logistics_payment, _
        "seller_email=" & seller_email, "notify_url=" & notifyUrl}


        ' 这些参数需要排序并拼接出一个字符串 
        Dim s() As String = BubbleSort(rg) '排序 
        ' Joins without a trailing "&": pairs p1, p2, p3 give "p1&p2&p3", and the key is appended
        ' directly after p3.
        Dim sign As String = ""
        For i = 0 To s.Length - 1
            If i = s.Length - 1 Then
                sign += s(i)
            Else
                sign += s(i) & "&"
            End If
        Next
        sign += key
        ' MD5加密签名 
        ' 签名后的sign字符串
        Dim _sign As String = GetMD5(sign)
        Dim fullUrl As String = ""
        ' 完整的url拼接 (基本url+排好序的字符串) 
        fullUrl &= url
        ' Here every pair is followed by "&", which leaves the string ready for the sign and
        ' sign_type parameters appended next.
        For i = 0 To s.Length - 1
            fullUrl &= s(i) & "&"
        Next
        ' 最后拼接 (参数1=value&参数2=value&sign=签好名的字符串&sign_type=MD5) 
        fullUrl = fullUrl & "sign=" & _sign & "&sign_type=" & _input_charset
        ' url就是最后生成的url, 重定向到url 
        Return fullUrl
    End Function

    ''' <summary>
    ''' Fetches a URL as text with the given timeout in milliseconds; 120000 is two minutes. Lines
    ''' are joined without newlines, so a body of "true" plus a line break compares equal to "true".
    ''' On any exception the result is an error-prefixed message, which never equals "true", so
    ''' Recive treats it as a failed verification.
    ''' </summary>
    Function Get_Http(ByVal a_strUrl As String, ByVal timeout As Integer) As String
        Dim strResult As String
        Try
            Dim myReq As System.Net.HttpWebRequest = DirectCast(System.Net.HttpWebRequest.Create(a_strUrl), System.Net.HttpWebRequest)
            myReq.Timeout = timeout
            Using HttpWResp As System.Net.HttpWebResponse = DirectCast(myReq.GetResponse(), System.Net.HttpWebResponse)
                Dim myStream As IO.Stream = HttpWResp.GetResponseStream()
                Dim sr As New IO.StreamReader(myStream, System.Text.Encoding.Default)
                Dim strBuilder As New System.Text.StringBuilder()
                Do While sr.Peek() <> -1
                    strBuilder.Append(sr.ReadLine())
                Loop
                strResult = strBuilder.ToString()
            End Using
        Catch exp As Exception
            strResult = "错误：" & exp.Message
        End Try
        Return strResult
    End Function
End Class
End Namespace
