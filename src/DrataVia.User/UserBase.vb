' Gives the rest of the program one static entry point for user-base records. UserBase's shared
' methods forward to one shared UserBaseManagement, whose instance methods forward to a provider
' loaded once from the "DrataVia/UserBaseProvider" configuration section, falling back to
' BaseUserBaseProvider. BaseUserBaseProvider reads and writes through DataMapping and keeps a
' cache with two kinds of keys: "WFUSRBS" or "WFUSRBS_FULL" plus an id holds a record, and
' "WFUSRBS_<property>_<value>" holds the id found for a lookup value. Reads fill both kinds of
' key, while deletes and updates remove entries so later reads go back to the data. Most provider
' failures are logged through Events and turned into -1, False or Nothing.
Imports DrataVia.Monitoring
Imports DrataVia.ValueObjects
Imports DrataVia.Providers
Imports DrataVia.Data
Imports DrataVia.Library

''' <summary>
''' Static facade: each shared method passes its arguments unchanged to the one shared
''' UserBaseManagement instance and returns its result.
''' </summary>
Public Class UserBase
  ''' <summary>
  ''' Created once and used by every caller; it holds no state of its own, since the provider lives
  ''' in a shared field of UserBaseManagement.
  ''' </summary>
  Private Shared _UserBaseManagement As New UserBaseManagement

  Public Shared Function AddUser(ByVal UserBaseInfo As ValueObjects.UserBase) As Integer
    Return _UserBaseManagement.AddUser(UserBaseInfo)
  End Function
  Public Shared Function DeleteUser(ByVal UserId As Integer) As Boolean
    Return _UserBaseManagement.DeleteUser(UserId)
  End Function
  Public Shared Function FindUser(ByVal PropertyName As String, _
      ByVal PropertyValue As String, _
      Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.UserBase

    Return _UserBaseManagement.FindUser(PropertyName, PropertyValue, FullRetrieve)
  End Function

  Public Shared Function GetUser(ByVal Id As Integer, Optional ByVal FullRetrieve As Boolean = False) As ValueObjects.UserBase
    Return _UserBaseManagement.GetUser(Id, FullRetrieve)
  End Function
  Public Shared Function GetUserbyGuid(ByVal [Guid] As String, Optional ByVal FullRetrieve As Boolean = False) As ValueObjects.UserBase
    Return _UserBaseManagement.GetUserbyGuid([Guid], FullRetrieve)
  End Function

  Public Shared Function GetUserbyLogin(ByVal Login As String, Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.UserBase
    Return _UserBaseManagement.GetUserbyLogin(Login, FullRetrieve)
  End Function
  Public Shared Function GetUserbyWinLogon(ByVal WinLogon As String, _
  Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.UserBase
    Return _UserBaseManagement.GetUserbyWinLogon(WinLogon, FullRetrieve)
  End Function

  Public Shared Function GetUserbyEmail(ByVal Email As String, _
 Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.UserBase
    Return _UserBaseManagement.GetUserbyEmail(Email, FullRetrieve)
  End Function

  Public Shared Function UpdateUser(ByVal UserInfo As ValueObjects.UserBase) As Boolean
    Return _UserBaseManagement.UpdateUser(UserInfo)
  End Function
  ''' <summary>
  ''' PageSize and PageIndex default to 0, because Nothing for an Integer is 0; the provider turns
  ''' them into a row offset.
  ''' </summary>
  Public Shared Function ListUser(Optional ByVal SortFields As System.Collections.IList = Nothing, _
  Optional ByVal ListFilters As System.Collections.IList = Nothing, _
  Optional ByVal SubFilters As System.Collections.IList = Nothing, _
  Optional ByVal PageSize As Integer = Nothing, _
  Optional ByVal PageIndex As Integer = Nothing) As System.Collections.Generic.IList(Of DrataVia.ValueObjects.UserBase)
    Return _UserBaseManagement.ListUser(SortFields, ListFilters, SubFilters, PageSize, PageIndex)

  End Function

End Class

''' <summary>
''' Forwards each call to the shared provider, so every instance of this class works on the same
''' provider object.
''' </summary>
Public Class UserBaseManagement
  Private Shared _lock As New Object
  Private Shared _provider As UserBaseProvider = Nothing
  ''' <summary>
  ''' Loads the provider lazily with double-checked locking: the first test skips the lock once the
  ''' provider is loaded, and the test inside SyncLock stops a thread that waited on the lock from
  ''' creating a second instance.
  ''' </summary>
  Private Shared ReadOnly Property Provider() As UserBaseProvider
    Get
      If _provider IsNot Nothing Then Return _provider

      SyncLock (_lock)
        If (_provider Is Nothing) Then
          Try
            Dim section As DrataVia.Providers.UserBaseProviderSection = System.Web.Configuration.WebConfigurationManager.GetWebApplicationSection("DrataVia/UserBaseProvider")
            ' Used when the section is missing or its Provider value is empty, so configuration is
            ' optional.
            Dim providerPath As String = "DrataVia.User.BaseUserBaseProvider,DrataVia.User"

            'Assume that not specification is ok
            If section IsNot Nothing Then
              If Not String.IsNullOrEmpty(section.Provider) Then
                providerPath = section.Provider
              End If
            End If

            Dim providerName As String = providerPath
            ' The provider name is the type part before the first comma. For example,
            ' "DrataVia.User.BaseUserBaseProvider,DrataVia.User" gives
            ' "DrataVia.User.BaseUserBaseProvider". With "> 0", a string that starts with
            ' a comma is kept whole.
            If providerName.IndexOf(",") > 0 Then
              providerName = providerName.Substring(0, providerName.IndexOf(","))
            End If


            ' The short type name becomes the provider name and the full string the type to load;
            ' InstantiateProvider creates that type, checks that it derives from UserBaseProvider
            ' and calls its Initialize.
            Dim settings As New System.Configuration.ProviderSettings(providerName, providerPath)


            _provider = System.Web.Configuration.ProvidersHelper.InstantiateProvider(settings, GetType(UserBaseProvider))

            ' A Nothing result is logged but not thrown; the property then returns Nothing and the
            ' next access tries to load again.
            If _provider Is Nothing Then
              Events.Raise(EventTypes.Error, "UserBase Provider", "Userbase provider not found", EventCodes.UserManagement, _provider)
            End If


          Catch ex As Exception
            ' Load errors are logged and rethrown. _provider stays Nothing, so the next access
            ' tries the load again.
            Events.Raise(EventTypes.Error, "Userbase Provider", "Userbase provider not loaded : " & ex.ToString, EventCodes.UserManagement, _provider)
            Throw

          End Try

        End If
      End SyncLock
      Return _provider
    End Get
  End Property
  Public Function AddUser(ByVal UserBaseInfo As ValueObjects.UserBase) As Integer
    Return Provider.AddUser(UserBaseInfo)
  End Function
  Public Function DeleteUser(ByVal UserId As Integer) As Boolean
    Return Provider.DeleteUser(UserId)
  End Function
  Public Function FindUser(ByVal PropertyName As String, _
      ByVal PropertyValue As String, _
      Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.UserBase
    Return Provider.FindUser(PropertyName, PropertyValue, FullRetrieve)
  End Function

  Public Function GetUser(ByVal Id As Integer, Optional ByVal FullRetrieve As Boolean = False) As ValueObjects.UserBase
    Return Provider.GetUser(Id, FullRetrieve)
  End Function
  Public Function GetUserbyGuid(ByVal [Guid] As String, Optional ByVal FullRetrieve As Boolean = False) As ValueObjects.UserBase
    Return Provider.GetUserbyGuid([Guid], FullRetrieve)
  End Function

  Public Function GetUserbyLogin(ByVal Login As String, Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.UserBase
    Return Provider.GetUserbyLogin(Login, FullRetrieve)
  End Function
  Public Function GetUserbyEmail(ByVal Email As String, _
 Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.UserBase

    Return Provider.GetUserbyEmail(Email, FullRetrieve)
  End Function
  Public Function GetUserbyWinLogon(ByVal WinLogon As String, _
      Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.UserBase
    Return Provider.GetUserbyWinLogon(WinLogon, FullRetrieve)
  End Function

  Public Function UpdateUser(ByVal UserInfo As ValueObjects.UserBase) As Boolean
    Return Provider.UpdateUser(UserInfo)
  End Function
  Public Function ListUser(Optional ByVal SortFields As System.Collections.IList = Nothing, _
  Optional ByVal ListFilters As System.Collections.IList = Nothing, _
  Optional ByVal SubFilters As System.Collections.IList = Nothing, _
  Optional ByVal PageSize As Integer = Nothing, _
  Optional ByVal PageIndex As Integer = Nothing) As System.Collections.Generic.IList(Of DrataVia.ValueObjects.UserBase)
    Return Provider.ListUser(SortFields, ListFilters, SubFilters, PageSize, PageIndex)
  End Function
End Class
''' <summary>
''' Default provider, used when configuration names none; it stores records through DataMapping and
''' caches them through CacheManagement.
''' </summary>
Public Class BaseUserBaseProvider
  Inherits UserBaseProvider
  ''' <summary>
  ''' Ignores the name and config it is given and reads the connection alias from application
  ''' settings instead; an empty setting leaves the UserBase mapping unchanged.
  ''' </summary>
  Public Overrides Sub Initialize(ByVal name As String, ByVal config As System.Collections.Specialized.NameValueCollection)
    Dim ConnStringAlias As String = Settings.GetSetting("WFFramework.ConnectionAlias", "")
    If ConnStringAlias <> "" Then
      DataMapping.AddConnStringMapping(GetType(ValueObjects.UserBase).FullName, ConnStringAlias)
    End If
  End Sub

  ''' <summary>
  ''' On any error the failure is logged and -1 is returned, so callers can tell a failure from a
  ''' new id by its sign.
  ''' </summary>
  Public Overrides Function AddUser(ByVal UserBaseInfo As ValueObjects.UserBase) As Integer
    Try
      'should only happen here and not on the user class.
      UserBaseInfo.Login = Library.User.ParseNumericLogin(UserBaseInfo.Login)

      ' The login is stored in its parsed form so it matches lookups, which parse logins the same
      ' way before searching.
      DataMapping.AddItem(UserBaseInfo, "")
      ' The Id is read back from the same object after AddItem, so it is whatever value the data
      ' layer left on it.
      Return UserBaseInfo.Id
    Catch ex As Exception
      Events.Raise(EventTypes.Error, "UserBase Management", "Add User Error : " & ex.Message, EventCodes.UserManagement, ex)
      Return -1
    End Try

  End Function
  ''' <summary>
  ''' Cache entries are removed only after DeleteItem succeeds; if DeleteItem throws, the catch
  ''' returns False and the cached record stays.
  ''' </summary>
  Public Overrides Function DeleteUser(ByVal UserId As Integer) As Boolean
    Try

      Call DrataVia.Data.DataMapping.DeleteItem(GetType(ValueObjects.UserBase), CStr(UserId), "")
      ' Removes the plain and full entries, e.g. "WFUSRBS42" and "WFUSRBS_FULL42" for id 42. A
      ' lookup-value key left behind finds no entry under its id and falls through to the data.
      CacheManagement.RemoveFromCache("WFUSRBS" & UserId)
      CacheManagement.RemoveFromCache("WFUSRBS_FULL" & UserId)

    Catch ex As Exception
      Events.Raise(EventTypes.Error, "UserBase Management", "Delete User Error : " & ex.Message, EventCodes.UserManagement, ex)
      Return False
    End Try

    Return True
  End Function
  ''' <summary>
  ''' Reads a record by id through the cache. The key is "WFUSRBS" plus the id, or "WFUSRBS_FULL"
  ''' plus the id when FullRetrieve is True, so plain and full copies are cached apart: id 42 gives
  ''' "WFUSRBS42" or "WFUSRBS_FULL42".
  ''' </summary>
  Protected Function GetUserFromCache(ByVal UserId As Integer, _
  ByVal FullRetrieve As Boolean) As ValueObjects.UserBase

    Dim _CacheKeyPrefix As String = "WFUSRBS"

    If FullRetrieve = True Then
      _CacheKeyPrefix &= "_FULL"
    End If

    ' CType of a missing cache entry gives Nothing, which sends the read on to the data.
    Dim _currentUserBase As ValueObjects.UserBase = CType(CacheManagement.GetFromCache(_CacheKeyPrefix & UserId), DrataVia.ValueObjects.UserBase)
    If _currentUserBase Is Nothing Then
      _currentUserBase = New ValueObjects.UserBase
      DataMapping.GetItem(_currentUserBase, UserId, "", FullRetrieve, False)
      If _currentUserBase Is Nothing Then Return New ValueObjects.UserBase


      'Save to Cache

      If _currentUserBase.Id > 0 Then
        ' Only records with a positive Id are cached; any other result is returned as it is and
        ' read from the data again on the next call.
        CacheManagement.SaveToCache(_CacheKeyPrefix & _currentUserBase.Id, _currentUserBase)
      End If
    End If

    Return _currentUserBase
  End Function
  ''' <summary>
  ''' Reads a record by a property value in two cache steps: the key "WFUSRBS_" &amp; PropertyName
  ''' &amp; "_" &amp; PropertyValue gives an id, and that id gives the record under the plain or
  ''' full key. For Email "x" found as id 7, "WFUSRBS_Email_x" holds 7 and "WFUSRBS7" holds the
  ''' record. Both keys are written on a miss, and the id key is shared by plain and full reads.
  ''' </summary>
  Protected Function GetUserFromCache(ByVal PropertyName As String, ByVal PropertyValue As String, _
  ByVal FullRetrieve As Boolean) As ValueObjects.UserBase

    ' The test ignores case, so "Login" and "login" both have their value parsed, but the cache
    ' keys below use PropertyName with the casing it was passed in.
    If PropertyName.ToLower = "login" Then
      PropertyValue = DrataVia.Library.User.ParseNumericLogin(PropertyValue)

    End If

    Dim UserId As Integer
    Dim _currentUserBase As ValueObjects.UserBase = Nothing

    Dim _CacheKeyPrefix As String = "WFUSRBS"

    If FullRetrieve = True Then
      _CacheKeyPrefix &= "_FULL"
    End If

    ' CInt of a missing entry is 0, so a miss skips the record lookup below and goes to the data.
    UserId = CInt(CacheManagement.GetFromCache("WFUSRBS_" & PropertyName & "_" & PropertyValue))

    If UserId > 0 Then
      _currentUserBase = CType(CacheManagement.GetFromCache(_CacheKeyPrefix & UserId), DrataVia.ValueObjects.UserBase)

    End If

    If _currentUserBase Is Nothing Then
      _currentUserBase = New ValueObjects.UserBase

      ' Searches the data by PropertyName and PropertyValue; the result is cached only if the
      ' filled object has a positive Id.
      DataMapping.FindItem(_currentUserBase, PropertyValue, PropertyName, "", FullRetrieve, False)

      'Save to Cache

      If _currentUserBase.Id > 0 Then
        ' The id key is written before the record key; the plain or full prefix chosen above
        ' applies only to the record key.
        CacheManagement.SaveToCache("WFUSRBS_" & PropertyName & "_" & PropertyValue, _currentUserBase.Id)
        CacheManagement.SaveToCache(_CacheKeyPrefix & _currentUserBase.Id, _currentUserBase)
      End If
    End If

    Return _currentUserBase
  End Function

  ''' <summary>
  ''' Errors are logged and turned into Nothing, as in the other Get methods, so callers must test
  ''' the result.
  ''' </summary>
  Public Overrides Function FindUser(ByVal PropertyName As String, ByVal PropertyValue As String, Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.UserBase
    Try

      If PropertyName.ToLower = "login" Then
        PropertyValue = DrataVia.Library.User.ParseNumericLogin(PropertyValue)
      End If
      Return GetUserFromCache(PropertyName, PropertyValue, FullRetrieve)

    Catch ex As Exception
      Events.Raise(EventTypes.Error, "UserBase Management", "Find User Error : " & ex.Message, EventCodes.UserManagement, ex)
      Return Nothing
    End Try
  End Function
  Public Overrides Function GetUser(ByVal Id As Integer, Optional ByVal FullRetrieve As Boolean = False) As ValueObjects.UserBase
    Try

      Return GetUserFromCache(Id, FullRetrieve)

    Catch ex As Exception
      Events.Raise(EventTypes.Error, "UserBase Management", "Get User Error : " & ex.Message, EventCodes.UserManagement, ex)
      Return Nothing
    End Try
  End Function
  Public Overrides Function GetUserbyGuid(ByVal [Guid] As String, Optional ByVal FullRetrieve As Boolean = False) As ValueObjects.UserBase
    Try

      ' "Guid" matches the property part of the key that UpdateUser removes, "WFUSRBS_Guid_".
      Return GetUserFromCache("Guid", [Guid], FullRetrieve)


    Catch ex As Exception
      Events.Raise(EventTypes.Error, "UserBase Management", "Get User by GUID Error : " & ex.Message, EventCodes.UserManagement, ex)
      Return Nothing
    End Try
  End Function

  Public Overrides Function GetUserbyLogin(ByVal Login As String, Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.UserBase
    Try

      Login = DrataVia.Library.User.ParseNumericLogin(Login)

      ' Parsing here keeps the key equal to "WFUSRBS_Login_" plus the stored login, which is the
      ' key UpdateUser removes for the old login.
      Return GetUserFromCache("Login", Login, FullRetrieve)


    Catch ex As Exception
      Events.Raise(EventTypes.Error, "UserBase Management", "Get User by Login Error : " & ex.Message, EventCodes.UserManagement, ex)
      Return Nothing
    End Try
  End Function

  Public Overrides Function GetUserbyEmail(ByVal Email As String, _
   Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.UserBase
    Try

      ' "Email", and "WinLogon" below, use the same casing that UpdateUser uses when it removes
      ' lookup keys.
      Return GetUserFromCache("Email", Email, FullRetrieve)


    Catch ex As Exception
      Events.Raise(EventTypes.Error, "UserBase Management", "Get User by Email Error : " & ex.Message, EventCodes.UserManagement, ex)
      Return Nothing
    End Try
  End Function

  Public Overrides Function GetUserbyWinLogon(ByVal WinLogon As String, Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.UserBase
    Try

      Return GetUserFromCache("WinLogon", WinLogon, FullRetrieve)


    Catch ex As Exception
      Events.Raise(EventTypes.Error, "UserBase Management", "Get User by WinLogon Error : " & ex.Message, EventCodes.UserManagement, ex)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Returns False and logs the error on failure; on success, the passed object replaces the plain
  ''' cache entry.
  ''' </summary>
  Public Overrides Function UpdateUser(ByVal UserInfo As ValueObjects.UserBase) As Boolean
    Try

      'should only happen here and not on the user class.
      UserInfo.Login = DrataVia.Library.User.ParseNumericLogin(UserInfo.Login)

      ' The old record is read from the data before saving, since the cached one may be the very
      ' object passed in, so the lookup keys of its values can be removed.
      Dim oldUserInfo As New ValueObjects.UserBase
      DataMapping.GetItem(oldUserInfo, UserInfo.Id, "", False, False)
      DataMapping.UpdateItem(UserInfo, "")
      ' Caches the passed object under the plain key; the "_FULL" entry is loaded again when asked.
      CacheManagement.SaveToCache("WFUSRBS" & UserInfo.Id, UserInfo)
      CacheManagement.RemoveFromCache("WFUSRBS_FULL" & UserInfo.Id)
      ' Lookup keys for the old Guid, Login, WinLogon and Email are dropped so that a changed
      ' value no longer resolves to this id; keys for the new values are written on the next
      ' lookup.
      If oldUserInfo IsNot Nothing Then
        CacheManagement.RemoveFromCache("WFUSRBS_Guid_" & oldUserInfo.Guid)
        CacheManagement.RemoveFromCache("WFUSRBS_Login_" & oldUserInfo.Login)
        CacheManagement.RemoveFromCache("WFUSRBS_WinLogon_" & oldUserInfo.WinLogon)
        CacheManagement.RemoveFromCache("WFUSRBS_Email_" & oldUserInfo.Email)
      End If

      Return True
    Catch ex As Exception
      Events.Raise(EventTypes.Error, "UserBase Management", "Update User Error : " & ex.Message, EventCodes.UserManagement, ex)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' There is no Try here, so data errors reach the caller instead of being logged and turned into
  ''' a default result.
  ''' </summary>
  Public Overrides Function ListUser(Optional ByVal SortFields As System.Collections.IList = Nothing, _
 Optional ByVal ListFilters As System.Collections.IList = Nothing, _
 Optional ByVal SubFilters As System.Collections.IList = Nothing, _
 Optional ByVal PageSize As Integer = Nothing, _
 Optional ByVal PageIndex As Integer = Nothing) As System.Collections.Generic.IList(Of DrataVia.ValueObjects.UserBase)

    ' The last argument is a row offset: PageSize 20 and PageIndex 3 give 60, and with both left
    ' at 0 it is 0.
    Return DataMapping.ListItems(GetType(ValueObjects.UserBase), "", False, SortFields, ListFilters, SubFilters, PageSize, PageIndex * PageSize)

  End Function


End Class
