Imports DrataVia.DataMapper

''' <summary>
''' UserInfo with a Source column (USR_C_SOURCE) that ImportUsers sets to the alias of the provider
''' that imported or last claimed the user. Equality and hash code go only by Id and the exact type.
''' </summary>
<Serializable>
Public Class ImportUser
  Inherits DrataVia.Objects.UserInfo

  <DMPAttributes.DMPProperty("USR_C_SOURCE", 0, Nothing, False, False)>
  Public Overridable Property Source As String

  Public Overrides Function Equals(ByVal obj As Object) As Boolean
    Dim item As ImportUser = TryCast(obj, ImportUser)

    If obj Is Nothing OrElse obj.GetType IsNot GetType(ImportUser) Then Return False

    Return item.Id = Me.Id
  End Function

  Public Overrides Function GetHashCode() As Integer
    Return Me.Id
  End Function

End Class
