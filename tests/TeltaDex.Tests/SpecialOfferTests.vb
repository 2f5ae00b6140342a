Imports TeltaDex.Library.SpecialOffer

Public Class SpecialOfferTests

    <Fact>
    Public Sub OffersAreCreatedReadUpdatedAndDeleted()
        Dim controller As New SpecialOfferController()
        ' The count is read before creating because earlier tests leave their offers in the table,
        ' so the test can only check that one create adds exactly one.
        Dim count As Integer = controller.GetGetNSpecialOffer()
        Dim id As Integer = controller.CreateSpecialOffer("Spring sale")
        Assert.Equal(count + 1, controller.GetGetNSpecialOffer())
        Dim offer As SpecialOfferInfo = SpecialOfferController.GetSpecialOffer(id)
        ' Comparing two object arrays checks the title and the starting status in one assertion; a
        ' new offer is expected to start Available.
        Assert.Equal(New Object() {"Spring sale", SpecialOfferStatus.Available}, New Object() {offer.Title, offer.Status})

        controller.UpdateSpecialOffer(id, True, "Mother's day", True, New Date(2026, 3, 1), New Date(2026, 4, 30))
        controller.UpdateSpecialOfferPromo(id, "spring.png", "Don't wait", "All of March")
        controller.UpdateSpecailOfferType(id, CInt(ConditionType.Product), CInt(BonusType.Price))
        offer = SpecialOfferController.GetSpecialOffer(id)
        Assert.Equal(New Object() {"Mother's day", True, New Date(2026, 3, 1), New Date(2026, 4, 30), "Don't wait", ConditionType.Product, BonusType.Price},
                     New Object() {offer.Title, offer.IsDispalyShortPromo, offer.StartDate, offer.EndData, offer.ShortPromoText, offer.ConditionType, offer.BonusType})

        ' Dates given as Date.MinValue are left as they were; the typed form changes one type only.
        controller.UpdateSpecialOffer(id, False, "Spring", False, Date.MinValue, New Date(2026, 5, 31))
        ' The "c" form sets ConditionType to Amount, while BonusType keeps the Price set by the
        ' three-argument call above.
        controller.UpdateSpecailOfferType(id, "c", CInt(ConditionType.Amount))
        offer = SpecialOfferController.GetSpecialOffer(id)
        ' StartDate keeps 1 March from the earlier update, and EndData moves to 31 May.
        Assert.Equal(New Object() {New Date(2026, 3, 1), New Date(2026, 5, 31), False, ConditionType.Amount, BonusType.Price},
                     New Object() {offer.StartDate, offer.EndData, offer.IsValid, offer.ConditionType, offer.BonusType})

        ' A single call on an Available offer is expected to leave it Unavailable.
        controller.UpdateSpecialStatus(id)
        Assert.Equal(SpecialOfferStatus.Unavailable, SpecialOfferController.GetSpecialOffer(id).Status)
        controller.DeleteSpecialOffer(id)
        ' After a delete, the lookup is expected to give Nothing rather than throw.
        Assert.Null(SpecialOfferController.GetSpecialOffer(id))

        ' Each create hands its connection back, so ten offers need no ten more server connections.
        Const connections As String = "SELECT count(*) FROM pg_stat_activity WHERE datname = 'teltadex'"
        Dim before As Long = CLng(Sql.Execute(connections))
        For i As Integer = 1 To 10
            controller.CreateSpecialOffer("Offer " & i)
        Next
        ' Sql.Execute opens its own connection for each count, so both counts include one query
        ' connection. The bound allows four extra server connections, while leaking one per create
        ' would add ten.
        Assert.InRange(CLng(Sql.Execute(connections)), 0, before + 4)
    End Sub

    <Fact>
    Public Sub OfferListsFilterByStatusTopAndIds()
        Dim controller As New SpecialOfferController()
        Dim open As Integer = controller.CreateSpecialOffer("Open")
        Dim closed As Integer = controller.CreateSpecialOffer("Closed")
        controller.UpdateSpecialStatus(closed)
        ' Without arguments, the list includes offers of any status.
        Assert.Contains(SpecialOfferController.GetSpecialOfferList(), Function(o) o.OfferID = closed)
        Dim available As List(Of SpecialOfferInfo) = SpecialOfferController.GetSpecialOfferList(True)
        Assert.Contains(available, Function(o) o.OfferID = open)
        Assert.DoesNotContain(available, Function(o) o.OfferID = closed)
        ' The second argument caps the list. Exactly one row is expected because the open offer
        ' guarantees at least one available offer.
        Assert.Single(SpecialOfferController.GetSpecialOfferList(True, 1))
        ' The test expects each offer once, open before closed, even though open is named twice
        ' and one entry carries a non-numeric part.
        Assert.Equal({open, closed}, SpecialOfferController.GetSpecialOfferList({String.Format("{0},x", open), closed.ToString(), open.ToString()}).Select(Function(o) o.OfferID))
        ' When no entry gives an ID, the result is Nothing rather than an empty list.
        Assert.Null(SpecialOfferController.GetSpecialOfferList({"x", ""}))
    End Sub

    <Fact>
    Public Sub OfferProductsBonusPricesAndAmountsAreKept()
        Dim controller As New SpecialOfferController()
        Dim id As Integer = controller.CreateSpecialOffer("Bundle")
        ' The 20 set here is what price.Price reads back below.
        Dim productID As Integer = ProductTests.NewProduct("Kettle", -1, 20D)
        controller.AddSpecialOfferProducts(New SpecialOfferProductsInfo(id, productID, 0, "p", 0, 1))
        ' The update is matched on the same key values as the add. It is expected to change the
        ' quantity from 1 to 4 without adding a second line.
        controller.UpdateSpecailOfferProducts(New SpecialOfferProductsInfo(id, productID, 0, "p", 0, 4))
        Dim line As SpecialOfferProductsInfo = SpecialOfferController.GetSpecialOfferProductsList(id, "p", 0).Single()
        ' ProductName is expected to come from the product row, since the offer line was given
        ' only the ID.
        Assert.Equal(New Object() {productID, "Kettle", 4}, New Object() {line.ProductID, line.ProductName, line.Quantity})
        controller.DeleteSpecialOfferProducts(id, productID, 0, "p", 0)
        Assert.Empty(SpecialOfferController.GetSpecialOfferProductsList(id, "p", 0))

        controller.AddSpecailOffersBonusPrice(New SpecialOfferBonusPriceInfo With {.OfferID = id, .ProductID = productID, .AdjustPrice = 15D})
        controller.UpdateSpecailOffersBonusPrice(New SpecialOfferBonusPriceInfo With {.OfferID = id, .ProductID = productID, .BounsType = BonusType.Price, .AdjustPrice = 12D})
        Dim price As SpecialOfferBonusPriceInfo = controller.GetSpecialOfferBonusPriceList(id).Single()
        ' Name and Price come from the product. BounsType and AdjustPrice come from the update,
        ' which replaced the added 15.
        Assert.Equal(New Object() {"Kettle", 20D, BonusType.Price, 12D}, New Object() {price.ProductName, price.Price, price.BounsType, price.AdjustPrice})
        controller.DeleteSpecailOffersBonusPrice(id, productID)
        Assert.Empty(controller.GetSpecialOfferBonusPriceList(id))

        controller.SaveSpecailOffersAmount(New SpecialOfferAmountInfo With {.OfferID = id, .MinAmount = 100D, .MaxAomount = 200D, .DisCountType = DiscountType.Percent, .DiscountExceed = 10D, .Type = "a", .Type2 = 1})
        ' This save uses the same offer, Type and Type2 and omits DisCountType. The assertion
        ' expects Amount rather than the earlier Percent, so a save replaces every field instead
        ' of merging with the previous row.
        controller.SaveSpecailOffersAmount(New SpecialOfferAmountInfo With {.OfferID = id, .MinAmount = 150D, .MaxAomount = 300D, .DiscountExceed = 5D, .Type = "a", .Type2 = 1})
        Dim amount As SpecialOfferAmountInfo = controller.GetSpecialOfferAmount(id, "a", 1)
        Assert.Equal(New Object() {150D, 300D, DiscountType.Amount, 5D}, New Object() {amount.MinAmount, amount.MaxAomount, amount.DisCountType, amount.DiscountExceed})
        ' No row was saved with Type2 = 2, so Nothing is expected.
        Assert.Null(controller.GetSpecialOfferAmount(id, "a", 2))
    End Sub

    <Fact>
    Public Sub AvailableOffersAreFoundByAmountCategoryOrProduct()
        Dim controller As New SpecialOfferController()
        Dim open As Integer = controller.CreateSpecialOffer("Open")
        Dim closed As Integer = controller.CreateSpecialOffer("Closed")
        ' Both offers get the same amount range, category line and product line. Only their status
        ' differs, so every lookup below shows the status filter.
        For Each id As Integer In {open, closed}
            controller.SaveSpecailOffersAmount(New SpecialOfferAmountInfo With {.OfferID = id, .MinAmount = 7000D, .MaxAomount = 8000D, .Type = "", .Type2 = 0})
            controller.AddSpecialOfferProducts(New SpecialOfferProductsInfo(id, 0, 9100, "c", 0, 1))
            controller.AddSpecialOfferProducts(New SpecialOfferProductsInfo(id, 9200, 0, "p", 0, 1))
        Next
        controller.UpdateSpecialStatus(closed)
        ' 7500 lies within 7000–8000 and matches only the open offer; 8500 lies outside the range,
        ' giving an empty string.
        Assert.Equal(open.ToString(), SpecialOfferController.GetAvailableSpecialOfferString(7500D))
        Assert.Equal("", SpecialOfferController.GetAvailableSpecialOfferString(8500D))
        ' "C" finds the line saved with "c", so the type letter is expected to match without
        ' regard to case.
        Assert.Equal(open.ToString(), SpecialOfferController.GetAvailableSpecialOfferString(9100, "C"))
        Assert.Equal(open.ToString(), SpecialOfferController.GetAvailableSpecialOfferString(9200, "p"))
        ' 9200 was saved under "p", so looking it up under "c" finds nothing.
        Assert.Equal("", SpecialOfferController.GetAvailableSpecialOfferString(9200, "c"))
    End Sub

End Class
