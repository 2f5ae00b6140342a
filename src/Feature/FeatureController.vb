' Manages product feature data on three levels through stored procedures: feature groups, the
' feature items inside a group, and the select values of an item. Items point to their group by
' FeatureGroupID and select values point to their item by FeatureID, so a parent must exist before
' children are added under its ID. Each public method opens the default database, binds typed
' parameters and runs one procedure, and rows are mapped by the private Fill functions. Add
' methods draw new IDs from Globals.GetKeys. Update methods forward an IsQuick flag that the
' procedure interprets.
Imports System
Imports System.Data
Imports System.Data.Common
Imports TeltaDex.Common
Imports Microsoft.Practices.EnterpriseLibrary.Data

Namespace Feature
    Public Class FeatureController

#Region "feature group"
        ''' <summary>
        ''' Gets a list of Product Feature Group Info
        ''' </summary>
        Public Function GetFeatureGroupList() As List(Of FeatureGroupInfo)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand = db.GetStoredProcCommand("nsf_Feature_GetFeatureGroupList")
            Dim featureGroupList As List(Of FeatureGroupInfo) = New List(Of FeatureGroupInfo)()

            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                While dr.Read()
                    featureGroupList.Add(FillFeatureGroupInfo(dr))
                End While
            End Using
            Return featureGroupList
        End Function

        ''' <summary>
        ''' Gets a FeatureGroupInfo object by its feature group ID.
        ''' </summary>
        Public Function GetFeatureGroup(featureGroupID As Integer) As FeatureGroupInfo
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Feature_GetFeatureGroup")
            db.AddInParameter(dbCommand, "@FeatureGroupID", DbType.Int32, featureGroupID)

            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                While dr.Read()
                    Return FillFeatureGroupInfo(dr)
                End While
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' Gets the product feature group name.
        ''' </summary>
        ''' <param name="featureGroupID">The product feature group ID.</param>
        Public Function GetFeatureGroupName(featureGroupID As Integer) As String
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_GetProductFeatureGroup")

            db.AddInParameter(dbCommand, "@FeatureGroupID", DbType.Int32, featureGroupID)

            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                While dr.Read()
                    Return CType(dr("FeatureGroupName"), String)
                End While
            End Using

            Return ""
        End Function

        ''' <summary>
        ''' Add a product feature group.
        ''' </summary>
        ''' <param name="produtFeaturGroupInfo">An FeatureGroupInfo object represent a product feature group.</param>
        ''' <returns>Return newest product feature group'ID if Success</returns>
        Public Function AddFeatureGroup(produtFeaturGroupInfo As FeatureGroupInfo) As Integer
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Feature_AddFeatureGroup")
            ' The ID is fetched from Globals.GetKeys under the name FeatureGroupID before anything
            ' is bound. FeatureGroupID on the passed object is ignored, and the fetched value is
            ' what the method returns.
            Dim newfeatureGroupID As Integer = Globals.GetKeys("FeatureGroupID", "")

            db.AddInParameter(dbCommand, "@FeatureGroupID", DbType.Int32, newfeatureGroupID)
            ' The texts are bound as parameters and sent as typed.
            db.AddInParameter(dbCommand, "@FeatureGroupName", DbType.String, produtFeaturGroupInfo.FeatureGroupName)
            db.AddInParameter(dbCommand, "@Description", DbType.String, produtFeaturGroupInfo.Description)
            db.AddInParameter(dbCommand, "@ItemOrder", DbType.Int32, produtFeaturGroupInfo.ItemOrder)
            db.AddInParameter(dbCommand, "@IsValid", DbType.Boolean, produtFeaturGroupInfo.IsValid)

            db.ExecuteNonQuery(dbCommand)
            Return newfeatureGroupID
        End Function

        ''' <summary>
        ''' Updates the product feature group.
        ''' </summary>
        ''' <param name="produtFeaturGroupInfo">An FeatureGroupInfo object represent a product feature group.</param>
        Public Sub UpdataFeatureGroup(produtFeaturGroupInfo As FeatureGroupInfo, Optional IsQuick As Boolean = False)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Feature_UpdateFeatureGroup")

            ' The texts are sent as typed, as on add.
            db.AddInParameter(dbCommand, "@FeatureGroupID", DbType.Int32, produtFeaturGroupInfo.FeatureGroupID)
            db.AddInParameter(dbCommand, "@FeatureGroupName", DbType.String, produtFeaturGroupInfo.FeatureGroupName)
            db.AddInParameter(dbCommand, "@Description", DbType.String, produtFeaturGroupInfo.Description)
            db.AddInParameter(dbCommand, "@ItemOrder", DbType.Int32, produtFeaturGroupInfo.ItemOrder)
            db.AddInParameter(dbCommand, "@IsValid", DbType.Boolean, produtFeaturGroupInfo.IsValid)
            db.AddInParameter(dbCommand, "@IsQuick", DbType.Boolean, IsQuick)

            db.ExecuteNonQuery(dbCommand)
        End Sub

#End Region

#Region "Feature item"
        ''' <summary>
        ''' Gets a list of the FeatureItemInfo objects for executing Feature Item.
        ''' </summary>
        Public Function GetFeatureItemList(featureGroupID As Integer) As List(Of FeatureItemInfo)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Feature_GetFeatureItemList")
            db.AddInParameter(dbCommand, "@FeatureGroupID", DbType.Int32, featureGroupID)
            db.AddInParameter(dbCommand, "@IsCount", DbType.Boolean, False)
            Dim productFeatureItemList As List(Of FeatureItemInfo) = New List(Of FeatureItemInfo)()
            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                While dr.Read()
                    productFeatureItemList.Add(FillFeatureItemInfo(dr))
                End While
            End Using
            Return productFeatureItemList
        End Function

        ''' <summary>
        ''' Gets the number of Feature Item.
        ''' </summary>
        ''' <param name="featureGroupID">The product feature group id.</param>
        Public Function GetProductFeatureItemQuantity(featureGroupID As Integer) As Integer
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Feature_GetFeatureItemList")

            db.AddInParameter(dbCommand, "@FeatureGroupID", DbType.Int32, featureGroupID)
            db.AddInParameter(dbCommand, "@IsCount", DbType.Boolean, True)

            Return CType(db.ExecuteScalar(dbCommand), Integer)
        End Function

        ''' <summary>
        ''' Gets an FeatureItemInfo object from the specified FeatureID.
        ''' </summary>
        ''' <param name="featureID">The product feature id.</param>
        ''' <returns>Return an FeatureItemInfo object</returns>
        Public Function GetProductFeatureItem(featureID As Integer) As FeatureItemInfo
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Feature_GetFeatureItem")

            db.AddInParameter(dbCommand, "@FeatureID", DbType.Int32, featureID)
            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                While dr.Read()
                    Return FillFeatureItemInfo(dr)
                End While
            End Using
            Return Nothing
        End Function

        ''' <summary>
        ''' Add a Feature Item.
        ''' </summary>
        ''' <param name="featureItem">An FeatureItemInfo object represent a feature item.</param>
        ''' <returns>Return newest Feature Item'ID if Success</returns>
        Public Function AddFeaturItem(featureItem As FeatureItemInfo) As Integer
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Feature_AddFeatureItem")
            Dim newFeatureID As Integer = Globals.GetKeys("FeatureID", "")

            db.AddInParameter(dbCommand, "@FeatureID", DbType.Int32, newFeatureID)
            db.AddInParameter(dbCommand, "@FeatureGroupID", DbType.Int32, featureItem.FeatureGroupID)
            db.AddInParameter(dbCommand, "@FeatureName ", DbType.String, featureItem.FeatureName)
            ' DataType and SelectType are bound as plain integers. Their meaning rests with the
            ' procedure and with the code that reads them back.
            db.AddInParameter(dbCommand, "@DataType", DbType.Int32, featureItem.DataType)
            db.AddInParameter(dbCommand, "@Description", DbType.String, featureItem.Description)
            db.AddInParameter(dbCommand, "@SelectType", DbType.Int32, featureItem.SelectType)
            db.AddInParameter(dbCommand, "@IsSearch", DbType.Boolean, featureItem.IsSearch)
            db.AddInParameter(dbCommand, "@IsValid", DbType.Boolean, featureItem.IsValid)
            db.AddInParameter(dbCommand, "@ItemOrder", DbType.Int32, featureItem.ItemOrder)
            db.ExecuteNonQuery(dbCommand)
            Return newFeatureID
        End Function

        ''' <summary>
        ''' Updates the Feature Item.
        ''' </summary>
        ''' <param name="featureItem">An FeatureItemInfo object represent a feature item.</param>
        Public Sub UpdataFeatureItem(featureItem As FeatureItemInfo, Optional IsQuick As Boolean = False)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Feature_UpdateFeatureItem")

            db.AddInParameter(dbCommand, "@FeatureID", DbType.Int32, featureItem.FeatureID)
            ' The texts are sent as typed, as AddFeaturItem sends them.
            db.AddInParameter(dbCommand, "@FeatureName", DbType.String, featureItem.FeatureName)
            db.AddInParameter(dbCommand, "@DataType", DbType.Int32, featureItem.DataType)
            db.AddInParameter(dbCommand, "@Description", DbType.String, featureItem.Description)
            db.AddInParameter(dbCommand, "@SelectType", DbType.Int32, featureItem.SelectType)
            db.AddInParameter(dbCommand, "@IsSearch", DbType.Boolean, featureItem.IsSearch)
            db.AddInParameter(dbCommand, "@IsValid", DbType.Boolean, featureItem.IsValid)
            db.AddInParameter(dbCommand, "@ItemOrder", DbType.Int32, featureItem.ItemOrder)
            db.AddInParameter(dbCommand, "@IsQuick", DbType.Boolean, IsQuick)
            db.ExecuteNonQuery(dbCommand)
        End Sub

