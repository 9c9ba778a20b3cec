' Synchronizes Lorvavex roles with the roles read from an Active Directory provider. ImportRoles
' reads the AD roles and the roles owned by the configured subportal. It matches them by trimmed,
' case-insensitive name and sorts them into create, update and disable lists. It then hands those
' lists to DisableRoles, AddRoles and UpdateRoles in that order. Those methods call
' RemoveUsersFromRole, AddUsersToRole and UpdateUsersToRole to set role membership from the AD
' users' logons. Every step reports through LogMessage, which writes to the logger set by
' SetLogger when there is one and always raises a monitoring event.
Imports Lorvavex.ADImport.ADReader
Imports Lorvavex.ADImport.Configuration
Imports DrataVia
Imports DrataVia.Objects
Imports DrataVia.Objects.Interfaces
Imports DrataVia.AccessManagement
Imports DrataVia.AccessManagement.RoleManager
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports DrataVia.Library.CacheManagement

''' <summary>
''' The only state shared by the members of this module is the _logger field.
''' </summary>
Public Module ImportRoles

#Region "Logging"

    ''' <summary>
    ''' Stays Nothing until SetLogger is called; while it is Nothing, messages reach only the
    ''' monitoring events.
    ''' </summary>
    Private _logger As Logger = Nothing
    ''' <summary>
    ''' Call this before ImportRoles, because ImportRoles passes _logger on to ADImport when it
    ''' starts.
    ''' </summary>
    Public Sub SetLogger(loggerClass As Logger)
        _logger = loggerClass
    End Sub

    Public Sub LogMessage(method As String, message As String)
        ' Prefixes the module and method names, e.g. method "AddRoles" with message "Errors:0"
        ' gives "ImportRoles.AddRoles - Errors:0".
        message = String.Format("{0}.{1} - {2}", "ImportRoles", method, message)
        If _logger IsNot Nothing Then
            _logger.WriteMessage(message)
        End If
        ' Raised whether or not a logger is set, so messages still reach monitoring without one.
        Monitoring.Events.Raise(Monitoring.EventTypes.Info, "ImportRoles", message, Monitoring.EventCodes.General, Nothing)
    End Sub

    ''' <summary>
    ''' The log line and the Info event carry only a short summary, while the full ex.ToString()
    ''' text goes into a separate Exception event keyed by module, method and detail.
    ''' </summary>
    Public Sub LogMessage(method As String, detail As String, ex As Exception)
        Dim message = String.Format("{0}.{1} - {2} - Error on execution  - Details on log file!!", "ImportRoles", method, detail)
        Dim eventDetail As String = String.Format("{0}-{1}.{2}", "ImportRoles", method, detail)

        If _logger IsNot Nothing Then
            _logger.WriteMessage(message)
        End If
        Monitoring.Events.Raise(Monitoring.EventTypes.Info, "ImportRoles", message, Monitoring.EventCodes.General, Nothing)
        Monitoring.Events.Raise(Monitoring.EventTypes.Exception, eventDetail, ex.ToString(), Monitoring.EventCodes.General, Nothing)
    End Sub

#End Region

    ''' <summary>
    ''' Imports roles from an Active Directory reader provider
    ''' </summary>
    ''' <param name="provider"></param>
    ''' <param name="settings"></param>
    Public Sub ImportRoles(provider As ADProvider, settings As ImportConfig)

        ' Checked before anything is read, so with the setting off no AD or database call is made.
        If Not settings.ImportRoles Then
            LogMessage("ImportRoles", "Import Roles method is disabled!")
            Return
        End If
        'Set Lorvavex Logger on Active Directory Reader (needed for events debug etc..)
        ADImport.SetLogger(_logger)

        '-Get Roles from AD
        Dim adRoles As IEnumerable(Of ADImportedRole) = ADImport.ListADRoles(provider)
        '-If the collection is empty, log details and exit
        If adRoles Is Nothing OrElse adRoles.Count = 0 Then
            ' Returning here means an empty or missing AD result never reaches the disable step,
            ' so existing roles are left as they are.
            LogMessage("ImportRoles", String.Format("The AD provider [{0}] content could not be loaded. Execution Skipped.", provider.ImportAlias))
            ConsoleLogger.ConsoleWriteLine("##ROLES READ FROM AD: {0}. EXECUTION SKIPPED!", 0)
            Return
        Else
            LogMessage("ImportRoles", String.Format("Roles read from AD: {0}", adRoles.Count))
            ConsoleLogger.ConsoleWriteLine("##ROLES READ FROM AD   : {0}", adRoles.Count)
        End If

        '-Get Roles from Lorvavex owned by the roles subportal
        Dim lorvavexRoles As List(Of ImportRole) = DBContext.ListItems(Of ImportRole)(Nothing, Filter.CreateFilter( _
                                                                                    Expressions.CreateFilter( _
                                                                                        "Owner", IListFilter.CompareType.Equal, settings.RolesSubportalId, True)), _
                                                                                    Nothing, 0, 0, Nothing, True, CacheType.None)


        ' lorvavexRoles holds only roles whose Owner equals RolesSubportalId, read without
        ' caching; matched roles are removed from it in the loop below, so what remains is the
        ' candidate set for disabling.
        Dim rolesToCreate As New List(Of ADImportedRole)
        Dim rolesToUpdate As New List(Of UpdateRole)
        Dim exceptionRoles As Integer = 0
        For Each adRole As ADImportedRole In adRoles
            ' Both names are lowercased and trimmed, so " Sales " in AD matches "sales";
            ' FirstOrDefault takes the first such role, and roles with a Nothing name never match.
            Dim role = (From r In lorvavexRoles Where r.Name IsNot Nothing AndAlso _
                            r.Name.ToLower().Trim().Equals(adRole.RoleName.ToLower().Trim()) Select r).FirstOrDefault()

            If role Is Nothing Then
                'Role not found on Lorvavex
                If adRole.Enabled Then
                    rolesToCreate.Add(adRole)
                Else
                    ' A disabled AD role with no counterpart is not created; this counter is the
                    ' only place it is recorded.
                    exceptionRoles += 1
                End If
            Else
                'Role already exists on Lorvavex
                If role.Source IsNot Nothing AndAlso role.Source.ToLower().Trim().Equals(provider.ImportAlias.ToLower().Trim()) Then
                    'Role exists, provider is the same, so role is updated
                    If adRole.Enabled Then
                        ' Removing the matched role keeps it out of the disable list; a second AD
                        ' role with the same normalized name then finds no match and, if enabled,
                        ' is queued for creation.
                        rolesToUpdate.Add(New UpdateRole() With {.ADRole = adRole, .LorvavexRole = role})
                        lorvavexRoles.Remove(role)
                    End If
                Else
                    'Role exists but it was imported from another provider. Do not update from current import.
                    LogMessage("ImportRoles", String.Format("The role {0} exists from source {1}. Cannot be updated from {2}. Skipped", role.Name, role.Source, provider.ImportAlias))
                    ' Roles owned by another source are removed as well, so this import neither
                    ' updates nor disables them.
                    lorvavexRoles.Remove(role)
                    exceptionRoles += 1
                End If
            End If
        Next

        'All existing roles that weren't found on AD are disabled. No deletes.
        Dim rolesToDisable As ImportRole() = (From r In lorvavexRoles Where r.Source IsNot Nothing AndAlso _
                            r.Source.ToLower().Trim().Equals(provider.ImportAlias.ToLower().Trim()) Select r).ToArray()

        ' Leftovers are filtered again by Source, so roles with no source or another provider's
        ' source stay untouched. An existing same-source role whose AD entry is disabled was never
        ' removed above and lands here, e.g. AD role "Sales" with Enabled False disables Lorvavex
        ' role "sales".
        ConsoleLogger.ConsoleWriteLine("##ROLES TO BE DISABLED : {0}", rolesToDisable.Count())
        If rolesToDisable.Count() > 0 Then
            ' Disabling runs before adding and updating, and only touches roles that existed when
            ' lorvavexRoles was read.
            DisableRoles(rolesToDisable)
        End If
        LogMessage("ImportRoles", String.Format("Roles to be disabled:{0}", rolesToDisable.Count()))

        'Add roles that are new
        ConsoleLogger.ConsoleWriteLine("##ROLES TO BE ADDED    : {0}", rolesToCreate.Count)
        If rolesToCreate.Count > 0 Then
            ' New roles are owned by the same subportal that the match query filters on, so the
            ' next run finds them.
            AddRoles(provider, settings.RolesSubportalId, rolesToCreate)
        End If
        LogMessage("ImportRoles", String.Format("Roles to be added:{0}", rolesToCreate.Count))

        'Update existing roles
        ConsoleLogger.ConsoleWriteLine("##ROLES TO BE UPDATED  : {0}", rolesToUpdate.Count)
        If rolesToUpdate.Count > 0 Then
            ' UpdateRoleUsers only controls the membership sync; a disabled role is re-enabled
            ' either way.
            UpdateRoles(rolesToUpdate, settings.UpdateRoleUsers)
        End If
        LogMessage("ImportRoles", String.Format("Roles to be updated:{0}", rolesToUpdate.Count))

    End Sub

