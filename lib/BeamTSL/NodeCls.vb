Namespace Global.BeamTSL.BtsLearning

    ''' <summary>
    ''' One level of a predictive hierarchy: a version of the target cube, its entities and its
    ''' series, with the totals the results report on.
    ''' </summary>
    Public Class NodeCls
        Public NodeName As String
        Public NodeID As Integer
        Public ParentNode As NodeCls
        Public ParentNodeID As Integer
        ''' <summary>Entities of the node: the row entity first, then the page entities.</summary>
        Public Entities As List(Of Integer)
        Public ConfidencePct As Short
        ''' <summary>The cube version the node's series come from.</summary>
        Public iDDvTarget As Short
        Public TsList As New List(Of TsCls)
        ''' <summary>Number of series of the node.</summary>
        Public Granularity As Integer
        ''' <summary>Covariate block to its share of use by the node's models.</summary>
        Public CovariateUsage As New Dictionary(Of Short, Double)

        Public TotalAbsValueObserved As Double
        Public TotalValueAbsForecast As Double
        Public TotalAbsValueOutliers As Double
        Public TotalAbsMASEoverall As Double
        Public WeightedMASEoverall As Double
        Public WeightedOutliersIncidencePct As Double
        ''' <summary>Sum of the absolute upper interval half-widths written.</summary>
        Public Total01 As Double
        ''' <summary>Sum of the absolute forecasts of the base-level series written.</summary>
        Public SmoothPct As Double

        Public Sub New(ByVal NodeName As String, ByVal NodeID As Integer, ByVal ParentNode As NodeCls, ByVal Entities As List(Of Integer),
                       ByVal ConfidencePct As Short, ByVal iDDvTarget As Short)
            Me.NodeName = NodeName
            Me.NodeID = NodeID
            Me.ParentNode = ParentNode
            Me.ParentNodeID = If(IsNothing(ParentNode), 0, ParentNode.NodeID)
            Me.Entities = If(Entities, New List(Of Integer))
            Me.ConfidencePct = ConfidencePct
            Me.iDDvTarget = iDDvTarget
        End Sub
    End Class

End Namespace
