' Exposes shared operations to add, fetch, look up, update, delete and list menu translation
' records, all forwarded to one private manager held in a shared field. The manager's constructor
' runs before any of these calls and may bind the MenuTranslation type to a configured connection
' alias. Each manager method wraps a single DataMapping call in a Try block. On an exception it
' raises a monitoring error event and returns a sentinel instead of throwing: -1, False or
' Nothing.
Option Explicit On

Imports DrataVia.Data
Imports DrataVia.ValueObjects


Imports DrataVia.Library

Public Class MenuTranslation

#Region "  Class Member Declarations  "
    ''' <summary>
    ''' Being a shared field, this one instance serves every public method, so the connection
    ''' mapping in its constructor is registered once with the class rather than on each call.
    ''' </summary>
    Private Shared _translationManager As MenuTranslationManager = New MenuTranslationManager()
#End Region

#Region "  Public Methods  "

    Public Shared Function AddTranslation(MenuTranslationInfo As ValueObjects.MenuTranslation) As Integer
        Return _translationManager.AddTranslation(MenuTranslationInfo)
    End Function

    Public Shared Function DeleteMenuTranslation(MenuTranslationId As Integer) As Boolean
        Return _translationManager.DeleteMenuTranslation(MenuTranslationId)
    End Function

    Public Shared Function GetMenuTranslation(Id As Integer) As ValueObjects.MenuTranslation
        Return _translationManager.GetMenuTranslation(Id)
    End Function

    Public Shared Function GetTranslation(NameKey As String, Language As String) As String
        Return _translationManager.GetTranslation(NameKey, Language)
    End Function

    Public Shared Function UpdateMenuTranslation(MenuTranslationInfo As ValueObjects.MenuTranslation) As Boolean
        Return _translationManager.UpdateMenuTranslation(MenuTranslationInfo)
    End Function

    ''' <summary>
    ''' With all defaults, the sort and filter lists are Nothing and both paging values are 0, and
    ''' these reach DataMapping.ListItems unchanged.
    ''' </summary>
    Public Shared Function ListMenuTranslation(Optional SortFields As IList = Nothing, Optional ListFilters As IList = Nothing, Optional MaximumRows As Integer = 0, Optional StartRowIndex As Integer = 0) As ArrayList
        Return _translationManager.ListMenuTranslation(SortFields, ListFilters, MaximumRows, StartRowIndex)
    End Function

#End Region


#Region " Translation Manager "

    Private Class MenuTranslationManager

        Public Sub New()
            ' An empty default means that when the alias setting is missing or blank, no mapping
            ' is registered for this type.
            Dim conn As String = Settings.GetSetting("WFFramework.ConnectionAlias", "")
            If conn <> "" Then
                ' The type's full name is the mapping key, so every DataMapping call made for
                ' MenuTranslation objects is tied to the configured alias.
                Data.DataMapping.AddConnStringMapping(GetType(ValueObjects.MenuTranslation).FullName, conn)
            End If

        End Sub

        Public Function AddTranslation(MenuTranslationInfo As ValueObjects.MenuTranslation) As Integer
            Try
                'Insert the object into the database.
                DataMapping.AddItem(MenuTranslationInfo, "")
                ' The Id is read back from the same object after AddItem, so the caller receives
                ' whatever value the object holds at that point. A failure returns -1 instead.
                Return MenuTranslationInfo.Id
            Catch err As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuTranslation Management", "AddMenuTranslation Error : " & err.Message, Monitoring.EventCodes.MenuTranslationError, err)
                Return -1
            End Try

        End Function

        Public Function DeleteMenuTranslation(MenuTranslationId As Integer) As Boolean
            Try
                ' The numeric id is passed to DeleteItem as text, so 42 becomes "42".
                DataMapping.DeleteItem(GetType(ValueObjects.MenuTranslation), CStr(MenuTranslationId), "")
                Return True
            Catch err As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuTranslation Management", "DeleteMenuTranslation Error : " & err.Message, Monitoring.EventCodes.MenuTranslationError, err)
                Return False
            End Try

        End Function

        Public Function GetMenuTranslation(Id As Integer) As ValueObjects.MenuTranslation
            Try
                Dim translationObj As New ValueObjects.MenuTranslation
                ' GetItem fills the newly created object in place rather than returning one.
                ' Nothing comes back only when an exception is caught.
                DataMapping.GetItem(translationObj, Id, "", False, False)
                Return translationObj
            Catch err As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuTranslation Management", "GetMenuTranslation Error : " & err.Message, Monitoring.EventCodes.MenuTranslationError, err)
                Return Nothing
            End Try

        End Function

        Public Function GetTranslation(NameKey As String, Language As String) As String
            Try
                Dim translationObj As New ValueObjects.MenuTranslation
                ' The filter keys NameKey and Language name the fields to match, and both values
                ' are supplied, so a lookup needs a record matching the key and the language
                ' together.
                Dim filter As New Generic.Dictionary(Of String, String)
                filter.Add("NameKey", NameKey)
                filter.Add("Language", Language)
                DataMapping.FindItem(translationObj, filter, "", False, False)
                ' A Nothing object yields an empty string, whereas an exception yields Nothing, so
                ' callers can tell "no translation" apart from a failed lookup.
                If Not translationObj Is Nothing Then
                    Return translationObj.Message
                Else
                    Return ""
                End If

            Catch err As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuTranslation Management", "GetMenuTranslation Error : " & err.Message, Monitoring.EventCodes.MenuTranslationError, err)
                Return Nothing
            End Try

        End Function

        Public Function UpdateMenuTranslation(MenuTranslationInfo As ValueObjects.MenuTranslation) As Boolean
            Try
                ' True means only that UpdateItem raised no exception. Errors are reported through
                ' the monitoring event and a False return.
                DataMapping.UpdateItem(MenuTranslationInfo, "")
                Return True
            Catch err As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuTranslation Management", "UpdateMenuTranslation Error : " & err.Message, Monitoring.EventCodes.MenuTranslationError, err)
                Return False
            End Try

        End Function

        Public Function ListMenuTranslation(Optional SortFields As IList = Nothing, Optional ListFilters As IList = Nothing, Optional MaximumRows As Integer = 0, Optional StartRowIndex As Integer = 0) As ArrayList
            Try
                ' Failure returns Nothing rather than an empty list, so callers must check for
                ' Nothing before iterating.
                Return DataMapping.ListItems(GetType(ValueObjects.MenuTranslation), "", False, SortFields, ListFilters, Nothing, MaximumRows, StartRowIndex)
            Catch err As Exception
                Monitoring.Events.Raise(Monitoring.EventTypes.Error, "MenuTranslation Management", "ListMenuTranslation Error : " & err.Message, Monitoring.EventCodes.MenuTranslationError, err)
                Return Nothing
            End Try

        End Function

    End Class


#End Region


End Class
