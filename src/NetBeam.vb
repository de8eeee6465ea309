' Runs the Beam forecasting and clustering jobs against the loaded database and writes their
' results back into cubes, entities and result files. ExecLayoutToBeam orders the target cube's
' versions so parents come before children, narrows the time selection to history plus horizon,
' and, for each version, walks every combination of selected page members through
' ExecLayoutToBeamDo and ExecLayoutToBeamDoDo to collect series into one shared BtsLearningCls.
' After learning succeeds, ExecLayoutToBeamWrite writes forecasts and outputs, and
' ResultsPredictiveSet builds the workbook, text and chart. ExecLayoutToCluster prepares the
' destination entity's members, then runs the same member walk through ExecLayoutToClusterDo and
' ExecLayoutToClusterDoDo, which cluster each layout's rows and rewrite the source-to-destination
' relation. Both paths share the session object oStm, whose layout, selection stack and screen
' entities each step rewrites, so the Push/Pop pairs and the order of calls matter.
Imports BoardSharedStructures
Imports BeamTSL.BtsLearning
Imports BoardUtilities
Imports TYPES_DB
Imports COMMON_TYPES_D
Imports COMMON_TYPES_NET
Imports COMMON_GEN
Imports NetInterface
Imports TYPES_Layout
Imports ModBlk
Imports BEng_DB
Imports THREADS
Imports BeamClustering
Imports System.IO
Imports System.Threading
Imports FarPoint.Win.Spread
Imports FarPoint.Win.Chart
Imports System.Drawing
Imports System.Text

