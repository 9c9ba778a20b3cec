Imports DrataVia.DataMapper.DMPAttributes

Namespace ValueObjects

    ''' <summary>
    ''' A menu: its items, its default style, and the ";"-separated role ids of its Readers and
    ''' Editors and the cultures of its Languages.
    ''' </summary>
    <Serializable>
    Public Class Menu
        Public Property Id As Integer
        Public Property MenuAlias As String = ""
        ''' <summary>
        ''' With ";" as IsInRoles' separator, the default empty string admits every user.
        ''' </summary>
        Public Property Readers As String = ""
        Public Property Editors As String = ""
        Public Property Languages As String = ""
        Public Property DefaultStyle As MenuStyle
        ''' <summary>
        ''' Owner compares by Id alone (see Owner.Equals), so two Owner objects loaded separately
        ''' count as the same owner.
        ''' </summary>
        Public Property Owner As Owner
        ''' <summary>
        ''' With no initializer, Items stays Nothing until the loader sets it, so code that walks a
        ''' menu must allow for that.
        ''' </summary>
        Public Property Items As List(Of MenuItem)
    End Class

    ''' <summary>
    ''' A menu item; its place in the menu is its Hierarchy, three characters a level ("001004").
    ''' </summary>
    <Serializable>
    Public Class MenuItem
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property NameKey As String = ""
        Public Property Language As String = ""
        ''' <summary>
        ''' Three characters a level, so the depth is Length \ 3: "001004" is at depth 2, under the
        ''' item whose Hierarchy is "001".
        ''' </summary>
        Public Property Hierarchy As String = ""
        Public Property Url As String = ""
        Public Property Target As String = ""
        Public Property Image As String = ""
        Public Property Statusbar As String = ""
        Public Property Readers As String = ""
        Public Property LocalOnly As Boolean
        Public Property SystemMenu As Boolean
        Public Property ParentMenu As Menu
    End Class

    ''' <summary>
    ''' A menu item with the items under it, as the list renderer builds the tree.
    ''' </summary>
    <Serializable>
    Public Class MenuTree
        Inherits MenuItem
        ''' <summary>
        ''' The initializer gives every node its own empty list, so a leaf has zero children, never
        ''' Nothing.
        ''' </summary>
        <DMPIgnore>
        Public Property Children As New List(Of MenuTree)
    End Class

    ''' <summary>
    ''' A style names three patterns, and each MenuPattern finds the styles that use it through the
    ''' DMPCollection attributes on its RootStyles, SubStyles and SelStyles.
    ''' </summary>
    <Serializable>
    Public Class MenuStyle
        Public Property Id As Integer
        Public Property StyleAlias As String = ""
        Public Property OpenOnClick As Boolean
        Public Property RootPattern As MenuPattern
        Public Property SubPattern As MenuPattern
        Public Property SelPattern As MenuPattern
        Public Property Menus As List(Of Menu)
    End Class

    ''' <summary>
    ''' How a level of a menu looks. Top and Left are -1 when not set.
    ''' </summary>
    <Serializable>
    Public Class MenuPattern
        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property Alignment As String = ""
        Public Property Orientation As String = ""
        ''' <summary>
        ''' -1 means not set, so 0 is a real position; Width, Height and the other numbers below
        ''' start at 0 with no such marker.
        ''' </summary>
        Public Property Top As Integer = -1
        Public Property Left As Integer = -1
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property Padding As Integer
        Public Property BdColor As String = ""
        Public Property BdWidth As Integer
        Public Property FntBold As String = ""
        Public Property FntDecoration As String = ""
        Public Property FntName As String = ""
        Public Property FntSize As String = ""
        Public Property FntStyle As String = ""
        Public Property OfBdColor As String = ""
        Public Property OfBgColor As String = ""
        Public Property OfBgImage As String = ""
        Public Property OfFnColor As String = ""
        Public Property OnBdColor As String = ""
        Public Property OnBgColor As String = ""
        Public Property OnBgImage As String = ""
        Public Property OnFnColor As String = ""
        Public Property SeparatorColor As String = ""
        Public Property SeparatorPadding As Integer
        Public Property SeparatorSize As Integer
        Public Property SubImage As String = ""
        Public Property SubImagePadding As Integer
        Public Property SubImagePosition As String = ""
        Public Property Transition As String = ""
        ''' <summary>
        ''' The argument names the MenuStyle property that links back here: RootStyles holds the
        ''' styles whose RootPattern is this pattern.
        ''' </summary>
        <DMPCollection("RootPattern")>
        Public Property RootStyles As List(Of MenuStyle)
        <DMPCollection("SubPattern")>
        Public Property SubStyles As List(Of MenuStyle)
        <DMPCollection("SelPattern")>
        Public Property SelStyles As List(Of MenuStyle)

        ''' <summary>
        ''' The styles that use this pattern at any level.
        ''' </summary>
        Public ReadOnly Property Styles As List(Of MenuStyle)
            Get
                ' Merges the three lists into a new list on each call, root styles first, and
                ' skips any style whose Id is already in it: RootStyles with Ids 1 and 2 and
                ' SubStyles with 2 and 3 give 1, 2, 3. Adding to the result leaves the three lists
                ' unchanged.
                Dim all As New List(Of MenuStyle)
                For Each styleList As List(Of MenuStyle) In New List(Of MenuStyle)() {RootStyles, SubStyles, SelStyles}
                    ' A list the mapper left Nothing is skipped, so a pattern with none loaded
                    ' yields an empty list.
                    If styleList IsNot Nothing Then all.AddRange(styleList.Where(Function(s) Not all.Any(Function(a) a.Id = s.Id)))
                Next
                Return all
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A Message for one NameKey in one Language, the same pair of fields that MenuItem carries.
    ''' </summary>
    <Serializable>
    Public Class MenuTranslation
        Public Property Id As Integer
        Public Property NameKey As String = ""
        Public Property Language As String = ""
        Public Property Message As String = ""
    End Class

End Namespace
