Imports DrataVia.DataMapper

''' <summary>
''' Role with a Source column mapped to ROL_C_SOURCE. Two ImportRole objects are equal when their
''' Ids match, and an object of any other exact type, subclasses included, is never equal.
''' </summary>
<Serializable>
Public Class ImportRole
  Inherits DrataVia.Objects.Role

  <DMPAttributes.DMPProperty("ROL_C_SOURCE", 0, Nothing, False, False)>
  Public Overridable Property Source As String

  Public Overrides Function Equals(ByVal obj As Object) As Boolean
    Dim item As ImportRole = TryCast(obj, ImportRole)

    If obj Is Nothing OrElse obj.GetType IsNot GetType(ImportRole) Then Return False

    Return item.Id = Me.Id
  End Function

  Public Overrides Function GetHashCode() As Integer
    Return Me.Id
  End Function

End Class
