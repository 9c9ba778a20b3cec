Imports Lorvavex.ADImport.ADReader
Imports Lorvavex.ADImport.Configuration
Imports Xunit

''' <summary>
''' Runs against the directory stand-in (stubs/directory/start.sh) on 127.0.0.1.
''' </summary>
Public Class ADReaderTests
    Inherits TestHost

    ''' <summary>
    ''' Builds a fresh settings object on every call, so tests that change Domain, filters or
    ''' credentials on their copy never affect a later call; ImportRoles is on because the role
    ''' listings below are expected to come back empty when it is off.
    ''' </summary>
    Public Shared Function Provider() As ADProvider
        Return New ADProvider With {.ImportAlias = "CORP", .LDAPPath = "LDAP://127.0.0.1/DC=corp,DC=local",
                                    .UserName = "svc-import", .UserPWD = "Import-Pass-1", .ImportRoles = True}
    End Function

    ''' <summary>
    ''' The braced entry joins two attributes around the literal dot, so givenName and sn give
    ''' "Ana.Silva"; Format is the parse pattern for the birthDate text; Title is expected on
    ''' UserComplement rather than on UserInfo.
    ''' </summary>
    Public Shared Function UserFields() As Fields
        Return New Fields From {
            New Field With {.ADProperty = "mail", .LorvavexProperty = "Email"},
            New Field With {.ADProperty = "{givenName}.{sn}", .LorvavexProperty = "FullName"},
            New Field With {.ADProperty = "birthDate", .LorvavexProperty = "BirthDate", .Format = "dd/MM/yyyy"},
            New Field With {.ADProperty = "title", .LorvavexProperty = "Title"}}
    End Function

    ''' <summary>
    ''' ToDictionary throws on a repeated key, so every listing passed through here must yield one
    ''' entry per WinLogon.
    ''' </summary>
    Private Shared Function ByLogon(ByVal Users As IEnumerable(Of ADImportedUser)) As Dictionary(Of String, ADImportedUser)
        Return Users.ToDictionary(Function(u) u.WinLogon)
    End Function

    <Fact>
    Public Sub A1_ListADUsers()
        Dim settings As ADProvider = Provider()
        ' MissingEmailDomain is expected to matter only for an account without a mail value: ana
        ' keeps her own address, while bruno is given logon@MissingEmailDomain.
        settings.MissingEmailDomain = "mail.corp.local"
        Dim users = ByLogon(ADImport.ListADUsers(settings, UserFields(), 0))
        Assert.Equal(New String() {"ana", "bruno", "carla"}, users.Keys.OrderBy(Function(k) k).ToArray())
        Dim ana As ADImportedUser = users("ana")
        Assert.Equal("Ana.Silva", ana.UserInfo.FullName)
        Assert.Equal("ana.silva@corp.local", ana.UserInfo.Email)
        Assert.Equal(New Date(1990, 5, 17), ana.UserInfo.BirthDate.Value)
        Assert.Equal("Sales Manager", ana.UserComplement.Title)
        Assert.Equal("bruno@mail.corp.local", users("bruno").UserInfo.Email)
        ' An account with no mapped complement values is expected to get no UserComplement at all,
        ' and carla's Login stays empty under these settings.
        Assert.Null(users("bruno").UserComplement)
        Assert.Equal("", users("carla").UserInfo.Login)
        ' Equality is expected to ignore the case of WinLogon: a user holding only "ANA" must hash
        ' and compare equal to ana, so the set keeps one entry, and Equals(Nothing) must return
        ' False instead of throwing.
        Assert.Single(New HashSet(Of ADImportedUser)({ana, New ADImportedUser With {.UserInfo = New DrataVia.Objects.UserInfo With {.WinLogon = "ANA"}}}))
        Assert.False(ana.Equals(Nothing))
        ' A Nothing field list still lists every account, and the last argument caps the count: 0
        ' means no cap, while 2 returns two of the three.
        Assert.Equal(3, ADImport.ListADUsers(Provider(), Nothing, 0).Count)
        Assert.Equal(2, ADImport.ListADUsers(settings, UserFields(), 2).Count)
        ' UserFilter is an LDAP filter that narrows the search; the second case also clears
        ' MissingEmailDomain and Domain, so empty and Nothing values must be tolerated there.
        settings.UserFilter = "(sAMAccountName=c*)"
        Assert.Equal("carla", ADImport.ListADUsers(settings, UserFields(), 0).Single().WinLogon)
        settings.UserFilter = "(sAMAccountName=b*)" : settings.MissingEmailDomain = "" : settings.Domain = Nothing
        Assert.Equal("bruno", ADImport.ListADUsers(settings, UserFields(), 0).Single().WinLogon)
    End Sub

    <Fact>
    Public Sub A1_DomainLogonsAndLogins()
        Dim settings As ADProvider = Provider()
        ' With Domain set, WinLogon becomes "corp.local\bruno". Bruno has no mail value and
        ' MissingEmailDomain is unset, so the expected address is built from Domain plus ".com".
        ' AppendDomainToLogin puts the same prefix on Login.
        settings.Domain = "corp.local"
        settings.AppendDomainToLogin = True
        Dim users = ByLogon(ADImport.ListADUsers(settings, UserFields(), 0))
        Dim bruno As ADImportedUser = users("corp.local\bruno")
        Assert.Equal("bruno@corp.local.com", bruno.UserInfo.Email)
        Assert.Equal("corp.local\bruno", bruno.UserInfo.Login)

        settings.Domain = ""
        settings.AppendDomainToLogin = False
        ' With no domain and AppendOUToLogin on, the Login mapped from sAMAccountName is expected
        ' to be prefixed with the account's OU name, giving "IT\carla".
        settings.AppendOUToLogin = True
        Dim withLogin As Fields = UserFields()
        withLogin.Add(New Field With {.ADProperty = "sAMAccountName", .LorvavexProperty = "Login"})
        Assert.Equal("IT\carla", ByLogon(ADImport.ListADUsers(settings, withLogin, 0))("carla").UserInfo.Login)
    End Sub

    <Fact>
    Public Sub A2_ListADUsersFromRoles()
        Dim settings As ADProvider = Provider()
        ' ImportRoleUsers makes ListADUsers take its users from the members of groups matching
        ' RolesFilter; "(cn=IT*)" matches only the IT group, and carla is the only listed member
        ' expected from it.
        settings.ImportRoleUsers = True
        settings.RolesFilter = "(cn=IT*)"
        Assert.Equal("carla", ADImport.ListADUsers(settings, UserFields(), 0).Single().WinLogon)
        settings.RolesFilter = ""
        ' An empty RolesFilter takes every group; members of more than one group must appear once,
        ' giving three logons, and the limit argument of 1 caps the result to one.
        Assert.Equal(New String() {"ana", "bruno", "carla"}, ADImport.ListADUsersFromRoles(settings, UserFields(), 0).Select(Function(u) u.WinLogon).OrderBy(Function(l) l).ToArray())
        Assert.Equal(1, ADImport.ListADUsersFromRoles(settings, UserFields(), 1).Count)
        Dim appended As New List(Of ADImportedUser)
        ' AppendRoleUsers adds the members of the group with that DN to the caller's list, capped
        ' at 10 here; the Sales group is expected to give two.
        ADImport.AppendRoleUsers(appended, "CN=Sales Team,OU=Sales,DC=corp,DC=local", UserFields(), settings, 10)
        Assert.Equal(2, appended.Count)
        settings.ImportRoles = False
        Assert.Empty(ADImport.ListADUsersFromRoles(settings, UserFields(), 0))
    End Sub

    <Fact>
    Public Sub A3_ListADRoles()
        Dim settings As ADProvider = Provider()
        ' RoleNameFormat is a composite format with {0} standing for the group name, so "Sales
        ' Team" becomes "AD_Sales Team".
        settings.RoleNameFormat = "AD_{0}"
        Dim roles = ADImport.ListADRoles(settings).ToDictionary(Function(r) r.RoleName)
        Assert.Equal(New String() {"AD_Empty", "AD_IT (Admins)", "AD_Sales Team"}, roles.Keys.OrderBy(Function(k) k).ToArray())
        ' A role's Users holds member logons; the IT group lists one logon that never appears in
        ' the user listings above.
        Assert.Equal(New String() {"carla", "dario"}, roles("AD_IT (Admins)").Users.OrderBy(Function(u) u).ToArray())
        Assert.True(roles("AD_Sales Team").Enabled)
        Assert.False(roles("AD_Empty").Enabled)
        ' Role equality is expected to ignore the case of the name, so "ad_empty" matches
        ' "AD_Empty" in the set; Equals(Nothing) must return False.
        Assert.Single(New HashSet(Of ADImportedRole)({roles("AD_Empty"), New ADImportedRole With {.RoleInfo = New DrataVia.Objects.Role With {.Name = "ad_empty"}}}))
        Assert.False(roles("AD_Empty").Equals(Nothing))
        settings.Domain = "corp.local"
        ' With Domain set, the member logons returned by ListRoleUsers are expected to be
        ' domain-qualified.
        Assert.Equal("corp.local\ana", ADImport.ListRoleUsers("CN=Sales Team,OU=Sales,DC=corp,DC=local", settings).First())
        settings.ImportRoles = False
        Assert.Empty(ADImport.ListADRoles(settings))
    End Sub

    <Fact>
    Public Sub A4_Connection()
        Dim settings As ADProvider = Provider()
        ' A failed bind must give an empty role list rather than an exception. EncryptedUser then
        ' carries "UserName=...|UserPWD=..." pairs whose credentials are expected to win over the
        ' wrong plain password.
        settings.UserPWD = "wrong"
        Assert.Empty(ADImport.ListADRoles(settings))
        settings.EncryptedUser = DrataVia.Library.Encryption.Encrypt("UserName=svc-import|UserPWD=Import-Pass-1")
        Assert.Equal(3, ADImport.ListADRoles(settings).Count)
        settings = Provider()
        ' Setting Domain, or giving the port explicitly in LDAPPath, must still connect and list
        ' all three roles.
        settings.Domain = "corp.local"
        Assert.Equal(3, ADImport.ListADRoles(settings).Count)
        settings.LDAPPath = "LDAP://127.0.0.1:389/DC=corp,DC=local"
        Assert.Equal(3, ADImport.ListADRoles(settings).Count)
    End Sub

    <Fact>
    Public Sub A4_EachProviderItsOwnPathAndLDAPS()
        Dim branch As ADProvider = Provider()
        ' This provider uses the LDAPS scheme and is rooted at the Sales OU. The default provider
        ' sees three users before and three roles after the branch sees two, so no path or
        ' connection carries over between providers.
        branch.LDAPPath = "LDAPS://127.0.0.1/OU=Sales,DC=corp,DC=local"
        Assert.Equal(3, ADImport.ListADUsers(Provider(), UserFields(), 0).Count)
        Assert.Equal(2, ADImport.ListADUsers(branch, UserFields(), 0).Count)
        Assert.Equal(3, ADImport.ListADRoles(Provider()).Count)
    End Sub

    <Fact>
    Public Sub A5_GetOUName()
        ' GetOUName reads the OU parts of the DN and joins them from the outermost, so
        ' OU=Sales,OU=EU gives "EU\Sales"; a DN with no OU gives "".
        Dim entry As New System.DirectoryServices.Protocols.SearchResultEntry("CN=Ana,OU=Sales,OU=EU,DC=corp,DC=local")
        Assert.Equal("EU\Sales", ADImport.GetOUName(entry))
        Assert.Equal("", ADImport.GetOUName(New System.DirectoryServices.Protocols.SearchResultEntry("CN=svc,DC=corp,DC=local")))
    End Sub

End Class
