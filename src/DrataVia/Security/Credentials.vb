Namespace Security

    Public Class Credentials

        ''' <summary>
        ''' Whether the request's user holds one of the role ids in the Separator-separated list, as
        ''' the configured role provider gives them for that user; its markers count too (-2 for a
        ''' known user). An empty list admits everyone.
        ''' </summary>
        Public Shared Function IsInRoles(ByVal RoleList As String, ByVal Separator As String) As Boolean
            Dim wanted As String() = If(RoleList, "").Split(New String() {Separator}, StringSplitOptions.RemoveEmptyEntries)
            If wanted.Length = 0 Then Return True
            Dim user = System.Web.HttpContext.Current.User
            Dim name As String = If(user IsNot Nothing AndAlso user.Identity.IsAuthenticated, user.Identity.Name, "")
            Dim held As String() = System.Web.Security.Roles.Provider.GetRolesForUser(name)
            Return wanted.Any(Function(role) held.Contains(role.Trim(), StringComparer.OrdinalIgnoreCase))
        End Function

    End Class

End Namespace
