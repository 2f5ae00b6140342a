Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TeltaDex.Library.Category

Public Class CategoryTests

    ''' <summary>
    ''' Adds a valid category under fatherID, with a description built from the name, and returns
    ''' the new id. A father of -1 makes it a top-level category.
    ''' </summary>
    Private Shared Function NewCategory(ByVal name As String, ByVal fatherID As Integer, ByVal itemOrder As Integer) As Integer
        Return New CategoryController().AddCategory(New CategoryInfo With {.CategoryName = name, .CategoryFatherID = fatherID,
            .Description = name & " things", .ItemOrder = itemOrder, .IsValid = True})
    End Function

    <Fact>
    Public Sub CategoriesAreAddedReadUpdatedAndDeleted()
        Dim controller As New CategoryController()
        Dim topID As Integer = NewCategory("Apparel", -1, 1)
        Dim shoesID As Integer = NewCategory("Shoes", topID, 2)
        Dim bootsID As Integer = NewCategory("Boots", shoesID, 1)

        Dim shoes As CategoryInfo = CategoryController.GetCategory(shoesID)
        Assert.Equal("Shoes", shoes.CategoryName)
        Assert.Equal(topID, shoes.CategoryFatherID)
        ' The child list is a comma-joined string of every descendant id, not only direct
        ' children. For the top category it holds both Shoes and Boots, and a leaf gives an empty
        ' string.
        Assert.Equal(String.Format("{0},{1}", shoesID, bootsID), CategoryController.GetCategoryChildList(topID))
        Assert.Equal("", CategoryController.GetCategoryChildList(bootsID))
        ' Given a father id, GetCategoryList returns direct children only, so Apparel has one row
        ' (Shoes) even though Boots sits below it. Without an argument it lists every category,
        ' which includes at least the three added here.
        Dim children As DataTable = CategoryController.GetCategoryList(topID).Tables(0)
        Assert.Equal(1, children.Rows.Count)
        Assert.True(CategoryController.GetCategoryList().Tables(0).Rows.Count >= 3)
        ' The dictionary maps an id to its path of names, root first, joined by slashes.
        Assert.Equal("Apparel/Shoes/Boots", CategoryController.GetCategoryDictionary()(bootsID))
        ' The full name runs from the top down, each name after "> ".
        Assert.Equal("> Apparel　> Shoes　> Boots", CategoryController.GetCategoryFullName(bootsID))
        ' No product is filed under the top category, so the count is zero.
        Assert.Equal(0, CategoryController.GetNProductbyCategory(topID))

        shoes.CategoryName = "Footwear"
        controller.UpdateCategory(shoes)
        ' The quick update changes order and validity without reverting the rename made just
        ' before.
        controller.UpdateCategoryQuick(shoesID, 7, False)
        shoes = CategoryController.GetCategory(shoesID)
        Assert.Equal("Footwear", shoes.CategoryName)
        Assert.Equal(7, shoes.ItemOrder)
        Assert.False(shoes.IsValid)

        controller.DeleteCategory(bootsID)
        Assert.Null(CategoryController.GetCategory(bootsID))
    End Sub

    <Fact>
    Public Sub FatherMayNotBeTheCategoryItselfNorBelowIt()
        Dim controller As New CategoryController()
        Dim topID As Integer = NewCategory("Garden", -1, 1)
        Dim toolsID As Integer = NewCategory("Tools", topID, 1)
        Dim otherID As Integer = NewCategory("Kitchen", -1, 2)
        ' The first argument is the proposed father and the second is the category. A category may
        ' not be its own father or take a descendant as father (Tools lies below Garden), while an
        ' unrelated category or the root -1 is accepted.
        Assert.False(controller.IsValidCategoryFatherID(topID, topID))
        Assert.False(controller.IsValidCategoryFatherID(toolsID, topID))
        Assert.True(controller.IsValidCategoryFatherID(otherID, topID))
        Assert.True(controller.IsValidCategoryFatherID(-1, toolsID))
    End Sub

    <Fact>
    Public Sub MapPathLinksAncestorsAndWritesTheCurrentNodeAsLinkOrText()
        Dim topID As Integer = NewCategory("Books", -1, 1)
        Dim novelsID As Integer = NewCategory("Novels", topID, 1)
        ' Every map path starts with this root link to catID -1, and each link is preceded by a
        ' space.
        Dim root As String = " <a href=Categories.aspx?catID=-1>主类别</a>"
        Dim top As String = String.Format(" <a href=Categories.aspx?catID={0}>Books</a>", topID)
        Assert.Equal(root, CategoryController.GetCategoryMapPath(-1, True))
        Assert.Equal(root & top & String.Format(" <a href=Categories.aspx?catID={0}>Novels</a>", novelsID),
                     CategoryController.GetCategoryMapPath(novelsID, True))
        ' With False, the last node is written as plain text after a non-breaking-space entity
        ' instead of as a link. Ancestors stay links either way.
        Assert.Equal(root & top & "&nbspNovels", CategoryController.GetCategoryMapPath(novelsID, False))
    End Sub

    ''' <summary>
    ''' Removes the cached CategoryTable first so the tree is rebuilt from the categories the test
    ''' just added. The two ids arrive through the request query string.
    ''' </summary>
    Private Shared Function CachedTree(ByVal page As Page) As Object
        page.Cache.Remove("CategoryTable")
        Dim topID As Integer = CInt(page.Request("top"))
        Dim childID As Integer = CInt(page.Request("child"))
        ' In order, it checks: the child's name and father; the father of root -1, which is -1
        ' itself; the row count and the number of direct subcategories of top, both two; whether
        ' GetTreeTable returns the same cached object twice; and the name and father of an id that
        ' is not in the tree.
        Return New Object() {CategoryController.GetCategoryName(childID), CategoryController.GetCategoryFatherID(childID),
            CategoryController.GetCategoryFatherID(-1), CategoryController.GetSubCategoryTable(topID).Rows.Count,
            CategoryController.GetNSubCatbyCategory(topID), CategoryController.GetTreeTable() Is CategoryController.GetTreeTable(),
            CategoryController.GetCategoryName(-99), CategoryController.GetCategoryFatherID(-99)}
    End Function

    <Fact>
    Public Sub TheCachedTreeAnswersNamesFathersAndSubCategories()
        Dim topID As Integer = NewCategory("Music", -1, 1)
        Dim childID As Integer = NewCategory("Jazz", topID, 1)
        NewCategory("Blues", topID, 2)
        Dim answer As Object() = WebHost.Instance.Run(AddressOf CachedTree, String.Format("top={0}&child={1}", topID, childID))
        ' An id that is not in the tree has no name and father 0.
        Assert.Equal(New Object() {"Jazz", topID, -1, 2, 2, True, "", 0}, answer)
    End Sub

    ''' <summary>
    ''' Fills two drop-down lists from a freshly rebuilt tree. The first gets a leading All item
    ''' with value -1. The second passes an empty first text, so it gains no leading item, and True,
    ''' which limits it to top-level categories. It returns the first list's value=text pairs
    ''' followed by the second list's item count.
    ''' </summary>
    Private Shared Function FilledList(ByVal page As Page) As Object
        page.Cache.Remove("CategoryTable")
        Dim list As New DropDownList()
        CategoryTree.Instance.SetCategoryList(list, "All")
        Dim onlyTop As New DropDownList()
        CategoryTree.Instance.SetCategoryList(onlyTop, "", True)
        Dim texts As New List(Of String)
        For Each item As ListItem In list.Items
            texts.Add(item.Value & "=" & item.Text)
        Next
        texts.Add(onlyTop.Items.Count.ToString())
        Return texts.ToArray()
    End Function

    <Fact>
    Public Sub CategoryTreeFillsAListWithPathsUnderAnOptionalFirstItem()
        Dim topID As Integer = NewCategory("Toys", -1, 1)
        Dim subID As Integer = NewCategory("Kites", topID, 1)
        Dim texts As String() = WebHost.Instance.Run(AddressOf FilledList)
        Dim rows As DataRowCollection = CategoryController.GetCategoryList().Tables(0).Rows
        Dim topCount As Integer = rows.Cast(Of DataRow)().Count(Function(r) CInt(r("CategoryFatherID")) = -1)
        Assert.Equal("-1=All", texts(0))
        ' The length is one entry per category, plus the leading All item, plus the trailing count
        ' string.
        Assert.Equal(rows.Count + 2, texts.Length)
        Assert.Equal(topCount.ToString(), texts.Last())
        ' A subcategory is listed directly after its father, and its text is the path of names
        ' joined by " > ".
        Dim at As Integer = Array.IndexOf(texts, topID & "=Toys")
        Assert.Equal(subID & "=Toys > Kites", texts(at + 1))
    End Sub

End Class