Public Module NetBeam

    ''' <summary>
    ''' Appends one "label:&lt;tab&gt;value" line, the format used for the per-node lines of the
    ''' results text.
    ''' </summary>
    Private Sub StringBuilderNewLine(SB As StringBuilder, s1 As String, s2 As String)
        SB.Append(s1 & ":" & vbTab & s2).AppendLine()
    End Sub

    ''' <summary>
    ''' Appends the text as its own line with no label separator.
    ''' </summary>
    Private Sub StringBuilderNewLine(SB As StringBuilder, s1 As String)
        SB.Append(s1).AppendLine()
    End Sub

    ''' <summary>
    ''' Writes a short header (name, run time and an optional labeling warning) to
    ''' "&lt;database&gt;\Beam\Clustering\&lt;name&gt;.results". It returns the text written, or the
    ''' exception message if anything fails, so the caller never receives an exception from here.
    ''' </summary>
    Private Function ResultsClusteringSet(oStm As oStmType, BeamClustering As BeamClusteringModel, LabelingFailed As Boolean) As String
        Try
            ' The clustering name passes through FileNameGetValidChars before it becomes part of
            ' the path. The extension is added only after cleaning, because
            ' ResultsClusteringFilesClean appends ".results" itself.
            Dim FileName As String = oStm.oDtb.pathDTB & "\Beam\Clustering\" & FileNameGetValidChars(BeamClustering.Name)
            ' Deletes the previous results file first, so the log call below starts a new file and
            ' does not add to an old one.
            ResultsClusteringFilesClean(FileName)
            FileName = FileName & ".results"

            Dim SB As New StringBuilder

            Dim s As String = "Clustering Name: " & BeamClustering.Name & vbTab & vbTab & "[Last Run: " &
                    Date.Now.ToShortDateString() & " " & Date.Now.ToShortTimeString() & "]"
            If LabelingFailed Then s &= vbNewLine & "Warning: Labeling Failed"

            StringBuilderNewLine(SB, s)

            BoardAsyncLogger.Log(FileName, SB.ToString(), False)

            Return SB.ToString()
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds the predictive results: a text summary returned to the caller and logged to
    ''' ResultFileName.results, a workbook ResultFileName.xls with one summary sheet plus one sheet
    ''' per node, and a bubble chart image ResultFileName.bmp. It must run after
    ''' ExecLayoutToBeamWrite has filled the node totals. Any exception in the main block returns
    ''' its message in place of the summary.
    ''' </summary>
    Private Function ResultsPredictiveSet(oStm As oStmType, BtsL As BtsLearningCls) As String
        Try
            ' Passes False so the learned model's .xml file is kept. Only the .results, .xls and
            ' .bmp outputs of the previous run are removed.
            ResultsPredictiveFilesClean(BtsL.ResultFileName, False)

            Dim SB As New StringBuilder
            Dim Exc As New FpSpread()
            Dim Sheet0 As SheetView = New SheetView()

            Exc.Sheets.Add(Sheet0)
            Exc.ActiveSheet = Sheet0

            ' The workbook starts from a template stored as a manifest resource in the running
            ' assembly. The template is first copied to disk under the final .xls name, then
            ' opened, filled and saved back over the same path.
            Dim TemplateFullPath As String = BtsL.ResultFileName & ".xls"
            Using ExcelTemplate As Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("BEng.BeamPredictiveTemplate.xls")
                Dim ExcData(CType(ExcelTemplate.Length, Integer)) As Byte
                ExcelTemplate.Read(ExcData, 0, ExcData.Length)
                File.WriteAllBytes(TemplateFullPath, ExcData)
            End Using
            ' Loads the template's first sheet into Sheet0. The later per-node sheets are clones
            ' of this sheet and inherit its layout.
            Exc.ActiveSheet.OpenExcel(TemplateFullPath, 0)
            Exc.ActiveSheet.ClearRange(10, 3, 4, 3, True)

            ' Each summary value goes both into the text builder and into rows 0 to 4 of Sheet0. A
            ' change to one list usually needs the same change in the other.
            StringBuilderNewLine(SB, "Scenario Name: " & vbTab & vbTab & BtsL.ScenarioName)
            StringBuilderNewLine(SB, "Last Run: " & vbTab & vbTab & Date.Now.ToShortDateString() & " " & Date.Now.ToShortTimeString())
            StringBuilderNewLine(SB, "Elapsed Time: " & vbTab & vbTab & TimeToStringFromBegin(oStm.TimerBegin))
            ' IDcounterTS holds the id of the last series created. When ids start at 0, a counter
            ' of 41 means 42 series, which is why one is added here and in the sheet row below.
            StringBuilderNewLine(SB, "TimeSeries Processed: " & vbTab & (BtsL.IDcounterTS + 1).ToString("#,0"))
            StringBuilderNewLine(SB, "Confidence %:" & vbTab & vbTab & BtsL.ConfidencePct.ToString())
            StringBuilderNewLine(SB, "-------------")

            Dim rRaw As Integer = 0
            Sheet0.SetValue(rRaw, 0, "Scenario")
            Sheet0.SetValue(rRaw, 1, BtsL.ScenarioName)
            rRaw += 1
            Sheet0.SetValue(rRaw, 0, "Last Run")
            Sheet0.SetValue(rRaw, 1, Date.Now.ToShortDateString() & " " & Date.Now.ToShortTimeString())
            rRaw += 1
            Sheet0.SetValue(rRaw, 0, "Elapsed Time")
            Sheet0.SetValue(rRaw, 1, TimeToStringFromBegin(oStm.TimerBegin))
            rRaw += 1
            Sheet0.SetValue(rRaw, 0, "TimeSeries Processed")
            Sheet0.SetValue(rRaw, 1, (BtsL.IDcounterTS + 1))
            rRaw += 1
            Sheet0.SetValue(rRaw, 0, "Confidence %")
            Sheet0.SetValue(rRaw, 1, BtsL.ConfidencePct)
            rRaw += 1
            ' Counts the nodes written. The Int16 type limits the count to 32767 nodes.
            Dim nodeCounter As Int16 = -1
            For Each oNode As NodeCls In BtsL.Nodes
                ' Derives the weighted node figures from the totals that ExecLayoutToBeamWrite
                ' accumulated. A zero denominator leaves the previous value in place. Example:
                ' TotalAbsValueOutliers 50 and TotalAbsValueObserved 400 give an incidence of 50 /
                ' 400 * 100 = 12.5.
                If oNode.TotalValueAbsForecast <> 0 Then
                    oNode.WeightedMASEoverall = oNode.TotalAbsMASEoverall / oNode.TotalValueAbsForecast
                End If

                If oNode.TotalAbsValueObserved <> 0 Then
                    oNode.WeightedOutliersIncidencePct = oNode.TotalAbsValueOutliers / oNode.TotalAbsValueObserved * 100
                End If

                nodeCounter += CType(1, Int16)
                rRaw = 0

                ' Each node sheet is a deep copy of the filled template sheet with its charts
                ' removed. Only the template sheet keeps the bubble chart that is rendered later.
                ' rRaw is reset so every node sheet starts writing at row 0.
                Dim NodeSheet1 As SheetView = BoardUtilities.Cloner.Clone(Exc.Sheets(0))

                NodeSheet1.Charts.Clear()
                NodeSheet1.SheetName = oNode.NodeName
                Exc.Sheets.Add(NodeSheet1)

                Exc.ActiveSheet = NodeSheet1

                StringBuilderNewLine(SB, "Node Name", oNode.NodeName)
                NodeSheet1.SetValue(rRaw, 0, "Node Name")
                NodeSheet1.SetValue(rRaw, 1, oNode.NodeName)
                rRaw += 1
                NodeSheet1.SetValue(rRaw, 0, "Confidence %")
                NodeSheet1.SetValue(rRaw, 1, BtsL.ConfidencePct)
                rRaw += 1
                StringBuilderNewLine(SB, "Granularity", oNode.Granularity.ToString())
                NodeSheet1.SetValue(rRaw, 0, "Granularity")
                NodeSheet1.SetValue(rRaw, 1, oNode.Granularity)
                rRaw += 1

                ' Outputs not enabled in EnabledOutputs are left out of both the sheet and the
                ' text. The node sheet therefore has a variable number of rows, and rRaw tracks
                ' the next free row.
                If BtsL.EnabledOutputs.Contains(BeamWriteToEnum.MASEoverall) Then
                    Dim MyNumberCellType1 As New FarPoint.Win.Spread.CellType.NumberCellType()
                    MyNumberCellType1.DecimalPlaces = 3
                    NodeSheet1.Cells(rRaw, 1).CellType = MyNumberCellType1
                    ' NaN or infinity in the weighted MASE is replaced with -1 before writing, so
                    ' the sheet and text show a sentinel and not a non-numeric value.
                    BeamCheckValue(oNode.WeightedMASEoverall, -1)
                    StringBuilderNewLine(SB, "WeightedMASEoverall", oNode.WeightedMASEoverall.ToString())
                    NodeSheet1.SetValue(rRaw, 0, "WeightedMASEoverall")
                    NodeSheet1.SetValue(rRaw, 1, oNode.WeightedMASEoverall)
                    rRaw += 1
                End If

                StringBuilderNewLine(SB, "-------------")

                NodeSheet1.SetValue(rRaw, 0, "TotalAbsValueObserved")
                NodeSheet1.SetValue(rRaw, 1, oNode.TotalAbsValueObserved)
                rRaw += 1
                NodeSheet1.SetValue(rRaw, 0, "TotalValueAbsForecast")
                NodeSheet1.SetValue(rRaw, 1, oNode.TotalValueAbsForecast)
                rRaw += 1
                NodeSheet1.SetValue(rRaw, 0, "ConfidenceArea %")
                ' ConfidenceArea is 100 minus the share of Total01 in the absolute forecast.
                ' Example: Total01 30 over a forecast total of 200 gives 100 - 15 = 85. The same
                ' value is the Y of the red-dot chart series.
                NodeSheet1.SetValue(rRaw, 1, 100 - (oNode.Total01 * 100 / oNode.TotalValueAbsForecast))
                rRaw += 1
                NodeSheet1.SetValue(rRaw, 0, "TotalValueAbsSmooth %")
                NodeSheet1.SetValue(rRaw, 1, oNode.SmoothPct * 100 / oNode.TotalValueAbsForecast)
                rRaw += 1

                If BtsL.EnabledOutputs.Contains(BeamWriteToEnum.OutliersAndOLSbounds) Then
                    NodeSheet1.SetValue(rRaw, 0, "TotalAbsValueOutliers")
                    NodeSheet1.SetValue(rRaw, 1, oNode.TotalAbsValueOutliers)
                    rRaw += 1
                    NodeSheet1.SetValue(rRaw, 0, "WeightedOutliersIncidence %")
                    NodeSheet1.SetValue(rRaw, 1, oNode.WeightedOutliersIncidencePct)
                    rRaw += 1
                End If

                ' Leaves one blank row before the covariate usage list. Each covariate key is a
                ' layout block index, and the row label shows that block's hdn text.
                rRaw += 1
                For Each pp As Integer In oNode.CovariateUsage.Keys
                    NodeSheet1.SetValue(rRaw, 0, String.Format("Covariate Usage{{{0}}}", oStm.oLay.Block(pp).hdn))
                    Dim MyNumberCellType2 As New FarPoint.Win.Spread.CellType.NumberCellType()
                    MyNumberCellType2.DecimalPlaces = 3
                    NodeSheet1.Cells(rRaw, 1).CellType = MyNumberCellType2
                    NodeSheet1.SetValue(rRaw, 1, oNode.CovariateUsage(CType(pp, Short)))
                    rRaw += 1
                Next

            Next

            ' Makes the summary sheet active again before the chart and the save. Opening the
            ' saved workbook then shows Sheet0 and not the last node sheet.
            Exc.ActiveSheet = Sheet0
            Try
                ' Logs the collected text. This call is inside the inner Try, so a failure here or
                ' in the chart code never stops the workbook save in Finally.
                BoardUtilities.BoardAsyncLogger.Log(BtsL.ResultFileName & ".results", SB.ToString(), False)

                Dim NodesRadius As New Dictionary(Of Int32, Double)
                Dim BubbleSizeRif As Double

                ' The chart taken here belongs to the template sheet. Its pixel size is fixed so
                ' that the rendered bitmap always has the same dimensions.
                Dim oSpreadChart As SpreadChart = Exc.Sheets(0).Charts(0)
                oSpreadChart.Height = 446
                oSpreadChart.Width = 621

                ' Fills the chart series from the node figures computed above. It must run after
                ' the node loop, because the loop sets WeightedMASEoverall.
                ResultsPredictiveSetChartCreateMain(Exc, BtsL, NodesRadius, BubbleSizeRif)
                Dim ImageFull As Image = CType(Exc.Sheets(0).Charts(0), SpreadChart).RenderImage()
                ImageFull.Save((BtsL.ResultFileName & ".bmp").Replace("\"c, Path.DirectorySeparatorChar))

            Catch ex As Exception

            Finally
                ' The workbook is saved in Finally with its own Try. The .xls is therefore written
                ' even when logging or chart rendering throws, and a save failure does not hide
                ' the text summary returned below.
                Try
                    Exc.ActiveSheet = Sheet0
                    Exc.SaveExcel(BtsL.ResultFileName & ".xls")
                Catch ex As Exception

                End Try
            End Try

            Return SB.ToString()
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the template chart as a bubble chart with one bubble per node. X is the weighted
    ''' MASE, Y is the smooth percentage, and the bubble area is the node's series count
    ''' (Granularity). When OLS bounds are enabled, a second series of small, equal-sized bubbles
    ''' marks each node's ConfidenceArea percentage at the same X. NodesRadius and BubbleSizeRif are
    ''' returned ByRef.
    ''' </summary>
    Private Sub ResultsPredictiveSetChartCreateMain(Exc As FpSpread, BtsL As BtsLearningCls, ByRef NodesRadius As Dictionary(Of Int32, Double), ByRef BubbleSizeRif As Double)
        Dim MyModel As ChartModel = Exc.Sheets(0).Charts(0).Model
        Dim MyPlotArea As XYPlotArea = MyModel.PlotAreas(0)
        MyPlotArea.Series.Clear()

        ' With OLS bounds the axis title has two lines, so the plot area is a little shorter (0.75
        ' against 0.765 of the chart height) to leave room for it.
        If BtsL.EnabledOutputs.Contains(BeamWriteToEnum.OLSbounds) Then
            MyPlotArea.Location = New System.Drawing.PointF(0.12, 0.09)
            MyPlotArea.Size = New System.Drawing.SizeF(0.76, 0.75)
        Else
            MyPlotArea.Location = New System.Drawing.PointF(0.12, 0.09)
            MyPlotArea.Size = New System.Drawing.SizeF(0.76, 0.765)
        End If

        Dim LabelAreaTitle As LabelArea = MyModel.LabelAreas(0)
        LabelAreaTitle.Text = "Scenario: " & BtsL.ScenarioName
        LabelAreaTitle.Location = New System.Drawing.PointF(0.5, 0.02)

        MyPlotArea.XAxes(0).Location = AxisLocation.Far
        MyPlotArea.YAxes(0).Location = AxisLocation.Near
        ' The Y axis has a fixed range of 50 to 110 and does not scale automatically, so nodes
        ' whose percentages fall outside that band are drawn off the visible area.
        MyPlotArea.YAxes(0).AutoMaximum = False
        MyPlotArea.YAxes(0).AutoMinimum = False
        MyPlotArea.YAxes(0).Maximum = 110
        MyPlotArea.YAxes(0).Minimum = 50
        If BtsL.EnabledOutputs.Contains(BeamWriteToEnum.OLSbounds) Then
            MyPlotArea.XAxes(0).Title = "X=MASE Overall        Radius=Granularity" & vbCrLf & "          RedDot=ConfidenceArea% "
        Else
            MyPlotArea.XAxes(0).Title = "X=MASE Overall             Radius=Granularity"
        End If

        ' SizeRepresentsArea makes the bubble area, not the radius, grow in proportion to
        ' Granularity. Only the size value is shown as the label.
        Dim Serie As New XYBubbleSeries With {.SizeRepresentsArea = True, .BubbleSize = 0.2}
        Serie.LabelVisible = True
        Serie.LabelContainsSeriesName = False
        Serie.LabelContainsXValue = False
        Serie.LabelContainsYValue = False
        Serie.LabelContainsSizeValue = True
        For Each oNode In BtsL.Nodes
            Serie.XValues.Add(oNode.WeightedMASEoverall)
            ' Y is SmoothPct as a percentage of the node's absolute forecast total. Example:
            ' SmoothPct 180 over a forecast total of 200 gives 90.
            Serie.YValues.Add(oNode.SmoothPct * 100 / oNode.TotalValueAbsForecast)
            Serie.SizeValues.Add(CType(oNode.Granularity, Double))
            NodesRadius(oNode.NodeID) = Serie.SizeValues(Serie.SizeValues.Count - 1)
        Next
        MyPlotArea.Series.Add(Serie)
        BubbleSizeRif = Serie.BubbleSize


        ' The second series uses a constant size of 10 and labels only the Y value with one
        ' decimal, giving small dots that show ConfidenceArea for each node.
        If BtsL.EnabledOutputs.Contains(BeamWriteToEnum.OLSbounds) Then
            Dim Serie2 As New XYBubbleSeries With {.BubbleSize = 0.025, .SizeRepresentsArea = True}
            Serie2.LabelVisible = True
            Serie2.LabelContainsSeriesName = False
            Serie2.LabelContainsXValue = False
            Serie2.LabelContainsYValue = True
            Serie2.LabelContainsSizeValue = False
            Dim MyFormatter As New FarPoint.Win.Spread.Model.GeneralFormatter
            MyFormatter.SetFormatString("0.0", False)
            Serie2.LabelFormatter = MyFormatter
            For Each oNode In BtsL.Nodes
                Serie2.XValues.Add(oNode.WeightedMASEoverall)
                Serie2.YValues.Add(100 - (oNode.Total01 * 100 / oNode.TotalValueAbsForecast))
                Serie2.SizeValues.Add(10)
                NodesRadius(oNode.NodeID) = Serie2.SizeValues(Serie2.SizeValues.Count - 1)
            Next
            MyPlotArea.Series.Add(Serie2)
        End If

    End Sub

    ''' <summary>
    ''' Completes and normalises the series of one node for a single output type, then hands the
    ''' whole series list to JOB02WriteBeam for the target cube version oDDvTGT. A series without
    ''' forecasts gets one from StatsARXgetForecast first, so every later case can rely on
    ''' ForecastValues. ExecLayoutToBeam calls this with Forecasts for every node before any other
    ''' output type, so TotalAbsForecast is already set when the interval defaults below divide it.
    ''' </summary>
    Private Sub ExecLayoutToBeamWrite(oStm As oStmType, Node As NodeCls, oDDvTGT As DDvType, WriteTo As BeamOutputType, Optional HereMergeObservedValues As Boolean = False)

        For Each Ts In Node.TsList
            ' Forecasting here uses the observed values alone (no covariates, Nothing as the last
            ' argument). PositiveValues is on when ForecastNegativeValuesMode is 1.
            If IsNothing(Ts.ForecastValues) Then
                Dim bsfp As New BlockStatisticalFunctionProperties()
                bsfp.TimeEntityIdx = oDDvTGT.time
                bsfp.PositiveValues = (oStm.BtsL.ForecastNegativeValuesMode = 1)
                bsfp.ConfidencePct = oStm.BtsL.ConfidencePct

                Ts.ForecastValues = StatsARXgetForecast(Ts.ObservedValues, bsfp, oStm.BtsL.PeriodsNrForecast, False, Nothing)

            End If

            If Not IsNothing(Ts.ForecastValues) Then
                ' Series for which no forecast could be produced are not normalised, but they are
                ' still passed to JOB02WriteBeam below.
                Select Case WriteTo
                    Case BeamOutputType.Forecasts
                        ' A non-zero TotalAbsObserved means this series was already totalled, so a
                        ' repeated Forecasts call adds nothing to the node totals. Example:
                        ' observed values 3, -2 and 5 give 10, added once to
                        ' Node.TotalAbsValueObserved.
                        If Ts.TotalAbsObserved <> 0 Then Continue For
                        For Each dbl In Ts.ObservedValues
                            Ts.TotalAbsObserved += Math.Abs(dbl)
                        Next
                        BeamCheckValue(Ts.TotalAbsObserved, 1)
                        Ts.Node.TotalAbsValueObserved += Ts.TotalAbsObserved
                        ' If the forecast array is missing, BeamCheckSerie creates a zero array of
                        ' PeriodsNrForecast entries and returns False. The forecast total then
                        ' stays 0.
                        If BeamCheckSerie(Ts.ForecastValues, oStm.BtsL.PeriodsNrForecast, 0) Then
                            For Each dbl In Ts.ForecastValues
                                Ts.TotalAbsForecast += Math.Abs(dbl)
                            Next
                        End If
                        BeamCheckValue(Ts.TotalAbsForecast, 1)
                        Ts.Node.TotalValueAbsForecast += Ts.TotalAbsForecast
                    Case BeamOutputType.MASEoverall
                        ' A NaN or infinite overall MASE becomes 1. A missing per-period MASE
                        ' array is created with every entry set to 100, while an existing one has
                        ' each bad entry replaced by 1.
                        BeamCheckValue(Ts.MASEoverall, 1)
                        If BeamCheckSerie(Ts.MASE, oStm.BtsL.PeriodsNrForecast, 100) Then
                            For ii As Integer = 0 To oStm.BtsL.PeriodsNrForecast - 1
                                BeamCheckValue(Ts.MASE(ii), 1)
                            Next
                        End If
                    Case BeamOutputType.Statistic01999
                        ' A missing lower-interval array is filled with half the average absolute
                        ' forecast per period. Example: TotalAbsForecast 120 over 12 periods gives
                        ' 120 / 12 / 2 = 5.
                        If BeamCheckSerie(Ts.IntervalLowerValues, oStm.BtsL.PeriodsNrForecast, Ts.TotalAbsForecast / oStm.BtsL.PeriodsNrForecast / 2) Then
                            For ii As Integer = 0 To oStm.BtsL.PeriodsNrForecast - 1
                                BeamCheckValue(Ts.IntervalLowerValues(ii), 0)
                                ' In positive-values mode, negative lower bounds are raised to 0.
                                ' Math.Max with 0 makes any negative value exactly 0.
                                If oStm.BtsL.ForecastNegativeValuesMode = 1 AndAlso Ts.IntervalLowerValues(ii) < 0 Then
                                    Ts.IntervalLowerValues(ii) = Math.Max(Ts.IntervalLowerValues(ii), 0)
                                End If
                            Next
                        End If
                    Case BeamOutputType.OutliersOLSbounds
                        If BeamCheckSerie(Ts.IntervalUpperValues, oStm.BtsL.PeriodsNrForecast, Ts.TotalAbsForecast / oStm.BtsL.PeriodsNrForecast / 2) Then
                            For ii As Integer = 0 To oStm.BtsL.PeriodsNrForecast - 1
                                BeamCheckValue(Ts.IntervalUpperValues(ii), 0)
                            Next
                        End If
                End Select
            End If
        Next

        ' Writes every series of the node, including series skipped by the normalisation above,
        ' using the node's entity list to place values in the target cube.
        JOB02WriteBeam(oStm, oDDvTGT, Node.Entities, Node.TsList, WriteTo, HereMergeObservedValues)
    End Sub

    ''' <summary>
    ''' Links the series of each node to the series of its parent node. The first node (NodeID 1)
    ''' and nodes without a parent are skipped. Every parent series is tested against every child
    ''' series, so the work grows with the product of the two series counts.
    ''' </summary>
    Private Sub SetTsParentChild(BtsL As BtsLearningCls)
        For Each Node As NodeCls In BtsL.Nodes
            If IsNothing(Node.ParentNode) OrElse Node.NodeID = 1 Then Continue For
            Dim ParentNode As NodeCls = Node.ParentNode
            For Each parentTs In ParentNode.TsList
                For Each childTs In Node.TsList
                    If IsNothing(childTs) Then Continue For
                    SetTsParentChildDo(parentTs, childTs)
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Makes CNts a child of PNts when, for every entity of the parent node, the child node has the
    ''' same entity with the same member. The scan stops as soon as a shared entity has different
    ''' members. Example: parent entities [A] with member [5] and child entities [A, B] with members
    ''' [5, 9] match once, which equals the parent count of 1, so they are linked; child members [6,
    ''' 9] stop the scan and no link is made.
    ''' </summary>
    Private Sub SetTsParentChildDo(PNts As TsCls, CNts As TsCls)
        Dim PNEntities As List(Of Integer) = PNts.Node.Entities
        Dim CNEntities As List(Of Integer) = CNts.Node.Entities

        Dim PNMbr As Integer() = PNts.EntitiesMember
        Dim CNMbr As Integer() = CNts.EntitiesMember

        Dim PNEntitiesCount As Int16 = CType(PNts.Node.Entities.Count, Int16)
        Dim CNEntitiesCount As Int16 = CType(CNts.Node.Entities.Count, Int16)

        Dim NumberOfCommonEntities As Int16 = 0

        ' EntitiesMember is indexed by the same position as the node's Entities list. Both lists
        ' must stay in that parallel order.
        For iEntityP As Int16 = 0 To PNEntitiesCount - 1
            Dim IamInCommonGoAhead As Boolean = False
            For iEntityC As Int16 = 0 To CNEntitiesCount - 1
                If PNEntities.Item(iEntityP) = CNEntities.Item(iEntityC) Then
                    If PNMbr(iEntityP) = CNMbr(iEntityC) Then
                        NumberOfCommonEntities += 1
                    Else
                        IamInCommonGoAhead = True
                        Exit For
                    End If
                End If
            Next
            If IamInCommonGoAhead Then Exit For
        Next

        ' Children are grouped in PNts.ChildTS by child NodeID, with one list per child node.
        If NumberOfCommonEntities = PNEntitiesCount Then
            CNts.ParentTS = PNts
            CNts.ParentTSID = PNts.TSID
            If Not PNts.ChildTS.ContainsKey(CNts.NodeID) Then PNts.ChildTS.Add(CNts.NodeID, New List(Of TsCls))
            PNts.ChildTS.Item(CNts.NodeID).Add(CNts)
        End If
    End Sub

    ''' <summary>
    ''' Runs the learning step on BtsL and reports only whether it succeeded.
    ''' </summary>
    Public Function BeamGetResponse(BtsL As BtsLearningCls) As Boolean
        Dim brsp As ActionResponse = BeamTSE.BtsLearningClass.BtsLearningGetObject(BtsL)
        Return brsp.Succeeded
    End Function

    ''' <summary>
    ''' Builds the Beam forecasting scenario for the target cube and runs it. The steps are: check
    ''' the cube versions, order them parents first, fix the history and horizon windows, create one
    ''' node per version and fill it with series, run learning, then write forecasts and outputs and
    ''' produce the result files. It returns an empty response when no target cube is set, Nothing
    ''' when the versions cannot be ordered, and a response with changed-data information after a
    ''' successful run. If learning does not succeed, the function reaches its end with no Return
    ''' and so returns Nothing.
    ''' </summary>
    Public Function ExecLayoutToBeam(oStm As oStmType, Request As ClientRequestWithFilters, BeamScenario As BeamScenarioModel, BeamForecastOnly As Boolean) As ActionResponse
        Dim OK As New ActionResponse()
        If BeamScenario.TargetCubeIdx = 0 Then

            Return OK
        End If

        MkFolder(oStm.oDtb.pathDTB & "\" & "Beam", False)
        ' Clears the running-job flag and sets LayMax and LayCur to 1 before the layout calls
        ' below, which work on a single layout.
        oStm.SessionDTB.oJob.JOBrunning = False
        oStm.LayMax = 1
        oStm.LayCur = 1

        Dim BeamScenarioOVERWRITE As Boolean = False
        Dim BeamForecastOnlyForecasts As Boolean = False

        Dim ConfidencePct As Int16 = 90

        Dim BeamNegativeOverYearMode As Byte

        Dim HorizonPeriods As Integer
        With BeamScenario
            BeamScenarioOVERWRITE = .IgnoreLastPeriod
            BeamForecastOnlyForecasts = BeamForecastOnly
            ConfidencePct = CType(.Confidence, Int16)
            ' PositiveValues becomes 1 for True and 0 for False: VB converts True to -1, which the
            ' negation turns into 1 before the Byte conversion.
            BeamNegativeOverYearMode = CType(-CType(.PositiveValues, Int16), Byte)

            HorizonPeriods = .Horizon
        End With

        Dim BtsGlobalMethod As BeamTSL.BtsLearning.BtsGlobalMethodEnum

        ' Global methods outside the three listed cases leave BtsGlobalMethod at the default value
        ' of its enum.
        Select Case BeamScenario.GlobalMethod
            Case BeamGlobalMethod.StochasticOptimization
                BtsGlobalMethod = BeamTSL.BtsLearning.BtsGlobalMethodEnum.StochasticOptimization
            Case BeamGlobalMethod.TrueBottomUp
                BtsGlobalMethod = BeamTSL.BtsLearning.BtsGlobalMethodEnum.TrueBottomUp
            Case BeamGlobalMethod.TrueTopDown
                BtsGlobalMethod = BeamTSL.BtsLearning.BtsGlobalMethodEnum.TrueTopDown
        End Select

        ' Any dimension of any target cube version flagged isj stops the run with an exception
        ' before any state is changed.
        For Each DDvdd As DDvType In oStm.oDtb.HDDv(BeamScenario.TargetCubeIdx)
            For iDim As Int16 = 1 To DDvdd.Dims.nrd
                If DDvdd.Dims.isj(iDim) Then Throw New BoardServerException("Target Cube Sparsity Not Allowed")
            Next
        Next

        ' TimeMin is the time entity of the first version. Among versions with that time,
        ' iDDvRefEnd starts as the first one found with the fewest dimensions.
        Dim TimeMin As Int16 = oStm.oDtb.HDDv(BeamScenario.TargetCubeIdx)(0).time
        Dim NrdMin As Int16 = Int16.MaxValue
        Dim iDDvRefEnd As Int16 = 0
        Dim iDDvRefIda2EndReplacement As New Dictionary(Of Int16, Int16)
        For Each DDvdd As DDvType In oStm.oDtb.HDDv(BeamScenario.TargetCubeIdx)
            If DDvdd.time = TimeMin AndAlso DDvdd.Dims.nrd < NrdMin Then
                NrdMin = DDvdd.Dims.nrd
                iDDvRefEnd = DDvdd.iDDv
            End If
        Next

        ' For each version at TimeMin, records as its parent the first other version at TimeMin
        ' that has exactly one dimension fewer and whose dimensions all occur in it. Example: a
        ' version on (Time, A, B) maps to one on (Time, A), but not to one on (Time, C).
        For Each DDvdd As DDvType In oStm.oDtb.HDDv(BeamScenario.TargetCubeIdx)
            If DDvdd.time = TimeMin Then
                For Each DDvPar As DDvType In oStm.oDtb.HDDv(BeamScenario.TargetCubeIdx)
                    If DDvPar.time = TimeMin AndAlso DDvdd.Dims.nrd - DDvPar.Dims.nrd = 1 Then

                        Dim bln As Boolean = True


                        For mm As Int16 = 1 To DDvPar.Dims.nrd
                            Dim blnFound As Boolean = False
                            For pp As Int16 = 1 To DDvdd.Dims.nrd
                                If DDvdd.Dims.DDe(pp) = DDvPar.Dims.DDe(mm) Then
                                    blnFound = True
                                    Exit For
                                End If
                            Next
                            If Not blnFound Then
                                bln = False
                                Exit For
                            End If
                        Next

                        ' The first parent found is kept, so a version never has its mapping
                        ' replaced by a later candidate.
                        If bln AndAlso Not iDDvRefIda2EndReplacement.ContainsKey(DDvdd.iDDv) Then iDDvRefIda2EndReplacement(DDvdd.iDDv) = DDvPar.iDDv

                    End If
                Next

            End If
        Next

        ' Picks the root version (most dimensions, larger SizeLOG on a tie) and the tail version
        ' (fewest dimensions, smaller SizeLOG on a tie). Both store the .ver value, which is later
        ' used as ReconciliationNodeID when the scenario asks for -2 or -1.
        Dim RootRootSizeLog As Double = 0
        Dim TailTailSizeLog As Double = Double.MaxValue
        Dim RootRootNrd As Int16 = 0
        Dim TailTailNrd As Int16 = Int16.MaxValue
        Dim iDDvRoot As Int16
        Dim iDDvTail As Int16
        For Each DDvRT As DDvType In oStm.oDtb.HDDv(BeamScenario.TargetCubeIdx)
            If DDvRT.Dims.nrd = RootRootNrd Then
                If DDvRT.SizeLOG > RootRootSizeLog Then RootRootSizeLog = DDvRT.SizeLOG : iDDvRoot = DDvRT.ver
            ElseIf DDvRT.Dims.nrd > RootRootNrd Then
                RootRootNrd = DDvRT.Dims.nrd
                RootRootSizeLog = DDvRT.SizeLOG
                iDDvRoot = DDvRT.ver
            End If
            If DDvRT.Dims.nrd = TailTailNrd Then
                If DDvRT.SizeLOG < TailTailSizeLog Then TailTailSizeLog = DDvRT.SizeLOG : iDDvTail = DDvRT.ver
            ElseIf DDvRT.Dims.nrd < TailTailNrd Then
                TailTailNrd = DDvRT.Dims.nrd
                TailTailSizeLog = DDvRT.SizeLOG
                iDDvTail = DDvRT.ver
            End If

            ' Versions at TimeMin that found no one-dimension-smaller parent are attached to the
            ' smallest version, so every version except that one has a parent.
            If DDvRT.time = TimeMin AndAlso DDvRT.iDDv <> iDDvRefEnd Then
                If Not iDDvRefIda2EndReplacement.ContainsKey(DDvRT.iDDv) Then iDDvRefIda2EndReplacement(DDvRT.iDDv) = iDDvRefEnd
            End If
        Next

        ' The reference version is chosen again: it becomes the first version that is some
        ' version's parent but has no parent of its own, that is, the top of the hierarchy.
        iDDvRefEnd = 0

        Dim AllN As New HashSet(Of Short)(iDDvRefIda2EndReplacement.Keys)
        Dim AllV As New HashSet(Of Short)(iDDvRefIda2EndReplacement.Values)

        For Each Vx As DDvType In oStm.oDtb.HDDv(BeamScenario.TargetCubeIdx)
            If iDDvRefIda2EndReplacement.ContainsKey(Vx.iDDv) Then

            ElseIf iDDvRefIda2EndReplacement.ContainsValue(Vx.iDDv) Then
                iDDvRefEnd = Vx.iDDv
                Exit For
            End If
        Next

        Dim SrtIDDV As List(Of Short)
        ' Building the tree is possible only when exactly one version has no parent and that
        ' version was found. The list is then grown by repeatedly adding any version whose parent
        ' is already in it, so every version comes after its parent. Example: the chain 1 ← 2 ← 3
        ' gives [1, 2, 3]. The Do loop ends when a pass adds nothing.
        If oStm.oDtb.HDDv(BeamScenario.TargetCubeIdx).Count = AllN.Count + 1 AndAlso iDDvRefEnd > 0 Then
            SrtIDDV = New List(Of Short)
            SrtIDDV.Add(iDDvRefEnd)
            Dim Rif As Int16 = -1
            Do While Rif <> 0
                Rif = 0
                For Each piccolo In SrtIDDV
                    For Each grosso In iDDvRefIda2EndReplacement.Keys
                        If iDDvRefIda2EndReplacement(grosso) = piccolo AndAlso Not SrtIDDV.Contains(grosso) Then
                            Rif = grosso
                            Exit For
                        End If
                    Next
                    If Rif > 0 Then Exit For
                Next
                If Rif > 0 Then SrtIDDV.Add(Rif)
            Loop

            ' Versions the tree did not reach are appended at the end, and reconciliation is
            ' switched off because they have no place in the hierarchy.
            For Each Vx As DDvType In oStm.oDtb.HDDv(BeamScenario.TargetCubeIdx)
                If Not SrtIDDV.Contains(Vx.iDDv) Then
                    BeamScenario.ReconciliationCubeVersion = 0
                    SrtIDDV.Add(Vx.iDDv)
                End If
            Next
        Else
            ' Fallback order: versions sorted by dimension count and then by ver, with no
            ' reconciliation. Example: nrd 2 and ver 5 give the key 200005, which sorts before nrd
            ' 3 and ver 1 (300001). A duplicated key makes SortedList.Add throw.
            BeamScenario.ReconciliationCubeVersion = 0
            Dim aa As New SortedList(Of Int32, Int16)
            For Each V In oStm.oDtb.HDDv(BeamScenario.TargetCubeIdx)
                aa.Add(V.Dims.nrd * 100000 + V.ver, V.iDDv)
            Next
            SrtIDDV = New List(Of Short)(aa.Values)
            iDDvRefEnd = SrtIDDV(0)
        End If

        ' Every target version must appear exactly once in the processing order. Otherwise the run
        ' stops here.
        If SrtIDDV.Count <> oStm.oDtb.HDDv(BeamScenario.TargetCubeIdx).Count Then Return Nothing

        oStm.TimerBegin = DateAndTime.Timer

        ' From here the clock for the Elapsed Time value in the results is running.
        BeamOutputsSetSameStructures(oStm, BeamScenario)

        ' Works on a copy of the request with page filters removed, so AnswerSel sets the
        ' selection without the client's pages. The caller's request stays unchanged.
        Dim oClientRequest As ClientRequestWithFilters = Cloner.Clone(Request)
        oClientRequest.ClientFilters.Pages.Clear()

        oStm.SessionDTB.oScr.Initialize()

        AnswerSel(oStm, oClientRequest, Nothing, Nothing, True, 0)

        Dim OBSblk As Short = 0
        ' Builds the layout on the reference version and reports which layout block is the
        ' Response block. That block's cube is then used to find the loaded-period range.
        GetMyLayoutForBeam(oStm, iDDvRefEnd, TimeMin, BeamScenario, OBSblk)

        Dim OBSdDv As Short = GetBiggestDDvByNam(oStm.oDtb, oStm.oLay.Block(OBSblk).nam)

        With oStm.oDtb.DDv(OBSdDv)

            Dim iDDe As Int32 = .idx
            Dim FltLoadedPeriods As Int32 = oStm.oDtb.HDDVLoadedPeriods(iDDe).FirstLoadedPeriod
            Dim FltLastLoadedPeriods As Int32 = oStm.oDtb.HDDVLoadedPeriods(iDDe).LastLoadedPeriod
            ' When the observation cube is stored at a different time entity, the first and last
            ' loaded members are translated to TimeMin members through the relation from that time
            ' entity to TimeMin.
            If .time <> TimeMin Then
                Dim ENTs As New List(Of Int32)
                For iddr2 = 1 To oStm.oDtb.DDrNr
                    If oStm.oDtb.DDr(iddr2).idxl = .time And
                    oStm.oDtb.DDr(iddr2).idxm = TimeMin Then

                        oStm.oDtb.ENT(.time).BIdxSeek(oStm, FltLoadedPeriods)
                        FltLoadedPeriods = oStm.oDtb.ENT(.time).B_RelMoreGet(oStm, oStm.oDtb.DDr(iddr2).offs)
                        oStm.oDtb.ENT(.time).BIdxSeek(oStm, FltLastLoadedPeriods)
                        FltLastLoadedPeriods = oStm.oDtb.ENT(.time).B_RelMoreGet(oStm, oStm.oDtb.DDr(iddr2).offs)
                        Exit For
                    End If
                Next
            End If

            Dim FirstSelectedIdx As Int32 = 0
            Dim LastSelectedIdx As Int32 = 0

            ' Finds the first and last TimeMin members inside the loaded range that the current
            ' selection keeps. 0 means none was found.
            For EntIdxX As Int32 = FltLoadedPeriods To FltLastLoadedPeriods
                If SelStatusQuery(oStm, TimeMin, EntIdxX) Then
                    If FirstSelectedIdx = 0 Then FirstSelectedIdx = EntIdxX
                    LastSelectedIdx = EntIdxX
                End If
            Next


            Dim FirstLoadedPeriodIdx As Int32 = BeamScenario.FirstLoadedPeriodIdx
            Dim LastLoadedPeriodIdx As Int32 = BeamScenario.LastLoadedPeriodIdx

            ' The history window is the loaded range, cut to the selected members and to the
            ' scenario's own first and last periods when those are above 0.
            FltLoadedPeriods = Math.Max(FltLoadedPeriods, FirstSelectedIdx)
            If FirstLoadedPeriodIdx > 0 Then
                FltLoadedPeriods = Math.Max(FltLoadedPeriods, FirstLoadedPeriodIdx)
            End If
            FltLastLoadedPeriods = Math.Min(FltLastLoadedPeriods, LastSelectedIdx)
            If LastLoadedPeriodIdx > 0 Then
                FltLastLoadedPeriods = Math.Min(FltLastLoadedPeriods, LastLoadedPeriodIdx)
            End If

            ' Turns member indexes into 1-based positions within the time entity. Example: xMin
            ' 101 and members 105 to 130 give positions 5 to 30.
            FltLoadedPeriods -= oStm.oDtb.DDe(TimeMin).xMin - 1
            FltLastLoadedPeriods -= oStm.oDtb.DDe(TimeMin).xMin - 1

            ' With IgnoreLastPeriod set, the final loaded period is left out of the history, so it
            ' is forecast and overwritten.
            If BeamScenarioOVERWRITE Then FltLastLoadedPeriods -= 1

            Dim HistoryPeriodsNr As Int32 = FltLastLoadedPeriods - FltLoadedPeriods + 1

            ' A horizon of 0 means every period after the history up to the end of the time
            ' entity. A non-zero horizon is capped to that count. Example: 36 periods with history
            ' ending at position 30 leave 6.
            If HorizonPeriods = 0 Then
                HorizonPeriods = oStm.oDtb.DDe(TimeMin).xMax - oStm.oDtb.DDe(TimeMin).xMin + 1 - FltLastLoadedPeriods
            Else
                HorizonPeriods = Math.Min(HorizonPeriods, oStm.oDtb.DDe(TimeMin).xMax - oStm.oDtb.DDe(TimeMin).xMin + 1 - FltLastLoadedPeriods)
            End If

            ' Entry 0 is left at 0. Entries 1 and up hold the member indexes of every history and
            ' horizon period, which become the kept selection pushed below.
            Dim ListOfIDs(HistoryPeriodsNr + HorizonPeriods) As Int32

            For iddr = FltLoadedPeriods To FltLastLoadedPeriods + HorizonPeriods

                ListOfIDs(iddr - FltLoadedPeriods + 1) = iddr + oStm.oDtb.DDe(TimeMin).xMin - 1

            Next

            ' This pushed selection is the state that each Pop in ExecLayoutToBeamDo returns to
            ' before a page combination is applied.
            SelResetTree(oStm, 1)
            SelKeepList(oStm, TimeMin, ListOfIDs, UserSelectionMode.Mode1281888)
            SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)

            ' OBSlist lists only the horizon members (entry 0 unused). Example: xMin 101 and
            ' history ending at position 30 give members 131 and up.
            Dim OBSlist(HorizonPeriods) As Integer
            For SelIdxf As Integer = 1 To HorizonPeriods
                OBSlist(SelIdxf) = SelIdxf + oStm.oDtb.DDe(TimeMin).xMin - 1 + FltLastLoadedPeriods
            Next

            Dim OBStimeType As TsSamplingEnum
            ' The sampling type comes from the TimeMin index. Values not listed here give
            ' NotDefined.
            Select Case TimeMin
                Case 1
                    OBStimeType = TsSamplingEnum.Month
                Case 2
                    OBStimeType = TsSamplingEnum.Quarter
                Case 3
                    OBStimeType = TsSamplingEnum.Quarter
                Case 6
                    OBStimeType = TsSamplingEnum.Year
                Case 7
                    OBStimeType = TsSamplingEnum.NotDefined
                Case 8
                    OBStimeType = TsSamplingEnum.Week
                Case Else
                    OBStimeType = TsSamplingEnum.NotDefined
            End Select

            ' The learning object is shared by every node, by every series and, in multi-core
            ' mode, by all worker threads. Its model file is
            ' "<database>\Beam\Predictive\<name>.xml".
            oStm.BtsL = New BtsLearningCls(FltLoadedPeriods, FltLastLoadedPeriods, HistoryPeriodsNr, HorizonPeriods, BeamForecastOnlyForecasts, OBSblk, OBSdDv, TimeMin, OBStimeType, BtsGlobalMethod, oStm.oDtb.pathDTB & "\Beam\Predictive\" & FileNameGetValidChars(BeamScenario.Name) & ".xml", BeamNegativeOverYearMode)
            With oStm.BtsL
                .ResultFileName = oStm.oDtb.pathDTB & "\Beam\Predictive\" & FileNameGetValidChars(BeamScenario.Name)
                ' The previous model .xml is deleted only when this run does not update existing
                ' forecasts.
                ResultsPredictiveFilesClean(.ResultFileName, Not .ForecastUpdate)
                .HW_alpha = BeamScenario.HoltWintersSmothingAlpha
                .HW_beta = BeamScenario.HoltWintersSmothingBeta
                .HW_gamma = BeamScenario.HoltWintersSmothingGamma
                .MergeObservedValues = BeamScenario.MergeObservedValues
                .ScenarioName = BeamScenario.Name
                .ConfidencePct = ConfidencePct
                ' ReconciliationNodeID comes from the scenario: -1 selects the tail version, -2
                ' the root version, 0 switches reconciliation off, and a positive value is used as
                ' given.
                Select Case BeamScenario.ReconciliationCubeVersion
                    Case -1
                        .ReconciliationNodeID = iDDvTail
                    Case -2
                        .ReconciliationNodeID = iDDvRoot
                    Case 0
                        .ReconciliationNodeID = 0
                    Case Is > 0
                        .ReconciliationNodeID = BeamScenario.ReconciliationCubeVersion
                End Select
                .MultiCore = BeamScenario.MultiThreading
                .MultiCoreNr = 0

                ' EnabledOutputs uses names that differ from some output types: OutliersOLSbounds
                ' enables OLSbounds and SmoothPrevious enables OutliersAndOLSbounds.
                ' ResultsPredictiveSet and the chart code check these enum values.
                For Each BeamOutput In BeamScenario.Outputs
                    Select Case BeamOutput.OutputType
                        Case BeamOutputType.Statistic01999
                            .EnabledOutputs.Add(BeamWriteToEnum.Statistic01999)
                        Case BeamOutputType.OutliersOLSbounds
                            .EnabledOutputs.Add(BeamWriteToEnum.OLSbounds)
                        Case BeamOutputType.SmoothComponent
                            .EnabledOutputs.Add(BeamWriteToEnum.SmoothComponent)
                        Case BeamOutputType.Statistic99
                            .EnabledOutputs.Add(BeamWriteToEnum.Statistic99)
                        Case BeamOutputType.MASEoverall
                            .EnabledOutputs.Add(BeamWriteToEnum.MASEoverall)
                        Case BeamOutputType.SmoothPrevious
                            .EnabledOutputs.Add(BeamWriteToEnum.OutliersAndOLSbounds)
                    End Select
                Next


                Dim BeamNodeIdx As Integer = 0


                ' One node per cube version, in SrtIDDV order. BeamNodeIdx gives nodes the ids 1,
                ' 2, 3 in that order, which SetTsParentChild uses to skip node 1.
                For Each iDDvTarget In SrtIDDV

                    BeamNodeIdx += 1

                    ' The node name begins with the est of the first layout entity, followed by a
                    ' "." and the est of each other dimension taken into the node.
                    Dim TotalHeaders As String = oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oLay.Ents(1).idx)).est


                    Dim BeamEntitiesIdxTemp As New List(Of Int32)
                    ' Dimensions with a DDe of 10 or less, and the layout's row entity, are not
                    ' used as page entities. The remaining dimensions are the members combined
                    ' page by page.
                    For i As Int16 = 1 To oStm.oDtb.DDv(iDDvTarget).Dims.nrd
                        If oStm.oDtb.DDv(iDDvTarget).Dims.DDe(i) <= 10 Then Continue For
                        If oStm.oDtb.DDv(iDDvTarget).Dims.dmh(i) = oStm.oLay.Ents(1).idx Then Continue For
                        BeamEntitiesIdxTemp.Add(oStm.oDtb.DDv(iDDvTarget).Dims.dmh(i))
                        TotalHeaders = TotalHeaders & "." & oStm.oDtb.DDe(oStm.oDtb.DDv(iDDvTarget).Dims.DDe(i)).est
                    Next

                    Dim ENTlist As New List(Of Int32)

                    ENTlist = New List(Of Int32)(BeamEntitiesIdxTemp)
                    ENTlist.Insert(0, oStm.oLay.Ents(1).idx)

                    ' The page entities fill screen slots 1, 2 and so on as group 3 entries, which
                    ' NSetEntsG3 applies. ExecLayoutToBeamDo later writes each combination's
                    ' current member into the same slots.
                    Dim kk As Int16 = 0
                    For Each i In BeamEntitiesIdxTemp
                        kk += 1s
                        oStm.SessionDTB.oScr.Ents(kk).idx = i
                        oStm.SessionDTB.oScr.Ents(kk).DDe = oStm.oDtb.EntTbl(i)
                        oStm.SessionDTB.oScr.Ents(kk).Grp = 3
                        oStm.SessionDTB.oScr.Ents(kk).CurIdx = 0
                    Next
                    RGB_00.NSetEntsG3(oStm)

                    Dim BeamNode As NodeCls = Nothing
                    ' The parent node is the node already built for this version's mapped parent.
                    ' With the tree order, the parent node always exists at this point. In the
                    ' fallback order, it may be missing and the node gets no parent.
                    If iDDvRefIda2EndReplacement.ContainsKey(iDDvTarget) Then
                        For Each BouquetNode In .Nodes
                            If BouquetNode.iDDvTarget = iDDvRefIda2EndReplacement(iDDvTarget) Then BeamNode = BouquetNode : Exit For
                        Next
                    End If
                    Dim oNode As New NodeCls(TotalHeaders, BeamNodeIdx, BeamNode, ENTlist, ConfidencePct, iDDvTarget)
                    .Nodes.Add(oNode)
                    ' Remembers the next series id so the node's Granularity can be derived after
                    ' its series are loaded.
                    Dim Temp1 As Integer = .IDcounterTS + 1
                    Dim pct As Byte
                    Try
                        ' Preprocessing uses the first 20 percent of the progress range. Example:
                        ' node 3 of 6 reports 20 * 3 / 6 = 10.
                        pct = CType(20 * oNode.NodeID / oStm.oDtb.HDDv(BeamScenario.TargetCubeIdx).Count, Byte)
                        BeamProgress(oStm, NetTask.CurrentTaskGuid, pct, "Preprocessing Node <" & oNode.NodeName & "> {TS.count = " & .IDcounterTS.ToString("#,0") & "}")
                    Catch ex As Exception

                    End Try

                    ' Loads every series of this node into oNode.TsList and the shared learning
                    ' object, one page combination at a time.
                    ExecLayoutToBeamDo(oStm, BeamScenario, oStm.BtsL, oNode, iDDvRefEnd, TimeMin, BeamEntitiesIdxTemp, pct)

                    ' Granularity is the number of series this node added. Example: a counter at
                    ' 41 before and 57 after gives 58 - 42 = 16.
                    oNode.Granularity = .IDcounterTS + 1 - Temp1

                    If DB10params.ModeH = 1 Then _
                    NetBeamToCSVfiles.ExecLayoutToBeamFileTS(oStm, Request, BeamScenario, TotalHeaders, iDDvRefEnd, TimeMin, BeamEntitiesIdxTemp, False)

                Next
                ' Parent-child links can be set only after all nodes and series exist.
                SetTsParentChild(oStm.BtsL)


            End With

            ' Replaces the history selection with the horizon members alone, as the selection in
            ' force while results are written.
            SelPush(oStm, "Pop", False, Nothing, Nothing, Nothing, Nothing)
            SelResetTree(oStm, 1)
            SelKeepList(oStm, TimeMin, OBSlist, UserSelectionMode.Mode1281888)
            SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)

            BeamProgress(oStm, NetTask.CurrentTaskGuid, 40, "Processing Scenario <" & BeamScenario.DisplayName & ">")

            ' Learning runs on the complete set of nodes. Writing and result extraction happen
            ' only if it succeeds.
            If BeamTSE.BtsLearningClass.BtsLearningGetObject(oStm.BtsL).Succeeded Then
                BeamProgress(oStm, NetTask.CurrentTaskGuid, 75, "Processing IdsiARX <" & oStm.oDtb.DDv(iDDvRefEnd).est & ">")
                For Each oNodeSameIDare As NodeCls In oStm.BtsL.Nodes
                    ' Forecasts are written first for every node into the node's own version. This
                    ' also fills the absolute totals that the later outputs and the results
                    ' workbook use.
                    ExecLayoutToBeamWrite(oStm, oNodeSameIDare, oStm.oDtb.DDv(oNodeSameIDare.iDDvTarget), BeamOutputType.Forecasts, oStm.BtsL.MergeObservedValues)
                Next

                For Each BeamOutput In BeamScenario.Outputs
                    BeamProgress(oStm, NetTask.CurrentTaskGuid, 85, "Processing Outputs <" & BeamOutput.OutputType.ToString & ">")

                    For Each oNodeCubeIDs As NodeCls In oStm.BtsL.Nodes
                        ' Each node writes an output into the first version of the output cube
                        ' that has its entities plus one more dimension, uses the same time
                        ' entity, and contains every entity of the node.
                        For Each DDvdd As DDvType In oStm.oDtb.HDDv(BeamOutput.OutputCubeIdx)
                            If oNodeCubeIDs.Entities.Count = DDvdd.Dims.nrd - 1 AndAlso oStm.BtsL.OBStime = DDvdd.time Then
                                Dim IamOK As Boolean = True
                                For Each ENTIdx In oNodeCubeIDs.Entities
                                    Dim UserEntQueried As Boolean = False
                                    For EntQueriedIdx As Int16 = 1 To DDvdd.Dims.nrd
                                        If oStm.oDtb.EntTbl(ENTIdx) = DDvdd.Dims.DDe(EntQueriedIdx) Then
                                            UserEntQueried = True
                                            Exit For
                                        End If
                                    Next
                                    If Not UserEntQueried Then IamOK = False : Exit For

                                Next

                                If IamOK Then

                                    ' The listed output types receive the scenario's
                                    ' MergeObservedValues flag. All other types are written
                                    ' without merging.
                                    Select Case BeamOutput.OutputType
                                        Case BeamOutputType.Forecasts, BeamOutputType.Statistic99999, BeamOutputType.Statistic95, _
                                            BeamOutputType.Statistic90, BeamOutputType.Statistic01999, BeamOutputType.OutliersOLSbounds, BeamOutputType.MAR
                                            ExecLayoutToBeamWrite(oStm, oNodeCubeIDs, DDvdd, BeamOutput.OutputType, oStm.BtsL.MergeObservedValues)
                                        Case Else
                                            ExecLayoutToBeamWrite(oStm, oNodeCubeIDs, DDvdd, BeamOutput.OutputType)
                                    End Select
                                    Exit For

                                End If
                            End If
                        Next
                    Next
                Next

                BeamProgress(oStm, NetTask.CurrentTaskGuid, 95, "Extracting Scenario Results <" & BeamScenario.DisplayName & ">")

                ' The summary text and message are not used here. The results are written to disk
                ' by the call itself.
                ResultsPredictiveSet(oStm, oStm.BtsL)


                OK.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)

                Return OK
            End If

        End With
    End Function

    ''' <summary>
    ''' Pairs a cluster index with the value used to rank it in the labeling step.
    ''' </summary>
    Class TPsrtType
        Public CL As Integer
        Public PriorityValue As Decimal
        Sub New(_CL As Integer, _PriorityValue As Decimal)
            CL = _CL
            PriorityValue = _PriorityValue
        End Sub
    End Class

    ''' <summary>
    ''' Holds one page combination for a thread-pool worker. The constructor runs on the calling
    ''' thread and copies the session state that is current at that moment, including the selection
    ''' narrowed to this combination. The worker then runs on its own session while sharing the
    ''' database, the user and the learning object.
    ''' </summary>
    Public NotInheritable Class BeamThreadType
        Private oStm1 As oStmType
        Private oStm2 As oStmType
        Private BeamScenario As BeamScenarioModel
        Private BtsL As BtsLearningCls
        Private iNode As NodeCls
        Private iDDvRoot As Int16 = 0
        Private OBStime As Int16
        Private BeamFirstStep As Boolean
        Private pct As Byte
        Private MainTaskGuid As Guid

        ''' <summary>
        ''' Builds oStm2 as a second session that is marked as running on a different thread. Entity
        ''' state and selection are deep-cloned, so later selection changes on the calling thread do
        ''' not reach the worker.
        ''' </summary>
        Public Sub New(_oStm As oStmType, _BeamScenario As BeamScenarioModel, _BtsL As BtsLearningCls, _iNode As NodeCls, _iDDvRoot As Int16, _OBStime As Int16, _BeamFirstStep As Boolean, _pct As Byte, _MainTaskGuid As Guid)
            oStm1 = _oStm
            oStm2 = New oStmType()
            BeamScenario = _BeamScenario
            BtsL = _BtsL
            iNode = _iNode
            iDDvRoot = _iDDvRoot
            OBStime = _OBStime
            BeamFirstStep = _BeamFirstStep
            pct = _pct
            MainTaskGuid = _MainTaskGuid

            oStm2.oDtb = oStm1.oDtb
            oStm2.oUsr = oStm1.oUsr
            oStm2.BtsL = oStm1.BtsL
            oStm2.BeamRunning = oStm1.BeamRunning
            oStm2.DifferentThread = True
            oStm2.SessionDTB = New clsSessionDTB()
            BDB_SessionOpenENT(oStm2)
            With oStm2.SessionDTB
                .DbNam = oStm1.SessionDTB.DbNam
                .oEnt = Cloner.Clone(oStm1.SessionDTB.oEnt)
                .oSct = oStm1.SessionDTB.oSct
                ' The selection clone is taken after SelKeep has restricted the members, so each
                ' worker keeps the combination it was created for.
                .oSel = Cloner.Clone(oStm1.SessionDTB.oSel)
                .oScr = New ScreenPropsType()
                .oScr.Initialize()
                ' Only the 32 screen entity slots are copied. The page members set in them tell
                ' the worker which combination it loads.
                For iEnt As Int16 = 1 To 32
                    .oScr.Ents(iEnt).idx = oStm1.SessionDTB.oScr.Ents(iEnt).idx
                    .oScr.Ents(iEnt).DDe = oStm1.SessionDTB.oScr.Ents(iEnt).DDe
                    .oScr.Ents(iEnt).Grp = oStm1.SessionDTB.oScr.Ents(iEnt).Grp
                    .oScr.Ents(iEnt).CurIdx = oStm1.SessionDTB.oScr.Ents(iEnt).CurIdx
                Next
                .RAMfree = oStm1.SessionDTB.RAMfree
                .RAMprocess = oStm1.SessionDTB.RAMprocess
                .TMPloaded = oStm1.SessionDTB.TMPloaded
            End With
            ' Each worker builds its own layout, because ExecLayoutToBeamDoDo fills and reads
            ' oStm2.oLay.
            GetMyLayoutForBeam(oStm2, iDDvRoot, OBStime, BeamScenario)
        End Sub

        ''' <summary>
        ''' The work item run by the thread pool. The event is set in Finally, so WAIT_JOIN_HERE is
        ''' released even when loading throws. Exceptions are not passed on, and Exec has no Return,
        ''' so its value is False.
        ''' </summary>
        Public Function Exec(state As Object) As Boolean
            Try
                ExecLayoutToBeamDoDo(oStm2, BeamScenario, BtsL, iNode, iDDvRoot, OBStime, BeamFirstStep, pct, MainTaskGuid)
            Catch ex As Exception

            Finally
                If Not IsNothing(state) Then CType(state, AutoResetEvent).Set()
            End Try
        End Function
    End Class


    ''' <summary>
    ''' Walks every combination of selected members of the page entities in EidxLooping2, like an
    ''' odometer, and loads the layout rows of each combination as series of iNode. This runs
    ''' inline, or on thread-pool workers when MultiCore is set. With no page entities the loop runs
    ''' exactly once. It returns False when some page entity has no selected member, and True after
    ''' all combinations.
    ''' </summary>
    Private Function ExecLayoutToBeamDo(oStm As oStmType, BeamScenario As BeamScenarioModel, BtsL As BtsLearningCls, iNode As NodeCls, iDDvRoot As Int16, Obstime As Integer, EidxLooping2 As List(Of Integer), pct As Byte) As Boolean
        Dim EidxLooping2Ridim As Int16
        Dim BeamFirstStep As Boolean

        Dim ENTn_min() As Integer
        Dim ENTn_MAX() As Integer
        Dim usEnded() As Integer

        Dim MultiThreader As New List(Of AutoResetEvent)

        Try

            ' EidxLooping2Ridim is the loop control. It starts at 0 when there are no page
            ' entities, and otherwise counts the entities that have at least one selected member.
            If EidxLooping2.Count = 0 Then
                EidxLooping2Ridim = 0
            Else
                ReDim ENTn_MAX(EidxLooping2.Count - 1)
                ReDim ENTn_min(EidxLooping2.Count - 1)
                ReDim usEnded(EidxLooping2.Count - 1)
                EidxLooping2Ridim = -1


                For s1 As Int16 = 0 To EidxLooping2.Count - 1

                    Dim IDXenty As Int32 = EidxLooping2.Item(s1)
                    Dim ENTy As Int16 = oStm.oDtb.EntTbl(IDXenty)

                    'serve l'ultimo che sia selezionato 
                    For ENTn_MAX(s1) = oStm.oDtb.DDe(ENTy).xMax To oStm.oDtb.DDe(ENTy).xMin Step -1
                        ' usEnded gets the highest selected member. The next loop then places
                        ' ENTn_MAX on the lowest selected member, which is also stored in
                        ' ENTn_min, so every entity starts its range at its first selected member.
                        If SelStatusQuery(oStm, ENTy, ENTn_MAX(s1)) Then
                            usEnded(s1) = ENTn_MAX(s1)
                            Exit For
                        End If
                    Next

                    'serve il primo che sia abilitato
                    For ENTn_MAX(s1) = oStm.oDtb.DDe(ENTy).xMin To usEnded(s1)
                        If SelStatusQuery(oStm, ENTy, ENTn_MAX(s1)) Then
                            ENTn_min(s1) = ENTn_MAX(s1)
                            EidxLooping2Ridim += 1
                            Exit For
                        End If
                    Next
                Next

                ' If any page entity has no selected member, no combination exists and nothing is
                ' loaded.
                If EidxLooping2Ridim < EidxLooping2.Count - 1 Then

                    Return False
                End If

            End If

            BeamFirstStep = True

            ' Each pass handles the combination held in ENTn_MAX, then advances it. Example:
            ' members 3 to 4 and 7 to 8 give (3,7), (4,7), (3,8), (4,8).
            Do While EidxLooping2Ridim >= 0

                Dim AA As Boolean = True

                ' Pop returns to the selection pushed by ExecLayoutToBeam, so the SelKeep calls
                ' below restrict a clean selection and not the previous combination's.
                SelPush(oStm, "Pop", False, Nothing, Nothing, Nothing, Nothing)

                For s1 As Int16 = 0 To EidxLooping2.Count - 1
                    Dim IDXenty As Int32 = EidxLooping2(s1)
                    Dim ENTy As Int16 = oStm.oDtb.EntTbl(IDXenty)
                    Dim EntMember As Int32 = ENTn_MAX(s1)

                    ' Members between the first and last selected ones that are not themselves
                    ' selected make AA False, and that combination is skipped.
                    If SelStatusQuery(oStm, ENTy, EntMember) Then
                        oStm.SessionDTB.oScr.Ents(s1 + 1).CurIdx = EntMember
                        SelKeep(oStm, ENTy, EntMember)
                    Else

                        AA = False
                        Exit For
                    End If
                Next


                If AA Then

                    ' The inline path rebuilds the layout for every combination and clears the
                    ' value counts, so ExecLayoutToBeamDoDo's zero check sees only the new run.
                    If Not BtsL.MultiCore Then


                        GetMyLayoutForBeam(oStm, iDDvRoot, Obstime, BeamScenario)

                        oStm.oLay.ValuesCN = 0
                        oStm.oLay.ValuesRN = 0

                        If ExecLayoutToBeamDoDo(oStm, BeamScenario, BtsL, iNode, iDDvRoot, Obstime, BeamFirstStep, pct, NetTask.CurrentTaskGuid) Then
                            BeamFirstStep = False
                        End If

                    Else


                        Dim MyAutoResetEvent As New AutoResetEvent(False)

                        ' In multi-core mode the worker captures the current selection in its
                        ' constructor and is queued. With MultiCoreNr above 0, the code waits for
                        ' each batch of that size before queuing more. MultiCoreNr is set to 0 in
                        ' ExecLayoutToBeam, so there all work items are queued first and waited
                        ' for in Finally.
                        Dim MyThreadType As New BeamThreadType(oStm, BeamScenario, BtsL, iNode, iDDvRoot, CType(Obstime, Int16), BeamFirstStep, pct, NetTask.CurrentTaskGuid)
                        MultiThreader.Add(MyAutoResetEvent)
                        ThreadPool.QueueUserWorkItem(AddressOf MyThreadType.Exec, MyAutoResetEvent)
                        If BtsL.MultiCoreNr > 0 AndAlso MultiThreader.Count >= BtsL.MultiCoreNr Then
                            Try
                                WAIT_JOIN_HERE(MultiThreader)
                            Finally
                                MultiThreader.Clear()
                            End Try
                        End If

                    End If

                End If

                ' Advances the odometer. The first position that can still grow is incremented,
                ' and every position before it that had reached its last member goes back to its
                ' first. When all positions wrap, Ridim stays -1 and the loop ends.
                EidxLooping2Ridim = -1
                If EidxLooping2.Count > 0 Then
                    For s1 As Int16 = 0 To EidxLooping2.Count - 1
                        If ENTn_MAX(s1) = usEnded(s1) Then
                            ENTn_MAX(s1) = ENTn_min(s1)
                        Else
                            ' This For loop acts as a guarded increment. If the next member is
                            ' still within range, Ridim records the position that advanced.
                            ' Otherwise the loop leaves ENTn_MAX one past usEnded, and the check
                            ' below resets it to the first member.
                            For ENTn_MAX(s1) = ENTn_MAX(s1) + 1 To usEnded(s1)
                                EidxLooping2Ridim = s1
                                Exit For
                            Next
                        End If
                        If ENTn_MAX(s1) > usEnded(s1) Then
                            ENTn_MAX(s1) = ENTn_min(s1)
                        End If
                        If EidxLooping2Ridim >= 0 Then Exit For
                    Next
                End If

            Loop

            oStm.oLay.LancioRunning = 0
            oStm.oLay.LancioBreak = 0

            Return True
        Finally
            ' Waits for every queued worker before the final Pop, so no worker is still reading
            ' shared state when this method returns or throws.
            If MultiThreader.Count > 0 Then WAIT_JOIN_HERE(MultiThreader)

            SelPush(oStm, "Pop", False, Nothing, Nothing, Nothing, Nothing)

        End Try
    End Function

    ''' <summary>
    ''' Runs the current layout and turns each valid row into a series of iNode. The Response block
    ''' gives the observed values, and non-zero CovariateModel blocks give covariates, which are
    ''' shared and deduplicated in BtsL. It returns False when the layout did not produce values.
    ''' </summary>
    Private Function ExecLayoutToBeamDoDo(oStm As oStmType, BeamScenario As BeamScenarioModel, BtsL As BtsLearningCls, iNode As NodeCls, iDDvRoot As Int16, Obstime As Integer, BeamFirstStep As Boolean, pct As Byte, MainTaskGuid As Guid) As Boolean
        Try
            ' A Semaforo below 2, a run still marked as running, or an exception all mean that the
            ' layout values cannot be used. LancioRunning and LancioBreak are cleared in every
            ' case.
            Lancio(oStm, oStm.oLay.OBJtype, 1, True, False, Nothing, True, False, True, BeamFirstStep, False)
            If oStm.oLay.Semaforo < 2 OrElse oStm.oLay.LancioRunning <> 0 Then Return False

        Catch ex As Exception

            Return False
        Finally
            oStm.oLay.LancioRunning = 0
            oStm.oLay.LancioBreak = 0
        End Try

        If oStm.oLay.ValuesCN = 0 OrElse oStm.oLay.ValuesRN = 0 Then Return False

        ' Row numbering starts at 2 in the spread. SpreadRatLng(7, row) points to the values row,
        ' and rows not OK or without sIdx are skipped.
        For LayRN As Integer = 2 To oStm.oLay.SpreadRN
            Dim ValuesROWidx As Integer = oStm.oLay.SpreadRatLng(7, LayRN)
            If oStm.oLay.ValuesROW(ValuesROWidx).RowOk = 0 OrElse oStm.oLay.ValuesROW(ValuesROWidx).sIdx = 0 Then Continue For
            Dim ValuesNrow As Integer = oStm.oLay.ValuesROW(ValuesROWidx).Vrow

            ' The whole row is handled under the lock on BtsL, because workers share the series
            ' counter, the progress report and the covariate dictionary. The inner SyncLock on the
            ' same object re-enters the lock the thread already holds.
            SyncLock BtsL
            BtsL.IDcounterTS += 1
            If BtsL.IDcounterTS Mod 1000 = 0 Then
                BeamProgress(oStm, MainTaskGuid, pct, "Preprocessing Node <" & iNode.NodeName & "> {TS.count = " & BtsL.IDcounterTS.ToString("#,0") & "}")
            End If

            ' The series id is taken from the shared counter before the values are known. If the
            ' series is dropped, the counter is decremented, so ids stay consecutive.
            Dim oTs As New TsCls(BtsL.IDcounterTS, iNode, iNode.NodeID, _
                              iNode.ParentNode, iNode.ParentNodeID, _
                              BtsL.PeriodsNrObserved, BtsL.PeriodsNrForecast, iNode.Entities.Count - 1)

            ' Member positions 1 and up come from the current members of the layout's other
            ' entities. Position 0 is the row member, filled in the Response case.
            For kEnt As Int16 = 2 To oStm.oLay.EntsNr
                oTs.EntitiesMember(kEnt - 1) = oStm.oLay.Ents(kEnt).CurIdx
            Next

            For Blk As Int16 = 1 To oStm.oLay.BlockNr
                Select Case oStm.oLay.Block(Blk).BeamBlock.BlockType
                    Case BeamBlockType.Response
                        ' Observed values are the first PeriodsNrObserved columns after the
                        ' block's start column Bini.
                        oTs.EntitiesMember(0) = oStm.oLay.SpreadRatLng(1, LayRN)
                        For i = oStm.oLay.Block(Blk).Bini + 1 To oStm.oLay.Block(Blk).Bini + BtsL.PeriodsNrObserved
                            oTs.ObservedValues(i - oStm.oLay.Block(Blk).Bini - 1) = oStm.oLay.ValuesN.DBL(ValuesNrow, i)
                        Next
                        ' Sum and maximum are both 0 only when every value is 0 (values at or
                        ' below 0 that add up to 0). Such a series is dropped and the counter
                        ' rolled back; for example, [-1, 1] is kept.
                        If oTs.ObservedValues.Sum = 0 AndAlso oTs.ObservedValues.Max = 0 Then
                            BtsL.IDcounterTS -= 1
                            GoTo lblGoAhead
                        End If
                        iNode.TsList.Add(oTs)

                    ' A covariate block is read over observed plus forecast periods and kept only
                    ' if some value is non-zero.
                    Case BeamBlockType.CovariateModel
                        If oStm.oLay.Block(Blk).AsDbl Then
                            Dim IamSolid As Boolean = False
                            Dim tsCovariate(BtsL.LastLoadedPeriod + BtsL.PeriodsNrForecast - 1) As Double
                            For i = oStm.oLay.Block(Blk).Bini + 1 To oStm.oLay.Block(Blk).Bini + BtsL.PeriodsNrObserved + BtsL.PeriodsNrForecast
                                tsCovariate(i - oStm.oLay.Block(Blk).Bini - 1) = oStm.oLay.ValuesN.DBL(ValuesNrow, i)
                                If tsCovariate(i - oStm.oLay.Block(Blk).Bini - 1) <> 0 Then IamSolid = True
                            Next
                            If IamSolid Then

                                If IsNothing(oTs.CovariatesID) Then oTs.CovariatesID = New System.Collections.Generic.Dictionary(Of Int16, Int32)
                                Dim oCov As New CovariateCls(BtsL.LastLoadedPeriod + BtsL.PeriodsNrForecast - 1)
                                oCov.Forced = oStm.oLay.Block(Blk).BeamBlock.IsForced
                                oCov.MaxLag = oStm.oLay.Block(Blk).BeamBlock.MaxLag
                                oCov.tsCovariate = tsCovariate

                                ' Covariates with identical values share one id. New ids are the
                                ' dictionary count at insertion time: 0, 1, 2 and so on. The
                                ' series stores the id under its block index.
                                SyncLock BtsL
                                    Dim RifCovID As Int32 = -1
                                    For Each Item1 In BtsL.CovariatesDictionary.Keys
                                        If oCov.tsCovariate.SequenceEqual(BtsL.CovariatesDictionary(Item1).tsCovariate) Then
                                            RifCovID = Item1
                                            Exit For
                                        End If
                                    Next
                                    If RifCovID = -1 Then RifCovID = BtsL.CovariatesDictionary.Count : BtsL.CovariatesDictionary.Add(RifCovID, oCov)

                                    oTs.CovariatesID(Blk) = RifCovID
                                End SyncLock

                            End If
                        End If
                End Select

            Next
            End SyncLock
