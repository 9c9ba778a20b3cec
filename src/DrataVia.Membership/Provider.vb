Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Configuration.Provider
Imports System.Web
Imports System.Web.Configuration
Imports System.Web.Security
Imports System.Web.UI
Imports DrataVia.Data
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Globalization
Imports DrataVia.Library.Encryption
Imports DrataVia.ValueObjects

''' <summary>
''' Membership provider that stores each account's password, question and answer, approval and
''' lockout state in a Membership value object joined by UserId to a UserBase record. The name
''' callers pass is the UserBase Login, or WinLogon when Settings.IsWindowsAuthentication is on.
''' Reads go through LoadMembership (cache first, then DataMapping) and writes through
''' UpdateMembership. Initialize must run before any other member, because it fills the policy
''' fields and creates ProviderMessages, which every error path uses.
''' </summary>
Public Class Provider
    Inherits MembershipProvider

    ''' <summary>
    ''' The policy fields below are filled only by Initialize; before that they keep their type
    ''' defaults (False, 0, Nothing).
    ''' </summary>
    Private _EnablePasswordReset As Boolean = False
    Private _EnablePasswordRetrieval As Boolean
    Private _RequiresQuestionAndAnswer As Boolean
    Private _RequiresUniqueEmail As Boolean
    Private _MaxInvalidPasswordAttempts As Integer
    Private _PasswordAttemptWindow As Integer
    Private _PasswordFormat As MembershipPasswordFormat
    Private _MinRequiredNonAlphanumericCharacters As Integer
    Private _MinRequiredPasswordLength As Integer
    Private _PasswordStrengthRegularExpression As String
    ''' <summary>
    ''' Length of the password made by ResetPassword; no config key sets it.
    ''' </summary>
    Private _newPasswordLength As Integer = 8
    ''' <summary>
    ''' Shared, so the glossary created by the latest Initialize serves every instance; each GetText
    ''' call for an error message needs it to exist.
    ''' </summary>
    Private Shared ProviderMessages As LocalGlossary
    ''' <summary>
    ''' Passed as the provider name of every MembershipUser built here; Initialize replaces it only
    ''' with a non-empty configured name.
    ''' </summary>
    Private _ProviderName As String = "WFMembershipProvider"

#Region " Properties "

    ''' <summary>
    ''' The getter always returns the fixed name and the setter stores nothing, so assigning
    ''' ApplicationName has no effect.
    ''' </summary>
    Public Overrides Property ApplicationName() As String
        Get
            Return "WFFramework"
        End Get
        Set(value As String)

        End Set
    End Property

    Public Overrides ReadOnly Property EnablePasswordReset() As Boolean
        Get
            Return _EnablePasswordReset
        End Get
    End Property

    Public Overrides ReadOnly Property EnablePasswordRetrieval() As Boolean
        Get
            Return _EnablePasswordRetrieval
        End Get
    End Property

    Public Overrides ReadOnly Property RequiresQuestionAndAnswer() As Boolean
        Get
            Return _RequiresQuestionAndAnswer
        End Get
    End Property

    Public Overrides ReadOnly Property RequiresUniqueEmail() As Boolean
        Get
            Return _RequiresUniqueEmail
        End Get
    End Property

    Public Overrides ReadOnly Property MaxInvalidPasswordAttempts() As Integer
        Get
            Return _MaxInvalidPasswordAttempts
        End Get
    End Property

    Public Overrides ReadOnly Property PasswordAttemptWindow() As Integer
        Get
            Return _PasswordAttemptWindow
        End Get
    End Property

    Public Overrides ReadOnly Property PasswordFormat() As MembershipPasswordFormat
        Get
            Return _PasswordFormat
        End Get
    End Property

    Public Overrides ReadOnly Property MinRequiredNonAlphanumericCharacters() As Integer
        Get
            Return _MinRequiredNonAlphanumericCharacters
        End Get
    End Property

    Public Overrides ReadOnly Property MinRequiredPasswordLength() As Integer
        Get
            Return _MinRequiredPasswordLength
        End Get
    End Property

    Public Overrides ReadOnly Property PasswordStrengthRegularExpression() As String
        Get
            Return _PasswordStrengthRegularExpression
        End Get
    End Property
#End Region

#Region " Private Routines "
    ''' <summary>
    ''' Encodes by the current PasswordFormat and hands back the matching tag through EncType so the
    ''' caller can store it in PwdType: Encrypted gives "ENC", Hashed gives "HSH", and anything else
    ''' gives "CLR" with the input returned unchanged. CheckPassword and RetrievePassword choose
    ''' their method from that stored tag, not from PasswordFormat, so rows written under an earlier
    ''' format still validate after the setting changes.
    ''' </summary>
    Private Function EncodePassword(ByVal password As String, ByRef EncType As String) As String
        Dim retPwd As String = password

        Select Case PasswordFormat
            Case MembershipPasswordFormat.Encrypted
                retPwd = Encryption.Encrypt(password, True)
                EncType = "ENC"
            Case MembershipPasswordFormat.Hashed
                Dim hasher As New Hash
                retPwd = hasher.GetHash(password)
                EncType = "HSH"
            Case Else
                EncType = "CLR"
        End Select

        Return retPwd
    End Function

    ''' <summary>
    ''' Compares a typed value with a stored one according to its tag. For "enc" the stored value is
    ''' decrypted and compared with the plain input; for "hsh" the input is hashed and the two
    ''' hashes are compared, which needs Hash.GetHash to give the same output for the same input;
    ''' any other tag, empty included, means plain string equality. Under Windows authentication it
    ''' returns True without comparing.
    ''' </summary>
    Private Function CheckPassword(ByVal password As String, ByVal dbpassword As String, ByVal encType As String) _
        As Boolean
        If Settings.IsWindowsAuthentication Then
            Return True
        End If

        ' The tag is lower-cased, so "ENC" and "enc" match alike; encType must not be Nothing,
        ' since ToLower is called on it. The answer checks pass "ENC" because answers are always
        ' stored encrypted.
        Select Case encType.ToLower()
            Case "enc"
                If Encryption.Decrypt(dbpassword) = password Then
                    Return True
                End If
            Case "hsh"
                Dim hasher As New Hash
                If hasher.GetHash(password) = dbpassword Then
                    Return True
                End If
            Case Else
                If password = dbpassword Then
                    Return True
                End If
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Gives back the readable password for GetPassword by the same tags as CheckPassword; a hashed
    ''' value yields "", the same result as an empty clear password.
    ''' </summary>
    Private Function RetrievePassword(ByVal password As String, ByVal encType As String) As String
        If Settings.IsWindowsAuthentication Then
            Return ""
        End If

        Select Case encType.ToLower()
            Case "enc"
                Return Encryption.Decrypt(password)
            Case "hsh"
                Return "" 'Cant reverse
            Case Else
                Return password
        End Select
    End Function

    ''' <summary>
    ''' Treats a missing key (Nothing) and an empty attribute alike, so passwordFormat="" falls back
    ''' to the default just as an absent attribute does.
    ''' </summary>
    Private Function GetConfigValue(ByVal configValue As String, ByVal defaultValue As String) As String
        If String.IsNullOrEmpty(configValue) Then
            Return defaultValue
        End If

        Return configValue
    End Function

    ''' <summary>
    ''' Maps a UserId to the name that the rest of the provider uses as its key: WinLogon under
    ''' Windows authentication, otherwise Login. With FailNotFound True, a missing record or one
    ''' with Id 0 raises the "notfound" ProviderException.
    ''' </summary>
    Private Function GetUserName(ByVal UserId As Integer, ByVal FailNotFound As Boolean) As String
        Dim uinfo As UserBase = User.UserBase.GetUser(UserId, False)
        If FailNotFound Then
            If uinfo Is Nothing OrElse uinfo.Id = 0 Then
                Throw New ProviderException(ProviderMessages.GetText("notfound", ""))
            End If
        End If

        If Settings.IsWindowsAuthentication Then
            Return uinfo.WinLogon
        End If
        Return uinfo.Login
    End Function

    ''' <summary>
    ''' Inverse of GetUserName, looking up by WinLogon or Login by mode. With FailNotFound False the
    ''' lookup result is returned as is, which may be Nothing or a record with Id 0, so callers test
    ''' both.
    ''' </summary>
    Private Function GetUserBase(ByVal UserName As String, ByVal FailNotFound As Boolean) As UserBase
        Dim uinfo As UserBase
        If Settings.IsWindowsAuthentication Then
            uinfo = User.UserBase.GetUserbyWinLogon(UserName, False)
        Else
            uinfo = User.UserBase.GetUserbyLogin(UserName, False)
        End If

        If FailNotFound Then
            If uinfo Is Nothing OrElse uinfo.Id = 0 Then
                Throw New ProviderException(ProviderMessages.GetText("notfound", ""))
            End If
        End If

        Return uinfo
    End Function

    ''' <summary>
    ''' Builds MembershipUser objects from Membership value objects. Each row costs two user
    ''' lookups: UserId to name, then name back to UserBase to read Email. Both lookups use
    ''' FailNotFound True, so a single row whose user record is gone throws and no collection is
    ''' returned.
    ''' </summary>
    Private Function GetMembersFromVO(ByVal ValueObjectCollection As IList) As MembershipUserCollection
        Dim retColl As New MembershipUserCollection
        Dim UserName As String
        Dim uinfo As UserBase

        For i As Short = 0 To ValueObjectCollection.Count - 1
            Dim Membership As ValueObjects.Membership = DirectCast(ValueObjectCollection(i), ValueObjects.Membership)
            ' Converting a Nothing DateTime? to DateTime throws, so the MinValue substitution must
            ' happen before the CType calls below. It changes the object that was passed in.
            Membership.ReplaceNullDates()
            UserName = GetUserName(Membership.UserId, True)
            uinfo = GetUserBase(UserName, True)
            retColl.Add(New MembershipUser(_ProviderName, UserName, Membership.UserId, uinfo.Email, _
                                           Membership.PwdQuestion, String.Empty, Membership.IsApproved, _
                                           Membership.IsLockedout, CType(Membership.CreateDate, DateTime), _
                                           CType(Membership.LastLoginDate, DateTime), _
                                           CType(Membership.LastActivityDate, DateTime), _
                                           CType(Membership.LastPwdChange, DateTime), _
                                           CType(Membership.LastLockedOutDate, DateTime)))
        Next

        Return retColl
    End Function

    ''' <summary>
    ''' Single-object form of GetMembersFromVO. UserId becomes ProviderUserKey, which
    ''' GetUser(Object) turns back into a name, and the comment field is always String.Empty. The
    ''' dates are replaced only after both lookups succeed, and the object passed in is the one
    ''' LoadMembership returned.
    ''' </summary>
    Private Function GetUserFromVO(ByVal MembershipVO As ValueObjects.Membership) As MembershipUser
        Dim uinfo As UserBase
        Dim UserName As String = GetUserName(MembershipVO.UserId, True)
        uinfo = GetUserBase(UserName, True)

        MembershipVO.ReplaceNullDates()
        Return New MembershipUser(_ProviderName, UserName, MembershipVO.UserId, uinfo.Email, _
                                  MembershipVO.PwdQuestion, _
                                  String.Empty, MembershipVO.IsApproved, MembershipVO.IsLockedout, _
                                  CType(MembershipVO.CreateDate, DateTime), _
                                  CType(MembershipVO.LastLoginDate, DateTime), _
                                  CType(MembershipVO.LastActivityDate, DateTime), _
                                  CType(MembershipVO.LastPwdChange, DateTime), _
                                  CType(MembershipVO.LastLockedOutDate, DateTime))
    End Function

    ''' <summary>
    ''' Counts a failed password (Answer False) or a failed answer (Answer True), each with its own
    ''' count and start date. A failure starts a new window at count 1 when the count is 0 or now is
    ''' past start plus PasswordAttemptWindow minutes; otherwise it increments the count and locks
    ''' the account once the count reaches MaxInvalidPasswordAttempts. Example with window 10 and
    ''' max 5: failures at 9:00, 9:02, 9:03 and 9:04 give counts 1 to 4, and one at 9:05 makes 5,
    ''' which locks and stamps LastLockedOutDate; a failure at 9:11 would instead restart at 1.
    ''' </summary>
    Private Sub UpdateFailureCount(ByVal username As String, Optional ByVal Answer As Boolean = False)
        'username must be the login name, not the userid
        Try
            Dim Membership As ValueObjects.Membership
            ' FailNotFound False lets unknown names return silently, since ValidateUser sends any
            ' name it is given here.
            Membership = LoadMembership(username, False)
            If Membership Is Nothing OrElse Membership.UserId = 0 Then
                Exit Sub
            End If

            Dim failcount As Short
            ' A new DateTime is DateTime.MinValue, so when no start date is stored the window end
            ' lies long in the past and the count restarts at 1.
            Dim failwindow As DateTime = New DateTime
            If Membership IsNot Nothing Then
                If Not Answer Then
                    failcount = Membership.FailedPwdCount
                    If Membership.FailedPwdDate IsNot Nothing Then
                        failwindow = CType(Membership.FailedPwdDate, DateTime)
                    End If
                Else
                    failcount = Membership.FailedAnswerCount
                    If Membership.FailedAnswerDate IsNot Nothing Then
                        failwindow = CType(Membership.FailedAnswerDate, DateTime)
                    End If
                End If

                ' The window end is measured from the first failure of the window, not the latest
                ' one. With window 10 and start 9:00 it is 9:10, compared against local Now, the
                ' same clock used for the stamps.
                Dim windowEnd As DateTime = failwindow.AddMinutes(PasswordAttemptWindow)

                ' Compare greater than 0 means now is strictly after the window end; a failure at
                ' exactly 9:10 still counts in the old window.
                If failcount = 0 OrElse DateTime.Compare(DateTime.Now, windowEnd) > 0 Then
                    If Not Answer Then
                        Membership.FailedPwdCount = 1
                        Membership.FailedPwdDate = Now()
                    Else
                        Membership.FailedAnswerCount = 1
                        Membership.FailedAnswerDate = Now()
                    End If
                Else
                    failcount += 1
                    If (failcount >= MaxInvalidPasswordAttempts) Then
                        Membership.IsLockedout = True
                        Membership.LastLockedOutDate = Now()
                    Else
                        If Not Answer Then
                            Membership.FailedPwdCount = failcount
                        Else
                            Membership.FailedAnswerCount = failcount
                        End If
                    End If
                End If

                ' Saved in every branch, so a restarted window and a lockout both reach the cache
                ' and the database.
                UpdateMembership(Membership)
            End If
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Membership Provider", ex.ToString(), EventCodes.Membership, ex)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", ""))
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a name to its UserBase and then to the Membership with that Id. The application
    ''' cache under "MBRSHP_" plus Id is tried first; on a miss the row is read through
    ''' DataMapping.GetItem and cached only when UserId is above 0, so members without a row are
    ''' looked up again on every call. With FailNotFound False it returns Nothing only when no
    ''' UserBase matches; otherwise it returns the object GetItem filled, which callers treat as
    ''' absent when UserId is 0.
    ''' </summary>
    Private Function LoadMembership(ByVal UserName As String, ByVal FailNotFound As Boolean) As ValueObjects.Membership
        'userName must be actual username, not the userid
        Dim MembershipInfo As ValueObjects.Membership
        Dim uinfo As UserBase = GetUserBase(UserName, FailNotFound)
        If uinfo Is Nothing OrElse uinfo.Id = 0 Then Return Nothing

        'Check cache first...
        MembershipInfo = CType(CacheManagement.GetFromCache("MBRSHP_" & CStr(uinfo.Id)), ValueObjects.Membership)
        If MembershipInfo Is Nothing Then
            MembershipInfo = New ValueObjects.Membership
            DataMapping.GetItem(MembershipInfo, uinfo.Id, "", False, False)

            If MembershipInfo IsNot Nothing AndAlso MembershipInfo.UserId > 0 Then
                CacheManagement.SaveToCache("MBRSHP_" & CStr(uinfo.Id), MembershipInfo)
            End If
        End If

        ' FailNotFound True throws "notfound" both when the user record is missing (through
        ' GetUserBase) and when the member row is.
        If FailNotFound Then
            If MembershipInfo Is Nothing OrElse MembershipInfo.UserId = 0 Then
                Throw New ProviderException(ProviderMessages.GetText("notfound", ""))
            End If
        End If

        Return MembershipInfo
    End Function

    ''' <summary>
    ''' Writes the cache before the database, keyed by UserId to match LoadMembership.
    ''' ReturnNullDates then turns the MinValue dates set by ReplaceNullDates back into null before
    ''' DataMapping.UpdateItem stores the row. FailedPwdDate and FailedAnswerDate are not part of
    ''' either conversion.
    ''' </summary>
    Private Sub UpdateMembership(ByVal MembershipInfo As ValueObjects.Membership)
        CacheManagement.SaveToCache("MBRSHP_" & MembershipInfo.UserId, MembershipInfo)
        MembershipInfo.ReturnNullDates()
        DataMapping.UpdateItem(MembershipInfo, "")
    End Sub

    ''' <summary>
    ''' The cache entry is removed before the row, so a later LoadMembership reads from the store
    ''' instead of returning the deleted member. The UserBase record is kept.
    ''' </summary>
    Private Sub DeleteMembership(ByVal UserId As Integer)
        CacheManagement.RemoveFromCache("MBRSHP_" & UserId)
        DataMapping.DeleteItem(GetType(ValueObjects.Membership), UserId, "")
    End Sub

    ''' <summary>
    ''' Pages UserBase rows sorted by fieldToMatch, filtered with a Contains match when a field is
    ''' given, then loads each user's Membership and keeps only those with UserId above 0. The
    ''' offset is pageSize*pageIndex, so pageIndex 2 with pageSize 20 skips 40 and takes 20. Member
    ''' rows are read from the store, not the cache.
    ''' </summary>
    Private Function FindUsersBySomething(ByVal fieldToMatch As String, ByVal fieldValueToMatch As String, _
                                          ByVal pageIndex As Integer, ByVal pageSize As Integer, _
                                          ByRef totalRecords As Integer) As MembershipUserCollection

        Dim retColl As New MembershipUserCollection
        Try
            Dim sortCriteria As List(Of ISortCriteria) = New List(Of ISortCriteria)
            sortCriteria.Add(DataMapping.Expressions.CreateSortCriteria(fieldToMatch, True))

            Dim BaseCollection As IList
            If fieldToMatch <> "" Then
                Dim tmpFilterCriteria As List(Of IFilter) = New List(Of IFilter)
                tmpFilterCriteria.Add(DataMapping.Expressions.CreateFilter(fieldToMatch, IListFilter.CompareType.Contains, fieldValueToMatch, True))
                BaseCollection = DataMapping.ListItems(GetType(UserBase), "", False, sortCriteria, tmpFilterCriteria, Nothing, pageSize, pageSize*pageIndex)
                ' totalRecords counts matching UserBase rows through a second, unpaged query, so
                ' it includes users without a membership, and a page may hold fewer than pageSize
                ' entries even when more pages follow.
                totalRecords = DataMapping.ListItems(GetType(UserBase), "", False, Nothing, tmpFilterCriteria).Count
            Else
                BaseCollection = DataMapping.ListItems(GetType (UserBase), "", false, sortCriteria, nothing, nothing, pageSize, pageSize*pageIndex)
                totalRecords = DataMapping.ListItems(GetType(UserBase)).Count
            End If

            Dim col As New ArrayList
            Dim Membership As ValueObjects.Membership
            Dim uinfo As UserBase
            ' Every item of the list must be a UserBase, since the loop variable is typed that
            ' way.
            For Each uinfo In BaseCollection
                Membership = New ValueObjects.Membership
                DataMapping.GetItem(Membership, uinfo.Id, "", False, False)

                If Membership IsNot Nothing AndAlso Membership.UserId > 0 Then
                    col.Add(Membership)
                End If
            Next

            retColl = GetMembersFromVO(col)
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Membership Provider", ex.ToString(), EventCodes.Membership, ex)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", ""))
        End Try

        Return retColl
    End Function
#End Region

#Region " Public Overrides "

    ''' <summary>
    ''' Sets the provider name and description, hands them to the base class, then reads policy
    ''' values with these defaults: 5 attempts, a 10-minute window, 1 non-alphanumeric character,
    ''' length 7, reset and retrieval enabled, question and answer not required, unique email
    ''' required. A value that Convert.ToInt32 or Convert.ToBoolean cannot parse throws
    ''' FormatException and stops initialization.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal name As String, ByVal config As NameValueCollection)
        Events.Raise(EventTypes.Information, "Membership Provider", "Init Load", EventCodes.Membership, Nothing)
        ' Verify that config isn't null
        If config Is Nothing Then Throw New ArgumentNullException("config")

        ' Assign the provider a default name if it doesn't have one
        If name IsNot Nothing AndAlso name.Length > 0 Then
            _ProviderName = name
        End If

        ' Add a default "description" attribute to config if the attribute doesn't exist or is empty
        If String.IsNullOrEmpty(config("description")) Then
            ' Remove comes first because NameValueCollection.Add appends to an existing key rather
            ' than replacing its value.
            config.Remove("description")
            config.Add("description", "DrataVia Framework Membership Provider")
        End If

        ' Call the base class's Initialize method
        MyBase.Initialize(_ProviderName, config)

        _MaxInvalidPasswordAttempts = Convert.ToInt32(GetConfigValue(config("maxInvalidPasswordAttempts"), "5"))
        _PasswordAttemptWindow = Convert.ToInt32(GetConfigValue(config("passwordAttemptWindow"), "10"))
        _MinRequiredNonAlphanumericCharacters = _
            Convert.ToInt32(GetConfigValue(config("minRequiredNonalphanumericCharacters"), "1"))
        _MinRequiredPasswordLength = Convert.ToInt32(GetConfigValue(config("minRequiredPasswordLength"), "7"))
        _PasswordStrengthRegularExpression = GetConfigValue(config("passwordStrengthRegularExpression"), "")
        _EnablePasswordReset = Convert.ToBoolean(GetConfigValue(config("enablePasswordReset"), "True"))
        _EnablePasswordRetrieval = _
            Convert.ToBoolean(GetConfigValue(config("enablePasswordRetrieval"), "True"))
        _RequiresQuestionAndAnswer = _
            Convert.ToBoolean(GetConfigValue(config("requiresQuestionAndAnswer"), "False"))
        _RequiresUniqueEmail = Convert.ToBoolean(GetConfigValue(config("requiresUniqueEmail"), "True"))

        ' Matching ignores case; any value other than hashed or clear, a missing one included,
        ' selects Encrypted.
        Dim tmpPasswordFormat As String = GetConfigValue(config("passwordFormat"), "")
        Select Case tmpPasswordFormat.ToLower()
            Case "hashed"
                _PasswordFormat = MembershipPasswordFormat.Hashed
            Case "clear"
                _PasswordFormat = MembershipPasswordFormat.Clear
            Case Else
                _PasswordFormat = MembershipPasswordFormat.Encrypted
        End Select

        ' Created only here, so every message lookup in the other members relies on Initialize
        ' having reached this line.
        ProviderMessages = New LocalGlossary()

        'Load the connection string for this provider
        Dim ConnStr As String = GetConfigValue(config("connectionStringName"), "")
        ' Points DataMapping at the named connection string for the Membership type only; UserBase
        ' lookups are not remapped here.
        If ConnStr <> "" Then
            DataMapping.AddConnStringMapping(GetType(ValueObjects.Membership).FullName, ConnStr)
        End If
        Events.Raise(EventTypes.Information, "Membership Provider", "End Load", EventCodes.Membership, Nothing)
    End Sub

    ''' <summary>
    ''' Checks the old password through ValidateUser, lets ValidatingPassword handlers veto the new
    ''' one, then encodes it by the current PasswordFormat, stamps LastPwdChange and saves. A veto
    ''' rethrows the handler's FailureInformation when set, otherwise the "errchange"
    ''' ProviderException.
    ''' </summary>
    Public Overrides Function ChangePassword(ByVal username As String, ByVal oldPwd As String, _
                                             ByVal newPwd As String) As Boolean
        ' When in windows authentication mode we allow all password related
        ' actions to return a success value since Windows Authentication will 
        ' tak place on the client
        If Settings.IsWindowsAuthentication Then
            Return True
        End If

        ' ValidateUser also counts a wrong old password toward lockout, and on success stamps the
        ' login and activity dates and caches its result for the request.
        If Not ValidateUser(username, oldPwd) Then Return False

        Dim args As New ValidatePasswordEventArgs(username, newPwd, True)

        OnValidatingPassword(args)

        If args.Cancel Then
            If Not args.FailureInformation Is Nothing Then
                Throw args.FailureInformation
            Else
                Throw New ProviderException(ProviderMessages.GetText("errchange", ""))
            End If
        End If

        Dim success As Boolean = False

        Try
            Dim Membership As ValueObjects.Membership = LoadMembership(username, True)

            ' The same mapping as EncodePassword, written inline.
            Select Case PasswordFormat
                Case MembershipPasswordFormat.Clear
                    Membership.Password = newPwd
                    Membership.PwdType = "CLR"
                Case MembershipPasswordFormat.Hashed
                    Dim hasher As New Hash
                    Membership.Password = hasher.GetHash(newPwd)
                    Membership.PwdType = "HSH"
                Case MembershipPasswordFormat.Encrypted
                    Membership.Password = Encryption.Encrypt(newPwd, True)
                    Membership.PwdType = "ENC"
            End Select

            Membership.LastPwdChange = Now()

            UpdateMembership(Membership)


            success = True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Membership Provider", ex.ToString(), EventCodes.Membership, ex)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", ""))
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Requires the current password, then replaces the question as typed and the answer in
    ''' encrypted form. The answer is encrypted whatever PasswordFormat says, which is why both
    ''' answer checks pass "ENC".
    ''' </summary>
    Public Overrides Function ChangePasswordQuestionAndAnswer(ByVal username As String, ByVal password As String, _
                                                              ByVal newPwdQuestion As String, _
                                                              ByVal newPwdAnswer As String) As Boolean
        ' When in windows authentication mode we allow all password related
        ' actions to return a success value since Windows Authentication will 
        ' tak place on the client
        If Settings.IsWindowsAuthentication Then
            Return True
        End If

        If Not ValidateUser(username, password) Then Return False

        Dim success As Boolean = False

        Try
            Dim Membership As ValueObjects.Membership = LoadMembership(username, True)
            Membership.PwdQuestion = newPwdQuestion
            Membership.PwdAnswer = Encryption.Encrypt(newPwdAnswer, True)
            UpdateMembership(Membership)

            success = True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Membership Provider", ex.ToString(), EventCodes.Membership, ex)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", ""))
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Finds an existing UserBase by a non-zero numeric UserId or by name, validates the password
    ''' through ValidatingPassword, enforces a unique email, rejects names LoadMembership resolves,
    ''' creates or updates the UserBase, then inserts the Membership row. The status is reported
    ''' through retCode, and the result is GetUser's, so Nothing comes back when the insert failed.
    ''' </summary>
    Public Overrides Function CreateUser(ByVal username As String, ByVal password As String, _
                                         ByVal email As String, ByVal passwordQuestion As String, _
                                         ByVal passwordAnswer As String, ByVal isApproved As Boolean, _
                                         ByVal UserId As Object, ByRef retCode As MembershipCreateStatus) _
        As MembershipUser

        Dim uinfo As UserBase
        ' A numeric key such as 42, or the string "42", loads that user; Nothing or 0 falls back
        ' to a lookup by name in the current mode.
        If Not UserId Is Nothing AndAlso IsNumeric(UserId) AndAlso UserId <> 0 Then
            uinfo = User.UserBase.GetUser(CInt(UserId), False)
        Else
            If Settings.IsWindowsAuthentication Then
                uinfo = User.UserBase.GetUserbyWinLogon(username, False)
            Else
                uinfo = User.UserBase.GetUserbyLogin(username, False)
            End If
        End If

        Dim args As New ValidatePasswordEventArgs(username, password, True)
        OnValidatingPassword(args)

        If args.Cancel Then
            retCode = MembershipCreateStatus.InvalidPassword
            Return Nothing
        End If

        ' An email held by someone else blocks creation only when that holder has a member row,
        ' and an address already on the found UserBase does not count as a conflict.
        If RequiresUniqueEmail AndAlso GetUserNameByEmail(email) <> "" Then
            If uinfo Is Nothing OrElse uinfo.Email <> email Then
                Dim membinfo As ValueObjects.Membership = LoadMembership(GetUserNameByEmail(email), False)

                If Not membinfo Is Nothing Then
                    'The only time that an email address can exist more than once
                    'in the user base is when an anonymous user bases makes a purchase
                    'else they must have a unique email address 
                    retCode = MembershipCreateStatus.DuplicateEmail
                    Return Nothing
                End If
            End If
        End If

        ' DuplicateUserName is reported whenever LoadMembership returns an object; it returns
        ' Nothing only when no UserBase matches the name.
        If LoadMembership(username, False) IsNot Nothing Then
            retCode = MembershipCreateStatus.DuplicateUserName
            Return Nothing
        End If

        ' Normalised so the UserBase below stores "" rather than Nothing.
        If email Is Nothing Then email = ""

        ' A new record gets only the identity field for the current mode plus the email; the other
        ' name field is set to "".
        If uinfo Is Nothing OrElse uinfo.Id = 0 Then
            ' When Windows Auth is being used, the username passed in
            ' will be the Windows login (as per the web.config
            ' requirements)

            uinfo = New UserBase
            If Settings.IsWindowsAuthentication Then
                uinfo.WinLogon = username
                uinfo.Login = ""
                uinfo.Email = email
            Else
                uinfo.Login = username
                uinfo.WinLogon = ""
                uinfo.Email = email
            End If


            ' The value AddUser returns is taken as the new Id and becomes the Membership's UserId
            ' below.
            uinfo.Id = User.UserBase.AddUser(uinfo)
        Else
            ' An existing record's email is overwritten only when a non-empty one is given.
            If email <> "" Then
                uinfo.Email = email
                User.UserBase.UpdateUser(uinfo)
            End If
        End If

        Dim MembershipInfo As New ValueObjects.Membership
        Dim pwdType As String = ""

        ' Counters start at 0 and the account unlocked; LastLoginDate and LastLockedOutDate stay
        ' unset and appear as MinValue once ReplaceNullDates runs.
        With MembershipInfo
            .CreateDate = Now()
            .FailedAnswerCount = 0
            .FailedPwdCount = 0
            .IsApproved = isApproved
            .IsLockedout = False
            .LastActivityDate = Now()
            .LastPwdChange = Now()
            .Password = EncodePassword(password, pwdType)
            .PwdQuestion = passwordQuestion
            .PwdAnswer = Encryption.Encrypt(passwordAnswer, True)
            .PwdType = pwdType
            .UserId = uinfo.Id
        End With

        ' A failed insert becomes the ProviderError status after logging rather than an exception,
        ' so the caller must check retCode.
        Try
            DataMapping.AddItem(MembershipInfo, "")
            retCode = MembershipCreateStatus.Success
        Catch ex As Exception
            'The only exception to this case is if the username is not unique, 
            'which has been handled by the LoadMembership() Routine
            Events.Raise(EventTypes.Error, "Membership Provider", ex.ToString(), EventCodes.Membership, ex)
            retCode = MembershipCreateStatus.ProviderError
        End Try

        ' updActivityDate False avoids a second write right after the insert.
        Return GetUser(username, False)
    End Function

    ''' <summary>
    ''' Removes the member row and its cache entry, and the UserBase too when deleteAllRelatedData
    ''' is True. Under Windows authentication it returns True without deleting anything. Any
    ''' failure, "notfound" included, is logged as a Failure event and gives False instead of an
    ''' exception.
    ''' </summary>
    Public Overrides Function DeleteUser(ByVal UserName As String, ByVal deleteAllRelatedData As Boolean) As Boolean
        ' When in windows authentication mode we allow all password related
        ' actions to return a success value since Windows Authentication will 
        ' tak place on the client
        If Settings.IsWindowsAuthentication Then
            Return True
        End If

        Try
            'username must be userName, NOT UserId
            Dim uinfo As UserBase = GetUserBase(UserName, True)

            DeleteMembership(uinfo.Id)

            If deleteAllRelatedData = True Then
                User.UserBase.DeleteUser(uinfo.Id)
            End If

            Return True
        Catch ex As Exception
            Events.Raise(EventTypes.Failure, "Membership Provider", ex.ToString(), EventCodes.Membership, ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Unlike the Find methods, this pages Membership rows directly with the offset
    ''' pageSize*pageIndex; totalRecords comes from a second, unpaged list of all members.
    ''' </summary>
    Public Overrides Function GetAllUsers(ByVal pageIndex As Integer, ByVal pageSize As Integer, _
                                          ByRef totalRecords As Integer) As MembershipUserCollection

        Dim retColl As New MembershipUserCollection

        Try
            Dim BaseCollection As IList = DataMapping.ListAllItems(GetType(ValueObjects.Membership), "", False, Nothing, pageSize, pageSize * pageIndex)
            totalRecords = DataMapping.ListAllItems(GetType(ValueObjects.Membership)).Count

            retColl = GetMembersFromVO(BaseCollection)
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Membership Provider", ex.ToString(), EventCodes.Membership, ex)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", ""))
        End Try

        Return retColl
    End Function

    ''' <summary>
    ''' Returns raw Membership objects whose LastActivityDate lies within the last
    ''' UserIsOnlineTimeWindow minutes; with a window of 15 at 10:00 the filter is LastActivityDate
    ''' after 9:45.
    ''' </summary>
    Public Overridable Function GetUsersOnline() As IList
        Try
            Dim UserTimeWindow As Integer = System.Web.Security.Membership.UserIsOnlineTimeWindow
            ' A window below 1 minute is raised to 1, so the filter never reaches the present
            ' moment.
            If UserTimeWindow < 1 Then UserTimeWindow = 1
            Dim CompareTime As TimeSpan = New TimeSpan(0, UserTimeWindow, 0)
            Dim CompareDate As DateTime = Date.Now.Subtract(CompareTime)

            Dim filterCriteria As List(Of IFilter) = New List(Of IFilter)
            filterCriteria.Add(DataMapping.Expressions.CreateFilter("LastActivityDate", IListFilter.CompareType.GreaterThan, CompareDate, True))
            Return DataMapping.ListItems(GetType(ValueObjects.Membership), "", False, Nothing, filterCriteria, Nothing, 0, 0)
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Membership Provider", ex.ToString(), EventCodes.Membership, ex)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", ""))
        End Try

    End Function

    ''' <summary>
    ''' Any error, the ProviderException from GetUsersOnline included, yields 0.
    ''' </summary>
    Public Overrides Function GetNumberOfUsersOnline() As Integer
        Try
            Return GetUsersOnline().Count
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Checks run in this order: retrieval enabled, user and member present (each throws
    ''' "notfound"), not locked, then the answer when RequiresQuestionAndAnswer is set. A wrong
    ''' answer counts toward the answer lockout before throwing. The result is decoded by the stored
    ''' tag, so a hashed password comes back as "".
    ''' </summary>
    Public Overrides Function GetPassword(ByVal username As String, ByVal answer As String) As String
        ' When in windows authentication mode we allow all password related
        ' actions to return nothing since Windows Authentication will 
        ' tak place on the client
        If Settings.IsWindowsAuthentication Then
            Return ""
        End If

        If Not EnablePasswordRetrieval Then
            Throw New ProviderException(ProviderMessages.GetText("errretrieve", ""))
        End If

        Dim uinfo As UserBase = GetUserBase(username, True)
        Dim MembershipInfo As ValueObjects.Membership = LoadMembership(username, True)

        If MembershipInfo.IsLockedout Then
            Throw New MembershipPasswordException(ProviderMessages.GetText("locked", ""))
        End If

        ' Check if the answer is correct if necessary...
        If RequiresQuestionAndAnswer AndAlso Not CheckPassword(answer, MembershipInfo.PwdAnswer, "ENC") Then
            ' The answer is compared for exact string equality with the decrypted stored answer,
            ' so case and spaces must match.
            UpdateFailureCount(username, True)
            Throw New MembershipPasswordException(ProviderMessages.GetText("erranswer", ""))
        End If

        Return RetrievePassword(MembershipInfo.Password, MembershipInfo.PwdType)
    End Function

    ''' <summary>
    ''' Returns Nothing when the name has no member row. With updActivityDate, LastActivityDate is
    ''' written only when it is unset or more than 5 minutes old, sparing a store write on each
    ''' request; Exit Try skips the write and still logs "End GetUser" and returns mbr. Example:
    ''' last activity 10:00, call at 10:04, DateDiff 4, no write; a call at 10:06 writes.
    ''' </summary>
    Public Overrides Function GetUser(ByVal username As String, ByVal updActivityDate As Boolean) As MembershipUser
        Events.Raise(EventTypes.Information, "Membership Provider", "Init GetUser", EventCodes.Membership, Nothing)
        Dim mbr As MembershipUser
        Try
            Dim MembershipInfo As ValueObjects.Membership = LoadMembership(username, False)
            If MembershipInfo Is Nothing OrElse MembershipInfo.UserId < 1 Then
                Return Nothing
            Else
                mbr = GetUserFromVO(MembershipInfo)
                If updActivityDate Then
                    'update only if there has been some significance in the change..
                    If MembershipInfo.LastActivityDate IsNot Nothing AndAlso _
                        (DateDiff(DateInterval.Minute, MembershipInfo.LastActivityDate.Value, Now()) <= 5) Then
                        Exit Try
                    End If

                    ' mbr was built before the write, so its own date is set too; the member
                    ' object carries MinValue dates at this point, which UpdateMembership turns
                    ' back into nulls.
                    mbr.LastActivityDate = Now()
                    MembershipInfo.LastActivityDate = Now()
                    UpdateMembership(MembershipInfo)
                End If
            End If
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Membership User", ex.ToString(), EventCodes.Membership, ex)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", ""))
        End Try
        Events.Raise(EventTypes.Information, "Membership Provider", "End GetUser", EventCodes.Membership, Nothing)
        Return mbr
    End Function

    ''' <summary>
    ''' ProviderUserKey goes through CInt, so a non-numeric key throws; a user whose name is ""
    ''' yields Nothing.
    ''' </summary>
    Public Overrides Function GetUser(ByVal UserId As Object, ByVal updActivityDate As Boolean) As MembershipUser
        Dim username As String = GetUserName(CInt(UserId), False)
        If username = "" Then Return Nothing

        Return Me.GetUser(username, updActivityDate)
    End Function

    ''' <summary>
    ''' An unknown user counts as success. Unlocking clears IsLockedout and stamps LastLockedOutDate
    ''' with now; failure counts and their start dates stay as stored, so UpdateFailureCount
    ''' continues from them while their window is still open.
    ''' </summary>
    Public Overrides Function UnlockUser(ByVal username As String) As Boolean
        ' When in windows authentication mode we allow all password related
        ' actions to return a success value since Windows Authentication will 
        ' tak place on the client
        If Settings.IsWindowsAuthentication Then
            Return True
        End If

        Dim result As Boolean = False

        Try
            Dim MembershipInfo As ValueObjects.Membership = LoadMembership(username, False)

            If MembershipInfo Is Nothing OrElse MembershipInfo.UserId = 0 Then
                Return True
            End If

            MembershipInfo.IsLockedout = False
            MembershipInfo.LastLockedOutDate = Now()
            UpdateMembership(MembershipInfo)

            result = True
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Membership User", ex.ToString(), EventCodes.Membership, ex)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", ""))
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns "" for an empty address, no match or any error; CreateUser relies on "" meaning the
    ''' address has no owner.
    ''' </summary>
    Public Overrides Function GetUserNameByEmail(ByVal email As String) As String
        Try
            If String.IsNullOrEmpty(email) Then
                Return ""
            End If

            Dim uinfo As UserBase = User.UserBase.GetUserbyEmail(email, False)

            If uinfo Is Nothing OrElse uinfo.Id = 0 Then
                Return ""
            End If

            If Settings.IsWindowsAuthentication Then
                Return uinfo.WinLogon
            End If
            Return uinfo.Login

        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Membership Provider", ex.ToString(), EventCodes.Membership, ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Checks run in this order: reset enabled (NotSupportedException), a missing answer counted as
    ''' an answer failure, a new password generated and vetted by ValidatingPassword, member loaded,
    ''' lock checked, answer checked. The password is then encoded by the current PasswordFormat,
    ''' saved, and returned in plain form so the caller can pass it on.
    ''' </summary>
    Public Overrides Function ResetPassword(ByVal username As String, ByVal answer As String) As String
        ' When in windows authentication mode we allow all password related
        ' actions to return nothing since Windows Authentication will 
        ' tak place on the client
        If Settings.IsWindowsAuthentication Then
            Return ""
        End If

        If Not EnablePasswordReset Then _
            Throw New NotSupportedException(ProviderMessages.GetText("errresetenable", ""))

        ' A Nothing answer counts as a failed answer before the member is even loaded.
        If answer Is Nothing AndAlso RequiresQuestionAndAnswer Then
            UpdateFailureCount(username, True)
            Throw New ProviderException(ProviderMessages.GetText("erranswermissing", ""))
        End If

        ' Membership.GeneratePassword throws ArgumentException when the non-alphanumeric count
        ' exceeds the length, so minRequiredNonalphanumericCharacters above 8 makes every reset
        ' fail here.
        Dim newPassword As String = _
            System.Web.Security.Membership.GeneratePassword(Me._newPasswordLength, _
                                                            MinRequiredNonAlphanumericCharacters)


        Dim Args As New ValidatePasswordEventArgs(username, newPassword, True)

        OnValidatingPassword(Args)

        If Args.Cancel Then
            If Not Args.FailureInformation Is Nothing Then
                Throw Args.FailureInformation
            Else
                Throw New MembershipPasswordException(ProviderMessages.GetText("errresetpwd", ""))
            End If
        End If

        Dim MembershipInfo As ValueObjects.Membership = LoadMembership(username, True)

        If MembershipInfo.IsLockedout Then
            Throw New MembershipPasswordException(ProviderMessages.GetText("lockedout", ""))
        End If

        ' A wrong answer adds to the answer failure count and may lock the account.
        If RequiresQuestionAndAnswer AndAlso Not CheckPassword(answer, MembershipInfo.PwdAnswer, "ENC") Then
            UpdateFailureCount(username, True)
            Throw New MembershipPasswordException(ProviderMessages.GetText("erranswer", ""))
        End If

        Try
            Dim pwdType As String = ""
            MembershipInfo.Password = EncodePassword(newPassword, pwdType)
            MembershipInfo.LastPwdChange = Now()
            MembershipInfo.PwdType = pwdType
            UpdateMembership(MembershipInfo)
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Membership Provider", ex.ToString(), EventCodes.Membership, ex)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", ""))
        End Try

        Return newPassword
    End Function

    ''' <summary>
    ''' Copies dates, flags and the question from the MembershipUser into the stored member, then
    ''' the email into the UserBase. Password, answer and failure counts are not changed, and both
    ''' records are found by user.UserName, so a name cannot be changed here.
    ''' </summary>
    Public Overrides Sub UpdateUser(ByVal user As MembershipUser)
        Try
            Dim MembershipInfo As ValueObjects.Membership = LoadMembership(user.UserName, True)
            With MembershipInfo
                ' Unset dates arrive as MinValue, set by ReplaceNullDates when the MembershipUser
                ' was built, and UpdateMembership stores them as null again.
                .CreateDate = user.CreationDate
                .IsApproved = user.IsApproved
                .IsLockedout = user.IsLockedOut
                .LastActivityDate = user.LastActivityDate
                .LastLockedOutDate = user.LastLockoutDate
                .LastLoginDate = user.LastLoginDate
                .LastPwdChange = user.LastPasswordChangedDate
                .PwdQuestion = user.PasswordQuestion
            End With
            UpdateMembership(MembershipInfo)

            Dim uinfo As UserBase = GetUserBase(user.UserName, True)
            uinfo.Email = user.Email
            DrataVia.User.UserBase.UpdateUser(uinfo)
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Membership Provider", ex.ToString(), EventCodes.Membership, ex)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", ""))
        End Try
    End Sub

    ''' <summary>
    ''' Optionally wraps numeric names in brackets, returns a result already cached for this
    ''' request, rejects unknown, locked or unapproved members without counting a failure, then
    ''' checks the password. Success stamps the login and activity dates; failure counts toward
    ''' lockout. Only results that reach the password check are cached. A success may also whitelist
    ''' the session and address.
    ''' </summary>
    Public Overrides Function ValidateUser(ByVal username As String, ByVal password As String) As Boolean

        ' With the setting on, a name such as 12345 becomes [12345], and that bracketed form is
        ' used for the lookup, the cache key and failure counting. A missing setting reads as
        ' false; text Boolean.Parse cannot read throws.
        If Boolean.Parse(Settings.GetSetting("WFFramework.EnableNumericLogin", "false")) Then
            If IsNumeric(username) Then
                'We have to account for a special case in vista/2k8 when ADUC is in use
                'ADUC appends a partial GUID to the end of a numeric username to ensure
                'uniqueness: i.e.  7722-6605-1832-6786-2730-1919-2391-8390
                'This plan short circuits that plan by delimiting the entire
                'username with [] in cases when the login is numeric

                'This produces an issue very specific to Sql:  It interprets square brackets
                'as delimiting characters in sql expressions - we customize our expression
                'building in DataMapping using Char(39) instead of '.  Since most database 
                'brackets aren't used, it seems like a safe solution.

                username = String.Format("[{0}]", username)
            End If
        End If


        'Incase multiple calls to validate are made in a single request, cache to keep from excessive db calls
        If HttpContext.Current.Items("USERLOGIN_" & username & "_" & password) IsNot Nothing Then
            ' The key joins name and password and lives in HttpContext.Current.Items, so it lasts
            ' for the current request only and needs an HTTP context.
            Return CType(HttpContext.Current.Items("USERLOGIN_" & username & "_" & password), Boolean)
        End If

        Events.Raise(EventTypes.Information, "Membership Provider", "Init ValidateUser", EventCodes.Membership, Nothing)
        Dim result As Boolean = False
        Try
            Dim Membership As ValueObjects.Membership = LoadMembership(username, False)

            If Membership Is Nothing OrElse Membership.UserId = 0 Then
                Return False
            End If

            ' Locked or unapproved members are refused before the password is checked, so these
            ' attempts do not add to the failure count.
            If Membership.IsLockedout Or Not Membership.IsApproved Then
                Return False
            End If

            ' Under Windows authentication CheckPassword is True for any password, so every
            ' approved, unlocked member validates.
            If CheckPassword(password, Membership.Password, Membership.PwdType) Then
                result = True

                Membership.LastLoginDate = Now()
                Membership.LastActivityDate = Now()
                UpdateMembership(Membership)
            Else
                UpdateFailureCount(username, False)
            End If
        Catch ex As Exception
            Events.Raise(EventTypes.Error, "Membership Provider", ex.ToString(), EventCodes.Membership, ex)
            Throw New ProviderException(ProviderMessages.GetText("errormessage", ""))
        End Try

        ' Reached only when the key was absent above, so Add does not meet an existing entry.
        HttpContext.Current.Items.Add("USERLOGIN_" & username & "_" & password, result)

        Events.Raise(EventTypes.Information, "Membership Provider", "End ValidateUser", EventCodes.Membership, Nothing)

        'Add user to session's whitelist IP
        If CBool(Settings.GetSetting("WFFramework.Security.UseWhitelist", CStr(False))) AndAlso result AndAlso Not Settings.IsWindowsAuthentication Then
            ' The whitelist key is the session id, an underscore and the remote address, so this
            ' needs session state; an existing entry is left as it is.
            Dim WhitelistIPKey As String = Web.HttpContext.Current.Session.SessionID & "_" & Web.HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")

            If Web.HttpContext.Current.Cache(WhitelistIPKey) Is Nothing Then
                ' The forms timeout is read from the root web configuration each time a new entry
                ' is made.
                Dim appConfig As System.Configuration.Configuration = WebConfigurationManager.OpenWebConfiguration("/")
                Dim appSettings As Web.Configuration.AuthenticationSection = DirectCast(appConfig.GetSection("system.web/authentication"), Web.Configuration.AuthenticationSection)
                Dim Timeout As TimeSpan = appSettings.Forms.Timeout
                ' With sliding expiration the entry lapses after Timeout without access; otherwise
                ' it expires at a fixed time Timeout plus 1 minute from now, so a 30-minute
                ' timeout gives now plus 31 minutes.
                If appSettings.Forms.SlidingExpiration Then
                    HttpContext.Current.Cache.Add(WhitelistIPKey, True, Nothing, DateTime.MaxValue, Timeout, Caching.CacheItemPriority.Normal, Nothing)
                Else
                    HttpContext.Current.Cache.Add(WhitelistIPKey, True, Nothing, Now.AddMinutes(Timeout.TotalMinutes + 1), TimeSpan.Zero, Caching.CacheItemPriority.Normal, Nothing)
                End If
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Matches the name as a substring of WinLogon under Windows authentication, otherwise of
    ''' Login.
    ''' </summary>
    Public Overloads Overrides Function FindUsersByName(ByVal usernameToMatch As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
        If Settings.IsWindowsAuthentication Then
            Return FindUsersBySomething("WinLogon", usernameToMatch, pageIndex, pageSize, totalRecords)
        End If
        Return FindUsersBySomething("Login", usernameToMatch, pageIndex, pageSize, totalRecords)
    End Function

    ''' <summary>
    ''' Matches the address as a substring of the UserBase Email.
    ''' </summary>
    Public Overloads Overrides Function FindUsersByEmail(ByVal emailToMatch As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As MembershipUserCollection
        Return FindUsersBySomething("Email", emailToMatch, pageIndex, pageSize, totalRecords)
    End Function
#End Region
End Class
