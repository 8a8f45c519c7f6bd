''' <summary>
''' The table a record is stored in, the order its rows list in by default and the field that
''' names a row.
''' </summary>
<AttributeUsage(AttributeTargets.Class)>
Public Class ParentTableAttribute
    Inherits Attribute

    Public ReadOnly sTable As String
    Public ReadOnly sDefaultOrder As String
    Public ReadOnly sNameField As String

    Public Sub New(ByVal sTable As String, ByVal sDefaultOrder As String, ByVal sNameField As String)
        Me.sTable = sTable
        Me.sDefaultOrder = sDefaultOrder
        Me.sNameField = sNameField
    End Sub
End Class

''' <summary>
''' A join added to the parent table when a record's rows are read.
''' </summary>
<AttributeUsage(AttributeTargets.Class)>
Public Class JoinedTableAttribute
    Inherits Attribute

    Public ReadOnly sJoin As String

    Public Sub New(ByVal sJoin As String)
        Me.sJoin = sJoin
    End Sub
End Class

''' <summary>
''' A condition added to the WHERE clause when a record's rows are read.
''' </summary>
<AttributeUsage(AttributeTargets.Class)>
Public Class AdditionalWhereAttribute
    Inherits Attribute

    Public ReadOnly sWhere As String

    Public Sub New(ByVal sWhere As String)
        Me.sWhere = sWhere
    End Sub
End Class

''' <summary>
''' Marks a field that is not a column of the parent table and is not synchronized with it.
''' </summary>
<AttributeUsage(AttributeTargets.Field)>
Public Class FieldNotSynchronizedAttribute
    Inherits Attribute
End Class
