' Holds one tracking record: who acted and in which session, on which page, ad, promotion, product
' or category, with what behavior and search text, and when. TrackerController.Add fills one from
' the current request and writes its fields to the database, while FillTrackerInfo builds one from
' a reader row. Every property carries an XmlAttribute name, so XmlSerializer writes it as an
' attribute with that name, and the class is also marked Serializable.
Imports System
Imports System.Web

Namespace Tracker
''' <summary>Represents info about a track</summary>
<Serializable()> _
Public Class TrackerInfo

    ''' <summary>
    ''' Assigning Nothing to an Integer gives 0, so the numeric ids start at 0 and the strings start
    ''' empty; CreatedOn is not set here and stays DateTime.MinValue until a caller or
    ''' FillTrackerInfo sets it.
    ''' </summary>
    Public Sub New()

        trackingID_ = Nothing
        userName_ = String.Empty
        adID_ = Nothing
        promoID_ = Nothing
        productID_ = String.Empty
        categoryID_ = Nothing
        pageURL_ = String.Empty
        behaviorID = Nothing
        searchString_ = String.Empty        
        sessionID_ = String.Empty

    End Sub

    Private trackingID_ As Integer
    <Xml.Serialization.XmlAttribute("TrackingID")> _
Public Property TrackingID() As Integer
        Get
            Return trackingID_
        End Get
        Set(ByVal value As Integer)
            trackingID_ = value
        End Set
    End Property

    Private userName_ As String
    <Xml.Serialization.XmlAttribute("UserName")> _
Public Property UserName() As String
        Get
            Return userName_
        End Get
        Set(ByVal value As String)
            userName_ = value
        End Set
    End Property

    Private adID_ As Integer
    <Xml.Serialization.XmlAttribute("AdID")> _
Public Property AdID() As Integer
        Get
            Return adID_
        End Get
        Set(ByVal value As Integer)
            adID_ = value
        End Set
    End Property

    Private promoID_ As Integer
    <Xml.Serialization.XmlAttribute("PromoID")> _
Public Property PromoID() As Integer
        Get
            Return promoID_
        End Get
        Set(ByVal value As Integer)
            promoID_ = value
        End Set
    End Property


    Private productID_ As String
    <Xml.Serialization.XmlAttribute("ProductID")> _
    Public Property ProductID() As String
        Get
            Return productID_
        End Get
        Set(ByVal value As String)
            productID_ = value
        End Set
    End Property

    ''' <summary>
    ''' The shorter Add overloads pass Nothing for the category, which arrives here as 0.
    ''' </summary>
    Private categoryID_ As Integer
    <Xml.Serialization.XmlAttribute("CategoryID")> _
Public Property CategoryID() As Integer
        Get
            Return categoryID_
        End Get
        Set(ByVal value As Integer)
            categoryID_ = value
        End Set
    End Property

    Private pageURL_ As String
    <Xml.Serialization.XmlAttribute("PageURL")> _
Public Property PageURL() As String
        Get
            Return pageURL_
        End Get
        Set(ByVal value As String)
            pageURL_ = value
        End Set
    End Property


    ''' <summary>
    ''' Stored as a plain Integer and cast on each get and set, so an integer read from the database
    ''' survives the round trip even when BehaviorType has no member with that value.
    ''' </summary>
    Private behaviorID As Integer
    <Xml.Serialization.XmlAttribute("Behavior")> _
Public Property Behavior() As BehaviorType
        Get
            Return CType(behaviorID, BehaviorType)
        End Get
        Set(ByVal value As BehaviorType)
            behaviorID = CInt(value)
        End Set
    End Property

    Private searchString_ As String
    <Xml.Serialization.XmlAttribute("SearchString")> _
Public Property SearchString() As String
        Get
            Return searchString_
        End Get
        Set(ByVal value As String)
            searchString_ = value
        End Set
    End Property


    Private sessionID_ As String
    <Xml.Serialization.XmlAttribute("SessionID")> _
Public Property SessionID() As String
        Get
            Return sessionID_
        End Get
        Set(ByVal value As String)
            sessionID_ = value
        End Set
    End Property

    ''' <summary>
    ''' Set only when a stored row is read back; TrackerController.Add does not send it to the
    ''' database.
    ''' </summary>
    Private createdON_ As DateTime
    <Xml.Serialization.XmlAttribute("CreatedOn")> _
Public Property CreatedOn() As DateTime
        Get
            Return createdON_
        End Get
        Set(ByVal value As DateTime)
            createdON_ = value
        End Set
    End Property

End Class

End Namespace
