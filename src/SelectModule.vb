' Computes a session's answer to a client selection request and keeps it cached on the session.
' AnswerSel runs under the user's SLK_Select lock. It decides whether the stored oStm.Response can
' be reused or must be rebuilt, calls AnswerSelLancio up to three times while the database version
' moves underneath, and stores the lists and count tables under this database's DbNam in a
' SelectResponse. AnswerSelLancio turns the client selections into the 1-based SelSet array on
' SessionDTB.oSel and merges any cell selection. It runs the selection, or restores it from the
' per-user SelLast cache, then applies dynamic periods, dynamic entities and dynabar pages and
' collects status counts. Both methods share oStm.Request, oStm.Response, RequestForceAnswerSel
' and SessionDTB.
Option Strict Off
Imports COMMON_GEN
Imports BoardUtilities
Imports COMMON_TYPES_NET
Imports NetInterface
Imports TYPES_Layout
Imports TYPES_DB
Imports BEng_Security
Imports BoardSharedStructures

Partial Module SelectModule

    ''' <summary>
    ''' Answers a selection request, filling either the cached session response or the caller's
    ''' Response. A failure other than ErrorOnSelection is swallowed and only marks the session for
    ''' recomputation.
    ''' </summary>
    Public Sub AnswerSel(ByVal oStm As oStmType, ByVal Request As ClientRequestWithFilters, Optional ByRef Response As SelectResponse = Nothing, Optional ByVal oCel As oCelType = Nothing, Optional ByVal IsTheFirst As Boolean = True, Optional ByVal CrossSparsityEntityIdx As Integer = 0)

        ' Requests count as equal only when a request is already stored and the two hash codes
        ' match. These three flags are read before the lock is taken.
        Dim RequestIsEquals As Boolean = Not IsNothing(oStm.Request) AndAlso oStm.Request.GetHashCode = Request.GetHashCode
        Dim ResponseIsNothing As Boolean = IsNothing(oStm.Response)
        Dim OutResponseProvided As Boolean = Not IsNothing(Response)

        ' SLK_Select serializes selection answers for the same user, so the cached Response and
        ' the force flag are never updated by two calls at once.
        SyncLock oStm.oUsr.SLK_Select

            ' Recomputation is forced when nothing is cached yet, when the request differs, or
            ' when the user runs the job as admin.
            If (ResponseIsNothing OrElse Not RequestIsEquals OrElse oStm.oUsr.JOBselAsAdmin) Then
                oStm.RequestForceAnswerSel = True
            ElseIf Not IsNothing(oStm.SessionDTB.oSel) AndAlso
                Not String.IsNullOrEmpty(oStm.SessionDTB.oSel.SelDtbCache) AndAlso
                oStm.SessionDTB.oSel.SelDtbCache <> oStm.oDtb.DDversion Then

                ' Recomputation is also forced when the database version recorded at the last
                ' answer is non-empty and no longer matches the current DDversion.
                oStm.RequestForceAnswerSel = True
            End If

            ' Fast path: the cached filters are handed back by reference into the out Response,
            ' and no selection is run.
            If RequestIsEquals AndAlso Not oStm.RequestForceAnswerSel Then

                If OutResponseProvided Then Response.ServerFilters = oStm.Response.ServerFilters : Response.ClientFilters = oStm.Response.ClientFilters

                Return
            End If

            Try
                Dim OldDtbVers As String = oStm.oDtb.DDversion

                Dim retry As Short = 0
                Dim ok As Boolean = False

                Dim ACSdb As GenericSerializableHashtable(Of Integer, Integer)
                Dim ACPdb As GenericSerializableHashtable(Of Integer, Integer)
                Dim AnswerClientSelection As List(Of UserSelection)
                Dim AnswerClientPages As List(Of UserSelection)
                Dim AnswerServerSelection As List(Of FilterParams)
                Dim AnswerServerPages As List(Of FilterParams)

                ' Each attempt rebuilds every answer list, so a failed or stale attempt leaves
                ' nothing behind.
                While ok = False
                    Try
                        retry += 1

                        ACSdb = New GenericSerializableHashtable(Of Integer, Integer)
                        ACPdb = New GenericSerializableHashtable(Of Integer, Integer)

                        Dim ClientSelection As New List(Of UserSelection)
                        Dim ClientPages As New List(Of UserSelection)
                        ' Only entries keyed by this database's DbNam are used. If the request has
                        ' none, empty lists are passed on.
                        If Not IsNothing(Request.ClientFilters) Then
                            If Not IsNothing(Request.ClientFilters.Selections) AndAlso Request.ClientFilters.Selections.ContainsKey(oStm.oDtb.DbNam) _
                                Then ClientSelection = Request.ClientFilters.Selections(oStm.oDtb.DbNam)
                            If Not IsNothing(Request.ClientFilters.Pages) AndAlso Request.ClientFilters.Pages.ContainsKey(oStm.oDtb.DbNam) _
                                Then ClientPages = Request.ClientFilters.Pages(oStm.oDtb.DbNam)
                        End If

                        AnswerClientSelection = New List(Of UserSelection)
                        AnswerClientPages = New List(Of UserSelection)
                        AnswerServerSelection = New List(Of FilterParams)
                        AnswerServerPages = New List(Of FilterParams)

                        ' The version is snapshotted just before each run, so the check below
                        ' covers only this attempt.
                        OldDtbVers = oStm.oDtb.DDversion
                        AnswerSelLancio(oStm, ClientSelection, ClientPages, Request.ServerCacheID, _
                                        AnswerClientSelection, AnswerClientPages, _
                                        AnswerServerSelection, AnswerServerPages,
                                        ACSdb, ACPdb, oCel, IsTheFirst, CrossSparsityEntityIdx)

                        ' An attempt is accepted when the version did not change during the run,
                        ' or when IsMyComputer is set, or when no version was known. For example,
                        ' a version of "A" before the run and "B" after it sets ok to False, and
                        ' the loop runs again.
                        ok = (oStm.oDtb.DDversion = OldDtbVers) OrElse IsMyComputer OrElse String.IsNullOrEmpty(OldDtbVers)
                    Catch ex As Exception
                        ' Exceptions from the run are not propagated. They only trigger another
                        ' attempt.
                        ok = False
                    Finally
                        ' Finally runs on every pass. Once the counter reaches 3, that pass ends
                        ' by throwing ErrorOnSelection.
                        If retry = 3 Then
                            Throw New BoardServerException(BoardErrorCodes.ErrorOnSelection, "Unable to manage selection - try later")
                        End If
                    End Try
                End While
                ' Records the version this answer was built on. The version check above compares
                ' against it on the next call.
                oStm.SessionDTB.oSel.SelDtbCache = OldDtbVers


                Dim ThisResponse As SelectResponse = Nothing

                Dim OutResponseWasUsed As Boolean = False
                ' An equal request refreshes the cached oStm.Response and later copies it to the
                ' caller. A different request fills only the caller's object and leaves the cache
                ' untouched. With neither, the results are not stored in any response.
                If oStm.RequestForceAnswerSel Then
                    If RequestIsEquals Then

                        oStm.Response = New SelectResponse

                        ThisResponse = oStm.Response

                        OutResponseWasUsed = True
                    ElseIf OutResponseProvided Then
                        ThisResponse = Response

                        OutResponseWasUsed = False
                    End If

                    If Not IsNothing(ThisResponse) Then

                        With ThisResponse

                            Dim ClientSelection As New List(Of UserSelection)
                            ' The placeholder lists added here are replaced at once by the indexer
                            ' assignments below. Only the keys they create matter.
                            If IsNothing(.ClientFilters) Then .ClientFilters = New BoardSharedStructures.ClientFilters
                            .ClientFilters.Selections.Add(oStm.oDtb.DbNam, ClientSelection)

                            Dim ServerSelection As New List(Of FilterParams)
                            If IsNothing(.ServerFilters) Then .ServerFilters = New ServerFilters
                            .ServerFilters.Selections.Add(oStm.oDtb.DbNam, ServerSelection)

                            .ClientFilters.Selections(oStm.oDtb.DbNam) = AnswerClientSelection
                            .ClientFilters.Pages(oStm.oDtb.DbNam) = AnswerClientPages
                            ' The count tables are added per database, next to that database's
                            ' selections and pages.
                            .ClientFilters.ActiveCountSelection.Add(oStm.oDtb.DbNam, ACSdb)
                            .ClientFilters.ActiveCountPages.Add(oStm.oDtb.DbNam, ACPdb)

                            .ServerFilters.Selections(oStm.oDtb.DbNam) = AnswerServerSelection
                            .ServerFilters.Pages(oStm.oDtb.DbNam) = AnswerServerPages

                        End With

                        ' The caller receives references to the same filter objects that stay
                        ' cached on the session.
                        If OutResponseProvided AndAlso OutResponseWasUsed Then Response.ServerFilters = oStm.Response.ServerFilters : Response.ClientFilters = oStm.Response.ClientFilters

                    End If
                End If

                ' The force flag is cleared only for a matching request. A differing request
                ' leaves it set, so the next call recomputes.
                If RequestIsEquals Then oStm.RequestForceAnswerSel = False
                Return

            Catch ex As Exception

                ' Only the retry-exhaustion error reaches the caller. Every other failure is
                ' absorbed here.
                If TypeOf ex Is BoardServerException AndAlso CType(ex, BoardServerException).ErrorCode = BoardErrorCodes.ErrorOnSelection Then
                    Throw ex
                End If

                ' If there was no cached response on entry, any partial one is dropped. The force
                ' flag guarantees the next call rebuilds it.
                If ResponseIsNothing Then oStm.Response = Nothing
                oStm.RequestForceAnswerSel = True
                Return
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Builds and runs the session selection from client lists. Results come back through the ByRef
    ''' answer lists, the two count tables and the session state.
    ''' </summary>
    Public Sub AnswerSelLancio(ByVal oStm As oStmType,
                             ByVal QuestionClientSelection As List(Of UserSelection),
                             ByVal QuestionClientPages As List(Of UserSelection),
                             ByVal ServerCacheID As String,
                             Optional ByRef AnswerClientSelection As List(Of UserSelection) = Nothing,
                             Optional ByRef AnswerClientPages As List(Of UserSelection) = Nothing,
                             Optional ByRef AnswerServerSelection As List(Of FilterParams) = Nothing,
                             Optional ByRef AnswerServerPages As List(Of FilterParams) = Nothing,
                             Optional ByRef ACSdb As GenericSerializableHashtable(Of Integer, Integer) = Nothing,
                             Optional ByRef ACPdb As GenericSerializableHashtable(Of Integer, Integer) = Nothing,
                             Optional ByVal oCel As oCelType = Nothing,
                             Optional ByVal IsTheFirst As Boolean = True,
                             Optional ByVal CrossSparsityEntityIdx As Integer = 0)
        Dim k As Integer
        Dim entn As Integer
        Dim DynPerFound As Boolean = False
        Dim MovingCanonicFound As Boolean = False
        ' The dynamic entity list is rebuilt from scratch on every call. SelDynPeriods is
        ' overwritten only when a dynamic period is found.
        If (oStm.SessionDTB.oSel.SelDynEntities.Count > 0) Then oStm.SessionDTB.oSel.SelDynEntities.Clear()
        If Not IsNothing(QuestionClientSelection) Then
            For Each us As UserSelection In QuestionClientSelection

                If (TypeOf us Is DynamicUserSelection) Then
                    ' A dynamic selection with EntityIdx up to 10 counts as the period, and only
                    ' the first one is taken. Indexes 6 and 10 are flagged as moving.
                    If (us.EntityIdx <= 10 AndAlso DynPerFound = False) Then
                        oStm.SessionDTB.oSel.SelDynPeriods = CType(us, DynamicUserSelection)
                        If oStm.SessionDTB.oSel.SelDynPeriods.EntityIdx = 6 OrElse oStm.SessionDTB.oSel.SelDynPeriods.EntityIdx = 10 Then
                            oStm.SessionDTB.oSel.SelDynPeriods.Moving = True
                        End If
                        DynPerFound = True
                        ' A period based on a cube, and not on the last saved period, is resolved
                        ' later by listing that cube's periods instead of through
                        ' AnswerSelLancioSelDyn.
                        MovingCanonicFound = (oStm.SessionDTB.oSel.SelDynPeriods.BasedOnCubeIdx > 0 AndAlso Not oStm.SessionDTB.oSel.SelDynPeriods.BasedOnLastPeriodSaved)
                    ElseIf (us.EntityIdx > 10) Then
                        oStm.SessionDTB.oSel.SelDynEntities.Add(CType(us, DynamicUserSelection))
                    End If
                End If
            Next
        End If
        Dim DynPer As DynamicUserSelection = oStm.SessionDTB.oSel.SelDynPeriods
        Dim DynEnt As List(Of DynamicUserSelection) = oStm.SessionDTB.oSel.SelDynEntities

        Dim IsCell As Boolean = False
        If Not IsNothing(oCel) AndAlso oCel.CellSelSetNr > 0 Then
            IsCell = True
        End If

        ' The layout is loaded lazily on first use, because DrillCur is read from it further down.
        If IsNothing(oStm.oLay) Then oStm.oLay = NetInterface.GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)

        ' The previous selection is reset before SelSet is rebuilt. NetChkSelSet's result becomes
        ' the initial client answer.
        SelResetAll(oStm, True)
        AnswerClientSelection = NetChkSelSet(oStm, QuestionClientSelection, , , DynPerFound)

        Dim iim As Integer
        iim = 0

        ' With no client selection, the cell's own selection set is used when present. Otherwise
        ' the selection is emptied.
        If IsNothing(QuestionClientSelection) OrElse QuestionClientSelection.Count = 0 Then
            If IsCell Then
                oStm.SessionDTB.oSel.SelSetNr = oCel.CellSelSetNr
                oStm.SessionDTB.oSel.SelSet = oCel.CellSelSet
            Else
                oStm.SessionDTB.oSel.SelSetNr = 0
                oStm.SessionDTB.oSel.SelSet = Nothing
            End If
        Else
            ' Counts all elements to size the array. For example, two selections with 3 and 2
            ' elements give iim = 5.
            For k = 0 To QuestionClientSelection.Count - 1
                iim += QuestionClientSelection(k).ElementsList.Count
            Next

            ' ReDim to iim yields indexes 0..iim. Slot 0 stays unused because idx is incremented
            ' before each write, so the 5 elements land in SelSet(1..5).
            ReDim oStm.SessionDTB.oSel.SelSet(iim)

            oStm.SessionDTB.oSel.SelSetNr = iim
            Dim idx As Integer
            idx = 0
            Dim imm As Integer
            entn = 0
            For k = 0 To QuestionClientSelection.Count - 1
                Dim ss As UserSelection = QuestionClientSelection(k)
                imm = 1
                ' Negative selections are stored by negating the element index, so element 7 in
                ' Neg mode becomes -7.
                If ss.Mode = UserSelectionMode.Neg Then imm = -1
                ' entn numbers the selections from 1. In the 3+2 example the SelNr values are
                ' 1,1,1,2,2, and entn ends at 2.
                entn = entn + 1
                For Each se As UserSelectionElement In ss.ElementsList
                    idx += 1
                    oStm.SessionDTB.oSel.SelSet(idx).SelNr = entn
                    oStm.SessionDTB.oSel.SelSet(idx).ENT = oStm.oDtb.EntTbl(ss.EntityIdx)
                    oStm.SessionDTB.oSel.SelSet(idx).mode = CShort(ss.Mode)
                    oStm.SessionDTB.oSel.SelSet(idx).order = CShort(idx)
                    oStm.SessionDTB.oSel.SelSet(idx).idx = imm * se.ElementIdx

                Next
            Next
            If IsCell Then
                ' Cell entries are appended after the request entries. With iim = 5 and two cell
                ' entries, the array grows to 7, the new entries fill 6 and 7, and SelSetNr
                ' becomes 7.
                ReDim Preserve oStm.SessionDTB.oSel.SelSet(iim + oCel.CellSelSetNr)
                For k = 1 To oCel.CellSelSetNr
                    idx = iim + k
                    oStm.SessionDTB.oSel.SelSet(idx).SelNr = CShort(oStm.SessionDTB.oSel.SelSetNr + oCel.CellSelSet(k).SelNr)
                    oStm.SessionDTB.oSel.SelSet(idx).ENT = oCel.CellSelSet(k).ENT
                    oStm.SessionDTB.oSel.SelSet(idx).mode = oCel.CellSelSet(k).mode
                    oStm.SessionDTB.oSel.SelSet(idx).order = CShort(iim + oStm.SessionDTB.oSel.SelSet(k).order)
                    oStm.SessionDTB.oSel.SelSet(idx).idx = CInt(oCel.CellSelSet(k).idx)
                Next
                oStm.SessionDTB.oSel.SelSetNr = oStm.SessionDTB.oSel.SelSetNr + oCel.CellSelSetNr
            End If
        End If
        ' A plain dynamic period is applied now, using entn selections. A moving canonic period is
        ' handled further down instead.
        If DynPerFound AndAlso Not MovingCanonicFound Then
            AnswerSelLancioSelDyn(oStm, DynPer, entn)
        End If
        If oStm.SessionDTB.oSel.SelSetNr > 0 Then

            ' salvataggio selezione last
            '-------------------------------------
            Dim oselPark As New clsSelPark

            ' SLK_SelB guards the user's SelLast dictionary. It is held only for the lookup, not
            ' while the selection runs.
            SyncLock oStm.oUsr.SLK_SelB

                If oStm.oUsr.SelLast.ContainsKey(ServerCacheID) Then

                    oselPark = oStm.oUsr.SelLast(ServerCacheID)
                End If

            End SyncLock

            ' When caching is enabled and the current SelSet matches the parked one, the parked
            ' result is restored and SelLancio is skipped.
            If DB10params.UserSelectCache AndAlso SelSetCompareToLast(oStm, oselPark) Then
                SelPark(oStm, oselPark, "Pop")
            Else

                ' Full run: set overall mode, order SelSet, run, recalculate, then mark entities
                ' done. Parking follows only after these steps.
                oStm.SessionDTB.oSel.SelMode = CShort(SelMode.smOverall)

                SelSetOrder(oStm)

                SelLancio(oStm, False)
                SelRicalaAll(oStm)

                SelEntDoneDo(oStm)

                If DB10params.UserSelectCache Then
                    SelPark(oStm, oselPark, "Push")
                End If

                SyncLock oStm.oUsr.SLK_SelB

                    'controllo doppioni
                    If Not oStm.oUsr.SelLast.ContainsKey(ServerCacheID) Then oStm.oUsr.SelLast(ServerCacheID) = oselPark

                End SyncLock

            End If

        End If

        If Not oStm.ProcedureRunning() OrElse Not oStm.oUsr.JOBselAsAdmin Then
            ' Scope pass-on values are kept only on the first call, and only while the range
            ' option is on.
            If IsTheFirst AndAlso oStm.SessionDTB.oSct.PassOn > 0 AndAlso oStm.SessionDTB.oSct.PassRangeOn Then
                SctSelKeepAll(oStm)
            End If
        End If


        ' The selections are rebuilt for cross-sparsity: any request selection whose entity shares
        ' a tree with a returned conjunction selection is dropped, and the conjunction selections
        ' are appended after the rest.
        If CrossSparsityEntityIdx > 0 And oStm.SessionDTB.oSel.SelSetNr > 0 Then

            ' rimuovo le selezioni su entità con stesso nada ( tree)
            ' aggiungo i cnj years in lista
            Dim cnjs As List(Of UserSelection) = CnjSelection(oStm, CrossSparsityEntityIdx)
            If Not IsNothing(cnjs) Then
                If cnjs.Count > 0 Then

                    If IsNothing(AnswerClientSelection) Then
                        AnswerClientSelection = New List(Of UserSelection)
                    End If

                    For Each usx As UserSelection In QuestionClientSelection
                        Dim found As Boolean = False
                        For Each uscnj As UserSelection In cnjs
                            Dim iDDeCnj As Short = oStm.oDtb.EntTbl(uscnj.EntityIdx)
                            Dim CnjTree As Short = oStm.oDtb.DDe(iDDeCnj).Tree
                            If oStm.oDtb.DDe(oStm.oDtb.EntTbl(usx.EntityIdx)).Tree = CnjTree Then
                                found = True
                                Exit For
                            End If
                        Next
                        If Not found Then AnswerClientSelection.Add(usx)
                    Next

                    For Each cnj As UserSelection In cnjs
                        AnswerClientSelection.Add(cnj)
                    Next
                End If
            End If


        End If

        If DynPerFound Then
            If MovingCanonicFound Then
                Dim prds As New List(Of Integer)
                prds.Add(0)
                ' The period list starts with 0, followed by the periods the base cube provides.
                ' It is kept in Ins mode on the period entity.
                prds.AddRange(JOB02GetPeriodsBasedOn(oStm, DynPer.BasedOnCubeIdx, DynPer.EntityIdx))
                SelKeepList(oStm, oStm.oDtb.EntTbl(DynPer.EntityIdx), prds.ToArray, UserSelectionMode.Ins)
            End If
        End If

        If Not IsNothing(DynEnt) AndAlso DynEnt.Count > 0 Then
            For Each dyn As DynamicUserSelection In DynEnt
                Dim members As New List(Of Integer)
                ' Each dynamic entity is narrowed to the members found through its base cube.
                members.AddRange(JOB02GetMembersBasedOn(oStm, dyn.BasedOnCubeIdx, dyn.EntityIdx, String.Empty, 0))
                SelKeepList(oStm, oStm.oDtb.EntTbl(dyn.EntityIdx), members.ToArray, UserSelectionMode.Ins)
            Next
        End If

        Dim AnswerServerFilters As New ServerFilters
        ' Server selection filters are recomputed only outside drill. In drill,
        ' AnswerServerSelection keeps the value it came in with.
        If oStm.oLay.DrillCur = 0 Then
            AnswerServerFilters = Asy_StatusForSelect(oStm, oStm.SessionDTB.DDeInstat)
            AnswerServerSelection = AnswerServerFilters.Selections(oStm.oDtb.DbNam)
        End If

        SelPush(oStm, "Push", False)

        '******* CALCOLO ACS DB
        If Not IsNothing(ACSdb) Then
            Dim e As Integer
            ' ACSdb maps each entity's DDe idx to its Instat, over entities 1 to DDeNr.
            Dim n As Integer = oStm.oDtb.DDeNr
            For e = 1 To n
                ACSdb.Add(oStm.oDtb.DDe(e).idx, oStm.SessionDTB.oEnt(e).Instat)
            Next
        End If

        '******** Vedi se ci sono selezioni per entità a 0 (cosa che non dovrebbe succedere) 
        '         perchè condividono DTB senza status con entità ben formate
        Try
            ' Drops elements whose entity is not on screen, is not negated, is not in status, and
            ' is not listed as based on zero status. Errors here are ignored.
            If Not IsNothing(QuestionClientSelection) AndAlso QuestionClientSelection.Count > 0 Then

                Dim UsrSelection As List(Of UserSelection)
                If IsNothing(AnswerClientSelection) OrElse AnswerClientSelection.Count = 0 Then
                    ' When the request list itself is used, the request's ElementsList objects are
                    ' edited in place.
                    UsrSelection = QuestionClientSelection
                Else
                    UsrSelection = AnswerClientSelection
                End If

                Dim EntDaMettere0 As New List(Of UserSelectionElement)
                Dim j As Integer

                For k = 0 To UsrSelection.Count - 1

                    Dim ent As Integer
                    Dim found As Boolean = False


                    For ent = 1 To oStm.SessionDTB.oScr.EntsNr
                        If oStm.SessionDTB.oScr.Ents(ent).idx = UsrSelection(k).EntityIdx Then
                            found = True
                            Exit For
                        End If
                    Next

                    If Not found AndAlso UsrSelection(k).Mode <> UserSelectionMode.Neg Then
                        For Each s As UserSelectionElement In UsrSelection(k).ElementsList
                            If Not SelStatusQuery(oStm, oStm.oDtb.EntTbl(UsrSelection(k).EntityIdx), s.ElementIdx) AndAlso Not oStm.SessionDTB.BasedOnInstatZeroDDe.Contains(oStm.oDtb.EntTbl(UsrSelection(k).EntityIdx)) Then
                                EntDaMettere0.Add(s)
                            End If
                        Next
                    End If

                Next

                If EntDaMettere0.Count > 0 Then
                    For j = 0 To UsrSelection.Count - 1
                        For Each s As UserSelectionElement In EntDaMettere0
                            ' Contains and Remove match elements by the element type's equality.
                            ' Every listed element is removed from every selection.
                            If UsrSelection(j).ElementsList.Contains(s) Then UsrSelection(j).ElementsList.Remove(s)
                        Next
                    Next

                    AnswerClientSelection = UsrSelection
                End If

            End If
        Catch ex As Exception

        End Try

        '********
        Dim DynaPages As List(Of UserSelection) = NetInterface.TranslateDynabar(oStm, QuestionClientPages)
        ' a seconda della sua Status esistente ( o non) o a seconda dello SCR
        ' da ora passo dalla visualizzazione dyna alla  selezione ( solo con i values esitenti)
        ' --------------------------------------------
        For Each usr As UserSelection In DynaPages
            ' Each translated dynabar page is kept and pushed as its own step, so the pages narrow
            ' the selection one after another.
            SelKeepList(oStm, usr)
            SelPush(oStm, "Push", False)
        Next


        '*********
        For ent As Integer = 1 To oStm.SessionDTB.oScr.EntsNr
            ' This parses as (idx = 0) = False, meaning the screen entity has an index and a
            ' current member.
            If oStm.SessionDTB.oScr.Ents(ent).idx = 0 = False And oStm.SessionDTB.oScr.Ents(ent).CurIdx <> 0 Then
                If SelStatusQuery(oStm, oStm.SessionDTB.oScr.Ents(ent).DDe, oStm.SessionDTB.oScr.Ents(ent).CurIdx) = False Then
                    ' A current member that drops out of the status is cleared, and its
                    ' description is emptied.
                    oStm.SessionDTB.oScr.Ents(ent).CurIdx = 0
                    oStm.SessionDTB.oScr.Ents(ent).CurDes = String.Empty
                End If
            End If
        Next


        ' EntsInstat is reset to one slot before SelNEGList fills it. It is later passed to the
        ' dynabar status.
        ReDim oStm.SessionDTB.EntsInstat(0)
        If oStm.SessionDTB.oScr.EntsNr > 0 Then
            SelNEGList(oStm, 0, False)
        End If

        If oStm.SessionDTB.oScr.EntsNr > 0 = True Or DynaPages.Count > 0 = True Then

            ' Outside jobs and drill, the dynabar push fills ACPdb and the server pages. In drill,
            ' a plain Keep push is done. While a job runs, the Keep push is done with False.
            If oStm.SessionDTB.oJob.JOBrunning = False And oStm.oLay.DrillCur = 0 Then
                oStm.SessionDTB.oSel.SelEnt = 0

                ' so che non è drill
                '-------------------
                SelPush(oStm, "Dynabar", True, AnswerServerFilters, ACPdb, QuestionClientPages)

                AnswerServerFilters = Asy_StatusForDynaBar(oStm, AnswerServerFilters, DynaPages, oStm.SessionDTB.EntsInstat)
                AnswerServerPages = AnswerServerFilters.Pages(oStm.oDtb.DbNam)

            ElseIf oStm.SessionDTB.oJob.JOBrunning = False And oStm.oLay.DrillCur > 0 Then

                SelPush(oStm, "Keep")

            Else
                ' cmq è meglio fare il push anche in tali casi
                ' così al primo fetch di aggregazione per Dynabar prendo l'ultima selezione 
                ' già inserita e quindi posso fare gli shift dei conteggi previ
                SelPush(oStm, "Keep", False)
            End If

        End If

        ' recupero i conteggi in ACP senza toccare lo stato attivo dell'entità
        If Not IsNothing(ACPdb) Then
            Dim e As Integer
            Dim n As Integer = oStm.oDtb.DDeNr
            For e = 1 To n
                ' Counts already written by the dynabar push are kept. Only missing entities take
                ' their current Instat.
                If Not ACPdb.ContainsKey(oStm.oDtb.DDe(e).idx) Then
                    ACPdb.Add(oStm.oDtb.DDe(e).idx, oStm.SessionDTB.oEnt(e).Instat)
                End If
            Next

        End If

        '******* punto dove sistemo le pagine che sono parzialmente invalide
        Try
            If Not IsNothing(QuestionClientPages) AndAlso QuestionClientPages.Count > 0 Then

                For Each us As UserSelection In QuestionClientPages

                    Dim ent As Integer
                    For ent = 1 To oStm.SessionDTB.oScr.EntsNr
                        If us.EntityIdx = oStm.SessionDTB.oScr.Ents(ent).idx Then

                            ' A page with exactly one element is set to that screen entity's
                            ' current member, which may be 0 after the clearing above. Other pages
                            ' are left as they are.
                            If us.ElementsList.Count <> 1 Then
                                Exit For
                            Else

                                us.ElementsList(0).ElementIdx = oStm.SessionDTB.oScr.Ents(ent).CurIdx
                                Exit For
                            End If
                        End If
                    Next

                Next

            End If
        Catch ex As Exception

        End Try

        ' The returned pages are the request's own list, including the edits made above.
        AnswerClientPages = QuestionClientPages

    End Sub


End Module
