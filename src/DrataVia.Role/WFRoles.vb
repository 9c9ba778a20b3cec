' Exposes role and role group operations as shared methods, each passing its arguments unchanged
' to one of two manager instances and returning that manager's result. Both instances live in
' shared fields created once, when the class is first used, so every caller in the application
' domain works through the same RoleManager and RoleGroupManager.
Imports DrataVia.ValueObjects
Imports DrataVia.Data

Imports DrataVia.User



Public Class WFRoles

    ''' <summary>
    ''' Single RoleManager behind every role method, shared by all callers, including RoleProvider.
    ''' </summary>
    Private Shared _RoleManager As RoleManager = New RoleManager
    ''' <summary>
    ''' Single RoleGroupManager behind the role group methods from AddRoleGroup onward.
    ''' </summary>
    Private Shared _RoleGroupManager As RoleGroupManager = New RoleGroupManager

    ''' <summary>
    ''' RoleProvider.CreateRole treats a return of -1 from this as a failed add.
    ''' </summary>
    Public Shared Function AddRole(ByVal RoleInfo As ValueObjects.Role) As Integer
        Return _RoleManager.AddRole(RoleInfo)
    End Function

    Public Shared Function AppendRolestoUser(ByVal UserId As Integer, ByVal RoleIds() As Integer) As Boolean
        Return _RoleManager.AppendRolestoUser(UserId, RoleIds)
    End Function

    Public Shared Function AppendUsersToRole(ByVal RoleId As Integer, ByVal UserIds() As Integer) As Boolean
        Return _RoleManager.AppendUsersToRole(RoleId, UserIds)
    End Function

    Public Shared Function DeleteRole(ByVal RoleId As Integer) As Boolean
        Return _RoleManager.DeleteRole(RoleId)
    End Function

    ''' <summary>
    ''' FullLoad defaults to False here, unlike IRoleManager.GetRole. Callers that omit it, such as
    ''' RoleProvider's own lookup, therefore get the lighter load.
    ''' </summary>
    Public Shared Function GetRole(ByVal Id As Integer, Optional ByVal FullLoad As Boolean = False) As ValueObjects.Role
        Return _RoleManager.GetRole(Id, FullLoad)
    End Function

    Public Shared Function GetRolebyGuid(ByVal Guid As String, Optional ByVal FullLoad As Boolean = False) As ValueObjects.Role
        Return _RoleManager.GetRolebyGuid(Guid, FullLoad)
    End Function

    Public Shared Function GetRolebyName(ByVal Name As String, Optional ByVal FullLoad As Boolean = False) As ValueObjects.Role
        Return _RoleManager.GetRolebyName(Name, FullLoad)
    End Function

    ''' <summary>
    ''' RoleProvider.GetAllRoles casts the returned IList to ArrayList, so the concrete list type
    ''' matters to it.
    ''' </summary>
    Public Shared Function ListRoles(Optional ByVal SortFields As IList = Nothing, Optional ByVal ListFilters As IList = Nothing, Optional ByVal ListSubFilters As IList = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As IList
        Return _RoleManager.ListRoles(SortFields, ListFilters, ListSubFilters, MaximumRows, StartRowIndex)
    End Function

    ''' <summary>
    ''' RoleProvider passes True here when building the cached role array behind GetRolesForUser.
    ''' </summary>
    Public Shared Function ListUserRoles(ByVal UserId As Integer, Optional ByVal IncludeRoleGroupMembers As Boolean = False) As IList(Of ValueObjects.Role)
        Return _RoleManager.ListUserRoles(UserId, IncludeRoleGroupMembers)
    End Function

    Public Shared Function RemoveRolesFromUser(ByVal UserId As Integer, ByVal RoleIds() As Integer) As Boolean
        Return _RoleManager.RemoveRolesFromUser(UserId, RoleIds)
    End Function

    ''' <summary>
    ''' RoleProvider can pass Nothing for UserIds when none of the names it was given resolved to a
    ''' user.
    ''' </summary>
    Public Shared Function RemoveUsersFromRole(ByVal RoleId As Integer, ByVal UserIds() As Integer) As Boolean
        Return _RoleManager.RemoveUsersFromRole(RoleId, UserIds)
    End Function

    Public Shared Function UpdateRole(ByVal RoleInfo As ValueObjects.Role) As Boolean
        Return _RoleManager.UpdateRole(RoleInfo)
    End Function

    ''' <summary>
    ''' RoleProvider calls none of the role group methods below; it finds role groups through
    ''' DataMapping queries instead.
    ''' </summary>
    Public Shared Function AddRoleGroup(ByVal RoleGroupInfo As RoleGroup) As Integer
        Return _RoleGroupManager.AddRoleGroup(RoleGroupInfo)
    End Function

    Public Shared Function AppendRoleGroupstoUser(ByVal UserId As Integer, ByVal RoleGroupIds() As Integer) As Boolean
        Return _RoleGroupManager.AppendRoleGroupstoUser(UserId, RoleGroupIds)
    End Function

    Public Shared Function AppendUsersToRoleGroup(ByVal RoleGroupId As Integer, ByVal UserIds() As Integer) As Boolean
        Return _RoleGroupManager.AppendUsersToRoleGroup(RoleGroupId, UserIds)
    End Function

    Public Shared Function DeleteRoleGroup(ByVal Id As Integer) As Boolean
        Return _RoleGroupManager.DeleteRoleGroup(Id)
    End Function

    Public Shared Function ListRolesinGroup(ByVal RoleGroupId As Integer) As IList(Of ValueObjects.Role)
        Return _RoleGroupManager.ListRolesinGroup(RoleGroupId)
    End Function

    Public Shared Function ListUserRoleGroups(ByVal UserId As Integer) As IList(Of RoleGroup)
        Return _RoleGroupManager.ListUserRoleGroups(UserId)
    End Function

    Public Shared Function RemoveRoleGroupsFromUser(ByVal UserId As Integer, ByVal RoleGroupIds() As Integer) As Boolean
        Return _RoleGroupManager.RemoveRoleGroupsFromUser(UserId, RoleGroupIds)
    End Function

    Public Shared Function RemoveUsersFromRoleGroup(ByVal RoleGroupId As Integer, ByVal UserIds() As Integer) As Boolean
        Return _RoleGroupManager.RemoveUsersFromRoleGroup(RoleGroupId, UserIds)
    End Function

    Public Shared Function UpdateRoleGroup(ByVal RoleGroupInfo As RoleGroup) As Boolean
        Return _RoleGroupManager.UpdateRoleGroup(RoleGroupInfo)
    End Function

    ''' <summary>
    ''' FullLoad defaults to False, as it does for GetRole.
    ''' </summary>
    Public Shared Function GetRoleGroup(ByVal Id As Integer, Optional ByVal FullLoad As Boolean = False) As RoleGroup
        Return _RoleGroupManager.GetRoleGroup(Id, FullLoad)
    End Function

    Public Shared Function ListRoleGroups(Optional ByVal SortFields As IList = Nothing, Optional ByVal ListFilters As IList = Nothing, Optional ByVal ListSubFilters As IList = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As IList
        Return _RoleGroupManager.ListRoleGroups(SortFields, ListFilters, ListSubFilters, MaximumRows, StartRowIndex)
    End Function

    ''' <summary>
    ''' Changing which roles a group holds changes which users RoleProvider's FindUsersInRole and
    ''' GetUsersInRole return through that group. These calls do not clear RoleProvider's per-user
    ''' role cache.
    ''' </summary>
    Public Shared Function AppendRolesToRoleGroup(ByVal RoleGroupId As Integer, ByVal RoleIds() As Integer) As Boolean
        Return _RoleGroupManager.AppendRolesToRoleGroup(RoleGroupId, RoleIds)
    End Function

    Public Shared Function RemoveRolesFromRoleGroup(ByVal RoleGroupId As Integer, ByVal RoleIds() As Integer) As Boolean
        Return _RoleGroupManager.RemoveRolesFromRoleGroup(RoleGroupId, RoleIds)
    End Function
End Class
