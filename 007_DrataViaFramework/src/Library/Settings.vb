Imports System.Configuration
Imports System.Web.Configuration

Namespace Library

    ''' <summary>
    ''' Reads the program's appSettings and its authentication mode.
    ''' </summary>
    Public Class Settings

        Public Shared Function GetSetting(ByVal Key As String, Optional ByVal DefaultValue As String = "") As String
            Dim value As String = ConfigurationManager.AppSettings(Key)
            If value Is Nothing Then Return DefaultValue
            Return value
        End Function

        Public Shared ReadOnly Property IsWindowsAuthentication() As Boolean
            Get
                Dim section As AuthenticationSection = CType(ConfigurationManager.GetSection("system.web/authentication"), AuthenticationSection)
                Return section IsNot Nothing AndAlso section.Mode = AuthenticationMode.Windows
            End Get
        End Property

        ''' <summary>
        ''' Whether users are kept apart by their owner (WFFramework.EncapsulateOwner).
        ''' </summary>
        Public Shared ReadOnly Property EncapsulateOwner() As Boolean
            Get
                Return CBool(GetSetting("WFFramework.EncapsulateOwner", "false"))
            End Get
        End Property

    End Class

End Namespace
