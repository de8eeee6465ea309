' Fills the result grid BER of a layout block from the tensor store of a data variable, one
' combination of the non-time dimension entries at a time. NBuffer_3 first works out the time
' window from the block function: wFirst, wLast, their logic-entity counterparts, NrCycle and
' wDivi. It then walks the combinations of valid BlkNEB entries like an odometer. For each
' combination that is not bypassed, it calls NBuffer_3for once under engine bit 10, or once per
' JarrMod slot equal to -1 otherwise. NBuffer_3for adds up the stored values over the window,
' either into one row (pianoCol1) or per period (pianoCol), and writes them to BER, to the
' VLast/BER last-value pair or to the per-cell VPeriods arrays. Both methods share class state
' such as LayBlk, oDDv, SL, LP, LPdyn, BlkNEB, NrCycle, NrCycleLogic, TimeDDeLogic and wLastLogic,
' so NBuffer_3 must set the window before it calls NBuffer_3for.
#Region "Imports"

Imports System.Reflection
Imports BoardSharedStructures.BoardDataEnums
Imports TYPES_DB.DBvars
Imports TYPES_Layout.LayDatTypes
Imports TYPES_Layout

#End Region


Partial Public Module Lay_Rga5ten


    Partial Public Class tenRGA

        ''' <summary>
        ''' wAdd shifts the first field slot of each JarrMod block. wtyp selects how values are
        ''' read: 1 as Single, 2 and 4 as Double, 3 as Integer or Short; 5, 6 and 7 are skipped
        ''' while adding values up.
        ''' </summary>
        Private Sub NBuffer_3(ByRef wAdd As Int16, ByRef wtyp As Int16, ByRef wWrite As Boolean)
            Dim wJ As Integer
            Dim iVar As Int16
            Dim lag As Double
            Dim lagcumul As Double
            ' init(n) is the current BlkNEB index for dimension n and pervar(n) the first valid
            ' one, used to reset on carry; the arrays are used from index 1, so up to 32
            ' dimensions fit.
            Dim init(32) As Integer
            Dim pervar(32) As Integer
            Dim wFirst, wLast As Integer
            Dim wFirstLogic As Integer
            Dim wDivi As Int16
            Dim SparUp As Integer
            Dim ColumnAcc As Integer
            Dim LastPunt(,) As Integer
            Dim TimePuntSet As HashSet(Of Double)
            Dim EntTimeLogicIdx As Int16
            Dim LogicFirstPeriod As Integer
            Dim LogicLastPeriod As Integer
            Dim LogicMaxPeriod As Integer

            ' lag is the variable's period length; lagcumul / lag + 1 turns a linear offset into a
            ' 1-based period number.
            lag = CDbl(oStm.oDtb.DDv(LayBlk.DDv).pperiod)
            Dim iNrPy As Integer = oStm.oDtb.DDv(LayBlk.DDv).nrPyear

            ' NrCycle is class state; a block cycle of zero falls back to periods per year, so a
            ' 12-period variable with Cycle 0 gets a 12-period window.
            NrCycle = LayBlk.Cycle
            If NrCycle = 0 Then
                NrCycle = iNrPy
            End If

            Dim Npg As Integer
            Dim bypassDates As Boolean = False
            Dim band1 As Boolean

            Dim TimePunt As Int32
            Dim TimeDDeLock As Int16

            Dim TimeDDeLockTmpFlag As Int16

            ' For block functions 3 and 4, searches the layout entities for one tied to the time
            ' entity by a DDr relation (time idx as idxl, entity idx as idxm), keeping its
            ' relation offset and period bounds for NBuffer_3_IsTheLastLogicPeriod. If the time
            ' entity itself is a layout entity, all these values are cleared and the search stops.
            If LayBlk.BlockFunction = 3 OrElse LayBlk.BlockFunction = 4 Then 'c("@UT") c("@FY")
                TimeDDeLock = oDDv.time
                Dim iCntLoc As Integer = oStm.oLay.EntsNr
                For n As Integer = 1 To iCntLoc
                    If oStm.oLay.Ents(n).DDe = oDDv.time Then
                        TimeDDeLogic = 0
                        TimeDDeLockTmpFlag = 0
                        EntTimeLogicIdx = 0
                        LogicFirstPeriod = 0
                        LogicLastPeriod = 0
                        LogicMaxPeriod = 0
                        Exit For
                    End If
                    ' Only entity codes up to 10 are tried as logic time entities; case 100 uses
                    ' the same bound.
                    If oStm.oLay.Ents(n).DDe > 10 Then Continue For
                    Dim iCntLocDDr As Integer = oStm.oDtb.DDrNr
                    For i As Integer = 1 To iCntLocDDr
                        If _
                            oStm.oDtb.DDe(oDDv.time).idx = oStm.oDtb.DDr(i).idxl _
                            And oStm.oDtb.DDe(oStm.oLay.Ents(n).DDe).idx = oStm.oDtb.DDr(i).idxm Then

                            TimeDDeLogic = oStm.oLay.Ents(n).DDe
                            EntTimeLogicIdx = oStm.oDtb.DDr(i).offs
                            TimeDDeLockTmpFlag = CShort(i)

                            ' LogicFirstPeriod receives the last period index in status of the
                            ' time entity, LogicLastPeriod the variable's last loaded period and
                            ' LogicMaxPeriod the time entity's xMax.
                            LogicFirstPeriod =
                                CInt(SelectModule.GetLastPeriodIdxInstatus(oStm, TimeDDeLock))
                            LogicLastPeriod = oStm.oDtb.HDDVLoadedPeriods(oDDv.idx).LastLoadedPeriod
                            LogicMaxPeriod = oStm.oDtb.DDe(TimeDDeLock).xMax
                            ' Exit For leaves only the relation loop, so a later matching layout
                            ' entity overwrites these values, and a later time entity resets them
                            ' to zero.
                            Exit For
                        End If
                    Next
                Next
            End If

            ' Each case sets the window as offsets from the current period (indice in
            ' NBuffer_3for): NORM covers 0..0, CUR covers -1..-1 and YRAG covers one year back, so
            ' 12 periods per year gives -12..-12.
            Select Case LayBlk.BlockFunction
                Case 0 'NORM

                    wDivi = 1
                    wFirst = 0
                    wLast = 0
                Case 1 'CUR
                    wDivi = 1
                    wFirst = -1
                    wLast = -1
                Case 2 'YRAG
                    wDivi = 1
                    wFirst = -iNrPy
                    wLast = -iNrPy
                ' UT fixes only wLast here; wFirst is computed per combination in the main loop
                ' from its position in the cycle.
                Case 3 'UT
                    wDivi = 1
                    iVar = oDDv.time
                    wLast = 0
                ' With NrCycle 3 the window is -2..0, the three periods ending at the current one.
                Case 4 'A90
                    wDivi = 1
                    wFirst = -(NrCycle - 1)
                    wLast = 0
                Case 5 'SSUM()
                    ' Same window as case 4, but dividing by NrCycle turns the sum into a mean:
                    ' values 3, 6 and 9 give 18 / 3 = 6.
                    wDivi = CShort(NrCycle)
                    wFirst = -(NrCycle - 1)
                    wLast = 0
                Case 6
                    TimeDDeLock = oStm.oDtb.DDv(LayBlk.DDv).time
                    wDivi = 1
                    wFirst = 0
                    If LayBlk.Cycle <> 0 Then
                        wFirst = -(NrCycle - 1)
                    End If
                    wLast = 0
                    Dim wx As Integer = oStm.oDtb.DDe(TimeDDeLock).xMin - 1
                    Dim wpre As Integer = oStm.oDtb.DDe(TimeDDeLock).xMax - 1
                    Dim iCnt1r As Integer = SL.ValuesN._Rows
                    Dim iCntc As Integer = LayBlk.Bend
                    ' LastPunt holds, per result row and block column, the latest period already
                    ' written; NBuffer_3for reads and updates it as VLast.
                    ReDim LastPunt(iCnt1r, iCntc)
                    band1 = False
                    ColumnAcc = 0
                    ' band1 is true when the time entity runs across the block or appears among
                    ' the SL entities; ColumnAcc then stays zero.
                    If LayBlk.AcrDDe = TimeDDeLock Then
                        band1 = True
                    End If
                    If band1 = False And TimeDDeLock > 0 Then
                        Dim iLoc1Cnt As Integer = SL.EntsNr
                        For n As Integer = 1 To iLoc1Cnt
                            If SL.Ents(n).DDe = TimeDDeLock Then
                                band1 = True
                                Exit For
                            End If
                        Next
                    End If
                    If band1 = False And TimeDDeLock > 0 Then
                        ' Otherwise scans from xMax down to xMin (wpre + 1 down to wx + 1) and
                        ' keeps the latest period whose selection status is true. For example,
                        ' xMin 1, xMax 24 and periods 1 to 15 selected give ColumnAcc 15.
                        For ix As Integer = wpre + 1 To wx + 1 Step -1
                            If SelectModule.SelStatusQuery(oStm, TimeDDeLock, ix) Then
                                ColumnAcc = ix
                                Exit For
                            End If
                        Next
                    End If
                ' Resolves both the time entity (TimeDDeLock) and the logic entity used for
                ' grouping, builds the window in absolute periods and then rebases it to zero.
                Case 100 '@TIME_C("@Time")
                    TimeDDeLock = oStm.oDtb.DDv(LayBlk.DDv).time
                    TimeDDeLogic = 0
                    Dim bFound As Boolean = False
                    Dim iCnt1r As Integer = SL.EntsNr
                    For n As Integer = 1 To iCnt1r
                        If SL.Ents(n).DDe = TimeDDeLock Then
                            bFound = True
                            Exit For
                        End If
                    Next

                    ' When the time entity is not a row entity, the loop does not stop at the
                    ' first match, so the last SL entity with code 10 or below becomes the logic
                    ' entity.
                    If Not bFound Then
                        Dim iCntLoc As Integer = SL.EntsNr
                        For n As Integer = 1 To iCntLoc
                            If SL.Ents(n).DDe > 10 Then Continue For
                            TimeDDeLogic = SL.Ents(n).DDe
                        Next
                    End If
                    If TimeDDeLogic = 0 Then
                        ' With no logic entity found, uses the block's TimeEntityIdx through
                        ' EntTbl, and falls back to the time entity when that entity has more
                        ' periods per year than the time entity.
                        If LayBlk.BlockFunctionAnalytical.TimeEntityIdx = 0 _
                            OrElse LayBlk.BlockFunctionAnalytical.TimeEntityIdx = TimeDDeLock Then
                            TimeDDeLogic = TimeDDeLock
                        Else
                            TimeDDeLogic = oStm.oDtb.EntTbl(LayBlk.BlockFunctionAnalytical.TimeEntityIdx)
                            If oStm.oDtb.DDe(TimeDDeLogic).nrPyear > oStm.oDtb.DDe(TimeDDeLock).nrPyear Then
                                TimeDDeLogic = TimeDDeLock
                            End If
                        End If
                    End If
                    If TimeDDeLogic = 0 Then
                        TimeDDeLogic = TimeDDeLock
                    End If
                    ' Writes the resolved entity back into LayBlk, so TimeEntityIdx is no longer
                    ' zero the next time this block is evaluated.
                    If LayBlk.BlockFunctionAnalytical.TimeEntityIdx = 0 Then
                        LayBlk.BlockFunctionAnalytical.TimeEntityIdx = TimeDDeLogic
                    End If
                    Dim VV As TYPES_DB.DDvType = oStm.oDtb.DDv(LayBlk.DDv)
                    ' LastPeriodIdx codes: 0 means the last period in status, -1 the last loaded
                    ' period, and a positive value an explicit period.
                    Dim wx As Integer = LayBlk.BlockFunctionAnalytical.LastPeriodIdx
                    If wx = 0 Then
                        wLast = CInt(SelectModule.GetLastPeriodIdxInstatus(oStm, TimeDDeLock))
                    ElseIf wx = -1 Then
                        wLast = oStm.oDtb.HDDVLoadedPeriods(VV.idx).LastLoadedPeriod
                    ElseIf wx > 0 Then
                        wLast = LayBlk.BlockFunctionAnalytical.LastPeriodIdx
                    End If
                    If LayBlk.BlockFunctionAnalytical.LastPeriodIdx <> -1 Then
                        ' For the listed statistical IDs, wOffset keeps how far wLast runs past
                        ' the loaded data, and wLast is clamped: wLast 30 with last loaded 27
                        ' gives wOffset 3 and wLast 27.
                        Select Case LayBlk.BlockFunctionAnalytical.BlockStatisticalFunctionID
                            Case 15000,
                                 15100,
                                 15150,
                                 15200,
                                 17000,
                                 17100,
                                 17200
                                wOffset = wLast - oStm.oDtb.HDDVLoadedPeriods(VV.idx).LastLoadedPeriod
                                wLast = Math.Min(
                                        oStm.oDtb.HDDVLoadedPeriods(VV.idx).LastLoadedPeriod, wLast)
                            Case Else
                        End Select
                    End If

                    ' FirstPeriodIdx codes: 0 means the first period in status, -1 the first
                    ' loaded, -2 wLast plus GetPeriodFirst, -3 one year ending at wLast (nrPyear
                    ' 12, wLast 30 gives 19), and a positive value an explicit period.
                    wx = LayBlk.BlockFunctionAnalytical.FirstPeriodIdx
                    If wx = 0 Then
                        wFirst = CInt(SelectModule.GetFirstPeriodIdxInstatus(oStm, TimeDDeLock))
                    ElseIf wx = -1 Then
                        wFirst = oStm.oDtb.HDDVLoadedPeriods(VV.idx).FirstLoadedPeriod
                    ElseIf wx = -2 Then
                        wFirst = wLast + GetPeriodFirst(oStm, TimeDDeLock, wLast)
                    ElseIf wx = -3 Then
                        wFirst = wLast - oStm.oDtb.DDe(TimeDDeLock).nrPyear + 1
                    ElseIf wx > 0 Then
                        wFirst = LayBlk.BlockFunctionAnalytical.FirstPeriodIdx
                    End If

                    ' Logic bounds equal the time bounds for the same entity; otherwise they are
                    ' mapped through the first DDr from time to logic entity with B_RelMoreGet,
                    ' and TimeDDeLockTmpFlag keeps that relation's index for NBuffer_3for.
                    If TimeDDeLogic = TimeDDeLock Then
                        wFirstLogic = wFirst
                        wLastLogic = wLast
                        TimeDDeLockTmpFlag = 0
                    Else
                        For i As Int16 = 1 To oStm.oDtb.DDrNr
                            If oStm.oDtb.DDr(i).idxl = TimeDDeLock And oStm.oDtb.DDr(i).idxm = TimeDDeLogic Then
                                TimeDDeLockTmpFlag = i
                                wFirstLogic = oStm.oDtb.ENT(TimeDDeLock).B_RelMoreGet(oStm.oDtb.DDr(i).offs, wFirst)
                                wLastLogic = oStm.oDtb.ENT(TimeDDeLock).B_RelMoreGet(oStm.oDtb.DDr(i).offs, wLast)
                                Exit For
                            End If
                        Next
                    End If
                    ' Rebases all bounds to zero-based positions: with xMin 1 and periods 19..30
                    ' the window becomes 18..29, and NrCycle is overwritten with 12.
                    wFirst -= oStm.oDtb.DDe(TimeDDeLock).xMin
                    wLast -= oStm.oDtb.DDe(TimeDDeLock).xMin
                    wFirstLogic -= oStm.oDtb.DDe(TimeDDeLogic).xMin
                    wLastLogic -= oStm.oDtb.DDe(TimeDDeLogic).xMin
                    NrCycle = wLast - wFirst + 1
                    NrCycleLogic = wLastLogic - wFirstLogic + 1

                    wDivi = 1
                    ' A fresh VPeriods per call; NBuffer_3for fills it with per-period sums for
                    ' moving-average blocks.
                    VPeriods = New Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Integer), Double())
                    band1 = False
                    ColumnAcc = 0
                    If LayBlk.AcrDDe = TimeDDeLock Then
                        band1 = True
                    End If
                    ' Unlike case 6, this check looks in SL for the logic entity, not for the time
                    ' entity.
                    If band1 = False And TimeDDeLogic > 0 Then
                        Dim iCntLoc As Integer = SL.EntsNr
                        For n As Integer = 1 To iCntLoc
                            If SL.Ents(n).DDe = TimeDDeLogic Then
                                band1 = True
                                Exit For
                            End If
                        Next
                    End If
                    If band1 = False And TimeDDeLock > 0 Then
                        ' The loop adds xMin back, so the status query sees absolute periods,
                        ' scanned from wLast down to wFirst.
                        For ix As Integer = wLast + oStm.oDtb.DDe(TimeDDeLock).xMin To wFirst + _
                                            oStm.oDtb.DDe(TimeDDeLock).xMin Step -1
                            If SelectModule.SelStatusQuery(oStm, TimeDDeLock, ix) Then
                                ColumnAcc = ix
                                Exit For
                            End If
                        Next
                    End If
                Case Else
            End Select
            ' Starts each dimension at its first BlkNEB entry that is not negative; Num counts the
            ' dimensions that have one.
            Dim Num As Int16 = 0
            For n As Int16 = 1 To LP.mNRD - LP.mNRJ
                init(n) = BlkNEB.NEBini(n) + 1
                Dim bEnd As Integer = BlkNEB.NEBend(n)
                While init(n) <= bEnd
                    If BlkNEB.NEB(init(n)) >= 0 Then
                        pervar(n) = init(n)
                        Num += 1S
                        Exit While
                    End If
                    init(n) = init(n) + 1
                End While
            Next
            ' Runs only when every dimension has at least one valid entry; otherwise nothing is
            ' written.
            If Num >= LP.mNRD - LP.mNRJ Then
                If LayBlk.BlockFunction = eBlockFunction.AnalyticalOperation Then
                    If band1 _
                        AndAlso TimeDDeLockTmpFlag > 0 Then
                        ' TimePuntSet exists only in this case and is read only under the same
                        ' condition in the main loop, so it is never used before creation.
                        TimePuntSet = New HashSet(Of Double)
                    End If
                End If
                ' arr2 is the lookup key, one 1-based position per dimension. NBuffer_3for
                ' overwrites slot 0 with each time position, which does no harm because the next
                ' pass refills every slot.
                Dim arr2(LP.mNRD - LP.mNRJ - 1) As UInt32
                While Num > 0
                    lagcumul = 0
                    Array.Clear(arr2, 0, arr2.Length)
                    LPdyn.DHpar = 0

                    For n As Int16 = 1 To LP.mNRD - LP.mNRJ
                        ' lagcumul is the linear offset of the combination: with dmk(1) = 1 and
                        ' position 5 in dimension 1, that dimension adds 4.
                        lagcumul += oStm.oDtb.DDv(LayBlk.DDv).Dims.dmk(n) * CDec(init(n) - BlkNEB.NEBini(n) - 1)
                        arr2(n - 1) = CUInt(init(n) - BlkNEB.NEBini(n))
                        ' DHpar sums each selected NEB value times 100000 across dimensions.
                        LPdyn.DHpar = CULng(LPdyn.DHpar + BlkNEB.NEB(init(n)) * 100000)
                    Next
                    If LayBlk.BlockFunction = 3 Then 'UT
                        ' UT sets wFirst to the start of the current cycle. In the plain case,
                        ' lagcumul / lag = 14 with NrCycle 12 gives 14 Mod 12 = 2, so wFirst is
                        ' -2.
                        bypassDates = False
                        If iVar = 8 Then
                            wFirst = GetPeriodFirst(oStm, iVar, CInt(lagcumul / lag + 1))
                        Else
                            If iVar = 7 Then
                                If LayBlk.FiscalYear = 1 Then
                                    wFirst = GetPeriodFirstFY(oStm, iVar, CInt(lagcumul / lag + 1), lagcumul)
                                Else
                                    wFirst = GetPeriodFirst(oStm, iVar, CInt(lagcumul / lag + 1))
                                End If
                            Else
                                If LayBlk.FiscalYear = 1 Then
                                    ' The fiscal-year form shifts by AsyFY * NrCycle / 12 and adds
                                    ' NrCycle before the second Mod to keep the result
                                    ' non-negative. With AsyFY 3, NrCycle 12 and offset 14, the
                                    ' result is 11, so wFirst is -11. With offset 1, the result is
                                    ' 10, giving -10, which the clamp lifts to -1 so the window
                                    ' never starts before period zero.
                                    wFirst = CInt(-(((Int(lagcumul / lag - oStm.oDtb.AsyFY * NrCycle / 12) Mod _
                                            NrCycle) + NrCycle) Mod NrCycle))
                                    If wFirst < -lagcumul Then
                                        wFirst = CInt(-lagcumul)
                                    End If
                                Else
                                    wFirst = CInt(-((Int(lagcumul / lag) Mod NrCycle)))
                                End If
                            End If
                        End If
                        ' Combinations that are not in the last logic period of the related entity
                        ' are skipped.
                        If EntTimeLogicIdx > 0 Then
                            bypassDates = _
                                Not NBuffer_3_IsTheLastLogicPeriod(oStm, TimeDDeLock, EntTimeLogicIdx, _
                                                         CInt(lagcumul / lag + 1), _
                                                         LogicFirstPeriod, LogicLastPeriod, LogicMaxPeriod)
                        End If
                    ElseIf LayBlk.BlockFunction = eBlockFunction.AnalyticalOperation Then
                        ' With a row or across time dimension and a logic relation, only the first
                        ' combination carrying each NEB value of dimension 1 is processed; repeats
                        ' are bypassed.
                        If band1 _
                            AndAlso TimeDDeLockTmpFlag > 0 Then
                            bypassDates = False
                            Dim iTmp As Double = BlkNEB.NEB(init(1))
                            If TimePuntSet.Contains(iTmp) Then
                                bypassDates = True
                            Else
                                TimePuntSet.Add(iTmp)
                            End If
                        End If
                    ElseIf LayBlk.BlockFunction = 4 Then
                        If EntTimeLogicIdx > 0 Then
                            bypassDates = _
                                Not NBuffer_3_IsTheLastLogicPeriod(oStm, TimeDDeLock, EntTimeLogicIdx, _
                                                         CInt(lagcumul / lag + 1), LogicFirstPeriod, LogicLastPeriod, _
                                                         LogicMaxPeriod)
                        End If
                    End If
                    ' A bypassed combination writes nothing and goes straight to the odometer
                    ' step.
                    If bypassDates Then
                    Else
                        ' Engine bit 10 makes a single call; SparUp, wJ and Npg are still zero at
                        ' this point.
                        If oDDv.EngineBit = 10 Then
                            NBuffer_3for(SparUp, wJ, wtyp, Npg, arr2, lag, iNrPy, NrCycle, _
                                         NrCycleLogic, wFirst, wLast, wFirstLogic, wLastLogic, wDivi, _
                                         LayBlk.BlockFunction, ColumnAcc, TimePunt, LastPunt, VPeriods, _
                                         oStm.oDtb.DDe(TimeDDeLock).xMin - 1, _
                                         oStm.oDtb.DDe(TimeDDeLogic).xMin - 1, oStm.oDtb.ENT(TimeDDeLock), _
                                         TimeDDeLockTmpFlag)
                        Else
                            ' The other engine calls once per JarrMod slot equal to -1. wJ starts
                            ' one below Sparini because NBuffer_3for increments it before each
                            ' field.
                            Dim rMax As Integer = UBound(LPdyn.JarrMod)
                            For SparUp = 0 To rMax
                                LPdyn.Sparini = SparUp * oDDv.h_FLD_NR + wAdd
                                If LPdyn.JarrMod(SparUp) = -1 Then
                                    Npg = CInt(Math.Truncate(LPdyn.Sparini / LP.h_FLD_NR))
                                    wJ = LPdyn.Sparini - 1
                                    NBuffer_3for(SparUp, wJ, wtyp, Npg, arr2, lag, iNrPy, NrCycle, _
                                                 NrCycleLogic, wFirst, wLast, wFirstLogic, wLastLogic, wDivi, _
                                                 LayBlk.BlockFunction, ColumnAcc, TimePunt, LastPunt, VPeriods, _
                                                 oStm.oDtb.DDe(TimeDDeLock).xMin - 1, _
                                                 oStm.oDtb.DDe(TimeDDeLogic).xMin - 1, oStm.oDtb.ENT(TimeDDeLock), _
                                                 TimeDDeLockTmpFlag)
                                End If
                            Next
                        End If
                    End If
                    ' Odometer step with dimension 1 fastest: an index at NEBend resets to its
                    ' first valid entry and carries to the next dimension, and an index that finds
                    ' a further valid entry sets Num and stops. When every dimension wraps, Num
                    ' stays 0 and the loop ends.
                    Num = 0
                    For n As Int16 = 1 To LP.mNRD - LP.mNRJ
                        If init(n) = BlkNEB.NEBend(n) Then
                            init(n) = pervar(n)
                            Continue For
                        End If
                        init(n) = init(n) + 1
                        While init(n) <= BlkNEB.NEBend(n)
                            If BlkNEB.NEB(init(n)) >= 0 Then
                                Num = n
                                Exit While
                            End If
                            init(n) = init(n) + 1
                        End While
                        ' When no valid entry remains after the current one, the dimension is
                        ' reset to its first valid entry and the carry goes on.
                        If init(n) > BlkNEB.NEBend(n) Then init(n) = pervar(n)
                        If Num > 0 Then Exit For
                    Next
                End While
            End If


        End Sub

        ''' <summary>
        ''' Parameters bind by position, so TimePunt receives the caller's ColumnAcc (the latest
        ''' selected period) and nrrec receives the caller's TimePunt. VLast is the caller's
        ''' LastPunt, and arr3 is the caller's key array itself, since arrays are reference types.
        ''' </summary>
        Private Sub NBuffer_3for(ByVal jm As Integer, ByRef SparCur As Int32, ByRef wtyp As Int16, ByRef NpgJ As Int32, _
                                 ByVal arr3() As UInt32, ByRef HsLag As Double, ByRef NrPrd As Integer, _
                                 ByRef NrCycle As Integer, ByVal NrCycleLogic As Integer, _
                                 ByVal wFirst As Integer, ByVal wLast As Integer, ByVal wFirstLogic As Integer, _
                                 ByVal wLastLogic As Integer, ByRef wDivi As Int16, ByVal HereBlockFunction As Int16, _
                                 ByRef TimePunt As Int32, ByVal nrrec As Integer, ByRef VLast(,) As Integer, _
                                 ByRef VPeriods As Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Integer), _
                                                               Double()), ByVal DDeTimeXmin As Integer, _
                                 ByVal DDeTimeXminLogic As Integer, ByVal oENT As clsENT, ByVal iDDrLogic As Int16)
            Dim Cur As Double
            Dim jc As Integer
            Dim iCol As Int16
            Dim endArr As Boolean
            Dim pianoCol(,) As Double
            Dim pianoCol1(LP.h_FLD_NR) As Double
            Dim ipos As Int16
            Dim pianoBand As Boolean = False
            ' Passed to GetMyRowColTEN when a tensor slot is turned into a BER row and column.
            Dim bIsSummaryColumn As Boolean = LP.MayBeEmpty AndAlso Not SL.RowsShowAll _
                AndAlso oStm.SessionDTB.oJob.JOBcnj = 0
            ' Division binds first, so indice is arr3(0) minus 1 / HsLag, truncated. arr3(0) = 5
            ' with HsLag 1 gives 4, and with HsLag 2 gives 4.5, which truncates to 4: the
            ' zero-based period of the combination.
            Dim indice As Int32 = CInt(Math.Truncate(arr3(0) - 1 / HsLag))
            Dim bFound As Boolean = False
            Dim wC As Integer

            ' Moving-average windows arrive already zero-based. A positive TimePunt restricts
            ' output to the combination whose indice equals TimePunt - 1, and both branches end
            ' the call without writing.
            If HereBlockFunction = TimeSeriesSpecialFunction.ByMovingAverage Then
                pianoBand = True
                If NrCycleLogic = 0 Then
                    If TimePunt > 0 Then
                        If indice <> TimePunt - 1 Then
                            Exit Sub
                        End If
                    End If
                Else
                    If TimePunt > 0 Then
                        If indice <> TimePunt - 1 Then
                            GoTo labAvanti1_4ten
                        End If
                    End If
                End If
                ' Rows 0..wLast, so the zero-based period i can index pianoCol directly.
                ReDim pianoCol(wLast, oDDv.h_FLD_NR)
            Else
                ' The sum keeps one row per period up to indice. With Cycle 0 it starts from the
                ' first period of the time entity; otherwise it starts from the relative offset.
                If HereBlockFunction = TimeSeriesSpecialFunction.BySum Then
                    pianoBand = True
                    If TimePunt > 0 And indice <> TimePunt - 1 Then
                        GoTo labAvanti1_4ten
                    End If
                    ReDim pianoCol(indice, oDDv.h_FLD_NR)
                    If LayBlk.Cycle = 0 Then
                        wFirst = oStm.oDtb.DDe(oDDv.time).xMin - 1
                    Else
                        wFirst = indice + wFirst
                    End If
                Else
                    wFirst = indice + wFirst
                End If
                ' Turns relative offsets into absolute positions: CUR with indice 10 covers 9..9.
                wLast = indice + wLast
                ' Clamps the start to xMin - 1: with xMin 1, indice 1 and offset -2, wFirst -1
                ' becomes 0.
                If wFirst + 1 < oStm.oDtb.DDe(oDDv.time).xMin Then
                    wFirst = oStm.oDtb.DDe(oDDv.time).xMin - 1
                End If
            End If

            For i As Int32 = wFirst To wLast
                Dim iActualTimeXLogic As Integer
                If HereBlockFunction = TimeSeriesSpecialFunction.ByMovingAverage Then
                    ' The rebased moving-average index gets DDeTimeXmin (xMin - 1) added back to
                    ' form the stored key.
                    iActualTimeXLogic = i + DDeTimeXmin
                Else
                    iActualTimeXLogic = i
                End If
                ' Slot 0 of the key becomes the 1-based time position; the other slots keep the
                ' combination's positions.
                arr3(0) = CUInt(iActualTimeXLogic + 1)
                ' Keys missing for this map and variance mode have no stored data and are skipped.
                If oDDv.BAR5TEN.tenDICS_ASK(iMap0, oStm.oLay.Block(wBlk).VarianceMode).ContainsKey(arr3) Then
                    Dim idx3 As Int32 = oDDv.BAR5TEN.tenDICS_ASK(iMap0, oStm.oLay.Block(wBlk).VarianceMode).Item(arr3)
                    ' Under engine bit 10, values are flat arrays indexed by idx3 and go into
                    ' column iCol, which is still zero here.
                    If oDDv.EngineBit = 10 Then
                        bFound = True

                        ' Types 5, 6 and 7 add nothing under either engine.
                        Select Case wtyp
                            Case 5 'BEx5
                                Continue For
                            Case 6 'BEx6
                                Continue For
                            Case 7 'BEx7
                                Continue For
                            Case 1 'R
                                Dim Valore As Single = oDDv.BAR5TEN.tenVals_S(iMap0)(idx3)
                                If pianoBand Then
                                    pianoCol(i, iCol) += Valore
                                Else
                                    pianoCol1(iCol) += Valore
                                End If
                            Case 2, 4
                                Dim Valore As Double = oDDv.BAR5TEN.tenVals_D(iMap0)(idx3)
                                If pianoBand Then
                                    pianoCol(i, iCol) += Valore
                                Else
                                    pianoCol1(iCol) += Valore
                                End If
                            Case 3
                                Dim Valore As Integer = oDDv.BAR5TEN.tenVals_I(iMap0)(idx3)
                                If pianoBand Then
                                    pianoCol(i, iCol) += Valore
                                Else
                                    pianoCol1(iCol) += Valore
                                End If
                            Case Else
                        End Select
                    Else
                        Select Case wtyp
                            Case 5 'BEx5
                                Continue For
                            Case 6 'BEx6
                                Continue For
                            Case 7 'BEx7
                                Continue For
                            Case 1 'R
                                ' Paged storage: the page for idx3 holds chapters keyed by the
                                ' JarrMod slot jm; a missing chapter means no data for this slot.
                                Dim pageS As Z_Test.BAR5TENpageTypeS = oDDv.BAR5TEN.PageGet_S(iMap0, idx3, _
                                                                                       oStm.oLay.Block(wBlk). _
                                                                                           VarianceMode)
                                If Not pageS.cptr.ContainsKey(jm) Then
                                    Continue For
                                End If
                                bFound = True
                                Dim chapterS As Z_Test.BAR5TENchapterTypeS = pageS.cptr(jm)
                                Dim val1() As Single = chapterS.vals
                                Dim bits1 As Collections.BitArray = chapterS.bits
                                ' vals is packed and bits marks which fields are present, so ipos
                                ' advances only on set bits. Bits 1, 0, 1 with vals [a, b] add a
                                ' to field 0 and b to field 2.
                                ipos = -1
                                If pianoBand Then
                                    For iCol = 0 To oDDv.h_FLD_UB
                                        If bits1(iCol) Then
                                            ipos += 1S
                                            pianoCol(i, iCol) = pianoCol(i, iCol) + val1(ipos)
                                        End If
                                    Next
                                Else
                                    For iCol = 0 To oDDv.h_FLD_UB
                                        If bits1(iCol) Then
                                            ipos += 1S
                                            pianoCol1(iCol) = pianoCol1(iCol) + val1(ipos)
                                        End If
                                    Next
                                End If
                            Case 2, 4
                                Dim pageD As Z_Test.BAR5TENpageTypeD = oDDv.BAR5TEN.PageGet_D(iMap0, idx3, _
                                                                                       oStm.oLay.Block(wBlk). _
                                                                                           VarianceMode)
                                If Not pageD.cptr.ContainsKey(jm) Then
                                    Continue For
                                End If
                                bFound = True
                                Dim chapterD As Z_Test.BAR5TENchapterTypeD = pageD.cptr(jm)
                                Dim val1() As Double = chapterD.vals
                                Dim bits1 As Collections.BitArray = chapterD.bits
                                ipos = -1
                                If pianoBand Then
                                    For iCol = 0 To oDDv.h_FLD_UB
                                        If bits1(iCol) Then
                                            ipos += 1S
                                            pianoCol(i, iCol) = pianoCol(i, iCol) + val1(ipos)
                                        End If
                                    Next
                                Else
                                    For iCol = 0 To oDDv.h_FLD_UB
                                        If bits1(iCol) Then
                                            ipos += 1S
                                            pianoCol1(iCol) = pianoCol1(iCol) + val1(ipos)
                                        End If
                                    Next
                                End If
                            Case 3
                                ' Integer pages are read without the variance mode, and their
                                ' values are Short.
                                Dim pageI As Z_Test.BAR5TENpageTypeI = oDDv.BAR5TEN.PageGet_I(iMap0, idx3)
                                If pageI.cptr.ContainsKey(jm) Then
                                    bFound = True
                                    Dim chapterI As Z_Test.BAR5TENchapterTypeI = pageI.cptr(jm)
                                    Dim val1() As Short = chapterI.vals
                                    Dim bits1 As Collections.BitArray = chapterI.bits
                                    ipos = -1
                                    If pianoBand Then
                                        For iCol = 0 To oDDv.h_FLD_UB
                                            If bits1(iCol) Then
                                                ipos += 1S
                                                pianoCol(i, iCol) = pianoCol(i, iCol) + val1(ipos)
                                            End If
                                        Next
                                    Else
                                        For iCol = 0 To oDDv.h_FLD_UB
                                            If bits1(iCol) Then
                                                ipos += 1S
                                                pianoCol1(iCol) = pianoCol1(iCol) + val1(ipos)
                                            End If
                                        Next
                                    End If

                                End If
                            Case Else
                        End Select
                    End If
                End If
            Next

            ' Nothing is written unless at least one key or chapter was found.
            If bFound Then
                If oDDv.EngineBit = 10 Then
                    ' Engine bit 10 writes field 0 only; GetMyRowColTEN turns SparCur into row Cur
                    ' and column jc.
                    iCol = 0
                    wC = CInt(Cur)
                    GetMyRowColTEN(wC, jc, SparCur, bIsSummaryColumn)
                    Cur = wC
                    If HereBlockFunction = TimeSeriesSpecialFunction.BySum Then
                        ' Walks back from the newest period to the first non-zero value and
                        ' compares it with VLast for the cell. With VLast 7: period 9 replaces BER
                        ' and sets VLast 9; period 7 adds to BER, or replaces it for types 5 and
                        ' 6; period 5 writes nothing.
                        For i As Int32 = wLast To wFirst Step -1
                            If Not IsNothing(pianoCol(i, iCol)) And pianoCol(i, iCol) <> 0 Then
                                If i > VLast(CInt(Cur), jc) Then
                                    VLast(CInt(Cur), jc) = i
                                    BER(CInt(Cur), jc) = pianoCol(i, iCol)
                                    Exit Sub
                                ElseIf i = VLast(CInt(Cur), jc) Then
                                    If wtyp = 5 Or wtyp = 6 Then
                                        BER(CInt(Cur), jc) = pianoCol(i, iCol)
                                    Else
                                        BER(CInt(Cur), jc) = BER(CInt(Cur), jc) + pianoCol(i, iCol)
                                    End If

                                    Exit Sub
                                Else
                                    GoTo labAvanti1_4ten
                                End If
                            End If
                        Next

                    ElseIf HereBlockFunction = TimeSeriesSpecialFunction.ByMovingAverage Then
                        ' Each period's sum goes into the cell's VPeriods array, created on first
                        ' use with NrCycle slots (or NrCycleLogic slots with a logic relation).
                        ' With wFirst 18, period 20 goes to slot 2.
                        For i As Int32 = wFirst To wLast
                            If Not IsNothing(pianoCol(i, iCol)) Then
                                Dim TimePPF As BoardUtilities.TypedPairFast(Of Integer, Integer) = _
                                    New BoardUtilities.TypedPairFast(Of Integer, Integer)(CInt(Cur), jc)
                                If Not VPeriods.ContainsKey(TimePPF) Then VPeriods.Add(TimePPF, Nothing)
                                If iDDrLogic = 0 Then
                                    If VPeriods(TimePPF) Is Nothing Then VPeriods(TimePPF) = New Double(NrCycle - 1) {}
                                    VPeriods(TimePPF)(i - wFirst) += pianoCol(i, iCol)
                                Else
                                    If VPeriods(TimePPF) Is Nothing Then VPeriods(TimePPF) = New Double(NrCycleLogic - 1) {}
                                    ' Maps the absolute time period through the relation to a
                                    ' zero-based logic period, so several time periods can fall
                                    ' into the same logic slot.
                                    Dim indexLogicP As Integer = _
                                            oENT.B_RelMoreGet(oStm.oDtb.DDr(iDDrLogic).offs, i + DDeTimeXmin + 1) - 1 - _
                                            DDeTimeXminLogic

                                    VPeriods(TimePPF)(indexLogicP - wFirstLogic) += pianoCol(i, iCol)
                                End If
                            End If
                        Next

                    Else
                        ' Plain window: the total, divided by wDivi, is added to BER, so SSUM
                        ' stores a mean and the other functions store the sum.
                        If pianoCol1(iCol) <> 0 Then
                            BER(CInt(Cur), jc) = BER(CInt(Cur), jc) + pianoCol1(iCol) / wDivi
                        End If
                    End If
                Else
                    ' The other engine writes every field, moving SparCur one slot per field.
                    For iCol = 0 To oDDv.h_FLD_UB
                        SparCur += 1
                        ' jarrTENi is split into chunks of K_JARR entries: chunk SparCur \ K_JARR,
                        ' entry SparCur Mod K_JARR. An entry equal to UInt64.MaxValue has no
                        ' output cell and is skipped.
                        endArr = jarrTENi(SparCur \ COMMON_GEN.K_JARR)(SparCur Mod COMMON_GEN.K_JARR) = _
                                 UInt64.MaxValue

                        If endArr Then Continue For
                        wC = CInt(Cur)
                        GetMyRowColTEN(wC, jc, SparCur, bIsSummaryColumn)
                        Cur = wC
                        ' Same last-value rule as above, but Exit For moves on to the next field
                        ' instead of ending the call.
                        If HereBlockFunction = TimeSeriesSpecialFunction.BySum Then
                            For i As Int32 = wLast To wFirst Step -1
                                If Not IsNothing(pianoCol(i, iCol)) And pianoCol(i, iCol) <> 0 Then
                                    If i > VLast(CInt(Cur), jc) Then
                                        VLast(CInt(Cur), jc) = i
                                        BER(CInt(Cur), jc) = pianoCol(i, iCol)
                                        Exit For
                                    ElseIf i = VLast(CInt(Cur), jc) Then
                                        If wtyp = 5 Or wtyp = 6 Then
                                            BER(CInt(Cur), jc) = pianoCol(i, iCol)
                                        Else
                                            BER(CInt(Cur), jc) = BER(CInt(Cur), jc) + pianoCol(i, iCol)
                                        End If

                                        Exit For
                                    Else
                                        Exit For
                                    End If
                                End If
                            Next
                        ElseIf HereBlockFunction = TimeSeriesSpecialFunction.ByMovingAverage Then
                            For i As Int32 = wFirst To wLast
                                If Not IsNothing(pianoCol(i, iCol)) Then
                                    Dim TimePPF As BoardUtilities.TypedPairFast(Of Integer, Integer) = _
                                        New BoardUtilities.TypedPairFast(Of Integer, Integer)(CInt(Cur), jc)
                                    If Not VPeriods.ContainsKey(TimePPF) Then VPeriods.Add(TimePPF, Nothing)
                                    If iDDrLogic = 0 Then
                                        If VPeriods(TimePPF) Is Nothing Then VPeriods(TimePPF) = New Double(NrCycle - 1) {}
                                        VPeriods(TimePPF)(i - wFirst) += pianoCol(i, iCol)
                                    Else
                                        If VPeriods(TimePPF) Is Nothing Then VPeriods(TimePPF) = New Double(NrCycleLogic - 1) {}
                                        Dim indexLogicP As Integer = _
                                                oENT.B_RelMoreGet(oStm.oDtb.DDr(iDDrLogic).offs, _
                                                                  i + DDeTimeXmin + 1) - 1 - DDeTimeXminLogic

                                        VPeriods(TimePPF)(indexLogicP - wFirstLogic) += pianoCol(i, iCol)
                                    End If
                                End If
                            Next
                        Else
                            If pianoCol1(iCol) <> 0 Then
                                BER(CInt(Cur), jc) = BER(CInt(Cur), jc) + pianoCol1(iCol) / wDivi
                            End If
                        End If
                    Next
                End If
            End If

' Jump target for combinations that are outside the TimePunt period or older than the value
' already in VLast.
labAvanti1_4ten:

        End Sub


    End Class

End Module
