' Runs the per-target recalculation of a layout's blocks, where each block row holds one operand
' and the target block receives a result computed by either an expression evaluator (EngAlg.ev2
' plus EngAlg.formula) or a spreadsheet-style engine (EngAlg.SF). TEN_FillDo4iMap walks BAR5TEN,
' turns each row key and field position into a full target index vector, and asks
' TEN_FillDo4iMapDo to resolve and fetch the source value for each block. That helper keeps a
' per-block, per-map cache in oLay.Block so repeated index vectors skip the lookup. PatternCalc
' works on the BERs grids, while DBL_Calc works either on the BAR5128_DBL or BAR5064_DBL
' dictionaries or, outside the Main mode, on BAR5TEN map by map.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports COMMON_TYPES_NET
Imports COMMON_TYPES_D
Imports TYPES_DB
Imports TYPES_Layout
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports BoardSharedStructures
Imports System.Reflection
Imports Microsoft.AnalysisServices.AdomdClient
Imports BEng.COMMON_GEN
Imports BEng.Z_Common
Imports BoardSAMLUtils
Imports BoardUtilities
Imports BoardUtilities.BoardFunctions
Partial Public Module JOB_02

    #Region " JOB_02: JLay *****************************"

    Partial Public NotInheritable Class JLayClass

        ''' <summary>
        ''' One entry per map index iMap0, keyed by the row key. The row key's elements fill the
        ''' first nrd_H target dimensions. The inner dictionary goes from hs index to a list with
        ''' one Double() per block, zero-based, and each array is indexed by field position j.
        ''' </summary>
        Public BAR5TEN() As Dictionary(Of UInt32(), Dictionary(Of Int32, List(Of Double())))


        Private Sub TEN_FillDo4iMap(ByVal iMap0 As Int16, ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal iBlkPointer As Int16, _
                                     ByVal oDDv As DDvType, ByVal DDeTgt() As Int16, ByVal vSidxTgt() As Int32, ByVal DimTgtNeeded() As Boolean, _
                                     ByVal RelsToTgtBol() As Boolean, ByVal RelsToTgtPtr() As Int16, ByVal RelsToTgtRel() As Int16, ByVal RelsToTgtDDe() As Int16, ByVal RelsToTgtOff() As Int16, _
                                     ByVal ReferToBlk() As Int32, ByVal HsLag As Decimal, ByVal TimeLagUse As Boolean)

            Dim iSel As Int32
            Dim vlngTgt As ULong
            Dim ikey As New List(Of UInt32())
            ' Last zero-based block slot in each per-hs list, because the list holds one array per
            ' block.
            Dim nrbf As Int16 = oLay.BlockNr - 1

            ' The keys are copied into a list first, so the walk runs over a fixed snapshot of the
            ' rows.
            ikey.AddRange(BAR5TEN(iMap0).Keys)
            For Each Skey As UInt32() In ikey
                Dim yVal = BAR5TEN(iMap0)(Skey)
                For Each yHs As Int32 In yVal.Keys
                    Dim yValhs = BAR5TEN(iMap0)(Skey)(yHs)
                    ' Starts one below the first flat position of this hs. The j loop then reaches
                    ' yHs * h_FLD_NR + j. For example, with yHs 3 and h_FLD_NR 4, field j 2 is
                    ' position 14.
                    Dim p As Int32 = yHs * oDDvTgt.h_FLD_NR - 1
                    For j As Int16 = 0 To oDDvTgt.h_FLD_UB
                        p += 1
                        Dim Havedata As Boolean = False
                        ' A field is filled only when some block already holds a nonzero value in
                        ' it. All-zero fields are skipped and keep their zeros.
                        For i2 As Int16 = 0 To nrbf
                            If BAR5TEN(iMap0)(Skey)(yHs)(i2)(j) <> 0D Then Havedata = True
                        Next i2
                        If Havedata = False Then Continue For

                        ' With a single joined dimension, the stored number is itself the index of
                        ' the last target dimension. Zero or a negative value means there is no
                        ' entry.
                        If nrjTgt = 1 Then
                            vlngTgt = JOBjarrTEN_LNG(iMap0)(p \ K_JARR)(p Mod K_JARR) 'JarrKey
                            If vlngTgt <= 0 Then Continue For
                            iSel = vlngTgt
                            If DimTgtNeeded(nrdTgt) Then vSidxTgt(nrdTgt) = iSel
                        Else
                            ' With several joined dimensions, the stored number is a combined key.
                            ' SidxsOf on the engine-specific structure splits it back into one
                            ' index per joined dimension.
                            vlngTgt = JOBjarrTEN_LNG(iMap0)(p \ K_JARR)(p Mod K_JARR) 'JarrKey
                            If vlngTgt = 0 Then Continue For
                            Dim RoKeys() As Int32
                            Select Case oCnjTgt.EngineBit
                                Case EngineBit.JTB1
                                    RoKeys = oCnjTgt.JAR5T1Ds(iMap0).SidxsOf(CUInt(vlngTgt))
                                Case EngineBit.JTB2
                                    RoKeys = oCnjTgt.JAR5T2Ds(iMap0).SidxsOf(vlngTgt)
                                Case EngineBit.JTB3
                                    RoKeys = oCnjTgt.JAR5T3Ds(iMap0).SidxsOf(vlngTgt)
                                Case EngineBit.JTB4
                                    RoKeys = oCnjTgt.JAR5T4Ds(iMap0).SidxsOf(vlngTgt)
                            End Select

                            ' The decoded indices fill the tail of the target vector. For example,
                            ' with nrdTgt 5 and nrjTgt 2, RoKeys(0) goes to dimension 4 and
                            ' RoKeys(1) goes to dimension 5. Only dimensions flagged in
                            ' DimTgtNeeded are written.
                            For k As Int16 = 0 To nrjTgt - 1
                                Dim nrhOri As Int16 = oCnjTgt.Dims.DDe(k + 1)
                                iSel = RoKeys(k)

                                If DimTgtNeeded(CShort((nrdTgt - nrjTgt) + k + 1)) Then vSidxTgt(CShort((nrdTgt - nrjTgt) + k + 1)) = iSel
                            Next
                        End If
                        ' The leading nrd_H dimensions come from the row key, whose elements are
                        ' zero-based while vSidxTgt is one-based.
                        For i As Int16 = 1 To oDDvTgt.Dims.nrd_H
                            iSel = CInt(Skey(i - 1))
                            If DimTgtNeeded(i) Then vSidxTgt(i) = iSel
                        Next i

                        ' The list slot iBlkPointer is zero-based, while the helper takes the
                        ' one-based block number, so slot 0 is filled from block 1.
                        BAR5TEN(iMap0)(Skey)(yHs)(iBlkPointer)(j) = TEN_FillDo4iMapDo(iMap0, oStm, iBlkPointer + 1, oDDv, oDDvTgt.Dims.DDe, vSidxTgt, RelsToTgtBol, RelsToTgtPtr, RelsToTgtRel, RelsToTgtDDe, RelsToTgtOff, ReferToBlk, HsLag, TimeLagUse)
                    Next j
                Next yHs
            Next Skey
        End Sub

        Private Function TEN_FillDo4iMapDo(ByVal iMap0 As Int16, ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal iBlk As Int16, _
                                    ByVal oDDv As DDvType, ByVal DDeTgt() As Int16, ByVal vSidxTgt() As Int32, _
                                    ByVal RelsToTgtBol() As Boolean, ByVal RelsToTgtPtr() As Int16, ByVal RelsToTgtRel() As Int16, ByVal RelsToTgtDDe() As Int16, ByVal RelsToTgtOff() As Int16, _
                                    ByVal ReferToBlk() As Int32, ByVal HsLag As Decimal, ByVal TimeLagUse As Boolean) As Double
            ' Dimensions are one-based, so slot 0 is unused. A dimension that no rule below sets
            ' stays 0.
            Dim vSid(oDDv.Dims.nrd) As Int32
            ' First cache level: when the target indices match the previous call for this block
            ' and map, the stored value is returned without any resolution.
            If vSidxTgt.SequenceEqual(oLay.Block(iBlk).vSidxTgtPreTEN(iMap0)) Then TEN_FillDo4iMapDo = oLay.Block(iBlk).ThisValuePreTEN(iMap0) : Exit Function
            ' The target indices are handed to MyCopyMemory together with the block's
            ' vSidxTgtPreTEN entry, so the next call's comparison sees this vector.
            MyCopyMemory(oLay.Block(iBlk).vSidxTgtPreTEN(iMap0), 0, vSidxTgt, 0, vSidxTgt.Length)

            'Identifica el ptr y si la relación es Bool. Si no es Bool, identifica el sidx 
            '========================================================================================================
            For i As Int16 = 1 To oDDv.Dims.nrd
                ' A block-level fixed reference wins over any relation. A dimension with no
                ' pointer to a target dimension is pinned to index 1.
                If ReferToBlk(i) <> 0 Then vSid(i) = ReferToBlk(i) : Continue For
                If RelsToTgtPtr(i) = 0 Then vSid(i) = 1 : Continue For
                If RelsToTgtBol(i) Then
                    If RelsToTgtRel(i) = 0 Then
                        vSid(i) = vSidxTgt(RelsToTgtPtr(i))
                    Else
                        'ok Id fechini -----> fechavig
                        'NO   Var  -----> CC    (no esta permitido, esto es CC <-- FA <-- Var)
                        Dim sOrig As Int32 = vSidxTgt(RelsToTgtPtr(i))
                        ' A non-zero relation maps the target index through the entity's relation
                        ' table at offset RelsToTgtOff. For example, a start-date index can become
                        ' the matching validity index.
                        vSid(i) = oDtb.ENT(RelsToTgtDDe(i)).B_RelMoreGet(RelsToTgtOff(i), sOrig)
                        ' When the relation yields no index, the value is 0. The unresolved vector
                        ' and the 0 are cached so a repeat of the same source vector reuses them.
                        If vSid(i) = 0 Then oLay.Block(iBlk).vSidxPreTEN(iMap0) = vSid : oLay.Block(iBlk).ThisValuePreTEN(iMap0) = 0 : TEN_FillDo4iMapDo = 0 : Exit Function
                    End If
                End If
            Next i

            ' In lag mode, the passed HsLag is ignored and the lag is read from TimeLag for the
            ' last (time) index instead.
            If TimeLagUse Then
                HsLag = 0
                Dim LagUse As Boolean = False
                Dim iTime As Int32 = vSid(oDDv.Dims.nrd)
                ' A time index with no TimeLag entry, or with a lag of 0, gives a value of 0
                ' rather than an unshifted read.
                If Not TimeLag.ContainsKey(iTime) Then
                    LagUse = True
                Else
                    If TimeLag(iTime) = 0 Then LagUse = True
                End If
                If LagUse = True Then
                    oLay.Block(iBlk).vSidxPreTEN(iMap0) = vSid
                    oLay.Block(iBlk).ThisValuePreTEN(iMap0) = 0
                    TEN_FillDo4iMapDo = 0 : Exit Function
                End If

                ' The lag moves the last dimension index backwards. For example, a lag of 2
                ' gives HsLag -2, so index 100 reads index 98.
                HsLag = -TimeLag(iTime)
            End If
            ' Shifts the time index. It applies both to a lag from TimeLag and to a
            ' caller-supplied HsLag when lag mode is off.
            If HsLag <> 0D Then vSid(oDDv.Dims.nrd) = CInt(vSid(oDDv.Dims.nrd) + HsLag)

            ' Second cache level: when the resolved source indices repeat, the value stored for
            ' them is reused.
            If vSid.SequenceEqual(oLay.Block(iBlk).vSidxPreTEN(iMap0)) Then
            Else
                oLay.Block(iBlk).vSidxPreTEN(iMap0) = vSid
                ' The map comes from the shifted time index. For example, index 98 with MAPSnr 4
                ' reads map 2.
                Dim iMap As Int16 = vSid(oDDv.Dims.nrd) Mod oDtb.MAPSnr
                oLay.Block(iBlk).ThisValuePreTEN(iMap0) = GetValueFromSidxesTEN(oDtb, oDDv, iMap, vSid) 'Is brand new oBDV  does not referdata on oDtb
            End If
            ' Every path above leaves the cached value equal to the result, so the cache is always
            ' the answer.
            Return oLay.Block(iBlk).ThisValuePreTEN(iMap0)
        End Function

        ''' <summary>
        ''' This sub has no body, so DBL_Calc's CalcEX branch leaves BAR5TEN as it is in TEN mode.
        ''' </summary>
        Public Sub TEN_Calc_EXiMap(ByVal iMap0 As Int16)
        End Sub
        Public Sub TEN_Calc_EViMap(ByVal iMap0 As Int16)

            Dim coeff As Int64 = 1
            ' Tlt targets are scaled by 10000 after evaluation. For example, a formula result of
            ' 0.25 is stored as 2500.
            If oDDvTgt.typ = eVarType.Tlt Then coeff = 10000

            For Each skey As UInt32() In BAR5TEN(iMap0).Keys() 'ho + rowkeys
                ' Rows that fail InstatH for the target dimensions are not recalculated.
                If InstatH(oDDvTgt.Dims, skey) Then
                    Dim dicHs = BAR5TEN(iMap0)(skey)
                    For Each iH As Int32 In dicHs.Keys()
                        ' Hs entries that are not in status, and fields whose SelJ flag is not 1,
                        ' keep their current target value.
                        If JarrModListTgtTEN(iMap0)(iH).InStatus = False Then Continue For

                        Dim ba5 = dicHs(iH)
                        For j As Int16 = 0 To oDDvTgt.h_FLD_UB
                            If JarrModListTgtTEN(iMap0)(iH).SelJ(j) <> 1 Then Continue For

                            ' The operand blocks before the target become variables A, B, C and so
                            ' on. For example, with bTgt0 2, A is block 0 and B is block 1 for
                            ' field j.
                            For i As Int16 = 0 To bTgt0 - 1
                                EngAlg.ev2.SetVariable(Chr(Asc("A") + i), ba5(i)(j))
                            Next i
                            ' The evaluator reads the variables just set, so the SetVariable loop
                            ' must run before each read of formula.Value.
                            ba5(bTgt0)(j) = EngAlg.formula.Value * coeff 'Evaluator_Parse
                        Next j 'END_FOR
                    Next iH
                End If
            Next skey
        End Sub

        '============================================================================================
        Public Sub TEN_Calc_SSiMap(ByVal iMap0 As Int16)  'esta parte vive de los movimientos del usuario y de los accum
            'NO b>=bBase,  b>0
            Dim coeff As Int64 = 1
            ' coeff is set here, but the result stored below comes straight from SF.
            If oDDvTgt.typ = eVarType.Tlt Then coeff = 10000

            For Each skey As UInt32() In BAR5TEN(iMap0).Keys() 'ho + rowkeys
                If InstatH(oDDvTgt.Dims, skey) = False Then Continue For

                Dim dicHs As Dictionary(Of Int32, List(Of Double())) = BAR5TEN(iMap0)(skey)
                For Each iH As Int32 In dicHs.Keys()
                    If JarrModListTgtTEN(iMap0)(iH).InStatus = False Then Continue For
                    Dim ba5 As List(Of Double()) = dicHs(iH)
                    For j As Int16 = 0 To oDDvTgt.h_FLD_UB
                        If JarrModListTgtTEN(iMap0)(iH).SelJ(j) <> 1 Then Continue For
                        '=== Patron Formulas por Dimension usando Engine-Numerico ========================
                        For i2 As Int16 = 1 To oLay.BlockNr
                            ' Sheet rows are one-based block numbers fed from the zero-based list
                            ' slots. The target row and evolution blocks get no input, so they
                            ' keep whatever the sheet holds.
                            If i2 <> bTgt AndAlso oLay.Block(i2).tipo <> TipBlq.EvolBlq Then
                                EngAlg.SF.SetValue(i2, 0, ba5(i2 - 1)(j)) 'NO b>=bBase,  b>0
                            End If
                        Next i2
                        ' Recalculate must run after all inputs are set, or GetValue would return
                        ' the result of the previous field.
                        EngAlg.SF.Recalculate()
                        ba5(bTgt0)(j) = EngAlg.SF.GetValue(bTgt, 0)
                    Next j 'END_FOR
                Next iH
            Next skey
        End Sub
        '=================================================================================================
        '=================================================================================================
        Public Sub PatternCalc()
            ' For each map, CalcEX takes priority over the evaluator, and the spreadsheet engine
            ' is the fallback. The same choice is used in DBL_Calc.
            For iMap0 As Int16 = 0 To oDDvTgt.oDtb.MAPSnr0
                If EngAlg.UseCalcEX Then
                    PatternCalc_EX_TENiMap(iMap0)
                ElseIf EngAlg.UseEvaluator Then
                    PatternCalc_EV_TENiMap(iMap0)
                Else
                    PatternCalc_SS_TENiMap(iMap0)
                End If
            Next
        End Sub
        Public Sub PatternCalc_EV_TENiMap(ByVal iMap0 As Int16)

            Dim coeff As Int64 = 1
            If oDDvTgt.typ = eVarType.Tlt Then coeff = 10000

            ' Without a JobAcrDDe, each BERs row has one column per block: column j is block j,
            ' and the result goes to column bTgt0.
            If oStm.SessionDTB.oJob.JobAcrDDe = 0 Then
                For i = 0 To oStm.oLay.ValuesRN
                    For j = 0 To bTgt0 - 1
                        EngAlg.ev2.SetVariable(Chr(Asc("A") + j), oStm.SessionDTB.oJob.BERs(iMap0)(i, j))
                    Next j
                    oStm.SessionDTB.oJob.BERs(iMap0)(i, bTgt0) = EngAlg.formula.Value * coeff 'Evaluator_Parse
                Next i
            Else
                ' With a JobAcrDDe, each block spans MaxCells consecutive columns, sized from
                ' block 1's Bini..Bend range. For example, with Bini 0 and Bend 5, MaxCells is 4.
                Dim MaxCells As Int32 = oStm.oLay.Block(1).Bend - oStm.oLay.Block(1).Bini - 1
                For i = 0 To oStm.oLay.ValuesRN 'Total_Hs_Palanca
                    'BEGIN_FOR include_block

                    For j = 0 To MaxCells - 1
                        For k As Int16 = 0 To bTgt0 - 1
                            ' The column is k * MaxCells + j. With MaxCells 4, block 2 and cell 1
                            ' read column 9. The result for bTgt0 3 and cell 1 goes to column 13.
                            EngAlg.ev2.SetVariable(Chr(Asc("A") + k), oStm.SessionDTB.oJob.BERs(iMap0)(i, k * MaxCells + j))
                        Next k
                        oStm.SessionDTB.oJob.BERs(iMap0)(i, bTgt0 * MaxCells + j) = EngAlg.formula.Value * coeff 'Evaluator_Parse
                    Next j
                Next i
            End If
        End Sub
        Public Sub PatternCalc_SS_TENiMap(ByVal iMap0 As Int16)  'esta parte vive de los movimientos del usuario y de los accum
            'NO b>=bBase,  b>0
            Dim coeff As Int64 = 1
            If oDDvTgt.typ = eVarType.Tlt Then coeff = 10000

            ' Same column layout as the evaluator version, but each row is pushed into the sheet,
            ' recalculated and read back. coeff is not applied on this path.
            If oStm.SessionDTB.oJob.JobAcrDDe = 0 Then
                For i = 0 To oStm.oLay.ValuesRN 'Total_Hs_Palanca
                    For i2 As Int16 = 1 To oLay.BlockNr
                        If i2 <> bTgt AndAlso oLay.Block(i2).tipo <> TipBlq.EvolBlq Then
                            EngAlg.SF.SetValue(i2, 0, oStm.SessionDTB.oJob.BERs(iMap0)(i, i2 - 1)) 'NO b>=bBase,  b>0
                        End If
                    Next i2
                    EngAlg.SF.Recalculate()
                    oStm.SessionDTB.oJob.BERs(iMap0)(i, bTgt0) = EngAlg.SF.GetValue(bTgt, 0)
                Next i
            Else
                ' Every block is assumed to span as many cells as block 1.
                Dim MaxCells As Int32 = oStm.oLay.Block(1).Bend - oStm.oLay.Block(1).Bini - 1
                For i = 0 To oStm.oLay.ValuesRN 'Total_Hs_Palanca
                    'BEGIN_FOR include_block

                    For j = 0 To MaxCells - 1
                        For i2 As Int16 = 1 To oLay.BlockNr
                            If i2 <> bTgt AndAlso oLay.Block(i2).tipo <> TipBlq.EvolBlq Then
                                ' Reads the cell of block i2 from the block's run of columns. The
                                ' target block's run starts at bTgt0 * MaxCells.
                                EngAlg.SF.SetValue(i2, 0, oStm.SessionDTB.oJob.BERs(iMap0)(i, (i2 - 1) * MaxCells + j)) 'NO b>=bBase,  b>0
                            End If
                        Next i2
                        EngAlg.SF.Recalculate()
                        oStm.SessionDTB.oJob.BERs(iMap0)(i, bTgt0 * MaxCells + j) = EngAlg.SF.GetValue(bTgt, 0)
                    Next j 'END_INCLUDE_BLOCK 
                Next i
            End If
        End Sub
        ''' <summary>
        ''' This sub has no body, so with CalcEX on, PatternCalc leaves BERs as it is.
        ''' </summary>
        Public Sub PatternCalc_EX_TENiMap(ByVal iMap0 As Int16)
        End Sub
        '=======================================================================================

        Public Sub DBL_Calc()
            ' Main mode recalculates the DBL dictionaries in a single pass. Any other mode repeats
            ' the per-map TEN pass over every map from 0 to MAPSnr0.
            If oDDvTgt.tenMode = eTenMode.Main Then
                If EngAlg.UseCalcEX Then
                    DBL_Calc_EX()
                ElseIf EngAlg.UseEvaluator Then
                    DBL_Calc_EV()
                Else
                    DBL_Calc_SS()
                End If
            Else
                For iMap0 As Int16 = 0 To oDDvTgt.oDtb.MAPSnr0
                    If EngAlg.UseCalcEX Then
                        TEN_Calc_EXiMap(iMap0)
                    ElseIf EngAlg.UseEvaluator Then
                        TEN_Calc_EViMap(iMap0)
                    Else
                        TEN_Calc_SSiMap(iMap0)
                    End If
                Next
            End If
        End Sub

        Public Sub DBL_Calc_EV()
            '========================================================
            Dim coeff As Int64 = 1
            If oDDvTgt.typ = eVarType.Tlt Then coeff = 10000
            '=== Bucle ReCalc Total Integro ================================
            If oDDvTgt.EngineBit = EngineBit.JTB2_MAIN_VIEW Then
                ' The JTB2_MAIN_VIEW engine keeps its rows in the Decimal-keyed dictionary, and
                ' other engines use the Double-keyed one. The loop bodies are otherwise the same.
                For Each kvp As KeyValuePair(Of TypedPairFast(Of Integer, Decimal), List(Of Double())) In BAR5128_DBL

                    ' The key's First value selects the modification entry, and its Second value
                    ' is the hs passed to InstatH. Both checks must pass for the row to be
                    ' recalculated.
                    If InstatH(kvp.Key.Second) AndAlso JarrModListTgt(kvp.Key.First).InStatus Then
                        For j As Int16 = 0 To oDDvTgt.h_FLD_UB
                            If JarrModListTgt(kvp.Key.First).SelJ(j) <> 1 Then Continue For

                            For i As Int16 = 0 To bTgt0 - 1
                                ' Only the arrays inside the visited entry are written, not the
                                ' dictionary itself, so the For Each enumeration stays valid.
                                EngAlg.ev2.SetVariable(Chr(Asc("A") + i), BAR5128_DBL(kvp.Key)(i)(j))
                            Next i
                            ' The result overwrites the target block's slot for field j, scaled by
                            ' coeff.
                            BAR5128_DBL(kvp.Key)(bTgt0)(j) = EngAlg.formula.Value * coeff
                        Next j 'END_FOR
                    End If
                Next
            Else
                ' Double-keyed variant for engines other than JTB2_MAIN_VIEW.
                For Each kvp As KeyValuePair(Of TypedPairFast(Of Integer, Double), List(Of Double())) In BAR5064_DBL

                    If InstatH(kvp.Key.Second) AndAlso JarrModListTgt(kvp.Key.First).InStatus Then
                        For j As Int16 = 0 To oDDvTgt.h_FLD_UB
                            If JarrModListTgt(kvp.Key.First).SelJ(j) <> 1 Then Continue For

                            For i As Int16 = 0 To bTgt0 - 1
                                EngAlg.ev2.SetVariable(Chr(Asc("A") + i), BAR5064_DBL(kvp.Key)(i)(j))
                            Next i
                            BAR5064_DBL(kvp.Key)(bTgt0)(j) = EngAlg.formula.Value * coeff
                        Next j 'END_FOR
                    End If
                Next
            End If
        End Sub
        Public Sub DBL_Calc_SS()
            'NO b>=bBase,  b>0
            Dim coeff As Int64 = 1
            If oDDvTgt.typ = eVarType.Tlt Then coeff = 10000

            ' The same engine split as DBL_Calc_EV decides which dictionary is recalculated.
            If oDDvTgt.EngineBit = EngineBit.JTB2_MAIN_VIEW Then
                For Each kvp As KeyValuePair(Of TypedPairFast(Of Integer, Decimal), List(Of Double())) In BAR5128_DBL
                    If InstatH(kvp.Key.Second) AndAlso JarrModListTgt(kvp.Key.First).InStatus Then
                        For j As Int16 = 0 To oDDvTgt.h_FLD_UB
                            If JarrModListTgt(kvp.Key.First).SelJ(j) <> 1 Then Continue For

                            '=== Patron Formulas por Dimension usando Engine-Numerico ========================
                            For i2 As Int16 = 1 To oLay.BlockNr
                                ' Sheet row i2 takes list slot i2 - 1. The target row and
                                ' evolution blocks are left unset.
                                If i2 <> bTgt AndAlso oLay.Block(i2).tipo <> TipBlq.EvolBlq Then
                                    EngAlg.SF.SetValue(i2, 0, BAR5128_DBL(kvp.Key)(CInt(i2 - 1))(j))
                                End If
                            Next i2
                            EngAlg.SF.Recalculate()
                            ' The sheet's target cell is stored without the coeff scaling used by
                            ' the evaluator path.
                            BAR5128_DBL(kvp.Key)(bTgt0)(j) = EngAlg.SF.GetValue(bTgt, 0)
                        Next j 'END_FOR
                    End If
                Next
            Else
                ' Double-keyed variant, with the same status, field and block rules as the
                ' Decimal-keyed loop above.
                For Each kvp As KeyValuePair(Of TypedPairFast(Of Integer, Double), List(Of Double())) In BAR5064_DBL
                    If InstatH(kvp.Key.Second) AndAlso JarrModListTgt(kvp.Key.First).InStatus Then
                        For j As Int16 = 0 To oDDvTgt.h_FLD_UB
                            If JarrModListTgt(kvp.Key.First).SelJ(j) <> 1 Then Continue For

                            '=== Patron Formulas por Dimension usando Engine-Numerico ========================
                            For i2 As Int16 = 1 To oLay.BlockNr
                                If i2 <> bTgt AndAlso oLay.Block(i2).tipo <> TipBlq.EvolBlq Then
                                    EngAlg.SF.SetValue(i2, 0, BAR5064_DBL(kvp.Key)(CInt(i2 - 1))(j))
                                End If
                            Next i2
                            EngAlg.SF.Recalculate()
                            BAR5064_DBL(kvp.Key)(bTgt0)(j) = EngAlg.SF.GetValue(bTgt, 0)
                        Next j 'END_FOR
                    End If
                Next
            End If
        End Sub

        '=================================================================================================
    End Class

    #End Region

End Module
