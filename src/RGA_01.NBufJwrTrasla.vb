' Writes one row of layout values into pages of the job's target variable, in one of two ways. The
' plain write saves every field column into a single page. The shifted write moves each field's
' value forward by an amount read from a second column and saves each field as its own page. Both
' read field positions from JarrMIX through the shared cursor SparCur, which grows by one per
' field column on every call, so successive calls walk consecutive blocks of the cursor space.
' Each shifted-write entry point has a Double and a Decimal overload, ending in
' NBuf_JwrTraslaDo064 or NBuf_JwrTraslaDo128 respectively, optionally after the date handling in
' NBuf_JwrTraslaDoDate.
Imports BoardUtilities

Partial Module RGA_01

    ''' <summary>
    ''' Gathers, for each field column, the value at column wCol and a shift taken from column
    ''' wTraslaCol, then hands both to NBuf_JwrTraslaDo064; nothing is written when no field yields
    ''' a nonzero value, yet SparCur still advances by h_FLD_NR.
    ''' </summary>
    Private Sub NBuf_JwrTrasla(oStm As COMMON_TYPES_NET.oStmType, oDDv As TYPES_DB.DDvType, ByRef JarrMIX As List(Of Double()), ByRef SparCur As Integer, ByRef wtyp As Short, ByRef NpgJ As Integer, ByRef NpgH As Double, ByRef wCol As Integer, ByRef ROWSready As Boolean, ByRef wTraslaCol As Integer, ByRef wTraslaAvanti As Short)
        Dim inpD(1) As Double, part_j As Double
        Dim ok As Boolean, c As Short, cTrasla As Short, currentTrasla As Short, Avanti As Short, ttt As Short, incValue As Integer, conibeg As Boolean
        ' Parallel arrays indexed by field column: arrCOL holds the value to write, boolCOL marks
        ' fields whose JarrMIX entry is above -1, and arrTrasl holds the shift in page steps.
        Dim arrCOL(oStm.oLay.LayProps.h_FLD_NR - 1) As Object, boolCOL(oStm.oLay.LayProps.h_FLD_NR - 1) As Boolean, arrTrasl(oStm.oLay.LayProps.h_FLD_NR - 1) As Integer
        '----------------------------------------------------------
        cTrasla = wTraslaCol - 1
        ' A nonzero wTraslaAvanti is a plain multiplier with no offset, so a shift value of 3 with
        ' wTraslaAvanti 2 gives a shift of 6.
        Avanti = wTraslaAvanti
        incValue = 0
        conibeg = False
        ' With wTraslaAvanti 0 the multiplier becomes 1 and one is subtracted, so a shift value of
        ' 3 moves the value 2 steps; the block checked below can then turn the shift column into a
        ' date column.
        If Avanti = 0 Then
            Avanti = 1
            incValue = -1
            ' cTrasla is wTraslaCol - 1, so the block examined sits one position before the shift
            ' column index.
            With oStm.oLay.Block(cTrasla)
                Select Case .tipo
                    Case TYPES_Layout.enuBlockType.DTVttt
                        ' A DTVttt block counts as a date column only when it refers to a
                        ' variable, DDv > 0, whose typ is 7.
                        If .DDv > 0 Then
                            If oStm.oDtb.DDv(.DDv).typ = 7 Then conibeg = True
                        End If
                    Case TYPES_Layout.enuBlockType.COLcal
                        If .AlgTyp = 2 Then conibeg = True
                End Select
            End With
            ' For date shifts the -1 offset is dropped and ttt takes the time dimension of the
            ' job's target variable, later used for the date handling and ENTindex.
            If conibeg Then
                ttt = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).time
                incValue = 0
            End If
        End If
        ' ok records whether at least one field got a nonzero value; it gates all writing below.
        ok = False
        ' Three ways to find the source row of each field; every path moves SparCur by one per
        ' field, whether or not the field is used.
        If oStm.SessionDTB.oJob.JOBcnj = 0 Then
            For c = 0 To oStm.oLay.LayProps.h_FLD_NR - 1
                arrCOL(c) = 0
                boolCOL(c) = False
                arrTrasl(c) = 0
                SparCur += 1
                ' JarrMIX is stored in chunks of K_JARR items, so cursor 1234 with K_JARR 1000
                ' reads item 234 of chunk 1; a value of -1 or less means the field has no row.
                If JarrMIX(SparCur \ COMMON_GEN.K_JARR)(SparCur Mod COMMON_GEN.K_JARR) > -1 Then
                    boolCOL(c) = True
                    ' In this path the entry is truncated and mapped through ValuesROW to the real
                    ' row, with no check for a positive row.
                    part_j = Math.Truncate(JarrMIX(SparCur \ COMMON_GEN.K_JARR)(SparCur Mod COMMON_GEN.K_JARR))
                    part_j = oStm.oLay.ValuesROW(part_j).Vrow
                    ' boolCOL stays True for a zero value, but arrCOL and arrTrasl keep 0 and ok
                    ' is not set by it.
                    If CDbl(oStm.oLay.ValuesN(part_j, wCol)) <> 0 Then
                        arrCOL(c) = oStm.oLay.ValuesN(part_j, wCol)
                        If conibeg Then
                            ' Date shifts use the date's OLE Automation day number; conibeg is
                            ' only set on the wTraslaAvanti 0 path, so the multiplier is 1 and the
                            ' offset 0 here.
                            arrTrasl(c) = CInt(oStm.oLay.ValuesN(part_j, wTraslaCol).ToOADate() * Avanti + incValue)
                        Else
                            ' CInt rounds the product to the nearest integer, halves going to the
                            ' even one, and raises OverflowException outside Integer range.
                            arrTrasl(c) = CInt(oStm.oLay.ValuesN(part_j, wTraslaCol) * Avanti + incValue)
                        End If
                        ok = True
                    End If
                End If
            Next c
        Else
            ' When ROWSready is set the JarrMIX entry is itself the row number.
            If ROWSready Then
                For c = 0 To oStm.oLay.LayProps.h_FLD_NR - 1
                    arrCOL(c) = 0
                    boolCOL(c) = False
                    arrTrasl(c) = 0
                    SparCur += 1
                    If JarrMIX(SparCur \ COMMON_GEN.K_JARR)(SparCur Mod COMMON_GEN.K_JARR) > -1 Then
                        boolCOL(c) = True
                        part_j = JarrMIX(SparCur \ COMMON_GEN.K_JARR)(SparCur Mod COMMON_GEN.K_JARR)
                        ' Only a positive row with a nonzero value is collected.
                        If part_j > 0 And Not CDbl(oStm.oLay.ValuesN(part_j, wCol)) = 0 Then
                            arrCOL(c) = oStm.oLay.ValuesN(part_j, wCol)
                            If conibeg Then
                                arrTrasl(c) = CInt(oStm.oLay.ValuesN(part_j, wTraslaCol).ToOADate() * Avanti + incValue)
                            Else
                                arrTrasl(c) = CInt(oStm.oLay.ValuesN(part_j, wTraslaCol) * Avanti + incValue)
                            End If
                            ok = True
                        End If
                    End If
                Next c
            Else
                ' Otherwise the row comes from JobVrow at the same cursor position, while JarrMIX
                ' only decides whether the field is present.
                For c = 0 To oStm.oLay.LayProps.h_FLD_NR - 1
                    arrCOL(c) = 0
                    boolCOL(c) = False
                    arrTrasl(c) = 0
                    SparCur += 1
                    If JarrMIX(SparCur \ COMMON_GEN.K_JARR)(SparCur Mod COMMON_GEN.K_JARR) > -1 Then
                        boolCOL(c) = True
                        part_j = oStm.SessionDTB.oJob.JobVrow(SparCur)
                        If part_j > 0 And Not CDbl(oStm.oLay.ValuesN(part_j, wCol)) = 0 Then
                            arrCOL(c) = oStm.oLay.ValuesN(part_j, wCol)
                            If conibeg Then
                                arrTrasl(c) = CInt(oStm.oLay.ValuesN(part_j, wTraslaCol).ToOADate() * Avanti + incValue)
                            Else
                                arrTrasl(c) = CInt(oStm.oLay.ValuesN(part_j, wTraslaCol) * Avanti + incValue)
                            End If
                            ok = True
                        End If
                    End If
                Next
            End If
        End If
        ' Pages are written only when some field had a nonzero value.
        If ok Then
            If conibeg Then
                currentTrasla = 0
                ' For time dimension 8, when dimension 7 has items, the first DDr entry linking 7
                ' to 8 supplies the offset passed to the date handling; currentTrasla stays 0 when
                ' none matches.
                If ttt = 8 And oStm.oDtb.DDe(7).ItemNr > 0 Then
                    For c = 1 To oStm.oDtb.DDrNr
                        If oStm.oDtb.DDr(c).idxl = 7 And oStm.oDtb.DDr(c).idxm = 8 Then currentTrasla = oStm.oDtb.DDr(c).offs : Exit For
                    Next c
                End If
                ' The index mode of ttt, and of dimension 7 when an offset was found, is set to
                ' cod before NBuf_JwrTraslaDoDate runs, and ENTindex is called on the same
                ' dimensions after it.
                oStm.SessionDTB.oEnt(ttt).Index = TYPES_DB.ENTindexEnum.cod
                If currentTrasla > 0 Then oStm.SessionDTB.oEnt(7).Index = TYPES_DB.ENTindexEnum.cod
                NBuf_JwrTraslaDoDate(oStm, ttt, arrTrasl, boolCOL, currentTrasla)
                ENTindex(oStm, ttt)
                If currentTrasla > 0 Then ENTindex(oStm, 7)
            End If
            ' The page writer runs for date and plain shifts alike and receives the caller's
            ' original wTraslaAvanti, so it can still tell the zero case apart.
            NBuf_JwrTraslaDo064(oStm, oDDv, arrCOL, arrTrasl, boolCOL, wtyp, NpgJ, NpgH, wTraslaAvanti)
        End If

    End Sub
    ''' <summary>
    ''' Decimal overload of the shifted write: the same gathering of values and shifts, with JarrMIX
    ''' entries and the page position NpgH held as Decimal, ending in NBuf_JwrTraslaDo128.
    ''' </summary>
    Private Sub NBuf_JwrTrasla(oStm As COMMON_TYPES_NET.oStmType, oDDv As TYPES_DB.DDvType, ByRef JarrMIX As List(Of Decimal()), ByRef SparCur As Integer, ByRef wtyp As Short, ByRef NpgJ As Integer, ByRef NpgH As Decimal, ByRef wCol As Integer, ByRef ROWSready As Boolean, ByRef wTraslaCol As Integer, ByRef wTraslaAvanti As Short)

        Dim inpD(1) As Decimal, part_j As Decimal
        Dim ok As Boolean, c As Short, cTrasla As Short, currentTrasla As Short, Avanti As Short, ttt As Short, incValue As Integer, conibeg As Boolean
        Dim arrCOL(oStm.oLay.LayProps.h_FLD_NR - 1) As Object, boolCOL(oStm.oLay.LayProps.h_FLD_NR - 1) As Boolean, arrTrasl(oStm.oLay.LayProps.h_FLD_NR - 1) As Integer

        '----------------------------------------------------------
        cTrasla = wTraslaCol - 1
        Avanti = wTraslaAvanti
        incValue = 0
        conibeg = False
        ' Same rule as the Double overload: multiplier 1 and offset -1 when wTraslaAvanti is 0,
        ' unless the block before the shift column marks a date column.
        If Avanti = 0 Then
            Avanti = 1
            incValue = -1
            With oStm.oLay.Block(cTrasla)
                Select Case .tipo
                    Case TYPES_Layout.enuBlockType.DTVttt
                        If .DDv > 0 Then
                            If oStm.oDtb.DDv(.DDv).typ = 7 Then conibeg = True
                        End If
                    Case TYPES_Layout.enuBlockType.COLcal
                        If .AlgTyp = 2 Then conibeg = True
                End Select
            End With
            If conibeg Then
                ttt = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).time
                incValue = 0
            End If
        End If
        ok = False
        ' Row lookup paths match the Double overload, each growing SparCur by h_FLD_NR per call.
        If oStm.SessionDTB.oJob.JOBcnj = 0 Then
            For c = 0 To oStm.oLay.LayProps.h_FLD_NR - 1
                arrCOL(c) = 0
                boolCOL(c) = False
                arrTrasl(c) = 0
                SparCur += 1
                If JarrMIX(SparCur \ COMMON_GEN.K_JARR)(SparCur Mod COMMON_GEN.K_JARR) > -1 Then
                    boolCOL(c) = True
                    ' Math.Truncate drops the fraction of the Decimal entry before it indexes
                    ' ValuesROW, so 12.7 becomes entry 12.
                    part_j = Math.Truncate(JarrMIX(SparCur \ COMMON_GEN.K_JARR)(SparCur Mod COMMON_GEN.K_JARR))
                    part_j = oStm.oLay.ValuesROW(part_j).Vrow
                    If CDbl(oStm.oLay.ValuesN(part_j, wCol)) <> 0 Then
                        arrCOL(c) = oStm.oLay.ValuesN(part_j, wCol)
                        If conibeg Then
                            arrTrasl(c) = CInt(oStm.oLay.ValuesN(part_j, wTraslaCol).ToOADate() * Avanti + incValue)
                        Else
                            arrTrasl(c) = CInt(oStm.oLay.ValuesN(part_j, wTraslaCol) * Avanti + incValue)
                        End If
                        ok = True
                    End If
                End If
            Next c
        Else

            If ROWSready Then
                For c = 0 To oStm.oLay.LayProps.h_FLD_NR - 1
                    arrCOL(c) = 0
                    boolCOL(c) = False
                    arrTrasl(c) = 0
                    SparCur += 1
                    If JarrMIX(SparCur \ COMMON_GEN.K_JARR)(SparCur Mod COMMON_GEN.K_JARR) > -1 Then
                        boolCOL(c) = True
                        part_j = JarrMIX(SparCur \ COMMON_GEN.K_JARR)(SparCur Mod COMMON_GEN.K_JARR)
                        If part_j > 0 And Not CDbl(oStm.oLay.ValuesN(part_j, wCol)) = 0 Then
                            arrCOL(c) = oStm.oLay.ValuesN(part_j, wCol)
                            If conibeg Then
                                arrTrasl(c) = CInt(oStm.oLay.ValuesN(part_j, wTraslaCol).ToOADate() * Avanti + incValue)
                            Else
                                arrTrasl(c) = CInt(oStm.oLay.ValuesN(part_j, wTraslaCol) * Avanti + incValue)
                            End If
                            ok = True
                        End If
                    End If
                Next c
            Else
                For c = 0 To oStm.oLay.LayProps.h_FLD_NR - 1
                    arrCOL(c) = 0
                    boolCOL(c) = False
                    arrTrasl(c) = 0
                    SparCur += 1
                    If JarrMIX(SparCur \ COMMON_GEN.K_JARR)(SparCur Mod COMMON_GEN.K_JARR) > -1 Then
                        boolCOL(c) = True
                        part_j = oStm.SessionDTB.oJob.JobVrow(SparCur)
                        If part_j > 0 And Not CDbl(oStm.oLay.ValuesN(part_j, wCol)) = 0 Then
                            arrCOL(c) = oStm.oLay.ValuesN(part_j, wCol)
                            If conibeg Then
                                arrTrasl(c) = CInt(oStm.oLay.ValuesN(part_j, wTraslaCol).ToOADate() * Avanti + incValue)
                            Else
                                arrTrasl(c) = CInt(oStm.oLay.ValuesN(part_j, wTraslaCol) * Avanti + incValue)
                            End If
                            ok = True
                        End If
                    End If
                Next
            End If
        End If

        ' Date handling and index rebuilding keep the same order as the Double overload before the
        ' Decimal page writer runs.
        If ok Then
            If conibeg Then
                currentTrasla = 0
                If ttt = 8 And oStm.oDtb.DDe(7).ItemNr > 0 Then
                    For c = 1 To oStm.oDtb.DDrNr
                        If oStm.oDtb.DDr(c).idxl = 7 And oStm.oDtb.DDr(c).idxm = 8 Then currentTrasla = oStm.oDtb.DDr(c).offs : Exit For
                    Next c
                End If
                oStm.SessionDTB.oEnt(ttt).Index = TYPES_DB.ENTindexEnum.cod
                If currentTrasla > 0 Then oStm.SessionDTB.oEnt(7).Index = TYPES_DB.ENTindexEnum.cod
                NBuf_JwrTraslaDoDate(oStm, ttt, arrTrasl, boolCOL, currentTrasla)
                ENTindex(oStm, ttt)
                If currentTrasla > 0 Then ENTindex(oStm, 7)
            End If
            NBuf_JwrTraslaDo128(oStm, oDDv, arrCOL, arrTrasl, boolCOL, wtyp, NpgJ, NpgH, wTraslaAvanti)
        End If

    End Sub

    ''' <summary>
    ''' Saves each collected field as its own page, placed pperiod times its shift after the base
    ''' position NpgH, and skips fields whose shifted index falls outside the time dimension's
    ''' xMin..xMax.
    ''' </summary>
    Private Sub NBuf_JwrTraslaDo064(oStm As COMMON_TYPES_NET.oStmType, oDDv As TYPES_DB.DDvType, ByRef wrecX() As Object, ByRef wTrasla() As Integer, ByRef boolX() As Boolean, ByRef wtyp As Short, NpgJ As Integer, NpgH As Double, ByRef wTraslaAvanti As Short)

        Dim wpage As Double, ix As Short, ixBuff As Integer, conibeg As Integer, conifin As Integer, okK() As Boolean

        ' Here conibeg and conifin are the first and last valid indices of the target variable's
        ' time dimension, unrelated to the caller's flag of the same name.
        conibeg = oStm.oDtb.DDe(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).time).xMin
        conifin = oStm.oDtb.DDe(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).time).xMax

        ' With wTraslaAvanti 0 the base position is reset to the dimension start and fields with a
        ' negative shift are dropped; NpgH is passed by value, so the caller's copy is unchanged.
        If wTraslaAvanti = 0 Then
            ' For example xMin 3 with pperiod 10 gives NpgH 20; xMin 1 gives 0.
            NpgH = (conibeg - 1) * oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).pperiod
            For ix = 0 To oStm.oLay.LayProps.h_FLD_NR - 1
                If wTrasla(ix) < 0 Then boolX(ix) = False
            Next
        End If
        ' ixBuff is the 1-based index of the base page: NpgH 20 with pperiod 10 gives 20 \ 10 + 1
        ' = 3.
        ixBuff = (CLng(NpgH) \ CLng(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).pperiod)) + 1
        ReDim okK(oStm.oLay.LayProps.h_FLD_NR - 1)

        Dim part_id As TypedPairFast(Of Integer, Decimal) = Nothing
        Dim part_id_new As TypedPairFast(Of Integer, Double) = Nothing
        For ix = 0 To oStm.oLay.LayProps.h_FLD_NR - 1
            If boolX(ix) Then
                ' With xMin 1, xMax 12, ixBuff 3 and a shift of 10 the target index is 13, above
                ' xMax, so the field is skipped; boolX is the caller's boolCOL array, so the
                ' change is seen there too.
                If ixBuff + wTrasla(ix) < conibeg Or ixBuff + wTrasla(ix) > conifin Then
                    boolX(ix) = False
                End If
            End If
            If boolX(ix) Then
                ' Page offset of this field: pperiod 10 and shift 2 give 20, so its key is NpgH +
                ' 20.
                wpage = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).pperiod * CDec(wTrasla(ix))
                part_id_new = New TypedPairFast(Of Integer, Double)(NpgJ, (NpgH + wpage))
                ' okK is cleared on each pass so only field ix is marked for this save, letting
                ' each field land on its own shifted page.
                Array.Clear(okK, 0, okK.Length)
                okK(ix) = True
                ' Only the Double key part_id_new is filled here; part_id stays Nothing.
                oDDv.BAR5savePage(oStm, part_id_new, part_id, okK, wrecX, True, True, False)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Decimal counterpart of NBuf_JwrTraslaDo064 with the same range checks and per-field saves,
    ''' but it fills the Decimal key part_id and leaves part_id_new as Nothing.
    ''' </summary>
    Private Sub NBuf_JwrTraslaDo128(oStm As COMMON_TYPES_NET.oStmType, oDDv As TYPES_DB.DDvType, ByRef wrecX() As Object, ByRef wTrasla() As Integer, ByRef boolX() As Boolean, ByRef wtyp As Short, NpgJ As Integer, NpgH As Decimal, ByRef wTraslaAvanti As Short)

        Dim wpage As Decimal, ix As Short, ixBuff As Integer, conibeg As Integer, conifin As Integer, okK() As Boolean

        conibeg = oStm.oDtb.DDe(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).time).xMin
        conifin = oStm.oDtb.DDe(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).time).xMax

        If wTraslaAvanti = 0 Then
            NpgH = (conibeg - 1) * oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).pperiod
            For ix = 0 To oStm.oLay.LayProps.h_FLD_NR - 1
                If wTrasla(ix) < 0 Then boolX(ix) = False
            Next
        End If
        ' CLng rounds NpgH to a whole number before the integer division by pperiod.
        ixBuff = (CLng(NpgH) \ CLng(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).pperiod)) + 1
        ReDim okK(oStm.oLay.LayProps.h_FLD_NR - 1)
        Dim part_id As TypedPairFast(Of Integer, Decimal) = Nothing
        Dim part_id_new As TypedPairFast(Of Integer, Double) = Nothing
        For ix = 0 To oStm.oLay.LayProps.h_FLD_NR - 1
            If boolX(ix) Then
                If ixBuff + wTrasla(ix) < conibeg Or ixBuff + wTrasla(ix) > conifin Then
                    boolX(ix) = False
                End If
            End If
            If boolX(ix) Then
                wpage = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).pperiod * CDec(wTrasla(ix))
                ' The key position NpgH + wpage stays in Decimal for this field.
                part_id = New TypedPairFast(Of Integer, Decimal)(NpgJ, CDec(NpgH + wpage))
                Array.Clear(okK, 0, okK.Length)
                okK(ix) = True
                oDDv.BAR5savePage(oStm, part_id_new, part_id, okK, wrecX, True, True, False)
            End If
        Next
    End Sub
    '
    Private Sub NBuf_JwrDo(oStm As COMMON_TYPES_NET.oStmType, ByRef JarrMIX As List(Of Decimal()), oDDv As TYPES_DB.DDvType, ByRef SparCur As Integer, ByRef wtyp As Short, ByRef NpgJ As Integer, ByRef NpgH As Decimal, ByRef wCol As Integer, ByRef ROWSready As Boolean)
        '
        Dim part_j As Decimal
        ' Writes all field columns of one row into the single page NpgJ/NpgH without any shift,
        ' collecting wCol values by type and saving them in one BAR5savePage call.
        Dim oLay As TYPES_Layout.LayoutType = oStm.oLay, oLayPr As TYPES_Layout.LayPropsType = oStm.oLay.LayProps, okX As Boolean, boolDATE As Boolean, boolNCJ As Boolean, c As Short, defaultvalue As Object
        Dim arrCOL(oLayPr.h_FLD_NR - 1) As Object, boolCOL(oLayPr.h_FLD_NR - 1) As Boolean
        '
        If wtyp = 5 Or wtyp = 6 Then
            ' wtyp 5 or 6 treats the column as text with an empty-string default, 7 as dates with
            ' a Nothing default, and any other value as numbers with default 0.
            boolDATE = False : boolNCJ = False : defaultvalue = String.Empty
        ElseIf wtyp = 7 Then
            boolDATE = True : boolNCJ = False : defaultvalue = Nothing
        Else
            boolNCJ = True : boolDATE = False : defaultvalue = CInt(0)
        End If
        ' okX records whether any field got a usable value; it is handed to BAR5savePage, which is
        ' called whether or not it is set.
        okX = False
        Dim part_id As TypedPairFast(Of Integer, Decimal) = Nothing
        Dim part_id_new As TypedPairFast(Of Integer, Double) = Nothing
        ' Same three row lookup paths as the shifted write, each moving SparCur by one per field.
        If oStm.SessionDTB.oJob.JOBcnj = 0 Then
            For c = 0 To oLayPr.h_FLD_NR - 1
                arrCOL(c) = defaultvalue
                boolCOL(c) = False
                SparCur += 1
                If JarrMIX(SparCur \ COMMON_GEN.K_JARR)(SparCur Mod COMMON_GEN.K_JARR) > -1 Then
                    boolCOL(c) = True
                    ' In this path the truncated entry is mapped through ValuesROW, and the row is
                    ' not checked to be positive.
                    part_j = Math.Truncate(JarrMIX(SparCur \ COMMON_GEN.K_JARR)(SparCur Mod COMMON_GEN.K_JARR))
                    part_j = oLay.ValuesROW(part_j).Vrow
                    If boolDATE Then
                        ' A date is kept only when present, accepted by IsDate and not equal to
                        ' Nothing, which for a Date is 1/1/0001 00:00; DateValue keeps the date
                        ' part only, so a time of day is dropped.
                        If Not IsNothing(oLay.ValuesN(part_j, wCol)) Then
                            If IsDate(oLay.ValuesN(part_j, wCol)) Then
                                If Not DateValue(oLay.ValuesN(part_j, wCol)) = Nothing Then
                                    arrCOL(c) = DateValue(oLay.ValuesN(part_j, wCol))
                                    okX = True
                                End If
                            End If
                        End If
                    ElseIf boolNCJ Then
                        ' Numbers are kept only when they convert to a nonzero Double.
                        If CDbl(oLay.ValuesN(part_j, wCol)) <> 0 Then
                            arrCOL(c) = oLay.ValuesN(part_j, wCol)
                            okX = True
                        End If
                    ElseIf Not Trim(oLay.ValuesN(part_j, wCol)) = "" Then
                        ' Text is kept only when it is not blank after Trim.
                        arrCOL(c) = oLay.ValuesN(part_j, wCol)
                        okX = True
                    End If
                End If
            Next c
        Else
            ' With ROWSready the JarrMIX entry is the row, used only when positive.
            If ROWSready Then
                For c = 0 To oLayPr.h_FLD_NR - 1
                    arrCOL(c) = defaultvalue
                    boolCOL(c) = False
                    SparCur += 1
                    If JarrMIX(SparCur \ COMMON_GEN.K_JARR)(SparCur Mod COMMON_GEN.K_JARR) > -1 Then
                        boolCOL(c) = True
                        part_j = JarrMIX(SparCur \ COMMON_GEN.K_JARR)(SparCur Mod COMMON_GEN.K_JARR)
                        If part_j > 0 Then
                            If boolDATE Then
                                If Not IsNothing(oLay.ValuesN(part_j, wCol)) Then
                                    If IsDate(oLay.ValuesN(part_j, wCol)) Then
                                        If Not DateValue(oLay.ValuesN(part_j, wCol)) = Nothing Then
                                            arrCOL(c) = DateValue(oLay.ValuesN(part_j, wCol))
                                            okX = True
                                        End If
                                    End If
                                End If
                            ElseIf boolNCJ Then
                                If CDbl(oLay.ValuesN(part_j, wCol)) <> 0 Then
                                    arrCOL(c) = oLay.ValuesN(part_j, wCol)
                                    okX = True
                                End If
                            ElseIf Not Trim(oLay.ValuesN(part_j, wCol)) = "" Then
                                arrCOL(c) = oLay.ValuesN(part_j, wCol)
                                okX = True
                            End If
                        End If
                    End If
                Next c
            Else
                ' Otherwise JobVrow at the cursor gives the row, and JarrMIX only marks presence.
                For c = 0 To oLayPr.h_FLD_NR - 1
                    arrCOL(c) = defaultvalue
                    boolCOL(c) = False
                    SparCur += 1
                    If JarrMIX(SparCur \ COMMON_GEN.K_JARR)(SparCur Mod COMMON_GEN.K_JARR) > -1 Then
                        boolCOL(c) = True
                        part_j = oStm.SessionDTB.oJob.JobVrow(SparCur)
                        If part_j > 0 Then
                            If boolDATE Then
                                If Not IsNothing(oLay.ValuesN(part_j, wCol)) Then
                                    If IsDate(oLay.ValuesN(part_j, wCol)) Then
                                        If Not DateValue(oLay.ValuesN(part_j, wCol)) = Nothing Then
                                            arrCOL(c) = DateValue(oLay.ValuesN(part_j, wCol))
                                            okX = True
                                        End If
                                    End If
                                End If
                            ElseIf boolNCJ Then
                                If CDbl(oLay.ValuesN(part_j, wCol)) <> 0 Then
                                    arrCOL(c) = oLay.ValuesN(part_j, wCol)
                                    okX = True
                                End If
                            ElseIf Not Trim(oLay.ValuesN(part_j, wCol)) = "" Then
                                arrCOL(c) = oLay.ValuesN(part_j, wCol)
                                okX = True
                            End If
                        End If
                    End If
                Next
            End If
        End If
        '
        If oDDv.EngineBit = BoardSharedStructures.EngineBit.T128 Then
            ' The key type follows the engine: T128 engines get a Decimal page key, others a
            ' Double one, the unused pair staying Nothing.
            part_id = New TypedPairFast(Of Integer, Decimal)(NpgJ, NpgH)
        Else
            part_id_new = New TypedPairFast(Of Integer, Double)(NpgJ, CDbl(NpgH))
        End If
        ' Unlike the shifted write, all fields go in one call, with boolCOL marking which ones
        ' were present.
        oDDv.BAR5savePage(oStm, part_id_new, part_id, boolCOL, arrCOL, okX, False, False)
    End Sub
    '
End Module
