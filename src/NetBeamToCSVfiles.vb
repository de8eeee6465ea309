' Exports a layout's computed values to tab-separated files (named .csv) under an Analytics folder
' named after the node. Each function resets the session layout, loads the scenario's core layout
' and applies the client request's selection. It then walks every combination of the selected
' members of the looping entities, runs BLK_00.Lancio for each one and appends the resulting rows,
' prefixed by that combination, to Data.csv. Afterwards it writes one file per looping entity plus
' the layout's first entity, as a tree when the entity is multilevel. BeamParams is module-level
' state that each call sets before the loop and reads inside it.
Imports BEng.NetProcedure
'NOTA IMPORTANTE: OGNI VOLTA CHE SI AGGIUNGE/MODIFICA IL LAYOUT DA ESPORTARE VERSO FILE BEAM AGGIUNGERE L'OPPORTUNO CODICE N QUESTO MODULO
Public Module NetBeamToCSVfiles
    ''' <summary>
    ''' Public, so visible to other code during a run; both export functions replace it with a new
    ''' instance at the start of each call.
    ''' </summary>
    Public BeamParams As BeamParamsType

    ''' <summary>
    ''' Options for one export run. MembersByIdx chooses whether row prefixes hold member indexes or
    ''' member codes. SeparatedFiles sends each combination to its own file instead of Data.csv.
    ''' BeamCalling is set to True by both functions and not read in this module.
    ''' </summary>
    Public Class BeamParamsType
        Public BeamCalling As Boolean
        Public MembersByIdx As Boolean
        Public SeparatedFiles As Boolean
    End Class

    ''' <summary>
    ''' Returns True only when every looping entity has at least one selected member. Otherwise it
    ''' falls through and returns False, after the session is reset, the selection applied and old
    ''' .csv/.cfg files deleted. EidxLooping is sorted in place and then extended, so the caller's
    ''' list is changed.
    ''' </summary>
    Public Function ExecLayoutToBeamFileTS(oStm As BEng.COMMON_TYPES_NET.oStmType, RequestForBeam As BoardSharedStructures.ClientRequestWithFilters, BeamScenario As BoardSharedStructures.BeamScenarioModel,
                                         NodeName As String, iDDvRoot As Short, OBStime As Integer,
                                         EidxLooping As List(Of Integer), MembersByIdx As Boolean) As Boolean
        Dim CSVfile As String
        Dim OBSblk As Short

        ' The session is cut down to a single layout slot with no job running before a new layout
        ' is built into it.
        oStm.SessionDTB.oJob.JOBrunning = False
        oStm.LayMax = 1
        oStm.LayCur = 1
        oStm.SessionDTB.oScr.Initialize()

        ' GetMyLayout must run before TranslateLayout and GetMyLayoutForBeam, which fill in the
        ' oStm.oLay it creates.
        oStm.oLay = GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)

        ' A fresh instance keeps flags from an earlier run from leaking into this one;
        ' SeparatedFiles is False for the whole run.
        BeamParams = New BeamParamsType
        BeamParams.BeamCalling = True
        BeamParams.MembersByIdx = MembersByIdx
        BeamParams.SeparatedFiles = False

        ' specifiche caricamento layout principale
        TranslateLayout(oStm, BeamScenario.CoreLayout)

        oStm.oLay.DwnTot = 0
        oStm.oLay.RowDisplay(0) = 3

        ' The same threshold on the first entity's index is used by ExecLayoutToBeamFileCL to
        ' accept rows without RowOk and to fill default values.
        If oStm.oLay.Ents(1).idx <= 10 Then
            oStm.oLay.RowsShowAll = True
        End If

        ' Sorting fixes the order of the entity columns in the header and in each row prefix. It
        ' also makes position 0, the smallest entity index, the one that advances fastest in the
        ' combination loop.
        EidxLooping.Sort()

        '-------------------------------------------------------------
        SelectModule.AnswerSel(oStm, RequestForBeam, Nothing, Nothing, True, 0)

        'memorizzo input dati per scrittura su file
        OBSblk = 0

        ' OBSblk is 0 here, so the block read just below is Block(0) of the layout.
        GetMyLayoutForBeam(oStm, iDDvRoot, OBStime, BeamScenario, OBSblk)

        Dim iDDv As Short = GetBiggestDDvByNam(oStm.oDtb, oStm.oLay.Block(OBSblk).nam)
        Dim iDDvIdx As Integer = oStm.oDtb.DDv(iDDv).idx

        ' Output goes to pathBASE\Analytics\<node>\. The trailing backslash lets later code append
        ' file names by plain concatenation.
        CSVfile = System.IO.Path.Combine(BEng_DB.pathBASE, "Analytics")
        MkFolder(CSVfile, False)
        CSVfile = System.IO.Path.Combine(CSVfile, FileNameGetValidChars(NodeName)) & "\"
        MkFolder(CSVfile, False)

        ' Clearing old outputs matters because File.OpenWrite does not truncate an existing file,
        ' and per-entity files from a previous run would otherwise remain.
        FileKill(CSVfile & "*.csv")
        FileKill(CSVfile & "*.cfg")
        Dim headerline As String

        headerline = String.Empty

        'creo layout vuoto
        Dim spritS(EidxLooping.Count - 1) As Integer
        ' Per looping entity: spritS is the member currently used (the odometer digit), spritI the
        ' highest selected member, spritE the lowest selected member. Unfound values stay 0.
        Dim spritE(EidxLooping.Count - 1) As Integer
        Dim spritI(EidxLooping.Count - 1) As Integer
        Dim esci As Short

        ' esci starts at -1 and gains 1 for each entity that has a selected member, so it ends at
        ' Count-1 exactly when all of them do.
        esci = -1
        For Indx As Short = 0 To EidxLooping.Count - 1
            Dim Eidx As Integer = EidxLooping(Indx)
            Dim DDeIdx As Short = oStm.oDtb.EntTbl(Eidx)
            headerline = headerline & oStm.oDtb.DDe(DDeIdx).est & vbTab

            ' Scans down from xMax, so the first selected member hit is the highest one.
            spritS(Indx) = oStm.oDtb.DDe(DDeIdx).xMax
            While spritS(Indx) >= oStm.oDtb.DDe(DDeIdx).xMin
                If SelStatusQuery(oStm, DDeIdx, spritS(Indx)) Then
                    spritI(Indx) = spritS(Indx)
                    Exit While
                End If
                spritS(Indx) -= 1
            End While

            ' Scans up from xMin, bounded by spritI. spritS is left on the lowest selected member,
            ' which makes the first combination use each entity's lowest selected member.
            spritS(Indx) = oStm.oDtb.DDe(DDeIdx).xMin
            While spritS(Indx) <= spritI(Indx)
                If SelStatusQuery(oStm, DDeIdx, spritS(Indx)) Then
                    spritE(Indx) = spritS(Indx)
                    esci += 1
                    Exit While
                End If
                spritS(Indx) += 1
            End While
        Next Indx
        ' Example: with three looping entities that each have a selected member, esci ends at 2 =
        ' Count-1. If any entity has none, the export is skipped. With an empty list, esci stays
        ' -1, which also passes.
        If esci >= EidxLooping.Count - 1 Then

            ' With no looping entities, esci is forced to 0 so the main loop runs once, for the
            ' selection as a whole.
            If EidxLooping.Count <> 0 Then
            Else
                esci = 0
            End If
            ' Header layout: one column per looping entity code, then the first layout entity's
            ' code, then one column per visible block. Data rows are built in the same order.
            headerline = headerline & oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oLay.Ents(1).idx)).est

            Dim BcolSel As Boolean

            For icol As Short = 1 To oStm.oLay.BlockNr
                ' zeroShow is set on every block, hidden or not, before any calculation runs.
                oStm.oLay.Block(icol).zeroShow = -1
                If Not oStm.oLay.Block(icol).ColHide Then
                    headerline = headerline & Chr(9) & oStm.oLay.Block(icol).hdn
                End If
            Next icol

            Dim DataFile As String = CSVfile & "Data.csv"
            Dim ArrivedOneLine As Boolean = False

            'CALL EXECUTION AND OUTPUT READ

            Using w As New System.IO.StreamWriter(System.IO.File.OpenWrite(DataFile), New System.Text.UTF8Encoding(False), GetBufferSize(DataFile))

                w.WriteLine(headerline)
                ' Each pass handles one combination; the advance step at the bottom sets esci back
                ' to -1 only after every position has wrapped.
                Do While esci >= 0
                    Dim RowForBeamSep As String = String.Empty
                    Dim RowForBeam As String = String.Empty
                    BcolSel = True
                    Dim Blin As String = ""

                    ' The odometer steps by 1 through each range, so unselected members between
                    ' spritE and spritI come up here. One such member marks the whole combination
                    ' invalid and ends the prefix early.
                    For Indx As Short = 0 To EidxLooping.Count - 1
                        Dim Eidx As Integer = EidxLooping(Indx)
                        Dim DDeIdx As Short = oStm.oDtb.EntTbl(Eidx)
                        Dim Xidx As Integer = spritS(Indx)

                        If SelStatusQuery(oStm, DDeIdx, Xidx) Then

                            ' The member code is looked up only when it is needed, either for the
                            ' separate file name or for a code-based prefix.
                            If (BeamParams.SeparatedFiles = True) Or (BeamParams.MembersByIdx = False) Then
                                oStm.oDtb.ENT(DDeIdx).BIdxSeek(oStm, Xidx)
                                Blin = oStm.oDtb.ENT(DDeIdx).B_CodeGet(oStm)
                                If BeamParams.SeparatedFiles = True Then
                                    RowForBeamSep &= " " & Blin
                                End If
                            End If

                            ' Each looping entity adds either its numeric member index or its
                            ' code, followed by a tab, to the row prefix.
                            If BeamParams.MembersByIdx = True Then
                                RowForBeam &= Xidx.ToString() & vbTab
                            Else
                                RowForBeam &= Blin & vbTab
                            End If

                            ' SelKeep is applied to each member of the combination before Lancio
                            ' runs. SelPush "Pop" is called at the end of every pass.
                            SelKeep(oStm, DDeIdx, Xidx)
                        Else
                            BcolSel = False

                            Exit For
                        End If
                    Next
                    'eseguo se selezione valida
                    If BcolSel Then
                        ' Runs the layout calculation for the current combination; the row and
                        ' value tables read below come from this call.
                        BLK_00.Lancio(oStm, oStm.oLay.OBJtype, 1, True, False, Nothing, True, False, False, False, False)

                        ' A calculation with no value rows or no value columns writes nothing for
                        ' this combination.
                        If (oStm.oLay.ValuesCN <> 0 AndAlso oStm.oLay.ValuesRN <> 0) Then
                            Dim toWrite As New List(Of String)

                            If BeamParams.SeparatedFiles Then

                                'open new file
                                RowForBeamSep = CSVfile & "Data" & RowForBeamSep & ".csv"
                                ' Only used when SeparatedFiles is True, which this function sets
                                ' to False before the loop. The file name is "Data" plus the
                                ' space-prefixed member codes.
                                Dim ww As New System.IO.StreamWriter(System.IO.File.OpenWrite(RowForBeamSep), New System.Text.UTF8Encoding(False), GetBufferSize(RowForBeamSep))

                                ww.WriteLine(headerline)
                            End If
                            ' Row 1 is skipped. For each spreadsheet row, SpreadRatLng(8, Row)
                            ' gives the row index into ValuesROW and ValuesN.
                            For Row = 2 To oStm.oLay.SpreadRN
                                Dim r As Integer = oStm.oLay.SpreadRatLng(8, Row)
                                If oStm.oLay.ValuesROW(r).RowOk <> 0 Then
                                    Dim line As String
                                    If BeamParams.MembersByIdx Then
                                        line = RowForBeam & oStm.oLay.SpreadRatLng(1, Row).ToString()
                                    Else

                                        ' When the row's SpreadRatLng(2, Row) is 7, the member
                                        ' code is read from ENT(7) by seeking the index in
                                        ' SpreadRatLng(1, Row). Otherwise the stored text
                                        ' SpreadRatStr is used.
                                        If oStm.oLay.SpreadRatLng(2, Row) = 7 Then
                                            oStm.oDtb.ENT(7).BIdxSeek(oStm, oStm.oLay.SpreadRatLng(1, Row))
                                            line = RowForBeam & oStm.oDtb.ENT(7).B_CodeGet(oStm)
                                        Else
                                            line = RowForBeam & oStm.oLay.SpreadRatStr(Row)
                                        End If
                                    End If
                                    Dim OneLine As Boolean = False
                                    ' Hidden columns are skipped through their block
                                    ' (ValuesCOL(Col).blk), matching the header, which lists only
                                    ' visible blocks.
                                    For Col As Integer = 2 To oStm.oLay.ValuesCN
                                        If Not oStm.oLay.Block(oStm.oLay.ValuesCOL(Col).blk).ColHide Then
                                            If Not IsNothing(oStm.oLay.ValuesN(r, Col)) Then
                                                OneLine = True  'controllo almeno una linea deve arrivare, in caso contrario è inutile scrivere header.
                                                line &= vbTab & oStm.oLay.ValuesN(r, Col).ToString()
                                            Else
                                                ' Missing values are written as "0" so columns stay
                                                ' aligned. A row whose visible values are all
                                                ' missing is dropped, because OneLine stays False.
                                                line &= vbTab & "0"
                                            End If
                                        End If
                                    Next
                                    If OneLine Then
                                        toWrite.Add(line)
                                    End If
                                End If
                            Next Row

                            'da qui scrive solo alla fine in caso ci siano righe scritte
                            If toWrite.Count > 0 Then
                                ' ArrivedOneLine covers the whole run and decides whether Data.csv
                                ' is kept.
                                ArrivedOneLine = True
                                'start to write 
                                For Each Line In toWrite
                                    w.WriteLine(Line)
                                Next

                            End If
                        End If
                    End If

                    ' Runs for every combination, valid or not, before the odometer advances.
                    SelPush(oStm, "Pop", False, Nothing, Nothing, Nothing, Nothing)

                    'eseguo svuota e re-incrementa
                    esci = -1

                    ' Odometer advance: a position at its highest selected member wraps to its
                    ' lowest and carries to the next. Example with ranges 3..5 and 1..2:
                    ' (3,1),(4,1),(5,1),(3,2),(4,2),(5,2). Then both wrap, esci stays -1 and the
                    ' loop ends after 6 passes.
                    For Indx As Short = 0 To EidxLooping.Count - 1
                        If spritS(Indx) = spritI(Indx) Then
                            spritS(Indx) = spritE(Indx)
                        Else
                            spritS(Indx) += 1
                            While spritS(Indx) <= spritI(Indx)
                                ' spritS was below spritI before the increment, so this body
                                ' always runs once: it marks the loop as continuing and stops the
                                ' carry.
                                esci = Indx
                                Exit While
                            End While
                        End If

                        ' Extra wrap guard for a value past the highest selected member.
                        If spritS(Indx) > spritI(Indx) Then
                            spritS(Indx) = spritE(Indx)
                        End If

                        If esci >= 0 Then
                            Exit For
                        End If
                    Next Indx 'NEXT NCR COMBINAZIONI

                Loop

                'END CALL EXECUTION AND OUTPUT READ
            End Using

            ' Data.csv holds only a header when no combination produced a row, so it is deleted.
            If Not ArrivedOneLine Then
                FileKill(DataFile)
            End If

            ' The layout's first entity gets its own member file along with the looping entities;
            ' this adds to the caller's list.
            EidxLooping.Add(oStm.oLay.Ents(1).idx)

            ''aggiugno file alberatura multilivello
            For Each Eidx As Integer In EidxLooping
                ' An entity counts as multilevel when any DDr entry (1 to DDrNr) has it as idxl;
                ' such entities are exported as a tree, the others as a flat entity list.
                Dim ismultillevel As Boolean = False
                For iR As Short = 1 To oStm.oDtb.DDrNr
                    If oStm.oDtb.DDr(iR).idxl = Eidx Then
                        ismultillevel = True
                        Exit For
                    End If
                Next iR
                If ismultillevel Then
                    FLWExtractTree(oStm, RequestForBeam, Eidx, CSVfile & oStm.oDtb.DDe(oStm.oDtb.EntTbl(Eidx)).est & ".csv", True, False, False)
                Else
                    FLWExtractEntity(oStm, RequestForBeam, Eidx, CSVfile & oStm.oDtb.DDe(oStm.oDtb.EntTbl(Eidx)).est & ".csv", True, False)
                End If
            Next
            ' Calculation flags are reset on the layout once the export finishes.
            oStm.oLay.LancioRunning = 0
            oStm.oLay.LancioBreak = False

            Return True
        End If
    End Function

    ''' <summary>
    ''' Follows the same steps as ExecLayoutToBeamFileTS. It differs in how it walks the value rows,
    ''' in filling default values, in closing the per-combination file and in when it deletes
    ''' Data.csv. It returns False under the same condition, after the same cleanup.
    ''' </summary>
    Public Function ExecLayoutToBeamFileCL(oStm As BEng.COMMON_TYPES_NET.oStmType, Request As BoardSharedStructures.ClientRequestWithFilters, BeamScenario As BoardSharedStructures.BeamScenarioModel,
                                          NodeName As String, iDDvRoot As Short, OBStime As Integer,
                                          EidxLooping As List(Of Integer), MembersByIdx As Boolean) As Boolean
        Dim CSVfile As String
        Dim OBSblk As Short

        oStm.SessionDTB.oJob.JOBrunning = False
        oStm.LayMax = 1
        oStm.LayCur = 1
        oStm.SessionDTB.oScr.Initialize()

        oStm.oLay = GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)

        BeamParams = New BeamParamsType

        BeamParams.BeamCalling = True
        BeamParams.MembersByIdx = MembersByIdx
        BeamParams.SeparatedFiles = False 'per ora aggiungo tutto in un file

        ' specifiche caricamento layout principale
        TranslateLayout(oStm, BeamScenario.CoreLayout)

        oStm.oLay.DwnTot = 0
        oStm.oLay.RowDisplay(0) = 3

        If oStm.oLay.Ents(1).idx <= 10 Then
            oStm.oLay.RowsShowAll = True
        End If

        EidxLooping.Sort()

        '-------------------------------------------------------------
        SelectModule.AnswerSel(oStm, Request, Nothing, Nothing, True, 0)

        'memorizzo input dati per scrittura su file
        OBSblk = 0

        GetMyLayoutForBeam(oStm, iDDvRoot, OBStime, BeamScenario, OBSblk)

        Dim iDDv As Short = GetBiggestDDvByNam(oStm.oDtb, oStm.oLay.Block(OBSblk).nam)
        Dim iDDvIdx As Integer = oStm.oDtb.DDv(iDDv).idx

        CSVfile = System.IO.Path.Combine(BEng_DB.pathBASE, "Analytics")
        MkFolder(CSVfile, False)
        CSVfile = System.IO.Path.Combine(CSVfile, FileNameGetValidChars(NodeName)) & "\"
        MkFolder(CSVfile, False)

        FileKill(CSVfile & "*.csv")
        FileKill(CSVfile & "*.cfg")
        Dim headerline As String

        headerline = String.Empty

        'creo layout vuoto
        Dim spritS(EidxLooping.Count - 1) As Integer
        Dim spritE(EidxLooping.Count - 1) As Integer
        Dim spritI(EidxLooping.Count - 1) As Integer
        Dim esci As Short

        esci = -1
        For Indx As Short = 0 To EidxLooping.Count - 1
            Dim Eidx As Integer = EidxLooping(Indx)
            Dim DDeIdx As Short = oStm.oDtb.EntTbl(Eidx)
            headerline = headerline & oStm.oDtb.DDe(DDeIdx).est & vbTab

            spritS(Indx) = oStm.oDtb.DDe(DDeIdx).xMax
            While spritS(Indx) >= oStm.oDtb.DDe(DDeIdx).xMin
                If SelStatusQuery(oStm, DDeIdx, spritS(Indx)) Then
                    spritI(Indx) = spritS(Indx)
                    Exit While
                End If
                spritS(Indx) -= 1
            End While

            spritS(Indx) = oStm.oDtb.DDe(DDeIdx).xMin
            While spritS(Indx) <= spritI(Indx)
                If SelStatusQuery(oStm, DDeIdx, spritS(Indx)) Then
                    spritE(Indx) = spritS(Indx)
                    esci += 1
                    Exit While
                End If
                spritS(Indx) += 1
            End While
        Next Indx
        If esci >= EidxLooping.Count - 1 Then

            If EidxLooping.Count <> 0 Then
            Else
                esci = 0
            End If
            headerline = headerline & oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oLay.Ents(1).idx)).est

            Dim BcolSel As Boolean
            ' Declared outside the loop so the separate-file branch can write to it and close it
            ' after all rows of a combination are built.
            Dim ww As System.IO.StreamWriter = Nothing

            For icol As Short = 1 To oStm.oLay.BlockNr
                oStm.oLay.Block(icol).zeroShow = -1
                If Not oStm.oLay.Block(icol).ColHide Then
                    headerline = headerline & Chr(9) & oStm.oLay.Block(icol).hdn
                End If
            Next icol

            Dim DataFile As String = CSVfile & "Data.csv"
            Dim DataWritten As Boolean = False

            'CALL EXECUTION AND OUTPUT READ

            Using w As New System.IO.StreamWriter(System.IO.File.OpenWrite(DataFile), New System.Text.UTF8Encoding(False), GetBufferSize(DataFile))

                'start to write 
                w.WriteLine(headerline)

                Do While esci >= 0
                    'eseguo se selezione valida
                    Dim RowForBeamSep As String = String.Empty
                    Dim RowForBeam As String = String.Empty
                    BcolSel = True
                    Dim Blin As String = ""

                    For Indx As Short = 0 To EidxLooping.Count - 1
                        Dim Eidx As Integer = EidxLooping(Indx)
                        Dim DDeIdx As Short = oStm.oDtb.EntTbl(Eidx)
                        Dim Xidx As Integer = spritS(Indx)

                        If SelStatusQuery(oStm, DDeIdx, Xidx) Then

                            If BeamParams.SeparatedFiles = True Or BeamParams.MembersByIdx = False Then
                                oStm.oDtb.ENT(DDeIdx).BIdxSeek(oStm, Xidx)
                                Blin = oStm.oDtb.ENT(DDeIdx).B_CodeGet(oStm)
                                If BeamParams.SeparatedFiles = True Then
                                    RowForBeamSep &= " " & Blin
                                End If
                            End If
                            If BeamParams.MembersByIdx = True Then
                                RowForBeam &= Xidx.ToString() & vbTab
                            Else
                                RowForBeam &= Blin & vbTab
                            End If

                            SelKeep(oStm, DDeIdx, Xidx)


                        Else
                            BcolSel = False

                            Exit For

                        End If
                    Next
                    'eseguo se selezione valida. se è qui è valida
                    If BcolSel Then
                        BLK_00.Lancio(oStm, oStm.oLay.OBJtype, 1, True, False, Nothing, True, False, False, False, False)
                        ' Rows of one combination are buffered here and written only if at least
                        ' one row qualifies.
                        Dim toWrite As New List(Of String)

                        If (oStm.oLay.ValuesCN <> 0 AndAlso oStm.oLay.ValuesRN <> 0) Then
                            ' Unlike the TS function, this flag is reset for each combination;
                            ' DataWritten tracks the run as a whole.
                            Dim ArrivedOneLine As Boolean = False
                            If BeamParams.SeparatedFiles Then
                                'open new file
                                RowForBeamSep = CSVfile & "Data" & RowForBeamSep & ".csv"
                                ww = New System.IO.StreamWriter(System.IO.File.OpenWrite(RowForBeamSep), New System.Text.UTF8Encoding(False), GetBufferSize(RowForBeamSep))

                                ww.WriteLine(headerline)

                            End If
                            ' Walks value rows 2 to ValuesRN-1 directly. ValuesROW(Row).SSrow maps
                            ' each one back to the spreadsheet row that holds its member index,
                            ' type and text.
                            For Row As Integer = 2 To oStm.oLay.ValuesRN - 1

                                ' When the first entity's index is 10 or lower, every value row is
                                ' exported; otherwise only rows with RowOk set are.
                                If oStm.oLay.Ents(1).idx <= 10 OrElse oStm.oLay.ValuesROW(Row).RowOk <> 0 Then
                                    Dim line As String
                                    If BeamParams.MembersByIdx Then
                                        line = RowForBeam & oStm.oLay.SpreadRatLng(1, oStm.oLay.ValuesROW(Row).SSrow).ToString()
                                    Else

                                        If oStm.oLay.SpreadRatLng(2, oStm.oLay.ValuesROW(Row).SSrow) = 7 Then
                                            oStm.oDtb.ENT(7).BIdxSeek(oStm, oStm.oLay.SpreadRatLng(1, oStm.oLay.ValuesROW(Row).SSrow))
                                            line = RowForBeam & oStm.oDtb.ENT(7).B_CodeGet(oStm)
                                        Else
                                            line = RowForBeam & oStm.oLay.SpreadRatStr(oStm.oLay.ValuesROW(Row).SSrow)
                                        End If

                                    End If
                                    Dim ComposeLine As Boolean = True

                                    ' In this case no row is dropped: missing values are replaced
                                    ' by defaults chosen by the block's typ, and the defaults are
                                    ' written back into ValuesN.
                                    If oStm.oLay.Ents(1).idx <= 10 Then

                                        For Col As Integer = 2 To oStm.oLay.ValuesCN
                                            ' Column Col is mapped to block Col-1 here, while the
                                            ' TS function looks the block up through
                                            ' ValuesCOL(Col).blk.
                                            If oStm.oLay.Block(Col - 1).ColHide <> 0 Then Continue For
                                            Dim typ = oStm.oLay.Block(Col - 1).typ

                                            Select Case typ
                                                ' Block types 1 to 4 and 10 default to 0. Types 5, 6
                                                ' and 8 default to "N.A." when null or empty. Type 7
                                                ' defaults to "N.A." only when Nothing.
                                                Case 1 To 4, 10
                                                    If IsNothing(oStm.oLay.ValuesN(Row, Col)) Then
                                                        oStm.oLay.ValuesN(Row, Col) = 0
                                                    End If
                                                Case 5, 6, 8
                                                    If String.IsNullOrEmpty(oStm.oLay.ValuesN(Row, Col)) Then
                                                        oStm.oLay.ValuesN(Row, Col) = "N.A."
                                                    End If
                                                Case 7
                                                    If IsNothing(oStm.oLay.ValuesN(Row, Col)) Then
                                                        oStm.oLay.ValuesN(Row, Col) = "N.A."
                                                    End If
                                            End Select

                                            line &= Chr(9) & oStm.oLay.ValuesN(Row, Col).ToString()
                                            ArrivedOneLine = True

                                        Next

                                        ' The line is buffered even with no visible column.
                                        ' ArrivedOneLine, though, is set only when at least one
                                        ' visible column was appended.
                                        toWrite.Add(line)
                                    Else
                                        ' This branch writes every visible column from 2 to
                                        ' ValuesCN, skipping hidden blocks as the header does. It
                                        ' drops the whole row if any visible value is Nothing.
                                        For Col As Integer = 2 To oStm.oLay.ValuesCN
                                            If oStm.oLay.Block(Col - 1).ColHide <> 0 Then Continue For
                                            If Not IsNothing(oStm.oLay.ValuesN(Row, Col)) Then
                                                line &= vbTab & oStm.oLay.ValuesN(Row, Col).ToString()
                                            Else
                                                ComposeLine = False
                                                Exit For
                                            End If
                                        Next

                                        If ComposeLine Then
                                            toWrite.Add(line)
                                            ArrivedOneLine = True
                                        End If
                                    End If

                                End If

                            Next Row


                            ' Only taken when SeparatedFiles is True: the per-combination file
                            ' gets its rows, is closed, and is deleted if none qualified.
                            If BeamParams.SeparatedFiles Then

                                If ArrivedOneLine Then
                                    'start to write 
                                    For Each aLine In toWrite
                                        ww.WriteLine(aLine)
                                    Next
                                End If

                                ww.Close()

                                If Not ArrivedOneLine Then FileKill(RowForBeamSep)

                            Else

                                ' DataWritten becomes True once any combination contributes a row
                                ' to Data.csv.
                                If ArrivedOneLine Then
                                    DataWritten = True

                                    'start to write 

                                    For Each aLine In toWrite
                                        w.WriteLine(aLine)
                                    Next
                                End If
                            End If
                        End If

                    End If

                    ' Runs for every combination, valid or not, before the odometer advances.
                    SelPush(oStm, "Pop", False, Nothing, Nothing, Nothing, Nothing)

                    'eseguo svuota e re-incrementa
                    esci = -1
                    ' Same odometer advance as in the TS function: the lowest position varies
                    ' fastest and the loop ends when every position wraps.
                    For Indx As Short = 0 To EidxLooping.Count - 1

                        If spritS(Indx) = spritI(Indx) Then
                            spritS(Indx) = spritE(Indx)
                        Else
                            spritS(Indx) += 1
                            While spritS(Indx) <= spritI(Indx)
                                esci = Indx
                                Exit While
                            End While
                        End If

                        If spritS(Indx) > spritI(Indx) Then
                            spritS(Indx) = spritE(Indx)
                        End If

                        If esci >= 0 Then
                            Exit For
                        End If
                    Next Indx

                Loop

            End Using

            ' Data.csv is deleted when rows went to separate files or when no combination wrote a
            ' row, leaving a header-only file otherwise.
            If BeamParams.SeparatedFiles OrElse Not DataWritten Then
                FileKill(DataFile)
            End If

            ' As in the TS function, the first layout entity is appended to the caller's list so
            ' it gets its own member file.
            EidxLooping.Add(oStm.oLay.Ents(1).idx)

            ''aggiugno file alberatura multilivello
            For Each Eidx As Integer In EidxLooping
                ' Same multilevel test as above: a match on any DDr idxl makes the entity export
                ' as a tree.
                Dim ismultillevel As Boolean = False
                For iR As Short = 1 To oStm.oDtb.DDrNr
                    If oStm.oDtb.DDr(iR).idxl = Eidx Then
                        ismultillevel = True
                        Exit For
                    End If
                Next iR
                If ismultillevel Then
                    FLWExtractTree(oStm, Request, Eidx, CSVfile & oStm.oDtb.DDe(oStm.oDtb.EntTbl(Eidx)).est & ".csv", True, False, False)
                Else
                    FLWExtractEntity(oStm, Request, Eidx, CSVfile & oStm.oDtb.DDe(oStm.oDtb.EntTbl(Eidx)).est & ".csv", True, False)
                End If
            Next
            oStm.oLay.LancioRunning = 0
            oStm.oLay.LancioBreak = 0
            Return True
        End If
    End Function

End Module
