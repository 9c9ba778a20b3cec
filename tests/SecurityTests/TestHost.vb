Imports System.Security.Principal
Imports System.Web

''' <summary>
''' Starts every test on a new database and cache, and makes the request contexts that the code
''' reads through HttpContext.Current.
''' </summary>
Public MustInherit Class TestHost

    Private Shared _databases As Integer

    Protected Sub New()
        HttpContext.Current = Nothing
        If _databases = 0 Then
            ' The providers, the host's Roles and Membership and the cache's first insert read
            ' their sections outside a hand-made request context, as they do in a program.
            System.Web.Security.Roles.Enabled.ToString()
            System.Web.Security.Membership.Provider.ToString()
            DrataVia.User.WFUsers.GetUserObject()
            DrataVia.User.UserBase.GetUser(0)
            DrataVia.Library.CacheManagement.SaveToCache("TestHost", True)
        End If
        _databases += 1
        Dim database As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "security-tests-" & _databases & ".db")
        If IO.File.Exists(database) Then IO.File.Delete(database)
        DrataVia.Library.Settings.ProgramConfiguration.ConnectionStrings.ConnectionStrings("DrataVia").ConnectionString = "Data Source=" & database
        DrataVia.Library.CacheManagement.ClearAllCache()
    End Sub

    ''' <summary>
    ''' A request from the named user (anonymous when Nothing).
    ''' </summary>
    Public Shared Function Request(Optional ByVal UserName As String = Nothing, Optional ByVal Query As String = "") As HttpContext
        Dim context As New HttpContext(New HttpRequest("", "http://localhost/default.aspx", Query), New HttpResponse(New IO.StringWriter()))
        Dim identity As New GenericIdentity(If(UserName, ""), If(UserName Is Nothing, "", "Forms"))
        context.User = New GenericPrincipal(identity, New String() {})
        HttpContext.Current = context
        Return context
    End Function

    ''' <summary>
    ''' Sets the program's authentication mode to Windows (or back to Forms).
    ''' </summary>
    Public Shared Sub UseWindowsAuthentication(ByVal Windows As Boolean)
        Dim section = CType(DrataVia.Library.Settings.ProgramConfiguration.GetSection("system.web/authentication"), System.Web.Configuration.AuthenticationSection)
        section.Mode = If(Windows, System.Web.Configuration.AuthenticationMode.Windows, System.Web.Configuration.AuthenticationMode.Forms)
    End Sub

    ''' <summary>
    ''' Sets an appSettings value of the program, Nothing to remove it.
    ''' </summary>
    Public Shared Sub SetSetting(ByVal Key As String, ByVal Value As String)
        Dim settings = DrataVia.Library.Settings.ProgramConfiguration.AppSettings.Settings
        settings.Remove(Key)
        If Value IsNot Nothing Then settings.Add(Key, Value)
    End Sub

End Class
