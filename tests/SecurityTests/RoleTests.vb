Imports DrataVia.Role
Imports DrataVia.ValueObjects
Imports Xunit

''' <summary>
''' Tests the role store and the role provider through the host. Each test starts on the fresh
''' database that TestHost makes, so the counts and Ids it checks start from empty.
''' </summary>
Public Class RoleTests
    Inherits TestHost

    Private Shared Function AddUser(ByVal Login As String) As Integer
        ' The WinLogon is the login with a "DOM\" prefix, and the returned value is the new user's
        ' Id.
        Return DrataVia.User.UserBase.AddUser(New DrataVia.ValueObjects.UserBase With {.Login = Login, .WinLogon = "DOM\" & Login})
    End Function

    Private Shared Function AddRole(ByVal Name As String) As Integer
        ' Every helper role is enabled and belongs to the owner with Id -1, which is named
        ' "Global".
        Return WFRoles.AddRole(New Role With {.Name = Name, .Enabled = True, .Owner = New Owner(-1, "Global")})
    End Function

    <Fact>
    Public Sub R1_Roles()
        Dim role As New Role With {.Name = "Editors", .Guid = "g-1", .Enabled = True, .Owner = New Owner(-1, "Global")}
        Dim id As Integer = WFRoles.AddRole(role)
        Assert.True(id > 0)
        Assert.Equal("Global", WFRoles.GetRole(id).Owner.Name)
        ' The Guid given at creation is stored and can be used to find the role.
        Assert.Equal(id, WFRoles.GetRolebyGuid("g-1").Id)
        role.Name = "Writers"
        Assert.True(WFRoles.UpdateRole(role))
        Assert.Equal(id, WFRoles.GetRolebyName("Writers").Id)
        ' A name lookup that finds nothing returns a role whose Id is 0, not Nothing, so callers
        ' test the Id.
        Assert.Equal(0, WFRoles.GetRolebyName("Editors").Id)
        AddRole("Readers")
        Assert.Equal(2, WFRoles.ListRoles().Count)
        ' The list count dropping from 2 to 1 shows that the delete removed only the one role.
        Assert.True(WFRoles.DeleteRole(id))
        Assert.Equal(1, WFRoles.ListRoles().Count)
    End Sub

    <Fact>
    Public Sub R2_UserRoleLinks()
        ' A request from a signed-in user named admin is made current before any link calls run.
        Request("admin")
        Dim ann As Integer = AddUser("ann"), bob As Integer = AddUser("bob")
        Dim r1 As Integer = AddRole("One"), r2 As Integer = AddRole("Two"), r3 As Integer = AddRole("Three")
        Assert.True(WFRoles.AppendRolestoUser(ann, New Integer() {r1, r2}))
        Assert.True(WFRoles.AppendUsersToRole(r3, New Integer() {ann, bob}))
        Assert.Equal(New Integer() {r1, r2, r3}, WFRoles.ListUserRoles(ann).Select(Function(r) r.Id).ToArray())
        Assert.True(WFRoles.RemoveRolesFromUser(ann, New Integer() {r1}))
        Assert.True(WFRoles.RemoveUsersFromRole(r3, New Integer() {ann}))
        Assert.Equal(New Integer() {r2}, WFRoles.ListUserRoles(ann).Select(Function(r) r.Id).ToArray())
        Assert.Equal(New Integer() {bob}, WFRoles.GetRole(r3, True).Users.Select(Function(u) u.Id).ToArray())

        Dim group As Integer = WFRoles.AddRoleGroup(New RoleGroup With {.Name = "Group"})
        WFRoles.AppendRolesToRoleGroup(group, New Integer() {r1, r2})
        WFRoles.AppendRoleGroupstoUser(ann, New Integer() {group})
        ' With group roles included, ann holds r2 directly and gets r1 and r2 again through the
        ' group; the expected {r2, r1} lists direct roles first and r2 only once.
        Assert.Equal(New Integer() {r2, r1}, WFRoles.ListUserRoles(ann, True).Select(Function(r) r.Id).ToArray())
    End Sub

    <Fact>
    Public Sub R3_RoleGroups()
        Request("admin")
        Dim id As Integer = WFRoles.AddRoleGroup(New RoleGroup With {.Name = "Staff", .Owner = New Owner(-1, "Global")})
        Assert.True(id > 0)
        Dim group As RoleGroup = WFRoles.GetRoleGroup(id, True)
        ' A second fetch is expected to return the very same object, so one caller's edits to it
        ' are visible to every other holder until the update is saved.
        Assert.Same(group, WFRoles.GetRoleGroup(id, True))
        group.Name = "All staff"
        Assert.True(WFRoles.UpdateRoleGroup(group))
        Assert.Equal("All staff", WFRoles.GetRoleGroup(id, True).Name)
        WFRoles.AddRoleGroup(New RoleGroup With {.Name = "Guests"})
        ' This count includes "Guests", which was added with no owner.
        Assert.Equal(2, WFRoles.ListRoleGroups().Count)
        Assert.True(WFRoles.DeleteRoleGroup(id))
        Assert.Equal(0, WFRoles.GetRoleGroup(id, True).Id)
        Assert.Null(WFRoles.GetRoleGroup(id, True))
        Assert.Equal(1, WFRoles.ListRoleGroups().Count)
    End Sub

    <Fact>
    Public Sub R4_RoleGroupLinks()
        Request("admin")
        Dim ann As Integer = AddUser("ann"), bob As Integer = AddUser("bob")
        Dim r1 As Integer = AddRole("One"), r2 As Integer = AddRole("Two")
        Dim g1 As Integer = WFRoles.AddRoleGroup(New RoleGroup With {.Name = "G1"})
        Dim g2 As Integer = WFRoles.AddRoleGroup(New RoleGroup With {.Name = "G2"})
        ' Each append and remove call reports success as True.
        Assert.True(WFRoles.AppendRolesToRoleGroup(g1, New Integer() {r1, r2}))
        Assert.True(WFRoles.RemoveRolesFromRoleGroup(g1, New Integer() {r1}))
        Assert.Equal(New Integer() {r2}, WFRoles.ListRolesinGroup(g1).Select(Function(r) r.Id).ToArray())

        Assert.True(WFRoles.AppendRoleGroupstoUser(ann, New Integer() {g1, g2}))
        Assert.True(WFRoles.AppendUsersToRoleGroup(g1, New Integer() {bob}))
        ' A user's groups come back in ascending Id order.
        Assert.Equal(New Integer() {g1, g2}, WFRoles.ListUserRoleGroups(ann).Select(Function(g) g.Id).ToArray())
        Assert.True(WFRoles.RemoveRoleGroupsFromUser(ann, New Integer() {g2}))
        Assert.True(WFRoles.RemoveUsersFromRoleGroup(g1, New Integer() {bob}))
        Assert.Equal(New Integer() {g1}, WFRoles.ListUserRoleGroups(ann).Select(Function(g) g.Id).ToArray())
        ' The group's user list holds only ann once bob is removed.
        Assert.Equal(New Integer() {ann}, WFRoles.GetRoleGroup(g1, True).Users.Select(Function(u) u.Id).ToArray())
    End Sub

    <Fact>
    Public Sub R5_RoleProviderThroughTheHost()
        Request("admin")
        AddUser("ann") : AddUser("bob") : AddUser("carl")
        ' These calls go through System.Web.Security.Roles to the role provider that the
        ' configuration sets up.
        System.Web.Security.Roles.CreateRole("Editors")
        System.Web.Security.Roles.CreateRole("Readers")
        Assert.True(System.Web.Security.Roles.RoleExists("Editors"))
        Assert.False(System.Web.Security.Roles.RoleExists("Nobody"))
        ' Creating a role that already exists throws a ProviderException.
        Assert.Throws(Of System.Configuration.Provider.ProviderException)(Sub() System.Web.Security.Roles.CreateRole("Editors"))
        ' A name containing ";" is rejected with a ProviderException.
        Assert.Throws(Of System.Configuration.Provider.ProviderException)(Sub() System.Web.Security.Roles.CreateRole("A;B"))
        System.Web.Security.Roles.AddUsersToRoles(New String() {"ann", "bob"}, New String() {"Editors"})
        Dim editors As Integer = WFRoles.GetRolebyName("Editors").Id
        Assert.Equal(New String() {"-2", CStr(editors)}, System.Web.Security.Roles.GetRolesForUser("ann"))
        ' Membership is checked by login name; carl is not in Editors, while bob is.
        Assert.True(System.Web.Security.Roles.IsUserInRole("ann", "Editors"))
        Assert.False(System.Web.Security.Roles.IsUserInRole("carl", "Editors"))
        Assert.True(System.Web.Security.Roles.IsUserInRole("bob", "Editors"))
        Assert.Equal(New String() {"ann", "bob"}, System.Web.Security.Roles.GetUsersInRole("Editors"))

        Dim group As Integer = WFRoles.AddRoleGroup(New RoleGroup With {.Name = "G"})
        WFRoles.AppendRolesToRoleGroup(group, New Integer() {editors})
        WFRoles.AppendUsersToRoleGroup(group, New Integer() {WFRoles.ListRoles().Count + 1, DrataVia.User.UserBase.GetUserbyLogin("carl").Id})
        ' With the "%" pattern, carl is found through the role group that holds Editors, even
        ' though he was never added to the role directly.
        Assert.Equal(New String() {"ann", "bob", "carl"}, System.Web.Security.Roles.FindUsersInRole("Editors", "%"))

        System.Web.Security.Roles.RemoveUsersFromRoles(New String() {"bob"}, New String() {"Editors"})
        Assert.False(System.Web.Security.Roles.IsUserInRole("bob", "Editors"))
        ' "a%" is a prefix pattern, so only ann matches once bob has been removed.
        Assert.Equal(New String() {"ann"}, System.Web.Security.Roles.FindUsersInRole("Editors", "a%"))
        Assert.Equal(2, System.Web.Security.Roles.GetAllRoles().Length)
        ' Passing True for the throw-on-populated argument makes deleting Editors throw while ann
        ' is still in it; passing False at the next line deletes it anyway.
        Assert.Throws(Of System.Configuration.Provider.ProviderException)(Sub() System.Web.Security.Roles.DeleteRole("Editors", True))
        Assert.True(System.Web.Security.Roles.DeleteRole("Editors", False))
        Assert.True(System.Web.Security.Roles.DeleteRole("Readers", True))
        ' Once no roles are left, GetAllRoles returns Nothing and not an empty array.
        Assert.Null(System.Web.Security.Roles.GetAllRoles())
    End Sub

End Class
