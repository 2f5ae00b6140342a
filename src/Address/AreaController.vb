' Loads the province, city and area lookup tables with SQL text commands. Cities and areas are
' filtered by their father column and flattened into a single id|name string per call.
Imports System.Data
Imports System.Data.Common
Imports System.Text
Imports Microsoft.Practices.EnterpriseLibrary.Data

Namespace Address

Public Class AreaController

    ''' <summary>
    ''' 获取省份数据
    ''' </summary>
    ''' <returns>省份数据</returns>
    Public Function GetProvinceList() As IDataReader

        Dim sqlcmd As String
        sqlcmd = "select * from   nsf_province"
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(sqlcmd)
        ' The reader is returned open, so the caller owns it and must close or dispose it to
        ' release the connection.
        Return db.ExecuteReader(dbcmd)
    End Function
    ''' <summary>
    ''' 获取市区地址信息的包含ID和City
    ''' </summary>
    ''' <returns></returns>
    Public Function GetCityString(ByVal provinceID As String) As String
        ' Blank or whitespace input returns an empty string without touching the database.
        If provinceID.Trim.Length = 0 Then Return ""

        Dim sqlcmd As String
        sqlcmd = "select * from  nsf_city where  father=@father"
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(sqlcmd)
        db.AddInParameter(dbcmd, "@father", DbType.String, provinceID)
        Using Reader As IDataReader = db.ExecuteReader(dbcmd)
            Dim sb As New StringBuilder
            While Reader.Read
                ' Each row adds a leading comma, so rows (1, A) and (2, B) build ",1|A,2|B".
                ' Substring(1) then drops the first comma to give "1|A,2|B".
                sb.Append(String.Format(",{0}|{1}", Reader("CityID"), Reader("City")))
            End While
            If sb.Length > 0 Then
                Return sb.ToString.Substring(1)
            End If
        End Using

        ' Reached when no row matched, so callers get an empty string both for blank input and for
        ' an empty result.
        Return ""
    End Function
    Public Function GetAreaString(ByVal cityID As String) As String
        If cityID.Trim.Length = 0 Then Return ""
        Dim sqlcmd As String
        sqlcmd = "select * from   nsf_Area Where father=@father"
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbcmd As DbCommand = db.GetSqlStringCommand(sqlcmd)
        db.AddInParameter(dbcmd, "@father", DbType.String, cityID)
        Using Reader As IDataReader = db.ExecuteReader(dbcmd)
            Dim sb As New StringBuilder
            While Reader.Read
                ' Uses the same format as GetCityString, taken from the AreaID and Area columns.
                sb.Append(String.Format(",{0}|{1}", Reader("AreaID"), Reader("Area")))
            End While
            If sb.Length > 0 Then
                Return sb.ToString.Substring(1)
            End If
        End Using

        Return ""
    End Function
End Class
End Namespace
