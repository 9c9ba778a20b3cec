Namespace DataMapper.DMPAttributes

    ''' <summary>
    ''' The table that a value object is kept in; derived classes share their base's table.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class, Inherited:=True)>
    Public Class DMPClass
        Inherits Attribute
        Public ReadOnly TableName As String
        Public Sub New(ByVal TableName As String)
            Me.TableName = TableName
        End Sub
    End Class

    ''' <summary>
    ''' The column of a property, when it is not the property's own name. A key that is not an
    ''' identity is written by the caller.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class DMPProperty
        Inherits Attribute
        Public ReadOnly ColumnName As String, IsKey As Boolean, IsIdentity As Boolean
        Public Sub New(ByVal ColumnName As String, ByVal Size As Integer, ByVal DefaultValue As Object, ByVal IsKey As Boolean, ByVal IsIdentity As Boolean)
            Me.ColumnName = ColumnName : Me.IsKey = IsKey : Me.IsIdentity = IsIdentity
        End Sub
    End Class

    ''' <summary>
    ''' A collection whose members point back at their owner through the named reference property.
    ''' Without it a collection is a many-to-many link, unless its member type holds exactly one
    ''' reference to the owner's type.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class DMPCollection
        Inherits Attribute
        Public ReadOnly BackReference As String
        Public Sub New(ByVal BackReference As String)
            Me.BackReference = BackReference
        End Sub
    End Class

    ''' <summary>
    ''' A property that is not stored.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class DMPIgnore
        Inherits Attribute
    End Class

End Namespace
