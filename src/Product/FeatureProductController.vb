Imports System.Data.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data

Namespace Product
''' <summary>
''' Data access for featured products. Each method opens the configured default database and runs
''' one stored procedure, passing its values as typed input parameters.
''' </summary>
Public Class FeatureProductController

    ''' <summary>
    ''' Returns the rows for the category in the order the procedure yields them, or an empty list
    ''' rather than Nothing when there are none. Using closes the reader even if mapping a row
    ''' throws.
    ''' </summary>
    Public Function GetFeatureProductList(ByVal categoryID As Integer) As List(Of FeatureProductInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbComm As DbCommand = db.GetStoredProcCommand("nsf_Product_GetFeatureProducts")
        db.AddInParameter(dbComm, "@CategoryID", DbType.Int32, categoryID)
        Dim featureProductList As New List(Of FeatureProductInfo)
        Using reader As IDataReader = db.ExecuteReader(dbComm)
            While reader.Read
                featureProductList.Add(Me.FillFeatureProductInfo(reader))
            End While
        End Using

        Return featureProductList
    End Function


    ''' <summary>
    ''' The ID is not sent, matching the identity column noted on FeatureProductInfo. Only product,
    ''' category, order and flag are passed.
    ''' </summary>
    Public Sub AddFeatureProduct(ByVal featureProduct As FeatureProductInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbComm As DbCommand = db.GetStoredProcCommand("nsf_Product_AddFeatureProducts")
        db.AddInParameter(dbComm, "@ProductID", DbType.Int32, featureProduct.ProductID)
        db.AddInParameter(dbComm, "@CategoryID", DbType.Int32, featureProduct.CategoryID)
        db.AddInParameter(dbComm, "@ItemOrder", DbType.Int32, featureProduct.ItemOrder)
        db.AddInParameter(dbComm, "@IsValid", DbType.Boolean, featureProduct.IsValid)
        db.ExecuteNonQuery(dbComm)
    End Sub

    Public Sub DeleteFeatureProduct(ByVal ID As Integer)
        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbComm As DbCommand = db.GetStoredProcCommand("nsf_Product_DeleteFeatureProducts")
        db.AddInParameter(dbComm, "@ID", DbType.Int32, ID)
        db.ExecuteNonQuery(dbComm)
    End Sub

    ''' <summary>
    ''' Only ItemOrder and IsValid can change here; product and category stay as they were added.
    ''' </summary>
    Public Sub UpdateFeatureProduct(ByVal ID As Integer, ByVal itemOrder As Integer, ByVal IsValid As Boolean)
        Dim db As Database = DatabaseFactory.CreateDatabase
        Dim dbComm As DbCommand = db.GetStoredProcCommand("nsf_Product_UpdateFeatureProducts")
        db.AddInParameter(dbComm, "@ID", DbType.Int32, ID)
        db.AddInParameter(dbComm, "@ItemOrder", DbType.Int32, itemOrder)
        db.AddInParameter(dbComm, "@IsValid", DbType.Boolean, IsValid)
        db.ExecuteNonQuery(dbComm)
    End Sub

    ''' <summary>
    ''' Each CType throws InvalidCastException if its column is DBNull. The procedure must therefore
    ''' return non-null values for all six columns, ProductName included.
    ''' </summary>
    Private Function FillFeatureProductInfo(ByVal dr As IDataReader) As FeatureProductInfo
        Dim fpi As New FeatureProductInfo


        fpi.ProductID = CType(dr("ProductID"), System.Int32)
        fpi.CategoryID = CType(dr("CategoryID"), System.Int32)
        fpi.ID = CType(dr("ID"), System.Int32)
        fpi.IsValid = CType(dr("IsValid"), System.Boolean)
        fpi.ItemOrder = CType(dr("ItemOrder"), System.Int32)
        fpi.ProductName = CType(dr("ProductName"), System.String)

        Return fpi
    End Function

End Class
End Namespace
