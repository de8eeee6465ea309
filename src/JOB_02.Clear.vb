' Removes the selected cells from the target cube held in oDDvTgt, keeping each record's presence
' bits, its packed value array and, when enabled, its delta record in step. Clear chooses a path
' by engine layout. DEN064 and DEN128 walk their key index in place, queue keys whose record ends
' empty, and remove those keys only after the walk. Every other layout first builds per-map module
' lists in the class fields JarrModListTgtTEN and JOBjarrTEN_LNG, then runs ClearDoTEN once per
' map. ClearDoTEN does the same per-cell work on a pool thread, also trims the value vector kept
' in BAR5TEN(iMap0), reports an overrun through OnError and removes emptied rows after its
' enumeration. Once all paths have finished, Clear counts the keys left and reinitialises the
' storage when none remain.
Partial Public Module JOB_02
    Partial Public NotInheritable Class JLayClass
        ''' <summary>
        ''' Clear's map path raises this from inside ClearDoTEN's task body, always with state
        ''' Nothing, so handlers run on that worker thread and not on the caller's. After it fires,
        ''' only the current record's scan stops, and the task goes on with the next record of the
        ''' same row.
        ''' </summary>
        Public Event OnError(ByVal ex As Exception, ByVal state As Object)

        ''' <summary>
        ''' Clears every selected cell of oDDvTgt for its engine layout and data type. It records
        ''' deltas when HereClustering holds, and reinitialises the storage once no key is left.
        ''' DEN064 and DEN128 layouts are scanned in place, and all other layouts run one task per
        ''' map.
        ''' </summary>
        Sub Clear()

            ' Deltas are recorded only when all four conditions hold: the database is a slave, the
            ' slave data's DataProvider flag is set, the cube is the biggest, and it is not a
            ' temporary local cube. The flag is computed once, then reused by every branch and
            ' passed to each map task.
            Dim HereClustering As Boolean = (oStm.oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider AndAlso oDDvTgt.iBiggest AndAlso Not oDDvTgt.tmpLocalCube)

            ' topLnr ends up holding the number of keys left after clearing. It is assigned only
            ' after the path-specific Select, from a second read of the engine bit.
            Dim topLnr As Integer
            ' The path is chosen from this local copy, while the remaining-key count at the end
            ' reads oDDvTgt.EngineBit again. Both reads must name the same layout for the count to
            ' look at the storage that was just cleared.
            Dim HereEngineBit As BoardSharedStructures.EngineBit = oDDvTgt.EngineBit
            Select Case HereEngineBit
                Case BoardSharedStructures.EngineBit.DEN064
                    ' Every data-type case below adds to this list when a record ends with no set
                    ' bits. The list is handed to BAR5removeTP064 only once the walk over tpKeys
                    ' is complete.
                    Dim tpList2Remove As New List(Of BoardUtilities.TypedPairFast(Of Integer, Double))

                    ' Count is read only once at loop start. The loop therefore relies on no key
                    ' being added or removed until the deferred removal below.
                    For ix As Integer = 0 To oDDvTgt.BAR5064.Count - 1
                        ' tpKeys(ix) gives the key at list position ix. Its First part picks the
                        ' module in JarrModListTgt and its Second part is tested by InstatH, and
                        ' both tests run before any record is read.
                        Dim tp As BoardUtilities.TypedPairFast(Of Integer, Double) = oDDvTgt.BAR5064.tpKeys(ix)
                        ' Skip keys whose second part fails InstatH, and keys whose module,
                        ' indexed by tp.First, is not selected. tp.First must be a valid index
                        ' into JarrModListTgt.
                        If Not InstatH(tp.Second) Then Continue For
                        If JarrModListTgt(tp.First).InStatus = False Then Continue For

                        ' This is the record's position in the BAR5lst list that matches
                        ' oDDvTgt.typ.
                        Dim myBar5pos As Long = oDDvTgt.BAR5064(tp)

                        ' eltrec starts at -1 so that the first set bit seen moves it to 0, the
                        ' slot of that cell's value in vals. For a record with bits 3 and 9 set,
                        ' cell 3 reads slot 0 and cell 9 reads slot 1. eltrec is reset for every
                        ' key.
                        Dim eltrec As Integer = -1
                        ' The data type decides which record list myBar5pos indexes. A typ that
                        ' matches none of the cases leaves the record untouched. Because each
                        ' queue check sits inside its own case, such a key is not queued either.
                        Select Case oDDvTgt.typ
                            Case TYPES_DB.DDtype.Snp
                                ' The record at myBar5pos holds both the BitArray and the vals
                                ' array for this key, so myBar5pos must be a valid index into
                                ' BAR5lstS.
                                Dim theSarr As TYPES_DB.BAR5typeS = oDDvTgt.BAR5lstS(myBar5pos)

                                ' BitArray is a reference type, so MyBitArr is the record's own
                                ' array. Each clear below lands on it at once, and the assignment
                                ' after the loop stores the same object back.
                                Dim MyBitArr As BitArray = theSarr.BitArr
                                ' j is a Short, so h_FLD_UB must fit in a Short. Cells 0 to
                                ' h_FLD_UB inclusive are scanned.
                                For j As Short = 0 To oDDvTgt.h_FLD_UB
                                    ' Item(j) throws ArgumentOutOfRangeException when j is not
                                    ' below the BitArray's Length. Every record's bits must
                                    ' therefore cover cells 0 to h_FLD_UB.
                                    If MyBitArr.Item(j) Then
                                        ' eltrec goes up for every set bit, selected or not, so it
                                        ' always points at cell j's slot in vals.
                                        eltrec += 1
                                        ' SelJ(j) = 1 marks cell j of this module for clearing,
                                        ' and any other value keeps the cell.
                                        If JarrModListTgt(tp.First).SelJ(j) = 1 Then
                                            ' When the last remaining value is cleared, vals is
                                            ' left as Nothing rather than as an empty array.
                                            If theSarr.vals.Length = 1 Then
                                                ' The Length test runs before anything else in this
                                                ' branch, so a record with a set and selected bit
                                                ' must have a vals array that is not Nothing.
                                                theSarr.vals = Nothing
                                            Else
                                                ' Values are packed one per set bit, in ascending j
                                                ' order, so eltrec is the slot of cell j. Shifting
                                                ' the tail left by one and shrinking the array keeps
                                                ' that packing. For example, with bits 0, 2 and 5
                                                ' set and vals [a, b, c], clearing j = 2 (eltrec 1)
                                                ' leaves [a, c].
                                                Array.Copy(theSarr.vals, eltrec + 1, theSarr.vals, eltrec, theSarr.vals.Length - eltrec - 1)
                                                ' Array.Copy handles the overlapping source and
                                                ' destination correctly, so the example above leaves
                                                ' [a, c, c] at this point. ReDim Preserve then
                                                ' builds an array one element shorter and copies it
                                                ' across, dropping the duplicate at the end. When
                                                ' eltrec is the last slot, the copy length is 0 and
                                                ' only the shrink happens.
                                                ReDim Preserve theSarr.vals(theSarr.vals.Length - 2)
                                            End If

                                            ' HereClustering was fixed before the walk, so either
                                            ' every cleared cell of every key is recorded in the
                                            ' deltas or none is.
                                            If HereClustering Then
                                                ' The delta arrays are fetched again for each
                                                ' cleared cell, keyed by tp, so a key with several
                                                ' cleared cells fetches them several times. Nothing
                                                ' is passed as the last argument on every DEN path.
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, tp, Nothing)

                                                ' Bits(j) flags cell j as changed in this key's
                                                ' delta, and setting wrecX(j) to Nothing leaves no
                                                ' value for it.
                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            ' Clearing the bit keeps the number of set bits equal
                                            ' to vals.Length. The slot arithmetic for the next set
                                            ' cell relies on that equality.
                                            MyBitArr(j) = False
                                            ' Step eltrec back because slot eltrec now holds the
                                            ' next set cell's value. In the example above, j = 5
                                            ' then gets eltrec 1 and reads c.
                                            eltrec -= 1
                                        End If
                                    End If
                                Next
                                ' After the scan, eltrec equals the number of cells still set
                                ' minus one. A value of -1 means the record is empty, so its key
                                ' is queued for removal.
                                If eltrec = -1 Then tpList2Remove.Add(tp)
                                theSarr.BitArr = MyBitArr
                                ' The record is stored back at its position so that the changed
                                ' bits and vals reach the list, even if the list element is a
                                ' structure.
                                oDDvTgt.BAR5lstS(myBar5pos) = theSarr
                            ' Dbl follows the Snp steps exactly, on BAR5lstD records, which also
                            ' hold a BitArray directly.
                            Case TYPES_DB.DDtype.Dbl
                                Dim theDarr As TYPES_DB.BAR5typeD = oDDvTgt.BAR5lstD(myBar5pos)

                                Dim MyBitArr As BitArray = theDarr.BitArr
                                ' The end value h_FLD_UB is evaluated once when the For loop
                                ' starts. Set bits above it are never examined and keep their
                                ' values.
                                For j As Short = 0 To oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then
                                        eltrec += 1
                                        ' On the DEN paths the module comes from tp.First and SelJ
                                        ' is indexed by j itself. ClearDoTEN instead derives both
                                        ' the module and the bit from j.
                                        If JarrModListTgt(tp.First).SelJ(j) = 1 Then
                                            If theDarr.vals.Length = 1 Then
                                                theDarr.vals = Nothing
                                            Else
                                                ' Array.Copy counts in elements, so the same call
                                                ' works for whatever element type vals has in each
                                                ' record type.
                                                Array.Copy(theDarr.vals, eltrec + 1, theDarr.vals, eltrec, theDarr.vals.Length - eltrec - 1)
                                                ReDim Preserve theDarr.vals(theDarr.vals.Length - 2)
                                            End If

                                            If HereClustering Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, tp, Nothing)

                                                ' Bits and wrecX must each have at least h_FLD_UB +
                                                ' 1 elements, because j can reach h_FLD_UB here.
                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr(j) = False
                                            eltrec -= 1
                                        End If
                                    End If
                                Next
                                ' A key is queued only when no set bit remains after the scan. A
                                ' record that keeps even one unselected cell stays in the index.
                                If eltrec = -1 Then tpList2Remove.Add(tp)
                                theDarr.BitArr = MyBitArr
                                ' The record goes back to the same position it was read from, so
                                ' the key's entry in BAR5064 is not changed here.
                                oDDvTgt.BAR5lstD(myBar5pos) = theDarr
                            Case TYPES_DB.DDtype.Int
                                Dim theIarr As TYPES_DB.BAR5typeI = oDDvTgt.BAR5lstI(myBar5pos)

                                ' Int, T10 and Dte records keep their bits as a raw array. A
                                ' BitArray is therefore built from a copy of it and written back
                                ' with CopyTo after the scan. Snp, Dbl and Chr records hold a
                                ' BitArray directly.
                                Dim MyBitArr As New BitArray(theIarr.bits)
                                For j As Short = 0 To oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then
                                        ' For example, take an Int record with bits 1, 4 and 6 set
                                        ' where only cell 4 is selected. Cell 1 takes slot 0. Cell
                                        ' 4 takes slot 1 and is removed, which steps eltrec back
                                        ' to 0. Cell 6 then gets slot 1 and reads the value that
                                        ' was shifted there.
                                        eltrec += 1
                                        If JarrModListTgt(tp.First).SelJ(j) = 1 Then
                                            If theIarr.vals.Length = 1 Then
                                                theIarr.vals = Nothing
                                            Else
                                                Array.Copy(theIarr.vals, eltrec + 1, theIarr.vals, eltrec, theIarr.vals.Length - eltrec - 1)
                                                ReDim Preserve theIarr.vals(theIarr.vals.Length - 2)
                                            End If

                                            If HereClustering Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, tp, Nothing)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr(j) = False
                                            eltrec -= 1
                                        End If
                                    End If
                                Next
                                If eltrec = -1 Then tpList2Remove.Add(tp)
                                ' Copy the cleared bits back into the record's raw bit array.
                                ' Without this step the clears made on the BitArray copy would be
                                ' lost.
                                MyBitArr.CopyTo(theIarr.bits, 0)
                                ' The record is stored after CopyTo, so what reaches BAR5lstI
                                ' carries both the cleared bits and the shortened vals.
                                oDDvTgt.BAR5lstI(myBar5pos) = theIarr
                            Case TYPES_DB.DDtype.Chr
                                Dim theAarr As TYPES_DB.BAR5typeC = oDDvTgt.BAR5lstC(myBar5pos)

                                Dim MyBitArr As BitArray = theAarr.BitArr
                                For j As Short = 0 To oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then
                                        eltrec += 1
                                        If JarrModListTgt(tp.First).SelJ(j) = 1 Then
                                            ' For a Chr record with a single set and selected bit,
                                            ' vals becomes Nothing, the bit is cleared, eltrec
                                            ' ends at -1 and the key is queued.
                                            If theAarr.vals.Length = 1 Then
                                                theAarr.vals = Nothing
                                            Else
                                                Array.Copy(theAarr.vals, eltrec + 1, theAarr.vals, eltrec, theAarr.vals.Length - eltrec - 1)
                                                ReDim Preserve theAarr.vals(theAarr.vals.Length - 2)
                                            End If

                                            If HereClustering Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, tp, Nothing)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr(j) = False
                                            eltrec -= 1
                                        End If
                                    End If
                                Next
                                If eltrec = -1 Then tpList2Remove.Add(tp)
                                theAarr.BitArr = MyBitArr
                                oDDvTgt.BAR5lstC(myBar5pos) = theAarr
                            Case TYPES_DB.DDtype.T10
                                Dim theTarr As TYPES_DB.BAR5typeT1 = oDDvTgt.BAR5lstT1(myBar5pos)

                                ' Like Int, T10 keeps raw bits that must be copied back after the
                                ' scan.
                                Dim MyBitArr As New BitArray(theTarr.bits)
                                ' With h_FLD_UB at 63, j runs from 0 to 63, so the BitArray built
                                ' from T10's raw bits must hold at least 64 bits.
                                For j As Short = 0 To oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then
                                        eltrec += 1
                                        If JarrModListTgt(tp.First).SelJ(j) = 1 Then
                                            If theTarr.vals.Length = 1 Then
                                                theTarr.vals = Nothing
                                            Else
                                                Array.Copy(theTarr.vals, eltrec + 1, theTarr.vals, eltrec, theTarr.vals.Length - eltrec - 1)
                                                ReDim Preserve theTarr.vals(theTarr.vals.Length - 2)
                                            End If

                                            If HereClustering Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, tp, Nothing)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr(j) = False
                                            eltrec -= 1
                                        End If
                                    End If
                                Next
                                If eltrec = -1 Then tpList2Remove.Add(tp)
                                MyBitArr.CopyTo(theTarr.bits, 0)
                                oDDvTgt.BAR5lstT1(myBar5pos) = theTarr
                            Case TYPES_DB.DDtype.Dte
                                Dim theGarr As TYPES_DB.BAR5typeG = oDDvTgt.BAR5lstG(myBar5pos)

                                ' Like Int, Dte keeps raw bits that must be copied back after the
                                ' scan.
                                Dim MyBitArr As New BitArray(theGarr.bits)
                                For j As Short = 0 To oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then
                                        eltrec += 1
                                        If JarrModListTgt(tp.First).SelJ(j) = 1 Then
                                            If theGarr.vals.Length = 1 Then
                                                theGarr.vals = Nothing
                                            Else
                                                Array.Copy(theGarr.vals, eltrec + 1, theGarr.vals, eltrec, theGarr.vals.Length - eltrec - 1)
                                                ReDim Preserve theGarr.vals(theGarr.vals.Length - 2)
                                            End If

                                            If HereClustering Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, tp, Nothing)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr(j) = False
                                            eltrec -= 1
                                        End If
                                    End If
                                Next
                                If eltrec = -1 Then tpList2Remove.Add(tp)
                                MyBitArr.CopyTo(theGarr.bits, 0)
                                oDDvTgt.BAR5lstG(myBar5pos) = theGarr
                            Case TYPES_DB.DDtype.Txt
                                Dim theTarr As TYPES_DB.BAR5typeT3 = oDDvTgt.BAR5lstT3(myBar5pos)

                                ' Like Int, T10 and Dte, Txt keeps raw bits. These are copied into
                                ' a BitArray here and written back with CopyTo after the scan.
                                Dim MyBitArr As New BitArray(theTarr.bits)
                                For j As Short = 0 To oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then
                                        ' eltrec still counts set bits here even though no vals
                                        ' array is compacted. In this case it serves only the
                                        ' emptiness check after the loop.
                                        eltrec += 1
                                        If JarrModListTgt(tp.First).SelJ(j) = 1 Then
                                            ' The archive delete runs before the delta update and
                                            ' the bit clear, and a failed delete still lets both
                                            ' of those steps happen.
                                            Try
                                                ' Text values live as entries in a .bmb archive
                                                ' whose name is nam followed by ver padded to four
                                                ' digits. For example, ver 3 adds "0003.bmb" after
                                                ' the name. The entry name is pagIdx padded to ten
                                                ' digits, a dot, and j padded to six digits, so
                                                ' pagIdx 42 with j 7 gives "0000000042.000007.obj".
                                                ' Any exception from the delete is ignored, so the
                                                ' bit is still cleared. This case touches no vals
                                                ' array, so only the archive entry and the bit
                                                ' change.
                                                BoardUtilities.DBZipper.DeleteInZip(oStm.oDtb.pathDbNam & oDDvTgt.nam & Format(oDDvTgt.ver, "0000") & ".bmb", Format(theTarr.pagIdx, "0000000000") & "." & Format(j, "000000") & ".obj")
                                            Catch ex As Exception

                                            End Try

                                            If HereClustering Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, tp, Nothing)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr(j) = False
                                            eltrec -= 1
                                        End If
                                    End If
                                Next
                                If eltrec = -1 Then tpList2Remove.Add(tp)
                                MyBitArr.CopyTo(theTarr.bits, 0)
                                oDDvTgt.BAR5lstT3(myBar5pos) = theTarr
                        End Select
                    Next

                    ' Keys are removed only after the indexed walk over tpKeys has finished,
                    ' because removing them during the walk would shift positions under it.
                    If tpList2Remove.Count > 0 Then
                        ' The Try covers every removal. If one removal throws, the later queued
                        ' keys are not removed and the reset still runs. The exception then leaves
                        ' Clear before the remaining-key count and the reinitialisation.
                        Try
                            For Each tp2Remove As BoardUtilities.TypedPairFast(Of Integer, Double) In tpList2Remove
                                ' Queued keys are removed through oStm one at a time, in the order
                                ' in which their records were found empty, with False as the last
                                ' argument each time.
                                oDDvTgt.BAR5removeTP064(oStm, tp2Remove, False)
                            Next
                        Finally
                            ' The Finally block makes the key list reset run even if a removal
                            ' throws part way through.
                            oDDvTgt.BAR5064.tpKeysReset()
                        End Try
                    End If
                ' The same steps as DEN064, with Decimal as the second part of each key and
                ' BAR5128 as the key index.
                Case BoardSharedStructures.EngineBit.DEN128
                    ' The list holds Decimal-keyed pairs, so its entries can be passed straight to
                    ' BAR5removeTP128 below.
                    Dim tpList2Remove As New List(Of BoardUtilities.TypedPairFast(Of Integer, Decimal))

                    ' As in DEN064, Count is read once. The walk therefore depends on BAR5128's
                    ' key list staying fixed until the removals at the end.
                    For ix As Integer = 0 To oDDvTgt.BAR5128.Count - 1
                        Dim tp As BoardUtilities.TypedPairFast(Of Integer, Decimal) = oDDvTgt.BAR5128.tpKeys(ix)
                        ' InstatH is applied to the Decimal second part here. The module check
                        ' that follows still needs tp.First to be a valid index into
                        ' JarrModListTgt.
                        If Not InstatH(tp.Second) Then Continue For
                        If JarrModListTgt(tp.First).InStatus = False Then Continue For

                        ' BAR5128(tp) gives the key's record position in whichever BAR5lst list
                        ' matches typ.
                        Dim myBar5pos As Long = oDDvTgt.BAR5128(tp)

                        ' eltrec restarts at -1 for each key, so slot numbers never carry over
                        ' from one record to the next.
                        Dim eltrec As Integer = -1
                        Select Case oDDvTgt.typ
                            Case TYPES_DB.DDtype.Snp
                                ' Snp records are read, scanned and stored back exactly as in the
                                ' DEN064 Snp case.
                                Dim theSarr As TYPES_DB.BAR5typeS = oDDvTgt.BAR5lstS(myBar5pos)

                                Dim MyBitArr As BitArray = theSarr.BitArr
                                For j As Short = 0 To oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then
                                        eltrec += 1
                                        If JarrModListTgt(tp.First).SelJ(j) = 1 Then
                                            If theSarr.vals.Length = 1 Then
                                                theSarr.vals = Nothing
                                            Else
                                                ' For vals [p, q] with the cleared cell at slot 0,
                                                ' the copy moves q into slot 0 and the shrink leaves
                                                ' [q].
                                                Array.Copy(theSarr.vals, eltrec + 1, theSarr.vals, eltrec, theSarr.vals.Length - eltrec - 1)
                                                ReDim Preserve theSarr.vals(theSarr.vals.Length - 2)
                                            End If

                                            If HereClustering Then
                                                ' Nothing as the last argument matches the DEN064
                                                ' calls. Only ClearDoTEN uses the overload keyed by
                                                ' map, row and record position.
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, tp, Nothing)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr(j) = False
                                            eltrec -= 1
                                        End If
                                    End If
                                Next
                                If eltrec = -1 Then tpList2Remove.Add(tp)
                                theSarr.BitArr = MyBitArr
                                oDDvTgt.BAR5lstS(myBar5pos) = theSarr
                            Case TYPES_DB.DDtype.Dbl
                                Dim theDarr As TYPES_DB.BAR5typeD = oDDvTgt.BAR5lstD(myBar5pos)

                                Dim MyBitArr As BitArray = theDarr.BitArr
                                For j As Short = 0 To oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then
                                        eltrec += 1
                                        If JarrModListTgt(tp.First).SelJ(j) = 1 Then
                                            If theDarr.vals.Length = 1 Then
                                                theDarr.vals = Nothing
                                            Else
                                                Array.Copy(theDarr.vals, eltrec + 1, theDarr.vals, eltrec, theDarr.vals.Length - eltrec - 1)
                                                ReDim Preserve theDarr.vals(theDarr.vals.Length - 2)
                                            End If

                                            If HereClustering Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, tp, Nothing)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr(j) = False
                                            eltrec -= 1
                                        End If
                                    End If
                                Next
                                ' The record is still written back below even when its key has
                                ' just been queued.
                                If eltrec = -1 Then tpList2Remove.Add(tp)
                                theDarr.BitArr = MyBitArr
                                oDDvTgt.BAR5lstD(myBar5pos) = theDarr
                            Case TYPES_DB.DDtype.Int
                                Dim theIarr As TYPES_DB.BAR5typeI = oDDvTgt.BAR5lstI(myBar5pos)

                                Dim MyBitArr As New BitArray(theIarr.bits)
                                For j As Short = 0 To oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then
                                        eltrec += 1
                                        If JarrModListTgt(tp.First).SelJ(j) = 1 Then
                                            If theIarr.vals.Length = 1 Then
                                                theIarr.vals = Nothing
                                            Else
                                                Array.Copy(theIarr.vals, eltrec + 1, theIarr.vals, eltrec, theIarr.vals.Length - eltrec - 1)
                                                ReDim Preserve theIarr.vals(theIarr.vals.Length - 2)
                                            End If

                                            If HereClustering Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, tp, Nothing)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr(j) = False
                                            eltrec -= 1
                                        End If
                                    End If
                                Next
                                If eltrec = -1 Then tpList2Remove.Add(tp)
                                MyBitArr.CopyTo(theIarr.bits, 0)
                                oDDvTgt.BAR5lstI(myBar5pos) = theIarr
                            Case TYPES_DB.DDtype.Chr
                                Dim theAarr As TYPES_DB.BAR5typeC = oDDvTgt.BAR5lstC(myBar5pos)

                                Dim MyBitArr As BitArray = theAarr.BitArr
                                For j As Short = 0 To oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then
                                        eltrec += 1
                                        If JarrModListTgt(tp.First).SelJ(j) = 1 Then
                                            If theAarr.vals.Length = 1 Then
                                                theAarr.vals = Nothing
                                            Else
                                                Array.Copy(theAarr.vals, eltrec + 1, theAarr.vals, eltrec, theAarr.vals.Length - eltrec - 1)
                                                ReDim Preserve theAarr.vals(theAarr.vals.Length - 2)
                                            End If

                                            If HereClustering Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, tp, Nothing)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr(j) = False
                                            eltrec -= 1
                                        End If
                                    End If
                                Next
                                If eltrec = -1 Then tpList2Remove.Add(tp)
                                theAarr.BitArr = MyBitArr
                                oDDvTgt.BAR5lstC(myBar5pos) = theAarr
                            Case TYPES_DB.DDtype.T10
                                Dim theTarr As TYPES_DB.BAR5typeT1 = oDDvTgt.BAR5lstT1(myBar5pos)

                                Dim MyBitArr As New BitArray(theTarr.bits)
                                For j As Short = 0 To oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then
                                        eltrec += 1
                                        If JarrModListTgt(tp.First).SelJ(j) = 1 Then
                                            If theTarr.vals.Length = 1 Then
                                                theTarr.vals = Nothing
                                            Else
                                                Array.Copy(theTarr.vals, eltrec + 1, theTarr.vals, eltrec, theTarr.vals.Length - eltrec - 1)
                                                ReDim Preserve theTarr.vals(theTarr.vals.Length - 2)
                                            End If

                                            If HereClustering Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, tp, Nothing)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr(j) = False
                                            eltrec -= 1
                                        End If
                                    End If
                                Next
                                If eltrec = -1 Then tpList2Remove.Add(tp)
                                MyBitArr.CopyTo(theTarr.bits, 0)
                                oDDvTgt.BAR5lstT1(myBar5pos) = theTarr
                            Case TYPES_DB.DDtype.Dte
                                Dim theGarr As TYPES_DB.BAR5typeG = oDDvTgt.BAR5lstG(myBar5pos)

                                Dim MyBitArr As New BitArray(theGarr.bits)
                                For j As Short = 0 To oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then
                                        eltrec += 1
                                        If JarrModListTgt(tp.First).SelJ(j) = 1 Then
                                            If theGarr.vals.Length = 1 Then
                                                theGarr.vals = Nothing
                                            Else
                                                Array.Copy(theGarr.vals, eltrec + 1, theGarr.vals, eltrec, theGarr.vals.Length - eltrec - 1)
                                                ReDim Preserve theGarr.vals(theGarr.vals.Length - 2)
                                            End If

                                            If HereClustering Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, tp, Nothing)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr(j) = False
                                            eltrec -= 1
                                        End If
                                    End If
                                Next
                                If eltrec = -1 Then tpList2Remove.Add(tp)
                                MyBitArr.CopyTo(theGarr.bits, 0)
                                oDDvTgt.BAR5lstG(myBar5pos) = theGarr
                            Case TYPES_DB.DDtype.Txt
                                Dim theTarr As TYPES_DB.BAR5typeT3 = oDDvTgt.BAR5lstT3(myBar5pos)

                                Dim MyBitArr As New BitArray(theTarr.bits)
                                For j As Short = 0 To oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then
                                        eltrec += 1
                                        If JarrModListTgt(tp.First).SelJ(j) = 1 Then
                                            Try
                                                ' The archive entry is named the same way as in the
                                                ' DEN064 text case, and delete failures are ignored
                                                ' as there.
                                                BoardUtilities.DBZipper.DeleteInZip(oStm.oDtb.pathDbNam & oDDvTgt.nam & Format(oDDvTgt.ver, "0000") & ".bmb", Format(theTarr.pagIdx, "0000000000") & "." & Format(j, "000000") & ".obj")
                                            Catch ex As Exception

                                            End Try

                                            If HereClustering Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, tp, Nothing)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            ' As in the other cases, the bit is cleared even if
                                            ' DeleteInZip failed, so a later scan will not try
                                            ' that archive entry again.
                                            MyBitArr(j) = False
                                            eltrec -= 1
                                        End If
                                    End If
                                Next
                                If eltrec = -1 Then tpList2Remove.Add(tp)
                                MyBitArr.CopyTo(theTarr.bits, 0)
                                oDDvTgt.BAR5lstT3(myBar5pos) = theTarr
                        End Select
                    Next

                    ' When no key has emptied, neither the removals nor tpKeysReset run for
                    ' BAR5128.
                    If tpList2Remove.Count > 0 Then
                        Try
                            For Each tp2Remove As BoardUtilities.TypedPairFast(Of Integer, Decimal) In tpList2Remove
                                oDDvTgt.BAR5removeTP128(oStm, tp2Remove, False)
                            Next
                        Finally
                            oDDvTgt.BAR5128.tpKeysReset()
                        End Try
                    End If
                ' Every other engine bit takes the TEN path. Per-map module lists are built here,
                ' then each map is cleared in its own task.
                Case Else
                    ' ReDim discards the lists from any earlier call. Both arrays get MAPSnr0 + 1
                    ' slots, one per map.
                    ReDim JarrModListTgtTEN(oStm.oDtb.MAPSnr0)
                    ReDim JOBjarrTEN_LNG(oStm.oDtb.MAPSnr0)
                    ' This loop is bounded by oDDvTgt.BAR5TEN.MAPSnr0 and the task loop by
                    ' oDDvTgt.oDtb.MAPSnr0. Neither may exceed oStm.oDtb.MAPSnr0, which sized the
                    ' two arrays just above.
                    For iMap0 As Short = 0 To oDDvTgt.BAR5TEN.MAPSnr0
                        ' Each map gets a new list, so modules from an earlier call or from
                        ' another map never mix.
                        JarrModListTgtTEN(iMap0) = New List(Of JOB_02.JarrModType)
                        ' Only the four TEN engine bits fill JOBjarrTEN_LNG(iMap0), and any other
                        ' value leaves that slot Nothing.
                        Select Case oCnjTgt.EngineBit
                            Case BoardSharedStructures.EngineBit.TEN012
                                ' Each TEN width reads Arr5 from its own per-map collection of
                                ' oCnjTgt. The width is taken from oCnjTgt.EngineBit, not from
                                ' oDDvTgt's engine bit.
                                JOBjarrTEN_LNG(iMap0) = oCnjTgt.JAR5T1Ds(iMap0).Arr5
                            Case BoardSharedStructures.EngineBit.TEN016
                                JOBjarrTEN_LNG(iMap0) = oCnjTgt.JAR5T2Ds(iMap0).Arr5
                            Case BoardSharedStructures.EngineBit.TEN032
                                JOBjarrTEN_LNG(iMap0) = oCnjTgt.JAR5T3Ds(iMap0).Arr5
                            Case BoardSharedStructures.EngineBit.TEN064
                                JOBjarrTEN_LNG(iMap0) = oCnjTgt.JAR5T4Ds(iMap0).Arr5
                        End Select
                        ' After the loop ends, nrcnj holds only the last map's value.
                        nrcnj = oCnjTgt.IdxMaxRounded(iMap0)

                        ' This is the number of modules for this map minus one. "/" is floating
                        ' division, and assigning to an Integer rounds to the nearest even number.
                        ' For example, IdxMaxRounded 255 with h_FLD_NR 64 gives 256 / 64 - 1 = 3,
                        ' meaning modules 0 to 3. IdxMaxRounded 287 gives 4.5, which rounds to 4
                        ' before the subtraction, also leaving 3.
                        JarrModNr = (oCnjTgt.IdxMaxRounded(iMap0) + 1) / oDDvTgt.h_FLD_NR - 1

                        ' When the whole expression rounds below 0, no module is added for the
                        ' map. For example, IdxMaxRounded 15 with h_FLD_NR 64 gives (15 + 1) / 64
                        ' - 1 = -0.75, which rounds to -1, so the loop body never runs and the
                        ' map's list stays empty.
                        For j2 As Integer = 0 To JarrModNr
                            ' Each module is constructed with h_FLD_UB, the same bound that
                            ' ClearDoTEN scans j up to.
                            Dim lMod As New JOB_02.JarrModType(oDDvTgt.h_FLD_UB)
                            ' This is the cell offset of module j2 within the map. For example, j2
                            ' = 2 with h_FLD_NR = 64 gives 128.
                            Sparini = j2 * oDDvTgt.h_FLD_NR

                            ' InstatJTEN receives lMod, oDDvTgt, oCnjTgt, nrjTgt, dmkTgt and
                            ' DDeTgt. Sparini is not an argument; it is the class-level value
                            ' assigned just above.
                            InstatJTEN(iMap0, lMod, oDDvTgt, oCnjTgt, nrjTgt, dmkTgt, DDeTgt)

                            ' The list position equals j2, which is the module number ClearDoTEN
                            ' computes from (j + MAPSx) \ h_FLD_NR. Modules must therefore be
                            ' added in this ascending order with no gaps.
                            JarrModListTgtTEN(iMap0).Add(lMod)
                        Next
                    Next
                    ' Tasks start only after every map's module list exists, because each task
                    ' indexes JarrModListTgtTEN(iMap0).
                    Dim taskList(oDDvTgt.oDtb.MAPSnr0) As Task

                    For iMap0 As Short = 0 To oDDvTgt.oDtb.MAPSnr0

                        ' Each task is stored before the optional Wait, so taskList is complete
                        ' when WaitAll receives it.
                        taskList(iMap0) = ClearDoTEN(iMap0, HereClustering)

                        ' With ThreadsOneByOne set, each map finishes before the next one starts.
                        ' Otherwise all maps run at once and are awaited together below.
                        If ThreadsOneByOne Then taskList(iMap0).Wait()
                    Next

                    ' ThreadsOneByOne is read again here. If it changed from False to True during
                    ' the loop, the tasks started in parallel would not be awaited before the
                    ' count.
                    If ThreadsOneByOne = False Then
                        ' Clear continues only after every map task has ended. A failure in any
                        ' task surfaces here, or at Wait above, as an AggregateException.
                        Task.WaitAll(taskList)
                    End If
            End Select

            ' Reset to zero because the TEN case below adds up per-map counts.
            topLnr = 0

            ' The count switches on oDDvTgt.EngineBit again. For the map layouts it sums the
            ' tenDICS counts across maps 0 to oStm.oDtb.MAPSnr0.
            Select Case oDDvTgt.EngineBit
                Case BoardSharedStructures.EngineBit.DEN064
                    ' For DEN064 the remaining count is the size of BAR5064 after the queued
                    ' removals have run.
                    topLnr = oDDvTgt.BAR5064.Count
                Case BoardSharedStructures.EngineBit.DEN128
                    topLnr = oDDvTgt.BAR5128.Count
                Case Else
                    For iMap0 As Short = 0 To oStm.oDtb.MAPSnr0
                        ' The sum reads oDDvTgt.BAR5TEN.tenDICS after every task has removed its
                        ' emptied rows. For example, counts 0, 2 and 0 in three maps give topLnr
                        ' 2, so the storage is kept.
                        topLnr += oDDvTgt.BAR5TEN.tenDICS(iMap0).Count
                    Next
            End Select

            ' When no key remains in any map, the storage is reinitialised.
            If topLnr <= 0 Then
                ' This is reached only after the DEN removals, or after every map task has been
                ' waited on, so no task started here is still running. With topLnr at 0 the call
                ' reinitialises the storage with fixed arguments.
                oDDvTgt.InitializeBAR5(oStm, True, True, False, False, -1, False)
            End If

        End Sub

        ''' <summary>
        ''' Runs the clear for one map on a pool thread. It reads the class field BAR5TEN(iMap0),
        ''' not oDDvTgt.BAR5TEN, and needs JarrModListTgtTEN(iMap0) to be built first. StartNew
        ''' starts the task at once, and its exceptions reach the caller only through Wait or
        ''' WaitAll.
        ''' </summary>
        Public Function ClearDoTEN(iMap0 As Short, HereBitsAndValuesUse As Boolean) As Task
            ' StartNew queues the lambda on the default scheduler. The lambda captures the
            ' parameters iMap0 and HereBitsAndValuesUse, so each returned task keeps the map
            ' number it was started with even as Clear's loop variable moves on.
            Return Task.Factory.StartNew(
            Sub()
                ' Holds the outer keys of rows that emptied, in the order they were found.
                ' HereJdxList holds each row's value list at the same index.
                Dim HereIdx As New List(Of UInt32())
                Dim HereJdxList As New List(Of List(Of Double()))

                HereIdx.Clear()
                HereJdxList.Clear()
                ' In BAR5TEN(iMap0), the inner key is the record position in the BAR5lst lists.
                ' The last array in its list holds one value per set bit, kept in step with vals.
                For Each lv1IDX As UInt32() In BAR5TEN(iMap0).Keys
                    Dim tmpDic2 As Dictionary(Of Integer, List(Of Double())) = BAR5TEN(iMap0).Item(lv1IDX)
                    ' Every record under the row is scanned unless an earlier record in the same
                    ' row ends empty, which cuts the row short at Exit For below.
                    For Each tmpArr1 As Integer In tmpDic2.Keys
                        ' tmpList1 is the list object stored in the dictionary, so replacing its
                        ' last element below changes what BAR5TEN(iMap0) holds.
                        Dim tmpList1 As List(Of Double()) = tmpDic2.Item(tmpArr1)
                        ' eltrec restarts at -1 for each record. It indexes both vals and the
                        ' value vector, whose slots must line up one for one.
                        Dim eltrec As Integer = -1
                        ' A typ that matches no case leaves eltrec at -1. Because the emptiness
                        ' check sits after End Select, such a record is queued for removal.
                        Select Case oDDvTgt.typ
                            Case TYPES_DB.DDtype.Snp
                                ' tmpArr1, the inner key, is used directly as the index into
                                ' BAR5lstS.
                                Dim theSarr As TYPES_DB.BAR5typeS = oDDvTgt.BAR5lstS(tmpArr1)

                                Dim MyBitArr As BitArray = theSarr.BitArr
                                ' j is a Short that is advanced by hand at the end of each pass,
                                ' so Exit While stops the scan with j at the overrun cell.
                                Dim j As Short = 0
                                ' Unlike a For loop's end value, this bound is read from oDDvTgt
                                ' again on every pass of the While.
                                While j <= oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then

                                        eltrec += 1
                                        ' This guards against a value array shorter than the
                                        ' number of set bits. OnError is raised on this worker
                                        ' thread, and the scan of this record stops, leaving later
                                        ' bits untouched.
                                        If eltrec > tmpList1.Last.Count() - 1 Then
                                            RaiseEvent OnError(New Exception("Attempt to read beyond vector array "), Nothing)
                                            ' After Exit While, eltrec is at least 0, so a record
                                            ' that hits this guard is never queued for removal.
                                            ' The bits and vals changed before the overrun are
                                            ' still written back after the loop.
                                            Exit While
                                        End If
                                        ' MAPSx shifts j to pick the module, while the bit within
                                        ' that module is j Mod h_FLD_NR. For example, MAPSx 128,
                                        ' h_FLD_NR 64 and j 70 select module 198 \ 64 = 3 and bit
                                        ' 6.
                                        If JarrModListTgtTEN(iMap0)((j + oDDvTgt.MAPSbyte(iMap0).MAPSx) \ oDDvTgt.h_FLD_NR).SelJ(j Mod oDDvTgt.h_FLD_NR) = 1 Then
                                            Dim tmpval1 As Double = tmpList1.Last()(eltrec)
                                            ' Drop element eltrec while keeping order, so the
                                            ' value array stays in step with the compacted vals.
                                            ' For example, [x, y, z] with eltrec 1 becomes [x, z].
                                            tmpList1(tmpList1.Count - 1) = tmpList1.Last.Where(Function(vv, kk) kk <> eltrec).ToArray()
                                            ' vals is compacted at the same slot as the value
                                            ' vector that was just trimmed, so both keep one
                                            ' element per remaining set bit.
                                            If theSarr.vals.Length = 1 Then
                                                theSarr.vals = Nothing
                                            Else
                                                Array.Copy(theSarr.vals, eltrec + 1, theSarr.vals, eltrec, theSarr.vals.Length - eltrec - 1)
                                                ' For vals [u, v, w] with eltrec 2, the copy length
                                                ' is 0 and the shrink alone leaves [u, v].
                                                ReDim Preserve theSarr.vals(theSarr.vals.Length - 2)
                                            End If

                                            ' HereBitsAndValuesUse carries Clear's HereClustering
                                            ' value into the task.
                                            If HereBitsAndValuesUse Then
                                                ' The delta arrays are looked up by map, row key and
                                                ' record position instead of by a DEN key pair.
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, iMap0, lv1IDX, tmpArr1)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            ' The bit is cleared after the vals shift and the
                                            ' delta update, and eltrec is then stepped back for
                                            ' the next set cell.
                                            MyBitArr.Set(j, False)
                                            eltrec -= 1
                                        End If
                                    End If
                                    ' j advances on every pass, whether cell j was unset, kept or
                                    ' cleared.
                                    j += 1
                                End While

                                theSarr.BitArr = MyBitArr
                                oDDvTgt.BAR5lstS(tmpArr1) = theSarr
                            ' Dbl repeats the Snp steps on BAR5lstD, trimming the value vector
                            ' before it compacts vals.
                            Case TYPES_DB.DDtype.Dbl
                                Dim theDarr As TYPES_DB.BAR5typeD = oDDvTgt.BAR5lstD(tmpArr1)

                                Dim MyBitArr As BitArray = theDarr.BitArr
                                Dim j As Short = 0
                                While j <= oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then

                                        eltrec += 1
                                        ' The guard compares against the current length of the
                                        ' value vector. That length drops by one after each
                                        ' cleared cell, while eltrec is stepped back by the same
                                        ' amount.
                                        If eltrec > tmpList1.Last.Count() - 1 Then
                                            RaiseEvent OnError(New Exception("Attempt to read beyond vector array "), Nothing)
                                            Exit While
                                        End If
                                        ' For example, MAPSx 0, h_FLD_NR 64 and j 130 pick module
                                        ' 2 and bit 2. This map's module list must hold that many
                                        ' entries, or the index throws inside the task.
                                        If JarrModListTgtTEN(iMap0)((j + oDDvTgt.MAPSbyte(iMap0).MAPSx) \ oDDvTgt.h_FLD_NR).SelJ(j Mod oDDvTgt.h_FLD_NR) = 1 Then
                                            Dim tmpval1 As Double = tmpList1.Last()(eltrec)
                                            ' Where with an index predicate builds a new array
                                            ' each time, so every cleared cell costs one full pass
                                            ' over the value vector.
                                            tmpList1(tmpList1.Count - 1) = tmpList1.Last.Where(Function(vv, kk) kk <> eltrec).ToArray()
                                            If theDarr.vals.Length = 1 Then
                                                theDarr.vals = Nothing
                                            Else
                                                Array.Copy(theDarr.vals, eltrec + 1, theDarr.vals, eltrec, theDarr.vals.Length - eltrec - 1)
                                                ReDim Preserve theDarr.vals(theDarr.vals.Length - 2)
                                            End If

                                            If HereBitsAndValuesUse Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, iMap0, lv1IDX, tmpArr1)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr.Set(j, False)
                                            eltrec -= 1
                                        End If
                                    End If
                                    j += 1
                                End While

                                theDarr.BitArr = MyBitArr
                                oDDvTgt.BAR5lstD(tmpArr1) = theDarr
                            ' Int builds its BitArray from the raw bits and copies it back at the
                            ' end, as on Clear's DEN paths.
                            Case TYPES_DB.DDtype.Int
                                Dim theIarr As TYPES_DB.BAR5typeI = oDDvTgt.BAR5lstI(tmpArr1)

                                Dim MyBitArr As New BitArray(theIarr.bits)
                                Dim j As Short = 0
                                While j <= oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then

                                        eltrec += 1
                                        If eltrec > tmpList1.Last.Count() - 1 Then
                                            RaiseEvent OnError(New Exception("Attempt to read beyond vector array "), Nothing)
                                            Exit While
                                        End If
                                        If JarrModListTgtTEN(iMap0)((j + oDDvTgt.MAPSbyte(iMap0).MAPSx) \ oDDvTgt.h_FLD_NR).SelJ(j Mod oDDvTgt.h_FLD_NR) = 1 Then
                                            Dim tmpval1 As Double = tmpList1.Last()(eltrec)
                                            tmpList1(tmpList1.Count - 1) = tmpList1.Last.Where(Function(vv, kk) kk <> eltrec).ToArray()
                                            If theIarr.vals.Length = 1 Then
                                                theIarr.vals = Nothing
                                            Else
                                                Array.Copy(theIarr.vals, eltrec + 1, theIarr.vals, eltrec, theIarr.vals.Length - eltrec - 1)
                                                ReDim Preserve theIarr.vals(theIarr.vals.Length - 2)
                                            End If

                                            If HereBitsAndValuesUse Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, iMap0, lv1IDX, tmpArr1)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr.Set(j, False)
                                            eltrec -= 1
                                        End If
                                    End If
                                    j += 1
                                End While

                                ' CopyTo runs before the record is stored, so the stored copy
                                ' carries the cleared bits.
                                MyBitArr.CopyTo(theIarr.bits, 0)
                                oDDvTgt.BAR5lstI(tmpArr1) = theIarr
                            Case TYPES_DB.DDtype.Chr
                                Dim theAarr As TYPES_DB.BAR5typeC = oDDvTgt.BAR5lstC(tmpArr1)

                                Dim MyBitArr As BitArray = theAarr.BitArr
                                Dim j As Short = 0
                                While j <= oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then

                                        eltrec += 1
                                        If eltrec > tmpList1.Last.Count() - 1 Then
                                            RaiseEvent OnError(New Exception("Attempt to read beyond vector array "), Nothing)
                                            Exit While
                                        End If
                                        ' With MAPSx 64 and h_FLD_NR 64, j 10 selects module 1 and
                                        ' bit 10.
                                        If JarrModListTgtTEN(iMap0)((j + oDDvTgt.MAPSbyte(iMap0).MAPSx) \ oDDvTgt.h_FLD_NR).SelJ(j Mod oDDvTgt.h_FLD_NR) = 1 Then
                                            Dim tmpval1 As Double = tmpList1.Last()(eltrec)
                                            tmpList1(tmpList1.Count - 1) = tmpList1.Last.Where(Function(vv, kk) kk <> eltrec).ToArray()
                                            If theAarr.vals.Length = 1 Then
                                                theAarr.vals = Nothing
                                            Else
                                                Array.Copy(theAarr.vals, eltrec + 1, theAarr.vals, eltrec, theAarr.vals.Length - eltrec - 1)
                                                ReDim Preserve theAarr.vals(theAarr.vals.Length - 2)
                                            End If

                                            If HereBitsAndValuesUse Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, iMap0, lv1IDX, tmpArr1)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr.Set(j, False)
                                            eltrec -= 1
                                        End If
                                    End If
                                    j += 1
                                End While

                                theAarr.BitArr = MyBitArr
                                oDDvTgt.BAR5lstC(tmpArr1) = theAarr
                            Case TYPES_DB.DDtype.T10
                                Dim theTarr As TYPES_DB.BAR5typeT1 = oDDvTgt.BAR5lstT1(tmpArr1)

                                Dim MyBitArr As New BitArray(theTarr.bits)
                                Dim j As Short = 0
                                While j <= oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then

                                        eltrec += 1
                                        If eltrec > tmpList1.Last.Count() - 1 Then
                                            RaiseEvent OnError(New Exception("Attempt to read beyond vector array "), Nothing)
                                            Exit While
                                        End If
                                        If JarrModListTgtTEN(iMap0)((j + oDDvTgt.MAPSbyte(iMap0).MAPSx) \ oDDvTgt.h_FLD_NR).SelJ(j Mod oDDvTgt.h_FLD_NR) = 1 Then
                                            Dim tmpval1 As Double = tmpList1.Last()(eltrec)
                                            tmpList1(tmpList1.Count - 1) = tmpList1.Last.Where(Function(vv, kk) kk <> eltrec).ToArray()
                                            If theTarr.vals.Length = 1 Then
                                                theTarr.vals = Nothing
                                            Else
                                                Array.Copy(theTarr.vals, eltrec + 1, theTarr.vals, eltrec, theTarr.vals.Length - eltrec - 1)
                                                ReDim Preserve theTarr.vals(theTarr.vals.Length - 2)
                                            End If

                                            If HereBitsAndValuesUse Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, iMap0, lv1IDX, tmpArr1)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr.Set(j, False)
                                            eltrec -= 1
                                        End If
                                    End If
                                    j += 1
                                End While

                                MyBitArr.CopyTo(theTarr.bits, 0)
                                oDDvTgt.BAR5lstT1(tmpArr1) = theTarr
                            Case TYPES_DB.DDtype.Dte
                                Dim theGarr As TYPES_DB.BAR5typeG = oDDvTgt.BAR5lstG(tmpArr1)

                                Dim MyBitArr As New BitArray(theGarr.bits)
                                Dim j As Short = 0
                                While j <= oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then

                                        eltrec += 1
                                        If eltrec > tmpList1.Last.Count() - 1 Then
                                            RaiseEvent OnError(New Exception("Attempt to read beyond vector array "), Nothing)
                                            Exit While
                                        End If
                                        If JarrModListTgtTEN(iMap0)((j + oDDvTgt.MAPSbyte(iMap0).MAPSx) \ oDDvTgt.h_FLD_NR).SelJ(j Mod oDDvTgt.h_FLD_NR) = 1 Then
                                            Dim tmpval1 As Double = tmpList1.Last()(eltrec)
                                            tmpList1(tmpList1.Count - 1) = tmpList1.Last.Where(Function(vv, kk) kk <> eltrec).ToArray()
                                            If theGarr.vals.Length = 1 Then
                                                theGarr.vals = Nothing
                                            Else
                                                Array.Copy(theGarr.vals, eltrec + 1, theGarr.vals, eltrec, theGarr.vals.Length - eltrec - 1)
                                                ReDim Preserve theGarr.vals(theGarr.vals.Length - 2)
                                            End If

                                            If HereBitsAndValuesUse Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, iMap0, lv1IDX, tmpArr1)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr.Set(j, False)
                                            eltrec -= 1
                                        End If
                                    End If
                                    j += 1
                                End While

                                MyBitArr.CopyTo(theGarr.bits, 0)
                                oDDvTgt.BAR5lstG(tmpArr1) = theGarr
                            ' Txt here trims the value vector like the other types, but it leaves
                            ' vals untouched and deletes the archive entry instead.
                            Case TYPES_DB.DDtype.Txt
                                Dim theTarr As TYPES_DB.BAR5typeT3 = oDDvTgt.BAR5lstT3(tmpArr1)

                                Dim MyBitArr As New BitArray(theTarr.bits)
                                Dim j As Short = 0
                                While j <= oDDvTgt.h_FLD_UB
                                    If MyBitArr.Item(j) Then

                                        eltrec += 1
                                        ' This is the same bound as in the other cases, written as
                                        ' eltrec >= Count.
                                        If eltrec >= tmpList1.Last.Count() Then
                                            RaiseEvent OnError(New Exception("Attempt to read beyond vector array "), Nothing)
                                            Exit While
                                        End If
                                        If JarrModListTgtTEN(iMap0)((j + oDDvTgt.MAPSbyte(iMap0).MAPSx) \ oDDvTgt.h_FLD_NR).SelJ(j Mod oDDvTgt.h_FLD_NR) = 1 Then
                                            Dim tmpval1 As Double = tmpList1.Last()(eltrec)
                                            ' The vector is trimmed before the archive delete, so
                                            ' it shrinks even when the delete fails.
                                            tmpList1(tmpList1.Count - 1) = tmpList1.Last.Where(Function(vv, kk) kk <> eltrec).ToArray()
                                            ' The archive entry is named as in the DEN text case,
                                            ' and delete failures are ignored.
                                            Try
                                                ' The entry name uses the absolute cell j, not j Mod
                                                ' h_FLD_NR, together with this record's pagIdx.
                                                BoardUtilities.DBZipper.DeleteInZip(oStm.oDtb.pathDbNam & oDDvTgt.nam & Format(oDDvTgt.ver, "0000") & ".bmb", Format(theTarr.pagIdx, "0000000000") & "." & Format(j, "000000") & ".obj")
                                            Catch ex As Exception

                                            End Try

                                            If HereBitsAndValuesUse Then
                                                Dim theDeltaArrays As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, iMap0, lv1IDX, tmpArr1)

                                                theDeltaArrays.Bits(j) = True
                                                theDeltaArrays.wrecX(j) = Nothing
                                            End If

                                            MyBitArr.Set(j, False)
                                            eltrec -= 1
                                        End If
                                    End If
                                    j += 1
                                End While

                                MyBitArr.CopyTo(theTarr.bits, 0)
                                oDDvTgt.BAR5lstT3(tmpArr1) = theTarr
                        End Select
                        ' A record left with no set bits is queued together with its value list.
                        If eltrec <= -1 Then
                            ' Exit For skips the remaining records of this row, so their selected
                            ' cells stay set when the row is removed later.
                            HereIdx.Add(lv1IDX)
                            HereJdxList.Add(tmpList1)
                            Exit For
                        End If
                    Next
                Next
                ' Removal runs only after the For Each loops, because a Dictionary throws if it is
                ' changed while its Keys are being enumerated.
                While HereIdx.Count > 0
                    'REMOVO DA DELTA BAR5TEN UNA RIGA NON DATA
                    Dim itemIdx0 As Integer = 0
                    ' Index 0 is read on each pass and dropped below, so rows are removed in the
                    ' order in which their records emptied.
                    Dim lv1IDX As UInt32() = HereIdx.Item(itemIdx0)
                    Dim tmpJList As List(Of Double()) = HereJdxList.Item(itemIdx0)
                    ' Removes the whole row for lv1IDX from this map. The first queued item is
                    ' always taken, until the queue is empty.
                    oDDvTgt.BAR5removeTEN(oStm, iMap0, lv1IDX)
                    ' Both lists drop index 0 together so that they stay aligned. If BAR5removeTEN
                    ' throws, the task faults and the exception reaches Clear at Wait or WaitAll.
                    HereIdx.RemoveAt(itemIdx0)
                    HereJdxList.RemoveAt(itemIdx0)
                End While
            End Sub
            )
        End Function
    End Class
End Module
