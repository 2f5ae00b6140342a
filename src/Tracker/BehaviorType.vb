Namespace Tracker
    ''' <summary>What a visitor did: the BehaviorID of a tracking row.</summary>
    Public Enum BehaviorType
        ViewCategory = 1
        ViewProduct = 2
        Search = 3
    End Enum
End Namespace