#Region "ADD, UPDATE, DELETE METHODS"


    ''' <summary>
    ''' Creates one enabled Windows role per AD role, with the provider alias as Source so later
    ''' runs recognise it, then assigns its users. Each role runs in its own Try, so one failure is
    ''' logged and counted and the loop moves on. If AddUsersToRole throws after AddItem, the role
    ''' stays created but is counted as an error rather than as added.
    ''' </summary>
    Public Sub AddRoles(provider As ADProvider, subportalId As Integer, roles As IEnumerable(Of ADImportedRole))

        Dim addedRoles As Integer = 0
        Dim addErrorCounter As Integer = 0
        For Each adRole In roles
            Try
                Dim newRole As ImportRole = New ImportRole() With {.Guid = Guid.NewGuid.ToString(), _
                                                              .Owner = subportalId, _
                                                              .Source = provider.ImportAlias, _
                                                              .SystemRole = False, _
                                                              .WinRole = True, _
                                                              .Enabled = True, _
                                                              .Name = adRole.RoleName}
                'add the role
                DBContext.AddItem(newRole, Nothing)
                ' newRole.Id is read after AddItem, and the same value is used for the user
                ' assignment below.
                LogMessage("AddRoles", String.Format("Role {0} added with Id [{1}]!", newRole.Name, newRole.Id))
                'Add users to the role
                AddUsersToRole(newRole.Id, newRole.Name, adRole.Users)
                addedRoles += 1
            Catch ex As Exception
                LogMessage("AddRoles", adRole.RoleName, ex)
                ConsoleLogger.ConsoleWriteLine("##ERROR: Error adding role information for {0}!", adRole.RoleName)
                addErrorCounter += 1
            End Try

        Next

        ConsoleLogger.ConsoleWriteLine("##ROLES ADDED          : {0}", addedRoles)
        LogMessage("AddRoles", String.Format("Roles Added:{0}", addedRoles))
        ConsoleLogger.ConsoleWriteLine("##USERS ADD ERRORS     : {0}", addErrorCounter)
        LogMessage("AddRoles", String.Format("Errors:{0}", addErrorCounter))


    End Sub

    ''' <summary>
    ''' Re-reads each matched role through WFRoles rather than using the ImportRole from the list,
    ''' then re-enables it when needed and optionally syncs its users. A role counts as updated once
    ''' both steps finish, even if nothing changed.
    ''' </summary>
    Public Sub UpdateRoles(roles As IEnumerable(Of UpdateRole), updateRoleUsers As Boolean)

        Dim updatedRoles As Integer = 0
        Dim errorCounter As Integer = 0
        For Each updateRole In roles
            Try
                'Get Lorvavex Role
                Dim lorvavexRole As DrataVia.ValueObjects.Role = DrataVia.Role.WFRoles.GetRole(updateRole.LorvavexRole.Id)
                'Enable Role
                If Not lorvavexRole.Enabled Then
                    ' UpdateRole is called only for roles found disabled, so roles that are
                    ' already enabled need no write.
                    lorvavexRole.Enabled = True
                    DrataVia.Role.WFRoles.UpdateRole(lorvavexRole)
                    LogMessage("UpdateRoles", String.Format("Role {0} [{1}] enabled.", lorvavexRole.Name, lorvavexRole.Id))
                End If
                'Update role users if UpdateRoleUsers setting is enabled
                If updateRoleUsers Then
                    UpdateUsersToRole(updateRole.LorvavexRole.Id, updateRole.LorvavexRole.Name, updateRole.ADRole.Users)
                    LogMessage("UpdateRoles", String.Format("Role {0}[{1}] users updated to match AD users!", updateRole.ADRole.RoleName, updateRole.LorvavexRole.Id))
                End If
                updatedRoles += 1
            Catch ex As Exception
                LogMessage("UpdateRoles", updateRole.ADRole.RoleName, ex)
                ConsoleLogger.ConsoleWriteLine("##ERROR: Error updating role users for {0}!", updateRole.ADRole.RoleName)
                errorCounter += 1
            End Try

        Next

        ConsoleLogger.ConsoleWriteLine("##ROLES UPDATED        : {0}", updatedRoles)
        LogMessage("UpdateRoles", String.Format("Roles updated: {0}", updatedRoles))
        ConsoleLogger.ConsoleWriteLine("##ROLES UPD ERRORS     : {0}", errorCounter)
        LogMessage("UpdateRoles", String.Format("Errors: {0}", errorCounter))

    End Sub

    ''' <summary>
    ''' Disables each leftover role, saves it, then strips all its members. If removing the users
    ''' throws, the role is already saved as disabled but is counted in errorCounter.
    ''' </summary>
    Public Sub DisableRoles(roles As IEnumerable(Of ImportRole))
        Dim disabledRoles As Integer = 0
        Dim errorCounter As Integer = 0
        For Each role In roles
            Try
                'Get Lorvavex Role
                Dim lorvavexRole As DrataVia.ValueObjects.Role = DrataVia.Role.WFRoles.GetRole(role.Id)
                'Disable the role
                lorvavexRole.Enabled = False
                DrataVia.Role.WFRoles.UpdateRole(lorvavexRole)
                'Remove all users from the role
                RemoveUsersFromRole(role.Id)
                LogMessage("DisableRoles", String.Format("Role {0} [{1}] disabled. All users removed from role.", lorvavexRole.Name, lorvavexRole.Id))
                disabledRoles += 1
            Catch ex As Exception
                LogMessage("DisableRoles", role.Name, ex)
                ConsoleLogger.ConsoleWriteLine("##ERROR: Error disabling role {0}!", role.Name)
                errorCounter += 1
            End Try
        Next

        ConsoleLogger.ConsoleWriteLine("##ROLES DISABLED       : {0}", disabledRoles)
        LogMessage("DisableRoles", String.Format("Roles disabled: {0}", disabledRoles))
        ConsoleLogger.ConsoleWriteLine("##ROLES DISABLE ERRORS : {0}", errorCounter)
        LogMessage("DisableRoles", String.Format("Errors: {0}", errorCounter))


    End Sub

    ''' <summary>
    ''' Fetches the role through GetRole with True as the second argument and removes every member
    ''' id in one call; a role whose Users is Nothing or empty makes no remove call.
    ''' </summary>
    Public Sub RemoveUsersFromRole(roleId As Integer)

        'Get role and enumerate users
        Dim role As DrataVia.ValueObjects.Role = DrataVia.Role.WFRoles.GetRole(roleId, True)
        'If users are in the role, remove them 
        If role.Users IsNot Nothing AndAlso role.Users.Count > 0 Then
            DrataVia.Role.WFRoles.RemoveUsersFromRole(roleId, (From u In role.Users Select u.Id).ToArray())
        End If
    End Sub

    ''' <summary>
    ''' Looks up each logon by the WinLogon field, collects the user ids and appends them all in one
    ''' AppendUsersToRole call. Users that are not found, have an Id of 0 or less, or are already
    ''' collected are skipped, so a repeated logon goes to the not-found log line.
    ''' </summary>
    Public Sub AddUsersToRole(roleId As Integer, rolename As String, winlogons As IEnumerable(Of String))
        Dim roleUserIds As New List(Of Integer)
        'Get users and add them to role 
        For Each winlogon In winlogons
            Dim user As DrataVia.ValueObjects.UserBase = DrataVia.User.UserBase.FindUser("WinLogon", winlogon)
            'If a user is found add it to role 
            If user IsNot Nothing AndAlso user.Id > 0 AndAlso Not roleUserIds.Contains(user.Id) Then
                roleUserIds.Add(user.Id)
                LogMessage("AddUsersToRole", String.Format("User {0} will be added to role {1} [{2}].", winlogon, rolename, roleId))

            Else
                LogMessage("AddUsersToRole", String.Format("User {0} not found to be added to role {1} [{2}]. Skipped.", winlogon, rolename, roleId))
            End If
        Next
        'Add users to the role
        If roleUserIds.Count > 0 Then
            DrataVia.Role.WFRoles.AppendUsersToRole(roleId, roleUserIds.ToArray())
            LogMessage("AddUsersToRole", String.Format("{0} users added to role {1}.", roleUserIds.Count, roleId))
        End If
    End Sub
    ''' <summary>
    ''' Brings role membership in line with the AD logons by diffing ids. usersToRemove starts as
    ''' every current member, and each resolved AD user is either struck from it (already a member)
    ''' or queued in usersToAdd. Example: members {1,2,3} and logons resolving to {2,4} give
    ''' usersToAdd {4} and usersToRemove {1,3}.
    ''' </summary>
    Public Sub UpdateUsersToRole(roleId As Integer, rolename As String, winlogons As IEnumerable(Of String))
        'Get role and enumerate users
        Dim role As DrataVia.ValueObjects.Role = DrataVia.Role.WFRoles.GetRole(roleId, True)
        Dim usersToRemove As New List(Of Integer)
        ' When Users is Nothing the remove list starts empty, so every resolved user is queued for
        ' adding.
        If role.Users IsNot Nothing Then usersToRemove.AddRange(From u In role.Users Select u.Id)
        Dim usersToAdd As New List(Of Integer)
        'Get users and add them to the users to add list if they are not already added
        For Each winlogon In winlogons
            Dim user As DrataVia.ValueObjects.UserBase = DrataVia.User.UserBase.FindUser("WinLogon", winlogon)
            'If a user is found and it isn't in the existing role users list, add it to role 
            If user IsNot Nothing AndAlso user.Id > 0 AndAlso Not usersToAdd.Contains(user.Id) Then
                'If user is already in role, remove it from the users to remove list and log
                If usersToRemove.Contains(user.Id) Then
                    usersToRemove.Remove(user.Id)
                    LogMessage("UpdateUsersToRole", String.Format("User {0} is already on role {1} [{2}].Skipped", winlogon, rolename, roleId))
                Else
                    LogMessage("UpdateUsersToRole", String.Format("User {0} will be added to role {1} [{2}].", winlogon, rolename, roleId))
                    usersToAdd.Add(user.Id)
                End If
            Else
                LogMessage("UpdateUsersToRole", String.Format("User {0} not found to be added to role {1} [{2}]. Skipped.", winlogon, rolename, roleId))
            End If
        Next
        'Add users to the role
        If usersToAdd.Count > 0 Then
            ' Adding and removing are each one batch call, made only when their list is not empty.
            DrataVia.Role.WFRoles.AppendUsersToRole(roleId, usersToAdd.ToArray())
            LogMessage("UpdateUsersToRole", String.Format("{0} users added to role {1}.", usersToAdd.Count, roleId))
        End If
        'Remove extra users from the role
        If usersToRemove.Count > 0 Then
            ' Current members that no AD logon resolved to are removed here, including members
            ' whose logon no longer finds a user.
            DrataVia.Role.WFRoles.RemoveUsersFromRole(roleId, usersToRemove.ToArray())
            LogMessage("UpdateUsersToRole", String.Format("{0} users removed from role {1}.", usersToRemove.Count, roleId))
        End If

    End Sub

#End Region

End Module
