' Turns a configured menu, looked up by alias, into one of four outputs: a client-side script that
' builds the menu through page script functions, an ASP.NET site map XML document, a nested UL/LI
' list, or lists of copied MenuItem objects. Most public entry points run the same sequence of
' checks: configuration found, menu-wide Readers held, at least one item. They then settle the
' culture against the menu's Languages and hide items by LocalOnly, Readers and hidden ancestors.
' Items are placed by their Hierarchy string, three characters per level, so a key's prefix is its
' parent's key. The script path keeps running state between RenderMenuItem calls in three request
' Items keys (WFMENUROOT, WFMENUBREAK, WFCHILDMENUS), so items must be rendered deepest level
' first and in key order. GetMenuText supplies every visible label and translates it when the
' item's language differs from the culture.
Imports System.Web.HttpContext
Imports DrataVia.Data
Imports DrataVia.Globalization
Imports DrataVia.Library
Imports DrataVia.Monitoring
Imports DrataVia.Security
Imports DrataVia.ValueObjects
Imports System.Threading

''' <summary>
''' Holds only shared functions and no shared fields; per-render state lives in the current
''' request's Items, not on the class.
''' </summary>
Public Class MenuRender

#Region "Menu Render Public Functions"
    ''' <summary>
    ''' Returns a DIV holding one script block: style objects first, then one menuname block per
    ''' group of siblings with an adicionaItem call per item, and finally a montaMenus call. An
    ''' empty string means nothing is to be shown. MenuName, when given, replaces MenuAlias in every
    ''' script identifier, while MenuAlias stays the request parameter and the query name added to
    ''' item URLs. Disable leaves every item without a URL.
    ''' </summary>
    Public Shared Function RenderMenuScripts(ByVal MenuAlias As String, Optional ByVal MenuStyleAlias As String = "", Optional ByVal MenuName As String = "", Optional ByVal ImagePath As String = "", _
                                                Optional ByVal Culture As String = "", Optional ByVal Disable As Boolean = False) As String

        Events.Raise(EventTypes.Debug, "MenuScripts", "MenuScriptStarted", EventCodes.MENU_SCRIPT_STARTED, Nothing)
        ' An empty alias stops before any configuration lookup.
        If String.IsNullOrEmpty(MenuAlias) Then
            Events.Raise(EventTypes.Debug, "MenuScripts", "MenuScriptAborted", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Return ""
        End If
        'Start New Feature in MenyRender Library
        Dim sMenuPatterns As Hashtable
        Dim IsHidden As Boolean
        Dim counter As Integer
        ' MenuStyleAlias is passed on to pick the style; a menu that is not found and a menu with
        ' an Id below 1 both count as not configured.
        Dim thisMenu As Menu = Configuration.GetMenuConfigbyAlias(MenuAlias, MenuStyleAlias, True)
        If thisMenu Is Nothing OrElse thisMenu.Id < 1 Then
            Events.Raise(EventTypes.Debug, "MenuScripts", "MenuScriptAborted", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Events.Raise(EventTypes.Error, "MenuScripts", "Menu Configuration not found", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Return ""
        End If
        ' The menu-wide Readers list is checked only when it is set, so an empty Readers opens the
        ' menu to every user; each item's own Readers is still checked in the loop below.
        If thisMenu.Readers <> "" And Not (Credentials.IsInRoles(thisMenu.Readers, ";")) Then
            'Not Allowed
            Events.Raise(EventTypes.Debug, "MenuScripts", "MenuScriptAborted - User not allowed", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            ' The user name only feeds the log message; an unauthenticated request logs as
            ' Anonymous.
            Dim UserName As String = "Anonymous"
            If System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then UserName = System.Web.HttpContext.Current.User.Identity.Name
            Events.Raise(EventTypes.Error, "MenuScripts", String.Format("User {0} cannot access menu {1}", UserName, MenuAlias), EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Return ""
        End If
        ' A menu with no items returns empty before any script is built.
        If thisMenu.Items.Count = 0 Then
            Events.Raise(EventTypes.Debug, "MenuScripts", "MenuScriptAborted - User not allowed", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Dim UserName As String = "Anonymous"
            If System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then UserName = System.Web.HttpContext.Current.User.Identity.Name
            Events.Raise(EventTypes.Error, "MenuScripts", String.Format("Menu {0} has no items", MenuAlias), EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Return ""
        End If
        ' Culture is kept only if its first two characters match the first two of some entry in
        ' the semicolon-separated Languages; for example 'pt-BR' against 'en-US;pt-PT' matches on
        ' 'pt'. When the menu lists no languages, the given culture is kept as is.
        If thisMenu.Languages.Trim <> "" And Culture <> "" Then
            Dim sLanguages() As String = thisMenu.Languages.Split(";")  ' Supported Languages
            Dim GotLanguage As Boolean = False
            For z As Short = 0 To UBound(sLanguages) Step 1
                If Culture.Substring(0, 2) = sLanguages(z).Substring(0, 2) Then
                    GotLanguage = True
                    Exit For
                End If
            Next
            If Not GotLanguage Then Culture = ""
        End If
        ' A culture that is empty or has no match falls back to Settings.currentCulture before any
        ' label is translated.
        If Culture = "" Then Culture = Settings.currentCulture
        'End New Feature
        Dim sMenuRender As New System.Text.StringBuilder("<DIV>")
        Dim nMenuName As String = MenuAlias
        ' MenuName separates the script identifiers from the menu that is looked up, so two
        ' renders of one menu can use distinct identifiers.
        If MenuName <> "" Then nMenuName = MenuName  ' In case you want to send a separate name for MenuType and Menu Name

        sMenuRender.Append(vbCrLf)
        sMenuRender.Append("<script language=""JavaScript"">")
        sMenuRender.Append(vbCrLf)
        sMenuRender.Append(vbCrLf)
        ' Style objects are written only for patterns with a positive Id; their names, RS_ or SS_
        ' plus the menu name, are what the style= lines from GetMenuPatterns refer to.
        If thisMenu.DefaultStyle.RootPattern.Id > 0 Then sMenuRender.Append(CreatePatternScript(thisMenu.DefaultStyle.RootPattern, "RS_" & nMenuName, ImagePath))
        If thisMenu.DefaultStyle.SubPattern.Id > 0 Then sMenuRender.Append(CreatePatternScript(thisMenu.DefaultStyle.SubPattern, "SS_" & nMenuName, ImagePath))
        Dim SelectedPath As String = ""
        Dim RequestValue As String = 0
        ' HeightRoot counts the visible root items; if it stays 0, the whole result is dropped at
        ' the end.
        Dim HeightRoot As Short = 0
        Dim HeightRowRoot As Short = 0
        ' RenderMenuItem appends MenuAlias=Id to every item URL, so after a click this reads back
        ' the chosen item's Id, and the loop below derives the highlighted root from it.
        If Not String.IsNullOrEmpty(Current.Request(MenuAlias)) Then RequestValue = Current.Request(MenuAlias)

        Dim HiddenItems As New ArrayList
        ' Items are grouped by level (Hierarchy length divided by three, truncated) and sorted by
        ' Hierarchy inside each level; for example '002', '001001' and '001' become level 1
        ' holding '001','002' and level 2 holding '001001'.
        Dim MenuItems As New SortedList(Of Integer, SortedList(Of String, MenuItem))
        For Each thisMenuItem As MenuItem In thisMenu.Items
            IsHidden = False
            ' The trimmed key is written back onto the configured item, so every later comparison
            ' in this render sees it trimmed.
            thisMenuItem.Hierarchy = thisMenuItem.Hierarchy.Trim
            Dim thisLevel As Short = Int(thisMenuItem.Hierarchy.Length / 3)
            'Temporary Patch for Root Menus with undefined views
            Dim hiddenItem As MenuItem

            ' HiddenItems collects the items left out: LocalOnly items when the site is not on
            ' Windows authentication, items whose Readers the user lacks, and their children.
            If thisMenuItem.LocalOnly AndAlso Not (Settings.isWindowsAuthentication) Then
                HiddenItems.Add(thisMenuItem)
                IsHidden = True
            ElseIf Not Credentials.isInRoles(thisMenuItem.Readers, ";") Then
                HiddenItems.Add(thisMenuItem)
                IsHidden = True
            ElseIf thisLevel > 1 And HiddenItems.Count > 0 Then
                For Each hiddenItem In HiddenItems
                    If thisMenuItem.Hierarchy.Trim.StartsWith(hiddenItem.Hierarchy.Trim) Then
                        HiddenItems.Add(thisMenuItem)
                        IsHidden = True
                        Exit For
                    End If
                Next
            End If
            'End Temporary Patch for Root Menus
            If Not IsHidden Then
                ' Only visible roots are counted, so a menu whose roots are all hidden renders as
                ' empty.
                If thisLevel = 1 Then HeightRoot = HeightRoot + 1
                ' The selected path is cut to its first three characters, the root ancestor,
                ' because only root items are compared with it when rendering. RequestValue is "0"
                ' when the request carries no value for MenuAlias. The Id is compared as text, so a
                ' value that is not a number selects nothing.
                If CStr(thisMenuItem.ID) = RequestValue Then SelectedPath = thisMenuItem.Hierarchy.Substring(0, 3)
                'Create the Menu Items render sorting by hierarchy
                If Not MenuItems.ContainsKey(thisLevel) Then
                    MenuItems.Add(thisLevel, New SortedList(Of String, MenuItem))
                End If
                ' For a repeated Hierarchy the first visible item is kept; later ones are only
                ' logged as a warning and left out.
                If Not MenuItems(thisLevel).ContainsKey(thisMenuItem.Hierarchy) Then
                    MenuItems(thisLevel).Add(thisMenuItem.Hierarchy, thisMenuItem)
                Else
                    Events.Raise(EventTypes.Warning, "Menu Render", "Duplicated Key on menu render : " & thisMenuItem.Name & " [" & thisMenuItem.Id & "] - " & thisMenuItem.Hierarchy, EventCodes.MENU_SCRIPT_ABORTED, Nothing)
                End If

            End If
        Next thisMenuItem
        'SortedMenuItems is creating an array of sorted lists. Each array has its level as the index and each member is sorted by
        'Hierarchy. This will allow avoid problems with missing parents that may have not being approved yet
        sMenuPatterns = GetMenuPatterns(nMenuName, ImagePath, thisMenu.DefaultStyle)
        ' These are reset before rendering because RenderMenuItem keeps three values across its
        ' calls in this request: the current parent key (WFMENUROOT), the parent of the block now
        ' open (WFMENUBREAK), and the parents that already have a submenu (WFCHILDMENUS).
        Context.SetContextValue("WFMENUROOT", "")
        Context.SetContextValue("WFMENUBREAK", "")
        Context.SetContextValue("WFCHILDMENUS", New ArrayList)

        ' Levels are rendered deepest first because each child's block adds its parent's key to
        ' WFCHILDMENUS; when the parent is rendered later, it finds its key there and gets a
        ' showmenu link. Levels are read by key from the number of levels down to 1, so they are
        ' expected to run without gaps from level 1.
        For Lvl As Short = MenuItems.Count To 1 Step -1
            For y As Short = 0 To MenuItems(Lvl).Count - 1
                ' Trace for roots '001','002' and children '001001','001002' in menu 'Main': level
                ' 2 opens block Main_F001 and records '001'. Level 1 then closes that block with
                ' '}', opens the root block, and '001' gets showmenu=Main_F001.
                Dim thisItem As MenuItem = MenuItems(Lvl)(MenuItems(Lvl).Keys(y))
                ' Only a root item can equal the three-character SelectedPath, so only roots are
                ' ever drawn as selected.
                sMenuRender.Append(RenderMenuItem(thisItem, (thisItem.Hierarchy = SelectedPath), sMenuPatterns, nMenuName, ImagePath, Disable, MenuAlias, Culture))
            Next
        Next

        ' RenderMenuItem closes a block only when the next one opens, so the last block is still
        ' open here; checking for "new menuname" adds the closing brace only if at least one block
        ' was started.
        If sMenuRender.ToString.IndexOf("new menuname") > -1 Then
            sMenuRender.Append("}")
            sMenuRender.Append(vbCrLf)
        End If
        counter = 0
        Select Case thisMenu.DefaultStyle.RootPattern.Orientation.ToLower
            Case "vertical"
                counter = thisMenu.DefaultStyle.RootPattern.Height * HeightRoot
            Case Else
                counter = thisMenu.DefaultStyle.RootPattern.Height
        End Select
        ' montaMenus is called inside the same script block, after every item has been defined.
        sMenuRender.Append("montaMenus();</script></DIV>")
        Events.Raise(EventTypes.Debug, "MenuScripts", "MenuScriptEnded", EventCodes.MENU_SCRIPT_ENDED, Nothing)
        ' The script is fully built and the end event raised even when the result is then dropped
        ' for having no visible root.
        If HeightRoot < 1 Then
            Return ""
        Else
            Return sMenuRender.ToString
        End If
    End Function
    ''' <summary>
    ''' Builds an XML site map in the ASP.NET SiteMap-File format from the visible items, nesting
    ''' siteMapNode elements by Hierarchy level. With AddRoles, the per-item Readers check is
    ''' skipped and each node carries its Readers in a roles attribute instead; LocalOnly and the
    ''' menu-wide Readers check still apply.
    ''' </summary>
    Public Shared Function RenderMenuXML(ByVal MenuAlias As String, Optional ByVal Culture As String = "", Optional ByVal AddRoles As Boolean = False) As String
        Events.Raise(EventTypes.Debug, "RenderMenuXML", "MenuScriptStarted", EventCodes.MENU_SCRIPT_STARTED, Nothing)
        Dim Hidden As Boolean
        Dim thisMenu As Menu = Configuration.GetMenuConfigbyAlias(MenuAlias, "", True)
        ' The configuration is looked up before the alias is tested here; an empty alias still
        ' ends with an empty result.
        If String.IsNullOrEmpty(MenuAlias) OrElse thisMenu Is Nothing OrElse thisMenu.Id < 1 Then
            Events.Raise(EventTypes.Debug, "RenderMenuXML", "MenuScriptAborted", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Events.Raise(EventTypes.Error, "RenderMenuXML", "Menu Configuration not found", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Return ""
        End If
        If thisMenu.Readers <> "" And Not (Credentials.IsInRoles(thisMenu.Readers, ";")) Then
            'Not Allowed
            Events.Raise(EventTypes.Debug, "RenderMenuXML", "MenuScriptAborted - User not allowed", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Dim UserName As String = "Anonymous"
            If System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then UserName = System.Web.HttpContext.Current.User.Identity.Name
            Events.Raise(EventTypes.Error, "RenderMenuXML", String.Format("User {0} cannot access menu {1}", UserName, MenuAlias), EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Return ""
        End If
        If thisMenu.Items.Count = 0 Then
            Events.Raise(EventTypes.Debug, "RenderMenuXML", "MenuScriptAborted - User not allowed", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Dim UserName As String = "Anonymous"
            If System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then UserName = System.Web.HttpContext.Current.User.Identity.Name
            Events.Raise(EventTypes.Error, "RenderMenuXML", String.Format("Menu {0} has no items", MenuAlias), EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Return ""
        End If
        ' Same culture rule as in RenderMenuScripts: the culture is kept only on a two-letter
        ' match with Languages, otherwise Settings.currentCulture is used.
        If thisMenu.Languages.Trim <> "" And Culture <> "" Then
            Dim sLanguages() As String = thisMenu.Languages.Split(";")  ' Supported Languages
            Dim GotLanguage As Boolean = False
            For z As Short = 0 To UBound(sLanguages) Step 1
                If Culture.Substring(0, 2) = sLanguages(z).Substring(0, 2) Then
                    GotLanguage = True
                    Exit For
                End If
            Next
            If Not GotLanguage Then Culture = ""
        End If
        If Culture = "" Then Culture = Settings.currentCulture

        Dim HiddenItems As New ArrayList
        ' A single list keyed by Hierarchy gives document order: a parent sorts directly before
        ' its descendants because its key is their prefix, e.g. '001','001001','001002','002'.
        Dim MenuItems As New SortedList(Of String, MenuItem)
        For Each thisMenuItem As MenuItem In thisMenu.Items
            Hidden = False
            thisMenuItem.Hierarchy = thisMenuItem.Hierarchy.Trim
            If thisMenuItem.LocalOnly AndAlso Not (Settings.isWindowsAuthentication) Then
                HiddenItems.Add(thisMenuItem)
                Hidden = True
            ElseIf Not AddRoles AndAlso Not Credentials.isInRoles(thisMenuItem.Readers, ";") Then
                HiddenItems.Add(thisMenuItem)
                Hidden = True
            ElseIf Int(thisMenuItem.Hierarchy.Length / 3) > 1 And HiddenItems.Count > 0 Then
                For Each hiddenItem As MenuItem In HiddenItems
                    If thisMenuItem.Hierarchy.Trim.StartsWith(hiddenItem.Hierarchy.Trim) Then
                        HiddenItems.Add(thisMenuItem)
                        Hidden = True
                        Exit For
                    End If
                Next
            End If
            ' For a repeated Hierarchy the first item is kept, as in RenderMenuScripts.
            If Not Hidden AndAlso Not MenuItems.ContainsKey(thisMenuItem.Hierarchy) Then
                MenuItems.Add(thisMenuItem.Hierarchy, thisMenuItem)
            End If
        Next thisMenuItem
        Dim sMenuRender As New System.Text.StringBuilder("")
        sMenuRender.Append("<?xml version=""1.0"" encoding=""utf-8"" ?>")
        sMenuRender.Append(vbCrLf)
        ' The namespace names the ASP.NET site map schema for the root element.
        sMenuRender.Append("<siteMap xmlns=""http://schemas.microsoft.com/AspNet/SiteMap-File-1.0"" >")
        sMenuRender.Append(vbCrLf)
        ' LastLevel is the level of the node still open. Each start tag is written without its end
        ' tag, which is written when a later item at the same or a shallower level arrives, or at
        ' the very end.
        Dim LastLevel As Short = 0
        Dim CurrentLevel As Short = 0
        For Each thisItem In MenuItems.Values
            CurrentLevel = CInt(Int(thisItem.Hierarchy.Length / 3))
            ' Trace for '001','001001','002': '001' opens at level 1, '001001' nests inside it,
            ' and '002' (level 1 after level 2) closes levels 2 and 1 and then opens; the final
            ' loop closes the one level left.
            If LastLevel = CurrentLevel Then
                sMenuRender.Append(Text.Tabs(LastLevel))
                sMenuRender.Append("</siteMapNode>")
                sMenuRender.Append(vbCrLf)
            ElseIf LastLevel > CurrentLevel Then
                ' Closes LastLevel minus CurrentLevel plus one nodes: every deeper open node and
                ' the sibling at the current level. Nesting is taken from levels alone, so each
                ' item is expected to sit at most one level below the one before it.
                For i As Int16 = LastLevel To CurrentLevel Step -1
                    sMenuRender.Append(Text.Tabs(i))
                    sMenuRender.Append("</siteMapNode>")
                    sMenuRender.Append(vbCrLf)
                Next
            End If
            sMenuRender.Append(Text.Tabs(CurrentLevel))
            sMenuRender.Append("<siteMapNode title=""")
            ' Every attribute value goes through SecurityElement.Escape, which replaces the XML
            ' special characters, quotes included, so a name or URL cannot end its attribute.
            sMenuRender.Append(System.Security.SecurityElement.Escape(GetMenuText(thisItem.Name, thisItem.NameKey, thisItem.Language, Culture)))
            sMenuRender.Append(""" url=""")
            sMenuRender.Append(System.Security.SecurityElement.Escape(thisItem.Url))
            If AddRoles Then
                sMenuRender.Append(""" roles=""")
                sMenuRender.Append(System.Security.SecurityElement.Escape(thisItem.Readers))
            End If
            ' The item's Statusbar text becomes the node description.
            sMenuRender.Append("""  description=""")
            sMenuRender.Append(System.Security.SecurityElement.Escape(thisItem.Statusbar))
            sMenuRender.Append(""">")
            LastLevel = CurrentLevel
        Next
        ' With no visible items, CurrentLevel stays 0, so no end tags are written and only the
        ' empty siteMap element remains.
        For i As Int16 = CurrentLevel To 1 Step -1
            sMenuRender.Append(Text.Tabs(i))
            sMenuRender.Append("</siteMapNode>")
            sMenuRender.Append(vbCrLf)
        Next
        sMenuRender.Append("</siteMap>")
        sMenuRender.Append(vbCrLf)
        Events.Raise(EventTypes.Debug, "RenderMenuXML", "MenuScriptEnded", EventCodes.MENU_SCRIPT_ENDED, Nothing)
        Return sMenuRender.ToString
    End Function
    ''' <summary>
    ''' Returns the visible items as new MenuItem objects sorted by Hierarchy, with Name already
    ''' translated for the culture. AdminView skips every per-item visibility check and passes False
    ''' instead of True to GetMenuConfigbyAlias; the menu-wide Readers check still applies.
    ''' </summary>
    Public Shared Function GetMenuObjects(ByVal MenuAlias As String, Optional ByVal Culture As String = "", _
                                        Optional ByVal AdminView As Boolean = False) As List(Of MenuItem)
        Dim MenuListObjects As New List(Of MenuItem)
        Events.Raise(EventTypes.Debug, "GetMenuObjects", "MenuScriptStarted", EventCodes.MENU_SCRIPT_STARTED, Nothing)
        Dim Hidden As Boolean
        Dim thisMenu As Menu
        If AdminView Then
            thisMenu = Configuration.GetMenuConfigbyAlias(MenuAlias, "", False)
        Else
            thisMenu = Configuration.GetMenuConfigbyAlias(MenuAlias, "", True)
        End If
        If String.IsNullOrEmpty(MenuAlias) OrElse thisMenu Is Nothing OrElse thisMenu.Id < 1 Then
            Events.Raise(EventTypes.Debug, "GetMenuObjects", "MenuScriptAborted", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Events.Raise(EventTypes.Error, "GetMenuObjects", "Menu Configuration not found", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            ' Every failure returns an empty list rather than Nothing, so callers can enumerate
            ' the result directly.
            Return MenuListObjects  ' Returns empty List
        End If
        If thisMenu.Readers <> "" And Not (Credentials.IsInRoles(thisMenu.Readers, ";")) Then
            'Not Allowed
            Events.Raise(EventTypes.Debug, "GetMenuObjects", "MenuScriptAborted - User not allowed", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Dim UserName As String = "Anonymous"
            If System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then UserName = System.Web.HttpContext.Current.User.Identity.Name
            Events.Raise(EventTypes.Error, "GetMenuObjects", String.Format("User {0} cannot access menu {1}", UserName, MenuAlias), EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Return MenuListObjects  ' Returns empty List
        End If
        If thisMenu.Items.Count = 0 Then
            Events.Raise(EventTypes.Debug, "GetMenuObjects", "MenuScriptAborted - User not allowed", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Dim UserName As String = "Anonymous"
            If System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then UserName = System.Web.HttpContext.Current.User.Identity.Name
            Events.Raise(EventTypes.Error, "GetMenuObjects", String.Format("Menu {0} has no items", MenuAlias), EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Return MenuListObjects  ' Returns empty List
        End If
        ' Same culture rule as in RenderMenuScripts.
        If thisMenu.Languages.Trim <> "" And Culture <> "" Then
            Dim sLanguages() As String = thisMenu.Languages.Split(";")  ' Supported Languages
            Dim GotLanguage As Boolean = False
            For z As Short = 0 To UBound(sLanguages) Step 1
                If Culture.Substring(0, 2) = sLanguages(z).Substring(0, 2) Then
                    GotLanguage = True
                    Exit For
                End If
            Next
            If Not GotLanguage Then Culture = ""
        End If
        If Culture = "" Then Culture = Settings.currentCulture

        Dim HiddenItems As New ArrayList
        ' Keyed by Hierarchy, so the result comes out in position order with parents before their
        ' children.
        Dim MenuItems As New SortedList(Of String, MenuItem)
        For Each thisMenuItem As MenuItem In thisMenu.Items
            Hidden = False
            thisMenuItem.Hierarchy = thisMenuItem.Hierarchy.Trim
            ' In admin view no item is hidden, so HiddenItems stays empty and the ancestor check
            ' never fires.
            If Not AdminView Then
                If thisMenuItem.LocalOnly AndAlso Not (Settings.isWindowsAuthentication) Then
                    HiddenItems.Add(thisMenuItem)
                    Hidden = True
                ElseIf Not Credentials.isInRoles(thisMenuItem.Readers, ";") Then
                    HiddenItems.Add(thisMenuItem)
                    Hidden = True
                ElseIf Int(thisMenuItem.Hierarchy.Length / 3) > 1 And HiddenItems.Count > 0 Then
                    For Each hiddenItem As MenuItem In HiddenItems
                        If thisMenuItem.Hierarchy.Trim.StartsWith(hiddenItem.Hierarchy.Trim) Then
                            HiddenItems.Add(thisMenuItem)
                            Hidden = True
                            Exit For
                        End If
                    Next
                End If
            End If
            If Not Hidden Then
                ' Items without a Hierarchy cannot be placed, so they are skipped with a warning.
                If Not String.IsNullOrEmpty(thisMenuItem.Hierarchy) Then
                    ' A repeated Hierarchy is renumbered rather than dropped. The last three
                    ' characters are read as a number and raised by one per try, at most 50 times,
                    ' until a free key is found; for example, a second '001002' tries '001003',
                    ' then '001004', and so on.
                    If MenuItems.ContainsKey(thisMenuItem.Hierarchy) And thisMenuItem.Hierarchy.Length > 1 Then
                        SyncLock (MenuItems)
                            ' Integer.Parse expects the last three characters to be digits, as
                            ' each three-character level segment is.
                            Dim last As Integer = Integer.Parse(Right(thisMenuItem.Hierarchy, 3))
                            For j As Integer = 1 To 50 Step 1
                                last += 1
                                ' The item's own Hierarchy changes on every try, so the configured
                                ' item carries the new key. A later item that already owned that
                                ' key then finds it taken and is renumbered in turn; if none of
                                ' the 50 tries is free, the item is left out of the result.
                                thisMenuItem.Hierarchy = Left(thisMenuItem.Hierarchy, thisMenuItem.Hierarchy.Length - 3) & last.ToString("000")
                                If Not MenuItems.ContainsKey(thisMenuItem.Hierarchy) Then
                                    MenuItems.Add(thisMenuItem.Hierarchy, thisMenuItem)
                                    ' The renumbered item is passed to
                                    ' Configuration.Item.UpdateMenuItem right after it enters the
                                    ' list.
                                    Configuration.Item.UpdateMenuItem(thisMenuItem)
                                    Exit For
                                End If
                            Next
                        End SyncLock
                    Else
                        MenuItems.Add(thisMenuItem.Hierarchy, thisMenuItem)
                    End If
                Else
                    Events.Raise(EventTypes.Warning, "GetMenuObjects", "MenuHierarchy not set. ItemID = " & thisMenuItem.Id, EventCodes.MENU_SCRIPT_ABORTED, Nothing)
                End If
            End If
        Next thisMenuItem
        ' Each result is a fresh MenuItem copied field by field, so translating Name below leaves
        ' the configured item's Name as it was; any field not listed keeps the new object's
        ' default.
        For Each item As MenuItem In MenuItems.Values
            Dim cloneItem As New MenuItem
            With cloneItem
                .Hierarchy = item.Hierarchy
                .Id = item.Id
                .Image = item.Image
                .Language = item.Language
                .LocalOnly = item.LocalOnly
                .Name = item.Name
                .NameKey = item.NameKey
                .ParentMenu = item.ParentMenu
                .Readers = item.Readers
                .Statusbar = item.Statusbar
                .SystemMenu = item.SystemMenu
                .Target = item.Target
                .Url = item.Url
            End With
            ' GetMenuText gets the resolved culture here, so the names returned are ready for
            ' display.
            cloneItem.Name = GetMenuText(cloneItem.Name, cloneItem.NameKey, cloneItem.Language, Culture)
            MenuListObjects.Add(cloneItem)
        Next

        Events.Raise(EventTypes.Debug, "GetMenuObjects", "MenuScriptEnded", EventCodes.MENU_SCRIPT_ENDED, Nothing)
        Return MenuListObjects
    End Function
    ''' <summary>
    ''' Returns every item of the menu as translated copies, in the order of Items. There is no
    ''' LocalOnly, Readers or ancestor filtering, no sorting and no handling of duplicate keys. Its
    ''' events are logged under the GetMenuObjects source name.
    ''' </summary>
    Public Shared Function ListAllItems(ByVal MenuAlias As String, Optional ByVal Culture As String = "", _
                                     Optional ByVal CheckCredentials As Boolean = True) As List(Of MenuItem)
        Dim MenuListObjects As New List(Of MenuItem)
        Events.Raise(EventTypes.Debug, "GetMenuObjects", "MenuScriptStarted", EventCodes.MENU_SCRIPT_STARTED, Nothing)
        Dim thisMenu As Menu = Configuration.GetMenuConfigbyAlias(MenuAlias, "", True)
        If String.IsNullOrEmpty(MenuAlias) OrElse thisMenu Is Nothing OrElse thisMenu.Id < 1 Then
            Events.Raise(EventTypes.Debug, "GetMenuObjects", "MenuScriptAborted", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Events.Raise(EventTypes.Error, "GetMenuObjects", "Menu Configuration not found", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Return MenuListObjects  ' Returns empty List
        End If
        ' With CheckCredentials set to False, this method makes no permission check at all.
        If CheckCredentials And thisMenu.Readers <> "" And Not (Credentials.IsInRoles(thisMenu.Readers, ";")) Then
            'Not Allowed
            Events.Raise(EventTypes.Debug, "GetMenuObjects", "MenuScriptAborted - User not allowed", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Dim UserName As String = "Anonymous"
            If System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then UserName = System.Web.HttpContext.Current.User.Identity.Name
            Events.Raise(EventTypes.Error, "GetMenuObjects", String.Format("User {0} cannot access menu {1}", UserName, MenuAlias), EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Return MenuListObjects  ' Returns empty List
        End If
        If thisMenu.Items.Count = 0 Then
            Events.Raise(EventTypes.Debug, "GetMenuObjects", "MenuScriptAborted - User not allowed", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Dim UserName As String = "Anonymous"
            If System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then UserName = System.Web.HttpContext.Current.User.Identity.Name
            Events.Raise(EventTypes.Error, "GetMenuObjects", String.Format("Menu {0} has no items", MenuAlias), EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Return MenuListObjects  ' Returns empty List
        End If
        ' Same culture rule as in RenderMenuScripts.
        If thisMenu.Languages.Trim <> "" And Culture <> "" Then
            Dim sLanguages() As String = thisMenu.Languages.Split(";")  ' Supported Languages
            Dim GotLanguage As Boolean = False
            For z As Short = 0 To UBound(sLanguages) Step 1
                If Culture.Substring(0, 2) = sLanguages(z).Substring(0, 2) Then
                    GotLanguage = True
                    Exit For
                End If
            Next
            If Not GotLanguage Then Culture = ""
        End If
        If Culture = "" Then Culture = Settings.currentCulture

        ' Unlike GetMenuObjects, Hierarchy is copied exactly as stored, without trimming.
        For Each itm As MenuItem In thisMenu.Items
            Dim cloneItem As New MenuItem
            With cloneItem
                .Hierarchy = itm.Hierarchy
                .Id = itm.Id
                .Image = itm.Image
                .Language = itm.Language
                .LocalOnly = itm.LocalOnly
                .Name = itm.Name
                .NameKey = itm.NameKey
                .ParentMenu = itm.ParentMenu
                .Readers = itm.Readers
                .Statusbar = itm.Statusbar
                .SystemMenu = itm.SystemMenu
                .Target = itm.Target
                .Url = itm.Url
            End With
            cloneItem.Name = GetMenuText(cloneItem.Name, cloneItem.NameKey, cloneItem.Language, Culture)
            MenuListObjects.Add(cloneItem)
        Next

        Events.Raise(EventTypes.Debug, "GetMenuObjects", "MenuScriptEnded", EventCodes.MENU_SCRIPT_ENDED, Nothing)
        Return MenuListObjects
    End Function
    ''' <summary>
    ''' Renders the menu as nested UL/LI HTML inside a DIV whose id is DivName (MenuAlias when
    ''' DivName is empty); the outer list id is the menu's MenuAlias plus '_Menu'. The tree is built
    ''' from every item first, and visibility is decided later in RenderMenu. CSSList gives the LI
    ''' class per level.
    ''' </summary>
    Public Shared Function RenderMenuULLI(ByVal MenuAlias As String, Optional ByVal CSSList As String = "", Optional ByVal Culture As String = "", _
                                                Optional ByVal DivName As String = "", Optional ByVal ImagePath As String = "") As String
        Events.Raise(EventTypes.Debug, "RenderMenuULLI", "MenuScriptStarted", EventCodes.MENU_SCRIPT_STARTED, Nothing)
        Dim thisMenu As Menu = Configuration.GetMenuConfigbyAlias(MenuAlias, "", True)
        If String.IsNullOrEmpty(DivName) Then DivName = MenuAlias
        If String.IsNullOrEmpty(MenuAlias) OrElse thisMenu Is Nothing OrElse thisMenu.Id < 1 Then
            Events.Raise(EventTypes.Debug, "RenderMenuULLI", "MenuScriptAborted", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Events.Raise(EventTypes.Error, "RenderMenuULLI", "Menu Configuration not found", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Return ""
        End If
        If thisMenu.Readers <> "" And Not (Credentials.IsInRoles(thisMenu.Readers, ";")) Then
            'Not Allowed
            Events.Raise(EventTypes.Debug, "RenderMenuULLI", "MenuScriptAborted - User not allowed", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Dim UserName As String = "Anonymous"
            If System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then UserName = System.Web.HttpContext.Current.User.Identity.Name
            Events.Raise(EventTypes.Error, "RenderMenuULLI", String.Format("User {0} cannot access menu {1}", UserName, MenuAlias), EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Return ""
        End If
        If thisMenu.Items.Count = 0 Then
            Events.Raise(EventTypes.Debug, "RenderMenuULLI", "MenuScriptAborted - User not allowed", EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Dim UserName As String = "Anonymous"
            If System.Web.HttpContext.Current.User.Identity.IsAuthenticated Then UserName = System.Web.HttpContext.Current.User.Identity.Name
            Events.Raise(EventTypes.Error, "RenderMenuULLI", String.Format("Menu {0} has no items", MenuAlias), EventCodes.MENU_SCRIPT_ABORTED, Nothing)
            Return ""
        End If
        ' Same culture rule as in RenderMenuScripts.
        If thisMenu.Languages.Trim <> "" And Culture <> "" Then
            Dim sLanguages() As String = thisMenu.Languages.Split(";")  ' Supported Languages
            Dim GotLanguage As Boolean = False
            For z As Short = 0 To UBound(sLanguages) Step 1
                If Culture.Substring(0, 2) = sLanguages(z).Substring(0, 2) Then
                    GotLanguage = True
                    Exit For
                End If
            Next
            If Not GotLanguage Then Culture = ""
        End If
        If Culture = "" Then Culture = Settings.currentCulture
        'End New Feature

        Dim treeMenuItems As New List(Of MenuTree)
        ' Sorting by Hierarchy puts every parent before its children, so AddTreeChild always meets
        ' a parent that is already placed, when one exists.
        Dim thisItemList As New SortedDictionary(Of String, MenuItem)
        For Each itm As MenuItem In thisMenu.Items
            ' Keys are the Hierarchy as stored; for a repeated value the first item is kept.
            If Not thisItemList.ContainsKey(itm.Hierarchy) Then thisItemList.Add(itm.Hierarchy, itm)
        Next
        For Each kvp As String In thisItemList.Keys
            Dim thisTreeItem As New MenuTree
            Dim thisItem As MenuItem = thisItemList(kvp)
            ' Objects.CloneObject fills the new tree node from the item; the node's Hierarchy is
            ' trimmed next, while the dictionary key stays untrimmed.
            Objects.CloneObject(thisTreeItem, thisItem, 0)
            thisTreeItem.Hierarchy = thisTreeItem.Hierarchy.Trim
            ' A three-character key makes a root, and any longer key is hung under its parent; an
            ' item whose parent key is absent ends up nowhere in the tree.
            If kvp.Length = 3 Then
                treeMenuItems.Add(thisTreeItem)
            Else
                AddTreeChild(treeMenuItems, thisTreeItem)
            End If
        Next
        Dim sbMenu As New System.Text.StringBuilder("<div id=""")
        ' DivName and MenuAlias are attribute-encoded before they go into the id attributes.
        sbMenu.Append(System.Web.HttpUtility.HtmlAttributeEncode(DivName))
        sbMenu.AppendLine(""">")
        sbMenu.AppendFormat("<ul id=""{0}_Menu"">", System.Web.HttpUtility.HtmlAttributeEncode(thisMenu.MenuAlias))
        sbMenu.AppendLine()
        ' RenderMenu writes the LI elements for the roots and recurses into their children; the
        ' outer UL around them is written here.
        sbMenu.Append(RenderMenu(treeMenuItems, CSSList, Culture, ImagePath))
        sbMenu.AppendLine("</ul>")
        sbMenu.AppendLine("</div>")
        Events.Raise(EventTypes.Debug, "RenderMenuULLI", "MenuScriptEnded", EventCodes.MENU_SCRIPT_ENDED, Nothing)
        Return sbMenu.ToString
    End Function
#End Region

#Region "Menu Render Private Functions"
    ''' <summary>
    ''' Builds the reusable script fragments, keyed Root, RootItems, RootOnClick, SubMenu, SubItems
    ''' and SelectedItem, that RenderMenuItem places around each item. Root and SubMenu each open a
    ''' menuname block whose closing brace is left to the caller. The other fragments are key=value;
    ''' pairs appended inside an adicionaItem string.
    ''' </summary>
    Private Shared Function GetMenuPatterns(ByVal MenuName As String, ByVal ImagePath As String, ByVal MenuStyle As MenuStyle) As Hashtable
        Dim sPatterns As New Hashtable
        Dim sRoot As New System.Text.StringBuilder("")
        sRoot.Append(vbCrLf)
        sRoot.Append("with(obj")
        sRoot.Append(MenuName)
        sRoot.Append("=new menuname(""")
        sRoot.Append(MenuName)
        sRoot.Append(""")){")
        sRoot.Append(vbCrLf)
        sRoot.Append(vbTab & vbTab & "style=RS_")
        sRoot.Append(MenuName)
        sRoot.Append(";")
        ' A Top or Left of -1 means no position is written, just as a Width or Height of 0 leaves
        ' the size out.
        If MenuStyle.RootPattern.Top <> -1 Then
            sRoot.Append(vbCrLf)
            sRoot.Append(" top=")
            sRoot.Append(MenuStyle.RootPattern.Top)
            sRoot.Append(";")
        End If
        If MenuStyle.RootPattern.Left <> -1 Then
            sRoot.Append(vbCrLf)
            sRoot.Append(" left=")
            sRoot.Append(MenuStyle.RootPattern.Left)
            sRoot.Append(";")
        End If
        sRoot.Append(vbCrLf)
        ' Every root block is written as always visible and relatively positioned, whatever the
        ' style holds.
        sRoot.Append(" alwaysvisible=1;")
        sRoot.Append(vbCrLf)
        sRoot.Append(" position=""relative"";")
        If MenuStyle.RootPattern.Orientation <> "" Then
            sRoot.Append(vbCrLf)
            sRoot.Append(" orientation=""")
            sRoot.Append(MenuStyle.RootPattern.Orientation)
            sRoot.Append(""";")
        End If
        If MenuStyle.RootPattern.Width <> 0 Then
            sRoot.Append(vbCrLf)
            sRoot.Append(" itemwidth=")
            sRoot.Append(MenuStyle.RootPattern.Width)
            sRoot.Append(";")
        End If
        If MenuStyle.RootPattern.Height <> 0 Then
            sRoot.Append(vbCrLf)
            sRoot.Append(" itemheight=")
            sRoot.Append(MenuStyle.RootPattern.Height)
            sRoot.Append(";")
        End If
        sPatterns.Add("Root", sRoot.ToString)
        Dim sRootItems As New System.Text.StringBuilder("")
        Dim sRootOnClick As New System.Text.StringBuilder("")
        If MenuStyle.RootPattern.OfBgImage <> "" Then
            sRootItems.Append("bgimage=")
            sRootItems.Append(ImagePath)
            sRootItems.Append(MenuStyle.RootPattern.OfBgImage)
            sRootItems.Append(";")
        End If
        If MenuStyle.RootPattern.OnBgImage <> "" Then
            sRootItems.Append("overbgimage=")
            sRootItems.Append(ImagePath)
            sRootItems.Append(MenuStyle.RootPattern.OnBgImage)
            sRootItems.Append(";")
        End If
        ' RootOnClick is appended only to root items without a URL, so with OpenOnClick those
        ' items open and close their submenu by click.
        If MenuStyle.OpenOnClick Then
            sRootOnClick.Append("openonclick=1;closeonclick=1;")
        End If
        sPatterns.Add("RootItems", sRootItems.ToString)
        sPatterns.Add("RootOnClick", sRootOnClick.ToString)
        Dim sSelected As System.Text.StringBuilder
        Dim sSubMenu As New System.Text.StringBuilder("")
        Dim sSubItems As New System.Text.StringBuilder("")
        ' A separate sub style is used only when the sub pattern's Id is not -1 and differs from
        ' the root pattern's. Unlike the root block, the submenu block gets no alwaysvisible or
        ' position lines, and its NOMESUB placeholder is replaced per parent by RenderMenuItem.
        If MenuStyle.SubPattern.Id <> -1 And MenuStyle.SubPattern.Id <> MenuStyle.RootPattern.Id Then
            sSubMenu.Append(vbCrLf)
            sSubMenu.Append("with(NOMESUB=new menuname(""NOMESUB"")){")
            sSubMenu.Append(vbCrLf)
            sSubMenu.Append(vbTab & vbTab & "style=SS_")
            sSubMenu.Append(MenuName)
            sSubMenu.Append(";")
            If MenuStyle.SubPattern.Top <> -1 Then
                sSubMenu.Append(vbCrLf)
                sSubMenu.Append(" top=")
                sSubMenu.Append(MenuStyle.SubPattern.Top)
                sSubMenu.Append(";")
            End If
            If MenuStyle.SubPattern.Left <> -1 Then
                sSubMenu.Append(vbCrLf)
                sSubMenu.Append(" left=")
                sSubMenu.Append(MenuStyle.SubPattern.Left)
                sSubMenu.Append(";")
            End If
            If MenuStyle.SubPattern.Orientation <> "" Then
                sSubMenu.Append(vbCrLf)
                sSubMenu.Append(" orientation=""")
                sSubMenu.Append(MenuStyle.SubPattern.Orientation)
                sSubMenu.Append(""";")
            End If
            If MenuStyle.SubPattern.Width <> 0 Then
                sSubMenu.Append(vbCrLf)
                sSubMenu.Append(" itemwidth=")
                sSubMenu.Append(MenuStyle.SubPattern.Width)
                sSubMenu.Append(";")
            End If
            If MenuStyle.SubPattern.Height <> 0 Then
                sSubMenu.Append(vbCrLf)
                sSubMenu.Append(" itemheight=")
                sSubMenu.Append(MenuStyle.SubPattern.Height)
                sSubMenu.Append(";")
            End If
            If MenuStyle.SubPattern.OfBgImage <> "" Then
                sSubItems.Append("bgimage=")
                sSubItems.Append(ImagePath)
                sSubItems.Append(MenuStyle.SubPattern.OfBgImage)
                sSubItems.Append(";")
            End If
            If MenuStyle.SubPattern.OnBgImage <> "" Then
                sSubItems.Append("overbgimage=")
                sSubItems.Append(ImagePath)
                sSubItems.Append(MenuStyle.SubPattern.OnBgImage)
                sSubItems.Append(";")
            End If
            sPatterns.Add("SubMenu", sSubMenu.ToString)
            sPatterns.Add("SubItems", sSubItems.ToString)
        Else
            ' Without a sub pattern of its own, each submenu block takes the root style under its
            ' own NOMESUB name.
            sPatterns.Add("SubMenu", vbCrLf & "with(NOMESUB=new menuname(""NOMESUB"")){" & vbCrLf & vbTab & vbTab & "style=RS_" & MenuName & ";")
            ' Sub items then share the root items' background images.
            sPatterns.Add("SubItems", sPatterns("RootItems"))
        End If
        sSelected = New System.Text.StringBuilder("")
        ' The selected fragment follows the same rule: only a pattern of its own produces
        ' settings, otherwise a selected root looks like any other root item.
        If MenuStyle.SelPattern.Id <> -1 And MenuStyle.SelPattern.Id <> MenuStyle.RootPattern.Id Then
            If MenuStyle.SelPattern.Alignment <> "" Then
                sSelected.Append("align=")
                sSelected.Append(MenuStyle.SelPattern.Alignment)
                sSelected.Append(";")
            End If
            If MenuStyle.SelPattern.FntName <> "" Then
                sSelected.Append("fontfamily=")
                sSelected.Append(MenuStyle.SelPattern.FntName)
                sSelected.Append(";")
            End If
            If MenuStyle.SelPattern.FntSize <> "" Then
                sSelected.Append("fontsize=")
                sSelected.Append(MenuStyle.SelPattern.FntSize)
                sSelected.Append(";")
            End If
            If MenuStyle.SelPattern.FntStyle <> "" Then
                sSelected.Append("fontstyle=")
                sSelected.Append(MenuStyle.SelPattern.FntStyle)
                sSelected.Append(";")
            End If
            If MenuStyle.SelPattern.FntBold <> "" Then
                sSelected.Append("fontweight=")
                sSelected.Append(MenuStyle.SelPattern.FntBold)
                sSelected.Append(";")
            End If
            ' Background and font colors have '#' removed, e.g. '#336699' becomes '336699'. A
            ' six-character border color gains one instead, '336699' becoming '#336699', because
            ' it sits inside a '1px solid' border value.
            If MenuStyle.SelPattern.OfBgColor <> "" Then
                sSelected.Append("offbgcolor=")
                sSelected.Append(MenuStyle.SelPattern.OfBgColor.Replace("#", ""))
                sSelected.Append(";")
            End If
            If MenuStyle.SelPattern.OfBdColor <> "" Then
                If MenuStyle.SelPattern.OfBdColor.Length = 6 Then MenuStyle.SelPattern.OfBdColor = "#" & MenuStyle.SelPattern.OfBdColor
                sSelected.Append("offborder=1px solid ")
                sSelected.Append(MenuStyle.SelPattern.OfBdColor)
                sSelected.Append(";")
            End If
            If MenuStyle.SelPattern.OfFnColor <> "" Then
                sSelected.Append("offcolor=")
                sSelected.Append(MenuStyle.SelPattern.OfFnColor.Replace("#", ""))
                sSelected.Append(";")
            End If
            If MenuStyle.SelPattern.OnBgColor <> "" Then
                sSelected.Append("onbgcolor=")
                sSelected.Append(MenuStyle.SelPattern.OnBgColor.Replace("#", ""))
                sSelected.Append(";")
            End If
            If MenuStyle.SelPattern.OnBdColor <> "" Then
                If MenuStyle.SelPattern.OnBdColor.Length = 6 Then MenuStyle.SelPattern.OnBdColor = "#" & MenuStyle.SelPattern.OnBdColor
                sSelected.Append("onborder=1px solid ")
                sSelected.Append(MenuStyle.SelPattern.OnBdColor)
                sSelected.Append(";")
            End If
            If MenuStyle.SelPattern.OnFnColor <> "" Then
                sSelected.Append("oncolor=")
                sSelected.Append(MenuStyle.SelPattern.OnFnColor.Replace("#", ""))
                sSelected.Append(";")
            End If
            If MenuStyle.SelPattern.Padding <> 0 Then
                sSelected.Append("padding=")
                sSelected.Append(MenuStyle.SelPattern.Padding)
                sSelected.Append(";")
            End If
            If MenuStyle.SelPattern.OfBgImage <> "" Then
                sSelected.Append("bgimage=")
                sSelected.Append(ImagePath)
                sSelected.Append(MenuStyle.SelPattern.OfBgImage)
                sSelected.Append(";")
            End If
            If MenuStyle.SelPattern.OnBgImage <> "" Then
                sSelected.Append("overbgimage=")
                sSelected.Append(ImagePath)
                sSelected.Append(MenuStyle.SelPattern.OnBgImage)
                sSelected.Append(";")
            End If
            sPatterns.Add("SelectedItem", sSelected.ToString)
        Else
            ' Assigned through the indexer rather than Add; on a Hashtable that inserts the key
            ' when it is absent.
            sPatterns("SelectedItem") = sPatterns("RootItems")
        End If
        Return sPatterns
    End Function
    ''' <summary>
    ''' Returns the script for one item. When the item's parent differs from the parent of the block
    ''' now open, it first closes that block and opens a new one: the root block, or a submenu named
    ''' MenuName_F plus the parent key. It then writes an adicionaItem call whose single string
    ''' argument holds the image, text, status, showmenu, url and target settings, followed by a
    ''' style fragment. It reads and updates the three request Items keys that RenderMenuScripts
    ''' resets, so calls must come in that method's order.
    ''' </summary>
    Private Shared Function RenderMenuItem(ByVal MenuItem As MenuItem, ByVal Selected As Boolean, ByVal MenuPatterns As Hashtable, ByVal MenuName As String, _
                                           ByVal ImagePath As String, ByVal Disabled As Boolean, ByVal MenuAlias As String, ByVal Culture As String) As String
        Dim sUrl As System.Text.StringBuilder
        Dim ChildMenus As ArrayList
        Dim sItem As New System.Text.StringBuilder("")
        Dim IsRoot As Boolean = False
        ChildMenus = CType(Current.Items("WFCHILDMENUS"), ArrayList)
        MenuItem.Hierarchy = MenuItem.Hierarchy.Trim
        ' Length divided by three, as a floating value, equals 1 only for exactly three
        ' characters.
        If MenuItem.Hierarchy.Length / 3 = 1 Then IsRoot = True
        If IsRoot Then
            ' 'Raiz' stands in as the parent key of all roots, so every root shares one block.
            Current.Items("WFMENUROOT") = "Raiz"
        Else
            Current.Items("WFMENUROOT") = Left(MenuItem.Hierarchy, MenuItem.Hierarchy.Length - 3)
        End If
        ' An empty WFMENUBREAK means no block has been opened yet in this render, so there is
        ' nothing to close.
        If Current.Items("WFMENUBREAK") <> Current.Items("WFMENUROOT") Then
            If Current.Items("WFMENUBREAK") <> "" Then
                sItem.Append("}")
                sItem.Append(vbCrLf)
            End If
            If IsRoot Then
                sItem.Append(MenuPatterns("Root"))
            Else
                ' The submenu is named from the parent key; for example, menu 'Main' and parent
                ' '001' give Main_F001, the same name the parent's showmenu setting will point to.
                sItem.Append(Replace(MenuPatterns("SubMenu"), "NOMESUB", MenuName & "_F" & Current.Items("WFMENUROOT")))
                ' Recording the parent here is what lets that parent, rendered later at a
                ' shallower level, add its showmenu.
                ChildMenus.Add(Current.Items("WFMENUROOT"))
            End If
            Current.Items("WFMENUBREAK") = Current.Items("WFMENUROOT")
        End If
        sItem.Append(vbCrLf)
        sItem.Append("adicionaItem(""")
        If MenuItem.Image.Trim <> "" Then
            sItem.Append("image=")
            ' Values inside the adicionaItem string are JavaScript-string encoded, so quotes in
            ' them cannot end the string; the pattern fragments appended later go in as they are.
            sItem.Append(System.Web.HttpUtility.JavaScriptStringEncode(ImagePath))
            sItem.Append(System.Web.HttpUtility.JavaScriptStringEncode(MenuItem.Image.Trim))
            sItem.Append(";")
        End If
        sItem.Append("text=")
        ' Spaces become &nbsp; so the label does not break across lines.
        sItem.Append(System.Web.HttpUtility.JavaScriptStringEncode(GetMenuText(MenuItem.Name, MenuItem.NameKey, MenuItem.Language, Culture).Replace(" ", "&nbsp;")))
        sItem.Append(";")
        If MenuItem.Statusbar.Trim <> "" Then
            sItem.Append("status=")
            sItem.Append(System.Web.HttpUtility.JavaScriptStringEncode(MenuItem.Statusbar))
            sItem.Append(";")
        End If
        ' Only a parent that has a visible child has been recorded, so a leaf gets no showmenu.
        If ChildMenus.Contains(MenuItem.Hierarchy) Then
            sItem.Append("showmenu=")
            sItem.Append(MenuName)
            sItem.Append("_F")
            sItem.Append(MenuItem.Hierarchy)
            sItem.Append(";")
        End If
        sUrl = New System.Text.StringBuilder("")
        If Not Disabled Then
            MenuItem.Url = MenuItem.Url.Trim
            If MenuItem.Url <> "" Then
                If MenuItem.Url.ToLower.StartsWith("javascript") Then
                    sUrl.Append("url=")
                    sUrl.Append(MenuItem.Url)
                ElseIf Not (MenuItem.Url.StartsWith(".") Or MenuItem.Url.StartsWith("/") Or MenuItem.Url.StartsWith("http")) Then
                    sUrl.Append("url=")
                    sUrl.Append(Current.Request.Url.Scheme)
                    sUrl.Append(System.Uri.SchemeDelimiter)
                    sUrl.Append(MenuItem.Url)
                ElseIf MenuItem.Url.StartsWith("/") Then
                    sUrl.Append("url=")
                    sUrl.Append(Settings.AppPath)
                    sUrl.Append(MenuItem.Url)
                Else
                    sUrl.Append("url=")
                    sUrl.Append(MenuItem.Url)
                End If
            End If
            ' Example: Url '/home.aspx', alias 'Main' and Id 7 give url= plus AppPath plus
            ' '/home.aspx?NAVID=7&Main=7;', and a URL that already has a query gets '&' instead of
            ' '?'. The Main=7 pair is what RenderMenuScripts reads back to mark the selected root.
            If sUrl.ToString <> "" Then
                If sUrl.ToString.IndexOf("?") > -1 Then
                    sUrl.Append("&")
                Else
                    sUrl.Append("?")
                End If
                sUrl.Append("NAVID=")
                sUrl.Append(MenuItem.Id)
                sUrl.Append("&")
                sUrl.Append(MenuAlias)
                sUrl.Append("=")
                sUrl.Append(MenuItem.Id)
                sUrl.Append(";")
                ' An empty target becomes _self, and the default is written back onto the item.
                If MenuItem.Target = "" Then MenuItem.Target = "_self"
                sItem.Append(System.Web.HttpUtility.JavaScriptStringEncode(sUrl.ToString))
                sItem.Append("target=")
                sItem.Append(System.Web.HttpUtility.JavaScriptStringEncode(MenuItem.Target))
                sItem.Append(";")
            End If
        End If
        ' The root style is chosen in order: a selected root gets SelectedItem, and a root with a
        ' URL gets RootItems. A root without a URL, which is every root when Disabled, also gets
        ' RootOnClick so it can open its submenu by click.
        If IsRoot Then
            If Selected Then
                sItem.Append(MenuPatterns("SelectedItem"))
                sItem.Append(""");")
            ElseIf sUrl.ToString <> "" Then
                sItem.Append(MenuPatterns("RootItems"))
                sItem.Append(""");")
            Else
                sItem.Append(MenuPatterns("RootItems"))
                sItem.Append(MenuPatterns("RootOnClick"))
                sItem.Append(""");")
            End If
        Else
            sItem.Append(MenuPatterns("SubItems"))
            sItem.Append(""");")
        End If
        ' The list is stored back so the next call sees any parent added above.
        Current.Items("WFCHILDMENUS") = ChildMenus
        Return sItem.ToString
    End Function
    ''' <summary>
    ''' Writes one style object named MenuName (RS_ or SS_ plus the menu name, from
    ''' RenderMenuScripts) as a with(...=new cf_style()){...} block, with one setting per non-empty
    ''' or non-zero pattern field. Border colors get the same '#' handling as in GetMenuPatterns,
    ''' SubImage is prefixed with ImagePath, and Transition fills both the over and out filters.
    ''' </summary>
    Private Shared Function CreatePatternScript(ByVal PatternName As MenuPattern, ByVal MenuName As String, ByVal ImagePath As String) As String
        Dim sPattern As New System.Text.StringBuilder(vbCrLf)
        sPattern.Append("with(")
        sPattern.Append(MenuName)
        sPattern.Append("=new cf_style()){")
        If PatternName.Alignment <> "" Then
            sPattern.Append(" align=""")
            sPattern.Append(PatternName.Alignment)
            sPattern.Append(""";")
        End If
        If PatternName.BdColor <> "" Then
            sPattern.Append(" bordercolor=""")
            sPattern.Append(PatternName.BdColor)
            sPattern.Append(""";")
        End If
        If PatternName.BdWidth <> 0 Then
            sPattern.Append(" borderwidth=")
            sPattern.Append(PatternName.BdWidth)
            sPattern.Append(";")
        End If
        If PatternName.FntBold <> "" Then
            sPattern.Append(" fontweight=""")
            sPattern.Append(PatternName.FntBold)
            sPattern.Append(""";")
        End If
        If PatternName.FntDecoration <> "" Then
            sPattern.Append(" decoration=""")
            sPattern.Append(PatternName.FntDecoration)
            sPattern.Append(""";")
        End If
        If PatternName.FntName <> "" Then
            sPattern.Append(" fontfamily=""")
            sPattern.Append(PatternName.FntName)
            sPattern.Append(""";")
        End If
        If PatternName.FntSize <> "" Then
            sPattern.Append(" fontsize=""")
            sPattern.Append(PatternName.FntSize)
            sPattern.Append(""";")
        End If
        If PatternName.FntStyle <> "" Then
            sPattern.Append(" fontstyle=""")
            sPattern.Append(PatternName.FntStyle)
            sPattern.Append(""";")
        End If
        If PatternName.OfBdColor <> "" Then
            If PatternName.OfBdColor.Length = 6 Then PatternName.OfBdColor = "#" & PatternName.OfBdColor
            sPattern.Append(" offborder=""1px solid ")
            sPattern.Append(PatternName.OfBdColor)
            sPattern.Append(""";")
        End If
        If PatternName.OfBgColor <> "" Then
            sPattern.Append(" offbgcolor=""")
            sPattern.Append(PatternName.OfBgColor.Replace("#", ""))
            sPattern.Append(""";")
        End If
        If PatternName.OfFnColor <> "" Then
            sPattern.Append(" offcolor=""")
            sPattern.Append(PatternName.OfFnColor.Replace("#", ""))
            sPattern.Append(""";")
        End If
        If PatternName.OnBdColor <> "" Then
            If PatternName.OnBdColor.Length = 6 Then PatternName.OnBdColor = "#" & PatternName.OnBdColor
            sPattern.Append(" onborder=""1px solid ")
            sPattern.Append(PatternName.OnBdColor)
            sPattern.Append(""";")
        End If
        If PatternName.OnBgColor <> "" Then
            sPattern.Append(" onbgcolor=""")
            sPattern.Append(PatternName.OnBgColor.Replace("#", ""))
            sPattern.Append(""";")
        End If
        If PatternName.OnFnColor <> "" Then
            sPattern.Append(" oncolor=""")
            sPattern.Append(PatternName.OnFnColor.Replace("#", ""))
            sPattern.Append(""";")
        End If
        If PatternName.Padding <> 0 Then
            sPattern.Append(" padding=")
            sPattern.Append(PatternName.Padding)
            sPattern.Append(";")
        End If
        If PatternName.SeparatorColor <> "" Then
            sPattern.Append(" separatorcolor=""")
            sPattern.Append(PatternName.SeparatorColor.Replace("#", ""))
            sPattern.Append(""";")
        End If
        If PatternName.SeparatorSize <> 0 Then
            sPattern.Append(" separatorsize=")
            sPattern.Append(PatternName.SeparatorSize)
            sPattern.Append(";")
        End If
        If PatternName.SeparatorPadding <> 0 Then
            sPattern.Append(" separatorpadding=")
            sPattern.Append(PatternName.SeparatorPadding)
            sPattern.Append(";")
        End If
        If PatternName.SubImage <> "" Then
            sPattern.Append(" subimage=""")
            sPattern.Append(ImagePath)
            sPattern.Append(PatternName.SubImage)
            sPattern.Append(""";")
        End If
        If PatternName.SubImagePadding <> 0 Then
            sPattern.Append(" subimagepadding=")
            sPattern.Append(PatternName.SubImagePadding)
            sPattern.Append(";")
        End If
        If PatternName.SubImagePosition <> "" Then
            sPattern.Append(" subimageposition=""")
            sPattern.Append(PatternName.SubImagePosition)
            sPattern.Append(""";")
        End If
        If PatternName.Transition <> "" Then
            sPattern.Append(" overfilter=""")
            sPattern.Append(PatternName.Transition)
            sPattern.Append(""";")
            sPattern.Append(" outfilter=""")
            sPattern.Append(PatternName.Transition)
            sPattern.Append(""";")
        End If
        sPattern.Append("}")
        sPattern.Append(vbCrLf)
        Return sPattern.ToString
    End Function
    ''' <summary>
    ''' Writes the LI elements of one list level and calls itself for each item's children inside a
    ''' nested UL. An item hidden by LocalOnly or Readers is skipped together with all its children,
    ''' since they are reached only through it.
    ''' </summary>
    Private Shared Function RenderMenu(ByVal MenuTreeItems As List(Of MenuTree), ByVal CSSList As String, ByVal Culture As String, ByVal ImagePath As String) As String
        If String.IsNullOrEmpty(CSSList) Then CSSList = ""
        ' One trailing semicolon is dropped so Split yields no empty last class; an empty list
        ' leaves CssItems as Nothing and the LI tags without a class.
        If CSSList.EndsWith(";") Then CSSList = CSSList.Substring(0, CSSList.Length - 1)
        Dim CssItems() As String
        If CSSList <> "" Then
            CssItems = CSSList.Split(";")
        End If
        Dim thisLevel As Integer = 0
        Dim sMenu As New System.Text.StringBuilder("")
        For Each item As MenuTree In MenuTreeItems
            If item.LocalOnly AndAlso Not (Settings.isWindowsAuthentication) Then
            ElseIf Not Credentials.isInRoles(item.Readers, ";") Then
            Else
                thisLevel = CInt(item.Hierarchy.Length / 3)
                sMenu.Append("<li")
                If CssItems Is Nothing Then
                    sMenu.Append(">")
                Else
                    ' The class is picked by level and falls back to the last entry for deeper
                    ' levels; e.g. 'top;sub' gives 'top' at level 1 and 'sub' at level 2 and
                    ' below.
                    If UBound(CssItems) >= thisLevel - 1 Then
                        sMenu.AppendFormat(" class=""{0}"">", System.Web.HttpUtility.HtmlAttributeEncode(CssItems(thisLevel - 1)))
                    Else
                        sMenu.AppendFormat(" class=""{0}"">", System.Web.HttpUtility.HtmlAttributeEncode(CssItems(UBound(CssItems))))
                    End If
                End If
                ' An image takes the place of the text, and an item without a URL is plain content
                ' with no link.
                If String.IsNullOrEmpty(item.Url) Then
                    If Not String.IsNullOrEmpty(item.Image) Then
                        sMenu.AppendFormat("<img src=""{0}{1}"" />", System.Web.HttpUtility.HtmlAttributeEncode(ImagePath), System.Web.HttpUtility.HtmlAttributeEncode(item.Image))
                    Else
                        sMenu.Append(System.Web.HttpUtility.HtmlEncode(GetMenuText(item.Name, item.NameKey, item.Language, Culture)))
                    End If
                Else
                    If Not String.IsNullOrEmpty(item.Image) Then
                        sMenu.AppendFormat("<a href=""{0}"" target=""{3}""><img src=""{1}{2}"" /></a>", System.Web.HttpUtility.HtmlAttributeEncode(item.Url), System.Web.HttpUtility.HtmlAttributeEncode(ImagePath), System.Web.HttpUtility.HtmlAttributeEncode(item.Image), System.Web.HttpUtility.HtmlAttributeEncode(item.Target))
                    Else
                        sMenu.AppendFormat("<a href=""{0}"" target=""{2}"">{1}</a>", System.Web.HttpUtility.HtmlAttributeEncode(item.Url), System.Web.HttpUtility.HtmlEncode(GetMenuText(item.Name, item.NameKey, item.Language, Culture)), System.Web.HttpUtility.HtmlAttributeEncode(item.Target))
                    End If
                End If
                If item.Children.Count = 0 Then
                    sMenu.AppendLine("</li>")
                Else
                    sMenu.AppendLine()
                    sMenu.AppendLine("<ul>")
                    ' CSSList is passed on with its trailing semicolon already removed, so each
                    ' level reuses the same class list.
                    sMenu.Append(RenderMenu(item.Children, CSSList, Culture, ImagePath))
                    sMenu.AppendLine("</ul></li>")
                End If
            End If
        Next

        Return sMenu.ToString
    End Function
    ''' <summary>
    ''' Hangs Item under its parent by walking down the tree along prefix matches. At the first node
    ''' whose Hierarchy is a prefix of Item's, it appends Item if that node is exactly one level up,
    ''' otherwise it descends into that node's children. For example, '001002003' with roots ['001']
    ''' descends into '001' and is appended to '001002'. If no node matches at some level, the item
    ''' is not added anywhere.
    ''' </summary>
    Private Shared Sub AddTreeChild(ByRef Tree As List(Of MenuTree), ByVal Item As MenuTree)
        For Each treeItem In Tree
            If Item.Hierarchy.StartsWith(treeItem.Hierarchy) Then
                If treeItem.Hierarchy.Length = Item.Hierarchy.Length - 3 Then
                    Dim childList As List(Of MenuTree) = treeItem.Children
                    childList.Add(Item)
                    treeItem.Children = childList
                Else
                    AddTreeChild(treeItem.Children, Item)
                End If
                ' Stops at the first matching node, since an item belongs under one parent only.
                Return
            End If
        Next
    End Sub
    ''' <summary>
    ''' Picks the label. An empty Culture returns MenuName untouched. An item with no NameKey or no
    ''' Language, or whose Language shares its first two characters with Culture, returns the
    ''' trimmed MenuName. Otherwise the lookups below run, with MenuName as the fallback.
    ''' </summary>
    Private Shared Function GetMenuText(ByVal MenuName As String, ByVal MenuNameKey As String, ByVal Language As String, ByVal Culture As String) As String
        Dim newMenuText As String
        If Culture = "" Then
            Return MenuName
        Else
            If MenuNameKey.Trim = "" Or Language = "" Then
                Return MenuName.Trim
            Else
                If Culture.Substring(0, 2) = Language.Substring(0, 2) Then
                    Return MenuName.Trim
                Else
                    ' Both lookups use the current thread's UI culture name, not the Culture
                    ' argument, which only decides whether a lookup is made at all.
                    newMenuText = MenuTranslation.GetTranslation(MenuNameKey, Thread.CurrentThread.CurrentUICulture.Name)
                    If newMenuText = "" Then newMenuText = DrataVia.Globalization.Glossary.GetText(MenuNameKey, Thread.CurrentThread.CurrentUICulture.Name)
                    ' When neither source gives a translation, the name is returned as stored,
                    ' untrimmed.
                    If newMenuText = "" Then newMenuText = MenuName
                    Return newMenuText
                End If
            End If
        End If
    End Function
#End Region

End Class
