Imports DrataVia.Monitoring
Imports DrataVia.Data
Imports DrataVia.Library

Public Class Style
    ''' <summary>
    ''' Created once, when Style is first used. Every public method of Style, Patterns and
    ''' Management forwards to this instance.
    ''' </summary>
    Private Shared _MenuStyleManager As New MenuStyleManager
#Region "Menu Style Management Members"
    Public Shared Function AddMenuStyle(ByVal MenuStyleInfo As DrataVia.ValueObjects.MenuStyle) As Integer
        Return _MenuStyleManager.AddMenuStyle(MenuStyleInfo)
    End Function
    Public Shared Function DeleteMenuStyle(ByVal MenuStyleId As Integer) As Boolean
        Return _MenuStyleManager.DeleteMenuStyle(MenuStyleId)
    End Function
    Public Shared Function GetMenuStyle(ByVal Id As Integer, Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.MenuStyle
        Return _MenuStyleManager.GetMenuStyle(Id, FullRetrieve)
    End Function
    Public Shared Function GetMenuStylebyAlias(ByVal StyleAlias As String, Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.MenuStyle
        Return _MenuStyleManager.GetMenuStylebyAlias(StyleAlias, FullRetrieve)
    End Function
    Public Shared Function UpdateMenuStyle(ByVal MenuStyleInfo As DrataVia.ValueObjects.MenuStyle) As Boolean
        Return _MenuStyleManager.UpdateMenuStyle(MenuStyleInfo)
    End Function
    ''' <summary>
    ''' MaximumRows and StartRowIndex go straight to DataMapping as row count and row offset. For
    ''' example, rows 21 to 30 are MaximumRows 10 with StartRowIndex 20. Menu lists in Configuration
    ''' take a page index instead.
    ''' </summary>
    Public Shared Function ListMenuStyle(Optional ByVal SortFields As System.Collections.IList = Nothing, Optional ByVal ListFilters As System.Collections.IList = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As System.Collections.ArrayList
        Return _MenuStyleManager.ListMenuStyle(SortFields, ListFilters, MaximumRows, StartRowIndex)
    End Function
    ''' <summary>
    ''' True when the fully loaded style has at least one menu in its Menus collection. False both
    ''' for an unused style and when loading fails.
    ''' </summary>
    Public Shared Function IsInUse(ByVal StyleId As Integer) As Boolean
        Return _MenuStyleManager.IsInUse(StyleId)
    End Function
#End Region
#Region "Menu Style Patterns Members"
    ''' <summary>
    ''' Static entry points for menu patterns, the records that a style's RootPattern, SubPattern
    ''' and SelPattern refer to.
    ''' </summary>
    Public Class Patterns
        Public Shared Function AddMenuPattern(ByVal MenuPatternInfo As DrataVia.ValueObjects.MenuPattern) As Integer
            Return _MenuStyleManager.AddMenuPattern(MenuPatternInfo)
        End Function
        Public Shared Function DeleteMenuPattern(ByVal MenuPatternId As Integer) As Boolean
            Return _MenuStyleManager.DeleteMenuPattern(MenuPatternId)
        End Function
        Public Shared Function GetMenuPattern(ByVal Id As Integer, Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.MenuPattern
            Return _MenuStyleManager.GetMenuPattern(Id, FullRetrieve)
        End Function
        Public Shared Function FindMenuPattern(ByVal PropertyName As String, ByVal PropertyValue As String, Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.MenuPattern
            Return _MenuStyleManager.FindMenuPattern(PropertyName, PropertyValue, FullRetrieve)
        End Function
        Public Shared Function UpdateMenuPattern(ByVal MenuPatternInfo As DrataVia.ValueObjects.MenuPattern) As Boolean
            Return _MenuStyleManager.UpdateMenuPattern(MenuPatternInfo)
        End Function
        Public Shared Function ListMenuPattern(Optional ByVal SortFields As System.Collections.IList = Nothing, Optional ByVal ListFilters As System.Collections.IList = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As System.Collections.ArrayList
            Return _MenuStyleManager.ListMenuPattern(SortFields, ListFilters, MaximumRows, StartRowIndex)
        End Function
        Public Shared Function PatternIsInUse(ByVal PatternId As Integer) As Boolean
            Return _MenuStyleManager.PatternIsInUse(PatternId)
        End Function

        ''' <summary>
        ''' Returns the Styles collection of the fully loaded pattern, or Nothing if loading throws.
        ''' </summary>
        Public Shared Function PatternStyles(ByVal PatternId As Integer) As System.Collections.Generic.IList(Of DrataVia.ValueObjects.MenuStyle)
            Return _MenuStyleManager.PatternStyles(PatternId)
        End Function
    End Class
#End Region
#Region "Menu Style Management Members"
    ''' <summary>
    ''' Import and export of styles as binary-serialized strings, either in memory or in a file. The
    ''' object overload is what Configuration uses when exporting a menu's default style.
    ''' </summary>
    Public Class Management
        Public Shared Function ExportMenuStyletoFile(ByVal MenuStyleAlias As String, ByVal Filename As String) As Boolean
            Return _MenuStyleManager.ExportMenuStyletoFile(MenuStyleAlias, Filename)
        End Function
        Public Shared Function ExportMenuStyletoMemory(ByVal MenuStyleAlias As String) As String
            Return _MenuStyleManager.ExportMenuStyletoMemory(MenuStyleAlias)
        End Function
        Public Shared Function ExportMenuStyletoMemory(ByVal MenuStyleObject As DrataVia.ValueObjects.MenuStyle) As String
            Return _MenuStyleManager.ExportMenuStyletoMemory(MenuStyleObject)
        End Function
        Public Shared Function ImportsMenuStyleFromFile(ByVal Filename As String) As Integer
            Return _MenuStyleManager.ImportsMenuStyleFromFile(Filename)
        End Function
        Public Shared Function ImportMenuStylefromMemory(ByVal MenuStyleInfo As String) As Integer
            Return _MenuStyleManager.ImportMenuStylefromMemory(MenuStyleInfo)
        End Function
    End Class
#End Region

#Region "Menu Style Manager"
    Private Class MenuStyleManager
#Region "Constructor"
        ''' <summary>
        ''' When WFFramework.ConnectionAlias is set, MenuPattern and MenuStyle are mapped to that
        ''' connection. This mirrors the menu manager's constructor for Menu and MenuItem.
        ''' </summary>
        Public Sub New()
            Dim ConnectionAlias As String
            ConnectionAlias = Settings.GetSetting("WFFramework.ConnectionAlias", "")
            If ConnectionAlias <> "" Then
                DataMapping.AddConnStringMapping(GetType(DrataVia.ValueObjects.MenuPattern).FullName, ConnectionAlias)
                DataMapping.AddConnStringMapping(GetType(DrataVia.ValueObjects.MenuStyle).FullName, ConnectionAlias)
            End If
        End Sub
#End Region
#Region "Menu Style Patterns Members"
        ''' <summary>
        ''' Returns the Id present on the pattern after AddItem, or -1 when the add throws. Unlike
        ''' the style methods, no audit event is raised on success.
        ''' </summary>
        Public Function AddMenuPattern(ByVal MenuPatternInfo As DrataVia.ValueObjects.MenuPattern) As Integer
            Try
                DataMapping.AddItem(MenuPatternInfo, "")
                Return MenuPatternInfo.Id
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "MenuPattern Management", "AddMenuPattern Error : " & ex.Message, DrataVia.Monitoring.EventCodes.MethodFailed, ex)
                Return -1
            End Try
        End Function
        Public Function DeleteMenuPattern(ByVal MenuPatternId As Integer) As Boolean
            Try
                ' Deletes by type and id without loading the pattern and without calling
                ' PatternIsInUse first.
                DataMapping.DeleteItem(GetType(DrataVia.ValueObjects.MenuPattern), MenuPatternId, "")
                Return True
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "MenuPattern Management", "DeleteMenuPattern Error : " & ex.Message, DrataVia.Monitoring.EventCodes.MethodFailed, ex)
                Return False
            End Try
        End Function
        Public Function GetMenuPattern(ByVal Id As Integer, Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.MenuPattern
            Try
                Dim MenuPatternInfo As New DrataVia.ValueObjects.MenuPattern
                ' Returns the pattern filled by GetItem. Nothing is returned only when an
                ' exception is caught, so callers test Id for a pattern that was not found.
                DataMapping.GetItem(MenuPatternInfo, Id, "", FullRetrieve, False)
                Return MenuPatternInfo
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "MenuPattern Management", "GetMenuPattern Error : " & ex.Message, DrataVia.Monitoring.EventCodes.MethodFailed, ex)
                Return Nothing
            End Try
        End Function
        Public Function FindMenuPattern(ByVal PropertyName As String, ByVal PropertyValue As String, Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.MenuPattern
            Try
                Dim MenuPatternInfo As New DrataVia.ValueObjects.MenuPattern
                ' The lookup is by an arbitrary property. ImportMenuStylefromMemory uses
                ' FindMenuPattern("Name", ...) to match patterns by name.
                DataMapping.FindItem(MenuPatternInfo, PropertyValue, PropertyName, "", FullRetrieve, False)
                Return MenuPatternInfo
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "MenuPattern Management", "GetMenuPattern Error : " & ex.Message, DrataVia.Monitoring.EventCodes.MethodFailed, ex)
                Return Nothing
            End Try
        End Function
        Public Function UpdateMenuPattern(ByVal MenuPatternInfo As DrataVia.ValueObjects.MenuPattern) As Boolean
            Try
                DataMapping.UpdateItem(MenuPatternInfo, "")
                Return True
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "MenuPattern Management", "UpdateMenuPattern Error : " & ex.Message, DrataVia.Monitoring.EventCodes.MethodFailed, ex)
                Return False
            End Try
        End Function
        Public Function ListMenuPattern(Optional ByVal SortFields As System.Collections.IList = Nothing, Optional ByVal ListFilters As System.Collections.IList = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As System.Collections.ArrayList
            Try
                ' Patterns take no sub filters, so Nothing is passed in that position.
                Return DataMapping.ListItems(GetType(DrataVia.ValueObjects.MenuPattern), "", False, SortFields, ListFilters, Nothing, MaximumRows, StartRowIndex)
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "MenuPattern Management", "ListMenuPattern Error : " & ex.Message, DrataVia.Monitoring.EventCodes.MethodFailed, ex)
                Return Nothing
            End Try
        End Function
        Public Function PatternIsInUse(ByVal PatternId As Integer) As Boolean
            Try
                Dim MenuPatternInfo As New DrataVia.ValueObjects.MenuPattern
                ' A full retrieve is needed so that the Styles collection is loaded before it is
                ' counted. Any failure, including a missing collection, is reported as False.
                DataMapping.GetItem(MenuPatternInfo, PatternId, "", True, False)
                If MenuPatternInfo.Styles.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "MenuPattern Management", "PatternIsInUse Error : " & ex.Message, DrataVia.Monitoring.EventCodes.MethodFailed, ex)
                Return False
            End Try
        End Function

        Public Function PatternStyles(ByVal PatternId As Integer) As System.Collections.Generic.IList(Of DrataVia.ValueObjects.MenuStyle)
            Try
                Dim MenuPatternInfo As New DrataVia.ValueObjects.MenuPattern
                DataMapping.GetItem(MenuPatternInfo, PatternId, "", True, False)
                Return MenuPatternInfo.Styles
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "MenuPattern Management", "PatternIsInUse Error : " & ex.Message, DrataVia.Monitoring.EventCodes.MethodFailed, ex)
                Return Nothing
            End Try
        End Function
