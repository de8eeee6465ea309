' Computes one statistic or forecast per cell of a layout block from that cell's series of period
' values, and builds the catalog of functions a block can offer.
' BlockanalyticalFunctionsEnabledSet turns the enum below into the module-level list
' BlockAnalyticalFunctionsEnabled, with one set of option flags per entry. StatsValuesSet walks a
' dictionary that maps (row, column) to a period series, cuts each series according to where the
' time entity sits in the layout, and stores the result of StatsValuesSetDo in the layout.
' StatsValuesSetDo picks its method by function ID: LINQ aggregates, Extreme.Statistics
' regressions, formulas evaluated in a reusable spreadsheet model, or the forecasting model built
' by StatsARXmodel. Multi-period forecasts come from StatsARXgetForecast and StatsHoltWinters
' instead.
Imports BoardSharedStructures.Common
Imports BoardSharedStructures
Imports System.ComponentModel
Imports BoardUtilities
Imports BeamCommon
Imports System.Reflection

Public Module Z_Stats

    ''' <summary>
    ''' The numeric values are the IDs matched against BlockStatisticalFunctionID by
    ''' StatsValuesSetDo and StatsARXgetForecast. The Description text becomes the display name in
    ''' the enabled list and Category its group. Every value is at most 17800, so it fits the Short
    ''' ID field.
    ''' </summary>
    Public Enum BlockAnalyticalFunctionsEnum

        <Category("")>
        <Description("None")>
        None = 0

        <Category("Analytical Functions")>
        <Description("Time Length")>
        TimeLenght = 11000

        <Category("Analytical Functions")>
        <Description("Nascency")>
        Nascency = 11100

        <Category("Analytical Functions")>
        <Description("Recency")>
        Recency = 11200

        <Category("Analytical Functions")>
        <Description("Frequency")>
        Frequency = 11300

        <Category("Analytical Functions")>
        <Description("Dormancy")>
        Dormancy = 11400

        <Category("Analytical Functions")>
        <Description("First Value")>
        FirstValue = 11500

        <Category("Analytical Functions")>
        <Description("Last Value")>
        LastValue = 11600

        <Category("Analytical Functions")>
        <Description("Min Value")>
        MinValue = 11700

        <Category("Analytical Functions")>
        <Description("Min Not Zero Values")>
        MinNotZeroValues = 11800

        <Category("Analytical Functions")>
        <Description("Max Value")>
        MaxValue = 11900

        <Category("Analytical Functions")>
        <Description("Total")>
        Total = 12000

        <Category("Analytical Functions")>
        <Description("Average")>
        Average = 12100

        <Category("Analytical Functions")>
        <Description("Average Not Zero Values")>
        AverageNotZeroValues = 12200

        <Category("Analytical Functions")>
        <Description("Median")>
        Median = 12300

        <Category("Analytical Functions")>
        <Description("Median Not Zero Values")>
        MedianNotZeroValues = 12310

        ''' <summary>
        ''' Time Series members produce multi-period output through StatsARXgetForecast and
        ''' StatsHoltWinters; StatsValuesSetDo returns 0 for them.
        ''' </summary>
        <Category("Time Series")>
        <Description("IdsiARX Forecast")>
        IdsiARXforecast = 15000

        <Category("Time Series")>
        <Description("IdsiARX Naive")>
        IdsiARXnaive = 15100

        <Category("Time Series")>
        <Description("Holt-Winters")>
        HoltWinters = 15150

        <Category("Time Series")>
        <Description("Linear Regression")>
        SimpleRegression = 15200

        <Category("Time Series")>
        <Description("Multiple Linear Regression")>
        LinearRegression = 15300


        ''' <summary>
        ''' Statistical Functions members yield one number per cell from StatsValuesSetDo.
        ''' </summary>
        <Category("Statistical Functions")>
        <Description("Next Value [IdsiARX Naive]")>
        NextValueIdsiARXnaive = 17000

        <Category("Statistical Functions")>
        <Description("Next Value [Linear Regression]")>
        NextValueEO = 17100

        <Category("Statistical Functions")>
        <Description("Next Value [Excel]")>
        NextValueExcel = 17200

        <Category("Statistical Functions")>
        <Description("Growth %")>
        GrowthPct = 17300

        <Category("Statistical Functions")>
        <Description("Volatility")>
        Volatility = 17400

        <Category("Statistical Functions")>
        <Description("Standard Deviation")>
        StandardDeviationEO = 17500

        <Category("Statistical Functions")>
        <Description("Standard Deviation [Excel-S]")>
        StandardDeviationExcelS = 17600

        <Category("Statistical Functions")>
        <Description("Standard Deviation [Excel-P]")>
        StandardDeviationExcelP = 17700

        <Category("Statistical Functions")>
        <Description("R Squared")>
        RSquared = 17800

    End Enum

    ''' <summary>
    ''' Replaced on each call to BlockanalyticalFunctionsEnabledSet and Nothing until that sub has
    ''' run once.
    ''' </summary>
    Public BlockAnalyticalFunctionsEnabled As List(Of BlockStatisticalFunctionsEnablingProperties)
    ''' <summary>
    ''' Used by StatsARXmodel when ConfidencePct is 0. It is divided by 100 there, so 75 becomes a
    ''' 0.75 confidence level.
    ''' </summary>
    Public Const ANALYTICAL_FUNCTIONS_CONFIDENCE_PCT_DEF As Int16 = 75

    ''' <summary>
    ''' Each call builds a fresh list, so repeated calls do not duplicate entries. Entries follow
    ''' the order returned by Enum.GetValues, which is ascending by value.
    ''' </summary>
    Public Sub BlockanalyticalFunctionsEnabledSet()
        'Imposta/resetta la lista delle analytical functions che si possono applicare al Layout Block per ogni Block Grid
        BlockAnalyticalFunctionsEnabled = New List(Of BlockStatisticalFunctionsEnablingProperties)
        For Each iENUM As BlockAnalyticalFunctionsEnum In [Enum].GetValues(GetType(BlockAnalyticalFunctionsEnum))
            Select Case iENUM
                ' The three spreadsheet-backed functions land in this empty case and are never
                ' added. They therefore cannot be picked from the list, even though
                ' StatsValuesSetDo can still compute them.
                Case BlockAnalyticalFunctionsEnum.StandardDeviationExcelP,
                  BlockAnalyticalFunctionsEnum.StandardDeviationExcelS,
                  BlockAnalyticalFunctionsEnum.NextValueExcel
                Case Else
                    Dim here As New BlockStatisticalFunctionsEnablingProperties

                    With here
                        .Name = BoardSilverlightSharedStructures.EnumUtils.GetDescription(iENUM)
                        .Category = BoardSilverlightSharedStructures.EnumUtils.GetCategory(iENUM)
                        ' Casts the enum value to Short for the ID field, e.g. Median becomes
                        ' 12300.
                        .ID = CType(CType(iENUM, BlockAnalyticalFunctionsEnum), Short)

                        ' Cycle is False for every member. TimeRange and IgnorePeriods are True
                        ' for all members except None. IdsiARX is True only for IdsiARXforecast,
                        ' IdsiARXnaive and NextValueIdsiARXnaive.
                        Select Case iENUM
                            Case BlockAnalyticalFunctionsEnum.None
                                .TimeRange = False
                                .IgnorePeriods = False
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.TimeLenght
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.Dormancy
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.Frequency
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.Recency
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.Nascency
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False

                            Case BlockAnalyticalFunctionsEnum.FirstValue
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.LastValue
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.MinValue
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.MinNotZeroValues
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.MaxValue
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.Total
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.Average
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.AverageNotZeroValues
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.Median
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.MedianNotZeroValues
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False

                            ' This is the only entry with Covariates True, and it also enables
                            ' RelatedBlocks and IdsiARX.
                            Case BlockAnalyticalFunctionsEnum.IdsiARXforecast
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = True
                                .Covariates = True
                                .IdsiARX = True
                            Case BlockAnalyticalFunctionsEnum.IdsiARXnaive
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = True
                            Case BlockAnalyticalFunctionsEnum.HoltWinters
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.SimpleRegression
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.LinearRegression
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = True
                                .Covariates = False
                                .IdsiARX = False
                                ' Continue For jumps past the Add below, so LinearRegression is
                                ' left out of the enabled list after its flags are set.
                                Continue For

                            Case BlockAnalyticalFunctionsEnum.NextValueIdsiARXnaive
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = True
                            Case BlockAnalyticalFunctionsEnum.NextValueEO
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.NextValueExcel
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.GrowthPct
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.Volatility
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.StandardDeviationEO
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.StandardDeviationExcelS
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            Case BlockAnalyticalFunctionsEnum.StandardDeviationExcelP
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = False
                                .Covariates = False
                                .IdsiARX = False
                            ' RelatedBlocks is True here, as it is for IdsiARXforecast and
                            ' LinearRegression.
                            Case BlockAnalyticalFunctionsEnum.RSquared
                                .TimeRange = True
                                .IgnorePeriods = True
                                .Cycle = False
                                .RelatedBlocks = True
                                .Covariates = False
                                .IdsiARX = False

                        End Select

                    End With
                    ' Reached for every member except the three excluded above and
                    ' LinearRegression.
                    BlockAnalyticalFunctionsEnabled.Add(here)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Writes one result into SL.ValuesN for each (row, column) key of VPeriods, with the column
    ''' shifted by BERColIni. How much of each series is used depends on whether time runs across
    ''' the columns, down the rows, or neither.
    ''' </summary>
    Public Sub StatsValuesSet(ByVal SL As TYPES_Layout.LayoutType,
                              ByVal oDDv As TYPES_DB.DDvType,
                              ByVal XlsStats As FarPoint.Win.Spread.Model.DefaultSheetDataModel,
                              ByVal HereAnalyticalFunction As BlockStatisticalFunctionProperties,
                              ByVal VPeriods As Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Integer), Double()),
                              ByVal TimeDDeLogic As Short,
                              ByVal TimeDDeXmin As Integer,
                              ByVal FirstPeriodIdx As Integer,
                              ByVal NrCycle As Integer,
                              ByVal NrCycleLogic As Integer,
                              ByVal wLastLogic As Integer,
                              ByVal wOffset As Integer,
                              ByVal BERColIni As Integer)
        ' The eidx and idx positions below are turned into offsets from this first period.
        Dim idxFirstPeriod As Integer = FirstPeriodIdx
        For Each key As BoardUtilities.TypedPairFast(Of Integer, Integer) In VPeriods.Keys
            ' Time across columns. Example with FirstPeriodIdx 10 and NrCycle 12: eidx 21 gives
            ' offset 11 = NrCycle - 1, so the full series is used. eidx 13 gives offset 3, so the
            ' first 4 values are used when wLastLogic is at least 3. eidx 22 gives offset 12,
            ' which ends the sub.
            If SL.EntsAcrNr > 0 AndAlso SL.ValuesCOL(key.Second + BERColIni).DDe = TimeDDeLogic Then
                'Layout orientato per colonna di entita tempo (o colonna tempo afferente)
                If SL.ValuesCOL(key.Second + BERColIni).eidx - idxFirstPeriod = NrCycle - 1 Then
                    SL.ValuesN(key.First, key.Second + BERColIni) = StatsValuesSetDo(oDDv, XlsStats, VPeriods(key), HereAnalyticalFunction, wOffset)
                ElseIf SL.ValuesCOL(key.Second + BERColIni).eidx - idxFirstPeriod > NrCycle - 1 Then
                    ' This is Exit Sub, not a skip, so every key still pending in the dictionary's
                    ' enumeration stays unwritten once one column lies past the cycle.
                    Exit Sub
                ElseIf (SL.ValuesCOL(key.Second + BERColIni).eidx - idxFirstPeriod) <= wLastLogic Then
                    ' A VB array bound is the upper index, so offset 3 gives 4 elements. Math.Min
                    ' limits the copy to a shorter source series and leaves the remaining elements
                    ' 0.
                    Dim newD(SL.ValuesCOL(key.Second + BERColIni).eidx - idxFirstPeriod) As Double
                    Array.Copy(VPeriods(key), 0, newD, 0, Math.Min(VPeriods(key).Length, newD.Length))
                    ' Offsets above wLastLogic match no branch, and their cell is left unchanged.
                    SL.ValuesN(key.First, key.Second + BERColIni) = StatsValuesSetDo(oDDv, XlsStats, newD, HereAnalyticalFunction, wOffset)
                End If
            ElseIf SL.EntsDwnNr > 0 AndAlso SL.Ents(SL.EntsDwnNr).DDe = TimeDDeLogic Then
                'Layout orientato lungo la righe di un'entita tempo
                If SL.ValuesROW(key.First).rife > 0 Then
                    ' nx indexes NED. Math.Abs discards the sign of idx. rx is the physical row
                    ' that receives the value, which can differ from key.First.
                    Dim nx As Integer = SL.ValuesROW(key.First).rife
                    Dim xAbs = Math.Abs(SL.NED(nx).idx)
                    Dim rx As Integer = SL.ValuesROW(key.First).Vrow
                    ' Same three-way rule as the column branch, using the element position xAbs in
                    ' place of eidx.
                    If xAbs - idxFirstPeriod = NrCycle - 1 Then
                        SL.ValuesN(rx, key.Second + BERColIni) = StatsValuesSetDo(oDDv, XlsStats, VPeriods(key), HereAnalyticalFunction, wOffset)
                    ElseIf xAbs - idxFirstPeriod > NrCycle - 1 Then
                        Exit Sub
                    ElseIf xAbs - idxFirstPeriod <= wLastLogic Then
                        Dim newD(xAbs - idxFirstPeriod) As Double
                        Array.Copy(VPeriods(key), 0, newD, 0, Math.Min(VPeriods(key).Length, newD.Length))
                        SL.ValuesN(rx, key.Second + BERColIni) = StatsValuesSetDo(oDDv, XlsStats, newD, HereAnalyticalFunction, wOffset)
                    End If
                End If
            Else
                'Layout piu generico verifica se necessario ridimensionare l'intervallo 
                'Ed in alternativa considera gli ultimi n Periodi
                SL.ValuesN(key.First, key.Second + BERColIni) = StatsValuesSetDo(oDDv, XlsStats, VPeriods(key), HereAnalyticalFunction, wOffset)
            End If
        Next


    End Sub
    ''' <summary>
    ''' Drops leading zeros only; zeros after the first non-zero value stay. For example,
    ''' {0,0,3,0,5} becomes {3,0,5}, and an all-zero input gives an empty array.
    ''' </summary>
    Private Function YEX(ByVal Y() As Double) As Double()
        Return Y.SkipWhile(Function(v) v = 0).ToArray
    End Function
    ''' <summary>
    ''' Removes every zero in two passes: count the non-zero values, size the array exactly, then
    ''' fill it. {0,3,0,5} gives {3,5}; with no non-zero values the bound is -1, which gives an
    ''' empty array.
    ''' </summary>
    Private Function YEXnoZeros(ByVal Y() As Double) As Double()
        Dim nrz As Integer = 0
        For i = 0 To Y.Length - 1
            If Y(i) <> 0 Then nrz += 1
        Next
        Dim X(nrz - 1) As Double
        ' Reset to -1 so the increment before each write puts the first kept value at index 0.
        nrz = -1
        For i = 0 To Y.Length - 1
            If Y(i) <> 0 Then
                nrz += 1
                X(nrz) = Y(i)
            End If
        Next
        Return X
    End Function
    ''' <summary>
    ''' Returns one number for series Y, chosen by BlockStatisticalFunctionID. Any exception inside
    ''' the Try becomes NaN. An ID with no returning case falls through to the Function's default
    ''' result, 0.
    ''' </summary>
    Private Function StatsValuesSetDo(ByVal oDDv As TYPES_DB.DDvType,
                                      ByVal XlsStats As FarPoint.Win.Spread.Model.DefaultSheetDataModel,
                                      ByVal Y() As Double,
                                      ByVal HereAnalyticalFunction As BlockStatisticalFunctionProperties,
                                      ByVal wOffset As Integer) As Double

        ' Empty and all-zero series return 0 before any function-specific code. Every case below
        ' therefore sees at least one non-zero value, unless the last-period trim removes it.
        If Y.Length = 0 Then Return 0
        ' Min and Max are both 0 only when every element is 0.
        If Y.Min = 0 AndAlso Y.Max = 0 Then Return 0

        Try
            'Rimuove l'ultimo periodo dall'array Y(x)
            If HereAnalyticalFunction.IgnoreLastPeriod Then
                ' Trimming a one-element series would leave nothing, so 0 is returned instead.
                If Y.Length < 2 Then Return 0
                ' ReDim Preserve allocates a shorter array and rebinds the local Y. Because Y is
                ' passed ByVal, the caller's array still has its last element.
                ReDim Preserve Y(Y.Length - 2)
            End If

            Select Case HereAnalyticalFunction.BlockStatisticalFunctionID

                'Analytical Functions

                Case BlockAnalyticalFunctionsEnum.TimeLenght
                    '--------------------------------------------
                    Return Y.Count

                ' Counts the zero periods. For {0,4,0,2}, Dormancy and Frequency both give 2.
                Case BlockAnalyticalFunctionsEnum.Dormancy
                    '--------------------------------------------
                    Return Y.Count(Function(v) v = 0)

                Case BlockAnalyticalFunctionsEnum.Frequency
                    '--------------------------------------------
                    Return Y.Count(Function(v) v <> 0)


                ' Scans from the end. The result is the distance of the last non-zero period from
                ' the end, counting that period: {5,0,0} gives 3, and a non-zero last period gives
                ' 1. If trimming left only zeros, the loop finds nothing and the function returns
                ' 0.
                Case BlockAnalyticalFunctionsEnum.Recency
                    '--------------------------------------------
                    For i = Y.Length - 1 To 0 Step -1
                        If Y(i) <> 0 Then Return Y.Length - i
                    Next

                ' Scans from the start. {0,4,0} gives 3 - 1 = 2, the number of periods from the
                ' first non-zero one through the end.
                Case BlockAnalyticalFunctionsEnum.Nascency
                    '--------------------------------------------
                    For i = 0 To Y.Length - 1
                        If Y(i) <> 0 Then Return Y.Length - i
                    Next

                ' First and Last with a predicate throw when no element matches, which the Catch
                ' turns into NaN.
                Case BlockAnalyticalFunctionsEnum.FirstValue
                    '--------------------------------------------
                    Return Y.First(Function(v) v <> 0)

                Case BlockAnalyticalFunctionsEnum.LastValue
                    '--------------------------------------------
                    Return Y.Last(Function(v) v <> 0)

                Case BlockAnalyticalFunctionsEnum.MinValue
                    '--------------------------------------------
                    Return Y.Min

                ' Double.MaxValue is a sentinel; if no non-zero value replaced it, the result is
                ' 0. Negative values count as non-zero, so {0,-3,2} gives -3.
                Case BlockAnalyticalFunctionsEnum.MinNotZeroValues
                    'restituisce il Min diverso da zero
                    '--------------------------------------------
                    Dim Min As Double = Double.MaxValue
                    For Each i In Y
                        If i <> 0 Then Min = Math.Min(Min, i)
                    Next
                    If Min = Double.MaxValue Then Min = 0
                    Return Min

                Case BlockAnalyticalFunctionsEnum.MaxValue
                    '--------------------------------------------
                    Return Y.Max

                Case BlockAnalyticalFunctionsEnum.Total
                    '--------------------------------------------
                    Return Y.Sum

                ' Only leading zeros are skipped; inner and trailing zeros still count.
                ' {0,0,2,4,0} averages {2,4,0}, which is 2. Averaging an empty sequence throws,
                ' which gives NaN.
                Case BlockAnalyticalFunctionsEnum.Average
                    '--------------------------------------------
                    Return Y.SkipWhile(Function(v) v = 0).Average

                ' Zeros add nothing to the sum, so this is the mean of the non-zero values:
                ' {0,2,4} gives 6 / 2 = 3.
                Case BlockAnalyticalFunctionsEnum.AverageNotZeroValues
                    '--------------------------------------------
                    Return Y.Sum / Y.Count(Function(v) v <> 0)

                ' Median of the series after its leading zeros are removed.
                Case BlockAnalyticalFunctionsEnum.Median
                    '--------------------------------------------
                    Return Extreme.Statistics.Stats.Median(YEX(Y))

                ' Median of only the non-zero values, wherever they fall.
                Case BlockAnalyticalFunctionsEnum.MedianNotZeroValues
                    '--------------------------------------------
                    Return Extreme.Statistics.Stats.Median(YEXnoZeros(Y))


                    'TimeSeries

                Case BlockAnalyticalFunctionsEnum.IdsiARXforecast
                ' Like IdsiARXforecast just above, these time-series cases have no body, so
                ' StatsValuesSetDo returns 0 for them.
                Case BlockAnalyticalFunctionsEnum.IdsiARXnaive
                Case BlockAnalyticalFunctionsEnum.HoltWinters
                Case BlockAnalyticalFunctionsEnum.SimpleRegression
                Case BlockAnalyticalFunctionsEnum.LinearRegression


                    'Statistical Function

                Case BlockAnalyticalFunctionsEnum.NextValueIdsiARXnaive
                    '--------------------------------------------
                    If HereAnalyticalFunction.TimeEntityIdx = 0 Then HereAnalyticalFunction.TimeEntityIdx = oDDv.time
                    ' TimeEntityIdx has just been filled from oDDv.time when it was 0, so
                    ' StatsARXmodel can choose a sampling type. The call asks for 1 + wOffset
                    ' periods with the naive builder forced and no covariates, and takes the last
                    ' one. So wOffset 0 gives one step ahead, and wOffset 2 gives three steps
                    ' ahead.
                    Return StatsARXgetValueAt(Y, HereAnalyticalFunction, 1 + wOffset, True, Nothing)

                Case BlockAnalyticalFunctionsEnum.NextValueExcel '[TREND]
                    '--------------------------------------------
                    Return StatsXlsGetResult(XlsStats, Y, "TREND(B1:B" & Y.Length.ToString & ",C1:C" & Y.Length.ToString & "," & (Y.Length + 1).ToString & ")", True)

                Case BlockAnalyticalFunctionsEnum.NextValueEO
                    '--------------------------------------------
                    Dim YEXx() As Double = YEX(Y)
                    ' Fits y against x = 1..n on the series without leading zeros, then evaluates
                    ' the line at n + 1 + wOffset.
                    Return EO_SimpleRegression(YEXx).GetRegressionLine.ValueAt(YEXx.Length + 1 + wOffset)

                ' Growth is the regression slope as a percentage of the second-to-last value.
                ' {2,4,6} has slope 2 and previous value 4, which gives 50.
                Case BlockAnalyticalFunctionsEnum.GrowthPct
                    '--------------------------------------------
                    Dim YEXx() As Double = YEX(Y)
                    ' Fewer than two values after trimming leading zeros gives NaN.
                    If YEXx.Length < 2 Then Return Double.NaN

                    '--------------------------------------------
                    Dim vPre As Double = YEXx.ElementAt(YEXx.Length - 2)
                    ' A previous value of 0 falls back to the mean. If that is also 0, the result
                    ' is 0 rather than a division by zero.
                    If vPre = 0 Then vPre = YEXx.Average
                    If vPre = 0 Then
                        Return 0
                    Else
                        Dim xReg As Extreme.Mathematics.Curves.Polynomial = EO_SimpleRegression(YEXx).GetRegressionLine
                        ' A fitted straight line has the same slope at every x, so SlopeAt(n)
                        ' equals the regression slope.
                        Return 100 * xReg.SlopeAt(YEXx.Length) / vPre
                    End If

                Case BlockAnalyticalFunctionsEnum.Volatility
                    '--------------------------------------------
                    Dim YEXx() As Double = YEX(Y)
                    ' Standard error of the intercept-only model from EO_LinearRegression over the
                    ' trimmed series, given as a percentage of the series mean.
                    Return EO_LinearRegression(YEXx).StandardError / YEXx.Average * 100

                Case BlockAnalyticalFunctionsEnum.StandardDeviationEO
                    ' Same intercept-only model, with the standard error left unscaled.
                    Return EO_LinearRegression(YEX(Y)).StandardError

                Case BlockAnalyticalFunctionsEnum.StandardDeviationExcelS '[STDEV]
                    Dim YEXx() As Double = YEX(Y)
                    ' XValuesSet False keeps the sheet at two columns: the formula in A1 and the
                    ' values in B1:Bn.
                    Return StatsXlsGetResult(XlsStats, YEXx, "STDEV(B1:B" & YEXx.Length.ToString & ")", False)
                Case BlockAnalyticalFunctionsEnum.StandardDeviationExcelP '[STDEVP]
                    Dim YEXx() As Double = YEX(Y)
                    Return StatsXlsGetResult(XlsStats, YEXx, "STDEVP(B1:B" & YEXx.Length.ToString & ")", False)

                Case BlockAnalyticalFunctionsEnum.RSquared
                    ' R squared of the straight-line fit of the trimmed series against x = 1..n.
                    Return EO_SimpleRegression(YEX(Y)).RSquared

            End Select
        Catch ex As Exception
            ' Any failure in the cases above (no matching element, empty average, regression
            ' error) is reported as NaN rather than thrown.
            Return Double.NaN
        End Try

    End Function

    ''' <summary>
    ''' Uses the supplied sheet model as scratch space. Values go into column B, optional x values
    ''' 1..n into column C, and the formula into A1; the recalculated A1 is returned.
    ''' </summary>
    Private Function StatsXlsGetResult(ByVal XlsStats As FarPoint.Win.Spread.Model.DefaultSheetDataModel,
                                       ByVal Y() As Double,
                                       ByVal Formula00 As String, ByVal XValuesSet As Boolean) As Double
        ' The sheet is resized and the formula written only when its row count differs from Y's
        ' length. Otherwise the existing layout and formula stay, and only column B is rewritten.
        If XlsStats.RowCount <> Y.Length Then
            XlsStats.RowCount = Y.Length
            ' CInt(True) is -1 in VB. So this gives 3 columns (formula, values, x values) when
            ' XValuesSet is True, and 2 columns otherwise.
            XlsStats.ColumnCount = 2 - CInt(XValuesSet)
            XlsStats.SetFormula(0, 0, Formula00)
            If XValuesSet Then
                For i = 1 To Y.Length
                    ' Column index 2 is C. x runs from 1 so that row r holds x = r + 1 beside its
                    ' value in B.
                    XlsStats.SetValue(i - 1, 2, i)
                Next
            End If
        End If

        For i = 0 To Y.Length - 1
            XlsStats.SetValue(i, 1, Y(i))
        Next

        ' Recalculating is what makes A1 reflect the values just written.
        XlsStats.RecalculateAll()

        Try
            ' A result in A1 that cannot convert to Double gives NaN.
            Return XlsStats.GetValue(0, 0)
        Catch ex As Exception
            Return Double.NaN
        End Try

    End Function
    ''' <summary>
    ''' Returns PeriodsLenght future values for the time-series IDs. HoltWinters and any other ID
    ''' match no case, and the regression branches swallow exceptions, so in those cases the result
    ''' is Nothing.
    ''' </summary>
    Public Function StatsARXgetForecast(ByVal Y() As Double,
                                        ByVal ThisBlockFunctionAnalytical As BlockStatisticalFunctionProperties,
                                        ByVal PeriodsLenght As Integer,
                                        ByVal NaiveForced As Boolean,
                                        ByVal lstCovariate As List(Of Z_Stats.CovariatesParamsType)) As Double()
        Select Case ThisBlockFunctionAnalytical.BlockStatisticalFunctionID

            Case BlockAnalyticalFunctionsEnum.IdsiARXforecast, BlockAnalyticalFunctionsEnum.IdsiARXnaive
                ' The whole IdsiARX forecast, which is multivariate when lstCovariate has items.
                Return StatsARXmodel(Y, ThisBlockFunctionAnalytical, PeriodsLenght, NaiveForced, lstCovariate).Forecasted.ToArray
            Case BlockAnalyticalFunctionsEnum.SimpleRegression
                Try
                    ' Leading zeros are dropped, and the line is fitted with an intercept against
                    ' x = 1..n.
                    Dim yrg As Double() = YEX(Y)
                    Dim xrg = eoGetDoubleArray(1, yrg.Length)

                    Dim sm = New Extreme.Statistics.SimpleRegressionModel(yrg, xrg)
                    sm.NoIntercept = False
                    sm.Compute()
                    Dim reg As Extreme.Mathematics.Curves.Polynomial = sm.GetRegressionLine

                    Dim yReg(PeriodsLenght - 1) As Double
                    For i = 0 To PeriodsLenght - 1
                        ' Future x values continue after the data: with 5 values and PeriodsLenght
                        ' 3, the line is read at x = 6, 7 and 8.
                        yReg(i) = reg.ValueAt(i + yrg.Length + 1)
                    Next
                    Return yReg
                Catch ex As Exception

                End Try

            ' Regresses the series on each covariate, but returns only a fit measure, not
            ' forecasts.
            Case BlockAnalyticalFunctionsEnum.LinearRegression
                Try
                    Dim yrg() As Double = YEX(Y)

                    Dim lstNvars As New List(Of Extreme.Statistics.NumericalVariable)
                    For Each kvp In lstCovariate
                        Dim xvec(yrg.Length - 1) As Double
                        ' The offset Y.Length - yrg.Length skips as many leading covariate values
                        ' as leading zeros were dropped from Y, so the rows stay aligned. For Y of
                        ' 10 with 3 leading zeros, covariate positions 3 to 9 are copied.
                        Z_Common.MyCopyMemory(xvec, 0, kvp.dat, Y.Length - yrg.Length, yrg.Length)
                        Dim xvec_Var As New Extreme.Statistics.NumericalVariable(xvec)
                        lstNvars.Add(xvec_Var)
                    Next


                    Dim yVec_Var As New Extreme.Statistics.NumericalVariable("y", yrg)

                    Dim xVec_Varx() As Extreme.Statistics.NumericalVariable = lstNvars.ToArray

                    Dim sm = New Extreme.Statistics.LinearRegressionModel(yVec_Var, xVec_Varx)

                    sm.NoIntercept = False
                    ' With an empty covariate list the model has no independent variables, and
                    ' standardizing is switched off.
                    If sm.IndependentVariables.Count = 0 Then sm.Standardize = False
                    sm.Compute()

                    Dim yReg(PeriodsLenght - 1) As Double
                    ' Only the last slot is set, to adjusted R squared times 100; the earlier
                    ' slots stay 0.
                    yReg(PeriodsLenght - 1) = sm.AdjustedRSquared * 100
                    Return yReg
                Catch ex As Exception

                End Try


        End Select
    End Function

    ''' <summary>
    ''' Builds a forecast of ValueAt periods and returns its last point, at index ValueAt - 1.
    ''' </summary>
    Private Function StatsARXgetValueAt(ByVal Y() As Double, ByVal ThisBlockFunctionAnalytical As BlockStatisticalFunctionProperties, ByVal ValueAt As Integer, ByVal NaiveForced As Boolean, ByVal lstCovariate As List(Of Z_Stats.CovariatesParamsType)) As Double

        Return StatsARXmodel(Y, ThisBlockFunctionAnalytical, ValueAt, NaiveForced, lstCovariate).Forecasted(ValueAt - 1)

    End Function

    ''' <summary>
    ''' Builds and trains a forecasting model on Y and returns its ForecastSeries of PeriodsLenght
    ''' periods at the configured confidence. A non-empty covariate list selects the multivariate
    ''' path.
    ''' </summary>
    Private Function StatsARXmodel(ByVal Y() As Double,
                                   ByVal ThisBlockFunctionAnalytical As BlockStatisticalFunctionProperties,
                                   ByVal PeriodsLenght As Integer,
                                   ByVal NaiveForced As Boolean,
                                   ByVal lstCovariate As List(Of Z_Stats.CovariatesParamsType)) As ForecastSeries

        'Considers "Y" as a series of only positive values
        Dim PositiveValues As Boolean = ThisBlockFunctionAnalytical.PositiveValues

        'Set confidence to default if confidence is unset
        Dim Confidence As Double = ThisBlockFunctionAnalytical.ConfidencePct
        ' A ConfidencePct of 0 means unset. The value is a percentage and is divided by 100 at the
        ' Forecast call.
        If Confidence = 0 Then Confidence = ANALYTICAL_FUNCTIONS_CONFIDENCE_PCT_DEF

        'Set the timeperiod of evaluation
        Dim SamplingType As SamplingEnum
        ' Only these TimeEntityIdx values map to a sampling frequency. Both 1 and 2 map to
        ' monthly, and any other value, including 0, gives UNKNOWN.
        Select Case ThisBlockFunctionAnalytical.TimeEntityIdx
            Case 1
                SamplingType = SamplingEnum.MONTHLY
            Case 2
                SamplingType = SamplingEnum.MONTHLY
            Case 3
                SamplingType = SamplingEnum.QUARTERLY
            Case 6
                SamplingType = SamplingEnum.YEARLY
            Case 7
                SamplingType = SamplingEnum.DAILY
            Case 8
                SamplingType = SamplingEnum.WEEKLY
            Case Else
                SamplingType = SamplingEnum.UNKNOWN
        End Select

        ' A list that is Nothing or empty takes the univariate path below.
        If Not IsNothing(lstCovariate) AndAlso lstCovariate.Count > 0 Then
            'MULTIVARIATE TECHNIQUE

            Dim oT As New SimpleSeries(Y, SamplingType, PositiveValues)
            ' The series is labeled before covariates are attached and before a builder is chosen
            ' from it.
            BeamCommon.LabelingTS.Label(oT, True)


            Dim oTcovariateList As New List(Of SimpleCovariate)
            For Each Covariate In lstCovariate

                ' The full dat array is attached as history, together with the block's IsForced
                ' flag and MaxLag.
                Dim oC As New SimpleCovariate(Covariate.dat, 0, 0,
                                              Covariate.BeamBlock.IsForced, Covariate.BeamBlock.MaxLag)
                'Add Covariate to the series
                oT.AddCovariate(oC)

                'Add Forecasted Covariate to the list
                Dim ForecastedCovariate(PeriodsLenght - 1) As Double
                ' Future covariate values start right after Y's history. For Y of 24 values and
                ' PeriodsLenght 6 this copies dat(24) to dat(29), so dat is read up to index
                ' Y.Length + PeriodsLenght - 1.
                Z_Common.MyCopyMemory(ForecastedCovariate, 0, Covariate.dat, Y.Length, PeriodsLenght)

                oTcovariateList.Add(New SimpleCovariate(ForecastedCovariate, 0, 0,
                                                        False, 2))

            Next

            ' The factory chooses the builder from the labeled series. The forecast gets the
            ' future covariates in the order the covariates were added.
            Dim builder As BeamForecasting2.IModelBuilder = BeamForecasting2.ModelBuilderFactory.GetModelBuilder(Nothing, oT)
            builder.Init(oT, PeriodsLenght, True)
            StatsARXmodel = builder.Train().Forecast(oTcovariateList.ToArray, New Double() {}, Confidence / 100)

        Else
            Dim oT As New SimpleSeries(Y, SamplingType, PositiveValues)
            BeamCommon.LabelingTS.Label(oT, True)

            Dim builder As BeamForecasting2.IModelBuilder
            ' NaiveForced skips the factory and uses the naive builder.
            If NaiveForced Then
                builder = New BeamForecasting2.Naive.ModelBuilder(False)
            Else
                builder = BeamForecasting2.ModelBuilderFactory.GetModelBuilder(Nothing, oT)
            End If
            builder.Init(oT, PeriodsLenght, True)
            StatsARXmodel = builder.Train().Forecast(Confidence / 100)

        End If

    End Function

    ''' <summary>
    ''' Forecasts periods firstFCT to LastFCT from HereObservedValues, using the periods-per-year of
    ''' time dimension OBStime as the season length, and returns only that forecast slice.
    ''' </summary>
    Public Function StatsHoltWinters(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal HereObservedValues() As Double, ByVal firstACT As Integer, ByVal lastACT As Integer, ByVal firstFCT As Integer, ByVal LastFCT As Integer, ByVal OBStime As Integer) As Double()

        'determinazione dimensioni del Season Cycle
        Dim SeasonCycleNr As Integer = oStm.oDtb.DDe(OBStime).nrPyear

        'Calcola del forecast
        Dim wyfcd As Double() = New Double(LastFCT) {}

        ' Number of periods from the first actual period through the last forecast period.
        Dim nrPeriodiOmoTY As Integer = LastFCT - firstACT + 1
        ' If the span from firstACT to firstFCT covers at most two seasons,
        ' Lay_Fct.Frcst_Do_ArimaDo is used; otherwise Frcst_Do_WintersDo. With 12 periods a year,
        ' firstACT 0 and firstFCT 20 give 21, which is at most 24, so the first routine runs.
        If (firstFCT - firstACT + 1) <= (SeasonCycleNr * 2) Then

            Lay_Fct.Frcst_Do_ArimaDo(oStm, HereObservedValues, wyfcd, firstFCT, SeasonCycleNr, nrPeriodiOmoTY, 0, False, True)

        Else

            Lay_Fct.Frcst_Do_WintersDo(oStm, HereObservedValues, wyfcd, firstFCT, SeasonCycleNr, nrPeriodiOmoTY, 0, 0, 0)

        End If


        ' With firstFCT 20 and LastFCT 25, 6 values are copied from wyfcd positions 20 to 25.
        ' wyfcd has LastFCT + 1 elements, so its last index is in range.
        Dim nrPeriodiFcst = LastFCT - firstFCT + 1
        Dim ret(nrPeriodiFcst - 1) As Double

        Array.Copy(wyfcd, firstFCT, ret, 0, nrPeriodiFcst)

        Return ret

    End Function

    ''' <summary>
    ''' Returns consecutive values starting at ThisFirst, e.g. (1, 4) gives {1, 2, 3, 4}. It
    ''' supplies the x axis for the regressions.
    ''' </summary>
    Private Function eoGetDoubleArray(ByVal ThisFirst As Integer, ByVal ThisLenght As Integer) As Double()
        Dim xVar(ThisLenght - 1) As Double
        For i = 1 To ThisLenght
            xVar(i - 1) = ThisFirst - 1 + i
        Next
        Return xVar
    End Function
    ''' <summary>
    ''' Fits y against x = 1..n with an intercept. Used by NextValueEO, GrowthPct and RSquared.
    ''' </summary>
    Public Function EO_SimpleRegression(ByVal yData1 As Double()) As Extreme.Statistics.SimpleRegressionModel
        Dim xVar() As Double = eoGetDoubleArray(1, yData1.Length)
        Dim sm = New Extreme.Statistics.SimpleRegressionModel(yData1, xVar)
        sm.NoIntercept = False
        sm.Compute()
        Return sm
    End Function
    ''' <summary>
    ''' The model gets only a dependent variable, so with NoIntercept False it fits an intercept
    ''' alone. Standardize is switched off because there are no independent variables. Used by
    ''' Volatility and StandardDeviationEO.
    ''' </summary>
    Public Function EO_LinearRegression(ByVal yData1 As Double()) As Extreme.Statistics.LinearRegressionModel
        Dim yVar As Extreme.Statistics.NumericalVariable
        Dim sm As Extreme.Statistics.LinearRegressionModel

        yVar = New Extreme.Statistics.NumericalVariable(yData1)

        sm = New Extreme.Statistics.LinearRegressionModel(yVar)
        If sm.IndependentVariables.Count = 0 Then sm.Standardize = False
        sm.NoIntercept = False
        sm.Compute()

        Return sm
    End Function


    ''' <summary>
    ''' Carries one covariate for StatsARXmodel and StatsARXgetForecast. dat holds the history
    ''' aligned with Y followed by the future values, and BeamBlock supplies IsForced and MaxLag.
    ''' </summary>
    Public Class CovariatesParamsType
        Public dat() As Double
        Public BeamBlock As BeamBlock
    End Class

End Module
