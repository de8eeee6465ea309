''' <summary>
''' Matches each block of a layout to a DDv in oDtb and records how the layout entities map onto
''' that DDv's dimensions, then derives layout-wide flags. NChkLay drives the work: for each block
''' it picks a candidate DDv range through NChkLayAskBigOk, NChkLayAskSelOk or NChkLayAskDDvOk,
''' where the last two filter with NChkLayDDvRefTo and NChkLayDDvTotBy. It then calls NChkLayAsk
''' with looser and looser match rules. A second pass sets oLay.Semaforo and calls
''' NChkLayDataEntryBlockIsPhisical and NChkLayQDRdirtyTree for each mapped block. Only while
''' Semaforo stays above 1 does it run NChkLayTotalBy, NChkLayTwinQDRcandidate and the calendar
''' same-period update, all reading and writing the shared oDtb, oLay and SessionDTB fields set by
''' the constructor.
''' </summary>
Public NotInheritable Class NChkLayCls

    Public oDtb As COMMON_TYPES_D.oDtbType
    Public oLay As TYPES_Layout.LayoutType
    Public SessionDTB As TYPES_DB.clsSessionDTB
    ''' <summary>
    ''' _oLay is passed ByRef but is only read here. The three fields keep what was passed, and
    ''' every method works through them, so all three must be set before NChkLay runs.
    ''' </summary>
    Public Sub New(_oDtb As COMMON_TYPES_D.oDtbType, ByRef _oLay As TYPES_Layout.LayoutType, _SessionDTB As TYPES_DB.clsSessionDTB)
        oDtb = _oDtb
        oLay = _oLay
        SessionDTB = _SessionDTB
    End Sub

    ''' <summary>
    ''' Fills the block mapping and sets oLay.Semaforo: 1 when the layout cannot be served,
    ''' otherwise 2 or 3 as set by the second pass. InstatZero is set True only on the early exit
    ''' for a layout entity whose session Instat is 0, and it is never reset here. RealEnts is
    ''' passed on to NChkLayAsk. AnyUseIt keeps the layout usable even when no block has UseIt of 2
    ''' or less. BeamCalling stops the second pass at the first unmapped block.
    ''' </summary>
    Public Sub NChkLay(ByRef RealEnts As Boolean, ByRef InstatZero As Boolean, ByVal AnyUseIt As Boolean, ByVal BeamCalling As Boolean) 'BEng003a
        Dim block As Short
        Dim t2 As Short
        Dim ent As Short
        ' Indexed 1..DDvNr by DDv. One array serves all blocks and is wiped before each block's
        ' candidate search.
        Dim DDvOk(oDtb.DDvNr) As Boolean
        Dim ByDDe() As Boolean
        Dim wOkDDv As Short
        Dim ky As Short, ky3 As Short, ky2 As Short
        ' Indexed by DDe number; marks which DDe the current candidate DDv range can reach, and is
        ' reset per block before being refilled.
        ReDim ByDDe(oDtb.DDeNr)
        Dim wCalendarSamePeriodEntity As Short
        Dim wCalendarSamePeriodNeeded As Boolean
        Dim wCalendarSamePeriodMinimumLevel As Short

        ' A layout with no blocks is marked unusable at once, before NSetEntsPark is called.
        If oLay.BlockNr = 0 Then
            oLay.Semaforo = 1
            Return
        End If
        'BEng003a
        'BEng003a solo i blocchi che hanno le need for instat selected potrebbero
        'BEng003a venire scartati
        'BEng003a Per il calendarSamePeriod, tutto si trova in fase di definizione dei selected needs.
        'BEng003a I blocchi non scartati possono avere piu definizioni dell'entita
        'BEng003a di vista medesima, se il parametro CalendarSamePerioAnyBlock è true
        wCalendarSamePeriodEntity = 0
        ' True when SessionDTB.oSel holds at least one selection set; it also routes each block's
        ' candidate search to NChkLayAskSelOk.
        wCalendarSamePeriodNeeded = SessionDTB.oSel.SelSetNr > 0
        ' Starting at Short.MaxValue lets the first compliant DDe always win the vpos comparison.
        wCalendarSamePeriodMinimumLevel = Short.MaxValue
        ' Called once before any block is processed; blocks with an AcrDDe later pair their own
        ' NSetEntsBlockAcrDDe call with NSetEntsParkGet.
        Call RGB_00.NSetEntsPark(oDtb, oLay)

        ' Only the 32 layout entity slots are scanned, matching the 32-slot FisDDe, FisPos, Rofs
        ' and modo arrays of each block; slots with idx 0 are skipped.
        For t2 = 1 To 32
            If oLay.Ents(t2).idx > 0 Then
                ' A single layout entity whose session Instat is 0 stops the whole check: Semaforo
                ' becomes 1, InstatZero is raised, and no block is mapped.
                If SessionDTB.oEnt(oDtb.EntTbl(oLay.Ents(t2).idx)).Instat = 0 Then
                    oLay.Semaforo = 1
                    InstatZero = True
                    Return
                End If
                If oLay.CalendarSamePerioAnyBlock Then
                    ' Only DDe numbers 1 to 10 other than 7 are eligible. Among the compliant ones
                    ' the lowest vpos wins, and on a tie the first seen stays because the test is
                    ' strict. With DDe 3 at vpos 5 and then DDe 4 at vpos 2, the result is DDe 4
                    ' with minimum 2.
                    If oLay.Ents(t2).DDe > 0 AndAlso oLay.Ents(t2).DDe <= 10 AndAlso oLay.Ents(t2).DDe <> 7 Then
                        ky = oLay.Ents(t2).DDe
                        If oDtb.DDe(ky).CustomTimeEntity.Compliant AndAlso oDtb.DDe(ky).vpos < wCalendarSamePeriodMinimumLevel Then
                            wCalendarSamePeriodEntity = ky
                            wCalendarSamePeriodMinimumLevel = oDtb.DDe(ky).vpos
                        End If
                    End If
                End If

            End If
        Next
        If oLay.CalendarSamePerioAnyBlock AndAlso wCalendarSamePeriodNeeded Then
            Try
                'prende gli entityselected need for, con l'espressione piu bassa (convenienza) e l'id piu basso
                For Each ky In SessionDTB.oSel.SelEntDone.Skip(1)
                    If ky <= 10 AndAlso ky <> 7 AndAlso wCalendarSamePeriodEntity <> ky AndAlso oDtb.DDe(ky).CustomTimeEntity.Compliant AndAlso oDtb.DDe(ky).vpos < wCalendarSamePeriodMinimumLevel Then
                        wCalendarSamePeriodEntity = ky
                        wCalendarSamePeriodMinimumLevel = oDtb.DDe(ky).vpos
                    End If
                Next
            Catch ex As Exception
                'può andare in eccezione se non c'è nessun needs
            End Try

        End If
        For block = 1 To oLay.BlockNr
            ' Keeps the block name so the Finally clause can restore it after an expression block
            ' has its name swapped for the cube name.
            Dim wNamCpy As String = oLay.Block(block).nam
            Dim ExpCube As Boolean = False
            Try
                ' Expression blocks are treated as tipo 1 for the mapping and are named after the
                ' cube of their ExpressionsList entry. Both changes are undone in Finally, even on
                ' Continue For or an exception.
                If oLay.Block(block).IsExpression Then
                    'EXPRESSIONS
                    oLay.Block(block).tipo = 1
                    Dim WEXP As TYPES_DB.ExpType = oDtb.ExpressionsList(oLay.Block(block).nam)
                    oLay.Block(block).nam = Z_Common.GetCubeNameFromIdx(oDtb, WEXP.CubeRifIdx)
                End If

                ' ExpCube records that NSetEntsBlockAcrDDe has run, so the no-candidate exit and
                ' the exception handler can pair it with NSetEntsParkGet.
                If oLay.Block(block).AcrDDe > 0 Then
                    Call RGB_00.NSetEntsBlockAcrDDe(oDtb, oLay, SessionDTB, block)
                    ExpCube = True
                End If

                ' Only tipo 1 blocks, including expression blocks at this point, are remapped.
                ' Their DDv, UseIt and per-entity arrays are zeroed first, so a block that finds
                ' no DDv is left with DDv 0.
                If oLay.Block(block).tipo = 1 Then
                    oLay.Block(block).UseIt = 0
                    oLay.Block(block).DDv = 0
                    For t2 = 1 To 32
                        oLay.Block(block).FisDDe(t2) = 0
                        oLay.Block(block).FisPos(t2) = 0
                        oLay.Block(block).Rofs(t2) = 0
                        oLay.Block(block).modo(t2) = 0
                    Next t2

                    Dim w_DDvFirst As Short = 0
                    Dim w_DDvLast As Short = 0
                    ' Clearing per block stops flags from a previous block's candidates from
                    ' reaching this block's search.
                    Array.Clear(DDvOk, 0, DDvOk.Length)
                    'DDvAsk1
                    If SessionDTB.oJob.JOBsummarizing And block = 1 Then
                        'summarizing, DDv was forced on biggest fact
                        w_DDvFirst = SessionDTB.oJob.JOBbiggestDDv
                        w_DDvLast = SessionDTB.oJob.JOBbiggestDDv
                        DDvOk(SessionDTB.oJob.JOBbiggestDDv) = True
                    Else


                        Dim LancioFilteredDDvOjobsize As Boolean
                        ' Entry-enabled blocks (layout and block both allowing entry) and blocks
                        ' with a VarianceMode take the single biggest DDv with the block name.
                        ' Otherwise the selection-aware filter is used when the session has
                        ' selection sets, else the plain name filter.
                        LancioFilteredDDvOjobsize = (((oLay.AllowLogicEntry And oLay.Block(block).AllowEntry) OrElse oLay.Block(block).VarianceMode <> 0))
                        If LancioFilteredDDvOjobsize Then
                            'Jobsized data loading, forced on the selected DDv
                            NChkLayAskBigOk(block, w_DDvFirst, w_DDvLast, DDvOk)
                        Else
                            If wCalendarSamePeriodNeeded Then
                                NChkLayAskSelOk(block, w_DDvFirst, w_DDvLast, DDvOk)
                            Else
                                NChkLayAskDDvOk(block, w_DDvFirst, w_DDvLast, DDvOk)
                            End If

                        End If

                    End If


                    ' With no acceptable DDv the block keeps DDv 0, which the second pass turns
                    ' into Semaforo 1.
                    If w_DDvFirst = 0 Or w_DDvLast = 0 Then 'BEng003a
                        If ExpCube Then
                            Call RGB_00.NSetEntsParkGet(oDtb, oLay)
                        End If
                        ' Continue For still runs the Finally clause, so an expression block gets
                        ' its tipo and name back here too.
                        Continue For
                    End If
                    Dim DDeNr As Short = oDtb.DDeNr
                    For ent = 1 To DDeNr
                        ByDDe(ent) = False
                    Next

                    ' Marks every DDe reachable from any DDv in the range, including ones whose
                    ' DDvOk is False. A dimension DDe with Tree 0 marks only itself; a nonzero
                    ' Tree marks every DDe with that Tree. Dims DDe 2 (Tree 0) and DDe 5 (Tree 3),
                    ' with DDe 6 also in Tree 3, set ByDDe 2, 5 and 6.
                    For ky = w_DDvFirst To w_DDvLast
                        Dim DimNr As Short = oDtb.DDv(ky).Dims.nrd
                        For ky2 = 1 To DimNr
                            ky3 = oDtb.DDe(oDtb.DDv(ky).Dims.DDe(ky2)).Tree
                            If ky3 = 0 Then
                                ByDDe(oDtb.DDv(ky).Dims.DDe(ky2)) = True
                            Else
                                Dim DDeNrv As Short = oDtb.DDeNr
                                For ent = 1 To DDeNrv
                                    If oDtb.DDe(ent).Tree = ky3 Then
                                        ByDDe(ent) = True
                                    End If
                                Next
                            End If
                        Next
                    Next

                    ' Match rules loosen from group 1 (direct only) through group 2 (direct or DDr
                    ' link with the layout entity as idxm) to group 3 (best score over both link
                    ' directions). The first group that picks a DDv ends the search.
                    For ky = 1 To 3
                        wOkDDv = NChkLayAsk(block, ky, RealEnts, w_DDvFirst, w_DDvLast, DDvOk, ByDDe)
                        If wOkDDv > 0 Then Exit For
                    Next
                End If


                ' Pairs with the NSetEntsBlockAcrDDe call above on the normal path.
                If oLay.Block(block).AcrDDe > 0 Then
                    Call RGB_00.NSetEntsParkGet(oDtb, oLay)
                End If

                ' IsRefQdr gets the 0, 1, 10 or 11 code from NChkLayDDvRefToQdr, and only mapped
                ' blocks with IsRefTo get it.
                If oLay.Block(block).DDv > 0 And oLay.Block(block).IsRefTo Then
                    oLay.Block(block).IsRefQdr = NChkLayDDvRefToQdr(block, oLay.Block(block).DDv)
                End If


            Catch ex As Exception 'BEng005

                ' An exception abandons only this block. The parked entities are restored when
                ' NSetEntsBlockAcrDDe had run, and the block keeps whatever mapping was written
                ' before the failure.
                If ExpCube Then
                    Call RGB_00.NSetEntsParkGet(oDtb, oLay)
                End If

            Finally
                ' Runs on every exit from the iteration, so the tipo 1 and cube name used for
                ' matching never outlive it.
                If oLay.Block(block).IsExpression Then
                    'expression
                    oLay.Block(block).tipo = 2
                    oLay.Block(block).nam = wNamCpy

                End If
            End Try
        Next

        ' ky3 is reused as a flag here: it becomes -1 once any mapped block has UseIt 2 or less.
        ky3 = 0
        ' Semaforo starts at 3 and can only drop. It falls to 2 when a mapped block has UseIt
        ' above 1, and to 1 when a block has no DDv or no block qualifies. For example, blocks
        ' with UseIt 1 and 4 give 2.
        oLay.Semaforo = 3
        For block = 1 To oLay.BlockNr
            ' Expression blocks are back to tipo 2 after the Finally, so IsExpression keeps them
            ' in this pass.
            If oLay.Block(block).tipo = 1 OrElse oLay.Block(block).IsExpression Then
                If oLay.Block(block).DDv > 0 Then
                    'DDvAsk

                    If oLay.Block(block).UseIt > 1 AndAlso oLay.Semaforo > 1 Then
                        oLay.Semaforo = 2
                    End If
                    If oLay.Block(block).UseIt <= 2 Then ky3 = -1
                    ' EntryFis is computed from the UseIt still in force. The promotion from 2 to
                    ' 1 comes after the Semaforo test, so a promoted block has already lowered
                    ' Semaforo to 2.
                    oLay.Block(block).EntryFis = NChkLayDataEntryBlockIsPhisical(block)
                    If oLay.Block(block).EntryFis AndAlso oLay.Block(block).UseIt = 2 Then
                        oLay.Block(block).UseIt = 1
                    End If
                    Call NChkLayQDRdirtyTree(block)
                Else
                    'BEng003 missing on reclaim of last dataview, when backing
                    oLay.Semaforo = 1
                    ' With BeamCalling the pass stops at the first block without a DDv, leaving
                    ' later blocks without EntryFis and QDR flags.
                    If BeamCalling Then
                        Exit For
                    End If
                End If
            End If
        Next
    
        ' Without AnyUseIt, a layout whose mapped blocks all have UseIt 4, or that has none
        ' mapped, is marked unusable.
        If ky3 <> -1 AndAlso Not AnyUseIt Then
            oLay.Semaforo = 1
        End If


        ' NChkLayTotalBy runs after Semaforo is settled, so the UseIt 4 it may assign no longer
        ' changes Semaforo.
        If oLay.Semaforo > 1 Then
            'total by
            Call NChkLayTotalBy()
        End If


        If oLay.Semaforo > 1 Then
            For block = 1 To oLay.BlockNr
                oLay.Block(block).IsVirtual = False
                ' Only mapped blocks get oDDv from oDtb.DDv; unmapped blocks keep their previous
                ' oDDv, while IsVirtual is cleared on all.
                If oLay.Block(block).DDv > 0 Then
                    oLay.Block(block).oDDv = oDtb.DDv(oLay.Block(block).DDv)
                End If
            Next
        End If


        If oLay.Semaforo > 1 Then
            ' Runs after NChkLayTotalBy, so blocks raised to UseIt 4 there are examined as
            ' twin-QDR candidates.
            Call NChkLayTwinQDRcandidate()
        End If
 

        If oLay.Semaforo > 1 Then
            'aggiorna il CalendarSameperiodDDe della tabella
            If oLay.CalendarSamePerioAnyBlock Then
                ' When no compliant calendar DDe was found, blocks still at -1 fall back to
                ' CustomTimeEntityLowestLevelDDe, and blocks with an explicit value keep it.
                If wCalendarSamePeriodEntity = 0 Then
                    'non è stata trovata una definizione conveniente
                    'ma ci sono selected-need-for e anche non ElemQtity e NoVariance nemmeno, quindi
                    'si suppone che l'utente stia osservando un dato storico
                    'in questo caso si mette lo stesso calendarSameperiodLevel trovato nella tabella,
                    'che in tal caso potrebbe essere == 0 (come capita se  non ci sono periodi inseriti per tutti i DDe Calendar)
                    For block = 1 To oLay.BlockNr
                        If oLay.Block(block).CalendarSamePeriodDDe = -1 Then
                            oLay.Block(block).CalendarSamePeriodDDe = oDtb.CustomTimeEntityLowestLevelDDe
                        End If
                    Next
                Else
                    'Mentre la definizione relativa al DB aggiorna la tabella ogni volta, perchè il default del DB, essendo "Primo sotto T", le scelte cambiano a seconda dei dati disponibili
                    'il default quì è "il periodo olap di livello piu basso(e id piu basso) invischiato dall'utente nelle espressioni di tutto il report"
                    'Il risultato quindi non cambia a seconda dei dati, il CalendarSamePerioAnyBlock==true qui quindi crea proprio il dataview che usa questo default.
                    'Bisognerebb porsi il problema che se (abbiamo l'utente ha gia definito i periodi nella tabella dei periodi) per ogni definizione associata ad ogni membro calendario
                    'allora, se queste definizioni sono concordi: tutte "Primo sotto T", ovviamente il default per il DB deve essere più rispettoso e seguire le definizioni della tabella
                    'Per lo SPREADSHEETPERIO invece il problema non si pone, perchè lo spreadsheetPerio ha una definizione specifica (periodi olap invischiati covered) che non puo cambiare, proprio
                    '  perchè in  quel caso l'etichetta chiede esplicitamente dei periodi olap corrispondenti, la definizione non può essere generica.
                    For block = 1 To oLay.BlockNr
                        ' Only mapped blocks whose DDv time DDe is compliant are updated. An
                        ' explicit CalendarSamePeriodDDe is replaced only by one with strictly
                        ' lower vpos: a block at vpos 3 moves to a found entity at vpos 2, but not
                        ' to one at vpos 3.
                        If oLay.Block(block).DDv > 0 Then
                            Dim DDvType As TYPES_DB.DDvType = oDtb.DDv(oLay.Block(block).DDv)
                            If oDtb.DDe(DDvType.time).CustomTimeEntity.Compliant Then
                                If oLay.Block(block).CalendarSamePeriodDDe = -1 Then
                                    oLay.Block(block).CalendarSamePeriodDDe = wCalendarSamePeriodEntity
                                ElseIf oDtb.DDe(wCalendarSamePeriodEntity).vpos < oDtb.DDe(oLay.Block(block).CalendarSamePeriodDDe).vpos Then
                                    oLay.Block(block).CalendarSamePeriodDDe = wCalendarSamePeriodEntity
                                End If
                            End If
                        End If
                    Next block
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets IsTwinQDRcandidate and QDRonAxisNotRequired for UseIt 4 blocks when the layout has two
    ''' or more down entities; other blocks keep their previous values. Each axis entity is tested
    ''' against a filter list of DDe. A direct match, or a DDr link with the layout entity as idxm,
    ''' settles it. Only a DDr link with the layout entity as idxl, to a filter DDe in the same
    ''' nonzero Tree, counts towards the twin-QDR result.
    ''' </summary>
    Public Sub NChkLayTwinQDRcandidate()

        Dim block As Short
        Dim DDv As Integer
        Dim t As Short
        Dim a As Short
        Dim tleg As Short

        If oLay.EntsDwnNr >= 2 Then

            For block = 1 To oLay.BlockNr
                If oLay.Block(block).UseIt = 4 Then

                    Try

                        oLay.Block(block).IsTwinQDRcandidate = False
                        oLay.Block(block).QDRonAxisNotRequired = False
                        DDv = oLay.Block(block).DDv
                        If DDv = 0 Then Exit For

                        'BEng003a entities may be used by refTo simbol, or by the total-by string, or by themselves
                        'othewrise. Those entities are "excludableForTwinQDRaxeCandidate"
                        'If ExcludableEntities contains a layentity having its tree shared with any other layentity
                        'the twin-QDR may be requested
                        Dim ExcludableEntities As New List(Of Short)

                        'refTo
                        If (oLay.Block(block).IsRefTo) Then
                            ' ReferTo entities are kept out of the filter only when it is built
                            ' from the DDv dimensions; a TotalByLst list is used as it stands.
                            For Each UserSelection As BoardSharedStructures.UserSelection In oLay.Block(block).ReferTo
                                ExcludableEntities.Add(oDtb.EntTbl(UserSelection.EntityIdx))
                            Next
                        End If


                        'Totalbylayentities     'BEng003a
                        Dim TailoringFilterEntity As New List(Of Short)
                        ' TotalByLst holds 7-character zero-padded indexes, and the count is the
                        ' length divided by 7. So 14 characters give two entries, and a trailing
                        ' partial field is ignored. Entries of 0 are skipped.
                        If Not String.IsNullOrEmpty(oLay.Block(block).TotalByLst) Then
                            Dim nTot As Short = Len(oLay.Block(block).TotalByLst) \ 7
                            For t = 1 To nTot
                                Dim idx As Integer = CInt(Mid(oLay.Block(block).TotalByLst, (t - 1) * 7 + 1, 7))
                                If idx > 0 Then
                                    TailoringFilterEntity.Add(oDtb.EntTbl(idx))
                                End If
                            Next
                        Else
                            'is totalBylayaxeCandidate
                            For t = 1 To oDtb.DDv(DDv).Dims.nrd
                                If Not ExcludableEntities.Contains(oDtb.DDv(DDv).Dims.DDe(t)) Then
                                    TailoringFilterEntity.Add(oDtb.DDv(DDv).Dims.DDe(t))
                                End If
                            Next
                        End If


                        Dim TailoringFilterEntityNr As Short = TailoringFilterEntity.Count

                        ' At copies each axis entity's DDe, down entities first and then across,
                        ' indexed from 1.
                        Dim At(oLay.EntsDwnNr + oLay.EntsAcrNr) As Short
                        For t = 1 To oLay.EntsDwnNr + oLay.EntsAcrNr
                            At(t) = oLay.Ents(t).DDe
                        Next
                        Dim countQdr As Short = 0
                        Dim end1 As Short
                        For t = 1 To oLay.EntsDwnNr + oLay.EntsAcrNr
                            end1 = At(t)
                            Dim tree2 As Short = oDtb.DDe(end1).Tree
                            Dim ReqRatify As Boolean = False
                            ' First test: the layout entity's own DDe is in the filter list.
                            For a = 0 To TailoringFilterEntityNr - 1
                                Dim idx2 As Short = TailoringFilterEntity(a)
                                If idx2 = end1 Then
                                    ReqRatify = True
                                End If
                            Next
                            ' Second test, only for a nonzero Tree. A filter DDe in the same Tree
                            ' with a DDr whose idxm is this layout entity's idx and whose idxl is
                            ' the filter DDe's idx settles the entity without counting it.
                            If Not ReqRatify Then
                                If tree2 Then
                                    For a = 0 To TailoringFilterEntityNr - 1
                                        Dim idx2 As Short = TailoringFilterEntity(a)
                                        If oDtb.DDe(idx2).Tree = tree2 Then
                                            For tleg = 1 To oDtb.DDrNr
                                                If oDtb.DDr(tleg).idxm = oLay.Ents(t).idx And oDtb.DDr(tleg).idxl = oDtb.DDe(idx2).idx Then
                                                    ReqRatify = True
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            End If
                            ' Third test, in the reverse DDr direction. The inner Exit For leaves
                            ' only the DDr scan, so one entity adds one to countQdr for each
                            ' matching filter DDe.
                            If Not ReqRatify Then
                                If tree2 Then
                                    For a = 0 To TailoringFilterEntityNr - 1
                                        Dim idx2 As Short = TailoringFilterEntity(a)
                                        If oDtb.DDe(idx2).Tree = tree2 Then
                                            For tleg = 1 To oDtb.DDrNr
                                                If oDtb.DDr(tleg).idxl = oLay.Ents(t).idx And oDtb.DDr(tleg).idxm = oDtb.DDe(idx2).idx Then
                                                    countQdr += 1
                                                    ReqRatify = True
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            End If
                        Next

                        'BEng003a Twin-QDR possible candidate if and only if
                        'In the twin-QDR dimension, there is at least one entity in a layexe having
                        'its own tree also used within another layexe entity
                        oLay.Block(block).IsTwinQDRcandidate = (countQdr > 0)
                        oLay.Block(block).QDRonAxisNotRequired = (countQdr = 0)

                    Catch ex As Exception
                        ' An exception clears both flags for this block only, and later blocks are
                        ' still examined.
                        oLay.Block(block).IsTwinQDRcandidate = False
                        oLay.Block(block).QDRonAxisNotRequired = False
                    End Try

                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Tries to map block b onto the best DDv among DDvFirst..DDvLast whose DDvOk is True, under
    ''' match group wGruppo. It returns wGruppo when a DDv was chosen and 0 otherwise. On success it
    ''' writes the block's DDv, UseIt (1, 2 or 4) and the per-entity FisDDe, FisPos, Rofs and modo
    ''' arrays. FixedEntNr counts the layout entities that must be covered.
    ''' </summary>
    Public Function NChkLayAsk(ByRef b As Short, ByRef wGruppo As Short, ByRef RealEnts As Boolean, ByRef DDvFirst As Short, ByRef DDvLast As Short, ByRef DDvOk() As Boolean, ByRef ByDDe() As Boolean) As Short
        'BEng003a new params oSessione oDtb
        'BEng003a PArams out:Ready: sDataEntryIdx, oLay.Block(block).VarianceAddDataEntry
        'BEng003a DMA
        Dim FixedEntNr As Short
        Dim w1 As Short
        Dim tR As Double
        Dim wMax As Integer
        Dim wNrd As Short
        Dim nr1 As Integer
        Dim nr2 As Integer
        Dim nr3 As Integer
        Dim ne1 As Integer
        Dim PeriodTopVOl As Double
        Dim pDDv As Short
        Dim pc As Short
        Dim pr As Short
        Dim wOkOn As Boolean
        Dim wOkDDe As Boolean
        Dim wOkD As Boolean
        Dim d As Short
        Dim a As Short

        'BEng003a begin
        'DMA
        Dim FisDDe(32) As Short  'BEng003a
        Dim FisPos(32) As Short  'BEng003a
        Dim Rofs(32) As Short    'BEng003a
        Dim modo(32) As Short    'BEng003a
        NChkLayAsk = 0
        FixedEntNr = 0
        ' With RealEnts an entity counts when (its DDe is in ByDDe or the group is above 1) and it
        ' has Grp below 3 or a nonzero CurIdx. Without RealEnts it counts when its DDe is in
        ' ByDDe, or, from group 2, when its Grp is below 3. Example: RealEnts in group 1, with
        ' entities in ByDDe having Grp 1, Grp 3 with CurIdx 0, and Grp 3 with CurIdx 2, gives 2.
        If RealEnts Then
            For w1 = 1 To oLay.EntsNr
                If (ByDDe(oLay.Ents(w1).DDe) Or wGruppo > 1) AndAlso (oLay.Ents(w1).Grp < 3 Or oLay.Ents(w1).CurIdx > 0) Then
                    FixedEntNr = FixedEntNr + 1
                End If
            Next
        Else
            For w1 = 1 To oLay.EntsNr
                If (ByDDe(oLay.Ents(w1).DDe)) Or (oLay.Ents(w1).Grp < 3 And wGruppo > 1) Then
                    FixedEntNr = FixedEntNr + 1
                End If
            Next
        End If
        For pDDv = DDvFirst To DDvLast
            If DDvOk(pDDv) Then
                nr1 = 0
                nr2 = 0
                nr3 = 0
                For w1 = 1 To oLay.EntsNr
                    ' While LancioRunning, Grp 3 entities with CurIdx 0 are not mapped at all.
                    If Not (oLay.LancioRunning And oLay.Ents(w1).CurIdx = 0 And oLay.Ents(w1).Grp = 3) Then
                        For pc = 1 To oDtb.DDv(pDDv).Dims.nrd
                            ' A dimension whose dmh equals the entity idx is a direct match with
                            ' Rofs 0, counted in nr1. It gets modo 1 for Grp 1 or 2, else modo 3.
                            If oDtb.DDv(pDDv).Dims.dmh(pc) = oLay.Ents(w1).idx Then
                                FisDDe(w1) = oDtb.DDv(pDDv).Dims.DDe(pc)
                                FisPos(w1) = pc
                                Rofs(w1) = 0
                                modo(w1) = 3
                                If oLay.Ents(w1).Grp <= 2 Then modo(w1) = 1
                                nr1 += 1
                            ElseIf wGruppo > 1 Then
                                For pr = 1 To oDtb.DDrNr
                                    ' From group 2, a DDr with the layout entity as idxm and the
                                    ' dimension's dmh as idxl is a linked match carrying that
                                    ' DDr's offs, counted in nr2. It gets modo 2 for Grp 1 or 2,
                                    ' else modo 3.
                                    If oDtb.DDr(pr).idxm = oLay.Ents(w1).idx And oDtb.DDr(pr).idxl = oDtb.DDv(pDDv).Dims.dmh(pc) Then
                                        FisDDe(w1) = oDtb.DDv(pDDv).Dims.DDe(pc)
                                        FisPos(w1) = pc
                                        Rofs(w1) = oDtb.DDr(pr).offs
                                        modo(w1) = 3
                                        If oLay.Ents(w1).Grp <= 2 Then modo(w1) = 2

                                        nr2 = nr2 + 1
                                        Exit For
                                    ElseIf wGruppo > 2 Then
                                        ' Only in group 3 is the reverse link tried (entity as
                                        ' idxl, dimension as idxm), counted in nr3. For Grp 1 or 2
                                        ' it gives modo 4. When modo was already 4 from an earlier
                                        ' hit on the last down entity of a tipo 1 block, IsTwinQDR
                                        ' is set.
                                        If oDtb.DDr(pr).idxl = oLay.Ents(w1).idx And oDtb.DDr(pr).idxm = oDtb.DDv(pDDv).Dims.dmh(pc) Then
                                            FisDDe(w1) = oDtb.DDv(pDDv).Dims.DDe(pc)
                                            FisPos(w1) = pc
                                            Rofs(w1) = oDtb.DDr(pr).offs
                                            If oLay.Ents(w1).Grp <= 2 Then
                                                If modo(w1) = 4 AndAlso oLay.Block(b).tipo = 1 AndAlso w1 = oLay.EntsDwnNr Then
                                                    oLay.Block(b).IsTwinQDR = True
                                                End If
                                                modo(w1) = 4
                                            Else
                                                modo(w1) = 3
                                            End If
                                            nr3 = nr3 + 1
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
                'end-BEng003a
                Select Case wGruppo
                    Case 1
                        ' Group 1 takes the first DDv, in index order, that has as many direct
                        ' matches as fixed entities and exactly that many dimensions, and gives it
                        ' UseIt 1.
                        If nr1 = FixedEntNr And oDtb.DDv(pDDv).Dims.nrd = FixedEntNr Then
                            oLay.Block(b).DDv = pDDv
                            oLay.Block(b).UseIt = 1
                            NChkLayAsk = wGruppo

                            For w1 = 1 To oLay.EntsNr
                                oLay.Block(b).FisDDe(w1) = FisDDe(w1)  'BEng003a
                                oLay.Block(b).FisPos(w1) = FisPos(w1)  'BEng003a
                                oLay.Block(b).Rofs(w1) = Rofs(w1)      'BEng003a
                                oLay.Block(b).modo(w1) = modo(w1)      'BEng003a
                            Next
                            Exit For

                        End If
                    Case 2
                        ' Group 2 keeps scanning and holds the candidate with the smallest
                        ' SizeLOG, where time 7 adds 1; a tR of 0 means nothing is held yet. Every
                        ' fixed entity must match directly or through a DDr link, with no reverse
                        ' links. With SizeLOG 100 at time 7 first and then SizeLOG 101, both weigh
                        ' 101 and the first stays.
                        PeriodTopVOl = CDbl(oDtb.DDv(pDDv).SizeLOG)
                        If oDtb.DDv(pDDv).time = 7 Then PeriodTopVOl = PeriodTopVOl + 1
                        If nr1 + nr2 = FixedEntNr And nr3 = 0 And ((tR = 0) Or (PeriodTopVOl < tR)) Then
                            tR = PeriodTopVOl
                            oLay.Block(b).DDv = pDDv
                            oLay.Block(b).UseIt = 2
                            wOkOn = True
                            ' The block is promoted to UseIt 1 when every DDv dimension's DDe is
                            ' also some layout entity's DDe. Under RealEnts that entity must also
                            ' have Grp below 3 or a CurIdx. Otherwise the block stays at UseIt 2.
                            For d = 1 To oDtb.DDv(pDDv).Dims.nrd
                                wOkDDe = False
                                For a = 1 To oLay.EntsNr
                                    If oDtb.DDv(pDDv).Dims.DDe(d) = oLay.Ents(a).DDe AndAlso (Not RealEnts Or ((oLay.Ents(a).Grp < 3) Or (oLay.Ents(a).CurIdx > 0))) Then
                                        wOkDDe = True : Exit For
                                    End If
                                Next
                                If Not wOkDDe Then
                                    wOkOn = False
                                End If
                            Next
                            If wOkOn Then
                                oLay.Block(b).UseIt = 1
                            End If
                            NChkLayAsk = wGruppo

                            For w1 = 1 To oLay.EntsNr
                                oLay.Block(b).FisDDe(w1) = FisDDe(w1)  'BEng003a
                                oLay.Block(b).FisPos(w1) = FisPos(w1)   'BEng003a
                                oLay.Block(b).Rofs(w1) = Rofs(w1)       'BEng003a
                                oLay.Block(b).modo(w1) = modo(w1)       'BEng003a
                            Next
                        End If
                    Case 3
                        ' CASO 3 : NON RICHIEDE CORRESPONDENZA DI NEANCHE UNA ENTITY FISSATA
                        ne1 = (nr1 + nr2 + nr3) * 1000000 + nr1 * 10000 + nr2 * 100 + nr3
                        wOkD = False
                        ' On an equal score the DDv with fewer dimensions wins, and with equal
                        ' dimensions the larger SizeLOG wins.
                        If ne1 = wMax Then
                            If oDtb.DDv(pDDv).Dims.nrd < wNrd Then
                                wOkD = True
                            ElseIf oDtb.DDv(pDDv).Dims.nrd = wNrd And oDtb.DDv(pDDv).SizeLOG > tR Then
                                wOkD = True
                            End If
                        ElseIf wMax = 0 Or ne1 > wMax Then
                            wOkD = True
                        End If

                        If (Not wOkD) Then                                             'BEng003a
                            ' With nothing chosen yet and a score of 0, a DDv with positive
                            ' SizeLOG is still taken. So group 3 can pick a DDv that matches no
                            ' entity.
                            If wMax = 0 And ne1 = 0 And tR = 0 And oDtb.DDv(pDDv).SizeLOG > 0 Then  'BEng003a
                                wOkD = True
                            End If
                        End If
                        If wOkD Then
                            tR = CDbl(oDtb.DDv(pDDv).SizeLOG)
                            wMax = ne1
                            wNrd = oDtb.DDv(pDDv).Dims.nrd
                            oLay.Block(b).DDv = pDDv
                            oLay.Block(b).UseIt = 4

                            NChkLayAsk = wGruppo
                            For w1 = 1 To oLay.EntsNr
                                oLay.Block(b).FisDDe(w1) = FisDDe(w1)
                                oLay.Block(b).FisPos(w1) = FisPos(w1)
                                oLay.Block(b).Rofs(w1) = Rofs(w1)
                                oLay.Block(b).modo(w1) = modo(w1)
                            Next
                        End If
                End Select
            End If
        Next

    End Function
    ''' <summary>
    ''' Narrows the candidates to the single DDv that DDvBiggestByNam returns for the block name. A
    ''' result of 0 leaves DDvFirst and DDvLast at 0, so NChkLay skips the block. No RefTo or
    ''' TotalByLst filter is applied.
    ''' </summary>
    Public Sub NChkLayAskBigOk(ByRef b As Short, ByRef DDvFirst As Short, ByRef DDvLast As Short, ByRef DDvOk() As Boolean)
        DDvFirst = 0
        DDvLast = 0
        Dim pDDv As Short = 0
        pDDv = oDtb.DDvBiggestByNam(oLay.Block(b).nam)
        If pDDv > 0 Then
            'BEng003a
            DDvOk(pDDv) = True
            DDvFirst = pDDv
            DDvLast = pDDv
            'end-BEng003a
        End If

    End Sub
    ''' <summary>
    ''' Accepts every DDv whose nam equals the block name, then drops those failing NChkLayDDvRefTo
    ''' (for IsRefTo blocks) or NChkLayDDvTotBy (when TotalByLst is set). DDvFirst and DDvLast only
    ''' bound the accepted ones, so rejected or differently named DDv can lie inside the range, and
    ''' NChkLayAsk skips them through DDvOk.
    ''' </summary>
    Public Sub NChkLayAskDDvOk(ByRef b As Short, ByRef DDvFirst As Short, ByRef DDvLast As Short, ByRef DDvOk() As Boolean)
        DDvFirst = 0
        DDvLast = 0
        Dim pDDv As Short
        For pDDv = 1 To oDtb.DDvNr
            If oDtb.DDv(pDDv).nam = oLay.Block(b).nam Then
                DDvOk(pDDv) = True
                If oLay.Block(b).IsRefTo Then   'BEng003a
                    DDvOk(pDDv) = NChkLayDDvRefTo(b, pDDv)  'BEng003a
                End If  'BEng003a
                If Not String.IsNullOrEmpty(oLay.Block(b).TotalByLst) And DDvOk(pDDv) Then DDvOk(pDDv) = NChkLayDDvTotBy(b, pDDv) 'BEng003a
                If DDvOk(pDDv) Then
                    If DDvFirst = 0 Then DDvFirst = pDDv
                    DDvLast = pDDv
                End If
            End If
        Next pDDv    'end-BEng003a may be more than one DDv for same measure
    End Sub

    ''' <summary>
    ''' The first loop spans the DDv with the block name and notes in EntOc which SelEntDone entries
    ''' any of them reach. It counts a direct hit or a DDr whose idxm maps to the selected DDe. The
    ''' second loop rejects each DDv that does not reach every noted entry, then applies the RefTo
    ''' and TotalByLst filters.
    ''' </summary>
    Public Sub NChkLayAskSelOk(ByRef b As Short, ByRef DDvFirst As Short, ByRef DDvLast As Short, ByRef DDvOk() As Boolean)
        DDvFirst = 0
        DDvLast = 0
        Dim OkEnt As Boolean
        Dim w1 As Short
        Dim sx1 As Short
        Dim ns1 As Short
        Dim wFirst As Short = 0
        Dim wLast As Short = 0
        ' EntOc shares SelEntDone's upper bound and is used from index 1.
        Dim EntOc(UBound(SessionDTB.oSel.SelEntDone)) As Boolean
        Dim w0 As Short
        For w0 = 1 To oDtb.DDvNr
            If oDtb.DDv(w0).nam = oLay.Block(b).nam Then
                DDvOk(w0) = True
                If wFirst = 0 Then wFirst = w0
                wLast = w0
                For sx1 = 1 To oDtb.DDv(w0).Dims.nrd
                    For ns1 = 1 To UBound(SessionDTB.oSel.SelEntDone)
                        ' A direct match leaves the scan of selected entries for this dimension at
                        ' once, so later entries are not tested against that dimension.
                        If oDtb.DDv(w0).Dims.DDe(sx1) = SessionDTB.oSel.SelEntDone(ns1) Then
                            EntOc(ns1) = True
                            Exit For
                        End If
                        For w1 = 1 To oDtb.DDrNr
                            If oDtb.EntTbl(oDtb.DDr(w1).idxm) = SessionDTB.oSel.SelEntDone(ns1) And oDtb.DDr(w1).idxl = oDtb.DDv(w0).Dims.dmh(sx1) Then
                                EntOc(ns1) = True
                                Exit For
                            End If
                        Next
                        ' With a TotalByLst, an entry is cleared unless this dimension's dmh,
                        ' zero-padded to 7 digits, appears in the list. This runs for every entry
                        ' tested, so a later dimension can clear an entry that an earlier one set.
                        If Not String.IsNullOrEmpty(oLay.Block(b).TotalByLst) Then
                            If InStr(oLay.Block(b).TotalByLst, Format(oDtb.DDv(w0).Dims.dmh(sx1), "0000000")) = 0 Then
                                EntOc(ns1) = False
                            End If
                        End If
                    Next ns1
                Next    'selectedentities used in the block
            End If
        Next
        'now for each DDv (starting from the smaller one) 
        'I verify that each selectedentity used by the block is present in the DDv
        Dim w2 As Short
        For w2 = wFirst To wLast

            For ns1 = 1 To UBound(SessionDTB.oSel.SelEntDone)
                If EntOc(ns1) Then
                    OkEnt = False
                    ' A DDv keeps a noted entry when one of its dimensions is that DDe. It also
                    ' keeps it when a DDr links it, with the selected DDe on the idxm side and the
                    ' dimension's dmh as idxl, and the idxl entity has a session Instat above 0.
                    For sx1 = 1 To oDtb.DDv(w2).Dims.nrd    'DDv dims
                        If oDtb.DDv(w2).Dims.DDe(sx1) = SessionDTB.oSel.SelEntDone(ns1) Then
                            OkEnt = True : Exit For
                        End If
                    Next
                    If Not OkEnt Then
                        For sx1 = 1 To oDtb.DDv(w2).Dims.nrd    'DDv dims
                            For w1 = 1 To oDtb.DDrNr
                                If (oDtb.EntTbl(oDtb.DDr(w1).idxm) = SessionDTB.oSel.SelEntDone(ns1) AndAlso oDtb.DDr(w1).idxl = oDtb.DDv(w2).Dims.dmh(sx1)) Then
                                    If SessionDTB.oEnt(oDtb.EntTbl(oDtb.DDr(w1).idxl)).Instat > 0 Then  'BEng004
                                        OkEnt = True : Exit For
                                    End If  'BEng004
                                End If
                            Next

                        Next
                    End If
                    If Not OkEnt Then
                        DDvOk(w2) = False
                    End If
                End If
            Next  'selectedentities used in the block

            If (oLay.Block(b).IsRefTo And DDvOk(w2)) Then    'BEng003a
                DDvOk(w2) = NChkLayDDvRefTo(b, w2)
            End If  'BEng003a

            If Not String.IsNullOrEmpty(oLay.Block(b).TotalByLst) Then
                If DDvOk(w2) Then
                    DDvOk(w2) = NChkLayDDvTotBy(b, w2)
                End If
            End If

            ' DDvFirst and DDvLast can only come from DDv inside the name span wFirst..wLast that
            ' survived every filter.
            If DDvOk(w2) Then
                If DDvFirst = 0 Then
                    DDvFirst = w2
                End If
                If DDvLast < w2 Then
                    DDvLast = w2
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each ReferTo entity is matched to a layout entity with the same DDe, or failing that to one
    ''' linked to it by a DDr in either direction. The result adds 1 if any matched layout entity
    ''' has Grp 1 and 10 if any has Grp 2, giving 0, 1, 10 or 11. Grp 3 matches add nothing, and no
    ''' match leaves 0.
    ''' </summary>
    Public Function NChkLayDDvRefToQdr(ByRef b As Short, ByRef wDDv As Short) As Short
        NChkLayDDvRefToQdr = 0
        Dim idx As Integer
        Dim EntDDe As Short
        Dim ent As Short
        Dim tleg As Short
        Dim w2 As Short
        Dim EntQdr As Boolean
        Dim entRows As Boolean
        EntQdr = False
        entRows = False
        w2 = 0
        For Each UserSelection As BoardSharedStructures.UserSelection In oLay.Block(b).ReferTo
            idx = UserSelection.EntityIdx
            EntDDe = oDtb.EntTbl(idx)
            w2 = 0
            For ent = 1 To oLay.EntsNr
                If oLay.Ents(ent).DDe = EntDDe Then
                    w2 = ent : Exit For
                End If
            Next

            If w2 = 0 Then
                For ent = 1 To oLay.EntsNr
                    For tleg = 1 To oDtb.DDrNr
                        If oDtb.DDr(tleg).idxm = oLay.Ents(ent).idx And oDtb.DDr(tleg).idxl = idx Then
                            w2 = ent : Exit For
                        ElseIf oDtb.DDr(tleg).idxm = idx And oDtb.DDr(tleg).idxl = oLay.Ents(ent).idx Then
                            w2 = ent : Exit For
                        End If
                    Next
                Next
            End If


            If w2 > 0 Then
                If (oLay.Ents(w2).Grp = 1) Then
                    EntQdr = True
                ElseIf (oLay.Ents(w2).Grp = 2) Then
                    entRows = True
                End If
            End If
        Next
        Dim out As Short = 0
        If EntQdr Then out = 1
        If entRows Then out += 10
        NChkLayDDvRefToQdr = out
    End Function
    ''' <summary>
    ''' Checks whether entity index weidx is covered by block b's TotalByLst, either listed itself
    ''' or linked by a DDr with the list entry as idxm and weidx as idxl. It returns True with wtbyx
    ''' set to the covering list index on the first hit, and False with wtbyx 0 when nothing covers
    ''' it.
    ''' </summary>
    Public Function NChkLayDDvTotByThisEnt(ByRef b As Short, ByRef weidx As Integer, ByRef wtbyx As Integer) As Boolean
        wtbyx = 0
        NChkLayDDvTotByThisEnt = True
        Dim i2 As Short
        Dim tleg As Short
        Dim tfe As String
        Dim idx As Integer
        tfe = oLay.Block(b).TotalByLst
        ' Len of Nothing is 0, so a missing list, like one shorter than 7 characters, returns True
        ' with wtbyx 0.
        Dim nTot As Short = Len(tfe) \ 7
        If nTot = 0 Then Exit Function
        Dim tfind As Boolean = False
        For i2 = 1 To nTot
            idx = CInt(Mid(tfe, (i2 - 1) * 7 + 1, 7))
            If (weidx = idx) Then
                tfind = True
            End If
            If Not tfind Then
                'tested by parent(s)
                For tleg = 1 To oDtb.DDrNr
                    If (oDtb.DDr(tleg).idxm = idx And oDtb.DDr(tleg).idxl = weidx) Then
                        tfind = True
                        Exit For
                    End If
                Next
            End If
            If tfind Then
                wtbyx = idx
                Exit For
            End If
        Next
        NChkLayDDvTotByThisEnt = tfind

    End Function

    ''' <summary>
    ''' Returns False when any nonzero entry of block b's TotalByLst has a DDe that is neither a
    ''' dimension of DDv wDDv nor reachable through a DDr, with the entry DDe on the idxm side and
    ''' the dimension's dmh as idxl. An empty list gives True. The On Error handler sends any
    ''' runtime error to the next entry, so a failing entry neither passes nor fails the DDv.
    ''' </summary>
    Public Function NChkLayDDvTotBy(ByRef b As Short, ByRef wDDv As Short) As Boolean
        'BEng003a new
        'RETURNS TRUE IF CAN RETURN FILE
        Dim TotByDDe() As Short
        NChkLayDDvTotBy = True 'BEng003a 'init default
        Dim i2 As Short
        Dim wOkEntX As Boolean
        Dim tfe As String
        Dim t0 As Integer
        tfe = oLay.Block(b).TotalByLst
        Dim nTot As Short = Len(tfe) \ 7
        If nTot = 0 Then Exit Function
        For i2 = 1 To nTot
            ' Reallocated each pass and only its current element is read, so it holds just the
            ' entry being checked.
            ReDim TotByDDe(i2)
            t0 = CInt(Mid(tfe, (i2 - 1) * 7 + 1, 7))  ' layentity idx
            On Error GoTo L0
            'oDtb.EntTbl(0) is for not selected DDe on THIS dtb
            If t0 > 0 Then  'ritorna se l'idx = 0: entità non visualizzata in questo dtb
                ' OK DDvFisica
                TotByDDe(i2) = oDtb.EntTbl(t0)
                wOkEntX = False
                For pt1 = 1 To oDtb.DDv(wDDv).Dims.nrd
                    If oDtb.DDv(wDDv).Dims.DDe(pt1) = TotByDDe(i2) Then
                        wOkEntX = True
                        Exit For
                    End If
                Next
                If Not wOkEntX Then
                    For pt1 = 1 To oDtb.DDv(wDDv).Dims.nrd
                        For pt2 = 1 To oDtb.DDrNr
                            If oDtb.EntTbl(oDtb.DDr(pt2).idxm) = TotByDDe(i2) And oDtb.DDr(pt2).idxl = oDtb.DDv(wDDv).Dims.dmh(pt1) Then
                                wOkEntX = True : Exit For
                            End If
                        Next
                    Next
                End If
                ' A covered entry jumps to the next one. The result is never set back to True, so
                ' one uncovered entry decides.
                If wOkEntX Then GoTo L2
                NChkLayDDvTotBy = False
            End If
            GoTo L2
