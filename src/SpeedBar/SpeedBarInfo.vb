' Carries one speed bar row between SpeedBarController and its callers, holding the id, title,
' link, tooltip, sort order, IsValid flag and CSS value, each in a private field behind a plain
' property, and is marked Serializable so it can be stored or sent whole.
Imports System
Imports System.Web


Namespace SpeedBar
''' <summary>Represents info about a speedbar</summary>
<Serializable()> _
Public Class SpeedBarInfo
    Private _BarID As Integer
    Private _Title As String
    Private _URL As String
    Private _ToolTip As String
    Private _IsValid As Boolean
    Private _ItemOrder As Integer
    Private _CSS As String


    Public Property BarID() As Integer
        Get
            ' Visual Basic names are not case-sensitive, so _barID refers to the same field as
            ' _BarID.
            Return _barID
        End Get
        Set(ByVal Value As Integer)
            _barID = Value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal Value As String)
            _Title = Value
        End Set
    End Property

    Public Property URL() As String
        Get
            Return _URL
        End Get
        Set(ByVal Value As String)
            _URL = Value
        End Set
    End Property    

    Public Property ToolTip() As String
        Get
            Return _ToolTip
        End Get
        Set(ByVal Value As String)
            _ToolTip = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed through unchanged to and from the IsValid column; nothing in this class checks or
    ''' acts on it.
    ''' </summary>
    Public Property IsValid() As Boolean
        Get
            Return _IsValid
        End Get
        Set(ByVal Value As Boolean)
            _IsValid = Value
        End Set
    End Property

    Public Property ItemOrder() As Integer
        Get
            Return _ItemOrder
        End Get
        Set(ByVal Value As Integer)
            _ItemOrder = Value
        End Set
    End Property

    Public Property CSS() As String
        Get
            Return _CSS
        End Get
        Set(ByVal Value As String)
            _CSS = Value
        End Set
    End Property    

End Class

End Namespace
