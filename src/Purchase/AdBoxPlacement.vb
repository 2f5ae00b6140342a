Namespace Purchase
    ''' <summary>Where an ad box stands on its page.</summary>
    Public Enum AdBoxPlacement
        Top = 0
        Left = 1
        Right = 2
        Bottom = 3
    End Enum
End Namespace
