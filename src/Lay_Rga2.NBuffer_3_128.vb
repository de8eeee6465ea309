' Walks every combination of non-negative entries in a block's dimension index table (BlkNEB). For
' each combination it computes a linear offset into the variable and passes that offset, with a
' period window, to a loader routine. The window values (x, y, intfreq, acr) are chosen from the
' block function code before the walk. For codes 3 and 4, relation records are read first to find
' a lock entity and the last loaded periods, so that combinations past the last logical period can
' be skipped. Unprotected variables are read through NBuffer_3for once per flagged field slot in
' LP.JarrMod; protected ones go through RdbMainSQL_3for between the connection open and close
' calls. For analytical operations the values gathered in mSDic are handed to StatsValuesSet after
' the walk.
Partial Module Lay_Rga2
    Partial Public NotInheritable Class RGT

#Region "Others 3"
        ''' <summary>
        ''' wAdd shifts the start position of each field slot. wDDv and wWrite go to the connection
        ''' open call for protected variables. JarrMIX, wtyp and wDDv are forwarded to the per-field
        ''' loader.
        ''' </summary>
        Private Sub NBuffer_3(ByRef JarrMIX As List(Of Decimal()), ByRef wDDv As Short, _
                             ByRef wAdd As Short, ByRef wtyp As Short, ByRef wWrite As Boolean)
            Dim d, dd, intfreq As Short
            Dim itim, idd, idi, ctim, iDDr As Short
            Dim EntLastLoadedIdx, CalendarSameOffs As Short
            Dim i, ie, n, p, x, y, ix, ir, acr As Integer
            Dim chd, chdMTplus, chdMTminus As Integer
            Dim dmrMin, dmrMax As Integer
            Dim LastLogicalPeriod, ValLastLoadedIdx, TimeXmax As Integer
            Dim dmrChdIdx As Integer = 0
            Dim xcolN, flgNewValue, HasCalendarSamePeriodCode As Boolean
            Dim dmr As Decimal
            Dim prd As Decimal
            Dim iprd, nrCycle As Integer
            Dim ma As Double
            Dim ArrWVAL3(,) As Integer
            Dim mSDic As Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Integer), Double())
            Dim HashSetValues As HashSet(Of Double)

            ' Both arrays are indexed by dimension number from LP.mNRJ+1 to LP.mNRD, so that range
            ' must stay within 0..32. ijMIX holds the current position in BlkNEB.NEB for each
            ' dimension; ini holds the position a dimension wraps back to.
            Dim ini(32) As Integer
            Dim ijMIX(32) As Integer

            ' prd is later the divisor that turns the offset dmr into a 1-based period number,
            ' CInt(dmr / prd + 1); for example dmr 24 with prd 12 gives period 3.
            prd = oStm.oDtb.DDv(LayBlk.DDv).pperiod
            iprd = oStm.oDtb.DDv(LayBlk.DDv).nrPyear

            ' A Cycle of 0 falls back to the yearly period count, so the Mod nrCycle steps below
            ' get a nonzero divisor whenever iprd is nonzero.
            nrCycle = LayBlk.Cycle
            If nrCycle = 0 Then nrCycle = iprd

            ' Only functions 3 and 4 fill the lock values. For every other function
            ' EntLastLoadedIdx stays 0, and the skip tests further down require it to be above 0.
            If LayBlk.BlockFunction = 3 OrElse LayBlk.BlockFunction = 4 Then
                'controls if the selected values are loaded
                itim = oDDv.time

                '---*** check LOCK ***---
                For i = 1 To oStm.oLay.EntsNr
                    ' If the layout contains the time entity itself, every lock value is reset to
                    ' zero and the search stops, so no combination is skipped.
                    If oStm.oLay.Ents(i).DDe = oDDv.time Then
                        idd = 0
                        EntLastLoadedIdx = 0
                        idi = 0
                        LastLogicalPeriod = 0
                        ValLastLoadedIdx = 0
                        TimeXmax = 0
                        Exit For
                    End If

                    ' Exit For below leaves only the inner loop, so a later matching layout entity
                    ' overwrites the values taken from an earlier one.
                    If oStm.oLay.Ents(i).DDe <= 10 Then
                        For ie = 1 To oStm.oDtb.DDrNr
                            ' A relation record matches when its idxl is the time entity and its
                            ' idxm is this layout entity; its offs becomes EntLastLoadedIdx.
                            If oStm.oDtb.DDe(oDDv.time).idx = oStm.oDtb.DDr(ie).idxl And oStm.oDtb.DDe(oStm.oLay.Ents(i).DDe).idx = oStm.oDtb.DDr(ie).idxm Then
                                idd = oStm.oLay.Ents(i).DDe
                                EntLastLoadedIdx = oStm.oDtb.DDr(ie).offs
                                idi = ie
                                ' These three values are kept only to be passed to
                                ' NBuffer_3_IsTheLastLogicPeriod inside the walk.
                                LastLogicalPeriod = CInt(GetLastPeriodIdxInstatus(oStm, itim))
                                ValLastLoadedIdx = oStm.oDtb.HDDVLoadedPeriods(oDDv.idx).LastLoadedPeriod
                                TimeXmax = oStm.oDtb.DDe(itim).xMax
                                Exit For
                            End If
                        Next ie
                    End If
                Next i
            End If

            '---*** end of check ***---


            'LayBlk.BlockFunction determines the loading cycle
            If oDDv.prot = 0 OrElse RdbXCONNopen(oStm, wWrite, wDDv) Then
                ' Each case sets the window start x, end y and step intfreq relative to the period
                ' of each combination. Case 1 is the previous period. Case 2 is the same period
                ' one year back, e.g. iprd 12 gives x = y = -12.
                Select Case LayBlk.BlockFunction

                    Case 0
                        intfreq = 1
                        x = 0
                        y = 0

                    Case 1
                        intfreq = 1
                        x = -1
                        y = -1

                    Case 2
                        intfreq = 1
                        x = -iprd
                        y = -iprd

                    ' x is not set here because function 3 recomputes it for every combination
                    ' inside the walk, from the period that offset falls in.
                    Case 3
                        intfreq = 1
                        ctim = oDDv.time
                        y = 0

                    Case 4
                        intfreq = 1
                        ' With nrCycle 12 this gives x = -11 and y = 0, a window of twelve periods
                        ' ending at the current one.
                        x = -(nrCycle - 1)
                        y = 0

                    Case 5
                        ' Same window as case 4, but intfreq spans the whole cycle in one step
                        ' instead of stepping one period at a time.
                        intfreq = nrCycle 'all the block
                        x = -(nrCycle - 1)
                        y = 0

                    Case 6
                        itim = oStm.oDtb.DDv(LayBlk.DDv).time
                        intfreq = 1
                        x = 0 'current time
                        ' Without a Cycle the window is only the current period; with one it
                        ' matches case 4.
                        If LayBlk.Cycle <> 0 Then
                            x = -(nrCycle - 1)
                        End If
                        y = 0

                        ' Bounds are made zero-based here and +1 is added back in the scan below,
                        ' so the scan runs from xMax down to xMin.
                        dmrMin = oStm.oDtb.DDe(itim).xMin - 1
                        dmrMax = oStm.oDtb.DDe(itim).xMax - 1

                        'initialize the working matrix (for HierarchyMask)
                        ReDim ArrWVAL3(SL.ValuesN._Rows, LayBlk.Bend)

                        'define if acr=true for this entity (considered in 0 position: time entity)
                        xcolN = False
                        acr = 0
                        ' xcolN is true when the time entity is the across entity or appears among
                        ' the layout entities. acr is searched only when it is in neither.
                        If LayBlk.AcrDDe = itim Then xcolN = True

                        If xcolN = False And itim > 0 Then
                            'defines if the layout has x-col position
                            For i = 1 To SL.EntsNr
                                If SL.Ents(i).DDe = itim Then
                                    xcolN = True
                                    Exit For
                                End If
                            Next i
                        End If

                        If Not (xcolN) And itim > 0 Then
                            ' Scanning from the highest period down leaves acr at the latest
                            ' selected period, or at 0 when none is selected.
                            For ie = dmrMax + 1 To dmrMin + 1 Step -1
                                If SelStatusQuery(oStm, itim, ie) Then
                                    acr = ie
                                    Exit For
                                End If
                            Next ie
                        End If

                    ' The analytical case picks a value entity idd for the variable's time entity
                    ' itim, then builds the window from the block's analytical settings.
                    Case 100

                        itim = oStm.oDtb.DDv(LayBlk.DDv).time

                        idd = 0

                        xcolN = False
                        For i = 1 To SL.EntsNr
                            If SL.Ents(i).DDe = itim Then
                                xcolN = True
                                Exit For
                            End If
                        Next i

                        If xcolN = False Then
                            ' This loop has no Exit For, so the last layout entity with index 10
                            ' or below is the one kept.
                            For i = 1 To SL.EntsNr
                                If SL.Ents(i).DDe <= 10 Then
                                    idd = SL.Ents(i).DDe 'if the value entity is in the layout uses that one
                                End If
                            Next i
                        End If

                        If idd = 0 Then
                            If LayBlk.BlockFunctionAnalytical.TimeEntityIdx = 0 OrElse LayBlk.BlockFunctionAnalytical.TimeEntityIdx = itim Then
                                'time entity is the same as the value entity
                                idd = itim
                            Else 'time entity and value entity are different. Uses the first entity defined as time.
                                ' EntTbl maps the configured TimeEntityIdx to an entity index.
                                idd = oStm.oDtb.EntTbl(LayBlk.BlockFunctionAnalytical.TimeEntityIdx)

                                'Verify if that entity has the same n.of periods in one year of the value entity. If yes, ignore prev. code and set value entity=time entity
                                If oStm.oDtb.DDe(idd).nrPyear > oStm.oDtb.DDe(itim).nrPyear Then
                                    idd = itim
                                End If
                            End If
                        End If

                        If idd = 0 Then
                            idd = itim
                        End If

                        If LayBlk.BlockFunctionAnalytical.TimeEntityIdx = 0 Then
                            ' This writes into the block itself, so the chosen entity persists and
                            ' later calls skip this default.
                            LayBlk.BlockFunctionAnalytical.TimeEntityIdx = idd
                        End If


                        'device to manage problem of R increasing when the variable is based on a FX at a lower time level.----------------
                        Dim tmpDDV As TYPES_DB.DDvType = oStm.oDtb.DDv(LayBlk.DDv)
                        ' LastPeriodIdx 0 takes the highlighted period, -1 the last loaded period,
                        ' and a positive value is used as is. Any other negative value leaves y at
                        ' 0.
                        Select Case LayBlk.BlockFunctionAnalytical.LastPeriodIdx
                            Case 0 ' Highlighted
                                y = CInt(GetLastPeriodIdxInstatus(oStm, itim))
                            Case -1 'Last Available
                                y = oStm.oDtb.HDDVLoadedPeriods(tmpDDV.idx).LastLoadedPeriod
                            Case Is > 0 ' Specific
                                y = LayBlk.BlockFunctionAnalytical.LastPeriodIdx
                        End Select

                        If Not LayBlk.BlockFunctionAnalytical.LastPeriodIdx = -1 Then
                            Select Case LayBlk.BlockFunctionAnalytical.BlockStatisticalFunctionID
                                ' For these statistic IDs, y is capped at the last loaded period
                                ' and chdMTminus records the overshoot. For example, y 30 with
                                ' last loaded 27 gives chdMTminus 3 and y 27; y 20 gives
                                ' chdMTminus -7 and y stays 20.
                                Case 15000, 15100, 15150, 15200, 17000, 17100, 17200

                                    chdMTminus = y - oStm.oDtb.HDDVLoadedPeriods(tmpDDV.idx).LastLoadedPeriod
                                    y = Math.Min(oStm.oDtb.HDDVLoadedPeriods(tmpDDV.idx).LastLoadedPeriod, y)
                            End Select
                        End If

                        ' The start is resolved after the end because cases -2 and -3 depend on y.
                        ' Case -3 with y 24 and nrPyear 12 gives x = 13, a window of twelve
                        ' periods ending at y.
                        Select Case LayBlk.BlockFunctionAnalytical.FirstPeriodIdx
                            Case 0 ' Highlighted
                                x = CInt(GetFirstPeriodIdxInstatus(oStm, itim))
                            Case -1 ' Last Available
                                x = oStm.oDtb.HDDVLoadedPeriods(tmpDDV.idx).FirstLoadedPeriod
                            Case -2 ' Last Year
                                x = y + GetPeriodFirst(oStm, itim, y)
                            Case -3 ' Previous Year
                                x = y - oStm.oDtb.DDe(itim).nrPyear + 1
                            Case Is > 0 ' Specific
                                x = LayBlk.BlockFunctionAnalytical.FirstPeriodIdx
                        End Select

                        ' chd keeps x before the rebasing below and is passed to StatsValuesSet.
                        chd = x ' only used for the case of time with dme different from val dme
                        ' When idd is itim, ix and ir simply mirror x and y. Otherwise both ends
                        ' are mapped through the first relation record from itim to idd; if none
                        ' exists, ix, ir and idi stay 0.
                        If idd = itim Then
                            ix = x
                            ir = y
                            idi = 0
                        Else
                            For iDDr = 1 To oStm.oDtb.DDrNr
                                If oStm.oDtb.DDr(iDDr).idxl = itim And oStm.oDtb.DDr(iDDr).idxm = idd Then
                                    idi = iDDr
                                    ix = oStm.oDtb.ENT(itim).B_RelMoreGet(oStm.oDtb.DDr(iDDr).offs, x)
                                    ir = oStm.oDtb.ENT(itim).B_RelMoreGet(oStm.oDtb.DDr(iDDr).offs, y)
                                    Exit For
                                End If
                            Next iDDr
                        End If

                        ' Bounds become zero-based relative to each entity's xMin. With xMin 1, x
                        ' 13 and y 24 become 12 and 23, and nrCycle below becomes 12.
                        x = x - oStm.oDtb.DDe(itim).xMin
                        y = y - oStm.oDtb.DDe(itim).xMin
                        ix = ix - oStm.oDtb.DDe(idd).xMin
                        ir = ir - oStm.oDtb.DDe(idd).xMin

                        ' nrCycle is overwritten with the window length, and from here on the
                        ' loader and StatsValuesSet receive that length.
                        nrCycle = y - x + 1
                        chdMTplus = ir - ix + 1
                        intfreq = 1

                        ' mSDic is created only in this case; every other case passes it to the
                        ' loader unset.
                        mSDic = New Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Integer), Double())()

                        xcolN = False
                        acr = 0
                        If LayBlk.AcrDDe = itim Then xcolN = True

                        If xcolN = False And idd > 0 Then
                            'defines if the layout has x-col position
                            For i = 1 To SL.EntsNr
                                If SL.Ents(i).DDe = idd Then
                                    xcolN = True
                                    Exit For
                                End If
                            Next i
                        End If

                        If Not (xcolN) And itim > 0 Then
                            ' Absolute period indices are rebuilt by adding xMin back, so acr
                            ' holds the latest selected period within the window.
                            For ie = y + oStm.oDtb.DDe(itim).xMin To x + oStm.oDtb.DDe(itim).xMin Step -1
                                If SelStatusQuery(oStm, itim, ie) Then
                                    acr = ie
                                    Exit For
                                End If
                            Next ie
                        End If
                End Select


                ' d counts the dimensions that have at least one non-negative NEB entry. Negative
                ' entries are skipped everywhere in the walk.
                d = 0
                ' Unprotected variables start every dimension at its first valid entry. Protected
                ' variables start all dimensions but the last at their last valid entry, and the
                ' last dimension at its first.
                If oDDv.prot = 0 Then 'non protected db
                    ' initialize block pointer
                    For dd = LP.mNRJ + 1 To LP.mNRD
                        ijMIX(dd) = BlkNEB.NEBini(dd) + 1
                        Do Until ijMIX(dd) > BlkNEB.NEBend(dd)
                            If BlkNEB.NEB(ijMIX(dd)) >= 0 Then
                                ini(dd) = ijMIX(dd)
                                d = d + 1
                                Exit Do
                            End If
                            ijMIX(dd) = ijMIX(dd) + 1
                        Loop
                    Next dd
                Else
                    'initialize block pointer to the first non null EL_, then use the last EL_ of each dimension
                    For dd = LP.mNRJ + 1 To LP.mNRD - 1
                        ijMIX(dd) = BlkNEB.NEBend(dd)
                        Do Until ijMIX(dd) < BlkNEB.NEBini(dd) + 1
                            If BlkNEB.NEB(ijMIX(dd)) >= 0 Then
                                ini(dd) = ijMIX(dd)
                                d = d + 1
                                Exit Do
                            End If
                            ijMIX(dd) = ijMIX(dd) - 1
                        Loop
                    Next dd

                    For dd = LP.mNRD To LP.mNRD
                        ijMIX(dd) = BlkNEB.NEBini(dd) + 1
                        Do Until ijMIX(dd) > BlkNEB.NEBend(dd)
                            If BlkNEB.NEB(ijMIX(dd)) >= 0 Then
                                ini(dd) = ijMIX(dd)
                                d = d + 1
                                Exit Do
                            End If
                            ijMIX(dd) = ijMIX(dd) + 1
                        Loop
                    Next dd
                End If

                ' The walk runs only when every dimension from mNRJ+1 to mNRD found a valid entry.
                If d >= LP.mNRD - LP.mNRJ Then

                    If LayBlk.BlockFunction = eBlockFunction.AnalyticalOperation Then
                        If xcolN AndAlso idi > 0 Then
                            ' The set is created under the same condition that later guards its
                            ' use inside the walk.
                            HashSetValues = New HashSet(Of Double)
                        End If
                    End If

                    ' Loads the code dictionary of a custom time entity once before the walk, and
                    ' only when it is still empty.
                    If LayBlk.BlockFunction = 3 AndAlso ctim > 0 AndAlso oStm.oDtb.DDe(ctim).CustomTimeEntity.Compliant AndAlso oStm.oDtb.ENT(ctim).XCDR.dicCX_Count = 0 Then
                        oStm.oDtb.ENT(ctim).BLoadCodeDic(oStm)
                    End If

                    HasCalendarSamePeriodCode = False
                    CalendarSameOffs = 0
                    ' The last matching relation record wins, because the loop has no Exit For. An
                    ' offs of 0 is treated as no relation at all.
                    If LayBlk.BlockFunction = 3 AndAlso SL.Block(LP.blk).CalendarSamePeriodDDe > 0 AndAlso SL.Block(LP.blk).CalendarSamePeriodDDe <> ctim AndAlso oStm.oDtb.DDe(ctim).CustomTimeEntity.Compliant Then
                        For iDDr = 1 To oStm.oDtb.DDrNr
                            If oStm.oDtb.DDr(iDDr).idxl = ctim AndAlso oStm.oDtb.DDr(iDDr).idxm = SL.Block(LP.blk).CalendarSamePeriodDDe Then
                                HasCalendarSamePeriodCode = True
                                CalendarSameOffs = oStm.oDtb.DDr(iDDr).offs
                            End If
                        Next iDDr

                        If CalendarSameOffs = 0 Then
                            HasCalendarSamePeriodCode = False
                        End If

                        If HasCalendarSamePeriodCode AndAlso oStm.oDtb.ENT(SL.Block(LP.blk).CalendarSamePeriodDDe).XCDR.dicCX_Count = 0 Then
                            oStm.oDtb.ENT(SL.Block(LP.blk).CalendarSamePeriodDDe).BLoadCodeDic(oStm)
                        End If
                    End If

                    ' The loop repeats while the step at the bottom advanced some dimension. d = 0
                    ' there means every dimension wrapped back to its start.
                    Do While d > 0
                        dmr = 0
                        LP.DHpar = 0

                        For dd = LP.mNRJ + 1 To LP.mNRD
                            ' dmr sums dmk times the zero-based position in each dimension. With
                            ' dmk 1 and 12 at positions 3 and 2, dmr = 3 + 24 = 27. DHpar sums the
                            ' NEB values at those positions.
                            dmr = dmr + oStm.oDtb.DDv(LayBlk.DDv).Dims.dmk(dd) * (ijMIX(dd) - BlkNEB.NEBini(dd) - 1)
                            LP.DHpar = LP.DHpar + BlkNEB.NEB(ijMIX(dd))
                        Next dd

                        'get the initial period corresponding to the block based on the original period definition
                        If LayBlk.BlockFunction = 3 Then
                            flgNewValue = False
                            If ctim = 7 Then
                                'verify if is a normal calendar  entity starting in january.
                                If LayBlk.FiscalYear = 1 Then
                                    x = GetPeriodFirstFY(oStm, ctim, CInt((dmr / prd + 1)), dmr)
                                ElseIf HasCalendarSamePeriodCode Then
                                    x = GetPeriodFirstYCV(oStm, ctim, CInt((dmr / prd + 1)), SL.Block(LP.blk).CalendarSamePeriodDDe, CalendarSameOffs)
                                Else
                                    x = GetPeriodFirst(oStm, ctim, CInt((dmr / prd + 1)))
                                End If
                            ElseIf oStm.oDtb.DDe(ctim).CustomTimeEntity.Compliant Then
                                If HasCalendarSamePeriodCode Then
                                    x = GetPeriodFirstYCV(oStm, ctim, CInt((dmr / prd + 1)), SL.Block(LP.blk).CalendarSamePeriodDDe, CalendarSameOffs)
                                Else
                                    x = GetPeriodFirst(oStm, ctim, CInt((dmr / prd + 1)))
                                End If
                            ElseIf LayBlk.FiscalYear = 1 Then
                                'find out the first period of the fiscal year
                                x = -Int(dmr / prd - oStm.oDtb.AsyFY * nrCycle / 12) Mod nrCycle
                                'verifies if the period is lower than the start of the block
                                If x < -dmr Then
                                    ' The fiscal start is clamped so the window never begins
                                    ' before offset 0.
                                    x = -dmr
                                End If
                            Else
                                ' x is the offset back to the start of the cycle holding this
                                ' period. With dmr 27, prd 1 and nrCycle 12, -27 Mod 12 gives x =
                                ' -3.
                                x = (-Int(dmr / prd)) Mod nrCycle
                            End If
                            ' flgNewValue set to True means this combination is skipped: nothing
                            ' is loaded for it.
                            If EntLastLoadedIdx > 0 Then flgNewValue = Not NBuffer_3_IsTheLastLogicPeriod(oStm, itim, EntLastLoadedIdx, CInt(dmr / prd + 1), LastLogicalPeriod, ValLastLoadedIdx, TimeXmax)

                        ElseIf LayBlk.BlockFunction = eBlockFunction.AnalyticalOperation AndAlso xcolN = True AndAlso idi > 0 Then
                            flgNewValue = False
                            ' The NEB value of the last dimension is the key here. A value already
                            ' seen skips the load, so each distinct value is loaded once.
                            ma = BlkNEB.NEB(ijMIX(LP.mNRD))
                            If HashSetValues.Contains(ma) Then
                                flgNewValue = True
                            Else
                                HashSetValues.Add(ma)
                            End If
                        ElseIf LayBlk.BlockFunction = 4 AndAlso EntLastLoadedIdx > 0 Then
                            flgNewValue = Not NBuffer_3_IsTheLastLogicPeriod(oStm, itim, EntLastLoadedIdx, CInt(dmr / prd + 1), LastLogicalPeriod, ValLastLoadedIdx, TimeXmax)
                        End If

                        If Not (flgNewValue) Then
                            If oDDv.prot = 0 Then
                                'search for the values of the block
                                For i = 0 To UBound(LP.JarrMod)
                                    ' With h_FLD_NR 10, wAdd 3 and i 2, Sparini is 23, p is 2 and
                                    ' n is 22. Only slots whose JarrMod entry is -1 are loaded.
                                    LP.Sparini = i * LP.h_FLD_NR + wAdd
                                    If LP.JarrMod(i) = -1 Then

                                        p = Math.Truncate(LP.Sparini / LP.h_FLD_NR)
                                        n = LP.Sparini - 1

                                        ' The final arguments pass each entity's xMin - 1 so the
                                        ' loader can work against the zero-based bounds set above.
                                        NBuffer_3for(JarrMIX, n, wtyp, p, dmr, wDDv, prd, iprd, nrCycle, chdMTplus, x, y, ix, ir, intfreq, LayBlk.BlockFunction, acr, dmrChdIdx, ArrWVAL3, mSDic, _
                                        oStm.oDtb.DDe(itim).xMin - 1, oStm.oDtb.DDe(idd).xMin - 1, oStm.oDtb.ENT(itim), idi)

                                    End If
                                Next
                            Else
                                ' The protected path is called once per combination, not once per
                                ' field slot.
                                RdbMainSQL_3for(oStm, n, wtyp, p, dmr, wDDv, prd, iprd, nrCycle, x, y, intfreq, LayBlk.BlockFunction, acr)
                            End If
                        End If

                        'Increase the lowest dimension
                        d = 0
                        ' Odometer step: the lowest dimension moves to its next non-negative
                        ' entry. When a dimension runs out, it resets to ini and the next
                        ' dimension is tried. d records the dimension that advanced and ends the
                        ' step.
                        For dd = LP.mNRJ + 1 To LP.mNRD
                            If ijMIX(dd) = BlkNEB.NEBend(dd) Then
                                ijMIX(dd) = ini(dd)
                            Else
                                ijMIX(dd) = ijMIX(dd) + 1
                                Do Until ijMIX(dd) > BlkNEB.NEBend(dd)
                                    If BlkNEB.NEB(ijMIX(dd)) >= 0 Then
                                        d = dd
                                        Exit Do
                                    End If
                                    ijMIX(dd) = ijMIX(dd) + 1
                                Loop
                            End If
                            ' Covers a scan that ran past NEBend without finding a valid entry.
                            If ijMIX(dd) > BlkNEB.NEBend(dd) Then
                                ijMIX(dd) = ini(dd)
                            End If


                            If d > 0 Then
                                Exit For
                            End If
                        Next dd
                    Loop

                    If LayBlk.BlockFunction = eBlockFunction.AnalyticalOperation Then
                        ' Called once after the walk with everything mSDic gathered, using the
                        ' rebased window length and the unrebased start chd.
                        StatsValuesSet(SL, oDDv, LayBlk.XlsStats, LayBlk.BlockFunctionAnalytical, mSDic, _
                        idd, oStm.oDtb.DDe(itim).xMin, chd, nrCycle, chdMTplus, ir, chdMTminus, 0)
                    End If


                End If

                ' Closes the connection opened in the entry condition. Unprotected variables never
                ' open one, because OrElse skips the open call.
                If oDDv.prot <> 0 Then RdbXCONNclose(oStm, wWrite, Nothing, Nothing)
            End If
        End Sub

#End Region

    End Class
End Module
