' Declares the role store contract: adding, reading, listing, updating and deleting roles, and
' linking users and roles by integer ids from either side. The linking and update calls report
' success as a Boolean, and AddRole returns an Integer.
Imports DrataVia.ValueObjects

Public Interface IRoleManager
    Function AddRole(ByVal RoleInfo As ValueObjects.Role) As Integer
    Function AppendRolestoUser(ByVal UserId As Integer, ByVal RoleIds() As Integer) As Boolean
    Function AppendUsersToRole(ByVal RoleId As Integer, ByVal UserIds() As Integer) As Boolean
    Function DeleteRole(ByVal RoleId As Integer) As Boolean
    ''' <summary>
    ''' FullLoad defaults to True here but to False for the Guid and name lookups. That default
    ''' applies only to calls made through this interface type.
    ''' </summary>
    Function GetRole(ByVal Id As Integer, Optional ByVal FullLoad As Boolean = True) As ValueObjects.Role
    Function GetRolebyGuid(ByVal Guid As String, Optional ByVal FullLoad As Boolean = False) As ValueObjects.Role
    Function GetRolebyName(ByVal Name As String, Optional ByVal FullLoad As Boolean = False) As ValueObjects.Role
    Function ListRoles(Optional ByVal SortFields As IList = Nothing, Optional ByVal ListFilters As IList = Nothing, Optional ByVal ListSubFilters As IList = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As IList
    Function ListUserRoles(ByVal UserId As Integer, Optional ByVal IncludeRoleGroupMembers As Boolean = False) As IList(Of ValueObjects.Role)
    Function RemoveRolesFromUser(ByVal UserId As Integer, ByVal RoleIds() As Integer) As Boolean
    Function RemoveUsersFromRole(ByVal RoleId As Integer, ByVal UserIds() As Integer) As Boolean
    Function UpdateRole(ByVal RoleInfo As ValueObjects.Role) As Boolean
End Interface
