' Applies a formula in place to every selected, non-empty cell of the target cube oDDvTgt, and
' lists the time periods that hold selected non-zero data. CalcSelf_EV and CalcSelf_SS walk the
' same key index: BAR5128 with Decimal keys when EngineBit says so, otherwise BAR5064 with Double
' keys. They keep only keys that pass InstatH and whose JarrModListTgt row is InStatus, then visit
' each present slot of the record list chosen by .typ; the two differ only in whether
' EngAlg.ev2/formula or EngAlg.SF computes the new value. When the cluster flag is on, every
' rewritten value is also copied into the delta object from ClusterModule.GetMyBitsAndValues.
' GetPeriodsBasedOn reads the same structures through GetPeriodsBasedOnDoMonoDim or
' GetPeriodsBasedOnDo and returns a sorted list of period numbers.
Option Strict Off
Option Explicit On

Imports BoardSharedStructures
Imports TYPES_DB

Imports BeamTSL

Imports ValetSharedStructures


Partial Public Module JOB_02

    Partial Public Class JLayClass

#Region "EVALUATE CALC"
        ''' <summary>
        ''' Rewrites each selected stored value as the result of EngAlg.formula, after setting the
        ''' formula variable "A" to the old value. It handles exactly one of the two key indexes per
        ''' call, BAR5128 or BAR5064, depending on EngineBit. Values are changed in place in the
        ''' typed record lists, so calling it twice applies the formula twice.
        ''' </summary>
        Public Sub CalcSelf_EV()
            Dim pos As Long
            ' Packed index into oPar.vals. Only slots whose bit is set have a stored value, so q
            ' counts set bits rather than following p.
            Dim q As Integer
            ' Slot index from 0 to h_FLD_UB. It is used for the bit array, for SelJ and for the
            ' delta arrays, which are all indexed by slot rather than by packed position.
            Dim p As Short

            ' Computed once per call, so the cluster state and cube flags are read before any
            ' value is changed and stay fixed for the whole pass.
            Dim CirculTSDeltaCubesON As Boolean
            With oDDvTgt
                ' Deltas are recorded only when all four conditions hold: the database is a slave,
                ' iSlaveData.DataProvider is set, the cube is marked iBiggest, and it is not a
                ' tmpLocalCube. If any one is false, values change only locally.
                CirculTSDeltaCubesON = (oStm.oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider AndAlso .iBiggest AndAlso Not .tmpLocalCube)
                ' The two key indexes have different key types (Decimal here, Double below), so
                ' each gets its own loop. Only the index that matches EngineBit is processed.
                If (.EngineBit = BoardSharedStructures.EngineBit.BAR5128) Then
                    ' Keys are visited by ordinal through tpKeys. Each key maps to one record
                    ' position; key order does not affect the result, because each record is
                    ' rewritten independently.
                    For i As Integer = 0 To .BAR5128.Count - 1
                        ' First indexes the row list JarrModListTgt and Second is the value tested
                        ' by InstatH; the same pair is later passed to GetMyBitsAndValues to find
                        ' the matching delta entry.
                        Dim tmpx As BoardUtilities.TypedPairFast(Of Integer, Decimal) = .BAR5128.tpKeys(i)
                        ' Skips keys whose Second value fails InstatH or whose row is not
                        ' InStatus. Records of skipped keys keep their values and produce no
                        ' deltas.
                        If InstatH(tmpx.Second) AndAlso Me.JarrModListTgt(tmpx.First).InStatus Then
                            ' Looks up the record position for this key. The same position indexes
                            ' whichever of the four typed lists .typ selects.
                            pos = .BAR5128(tmpx)
                            ' Reset for every record, because each record has its own packed vals
                            ' array starting at index 0.
                            q = -1
                            ' .typ picks the storage type: 1 Single-like (BAR5typeS), 2 Double
                            ' (BAR5typeD), 3 BAR5typeI with Short results, 4 BAR5typeC scaled by
                            ' 10000. Any other value matches no case, so the record is left
                            ' untouched.
                            Select Case (.typ)
                                Case 1
                                    Dim oPar As BAR5typeS = .BAR5lstS(pos)
                                    ' The bit array marks which slots of this record are stored. A
                                    ' clear bit means the slot is empty and has no entry in vals.
                                    Dim LocalBitArr As BitArray = oPar.BitArr
                                    '26.04.2013 UPDATED INTO SENDS
                                    For p = 0 To CType(.h_FLD_UB, Short)
                                        ' q must advance for every stored slot, selected or not.
                                        ' For example, with bits 1,0,1,1, slots 0, 2 and 3 map to
                                        ' vals 0, 1 and 2; moving the increment inside the SelJ
                                        ' test would shift every later value.
                                        If LocalBitArr(p) Then
                                            q = q + 1
                                            ' Only slots that SelJ marks with 1 for this row are
                                            ' rewritten; other stored slots keep their value but
                                            ' still count toward q.
                                            If (Me.JarrModListTgt(tmpx.First).SelJ(p) = 1) Then
                                                Dim wrX As Double = oPar.vals(q)
                                                ' The old value is passed in as variable "A" on ev2,
                                                ' and formula.Value is read right after it. The two
                                                ' calls must stay in this order for each slot,
                                                ' because "A" is overwritten on every iteration.
                                                EngAlg.ev2.SetVariable("A", wrX)
                                                ' The result is narrowed to Single for this record
                                                ' type, so precision beyond Single is lost before
                                                ' the value is stored and mirrored into the delta.
                                                oPar.vals(q) = CType(EngAlg.formula.Value, Single)
                                                ' Only when the cluster flag is on is the delta
                                                ' entry fetched. It is fetched per slot, with
                                                ' Nothing as the last argument, using the same key
                                                ' pair that located the record.
                                                If (CirculTSDeltaCubesON) Then
                                                    Dim tmpVar As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDvTgt, tmpx, Nothing)
                                                    ' Marks slot p (the slot index, not the packed q) as
                                                    ' changed and stores the already narrowed new value
                                                    ' as a Double.
                                                    tmpVar.Bits(p) = True
                                                    tmpVar.wrecX(p) = CType(oPar.vals(q), Double)
                                                End If
                                            End If
                                        End If
                                    Next
                                Case 2
                                    ' Double records need no narrowing, so the formula result is
                                    ' stored as is.
                                    Dim oPar As BAR5typeD = .BAR5lstD(pos)
                                    Dim LocalBitArr As BitArray = oPar.BitArr
                                    '26.04.2013 UPDATED INTO SENDS
                                    For p = 0 To CType(.h_FLD_UB, Short)
                                        If LocalBitArr(p) Then
                                            q = q + 1
                                            If (Me.JarrModListTgt(tmpx.First).SelJ(p) = 1) Then
                                                Dim wrX As Double = oPar.vals(q)
                                                EngAlg.ev2.SetVariable("A", wrX)
                                                ' CType to Double leaves the formula result
                                                ' unchanged; the stored and the mirrored values are
                                                ' identical.
                                                oPar.vals(q) = CType(EngAlg.formula.Value, Double)
                                                If (CirculTSDeltaCubesON) Then
                                                    Dim tmpVar As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDvTgt, tmpx, Nothing)
                                                    tmpVar.Bits(p) = True
                                                    tmpVar.wrecX(p) = oPar.vals(q)
                                                End If
                                            End If
                                        End If
                                    Next
                                Case 3
                                    Dim oPar As BAR5typeI = .BAR5lstI(pos)
                                    ' This record type exposes raw bits rather than a ready
                                    ' BitArray, so a new BitArray is built from them on each
                                    ' visit; slot p still maps to bit p.
                                    Dim LocalBitArr As BitArray = New BitArray(oPar.bits)
                                    '26.04.2013 UPDATED INTO SENDS
                                    For p = 0 To CType(.h_FLD_UB, Short)
                                        If LocalBitArr(p) Then
                                            q = q + 1
                                            If (Me.JarrModListTgt(tmpx.First).SelJ(p) = 1) Then
                                                Dim wrX As Double = oPar.vals(q)
                                                EngAlg.ev2.SetVariable("A", wrX)
                                                ' VB's CType to Short rounds to the nearest integer,
                                                ' with ties to even, so 2.5 becomes 2 and 3.5
                                                ' becomes 4. A result outside the Short range raises
                                                ' an OverflowException and stops the pass midway.
                                                oPar.vals(q) = CType(EngAlg.formula.Value, Short)
                                                If (CirculTSDeltaCubesON) Then
                                                    Dim tmpVar As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDvTgt, tmpx, Nothing)
                                                    tmpVar.Bits(p) = True
                                                    ' Mirrors the rounded Short value, not the raw
                                                    ' formula result, so the delta matches what was
                                                    ' stored.
                                                    tmpVar.wrecX(p) = oPar.vals(q)
                                                End If
                                            End If
                                        End If
                                    Next
                                Case 4
                                    ' BAR5typeC values are stored multiplied by 10000, so they are
                                    ' scaled both ways around the formula.
                                    Dim oPar As BAR5typeC = .BAR5lstC(pos)
                                    Dim LocalBitArr As BitArray = oPar.BitArr
                                    '26.04.2013 UPDATED INTO SENDS
                                    For p = 0 To CType(.h_FLD_UB, Short)
                                        If LocalBitArr(p) Then
                                            q = q + 1
                                            If (Me.JarrModListTgt(tmpx.First).SelJ(p) = 1) Then
                                                ' Divides by 10000 so that "A" sees the real value;
                                                ' for example, a stored 25000 becomes A = 2.5.
                                                Dim wrX As Double = oPar.vals(q) / 10000
                                                EngAlg.ev2.SetVariable("A", wrX)
                                                ' Scales the result back up: if the formula returns
                                                ' 5 for A = 2.5, the stored value becomes 50000.
                                                oPar.vals(q) = EngAlg.formula.Value * 10000L
                                                If (CirculTSDeltaCubesON) Then
                                                    Dim tmpVar As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDvTgt, tmpx, Nothing)
                                                    tmpVar.Bits(p) = True
                                                    ' The delta receives the scaled stored number (50000
                                                    ' in the example above), not the unscaled formula
                                                    ' result.
                                                    tmpVar.wrecX(p) = (oPar.vals(q))
                                                End If
                                            End If
                                        End If
                                    Next
                            End Select
                        End If
                    Next
                    ' Ends the call after the Decimal-keyed index, so BAR5064 is never touched
                    ' when EngineBit is BAR5128.
                    Exit Sub
                End If
                ' Same walk as above over the Double-keyed index. It is reached only when
                ' EngineBit is not BAR5128; the per-type handling, the packed q and the delta
                ' logic are identical.
                For i As Integer = 0 To .BAR5064.Count - 1
                    ' Second is a Double here, so InstatH and GetMyBitsAndValues receive the
                    ' Double-keyed pair.
                    Dim tmpx As BoardUtilities.TypedPairFast(Of Integer, Double) = .BAR5064.tpKeys(i)
                    If InstatH(tmpx.Second) AndAlso Me.JarrModListTgt(tmpx.First).InStatus Then
                        pos = .BAR5064(tmpx)
                        ' Reset per record, since each record's packed vals array starts at 0.
                        q = -1
                        Select Case (.typ)
                            Case 1
                                Dim oPar As BAR5typeS = .BAR5lstS(pos)
                                Dim LocalBitArr As BitArray = oPar.BitArr
                                '26.04.2013 UPDATED INTO SENDS
                                For p = 0 To CType(.h_FLD_UB, Short)
                                    ' As above, q advances for every stored slot so that it stays
                                    ' aligned with the packed vals.
                                    If LocalBitArr(p) Then
                                        q = q + 1
                                        If (Me.JarrModListTgt(tmpx.First).SelJ(p) = 1) Then
                                            Dim wrX As Double = oPar.vals(q)
                                            EngAlg.ev2.SetVariable("A", wrX)
                                            ' Narrowed to Single before it is stored and mirrored.
                                            oPar.vals(q) = CType(EngAlg.formula.Value, Single)
                                            If (CirculTSDeltaCubesON) Then
                                                Dim tmpVar As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDvTgt, tmpx, Nothing)
                                                tmpVar.Bits(p) = True
                                                tmpVar.wrecX(p) = CType(oPar.vals(q), Double)
                                            End If
                                        End If
                                    End If
                                Next
                            Case 2
                                Dim oPar As BAR5typeD = .BAR5lstD(pos)
                                Dim LocalBitArr As BitArray = oPar.BitArr
                                '26.04.2013 UPDATED INTO SENDS
                                For p = 0 To CType(.h_FLD_UB, Short)
                                    If LocalBitArr(p) Then
                                        q = q + 1
                                        If (Me.JarrModListTgt(tmpx.First).SelJ(p) = 1) Then
                                            Dim wrX As Double = oPar.vals(q)
                                            EngAlg.ev2.SetVariable("A", wrX)
                                            ' No narrowing for Double records.
                                            oPar.vals(q) = CType(EngAlg.formula.Value, Double)
                                            If (CirculTSDeltaCubesON) Then
                                                Dim tmpVar As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDvTgt, tmpx, Nothing)
                                                tmpVar.Bits(p) = True
                                                tmpVar.wrecX(p) = oPar.vals(q)
                                            End If
                                        End If
                                    End If
                                Next
                            Case 3
                                Dim oPar As BAR5typeI = .BAR5lstI(pos)
                                ' Built from raw bits, as in the Decimal-keyed branch.
                                Dim LocalBitArr As BitArray = New BitArray(oPar.bits)
                                '26.04.2013 UPDATED INTO SENDS
                                For p = 0 To CType(.h_FLD_UB, Short)
                                    If LocalBitArr(p) Then
                                        q = q + 1
                                        If (Me.JarrModListTgt(tmpx.First).SelJ(p) = 1) Then
                                            Dim wrX As Double = oPar.vals(q)
                                            EngAlg.ev2.SetVariable("A", wrX)
                                            ' Rounds to the nearest integer with ties to even;
                                            ' values outside the Short range raise an
                                            ' OverflowException.
                                            oPar.vals(q) = CType(EngAlg.formula.Value, Short)
                                            If (CirculTSDeltaCubesON) Then
                                                Dim tmpVar As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDvTgt, tmpx, Nothing)
                                                tmpVar.Bits(p) = True
                                                tmpVar.wrecX(p) = oPar.vals(q)
                                            End If
                                        End If
                                    End If

                                Next
                            Case 4
                                Dim oPar As BAR5typeC = .BAR5lstC(pos)
                                Dim LocalBitArr As BitArray = oPar.BitArr
                                '26.04.2013 UPDATED INTO SENDS
                                For p = 0 To CType(.h_FLD_UB, Short)
                                    If LocalBitArr(p) Then
                                        q = q + 1
                                        If (Me.JarrModListTgt(tmpx.First).SelJ(p) = 1) Then
                                            ' Same ×10000 scaling as the Decimal-keyed branch: the
                                            ' stored value is divided before the formula and
                                            ' multiplied after it.
                                            Dim wrX As Double = oPar.vals(q) / 10000
                                            EngAlg.ev2.SetVariable("A", wrX)
                                            oPar.vals(q) = EngAlg.formula.Value * 10000L
                                            If (CirculTSDeltaCubesON) Then
                                                Dim tmpVar As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDvTgt, tmpx, Nothing)
                                                tmpVar.Bits(p) = True
                                                tmpVar.wrecX(p) = (oPar.vals(q))
                                            End If
                                        End If
                                    End If

                                Next
                        End Select
                    End If
                Next
            End With
        End Sub
