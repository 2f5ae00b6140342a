Namespace Order
	''' <summary>
	''' Plain holder for one order's header data: customer, fee amounts, status, invoice choice,
	''' payment and shipping method, dates, and separate shipping and billing addresses. Every
	''' property simply stores and returns its backing field with no checks or derived values, so
	''' callers must keep the amounts consistent themselves; for example, TotalFee is never computed
	''' here from the subtotal, discount, coupon and shipping fees. Until a caller sets them, fields
	''' hold their type defaults: 0 for numbers, False for flags, Nothing for strings and
	''' DateTime.MinValue for dates.
	''' </summary>
	Public Class OrderInfo
		''' <summary>
		''' Numeric key of the order, the same kind of value that PaymentService.Send and
		''' pm99Bil.Send pass to OrderController.GetOrder.
		''' </summary>
		Private _orderid As Integer
		''' <summary>
		''' Order number text, separate from the numeric OrderID. pm99Bil sends it to the gateway as
		''' orderid and signs it into the MD5 text, and it comes back as
		''' OrderTransactionInfo.OrderNumber, so it is the value that links a gateway reply to its
		''' order.
		''' </summary>
		Private _orderNumber As String
		Private _userid As Integer
		Private _username As String
		''' <summary>
		''' Fee amounts are Decimal, which keeps decimal fractions exact; no rule ties the five fee
		''' fields to each other.
		''' </summary>
		Private _productsubtotalfee As Decimal
		Private _discountfee As Decimal
		Private _couponfee As Decimal
		Private _shippingfee As Decimal
		''' <summary>
		''' TotalFee is the amount pm99Bil.Send charges. It is turned into text with CStr once for
		''' the signed text and again for the amount field, both under the current culture, so the
		''' two strings match.
		''' </summary>
		Private _totalfee As Decimal
		Private _orderstatus As OrderStatus
		Private _needinvoice As Boolean
		Private _invoicetitle As String
		Private _shippingmethodid As Integer
		''' <summary>
		''' PaymentMethodID is a String, while ShippingMethodID above is an Integer;
		''' PaymentService.Send converts it with CInt, which throws if it is empty or not numeric.
		''' </summary>
		Private _paymentmethodid As String
		''' <summary>
		''' Dates are non-nullable, so an unset SendDate reads as DateTime.MinValue rather than
		''' Nothing.
		''' </summary>
		Private _orderdate As DateTime
		Private _senddate As DateTime
		Private _customernote As String
		''' <summary>
		''' Shipping address fields. ShipArea holds text and ShipAreaID a key, both as strings, and
		''' neither is checked against the other.
		''' </summary>
		Private _shipname As String
		Private _shipaddress As String
		Private _shipaddress2 As String
		Private _shipcity As String
		Private _shipstate As String
		Private _shippostalcode As String
		Private _shipcounTry As String
		Private _shipArea As String
		Private _ShipAreaID As String
		Private _ShipPhone As String
		''' <summary>
		''' Billing address fields mirror the shipping ones but have no second address line or area
		''' key; pm99Bil.Send URL-encodes BillingName into its pname field.
		''' </summary>
		Private _billingArea As String
		Private _billingname As String
		Private _billingcounTry As String
		Private _billingstate As String
		Private _billingcity As String
		Private _billingaddress As String
		Private _billingpostalcode As String
		Private _billingphone As String
		''' <summary>
		''' Cancellation flag held apart from OrderStatus; nothing in this class keeps the two in
		''' step.
		''' </summary>
		Private _iscancel As Boolean

		Public Property OrderID() As Integer
			Get
				Return _orderid
			End Get
			Set(ByVal Value As Integer)
				_orderid = Value
			End Set
		End Property
		Public Property OrderNumber() As String
			Get
				Return _orderNumber
			End Get
			Set(ByVal Value As String)
				_orderNumber = Value
			End Set
		End Property
		Public Property UserID() As Integer
			Get
				Return _userid
			End Get
			Set(ByVal Value As Integer)
				_userid = Value
			End Set
		End Property
		Public Property UserName() As String
			Get
				Return _username
			End Get
			Set(ByVal Value As String)
				_username = Value
			End Set
		End Property
		Public Property ProductSubtotalFee() As Decimal
			Get
				Return _productsubtotalfee
			End Get
			Set(ByVal Value As Decimal)
				_productsubtotalfee = Value
			End Set
		End Property
		Public Property DiscountFee() As Decimal
			Get
				Return _discountfee
			End Get
			Set(ByVal Value As Decimal)
				_discountfee = Value
			End Set
		End Property
		Public Property CouponFee() As Decimal
			Get
				Return _couponfee
			End Get
			Set(ByVal Value As Decimal)
				_couponfee = Value
			End Set
		End Property
		Public Property ShippingFee() As Decimal
			Get
				Return _shippingfee
			End Get
			Set(ByVal Value As Decimal)
				_shippingfee = Value
			End Set
		End Property
		Public Property TotalFee() As Decimal
			Get
				Return _totalfee
			End Get
			Set(ByVal Value As Decimal)
				_totalfee = Value
			End Set
		End Property
		Public Property OrderStatus() As OrderStatus
			Get
				Return _orderstatus
			End Get
			Set(ByVal Value As OrderStatus)
				_orderstatus = Value
			End Set
		End Property
		Public Property NeedInvoice() As Boolean
			Get
				Return _needinvoice
			End Get
			Set(ByVal Value As Boolean)
				_needinvoice = Value
			End Set
		End Property
		Public Property InvoiceTitle() As String
			Get
				Return _invoicetitle
			End Get
			Set(ByVal Value As String)
				_invoicetitle = Value
			End Set
		End Property
		Public Property ShippingMethodID() As Integer
			Get
				Return _shippingmethodid
			End Get
			Set(ByVal Value As Integer)
				_shippingmethodid = Value
			End Set
		End Property
		Public Property PaymentMethodID() As String
			Get
				Return _paymentmethodid
			End Get
			Set(ByVal Value As String)
				_paymentmethodid = Value
			End Set
		End Property
		Public Property OrderDate() As DateTime
			Get
				Return _orderdate
			End Get
			Set(ByVal Value As DateTime)
				_orderdate = Value
			End Set
		End Property
		Public Property SendDate() As DateTime
			Get
				Return _senddate
			End Get
			Set(ByVal Value As DateTime)
				_senddate = Value
			End Set
		End Property
		Public Property CustomerNote() As String
			Get
				Return _customernote
			End Get
			Set(ByVal Value As String)
				_customernote = Value
			End Set
		End Property
		Public Property ShipName() As String
			Get
				Return _shipname
			End Get
			Set(ByVal Value As String)
				_shipname = Value
			End Set
		End Property
		Public Property ShipAddress() As String
			Get
				Return _shipaddress
			End Get
			Set(ByVal Value As String)
				_shipaddress = Value
			End Set
		End Property
		Public Property ShipAddress2() As String
			Get
				Return _shipaddress2
			End Get
			Set(ByVal Value As String)
				_shipaddress2 = Value
			End Set
		End Property
		Public Property ShipArea() As String
			Get
				Return _shipArea
			End Get
			Set(ByVal Value As String)
				_shipArea = Value
			End Set
		End Property
		Public Property ShipAreaID() As String
			Get
				Return _ShipAreaID
			End Get
			Set(ByVal Value As String)
				_ShipAreaID = Value
			End Set
		End Property
		Public Property ShipCity() As String
			Get
				Return _shipcity
			End Get
			Set(ByVal Value As String)
				_shipcity = Value
			End Set
		End Property
		Public Property ShipState() As String
			Get
				Return _shipstate
			End Get
			Set(ByVal Value As String)
				_shipstate = Value
			End Set
		End Property
		Public Property ShipPostalCode() As String
			Get
				Return _shippostalcode
			End Get
			Set(ByVal Value As String)
				_shippostalcode = Value
			End Set
		End Property
		Public Property ShipCountry() As String
			Get
				Return _shipcounTry
			End Get
			Set(ByVal Value As String)
				_shipcounTry = Value
			End Set
		End Property
		Public Property ShipPhone() As String
			Get
				Return _ShipPhone
			End Get
			Set(ByVal Value As String)
				_ShipPhone = Value
			End Set
		End Property
		Public Property BillingName() As String
			Get
				Return _billingname
			End Get
			Set(ByVal Value As String)
				_billingname = Value
			End Set
		End Property
		Public Property BillingCounTry() As String
			Get
				Return _billingcounTry
			End Get
			Set(ByVal Value As String)
				_billingcounTry = Value
			End Set
		End Property
		Public Property BillingArea() As String
			Get
				Return _billingArea
			End Get
			Set(ByVal Value As String)
				_billingArea = Value
			End Set
		End Property
		Public Property BillingState() As String
			Get
				Return _billingstate
			End Get
			Set(ByVal Value As String)
				_billingstate = Value
			End Set
		End Property
		Public Property BillingCity() As String
			Get
				Return _billingcity
			End Get
			Set(ByVal Value As String)
				_billingcity = Value
			End Set
		End Property
		Public Property BillingAddress() As String
			Get
				Return _billingaddress
			End Get
			Set(ByVal Value As String)
				_billingaddress = Value
			End Set
		End Property
		Public Property BillingPostalCode() As String
			Get
				Return _billingpostalcode
			End Get
			Set(ByVal Value As String)
				_billingpostalcode = Value
			End Set
		End Property
		Public Property BillingPhone() As String
			Get
				Return _billingphone
			End Get
			Set(ByVal Value As String)
				_billingphone = Value
			End Set
		End Property
		''' <summary>
		''' IsCancel 
		''' </summary>
		Public Property IsCancel() As Boolean
			Get
				Return _iscancel
			End Get
			Set(ByVal Value As Boolean)
				_iscancel = Value
			End Set
		End Property
	End Class
	''' <summary>
	''' OrderNoteInfo 
	''' </summary>
	Public Class OrderNoteInfo
		''' <summary>
		''' Each note belongs to one order through OrderID and records an OrderStatus and an
		''' OrderAction alongside its text and date.
		''' </summary>
		Private _noteid As Integer
		Private _orderid As Integer
		Private _note As String
		Private _orderstatus As OrderStatus
		Private _date As DateTime
		Private _action As OrderAction

		Public Property NoteID() As Integer
			Get
				Return _noteid
			End Get
			Set(ByVal Value As Integer)
				_noteid = Value
			End Set
		End Property

		Public Property OrderID() As Integer
			Get
				Return _orderid
			End Get
			Set(ByVal Value As Integer)
				_orderid = Value
			End Set
		End Property

		Public Property Note() As String
			Get
				Return _note
			End Get
			Set(ByVal Value As String)
				_note = Value
			End Set
		End Property

		Public Property OrderStatus() As OrderStatus
			Get
				Return _orderstatus
			End Get
			Set(ByVal Value As OrderStatus)
				_orderstatus = Value
			End Set
		End Property

		''' <summary>
		''' NoteDate reads and writes the _date field.
		''' </summary>
		Public Property NoteDate() As DateTime
			Get
				Return _date
			End Get
			Set(ByVal Value As DateTime)
				_date = Value
			End Set
		End Property

		Public Property Action() As OrderAction
			Get
				Return _action
			End Get
			Set(ByVal Value As OrderAction)
				_action = Value
			End Set
		End Property
	End Class
	''' <summary>
	''' Result of a payment notification. pm99Bil.Recive fills one only after the reply's MAC
	''' matches and succeed is Y, and returns Nothing otherwise.
	''' </summary>
	Public Class OrderTransactionInfo
		Private _OrderNumber As String
		Private _TransactionDate As DateTime
		''' <summary>
		''' PaymentTypeID holds a PaymentGateway value as an Integer; pm99Bil.Recive stores gw99Bill
		''' here.
		''' </summary>
		Private _PaymentTypeID As Integer
		Private _Amount As Decimal
		''' <summary>
		''' TransactionNotes is left as Nothing by pm99Bil.Recive.
		''' </summary>
		Private _TransactionNotes As String

		''' <summary>
		''' The order is identified by its order number, not the numeric OrderID, because the number
		''' is what the gateway echoes back.
		''' </summary>
		Public Property OrderNumber() As String
			Get
				Return _OrderNumber
			End Get
			Set(ByVal Value As String)
				_OrderNumber = Value
			End Set
		End Property

		Public Property TransactionDate() As DateTime
			Get
				Return _TransactionDate
			End Get
			Set(ByVal Value As DateTime)
				_TransactionDate = Value
			End Set
		End Property

		Public Property PaymentTypeID() As Integer
			Get
				Return _PaymentTypeID
			End Get
			Set(ByVal Value As Integer)
				_PaymentTypeID = Value
			End Set
		End Property

		Public Property Amount() As Decimal
			Get
				Return _Amount
			End Get
			Set(ByVal Value As Decimal)
				_Amount = Value
			End Set
		End Property

		Public Property TransactionNotes() As String
			Get
				Return _TransactionNotes
			End Get
			Set(ByVal Value As String)
				_TransactionNotes = Value
			End Set
		End Property
	End Class
End Namespace