L0:
            Resume L2
L2:
        Next
    End Function
    ''' <summary>
    ''' Returns True only when every ReferTo entity of block b has a DDe that is a dimension of DDv
    ''' wDDv, or is linked by a DDr with the ReferTo DDe as idxm and the dimension's dmh as idxl.
    ''' With no ReferTo entries it stays True.
    ''' </summary>
    Public Function NChkLayDDvRefTo(ByRef b As Short, ByRef wDDv As Short) As Boolean
        'BEng003a new
        'RETURNS TRUE IF CAN RETURN FILE
        NChkLayDDvRefTo = True 'BEng003a 'init default

        Dim t1, t2 As Short
        Dim wOkEntX As Boolean
        Dim RefToDDe As Short
        For Each UserSelection As BoardSharedStructures.UserSelection In oLay.Block(b).ReferTo
            RefToDDe = oDtb.EntTbl(UserSelection.EntityIdx)
            wOkEntX = False
            ' OK DDv standard
            For t1 = 1 To oDtb.DDv(wDDv).Dims.nrd
                If oDtb.DDv(wDDv).Dims.DDe(t1) = RefToDDe Then
                    wOkEntX = True
                    Exit For
                End If
            Next
            If Not wOkEntX Then
                ' OK DDv rehashed on how refTO works in denorm functions
                For t1 = 1 To oDtb.DDv(wDDv).Dims.nrd
                    For t2 = 1 To oDtb.DDrNr
                        If oDtb.EntTbl(oDtb.DDr(t2).idxm) = RefToDDe And oDtb.DDr(t2).idxl = oDtb.DDv(wDDv).Dims.dmh(t1) Then
                            wOkEntX = True : Exit For
                        End If
                    Next
                Next
            End If
            If Not wOkEntX Then
                NChkLayDDvRefTo = False
            End If
        Next
    End Function

    ''' <summary>
    ''' For each mapped block, rebuilds TotalByDDe and TotalBy from TotalByLst. A list index equal
    ''' to a layout entity's idx records that entity's DDe at its position. At selected positions
    ''' the block also switches to total-by mode, with modo 6 and UseIt 4. Rofs is 0 for a Grp 3
    ''' exact match, or the DDr offs when the layout entity is idxl and the list index is idxm.
    ''' </summary>
    Public Sub NChkLayTotalBy()
        Dim i As Short
        Dim j As Short
        Dim block As Short
        Dim t As Short
        Dim t2 As Short
        Dim x3 As Integer
        Dim wtb As String
        Dim wll As Short
        For block = 1 To oLay.BlockNr
            If oLay.Block(block).DDv > 0 Then
                For t2 = 1 To 32
                    oLay.Block(block).TotalByDDe(t2) = 0
                Next
                oLay.Block(block).TotalBy = False
                wtb = oLay.Block(block).TotalByLst
                wll = Len(wtb) \ 7
                If wll > 0 Then
                    For i = 1 To wll
                        x3 = CInt(Mid(wtb, (i - 1) * 7 + 1, 7))
                        For t = 1 To oLay.EntsNr
                            If oLay.Ents(t).idx = x3 Then
                                oLay.Block(block).TotalByDDe(t) = oDtb.EntTbl(x3)
                                oLay.Block(block).TotalBy = True
                            End If
                            ' With EntsDwnNr 2 and EntsAcrNr 3, positions 2 and 5 onward qualify,
                            ' plus position 1 when JOBcnj is positive. Positions 3 and 4 get only
                            ' the TotalByDDe record above.
                            If t = oLay.EntsDwnNr Or t >= oLay.EntsDwnNr + oLay.EntsAcrNr Or (SessionDTB.oJob.JOBcnj > 0 And t <= oLay.EntsDwnNr) Then
                                If oLay.Ents(t).idx = x3 Then
                                    If oLay.Ents(t).Grp = 3 Then
                                        oLay.Block(block).TotalByDDe(t) = oDtb.EntTbl(x3)
                                        oLay.Block(block).Rofs(t) = 0
                                        oLay.Block(block).modo(t) = 6
                                        oLay.Block(block).TotalBy = True
                                        oLay.Block(block).UseIt = 4
                                    End If
                                Else

                                    For j = 1 To oDtb.DDrNr
                                        If (oLay.Ents(t).idx = oDtb.DDr(j).idxl And x3 = oDtb.DDr(j).idxm) Then
                                            oLay.Block(block).TotalByDDe(t) = oDtb.EntTbl(x3)
                                            oLay.Block(block).Rofs(t) = oDtb.DDr(j).offs
                                            oLay.Block(block).modo(t) = 6
                                            oLay.Block(block).TotalBy = True
                                            oLay.Block(block).UseIt = 4
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    Next
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Decides whether block b can take data entry on physical data. It is False without AllowEntry
    ''' and True at UseIt 1. For UseIt 2 or 4 every dimension DDe of its DDv must be accounted for,
    ''' and the first uncovered one leaves through Exit Function, which returns the Boolean default
    ''' False. Other UseIt values reach the final True, and any exception gives False.
    ''' </summary>
    Public Function NChkLayDataEntryBlockIsPhisical(b As Integer) As Boolean

        Try
            If Not oLay.Block(b).AllowEntry Then
                Return False
            End If

            If oLay.Block(b).UseIt = 1 Then
                Return True
            Else


                If (oLay.Block(b).AllowEntry AndAlso (oLay.Block(b).UseIt = 2 Or oLay.Block(b).UseIt = 4)) Then
                    Dim DDv As Integer = oLay.Block(b).DDv
                    ' A UseIt 2 or 4 block without a DDv returns False through Exit Function.
                    If DDv = 0 Then
                        Exit Function
                    End If
                    ' A dimension is covered by a layout entity with that DDe unless the entity is
                    ' Grp 3 without a CurIdx. It is also covered by a session entity with Instat 1
                    ' and a DDeSingIdx, or by being the block's AcrDDe.
                    For pc As Short = 1 To oDtb.DDv(DDv).Dims.nrd
                        Dim pDDe As Short = oDtb.DDv(DDv).Dims.DDe(pc)
                        Dim DDeOk As Boolean = False

                        For a As Short = 1 To oLay.EntsNr
                            If oLay.Ents(a).DDe = pDDe Then
                                If oLay.Ents(a).Grp = 3 Then
                                    If oLay.Ents(a).CurIdx > 0 Then
                                        DDeOk = True : Exit For
                                    Else
                                        Continue For
                                    End If
                                Else
                                    DDeOk = True : Exit For
                                End If
                            End If
                        Next
                        If Not DDeOk Then
                            If SessionDTB.oEnt(pDDe).Instat = 1 AndAlso SessionDTB.DDeSingIdx(pDDe) > 0 Then
                                DDeOk = True
                            End If
                        End If
                        If Not DDeOk Then
                            If pDDe = oLay.Block(b).AcrDDe Then
                                DDeOk = True
                            End If
                        End If

                        ' Only UseIt 4 blocks may also cover a dimension through a DDr whose idxl
                        ' maps to a usable layout entity's DDe and whose idxm maps to the
                        ' dimension's DDe.
                        If Not DDeOk AndAlso oLay.Block(b).UseIt = 4 Then
                            'verifica se esiste refOf con un dato appartenente al blocco e la conferma quindi
                            'che l'entità corrisponde ad un dato da inserire
                            For a As Short = 1 To oLay.EntsNr
                                If oLay.Ents(a).Grp = 3 AndAlso oLay.Ents(a).CurIdx = 0 Then
                                    Continue For
                                End If
                                For Each DDr In oDtb.DDr
                                    If ((oDtb.EntTbl(DDr.idxl) = oLay.Ents(a).DDe AndAlso oDtb.EntTbl(DDr.idxm) = pDDe)) Then
                                        DDeOk = True
                                        Exit For
                                    End If
                                Next

                            Next
                        End If

                        If Not DDeOk Then
                            Exit Function
                        End If

                    Next

                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Sets QDRdifferentTrees, QDRsameTreeDownAndAcross and QDRdirtyTree for block b, all cleared
    ''' first and computed only with two or more down entities and a DDv. QDRdirtyTree can be True
    ''' only when adjacent down entities differ in Tree. The first down entity that meets a
    ''' candidate DDe, on the same DDe or a shared nonzero Tree, must also be the last down entity.
    ''' </summary>
    Public Sub NChkLayQDRdirtyTree(b As Integer)
        Dim DDv As Integer
        Dim end1 As Short
        Dim ea1 As Short
        Dim ea2 As Short
        Dim tree1 As Short
        Dim tree1r As Short
        Dim tree2 As Short
        Dim wTotBy As Boolean
        Dim wTotByDDe() As Short
        Dim t As Short
        Dim i As Integer
        Dim nTot As Short
        Try
            oLay.Block(b).QDRdirtyTree = False
            oLay.Block(b).QDRdifferentTrees = False
            oLay.Block(b).QDRsameTreeDownAndAcross = False
            If oLay.EntsDwnNr < 2 Then
                'il calcolo sulla candidatura per questa condizione lo fa prima NChkLayTwinQDRcandidate
                Exit Sub
            End If
            DDv = oLay.Block(b).DDv
            If DDv = 0 Then Exit Sub
            tree1 = -1
            ' Each down entity is compared with the one before it: Trees 4, 4, 0 give True, and
            ' Trees 4, 4 give False.
            For ea1 = 1 To oLay.EntsDwnNr
                end1 = oLay.Ents(ea1).DDe
                tree1r = oDtb.DDe(end1).Tree
                If tree1 <> -1 AndAlso tree1 <> tree1r Then
                    oLay.Block(b).QDRdifferentTrees = True
                End If
                tree1 = tree1r
            Next

            Dim wsamt As Boolean = False
            ' True when any down entity's Tree equals any across entity's Tree; equal Trees of 0
            ' also count.
            For ea1 = 1 To oLay.EntsDwnNr
                end1 = oLay.Ents(ea1).DDe
                tree1 = oDtb.DDe(end1).Tree
                For ea2 = oLay.EntsDwnNr + 1 To oLay.EntsDwnNr + oLay.EntsAcrNr
                    end1 = oLay.Ents(ea2).DDe
                    tree2 = oDtb.DDe(end1).Tree
                    If (tree1 = tree2) Then
                        wsamt = True
                        Exit For
                    End If
                Next
                If wsamt Then
                    Exit For
                End If
            Next
            oLay.Block(b).QDRsameTreeDownAndAcross = wsamt
            ' With all down entities in one Tree, QDRdirtyTree stays False.
            If Not oLay.Block(b).QDRdifferentTrees Then
                Exit Sub
            End If
            wTotBy = (Not String.IsNullOrEmpty(oLay.Block(b).TotalByLst))
            If wTotBy Then
                ' Indexed 1..count, so entries with list index 0 keep DDe 0.
                ReDim wTotByDDe(Len(oLay.Block(b).TotalByLst) \ 7)
                'change here has to be applied also to serverside
                nTot = Len(oLay.Block(b).TotalByLst) \ 7
                For t = 1 To nTot
                    i = CInt(Mid(oLay.Block(b).TotalByLst, (t - 1) * 7 + 1, 7))
                    If i > 0 Then
                        wTotByDDe(t) = oDtb.EntTbl(i)
                    End If
                Next
            Else
                ' Without a TotalByLst the candidates are the DDv dimensions, nrd of them.
                nTot = oDtb.DDv(DDv).Dims.nrd
            End If

            'now to verify if for each possible pair of entities present in the dims down and across,
            'those entities have the same tree and no total-by is active.
            'the search will quit at the first situation falling in twin-qdr condition
            'lately, the user is asked in case most previous condition was valid and the totalBy parameters is empty.

            For ea1 = 1 To oLay.EntsDwnNr
                end1 = oLay.Ents(ea1).DDe
                tree1 = oDtb.DDe(end1).Tree
                For t = 1 To nTot
                    If wTotBy Then
                        ea2 = wTotByDDe(t)
                    Else
                        ea2 = oDtb.DDv(DDv).Dims.DDe(t)
                    End If
                    tree2 = oDtb.DDe(ea2).Tree
                    ' Example: down DDe 2 (Tree 0) and DDe 8 (Tree 5), against dimensions DDe 3
                    ' and DDe 9 in Tree 5. DDe 2 meets nothing, while DDe 8 shares Tree 5 and is
                    ' the last down entity, so QDRdirtyTree becomes True. Had DDe 2 met a
                    ' candidate first, the result would be False.
                    If end1 = ea2 Or (tree1 <> 0 And tree1 = tree2) Then
                        'optional ratify: end1=ea2 because dims with different DDe may have
                        'the sameTree(like sector,areatot,companygroup), but in that case
                        'adding sector to the dataview making areatot and companygroup not addresable at first
                        'gives the warning "the value x is not unique......"

                        If ea1 = oLay.EntsDwnNr Then
                            oLay.Block(b).QDRdirtyTree = True
                            Exit Sub 'the first problematic entity is across, so I can quit and ask this club the qdr-stresed-tree question
                        End If
                        oLay.Block(b).QDRdirtyTree = False
                        Exit Sub

                    End If
                Next
            Next
            ' Reached when no down entity met any candidate DDe.
            oLay.Block(b).QDRdirtyTree = False
        Catch ex As Exception
            oLay.Block(b).QDRdirtyTree = False
        End Try

    End Sub
End Class
