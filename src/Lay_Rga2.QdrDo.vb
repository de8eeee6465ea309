' Fills per-connection lookup arrays in LP, saves copies of them in the job, and copies cell
' values across the row and column grid of a layout block. JarrSet_AJ064 resets LP.jarr064 and
' LP.JarrMod, then walks every combination of non-negative NEB entries and writes summed values at
' the slots that JAR5064.IdxOf finds. JOBjarrSave then copies LP.jarr064 or jarr128, JarrMod and
' JarrByte into the job's dictionaries under the connection key, in new arrays, so LP can be
' refilled for the next connection. QdrDo picks the Double-typed or Object-typed variant from
' LayBlk.AsDbl, and both variants copy values between rows and V columns of SL.ValuesN according
' to wMode.
Imports BEng.Lay_Rga

Partial Module Lay_Rga2
    Partial Public NotInheritable Class RGT



        ''' <summary>
        ''' Stores the current connection's LP arrays under key wCnj in the job held by
        ''' oStm.SessionDTB. The connection's EngineBit chooses the 128 or 064 dictionary, and
        ''' IsByDay chooses the Day or All JarrMod dictionary. JarrByte is rebuilt and saved only
        ''' for the job's own connection JOBcnj, and only when LP.JarrByteNeeded is set.
        ''' </summary>
        Private Sub JOBjarrSave(oStm As COMMON_TYPES_NET.oStmType, ByRef wCnj As Short)

            Dim oJob As COMMON_TYPES_D.oJobType = oStm.SessionDTB.oJob

            'ATTENZIONE qui non può utilizzare jarr che è già stato fatto il merge
            'deve essere fatto per CNJ
            If oStm.oDtb.DDj(wCnj).EngineBit = BoardSharedStructures.EngineBit.Engine128 Then
                ' Registers the key first so the indexer assignments further down address an
                ' existing entry; a key already present is left in place and its value is replaced
                ' later.
                If oJob.jarr128tmp.ContainsKey(wCnj) = False Then oJob.jarr128tmp.Add(wCnj, Nothing)
            Else
                If oJob.jarr064tmp.ContainsKey(wCnj) = False Then oJob.jarr064tmp.Add(wCnj, Nothing)
            End If


            ' The same IsByDay flag is tested again where JarrMod is copied, so both tests always
            ' pick the same dictionary for this connection.
            If IsByDay Then
                If oJob.JarrModTmpDay.ContainsKey(wCnj) = False Then oJob.JarrModTmpDay.Add(wCnj, Nothing)

            Else
                If oJob.JarrModTmpAll.ContainsKey(wCnj) = False Then oJob.JarrModTmpAll.Add(wCnj, Nothing)

            End If

            ' JarrByte becomes a 0/1 flag array over idx 1..IdxMaxRounded: an entry is set to 1
            ' where the jarr slot holds a value above 0, and slot 0 and every slot at or below 0
            ' stay 0 after the ReDim.
            If wCnj = oJob.JOBcnj And LP.JarrByteNeeded Then
                If oStm.oDtb.DDj(wCnj).EngineBit = BoardSharedStructures.EngineBit.Engine128 Then
                    ' ReDim without Preserve drops the previous flags, so no entry from an earlier
                    ' connection survives.
                    ReDim LP.JarrByte(oStm.oDtb.DDj(wCnj).IdxMaxRounded)
                    For i = 1 To oStm.oDtb.DDj(wCnj).IdxMaxRounded
                        ' The jarr arrays are chunked: idx i lives in chunk i \ K_JARR at position
                        ' i Mod K_JARR, the same addressing JarrSet_AJ064 uses when it fills
                        ' jarr064. If K_JARR were 1000, idx 2500 would be read from chunk 2,
                        ' position 500.
                        If LP.jarr128(i \ COMMON_GEN.K_JARR)(i Mod COMMON_GEN.K_JARR) > 0 Then
                            LP.JarrByte(i) = 1
                        End If
                    Next i
                Else
                    ReDim LP.JarrByte(oStm.oDtb.DDj(wCnj).IdxMaxRounded)
                    For i = 1 To oStm.oDtb.DDj(wCnj).IdxMaxRounded
                        If LP.jarr064(i \ COMMON_GEN.K_JARR)(i Mod COMMON_GEN.K_JARR) > 0 Then
                            LP.JarrByte(i) = 1
                        End If
                    Next i
                End If

            End If

            'porta dentro il vettore pubblico Jarr da mergiare successivamente
            If oStm.oDtb.DDj(wCnj).EngineBit = BoardSharedStructures.EngineBit.Engine128 Then
                ' A fresh list replaces whatever was saved for this connection. Each chunk is
                ' copied element by element into a new array of the same length, so the saved list
                ' shares no array with LP.jarr128.
                oJob.jarr128tmp(wCnj) = New List(Of Decimal())

                For Each arr128 As Decimal() In LP.jarr128
                    Dim newarr128(arr128.Length - 1) As Decimal
                    Array.Copy(arr128, newarr128, arr128.Length)
                    oJob.jarr128tmp(wCnj).Add(newarr128)
                Next arr128
            Else
                ' Same copy for the Double engine; the chunk count and chunk lengths stay exactly
                ' as in LP.jarr064.
                oJob.jarr064tmp(wCnj) = New List(Of Double())
                For Each arr064 As Double() In LP.jarr064
                    Dim newarr064(arr064.Length - 1) As Double
                    Array.Copy(arr064, newarr064, arr064.Length)
                    oJob.jarr064tmp(wCnj).Add(newarr064)
                Next arr064
            End If

            'ATTENZIONE qui non può utilizzare jarrMod che è già stato fatto il merge
            'deve essere fatto per CNJ
            If IsByDay Then
                ' The ReDim stores a new array of LP.JarrMod's length under the key, and
                ' Array.Copy fills it, so the saved entry and LP.JarrMod stay separate arrays.
                ReDim oJob.JarrModTmpDay(wCnj)(LP.JarrMod.Length - 1)
                Array.Copy(LP.JarrMod, oJob.JarrModTmpDay(wCnj), LP.JarrMod.Length)
            Else
                ReDim oJob.JarrModTmpAll(wCnj)(LP.JarrMod.Length - 1)
                Array.Copy(LP.JarrMod, oJob.JarrModTmpAll(wCnj), LP.JarrMod.Length)
            End If


            ' Same condition as the JarrByte rebuild above, so JarrByteTmp is replaced only when
            ' LP.JarrByte has just been recomputed for JOBcnj. For other connections, the job's
            ' JarrByteTmp keeps its earlier content.
            If wCnj = oJob.JOBcnj And LP.JarrByteNeeded Then
                ReDim oJob.JarrByteTmp(LP.JarrByte.Length - 1)
                Array.Copy(LP.JarrByte, oJob.JarrByteTmp, LP.JarrByte.Length)
            End If

            'ATTENZIONE QUI NON FARE RETURN perchè altrimenti salta la JARRset064 con MergeOn NeedRiaggancio 

        End Sub

        ''' <summary>
        ''' With LayBlk.AsDbl set, cells are read and written through the Double accessors of
        ''' SL.ValuesN; otherwise they are handled as plain Object cells. Both paths implement the
        ''' same wMode cases, and wMode is passed on unchanged.
        ''' </summary>
        Sub QdrDo(ByRef wMode As Short)
            If LayBlk.AsDbl = True Then
                QdrDo_DBL(wMode)
            Else
                QdrDo_ALL(wMode)
            End If
        End Sub

        ''' <summary>
        ''' Copies values within SL.ValuesN over the block's columns Bini+1..Bend. Rows are scanned
        ''' from 2 to ValuesRN. Vrow gives the storage row, and only values above 0 are written.
        ''' Rows with rife above 0 are the ones that receive values. Modes 0 to 4 test columns for
        ''' LTVG "V" through oStm.oLay.ValuesCOL, while modes 5 and 8 use SL.ValuesCOL. Modes 6, 7
        ''' and any other value change nothing.
        ''' </summary>
        Sub QdrDo_ALL(ByRef wMode As Short)

            Dim r As Integer
            Dim c As Integer
            Dim v As Integer
            Dim b As Integer
            Dim f As Integer
            Dim vr As Integer
            Dim qr As Integer
            Dim z As Integer
            Dim vObv As Object
            Dim vErr As Integer

            Select Case wMode
                Case 0
                    '==============================================================================
                    '=== COPIA VALORI DA SOPRA FINO AL LIVELLO NEL BLOCCO ANALOGO CON STESSO RIFE
                    '==============================================================================

                    If (LP.QdrDwnNr > 0) Then
                        '=== Copia verticale valori ===
                        r = 0
                        ' r counts the trailing entities, going backwards from EntsDwnNr, whose
                        ' XChild is set, and stops at the first that is not. For example, with
                        ' four entities where only 3 and 4 are XChild, r is 2.
                        For v = SL.EntsDwnNr To 1 Step -1
                            If SL.Ents(v).XChild Then
                                r += 1
                            Else
                                Exit For
                            End If
                        Next

                        c = 2
                        ' A block starts at the first row with rife above 0 that follows a row
                        ' with rife at or below 0. The scan then jumps QdrDwnNr rows, so each
                        ' block is handled once and is expected to hold at least QdrDwnNr rows.
                        Do While c < SL.ValuesRN
                            If SL.ValuesROW(c - 1).rife <= 0 And SL.ValuesROW(c).rife > 0 Then
                                qr = c
                                For b = qr To qr + LP.QdrDwnNr - 1
                                    vr = SL.ValuesROW(b).Vrow
                                    If vr > 0 Then
                                        ' v maps the row's position inside the block to a QdrDwn
                                        ' entry, shifted by r. With r = 1 and a block starting at
                                        ' c = 5, row b = 6 uses QdrDwn(4). If QdrDwn(4) is 1, the
                                        ' source is row 5, and its storage row is copied into row
                                        ' 6's storage row.
                                        v = b - c + 2 + r
                                        If LP.QdrDwn(v) > 0 Then
                                            z = SL.ValuesROW(b - LP.QdrDwn(v)).Vrow
                                            If z > 0 Then
                                                ' The copy covers every block column, V or not. Rows
                                                ' are handled in order, so a later target can read a
                                                ' value an earlier iteration already wrote.
                                                For f = LayBlk.Bini + 1 To LayBlk.Bend
                                                    SL.ValuesN(vr, f) = SL.ValuesN(z, f)
                                                Next
                                            End If
                                        End If
                                    End If
                                Next
                                c += LP.QdrDwnNr
                            Else
                                c += 1
                            End If
                        Loop
                    End If

                    ' Runs after the vertical copy, so horizontal copies see the rows already
                    ' filled above.
                    If (LP.QdrAcrNr > 0) Then
                        '=== Copia orizzontale valori ===
                        c = LayBlk.Bini + 1
                        ' A group starts at the first V column after a non-V column. QdrAcr is
                        ' indexed by the absolute column b, unlike QdrDwn, which is indexed by
                        ' position in the block. With QdrAcr(12) = 2, column 12 of every row whose
                        ' Vrow is above 0 takes column 10's value. Columns go in ascending order,
                        ' so a following column can copy a value this pass just wrote.
                        Do While c < LayBlk.Bend
                            If oStm.oLay.ValuesCOL(c - 1).LTVG <> "V" And oStm.oLay.ValuesCOL(c).LTVG = "V" Then
                                qr = c
                                For b = qr To qr + LP.QdrAcrNr - 1
                                    If LP.QdrAcr(b) > 0 Then
                                        For v = 2 To SL.ValuesRN
                                            vr = SL.ValuesROW(v).Vrow
                                            If vr > 0 Then
                                                SL.ValuesN(vr, b) = SL.ValuesN(vr, b - LP.QdrAcr(b))
                                            End If
                                        Next
                                    End If
                                Next
                                c += LP.QdrAcrNr
                            Else
                                c += 1
                            End If
                        Loop
                    End If

                Case 1

                    ' Mode 1: for each V column, the value at row 2's storage row is taken and
                    ' that cell is cleared. The value is then written to every row with Vrow and
                    ' rife above 0, so row 2 gets it back only if its own rife is above 0. Row 2
                    ' is indexed without a Vrow check.
                    For c = LayBlk.Bini + 1 To LayBlk.Bend
                        If oStm.oLay.ValuesCOL(c).LTVG = "V" Then
                            vr = SL.ValuesROW(2).Vrow
                            vObv = SL.ValuesN(vr, c)
                            SL.ValuesN(vr, c) = Nothing
                            For v = 2 To SL.ValuesRN
                                vr = SL.ValuesROW(v).Vrow
                                If vr > 0 Then
                                    If SL.ValuesROW(v).rife > 0 Then
                                        SL.ValuesN(vr, c) = vObv
                                    End If
                                End If
                            Next
                        End If
                    Next

                Case 2


                    'QdrDo 1 PROVA

                    'ATTENZIONE: PER FARELO PRIMA PER TUTTE
                    'LE RIGHE E POI PER TUTTE LE COLONNE COME
                    'ORA DEVI FARE LA QUADRATURA PER SINGOLA 

                    c = LayBlk.Bini + 1
                    ' Mode 2 works row by row. Each qualifying row takes its own value from the
                    ' first block column Bini+1, clears that cell, and writes the value into all V
                    ' columns of the same row. The first column keeps the value only if it is
                    ' itself a V column.
                    For v = 2 To SL.ValuesRN
                        vr = SL.ValuesROW(v).Vrow
                        If vr > 0 Then
                            If SL.ValuesROW(v).rife > 0 Then
                                'QdrDo 1
                                vObv = SL.ValuesN(vr, c)
                                SL.ValuesN(vr, c) = Nothing

                                'QdrDo 2
                                For z = LayBlk.Bini + 1 To LayBlk.Bend
                                    If oStm.oLay.ValuesCOL(z).LTVG = "V" Then
                                        SL.ValuesN(vr, z) = vObv
                                    End If
                                Next
                            End If
                        End If
                    Next

                Case 3


                    'QdrDo 1 NORMAL MODE
                    'ATTENZIONE: PER FARELO O ALL IN UNA VOLTA
                    'O ALTRIMENTI MEGLIO QDRDO_2 ET QDRDO_1
                    'PER TUTTE COLONNE E POI PER OGNI
                    'COLONNA TUTTE LE RIGHE DI ALTRA PARTE
                    c = LayBlk.Bini + 1

                    ' Mode 3 spreads one value over the whole block. The first-column value of row
                    ' 2 is taken and cleared once, then written into every V column of every row
                    ' with Vrow and rife above 0.
                    vr = SL.ValuesROW(2).Vrow
                    vObv = SL.ValuesN(vr, c)
                    SL.ValuesN(vr, c) = Nothing

                    'QdrDo 2
                    'questo "for" era il for esterno del vecchio Qdrdo_3
                    For f = LayBlk.Bini + 1 To LayBlk.Bend
                        If oStm.oLay.ValuesCOL(f).LTVG = "V" Then
                            'PER OGNI COLONNA
                            For v = 2 To SL.ValuesRN
                                vr = SL.ValuesROW(v).Vrow
                                If vr > 0 Then
                                    If SL.ValuesROW(v).rife > 0 Then
                                        SL.ValuesN(vr, f) = vObv
                                    End If
                                End If
                            Next
                        End If
                    Next

                Case 4
                    ' Mode 4: within each V column, rows sharing an sIdx get the value of the
                    ' first qualifying row with that sIdx. A later row with the same sIdx is
                    ' overwritten first and then copies that same value onward, so the first row
                    ' wins. For example, rows 3, 5 and 8 with equal sIdx all end up with row 3's
                    ' value.
                    For f = LayBlk.Bini + 1 To LayBlk.Bend
                        If oStm.oLay.ValuesCOL(f).LTVG = "V" Then
                            vr = 0
                            For v = 2 To SL.ValuesRN
                                ' vr still holds the previous row's Vrow here. The source scan
                                ' therefore ends at the first row without a storage row that
                                ' follows one with a storage row, while leading rows without one
                                ' are skipped. Targets reached by the inner loop are not limited
                                ' by this stop.
                                If vr > 0 And SL.ValuesROW(v).Vrow <= 0 Then
                                    Exit For
                                End If
                                vr = SL.ValuesROW(v).Vrow
                                If vr > 0 Then
                                    If SL.ValuesROW(v).rife > 0 Then
                                        vObv = SL.ValuesN(vr, f)
                                        For z = v + 1 To SL.ValuesRN
                                            If SL.ValuesROW(z).rife > 0 Then
                                                If SL.ValuesROW(z).sIdx = SL.ValuesROW(v).sIdx Then
                                                    SL.ValuesN(SL.ValuesROW(z).Vrow, f) = vObv
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    Next

                Case 5
                    ' Mode 5 copies like mode 4 but also requires both rows to carry the same key
                    ' in vr0. The key comes from the entity relation found below.
                    Dim vr_ENT As Short = 0
                    Dim vr_offs As Integer
                    Dim vr0() As Integer
                    Dim nn As Integer
                    Dim k As Integer
                    Dim vIdx As Integer

                    Dim irg As Short
                    Dim vdde As Short

                    'PER MODIFICA ESTURA FIGLI VA DI PARI PASSO AGGANCIANDO LE RIGHE CORRISPONDENTI OFFS=
                    '=> Ricerca se c'e' una entita' dove aggancarsi 
                    vdde = LayBlk.FisDDe(1)
                    ' Searches for the entity irg whose relation in oStm.oDtb.DDr links it (idxl)
                    ' to the block's first DDe entity (idxm) with the offset LayBlk.Rofs(irg).
                    ' Exit For leaves only the inner loop, so when several entities match, the
                    ' last one is kept.
                    For irg = 1 To SL.EntsDwnNr
                        For k = 1 To oStm.oDtb.DDrNr
                            If oStm.oDtb.DDr(k).idxl = SL.Ents(irg).idx Then
                                If oStm.oDtb.DDr(k).idxm = oStm.oDtb.DDe(vdde).idx Then
                                    If LayBlk.Rofs(irg) = oStm.oDtb.DDr(k).offs Then
                                        vr_ENT = irg
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    Next irg

                    ' When no entity matches, nothing is copied and the mode ends here.
                    If vr_ENT = 0 Then Exit Sub 'No aggancio

                    'STEP 1)
                    'COSTRUISCO LA LISTA VR0(nn) --> CON COLLEGAMENTO OFFSET PER ENTITA' DA AGGANCIARE
                    'CON nn=mdl.VSL.ValuesRN

                    ReDim vr0(SL.ValuesRN)

                    ' A row with negative rife packs its reference in the absolute value. The
                    ' thousands select the NED entry, and the remainder below 1000, divided by 10,
                    ' selects the entity. For rife = -2030, irg is 2 and (2030 Mod 1000) \ 10
                    ' gives entity 3. Only rows whose entity equals vr_ENT trigger the seek and
                    ' the B_RelMoreGet lookup.
                    For nn = 2 To SL.ValuesRN
                        If SL.ValuesROW(nn).rife < 0 Then
                            vr_offs = Math.Abs(SL.ValuesROW(nn).rife)
                            irg = vr_offs \ 1000
                            vIdx = Math.Abs(SL.NED(irg).idx)
                            If ((vr_offs Mod 1000) \ 10) = vr_ENT Then
                                oStm.oDtb.ENT(SL.Ents(vr_ENT).DDe).BIdxSeek(oStm, vIdx)
                                If oStm.SessionDTB.oEnt(SL.Ents(vr_ENT).DDe).NoMatch = False Then
                                    vErr = oStm.oDtb.ENT(SL.Ents(vr_ENT).DDe).B_RelMoreGet(oStm, LayBlk.Rofs(vr_ENT))
                                End If
                            End If
                        End If
                        ' vErr is not reset between rows, so every row after a negative-rife row
                        ' inherits the last key computed. Rows before any lookup get 0, and a seek
                        ' that ends with NoMatch keeps the previous key.
                        vr0(nn) = vErr
                    Next

                    'STEP 2
                    'VADO IN AGGANCIO
                    'E CONTROLLO SE COMRISPONDE AGGANCIO VR0()
                    'SE CORRISPONDE VADO IN AGGANCIO
                    For c = LayBlk.Bini + 1 To LayBlk.Bend
                        ' Step 2: within each V column, copies from each row with Vrow and rife
                        ' above 0 to later rows that have rife above 0, the same sIdx and the same
                        ' vr0 key.
                        If SL.ValuesCOL(c).LTVG = "V" Then
                            For r = 2 To SL.ValuesRN
                                If SL.ValuesROW(r).Vrow > 0 AndAlso SL.ValuesROW(r).rife > 0 Then
                                    vObv = Me.SL.ValuesN(r, c)
                                    For vr = r + 1 To SL.ValuesRN
                                        If SL.ValuesROW(vr).rife > 0 Then
                                            If SL.ValuesROW(vr).sIdx = SL.ValuesROW(r).sIdx Then
                                                If vr0(vr) = vr0(r) Then
                                                    Me.SL.ValuesN(SL.ValuesROW(vr).Vrow, c) = vObv
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next

                Case 6

                Case 7

                Case 8
                    ' Mode 8: in each V column, a qualifying row's value is copied into the
                    ' storage rows of the consecutive rows with rife above 0 right after it. At
                    ' the first row with rife at or below 0, the outer index is set to that row,
                    ' so the For step resumes after the run. If a run reaches ValuesRN without
                    ' such a row, the outer loop continues with the next row inside the run.
                    For c = LayBlk.Bini + 1 To LayBlk.Bend
                        If SL.ValuesCOL(c).LTVG = "V" Then
                            For v = 2 To SL.ValuesRN
                                If SL.ValuesROW(v).Vrow > 0 Then
                                    If SL.ValuesROW(v).rife > 0 Then
                                        vObv = SL.ValuesN(v, c)
                                        For z = v + 1 To SL.ValuesRN
                                            If SL.ValuesROW(z).rife > 0 Then
                                                SL.ValuesN(SL.ValuesROW(z).Vrow, c) = vObv
                                            Else
                                                v = z
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    Next
            End Select

        End Sub

        ''' <summary>
        ''' Implements the same modes as QdrDo_ALL, but cells are typed Double. Reads and writes go
        ''' through SL.ValuesN.DBL, clears through SetToNothingDBL, and the vertical copy through
        ''' CopyToRC1fromRC2AsDBL. Every mode tests columns through SL.ValuesCOL. A value taken
        ''' before a clear is held in a local Double, so it survives SetToNothingDBL.
        ''' </summary>
        Sub QdrDo_DBL(ByRef wMode As Short)

            Dim r As Integer
            Dim c As Integer
            Dim v As Integer
            Dim b As Integer
            Dim f As Integer
            Dim vr As Integer
            Dim qr As Integer
            Dim z As Integer
            Dim vErr As Integer

            Select Case wMode
                Case 0
                    '==============================================================================
                    '=== COPIA VALORI DA SOPRA FINO AL LIVELLO NEL BLOCCO ANALOGO CON STESSO RIFE
                    '==============================================================================

                    If (LP.QdrDwnNr > 0) Then
                        '=== Copia verticale valori ===
                        r = 0
                        ' Counts trailing XChild entities exactly as QdrDo_ALL does; the count
                        ' shifts the QdrDwn index.
                        For v = SL.EntsDwnNr To 1 Step -1
                            If SL.Ents(v).XChild Then
                                r += 1
                            Else
                                Exit For
                            End If
                        Next

                        c = 2
                        ' Block detection and the QdrDwn mapping match QdrDo_ALL mode 0. Only the
                        ' copy differs: it goes column by column from storage row z to storage row
                        ' vr through CopyToRC1fromRC2AsDBL.
                        Do While c < SL.ValuesRN
                            If SL.ValuesROW(c - 1).rife <= 0 And SL.ValuesROW(c).rife > 0 Then
                                qr = c
                                For b = qr To qr + LP.QdrDwnNr - 1
                                    vr = SL.ValuesROW(b).Vrow
                                    If vr > 0 Then
                                        v = b - c + 2 + r
                                        If LP.QdrDwn(v) > 0 Then
                                            z = SL.ValuesROW(b - LP.QdrDwn(v)).Vrow
                                            If z > 0 Then
                                                For f = LayBlk.Bini + 1 To LayBlk.Bend
                                                    SL.ValuesN.CopyToRC1fromRC2AsDBL(vr, f, z, f)
                                                Next
                                            End If
                                        End If
                                    End If
                                Next
                                c += LP.QdrDwnNr
                            Else
                                c += 1
                            End If
                        Loop
                    End If

                    If (LP.QdrAcrNr > 0) Then
                        '=== Copia orizzontale valori ===
                        c = LayBlk.Bini + 1
                        Do While c < LayBlk.Bend
                            ' Horizontal pass over V column groups, run after the vertical pass.
                            ' For each column b with QdrAcr(b) above 0, every row with a storage
                            ' row takes the Double from column b - QdrAcr(b).
                            If SL.ValuesCOL(c - 1).LTVG <> "V" And SL.ValuesCOL(c).LTVG = "V" Then
                                qr = c
                                For b = qr To qr + LP.QdrAcrNr - 1
                                    If LP.QdrAcr(b) > 0 Then
                                        For v = 2 To SL.ValuesRN
                                            vr = SL.ValuesROW(v).Vrow
                                            If vr > 0 Then
                                                SL.ValuesN.DBL(vr, b) = SL.ValuesN.DBL(vr, b - LP.QdrAcr(b))
                                            End If
                                        Next
                                    End If
                                Next
                                c += LP.QdrAcrNr
                            Else
                                c += 1
                            End If
                        Loop
                    End If

                Case 1

                    Dim vObDbl As Double

                    ' Mode 1: for each V column, the Double at row 2's storage row is held and the
                    ' cell cleared, then the value is written to every row with Vrow and rife
                    ' above 0.
                    For c = LayBlk.Bini + 1 To LayBlk.Bend
                        If SL.ValuesCOL(c).LTVG = "V" Then
                            vr = SL.ValuesROW(2).Vrow
                            vObDbl = SL.ValuesN.DBL(vr, c)
                            SL.ValuesN.SetToNothingDBL(vr, c)
                            For v = 2 To SL.ValuesRN
                                vr = SL.ValuesROW(v).Vrow
                                If vr > 0 Then
                                    If SL.ValuesROW(v).rife > 0 Then
                                        SL.ValuesN.DBL(vr, c) = vObDbl
                                    End If
                                End If
                            Next
                        End If
                    Next

                Case 2


                    'QdrDo 1 PROVA

                    'ATTENZIONE: PER FARELO PRIMA PER TUTTE
                    'LE RIGHE E POI PER TUTTE LE COLONNE COME
                    'ORA DEVI FARE LA QUADRATURA PER SINGOLA 

                    Dim vObDbl As Double

                    c = LayBlk.Bini + 1
                    ' Mode 2: each qualifying row moves its first-column Double into all its V
                    ' columns. The first column stays cleared unless it is a V column.
                    For v = 2 To SL.ValuesRN
                        vr = SL.ValuesROW(v).Vrow
                        If vr > 0 Then
                            If SL.ValuesROW(v).rife > 0 Then
                                'QdrDo 1
                                vObDbl = SL.ValuesN.DBL(vr, c)
                                SL.ValuesN.SetToNothingDBL(vr, c)

                                'QdrDo 2
                                For z = LayBlk.Bini + 1 To LayBlk.Bend
                                    If SL.ValuesCOL(z).LTVG = "V" Then
                                        SL.ValuesN.DBL(vr, z) = vObDbl
                                    End If
                                Next
                            End If
                        End If
                    Next

                Case 3


                    'QdrDo 1 NORMAL MODE

                    Dim vObDbl As Double

                    'ATTENZIONE: PER FARELO O ALL IN UNA VOLTA
                    'O ALTRIMENTI MEGLIO QDRDO_2 ET QDRDO_1
                    'PER TUTTE COLONNE E POI PER OGNI
                    'COLONNA TUTTE LE RIGHE DI ALTRA PARTE
                    c = LayBlk.Bini + 1

                    ' Mode 3: one Double, taken from row 2's first column and cleared there, fills
                    ' every V cell of every row with Vrow and rife above 0.
                    vr = SL.ValuesROW(2).Vrow
                    vObDbl = SL.ValuesN.DBL(vr, c)
                    SL.ValuesN.SetToNothingDBL(vr, c)

                    'QdrDo 2
                    'questo "for" era il for esterno del vecchio Qdrdo_3
                    For f = LayBlk.Bini + 1 To LayBlk.Bend
                        If SL.ValuesCOL(f).LTVG = "V" Then
                            'PER OGNI COLONNA
                            For v = 2 To SL.ValuesRN
                                vr = SL.ValuesROW(v).Vrow
                                If vr > 0 Then
                                    If SL.ValuesROW(v).rife > 0 Then
                                        SL.ValuesN.DBL(vr, f) = vObDbl
                                    End If
                                End If
                            Next
                        End If
                    Next


                Case 4

                    Dim vObDbl As Double
                    'QdrDo_4 IDENTICO NELLA VERSIONE DBL_ALL
                    For f = LayBlk.Bini + 1 To LayBlk.Bend
                        ' Mode 4 works as in QdrDo_ALL. Within a V column the first row of each
                        ' sIdx wins, and the source scan stops at the first row without a storage
                        ' row that follows one with a storage row.
                        If SL.ValuesCOL(f).LTVG = "V" Then
                            vr = 0
                            For v = 2 To SL.ValuesRN
                                If vr > 0 And SL.ValuesROW(v).Vrow <= 0 Then
                                    Exit For
                                End If
                                vr = SL.ValuesROW(v).Vrow
                                If vr > 0 Then
                                    If SL.ValuesROW(v).rife > 0 Then
                                        vObDbl = SL.ValuesN.DBL(vr, f)
                                        For z = v + 1 To SL.ValuesRN
                                            If SL.ValuesROW(z).rife > 0 Then
                                                If SL.ValuesROW(z).sIdx = SL.ValuesROW(v).sIdx Then
                                                    SL.ValuesN.DBL(SL.ValuesROW(z).Vrow, f) = vObDbl
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    Next

                Case 5
                    Dim vr_ENT As Short = 0
                    Dim vr_offs As Integer
                    Dim vr0() As Integer
                    Dim nn As Integer
                    Dim k As Integer
                    Dim vIdx As Integer

                    Dim irg As Short
                    Dim vdde As Short

                    'PER MODIFICA ESTURA FIGLI VA DI PARI PASSO AGGANCIANDO LE RIGHE CORRISPONDENTI OFFS=
                    '=> Ricerca se c'e' una entita' dove aggancarsi 
                    vdde = LayBlk.FisDDe(1)
                    ' Same entity search as QdrDo_ALL mode 5: the last matching entity is kept,
                    ' and when none matches the mode does nothing.
                    For irg = 1 To SL.EntsDwnNr
                        For k = 1 To oStm.oDtb.DDrNr
                            If oStm.oDtb.DDr(k).idxl = SL.Ents(irg).idx Then
                                If oStm.oDtb.DDr(k).idxm = oStm.oDtb.DDe(vdde).idx Then
                                    If LayBlk.Rofs(irg) = oStm.oDtb.DDr(k).offs Then
                                        vr_ENT = irg
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    Next irg

                    If vr_ENT = 0 Then Exit Sub 'No aggancio

                    'STEP 1)
                    'COSTRUISCO LA LISTA VR0(nn) --> CON COLLEGAMENTO OFFSET PER ENTITA' DA AGGANCIARE
                    'CON nn=mdl.VSL.ValuesRN

                    ReDim vr0(SL.ValuesRN)

                    ' Builds vr0 as in QdrDo_ALL. Negative-rife rows decode irg and the entity,
                    ' and the lookup result carries over to the following rows through vErr.
                    For nn = 2 To SL.ValuesRN
                        If SL.ValuesROW(nn).rife < 0 Then
                            vr_offs = Math.Abs(SL.ValuesROW(nn).rife)
                            irg = vr_offs \ 1000
                            vIdx = Math.Abs(SL.NED(irg).idx)
                            If ((vr_offs Mod 1000) \ 10) = vr_ENT Then
                                oStm.oDtb.ENT(SL.Ents(vr_ENT).DDe).BIdxSeek(oStm, vIdx)
                                If oStm.SessionDTB.oEnt(SL.Ents(vr_ENT).DDe).NoMatch = False Then
                                    vErr = oStm.oDtb.ENT(SL.Ents(vr_ENT).DDe).B_RelMoreGet(oStm, LayBlk.Rofs(vr_ENT))
                                End If
                            End If
                        End If
                        vr0(nn) = vErr
                    Next

                    'STEP 2
                    'VADO IN AGGANCIO
                    'E CONTROLLO SE COMRISPONDE AGGANCIO VR0()
                    'SE CORRISPONDE VADO IN AGGANCIO
                    Dim vObDbl As Double
                    For c = LayBlk.Bini + 1 To LayBlk.Bend
                        ' Copies a Double to a later row only when rife, sIdx and the vr0 key all
                        ' match the source row.
                        If SL.ValuesCOL(c).LTVG = "V" Then
                            For r = 2 To SL.ValuesRN
                                If SL.ValuesROW(r).Vrow > 0 AndAlso SL.ValuesROW(r).rife > 0 Then
                                    vObDbl = Me.SL.ValuesN.DBL(r, c)
                                    For vr = r + 1 To SL.ValuesRN
                                        If SL.ValuesROW(vr).rife > 0 Then
                                            If SL.ValuesROW(vr).sIdx = SL.ValuesROW(r).sIdx Then
                                                If vr0(vr) = vr0(r) Then
                                                    Me.SL.ValuesN.DBL(SL.ValuesROW(vr).Vrow, c) = vObDbl
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        End If
                    Next

                Case 6

                Case 7

                Case 8
                    Dim vObDbl As Double
                    For c = LayBlk.Bini + 1 To LayBlk.Bend
                        ' Mode 8 on Doubles: the value spreads over the following run of rows with
                        ' rife above 0, and the outer index jumps to the row that ends the run.
                        If SL.ValuesCOL(c).LTVG = "V" Then
                            For v = 2 To SL.ValuesRN
                                If SL.ValuesROW(v).Vrow > 0 Then
                                    If SL.ValuesROW(v).rife > 0 Then
                                        vObDbl = SL.ValuesN.DBL(v, c)
                                        For z = v + 1 To SL.ValuesRN
                                            If SL.ValuesROW(z).rife > 0 Then
                                                SL.ValuesN.DBL(SL.ValuesROW(z).Vrow, c) = vObDbl
                                            Else
                                                v = z
                                                Exit For
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        End If
                    Next
            End Select

        End Sub

        ''' <summary>
        ''' Fills LP.jarr064 and LP.JarrMod for connection wCnj. Every slot starts at -1 and every
        ''' JarrMod group at -2. Each combination of non-negative NEB entries, one per dimension
        ''' 1..mNRJ, then yields an offset (positions times Dims.dmk) and a value (the sum of the
        ''' chosen entries). A slot found through JAR5064.IdxOf gets the value, and its JarrMod
        ''' group is set to -1. Returns False when wCnj is 0 or too few dimensions have a usable
        ''' entry, and True once all combinations are visited.
        ''' </summary>
        Private Function JarrSet_AJ064(ByRef wCnj As Short) As Boolean

            Dim vrw As Integer
            ' kNEB holds the current NEB position for each dimension, and kFrst holds that
            ' dimension's first non-negative position. Indices run up to 32, which bounds the
            ' number of dimensions.
            Dim kNEB(32) As Integer
            Dim kFrst(32) As Integer

            If wCnj = 0 Then Exit Function

            Call ApriCNJ(oStm, wCnj)

            LP.nrcnj = oStm.oDtb.DDj(wCnj).IdxMaxRounded
            ' There is one JarrMod entry per h_FLD_NR slots. With IdxMaxRounded 99 and h_FLD_NR
            ' 10, JarrModNr is 100 / 10 - 1 = 9, giving groups 0..9.
            LP.JarrModNr = ((oStm.oDtb.DDj(wCnj).IdxMaxRounded + 1) / LP.h_FLD_NR) - 1
            LP.jarr064redim(oStm.oDtb.DDj(wCnj).IdxMaxRounded)

            For vrw = 0 To LP.nrcnj
                ' -1 marks a slot no combination reached; JOBjarrSave flags only values above 0 in
                ' JarrByte.
                LP.jarr064(vrw \ COMMON_GEN.K_JARR)(vrw Mod COMMON_GEN.K_JARR) = -1
            Next

            'costruisce JARRmod
            ReDim LP.JarrMod(LP.JarrModNr)
            For vrw = 0 To LP.JarrModNr
                LP.JarrMod(vrw) = -2 'modificato per operatore solo autoinclusione che e su 0
            Next

            Dim impRig As Short = 0
            ' For each dimension, finds the first non-negative NEB entry after NEBini(j). That
            ' entry becomes both the starting position and the reset point kFrst(j), and impRig
            ' counts the dimensions that have one.
            For j As Short = 1 To LP.mNRD
                kNEB(j) = BlkNEB.NEBini(j) + 1
                Do While kNEB(j) <= BlkNEB.NEBend(j)
                    If BlkNEB.NEB(kNEB(j)) >= 0 Then
                        kFrst(j) = kNEB(j)
                        impRig += 1
                        Exit Do
                    End If
                    kNEB(j) = kNEB(j) + 1
                Loop
            Next

            ' With fewer than mNRJ dimensions found, the function returns False and leaves jarr064
            ' all -1 and JarrMod all -2.
            If impRig < LP.mNRJ Then
                Exit Function
            End If

            Dim idxa As Integer
            Dim vTmpInt As Integer 'NON deve essere ByRef
            Dim nrloopJarr064 As Integer

            Dim idxgOFFS As Double
            Dim idxgAJ As Double

            ' impRig is reused as the loop flag: it stays above 0 while the step below still finds
            ' a next combination.
            Do While impRig > 0

                idxgOFFS = 0
                idxgAJ = 0
                ' Example with two dimensions, dmk(1) = 1 and dmk(2) = 10: positions NEBini(1)+2
                ' and NEBini(2)+3 give the offset 1*1 + 2*10 = 21, and the value is the sum of the
                ' NEB entries at those two positions.
                For j = 1 To LP.mNRJ
                    'PER OTTIMIZZAZIONE si memorizza l'idxg riferito alla testata e non a dtb.block se no viene ricalcolato tutte le volte
                    idxgOFFS += (kNEB(j) - BlkNEB.NEBini(j) - 1) * oStm.oDtb.DDj(wCnj).Dims.dmk(j) 'SOL OFFS
                    idxgAJ += BlkNEB.NEB(kNEB(j)) 'SOL aJ
                Next
                nrloopJarr064 += 1

                ' Only offsets that JAR5064 resolves are stored. A result of 0 or below is
                ' skipped, so slot 0 is never written here.
                idxa = oStm.oDtb.DDj(wCnj).JAR5064.IdxOf(idxgOFFS) 'solo offset reale calcolato - cerca IDXJOFFS
                If idxa > 0 Then
                    vTmpInt = idxa
                    LP.jarr064(vTmpInt \ K_JARR)(vTmpInt Mod K_JARR) = idxgAJ
                    ' Fix truncates the division, so with h_FLD_NR 10, slot 45 marks group 4 in
                    ' JarrMod.
                    vTmpInt = Fix(vTmpInt / LP.h_FLD_NR)
                    LP.JarrMod(vTmpInt) = -1
                End If

                ' Odometer step: dimension 1 moves fastest, to its next non-negative entry. A
                ' dimension that passes its end returns to kFrst, and the step carries into the
                ' next dimension. When every dimension has wrapped, impRig stays 0 and the loop
                ' ends.
                impRig = 0
                For j = 1 To LP.mNRJ
                    If kNEB(j) = BlkNEB.NEBend(j) Then
                        kNEB(j) = kFrst(j)
                    Else
                        Do
                            kNEB(j) += 1
                            If kNEB(j) > BlkNEB.NEBend(j) Then Exit Do
                            If BlkNEB.NEB(kNEB(j)) >= 0 Then
                                impRig = j
                                Exit Do
                            End If
                        Loop
                    End If
                    ' Handles an inner scan that ran past NEBend without finding a non-negative
                    ' entry, so a position is never left beyond the end.
                    If kNEB(j) > BlkNEB.NEBend(j) Then kNEB(j) = kFrst(j)
                    If impRig > 0 Then Exit For
                Next
            Loop
            ' Reached only after every combination has been visited.
            Return True
        End Function

    End Class

End Module
