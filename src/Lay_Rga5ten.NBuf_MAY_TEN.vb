' Two routines of the tenRGA class prepare per-record and per-field work for the TEN engine
' family. JarrDecodeToFactorTEN copies the flag bytes from JarrByteTmp into JarrByte and clones
' the engine-specific encoded array into LPdyn.JarrTgtTEN. For each flagged record it then
' replaces the encoded value with a sum of per-dimension entries from BlkNEB.NEDj_Ten.
' NBuf_MAY_TEN resets loop state in LP and LPdyn, and unless the engine is TEN0 it sets up the J
' array through JarrSet_AJTEN or JarrGet_AJ. It then walks every key of the block's page
' dictionary, filters the keys with InstatH and hands each accepted page or field to
' NBuf_MAY_TENdo_J00 or NBuf_MAY_TENdo. Both routines read oStm, LP, LPdyn, the map index iMap0
' and the block index wBlk, so those must be set before either is called.
Imports BoardSharedStructures
Imports BEng.TYPES_Layout
Imports BEng.TYPES_Layout.BlockTypeEnum
Imports BEng.Lay_Rga5ten
Imports BEng.STD_Lay_Rga5ten
Imports BEng.Lay_RgaST
Imports COMMON_CLU
Imports COMMON_GEN
Imports BEng.COMMON_EXCEPTIONS
Imports BEng.WLIB_REACH
Imports BEng.Lay_SB
Imports BEng.COMMON
Imports BEng.COMMON_EXEC
Imports BEng.COMMON_EngineGlobalInfo

