Namespace Product
    ''' <summary>The images of a product.</summary>
    Public Class ProductImageController
        ''' <summary>Removes one image, or with isProductID every image of that product.</summary>
        Public Sub DeleteProductImage(ByVal id As Integer, ByVal isProductID As Boolean)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Product_DeleteProductImage")
            db.AddInParameter(dbCommand, "@ID", DbType.Int32, id)
            db.AddInParameter(dbCommand, "@IsProductID", DbType.Boolean, isProductID)
            db.ExecuteNonQuery(dbCommand)
        End Sub
    End Class
End Namespace
