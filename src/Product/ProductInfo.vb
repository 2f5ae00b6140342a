Namespace Product
    ''' <summary>One product row, read by ProductController.FillProductInfo and sent by AddProduct and UpdateProduct.</summary>
    Public Class ProductInfo
        Public Property ProductID As Integer
        Public Property ProductCode As String
        Public Property ProductName As String
        Public Property ProductType As Integer
        Public Property CategoryID As Integer
        Public Property Description As String
        Public Property Unit As String
        Public Property Price As Decimal
        Public Property ListPrice As Decimal
        Public Property StorageQty As Integer
        Public Property StorageQtyLimit As Integer
        Public Property MinOrderAmount As Integer
        Public Property Weight As Decimal
        Public Property IsStorageAlert As Boolean
        Public Property IsFreeshipping As Boolean
        Public Property IsSpecialOffer As Boolean
        Public Property IsSellWell As Boolean
        Public Property IsValid As Boolean
        Public Property IsNewArrival As Boolean
        Public Property IsGlobalDiscounts As Boolean
        Public Property IsCommend As Boolean
        Public Property FeatureGroupID As Integer
        Public Property ManufacturerID As Integer
        Public Property ShopID As Integer
        Public Property AgencyFee As Decimal
        Public Property InternalShippingFee As Decimal
        Public Property InternationalShippingFee As Decimal
        Public Property CurrencyID As Integer
        Public Property ProductURL As String
        Public Property ImagePath As String
        Public Property AttributeXML As String
        Public Property ItemOrder As Integer
    End Class

    ''' <summary>A titled text block of a product's description.</summary>
    Public Class ProductDescriptorInfo
        Public Property DescriptorID As Integer
        Public Property ProductID As Integer
        Public Property Title As String
        Public Property Descriptor As String
        Public Property IsBulletedList As Boolean
        Public Property ItemOrder As Integer
        Public Property IsValid As Boolean
    End Class

    ''' <summary>A link from product A to product B, read back as the linked product's name, image and price.</summary>
    Public Class ProductLiksInfo
        Public Property ProductLinksID As Integer
        Public Property ProductAID As Integer
        Public Property ProductBID As Integer
        Public Property LinkType As Integer
        Public Property ProductID As Integer
        Public Property ProductName As String
        Public Property ImagePath As String
        Public Property Price As String
    End Class

    ''' <summary>A feature of a product with its value.</summary>
    Public Class ProductFeatureInfo
        Public Sub New(ByVal name As String, ByVal value As String)
            Me.Name = name
            Me.Value = value
        End Sub
        Public Property Name As String
        Public Property Value As String
    End Class

    ''' <summary>The customers' rating of a product.</summary>
    Public Class ProductRatingInfo
        Public Property Rating As Decimal
        Public Property RatingQty As Integer
        Public Property RecommendQty As Integer
    End Class

    ''' <summary>
    ''' One option of a product (its name and the text of its choices). It is kept in the product's
    ''' attribute XML and sorts by ItemOrder, as ProductAttributeSelection does.
    ''' </summary>
    <Serializable()> _
    Public Class ProductAttributeInfo
        Implements IComparable

        Public Property Name As String
        Public Property SelectionList As String
        Public Property ItemOrder As Integer

        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Return Me.ItemOrder.CompareTo(CType(obj, ProductAttributeInfo).ItemOrder)
        End Function
    End Class

    ''' <summary>How a product option is chosen.</summary>
    Public Enum ProductAttributeType
        DropDownList = 0
        RadioButton = 1
    End Enum
End Namespace
