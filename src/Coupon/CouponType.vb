Namespace Coupon
    ''' <summary>
    ''' Both enums give explicit numbers, so reordering members changes no member's value.
    ''' </summary>
    Public Enum CouponType
        Amount = 0
        Percent = 1
    End Enum

    Public Enum CouponStatus
        Available = 0
        Used = 1
        Expired = 2
    End Enum
End Namespace
