Imports System.Web
Imports System.Web.Caching

Imports DrataVia.Data
Imports DrataVia.ValueObjects
Imports DrataVia.Security
Imports DrataVia.Library
Imports DrataVia.Library.Objects
Imports DrataVia.Monitoring
Imports DrataVia.Library.Files

Public Class Configuration

	''' <summary>
	''' Created once, when Configuration is first used. Its constructor registers the connection
	''' mapping, and every public entry point below shares this instance and its cache handling.
	''' </summary>
	Private Shared _MenuConfig As New MenuManager

#Region " Menu Items CRUD "

	''' <summary>
	''' Static entry points for single menu items. Each call is passed unchanged to the shared
	''' MenuManager, which logs failures through Events and reports them as -1, False or Nothing
	''' instead of throwing.
	''' </summary>
	Public Class Item

		Public Shared Function AddMenuItem(ByVal MenuItemInfo As MenuItem) As Integer
			Return _MenuConfig.AddMenuItem(MenuItemInfo)
		End Function

		Public Shared Function DeleteMenuItem(ByVal MenuItemId As Integer) As Boolean
			Return _MenuConfig.DeleteMenuItem(MenuItemId)
		End Function

		Public Shared Function GetMenuItem(ByVal Id As Integer, Optional ByVal FullRetrieve As Boolean = False) As MenuItem
			Return _MenuConfig.GetMenuItem(Id, FullRetrieve)
		End Function

		Public Shared Function UpdateMenuItem(ByVal MenuItemInfo As MenuItem) As Boolean
			Return _MenuConfig.UpdateMenuItem(MenuItemInfo)
		End Function

		''' <summary>
		''' PageIndex is zero-based and counts whole pages. MenuManager turns it into a row offset.
		''' </summary>
		Public Shared Function ListMenuItem(Optional ByVal SortFields As IList = Nothing, Optional ByVal ListFilters As IList = Nothing, Optional ByVal SubFilters As IList = Nothing, Optional ByVal PageSize As Integer = 0, Optional ByVal PageIndex As Integer = 0) As ArrayList
			Return _MenuConfig.ListMenuItem(SortFields, ListFilters, SubFilters, PageSize, PageIndex)
		End Function

	End Class

#End Region

#Region " Menu Management "

	Public Shared Function AddMenuConfig(ByVal MenuConfigInfo As Menu) As Integer
		Return _MenuConfig.AddMenuConfig(MenuConfigInfo)
	End Function

	Public Shared Function DeleteMenuConfig(ByVal MenuConfigId As Integer) As Boolean
		Return _MenuConfig.DeleteMenuConfig(MenuConfigId)
	End Function

	''' <summary>
	''' A StyleId of 0 returns the menu with its stored style. Any other id is resolved to a style
	''' alias before the cached lookup.
	''' </summary>
	Public Shared Function GetMenuConfig(ByVal Id As Integer, Optional ByVal StyleId As Integer = 0) As Menu
		Return _MenuConfig.GetMenuConfig(Id, StyleId)
	End Function

	''' <summary>
	''' With UseCache set to False, the shared menu hashtable is skipped and nothing is stored in
	''' it.
	''' </summary>
	Public Shared Function GetMenuConfigbyAlias(ByVal MenuAlias As String, Optional ByVal StyleAlias As String = "", Optional ByVal UseCache As Boolean = True) As Menu
		Return _MenuConfig.GetMenuConfigbyAlias(MenuAlias, StyleAlias, UseCache)
	End Function

	''' <summary>
	''' Style.MenuStyleManager calls this after an in-use style is updated, or before one is
	''' deleted.
	''' </summary>
	Public Shared Sub ClearMenuCache()
		_MenuConfig.ClearMenuCache()
	End Sub

	Public Shared Function UpdateMenuConfig(ByVal MenuConfigInfo As Menu) As Boolean
		Return _MenuConfig.UpdateMenuConfig(MenuConfigInfo)
	End Function

	Public Shared Function ListMenuConfig(Optional ByVal SortFields As IList = Nothing, Optional ByVal ListFilters As IList = Nothing, Optional ByVal SubFilters As IList = Nothing, Optional ByVal PageSize As Integer = 0, Optional ByVal PageIndex As Integer = 0) As ArrayList
		Return _MenuConfig.ListMenuConfig(SortFields, ListFilters, SubFilters, PageSize, PageIndex)
	End Function

