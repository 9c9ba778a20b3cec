Imports DrataVia.Objects
Imports DrataVia.WFPortal.ValueObjects

''' <summary>
''' Represents an imported user
''' </summary>
<Serializable()>
Public Class ADImportedUser
    ''' <summary>
    ''' Binary serialization of this class also serializes these two fields, so their types must be
    ''' serializable too.
    ''' </summary>
    Private _UserInfo As UserInfo
    Private _UserComplement As UserComplement

    Public ReadOnly Property WinLogon As String
        Get
            ' UserInfo must be set before the logon is read, because Equals and GetHashCode rely
            ' on it.
            Return UserInfo.WinLogon
        End Get
    End Property

    Public Property UserInfo As UserInfo
        Get
            Return _UserInfo
        End Get
        Set(value As UserInfo)
            _UserInfo = value
        End Set
    End Property

    Public Property UserComplement As UserComplement
        Get
            Return _UserComplement
        End Get
        Set(value As UserComplement)
            _UserComplement = value
        End Set
    End Property

#Region "Protocol Overrides"

    ''' <summary>
    ''' Tests whether this instance of ImportedUser is equal to the specified object. For ImportedUser type objects, the logon name is used to determine whether two instances represent the same user.
    ''' </summary>

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Only an exact ADImportedUser matches, so derived instances never compare equal.
        If obj Is Nothing OrElse obj.GetType() IsNot GetType(ADImportedUser) Then
            Return False
        End If
        ' Logons that differ only in letter case count as the same user.
        Return CType(obj, ADImportedUser).WinLogon.Equals(WinLogon, StringComparison.InvariantCultureIgnoreCase)
    End Function


    ''' <summary>
    ''' Serves as the default hash function. Returns a hash code based on the logon name, in any
    ''' letter case, as Equals compares it.
    ''' </summary>

    Public Overrides Function GetHashCode() As Integer
        Return StringComparer.InvariantCultureIgnoreCase.GetHashCode(WinLogon)
    End Function

#End Region

End Class
