' Holds one shipping expressions record: ID, description, expression text and validity flag.
' FillShippingExpressionsInfo fills it from a reader row, and the controller's add and update
' methods send its properties as stored-procedure parameters. The Serializable attribute lets the
' runtime's formatters serialize instances.
Imports System
Namespace Shipping
 
 <Serializable()> _
 Public Class ShippingExpressionsInfo


  Private _shippingexpressionsid As Integer
  Public Property ShippingExpressionsID() As Integer
   Get
    Return _shippingexpressionsid
   End Get
   Set(value As Integer)
    _shippingexpressionsid = value
   End Set
  End Property
  Private _expressionsdescription As String
  Public Property ExpressionsDescription() As String
   Get
    Return _expressionsdescription
   End Get
   Set(value As String)
    _expressionsdescription = value
   End Set
  End Property
  Private _expressions As String
  Public Property Expressions() As String
   Get
    Return _expressions
   End Get
   Set(value As String)
    _expressions = value
   End Set
  End Property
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
