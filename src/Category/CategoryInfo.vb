' Carries one category's values between CategoryController and its callers as a plain data object
' with no logic of its own.
Namespace Category

    Public Class CategoryInfo

        ''' <summary>
        ''' Filled by FillCategoryInfo and used by UpdateCategory to select the row. AddCategory
        ''' ignores it and returns a new key instead.
        ''' </summary>
        Private _CategoryID As Integer
        Private _CategoryName As String
        ''' <summary>
        ''' The parent id. Controller code treats -1 as the top level, and IsValidCategoryFatherID
        ''' can reject a category named as its own parent.
        ''' </summary>
        Private _CategoryFatherID As Integer
        Private _ItemOrder As Integer
        ''' <summary>
        ''' ImagePath, MetaKeywords and MetaDescription start as "", so an object built in code
        ''' sends empty text for them to AddCategory or UpdateCategory, while CategoryName and
        ''' Description start as Nothing until set.
        ''' </summary>
        Private _ImagePath As String = ""
        Private _Description As String
        Private _IsValid As Boolean
        Private _MetaKeywords As String = ""
        Private _MetaDescription As String = ""

        Public Property CategoryID() As Integer
            Get
                Return _CategoryID
            End Get
            Set(ByVal value As Integer)
                _CategoryID = value
            End Set
        End Property

        Public Property CategoryName() As String
            Get
                Return _CategoryName
            End Get
            Set(ByVal value As String)
                _CategoryName = value
            End Set
        End Property

        Public Property CategoryFatherID() As Integer
            Get
                Return _CategoryFatherID
            End Get
            Set(ByVal value As Integer)
                _CategoryFatherID = value
            End Set
        End Property

        Public Property ItemOrder() As Integer
            Get
                Return _ItemOrder
            End Get
            Set(ByVal value As Integer)
                _ItemOrder = value
            End Set
        End Property

        Public Property ImagePath() As String
            Get
                Return _ImagePath
            End Get
            Set(ByVal value As String)
                _ImagePath = value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(ByVal value As String)
                _Description = value
            End Set
        End Property

        Public Property IsValid() As Boolean
            Get
                Return _IsValid
            End Get
            Set(ByVal value As Boolean)
                _IsValid = value
            End Set
        End Property

        Public Property MetaKeywords() As String
            Get
                Return _MetaKeywords
            End Get
            Set(ByVal value As String)
                _MetaKeywords = value
            End Set
        End Property

        Public Property MetaDescription() As String
            Get
                Return _MetaDescription
            End Get
            Set(ByVal value As String)
                _MetaDescription = value
            End Set
        End Property
    End Class

End Namespace