#End Region

#Region " Menu import / export "

	''' <summary>
	''' Import and export of whole menus as strings of binary-serialized Menu objects, either in
	''' memory or in a file.
	''' </summary>
	Public Class Management

		Public Shared Function ExportMenutoFile(ByVal MenuAlias As String, ByVal Filename As String) As Boolean
			Return _MenuConfig.ExportMenutoFile(MenuAlias, Filename)
		End Function


		Public Shared Function ExportMenutoMemory(ByVal MenuAlias As String) As String
			Return _MenuConfig.ExportMenutoMemory(MenuAlias)
		End Function


		''' <summary>
		''' NewAlias replaces the stored alias, and OwnerId reassigns the owner. Leaving either at
		''' its default keeps the value carried in the file.
		''' </summary>
		Public Shared Function ImportMenuFromFile(ByVal Filename As String, Optional ByVal NewAlias As String = "", Optional ByVal OwnerId As Integer = 0) As Integer
			Return _MenuConfig.ImportMenuFromFile(Filename, NewAlias, OwnerId)
		End Function

		Public Shared Function ImportMenufromMemory(ByVal MenuInfo As String, Optional ByVal NewAlias As String = "", Optional ByVal OwnerId As Integer = 0) As Integer
			Return _MenuConfig.ImportMenufromMemory(MenuInfo, NewAlias, OwnerId)
		End Function

	End Class

#End Region

#Region " Menu Manager - Internal "

	Private Class MenuManager

		''' <summary>
		''' When WFFramework.ConnectionAlias is set, both Menu and MenuItem are mapped to that
		''' connection for all later DataMapping calls. When it is empty, no mapping is added here.
		''' </summary>
		Public Sub New()
			Dim ConnectionAlias As String = Settings.GetSetting("WFFramework.ConnectionAlias", "")
			If ConnectionAlias <> "" Then
				Data.DataMapping.AddConnStringMapping(GetType(Menu).FullName, ConnectionAlias)
				Data.DataMapping.AddConnStringMapping(GetType(MenuItem).FullName, ConnectionAlias)
			End If
		End Sub


