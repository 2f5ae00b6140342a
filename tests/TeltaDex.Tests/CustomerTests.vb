Imports System.Web.UI
Imports TeltaDex.Common
Imports TeltaDex.Library.Address
Imports TeltaDex.Library.Tracker
Imports TeltaDex.Library.WantBuy

Public Class CustomerTests

    ''' <summary>
    ''' Adds the address, then finds it by taking the last of the user's addresses with this first
    ''' name. The id is read from the stored list, not taken from AddAddress.
    ''' </summary>
    Private Shared Function NewAddress(ByVal user As String, ByVal first As String, ByVal isDefault As Boolean) As AddressInfo
        Dim address As New AddressInfo With {.UserName = user, .FirstName = first, .Address1 = "1 Main St", .City = "Lyon", .Province = "Rhone",
            .Zip = "69001", .Country = "FR", .Area = "Centre", .Phone = "123", .IsDefault = isDefault}
        Dim controller As New AddressController()
        controller.AddAddress(address)
        Return controller.GetAddressList(user).Last(Function(a) a.FirstName = first)
    End Function

    <Fact>
    Public Sub AddressBookKeepsOneDefaultAddress()
        Dim controller As New AddressController()
        Dim home As AddressInfo = NewAddress("cara", "Home", True)
        ' Adding a second default for the same user leaves only the newer address as default. The
        ' third call, for a different user, must not affect this user's flags.
        Dim work As AddressInfo = NewAddress("cara", "Work", True)
        NewAddress("dan", "Other", True)
        Assert.Equal({"Work"}, controller.GetAddressList("cara").Where(Function(a) a.IsDefault).Select(Function(a) a.FirstName))
        ' Making Home the default clears the flag on the user's other addresses only; the other
        ' user's sole address stays default.
        controller.SetDefaultAddress(home.AddressID, "cara")
        Assert.True(controller.GetAddress(home.AddressID).IsDefault)
        Assert.False(controller.GetAddress(work.AddressID).IsDefault)
        Assert.True(controller.GetAddressList("dan").Single().IsDefault)

        work.Address2 = "Floor 2"
        work.IsDefault = False
        controller.UpdateAddress(work)
        Assert.Equal("Floor 2", controller.GetAddress(work.AddressID).Address2)
        ' After deleting Work, the user is left with a single address, Home.
        controller.DeleteAddress(work.AddressID)
        Assert.Null(controller.GetAddress(work.AddressID))
        Assert.Single(controller.GetAddressList("cara"))
    End Sub

    <Fact>
    Public Sub AddressesPrintAsTextAndHtml()
        ' Address2 is left unset at first, so ToString omits that line.
        Dim address As New AddressInfo With {.FirstName = "Ann", .LastName = "Lee", .Address1 = "1 <Main> St", .City = "Lyon", .Province = "Rhone",
            .Zip = "69001", .Country = "FR", .Area = "Centre", .MobilePhone = "555"}
        ' ToString joins the name, the street and a city line of City, Province, two spaces, Zip
        ' and Country, with CR LF between lines. Angle brackets are kept as typed.
        Assert.Equal("Ann Lee" & vbCrLf & "1 <Main> St" & vbCrLf & "Lyon, Rhone  69001 FR", address.ToString())
        address.Address2 = "Floor 2"
        Assert.Equal("Ann Lee" & vbCrLf & "1 <Main> St" & vbCrLf & "Floor 2" & vbCrLf & "Lyon, Rhone  69001 FR", address.ToString())
        ' The HTML table escapes the angle brackets in the street. It lists the region as
        ' Province,City,Area and shows the mobile phone, but the country does not appear.
        Assert.Equal("<table><tr><td>姓名:<b>Ann Lee</b></td></tr><tr><td>地址:1 &lt;Main&gt; St </td></tr><tr><td>地址2:Floor 2</td></tr>" &
                     "<tr><td>邮政编码:69001</td></tr><tr><td>地区:Rhone,Lyon,Centre</td></tr><tr><td>手机:555</td></tr></table>", address.ToHtmlString())
    End Sub

    <Fact>
    Public Sub AreasAreListedAsIdAndNamePairs()
        ' Seeds one province, two cities and one area directly with SQL.
        Sql.Execute("INSERT INTO nsf_province VALUES ('p1', 'Guangdong'); INSERT INTO nsf_city VALUES ('c1', 'Guangzhou', 'p1'), ('c2', 'Shenzhen', 'p1');" &
                    "INSERT INTO nsf_Area VALUES ('a1', 'Tianhe', 'c1')")
        Dim controller As New AreaController()
        Using provinces As IDataReader = controller.GetProvinceList()
            Assert.True(provinces.Read())
            Assert.Equal("Guangdong", provinces("Province"))
        End Using
        ' City and area strings are id|name pairs joined by commas. A city with no areas, or an
        ' unknown id, gives an empty string.
        Assert.Equal("c1|Guangzhou,c2|Shenzhen", controller.GetCityString("p1"))
        Assert.Equal("a1|Tianhe", controller.GetAreaString("c1"))
        Assert.Equal("", controller.GetAreaString("c2"))
        Assert.Equal("", controller.GetCityString(" "))
    End Sub

    <Fact>
    Public Sub WantBuyRequestsAreAddedUpdatedListedAndDeleted()
        ' The controller is the shared Instance rather than a new object.
        Dim controller As WantBuyController = WantBuyController.Instance
        ' The last argument is stored as AddressID, as the read after the update shows.
        Dim id As Integer = controller.AddWantBuy("eve", "Camera", "http://cam", WantBuyType.代购, "black", "soon", 3)
        Dim other As Integer = controller.AddWantBuy("eve", "Lens", "", WantBuyType.拍购, "", "", 3)
        Dim request As WantBuyInfo = controller.GetWantBuy(id)
        Assert.Equal(New Object() {"Camera", WantBuyType.代购, "eve", TeltaDex.Library.Order.OrderStatus.Created}, New Object() {request.ProductName, request.Type, request.UserName, request.OrderStatus})
        ' The request number is an eighteen-digit string.
        Assert.Matches("^[0-9]{18}$", request.WantBuyNumber)

        ' Both updates return an empty string on success.
        Assert.Equal("", controller.UpdateWantBuy(id, "Camera body", "http://cam", WantBuyType.拍购, "black", "now", 4))
        Assert.Equal("", controller.UpdateWantBuyOrderStatus(id, TeltaDex.Library.Order.OrderStatus.Shipped))
        request = controller.GetWantBuy(id)
        Assert.Equal(New Object() {"Camera body", WantBuyType.拍购, 4, TeltaDex.Library.Order.OrderStatus.Shipped}, New Object() {request.ProductName, request.Type, request.AddressID, request.OrderStatus})

        Assert.Equal(2, controller.GetWantBuyListNumber("UserName='eve'"))
        Assert.Equal({other}, controller.GetWantBuyList(1, 1, "UserName='eve'").Select(Function(w) w.WantBuyID))
        Assert.Equal({id, other}, controller.GetWantBuyList(10, 1, "UserName='eve'", False).Select(Function(w) w.WantBuyID))
        controller.DeleteWantBuy(id)
        Assert.Null(controller.GetWantBuy(id))
        Assert.Equal("代购单", controller.GetChineseWantBuyType(WantBuyType.代购))
        Assert.Equal("拍购单", controller.GetChineseWantBuyType(WantBuyType.拍购))
    End Sub

    ''' <summary>
    ''' Runs inside a hosted request that carries a product query value and a signed-in user. It
    ''' records four behaviours through different Add overloads and returns the session id so the
    ''' test can find the rows.
    ''' </summary>
    Private Shared Function TrackVisit(ByVal page As Page) As Object
        TrackerController.Add(BehaviorType.ViewProduct, page.Request("product"))
        TrackerController.Add(BehaviorType.Search, 7, "", "lamp")
        TrackerController.Add(BehaviorType.ViewCategory, 8)
        ' With no category given, the stored CategoryID is 0, as the later check for 8 then 0
        ' shows.
        TrackerController.Add(BehaviorType.ViewCategory)
        Return page.Session.SessionID
    End Function

    <Fact>
    Public Sub TrackingRecordsTheRequestsPageSessionAndUser()
        ' A fresh key makes the SKU unique, so exactly one view-product row matches it.
        Dim sku As String = "sku-" & Globals.GetKeys("TestSku", "")
        Dim sessionID As String = WebHost.Instance.Run(AddressOf TrackVisit, "product=" & sku, userName:="fay")
        Using reader As IDataReader = TrackerController.GetByProductAndBehavior(BehaviorType.ViewProduct, sku)
            Assert.True(reader.Read())
            ' The row takes its user, page URL and session from the current request. CategoryID is
            ' 0 because no category was passed.
            Assert.Equal(New Object() {"fay", "/run.aspx?product=" & sku, sessionID, CInt(BehaviorType.ViewProduct), 0},
                         New Object() {reader("UserName"), reader("PageURL"), reader("SessionID"), reader("BehaviorID"), reader("CategoryID")})
            Assert.False(reader.Read())
        End Using
        Using reader As IDataReader = TrackerController.GetByBehaviorID(BehaviorType.Search)
            Dim found As Boolean = False
            While reader.Read()
                ' Search rows from other tests may also be present, so the loop only needs one
                ' that matches this session's text and category.
                found = found OrElse (reader("SearchString") = "lamp" AndAlso reader("CategoryID") = 7 AndAlso reader("SessionID") = sessionID)
            End While
            Assert.True(found)
        End Using
        Dim categories As New List(Of Integer)
        Using reader As IDataReader = TrackerController.GetByBehaviorID(BehaviorType.ViewCategory)
            While reader.Read()
                If reader("SessionID") = sessionID Then categories.Add(reader("CategoryID"))
            End While
        End Using
        ' This session's category views come back in the order they were recorded.
        Assert.Equal({8, 0}, categories)
    End Sub

    <Fact>
    Public Sub RecentlyViewedProductsComeLatestFirstAndCookiesAreSynchronised()
        Dim first As Integer = TrackerController.Add(New TrackerInfo With {.UserName = "gus", .ProductID = "11", .Behavior = BehaviorType.ViewProduct, .PageURL = "", .SearchString = "", .SessionID = "s"})
        TrackerController.Add(New TrackerInfo With {.UserName = "gus", .ProductID = "12", .Behavior = BehaviorType.ViewProduct, .PageURL = "", .SearchString = "", .SessionID = "s"})
        TrackerController.Add(New TrackerInfo With {.UserName = "gus", .ProductID = "13", .Behavior = BehaviorType.Search, .PageURL = "", .SearchString = "", .SessionID = "s"})
        TrackerController.Add(New TrackerInfo With {.UserName = "gus", .ProductID = "11", .Behavior = BehaviorType.ViewProduct, .PageURL = "", .SearchString = "", .SessionID = "s"})
        Dim viewed As New List(Of String)
        Using reader As IDataReader = TrackerController.GetRecentlyViewedProducts("gus")
            While reader.Read()
                viewed.Add(reader("ProductID"))
            End While
        End Using
        ' Product 11 comes first because it was viewed again last, and it is listed only once.
        ' Product 13 is absent because its row is a search, not a view.
        Assert.Equal({"11", "12"}, viewed)
        Assert.True(first > 0)

        TrackerController.SynchTrackingCookie("gus", "cookie-1")
        TrackerController.SynchTrackingCookie("gus", "cookie-2")
        ' The block raises an error, and so fails the test, if any of the user's rows carries a
        ' cookie other than the first one. The second synch must therefore leave the first cookie
        ' in place.
        Sql.Execute("DO $$ BEGIN IF EXISTS (SELECT 1 FROM nsf_Tracker WHERE UserName = 'gus' AND TrackerCookie <> 'cookie-1') THEN RAISE 'not synchronised'; END IF; END $$")
    End Sub

    ''' <summary>
    ''' Reads the shared settings, changes two values and saves. It then builds a fresh instance to
    ''' show the values were read back from the settings file.
    ''' </summary>
    Private Shared Function Settings(ByVal page As Page) As Object
        Dim shop As ShopSetting = ShopSetting.Instance
        Dim loaded As String = shop.ShopName & "|" & shop.Telphone
        shop.ShopName = "Corner shop"
        shop.Telphone = "01012345678"
        shop.Save()
        Dim again As New ShopSetting()
        ' Returns the values first loaded, the reloaded values plus the large image width, and the
        ' raw text of the settings file.
        Return New String() {loaded, again.ShopName & "|" & again.Telphone & "|" & again.LargeImage_Width, IO.File.ReadAllText(page.Server.MapPath("~/ShopSettings.config"))}
    End Function

    <Fact>
    Public Sub ShopSettingsLoadFromTheSettingsFileAndSaveBackToIt()
        Dim answer As String() = WebHost.Instance.Run(AddressOf Settings)
        Assert.Equal("TeltaDex|0", answer(0))
        ' An eleven-digit telephone number is kept whole, leading zero included.
        Assert.Equal("Corner shop|01012345678|400", answer(1))
        Assert.Contains("<Telphone>01012345678</Telphone>", answer(2))
        ' The saved XML holds the setting values but not the Instance property.
        Assert.DoesNotContain("<Instance>", answer(2))
    End Sub

End Class
