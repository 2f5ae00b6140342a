Imports TeltaDex.Library.Feature

Public Class FeatureTests

    <Fact>
    Public Sub FeatureGroupsAreAddedReadAndUpdated()
        Dim controller As New FeatureController()
        Dim groupID As Integer = controller.AddFeatureGroup(New FeatureGroupInfo With {.FeatureGroupName = "Men's sizes", .Description = "sizes", .ItemOrder = 3, .IsValid = True})
        Dim group As FeatureGroupInfo = controller.GetFeatureGroup(groupID)
        ' Text is read back as typed.
        Assert.Equal("Men's sizes", group.FeatureGroupName)
        Assert.Equal("Men's sizes", controller.GetFeatureGroupName(groupID))
        ' An unknown group id gives an empty name rather than an error.
        Assert.Equal("", controller.GetFeatureGroupName(-99))
        Assert.Contains(controller.GetFeatureGroupList(), Function(g) g.FeatureGroupID = groupID)

        group.FeatureGroupName = "Men's measures"
        controller.UpdataFeatureGroup(group)
        Assert.Equal("Men's measures", controller.GetFeatureGroup(groupID).FeatureGroupName)
        ' The quick update keeps the name and changes only order and validity.
        group.FeatureGroupName = "Ignored"
        group.ItemOrder = 8
        group.IsValid = False
        ' Passing True as the second argument chooses the quick update.
        controller.UpdataFeatureGroup(group, True)
        group = controller.GetFeatureGroup(groupID)
        Assert.Equal("Men's measures", group.FeatureGroupName)
        Assert.Equal(8, group.ItemOrder)
        Assert.False(group.IsValid)
    End Sub

    <Fact>
    Public Sub FeatureItemsAndTheirValuesAreAddedCountedAndUpdated()
        Dim controller As New FeatureController()
        ' Only the name is set. The second item likewise leaves data type, select type and search
        ' flag at their defaults.
        Dim groupID As Integer = controller.AddFeatureGroup(New FeatureGroupInfo With {.FeatureGroupName = "Screen"})
        Dim itemID As Integer = controller.AddFeaturItem(New FeatureItemInfo With {.FeatureGroupID = groupID, .FeatureName = "Diagonal",
            .DataType = 1, .Description = "inches", .SelectType = 2, .IsSearch = True, .IsValid = True, .ItemOrder = 1})
        controller.AddFeaturItem(New FeatureItemInfo With {.FeatureGroupID = groupID, .FeatureName = "Panel", .Description = "", .ItemOrder = 2})
        ' The quantity counts the items in a group, and an unknown group gives 0.
        Assert.Equal(2, controller.GetProductFeatureItemQuantity(groupID))
        Assert.Equal(0, controller.GetProductFeatureItemQuantity(-99))
        ' The items come back as Diagonal then Panel, which matches both their item order and
        ' their insertion order.
        Assert.Equal({"Diagonal", "Panel"}, controller.GetFeatureItemList(groupID).Select(Function(i) i.FeatureName))

        Dim item As FeatureItemInfo = controller.GetProductFeatureItem(itemID)
        Assert.Equal("inches", item.Description)
        Assert.True(item.IsSearch)
        item.FeatureName = "Screen's size"
        controller.UpdataFeatureItem(item)
        Assert.Equal("Screen's size", controller.GetProductFeatureItem(itemID).FeatureName)

        controller.AddProductFeaturSelect(itemID, "15'", True)
        controller.AddProductFeaturSelect(itemID, "17", False)
        Dim values As List(Of FeatureSelectInfo) = controller.GetProductSelectList(itemID)
        Assert.Equal({"15'", "17"}, values.Select(Function(v) v.FeatureValue))
        ' Index 1 is the value added second. The update replaces both its text and its validity.
        controller.UpdataProductFeatureSelect(values(1).FeatureSelectID, "19'", True)
        Assert.Equal("19'", controller.GetProductSelectList(itemID)(1).FeatureValue)
        Assert.True(controller.GetProductSelectList(itemID)(1).IsValid)
    End Sub

End Class
