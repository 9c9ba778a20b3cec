' Manages roles through the DataMapping store: it creates, reads, lists, updates and deletes
' roles, and links or unlinks users and roles. The linking methods mostly edit a user's Roles
' list; RemoveUsersFromRole instead edits the role's Users list. Each interface method wraps its
' work in Try/Catch. On failure it raises an Error event carrying the exception and returns -1,
' False or Nothing instead of throwing. The write methods also raise an Information event naming
' the ids involved, and those that change a user's roles save first and then call LimpaCache.
Imports DrataVia.Data
Imports DrataVia.ValueObjects
Imports DrataVia.Monitoring

Public Class RoleManager
    Implements IRoleManager

    Public Sub New()
        ' The alias is read once per instance, with an empty default. Only a non-empty value maps
        ' the Role type's full name to that connection alias, so the mapping is in place before
        ' any method of this instance touches the store.
        Dim ConnAlias As String = Library.Settings.GetSetting("WFFramework.ConnectionAlias", "")
        If ConnAlias <> "" Then
            DataMapping.AddConnStringMapping(GetType(ValueObjects.Role).FullName, ConnAlias)
        End If

    End Sub

#Region "IRoleManager Members"

    Public Function AddRole(ByVal RoleInfo As DrataVia.ValueObjects.Role) As Integer Implements IRoleManager.AddRole
        Try
            ' The returned value is whatever Id RoleInfo holds once AddItem has run. A failure
            ' returns -1, which callers can tell apart from a stored Id.
            DataMapping.AddItem(RoleInfo)
            Events.Raise(EventTypes.Information, "AddRole", "RoleId : " & RoleInfo.Id & " RoleName : " & RoleInfo.Name, EventCodes.Information)
            Return RoleInfo.Id
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Role Manager", "AddRole Error : " & ex.Message, EventCodes.Information, ex)
            Return -1
        End Try
    End Function

    Public Function AppendRolestoUser(ByVal UserId As Integer, ByVal RoleIds() As Integer) As Boolean Implements IRoleManager.AppendRolestoUser
        Try
            Dim User As New UserBase
            ' The user is loaded with the fourth argument True. All roles are merged into its
            ' Roles list, and the list is saved with a single UpdateItem after the loop.
            DataMapping.GetItem(User, UserId, , True)
            Dim objRole As New ValueObjects.Role
            If User.Roles Is Nothing Then User.Roles = New List(Of ValueObjects.Role)
            Dim strRole As String = ""
            ' An empty RoleIds array skips the loop, but the user is still saved, logged and
            ' cleared from cache, and True is returned. A Nothing array throws here, and the catch
            ' returns False.
            For intCount As Integer = 0 To RoleIds.Length - 1
                ' Each role is loaded into an instance of its own, so the roles added before stay.
                objRole = New ValueObjects.Role
                DataMapping.GetItem(objRole, RoleIds(intCount))
                If Not User.Roles.Contains(objRole) Then
                    User.Roles.Add(objRole)
                End If
                ' The ids are logged in input order, each followed by a semicolon. For example,
                ' RoleIds {3, 7} gives "IDs : 3;7;".
                strRole &= RoleIds(intCount) & ";"
            Next
            DataMapping.UpdateItem(User)
            Events.Raise(EventTypes.Information, "AppendRolestoUser", "UserId : " & UserId & " IDs : " & strRole, EventCodes.Information)
            ' The cache is cleared only after UpdateItem has saved, so any role check rebuilt
            ' afterwards reads the new roles.
            LimpaCache(User)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Role Manager", "AppendRolestoUser Error : " & ex.Message, EventCodes.Information, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every cache entry tied to this user's roles is dropped, whether it is keyed by the
    ''' upper-cased Login, the upper-cased WinLogon or the numeric Id. For example, Login "jdoe" and
    ''' Id 42 remove "WFROLE_JDOE", "WFUSR42" and "WFUSRBS_FULL42".
    ''' </summary>
    Private Sub LimpaCache(ByVal User As UserBase)
        Library.CacheManagement.RemoveFromCache("WFROLE_" & User.WinLogon.ToUpper)
        Library.CacheManagement.RemoveFromCache("WFROLE_" & User.Login.ToUpper)
        Library.CacheManagement.RemoveFromCache("WFUSR" & User.Id)
        Library.CacheManagement.RemoveFromCache("WFUSRBS" & User.Id)
        Library.CacheManagement.RemoveFromCache("WFUSR_FULL" & User.Id)
        Library.CacheManagement.RemoveFromCache("WFUSRBS_FULL" & User.Id)


        ' ClearAllCache receives prefix-shaped keys ending in an underscore, such as
        ' "ISINROLE_JDOE_" or "ISINROLE_42_". These cover the per-role check entries built for
        ' each of the user's three identifiers.
        Library.CacheManagement.ClearAllCache(String.Format("ISINROLE_{0}_", User.Login.ToUpper))
        Library.CacheManagement.ClearAllCache(String.Format("ISINROLE_{0}_", User.WinLogon.ToUpper))
        Library.CacheManagement.ClearAllCache(String.Format("ISINROLE_{0}_", User.Id))

        Library.CacheManagement.ClearAllCache(String.Format("CHKUSERROLE_{0}_", User.Login.ToUpper))
        Library.CacheManagement.ClearAllCache(String.Format("CHKUSERROLE_{0}_", User.WinLogon.ToUpper))
        Library.CacheManagement.ClearAllCache(String.Format("CHKUSERROLE_{0}_", User.Id))

    End Sub

    Public Function AppendUsersToRole(ByVal RoleId As Integer, ByVal UserIds() As Integer) As Boolean Implements IRoleManager.AppendUsersToRole
        ' The session id is declared outside the Try so that the Catch can destroy whichever
        ' session was open when a step failed.
        Dim strSession As String = ""
        Try
            If Not UserIds Is Nothing Then
                Dim objUser As New UserBase
                Dim objRole As New ValueObjects.Role
                DataMapping.GetItem(objRole, RoleId, , True)
                ' If UserIds is Nothing or the role is Nothing, control leaves the Try without a
                ' Return. The function then yields False, the Boolean default, and raises no
                ' event.
                If Not objRole Is Nothing Then
                    Dim strUsers As String = ""
                    For intCount As Integer = 0 To UserIds.Length - 1
                        ' Each user is loaded and saved in its own session, which is destroyed
                        ' before the next id is handled, or when a step fails.
                        strSession = DataMapping.CreateSession(objUser.GetType)
                        DataMapping.GetItem(objUser, UserIds(intCount), strSession)
                        If Not objUser Is Nothing Then
                            ' A loaded user whose Id is 0 is skipped: it is not saved and its
                            ' cache is not cleared.
                            If objUser.Id <> 0 Then
                                If objUser.Roles Is Nothing Then objUser.Roles = New List(Of ValueObjects.Role)
                                If Not objUser.Roles.Contains(objRole) Then
                                    objUser.Roles.Add(objRole)
                                    DataMapping.UpdateItem(objUser, strSession)
                                End If
                                ' The cache is cleared even when the user already had the role and
                                ' nothing was saved.
                                LimpaCache(objUser)
                            End If
                        End If
                        DataMapping.DestroySession(strSession)
                        strUsers &= UserIds(intCount) & ";"
                    Next
                    Events.Raise(EventTypes.Information, "AppendUsersToRole", "RoleId : " & RoleId & " IDs : " & strUsers, EventCodes.Information)
                    Return True
                End If
            End If
        Catch ex As Exception
            DataMapping.DestroySession(strSession)
            Events.Raise(EventTypes.Error, "Role Manager", "AppendUsersToRole Error : " & ex.Message, EventCodes.Information, ex)
            Return False
        End Try
    End Function

    Public Function DeleteRole(ByVal RoleId As Integer) As Boolean Implements IRoleManager.DeleteRole
        Try
            ' The role is deleted by type and Id alone, with no role instance loaded first.
            DataMapping.DeleteItem(GetType(ValueObjects.Role), RoleId)
            Events.Raise(EventTypes.Information, "DeleteRole", "RoleId : " & RoleId, EventCodes.Information)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Role Manager", "DeleteRole Error : " & ex.Message, EventCodes.Information, ex)
            Return False
        End Try
    End Function

    Public Function GetRole(ByVal Id As Integer, Optional ByVal FullLoad As Boolean = True) As DrataVia.ValueObjects.Role Implements IRoleManager.GetRole
        Try
            Dim objRet As New ValueObjects.Role
            ' FullLoad defaults to True here, whereas the Guid and Name lookups default to False.
            ' The same instance passed to GetItem is returned.
            DataMapping.GetItem(objRet, Id, , FullLoad)
            Return objRet
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Role Manager", "GetRole Error : " & ex.Message, EventCodes.Information, ex)
            Return Nothing
        End Try
    End Function

    Public Function GetRolebyGuid(ByVal Guid As String, Optional ByVal FullLoad As Boolean = False) As DrataVia.ValueObjects.Role Implements IRoleManager.GetRolebyGuid
        Try
            Dim objRet As New ValueObjects.Role
            ' FindItem matches the given value against the field named "Guid".
            DataMapping.FindItem(objRet, Guid, "Guid", , FullLoad)
            Return objRet
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Role Manager", "GetRolebyGuid Error : " & ex.Message, EventCodes.Information, ex)
            Return Nothing
        End Try
    End Function

    Public Function GetRolebyName(ByVal Name As String, Optional ByVal FullLoad As Boolean = False) As DrataVia.ValueObjects.Role Implements IRoleManager.GetRolebyName
        Try
            Dim objRet As New ValueObjects.Role
            ' This is the same lookup as by Guid, but it matches against the "Name" field.
            DataMapping.FindItem(objRet, Name, "Name", , FullLoad)
            Return objRet
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Role Manager", "GetRolebyName Error : " & ex.Message, EventCodes.Information, ex)
            Return Nothing
        End Try
    End Function

    Public Function ListRoles(Optional ByVal SortFields As System.Collections.IList = Nothing, Optional ByVal ListFilters As System.Collections.IList = Nothing, Optional ByVal ListSubFilters As System.Collections.IList = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As System.Collections.IList Implements IRoleManager.ListRoles
        Try
            ' All paging and filtering arguments are passed straight to ListItems. No default for
            ' them is set here beyond Nothing and 0.
            Return DataMapping.ListItems(GetType(ValueObjects.Role), , , SortFields, ListFilters, ListSubFilters, MaximumRows, StartRowIndex)
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Role Manager", "ListRoles Error : " & ex.Message, EventCodes.Information, ex)
            Return Nothing
        End Try
    End Function

    Public Function ListUserRoles(ByVal UserId As Integer, Optional ByVal IncludeRoleGroupMembers As Boolean = False) As System.Collections.Generic.IList(Of DrataVia.ValueObjects.Role) Implements IRoleManager.ListUserRoles
        Try
            Dim objUser As New UserBase
            ' The user is loaded with two True flags so that both Roles and RoleGroups are
            ' available.
            DataMapping.GetItem(objUser, UserId, , True, True)
            If objUser Is Nothing Then Return Nothing
            ' RetList starts as the user's own Roles list, which may be Nothing. When
            ' IncludeRoleGroupMembers is False it is returned as is.
            Dim RetList As IList(Of ValueObjects.Role) = objUser.Roles
            If IncludeRoleGroupMembers And Not objUser.RoleGroups Is Nothing Then
                If RetList Is Nothing Then RetList = New List(Of ValueObjects.Role)
                Dim RoleGroup As RoleGroup
                Dim Role As ValueObjects.Role
                ' Each group is reloaded in full through WFRoles.GetRoleGroup, and its roles are
                ' merged without duplicates. For example, direct roles {A} plus a group holding
                ' {A, B} give {A, B}.
                For intCount As Short = 0 To objUser.RoleGroups.Count - 1
                    RoleGroup = WFRoles.GetRoleGroup(objUser.RoleGroups(intCount).Id, True)
                    For Each Role In RoleGroup.Roles
                        If Not RetList.Contains(Role) Then
                            RetList.Add(Role)
                        End If
                    Next
                Next
            End If
            Return RetList
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Role Manager", "ListUserRoles Error : " & ex.Message, EventCodes.Information, ex)
            Return Nothing
        End Try
    End Function

    Public Function RemoveRolesFromUser(ByVal UserId As Integer, ByVal RoleIds() As Integer) As Boolean Implements IRoleManager.RemoveRolesFromUser
        Try
            Dim User As New UserBase
            DataMapping.GetItem(User, UserId, , True)
            Dim objRole As New ValueObjects.Role
            ' A user with no Roles list returns True at once: nothing is saved, logged or cleared
            ' from cache.
            If User.Roles Is Nothing Then Return True
            Dim strRole As String = ""
            For intCount As Integer = 0 To RoleIds.Length - 1
                ' One Role instance is reused for every id, and each id's data is loaded into it
                ' before the Contains check.
                DataMapping.GetItem(objRole, RoleIds(intCount))
                If User.Roles.Contains(objRole) Then
                    User.Roles.Remove(objRole)
                End If
                strRole &= RoleIds(intCount) & ";"
            Next
            ' As when appending, the user is saved once after all removals, and its cache is
            ' cleared only after that save.
            DataMapping.UpdateItem(User)
            Events.Raise(EventTypes.Information, "RemoveRolesFromUser", "UserId : " & UserId & " IDs : " & strRole, EventCodes.Information)
            LimpaCache(User)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Role Manager", "RemoveRolesFromUser Error : " & ex.Message, EventCodes.Information, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Users are taken off the role's Users list, and the role is saved once after the loop. Each
    ''' user's cache is cleared after that save, so no check in between caches the old roles again.
    ''' </summary>
    Public Function RemoveUsersFromRole(ByVal RoleId As Integer, ByVal UserIds() As Integer) As Boolean Implements IRoleManager.RemoveUsersFromRole
        Try
            Dim User As New UserBase
            Dim objRole As New ValueObjects.Role
            DataMapping.GetItem(objRole, RoleId, , True)
            If User.Roles Is Nothing Then User.Roles = New List(Of ValueObjects.Role)
            Dim strUsers As String = ""
            Dim removedUsers As New List(Of UserBase)
            For intCount As Integer = 0 To UserIds.Length - 1
                DataMapping.GetItem(User, UserIds(intCount))
                If objRole.Users.Contains(User) Then
                    objRole.Users.Remove(User)
                End If
                ' Every listed user is queued for cache clearing, including users who were not in
                ' the role's Users list.
                removedUsers.Add(User)
                strUsers &= UserIds(intCount) & ";"
            Next
            DataMapping.UpdateItem(objRole)
            ' LimpaCache runs for each queued user only after UpdateItem has saved the role.
            removedUsers.ForEach(AddressOf LimpaCache)
            Events.Raise(EventTypes.Information, "RemoveUsersFromRole", "RoleId : " & RoleId & " IDs : " & strUsers, EventCodes.Information)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Role Manager", "RemoveUsersFromRole Error : " & ex.Message, EventCodes.Information, ex)
            Return False
        End Try
    End Function

    Public Function UpdateRole(ByVal RoleInfo As DrataVia.ValueObjects.Role) As Boolean Implements IRoleManager.UpdateRole
        Try
            ' The role is saved as given, and its Id and Name are logged.
            DataMapping.UpdateItem(RoleInfo)
            Events.Raise(EventTypes.Information, "UpdateRole", "RoleId : " & RoleInfo.Id & " Name : " & RoleInfo.Name, EventCodes.Information)
            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Role Manager", "UpdateRole Error : " & ex.Message, EventCodes.Information, ex)
            Return False
        End Try
    End Function

#End Region

End Class
