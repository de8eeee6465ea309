' Merges one buffer of read pages into the in-memory store of a DDv. Each page carries a key pair
' (Jbuf, Pbuf128) and a row of field values, held in the typed buffer that matches oDDv.typ. A
' page with a new key becomes a compact record appended to the per-type list (BAR5lstS, D, I, C,
' T1, G or T3), and BAR5128 maps the key to that list position. A page with a known key updates
' its record in place, replacing or summing values according to oStm.oFrx.DataReadMode. When the
' process is a slave data provider working on the biggest non-temporary DDv, set values are also
' copied into a cube delta from ClusterModule, and the public wrapper runs ReadGo4Esegui064BUF_Hdo
' directly or under oDDv's lock and signals.
Imports COMMON_GEN
Imports COMMON_TYPES_NET
Imports System.Runtime.InteropServices
Imports BoardUtilities

Partial Public Module FRX_00


    ''' <summary>
    ''' legge UN frame nel contesto del Database Virtuale DB..DDx ospitato Foglio DB.Frms(DV_index)
    ''' </summary>
    ''' <param name="frI">indice (base 0) del frame da leggere</param>
    Private Sub ReadGo4Esegui128BUF_Hdo(ByVal oStm As oStmType, ByVal frI As Integer,
                          ByVal oDDv As DDvType, ByVal oBuf As THREADS.oBufType)
#Region "Carica i DB del file Frx (*.mea) e come struttura dati interna mantiene"

        ' LOADING > 
        '
        ' creano le liste BAR5lstx (castings);    per la gestione della chiave in memoria provvede la collection  
        Dim oDtb As oDtbType = oStm.oDtb

