Namespace Data

    ''' <summary>
    ''' Declares no members of its own. It holds CompareType, which filters name as
    ''' IListFilter.CompareType, and IFilter inherits it so the enum can also be reached through
    ''' IFilter.
    ''' </summary>
    Public Interface IListFilter
        Enum CompareType
            Equal
            Equals
            NotEqual
            [Like]
            Contains
            GreaterThan
            GreaterOrEqual
            LessThan
            LessOrEqual
            ''' <summary>
            ''' In and NotIn are the two values that CreateInFilter produces, and it pairs them with
            ''' a Value that is the list of allowed or excluded values rather than a single value.
            ''' </summary>
            [In]
            NotIn
        End Enum
    End Interface

    ''' <summary>
    ''' One condition on a property of the listed type.
    ''' </summary>
    Public Interface IFilter
        Inherits IListFilter
        ReadOnly Property PropertyName() As String
        ReadOnly Property Compare() As IListFilter.CompareType
        ''' <summary>
        ''' Value is stored untyped. For Like it is the pattern text with its % marks, and for In
        ''' and NotIn it is an IList.
        ''' </summary>
        ReadOnly Property Value() As Object
    End Interface

    ''' <summary>
    ''' One sort key: the property to order by and its direction. CreateSortCriteria builds it.
    ''' </summary>
    Public Interface ISortCriteria
        ReadOnly Property PropertyName() As String
        ReadOnly Property Ascending() As Boolean
    End Interface

    ''' <summary>
    ''' Conditions on the members of a collection or reference property: the item is listed when
    ''' one member matches them all.
    ''' </summary>
    Public Interface ISubFilter
        ReadOnly Property PropertyName() As String
        ReadOnly Property Filters() As IList(Of IFilter)
        Sub AddFilter(ByVal Filter As IFilter)
    End Interface

    ''' <summary>
    ''' Filter is Friend, so code outside the assembly gets one only through
    ''' DataMapping.Expressions.
    ''' </summary>
    Friend Class Filter
        Implements IFilter
        ''' <summary>
        ''' These fields are set once, in the constructor, and no member changes them afterwards, so
        ''' a Filter cannot be altered after it is built.
        ''' </summary>
        Private _propertyName As String, _compare As IListFilter.CompareType, _value As Object

        ''' <summary>
        ''' No argument is checked, so a name or value of Nothing is kept as given.
        ''' </summary>
        Public Sub New(ByVal PropertyName As String, ByVal Compare As IListFilter.CompareType, ByVal Value As Object)
            _propertyName = PropertyName : _compare = Compare : _value = Value
        End Sub
        Public ReadOnly Property PropertyName() As String Implements IFilter.PropertyName
            Get
                Return _propertyName
            End Get
        End Property
        Public ReadOnly Property Compare() As IListFilter.CompareType Implements IFilter.Compare
            Get
                Return _compare
            End Get
        End Property
        Public ReadOnly Property Value() As Object Implements IFilter.Value
            Get
                Return _value
            End Get
        End Property
    End Class

    ''' <summary>
    ''' SortCriteria follows the same pattern as Filter: Friend, set once in the constructor and
    ''' read-only afterwards.
    ''' </summary>
    Friend Class SortCriteria
        Implements ISortCriteria
        Private _propertyName As String, _ascending As Boolean

        Public Sub New(ByVal PropertyName As String, ByVal Ascending As Boolean)
            _propertyName = PropertyName : _ascending = Ascending
        End Sub
        Public ReadOnly Property PropertyName() As String Implements ISortCriteria.PropertyName
            Get
                Return _propertyName
            End Get
        End Property
        Public ReadOnly Property Ascending() As Boolean Implements ISortCriteria.Ascending
            Get
                Return _ascending
            End Get
        End Property
    End Class

    Namespace ORMEngine

        ''' <summary>
        ''' Unlike Filter, a SubFilter is mutable: its conditions build up in the order they are
        ''' added.
        ''' </summary>
        Public Class SubFilter
            Implements ISubFilter
            ''' <summary>
            ''' The list is created with the object, so a new SubFilter has an empty list of filters
            ''' and never Nothing.
            ''' </summary>
            Private _propertyName As String, _filters As New List(Of IFilter)

            Public Sub New(ByVal PropertyName As String)
                _propertyName = PropertyName
            End Sub
            Public ReadOnly Property PropertyName() As String Implements ISubFilter.PropertyName
                Get
                    Return _propertyName
                End Get
            End Property
            Public ReadOnly Property Filters() As IList(Of IFilter) Implements ISubFilter.Filters
                Get
                    ' This returns the internal list itself, not a copy, so adding or removing
                    ' through it changes this SubFilter just as AddFilter does.
                    Return _filters
                End Get
            End Property
            Public Sub AddFilter(ByVal Filter As IFilter) Implements ISubFilter.AddFilter
                ' Nothing is checked here: a null filter is stored, and a filter added twice
                ' appears twice.
                _filters.Add(Filter)
            End Sub
        End Class

    End Namespace

    Partial Public Class DataMapping

        ''' <summary>
        ''' Builds the filters, sort criteria and sub-filters that ListItems takes.
        ''' </summary>
        Public Class Expressions

            ''' <summary>
            ''' Like takes % patterns; Contains matches the value anywhere. Text compares ignore
            ''' case, as SQLite's LIKE does, whatever IgnoreCase says.
            ''' </summary>
            Public Shared Function CreateFilter(ByVal PropertyName As String, ByVal Compare As IListFilter.CompareType, ByVal Value As Object, Optional ByVal IgnoreCase As Boolean = True) As IFilter
                ' Compare and Value are stored unchanged; for example, Like with "ab%" keeps "ab%"
                ' as its value.
                Return New Filter(PropertyName, Compare, Value)
            End Function

            Public Shared Function CreateInFilter(ByVal PropertyName As String, ByVal Values As String, ByVal Separator As String, ByVal [Not] As Boolean) As IFilter
                ' Splits on the whole separator string, so "; " is one separator, and empty pieces
                ' are dropped: "a,,b," with "," gives {"a", "b"}. An empty Values gives an empty
                ' list, and a Values of Nothing fails on Split.
                Return CreateInFilter(PropertyName, Values.Split(New String() {Separator}, StringSplitOptions.RemoveEmptyEntries), [Not])
            End Function

            Public Shared Function CreateInFilter(ByVal PropertyName As String, ByVal Values As IList, ByVal [Not] As Boolean) As IFilter
                ' Not = True selects NotIn, otherwise In. The Values list is stored as passed.
                Return New Filter(PropertyName, If([Not], IListFilter.CompareType.NotIn, IListFilter.CompareType.In), Values)
            End Function

            Public Shared Function CreateSortCriteria(ByVal PropertyName As String, ByVal Ascending As Boolean) As ISortCriteria
                Return New SortCriteria(PropertyName, Ascending)
            End Function

            Public Shared Function CreateSubFilter(ByVal PropertyName As String) As ISubFilter
                ' The result is a public ORMEngine.SubFilter, so a caller may fill it through
                ' AddFilter or through its Filters list.
                Return New ORMEngine.SubFilter(PropertyName)
            End Function

        End Class

    End Class

End Namespace
