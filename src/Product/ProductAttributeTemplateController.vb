Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data
Imports TeltaDex.Common

Namespace Product
''' <summary>
''' Data access for attribute templates. Each method opens the configured default database and runs
''' one stored procedure. The list read and the single read map the same five columns into
''' ProductAttributeTemplateInfo.
''' </summary>
Public Class ProductAttributeTemplateController

    ''' <summary>
    ''' Overwrites the whole record identified by ProductAttributeID; AttributeType is sent as its
    ''' integer value.
    ''' </summary>
    Public Sub UpdateProductAttributeTemplate(ByVal patInfo As ProductAttributeTemplateInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbComm As DbCommand = db.GetStoredProcCommand("nsf_Product_UpdateProductAttributeTemplate")
        db.AddInParameter(dbComm, "@ProductAttributeID", DbType.Int32, patInfo.ProductAttributeID)
        db.AddInParameter(dbComm, "@AttributeName", DbType.String, patInfo.AttributeName)
        db.AddInParameter(dbComm, "@SelectionList", DbType.String, patInfo.SelectionList)
        db.AddInParameter(dbComm, "@Description", DbType.String, patInfo.Description)
        db.AddInParameter(dbComm, "@AttributeType", DbType.String, CInt(patInfo.AttributeType))
        db.ExecuteNonQuery(dbComm)
    End Sub

    ''' <summary>
    ''' The new ID comes from Globals.GetKeys before the insert and is sent as a parameter rather
    ''' than read back. The same value is returned so the caller can refer to the new row.
    ''' </summary>
    Public Function AddProductAttributeTemplate(ByVal patInfo As ProductAttributeTemplateInfo) As Int32
        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbComm As DbCommand = db.GetStoredProcCommand("nsf_Product_AddProductAttributeTemplate")
        Dim id As Int32 = Globals.GetKeys("ProductAttributeID", "")
        db.AddInParameter(dbComm, "@ProductAttributeID", DbType.Int32, id)
        db.AddInParameter(dbComm, "@AttributeName", DbType.String, patInfo.AttributeName)
        db.AddInParameter(dbComm, "@SelectionList", DbType.String, patInfo.SelectionList)
        db.AddInParameter(dbComm, "@Description", DbType.String, patInfo.Description)
        db.AddInParameter(dbComm, "@AttributeType", DbType.String, CInt(patInfo.AttributeType))
        db.ExecuteNonQuery(dbComm)

        Return id
    End Function

    Public Sub DeleteProductAttributeTemplate(ByVal ProductAttributeID As Int32)
        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbComm As DbCommand = db.GetStoredProcCommand("nsf_Product_DeleteProductAttributeTemplate")
        db.AddInParameter(dbComm, "@ProductAttributeID", DbType.Int32, ProductAttributeID)
        db.ExecuteNonQuery(dbComm)
    End Sub

    ''' <summary>
    ''' Each column is cast with CType, so a DBNull in any of the five throws InvalidCastException.
    ''' AttributeType is read as an integer and stored as the enum. An empty result gives an empty
    ''' list.
    ''' </summary>
    Public Function GetProductAttributeTemplateList() As List(Of ProductAttributeTemplateInfo)

        Dim patiList As New List(Of ProductAttributeTemplateInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbComm As DbCommand = db.GetStoredProcCommand("nsf_Product_GetProductAttributeTemplateList")
        Using reader As IDataReader = db.ExecuteReader(dbComm)
            While reader.Read
                Dim patiInfo As New ProductAttributeTemplateInfo

                patiInfo.AttributeName = CType(reader("AttributeName"), System.String)
                patiInfo.AttributeType = CType(reader("AttributeType"), System.Int32)
                patiInfo.Description = CType(reader("Description"), System.String)
                patiInfo.ProductAttributeID = CType(reader("ProductAttributeID"), System.Int32)
                patiInfo.SelectionList = CType(reader("SelectionList"), System.String)

                patiList.Add(patiInfo)
            End While
        End Using

        Return patiList
    End Function

    ''' <summary>
    ''' If several rows come back, the last one wins. If none come back, the result is a blank
    ''' ProductAttributeTemplateInfo with ID 0, not Nothing, so a Nothing check cannot detect a
    ''' missing template.
    ''' </summary>
    Public Function GetProductAttributeTemplate(ByVal ProductAttributeID As Int32) As ProductAttributeTemplateInfo

        Dim patInfo As New ProductAttributeTemplateInfo
        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbComm As DbCommand = db.GetStoredProcCommand("nsf_Product_GetProductAttributeTemplate")
        db.AddInParameter(dbComm, "@ProductAttributeID", DbType.Int32, ProductAttributeID)
        Using reader As IDataReader = db.ExecuteReader(dbComm)
            While reader.Read
                patInfo.AttributeName = CType(reader("AttributeName"), System.String)
                patInfo.AttributeType = CType(reader("AttributeType"), System.Int32)
                patInfo.Description = CType(reader("Description"), System.String)
                ' The ID is taken from the argument rather than the row, so a found template
                ' always carries the requested id.
                patInfo.ProductAttributeID = ProductAttributeID
                patInfo.SelectionList = CType(reader("SelectionList"), System.String)
            End While
        End Using
        Return patInfo
    End Function
End Class
End Namespace
