' Holds one currency row as CurrencyController maps and sends it: an integer ID plus a code and a
' description.
Namespace Currency
    Public Class CurrencyInfo

        ''' <summary>
        ''' Fields start at 0 and Nothing. A row mapped by FillCurrencyInfo gets empty text rather
        ''' than Nothing for a NULL code or description.
        ''' </summary>
        Private _currencyID As Integer
        Private _code As String
        Private _Description As String

        ''' <summary>
        ''' currency id
        ''' </summary>
        Public Property CurrencyID() As Integer
            Get
                Return _currencyID
            End Get
            Set(value As Integer)
                _currencyID = value
            End Set
        End Property

        ''' <summary>
        ''' currency code 
        ''' </summary>
        Public Property Code() As String
            Get
                Return _code
            End Get
            Set(value As String)
                _code = value
            End Set
        End Property

        ''' <summary>
        ''' currency Description 
        ''' </summary>
        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(value As String)
                _Description = value
            End Set
        End Property

    End Class
End Namespace
