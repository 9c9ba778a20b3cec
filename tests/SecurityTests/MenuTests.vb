Imports DrataVia.Menus
Imports DrataVia.ValueObjects
Imports Xunit

Public Class MenuTests
    Inherits TestHost

    ''' <summary>
    ''' Id of the Admins role created by NewMenu, used later to restrict the Admin item and the menu
    ''' and to check the roles attribute in the XML output.
    ''' </summary>
    Private _adminRole As Integer

    ''' <summary>
    ''' A style with root, sub and selected patterns, and a menu of three levels: Home (translated
    ''' through its NameKey) with Sub and Deep under it, Admin for the Admins role only, and a
    ''' LocalOnly item. The user "admin" holds the Admins role.
    ''' </summary>
    Private Function NewMenu(Optional ByVal MenuAlias As String = "main") As Menu
        ' Starts an anonymous request, so the setup below runs outside any signed-in user.
        Request()
        Dim patterns As New List(Of MenuPattern)
        ' Only the selected pattern gets an off background colour of "#00ff00"; the render tests
        ' look for "offbgcolor=00ff00" to tell whether the selected pattern was applied.
        For Each name As String In New String() {"Root", "Sub", "Sel"}
            Dim pattern As New MenuPattern With {.Name = name & " pattern", .Orientation = "horizontal", .Height = 20, .BdColor = "#000000", .OnBgColor = "#ff0000"}
            If name = "Sel" Then pattern.OfBgColor = "#00ff00"
            Style.Patterns.AddMenuPattern(pattern)
            patterns.Add(pattern)
        Next
        Dim menuStyle As New MenuStyle With {.StyleAlias = "blue", .RootPattern = patterns(0), .SubPattern = patterns(1), .SelPattern = patterns(2)}
        Style.AddMenuStyle(menuStyle)
        _adminRole = DrataVia.Role.WFRoles.AddRole(New Role With {.Name = "Admins", .Enabled = True, .Owner = New Owner(-1, "")})
        Dim admin As Integer = DrataVia.User.UserBase.AddUser(New UserBase With {.Login = "admin"})
        ' Makes "admin" a member of the new role, so a request as "admin" can see items whose
        ' Readers hold this role's Id.
        DrataVia.Role.WFRoles.AppendUsersToRole(_adminRole, New Integer() {admin})

        Dim menu As New Menu With {.MenuAlias = MenuAlias, .Languages = "en;pt", .DefaultStyle = menuStyle, .Owner = New Owner(-1, "")}
        Configuration.AddMenuConfig(menu)
        ' Hierarchy uses three digits per level, so "001001001" sits under "001001", which sits
        ' under "001". The Urls cover absolute, relative and "./" forms. Readers holds the role Id
        ' as text, and the LocalOnly item is expected to be left out of the rendered outputs.
        For Each item As MenuItem In New MenuItem() {
                New MenuItem With {.Hierarchy = "001", .Name = "Home", .NameKey = "menu.home", .Language = "en", .Url = "/default.aspx"},
                New MenuItem With {.Hierarchy = "001001", .Name = "Sub", .Url = "sub.aspx"},
                New MenuItem With {.Hierarchy = "001001001", .Name = "Deep", .Url = "./deep.aspx"},
                New MenuItem With {.Hierarchy = "002", .Name = "Admin", .Url = "/admin.aspx", .Readers = CStr(_adminRole)},
                New MenuItem With {.Hierarchy = "003", .Name = "Local", .Url = "/local.aspx", .LocalOnly = True}}
            ' ParentMenu must be set before AddMenuItem, since that is how the item is tied to
            ' this menu.
            item.ParentMenu = menu
            Configuration.Item.AddMenuItem(item)
        Next
        ' Reloads the menu from storage so the caller gets the stored Ids and the item list.
        Return Configuration.GetMenuConfig(menu.Id)
    End Function

    Private Shared Function Names(ByVal Items As IEnumerable(Of MenuItem)) As String()
        Return Items.Select(Function(i) i.Name).ToArray()
    End Function

    <Fact>
    Public Sub N1_Menus()
        Dim menu As Menu = NewMenu()
        Assert.Equal(5, menu.Items.Count)
        Assert.Equal("blue", menu.DefaultStyle.StyleAlias)
        Assert.Equal(menu.Id, Configuration.GetMenuConfigbyAlias("main").Id)
        ' The style argument chooses another style for this load only, by alias or by Id.
        Dim red As Integer = Style.AddMenuStyle(New MenuStyle With {.StyleAlias = "red", .RootPattern = menu.DefaultStyle.RootPattern, .SubPattern = menu.DefaultStyle.SubPattern, .SelPattern = menu.DefaultStyle.SelPattern})
        Assert.Equal("red", Configuration.GetMenuConfigbyAlias("main", "red").DefaultStyle.StyleAlias)
        Assert.Equal("red", Configuration.GetMenuConfig(menu.Id, red).DefaultStyle.StyleAlias)

        ' Readers is expected to be stored and read back exactly as given.
        menu.Readers = "-2"
        Assert.True(Configuration.UpdateMenuConfig(menu))
        Assert.Equal("-2", Configuration.GetMenuConfigbyAlias("main").Readers)
        Assert.Equal(1, Configuration.ListMenuConfig().Count)
        Configuration.ClearMenuCache()
        Assert.True(Configuration.DeleteMenuConfig(menu.Id))
        Assert.Equal(0, Configuration.ListMenuConfig().Count)
    End Sub

    <Fact>
    Public Sub N2_Items()
        Dim menu As Menu = NewMenu()
        ' Items are in hierarchy order, so Items(1) is the second-level "Sub". The True argument
        ' loads ParentMenu, which the next assertion reads.
        Dim item As MenuItem = Configuration.Item.GetMenuItem(menu.Items(1).Id, True)
        Assert.Equal("Sub", item.Name)
        Assert.Equal("main", item.ParentMenu.MenuAlias)
        item.Name = "Renamed"
        Assert.True(Configuration.Item.UpdateMenuItem(item))
        Assert.Equal("Renamed", Configuration.GetMenuConfigbyAlias("main").Items(1).Name)
        ' Deleting "Sub" leaves four items; its child "Deep" is not deleted with it.
        Assert.True(Configuration.Item.DeleteMenuItem(item.Id))
        Assert.Equal(4, Configuration.Item.ListMenuItem().Count)
        Assert.Equal(4, Configuration.GetMenuConfigbyAlias("main").Items.Count)
    End Sub

    <Fact>
    Public Sub N3_MenuExportAndImport()
        Dim menu As Menu = NewMenu()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "menu-export.txt")
        ' The import takes a new alias and owner Id. Its items match by name, and it reuses the
        ' existing style by Id without adding patterns, so the count stays at 3.
        Assert.True(Configuration.Management.ExportMenutoFile("main", file))
        Dim owner As Integer = DrataVia.User.Owner.Create(New Owner With {.Name = "Acme"})
        Dim copy As Menu = Configuration.GetMenuConfig(Configuration.Management.ImportMenuFromFile(file, "copy", owner))
        Assert.Equal("copy", copy.MenuAlias)
        Assert.Equal(owner, copy.Owner.Id)
        Assert.Equal(Names(menu.Items), Names(copy.Items))
        Assert.Equal(menu.DefaultStyle.Id, copy.DefaultStyle.Id)
        Assert.Equal(3, Style.Patterns.ListMenuPattern().Count)

        ' Importing without an alias is expected to name the copy "Imported main # 1". With owner
        ' Id 999 the import is expected to return 0, meaning nothing was created.
        Dim again As Menu = Configuration.GetMenuConfig(Configuration.Management.ImportMenufromMemory(Configuration.Management.ExportMenutoMemory("main")))
        Assert.Equal("Imported main # 1", again.MenuAlias)
        Assert.Equal(0, Configuration.Management.ImportMenufromMemory(Configuration.Management.ExportMenutoMemory("main"), "", 999))

        ' A menu with no items must still export and import, both under a given alias and with an
        ' owner Id.
        Configuration.AddMenuConfig(New Menu With {.MenuAlias = "bare", .DefaultStyle = menu.DefaultStyle})
        Assert.True(Configuration.Management.ImportMenufromMemory(Configuration.Management.ExportMenutoMemory("bare"), "bare copy") > 0)
        Assert.Equal(owner, Configuration.GetMenuConfig(Configuration.Management.ImportMenufromMemory(Configuration.Management.ExportMenutoMemory("bare"), "", owner)).Owner.Id)
    End Sub

    <Fact>
    Public Sub N4_Styles()
        Dim menu As Menu = NewMenu()
        ' The True argument loads the menus that use the style. An update to the style must show
        ' up in the menu's DefaultStyle when the menu is read again.
        Dim blue As MenuStyle = Style.GetMenuStylebyAlias("blue", True)
        Assert.Equal(menu.Id, blue.Menus.Single().Id)
        Assert.True(Style.IsInUse(blue.Id))
        blue.OpenOnClick = True
        Assert.True(Style.UpdateMenuStyle(blue))
        Assert.True(Style.GetMenuStyle(blue.Id).OpenOnClick)
        Assert.True(Configuration.GetMenuConfigbyAlias("main").DefaultStyle.OpenOnClick)
        ' A style that no menu uses is reported as not in use and can be deleted, which brings the
        ' count back to one.
        Dim spare As Integer = Style.AddMenuStyle(New MenuStyle With {.StyleAlias = "spare", .RootPattern = blue.RootPattern, .SubPattern = blue.SubPattern, .SelPattern = blue.SelPattern})
        Assert.False(Style.IsInUse(spare))
        Assert.Equal(2, Style.ListMenuStyle().Count)
        Assert.True(Style.DeleteMenuStyle(spare))
        Assert.Equal(1, Style.ListMenuStyle().Count)
    End Sub

    <Fact>
    Public Sub N5_Patterns()
        Dim menu As Menu = NewMenu()
        ' Finds the pattern whose "Name" field equals "Root pattern"; PatternStyles lists the
        ' styles that use it.
        Dim root As MenuPattern = Style.Patterns.FindMenuPattern("Name", "Root pattern", True)
        Assert.Equal(menu.DefaultStyle.RootPattern.Id, root.Id)
        Assert.True(Style.Patterns.PatternIsInUse(root.Id))
        Assert.Equal("blue", Style.Patterns.PatternStyles(root.Id).Single().StyleAlias)
        root.Width = 120
        Assert.True(Style.Patterns.UpdateMenuPattern(root))
        Assert.Equal(120, Style.Patterns.GetMenuPattern(root.Id).Width)
        ' A pattern that no style uses can be deleted, which brings the count back to the three
        ' created in NewMenu.
        Dim unused As Integer = Style.Patterns.AddMenuPattern(New MenuPattern With {.Name = "Unused"})
        Assert.False(Style.Patterns.PatternIsInUse(unused))
        Assert.True(Style.Patterns.DeleteMenuPattern(unused))
        Assert.Equal(3, Style.Patterns.ListMenuPattern().Count)
    End Sub

    <Fact>
    Public Sub N6_StyleExportAndImport()
        Dim menu As Menu = NewMenu()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "style-export.txt")
        ' Importing an export of an unchanged style is expected to return the existing style's Id
        ' instead of creating a copy, whether the export went through memory or a file.
        Assert.True(Style.Management.ExportMenuStyletoFile("blue", file))
        Dim exported As String = Style.Management.ExportMenuStyletoMemory(menu.DefaultStyle)
        Assert.Equal(menu.DefaultStyle.Id, Style.Management.ImportMenuStylefromMemory(exported))
        Assert.Equal(menu.DefaultStyle.Id, Style.Management.ImportsMenuStyleFromFile(file))

        ' Changing the alias and the root pattern's name is expected to create a new style and
        ' exactly one new pattern (4 in all), while the unchanged sub pattern is reused by Id.
        Dim renamed As MenuStyle = Style.GetMenuStylebyAlias("blue", True)
        renamed.StyleAlias = "green"
        renamed.RootPattern.Name = "Green pattern"
        Dim green As Integer = Style.Management.ImportMenuStylefromMemory(Style.Management.ExportMenuStyletoMemory(renamed))
        Assert.NotEqual(menu.DefaultStyle.Id, green)
        Assert.Equal(4, Style.Patterns.ListMenuPattern().Count)
        Assert.Equal(menu.DefaultStyle.SubPattern.Id, Style.GetMenuStyle(green).SubPattern.Id)
        ' Exporting an unknown alias gives "".
        Assert.Equal("", Style.Management.ExportMenuStyletoMemory("none"))
    End Sub

    <Fact>
    Public Sub N7_MenuTranslation()
        ' A translation is looked up by NameKey and language; a language with no entry gives "".
        Dim translation As New DrataVia.ValueObjects.MenuTranslation With {.NameKey = "menu.home", .Language = "pt-BR", .Message = "Inicio"}
        Dim id As Integer = DrataVia.Menus.MenuTranslation.AddTranslation(translation)
        Assert.Equal("Inicio", DrataVia.Menus.MenuTranslation.GetTranslation("menu.home", "pt-BR"))
        Assert.Equal("", DrataVia.Menus.MenuTranslation.GetTranslation("menu.home", "es-ES"))
        translation.Message = "Início"
        Assert.True(DrataVia.Menus.MenuTranslation.UpdateMenuTranslation(translation))
        Assert.Equal("Início", DrataVia.Menus.MenuTranslation.GetMenuTranslation(id).Message)
        Assert.Equal(1, DrataVia.Menus.MenuTranslation.ListMenuTranslation().Count)
        Assert.True(DrataVia.Menus.MenuTranslation.DeleteMenuTranslation(id))
        Assert.Equal(0, DrataVia.Menus.MenuTranslation.ListMenuTranslation().Count)
    End Sub

    <Fact>
    Public Sub N8_RenderMenuScripts()
        Dim menu As Menu = NewMenu()
        ' The second argument carries "main=<item Id>", which marks that item as selected: the
        ' output then carries its NAVID and the selected pattern's off colour.
        Request("admin", "main=" & menu.Items(0).Id)
        Dim script As String = MenuRender.RenderMenuScripts("main", "", "", "/img/")
        ' The script is wrapped in a DIV, ends with the call to montaMenus, and writes colours
        ' without "#". The LocalOnly item is left out.
        Assert.StartsWith("<DIV>", script)
        Assert.Contains("with(RS_main=new cf_style())", script)
        Assert.Contains("new menuname(""main"")", script)
        Assert.Contains("Admin", script)
        Assert.Contains("NAVID=" & menu.Items(0).Id, script)
        Assert.Contains("offbgcolor=00ff00", script)
        Assert.DoesNotContain("Local", script)
        Assert.EndsWith("montaMenus();</script></DIV>", script)
        ' The selection can also be given as the item's name in lower case; the Home item is still
        ' rendered.
        Request("admin", "main=home")
        Assert.Contains("text=Home", MenuRender.RenderMenuScripts("main"))

        ' A guest is not in the Admins role and has no selection, so neither the Admin item nor
        ' the selected colour appears.
        Request("guest")
        script = MenuRender.RenderMenuScripts("main")
        Assert.DoesNotContain("Admin", script)
        Assert.DoesNotContain("offbgcolor=00ff00", script)
        ' Once the whole menu is restricted to the role, a guest gets "" from RenderMenuScripts,
        ' as an unknown alias also does.
        menu.Readers = CStr(_adminRole)
        Configuration.UpdateMenuConfig(menu)
        Assert.Equal("", MenuRender.RenderMenuScripts("main"))
        Assert.Equal("", MenuRender.RenderMenuScripts("none"))
    End Sub

    <Fact>
    Public Sub N8_StyleWithNoSubOrSelectedPattern()
        Dim blue As MenuStyle = NewMenu().DefaultStyle
        ' A pattern Id of -1 leaves the style without a sub or selected pattern. Submenus then
        ' reuse the root style RS_main, no SS_main is written, and each submenu is named after the
        ' alias plus "_F" plus the parent's hierarchy.
        blue.SubPattern = New MenuPattern With {.Id = -1}
        blue.SelPattern = New MenuPattern With {.Id = -1}
        Style.UpdateMenuStyle(blue)
        Request("admin")
        Dim script As String = MenuRender.RenderMenuScripts("main")
        Assert.DoesNotContain("SS_main", script)
        Assert.Contains("style=RS_main;", script)
        Assert.Contains("text=Deep", script)
        Assert.Contains("with(main_F001=new menuname(""main_F001"")){", script)
        Assert.Contains("showmenu=main_F001;", script)
    End Sub

    <Fact>
    Public Sub N9_RenderMenuXML()
        NewMenu()
        Request("admin")
        Dim xml As String = MenuRender.RenderMenuXML("main")
        Dim doc As XDocument = XDocument.Parse(xml)
        Dim ns As XNamespace = "http://schemas.microsoft.com/AspNet/SiteMap-File-1.0"
        ' The sitemap nodes nest by hierarchy, so Deep lies three levels down under Home and Sub;
        ' the LocalOnly item is left out.
        Assert.Equal(New String() {"Home", "Sub", "Deep", "Admin"}, doc.Descendants(ns + "siteMapNode").Select(Function(n) n.Attribute("title").Value).ToArray())
        Assert.Equal("Deep", doc.Root.Element(ns + "siteMapNode").Element(ns + "siteMapNode").Element(ns + "siteMapNode").Attribute("title").Value)
        Request()
        ' For an anonymous request, a third argument of True is expected to include the restricted
        ' item with its role Id in the roles attribute; without it, the Admin item is hidden.
        Assert.Contains("roles=""" & _adminRole & """", MenuRender.RenderMenuXML("main", "", True))
        Assert.DoesNotContain("Admin", MenuRender.RenderMenuXML("main"))

        ' An item that repeats an existing hierarchy is expected to be left out: only the first
        ' "001" node appears, in the XML output and in the list output alike.
        Configuration.Item.AddMenuItem(New MenuItem With {.Hierarchy = "001", .Name = "Home again", .ParentMenu = Configuration.GetMenuConfigbyAlias("main")})
        Assert.Single(XDocument.Parse(MenuRender.RenderMenuXML("main")).Root.Elements(ns + "siteMapNode").Where(Function(n) n.Attribute("title").Value = "Home"))
        Assert.DoesNotContain("Home again", MenuRender.RenderMenuULLI("main"))
        ' A menu whose only item is LocalOnly renders a sitemap with no nodes.
        Dim local As New Menu With {.MenuAlias = "local", .DefaultStyle = Configuration.GetMenuConfigbyAlias("main").DefaultStyle}
        Configuration.AddMenuConfig(local)
        Configuration.Item.AddMenuItem(New MenuItem With {.Hierarchy = "001", .Name = "Local", .LocalOnly = True, .ParentMenu = local})
        Assert.Empty(XDocument.Parse(MenuRender.RenderMenuXML("local")).Descendants(ns + "siteMapNode"))
    End Sub

    <Fact>
    Public Sub N10_GetMenuObjectsAndListAllItems()
        NewMenu()
        Request("guest")
        ' For a guest, the restricted and LocalOnly items are filtered out. A third argument of
        ' True returns every item, as ListAllItems does, and an unknown alias gives an empty list.
        Assert.Equal(New String() {"Home", "Sub", "Deep"}, Names(MenuRender.GetMenuObjects("main")))
        Assert.Equal(New String() {"Home", "Sub", "Deep", "Admin", "Local"}, Names(MenuRender.GetMenuObjects("main", "", True)))
        Assert.Equal(5, MenuRender.ListAllItems("main").Count)
        Assert.Empty(MenuRender.GetMenuObjects("none"))
    End Sub

    <Fact>
    Public Sub N11_RenderMenuULLI()
        NewMenu()
        DrataVia.Menus.MenuTranslation.AddTranslation(New DrataVia.ValueObjects.MenuTranslation With {.NameKey = "menu.home", .Language = "pt-BR", .Message = "Entrada"})
        Request("admin")
        ' The arguments are the alias, one CSS class per level separated by semicolons, the
        ' language and the id of the wrapping div. Levels past the last class are expected to
        ' reuse it, so Deep gets "sub". Links are written with an empty target.
        Dim html As String = MenuRender.RenderMenuULLI("main", "top;sub", "en-US", "nav")
        Assert.Contains("<div id=""nav"">", html)
        Assert.Contains("<li class=""top""><a href=""/default.aspx"" target="""">Home</a>", html)
        Assert.Contains("<li class=""sub""><a href=""./deep.aspx"" target="""">Deep</a></li>", html)
        Assert.Contains("Admin", html)
        Assert.DoesNotContain("Local", html)

        ' Which text is shown depends on both the language argument and the thread's UI culture.
        ' pt-BR uses the stored translation, while de-DE has none and falls back to Name. Under an
        ' es-ES culture a different text is expected. The culture is restored in Finally.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture
        Try
            Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("pt-BR")
            Assert.Contains(">Entrada</a>", MenuRender.RenderMenuULLI("main", "", "pt-BR"))
            Assert.Contains(">Home</a>", MenuRender.RenderMenuULLI("main", "", "de-DE"))
            Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("es-ES")
            Assert.Contains(">Inicio</a>", MenuRender.RenderMenuULLI("main", "", "pt-BR"))
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = culture
        End Try
        Request("guest")
        Assert.DoesNotContain("Admin", MenuRender.RenderMenuULLI("main"))
    End Sub

End Class
