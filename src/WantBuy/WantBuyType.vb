Namespace WantBuy
    ''' <summary>
    ''' Two members, numbered 0 and 1, keep their names as written.
    ''' </summary>
    Public Enum WantBuyType
        拍购 = 0
        代购 = 1
    End Enum
End Namespace
