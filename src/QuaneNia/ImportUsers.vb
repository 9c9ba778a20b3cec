Imports System.Linq.Expressions
Imports System.Reflection
Imports WF.License.Constantes
Imports Lorvavex.ADImport.ADReader
Imports Lorvavex.ADImport.Configuration
Imports Lorvavex.ADImport.Configuration.ADConfiguration
Imports DrataVia.AccessManagement
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes
Imports DrataVia.Objects
Imports DrataVia.WFPortal.ValueObjects
Imports System.Web.Security
Imports DrataVia.Monitoring

Public Module ImportUsers

  ''' <summary>
  ''' Shared by every method here. It stays Nothing until SetLogger is called; until then LogMessage
  ''' only raises events and writes nothing to the detailed log.
  ''' </summary>
  Private _logger As Lorvavex.ADImport.Configuration.Logger = Nothing

  Public Sub SetLogger(ByVal loggerClass As Lorvavex.ADImport.Configuration.Logger)
    _logger = loggerClass
  End Sub

  ''' <summary>
  ''' Prefixes the text with "ImportUsers.&lt;method&gt; - ", writes it to the detailed logger when
  ''' one is set, and raises an Information event either way.
  ''' </summary>
  Public Sub LogMessage(ByVal method As String, ByVal message As String)
    message = String.Format("ImportUsers.{0} - {1}", method, message)
    If Not _logger Is Nothing Then _logger.WriteMessage(message)
    Events.Raise(EventTypes.Information, "ImportUsers", message, EventCodes.ImportUsers, Nothing)
  End Sub

  ''' <summary>
  ''' Raises two events: an Information notice, and an Error event whose body is ex.ToString, so ex
  ''' must not be Nothing.
  ''' </summary>
  Public Sub LogMessage(ByVal method As String, ByVal detail As String, ByVal ex As Exception)
    Dim message As String = $"ImportUsers.{method} - {detail} - Error on execution  - Details on log file!!"
    If Not _logger Is Nothing Then _logger.WriteMessage(message)
    Events.Raise(EventTypes.Information, "ImportUsers", message, EventCodes.ImportUsers, Nothing)
    Events.Raise(EventTypes.Error, $"ImportUsers-{method}.{detail}", ex.ToString, EventCodes.ImportUsers, Nothing)
  End Sub

  ''' <summary>
  ''' Syncs one provider's AD users with the stored users in three passes: disable, then add, then
  ''' update. The remaining license count is passed ByRef through all three, so seats freed by
  ''' disabling can be used by adds, and adds take seats before inactive existing users are
  ''' reactivated.
  ''' </summary>
  Public Sub ImportUsers(ByVal provider As ADProvider, ByVal settings As ImportConfig)

    If Not settings.ImportUsers Then
      LogMessage("ImportUsers", "Import Users method is disabled!")
      Exit Sub
    End If

    ADImport.SetLogger(_logger)
    LogMessage("ImportUsers", String.Format("IMPORTING FROM PROVIDER: {0}", provider.ImportAlias))

    Dim importedUsers As IEnumerable(Of ADImportedUser) = ADImport.ListADUsers(provider, ADConfiguration.Fields, LorvavexImportConfiguration.MaxItems)
    ' An empty or failed AD read stops here, before the disable pass, so a provider that returns
    ' nothing never deactivates its users.
    If importedUsers Is Nothing OrElse importedUsers.Count = 0 Then
      LogMessage("ImportUsers", String.Format("The AD provider [{0}] content could not be loaded. Execution Skipped.", provider.ImportAlias))
      ConsoleLogger.ConsoleWriteLine("##USERS READ FROM AD: {0}. EXECUTION SKIPPED!", 0)
      Exit Sub
    End If

    LogMessage("ImportUsers", String.Format("Users read from AD: {0}", importedUsers.Count))
    ConsoleLogger.ConsoleWriteLine("##USERS READ FROM AD   : {0}", importedUsers.Count)

    ' All stored users are loaded, and the loop below removes each one it matches. Afterwards the
    ' list holds only users that no AD entry matched, and those whose Source equals this
    ' provider's alias become the disable list.
    Dim lorvavexUsers As List(Of ImportUser) = DBContext.ListItems(Of ImportUser)(Nothing, Nothing, Nothing, 0, 0, Nothing, True, Nothing)
    Dim usersToBeAdded As New List(Of ADImportedUser)
    Dim usersToBeUpdated As New List(Of UpdateUser)

    'BUILDS ADD AND UPDATE LISTS
    For Each adUser As ADImportedUser In importedUsers
      ' Logons are compared lowercased and trimmed, and stored users with no WinLogon never match.
      ' Since a matched user is removed, a second AD entry with the same logon finds nothing and
      ' goes to the add list.
      Dim lorvavexUser As ImportUser = lorvavexUsers.Where(Function(u) Not u.WinLogon Is Nothing AndAlso u.WinLogon.ToLower.Trim.Equals(adUser.WinLogon.ToLower.Trim)).FirstOrDefault
      If lorvavexUser Is Nothing Then
        'User is not present, should be added
        usersToBeAdded.Add(adUser)
      Else
        'User is already present, should be updated
        usersToBeUpdated.Add(New UpdateUser With {.ADUser = adUser, .LorvavexUser = lorvavexUser})
        'Remove user from list to quick search by users to be disabled
        lorvavexUsers.Remove(lorvavexUser)
      End If
    Next

    'Builds Disable User list
    Dim usersToBeDisabled As ImportUser() = lorvavexUsers.Where(Function(u) Not u.Source Is Nothing AndAlso u.Source.ToLower.Trim.Equals(provider.ImportAlias.ToLower.Trim)).ToArray
    ' Seats left under the license. For example, 2 free seats become 5 after disabling 3 users,
    ' then 1 after four adds, then 0 after one reactivation in UpdateUsers.
    Dim totalUsers As Integer = License.GetMaxUsers

    'BEGINS DISABLING EXISTING USERS
    ConsoleLogger.ConsoleWriteLine("##USERS TO BE DISABLED : {0}", usersToBeDisabled.Count)
    LogMessage("ImportUsers", String.Format("Users to be disabled: {0}", usersToBeDisabled.Count))
    If usersToBeDisabled.Count > 0 Then DisableUsers(totalUsers, usersToBeDisabled)
    LogMessage("ImportUsers", String.Format("Total of user licenses available:{0}", totalUsers))

    'BEGINS ADDING MISSING USERS
    ConsoleLogger.ConsoleWriteLine("##USERS TO BE ADDED    : {0}", usersToBeAdded.Count)
    LogMessage("ImportUsers", String.Format("Users to be added: {0}", usersToBeAdded.Count))
    If usersToBeAdded.Count > 0 Then AddUsers(totalUsers, provider, settings.UserLocationId, usersToBeAdded)

    'BEGINS UPDATING EXISTING USERS
    ConsoleLogger.ConsoleWriteLine("##USERS TO BE UPDATED  : {0}", usersToBeUpdated.Count)
    LogMessage("ImportUsers", String.Format("Users to be updated: {0}", usersToBeUpdated.Count))
    If usersToBeUpdated.Count > 0 Then UpdateUsers(totalUsers, provider, settings.UpdateUserData, usersToBeUpdated)
  End Sub

  ''' <summary>
  ''' Creates a stored user plus a membership account for each AD user while seats remain,
  ''' decrementing maxUsers on each success. Each user has its own Try, so one failure is counted
  ''' without stopping the rest.
  ''' </summary>
  Public Sub AddUsers(
    ByRef maxUsers As Integer,
    ByVal provider As ADProvider,
    ByVal locationId As Integer,
    ByVal users As IEnumerable(Of ADImportedUser))
    Dim successCount As Integer = 0
    Dim skippedCount As Integer = 0
    Dim errorCount As Integer = 0

    For Each adUser As ADImportedUser In users
      Try
        ' maxUsers is Integer.MaxValue when the license sets no user limit. It can also be zero or
        ' negative, in which case every remaining user is skipped.
        If maxUsers > 0 Then
          Dim lorvavexUser As New ImportUser() With {
            .Guid = Guid.NewGuid.ToString,
            .Location = locationId,
            .Owner = -1,
            .Source = provider.ImportAlias,
            .SystemUser = False,
            .WinUser = True
            }
          ' Copies the non-empty AD values, including the WinLogon and Email used below. Guid is
          ' never copied, so the new Guid set above stays.
          UpdateFields(adUser.UserInfo, lorvavexUser)
          ' The row is stored first so that its Id can serve as the membership provider key.
          DBContext.AddItem(lorvavexUser, Nothing)

          Dim status As MembershipCreateStatus
          ' The password and the answer both use the configured default password, and the account
          ' is created approved, so a new user takes a seat at once.
          Membership.CreateUser(lorvavexUser.WinLogon, LorvavexImportConfiguration.DefaultPassword, lorvavexUser.Email,
                                          "NOQUESTIONSET", LorvavexImportConfiguration.DefaultPassword, True,
                                          lorvavexUser.Id, status)
          ' A failed membership creation deletes the row just added, so no user without an account
          ' is left, and no seat is consumed.
          If status <> MembershipCreateStatus.Success Then
            LogMessage("AddUsers", $"Error adding Membership information for [{adUser.UserInfo.FullName}].")
            ConsoleLogger.ConsoleWriteLine("##ERROR: Error adding membership information for {0}!", adUser.UserInfo.FullName)
            DBContext.DeleteItem(lorvavexUser, Nothing, False)
            errorCount += 1
            Continue For
          End If

          If Not adUser.UserComplement Is Nothing Then
            UpdateUserComplement(adUser.UserComplement, lorvavexUser)
          End If

          successCount += 1
          maxUsers -= 1
          LogMessage("AddUsers", $"User {lorvavexUser.FullName} added with Id [{lorvavexUser.Id}]!")
        Else
          LogMessage("AddUsers", $"The maximum number of users was reached, cannot add user [{adUser.UserInfo.FullName}].")
          ConsoleLogger.ConsoleWriteLine("##MAX USERS REACHED! User {0} cannot be added!", adUser.UserInfo.FullName)
          skippedCount += 1
        End If

      Catch ex As Exception
        LogMessage("AddUsers", adUser.UserInfo.FullName, ex)
        ConsoleLogger.ConsoleWriteLine("##ERROR: Error adding user information for {0}!", adUser.UserInfo.FullName)
        errorCount += 1
      End Try
    Next

    ConsoleLogger.ConsoleWriteLine("##USERS ADDED          : {0}", successCount)
    LogMessage("AddUsers", $"Users Added:{successCount}")
    ConsoleLogger.ConsoleWriteLine("##USER ADD SKIPPED     : {0}", skippedCount)
    LogMessage("AddUsers", $"Users Skipped:{skippedCount}")
    ConsoleLogger.ConsoleWriteLine("##USERS ADD ERRORS     : {0}", errorCount)
    LogMessage("AddUsers", $"Errors:{errorCount}")
  End Sub

  ''' <summary>
  ''' For each matched pair, reactivates an inactive account if a seat is free and claims the user
  ''' for this provider through Source. When updateUserData is True, it also copies AD fields and
  ''' the complement.
  ''' </summary>
  Public Sub UpdateUsers(ByRef maxUsers As Integer, ByVal provider As ADProvider, ByVal updateUserData As Boolean, ByVal users As IEnumerable(Of UpdateUser))
    Dim successCount As Integer = 0
    Dim errorCount As Integer = 0
    Dim updated As Boolean

    For Each updateInfo As UpdateUser In users
      Try
        Dim logonUser As MembershipUser = Membership.GetUser(updateInfo.LorvavexUser.Id)
        ' A missing account or a blank email throws here. The Catch below counts it as an error,
        ' and none of the later steps run for that user.
        If logonUser Is Nothing OrElse String.IsNullOrWhiteSpace(logonUser.Email) Then Throw New Exception("Membership user not found!")

        ' Reactivation uses a seat. Without one the account stays inactive, yet the rest of the
        ' update still runs and the user counts as a success.
        If Not logonUser.IsApproved Then
          If maxUsers > 0 Then
            logonUser.IsApproved = True
            Membership.UpdateUser(logonUser)
            maxUsers -= 1
            LogMessage("UpdateUsers", $"User {updateInfo.LorvavexUser.WinLogon} [{updateInfo.LorvavexUser.Id}] activated!")
          Else
            LogMessage("UpdateUsers", $"The maximum number of users was reached, cannot activate user [{updateInfo.LorvavexUser.WinLogon}].")
            ConsoleLogger.ConsoleWriteLine("##MAX USERS REACHED! User {0} cannot be activated!", updateInfo.LorvavexUser.WinLogon)
          End If
        End If

        ' A Nothing Source counts as empty. Writing the alias makes the user this provider's, so a
        ' later run in which AD no longer lists the user will disable it.
        If Not If(updateInfo.LorvavexUser.Source, String.Empty).ToLower.Trim.Equals(provider.ImportAlias.ToLower.Trim) Then
          updateInfo.LorvavexUser.Source = provider.ImportAlias
          DBContext.UpdateItem(updateInfo.LorvavexUser, Nothing)
        End If

        If updateUserData Then
          updated = UpdateFields(updateInfo.ADUser.UserInfo, updateInfo.LorvavexUser)

          If updated Then
            updateInfo.LorvavexUser.Source = provider.ImportAlias
            DBContext.UpdateItem(updateInfo.LorvavexUser, Nothing)
          End If

          If Not updateInfo.ADUser.UserComplement Is Nothing Then
            UpdateUserComplement(updateInfo.ADUser.UserComplement, updateInfo.LorvavexUser)
          End If

          LogMessage("UpdateUsers", $"User {updateInfo.ADUser.UserInfo.FullName}[{updateInfo.LorvavexUser.Id}] updated!")
        End If
        ' Counted even when activation was refused for lack of seats.
        successCount += 1

      Catch ex As Exception
        LogMessage("UpdateUsers", updateInfo.ADUser.UserInfo.FullName, ex)
        ConsoleLogger.ConsoleWriteLine("##ERROR: Error adding user information for {0}!", updateInfo.ADUser.UserInfo.FullName)
        errorCount += 1
      End Try
    Next

    ConsoleLogger.ConsoleWriteLine("##USERS UPDATED        : {0}", successCount)
    LogMessage("UpdateUsers", $"Users updated:{successCount}")
    ConsoleLogger.ConsoleWriteLine("##USERS UPD ERRORS     : {0}", errorCount)
    LogMessage("UpdateUsers", $"Errors:{errorCount}")
  End Sub

  ''' <summary>
  ''' Deactivates each approved account and returns its seat by incrementing maxUsers. Accounts that
  ''' are already inactive are counted as skipped and free nothing.
  ''' </summary>
  Public Sub DisableUsers(ByRef maxUsers As Integer, ByVal users As IEnumerable(Of ImportUser))
    Dim successCount As Integer = 0
    Dim skippedCount As Integer = 0
    Dim errorCount As Integer = 0

    For Each lorvavexUser As ImportUser In users
      Try
        ' A Nothing result makes the IsApproved read throw, which lands in the Catch and is
        ' counted as an error.
        Dim user As MembershipUser = Membership.GetUser(lorvavexUser.Id)
        If user.IsApproved Then
          user.IsApproved = False
          Membership.UpdateUser(user)
          ' The guard keeps an unlimited count at Integer.MaxValue instead of overflowing.
          If maxUsers < Integer.MaxValue Then maxUsers += 1
          LogMessage("DisableUsers", $"User {lorvavexUser.WinLogon}[{lorvavexUser.Id}] disabled!")
          successCount += 1
        Else
          skippedCount += 1
        End If
      Catch ex As Exception
        LogMessage("DisableUsers", lorvavexUser.WinLogon, ex)
        ConsoleLogger.ConsoleWriteLine("##ERROR: Error disabling user {0}!", lorvavexUser.WinLogon)
        errorCount += 1
      End Try
    Next

    ConsoleLogger.ConsoleWriteLine("##USERS DISABLED       : {0}", successCount)
    ConsoleLogger.ConsoleWriteLine("##USERS SKIPPED        : {0}", skippedCount)
    ConsoleLogger.ConsoleWriteLine("##USERS DISABLE ERRORS : {0}", errorCount)
  End Sub

  ''' <summary>
  ''' Starts a new complement when none exists or its UserId is 0, copies non-empty values onto it,
  ''' and stores it only if something changed, creating or updating as fits.
  ''' </summary>
  Public Sub UpdateUserComplement(ByVal newUserComplement As UserComplement, ByVal userInfo As ImportUser)
    Dim currentComplement As UserComplement = DrataVia.WFPortal.Management.UserComplement.GetInfo(userInfo.Id)
    Dim createInfo As Boolean = False
    Dim updated As Boolean

    If currentComplement Is Nothing OrElse currentComplement.UserId = 0 Then
      currentComplement = New UserComplement() With {
        .UserId = userInfo.Id
      }
      createInfo = True
    End If

    updated = UpdateFields(newUserComplement, currentComplement)

    If updated Then
      If createInfo Then
        DrataVia.WFPortal.Management.UserComplement.Create(currentComplement)
      Else
        DrataVia.WFPortal.Management.UserComplement.Update(currentComplement)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Reads every public property of updateValues' runtime type from both objects, so existingValues
  ''' must be of that type or derived from it, or GetValue throws. Returns True when at least one
  ''' property was written.
  ''' </summary>
  Public Function UpdateFields(ByVal updateValues As Object, ByRef existingValues As Object) As Boolean
    Dim hasChanged As Boolean = False
    Dim updateProperties As PropertyInfo() = updateValues.GetType.GetProperties()

    For Each prop As PropertyInfo In updateProperties
      If prop.Name.ToLower.Trim.Equals("guid") Then Continue For

      Dim newValue As Object = prop.GetValue(updateValues)
      Dim currentValue As Object = prop.GetValue(existingValues)

      ' A value is copied only when it differs and its text is not blank, "0" or "false" in any
      ' case. So AD never clears a field: an empty department leaves the stored one, and False or
      ' 0 never overwrites True or 5.
      If newValue <> currentValue AndAlso Not newValue Is Nothing AndAlso newValue.ToString.Trim <> String.Empty AndAlso newValue.ToString.Trim <> "0" AndAlso newValue.ToString.ToLower.Trim <> "false" Then
        prop.SetValue(existingValues, newValue)
        hasChanged = True
      End If
    Next

    Return hasChanged
  End Function

End Module
