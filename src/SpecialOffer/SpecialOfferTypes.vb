Namespace SpecialOffer
    ''' <summary>Whether an offer can be had. The "only available" lists filter Status=0.</summary>
    Public Enum SpecialOfferStatus
        Available = 0
        Unavailable = 1
    End Enum

    ''' <summary>What the buyer must meet for an offer: an order amount, or products.</summary>
    Public Enum ConditionType
        Amount = 0
        Product = 1
    End Enum

    ''' <summary>What an offer gives.</summary>
    Public Enum BonusType
        Discount = 0
        Price = 1
    End Enum

    Public Enum DiscountType
        Amount = 0
        Percent = 1
    End Enum

    ''' <summary>The order amount band of an offer and the discount it gives.</summary>
    Public Class SpecialOfferAmountInfo
        Public Property OfferID As Integer
        Public Property MinAmount As Decimal
        Public Property MaxAomount As Decimal
        Public Property DisCountType As DiscountType
        Public Property DiscountExceed As Decimal
        Public Property Type As String
        Public Property Type2 As Integer
    End Class

    ''' <summary>A product an offer sells at a bonus price.</summary>
    Public Class SpecialOfferBonusPriceInfo
        Public Property OfferID As Integer
        Public Property ProductID As Integer
        Public Property ProductName As String
        Public Property Price As Decimal
        Public Property BounsType As BonusType
        Public Property AdjustPrice As Decimal
    End Class
End Namespace
