' Stand-in for System.DirectoryServices.Protocols, whose LdapConnection Mono does not implement.
' It holds only the members that Lorvavex.ADImport.ADReader calls and hands the work on to
' Novell.Directory.Ldap, which Mono ships. Like Active Directory, a bind takes a plain account
' name or "user@domain" as well as a DN: the name is looked up by sAMAccountName or
' userPrincipalName under the server's naming contexts. Over LDAPS, Mono must trust the server's
' certificate (stubs/directory/start.sh adds the stand-in's with cert-sync).
Imports Novell.Directory.Ldap

Namespace System.DirectoryServices.Protocols

    Public Enum AuthType
        Anonymous
        Basic
    End Enum

    Public Enum SearchScope
        Base
        OneLevel
        Subtree
    End Enum

    Public Class LdapDirectoryIdentifier
        Public ReadOnly Server As String, Port As Integer

        Public Sub New(ByVal Server As String)
            Me.New(Server, 389)
        End Sub
        Public Sub New(ByVal Server As String, ByVal Port As Integer)
            ' Like the real class, the server may carry its port after a colon ("host:389").
            If Server.Contains(":") Then Port = CInt(Server.Substring(Server.LastIndexOf(":") + 1)) : Server = Server.Remove(Server.LastIndexOf(":"))
            Me.Server = Server : Me.Port = Port
        End Sub
    End Class

    Public Class LdapSessionOptions
        Public Property ProtocolVersion As Integer = 3
        Public Property SecureSocketLayer As Boolean
    End Class

    Public Class LdapConnection
        Implements IDisposable

        Private ReadOnly _identifier As LdapDirectoryIdentifier
        Private ReadOnly _ldap As New Novell.Directory.Ldap.LdapConnection()
        Public ReadOnly Property SessionOptions As New LdapSessionOptions
        Public Property Credential As Net.NetworkCredential
        Public Property AuthType As AuthType

        Public Sub New(ByVal Identifier As LdapDirectoryIdentifier)
            _identifier = Identifier
        End Sub

        Private Sub Connect()
            If _ldap.Connected Then Return
            _ldap.SecureSocketLayer = SessionOptions.SecureSocketLayer
            _ldap.Connect(_identifier.Server, _identifier.Port)
        End Sub

        Public Sub Bind()
            Connect()
            Dim name As String = If(Credential Is Nothing, "", Credential.UserName)
            If AuthType = AuthType.Anonymous OrElse name = "" Then Return
            If Not name.Contains("=") Then name = FindAccount(name)
            _ldap.Bind(SessionOptions.ProtocolVersion, name, Credential.Password)
        End Sub

        ''' <summary>
        ''' The DN of the account with that sAMAccountName or userPrincipalName, or the name itself
        ''' when none has.
        ''' </summary>
        Private Function FindAccount(ByVal Name As String) As String
            Dim value As String = String.Concat(Name.Select(Function(c) If("\*()".Contains(c) OrElse c = ChrW(0), "\" & Convert.ToInt32(c).ToString("x2"), c.ToString())))
            Dim filter As String = String.Format("(|(sAMAccountName={0})(userPrincipalName={0}))", value)
            For Each context As String In Search("", SearchScope.Base, "(objectClass=*)", {"namingContexts"}).SelectMany(Function(e) e.Attributes("namingContexts").Values)
                Dim found = Search(context, SearchScope.Subtree, filter, {"1.1"}).FirstOrDefault()
                If found IsNot Nothing Then Return found.DistinguishedName
            Next
            Return Name
        End Function

        Private Function Search(ByVal Base As String, ByVal Scope As SearchScope, ByVal Filter As String, ByVal Attributes As String()) As List(Of SearchResultEntry)
            Connect()
            Dim entries As New List(Of SearchResultEntry)
            Dim results As LdapSearchResults = _ldap.Search(Base, CInt(Scope), Filter, Attributes, False)
            While results.hasMore()
                Dim entry As LdapEntry = results.next()
                Dim result As New SearchResultEntry(entry.DN)
                For Each attribute As LdapAttribute In entry.getAttributeSet()
                    Dim values As New List(Of Byte())
                    For Each value As SByte() In attribute.ByteValueArray
                        Dim bytes(value.Length - 1) As Byte
                        Buffer.BlockCopy(value, 0, bytes, 0, value.Length)
                        values.Add(bytes)
                    Next
                    result.Attributes.Add(attribute.Name, New DirectoryAttribute(values))
                Next
                entries.Add(result)
            End While
            Return entries
        End Function

        Public Function SendRequest(ByVal Request As SearchRequest) As SearchResponse
            Dim response As New SearchResponse
            response.Entries.AddRange(Search(Request.DistinguishedName, Request.Scope, Request.Filter, Request.Attributes))
            Return response
        End Function

        ''' <summary>
        ''' TLS connections kept open to the end of the program (see Dispose).
        ''' </summary>
        Private Shared ReadOnly _keptOpen As New List(Of Novell.Directory.Ldap.LdapConnection)

        ''' <summary>
        ''' Closes the connection. Like the real class, it does not throw: Novell's Disconnect can
        ''' fail while its reader thread is still ending, and the socket is closed by then. A TLS
        ''' connection is kept open instead: once its stream is closed, Novell's reader thread dies
        ''' on it and takes the program with it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                If SessionOptions.SecureSocketLayer Then
                    SyncLock _keptOpen
                        _keptOpen.Add(_ldap)
                    End SyncLock
                ElseIf _ldap.Connected Then
                    _ldap.Disconnect()
                End If
            Catch ex As NullReferenceException
            End Try
        End Sub
    End Class

    Public Class SearchRequest
        Public ReadOnly DistinguishedName As String, Filter As String, Scope As SearchScope, Attributes As String()

        Public Sub New(ByVal DistinguishedName As String, ByVal Filter As String, ByVal Scope As SearchScope, ByVal ParamArray Attributes As String())
            Me.DistinguishedName = DistinguishedName : Me.Filter = Filter : Me.Scope = Scope : Me.Attributes = Attributes
        End Sub
    End Class

    Public Class SearchResponse
        Public ReadOnly Property Entries As New List(Of SearchResultEntry)
    End Class

    Public Class SearchResultEntry
        Public ReadOnly DistinguishedName As String
        Public ReadOnly Property Attributes As New SearchResultAttributeCollection

        Public Sub New(ByVal DistinguishedName As String)
            Me.DistinguishedName = DistinguishedName
        End Sub
    End Class

    ''' <summary>
    ''' The attributes of an entry by name, ignoring case.
    ''' </summary>
    Public Class SearchResultAttributeCollection
        Inherits Dictionary(Of String, DirectoryAttribute)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub
        Public Function Contains(ByVal AttributeName As String) As Boolean
            Return ContainsKey(AttributeName)
        End Function
    End Class

    ''' <summary>
    ''' The values of an attribute: the indexer gives one as text, enumerating gives the raw bytes.
    ''' </summary>
    Public Class DirectoryAttribute
        Implements IEnumerable

        Private ReadOnly _values As List(Of Byte())

        Public Sub New(ByVal Values As List(Of Byte()))
            _values = Values
        End Sub
        Default Public ReadOnly Property Item(ByVal Index As Integer) As Object
            Get
                Return Values.ElementAt(Index)
            End Get
        End Property
        Public ReadOnly Property Values As IEnumerable(Of String)
            Get
                Return _values.Select(Function(v) Text.Encoding.UTF8.GetString(v))
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _values.GetEnumerator()
        End Function
    End Class

End Namespace
