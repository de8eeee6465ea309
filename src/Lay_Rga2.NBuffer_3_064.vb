' Fills the output buffer for one layout block by walking every combination of valid dimension
' elements and handing each one to a per-field writer, shifting the period window first according
' to the block's function. The start of NBuffer_3 finds the time entity, any lag relation and the
' period bounds, and sets up the x/y (and, for analytical blocks, u/v) offsets. It then runs an
' odometer over the dimension cursors in s1c. For each combination it derives the linear offset r
' and decides whether to skip that cell. It then calls NBuffer_3for for in-memory data, or
' RdbMainSQL_3for when oDDv.prot is nonzero, between the RdbXCONNopen and RdbXCONNclose calls;
' analytical blocks end with StatsValuesSet over the collected dictionary.
#If OPER_STD <> "1" Then
Imports BoardCommon
#End If

Partial Module Lay_Rga2

    Partial Public NotInheritable Class RGT

        ''' <summary>
        ''' Inside NBuffer_3 this class field is hidden by the ByRef parameter of the same name, so
        ''' the method reads and passes on the caller's argument, not this field.
        ''' </summary>
        Public wDDv As Short




        ''' <summary>
        ''' x and y are the first and last period offsets of the window handed to the writer; for
        ''' analytical blocks, u and v are the same bounds in the aggregation entity and bx is its
        ''' period count. entbufrowidx holds the last selected period when no ranking entity is
        ''' present, and gt marks a cell to skip.
        ''' </summary>
        Private Sub NBuffer_3(ByRef JarrMIX As List(Of Double()), ByRef wDDv As Short, ByRef wAdd As Short, ByRef wtyp As Short, ByRef wWrite As Boolean)
            Dim k As Integer
            Dim d, f, g As Short
            Dim n, p, v, x, y, u, bx, by, ct, el As Integer
            Dim o, iStep As Short
            Dim gt, nh, _rank As Boolean
            Dim iOldPeriodCounter, iNewPeriodCounter, keepLastEqualElementAmount, entbufrowidx As Integer
            Dim iXBeg, iXEnd As Integer
            Dim oDBersType As TYPES_DB.DDvType = Nothing
            Dim iXList(,) As Integer
            Dim iEntIdxLag, oEntIdx, iLagIdx, iRelIdx As Short
            Dim r As Double
            Dim ni As Short
            Dim s1c(32) As Integer
            Dim s2c(32) As Integer
            Dim pDic As Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Integer), Double())
            Dim hs As HashSet(Of Double)
            ' v_nrPyear divides the linear offset r further down to give a period position, so it
            ' must be the period stride of the block's data definition.
            Dim v_nrPyear As Double = oStm.oDtb.DDv(LayBlk.DDv).pperiod
            Dim nrPyear As Integer = oStm.oDtb.DDv(LayBlk.DDv).nrPyear
            Dim iCycle As Integer = LayBlk.Cycle
            ' A Cycle of zero means one full year: with nrPyear = 12 and Cycle = 0, iCycle becomes
            ' 12.
            If iCycle = 0 Then
                iCycle = nrPyear
            End If
            ' For PERIOD and YEAR TO DATE, this finds a relation from the time entity to another
            ' layout entity (DDe up to 10) and keeps its offset, index and period counters for the
            ' last-logic-period test in the main loop.
            If LayBlk.BlockFunction = 3 OrElse LayBlk.BlockFunction = 4 Then
                iEntIdxLag = oDDv.time
                For i As Integer = 1 To oStm.oLay.EntsNr
                    ' When the time entity is itself on the layout, the lag data is cleared and no
                    ' relation is used. Because the inner Exit For only leaves the relation loop,
                    ' a later matching layout entity overwrites an earlier one.
                    If oStm.oLay.Ents(i).DDe = oDDv.time Then
                        oEntIdx = 0
                        iLagIdx = 0
                        iRelIdx = 0
                        iOldPeriodCounter = 0
                        iNewPeriodCounter = 0
                        keepLastEqualElementAmount = 0
                        Exit For
                    Else
                        If oStm.oLay.Ents(i).DDe <= 10 Then
                            For ii As Integer = 1 To oStm.oDtb.DDrNr
                                If oStm.oDtb.DDe(oDDv.time).idx = oStm.oDtb.DDr(ii).idxl And oStm.oDtb.DDe(oStm.oLay.Ents(i).DDe).idx = oStm.oDtb.DDr(ii).idxm Then
                                    oEntIdx = oStm.oLay.Ents(i).DDe
                                    iLagIdx = oStm.oDtb.DDr(ii).offs
                                    iRelIdx = ii
                                    ' The old counter is the last period selected in status, the
                                    ' new one the last period loaded, and
                                    ' keepLastEqualElementAmount is the lag entity's xMax; all
                                    ' three go to NBuffer_3_IsTheLastLogicPeriod unchanged.
                                    iOldPeriodCounter = SelectModule.GetLastPeriodIdxInstatus(oStm, iEntIdxLag)
                                    iNewPeriodCounter = oStm.oDtb.HDDVLoadedPeriods(oDDv.idx).LastLoadedPeriod
                                    keepLastEqualElementAmount = oStm.oDtb.DDe(iEntIdxLag).xMax
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Next
            End If

            ' With prot nonzero, the database connection must open before anything is written; if
            ' it fails, the whole block is skipped and no close is attempted.
            If oDDv.prot = 0 OrElse RdbXCONNopen(oStm, wWrite, wDDv) Then

                'Calculate begin & end
                Select Case LayBlk.BlockFunction
                    Case 0   '= NOTHING
                        iStep = 1
                        x = 0 : y = 0
                    Case 1   'LEAD
                        iStep = 1
                        ' LEAD moves the window one period back, so each cell reads the value one
                        ' period before it.
                        x = -1 : y = -1
                    Case 2   'LEST
                        iStep = 1
                        ' LEST moves a whole year back: with nrPyear = 12, x = y = -12.
                        x = -nrPyear : y = -nrPyear
                    Case 3   'PERIOD
                        iStep = 1
                        ' For PERIOD only y is fixed here; x is worked out per cell in the main
                        ' loop from r, because the start of the period depends on the cell's own
                        ' position.
                        o = oDDv.time
                        y = 0
                    Case 4   'YEAR TO DATE
                        iStep = 1
                        ' With iCycle = 12, x = -11 and y = 0, so the window covers twelve periods
                        ' ending at the current one.
                        x = -(iCycle - 1)
                        y = 0
                    Case 5  'NPers
                        ' NPers uses the same window as year to date but steps by a whole cycle
                        ' instead of one period.
                        iStep = iCycle
                        x = -(iCycle - 1)
                        y = 0
                    Case 6
                        iEntIdxLag = oStm.oDtb.DDv(LayBlk.DDv).time
                        iStep = 1
                        x = 0
                        If LayBlk.Cycle <> 0 Then
                            x = -(iCycle - 1)
                        End If
                        y = 0
                        ' iXBeg and iXEnd are the zero-based first and last periods of the time
                        ' entity.
                        iXBeg = oStm.oDtb.DDe(iEntIdxLag).xMin - 1
                        iXEnd = oStm.oDtb.DDe(iEntIdxLag).xMax - 1
                        ReDim iXList(SL.ValuesN._Rows, CInt(LayBlk.Bend))
                        _rank = False
                        entbufrowidx = 0
                        ' A ranking context is present when the block's AcrDDe is the time entity
                        ' or the time entity appears among SL's entities; without one, the last
                        ' selected period is looked up instead.
                        If LayBlk.AcrDDe = iEntIdxLag Then
                            _rank = True
                        End If
                        If Not _rank And iEntIdxLag > 0 Then
                            For i As Integer = 1 To SL.EntsNr
                                If SL.Ents(i).DDe = iEntIdxLag Then
                                    _rank = True
                                    Exit For
                                End If
                            Next
                        End If
                        If Not _rank And iEntIdxLag > 0 Then
                            ' The scan runs backwards over the time entity's periods, so
                            ' entbufrowidx ends up as the last period selected in status, or stays
                            ' 0 when none is.
                            For ii As Integer = iXEnd + 1 To iXBeg + 1 Step -1
                                If SelectModule.SelStatusQuery(oStm, iEntIdxLag, ii) Then
                                    entbufrowidx = ii
                                    Exit For
                                End If
                            Next
                        End If
                    ' The analytical case resolves two entities: iEntIdxLag, the block's time
                    ' entity, and oEntIdx, the entity the statistics are aggregated on. If the
                    ' time entity is not on SL, the last SL entity with DDe up to 10 is taken,
                    ' because the loop has no Exit For.
                    Case (100)
                        iEntIdxLag = oStm.oDtb.DDv(LayBlk.DDv).time
                        oEntIdx = 0
                        _rank = False
                        For i As Integer = 1 To SL.EntsNr
                            If SL.Ents(i).DDe = iEntIdxLag Then
                                _rank = True
                                Exit For
                            End If
                        Next
                        If Not _rank Then
                            For i As Integer = 1 To SL.EntsNr
                                If SL.Ents(i).DDe <= 10 Then
                                    oEntIdx = SL.Ents(i).DDe
                                End If
                            Next
                        End If
                        If oEntIdx = 0 Then
                            ' With no such entity, the analytical TimeEntityIdx setting is mapped
                            ' through EntTbl. A mapped entity with more periods per year than the
                            ' time entity is rejected in favour of the time entity.
                            If LayBlk.BlockFunctionAnalytical.TimeEntityIdx = 0 OrElse LayBlk.BlockFunctionAnalytical.TimeEntityIdx = iEntIdxLag Then
                                oEntIdx = iEntIdxLag
                            Else
                                oEntIdx = oStm.oDtb.EntTbl(LayBlk.BlockFunctionAnalytical.TimeEntityIdx)
                                If oStm.oDtb.DDe(oEntIdx).nrPyear > oStm.oDtb.DDe(iEntIdxLag).nrPyear Then
                                    oEntIdx = iEntIdxLag
                                End If
                            End If
                        End If
                        ' For a Short, Nothing compares as zero, so this covers EntTbl mapping to
                        ' entity 0.
                        If oEntIdx = Nothing Then
                            oEntIdx = iEntIdxLag
                        End If
                        If LayBlk.BlockFunctionAnalytical.TimeEntityIdx = 0 Then

                            ' Writing the resolved entity back changes LayBlk itself, so later
                            ' calls see a fixed TimeEntityIdx instead of 0.
                            LayBlk.BlockFunctionAnalytical.TimeEntityIdx = oEntIdx
                        End If
                        oDBersType = oStm.oDtb.DDv(LayBlk.DDv)
                        ' LastPeriodIdx 0 takes the last period in status, -1 the last loaded, and
                        ' a positive value is used as given; any other negative value leaves y at
                        ' its initial 0.
                        Select Case LayBlk.BlockFunctionAnalytical.LastPeriodIdx
                            Case 0
                                y = SelectModule.GetLastPeriodIdxInstatus(oStm, iEntIdxLag)
                            Case -1
                                y = oStm.oDtb.HDDVLoadedPeriods(oDBersType.idx).LastLoadedPeriod
                            Case Is > 0
                                y = LayBlk.BlockFunctionAnalytical.LastPeriodIdx
                            Case Else
                        End Select
                        If LayBlk.BlockFunctionAnalytical.LastPeriodIdx <> -1 Then
                            Select Case LayBlk.BlockFunctionAnalytical.BlockStatisticalFunctionID
                                Case BoardStatsFunctions.BeamStatisticalFunctionIDs.MedianLast3Years, BoardStatsFunctions.BeamStatisticalFunctionIDs.Avg3, BoardStatsFunctions.BeamStatisticalFunctionIDs.Stern20Years, BoardStatsFunctions.BeamStatisticalFunctionIDs.StdDev3, BoardStatsFunctions.BeamStatisticalFunctionIDs.Beta, BoardStatsFunctions.BeamStatisticalFunctionIDs.Alpha, BoardStatsFunctions.BeamStatisticalFunctionIDs.R2
                                    ' by records how far the requested end lies past the last
                                    ' loaded period, and y is clamped to it: y = 50 with 48 loaded
                                    ' gives by = 2 and y = 48. A negative by means the end lies
                                    ' before the last loaded period.
                                    by = y - oStm.oDtb.HDDVLoadedPeriods(oDBersType.idx).LastLoadedPeriod
                                    y = Math.Min(oStm.oDtb.HDDVLoadedPeriods(oDBersType.idx).LastLoadedPeriod, y)
                                Case Else
                            End Select
                        End If
                        ' FirstPeriodIdx uses the same codes, plus -2 for an offset from
                        ' GetPeriodFirst and -3 for one year back. With nrPyear = 12 and y = 48,
                        ' code -3 gives x = 37.
                        Select Case LayBlk.BlockFunctionAnalytical.FirstPeriodIdx
                            Case 0
                                x = SelectModule.GetFirstPeriodIdxInstatus(oStm, iEntIdxLag)
                            Case -1
                                x = oStm.oDtb.HDDVLoadedPeriods(oDBersType.idx).FirstLoadedPeriod
                            Case -2
                                x = y + RGA_01.GetPeriodFirst(oStm, iEntIdxLag, y)
                            Case -3
                                x = y - oStm.oDtb.DDe(iEntIdxLag).nrPyear + 1
                            Case Is > 0
                                x = LayBlk.BlockFunctionAnalytical.FirstPeriodIdx
                            Case Else
                        End Select
                        ' ct keeps the absolute first period before x is made relative, because
                        ' StatsValuesSet needs it.
                        ct = x
                        If oEntIdx = iEntIdxLag Then
                            u = x
                            v = y
                            iRelIdx = 0
                        Else
                            For i As Short = 1 To oStm.oDtb.DDrNr
                                If oStm.oDtb.DDr(i).idxl = iEntIdxLag And oStm.oDtb.DDr(i).idxm = oEntIdx Then
                                    iRelIdx = i
                                    ' When the aggregation entity differs, both bounds are mapped
                                    ' through the relation offset into that entity's periods; if
                                    ' no relation matches, u, v and iRelIdx keep their earlier
                                    ' values.
                                    u = oStm.oDtb.ENT(iEntIdxLag).B_RelMoreGet(oStm.oDtb.DDr(i).offs, x)
                                    v = oStm.oDtb.ENT(iEntIdxLag).B_RelMoreGet(oStm.oDtb.DDr(i).offs, y)
                                    Exit For
                                End If
                            Next
                        End If
                        ' Subtracting each entity's xMin turns absolute periods into zero-based
                        ' positions: x = 37, y = 48 with xMin = 1 become 36 and 47.
                        x -= oStm.oDtb.DDe(iEntIdxLag).xMin
                        y -= oStm.oDtb.DDe(iEntIdxLag).xMin
                        u -= oStm.oDtb.DDe(oEntIdx).xMin
                        v -= oStm.oDtb.DDe(oEntIdx).xMin

                        ' iCycle is reused here as the window length in time-entity periods (12 in
                        ' the example above), and bx as the length in aggregation periods.
                        iCycle = y - x + 1
                        bx = v - u + 1
                        iStep = 1
                        pDic = New Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Integer), Double())
                        _rank = False
                        entbufrowidx = 0
                        If LayBlk.AcrDDe = iEntIdxLag Then
                            _rank = True
                        End If
                        If Not _rank And oEntIdx > 0 Then
                            For i As Integer = 1 To SL.EntsNr
                                If SL.Ents(i).DDe = oEntIdx Then
                                    _rank = True
                                    Exit For
                                End If
                            Next
                        End If
                        ' Without ranking, this looks for the last period selected in status
                        ' inside the window, using absolute indexes again.
                        If Not _rank And iEntIdxLag > 0 Then
                            For ii As Integer = y + oStm.oDtb.DDe(iEntIdxLag).xMin To x + oStm.oDtb.DDe(iEntIdxLag).xMin Step -1
                                If SelectModule.SelStatusQuery(oStm, iEntIdxLag, ii) Then
                                    entbufrowidx = ii
                                    Exit For
                                End If
                            Next
                        End If
                    Case Else
                End Select


                'Set Beng GLOBALS and calculate sum
                f = 0
                ' Each dimension cursor s1c starts at the first element whose NEB value is not
                ' negative, s2c keeps that start for wrap-around, and f counts the dimensions that
                ' have one. The arrays hold indexes 0 to 32, which bounds the dimension numbers.
                If oDDv.prot = 0 Then
                    For g = LP.mNRJ + 1 To LP.mNRD
                        s1c(g) = BlkNEB.NEBini(g) + 1
                        While s1c(g) <= BlkNEB.NEBend(g)
                            If BlkNEB.NEB(s1c(g)) >= 0 Then
                                s2c(g) = s1c(g)
                                f = f + 1
                                Exit While
                            End If
                            s1c(g) = s1c(g) + 1
                        End While
                    Next g
                Else
                    ' In database mode every dimension except the last starts from its last valid
                    ' element, scanning backwards; the last dimension still starts from its first.
                    For g = LP.mNRJ + 1 To LP.mNRD - 1
                        s1c(g) = BlkNEB.NEBend(g)
                        Dim eee As Integer = BlkNEB.NEBini(g) + 1
                        While s1c(g) >= eee
                            If BlkNEB.NEB(s1c(g)) >= 0 Then
                                s2c(g) = s1c(g)
                                f = f + 1
                                Exit While
                            End If
                            s1c(g) = s1c(g) - 1
                        End While
                    Next g
                    For g = LP.mNRD To LP.mNRD
                        s1c(g) = BlkNEB.NEBini(g) + 1
                        While s1c(g) <= BlkNEB.NEBend(g)
                            If BlkNEB.NEB(s1c(g)) >= 0 Then
                                s2c(g) = s1c(g)
                                f = f + 1
                                Exit While
                            End If
                            s1c(g) = s1c(g) + 1
                        End While
                    Next g
                End If
                ' The loop runs only when every dimension has at least one valid element;
                ' otherwise nothing is written.
                If f >= (LP.mNRD - LP.mNRJ) Then
                    If LayBlk.BlockFunction = eBlockFunction.AnalyticalOperation Then
                        If _rank AndAlso iRelIdx > 0 Then
                            ' The set records period values already handled, so each period is
                            ' processed once when ranking is in force over a relation.
                            hs = New HashSet(Of Double)
                        End If
                    End If
                    If LayBlk.BlockFunction = 3 AndAlso o > 0 Then
                        ' Custom time entities need their code dictionary loaded before
                        ' GetPeriodFirst and GetPeriodFirstYCV are called in the loop.
                        If oStm.oDtb.DDe(o).CustomTimeEntity.Compliant Then
                            If oStm.oDtb.ENT(o).XCDR.dicCX_Count() = 0 Then
                                oStm.oDtb.ENT(o).BLoadCodeDic(oStm)
                            End If
                        End If
                    End If
                    nh = False
                    ni = Nothing
                    ' When the block names a calendar same-period entity different from o, a
                    ' relation from o to it is searched. The last match wins because the loop has
                    ' no Exit For, and a zero offset cancels the feature.
                    If LayBlk.BlockFunction = 3 AndAlso SL.Block(LP.blk).CalendarSamePeriodDDe > 0 AndAlso SL.Block(LP.blk).CalendarSamePeriodDDe <> o AndAlso oStm.oDtb.DDe(o).CustomTimeEntity.Compliant Then
                        Dim iDDr As Short
                        For iDDr = 1 To oStm.oDtb.DDrNr
                            If oStm.oDtb.DDr(iDDr).idxl = o AndAlso oStm.oDtb.DDr(iDDr).idxm = SL.Block(LP.blk).CalendarSamePeriodDDe Then
                                nh = True
                                ni = oStm.oDtb.DDr(iDDr).offs
                            End If
                        Next
                        If ni = 0 Then
                            nh = False
                        End If
                        If nh AndAlso oStm.oDtb.ENT(SL.Block(LP.blk).CalendarSamePeriodDDe).XCDR.dicCX_Count() = 0 Then
                            oStm.oDtb.ENT(SL.Block(LP.blk).CalendarSamePeriodDDe).BLoadCodeDic(oStm)
                        End If
                    End If

                    'Increase indexes & calculate sum
                    Do Until f <= 0

                        'add=sum(NEB*DHV)
                        r = 0.0#  'SUM
                        LP.DHpar = 0
                        For d = LP.mNRJ + 1 To LP.mNRD
                            ' r is the linear offset of the current combination: each dimension's
                            ' multiplier times the cursor's zero-based position. For example,
                            ' multipliers 1 and 12 with positions 3 and 2 give r = 27.
                            r = r + oStm.oDtb.DDv(LayBlk.DDv).Dims.dmk(d) * (s1c(d) - BlkNEB.NEBini(d) - 1)
                            ' LP.DHpar gets the sum of the NEB values at the current cursors, so
                            ' code using LP during the writer calls sees this combination's value.
                            LP.DHpar += BlkNEB.NEB(s1c(d))
                        Next d


                        'BUFFER
                        If LayBlk.BlockFunction = 3 Then
                            gt = False
                            ' When o is 7 the start comes from the fiscal-year or calendar
                            ' helpers. CInt(r / v_nrPyear + 1) is the one-based period number, and
                            ' CInt rounds rather than truncates.
                            If o = 7 Then 'I.Y.
                                If LayBlk.FiscalYear = 1 Then
                                    x = GetPeriodFirstFY(oStm, o, CInt(r / v_nrPyear + 1), r)
                                Else
                                    If nh Then
                                        x = GetPeriodFirstYCV(oStm, o, CInt(r / v_nrPyear + 1), SL.Block(LP.blk).CalendarSamePeriodDDe, ni)
                                    Else
                                        x = GetPeriodFirst(oStm, o, CInt(r / v_nrPyear + 1))
                                    End If
                                End If
                            Else
                                'Indexes
                                If oStm.oDtb.DDe(o).CustomTimeEntity.Compliant Then
                                    If nh Then
                                        x = GetPeriodFirstYCV(oStm, o, CInt(r / v_nrPyear + 1), SL.Block(LP.blk).CalendarSamePeriodDDe, ni)
                                    Else
                                        x = GetPeriodFirst(oStm, o, CInt(r / v_nrPyear + 1))
                                    End If
                                Else
                                    If LayBlk.FiscalYear = 1 Then
                                        ' The fiscal-year start shifts the position by AsyFY
                                        ' twelfths of a cycle before taking the remainder, and x
                                        ' is never allowed below -r.
                                        x = -(Int(r / v_nrPyear - oStm.oDtb.AsyFY * iCycle / 12) Mod iCycle)
                                        If x < -r Then x = -r
                                    Else
                                        ' The calendar case goes back to the start of the cycle:
                                        ' with v_nrPyear = 1, iCycle = 12 and r = 14, 14 Mod 12 =
                                        ' 2, so x = -2.
                                        x = -(Int(r / v_nrPyear) Mod iCycle)
                                    End If
                                End If
                            End If

                            If iLagIdx > 0 Then
                                ' The cell is skipped unless NBuffer_3_IsTheLastLogicPeriod
                                ' accepts this period for the lag relation.
                                gt = Not NBuffer_3_IsTheLastLogicPeriod(oStm, iEntIdxLag, iLagIdx, (r / v_nrPyear) + 1, iOldPeriodCounter, iNewPeriodCounter, keepLastEqualElementAmount)
                            End If
                        ElseIf LayBlk.BlockFunction = eBlockFunction.AnalyticalOperation Then
                            If _rank AndAlso iRelIdx > 0 Then
                                gt = False
                                ' The NEB value of the last dimension identifies the period; a
                                ' repeated value sets gt, so later duplicates are skipped.
                                Dim periodcounter As Double = BlkNEB.NEB(s1c(LP.mNRD))
                                If hs.Contains(periodcounter) Then
                                    gt = True
                                Else
                                    hs.Add(periodcounter)
                                End If
                            End If
                        Else
                            If LayBlk.BlockFunction = 4 AndAlso iLagIdx > 0 Then
                                gt = Not NBuffer_3_IsTheLastLogicPeriod(oStm, iEntIdxLag, iLagIdx, (r / v_nrPyear) + 1, iOldPeriodCounter, iNewPeriodCounter, keepLastEqualElementAmount)
                            End If
                        End If

                        If Not gt Then
                            If oDDv.prot = 0 Then
                                For k = 0 To UBound(LP.JarrMod)
                                    ' Only fields flagged -1 in LP.JarrMod are written. With
                                    ' h_FLD_NR = 10, wAdd = 3 and k = 2, Sparini = 23, p = 2 and n
                                    ' = 22.
                                    LP.Sparini = k * LP.h_FLD_NR + wAdd
                                    If LP.JarrMod(k) = -1 Then
                                        p = CInt(Math.Truncate(LP.Sparini / LP.h_FLD_NR))
                                        n = LP.Sparini - 1
                                        NBuffer_3for(JarrMIX, n, wtyp, p, r, wDDv, v_nrPyear, nrPyear, iCycle, bx, x, y, u, v, iStep, LayBlk.BlockFunction, entbufrowidx, el, iXList, pDic, oStm.oDtb.DDe(iEntIdxLag).xMin - 1, oStm.oDtb.DDe(oEntIdx).xMin - 1, oStm.oDtb.ENT(iEntIdxLag), iRelIdx)
                                    End If
                                Next
                            Else
                                RdbMainSQL_3for(oStm, n, wtyp, p, r, wDDv, v_nrPyear, nrPyear, iCycle, x, y, iStep, LayBlk.BlockFunction, entbufrowidx)
                            End If
                        End If

                        'Increase counter
                        f = 0
                        ' The cursors advance like an odometer, the first dimension fastest. A
                        ' cursor at its end, or one that runs past its end, wraps to s2c and
                        ' carries to the next dimension. f records the dimension that advanced, so
                        ' it stays 0, ending the loop, once every cursor has wrapped.
                        For g = LP.mNRJ + 1 To LP.mNRD
                            If s1c(g) = (BlkNEB.NEBend(g)) Then
                                s1c(g) = s2c(g)
                            Else
                                s1c(g) = s1c(g) + 1
                                While s1c(g) <= (BlkNEB.NEBend(g))
                                    If BlkNEB.NEB(s1c(g)) >= 0 Then
                                        f = g
                                        Exit While
                                    End If
                                    s1c(g) = s1c(g) + 1
                                End While
                            End If
                            If s1c(g) > (BlkNEB.NEBend(g)) Then
                                s1c(g) = s2c(g)
                            End If
                            If f > 0 Then
                                Exit For
                            End If
                        Next g
                    Loop
                    If LayBlk.BlockFunction = eBlockFunction.AnalyticalOperation Then

                        ' After every combination has filled pDic, the statistics are computed at
                        ' once from the window bounds, ct, the aggregation bounds and the
                        ' overshoot by.
                        StatsValuesSet(SL, oDDv, LayBlk.XlsStats, LayBlk.BlockFunctionAnalytical, pDic, oEntIdx, oStm.oDtb.DDe(oEntIdx).xMin, ct, iCycle, bx, v, by, 0)
                    End If
                End If
                'Close RDB
                If oDDv.prot <> 0 Then RdbXCONNclose(oStm, wWrite, Nothing, Nothing)
            End If

        End Sub


    End Class

End Module
