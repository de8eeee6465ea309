Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' A column block of a client layout. The engine translates it into its own BLOCKtype
    ''' (NetInterface.TranslateLayoutBlock); the kinds below add what each kind needs.
    ''' </summary>
    <Serializable()>
    Public Class Block

        Public Property ID As Guid = Guid.NewGuid()
        ''' <summary>Kind of the block, the engine's BLOCKtype.tipo code.</summary>
        Public Property BlockType As Short
        ''' <summary>Zero-based position of the block in its layout.</summary>
        Public Property Position As Integer
        Public Property Heading As String = String.Empty
        Public Property Factor As Double = 1.0
        Public Property DecDigits As Short
        Public Property RowTotal As Boolean = True
        Public Property TotalMode As TotalModeEnum = TotalModeEnum.None
        Public Property AllowChanges As Boolean
        Public Property HideZeros As Boolean
        Public Property Hidden As Boolean
        Public Property PreviousYear As Boolean
        Public Property FiscalYear As Boolean
        Public Property IgnoreCurrentPeriod As Boolean
        Public Property PeriodOffset As Short
        Public Property PeriodCycle As Short
        ''' <summary>DDe position of a custom calendar for same-period reads; 0 for none.</summary>
        Public Property SelectedCalendar As Short
        ''' <summary>Block function (BLOCKtype.BlockFunction: 0 raw values, 1 sum, 2 average, 3 deviation, 4 max, 5 min).</summary>
        Public Property [Function] As Short
        Public Property RuleIdx As Integer
        Public Property RuleOnTotals As Boolean
        Public Property IsRollupCube As Boolean
        ''' <summary>Entity idx shown across the block; 0 or less for none.</summary>
        Public Property DetailByIdx As Integer
        Public Property FormulasByBlockID As Guid
        Public Property PointAndClickMode As PointAndClickMode = PointAndClickMode.None
        Public Property PointAndClickFormula As String
        Public Property PointAndClickTotalFormula As String
        Public Property DeepestEntityFormulas As BoardUtilities.DeepestEntityHashtable
        Public Property LockedByBlockId As Nullable(Of Guid)
        Public Property TotalLockedByBlockId As Nullable(Of Guid)
        Public Property TotalLockedByRow As Boolean
        Public Property SuggestedValues As New SuggestedValuesSource
        Public Property ReferTo As New List(Of UserSelection)
        Public Property TotalByIdxs As New List(Of Integer)

        ''' <summary>True for the blocks that show cube values.</summary>
        Public Overridable ReadOnly Property IsDataBlock As Boolean
            Get
                Return False
            End Get
        End Property

    End Class

    ''' <summary>The block whose values a block suggests as entry values.</summary>
    <Serializable()>
    Public Class SuggestedValuesSource
        Public Property BlockID As Nullable(Of Guid)
    End Class

    <Serializable()>
    Public Class InfocubeBlock
        Inherits Block

        ''' <summary>A block of cube values (T_INFOCUBE).</summary>
        Public Sub New()
            BlockType = T_INFOCUBE
        End Sub

        Public Property CubeName As String = String.Empty
        Public Property DatabaseName As String = String.Empty
        Public Property Algorithm As String
        Public Property VarianceMode As VarianceModeEnum = VarianceModeEnum.normal
        Public Property StatisticalFunctionProperties As BlockStatisticalFunctionProperties

        Public Overrides ReadOnly Property IsDataBlock As Boolean
            Get
                Return True
            End Get
        End Property

    End Class

    <Serializable()>
    Public Class AlgorithmBlock
        Inherits Block

        Public Property Algorithm As String = String.Empty
        Public Property AlgorithmType As Short
        Public Property Label As String = String.Empty

    End Class

    <Serializable()>
    Public Class ExpressionBlock
        Inherits Block

        Public Property Algorithm As String = String.Empty
        Public Property AlgorithmType As Short
        Public Property Expression As String = String.Empty

    End Class

    <Serializable()>
    Public Class RankingBlock
        Inherits Block

        Public Property RankingFunction As BlockFunctionEnum

    End Class

    <Serializable()>
    Public Class RuleBlock
        Inherits Block
    End Class

    <Serializable()>
    Public Class EntityBlock
        Inherits Block

        Public Property EntityIdx As Integer
        ''' <summary>One-based display mode of the entity (the engine stores DispMode - 1).</summary>
        Public Property DispMode As Short = 1

    End Class

End Namespace
