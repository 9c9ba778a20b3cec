Imports System.Configuration
Imports System.Web.Configuration

Namespace Library

    ''' <summary>
    ''' Reads the program's appSettings, connection strings and authentication mode.
    ''' </summary>
    Public Class Settings

        Private Shared _program As Configuration

        ''' <summary>
        ''' The program's configuration file. Outside a web server it is read directly, since
        ''' Mono's System.Web turns ConfigurationManager to the web configuration once it starts.
        ''' </summary>
        Public Shared ReadOnly Property ProgramConfiguration() As Configuration
            Get
                If _program Is Nothing Then
                    If System.Web.Hosting.HostingEnvironment.IsHosted Then
                        _program = WebConfigurationManager.OpenWebConfiguration("~")
                    Else
                        _program = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
                    End If
                End If
                Return _program
            End Get
        End Property

        Public Shared Function GetSetting(ByVal Key As String, Optional ByVal DefaultValue As String = "") As String
            Dim setting As KeyValueConfigurationElement = ProgramConfiguration.AppSettings.Settings(Key)
            If setting Is Nothing Then Return DefaultValue
            Return setting.Value
        End Function

        Public Shared Function GetConnectionString(ByVal Name As String) As String
            Dim setting As ConnectionStringSettings = ProgramConfiguration.ConnectionStrings.ConnectionStrings(Name)
            If setting Is Nothing Then Throw New ConfigurationErrorsException("Connection string not found : " & Name)
            Return setting.ConnectionString
        End Function

        Public Shared ReadOnly Property IsWindowsAuthentication() As Boolean
            Get
                Dim section As AuthenticationSection = CType(ProgramConfiguration.GetSection("system.web/authentication"), AuthenticationSection)
                Return section IsNot Nothing AndAlso section.Mode = AuthenticationMode.Windows
            End Get
        End Property

        ''' <summary>
        ''' The name of the culture the request runs in.
        ''' </summary>
        Public Shared ReadOnly Property CurrentCulture() As String
            Get
                Return Threading.Thread.CurrentThread.CurrentCulture.Name
            End Get
        End Property

        ''' <summary>
        ''' The request's application path without its closing "/", "" at the site's root.
        ''' </summary>
        Public Shared ReadOnly Property AppPath() As String
            Get
                If System.Web.HttpContext.Current Is Nothing Then Return ""
                Return If(System.Web.HttpContext.Current.Request.ApplicationPath, "").TrimEnd("/"c)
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
