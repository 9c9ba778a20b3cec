' Stores, finds and caches users and locations for a user provider, reading and writing through
' DataMapping and keeping users in a cache under keys that begin with "WFUSR". When DetachUserBase
' is set, a user's Guid, Login, WinLogon and Email are also written to a separate UserBase record
' linked by UserBaseId, and every cached read copies those four fields from UserBase back onto the
' user object. All user reads go through the two GetUserFromCache overloads: one caches the object
' by id, in a brief or a full form, and the other maps a property value to that id. UpdateUser and
' DeleteUser remove those keys after writing. Initialize has to run first, because it sets the
' user type name and the connection string mappings that DataMapping uses.
Imports DrataVia.Data
Imports DrataVia.ValueObjects
Imports DrataVia.Providers
Imports DrataVia.Monitoring
Imports DrataVia.Library
Imports System.Web.Security

Public Class Provider
    Inherits DrataVia.Providers.UserProvider
    ''' <summary>
    ''' Type name that GetUserObject instantiates; left empty, plain ValueObjects.User instances are
    ''' created.
    ''' </summary>
    Dim _UserObjectName As String = ""
    ''' <summary>
    ''' When True, identity fields go through DrataVia.User.UserBase on add, update, delete and
    ''' cached reads.
    ''' </summary>
    Dim _DetachUserBase As Boolean = False

    Public Overrides Sub Initialize(ByVal name As String, ByVal config As System.Collections.Specialized.NameValueCollection)
        Try
            ' UserObjectName must be read before the connection mapping below, because
            ' GetUserObject already uses it to find the type name to map.
            If Not String.IsNullOrEmpty(config("UserObjectName")) Then
                _UserObjectName = config("UserObjectName")
            End If
            If Not String.IsNullOrEmpty(config("ConnectionStringName")) Then
                DrataVia.Data.DataMapping.AddConnStringMapping(GetUserObject.GetType.FullName, config("ConnectionStringName"))
                ' Location and UserBase share the main connection only when no separate
                ' UserBaseConnectionString is configured; otherwise the block below maps them to
                ' that one.
                If String.IsNullOrEmpty(config("UserBaseConnectionString")) Then
                    DrataVia.Data.DataMapping.AddConnStringMapping(GetType(ValueObjects.Location).FullName, config("ConnectionStringName"))
                    DrataVia.Data.DataMapping.AddConnStringMapping(GetType(ValueObjects.UserBase).FullName, config("ConnectionStringName"))
                End If
            End If
            If Not String.IsNullOrEmpty(config("UserBaseConnectionString")) Then
                DrataVia.Data.DataMapping.AddConnStringMapping(GetType(ValueObjects.Location).FullName, config("UserBaseConnectionString"))
                DrataVia.Data.DataMapping.AddConnStringMapping(GetType(ValueObjects.UserBase).FullName, config("UserBaseConnectionString"))
            End If
            ' AndAlso keeps CBool away from an empty value; text that is not a boolean throws and
            ' is caught below, and MyBase.Initialize is then not reached.
            _DetachUserBase = Not String.IsNullOrEmpty(config("DetachUserBase")) AndAlso CBool(config("DetachUserBase"))
            MyBase.Initialize(name, config)
        Catch ex As Exception
            ' The exception is raised as a critical event and not rethrown, so the caller sees a
            ' normal return.
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "User Provider.Initialize", "Initialize User Error : " & ex.Message, EventCodes.ExceptionError, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns a new, empty instance on each call; callers pass it to DataMapping to be filled or
    ''' use its type to list records.
    ''' </summary>
    Public Overrides Function GetUserObject() As Object
        If _UserObjectName = "" Then
            Return New ValueObjects.User
        Else
            Return DrataVia.Library.Objects.GetObjectFromType(_UserObjectName)
        End If
    End Function

    ''' <summary>
    ''' Returns the new user's Id, or -1 when the object lacks IUserInfo or any step throws.
    ''' </summary>
    Public Overrides Function AddUser(ByVal UserInfo As Object) As Integer
        ' The members used below are late bound, so the object is first checked, by the
        ' interface's full name, for implementing IUserInfo.
        If UserInfo.GetType.GetInterface("DrataVia.ValueObjects.IUserInfo") Is Nothing Then
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "User Provider.AddUser", "Add User Error : Interface not found DrataVia.ValueObjects.IUserInfo", EventCodes.ExceptionError, UserInfo)
            Return -1
        End If
        Try
            ' Login is normalized before it is copied anywhere, so the UserBase record and the
            ' user record store the same value that login lookups search for.
            UserInfo.Login = DrataVia.Library.User.ParseNumericLogin(UserInfo.Login)
            If _DetachUserBase Then
                Dim ub As New DrataVia.ValueObjects.UserBase
                With ub
                    .Guid = UserInfo.Guid
                    .Login = UserInfo.Login
                    .WinLogon = UserInfo.WinLogon
                    .Email = UserInfo.Email
                End With
                ' The UserBase record is added first so that its returned id can be stored in
                ' UserBaseId before the user record is written.
                UserInfo.UserBaseId = DrataVia.User.UserBase.AddUser(ub)
            End If
            DrataVia.Data.DataMapping.AddItem(UserInfo)

            DrataVia.Monitoring.Events.Raise(EventTypes.Information, "AddUser", "User :" & CType(UserInfo, DrataVia.ValueObjects.IUserInfo).Id & " UserName :" & CType(UserInfo, DrataVia.ValueObjects.IUserInfo).FullName, EventCodes.ExceptionError)

            ' Id is read after AddItem, which is expected to have assigned it.
            Return UserInfo.Id
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "User Provider.AddUser", "Add User Error : " & ex.Message, EventCodes.ExceptionError, ex)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Returns False only when an exception is caught; an id that matches no record still returns
    ''' True.
    ''' </summary>
    Public Overrides Function DeleteUser(ByVal UserId As Integer) As Boolean
        Try
            Dim uInfo As Object
            If _DetachUserBase Then
                Dim ui As DrataVia.ValueObjects.IUserInfo
                ' The UserBase id comes from the brief cached or loaded user, because the UserBase
                ' record has to be deleted by its own id.
                ui = GetUserFromCache(UserId, False)
                DrataVia.User.UserBase.DeleteUser(ui.UserBaseId)
            End If
            ' A fresh object is loaded from the data for deletion rather than taken from the
            ' cache, and its Login and WinLogon name the property keys cleared below.
            uInfo = GetUserObject()
            DrataVia.Data.DataMapping.GetItem(uInfo, UserId)
            If Not uInfo Is Nothing Then
                DrataVia.Data.DataMapping.DeleteItem(uInfo)

                'Remove from cache
                CacheManagement.RemoveFromCache("WFUSR" & UserId)
                CacheManagement.RemoveFromCache("WFUSR_FULL" & UserId)

                If uInfo.Login <> "" Then
                    CacheManagement.RemoveFromCache("WFUSR_Login_" & uInfo.Login)
                End If

                If uInfo.WinLogon <> "" Then
                    CacheManagement.RemoveFromCache("WFUSR_WinLogon_" & uInfo.WinLogon)
                End If
            End If
            DrataVia.Monitoring.Events.Raise(EventTypes.Information, "DeleteUser", "User :" & UserId, EventCodes.ExceptionError)

        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "User Provider.DeleteUser", "Delete User Error : " & ex.Message, EventCodes.ExceptionError, ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Caches by id under "WFUSR" plus the id, or "WFUSR_FULL" plus the id for a full retrieve, so
    ''' id 42 fully retrieved uses "WFUSR_FULL42" and the two forms never overwrite each other.
    ''' </summary>
    Protected Function GetUserFromCache(ByVal UserId As Integer, ByVal FullRetrieve As Boolean) As Object
        Dim Item As Object = Nothing
        Dim ItemName As String = "WFUSR"
        If FullRetrieve Then
            ItemName = ItemName & "_FULL"
        End If
        Item = DrataVia.Library.CacheManagement.GetFromCache(ItemName & UserId)
        If Item Is Nothing Then
            Item = GetUserObject()
            DataMapping.GetItem(Item, UserId, "", FullRetrieve)
            If Not Item Is Nothing Then
                ' Only a record with a positive Id is cached, so a lookup that finds nothing goes
                ' back to the data on every call.
                If Item.Id > 0 Then
                    If _DetachUserBase Then
                        Dim ub As DrataVia.ValueObjects.UserBase
                        ' Identity fields from UserBase overwrite those loaded with the user, and
                        ' the merged object is what gets cached.
                        ub = DrataVia.User.UserBase.GetUser(Item.UserBaseId, FullRetrieve)
                        Item.WinLogon = ub.WinLogon
                        Item.Login = ub.Login
                        Item.Guid = ub.Guid
                        Item.Email = ub.Email
                    End If
                    CacheManagement.SaveToCache(ItemName & Item.Id, Item)
                End If
            End If
        End If
        Return Item
    End Function
    ''' <summary>
    ''' Two cache levels: the property key gives an id, and the id key gives the object, so for
    ''' Login "abc" in brief form "WFUSR_Login_abc" yields 42 and then "WFUSR42" yields the user.
    ''' </summary>
    Protected Function GetUserFromCache(ByVal PropertyName As String, ByVal PropertyValue As String, ByVal FullRetrieve As Boolean) As Object
        Dim Item As Object = Nothing
        Dim UserId As Integer
        Dim ItemName As String = "WFUSR"
        Dim ubObject As DrataVia.ValueObjects.UserBase
        If FullRetrieve Then
            ItemName = ItemName & "_FULL"
        End If
        If (PropertyName.ToLower = "login") Then
            PropertyValue = DrataVia.Library.User.ParseNumericLogin(PropertyValue)
        End If
        ' The key uses PropertyName exactly as given. Update removes keys spelled "Login",
        ' "WinLogon", "Email" and "Guid", delete only "Login" and "WinLogon", and both remove the
        ' brief and full user entries.
        UserId = DrataVia.Library.CacheManagement.GetFromCache("WFUSR_" & PropertyName & "_" & PropertyValue)
        ' A missing property key converts to 0, which skips the id lookup and falls through to the
        ' data.
        If UserId > 0 Then
            Item = DrataVia.Library.CacheManagement.GetFromCache(ItemName & UserId)
        End If
        If Item Is Nothing Then
            Dim FindUserByBase As Boolean = False
            Item = GetUserObject()
            ' Under DetachUserBase these four properties are searched in UserBase and the user is
            ' then found by UserBaseId; any other property is searched on the user record
            ' directly. The name is compared here without regard to case.
            If _DetachUserBase And (PropertyName.ToLower.ToLower = "login" Or PropertyName.ToLower.ToLower = "winlogon" Or PropertyName.ToLower.ToLower = "email" Or PropertyName.ToLower.ToLower = "guid") Then
                ubObject = DrataVia.User.UserBase.FindUser(PropertyName, PropertyValue, FullRetrieve)
                DataMapping.FindItem(Item, ubObject.Id, "UserBaseId", , FullRetrieve)
            Else
                DataMapping.FindItem(Item, PropertyValue, PropertyName, , FullRetrieve)
            End If
            ' Id greater than 0 marks a found user; only then is anything cached.
            If Item.Id > 0 Then
                If _DetachUserBase Then
                    ' ubObject is set only when the UserBase search ran; a direct search loads it
                    ' by the found user's UserBaseId.
                    If ubObject Is Nothing Then
                        ubObject = DrataVia.User.UserBase.GetUser(Item.UserBaseId, FullRetrieve)
                    End If
                    Item.WinLogon = ubObject.WinLogon
                    Item.Login = ubObject.Login
                    Item.Guid = ubObject.Guid
                    Item.Email = ubObject.Email
                End If
                ' Both levels are written, so the next lookup with the same property value hits
                ' the cache at once.
                CacheManagement.SaveToCache("WFUSR_" & PropertyName & "_" & PropertyValue, Item.Id)
                CacheManagement.SaveToCache(ItemName & Item.Id, Item)
            End If
        End If
        Return Item
    End Function

    ''' <summary>
    ''' Always uses the brief form; the caller's object is replaced by the cached or loaded one, and
    ''' stays as passed when the interface check fails or an exception is caught.
    ''' </summary>
    Public Overrides Sub FindUser(ByRef UserInfo As Object, ByVal PropertyName As String, ByVal PropertyValue As String)
        If UserInfo.GetType.GetInterface("DrataVia.ValueObjects.IUserInfo") Is Nothing Then
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "User Provider.FindUser", "Find User Error : Interface not found DrataVia.ValueObjects.IUserInfo", EventCodes.ExceptionError, UserInfo)
            Exit Sub
        End If
        Try
            If PropertyName.ToLower = "login" Then
                PropertyValue = DrataVia.Library.User.ParseNumericLogin(PropertyValue)
            End If
            UserInfo = GetUserFromCache(PropertyName, PropertyValue, False)
        Catch ex As Exception
            Events.Raise(EventTypes.CriticalError, "User Provider.FindUser", "Find User Error : " & ex.Message, EventCodes.ExceptionError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the list in three passes, Login prefix, then WinLogon prefix, then FullName
    ''' substring. Each pass adds only enabled users that are not yet in the list and stops once
    ''' MaxRecords users are held. A MaxRecords of 0, the default, becomes 9999.
    ''' </summary>
    Public Overrides Function FindUsers(ByVal SearchPhrase As String, Optional ByVal MaxRecords As Int16 = Nothing, Optional ByVal Owner As Integer = Nothing, Optional ByVal IncludeGlobal As Boolean = True) As System.Collections.IList
        If MaxRecords = Nothing Then
            MaxRecords = 9999
        End If
        Dim Users As New ArrayList
        Dim ui As ArrayList
        Dim filter As New List(Of IFilter)
        Dim filters As List(Of ISubFilter)
        Dim index As Int16
        filter = New System.Collections.Generic.List(Of IFilter)
        ' With an empty phrase no filter is added, so each pass lists every user and the later
        ' passes add only users not already held.
        If SearchPhrase <> "" Then
            filter.Add(DataMapping.Expressions.CreateFilter("Login", IListFilter.CompareType.Like, SearchPhrase & "%"))
        End If
        ' An Owner of 0, the default, adds no owner filter and leaves filters Nothing for all
        ' three passes.
        If Settings.EncapsulateOwner And Owner <> Nothing Then
            Dim ownerFilter As DrataVia.Data.ORMEngine.SubFilter
            ownerFilter = New DrataVia.Data.ORMEngine.SubFilter("Owner")
            ' With IncludeGlobal and owner 5 the in-filter is "-1;5", matching that owner's users
            ' and those under owner -1; owner -1 or IncludeGlobal False match the given owner
            ' only.
            If IncludeGlobal And Owner <> -1 Then
                ownerFilter.AddFilter(DataMapping.Expressions.CreateInFilter("Id", "-1;" & CStr(Owner), ";", False))
            Else
                ownerFilter.AddFilter(DataMapping.Expressions.CreateFilter("Id", IListFilter.CompareType.Equal, Owner))
            End If
            filters = New List(Of ISubFilter)
            filters.Add(ownerFilter)
        End If
        ui = DataMapping.ListItems(GetUserObject.GetType, , , , filter, filters)
        For index = 0 To ui.Count - 1
            ' The limit is checked before each add, so the list never grows past MaxRecords.
            If Users.Count >= MaxRecords Then
                Return Users
            End If
            ' Contains compares with the item type's Equals, which decides whether a user matched
            ' in an earlier pass is detected here.
            If Not Users.Contains(ui(index)) Then
                If isEnabled(ui(index)) Then
                    Users.Add(ui(index))
                End If
            End If
        Next
        ' Each pass starts a new filter list but keeps the same owner filters.
        filter = New List(Of IFilter)
        If SearchPhrase <> "" Then
            filter.Add(DataMapping.Expressions.CreateFilter("WinLogon", IListFilter.CompareType.Like, SearchPhrase & "%"))
        End If
        ui = DataMapping.ListItems(GetUserObject.GetType, , , , filter, filters)
        For index = 0 To ui.Count - 1
            If Users.Count >= MaxRecords Then
                Return Users
            End If
            If Not Users.Contains(ui(index)) Then
                If isEnabled(ui(index)) Then
                    Users.Add(ui(index))
                End If
            End If
        Next
        filter = New List(Of IFilter)
        If SearchPhrase <> "" Then
            ' FullName is matched anywhere in the name, unlike the prefix matches on Login and
            ' WinLogon.
            filter.Add(DataMapping.Expressions.CreateFilter("FullName", IListFilter.CompareType.Like, "%" & SearchPhrase & "%"))
        End If
        ui = DataMapping.ListItems(GetUserObject.GetType, , , , filter, filters)
        For index = 0 To ui.Count - 1
            If Users.Count >= MaxRecords Then
                Return Users
            End If
            If Not Users.Contains(ui(index)) Then
                If isEnabled(ui(index)) Then
                    Users.Add(ui(index))
                End If
            End If
        Next
        Return Users
    End Function

    ''' <summary>
    ''' Membership is queried by WinLogon under Windows authentication and by Login otherwise,
    ''' so the matching field must hold the membership user name. A user with no membership
    ''' account is not enabled.
    ''' </summary>
    Private Function isEnabled(userInfo As IUserInfo) As Boolean
        If userInfo Is Nothing Then
            Return False
        End If
        If Settings.IsWindowsAuthentication Then
            ' The null-conditional gives Nothing when no membership user exists, and If turns that
            ' into False.
            Return If(Membership.GetUser(userInfo.WinLogon)?.IsApproved, False)
        Else
            Return If(Membership.GetUser(userInfo.Login)?.IsApproved, False)
        End If
    End Function

    ''' <summary>
    ''' UserInfo must be a non-null IUserInfo instance for the check to pass, even though it is then
    ''' replaced by the cached or loaded object.
    ''' </summary>
    Public Overrides Sub GetUser(ByRef UserInfo As Object, ByVal Id As Integer, Optional ByVal FullRetrieve As Boolean = False)
        If UserInfo.GetType.GetInterface("DrataVia.ValueObjects.IUserInfo") Is Nothing Then
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "User Provider.GetUser", "Get User Error : Interface not found DrataVia.ValueObjects.IUserInfo", EventCodes.ExceptionError, UserInfo)
            Exit Sub
        End If
        Try
            UserInfo = GetUserFromCache(Id, FullRetrieve)
        Catch ex As Exception
            Events.Raise(EventTypes.CriticalError, "User Provider.GetUser", "Get User Error : " & ex.Message, EventCodes.ExceptionError, ex)
        End Try
    End Sub

    Public Overrides Sub GetUserbyGuid(ByRef UserInfo As Object, ByVal Guid As String, Optional ByVal FullRetrieve As Boolean = False)
        If UserInfo.GetType.GetInterface("DrataVia.ValueObjects.IUserInfo") Is Nothing Then
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "User Provider.GetUserbyGuid", "Get User Error : Interface not found DrataVia.ValueObjects.IUserInfo", EventCodes.ExceptionError, UserInfo)
            Exit Sub
        End If
        Try
            ' Looks up under the property name "Guid", which is the spelling UpdateUser removes
            ' from the cache.
            UserInfo = GetUserFromCache("Guid", Guid, FullRetrieve)
        Catch ex As Exception
            Events.Raise(EventTypes.CriticalError, "User Provider.GetUserbyGuid", "Get User by GUID Error : " & ex.Message, EventCodes.ExceptionError, ex)
        End Try
    End Sub

    Public Overrides Sub GetUserbyLogin(ByRef UserInfo As Object, ByVal Login As String, Optional ByVal FullRetrieve As Boolean = False)
        If UserInfo.GetType.GetInterface("DrataVia.ValueObjects.IUserInfo") Is Nothing Then
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "User Provider.GetUserbyLogin", "Get User Error : Interface not found DrataVia.ValueObjects.IUserInfo", EventCodes.ExceptionError, UserInfo)
            Exit Sub
        End If
        Try
            ' Login is normalized here so the value searched matches the normalized value stored
            ' by AddUser and UpdateUser.
            Login = DrataVia.Library.User.ParseNumericLogin(Login)
            UserInfo = GetUserFromCache("Login", Login, FullRetrieve)
        Catch ex As Exception
            Events.Raise(EventTypes.CriticalError, "User Provider.GetUserbyLogin", "Get User by Login Error : " & ex.Message, EventCodes.ExceptionError, ex)
        End Try
    End Sub

    Public Overrides Sub GetUserbyWinLogon(ByRef UserInfo As Object, ByVal WinLogon As String, Optional ByVal FullRetrieve As Boolean = False)
        If UserInfo.GetType.GetInterface("DrataVia.ValueObjects.IUserInfo") Is Nothing Then
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "User Provider.GetUserbyWinLogon", "Get User Error : Interface not found DrataVia.ValueObjects.IUserInfo", EventCodes.ExceptionError, UserInfo)
            Exit Sub
        End If
        Try
            ' WinLogon is passed as given, with no normalization.
            UserInfo = GetUserFromCache("WinLogon", WinLogon, FullRetrieve)
        Catch ex As Exception
            Events.Raise(EventTypes.CriticalError, "User Provider.GetUserbyWinLogon", "Get User by WinLogon Error : " & ex.Message, EventCodes.ExceptionError, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True after the write and the cache removal, and False when the interface is missing
    ''' or any step throws.
    ''' </summary>
    Public Overrides Function UpdateUser(ByVal UserInfo As Object) As Boolean
        If UserInfo.GetType.GetInterface("DrataVia.ValueObjects.IUserInfo") Is Nothing Then
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "User Provider.UpdateUser", "Update User Error : Interface not found DrataVia.ValueObjects.IUserInfo", EventCodes.ExceptionError, UserInfo)
            Return False
        End If
        Try
            Dim oldUserInfo As DrataVia.ValueObjects.IUserInfo
            ' The old record is read before saving, from the data, since the cached entry may be
            ' the very object passed in. This lets the cache keys of the previous Login, WinLogon,
            ' Email and Guid be removed even when the update changes them.
            CacheManagement.RemoveFromCache("WFUSR" & CType(UserInfo, DrataVia.ValueObjects.IUserInfo).Id)
            oldUserInfo = GetUserFromCache(CType(UserInfo, DrataVia.ValueObjects.IUserInfo).Id, False)
            ' Normalization comes after the old record is read, so the old cache keys use the
            ' stored values.
            UserInfo.Login = DrataVia.Library.User.ParseNumericLogin(UserInfo.Login)
            If _DetachUserBase Then
                Dim ub As New DrataVia.ValueObjects.UserBase
                With ub
                    .Id = UserInfo.UserBaseId
                    .Guid = UserInfo.Guid
                    .Login = UserInfo.Login
                    .WinLogon = UserInfo.WinLogon
                    .Email = UserInfo.Email
                End With
                ' UserBase is updated by the id already held in UserBaseId, before the user record
                ' is saved.
                DrataVia.User.UserBase.UpdateUser(ub)
            End If
            DrataVia.Data.DataMapping.UpdateItem(UserInfo)

            'Remove from Cache
            If Not oldUserInfo Is Nothing Then
                ' Keys built from the old values are removed, so a renamed Login or changed Email
                ' leaves no entry that maps the previous value to this user.
                CacheManagement.RemoveFromCache("WFUSR_FULL" & oldUserInfo.Id)
                CacheManagement.RemoveFromCache("WFUSR" & oldUserInfo.Id)
                If oldUserInfo.Login <> "" Then
                    CacheManagement.RemoveFromCache("WFUSR_Login_" & oldUserInfo.Login)
                End If

                If oldUserInfo.WinLogon <> "" Then
                    CacheManagement.RemoveFromCache("WFUSR_WinLogon_" & oldUserInfo.WinLogon)
                End If

                If oldUserInfo.Email <> "" Then
                    CacheManagement.RemoveFromCache("WFUSR_Email_" & oldUserInfo.Email)
                End If

                If oldUserInfo.Guid <> "" Then
                    CacheManagement.RemoveFromCache("WFUSR_Guid_" & oldUserInfo.Guid)
                End If
            Else
                ' With no old record found, keys are built from the new values, and only Login and
                ' WinLogon property keys are cleared.
                CacheManagement.RemoveFromCache("WFUSR_FULL" & UserInfo.Id)
                CacheManagement.RemoveFromCache("WFUSR" & UserInfo.Id)
                If UserInfo.Login <> "" Then
                    CacheManagement.RemoveFromCache("WFUSR_Login_" & UserInfo.Login)
                End If

                If UserInfo.WinLogon <> "" Then
                    CacheManagement.RemoveFromCache("WFUSR_WinLogon_" & UserInfo.WinLogon)
                End If
            End If
            DrataVia.Monitoring.Events.Raise(EventTypes.Information, "UpdateUser", "User :" & CType(UserInfo, DrataVia.ValueObjects.IUserInfo).Id & " UserName :" & CType(UserInfo, DrataVia.ValueObjects.IUserInfo).FullName, EventCodes.ExceptionError)

            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "User Provider.UpdateUser", "Update User Error : " & ex.Message, EventCodes.ExceptionError, ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The offset passed is PageIndex times PageSize, so page 3 at 20 per page skips 60 records;
    ''' with both left at 0 the offset is 0.
    ''' </summary>
    Public Overrides Function ListUser(Optional ByVal SortFields As System.Collections.IList = Nothing, Optional ByVal ListFilters As System.Collections.IList = Nothing, Optional ByVal SubFilters As System.Collections.IList = Nothing, Optional ByVal PageSize As Integer = Nothing, Optional ByVal PageIndex As Integer = Nothing) As System.Collections.IList
        Return DataMapping.ListItems(GetUserObject.GetType, , Nothing, SortFields, ListFilters, SubFilters, PageSize, PageIndex * PageSize)
    End Function
    ''' <summary>
    ''' Locations are not cached; the method returns the Id set by AddItem, or -1 when an exception
    ''' is caught.
    ''' </summary>
    Public Overrides Function AddLocation(ByVal LocationInfo As Object) As Integer
        Try
            DrataVia.Data.DataMapping.AddItem(LocationInfo)
            DrataVia.Monitoring.Events.Raise(EventTypes.Information, "AddLocation", "Id :" & CType(LocationInfo, DrataVia.ValueObjects.ILocation).Id & " Name :" & CType(LocationInfo, DrataVia.ValueObjects.ILocation).Name, EventCodes.ExceptionError)
            Return LocationInfo.Id
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "Add Location", ex.ToString, EventCodes.ExceptionError, ex)
            Return -1
        End Try
    End Function
    Public Overrides Function DeleteLocation(ByVal LocationId As Integer) As Boolean
        Try
            ' Deletes by type and id text, so no Location instance is loaded first.
            DrataVia.Data.DataMapping.DeleteItem(GetType(DrataVia.ValueObjects.Location), CStr(LocationId))
            DrataVia.Monitoring.Events.Raise(EventTypes.Information, "DeleteLocation", "Id :" & LocationId, EventCodes.ExceptionError)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "Location Delete", ex.ToString, EventCodes.ExceptionError, ex)
            Return (False)
        End Try
        Return (True)
    End Function
    Public Overrides Function UpdateLocation(ByVal LocationInfo As Object) As Boolean
        Try
            DrataVia.Data.DataMapping.UpdateItem(LocationInfo)
            DrataVia.Monitoring.Events.Raise(EventTypes.Information, "UpdateLocation", "Id :" & CType(LocationInfo, DrataVia.ValueObjects.ILocation).Id & " Name :" & CType(LocationInfo, DrataVia.ValueObjects.ILocation).Name, EventCodes.ExceptionError)
            Return True
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "Location Update", ex.ToString, EventCodes.ExceptionError, ex)
            Return (False)
        End Try
    End Function
    Public Overrides Function ListLocation(Optional ByVal SortFields As System.Collections.IList = Nothing, Optional ByVal ListFilters As System.Collections.IList = Nothing, Optional ByVal SubFilters As System.Collections.IList = Nothing, Optional ByVal PageSize As Integer = Nothing, Optional ByVal PageIndex As Integer = Nothing) As System.Collections.IList
        Return DataMapping.ListItems(GetType(DrataVia.ValueObjects.Location), , Nothing, SortFields, ListFilters, SubFilters, PageSize, PageIndex * PageSize)
    End Function
    ''' <summary>
    ''' LocationInfo is filled in place by DataMapping; an exception is only raised as an event.
    ''' </summary>
    Public Overrides Sub GetLocation(ByRef LocationInfo As Object, ByVal Id As Integer, Optional ByVal FullRetrieve As Boolean = False)
        Try
            DataMapping.GetItem(LocationInfo, Id, "", FullRetrieve)
        Catch ex As Exception
            DrataVia.Monitoring.Events.Raise(EventTypes.CriticalError, "Get Location", ex.ToString, EventCodes.ExceptionError, ex)
        End Try
    End Sub
End Class
