' Holds one brand's values as a plain data object with no logic of its own; BrandController fills
' it from reader columns and reads it back to build stored-procedure parameters.
Imports System
Imports System.Data.Common

Namespace Brand

    Public Class BrandInfo

        Private _Brandid As Integer
        ''' <summary>
        ''' The string fields have no initializer, so each stays Nothing until it is set.
        ''' </summary>
        Private _brand As String
        Private _Manufacturer As String
        Private _logopath As String
        Private _description As String
        Private _url As String
        Private _itemorder As Integer
        Private _isvalid As Boolean

        ''' <summary>
        ''' Filled from the BrandID column. UpdateBrand uses it to pick the row, while AddBrand
        ''' ignores it and returns the new key instead.
        ''' </summary>
        Public Property BrandID() As Integer
            Get
                Return _Brandid
            End Get
            Set(ByVal Value As Integer)
                _Brandid = Value
            End Set
        End Property

        Public Property Brand() As String
            Get
                Return _brand
            End Get
            Set(ByVal Value As String)
                _brand = Value
            End Set
        End Property

        Public Property Manufacturer() As String
            Get
                Return _Manufacturer
            End Get
            Set(ByVal Value As String)
                _Manufacturer = Value
            End Set
        End Property

        Public Property LogoPath() As String
            Get
                Return _logopath
            End Get
            Set(ByVal Value As String)
                _logopath = Value
            End Set
        End Property

        Public Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal Value As String)
                _description = Value
            End Set
        End Property

        Public Property URL() As String
            Get
                Return _url
            End Get
            Set(ByVal Value As String)
                _url = Value
            End Set
        End Property

        ''' <summary>
        ''' The stored value can also be changed by UpdateBrandQuick, which takes the order as a
        ''' plain argument rather than from this object.
        ''' </summary>
        Public Property ItemOrder() As Integer
            Get
                Return _itemorder
            End Get
            Set(ByVal Value As Integer)
                _itemorder = Value
            End Set
        End Property

        Public Property IsValid() As Boolean
            Get
                Return _isvalid
            End Get
            Set(ByVal Value As Boolean)
                _isvalid = Value
            End Set
        End Property


    End Class

End Namespace
