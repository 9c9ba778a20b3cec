Imports DrataVia.Data

Namespace Global.DrataVia.DataMapper

    ''' <summary>
    ''' Typed access to DataMapping for the import's value objects.
    ''' </summary>
    Public Class DBContext

        ''' <summary>
        ''' Hands the arguments to DataMapping.ListItems in that method's order, with session and
        ''' FullLoad before sort and filters. It then casts each item to T into a new list, and an
        ''' item that is not a T makes the cast throw.
        ''' </summary>
        Public Shared Function ListItems(Of T)(ByVal SortFields As IList, ByVal ListFilters As IList, ByVal SubFilters As IList, _
                                             ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer, ByVal SessionName As String, _
                                             ByVal FullLoad As Boolean, ByVal Cache As Library.CacheManagement.CacheType) As List(Of T)
            Return DataMapping.ListItems(GetType(T), SessionName, FullLoad, SortFields, ListFilters, SubFilters, MaximumRows, StartRowIndex).Cast(Of T)().ToList()
        End Function

        Public Shared Sub AddItem(ByVal Item As Object, ByVal SessionName As String)
            ' The session name goes through unchanged to DataMapping.
            DataMapping.AddItem(Item, SessionName)
        End Sub

        Public Shared Sub UpdateItem(ByVal Item As Object, ByVal SessionName As String)
            DataMapping.UpdateItem(Item, SessionName)
        End Sub

        Public Shared Sub DeleteItem(ByVal Item As Object, ByVal SessionName As String, ByVal Cascade As Boolean)
            DataMapping.DeleteItem(Item, SessionName)
        End Sub

    End Class

    Public Class Filter

        ''' <summary>
        ''' The list of filters that ListItems takes.
        ''' </summary>
        Public Shared Function CreateFilter(ByVal ParamArray Filters As IFilter()) As List(Of IFilter)
            ' Copies the arguments into a new list; called with none, it gives an empty list.
            Return New List(Of IFilter)(Filters)
        End Function

    End Class

End Namespace

Namespace Global.DrataVia.AccessManagement

    Public Class UserManager

        ''' <summary>
        ''' How many membership accounts match the filters.
        ''' </summary>
        Public Shared Function CountUsers(ByVal Filters As IList) As Integer
            ' Loads every matching membership row, with no sort, FullLoad off and an empty session
            ' name, and counts the list it gets back.
            Return DataMapping.ListItems(GetType(ValueObjects.Membership), "", False, Nothing, Filters).Count
        End Function

    End Class

End Namespace

Namespace Global.DrataVia.WFPortal.Management

    ''' <summary>
    ''' Reads and writes the user complements.
    ''' </summary>
    Public Class UserComplement

        ''' <summary>
        ''' The complement of a user, or Nothing when it has none.
        ''' </summary>
        Public Shared Function GetInfo(ByVal UserId As Integer) As ValueObjects.UserComplement
            ' GetItem looks up info by UserId, the complement's key; the CType passes on whatever
            ' it leaves there, which is Nothing when the user has no complement.
            Dim info As Object = New ValueObjects.UserComplement
            DataMapping.GetItem(info, UserId)
            Return CType(info, ValueObjects.UserComplement)
        End Function

        ''' <summary>
        ''' For a user whose GetInfo gave Nothing; one that already has a complement goes to Update.
        ''' Unlike the DBContext calls, neither call passes a session name.
        ''' </summary>
        Public Shared Sub Create(ByVal Info As ValueObjects.UserComplement)
            DataMapping.AddItem(Info)
        End Sub

        Public Shared Sub Update(ByVal Info As ValueObjects.UserComplement)
            DataMapping.UpdateItem(Info)
        End Sub

    End Class

End Namespace
