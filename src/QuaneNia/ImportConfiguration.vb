Imports System.Configuration
Imports System.Xml

Namespace Global.Lorvavex.ADImport.Configuration

    Namespace ADConfiguration

        ''' <summary>
        ''' The ADConfiguration section: the AD providers to import from and the field mapping.
        ''' </summary>
        Public Class ADConfiguration
            Implements IConfigurationSectionHandler

            ''' <summary>
            ''' Filled only by Create on the instance it returns; the handler instance itself keeps
            ''' empty lists.
            ''' </summary>
            Private ReadOnly _providers As New List(Of ADProvider)
            Private ReadOnly _fields As New Global.Lorvavex.ADImport.Configuration.Fields

            Private Shared ReadOnly Property Current() As ADConfiguration
                Get
                    ' ConfigurationManager calls Create the first time and keeps the result, so
                    ' later reads share one instance. With no such section this is Nothing, and
                    ' the properties below throw a NullReferenceException.
                    Return CType(ConfigurationManager.GetSection("ADConfiguration"), ADConfiguration)
                End Get
            End Property

            ''' <summary>
            ''' Hands out the cached list itself, so a caller's changes are seen by every later
            ''' caller.
            ''' </summary>
            Public Shared ReadOnly Property ADProviders() As List(Of ADProvider)
                Get
                    Return Current._providers
                End Get
            End Property

            Public Shared ReadOnly Property Fields() As Global.Lorvavex.ADImport.Configuration.Fields
                Get
                    Return Current._fields
                End Get
            End Property

            ''' <summary>
            ''' Reads the add elements under ADProviders and under Fields in document order, each
            ''' through ConfigurationReader.Fill; a section with neither gives two empty lists.
            ''' </summary>
            Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As XmlNode) As Object Implements IConfigurationSectionHandler.Create
                Dim result As New ADConfiguration
                For Each node As XmlNode In section.SelectNodes("ADProviders/add")
                    result._providers.Add(ConfigurationReader.Fill(New ADProvider, node))
                Next
                For Each node As XmlNode In section.SelectNodes("Fields/add")
                    result._fields.Add(ConfigurationReader.Fill(New Field, node))
                Next
                Return result
            End Function

        End Class

    End Namespace

    ''' <summary>
    ''' What an import from one AD provider does, named by the provider's ImportAlias.
    ''' </summary>
    Public Class ImportConfig
        ''' <summary>
        ''' GetConfiguration matches this against a provider's ImportAlias, ignoring case.
        ''' </summary>
        Public Property [Alias] As String = ""
        Public Property ImportUsers As Boolean
        Public Property ImportRoles As Boolean
        Public Property UpdateUserData As Boolean
        Public Property UpdateRoleUsers As Boolean
        Public Property UserLocationId As Integer
        ''' <summary>
        ''' Stays -1 when the Import element has no such attribute; UserLocationId falls back to 0.
        ''' </summary>
        Public Property RolesSubportalId As Integer = -1
    End Class

    ''' <summary>
    ''' The LorvavexImportConfiguration section: the program's settings as its attributes, and an
    ''' Import element for each provider alias.
    ''' </summary>
    Public Class LorvavexImportConfiguration
        Implements IConfigurationSectionHandler

        Public Class Values
            Public Property WriteDetailedLog As Boolean
            Public Property SilentMode As Boolean
            Public Property MaxItems As Integer
            Public Property DefaultPassword As String = ""
            Public Property LicenseFilePath As String = ""
            ''' <summary>
            ''' Relative by default, so the logs go to a "logs" folder under the current directory.
            ''' </summary>
            Public Property LogFolder As String = "logs"
            ''' <summary>
            ''' Read-only, so only Create's loop over Import elements fills it.
            ''' </summary>
            Public ReadOnly Property [Imports] As New List(Of ImportConfig)
        End Class

        Private Shared ReadOnly Property Current() As Values
            Get
                Return CType(ConfigurationManager.GetSection("LorvavexImportConfiguration"), Values)
            End Get
        End Property

        ''' <summary>
        ''' Each of these reads through Current on every call.
        ''' </summary>
        Public Shared ReadOnly Property WriteDetailedLog() As Boolean
            Get
                Return Current.WriteDetailedLog
            End Get
        End Property
        Public Shared ReadOnly Property SilentMode() As Boolean
            Get
                Return Current.SilentMode
            End Get
        End Property
        Public Shared ReadOnly Property MaxItems() As Integer
            Get
                Return Current.MaxItems
            End Get
        End Property
        Public Shared ReadOnly Property DefaultPassword() As String
            Get
                Return Current.DefaultPassword
            End Get
        End Property
        Public Shared ReadOnly Property LicenseFilePath() As String
            Get
                Return Current.LicenseFilePath
            End Get
        End Property
        Public Shared ReadOnly Property LogFolder() As String
            Get
                Return Current.LogFolder
            End Get
        End Property

        ''' <summary>
        ''' The import settings of a provider alias, or Nothing when it has none.
        ''' </summary>
        Public Shared Function GetConfiguration(ByVal ImportAlias As String) As ImportConfig
            ' The first Import in document order wins, so a later one with the same alias is never
            ' used; an ImportAlias of "corp" finds Alias="CORP".
            Return Current.Imports.FirstOrDefault(Function(i) i.Alias.Equals(ImportAlias, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As XmlNode) As Object Implements IConfigurationSectionHandler.Create
            ' The section's own attributes set WriteDetailedLog, MaxItems and the rest; Values
            ' starts with the defaults, such as "logs" for LogFolder.
            Dim result As Values = ConfigurationReader.Fill(New Values, section)
            ' Only Import elements directly under the section are read.
            For Each node As XmlNode In section.SelectNodes("Import")
                result.Imports.Add(ConfigurationReader.Fill(New ImportConfig, node))
            Next
            Return result
        End Function

    End Class

    Friend Module ConfigurationReader

        ''' <summary>
        ''' Sets each property of Target that an attribute of the element names.
        ''' </summary>
        Public Function Fill(Of T)(ByVal Target As T, ByVal Element As XmlNode) As T
            For Each attribute As XmlAttribute In Element.Attributes
                ' Public instance properties only, in any case: an attribute maxitems sets
                ' MaxItems.
                Dim p As Reflection.PropertyInfo = GetType(T).GetProperty(attribute.Name, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
                ' An attribute that names no property stops the section from loading rather than
                ' being ignored.
                If p Is Nothing Then Throw New ConfigurationErrorsException("Unknown setting " & attribute.Name, Element)
                ' Converts with the invariant culture: MaxItems="1000" gives 1000 and
                ' SilentMode="true" gives True, while "yes" for a Boolean throws a
                ' FormatException.
                p.SetValue(Target, Convert.ChangeType(attribute.Value, p.PropertyType, Globalization.CultureInfo.InvariantCulture), Nothing)
            Next
            ' Returns the same Target it filled, so Create can add the result straight to its
            ' lists.
            Return Target
        End Function

    End Module

End Namespace
