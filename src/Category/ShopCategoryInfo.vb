Imports System
Namespace Category

  ''' <summary>
  ''' 分类
  ''' </summary>
  Public Class ShopCategoryInfo


#Region "Private Member Variables"
    ''' <summary>
    ''' ImagePath, MetaKeywords and MetaDescription start as empty strings. CategoryName and
    ''' Description start as Nothing. Nothing in this class validates any value, and no
    ''' controller reads or writes it.
    ''' </summary>
    Private _ShopCategoryID As Int32
    ''' <summary>
    ''' Like the other Int32 fields here, this is 0 until assigned, so an unset ID cannot be told
    ''' apart from an explicit 0.
    ''' </summary>
    Private _ShopID As Int32
    Private _CategoryName As String
    ''' <summary>
    ''' Holds only a number; the class never checks that it matches any ShopCategoryID, including
    ''' this instance's own.
    ''' </summary>
    Private _CategoryFatherID As Int32
    ''' <summary>
    ''' Starts at 0 and accepts negative values or values that other instances also hold, since
    ''' nothing here compares instances.
    ''' </summary>
    Private _ItemOrder As Int32
    Private _ImagePath As String = ""
    Private _Description As String
    ''' <summary>
    ''' Starts as False, so a new instance reports IsValid as False until a caller sets it.
    ''' </summary>
    Private _IsValid As Boolean
    Private _MetaKeywords As String = ""
    Private _MetaDescription As String = ""
#End Region

#Region "Public Properties"

    Public Property ShopCategoryID() As Int32
      Get
        Return _ShopCategoryID
      End Get
      Set(Value As Int32)
        ' VB is case-insensitive, so value here is the Value parameter; every setter in this class
        ' stores its argument unchanged, with no trimming or range check.
        _ShopCategoryID = value
      End Set
    End Property
    Public Property ShopID() As Int32
      Get
        Return _ShopID
      End Get
      Set(Value As Int32)
        _ShopID = value
      End Set
    End Property
    Public Property CategoryName() As String
      Get
        Return _CategoryName
      End Get
      Set(Value As String)
        _CategoryName = value
      End Set
    End Property
    Public Property CategoryFatherID() As Int32
      Get
        Return _CategoryFatherID
      End Get
      Set(Value As Int32)
        _CategoryFatherID = value
      End Set
    End Property
    Public Property ItemOrder() As Int32
      Get
        Return _ItemOrder
      End Get
      Set(Value As Int32)
        _ItemOrder = value
      End Set
    End Property
    Public Property ImagePath() As String
      Get
        Return _ImagePath
      End Get
      Set(Value As String)
        ' Assigning Nothing replaces the empty-string default, so ImagePath, MetaKeywords and
        ' MetaDescription can still return Nothing after a set.
        _ImagePath = value
      End Set
    End Property
    Public Property Description() As String
      Get
        Return _Description
      End Get
      Set(Value As String)
        _Description = value
      End Set
    End Property
    Public Property IsValid() As Boolean
      Get
        Return _IsValid
      End Get
      Set(Value As Boolean)
        _IsValid = value
      End Set
    End Property
    Public Property MetaKeywords() As String
      Get
        Return _MetaKeywords
      End Get
      Set(Value As String)
        _MetaKeywords = value
      End Set
    End Property
    Public Property MetaDescription() As String
      Get
        Return _MetaDescription
      End Get
      Set(Value As String)
        _MetaDescription = value
      End Set
    End Property
#End Region

  End Class

End Namespace
