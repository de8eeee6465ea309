Imports BoardSharedStructures

Namespace Global.BeamTSL.BtsLearning

    ''' <summary>
    ''' One series of a node: the members it belongs to, its observed values and what learning
    ''' gives it (forecasts, interval half-widths, errors by forecast period, outliers, kind).
    ''' </summary>
    Public Class TsCls
        Public TSID As Integer
        Public Node As NodeCls
        Public NodeID As Integer
        Public ParentNode As NodeCls
        Public ParentNodeID As Integer
        Public ParentTS As TsCls
        Public ParentTSID As Integer = -1
        ''' <summary>Child node ID to the series of that node that this one totals.</summary>
        Public ChildTS As New Dictionary(Of Integer, List(Of TsCls))
        ''' <summary>Member of each node entity, in the order of Node.Entities.</summary>
        Public EntitiesMember As Integer()
        ''' <summary>Covariate block to its ID in the learning's covariates dictionary.</summary>
        Public CovariatesID As Dictionary(Of Short, Integer)

        Public ObservedValues As Double()
        Public ForecastValues As Double()
        ''' <summary>Distance from the forecast down to the lower bound.</summary>
        Public IntervalLowerValues As Double()
        ''' <summary>Distance from the forecast up to the upper bound.</summary>
        Public IntervalUpperValues As Double()
        Public MAE As Double()
        Public MAPE As Double()
        Public MASE As Double()
        Public MASEoverall As Double
        Public Outliers As List(Of OutlierType)
        Public TStype As TsTypeEnum
        Public TotalAbsObserved As Double
        Public TotalAbsForecast As Double

        Public Sub New(ByVal TSID As Integer, ByVal Node As NodeCls, ByVal NodeID As Integer, ByVal ParentNode As NodeCls, ByVal ParentNodeID As Integer,
                       ByVal PeriodsNrObserved As Integer, ByVal PeriodsNrForecast As Integer, ByVal EntitiesUpperBound As Integer)
            Me.TSID = TSID
            Me.Node = Node
            Me.NodeID = NodeID
            Me.ParentNode = ParentNode
            Me.ParentNodeID = ParentNodeID
            ReDim ObservedValues(Math.Max(PeriodsNrObserved, 0) - 1)
            ReDim EntitiesMember(Math.Max(EntitiesUpperBound, 0))
        End Sub
    End Class

End Namespace
