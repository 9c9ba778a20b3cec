Namespace Global.Lorvavex.ADImport.Configuration

    ''' <summary>
    ''' One Active Directory to import from. LDAPPath is "LDAP://server/base DN" or
    ''' "LDAPS://server/base DN" (then TlsPort is used); EncryptedUser, when set, holds
    ''' "UserName=...|UserPWD=..." encrypted with DrataVia.Library.Encryption.
    ''' </summary>
    Public Class ADProvider
        Public Property ImportAlias As String = ""
        Public Property LDAPPath As String = ""
        Public Property TlsPort As Integer = 636
        Public Property UserName As String = ""
        Public Property UserPWD As String = ""
        Public Property EncryptedUser As String = ""
        Public Property Domain As String = ""
        Public Property UserFilter As String = ""
        Public Property RolesFilter As String = ""
        Public Property ImportRoles As Boolean
        Public Property ImportRoleUsers As Boolean
        Public Property RoleNameFormat As String = ""
        Public Property MissingEmailDomain As String = ""
        Public Property AppendDomainToLogin As Boolean
        Public Property AppendOUToLogin As Boolean
    End Class

    ''' <summary>
    ''' Maps an AD attribute, or a template such as "{givenName} {sn}", to a property of the user
    ''' record or of its complement. Format is the date format of BirthDate.
    ''' </summary>
    Public Class Field
        Public Property ADProperty As String = ""
        Public Property LorvavexProperty As String = ""
        Public Property Format As String = ""
    End Class

    Public Class Fields
        Inherits List(Of Field)
    End Class

    ''' <summary>
    ''' Receives the messages of the import and of the AD reader.
    ''' </summary>
    Public MustInherit Class Logger
        Public MustOverride Sub WriteMessage(ByVal message As String)
    End Class

End Namespace
