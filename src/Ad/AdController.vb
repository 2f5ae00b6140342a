' Reads and writes advertisement records through stored procedures using the Enterprise Library
' data block, turning each result row into an AdInfo with FillAdInfo. Each method creates its own
' Database and command, so calls share no state and need no particular order.
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports System.Data
Imports System.Data.Common
Imports System.Collections.Generic

Namespace Ad
Public Class AdController

#Region " Methods "

    ''' <summary>
    ''' Shared, so it needs no instance. It returns every matching row in reader order, or an empty
    ''' list (never Nothing) when none match. The Using block closes the reader once the loop has
    ''' consumed it.
    ''' </summary>
    Public Shared Function GetAdList(ByVal pageName As String, ByVal placement As Integer) As List(Of AdInfo)

        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbCmd As DbCommand

        dbCmd = db.GetStoredProcCommand("nsf_Ad_GetAdList")
        db.AddInParameter(dbCmd, "@PageName", DbType.String, pageName)
        db.AddInParameter(dbCmd, "@Placement", DbType.Int32, placement)
        Dim results As New List(Of AdInfo)
        Using reader As IDataReader = db.ExecuteReader(dbCmd)
            While reader.Read()
                results.Add(FillAdInfo(reader))
            End While
        End Using
        Return results
    End Function

    ''' <summary>
    ''' 获取一个广告的详细信息
    ''' </summary>
    ''' <param name="adID">信息编号</param>
    ''' <returns>信息的数据实体</returns>
    Public Function GetAdInfo(ByVal adID As Integer) As AdInfo
        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbCmd As DbCommand
        dbCmd = db.GetStoredProcCommand("nsf_Ad_GetAdInfo")
        db.AddInParameter(dbCmd, "@AdID", DbType.Int32, adID)

        ' The loop returns on its first pass, so only the first row is read. With no row the
        ' method falls through to Nothing, which callers must check for.
        Using reader As IDataReader = db.ExecuteReader(dbCmd)
            While reader.Read
                Return FillAdInfo(reader)
            End While
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' 添加广告
    ''' </summary>
    ''' <param name="ad"></param>
    ''' <returns></returns>
    Public Function AddAd(ByVal ad As AdInfo) As Integer
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Ad_AddAd")

        ' The key comes from Globals.GetKeys and is sent as an input parameter, so the id returned
        ' at the end is this value, not one read back from the database.
        Dim adId As Integer = TeltaDex.Common.Globals.GetKeys("AdID", "")
        db.AddInParameter(cmd, "AdID", DbType.Int32, adId)
        db.AddInParameter(cmd, "PageName", DbType.String, ad.PageName)
        db.AddInParameter(cmd, "Placement", DbType.Int32, ad.Placement)
        db.AddInParameter(cmd, "AdText", DbType.String, ad.AdText)
        db.AddInParameter(cmd, "DateExpire", DbType.Date, ad.DateExpire)
        db.AddInParameter(cmd, "IsValid", DbType.Boolean, ad.IsValid)
        db.ExecuteNonQuery(cmd)
        Return adId
    End Function

    ''' <summary>
    ''' 更新广告
    ''' </summary>
    ''' <param name="ad"></param>
    Public Sub UpdateAD(ByVal ad As AdInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbCmd As DbCommand
        dbCmd = db.GetStoredProcCommand("nsf_Ad_UpdateAd")

        ' PageName and Placement are not sent, so this call cannot move an ad to another page or
        ' slot.
        db.AddInParameter(dbCmd, "AdID", DbType.Int32, ad.AdID)
        db.AddInParameter(dbCmd, "AdText", DbType.String, ad.AdText)
        db.AddInParameter(dbCmd, "DateExpire", DbType.Date, ad.DateExpire)
        db.AddInParameter(dbCmd, "IsValid", DbType.Boolean, ad.IsValid)
        db.ExecuteNonQuery(dbCmd)
    End Sub

    ''' <summary>
    ''' 删除一个信息
    ''' </summary>
    ''' <param name="adID">信息的编号</param>

    Public Sub DeleteAD(ByVal adID As Integer)
        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbCmd As DbCommand
        dbCmd = db.GetStoredProcCommand("nsf_Ad_DeleteAd")
        db.AddInParameter(dbCmd, "AdID", DbType.Int32, adID)

        db.ExecuteNonQuery(dbCmd)
    End Sub

    ''' <summary>
    ''' The reader must already be positioned on a row that has these column names. Text columns go
    ''' through ToString, so a DBNull there becomes an empty string.
    ''' </summary>
    Friend Shared Function FillAdInfo(ByVal reader As IDataReader) As AdInfo
        Dim objAd As New AdInfo
        objAd.AdID = reader("AdID")
        objAd.AdText = reader("AdText").ToString

        objAd.DateExpire = reader("DateExpire")
        objAd.IsValid = reader("IsValid")
        objAd.PageName = reader("PageName").ToString
        objAd.Placement = reader("Placement")
        Return objAd
    End Function

#End Region
End Class
End Namespace
