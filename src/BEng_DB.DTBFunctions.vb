' Database maintenance routines that act on the shared dictionary and data held in oStm.oDtb. They
' empty the whole database or only its calculated joins, clear or delete one entity together with
' the joins, variables and relation slots tied to it, recompute implicit relation values along
' child→intermediate→parent chains, and build the ten fixed time entities with their relations.
' DTB_Svuota clears in place, then removes temporary files and reloads the dictionary through
' DD_Reset. RELNor_EseguiImplicit first has RELNor_FillGrid build a grid of candidate relations;
' FillGrid hands it to RELNor_FindImplicit, which hands it to RELNor_ImplicitRetrieve, and only
' then are entity items rewritten. Option Compare Text makes the string comparisons and InStr
' matches here case-insensitive.
Option Compare Text

Imports BoardSharedStructures
Imports BeamCommon.BeamDB
Imports BoardAdapters.DBReplication
Imports BoardAdapters.DBAdapter
Imports BoardAdapters.DB_Replication
Imports COMMON_GEN = BeamCommon.BeamGEN
Imports COMMON_TYPES = BeamCommon.BeamTypes
Imports TYPES_DB = BeamCommon.BeamDB
Imports COMMON_TYPES_NET = ValetSharedStructures.CodeMaker.Engine
Imports CalcEX.CalcEXLogics
Imports System.Threading

Partial Public Module BEng_DB


