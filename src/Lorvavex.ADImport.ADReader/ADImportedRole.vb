Imports Lorvavex.ADImport.Configuration
Imports DrataVia.Objects

''' <summary>
''' Instances compare by role name, ignoring case. A role with no member logons reports itself as
''' disabled.
''' </summary>
Public Class ADImportedRole

    ''' <summary>
    ''' The role information to be imported
    ''' </summary>
    Public RoleInfo As Role

    ''' <summary>
    ''' The role name managed by WF
    ''' </summary>
    Public ReadOnly Property RoleName As String
        Get
            Return RoleInfo.Name
        End Get
    End Property

    ''' <summary>
    ''' The total number of users associated with this role
    ''' </summary>
    Public ReadOnly Property TotalUsers As Integer
        Get
            ' A role whose member list was never set counts as having zero users instead of
            ' failing.
            If Users Is Nothing Then
                Return 0
            Else
                ' Count() walks the whole sequence on every read, and Enabled reads it again.
                Return Users.Count()
            End If
        End Get
    End Property



    ''' <summary>
    ''' Determines if this role is enabled in DrataVia
    ''' </summary>
    Public ReadOnly Property Enabled As Boolean
        Get
            Return TotalUsers > 0
        End Get
    End Property

    ''' <summary>
    ''' The list of users belonging to this role
    ''' </summary>
    Public Users As IEnumerable(Of String)


#Region "Protocol Overrides"

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Only an exact ADImportedRole matches, so derived instances never compare equal.
        If obj Is Nothing OrElse obj.GetType() IsNot GetType(ADImportedRole) Then
            Return False
        End If
        Return CType(obj, ADImportedRole).RoleName.Equals(RoleName, StringComparison.InvariantCultureIgnoreCase)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return StringComparer.InvariantCultureIgnoreCase.GetHashCode(RoleName)
    End Function

#End Region

End Class
