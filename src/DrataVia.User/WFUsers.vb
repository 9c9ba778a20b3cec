' Lazily loads the user provider named in the "DrataVia/UserProvider" configuration section,
' defaulting to DrataVia.User.Provider, and exposes its operations through shared methods. The
' section's connection string name, user object name, user-base connection string and
' DetachUserBase flag are handed to the provider as settings parameters. Many methods take an
' Object ByRef that the provider fills, and GetUserObject supplies a fresh object of the
' provider's chosen type. CurrentUser ties these together, resolving the authenticated request
' identity to a user object by Windows logon or by login, depending on the authentication setting.
Imports DrataVia.Providers
Imports DrataVia.Monitoring

Public Class WFUsers
  Private Shared _lock As New Object()
  Private Shared _provider As UserProvider = Nothing
  ''' <summary>
  ''' Uses the same double-checked locking as the user-base provider: the outer test skips the lock
  ''' once the provider is loaded, and the inner test keeps to a single instance when several
  ''' threads make the first access at once.
  ''' </summary>
  Private Shared ReadOnly Property Provider() As UserProvider
    Get
      If _provider IsNot Nothing Then Return _provider

      SyncLock (_lock)
        If (_provider Is Nothing) Then
          Try
            Dim section As DrataVia.Providers.UserProviderSection = System.Web.Configuration.WebConfigurationManager.GetWebApplicationSection("DrataVia/UserProvider")
            Dim providerPath As String = "DrataVia.User.Provider,DrataVia.User"
            Dim ConnectionStringsName As String = ""
            Dim UserObjectName As String = ""
            Dim UserBaseConnectionString As String = ""
            ' Defaults apply to any value the section leaves empty, so the provider always
            ' receives all four parameters.
            Dim DetachUserBase As Boolean = False

            'Assume that not specification is ok
            If section IsNot Nothing Then
              If Not String.IsNullOrEmpty(section.Provider) Then
                providerPath = section.Provider
              End If
              If Not String.IsNullOrEmpty(section.ConnectionStringName) Then
                ConnectionStringsName = section.ConnectionStringName
              End If

              If Not String.IsNullOrEmpty(section.UserObjectName) Then
                UserObjectName = section.UserObjectName
              End If

              If Not String.IsNullOrEmpty(section.UserBaseConnectionString) Then
                UserBaseConnectionString = section.UserBaseConnectionString
              End If

              ' Copied as it is, since a Boolean has no empty state to fall back from.
              DetachUserBase = section.DetachUserBase
            End If

            Dim providerName As String = providerPath
            If providerName.IndexOf(",") > 0 Then
              providerName = providerName.Substring(0, providerName.IndexOf(","))
            End If


            Dim settings As New System.Configuration.ProviderSettings(providerName, providerPath)


            ' These parameters reach the provider's Initialize as its config collection.
            settings.Parameters.Add("ConnectionStringName", ConnectionStringsName)
            settings.Parameters.Add("UserObjectName", UserObjectName)
            settings.Parameters.Add("UserBaseConnectionString", UserBaseConnectionString)
            ' CStr turns the flag into "True" or "False".
            settings.Parameters.Add("DetachUserBase", CStr(DetachUserBase))


            _provider = System.Web.Configuration.ProvidersHelper.InstantiateProvider(settings, GetType(UserProvider))


            ' Logged but not thrown; the property returns Nothing and the next access tries to
            ' load again.
            If _provider Is Nothing Then
              Events.Raise(EventTypes.Error, "User Provider", "User provider not found", EventCodes.UserManagement, _provider)
            End If
          Catch ex As Exception
            ' Logged and rethrown. _provider stays Nothing, so the next access retries.
            Events.Raise(EventTypes.Error, "User Provider", "User provider not loaded : " & ex.ToString, EventCodes.UserManagement, _provider)
            Throw

          End Try

        End If
      End SyncLock
      Return _provider
    End Get
  End Property

  ''' <summary>
  ''' Gets the currently logged on user.
  ''' </summary>
  ''' <value>A user object containing the currently logged on user.</value>
  Public Shared ReadOnly Property CurrentUser() As DrataVia.ValueObjects.IUserInfo
    Get

      ' Needs a current HttpContext; returns Nothing when no user is attached or the identity is
      ' not authenticated.
      If System.Web.HttpContext.Current.User Is Nothing Then Return Nothing
      If Not System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then Return Nothing

      ' A fresh object from the provider is filled in place; it is passed ByRef, so the provider
      ' may also replace it.
      Dim ui As Object = GetUserObject()

      ' The identity name is looked up either as a Windows logon or as a login, depending on the
      ' application's authentication setting.
      If Library.Settings.IsWindowsAuthentication Then
        GetUserbyWinLogon(ui, System.Web.HttpContext.Current.User.Identity.Name)

      Else
        GetUserbyLogin(ui, System.Web.HttpContext.Current.User.Identity.Name)
      End If


      ' CType throws InvalidCastException if the provider's object does not implement IUserInfo.
      Return CType(ui, ValueObjects.IUserInfo)

    End Get

  End Property

  Public Shared Function GetUserObject() As Object
    Return Provider.GetUserObject()

  End Function

  Public Shared Function AddLocation(ByVal LocationInfo As Object) As Integer
    Return Provider.AddLocation(LocationInfo)
  End Function

  Public Shared Function AddUser(ByVal UserInfo As Object) As Integer
    Return Provider.AddUser(UserInfo)
  End Function

  Public Shared Function DeleteLocation(ByVal LocationId As Integer) As Boolean
    Return Provider.DeleteLocation(LocationId)
  End Function

  Public Shared Function DeleteUser(ByVal UserId As Integer) As Boolean
    Return Provider.DeleteUser(UserId)
  End Function

  Public Shared Sub FindUser(ByRef UserInfo As Object, ByVal PropertyName As String, ByVal PropertyValue As String)
    ' Debug events bracket the provider call so its start and end can be traced in the event log.
    Events.Raise(EventTypes.Debug, "User", "FindUser Start", EventCodes.UserManagement, Nothing)
    Provider.FindUser(UserInfo, PropertyName, PropertyValue)
    Events.Raise(EventTypes.Debug, "User", "FindUser End", EventCodes.UserManagement, Nothing)
  End Sub
  Public Shared Function FindUsers(ByVal SearchPhrase As String, _
   Optional ByVal MaxRecords As Short = Nothing, Optional ByVal Owner As Integer = Nothing, _
   Optional ByVal IncludeGlobal As Boolean = True) As System.Collections.IList
    Events.Raise(EventTypes.Debug, "User", "FindUser Start", EventCodes.UserManagement, Nothing)
    Return Provider.FindUsers(SearchPhrase, MaxRecords, Owner, IncludeGlobal)
  End Function

  Public Shared Sub GetUser(ByRef UserInfo As Object, ByVal Id As Integer, _
    Optional ByVal FullRetrieve As Boolean = False)
    Events.Raise(EventTypes.Debug, "User", "GetUser Start", EventCodes.UserManagement, Nothing)
    Provider.GetUser(UserInfo, Id, FullRetrieve)
    Events.Raise(EventTypes.Debug, "User", "GetUser End", EventCodes.UserManagement, Nothing)

  End Sub
  ''' <summary>
  ''' Creates an object from the provider and fills it by id, leaving FullRetrieve at the provider's
  ''' default.
  ''' </summary>
  Public Shared Function GetUserInfo(ByVal UserId As Integer) As ValueObjects.IUserInfo
    Events.Raise(EventTypes.Debug, "User", "GetUserInfo Start", EventCodes.UserManagement, Nothing)
    Dim UserInfo As ValueObjects.IUserInfo = CType(GetUserObject(), ValueObjects.IUserInfo)
    Provider.GetUser(UserInfo, UserId)
    Events.Raise(EventTypes.Debug, "User", "GetUserInfo End", EventCodes.UserManagement, Nothing)
    Return UserInfo
  End Function

  Public Shared Sub GetUserbyGuid(ByRef UserInfo As Object, ByVal [Guid] As String, _
     Optional ByVal FullRetrieve As Boolean = False)

    Provider.GetUserbyGuid(UserInfo, [Guid], FullRetrieve)

  End Sub
  Public Shared Sub GetUserbyLogin(ByRef UserInfo As Object, ByVal Login As String, _
   Optional ByVal FullRetrieve As Boolean = False)
    Provider.GetUserbyLogin(UserInfo, Login, FullRetrieve)
  End Sub
  Public Shared Sub GetUserbyWinLogon(ByRef UserInfo As Object, ByVal WinLogon As String, _
 Optional ByVal FullRetrieve As Boolean = False)
    Provider.GetUserbyWinLogon(UserInfo, WinLogon, FullRetrieve)
  End Sub

  Public Shared Function UpdateLocation(ByVal LocationInfo As Object) As Integer
    ' CInt converts whatever the provider returns into the Integer this method promises.
    Return CInt(Provider.UpdateLocation(LocationInfo))
  End Function

  Public Shared Function UpdateUser(ByVal UserInfo As Object) As Boolean
    Return Provider.UpdateUser(UserInfo)
  End Function

  ''' <summary>
  ''' PageSize and PageIndex are passed on unchanged; how they become rows is up to the provider.
  ''' </summary>
  Public Shared Function ListLocation(Optional ByVal SortFields As System.Collections.IList = Nothing, _
Optional ByVal ListFilters As System.Collections.IList = Nothing, Optional ByVal SubFilters As System.Collections.IList = Nothing, _
Optional ByVal PageSize As Integer = 0, Optional ByVal PageIndex As Integer = 0) As System.Collections.IList
    Return Provider.ListLocation(SortFields, ListFilters, SubFilters, PageSize, PageIndex)

  End Function

  Public Shared Function ListUser(Optional ByVal SortFields As System.Collections.IList = Nothing, _
Optional ByVal ListFilters As System.Collections.IList = Nothing, Optional ByVal SubFilters As System.Collections.IList = Nothing, _
Optional ByVal PageSize As Integer = 0, Optional ByVal PageIndex As Integer = 0) As System.Collections.IList
    Events.Raise(EventTypes.Debug, "User", "ListUser Start", EventCodes.UserManagement, Nothing)
    Return Provider.ListUser(SortFields, ListFilters, SubFilters, PageSize, PageIndex)

  End Function

  Public Shared Sub GetLocation(ByRef LocationInfo As Object, ByVal Id As Integer, _
           Optional ByVal FullRetrieve As Boolean = False)
    Provider.GetLocation(LocationInfo, Id, FullRetrieve)

  End Sub
End Class
