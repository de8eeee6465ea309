' Writes time-series results into the target cube's storage and fills selected cells with a
' constant value. WriteBeam asks WriteBeamGetCurArray for one array per series (forecast, a
' forecast component, an interval bound, an error measure or outliers, optionally preceded by the
' observed history). It then turns each nonzero value into a cell whose coordinates come from the
' series' entity members plus a time index, buffers the cells by engine width, and saves pages and
' then the book. EqConstant splits the selected member indexes across time maps and starts one
' task per map. Each task walks every index combination and writes ConstantValue into that map's
' BAR5TEN pages.
Imports BoardSharedStructures
Imports BeamTSL.BtsLearning
Imports BeamTSL
Imports BeamClustering
Imports BoardUtilities.ArrayUtils
Imports BoardAdapters
Imports BoardUtilities
Imports Extreme.Statistics
Imports Extreme.Statistics.TimeSeriesAnalysis
Imports CalcEXLogics
Imports System.Windows.Forms
Imports System.Math
Imports Extreme.Statistics.Multivariate

Partial Public Module JOB_02

    Partial Public NotInheritable Class JLayClass

        ''' <summary>
        ''' Prepares and loads the target before writing, then buffers every nonzero series value,
        ''' then saves conjoint data, the buffered pages and finally the book; that order keeps
        ''' pages from being saved before all values are aligned.
        ''' </summary>
        Public Sub WriteBeam(ByVal oStm As oStmType,
                             ByVal Entities As List(Of Integer), ByVal TsList As List(Of TsCls), ByVal WriteTo As BeamOutputType,
                             ByVal HereMergeObservedValues As Boolean)
            Dim BtsL As BtsLearningCls = oStm.BtsL
            Dim DDv As DDvType = oDDvTgt
            DDv.InitializeBAR5(oStm, True, True, False, False, -1, False)
            ' The load is told to reset only when no job mode is set on the target.
            Dim bReset As Boolean = DDv.tenMode = oJobMode.None
            DDv.BAR5Load(oStm, bReset)
            ResetConjointDltDfn(oStm)
            ' Holds the conjoint index maximum from before the write, so that after the write the
            ' code can tell whether new conjoint entries were created.
            Dim cnjIxMax As Integer
            If oDDvTgt.CNJ > 0 Then cnjIxMax = oCnjTgt.IdxMax
            Dim wCtg(oDDvTgt.Dims.nrd) As Integer
            Dim iEnt(oDDvTgt.Dims.nrd) As Short
            Dim iTimMin As Integer = oStm.oDtb.DDe(DDv.time).xMin
            Dim iTimMax As Integer = oStm.oDtb.DDe(DDv.time).xMax
            Dim Buf As Dictionary(Of TypedPairFast(Of Integer, Decimal), JOBAlignBufClass)
            Dim Buf64 As Dictionary(Of TypedPairFast(Of Integer, Double), JOBAlignBufClass)
            ' iEnt(k) becomes the position in Entities of dimension k's member. It stays 0 when
            ' nothing matches, and the last match wins when several do.
            For k As Integer = 1 To DDv.Dims.nrd
                For i As Integer = 0 To Entities.Count - 1 'set iEnt
                    If DDv.Dims.dmh(k) = Entities(i) Then
                        iEnt(k) = i
                    End If
                Next
            Next
            Dim bufLen As Integer = BUF_LEN
            ' Only one buffer is created, Decimal-keyed for the 128-bit engine and Double-keyed
            ' otherwise, and the same test later decides which buffer is saved.
            If oDDvTgt.EngineBit = oBoard128 Then 'instantiate buffer
                Buf = New Dictionary(Of TypedPairFast(Of Integer, Decimal), JOBAlignBufClass)(bufLen)
            Else
                Buf64 = New Dictionary(Of TypedPairFast(Of Integer, Double), JOBAlignBufClass)(bufLen)
            End If
            If oDDvTgt.EngineBit = oBoard128 Then
                For Each oTs As TsCls In TsList
                    ' Starts one period before the first period after the loaded history. With
                    ' iTimMin=1 and LastLoadedPeriod=12 it starts at 12, so the first value lands
                    ' at time 13.
                    Dim itimX As Integer = iTimMin - 1 + BtsL.LastLoadedPeriod
                    ' itimX is passed ByRef, and the call can move it back to the first loaded
                    ' period when the array begins with history or outliers.
                    Dim oNewVals As Double() = WriteBeamGetCurArray(oStm, oTs, WriteTo, iTimMin, itimX, HereMergeObservedValues)
                    If IsNothing(oNewVals) Then Continue For
                    For Each NewVal As Double In oNewVals
                        TgtInBigValD = NewVal
                        ' The bound is checked before the increment. Starting at 12 with
                        ' iTimMax=15, values go to 13, 14 and 15, and the fourth value stops the
                        ' loop.
                        If itimX = iTimMax Then Exit For
                        itimX += 1
                        ' Zero values are not written, which leaves those cells untouched.
                        If Not TgtInBigValD = 0D Then
                            ' All coordinates except the last come from the series' entity
                            ' members, and the last coordinate is the time index.
                            For iDim As Short = 1 To nrdTgt - 1
                                wCtg(iDim) = oTs.EntitiesMember(iEnt(iDim))
                            Next
                            wCtg(nrdTgt) = itimX
                            AlignDo128Do(Buf, wCtg, False, False, False)
                        End If
                    Next
                Next
            Else
                For Each oTs As TsCls In TsList
                    ' This branch skips series without forecast values before any array is
                    ' fetched.
                    If IsNothing(oTs.ForecastValues) Then Continue For
                    Dim itimX As Integer = iTimMin - 1 + BtsL.LastLoadedPeriod
                    Dim oNewVals As Double() = WriteBeamGetCurArray(oStm, oTs, WriteTo, iTimMin, itimX, HereMergeObservedValues)
                    If IsNothing(oNewVals) Then Continue For
                    For Each NewVal As Double In oNewVals
                        TgtInBigValD = NewVal
                        If itimX = iTimMax Then Exit For
                        itimX += 1
                        If Not TgtInBigValD = 0D Then
                            For iDim As Short = 1 To nrdTgt - 1
                                wCtg(iDim) = oTs.EntitiesMember(iEnt(iDim))
                            Next
                            wCtg(nrdTgt) = itimX
                            AlignDo064Do(Buf64, wCtg, False, False, False)
                        End If
                    Next
                Next
            End If
            If oDDvTgt.CNJ > 0 Then
                ' The conjoint structure is saved only if writing the cells raised its index
                ' maximum above the value recorded at the start.
                If oCnjTgt.iDDj > 0 AndAlso oCnjTgt.IdxMax > cnjIxMax Then
                    Dim oCnjThread As New CNJthreadClass(oStm, oStm.oDtb.DDj(DDv.CNJ), False)
                    oCnjThread.BEngCNJsave()
                End If
            End If
            If oDDvTgt.EngineBit = oBoard128 Then
                For Each sKey As TypedPairFast(Of Integer, Decimal) In Buf.Keys
                    With Buf(sKey)
                        ' Each page save gets the key of the active width and an empty key of the
                        ' other type.
                        oDDvTgt.BAR5savePage(oStm, New TypedPairFast(Of Integer, Double)(), sKey, .boolX, .wrecX, True, False, False)
                    End With
                Next
            Else
                For Each sKey As TypedPairFast(Of Integer, Double) In Buf64.Keys
                    With Buf64(sKey)
                        oDDvTgt.BAR5savePage(oStm, sKey, New TypedPairFast(Of Integer, Decimal)(), .boolX, .wrecX, True, False, False)
                    End With
                Next
            End If
            oDDvTgt.BAR5saveBook(oStm, False, False, False)
        End Sub

        ''' <summary>
        ''' Returns the values to write for one series, or Nothing when the series type doesn't
        ''' match the requested output, when there are no outliers, or when any exception is raised.
        ''' When the result starts with observed periods, PeriodIdx is reset to just before the
        ''' first loaded period.
        ''' </summary>
        Public Function WriteBeamGetCurArray(ByVal oStm As oStmType, ByVal ts As TsCls, ByVal WriteTo As BeamOutputType,
                                             ByVal PeriodIdxMin As Integer, ByRef PeriodIdx As Integer, ByVal HereMergeObservedValues As Boolean) As Double()
            Try
                Dim BtsL As BtsLearningCls = oStm.BtsL
                Dim oNewVals As Double()
                Select Case WriteTo
                    Case BeamOutputType.ValueForecast
                        oNewVals = ts.ForecastValues
                        ' As a side effect, forecasts of base-level series add the absolute sum of
                        ' their values to the node's SmoothPct.
                        If ts.TStype = TsTypeEnum.BaseLevelVariation Then ts.Node.SmoothPct += Abs(ts.ForecastValues.Sum)
                    Case BeamOutputType.ValueLevel
                        If Not ts.TStype = TsTypeEnum.BaseLevelVariation Then Return Nothing
                        oNewVals = ts.ForecastValues
                    Case BeamOutputType.ValueSlope
                        If Not ts.TStype = TsTypeEnum.TrendVariation Then Return Nothing
                        oNewVals = ts.ForecastValues
                    Case BeamOutputType.ValueSeasonal
                        If Not ts.TStype = TsTypeEnum.SeasonalVariation Then Return Nothing
                        oNewVals = ts.ForecastValues
                    Case BeamOutputType.ValueBase
                        oNewVals = BoardWinters(oStm, ts, BtsL)
                    Case BeamOutputType.IntervalLower
                        ' The lower bound is the forecast minus the lower interval offset at each
                        ' period.
                        ReDim oNewVals(ts.ForecastValues.Count - 1)
                        For i = 0 To oNewVals.Count - 1
                            oNewVals(i) = ts.ForecastValues(i) - ts.IntervalLowerValues(i)
                            If BtsL.ForecastNegativeValuesMode = BeamTSL.BtsLearning.eForecastNegativeValuesMode.Zero Then
                                ' In Zero mode a negative bound is replaced by 0.
                                If oNewVals(i) < 0 Then oNewVals(i) = Max(oNewVals(i), 0)
                            End If
                        Next
                    Case BeamOutputType.IntervalUpper
                        ReDim oNewVals(ts.ForecastValues.Count - 1)
                        For i = 0 To oNewVals.Count - 1
                            oNewVals(i) = ts.ForecastValues(i) + ts.IntervalUpperValues(i)
                            If BtsL.ForecastNegativeValuesMode = BeamTSL.BtsLearning.eForecastNegativeValuesMode.Zero Then
                                If oNewVals(i) < 0 Then oNewVals(i) = Max(oNewVals(i), 0)
                            End If
                            ' Each upper offset also adds its absolute size to the node's Total01.
                            ts.Node.Total01 += Abs(ts.IntervalUpperValues(i))
                        Next
                    Case BeamOutputType.ErrorAbsolute
                        oNewVals = ts.MAE
                    Case BeamOutputType.ErrorMeanAbsolutePercentage
                        oNewVals = ts.MASE
                        ' Adds this series' overall MASE, weighted by its total absolute forecast,
                        ' to the node's total.
                        ts.Node.TotalAbsMASEoverall += ts.MASEoverall * ts.TotalAbsForecast
                    Case BeamOutputType.ErrorPercentage
                        oNewVals = ts.MAPE
                    Case BeamOutputType.Outliers
                        If IsNothing(ts.Outliers) OrElse ts.Outliers.Count = 0 Then Return Nothing
                        ' The array covers the observed periods only. Periods without an outlier
                        ' stay 0, so WriteBeam skips them.
                        ReDim oNewVals(BtsL.LastLoadedPeriod - BtsL.FirstLoadedPeriod + 1 - 1)
                        For Each oOutlier As OutlierType In ts.Outliers
                            For Each iPer As Integer In oOutlier.EventPeriodIDs
                                ' Event period IDs are used as zero-based indexes into both the
                                ' result and the observed values.
                                oNewVals(iPer) = ts.ObservedValues(iPer)
                                ts.Node.TotalAbsValueOutliers += Abs(ts.ObservedValues(iPer))
                            Next
                        Next
                        ' With PeriodIdxMin=1 and FirstLoadedPeriod=1 this gives 0, so after
                        ' WriteBeam's increment the first value lands at time 1.
                        PeriodIdx = PeriodIdxMin - 1 + BtsL.FirstLoadedPeriod - 1
                End Select
                ' Prepends the history. With loaded periods 1 to 12 and 6 forecast periods the
                ' result has 18 values: observed values at 0 to 11 and the first 6 new values at
                ' 12 to 17.
                If HereMergeObservedValues AndAlso Not WriteTo = BeamOutputType.Outliers Then
                    Dim iPerNrObs As Integer = BtsL.LastLoadedPeriod - BtsL.FirstLoadedPeriod + 1
                    Dim oNewValsReMerged(iPerNrObs + BtsL.PeriodsNrForecast - 1) As Double
                    Array.Copy(ts.ObservedValues, 0, oNewValsReMerged, 0, iPerNrObs)
                    Array.Copy(oNewVals, 0, oNewValsReMerged, iPerNrObs, BtsL.PeriodsNrForecast)
                    oNewVals = oNewValsReMerged
                    PeriodIdx = PeriodIdxMin - 1 + BtsL.FirstLoadedPeriod - 1
                End If
                Return oNewVals
            Catch ex As Exception
                ' Callers treat Nothing as "skip this series".
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Builds, for each time map, one index list per dimension and then runs one task per map;
        ''' LoopOverAllSparsityMembers decides whether cells may be created and whether conjoint
        ''' data is saved afterwards.
        ''' </summary>
        Public Function EqConstant(ByVal oStm As oStmType) As Boolean
            Dim nrd As Short = oDDvTgt.Dims.nrd
            Dim nrdM1 As Short = CShort(oDDvTgt.Dims.nrd - 1)
            ' tim is the divisor that spreads the last dimension's members across maps.
            Dim tim As Short = oDtb.MAPSnr
            Dim Propag(oStm.oDtb.MAPSnr0) As List(Of PropagType)
            For i As Short = 0 To oDDvTgt.oDtb.MAPSnr0
                Propag(i) = New List(Of PropagType)
            Next i
            ' Each non-last dimension gets one PropagType per map, and every map receives the same
            ' selected indexes, stored at list position i-1.
            For i As Short = 1 To oDDvTgt.Dims.nrd - 1 'put one different dimension at the time in first position of Progations PropagInit
                Dim dmhI As Short = oDDvTgt.Dims.DDe(i)
                For j As Short = 0 To oDDvTgt.oDtb.MAPSnr0  'add (one at the time) all PropagTypes, each one will have a different TIM
                    Dim x As New PropagType
                    x.VidxPos = i
                    Propag(j).Add(x)
                Next
                For k As Integer = 1 To oStm.oDtb.DDe(dmhI).xMax 'Fill the PropagTypes with all applicable indexes
                    Dim istr As Integer = DDeSelA(dmhI)(k)
                    ' Only members whose selection flag is 1 take part.
                    If istr = 1 Then
                        For j As Short = 0 To oDDvTgt.oDtb.MAPSnr0  'add as same indexes for all TIMes
                            Propag(j)(i - 1).ListOfIdx.Add(k)
                        Next
                    End If
                Next
            Next i
            Dim dmh As Short = oDDvTgt.Dims.DDe(nrd)
            For j As Short = 0 To oDDvTgt.oDtb.MAPSnr0  'add (one at the time) all PropagTypes, each one will have a different TIM
                Dim x As New PropagType
                x.VidxPos = nrd
                Propag(j).Add(x)
            Next
            For k As Integer = 1 To oStm.oDtb.DDe(dmh).xMax 'Fill the PropagTypes with all applicable indexes
                Dim istr As Integer = DDeSelA(dmh)(k)
                If istr = 1 Then
                    ' The last dimension is split by remainder. With tim=4 and members 1 to 10,
                    ' map 1 gets 1, 5, 9, map 2 gets 2, 6, 10, map 3 gets 3, 7 and map 0 gets 4,
                    ' 8.
                    Dim iMap As Short = k Mod tim
                    Propag(iMap)(nrdM1).ListOfIdx.Add(k)
                End If
            Next
            Dim tasks(oDDvTgt.oDtb.MAPSnr0) As Task
            For i As Short = 0 To oDDvTgt.oDtb.MAPSnr0
                tasks(i) = EqConstantDoTEN(i, Propag(i))
                ' With ThreadsOneByOne each map's task finishes before the next one starts;
                ' otherwise all tasks run together and are awaited at once.
                If ThreadsOneByOne Then
                    tasks(i).Wait()
                End If
            Next
            If Not ThreadsOneByOne Then
                Task.WaitAll(tasks)
            End If
            If oStm.SessionDTB.oJob.LoopOverAllSparsityMembers Then
                Dim oCnjThread As New CNJthreadClass(oStm, oCnjTgt, False)
                oCnjThread.BEngCNJsave()
            End If
        End Function

        ''' <summary>
        ''' Starts the combination walk for one map on a task and returns it for the caller to wait
        ''' on.
        ''' </summary>
        Public Function EqConstantDoTEN(ByVal iMap0 As Short, ByVal Propag As List(Of PropagType)) As Task
            Return Task.Factory.StartNew(Sub() EqConstantDoTENiMapDo(iMap0, Propag))
        End Function

        ''' <summary>
        ''' Each map has its own PropagType objects, so the xPos cursors changed here are not shared
        ''' between tasks.
        ''' </summary>
        Private Sub EqConstantDoTENiMapDo(ByVal iMap0 As Short, ByVal Propag As List(Of PropagType))
            Dim iVidx(oDDvTgt.Dims.nrd) As Integer
            For Each Prop As PropagType In Propag
                ' One empty index list means the map has no combination and nothing is written.
                If Prop.ListOfIdx.Count = 0 Then Exit Sub
                Prop.xPos = 0
            Next
            Dim loop1 As Boolean = True
            While loop1
                ' Every ListOfIdx holds at least one index here, since a map with an empty list
                ' has no combination and returns before this loop.
                For Each Prop As PropagType In Propag
                    iVidx(Prop.VidxPos) = Prop.ListOfIdx(Prop.xPos)
                Next
                EqConstantDoTENiMapDoDo(iMap0, iVidx)
                loop1 = False
                ' Works like an odometer: the first list advances, and on wrap-around it resets to
                ' 0 and carries into the next list. Lists of sizes 2 and 3 give 6 calls, and the
                ' walk ends when every list has wrapped.
                For i As Short = 0 To Propag.Count - 1 'this for/next increment by 1 the index that rotates all possible values
                    If Propag(i).xPos = Propag(i).ListOfIdx.Count - 1 Then
                        Propag(i).xPos = 0
                    Else
                        Propag(i).xPos += 1
                        loop1 = True
                    End If
                    If Propag(i).xPos > Propag(i).ListOfIdx.Count - 1 Then
                        Propag(i).xPos = 0
                    End If
                    If loop1 Then Exit For
                Next
            End While
        End Sub

        ''' <summary>
        ''' Finds the storage position of one cell in map iMap, splits it into a page number and a
        ''' slot, and writes ConstantValue there.
        ''' </summary>
        Private Sub EqConstantDoTENiMapDoDo(ByVal iMap As Short,
                                            ByVal vVidx As Integer())
            Dim nrd As Short = oDDvTgt.Dims.nrd
            Dim DDj As DDjType = oDDvTgt.BAR5TEN.tenDDj
            Dim fNew As Boolean = False
            Dim h_GE_BY As Integer = 0
            Dim h_GE_BX As Short = -1
            ' The page key is made from the first nrd_H coordinates; the trailing coordinates
            ' select the position inside the map's structure.
            Dim h_GE_A As UInt32() = New UInt32(oDDvTgt.Dims.nrd_H - 1) {}
            For i As Short = 1 To oDDvTgt.Dims.nrd_H
                h_GE_A(i - 1) = vVidx(i)
            Next
            ' Without the sparsity loop only existing cells are looked up, and a position of 0
            ' ends the call without writing.
            If Not oStm.SessionDTB.oJob.LoopOverAllSparsityMembers Then
                Select Case DDj.EngineBit
                    Case oBoardSingle
                        h_GE_BY = DDj.JAR5T1Ds(iMap).IdxOfGet(vVidx(nrd))
                    Case oBoard64
                        h_GE_BY = DDj.JAR5T2Ds(iMap).IdxOfGet(vVidx(nrd - 1), vVidx(nrd))
                    Case oBoard96
                        h_GE_BY = DDj.JAR5T3Ds(iMap).IdxOfGet(vVidx(nrd - 2), vVidx(nrd - 1), vVidx(nrd))
                    Case oBoard128
                        h_GE_BY = DDj.JAR5T4Ds(iMap).IdxOfGet(vVidx(nrd - 3), vVidx(nrd - 2), vVidx(nrd - 1), vVidx(nrd))
                End Select
                If h_GE_BY = 0 Then Exit Sub
            Else
                ' With the sparsity loop the position is obtained through IdxOfSet, which may add
                ' the cell.
                Select Case DDj.EngineBit
                    Case oBoardSingle
                        h_GE_BY = DDj.JAR5T1Ds(iMap).IdxOfSet(vVidx(nrd), fNew, False, False, False)
                    Case oBoard64
                        h_GE_BY = DDj.JAR5T2Ds(iMap).IdxOfSet(vVidx(nrd - 1), vVidx(nrd), fNew, False, False, False)
                    Case oBoard96
                        h_GE_BY = DDj.JAR5T3Ds(iMap).IdxOfSet(vVidx(nrd - 2), vVidx(nrd - 1), vVidx(nrd), fNew, False, False, False)
                    Case oBoard128
                        h_GE_BY = DDj.JAR5T4Ds(iMap).IdxOfSet(vVidx(nrd - 3), vVidx(nrd - 2), vVidx(nrd - 1), vVidx(nrd), fNew, False, False, False)
                End Select
            End If
            ' The page is the position divided by h_FLD_NR, and the slot is the remainder. With
            ' h_FLD_NR=100, position 257 gives page 2, slot 57.
            Dim y As Integer = CInt(Truncate(h_GE_BY / oDDvTgt.h_FLD_NR))
            h_GE_BX = CShort(h_GE_BY - y * oDDvTgt.h_FLD_NR)
            ' A negative position gives a negative slot and is skipped.
            If Not h_GE_BX < 0 Then
                If Not Me.BAR5TEN(iMap).ContainsKey(h_GE_A) Then
                    Me.BAR5TEN(iMap).Add(h_GE_A, New Dictionary(Of Integer, List(Of Double())))
                End If
                If Not BAR5TEN(iMap)(h_GE_A).ContainsKey(y) Then
                    BAR5TEN(iMap)(h_GE_A)(y) = New List(Of Double())
                    Dim p As New List(Of Double())
                    ' A new page holds one array of h_FLD_UB+1 values, so it starts at 0 except
                    ' for the slots written here.
                    Dim b(oDDvTgt.h_FLD_UB) As Double
                    p.Add(b)
                    BAR5TEN(iMap)(h_GE_A)(y) = p
                End If
                ' Each task writes only into BAR5TEN of its own map index.
                BAR5TEN(iMap)(h_GE_A)(y)(0)(h_GE_BX) = ConstantValue
            End If
        End Sub

    End Class

End Module
