' Runs the learning step of a predictive run over every series of every node. BtsLearningGetObject
' gathers the series, optionally in parallel, and lets LearnSeries fit a Holt-Winters model to
' each one, reusing the kept model on a forecast update. LearnSeries fills in forecasts, interval
' offsets, errors, outliers and type. The hierarchy is then reconciled, negative forecasts are
' zeroed when asked, and the models are written back sorted by key. Kept models are matched to
' series by SeriesKey, built from the node ID and member IDs, and any exception marks the response
' as failed.
Imports System.Threading.Tasks
Imports System.Xml.Linq
Imports BoardSharedStructures

Namespace Global.BeamTSL.BtsLearning

    ''' <summary>The time series engine of the predictive runs.</summary>
    Public NotInheritable Class BeamTSE

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Learning of a run: every series gets an exponential smoothing model (chosen, or read
        ''' back from the model file on a forecast update), its forecasts, interval half-widths at
        ''' the run's confidence, errors by forecast period measured on its history, outliers and
        ''' kind. The hierarchy is then reconciled and the models are written to the model file.
        ''' </summary>
        Public NotInheritable Class BtsLearningClass

            ''' <summary>Outliers are one-step errors beyond this many standard errors.</summary>
            Private Const OutlierSigmas As Double = 3

            Private Sub New()
            End Sub

            Public Shared Function BtsLearningGetObject(ByVal BtsL As BtsLearningCls) As ActionResponse
                Dim Response As New ActionResponse()
                Dim Succeeded As Boolean = False
                Try
                    ' One season length, taken from the run's time type, serves every series.
                    Dim Season As Integer = HoltWinters.SeasonOf(BtsL.OBStimeType)
                    Dim Kept As Dictionary(Of String, XElement) = Nothing
                    ' Kept models are read only on a forecast update; otherwise each series gets a
                    ' freshly chosen model.
                    If BtsL.ForecastUpdate Then Kept = ModelsRead(BtsL.ModelFileName)
                    ' Concurrent because Learn may run on several threads; a later series with the
                    ' same key overwrites the earlier entry.
                    Dim Learned As New Concurrent.ConcurrentDictionary(Of String, XElement)

                    Dim AllSeries As New List(Of TsCls)
                    For Each Node As NodeCls In BtsL.Nodes
                        For Each Ts As TsCls In Node.TsList
                            ' Empty slots in a node's series list are skipped here and take no
                            ' part in learning.
                            If Not IsNothing(Ts) Then AllSeries.Add(Ts)
                        Next
                    Next
                    Dim Learn As Action(Of TsCls) = Sub(Ts As TsCls)
                                                        Dim Key As String = SeriesKey(Ts)
                                                        Dim Model As XElement = Nothing
                                                        If Not IsNothing(Kept) Then Kept.TryGetValue(Key, Model)
                                                        Dim Result As XElement = LearnSeries(BtsL, Ts, Season, Model)
                                                        ' A series with no observations yields no model and
                                                        ' is left out of the model file.
                                                        If Not IsNothing(Result) Then Learned(Key) = Result
                                                    End Sub
                    If BtsL.MultiCore Then
                        Dim Options As New ParallelOptions()
                        ' A core count of 0 or less leaves the degree of parallelism at the
                        ' runtime default.
                        If BtsL.MultiCoreNr > 0 Then Options.MaxDegreeOfParallelism = BtsL.MultiCoreNr
                        Parallel.ForEach(AllSeries, Options, Learn)
                    Else
                        For Each Ts As TsCls In AllSeries
                            Learn(Ts)
                        Next
                    End If

                    ' Reconciliation reads other series' forecasts, so it runs only after every
                    ' series has them; an ID of 0 turns it off.
                    If BtsL.ReconciliationNodeID <> 0 Then Reconcile(BtsL)
                    ' Zeroing comes after reconciliation, so sums and splits that came out
                    ' negative are clipped too.
                    If BtsL.ForecastNegativeValuesMode = eForecastNegativeValuesMode.Zero Then
                        For Each Ts As TsCls In AllSeries
                            If IsNothing(Ts.ForecastValues) Then Continue For
                            For i As Integer = 0 To Ts.ForecastValues.Length - 1
                                If Ts.ForecastValues(i) < 0 Then Ts.ForecastValues(i) = 0
                            Next
                        Next
                    End If
                    ' Reached only when everything above succeeded; an exception skips the write,
                    ' leaving any existing file untouched.
                    ModelsWrite(BtsL, Learned.Values)
                    Succeeded = True
                Catch ex As Exception
                    ' The exception itself is not kept, so callers see only Succeeded set to
                    ' False.
                    Succeeded = False
                End Try
                Response.Succeeded = Succeeded
                Return Response
            End Function

            Private Shared Function SeriesKey(ByVal Ts As TsCls) As String
                ' Node 7 with members {3, 12} gives "7:3,12", and with no member array it gives
                ' "7:".
                Return Ts.NodeID.ToString() & ":" & String.Join(",", If(Ts.EntitiesMember, New Integer() {}))
            End Function

            ''' <summary>Fits and forecasts one series; returns the model as kept in the model file.</summary>
            Private Shared Function LearnSeries(ByVal BtsL As BtsLearningCls, ByVal Ts As TsCls, ByVal Season As Integer, ByVal KeptModel As XElement) As XElement
                Dim Y As Double() = Ts.ObservedValues
                ' Returning Nothing here leaves the series' forecast fields as they were.
                If IsNothing(Y) OrElse Y.Length = 0 Then Return Nothing
                Dim Model As HoltWinters
                If Not IsNothing(KeptModel) Then
                    Dim Kind As HoltWintersKind = CType(CInt(KeptModel.@Kind), HoltWintersKind)
                    Dim KeptSeason As Integer = CInt(KeptModel.@Season)
                    ' A kept model is refit with its own kind, season and weights only if the
                    ' series is long enough for it; otherwise a new model is chosen with the run's
                    ' weights.
                    If HoltWinters.CanFit(Y.Length, Kind, KeptSeason) Then
                        Model = HoltWinters.Fit(Y, Kind, KeptSeason, XmlDbl(KeptModel.@Alpha), XmlDbl(KeptModel.@Beta), XmlDbl(KeptModel.@Gamma))
                    Else
                        Model = HoltWinters.Best(Y, Season, BtsL.HW_alpha, BtsL.HW_beta, BtsL.HW_gamma)
                    End If
                Else
                    Model = HoltWinters.Best(Y, Season, BtsL.HW_alpha, BtsL.HW_beta, BtsL.HW_gamma)
                End If

                Dim Horizon As Integer = BtsL.PeriodsNrForecast
                Ts.ForecastValues = Model.Forecast(Horizon)
                Dim Offsets As Double() = Model.IntervalOffsets(Horizon, BtsL.ConfidencePct)
                Ts.IntervalLowerValues = Offsets
                ' Both bounds start as the same half-widths, and the clone gives each its own
                ' array, so changing one leaves the other intact.
                Ts.IntervalUpperValues = CType(Offsets.Clone(), Double())
                Dim Mae As Double() = Nothing, Mape As Double() = Nothing, Mase As Double() = Nothing
                Model.HorizonErrors(Horizon, Mae, Mape, Mase)
                Ts.MAE = Mae
                Ts.MAPE = Mape
                Ts.MASE = Mase
                ' Averages only the periods whose MASE is a number, and gives NaN if none is;
                ' {1.2, NaN, 0.8} gives 1.0.
                Ts.MASEoverall = If(Mase.Length > 0, Mase.Where(Function(v) Not Double.IsNaN(v)).DefaultIfEmpty(Double.NaN).Average(), Double.NaN)
                Ts.Outliers = New List(Of OutlierType)
                For Each Run As List(Of Integer) In Model.OutlierRuns(OutlierSigmas)
                    ' Each run returned by OutlierRuns becomes one outlier holding its period IDs.
                    Ts.Outliers.Add(New OutlierType With {.EventPeriodIDs = Run})
                Next
                Select Case Model.Kind
                    Case HoltWintersKind.Seasonal : Ts.TStype = TsTypeEnum.SeasonalVariation
                    Case HoltWintersKind.Trend : Ts.TStype = TsTypeEnum.TrendVariation
                    Case Else : Ts.TStype = TsTypeEnum.BaseLevelVariation
                End Select

                ' Weights are written with "R" in the invariant culture, so they parse back to the
                ' same doubles whatever the machine's culture.
                Return New XElement("Series",
                                    New XAttribute("Key", SeriesKey(Ts)),
                                    New XAttribute("Kind", CInt(Model.Kind)),
                                    New XAttribute("Season", Model.Season),
                                    New XAttribute("Alpha", Model.Alpha.ToString("R", System.Globalization.CultureInfo.InvariantCulture)),
                                    New XAttribute("Beta", Model.Beta.ToString("R", System.Globalization.CultureInfo.InvariantCulture)),
                                    New XAttribute("Gamma", Model.Gamma.ToString("R", System.Globalization.CultureInfo.InvariantCulture)))
            End Function

            Private Shared Function XmlDbl(ByVal Text As String) As Double
                Dim Value As Double
                ' Text that fails to parse, including a missing attribute, reads as 0.
                Double.TryParse(Text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, Value)
                Return Value
            End Function

            Private Shared Function ModelsRead(ByVal FileName As String) As Dictionary(Of String, XElement)
                Dim Result As New Dictionary(Of String, XElement)
                ' No file name or no file gives an empty dictionary, so every series is chosen
                ' afresh.
                If String.IsNullOrEmpty(FileName) OrElse Not IO.File.Exists(FileName) Then Return Result
                ' A file that is not well-formed XML is caught below and also yields an empty
                ' dictionary.
                Try
                    For Each Series As XElement In XDocument.Load(FileName).Root.Elements("Series")
                        ' A repeated key keeps the last element read with it.
                        Result(Series.@Key) = Series
                    Next
                Catch ex As Xml.XmlException
                End Try
                Return Result
            End Function

            Private Shared Sub ModelsWrite(ByVal BtsL As BtsLearningCls, ByVal Models As IEnumerable(Of XElement))
                ' Without a file name nothing is written.
                If String.IsNullOrEmpty(BtsL.ModelFileName) Then Exit Sub
                Dim Folder As String = IO.Path.GetDirectoryName(BtsL.ModelFileName)
                If Not String.IsNullOrEmpty(Folder) Then IO.Directory.CreateDirectory(Folder)
                ' Ordinal key order makes the file's order independent of the order in which
                ' parallel learning finished.
                Dim Document As New XDocument(New XElement("BeamModels",
                                                            New XAttribute("Scenario", If(BtsL.ScenarioName, String.Empty)),
                                                            New XAttribute("Created", Date.Now.ToString("s")),
                                                            Models.OrderBy(Function(x) x.@Key, StringComparer.Ordinal)))
                Document.Save(BtsL.ModelFileName)
            End Sub

#Region "Reconciliation"

            ''' <summary>
            ''' Makes parent series agree with the series of their child nodes. TrueBottomUp sums the
            ''' children into every parent, from the deepest nodes up; TrueTopDown splits every
            ''' parent among its children in the children's proportions, from the top down.
            ''' StochasticOptimization keeps the level with the smallest error (the reconciliation
            ''' version, when it is a node) and reconciles from it: sums above it, splits below it.
            ''' </summary>
            Private Shared Sub Reconcile(ByVal BtsL As BtsLearningCls)
                ' Depth 0 comes first, so roots precede their descendants.
                Dim Ordered As List(Of NodeCls) = BtsL.Nodes.OrderBy(Function(n) Depth(n)).ToList()
                Select Case BtsL.GlobalMethod
                    Case BtsGlobalMethodEnum.TrueBottomUp
                        ' Walks from the deepest nodes up, so each parent sums children that were
                        ' already summed.
                        For i As Integer = Ordered.Count - 1 To 0 Step -1
                            SumChildren(Ordered(i), Nothing)
                        Next
                    Case BtsGlobalMethodEnum.TrueTopDown
                        ' Goes top down, so a child is scaled to its parent before it is split
                        ' among its own children.
                        For Each Node As NodeCls In Ordered
                            SplitToChildren(Node)
                        Next
                    Case Else
                        ' The anchor is the node whose iDDvTarget equals the reconciliation ID, or
                        ' failing that, the node with the smallest mean MASE.
                        Dim Anchor As NodeCls = BtsL.Nodes.FirstOrDefault(Function(n) n.iDDvTarget = BtsL.ReconciliationNodeID)
                        If IsNothing(Anchor) Then Anchor = MostAccurate(BtsL.Nodes)
                        If IsNothing(Anchor) Then Exit Sub
                        ' Above the anchor: each ancestor is the sum of its child on the anchor's path.
                        Dim Below As NodeCls = Anchor
                        Dim Above As NodeCls = Anchor.ParentNode
                        While Not IsNothing(Above)
                            ' Only the child group of the node just below is summed, so other
                            ' branches do not enter the ancestor's series.
                            SumChildren(Above, Below.NodeID)
                            Below = Above
                            Above = Above.ParentNode
                        End While
                        ' Below the anchor: split, from the top down.
                        For Each Node As NodeCls In Ordered
                            ' Depth order splits the anchor before its descendants, and nodes
                            ' outside its subtree keep their learned forecasts.
                            If Node Is Anchor OrElse IsBelow(Node, Anchor) Then SplitToChildren(Node)
                        Next
                End Select
            End Sub

            Private Shared Function Depth(ByVal Node As NodeCls) As Integer
                Dim d As Integer = 0
                Dim p As NodeCls = Node.ParentNode
                ' Counting stops at 1000, so a parent chain that loops back still ends.
                While Not IsNothing(p) AndAlso d < 1000
                    d += 1
                    p = p.ParentNode
                End While
                Return d
            End Function

            Private Shared Function IsBelow(ByVal Node As NodeCls, ByVal Anchor As NodeCls) As Boolean
                Dim p As NodeCls = Node.ParentNode
                ' The walk starts at the parent, so a node never counts as below itself; the
                ' caller tests the anchor separately.
                While Not IsNothing(p)
                    If p Is Anchor Then Return True
                    p = p.ParentNode
                End While
                Return False
            End Function

            ''' <summary>The node whose series have the smallest mean MASE.</summary>
            Private Shared Function MostAccurate(ByVal Nodes As List(Of NodeCls)) As NodeCls
                Dim Best As NodeCls = Nothing
                Dim BestError As Double = Double.MaxValue
                For Each Node As NodeCls In Nodes
                    Dim Errors = Node.TsList.Where(Function(t) Not IsNothing(t) AndAlso Not Double.IsNaN(t.MASEoverall)).Select(Function(t) t.MASEoverall).ToList()
                    ' Nodes with no series carrying a numeric MASE are skipped, and on a tie the
                    ' earlier node stays.
                    If Errors.Count = 0 Then Continue For
                    If Errors.Average() < BestError Then
                        BestError = Errors.Average()
                        Best = Node
                    End If
                Next
                ' Returns Nothing when no node has a usable MASE, which ends stochastic
                ' reconciliation.
                Return Best
            End Function

            ''' <summary>Each series of the node becomes the sum of its children (of ChildNodeID, or of the first child node).</summary>
            Private Shared Sub SumChildren(ByVal Node As NodeCls, ByVal ChildNodeID As Integer?)
                For Each Ts As TsCls In Node.TsList
                    ' Series without forecasts or without child series keep their values.
                    If IsNothing(Ts) OrElse IsNothing(Ts.ForecastValues) OrElse Ts.ChildTS.Count = 0 Then Continue For
                    Dim Children As List(Of TsCls) = Nothing
                    If ChildNodeID.HasValue Then
                        If Not Ts.ChildTS.TryGetValue(ChildNodeID.Value, Children) Then Continue For
                    Else
                        ' Without an ID, the first entry in ChildTS's enumeration order is used.
                        Children = Ts.ChildTS.Values.First()
                    End If
                    Dim Sum(Ts.ForecastValues.Length - 1) As Double
                    Dim Any As Boolean = False
                    For Each Child As TsCls In Children
                        If IsNothing(Child.ForecastValues) Then Continue For
                        Any = True
                        ' A child shorter than the parent adds only to its own periods. For a
                        ' parent of 3 periods, children {1, 2, 3} and {4, 5} give {5, 7, 3}.
                        For i As Integer = 0 To Math.Min(Sum.Length, Child.ForecastValues.Length) - 1
                            Sum(i) += Child.ForecastValues(i)
                        Next
                    Next
                    ' If no child has forecasts, the parent keeps its own.
                    If Any Then Ts.ForecastValues = Sum
                Next
            End Sub

            ''' <summary>Scales the children of each series of the node so that they add up to it.</summary>
            Private Shared Sub SplitToChildren(ByVal Node As NodeCls)
                For Each Ts As TsCls In Node.TsList
                    If IsNothing(Ts) OrElse IsNothing(Ts.ForecastValues) Then Continue For
                    For Each Children As List(Of TsCls) In Ts.ChildTS.Values
                        Dim Valid As List(Of TsCls) = Children.Where(Function(c) Not IsNothing(c.ForecastValues)).ToList()
                        If Valid.Count = 0 Then Continue For
                        ' Each child group is scaled separately to the same parent series.
                        For i As Integer = 0 To Ts.ForecastValues.Length - 1
                            Dim Total As Double = 0
                            For Each Child As TsCls In Valid
                                If i < Child.ForecastValues.Length Then Total += Child.ForecastValues(i)
                            Next
                            For Each Child As TsCls In Valid
                                If i >= Child.ForecastValues.Length Then Continue For
                                If Total <> 0 Then
                                    ' Proportional split: a parent of 10 with children 2 and 3
                                    ' (total 5) gives 4 and 6.
                                    Child.ForecastValues(i) = Child.ForecastValues(i) * Ts.ForecastValues(i) / Total
                                Else
                                    ' When the children sum to 0, the parent is shared evenly, so
                                    ' 9 among three children gives 3 each.
                                    Child.ForecastValues(i) = Ts.ForecastValues(i) / Valid.Count
                                End If
                            Next
                        Next
                    Next
                Next
            End Sub

#End Region

        End Class

    End Class

End Namespace
