Imports DrataVia.DataMapper.DMPAttributes

Namespace ValueObjects

    ''' <summary>
    ''' Who roles and role groups belong to; -1 is the global owner.
    ''' </summary>
    <Serializable>
    Public Class Owner
        ''' <summary>
        ''' Equals and GetHashCode use Id alone, so Id must not change while an Owner is a key in a
        ''' dictionary or set.
        ''' </summary>
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property Roles As List(Of Role)
        Public Property RoleGroups As List(Of RoleGroup)

        ''' <summary>
        ''' Leaves Id at 0, so a New Owner() is not the global owner, whose Id is -1.
        ''' </summary>
        Public Sub New()
        End Sub
        Public Sub New(ByVal Id As Integer, ByVal Name As String)
            Me.Id = Id : Me.Name = Name
        End Sub

        ''' <summary>
        ''' Returns False for Nothing and for other types; any Owner with the same Id is equal,
        ''' whatever its Name.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is Owner AndAlso CType(obj, Owner).Id = Id
        End Function
        ''' <summary>
        ''' Returns the Id itself, so objects that are Equal share a hash code.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Id
        End Function
    End Class

    <Serializable>
    Public Class Role
        Public Property Id As Integer
        Public Property Guid As String = ""
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property Enabled As Boolean
        Public Property SystemRole As Boolean
        Public Property WinRole As Boolean
        Public Property Owner As Owner
        Public Property Users As List(Of UserBase)
        Public Property RoleGroups As List(Of RoleGroup)

        ''' <summary>
        ''' Same rule as Owner: roles match by Id only, so List.Contains and Distinct treat a
        ''' reloaded role as the one already held.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is Role AndAlso CType(obj, Role).Id = Id
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Id
        End Function
    End Class

    <Serializable>
    Public Class RoleGroup
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property Owner As Owner
        Public Property Roles As List(Of Role)
        Public Property Users As List(Of UserBase)

        ''' <summary>
        ''' Also by Id only, as for Owner and Role.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is RoleGroup AndAlso CType(obj, RoleGroup).Id = Id
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Id
        End Function
    End Class

End Namespace
