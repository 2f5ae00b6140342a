Imports System.Web.Profile
Imports System.Web.Security
Imports System.Web.UI
Imports TeltaDex.Library.Role
Imports TeltaDex.Library.User

''' <summary>Membership and Profile answer only in the ASP.NET host, so these tests run there.</summary>
Public Class UserTests

    ''' <summary>Signs a user up as the shop does: the membership user, a profile value, then the shop's row.</summary>
    Private Shared Function SignUp(ByVal name As String, ByVal type As UserType) As Integer
        Dim status As MembershipCreateStatus
        ' The create status is never checked, so a name that already exists in Membership goes
        ' unnoticed here.
        Membership.CreateUser(name, "secret", name & "@shop.example", Nothing, Nothing, True, status)
        Dim profile As ProfileBase = ProfileBase.Create(name, True)
        ' The Nickname is set so that the lifecycle test can see it cleared after the delete.
        profile("Nickname") = name.ToUpper()
        profile.Save()
        ' The returned ID is the shop's own user ID, which the callers pass to GetUser as a
        ' string.
        Return New UserController().AddUser(New UserInfo With {.UserName = name, .UserType = type, .Email = name & "@shop.example", .ShipCity = "Lyon"})
    End Function

    ''' <summary>
    ''' The Page parameter exists only because WebHost.Run takes a Func(Of Page, Object); the body
    ''' runs inside the hosted request.
    ''' </summary>
    Private Shared Function UserLifecycle(ByVal page As Page) As Object
        Dim controller As New UserController()
        Dim id As Integer = SignUp("bob", UserType.Customer)
        Dim user As UserInfo = controller.GetUser(id.ToString())
        ' UserType is joined by its enum name, "Customer". The username lookup adds "True" only
        ' when it returns the same ID.
        Dim read As String = String.Join("|", user.UserName, user.ShipCity, user.UserType, controller.GetUserName(id.ToString()),
                                         controller.GetUserByUsername("bob").UserID = id)
        user.Email = "robert@shop.example"
        user.Title = "Mr"
        controller.UpdateUser(user)
        ' The title is read from the shop's row, and the email from Membership. This shows that
        ' UpdateUser is expected to carry Email over to Membership.
        Dim updated As String = String.Join("|", controller.GetUser(id.ToString()).Title, Membership.GetUser("bob").Email)
        Dim deleted As Boolean = controller.DeleteUser(id)
        ' CStr(Nothing) gives "", so the final "" is expected whether the profile value was
        ' removed or left empty.
        Return New Object() {id > 0, read, updated, deleted, controller.GetUser(id.ToString()) Is Nothing, controller.GetUserName(id.ToString()) Is Nothing, Membership.GetUser("bob") Is Nothing,
                             CStr(ProfileBase.Create("bob", True)("Nickname"))}
    End Function

    <Fact>
    Public Sub UsersAreAddedReadUpdatedAndDeletedWithTheirMembership()
        Assert.Equal(New Object() {True, "bob|Lyon|Customer|bob|True", "Mr|robert@shop.example", True, True, True, True, ""},
                     WebHost.Instance.Run(AddressOf UserLifecycle))
    End Sub

    Private Shared Function Administrators(ByVal page As Page) As Object
        Dim controller As New UserController()
        Dim id As Integer = SignUp("root", UserType.Administrator)
        SignUp("twin", UserType.Customer)
        Dim duplicate As Integer = controller.AddUser(New UserInfo With {.UserName = "twin"})
        ' Array elements are evaluated left to right, so the admin check runs before the delete
        ' attempt, and the existence checks run after it.
        Return New Object() {controller.GetAdmins().Exists(Function(u) u.UserID = id), controller.DeleteUser(id),
                             controller.GetUser(id.ToString()) IsNot Nothing, Membership.GetUser("root") IsNot Nothing, duplicate,
                             Membership.GetUser("twin") Is Nothing, controller.GetCacheKey("root")}
    End Function

    <Fact>
    Public Sub AdministratorsAreListedAndNeverDeleted()
        ' A failed add gives -1 and removes the membership user it was meant for.
        Assert.Equal(New Object() {True, False, True, True, -1, True, "UserInfo|root"}, WebHost.Instance.Run(AddressOf Administrators))
    End Sub

    Private Shared Function Pages(ByVal page As Page) As Object
        Dim controller As New UserController()
        Dim ids As Integer() = {SignUp("pa", UserType.Customer), SignUp("pb", UserType.Customer), SignUp("pc", UserType.Customer)}
        Dim where As String = "UserName IN ('pa','pb','pc')"
        Dim names = Function(size As Integer, index As Integer, desc As Boolean) String.Join(",", controller.GetUsers(size, index, where, desc).Select(Function(u) u.UserName))
        ' Page indexes start at 1. With two per page, page 1 is pa,pb and page 2 is pc; descending
        ' order starts with pc,pb. The last count has no filter.
        Return New String() {names(2, 1, False), names(2, 2, False), names(2, 1, True), controller.GetUsers(100, 1).Count.ToString()}
    End Function

    <Fact>
    Public Sub UsersArePagedInEitherOrder()
        Dim answer As String() = WebHost.Instance.Run(AddressOf Pages)
        Assert.Equal({"pa,pb", "pc", "pc,pb"}, answer.Take(3))
        ' Users from other tests share the table, so only a lower bound of the three created here
        ' holds.
        Assert.True(CInt(answer(3)) >= 3)
    End Sub

End Class
