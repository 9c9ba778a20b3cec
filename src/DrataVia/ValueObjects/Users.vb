Imports DrataVia.DataMapper.DMPAttributes

Namespace ValueObjects

    ''' <summary>
    ''' The user base record: who a user is and which roles and role groups hold it.
    ''' </summary>
    <Serializable, DMPClass("Users")>
    Public Class UserBase
        ''' <summary>
        ''' Equals and GetHashCode below use only this value, so two unsaved records that both hold
        ''' 0 compare equal.
        ''' </summary>
        Public Property Id As Integer
        ''' <summary>
        ''' The string fields start as "" rather than Nothing, so a freshly built record gives empty
        ''' text until it is loaded or set.
        ''' </summary>
        Public Property Guid As String = ""
        Public Property Login As String = ""
        Public Property WinLogon As String = ""
        Public Property Email As String = ""
        ''' <summary>
        ''' Neither list has an initializer, so both stay Nothing until something assigns them.
        ''' </summary>
        Public Property Roles As List(Of Role)
        Public Property RoleGroups As List(Of RoleGroup)

        ''' <summary>
        ''' Only the Id is compared. An object of another type, such as a User with the same Id, is
        ''' not equal.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is UserBase AndAlso CType(obj, UserBase).Id = Id
        End Function
        ''' <summary>
        ''' Agrees with Equals by returning the Id, e.g. 42 for Id 42. Changing Id while the record
        ''' sits in a hashed collection loses it there.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Id
        End Function
    End Class

    ''' <summary>
    ''' The identity fields that User implements, so code can read them without knowing the concrete
    ''' class.
    ''' </summary>
    Public Interface IUserInfo
        Property Id As Integer
        Property Guid As String
        Property Login As String
        Property WinLogon As String
        Property Email As String
        Property FullName As String
        Property UserBaseId As Integer
    End Interface

    ''' <summary>
    ''' The full user record that WFUsers gives by default. It shares the users table with
    ''' UserBase; with DetachUserBase, UserBaseId points at a record of its own.
    ''' </summary>
    <Serializable, DMPClass("Users")>
    Public Class User
        Implements IUserInfo
        Public Property Id As Integer Implements IUserInfo.Id
        Public Property Guid As String = "" Implements IUserInfo.Guid
        Public Property Login As String = "" Implements IUserInfo.Login
        Public Property WinLogon As String = "" Implements IUserInfo.WinLogon
        Public Property Email As String = "" Implements IUserInfo.Email
        Public Property FullName As String = "" Implements IUserInfo.FullName
        Public Property UserBaseId As Integer Implements IUserInfo.UserBaseId
        Public Property Owner As Owner

        ''' <summary>
        ''' As with UserBase, equality and the hash rest on Id alone.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is User AndAlso CType(obj, User).Id = Id
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Id
        End Function
    End Class

    Public Interface ILocation
        Property Id As Integer
        Property Name As String
    End Interface

    <Serializable>
    Public Class Location
        Implements ILocation
        Public Property Id As Integer Implements ILocation.Id
        Public Property Name As String = "" Implements ILocation.Name
        Public Property Description As String = ""

        ''' <summary>
        ''' Locations are equal when their Ids match. Name and Description are ignored.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is Location AndAlso CType(obj, Location).Id = Id
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Id
        End Function
    End Class

End Namespace
