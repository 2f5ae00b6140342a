' Reads and writes brand rows through stored procedures using the Enterprise Library data block.
' Each public method creates the default configured Database, builds a stored-procedure command,
' adds its parameters and runs it, so no connection or command is kept between calls. Read paths
' send each result row through FillBrandInfo, which turns the reader's current row into a
' BrandInfo. Write paths take their values either from a BrandInfo or from plain arguments.
Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Collections.Generic
Imports Microsoft.Practices.EnterpriseLibrary.Data

Namespace Brand
    Public Class BrandController

#Region " Public Methods "

        ''' <summary>
        ''' Returns one BrandInfo per row, in the order the procedure returns them. An empty result
        ''' gives an empty list, not Nothing.
        ''' </summary>
        Public Function GetBrandList() As List(Of BrandInfo)
            Dim list As New List(Of BrandInfo)
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Brand_GetBrandList")
            Using dr As IDataReader = db.ExecuteReader(cmd)
                Do While dr.Read()
                    list.Add(FillBrandInfo(dr))
                Loop
            End Using
            Return list
        End Function

        ''' <summary>
        ''' Only the first row is used: the Return inside the loop leaves after the first Read, and
        ''' the Using block still disposes the reader. When there is no row the method returns
        ''' Nothing, so callers must check the result before using it.
        ''' </summary>
        Public Function GetBrand(ByVal BrandID As Integer) As BrandInfo
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim cmd As DbCommand = db.GetStoredProcCommand("nsf_Brand_GetBrand")
            db.AddInParameter(cmd, "@BrandID", DbType.Int32, BrandID)

            Using dr As IDataReader = db.ExecuteReader(cmd)
                Do While dr.Read()
                    Return FillBrandInfo(dr)
                Loop
            End Using
            Return Nothing
        End Function

        Public Function AddBrand(ByVal BrandInfo As BrandInfo) As Integer
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim spName As String
            spName = "nsf_Brand_AddBrand"
            Dim cmd As DbCommand = db.GetStoredProcCommand(spName)
            Dim newKey As Integer = Common.Globals.GetKeys("BrandID", "")
            db.AddInParameter(cmd, "@BrandID", DbType.String, newKey.ToString)
            db.AddInParameter(cmd, "@BrandName", DbType.String, BrandInfo.Brand)
            db.AddInParameter(cmd, "@Manufacturer", DbType.String, BrandInfo.Manufacturer)
            db.AddInParameter(cmd, "@Description", DbType.String, BrandInfo.Description)
            db.AddInParameter(cmd, "@ItemOrder", DbType.Int32, BrandInfo.ItemOrder)
            db.AddInParameter(cmd, "@LogoPath", DbType.String, BrandInfo.LogoPath)
            db.AddInParameter(cmd, "@IsValid", DbType.Boolean, BrandInfo.IsValid)
            db.AddInParameter(cmd, "@URL", DbType.String, BrandInfo.URL)
            db.ExecuteNonQuery(cmd)
            Return newKey
        End Function

        Public Sub DeleteBrand(ByVal BrandID As Integer)
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim spName As String
            spName = "nsf_Brand_DeleteBrand"
            Dim cmd As DbCommand = db.GetStoredProcCommand(spName)
            db.AddInParameter(cmd, "@BrandID", DbType.Int32, BrandID)
            db.ExecuteNonQuery(cmd)
        End Sub

        ''' <summary>
        ''' Changes only the order and the valid flag of one brand and leaves the name,
        ''' manufacturer, description, logo and URL untouched, whereas UpdateBrand sends every
        ''' field.
        ''' </summary>
        Public Sub UpdateBrandQuick(ByVal BrandID As Integer, ByVal itemOrder As Integer, ByVal isValid As Boolean)
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim spName As String
            spName = "nsf_Brand_UpdateBrandQuick"
            Dim cmd As DbCommand = db.GetStoredProcCommand(spName)
            db.AddInParameter(cmd, "@BrandID", DbType.Int32, BrandID)
            db.AddInParameter(cmd, "@ItemOrder", DbType.Int32, itemOrder)
            db.AddInParameter(cmd, "@IsValid", DbType.Boolean, isValid)
            db.ExecuteNonQuery(cmd)
        End Sub

        ''' <summary>
        ''' Sends every field of the argument, and the row is selected by BrandInfo.BrandID, which
        ''' must already hold the stored key, for example from GetBrand or GetBrandList.
        ''' </summary>
        Public Sub UpdateBrand(ByVal BrandInfo As BrandInfo)
            Dim db As Database = DatabaseFactory.CreateDatabase
            Dim spName As String
            spName = "nsf_Brand_UpdateBrand"
            Dim cmd As DbCommand = db.GetStoredProcCommand(spName)
            db.AddInParameter(cmd, "@BrandID", DbType.String, BrandInfo.BrandID)
            db.AddInParameter(cmd, "@BrandName", DbType.String, BrandInfo.Brand)
            db.AddInParameter(cmd, "@Manufacturer", DbType.String, BrandInfo.Manufacturer)
            db.AddInParameter(cmd, "@Description", DbType.String, BrandInfo.Description)
            db.AddInParameter(cmd, "@ItemOrder", DbType.Int32, BrandInfo.ItemOrder)
            db.AddInParameter(cmd, "@LogoPath", DbType.String, BrandInfo.LogoPath)
            db.AddInParameter(cmd, "@IsValid", DbType.Boolean, BrandInfo.IsValid)
            db.AddInParameter(cmd, "@URL", DbType.String, BrandInfo.URL)
            db.ExecuteNonQuery(cmd)
        End Sub

#End Region

#Region " Private Methods "


        ''' <summary>
        ''' Maps the current row by column name, so the procedures must return columns named Brand,
        ''' Description, IsValid, ItemOrder, LogoPath, BrandID, Manufacturer and URL. The values are
        ''' converted implicitly, which expects a non-null value in each column. The reader must
        ''' already be positioned by Read.
        ''' </summary>
        Private Function FillBrandInfo(ByVal dr As IDataReader) As BrandInfo
            Dim brandInfo As New BrandInfo()
            brandInfo.Brand = dr("Brand")
            brandInfo.Description = dr("Description")
            brandInfo.IsValid = dr("IsValid")
            brandInfo.ItemOrder = dr("ItemOrder")
            brandInfo.LogoPath = dr("LogoPath")
            brandInfo.BrandID = dr("BrandID")
            brandInfo.Manufacturer = dr("Manufacturer")
            brandInfo.URL = dr("URL")
            Return brandInfo
        End Function

#End Region

    End Class

End Namespace
