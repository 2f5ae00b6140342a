Namespace Payment
	''' <summary>
	''' PaymentMethodInfo
	''' </summary>
	<Serializable()> _
	Public Class PaymentMethodInfo
		''' <summary>
		''' Key assigned by AddPaymentMethod from Globals.GetKeys; PaymentService.Send looks it up
		''' from an order's PaymentMethodID.
		''' </summary>
		Private _paymentmethodid As Integer
		Private _paymentmethodname As String
		''' <summary>
		''' Selects which IPayment class PaymentService loads; it is stored and queried as its Int32
		''' value.
		''' </summary>
		Private _paymentgateway As PaymentGateway
		Private _merchantid As String
		''' <summary>
		''' Key that pm99Bil appends to the text it hashes for the MAC, both when sending and when
		''' checking a reply.
		''' </summary>
		Private _merchantkey As String
		Private _currency As String
		Private _button As Integer
		''' <summary>
		''' IsValid and ItemOrder are the two columns UpdatePaymentMethodQuick changes. ItemOrder is
		''' read back by FillPaymentMethodInfo but never written by AddPaymentMethod or
		''' UpdatePaymentMethod.
		''' </summary>
		Private _isvalid As Boolean
		Private _ItemOrder As Integer
		Private _description As String
		Private _expressions As String

		Public Property PaymentMethodID() As Integer
			Get
				Return _paymentmethodid
			End Get
			Set(ByVal Value As Integer)
				_paymentmethodid = Value
			End Set
		End Property

		Public Property PaymentMethodName() As String
			Get
				Return _paymentmethodname
			End Get
			Set(ByVal Value As String)
				_paymentmethodname = Value
			End Set
		End Property

		Public Property PaymentGateway() As PaymentGateway
			Get
				Return _paymentgateway
			End Get
			Set(ByVal Value As PaymentGateway)
				_paymentgateway = Value
			End Set
		End Property

		Public Property MerchantID() As String
			Get
				Return _merchantid
			End Get
			Set(ByVal Value As String)
				_merchantid = Value
			End Set
		End Property
		Public Property MerchantKey() As String
			Get
				Return _merchantkey
			End Get
			Set(ByVal Value As String)
				_merchantkey = Value
			End Set
		End Property
		Public Property Currency() As String
			Get
				Return _currency
			End Get
			Set(ByVal Value As String)
				_currency = Value
			End Set
		End Property
		Public Property Button() As Integer
			Get
				Return _button
			End Get
			Set(ByVal Value As Integer)
				_button = Value
			End Set
		End Property
		Public Property IsValid() As Boolean
			Get
				Return _isvalid
			End Get
			Set(ByVal Value As Boolean)
				_isvalid = Value
			End Set
		End Property
		Public Property ItemOrder() As Integer
			Get
				Return _ItemOrder
			End Get
			Set(ByVal Value As Integer)
				_ItemOrder = Value
			End Set
		End Property
		Public Property Description() As String
			Get
				Return _description
			End Get
			Set(ByVal Value As String)
				_description = Value
			End Set
		End Property
		Public Property Expressions() As String
			Get
				Return _expressions
			End Get
			Set(ByVal Value As String)
				_expressions = Value
			End Set
		End Property
	End Class
End Namespace