#Region " Menu Items CRUD "

		Public Function AddMenuItem(ByVal MenuItemInfo As MenuItem) As Integer
			Try
				Data.DataMapping.AddItem(MenuItemInfo, "")
				' Drops every cached copy of the parent menu, so the next read reloads it together
				' with the new item. ParentMenu must be set: if it is Nothing, the exception is
				' caught and -1 is returned.
				RemoveMenuFromCache(MenuItemInfo.ParentMenu.Id, "")
				Events.Raise(EventTypes.Information, "AddMenuItem", "Name : " & MenuItemInfo.Name, EventCodes.MenuManagement, Nothing)
				Return MenuItemInfo.Id
			Catch ex As Exception
				Events.Raise(EventTypes.Error, "MenuItem Management", "AddMenuItem Error : " & ex.Message, EventCodes.MenuManagement, ex)
				Return -1
			End Try
		End Function

		Public Function DeleteMenuItem(ByVal MenuItemId As Integer) As Boolean
			Try
				ClearCache(MenuItemId)
				' The item is loaded before deletion only to learn its parent menu, whose cache
				' entries are removed after the delete.
				Dim MenuIt As MenuItem = GetMenuItem(MenuItemId, False)
				Data.DataMapping.DeleteItem(MenuIt, "")
				RemoveMenuFromCache(MenuIt.ParentMenu.Id, "")
				Events.Raise(EventTypes.Information, "DeleteMenuItem", "Id : " & MenuItemId, EventCodes.MenuManagement, Nothing)
				Return True
			Catch ex As Exception
				Events.Raise(EventTypes.Error, "MenuItem Management", "DeleteMenuItem Error : " & ex.Message, EventCodes.MenuManagement, ex)
				Return False
			End Try
		End Function

		Public Function GetMenuItem(ByVal Id As Integer, Optional ByVal FullRetrieve As Boolean = False) As MenuItem
			Try
				Dim StaticKey As String = "FULLMENUIT_" & Id
				' Only full retrievals are cached, under FULLMENUIT_ plus the id. A plain
				' retrieval always reads through DataMapping.
				If FullRetrieve AndAlso HttpContext.Current.Cache(StaticKey) IsNot Nothing Then
					Return CType(HttpContext.Current.Cache.Item(StaticKey), MenuItem)
				End If
				Dim MenuIt As New MenuItem
				Data.DataMapping.GetItem(MenuIt, Id, "", FullRetrieve, False)
				If FullRetrieve Then
					' The absolute expiry is read from WFFramework.Cache.Static and defaults to 5
					' minutes. TimeSpan.Zero means no sliding expiry.
					Dim Exp As Integer = Settings.GetSetting("WFFramework.Cache.Static", 5)
					' Cache.Add leaves an entry that is already present in place rather than
					' replacing it.
					HttpContext.Current.Cache.Add(StaticKey, MenuIt, Nothing, Now.AddMinutes(Exp), TimeSpan.Zero, CacheItemPriority.Normal, Nothing)
				End If
				Return MenuIt
			Catch ex As Exception
				Events.Raise(EventTypes.Error, "MenuItem Management", "GetMenuItem Error : " & ex.Message, EventCodes.MenuManagement, ex)
				Return Nothing
			End Try
		End Function

		Public Function UpdateMenuItem(ByVal MenuItemInfo As MenuItem) As Boolean
			Try
				ClearCache(MenuItemInfo.Id)
				Data.DataMapping.UpdateItem(MenuItemInfo, "")
				RemoveMenuFromCache(MenuItemInfo.ParentMenu.Id, "")
				Events.Raise(EventTypes.Information, "UpdateMenuItem", "Name : " & MenuItemInfo.Name, EventCodes.MenuManagement, Nothing)
				Return True
			Catch ex As Exception
				Events.Raise(EventTypes.Error, "MenuItem Management", "UpdateMenuItem Error : " & ex.Message, EventCodes.MenuManagement, ex)
				Return False
			End Try
		End Function

		Public Function ListMenuItem(Optional ByVal SortFields As IList = Nothing, Optional ByVal ListFilters As IList = Nothing, Optional ByVal SubFilters As IList = Nothing, Optional ByVal PageSize As Integer = 0, Optional ByVal PageIndex As Integer = 0) As ArrayList
			Try
				' The offset is PageSize times PageIndex. For example, PageSize 20 with PageIndex
				' 3 skips 60 rows.
				Return Data.DataMapping.ListItems(GetType(MenuItem), "", False, SortFields, ListFilters, SubFilters, PageSize, PageSize * PageIndex)
			Catch ex As Exception
				Events.Raise(EventTypes.Error, "MenuItem Management", "ListMenuItem Error : " & ex.Message, EventCodes.MenuManagement, ex)
				Return Nothing
			End Try
		End Function

		''' <summary>
		''' Removes only the full-retrieve entry that GetMenuItem stores for this item id. It does
		''' not touch the menu hashtable.
		''' </summary>
		Private Shared Sub ClearCache(ByVal MenuId As Integer)
			HttpContext.Current.Cache.Remove("FULLMENUIT_" & MenuId)
		End Sub

#End Region

