' Carries one coupon between CouponController and its stored procedures. The properties hold no
' logic, and each one is bound or filled under a parameter or column of the same name.
Namespace Coupon
    Public Class CouponInfo

        Property CouponID As Integer
        Property Coupon As String
        Property Discount As Decimal
        Property CouponType As CouponType
        Property Amount As Decimal
        Property CategoryID As Integer
        Property ProductID As Integer
        Property Times As Integer
        Property TimesUsed As Integer
        Property StartDate As DateTime
        Property ExpireDate As DateTime
        Property Status As CouponStatus
        Property WithSubCat As Boolean

    End Class
End Namespace
