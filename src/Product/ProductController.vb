Imports System.Data
Imports System.Data.Common
Imports System.Data.OleDb
Imports Microsoft.Practices.EnterpriseLibrary.Data

Namespace Product
''' <summary>
''' Static data-access layer for products: every public method creates the default Enterprise
''' Library Database, builds one stored-procedure command, binds parameters and then runs a
''' non-query, a scalar or a reader. No state is kept between calls, so methods can be called in any
''' order. Reader rows are turned into info objects by the private Fill helpers at the end of the
''' class. The many GetProductList overloads narrow down to the six-argument version that takes a
''' WHERE fragment, a direction flag and a sort column.
''' </summary>
Public Class ProductController
    ''' <summary>
    ''' Sort choices for the category-based GetProductList overloads. Each value is translated there
    ''' into a sort column ("ItemOrder" or "Price") and a descending flag before the paging query
    ''' runs.
    ''' </summary>
    Public Enum ProductSortType
        ascProductID
        descSale
        descTime
        ascPrice
        descPrice
    End Enum
    ''' <summary>
    ''' Replaces a product's attribute set in one call by serializing the whole collection with
    ''' ToXML and passing it as a single string parameter. Attributes are not updated one by one.
    ''' </summary>
    Public Shared Sub UpdateProductAttributes(ByVal productID As Integer, ByVal attributeCollecion As ProductAttributeCollection)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand
        dbCommand = db.GetStoredProcCommand("nsf_Product_UpdateAttributeXML")
        db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, productID)
        db.AddInParameter(dbCommand, "@AttributeXML", DbType.String, attributeCollecion.ToXML)
        db.ExecuteNonQuery(dbCommand)
    End Sub

    ''' <summary>
    ''' Updates an existing descriptor, identified by DescriptorID, with its text, bullet flag,
    ''' order and validity. Title is not passed here, unlike AddProductDescriptor, so this call does
    ''' not change it.
    ''' </summary>
    Public Shared Sub UpdateProductDescriptor(ByVal productDescriptorInfo As ProductDescriptorInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand
        dbCommand = db.GetStoredProcCommand("nsf_Product_UpdateProductDescriptor")
        db.AddInParameter(dbCommand, "@DescriptorID", DbType.Int32, productDescriptorInfo.DescriptorID)
        db.AddInParameter(dbCommand, "@Descriptor", DbType.String, productDescriptorInfo.Descriptor)
        db.AddInParameter(dbCommand, "@IsBulletedList", DbType.Boolean, productDescriptorInfo.IsBulletedList)
        db.AddInParameter(dbCommand, "@ItemOrder ", DbType.Int32, productDescriptorInfo.ItemOrder)
        db.AddInParameter(dbCommand, "@IsValid", DbType.Boolean, productDescriptorInfo.IsValid)
        db.ExecuteNonQuery(dbCommand)
    End Sub

    ''' <summary>
    ''' Changes only the link type of an existing product link, identified by its link ID. The two
    ''' product IDs that the link joins are left as they were.
    ''' </summary>
    Public Shared Sub UpdateProductLinks(ByVal ProductLinksID As Integer, ByVal linkType As Integer)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand
        dbCommand = db.GetStoredProcCommand("nsf_Product_UpdateProducLinks")
        db.AddInParameter(dbCommand, "@ProductLinksID ", DbType.Int32, ProductLinksID)
        db.AddInParameter(dbCommand, "@LinkType", DbType.Int32, linkType)
        db.ExecuteNonQuery(dbCommand)
    End Sub
    ''' <summary>
    ''' Removes one descriptor by its ID. Other descriptors of the same product are left untouched.
    ''' </summary>
    Public Shared Sub DeleteProductDescriptor(ByVal descriptorID As Integer)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_DeleteProductDescriptor")
        db.AddInParameter(dbCommand, "@DescriptorID", DbType.Int32, descriptorID)

        db.ExecuteNonQuery(dbCommand)
    End Sub
    ''' <summary>
    ''' Removes the association between one product and one category. productID arrives as a String
    ''' but is bound as an Int32 parameter, so it must hold a numeric value.
    ''' </summary>
    Public Shared Sub DeleteProductCategory(ByVal productID As String, ByVal categoryID As Integer)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_DeleteProductCategory")
        db.AddInParameter(dbCommand, "@CategoryID", DbType.Int32, categoryID)
        db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, productID)
        db.ExecuteNonQuery(dbCommand)
    End Sub

#Region " Query "
    ''' <summary>
    ''' Returns the IDs of the products in a category as one comma-separated string, taken from the
    ''' first column of each row. For example, rows 3, 7 and 12 give ",3,7,12" in the builder, which
    ''' becomes "3,7,12" after the leading comma is dropped.
    ''' </summary>
    Public Shared Function GetProductIDStringByCategoryID(ByVal categoryID As Integer) As String
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand
        dbCommand = db.GetStoredProcCommand("nsf_Product_GetProductIDByCategoryID")
        Dim reVal As New System.Text.StringBuilder

        db.AddInParameter(dbCommand, "@CategoryID", DbType.Int32, categoryID)
        Using dr As IDataReader = db.ExecuteReader(dbCommand)
            Do While dr.Read()
                reVal.Append(String.Format(",{0}", dr(0).ToString))
            Loop

            ' With no rows the builder is empty, and Substring(1) would fail on it, so the empty
            ' string is returned directly.
            If reVal.Length = 0 Then
                Return ""
            Else
                Return reVal.ToString.Substring(1)
            End If
        End Using

    End Function

    ''' <summary>
    ''' Returns the ImagePath of the first row the image-list procedure yields for this product,
    ''' with the type parameter fixed at 0. Any further rows are ignored.
    ''' </summary>
    Public Shared Function GetProductNormalImagePath(ByVal ProductID As Integer) As String
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand
        dbCommand = db.GetStoredProcCommand("nsf_Product_GetProductImageList")
        db.AddInParameter(dbCommand, "@productID", DbType.Int32, ProductID)
        db.AddInParameter(dbCommand, "Type", DbType.Int32, 0)
        Using dr As IDataReader = db.ExecuteReader(dbCommand)
            ' The Return inside the loop exits after the first row. The Using block still disposes
            ' the reader on that early exit.
            Do While dr.Read()
                Return dr("ImagePath").ToString
            Loop
        End Using
        ' Reached only when the reader had no rows, so callers get an empty string rather than
        ' Nothing.
        Return ""
    End Function

    ''' <summary>
    ''' Unfiltered, unpaged list of every product; it delegates with an empty WHERE fragment.
    ''' </summary>
    Public Shared Function GetProductList() As List(Of ProductInfo)
        Return GetProductList("")
    End Function
    ''' <summary>
    ''' Fetches all matching products as one oversized page. The page size 9999999 with page 1 puts
    ''' every row on the first page. totalRecords is set to -2, which the core overload treats as
    ''' "skip the count query", so only one database round trip is made.
    ''' </summary>
    Public Shared Function GetProductList(ByVal sqlWhere As String) As List(Of ProductInfo)
        Dim pageSize As Integer = 9999999
        Dim pageIndex As Integer = 1
        Dim totalRecords As Integer = -2
        Return GetProductList(pageSize, pageIndex, totalRecords, sqlWhere)
    End Function

    ''' <summary>
    ''' Paged list with no filter. totalRecords is passed by reference, so the caller gets back the
    ''' total row count unless it passes -2.
    ''' </summary>
    Public Shared Function GetProductList(ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer) As List(Of ProductInfo)
        Return GetProductList(pageSize, pageIndex, totalRecords, "")
    End Function

    ''' <summary>
    ''' Paged, filtered list, sorted by ItemOrder with the descending flag set.
    ''' </summary>
    Public Shared Function GetProductList(ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal sqlWhere As String) As List(Of ProductInfo)
        Return GetProductList(pageSize, pageIndex, totalRecords, sqlWhere, True, "ItemOrder")
    End Function

    ''' <summary>
    ''' Paged list of one category with the default ascProductID sort, which the next overload maps
    ''' to ItemOrder ascending.
    ''' </summary>
    Public Shared Function GetProductList(ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal CategoryID As Integer) As List(Of ProductInfo)
        Return GetProductList(pageSize, pageIndex, totalRecords, CategoryID, ProductSortType.ascProductID)

    End Function

    ''' <summary>
    ''' Wraps the category in a WHERE fragment that selects the IDs returned by the
    ''' nsf_f_GetProductIDByCategoryID table function for that category, then chooses the sort. The
    ''' mapping is: descTime gives ItemOrder with the flag True, ascPrice gives Price with False,
    ''' descPrice gives Price with True, and any other value gives ItemOrder with False. For
    ''' example, category 5 with descPrice sends "productID IN(select ProductID from
    ''' nsf_f_GetProductIDByCategoryID(5))" with Price and True.
    ''' </summary>
    Public Shared Function GetProductList(ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal CategoryID As Integer, ByVal productSort As ProductSortType) As List(Of ProductInfo)
        Dim sql As String = String.Format("productID IN(select ProductID from nsf_f_GetProductIDByCategoryID({0}))", CategoryID.ToString)
        Select Case productSort
            Case ProductSortType.descSale
                Return Nothing
            Case ProductSortType.descTime
                Return GetProductList(pageSize, pageIndex, totalRecords, sql, True, "ItemOrder")
            Case ProductSortType.ascPrice
                Return GetProductList(pageSize, pageIndex, totalRecords, sql, False, "Price")
            Case ProductSortType.descPrice
                Return GetProductList(pageSize, pageIndex, totalRecords, sql, True, "Price")
            Case Else
                Return GetProductList(pageSize, pageIndex, totalRecords, sql, False, "ItemOrder")
        End Select

    End Function

    ''' <summary>
    ''' Combines the category filter with an extra caller-supplied WHERE fragment using AND, then
    ''' applies the same sort mapping as the five-argument category overload. When the extra
    ''' fragment is empty or only blanks, it hands off to that overload instead, so no dangling "
    ''' AND " is produced.
    ''' </summary>
    Public Shared Function GetProductList(ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal CategoryID As Integer, ByVal productSort As ProductSortType, ByVal sqlWhere As String) As List(Of ProductInfo)
        If sqlWhere.Trim.Length > 0 Then
            Dim sqlCategory As String = String.Format("productID IN(select ProductID from nsf_f_GetProductIDByCategoryID({0}))", CategoryID.ToString)
            ' For example, category 5 with sqlWhere "Price > 10" yields "productID IN(select
            ' ProductID from nsf_f_GetProductIDByCategoryID(5)) AND Price > 10". The fragment is
            ' inserted as raw SQL text, so it must already be valid SQL.
            Dim sqlTotal As String = String.Format("{0} AND {1}", sqlCategory, sqlWhere)
            Select Case productSort
                Case ProductSortType.descSale
                    Return Nothing
                Case ProductSortType.descTime
                    Return GetProductList(pageSize, pageIndex, totalRecords, sqlTotal, True, "ItemOrder")
                Case ProductSortType.ascPrice
                    Return GetProductList(pageSize, pageIndex, totalRecords, sqlTotal, False, "Price")
                Case ProductSortType.descPrice
                    Return GetProductList(pageSize, pageIndex, totalRecords, sqlTotal, True, "Price")
                Case Else
                    Return GetProductList(pageSize, pageIndex, totalRecords, sqlTotal, False, "ItemOrder")
            End Select
        Else
            Return GetProductList(pageSize, pageIndex, totalRecords, CategoryID, productSort)
        End If
    End Function
    ''' <summary>
    ''' Category plus extra filter with the default ascProductID sort, which maps to ItemOrder
    ''' ascending.
    ''' </summary>
    Public Shared Function GetProductList(ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal CategoryID As Integer, ByVal sqlWhere As String) As List(Of ProductInfo)
        Return GetProductList(pageSize, pageIndex, totalRecords, CategoryID, ProductSortType.ascProductID, sqlWhere)
    End Function

    ''' <summary>
    ''' Core paging routine that the other list overloads funnel into. It may run the list procedure
    ''' twice: first in recount mode to fill the ByRef totalRecords, then in page mode to read the
    ''' rows. sortFiled names the sort column and isDesc is passed as the order flag. sqlWhere must
    ''' not be Nothing, because Trim is called on it.
    ''' </summary>
    Public Shared Function GetProductList(ByVal pageSize As Integer, ByVal pageIndex As Integer, ByRef totalRecords As Integer, ByVal sqlWhere As String, ByVal isDesc As Boolean, ByVal sortFiled As String) As List(Of ProductInfo)
        Dim prodList As New List(Of ProductInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand
        ' -2 is the sentinel for "caller does not need a total", and it saves the extra count
        ' query. Any other incoming value, including 0, triggers the recount and is overwritten
        ' with the real total.
        If totalRecords <> -2 Then
            dbCommand = db.GetStoredProcCommand("nsf_Product_GetProductList")
            db.AddInParameter(dbCommand, "@IsReCount", DbType.Boolean, True)
            db.AddInParameter(dbCommand, "@fldName", DbType.String, sortFiled)
            db.AddInParameter(dbCommand, "@OrderType", DbType.Boolean, isDesc)
            ' The WHERE parameter is added only when there is text, so an empty filter leaves the
            ' procedure's own default for @strWhere in effect.
            If sqlWhere.Trim().Length > 0 Then
                db.AddInParameter(dbCommand, "@strWhere", DbType.String, sqlWhere)
            End If
            totalRecords = CInt(db.ExecuteScalar(dbCommand))
        End If

        ' A fresh command is needed here because the recount command above already carries
        ' @IsReCount. This call omits it and adds the page size and index instead.
        dbCommand = db.GetStoredProcCommand("nsf_Product_GetProductList")
        db.AddInParameter(dbCommand, "@fldName", DbType.String, sortFiled)
        db.AddInParameter(dbCommand, "@PageSize", DbType.Int32, pageSize)
        db.AddInParameter(dbCommand, "@PageIndex", DbType.Int32, pageIndex)
        db.AddInParameter(dbCommand, "@OrderType", DbType.Boolean, isDesc)
        ' Same rule as the count query: a blank filter is not sent, so both calls see the same
        ' filter.
        If sqlWhere.Trim().Length > 0 Then
            db.AddInParameter(dbCommand, "@strWhere", DbType.String, sqlWhere)
        End If

        Using dr As IDataReader = db.ExecuteReader(dbCommand)
            Do While dr.Read()
                prodList.Add(FillProductInfo(dr))
            Loop
        End Using

        Return prodList
    End Function

    ''' <summary>
    ''' Loads a single product by ID. The first row is mapped through FillProductInfo and returned
    ''' from inside the loop. If there are no rows the function returns Nothing, so callers must
    ''' check for it.
    ''' </summary>
    Public Shared Function GetProduct(ByVal productID As Integer) As ProductInfo
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_GetProduct")
        db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, productID)

        Using dr As IDataReader = db.ExecuteReader(dbCommand)
            Do While dr.Read()
                Return FillProductInfo(dr)
            Loop
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Treats a product as having options when its stored attribute XML is non-empty.
    ''' Convert.ToString turns Nothing or DBNull into an empty string, so a missing row or a null
    ''' column both give False instead of throwing.
    ''' </summary>
    Public Shared Function HasProductOption(ByVal productID As Integer) As Boolean
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_GetAttributeXML")
        db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, productID)
        Return Convert.ToString(db.ExecuteScalar(dbCommand)).Length > 0
    End Function

    ''' <summary>
    ''' Lists name/value feature pairs for a product, one ProductFeatureInfo per row. The list is
    ''' empty when there are none.
    ''' </summary>
    Public Shared Function GetProductFeatureList(ByVal productID As Integer) As List(Of ProductFeatureInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_GetProductFeature")
        db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, productID)
        Dim reVal As New List(Of ProductFeatureInfo)
        Using dr As IDataReader = db.ExecuteReader(dbCommand)
            Do While dr.Read()
                reVal.Add(New ProductFeatureInfo(dr("FeatureName"), dr("FeatureValue")))
            Loop
        End Using
        Return reVal
    End Function

    ''' <summary>
    ''' Products flagged as featured for a category. This and the next four methods differ only in
    ''' the procedure they call, and each maps every row through FillProductInfo.
    ''' </summary>
    Public Shared Function GetFeatureProductList(ByVal categoryID As Integer) As List(Of ProductInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_GetFeatureProducts")
        Dim prodList As New List(Of ProductInfo)
        db.AddInParameter(dbCommand, "@CategoryID", DbType.Int32, categoryID)
        Using dr As IDataReader = db.ExecuteReader(dbCommand)
            Do While dr.Read()
                prodList.Add(FillProductInfo(dr))
            Loop
        End Using
        Return prodList
    End Function

    ''' <summary>
    ''' Products flagged as selling well in a category. The result is an empty list, not Nothing,
    ''' when none match.
    ''' </summary>
    Public Shared Function GetSellWellProductList(ByVal categoryID As Integer) As List(Of ProductInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_GetSellWellProducts")
        Dim prodList As New List(Of ProductInfo)
        db.AddInParameter(dbCommand, "@CategoryID", DbType.Int32, categoryID)
        Using dr As IDataReader = db.ExecuteReader(dbCommand)
            Do While dr.Read()
                prodList.Add(FillProductInfo(dr))
            Loop
        End Using
        Return prodList
    End Function

    ''' <summary>
    ''' New-arrival products for a category, mapped row by row through FillProductInfo.
    ''' </summary>
    Public Shared Function GetNewArrivalProductList(ByVal categoryID As Integer) As List(Of ProductInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_GetNewArrivalProducts")
        Dim prodList As New List(Of ProductInfo)
        db.AddInParameter(dbCommand, "@CategoryID", DbType.Int32, categoryID)
        Using dr As IDataReader = db.ExecuteReader(dbCommand)
            Do While dr.Read()
                prodList.Add(FillProductInfo(dr))
            Loop
        End Using
        Return prodList
    End Function

    ''' <summary>
    ''' Special-offer products for a category. The row shape must match FillProductInfo, which reads
    ''' every column by name.
    ''' </summary>
    Public Shared Function GetSpecialOfferProductList(ByVal categoryID As Integer) As List(Of ProductInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_GetSpecialOfferProducts")
        Dim prodList As New List(Of ProductInfo)
        db.AddInParameter(dbCommand, "@CategoryID", DbType.Int32, categoryID)
        Using dr As IDataReader = db.ExecuteReader(dbCommand)
            Do While dr.Read()
                prodList.Add(FillProductInfo(dr))
            Loop
        End Using
        Return prodList
    End Function

    ''' <summary>
    ''' Commended products for a category, built the same way as the other flagged lists.
    ''' </summary>
    Public Shared Function GetCommendProductList(ByVal categoryID As Integer) As List(Of ProductInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_GetCommendProducts")
        Dim prodList As New List(Of ProductInfo)
        db.AddInParameter(dbCommand, "@CategoryID", DbType.Int32, categoryID)
        Using dr As IDataReader = db.ExecuteReader(dbCommand)
            Do While dr.Read()
                prodList.Add(FillProductInfo(dr))
            Loop
        End Using
        Return prodList
    End Function

    ''' <summary>
    ''' Returns the category ID that the procedure reports for a product. If no row comes back,
    ''' ExecuteScalar gives Nothing and CInt turns it into 0. A DBNull value would make CInt throw.
    ''' </summary>
    Public Shared Function GetCategoryIDByProductID(ByVal productID As Integer) As Integer
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_GetCategoryID")
        db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, productID)
        Return CInt(db.ExecuteScalar(dbCommand))
    End Function

    ''' <summary>
    ''' Lists the links stored for a product, each mapped through FillProductLinksInfo, which also
    ''' carries the linked product's name, image and price.
    ''' </summary>
    Public Shared Function GetProductLinksList(ByVal productID As Integer) As List(Of ProductLiksInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_GetProductLinksList")
        db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, productID)
        Dim linksList As New List(Of ProductLiksInfo)
        Using dr As IDataReader = db.ExecuteReader(dbCommand)
            Do While dr.Read()
                linksList.Add(FillProductLinksInfo(dr))
            Loop
        End Using
        Return linksList
    End Function

    ''' <summary>
    ''' Returns every category the product is assigned to, in the order the procedure returns them.
    ''' Each CategoryID column must be non-null, or CInt throws.
    ''' </summary>
    Public Shared Function GetProductCategoryList(ByVal productID As Integer) As List(Of Integer)
        Dim categorys As New List(Of Integer)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_GetProductCategoryList")
        db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, productID)

        Using dr As IDataReader = db.ExecuteReader(dbCommand)
            Do While dr.Read()
                Dim categoryID As Integer = CInt(dr("CategoryID"))
                categorys.Add(categoryID)
            Loop
        End Using
        Return categorys
    End Function

    ''' <summary>
    ''' Builds rating statistics for a product. A new ProductRatingInfo is created first, so a
    ''' product with no rows still returns an object with default values rather than Nothing.
    ''' </summary>
    Public Shared Function GetProductRating(ByVal productID As Integer) As ProductRatingInfo

        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_GetProductrating")
        db.AddInParameter(dbCommand, "@productID", DbType.Int32, productID)
        Dim obj As New ProductRatingInfo

        Using reader As IDataReader = db.ExecuteReader(dbCommand)
            ' Each row overwrites the three fields, so if the procedure returns several rows, the
            ' values from the last row are the ones kept.
            Do While reader.Read()
                obj.Rating = CDec(reader("Rating"))
                obj.RatingQty = CInt(reader("RatingQty"))
                obj.RecommendQty = CInt(reader("RecommendQty"))
            Loop
        End Using
        Return obj

    End Function

    ''' <summary>
    ''' Lists the descriptor blocks of a product through FillProductDescriptorInfo. Title and
    ''' Descriptor come through as empty strings when null.
    ''' </summary>
    Public Shared Function GetDescriptorList(ByVal productID As Integer) As List(Of ProductDescriptorInfo)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_GetProductProductDescriptor")
        db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, productID)
        Dim descriptorList As New List(Of ProductDescriptorInfo)
        Using dr As IDataReader = db.ExecuteReader(dbCommand)
            Do While dr.Read()
                descriptorList.Add(FillProductDescriptorInfo(dr))
            Loop
        End Using
        Return descriptorList

    End Function

#End Region

    ''' <summary>
    ''' Inserts a link between two products. The new key is obtained from Common.Globals.GetKeys
    ''' before the insert and passed in explicitly, rather than being generated by the database, and
    ''' that same value is returned to the caller.
    ''' </summary>
    Public Shared Function AddProductLinks(ByVal productLinks As ProductLiksInfo) As Integer
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand
        Dim spName As String = "nsf_Product_AddProductLinks"
        dbCommand = db.GetStoredProcCommand(spName)

        Dim newID As Integer = Common.Globals.GetKeys("ProductLinksID", "")
        db.AddInParameter(dbCommand, "@ProductLinksID ", DbType.Int32, newID)
        db.AddInParameter(dbCommand, "@ProductAID", DbType.Int32, productLinks.ProductAID)
        db.AddInParameter(dbCommand, "@ProductBID", DbType.Int32, productLinks.ProductBID)
        db.AddInParameter(dbCommand, "@LinkType", DbType.Int32, productLinks.LinkType)
        db.ExecuteNonQuery(dbCommand)
        Return newID
    End Function

    ''' <summary>
    ''' Inserts a descriptor under a key drawn from Common.Globals.GetKeys beforehand and returns
    ''' that key, so the caller can refer to the new row without reading it back.
    ''' </summary>
    Public Shared Function AddProductDescriptor(ByVal productDescriptorInfo As ProductDescriptorInfo) As Integer
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_AddProductDescriptor")

        Dim newID As Integer = Common.Globals.GetKeys("DescriptorID", "")
        db.AddInParameter(dbCommand, "@DescriptorID", DbType.Int32, newID)
        db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, productDescriptorInfo.ProductID)
        db.AddInParameter(dbCommand, "@Title", DbType.String, productDescriptorInfo.Title)
        db.AddInParameter(dbCommand, "@Descriptor", DbType.String, productDescriptorInfo.Descriptor)
        db.AddInParameter(dbCommand, "@IsBulletedList", DbType.Boolean, productDescriptorInfo.IsBulletedList)
        db.AddInParameter(dbCommand, "@ItemOrder ", DbType.Int32, productDescriptorInfo.ItemOrder)
        db.AddInParameter(dbCommand, "@IsValid", DbType.Boolean, productDescriptorInfo.IsValid)

        db.ExecuteNonQuery(dbCommand)
        Return newID

    End Function
    ''' <summary>
    ''' Adds a product to an extra category. As in DeleteProductCategory, the String productID must
    ''' hold a number because it is bound as Int32.
    ''' </summary>
    Public Shared Sub AddProductCategory(ByVal productID As String, ByVal categoryID As Integer)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand

        dbCommand = db.GetStoredProcCommand("nsf_Product_AddProductCategory")
        db.AddInParameter(dbCommand, "@CategoryID", DbType.Int32, categoryID)
        db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, productID)
        db.ExecuteNonQuery(dbCommand)
    End Sub

    ''' <summary>
    ''' Inserts a full product record under a key taken from Common.Globals.GetKeys and returns that
    ''' key. Any ProductID already set on the passed object is ignored. The parameter list must
    ''' match the procedure's signature by name.
    ''' </summary>
    Public Shared Function AddProduct(ByVal product As ProductInfo) As Integer
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand
        Dim spName As String = "nsf_Product_AddProduct"
        dbCommand = db.GetStoredProcCommand(spName)
        Dim newID As Integer = Common.Globals.GetKeys("ProductID", "")
        db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, newID)
        db.AddInParameter(dbCommand, "@ProductCode", DbType.String, product.ProductCode)
        db.AddInParameter(dbCommand, "@ProductName", DbType.String, product.ProductName)
        db.AddInParameter(dbCommand, "@ProductType", DbType.Int32, product.ProductType)
        db.AddInParameter(dbCommand, "@CategoryID", DbType.Int32, product.CategoryID)
        db.AddInParameter(dbCommand, "@Description", DbType.String, product.Description)
        db.AddInParameter(dbCommand, "@Unit", DbType.String, product.Unit)
        db.AddInParameter(dbCommand, "@Price", DbType.Decimal, product.Price)
        db.AddInParameter(dbCommand, "@ListPrice", DbType.Decimal, product.ListPrice)
        db.AddInParameter(dbCommand, "@StorageQty", DbType.Int32, product.StorageQty)
        db.AddInParameter(dbCommand, "@StorageQtyLimit", DbType.Int32, product.StorageQtyLimit)
        db.AddInParameter(dbCommand, "@MinOrderAmount", DbType.Int32, product.MinOrderAmount)
        db.AddInParameter(dbCommand, "@Weight", DbType.Decimal, product.Weight)
        db.AddInParameter(dbCommand, "@IsStorageAlert", DbType.Boolean, product.IsStorageAlert)
        db.AddInParameter(dbCommand, "@IsFreeshipping", DbType.Boolean, product.IsFreeshipping)
        db.AddInParameter(dbCommand, "@IsSpecialOffer", DbType.Boolean, product.IsSpecialOffer)
        db.AddInParameter(dbCommand, "@IsSellWell", DbType.Boolean, product.IsSellWell)
        db.AddInParameter(dbCommand, "@IsValid", DbType.Boolean, product.IsValid)
        db.AddInParameter(dbCommand, "@IsNewArrival", DbType.Boolean, product.IsNewArrival)
        db.AddInParameter(dbCommand, "@IsGlobalDiscounts", DbType.Boolean, product.IsGlobalDiscounts)
        db.AddInParameter(dbCommand, "@ManufacturerID", DbType.Int32, product.ManufacturerID)
        db.AddInParameter(dbCommand, "@IsCommend", DbType.Boolean, product.IsCommend)
        db.AddInParameter(dbCommand, "@ShopID", DbType.Int32, product.ShopID)
        db.AddInParameter(dbCommand, "@agencyFee", DbType.Decimal, product.AgencyFee)
        db.AddInParameter(dbCommand, "@InternalShippingFee", DbType.Decimal, product.InternalShippingFee)
        db.AddInParameter(dbCommand, "@InternationalShippingFee", DbType.Decimal, product.internationalShippingFee)
        db.AddInParameter(dbCommand, "@CurrencyID", DbType.Int32, product.CurrencyID)
        db.AddInParameter(dbCommand, "@ProductURL", DbType.String, product.ProductURL)
        db.ExecuteNonQuery(dbCommand)
        Return newID
    End Function

    ''' <summary>
    ''' Writes every editable column of an existing product, keyed by product.ProductID. Unlike
    ''' AddProduct, it also sends FeatureGroupID, and it binds CategoryID as a string type.
    ''' </summary>
    Public Shared Function UpdateProduct(ByVal product As ProductInfo) As Integer
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand
        Dim spName As String = "nsf_Product_UpdateProduct"
        dbCommand = db.GetStoredProcCommand(spName)

        db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, product.ProductID)
        db.AddInParameter(dbCommand, "@ProductCode", DbType.String, product.ProductCode)
        db.AddInParameter(dbCommand, "@ProductName", DbType.String, product.ProductName)
        db.AddInParameter(dbCommand, "@ProductType", DbType.Int32, product.ProductType)
        db.AddInParameter(dbCommand, "@CategoryID", DbType.String, product.CategoryID)
        db.AddInParameter(dbCommand, "@Description", DbType.String, product.Description)
        db.AddInParameter(dbCommand, "@Unit", DbType.String, product.Unit)
        db.AddInParameter(dbCommand, "@Price", DbType.Decimal, product.Price)
        db.AddInParameter(dbCommand, "@ListPrice", DbType.Decimal, product.ListPrice)
        db.AddInParameter(dbCommand, "@StorageQty", DbType.Int32, product.StorageQty)
        db.AddInParameter(dbCommand, "@StorageQtyLimit", DbType.Int32, product.StorageQtyLimit)
        db.AddInParameter(dbCommand, "@MinOrderAmount", DbType.Int32, product.MinOrderAmount)
        db.AddInParameter(dbCommand, "@Weight", DbType.Decimal, product.Weight)
        db.AddInParameter(dbCommand, "@IsStorageAlert", DbType.Boolean, product.IsStorageAlert)
        db.AddInParameter(dbCommand, "@IsFreeshipping", DbType.Boolean, product.IsFreeshipping)
        db.AddInParameter(dbCommand, "@IsSpecialOffer", DbType.Boolean, product.IsSpecialOffer)
        db.AddInParameter(dbCommand, "@IsSellWell", DbType.Boolean, product.IsSellWell)
        db.AddInParameter(dbCommand, "@IsValid", DbType.Boolean, product.IsValid)
        db.AddInParameter(dbCommand, "@IsNewArrival", DbType.Boolean, product.IsNewArrival)
        db.AddInParameter(dbCommand, "@IsGlobalDiscounts", DbType.Boolean, product.IsGlobalDiscounts)
        db.AddInParameter(dbCommand, "@FeatureGroupID", DbType.Int32, product.FeatureGroupID)
        db.AddInParameter(dbCommand, "@ManufacturerID", DbType.Int32, product.ManufacturerID)
        db.AddInParameter(dbCommand, "@IsCommend", DbType.Boolean, product.IsCommend)
        db.AddInParameter(dbCommand, "@ShopID", DbType.Int32, product.ShopID)
        db.AddInParameter(dbCommand, "@agencyFee", DbType.Decimal, product.AgencyFee)
        db.AddInParameter(dbCommand, "@InternalShippingFee", DbType.Decimal, product.InternalShippingFee)
        db.AddInParameter(dbCommand, "@InternationalShippingFee", DbType.Decimal, product.internationalShippingFee)
        db.AddInParameter(dbCommand, "@CurrencyID", DbType.Int32, product.CurrencyID)
        db.AddInParameter(dbCommand, "@ProductURL", DbType.String, product.ProductURL)
        db.ExecuteNonQuery(dbCommand)
    End Function

    ''' <summary>
    ''' Deletes the product row first and then its images through ProductImageController. If the
    ''' procedure throws, the image deletion is never reached, so the images are left in place.
    ''' </summary>
    Public Shared Sub DeleteProduct(ByVal productID As Integer)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand
        Dim spName As String = "nsf_Product_DeleteProduct"
        dbCommand = db.GetStoredProcCommand(spName)
        db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, productID)
        db.ExecuteNonQuery(dbCommand)

        Dim imageController As New ProductImageController
        ' The True argument is passed to the image controller's delete routine, whose meaning is
        ' defined in ProductImageController.
        imageController.DeleteProductImage(productID, True)

    End Sub

    ''' <summary>
    ''' Deletes a single product link by its own ID. The products it joined are not affected.
    ''' </summary>
    Public Shared Sub DeleteProductLinks(ByVal productLinksID As Integer)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand
        Dim spName As String = "nsf_Product_DeleteProductLinks"
        dbCommand = db.GetStoredProcCommand(spName)
        db.AddInParameter(dbCommand, "@productLinksID", DbType.Int32, productLinksID)
        db.ExecuteNonQuery(dbCommand)
    End Sub

    ''' <summary>
    ''' Updates only the merchandising flags and the display order of a product. Price, stock and
    ''' descriptive fields stay as stored, which makes it lighter than UpdateProduct for bulk list
    ''' edits.
    ''' </summary>
    Public Shared Sub UpdataProductQuick(ByVal productID As Integer, ByVal isSpecialOffer As Boolean, ByVal isSellWell As Boolean, ByVal isValid As Boolean, ByVal isNewArrival As Boolean, ByVal isCommend As Boolean, ByVal ItemOrder As Integer)
        Dim db As Database = DatabaseFactory.CreateDatabase()
        Dim dbCommand As DbCommand
        Dim spName As String = "nsf_Product_UpdateProductQuick"
        dbCommand = db.GetStoredProcCommand(spName)
        db.AddInParameter(dbCommand, "@ProductID", DbType.Int32, productID)
        db.AddInParameter(dbCommand, "@IsSpecialOffer", DbType.Boolean, isSpecialOffer)
        db.AddInParameter(dbCommand, "@IsSellWell", DbType.Boolean, isSellWell)
        db.AddInParameter(dbCommand, "@IsValid", DbType.Boolean, isValid)
        db.AddInParameter(dbCommand, "@IsNewArrival", DbType.Boolean, isNewArrival)
        db.AddInParameter(dbCommand, "@IsCommend", DbType.Boolean, isCommend)
        db.AddInParameter(dbCommand, "@ItemOrder", DbType.Int32, ItemOrder)
        db.ExecuteNonQuery(dbCommand)
    End Sub

    ''' <summary>
    ''' Maps the current reader row to a ProductInfo by column name. Every listed column must be
    ''' present in the result set, and the non-string columns must be non-null, since CType on
    ''' DBNull throws. The list, single-product and flagged-list procedures must all therefore
    ''' return this same column set.
    ''' </summary>
    Private Shared Function FillProductInfo(ByVal dr As IDataReader) As ProductInfo

        Dim product As New ProductInfo

        product.ProductID = CType(dr("ProductID"), Integer)
        product.ProductCode = CType(dr("ProductCode"), String)
        product.ProductName = CType(dr("ProductName"), String)
        product.CategoryID = CType(dr("CategoryID"), Integer)
        product.Description = CType(dr("Description"), String)
        product.Unit = CType(dr("Unit"), String)
        product.Price = CType(dr("Price"), Decimal)
        product.ListPrice = CType(dr("ListPrice"), Decimal)
        product.StorageQty = CType(dr("StorageQty"), Integer)
        product.StorageQtyLimit = CType(dr("StorageQtyLimit"), Integer)
        product.MinOrderAmount = CType(dr("MinOrderAmount"), Integer)
        product.IsFreeshipping = CType(dr("IsFreeshipping"), Boolean)
        product.IsSpecialOffer = CType(dr("IsSpecialOffer"), Boolean)
        product.IsStorageAlert = CType(dr("IsStorageAlert"), Boolean)
        product.IsSellWell = CType(dr("IsSellWell"), Boolean)
        product.IsValid = CType(dr("IsValid"), Boolean)
        product.IsGlobalDiscounts = CType(dr("IsGlobalDiscounts"), Boolean)
        product.ImagePath = CType(dr("ImagePath"), String)
        product.AttributeXML = CType(dr("AttributeXML"), String)
        product.IsNewArrival = CType(dr("IsNewArrival"), Boolean)
        product.IsStorageAlert = CType(dr("IsStorageAlert"), Boolean)
        product.ProductType = CType(dr("ProductType"), Integer)
        product.ManufacturerID = CType(dr("ManufacturerID"), Integer)
        product.IsCommend = CType(dr("IsCommend"), Boolean)
        product.ItemOrder = CType(dr("ItemOrder"), Integer)
        product.ShopID = CType(dr("ShopID"), Integer)

        product.AgencyFee = CType(dr("agencyFee"), Decimal)
        product.InternalShippingFee = CType(dr("InternalShippingFee"), Decimal)
        product.internationalShippingFee = CType(dr("InternationalShippingFee"), Decimal)
        product.CurrencyID = CType(dr("CurrencyID"), Integer)
        product.ProductURL = CType(dr("ProductURL"), String)

        Return product
    End Function

    ''' <summary>
    ''' Maps a descriptor row. Descriptor and Title go through ToString, so a DBNull there becomes
    ''' an empty string. The numeric and boolean columns still use CType and must be non-null.
    ''' </summary>
    Private Shared Function FillProductDescriptorInfo(ByVal reader As IDataReader) As ProductDescriptorInfo
        Dim descriptor As New ProductDescriptorInfo

        descriptor.ProductID = CType(reader("productID"), Integer)
        descriptor.DescriptorID = CType(reader("DescriptorID"), Integer)
        descriptor.Descriptor = reader("Descriptor").ToString
        descriptor.IsBulletedList = CType(reader("IsBulletedList"), Boolean)
        descriptor.IsValid = CType(reader("IsValid"), Boolean)
        descriptor.ItemOrder = CType(reader("ItemOrder"), Integer)
        descriptor.Title = reader("Title").ToString

        Return descriptor
    End Function

    ''' <summary>
    ''' Maps a link row that already includes the linked product's name, image and price, so a list
    ''' of links can be shown without loading each product.
    ''' </summary>
    Private Shared Function FillProductLinksInfo(ByVal reader As IDataReader) As ProductLiksInfo
        Dim prodLink As New ProductLiksInfo

        prodLink.ProductLinksID = CType(reader("ProductLinksID"), Integer)
        prodLink.LinkType = CType(reader("LinkType"), Integer)
        prodLink.ProductID = CType(reader("ProductID"), Integer)
        prodLink.ProductName = CType(reader("ProductName"), String)
        prodLink.ImagePath = CType(reader("ImagePath"), String)
        ' Price is stored on the link object as a String, so CType converts the column's value to
        ' text here rather than keeping it numeric.
        prodLink.Price = CType(reader("Price"), String)


        Return prodLink
    End Function
End Class
End Namespace
