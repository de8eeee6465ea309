Imports BoardUtilities

Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' A layout as the client designs it: its blocks, the entities by row, column and page,
    ''' selections, filters and sort. The engine translates it with NetInterface.TranslateLayout.
    ''' </summary>
    <Serializable()>
    Public Class CoreLayout

        Public Property Title As String = String.Empty
        Public Property DatabaseName As String = String.Empty
        ''' <summary>Blocks by ID.</summary>
        Public Property Blocks As New SortedList(Of Guid, Block)
        Public Property Entities As New List(Of LayoutEntity)
        Public Property EntitiesByPage As New List(Of LayoutEntityByPage)
        ''' <summary>Entity idxs by row; an idx added here is put by row in Entities, the list the engine translates.</summary>
        Public ReadOnly Property ByRowIdx As New RowEntityIdxs(Me)
        Public Property Selections As New List(Of UserSelection)
        Public Property References As New List(Of UserSelection)
        Public Property Filters As New List(Of LayoutFilter)
        Public Property FiltersAndOr As AndOr
        Public Property Sort As New LayoutSort
        Public Property Align As AlignDirection
        Public Property TotalsAlign As HorizontalAlign
        Public Property RowShowAll As Boolean
        Public Property ColShowAll As Boolean
        Public Property RowShowCodeDesc As CodeDesc
        Public Property ColShowCodeDesc As CodeDesc
        Public Property DownTotal As Boolean
        Public Property AllowLogicChanges As Boolean
        ''' <summary>ID of the block the dynamic offset refers to; Guid.Empty for none.</summary>
        Public Property DynamicOffsetBlockPosition As Guid
        Public Property DynamicOffsetIsAbsolute As Boolean
        Public Property DynamicOffsetIsForth As Boolean

        ''' <summary>The block with this ID, or Nothing.</summary>
        Public Function GetBlockByID(ID As Guid) As Block
            Dim b As Block = Nothing
            Blocks.TryGetValue(ID, b)
            Return b
        End Function

        ''' <summary>The block at this zero-based position, or Nothing.</summary>
        Public Function GetBlockByPos(Position As Integer) As Block
            For Each b As Block In Blocks.Values
                If b.Position = Position Then Return b
            Next
            Return Nothing
        End Function

        ''' <summary>Takes the page entity with this idx out of the layout.</summary>
        Public Sub RemoveEntityByPage(EntityIdx As Integer)
            EntitiesByPage.RemoveAll(Function(e) e.EntityIdx = EntityIdx)
            Entities.RemoveAll(Function(e) TypeOf e Is LayoutEntityByPage AndAlso e.EntityIdx = EntityIdx)
        End Sub

    End Class

    ''' <summary>The row entity idxs of a layout, kept in its entity list.</summary>
    <Serializable()>
    Public Class RowEntityIdxs
        Inherits Collections.ObjectModel.Collection(Of Integer)

        Private ReadOnly Layout As CoreLayout

        Public Sub New(ByVal Layout As CoreLayout)
            Me.Layout = Layout
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Integer)
            MyBase.InsertItem(index, item)
            If Not Layout.Entities.Exists(Function(e) e.EntityIdx = item AndAlso e.Group = EntityGroup.Row) Then
                Layout.Entities.Add(New LayoutEntity With {.EntityIdx = item, .Group = EntityGroup.Row})
            End If
        End Sub

    End Class

    ''' <summary>A filter of a layout on the values of one block.</summary>
    <Serializable()>
    Public Class LayoutFilter

        Public Property ChosenBlock As Guid
        Public Property MinValue As Nullable(Of Double)
        Public Property MaxValue As Nullable(Of Double)

    End Class

    ''' <summary>The sort of a layout on the values of one block.</summary>
    <Serializable()>
    Public Class LayoutSort

        Public Property ChosenBlock As Guid
        Public Property SortDirection As AscDesc
        Public Property KeepTop As Integer
        Public Property KeepTotals As Boolean

    End Class

    ''' <summary>An entity placed in a layout.</summary>
    <Serializable()>
    Public Class LayoutEntity

        Public Property EntityIdx As Integer
        Public Property Group As EntityGroup

    End Class

    ''' <summary>An entity of a layout's page bar, with its current member.</summary>
    <Serializable()>
    Public Class LayoutEntityByPage
        Inherits LayoutEntity

        Public Property CurrentElementIdx As Integer
        Public Property CurrentElementDescription As String = String.Empty
        Public Property IsDrillBy As Boolean

        Public Sub New()
            Group = EntityGroup.ByPage
        End Sub

    End Class

    ''' <summary>Page entities are equal when entity, current member and drill flag are.</summary>
    Public Class LayoutEntityByPageComparer
        Implements IEqualityComparer(Of LayoutEntityByPage)

        Public Overloads Function Equals(x As LayoutEntityByPage, y As LayoutEntityByPage) As Boolean Implements IEqualityComparer(Of LayoutEntityByPage).Equals
            If x Is y Then Return True
            If x Is Nothing OrElse y Is Nothing Then Return False
            Return x.EntityIdx = y.EntityIdx AndAlso x.CurrentElementIdx = y.CurrentElementIdx AndAlso x.IsDrillBy = y.IsDrillBy
        End Function

        Public Overloads Function GetHashCode(obj As LayoutEntityByPage) As Integer Implements IEqualityComparer(Of LayoutEntityByPage).GetHashCode
            If obj Is Nothing Then Return 0
            Return obj.EntityIdx.GetHashCode() Xor (obj.CurrentElementIdx.GetHashCode() * 397)
        End Function

    End Class

    ''' <summary>A layout to run on a database.</summary>
    <Serializable()>
    Public Class ExecuteLayoutArgument

        Public Property DBName As String
        Public Property Layout As CoreLayout

    End Class

End Namespace
