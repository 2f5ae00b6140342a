Imports System.Web.UI
Imports TeltaDex.Library.Ad
Imports TeltaDex.Library.Currency
Imports TeltaDex.Library.SpeedBar

Public Class CatalogueTests

    <Fact>
    Public Sub CurrenciesAreAddedReadUpdatedAndDeleted()
        Dim controller As New CurrencyController()
        Dim id As Integer = controller.AddCurrency(New CurrencyInfo With {.Code = "EUR", .Description = "Euro"})
        Assert.Equal("Euro", controller.GetCurrencyInfo(id).Description)
        controller.UpdateCurrency(New CurrencyInfo With {.CurrencyID = id, .Code = "EUR", .Description = "European euro"})
        Assert.Contains(controller.GetCurrencyList(), Function(c) c.CurrencyID = id AndAlso c.Description = "European euro")
        controller.DeleteCurrency(id)
        Assert.DoesNotContain(controller.GetCurrencyList(), Function(c) c.CurrencyID = id)
    End Sub

    <Fact>
    Public Sub AdsAreListedForTheirPageAndPlacement()
        Dim controller As New AdController()
        Dim expire As New Date(2030, 1, 31)
        ' This ad and the next share a page but not a placement, so listing placement 2 must
        ' return this id alone.
        Dim id As Integer = controller.AddAd(New AdInfo With {.PageName = "home.aspx", .Placement = 2, .AdText = "Sale", .DateExpire = expire, .IsValid = True})
        controller.AddAd(New AdInfo With {.PageName = "home.aspx", .Placement = 1, .AdText = "Other", .DateExpire = expire})
        Dim ads As List(Of AdInfo) = AdController.GetAdList("home.aspx", 2)
        Assert.Equal({id}, ads.Select(Function(a) a.AdID))
        Assert.Equal(expire, ads(0).DateExpire)

        ' The update passes no PageName, yet the page name reads back unchanged. So UpdateAD
        ' writes only the text, expiry and validity.
        controller.UpdateAD(New AdInfo With {.AdID = id, .AdText = "Big sale", .DateExpire = expire, .IsValid = False})
        Dim ad As AdInfo = controller.GetAdInfo(id)
        Assert.Equal("Big sale", ad.AdText)
        Assert.Equal("home.aspx", ad.PageName)
        Assert.False(ad.IsValid)
        controller.DeleteAD(id)
        ' Once the only placement-2 ad is deleted, the list comes back empty rather than Nothing.
        Assert.Empty(AdController.GetAdList("home.aspx", 2))
    End Sub

    <Fact>
    Public Sub SpeedBarsAreAddedReadUpdatedAndDeleted()
        Dim controller As New SpeedBarController()
        Dim id As Integer = controller.AddSpeedBar(New SpeedBarInfo With {.Title = "Home", .URL = "/", .ToolTip = "start", .ItemOrder = 1, .IsValid = True, .CSS = "bar"})
        Dim bar As SpeedBarInfo = controller.GetSpeedBar(id)
        Assert.Equal("start", bar.ToolTip)
        Assert.Equal("bar", bar.CSS)
        bar.Title = "Start"
        controller.UpdateSpeedBar(bar)
        ' The quick update runs after the full update. Both are checked after a single reread, so
        ' the quick update must not undo the title change.
        controller.UpdateSpeedBarQuick(id, 5, False)
        bar = controller.GetSpeedBar(id)
        Assert.Equal("Start", bar.Title)
        Assert.Equal(5, bar.ItemOrder)
        Assert.False(bar.IsValid)
        controller.DeleteSpeedBar(id)
        Assert.Null(controller.GetSpeedBar(id))
    End Sub

    ''' <summary>
    ''' It is called through WebHost.Instance.Run, which hands it a page, although this function
    ''' does not use that page. It returns two flags: whether a reread gave the same cached list
    ''' without the new bar, and whether the bar shows up once the cache is cleared.
    ''' </summary>
    Private Shared Function CachedBars(ByVal page As Page) As Object
        Dim controller As New SpeedBarController()
        ' Clearing first forces the next call to load fresh, so first holds the list as it stood
        ' before the new bar was added.
        controller.ClearSpeedbarCache()
        Dim first As List(Of SpeedBarInfo) = SpeedBarController.GetSpeedBarList()
        Dim id As Integer = controller.AddSpeedBar(New SpeedBarInfo With {.Title = "Late", .URL = "", .ToolTip = "", .CSS = ""})
        ' This is True only if the second call returns the very same list object and that list
        ' still lacks the new bar, which shows that adding a bar did not refresh the cache.
        Dim cached As Boolean = SpeedBarController.GetSpeedBarList() Is first AndAlso Not first.Exists(Function(b) b.BarID = id)
        controller.ClearSpeedbarCache()
        ' After clearing, a fresh load must include the bar. The test expects the pair of flags to
        ' be True and True.
        Return New Object() {cached, SpeedBarController.GetSpeedBarList().Exists(Function(b) b.BarID = id)}
    End Function

    <Fact>
    Public Sub SpeedBarListIsCachedUntilTheCacheIsCleared()
        Assert.Equal(New Object() {True, True}, WebHost.Instance.Run(AddressOf CachedBars))
    End Sub

End Class
