' Stores the field values gathered per key for one target into that target's sparse record
' storage. GT1_Save is the entry point. In ten mode it may first zero the AmountAtHome variance,
' then runs TEN_Save once per map index, waiting either on each task in turn or on all of them
' together. Otherwise it picks the 128-bit or 64-bit saver by the target's engine width.
' GT1_Save128 walks the keys of BAR5128_GT1 that pass two status checks. For each one it either
' builds a new packed record (one bit per non-null field plus a dense value array) and appends it
' to the list for the target's data type, or merges the new fields into the record already indexed
' by BAR5128.
Imports BoardSharedStructures
Imports BoardSharedStructures.EngineBit
Imports BoardSharedStructures.VarianceModeEnum
Imports BoardUtilities
Imports COMMON_TYPES_NET
Imports COMMON_TYPES_D


Partial Public Module JOB_02

    Partial Public NotInheritable Class JLayClass


        ''' <summary>
        ''' The three flags are passed only to TEN_Save; the non-ten path ignores them.
        ''' </summary>
        Public Sub GT1_Save(ByVal Aligning As Boolean, ByVal EqConstant As Boolean, ByVal JoinOrPatternMode As Boolean)

            If oDDvTgt.tenMode <> 0 Then


                ' VarZerator runs once, before any TEN_Save task is created.
                If oDDvTgt.tenVarianceList.Contains(VarianceModeEnum.AmountAtHome) Then
                    oDDvTgt.BAR5TEN.VarZerator(VarianceModeEnum.AmountAtHome)
                End If

                ' The array has MAPSnr0 + 1 slots because VB array bounds are inclusive, matching
                ' the loop from 0 to MAPSnr0; e.g. MAPSnr0 = 3 gives four tasks.
                Dim tnArr As Task() = New Task(oDDvTgt.oDtb.MAPSnr0) {}
                For ten0 As Int16 = 0 To oDDvTgt.oDtb.MAPSnr0
                    tnArr(ten0) = TEN_Save(ten0, Aligning, EqConstant, JoinOrPatternMode)
                    ' With ThreadsOneByOne, each task completes before the next one is created, so
                    ' the saves run in sequence. Otherwise they all start and are awaited together
                    ' below. Either way the Sub returns only after every task has finished.
                    If ThreadsOneByOne Then
                        tnArr(ten0).Wait()
                    End If
                Next

                If ThreadsOneByOne = False Then
                    Task.WaitAll(tnArr)
                End If
            Else
                ' Any engine width other than 128-bit goes to the 64-bit saver.
                Select Case oDDvTgt.EngineBit
                    Case EngineBit.OneTwentyEight_bit
                        GT1_Save128()
                    Case Else
                        GT1_Save064()
                End Select
            End If

        End Sub

        ''' <summary>
        ''' Merges BAR5128_GT1 into the target's sparse record lists on the 128-bit key path. A
        ''' record keeps one bit per field and packs only the set fields' values in ascending field
        ''' order, so the Nth set bit (counting from 0) owns vals(N).
        ''' </summary>
        Private Sub GT1_Save128()

            Dim BAR5pos As Long

            ' Size passed to the constructor of every new record built below.
            Dim jlay_FLD_UB_bytes As Integer = oDDvTgt.h_FLD_UB_bytes
            Dim jLayVals() As Double = Nothing
            Dim L As Integer
            Dim fld0 As Int16

            Dim jLayAsBitArr As Byte()


            ' ap is computed once. When it is True, every value written into a record is also
            ' copied into the same field slot of the GetMyBitsAndValues record for that key, with
            ' that field's bit set.
            Dim ap As Boolean = oStm.oDtb.iSlave AndAlso iSlaveData.DataProvider AndAlso oDDvTgt.iBiggest AndAlso oDDvTgt.tmpLocalCube = False


            ' Each key pairs an integer, used to index JarrModListTgt, with a decimal checked by
            ' InstatH. Keys failing either check are skipped and leave the target untouched.
            For Each IC1struc As TypedPairFast(Of Integer, Decimal) In Me.BAR5128_GT1.Keys
                If InstatH(IC1struc.Second) AndAlso JarrModListTgt(IC1struc.First).InStatus Then

                    ' Only the bTgt0 slot of the key's stored value is read, and GetNaFillValsD is
                    ' applied before any field is tested against zero.
                    jLayVals = GetNaFillValsD(BAR5128_GT1(IC1struc)(CShort(bTgt0))) '2012-07-07  halt NaN insert into sparse cube from jLayVals due to SaveMagicGT796
                    ' SelJ holds one byte per field; a nonzero byte marks that field as selected
                    ' for this save.
                    jLayAsBitArr = JarrModListTgt(IC1struc.First).SelJ


                    ' A key not yet in BAR5128 gets a brand-new record; a key already present is
                    ' merged in the Else branch.
                    If oDDvTgt.BAR5128.ContainsKey(IC1struc) = False Then
                        Dim jLayIsNotNullBits As New BitArray(oDDvTgt.h_FLD_NR)

                        ' L counts set bits starting from -1, so it ends as the upper bound for
                        ' vals rather than the count.
                        L = -1
                        Select Case oDDvTgt.typ
                            Case TYPES_DB.DDtype.Snp
                                Dim bts As TYPES_DB.BAR5typeS = New TYPES_DB.BAR5typeS(jlay_FLD_UB_bytes)

                                For fld0 = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    ' A field counts as non-null only when it is both selected and
                                    ' nonzero, so zero values are never stored in a new record.
                                    jLayIsNotNullBits.Set(fld0, jLayAsBitArr(fld0) <> 0 AndAlso jLayVals(fld0) <> 0)
                                    ' VB converts True to -1, so subtracting the bit adds one per
                                    ' set field; e.g. with fields 1 and 4 set, L ends at 1 and
                                    ' ReDim vals(1) makes two slots.
                                    L -= jLayIsNotNullBits(fld0)
                                Next

                                ' If L is still -1, no field survived. No record is created and
                                ' the key stays absent from BAR5128, so a later save treats it as
                                ' new again.
                                If L = -1 Then
                                    'not valid key
                                Else
                                    bts.BitArr = jLayIsNotNullBits

                                    ' The second pass resets L and fills vals in field order, so
                                    ' vals(L) belongs to the L-th set bit. For Snp each value is
                                    ' narrowed to Single.
                                    ReDim bts.vals(L)
                                    L = -1
                                    For fld0 = 0 To CShort(oDDvTgt.h_FLD_UB)
                                        If jLayIsNotNullBits(fld0) Then
                                            L += 1
                                            bts.vals(L) = CSng(jLayVals(fld0))
                                            If ap Then
                                                Dim bv = GetMyBitsAndValues(oStm, oDDvTgt, IC1struc, Nothing)
                                                bv.Bits(fld0) = True
                                                bv.wrecX(fld0) = bts.vals(L)
                                            End If
                                        End If
                                    Next

                                    ' The record's position is the list count before the add.
                                    ' BAR5128 maps the key to that index. Each type has its own
                                    ' list, so a position only has meaning together with the
                                    ' target's type.
                                    bts.pos = oDDvTgt.BAR5lstS.Count
                                    oDDvTgt.BAR5lstS.Add(bts)
                                    oDDvTgt.BAR5128.Add(IC1struc, bts.pos)
                                End If
                            ' Built the same way as Snp, but values are kept as Double.
                            Case TYPES_DB.DDtype.Dbl
                                Dim btd As TYPES_DB.BAR5typeD = New TYPES_DB.BAR5typeD(jlay_FLD_UB_bytes)

                                For fld0 = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    jLayIsNotNullBits.Set(fld0, jLayAsBitArr(fld0) <> 0 AndAlso jLayVals(fld0) <> 0)
                                    L -= jLayIsNotNullBits(fld0)
                                Next

                                If L = -1 Then
                                    'not valid key
                                Else
                                    btd.BitArr = jLayIsNotNullBits

                                    ReDim btd.vals(L)
                                    L = -1
                                    For fld0 = 0 To CShort(oDDvTgt.h_FLD_UB)
                                        If jLayIsNotNullBits(fld0) Then
                                            L += 1
                                            btd.vals(L) = jLayVals(fld0)
                                            If ap Then
                                                Dim bv = GetMyBitsAndValues(oStm, oDDvTgt, IC1struc, Nothing)
                                                bv.Bits(fld0) = True
                                                bv.wrecX(fld0) = btd.vals(L)
                                            End If
                                        End If
                                    Next

                                    btd.pos = oDDvTgt.BAR5lstD.Count
                                    oDDvTgt.BAR5lstD.Add(btd)
                                    oDDvTgt.BAR5128.Add(IC1struc, btd.pos)
                                End If
                            ' Int records hold Int16 values via CShort, which rounds to the
                            ' nearest integer and throws on values outside the Int16 range.
                            Case TYPES_DB.DDtype.Int
                                Dim bti As TYPES_DB.BAR5typeI = New TYPES_DB.BAR5typeI(jlay_FLD_UB_bytes)

                                For fld0 = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    jLayIsNotNullBits.Set(fld0, jLayAsBitArr(fld0) <> 0 AndAlso jLayVals(fld0) <> 0)
                                    L -= jLayIsNotNullBits(fld0)
                                Next

                                If L = -1 Then
                                    'not valid key
                                Else

                                    ' Int records keep their mask in bti.bits rather than in a
                                    ' BitArray, so the mask is copied into that array.
                                    jLayIsNotNullBits.CopyTo(bti.bits, 0)
                                    ReDim bti.vals(L)
                                    L = -1
                                    For fld0 = 0 To CShort(oDDvTgt.h_FLD_UB)
                                        If jLayIsNotNullBits(fld0) Then
                                            L += 1
                                            bti.vals(L) = CShort(jLayVals(fld0))
                                            If ap Then
                                                Dim bv = GetMyBitsAndValues(oStm, oDDvTgt, IC1struc, Nothing)
                                                bv.Bits(fld0) = True
                                                bv.wrecX(fld0) = bti.vals(L)
                                            End If
                                        End If
                                    Next

                                    bti.pos = oDDvTgt.BAR5lstI.Count
                                    oDDvTgt.BAR5lstI.Add(bti)
                                    oDDvTgt.BAR5128.Add(IC1struc, bti.pos)
                                End If
                            ' Chr records are built the same way, with values assigned without an
                            ' explicit conversion.
                            Case TYPES_DB.DDtype.Chr
                                Dim btc As TYPES_DB.BAR5typeC = New TYPES_DB.BAR5typeC(jlay_FLD_UB_bytes)

                                For fld0 = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    jLayIsNotNullBits.Set(fld0, jLayAsBitArr(fld0) <> 0 AndAlso jLayVals(fld0) <> 0)
                                    L -= jLayIsNotNullBits(fld0)
                                Next

                                If L = -1 Then
                                    'not valid key
                                Else
                                    btc.BitArr = jLayIsNotNullBits

                                    ReDim btc.vals(L)
                                    L = -1
                                    For fld0 = 0 To CShort(oDDvTgt.h_FLD_UB)
                                        If jLayIsNotNullBits(fld0) Then
                                            L += 1
                                            btc.vals(L) = jLayVals(fld0)
                                            If ap Then
                                                Dim bv = GetMyBitsAndValues(oStm, oDDvTgt, IC1struc, Nothing)
                                                bv.Bits(fld0) = True
                                                bv.wrecX(fld0) = btc.vals(L)
                                            End If
                                        End If
                                    Next

                                    btc.pos = oDDvTgt.BAR5lstC.Count
                                    oDDvTgt.BAR5lstC.Add(btc)
                                    oDDvTgt.BAR5128.Add(IC1struc, btc.pos)
                                End If
                        End Select

                    Else '2012-08-29  to align: cross off the added values with the sibling fld0s also found in jLayIsNotNullBits

                        ' On the merge path L again tracks the dense index. It advances on every
                        ' field set in the stored mask, whether that field was already stored or
                        ' is inserted below.
                        L = -1
                        Select Case oDDvTgt.typ
                            Case TYPES_DB.DDtype.Snp
                                ' The record is looked up by the position BAR5128 holds for the
                                ' key. Its mask object is used directly, so bits set below change
                                ' it in place.
                                BAR5pos = oDDvTgt.BAR5128(IC1struc)
                                Dim bts As TYPES_DB.BAR5typeS = oDDvTgt.BAR5lstS(BAR5pos)
                                Dim jLayIsNotNullBits As BitArray = bts.BitArr
                                For fld0 = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If jLayIsNotNullBits(fld0) Then ' the earlier values are extended with the NULL pattern
                                        L += 1
                                        ' A field that is already stored is overwritten when
                                        ' selected, even with zero, and keeps its bit. Stored
                                        ' fields that are not selected keep their old value.
                                        If jLayAsBitArr(fld0) Then
                                            bts.vals(L) = jLayVals(fld0)
                                            If ap Then
                                                Dim bv = GetMyBitsAndValues(oStm, oDDvTgt, IC1struc, Nothing)
                                                bv.Bits(fld0) = True
                                                bv.wrecX(fld0) = bts.vals(L)
                                            End If
                                        End If
                                    ElseIf jLayAsBitArr(fld0) AndAlso jLayVals(fld0) <> 0 Then
                                        'Flytandes
                                        jLayIsNotNullBits(fld0) = True
                                        ' A selected nonzero field not yet stored is inserted at
                                        ' dense index L: vals grows by one and the tail shifts
                                        ' right. E.g. fields 0 and 2 set with vals [a, b], adding
                                        ' field 1: L becomes 1 and vals becomes [a, b, 0].
                                        ' Array.Copy moves index 1 to 2, giving [a, b, b], then
                                        ' vals(1) = new gives [a, new, b].
                                        L += 1
                                        ' ReDim Preserve with the old Length as the new upper
                                        ' bound adds exactly one slot and returns a new array,
                                        ' which is why the record is written back after the loop.
                                        ReDim Preserve bts.vals(bts.vals.Length)
                                        ' Array.Copy treats overlapping source and destination as
                                        ' if the source had been copied first, so shifting within
                                        ' one array keeps the tail intact.
                                        Array.Copy(bts.vals, L, bts.vals, L + 1, bts.vals.Length - L - 1)
                                        bts.vals(L) = jLayVals(fld0)
                                        If ap Then
                                            Dim bv = GetMyBitsAndValues(oStm, oDDvTgt, IC1struc, Nothing)
                                            bv.Bits(fld0) = True
                                            bv.wrecX(fld0) = bts.vals(L)
                                        End If
                                    End If
                                Next
                                ' The mask and the regrown vals are stored on the record. The
                                ' record is then written back to its same list slot, so the update
                                ' also holds if the record type is a value type.
                                bts.BitArr = jLayIsNotNullBits
                                oDDvTgt.BAR5lstS(BAR5pos) = bts

                            ' Same merge as Snp, for Double records.
                            Case TYPES_DB.DDtype.Dbl
                                BAR5pos = oDDvTgt.BAR5128(IC1struc)
                                Dim btd As TYPES_DB.BAR5typeD = oDDvTgt.BAR5lstD(BAR5pos)
                                Dim jLayIsNotNullBits As BitArray = btd.BitArr
                                For fld0 = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If jLayIsNotNullBits(fld0) Then ' the earlier values are extended with the NULL pattern
                                        L += 1
                                        If jLayAsBitArr(fld0) Then
                                            btd.vals(L) = jLayVals(fld0)
                                            If ap Then
                                                Dim bv = GetMyBitsAndValues(oStm, oDDvTgt, IC1struc, Nothing)
                                                bv.Bits(fld0) = True
                                                bv.wrecX(fld0) = btd.vals(L)
                                            End If
                                        End If
                                    ElseIf jLayAsBitArr(fld0) AndAlso jLayVals(fld0) <> 0 Then
                                        'Flytande
                                        jLayIsNotNullBits(fld0) = True
                                        L += 1
                                        ReDim Preserve btd.vals(btd.vals.Length)
                                        Array.Copy(btd.vals, L, btd.vals, L + 1, btd.vals.Length - L - 1)
                                        btd.vals(L) = jLayVals(fld0)
                                        If ap Then
                                            Dim bv = GetMyBitsAndValues(oStm, oDDvTgt, IC1struc, Nothing)
                                            bv.Bits(fld0) = True
                                            bv.wrecX(fld0) = btd.vals(L)
                                        End If
                                    End If
                                Next
                                ' Write-back of the Double record, needed for the same reason as
                                ' in the Snp case.
                                btd.BitArr = jLayIsNotNullBits
                                oDDvTgt.BAR5lstD(BAR5pos) = btd

                            ' Int records differ on merge only in how the mask is read and stored.
                            Case TYPES_DB.DDtype.Int
                                BAR5pos = oDDvTgt.BAR5128(IC1struc)
                                Dim bti As TYPES_DB.BAR5typeI = oDDvTgt.BAR5lstI(BAR5pos)
                                ' This BitArray is built from bti.bits, so it is separate from the
                                ' record. Bits set here reach the record only through the CopyTo
                                ' after the loop.
                                Dim jLayIsNotNullBits As New BitArray(bti.bits)
                                For fld0 = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If jLayIsNotNullBits(fld0) Then
                                        L += 1
                                        If jLayAsBitArr(fld0) Then
                                            ' Overwrites also go through CShort, with the same
                                            ' rounding and range limit as a new Int record.
                                            bti.vals(L) = CShort(jLayVals(fld0))
                                            If ap Then
                                                Dim bv = GetMyBitsAndValues(oStm, oDDvTgt, IC1struc, Nothing)
                                                bv.Bits(fld0) = True
                                                bv.wrecX(fld0) = bti.vals(L)
                                            End If
                                        End If
                                    ElseIf jLayAsBitArr(fld0) AndAlso jLayVals(fld0) <> 0 Then
                                        'Flytandes = Himlakroppar
                                        jLayIsNotNullBits(fld0) = True
                                        L += 1
                                        ' Same one-slot growth and right shift as the Snp insert,
                                        ' keeping Int16 values aligned with their bits.
                                        ReDim Preserve bti.vals(bti.vals.Length)
                                        Array.Copy(bti.vals, L, bti.vals, L + 1, bti.vals.Length - L - 1)
                                        bti.vals(L) = CShort(jLayVals(fld0))
                                        If ap Then
                                            Dim bv = GetMyBitsAndValues(oStm, oDDvTgt, IC1struc, Nothing)
                                            bv.Bits(fld0) = True
                                            bv.wrecX(fld0) = bti.vals(L)
                                        End If
                                    End If
                                Next
                                ' Copies the updated mask back over bti.bits before the record is
                                ' written to its slot.
                                jLayIsNotNullBits.CopyTo(bti.bits, 0)
                                oDDvTgt.BAR5lstI(BAR5pos) = bti

                            ' Chr merge, mirroring the Snp case.
                            Case TYPES_DB.DDtype.Chr
                                BAR5pos = oDDvTgt.BAR5128(IC1struc)
                                Dim btc As TYPES_DB.BAR5typeC = oDDvTgt.BAR5lstC(BAR5pos)
                                Dim jLayIsNotNullBits As BitArray = btc.BitArr
                                For fld0 = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If jLayIsNotNullBits(fld0) Then ' the earlier values are extended with the NULL pattern
                                        L += 1
                                        If jLayAsBitArr(fld0) Then
                                            btc.vals(L) = jLayVals(fld0)
                                            If ap Then
                                                Dim bv = GetMyBitsAndValues(oStm, oDDvTgt, IC1struc, Nothing)
                                                bv.Bits(fld0) = True
                                                bv.wrecX(fld0) = btc.vals(L)
                                            End If
                                        End If
                                    ElseIf jLayAsBitArr(fld0) AndAlso jLayVals(fld0) <> 0 Then
                                        'Flytande
                                        jLayIsNotNullBits(fld0) = True
                                        L += 1
                                        ' Same insertion as the other types: grow by one, shift
                                        ' the tail from L, then place the new value at L.
                                        ReDim Preserve btc.vals(btc.vals.Length)
                                        Array.Copy(btc.vals, L, btc.vals, L + 1, btc.vals.Length - L - 1)
                                        btc.vals(L) = jLayVals(fld0)
                                        If ap Then  ' Allowing for adding the jLayVals(fld0) to the BAR5lstC, for better-complete delta.
                                            Dim bv = GetMyBitsAndValues(oStm, oDDvTgt, IC1struc, Nothing)
                                            bv.Bits(fld0) = True
                                            bv.wrecX(fld0) = btc.vals(L)
                                        End If
                                    End If
                                Next
                                ' Write-back of the Chr record, needed for the same reason as in
                                ' the Snp case.
                                btc.BitArr = jLayIsNotNullBits
                                oDDvTgt.BAR5lstC(BAR5pos) = btc
                        End Select

                    End If
                End If
            Next

        End Sub


    End Class

End Module
