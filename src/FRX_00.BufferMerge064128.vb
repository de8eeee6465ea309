' Folds the pages of a read buffer into the per-key, per-type storage of one data item, then wraps
' that merge in optional locking. The private routine works one page at a time. It builds a key
' from the page's two header values. It looks the key up in the key-to-index dictionary BAR5064.
' It then either creates a compact entry (a presence bit per field plus a packed array holding
' only the non-empty values) or updates the existing entry in place. The public routine runs
' ReadGo4Esegui128BUF_Hdo either directly or, when concurrent reading is enabled, under the item's
' lock and wait handles. That way a merge never runs against an unfinished read.
Imports COMMON_TYPES_NET
Imports DOM_COMMON_TYPES
Imports DOM_SHARED_TYPES
Imports BEng.BEngConstants
Imports BEng.WCF_ServiceObjectTypes
Imports BoardUtilities
Imports BoardUtilities.BoardUtils
Imports COMMON_GEN
Imports TYPES_DB
Imports THREADS
Imports CLST_VISIBLE_CommonTypes
Imports ClusterModule


Partial Public Module FRX_00

#Region "6.4.128-DB-UF Post file"

    ''' <summary>
    ''' Pages are 1-based, from 1 to oBuf.PageVRB. Fields are 0-based, from 0 to oDDv.h_FLD_UB. Only
    ''' the typed buffer that matches oDDv.typ is read. BAR5064 and the per-type BAR5lst list must
    ''' stay in step: every key points at a valid index in the one list for the item's type.
    ''' </summary>
    Private Sub ReadGo4Esegui064128BUF_Hdo(ByVal oStm As oStmType, ByVal frI As Integer, ByVal oDDv As DDvType, ByVal oBuf As oBufType)
        Dim pagNR As Int16
        Dim fldX As Int16
        ' bitIDX is the position inside the packed vals array. It starts at -1, so after counting
        ' it holds the count of present fields minus one. While walking the fields it holds the
        ' slot of the current present field.
        Dim bitIDX As Integer = -1
        Dim DeltaCubeBitsAndValues As DeltaCubeBitsAndValuesType = Nothing
        ' Delta values are collected only on a slave database that provides data, for the biggest
        ' item, and only when the item is not a temporary local cube. Each assignment to
        ' DeltaCubeBitsAndValues below depends on this flag, because the object is fetched only
        ' when it is True.
        Dim iGo4Delta As Boolean = oStm.oDtb.iSlave AndAlso iSlaveData.DataProvider AndAlso oDDv.iBiggest AndAlso Not oDDv.tmpLocalCube
        For pagNR = 1 To oBuf.PageVRB
            ' The key pairs the page's Jbuf value with its Pbuf128 value. Two pages with the same
            ' pair map to the same stored entry, so the second one is merged into the first rather
            ' than added.
            Dim k As New TypedPairFast(Of Integer, Double)(oBuf.Jbuf(pagNR), oBuf.Pbuf128(pagNR))
            Dim addBit As Boolean = Not oDDv.BAR5064.ContainsKey(k)
            If iGo4Delta Then
                ' This is fetched again for every page, so each page's present fields are written
                ' into the delta record for that page's key.
                DeltaCubeBitsAndValues = GetMyBitsAndValues(oStm, oDDv, k, Nothing)
            End If
            If addBit Then
                ' A fresh mask of h_FLD_NR bits is built for each new key. A field counts as
                ' present when its buffer value is non-zero, a non-blank string, or a date other
                ' than Date.MinValue.
                Dim bit As New BitArray(oDDv.h_FLD_NR)
                bitIDX = -1
                Select Case oDDv.typ
                    Case TypeOfFieldEnum.AAAA_stringvalue
                        Dim BAR5 As New BAR5typeS(oDDv.h_FLD_UB_bytes)
                        ' The first pass only sets presence bits and counts them. For field values
                        ' 0, 5, 0, 7 the bits become F, T, F, T and bitIDX ends at 1.
                        For fldX = 0 To oDDv.h_FLD_UB
                            bit(fldX) = If(oBuf.FbufS(pagNR).f(fldX) <> 0, True, False)
                            bitIDX += If(bit(fldX), 1, 0)
                        Next fldX
                        BAR5.BitArr = bit
                        ' The upper bound is the count minus one, so vals gets exactly one slot
                        ' per present field. With the example above that is two slots. A page with
                        ' no present fields gives an empty array, because the upper bound is -1.
                        ReDim BAR5.vals(bitIDX)
                        bitIDX = -1
                        ' The second pass packs the present values in field order. The example
                        ' yields vals = 5, 7, and the mask tells which field each slot belongs to.
                        For fldX = 0 To oDDv.h_FLD_UB
                            If bit(fldX) Then
                                bitIDX += 1
                                BAR5.vals(bitIDX) = oBuf.FbufS(pagNR).f(fldX)
                                If iGo4Delta Then
                                    DeltaCubeBitsAndValues.Bits(fldX) = True
                                    DeltaCubeBitsAndValues.wrecX(fldX) = BAR5.vals(bitIDX)
                                End If
                            End If
                        Next fldX
                        ' The list count taken before Add equals the index the new entry will
                        ' occupy. That index is what the dictionary stores for this key.
                        BAR5.pos = oDDv.BAR5lstS.Count
                        oDDv.BAR5lstS.Add(BAR5)
                        oDDv.BAR5064.Add(k, BAR5.pos)

                    Case TypeOfFieldEnum.CHECK_doublevalue
                        Dim BAR5 As New BAR5typeD(oDDv.h_FLD_UB_bytes)
                        For fldX = 0 To oDDv.h_FLD_UB
                            bit(fldX) = If(oBuf.FbufD(pagNR).f(fldX) <> 0, True, False)
                            bitIDX += If(bit(fldX), 1, 0)
                        Next fldX
                        BAR5.BitArr = bit
                        ReDim BAR5.vals(bitIDX)
                        bitIDX = -1
                        For fldX = 0 To oDDv.h_FLD_UB
                            If bit(fldX) Then
                                bitIDX += 1
                                BAR5.vals(bitIDX) = oBuf.FbufD(pagNR).f(fldX)
                                If iGo4Delta Then
                                    DeltaCubeBitsAndValues.Bits(fldX) = True
                                    DeltaCubeBitsAndValues.wrecX(fldX) = BAR5.vals(bitIDX)
                                End If
                            End If
                        Next fldX
                        BAR5.pos = oDDv.BAR5lstD.Count
                        oDDv.BAR5lstD.Add(BAR5)
                        oDDv.BAR5064.Add(k, BAR5.pos)

                    Case TypeOfFieldEnum.UBYT_integervalue
                        Dim BAR5 As New BAR5typeI(oDDv.h_FLD_UB_bytes)
                        For fldX = 0 To oDDv.h_FLD_UB
                            bit(fldX) = If(oBuf.FbufI(pagNR).f(fldX) <> 0, True, False)
                            bitIDX += If(bit(fldX), 1, 0)
                        Next fldX
                        ' This type keeps its mask in its own bits storage rather than in a
                        ' BitArray property. The mask is therefore copied into it, and on update
                        ' it is rebuilt as a BitArray and copied back.
                        bit.CopyTo(BAR5.bits, 0)
                        ReDim BAR5.vals(bitIDX)
                        bitIDX = -1
                        For fldX = 0 To oDDv.h_FLD_UB
                            If bit(fldX) Then
                                bitIDX += 1
                                BAR5.vals(bitIDX) = oBuf.FbufI(pagNR).f(fldX)
                                If iGo4Delta Then
                                    DeltaCubeBitsAndValues.Bits(fldX) = True
                                    DeltaCubeBitsAndValues.wrecX(fldX) = BAR5.vals(bitIDX)
                                End If
                            End If
                        Next fldX
                        BAR5.pos = oDDv.BAR5lstI.Count
                        oDDv.BAR5lstI.Add(BAR5)
                        oDDv.BAR5064.Add(k, BAR5.pos)

                    Case TypeOfFieldEnum.CURR_doublevalue
                        Dim BAR5 As New BAR5typeC(oDDv.h_FLD_UB_bytes)
                        For fldX = 0 To oDDv.h_FLD_UB
                            bit(fldX) = If(oBuf.FbufC(pagNR).f(fldX) <> 0, True, False)
                            bitIDX += If(bit(fldX), 1, 0)
                        Next fldX
                        BAR5.BitArr = bit
                        ReDim BAR5.vals(bitIDX)
                        bitIDX = -1
                        For fldX = 0 To oDDv.h_FLD_UB
                            If bit(fldX) Then
                                bitIDX += 1
                                ' Currency values are stored scaled by 10000. For example, 12.5 is
                                ' kept as 125000. The update path below applies the same factor
                                ' both when overwriting and when adding, so stored values stay on
                                ' one scale.
                                BAR5.vals(bitIDX) = oBuf.FbufC(pagNR).f(fldX) * 10000
                                If iGo4Delta Then
                                    DeltaCubeBitsAndValues.Bits(fldX) = True
                                    DeltaCubeBitsAndValues.wrecX(fldX) = BAR5.vals(bitIDX)
                                End If
                            End If
                        Next fldX
                        BAR5.pos = oDDv.BAR5lstC.Count
                        oDDv.BAR5lstC.Add(BAR5)
                        oDDv.BAR5064.Add(k, BAR5.pos)
                    Case TypeOfFieldEnum.DESC_stringvalue
                        Dim BAR5 As New BAR5typeT1(oDDv.h_FLD_UB_bytes)
                        For fldX = 0 To oDDv.h_FLD_UB
                            ' A description counts as present only if it is still non-empty after
                            ' RTrimT1. A string of trailing padding therefore sets no bit and
                            ' takes no slot.
                            bit(fldX) = Not String.IsNullOrEmpty(RTrimT1(oBuf.FbufT1(pagNR).f(fldX)))
                            bitIDX += If(bit(fldX), 1, 0)
                        Next fldX
                        bit.CopyTo(BAR5.bits, 0)
                        ReDim BAR5.vals(bitIDX)
                        bitIDX = -1
                        For fldX = 0 To oDDv.h_FLD_UB
                            If bit(fldX) Then
                                bitIDX += 1
                                BAR5.vals(bitIDX) = oBuf.FbufT1(pagNR).f(fldX)
                                If iGo4Delta Then
                                    DeltaCubeBitsAndValues.Bits(fldX) = True
                                    DeltaCubeBitsAndValues.wrecX(fldX) = BAR5.vals(bitIDX)
                                End If
                            End If
                        Next fldX
                        BAR5.pos = oDDv.BAR5lstT1.Count
                        oDDv.BAR5lstT1.Add(BAR5)
                        oDDv.BAR5064.Add(k, BAR5.pos)

                    Case TypeOfFieldEnum.DATEtime_datetimevalue
                        Dim BAR5 As New BAR5typeG(oDDv.h_FLD_UB_bytes)
                        For fldX = 0 To oDDv.h_FLD_UB
                            ' Date.MinValue is the empty marker for dates, so only other dates are
                            ' stored.
                            bit(fldX) = If(oBuf.FbufG(pagNR).f(fldX) <> Date.MinValue, True, False)
                            bitIDX += If(bit(fldX), 1, 0)
                        Next fldX
                        bit.CopyTo(BAR5.bits, 0)
                        ReDim BAR5.vals(bitIDX)
                        bitIDX = -1
                        For fldX = 0 To oDDv.h_FLD_UB
                            If bit(fldX) Then
                                bitIDX += 1
                                BAR5.vals(bitIDX) = oBuf.FbufG(pagNR).f(fldX)
                                If iGo4Delta Then
                                    DeltaCubeBitsAndValues.Bits(fldX) = True
                                    DeltaCubeBitsAndValues.wrecX(fldX) = BAR5.vals(bitIDX)
                                End If
                            End If
                        Next fldX
                        BAR5.pos = oDDv.BAR5lstG.Count
                        oDDv.BAR5lstG.Add(BAR5)
                        oDDv.BAR5064.Add(k, BAR5.pos)

                    Case TypeOfFieldEnum.BLOB_stringvalue
                        ' Each new BLOB key takes the next BLOB page index. It is saved in pagIdx
                        ' so that later pages with the same key write to the same BLOB page.
                        oDDv.BlobPagIdx = oDDv.BlobPagIdx + 1
                        Dim BAR5 As New BAR5typeT3(oDDv.h_FLD_UB_bytes)
                        For fldX = 0 To oDDv.h_FLD_UB
                            ' BLOB presence comes from FbufT3, while the content passed on comes
                            ' from FbufB. No vals array is filled; the data goes through
                            ' SetThisBLOB instead.
                            bit(fldX) = If(oBuf.FbufT3(pagNR).f(fldX) <> 0, True, False)
                            bitIDX += If(bit(fldX), 1, 0)
                        Next fldX
                        bit.CopyTo(BAR5.bits, 0)

                        bitIDX = -1
                        For fldX = 0 To oDDv.h_FLD_UB
                            If bit(fldX) Then
                                bitIDX += 1
                                'se nel pagNR di oBuf ho solo 1 column, questo deve essere il pagNR di apertura file BLOB, 64128.BUF-U
                                SetThisBLOB(oStm, oDDv, oDDv.BlobPagIdx, fldX, 255, oBuf.FbufB(pagNR).f(fldX))
                            End If
                        Next fldX
                        BAR5.pos = oDDv.BAR5lstT3.Count
                        BAR5.pagIdx = oDDv.BlobPagIdx
                        oDDv.BAR5lstT3.Add(BAR5)
                        oDDv.BAR5064.Add(k, BAR5.pos)
                    ' Other field types add nothing, so no key is registered for them.
                    Case Else
                End Select
            Else
                ' This is the update path for a known key. One walk over the fields keeps the
                ' stored mask and the packed array aligned, and inserts newly present fields at
                ' the right slot.
                bitIDX = -1
                Select Case oDDv.typ
                    Case TypeOfFieldEnum.AAAA_stringvalue
                        Dim idx As Long = oDDv.BAR5064(k)
                        Dim bar As BAR5typeS = oDDv.BAR5lstS(idx)
                        Dim b As BitArray = bar.BitArr
                        For fldX = 0 To oDDv.h_FLD_UB
                            If b(fldX) Then
                                bitIDX += 1
                                ' In Merge mode a field that is already present is overwritten by
                                ' the incoming value. In any other read mode the incoming value is
                                ' added to the stored one. For example, 5 plus 3 gives 8.
                                If oStm.oFrx.DataReadMode = DataReadModeEnum.Merge Then
                                    bar.vals(bitIDX) = oBuf.FbufS(pagNR).f(fldX)
                                Else
                                    bar.vals(bitIDX) += oBuf.FbufS(pagNR).f(fldX)
                                End If
                            ElseIf oBuf.FbufS(pagNR).f(fldX) <> 0 Then
                                ' The field was absent and now has a value. Its bit is turned on,
                                ' and bitIDX moves to the slot where it belongs in field order.
                                b(fldX) = True
                                bitIDX += 1
                                ' The new upper bound equals the old length, which grows the array
                                ' by exactly one element and keeps the existing values.
                                ReDim Preserve bar.vals(bar.vals.Length)
                                ' Everything from the insertion slot onward shifts one place to
                                ' the right. Example: vals 5, 7 with bits F, T, F, T, and field 2
                                ' arrives with value 3. At field 2 bitIDX is 1. After the resize
                                ' vals is 5, 7, 0; the copy makes it 5, 7, 7; and the next line
                                ' writes 3, giving 5, 3, 7.
                                Array.Copy(bar.vals, bitIDX, bar.vals, bitIDX + 1, bar.vals.Length - bitIDX - 1)
                                bar.vals(bitIDX) = oBuf.FbufS(pagNR).f(fldX)
                            End If
                            ' Every present field of this key, whether old or just inserted, is
                            ' reported to the delta record together with its current stored value.
                            If iGo4Delta AndAlso b(fldX) Then
                                DeltaCubeBitsAndValues.Bits(fldX) = True
                                DeltaCubeBitsAndValues.wrecX(fldX) = bar.vals(bitIDX)
                            End If
                        Next fldX
                        bar.BitArr = b
                        ' The updated entry is written back at its index. This keeps the list
                        ' current even when the list element is a value-type copy.
                        oDDv.BAR5lstS(idx) = bar
                    Case TypeOfFieldEnum.CHECK_doublevalue
                        Dim idx As Long = oDDv.BAR5064(k)
                        Dim bar As BAR5typeD = oDDv.BAR5lstD(idx)
                        Dim b As BitArray = bar.BitArr
                        For fldX = 0 To oDDv.h_FLD_UB
                            If b(fldX) Then
                                bitIDX += 1
                                If oStm.oFrx.DataReadMode = DataReadModeEnum.Merge Then
                                    bar.vals(bitIDX) = oBuf.FbufD(pagNR).f(fldX)
                                Else
                                    bar.vals(bitIDX) += oBuf.FbufD(pagNR).f(fldX)
                                End If
                            ElseIf oBuf.FbufD(pagNR).f(fldX) <> 0 Then
                                b(fldX) = True
                                bitIDX += 1
                                ReDim Preserve bar.vals(bar.vals.Length)
                                Array.Copy(bar.vals, bitIDX, bar.vals, bitIDX + 1, bar.vals.Length - bitIDX - 1)
                                bar.vals(bitIDX) = oBuf.FbufD(pagNR).f(fldX)
                            End If
                            If iGo4Delta AndAlso b(fldX) Then
                                DeltaCubeBitsAndValues.Bits(fldX) = True
                                DeltaCubeBitsAndValues.wrecX(fldX) = bar.vals(bitIDX)
                            End If
                        Next fldX
                        bar.BitArr = b
                        oDDv.BAR5lstD(idx) = bar
                    Case TypeOfFieldEnum.UBYT_integervalue
                        Dim idx As Long = oDDv.BAR5064(k)
                        Dim bar As BAR5typeI = oDDv.BAR5lstI(idx)
                        ' A working BitArray is built from the stored bits, changed during the
                        ' walk, and copied back afterwards.
                        Dim barX As New BitArray(bar.bits)
                        For fldX = 0 To oDDv.h_FLD_UB
                            If barX(fldX) Then
                                bitIDX += 1
                                If oStm.oFrx.DataReadMode = DataReadModeEnum.Merge Then
                                    bar.vals(bitIDX) = oBuf.FbufI(pagNR).f(fldX)
                                Else
                                    bar.vals(bitIDX) += oBuf.FbufI(pagNR).f(fldX)
                                End If
                            ElseIf oBuf.FbufI(pagNR).f(fldX) <> 0 Then
                                barX(fldX) = True
                                bitIDX += 1
                                ReDim Preserve bar.vals(bar.vals.Length)
                                Array.Copy(bar.vals, bitIDX, bar.vals, bitIDX + 1, bar.vals.Length - bitIDX - 1)
                                bar.vals(bitIDX) = oBuf.FbufI(pagNR).f(fldX)
                            End If
                            If iGo4Delta AndAlso barX(fldX) Then
                                DeltaCubeBitsAndValues.Bits(fldX) = True
                                DeltaCubeBitsAndValues.wrecX(fldX) = bar.vals(bitIDX)
                            End If
                        Next fldX
                        barX.CopyTo(bar.bits, 0)
                        oDDv.BAR5lstI(idx) = bar
                    Case TypeOfFieldEnum.CURR_doublevalue
                        Dim idx As Long = oDDv.BAR5064(k)
                        Dim bar As BAR5typeC = oDDv.BAR5lstC(idx)
                        Dim b As BitArray = bar.BitArr
                        For fldX = 0 To oDDv.h_FLD_UB
                            If b(fldX) Then
                                bitIDX += 1
                                If oStm.oFrx.DataReadMode = DataReadModeEnum.Merge Then
                                    bar.vals(bitIDX) = oBuf.FbufC(pagNR).f(fldX) * 10000
                                Else
                                    bar.vals(bitIDX) += oBuf.FbufC(pagNR).f(fldX) * 10000
                                End If
                            ElseIf oBuf.FbufC(pagNR).f(fldX) <> 0 Then
                                b(fldX) = True
                                bitIDX += 1
                                ReDim Preserve bar.vals(bar.vals.Length)
                                Array.Copy(bar.vals, bitIDX, bar.vals, bitIDX + 1, bar.vals.Length - bitIDX - 1)
                                bar.vals(bitIDX) = oBuf.FbufC(pagNR).f(fldX) * 10000
                            End If
                            If iGo4Delta AndAlso b(fldX) Then
                                DeltaCubeBitsAndValues.Bits(fldX) = True
                                DeltaCubeBitsAndValues.wrecX(fldX) = bar.vals(bitIDX)
                            End If
                        Next fldX
                        bar.BitArr = b
                        oDDv.BAR5lstC(idx) = bar
                    Case TypeOfFieldEnum.DESC_stringvalue
                        Dim idx As Long = oDDv.BAR5064(k)
                        Dim bar As BAR5typeT1 = oDDv.BAR5lstT1(idx)
                        Dim barX As New BitArray(bar.bits)
                        For fldX = 0 To oDDv.h_FLD_UB
                            If barX(fldX) Then
                                bitIDX += 1
                                ' For descriptions, the read mode plays no part. A non-blank
                                ' incoming string replaces the stored one, and a blank one leaves
                                ' the stored text unchanged.
                                If Not String.IsNullOrEmpty(RTrimT1(oBuf.FbufT1(pagNR).f(fldX))) Then
                                    bar.vals(bitIDX) = oBuf.FbufT1(pagNR).f(fldX)
                                End If
                            ElseIf Not String.IsNullOrEmpty(RTrimT1(oBuf.FbufT1(pagNR).f(fldX))) Then
                                barX(fldX) = True
                                bitIDX += 1
                                ReDim Preserve bar.vals(bar.vals.Length)
                                Array.Copy(bar.vals, bitIDX, bar.vals, bitIDX + 1, bar.vals.Length - bitIDX - 1)
                                bar.vals(bitIDX) = oBuf.FbufT1(pagNR).f(fldX)
                            End If
                            If iGo4Delta AndAlso barX(fldX) Then
                                DeltaCubeBitsAndValues.Bits(fldX) = True
                                DeltaCubeBitsAndValues.wrecX(fldX) = bar.vals(bitIDX)
                            End If
                        Next fldX
                        barX.CopyTo(bar.bits, 0)
                        oDDv.BAR5lstT1(idx) = bar
                    Case TypeOfFieldEnum.DATEtime_datetimevalue
                        Dim idx As Long = oDDv.BAR5064(k)
                        Dim bar As BAR5typeG = oDDv.BAR5lstG(idx)
                        Dim barX As New BitArray(bar.bits)
                        For fldX = 0 To oDDv.h_FLD_UB
                            If barX(fldX) Then
                                bitIDX += 1
                                ' Dates follow the same rule: a real date replaces the stored
                                ' date, and Date.MinValue leaves it unchanged.
                                If oBuf.FbufG(pagNR).f(fldX) <> Date.MinValue Then
                                    bar.vals(bitIDX) = oBuf.FbufG(pagNR).f(fldX)
                                End If
                            ElseIf oBuf.FbufG(pagNR).f(fldX) <> Date.MinValue Then
                                barX(fldX) = True
                                bitIDX += 1
                                ReDim Preserve bar.vals(bar.vals.Length)
                                Array.Copy(bar.vals, bitIDX, bar.vals, bitIDX + 1, bar.vals.Length - bitIDX - 1)
                                bar.vals(bitIDX) = oBuf.FbufG(pagNR).f(fldX)
                            End If
                            If iGo4Delta AndAlso barX(fldX) Then
                                DeltaCubeBitsAndValues.Bits(fldX) = True
                                DeltaCubeBitsAndValues.wrecX(fldX) = bar.vals(bitIDX)
                            End If
                        Next fldX
                        barX.CopyTo(bar.bits, 0)
                        oDDv.BAR5lstG(idx) = bar
                    Case TypeOfFieldEnum.BLOB_stringvalue
                        Dim idx As Long = oDDv.BAR5064(k)
                        Dim bar As BAR5typeT3 = oDDv.BAR5lstT3(idx)
                        Dim barX As New BitArray(bar.bits)
                        For fldX = 0 To oDDv.h_FLD_UB
                            If barX(fldX) Then
                                bitIDX += 1
                                ' For a BLOB field that is already present, content is written
                                ' only when FbufB holds something. The write goes to the page
                                ' index recorded when the key was first seen.
                                If Not IsNothing(oBuf.FbufB(pagNR).f(fldX)) Then
                                    SetThisBLOB(oStm, oDDv, bar.pagIdx, fldX, 255, oBuf.FbufB(pagNR).f(fldX))
                                End If
                            ElseIf oBuf.FbufT3(pagNR).f(fldX) = 1 Then
                                barX(fldX) = True
                                bitIDX += 1
                                SetThisBLOB(oStm, oDDv, bar.pagIdx, fldX, 255, oBuf.FbufB(pagNR).f(fldX))
                            End If
                        Next fldX
                        barX.CopyTo(bar.bits, 0)
                        oDDv.BAR5lstT3(idx) = bar
                    ' Other field types leave the existing entry unchanged.
                    Case Else
                End Select
            End If
        Next pagNR

    End Sub

    ''' <summary>
    ''' This is the public entry point for merging one buffer into oDDv. The frI, oDDv and oBuf
    ''' arguments are passed through to the merge routine unchanged.
    ''' </summary>
    Public Sub ReadGo4Esegui128BUF_H(ByVal oStm As oStmType, ByVal frI As Integer, ByVal oDDv As DDvType, ByVal oBuf As oBufType)
        ' With concurrent reading disabled, no locking or handshaking is done, and the merge runs
        ' straight on the caller's thread.
        If Not DB10params.Concurrency.DataReadEnabled Then
            ReadGo4Esegui128BUF_Hdo(oStm, frI, oDDv, oBuf)
        Else
            ' SyncLock on the item's own lock object lets only one thread at a time run the merge
            ' for that item.
            SyncLock oDDv.SLK_DDV2
                Try
                    ' SLK_WRITING is reset before waiting, so anything waiting on it is held off
                    ' for the whole merge. The merge starts only once SLK_READING is signalled.
                    oDDv.SLK_WRITING.Reset()
                    oDDv.SLK_READING.WaitOne()
                    ReadGo4Esegui128BUF_Hdo(oStm, frI, oDDv, oBuf)
                Catch exC As Exception
                    Throw exC
                Finally
                    ' Placing this in Finally sets SLK_WRITING again on every exit, including when
                    ' the merge throws, so waiters on that handle are not left blocked.
                    oDDv.SLK_WRITING.Set()
                End Try
            End SyncLock
        End If
    End Sub

#End Region


End Module
