' Plain serializable records describing a layout sheet: one user's cell edit, what each sheet row
' and column shows (its position in the values grid, block, entity and member), and the lock and
' suggested-value state of a cell. They hold data only and compute nothing.
Namespace Global.BoardSharedStructures

    ''' <summary>A cell of a layout sheet changed by the user.</summary>
    <Serializable()>
    Public Class SpreadCellChangedClass

        Public Property Row As Integer
        Public Property Col As Integer
        ''' <summary>
        ''' NewValue and OldValue are typed Object, so a cell of any value type fits, and readers
        ''' must cast them.
        ''' </summary>
        Public Property NewValue As Object
        Public Property OldValue As Object
        ''' <summary>Cube whose values the change is spread on; Nothing for none.</summary>
        Public Property BasedOnCubeName As String
        Public Property BasedOnPreviousYear As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Leaves BasedOnCubeName as Nothing and BasedOnPreviousYear as False, so a change built
        ''' this way is spread on no cube.
        ''' </summary>
        Public Sub New(Row As Integer, Col As Integer, NewValue As Object, OldValue As Object)
            Me.Row = Row
            Me.Col = Col
            Me.NewValue = NewValue
            Me.OldValue = OldValue
        End Sub

    End Class

    ''' <summary>What a row of a layout sheet shows.</summary>
    <Serializable()>
    Public Class SpreadRowAttribute

        Public Property SpreadRow As Integer
        Public Property RowInValues As Integer
        Public Property RowInValuesROW As Integer
        Public Property RowReference As Integer
        Public Property RowOk As Byte
        Public Property BreakRowCounter As Integer
        ''' <summary>
        ''' Tells whether the row is a label, total, value or group row (0 to 3 in LTVGenum).
        ''' </summary>
        Public Property LTVGtype As LTVGenum
        Public Property EntityIdx As Integer
        Public Property EntityDDe As Short
        Public Property EntityOrdinalPosition As Short
        Public Property EntityOrdinalPositionReverse As Short
        Public Property ElementIdx As Integer
        Public Property ElementDescription As String = String.Empty

    End Class

    ''' <summary>What a column of a layout sheet shows.</summary>
    <Serializable()>
    Public Class SpreadColAttribute

        Public Property SpreadCol As Integer
        Public Property ColInValues As Integer
        Public Property ColHeading As String = String.Empty
        Public Property LTVGtype As LTVGenum
        ''' <summary>
        ''' A Guid cannot be Nothing, so a column with no block set holds Guid.Empty.
        ''' </summary>
        Public Property BlockID As Guid
        Public Property BlockPosition As Short
        Public Property BlockDDv As Short
        Public Property EntityIdx As Integer
        Public Property EntityDDe As Short
        Public Property EntityOrdinalPosition As Short
        Public Property ElementIdx As Integer
        Public Property ElementDescription As String = String.Empty

    End Class

    ''' <summary>Lock and suggestion state of one cell of a layout sheet.</summary>
    <Serializable()>
    Public Class CellInfo

        Public Property Row As Integer
        Public Property Column As Integer
        Public Property IsLocked As Boolean
        Public Property IsLockedTotal As Boolean
        Public Property SuggestedValue As Object

    End Class

End Namespace
