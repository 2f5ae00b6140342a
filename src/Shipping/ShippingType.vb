Namespace Shipping
    ''' <summary>
    ''' Each member has an explicit number, 0 through 2.
    ''' </summary>
    Public Enum ShippingType
        Express = 0
        Post = 1
        EMS = 2
    End Enum
End Namespace
