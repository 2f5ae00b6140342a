Imports System
Namespace Shipping
 
 ''' <summary>
 ''' Holds a delivery region. IsValid is the enabled flag that UpdateShippingRegionQuick changes on
 ''' its own.
 ''' </summary>
 <Serializable()> _
 Public Class ShippingRegionInfo


  ''' <summary>
  ''' Because of the Serializable attribute, field-based serializers such as BinaryFormatter write
  ''' these private fields by name, so renaming one changes the serialized shape.
  ''' </summary>
  Private _shippingregionid As Integer
  Public Property ShippingRegionID() As Integer
   Get
    Return _shippingregionid
   End Get
   Set(value As Integer)
    _shippingregionid = value
   End Set
  End Property
  ''' <summary>
  ''' Starts as Nothing, and the setter stores whatever it is given.
  ''' </summary>
  Private _name As String
  Public Property Name() As String
   Get
    Return _name
   End Get
   Set(value As String)
    _name = value
   End Set
  End Property
  Private _regiondescription As String
  Public Property RegionDescription() As String
   Get
    Return _regiondescription
   End Get
   Set(value As String)
    _regiondescription = value
   End Set
  End Property
  ''' <summary>
  ''' Defaults to False, so a region built without setting it reads as not valid.
  ''' </summary>
  Private _isvalid As Boolean
  Public Property IsValid() As Boolean
   Get
    Return _isvalid
   End Get
   Set(value As Boolean)
    _isvalid = value
   End Set
  End Property
 End Class
End Namespace
