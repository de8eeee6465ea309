' Turns computed values into exported text and writes values into the layout's buffer arrays.
' aaAsciiVrbAddRow builds one output row: it decodes a position read from the layout's jarr064 or
' jarr128 arrays into entity codes, then appends the value either tab-delimited or in fixed-width
' columns. aaAsciiVrbTen deletes and rewrites the ASCII file, hands the writer to the value's
' BAR5TEN.ExtractAscii, and then writes a companion "Cfg" file that describes each column. The
' other routines convert dates into time-entity positions, reapply a block's ReferTo selections,
' test a component against those selections, and drive the per-column buffer writes. They share
' state through oStm, chiefly oStm.oLay.LayProps, whose Sparini, JarrMod, mNRD and mNRJ fields are
' set here before the write calls.
Imports COMMON_TYPES_NET.oStmType

Imports System.Text
Imports COMMON_TYPES_NET
Imports TYPES_DB
Imports TYPES_Layout

Partial Module RGA_01

    ''' <summary>
    ''' Returns one text row for the cell at flat index f + Jini + 1 of the position array. The
    ''' decoded entity codes are stored in wEcod, and the first wNrd of them start the row, followed
    ''' by wVal formatted according to oDDv.typ. TabDelimited chooses tab separators over fixed
    ''' widths. For numeric types, FloatingPoint chooses the plain ToString over five fixed
    ''' decimals.
    ''' </summary>
    Private Function aaAsciiVrbAddRow(ByVal oStm As oStmType, ByVal oDDv As DDvType,
                                      ByVal JarrEngine128 As Boolean,
                                        ByRef bRiga() As Byte, ByRef j As Short, ByRef f As Short, ByRef Jini As Integer,
                                      ByRef wEnts() As Short, ByRef wEcod() As String,
                                      ByRef wNrd As Short, ByRef wNrj As Short,
                                      ByRef wVal As Object,
                                      ByVal FloatingPoint As Boolean,
                                      ByVal TabDelimited As Boolean) As String

        Dim wrow As String
        Dim i As Short, n As Short

        Dim wPosCurr As Decimal
        Dim wPosTarg As Decimal
        Dim wTest As Decimal
        Dim wVdec As String
        Dim AddStr As String = String.Empty
        Dim wVstr As String

        'Decodifica Entita'
        If (j = 0) Then
            'Decodifica Matrice Unica
            wPosTarg = oStm.oLay.LayProps.jarr064(CInt(f + Jini + 1) \ COMMON_GEN.K_JARR)(CInt(f + Jini + 1) Mod COMMON_GEN.K_JARR)
            ' With j = 0 there is a single entity. The value read from jarr064 is used directly as
            ' its index, and only wEcod(1) is filled. As in every read here, the flat index is
            ' split into a chunk (index \ K_JARR) and a slot within it (index Mod K_JARR).
            n = wEnts(1)
            oStm.oDtb.ENT(n).BIdxSeek(oStm, CInt(wPosTarg))
            wEcod(1) = oStm.oDtb.ENT(n).B_CodeGet(oStm)
        Else
            'Decodifica Dimensionale
            If JarrEngine128 Then
                ' With a dimensional set, the array that matches the set's engine width holds one
                ' linear position covering all of the set's dimensions.
                wPosCurr = oStm.oLay.LayProps.jarr128(CInt(f + Jini + 1) \ COMMON_GEN.K_JARR)(CInt(f + Jini + 1) Mod COMMON_GEN.K_JARR)
            Else
                wPosCurr = oStm.oLay.LayProps.jarr064(CInt(f + Jini + 1) \ COMMON_GEN.K_JARR)(CInt(f + Jini + 1) Mod COMMON_GEN.K_JARR)
            End If

            ' wTest = 0 marks the first pass. The loop runs from the last dimension to the first
            ' and peels each one off using the multipliers in DDj(j).Dims.dmk. The first pass
            ' divides the whole position by dmk(wNrj). Each later pass takes the remainder by the
            ' previous multiplier and divides it by the current one, and +1 turns the zero-based
            ' quotient into a one-based index. Example with dmk(2) = 4, dmk(1) = 1 and position 9:
            ' dimension 2 gets 9 \ 4 + 1 = 3, and dimension 1 gets (9 - 2 × 4) \ 1 + 1 = 2.
            wTest = 0
            For i = wNrj To 1 Step -1
                n = wEnts(i)
                If (wTest = 0) Then
                    wPosTarg = Math.Truncate(wPosCurr / oStm.oDtb.DDj(j).Dims.dmk(i)) + 1
                    wTest = oStm.oDtb.DDj(j).Dims.dmk(i)
                Else
                    wPosTarg = Math.Truncate(wPosCurr / wTest)
                    wPosTarg = wPosCurr - (wPosTarg * wTest)
                    wTest = oStm.oDtb.DDj(j).Dims.dmk(i)
                    wPosTarg = Math.Truncate(wPosTarg / wTest) + 1
                End If
                wPosTarg = Math.Truncate(wPosTarg)

                ' Each decoded index is sought in its own entity, wEnts(i), and the code found
                ' there is stored in the same dimension slot of wEcod.
                oStm.oDtb.ENT(n).BIdxSeek(oStm, CInt(wPosTarg))
                wEcod(i) = oStm.oDtb.ENT(n).B_CodeGet(oStm)
            Next
        End If
        ' The row holds the entity codes in dimension order, 1 to wNrd, then the value. No line
        ' terminator is added here.
        wrow = String.Empty

        If (TabDelimited) Then
            ' Every code is followed by a tab, so the value is always the last field of the row.
            For i = 1 To wNrd
                wrow &= wEcod(i) & vbTab
            Next
            Select Case oDDv.typ
                ' Types 1 to 4 are formatted as numbers. Without FloatingPoint they get exactly
                ' five decimals, so 3.5 becomes "3.50000", with the current culture's decimal
                ' separator.
                Case 1, 2, 3, 4
                    If (FloatingPoint) Then
                        wrow &= wVal.ToString
                    Else
                        wrow &= Format(wVal, "0.00000")
                    End If
                Case CType(TYPES_DB.DDvTypEnum.STR, TYPES_DB.DDvTypEnum)
                    ' Line breaks and tabs are replaced by spaces so that a text value cannot
                    ' split the row or add a column. CRLF is replaced before single CR and LF, so
                    ' a Windows line break becomes one space rather than two.
                    If (wVal.ToString.Contains(vbCrLf)) Then wVal = Replace(wVal.ToString, vbCrLf, " ")
                    If (wVal.ToString.Contains(CChar(vbCr))) Then wVal = Replace(wVal.ToString, CChar(vbCr), " ")
                    If (wVal.ToString.Contains(CChar(vbLf))) Then wVal = Replace(wVal.ToString, CChar(vbLf), " ")
                    If (wVal.ToString.Contains(CChar(vbTab))) Then wVal = Replace(wVal.ToString, CChar(vbTab), " ")
                    wrow &= wVal.ToString
                Case CType(TYPES_DB.DDvTypEnum.NOTE, TYPES_DB.DDvTypEnum)
                    'In ascii, conversione delle Note in stringa
                    wrow &= wVal.ToString
                Case CType(TYPES_DB.DDvTypEnum.DAT, TYPES_DB.DDvTypEnum)
                    ' Dates always take eight characters, yyyyMMdd, in both layouts.
                    wrow &= Format(wVal, "yyyyMMdd")
                Case CType(TYPES_DB.DDvTypEnum.XFS, TYPES_DB.DDvTypEnum)
                    wrow &= wVal.ToString
            End Select
        Else
            ' In the fixed layout, each code is passed to FixedLenString with its entity's wco as
            ' the width. aaAsciiVrbTen derives the start positions in the Cfg file from the same
            ' wco values, so the two must stay in step.
            For i = 1 To wNrd
                wrow &= FixedLenString(wEcod(i), CInt(oStm.oDtb.DDe(wEnts(i)).wco))
            Next

            Select Case oDDv.typ
                Case 1, 2, 3, 4
                    If (FloatingPoint) Then
                        wVdec = wVal.ToString
                    Else
                        wVdec = Format(wVal, "0.00000")
                    End If
                    ' Numbers are right-aligned in a 20-character field. The layout file declares
                    ' width 20 for every value that is neither a string nor a note.
                    If (Len(wVdec) < 20) Then
                        ' Example: "3.50000" has 7 characters, so 13 spaces are put in front of
                        ' it.
                        AddStr = New String(" ", CInt(20 - Len(wVdec)))
                        wVstr = AddStr & wVdec
                    Else
                        wVstr = FixedLenString(wVdec, 20)
                    End If
                    wrow &= wVstr
                Case CType(TYPES_DB.DDvTypEnum.STR, TYPES_DB.DDvTypEnum)
                    ' Text is padded on the right to the value's StrLen, which is the width
                    ' aaAsciiVrbTen records for STR values.
                    wrow &= wVal.ToString.PadRight(oDDv.StrLen)
                Case CType(TYPES_DB.DDvTypEnum.NOTE, TYPES_DB.DDvTypEnum)
                    'In ascii, conversione delle Note in stringa
                    wrow &= wVal.ToString.PadRight(100)
                Case CType(TYPES_DB.DDvTypEnum.DAT, TYPES_DB.DDvTypEnum)
                    wrow &= Format(wVal, "yyyyMMdd")
                Case CType(TYPES_DB.DDvTypEnum.XFS, TYPES_DB.DDvTypEnum)
                    wrow &= wVal.ToString
            End Select
        End If

        Return wrow

    End Function

    ''' <summary>
    ''' Writes the value oDDv to AsciiFileName, then writes a layout file beside it. With
    ''' TabDelimited, a header line comes first: the est label of each dimension entity followed by
    ''' the value's est. The rest of the data file is left to oDDv.BAR5TEN.ExtractAscii, which
    ''' receives the same writer.
    ''' </summary>
    Public Sub aaAsciiVrbTen(ByVal oStm As oStmType, ByVal oDDv As DDvType, ByRef AsciiFileName As String,
                             ByVal FloatingPoint As Boolean,
                             ByVal TabDelimited As Boolean)

        Dim wArrCFG() As String
        Try
            Dim wHdr As String = String.Empty
            Dim i As Short
            If TabDelimited Then
                For i = 1 To oDDv.Dims.nrd
                    wHdr &= oStm.oDtb.DDe(oDDv.Dims.DDe(i)).est & vbTab
                Next
                wHdr &= oDDv.est
                'Write string in ascii file
            End If

            ' The old file is deleted first because File.OpenWrite does not truncate an existing
            ' file. Without this step, a shorter export would keep the tail of the previous one.
            FileKill(AsciiFileName)
            ' The StreamWriter uses UTF-8 without a byte-order mark, and TextWriter.Synchronized
            ' puts a lock around each write on the shared writer. The Using block closes the file
            ' before the layout file is built.
            Using wIOS As IO.TextWriter = IO.TextWriter.Synchronized(New IO.StreamWriter(IO.File.OpenWrite(AsciiFileName), New UTF8Encoding(False), GetBufferSize(AsciiFileName)))
                If TabDelimited Then wIOS.WriteLine(wHdr)
                oDDv.BAR5TEN.ExtractAscii(oStm, wIOS, FloatingPoint, TabDelimited, AsciiFileName)
            End Using

            ' The layout file is built only when the data file exists after the export. wArrCFG
            ' gets one line per dimension plus one for the value, starting at index 1. Index 0
            ' stays empty.
            If FileExists(AsciiFileName) Then
                Dim wLen As Short
                Dim wLenInt As Short
                Dim wCnt As Short
                Dim wNrd As Short
                wCnt = 0
                wNrd = 0
                wLenInt = 0
                ReDim wArrCFG(oDDv.Dims.nrd + 1)
                For i = 1 To oDDv.Dims.nrd
                    wCnt = CShort(oDDv.Dims.DDe(i))
                    wNrd += 1
                    If TabDelimited Then
                        ' Entities with index 10 or lower are tagged "Date", and all others
                        ' "Code". Each line holds the tag, a five-digit start, a five-digit width,
                        ' then the entity's nam and est.
                        If wCnt <= 10 Then
                            ' In the tab layout, the start field holds the column number and the
                            ' width is written as 00000.
                            wArrCFG(wNrd) = "Date" & Format(wNrd, "00000") & "00000" & oStm.oDtb.DDe(wCnt).nam & oStm.oDtb.DDe(wCnt).est
                        Else
                            wArrCFG(wNrd) = "Code" & Format(wNrd, "00000") & "00000" & oStm.oDtb.DDe(wCnt).nam & oStm.oDtb.DDe(wCnt).est
                        End If
                    Else
                        If wCnt <= 10 Then
                            ' In the fixed layout, the start is the one-based character position
                            ' and the width is wco. Example with widths 8 and 6: the first code
                            ' has 00001 and 00008, the second has 00009 and 00006, and the value
                            ' starts at 00015.
                            wArrCFG(wNrd) = "Date" & Format(wLenInt + 1, "00000") & Format(oStm.oDtb.DDe(wCnt).wco, "00000")
                        Else
                            wArrCFG(wNrd) = "Code" & Format(wLenInt + 1, "00000") & Format(oStm.oDtb.DDe(wCnt).wco, "00000")
                        End If
                        wArrCFG(wNrd) &= oStm.oDtb.DDe(wCnt).nam & oStm.oDtb.DDe(wCnt).est
                        ' wLenInt is the running total of the code widths, so the value column
                        ' starts right after the last code.
                        wLenInt += CShort(oStm.oDtb.DDe(wCnt).wco)
                    End If
                Next
                wNrd += 1

                If TabDelimited Then
                    ' The value line is tagged with four spaces instead of Date or Code.
                    wArrCFG(wNrd) = "    " & Format(wNrd, "00000") & "00000" & oDDv.nam & oDDv.est
                Else
                    ' The width recorded here must match what aaAsciiVrbAddRow writes: StrLen for
                    ' text, 100 for notes and 20 for every other type.
                    If oDDv.typ = TYPES_DB.DDvTypEnum.STR Then
                        wLen = oDDv.StrLen
                    ElseIf oDDv.typ = TYPES_DB.DDvTypEnum.NOTE Then
                        wLen = 100
                    Else
                        wLen = 20
                    End If
                    wArrCFG(wNrd) = "    " & Format(wLenInt + 1, "00000") & Format(wLen, "00000")
                    wArrCFG(wNrd) &= oDDv.nam & oDDv.est
                End If
                ' The layout file is written only when the file name contains a dot. Its path
                ' keeps the folder and the name up to and including the first dot, then adds
                ' "Cfg". So "out.txt" becomes "out.Cfg", and "a.b.txt" becomes "a.Cfg".
                If InStr(IO.Path.GetFileName(AsciiFileName), ".") > 0 Then
                    Dim wFileName As String = IO.Path.GetFileName(AsciiFileName)
                    Dim wFileCfg As String = Left(AsciiFileName, Len(AsciiFileName) - Len(wFileName) + InStr(wFileName, ".")) & "Cfg"
                    ' Deleted first for the same reason as the data file: OpenWrite would keep any
                    ' longer old content.
                    FileKill(wFileCfg)
                    Using wIOS As New IO.StreamWriter(IO.File.OpenWrite(wFileCfg), New UTF8Encoding(False))
                        For i = 1 To wNrd
                            wIOS.WriteLine(wArrCFG(i))
                        Next
                    End Using
                End If
            End If

        Catch ex As Exception
            ' The data file is removed and the error passed on to the caller. A layout file
            ' already written is not removed here.
            FileKill(AsciiFileName)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' For each field flagged in boolX, takes the date held in wTrasla(i) as an OLE Automation date
    ''' number and finds the matching member of time entity wDDeTime. wTrasla(i) is then overwritten
    ''' with that member's position minus 1. Fields whose code is not found have their flag cleared,
    ''' so afterwards boolX marks only the fields that were found.
    ''' </summary>
    Private Sub NBuf_JwrTraslaDoDate(ByVal oStm As oStmType, ByVal wDDeTime As Short,
                    ByRef wTrasla() As Integer, ByRef boolX() As Boolean, ByRef wWeekOffs As Short)
        Dim xDate As String
        Dim wMonth As Short
        Dim i As Short
        For i = 0 To oStm.oLay.LayProps.h_FLD_NR - 1
            If boolX(i) Then
                'Converte la data nello stesso formato della entTime
                Select Case wDDeTime
                    ' Each case builds the code in the format of that time entity. Case 2 numbers
                    ' two-month periods and case 3 numbers quarters. For May (month 5), (5 + 1) \
                    ' 2 = 3 gives "03", and (5 + 2) \ 3 = 2 gives "02".
                    Case 1
                        xDate = Format(DateTime.FromOADate(wTrasla(i)), "yyyyMM")
                    Case 2
                        wMonth = CShort(Format(DateTime.FromOADate(wTrasla(i)), "MM"))
                        xDate = Format(DateTime.FromOADate(wTrasla(i)), "yyyy") & Format((wMonth + 1) \ 2, "00")
                    Case 3
                        wMonth = CShort(Format(DateTime.FromOADate(wTrasla(i)), "MM"))
                        xDate = Format(DateTime.FromOADate(wTrasla(i)), "yyyy") & Format((wMonth + 2) \ 3, "00")
                    Case 6
                        xDate = Format(DateTime.FromOADate(wTrasla(i)), "yyyy")
                    Case 7
                        xDate = Format(DateTime.FromOADate(wTrasla(i)), "yyyyMMdd")
                    Case 8
                        ' With a week offset, the day entity (7) is used instead of the week
                        ' entity. Because wDDeTime itself is set to 7, every later field in this
                        ' call also takes the case 7 path.
                        If wWeekOffs > 0 Then
                            wDDeTime = 7
                            xDate = Format(DateTime.FromOADate(wTrasla(i)), "yyyyMMdd")
                        Else
                            ' Without an offset, the code is the calendar year of the date
                            ' followed by the two-digit week number from GetWeekNRpure.
                            wMonth = CShort(BEng_Time.GetWeekNRpure(oStm, wTrasla(i)))
                            xDate = Format(DateTime.FromOADate(wTrasla(i)), "yyyy") & Format(wMonth, "00")
                        End If
                End Select
                ' The seek goes through the entity's code index. The result is read from the
                ' session copy, oStm.SessionDTB.oEnt(wDDeTime).NoMatch.
                oStm.oDtb.ENT(wDDeTime).BCodSeekIdx(oStm, xDate, 0)
                If oStm.SessionDTB.oEnt(wDDeTime).NoMatch Then
                    boolX(i) = False
                Else
                    If wWeekOffs = 0 Then
                        ' Without an offset, the entity's sidx minus 1 is stored. With an offset,
                        ' the value B_RelMoreGet returns for it, minus 1, is stored instead.
                        wTrasla(i) = oStm.oDtb.ENT(wDDeTime).B_SidxGet(oStm) - 1
                    Else
                        wTrasla(i) = oStm.oDtb.ENT(wDDeTime).B_RelMoreGet(oStm, wWeekOffs) - 1
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Reapplies the ReferTo selections of block wBlk. All trees are reset in a first pass and all
    ''' lists are kept in a second. This way, no reset can clear a list that was kept earlier in the
    ''' same call.
    ''' </summary>
    Public Sub SelectReferTo(ByVal oStm As oStmType, ByRef wBlk As Short)

        Dim xPack As BoardSharedStructures.UserSelection
        Dim wDDe As Short

        'ReferTo
        For Each xPack In oStm.oLay.Block(wBlk).ReferTo
            ' EntTbl maps the selection's EntityIdx to a DDe index. Only entities with a non-zero
            ' Tree are reset.
            wDDe = oStm.oDtb.EntTbl(xPack.EntityIdx)
            If (oStm.oDtb.DDe(wDDe).Tree) Then
                SelResetTree(oStm, oStm.oDtb.DDe(wDDe).Tree)
            End If
        Next

        For Each xPack In oStm.oLay.Block(wBlk).ReferTo
            ' Each ReferTo entry is then applied in Standard selection mode.
            SelKeepList(oStm, xPack, BoardSharedStructures.UserSelectionMode.Standard)
        Next

    End Sub
    ''' <summary>
    ''' Returns True when the component at position EntsPos of oStm.oLay.Ents is tied to at least
    ''' one ReferTo entry of block b. It is tied either when it is that entry's entity, or when a
    ''' DDr relation links the two in either direction. An EntsPos of zero returns False without
    ''' checking anything.
    ''' </summary>
    Public Function RefToChkNow(ByVal oStm As oStmType, ByRef b As Short, ByRef wDDv As Short, ByRef EntsPos As Short) As Boolean
        'EntsPos Posizione Nell'Array Ents di Episodio con Componente corrente in Fase di read
        'RefTo Check Right Position (Right Rif/Idx)
        Dim e As Short
        Dim eposlp As Short
        Dim reftolp As Integer
        Dim entlp As Short
        Dim b_test As Boolean
        Dim rtol As BoardSharedStructures.UserSelection
        RefToChkNow = False
        b_test = False
        ' b_test is only ever set to True, so the loop visits every entry and a single match
        ' decides the result.
        If (EntsPos) Then
            For Each rtol In oStm.oLay.Block(b).ReferTo
                reftolp = rtol.EntityIdx
                entlp = oStm.oDtb.EntTbl(reftolp)
                eposlp = 0
                ' Direct match: the component's DDe is the entity that the entry points to.
                If (oStm.oLay.Ents(EntsPos).DDe = entlp) Then eposlp = EntsPos
                If (eposlp = 0) Then
                    ' Otherwise the relations are searched. Here EntityIdx is compared with the
                    ' component's idx, not with its DDe index.
                    For e = 1 To oStm.oDtb.DDrNr
                        If (oStm.oDtb.DDr(e).idxm = oStm.oLay.Ents(EntsPos).idx And oStm.oDtb.DDr(e).idxl = reftolp) Then
                            eposlp = EntsPos
                            Exit For
                        End If
                        If (oStm.oDtb.DDr(e).idxm = reftolp And oStm.oDtb.DDr(e).idxl = oStm.oLay.Ents(EntsPos).idx) Then
                            eposlp = EntsPos
                            Exit For
                        End If
                    Next
                End If
                If (eposlp > 0) Then
                    b_test = True
                End If
            Next
            RefToChkNow = b_test
        End If
    End Function

    ''' <summary>
    ''' Writes the value DDv(wDDv) through the buffer write routines for each index in the target
    ''' range, using HshH as the base of wPerc. First the value is loaded (BAR5Load, then GetNrRec),
    ''' and the index range and the position array for its dimension set are prepared. Then, for
    ''' each index, every JarrMod slice that qualifies goes to NBuf_JwrDo, or to NBuf_JwrTrasla when
    ''' the layout has a non-zero TraslaBlk.
    ''' </summary>
    Private Sub NBuf_JWR_STD(ByVal oStm As oStmType, ByRef wDDv As Short, ByVal BlkNEB As Lay_Rga3.NEBtype, ByRef HshH As Decimal)
        '******* NBUF_JWR_STD Serve per scrivere i campi dell'NBuffer che sono in percentuale
        Dim wTarg As Short = 0

        With oStm.oLay.LayProps

            Dim wDDj As Short
            Dim i As Short
            '---------Nr rec in dipendenza del tipo formattazione---------------------------
            Dim h As Integer, k2 As Integer
            'Sezione file dato in scrittura
            '------------------------------------------------
            Dim mTEMPO As Boolean
            Dim wDBptr As Short
            Dim wPerc As Decimal
            Dim wBlkTarg As Short
            Dim wIdxStart As Integer
            Dim wIdxEnd As Integer
            Dim wIdxWrite As Integer
            Dim wTraslaBlk As Integer
            Dim wSign As Short
            Dim wDDvRec As DDvType = oStm.oDtb.DDv(wDDv)

            Dim wDimEnt() As Decimal

            With wDDvRec
                ' wDimEnt keeps the value's own dimension multipliers (dmk), which are passed to
                ' InstatJ below.
                ReDim wDimEnt(.Dims.nrd)
                For i = 1 To .Dims.nrd
                    wDimEnt(i) = .Dims.dmk(i)
                Next
                ' tenMode = 0 gives mTEMPO = True, and mTEMPO is passed to BAR5Load.
                mTEMPO = .tenMode = 0
                .BAR5Load(oStm, mTEMPO)
                .GetNrRec(0, Nothing)
                ' The value type is what the write routines receive as wDBptr.
                wDBptr = .typ
            End With

            .mNRD = wDDvRec.Dims.nrd

            'SEZIONE SCRITTURA
            Dim OkLood As Boolean
            ' Without an across entity (JobAcrDDe = 0) the range is a single index: the block's
            ' Bend when not summarizing, or 2 when summarizing. With an across entity, it is the
            ' indices strictly between Bini and Bend of the target block, which is block 1 when
            ' summarizing. If Bend - Bini is under 2, nothing is written.
            If Not oStm.SessionDTB.oJob.JOBsummarizing Then
                wBlkTarg = oStm.SessionDTB.oJob.JOBtargetBlk
                If oStm.SessionDTB.oJob.JobAcrDDe = 0 Then
                    wIdxStart = oStm.oLay.Block(.blk).Bend
                    wIdxEnd = oStm.oLay.Block(.blk).Bend
                Else
                    wIdxStart = oStm.oLay.Block(wBlkTarg).Bini + 1
                    wIdxEnd = oStm.oLay.Block(wBlkTarg).Bend - 1
                End If
            Else
                wBlkTarg = 1 'Blocco Diventa un Acrossing
                If oStm.SessionDTB.oJob.JobAcrDDe = 0 Then
                    wIdxStart = 2
                    wIdxEnd = 2
                Else
                    wIdxStart = oStm.oLay.Block(wBlkTarg).Bini + 1
                    wIdxEnd = oStm.oLay.Block(wBlkTarg).Bend - 1
                End If
            End If

            .DHpar = 0
            ' CNJ gives the value's dimensional set. mNRJ is that set's dimension count, or 1 when
            ' there is no set.
            wDDj = wDDvRec.CNJ
            .mNRJ = 0
            If wDDj > 0 Then
                .mNRJ = oStm.oDtb.DDj(wDDj).Dims.nrd
            End If
            Dim wDdjEngine128 As Boolean
            wDdjEngine128 = False
            Dim wRGT As Lay_Rga2.RGT = New Lay_Rga2.RGT(oStm, oStm.oLay.LayProps, BlkNEB, wDDvRec)

            ' With a set and a row mode of avr__ or sgma, the positions are retrieved into the
            ' array of matching width. With any other row mode, JarrGet_AJ fills them.
            If (wDDj > 0) Then
                wDdjEngine128 = (oStm.oDtb.DDj(wDDj).EngineBit = BoardSharedStructures.EngineBit.E128)
                If .ROWmode(.blk) = BEng_ROWmode.avr__ Or .ROWmode(.blk) = BEng_ROWmode.sgma Then
                    If wDdjEngine128 Then
                        wRGT.JOBjarrRetrieve(wDDj, .jarr128)
                    Else
                        wRGT.JOBjarrRetrieve(wDDj, .jarr064)
                    End If
                Else
                    wRGT.JarrGet_AJ(wDDj, 0)
                End If
            Else
                ' Without a set, the array is filled from the value's first dimension entity and
                ' treated as a single-column matrix. wTarg = 1 then moves every write index one
                ' place on, so wIdxWrite is Sparini instead of Sparini - 1.
                If (.mNRD = 1) Then
                    wRGT.JarrSet_AN(wDDvRec.Dims.DDe(1), wDDv)
                    .mNRJ = 1
                    wTarg = 1
                Else
                    wRGT.JarrSet_AN(wDDvRec.Dims.DDe(1), wDDv)
                    .mNRJ = 1 'CONSIDERA MATRICE MONOCOLONNA
                    wTarg = 1
                End If
            End If

            Dim wChkReadTime As Boolean
            wChkReadTime = False
            ' Indices are checked against the selection only when all of these hold: there is an
            ' across entity, WintOn or RuleOn is 2, and that entity's Instat is below its ItemNr.
            ' In that case, indices whose eidx fails SelStatusQuery are skipped.
            If oStm.SessionDTB.oJob.JobAcrDDe > 0 And (oStm.oLay.WintOn = 2 Or oStm.oLay.RuleOn = 2) Then
                wChkReadTime = (oStm.SessionDTB.oEnt(oStm.SessionDTB.oJob.JobAcrDDe).Instat < oStm.oDtb.DDe(oStm.SessionDTB.oJob.JobAcrDDe).ItemNr)
            End If

            For k2 = wIdxStart To wIdxEnd
                If oStm.SessionDTB.oJob.JobAcrDDe = 0 Then
                    wPerc = HshH
                Else
                    If wChkReadTime Then
                        If Not SelStatusQuery(oStm, oStm.SessionDTB.oJob.JobAcrDDe, oStm.oLay.ValuesCOL(k2).eidx) Then
                            Continue For
                        End If
                    End If
                    ' Each across element moves the base by JobAcrHsh. With HshH = 1000, JobAcrHsh
                    ' = 50 and eidx = 3, wPerc = 1000 + 2 × 50 = 1100.
                    wPerc = CDec(CDbl(HshH) + ((CInt(oStm.oLay.ValuesCOL(k2).eidx) - 1) * oStm.SessionDTB.oJob.JobAcrHsh))
                End If
                If oStm.oLay.TraslaBlk = 0 Then
                    'METODO DI LETTURA DIRETTA
                    If .ROWmode(.blk) = BEng_ROWmode.avr__ Or .ROWmode(.blk) = BEng_ROWmode.sgma Then
                        'METODO ROTTO
                        OkLood = True
                        ' In the avr__ and sgma row modes OkLood is True, and only slices whose
                        ' JarrMod entry is already -1 are written. Since Sparini \ h_FLD_NR equals
                        ' h, entry h is the one tested. Example with h_FLD_NR = 12 and h = 2:
                        ' Sparini = 24, JarrMod(2) is tested, and the write index is 23 + wTarg.
                        If wDdjEngine128 Then
                            For h = 0 To .JarrModNr
                                ' Sparini is a field of the shared LayProps, not a local variable,
                                ' and it is set before each call that receives oStm or LayProps.
                                .Sparini = h * .h_FLD_NR
                                If .JarrMod(.Sparini \ .h_FLD_NR) = -1 Then
                                    wIdxWrite = .Sparini - 1 + wTarg
                                    NBuf_JwrDo(oStm, .jarr128, wDDvRec, wIdxWrite, wDBptr, h, wPerc, k2, OkLood)
                                End If
                            Next
                        Else
                            For h = 0 To .JarrModNr
                                .Sparini = h * .h_FLD_NR
                                If .JarrMod(.Sparini \ .h_FLD_NR) = -1 Then
                                    wIdxWrite = .Sparini - 1 + wTarg
                                    NBuf_JwrDo(oStm, .jarr064, wDDvRec, wIdxWrite, wDBptr, h, wPerc, k2, OkLood)
                                End If
                            Next
                        End If
                    Else
                        'metodo diretto con riempimento
                        OkLood = False
                        ' In the other row modes OkLood is False. Slices marked -2 are skipped,
                        ' and slices marked -1 are written as they are. Slices at 0 or above are
                        ' first recomputed by InstatJ and written only if the new mark is -1. The
                        ' recomputed mark is stored, so later indices of k2 see it.
                        If wDdjEngine128 Then
                            For h = 0 To .JarrModNr
                                .Sparini = h * .h_FLD_NR
                                If .JarrMod(.Sparini \ .h_FLD_NR) > -2 Then
                                    If .JarrMod(.Sparini \ .h_FLD_NR) >= 0 Then
                                        .JarrMod(.Sparini \ .h_FLD_NR) = InstatJ(oStm.oLay.LayProps, BlkNEB, .jarr128, wDimEnt)
                                    End If
                                    If .JarrMod(.Sparini \ .h_FLD_NR) = -1 Then
                                        wIdxWrite = .Sparini - 1 + wTarg
                                        NBuf_JwrDo(oStm, .jarr128, wDDvRec, wIdxWrite, wDBptr, h, wPerc, k2, OkLood)
                                    End If
                                End If
                            Next
                        Else
                            For h = 0 To .JarrModNr
                                .Sparini = h * .h_FLD_NR
                                If .JarrMod(.Sparini \ .h_FLD_NR) > -2 Then
                                    If .JarrMod(.Sparini \ .h_FLD_NR) >= 0 Then
                                        .JarrMod(.Sparini \ .h_FLD_NR) = InstatJ(oStm.oLay.LayProps, BlkNEB, .jarr064, wDimEnt)
                                    End If
                                    If .JarrMod(.Sparini \ .h_FLD_NR) = -1 Then
                                        wIdxWrite = .Sparini - 1 + wTarg
                                        NBuf_JwrDo(oStm, .jarr064, wDDvRec, wIdxWrite, wDBptr, h, wPerc, k2, OkLood)
                                    End If
                                End If
                            Next
                        End If
                    End If
                Else
                    'METODO CON TRASLAZIONE
                    wTraslaBlk = Math.Abs(oStm.oLay.TraslaBlk) Mod 100
                    ' The shift size is |TraslaBlk| Mod 100 plus 1, and the sign comes from the
                    ' raw value: above 100 gives 0, 1 to 100 gives 1, and negative gives -1. So
                    ' 103 gives size 4 and sign 0, 100 gives size 1 and sign 1, and -2 gives size
                    ' 3 and sign -1.
                    wTraslaBlk += 1
                    If oStm.oLay.TraslaBlk > 100 Then
                        wSign = 0
                    ElseIf oStm.oLay.TraslaBlk > 0 Then
                        wSign = 1
                    Else
                        wSign = -1
                    End If
                    If .ROWmode(.blk) = BEng_ROWmode.avr__ Or .ROWmode(.blk) = BEng_ROWmode.sgma Then
                        'METODO ROTTO
                        OkLood = True
                        ' Same slice test as the direct avr__/sgma path, with the shift size and
                        ' sign passed on to NBuf_JwrTrasla.
                        If wDdjEngine128 Then
                            For h = 0 To .JarrModNr
                                .Sparini = h * .h_FLD_NR
                                If .JarrMod(.Sparini \ .h_FLD_NR) = -1 Then
                                    wIdxWrite = .Sparini - 1 + wTarg
                                    NBuf_JwrTrasla(oStm, wDDvRec, .jarr128, wIdxWrite, wDBptr, h, wPerc, k2, OkLood, wTraslaBlk, wSign)
                                End If
                            Next
                        Else
                            For h = 0 To .JarrModNr
                                .Sparini = h * .h_FLD_NR
                                If .JarrMod(.Sparini \ .h_FLD_NR) = -1 Then
                                    wIdxWrite = .Sparini - 1 + wTarg
                                    NBuf_JwrTrasla(oStm, wDDvRec, .jarr064, wIdxWrite, wDBptr, h, wPerc, k2, OkLood, wTraslaBlk, wSign)
                                End If
                            Next
                        End If
                    Else
                        'metodo diretto con riempimento
                        OkLood = False
                        ' Same -2, -1 and InstatJ handling as the direct fill path, with the shift
                        ' passed on.
                        If wDdjEngine128 Then
                            For h = 0 To .JarrModNr
                                .Sparini = h * .h_FLD_NR
                                If .JarrMod(.Sparini \ .h_FLD_NR) > -2 Then
                                    If .JarrMod(.Sparini \ .h_FLD_NR) >= 0 Then
                                        .JarrMod(.Sparini \ .h_FLD_NR) = InstatJ(oStm.oLay.LayProps, BlkNEB, .jarr128, wDimEnt)
                                    End If
                                    If .JarrMod(.Sparini \ .h_FLD_NR) = -1 Then
                                        wIdxWrite = .Sparini - 1 + wTarg
                                        NBuf_JwrTrasla(oStm, wDDvRec, .jarr128, wIdxWrite, wDBptr, h, wPerc, k2, OkLood, wTraslaBlk, wSign)
                                    End If
                                End If
                            Next
                        Else
                            For h = 0 To .JarrModNr
                                .Sparini = h * .h_FLD_NR
                                If .JarrMod(.Sparini \ .h_FLD_NR) > -2 Then
                                    If .JarrMod(.Sparini \ .h_FLD_NR) >= 0 Then
                                        .JarrMod(.Sparini \ .h_FLD_NR) = InstatJ(oStm.oLay.LayProps, BlkNEB, .jarr064, wDimEnt)
                                    End If
                                    If .JarrMod(.Sparini \ .h_FLD_NR) = -1 Then
                                        wIdxWrite = .Sparini - 1 + wTarg
                                        NBuf_JwrTrasla(oStm, wDDvRec, .jarr064, wIdxWrite, wDBptr, h, wPerc, k2, OkLood, wTraslaBlk, wSign)
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If

            Next  'FINE CICLO TRA LETTURE/SCRITTURA NEL BUFFER
        End With        'LAYOUT
    End Sub

End Module