#End Region
#Region "Menu Style Management Members"
        Public Function AddMenuStyle(ByVal MenuStyleInfo As DrataVia.ValueObjects.MenuStyle) As Integer
            Try
                DataMapping.AddItem(MenuStyleInfo, "")
                ' Successful style changes are logged as SecurityAudit events under
                ' MenuManagement. Failures use MethodFailed.
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.SecurityAudit, "AddMenuStyle", "Name : " & MenuStyleInfo.StyleAlias, DrataVia.Monitoring.EventCodes.MenuManagement, Nothing)
                Return MenuStyleInfo.Id
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "MenuStyle Management", "AddMenuStyle Error : " & ex.Message, DrataVia.Monitoring.EventCodes.MethodFailed, ex)
                Return -1
            End Try
        End Function
        Public Function DeleteMenuStyle(ByVal MenuStyleId As Integer) As Boolean
            Try
                ' The in-use check has to run before the delete, because afterwards the style can
                ' no longer be loaded with its menus. Clearing the menu cache drops cached menus
                ' that still hold this style.
                If IsInUse(MenuStyleId) Then Menus.Configuration.ClearMenuCache()
                DataMapping.DeleteItem(GetType(DrataVia.ValueObjects.MenuStyle), MenuStyleId, "")
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.SecurityAudit, "DeleteMenuStyle", "Id : " & MenuStyleId, DrataVia.Monitoring.EventCodes.MenuManagement, Nothing)
                Return True
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "MenuStyle Management", "DeleteMenuStyle Error : " & ex.Message, DrataVia.Monitoring.EventCodes.MethodFailed, ex)
                Return False
            End Try
        End Function
        Public Function GetMenuStyle(ByVal Id As Integer, Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.MenuStyle
            Try
                Dim MenuStyleInfo As New DrataVia.ValueObjects.MenuStyle
                DataMapping.GetItem(MenuStyleInfo, Id, "", FullRetrieve, False)
                Return MenuStyleInfo
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "MenuStyle Management", "GetMenuStyle Error : " & ex.Message, DrataVia.Monitoring.EventCodes.MethodFailed, ex)
                Return Nothing
            End Try
        End Function
        Public Function GetMenuStylebyAlias(ByVal StyleAlias As String, Optional ByVal FullRetrieve As Boolean = False) As DrataVia.ValueObjects.MenuStyle
            Try
                Dim MenuStyleInfo As New DrataVia.ValueObjects.MenuStyle
                ' The lookup is by StyleAlias. Callers such as Configuration and the import below
                ' test Id > 0 to detect a missing alias.
                DataMapping.FindItem(MenuStyleInfo, StyleAlias, "StyleAlias", "", FullRetrieve, False)
                Return MenuStyleInfo
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "MenuStyle Management", "GetMenuStylebyAlias Error : " & ex.Message, DrataVia.Monitoring.EventCodes.MethodFailed, ex)
                Return Nothing
            End Try
        End Function

        Public Function UpdateMenuStyle(ByVal MenuStyleInfo As DrataVia.ValueObjects.MenuStyle) As Boolean
            Try
                DataMapping.UpdateItem(MenuStyleInfo, "")
                ' The cache is cleared after the update, and only when some menu uses the style,
                ' so cached menus reload with the new style values.
                If IsInUse(MenuStyleInfo.Id) Then Menus.Configuration.ClearMenuCache()
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.SecurityAudit, "UpdateMenuStyle", "Name : " & MenuStyleInfo.StyleAlias, DrataVia.Monitoring.EventCodes.MenuManagement, Nothing)
                Return True
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "MenuStyle Management", "UpdateMenuStyle Error : " & ex.Message, DrataVia.Monitoring.EventCodes.MethodFailed, ex)
                Return False
            End Try
        End Function
        Public Function ListMenuStyle(Optional ByVal SortFields As System.Collections.IList = Nothing, Optional ByVal ListFilters As System.Collections.IList = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As System.Collections.ArrayList
            Try
                Return DataMapping.ListItems(GetType(DrataVia.ValueObjects.MenuStyle), "", False, SortFields, ListFilters, Nothing, MaximumRows, StartRowIndex)
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "MenuStyle Management", "ListMenuStyle Error : " & ex.Message, DrataVia.Monitoring.EventCodes.MethodFailed, ex)
                Return Nothing
            End Try
        End Function
        Public Function IsInUse(ByVal StyleId As Integer) As Boolean
            Try
                Dim MenuStyleInfo As DrataVia.ValueObjects.MenuStyle
                ' Loaded with FullRetrieve so that Menus is populated. If GetMenuStyle returns
                ' Nothing, the exception this causes is caught and reported as False.
                MenuStyleInfo = GetMenuStyle(StyleId, True)
                If MenuStyleInfo.Menus.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                DrataVia.Monitoring.Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "MenuStyle Management", "IsInUse Error : " & ex.Message, DrataVia.Monitoring.EventCodes.MethodFailed, ex)
                Return False
            End Try

        End Function
