' Writes per-key field values back into the target cube held in oDDvTgt, as work started through
' TEN_Save. When aligning, GT1_Save064 walks the keys of BAR5064_GT1. For each key that passes the
' InstatH and InStatus checks, it either creates a packed entry in the type-matching list
' BAR5lstS, BAR5lstD, BAR5lstI or BAR5lstC, or merges values into the entry that BAR5064 already
' maps the key to. A packed entry holds a bit per field plus a dense vals array in field order.
' When not aligning, the save of a single map is handed to TEN_SaveiMap through BAR5064_SavePt2.
' In the delta case, each written field is also flagged and copied into the record that
' GetMyBitsAndValues returns.
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports BoardAdapters.BoardAdapter
Imports BoardSharedStructures.BoardSharedStructuresModule
Imports ValetSharedStructures.ValetSharedStructuresModule
Imports Extreme.Mathematics
Imports BEng.JOB_02
Imports System.IO.Path
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Linq

Partial Public Module JOB_02

    Partial Public NotInheritable Class JLayClass

        ''' <summary>
        ''' Every entry this method touches keeps one invariant: the bits mark exactly the stored
        ''' fields, and vals holds their values packed in ascending field order, so the n-th set bit
        ''' owns vals(n). This method only adds fields and never clears a bit. A stored field whose
        ''' new value is zero keeps its bit and gets the zero.
        ''' </summary>
        Private Sub GT1_Save064()
            '1 gt.bits() and vals() for all flds that (>au) were not present before

            ' DONT HANDLE GapsFirst np

            'needs adat to have been calculated
            Dim iTot As Integer
            Dim ifld As Short
            Dim aDvals() As Double
            Dim amf() As Byte
            ' This byte-size bound is passed only to the constructors of new entries. The loops
            ' run to h_FLD_UB, and new BitArrays are sized by h_FLD_NR.
            Dim lUbfld As Integer = oDDvTgt.h_FLD_UB_bytes

            Dim DoDelta As Boolean

            ' This is evaluated once before the loop. When True, every value written below,
            ' whether inserted or overwritten and of any of the four types, is mirrored into the
            ' GetMyBitsAndValues record for the same key.
            DoDelta = oStm.oDtb.iSlave AndAlso iSlaveData.DataProvider AndAlso oDDvTgt.iBiggest AndAlso oDDvTgt.tmpLocalCube = False

            ' tPc is a pair: First indexes JarrModListTgt for the mask, and Second is tested by
            ' InstatH. A key failing either test is skipped and leaves the target untouched.
            For Each tPc In BAR5064_GT1.Keys

                If InstatH(tPc.Second) AndAlso JarrModListTgt(tPc.First).InStatus Then
                    ' This holds one value per field, indexed by ifld like the mask and the bits.
                    ' For a field not yet stored, a zero value means there is nothing to store.
                    aDvals = GetNaFillValsD(BAR5064_GT1(tPc)(bTgt0))
                    ' SelJ holds one byte per field. AndAlso converts each byte to Boolean, so any
                    ' nonzero byte selects that field for writing.
                    amf = JarrModListTgt(tPc.First).SelJ


                    ' If the key is absent from the target, a fresh entry is built for it.
                    ' Otherwise control reaches the merge path after this If.
                    If Not oDDvTgt.BAR5064.ContainsKey(tPc) Then
                        'not orig, but modded in or inactive fld0 

                        Dim BitArr As BitArray
                        BitArr = New BitArray(oDDvTgt.h_FLD_NR)


                        ' iTot starts at -1 and ends as the upper bound of the vals array to
                        ' allocate.
                        iTot = -1

                        Select Case oDDvTgt.typ
                            Case TYPES_DB.DDtype.Snp 'BtStruc
                                Dim lstBtCol As New BAR5typeS(lUbfld)
                                For ifld = 0 To oDDvTgt.h_FLD_UB
                                    BitArr(ifld) = (amf(ifld) AndAlso aDvals(ifld) <> 0)
                                    ' A True Boolean converts to -1, so subtracting it adds one
                                    ' per selected field. Example: mask {1,0,1,1} and values
                                    ' {5,7,0,2} set bits {T,F,F,T}, iTot goes -1,0,0,0,1, and vals
                                    ' gets two slots holding {5,2}.
                                    iTot -= BitArr(ifld)
                                Next
                                ' If iTot is still -1, no field is both selected and nonzero. No
                                ' entry is then made and the key stays absent from BAR5064, so a
                                ' later call takes this new-entry path again.
                                If iTot <> -1 Then
                                    lstBtCol.BitArr = BitArr
                                    ReDim lstBtCol.vals(iTot)
                                    ' This reset lets the second pass reuse iTot as the running
                                    ' packed index into vals.
                                    iTot = -1
                                    For ifld = 0 To oDDvTgt.h_FLD_UB
                                        If BitArr(ifld) Then
                                            iTot += 1
                                            lstBtCol.vals(iTot) = aDvals(ifld)
                                            If DoDelta Then
                                                With GetMyBitsAndValues(oStm, oDDvTgt, tPc, Nothing)
                                                    .Bits(ifld) = True
                                                    .wrecX(ifld) = lstBtCol.vals(iTot)
                                                End With
                                            End If
                                        End If
                                    Next
                                    ' The position is the list count taken before Add, which is
                                    ' the index the entry lands at. BAR5064 maps the key to it,
                                    ' and the merge path relies on that mapping to find the entry
                                    ' again.
                                    lstBtCol.pos = oDDvTgt.BAR5lstS.Count
                                    oDDvTgt.BAR5lstS.Add(lstBtCol)
                                    ' This Add cannot meet a duplicate key, because ContainsKey
                                    ' was False for tPc above.
                                    oDDvTgt.BAR5064.Add(tPc, lstBtCol.pos)
                                End If

                            Case TYPES_DB.DDtype.Dbl 'BtDoub
                                ' This is the same two-pass build as in the Snp case, targeting
                                ' BAR5lstD.
                                Dim lstBtCol As New BAR5typeD(lUbfld)
                                For ifld = 0 To oDDvTgt.h_FLD_UB
                                    BitArr(ifld) = (amf(ifld) AndAlso aDvals(ifld) <> 0)
                                    iTot -= BitArr(ifld)
                                Next
                                If iTot <> -1 Then
                                    lstBtCol.BitArr = BitArr
                                    ReDim lstBtCol.vals(iTot)
                                    iTot = -1
                                    For ifld = 0 To oDDvTgt.h_FLD_UB
                                        If BitArr(ifld) Then
                                            iTot += 1
                                            lstBtCol.vals(iTot) = aDvals(ifld)
                                            If DoDelta Then
                                                With GetMyBitsAndValues(oStm, oDDvTgt, tPc, Nothing)
                                                    .Bits(ifld) = True
                                                    .wrecX(ifld) = lstBtCol.vals(iTot)
                                                End With
                                            End If
                                        End If
                                    Next
                                    lstBtCol.pos = oDDvTgt.BAR5lstD.Count
                                    oDDvTgt.BAR5lstD.Add(lstBtCol)
                                    oDDvTgt.BAR5064.Add(tPc, lstBtCol.pos)
                                End If

                            Case TYPES_DB.DDtype.Int 'BtBtIntg, BtIntgr saves %
                                Dim lstBtCol As New BAR5typeI(lUbfld)
                                For ifld = 0 To oDDvTgt.h_FLD_UB
                                    BitArr(ifld) = (amf(ifld) AndAlso aDvals(ifld) <> 0)
                                    iTot -= BitArr(ifld)
                                Next
                                If iTot <> -1 Then
                                    ' Unlike the other three types, this entry keeps its bits in
                                    ' an array field rather than a BitArray, so the filled
                                    ' BitArray is copied into it here.
                                    BitArr.CopyTo(lstBtCol.bits, 0)
                                    ReDim lstBtCol.vals(iTot)
                                    iTot = -1
                                    For ifld = 0 To oDDvTgt.h_FLD_UB
                                        If BitArr(ifld) Then
                                            iTot += 1
                                            lstBtCol.vals(iTot) = aDvals(ifld)
                                            If DoDelta Then
                                                With GetMyBitsAndValues(oStm, oDDvTgt, tPc, Nothing)
                                                    .Bits(ifld) = True
                                                    .wrecX(ifld) = lstBtCol.vals(iTot)
                                                End With
                                            End If
                                        End If
                                    Next
                                    lstBtCol.pos = oDDvTgt.BAR5lstI.Count
                                    oDDvTgt.BAR5lstI.Add(lstBtCol)
                                    oDDvTgt.BAR5064.Add(tPc, lstBtCol.pos)
                                End If

                            Case TYPES_DB.DDtype.Chr 'BtCol
                                ' This is the same two-pass build as in the Snp case, targeting
                                ' BAR5lstC.
                                Dim lstBtCol As New BAR5typeC(lUbfld)
                                For ifld = 0 To oDDvTgt.h_FLD_UB
                                    BitArr(ifld) = (amf(ifld) AndAlso aDvals(ifld) <> 0)
                                    iTot -= BitArr(ifld)
                                Next
                                If iTot <> -1 Then
                                    lstBtCol.BitArr = BitArr
                                    ReDim lstBtCol.vals(iTot)
                                    iTot = -1
                                    For ifld = 0 To oDDvTgt.h_FLD_UB
                                        If BitArr(ifld) Then
                                            iTot += 1
                                            lstBtCol.vals(iTot) = aDvals(ifld)
                                            If DoDelta Then
                                                With GetMyBitsAndValues(oStm, oDDvTgt, tPc, Nothing)
                                                    .Bits(ifld) = True
                                                    .wrecX(ifld) = lstBtCol.vals(iTot)
                                                End With
                                            End If
                                        End If
                                    Next
                                    lstBtCol.pos = oDDvTgt.BAR5lstC.Count
                                    oDDvTgt.BAR5lstC.Add(lstBtCol)
                                    oDDvTgt.BAR5064.Add(tPc, lstBtCol.pos)
                                End If

                        End Select

                        ' This is needed even when no entry was created, because the merge path's
                        ' lookup of tPc in BAR5064 would then fail.
                        Continue For
                    End If

                    ' In the merge path, iTot tracks the packed index of the current set bit while
                    ' all fields are walked in order.
                    iTot = -1

                    Select Case oDDvTgt.typ    'but here, the best to have in the same order as the original!!
                        Case TYPES_DB.DDtype.Snp 'BtStruc
                            ' This is the position recorded when the entry was created. The entry
                            ' is read from the list, changed, and stored back at the same position
                            ' at the end of the case.
                            Dim lPos As Long = oDDvTgt.BAR5064(tPc)
                            Dim lstBtCol As BAR5typeS = oDDvTgt.BAR5lstS(lPos)
                            ' BitArray is a reference type, so bits set through this variable
                            ' change the entry's own array.
                            Dim BitArr As BitArray = lstBtCol.BitArr
                            For ifld = 0 To oDDvTgt.h_FLD_UB
                                If BitArr(ifld) Then
                                    ' This counts the set bits seen so far rather than using the
                                    ' vals length, because vals holds only stored fields. Counting
                                    ' this way keeps vals(iTot) paired with field ifld.
                                    iTot += 1    '!!! not .Length
                                    ' A field that is already stored is overwritten only when the
                                    ' mask selects it, even if the new value is zero. Unselected
                                    ' stored fields keep their old value but still advance iTot.
                                    If amf(ifld) Then
                                        lstBtCol.vals(iTot) = aDvals(ifld) 'need doub
                                        If DoDelta Then
                                            With GetMyBitsAndValues(oStm, oDDvTgt, tPc, Nothing)
                                                .Bits(ifld) = True
                                                .wrecX(ifld) = lstBtCol.vals(iTot)
                                            End With
                                        End If
                                    End If

                                ElseIf (amf(ifld) AndAlso aDvals(ifld) <> 0) Then
                                    ' For a new field inside an existing entry, the bit is set and
                                    ' iTot moves to the field's packed slot. ReDim Preserve to
                                    ' upper bound Length then grows vals by exactly one element.
                                    BitArr(ifld) = True : iTot += 1 : ReDim Preserve lstBtCol.vals(lstBtCol.vals.Length)
                                    ' Array.Copy shifts everything from iTot onward up one slot
                                    ' and handles the overlap. Example: bits {T,F,T} with vals
                                    ' {a,c}, and field 1 gets b: iTot becomes 1, vals grows to
                                    ' {a,c,0}, the copy gives {a,c,c}, and the next line writes
                                    ' {a,b,c}.
                                    Array.Copy(lstBtCol.vals, iTot, lstBtCol.vals, iTot + 1, lstBtCol.vals.Length - iTot - 1)
                                    lstBtCol.vals(iTot) = aDvals(ifld)
                                    If DoDelta Then
                                        With GetMyBitsAndValues(oStm, oDDvTgt, tPc, Nothing)
                                            .Bits(ifld) = True
                                            .wrecX(ifld) = lstBtCol.vals(iTot)
                                        End With
                                    End If
                                End If
                            Next
                            lstBtCol.BitArr = BitArr
                            ' Writing the entry back into its list slot makes the list hold the
                            ' grown vals together with the updated bits.
                            oDDvTgt.BAR5lstS(lPos) = lstBtCol

                        ' This is the same merge as in the Snp case, on BAR5lstD.
                        Case TYPES_DB.DDtype.Dbl 'BtDoub
                            Dim lPos As Long = oDDvTgt.BAR5064(tPc)
                            Dim lstBtCol As BAR5typeD = oDDvTgt.BAR5lstD(lPos)
                            Dim BitArr As BitArray = lstBtCol.BitArr
                            For ifld = 0 To oDDvTgt.h_FLD_UB
                                If BitArr(ifld) Then
                                    iTot += 1    '!!! not .Length
                                    If amf(ifld) Then
                                        lstBtCol.vals(iTot) = aDvals(ifld)
                                        If DoDelta Then
                                            With GetMyBitsAndValues(oStm, oDDvTgt, tPc, Nothing)
                                                .Bits(ifld) = True
                                                .wrecX(ifld) = lstBtCol.vals(iTot)
                                            End With
                                        End If
                                    End If

                                ElseIf (amf(ifld) AndAlso aDvals(ifld) <> 0) Then
                                    BitArr(ifld) = True : iTot += 1 : ReDim Preserve lstBtCol.vals(lstBtCol.vals.Length)
                                    Array.Copy(lstBtCol.vals, iTot, lstBtCol.vals, iTot + 1, lstBtCol.vals.Length - iTot - 1)
                                    lstBtCol.vals(iTot) = aDvals(ifld)
                                    If DoDelta Then
                                        With GetMyBitsAndValues(oStm, oDDvTgt, tPc, Nothing)
                                            .Bits(ifld) = True
                                            .wrecX(ifld) = lstBtCol.vals(iTot)
                                        End With
                                    End If
                                End If
                            Next
                            lstBtCol.BitArr = BitArr
                            oDDvTgt.BAR5lstD(lPos) = lstBtCol

                        Case TYPES_DB.DDtype.Int 'BtBtIntg, BtIntgr saves %
                            Dim lPos As Long = oDDvTgt.BAR5064(tPc)
                            Dim lstBtCol As BAR5typeI = oDDvTgt.BAR5lstI(lPos)
                            ' This builds a separate BitArray from the entry's bits array. Changes
                            ' made to it reach the entry only through the CopyTo after the loop.
                            Dim bits As New BitArray(lstBtCol.bits)
                            For ifld = 0 To oDDvTgt.h_FLD_UB
                                If bits(ifld) Then
                                    iTot += 1    '!!! not .Length
                                    If amf(ifld) Then
                                        lstBtCol.vals(iTot) = aDvals(ifld)
                                        If DoDelta Then
                                            With GetMyBitsAndValues(oStm, oDDvTgt, tPc, Nothing)
                                                .Bits(ifld) = True
                                                .wrecX(ifld) = lstBtCol.vals(iTot)
                                            End With
                                        End If
                                    End If

                                ElseIf (amf(ifld) AndAlso aDvals(ifld) <> 0) Then
                                    'Insert
                                    bits(ifld) = True : iTot += 1
                                    ' The growth and shift here work as in the Snp merge: one more
                                    ' slot, then the tail moves up by one.
                                    ReDim Preserve lstBtCol.vals(lstBtCol.vals.Length)
                                    Array.Copy(lstBtCol.vals, iTot, lstBtCol.vals, iTot + 1, lstBtCol.vals.Length - iTot - 1)
                                    lstBtCol.vals(iTot) = aDvals(ifld)
                                    If DoDelta Then
                                        With GetMyBitsAndValues(oStm, oDDvTgt, tPc, Nothing)
                                            .Bits(ifld) = True
                                            .wrecX(ifld) = lstBtCol.vals(iTot)
                                        End With
                                    End If
                                End If
                            Next
                            ' Without this copy back, bits set above would be lost while vals had
                            ' grown, breaking the pairing of bits to values.
                            bits.CopyTo(lstBtCol.bits, 0)
                            ' The entry, now holding the grown vals and copied bits, is stored
                            ' back at its original list position.
                            oDDvTgt.BAR5lstI(lPos) = lstBtCol

                        ' This is the same merge as in the Snp case, on BAR5lstC.
                        Case TYPES_DB.DDtype.Chr 'BtCol
                            Dim lPos As Long = oDDvTgt.BAR5064(tPc)
                            Dim lstBtCol As BAR5typeC = oDDvTgt.BAR5lstC(lPos)
                            Dim BitArr As BitArray = lstBtCol.BitArr
                            For ifld = 0 To oDDvTgt.h_FLD_UB
                                If BitArr(ifld) Then
                                    iTot += 1    '!!! not .Length
                                    If amf(ifld) Then
                                        lstBtCol.vals(iTot) = aDvals(ifld)
                                        If DoDelta Then
                                            With GetMyBitsAndValues(oStm, oDDvTgt, tPc, Nothing)
                                                .Bits(ifld) = True
                                                .wrecX(ifld) = lstBtCol.vals(iTot)
                                            End With
                                        End If
                                    End If

                                ElseIf (amf(ifld) AndAlso aDvals(ifld) <> 0) Then
                                    BitArr(ifld) = True : iTot += 1 : ReDim Preserve lstBtCol.vals(lstBtCol.vals.Length)
                                    Array.Copy(lstBtCol.vals, iTot, lstBtCol.vals, iTot + 1, lstBtCol.vals.Length - iTot - 1)
                                    lstBtCol.vals(iTot) = aDvals(ifld)
                                    If DoDelta Then
                                        With GetMyBitsAndValues(oStm, oDDvTgt, tPc, Nothing)
                                            .Bits(ifld) = True
                                            .wrecX(ifld) = lstBtCol.vals(iTot)
                                        End With
                                    End If
                                End If
                            Next
                            lstBtCol.BitArr = BitArr
                            oDDvTgt.BAR5lstC(lPos) = lstBtCol

                    End Select

                End If
            Next

        End Sub


        ''' <summary>
        ''' The save of one map outside alignment: the values of BAR5TEN(iMap0) are written into
        ''' the target cube's pages of that map.
        ''' </summary>
        Private Sub BAR5064_SavePt2(ByVal iMap0 As Short, ByVal EqConstant As Boolean, ByVal JoinOrPatternMode As Boolean)
            ' The map and both flags are forwarded unchanged, with False fixed as the second
            ' argument of TEN_SaveiMap.
            TEN_SaveiMap(iMap0, False, EqConstant, JoinOrPatternMode)
        End Sub

        Public Function TEN_Save(iMap0 As Short, Aligning As Boolean, EqConstant As Boolean, JoinOrPatternMode As Boolean) As Task
            ' The work starts at once on a task from Task.Factory.StartNew. The target lists and
            ' BAR5064 are complete only after the returned task finishes, so callers must wait on
            ' it before reading them. Any exception is carried by the task rather than thrown
            ' here.
            Return Task.Factory.StartNew(Sub()
                                             ' When Aligning is True, GT1_Save064 runs and iMap0,
                                             ' EqConstant and JoinOrPatternMode are unused.
                                             ' Otherwise, only the single map iMap0 is saved.
                                             If Aligning Then
                                                 GT1_Save064()
                                             Else
                                                 BAR5064_SavePt2(iMap0, EqConstant, JoinOrPatternMode)
                                             End If
                                         End Sub)
        End Function

    End Class


End Module