Partial Public Module Lay_Rga5ten

    Partial Public Class tenRGA
        '
        '
        '=== System General

        '
        '
        '
        Public Sub JarrDecodeToFactorTEN()
            '
            Dim oJob As oJobType = oStm.SessionDTB.oJob
            '
            Dim cMe As Integer, jst_id_f As Integer, DimMe As Integer
            ' JarrCnj holds the encoded value read from JarrTgtTEN for one record, and con
            ' accumulates the decoded sum that replaces it.
            Dim JarrCnj As ULong, con As ULong
            '
            Dim a_nrd As Short
            ' nRec is the highest record index processed. Records are numbered from 1, so slot 0
            ' of JarrByte and JarrTgtTEN is never decoded.
            Dim nRec As Integer
            '
            Dim oDDc As TYPES_DB.DDjType = oStm.oDtb.DDj(oJob.JOBcnj)
            '
            '=== Sidx sources
            '
            a_nrd = oDDc.Dims.nrd
            '
            nRec = oDDc.IdxMaxRounded(iMap0)
            ' JarrByte starts as an element-by-element copy of JarrByteTmp in a separate array, so
            ' later writes to JarrByte do not show up in JarrByteTmp.
            ReDim LPdyn.JarrByte(LPdyn.JarrByteTmp.Length - 1)
            Array.Copy(LPdyn.JarrByteTmp, LPdyn.JarrByte, LPdyn.JarrByteTmp.Length)
            ' Resizing to upper bound nRec keeps the existing bytes and either truncates or
            ' zero-pads. For example, a 6-byte source with nRec = 8 yields indices 0 to 8, where 6
            ' to 8 are 0 and so are never decoded.
            ReDim Preserve LPdyn.JarrByte(nRec)
            '
            Select Case oDDc.EngineBit
                ' The clone loads the encoded values for the active map into JarrTgtTEN. Flagged
                ' records are then overwritten in place, and every other record keeps its cloned
                ' value.
                Case EngineBit.JAR5T1
                    oDDc.JAR5T1Ds(iMap0).CloneArray(LPdyn.JarrTgtTEN)
                Case EngineBit.JAR5T2
                    oDDc.JAR5T2Ds(iMap0).CloneArray(LPdyn.JarrTgtTEN)
                Case EngineBit.JAR5T3
                    oDDc.JAR5T3Ds(iMap0).CloneArray(LPdyn.JarrTgtTEN)
                Case EngineBit.JAR5T4
                    oDDc.JAR5T4Ds(iMap0).CloneArray(LPdyn.JarrTgtTEN)
            End Select
            '
            For jst_id_f = 1 To nRec
                ' Only records whose flag byte equals exactly 1 are decoded; any other byte value
                ' leaves that record's encoded entry untouched.
                If LPdyn.JarrByte(jst_id_f) = 1 Then
                    '
                    con = 0
                    ' JarrTgtTEN is a jagged array of chunks K_JARR long, and the record index
                    ' splits into a chunk number and an offset. For example, if K_JARR were 1000,
                    ' record 2503 would sit in chunk 2 at offset 503.
                    JarrCnj = LPdyn.JarrTgtTEN(jst_id_f \ K_JARR)(jst_id_f Mod K_JARR)
                    Dim Sidxs() As Integer
                    Select Case oDDc.EngineBit
                        Case EngineBit.JAR5T1
                            ' The T1 decoder takes a UInteger, so the ULong is narrowed with
                            ' CUInt, which throws an OverflowException for values above
                            ' UInteger.MaxValue. The other three decoders take the ULong directly.
                            Sidxs = oDDc.JAR5T1Ds(iMap0).SidxsOf(CUInt(JarrCnj))
                        Case EngineBit.JAR5T2
                            Sidxs = oDDc.JAR5T2Ds(iMap0).SidxsOf(JarrCnj)
                        Case EngineBit.JAR5T3
                            Sidxs = oDDc.JAR5T3Ds(iMap0).SidxsOf(JarrCnj)
                        Case EngineBit.JAR5T4
                            Sidxs = oDDc.JAR5T4Ds(iMap0).SidxsOf(JarrCnj)
                    End Select
                    '
                    '=== Decora
                    For cMe = 1 To a_nrd
                        ' Sidxs is zero-based while dimensions are counted from 1, hence cMe - 1.
                        ' It must hold at least a_nrd entries.
                        DimMe = Sidxs(cMe - 1)
                        ' NEDjIni_Ten gives the start of dimension cMe's block inside NEDj_Ten,
                        ' and the dimension's index is an offset into that block. For example,
                        ' with two dimensions, starts 0 and 10 and Sidxs {3, 1}, con = NEDj_Ten(3)
                        ' + NEDj_Ten(11). Under VB's default overflow checking, a ULong sum that
                        ' overflows throws rather than wraps.
                        con += BlkNEB.NEDj_Ten(iMap0)(oStm.oLay.NEDjIni_Ten(iMap0)(cMe) + DimMe)
                    Next
                    ' The decoded sum replaces the encoded value in place, at the same chunk and
                    ' offset it was read from.
                    LPdyn.JarrTgtTEN(jst_id_f \ K_JARR)(jst_id_f Mod K_JARR) = con
                    '
                End If
            Next
            '
        End Sub
        '
        Public Sub NBuf_MAY_TEN()
            '
            Dim Kh As Short
            Dim a_ctyp As Short
            '
            a_ctyp = oDDv.typ
            '
            If LP.SubStrada = 1 Then
                ' When SubStrada is 1, both strada modes are forced to 1, which also rules out the
                ' JarrSet_AJTEN branch below that needs StradaJ = 2.
                LP.StradaJ = 1
                LP.StradaH = 1
            End If
            '
            '=== Set LP.mNRD
            '
            If oDDv.GetNrRec(iMap0, VarianceModeEnum.BaseLine) = 0 Then Exit Sub
            '
            LP.mNRD = oDDv.Dims.nrd
            ' DHpar is cleared only once the baseline has records. On an empty baseline the
            ' routine returns with LP.mNRD, DHpar and DHcnj still holding their previous values.
            LPdyn.DHpar = 0
            '
            Dim iuf As Integer, jbl As Integer
            '
            Dim eBit As EngineBit = oDDv.EngineBit
            ' LP.mNRJ is the numeric value of the engine bit less 10, so an enum value of 12 gives
            ' 2. CShort throws if the result falls outside the Short range.
            LP.mNRJ = CShort(eBit - 10)
            '
            '=== Set LP.mNRJ
            '
            LPdyn.DHcnj = 0
            ' TEN0 skips J-array setup entirely and goes straight to the page walk, with DHcnj
            ' already cleared.
            If eBit = EngineBit.TEN0 Then GoTo LoopH
            '
            If LP.StradaJ = 2 Then
                ' With StradaJ = 2 the J array is built from the dimensions, and a False result
                ' ends the routine. Otherwise an existing array is fetched, and a failure jumps to
                ' Fine, which has the same effect since nothing follows that label.
                If Not JarrSet_AJTEN(eBit, oDDv.Dims) Then Exit Sub
            Else
                If Not JarrGet_AJ(eBit) Then GoTo Fine
            End If
            '