lblGoAhead:
        Next

        Return True
    End Function

    ''' <summary>
    ''' Clusters the members of the source entity from the values of a layout and stores each
    ''' member's cluster as its relation to the destination entity. The destination members are
    ''' rebuilt first when needed, and a results header is written at the end. It returns Nothing
    ''' when the entities, relation or labeling block are missing or when an exception occurs. It
    ''' returns an empty response when nothing is to be done, and otherwise a response with
    ''' changed-data information.
    ''' </summary>
    Public Function ExecLayoutToCluster(oStm As oStmType, Request As ClientRequestWithFilters, BeamClustering As BeamClusteringModel) As ActionResponse

        Dim LabelingBlock As Integer = 0

        Dim LabelingFailed As Boolean = False
        Dim ClusteringGroupModeNrow, ClusteringGroupModeRij As Boolean

        Dim PagingDistinctMode As Boolean
        Try
            ' Paging-distinct mode needs both the option and a paging entity. A failure while
            ' reading them turns the mode off.
            PagingDistinctMode = BeamClustering.PagingDistinctGroups AndAlso BeamClustering.PagingEntityIdx <> 0
        Catch ex As Exception
            PagingDistinctMode = False
        End Try

        Dim ClusteringSourceENT As Int16 = oStm.oDtb.EntTbl(BeamClustering.SourceEntityIdx)
        Dim ClusteringDestinationENT As Int16 = oStm.oDtb.EntTbl(BeamClustering.TargetEntityIdx)
        Dim ClusteringDestinationDDr As Int16 = 0
        Dim PagingENT As Int16 = oStm.oDtb.EntTbl(BeamClustering.PagingEntityIdx)

        'cerco DDr ggiuste nei due sensi
        For ID5 As Int16 = 1 To oStm.oDtb.DDrNr
            ' Uses the first relation that points from the source entity to the destination
            ' entity. This relation holds each source member's cluster.
            If oStm.oDtb.DDr(ID5).idxl = oStm.oDtb.DDe(ClusteringSourceENT).idx AndAlso oStm.oDtb.DDr(ID5).idxm = oStm.oDtb.DDe(ClusteringDestinationENT).idx Then
                ClusteringDestinationDDr = ID5
                Exit For
            End If
        Next

        ' A missing source, destination or relation, or a source entity with no members, ends the
        ' run before any change is made.
        If ClusteringSourceENT = 0 OrElse ClusteringDestinationENT = 0 OrElse ClusteringDestinationDDr = 0 OrElse oStm.oDtb.DDe(ClusteringSourceENT).ItemNr = 0 Then Return Nothing

        Dim OK As New ActionResponse()

        oStm.SessionDTB.oJob.JOBrunning = False

        Dim NumberOfClusters As Int32

        If BeamClustering.TargetEntityIdx = 0 Then Return OK


        If BeamClustering.NumberOfClusters <= 1 Then Return OK

        NumberOfClusters = BeamClustering.NumberOfClusters
        ' In paging-distinct mode every paging member gets its own set of clusters. Example: 4
        ' clusters and 3 paging members give 12 destination members.
        If PagingDistinctMode Then
            NumberOfClusters = NumberOfClusters * oStm.oDtb.DDe(PagingENT).ItemNr
        End If

        oStm.LayMax = 1
        oStm.LayCur = 1

        Try
            MkFolder(oStm.oDtb.pathDTB & "\" & "Beam", False)

            oStm.SessionDTB.oScr.Initialize()

            LabelingBlock = 0
            ' The labeling block is the block marked Ranking in the layout. Otherwise it is the
            ' first block of type Labeling. Without one, nothing is clustered.
            GetMyLayoutForCluster(oStm, ClusteringSourceENT, BeamClustering, LabelingBlock)

            If LabelingBlock = 0 Then
                For BlkIdx As Int16 = 1 To oStm.oLay.BlockNr
                    If oStm.oLay.Block(BlkIdx).BeamBlock.BlockType = BeamBlockType.Labeling Then LabelingBlock = BlkIdx : Exit For

                Next
            End If
            If LabelingBlock = 0 Then Return Nothing


            AnswerSel(oStm, Request, Nothing, Nothing, True, 0)

            ClusteringGroupModeNrow = False
            ClusteringGroupModeRij = False

            ' When not every source member is selected, the destination is rebuilt with an extra
            ' NA member for members left out of clustering.
            If oStm.SessionDTB.oEnt(ClusteringSourceENT).Instat < oStm.oDtb.DDe(ClusteringSourceENT).ItemNr Then
                'Destination code switch to IDX
                ClusteringGroupModeRij = True
                'Source Code Reset               

                If oStm.oDtb.DDe(ClusteringDestinationENT).ItemNr > 0 Then GENclrENT(oStm, ClusteringDestinationENT, False)
                ClusteringGroupModeNrow = True
            Else
                ' With every source member selected, the destination is rebuilt when its member
                ' count differs from the cluster count, when page filters or paging mode apply, or
                ' when it is empty. Otherwise the existing members are reused, and the database
                ' version is set after clustering.
                If oStm.oDtb.DDe(ClusteringDestinationENT).ItemNr <> NumberOfClusters Then
                    If oStm.oDtb.DDe(ClusteringDestinationENT).ItemNr > 0 Then GENclrENT(oStm, ClusteringDestinationENT, False)
                    ClusteringGroupModeNrow = True
                ElseIf Not IsNothing(Request.ClientFilters.Pages) AndAlso Request.ClientFilters.Pages.ContainsKey(oStm.oDtb.DbNam) AndAlso
                                    Not IsNothing(Request.ClientFilters.Pages(oStm.oDtb.DbNam)) AndAlso Request.ClientFilters.Pages(oStm.oDtb.DbNam).Count > 0 Then
                    'Source Code Reset
                    If oStm.oDtb.DDe(ClusteringDestinationENT).ItemNr > 0 Then GENclrENT(oStm, ClusteringDestinationENT, False)
                    ClusteringGroupModeNrow = True
                ElseIf PagingDistinctMode Then
                    If oStm.oDtb.DDe(ClusteringDestinationENT).ItemNr > 0 Then GENclrENT(oStm, ClusteringDestinationENT, False)
                    ClusteringGroupModeNrow = True
                ElseIf oStm.oDtb.DDe(ClusteringDestinationENT).ItemNr = 0 Then
                    ClusteringGroupModeNrow = True
                ElseIf oStm.oDtb.DDe(ClusteringDestinationENT).ItemNr > NumberOfClusters Then
                    GENclrENT(oStm, ClusteringDestinationENT, False)
                    ClusteringGroupModeNrow = True
                Else
                    ClusteringGroupModeNrow = False
                End If
            End If

            If ClusteringGroupModeNrow Then

                Dim Format As String = BeamClustering.GroupName
                If String.IsNullOrEmpty(Format) OrElse Not Format.Contains("#") Then Format = "#"
                ' Codes use at least 3 digits and names use as many digits as the cluster count
                ' has. Example: 12 clusters and GroupName "Cluster #" give code "005" and name
                ' "Cluster 05" for cluster 5. A GroupName without "#" becomes "#".
                Dim Fmtr As String = Left("00000000000000000", Math.Max(3, Len(NumberOfClusters.ToString())))
                Dim Fmto As String = Left("00000000000000000", Len(NumberOfClusters.ToString()))

                Dim vvv As New List(Of TypedPairFast(Of String, String))
                If Not PagingDistinctMode Then

                    For i = 1 To NumberOfClusters
                        vvv.Add(New TypedPairFast(Of String, String)(i.ToString(Fmtr), Format.Replace("#", i.ToString(Fmto))))
                    Next
                    If ClusteringGroupModeRij Then vvv.Add(New TypedPairFast(Of String, String)((BeamClustering.NumberOfClusters + 1).ToString(), Format.Replace("#", "NA")))
                Else
                    For i = 1 To NumberOfClusters
                        ' In paging-distinct mode, member i is split into page A and cluster B.
                        ' Example: 4 clusters per page and i = 6 give A = 2 and B = 2, code
                        ' "2.002".
                        Dim A As Int32 = ((i - 1) \ BeamClustering.NumberOfClusters) + 1
                        Dim B As Int32 = ((i - 1) Mod BeamClustering.NumberOfClusters) + 1
                        vvv.Add(New TypedPairFast(Of String, String)(A.ToString() & "." & B.ToString(Fmtr), Format.Replace("#", A.ToString() & "." & B.ToString(Fmto))))
                    Next
                    If ClusteringGroupModeRij Then vvv.Add(New TypedPairFast(Of String, String)((BeamClustering.NumberOfClusters + 1).ToString() & "." & (1).ToString(Fmtr), Format.Replace("#", (BeamClustering.NumberOfClusters + 1).ToString() & "." & "NA")))
                End If

                ' Merges the generated code and name pairs into the destination entity and saves
                ' it, before the selection is rebuilt on the new members.
                oStm.oDtb.ENT(ClusteringDestinationENT).BCodMergeList(oStm, vvv, True, False, True)
                oStm.oDtb.ENT(ClusteringDestinationENT).ENT5saveBook(oStm, True)
            End If

            If NumberOfClusters = 0 Then Return Nothing
            AnswerSel(oStm, Request, Nothing, Nothing, True, 0)

            ' The pushed selection is what each Pop in ExecLayoutToClusterDo returns to.
            SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)

            oStm.SessionDTB.oEnt(ClusteringSourceENT).Index = ENTindexEnum.idx
            oStm.SessionDTB.oEnt(ClusteringDestinationENT).Index = ENTindexEnum.idx

            ' Maps cluster labels 0, 1, 2 and so on to destination members in idx order.
            ' ExecLayoutToClusterDoDo relies on this order to turn a label into a member.
            Dim ENTidxMappingFriend As New Dictionary(Of Integer, Integer)(oStm.oDtb.DDe(ClusteringDestinationENT).ItemNr)
            oStm.oDtb.ENT(ClusteringDestinationENT).MoveFirst(oStm)
            Dim ENTlistCounter As Int32 = -1
            Do While oStm.SessionDTB.oEnt(ClusteringDestinationENT).Sidx <> 0
                ENTlistCounter += 1
                ENTidxMappingFriend(ENTlistCounter) = oStm.SessionDTB.oEnt(ClusteringDestinationENT).Sidx
                oStm.oDtb.ENT(ClusteringDestinationENT).MoveNext(oStm)
            Loop
            oStm.oDtb.ENT(ClusteringDestinationENT).MoveFirst(oStm)



            ' Each page filter entity becomes a page entity of the member walk and takes a group 3
            ' screen slot in order, as in the forecasting path.
            Dim EidxLooping As New List(Of Integer)
            If Not IsNothing(Request.ClientFilters.Pages) AndAlso Request.ClientFilters.Pages.ContainsKey(oStm.oDtb.DbNam) AndAlso Not IsNothing(Request.ClientFilters.Pages(oStm.oDtb.DbNam)) Then
                For Each Pg In Request.ClientFilters.Pages(oStm.oDtb.DbNam)
                    If Pg.EntityIdx > 0 Then EidxLooping.Add(Pg.EntityIdx)
                Next
            End If

            Dim ENTc3ridim As Int16 = 0
            For Each IDXenty In EidxLooping
                ENTc3ridim += 1s
                oStm.SessionDTB.oScr.Ents(ENTc3ridim).idx = IDXenty
                oStm.SessionDTB.oScr.Ents(ENTc3ridim).DDe = oStm.oDtb.EntTbl(IDXenty)
                oStm.SessionDTB.oScr.Ents(ENTc3ridim).Grp = 3
                oStm.SessionDTB.oScr.Ents(ENTc3ridim).CurIdx = 0
            Next


            RGB_00.NSetEntsG3(oStm)

            ExecLayoutToClusterDo(oStm, BeamClustering, EidxLooping, ClusteringSourceENT, ClusteringDestinationENT, _
                ClusteringDestinationDDr, ENTidxMappingFriend, LabelingBlock, PagingDistinctMode, LabelingFailed)

            'Find the entities 
            If ClusteringGroupModeRij Then
                Dim ToOffs As Int16 = oStm.oDtb.DDr(ClusteringDestinationDDr).offs

                ' Source members left with no destination (relation 0) are set to NumberOfClusters
                ' + 1, the position of the NA member appended when this mode rebuilt the
                ' destination.
                Dim NewENTidxINent As Int32 = NumberOfClusters + 1

                oStm.SessionDTB.oEnt(ClusteringSourceENT).Index = ENTindexEnum.idx
                oStm.oDtb.ENT(ClusteringSourceENT).MoveFirst(oStm)
                Do While oStm.SessionDTB.oEnt(ClusteringSourceENT).Sidx <> 0

                    If oStm.oDtb.ENT(ClusteringSourceENT).B_RelMoreGet(oStm, ToOffs) = 0 Then

                        oStm.oDtb.ENT(ClusteringSourceENT).B_RelMoreSet(oStm, ToOffs, NewENTidxINent)
                    End If

                    oStm.oDtb.ENT(ClusteringSourceENT).MoveNext(oStm)

                Loop
                oStm.oDtb.ENT(ClusteringSourceENT).MoveFirst(oStm)


                oStm.oDtb.ENT(ClusteringSourceENT).ENT5saveBook(oStm, False)

            End If

            ' In memory mode the cached relation list of the source entity is reloaded under the
            ' entity's lock, so later reads see the new cluster assignments.
            If ServerSettings.Default.InMemory Then

                SyncLock oStm.oDtb.ENT(ClusteringSourceENT).SLK_TMP
                    Dim EntOusedMoreDim As Int16 = CType(oStm.oDtb.DDr(ClusteringDestinationDDr).offs - 4, Int16)
                    Dim myrifDB2 As New EMLXthreadClass(oStm.oDtb.ENT(ClusteringSourceENT), EntOusedMoreDim, oStm.SessionDTB.TMPloaded)
                    oStm.oDtb.ENT(ClusteringSourceENT).EntsMoreSidxList(EntOusedMoreDim) = myrifDB2.LoadEntsMoreSidx(Nothing)
                End SyncLock
            End If

            If Not ClusteringGroupModeNrow Then
                oStm.oDtb.DtbVerSet(0, True)
            End If

            OK.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)

            ResultsClusteringSet(oStm, BeamClustering, LabelingFailed)

        Catch ex As Exception
            Return Nothing
        Finally
            ' Indexes of both entities are rebuilt even when clustering failed. A failed run
            ' returns Nothing.
            Try
                ENTindex(oStm, ClusteringSourceENT)
                ENTindex(oStm, ClusteringDestinationENT)
            Catch

            End Try

        End Try


        Return OK

    End Function

    ''' <summary>
    ''' The same odometer walk over selected page members as ExecLayoutToBeamDo, run inline, with
    ''' one clustering pass for each combination. Features is sized on the first pass and kept for
    ''' later ones.
    ''' </summary>
    Private Function ExecLayoutToClusterDo(oStm As oStmType, BeamClustering As BeamClusteringModel, EidxLooping2 As List(Of Integer), _
        DDeSource As Int16, DDeTarget As Int16, DDrTarget As Int16, DDeTargetDic As Dictionary(Of Int32, Int32), LabelingBlock As Int32, _
        PagingDistinctMode As Boolean, ByRef LabelingFailed As Boolean) As Boolean

        Dim EidxLooping2Ridim As Int16

        Dim ENTn_min() As Integer
        Dim ENTn_MAX() As Integer
        Dim usEnded() As Integer

        Dim MultiThreader As New List(Of AutoResetEvent)

        Dim Features As Int32 = 0

        ' CycleCount counts the combinations actually processed, starting at 0. In paging-distinct
        ' mode it selects which page's set of destination members receives the labels.
        Dim CycleCount As Integer = -1

        Dim BeamFirstStep As Boolean

        Try

            If EidxLooping2.Count = 0 Then
                EidxLooping2Ridim = 0
            Else
                ReDim ENTn_MAX(EidxLooping2.Count - 1)
                ReDim ENTn_min(EidxLooping2.Count - 1)
                ReDim usEnded(EidxLooping2.Count - 1)
                EidxLooping2Ridim = -1


                For s1 As Int16 = 0 To EidxLooping2.Count - 1

                    Dim IDXenty As Int32 = EidxLooping2.Item(s1)
                    Dim ENTy As Int16 = oStm.oDtb.EntTbl(IDXenty)

                    'serve l'ultimo che sia selezionato 
                    For ENTn_MAX(s1) = oStm.oDtb.DDe(ENTy).xMax To oStm.oDtb.DDe(ENTy).xMin Step -1
                        If SelStatusQuery(oStm, ENTy, ENTn_MAX(s1)) Then
                            usEnded(s1) = ENTn_MAX(s1)
                            Exit For
                        End If
                    Next

                    'serve il primo che sia abilitato
                    For ENTn_MAX(s1) = oStm.oDtb.DDe(ENTy).xMin To usEnded(s1)
                        If SelStatusQuery(oStm, ENTy, ENTn_MAX(s1)) Then
                            ENTn_min(s1) = ENTn_MAX(s1)
                            EidxLooping2Ridim += 1
                            Exit For
                        End If
                    Next
                Next

                If EidxLooping2Ridim < EidxLooping2.Count - 1 Then

                    Return False
                End If

            End If

            BeamFirstStep = True

            Do While EidxLooping2Ridim >= 0

                Dim AA As Boolean = True

                SelPush(oStm, "Pop", False, Nothing, Nothing, Nothing, Nothing)

                For s1 As Int16 = 0 To EidxLooping2.Count - 1
                    Dim IDXenty As Int32 = EidxLooping2(s1)
                    Dim ENTy As Int16 = oStm.oDtb.EntTbl(IDXenty)
                    Dim EntMember As Int32 = ENTn_MAX(s1)

                    If SelStatusQuery(oStm, ENTy, EntMember) Then
                        oStm.SessionDTB.oScr.Ents(s1 + 1).CurIdx = EntMember
                        SelKeep(oStm, ENTy, EntMember)
                    Else

                        AA = False
                        Exit For
                    End If
                Next


                If AA Then
                    CycleCount += 1
                    If ExecLayoutToClusterDoDo(oStm, BeamClustering, BeamFirstStep, DDeSource, DDeTarget, DDrTarget, DDeTargetDic, Features, LabelingBlock, PagingDistinctMode, CycleCount, LabelingFailed) Then
                        BeamFirstStep = False
                    End If
                End If

                EidxLooping2Ridim = -1
                If EidxLooping2.Count > 0 Then
                    For s1 As Int16 = 0 To EidxLooping2.Count - 1
                        If ENTn_MAX(s1) = usEnded(s1) Then
                            ENTn_MAX(s1) = ENTn_min(s1)
                        Else
                            For ENTn_MAX(s1) = ENTn_MAX(s1) + 1 To usEnded(s1)
                                EidxLooping2Ridim = s1
                                Exit For
                            Next
                        End If
                        If ENTn_MAX(s1) > usEnded(s1) Then
                            ENTn_MAX(s1) = ENTn_min(s1)
                        End If
                        If EidxLooping2Ridim >= 0 Then Exit For
                    Next
                End If

            Loop

            oStm.oLay.LancioRunning = 0
            oStm.oLay.LancioBreak = 0

            Return True
        Finally
            If MultiThreader.Count > 0 Then WAIT_JOIN_HERE(MultiThreader)

            SelPush(oStm, "Pop", False, Nothing, Nothing, Nothing, Nothing)

        End Try

    End Function

    ''' <summary>
    ''' Runs the layout and clusters its rows into NumberOfClusters groups using the columns of the
    ''' Response, CovariateModel and Labeling blocks. It then renumbers the groups by their mean
    ''' labeling value and writes each source member's group through the relation. Labeling problems
    ''' set LabelingFailed and keep the raw cluster numbers.
    ''' </summary>
    Private Function ExecLayoutToClusterDoDo(oStm As oStmType, BeamClustering As BeamClusteringModel, BeamFirstStep As Boolean, _
        DDeSource As Int16, DDeTarget As Int16, DDrTarget As Int16, DDeTargetDic As Dictionary(Of Int32, Int32), _
        ByRef Features As Int32, LabelingBlock As Int32, PagingDistinctMode As Boolean, CycleCount As Integer, ByRef LabelingFailed As Boolean) As Boolean

        Dim Randomize As Boolean = BeamClustering.Randomize
        Dim NumberOfClusters As Integer = BeamClustering.NumberOfClusters


        Try
            oStm.oLay.ValuesCN = 0
            oStm.oLay.ValuesRN = 0
            Lancio(oStm, oStm.oLay.OBJtype, 1, True, False, Nothing, True, False, True, BeamFirstStep, False)
            If oStm.oLay.Semaforo < 2 OrElse oStm.oLay.LancioRunning <> 0 Then Return False

        Catch ex As Exception
            Return False
        Finally
            oStm.oLay.LancioRunning = 0
            oStm.oLay.LancioBreak = 0
        End Try


        If oStm.oLay.ValuesCN = 0 OrElse oStm.oLay.ValuesRN = 0 Then Return False

        ' The feature count is the total width of the clustered blocks. It is computed once and
        ' returned ByRef for the following combinations.
        If Features = 0 Then
            For Blk As Int16 = 1 To oStm.oLay.BlockNr
                Select Case oStm.oLay.Block(Blk).BeamBlock.BlockType
                    Case BeamBlockType.Response, BeamBlockType.CovariateModel, BeamBlockType.Labeling
                        Features += (oStm.oLay.Block(Blk).Bend - oStm.oLay.Block(Blk).Bini)
                    Case BeamBlockType.DependentCovariateModel

                End Select
            Next
        End If

        Dim MyClustering1 As New Clustering()

        ' One matrix row per spread row from 2 upward. Rows skipped as invalid stay all zero but
        ' still take part in clustering.
        Dim Clusters(oStm.oLay.SpreadRN - 2, Features - 1) As Double


        Dim Clustering_Count As Integer = -1
        For Blk As Int16 = 1 To oStm.oLay.BlockNr
            Select Case oStm.oLay.Block(Blk).BeamBlock.BlockType
                Case BeamBlockType.Response, BeamBlockType.CovariateModel, BeamBlockType.Labeling
                    For Pers As Integer = oStm.oLay.Block(Blk).Bini + 1 To oStm.oLay.Block(Blk).Bend
                        Clustering_Count = Clustering_Count + 1
                        For R As Integer = 2 To oStm.oLay.SpreadRN
                            Dim ValuesNrow As Integer = oStm.oLay.SpreadRatLng(7, R)
                            If oStm.oLay.ValuesROW(ValuesNrow).RowOk = 0 OrElse oStm.oLay.ValuesROW(ValuesNrow).sIdx = 0 Then Continue For
                            Clusters(R - 2, Clustering_Count) = CDbl(oStm.oLay.ValuesN(oStm.oLay.ValuesROW(ValuesNrow).Vrow, Pers))
                        Next
                    Next
                Case BeamBlockType.DependentCovariateModel

            End Select
        Next

        Dim ENTrifDest As Int16 = oStm.oDtb.DDr(DDrTarget).offs


        Dim ToModify As Boolean = False

        ' aaa holds one label per matrix row, with row R of the spread at index R - 2. A copy is
        ' kept so the raw labels can be restored if relabeling fails.
        Dim aaa() As Integer = MyClustering1.Cluster(Clusters, NumberOfClusters, Randomize)
        Dim LVPOsourceOLD(aaa.Length - 1) As Int32
        Array.Copy(aaa, LVPOsourceOLD, aaa.Length)

        Try
            Dim PrioridySumme As New Dictionary(Of Int32, Double)
            Dim PrioridyValues As New Dictionary(Of Int32, Double)
            For i = 0 To NumberOfClusters - 1
                PrioridySumme(i) = 0
                PrioridyValues(i) = 0
            Next


            ' Only labeling columns whose LTVG is "V" count. Each cluster gets the mean of those
            ' values over its rows.
            For Pers As Integer = oStm.oLay.Block(LabelingBlock).Bini + 1 To oStm.oLay.Block(LabelingBlock).Bend
                If CType(oStm.oLay.ValuesCOL(Pers).LTVG, String) = "V" Then
                    For R As Integer = 2 To oStm.oLay.SpreadRN
                        If oStm.oLay.SpreadRatLng(1, R) = 0 Then Continue For
                        Dim ValuesNrow As Integer = oStm.oLay.SpreadRatLng(7, R)
                        If oStm.oLay.ValuesROW(ValuesNrow).RowOk = 0 OrElse oStm.oLay.ValuesROW(ValuesNrow).sIdx = 0 Then Continue For
                        ValuesNrow = oStm.oLay.ValuesROW(ValuesNrow).Vrow

                        PrioridySumme(aaa(R - 2)) += oStm.oLay.ValuesN(ValuesNrow, Pers)
                        PrioridyValues(aaa(R - 2)) += 1
                    Next
                End If
            Next


            For i = 0 To NumberOfClusters - 1
                If PrioridyValues(i) > 0 Then PrioridySumme(i) = PrioridySumme(i) / PrioridyValues(i)
            Next

            ' Clusters are ranked by mean in ascending order, and the final label is
            ' NumberOfClusters - 1 - rank, so the highest mean becomes label 0. Example: means 5,
            ' 9 and 1 for clusters 0, 1 and 2 give new labels 1, 0 and 2. Array.Sort is not
            ' stable, so equal means may rank in any order.
            Dim QsortPriorityarray(NumberOfClusters - 1) As TPsrtType
            For i = 0 To NumberOfClusters - 1
                QsortPriorityarray(NumberOfClusters - 1 - i) = New TPsrtType(i, CDec(PrioridySumme(i)))
            Next
            Array.Sort(QsortPriorityarray, Function(e1 As TPsrtType, e2 As TPsrtType) e1.PriorityValue.CompareTo(e2.PriorityValue))

            Dim SortedDictionary(NumberOfClusters - 1) As Integer
            For i = 0 To NumberOfClusters - 1
                SortedDictionary(QsortPriorityarray(i).CL) = i
            Next

            Dim aaaOLD(aaa.Length - 1) As Int32
            Array.Copy(aaa, aaaOLD, aaa.Length)
            For i = 0 To aaa.Length - 1
                aaa(i) = NumberOfClusters - 1 - SortedDictionary(aaaOLD(i))
            Next

        Catch ex As Exception
            ' Any exception during relabeling marks the labeling as failed and puts back the raw
            ' labels from the clustering call.
            LabelingFailed = True

            Array.Copy(LVPOsourceOLD, aaa, LVPOsourceOLD.Length)
        End Try

        ' Reads each row member's current destination through the relation and writes the new one
        ' only when it differs, so members that did not change cause no write.
        For ihhh As Integer = 2 To oStm.oLay.SpreadRN
            If oStm.oLay.SpreadRatLng(1, ihhh) = 0 Then Continue For

            oStm.oDtb.ENT(DDeSource).BIdxSeek(oStm, oStm.oLay.SpreadRatLng(1, ihhh))
            If oStm.SessionDTB.oEnt(DDeSource).NoMatch Then Continue For
            Dim To0 As Integer = oStm.oDtb.ENT(DDeSource).B_RelMoreGet(ENTrifDest, oStm.SessionDTB.oEnt(DDeSource).Sidx)
            Dim To00 As Integer
            ' In paging-distinct mode the label is moved into the current page's set. Example:
            ' label 1 in cycle 2 with 4 clusters maps to entry 9.
            If Not PagingDistinctMode Then
                To00 = DDeTargetDic(aaa(ihhh - 2))
            Else
                To00 = DDeTargetDic(aaa(ihhh - 2) + CycleCount * NumberOfClusters)
            End If
            If To00 <> To0 Then
                ToModify = True
                oStm.oDtb.ENT(DDeSource).B_RelMoreSet(oStm, ENTrifDest, To00)
            End If
        Next
        ' The entity is saved once if any relation changed. The function then returns True, so
        ' the caller clears BeamFirstStep.
        If ToModify Then oStm.oDtb.ENT(DDeSource).ENT5saveBook(oStm, False)
        Return True

    End Function
    ''' <summary>
    ''' Puts a forecasting layout into oStm.oLay from the scenario's core layout. Totals are off and
    ''' the factor is 1 on every block, and each block gets its Beam settings by matching
    ''' CoreBlockID. Rows come from one entity, the first dimension of version iDDvRoot. The
    ''' function has no Return, so callers use oStm.oLay.
    ''' </summary>
    Public Function GetMyLayoutForBeam(oStm As oStmType, iDDvRoot As Int16, Obstime As Integer, BeamScenario As BeamScenarioModel, Optional ByRef OBSblk As Integer = 0) As LayoutType

        oStm.oLay = GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)

        TranslateLayout(oStm, BeamScenario.CoreLayout)

        oStm.oLay.DwnTot = 0
        oStm.oLay.RowDisplay(0) = 3

        For BlkIdx As Int16 = 1 To oStm.oLay.BlockNr
            oStm.oLay.Block(BlkIdx).tot = 0
            oStm.oLay.Block(BlkIdx).TotMode = 1
            oStm.oLay.Block(BlkIdx).RowTot = False
            oStm.oLay.Block(BlkIdx).factor = 1
            oStm.oLay.Block(BlkIdx).zeroShow = -1
            ' Response and CovariateModel blocks are aligned to the observation time entity. The
            ' Response block's index is reported through OBSblk, and when several Response blocks
            ' exist the last one wins.
            For Each ABB In BeamScenario.Blocks
                If ABB.BlockId <> oStm.oLay.Block(BlkIdx).CoreBlockID Then Continue For

                oStm.oLay.Block(BlkIdx).BeamBlock = ABB
                Select Case ABB.BlockType
                    Case BeamBlockType.Labeling
                        Exit Select
                    Case BeamBlockType.DependentCovariateModel
                        Exit Select
                    Case BeamBlockType.Response
                        oStm.oLay.Block(BlkIdx).AcrDDe = CType(Obstime, Short)
                        OBSblk = BlkIdx
                        Exit Select
                    Case BeamBlockType.CovariateModel
                        oStm.oLay.Block(BlkIdx).AcrDDe = CType(Obstime, Short)
                        Exit Select
                End Select
                Exit For
            Next
        Next


        oStm.oLay.EntsNr = 1

        oStm.oLay.Ents(1).idx = oStm.oDtb.DDv(iDDvRoot).Dims.dmh(1)
        oStm.oLay.Ents(1).Grp = 1

        oStm.oLay.EntsDwnNr = 1

    End Function

    ''' <summary>
    ''' Puts a clustering layout into oStm.oLay, with all rows and columns shown and the source
    ''' entity as the only row entity. The block whose Beam settings have Ranking set is returned
    ''' through LabelingBlock, and the last such block wins.
    ''' </summary>
    Public Function GetMyLayoutForCluster(oStm As oStmType, DDeSource As Int16, BeamClustering As BeamClusteringModel, ByRef LabelingBlock As Short) As LayoutType

        oStm.oLay = GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)

        TranslateLayout(oStm, BeamClustering.CoreLayout)

        oStm.oLay.DwnTot = 0
        oStm.oLay.RowsShowAll = True

        oStm.oLay.ColsShowAll = True
        oStm.oLay.RowDisplay(0) = 3

        For BlkIdx As Int16 = 1 To oStm.oLay.BlockNr
            oStm.oLay.Block(BlkIdx).tot = 0
            oStm.oLay.Block(BlkIdx).TotMode = 1
            oStm.oLay.Block(BlkIdx).RowTot = False
            oStm.oLay.Block(BlkIdx).factor = 1
            oStm.oLay.Block(BlkIdx).zeroShow = -1
            For Each ABB In BeamClustering.Blocks
                If ABB.BlockId <> oStm.oLay.Block(BlkIdx).CoreBlockID Then Continue For

                oStm.oLay.Block(BlkIdx).BeamBlock = ABB
                If Not ABB.Ranking Then
                    Exit For
                Else

                    LabelingBlock = BlkIdx
                    Exit For
                End If

            Next

        Next


        oStm.oLay.EntsNr = 1

        oStm.oLay.Ents(1).idx = oStm.oDtb.DDe(DDeSource).idx
        oStm.oLay.Ents(1).Grp = 1

        oStm.oLay.EntsDwnNr = 1
    End Function

    ''' <summary>
    ''' Returns True when the series exists. Otherwise it creates a series of ForecastPeriodsNr
    ''' values, filled with DefaultValue unless that value is 0, and returns False. ByRef lets the
    ''' new array reach the caller.
    ''' </summary>
    Private Function BeamCheckSerie(ByRef ThisSerie As Double(), ForecastPeriodsNr As Integer, DefaultValue As Double) As Boolean
        If Not IsNothing(ThisSerie) Then Return True
        ReDim ThisSerie(ForecastPeriodsNr - 1)
        If DefaultValue <> 0 Then
            For i = 0 To ForecastPeriodsNr - 1
                ThisSerie(i) = DefaultValue
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Replaces NaN or infinity with DefaultValue. Finite values are left as they are.
    ''' </summary>
    Private Sub BeamCheckValue(ByRef ThisValue As Double, DefaultValue As Double)
        If Double.IsInfinity(ThisValue) OrElse Double.IsNaN(ThisValue) Then ThisValue = DefaultValue
    End Sub

    ''' <summary>
    ''' Removes the clustering results file. A deletion error is ignored so that a missing file does
    ''' not stop the run.
    ''' </summary>
    Private Sub ResultsClusteringFilesClean(FilePath As String)

        Try
            BoardAsyncLogger.KillLogFile(FilePath & ".results", False)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' On Error Resume Next lets each deletion be tried even when an earlier one fails, for example
    ''' when the file does not exist.
    ''' </summary>
    Private Sub ResultsPredictiveFilesClean(FilePath As String, ModelXmlToo As Boolean)
        On Error Resume Next
        BoardAsyncLogger.KillLogFile(FilePath & ".results", False)
        FileKill(FilePath & ".xls")
        FileKill(FilePath & ".bmp")
        If ModelXmlToo Then
            FileKill(FilePath & ".xml")
        End If

    End Sub

    ''' <summary>
    ''' Reports progress for the main task and refreshes the user's last activity time, and the
    ''' database's exclusive-lock activity time when a lock is held. IsMyComputer skips reporting,
    ''' and errors are ignored so progress reporting never interrupts a job.
    ''' </summary>
    Private Sub BeamProgress(ByRef oStm As oStmType, MainTaskGuid As Guid, Pct As Byte, Optional wStr As String = "")
        If IsMyComputer Then Exit Sub
        Try


            If Not IsNothing(oStm) Then
                oStm.oUsr.LastActivityTime = Now()
                If Not IsNothing(oStm.oDtb.LK_ExclusiveUser) Then oStm.oDtb.LK_ExclusiveLastActivityTime = Now()
            End If

            Dim taskinfo As BoardTaskInfo
            ' The task list is looked up by the main task's id. Worker threads pass the guid
            ' captured at creation, so their reports update the same task.
            If NetTask.BoardTaskList.TryGetValue(MainTaskGuid, taskinfo) Then

                With taskinfo
                    .PercentCompleted = Pct
                    .CurrentOperationDescription = wStr
                End With
            End If
        Catch ex As Exception

        End Try
    End Sub
End Module
