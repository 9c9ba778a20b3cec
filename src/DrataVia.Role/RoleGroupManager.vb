' Manages role groups and their many-to-many links to users and roles through DataMapping, raising
' a Debug event on each success and an Error event on each failure. Each link method loads the
' owning entity by id, edits its collection in memory, then writes it back with a single
' UpdateItem call. Reads keep results in the ASP.NET cache under "USERROLEGRPS_" plus a user id
' and "FULLROLEGRP_" plus a group id, and every writer removes the affected keys so the next read
' reloads from storage. Public methods catch every exception and return -1, False or Nothing
' instead, so a caller sees a failure only through that value. Methods that touch
' HttpContext.Current need a live request; outside one the access throws and ends in the catch.
Imports DrataVia.ValueObjects
Imports DrataVia.Data
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports System.Web

Public Class RoleGroupManager
    Implements IRoleGroupManager
    
    ''' <summary>
    ''' Routes RoleGroup persistence to the connection alias named by the
    ''' WFFramework.ConnectionAlias setting; with the setting absent or empty, no mapping is added
    ''' and DataMapping uses whatever connection it would otherwise pick.
    ''' </summary>
    Public Sub New()
        Dim sAlias As String = Settings.GetSetting("WFFramework.ConnectionAlias", "")
        If sAlias <> "" Then
            DataMapping.AddConnStringMapping(GetType(RoleGroup).FullName(), sAlias)
        End If
    End Sub
    
    ''' <summary>
    ''' Returns RoleGroupInfo.Id as it stands after AddItem has stored the object, or -1 when
    ''' anything throws, including a Nothing argument.
    ''' </summary>
    Public Function AddRoleGroup(ByVal RoleGroupInfo As RoleGroup) As Integer Implements IRoleGroupManager.AddRoleGroup
        
        Try
            DataMapping.AddItem(RoleGroupInfo)
            Monitoring.Events.Raise(EventTypes.Debug, "AddRoleGroup", "RoleGroup : " & RoleGroupInfo.Name)
            Return RoleGroupInfo.Id
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "RoleGroup Management", "AddRoleGroup Error : " & ex.Message, , ex)
            Return -1
        End Try
        
    End Function
    
    ''' <summary>
    ''' Adds the given groups to a user's RoleGroups and saves the user once after the loop. An
    ''' empty array gives UBound -1, so the loop is skipped but the user is still saved and its
    ''' caches cleared. A Nothing array throws at UBound and returns False.
    ''' </summary>
    Public Function AppendRoleGroupstoUser(ByVal UserId As Integer, ByVal RoleGroupIds As Integer()) As Boolean Implements IRoleGroupManager.AppendRoleGroupstoUser
        
        Dim User As UserBase
        Dim RoleGroup As RoleGroup
        Dim X As Int16
        Dim sIDs As String
        Try
            User = New UserBase()
            RoleGroup = New RoleGroup()
            DataMapping.GetItem(User, UserId)
            If User.RoleGroups Is Nothing Then User.RoleGroups = New Generic.List(Of RoleGroup)
            sIDs = ""
            For X = 0 To UBound(RoleGroupIds)
                ' The fourth argument is the flag GetRoleGroup passes as FullLoad; here False
                ' loads each group without a full load. The same RoleGroup instance is refilled on
                ' every pass.
                DataMapping.GetItem(RoleGroup, RoleGroupIds(X), , False)
                ' Contains, under whatever equality RoleGroup defines, keeps an already linked
                ' group from being added a second time, so repeated ids in the array add one
                ' entry.
                If Not User.RoleGroups.Contains(RoleGroup) Then User.RoleGroups.Add(RoleGroup)
                ' Builds the id trail for the debug event; ids {3, 7} give "3;7;".
                sIDs = sIDs & RoleGroupIds(X) & ";"
            Next
            DataMapping.UpdateItem(User)
            ' Group id 0 is passed because no single group's cache applies, so only the
            ' "FULLROLEGRP_0" key is targeted besides the user's own keys.
            LimpaCache(User, 0)
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Debug, "AppendRoleGroupstoUser", "UserId : " & UserId & " IDs : " & sIDs)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "RoleGroup Management", "AppendRoleGroupstoUser Error : " & ex.Message, , ex)
            Return False
        End Try
        
    End Function
    
    ''' <summary>
    ''' Mirrors AppendRoleGroupstoUser with the group as owner and roles as members. No cache is
    ''' cleared here, so a "FULLROLEGRP_" entry for this group stays until it expires.
    ''' </summary>
    Public Function AppendRolesToRoleGroup(ByVal RoleGroupId As Integer, ByVal RoleIds As Integer()) As Boolean Implements IRoleGroupManager.AppendRolesToRoleGroup
        
        Dim Role As ValueObjects.Role
        Dim RoleGroup As RoleGroup
        Dim X As Int16
        Dim sIDs As String
        Try
            Role = New ValueObjects.Role()
            RoleGroup = New RoleGroup()
            DataMapping.GetItem(RoleGroup, RoleGroupId)
            If RoleGroup.Roles Is Nothing Then RoleGroup.Roles = New Generic.List(Of ValueObjects.Role)
            sIDs = ""
            For X = 0 To UBound(RoleIds)
                DataMapping.GetItem(Role, RoleIds(X), , False)
                If Not RoleGroup.Roles.Contains(Role) Then RoleGroup.Roles.Add(Role)
                sIDs = sIDs & RoleIds(X) & ";"
            Next
            DataMapping.UpdateItem(RoleGroup)
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Debug, "AppendRolesToRoleGroup", "RoleGroupId : " & RoleGroupId & " IDs : " & sIDs)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "RoleGroup Management", "AppendRolesToRoleGroup Error : " & ex.Message, , ex)
            Return False
        End Try
        
    End Function
    
    ''' <summary>
    ''' Links users to a group by editing the group's Users list and saving the group once.
    ''' </summary>
    Public Function AppendUsersToRoleGroup(ByVal RoleGroupId As Integer, ByVal UserIds As Integer()) As Boolean Implements IRoleGroupManager.AppendUsersToRoleGroup
        
        Dim User As UserBase
        Dim RoleGroup As RoleGroup
        Dim X As Int16
        Dim sIDs As String
        Try
            User = New UserBase()
            RoleGroup = New RoleGroup()
            DataMapping.GetItem(RoleGroup, RoleGroupId)
            If RoleGroup.Users Is Nothing Then RoleGroup.Users = New Generic.List(Of UserBase)
            sIDs = ""
            For X = 0 To UBound(UserIds)
                DataMapping.GetItem(User, UserIds(X), , False)
                ' Clears this user's cached group list and user entries together with the
                ' full-load entry for this group, so both sides reload after the save.
                LimpaCache(User, RoleGroupId)
                If Not RoleGroup.Users.Contains(User) Then RoleGroup.Users.Add(User)
                sIDs = sIDs & UserIds(X) & ";"
            Next
            DataMapping.UpdateItem(RoleGroup)
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Debug, "AppendUsersToRoleGroup", "RoleGroupId : " & RoleGroupId & " IDs : " & sIDs)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "RoleGroup Management", "AppendUsersToRoleGroup Error : " & ex.Message, , ex)
            Return False
        End Try
        
    End Function
    
    ''' <summary>
    ''' Removes the group's full-load cache entry before deleting the row, so GetRoleGroup with
    ''' FullLoad cannot keep answering with the deleted group.
    ''' </summary>
    Public Function DeleteRoleGroup(ByVal Id As Integer) As Boolean Implements IRoleGroupManager.DeleteRoleGroup
        
        Try
            HttpContext.Current.Cache.Remove("FULLROLEGRP_" & Id)
            DataMapping.DeleteItem(GetType(RoleGroup), Id)
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Debug, "DeleteRoleGroup", "Id : " & Id)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "RoleGroup Management", "DeleteRoleGroup Error : " & ex.Message, , ex)
            Return False
        End Try
        
    End Function
    
    ''' <summary>
    ''' Returns the group's Roles list as loaded; it can be Nothing, which is also what is returned
    ''' when the load throws.
    ''' </summary>
    Public Function ListRolesinGroup(ByVal RoleGroupId As Integer) As Generic.IList(Of ValueObjects.Role) Implements IRoleGroupManager.ListRolesinGroup
        
        Dim RoleGroup As RoleGroup
        Try
            RoleGroup = New RoleGroup()
            DataMapping.GetItem(RoleGroup, RoleGroupId)
            Return RoleGroup.Roles
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "RoleGroup Management", "ListRolesinGroup Error : " & ex.Message, , ex)
            Return Nothing
        End Try
        
    End Function
    
    ''' <summary>
    ''' Serves a user's groups from the cache when present, otherwise loads the user and caches its
    ''' RoleGroups list. A hit returns the same list object every caller received, so editing it
    ''' changes the cached copy.
    ''' </summary>
    Public Function ListUserRoleGroups(ByVal UserId As Integer) As Generic.IList(Of RoleGroup) Implements IRoleGroupManager.ListUserRoleGroups
        
        Dim sCACHE As String
        Dim aRolegrps As Generic.IList(Of RoleGroup)
        Dim User As UserBase
        Dim expireMinutes As Integer
        Try
            sCACHE = "USERROLEGRPS_" & UserId
            aRolegrps = HttpContext.Current.Cache(sCACHE)
            If Not aRolegrps Is Nothing Then
                Return aRolegrps
            Else
                User = New UserBase()
                ' Loads with the fourth flag True, the same flag GetRoleGroup uses for a full
                ' load, so the groups list is populated.
                DataMapping.GetItem(User, UserId, , True, True)
                ' Minutes the entry lives, defaulting to 5 when the setting is absent.
                expireMinutes = Settings.GetSetting("WFFramework.Cache.Static", 5)
                aRolegrps = User.RoleGroups
                ' Absolute expiry with TimeSpan.Zero as sliding window: with the default, an entry
                ' added at time t is dropped at t plus 5 minutes however often it is read.
                ' Cache.Add rejects a Nothing value, so a user without a RoleGroups list is not
                ' cached and the call returns Nothing through the catch.
                HttpContext.Current.Cache.Add(sCACHE, aRolegrps, Nothing, Now.AddMinutes(expireMinutes), TimeSpan.Zero, System.Web.Caching.CacheItemPriority.Normal, Nothing)
                Return aRolegrps
            End If
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "RoleGroup Management", "ListUserRoleGroups Error : " & ex.Message, , ex)
            Return Nothing
        End Try
        
    End Function
    
    ''' <summary>
    ''' Unlinks groups from a user. A user with no RoleGroups list returns True at once, with
    ''' nothing saved, no cache cleared and no debug event.
    ''' </summary>
    Public Function RemoveRoleGroupsFromUser(ByVal UserId As Integer, ByVal RoleGroupIds As Integer()) As Boolean Implements IRoleGroupManager.RemoveRoleGroupsFromUser
        
        Dim User As UserBase
        Dim RoleGroup As RoleGroup
        Dim X As Int16
        Dim sIDs As String
        Try
            User = New UserBase()
            RoleGroup = New RoleGroup()
            DataMapping.GetItem(User, UserId)
            If User.RoleGroups Is Nothing Then Return True
            sIDs = ""
            For X = 0 To UBound(RoleGroupIds)
                DataMapping.GetItem(RoleGroup, RoleGroupIds(X), , False)
                ' Contains guards Remove, so ids the user is not linked to are skipped without
                ' error but still appear in the logged trail.
                If User.RoleGroups.Contains(RoleGroup) Then User.RoleGroups.Remove(RoleGroup)
                sIDs = sIDs & RoleGroupIds(X) & ";"
            Next
            DataMapping.UpdateItem(User)
            LimpaCache(User, 0)
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Debug, "RemoveRoleGroupsFromUser", "UserId : " & UserId & " IDs : " & sIDs)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "RoleGroup Management", "RemoveRoleGroupsFromUser Error : " & ex.Message, , ex)
            Return False
        End Try
        
    End Function
    
    ''' <summary>
    ''' Unlinks roles from a group; like AppendRolesToRoleGroup it clears no cache, and a group with
    ''' no Roles list returns True without saving.
    ''' </summary>
    Public Function RemoveRolesFromRoleGroup(ByVal RoleGroupId As Integer, ByVal RoleIds As Integer()) As Boolean Implements IRoleGroupManager.RemoveRolesFromRoleGroup
        
        Dim Role As ValueObjects.Role
        Dim RoleGroup As RoleGroup
        Dim X As Int16
        Dim sIDs As String
        Try
            Role = New ValueObjects.Role()
            RoleGroup = New RoleGroup()
            DataMapping.GetItem(RoleGroup, RoleGroupId)
            If RoleGroup.Roles Is Nothing Then Return True
            sIDs = ""
            For X = 0 To UBound(RoleIds)
                DataMapping.GetItem(Role, RoleIds(X), , False)
                If RoleGroup.Roles.Contains(Role) Then RoleGroup.Roles.Remove(Role)
                sIDs = sIDs & RoleIds(X) & ";"
            Next
            DataMapping.UpdateItem(RoleGroup)
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Debug, "RemoveRoleGroupsFromUser", "RoleGroupId : " & RoleGroupId & " IDs : " & sIDs)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "RoleGroup Management", "RemoveRolesFromRoleGroup Error : " & ex.Message, , ex)
            Return False
        End Try
        
    End Function
    
    ''' <summary>
    ''' Unlinks users from a group, clearing each listed user's caches and the group's full-load
    ''' entry even when that user turns out not to be linked.
    ''' </summary>
    Public Function RemoveUsersFromRoleGroup(ByVal RoleGroupId As Integer, ByVal UserIds As Integer()) As Boolean Implements IRoleGroupManager.RemoveUsersFromRoleGroup
        
        Dim User As UserBase
        Dim RoleGroup As RoleGroup
        Dim X As Int16
        Dim sIDs As String
        Try
            User = New UserBase()
            RoleGroup = New RoleGroup()
            DataMapping.GetItem(RoleGroup, RoleGroupId)
            If RoleGroup.Users Is Nothing Then Return True
            sIDs = ""
            For X = 0 To UBound(UserIds)
                DataMapping.GetItem(User, UserIds(X), , False)
                LimpaCache(User, RoleGroupId)
                If RoleGroup.Users.Contains(User) Then RoleGroup.Users.Remove(User)
                sIDs = sIDs & UserIds(X) & ";"
            Next
            DataMapping.UpdateItem(RoleGroup)
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Debug, "RemoveUsersFromRoleGroup", "RoleGroupId : " & RoleGroupId & " IDs : " & sIDs)
            
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "RoleGroup Management", "RemoveUsersFromRoleGroup Error : " & ex.Message, , ex)
            Return False
        End Try
        
    End Function
    
    ''' <summary>
    ''' Drops the group's full-load cache entry before saving, so the next full load reads the
    ''' updated row; a Nothing argument throws at this first step and returns False.
    ''' </summary>
    Public Function UpdateRoleGroup(ByVal RoleGroupInfo As RoleGroup) As Boolean Implements IRoleGroupManager.UpdateRoleGroup
        
        Try
            HttpContext.Current.Cache.Remove("FULLROLEGRP_" & RoleGroupInfo.Id)
            DataMapping.UpdateItem(RoleGroupInfo)
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Debug, "UpdateRoleGroup", "RoleGroupId : " & RoleGroupInfo.Id & " Name : " & RoleGroupInfo.Name)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "RoleGroup Management", "UpdateRoleGroup Error : " & ex.Message, , ex)
            Return False
        End Try
        
    End Function
    
    ''' <summary>
    ''' Only full loads use the cache: they are read from and stored under "FULLROLEGRP_" plus the
    ''' id, while a plain load always goes to storage and is never cached.
    ''' </summary>
    Public Function GetRoleGroup(ByVal Id As Integer, Optional ByVal FullLoad As Boolean = False) As RoleGroup Implements IRoleGroupManager.GetRoleGroup
        
        Dim sCACHE As String
        Dim RoleGroupInfo As RoleGroup
        Dim expireMinutes As Integer
        Try
            sCACHE = "FULLROLEGRP_" & Id
            'pega do cache apenas se estiver pedindo a carga completa
            If FullLoad AndAlso Not HttpContext.Current.Cache(sCACHE) Is Nothing Then
                ' A cached entry with Id 0 is treated as a group that was not found and answered
                ' with Nothing rather than the empty object.
                If DirectCast(HttpContext.Current.Cache(sCACHE), RoleGroup).Id <> 0 Then
                    Return DirectCast(HttpContext.Current.Cache(sCACHE), RoleGroup)
                Else
                    Return Nothing
                End If
            End If
            RoleGroupInfo = New RoleGroup()
            DataMapping.GetItem(RoleGroupInfo, Id, , FullLoad)
            If FullLoad Then
                ' A missing result is replaced by a new RoleGroup, because Cache.Add rejects
                ' Nothing; that empty object is what later full loads of the same id find and turn
                ' into Nothing.
                If RoleGroupInfo Is Nothing Then
                    RoleGroupInfo = New RoleGroup()
                End If
                expireMinutes = Settings.GetSetting("WFFramework.Cache.Static", 5)
                HttpContext.Current.Cache.Add(sCACHE, RoleGroupInfo, Nothing, Now.AddMinutes(expireMinutes), TimeSpan.Zero, System.Web.Caching.CacheItemPriority.Normal, Nothing)
            End If
            Return RoleGroupInfo
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "RoleGroup Management", "GetRoleGroup Error : " & ex.Message, , ex)
            Return Nothing
        End Try
        
    End Function
    
    ''' <summary>
    ''' Passes paging and filtering through to DataMapping.ListItems. Each non-generic list is cast
    ''' to the generic List type ListItems takes; Nothing passes through as Nothing, while a list of
    ''' any other runtime type throws InvalidCastException and the method returns Nothing.
    ''' </summary>
    Public Function ListRoleGroups(Optional ByVal SortFields As System.Collections.IList = Nothing, Optional ByVal ListFilters As System.Collections.IList = Nothing, Optional ByVal ListSubFilters As System.Collections.IList = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As System.Collections.IList Implements IRoleGroupManager.ListRoleGroups
        
        Try
            Return DataMapping.ListItems(GetType(RoleGroup), "", False, CType(SortFields, Generic.List(Of ISortCriteria)), CType(ListFilters, Generic.List(Of IFilter)), CType(ListSubFilters, Generic.List(Of ISubFilter)), MaximumRows, StartRowIndex)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Error, "RoleGroup Management", "ListRoleGroups Error : " & ex.Message, , ex)
            Return Nothing
        End Try
        
    End Function
    
    ''' <summary>
    ''' Removes every cache entry that can hold stale membership for one user and one group. For
    ''' user 42 and group 7 it clears "USERROLEGRPS_42" and "FULLROLEGRP_7" in the ASP.NET cache,
    ''' then "WFUSR42", "WFUSRBS42", "WFUSR_FULL42" and "WFUSRBS_FULL42" through CacheManagement.
    ''' Removing a key that is not present does nothing, so callers need not check first.
    ''' </summary>
    Private Sub LimpaCache(ByVal User As UserBase, ByVal RoleGroupId As Integer)
        
        HttpContext.Current.Cache.Remove("USERROLEGRPS_" & User.Id)
        HttpContext.Current.Cache.Remove("FULLROLEGRP_" & RoleGroupId)
        CacheManagement.RemoveFromCache("WFUSR" & User.Id)
        CacheManagement.RemoveFromCache("WFUSRBS" & User.Id)
        CacheManagement.RemoveFromCache("WFUSR_FULL" & User.Id)
        CacheManagement.RemoveFromCache("WFUSRBS_FULL" & User.Id)
    End Sub
    
End Class
