' Finds, for a running job that has a store (JOBcnj), the layout blocks whose referred data must
' be merged into that store, and builds the merge offsets. aam walks the blocks using LayProps.blk
' as its loop counter, so aamDo sees the current block through the same shared LayProps. aamChkJ
' drops any candidate J that does not cover every store dimension. aamDo maps the block's ReferTo
' selections onto J's dimensions and reads J's cells slice by slice through the Instat routines,
' which consume each cell and collect one store offset per surviving cell. It then opens the
' store, hands the offsets to the merge loop and closes it, while TryReDimValuesJ separately
' guards the allocation of a ValuesJtype.
#Region "Imports"
Imports BoardSharedStructures
#End Region

Partial Module RGA_01
    Public Const K_DIV_COL As Integer = 100000
#Region "RGA > Change Referred"
    ''' <summary>
    ''' Returns False instead of allocating when the limit setting is not -1 and Rows*Cols reaches
    ''' Integer.MaxValue / 8, about 268 million cells. For example, 20000 by 20000 gives 400,000,000
    ''' and is refused, while 10000 by 10000 passes. The product is taken in Long so it cannot
    ''' overflow Integer. Any exception, from the conversion of a negative product or from the
    ''' constructor, also yields False and leaves ValuesJ as it was.
    ''' </summary>
    Private Function TryReDimValuesJ(ByRef ValuesJ As TYPES_Layout.ValuesJtype, Rows As Integer, Cols As Integer, ByRef HereLay As TYPES_Layout.LayoutType, ByVal IgnoreRowsLimit As Boolean) As Boolean
        ' If failure then RGT by columns
        ' If Max Settings = -1 then never rgt by cols
        Try
            If ServerSettings.Default.MaxRowsUpperLimit <> -1 AndAlso CULng(CLng(Rows) * Cols) >= Integer.MaxValue / 8 Then
                Return False
            End If
            ValuesJ = New TYPES_Layout.ValuesJtype(Rows, Cols, HereLay, IgnoreRowsLimit)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


#End Region

#Region "Stati Rgb"
    Public Sub aam(ByVal oStm As COMMON_TYPES_NET.oStmType)
        'Verifica se la fkf/Frml  agisce in mergeJ  e ne consente l'esecuzione
        'se necessario effettua apertura del CNJ e ne agisce di conseguenza
        '---------------------------------------------------------------------
        Dim Jrga As Short
        Dim RgbJ As Short

        If Not oStm.SessionDTB.oJob.JOBrunning = True Then Exit Sub
        If oStm.SessionDTB.oJob.JOBcnj = 0 Then Exit Sub

        With oStm.oLay

            ' The loop counter is LayProps.blk itself, not a local, because aamDo reads the
            ' current block as .blk from LayProps.
            For oStm.oLay.LayProps.blk = 1 To .BlockNr

                ' Only blocks that refer elsewhere and whose IsRefQdr ends in 1 are candidates,
                ' for example 1, 11 or 21; negative values never match, since Mod keeps the sign.
                If oStm.oLay.Block(oStm.oLay.LayProps.blk).IsRefTo <> 0 AndAlso
                        oStm.oLay.Block(oStm.oLay.LayProps.blk).IsRefQdr Mod 10 = 1 Then

                    If oStm.oLay.LayProps.blk <> oStm.SessionDTB.oJob.JOBtargetBlk And
                        .Block(oStm.oLay.LayProps.blk).tipo = TYPES_Layout.enuBlockType.DTVttt Then
                        If .Block(oStm.oLay.LayProps.blk).DDv > 0 Then
                            RgbJ = .Block(oStm.oLay.LayProps.blk).DDv
                            If oStm.oDtb.DDv(RgbJ).CNJ > 0 Then
                                'aamChkJ richiede un short...
                                Jrga = oStm.oDtb.DDv(RgbJ).CNJ
                                ' aamChkJ sets Jrga to 0 when that J does not cover all of the
                                ' store's dimensions, which keeps aamDo from running.
                                aamChkJ(oStm, Jrga)
                                If Jrga > 0 Then
                                    'bisogna aprire il CNJ e fare i tests
                                    aamDo(oStm, Jrga)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End With
    End Sub
    ''' <summary>
    ''' The store J itself passes unchanged. Otherwise every store dimension x must be matched by
    ''' some dimension of ThisJ, either by equal dmh or through a DDr entry whose idxl is ThisJ's
    ''' dimension and whose idxm is the store's. The first unmatched x ends the scan and ThisJ
    ''' becomes 0; a store with no dimensions also yields 0, since B1 is never set.
    ''' </summary>
    Public Sub aamChkJ(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef ThisJ As Short)
        'Verifica che ThisJ abbia il target Dims in comune con JOBcnj
        '-------------------------------------------------------------------------------------
        Dim x As Integer
        Dim i, y As Short
        Dim B1 As Boolean
        If ThisJ = oStm.SessionDTB.oJob.JOBcnj Then Exit Sub
        y = ThisJ

        With oStm.oDtb
            For x = 1 To .DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.nrd
                B1 = False
                For i = 1 To .DDj(y).Dims.nrd
                    If .DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmh(x) = .DDj(y).Dims.dmh(i) Then
                        B1 = True
                    Else
                        ' A DDr entry counts only in this direction, from ThisJ's dimension (idxl)
                        ' to the store's (idxm).
                        For loopingMrg As Short = 1 To .DDrNr
                            If .DDr(loopingMrg).idxl = .DDj(y).Dims.dmh(i) And
                                .DDr(loopingMrg).idxm = .DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmh(x) Then
                                B1 = True
                                Exit For
                            End If
                            '--------------------------------------------------
                        Next loopingMrg
                    End If
                    ' The Exit For above leaves only the DDr loop; this one leaves the scan of
                    ' ThisJ's dimensions once x is matched.
                    If B1 Then Exit For
                Next i
                If Not B1 Then Exit For

            Next x
        End With

        If Not B1 Then ThisJ = 0
    End Sub
    ''' <summary>
    ''' Works on the block LayProps.blk set by aam. RtoIdx(j) holds the element the block refers to
    ''' for each dimension of ThisJ, with 0 meaning free, and wNrRto counts how many were set.
    ''' DmkTgt/DmkWrk hold the store stride per ThisJ dimension, and IsRto marks the referred store
    ''' dimensions; index 0 of these arrays is unused.
    ''' </summary>
    Private Sub aamDo(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef ThisJ As Short)
        '---------------------------------------------------------
        'ThisJ: viene aperto e ne agisce di conseguenza
        '--------------------------------------------------------
        Dim jFd As Short
        Dim jRto As Short
        Dim jK As Short
        Dim wNrK As Short
        Dim wNrd As Short
        Dim wNrRto As Short
        Dim Hmerge As Integer
        Dim wTgt As Integer
        Dim wK As Short
        Dim KeySta As Boolean
        Dim wJrga As Short
        Dim ModNr As Integer

        With oStm.oLay.LayProps

            'Preparazione
            wNrd = oStm.oDtb.DDj(ThisJ).Dims.nrd
            wNrK = oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.nrd
            Dim RtoIdx(wNrd) As Integer
            Dim DmkTgt() As Decimal
            Dim DmkWrk() As Double
            Dim IsRto(wNrK) As Boolean
            wNrRto = 0
            Hmerge = 0
            Dim HmergeWork128() As Decimal
            Dim HmergeWork64() As Double


            ' The two branches differ only in number type: decimal128 stores use Decimal strides
            ' and offsets, others Double. The offset buffers start with 10001 slots and are grown
            ' by the Instat routines.
            If oStm.oDtb.DDj(ThisJ).EngineBit = EngineBit.decimal128 Then
                ReDim DmkTgt(wNrd)
                ReDim HmergeWork128(10000)
                'Cerco lindice sul target Dim con valore tolto alla rga tgt
                For Each D As UserSelection In oStm.oLay.Block(.blk).ReferTo

                    jFd = D.EntityIdx
                    ' Only the first selected element of each selection is taken as the referred
                    ' element.
                    wTgt = D.ElementsList(0).ElementIdx

                    For jRto = 1 To wNrd
                        If jFd = oStm.oDtb.DDj(ThisJ).Dims.dmh(jRto) Then
                            RtoIdx(jRto) = wTgt
                            ' wNrRto rises once per selection-dimension match; the Instat routines
                            ' compare their per-cell match count against it.
                            wNrRto = wNrRto + 1
                        End If

                        ' DmkTgt takes the store's stride only for dimensions that are equal by
                        ' dmh. IsRto flags the store dimensions that are referred.
                        For jK = 1 To wNrK
                            If oStm.oDtb.DDj(ThisJ).Dims.dmh(jRto) = oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmh(jK) Then
                                DmkTgt(jRto) = oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmk(jK)
                                If RtoIdx(jRto) > 0 Then
                                    IsRto(jK) = True
                                Else
                                    Exit For
                                End If
                                Exit For
                            End If
                        Next jK
                    Next jRto
                Next

            Else
                ReDim DmkWrk(wNrd)
                ReDim HmergeWork64(10000)
                'Cerco lindice sul target Dim con valore tolto alla rga tgt
                For Each D As UserSelection In oStm.oLay.Block(.blk).ReferTo

                    jFd = D.EntityIdx
                    wTgt = D.ElementsList(0).ElementIdx

                    For jRto = 1 To wNrd
                        If jFd = oStm.oDtb.DDj(ThisJ).Dims.dmh(jRto) Then
                            RtoIdx(jRto) = wTgt
                            wNrRto = wNrRto + 1
                        End If

                        For jK = 1 To wNrK
                            If oStm.oDtb.DDj(ThisJ).Dims.dmh(jRto) = oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmh(jK) Then
                                DmkWrk(jRto) = oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmk(jK)
                                If RtoIdx(jRto) > 0 Then
                                    IsRto(jK) = True
                                Else
                                    Exit For
                                End If
                                Exit For
                            End If
                        Next jK
                    Next jRto
                Next
            End If


            Dim oRgt As New Lay_Rga2.RGT(oStm, oStm.oLay.LayProps)
            ' JarrGet_AJ is called for ThisJ before the scan, which reads JarrMod, Sparini and the
            ' jarr arrays of the same LayProps.
            oRgt.JarrGet_AJ(ThisJ, 0)

            For ModNr = 0 To UBound(.JarrMod)

                ' Each slice covers h_FLD_NR cells starting at ModNr * h_FLD_NR: with h_FLD_NR =
                ' 50, slice 2 covers cells 100 to 149. Hmerge accumulates across all slices
                ' because it is passed ByRef.
                .Sparini = ModNr * .h_FLD_NR
                If oStm.oDtb.DDj(ThisJ).EngineBit = EngineBit.decimal128 Then
                    aamDoInstatJ128(oStm, ThisJ, wNrd, wNrRto, Hmerge, RtoIdx, DmkTgt, HmergeWork128)
                Else
                    aamDoInstatJ064(oStm, ThisJ, wNrd, wNrRto, Hmerge, RtoIdx, DmkWrk, HmergeWork64)

                End If
            Next

            ' The merge runs only when at least one cell survived and some store dimension is
            ' referred. wJrga is the first such dimension, and Nothing for a Short is 0, so 0
            ' means none.
            If Hmerge <> 0 Then
                wJrga = Nothing
                For wK = 1 To wNrK
                    If IsRto(wK) Then
                        wJrga = wK
                        Exit For
                    End If
                Next

                If wJrga <> Nothing Then
                    ' The store is opened only around the merge loop and closed right after it.
                    RGB_00.ApriCNJ(oStm, oStm.SessionDTB.oJob.JOBcnj)
                    KeySta = False

                    If oStm.oDtb.DDj(ThisJ).EngineBit = EngineBit.decimal128 Then
                        SelectModule.aamDoMergeLoop128(oStm, wJrga, Nothing, Hmerge, KeySta, IsRto, HmergeWork128)
                    Else
                        SelectModule.aamDoMergeLoop064(oStm, wJrga, Nothing, Hmerge, KeySta, IsRto, HmergeWork64)
                    End If
                    RGB_00.ChiudiCNJ(oStm, oStm.SessionDTB.oJob.JOBcnj)
                End If

            End If


        End With

    End Sub

    ''' <summary>
    ''' Handles one slice of h_FLD_NR cells from Sparini on. Each cell holds a linear offset into
    ''' ThisJ, which is split into 1-based element numbers per dimension and checked against the
    ''' referred elements. If all match, the cell is re-expressed as a store offset from the free
    ''' dimensions only and appended as entry HmergeNr, with entries starting at 1.
    ''' </summary>
    Public Sub aamDoInstatJ064(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                              ByRef ThisJ As Short,
                              ByRef wNrd As Short,
                              ByRef wNrRto As Short,
                              ByRef HmergeNr As Integer,
                              ByRef RtoIdx() As Integer,
                              ByRef DmkTgt() As Double,
                              ByRef Hmerge() As Double)
        ' fa il lavoro finale INSTAT per AAM
        Dim DsvK As Double
        Dim Dsv As Double
        Dim Quoz As Double
        Dim jK As Short
        Dim nRto As Short
        Dim Elem(wNrd) As Integer
        ' A slice adds at most h_FLD_NR entries, so growing by 10000 whenever less room than that
        ' is left keeps every write in bounds while h_FLD_NR is at most 10000.
        If HmergeNr + oStm.oLay.LayProps.h_FLD_NR > UBound(Hmerge) Then
            ReDim Preserve Hmerge(UBound(Hmerge) + 10000)
        End If

        Dim ipos As Integer = oStm.oLay.LayProps.Sparini - 1

        For jjD As Short = 1 To oStm.oLay.LayProps.h_FLD_NR

            ipos += 1

            ' The jarr arrays are chunked: cell ipos is element ipos Mod K_JARR of chunk ipos \
            ' K_JARR. NaN also fails this test and is skipped.
            If Not (oStm.oLay.LayProps.jarr064(ipos \ COMMON_GEN.K_JARR)(ipos Mod COMMON_GEN.K_JARR) > -1) Then         'valore -1 vuol dire vuoto e quindi niente
                Continue For
            End If

            Dsv = 0
            nRto = 0
            DsvK = oStm.oLay.LayProps.jarr064(ipos \ COMMON_GEN.K_JARR)(ipos Mod COMMON_GEN.K_JARR)
            ' The cell is reset to -1 once read, so each value is consumed once and any later pass
            ' over it skips it.
            oStm.oLay.LayProps.jarr064(ipos \ COMMON_GEN.K_JARR)(ipos Mod COMMON_GEN.K_JARR) = -1
            ' Splits DsvK from the highest dimension down, taking the remainder by the previous
            ' stride at each step, which assumes each dmk divides the one above. For example, with
            ' dmk(1)=1, dmk(2)=10 and DsvK=37, jK=2 gives trunc(3.7)+1=4 and jK=1 gives 37-30=7,
            ' then 7/1+1=8, so Elem(2)=4 and Elem(1)=8.
            For jK = wNrd To 1 Step -1
                If Dsv = 0 Then
                    Quoz = Math.Truncate(DsvK / oStm.oDtb.DDj(ThisJ).Dims.dmk(jK)) + 1
                    Dsv = oStm.oDtb.DDj(ThisJ).Dims.dmk(jK)
                Else
                    Quoz = Math.Truncate(DsvK / Dsv)
                    Quoz = DsvK - Quoz * Dsv
                    Dsv = oStm.oDtb.DDj(ThisJ).Dims.dmk(jK)
                    Quoz = Math.Truncate(Quoz / Dsv) + 1
                End If
                Elem(jK) = Quoz         '1 Based
                If RtoIdx(jK) > 0 Then
                    ' A referred dimension whose element differs stops the split and leaves nRto
                    ' short of wNrRto, so the cell is dropped.
                    If RtoIdx(jK) <> Elem(jK) Then Exit For
                    nRto += 1
                End If
            Next
            If nRto = wNrRto Then
                HmergeNr += 1
                For jK = 1 To wNrd
                    If RtoIdx(jK) = 0 Then          'compute solo "NON-Referred" ovvero Free-Indexed
                        ' Continuing the example, if dimension 2 is referred to element 4 and
                        ' dimension 1 is free with store stride 5, the entry is (8-1)*5 = 35. New
                        ' slots start at 0, so += yields the plain sum.
                        Hmerge(HmergeNr) += DmkTgt(jK) * (Elem(jK) - 1)       '1 Based
                    End If
                Next
            End If
        Next

    End Sub
    ''' <summary>
    ''' Decimal counterpart of aamDoInstatJ064 with the same split and offset rules; a cell is empty
    ''' when its value is at or below Decimal.MinusOne.
    ''' </summary>
    Public Sub aamDoInstatJ128(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                              ByRef ThisJ As Short,
                              ByRef wNrd As Short,
                              ByRef wNrRto As Short,
                              ByRef HmergeNr As Integer,
                              ByRef RtoIdx() As Integer,
                              ByRef DmkTgt() As Decimal,
                              ByRef Hmerge() As Decimal)
        ' fa il lavoro finale INSTAT per AAM
        Dim DsvK As Decimal
        Dim Dsv As Decimal
        Dim Quoz As Decimal
        Dim jK As Short
        Dim nRto As Short
        Dim ElemQ(wNrd) As Integer
        If HmergeNr + oStm.oLay.LayProps.h_FLD_NR > UBound(Hmerge) Then
            ReDim Preserve Hmerge(UBound(Hmerge) + 10000)
        End If
        Dim ipos As Integer = oStm.oLay.LayProps.Sparini - 1

        For jjD As Short = 1 To oStm.oLay.LayProps.h_FLD_NR

            ipos += 1

            If oStm.oLay.LayProps.jarr128(ipos \ COMMON_GEN.K_JARR)(ipos Mod COMMON_GEN.K_JARR) <= Decimal.MinusOne Then
                'DEC  valore -1 vuol dire vuoto e quindi niente 
                Continue For
            End If

            Dsv = 0D
            nRto = 0
            DsvK = oStm.oLay.LayProps.jarr128(ipos \ COMMON_GEN.K_JARR)(ipos Mod COMMON_GEN.K_JARR)
            ' Consumed cells are reset to Decimal.MinusOne, so any later pass skips them.
            oStm.oLay.LayProps.jarr128(ipos \ COMMON_GEN.K_JARR)(ipos Mod COMMON_GEN.K_JARR) = Decimal.MinusOne
            For jK = wNrd To 1 Step -1
                If Dsv = 0D Then
                    Quoz = Math.Truncate(DsvK / oStm.oDtb.DDj(ThisJ).Dims.dmk(jK)) + 1D
                    Dsv = oStm.oDtb.DDj(ThisJ).Dims.dmk(jK)
                Else
                    Quoz = Math.Truncate(DsvK / Dsv)
                    Quoz = DsvK - Quoz * Dsv
                    Dsv = oStm.oDtb.DDj(ThisJ).Dims.dmk(jK)
                    Quoz = Math.Truncate(Quoz / Dsv) + 1D
                End If
                ' Quoz is already a whole number here, so storing it as Integer drops no fraction.
                ElemQ(jK) = Quoz          '1 Based
                If RtoIdx(jK) > 0 Then
                    If RtoIdx(jK) <> ElemQ(jK) Then Exit For
                    nRto += 1
                End If
            Next
            If nRto = wNrRto Then
                HmergeNr += 1
                For jK = 1 To wNrd
                    If RtoIdx(jK) = 0 Then ' compute solo NO-Referred ovvero Free-Indexed
                        ' The store stride times the zero-based element number of each free
                        ' dimension; referred dimensions add nothing to the entry.
                        Hmerge(HmergeNr) += DmkTgt(jK) * CDec(ElemQ(jK) - 1)          '1 Based
                    End If
                Next
            End If
        Next

    End Sub
#End Region

End Module
