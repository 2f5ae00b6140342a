' Carries one shipping method record between ShippingController and its callers: name, price, fee
' type, insurance settings, ordering, validity, shipping type and two comma-delimited ID lists.
' The region and payment ID lists are stored as strings such as ",3,5,", and the two collection
' properties convert between that form and string arrays. The constructor sets IsValid to True and
' ItemOrder to 0, and string fields start as Nothing.
Imports System
Imports System.Text

Namespace Shipping
 
 Public Class ShippingMethodInfo
  ''' <summary>
  ''' With these defaults a new method is valid and has order 0, and the decimals start at zero, the
  ''' same as their type default.
  ''' </summary>
  Public Sub New()
   _miniinsurancefee = New Decimal()
   _shippingprice = New Decimal()
   _miniinsurancefee = New Decimal()
   _isvalid = True
   _itemorder = 0
  End Sub
  Private _shippingmethodid As Integer
  Public Property ShippingMethodID() As Integer
   Get
    Return _shippingmethodid
   End Get
   Set(value As Integer)
    _shippingmethodid = value
   End Set
  End Property
  Private _shippingmethodname As String
  Public Property ShippingMethodName() As String
   Get
    Return _shippingmethodname
   End Get
   Set(value As String)
    _shippingmethodname = value
   End Set
  End Property
  Private _shippingregionids As String
  Public Property ShippingRegionIDs() As String
   Get
    Return _shippingregionids
   End Get
   Set(value As String)
    _shippingregionids = value
   End Set
  End Property
  Private _PaymentMethodIDs As String
  Public Property PaymentMethodIDs() As String
   Get
    Return _PaymentMethodIDs
   End Get
   Set(value As String)
    _PaymentMethodIDs = value
   End Set
  End Property
  Private _shippingprice As Decimal
  Public Property ShippingPrice() As Decimal
   Get
    Return _shippingprice
   End Get
   Set(value As Decimal)
    _shippingprice = value
   End Set
  End Property
  Private _shippingmethoddescription As String
  Public Property ShippingMethodDescription() As String
   Get
    Return _shippingmethoddescription
   End Get
   Set(value As String)
    _shippingmethoddescription = value
   End Set
  End Property
  ''' <summary>
  ''' ShippingController's fill, add and update code never reads or writes this property, so it
  ''' holds only what a caller sets.
  ''' </summary>
  Private _shippingexpressionsid As Integer
  Public Property ShippingExpressionsID() As Integer
   Get
    Return _shippingexpressionsid
   End Get
   Set(value As Integer)
    _shippingexpressionsid = value
   End Set
  End Property
  Private _shippingmethodfeetype As Integer
  Public Property ShippingMethodFeeType() As Integer
   Get
    Return _shippingmethodfeetype
   End Get
   Set(value As Integer)
    _shippingmethodfeetype = value
   End Set
  End Property
  Private _isinsurance As Boolean
  Public Property IsInsurance() As Boolean
   Get
    Return _isinsurance
   End Get
   Set(value As Boolean)
    _isinsurance = value
   End Set
  End Property
  Private _isvalid As Boolean
  Public Property IsValid() As Boolean
   Get
    Return _isvalid
   End Get
   Set(value As Boolean)
    _isvalid = value
   End Set
  End Property
  Private _itemorder As Integer
  Public Property ItemOrder() As Integer
   Get
    Return _itemorder
   End Get
   Set(value As Integer)
    _itemorder = value
   End Set
  End Property
  Private _insurancefeerate As Decimal
  Public Property InsuranceFeeRate() As Decimal
   Get
    Return _insurancefeerate
   End Get
   Set(value As Decimal)
    _insurancefeerate = value
   End Set
  End Property
  Private _miniinsurancefee As Decimal

  Public Property MiniInsuranceFee() As Decimal
   Get
    Return _miniinsurancefee
   End Get
   Set(value As Decimal)
    _miniinsurancefee = value
   End Set
  End Property

  ''' <summary>
  ''' Stored as the enum; the controller converts it to and from Int32 where it meets the database.
  ''' </summary>
  Private _shippingType As ShippingType

  Public Property ShippingType() As ShippingType
   Get
    Return _shippingType
   End Get
   Set(value As ShippingType)
    _shippingType = value
   End Set
  End Property

  ''' <summary>
  ''' Gives an array view over ShippingRegionIDs, which is stored with a comma on each side of every
  ''' ID. The getter reads the field directly, so it throws NullReferenceException if the field was
  ''' never set. It returns Nothing for an empty string or a lone comma (no IDs).
  ''' </summary>
  Public Property ShippingRegionCollection() As [String]()

   Get

    If _shippingregionids.Length <= 1 Then
     Return Nothing
    End If
    Dim tmplist As String = _shippingregionids.Substring(1, _shippingregionids.Length - 2)
    Return tmplist.Split(New Char() {","c})
   End Get
   Set(value As String())
    ' Writes a leading comma, then each ID followed by a comma, so {"3","5"} becomes ",3,5," and
    ' an empty array becomes ",", which the getter turns back into Nothing. Passing Nothing throws
    ' in the loop, and an ID containing a comma would come back split in two.
    Dim sb As New StringBuilder()
    sb.Append(",")
    For Each tmpstr As [String] In value
     sb.Append(String.Format("{0},", tmpstr))
    Next
    _shippingregionids = sb.ToString()
   End Set
  End Property

  ''' <summary>
  ''' Uses the same encoding as ShippingRegionCollection but over PaymentMethodIDs. Its getter
  ''' throws NullReferenceException if that field was never set and returns Nothing for an empty
  ''' string or a lone comma.
  ''' </summary>
  Public Property PaymentMethodCollection() As [String]()

   Get

    If _PaymentMethodIDs.Length <= 1 Then
     Return Nothing
    End If
    ' Strips the first and last character before splitting, so ",3,5," yields {"3","5"}.
    Dim tmplist As String = _PaymentMethodIDs.Substring(1, _PaymentMethodIDs.Length - 2)
    Return tmplist.Split(New Char() {","c})
   End Get
   Set(value As String())
    ' Builds the string the same way as the region setter; the result replaces the whole list
    ' instead of appending to it.
    Dim sb As New StringBuilder()
    sb.Append(",")
    For Each tmpstr As [String] In value
     sb.Append(String.Format("{0},", tmpstr))
    Next
    _PaymentMethodIDs = sb.ToString()
   End Set
  End Property
 End Class
End Namespace
