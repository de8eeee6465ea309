' Saves and restores a session's selection state, and rebuilds it from the entities shown on
' screen or from a job. SelPush with mode "Push" copies the counters, tree flags, per-entity
' status, SelA and SelSet into backup fields. Every other mode first calls SelPushRipristina to
' put that backup back, then adds one SelSet entry per chosen entity through SelPushAddG3,
' SelPushAddJOB or SelPushAddJOBten; each of these grows SelSet, sets the entity's Instat to 1 and
' calls SelSetArrays. So "Push" has to run before any other mode. RetDesAll builds a caption from
' the live or backed-up status, and BruciaEnt narrows the use flags of entities that share a tree
' with SelEnt.
#Region " Imports "

Imports Utility = Microsoft.VisualBasic
Imports NTShared = BoardSharedStructures
Imports Utilities = BoardUtilities

#End Region

#Region " Select Module "

Partial Module SelectModule

    ''' <summary>
    ''' Dispatches on wMode, which must match a case exactly; a value that matches no case changes
    ''' no selection but is still stored in SelPushLastMode. ACPdb and MyServerFilters are used
    ''' without a Nothing check in "Dynabar" when SetAsyStatus is True and DrillCur is 0, and arr3
    ''' is used the same way in "JobKeepTen", so callers must pass them on those paths.
    ''' QuestionClientPages is checked before use and may be omitted.
    ''' </summary>
    Public Sub SelPush(oStm As COMMON_TYPES_NET.oStmType, ByRef wMode As String, Optional ByRef SetAsyStatus As Boolean = False _
                       , Optional ByRef MyServerFilters As NTShared.ServerFilters = Nothing, Optional ByRef ACPdb As Utilities.GenericSerializableHashtable(Of Integer, Integer) = Nothing _
                       , Optional ByRef QuestionClientPages As List(Of NTShared.UserSelection) = Nothing, Optional arr3 As UInteger() = Nothing)

        Dim SelBound, i As Integer
        Dim enti As Short

        Select Case wMode

            Case "Push"
                ' These backups let SelPushRipristina reset SelSetNr and SelSetCur, so later
                ' SelPushAdd* calls number their new SelSet entries straight after the saved ones.
                oStm.SessionDTB.oSel.PushSelSetNrBk = oStm.SessionDTB.oSel.SelSetNr
                oStm.SessionDTB.oSel.PushSelSetCurBk = oStm.SessionDTB.oSel.SelSetCur
                oStm.SessionDTB.oSel.PushSelB = Nothing
                oStm.SessionDTB.oSel.PushSelSetBk = Nothing
                oStm.SessionDTB.oSel.PushSelFlagBk = Nothing
                ' The flags are copied element by element into a new Byte array, so later writes
                ' to SelFlag never change the backup; indexes 0 through TreeNr are all kept.
                oStm.SessionDTB.oSel.PushSelFlagBk = New Byte(oStm.oDtb.TreeNr) {}
                For i = 0 To oStm.oDtb.TreeNr
                    oStm.SessionDTB.oSel.PushSelFlagBk(i) = oStm.SessionDTB.oSel.SelFlag(i)
                Next i
                ' The DDe* arrays get upper bound DDeNr and are filled from 1, leaving slot 0 at
                ' its default. SelPushAddJOB and SelPushAddJOBten also write into DDeSingIdx and
                ' DDeInstat, so a job choice survives the next restore.
                oStm.SessionDTB.DDeInstat = New Integer(oStm.oDtb.DDeNr) {}
                oStm.SessionDTB.DDeSingIdx = New Integer(oStm.oDtb.DDeNr) {}
                oStm.SessionDTB.DDeSingEst = New String(oStm.oDtb.DDeNr) {}
                For i = 1 To oStm.oDtb.DDeNr
                    oStm.SessionDTB.DDeInstat(i) = oStm.SessionDTB.oEnt(i).Instat
                    oStm.SessionDTB.DDeSingIdx(i) = oStm.SessionDTB.oSel.SelSingIdx(i)
                    oStm.SessionDTB.DDeSingEst(i) = oStm.SessionDTB.oSel.SelSingEst(i)
                Next i

                ' SelA must already be allocated, because UBound on Nothing throws. The backup
                ' gets the same upper bound, and the copy call passes 1 as the start on both sides
                ' with SelBound as the count.
                SelBound = Utility.UBound(oStm.SessionDTB.oSel.SelA)
                oStm.SessionDTB.oSel.PushSelB = New Byte(SelBound) {}
                Z_Common.MyCopyMemory(oStm.SessionDTB.oSel.PushSelB, 1, oStm.SessionDTB.oSel.SelA, 1, SelBound)

                ' With no SelSet entries the backup stays Nothing, and SelPushRipristina then
                ' leaves SelSet as Nothing too; SelPushAddG3 handles that by reallocating on its
                ' first entry.
                If oStm.SessionDTB.oSel.SelSetNr > 0 Then
                    oStm.SessionDTB.oSel.PushSelSetBk = New TYPES_DB.selsetType(Utility.UBound(oStm.SessionDTB.oSel.SelSet)) {}
                    For i = 1 To Utility.UBound(oStm.SessionDTB.oSel.SelSet)
                        oStm.SessionDTB.oSel.PushSelSetBk(i) = oStm.SessionDTB.oSel.SelSet(i)
                    Next i
                End If


            Case "Dynabar"
                ' Starting from the pushed state means that entries added by an earlier Dynabar or
                ' Keep call are dropped before the screen entities are applied again.
                SelPushRipristina(oStm, oStm.SessionDTB.oSel.PushSelSetBk, oStm.SessionDTB.oSel.PushSelB, oStm.SessionDTB.oSel.PushSelFlagBk, oStm.SessionDTB.oSel.PushSelSetNrBk, oStm.SessionDTB.oSel.PushSelSetCurBk)

                If oStm.SessionDTB.oScr.EntsNr > 0 Then

                    Dim NewEntsCount As New List(Of NTShared.FilterParams)
                    Dim GroupG3noAllStatus As Boolean = False

                    Dim entiFound As Short = 0

                    ' The clicked entity is added first, so it takes the lowest new SelSet number;
                    ' entiFound remembers it for the parent check below.
                    If oStm.SessionDTB.oScr.EntsClicked > 0 Then
                        If (oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsClicked).idx <> 0) And (oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsClicked).CurIdx <> 0) Then
                            entiFound = oStm.SessionDTB.oScr.EntsClicked
                            GroupG3noAllStatus = SelPushAddG3(oStm, oStm.SessionDTB.oScr.EntsClicked)
                        End If
                    End If

                    ' dicEntities maps the screen position of each selected entity that has a
                    ' selected parent on screen to its DDe index taken from EntTbl. These are the
                    ' entities that get recomputed further down.
                    Dim dicEntities As New Dictionary(Of Short, Short)

                    With oStm

                        ' ripeto a partire dal primo Visible Entity
                        For index As Short = 1 To .SessionDTB.oScr.EntsNr

                            'cerco ENT se ha il GERCHICO "Rosso" e se ha una FIGLIA con il GERCHICO "Rosso" facendomi passare anche la l'entita in questione(faccio passare anche il padre)
                            If (.SessionDTB.oScr.Ents(index).CurIdx <> 0) Then

                                ' For each other selected screen entity r, a DDr row with r's idx
                                ' as idxm and this entity's idx as idxl marks this entity as r's
                                ' child. Exit For leaves only the DDr scan, so checking goes on
                                ' with the next r.
                                For r As Short = 1 To .SessionDTB.oScr.EntsNr


                                    'ricerco l'IDX della DRR in questione e controllo la ENT che sia una FIGLIA dell' ENT sulla quale sto passando sopra
                                    If (r <> index) AndAlso .SessionDTB.oScr.Ents(r).CurIdx <> 0 Then

                                        For ii As Short = 1 To .oDtb.DDrNr
                                            ' verifico se ENC è figlia di ENR
                                            If (.oDtb.DDr(ii).idxm = .SessionDTB.oScr.Ents(r).idx) And (.oDtb.DDr(ii).idxl = .SessionDTB.oScr.Ents(index).idx) Then

                                                ' When the parent is the clicked entity, the child's
                                                ' current element is dropped, so the loop at 121
                                                ' does not add it. For example, clicking a parent at
                                                ' position 2 clears a selected child at position 4.
                                                If r = entiFound Then
                                                    'svuoto il CurIdx per evitare il gerarchico rosso


                                                    .SessionDTB.oScr.Ents(index).CurIdx = 0


                                                    Exit For
                                                End If
                                                ' A child already recorded through an earlier parent
                                                ' is skipped, because Dictionary.Add throws on a
                                                ' duplicate key.
                                                If dicEntities.ContainsKey(index) Then

                                                    Exit For
                                                End If
                                                ' salvo la ricorrenza nel dizionario
                                                dicEntities.Add(index, .oDtb.EntTbl(.SessionDTB.oScr.Ents(index).idx))
                                                Exit For

                                            End If


                                        Next

                                    End If


                                Next

                            End If
                        Next

                        ' Each screen entity that still holds an element is re-added only if
                        ' SelStatusQuery accepts it; otherwise its element and description are
                        ' cleared. The clicked entity passes through this loop as well.
                        For enti = 1 To .SessionDTB.oScr.EntsNr
                            If (.SessionDTB.oScr.Ents(enti).idx <> 0) And (.SessionDTB.oScr.Ents(enti).CurIdx <> 0) Then
                                ' Change to SelStatusQuery
                                If (SelStatusQuery(oStm, .SessionDTB.oScr.Ents(enti).DDe, .SessionDTB.oScr.Ents(enti).CurIdx)) Then
                                    GroupG3noAllStatus = SelPushAddG3(oStm, enti)
                                Else
                                    ' the Ent has Curdix status(Green), but the childs have element(Yellow) less significant so the Ents shouldn't be selected.
                                    ' Otherwise the MDXreturns no data for the asyncstatus and grid.
                                    .SessionDTB.oScr.Ents(enti).CurIdx = 0
                                    .SessionDTB.oScr.Ents(enti).CurDes = String.Empty
                                End If
                            End If
                            ' Entities flagged G3noAll, or with a nonzero G3period, that end up
                            ' without an element take the value from SelNEGfirst; a result of 0 or
                            ' less leaves them unselected.
                            If ((.SessionDTB.oScr.Ents(enti).G3noAll) _
                                Or (.SessionDTB.oScr.Ents(enti).G3period <> 0)) _
                                AndAlso ((.SessionDTB.oScr.Ents(enti).idx <> 0) And (.SessionDTB.oScr.Ents(enti).CurIdx = 0)) Then
                                .SessionDTB.oScr.Ents(enti).CurIdx = SelNEGfirst(oStm, enti)

                                If .SessionDTB.oScr.Ents(enti).CurIdx > 0 Then
                                    GroupG3noAllStatus = SelPushAddG3(oStm, enti)

                                    'for async status
                                    If SetAsyStatus AndAlso Not IsNothing(QuestionClientPages) Then
                                        ' Only the first matching question whose element list
                                        ' exists and is empty receives the element, so questions
                                        ' that already hold elements stay as they are.
                                        For Each question As NTShared.UserSelection In QuestionClientPages

                                            If question.EntityIdx = .SessionDTB.oScr.Ents(enti).idx AndAlso Not IsNothing(question.ElementsList) AndAlso question.ElementsList.Count = 0 Then

                                                question.ElementsList.Add(New NTShared.UserSelectionElement(.SessionDTB.oScr.Ents(enti).CurIdx))
                                                Exit For

                                            End If

                                        Next
                                    End If

                                End If

                            End If

                            ' Entities in dicEntities are skipped here and reported after the
                            ' recomputation below. ACPdb keeps one entry per entity idx holding
                            ' its current Instat; the old key is removed first so that Add does
                            ' not fail.
                            If SetAsyStatus = True And .oLay.DrillCur = 0 And Not (dicEntities.ContainsKey(enti)) Then
                                Dim myFilterParam As NTShared.FilterParams = Asy_StatusSetEntity(oStm, .SessionDTB.oScr.Ents(enti).DDe, True)
                                myFilterParam.PagerElementIdx = .SessionDTB.oScr.Ents(enti).CurIdx
                                NewEntsCount.Add(myFilterParam)

                                If ACPdb.ContainsKey(.SessionDTB.oScr.Ents(enti).idx) Then
                                    ACPdb.Remove(.SessionDTB.oScr.Ents(enti).idx)
                                End If

                                ACPdb.Add(.SessionDTB.oScr.Ents(enti).idx, .SessionDTB.oEnt(.SessionDTB.oScr.Ents(enti).DDe).Instat)
                            End If
                        Next

                        ' GroupG3noAllStatus becomes True as soon as any SelPushAddG3 call has
                        ' run, since that function always returns True. The nested Push then makes
                        ' the rebuilt selection the new backup.
                        If dicEntities.Count = 0 Then
                            If GroupG3noAllStatus AndAlso (SetAsyStatus And .oLay.DrillCur = 0) Then
                                SelPush(oStm, "Push")
                            End If
                        Else
                            ' For Gray Elements, If there is no child Free Ent then nothing should be sent to server.
                            ' Then a Select.Compute is run.
                            ' Then Compute Total Ent is called and sent the status to server
                            If SetAsyStatus And .oLay.DrillCur = 0 Then

                                ' The nested Push saves the current selection and the restore at
                                ' 231 returns to it. So the SelLancio and CheckSelSet work done in
                                ' between only feeds the status sent for the child entities.
                                oStm.SessionDTB.oSel.SelMode = 1
                                SelPush(oStm, "Push")

                                SelLancio(oStm, True)

                                ' shuffling of SelSingIdx() and SelSet breaks everything after SetPlotSelection() on Time related entities
                                For enti = 1 To .SessionDTB.oScr.EntsNr

                                    ' After SelLancio, screen entities whose DDe has Instat 1 take
                                    ' their element from SelSingIdx, and are then validated with
                                    ' SelStatusQuery as in the first pass.
                                    If (.SessionDTB.oScr.Ents(enti).idx <> 0) AndAlso (.SessionDTB.oEnt(.SessionDTB.oScr.Ents(enti).DDe).Instat = 1) Then
                                        .SessionDTB.oScr.Ents(enti).CurIdx = .SessionDTB.oSel.SelSingIdx(.SessionDTB.oScr.Ents(enti).DDe)
                                    End If

                                    '"Change to selstatusquery"
                                    If (.SessionDTB.oScr.Ents(enti).idx <> 0) And (.SessionDTB.oScr.Ents(enti).CurIdx <> 0) Then
                                        If (SelStatusQuery(oStm, .SessionDTB.oScr.Ents(enti).DDe, .SessionDTB.oScr.Ents(enti).CurIdx)) Then
                                            SelPushAddG3(oStm, enti)
                                        Else
                                            .SessionDTB.oScr.Ents(enti).CurIdx = 0
                                            .SessionDTB.oScr.Ents(enti).CurDes = String.Empty
                                        End If
                                    End If
                                Next

                                ' CheckSelSet is called with 7 and 0 once per child, with SelEnt
                                ' set to that child's DDe index; the second SelLancio then works
                                ' on the adjusted sets.
                                For Each enti In dicEntities.Keys
                                    .SessionDTB.oSel.SelEnt = dicEntities(enti)

                                    CheckSelSet(oStm, 7, 0)

                                Next


                                .SessionDTB.oSel.SelMode = 1
                                SelLancio(oStm, True)

                                For Each enti In dicEntities.Keys
                                    ' NewEntsCount.Contains relies on FilterParams equality, so an
                                    ' equal entry from the first pass is replaced rather than
                                    ' duplicated.
                                    Dim myFilterParam As NTShared.FilterParams = Asy_StatusSetEntity(oStm, .SessionDTB.oScr.Ents(enti).DDe, True)
                                    myFilterParam.PagerElementIdx = .SessionDTB.oScr.Ents(enti).CurIdx
                                    If NewEntsCount.Contains(myFilterParam) Then
                                        NewEntsCount.Remove(myFilterParam)
                                    End If
                                    NewEntsCount.Add(myFilterParam)

                                    If ACPdb.ContainsKey(.SessionDTB.oScr.Ents(enti).idx) Then
                                        ACPdb.Remove(.SessionDTB.oScr.Ents(enti).idx)
                                    End If

                                    ACPdb.Add(.SessionDTB.oScr.Ents(enti).idx, .SessionDTB.oEnt(.SessionDTB.oScr.Ents(enti).DDe).Instat)
                                Next

                                ' Restores the state pushed at 183, which undoes the recomputation
                                ' on the session selection.
                                SelPushRipristina(oStm, oStm.SessionDTB.oSel.PushSelSetBk, oStm.SessionDTB.oSel.PushSelB, oStm.SessionDTB.oSel.PushSelFlagBk, oStm.SessionDTB.oSel.PushSelSetNrBk, oStm.SessionDTB.oSel.PushSelSetCurBk)
                            End If
                        End If
                        ' The collected entries are stored under the database name, and only when
                        ' something was collected.
                        If NewEntsCount.Count > 0 Then
                            MyServerFilters.Pages.Add(oStm.oDtb.DbNam, NewEntsCount)
                        End If

                    End With
                End If

                ' SelPushRipristina already called SelEntDoneDo; this second call covers the
                ' entries added afterwards.
                SelEntDoneDo(oStm)

            Case "Keep"

                SelPushRipristina(oStm, oStm.SessionDTB.oSel.PushSelSetBk, oStm.SessionDTB.oSel.PushSelB, oStm.SessionDTB.oSel.PushSelFlagBk, oStm.SessionDTB.oSel.PushSelSetNrBk, oStm.SessionDTB.oSel.PushSelSetCurBk)

                If oStm.SessionDTB.oScr.EntsNr > 0 Then
                    Dim GroupG3noAllStatus As Boolean = False
                    ' With a clicked entity, that entity is added first, and then every selected
                    ' entity except the position held in oStm.dummy is re-checked with
                    ' SelStatusQuery.
                    If oStm.SessionDTB.oScr.EntsClicked > 0 Then
                        If (oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsClicked).idx <> 0) And (oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsClicked).CurIdx <> 0) Then
                            enti = oStm.SessionDTB.oScr.EntsClicked
                            GroupG3noAllStatus = SelPushAddG3(oStm, enti)
                        End If
                        For enti = 1 To oStm.SessionDTB.oScr.EntsNr
                            If enti <> oStm.dummy AndAlso (oStm.SessionDTB.oScr.Ents(enti).idx <> 0 And oStm.SessionDTB.oScr.Ents(enti).CurIdx <> 0) Then
                                If (SelStatusQuery(oStm, oStm.SessionDTB.oScr.Ents(enti).DDe, oStm.SessionDTB.oScr.Ents(enti).CurIdx)) Then
                                    GroupG3noAllStatus = SelPushAddG3(oStm, enti)
                                Else
                                    oStm.SessionDTB.oScr.Ents(enti).CurIdx = 0
                                    oStm.SessionDTB.oScr.Ents(enti).CurDes = String.Empty
                                End If
                            End If
                        Next
                    Else
                        ' Without a click, selected entities are added directly, and
                        ' SelStatusQuery is consulted only while PassRangeOn is set.
                        For enti = 1 To oStm.SessionDTB.oScr.EntsNr
                            If (oStm.SessionDTB.oScr.Ents(enti).idx <> 0) And (oStm.SessionDTB.oScr.Ents(enti).CurIdx <> 0) Then
                                If Not oStm.SessionDTB.oSct.PassRangeOn Then
                                    GroupG3noAllStatus = SelPushAddG3(oStm, enti)
                                Else
                                    If SelStatusQuery(oStm, oStm.SessionDTB.oScr.Ents(enti).DDe, oStm.SessionDTB.oScr.Ents(enti).CurIdx) Then
                                        GroupG3noAllStatus = SelPushAddG3(oStm, enti)
                                    Else
                                        oStm.SessionDTB.oScr.Ents(enti).CurIdx = 0
                                        oStm.SessionDTB.oScr.Ents(enti).CurDes = String.Empty
                                    End If
                                End If
                            End If
                        Next
                    End If

                    ' The SelNEGfirst fallback runs only outside a running job and only when the
                    ' screen-wide G3noAll flag is set, whereas Dynabar checks only the per-entity
                    ' flags.
                    If Not oStm.SessionDTB.oJob.JOBrunning AndAlso oStm.SessionDTB.oScr.G3noAll Then
                        For enti = 1 To oStm.SessionDTB.oScr.EntsNr
                            If ((oStm.SessionDTB.oScr.Ents(enti).G3noAll) _
                              Or (oStm.SessionDTB.oScr.Ents(enti).G3period <> 0)) _
                              AndAlso ((oStm.SessionDTB.oScr.Ents(enti).idx <> 0) And (oStm.SessionDTB.oScr.Ents(enti).CurIdx = 0)) Then

                                oStm.SessionDTB.oScr.Ents(enti).CurIdx = SelNEGfirst(oStm, enti)
                                If oStm.SessionDTB.oScr.Ents(enti).CurIdx > 0 Then GroupG3noAllStatus = SelPushAddG3(oStm, enti)

                            End If
                        Next

                    End If

                    ' The nested Push records the rebuilt selection as the new backup;
                    ' SelPushLastMode still ends as "Keep" because the outer call writes it after
                    ' the nested call returns.
                    If GroupG3noAllStatus And SetAsyStatus Then
                        SelPush(oStm, "Push")
                    End If
                End If

                SelEntDoneDo(oStm)

            Case "JobKeep"
                SelPushRipristina(oStm, oStm.SessionDTB.oSel.PushSelSetBk, oStm.SessionDTB.oSel.PushSelB, oStm.SessionDTB.oSel.PushSelFlagBk, oStm.SessionDTB.oSel.PushSelSetNrBk, oStm.SessionDTB.oSel.PushSelSetCurBk)
                ' Entities are added in JOBents order, from 1 to JOBentsNr.
                For i = 1 To oStm.SessionDTB.oJob.JOBentsNr
                    SelPushAddJOB(oStm, CShort(i))
                Next i
                SelEntDoneDo(oStm)

            Case "JobKeepTen"
                SelPushRipristina(oStm, oStm.SessionDTB.oSel.PushSelSetBk, oStm.SessionDTB.oSel.PushSelB, oStm.SessionDTB.oSel.PushSelFlagBk, oStm.SessionDTB.oSel.PushSelSetNrBk, oStm.SessionDTB.oSel.PushSelSetCurBk)
                ' arr3 is zero-based while JOBents is indexed from 1, so JOBents(i) is paired with
                ' arr3(i - 1); every i up to arr3.Count must be a valid JOBents index.
                For i = 1 To arr3.Count
                    SelPushAddJOBten(oStm, CShort(i), arr3)
                Next i
                SelEntDoneDo(oStm)

            Case "Pop"
                ' Pop only restores the pushed state and adds no entities.
                SelPushRipristina(oStm, oStm.SessionDTB.oSel.PushSelSetBk, oStm.SessionDTB.oSel.PushSelB, oStm.SessionDTB.oSel.PushSelFlagBk, oStm.SessionDTB.oSel.PushSelSetNrBk, oStm.SessionDTB.oSel.PushSelSetCurBk)

                SelEntDoneDo(oStm)
        End Select

        ' Job modes leave SelPushLastMode unchanged, so it keeps the last screen-driven mode.
        ' Nested Push calls set it to "Push" before the outer call overwrites it.
        If wMode <> "JobKeep" AndAlso wMode <> "JobKeepTen" Then
            oStm.SessionDTB.oSel.SelPushLastMode = wMode
        End If

    End Sub

    ''' <summary>
    ''' Appends one SelSet entry for the screen entity at position i, using its CurIdx as the
    ''' element and setting its DDe's Instat to 1. Always returns True, which callers use as a flag
    ''' that something was added.
    ''' </summary>
    Private Function SelPushAddG3(oStm As COMMON_TYPES_NET.oStmType, ByRef i As Short) As Boolean
        Dim SelStmPrev As Integer

        oStm.SessionDTB.oSel.SelSetNr += 1
        oStm.SessionDTB.oSel.SelSetCur += 1
        SelStmPrev = oStm.SessionDTB.oSel.SelSetNr

        oStm.SessionDTB.oSel.SelEnt = oStm.SessionDTB.oScr.Ents(i).DDe

        ' When the count reaches 1, the array is allocated afresh and any leftover content is
        ' dropped; later growth keeps earlier entries. For example, when SelSetNr goes from 3 to 4
        ' with UBound 3, ReDim Preserve gives upper bound 4 and slot 4 is filled.
        If SelStmPrev = 1 Then
            ReDim oStm.SessionDTB.oSel.SelSet(SelStmPrev)
        ElseIf SelStmPrev > Utility.UBound(oStm.SessionDTB.oSel.SelSet) Then
            ReDim Preserve oStm.SessionDTB.oSel.SelSet(SelStmPrev)
        End If
        ' SelNr takes the running SelSetCur, which can differ from the slot number when SelSetCur
        ' and SelSetNr were restored to different values.
        oStm.SessionDTB.oSel.SelSet(SelStmPrev).SelNr = CShort(oStm.SessionDTB.oSel.SelSetCur)
        oStm.SessionDTB.oSel.SelSet(SelStmPrev).ENT = oStm.SessionDTB.oSel.SelEnt
        oStm.SessionDTB.oSel.SelSet(SelStmPrev).idx = oStm.SessionDTB.oScr.Ents(i).CurIdx
        oStm.SessionDTB.oSel.SelSet(SelStmPrev).mode = 1

        oStm.SessionDTB.oSel.SelMode = 1
        oStm.SessionDTB.oEnt(oStm.SessionDTB.oSel.SelEnt).Instat = 1

        ' SelSetArrays is called with False after every entry, so each added entity updates the
        ' derived arrays at once.
        SelSetArrays(oStm, False)
        Return (True)
    End Function

    ''' <summary>
    ''' Uses the same growth and numbering as SelPushAddG3, but the entity and element come from job
    ''' entry i. The single index is also written into the DDe* backup arrays, so a later
    ''' SelPushRipristina keeps it.
    ''' </summary>
    Public Sub SelPushAddJOB(oStm As COMMON_TYPES_NET.oStmType, ByVal i As Short)
        Dim SelStmPrev As Integer
        Dim enti As Short

        oStm.SessionDTB.oSel.SelSetNr += 1
        oStm.SessionDTB.oSel.SelSetCur += 1
        SelStmPrev = oStm.SessionDTB.oSel.SelSetNr

        If SelStmPrev = 1 Then
            ReDim oStm.SessionDTB.oSel.SelSet(SelStmPrev)
        ElseIf SelStmPrev > Utility.UBound(oStm.SessionDTB.oSel.SelSet) Then
            ReDim Preserve oStm.SessionDTB.oSel.SelSet(SelStmPrev)
        End If
        enti = oStm.SessionDTB.oJob.JOBents(i).DDe
        oStm.SessionDTB.oSel.SelEnt = enti
        oStm.SessionDTB.oSel.SelSet(SelStmPrev).SelNr = CShort(oStm.SessionDTB.oSel.SelSetCur)
        oStm.SessionDTB.oSel.SelSet(SelStmPrev).ENT = enti
        ' Converts the job pointer into an element index. With Pointer 7, SelIni 3 and xMin 10 the
        ' result is 7 - 3 + 10 - 1 = 13; a Pointer equal to SelIni gives xMin - 1.
        oStm.SessionDTB.oSel.SelSet(SelStmPrev).idx = (oStm.SessionDTB.oJob.JOBents(i).Pointer - oStm.SessionDTB.oJob.JOBents(i).SelIni) + oStm.SessionDTB.oJob.JOBents(i).xMin - 1
        oStm.SessionDTB.oSel.SelSet(SelStmPrev).mode = 1

        oStm.SessionDTB.oSel.SelMode = 1
        oStm.SessionDTB.oEnt(enti).Instat = 1

        oStm.SessionDTB.oSel.SelSingIdx(enti) = oStm.SessionDTB.oSel.SelSet(SelStmPrev).idx
        oStm.SessionDTB.DDeSingIdx(enti) = oStm.SessionDTB.oSel.SelSingIdx(enti)
        oStm.SessionDTB.DDeInstat(enti) = 1

        SelSetArrays(oStm, False)

    End Sub

    ''' <summary>
    ''' Works like SelPushAddJOB, except that the element index is read from arr3 at i - 1; CInt
    ''' raises OverflowException for values above Integer.MaxValue.
    ''' </summary>
    Public Sub SelPushAddJOBten(oStm As COMMON_TYPES_NET.oStmType, ByVal i As Short, arr3 As UInteger())
        Dim SelStmPrev As Integer

        oStm.SessionDTB.oSel.SelSetNr += 1
        oStm.SessionDTB.oSel.SelSetCur += 1
        SelStmPrev = oStm.SessionDTB.oSel.SelSetNr

        If SelStmPrev = 1 Then
            ReDim oStm.SessionDTB.oSel.SelSet(SelStmPrev)
        ElseIf SelStmPrev > Utility.UBound(oStm.SessionDTB.oSel.SelSet) Then
            ReDim Preserve oStm.SessionDTB.oSel.SelSet(SelStmPrev)
        End If
        Dim enti As Short = oStm.SessionDTB.oJob.JOBents(i).DDe
        oStm.SessionDTB.oSel.SelEnt = enti
        oStm.SessionDTB.oSel.SelSet(SelStmPrev).SelNr = CShort(oStm.SessionDTB.oSel.SelSetCur)
        oStm.SessionDTB.oSel.SelSet(SelStmPrev).ENT = enti
        oStm.SessionDTB.oSel.SelSet(SelStmPrev).idx = CInt(arr3(i - 1))
        oStm.SessionDTB.oSel.SelSet(SelStmPrev).mode = 1

        oStm.SessionDTB.oSel.SelMode = 1
        oStm.SessionDTB.oEnt(enti).Instat = 1

        oStm.SessionDTB.oSel.SelSingIdx(enti) = oStm.SessionDTB.oSel.SelSet(SelStmPrev).idx
        oStm.SessionDTB.DDeSingIdx(enti) = oStm.SessionDTB.oSel.SelSingIdx(enti)
        oStm.SessionDTB.DDeInstat(enti) = 1

        SelSetArrays(oStm, False)

    End Sub

    ''' <summary>
    ''' Copies the backup arguments back into the live selection (counters, tree flags, per-entity
    ''' Instat, single index and text, SelA and SelSet) and then calls SelEntDoneDo. Every caller in
    ''' this module passes the Push* fields, so SelPush "Push" must have run first.
    ''' </summary>
    Public Sub SelPushRipristina(oStm As COMMON_TYPES_NET.oStmType, ByRef SelSetBk As TYPES_DB.selsetType(), ByRef SelB As Byte(), ByRef SelFlagBk As Byte(), ByRef SelSetNrBk As Short, ByRef SelSetCurBk As Short)
        Dim SelBound, i As Integer

        oStm.SessionDTB.oSel.SelSetNr = SelSetNrBk
        oStm.SessionDTB.oSel.SelSetCur = SelSetCurBk
        oStm.SessionDTB.oSel.SelA = Nothing
        oStm.SessionDTB.oSel.SelSet = Nothing
        oStm.SessionDTB.oSel.SelFlag = Nothing
        ' SelFlag is rebuilt with upper bound TreeNr, so SelFlagBk must hold indexes 0 through
        ' TreeNr.
        oStm.SessionDTB.oSel.SelFlag = New Byte(oStm.oDtb.TreeNr) {}
        For i = 0 To oStm.oDtb.TreeNr
            oStm.SessionDTB.oSel.SelFlag(i) = SelFlagBk(i)
        Next i
        For i = 1 To oStm.oDtb.DDeNr
            oStm.SessionDTB.oEnt(i).Instat = oStm.SessionDTB.DDeInstat(i)
            oStm.SessionDTB.oSel.SelSingIdx(i) = oStm.SessionDTB.DDeSingIdx(i)
            oStm.SessionDTB.oSel.SelSingEst(i) = oStm.SessionDTB.DDeSingEst(i)
        Next i
        SelBound = Utility.UBound(SelB)
        oStm.SessionDTB.oSel.SelA = New Byte(SelBound) {}
        Z_Common.MyCopyMemory(oStm.SessionDTB.oSel.SelA, 1, SelB, 1, SelBound)

        If oStm.SessionDTB.oSel.SelSetNr > 0 Then
            ' SelSet is sized from the restored SelSetNr and filled from slot 1 up to the backup's
            ' upper bound, so that bound must not exceed SelSetNr; with SelSetNr 0, SelSet stays
            ' Nothing.
            oStm.SessionDTB.oSel.SelSet = New TYPES_DB.selsetType(oStm.SessionDTB.oSel.SelSetNr) {}
            For i = 1 To Utility.UBound(SelSetBk)
                oStm.SessionDTB.oSel.SelSet(i) = SelSetBk(i)
            Next i
        End If
        SelEntDoneDo(oStm)
    End Sub

    ''' <summary>
    ''' Builds a caption from the entity name and its selected count, such as "Name {3/10}", or
    ''' "Name {ALL}" when the count equals ItemNr; wEnts 0 returns Nothing.
    ''' </summary>
    Public Function RetDesAll(oStm As COMMON_TYPES_NET.oStmType, ByRef wEnts As Short, ByRef bFromLay As Boolean, ByRef wmodo As String) As String
        Dim wEnto As Short
        Dim wcon As Integer

        RetDesAll = Nothing
        If wEnts = 0 Then Exit Function

        ' wEnts is a position in either the layout list or the screen list; EntTbl turns that
        ' entry's idx into the DDe index used below.
        If bFromLay Then
            wEnto = oStm.oDtb.EntTbl(oStm.oLay.Ents(wEnts).idx)
        Else
            wEnto = oStm.oDtb.EntTbl(oStm.SessionDTB.oScr.Ents(wEnts).idx)
        End If

        ' wmodo is compared in lower case: "selbk" reads the pushed backup and "instat" reads the
        ' live status. Any other value leaves wcon at 0, which gives "{0/ItemNr}", or "{ALL}" when
        ' ItemNr is also 0.
        Select Case LCase(wmodo)
            Case "selbk"
                wcon = oStm.SessionDTB.DDeInstat(wEnto)
            Case "instat"
                wcon = oStm.SessionDTB.oEnt(wEnto).Instat
        End Select

        If wcon = oStm.oDtb.DDe(wEnto).ItemNr Then
            RetDesAll = Trim(oStm.oDtb.DDe(wEnto).est) & " {ALL}"
        Else
            RetDesAll = Trim(oStm.oDtb.DDe(wEnto).est) & " {" & CStr(wcon) & "/" & CStr(oStm.oDtb.DDe(wEnto).ItemNr) & "}"
        End If


    End Function

    ''' <summary>
    ''' Within the tree of the selected entity, keeps use at -1 only for entities that a DDr row
    ''' links as idxl to SelEnt as idxm, and sets the rest to 0. The selected entity itself and
    ''' entities not already at -1 are left alone; a Tree of 0 changes nothing.
    ''' </summary>
    Public Sub BruciaEnt(oStm As COMMON_TYPES_NET.oStmType)
        Dim idxTree As Short
        Dim ientt, irelt, wUse As Short

        idxTree = oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).Tree
        If idxTree = 0 Then Exit Sub

        For ientt = 1 To oStm.oDtb.DDeNr
            If (oStm.oDtb.DDe(ientt).Tree = idxTree) And (oStm.oDtb.DDe(ientt).use = -1) Then

                If ientt = oStm.SessionDTB.oSel.SelEnt Then Continue For

                ' For example, with SelEnt A and tree members B and C both at -1, a DDr row with
                ' idxm A and idxl B leaves B at -1 while C drops to 0. Later calls do not revisit
                ' C, because only entries at -1 are checked.
                wUse = 0
                For irelt = 1 To oStm.oDtb.DDrNr
                    If (oStm.oDtb.DDr(irelt).idxl = oStm.oDtb.DDe(ientt).idx) And (oStm.oDtb.DDr(irelt).idxm = oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).idx) Then
                        wUse = -1
                        Exit For
                    End If
                Next

                oStm.oDtb.DDe(ientt).use = wUse
            End If
        Next


    End Sub


End Module
#End Region
