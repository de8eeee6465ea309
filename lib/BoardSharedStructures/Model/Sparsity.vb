Namespace Global.BoardSharedStructures

    ''' <summary>A sparsity (a join of entities) with its cubes and how full it is.</summary>
    <Serializable()>
    Public Class Sparsity

        Public Property Name As String
        Public Property Description As String
        Public Property SparseMode As BoardUtilities.SparseModeEnum
        Public Property Size As Long
        ''' <summary>Number of combinations the sparsity holds.</summary>
        Public Property ItemCount As Long
        ''' <summary>Combinations held, in percent of all possible ones.</summary>
        Public Property FillPercent As Double
        Public Property Entities As New List(Of SparsityDetail)
        Public Property CubeVersions As New List(Of SparsityDetail)

        Public Sub New()
        End Sub

        Public Sub New(Name As String, Description As String, SparseMode As BoardUtilities.SparseModeEnum, Size As Long, ItemCount As Long, FillPercent As Double)
            Me.Name = Name
            Me.Description = Description
            Me.SparseMode = SparseMode
            Me.Size = Size
            Me.ItemCount = ItemCount
            Me.FillPercent = FillPercent
        End Sub

    End Class

    ''' <summary>An entity or cube version of a sparsity: its name and description.</summary>
    <Serializable()>
    Public Class SparsityDetail

        Public Property Name As String
        Public Property Description As String

        Public Sub New()
        End Sub

        Public Sub New(Name As String, Description As String)
            Me.Name = Name
            Me.Description = Description
        End Sub

    End Class

    ''' <summary>A change to the sparsities of a database.</summary>
    <Serializable()>
    Public Class SparsityOperation
    End Class

End Namespace
