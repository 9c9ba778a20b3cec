''' <summary>
''' Pairs an AD-imported role with an ImportRole, holding both in plain public fields.
''' </summary>
<Serializable>
Public Class UpdateRole

  Public ADRole As Lorvavex.ADImport.ADReader.ADImportedRole
  Public LorvavexRole As ImportRole

End Class