#End Region

#Region "Product feature select"
        ''' <summary>
        ''' Gets a list of the FeatureSelectInfo objects for executing Product Feature Select.
        ''' </summary>
        ''' <param name="featureID">The product feature item id.</param>
        ''' <returns>List FeatureSelectInfo</returns>
        Public Function GetProductSelectList(featureID As Integer) As List(Of FeatureSelectInfo)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Feature_GetFeatureSelectList")
            db.AddInParameter(dbCommand, "@FeatureID", DbType.Int32, featureID)

            Dim featureSelectList As List(Of FeatureSelectInfo) = New List(Of FeatureSelectInfo)()
            Using dr As IDataReader = db.ExecuteReader(dbCommand)
                While dr.Read()
                    featureSelectList.Add(FillFeatureSelectInfo(dr))
                End While
            End Using
            Return featureSelectList
        End Function

        ''' <summary>
        ''' Add the Feature select value of each  Feature Item.
        ''' </summary>
        ''' <param name="featureID">The Feature item id.</param>
        ''' <param name="featureValue">The Feature Select Name</param>
        Public Sub AddProductFeaturSelect(featureID As Integer, featureValue As String, isValid As Boolean)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Feature_AddFeatureSelect")

            Dim newFeatureSelectID As Integer = Globals.GetKeys("FeatureSelectID", "")

            db.AddInParameter(dbCommand, "@FeatureSelectID", DbType.Int32, newFeatureSelectID)
            db.AddInParameter(dbCommand, "@FeatureID", DbType.Int32, featureID)
            db.AddInParameter(dbCommand, "@FeatureValue ", DbType.String, featureValue)
            db.AddInParameter(dbCommand, "@IsValid ", DbType.Boolean, isValid)
            db.ExecuteNonQuery(dbCommand)
        End Sub

        ''' <summary>
        ''' Updates the Product Feature select value.
        ''' </summary>
        ''' <param name="featuerSelectID">The Feature Select id.</param>
        ''' <param name="featureValue">The Feature Select Name</param>
        Public Sub UpdataProductFeatureSelect(featuerSelectID As Integer, featureValue As String, isValid As Boolean)
            Dim db As Database = DatabaseFactory.CreateDatabase()
            Dim dbCommand As DbCommand = db.GetStoredProcCommand("nsf_Feature_UpdateFeatureSelect")

            db.AddInParameter(dbCommand, "@FeatureSelectID", DbType.Int32, featuerSelectID)
            db.AddInParameter(dbCommand, "@FeatureValue", DbType.String, featureValue)
            db.AddInParameter(dbCommand, "@IsValid", DbType.Boolean, isValid)
            db.ExecuteNonQuery(dbCommand)
        End Sub

#End Region

        ''' <summary>
        ''' Maps the current row to a FeatureItemInfo, so Read must already have returned True.
        ''' GetFeatureItemList and GetProductFeatureItem both use it, so their procedures must
        ''' return these nine column names. Each CType throws InvalidCastException on a NULL column.
        ''' </summary>
        Private Function FillFeatureItemInfo(dr As IDataReader) As FeatureItemInfo
            Dim info As FeatureItemInfo = New FeatureItemInfo()
            info.FeatureID = CType(dr("FeatureID"), Integer)
            info.FeatureGroupID = CType(dr("FeatureGroupID"), Integer)
            info.FeatureName = CType(dr("FeatureName"), String)
            info.DataType = CType(dr("DataType"), Integer)
            info.Description = CType(dr("Description"), String)
            info.SelectType = CType(dr("SelectType"), Integer)
            info.IsSearch = CType(dr("IsSearch"), Boolean)
            info.IsValid = CType(dr("IsValid"), Boolean)
            info.ItemOrder = CType(dr("ItemOrder"), Integer)
            Return info
        End Function

        ''' <summary>
        ''' Maps a group row for both GetFeatureGroupList and GetFeatureGroup, so both procedures
        ''' must return these five columns. A NULL name or description throws here, so the
        ''' empty-text start values of FeatureGroupInfo never reach a mapped row.
        ''' </summary>
        Private Function FillFeatureGroupInfo(dr As IDataReader) As FeatureGroupInfo
            Dim info As FeatureGroupInfo = New FeatureGroupInfo()
            info.Description = CType(dr("Description"), String)
            info.FeatureGroupID = CType(dr("FeatureGroupID"), Integer)
            info.FeatureGroupName = CType(dr("FeatureGroupName"), String)
            info.IsValid = CType(dr("IsValid"), Boolean)
            info.ItemOrder = CType(dr("ItemOrder"), Integer)
            Return info
        End Function

        ''' <summary>
        ''' Maps one select row for GetProductSelectList. A NULL in any of the four columns throws
        ''' InvalidCastException.
        ''' </summary>
        Private Function FillFeatureSelectInfo(dr As IDataReader) As FeatureSelectInfo
            Dim productFeatureSelectInfo As FeatureSelectInfo = New FeatureSelectInfo()
            productFeatureSelectInfo.FeatureSelectID = CType(dr("FeatureSelectID"), Integer)
            productFeatureSelectInfo.FeatureID = CType(dr("FeatureID"), Integer)
            productFeatureSelectInfo.FeatureValue = CType(dr("FeatureValue"), String)
            productFeatureSelectInfo.IsValid = CType(dr("IsValid"), Boolean)
            Return productFeatureSelectInfo
        End Function
    End Class
End Namespace