#Region " Menu configuration "

		''' <summary>
		''' No cache entry needs removing here: GetIdfromAlias caches only aliases that were found,
		''' so a new alias cannot already be cached.
		''' </summary>
		Public Function AddMenuConfig(ByVal MenuConfigInfo As Menu) As Integer
			Try
				Data.DataMapping.AddItem(MenuConfigInfo, "")
				Events.Raise(EventTypes.Information, "AddMenuConfig", "Name " & MenuConfigInfo.MenuAlias, EventCodes.MenuManagement, Nothing)
				Return MenuConfigInfo.Id
			Catch ex As Exception
				Events.Raise(EventTypes.Error, "Menu Management", "AddMenuConfig Error : " & ex.Message, EventCodes.MenuManagement, ex)
				Return -1
			End Try
		End Function

		Public Function DeleteMenuConfig(ByVal MenuConfigId As Integer) As Boolean
			Try
				Dim MenuDeletion As New Menu
				Data.DataMapping.GetItem(MenuDeletion, MenuConfigId, "", False, False)
				' A menu that cannot be loaded counts as already deleted, and the call reports
				' success.
				If MenuDeletion Is Nothing OrElse MenuDeletion.Id < 1 Then Return True
				Data.DataMapping.DeleteItem(MenuDeletion, "")
				' The alias is passed here, so the cached alias-to-id entry is dropped along with
				' every cached styled copy.
				RemoveMenuFromCache(MenuConfigId, MenuDeletion.MenuAlias)
				Events.Raise(EventTypes.Information, "DeleteMenuConfig", "Id " & MenuConfigId, EventCodes.MenuManagement, Nothing)
				Return True
			Catch ex As Exception
				Events.Raise(EventTypes.Error, "Menu Management", "DeleteMenuItem Error : " & ex.Message, EventCodes.MenuManagement, ex)
				Return False
			End Try
		End Function

		Public Function GetMenuConfig(ByVal Id As Integer, Optional ByVal StyleId As Integer = 0) As Menu
			' If no style exists for StyleId, the null-conditional yields Nothing. VB compares
			' Nothing as equal to "", so the unstyled cache key is used.
			Return GetMenuFromCache(Id, If(StyleId = 0, "", Style.GetMenuStyle(StyleId)?.StyleAlias))
		End Function

		Public Function GetMenuConfigbyAlias(ByVal MenuAlias As String, Optional ByVal StyleAlias As String = "", Optional ByVal UseCache As Boolean = True) As Menu
			' An unknown alias gives id 0, which then flows into the load calls below.
			Dim MId As Integer = GetIdfromAlias(MenuAlias)
			If UseCache Then
				Dim Men As Menu = GetMenuFromCache(MId, StyleAlias)
				' A cached miss comes back as a Menu with Id 0 or as Nothing. Either way, the
				' database is read directly, and that result is not added to the cache.
				If Men IsNot Nothing AndAlso Men.Id > 0 Then
					Return Men
				Else
					Return GetMenuFromDatabase(MId, StyleAlias)
				End If
			Else
				Return GetMenuFromDatabase(MId, StyleAlias)
			End If
		End Function

		Public Sub ClearMenuCache()
			ClearCache()
		End Sub

		Public Function UpdateMenuConfig(ByVal MenuConfigInfo As Menu) As Boolean
			Try
				Data.DataMapping.UpdateItem(MenuConfigInfo, "")
				' Removes the cached copies under this id and the alias entry. The alias passed is
				' the new one, so an entry cached under an old alias stays in place.
				RemoveMenuFromCache(MenuConfigInfo.Id, MenuConfigInfo.MenuAlias)
				Events.Raise(EventTypes.Information, "UpdateMenuConfig", "Name : " & MenuConfigInfo.MenuAlias, EventCodes.MenuManagement, Nothing)
				Return True
			Catch ex As Exception
				Events.Raise(EventTypes.Error, "Menu Management", "UpdateMenuConfig Error : " & ex.Message, EventCodes.MenuManagement, ex)
				Return False
			End Try
		End Function

		Public Function ListMenuConfig(Optional ByVal SortFields As IList = Nothing, Optional ByVal ListFilters As IList = Nothing, Optional ByVal SubFilters As IList = Nothing, Optional ByVal PageSize As Integer = 0, Optional ByVal PageIndex As Integer = 0) As ArrayList
			Try
				Return Data.DataMapping.ListItems(GetType(Menu), "", False, SortFields, ListFilters, SubFilters, PageSize, PageSize * PageIndex)
			Catch ex As Exception
				Events.Raise(EventTypes.Error, "Menu Management", "LisListMenuConfigtMenuPattern Error : " & ex.Message, EventCodes.MenuManagement, ex)
				Return Nothing
			End Try
		End Function

		''' <summary>
		''' Resolves an alias to a menu id, using the cache key WFMEN_ plus the upper-cased alias,
		''' so lookups ignore case. Only ids above zero are cached, so unknown aliases hit the
		''' database on every call.
		''' </summary>
		Public Function GetIdfromAlias(ByVal MenuAlias As String) As Integer
			Dim MId As Integer = CacheManagement.GetFromCache("WFMEN_" & MenuAlias.ToUpper)
			If MId > 0 Then Return MId
			Dim MenuIN As New Menu
			Data.DataMapping.FindItem(MenuIN, MenuAlias, "MenuAlias", "", False, False)
			If MenuIN.Id > 0 Then
				CacheManagement.SaveToCache("WFMEN_" & MenuAlias.ToUpper, MenuIN.Id)
				Return MenuIN.Id
			End If
			Return 0
		End Function

		''' <summary>
		''' Loads the menu in full and applies the requested style, without reading or writing the
		''' shared hashtable.
		''' </summary>
		Private Function GetMenuFromDatabase(ByVal MenuId As Integer, ByVal StyleAlias As String) As Menu
			Try
				Dim MenuFound As New Menu
				Data.DataMapping.GetItem(MenuFound, MenuId, "", True, False)
				' A style override is only attempted for a menu that was found and only when an
				' alias was given. If the style is missing, a warning is logged and the stored
				' default style is kept.
				If MenuFound IsNot Nothing AndAlso Not MenuFound.Id = 0 AndAlso StyleAlias <> "" Then
					Dim st As MenuStyle = Style.GetMenuStylebyAlias(StyleAlias, False)
					If st.Id > 0 Then
						MenuFound.DefaultStyle = st
					Else
						Events.Raise(EventTypes.Warning, "Menu Management", String.Format("Style {0} not found found menu {1}", StyleAlias, MenuFound.MenuAlias), EventCodes.MenuManagement, Nothing)
					End If
				End If
				Return MenuFound
			Catch ex As Exception
				Events.Raise(EventTypes.Error, "Menu Management", "GetMenuFromDatabase Error : " & ex.Message, EventCodes.MenuManagement, ex)
				Return Nothing
			End Try
		End Function

		''' <summary>
		''' All cached menus live in one Hashtable, stored under WFMENU. The table is read, extended
		''' and saved back whole.
		''' </summary>
		Private Function GetMenuFromCache(ByVal MenuId As Integer, ByVal StyleAlias As String) As Menu
			Dim ht As Hashtable = CacheManagement.GetFromCache("WFMENU")
			If ht Is Nothing Then
				ht = New Hashtable
			End If
			Try
				' The key joins the id and the upper-cased style alias. For example, menu 7 with
				' style "blue" is stored as "M7SBLUE", and the same menu unstyled as "M7".
				Dim Key As String = "M" & MenuId.ToString
				If StyleAlias <> "" Then
					Key &= "S" & StyleAlias.ToUpper
				End If
				If ht.ContainsKey(Key) Then
					Return CType(ht(Key), Menu)
				Else
					Dim MenuFound As New Menu
					Data.DataMapping.GetItem(MenuFound, MenuId, "", True, False)
					If MenuFound IsNot Nothing AndAlso Not MenuFound.Id = 0 Then
						If StyleAlias <> "" Then
							Dim st As MenuStyle = Style.GetMenuStylebyAlias(StyleAlias, False)
							' When the alias matches no style, the menu is still cached under the
							' styled key, with its stored default style.
							If st.Id > 0 Then
								MenuFound.DefaultStyle = st
							Else
								Events.Raise(EventTypes.Warning, "Menu Management", String.Format("Style {0} not found found menu {1}", StyleAlias, MenuFound.MenuAlias), EventCodes.MenuManagement, Nothing)
							End If
						End If
						' The table is saved only after a menu with a non-zero Id was loaded.
						' Unknown ids are never cached.
						If Not ht.ContainsKey(Key) Then
							ht.Add(Key, MenuFound)
						End If
						CacheManagement.SaveToCache("WFMENU", ht)
					End If
					Return MenuFound
				End If
			Catch ex As Exception
				Events.Raise(EventTypes.Error, "Menu Management", "GetMenuFromCache Error : " & ex.Message, EventCodes.MenuManagement, ex)
				Return Nothing
			End Try
		End Function

		Private Sub RemoveMenuFromCache(ByVal MenuId As Integer, ByVal MenuAlias As String)
			Dim ht As Hashtable = CacheManagement.GetFromCache("WFMENU")
			If ht Is Nothing Then Exit Sub
			Dim Key As String
			Dim KeysToRemove As New ArrayList
			For Each Key In ht.Keys
				' A prefix match, so the unstyled key and every styled variant of this menu id are
				' collected.
				If Key.StartsWith("M" & MenuId.ToString) Then
					KeysToRemove.Add(Key)
				End If
			Next
			' Keys are collected first and removed afterwards, because a Hashtable cannot be
			' changed while its Keys are being enumerated.
			For i As Int16 = 0 To KeysToRemove.Count - 1
				ht.Remove(KeysToRemove(i))
			Next
			' An emptied table is removed from the cache rather than saved.
			If ht.Keys.Count > 0 Then
				CacheManagement.SaveToCache("WFMENU", ht)
			Else
				CacheManagement.RemoveFromCache("WFMENU")
			End If
			' Menu item changes pass "" here, leaving the alias-to-id entry in place, since an
			' item change does not alter the menu's alias.
			If MenuAlias <> "" Then
				CacheManagement.RemoveFromCache("WFMEN_" & MenuAlias.ToUpper)
			End If
		End Sub

		''' <summary>
		''' Drops the whole menu hashtable, then every ASP.NET cache entry whose key starts with
		''' MNURDR_ or MNURDRULLI_. The FULLMENUIT_ and WFMEN_ entries are left in place.
		''' </summary>
		Private Sub ClearCache()
			CacheManagement.RemoveFromCache("WFMENU")
			' Without a current HTTP context, only the hashtable entry is removed.
			If HttpContext.Current Is Nothing OrElse HttpContext.Current.Cache Is Nothing Then Exit Sub
			Dim Key As String = ""
			Dim Keys As IDictionaryEnumerator = HttpContext.Current.Cache.GetEnumerator
			Do While Keys.MoveNext
				Key = Keys.Key.ToString
				' Menu Cache Keys start with specifics
				If Key.StartsWith("MNURDR_") Or Key.StartsWith("MNURDRULLI_") Then
					If HttpContext.Current.Cache(Key) IsNot Nothing Then HttpContext.Current.Cache.Remove(Key)
				End If
			Loop
		End Sub

#End Region

#Region " Menu import/export "

		Public Function ExportMenutoFile(ByVal MenuAlias As String, ByVal Filename As String) As Boolean
			Try
				If String.IsNullOrEmpty(MenuAlias) Then Return False
				If String.IsNullOrEmpty(Filename) Then Return False

				Dim cm As String = ExportMenutoMemory(MenuAlias)
				' An empty string from ExportMenutoMemory means the alias was not found or
				' serialization failed, so no file is written.
				If cm = "" Then Return False

				WriteFile(Filename, cm, "", Nothing)
				Return True

			Catch ex As Exception
				Events.Raise(EventTypes.Error, "Menu Export", ex.ToString, EventCodes.MenuManagement, ex)
				Return False
			End Try
		End Function


		Public Function ExportMenutoMemory(ByVal MenuAlias As String) As String
			Try
				If String.IsNullOrEmpty(MenuAlias) Then Return ""

				Dim MenuExport As New Menu
				' The alias is resolved to an id first. An unknown alias gives id 0, which leaves
				' Id below 1 and returns "".
				Data.DataMapping.GetItem(MenuExport, GetIdfromAlias(MenuAlias), "", True, True)
				If MenuExport.Id < 1 Then Return ""

				' The fully loaded Menu, including its items and default style, is serialized in
				' binary form into a string.
				Return ConvertObjectToString(MenuExport, System.Configuration.SettingsSerializeAs.Binary)

			Catch ex As Exception
				Events.Raise(EventTypes.Error, "Menu Export", ex.ToString, EventCodes.MenuManagement, ex)
				Return ""
			End Try
		End Function

		Public Function ImportMenuFromFile(ByVal Filename As String, Optional ByVal NewAlias As String = "", Optional ByVal OwnerId As Integer = 0) As Integer
			Try
				' With no filename, control leaves the Try block and the function returns its
				' Integer default of 0.
				If String.IsNullOrEmpty(Filename) Then Exit Try

				Dim cm As String = ReadFile(Filename, "", Nothing)
				Return ImportMenufromMemory(cm, NewAlias, OwnerId)

			Catch ex As Exception
				Events.Raise(EventTypes.Error, "Menu Import", ex.ToString, EventCodes.MenuManagement, ex)
				Return 0
			End Try
		End Function

		''' <summary>
		''' Returns the new menu's id, or 0 when the data cannot be deserialized, has no alias,
		''' names an unknown owner, or no free alias is found.
		''' </summary>
		Public Function ImportMenufromMemory(ByVal MenuInfo As String, Optional ByVal NewAlias As String = "", Optional ByVal OwnerId As Integer = 0) As Integer
			Try
				Dim MenuImport As Menu = GetObjectFromString(GetType(Menu), System.Configuration.SettingsSerializeAs.Binary, MenuInfo)
				If MenuImport Is Nothing Then Return 0
				If MenuImport.MenuAlias = "" Then Return 0

				' Import because we are going to change Aliase / Owners it's ok
				' we don't save the style we will look it up first and if not exists then add style from data

				Dim menustyleexport As String = Style.Management.ExportMenuStyletoMemory(MenuImport.DefaultStyle)
				' The embedded DefaultStyle has just been serialized. Importing it matches an
				' existing style by alias and updates it, or adds it, and returns the style's id
				' in this database.
				Dim menustyleid As Integer = Style.Management.ImportMenuStylefromMemory(menustyleexport)

				' The menu's DefaultStyle object is refilled from the database under that id, so
				' the new menu points at the local style row.
				Data.DataMapping.GetItem(MenuImport.DefaultStyle, menustyleid, "", False, False)

				If NewAlias <> "" Then
					MenuImport.MenuAlias = NewAlias
				End If

				' The owner is replaced only when OwnerId is non-zero and differs from the carried
				' owner. An OwnerId that matches no owner aborts the whole import.
				If OwnerId <> 0 AndAlso (MenuImport.Owner Is Nothing OrElse OwnerId <> MenuImport.Owner.Id) Then
					Dim o As New Owner
					Data.DataMapping.GetItem(o, OwnerId, "", False, False)
					If o.Id = 0 Then
						Events.Raise(EventTypes.Error, "ImportMenu", "Provided Owner Id not found : " & OwnerId, EventCodes.MenuManagement, Nothing)
						Return 0
					End If
					MenuImport.Owner = o
				End If

				' A taken alias is not overwritten. The import is renamed instead, through the
				' same cached alias lookup the public API uses.
				Dim m As Menu = Configuration.GetMenuConfigbyAlias(MenuImport.MenuAlias, "", True)
				If m IsNot Nothing AndAlso m.Id > 0 Then
					Dim NewAlias2 As String = String.Format("Imported {0} # {1}", m.MenuAlias, 0)

					Dim i As Int16
					' Tries suffixes 1 to 50 in order. For example, if "Main" and "Imported Main #
					' 1" both exist, the menu becomes "Imported Main # 2".
					Do While i < 50
						i += 1
						NewAlias2 = String.Format("Imported {0} # {1}", MenuImport.MenuAlias, i)
						m = Configuration.GetMenuConfigbyAlias(NewAlias2, "", True)
						If m Is Nothing OrElse m.Id < 1 Then
							Exit Do
						End If
					Loop
					' All fifty numbered aliases are taken too: nothing is imported.
					If m IsNot Nothing AndAlso m.Id > 0 Then Return 0

					MenuImport.MenuAlias = NewAlias2
				End If

				' A fresh Menu is built from the copied fields, so the serialized Id is not reused
				' and the row is added as new.
				Dim NewMenu As New Menu
				With NewMenu
					.DefaultStyle = MenuImport.DefaultStyle
					.Editors = MenuImport.Editors
					.Languages = MenuImport.Languages
					.MenuAlias = MenuImport.MenuAlias
					.Owner = MenuImport.Owner
					.Readers = MenuImport.Readers
				End With

				Data.DataMapping.AddItem(NewMenu, "")
				' Each item has its Id reset to 0 and is attached to the new menu before being
				' added, so copies never overwrite items of the source menu.
				For Each mi As MenuItem In MenuImport.Items
					mi.Id = 0
					mi.ParentMenu = NewMenu
					Data.DataMapping.AddItem(mi, "")
				Next

				Return NewMenu.Id

			Catch ex As Exception
				Events.Raise(EventTypes.Error, "Menu Style Import", ex.ToString, EventCodes.MenuManagement, ex)
				Return 0
			End Try
		End Function

#End Region

	End Class

#End Region

End Class
