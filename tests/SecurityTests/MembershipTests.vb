Imports System.Web.Security
Imports Xunit

Public Class MembershipTests
    Inherits TestHost

    Private Shared Function Create(ByVal Name As String, Optional ByVal Approved As Boolean = True, Optional ByVal ProviderName As String = "DrataViaMembership") As MembershipCreateStatus
        Dim status As MembershipCreateStatus
        Membership.Providers(ProviderName).CreateUser(Name, "secret-" & Name, Name & "@example.org", "colour?", "blue", Approved, Nothing, status)
        Return status
    End Function

    <Fact>
    Public Sub M1_Initialize()
        Dim provider As MembershipProvider = Membership.Provider
        ' These are the values expected from the default provider's configuration: three attempts
        ' within a ten-minute window, with question and answer required.
        Assert.Equal(3, provider.MaxInvalidPasswordAttempts)
        Assert.Equal(10, provider.PasswordAttemptWindow)
        Assert.True(provider.RequiresQuestionAndAnswer)
        Assert.Equal(MembershipPasswordFormat.Encrypted, provider.PasswordFormat)
        ' The three configured providers differ in password format; the hashed one also allows
        ' five attempts and asks no question.
        Dim hashed As MembershipProvider = Membership.Providers("DrataViaHashed")
        Assert.Equal(MembershipPasswordFormat.Hashed, hashed.PasswordFormat)
        Assert.Equal(5, hashed.MaxInvalidPasswordAttempts)
        Assert.False(hashed.RequiresQuestionAndAnswer)
        Assert.Equal(MembershipPasswordFormat.Clear, Membership.Providers("DrataViaClear").PasswordFormat)
    End Sub

    <Fact>
    Public Sub M2_CreateUser()
        Assert.Equal(MembershipCreateStatus.Success, Create("ann"))
        ' Creating a membership user also writes a base user record, whose Id is expected to be
        ' the membership ProviderUserKey.
        Dim ann As DrataVia.ValueObjects.UserBase = DrataVia.User.UserBase.GetUserbyLogin("ann")
        Assert.Equal("ann@example.org", ann.Email)
        Assert.Equal(ann.Id, Membership.GetUser("ann").ProviderUserKey)
        ' A repeated login or a repeated email is reported through the status value, not by an
        ' exception.
        Assert.Equal(MembershipCreateStatus.DuplicateUserName, Create("ann"))
        Dim status As MembershipCreateStatus
        Membership.CreateUser("other", "secret-1", "ann@example.org", "q", "a", True, status)
        Assert.Equal(MembershipCreateStatus.DuplicateEmail, status)

        ' Passing an existing base record's Id as the provider key links the new membership user
        ' to that record and writes its email onto it. A second membership user with the same key
        ' must fail with ProviderError.
        Dim baseId As Integer = DrataVia.User.UserBase.AddUser(New DrataVia.ValueObjects.UserBase With {.Login = "bob"})
        Membership.Provider.CreateUser("bob", "secret-bob", "bob@example.org", "q", "a", True, baseId, status)
        Assert.Equal(MembershipCreateStatus.Success, status)
        Assert.Equal(baseId, Membership.GetUser("bob").ProviderUserKey)
        Assert.Equal("bob@example.org", DrataVia.User.UserBase.GetUser(baseId).Email)
        Membership.Provider.CreateUser("bo", "secret-bo", "bo@example.org", "q", "a", True, baseId, status)
        Assert.Equal(MembershipCreateStatus.ProviderError, status)
    End Sub

    <Fact>
    Public Sub M3_ValidateUser()
        For Each name As String In New String() {"DrataViaMembership", "DrataViaClear", "DrataViaHashed"}
            ' Each validation runs in a new request because results are cached per request, as
            ' M3_ResultCachedForTheRequest shows; reusing the same request could return an earlier
            ' answer.
            Request()
            Create(name, True, name)
            Assert.True(Membership.Providers(name).ValidateUser(name, "secret-" & name))
            Assert.False(Membership.Providers(name).ValidateUser(name, "wrong"))
        Next
        Request()
        ' An unknown login fails, and so does an unapproved user even when the password is
        ' correct.
        Assert.False(Membership.ValidateUser("nobody", "x"))
        Create("cara", Approved:=False)
        Assert.False(Membership.ValidateUser("cara", "secret-cara"))
    End Sub

    <Fact>
    Public Sub M3_LockoutAfterFailedAttemptsInTheWindow()
        Create("dan")
        ' Three wrong passwords within the ten-minute window reach MaxInvalidPasswordAttempts of
        ' 3. Each attempt runs in its own request so that the per-request cache cannot answer it.
        For attempt As Integer = 1 To 3
            Request()
            Assert.False(Membership.ValidateUser("dan", "wrong"))
        Next
        Request()
        Assert.True(Membership.GetUser("dan").IsLockedOut)
        ' Once locked, even the right password is refused until UnlockUser clears the lock.
        Assert.False(Membership.ValidateUser("dan", "secret-dan"))
        Assert.True(Membership.GetUser("dan").UnlockUser())
        Request()
        Assert.True(Membership.ValidateUser("dan", "secret-dan"))
    End Sub

    <Fact>
    Public Sub M3_ResultCachedForTheRequest()
        Create("eve")
        Request()
        Assert.True(Membership.ValidateUser("eve", "secret-eve"))
        ' After the password change, a new request must reject the old password, since the earlier
        ' True was cached only for the previous request.
        Membership.Provider.ChangePassword("eve", "secret-eve", "new-secret")
        Request()
        Assert.False(Membership.ValidateUser("eve", "secret-eve"))
        Dim context = Request()
        ' The cache key is "USERLOGIN_" + login + "_" + password in the request's Items; a True
        ' stored there is expected to be returned without checking the store.
        context.Items("USERLOGIN_eve_secret-eve") = True
        Assert.True(Membership.ValidateUser("eve", "secret-eve"))
    End Sub

    <Fact>
    Public Sub M3_NumericLogin()
        ' With numeric logins enabled, the login is expected to be stored in brackets while the
        ' plain form still validates; the setting is cleared in Finally so that later tests start
        ' without it.
        SetSetting("WFFramework.EnableNumericLogin", "true")
        Try
            Create("1234")
            Assert.Equal("[1234]", DrataVia.User.UserBase.GetUserbyLogin("1234").Login)
            Request()
            Assert.True(Membership.ValidateUser("1234", "secret-1234"))
        Finally
            SetSetting("WFFramework.EnableNumericLogin", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub M4_M5_ChangePasswordAndQuestion()
        Create("fay")
        Request()
        ' A wrong current password must refuse the change, and the right one must accept it.
        Assert.False(Membership.Provider.ChangePassword("fay", "wrong", "new-secret"))
        Request()
        Assert.True(Membership.Provider.ChangePassword("fay", "secret-fay", "new-secret"))
        Request()
        Assert.True(Membership.ValidateUser("fay", "new-secret"))
        Request()
        ' Changing the question and answer needs the current password; afterwards GetPassword
        ' takes the new answer and, under the Encrypted format, returns the plain password.
        Assert.True(Membership.Provider.ChangePasswordQuestionAndAnswer("fay", "new-secret", "pet?", "cat"))
        Assert.Equal("pet?", Membership.GetUser("fay").PasswordQuestion)
        Assert.Equal("new-secret", Membership.Provider.GetPassword("fay", "cat"))
    End Sub

    <Fact>
    Public Sub M6_M7_GetAndResetPassword()
        Create("gus")
        ' Under the Encrypted format the right answer returns the stored password and a wrong one
        ' throws MembershipPasswordException.
        Assert.Equal("secret-gus", Membership.Provider.GetPassword("gus", "blue"))
        Assert.Throws(Of MembershipPasswordException)(Function() Membership.Provider.GetPassword("gus", "red"))
        ' ResetPassword with the correct answer is expected to generate an 8-character password
        ' that then validates; with a Nothing answer it throws ProviderException, because this
        ' provider requires an answer.
        Dim reset As String = Membership.Provider.ResetPassword("gus", "blue")
        Assert.Equal(8, reset.Length)
        Request()
        Assert.True(Membership.ValidateUser("gus", reset))
        Assert.Throws(Of System.Configuration.Provider.ProviderException)(Function() Membership.Provider.ResetPassword("gus", Nothing))

        Create("hal", True, "DrataViaHashed")
        ' The hashed provider cannot return a password, so GetPassword gives ""; it requires no
        ' answer, so a reset with Nothing succeeds.
        Assert.Equal("", Membership.Providers("DrataViaHashed").GetPassword("hal", Nothing))
        Dim hashedReset As String = Membership.Providers("DrataViaHashed").ResetPassword("hal", Nothing)
        Request()
        Assert.True(Membership.Providers("DrataViaHashed").ValidateUser("hal", hashedReset))
    End Sub

    <Fact>
    Public Sub M8_M9_M10_UnlockGetAndUpdateUser()
        Create("ivy")
        Dim user As MembershipUser = Membership.GetUser("ivy")
        ' Looking a user up by ProviderUserKey round-trips to the same name; an unknown name or
        ' key gives Nothing.
        Assert.Equal("ivy", Membership.GetUser(user.ProviderUserKey).UserName)
        Assert.Null(Membership.GetUser("nobody"))
        Assert.Null(Membership.GetUser(99999))
        user.Email = "ivy@example.com"
        user.IsApproved = False
        ' UpdateUser is expected to persist both the Email and IsApproved changes.
        Membership.UpdateUser(user)
        Assert.False(Membership.GetUser("ivy").IsApproved)
        Assert.Equal("ivy", Membership.GetUserNameByEmail("ivy@example.com"))
        Assert.True(Membership.Provider.UnlockUser("ivy"))
        ' UnlockUser is expected to return True even for a login that does not exist.
        Assert.True(Membership.Provider.UnlockUser("nobody"))
    End Sub

    <Fact>
    Public Sub M9_ActivityDateUpdatedAfterFiveMinutes()
        Create("jay")
        Dim user As MembershipUser = Membership.GetUser("jay")
        ' Backdating by an hour puts the activity past the five-minute threshold in the test name.
        ' A read with userIsOnline False must leave the date unchanged, while True stamps the
        ' current time.
        user.LastActivityDate = Now.AddHours(-1)
        Membership.UpdateUser(user)
        Assert.True(Membership.GetUser("jay", False).LastActivityDate < Now.AddMinutes(-30))
        Assert.True(Membership.GetUser("jay", True).LastActivityDate > Now.AddMinutes(-1))
        DrataVia.Library.CacheManagement.ClearAllCache()
        ' After all caches are cleared, the re-read date is still recent, which shows the stamp
        ' was stored and not only cached.
        Assert.True(Membership.GetUser("jay", False).LastActivityDate > Now.AddMinutes(-1))
    End Sub

    <Fact>
    Public Sub M11_to_M15_ListFindDeleteAndCount()
        Create("kim") : Create("kit") : Create("lea")
        Dim total As Integer
        ' GetAllUsers is expected in name order. Page index 1 with page size 2 holds the third
        ' user only, while the total reports all 3.
        Assert.Equal(New String() {"kim", "kit", "lea"}, Membership.GetAllUsers().Cast(Of MembershipUser).Select(Function(u) u.UserName).ToArray())
        Assert.Equal(1, Membership.Provider.GetAllUsers(1, 2, total).Count)
        Assert.Equal(3, total)
        ' FindUsersByName matches part of the name, so "ki" finds two; a page size of 1 returns
        ' one of them while the total stays 2.
        Assert.Equal(1, Membership.Provider.FindUsersByName("ki", 0, 1, total).Count)
        Assert.Equal(2, total)
        Assert.Equal(New String() {"kim", "kit"}, Membership.FindUsersByName("ki").Cast(Of MembershipUser).Select(Function(u) u.UserName).ToArray())
        Assert.Equal("lea", Membership.FindUsersByEmail("lea@").Cast(Of MembershipUser).Single().UserName)
        Assert.Equal("kit", Membership.GetUserNameByEmail("kit@example.org"))
        ' An unknown email gives "" rather than Nothing, and all three new users count as online.
        Assert.Equal("", Membership.GetUserNameByEmail("none@example.org"))
        Assert.Equal(3, Membership.GetNumberOfUsersOnline())

        ' Without related data, deletion removes the membership user but keeps the base record (Id
        ' above 0). With related data the base record goes too, and GetUserbyLogin then returns Id
        ' 0.
        Assert.True(Membership.DeleteUser("kim", False))
        Assert.Null(Membership.GetUser("kim"))
        Assert.True(DrataVia.User.UserBase.GetUserbyLogin("kim").Id > 0)
        Assert.Equal("kit", Membership.FindUsersByName("ki").Cast(Of MembershipUser).Single().UserName)
        Assert.True(Membership.DeleteUser("kit", True))
        Assert.Equal(0, DrataVia.User.UserBase.GetUserbyLogin("kit").Id)
        Assert.False(Membership.DeleteUser("nobody", True))
        ' Only the one remaining user is still counted as online.
        Assert.Equal(1, Membership.GetNumberOfUsersOnline())
    End Sub

    <Fact>
    Public Sub M15_WindowsAuthentication()
        Create("mo")
        ' Under Windows authentication, a "DOM\" logon is expected to map to "mo". Password
        ' operations then just succeed, returning True or "". The mode is switched back in Finally
        ' so that other tests run with forms authentication.
        UseWindowsAuthentication(True)
        Try
            Request()
            Assert.True(Membership.Provider.ChangePassword("DOM\mo", "any", "any"))
            Assert.Equal("", Membership.Provider.GetPassword("DOM\mo", Nothing))
            Assert.Equal("", Membership.Provider.ResetPassword("DOM\mo", Nothing))
            Assert.True(Membership.Provider.UnlockUser("DOM\mo"))
            Assert.True(Membership.DeleteUser("DOM\mo"))
        Finally
            UseWindowsAuthentication(False)
        End Try
    End Sub

End Class
