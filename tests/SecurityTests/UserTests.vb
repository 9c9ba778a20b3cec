Imports DrataVia.User
Imports DrataVia.ValueObjects
Imports Xunit

''' <summary>
''' Tests user records, the full user provider, current-user resolution, locations, owners and user
''' search against a fresh database for each test.
''' </summary>
Public Class UserTests
    Inherits TestHost

    Private Shared Function NewUserBase(ByVal Login As String) As DrataVia.ValueObjects.UserBase
        ' A new Guid for each user keeps the Guid lookup unique; the e-mail and WinLogon are built
        ' from the login.
        Return New DrataVia.ValueObjects.UserBase With {.Login = Login, .WinLogon = "DOM\" & Login, .Email = Login & "@example.org", .Guid = System.Guid.NewGuid().ToString()}
    End Function

    <Fact>
    Public Sub U1_UserBase()
        Dim ub = NewUserBase("ann")
        Dim id As Integer = DrataVia.User.UserBase.AddUser(ub)
        Assert.True(id > 0)
        Assert.Equal("ann", DrataVia.User.UserBase.GetUser(id).Login)
        Assert.Equal(id, DrataVia.User.UserBase.GetUserbyGuid(ub.Guid).Id)
        Assert.Equal(id, DrataVia.User.UserBase.GetUserbyLogin("ann").Id)
        Assert.Equal(id, DrataVia.User.UserBase.GetUserbyWinLogon("DOM\ann").Id)
        Assert.Equal(id, DrataVia.User.UserBase.GetUserbyEmail("ann@example.org").Id)
        ' FindUser searches by a field named as a string, here "Email".
        Assert.Equal(id, DrataVia.User.UserBase.FindUser("Email", "ann@example.org").Id)

        Assert.Equal(id, DrataVia.User.UserBase.GetUser(id, True).Id)
        ub.Email = "ann@example.com"
        Assert.True(DrataVia.User.UserBase.UpdateUser(ub))
        ' Both forms of GetUser are checked so that a stale copy of the row cannot hide a failed
        ' update.
        Assert.Equal("ann@example.com", DrataVia.User.UserBase.GetUser(id).Email)
        Assert.Equal("ann@example.com", DrataVia.User.UserBase.GetUser(id, True).Email)
        ' After the update the old address no longer matches, and a miss comes back as a user with
        ' Id 0.
        Assert.Equal(0, DrataVia.User.UserBase.GetUserbyEmail("ann@example.org").Id)
        DrataVia.User.UserBase.AddUser(NewUserBase("bob"))
        Dim logins As New List(Of String)
        For Each u As DrataVia.ValueObjects.UserBase In DrataVia.User.UserBase.ListUser()
            logins.Add(u.Login)
        Next
        ' ListUser returns users in the order they were added.
        Assert.Equal(New String() {"ann", "bob"}, logins)

        Assert.True(DrataVia.User.UserBase.DeleteUser(id))
        ' After deletion, looking up the Id yields a user with Id 0, not Nothing.
        Assert.Equal(0, DrataVia.User.UserBase.GetUser(id, True).Id)
        Assert.Equal(0, DrataVia.User.UserBase.GetUserbyLogin("nobody").Id)
        Assert.Equal(1, DrataVia.User.UserBase.ListUser().Count)
    End Sub

    Private Shared Function NewUser(ByVal Login As String, Optional ByVal Provider As DrataVia.User.Provider = Nothing) As User
        ' Without a provider the default WFUsers object is used; either object is cast to User, so
        ' the provider must create that type.
        Dim u As User = CType(If(Provider Is Nothing, WFUsers.GetUserObject(), Provider.GetUserObject()), User)
        u.Login = Login : u.WinLogon = "DOM\" & Login : u.Email = Login & "@example.org" : u.FullName = "User " & Login
        u.Guid = System.Guid.NewGuid().ToString()
        Return u
    End Function

    <Fact>
    Public Sub U2_WFUsers_FullUsers()
        Dim u As User = NewUser("carl")
        Dim id As Integer = WFUsers.AddUser(u)
        Assert.True(id > 0)
        Dim found As Object = WFUsers.GetUserObject()
        ' GetUser fills the object passed in, and found is declared as Object so that its members
        ' are reached by late binding.
        WFUsers.GetUser(found, id)
        Assert.Equal("User carl", found.FullName)
        Assert.Equal("carl", WFUsers.GetUserInfo(id).Login)
        found = WFUsers.GetUserObject() : WFUsers.GetUserbyGuid(found, u.Guid) : Assert.Equal(id, found.Id)
        found = WFUsers.GetUserObject() : WFUsers.GetUserbyLogin(found, "carl") : Assert.Equal(id, found.Id)
        found = WFUsers.GetUserObject() : WFUsers.GetUserbyWinLogon(found, "DOM\carl") : Assert.Equal(id, found.Id)
        found = WFUsers.GetUserObject() : WFUsers.FindUser(found, "Email", "carl@example.org") : Assert.Equal(id, found.Id)

        u.FullName = "Carl Renamed" : u.Login = "carl2"
        Assert.True(WFUsers.UpdateUser(u))
        found = WFUsers.GetUserObject() : WFUsers.GetUserbyLogin(found, "carl2") : Assert.Equal("Carl Renamed", found.FullName)
        ' After the rename the old login finds nothing, and the result has Id 0.
        found = WFUsers.GetUserObject() : WFUsers.GetUserbyLogin(found, "carl") : Assert.Equal(0, found.Id)
        found = WFUsers.GetUserObject() : WFUsers.FindUser(found, "Email", "carl@example.org")
        found.Email = "carl@example.com"
        ' Updating an object that came back from FindUser changes the same stored user, which is
        ' then checked through its Id.
        Assert.True(WFUsers.UpdateUser(found))
        WFUsers.GetUser(found, id)
        found = WFUsers.GetUserObject() : WFUsers.FindUser(found, "Email", "carl@example.org") : Assert.Equal(0, found.Id)
        Assert.Equal(1, WFUsers.ListUser().Count)
        Assert.True(WFUsers.DeleteUser(id))
        Assert.Equal(0, WFUsers.ListUser().Count)
    End Sub

    <Fact>
    Public Sub U2_DetachedUserBaseAndUserObjectName()
        Dim provider As New DrataVia.User.Provider()
        Dim config As New Specialized.NameValueCollection()
        ' DetachUserBase makes the provider store a separate UserBase row, and UserObjectName
        ' names the type that GetUserObject creates.
        config("DetachUserBase") = "True"
        config("UserObjectName") = GetType(User).FullName
        provider.Initialize("detached", config)

        Dim u As User = NewUser("dora", provider)
        Dim id As Integer = provider.AddUser(u)
        ' The detached base row gets its own Id, different from the user Id that AddUser returns.
        Assert.True(u.UserBaseId > 0 AndAlso u.UserBaseId <> id)
        Assert.Equal("dora", DrataVia.User.UserBase.GetUser(u.UserBaseId).Login)
        Dim found As Object = provider.GetUserObject()
        provider.GetUserbyLogin(found, "dora")
        Assert.Equal(id, found.Id)

        u.Email = "dora@example.com"
        provider.UpdateUser(u)
        ' The update is also written to the detached base row.
        Assert.Equal("dora@example.com", DrataVia.User.UserBase.GetUser(u.UserBaseId).Email)
        provider.DeleteUser(id)
        ' Deleting the user also removes its base row, which now returns Id 0.
        Assert.Equal(0, DrataVia.User.UserBase.GetUser(u.UserBaseId).Id)

        Dim plain As New DrataVia.User.Provider()
        ' Initializing with an empty configuration still keeps the provider's name.
        plain.Initialize("plain", New Specialized.NameValueCollection())
        Assert.Equal("plain", plain.Name)
    End Sub

    <Fact>
    Public Sub U4_CurrentUser()
        Dim id As Integer = WFUsers.AddUser(NewUser("erin"))
        ' An anonymous request gives no current user.
        Request(Nothing)
        Assert.Null(WFUsers.CurrentUser)
        Request("erin")
        Assert.Equal(id, WFUsers.CurrentUser.Id)
        UseWindowsAuthentication(True)
        Try
            ' In Windows mode the current user is matched by WinLogon ("DOM\erin") rather than by
            ' login.
            Request("DOM\erin")
            Assert.Equal(id, WFUsers.CurrentUser.Id)
        Finally
            UseWindowsAuthentication(False)
        End Try
    End Sub

    <Fact>
    Public Sub U5_Locations()
        Dim location As New Location With {.Name = "Lisbon"}
        Dim id As Integer = WFUsers.AddLocation(location)
        Assert.True(id > 0)
        location.Name = "Porto"
        WFUsers.UpdateLocation(location)
        Dim found As Object = New Location()
        ' GetLocation fills the object passed in.
        WFUsers.GetLocation(found, id)
        Assert.Equal("Porto", found.Name)
        Assert.Equal(1, WFUsers.ListLocation().Count)
        Assert.True(WFUsers.DeleteLocation(id))
        found = New Location()
        WFUsers.GetLocation(found, id)
        ' After deletion the lookup sets the passed object to Nothing.
        Assert.Null(found)
    End Sub

    <Fact>
    Public Sub U6_Owner()
        Request("admin")
        Dim ownerId As Integer = DrataVia.User.Owner.Create(New DrataVia.ValueObjects.Owner With {.Name = "Acme"})
        Assert.True(ownerId > 0)
        Dim owner As DrataVia.ValueObjects.Owner = DrataVia.User.Owner.GetInfo(ownerId)
        ' The role and the group are attached to the new owner so that the owner's info can list
        ' them.
        Dim roleId As Integer = DrataVia.Role.WFRoles.AddRole(New Role With {.Name = "Acme staff", .Owner = owner})
        Dim groupId As Integer = DrataVia.Role.WFRoles.AddRoleGroup(New RoleGroup With {.Name = "Acme group", .Owner = owner})
        ' The second argument returns the owner with its Roles and RoleGroups loaded.
        owner = DrataVia.User.Owner.GetInfo(ownerId, True)
        Assert.Equal("Acme", owner.Name)
        Assert.Equal(roleId, owner.Roles.Single().Id)
        Assert.Equal(groupId, owner.RoleGroups.Single().Id)

        ' Deleting the owner also removes its role and role group, so later lookups return
        ' Nothing.
        Assert.True(DrataVia.User.Owner.Delete(ownerId))
        Assert.Null(DrataVia.Role.WFRoles.GetRole(roleId))
        Assert.Null(DrataVia.Role.WFRoles.GetRoleGroup(groupId))
        Assert.Null(DrataVia.User.Owner.GetInfo(ownerId))
    End Sub

    ''' <summary>
    ''' Adds both a portal user and a membership account with the same login. The create status is
    ''' not checked, and Approved sets whether the account is approved.
    ''' </summary>
    Private Shared Function AddMember(ByVal Login As String, ByVal WinLogon As String, ByVal FullName As String, _
                                      Optional ByVal Approved As Boolean = True, Optional ByVal Owner As Integer = -1) As Integer
        Dim u As User = NewUser(Login)
        u.WinLogon = WinLogon : u.FullName = FullName : u.Owner = New DrataVia.ValueObjects.Owner(Owner, "")
        Dim id As Integer = WFUsers.AddUser(u)
        Dim status As System.Web.Security.MembershipCreateStatus
        System.Web.Security.Membership.CreateUser(Login, "secret-1", u.Email, "q", "a", Approved, status)
        Return id
    End Function

    Private Shared Function Logins(ByVal Users As IList) As String()
        Return Users.Cast(Of User).Select(Function(u) u.Login).ToArray()
    End Function

    <Fact>
    Public Sub U3_FindUsers()
        AddMember("yan", "DOM\yan", "Big Anna")
        AddMember("zed", "anna2", "Zed")
        AddMember("anna", "DOM\anna", "First")
        AddMember("annie", "DOM\annie", "Not approved", Approved:=False)
        WFUsers.AddUser(NewUser("annonly"))
        ' annie, who is unapproved, and annonly, who has no membership account, both contain "ann"
        ' but are left out. The order is the login match first, then the WinLogon match, then the
        ' full-name match.
        Assert.Equal(New String() {"anna", "zed", "yan"}, Logins(WFUsers.FindUsers("ann")))
        ' A limit of 2 keeps the first two results in that order.
        Assert.Equal(New String() {"anna", "zed"}, Logins(WFUsers.FindUsers("ann", 2)))
        ' An empty search returns the four membership members less the one that is not approved.
        Assert.Equal(4 - 1, WFUsers.FindUsers("").Count)
    End Sub

    <Fact>
    Public Sub U3_FindUsersOfAnOwner()
        Dim acme As Integer = DrataVia.User.Owner.Create(New DrataVia.ValueObjects.Owner With {.Name = "Acme"})
        AddMember("anna", "DOM\anna", "Global user")
        AddMember("annx", "DOM\annx", "Acme user", Owner:=acme)
        ' With owner encapsulation on, the search is limited by owner, and IncludeGlobal False
        ' also leaves out the Global user. The setting is removed in Finally because the
        ' configuration is shared across tests.
        SetSetting("WFFramework.EncapsulateOwner", "true")
        Try
            Assert.Equal(New String() {"annx"}, Logins(WFUsers.FindUsers("ann", Owner:=acme, IncludeGlobal:=False)))
            Assert.Equal(New String() {"anna", "annx"}, Logins(WFUsers.FindUsers("ann", Owner:=acme)))
        Finally
            SetSetting("WFFramework.EncapsulateOwner", Nothing)
        End Try
    End Sub

End Class
