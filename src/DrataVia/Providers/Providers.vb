Imports System.Configuration

Namespace Providers

    ''' <summary>
    ''' Contract of the provider behind DrataVia.User.WFUsers: full users and their locations.
    ''' </summary>
    Public MustInherit Class UserProvider
        Inherits Provider.ProviderBase

        Public MustOverride Function GetUserObject() As Object
        Public MustOverride Function AddUser(ByVal UserInfo As Object) As Integer
        Public MustOverride Function DeleteUser(ByVal UserId As Integer) As Boolean
        ''' <summary>
        ''' UserInfo is passed ByRef, so an implementation may fill the caller's object or replace
        ''' the caller's variable with another instance or with Nothing.
        ''' </summary>
        Public MustOverride Sub FindUser(ByRef UserInfo As Object, ByVal PropertyName As String, ByVal PropertyValue As String)
        ''' <summary>
        ''' The optional parameters default to Nothing, which means 0 for Int16 and Integer, so an
        ''' implementation cannot tell an omitted MaxRecords or Owner from an explicit 0.
        ''' </summary>
        Public MustOverride Function FindUsers(ByVal SearchPhrase As String, Optional ByVal MaxRecords As Int16 = Nothing, Optional ByVal Owner As Integer = Nothing, Optional ByVal IncludeGlobal As Boolean = True) As IList
        Public MustOverride Sub GetUser(ByRef UserInfo As Object, ByVal Id As Integer, Optional ByVal FullRetrieve As Boolean = False)
        Public MustOverride Sub GetUserbyGuid(ByRef UserInfo As Object, ByVal Guid As String, Optional ByVal FullRetrieve As Boolean = False)
        Public MustOverride Sub GetUserbyLogin(ByRef UserInfo As Object, ByVal Login As String, Optional ByVal FullRetrieve As Boolean = False)
        Public MustOverride Sub GetUserbyWinLogon(ByRef UserInfo As Object, ByVal WinLogon As String, Optional ByVal FullRetrieve As Boolean = False)
        Public MustOverride Function UpdateUser(ByVal UserInfo As Object) As Boolean
        ''' <summary>
        ''' SortFields, ListFilters and SubFilters are untyped IList, so the compiler does not check
        ''' what they hold. PageSize and PageIndex default to 0, in the same way as the optional
        ''' values of FindUsers.
        ''' </summary>
        Public MustOverride Function ListUser(Optional ByVal SortFields As IList = Nothing, Optional ByVal ListFilters As IList = Nothing, Optional ByVal SubFilters As IList = Nothing, Optional ByVal PageSize As Integer = Nothing, Optional ByVal PageIndex As Integer = Nothing) As IList
        Public MustOverride Function AddLocation(ByVal LocationInfo As Object) As Integer
        Public MustOverride Function DeleteLocation(ByVal LocationId As Integer) As Boolean
        Public MustOverride Function UpdateLocation(ByVal LocationInfo As Object) As Boolean
        Public MustOverride Function ListLocation(Optional ByVal SortFields As IList = Nothing, Optional ByVal ListFilters As IList = Nothing, Optional ByVal SubFilters As IList = Nothing, Optional ByVal PageSize As Integer = Nothing, Optional ByVal PageIndex As Integer = Nothing) As IList
        ''' <summary>
        ''' Follows the ByRef pattern of GetUser: the implementation fills or replaces LocationInfo.
        ''' </summary>
        Public MustOverride Sub GetLocation(ByRef LocationInfo As Object, ByVal Id As Integer, Optional ByVal FullRetrieve As Boolean = False)
    End Class

    ''' <summary>
    ''' Contract of the provider behind DrataVia.User.UserBase: the user base records.
    ''' </summary>
    Public MustInherit Class UserBaseProvider
        Inherits Provider.ProviderBase

        ''' <summary>
        ''' Unlike UserProvider, this contract is typed to ValueObjects.UserBase and returns users
        ''' as results instead of through ByRef parameters.
        ''' </summary>
        Public MustOverride Function AddUser(ByVal UserBaseInfo As ValueObjects.UserBase) As Integer
        Public MustOverride Function DeleteUser(ByVal UserId As Integer) As Boolean
        ''' <summary>
        ''' The property to match is given by name and its value as text, so matching non-text
        ''' properties is left to the implementation.
        ''' </summary>
        Public MustOverride Function FindUser(ByVal PropertyName As String, ByVal PropertyValue As String, Optional ByVal FullRetrieve As Boolean = False) As ValueObjects.UserBase
        Public MustOverride Function GetUser(ByVal Id As Integer, Optional ByVal FullRetrieve As Boolean = False) As ValueObjects.UserBase
        Public MustOverride Function GetUserbyGuid(ByVal Guid As String, Optional ByVal FullRetrieve As Boolean = False) As ValueObjects.UserBase
        Public MustOverride Function GetUserbyLogin(ByVal Login As String, Optional ByVal FullRetrieve As Boolean = False) As ValueObjects.UserBase
        Public MustOverride Function GetUserbyEmail(ByVal Email As String, Optional ByVal FullRetrieve As Boolean = False) As ValueObjects.UserBase
        Public MustOverride Function GetUserbyWinLogon(ByVal WinLogon As String, Optional ByVal FullRetrieve As Boolean = False) As ValueObjects.UserBase
        Public MustOverride Function UpdateUser(ByVal UserInfo As ValueObjects.UserBase) As Boolean
        ''' <summary>
        ''' The parameters match UserProvider.ListUser, including the 0 defaults for paging, but the
        ''' result is typed as IList(Of UserBase).
        ''' </summary>
        Public MustOverride Function ListUser(Optional ByVal SortFields As IList = Nothing, Optional ByVal ListFilters As IList = Nothing, Optional ByVal SubFilters As IList = Nothing, Optional ByVal PageSize As Integer = Nothing, Optional ByVal PageIndex As Integer = Nothing) As IList(Of ValueObjects.UserBase)
    End Class

    ''' <summary>
    ''' The DrataVia/UserProvider configuration section.
    ''' </summary>
    Public Class UserProviderSection
        Inherits ConfigurationSection

        ''' <summary>
        ''' Each getter reads its value through the indexer with the same string as the attribute's
        ''' name, so the two must be renamed together.
        ''' </summary>
        <ConfigurationProperty("provider")> Public ReadOnly Property Provider() As String
            Get
                Return CStr(Me("provider"))
            End Get
        End Property
        <ConfigurationProperty("connectionStringName")> Public ReadOnly Property ConnectionStringName() As String
            Get
                Return CStr(Me("connectionStringName"))
            End Get
        End Property
        <ConfigurationProperty("userObjectName")> Public ReadOnly Property UserObjectName() As String
            Get
                Return CStr(Me("userObjectName"))
            End Get
        End Property
        <ConfigurationProperty("userBaseConnectionString")> Public ReadOnly Property UserBaseConnectionString() As String
            Get
                Return CStr(Me("userBaseConnectionString"))
            End Get
        End Property
        ''' <summary>
        ''' With DefaultValue False, a section that leaves out detachUserBase reads as False.
        ''' </summary>
        <ConfigurationProperty("detachUserBase", DefaultValue:=False)> Public ReadOnly Property DetachUserBase() As Boolean
            Get
                Return CBool(Me("detachUserBase"))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The DrataVia/UserBaseProvider configuration section.
    ''' </summary>
    Public Class UserBaseProviderSection
        Inherits ConfigurationSection

        ''' <summary>
        ''' This section declares only the provider attribute.
        ''' </summary>
        <ConfigurationProperty("provider")> Public ReadOnly Property Provider() As String
            Get
                Return CStr(Me("provider"))
            End Get
        End Property
    End Class

End Namespace
