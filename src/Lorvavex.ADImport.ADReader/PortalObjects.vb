Imports DrataVia.DataMapper.DMPAttributes

' Kept beside the AD reader: in the framework, the namespace DrataVia.Objects would hide the class
' DrataVia.Library.Objects from the menus, which call it as Objects.
Namespace Global.DrataVia.Objects

    ''' <summary>
    ''' The portal's user record as the AD import reads and writes it: a row of the users table
    ''' that DrataVia.User keeps.
    ''' </summary>
    <Serializable, DMPClass("Users")>
    Public Class UserInfo
        Public Property Id As Integer
        Public Property Guid As String = ""
        Public Property Login As String = ""
        Public Property WinLogon As String = ""
        Public Property Email As String = ""
        Public Property FullName As String = ""
        Public Property FirstName As String = ""
        Public Property LastName As String = ""
        Public Property BirthDate As DateTime?
        Public Property Location As Integer
        <DMPProperty("OwnerId", 0, Nothing, False, False)>
        Public Property Owner As Integer
        Public Property SystemUser As Boolean
        Public Property WinUser As Boolean
    End Class

    ''' <summary>
    ''' A role as the AD import reads and writes it: a row of the roles table that WFRoles manages.
    ''' </summary>
    <Serializable, DMPClass("Roles")>
    Public Class Role
        Public Property Id As Integer
        Public Property Guid As String = ""
        Public Property Name As String = ""
        Public Property Description As String = ""
        Public Property Enabled As Boolean
        Public Property SystemRole As Boolean
        Public Property WinRole As Boolean
        <DMPProperty("OwnerId", 0, Nothing, False, False)>
        Public Property Owner As Integer
    End Class

End Namespace

Namespace Global.DrataVia.WFPortal.ValueObjects

    ''' <summary>
    ''' What the portal keeps of a user beyond its user record, keyed by the user's Id.
    ''' </summary>
    <Serializable>
    Public Class UserComplement
        <DMPProperty("UserId", 0, Nothing, True, False)>
        Public Property UserId As Integer
        Public Property Title As String = ""
        Public Property Phone As String = ""
        Public Property Department As String = ""
    End Class

End Namespace
