Imports System.Web.UI
Imports TeltaDex.Common
Imports TeltaDex.Library.Category
Imports TeltaDex.Library.Product

''' <summary>
''' Covers ProductController's product rows, paged and sorted lists, showcase flags, extra
''' categories, descriptors, links, features and ratings, plus attribute collections, templates,
''' featured products and the cookie-held bookmark list.
''' </summary>
Public Class ProductTests

    Private Shared Function NewCategory(ByVal name As String, ByVal fatherID As Integer) As Integer
        ' The tests pass -1 as the father ID for a category with no parent.
        Return New CategoryController().AddCategory(New CategoryInfo With {.CategoryName = name, .CategoryFatherID = fatherID, .IsValid = True})
    End Function

    Friend Shared Function NewProduct(ByVal name As String, ByVal categoryID As Integer, ByVal price As Decimal, Optional ByVal itemOrder As Integer = 0) As Integer
        ' ListPrice is set one above Price and stock to 10, so only name, category, price and
        ' order vary between products.
        Dim id As Integer = ProductController.AddProduct(New ProductInfo With {.ProductCode = "C-" & name, .ProductName = name, .CategoryID = categoryID,
            .Description = name, .Unit = "pc", .Price = price, .ListPrice = price + 1, .StorageQty = 10, .IsValid = True})
        ' Clears the four showcase flags, keeps the product valid (the third flag is the one read
        ' back as IsValid in the test below) and sets the item order that list sorting uses.
        ProductController.UpdataProductQuick(id, False, False, True, False, False, itemOrder)
        Return id
    End Function

    <Fact>
    Public Sub ProductsAreAddedReadUpdatedAndDeletedWithTheirImages()
        Dim categoryID As Integer = NewCategory("Lamps", -1)
        Dim id As Integer = NewProduct("Desk lamp", categoryID, 19.5D)
        ' Two image rows with Type 0 and 1; @p1 fills ProductID in both.
        Sql.Execute("INSERT INTO nsf_ProductImage (ProductID, ImagePath, Type) VALUES (@p1, 'lamp.jpg', 0), (@p1, 'lamp-big.jpg', 1)", id)

        Dim product As ProductInfo = ProductController.GetProduct(id)
        Assert.Equal("Desk lamp", product.ProductName)
        Assert.Equal(19.5D, product.Price)
        Assert.Equal(categoryID, product.CategoryID)
        ' The product reports the Type 0 image, not the other one.
        Assert.Equal("lamp.jpg", product.ImagePath)
        Assert.Equal("lamp.jpg", ProductController.GetProductNormalImagePath(id))
        Assert.Equal(categoryID, ProductController.GetCategoryIDByProductID(id))

        product.ProductName = "Reading lamp"
        product.Weight = 1.25D
        ProductController.UpdateProduct(product)
        ' Every flag is on except the third, which makes the product invalid; GetProduct still
        ' returns an invalid product, as the asserts show.
        ProductController.UpdataProductQuick(id, True, True, False, True, True, 4)
        product = ProductController.GetProduct(id)
        Assert.Equal("Reading lamp", product.ProductName)
        Assert.True(product.IsSpecialOffer AndAlso product.IsSellWell AndAlso product.IsNewArrival AndAlso product.IsCommend)
        Assert.False(product.IsValid)
        Assert.Equal(4, product.ItemOrder)

        ProductController.DeleteProduct(id)
        ' After deletion the lookups fall back to Nothing, an empty image path and category 0
        ' rather than throwing.
        Assert.Null(ProductController.GetProduct(id))
        Assert.Equal("", ProductController.GetProductNormalImagePath(id))
        Assert.Equal(0, ProductController.GetCategoryIDByProductID(id))
    End Sub

    <Fact>
    Public Sub ProductListsPageCountAndSort()
        Dim topID As Integer = NewCategory("Pens", -1)
        Dim subID As Integer = NewCategory("Fountain pens", topID)
        ' Item orders 3, 1, 2 and prices 1, 5, 50 are chosen so the sorts below give different
        ' orders; Biro sits in the top category, the others in its subcategory.
        Dim cheap As Integer = NewProduct("Biro", topID, 1D, 3)
        Dim mid As Integer = NewProduct("Quill", subID, 5D, 1)
        Dim dear As Integer = NewProduct("Nib", subID, 50D, 2)
        Dim where As String = String.Format("ProductID IN ({0},{1},{2})", cheap, mid, dear)

        ' The expected order follows ItemOrder from highest to lowest: Biro (3), Nib (2), Quill
        ' (1).
        Assert.Equal({cheap, dear, mid}, ProductController.GetProductList(where).Select(Function(p) p.ProductID))
        Dim total As Integer = 0
        ' With both paging arguments 2, the result is only the third row of that order, Quill, and
        ' the count of all matching rows, 3, is written back.
        Assert.Equal({mid}, ProductController.GetProductList(2, 2, total, where).Select(Function(p) p.ProductID))
        Assert.Equal(3, total)
        Dim untouched As Integer = -2
        ProductController.GetProductList(1, 1, untouched, where)
        ' The sentinel -2 shows that this call, with both paging arguments 1, leaves the count
        ' argument as it was.
        Assert.Equal(-2, untouched)

        ' Listing the top category also returns the subcategory's products, so every sort sees all
        ' three.
        Dim byCategory = Function(sort As ProductController.ProductSortType) ProductController.GetProductList(10, 1, total, topID, sort).Select(Function(p) p.ProductID)
        Assert.Equal({mid, dear, cheap}, byCategory(ProductController.ProductSortType.ascProductID))
        Assert.Equal({cheap, dear, mid}, byCategory(ProductController.ProductSortType.descTime))
        ' Prices 1, 5, 50 ascending give Biro, Quill, Nib; the descending sort reverses them.
        Assert.Equal({cheap, mid, dear}, byCategory(ProductController.ProductSortType.ascPrice))
        Assert.Equal({dear, mid, cheap}, byCategory(ProductController.ProductSortType.descPrice))
        ' The descSale sort yields Nothing rather than a list, so callers have to check before
        ' enumerating.
        Assert.Null(ProductController.GetProductList(10, 1, total, topID, ProductController.ProductSortType.descSale))
        Assert.Equal({mid, dear}, ProductController.GetProductList(10, 1, total, subID).Select(Function(p) p.ProductID))
        ' The extra condition narrows the category list to Biro, and the count drops to 1 with it.
        Assert.Equal({cheap}, ProductController.GetProductList(10, 1, total, topID, "Price < 2").Select(Function(p) p.ProductID))
        Assert.Equal(1, total)

        ' IDs are comma-joined in creation order and include the subcategory's products; an empty
        ' category gives an empty string.
        Assert.Equal(String.Format("{0},{1},{2}", cheap, mid, dear), ProductController.GetProductIDStringByCategoryID(topID))
        Assert.Equal("", ProductController.GetProductIDStringByCategoryID(NewCategory("Empty", -1)))
    End Sub

    <Fact>
    Public Sub ShowcaseListsHoldTheValidFlaggedProductsOfTheCategory()
        Dim categoryID As Integer = NewCategory("Showcase", -1)
        ' Plain is valid with no flags, Flagged has every flag, Hidden has every flag but is not
        ' valid, so each showcase list must pick out only Flagged.
        Dim plain As Integer = NewProduct("Plain", categoryID, 1D)
        Dim flagged As Integer = NewProduct("Flagged", categoryID, 1D)
        Dim hidden As Integer = NewProduct("Hidden", categoryID, 1D)
        ProductController.UpdataProductQuick(flagged, True, True, True, True, True, 0)
        ProductController.UpdataProductQuick(hidden, True, True, False, True, True, 0)
        For Each list As List(Of ProductInfo) In {ProductController.GetSellWellProductList(categoryID), ProductController.GetNewArrivalProductList(categoryID),
                                                  ProductController.GetSpecialOfferProductList(categoryID), ProductController.GetCommendProductList(categoryID)}
            Assert.Equal({flagged}, list.Select(Function(p) p.ProductID))
        Next
        ' With the first, fourth and fifth flags cleared, Flagged stays in the sell-well list but
        ' leaves the special-offer list.
        ProductController.UpdataProductQuick(flagged, False, True, True, False, False, 0)
        Assert.Single(ProductController.GetSellWellProductList(categoryID))
        Assert.Empty(ProductController.GetSpecialOfferProductList(categoryID))
    End Sub

    <Fact>
    Public Sub ProductCategoriesDescriptorsAndLinksAreKept()
        Dim homeID As Integer = NewCategory("Home", -1)
        Dim giftID As Integer = NewCategory("Gifts", -1)
        Dim id As Integer = NewProduct("Vase", homeID, 30D)
        Dim other As Integer = NewProduct("Bowl", homeID, 12D)
        ' The product ID is passed as a string; the link adds Gifts as an extra category beside
        ' the product's own Home category.
        ProductController.AddProductCategory(id.ToString(), giftID)
        ' Only the extra category is listed, not the product's own one.
        Assert.Equal({giftID}, ProductController.GetProductCategoryList(id))
        Assert.Equal(id.ToString(), ProductController.GetProductIDStringByCategoryID(giftID))
        ' Both the gift category's ID string and its product count see the product through the
        ' extra link alone.
        Assert.Equal(1, CategoryController.GetNProductbyCategory(giftID))
        ProductController.DeleteProductCategory(id.ToString(), giftID)
        Assert.Empty(ProductController.GetProductCategoryList(id))

        Dim descriptorID As Integer = ProductController.AddProductDescriptor(New ProductDescriptorInfo With {.ProductID = id, .Title = "Care",
            .Descriptor = "Hand wash", .ItemOrder = 1, .IsValid = True})
        ' The update object sets no Title, yet Title is still expected to read "Care" afterwards.
        ProductController.UpdateProductDescriptor(New ProductDescriptorInfo With {.DescriptorID = descriptorID, .Descriptor = "Dishwasher safe", .IsBulletedList = True, .IsValid = True})
        Dim descriptor As ProductDescriptorInfo = ProductController.GetDescriptorList(id).Single()
        Assert.Equal("Care", descriptor.Title)
        Assert.Equal("Dishwasher safe", descriptor.Descriptor)
        Assert.True(descriptor.IsBulletedList)
        ProductController.DeleteProductDescriptor(descriptorID)
        Assert.Empty(ProductController.GetDescriptorList(id))

        Dim linkID As Integer = ProductController.AddProductLinks(New ProductLiksInfo With {.ProductAID = id, .ProductBID = other, .LinkType = 1})
        ' Changes only the link type, from 1 to 2.
        ProductController.UpdateProductLinks(linkID, 2)
        Dim link As ProductLiksInfo = ProductController.GetProductLinksList(id).Single()
        ' The link read from product A reports product B's ID, name and price; CDec makes the
        ' price a Decimal so it equals 12D inside the object array.
        Assert.Equal(New Object() {linkID, 2, other, "Bowl", 12D}, New Object() {link.ProductLinksID, link.LinkType, link.ProductID, link.ProductName, CDec(link.Price)})
        ProductController.DeleteProductLinks(linkID)
        Assert.Empty(ProductController.GetProductLinksList(id))
    End Sub

    <Fact>
    Public Sub FeaturesAndRatingComeFromTheShopsData()
        Dim id As Integer = NewProduct("Phone", NewCategory("Phones", -1), 100D)
        Dim features As New Feature.FeatureController()
        Dim groupID As Integer = features.AddFeatureGroup(New Feature.FeatureGroupInfo With {.FeatureGroupName = "Phone"})
        Dim colourID As Integer = features.AddFeaturItem(New Feature.FeatureItemInfo With {.FeatureGroupID = groupID, .FeatureName = "Colour", .Description = ""})
        ' Columns are filled by position: product ID, feature item ID, then the value.
        Sql.Execute("INSERT INTO nsf_ProductFeature VALUES (@p1, @p2, 'Black')", id, colourID)
        Dim feature As ProductFeatureInfo = ProductController.GetProductFeatureList(id).Single()
        Assert.Equal({"Colour", "Black"}, {feature.Name, feature.Value})

        ' A product without reviews gives a rating object with a count of 0 rather than no rating
        ' at all.
        Assert.Equal(0, ProductController.GetProductRating(id).RatingQty)
        ' Two reviews rated 4 and 5, one of them recommending, give an average of 4.5, a count of
        ' 2 and one recommendation.
        Sql.Execute("INSERT INTO nsf_ProductReview (ProductID, Rating, IsRecommend) VALUES (@p1, 4, true), (@p1, 5, false)", id)
        Dim rating As ProductRatingInfo = ProductController.GetProductRating(id)
        Assert.Equal(New Object() {4.5D, 2, 1}, New Object() {rating.Rating, rating.RatingQty, rating.RecommendQty})
    End Sub

    <Fact>
    Public Sub AttributesAreSortedWrittenAsXmlAndStoredWithTheProduct()
        Dim attributes As New ProductAttributeCollection()
        attributes.Add(New ProductAttributeInfo With {.Name = "Size", .SelectionList = "S,M,L", .ItemOrder = 2})
        attributes.Insert(0, New ProductAttributeInfo With {.Name = "Colour", .SelectionList = "Red", .ItemOrder = 3})
        Dim gone As New ProductAttributeInfo With {.Name = "Gone", .ItemOrder = 1}
        attributes.Add(gone)
        attributes.Add(New ProductAttributeInfo With {.Name = "Gone too", .ItemOrder = 0})
        ' The list is Colour, Size, Gone, Gone too at this point, so RemoveAt(3) drops Gone too
        ' and Remove then drops Gone by reference.
        attributes.RemoveAt(3)
        attributes.Remove(gone)
        ' Sort orders by ascending ItemOrder, so Size (2) comes before Colour (3), and ToString
        ' writes one "<b>name</b>: list<br>" entry each.
        attributes.Sort()
        Assert.Equal("<b>Size</b>: S,M,L<br><b>Colour</b>: Red<br>", attributes.ToString())
        ' XML written by ToXML reads back through Utility.XmlToObject into a collection that
        ' prints the same.
        Dim readBack = CType(Utility.XmlToObject(GetType(ProductAttributeCollection), attributes.ToXML()), ProductAttributeCollection)
        Assert.Equal(attributes.ToString(), readBack.ToString())

        Dim id As Integer = NewProduct("Shirt", -1, 9D)
        ' A product has options only once an attribute collection is stored, and the stored
        ' AttributeXML is exactly ToXML's output.
        Assert.False(ProductController.HasProductOption(id))
        ProductController.UpdateProductAttributes(id, attributes)
        Assert.True(ProductController.HasProductOption(id))
        Assert.Equal(attributes.ToXML(), ProductController.GetProduct(id).AttributeXML)

        Dim red As New ProductAttributeSelection With {.Value = "Red", .PriceAdjustment = 2D, .ItemOrder = 2}
        ' The currency format "c" depends on the current culture, so the expected text is built
        ' with the same format instead of a fixed symbol.
        Assert.Equal("Red +" & 2D.ToString("c"), red.FormattedValue)
        ' Without a price adjustment the value is shown alone, with no " +".
        Assert.Equal("Blue", New ProductAttributeSelection With {.Value = "Blue"}.FormattedValue)
        ' CompareTo orders selections by ItemOrder, so 2 against 5 is negative.
        Assert.True(red.CompareTo(New ProductAttributeSelection With {.ItemOrder = 5}) < 0)
    End Sub

    <Fact>
    Public Sub AttributeTemplatesAreAddedReadUpdatedAndDeleted()
        Dim controller As New ProductAttributeTemplateController()
        Dim options As New ProductAttributeCollection()
        options.Add(New ProductAttributeInfo With {.Name = "Size", .SelectionList = "S,M"})
        ' SelectionList holds a whole attribute collection as XML, and DisplaySelectionList reads
        ' back the selection list inside it, "S,M".
        Dim id As Integer = controller.AddProductAttributeTemplate(New ProductAttributeTemplateInfo With {.AttributeName = "Sizes",
            .SelectionList = options.ToXML(), .Description = "shirt sizes", .AttributeType = ProductAttributeType.RadioButton})
        Dim template As ProductAttributeTemplateInfo = controller.GetProductAttributeTemplate(id)
        Assert.Equal(ProductAttributeType.RadioButton, template.AttributeType)
        Assert.Equal("S,M", template.DisplaySelectionList)
        template.AttributeName = "Shirt sizes"
        controller.UpdateProductAttributeTemplate(template)
        Assert.Contains(controller.GetProductAttributeTemplateList(), Function(t) t.ProductAttributeID = id AndAlso t.AttributeName = "Shirt sizes")
        controller.DeleteProductAttributeTemplate(id)
        Assert.DoesNotContain(controller.GetProductAttributeTemplateList(), Function(t) t.ProductAttributeID = id)
    End Sub

    <Fact>
    Public Sub FeaturedProductsAreListedForTheirCategory()
        Dim controller As New FeatureProductController()
        Dim categoryID As Integer = NewCategory("Featured", -1)
        ' The product lies in category -1 yet is featured in another category, so featuring does
        ' not follow the product's own category.
        Dim id As Integer = NewProduct("Star", -1, 3D)
        controller.AddFeatureProduct(New FeatureProductInfo With {.ProductID = id, .CategoryID = categoryID, .ItemOrder = 1, .IsValid = True})
        Dim featured As FeatureProductInfo = controller.GetFeatureProductList(categoryID).Single()
        Assert.Equal(New Object() {id, categoryID, "Star", True}, New Object() {featured.ProductID, featured.CategoryID, featured.ProductName, featured.IsValid})
        ' ProductController's list for the same category returns product rows that carry the
        ' price.
        Assert.Equal(3D, ProductController.GetFeatureProductList(categoryID).Single().Price)

        ' Arguments are the feature row's ID, the new item order and the valid flag; the row is
        ' still listed while not valid.
        controller.UpdateFeatureProduct(featured.ID, 6, False)
        featured = controller.GetFeatureProductList(categoryID).Single()
        Assert.Equal(6, featured.ItemOrder)
        Assert.False(featured.IsValid)
        controller.DeleteFeatureProduct(featured.ID)
        Assert.Empty(controller.GetFeatureProductList(categoryID))
    End Sub

    ''' <summary>
    ''' Each call is one request: the step changes the bookmarks, then the current items are
    ''' returned as id=name pairs joined by ";".
    ''' </summary>
    Private Shared Function Bookmarks(ByVal page As Page) As Object
        Dim controller As New ProductBookmarkController()
        Select Case page.Request("step")
            Case "add"
                controller.Add(CInt(page.Request("id")), page.Request("name"))
            Case "remove"
                ' Remove always targets id 42, the first bookmark the test adds.
                controller.Remove(42)
            Case "clear"
                controller.Clear()
            Case "empty"
                ' Writes a raw "productBookmark" cookie with one entry under key 9, set on the
                ' request so GetItems in this same request reads it.
                Dim cookie As New System.Web.HttpCookie("productBookmark")
                cookie.Values("9") = page.Request("value")
                page.Request.Cookies.Set(cookie)
        End Select
        Dim items As Dictionary(Of Integer, String) = controller.GetItems()
        ' "none" keeps a missing list (Nothing) apart from an empty one, which prints as an empty
        ' string.
        Return If(items Is Nothing, "none", String.Join(";", items.Select(Function(i) i.Key & "=" & i.Value)))
    End Function

    <Fact>
    Public Sub BookmarksLiveInTheCookieAcrossRequests()
        Dim host As WebHost = WebHost.Instance
        ' The shared host carries the cookie from one Run to the next; before any add there is no
        ' list at all.
        Assert.Equal("none", host.Run(AddressOf Bookmarks, "step=list"))
        host.Run(AddressOf Bookmarks, "step=add&id=42&name=Mug")
        ' Items come back in the order they were added.
        Assert.Equal("42=Mug;7=Cup", host.Run(AddressOf Bookmarks, "step=add&id=7&name=Cup"))
        ' Adding an ID already held changes nothing, so no duplicate appears.
        Assert.Equal("42=Mug;7=Cup", host.Run(AddressOf Bookmarks, "step=add&id=7&name=Cup"))
        Assert.Equal("7=Cup", host.Run(AddressOf Bookmarks, "step=remove"))
        Assert.Equal("7=Cup", host.Run(AddressOf Bookmarks, "step=list"))
        ' Clear leaves an empty list, not a missing one, so the list prints "" rather than "none".
        Assert.Equal("", host.Run(AddressOf Bookmarks, "step=clear"))
        Assert.Equal("", host.Run(AddressOf Bookmarks, "step=list"))
        ' A name may hold the cookie's own separators.
        host.Run(AddressOf Bookmarks, "step=add&id=5&name=" & Uri.EscapeDataString("Tea & cake = 2|3"))
        Assert.Equal("5=Tea & cake = 2|3", host.Run(AddressOf Bookmarks, "step=list"))
        ' An empty or malformed entry in the cookie reads as no bookmarks at all.
        Assert.Equal("none", host.Run(AddressOf Bookmarks, "step=empty&value="))
        Assert.Equal("none", host.Run(AddressOf Bookmarks, "step=empty&value=x"))
    End Sub

End Class