#Region "DTB_Functions"
    ''' <summary>
    ''' Svuota il database.
    ''' </summary>

    Public Sub DTB_Svuota( _
                   ByVal oStm As COMMON_TYPES_NET.oStmType, _
                   ByVal CubesOnly As Boolean, _
                   Optional ByVal AvoidDDreset As Boolean = False _
                       )

        ' DtbStr is the result callers read: it starts as "OK" and only the error handler turns it
        ' into "KO".
        DtbStr = "OK"

        ' Any error jumps to L0, which reports it and then resumes at L2, so the temp-file cleanup
        ' and DD_Reset still run after a failure.
        On Error GoTo L0

        With oStm.oDtb
            Dim wDDv As Int16
            '    'DATI VARIABILI
            For wDDv = 1 To .DDvNr
                ' Each variable 1..DDvNr is reinitialised and saved under its own lock by
                ' GENclrVRB.
                GENclrVRB(oStm, wDDv)
            Next
            'Dati Calcolati
            Dim wDDj As Int16
            For wDDj = 1 To .DDjNr
                ' Locking the join's own object keeps other lockers from seeing IdxMax reset while
                ' the per-map indices and data are still being reset.
                SyncLock .DDj(wDDj).SLK_CNJ
                    ' IdxMax is read as a Boolean, so any non-zero value counts as true. Joins
                    ' with IdxMax = 0 are skipped entirely, including the BeMaintain_DDj call.
                    If .DDj(wDDj).IdxMax Then
                        .DDj(wDDj).IdxMax = 0
                        ' Joins marked ten also carry one max index per map. These are reset for
                        ' maps 0..MAPSnr0 inclusive.
                        If .DDj(wDDj).ten Then
                            Dim wTEN As Int16
                            For wTEN = 0 To .MAPSnr0
                                .DDj(wDDj).IdxsMax(wTEN) = 0
                            Next
                        End If
                        .DDj(wDDj).InitializeJAR5()
                        BeMaintain_DDj(oStm, "jarrNr", .DDj(wDDj).nam)
                    End If
                End SyncLock
            Next
            ' With CubesOnly set, entity items, the header locale and SetDDeXmax are left
            ' untouched and only variables and joins are emptied.
            If CubesOnly = False Then
                'ENTITA'
                Dim wDDe As Int16
                ' The loop starts at 11 because positions 1..10 are the fixed time entities built
                ' by DTBdd_TIME, and those keep their items.
                For wDDe = 11 To .DDeNr
                    .ENT(wDDe).BMaintainClearEnt(oStm)
                Next
            End If
            If CubesOnly = False Then
                'DDHEADER - LOCALE
                If .BeXmlHDR.DtbLocale <> COMMON_GEN.WinLocale Then
                    BDB_SwitchRW(oStm)
                    .BeXmlHDR.DtbLocale = COMMON_GEN.WinLocale
                    .BeDDheaderSerialize()
                End If
                SetDDeXmax(oStm, 0, True)
            End If
        End With

        ' The log code records which clear ran: "CA" for joins and variables only, "EA" for the
        ' full clear.
        If CubesOnly = True Then
            DtbLogSet(oStm, "CA", "Cubes / Clear All", False)
        Else
            DtbLogSet(oStm, "EA", "Entitity / Clear All", False)
        End If
        ' The success path jumps over the handler straight to cleanup.
        GoTo L2
L0:
        DtbStr = "KO"
        If Err.Number > 0 Then
            BoardErr(oStm, -1)
        End If
        ' Resume clears the pending error so that execution continues at L2.
        Resume L2
L2:
        ' pulisco eventuali files temp residui
        On Error Resume Next

        ' Each Kill is guarded by Dir, so no call is made when nothing matches the pattern built
        ' on the pathDbNam prefix. On Error Resume Next makes every deletion best-effort.
        If Dir(oStm.oDtb.pathDbNam & "*.bm3") <> vbNullString Then
            Kill(oStm.oDtb.pathDbNam & "*.bm3")
        End If
        If Dir(oStm.oDtb.pathDbNam & "*.bmh") <> vbNullString Then
            Kill(oStm.oDtb.pathDbNam & "*.bmh")
        End If
        If Dir(oStm.oDtb.pathDbNam & "*.bms") <> vbNullString Then
            Kill(oStm.oDtb.pathDbNam & "*.bms")
        End If
        If Dir(oStm.oDtb.pathDbNam & "*.bm5") <> vbNullString Then
            Kill(oStm.oDtb.pathDbNam & "*.bm5")
        End If

        Dim wMAP As Int16
        ' Each map has its own folder named "Map" plus a five-digit number, so map 3 gives
        ' "Map00003\". All files in it are deleted, for maps 0 through MAPSnr0.
        For wMAP = 0 To oStm.oDtb.MAPSnr0
            If Dir(oStm.oDtb.pathDbNam & "Map" & wMAP.ToString("00000") & "\" & "*.*") <> vbNullString Then
                Kill(oStm.oDtb.pathDbNam & "Map" & wMAP.ToString("00000") & "\" & "*.*")
            End If
        Next
        ' AvoidDDreset lets a caller skip the dictionary reload done by DD_Reset.
        If AvoidDDreset = False Then
            DD_Reset(oStm, False, True, True, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the files in pathTEMP whose names start with the current thread's string. Any error
    ''' is swallowed and cleared, so callers never see one.
    ''' </summary>
    Public Sub killTMP()
        On Error Resume Next

        Z_Users.FileKill(pathTEMP & Z_Common.CurThreadString() & "*.*")

        Err.Clear()
    End Sub

    ''' <summary>
    ''' The reinitialisation and the save happen inside the same lock, so another locker never sees
    ''' a reset variable whose book has not been saved. wDDv is only read.
    ''' </summary>
    Public Sub GENclrVRB(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wDDv As Int16)

        With oStm.oDtb.DDv(wDDv)
            SyncLock .SLK_DDV
                .InitializeBAR5(oStm, True, True)
                .BAR5saveBook(oStm, False, False)
            End SyncLock
        End With

    End Sub

    ''' <summary>
    ''' Clears everything tied to entity position wDDe: its joins and the variables dimensioned on
    ''' it, and unless JustRelatedCubes is set, also the relation slots pointing at it and its own
    ''' items.
    ''' </summary>
    Public Sub GENclrENT(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wDDe As Int16, Optional ByVal JustRelatedCubes As Boolean = False)

        With oStm.oDtb
            Dim wName As String = .DDe(wDDe).nam
            Dim widx As Integer = .DDe(wDDe).idx
            Dim j As Int16
            For j = 1 To .DDjNr
                ' A join is matched by substring, case-insensitive, so every join whose name
                ' merely contains the entity's name is closed and deleted.
                If InStr(.DDj(j).nam, wName, CompareMethod.Text) > 0 Then
                    ' The join is closed before DTBdltCNJ deletes it by index and name. Both
                    ' values are read from DDj(j) before the call.
                    ChiudiCNJ(oStm, j)
                    Dim wCNJ As String = .DDj(j).nam
                    Dim jIDX As Integer = .DDj(j).idx
                    DTBdltCNJ(oStm, jIDX, wCNJ, 0)
                End If
            Next
            Dim i As Int16
            For i = 1 To .DDvNr
                For j = 1 To .DDv(i).Dims.nrd
                    ' Dimension entries may be signed, so the absolute value is compared with the
                    ' entity idx. Exit For clears a variable only once, even when several of its
                    ' dimensions match.
                    If Math.Abs(.DDv(i).Dims.dms(j)) = widx Then
                        GENclrVRB(oStm, i)
                        Exit For
                    End If
                Next
            Next
            If JustRelatedCubes = False Then
                'RELAZIONI
                For j = 1 To .DDrNr
                    ' Relations store entity idx values, not DDe positions. For each relation
                    ' whose parent is this entity, the child position is found by scanning DDe,
                    ' and the child's slot at offs is cleared, unless the child has no items.
                    If .DDr(j).idxm = widx Then
                        Dim t As Int16
                        For t = 1 To .DDeNr
                            If .DDe(t).idx = .DDr(j).idxl Then
                                If .ENT(t).GetItemNr <= 0 Then Exit For
                                .ENT(t).BMaintainClearRel(oStm, .DDr(j).offs)
                                Exit For
                            End If
                        Next
                    End If
                Next
                'ENTITA'
                .ENT(wDDe).BMaintainClearEnt(oStm)
                ' Once the items are cleared, the dictionary entry is maintained as "clear", then
                ' SetDDeXmax is applied to this position.
                BeMaintain_DDe(oStm, "clear", wDDe)
                SetDDeXmax(oStm, wDDe, True)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Deletes entity position e: its relations, joins, variables and protocols, and then either
    ''' its dictionary entry or, for a time entity, a rename to a placeholder, followed by a
    ''' dictionary reload.
    ''' </summary>
    Public Sub GENdelENT(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef e As Int16)

        With oStm.oDtb
            Dim wName As String = .DDe(e).nam
            Dim widx As Integer = .DDe(e).idx

            'RELAZIONI
            Dim r As Int16
            ' Every relation in which the entity is the child or the parent is deleted through
            ' BeMaintain_DDr.
            For r = 1 To .DDrNr
                If .DDr(r).idxl = widx Or .DDr(r).idxm = widx Then
                    BeMaintain_DDr(oStm, "delete", .DDr(r).idxl, .DDr(r).idxm)
                End If
            Next
            Dim i As Int16
            ' Children that pointed at the deleted entity have their relation slot at offs
            ' cleared. Children without items are skipped.
            For r = 1 To .DDrNr
                If .DDr(r).idxm = widx Then
                    For i = 1 To .DDeNr
                        If .DDe(i).idx = .DDr(r).idxl Then
                            If .ENT(i).GetItemNr = 0 Then Exit For
                            .ENT(i).BMaintainClearRel(oStm, .DDr(r).offs)
                            Exit For
                        End If
                    Next
                End If
            Next
            'CNJ
            Dim wAtt As String = vbNullString
            Dim j As Int16
            For j = 1 To .DDjNr
                ' Joins are matched by case-insensitive substring of the entity name, as in
                ' GENclrENT.
                If InStr(.DDj(j).nam, wName, CompareMethod.Text) > 0 Then
                    ChiudiCNJ(oStm, j)
                    Dim wCNJ As String = .DDj(j).nam
                    Dim jIDX As Integer = .DDj(j).idx
                    DTBdltCNJ(oStm, jIDX, wCNJ, 0)
                End If
            Next

            'variabili
            Dim q As Int16
            ' Variables are walked from last to first, and the inner Exit For issues at most one
            ' delete per variable, even when several of its dimensions reference the entity.
            For q = .DDvNr To 1 Step -1
                For i = 1 To .DDv(q).Dims.nrd
                    'attr' in variabile
                    If Math.Abs(.DDv(q).Dims.dms(i)) = widx Then
                        'DELETE
                        Dim wVery = False
                        ' Only nam and ver are filled in, which is all the delete request is given
                        ' to identify the variable.
                        Dim x As New RecordDDv
                        x.nam = .DDv(q).nam
                        x.ver = .DDv(q).ver
                        BeMaintain_DDv(oStm, "delete", x, wVery)
                        Exit For
                    End If
                Next
            Next
            ' deletes protocols related to the deleted entity
            DReadProtocols.RemoveProtocolsByDeletedNam(oStm, wName)

            'ATTRIBUTI
            If .HasReplication = False OrElse .DDe(e).idxOriginal <= 0 Then
                ' Items are kept only when replication is on and the entity has a positive
                ' idxOriginal.
                .ENT(e).BMaintainClearEnt(oStm)
            End If
            ' Only user entities (idx > 10) are removed from the dictionary. Time entities 1..10
            ' stay and are renamed below instead.
            If .DDe(e).idx > 10 Then
                BeMaintain_DDe(oStm, "delete", e)
            End If

            'TIME - rinomino i campi modificati
            If .DDe(e).idx <= 10 Then
                Dim itimerename As Boolean = False
                ' From DtbFirstVer 740 on, positions 2, 4, 5, 9 and 10 become _Time1.._Time5.
                ' Older databases rename only 4, 5, 9 and 10, as _Time1.._Time4. For example,
                ' deleting e = 5 gives "_Time3" at version 740 or later and "_Time2" before it.
                If .BeXmlHDR.DtbFirstVer >= 740 Then
                    Select Case e
                        Case 2
                            .DDe(2).est = "_Time1"
                            itimerename = True
                        Case 4
                            .DDe(4).est = "_Time2"
                            itimerename = True
                        Case 5
                            .DDe(5).est = "_Time3"
                            itimerename = True
                        Case 9
                            .DDe(9).est = "_Time4"
                            itimerename = True
                        Case 10
                            .DDe(10).est = "_Time5"
                            itimerename = True
                    End Select
                Else
                    Select Case e
                        Case 4
                            .DDe(4).est = "_Time1"
                            itimerename = True
                        Case 5
                            .DDe(5).est = "_Time2"
                            itimerename = True
                        Case 9
                            .DDe(9).est = "_Time3"
                            itimerename = True
                        Case 10
                            .DDe(10).est = "_Time4"
                            itimerename = True
                    End Select
                End If
                If itimerename = True Then
                    ' The matching XML record (idx = e) gets the new name plus the widths
                    ' 10/30/1000 that DTBdd_TIME gives to placeholders, and the XML is then
                    ' written back.
                    For Each xe In .BeXmlDDe.Records
                        If xe.idx = e Then
                            xe.est = .DDe(e).est
                            xe.wco = 10
                            xe.wde = 30
                            xe.dmx = 1000
                            Exit For
                        End If
                    Next
                    .BeXmlDDeSerialize()
                End If
            End If

            ' The dictionary is reloaded so the in-memory tables reflect the deletes and renames
            ' above.
            DD_Reset(oStm, False, True, True, False, False)
        End With
    End Sub

    ''' <summary>
    ''' Recomputes implicit relations. For each grid row where child e2 links to e1 and e1 links to
    ''' parent e3, every e2 item gets its direct e3 value from its e1 item. Each changed entity is
    ''' then saved and has its relation lists rebuilt.
    ''' </summary>
    Public Sub RELNor_EseguiImplicit(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal wtree As Int16)
        Dim i, r, t As Int16
        Dim w_exs As Boolean
        Dim e1, e2, e3 As Integer, w_offs, w_offs1, w_offs2 As Int16

        Dim EXS(,) As Integer
        Dim EXSnr As Int16
        Dim EntList As New List(Of Integer)

        ' Grid columns: 1 relation number, 2 child position, 3 parent position, 4 vpos width, 5
        ' intermediate position, 9 flag from the retrieve step, 11 number of two-step paths found.
        RELNor_FillGrid(oStm, EXS, EXSnr)
        'Reset Idx
        For i = 11 To oStm.oDtb.DDeNr
            ' User entities are switched to the idx index while items are walked and sought by
            ' sidx. ENTindex rebuilds the index at the end.
            oStm.SessionDTB.oEnt(i).Index = TYPES_DB.ENTindexEnum.idx
        Next
        'EXS FindImplicit - RecalculateImplicitRel
        For t = 1 To EXSnr

            w_exs = False 'found valid rel. set offs value
            e1 = 0 'lavana
            e2 = 0 'vano
            e3 = 0 'mare
            e1 = EXS(5, t)
            e2 = EXS(2, t)
            e3 = EXS(3, t)
            ' Column 9 is an Integer used as a Boolean: any non-zero value means the flag is set.
            w_exs = EXS(9, t)
            ' A row is discarded (e1 = 0) when any of the three positions is missing, when any of
            ' the three entities has no items, or when the child is not in the requested tree.
            If e2 = 0 Or e3 = 0 Or e1 = 0 Then e1 = 0
            If (e1 > 0) AndAlso (oStm.oDtb.DDe(e2).ItemNr = 0 Or oStm.oDtb.DDe(e3).ItemNr = 0 Or oStm.oDtb.DDe(e1).ItemNr = 0) Then e1 = 0
            If (oStm.oDtb.DDe(e2).Tree <> wtree) Then e1 = 0

            If e1 > 0 And w_exs Then
                w_offs1 = 0
                w_offs2 = 0
                w_offs = 0
                ' Three offsets are looked up: w_offs1 for e2→e1, w_offs2 for e1→e3, and w_offs
                ' for the direct e2→e3 slot being recomputed. If a pair appears more than once,
                ' the last match wins. All three must be found.
                For r = 1 To oStm.oDtb.DDrNr
                    If oStm.oDtb.DDr(r).idxl = oStm.oDtb.DDe(e2).idx And oStm.oDtb.DDr(r).idxm = oStm.oDtb.DDe(e1).idx Then
                        w_offs1 = oStm.oDtb.DDr(r).offs
                    End If
                    If oStm.oDtb.DDr(r).idxl = oStm.oDtb.DDe(e1).idx And oStm.oDtb.DDr(r).idxm = oStm.oDtb.DDe(e3).idx Then
                        w_offs2 = oStm.oDtb.DDr(r).offs
                    End If
                    If oStm.oDtb.DDr(r).idxl = oStm.oDtb.DDe(e2).idx And oStm.oDtb.DDr(r).idxm = oStm.oDtb.DDe(e3).idx Then
                        w_offs = oStm.oDtb.DDr(r).offs
                    End If
                Next
                If w_offs1 > 0 And w_offs2 > 0 And w_offs > 0 Then
                    oStm.oDtb.ENT(e2).MoveFirst(oStm)
                    Dim w_sidx, w_value, w_target As Integer
                    While (oStm.SessionDTB.oEnt(e2).Sidx <> 0)
                        ' w_exs is reused here as a per-item flag meaning "a target was found in
                        ' e1".
                        w_exs = 0
                        ' Example: an e2 item links to e1 sidx 7, and that e1 item links to e3
                        ' value 12, while the item stores 9; the slot is set to 12. If the e1 item
                        ' is missing or has no e3 link, a non-zero stored value is set to 0. Items
                        ' without an e1 link are left as they are.
                        If oStm.oDtb.ENT(e2).B_RelMoreGet(oStm, w_offs1) > 0 Then
                            w_sidx = oStm.oDtb.ENT(e2).B_RelMoreGet(oStm, w_offs1)
                            w_value = 0
                            If oStm.oDtb.ENT(e2).B_RelMoreGet(oStm, w_offs) > 0 Then
                                w_value = oStm.oDtb.ENT(e2).B_RelMoreGet(oStm, w_offs)
                            End If
                            oStm.oDtb.ENT(e1).BIdxSeek(oStm, w_sidx)
                            If oStm.SessionDTB.oEnt(e1).NoMatch = False Then
                                If oStm.oDtb.ENT(e1).B_RelMoreGet(oStm, w_offs2) > 0 Then
                                    w_target = oStm.oDtb.ENT(e1).B_RelMoreGet(oStm, w_offs2)
                                    w_exs = True
                                    If w_target <> w_value Then
                                        oStm.oDtb.ENT(e2).B_RelMoreSet(oStm, w_offs, w_target)
                                        If EntList.Contains(e2) = False Then EntList.Add(e2)
                                    End If
                                End If
                            End If
                            If w_exs = False And oStm.oDtb.ENT(e2).B_RelMoreGet(oStm, w_offs) > 0 Then
                                oStm.oDtb.ENT(e2).B_RelMoreSet(oStm, w_offs, 0)
                                If EntList.Contains(e2) = False Then EntList.Add(e2)
                            End If
                        End If
                        oStm.oDtb.ENT(e2).MoveNext(oStm)
                        If oStm.SessionDTB.oEnt(e2).Sidx = 0 Then Exit While
                    End While
                End If
            End If
        Next

        Dim r1 As Integer
        ' Only entities whose slots changed are saved and have their lists rebuilt.
        For Each r1 In EntList
            oStm.oDtb.ENT(r1).ENT5saveBook(oStm, False)
            Dim totrelmore As Int16
            Dim ENTS As New List(Of THREADS.EMLXthreadClass)
            If oStm.oDtb.ENT(r1).GetItemNr > 0 And oStm.oDtb.DDe(r1).RelOffsMax > 0 Then
                oStm.oDtb.ENT(r1).ClearEntsMoreSidxList()

                Dim t1 As List(Of Threading.AutoResetEvent) = New List(Of Threading.AutoResetEvent)
                ' Offsets run from 0 to RelOffsMax - 4. With RelOffsMax = 6 that gives offsets
                ' 0..2, so three work items.
                For totrelmore = 0 To oStm.oDtb.DDe(r1).RelOffsMax - 4
                    ' xx is declared inside the loop, so each lambda captures its own instance and
                    ' not the last one created.
                    Dim xx As New THREADS.EMLXthreadClass(oStm.oDtb.ENT(r1), totrelmore, oStm.SessionDTB.TMPloaded)
                    ENTS.Add(xx)

                    Dim wEvent1 As New Threading.AutoResetEvent(False)
                    t1.Add(wEvent1)
                    ThreadPool.QueueUserWorkItem(New Threading.WaitCallback( _
                                                 Sub(state As Object)
                                                     xx.LoadEntsMoreSidx(state)
                                                 End Sub), wEvent1)
                    ' With MultiCore off, each work item is waited for at once and its event
                    ' dropped from t1, so loads run one at a time and WAIT_JOIN_HERE has nothing
                    ' left to wait on.
                    If (ServerSettings.Default.MultiCore = False) Then
                        wEvent1.WaitOne()
                        wEvent1.Dispose()
                        t1.Remove(wEvent1)
                        wEvent1 = Nothing
                    End If
                Next
                Z_Common.WAIT_JOIN_HERE(t1)
                ' Results are added only after every work item has finished, in creation order, as
                ' offs0/ret pairs.
                For Each en In ENTS
                    oStm.oDtb.ENT(r1).EntsMoreSidxList.Add( _
                                        en.offs0, en.ret)
                Next
            End If
        Next

        'Set Idx
        For i = 11 To oStm.oDtb.DDeNr
            ' The entity indexes switched to idx at the start are rebuilt here.
            ENTindex(oStm, i)
        Next

    End Sub

    ''' <summary>
    ''' Collects relations whose child is a displayed user entity (idx &gt; 10), grouped by width =
    ''' parent vpos − child vpos. Pass ttree = 2 adds width-2 relations, pass 3 adds width 3, and so
    ''' on, until a pass adds none. Widths 2 and 3 present with no width 4 therefore takes three
    ''' passes, and width 1 is never collected.
    ''' </summary>
    Private Sub RELNor_FillGrid(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef ExSS(,) As Integer, ByRef ExSSnr As Int16)

        Dim x As Int16 = 0
        Dim y As Int16 = 0
        Dim tree, ttree, width, r As Int16
        ttree = 1
        ' The grid is sized for every relation, then trimmed with ReDim Preserve to the x rows
        ' actually filled. Row and column 0 are unused.
        ReDim ExSS(11, oStm.oDtb.DDrNr)

        ' x and y both start at 0, so the loop always runs at least once. y remembers the row
        ' count after the previous pass.
        While y = x
            ttree = ttree + 1
            For tree = 1 To oStm.oDtb.DspEntNr
                If oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DspEnt(tree).idx)).idx > 10 Then
                    For r = 1 To oStm.oDtb.DDrNr
                        If oStm.oDtb.DDr(r).idxl = oStm.oDtb.DspEnt(tree).idx Then
                            ' EntTbl maps an entity idx to its DDe position, and vpos is read at
                            ' those positions.
                            width = oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDr(r).idxm)).vpos - oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDr(r).idxl)).vpos
                            If width = ttree Then
                                x = x + 1
                                ExSS(1, x) = r
                                ExSS(2, x) = oStm.oDtb.EntTbl(oStm.oDtb.DDr(r).idxl)
                                ExSS(3, x) = oStm.oDtb.EntTbl(oStm.oDtb.DDr(r).idxm)
                                ExSS(4, x) = width
                            End If
                        End If
                    Next
                End If
            Next
            If y = x Then Exit While
            y = x
        End While
        ExSSnr = x
        ReDim Preserve ExSS(11, x)
        'EXS FindImplicit 
        RELNor_FindImplicit(oStm, ExSS, ExSSnr)
    End Sub

    ''' <summary>
    ''' For each grid row, counts two-step paths child→mid→parent that avoid the row's own direct
    ''' relation. With only A→B→C besides A→C, cnt = 1 and column 5 becomes B's position. With
    ''' several paths, column 5 is left for RELNor_ImplicitRetrieve.
    ''' </summary>
    Private Sub RELNor_FindImplicit(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef ExSS(,) As Integer, ByRef ExSSnr As Int16)

        Dim x, r2, r3 As Int16, cnt As Int16
        Dim sidx1, sidx2, sidx3 As Integer
        Dim wEnt As Integer

        For x = 1 To ExSSnr
            cnt = 0
            sidx1 = ExSS(1, x)
            sidx2 = ExSS(2, x)
            sidx3 = ExSS(3, x)
            For r2 = 1 To oStm.oDtb.DDrNr
                If r2 <> sidx1 And oStm.oDtb.DDr(r2).idxl = oStm.oDtb.DDe(sidx2).idx Then
                    For r3 = 1 To oStm.oDtb.DDrNr
                        If r3 <> sidx1 And oStm.oDtb.DDr(r3).idxl = oStm.oDtb.DDr(r2).idxm And oStm.oDtb.DDr(r3).idxm = oStm.oDtb.DDe(sidx3).idx Then
                            cnt = cnt + 1
                            ' wEnt keeps the last mid found, but it is stored only when exactly
                            ' one path exists.
                            wEnt = oStm.oDtb.EntTbl(oStm.oDtb.DDr(r3).idxl)
                        End If
                    Next
                End If
            Next
            ExSS(11, x) = cnt 'num.collegamenti trovati
            If cnt = 1 Then
                ExSS(5, x) = wEnt 'lavana parent
            End If
        Next
        'EXS Retrieve implicit offs
        RELNor_ImplicitRetrieve(oStm, ExSS, ExSSnr)
    End Sub

    ''' <summary>
    ''' For each row, asks BeMaintain_DDr for the relation record. When there are several paths and
    ''' offs is a known entity idx, that entity's position becomes the row's intermediate,
    ''' overriding nothing when cnt was 1. Column 9 records Campo.
    ''' </summary>
    Private Sub RELNor_ImplicitRetrieve(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef ExSS(,) As Integer, ByRef ExSSnr As Int16)
        Dim x As Int16
        Dim idxL, idxM, wRel, offs As Int16
        Dim CampoNr As Integer
        Dim Campo As Boolean
        Dim bolOK As Boolean
        Dim r1 As Int16

        For x = 1 To ExSSnr
            CampoNr = ExSS(11, x)
            offs = 0
            Campo = False
            idxL = ExSS(2, x)
            ' Grid columns hold DDe positions, while BeMaintain_DDr is called with entity idx
            ' values, so each is converted first.
            idxL = oStm.oDtb.DDe(idxL).idx
            idxM = ExSS(3, x)
            idxM = oStm.oDtb.DDe(idxM).idx
            BeMaintain_DDr(oStm, "retrieve", idxL, idxM, wRel, offs, Campo) 'offs=0 error Entity doesn't exists ==> offs explicit different from 1,2,3
            If offs > 0 And CampoNr > 1 Then
                bolOK = False
                ' offs is accepted only when some entity has that idx. Only then is it mapped to a
                ' position through EntTbl.
                For r1 = 1 To oStm.oDtb.DDeNr
                    If oStm.oDtb.DDe(r1).idx = offs Then
                        bolOK = True
                    End If
                Next
                If bolOK Then
                    offs = oStm.oDtb.EntTbl(offs)
                    ExSS(5, x) = offs
                End If
            End If
            If Campo = True Then
                ExSS(9, x) = 1 'esistono campi >1
            Else
                ExSS(9, x) = 0
            End If
        Next
    End Sub
    ''' <summary>
    ''' Crea la tabella dei join one to many
    ''' </summary>
    ''' <param name="oStm">Structures of database and preferences</param>
    ''' <param name="wNam">Name of join</param>
    ''' <returns>index of join</returns>    
    Public Function DTBdfnCNJtbl( _
                    ByVal oStm As COMMON_TYPES_NET.oStmType, _
                    ByRef wNam As String, _
                    ByVal tenMode As Int16) As Integer


        Dim index As Integer

        ' "merge" creates or reuses the join named wNam. The join index comes back through the
        ' ByRef index argument.
        BeMaintain_DDj(oStm, "merge", wNam, index, , , tenMode)
        Return index

    End Function

    ''' <summary>
    ''' Crea la struttura del Date Type Builder.
    ''' </summary>

    Private Sub DTBdd_TIME(ByVal oStm As COMMON_TYPES_NET.oStmType)

        '    'ENTITA'
        oStm.oDtb.DDeNr = 10
        ' The dictionary is reset to exactly ten entities, positions 1..10 (0 unused). Each block
        ' below adds one with name A001..A010, a display name, wro equal to its position, and the
        ' widths wco, wde and dmx.
        ReDim oStm.oDtb.DDe(10)

        '=====================================================================
        Dim nam As String = "A001"
        Dim est As String = "Month"
        Dim wro As Int16 = 1
        Dim wco As Int16 = 6
        Dim wde As Int16 = 6
        Dim dmx As Integer = 120

        DTBdd_TIMEsubTime(oStm, nam, est, wco, wde, dmx, wro)

        '=====================================================================
        nam = "A002"
        ' Placeholder time slots use wco 10, wde 30 and dmx 1000, the same values GENdelENT writes
        ' when it renames a deleted time entity back to a placeholder.
        est = "_Time1"
        wro = 2
        wco = 10
        wde = 30
        dmx = 1000

        DTBdd_TIMEsubTime(oStm, nam, est, wco, wde, dmx, wro)

        '=====================================================================
        nam = "A003"
        est = "Quarter"
        wro = 3
        wco = 6
        wde = 15
        dmx = 40

        DTBdd_TIMEsubTime(oStm, nam, est, wco, wde, dmx, wro)

        '=====================================================================
        nam = "A004"
        est = "_Time2"
        wro = 4
        wco = 10
        wde = 30
        dmx = 1000

        DTBdd_TIMEsubTime(oStm, nam, est, wco, wde, dmx, wro)

        '=====================================================================
        nam = "A005"
        est = "_Time3"
        wro = 5
        wco = 10
        wde = 30
        dmx = 1000

        DTBdd_TIMEsubTime(oStm, nam, est, wco, wde, dmx, wro)

        '=====================================================================
        nam = "A006"
        est = "Year"
        wro = 6
        wco = 4
        wde = 4
        dmx = 10

        DTBdd_TIMEsubTime(oStm, nam, est, wco, wde, dmx, wro)

        '=====================================================================
        nam = "A007"
        est = "Day"
        wro = 7
        wco = 8
        wde = 9
        dmx = 1096

        DTBdd_TIMEsubTime(oStm, nam, est, wco, wde, dmx, wro)

        '=====================================================================
        nam = "A008"
        est = "Week"
        wro = 8
        wco = 8
        wde = 15
        dmx = 157

        DTBdd_TIMEsubTime(oStm, nam, est, wco, wde, dmx, wro)
        '=====================================================================
        nam = "A009"
        est = "_Time4"
        wro = 9
        wco = 10
        wde = 30
        dmx = 1000

        DTBdd_TIMEsubTime(oStm, nam, est, wco, wde, dmx, wro)

        '=====================================================================
        nam = "A010"
        est = "Fiscal Year"
        wro = 10
        wco = 4
        wde = 30
        dmx = 1000

        DTBdd_TIMEsubTime(oStm, nam, est, wco, wde, dmx, wro)

        '=====================================================================
        'RELAZIONI
        oStm.oDtb.DDrNr = 0
        ' Relations are rebuilt from zero. Each call links child idxL to parent idxM at slot wOffs
        ' in the child, and a child never reuses a slot: Day uses 4..9, Month 5..7, Quarter 4..5.
        Dim idxL, idxM As Integer
        Dim wOffs As Int16

        idxL = 1 : idxM = 3 : wOffs = 5 'Month/Quarter
        DTBdd_TIMEsubRel(oStm, idxL, idxM, wOffs)

        idxL = 1 : idxM = 6 : wOffs = 6 'Month/Year
        DTBdd_TIMEsubRel(oStm, idxL, idxM, wOffs)

        idxL = 1 : idxM = 10 : wOffs = 7 'Month/Fiscal Year
        DTBdd_TIMEsubRel(oStm, idxL, idxM, wOffs)

        idxL = 2 : idxM = 6 : wOffs = 4 '_Time1/Year
        DTBdd_TIMEsubRel(oStm, idxL, idxM, wOffs)

        idxL = 3 : idxM = 6 : wOffs = 4 'Quarter/Year
        DTBdd_TIMEsubRel(oStm, idxL, idxM, wOffs)
        idxL = 3 : idxM = 10 : wOffs = 5 'Quarter/Fiscal Year
        DTBdd_TIMEsubRel(oStm, idxL, idxM, wOffs)

        idxL = 7 : idxM = 1 : wOffs = 4 'Day/Month
        DTBdd_TIMEsubRel(oStm, idxL, idxM, wOffs)
        idxL = 7 : idxM = 2 : wOffs = 5 'Day/_Time1
        DTBdd_TIMEsubRel(oStm, idxL, idxM, wOffs)
        idxL = 7 : idxM = 3 : wOffs = 6 'Day/Quarter
        DTBdd_TIMEsubRel(oStm, idxL, idxM, wOffs)
        idxL = 7 : idxM = 6 : wOffs = 7 'Day/Year
        DTBdd_TIMEsubRel(oStm, idxL, idxM, wOffs)
        idxL = 7 : idxM = 8 : wOffs = 8 'Day/Week
        DTBdd_TIMEsubRel(oStm, idxL, idxM, wOffs)
        idxL = 7 : idxM = 10 : wOffs = 9 'Day/Fiscal Year
        DTBdd_TIMEsubRel(oStm, idxL, idxM, wOffs)

    End Sub

    Public Sub DTBdfnRELadd(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wDDe As Int16, ByRef wOffs As Int16)

        ' Adds relation slot wOffs to the items of entity position wDDe, through the entity's own
        ' RelAdd.
        oStm.oDtb.ENT(wDDe).RelAdd(wOffs)

    End Sub

    Public Sub DTBdfnVRB(ByVal EXTindex As Int16, ByRef VarTbl As String)

    End Sub

#End Region ' DTB_Functions


End Module
