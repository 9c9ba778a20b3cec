Imports System.Reflection
Imports Mono.Data.Sqlite
Imports DrataVia.DataMapper.DMPAttributes

Namespace Data

    ''' <summary>
    ''' Keeps value objects in a SQLite database. A type goes to the connection string that
    ''' AddConnStringMapping gives it (or its base type), else to the one named "DrataVia". A
    ''' database with no tables gets the schema (schema.sql) when it is first opened.
    ''' Loaded items come with their collections (the members without their own collections) and
    ''' their references. An update writes the columns of the item's own class and, for each
    ''' collection that is not Nothing, the links it holds.
    ''' </summary>
    Partial Public Class DataMapping

        ''' <summary>
        ''' Used when neither the item type nor any of its base types has a mapping from
        ''' AddConnStringMapping; ConnectionStringOf passes this name to
        ''' Library.Settings.GetConnectionString like any other.
        ''' </summary>
        Public Const DefaultConnectionName As String = "DrataVia"

        ''' <summary>
        ''' Guards every shared dictionary and set below. Most methods hold it only around the
        ''' dictionary access itself and run SQL outside it; OpenConnection also holds it while it
        ''' checks for tables and runs the schema.
        ''' </summary>
        Private Shared _lock As New Object
        ''' <summary>
        ''' Full type name to connection string name. Keys are Type.FullName, so a mapping must
        ''' include the namespace to be found.
        ''' </summary>
        Private Shared _connMappings As New Dictionary(Of String, String)
        ''' <summary>
        ''' Session name (GUID text) to an open connection. The connection stays open here until
        ''' DestroySession removes and disposes it.
        ''' </summary>
        Private Shared _sessions As New Dictionary(Of String, SqliteConnection)
        Private Shared _tableColumns As New Dictionary(Of String, HashSet(Of String))
        ''' <summary>
        ''' Connection strings already checked for an empty database. HashSet.Add returning False is
        ''' what skips the check on later opens.
        ''' </summary>
        Private Shared _prepared As New HashSet(Of String)
        ''' <summary>
        ''' Type to its ClassMap, built once per type by MapOf.
        ''' </summary>
        Private Shared _maps As New Dictionary(Of Type, ClassMap)

#Region "Connections and sessions"

        ''' <summary>
        ''' A later call for the same type name replaces the earlier one. Because ConnectionStringOf
        ''' walks base types, one mapping on a base class also covers every derived type that has
        ''' none of its own.
        ''' </summary>
        Public Shared Sub AddConnStringMapping(ByVal TypeName As String, ByVal ConnectionStringName As String)
            SyncLock _lock
                _connMappings(TypeName) = ConnectionStringName
            End SyncLock
        End Sub

        ''' <summary>
        ''' Walks from the type up through its base types and stops at the first mapping. Example:
        ''' "A.Base" maps to "Other", and Derived inherits Base with no mapping; Derived misses,
        ''' Base hits, so "Other" is used.
        ''' </summary>
        Private Shared Function ConnectionStringOf(ByVal ItemType As Type) As String
            Dim name As String = DefaultConnectionName
            Dim t As Type = ItemType
            SyncLock _lock
                While t IsNot Nothing
                    If _connMappings.ContainsKey(t.FullName) Then
                        name = _connMappings(t.FullName)
                        Exit While
                    End If
                    t = t.BaseType
                End While
            End SyncLock
            Return Library.Settings.GetConnectionString(name)
        End Function

        ''' <summary>
        ''' The connection is opened before the lock is taken, so a slow open does not block other
        ''' threads. Only the one-time schema check below is serialized.
        ''' </summary>
        Private Shared Function OpenConnection(ByVal ItemType As Type) As SqliteConnection
            Dim connString As String = ConnectionStringOf(ItemType)
            Dim conn As New SqliteConnection(connString)
            conn.Open()
            SyncLock _lock
                ' The connection string is recorded before the count runs, so the table check
                ' happens once per connection string per process. This holds even when the schema
                ' script then fails. The schema runs only when the database has zero tables, and a
                ' database with any table is left alone.
                If _prepared.Add(connString) AndAlso CLng(Scalar(conn, "SELECT count(*) FROM sqlite_master WHERE type='table'")) = 0 Then
                    ' The whole embedded script is sent as one command text through Execute.
                    Using reader As New IO.StreamReader(GetType(DataMapping).Assembly.GetManifestResourceStream("DrataVia.Data.schema.sql"))
                        Execute(conn, reader.ReadToEnd())
                    End Using
                End If
            End SyncLock
            Return conn
        End Function

        ''' <summary>
        ''' Opens a connection that the calls naming the returned session share until
        ''' DestroySession.
        ''' </summary>
        Public Shared Function CreateSession(ByVal ItemType As Type) As String
            ' A fresh GUID makes the session name unique, so callers can't collide by choosing
            ' names.
            Dim name As String = System.Guid.NewGuid().ToString()
            Dim conn As SqliteConnection = OpenConnection(ItemType)
            SyncLock _lock
                _sessions(name) = conn
            End SyncLock
            Return name
        End Function

        ''' <summary>
        ''' An unknown or already destroyed name does nothing. The connection is disposed outside
        ''' the lock.
        ''' </summary>
        Public Shared Sub DestroySession(ByVal SessionName As String)
            Dim conn As SqliteConnection = Nothing
            SyncLock _lock
                If _sessions.TryGetValue(SessionName, conn) Then _sessions.Remove(SessionName)
            End SyncLock
            If conn IsNot Nothing Then conn.Dispose()
        End Sub

        ''' <summary>
        ''' Runs Work on the session's connection, or on one opened for this call alone.
        ''' </summary>
        Private Shared Function Run(Of T)(ByVal ItemType As Type, ByVal SessionName As String, ByVal Work As Func(Of SqliteConnection, T)) As T
            ' The session connection, when found, is used and left open. Otherwise a connection is
            ' opened and disposed after Work. Each Work in this class fully reads its rows before
            ' returning, so nothing depends on the own connection after disposal.
            Dim conn As SqliteConnection = Nothing
            If Not String.IsNullOrEmpty(SessionName) Then
                SyncLock _lock
                    _sessions.TryGetValue(SessionName, conn)
                End SyncLock
            End If
            ' An empty name, or a name whose session was destroyed, falls through to a fresh
            ' connection without error.
            If conn IsNot Nothing Then Return Work(conn)
            Using own As SqliteConnection = OpenConnection(ItemType)
                Return Work(own)
            End Using
        End Function

