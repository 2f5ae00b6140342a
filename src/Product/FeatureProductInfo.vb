Namespace Product
''' <summary>
''' Plain data holder for one featured-product row. The properties only store and return their
''' fields, with no validation.
''' </summary>
Public Class FeatureProductInfo

    '表: nsf_FeatureProducts
    '
    '	ID		int	 Identity （主键，自增量）
    '	ProductID	int	
    '	CategoryID	int	
    '	ItemOrder	int	
    '	IsValid	bit	
    '

    Private _id As Int32
    ''' <summary>
    ''' Product and category ids are stored as given; nothing here checks that they refer to
    ''' existing rows.
    ''' </summary>
    Private _productid As Int32
    Private _categoryid As Int32
    Private _itemorder As Int32
    Private _isvalid As Boolean
    ''' <summary>
    ''' ProductName is not among the table columns listed above. It is filled from the list
    ''' procedure's result, and AddFeatureProduct never sends it.
    ''' </summary>
    Private _productName As String

    Public Property ID() As Int32
        Get
            Return _id
        End Get
        Set(ByVal value As Int32)

            _id = value
        End Set
    End Property

    Public Property ProductID() As Int32
        Get
            Return _productid
        End Get
        Set(ByVal value As Int32)

            _productid = value
        End Set
    End Property

    Public Property CategoryID() As Int32
        Get
            Return _categoryid
        End Get
        Set(ByVal value As Int32)

            _categoryid = value
        End Set
    End Property

    Public Property ItemOrder() As Int32
        Get
            Return _itemorder
        End Get
        Set(ByVal value As Int32)

            _itemorder = value
        End Set
    End Property

    Public Property IsValid() As Boolean
        Get
            Return _isvalid
        End Get
        Set(ByVal value As Boolean)

            _isvalid = value
        End Set
    End Property


    Public Property ProductName() As String
        Get
            Return _productName
        End Get
        Set(ByVal value As String)

            _productName = value
        End Set
    End Property
End Class
End Namespace
