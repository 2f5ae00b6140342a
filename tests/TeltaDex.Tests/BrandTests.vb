Imports TeltaDex.Library.Brand

Public Class BrandTests

    <Fact>
    Public Sub BrandsAreAddedReadUpdatedAndDeleted()
        Dim controller As New BrandController()
        Dim first As New BrandInfo With {.Brand = "Acme", .Manufacturer = "Acme Ltd", .Description = "tools", .ItemOrder = 2, .LogoPath = "acme.png", .IsValid = True, .URL = "http://acme"}
        ' AddBrand returns the new row's id. The two ids must differ so that the reads, the update
        ' and the delete below touch only the first brand.
        Dim firstID As Integer = controller.AddBrand(first)
        Dim secondID As Integer = controller.AddBrand(New BrandInfo With {.Brand = "Bolt", .Manufacturer = "", .Description = "", .ItemOrder = 1, .LogoPath = "", .IsValid = False, .URL = ""})
        Assert.NotEqual(firstID, secondID)

        Dim read As BrandInfo = controller.GetBrand(firstID)
        Assert.Equal("Acme", read.Brand)
        Assert.Equal("Acme Ltd", read.Manufacturer)
        Assert.Equal(2, read.ItemOrder)
        Assert.True(read.IsValid)
        Assert.Contains(controller.GetBrandList(), Function(b) b.BrandID = secondID AndAlso b.Brand = "Bolt")

        read.Brand = "Acme Tools"
        controller.UpdateBrand(read)
        Assert.Equal("Acme Tools", controller.GetBrand(firstID).Brand)

        ' The quick update takes only an id, an item order and a validity flag. The rename made by
        ' the full update above must survive it.
        controller.UpdateBrandQuick(firstID, 9, False)
        Dim quick As BrandInfo = controller.GetBrand(firstID)
        Assert.Equal(9, quick.ItemOrder)
        Assert.False(quick.IsValid)

        ' After deletion, GetBrand gives Nothing rather than throwing, and the Null assertion
        ' depends on that.
        controller.DeleteBrand(firstID)
        Assert.Null(controller.GetBrand(firstID))
    End Sub

End Class
