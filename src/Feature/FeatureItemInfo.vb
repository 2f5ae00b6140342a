Namespace Feature
    ''' <summary>One feature item of a feature group, read and written by FeatureController.</summary>
    Public Class FeatureItemInfo
        Public Property FeatureID As Integer
        Public Property FeatureGroupID As Integer
        Public Property FeatureName As String
        Public Property DataType As Integer
        Public Property Description As String
        Public Property SelectType As Integer
        Public Property IsSearch As Boolean
        Public Property IsValid As Boolean
        Public Property ItemOrder As Integer
    End Class

    ''' <summary>One selectable value of a feature item.</summary>
    Public Class FeatureSelectInfo
        Public Property FeatureSelectID As Integer
        Public Property FeatureID As Integer
        Public Property FeatureValue As String
        Public Property IsValid As Boolean
    End Class
End Namespace
