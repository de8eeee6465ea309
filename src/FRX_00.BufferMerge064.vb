' Folds rows of a paged buffer into sparse, per-key storage on a descriptor object, then supports
' reading input records through a calculation engine. Each buffer row is keyed by its pair of
' index values. A new key gets a bit mask of non-empty fields, a compact array holding only those
' values, and a slot in the typed list that the dictionary points to. A repeated key updates that
' element in place, inserting newly present fields in field order. The ETL reader fills engine
' cells from ODBC, CSV or fixed-width input, recalculates, and copies the results back into the
' record's code, description and value slots.
Imports System.Security.AccessControl
Imports BoardUtilities

Imports BoardSharedStructures.LogUtilities

Partial Public Module FRX_00


  ''' <summary>
  ''' Walks buffer rows 1 to PageVRB and merges each into oDDv, choosing the storage list by
  ''' oDDv.typ. Invariant for every element: vals holds exactly one entry per set bit, in ascending
  ''' field order, so the k-th set bit maps to vals(k).
  ''' </summary>
  Private Sub ReadGo4Esegui064BUF_Hdo(ByVal oStm As oStmType, ByVal frI As Integer, ByVal oDDv As DDvType, ByVal oBuf As oBufType)
    Dim iRnd As Short
    Dim fld As Short
    Dim ElemPhyIdx As Integer
    Dim par As TypedPairFast(Of Integer, Double)

    Dim DeltaCubeBitsAndValues As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType


    ' Computed once for the whole page; when True, each row also fills a delta record with every
    ' present field's bit and its stored value.
    Dim DoSendData2DeltaCubes As Boolean = oStm.oDtb.iSlave AndAlso
                                           iSlaveData.DataProvider AndAlso
                                           oDDv.iBiggest AndAlso Not oDDv.tmpLocalCube

    ' The (Jbuf, Pbuf064) pair is the dictionary key, so two rows with the same pair land on the
    ' same stored element.
    For iRnd = 1 To oBuf.PageVRB
      par = New TypedPairFast(Of Integer, Double)(oBuf.Jbuf(iRnd), oBuf.Pbuf064(iRnd))

      If DoSendData2DeltaCubes Then
        ' Fetched once per row before either branch, so the per-field loops below only set bits
        ' and values on it.
        DeltaCubeBitsAndValues = GetMyBitsAndValues(oStm, oDDv, par, Nothing)
      End If

      ' Unseen key: build a fresh element. Seen key: update the element the dictionary points to.
      If Not oDDv.BAR5064.ContainsKey(par) Then


        ' Only typ 1, 2, 3, 4, 5, 7 and 8 are handled; any other value falls through, so the row
        ' is neither stored nor keyed.
        Select Case oDDv.typ
          Case 1
            Dim BAR5elem = New BAR5typeS(oDDv.h_FLD_UB_bytes)

            Dim BitArr As New BitArray(oDDv.h_FLD_NR)
            ' Subtracting a Boolean counts the set bits, because True converts to -1. For values
            ' 0, 0, 5, 3 the count goes -1, -1, 0, 1, so ElemPhyIdx ends at 1, one less than the
            ' non-zero count.
            ElemPhyIdx = -1
            For fld = 0 To oDDv.h_FLD_UB
              BitArr.Item(fld) = oBuf.FbufS(iRnd).f(fld) <> 0.0F
              ElemPhyIdx -= BitArr.Item(fld)
            Next

            BAR5elem.BitArr = BitArr

            ' ElemPhyIdx is used as an upper bound, giving one slot per set bit; when every field
            ' is zero it stays -1 and vals becomes empty.
            ReDim BAR5elem.vals(ElemPhyIdx)


            ' Second pass packs the non-zero values into vals in field order, reusing ElemPhyIdx
            ' as the write cursor.
            ElemPhyIdx = -1
            For fld = 0 To oDDv.h_FLD_UB
              If BitArr.Item(fld) Then
                ElemPhyIdx += 1

                BAR5elem.vals(ElemPhyIdx) = oBuf.FbufS(iRnd).f(fld)
                If DoSendData2DeltaCubes Then
                  DeltaCubeBitsAndValues.Bits.Item(fld) = True
                  DeltaCubeBitsAndValues.wrecX(fld) = BAR5elem.vals(ElemPhyIdx)
                End If
              End If
            Next fld


            ' pos is read before Add, so it equals the new element's list index. The dictionary
            ' stores that index, not the element.
            BAR5elem.pos = oDDv.BAR5lstS.Count
            oDDv.BAR5lstS.Add(BAR5elem)

            oDDv.BAR5064.Add(par, BAR5elem.pos)


          Case 2
            Dim BAR5elem = New BAR5typeD(oDDv.h_FLD_UB_bytes)
            Dim BitArr As New BitArray(oDDv.h_FLD_NR)

            ElemPhyIdx = -1
            For fld = 0 To oDDv.h_FLD_UB
              BitArr.Item(fld) = oBuf.FbufD(iRnd).f(fld) <> 0.0R
              ElemPhyIdx -= BitArr.Item(fld)
            Next

            BAR5elem.BitArr = BitArr

            ReDim BAR5elem.vals(ElemPhyIdx)


            ElemPhyIdx = -1
            For fld = 0 To oDDv.h_FLD_UB
              If BitArr.Item(fld) Then
                ElemPhyIdx += 1

                BAR5elem.vals(ElemPhyIdx) = oBuf.FbufD(iRnd).f(fld)
                If DoSendData2DeltaCubes Then
                  DeltaCubeBitsAndValues.Bits.Item(fld) = True
                  DeltaCubeBitsAndValues.wrecX(fld) = BAR5elem.vals(ElemPhyIdx)
                End If
              End If
            Next fld

            BAR5elem.pos = oDDv.BAR5lstD.Count
            oDDv.BAR5lstD.Add(BAR5elem)

            oDDv.BAR5064.Add(par, BAR5elem.pos)

          Case 3
            Dim BAR5elem = New BAR5typeI(oDDv.h_FLD_UB_bytes)
            Dim BitArr As New BitArray(oDDv.h_FLD_NR)

            ElemPhyIdx = -1
            For fld = 0 To oDDv.h_FLD_UB
              BitArr.Item(fld) = oBuf.FbufI(iRnd).f(fld) <> 0
              ElemPhyIdx -= BitArr.Item(fld)
            Next

            ' This type keeps its mask as raw bits rather than a BitArray, so the mask is copied
            ' out here and rebuilt from bits on update.
            BitArr.CopyTo(BAR5elem.bits, 0)
            ReDim BAR5elem.vals(ElemPhyIdx)

            ElemPhyIdx = -1
            For fld = 0 To oDDv.h_FLD_UB
              If BitArr.Item(fld) Then
                ElemPhyIdx += 1

                BAR5elem.vals(ElemPhyIdx) = oBuf.FbufI(iRnd).f(fld)
                If DoSendData2DeltaCubes Then
                  DeltaCubeBitsAndValues.Bits.Item(fld) = True
                  DeltaCubeBitsAndValues.wrecX(fld) = BAR5elem.vals(ElemPhyIdx)
                End If
              End If
            Next fld

            BAR5elem.pos = oDDv.BAR5lstI.Count
            oDDv.BAR5lstI.Add(BAR5elem)

            oDDv.BAR5064.Add(par, BAR5elem.pos)

          Case 4
            Dim BAR5elem = New BAR5typeC(oDDv.h_FLD_UB_bytes)
            Dim BitArr As New BitArray(oDDv.h_FLD_NR)

            ElemPhyIdx = -1
            For fld = 0 To oDDv.h_FLD_UB
              BitArr.Item(fld) = oBuf.FbufC(iRnd).f(fld) <> 0.0R
              ElemPhyIdx -= BitArr.Item(fld)
            Next

            BAR5elem.BitArr = BitArr
            ReDim BAR5elem.vals(ElemPhyIdx)

            ElemPhyIdx = -1
            For fld = 0 To oDDv.h_FLD_UB
              If BitArr.Item(fld) Then
                ElemPhyIdx += 1
                ' Values of this type are stored multiplied by 10000, e.g. 1.25 becomes 12500, and
                ' the delta record receives the scaled value.
                BAR5elem.vals(ElemPhyIdx) = oBuf.FbufC(iRnd).f(fld) * 10000.0R
                If DoSendData2DeltaCubes Then
                  DeltaCubeBitsAndValues.Bits.Item(fld) = True
                  DeltaCubeBitsAndValues.wrecX(fld) = BAR5elem.vals(ElemPhyIdx)
                End If
              End If
            Next fld

            BAR5elem.pos = oDDv.BAR5lstC.Count
            oDDv.BAR5lstC.Add(BAR5elem)

            oDDv.BAR5064.Add(par, BAR5elem.pos)


          Case 5
            Dim BAR5elem = New BAR5typeT1(oDDv.h_FLD_UB_bytes)
            Dim BitArr As New BitArray(oDDv.h_FLD_NR)

            ElemPhyIdx = -1
            For fld = 0 To oDDv.h_FLD_UB
              ' A text field counts as present only if it is still non-empty after RTrimT1; an
              ' all-blank value gets no bit and no slot.
              BitArr.Item(fld) = Not String.IsNullOrEmpty(RTrimT1(oBuf.FbufT1(iRnd).f(fld)))
              ElemPhyIdx -= BitArr.Item(fld)
            Next

            BitArr.CopyTo(BAR5elem.bits, 0)
            ReDim BAR5elem.vals(ElemPhyIdx)

            ElemPhyIdx = -1
            For fld = 0 To oDDv.h_FLD_UB
              If BitArr.Item(fld) Then
                ElemPhyIdx += 1

                BAR5elem.vals(ElemPhyIdx) = oBuf.FbufT1(iRnd).f(fld)
                If DoSendData2DeltaCubes Then
                  DeltaCubeBitsAndValues.Bits.Item(fld) = True
                  DeltaCubeBitsAndValues.wrecX(fld) = BAR5elem.vals(ElemPhyIdx)
                End If
              End If
            Next fld

            BAR5elem.pos = oDDv.BAR5lstT1.Count
            oDDv.BAR5lstT1.Add(BAR5elem)

            oDDv.BAR5064.Add(par, BAR5elem.pos)


          Case 7

            Dim BAR5elem = New BAR5typeG(oDDv.h_FLD_UB_bytes)
            Dim BitArr As New BitArray(oDDv.h_FLD_NR)

            ElemPhyIdx = -1
            For fld = 0 To oDDv.h_FLD_UB
              ' Comparing with Nothing tests against the type's default value, so default values
              ' are treated as absent.
              BitArr.Item(fld) = oBuf.FbufG(iRnd).f(fld) <> Nothing
              ElemPhyIdx -= BitArr.Item(fld)
            Next

            BitArr.CopyTo(BAR5elem.bits, 0)
            ReDim BAR5elem.vals(ElemPhyIdx)

            ElemPhyIdx = -1
            For fld = 0 To oDDv.h_FLD_UB
              If BitArr.Item(fld) Then
                ElemPhyIdx += 1

                BAR5elem.vals(ElemPhyIdx) = oBuf.FbufG(iRnd).f(fld)
                If DoSendData2DeltaCubes Then
                  DeltaCubeBitsAndValues.Bits.Item(fld) = True
                  DeltaCubeBitsAndValues.wrecX(fld) = BAR5elem.vals(ElemPhyIdx)
                End If
              End If
            Next fld

            BAR5elem.pos = oDDv.BAR5lstG.Count
            oDDv.BAR5lstG.Add(BAR5elem)

            oDDv.BAR5064.Add(par, BAR5elem.pos)

          Case 8

            ' Every new key of this type takes the next page index, which SetThisBLOB uses to
            ' place this element's field data.
            oDDv.BlobPagIdx += 1

            Dim BAR5elem = New BAR5typeT3(oDDv.h_FLD_UB_bytes)
            Dim BitArr As New BitArray(oDDv.h_FLD_NR)

            ElemPhyIdx = -1
            For fld = 0 To oDDv.h_FLD_UB
              ' Presence comes from the FbufT3 flags, while the data written comes from FbufB;
              ' this type keeps no vals array.
              BitArr.Item(fld) = oBuf.FbufT3(iRnd).f(fld) <> 0
              ElemPhyIdx -= BitArr.Item(fld)
            Next

            BitArr.CopyTo(BAR5elem.bits, 0)

            ElemPhyIdx = -1

            For fld = 0 To oDDv.h_FLD_UB
              If BitArr.Item(fld) Then
                ElemPhyIdx += 1

                ' ElemPhyIdx is counted here but not used to index anything, since the data goes
                ' through SetThisBLOB instead of vals.
                SetThisBLOB(oStm, oDDv, oDDv.BlobPagIdx, fld, 255, oBuf.FbufB(iRnd).f(fld))
              End If
            Next fld


            BAR5elem.pos = oDDv.BAR5lstT3.Count
            BAR5elem.pagIdx = oDDv.BlobPagIdx
            oDDv.BAR5lstT3.Add(BAR5elem)

            oDDv.BAR5064.Add(par, BAR5elem.pos)


        End Select

      Else
        ' ElemPhyIdx restarts at -1 and moves forward once per set bit, so it always points at the
        ' vals slot of the current field.
        ElemPhyIdx = -1

        Select Case oDDv.typ
          Case 1
            Dim BAR5elem = oDDv.BAR5lstS(oDDv.BAR5064.Item(par))
            Dim BitArr As BitArray = BAR5elem.BitArr

            For fld = 0 To oDDv.h_FLD_UB
              If BitArr.Item(fld) Then
                ElemPhyIdx += 1
                ' In Merge mode the incoming value replaces the stored one; otherwise it is added.
                ' A zero incoming value in Merge mode stores zero but leaves the bit set.
                If oStm.oFrx.DataReadMode = DataReadModeEnum.Merge Then
                  BAR5elem.vals(ElemPhyIdx) = oBuf.FbufS(iRnd).f(fld)
                Else
                  BAR5elem.vals(ElemPhyIdx) = BAR5elem.vals(ElemPhyIdx) + oBuf.FbufS(iRnd).f(fld)
                End If
              Else
                ' A field absent so far becomes present only if its new value is non-zero.
                ' Example: with vals [a, b] for fields 0 and 2 and new x in field 1, vals grows to
                ' [a, b, 0], the copy shifts it to [a, b, b], and x is written to give [a, x, b].
                If oBuf.FbufS(iRnd).f(fld) <> 0.0F Then
                  BitArr.Item(fld) = True
                  ElemPhyIdx += 1
                  ' The upper bound set to the old Length adds exactly one slot. Array.Copy then
                  ' shifts the tail right by one, and it copes with the source and target
                  ' overlapping.
                  ReDim Preserve BAR5elem.vals(BAR5elem.vals.Length)
                  Array.Copy(BAR5elem.vals, ElemPhyIdx, BAR5elem.vals, ElemPhyIdx + 1, BAR5elem.vals.Length - ElemPhyIdx - 1)
                  BAR5elem.vals(ElemPhyIdx) = oBuf.FbufS(iRnd).f(fld)
                End If
              End If

              ' Reports the combined value for every present field, including fields this row left
              ' untouched.
              If DoSendData2DeltaCubes AndAlso BitArr.Item(fld) Then
                DeltaCubeBitsAndValues.Bits.Item(fld) = True
                DeltaCubeBitsAndValues.wrecX(fld) = BAR5elem.vals(ElemPhyIdx)
              End If
            Next fld


            BAR5elem.BitArr = BitArr

            ' Storing the element back at its dictionary index keeps the list slot matching the
            ' resized vals array and the updated mask.
            oDDv.BAR5lstS(oDDv.BAR5064.Item(par)) = BAR5elem

          Case 2
            Dim BAR5elem = oDDv.BAR5lstD(oDDv.BAR5064.Item(par))
            Dim BitArr As BitArray = BAR5elem.BitArr

            For fld = 0 To oDDv.h_FLD_UB
              If BitArr.Item(fld) Then
                ElemPhyIdx += 1
                If oStm.oFrx.DataReadMode = DataReadModeEnum.Merge Then
                  BAR5elem.vals(ElemPhyIdx) = oBuf.FbufD(iRnd).f(fld)
                Else
                  BAR5elem.vals(ElemPhyIdx) = BAR5elem.vals(ElemPhyIdx) + oBuf.FbufD(iRnd).f(fld)
                End If
              Else
                If oBuf.FbufD(iRnd).f(fld) <> 0.0R Then
                  BitArr.Item(fld) = True
                  ElemPhyIdx += 1
                  ReDim Preserve BAR5elem.vals(BAR5elem.vals.Length)
                  Array.Copy(BAR5elem.vals, ElemPhyIdx, BAR5elem.vals, ElemPhyIdx + 1, BAR5elem.vals.Length - ElemPhyIdx - 1)
                  BAR5elem.vals(ElemPhyIdx) = oBuf.FbufD(iRnd).f(fld)
                End If
              End If

              If DoSendData2DeltaCubes AndAlso BitArr.Item(fld) Then
                DeltaCubeBitsAndValues.Bits.Item(fld) = True
                DeltaCubeBitsAndValues.wrecX(fld) = BAR5elem.vals(ElemPhyIdx)
              End If
            Next fld

            BAR5elem.BitArr = BitArr

            oDDv.BAR5lstD(oDDv.BAR5064.Item(par)) = BAR5elem

          Case 3
            Dim BAR5elem = oDDv.BAR5lstI(oDDv.BAR5064.Item(par))
            ' The mask is rebuilt from the element's bits, so changes to BitArr reach the element
            ' only through the CopyTo after the loop.
            Dim BitArr = New BitArray(BAR5elem.bits)

            For fld = 0 To oDDv.h_FLD_UB

              If BitArr.Item(fld) Then
                ElemPhyIdx += 1
                If oStm.oFrx.DataReadMode = DataReadModeEnum.Merge Then
                  BAR5elem.vals(ElemPhyIdx) = oBuf.FbufI(iRnd).f(fld)
                Else
                  BAR5elem.vals(ElemPhyIdx) = BAR5elem.vals(ElemPhyIdx) + oBuf.FbufI(iRnd).f(fld)
                End If
              Else
                If oBuf.FbufI(iRnd).f(fld) <> 0 Then
                  BitArr.Item(fld) = True
                  ElemPhyIdx += 1
                  ReDim Preserve BAR5elem.vals(BAR5elem.vals.Length)
                  Array.Copy(BAR5elem.vals, ElemPhyIdx, BAR5elem.vals, ElemPhyIdx + 1, BAR5elem.vals.Length - ElemPhyIdx - 1)
                  BAR5elem.vals(ElemPhyIdx) = oBuf.FbufI(iRnd).f(fld)
                End If
              End If

              If DoSendData2DeltaCubes AndAlso BitArr.Item(fld) Then
                DeltaCubeBitsAndValues.Bits.Item(fld) = True
                DeltaCubeBitsAndValues.wrecX(fld) = BAR5elem.vals(ElemPhyIdx)
              End If
            Next fld

            ' Without this copy, the bits set above would be lost even though vals already holds
            ' the inserted values.
            BitArr.CopyTo(BAR5elem.bits, 0)


            oDDv.BAR5lstI(oDDv.BAR5064.Item(par)) = BAR5elem


          Case 4
            Dim BAR5elem = oDDv.BAR5lstC(oDDv.BAR5064.Item(par))
            Dim BitArr As BitArray = BAR5elem.BitArr

            For fld = 0 To oDDv.h_FLD_UB

              If BitArr.Item(fld) Then
                ElemPhyIdx += 1
                If oStm.oFrx.DataReadMode = DataReadModeEnum.Merge Then
                  BAR5elem.vals(ElemPhyIdx) = oBuf.FbufC(iRnd).f(fld) * 10000.0R
                Else
                  ' The incoming amount is scaled by 10000 before it is added, matching how new
                  ' elements of this type are stored.
                  BAR5elem.vals(ElemPhyIdx) = BAR5elem.vals(ElemPhyIdx) + oBuf.FbufC(iRnd).f(fld) * 10000.0R
                End If

              Else
                If oBuf.FbufC(iRnd).f(fld) <> 0.0R Then
                  BitArr.Item(fld) = True
                  ElemPhyIdx += 1
                  ReDim Preserve BAR5elem.vals(BAR5elem.vals.Length)
                  Array.Copy(BAR5elem.vals, ElemPhyIdx, BAR5elem.vals, ElemPhyIdx + 1, BAR5elem.vals.Length - ElemPhyIdx - 1)
                  BAR5elem.vals(ElemPhyIdx) = oBuf.FbufC(iRnd).f(fld) * 10000.0R
                End If
              End If

              If DoSendData2DeltaCubes AndAlso BitArr.Item(fld) Then
                DeltaCubeBitsAndValues.Bits.Item(fld) = True
                DeltaCubeBitsAndValues.wrecX(fld) = BAR5elem.vals(ElemPhyIdx)
              End If
            Next fld

            BAR5elem.BitArr = BitArr

            oDDv.BAR5lstC(oDDv.BAR5064.Item(par)) = BAR5elem


          Case 5
            Dim BAR5elem = oDDv.BAR5lstT1(oDDv.BAR5064.Item(par))
            Dim BitArr As New BitArray(BAR5elem.bits)

            For fld = 0 To oDDv.h_FLD_UB

              If BitArr.Item(fld) Then
                ElemPhyIdx += 1

                ' Text is never summed. A blank incoming value leaves the stored text as it is,
                ' whatever the read mode.
                If Not String.IsNullOrEmpty(RTrimT1(oBuf.FbufT1(iRnd).f(fld))) Then
                  BAR5elem.vals(ElemPhyIdx) = oBuf.FbufT1(iRnd).f(fld)
                End If
              Else
                If Not String.IsNullOrEmpty(RTrimT1(oBuf.FbufT1(iRnd).f(fld))) Then
                  BitArr.Item(fld) = True
                  ElemPhyIdx += 1
                  ReDim Preserve BAR5elem.vals(BAR5elem.vals.Length)
                  Array.Copy(BAR5elem.vals, ElemPhyIdx, BAR5elem.vals, ElemPhyIdx + 1, BAR5elem.vals.Length - ElemPhyIdx - 1)
                  BAR5elem.vals(ElemPhyIdx) = oBuf.FbufT1(iRnd).f(fld)
                End If
              End If

              If DoSendData2DeltaCubes AndAlso BitArr.Item(fld) Then
                DeltaCubeBitsAndValues.Bits.Item(fld) = True
                DeltaCubeBitsAndValues.wrecX(fld) = BAR5elem.vals(ElemPhyIdx)
              End If
            Next fld

            BitArr.CopyTo(BAR5elem.bits, 0)

            oDDv.BAR5lstT1(oDDv.BAR5064.Item(par)) = BAR5elem

          Case 7
            Dim BAR5elem = oDDv.BAR5lstG(oDDv.BAR5064.Item(par))
            Dim BitArr As New BitArray(BAR5elem.bits)

            For fld = 0 To oDDv.h_FLD_UB

              If BitArr.Item(fld) Then
                ElemPhyIdx += 1

                ' Same rule as text: a default incoming value keeps the stored value, and a
                ' non-default one replaces it, with no accumulation.
                If oBuf.FbufG(iRnd).f(fld) <> Nothing Then
                  BAR5elem.vals(ElemPhyIdx) = oBuf.FbufG(iRnd).f(fld)
                End If
              Else
                If oBuf.FbufG(iRnd).f(fld) <> Nothing Then
                  BitArr.Item(fld) = True
                  ElemPhyIdx += 1
                  ReDim Preserve BAR5elem.vals(BAR5elem.vals.Length)
                  Array.Copy(BAR5elem.vals, ElemPhyIdx, BAR5elem.vals, ElemPhyIdx + 1, BAR5elem.vals.Length - ElemPhyIdx - 1)
                  BAR5elem.vals(ElemPhyIdx) = oBuf.FbufG(iRnd).f(fld)
                End If
              End If

              If DoSendData2DeltaCubes AndAlso BitArr.Item(fld) Then
                DeltaCubeBitsAndValues.Bits.Item(fld) = True
                DeltaCubeBitsAndValues.wrecX(fld) = BAR5elem.vals(ElemPhyIdx)
              End If
            Next fld

            BitArr.CopyTo(BAR5elem.bits, 0)

            oDDv.BAR5lstG(oDDv.BAR5064.Item(par)) = BAR5elem

          Case 8

            Dim BAR5elem As BAR5typeT3, oBar5PagT3 As Long

            Dim BitArr As BitArray

            oBar5PagT3 = oDDv.BAR5064.Item(par)
            ' The dictionary index is held as Long here and narrowed with CInt for the list
            ' lookup.
            BAR5elem = oDDv.BAR5lstT3(CInt(oBar5PagT3))
            BitArr = New BitArray(BAR5elem.bits)

            For fld = 0 To oDDv.h_FLD_UB

              If BitArr.Item(fld) Then
                ElemPhyIdx += 1
                ' Data for a present field is rewritten only when the incoming object is not
                ' Nothing, and it reuses the page index the element received on creation.
                If Not IsNothing(oBuf.FbufB(iRnd).f(fld)) Then
                  SetThisBLOB(oStm, oDDv, BAR5elem.pagIdx, fld, 255, oBuf.FbufB(iRnd).f(fld))
                End If
              Else
                ' A field not yet present is added only when its flag is exactly 1, whereas
                ' creation accepted any non-zero flag.
                If oBuf.FbufT3(iRnd).f(fld) = 1 Then
                  BitArr.Item(fld) = True
                  ElemPhyIdx += 1
                  SetThisBLOB(oStm, oDDv, BAR5elem.pagIdx, fld, 255, oBuf.FbufB(iRnd).f(fld))
                End If
              End If

            Next fld

            BitArr.CopyTo(BAR5elem.bits, 0)

            oDDv.BAR5lstT3(CInt(oBar5PagT3)) = BAR5elem


        End Select
      End If
    Next iRnd

  End Sub

  ''' <summary>
  ''' Clears the ValAcr entries for the current iacr across all EaMax and frCube positions. It does
  ''' nothing when eacr, iacr or frCube is zero.
  ''' </summary>
  Public Sub ValAcrClear(ByVal oStm As oStmType)
    Dim i As Short, iE As Short

    ' Because of this, any failing assignment, such as an index outside the array, is skipped and
    ' the loops carry on.
    On Error Resume Next
    If oStm.oFrx.eacr = 0 OrElse oStm.oFrx.iacr = 0 OrElse oStm.oFrx.frCube = 0 Then Exit Sub

    For iE = 1 To oStm.oFrx.EaMax
      For i = 1 To oStm.oFrx.frCube
        oStm.oFrx.ValAcr(oStm.oFrx.iacr, iE, i) = String.Empty
      Next i
    Next iE

  End Sub
  ''' <summary>
  ''' Returns the trimmed text of column chef from the current NDST row. If reading it fails, the
  ''' error is swallowed and the empty string is returned.
  ''' </summary>
  Public Function GetDRSchef(ByVal oStm As oStmType, ByRef chef As Short) As String
    On Error Resume Next
    Dim dr As String = String.Empty
    dr = Trim(oStm.SessionDTB.oCon.NDST.GetValue(chef).ToString)
    Return dr
  End Function

  ''' <summary>
  ''' Loads one input record into the ETL engine and recalculates. It returns False when the engine
  ''' marks the record as bad, and True after copying the results into Rents and Vals.
  ''' </summary>
  Public Function ReadETL(ByVal oStm As oStmType, ByVal riga As String, ByRef OnErrStay As Boolean) As Boolean

    Dim s As String
    Dim esito As Boolean = False

    ' When the decimal character is a comma, numbers are parsed with CDbl, which honours the
    ' current culture; otherwise Val is used, which reads only a period as the decimal point.
    Dim bIsComma As Boolean = wbDecChar = Asc(",")

    ' With OnErrStay set, any runtime error jumps to L0 and the function returns False; without
    ' it, errors reach the caller.
    If OnErrStay Then On Error GoTo L0

    ' Clears every description first, so entries not filled from this record do not keep text from
    ' the previous one. The loop counter is the shared frI field, so its value changes for other
    ' code too.
    For oStm.oFrx.frI = 1 To oStm.oFrx.frE
      oStm.oFrx.Rents(oStm.oFrx.frI).desc = String.Empty
    Next


    If oStm.oFrx.ODBCmode Then
      ' This selects where the ODBC field values are read from: FlatMDX when RDBMStype is above
      ' 50, otherwise the NDST reader; both are zero-based, hence frI - 1.
      If oStm.SessionDTB.oCon.RDBMStype > 50 Then

        For oStm.oFrx.frI = 1 To oStm.oFrx.ReaderFieldNr
          If oStm.oFrx.ReaderFieldTipo(oStm.oFrx.frI) = 4 Then
            ' Input field frI goes to engine row frI + 2, column 3, and the calculated result is
            ' read back from column 4 of the same row.
            oStm.oFrx.EngEtl.SF_SetNumberRC(oStm.oFrx.frI + 2, 3, CDbl(CDbl(oStm.oFrx.FlatMDX.FieldValue(oStm.oFrx.frI - 1)).ToString))
          Else
            oStm.oFrx.EngEtl.SF_SetTextRC(oStm.oFrx.frI + 2, 3, RTrim(oStm.oFrx.FlatMDX.FieldValue(oStm.oFrx.frI - 1).ToString))
          End If
        Next
      Else

        For oStm.oFrx.frI = 1 To oStm.oFrx.ReaderFieldNr
          If oStm.oFrx.ReaderFieldTipo(oStm.oFrx.frI) = 4 Then
            oStm.oFrx.EngEtl.SF_SetNumberRC(oStm.oFrx.frI + 2, 3, CDbl(CDbl(oStm.SessionDTB.oCon.NDST.GetValue(oStm.oFrx.frI - 1)).ToString))
          Else
            oStm.oFrx.EngEtl.SF_SetTextRC(oStm.oFrx.frI + 2, 3, RTrim(oStm.SessionDTB.oCon.NDST.GetValue(oStm.oFrx.frI - 1).ToString))
          End If
        Next

      End If

    ElseIf oStm.oFrx.CSVmode Then


      For oStm.oFrx.frI = 1 To oStm.oFrx.ReaderFieldNr
        ' start is treated as a 1-based column number, so subtracting 1 gives the zero-based index
        ' into rigaSplit.
        Dim nField As Short = oStm.oFrx.ReaderProt.Field(oStm.oFrx.frI - 1).start - 1

        If oStm.oFrx.ReaderFieldTipo(oStm.oFrx.frI) = 4 Then
          ' A line with too few columns yields 0 for a numeric field, and Nothing for a text field
          ' further down.
          If oStm.oFrx.rigaSplit.Count <= nField Then
            oStm.oFrx.EngEtl.SF_SetNumberRC(oStm.oFrx.frI + 2, 3, 0)
          ElseIf bIsComma Then 'contempla la possibilita' che siano separati dalla virgola
            If oStm.oFrx.rigaSplit(nField) = String.Empty Then
              oStm.oFrx.EngEtl.SF_SetNumberRC(oStm.oFrx.frI + 2, 3, 0)
            Else
              oStm.oFrx.EngEtl.SF_SetNumberRC(oStm.oFrx.frI + 2, 3, CDbl(CDbl(oStm.oFrx.rigaSplit(nField)).ToString))
            End If
          Else
            ' Val stops at the first character it cannot read, e.g. Val("12,5") gives 12, and it
            ' returns 0 for an empty string.
            oStm.oFrx.EngEtl.SF_SetNumberRC(oStm.oFrx.frI + 2, 3, CDbl(Val(oStm.oFrx.rigaSplit(nField)).ToString))
          End If

        Else
          If oStm.oFrx.rigaSplit.Count > nField Then
            oStm.oFrx.EngEtl.SF_SetTextRC(oStm.oFrx.frI + 2, 3, RTrim(oStm.oFrx.rigaSplit(nField).ToString))
          Else
            oStm.oFrx.EngEtl.SF_SetTextRC(oStm.oFrx.frI + 2, 3, Nothing)
          End If
        End If

      Next

    Else '== FLAT ==

      For oStm.oFrx.frI = 1 To oStm.oFrx.ReaderFieldNr

        ' Fixed-width mode: each field is the width characters starting at its 1-based start
        ' position in the line.
        s = Mid(riga, oStm.oFrx.ReaderProt.Field(oStm.oFrx.frI - 1).start, oStm.oFrx.ReaderProt.Field(oStm.oFrx.frI - 1).width)

        If oStm.oFrx.ReaderFieldTipo(oStm.oFrx.frI) = 4 Then '---- numero
          If bIsComma Then
            If s.Trim = String.Empty Then
              oStm.oFrx.EngEtl.SF_SetNumberRC(oStm.oFrx.frI + 2, 3, 0)
            Else
              oStm.oFrx.EngEtl.SF_SetNumberRC(oStm.oFrx.frI + 2, 3, CDbl(s))
            End If
          Else
            oStm.oFrx.EngEtl.SF_SetNumberRC(oStm.oFrx.frI + 2, 3, Val(s))
          End If
        Else
          oStm.oFrx.EngEtl.SF_SetTextRC(oStm.oFrx.frI + 2, 3, RTrim(s))
        End If
      Next

    End If

    ' Must run after every input cell is set and before any result is read, because column 4 is
    ' produced by the recalculation.
    oStm.oFrx.EngEtl.SF_Recalculate()


    ' Cell (1, 4) acts as the record's validity flag: zero counts a bad record and rejects it
    ' without writing any results.
    If CSng(oStm.oFrx.EngEtl.SF_GetNumberRC(1, 4)) = 0 Then
      oStm.oFrx.oReadFinalize.badrec = oStm.oFrx.oReadFinalize.badrec + 1
      Return esito
    End If

    ' ReaderFieldTipo selects the target: 1 sets a code and 2 a description, both trimmed; 3
    ' stores text and 4 a number in Vals. ReaderFieldID gives the slot to write.
    For oStm.oFrx.frI = 1 To oStm.oFrx.ReaderFieldNr
      Select Case oStm.oFrx.ReaderFieldTipo(oStm.oFrx.frI)

        Case 1
          oStm.oFrx.Rents(oStm.oFrx.ReaderFieldID(oStm.oFrx.frI)).code = oStm.oFrx.EngEtl.SF_GetTextRC(oStm.oFrx.frI + 2, 4)
          oStm.oFrx.Rents(oStm.oFrx.ReaderFieldID(oStm.oFrx.frI)).code = RTrim(oStm.oFrx.Rents(oStm.oFrx.ReaderFieldID(oStm.oFrx.frI)).code)
        Case 2
          oStm.oFrx.Rents(oStm.oFrx.ReaderFieldID(oStm.oFrx.frI)).desc = oStm.oFrx.EngEtl.SF_GetTextRC(oStm.oFrx.frI + 2, 4)
          oStm.oFrx.Rents(oStm.oFrx.ReaderFieldID(oStm.oFrx.frI)).desc = RTrim(oStm.oFrx.Rents(oStm.oFrx.ReaderFieldID(oStm.oFrx.frI)).desc)
        Case 3
          oStm.oFrx.Vals(oStm.oFrx.ReaderFieldID(oStm.oFrx.frI)).VarVal = oStm.oFrx.EngEtl.SF_GetTextRC(oStm.oFrx.frI + 2, 4)
        Case 4

          oStm.oFrx.Vals(oStm.oFrx.ReaderFieldID(oStm.oFrx.frI)).VarVal = oStm.oFrx.EngEtl.SF_GetNumberRC(oStm.oFrx.frI + 2, 4)

      End Select
    Next

    Return True

' Reached only through the OnErrStay handler. It clears the error and returns False, leaving any
' fields already written in place.
L0:
    Err.Clear()
    Return esito

  End Function

  ''' <summary>
  ''' Returns a fixed placeholder text.
  ''' </summary>
  Public Function NotAvail() As String
    Return "Not Available"
  End Function

End Module
