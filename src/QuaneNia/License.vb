Imports DrataVia.AccessManagement
Imports DrataVia.DataMapper
Imports DrataVia.DataMapper.DMPAttributes.Interfaces
Imports WF.License.Constantes
Imports WF.License.Objects

Public Module License

  ''' <summary>
  ''' Cached after the first licensed computation; callers track later changes in their own ByRef
  ''' copies, not here.
  ''' </summary>
  Private _maxUsers As Integer?

  ''' <summary>
  ''' Seats left are the licensed user feature value minus approved users: 50 licensed with 47
  ''' approved gives 3, and with 52 approved gives -2. An invalid license yields 0, and a missing or
  ''' zero feature returns Integer.MaxValue without caching.
  ''' </summary>
  Public Function GetMaxUsers() As Integer
    If _maxUsers.HasValue Then Return _maxUsers.Value

    Dim licenseInfo As WF.License.Objects.License = GetLicense()

    If licenseInfo Is Nothing OrElse licenseInfo.Status <> LicenseStatusValues.LicenseOK Then
      ConsoleLogger.ConsoleWriteLine("##ERROR: LICENSE NOT FOUND!", String.Empty)
      _maxUsers = 0
    Else
      Dim usersFeature As Feature = WF.License.Manager.GetLicensedFeatureInfo("8023FC9D-7B41-4061-884D-1219A9A73F30")
      If usersFeature Is Nothing OrElse usersFeature.FeatureValue < 1 Then Return Integer.MaxValue

      Dim usersInUse As Integer = UserManager.CountUsers(Filter.CreateFilter(Expressions.CreateFilter("IsApproved", IListFilter.CompareType.Equal, True, True)))

      _maxUsers = usersFeature.FeatureValue - usersInUse
    End If

    Return _maxUsers.Value
  End Function

  ''' <summary>
  ''' When the license is not OK, copies the server-named license file from the configured folder
  ''' next to the active license file, falling back to the default name, then resets and re-reads
  ''' the license.
  ''' </summary>
  Public Function GetLicense() As WF.License.Objects.License

    Dim licenseInfo As WF.License.Objects.License = WF.License.Manager.GetLicenseInfo()

    If licenseInfo.Status <> LicenseStatusValues.LicenseOK Then

      Dim fileFullPath As String = WF.License.Manager.GetLicenseFileName()
      ' Keeps the directory part, cut at the last backslash.
      Dim filePath As String = fileFullPath.Substring(0, fileFullPath.LastIndexOf("\"))

      If Not CopyLicense(String.Format(LicenseFileName, licenseInfo.ServerName), filePath) Then
        'Try copying the default license
        CopyLicense(String.Format(LicenseFileName, String.Empty).Replace("..", "."), filePath)
      End If

      WF.License.Manager.ResetLicense()
    End If

    Return WF.License.Manager.GetLicenseInfo()
  End Function

  ''' <summary>
  ''' Overwrites any file of the same name in filepath, and returns False without copying when the
  ''' source file is absent.
  ''' </summary>
  Public Function CopyLicense(ByVal filename As String, ByVal filepath As String) As Boolean
    Dim result As Boolean

    If IO.File.Exists(IO.Path.Combine(LorvavexImportConfiguration.LicenseFilePath, filename)) Then
      'Copy the license for this server
      If IO.File.Exists(IO.Path.Combine(filepath, filename)) Then
        IO.File.Delete(IO.Path.Combine(filepath, filename))
      End If
      IO.File.Copy(IO.Path.Combine(LorvavexImportConfiguration.LicenseFilePath, filename),
                   IO.Path.Combine(filepath, filename))
      result = True
    Else
      'No license for this server, try the default one...
      result = False
    End If

    Return result
  End Function

End Module