#End Region
#Region "ImportExport Members"
        ''' <summary>
        ''' Both arguments must be non-empty. An empty export string means the alias was not found
        ''' or serialization failed, and no file is written.
        ''' </summary>
        Public Function ExportMenuStyletoFile(ByVal menuStyleAlias As String, ByVal Filename As String) As Boolean
            Try
                If String.IsNullOrEmpty(Filename) Then
                    Return False
                End If
                If String.IsNullOrEmpty(menuStyleAlias) Then
                    Return False
                End If
                Dim StyleInfo As String = ExportMenuStyletoMemory(menuStyleAlias)
                If StyleInfo = "" Then
                    Return False
                End If
                Files.WriteFile(Filename, StyleInfo, "", Nothing)
                Return True
            Catch ex As Exception
                Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "Menu Style Export", ex.ToString, EventCodes.MethodFailed, ex)
                Return False
            End Try
        End Function
        Public Function ExportMenuStyletoMemory(ByVal MenuStyleAlias As String) As String
            Try
                If String.IsNullOrEmpty(MenuStyleAlias) Then
                    Return ""
                End If
                Dim StyleInfo As New DrataVia.ValueObjects.MenuStyle
                ' A full retrieve, so the serialized copy carries the style's patterns for
                ' ImportMenuStylefromMemory to rebuild.
                DataMapping.FindItem(StyleInfo, MenuStyleAlias, "StyleAlias", "", True, True)
                If StyleInfo.Id < 1 Then
                    Return ""
                End If
                Return Objects.ConvertObjectToString(StyleInfo, System.Configuration.SettingsSerializeAs.Binary)
            Catch ex As Exception
                Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "Menu Style Export", ex.ToString, EventCodes.MethodFailed, ex)
                Return ""
            End Try
        End Function
        Public Function ExportMenuStyletoMemory(ByVal MenuStyleObject As DrataVia.ValueObjects.MenuStyle) As String
            Try
                If MenuStyleObject Is Nothing Then Return ""
                Dim StyleInfo As New DrataVia.ValueObjects.MenuStyle
                ' The given style is cloned into a new object before serialization. A style with
                ' Id below 1, such as one never saved, exports as "".
                Objects.CloneObject(StyleInfo, MenuStyleObject, False)
                If StyleInfo.Id < 1 Then
                    Return ""
                End If
                Return Objects.ConvertObjectToString(StyleInfo, System.Configuration.SettingsSerializeAs.Binary)
            Catch ex As Exception
                Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "Menu Style Export", ex.ToString, EventCodes.MethodFailed, ex)
                Return ""
            End Try
        End Function
        Public Function ImportsMenuStyleFromFile(ByVal Filename As String) As Integer
            Try
                ' With an empty filename, the function falls through to the end and returns its
                ' Integer default of 0.
                If Not String.IsNullOrEmpty(Filename) Then
                    Dim buffer As String = Files.ReadFile(Filename, "", Nothing)
                    Return ImportMenuStylefromMemory(buffer)
                End If
            Catch ex As Exception
                Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "Menu Style Import", ex.ToString, EventCodes.MethodFailed, ex)
                Return 0
            End Try
        End Function
        ''' <summary>
        ''' Rebuilds a style from serialized data in a fixed order: root pattern, then sub pattern,
        ''' then sel pattern, then the style itself. Later steps reuse ids assigned by earlier ones.
        ''' Patterns are matched by Name and the style by StyleAlias; matches are updated and the
        ''' rest are added. Returns the style's id, or 0 when the data cannot be read, has no alias,
        ''' or any step throws.
        ''' </summary>
        Public Function ImportMenuStylefromMemory(ByVal MenuStyleInfo As String) As Integer
            Try
                Dim StyleInfo As DrataVia.ValueObjects.MenuStyle
                Dim parentStyleInfo As DrataVia.ValueObjects.MenuStyle
                Dim tryPatternInfo As DrataVia.ValueObjects.MenuPattern
                StyleInfo = Objects.GetObjectFromString(GetType(DrataVia.ValueObjects.MenuStyle), System.Configuration.SettingsSerializeAs.Binary, MenuStyleInfo)
                If StyleInfo Is Nothing Then
                    Return 0
                End If
                If StyleInfo.StyleAlias = "" Then
                    Return 0
                End If
                'Import the RootPattern for this style
                'First, check whether or not we have a root Pattern with this name in the database.
                tryPatternInfo = FindMenuPattern("Name", StyleInfo.RootPattern.Name, True)
                If Not tryPatternInfo Is Nothing AndAlso tryPatternInfo.Id > 0 Then
                    'We are already using this Id and Name
                    StyleInfo.RootPattern.Id = tryPatternInfo.Id
                    ' The stored pattern's style lists are copied onto the imported pattern, so
                    ' the update keeps them rather than writing the lists carried in the imported
                    ' data.
                    StyleInfo.RootPattern.RootStyles = tryPatternInfo.RootStyles
                    StyleInfo.RootPattern.SelStyles = tryPatternInfo.SelStyles
                    StyleInfo.RootPattern.SubStyles = tryPatternInfo.SubStyles
                    DataMapping.UpdateItem(StyleInfo.RootPattern, "")
                Else
                    ' With no pattern of this name, the style lists are cleared and Id is reset to
                    ' 0 before AddItem, so the pattern is added as a new record without links
                    ' copied from the source.
                    StyleInfo.RootPattern.RootStyles = Nothing
                    StyleInfo.RootPattern.SelStyles = Nothing
                    StyleInfo.RootPattern.SubStyles = Nothing
                    StyleInfo.RootPattern.Id = 0
                    DataMapping.AddItem(StyleInfo.RootPattern, "")
                End If
                'Import the SubPattern for this style
                'First, check whether or not we have a Sub Pattern with this name in the database.
                'because patterns have unique names, there's little point in inspecting the Id as well.
                If StyleInfo.SubPattern.Name = StyleInfo.RootPattern.Name Then
                    ' A sub pattern that shares the root's name reuses the id just assigned. For
                    ' example, with root "Blue" and sub "Blue", no second lookup or write is made
                    ' for the sub pattern.
                    StyleInfo.SubPattern.Id = StyleInfo.RootPattern.Id
                Else
                    tryPatternInfo = FindMenuPattern("Name", StyleInfo.SubPattern.Name, True)
                    If Not tryPatternInfo Is Nothing AndAlso tryPatternInfo.Id > 0 Then
                        'We are already using this Id and Name
                        StyleInfo.SubPattern.RootStyles = tryPatternInfo.RootStyles
                        StyleInfo.SubPattern.SelStyles = tryPatternInfo.SelStyles
                        StyleInfo.SubPattern.SubStyles = tryPatternInfo.SubStyles
                        StyleInfo.SubPattern.Id = tryPatternInfo.Id

                        DataMapping.UpdateItem(StyleInfo.SubPattern, "")
                    Else
                        StyleInfo.SubPattern.RootStyles = Nothing
                        StyleInfo.SubPattern.SelStyles = Nothing
                        StyleInfo.SubPattern.SubStyles = Nothing
                        StyleInfo.SubPattern.Id = 0
                        DataMapping.AddItem(StyleInfo.SubPattern, "")
                    End If
                End If
                'Import the SelPattern for this style
                'First, check whether or not we have a Sel Pattern with this name in the database.
                'because patterns have unique names, there's little point in inspecting the Id as well.
                If StyleInfo.SelPattern.Name = StyleInfo.RootPattern.Name Then
                    StyleInfo.SelPattern.Id = StyleInfo.RootPattern.Id
                Else
                    ' The sel pattern is compared with the root first and then with the sub
                    ' pattern, reusing whichever id was already settled. Only a third distinct
                    ' name is looked up.
                    If StyleInfo.SelPattern.Name = StyleInfo.SubPattern.Name Then
                        StyleInfo.SelPattern.Id = StyleInfo.SubPattern.Id
                    Else
                        tryPatternInfo = FindMenuPattern("Name", StyleInfo.SelPattern.Name, True)
                        If Not tryPatternInfo Is Nothing AndAlso tryPatternInfo.Id > 0 Then
                            'We are already using this Id and Name
                            StyleInfo.SelPattern.Id = tryPatternInfo.Id
                            StyleInfo.SelPattern.RootStyles = tryPatternInfo.RootStyles
                            StyleInfo.SelPattern.SelStyles = tryPatternInfo.SelStyles
                            StyleInfo.SelPattern.SubStyles = tryPatternInfo.SubStyles
                            DataMapping.UpdateItem(StyleInfo.SelPattern, "")
                        Else
                            StyleInfo.SelPattern.RootStyles = Nothing
                            StyleInfo.SelPattern.SelStyles = Nothing
                            StyleInfo.SelPattern.SubStyles = Nothing
                            StyleInfo.SelPattern.Id = 0
                            DataMapping.AddItem(StyleInfo.SelPattern, "")
                        End If
                    End If
                End If
                'Import the current style
                'First, check whether or not we have a Style with this alias in the database;
                'if so, update it, otherwise add a new one.
                parentStyleInfo = GetMenuStylebyAlias(StyleInfo.StyleAlias, True)
                ' An existing style keeps its own Id and alias. Only OpenOnClick and the three
                ' resolved patterns are copied onto it before the update.
                If Not parentStyleInfo Is Nothing AndAlso parentStyleInfo.Id > 0 Then
                    'We are already using this alias
                    parentStyleInfo.OpenOnClick = StyleInfo.OpenOnClick
                    parentStyleInfo.RootPattern = StyleInfo.RootPattern
                    parentStyleInfo.SelPattern = StyleInfo.SelPattern
                    parentStyleInfo.SubPattern = StyleInfo.SubPattern
                    DataMapping.UpdateItem(parentStyleInfo, "")
                Else
                    'import cloned item
                    parentStyleInfo = New DrataVia.ValueObjects.MenuStyle
                    parentStyleInfo.StyleAlias = StyleInfo.StyleAlias
                    parentStyleInfo.OpenOnClick = StyleInfo.OpenOnClick
                    parentStyleInfo.RootPattern = StyleInfo.RootPattern
                    parentStyleInfo.SelPattern = StyleInfo.SelPattern
                    parentStyleInfo.SubPattern = StyleInfo.SubPattern
                    DataMapping.AddItem(parentStyleInfo, "")
                End If
                ' This id is what Configuration's menu import uses to reload the menu's
                ' DefaultStyle.
                Return parentStyleInfo.Id
            Catch ex As Exception
                Events.Raise(DrataVia.Monitoring.EventTypes.MethodFailed, "Menu Style Import", ex.ToString, EventCodes.MethodFailed, ex)
                Return 0
            End Try
        End Function
#End Region

    End Class
#End Region

End Class