#End Region

#Region "Public API"

        ''' <summary>
        ''' Inserts the item and leaves its new key on it.
        ''' </summary>
        Public Shared Sub AddItem(ByVal Item As Object, Optional ByVal SessionName As String = "")
            ' The map comes from the runtime type, so an instance of a derived class is written to
            ' the derived class's own table.
            Dim map As ClassMap = MapOf(Item.GetType())
            ' Insert writes the generated key back onto Item when the key is an identity, and Item
            ' is then the same object with its key set.
            Run(map.Type, SessionName, Function(conn) Insert(conn, map, Item))
        End Sub

        Public Shared Sub UpdateItem(ByVal Item As Object, Optional ByVal SessionName As String = "")
            Dim map As ClassMap = MapOf(Item.GetType())
            Run(map.Type, SessionName, Function(conn) Update(conn, map, Item))
        End Sub

        Public Shared Sub DeleteItem(ByVal Item As Object, Optional ByVal SessionName As String = "")
            Dim map As ClassMap = MapOf(Item.GetType())
            ' The key is read through the item's map and passed on as text to the string overload.
            DeleteItem(map.Type, CStr(map.Key.GetValue(Item, Nothing)), SessionName)
        End Sub

        Public Shared Sub DeleteItem(ByVal ItemType As Type, ByVal Key As Integer, Optional ByVal SessionName As String = "")
            ' Forwards the integer key as text so all three overloads share one delete path.
            DeleteItem(ItemType, CStr(Key), SessionName)
        End Sub

        Public Shared Sub DeleteItem(ByVal ItemType As Type, ByVal Key As String, Optional ByVal SessionName As String = "")
            Dim map As ClassMap = MapOf(ItemType)
            ' Delete removes the item's link-table rows before its own row.
            Run(ItemType, SessionName, Function(conn) Delete(conn, map, Key))
        End Sub

        ''' <summary>
        ''' Loads the item with that key into Item, or sets Item to Nothing when there is none.
        ''' </summary>
        Public Shared Sub GetItem(ByRef Item As Object, ByVal Key As Object, Optional ByVal SessionName As String = "", _
                                  Optional ByVal FullLoad As Boolean = False, Optional ByVal Detached As Boolean = False)
            ' Item must already hold an instance of the wanted type, because its runtime type
            ' picks the map. It is then replaced, not filled in.
            Dim map As ClassMap = MapOf(Item.GetType())
            ' The key property's name goes through ColumnOf, which maps it to KeyColumn. If no row
            ' matches, Load returns Nothing and Item becomes Nothing.
            Item = Run(map.Type, SessionName, Function(conn) Load(conn, map, New IFilter() {Expressions.CreateFilter(map.Key.Name, IListFilter.CompareType.Equal, Key)}))
        End Sub

        ''' <summary>
        ''' Loads the first item whose property has that value; Item stays as it was when none has.
        ''' </summary>
        Public Shared Sub FindItem(ByRef Item As Object, ByVal PropertyValue As Object, ByVal PropertyName As String, _
                                   Optional ByVal SessionName As String = "", Optional ByVal FullLoad As Boolean = False, Optional ByVal Detached As Boolean = False)
            ' Wraps the single pair so both overloads run the same multi-value path.
            Dim values As New Dictionary(Of String, Object)
            values.Add(PropertyName, PropertyValue)
            FindItem(Item, values, SessionName, FullLoad, Detached)
        End Sub

        ''' <summary>
        ''' Loads the first item that has all the given property values.
        ''' </summary>
        Public Shared Sub FindItem(ByRef Item As Object, ByVal PropertyValues As IDictionary, _
                                   Optional ByVal SessionName As String = "", Optional ByVal FullLoad As Boolean = False, Optional ByVal Detached As Boolean = False)
            ' As in GetItem, the runtime type of the incoming Item chooses the table.
            Dim map As ClassMap = MapOf(Item.GetType())
            Dim filters As New List(Of IFilter)
            For Each pair As DictionaryEntry In PropertyValues
                ' Each key must be a property name of the type; ColumnOf throws ArgumentException
                ' otherwise. All the conditions are joined with AND.
                filters.Add(Expressions.CreateFilter(CStr(pair.Key), IListFilter.CompareType.Equal, pair.Value))
            Next
            ' Load takes the first match in key order.
            Dim found As Object = Run(map.Type, SessionName, Function(conn) Load(conn, map, filters))
            ' Unlike GetItem, a miss leaves the caller's Item untouched instead of setting it to
            ' Nothing.
            If found IsNot Nothing Then Item = found
        End Sub

        ''' <summary>
        ''' Lists the items of a type. The result is an ArrayList that is also an IList(Of T) of
        ''' the listed type. MaximumRows 0 lists all rows from StartRowIndex on.
        ''' </summary>
        Public Shared Function ListItems(ByVal ItemType As Type, Optional ByVal SessionName As String = "", Optional ByVal FullLoad As Boolean = False, _
                                         Optional ByVal SortFields As IList = Nothing, Optional ByVal ListFilters As IList = Nothing, Optional ByVal SubFilters As IList = Nothing, _
                                         Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As ArrayList
            Dim map As ClassMap = MapOf(ItemType)
            ' SubFilters each become an EXISTS condition ANDed with the ListFilters.
            Return Run(ItemType, SessionName, Function(conn) List(conn, map, SortFields, ListFilters, SubFilters, MaximumRows, StartRowIndex))
        End Function

        ''' <summary>
        ''' The items of a type, a page of them when MaximumRows is set.
        ''' </summary>
        Public Shared Function ListAllItems(ByVal ItemType As Type, Optional ByVal SessionName As String = "", Optional ByVal FullLoad As Boolean = False, _
                                            Optional ByVal SortFields As IList = Nothing, Optional ByVal MaximumRows As Integer = 0, Optional ByVal StartRowIndex As Integer = 0) As ArrayList
            ' Calls ListItems with no filters, so every row of the table is listed, or one page of
            ' them.
            Return ListItems(ItemType, SessionName, FullLoad, SortFields, Nothing, Nothing, MaximumRows, StartRowIndex)
        End Function

#End Region

#Region "Mapping"

        ''' <summary>
        ''' Link collections use a separate two-column table. BackReference collections find their
        ''' members by a column on the member's own table that points back at the owner.
        ''' </summary>
        Private Enum CollectionKind
            Link
            BackReference
        End Enum

        Private Class CollectionMap
            ''' <summary>
            ''' MemberType is the collection's first generic argument.
            ''' </summary>
            Public [Property] As PropertyInfo, MemberType As Type, Kind As CollectionKind
            ''' <summary>
            ''' Only the fields for the collection's Kind are set: LinkTable, OwnColumn and
            ''' MemberColumn for Link, BackColumn for BackReference.
            ''' </summary>
            Public LinkTable As String, OwnColumn As String, MemberColumn As String, BackColumn As String
        End Class

        Private Class ClassMap
            ''' <summary>
            ''' Identity True means the database assigns the key and Insert reads it back. False
            ''' means the item's own key value is inserted.
            ''' </summary>
            Public Type As Type, Table As String, Key As PropertyInfo, KeyColumn As String, Identity As Boolean = True
            ''' <summary>
            ''' Column name to property, compared without regard to case because SQLite column names
            ''' are case-insensitive.
            ''' </summary>
            Public Columns As New Dictionary(Of String, PropertyInfo)(StringComparer.OrdinalIgnoreCase)
            ''' <summary>
            ''' Properties holding a single related object, each stored in a column named after the
            ''' property plus "Id".
            ''' </summary>
            Public References As New List(Of PropertyInfo)
            Public Collections As New List(Of CollectionMap)
        End Class

        Private Shared Function IsSimple(ByVal t As Type) As Boolean
            ' Nullable types are unwrapped first, so Integer? counts as simple like Integer. Value
            ' types outside this list, such as Guid, are neither collections nor classes, so MapOf
            ' skips them.
            t = If(Nullable.GetUnderlyingType(t), t)
            Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(DateTime) OrElse t Is GetType(Decimal) OrElse t Is GetType(Byte())
        End Function

        Private Shared Function MemberTypeOf(ByVal t As Type) As Type
            ' Any generic enumerable counts as a collection of its first type argument. Example:
            ' List(Of Role) gives Role.
            If t.IsGenericType AndAlso GetType(IEnumerable).IsAssignableFrom(t) Then Return t.GetGenericArguments()(0)
            Return Nothing
        End Function

        Private Shared Function TableOf(ByVal t As Type) As String
            Dim attr As DMPClass = CType(Attribute.GetCustomAttribute(t, GetType(DMPClass), True), DMPClass)
            ' Without a DMPClass attribute the table is the type name plus "s". Example: User
            ' gives "Users".
            Return If(attr Is Nothing, t.Name & "s", attr.TableName)
        End Function

        ''' <summary>
        ''' The map is built outside the lock, so two threads can build the same type at once, and
        ''' the last one stored wins.
        ''' </summary>
        Private Shared Function MapOf(ByVal t As Type) As ClassMap
            SyncLock _lock
                If _maps.ContainsKey(t) Then Return _maps(t)
            End SyncLock
            Dim map As New ClassMap With {.Type = t, .Table = TableOf(t)}
            Dim collections As New List(Of PropertyInfo)
            For Each p As PropertyInfo In t.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                ' Read-only, write-only, indexed and DMPIgnore properties never take part in
                ' mapping.
                If Not p.CanRead OrElse Not p.CanWrite OrElse p.GetIndexParameters().Length > 0 OrElse p.IsDefined(GetType(DMPIgnore), True) Then Continue For
                If IsSimple(p.PropertyType) Then
                    Dim attr As DMPProperty = CType(Attribute.GetCustomAttribute(p, GetType(DMPProperty), True), DMPProperty)
                    ' The DMPProperty column name wins over the property name. Two properties
                    ' mapped to the same column leave only the later one.
                    map.Columns(If(attr Is Nothing, p.Name, attr.ColumnName)) = p
                    If attr IsNot Nothing AndAlso attr.IsKey Then
                        ' If several properties are marked as key, the last one enumerated is
                        ' used.
                        map.Key = p : map.KeyColumn = attr.ColumnName : map.Identity = attr.IsIdentity
                    End If
                ElseIf MemberTypeOf(p.PropertyType) IsNot Nothing Then
                    ' Collections are resolved after the scan, once the owner's table name is
                    ' known.
                    collections.Add(p)
                ElseIf p.PropertyType.IsClass Then
                    ' Any other class-typed property becomes a reference.
                    map.References.Add(p)
                End If
            Next
            If map.Key Is Nothing Then
                ' The fallback keeps Identity True. A type with no Id property leaves map.Key as
                ' Nothing.
                map.Key = t.GetProperty("Id") : map.KeyColumn = "Id"
            End If
            SyncLock _lock
                _maps(t) = map
            End SyncLock
            For Each p As PropertyInfo In collections
                Dim c As New CollectionMap With {.Property = p, .MemberType = MemberTypeOf(p.PropertyType)}
                Dim attr As DMPCollection = CType(Attribute.GetCustomAttribute(p, GetType(DMPCollection), True), DMPCollection)
                Dim back As PropertyInfo = Nothing
                If attr IsNot Nothing Then
                    ' The attribute names the property on the member type that points back to the
                    ' owner.
                    back = c.MemberType.GetProperty(attr.BackReference)
                Else
                    ' The candidates are member properties whose type can hold the owner and is
                    ' neither simple nor Object. Example: Order.Lines As List(Of Line), where Line
                    ' has one property Order As Order, so that property is chosen.
                    Dim candidates = c.MemberType.GetProperties().Where(Function(r) r.PropertyType.IsAssignableFrom(t) AndAlso Not IsSimple(r.PropertyType) AndAlso r.PropertyType IsNot GetType(Object)).ToList()
                    ' Zero or several candidates leave back as Nothing, and the collection falls
                    ' to a link table.
                    If candidates.Count = 1 Then back = candidates(0)
                End If
                If back IsNot Nothing Then
                    c.Kind = CollectionKind.BackReference
                    ' Uses the same property-name-plus-"Id" rule as references, so Order gives
                    ' OrderId.
                    c.BackColumn = back.Name & "Id"
                Else
                    Dim memberTable As String = TableOf(c.MemberType)
                    Dim tables As String() = {map.Table, memberTable}
                    ' Sorting the two table names makes both sides of a many-to-many pair share
                    ' one table. Example: Users and Roles sort ordinally to {"Roles","Users"},
                    ' which gives "Roles_Users".
                    Array.Sort(tables, StringComparer.Ordinal)
                    c.Kind = CollectionKind.Link
                    c.LinkTable = tables(0) & "_" & tables(1)
                    ' In that example, a User's collection uses OwnColumn "UsersId" and
                    ' MemberColumn "RolesId".
                    c.OwnColumn = map.Table & "Id"
                    c.MemberColumn = memberTable & "Id"
                End If
                map.Collections.Add(c)
            Next
            Return map
        End Function

        ''' <summary>
        ''' The column of a property: its mapped column, or PropertyName &amp; "Id" for a reference.
        ''' </summary>
        Private Shared Function ColumnOf(ByVal map As ClassMap, ByVal PropertyName As String) As String
            ' Checks the key first, then mapped columns by property name, then references. A
            ' reference named Owner gives "OwnerId".
            If PropertyName.Equals(map.Key.Name, StringComparison.OrdinalIgnoreCase) Then Return map.KeyColumn
            For Each pair As KeyValuePair(Of String, PropertyInfo) In map.Columns
                If pair.Value.Name.Equals(PropertyName, StringComparison.OrdinalIgnoreCase) Then Return pair.Key
            Next
            For Each r As PropertyInfo In map.References
                If r.Name.Equals(PropertyName, StringComparison.OrdinalIgnoreCase) Then Return r.Name & "Id"
            Next
            ' Collection properties and unknown names end here.
            Throw New ArgumentException(String.Format("{0} has no property {1}", map.Type.Name, PropertyName))
        End Function

        Private Shared Function ColumnsOf(ByVal conn As SqliteConnection, ByVal Table As String) As HashSet(Of String)
            Dim key As String = conn.ConnectionString & "|" & Table
            SyncLock _lock
                If _tableColumns.ContainsKey(key) Then Return _tableColumns(key)
            End SyncLock
            Dim columns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' SQLite returns one row per column with a "name" field. A missing table returns no
            ' rows, so the set is empty and Values writes no columns for it.
            For Each row As Dictionary(Of String, Object) In Query(conn, "PRAGMA table_info(" & Table & ")", Nothing)
                columns.Add(CStr(row("name")))
            Next
            SyncLock _lock
                _tableColumns(key) = columns
            End SyncLock
            Return columns
        End Function

#End Region

#Region "SQL"

        Private Shared Function Quote(ByVal Name As String) As String
            ' Double quotes make the name an SQLite identifier, which keeps column names that
            ' clash with keywords usable.
            Return """" & Name & """"
        End Function

        Private Shared Function Command(ByVal conn As SqliteConnection, ByVal Sql As String, ByVal Parameters As IList(Of Object)) As SqliteCommand
            Dim cmd As SqliteCommand = conn.CreateCommand()
            cmd.CommandText = Sql
            If Parameters IsNot Nothing Then
                ' Parameters are named @p0, @p1 by list position. Callers build their SQL with the
                ' same indexes.
                For i As Integer = 0 To Parameters.Count - 1
                    Dim value As Object = Parameters(i)
                    If value Is Nothing Then value = DBNull.Value
                    ' Enums are stored as Int32, which ConvertValue turns back with Enum.ToObject.
                    If TypeOf value Is [Enum] Then value = Convert.ToInt32(value)
                    cmd.Parameters.Add(New SqliteParameter("@p" & i, value))
                Next
            End If
            Return cmd
        End Function

        Private Shared Sub Execute(ByVal conn As SqliteConnection, ByVal Sql As String, Optional ByVal Parameters As IList(Of Object) = Nothing)
            Using cmd As SqliteCommand = Command(conn, Sql, Parameters)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Private Shared Function Scalar(ByVal conn As SqliteConnection, ByVal Sql As String) As Object
            Using cmd As SqliteCommand = Command(conn, Sql, Nothing)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' Rows are read fully and the reader is closed before returning. That is what lets
        ''' Materialize run further queries for each row on the same connection.
        ''' </summary>
        Private Shared Function Query(ByVal conn As SqliteConnection, ByVal Sql As String, ByVal Parameters As IList(Of Object)) As List(Of Dictionary(Of String, Object))
            Dim rows As New List(Of Dictionary(Of String, Object))
            Using cmd As SqliteCommand = Command(conn, Sql, Parameters)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                        For i As Integer = 0 To reader.FieldCount - 1
                            ' NULL columns stay DBNull.Value, which Materialize checks before
                            ' setting a property.
                            row(reader.GetName(i)) = reader.GetValue(i)
                        Next
                        rows.Add(row)
                    End While
                End Using
            End Using
            Return rows
        End Function

        Private Shared Function ConvertValue(ByVal Value As Object, ByVal Target As Type) As Object
            Target = If(Nullable.GetUnderlyingType(Target), Target)
            ' SQLite integers arrive as Int64. Example: 3 goes through Convert.ToInt32 and
            ' ToObject to the enum member with value 3.
            If Target.IsEnum Then Return [Enum].ToObject(Target, Convert.ToInt32(Value))
            If Target Is GetType(Byte()) OrElse Target.IsInstanceOfType(Value) Then Return Value
            ' Dates stored as text are parsed with the invariant culture, matching the culture
            ' used by ChangeType below.
            If Target Is GetType(DateTime) AndAlso TypeOf Value Is String Then Return DateTime.Parse(CStr(Value), System.Globalization.CultureInfo.InvariantCulture)
            ' Covers numeric narrowing. Example: Int64 5 for an Integer property becomes 5.
            Return Convert.ChangeType(Value, Target, System.Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The WHERE conditions of Filters on the table alias, adding their values to Parameters.
        ''' </summary>
        Private Shared Function Conditions(ByVal map As ClassMap, ByVal TableAlias As String, ByVal Filters As IEnumerable, ByVal Parameters As List(Of Object)) As List(Of String)
            ' Parameter numbers continue from Parameters.Count, so several calls can share one
            ' list. Example: two ListFilters take @p0 and @p1, and the first sub-filter value gets
            ' @p2.
            Dim result As New List(Of String)
            If Filters Is Nothing Then Return result
            For Each f As IFilter In Filters
                Dim column As String = TableAlias & "." & Quote(ColumnOf(map, f.PropertyName))
                Dim value As Object = f.Value
                Select Case f.Compare
                    Case IListFilter.CompareType.In, IListFilter.CompareType.NotIn
                        Dim names As New List(Of String)
                        ' The value must be enumerable, and each element becomes its own
                        ' parameter.
                        For Each v As Object In CType(value, IEnumerable)
                            names.Add("@p" & Parameters.Count)
                            Parameters.Add(v)
                        Next
                        ' An empty list gives IN (NULL) or NOT IN (NULL), and neither matches any
                        ' row in SQL.
                        If names.Count = 0 Then names.Add("NULL")
                        result.Add(column & If(f.Compare = IListFilter.CompareType.NotIn, " NOT IN (", " IN (") & String.Join(",", names) & ")")
                        Continue For
                    Case IListFilter.CompareType.Contains
                        ' Example: "ann" becomes "%ann%" and is then matched with LIKE.
                        value = "%" & CStr(value) & "%"
                End Select
                Dim op As String
                Select Case f.Compare
                    Case IListFilter.CompareType.NotEqual : op = " <> "
                    Case IListFilter.CompareType.Like, IListFilter.CompareType.Contains : op = " LIKE "
                    Case IListFilter.CompareType.GreaterThan : op = " > "
                    Case IListFilter.CompareType.GreaterOrEqual : op = " >= "
                    Case IListFilter.CompareType.LessThan : op = " < "
                    Case IListFilter.CompareType.LessOrEqual : op = " <= "
                    ' Equal and any compare type not listed use "=".
                    Case Else : op = " = "
                End Select
                If value Is Nothing Then
                    ' SQL "= NULL" is never true, so Nothing becomes IS NULL. NotEqual becomes IS
                    ' NOT NULL, and every other operator with Nothing also becomes IS NULL.
                    result.Add(column & If(op = " <> ", " IS NOT NULL", " IS NULL"))
                Else
                    ' String comparisons get COLLATE NOCASE, so equality and LIKE ignore ASCII
                    ' case.
                    result.Add(column & op & "@p" & Parameters.Count & If(TypeOf value Is String, " COLLATE NOCASE", ""))
                    Parameters.Add(value)
                End If
            Next
            Return result
        End Function

        Private Shared Function List(ByVal conn As SqliteConnection, ByVal map As ClassMap, ByVal SortFields As IList, ByVal ListFilters As IList, ByVal SubFilters As IList, _
                                     ByVal MaximumRows As Integer, ByVal StartRowIndex As Integer) As ArrayList
            Dim parameters As New List(Of Object)
            ' The alias t lets the EXISTS conditions of sub-filters refer to the outer row.
            Dim where As List(Of String) = Conditions(map, "t", ListFilters, parameters)
            If SubFilters IsNot Nothing Then
                For Each sf As ISubFilter In SubFilters
                    where.Add(SubFilterCondition(map, sf, parameters))
                Next
            End If
            Dim sql As String = "SELECT t.* FROM " & map.Table & " t"
            If where.Count > 0 Then sql &= " WHERE " & String.Join(" AND ", where)
            Dim order As New List(Of String)
            If SortFields IsNot Nothing Then
                For Each s As ISortCriteria In SortFields
                    order.Add("t." & Quote(ColumnOf(map, s.PropertyName)) & If(s.Ascending, " ASC", " DESC"))
                Next
            End If
            ' The key is always the last sort term, so rows that tie on the sort fields keep a
            ' stable order between pages.
            order.Add("t." & map.KeyColumn)
            sql &= " ORDER BY " & String.Join(", ", order)
            ' SQLite needs a LIMIT before OFFSET, and -1 means no limit. Example: 0 rows from
            ' index 20 gives "LIMIT -1 OFFSET 20", and Load's 1,0 gives "LIMIT 1 OFFSET 0".
            If MaximumRows > 0 OrElse StartRowIndex > 0 Then sql &= String.Format(" LIMIT {0} OFFSET {1}", If(MaximumRows > 0, MaximumRows, -1), StartRowIndex)
            ' Built for the runtime type so the result can also be used as IList(Of T).
            Dim result As ArrayList = CType(Activator.CreateInstance(GetType(ItemList(Of )).MakeGenericType(map.Type)), ArrayList)
            For Each row As Dictionary(Of String, Object) In Query(conn, sql, parameters)
                ' Every listed row is built at depth 0, so each one also loads its collections
                ' with further queries.
                result.Add(Materialize(conn, map, row, 0))
            Next
            Return result
        End Function

        ''' <summary>
        ''' EXISTS over the members of a collection, or the object of a reference, that match the
        ''' sub-filter's conditions.
        ''' </summary>
        Private Shared Function SubFilterCondition(ByVal map As ClassMap, ByVal sf As ISubFilter, ByVal Parameters As List(Of Object)) As String
            ' The name is tried against collections first, then references. First throws
            ' InvalidOperationException when it matches neither.
            Dim collection As CollectionMap = map.Collections.FirstOrDefault(Function(c) c.Property.Name.Equals(sf.PropertyName, StringComparison.OrdinalIgnoreCase))
            Dim memberMap As ClassMap
            Dim sql As String
            If collection Is Nothing Then
                Dim reference As PropertyInfo = map.References.First(Function(r) r.Name.Equals(sf.PropertyName, StringComparison.OrdinalIgnoreCase))
                memberMap = MapOf(reference.PropertyType)
                ' For a reference, the row s is the object whose key equals the outer row's NameId
                ' column.
                sql = String.Format("EXISTS (SELECT 1 FROM {0} s WHERE s.{1} = t.{2}Id", memberMap.Table, memberMap.KeyColumn, reference.Name)
            Else
                memberMap = MapOf(collection.MemberType)
                If collection.Kind = CollectionKind.Link Then
                    ' Example: Users with a Roles link collection gives "EXISTS (SELECT 1 FROM
                    ' Roles_Users l JOIN Roles s ON s.Id = l.RolesId WHERE l.UsersId = t.Id".
                    sql = String.Format("EXISTS (SELECT 1 FROM {0} l JOIN {1} s ON s.{2} = l.{3} WHERE l.{4} = t.{5}", _
                                        collection.LinkTable, memberMap.Table, memberMap.KeyColumn, collection.MemberColumn, collection.OwnColumn, map.KeyColumn)
                Else
                    sql = String.Format("EXISTS (SELECT 1 FROM {0} s WHERE s.{1} = t.{2}", memberMap.Table, collection.BackColumn, map.KeyColumn)
                End If
            End If
            ' Inner conditions use the member's map and the alias s, and they add to the same
            ' parameter list as the outer filters.
            For Each condition As String In Conditions(memberMap, "s", sf.Filters, Parameters)
                sql &= " AND " & condition
            Next
            Return sql & ")"
        End Function

        Private Shared Function Load(ByVal conn As SqliteConnection, ByVal map As ClassMap, ByVal Filters As IEnumerable) As Object
            ' Filters arrive as an array or a List, and both are IList. Asking for one row means
            ' at most one item is built.
            Dim found As ArrayList = List(conn, map, Nothing, CType(Filters, IList), Nothing, 1, 0)
            Return If(found.Count = 0, Nothing, found(0))
        End Function

        ''' <summary>
        ''' Builds an item from its row with its references, and their references, four levels
        ''' down. Depth 0, the item asked for, also gets its collections, whose members come
        ''' without theirs.
        ''' </summary>
        Private Shared Function Materialize(ByVal conn As SqliteConnection, ByVal map As ClassMap, ByVal row As Dictionary(Of String, Object), ByVal Depth As Integer) As Object
            ' Needs a public parameterless constructor on the mapped type.
            Dim item As Object = Activator.CreateInstance(map.Type)
            For Each pair As KeyValuePair(Of String, PropertyInfo) In map.Columns
                ' A missing or NULL column leaves the property at its constructor value.
                If row.ContainsKey(pair.Key) AndAlso row(pair.Key) IsNot DBNull.Value Then
                    pair.Value.SetValue(item, ConvertValue(row(pair.Key), pair.Value.PropertyType), Nothing)
                End If
            Next
            ' References are followed at depths 0 to 3. A chain A to B to C to D to E reaches E
            ' with columns only, and a cycle such as A to B to A stops there.
            If Depth < 4 Then
                For Each r As PropertyInfo In map.References
                    If row.ContainsKey(r.Name & "Id") AndAlso row(r.Name & "Id") IsNot DBNull.Value Then
                        Dim refMap As ClassMap = MapOf(r.PropertyType)
                        Dim refKey As Object = row(r.Name & "Id")
                        ' Runs one query for each reference on each row.
                        Dim rows = Query(conn, String.Format("SELECT * FROM {0} WHERE {1} = @p0", refMap.Table, refMap.KeyColumn), New Object() {refKey})
                        Dim target As Object
                        If rows.Count > 0 Then
                            target = Materialize(conn, refMap, rows(0), Depth + 1)
                        Else
                            ' A key with no row, such as a style's SubPattern of Id -1, loads as an
                            ' object holding that key.
                            target = Activator.CreateInstance(refMap.Type)
                            refMap.Key.SetValue(target, ConvertValue(refKey, refMap.Key.PropertyType), Nothing)
                        End If
                        r.SetValue(item, target, Nothing)
                    End If
                Next
            End If
            ' Only the requested item gets its collections. Members are built at depth 1, so they
            ' get their references but no collections.
            If Depth = 0 Then
                ' The key column must be in the row, because the collection queries filter by it.
                Dim key As Object = row(map.KeyColumn)
                For Each c As CollectionMap In map.Collections
                    Dim memberMap As ClassMap = MapOf(c.MemberType)
                    Dim sql As String
                    If c.Kind = CollectionKind.Link Then
                        sql = String.Format("SELECT s.* FROM {0} s JOIN {1} l ON l.{2} = s.{3} WHERE l.{4} = @p0 ORDER BY s.{3}", memberMap.Table, c.LinkTable, c.MemberColumn, memberMap.KeyColumn, c.OwnColumn)
                    Else
                        sql = String.Format("SELECT s.* FROM {0} s WHERE s.{1} = @p0 ORDER BY s.{2}", memberMap.Table, c.BackColumn, memberMap.KeyColumn)
                    End If
                    ' A List(Of member type) is assigned, so the collection property's type must
                    ' accept that list, or SetValue throws.
                    Dim members As IList = CType(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(c.MemberType)), IList)
                    For Each memberRow As Dictionary(Of String, Object) In Query(conn, sql, New Object() {key})
                        members.Add(Materialize(conn, memberMap, memberRow, 1))
                    Next
                    c.Property.SetValue(item, members, Nothing)
                Next
            End If
            Return item
        End Function

        ''' <summary>
        ''' The columns and values of the item's own class that its table holds.
        ''' </summary>
        Private Shared Function Values(ByVal conn As SqliteConnection, ByVal map As ClassMap, ByVal Item As Object) As Dictionary(Of String, Object)
            Dim tableColumns As HashSet(Of String) = ColumnsOf(conn, map.Table)
            Dim result As New Dictionary(Of String, Object)
            For Each pair As KeyValuePair(Of String, PropertyInfo) In map.Columns
                ' The key is left out: Insert adds it only for non-identity keys, and Update uses
                ' it in the WHERE clause.
                If tableColumns.Contains(pair.Key) AndAlso pair.Value IsNot map.Key Then result(pair.Key) = pair.Value.GetValue(Item, Nothing)
            Next
            For Each r As PropertyInfo In map.References
                ' A reference is written only if the table has its NameId column.
                If Not tableColumns.Contains(r.Name & "Id") Then Continue For
                Dim target As Object = r.GetValue(Item, Nothing)
                ' Stores the related object's key, read through the map of its runtime type.
                ' Nothing becomes NULL.
                result(r.Name & "Id") = If(target Is Nothing, Nothing, MapOf(target.GetType()).Key.GetValue(target, Nothing))
            Next
            Return result
        End Function

        Private Shared Function Insert(ByVal conn As SqliteConnection, ByVal map As ClassMap, ByVal Item As Object) As Boolean
            Dim columns As Dictionary(Of String, Object) = Values(conn, map, Item)
            If Not map.Identity Then columns(map.KeyColumn) = map.Key.GetValue(Item, Nothing)
            Dim names As New List(Of String)
            ' Dictionary Keys and Values enumerate in matching order, so @p0 lines up with the
            ' first column name.
            For i As Integer = 0 To columns.Count - 1
                names.Add("@p" & i)
            Next
            Execute(conn, String.Format("INSERT INTO {0} ({1}) VALUES ({2})", map.Table, String.Join(",", columns.Keys.Select(AddressOf Quote)), String.Join(",", names)), columns.Values.ToList())
            ' last_insert_rowid is per connection, so it must run on this same connection. The
            ' Int64 is converted to the key type before SaveLinks needs the key.
            If map.Identity Then map.Key.SetValue(Item, ConvertValue(Scalar(conn, "SELECT last_insert_rowid()"), map.Key.PropertyType), Nothing)
            ' Only link collections are written. Members of back-reference collections are not
            ' saved here.
            SaveLinks(conn, map, Item)
            Return True
        End Function

        Private Shared Function Update(ByVal conn As SqliteConnection, ByVal map As ClassMap, ByVal Item As Object) As Boolean
            Dim columns As Dictionary(Of String, Object) = Values(conn, map, Item)
            Dim sets As New List(Of String)
            For Each name As String In columns.Keys
                sets.Add(Quote(name) & " = @p" & sets.Count)
            Next
            Dim parameters As List(Of Object) = columns.Values.ToList()
            parameters.Add(map.Key.GetValue(Item, Nothing))
            ' The key parameter follows the set values. Example: three columns use @p0 to @p2 and
            ' the key uses @p3. With no columns the UPDATE is skipped, but the links are still
            ' saved.
            If sets.Count > 0 Then Execute(conn, String.Format("UPDATE {0} SET {1} WHERE {2} = @p{3}", map.Table, String.Join(", ", sets), map.KeyColumn, sets.Count), parameters)
            SaveLinks(conn, map, Item)
            Return True
        End Function

        ''' <summary>
        ''' Replaces the links of each link collection that is not Nothing with its members.
        ''' </summary>
        Private Shared Sub SaveLinks(ByVal conn As SqliteConnection, ByVal map As ClassMap, ByVal Item As Object)
            Dim key As Object = map.Key.GetValue(Item, Nothing)
            For Each c As CollectionMap In map.Collections
                Dim members As IEnumerable = CType(c.Property.GetValue(Item, Nothing), IEnumerable)
                ' A Nothing collection leaves its stored links untouched, while an empty one
                ' clears them.
                If c.Kind <> CollectionKind.Link OrElse members Is Nothing Then Continue For
                ' Links are replaced, not merged: all old rows for the owner go first.
                Execute(conn, String.Format("DELETE FROM {0} WHERE {1} = @p0", c.LinkTable, c.OwnColumn), New Object() {key})
                Dim memberMap As ClassMap = MapOf(c.MemberType)
                ' A member key repeated in the collection is linked only once. Members must
                ' already have their keys, because they are not inserted here.
                Dim done As New HashSet(Of Object)
                For Each member As Object In members
                    Dim memberKey As Object = memberMap.Key.GetValue(member, Nothing)
                    If done.Add(memberKey) Then Execute(conn, String.Format("INSERT INTO {0} ({1}, {2}) VALUES (@p0, @p1)", c.LinkTable, c.OwnColumn, c.MemberColumn), New Object() {key, memberKey})
                Next
            Next
        End Sub

        Private Shared Function Delete(ByVal conn As SqliteConnection, ByVal map As ClassMap, ByVal Key As Object) As Boolean
            For Each c As CollectionMap In map.Collections
                ' Link rows go first. Back-reference member rows and linked member rows are left
                ' in place.
                If c.Kind = CollectionKind.Link Then Execute(conn, String.Format("DELETE FROM {0} WHERE {1} = @p0", c.LinkTable, c.OwnColumn), New Object() {Key})
            Next
            Execute(conn, String.Format("DELETE FROM {0} WHERE {1} = @p0", map.Table, map.KeyColumn), New Object() {Key})
            Return True
        End Function

#End Region

    End Class

    ''' <summary>
    ''' What ListItems gives: an ArrayList that is also an IList(Of T).
    ''' </summary>
    <Serializable>
    Public Class ItemList(Of T)
        Inherits ArrayList
        Implements IList(Of T)

        ''' <summary>
        ''' These explicit members are Private, so the ArrayList members stay the public ones, and
        ''' typed access works through IList(Of T).
        ''' </summary>
        Private Property TypedItem(ByVal index As Integer) As T Implements IList(Of T).Item
            Get
                ' Casts the stored object to T, so an element of another type throws when read
                ' this way.
                Return CType(Me(index), T)
            End Get
            Set(ByVal value As T)
                Me(index) = value
            End Set
        End Property
        Private Function TypedIndexOf(ByVal item As T) As Integer Implements IList(Of T).IndexOf
            Return IndexOf(item)
        End Function
        Private Sub TypedInsert(ByVal index As Integer, ByVal item As T) Implements IList(Of T).Insert
            Insert(index, item)
        End Sub
        Private Sub TypedRemoveAt(ByVal index As Integer) Implements IList(Of T).RemoveAt
            RemoveAt(index)
        End Sub
        Private Sub TypedAdd(ByVal item As T) Implements ICollection(Of T).Add
            Add(item)
        End Sub
        Private Sub TypedClear() Implements ICollection(Of T).Clear
            Clear()
        End Sub
        Private Function TypedContains(ByVal item As T) As Boolean Implements ICollection(Of T).Contains
            Return Contains(item)
        End Function
        Private Sub TypedCopyTo(ByVal array() As T, ByVal arrayIndex As Integer) Implements ICollection(Of T).CopyTo
            CopyTo(array, arrayIndex)
        End Sub
        Private ReadOnly Property TypedCount() As Integer Implements ICollection(Of T).Count
            Get
                Return Count
            End Get
        End Property
        Private ReadOnly Property TypedIsReadOnly() As Boolean Implements ICollection(Of T).IsReadOnly
            Get
                Return IsReadOnly
            End Get
        End Property
        ''' <summary>
        ''' ArrayList.Remove returns nothing, so Contains is checked first to report whether the
        ''' first matching element was there.
        ''' </summary>
        Private Function TypedRemove(ByVal item As T) As Boolean Implements ICollection(Of T).Remove
            Dim found As Boolean = Contains(item)
            Remove(item)
            Return found
        End Function
        ''' <summary>
        ''' Each element is cast as it is reached, so a wrong-typed element throws only at that
        ''' point in the enumeration.
        ''' </summary>
        Private Iterator Function TypedGetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            For Each item As Object In DirectCast(Me, IEnumerable)
                Yield CType(item, T)
            Next
        End Function
    End Class

End Namespace
