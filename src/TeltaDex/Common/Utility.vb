Namespace Global.TeltaDex.Common
    ''' <summary>Reader, request and XML helpers for the controllers.</summary>
    Public Class Utility

        ''' <summary>The column's value, or 0 when it is DBNull.</summary>
        Public Shared Function GetInt32(ByVal reader As IDataRecord, ByVal column As String) As Integer
            Return If(IsDBNull(reader(column)), 0, Convert.ToInt32(reader(column)))
        End Function

        ''' <summary>The column's text, or "" when it is DBNull.</summary>
        Public Shared Function GetString(ByVal reader As IDataRecord, ByVal column As String) As String
            Return If(IsDBNull(reader(column)), "", Convert.ToString(reader(column)))
        End Function

        ''' <summary>The column's value, or False when it is DBNull. An integer column reads as non-zero.</summary>
        Public Shared Function GetBoolean(ByVal reader As IDataRecord, ByVal column As String) As Boolean
            Return If(IsDBNull(reader(column)), False, Convert.ToBoolean(reader(column)))
        End Function

        Public Shared Function GetDecimal(ByVal reader As IDataRecord, ByVal column As String) As Decimal
            Return If(IsDBNull(reader(column)), 0D, Convert.ToDecimal(reader(column)))
        End Function

        Public Shared Function GetDateTime(ByVal reader As IDataRecord, ByVal column As String) As DateTime
            Return If(IsDBNull(reader(column)), DateTime.MinValue, Convert.ToDateTime(reader(column)))
        End Function

        ''' <summary>Scheme, host, port and application path of the current request, without a trailing slash.</summary>
        Public Shared Function GetSiteRoot() As String
            Dim url As Uri = System.Web.HttpContext.Current.Request.Url
            Dim appPath As String = System.Web.HttpContext.Current.Request.ApplicationPath
            Return (url.GetLeftPart(UriPartial.Authority) & appPath).TrimEnd("/"c)
        End Function

        Public Shared Function ObjectToXML(ByVal type As Type, ByVal obj As Object) As String
            Using writer As New System.IO.StringWriter()
                Dim serializer As New System.Xml.Serialization.XmlSerializer(type)
                serializer.Serialize(writer, obj)
                Return writer.ToString()
            End Using
        End Function

        Public Shared Function XmlToObject(ByVal type As Type, ByVal xml As String) As Object
            Using reader As New System.IO.StringReader(xml)
                Dim serializer As New System.Xml.Serialization.XmlSerializer(type)
                Return serializer.Deserialize(reader)
            End Using
        End Function

    End Class
End Namespace
