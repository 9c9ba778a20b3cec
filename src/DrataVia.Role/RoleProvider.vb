' Adapts the framework's role store to the ASP.NET RoleProvider contract. It turns user and role
' names into ids and hands the work to WFRoles or to DataMapping queries. A role name that
' IsNumeric accepts is read as an id, and a user name as an id, Windows logon or login, depending
' on its form and the authentication setting. State between calls lives in two caches: per-user
' role arrays under "WFROLE_" plus the upper-cased name, which the add and remove methods clear,
' and per user-and-role answers under "ISINROLE_", which only expire with time.
Imports DrataVia.Library.Settings
Imports DrataVia.Library.CacheManagement
Imports DrataVia.Monitoring
Imports DrataVia.Monitoring.Events
Imports System.Configuration.Provider
Imports DrataVia.ValueObjects
Imports DrataVia.Data


Public Class RoleProvider
    Inherits System.Web.Security.RoleProvider

#Region " Role API "

    ''' <summary>
    ''' Any alias that IsNumeric accepts goes to the id lookup, so a role named "12" is reached as
    ''' role 12 rather than by its name.
    ''' </summary>
    Private Function GetRole(ByVal RoleAlias As String, Optional ByVal FullLoad As Boolean = False) As ValueObjects.Role
        Raise(EventTypes.DebugInfo, "Role", "GetRole Start", EventCodes.GenericList, Nothing)

        If IsNumeric(RoleAlias) Then
            Return WFRoles.GetRole(CInt(RoleAlias), FullLoad)
        Else
            Return WFRoles.GetRolebyName(RoleAlias, FullLoad)
        End If
    End Function

    ''' <summary>
    ''' "42" loads user 42 by id; anything else is looked up as a Windows logon under Windows
    ''' authentication and as a login otherwise. The length check sends strings of 11 or more
    ''' characters, such as "-2147483648", down the name path even when IsInt32 accepts them.
    ''' </summary>
    Private Function GetUser(ByVal UserName As String, Optional ByVal FullLoad As Boolean = False) As UserBase
        If DrataVia.Library.Validation.IsInt32(UserName) AndAlso UserName.Length < 11 Then
            Return User.UserBase.GetUser(Int32.Parse(UserName), FullLoad)
        Else
            If DrataVia.Library.Settings.IsWindowsAuthentication Then
                Return User.UserBase.GetUserbyWinLogon(UserName, FullLoad)
            Else
                Return User.UserBase.GetUserbyLogin(UserName, FullLoad)
            End If
        End If
    End Function

#End Region

#Region " RoleProvider "

    ''' <summary>
    ''' Names that do not resolve to a user with a nonzero id are skipped silently, and the
    ''' collected ids are then appended to each role in turn. A missing role throws an
    ''' ArgumentException only after earlier roles in roleNames have already received the users. If
    ''' no name resolves, UsersProcessed is passed on as Nothing.
    ''' </summary>
    Public Overrides Sub AddUsersToRoles(ByVal usernames() As String, ByVal roleNames() As String)
        Dim UsersProcessed() As Integer
        Dim UserIterator As UserBase
        For idx As Integer = 0 To usernames.Length - 1
            UserIterator = GetUser(usernames(idx))
            If UserIterator IsNot Nothing AndAlso UserIterator.Id <> 0 Then
                If UsersProcessed Is Nothing Then
                    ReDim UsersProcessed(0)
                Else
                    ReDim Preserve UsersProcessed(UBound(UsersProcessed) + 1)
                End If
                UsersProcessed(UBound(UsersProcessed)) = UserIterator.Id
            End If

            ' The cached role array is dropped for every name given, resolved or not, under the
            ' same upper-cased key that GetRolesFromCache reads, so the next GetRolesForUser
            ' rebuilds it.
            DrataVia.Library.CacheManagement.RemoveFromCache("WFROLE_" & usernames(idx).ToUpper)
        Next

        Dim RoleIterator As ValueObjects.Role
        For idx As Short = 0 To roleNames.Length - 1
            RoleIterator = GetRole(roleNames(idx))
            If RoleIterator Is Nothing OrElse RoleIterator.Id = 0 Then
                Throw New ArgumentException("Role not found :" & roleNames(idx))
            End If

            WFRoles.AppendUsersToRole(RoleIterator.Id, UsersProcessed)
        Next

    End Sub

    ''' <summary>
    ''' Always reports the fixed name; any value assigned is ignored.
    ''' </summary>
    Public Overrides Property ApplicationName() As String
        Get
            Return "WFFramework"
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    ''' <summary>
    ''' Creates an enabled role that is neither a system role nor a Windows role, owned by the
    ''' global owner. Every exception, including the validation failures below and a failed add, is
    ''' raised as an Error event and thrown on to the caller.
    ''' </summary>
    Public Overrides Sub CreateRole(ByVal roleName As String)
        Try
            If roleName.IndexOf(",") >= 0 OrElse roleName.IndexOf(";") >= 0 Then
                Throw New ProviderException("Rolename must not have , or ; ")
            End If

            ' The lookup result is reused as the new role below. This relies on a missing role
            ' coming back as an empty Role with Id 0 rather than Nothing.
            Dim RoleInfo As ValueObjects.Role = GetRole(roleName)
            If Not RoleInfo Is Nothing AndAlso RoleInfo.Id <> 0 Then
                Throw New ProviderException(String.Format("Role {0} already exists. Cannot Create.", roleName))
            End If
            With RoleInfo
                .Enabled = True
                .Name = roleName
                .Owner = New Owner(-1, "Global") 'Me.ApplicationName will break relational integrity. Search systemrole for 'Global' for beginning of chain.
                .SystemRole = False
                .WinRole = False
            End With

            ' A return of -1 from AddRole counts as failure; any other value counts as success.
            If WFRoles.AddRole(RoleInfo) = -1 Then Throw New ProviderException(String.Format("Role {0} could not be created.", roleName))

        Catch raisedException As Exception
            Raise(EventTypes.Error, "Role Manager", "AddRole Error : " & raisedException.Message, EventCodes.GenericList, raisedException)
            Throw
        End Try
    End Sub

    Public Overrides Function DeleteRole(ByVal roleName As String, ByVal throwOnPopulatedRole As Boolean) As Boolean

        ' Without the populated-role check, the role is deleted at once. A numeric name is deleted
        ' as that id without first checking that it exists, and a name that finds no role returns
        ' False.
        If Not throwOnPopulatedRole Then
            'This query is faster than the full load, but does not give the same type of error and is not atomic this way.
            If IsNumeric(roleName) Then
                Return WFRoles.DeleteRole(CInt(roleName))
            Else
                Dim RoleInfo As ValueObjects.Role = WFRoles.GetRolebyName(roleName)
                If RoleInfo Is Nothing OrElse RoleInfo.Id = 0 Then
                    Return False
                End If

                Return WFRoles.DeleteRole(RoleInfo.Id)
            End If
        End If


        ' The full load fills Users and RoleGroups for the checks below. A role with either
        ' attached throws a ProviderException and is left in place.
        Dim Role As ValueObjects.Role = GetRole(roleName, True)

        If Role.Users.Count > 0 Then
            Throw New ProviderException("Role has users attached.")
        ElseIf Role.RoleGroups.Count > 0 Then
            Throw New ProviderException("Role is attached to RoleGroup.")
        End If

        Return WFRoles.DeleteRole(Role.Id)
    End Function

    ''' <summary>
    ''' Gathers the users tied to the role directly, plus those tied through any role group holding
    ''' it, keeping only those whose user name is Like usernameToMatch. Returns their Windows logons
    ''' or logins according to the authentication setting.
    ''' </summary>
    Public Overrides Function FindUsersInRole(ByVal roleName As String, ByVal usernameToMatch As String) As String()

        Raise(EventTypes.DebugInfo, "Role", "FindUsersInRole Start", EventCodes.GenericList, Nothing)
        Dim SortFields As New List(Of ISortCriteria)
        Dim Filters As New List(Of IFilter)

        If DrataVia.Library.Settings.IsWindowsAuthentication Then
            SortFields.Add(DataMapping.Expressions.CreateSortCriteria("WinLogon", True))
            Filters.Add(DataMapping.Expressions.CreateFilter("WinLogon", IListFilter.CompareType.Like, usernameToMatch, True))
        Else
            SortFields.Add(DataMapping.Expressions.CreateSortCriteria("Login", True))
            Filters.Add(DataMapping.Expressions.CreateFilter("Login", IListFilter.CompareType.Like, usernameToMatch, True))
        End If

        Dim SubFilters As New List(Of ISubFilter)
        ' Matches by exact id for a numeric roleName and by Like on the name otherwise. The same
        ' sub-filter first filters users, then finds the role groups that contain the role.
        Dim RolesFilter As ISubFilter = DataMapping.Expressions.CreateSubFilter("Roles")
        If IsNumeric(roleName) Then
            RolesFilter.AddFilter(DataMapping.Expressions.CreateFilter("Id", IListFilter.CompareType.Equals, CInt(roleName), True))
        Else
            RolesFilter.AddFilter(DataMapping.Expressions.CreateFilter("Name", IListFilter.CompareType.Like, roleName, True))
        End If
        SubFilters.Add(RolesFilter)

        Dim Users As ArrayList = DataMapping.ListItems(GetType(UserBase), "", False, SortFields, Filters, SubFilters, 0, 0)

        Dim ReturnUsers() As String

        Dim RoleGroups As ArrayList = DataMapping.ListItems(GetType(RoleGroup), "", False, Nothing, Nothing, SubFilters, 0, 0)
        If RoleGroups.Count > 0 Then

            Dim RoleGroupIds As New ArrayList
            For idx As Short = 0 To RoleGroups.Count - 1
                RoleGroupIds.Add(RoleGroups(idx).Id)
            Next

            ' SubFilters is replaced so the second query matches membership of the found groups by
            ' id, while keeping the same sort and name filter.
            SubFilters = New List(Of ISubFilter)
            Dim RoleGroupsFilter As ISubFilter = DataMapping.Expressions.CreateSubFilter("RoleGroups")
            RoleGroupsFilter.AddFilter(DataMapping.Expressions.CreateInFilter("Id", RoleGroupIds, False))
            SubFilters.Add(RoleGroupsFilter)

            Dim UsersinRoleGroup As ArrayList = DataMapping.ListItems(GetType(UserBase), "", False, SortFields, Filters, SubFilters, 0, 0)
            If UsersinRoleGroup.Count > 0 Then
                For idx As Short = 0 To UsersinRoleGroup.Count - 1
                    ' ArrayList.Contains compares with Equals, so a user reached both ways appears
                    ' once only if UserBase equality treats the two loaded objects as equal.
                    If Not Users.Contains(UsersinRoleGroup(idx)) Then
                        Users.Add(UsersinRoleGroup(idx))
                    End If
                Next
            End If
        End If

        Dim tmpRow As UserBase
        For Each tmpRow In Users

            ' The array grows one slot per user. With no match, the loop never runs and Nothing is
            ' returned rather than an empty array.
            If ReturnUsers Is Nothing Then
                ReDim ReturnUsers(0)
            Else
                ReDim Preserve ReturnUsers(UBound(ReturnUsers) + 1)
            End If
            If DrataVia.Library.Settings.IsWindowsAuthentication Then
                ReturnUsers(UBound(ReturnUsers)) = tmpRow.WinLogon
            Else
                ReturnUsers(UBound(ReturnUsers)) = tmpRow.Login
            End If

        Next

        Raise(EventTypes.DebugInfo, "Role", "FindUsersInRole End", EventCodes.GenericList, Nothing)

        Return ReturnUsers
    End Function

    ''' <summary>
    ''' Returns role ids rather than names, each converted to a string as it is stored. With no
    ''' roles, Nothing is returned. The CType requires ListRoles to hand back an ArrayList.
    ''' </summary>
    Public Overrides Function GetAllRoles() As String()
        Dim Roles As ArrayList = CType(WFRoles.ListRoles(Nothing, Nothing, Nothing, 0, 0), ArrayList)
        Dim RolesReturn() As String
        Dim iterator As Short
        For iterator = 0 To Roles.Count - 1
            If RolesReturn Is Nothing Then
                ReDim RolesReturn(0)
            Else
                ReDim Preserve RolesReturn(UBound(RolesReturn) + 1)
            End If
            RolesReturn(UBound(RolesReturn)) = Roles.Item(iterator).Id
        Next

        Return RolesReturn
    End Function

    Public Overrides Function GetRolesForUser(ByVal username As String) As String()
        Return GetRolesFromCache(username)
    End Function

    ''' <summary>
    ''' Slot 0 holds a marker and the later slots hold the ids of the user's roles, including those
    ''' reached through role groups. For a user with a positive id and roles 3 and 5, Results.Count
    ''' is 2, ReDim(2) makes three slots, and the result is {"-2", "3", "5"}; a user with no roles
    ''' gets {"-2"}.
    ''' </summary>
    Private Function GetRolesFromCache(ByVal username As String) As String()
        Raise(EventTypes.DebugInfo, "Role", "GetRolesFromCache Start", EventCodes.GenericList, Nothing)

        ' Because the key is the upper-cased name, differently cased spellings share one entry.
        Dim ReturnVal() As String = DrataVia.Library.CacheManagement.GetFromCache("WFROLE_" & username.ToUpper)
        If Not ReturnVal Is Nothing Then
            Return ReturnVal
        End If

        Dim UserInfo As UserBase = GetUser(username, True)
        Dim Results As IList(Of ValueObjects.Role) = WFRoles.ListUserRoles(UserInfo.Id, True)
        ReDim ReturnVal(0)

        ' When ListUserRoles gives Nothing, a one-slot array holding Nothing is returned and
        ' nothing is cached.
        If Results Is Nothing Then Return ReturnVal

        If Results.Count > 0 Then
            ReDim ReturnVal(Results.Count)
        End If

        ' The marker is "-2" for a user found with a positive id and "-6" otherwise.
        If Not UserInfo Is Nothing AndAlso UserInfo.Id > 0 Then
            ReturnVal(0) = "-2"
        Else
            ReturnVal(0) = "-6"
        End If

        For idx As Short = 0 To Results.Count - 1
            ReturnVal(idx + 1) = Results(idx).Id
        Next

        ' Later calls are served from this entry until AddUsersToRoles or RemoveUsersFromRoles
        ' removes it.
        DrataVia.Library.CacheManagement.SaveToCache("WFROLE_" & username.ToUpper, ReturnVal)

        Return ReturnVal
    End Function

    ''' <summary>
    ''' Starts from the fully loaded role's direct users and adds the users of every role group
    ''' containing the role. Nothing is returned both for an unknown role and for a role with no
    ''' users.
    ''' </summary>
    Public Overrides Function GetUsersInRole(ByVal roleName As String) As String()
        Raise(EventTypes.DebugInfo, "Role", "GetUsersInRole Start", EventCodes.GenericList, Nothing)

        Dim RoleInfo As ValueObjects.Role = GetRole(roleName, True)
        If RoleInfo Is Nothing OrElse RoleInfo.Id = 0 Then
            Return Nothing
        End If

        Dim Users As IList(Of UserBase) = RoleInfo.Users

        Dim SubFilters As New List(Of ISubFilter)
        Dim RolesFilter As ISubFilter = DataMapping.Expressions.CreateSubFilter("Roles")
        If IsNumeric(roleName) Then
            RolesFilter.AddFilter(DataMapping.Expressions.CreateFilter("Id", IListFilter.CompareType.Equals, CInt(roleName), True))
        Else
            RolesFilter.AddFilter(DataMapping.Expressions.CreateFilter("Name", IListFilter.CompareType.Like, roleName, True))
        End If
        SubFilters.Add(RolesFilter)

        ' The group query runs in a named DataMapping session, which is destroyed after the group
        ' members have been merged and before their names are read.
        Dim SessionName As String = DataMapping.CreateSession(GetType(UserBase))

        Dim RoleGroups As ArrayList = DataMapping.ListItems(GetType(RoleGroup), SessionName, False, Nothing, Nothing, SubFilters, 0, 0)

        If RoleGroups.Count > 0 Then
            For idx As Short = 0 To RoleGroups.Count - 1
                If RoleGroups(idx).Users.Count > 0 Then
                    For jdx As Short = 0 To RoleGroups(idx).Users.Count - 1
                        If Not Users.Contains(RoleGroups(idx).Users(jdx)) Then
                            Users.Add(RoleGroups(idx).Users(jdx))
                        End If
                    Next
                End If
            Next
        End If

        Dim UserList() As String
        DataMapping.DestroySession(SessionName)
        For Iterator As Short = 0 To Users.Count - 1
            If UserList Is Nothing Then
                ReDim UserList(0)
            Else
                ReDim Preserve UserList(UBound(UserList) + 1)
            End If
            If DrataVia.Library.Settings.IsWindowsAuthentication Then
                UserList(UBound(UserList)) = Users.Item(Iterator).WinLogon
            Else
                UserList(UBound(UserList)) = Users.Item(Iterator).Login
            End If
        Next

        Raise(EventTypes.DebugInfo, "Role", "GetUsersInRole End", EventCodes.GenericList, Nothing)
        Return UserList
    End Function

    ''' <summary>
    ''' Unlike GetRolesForUser, this checks only roles linked to the user directly, not those
    ''' reached through role groups. It needs a current HttpContext for its cache.
    ''' </summary>
    Public Overrides Function IsUserInRole(ByVal username As String, ByVal roleName As String) As Boolean


        ' The key uses username and roleName exactly as given, so "Bob" and "bob" are cached
        ' apart, and no membership change clears these entries.
        If System.Web.HttpContext.Current.Cache("ISINROLE_" & username & "_" & roleName) IsNot Nothing Then
            Return System.Web.HttpContext.Current.Cache("ISINROLE_" & username & "_" & roleName)
        End If


        Dim ReturnVal As Boolean = False
        Dim UserInfo As UserBase = GetUser(username, True)

        If Not UserInfo Is Nothing AndAlso UserInfo.Id > 0 Then
            Dim Iterator As Short
            For Iterator = 0 To UserInfo.Roles.Count - 1
                ' A numeric roleName such as "12" matches role id 12 or a role named "12"; other
                ' names match case-insensitively. Or evaluates both sides every time.
                If (IsNumeric(roleName) AndAlso UserInfo.Roles.Item(Iterator).Id = roleName) Or _
                 UserInfo.Roles.Item(Iterator).Name.ToLower = roleName.ToLower Then
                    ReturnVal = True
                    Exit For
                End If
            Next
        End If

        ' True and False answers alike are kept for the minutes set in WFFramework.Cache.Static,
        ' or 5 if unset, as an absolute expiry. Cache.Add leaves an entry already stored by
        ' another call in place.
        Dim Expiration As Integer = DrataVia.Library.Settings.GetSetting("WFFramework.Cache.Static", 5)
        System.Web.HttpContext.Current.Cache.Add("ISINROLE_" & username & "_" & roleName, ReturnVal, Nothing, Now.AddMinutes(Expiration), TimeSpan.Zero, System.Web.Caching.CacheItemPriority.Normal, Nothing)

        Return ReturnVal
    End Function

    ''' <summary>
    ''' Unlike AddUsersToRoles, the role cache is cleared only for names that resolve to a user, and
    ''' missing roles are skipped instead of throwing.
    ''' </summary>
    Public Overrides Sub RemoveUsersFromRoles(ByVal usernames() As String, ByVal roleNames() As String)
        Dim UsersProcessed() As Integer
        Dim UserIterator As UserBase
        For idx As Integer = 0 To usernames.Length - 1
            UserIterator = GetUser(usernames(idx))
            If UserIterator IsNot Nothing AndAlso UserIterator.Id <> 0 Then
                If UsersProcessed Is Nothing Then
                    ReDim UsersProcessed(0)
                Else
                    ReDim Preserve UsersProcessed(UBound(UsersProcessed) + 1)
                End If
                UsersProcessed(UBound(UsersProcessed)) = UserIterator.Id

                DrataVia.Library.CacheManagement.RemoveFromCache("WFROLE_" & usernames(idx).ToUpper)
            End If
        Next

        Dim RoleIterator As ValueObjects.Role
        For idx As Short = 0 To roleNames.Length - 1
            RoleIterator = GetRole(roleNames(idx))
            If RoleIterator IsNot Nothing AndAlso RoleIterator.Id <> 0 Then
                WFRoles.RemoveUsersFromRole(RoleIterator.Id, UsersProcessed)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A role exists when the lookup, by id for numeric names and by name otherwise, gives a Role
    ''' with a nonzero Id.
    ''' </summary>
    Public Overrides Function RoleExists(ByVal roleName As String) As Boolean
        Dim RoleInfo As ValueObjects.Role = GetRole(roleName)
        If RoleInfo Is Nothing OrElse RoleInfo.Id = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region


End Class