#End Region

#Region "SS CALC"
        ''' <summary>
        ''' Same walk as CalcSelf_EV, but the new value comes from the EngAlg.SF object instead of
        ''' ev2/formula. Each selected value is written to position (1, 0), SF is recalculated, and
        ''' the result is read from position (2, 0).
        ''' </summary>
        Public Sub CalcSelf_SS()
            Dim pos As Long
            Dim q As Integer
            Dim p As Short
            Dim CirculTSDeltaCubesON As Boolean
            With oDDvTgt
                ' Same four-way flag as in CalcSelf_EV. It is evaluated once before any change,
                ' and it decides whether deltas are recorded.
                CirculTSDeltaCubesON = (oStm.oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider AndAlso .iBiggest AndAlso Not .tmpLocalCube)


                ' Only one key index is processed per call; the Decimal-keyed one is used when
                ' EngineBit is BAR5128.
                If (.EngineBit = BoardSharedStructures.EngineBit.BAR5128) Then
                    For i As Integer = 0 To .BAR5128.Count - 1
                        Dim tmpx As BoardUtilities.TypedPairFast(Of Integer, Decimal) = .BAR5128.tpKeys(i)
                        If InstatH(tmpx.Second) AndAlso Me.JarrModListTgt(tmpx.First).InStatus Then
                            pos = .BAR5128(tmpx)
                            ' Packed index reset per record; it advances for every stored slot
                            ' below.
                            q = -1
                            ' Any .typ other than 1 to 4 leaves the record unchanged.
                            Select Case (.typ)
                                Case 1
                                    Dim oPar As BAR5typeS = .BAR5lstS(pos)
                                    Dim LocalBitArr As BitArray = oPar.BitArr
                                    '26.04.2013 UPDATED INTO SENDS
                                    For p = 0 To CType(.h_FLD_UB, Short)
                                        If LocalBitArr(p) Then
                                            ' Counts every stored slot so that vals(q) belongs to
                                            ' slot p even when earlier slots are not selected.
                                            q = q + 1
                                            If (Me.JarrModListTgt(tmpx.First).SelJ(p) = 1) Then
                                                ' SetValue, Recalculate and GetValue must run in
                                                ' this order for each slot. Without the
                                                ' recalculation, GetValue would return the result
                                                ' computed for the previous slot.
                                                EngAlg.SF.SetValue(1, 0, oPar.vals(q))
                                                EngAlg.SF.Recalculate()
                                                ' The result read from (2, 0) is assigned back to
                                                ' the typed vals entry, so the element type of this
                                                ' record decides any conversion.
                                                oPar.vals(q) = EngAlg.SF.GetValue(2, 0)
                                                If (CirculTSDeltaCubesON) Then
                                                    Dim tmpVar As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDvTgt, tmpx, Nothing)
                                                    ' Delta bits and values are indexed by slot p, not
                                                    ' by the packed q.
                                                    tmpVar.Bits(p) = True
                                                    tmpVar.wrecX(p) = CType(oPar.vals(q), Double)
                                                End If
                                            End If
                                        End If
                                    Next
                                Case 2
                                    Dim oPar As BAR5typeD = .BAR5lstD(pos)
                                    Dim LocalBitArr As BitArray = oPar.BitArr
                                    '26.04.2013 UPDATED INTO SENDS
                                    For p = 0 To CType(.h_FLD_UB, Short)
                                        If LocalBitArr(p) Then
                                            q = q + 1
                                            If (Me.JarrModListTgt(tmpx.First).SelJ(p) = 1) Then
                                                EngAlg.SF.SetValue(1, 0, oPar.vals(q))
                                                EngAlg.SF.Recalculate()
                                                oPar.vals(q) = EngAlg.SF.GetValue(2, 0)
                                                If (CirculTSDeltaCubesON) Then
                                                    Dim tmpVar As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDvTgt, tmpx, Nothing)
                                                    tmpVar.Bits(p) = True
                                                    tmpVar.wrecX(p) = oPar.vals(q)
                                                End If
                                            End If
                                        End If
                                    Next
                                Case 3
                                    Dim oPar As BAR5typeI = .BAR5lstI(pos)
                                    ' Raw bits are wrapped in a new BitArray, as in the other
                                    ' methods.
                                    Dim LocalBitArr As BitArray = New BitArray(oPar.bits)
                                    '26.04.2013 UPDATED INTO SENDS
                                    For p = 0 To CType(.h_FLD_UB, Short)
                                        If LocalBitArr(p) Then
                                            q = q + 1
                                            If (Me.JarrModListTgt(tmpx.First).SelJ(p) = 1) Then
                                                EngAlg.SF.SetValue(1, 0, oPar.vals(q))
                                                EngAlg.SF.Recalculate()
                                                ' The value read back is converted to this record's
                                                ' element type on assignment, under Option Strict
                                                ' Off.
                                                oPar.vals(q) = EngAlg.SF.GetValue(2, 0)
                                                If (CirculTSDeltaCubesON) Then
                                                    Dim tmpVar As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDvTgt, tmpx, Nothing)
                                                    tmpVar.Bits(p) = True
                                                    tmpVar.wrecX(p) = oPar.vals(q)
                                                End If
                                            End If
                                        End If
                                    Next
                                Case 4
                                    Dim oPar As BAR5typeC = .BAR5lstC(pos)
                                    Dim LocalBitArr As BitArray = oPar.BitArr
                                    '26.04.2013 UPDATED INTO SENDS
                                    For p = 0 To CType(.h_FLD_UB, Short)
                                        If LocalBitArr(p) Then
                                            q = q + 1
                                            If (Me.JarrModListTgt(tmpx.First).SelJ(p) = 1) Then
                                                ' BAR5typeC values are unscaled by 10000 before they
                                                ' go into SF; a stored 12500 is written as 1.25.
                                                EngAlg.SF.SetValue(1, 0, oPar.vals(q) / 10000)
                                                EngAlg.SF.Recalculate()
                                                ' The result is scaled back up by 10000, so an SF
                                                ' result of 2.5 is stored as 25000.
                                                oPar.vals(q) = EngAlg.SF.GetValue(2, 0) * 10000L
                                                If (CirculTSDeltaCubesON) Then
                                                    Dim tmpVar As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDvTgt, tmpx, Nothing)
                                                    tmpVar.Bits(p) = True
                                                    ' The delta holds the scaled stored number.
                                                    tmpVar.wrecX(p) = (oPar.vals(q))
                                                End If
                                            End If
                                        End If
                                    Next
                            End Select
                        End If
                    Next
                    ' Returns after the Decimal-keyed index; BAR5064 is not processed in the same
                    ' call.
                    Exit Sub
                End If
                ' Double-keyed walk, reached only when EngineBit is not BAR5128; otherwise it is
                ' identical to the branch above.
                For i As Integer = 0 To .BAR5064.Count - 1
                    Dim tmpx As BoardUtilities.TypedPairFast(Of Integer, Double) = .BAR5064.tpKeys(i)
                    If InstatH(tmpx.Second) AndAlso Me.JarrModListTgt(tmpx.First).InStatus Then
                        pos = .BAR5064(tmpx)
                        ' Reset per record.
                        q = -1
                        Select Case (.typ)
                            Case 1
                                Dim oPar As BAR5typeS = .BAR5lstS(pos)
                                Dim LocalBitArr As BitArray = oPar.BitArr
                                '26.04.2013 UPDATED INTO SENDS
                                For p = 0 To CType(.h_FLD_UB, Short)
                                    If LocalBitArr(p) Then
                                        q = q + 1
                                        If (Me.JarrModListTgt(tmpx.First).SelJ(p) = 1) Then
                                            ' Same SF order as above: set the input at (1, 0),
                                            ' recalculate, then read (2, 0).
                                            EngAlg.SF.SetValue(1, 0, oPar.vals(q))
                                            EngAlg.SF.Recalculate()
                                            oPar.vals(q) = EngAlg.SF.GetValue(2, 0)
                                            If (CirculTSDeltaCubesON) Then
                                                Dim tmpVar As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDvTgt, tmpx, Nothing)
                                                tmpVar.Bits(p) = True
                                                tmpVar.wrecX(p) = CType(oPar.vals(q), Double)
                                            End If
                                        End If
                                    End If
                                Next
                            Case 2
                                Dim oPar As BAR5typeD = .BAR5lstD(pos)
                                Dim LocalBitArr As BitArray = oPar.BitArr
                                '26.04.2013 UPDATED INTO SENDS
                                For p = 0 To CType(.h_FLD_UB, Short)
                                    If LocalBitArr(p) Then
                                        q = q + 1
                                        If (Me.JarrModListTgt(tmpx.First).SelJ(p) = 1) Then
                                            EngAlg.SF.SetValue(1, 0, oPar.vals(q))
                                            EngAlg.SF.Recalculate()
                                            oPar.vals(q) = EngAlg.SF.GetValue(2, 0)
                                            If (CirculTSDeltaCubesON) Then
                                                Dim tmpVar As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDvTgt, tmpx, Nothing)
                                                tmpVar.Bits(p) = True
                                                tmpVar.wrecX(p) = oPar.vals(q)
                                            End If
                                        End If
                                    End If
                                Next
                            Case 3
                                Dim oPar As BAR5typeI = .BAR5lstI(pos)
                                ' Raw bits are converted to a BitArray on each record visit.
                                Dim LocalBitArr As BitArray = New BitArray(oPar.bits)
                                '26.04.2013 UPDATED INTO SENDS
                                For p = 0 To CType(.h_FLD_UB, Short)
                                    If LocalBitArr(p) Then
                                        q = q + 1
                                        If (Me.JarrModListTgt(tmpx.First).SelJ(p) = 1) Then
                                            EngAlg.SF.SetValue(1, 0, oPar.vals(q))
                                            EngAlg.SF.Recalculate()
                                            oPar.vals(q) = EngAlg.SF.GetValue(2, 0)
                                            If (CirculTSDeltaCubesON) Then
                                                Dim tmpVar As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDvTgt, tmpx, Nothing)
                                                tmpVar.Bits(p) = True
                                                tmpVar.wrecX(p) = oPar.vals(q)
                                            End If
                                        End If
                                    End If

                                Next
                            Case 4
                                Dim oPar As BAR5typeC = .BAR5lstC(pos)
                                Dim LocalBitArr As BitArray = oPar.BitArr
                                '26.04.2013 UPDATED INTO SENDS
                                For p = 0 To CType(.h_FLD_UB, Short)
                                    If LocalBitArr(p) Then
                                        q = q + 1
                                        If (Me.JarrModListTgt(tmpx.First).SelJ(p) = 1) Then
                                            ' Unscaled by 10000 on the way in and scaled by 10000
                                            ' on the way out, exactly as in the Decimal-keyed
                                            ' branch.
                                            EngAlg.SF.SetValue(1, 0, oPar.vals(q) / 10000)
                                            EngAlg.SF.Recalculate()
                                            oPar.vals(q) = EngAlg.SF.GetValue(2, 0) * 10000L
                                            If (CirculTSDeltaCubesON) Then
                                                Dim tmpVar As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDvTgt, tmpx, Nothing)
                                                tmpVar.Bits(p) = True
                                                tmpVar.wrecX(p) = (oPar.vals(q))
                                            End If
                                        End If
                                    End If

                                Next
                        End Select
                    End If
                Next
            End With
        End Sub
#End Region
        ''' <summary>
        ''' Returns the sorted period numbers that contain at least one selected, non-zero stored
        ''' value, using the same key filters as CalcSelf_EV and CalcSelf_SS. When .time is 0, the
        ''' function result is never assigned, so callers get Nothing rather than an empty list.
        ''' </summary>
        Public Function GetPeriodsBasedOn() As List(Of Integer)
            ' Accumulates the period numbers; in the multi-dimension path, each number is added at
            ' most once.
            Dim tempArr As New List(Of Integer)
            Dim PeriodsBasedOn As Integer
            With Me.oDDvTgt
                Dim pos As Long
                Dim denum As Decimal
                ' Divisor that turns a key's Second value into a period number; it is read from
                ' dmkTgt at position Dims.nrd and is used only in the multi-dimension path. A zero
                ' here would make the Decimal division raise an error.
                denum = Me.dmkTgt(CType(.Dims.nrd, Integer))
                '5.10.2013 changed the row below because if the degenerated dimension's computation is disabled, there is no need to calculate it. Same for "SS" 
                'This is related to a bug derived from Forecasted Revenues
                If Not (.time = 0) Then
                    ' With a single dimension, periods come from slot positions inside each
                    ' record, which GetPeriodsBasedOnDoMonoDim works out. Otherwise they come from
                    ' the key value divided by denum.
                    If (.Dims.nrd = 1) Then
                        If (.EngineBit = BoardSharedStructures.EngineBit.BAR5128) Then
                            For i As Integer = 0 To .BAR5128.Count - 1
                                Dim tmpx As BoardUtilities.TypedPairFast(Of Integer, Decimal) = .BAR5128.tpKeys(i)
                                If InstatH(tmpx.Second) AndAlso Me.JarrModListTgt(tmpx.First).InStatus Then
                                    pos = .BAR5128(tmpx)
                                    ' The helper appends directly to tempArr and has no duplicate
                                    ' check, so the list holds whatever time elements it finds
                                    ' across all keys.
                                    GetPeriodsBasedOnDoMonoDim(pos, tmpx.First, tempArr)
                                End If
                            Next
                        Else
                            For i As Integer = 0 To .BAR5064.Count - 1
                                Dim tmpx As BoardUtilities.TypedPairFast(Of Integer, Double) = .BAR5064.tpKeys(i)
                                If InstatH(tmpx.Second) AndAlso Me.JarrModListTgt(tmpx.First).InStatus Then
                                    pos = .BAR5064(tmpx)
                                    ' Same single-dimension handling for Double keys.
                                    GetPeriodsBasedOnDoMonoDim(pos, tmpx.First, tempArr)
                                End If
                            Next
                        End If
                    Else
                        If (.EngineBit = BoardSharedStructures.EngineBit.BAR5128) Then
                            For i As Integer = 0 To .BAR5128.Count - 1
                                Dim tmpx As BoardUtilities.TypedPairFast(Of Integer, Decimal) = .BAR5128.tpKeys(i)
                                ' Period numbers start at 1: for example, Second = 250 and denum =
                                ' 100 give Truncate(2.5) + 1 = 3, and Second = 99 gives period 1.
                                PeriodsBasedOn = CType(Math.Truncate(tmpx.Second / denum) + 1, Integer)
                                ' The Contains test comes first, so once a period is found, later
                                ' keys of that period skip the InstatH check and the record scan.
                                If (Not tempArr.Contains(PeriodsBasedOn)) AndAlso InstatH(tmpx.Second) AndAlso Me.JarrModListTgt(tmpx.First).InStatus Then
                                    pos = .BAR5128(tmpx)
                                    ' A period is added only if this record has at least one
                                    ' selected, stored, non-zero value; otherwise a later key of
                                    ' the same period can still add it.
                                    If GetPeriodsBasedOnDo(pos, tmpx.First) Then
                                        tempArr.Add(PeriodsBasedOn)
                                    End If
                                End If
                            Next
                        Else
                            For i As Integer = 0 To .BAR5064.Count - 1
                                Dim tmpx As BoardUtilities.TypedPairFast(Of Integer, Double) = .BAR5064.tpKeys(i)
                                ' Same period formula in Double arithmetic; denum is converted to
                                ' Double so that the division matches the key type.
                                PeriodsBasedOn = CType(Math.Truncate(tmpx.Second / CType(denum, Double)) + 1.0#, Integer)
                                If (Not tempArr.Contains(PeriodsBasedOn)) AndAlso InstatH(tmpx.Second) AndAlso Me.JarrModListTgt(tmpx.First).InStatus Then
                                    pos = .BAR5064(tmpx)
                                    If GetPeriodsBasedOnDo(pos, tmpx.First) Then
                                        tempArr.Add(PeriodsBasedOn)
                                    End If
                                End If
                            Next
                        End If
                    End If
                    ' Sorted ascending, because keys are visited in index order, not in period
                    ' order.
                    tempArr.Sort()
                    GetPeriodsBasedOn = tempArr
                End If
            End With
        End Function

        ''' <summary>
        ''' Adds one time element to ret for every slot of the record that is stored, selected by
        ''' SelJ for row tpFirst, and non-zero. Each time element is derived from the row and slot
        ''' numbers.
        ''' </summary>
        Private Sub GetPeriodsBasedOnDoMonoDim(ByVal b5pos As Long, ByVal tpFirst As Integer, ByRef ret As List(Of Integer))
            ' Packed index into vals; it advances for every set bit so that it stays aligned with
            ' slot i.
            Dim iter As Integer = -1
            Dim i As Short
            Dim LocalBitArr As BitArray
            Dim timeElem As Integer
            With Me.oDDvTgt
                ' A .typ outside 1 to 4 adds nothing.
                Select Case .typ
                    Case 1
                        Dim oPar As BAR5typeS = .BAR5lstS(b5pos)
                        LocalBitArr = oPar.BitArr
                        '26.04.2013 UPDATED INTO SENDS
                        For i = 0 To CType(.h_FLD_UB, Short)
                            ' Empty slots have no packed value, so they are skipped without
                            ' advancing iter.
                            If LocalBitArr(i) Then
                                iter = iter + 1
                                If (Me.JarrModListTgt(tpFirst).SelJ(i) = 1) Then
                                    If (oPar.vals(iter) <> 0) Then
                                        ' Time elements are 1-based and laid out row by row: with
                                        ' h_FLD_NR = 12, row 2 and slot 3 give 2 * 12 + 3 + 1 =
                                        ' 28.
                                        timeElem = (tpFirst * .h_FLD_NR) + i + 1
                                        ret.Add(timeElem)
                                    End If
                                End If
                            End If
                        Next
                    Case 2
                        Dim oPar As BAR5typeD = .BAR5lstD(b5pos)
                        LocalBitArr = oPar.BitArr
                        '26.04.2013 UPDATED INTO SENDS
                        For i = 0 To CType(.h_FLD_UB, Short)
                            If LocalBitArr(i) Then
                                iter = iter + 1
                                If (Me.JarrModListTgt(tpFirst).SelJ(i) = 1) Then
                                    If (oPar.vals(iter) <> 0) Then
                                        If (oPar.vals(iter) <> 0) Then
                                            timeElem = (tpFirst * .h_FLD_NR) + i + 1
                                            ret.Add(timeElem)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Case 3
                        Dim oPar As BAR5typeI = .BAR5lstI(b5pos)
                        ' Raw bits are wrapped in a BitArray, the same way as in the calculation
                        ' methods.
                        LocalBitArr = New BitArray(oPar.bits)
                        '26.04.2013 UPDATED INTO SENDS
                        For i = 0 To CType(.h_FLD_UB, Short)
                            If LocalBitArr(i) Then
                                iter = iter + 1
                                If (Me.JarrModListTgt(tpFirst).SelJ(i) = 1) Then
                                    If (oPar.vals(iter) <> 0) Then
                                        If (oPar.vals(iter) <> 0) Then
                                            ' Same row-major, 1-based numbering as the first case.
                                            timeElem = (tpFirst * .h_FLD_NR) + i + 1
                                            ret.Add(timeElem)
                                        End If
                                    End If
                                End If
                            End If

                        Next
                    Case 4
                        Dim oPar As BAR5typeC = .BAR5lstC(b5pos)
                        LocalBitArr = oPar.BitArr
                        '26.04.2013 UPDATED INTO SENDS
                        For i = 0 To CType(.h_FLD_UB, Short)
                            If LocalBitArr(i) Then
                                iter = iter + 1
                                If (Me.JarrModListTgt(tpFirst).SelJ(i) = 1) Then
                                    If (oPar.vals(iter) <> 0) Then
                                        If (oPar.vals(iter) <> 0) Then
                                            ' The zero test is done on the stored scaled value;
                                            ' since scaling by 10000 keeps zero as zero, the
                                            ' result is the same as on the real value.
                                            timeElem = (tpFirst * .h_FLD_NR) + i + 1
                                            ret.Add(timeElem)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                End Select
            End With

        End Sub

        ''' <summary>
        ''' Reports whether the record has any slot that is stored, selected for row tpFirst, and
        ''' non-zero. It stops at the first such slot, and it returns the default False when none is
        ''' found or .typ is outside 1 to 4.
        ''' </summary>
        Private Function GetPeriodsBasedOnDo(ByVal b5pos As Long, ByVal tpFirst As Integer) As Boolean
            ' Packed position in vals; it starts at -1 so that the first set bit maps to 0.
            Dim iter As Integer = -1
            Dim i As Short
            Dim LocalBitArr As BitArray
            With Me.oDDvTgt
                Select Case .typ
                    Case 1
                        Dim oPar As BAR5typeS = .BAR5lstS(b5pos)
                        LocalBitArr = oPar.BitArr
                        '26.04.2013 UPDATED INTO SENDS
                        For i = 0 To CType(.h_FLD_UB, Short)
                            If LocalBitArr(i) Then
                                iter = iter + 1
                                If (Me.JarrModListTgt(tpFirst).SelJ(i) = 1) Then
                                    If (oPar.vals(iter) <> 0) Then
                                        ' Early exit: one qualifying value is enough to count the
                                        ' whole period.
                                        Return True
                                    End If
                                End If
                            End If
                        Next
                    Case 2
                        Dim oPar As BAR5typeD = .BAR5lstD(b5pos)
                        LocalBitArr = oPar.BitArr
                        '26.04.2013 UPDATED INTO SENDS
                        For i = 0 To CType(.h_FLD_UB, Short)
                            If LocalBitArr(i) Then
                                iter = iter + 1
                                If (Me.JarrModListTgt(tpFirst).SelJ(i) = 1) Then
                                    If (oPar.vals(iter) <> 0) Then
                                        Return True
                                    End If
                                End If
                            End If
                        Next
                    Case 3
                        Dim oPar As BAR5typeI = .BAR5lstI(b5pos)
                        ' The bits are converted to a BitArray so that slot i can be tested like
                        ' in the other cases.
                        LocalBitArr = New BitArray(oPar.bits)
                        '26.04.2013 UPDATED INTO SENDS
                        For i = 0 To CType(.h_FLD_UB, Short)
                            If LocalBitArr(i) Then
                                iter = iter + 1
                                If (Me.JarrModListTgt(tpFirst).SelJ(i) = 1) Then
                                    If (oPar.vals(iter) <> 0) Then
                                        Return True
                                    End If
                                End If
                            End If
                        Next
                    Case 4
                        Dim oPar As BAR5typeC = .BAR5lstC(b5pos)
                        LocalBitArr = oPar.BitArr
                        '26.04.2013 UPDATED INTO SENDS
                        For i = 0 To CType(.h_FLD_UB, Short)
                            If LocalBitArr(i) Then
                                iter = iter + 1
                                If (Me.JarrModListTgt(tpFirst).SelJ(i) = 1) Then
                                    If (oPar.vals(iter) <> 0) Then
                                        ' Scaled values are non-zero exactly when their real
                                        ' values are, so no unscaling is needed for this test.
                                        Return True
                                    End If
                                End If
                            End If
                        Next
                End Select
            End With
        End Function

    End Class

End Module
