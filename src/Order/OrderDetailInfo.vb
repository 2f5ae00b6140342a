' Holds one order line item as plain properties, with no validation or logic.
' OrderController.FillOrderDetailInfo fills every property from a reader row. AddOrderDetail sets
' OrderDetailID and OrderID itself, then sends every other field except ProductName to the
' database.
Imports System.Data.Common

Namespace Order
Public Class OrderDetailInfo
#Region "Private Members"
    ''' <summary>
    ''' Both IDs are kept as strings, although AddOrderDetail builds them with CStr from integer
    ''' values.
    ''' </summary>
    Private _orderdetailid As String
    Private _orderid As String
    Private _productid As Integer
    ''' <summary>
    ''' Quantity, UnitCost and Discount carry no range checks, so zero or negative values pass
    ''' through unchanged.
    ''' </summary>
    Private _quantity As Integer
    Private _unitcost As Decimal
    Private _discount As Decimal
    Private _productoptions As String

    ''' <summary>
    ''' ProductName is filled when rows are read but is never written by AddOrderDetail.
    ''' </summary>
    Private _ProductName As String
#End Region

#Region "Properties"
    Public Property OrderDetailID() As String
        Get
            Return _orderdetailid
        End Get
        Set(ByVal Value As String)
            _orderdetailid = Value
        End Set
    End Property
    Public Property OrderID() As String
        Get
            Return _orderid
        End Get
        Set(ByVal Value As String)
            _orderid = Value
        End Set
    End Property
    Public Property ProductID() As Integer
        Get
            Return _productid
        End Get
        Set(ByVal Value As Integer)
            _productid = Value
        End Set
    End Property
    Public Property Quantity() As Integer
        Get
            Return _quantity
        End Get
        Set(ByVal Value As Integer)
            _quantity = Value
        End Set
    End Property
    Public Property UnitCost() As Decimal
        Get
            Return _unitcost
        End Get
        Set(ByVal Value As Decimal)
            _unitcost = Value
        End Set
    End Property
    Public Property Discount() As Decimal
        Get
            Return _discount
        End Get
        Set(ByVal Value As Decimal)
            _discount = Value
        End Set
    End Property
    Public Property ProductOptions() As String
        Get
            Return _productoptions
        End Get
        Set(ByVal Value As String)
            _productoptions = Value
        End Set
    End Property
    Public Property ProductName() As String
        Get
            Return _ProductName
        End Get
        Set(ByVal value As String)
            _ProductName = value
        End Set
    End Property
#End Region



End Class
End Namespace
