' Stand-in for the WF.License licensing library, which cannot be had. It always refuses: every
' licence it reports has the status LicenseNotFound and no feature is licensed. Its licence file
' is WFLicense.<server>.lic beside the program, given as a Windows path as the library gives it.

Public Class Constantes

    Public Enum LicenseStatusValues
        LicenseOK
        LicenseNotFound
        LicenseInvalid
        LicenseExpired
    End Enum

    ''' <summary>
    ''' The file name of a server's licence; {0} is the server name.
    ''' </summary>
    Public Const LicenseFileName As String = "WFLicense.{0}.lic"

End Class

Namespace Objects

    Public Class License
        Public Property Status As Constantes.LicenseStatusValues = Constantes.LicenseStatusValues.LicenseNotFound
        Public Property ServerName As String = Environment.MachineName
    End Class

    Public Class Feature
        Public Property FeatureValue As Integer
    End Class

End Namespace

Public Class Manager

    Public Shared Function GetLicenseInfo() As Objects.License
        Return New Objects.License
    End Function

    Public Shared Function GetLicenseFileName() As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, String.Format(Constantes.LicenseFileName, Environment.MachineName)).Replace("/", "\")
    End Function

    Public Shared Sub ResetLicense()
    End Sub

    Public Shared Function GetLicensedFeatureInfo(ByVal FeatureId As String) As Objects.Feature
        Return Nothing
    End Function

End Class
