Namespace Feature
    ''' <summary>
    ''' Data holder for one feature group, used both for reading rows and for passing values to the
    ''' add and update procedures.
    ''' </summary>
    Public Class FeatureGroupInfo

#Region "Constructor"
        ''' <summary>
        ''' Name and Description start as empty text rather than Nothing. ItemOrder starts at 0 and
        ''' IsValid at False, so an unset group is sent as not valid.
        ''' </summary>
        Public Sub New()
            _FeatureGroupName = ""
            _Description = ""
        End Sub
#End Region

#Region "Attributes"
        Private _FeatureGroupID As Integer
        Private _FeatureGroupName As String
        Private _Description As String
        Private _IsValid As Boolean
        Private _ItemOrder As Integer
        Private _Grouptype As Boolean
#End Region

#Region "Properties"
        ''' <summary>
        ''' Public property for the FeatureGroupID.
        ''' </summary>
        Public Property FeatureGroupID As Integer
            Get
                Return _FeatureGroupID
            End Get
            Set(value As Integer)
                _FeatureGroupID = value
            End Set
        End Property

        ''' <summary>
        ''' Public property for adding the Product FeatureGroup name.
        ''' </summary>
        Public Property FeatureGroupName As String
            Get
                Return _FeatureGroupName
            End Get
            Set(value As String)
                _FeatureGroupName = value
            End Set
        End Property

        ''' <summary>
        ''' Public property for adding the Product Feature Group description.
        ''' </summary>
        Public Property Description As String
            Get
                Return _Description
            End Get
            Set(value As String)
                _Description = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the IsValid.
        ''' </summary>
        ''' <value>
        ''' Whether the feature group is valid.
        ''' </value>
        Public Property IsValid As Boolean
            Get
                Return _IsValid
            End Get
            Set(value As Boolean)
                _IsValid = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the ItemOrder.
        ''' </summary>
        ''' <value>
        ''' The ItemOrder.
        ''' </value>
        Public Property ItemOrder As Integer
            Get
                Return _ItemOrder
            End Get
            Set(value As Integer)
                _ItemOrder = value
            End Set
        End Property

#End Region
    End Class
End Namespace
