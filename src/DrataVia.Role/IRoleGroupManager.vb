Imports DrataVia.ValueObjects

''' <summary>
''' Contract for creating, updating, deleting and listing role groups, and for linking them to
''' users and roles.
''' </summary>
Public Interface IRoleGroupManager
    ''' <summary>
    ''' Returns an Integer, unlike the Boolean results of the other changes, and
    ''' WFRoles.AddRoleGroup passes it back to its caller unchanged.
    ''' </summary>
    Function AddRoleGroup(ByVal RoleGroupInfo As RoleGroup) As Integer
    ''' <summary>
    ''' Links one user to many groups, while AppendUsersToRoleGroup links one group to many users.
    ''' </summary>
    Function AppendRoleGroupstoUser(ByVal UserId As Integer, ByVal RoleGroupIds() As Integer) As Boolean
    Function AppendRolesToRoleGroup(ByVal RoleGroupId As Integer, ByVal RoleIds() As Integer) As Boolean
    Function AppendUsersToRoleGroup(ByVal RoleGroupId As Integer, ByVal UserIds() As Integer) As Boolean
    Function DeleteRoleGroup(ByVal Id As Integer) As Boolean
    Function ListRolesinGroup(ByVal RoleGroupId As Integer) As IList(Of ValueObjects.Role)
    Function ListUserRoleGroups(ByVal UserId As Integer) As IList(Of RoleGroup)
    ''' <summary>
    ''' Removes links for one user, while RemoveUsersFromRoleGroup removes them for one group.
    ''' </summary>
    Function RemoveRoleGroupsFromUser(ByVal UserId As Integer, ByVal RoleGroupIds() As Integer) As Boolean
    Function RemoveRolesFromRoleGroup(ByVal RoleGroupId As Integer, ByVal RoleIds() As Integer) As Boolean
    Function RemoveUsersFromRoleGroup(ByVal RoleGroupId As Integer, ByVal UserIds() As Integer) As Boolean
    ''' <summary>
    ''' Takes the whole RoleGroup, while DeleteRoleGroup needs only its Id.
    ''' </summary>
    Function UpdateRoleGroup(ByVal RoleGroupInfo As RoleGroup) As Boolean
    ''' <summary>
    ''' FullLoad defaults to False, matching WFRoles.GetRoleGroup.
    ''' </summary>
    Function GetRoleGroup(ByVal Id As Integer, Optional ByVal FullLoad As Boolean = False) As RoleGroup
    ''' <summary>
    ''' Returns an untyped IList, unlike the typed lists above. WFRoles.ListRoleGroups forwards all
    ''' five arguments as given, including the default zeros for MaximumRows and StartRowIndex.
    ''' </summary>
    Function ListRoleGroups(Optional ByVal SortFields As IList = Nothing, Optional ByVal ListFilters As IList = Nothing, Optional ByVal ListSubFilters As IList = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As IList
End Interface
