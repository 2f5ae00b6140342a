Imports TeltaDex.Common

Namespace Product
''' <summary>
''' Serializable record of an attribute template. SelectionList holds the serialized text that
''' DisplaySelectionList turns back into a ProductAttributeCollection.
''' </summary>
<Serializable()> _
Public Class ProductAttributeTemplateInfo

#Region " Properties "
    Private _productattributeid As Int32
    Private _attributename As String
    Private _selectionlist As String
    Private _description As String
    Private _AttributeType As ProductAttributeType

    Public Property ProductAttributeID() As Int32
        Get
            Return _productattributeid
        End Get
        Set(ByVal value As Int32)

            _productattributeid = value
        End Set
    End Property

    Public Property AttributeName() As String
        Get
            Return _attributename
        End Get
        Set(ByVal value As String)

            _attributename = value
        End Set
    End Property

    Public Property SelectionList() As String
        Get
            Return _selectionlist
        End Get
        Set(ByVal value As String)

            _selectionlist = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)

            _description = value
        End Set
    End Property

    ''' <summary>
    ''' Stored in the database as its integer value; the controller converts with CInt on write and
    ''' CType on read.
    ''' </summary>
    Public Property AttributeType() As ProductAttributeType
        Get
            Return _AttributeType
        End Get
        Set(ByVal value As ProductAttributeType)
            _AttributeType = value
        End Set
    End Property

    ''' <summary>
    ''' Deserializes _selectionlist as a ProductAttributeCollection on every call and returns the
    ''' SelectionList of its first attribute only, ignoring any others. An empty collection makes
    ''' pac(0) throw ArgumentOutOfRangeException.
    ''' </summary>
    Public ReadOnly Property DisplaySelectionList() As String
        Get
            Dim pai As ProductAttributeInfo
            Dim pac As ProductAttributeCollection

            pac = CType(Utility.XmlToObject(GetType(ProductAttributeCollection), _selectionlist), ProductAttributeCollection)
            pai = pac(0)
            Return pai.SelectionList
        End Get
    End Property


#End Region

End Class
End Namespace
