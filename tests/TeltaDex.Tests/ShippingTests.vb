Imports TeltaDex.Library.Coupon
Imports TeltaDex.Library.Shipping

''' <summary>
''' Covers adding, reading, updating and deleting coupons through CouponController, and shipping
''' regions, methods, fee formulas and their region links through ShippingController.
''' </summary>
Public Class ShippingTests

    <Fact>
    Public Sub CouponsAreAddedUpdatedListedAndDeleted()
        Dim controller As New CouponController()
        Dim id As Integer = controller.AddCoupon(New CouponInfo With {.Coupon = "SAVE5", .Discount = 5D, .Amount = 50D, .CouponType = CouponType.Amount,
            .Times = 3, .StartDate = New Date(2026, 1, 1), .ExpireDate = New Date(2026, 12, 31), .Status = CouponStatus.Available, .WithSubCat = True})
        ' A second coupon with only code and dates, so a lookup by ID has another row to leave
        ' out.
        controller.AddCoupon(New CouponInfo With {.Coupon = "OTHER", .StartDate = New Date(2026, 1, 1), .ExpireDate = New Date(2026, 1, 1)})
        ' GetCoupon gives the one coupon asked for.
        Dim coupon As CouponInfo = controller.GetCoupon(id).Single()
        Assert.Equal(New Object() {"SAVE5", 5D, 3, New Date(2026, 12, 31), True}, New Object() {coupon.Coupon, coupon.Discount, coupon.Times, coupon.ExpireDate, coupon.WithSubCat})
        coupon.Status = CouponStatus.Used
        coupon.Discount = 7D
        coupon.ExpireDate = New Date(2027, 6, 30)
        ' Status, discount and expiry change together and are each read back below.
        controller.UpdateCoupon(coupon)
        coupon = controller.GetCoupon(id).Single()
        Assert.Equal(New Object() {CouponStatus.Used, 7D, New Date(2027, 6, 30)}, New Object() {coupon.Status, coupon.Discount, coupon.ExpireDate})
        controller.DeleteCoupon(id)
        ' GetCoupon still returns a collection for a deleted ID, just one without that coupon.
        Assert.DoesNotContain(controller.GetCoupon(id), Function(c) c.CouponID = id)
    End Sub

    <Fact>
    Public Sub RegionsAreAddedReadUpdatedAndDeleted()
        Dim controller As New ShippingController()
        Dim id As Integer = controller.AddShippingRegion(New ShippingRegionInfo With {.Name = "North", .RegionDescription = "cold", .IsValid = True})
        Assert.Equal("cold", controller.GetShippingRegion(id).RegionDescription)
        ' The full update replaces name and description; the quick update after it touches only
        ' IsValid, and both changes are expected to stick.
        controller.UpdateShippingRegion(New ShippingRegionInfo With {.ShippingRegionID = id, .Name = "Far north", .RegionDescription = "colder", .IsValid = True})
        controller.UpdateShippingRegionQuick(id, False)
        Dim region As ShippingRegionInfo = controller.GetShippingRegionList().Single(Function(r) r.ShippingRegionID = id)
        Assert.Equal(New Object() {"Far north", False}, New Object() {region.Name, region.IsValid})
        controller.DeleteShippingRegion(id)
        ' A deleted region reads back as Nothing.
        Assert.Null(controller.GetShippingRegion(id))
    End Sub

    <Fact>
    Public Sub MethodsKeepTheirRegionsAndPaymentsAndAreListedByRegion()
        Dim controller As New ShippingController()
        Dim method As New ShippingMethodInfo With {.ShippingMethodName = "Courier", .ShippingPrice = 8D, .ShippingMethodDescription = "fast",
            .IsValid = True, .ItemOrder = 1, .ShippingType = ShippingType.EMS, .ShippingRegionCollection = {"3", "15"}, .PaymentMethodCollection = {"7"}}
        ' The ID strings are joined with a comma before, between and after them, e.g. {"3","15"}
        ' gives ",3,15,".
        Assert.Equal(",3,15,", method.ShippingRegionIDs)
        Dim id As Integer = controller.AddShippingMethod(method)

        method = controller.GetShippingMethod(id)
        ' Stored as one string, the IDs read back split into the same array.
        Assert.Equal({"3", "15"}, method.ShippingRegionCollection)
        Assert.Equal({"7"}, method.PaymentMethodCollection)
        ' No ids at all read back as Nothing.
        Dim none As New ShippingMethodInfo With {.ShippingRegionCollection = {}, .PaymentMethodCollection = {}}
        Assert.Equal(New Object() {Nothing, Nothing}, New Object() {none.ShippingRegionCollection, none.PaymentMethodCollection})
        Assert.Equal(ShippingType.EMS, method.ShippingType)
        Assert.Contains(controller.GetShippingMethodList(15), Function(m) m.ShippingMethodID = id)
        ' A region matches only as a whole id: region 5 is not in ",3,15,".
        Assert.DoesNotContain(controller.GetShippingMethodList(5), Function(m) m.ShippingMethodID = id)
        Assert.Contains(controller.GetShippingMethodList(), Function(m) m.ShippingMethodID = id)

        method.ShippingMethodName = "Express courier"
        ' Replacing the regions with {"4"} and saving moves the method into region 4's list,
        ' checked below.
        method.ShippingRegionCollection = {"4"}
        controller.UpdateShippingMethod(method)
        ' Arguments are the method ID, the new item order and the valid flag.
        controller.UpdateShippingMethodQuick(id, 6, False)
        method = controller.GetShippingMethod(id)
        Assert.Equal(New Object() {"Express courier", 6, False}, New Object() {method.ShippingMethodName, method.ItemOrder, method.IsValid})
        Assert.Contains(controller.GetShippingMethodList(4), Function(m) m.ShippingMethodID = id)
        controller.DeleteShippingMethod(id)
        Assert.Null(controller.GetShippingMethod(id))
    End Sub

    <Fact>
    Public Sub FeeFormulasAreKeptAndLinkedToRegionsOfAMethod()
        Dim controller As New ShippingController()
        ' Same pattern as the other rows: a full update of both texts, then a quick update of
        ' IsValid alone.
        Dim id As Integer = controller.AddShippingExpressions(New ShippingExpressionsInfo With {.ExpressionsDescription = "by weight", .Expressions = "w*2", .IsValid = True})
        Assert.Equal("w*2", controller.GetShippingExpressions(id).Expressions)
        controller.UpdateShippingExpressions(New ShippingExpressionsInfo With {.ShippingExpressionsID = id, .ExpressionsDescription = "by kilo", .Expressions = "w*3", .IsValid = True})
        controller.UpdateShippingExpressionsQuick(id, False)
        Dim formula As ShippingExpressionsInfo = controller.GetShippingExpressionsList().Single(Function(e) e.ShippingExpressionsID = id)
        Assert.Equal(New Object() {"by kilo", "w*3", False}, New Object() {formula.ExpressionsDescription, formula.Expressions, formula.IsValid})

        ' Method ID 900 is used without adding such a method; each call links one region of it to
        ' the formula.
        controller.AddShippingRegionExpressions(900, 3, id)
        controller.AddShippingRegionExpressions(900, 5, id)
        Dim links As Dictionary(Of Integer, Integer) = controller.GetShippingRegionExpressionsList(900)
        ' The dictionary maps region ID to formula ID, and its keys come back in the order 3, 5.
        Assert.Equal({3, 5}, links.Keys)
        Assert.Equal(id, links(5))
        ' Deleting by method ID removes all of its region links at once, leaving an empty
        ' dictionary rather than Nothing.
        controller.DeleteShippingRegionExpressions(900)
        Assert.Empty(controller.GetShippingRegionExpressionsList(900))
        controller.DeleteShippingExpressions(id)
        Assert.Null(controller.GetShippingExpressions(id))
    End Sub

End Class
