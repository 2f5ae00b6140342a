Namespace Product
''' <summary>
''' One choice within a product attribute: its text, an optional image, a price adjustment and a
''' sort position. CompareTo orders selections by ItemOrder so a list of them can be sorted.
''' </summary>
<Serializable()> _
Public Class ProductAttributeSelection
    Implements IComparable

    Private selectionValue As String
    Private _imageFile As String
    Private _priceAdjustment As Decimal
    Private _itemOrder As Integer

    '返回格式化后的选择项，增加了加价信息
    Public Property FormattedValue() As String
        Get
            Dim returnVal As String = selectionValue
            'if there is a price adjustment, append it to the return value
            If _priceAdjustment <> 0 Then
                returnVal &= " "
                If _priceAdjustment > 0 Then
                    returnVal &= "+"
                End If
                returnVal &= _priceAdjustment.ToString("c")
            End If
            Return returnVal
        End Get
        Set(ByVal Value As String)
            selectionValue = Value
        End Set
    End Property

    Public Property Value() As String
        Get
            Return selectionValue
        End Get
        Set(ByVal Value As String)
            selectionValue = Value
        End Set
    End Property


    '属性选择项所关联的图片
    Public Property ImageFile() As String
        Get
            Return _imageFile
        End Get
        Set(ByVal Value As String)
            _imageFile = Value
        End Set
    End Property

    '加价
    Public Property PriceAdjustment() As Decimal
        Get
            Return _priceAdjustment
        End Get
        Set(ByVal Value As Decimal)
            _priceAdjustment = Value
        End Set
    End Property

    '排序索引
    Public Property ItemOrder() As Integer
        Get
            Return _itemOrder
        End Get
        Set(ByVal Value As Integer)
            _itemOrder = Value
        End Set
    End Property

    ''' <summary>
    ''' Anything that is not a ProductAttributeSelection, Nothing included, throws
    ''' InvalidCastException. Equal ItemOrder values compare as 0, leaving their relative order to
    ''' the sort.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        If Not (TypeOf obj Is ProductAttributeSelection) Then
            Throw New InvalidCastException("Not a valid ProductAttributeSelection")
        End If
        Dim compareProductAttributeSelection As ProductAttributeSelection = _
            CType(obj, ProductAttributeSelection)

        Return Me.ItemOrder.CompareTo(compareProductAttributeSelection.ItemOrder)
    End Function
End Class
End Namespace
