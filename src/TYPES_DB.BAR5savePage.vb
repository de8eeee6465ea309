' Stores one record's field values as a sparse page under a pair key, holding the SLK_DDV lock for
' the whole call. EngineBit decides the key: an Integer with a Decimal (BAR5128) or with a Double
' (BAR5064). Each page keeps a bit per field plus a packed vals array holding only the flagged
' fields in field order, so the n-th set bit owns vals(n). An unknown key gets a new page appended
' to the list for the current typ and is then mapped to that page's list position. A known key has
' its page edited in place: summed when Incremental, otherwise overwritten, and removed with its
' key once no value is left.
Imports System.IO
Imports BoardUtilities

Partial Public Module TYPES_DB
    Partial Public NotInheritable Class DDvType
        ''' <summary>
        ''' boolX marks which fields carry a value and wrecX holds those values, both indexed 0 to
        ''' h_FLD_UB (h_FLD_UB_LNG for bit pages). GtZero tells whether any value is nonzero and is
        ''' only consulted for a new key. Incremental chooses summing over overwriting for a known
        ''' key. KLMdownloading turns on profile filtering when Profiled is set and skips the delta
        ''' merge. The caller's boolX and wrecX can be changed by this call, since only the array
        ''' reference is passed by value.
        ''' </summary>
        Public Sub BAR5savePage(ByVal oStm As oStmType, ByVal tp064 As TypedPairFast(Of Integer, Double), _
                                ByVal tp128 As TypedPairFast(Of Integer, Decimal), ByVal boolX() As Boolean, _
                                ByVal wrecX() As Object, ByVal GtZero As Boolean, ByVal Incremental As Boolean, _
                                Optional ByVal KLMdownloading As Boolean = False)
            ' The key dictionaries, the page lists and BlobPagIdx are shared, and the lookup at
            ' the start and the Add at the end must form one step, so the whole body runs under
            ' this lock.
            SyncLock SLK_DDV
                ' i_n starts at -1 and tracks the index of the last value slot, so -1 means the
                ' page holds nothing. o receives the page's position in its typed list and becomes
                ' the dictionary value for a new key.
                Dim j As Integer, i_n As Integer, o As Long, newTPFlag As Boolean = False, profUpdate As Boolean = (KLMdownloading AndAlso Profiled)

                ' Both halves of the method are the same code, one using the 128-bit key and
                ' dictionary and the other the 64-bit ones.
                If EngineBit = BoardSharedStructures.EngineBit.Jarr128 Then
                    newTPFlag = (Not BAR5128.ContainsKey(tp128))
                    ' A key that is not stored yet and has no nonzero value would give an empty
                    ' page, so nothing is created.
                    If newTPFlag And Not GtZero Then Exit Sub

                    If profUpdate Then
                        ' A new key is dropped unless its Profile_JarrModList entry (chosen by the
                        ' key's first part) has InStatus set and ProfileInstatH accepts the second
                        ' part. A key that already exists skips this test, so its page can still
                        ' be edited.
                        If newTPFlag AndAlso ((Not Profile_JarrModList(tp128.First).InStatus) OrElse Not ProfileInstatH(tp128.Second)) Then Exit Sub
                        GtZero = False
                        ' Keeps only fields whose SelJ action is Inmodel. Any other flagged field
                        ' is unflagged and its value cleared in the caller's arrays. GtZero is
                        ' recomputed as "some field survived".
                        For j = 0 To h_FLD_UB
                            If boolX(j) Then
                                If Profile_JarrModList(tp128.First).SelJ(j) <> ProfileActions.Inmodel Then
                                    boolX(j) = False : wrecX(j) = Nothing
                                Else
                                    GtZero = True
                                End If
                            End If
                        Next
                        ' Every flagged field was filtered out, so there is nothing to store or
                        ' merge.
                        If Not GtZero Then Exit Sub
                    End If
                Else
                    ' Same as the 128-bit branch, but checks the 64-bit key against BAR5064.
                    newTPFlag = (Not BAR5064.ContainsKey(tp064))
                    If newTPFlag And Not GtZero Then Exit Sub

                    If profUpdate Then
                        ' Same profile test as the 128-bit branch, applied to the parts of tp064.
                        If newTPFlag AndAlso ((Not Profile_JarrModList(tp064.First).InStatus) OrElse Not ProfileInstatH(tp064.Second)) Then Exit Sub
                        GtZero = False
                        For j = 0 To h_FLD_UB
                            If boolX(j) Then
                                If Profile_JarrModList(tp064.First).SelJ(j) <> ProfileActions.Inmodel Then
                                    boolX(j) = False : wrecX(j) = Nothing
                                Else
                                    GtZero = True
                                End If
                            End If
                        Next
                        If Not GtZero Then Exit Sub
                    End If
                End If

                If Not KLMdownloading Then
                    ' The delta merge runs before the local page is touched and gets the boolX and
                    ' wrecX left after profile filtering. It only runs when not downloading and
                    ' all four listed conditions hold.
                    If oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider AndAlso iBiggest AndAlso Not tmpLocalCube Then
                        KLSdeltaCubeMergeTP(oStm, tp064, tp128, boolX, wrecX)
                    End If
                End If

                ' New key: build a fresh page. o becomes its index in the typed list, and the key
                ' is added at label 1.
                If newTPFlag Then
                    'SAVEpageBAR_NEW...
                    Dim bitX As New BitArray(h_FLD_NR)
                    ' In VB, CInt(True) is -1, so each "i_n -= CInt(bit)" adds one per set bit.
                    ' Starting from -1, i_n ends as the count minus one, which is the upper bound
                    ' ReDim needs.
                    i_n = -1
                    Select Case typ
                        Case Declarations.e_LASTpageBAR5type.STRtype
                            Dim ps As New BAR5typeS(CType(h_FLD_UB_bytes, Int16))
                            For j = 0 To h_FLD_UB
                                ' Zero values get no slot. Example: boolX = T,F,T and wrecX =
                                ' 5,7,0 give bits T,F,F; the 7 is not flagged and the 0 is false.
                                ' After the loop i_n is 0, so vals gets one element holding 5.
                                bitX(j) = CBool(boolX(j) And CBool(wrecX(j)))
                                i_n -= CInt(bitX(j))
                            Next
                            ' No field qualified, so the method leaves without adding a page or a
                            ' key.
                            If i_n = -1 Then Exit Sub
                            ' Sizes vals to exactly the number of set bits. The second pass then
                            ' restarts i_n at -1 and fills the values in field order, keeping
                            ' vals(n) aligned with the n-th set bit.
                            ReDim ps.vals(i_n)
                            i_n = -1
                            For j = 0 To h_FLD_UB
                                If bitX(j) Then
                                    i_n += 1 : ps.vals(i_n) = CSng(wrecX(j))
                                End If
                            Next
                            ps.BitArr = bitX
                            ' The page records its own index in BAR5lstS. The same index goes to o
                            ' so it can be stored under the key at label 1.
                            ps.pos = BAR5lstS.Count : o = ps.pos
                            BAR5lstS.Add(ps)

                        Case Declarations.e_LASTpageBAR5type.DBLtype
                            ' Same two passes as the STR case, storing Double values.
                            Dim pd As New BAR5typeD(CType(h_FLD_UB_bytes, Int16))
                            For j = 0 To h_FLD_UB
                                bitX(j) = CBool(boolX(j) And CBool(wrecX(j)))
                                i_n -= CInt(bitX(j))
                            Next
                            If i_n = -1 Then Exit Sub
                            ReDim pd.vals(i_n)
                            i_n = -1
                            For j = 0 To h_FLD_UB
                                If bitX(j) Then
                                    i_n += 1 : pd.vals(i_n) = CDbl(wrecX(j))
                                End If
                            Next
                            pd.BitArr = bitX
                            pd.pos = BAR5lstD.Count : o = pd.pos
                            BAR5lstD.Add(pd)

                        Case Declarations.e_LASTpageBAR5type.INTtype
                            ' Same two passes with Short values. The bits are copied into the
                            ' page's own bits storage with CopyTo instead of being assigned as a
                            ' BitArray.
                            Dim pi16 As New BAR5typeI(CType(h_FLD_UB_bytes, Int16))
                            For j = 0 To h_FLD_UB
                                bitX(j) = CBool(boolX(j) And CBool(wrecX(j)))
                                i_n -= CInt(bitX(j))
                            Next
                            If i_n = -1 Then Exit Sub
                            ReDim pi16.vals(i_n)
                            i_n = -1
                            For j = 0 To h_FLD_UB
                                If bitX(j) Then
                                    i_n += 1 : pi16.vals(i_n) = CShort(wrecX(j))
                                End If
                            Next
                            ' Copies the field bits into the page's own storage, so later changes
                            ' to bitX do not reach the page.
                            bitX.CopyTo(pi16.bits, 0)
                            pi16.pos = BAR5lstI.Count : o = pi16.pos
                            BAR5lstI.Add(pi16)

                        Case Declarations.e_LASTpageBAR5type.CURtype
                            ' Same two passes as the DBL case, storing values scaled by 10000.
                            Dim pc As New BAR5typeC(CType(h_FLD_UB_bytes, Int16))
                            For j = 0 To h_FLD_UB
                                bitX(j) = CBool(boolX(j) And CBool(wrecX(j)))
                                i_n -= CInt(bitX(j))
                            Next
                            If i_n = -1 Then Exit Sub
                            ReDim pc.vals(i_n)
                            i_n = -1
                            For j = 0 To h_FLD_UB
                                If bitX(j) Then
                                    ' Stores the value times 10000, so 1.2345 is kept as 12345.0.
                                    ' The summing and overwrite branches below use the same scale.
                                    i_n += 1 : pc.vals(i_n) = (CDbl(wrecX(j)) * 10000.0)
                                End If
                            Next
                            pc.BitArr = bitX
                            pc.pos = BAR5lstC.Count : o = pc.pos
                            BAR5lstC.Add(pc)

                        Case Declarations.e_LASTpageBAR5type.T1type
                            Dim pt As New BAR5typeT1(CType(h_FLD_UB_bytes, Int16))
                            For j = 0 To h_FLD_UB
                                ' A text field counts only if RTrimT1 of it is not empty. The
                                ' stored value is the plain RTrim of its text.
                                bitX(j) = (boolX(j) And (RTrimT1(wrecX(j)).ToString <> String.Empty))
                                i_n -= CInt(bitX(j))
                            Next
                            If i_n = -1 Then Exit Sub
                            ReDim pt.vals(i_n)
                            i_n = -1
                            For j = 0 To h_FLD_UB
                                If bitX(j) Then
                                    i_n += 1 : pt.vals(i_n) = RTrim(wrecX(j).ToString)
                                End If
                            Next
                            bitX.CopyTo(pt.bits, 0)
                            pt.pos = BAR5lstT1.Count : o = pt.pos
                            BAR5lstT1.Add(pt)

                        Case Declarations.e_LASTpageBAR5type.DTtype
                            Dim pt As New BAR5typeG(CType(h_FLD_UB_bytes, Int16))
                            For j = 0 To h_FLD_UB
                                ' A Double is read as an OLE Automation date serial and written
                                ' back into wrecX. DateTime.MinValue marks an empty date and gets
                                ' no slot.
                                If boolX(j) AndAlso TypeOf wrecX(j) Is Double Then wrecX(j) = Date.FromOADate(CDbl(wrecX(j)))
                                bitX(j) = CBool(boolX(j) And (CDate(wrecX(j)) <> DateTime.MinValue))
                                i_n -= CInt(bitX(j))
                            Next
                            ' Only dates other than DateTime.MinValue count, so a page holding
                            ' nothing but empty dates is never created.
                            If i_n = -1 Then Exit Sub
                            ReDim pt.vals(i_n)
                            i_n = -1
                            For j = 0 To h_FLD_UB
                                If bitX(j) Then
                                    i_n += 1 : pt.vals(i_n) = CDate(wrecX(j))
                                End If
                            Next
                            bitX.CopyTo(pt.bits, 0)
                            pt.pos = BAR5lstG.Count : o = pt.pos
                            BAR5lstG.Add(pt)

                        Case Declarations.e_LASTpageBAR5type.T3type
                            Dim pt As New BAR5typeT3(CType(h_FLD_UB_bytes, Int16))
                            For j = 0 To h_FLD_UB
                                ' With MxDynRunning, a non-empty string marks a field. Otherwise,
                                ' or for an empty string, CBool of the value decides.
                                bitX(j) = CBool(boolX(j) And ((MxDynRunning AndAlso Not (String.IsNullOrEmpty(CStr(wrecX(j))))) OrElse CBool(wrecX(j))))
                                i_n -= CInt(bitX(j))
                            Next
                            If i_n = -1 Then Exit Sub
                            ' These pages keep only bits, not values. The field data lives as
                            ' entries in the zip file named by MxDynBLOBfileName.
                            bitX.CopyTo(pt.bits, 0)
                            pt.pos = BAR5lstT3.Count : o = pt.pos
                            ' Each new page takes the next BlobPagIdx. That index names its zip
                            ' entries here and again when later updates add fields.
                            BlobPagIdx += 1 : pt.pagIdx = BlobPagIdx
                            BAR5lstT3.Add(pt)
                            ' Without MxDynRunning no entries are copied, and the jump goes
                            ' straight to registering the key.
                            If Not MxDynRunning Then GoTo 1
                            i_n = -1
                            For j = 0 To h_FLD_UB
                                If bitX(j) Then
                                    i_n += 1
                                    Try
                                        ' Copies the entry named by the field value plus ".obj"
                                        ' from the archive whose name ends in "_" into the main
                                        ' archive. The new name is the page index padded to 10
                                        ' digits and the field index padded to 6: page 42, field 7
                                        ' gives "0000000042.000007.obj". Exceptions are discarded,
                                        ' so the bit stays set even when nothing was copied.
                                        Using oS As Stream = DBZipper.ReadFromZip(MxDynBLOBfileName + "_", CStr(wrecX(j) + ".obj"))
                                            DBZipper.WriteInZip(oS, MxDynBLOBfileName, (Format(pt.pagIdx, "0000000000") & "." & Format(j, "000000") & ".obj"))
                                        End Using
                                    Catch ex As Exception
                                    End Try
                                End If
                            Next

                        Case Declarations.e_LASTpageBAR5type.BITtype
                            ' Bit pages are sized and walked with h_FLD_UB_LNG, not h_FLD_UB like
                            ' the other types.
                            Dim bits As New BAR5typeBit(h_FLD_UB_LNG)
                            ' Bits are taken from boolX only under MxDynRunning. Otherwise i_n
                            ' stays -1 and the next line leaves without creating the page.
                            If MxDynRunning Then 'in LOCAL i bit CHE RESTANO HANNO SOLO SIGNIFICATO DI POSIZIONAMENTO, IL BOOLS E' STATO CANCELLATO TUTTO...
                                For j = 0 To h_FLD_UB_LNG
                                    bitX(j) = boolX(j) : i_n -= CInt(bitX(j))
                                Next
                            End If
                            If i_n = -1 Then Exit Sub
                            bitX.CopyTo(bits.bits, 0)
                            bits.pos = BAR5lstBit.Count : o = bits.pos
                            BAR5lstBit.Add(bits)
                    End Select
                    ' A new page never goes through the removal check below; it goes straight to
                    ' adding the key.
                    GoTo 1

                Else 'AGGIORNAMENTO PAGINE IN-MEMORIA

                    ' Known key with Incremental set: flagged values are added onto the stored
                    ' ones. Only STR, DBL, INT and CUR pages change here.
                    If (Incremental) Then ' per caricamenti MISTI... la connessione al database NEL CASO 1=1 del DISGIUNTO va FORZATAMENTE sempre con flag REFRESH=TRUE...in quanto sarebbe IMPOSSIBILE distinguere quelli PRODOTTI da mySaveRICALC da altre logiche, aventi effetto MERGE sulle date, e ARICHIAMARLE REFRESH rallenterebbe TUTTO...( ACCETTATA BREAKAGE.... )
                        If EngineBit = BoardSharedStructures.EngineBit.Jarr128 Then
                            ' The key is known to be present, because the lookup at the start and
                            ' this read happen under the same lock.
                            o = BAR5128.Item(tp128)
                        Else
                            o = BAR5064.Item(tp064)
                        End If
                        ' i_n follows the slot of the current set bit as the loop walks fields in
                        ' order, so i_n is the index in vals that belongs to field j.
                        i_n = -1
                        'NEL DEFAULT...UPDATE MANTIENE LE DATE TARATE DAL REFERENZIALE A QUELLE PRESENTI IN MEMORIA (AUT UTENTE AUT CARICAMENTO PRECEDENTE...
                        Select Case typ
                            Case Declarations.e_LASTpageBAR5type.STRtype
                                ' The page is read, changed and then written back to index o in
                                ' its list.
                                Dim ps As BAR5typeS = BAR5lstSget(o, Nothing), bitX As BitArray = ps.BitArr
                                For j = 0 To h_FLD_UB
                                    If bitX(j) Then
                                        i_n += 1
                                        If CBool(boolX(j)) Then
                                            ' A field that already has a slot gets the new value
                                            ' added, e.g. a stored 2.5 plus 1.0 gives 3.5. A zero
                                            ' adds nothing and never frees the slot in this
                                            ' branch.
                                            ps.vals(i_n) += CSng(wrecX(j))
                                        End If
                                    ElseIf CBool(boolX(j) And CBool(wrecX(j))) Then
                                        ' A field without a slot gets one when flagged with a
                                        ' nonzero value. Example: bits T,F,T with vals [a,b], and
                                        ' field 1 gets 3. vals grows to [a,b,0], the tail shifts
                                        ' to [a,b,b], and vals(1)=3 gives [a,3,b]. Field 2 then
                                        ' finds b at index 2.
                                        bitX(j) = True : i_n += 1
                                        ReDim Preserve ps.vals(ps.vals.Length)
                                        Array.Copy(ps.vals, i_n, ps.vals, i_n + 1, ps.vals.Length - i_n - 1)
                                        ps.vals(i_n) = CSng(wrecX(j))
                                    End If
                                Next
                                ' Stores the updated bits and values back into the list entry at
                                ' o.
                                ps.BitArr = bitX : BAR5lstS.Item(o) = ps

                            Case Declarations.e_LASTpageBAR5type.DBLtype
                                Dim pd As BAR5typeD = BAR5lstDget(o, Nothing), bitX As BitArray = pd.BitArr
                                For j = 0 To h_FLD_UB
                                    If bitX(j) Then
                                        i_n += 1
                                        If CBool(boolX(j)) Then
                                            pd.vals(i_n) += CDbl(wrecX(j))
                                        End If
                                    ElseIf CBool(boolX(j) And CBool(wrecX(j))) Then
                                        bitX(j) = True : i_n += 1
                                        ReDim Preserve pd.vals(pd.vals.Length)
                                        Array.Copy(pd.vals, i_n, pd.vals, i_n + 1, pd.vals.Length - i_n - 1)
                                        pd.vals(i_n) = CDbl(wrecX(j))
                                    End If
                                Next
                                pd.BitArr = bitX : BAR5lstD.Item(o) = pd

                            Case Declarations.e_LASTpageBAR5type.INTtype
                                ' The bits are copied into a new BitArray, edited there, and
                                ' copied back into pi.bits on the last line of the case.
                                Dim pi As BAR5typeI = BAR5lstIget(o, Nothing), bitX As New BitArray(pi.bits)
                                For j = 0 To h_FLD_UB
                                    If bitX(j) Then
                                        i_n += 1
                                        If CBool(boolX(j)) Then
                                            pi.vals(i_n) += CShort(wrecX(j))
                                        End If
                                    ElseIf CBool(boolX(j) And CBool(wrecX(j))) Then
                                        bitX(j) = True : i_n += 1
                                        ReDim Preserve pi.vals(pi.vals.Length)
                                        Array.Copy(pi.vals, i_n, pi.vals, i_n + 1, pi.vals.Length - i_n - 1)
                                        pi.vals(i_n) = CShort(wrecX(j))
                                    End If
                                Next
                                bitX.CopyTo(pi.bits, 0) : BAR5lstI(CInt(o)) = pi

                            Case Declarations.e_LASTpageBAR5type.CURtype
                                Dim pc As BAR5typeC = BAR5lstCget(o, Nothing), bitX As BitArray = pc.BitArr
                                For j = 0 To h_FLD_UB
                                    If bitX(j) Then
                                        i_n += 1
                                        If CBool(boolX(j)) Then
                                            ' Uses the same 10000 scale as new currency pages.
                                            pc.vals(i_n) += (CDbl(wrecX(j)) * 10000.0)
                                        End If
                                    ElseIf CBool(boolX(j) And CBool(wrecX(j))) Then
                                        bitX(j) = True : i_n += 1
                                        ReDim Preserve pc.vals(pc.vals.Length)
                                        Array.Copy(pc.vals, i_n, pc.vals, i_n + 1, pc.vals.Length - i_n - 1)
                                        pc.vals(i_n) = (CDbl(wrecX(j)) * 10000.0)
                                    End If
                                Next
                                pc.BitArr = bitX : BAR5lstC.Item(o) = pc

                            ' Other page types are left unchanged when summing.
                            Case Else
                        End Select
                        ' The summing branch never removes the key. newTPFlag is False, so label 1
                        ' adds nothing.
                        GoTo 1

                    Else 'ricarico TUTTO L'ELOAD deve MERGEARE QUESTI OVERWRITE SU QUELLI PRECEDENTI...
                        ' Known key without Incremental: each flagged field replaces the stored
                        ' value. A zero or empty value frees the field's slot.
                        If EngineBit = BoardSharedStructures.EngineBit.Jarr128 Then
                            o = BAR5128.Item(tp128)
                        Else
                            o = BAR5064.Item(tp064)
                        End If
                        i_n = -1
                        'NEL DEFAULT...UPDATE MANTIENE LE DATE TARATE DAL REFERENZIALE A QUELLE PRESENTI IN MEMORIA (AUT UTENTE AUT CARICAMENTO PRECEDENTE...
                        Select Case typ
                            Case Declarations.e_LASTpageBAR5type.STRtype
                                Dim ps As BAR5typeS = BAR5lstSget(o, Nothing), bitX As BitArray = ps.BitArr
                                For j = 0 To h_FLD_UB
                                    If bitX(j) Then
                                        i_n += 1
                                        If CBool(boolX(j)) Then
                                            ' A flagged zero removes the slot. Example: bits T,T
                                            ' with vals [a,b], and field 0 is zero. The tail
                                            ' shifts left to [b,b], the array shrinks to [b], and
                                            ' the bit is cleared.
                                            If wrecX(j) = 0 Then
                                                If ps.vals.Length = 1 Then
                                                    ' The last value is being removed, so vals becomes
                                                    ' an empty array.
                                                    ReDim ps.vals(-1)
                                                Else
                                                    Array.Copy(ps.vals, i_n + 1, ps.vals, i_n, ps.vals.Length - i_n - 1)
                                                    ReDim Preserve ps.vals(ps.vals.Length - 2)
                                                End If
                                                ' Decrementing i_n makes the next set bit reuse the
                                                ' index just freed, so the alignment between bits
                                                ' and vals holds.
                                                bitX(j) = False : i_n -= 1
                                            Else : ps.vals(i_n) = CSng(wrecX(j))
                                            End If
                                        End If
                                    ElseIf CBool(boolX(j) And CBool(wrecX(j))) Then
                                        ' Inserts a new slot exactly as the summing branch does.
                                        bitX(j) = True : i_n += 1
                                        ReDim Preserve ps.vals(ps.vals.Length)
                                        Array.Copy(ps.vals, i_n, ps.vals, i_n + 1, ps.vals.Length - i_n - 1)
                                        ps.vals(i_n) = CSng(wrecX(j))
                                    End If
                                Next
                                ps.BitArr = bitX : BAR5lstS.Item(o) = ps

                            Case Declarations.e_LASTpageBAR5type.DBLtype
                                Dim pd As BAR5typeD = BAR5lstDget(o, Nothing), bitX As BitArray = pd.BitArr
                                For j = 0 To h_FLD_UB
                                    If bitX(j) Then
                                        i_n += 1
                                        If CBool(boolX(j)) Then
                                            If wrecX(j) = 0 Then
                                                If pd.vals.Length = 1 Then
                                                    ReDim pd.vals(-1)
                                                Else
                                                    ' Same removal as the STR case: shift the tail left
                                                    ' by one, then shrink the array.
                                                    Array.Copy(pd.vals, i_n + 1, pd.vals, i_n, pd.vals.Length - i_n - 1)
                                                    ReDim Preserve pd.vals(pd.vals.Length - 2)
                                                End If
                                                bitX(j) = False : i_n -= 1
                                            Else : pd.vals(i_n) = CDbl(wrecX(j))
                                            End If
                                        End If
                                    ElseIf CBool(boolX(j) And CBool(wrecX(j))) Then
                                        bitX(j) = True : i_n += 1
                                        ReDim Preserve pd.vals(pd.vals.Length)
                                        Array.Copy(pd.vals, i_n, pd.vals, i_n + 1, pd.vals.Length - i_n - 1)
                                        pd.vals(i_n) = CDbl(wrecX(j))
                                    End If
                                Next
                                pd.BitArr = bitX : BAR5lstD.Item(o) = pd

                            Case Declarations.e_LASTpageBAR5type.INTtype
                                Dim pi As BAR5typeI = BAR5lstIget(o, Nothing), bitX As New BitArray(pi.bits)
                                For j = 0 To h_FLD_UB
                                    If bitX(j) Then
                                        i_n += 1
                                        If CBool(boolX(j)) Then
                                            If wrecX(j) = 0 Then
                                                If pi.vals.Length = 1 Then
                                                    ReDim pi.vals(-1)
                                                Else
                                                    ' Same removal for Short values.
                                                    Array.Copy(pi.vals, i_n + 1, pi.vals, i_n, pi.vals.Length - i_n - 1)
                                                    ReDim Preserve pi.vals(pi.vals.Length - 2)
                                                End If
                                                bitX(j) = False : i_n -= 1
                                            Else : pi.vals(i_n) = CShort(wrecX(j))
                                            End If
                                        End If
                                    ElseIf CBool(boolX(j) And CBool(wrecX(j))) Then
                                        bitX(j) = True : i_n += 1
                                        ReDim Preserve pi.vals(pi.vals.Length)
                                        Array.Copy(pi.vals, i_n, pi.vals, i_n + 1, pi.vals.Length - i_n - 1)
                                        pi.vals(i_n) = CShort(wrecX(j))
                                    End If
                                Next
                                bitX.CopyTo(pi.bits, 0) : BAR5lstI(CInt(o)) = pi

                            Case Declarations.e_LASTpageBAR5type.CURtype
                                Dim pc As BAR5typeC = BAR5lstCget(o, Nothing), bitX As BitArray = pc.BitArr
                                For j = 0 To h_FLD_UB
                                    If bitX(j) Then
                                        i_n += 1
                                        If CBool(boolX(j)) Then
                                            ' Same removal rule. Replacement and insertion both
                                            ' store the value times 10000.
                                            If wrecX(j) = 0 Then
                                                If pc.vals.Length = 1 Then
                                                    ReDim pc.vals(-1)
                                                Else
                                                    Array.Copy(pc.vals, i_n + 1, pc.vals, i_n, pc.vals.Length - i_n - 1)
                                                    ReDim Preserve pc.vals(pc.vals.Length - 2)
                                                End If
                                                bitX(j) = False : i_n -= 1
                                            Else : pc.vals(i_n) = CDbl(wrecX(j) * 10000L)
                                            End If
                                        End If
                                    ElseIf CBool(boolX(j) And CBool(wrecX(j))) Then
                                        bitX(j) = True : i_n += 1
                                        ReDim Preserve pc.vals(pc.vals.Length)
                                        Array.Copy(pc.vals, i_n, pc.vals, i_n + 1, pc.vals.Length - i_n - 1)
                                        pc.vals(i_n) = (CDbl(wrecX(j)) * 10000.0)
                                    End If
                                Next
                                pc.BitArr = bitX : BAR5lstC.Item(o) = pc

                            Case Declarations.e_LASTpageBAR5type.T1type
                                Dim px1 As BAR5typeT1 = BAR5lstT1get(o, Nothing), bitX As New BitArray(px1.bits)
                                For j = 0 To h_FLD_UB
                                    If bitX(j) Then
                                        i_n += 1
                                        If CBool(boolX(j)) Then
                                            ' For text, an empty or Nothing value frees the slot;
                                            ' a non-empty value replaces it after RTrim.
                                            If (String.IsNullOrEmpty(CStr(wrecX(j)))) Then
                                                If px1.vals.Length = 1 Then
                                                    ReDim px1.vals(-1)
                                                Else
                                                    Array.Copy(px1.vals, i_n + 1, px1.vals, i_n, px1.vals.Length - i_n - 1)
                                                    ReDim Preserve px1.vals(px1.vals.Length - 2)
                                                End If
                                                bitX(j) = False : i_n -= 1
                                            Else : px1.vals(i_n) = RTrim(wrecX(j).ToString)
                                            End If
                                        End If
                                    ElseIf CBool(boolX(j) AndAlso Not (String.IsNullOrEmpty(CStr(wrecX(j))))) Then
                                        bitX(j) = True : i_n += 1
                                        ReDim Preserve px1.vals(px1.vals.Length)
                                        Array.Copy(px1.vals, i_n, px1.vals, i_n + 1, px1.vals.Length - i_n - 1)
                                        px1.vals(i_n) = RTrim(wrecX(j).ToString)
                                    End If
                                Next
                                bitX.CopyTo(px1.bits, 0) : BAR5lstT1.Item(CInt(o)) = px1

                            Case Declarations.e_LASTpageBAR5type.DTtype
                                Dim pt As BAR5typeG = BAR5lstGget(o, Nothing), bitX As New BitArray(pt.bits)
                                For j = 0 To h_FLD_UB
                                    ' As with new pages, a Double is turned into a date first and
                                    ' written back into wrecX. DateTime.MinValue then frees the
                                    ' slot.
                                    If boolX(j) AndAlso TypeOf wrecX(j) Is Double Then wrecX(j) = Date.FromOADate(CDbl(wrecX(j)))
                                    If bitX(j) Then
                                        i_n += 1
                                        If CBool(boolX(j)) Then
                                            If (CDate(wrecX(j))) = DateTime.MinValue Then
                                                If pt.vals.Length = 1 Then
                                                    ReDim pt.vals(-1)
                                                Else
                                                    Array.Copy(pt.vals, i_n + 1, pt.vals, i_n, pt.vals.Length - i_n - 1)
                                                    ReDim Preserve pt.vals(pt.vals.Length - 2)
                                                End If
                                                bitX(j) = False : i_n -= 1
                                            Else : pt.vals(i_n) = CDate(wrecX(j))
                                            End If
                                        End If
                                    ElseIf CBool(boolX(j) AndAlso (CDate(wrecX(j)) <> DateTime.MinValue)) Then
                                        bitX(j) = True : i_n += 1
                                        ReDim Preserve pt.vals(pt.vals.Length)
                                        Array.Copy(pt.vals, i_n, pt.vals, i_n + 1, pt.vals.Length - i_n - 1)
                                        pt.vals(i_n) = CDate(wrecX(j))
                                    End If
                                Next
                                bitX.CopyTo(pt.bits, 0) : BAR5lstG.Item(CInt(o)) = pt

                            ' Pages of this type have no vals array, so a zero only clears the
                            ' bit. The page's zip entries are not touched.
                            Case Declarations.e_LASTpageBAR5type.T3type
                                Dim pt3 As BAR5typeT3 = BAR5lstT3get(o, Nothing), bitX As New BitArray(pt3.bits)
                                For j = 0 To h_FLD_UB
                                    If bitX(j) Then
                                        i_n += 1
                                        If CBool(boolX(j)) Then
                                            If wrecX(j) = 0 Then
                                                bitX(j) = False : i_n -= 1
                                            End If
                                        End If
                                    ElseIf CBool(boolX(j) And ((MxDynRunning AndAlso Not (String.IsNullOrEmpty(CStr(wrecX(j))))) OrElse CBool(wrecX(j)))) Then
                                        ' A new field takes a bit. Under MxDynRunning its entry is
                                        ' copied into the main archive under this page's existing
                                        ' pagIdx; copy failures are discarded.
                                        bitX(j) = True : i_n += 1
                                        If MxDynRunning Then
                                            Try
                                                Using oS As Stream = DBZipper.ReadFromZip(MxDynBLOBfileName + "_", CStr(wrecX(j) + ".obj"))
                                                    DBZipper.WriteInZip(oS, MxDynBLOBfileName, (Format(pt3.pagIdx, "0000000000") & "." & Format(j, "000000") & ".obj"))
                                                End Using
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    End If
                                Next
                                bitX.CopyTo(pt3.bits, 0) : BAR5lstT3.Item(CInt(o)) = pt3

                            Case Declarations.e_LASTpageBAR5type.BITtype
                                ' Bits are only ever set here, never cleared. Under MxDynRunning
                                ' each flagged field gets its bit.
                                Dim bits As BAR5typeBit = BAR5lstBitget(o, Nothing), bitX As New BitArray(bits.bits)
                                If MxDynRunning Then 'in LOCAL i bit CHE RESTANO HANNO SOLO SIGNIFICATO DI POSIZIONAMENTO, IL BOOLS E' STATO CANCELLATO TUTTO...
                                    For j = 0 To h_FLD_UB_LNG
                                        If CBool(boolX(j)) Then bitX(j) = True
                                    Next
                                End If
                                ' Counts the set bits with the same CInt(True) = -1 trick, so i_n
                                ' is -1 only when the page has no bits left.
                                For j = 0 To h_FLD_UB_LNG
                                    i_n -= CInt(bitX(j))
                                Next
                                bitX.CopyTo(bits.bits, 0) : BAR5lstBit.Item(CInt(o)) = bits
                        End Select

                    End If 'REFRESH o  UPDATE nella tp in MEMORIA...

                End If

                'BUSINESS DEL CANCELLAMENTO ALL-GLOBAL...:
                If i_n = -1 Then
                    ' Only the overwrite branch gets here; every other path has already jumped to
                    ' label 1 or exited. A page left with no value is removed together with its
                    ' key.
                    If EngineBit = BoardSharedStructures.EngineBit.Jarr128 Then
                        Try
                            BAR5removeTP128(oStm, tp128, KLMdownloading)
                        Finally
                            ' The key index is reset in Finally, so it runs even when the removal
                            ' throws.
                            BAR5128.tpKeysReset()
                        End Try
                    Else
                        Try
                            BAR5removeTP064(oStm, tp064, KLMdownloading)
                        Finally
                            BAR5064.tpKeysReset()
                        End Try
                    End If
                    ' The removed key must not be added again at label 1.
                    Exit Sub
                End If

1:              If EngineBit = BoardSharedStructures.EngineBit.Jarr128 Then
                    ' Only a brand-new page adds its key, mapped to the list position o. Known
                    ' keys are already in the dictionary.
                    If newTPFlag Then
                        BAR5128.Add(tp128, o)
                    End If
                Else
                    If newTPFlag Then
                        BAR5064.Add(tp064, o)
                    End If
                End If
            End SyncLock
        End Sub

    End Class

End Module