LoopH:      jbl = -1
            '
            Dim listSidxMap As New List(Of UInteger())
            ' The dictionary keys are copied into a list before the walk. Each key is a UInteger
            ' array that InstatH tests against the dimensions, and its value is the page number
            ' used below.
            listSidxMap.AddRange(oDDv.BAR5TEN.tenDICS_ASK(iMap0, oStm.oLay.Block(wBlk).VarianceMode).Keys)
            '
            For Each Sidxs As UInteger() In listSidxMap
                ' jbl counts keys from 0 in list order, including keys that InstatH rejects.
                jbl += 1
                '
                If InstatH(oDDv.Dims, Sidxs) Then
                    '
                    Dim npg As UInteger = oDDv.BAR5TEN.tenDICS_ASK(iMap0, oStm.oLay.Block(wBlk).VarianceMode).Item(Sidxs)
                    '
                    Select Case oDDv.EngineBit
                        ' For TEN0 the page number indexes the value list of the variable's type,
                        ' so a page at or past that list's Count is skipped. For example, with 5
                        ' strings, npg 5 is dropped and pages 0 to 4 go on. A type not listed here
                        ' passes without a check.
                        Case EngineBit.TEN0
                            Select Case oDDv.typ
                                Case BoardSharedStructures.TypeEnum.STR
                                    If oDDv.BAR5TEN.tenVals_S(iMap0).Count <= npg Then Continue For
                                Case BoardSharedStructures.TypeEnum.DBL, BoardSharedStructures.TypeEnum.S64
                                    If oDDv.BAR5TEN.tenVals_D(iMap0).Count <= npg Then Continue For
                                Case BoardSharedStructures.TypeEnum.INT
                                    If oDDv.BAR5TEN.tenVals_I(iMap0).Count <= npg Then Continue For
                                Case BoardSharedStructures.TypeEnum.T1
                                    If oDDv.BAR5TEN.tenVals_T1(iMap0).Count <= npg Then Continue For
                                Case BoardSharedStructures.TypeEnum.BIT
                                    If oDDv.BAR5TEN.tenVals_G(iMap0).Count <= npg Then Continue For
                            End Select
                            '
                            NBuf_MAY_TENdo_J00()
                            '
                        Case EngineBit.TEN1
                            ' TEN1 walks every field index in the page and classifies it with
                            ' InstatJ_T1D. TEN2 to TEN4 below repeat the same walk with InstatJ.
                            Select Case oDDv.typ
                                Case BoardSharedStructures.TypeEnum.STR
                                    '
                                    Dim dic_S As BAR5TENpageTypeS = oDDv.BAR5TEN.PageGet_S(iMap0, npg, oStm.oLay.Block(wBlk).VarianceMode)
                                    For Each sidx As Integer In dic_S.cptr.Keys
                                        ' Sparini is the field index times h_FLD_NR, and dividing
                                        ' back by h_FLD_NR recovers sidx, so JarrMod is indexed by
                                        ' the field index itself.
                                        LPdyn.Sparini = sidx * oDDv.h_FLD_NR
                                        ' JarrMod holds a per-field verdict. A value below -1
                                        ' skips the field. A value of 0 or more is replaced by
                                        ' InstatJ_T1D's result and stored, so a stored result of
                                        ' -1 or lower spares later pages with the same field index
                                        ' another call.
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) < -1 Then Continue For
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then _
                                            LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJ_T1D(oDDv.Dims)
                                        ' Only a verdict of exactly -1, whether stored earlier or
                                        ' just computed, lets the field reach NBuf_MAY_TENdo.
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) <> -1 Then Continue For
                                        '
                                        iuf = LPdyn.Sparini - 1 + Kh
                                        ' Kh is never assigned in this routine, so it is 0 and iuf
                                        ' is Sparini - 1. For example, sidx 4 with h_FLD_NR 3
                                        ' gives Sparini 12 and iuf 11.
                                        NBuf_MAY_TENdo(dic_S.cptr(sidx), iuf)
                                    Next
                                    '
                                Case BoardSharedStructures.TypeEnum.DBL, BoardSharedStructures.TypeEnum.S64
                                    '
                                    Dim dic_D As BAR5TENpageTypeD = oDDv.BAR5TEN.PageGet_D(iMap0, npg, oStm.oLay.Block(wBlk).VarianceMode)
                                    ' Double and S64 share one page type, and like string pages
                                    ' the page is fetched for the block's variance mode.
                                    For Each sidx As Integer In dic_D.cptr.Keys
                                        LPdyn.Sparini = sidx * oDDv.h_FLD_NR
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) < -1 Then Continue For
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then _
                                            LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJ_T1D(oDDv.Dims)
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) <> -1 Then Continue For
                                        '
                                        iuf = LPdyn.Sparini - 1 + Kh
                                        NBuf_MAY_TENdo(dic_D.cptr(sidx), iuf)
                                    Next
                                    '
                                Case BoardSharedStructures.TypeEnum.INT
                                    '
                                    Dim dic_I As BAR5TENpageTypeI = oDDv.BAR5TEN.PageGet_I(iMap0, npg)
                                    ' Integer, T1 and BIT pages are fetched without a variance
                                    ' mode argument, unlike the string and double pages.
                                    For Each sidx As Integer In dic_I.cptr.Keys
                                        LPdyn.Sparini = sidx * oDDv.h_FLD_NR
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) < -1 Then Continue For
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then _
                                            LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJ_T1D(oDDv.Dims)
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) <> -1 Then Continue For
                                        '
                                        iuf = LPdyn.Sparini - 1 + Kh
                                        NBuf_MAY_TENdo(dic_I.cptr(sidx), iuf)
                                    Next
                                    '
                                Case BoardSharedStructures.TypeEnum.T1
                                    '
                                    Dim dic_T1 As BAR5TENpageTypeT1 = oDDv.BAR5TEN.PageGet_T1(iMap0, npg)
                                    ' T1 pages go through the same verdict check and iuf formula
                                    ' as the other types.
                                    For Each sidx As Integer In dic_T1.cptr.Keys
                                        LPdyn.Sparini = sidx * oDDv.h_FLD_NR
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) < -1 Then Continue For
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then _
                                            LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJ_T1D(oDDv.Dims)
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) <> -1 Then Continue For
                                        '
                                        iuf = LPdyn.Sparini - 1 + Kh
                                        NBuf_MAY_TENdo(dic_T1.cptr(sidx), iuf)
                                    Next
                                    '
                                Case BoardSharedStructures.TypeEnum.BIT
                                    '
                                    Dim dic_G As BAR5TENpageTypeG = oDDv.BAR5TEN.PageGet_G(iMap0, npg)
                                    ' BIT pages use the same verdict check and iuf formula as the
                                    ' branches above.
                                    For Each sidx As Integer In dic_G.cptr.Keys
                                        LPdyn.Sparini = sidx * oDDv.h_FLD_NR
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) < -1 Then Continue For
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then _
                                            LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJ_T1D(oDDv.Dims)
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) <> -1 Then Continue For
                                        '
                                        iuf = LPdyn.Sparini - 1 + Kh
                                        NBuf_MAY_TENdo(dic_G.cptr(sidx), iuf)
                                    Next
                            End Select
                            '
                        Case EngineBit.TEN2, EngineBit.TEN3, EngineBit.TEN4
                            ' TEN2, TEN3 and TEN4 share one branch. They differ from TEN1 only in
                            ' classifying fields with InstatJ instead of InstatJ_T1D, and they
                            ' write to the same JarrMod slots.
                            Select Case oDDv.typ
                                Case BoardSharedStructures.TypeEnum.STR
                                    '
                                    Dim dic_S As BAR5TENpageTypeS = oDDv.BAR5TEN.PageGet_S(iMap0, npg, oStm.oLay.Block(wBlk).VarianceMode)
                                    For Each sidx As Integer In dic_S.cptr.Keys
                                        LPdyn.Sparini = sidx * oDDv.h_FLD_NR
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) < -1 Then Continue For
                                        ' A JarrMod value left at -1 or below by an earlier page
                                        ' is kept, so InstatJ runs only for fields still holding 0
                                        ' or more.
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then _
                                            LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJ(oDDv.Dims)
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) <> -1 Then Continue For
                                        '
                                        iuf = LPdyn.Sparini - 1 + Kh
                                        ' NBuf_MAY_TENdo receives the page's cptr entry for this
                                        ' field together with iuf.
                                        NBuf_MAY_TENdo(dic_S.cptr(sidx), iuf)
                                    Next
                                    '
                                Case BoardSharedStructures.TypeEnum.DBL, BoardSharedStructures.TypeEnum.S64
                                    '
                                    Dim dic_D As BAR5TENpageTypeD = oDDv.BAR5TEN.PageGet_D(iMap0, npg, oStm.oLay.Block(wBlk).VarianceMode)
                                    For Each sidx As Integer In dic_D.cptr.Keys
                                        LPdyn.Sparini = sidx * oDDv.h_FLD_NR
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) < -1 Then Continue For
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then _
                                            LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJ(oDDv.Dims)
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) <> -1 Then Continue For
                                        '
                                        iuf = LPdyn.Sparini - 1 + Kh
                                        ' Double and S64 fields are handled together here, with
                                        ' the page fetched for the block's variance mode as in
                                        ' TEN1.
                                        NBuf_MAY_TENdo(dic_D.cptr(sidx), iuf)
                                    Next
                                    '
                                Case BoardSharedStructures.TypeEnum.INT
                                    '
                                    Dim dic_I As BAR5TENpageTypeI = oDDv.BAR5TEN.PageGet_I(iMap0, npg)
                                    For Each sidx As Integer In dic_I.cptr.Keys
                                        LPdyn.Sparini = sidx * oDDv.h_FLD_NR
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) < -1 Then Continue For
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then _
                                            LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJ(oDDv.Dims)
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) <> -1 Then Continue For
                                        '
                                        iuf = LPdyn.Sparini - 1 + Kh
                                        ' Integer pages pass each accepted field's cptr entry and
                                        ' iuf, exactly as the other types do.
                                        NBuf_MAY_TENdo(dic_I.cptr(sidx), iuf)
                                    Next
                                    '
                                Case BoardSharedStructures.TypeEnum.T1
                                    '
                                    Dim dic_T1 As BAR5TENpageTypeT1 = oDDv.BAR5TEN.PageGet_T1(iMap0, npg)
                                    For Each sidx As Integer In dic_T1.cptr.Keys
                                        LPdyn.Sparini = sidx * oDDv.h_FLD_NR
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) < -1 Then Continue For
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then _
                                            LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJ(oDDv.Dims)
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) <> -1 Then Continue For
                                        '
                                        iuf = LPdyn.Sparini - 1 + Kh
                                        ' T1 pages follow the same steps; the verdict stored in
                                        ' JarrMod carries over to any later page that contains the
                                        ' same field index.
                                        NBuf_MAY_TENdo(dic_T1.cptr(sidx), iuf)
                                    Next
                                    '
                                Case BoardSharedStructures.TypeEnum.BIT
                                    '
                                    Dim dic_G As BAR5TENpageTypeG = oDDv.BAR5TEN.PageGet_G(iMap0, npg)
                                    For Each sidx As Integer In dic_G.cptr.Keys
                                        LPdyn.Sparini = sidx * oDDv.h_FLD_NR
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) < -1 Then Continue For
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then _
                                            LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJ(oDDv.Dims)
                                        If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) <> -1 Then Continue For
                                        '
                                        iuf = LPdyn.Sparini - 1 + Kh
                                        ' After the last key the routine falls through to Fine
                                        ' without a result. Its effects stay in LP, LPdyn and
                                        ' whatever the called routines change.
                                        NBuf_MAY_TENdo(dic_G.cptr(sidx), iuf)
                                    Next
                            End Select
                    End Select
                    '
                End If
            Next
            '
Fine:       '
        End Sub
        '
    End Class
    '

End Module
