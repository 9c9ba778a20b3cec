Imports DrataVia.DataMapper.DMPAttributes

Namespace Global.DrataVia.ValueObjects

    ''' <summary>
    ''' The membership account of a user base record, keyed by its UserId. PwdType says how the
    ''' password is kept: CLR (clear), ENC (encrypted) or HSH (hashed). It is kept beside its
    ''' provider, since DrataVia.User names System.Web.Security.Membership while it imports
    ''' DrataVia.ValueObjects.
    ''' </summary>
    <Serializable>
    Public Class Membership
        <DMPProperty("UserId", 0, Nothing, True, False)>
        Public Property UserId As Integer
        Public Property Password As String = ""
        Public Property PwdType As String = ""
        Public Property PwdQuestion As String = ""
        Public Property PwdAnswer As String = ""
        Public Property IsApproved As Boolean
        Public Property IsLockedout As Boolean
        Public Property FailedPwdCount As Short
        Public Property FailedPwdDate As DateTime?
        Public Property FailedAnswerCount As Short
        Public Property FailedAnswerDate As DateTime?
        Public Property CreateDate As DateTime?
        Public Property LastLoginDate As DateTime?
        Public Property LastActivityDate As DateTime?
        Public Property LastPwdChange As DateTime?
        Public Property LastLockedOutDate As DateTime?

        ''' <summary>
        ''' Gives each date that is not set DateTime.MinValue, as MembershipUser takes them.
        ''' </summary>
        Public Sub ReplaceNullDates()
            CreateDate = If(CreateDate, DateTime.MinValue)
            LastLoginDate = If(LastLoginDate, DateTime.MinValue)
            LastActivityDate = If(LastActivityDate, DateTime.MinValue)
            LastPwdChange = If(LastPwdChange, DateTime.MinValue)
            LastLockedOutDate = If(LastLockedOutDate, DateTime.MinValue)
        End Sub

        ''' <summary>
        ''' Turns the DateTime.MinValue dates back into dates that are not set, before a save.
        ''' </summary>
        Public Sub ReturnNullDates()
            If CreateDate = DateTime.MinValue Then CreateDate = Nothing
            If LastLoginDate = DateTime.MinValue Then LastLoginDate = Nothing
            If LastActivityDate = DateTime.MinValue Then LastActivityDate = Nothing
            If LastPwdChange = DateTime.MinValue Then LastPwdChange = Nothing
            If LastLockedOutDate = DateTime.MinValue Then LastLockedOutDate = Nothing
        End Sub

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is Membership AndAlso CType(obj, Membership).UserId = UserId
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return UserId
        End Function
    End Class

End Namespace
