Imports DrataVia.User
Imports DrataVia.ValueObjects
Imports Xunit

Public Class UserTests
    Inherits TestHost

    Private Shared Function NewUserBase(ByVal Login As String) As DrataVia.ValueObjects.UserBase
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
        Assert.Equal(id, DrataVia.User.UserBase.FindUser("Email", "ann@example.org").Id)

        ub.Email = "ann@example.com"
        Assert.True(DrataVia.User.UserBase.UpdateUser(ub))
        Assert.Equal("ann@example.com", DrataVia.User.UserBase.GetUser(id).Email)
        DrataVia.User.UserBase.AddUser(NewUserBase("bob"))
        Assert.Equal(New String() {"ann", "bob"}, DrataVia.User.UserBase.ListUser().Select(Function(u) u.Login).ToArray())

        Assert.True(DrataVia.User.UserBase.DeleteUser(id))
        Assert.Equal(0, DrataVia.User.UserBase.GetUserbyLogin("nobody").Id)
        Assert.Equal(1, DrataVia.User.UserBase.ListUser().Count)
    End Sub

End Class