#End Region

        ' 
        ' FASE 1 : LOADING dei CASTINGS, (l'update del databuffer avviene in Fase 2)
        Dim fldI As Integer
        ' PageVRB is the number of filled pages. Pages are addressed from 1 to BufVrb inclusive,
        ' so a count of zero skips the loop and leaves oDDv untouched.
        Dim BufVrb As Short = oBuf.PageVRB
        ' fccI walks the full field layout from 0 to h_FLD_UB. fldI tracks the matching slot in
        ' the compact vals array, which holds only the fields whose bit is set.
        Dim fccI As Short

        ' K is the record key: the page's Jbuf integer paired with its Pbuf128 decimal. Two pages
        ' with the same pair address the same record, whether they come in one buffer or in
        ' different buffers.
        Dim K As BoardUtilities.TypedPairFast(Of Integer, Decimal) ' 20180521

        ' ab is True when the key is not yet in BAR5128, which selects the insert branch;
        ' otherwise the existing record is merged.
        Dim ab As Boolean
        Dim tmpCubDltBitsAndValue As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType

        ' The process counts as a data provider only when the stream's database is a slave and the
        ' shared slave setting includes DataProvider.
        Dim amDataProvider As Boolean = oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider
        ' Cube work happens only for a data provider on the biggest DDv that is not a temporary
        ' local cube. Otherwise tmpCubDltBitsAndValue is neither fetched nor written anywhere
        ' below.
        Dim UpdateCube As Boolean = (amDataProvider AndAlso oDDv.iBiggest AndAlso Not oDDv.tmpLocalCube) ' 20170831

        Dim sPage As Short = 1
        ' One page yields one record insert or one record update, in page order. A key repeated
        ' later in the same buffer therefore finds the record the earlier page created.
        While sPage <= BufVrb
            ' The key is built fresh for every page, so the lookup, the dictionary Add and the
            ' cube fetch all use this page's pair.
            K = New TypedPairFast(Of Integer, Decimal)(oBuf.Jbuf(sPage), oBuf.Pbuf128(sPage))
            ab = Not oDDv.BAR5128.ContainsKey(K)

            If UpdateCube Then
                ' The cube delta for this key is fetched before any field is processed, so the
                ' per-field loops below can mark each set field's bit and value in it.
                tmpCubDltBitsAndValue = ClusterModule.GetMyBitsAndValues(oStm, oDDv, K, Nothing)
            End If

            If ab Then
                ' The BitArray has one bit per field, h_FLD_NR long. All bits start False, and a
                ' bit becomes True only for a field the page fills.
                Dim BitArr As New BitArray(oDDv.h_FLD_NR)
                ' fldI starts at -1 so that counting the set fields leaves it at count minus one,
                ' which is the upper bound VB needs to declare an array of count elements.
                fldI = -1
                ' Only the typed buffer matching oDDv.typ is read; the page's other Fbuf arrays
                ' are ignored.
                Select Case oDDv.typ
                    Case FisDataTypeEnum.tipS
                        Dim element As New BAR5typeS(oDDv.h_FLD_UB_bytes)
                        With element
                            With BufVrb
                                ' step: 1·> converte le Ptr.Fld in NotNull.Fld
                                fccI = 0
                                ' In the first pass a field counts as present when its value is
                                ' non-zero. Example: values 0, 3.5, 0, 2 give bits F,T,F,T and
                                ' leave fldI at 1.
                                While fccI <= oDDv.h_FLD_UB
                                    BitArr(CInt(fccI)) = (oBuf.FbufS(sPage).f(CInt(fccI)) <> 0.0)
                                    fldI += CInt(If(BitArr(CInt(fccI)), 1, 0))
                                    fccI += 1US
                                End While
                                ' step: 2·> legge elements in struct. castati
                                element.BitArr = BitArr
                                ' New Single(fldI) declares upper bound fldI, so fldI = 1 gives
                                ' two slots. When no field is set, fldI is -1 and the array is
                                ' empty, yet the record is still stored under its key.
                                element.vals = New Single(fldI) {}
                                ' fldI is reset so the second pass reaches slot 0 at the first set
                                ' field.
                                fldI = -1


                                fccI = 0
                                ' The second pass copies set fields, in ascending field order,
                                ' into consecutive vals slots. In the example, field 1 goes to
                                ' vals(0) and field 3 to vals(1); the update branch relies on this
                                ' ordering to find a field's slot.
                                While fccI <= oDDv.h_FLD_UB
                                    If (BitArr(fccI)) Then
                                        fldI += 1
                                        element.vals(fldI) = CType(oBuf.FbufS(sPage).f(CInt(fccI)), Single)

                                        If UpdateCube Then
                                            ' The cube delta is indexed by full field position,
                                            ' not by compact slot.
                                            tmpCubDltBitsAndValue.Bits(fccI) = True
                                            tmpCubDltBitsAndValue.wrecX(fccI) = element.vals(fldI)
                                        End If

                                    End If

                                    fccI += 1US
                                End While
                                ' store in BAR5lstS
                                element.pos = oDDv.BAR5lstS.Count
                                ' pos is read from Count before the Add, so it equals the index
                                ' the record gets in the list, and BAR5128 maps the key to that
                                ' index. The ab check showed the key absent, so this Add never
                                ' meets a duplicate.
                                oDDv.BAR5lstS.Add(element)

                                ' Gestione dei recordset FBUF / Record in DB
                                oDDv.BAR5128.Add(K, element.pos)
                            End With
                        End With
                    Case FisDataTypeEnum.tipD
                        ' tipD uses the same two-pass build as tipS, with Double values; the
                        ' element keeps the BitArray object itself.
                        Dim element As New BAR5typeD(oDDv.h_FLD_UB_bytes)
                        With element
                            With BufVrb
                                ' step: 1·> converte le Ptr.Fld in NotNull.Fld
                                fccI = 0
                                While fccI <= oDDv.h_FLD_UB
                                    BitArr(CInt(fccI)) = (oBuf.FbufD(sPage).f(CInt(fccI)) <> 0.0)
                                    fldI += CInt(If(BitArr(CInt(fccI)), 1, 0))
                                    fccI += 1US
                                End While
                                ' step: 2·> legge elements in struct. castati
                                element.BitArr = BitArr
                                element.vals = New Double(fldI) {}
                                fldI = -1


                                fccI = 0
                                While fccI <= oDDv.h_FLD_UB
                                    If (BitArr(fccI)) Then
                                        fldI += 1
                                        element.vals(fldI) = CType(oBuf.FbufD(sPage).f(CInt(fccI)), Double)

                                        If UpdateCube Then
                                            tmpCubDltBitsAndValue.Bits(fccI) = True
                                            tmpCubDltBitsAndValue.wrecX(fccI) = element.vals(fldI)
                                        End If

                                    End If

                                    fccI += 1US
                                End While
                                ' store in BAR5lstD
                                element.pos = oDDv.BAR5lstD.Count
                                oDDv.BAR5lstD.Add(element)
                                ' Gestione dei recordset FBUF / Record in DB
                                oDDv.BAR5128.Add(K, element.pos)
                            End With
                        End With


                    Case FisDataTypeEnum.tipI
                        ' tipI does not keep the BitArray object. It copies the bits into
                        ' element.bits, whose size comes from h_FLD_UB_bytes, and the update
                        ' branch rebuilds a BitArray from those bits.
                        Dim element As New BAR5typeI(oDDv.h_FLD_UB_bytes)
                        With element
                            With BufVrb
                                ' step: 1·> converte le Ptr.Fld in NotNull.Fld
                                fccI = 0
                                While fccI <= oDDv.h_FLD_UB
                                    ' Zero of the buffer's unsigned type marks an absent field.
                                    BitArr(CInt(fccI)) = (oBuf.FbufI(sPage).f(CInt(fccI)) <> 0US)
                                    fldI += CInt(If(BitArr(CInt(fccI)), 1, 0))
                                    fccI += 1US
                                End While
                                ' step: 2·> legge elements in struct. castati
                                BitArr.CopyTo(element.bits, 0)
                                element.vals = New Short(fldI) {}
                                fldI = -1


                                fccI = 0
                                While fccI <= oDDv.h_FLD_UB
                                    If (BitArr(CInt(fccI))) Then
                                        fldI += 1
                                        ' Each present value is narrowed to Short when stored.
                                        element.vals(fldI) = CType(oBuf.FbufI(sPage).f(CInt(fccI)), Short)
                                        If UpdateCube Then
                                            tmpCubDltBitsAndValue.Bits(fccI) = True
                                            tmpCubDltBitsAndValue.wrecX(fccI) = element.vals(fldI)
                                        End If

                                    End If


                                    fccI += 1US
                                End While
                                ' store in BAR5lstI
                                element.pos = oDDv.BAR5lstI.Count
                                oDDv.BAR5lstI.Add(element)

                                ' Gestione dei recordset FBUF / Record in DB
                                oDDv.BAR5128.Add(K, element.pos)
                            End With
                        End With
                    Case FisDataTypeEnum.tipC
                        Dim element As New BAR5typeC(oDDv.h_FLD_UB_bytes)
                        With element
                            With BufVrb
                                ' step: 1·> converte le Ptr.Fld in NotNull.Fld
                                fccI = 0
                                While fccI <= oDDv.h_FLD_UB
                                    ' The presence test uses the raw buffer value, before the
                                    ' scaling applied below.
                                    BitArr(CInt(fccI)) = (oBuf.FbufC(sPage).f(CInt(fccI)) <> 0.0)
                                    fldI += CInt(If(BitArr(CInt(fccI)), 1, 0))
                                    fccI += 1US
                                End While
                                ' step: 2·> legge elements in struct. castati
                                element.BitArr = BitArr
                                element.vals = New Double(fldI) {}
                                fldI = -1


                                fccI = 0
                                While fccI <= oDDv.h_FLD_UB
                                    If (BitArr(CInt(fccI))) Then
                                        fldI += 1
                                        ' Stored values are the buffer value times 10000; for
                                        ' example, 1.2345 becomes 12345.0. The update branch
                                        ' applies the same factor, so stored and incoming values
                                        ' stay on one scale.
                                        element.vals(fldI) = CType(oBuf.FbufC(sPage).f(CInt(fccI)) * 10000.0R, Double)
                                        If UpdateCube Then
                                            tmpCubDltBitsAndValue.Bits(fccI) = True
                                            tmpCubDltBitsAndValue.wrecX(fccI) = element.vals(fldI)
                                        End If

                                    End If


                                    fccI += 1US
                                End While
                                ' store in BAR5lstC
                                element.pos = oDDv.BAR5lstC.Count
                                oDDv.BAR5lstC.Add(element)
                                ' Gestione dei recordset FBUF / Record in DB
                                oDDv.BAR5128.Add(K, element.pos)
                            End With
                        End With

                    Case FisDataTypeEnum.tipT1
                        Dim element As New BAR5typeT1(oDDv.h_FLD_UB_bytes)
                        With element
                            With BufVrb
                                ' step: 1·> converte le Ptr.Fld in NotNull.Fld
                                fccI = 0
                                While fccI <= oDDv.h_FLD_UB
                                    ' A text field is present when its value after RTrimT1 is
                                    ' neither Nothing nor empty. The value stored below is the
                                    ' untrimmed buffer string.
                                    BitArr(CInt(fccI)) = Not String.IsNullOrEmpty(RTrimT1(oBuf.FbufT1(sPage).f(CInt(fccI))))
                                    fldI += CInt(If(BitArr(CInt(fccI)), 1, 0))
                                    fccI += 1US
                                End While
                                ' step: 2·> legge elements in struct. castati
                                BitArr.CopyTo(element.bits, 0)
                                element.vals = New String(fldI) {}
                                fldI = -1


                                fccI = 0
                                While fccI <= oDDv.h_FLD_UB
                                    If (BitArr(CInt(fccI))) Then
                                        fldI += 1
                                        element.vals(fldI) = CType(oBuf.FbufT1(sPage).f(CInt(fccI)), String)
                                        If UpdateCube Then
                                            tmpCubDltBitsAndValue.Bits(fccI) = True
                                            tmpCubDltBitsAndValue.wrecX(fccI) = element.vals(fldI)
                                        End If

                                    End If


                                    fccI += 1US
                                End While
                                ' store in BAR5lstT1
                                element.pos = oDDv.BAR5lstT1.Count
                                oDDv.BAR5lstT1.Add(element)
                                ' Gestione dei recordset FBUF / Record in DB
                                oDDv.BAR5128.Add(K, element.pos)
                            End With
                        End With


                    Case FisDataTypeEnum.tipG
                        Dim element As New BAR5typeG(oDDv.h_FLD_UB_bytes)
                        With element
                            With BufVrb
                                ' step: 1·> converte le Ptr.Fld in NotNull.Fld
                                fccI = 0
                                While fccI <= oDDv.h_FLD_UB
                                    ' DateTime.MinValue marks an absent date field.
                                    BitArr(CInt(fccI)) = (oBuf.FbufG(sPage).f(CInt(fccI)) <> DateTime.MinValue)
                                    fldI += CInt(If(BitArr(CInt(fccI)), 1, 0))
                                    fccI += 1US
                                End While
                                ' step: 2·> legge elements in struct. castati
                                BitArr.CopyTo(element.bits, 0)
                                element.vals = New DateTime(fldI) {}
                                fldI = -1


                                fccI = 0
                                While fccI <= oDDv.h_FLD_UB
                                    If (BitArr(CInt(fccI))) Then
                                        fldI += 1
                                        element.vals(fldI) = CType(oBuf.FbufG(sPage).f(CInt(fccI)), DateTime)
                                        If UpdateCube Then
                                            tmpCubDltBitsAndValue.Bits(fccI) = True
                                            tmpCubDltBitsAndValue.wrecX(fccI) = element.vals(fldI)
                                        End If

                                    End If


                                    fccI += 1US
                                End While
                                ' store in BAR5lstG
                                element.pos = oDDv.BAR5lstG.Count
                                oDDv.BAR5lstG.Add(element)
                                ' Gestione dei recordset FBUF / Record in DB
                                oDDv.BAR5128.Add(K, element.pos)
                            End With
                        End With

                    Case FisDataTypeEnum.tipB
                        ' Each new blob record takes the next BlobPagIdx. That index is kept in
                        ' element.pagIdx, so later updates for the same key write to the same blob
                        ' page.
                        oDDv.BlobPagIdx += +1
                        Dim element As New BAR5typeT3(oDDv.h_FLD_UB_bytes)

                        With element
                            With BufVrb
                                fccI = 0
                                While fccI <= oDDv.h_FLD_UB
                                    ' Blob presence comes from the FbufT3 flags, not from the blob
                                    ' data in FbufB.
                                    BitArr(CInt(fccI)) = (oBuf.FbufT3(sPage).f(CInt(fccI)) <> 0)
                                    fldI += CInt(If(BitArr(CInt(fccI)), 1, 0))
                                    fccI += 1US
                                End While

                                ' No vals array is built. Blob content goes to SetThisBLOB for
                                ' each present field, together with the page index, the field
                                ' index and 255.
                                BitArr.CopyTo(element.bits, 0)
                                fldI = -1
                                fccI = 0

                                While fccI <= oDDv.h_FLD_UB

                                    If (BitArr(CInt(fccI))) Then
                                        fldI += 1
                                        ' Here fldI only counts the blob fields; it does not
                                        ' address any storage.
                                        SetThisBLOB(oStm, oDDv, oDDv.BlobPagIdx, fccI, 255, oBuf.FbufB(sPage).f(CInt(fccI)))


                                    End If
                                    fccI += 1US
                                End While
                                ' As with the other types, the key maps to the record's index in
                                ' its list.
                                element.pos = oDDv.BAR5lstT3.Count
                                element.pagIdx = oDDv.BlobPagIdx
                                oDDv.BAR5lstT3.Add(element)
                                oDDv.BAR5128.Add(K, element.pos)

                            End With

                        End With

                    ' Other data types store nothing, not even the key. A later page with the same
                    ' key therefore reaches the insert branch again.
                    Case Else
                End Select
            Else

                ' step: 2·> UPDATE dei castings 
                fldI = -1 ' indice del prossimo result FLD in castings arrays and BitArray
                ' In the update branch, fldI restarts at -1 and advances once per set bit. At each
                ' set field it therefore points to that field's slot in vals.
                Select Case oDDv.typ
                    Case FisDataTypeEnum.tipS
                        ' ottiene l'indice in base0 'sopra specificato' .. 
                        ' .. del gruppo di valori e bit mantenuti x ogni campo in barLST  
                        Dim fldValPos As Long = oDDv.BAR5128(K)
                        ' le istanze non sono delle classi come BAR5 i bar5typ sono Structures
                        Dim element As BAR5typeS = oDDv.BAR5lstS(fldValPos)
                        ' BitArr is the element's own BitArray object, so bits set below change
                        ' the stored record's bits directly.
                        Dim BitArr As BitArray = element.BitArr
                        fccI = 0
                        While fccI <= oDDv.h_FLD_UB

                            ' step: controllo se il campo è traversato dal frame (= è a valori non nulli)
                            If (BitArr(CInt(fccI))) Then
                                fldI += 1
                                ' Merge replaces the stored value with the page value, and any
                                ' other DataReadMode adds it. Example: stored 2 and incoming 3
                                ' give 3 in Merge and 5 otherwise. In Merge an incoming zero
                                ' overwrites the value while the bit stays set.
                                If oStm.oFrx.DataReadMode = DataReadModeEnum.Merge Then
                                    ' SOSTITUISCE nuovo val al posto di quello nella COL.campo corrente
                                    element.vals(fldI) = CType(oBuf.FbufS(sPage).f(CInt(fccI)), Single)

                                Else

                                    ' SOMMA nuovo val a quello PRECEDENTE nella COL.campo corrente 
                                    element.vals(fldI) = CType(element.vals(fldI) + oBuf.FbufS(sPage).f(CInt(fccI)), Single)
                                End If
                            Else

                                ' A zero value for an absent field leaves the record unchanged.
                                If (oBuf.FbufS(sPage).f(CInt(fccI)) = 0.0R) Then
                                Else
                                    ' Setting the bit first keeps bits and vals in step. After
                                    ' fldI += 1, fldI is the slot the new field takes between its
                                    ' set neighbours.
                                    BitArr(CInt(fccI)) = True
                                    fldI += 1
                                    ' ReDim Preserve with upper bound Length grows the array by
                                    ' one and keeps the existing values. The result is a new
                                    ' array, so the structure must be written back later.
                                    ReDim Preserve element.vals(element.vals.Length)
                                    ' Array.Copy shifts the slots from fldI onward one place
                                    ' right. Example: bits F,T,F,T with vals a,b and a new value c
                                    ' in field 2; fldI becomes 1, vals grows to a,b,0, the copy
                                    ' gives a,b,b and the store gives a,c,b.
                                    Array.Copy(element.vals, fldI, element.vals, fldI + 1, element.vals.Length - fldI - 1)
                                    element.vals(fldI) = CType(oBuf.FbufS(sPage).f(CInt(fccI)), Single) '20160331
                                End If
                            End If


                            ' The cube delta gets the field's value after the merge for every set
                            ' field, including fields that were already set before this page.
                            If UpdateCube AndAlso BitArr(CInt(fccI)) Then
                                tmpCubDltBitsAndValue.Bits(fccI) = True
                                tmpCubDltBitsAndValue.wrecX(fccI) = element.vals(fldI)
                            End If

                            fccI += 1US
                        End While
                        element.BitArr = BitArr
                        ' element is a structure copy taken from the list, and vals may now be a
                        ' new array. Writing the copy back at fldValPos is what makes the growth
                        ' and the new values persist.
                        oDDv.BAR5lstS(fldValPos) = element

                    Case FisDataTypeEnum.tipD

                        ' ottiene l'indice in base0 'sopra specificato' .. 
                        ' .. del gruppo di valori e bit mantenuti x ogni campo in barLST  
                        Dim fldValPos As Long = oDDv.BAR5128(K)
                        ' le istanze non sono delle classi come BAR5 i bar5typ sono Structures
                        Dim element As BAR5typeD = oDDv.BAR5lstD(fldValPos)
                        ' tipD follows the same update logic as tipS, but with Double values.
                        Dim BitArr As BitArray = element.BitArr
                        fccI = 0
                        While fccI <= oDDv.h_FLD_UB

                            ' step: controllo se il campo è traversato dal frame (= è a valori non nulli)

                            If (BitArr(CInt(fccI))) Then
                                fldI += 1
                                If oStm.oFrx.DataReadMode = DataReadModeEnum.Merge Then
                                    ' SOSTITUISCE nuovo val al posto di quello nella COL.campo corrente
                                    element.vals(fldI) = CType(oBuf.FbufD(sPage).f(CInt(fccI)), Double)

                                Else

                                    ' SOMMA nuovo val a quello PRECEDENTE nella COL.campo corrente 
                                    element.vals(fldI) = CType(element.vals(fldI) + oBuf.FbufD(sPage).f(CInt(fccI)), Double)
                                End If
                            Else

                                If (oBuf.FbufD(sPage).f(CInt(fccI)) = 0.0R) Then
                                Else
                                    BitArr(CInt(fccI)) = True
                                    fldI += 1
                                    ReDim Preserve element.vals(element.vals.Length)
                                    Array.Copy(element.vals, fldI, element.vals, fldI + 1, element.vals.Length - fldI - 1)
                                    element.vals(fldI) = oBuf.FbufD(sPage).f(CInt(fccI))
                                End If
                            End If

                            If UpdateCube AndAlso BitArr(CInt(fccI)) Then
                                tmpCubDltBitsAndValue.Bits(fccI) = True
                                tmpCubDltBitsAndValue.wrecX(fccI) = element.vals(fldI)
                            End If

                            fccI += 1US
                        End While
                        element.BitArr = BitArr
                        oDDv.BAR5lstD(fldValPos) = element

                    Case FisDataTypeEnum.tipI

                        ' ottiene l'indice in base0 'sopra specificato' .. 
                        ' .. del gruppo di valori e bit mantenuti x ogni campo in barLST  
                        Dim fldValPos As Long = oDDv.BAR5128(K)
                        ' le istanze non sono delle classi come BAR5 i bar5typ sono Structures
                        Dim element As BAR5typeI = oDDv.BAR5lstI(CInt(fldValPos))
                        ' For this type the bits live in element.bits, so a working BitArray is
                        ' built from them. Changes reach the record only through the CopyTo and
                        ' the write-back at the end.
                        Dim BitArr As New BitArray(element.bits)
                        fccI = 0
                        While fccI <= oDDv.h_FLD_UB
                            ' step: controllo se il campo è traversato dal frame (= è a valori non nulli)
                            If (BitArr(CInt(fccI))) Then
                                fldI += 1
                                ' In sum mode the result is converted to Short. CType raises an
                                ' OverflowException when the sum falls outside the Short range, as
                                ' VB checks integer overflow by default.
                                If oStm.oFrx.DataReadMode = DataReadModeEnum.Merge Then
                                    ' SOSTITUISCE nuovo val al posto di quello nella COL.campo corrente
                                    element.vals(fldI) = CType(oBuf.FbufI(sPage).f(CInt(fccI)), Short)

                                Else

                                    ' SOMMA nuovo val a quello PRECEDENTE nella COL.campo corrente 
                                    element.vals(fldI) = CType(element.vals(fldI) + oBuf.FbufI(sPage).f(CInt(fccI)), Short)
                                End If
                            Else

                                ' A zero value for an absent field adds nothing.
                                If (oBuf.FbufI(sPage).f(CInt(fccI)) = 0US) Then
                                Else
                                    BitArr(CInt(fccI)) = True
                                    fldI += 1
                                    ReDim Preserve element.vals(element.vals.Length)
                                    Array.Copy(element.vals, fldI, element.vals, fldI + 1, element.vals.Length - fldI - 1)
                                    element.vals(fldI) = CType(oBuf.FbufI(sPage).f(CInt(fccI)), Short)
                                End If
                            End If
                            If UpdateCube AndAlso BitArr(CInt(fccI)) Then
                                tmpCubDltBitsAndValue.Bits(fccI) = True
                                tmpCubDltBitsAndValue.wrecX(fccI) = element.vals(fldI)
                            End If
                            fccI += 1US
                        End While
                        ' The updated bits are copied back into the structure before it is stored
                        ' again in the list.
                        BitArr.CopyTo(element.bits, 0)
                        oDDv.BAR5lstI(CInt(fldValPos)) = element

                    Case FisDataTypeEnum.tipC

                        ' ottiene l'indice in base0 'sopra specificato' .. 
                        ' .. del gruppo di valori e bit mantenuti x ogni campo in barLST  
                        Dim fldValPos As Long = oDDv.BAR5128(K)
                        ' le istanze non sono delle classi come BAR5 i bar5typ sono Structures
                        Dim element As BAR5typeC = oDDv.BAR5lstC(fldValPos)
                        Dim BitArr As BitArray = element.BitArr
                        fccI = 0
                        While fccI <= oDDv.h_FLD_UB

                            ' step: controllo se il campo è traversato dal frame (= è a valori non nulli)
                            If (BitArr(CInt(fccI))) Then
                                fldI += 1
                                ' The incoming value is scaled by 10000 before it replaces or is
                                ' added. For example, a stored 12345 plus an incoming 0.0001 gives
                                ' 12346.
                                If oStm.oFrx.DataReadMode = DataReadModeEnum.Merge Then
                                    ' SOSTITUISCE nuovo val al posto di quello nella COL.campo corrente
                                    element.vals(fldI) = CType(oBuf.FbufC(sPage).f(CInt(fccI)) * 10000.0R, Double)

                                Else
                                    '
                                    ' SOMMA nuovo val a quello PRECEDENTE nella COL.campo corrente 
                                    element.vals(fldI) = CType(element.vals(fldI) + oBuf.FbufC(sPage).f(CInt(fccI)) * 10000.0R, Double)
                                End If

                            Else

                                ' The zero test is on the unscaled buffer value.
                                If (oBuf.FbufC(sPage).f(CInt(fccI)) = 0.0R) Then
                                Else
                                    BitArr(CInt(fccI)) = True
                                    fldI += 1
                                    ReDim Preserve element.vals(element.vals.Length)
                                    Array.Copy(element.vals, fldI, element.vals, fldI + 1, element.vals.Length - fldI - 1)
                                    '20160522
                                    element.vals(fldI) = CType(oBuf.FbufC(sPage).f(CInt(fccI)) * 10000.0R, Double)

                                End If
                            End If


                            If UpdateCube AndAlso BitArr(CInt(fccI)) Then
                                tmpCubDltBitsAndValue.Bits(fccI) = True
                                tmpCubDltBitsAndValue.wrecX(fccI) = element.vals(fldI)
                            End If

                            fccI += 1US
                        End While
                        element.BitArr = BitArr
                        oDDv.BAR5lstC(fldValPos) = element

                    Case FisDataTypeEnum.tipT1

                        ' ottiene l'indice in base0 'sopra specificato' .. 
                        ' .. del gruppo di valori e bit mantenuti x ogni campo in barLST  
                        Dim fldValPos As Long = oDDv.BAR5128(K)
                        ' le istanze non sono delle classi come BAR5 i bar5typ sono Structures
                        Dim element As BAR5typeT1 = oDDv.BAR5lstT1(CInt(fldValPos))
                        Dim BitArr As New BitArray(element.bits)
                        fccI = 0
                        While fccI <= oDDv.h_FLD_UB
                            ' step: controllo se il campo è traversato dal frame (= è a valori non nulli)
                            If (BitArr(CInt(fccI))) Then

                                fldI += 1
                                ' Text is never summed. In both modes a non-empty incoming string
                                ' replaces the stored one, and an empty one keeps it.
                                If Not String.IsNullOrEmpty(RTrimT1(oBuf.FbufT1(sPage).f(CInt(fccI)))) Then
                                    element.vals(fldI) = CType(oBuf.FbufT1(sPage).f(CInt(fccI)), String)
                                End If

                            Else

                                ' An empty string leaves an absent text field absent; otherwise a
                                ' slot is inserted exactly as for numbers.
                                If Not String.IsNullOrEmpty(RTrimT1(oBuf.FbufT1(sPage).f(CInt(fccI)))) Then
                                    BitArr(CInt(fccI)) = True
                                    fldI += 1
                                    ReDim Preserve element.vals(element.vals.Length)
                                    Array.Copy(element.vals, fldI, element.vals, fldI + 1, element.vals.Length - fldI - 1)
                                    element.vals(fldI) = CType(oBuf.FbufT1(sPage).f(CInt(fccI)), String)
                                End If
                            End If


                            If UpdateCube AndAlso BitArr(CInt(fccI)) Then
                                tmpCubDltBitsAndValue.Bits(fccI) = True
                                tmpCubDltBitsAndValue.wrecX(fccI) = element.vals(fldI)
                            End If

                            fccI += 1US
                        End While
                        BitArr.CopyTo(element.bits, 0)
                        oDDv.BAR5lstT1(CInt(fldValPos)) = element

                    Case FisDataTypeEnum.tipG

                        ' ottiene l'indice in base0 'sopra specificato' .. 
                        ' .. del gruppo di valori e bit mantenuti x ogni campo in barLST  
                        Dim fldValPos As Long = oDDv.BAR5128(K)
                        ' le istanze non sono delle classi come BAR5 i bar5typ sono Structures
                        Dim element As BAR5typeG = oDDv.BAR5lstG(CInt(fldValPos))
                        Dim BitArr As New BitArray(element.bits)
                        fccI = 0
                        While fccI <= oDDv.h_FLD_UB
                            ' step: controllo se il campo è traversato dal frame (= è a valori non nulli)
                            If (BitArr(CInt(fccI))) Then
                                fldI += 1

                                ' Dates are never summed either. Only an incoming date other than
                                ' MinValue replaces the stored one.
                                If oBuf.FbufG(sPage).f(CInt(fccI)) <> DateTime.MinValue Then
                                    element.vals(fldI) = CType(oBuf.FbufG(sPage).f(CInt(fccI)), DateTime)
                                End If
                            Else

                                If oBuf.FbufG(sPage).f(CInt(fccI)) <> DateTime.MinValue Then
                                    BitArr(CInt(fccI)) = True
                                    fldI += 1
                                    ReDim Preserve element.vals(element.vals.Length)
                                    Array.Copy(element.vals, fldI, element.vals, fldI + 1, element.vals.Length - fldI - 1)
                                    element.vals(fldI) = CType(oBuf.FbufG(sPage).f(CInt(fccI)), DateTime)
                                End If
                            End If


                            If UpdateCube AndAlso BitArr(CInt(fccI)) Then
                                tmpCubDltBitsAndValue.Bits(fccI) = True
                                tmpCubDltBitsAndValue.wrecX(fccI) = element.vals(fldI)
                            End If

                            fccI += 1US
                        End While
                        BitArr.CopyTo(element.bits, 0)
                        oDDv.BAR5lstG(CInt(fldValPos)) = element

                    Case FisDataTypeEnum.tipB
                        ' A blob record has no vals to reshape; only its bits and its blob page
                        ' change.
                        Dim fldValPos As Long = oDDv.BAR5128(K)
                        Dim element As BAR5typeT3 = oDDv.BAR5lstT3(CInt(fldValPos))

                        Dim BitArr As New BitArray(element.bits)
                        fccI = 0
                        While fccI <= oDDv.h_FLD_UB
                            If (BitArr(CInt(fccI))) Then
                                fldI += 1
                                ' For a present blob field, a non-Nothing FbufB entry is written
                                ' to the record's existing page, element.pagIdx. BlobPagIdx is not
                                ' advanced on updates.
                                If Not IsNothing(oBuf.FbufB(sPage).f(CInt(fccI))) Then SetThisBLOB(oStm, oDDv, element.pagIdx, fccI, 255, oBuf.FbufB(sPage).f(CInt(fccI)))


                            ElseIf oBuf.FbufT3(sPage).f(CInt(fccI)) = 1 Then
                                ' An absent blob field becomes present only when its FbufT3 flag
                                ' equals 1. Its data then goes to the record's existing blob page.
                                BitArr(CInt(fccI)) = True
                                fldI += 1
                                SetThisBLOB(oStm, oDDv, element.pagIdx, fccI, 255, oBuf.FbufB(sPage).f(CInt(fccI)))

                            End If
                            fccI += 1US
                        End While

                        ' The bits are copied back and the structure is written back, so newly
                        ' present blob fields stay marked.
                        BitArr.CopyTo(element.bits, 0)
                        oDDv.BAR5lstT3(CInt(fldValPos)) = element

                    Case Else
                End Select
            End If

            ' Advance to the next page.
            sPage += 1US
        End While

    End Sub


    ''' <summary>
    ''' The entry point decides from DB10params.Concurrency.DataReadEnabled whether the merge runs
    ''' with or without synchronization.
    ''' </summary>
    Public Sub ReadGo4Esegui064BUF_H(ByVal oStm As oStmType, ByVal frI As Integer,
                          ByVal oDDv As DDvType, ByVal oBuf As THREADS.oBufType)

        ' With concurrent reads disabled, the merge runs with no lock and no signalling.
        If DB10params.Concurrency.DataReadEnabled = False Then
            ReadGo4Esegui064BUF_Hdo(oStm, frI, oDDv, oBuf)
        Else
            ' The SyncLock on SLK_DDV2 admits only one writer at a time into this DDv.
            SyncLock oDDv.SLK_DDV2
                Try

                    ' Reset puts SLK_WRITING in the non-signalled state, so code that waits on it
                    ' blocks while the buffer is merged.
                    oDDv.SLK_WRITING.Reset()
                    ' The merge waits until SLK_READING is signalled before it changes the DDv's
                    ' lists and dictionary.
                    oDDv.SLK_READING.WaitOne()
                    ReadGo4Esegui064BUF_Hdo(oStm, frI, oDDv, oBuf)
                Catch ex As Exception
                    Throw ex
                Finally
                    ' Finally sets SLK_WRITING again on both success and exception, so waiters are
                    ' not left blocked.
                    oDDv.SLK_WRITING.Set()
                End Try


            End SyncLock

        End If

    End Sub

End Module
