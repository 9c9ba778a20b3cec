''' <summary>
''' Reads users and groups from an LDAP directory over System.DirectoryServices.Protocols and turns
''' the entries into ADImportedUser and ADImportedRole objects, guided by the configured field
''' mappings. Each public list method builds a filter and an attribute list, calls SendRequest,
''' passes every returned entry through ToUser or ToRole, and disposes the connection in its Finally
''' block. All state is Shared: a single LdapConnection with its parsed server, base DN and secure
''' flag is created lazily on the first request and reused until DisposeConnection, so any request
''' made while it is open uses the server and base DN of whichever provider opened it. Role-driven
''' imports nest requests, and each member lookup closes the connection, so the next request opens a
''' fresh one. Errors go through LogMessage (optional logger plus monitoring events) and are
''' swallowed, after which most list methods return Nothing.
''' </summary>
Public Class ADImport : Implements IDisposable

    ''' <summary>
    ''' Built only when a new connection is opened; a plain path uses the default port and an LDAPS
    ''' path uses the provider's TlsPort.
    ''' </summary>
    Private Shared identifier As System.DirectoryServices.Protocols.LdapDirectoryIdentifier
    ''' <summary>
    ''' Process-wide connection. It stays Nothing between imports, because DisposeConnection both
    ''' disposes it and clears the field, and that Nothing is what triggers SendRequest to rebuild
    ''' it.
    ''' </summary>
    Private Shared connection As System.DirectoryServices.Protocols.LdapConnection
    ''' <summary>
    ''' Host part of LDAPPath, which keeps any ":port" suffix, parsed when the connection is opened.
    ''' </summary>
    Private Shared server As String
    Private Shared secure As Boolean = False
    ''' <summary>
    ''' Search base for every request. It is empty when LDAPPath has no path after the host, so the
    ''' search then starts at the server's default naming context.
    ''' </summary>
    Private Shared distinguishedName As String

    ''' <summary>
    ''' Optional sink shared by every LogMessage call; while it is Nothing, messages only reach the
    ''' monitoring events.
    ''' </summary>
    Private Shared _logger As Configuration.Logger = Nothing

    ''' <summary>
    ''' Sets a logger to be called for every ADReader event
    ''' </summary>
    Public Shared Sub SetLogger(loggerClass As Configuration.Logger)
        ' Replaces any earlier logger for the whole process, and passing Nothing turns file
        ' logging off again.
        _logger = loggerClass
    End Sub
    ''' <summary>
    ''' Add informative Events into Monitoring area
    ''' </summary>
    Public Shared Sub LogMessage(method As String, message As String)
        ' For example, method "ToUser" and message "Importing user jdoe." produce "ADReader.ToUser
        ' - Importing user jdoe.".
        message = String.Format("ADReader.{0} - {1}", method, message)
        If _logger IsNot Nothing Then _logger.WriteMessage(message)
        DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Infos,
                                               "ADReader",
                                               message,
                                               DrataVia.Monitoring.EventCodes.ADImport,
                                               Nothing)
    End Sub
    ''' <summary>
    ''' Add informative Events into Monitoring area
    ''' </summary>
    Public Shared Sub LogMessage(method As String, detail As String, ex As Exception)
        ' The short text goes to the logger and the Infos event, while the full exception text
        ' goes only to the separate Exceptions event raised below. ex must not be Nothing, because
        ' ex.ToString is called on it.
        Dim msg As String = String.Format("ADReader.{0} - {1} - Error on execution  - Details on log file!!", method, detail)
        If _logger IsNot Nothing Then _logger.WriteMessage(msg)

        DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Infos,
                                               "ADReader",
                                               msg,
                                               DrataVia.Monitoring.EventCodes.ADImport,
                                               Nothing)

        ' The event source carries the method and the detail (often the account or DN being
        ' processed), so the exception can be matched to the entry that caused it.
        DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.Exceptions,
                                               String.Format("ADReader-{0}.{1}", method, detail),
                                               ex.ToString,
                                               DrataVia.Monitoring.EventCodes.ADImport,
                                               Nothing)
    End Sub

    ''' <summary>
    ''' Create a connection to LDAP server and sends a search request
    ''' </summary>
    Private Shared Function SendRequest(configuration As Configuration.ADProvider,
                                        ldapFilter As String,
                                        attributeList() As String) As System.DirectoryServices.Protocols.SearchResponse

        ' Connection state is shared by the whole process. Each new connection, one after each
        ' DisposeConnection, parses server and distinguishedName and builds identifier from the
        ' LDAPPath of the provider that asks for it.
        If connection Is Nothing Then

            ' A port after the host ("host:389") stays in server, for LdapDirectoryIdentifier.
            server = configuration.LDAPPath.Split(New String() {"//"}, StringSplitOptions.None).LastOrDefault.
                                                        Split("/").FirstOrDefault
            distinguishedName = configuration.LDAPPath.Split(New String() {"//"}, StringSplitOptions.None).LastOrDefault.
                                                        Split("/").LastOrDefault
            If distinguishedName.Equals(server) Then distinguishedName = String.Empty

            secure = configuration.LDAPPath.ToUpper.StartsWith("LDAPS://")
            If secure Then
                ' This sets SecurityProtocol on ServicePointManager, which applies to the whole
                ' process and not only to this connection.
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                ' CInt throws if TlsPort cannot be converted to a number. That exception occurs
                ' outside the Try below and reaches the caller's handler.
                identifier = New System.DirectoryServices.Protocols.LdapDirectoryIdentifier(server, CInt(configuration.TlsPort))
            Else
                identifier = New System.DirectoryServices.Protocols.LdapDirectoryIdentifier(server)
            End If

            connection = New System.DirectoryServices.Protocols.LdapConnection(identifier)

        End If

        Try
            ' The session options, credentials and bind run on every request, including ones that
            ' reuse an already open connection.
            connection.SessionOptions.ProtocolVersion = 3
            ' If ldaps creates a secure connection
            If secure Then connection.SessionOptions.SecureSocketLayer = True

            Dim user As String = configuration.UserName
            Dim pass As String = configuration.UserPWD
            ' The decrypted text is a "|"-separated list whose "USERNAME=" and "USERPWD=" entries
            ' override the plain UserName and UserPWD. If decryption fails, it is logged and the
            ' plain values are kept.
            If Not String.IsNullOrWhiteSpace(configuration.EncryptedUser) Then
                Try
                    For Each val As String In DrataVia.Library.Encryption.DecConnection(configuration.EncryptedUser).Split("|")
                        ' The key is matched in upper case, but the value is cut after the 9 or 8
                        ' characters of the key, so its original case is kept: "UserName=svc"
                        ' gives "svc".
                        If val.ToUpper.StartsWith("USERNAME=") Then user = val.Substring(9)
                        If val.ToUpper.StartsWith("USERPWD=") Then pass = val.Substring(8)
                    Next
                Catch ex As Exception
                    LogMessage("LDAP Connection", "Decripting User - Pass", ex)
                End Try
            End If

            Dim networkCredential As System.Net.NetworkCredential
            ' With no Domain the user name is sent as stored. Otherwise it is sent in
            ' "user@domain" form, so user "svc" and Domain "corp" bind as "svc@corp".
            If String.IsNullOrEmpty(configuration.Domain) Then
                networkCredential = New System.Net.NetworkCredential(user, pass)
            Else
                networkCredential = New System.Net.NetworkCredential(String.Format("{0}@{1}", user, configuration.Domain), pass)
            End If

            connection.Credential = networkCredential
            ' Basic authentication sends the name and password as given, which is why the secure
            ' flag above turns on SSL for LDAPS paths.
            connection.AuthType = System.DirectoryServices.Protocols.AuthType.Basic
            ' A failed bind is only logged here, and the search below is still sent. Whatever that
            ' search throws reaches the caller's Catch.
            connection.Bind()

        Catch ex As Exception
            LogMessage("LDAP Connection", "Bind to the LDAP server", ex)
        End Try

        ' The Subtree scope searches the base entry and every level below it. attributeList limits
        ' which attributes are returned, so anything ReadProperty later reads must have been
        ' requested.
        Dim request As New System.DirectoryServices.Protocols.SearchRequest(distinguishedName,
                                                                            ldapFilter,
                                                                            System.DirectoryServices.Protocols.SearchScope.Subtree,
                                                                            attributeList)

        ' The connection is left open. Closing it is the job of each public caller, through
        ' DisposeConnection in its Finally block.
        Return connection.SendRequest(request)
    End Function
    ''' <summary>
    ''' Closes the communication with LDAP
    ''' </summary>
    Private Shared Sub DisposeConnection()
        ' Clearing the field after Dispose makes the next SendRequest parse LDAPPath again and
        ' open a new connection; calling this twice is harmless.
        If connection IsNot Nothing Then connection.Dispose()
        connection = Nothing
    End Sub

    ''' <summary>
    ''' Escapes a value to be placed inside an LDAP search filter
    ''' </summary>
    Private Shared Function EscapeFilterValue(value As String) As String
        ' Each of the five characters with a special meaning in a filter value is replaced by a
        ' backslash and its two-digit hex code, and every other character is copied unchanged.
        If value Is Nothing Then Return Nothing
        Dim builder As New System.Text.StringBuilder
        For Each c As Char In value
            Select Case c
                ' For example, "CN=Ops (EU),DC=corp" becomes "CN=Ops \28EU\29,DC=corp", so it can
                ' sit inside "(memberOf=...)".
                Case "\"c : builder.Append("\5c")
                Case "*"c : builder.Append("\2a")
                Case "("c : builder.Append("\28")
                Case ")"c : builder.Append("\29")
                Case ChrW(0) : builder.Append("\00")
                Case Else : builder.Append(c)
            End Select
        Next
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Reads and convert a collection of Users from an LDAP path
    ''' </summary>
    Public Shared Function ListADUsers(configuration As Configuration.ADProvider,
                                       fields As Configuration.Fields,
                                       maxItems As Integer) As IEnumerable(Of ADImportedUser)

        ' With role import turned on, the whole call is handed to the role-based path, so
        ' UserFilter then applies only to members of groups matched by RolesFilter.
        If configuration.ImportRoleUsers Then
            Return ListADUsersFromRoles(configuration, fields, maxItems)
        End If

        LogMessage("ListADUsers", String.Format("Reading users from {0} / Path:{1} / MaxUsers:{2}",
                                              configuration.ImportAlias,
                                              configuration.LDAPPath,
                                              maxItems))
        Dim infos As String = "Read AD"
        Try
            ' These base attributes are always requested. The field mappings below add more, and
            ' ToUser relies on the name attributes for its logon and full-name fallbacks.
            Dim requestedProperties As New Generic.List(Of String)({
                "cn", "uid", "givenName", "sn", "userAccountControl", "displayName", "samAccountName"
            })

            If fields IsNot Nothing AndAlso fields.Count > 0 Then
                For Each field As Configuration.Field In fields
                    ' A property that is already requested, compared without regard to case, is
                    ' skipped. The Contains checks below are case-sensitive, however.
                    If requestedProperties.Where(Function(s) s.Equals(field.ADProperty, StringComparison.InvariantCultureIgnoreCase)).Any Then Continue For
                    ' A mapping such as "{givenName} {sn}" is a template: each name in braces is
                    ' requested on its own, and the template itself is never sent as an attribute
                    ' name.
                    If field.ADProperty.Contains("{") Then
                        Dim rx As New System.Text.RegularExpressions.Regex("\{(.*?)\}")
                        For Each key As System.Text.RegularExpressions.Match In rx.Matches(field.ADProperty)
                            Dim value As String = key.Value.Replace("{", String.Empty).Replace("}", String.Empty)
                            If Not requestedProperties.Contains(value) Then requestedProperties.Add(value)
                        Next
                        Continue For
                    End If
                    If Not requestedProperties.Contains(field.ADProperty) Then requestedProperties.Add(field.ADProperty)
                Next
            End If

            LogMessage("ListADUsers", String.Format("Imported properties: {0}",
                                              String.Join("; ", requestedProperties)))
            Dim result As New Generic.List(Of ADImportedUser)
            ' Zero means no limit. A negative value stops the loop after the first entry, because
            ' any count is at least that value.
            If maxItems = 0 Then maxItems = Integer.MaxValue

            ' UserFilter is inserted as raw filter text, so it must be a complete fragment such as
            ' "(department=Sales)" or be empty. The bitwise userAccountControl clause leaves out
            ' disabled accounts.
            Dim filter As String = String.Format("(&(objectClass=user)(objectCategory=person)(!(userAccountControl:1.2.840.113556.1.4.803:=2)){0})",
                                                 configuration.UserFilter)

            LogMessage("ListADUsers", String.Format("Import filter: {0}",
                                              filter))

            ' One search returns all matches in a single response. The limit is applied only while
            ' converting the entries, not in the request.
            Dim response = SendRequest(configuration, filter, requestedProperties.ToArray)

            LogMessage("ListADUsers", String.Format("Total users found: {0}",
                                              response.Entries.Count))

            For Each aduser In response.Entries
                ' The current account name is kept in infos, so an exception on this entry is
                ' logged with the account that caused it.
                infos = aduser.Attributes("samAccountName")(0).ToString

                If String.IsNullOrWhiteSpace(infos) Then
                    LogMessage("ListADUsers", "Cannod read user SamAccountName. skipped")
                    Continue For
                End If

                Dim user = ToUser(aduser, fields, configuration)
                ' Duplicates are detected with whatever equality ADImportedUser defines. Users
                ' that ToUser rejects (Nothing) are not counted toward the limit.
                If user IsNot Nothing AndAlso Not result.Contains(user) Then result.Add(user)
                ' With maxItems 100, the 100th accepted user ends the loop, and any remaining
                ' entries are ignored.
                If result.Count >= maxItems Then
                    LogMessage("ListADUsers", String.Format("Maximum licensed users [{0}] reached!!", maxItems))
                    Exit For
                End If

            Next

            ' The Finally block runs before the list is returned, so the connection is already
            ' closed when the caller gets the list.
            Return result
        Catch ex As Exception
            LogMessage("ListADUsers", infos, ex)
        Finally
            DisposeConnection()
        End Try
        ' This line is reached only after an exception has been logged, so the caller must handle
        ' Nothing as well as an empty list.
        Return Nothing
    End Function
    ''' <summary>
    ''' Reads and converts a collection of user from Roles that matches a configuration filter
    ''' </summary>
    Public Shared Function ListADUsersFromRoles(configuration As Configuration.ADProvider,
                                                fields As Configuration.Fields,
                                                maxItems As Integer) As IEnumerable(Of ADImportedUser)

        LogMessage("ListADUsersFromRoles", String.Format("Reading users from {0} / MaxUsers:{1}",
                                              configuration.LDAPPath,
                                              maxItems))
        Dim infos As String = "Read AD Roles"
        Try

            Dim result As New Generic.List(Of ADImportedUser)
            ' The limit is normalized here once and then passed to AppendRoleUsers, which compares
            ' against it without normalizing it again.
            If maxItems = 0 Then maxItems = Integer.MaxValue

            ' If role import is turned off, the result is an empty list, not Nothing.
            If configuration.ImportRoles Then
                Dim requestedProperties As New Generic.List(Of String)({
                    "cn", "distinguishedName"
                })

                ' Only cn and distinguishedName are requested for groups; RolesFilter is inserted
                ' as raw filter text just like UserFilter.
                Dim response = SendRequest(configuration,
                                           String.Format("(&(objectClass=group){0})", configuration.RolesFilter),
                                           requestedProperties.ToArray)
                LogMessage("ListADUsersFromRoles", String.Format("Total roles found: {0}",
                                                  response.Entries.Count))

                For Each adRole As System.DirectoryServices.Protocols.SearchResultEntry In response.Entries
                    ' A group's full DN is needed because its members are found through memberOf,
                    ' which holds DNs rather than names.
                    infos = ReadProperty(adRole, "distinguishedName")

                    If String.IsNullOrWhiteSpace(infos) Then
                        LogMessage("ListADUsersFromRoles", "Cannot read role distinguishedName. skipped")
                        Continue For
                    End If

                    ' Every role runs its own member search, which ends by disposing the
                    ' connection. The group entries were already fetched, so the loop keeps going
                    ' and the next role opens a new connection.
                    AppendRoleUsers(result, infos, fields, configuration, maxItems)
                    ' The list is shared across roles, so the limit counts distinct users from all
                    ' roles together; a user found in two roles counts once if ADImportedUser
                    ' equality treats the two entries as equal.
                    If result.Count >= maxItems Then
                        LogMessage("ListADUsersFromRoles", String.Format("Maximum licensed users [{0}] reached!!", maxItems))
                        Exit For
                    End If

                Next
            End If

            Return result
        Catch ex As Exception
            LogMessage("ListADUsersFromRoles", infos, ex)
        Finally
            DisposeConnection()
        End Try
        ' This is reached only after an exception; users collected before the error are dropped
        ' along with the list.
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads and convert a collection of users from an Role and add them into another Collection
    ''' </summary>
    Public Shared Sub AppendRoleUsers(ByRef baseList As Generic.List(Of ADImportedUser),
                                      roleDistinguishedName As String,
                                      fields As Configuration.Fields,
                                      configuration As Configuration.ADProvider,
                                      maxItems As Integer)
        Dim infos As String = "Read Role Users"
        Try
            ' The same rules as in ListADUsers decide which attributes are requested, so mapped
            ' fields read from role members work the same way as in a plain import.
            Dim requestedProperties As New Generic.List(Of String)({
                    "cn", "uid", "givenName", "sn", "userAccountControl", "displayName", "samAccountName"
            })
            If fields IsNot Nothing AndAlso fields.Count > 0 Then
                For Each field As Configuration.Field In fields
                    If requestedProperties.Where(Function(s) s.Equals(field.ADProperty, StringComparison.InvariantCultureIgnoreCase)).Any Then Continue For
                    If field.ADProperty.Contains("{") Then
                        Dim rx As New System.Text.RegularExpressions.Regex("\{(.*?)\}")
                        For Each key As System.Text.RegularExpressions.Match In rx.Matches(field.ADProperty)
                            Dim value As String = key.Value.Replace("{", String.Empty).Replace("}", String.Empty)
                            If Not requestedProperties.Contains(value) Then requestedProperties.Add(value)
                        Next
                        Continue For
                    End If
                    If Not requestedProperties.Contains(field.ADProperty) Then requestedProperties.Add(field.ADProperty)
                Next
            End If

            LogMessage("AppendRoleUsers", String.Format("Imported properties: {0}",
                                              String.Join("; ", requestedProperties)))


            ' The group DN is escaped because DNs may contain parentheses or backslashes. The
            ' memberOf clause matches only direct members of the group, not members of nested
            ' groups.
            Dim response = SendRequest(configuration,
                                       String.Format("(&(objectClass=user)(objectCategory=person)(!(userAccountControl:1.2.840.113556.1.4.803:=2)){0}(memberOf={1}))",
                                                     configuration.UserFilter,
                                                     EscapeFilterValue(roleDistinguishedName)),
                                       requestedProperties.ToArray)
            LogMessage("AppendRoleUsers", String.Format("Total users found: {0}",
                                              response.Entries.Count))

            For Each aduser As System.DirectoryServices.Protocols.SearchResultEntry In response.Entries
                infos = ReadProperty(aduser, "samAccountName")
                If String.IsNullOrWhiteSpace(infos) Then
                    LogMessage("AppendRoleUsers", "Cannot read user SamAccountName. skipped")
                    Continue For
                End If

                Dim user = ToUser(aduser, fields, configuration)
                ' Users already in baseList from earlier roles are skipped, so every user appears
                ' once whatever the number of roles they belong to.
                If user IsNot Nothing AndAlso Not baseList.Contains(user) Then
                    LogMessage("AppendRoleUsers", String.Format("User {0} added to {1}",
                                                      user.WinLogon, roleDistinguishedName))
                    baseList.Add(user)
                End If
                ' If this is called directly with maxItems 0, the loop stops after the first
                ' entry, because only the callers turn 0 into no limit.
                If baseList.Count >= maxItems Then
                    LogMessage("AppendRoleUsers", String.Format("Maximum licensed users [{0}] reached!!", maxItems))
                    Exit For
                End If

            Next

        Catch ex As Exception
            ' Errors are only logged. baseList keeps every user added before the failure, and the
            ' role loop in the caller goes on.
            LogMessage("AppendRoleUsers", infos, ex)
        Finally
            ' The connection is closed after every role, even when the caller still has roles
            ' left, so the next SendRequest reconnects.
            DisposeConnection()
        End Try
    End Sub

    ''' <summary>
    ''' Converts an SearchResultEntry object from LDAP into an ADImportedUser object
    ''' </summary>
    Public Shared Function ToUser(contentAD As System.DirectoryServices.Protocols.SearchResultEntry,
                                  fields As Configuration.Fields,
                                  configuration As Configuration.ADProvider) As ADImportedUser
        ' An entry without an account name is rejected before any mapping, because the logon, the
        ' e-mail fallback and the login all depend on it.
        Dim samAccountName = ReadProperty(contentAD, "SamAccountName")
        If String.IsNullOrWhiteSpace(samAccountName) Then
            LogMessage("ToUser", String.Format("The property SamAccountName for {0} cannot be mapped to Winlogon. User cannot be imported",
                                               ReadProperty(contentAD, "Name")))
            Return Nothing
        End If
        LogMessage("ToUser", String.Format("Importing user {0}.",
                                           samAccountName))
        Try
            Dim result As New ADImportedUser
            result.UserInfo = New DrataVia.Objects.UserInfo

            ' With no fields, only the logon, name and e-mail below are set.
            For Each field As Configuration.Field In If(fields, New Configuration.Fields)
                Dim value As String
                ' For the template "{givenName}.{sn}" with values John and Doe, the result is
                ' "John.Doe". A missing attribute gives Nothing, and String.Replace with Nothing
                ' removes the placeholder, so the result is ".Doe".
                If field.ADProperty.Contains("{") Then
                    value = field.ADProperty

                    Dim rx As New System.Text.RegularExpressions.Regex("\{(.*?)\}")
                    For Each key As System.Text.RegularExpressions.Match In rx.Matches(field.ADProperty)
                        Dim strProp As String = key.Value.Replace("{", String.Empty).Replace("}", String.Empty)
                        Dim strValue As String = ReadProperty(contentAD, strProp)
                        value = value.Replace(key.Value, strValue)
                    Next

                Else
                    value = ReadProperty(contentAD, field.ADProperty)
                End If
                ' Empty mapped values are skipped, so they never overwrite a property and never
                ' block the fallbacks further down.
                If String.IsNullOrWhiteSpace(value) Then Continue For

                Dim p As System.Reflection.PropertyInfo

                ' The target name is looked up on UserInfo first; UserComplement is searched only
                ' when UserInfo has no property of that name.
                p = result.UserInfo.GetType.GetProperty(field.LorvavexProperty)
                If p Is Nothing Then
                    ' UserComplement is created before the property check, so it exists after any
                    ' unmatched name, even one that neither type has.
                    If result.UserComplement Is Nothing Then
                        result.UserComplement = New DrataVia.WFPortal.ValueObjects.UserComplement
                    End If
                    p = result.UserComplement.GetType.GetProperty(field.LorvavexProperty)
                    If p IsNot Nothing Then
                        p.SetValue(result.UserComplement, value)
                    Else
                        LogMessage("ToUser", String.Format("The property {0} cannot be mapped to {1}.", field.ADProperty, field.LorvavexProperty))
                    End If

                ElseIf field.LorvavexProperty.Equals("BirthDate") Then
                    Dim dateValue As DateTime
                    ' The date must match field.Format exactly under the current culture. A value
                    ' that does not match leaves BirthDate unset and is not logged.
                    If DateTime.TryParseExact(value, field.Format, System.Globalization.CultureInfo.CurrentCulture, System.Globalization.DateTimeStyles.None, dateValue) Then
                        result.UserInfo.BirthDate = dateValue
                    End If
                Else
                    ' The value is always a string, so a UserInfo property of a different type
                    ' makes SetValue throw. The Catch then rejects the whole user.
                    p.SetValue(result.UserInfo, value)
                End If

            Next

            ' WinLogon is always built from the account name after the mappings, so a field mapped
            ' to WinLogon is overwritten.
            If String.IsNullOrWhiteSpace(configuration.Domain) Then
                result.UserInfo.WinLogon = samAccountName
            Else
                ' For example "CORP\jdoe".
                result.UserInfo.WinLogon = configuration.Domain & "\" & samAccountName
            End If

            ' Full name falls back from the mapped value to the Name attribute and then to the
            ' account name, so it is never left blank.
            If String.IsNullOrWhiteSpace(result.UserInfo.FullName) Then
                result.UserInfo.FullName = ReadProperty(contentAD, "Name")
                If String.IsNullOrWhiteSpace(result.UserInfo.FullName) Then result.UserInfo.FullName = samAccountName
            End If

            If String.IsNullOrWhiteSpace(result.UserInfo.Email) Then
                ' When no e-mail address was mapped, one is built from the account name in lower
                ' case and a domain suffix.
                Dim domain As String = configuration.MissingEmailDomain

                If Not String.IsNullOrWhiteSpace(domain) Then
                    If Not domain.StartsWith("@") Then domain = String.Format("@{0}",
                                                                              domain)
                Else
                    ' Without MissingEmailDomain, Domain "CORP" gives "@corp.com"; a Domain of
                    ' Nothing gives "@.com".
                    domain = String.Format("@{0}.com",
                                           If(configuration.Domain, String.Empty).ToLower)
                End If

                ' The local part is the account name in lower case, so "JDoe" becomes "jdoe".
                result.UserInfo.Email = String.Format("{0}{1}", samAccountName.ToLower, domain)
            End If


            ' To prevent multiple users win same login to portal
            If configuration.AppendDomainToLogin Then
                ' A mapped Login is prefixed rather than replaced: Login "john" with Domain "CORP"
                ' becomes "CORP\john". An empty Domain leaves a leading backslash.
                If String.IsNullOrWhiteSpace(result.UserInfo.Login) Then
                    result.UserInfo.Login = configuration.Domain & "\" & samAccountName
                Else
                    result.UserInfo.Login = configuration.Domain & "\" & result.UserInfo.Login
                End If
            ElseIf configuration.AppendOUToLogin Then
                ' The OU prefix lists the OUs from the outermost to the innermost, for example
                ' "Europe\Sales\jdoe". If no OU can be read, the login is left unchanged and this
                ' is logged.
                Dim ouName = GetOUName(contentAD)
                If String.IsNullOrWhiteSpace(ouName) Then
                    LogMessage("ToUser", String.Format("The name of the OU cannot be retrieved for {0}.", samAccountName))
                Else
                    If String.IsNullOrWhiteSpace(result.UserInfo.Login) Then
                        result.UserInfo.Login = ouName & "\" & samAccountName
                    Else
                        result.UserInfo.Login = ouName & "\" & result.UserInfo.Login
                    End If
                End If
            End If


            Return result

        Catch ex As Exception
            LogMessage("ToUser", samAccountName, ex)
        End Try
        Return Nothing
    End Function

    Private Shared Function ReadProperty(entry As System.DirectoryServices.Protocols.SearchResultEntry,
                                         propertyName As String) As String
        ' Every value of the attribute is decoded as UTF-8 and joined with commas, so a
        ' multi-valued attribute such as memberOf comes back as one string. A missing attribute
        ' gives Nothing.
        If entry.Attributes.Contains(propertyName) Then
            Dim attributes As System.DirectoryServices.Protocols.DirectoryAttribute = entry.Attributes(propertyName)
            Dim result As New Generic.List(Of String)
            ' Enumerating the attribute yields raw bytes, so the UTF-8 decoding is the only
            ' conversion. Binary attributes come back as whatever UTF-8 makes of their bytes.
            For Each value As Byte() In attributes
                result.Add(System.Text.Encoding.UTF8.GetString(value))
            Next
            Return String.Join(",", result)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' This overload reads SearchResult from System.DirectoryServices. Unlike the overload above,
    ''' it returns only the first value, trimmed, and returns an empty string rather than Nothing
    ''' when the attribute is absent or the read fails.
    ''' </summary>
    Private Shared Function ReadProperty(ADContent As System.DirectoryServices.SearchResult, fieldName As String) As String
        Try

            If ADContent IsNot Nothing AndAlso
                ADContent.Properties IsNot Nothing AndAlso
                ADContent.Properties.Count > 0 AndAlso
                ADContent.Properties.Contains(fieldName) Then

                ' Only the first value of a multi-valued property is returned.
                Return ADContent.Properties(fieldName)(0).ToString.Trim

            End If

        Catch ex As Exception
            LogMessage("ReadProperty", fieldName, ex)
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Analyzes the distinguishedName to retrieve the OU
    ''' </summary>
    Public Shared Function GetOUName(contentAD As System.DirectoryServices.Protocols.SearchResultEntry) As String
        Dim result As String = String.Empty

        ' The DN is split at every comma and "=", so a value containing an escaped comma or an
        ' equals sign is cut apart. A part that does not split into exactly two pieces is ignored.
        For Each part As String In contentAD.DistinguishedName.Split(",")
            Dim pair As String() = part.Split("=")
            ' Each OU found is placed in front of the earlier ones:
            ' "CN=jdoe,OU=Sales,OU=Europe,DC=corp" first gives "Sales" and then "Europe\Sales".
            If pair.Length = 2 AndAlso pair(0).ToUpper = "OU" Then result = If(result = String.Empty, pair(1), pair(1) & "\" & result)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Reads and converts a collection of Roles from an LDAP path
    ''' </summary>
    Public Shared Function ListADRoles(configuration As Configuration.ADProvider) As IEnumerable(Of ADImportedRole)

        LogMessage("ListADRoles", String.Format("Reading roles from {0}",
                                              configuration.LDAPPath))
        Dim infos As String = "Read AD Roles"
        Try
            Dim result As New Generic.List(Of ADImportedRole)
            ' If role import is turned off, the result is an empty list and no request is sent.
            If configuration.ImportRoles Then
                Dim filter As String = String.Format("(&(objectClass=group){0})",
                                                     configuration.RolesFilter)

                LogMessage("ListADRoles", String.Format("Import filter: {0}",
                                                  filter))

                Dim requestedProperties As New Generic.List(Of String) From {
                    "cn", "distinguishedName"
                }

                Dim response = SendRequest(configuration, filter, requestedProperties.ToArray)
                LogMessage("ListADRoles", String.Format("Total roles found: {0}",
                                                  response.Entries.Count))

                For Each adRole As System.DirectoryServices.Protocols.SearchResultEntry In response.Entries
                    ' The cn is kept in infos, so an error while converting this group is logged
                    ' with its name.
                    infos = ReadProperty(adRole, "cn")

                    If String.IsNullOrWhiteSpace(infos) Then
                        LogMessage("ListADRoles", "Cannot read role cn. skipped")
                        Continue For
                    End If

                    ' ToRole runs a member search for every group and closes the connection each
                    ' time, so each group costs a new connection.
                    Dim role = ToRole(adRole, configuration)
                    ' Duplicates are removed with whatever equality ADImportedRole defines; groups
                    ' rejected by ToRole are left out.
                    If role IsNot Nothing AndAlso Not result.Contains(role) Then result.Add(role)

                Next
            End If

            ' The Finally block closes any connection still open before the list reaches the
            ' caller.
            Return result
        Catch ex As Exception
            LogMessage("ListADRoles", infos, ex)
        Finally
            DisposeConnection()
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Converts an SearchResultEntry object from LDAP into an ADImportedRole object
    ''' </summary>
    Public Shared Function ToRole(contentAD As System.DirectoryServices.Protocols.SearchResultEntry,
                                  configuration As Configuration.ADProvider) As ADImportedRole
        Dim roleName As String = ReadProperty(contentAD, "cn")

        If String.IsNullOrWhiteSpace(roleName) Then
            LogMessage("ToRole", String.Format("The property cn for the role {0} was not found. Role cannot be imported",
                                               contentAD.DistinguishedName))
            Return Nothing
        End If
        LogMessage("ToRole", String.Format("Importing role {0}.",
                                           roleName))
        Try
            Dim result As New ADImportedRole
            result.RoleInfo = New DrataVia.Objects.Role
            ' RoleNameFormat is a composite format with {0} for the cn: "AD_{0}" turns "Admins"
            ' into "AD_Admins". A malformed format throws, which is caught below and rejects the
            ' role.
            If String.IsNullOrWhiteSpace(configuration.RoleNameFormat) Then
                result.RoleInfo.Name = roleName
            Else
                result.RoleInfo.Name = String.Format(configuration.RoleNameFormat, roleName)
            End If

            ' Users is Nothing when the DN cannot be read or the member search fails. Otherwise it
            ' holds the members' logons.
            result.Users = ListRoleUsers(ReadProperty(contentAD, "distinguishedName"), configuration)

            Return result

        Catch ex As Exception
            LogMessage("ToRole", roleName, ex)
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Lists the Users of a Role
    ''' </summary>
    Public Shared Function ListRoleUsers(roleDistinguishedName As String,
                                         configuration As Configuration.ADProvider) As IEnumerable(Of String)

        Try
            ' Without a DN no memberOf filter can be built, so no request is sent and the result
            ' is Nothing rather than an empty list.
            If String.IsNullOrWhiteSpace(roleDistinguishedName) Then
                LogMessage("ListRoleUsers", "Role distinguished name cannot be read. Users can't be added.")
                Return Nothing
            End If
            Dim result As New Generic.List(Of String)

            Dim requestedProperties As New Generic.List(Of String) From {
                "samAccountName", "memberOf"
            }

            ' Unlike the user import filters, this filter does not exclude disabled accounts.
            Dim response = SendRequest(configuration,
                                       String.Format("(&(objectClass=user)(objectCategory=person){0}(memberOf={1}))",
                                                     configuration.UserFilter,
                                                     EscapeFilterValue(roleDistinguishedName)),
                                       requestedProperties.ToArray)

            LogMessage("ListRoleUsers", String.Format("Users found on {0}: {1}",
                                                      roleDistinguishedName, response.Entries.Count))
            For Each aduser As System.DirectoryServices.Protocols.SearchResultEntry In response.Entries
                Dim user As String = ReadProperty(aduser, "samAccountName")
                If String.IsNullOrWhiteSpace(user) Then Continue For
                ' Names carry the same domain prefix as WinLogon in ToUser, for example
                ' "CORP\jdoe", so they can be matched against imported users.
                If Not String.IsNullOrWhiteSpace(configuration.Domain) Then user = configuration.Domain & "\" & user

                ' The duplicate check is case-sensitive, so "CORP\jdoe" and "CORP\JDoe" would both
                ' be kept.
                If Not result.Contains(user) Then
                    result.Add(user)
                    LogMessage("ListRoleUsers", String.Format("User {0} added to {1}",
                                                      user, roleDistinguishedName))

                End If

            Next

            LogMessage("ListRoleUsers", String.Format("Users added to {0}: {1}",
                                                      roleDistinguishedName, result.Count))

            ' The Finally block closes the shared connection before returning, even when this
            ' method was called from inside ToRole during a larger import.
            Return result

        Catch ex As Exception
            LogMessage("ListRoleUsers", roleDistinguishedName, ex)
        Finally
            DisposeConnection()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The instance Dispose closes the Shared connection, which affects any other ADImport instance
    ''' or Shared call in the process.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        DisposeConnection()
    End Sub
End Class
