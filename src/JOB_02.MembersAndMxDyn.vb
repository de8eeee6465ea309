' Collects member numbers along one dimension from the set cells of the target data, and replays
' the target's dynamic-map entries into page buffers that are then saved. GetMembersBasedOn walks
' every key of the target's 128- or 64-bit map and filters it with InstatH and the InStatus flag
' of the key's first part. For each set bit whose packed value is true and whose SelJ entry is 1,
' it gathers a member number: decoded from the key's second part when DimPos is above nrjTgt,
' otherwise computed by GetMembersBasedOnGetSidx. MxDyn walks the MxDyn maps filtered by MxDynH,
' fills indvA from JarrModListBig for each set bit, and passes it to the AlignDo write routines,
' which fill a local page dictionary; pages reach BAR5savePage only after every key is processed.
' Both methods choose the 128- or 64-bit structures from oDDvTgt.EngineBit and read shared state
' (nrjTgt, nrdTgt, dmkTgt, the Jarr lists), so that state must be ready before either is called.
Imports BEng.TYPES_DB
Imports BEng.TYPES_Layout
Imports BoardSharedStructures

Partial Public Module JOB_02

    Partial Public NotInheritable Class JLayClass


        ''' <summary>
        ''' Returns distinct member numbers greater than zero for dimension DimPos, in order of
        ''' first appearance while walking map keys and then fields. Keys that fail the filters, and
        ''' fields with an unset bit, a false value or SelJ not equal to 1, add nothing. An empty
        ''' map gives an empty list.
        ''' </summary>
        Public Function GetMembersBasedOn(ByVal DimPos As Short, ByVal DimIsJ As Boolean) As List(Of Integer)
            'funzione che restituisce lista delle modifiche dipendenti da modifiche fatte su DimPos

            Dim out As New List(Of Integer)
            ' Page index read from the map for the current key; it selects the entry in whichever
            ' BAR5lst list matches the data type.
            Dim sLong As Long
            ' s32 counts the set bits seen so far in the current key, so vals(s32) is the packed
            ' value for field f; iMember is the candidate to add, where 0 means none.
            Dim s32 As Integer, iMember As Integer
            ' Declared as Short because it indexes the bit array and SelJ and is passed on to
            ' GetMembersBasedOnGetSidx as a Short.
            Dim f As Short

            ' The 128-bit and 64-bit branches run the same logic over different maps; only the map
            ' read and its key type differ.
            If oDDvTgt.EngineBit = EngineBit.Bit128 Then

                ' Keys are visited by position through tpKeys, so the output order follows the
                ' map's key order.
                For i As Integer = 0 To oDDvTgt.BAR5128.Count - 1
                    Dim bKey = oDDvTgt.BAR5128.tpKeys(i)
                    ' Reset for each key so that, when DimPos is above nrdTgt and the decode loop
                    ' never reaches it, iMember stays 0 and nothing is added for this key.
                    iMember = 0
                    ' Above nrjTgt, the member is taken from the key's second part, so it is the
                    ' same for every field of this key and the Contains check keeps it from
                    ' repeating.
                    If DimPos > nrjTgt Then
                        'calcolo posizione N-Dim
                        Dim nTmp As Long
                        ' Peels the key's second part apart from the highest dimension down, using
                        ' dmkTgt values as divisors. Example: with nrdTgt 3, nrjTgt 1, dmkTgt(3) =
                        ' 20, dmkTgt(2) = 4 and Second = 47, d = 3 gives Truncate(47/20)+1 = 3,
                        ' and d = 2 gives the remainder 47-2*20 = 7, then Truncate(7/4)+1 = 2.
                        For d As Integer = nrdTgt To nrjTgt + 1 Step -1
                            If d = nrdTgt Then
                                ' The top dimension divides the whole value; the +1 makes the
                                ' result one-based.
                                nTmp = CLng(Math.Truncate(bKey.Second / dmkTgt(d)) + 1D)
                            Else
                                ' Lower dimensions first take the remainder left by the divisor of
                                ' the dimension just above, then divide by their own divisor, plus
                                ' 1.
                                nTmp = CLng(Math.Truncate((bKey.Second - Math.Truncate(bKey.Second / dmkTgt(d + 1)) * dmkTgt(d + 1)) / dmkTgt(d)) + 1D)
                            End If
                            ' The loop stops as soon as it reaches the requested dimension, so
                            ' lower dimensions are never computed.
                            If d = DimPos Then
                                iMember = CInt(nTmp) : Exit For
                            End If
                        Next
                    End If

                    ' Both filters must pass: InstatH on the key's second part and the InStatus
                    ' flag of the JarrModListTgt entry picked by the key's first part.
                    If InstatH(bKey.Second) AndAlso JarrModListTgt(bKey.First).InStatus Then
                        ' The map value is an index into the type-specific BAR5lst list, not the
                        ' data itself.
                        sLong = oDDvTgt.BAR5128.Item(bKey)
                        ' Starts at -1 so the first set bit moves it to 0, the first slot of vals.
                        s32 = -1
                        ' The four cases differ only in the list read and in how the bit array is
                        ' obtained; other types fall through and add nothing for the key.
                        Select Case oDDvTgt.typ
                            Case Is = TipBD.i_BIT
                                Dim bBit As BAR5typeS = oDDvTgt.BAR5lstS(sLong)
                                Dim TmpBAR As BitArray = bBit.BitArr
                                ' Fields run from 0 to h_FLD_UB. An unset bit skips the field
                                ' without advancing s32, which keeps vals aligned with set bits
                                ' only.
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        ' The stored value is used directly as a condition, so the
                                        ' field counts only when it converts to True.
                                        If bBit.vals(s32) Then
                                            ' The field must also be selected in the
                                            ' JarrModListTgt entry of the key's first part.
                                            If JarrModListTgt(bKey.First).SelJ(f) = 1 Then
                                                ' At or below nrjTgt, the member depends on the
                                                ' field, so it is recomputed for each field; a
                                                ' result of 0 from the helper is then dropped.
                                                If DimPos <= nrjTgt Then iMember = GetMembersBasedOnGetSidx(bKey.First, DimPos, f)
                                                ' Contains is a linear search, so the cost of this
                                                ' check grows with the length of the list.
                                                If iMember > 0 AndAlso Not out.Contains(iMember) Then out.Add(iMember)
                                            End If
                                        End If
                                    End If
                                Next
                            Case Is = TipBD.i_DBL
                                Dim bBit As BAR5typeD = oDDvTgt.BAR5lstD(sLong)
                                Dim TmpBAR As BitArray = bBit.BitArr
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        If bBit.vals(s32) Then
                                            If JarrModListTgt(bKey.First).SelJ(f) = 1 Then
                                                If DimPos <= nrjTgt Then iMember = GetMembersBasedOnGetSidx(bKey.First, DimPos, f)
                                                If iMember > 0 AndAlso Not out.Contains(iMember) Then out.Add(iMember)
                                            End If
                                        End If
                                    End If
                                Next
                            Case Is = TipBD.i_INT
                                Dim bBit As BAR5typeI = oDDvTgt.BAR5lstI(sLong)
                                ' Here the bit array is built from the bits member, while the
                                ' other cases read BitArr directly.
                                Dim TmpBAR As New BitArray(bBit.bits)
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        If bBit.vals(s32) Then
                                            If JarrModListTgt(bKey.First).SelJ(f) = 1 Then
                                                If DimPos <= nrjTgt Then iMember = GetMembersBasedOnGetSidx(bKey.First, DimPos, f)
                                                If iMember > 0 AndAlso Not out.Contains(iMember) Then out.Add(iMember)
                                            End If
                                        End If
                                    End If
                                Next
                            Case Is = TipBD.i_CHR
                                Dim bBit As BAR5typeC = oDDvTgt.BAR5lstC(sLong)
                                Dim TmpBAR As BitArray = bBit.BitArr
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        If bBit.vals(s32) Then
                                            If JarrModListTgt(bKey.First).SelJ(f) = 1 Then
                                                If DimPos <= nrjTgt Then iMember = GetMembersBasedOnGetSidx(bKey.First, DimPos, f)
                                                If iMember > 0 AndAlso Not out.Contains(iMember) Then out.Add(iMember)
                                            End If
                                        End If
                                    End If
                                Next
                        End Select
                    End If
                Next
            Else
                ' Same walk over the 64-bit map; decoding, filters and per-type cases match the
                ' 128-bit branch.
                For i As Integer = 0 To oDDvTgt.BAR5064.Count - 1
                    Dim bKey = oDDvTgt.BAR5064.tpKeys(i)
                    iMember = 0
                    If DimPos > nrjTgt Then
                        'calcolo posizione N-Dim
                        Dim nTmp As Long
                        For d As Integer = nrdTgt To nrjTgt + 1 Step -1
                            If d = nrdTgt Then
                                ' Same top-dimension division as in the 128-bit branch.
                                nTmp = CLng(Math.Truncate(bKey.Second / dmkTgt(d)) + 1D)
                            Else
                                ' Same remainder-then-divide step for the lower dimensions.
                                nTmp = CLng(Math.Truncate((bKey.Second - Math.Truncate(bKey.Second / dmkTgt(d + 1)) * dmkTgt(d + 1)) / dmkTgt(d)) + 1D)
                            End If
                            If d = DimPos Then
                                iMember = CInt(nTmp) : Exit For
                            End If
                        Next
                    End If

                    ' Same two filters as above, applied to the 64-bit key.
                    If InstatH(bKey.Second) AndAlso JarrModListTgt(bKey.First).InStatus Then
                        sLong = oDDvTgt.BAR5064.Item(bKey)
                        s32 = -1
                        Select Case oDDvTgt.typ
                            Case Is = TipBD.i_BIT
                                Dim bBit As BAR5typeS = oDDvTgt.BAR5lstS(sLong)
                                Dim TmpBAR As BitArray = bBit.BitArr
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        If bBit.vals(s32) Then
                                            If JarrModListTgt(bKey.First).SelJ(f) = 1 Then
                                                If DimPos <= nrjTgt Then iMember = GetMembersBasedOnGetSidx(bKey.First, DimPos, f)
                                                If iMember > 0 AndAlso Not out.Contains(iMember) Then out.Add(iMember)
                                            End If
                                        End If
                                    End If
                                Next
                            Case Is = TipBD.i_DBL
                                Dim bBit As BAR5typeD = oDDvTgt.BAR5lstD(sLong)
                                Dim TmpBAR As BitArray = bBit.BitArr
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        If bBit.vals(s32) Then
                                            If JarrModListTgt(bKey.First).SelJ(f) = 1 Then
                                                If DimPos <= nrjTgt Then iMember = GetMembersBasedOnGetSidx(bKey.First, DimPos, f)
                                                If iMember > 0 AndAlso Not out.Contains(iMember) Then out.Add(iMember)
                                            End If
                                        End If
                                    End If
                                Next
                            Case Is = TipBD.i_INT
                                Dim bBit As BAR5typeI = oDDvTgt.BAR5lstI(sLong)
                                ' As in the 128-bit branch, the integer case builds its bit array
                                ' from bits.
                                Dim TmpBAR As New BitArray(bBit.bits)
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        If bBit.vals(s32) Then
                                            If JarrModListTgt(bKey.First).SelJ(f) = 1 Then
                                                If DimPos <= nrjTgt Then iMember = GetMembersBasedOnGetSidx(bKey.First, DimPos, f)
                                                If iMember > 0 AndAlso Not out.Contains(iMember) Then out.Add(iMember)
                                            End If
                                        End If
                                    End If
                                Next
                            Case Is = TipBD.i_CHR
                                Dim bBit As BAR5typeC = oDDvTgt.BAR5lstC(sLong)
                                Dim TmpBAR As BitArray = bBit.BitArr
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        If bBit.vals(s32) Then
                                            If JarrModListTgt(bKey.First).SelJ(f) = 1 Then
                                                If DimPos <= nrjTgt Then iMember = GetMembersBasedOnGetSidx(bKey.First, DimPos, f)
                                                If iMember > 0 AndAlso Not out.Contains(iMember) Then out.Add(iMember)
                                            End If
                                        End If
                                    End If
                                Next
                        End Select

                    End If
                Next
            End If

            ' Holds each qualifying member once; empty when no key or field passed the checks.
            Return out
        End Function

        ''' <summary>
        ''' Turns a map key's first part and a field index into a member number for dimension
        ''' DimPos. With one dimension it is a one-based linear index. With more, it looks up a hash
        ''' value for the zero-based linear index in the DDj entry of oDDvTgt.CNJ and decodes the
        ''' position along DimPos with the same divide-and-remainder scheme used in
        ''' GetMembersBasedOn. Returns 0 when the hash lookup gives -1.
        ''' </summary>
        Public Function GetMembersBasedOnGetSidx(ByVal tpFirst As Integer,
                                                ByVal DimPos As Short,
                                                ByVal f As Short) As Integer
            ' Stays 0 only on the hash-miss path; otherwise it holds either the linear index or
            ' the decoded position.
            Dim iMember As Integer = 0

            'sommo alla modifica amica il delta (differenza) rispetto alla modifica target 
            If nrjTgt = 1 Then
                ' One-based linear index, and DimPos is not used. Example: tpFirst 2, h_FLD_NR 10,
                ' f 3 gives 2*10+3+1 = 24.
                iMember = tpFirst * oDDvTgt.h_FLD_NR + f + 1
            Else
                'modifica r = m (nella prima dim)/d (numero di campi nella riga della prima dim)
                iMember = tpFirst * oDDvTgt.h_FLD_NR + f
                ' The index computed just above has no +1, so it is zero-based and serves only as
                ' the lookup key for HshOf.
                Dim HshR As Decimal
                'calcolo codice hash della prima dim della modifica 
                If oDtb.DDj(oDDvTgt.CNJ).EngineBit = EngineBit.Bit128 Then
                    ' The DDj entry chosen by oDDvTgt.CNJ picks its own 128- or 64-bit map,
                    ' separately from oDDvTgt's EngineBit check.
                    HshR = oDtb.DDj(oDDvTgt.CNJ).JAR5128.HshOf(iMember)
                Else
                    HshR = oDtb.DDj(oDDvTgt.CNJ).JAR5064.HshOf(iMember)
                End If
                ' A hash of -1 returns 0, and GetMembersBasedOn drops it through its iMember > 0
                ' test.
                If HshR = (-1) Then Return 0

                ' Holds the divisor of the previous dimension; 0 marks the first pass through the
                ' loop.
                Dim RN_dim_appo As Decimal = 0D
                Dim HshR_dim_appo As Decimal
                'ricalcolo indice della modifica seguendo anche delta relativo ad analogia su dim amiche
                For d = nrjTgt To 1 Step -1
                    If RN_dim_appo = 0 Then
                        ' First pass: the top dimension divides the whole hash, plus 1 for a
                        ' one-based result.
                        HshR_dim_appo = Math.Truncate(HshR / dmkTgt(d)) + 1D
                        RN_dim_appo = dmkTgt(d)
                    Else
                        ' Later passes take the remainder by the previous dimension's divisor,
                        ' then divide by the current one.
                        HshR_dim_appo = Math.Truncate(HshR / RN_dim_appo)
                        HshR_dim_appo = HshR - HshR_dim_appo * RN_dim_appo
                        RN_dim_appo = dmkTgt(d)
                        HshR_dim_appo = Math.Truncate(HshR_dim_appo / RN_dim_appo) + 1D
                    End If
                    ' Returns on reaching DimPos, so dimensions below it are not decoded.
                    If d = DimPos Then
                        iMember = CInt(HshR_dim_appo)
                        Exit For
                    End If
                Next
            End If
            ' If DimPos is not in 1..nrjTgt, the loop never matches and the zero-based linear
            ' index is returned unchanged.
            Return iMember
        End Function

        ''' <summary>
        ''' Replays every entry of the target's MxDyn map that passes MxDynH into page buffers
        ''' through the AlignDo routines, then saves each buffered page with BAR5savePage. Afterward
        ''' it sets BAR5064MxDyn to Nothing, so that map must be rebuilt before anything reads it
        ''' again.
        ''' </summary>
        Public Sub MxDyn(ByVal oStm As COMMON_TYPES_NET.oStmType)

            ' Alias used by the T3 and large-bit cases to read map entries and call BAR5lstBitget.
            Dim oDB As TYPES_DB.DDvType = oDDvTgt
            ' Sized nrd+1, so positions 1..nrd can be used; the per-field loops overwrite only
            ' 1..nrjTgt, and higher positions keep whatever they hold after the MxDynH call.
            Dim indvA(oDDvTgt.Dims.nrd) As Integer
            ' Page index from the MxDyn map for the current key, used to pick the entry in the
            ' type-specific MxDyn list.
            Dim sLong As Long
            Dim s32 As Integer

            ' Page buffer keyed the way the write routines expect; only the dictionary that
            ' matches EngineBit is created, and the final save loop tests the same flag, so the
            ' other one is never used.
            Dim MyKeyBufferRec128 As Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Decimal), JOB_02.JOBAlignBufClass)
            Dim MyKeyBufferRec64 As Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Double), JOB_02.JOBAlignBufClass)

            ' Only an initial capacity hint; the dictionary still grows past it as more pages are
            ' buffered.
            Dim MyKeyBufferLen As Integer = BUF_LEN    'Default Value = 100
            If oDDvTgt.EngineBit = EngineBit.Bit128 Then
                MyKeyBufferRec128 = New Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Decimal), JOB_02.JOBAlignBufClass)(MyKeyBufferLen)
            Else
                MyKeyBufferRec64 = New Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Double), JOB_02.JOBAlignBufClass)(MyKeyBufferLen)
            End If

            If oDDvTgt.EngineBit = EngineBit.Bit128 Then
                ' Keys are visited by position through tpKeys, the same way GetMembersBasedOn
                ' walks its maps.
                For i As Integer = 0 To oDDvTgt.BAR5128MxDyn.Count - 1
                    Dim bKey = oDDvTgt.BAR5128MxDyn.tpKeys(i)
                    ' MxDynH gets the key's second part together with indvA before the per-field
                    ' loops fill positions 1..nrjTgt.
                    If MxDynH(bKey.Second, indvA) Then
                        sLong = oDDvTgt.BAR5128MxDyn.Item(bKey)
                        ' Starts at -1 so the first set bit reads vals(0).
                        s32 = -1
                        Select Case oDDvTgt.typ
                            Case Is = TipBD.i_BIT
                                ' Each case pairs a type with its own MxDyn list; types without a
                                ' case write nothing for the key.
                                Dim bBit = oDDvTgt.BAR5lstSMxDyn(sLong)
                                Dim TmpBAR As BitArray = bBit.BitArr
                                Dim f As Short = 0
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        ' TgtInBigValD is not declared here; it is set just before
                                        ' the write call, and that call is passed no value of its
                                        ' own.
                                        TgtInBigValD = bBit.vals(s32)

                                        ' Copies the coordinates of field f for dimensions
                                        ' 1..nrjTgt from the JarrModListBig entry of the key's
                                        ' first part.
                                        For dx = 1 To CShort(nrjTgt)
                                            Dim tmp = JarrModListBig(bKey.First).BigX(dx, f)
                                            indvA(dx) = tmp
                                        Next
                                        'Scrittura memoria
                                        AlignDo128Do(MyKeyBufferRec128, indvA, False, False, False)
                                        'FINE Scrittura memoria

                                    End If
                                Next
                            ' Same steps as the bit case, reading the double MxDyn list.
                            Case Is = TipBD.i_DBL
                                Dim bBit = oDDvTgt.BAR5lstDMxDyn(sLong)
                                Dim TmpBAR As BitArray = bBit.BitArr
                                Dim f As Short = 0
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        TgtInBigValD = bBit.vals(s32)

                                        For dx = 1 To CShort(nrjTgt)
                                            Dim tmp = JarrModListBig(bKey.First).BigX(dx, f)
                                            indvA(dx) = tmp
                                        Next
                                        'Scrittura memoria
                                        AlignDo128Do(MyKeyBufferRec128, indvA, False, False, False)
                                        'FINE Scrittura memoria

                                    End If
                                Next
                            ' The integer case builds its bit array from bits rather than reading
                            ' BitArr.
                            Case Is = TipBD.i_INT
                                Dim bBit = oDDvTgt.BAR5lstIMxDyn(sLong)
                                Dim TmpBAR As New BitArray(bBit.bits)
                                Dim f As Short = 0
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        TgtInBigValD = bBit.vals(s32)

                                        For dx = 1 To CShort(nrjTgt)
                                            Dim tmp = JarrModListBig(bKey.First).BigX(dx, f)
                                            indvA(dx) = tmp
                                        Next
                                        'Scrittura memoria
                                        AlignDo128Do(MyKeyBufferRec128, indvA, False, False, False)
                                        'FINE Scrittura memoria

                                    End If
                                Next
                            ' Same steps as the bit case, reading the character MxDyn list.
                            Case Is = TipBD.i_CHR
                                Dim bBit = oDDvTgt.BAR5lstCMxDyn(sLong)
                                Dim TmpBAR As BitArray = bBit.BitArr
                                Dim f As Short = 0
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        TgtInBigValD = bBit.vals(s32)

                                        For dx = 1 To CShort(nrjTgt)
                                            Dim tmp = JarrModListBig(bKey.First).BigX(dx, f)
                                            indvA(dx) = tmp
                                        Next
                                        'Scrittura memoria
                                        AlignDo128Do(MyKeyBufferRec128, indvA, False, False, False)
                                        'FINE Scrittura memoria

                                    End If
                                Next
                            ' Single and T1 share one list, and their value goes to the write call
                            ' as an argument instead of through TgtInBigValD.
                            Case Is = TipBD.i_SNG, Is = TipBD.i_T1
                                Dim bBit = oDDvTgt.BAR5lstT1MxDyn(sLong)
                                Dim TmpBAR As New BitArray(bBit.bits)
                                Dim f As Short = 0
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        ' Read only after s32 advances, so it is the packed value
                                        ' for this set bit.
                                        Dim TgtInBigValAlign = bBit.vals(s32)
                                        For dx = 1 To CShort(nrjTgt)
                                            Dim tmp As Integer = JarrModListBig(bKey.First).BigX(dx, f)
                                            indvA(dx) = tmp
                                        Next
                                        'Scrittura memoria
                                        AlignDo128DoObj(TgtInBigValAlign, MyKeyBufferRec128, indvA, False, False, False)
                                        'FINE Scrittura memoria
                                    End If
                                Next
                            ' Object values also go to AlignDo128DoObj as an argument.
                            Case Is = TipBD.i_OBJ
                                Dim bBit = oDDvTgt.BAR5lstGMxDyn(sLong)
                                Dim TmpBAR As New BitArray(bBit.bits)
                                Dim f As Short = 0
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        Dim TgtInBigValAlign = bBit.vals(s32)
                                        For dx = 1 To CShort(nrjTgt)
                                            Dim tmp As Integer = JarrModListBig(bKey.First).BigX(dx, f)
                                            indvA(dx) = tmp
                                        Next
                                        'Scrittura memoria
                                        AlignDo128DoObj(TgtInBigValAlign, MyKeyBufferRec128, indvA, False, False, False)
                                        'FINE Scrittura memoria
                                    End If
                                Next
                            ' T3 writes a built key string instead of the stored value, and only
                            ' for fields where RTrimT3 returns something.
                            Case Is = TipBD.i_T3
                                Dim bBit = oDDvTgt.BAR5lstT3MxDyn(sLong)
                                Dim TmpBAR As New BitArray(bBit.bits)
                                Dim f As Short = 0
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        ' Reads the same map entry as sLong, together with the
                                        ' page index and field number.
                                        Dim bVal = COMMON_GEN.RTrimT3(oStm, Nothing, oDDvTgt,
                                                                      oDB.BAR5128MxDyn.Item(bKey),
                                                                      bBit.pagIdx, f, 0, oStm.oLay.LayProps)
                                        ' A Nothing result skips the field before s32 is advanced,
                                        ' so s32 counts only the T3 fields that are actually
                                        ' written.
                                        If IsNothing(bVal) Then Continue For

                                        s32 += 1
                                        ' Fixed-width key: pagIdx padded to 10 digits, a dot, then
                                        ' f padded to 6 digits; pagIdx 42 and f 7 give
                                        ' "0000000042.000007".
                                        Dim Key0 As String = Format(bBit.pagIdx, "0000000000") & "." & Format(f, "000000")
                                        For dx = 1 To CShort(nrjTgt)
                                            Dim tmp As Integer = JarrModListBig(bKey.First).BigX(dx, f)
                                            indvA(dx) = tmp
                                        Next
                                        'Scrittura memoria
                                        AlignDo128DoObj(Key0, MyKeyBufferRec128, indvA, False, False, False)
                                        'FINE Scrittura memoria
                                    End If
                                Next
                        End Select

                    End If
                Next
            Else
                ' 64-bit counterpart of the loop above, using the 64-bit map and the AlignDo064
                ' routines; it also has cases for i_HI and i_BIG that the 128-bit branch lacks.
                For i As Integer = 0 To oDDvTgt.BAR5064MxDyn.Count - 1
                    Dim bKey = oDDvTgt.BAR5064MxDyn.tpKeys(i)
                    ' Same MxDynH filter, applied to the 64-bit key.
                    If MxDynH(bKey.Second, indvA) Then
                        sLong = oDDvTgt.BAR5064MxDyn.Item(bKey)
                        s32 = -1
                        Select Case oDDvTgt.typ
                            Case Is = TipBD.i_BIT
                                Dim bBit = oDDvTgt.BAR5lstSMxDyn(sLong)
                                Dim TmpBAR As BitArray = bBit.BitArr
                                Dim f As Short = 0
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        ' As in the 128-bit branch, the value is set in
                                        ' TgtInBigValD right before a write call that takes no
                                        ' value argument.
                                        TgtInBigValD = bBit.vals(s32)
                                        For dx = 1 To CShort(nrjTgt)
                                            Dim tmp = JarrModListBig(bKey.First).BigX(dx, f)
                                            indvA(dx) = tmp
                                        Next
                                        'Scrittura memoria
                                        AlignDo064Do(MyKeyBufferRec64, indvA, False, False, False)
                                        'FINE Scrittura memoria

                                    End If
                                Next
                            Case Is = TipBD.i_DBL
                                Dim bBit = oDDvTgt.BAR5lstDMxDyn(sLong)
                                Dim TmpBAR As BitArray = bBit.BitArr
                                Dim f As Short = 0
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        TgtInBigValD = bBit.vals(s32)
                                        For dx = 1 To CShort(nrjTgt)
                                            Dim tmp = JarrModListBig(bKey.First).BigX(dx, f)
                                            indvA(dx) = tmp
                                        Next
                                        'Scrittura memoria
                                        AlignDo064Do(MyKeyBufferRec64, indvA, False, False, False)
                                        'FINE Scrittura memoria

                                    End If
                                Next
                            ' The integer case again builds its bit array from bits.
                            Case Is = TipBD.i_INT
                                Dim bBit = oDDvTgt.BAR5lstIMxDyn(sLong)
                                Dim TmpBAR As New BitArray(bBit.bits)
                                Dim f As Short = 0
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        TgtInBigValD = bBit.vals(s32)
                                        For dx = 1 To CShort(nrjTgt)
                                            Dim tmp = JarrModListBig(bKey.First).BigX(dx, f)
                                            indvA(dx) = tmp
                                        Next
                                        'Scrittura memoria
                                        AlignDo064Do(MyKeyBufferRec64, indvA, False, False, False)
                                        'FINE Scrittura memoria

                                    End If
                                Next
                            Case Is = TipBD.i_CHR
                                Dim bBit = oDDvTgt.BAR5lstCMxDyn(sLong)
                                Dim TmpBAR As BitArray = bBit.BitArr
                                Dim f As Short = 0
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        TgtInBigValD = bBit.vals(s32)
                                        For dx = 1 To CShort(nrjTgt)
                                            Dim tmp = JarrModListBig(bKey.First).BigX(dx, f)
                                            indvA(dx) = tmp
                                        Next
                                        'Scrittura memoria
                                        AlignDo064Do(MyKeyBufferRec64, indvA, False, False, False)
                                        'FINE Scrittura memoria

                                    End If
                                Next
                            ' Single and T1 share one list and pass their value directly to
                            ' AlignDo064DoObj.
                            Case Is = TipBD.i_SNG, Is = TipBD.i_T1
                                Dim bBit = oDDvTgt.BAR5lstT1MxDyn(sLong)
                                Dim TmpBAR As New BitArray(bBit.bits)
                                Dim f As Short = 0
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        Dim TgtInBigValAlign = bBit.vals(s32)
                                        For dx = 1 To CShort(nrjTgt)
                                            Dim tmp As Integer = JarrModListBig(bKey.First).BigX(dx, f)
                                            indvA(dx) = tmp
                                        Next
                                        'Scrittura memoria
                                        AlignDo064DoObj(TgtInBigValAlign, MyKeyBufferRec64, indvA, False, False, False)
                                        'FINE Scrittura memoria

                                    End If
                                Next
                            ' Object values are passed directly, as in the 128-bit branch.
                            Case Is = TipBD.i_OBJ
                                Dim bBit = oDDvTgt.BAR5lstGMxDyn(sLong)
                                Dim TmpBAR As New BitArray(bBit.bits)
                                Dim f As Short = 0
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        s32 += 1
                                        Dim TgtInBigValAlign = bBit.vals(s32)
                                        For dx = 1 To CShort(nrjTgt)
                                            Dim tmp As Integer = JarrModListBig(bKey.First).BigX(dx, f)
                                            indvA(dx) = tmp
                                        Next
                                        'Scrittura memoria
                                        AlignDo064DoObj(TgtInBigValAlign, MyKeyBufferRec64, indvA, False, False, False)
                                        'FINE Scrittura memoria

                                    End If
                                Next
                            ' T3 follows the 128-bit logic: fields where RTrimT3 returns Nothing
                            ' are skipped, and the formatted page/field string is written.
                            Case Is = TipBD.i_T3
                                Dim bBit = oDDvTgt.BAR5lstT3MxDyn(sLong)
                                Dim TmpBAR As New BitArray(bBit.bits)
                                Dim f As Short = 0
                                For f = 0 To CShort(oDDvTgt.h_FLD_UB)
                                    If TmpBAR(f) Then
                                        Dim bVal = COMMON_GEN.RTrimT3(oStm, Nothing, oDDvTgt,
                                                                      oDB.BAR5064MxDyn.Item(bKey),
                                                                      bBit.pagIdx, f, 0, oStm.oLay.LayProps)
                                        If IsNothing(bVal) Then Continue For

                                        s32 += 1
                                        ' Same 10-digit page and 6-digit field layout as the
                                        ' 128-bit key.
                                        Dim Key0 As String = Format(bBit.pagIdx, "0000000000") & "." & Format(f, "000000")
                                        For dx = 1 To CShort(nrjTgt)
                                            Dim tmp As Integer = JarrModListBig(bKey.First).BigX(dx, f)
                                            indvA(dx) = tmp
                                        Next
                                        'Scrittura memoria
                                        AlignDo064DoObj(Key0, MyKeyBufferRec64, indvA, False, False, False)
                                        'FINE Scrittura memoria
                                    End If
                                Next
                            ' Keys of this type still pass the filters but write nothing, so no
                            ' page is buffered for them.
                            Case Is = TipBD.i_HI
                                'non ammesso MxDyn

                            Case Is = TipBD.i_BIG
                                Dim bBig = oDDvTgt.BAR5lstBitMxDyn(sLong)
                                ' The bit set is fetched with BAR5lstBitget from the map entry of
                                ' this key, not from the list entry read by index.
                                Dim Val = oDB.BAR5lstBitget(oDB.BAR5064MxDyn(bKey), Nothing)
                                ' The loop below reads bits 0 to 2047, so this array must hold at
                                ' least 2048 bits.
                                Dim TmpBAR As New BitArray(Val.bits)
                                Dim f As Short = 0

                                ' Uses a fixed range of 2048 positions instead of h_FLD_UB, and
                                ' there is no s32 counter because no packed value is read.
                                For f = 0 To 2047
                                    If TmpBAR(f) Then
                                        ' Only the first coordinate is filled; positions 2 and
                                        ' above keep what they held after MxDynH.
                                        indvA(1) = JarrModListBig(bKey.First).BigX(1, f)
                                        ' Coordinates that are zero or negative are skipped, so
                                        ' only positive ones reach AlignDo064DoMXC.
                                        If indvA(1) > 0 Then
                                            'scrittura memoria MXC
                                            AlignDo064DoMXC(MyKeyBufferRec64, indvA, False, False, False)
                                            'FINE Scrittura memoria
                                        End If
                                    End If
                                Next
                        End Select

                    End If
                Next
            End If

            'scrittura pagine su DB
            If oDDvTgt.EngineBit = EngineBit.Bit128 Then
                'scrive le pagine sul Database
                For Each Key As BoardUtilities.TypedPairFast(Of Integer, Decimal) In MyKeyBufferRec128.Keys
                    ' Each buffered page is saved once with its boolX and wrecX; the 128-bit key
                    ' goes in the slot after the empty 64-bit one.
                    oDDvTgt.BAR5savePage(oStm, Nothing, Key, MyKeyBufferRec128(Key).boolX, MyKeyBufferRec128(Key).wrecX, True, False, False)
                Next
            Else
                'scrive le pagine sul Database
                For Each Key As BoardUtilities.TypedPairFast(Of Integer, Double) In MyKeyBufferRec64.Keys
                    ' The 64-bit key takes the first key slot and the 128-bit slot is Nothing, the
                    ' reverse of the call above.
                    oDDvTgt.BAR5savePage(oStm, Key, Nothing, MyKeyBufferRec64(Key).boolX, MyKeyBufferRec64(Key).wrecX, True, False, False)
                Next
            End If

            'Azzera puntatore a mappa inversa MxDyn per risparmiare memoria
            oDDvTgt.BAR5064MxDyn = Nothing
        End Sub

    End Class

End Module
