' Holds one advertisement as a plain data object with one backing field per property. AdController
' fills it from query rows and reads it back to build stored-procedure parameters.
Imports TeltaDex.Library.Purchase


Namespace Ad
    Public Class AdInfo

#Region " Private Variables "

        Private _AdID As Int32
        Private _PageName As String
        ''' <summary>
        ''' Typed as AdBoxPlacement, while AdController sends it to the database as an Int32 and
        ''' assigns it back from the Placement column.
        ''' </summary>
        Private _Placement As AdBoxPlacement
        Private _DateExpire As DateTime
        ''' <summary>
        ''' Sent to the insert and update procedures alongside DateExpire. The class itself never
        ''' compares this flag with the expiry date.
        ''' </summary>
        Private _IsValid As Boolean
        Private _AdText As String

#End Region
        Public Property AdID() As Int32
            Get
                Return _AdID
            End Get
            Set(ByVal Value As Int32)
                _AdID = Value
            End Set
        End Property
        Public Property PageName() As String
            Get
                Return _PageName
            End Get
            Set(ByVal Value As String)
                _PageName = Value
            End Set
        End Property


        Public Property AdText() As String
            Get
                Return _AdText
            End Get
            Set(ByVal Value As String)
                _AdText = Value
            End Set
        End Property


        Public Property Placement() As AdBoxPlacement
            Get
                Return _Placement
            End Get
            Set(ByVal Value As AdBoxPlacement)
                _Placement = Value
            End Set
        End Property

        Public Property DateExpire() As DateTime
            Get
                Return _DateExpire
            End Get
            Set(ByVal Value As DateTime)
                _DateExpire = Value
            End Set
        End Property
        Public Property IsValid() As Boolean
            Get
                Return _IsValid
            End Get
            Set(ByVal Value As Boolean)
                _IsValid = Value
            End Set
        End Property
    End Class
End Namespace
