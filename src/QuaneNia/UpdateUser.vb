''' <summary>
''' Pairs a user read from AD with the stored ImportUser that ImportUsers matched to it by WinLogon.
''' </summary>
<Serializable>
Public Class UpdateUser

  Public ADUser As Lorvavex.ADImport.ADReader.ADImportedUser
  Public LorvavexUser As ImportUser

End Class
