' Builds the layout position of every item of the active layout block, one block of the NEB array
' per physical position, and also fills the join offsets held in NEJ, NEJ_Ten, NEDj and NEDj_Ten.
' NEBList picks the layout entity and mode for a physical position. It tries row and column
' entities first, then several header fallbacks, and passes everything to NEBList0. NEBList0
' applies reference and total-by overrides and derives the join multiplier Jdmk. It then
' dispatches by mode to the NEBList1, 2, 4, 6 and 7 fillers or to SelectModule routines, all
' writing into the NEB block that starts at NEBini(FisPos). NEBListPY then moves the positions
' already in NEB to earlier-period slots, either by a fixed offset or by code lookup through
' GetPeriodDelta and its variants. Several steps reset and fill the QdrDwn/QdrAcr arrays and
' switch entity session indexes to idx.
#Region "Imports"

Imports BEng.RGA_01
Imports BEng.Elaborazione
Imports BoardSharedStructures

#End Region

''' <summary>
''' Public module so that NEBtype is reachable as Lay_Rga3.NEBtype; the module has no fields of its
''' own.
''' </summary>
Public Module Lay_Rga3

#Region "Types"

    ''' <summary>
    ''' Holds one set of position and join arrays. The NEBList routines read layout and database
    ''' state from the oStm argument and write their results into these arrays and into oStm's
    ''' layout properties.
    ''' </summary>
    Public NotInheritable Class NEBtype
        ''' <summary>
        ''' Bounds are 0 to 32. The fillers index it by FisPos, while NEBListPY indexes it by the
        ''' view's dimension count nrd, or by 1 in ten mode. An item with index k of block p lives
        ''' at NEB(NEBini(p) + k).
        ''' </summary>
        Public NEBini(32) As Integer                 'indice iniziale per il blocco di una specifica Entita'
        ''' <summary>
        ''' NEBListPY walks the slots from NEBini + 1 up to this value for the block it shifts.
        ''' </summary>
        Public NEBend(32) As Integer                 'indice finale per il blocco di una specifica Entita'
        ''' <summary>
        ''' Cells accumulate with +=: row fillers add a position as is and column fillers add it
        ''' divided by 100000, so row position 3 plus column position 2 gives 3.00002. NEBList7all
        ''' writes -1, and cells left at 0 are skipped by the period shift.
        ''' </summary>
        Public NEB() As Double                    'array delle posizioni sul layout
        ''' <summary>
        ''' Receives Jdmk * (idx - 1) for an item with index idx; NEBList1, NEBList2 and the 6log
        ''' fillers add or assign per related item, the other fillers assign.
        ''' </summary>
        Public NEJ() As Decimal                     'array dei valori dei join :  indicione: idx della riga della tabella, NEB(NEBini+Idx-1)
        ''' <summary>
        ''' Ten-mode form written by NEBList1 when the job has JOBcnjTenMode set; the value there is
        ''' Jdmk * idx, one Jdmk more than the NEJ form for the same item.
        ''' </summary>
        Public NEJ_Ten() As UInt64 'array dei valori dei join :  indicione: idx della riga della tabella, NEB(NEBini+Idx)
        Public Sidx() As Integer
        ''' <summary>
        ''' Indexed by oLay.NEDjIni(EntsPos) plus the row item index, so it is laid out per layout
        ''' entity rather than per physical block like NEJ.
        ''' </summary>
        Public NEDj() As Decimal                     'array dei valori dei join :  indicione: idx della riga della tabella, NEB(NEBini+Idx-1) - VIS DIFFERENT!!!!!!!!!!!!!!!!!!
        ''' <summary>
        ''' One array per map j from 0 to oDtb.MAPSnr0, each indexed through
        ''' NEDjIni_Ten(j)(EntsPos); only NEBList1 fills it, in ten mode and ROWmode 3.
        ''' </summary>
        Public NEDj_Ten()() As UInt64

        ''' <summary>
        ''' Finds the layout entities that show physical position FisPos in the active block and
        ''' calls NEBList0 for each one. Every row or column entity (Grp 1 or 2, not XParent) mapped
        ''' to FisPos gets its own call. Only when none exists are the header fallbacks tried in
        ''' order, each stopping at its first match and ending with a bare mode 3 call. AcrAdded is
        ''' ByRef, so the first-column flag carries over between calls for different positions.
        ''' </summary>
        Public Sub NEBList(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef FisPos As Short, ByRef SetNEJ As Boolean, ByRef AcrAdded As Boolean)
            Dim oLay As TYPES_Layout.LayoutType = oStm.oLay
            Dim oDtb As oDtbType = oStm.oDtb

            Dim iEnt, x As Short

            ' DDv index of the active block; the fallbacks use it to resolve which DDe sits at
            ' FisPos when no row or column entity matches.
            Dim DDvw As Short = oLay.Block(oLay.LayProps.blk).DDv

            Dim iDDe As Short
            Dim iDDv As Short
            Dim Grp, vDDe, wPos, TotalByDDe As Short
            Dim Rofs As Short
            Dim modo As Short
            Dim Lst1, LstFin As Integer
            Dim Xper As Decimal
            Dim Acr1 As Short
            Dim Meno As Integer
            Dim Found As Boolean
            Dim Punta As Integer
            Dim xwr As Short


            '''''''''''FISICI

            For iEnt = 1 To oLay.EntsNr

                ' Header entities (Grp 3) and XParent entities are left to the fallbacks. The loop
                ' does not exit on a match, so a position shown by both a row and a column entity
                ' is filled by two NEBList0 calls.
                If oLay.Block(oLay.LayProps.blk).FisPos(iEnt) = FisPos And oLay.Ents(iEnt).Grp < 3 _
                    AndAlso Not oLay.Ents(iEnt).XParent Then

                    'fisico prioritario giusto (o Acr non valido)
                    iDDe = oLay.Block(oLay.LayProps.blk).FisDDe(iEnt)
                    Grp = oLay.Ents(iEnt).Grp             ' 1=FISrig, 2=FIScol, 3=FISDDeT-oltre1rig
                    vDDe = oLay.Ents(iEnt).DDe             'fis o XPar
                    wPos = iEnt
                    TotalByDDe = oLay.Block(oLay.LayProps.blk).TotalByDDe(iEnt)
                    Rofs = oLay.Block(oLay.LayProps.blk).Rofs(iEnt)
                    modo = oLay.Block(oLay.LayProps.blk).modo(iEnt)
                    Lst1 = oLay.Ents(iEnt).LstIni
                    LstFin = oLay.Ents(iEnt).LstEnd
                    Xper = oLay.Ents(iEnt).Xper
                    ' Meno seeds the fillers' position counter: with Xper 1 the first item gets
                    ' counter 1, otherwise counter 0. For example Xper 1 and Acr1 1 give a first
                    ' position of 1 * 1 + 1 = 2, while Xper 0.5 and Acr1 1 give 0 * 0.5 + 1 = 1.
                    If Xper = 1 Then Meno = 0 Else Meno = -1
                    ' Only the first column entity met gets the block's Bini as its base. AcrAdded
                    ' then stays True for the caller, so later column entities and all rows start
                    ' from 1.
                    If Grp = 2 And Not AcrAdded Then  'prima colonna
                        Acr1 = oLay.Block(oLay.LayProps.blk).Bini    'colonna numero 2
                        AcrAdded = True
                    Else
                        Acr1 = 1               ' prima riga
                    End If

                    ' For a row entity in a block with QDRdirtyTree set, the base moves down by
                    ' EntsDwnNr - 1; for example EntsDwnNr 3 turns Acr1 1 into 3.
                    If Grp = 1 And oLay.Block(oLay.LayProps.blk).QDRdirtyTree Then
                        Acr1 += oLay.EntsDwnNr - 1
                    End If


                    ' Found is never reset, so a single match in this loop suppresses every
                    ' fallback below.
                    Found = True
                    NEBList0(oStm, FisPos, iDDe, DDvw, modo, vDDe, Grp, wPos, Punta, Rofs, TotalByDDe, _
                             Lst1, LstFin, Xper, Acr1, Meno, xwr)


                End If
            Next


            '''''''''''XPAR
            If Not Found Then

                ' First fallback: the DDe at FisPos appears only as a header entity. Since nothing
                ' matched above, TotalByDDe, Lst1, LstFin, Xper, Acr1, Meno and xwr still hold
                ' their default zeros when they are passed on.
                If Not Found Then
                    ' The next two fallbacks match entities whose DDe equals this value.
                    iDDe = oDtb.DDv(DDvw).Dims.DDe(FisPos)
                    For iEnt = 1 To oLay.EntsNr
                        If oLay.Ents(iEnt).DDe = iDDe And oLay.Ents(iEnt).Grp = 3 Then
                            ' se un DDe viene visualizzato SOLO come testaTable, modo3  
                            ' se al Layout esiste una ENT puramente Testata, per questa linea
                            If oLay.Block(oLay.LayProps.blk).TotalByDDe(iEnt) = 0 Or oLay.Ents(iEnt).CurIdx = 0 Then
                                Grp = 3
                                vDDe = oLay.Ents(iEnt).DDe             'fis o XPar
                                wPos = iEnt
                                Rofs = 0
                                modo = 3 'sempre modo3
                                Punta = oLay.Ents(iEnt).CurIdx
                                Found = True
                                NEBList0(oStm, FisPos, iDDe, DDvw, modo, vDDe, Grp, wPos, Punta, Rofs, TotalByDDe, _
                                         Lst1, LstFin, Xper, Acr1, Meno, xwr)
                                Exit For
                            End If
                        End If
                    Next
                End If

                ' Second fallback: a non-XParent header entity of the same DDe that has both a
                ' current index and a total-by DDe. It keeps its own block mode, Rofs and list
                ' bounds instead of forcing mode 3.
                If Not Found Then
                    If Not Found Then
                        For iEnt = 1 To oLay.EntsNr
                            If oLay.Ents(iEnt).DDe = iDDe And oLay.Ents(iEnt).Grp = 3 And (Not oLay.Ents(iEnt).XParent) _
                                  And oLay.Ents(iEnt).CurIdx > 0 Then

                                If oLay.Block(oLay.LayProps.blk).TotalByDDe(iEnt) > 0 Then

                                    iDDe = oDtb.DDv(DDvw).Dims.DDe(FisPos)
                                    Grp = 3 '  sul layout NON compare come XPar, ma come FISICO(Grp=3)
                                    vDDe = oLay.Ents(iEnt).DDe   'fis,xpar,TabCnjgRit
                                    wPos = iEnt              ' riga da utilizzare per XPance comuni e Notificationi
                                    TotalByDDe = oLay.Block(oLay.LayProps.blk).TotalByDDe(iEnt)
                                    Rofs = oLay.Block(oLay.LayProps.blk).Rofs(iEnt)
                                    modo = oLay.Block(oLay.LayProps.blk).modo(iEnt)
                                    Lst1 = oLay.Ents(iEnt).LstIni
                                    LstFin = oLay.Ents(iEnt).LstEnd
                                    Punta = oLay.Ents(iEnt).CurIdx

                                    Found = True
                                    NEBList0(oStm, FisPos, iDDe, DDvw, modo, vDDe, Grp, wPos, Punta, Rofs, TotalByDDe, _
                                             Lst1, LstFin, Xper, Acr1, Meno, xwr)

                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    ' Third fallback: any non-XParent header with a total-by DDe and a current
                    ' index whose DDe lies in the same tree as iDDe, provided a DDr relation links
                    ' iDDe to that total-by DDe.
                    If Not Found Then
                        If Not Found Then
                            For iEnt = 1 To oLay.EntsNr
                                If oLay.Ents(iEnt).Grp = 3 And (Not oLay.Ents(iEnt).XParent) _
                                    And oLay.Block(oLay.LayProps.blk).TotalByDDe(iEnt) > 0 _
                                    And oLay.Ents(iEnt).CurIdx > 0 Then


                                    iDDe = oDtb.DDv(DDvw).Dims.DDe(FisPos)
                                    ' vDDe is overwritten for every candidate, including ones
                                    ' rejected below, so after this loop it holds the DDe of the
                                    ' last candidate examined.
                                    vDDe = oLay.Ents(iEnt).DDe   'fis,xpar,TabCnjgRit
                                    ' Candidates from other trees are skipped before TotalByDDe
                                    ' and Rofs are touched; same-tree candidates overwrite both
                                    ' even if they are rejected afterwards.
                                    If oDtb.DDe(iDDe).Tree = oDtb.DDe(vDDe).Tree Then

                                        Grp = 3 '  sul layout NON compare come XPar, ma come FISICO(Grp=3)
                                        TotalByDDe = oLay.Block(oLay.LayProps.blk).TotalByDDe(iEnt)
                                        Rofs = oLay.Block(oLay.LayProps.blk).Rofs(iEnt)
                                        xwr = 0
                                        ' Looks for the relation whose left side is iDDe and whose
                                        ' other side is the total-by DDe. Its offs becomes xwr,
                                        ' which NEBList0 receives as RofsTby and which, for
                                        ' headers in mode 6, selects SelNEBList6log over
                                        ' SelNEBList6fis. With no relation, xwr stays 0 and the
                                        ' candidate is skipped.
                                        For i = 1 To oDtb.DDrNr
                                            If oDtb.DDe(iDDe).idx = oDtb.DDr(i).idxl And _
                                            oDtb.DDe(TotalByDDe).idx = oDtb.DDr(i).idxm Then
                                                xwr = oDtb.DDr(i).offs
                                                Exit For
                                            End If
                                        Next
                                        If xwr > 0 Then

                                            modo = oLay.Block(oLay.LayProps.blk).modo(iEnt)
                                            Lst1 = oLay.Ents(iEnt).LstIni
                                            LstFin = oLay.Ents(iEnt).LstEnd
                                            Punta = oLay.Ents(iEnt).CurIdx

                                            Found = True
                                            wPos = iEnt
                                            NEBList0(oStm, FisPos, iDDe, DDvw, modo, vDDe, Grp, wPos, Punta, Rofs, TotalByDDe, _
                                                     Lst1, LstFin, Xper, Acr1, Meno, xwr)
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        If Not Found Then


                            ' Last resort: mode 3 with no entity (wPos 0) and no current index, so
                            ' SelNEBList3 is asked for the DDe at FisPos with punta 0. Because
                            ' TotalByDDe is 0, a block with TotalBy set becomes mode 7 inside
                            ' NEBList0. vDDe is whatever the loops above last stored.
                            If Not Found Then
                                iDDe = oDtb.DDv(DDvw).Dims.DDe(FisPos)
                                Grp = 3
                                wPos = 0
                                Rofs = 0
                                TotalByDDe = 0
                                modo = 3
                                Punta = 0
                                Found = True
                                NEBList0(oStm, FisPos, iDDe, DDvw, modo, vDDe, Grp, wPos, Punta, Rofs, TotalByDDe, _
                                         Lst1, LstFin, Xper, Acr1, Meno, xwr)

                            End If

                        End If

                    End If

                End If

            End If

        End Sub

        ''' <summary>
        ''' Chooses how to shift the filled NEB block of view wDDv to an earlier period. It uses the
        ''' calendar-aware NEBListPY_Special when the block has a same-period calendar DDe and
        ''' either a previous-year flag or BlockFunction 2, and NEBListPY_Classic otherwise.
        ''' </summary>
        Public Sub NEBListPY(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wDDv As Short)

            Dim oBlk = oStm.oLay.Block(oStm.oLay.LayProps.blk)

            If oBlk.CalendarSamePeriodDDe <> 0 Then
                If (oBlk.pyear <> 0 OrElse oBlk.BlockFunction = 2) Then
                    NEBListPY_Special(oStm, wDDv, oBlk)
                    Exit Sub
                End If
            End If

            NEBListPY_Classic(oStm, wDDv)
        End Sub

        ''' <summary>
        ''' Moves every nonzero NEB position of the block to the slot of the matching item in the
        ''' earlier period, using code lookup through the calendar DDe. Positions whose delta is not
        ''' negative, or would land before index 1, are dropped, and every slot not written is zero
        ''' after the copy-back. If the time DDe is not the calendar and no DDr relation links them,
        ''' it returns with NEB untouched.
        ''' </summary>
        Public Sub NEBListPY_Special(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wDDv As Short, ByVal oBlk As TYPES_Layout.BLOCKtype)

            oStm.oLay.LayProps.SubStrada = 0
            Dim offs = oStm.oLay.Block(oStm.oLay.LayProps.blk).offset

            Dim Lini, Lfin, pp, Fidx As Integer
            Dim nrdDDe, DDeTime, Calendar, ii As Short
            Dim addToOffs As Short = 0

            ' addToOffs counts the years to go back and is passed to the delta functions as wPY: 1
            ' for a previous-year block, plus 1 for BlockFunction 2, so 2 when both hold.
            If oBlk.pyear <> 0 Then addToOffs = 1
            If oBlk.BlockFunction = 2 Then addToOffs += 1
            ' SubStrada is cleared above and set to 1 only for BlockFunction 3; nothing in this
            ' class reads it.
            If oBlk.BlockFunction = 3 Then oStm.oLay.LayProps.SubStrada = 1


            nrdDDe = oStm.oDtb.DDv(wDDv).Dims.nrd

            ' Selects the block to shift: the one numbered by the view's dimension count, or block
            ' 1 when the view is in ten mode.
            If oStm.oDtb.DDv(wDDv).tenMode = 0 Then
                Lini = NEBini(nrdDDe) ' + Offs
                Lfin = NEBend(nrdDDe)
            Else
                Lini = NEBini(1) ' + Offs
                Lfin = NEBend(1)
            End If

            ' Scratch array indexed like NEB up to Lfin. It starts all zero, so any slot the loops
            ' below do not write becomes zero in NEB.
            Dim Spos(Lfin) As Double

            DDeTime = oStm.oDtb.DDv(wDDv).time
            Calendar = oStm.oLay.Block(oStm.oLay.LayProps.blk).CalendarSamePeriodDDe

            Dim weareAtSameTime As Boolean
            Dim weareAtSameTimeSpecial As Boolean
            Dim eidxKey11 As TYPES_DB.ENTindexEnum
            Dim weidx As Integer
            Dim offsRef As Short = 0
            Dim eidxKeyRef As TYPES_DB.ENTindexEnum

            ' Three cases pick the delta function: the time DDe is itself the calendar, the
            ' special daily case tested below, or any other calendar reached through a DDr
            ' relation.
            If DDeTime = Calendar Then
                weareAtSameTime = True
                weareAtSameTimeSpecial = False
            Else
                weareAtSameTime = False
                'time day, calendar from monday to sunday
                If DDeTime = 7 AndAlso oStm.oDtb.DDe(Calendar).nrPyear >= 50 AndAlso _
                       oStm.oDtb.DDe(Calendar).nrPyear <= 56 Then
                    weareAtSameTimeSpecial = True
                Else
                    weareAtSameTimeSpecial = False
                End If
            End If


            eidxKey11 = TYPES_DB.ENTindexEnum.idx
            ' The time entity's code dictionary must be loaded before the delta functions look
            ' codes up; BLoadCodeDic runs only when the dictionary is empty.
            If oStm.oDtb.ENT(DDeTime).XCDR.dicCX_Count = 0 Then oStm.oDtb.ENT(DDeTime).BLoadCodeDic(oStm)
            ' Switches the time entity's session index to idx for the lookups and keeps the
            ' previous index in eidxKey11 so it can be restored on both exit paths. eidxKey11
            ' equal to idx means there is nothing to restore.
            If oStm.SessionDTB.oEnt(DDeTime).Index <> TYPES_DB.ENTindexEnum.idx Then
                eidxKey11 = oStm.SessionDTB.oEnt(DDeTime).Index
                oStm.SessionDTB.oEnt(DDeTime).Index = TYPES_DB.ENTindexEnum.idx
            End If


            eidxKeyRef = TYPES_DB.ENTindexEnum.idx

            ' The calendar entity gets the same load-and-switch treatment only when it is a
            ' different DDe from the time entity.
            If Not weareAtSameTime Then
                If oStm.oDtb.ENT(Calendar).XCDR.dicCX_Count = 0 Then oStm.oDtb.ENT(Calendar).BLoadCodeDic(oStm)
                If oStm.SessionDTB.oEnt(Calendar).Index <> TYPES_DB.ENTindexEnum.idx Then
                    eidxKeyRef = oStm.SessionDTB.oEnt(Calendar).Index
                    oStm.SessionDTB.oEnt(Calendar).Index = TYPES_DB.ENTindexEnum.idx
                End If
            End If

            If Not weareAtSameTime Then
                'any other type of calendar DDe, except the Calendar in self offset
                For i = 1 To oStm.oDtb.DDrNr
                    If oStm.oDtb.DDr(i).idxl = DDeTime AndAlso oStm.oDtb.DDr(i).idxm = Calendar Then
                        offsRef = oStm.oDtb.DDr(i).offs
                    End If
                Next
                ' Without a relation there is no way to map time items to calendar items, so both
                ' indexes are restored and NEB is left as it was.
                If offsRef = 0 Then
                    If eidxKey11 <> TYPES_DB.ENTindexEnum.idx Then
                        oStm.SessionDTB.oEnt(DDeTime).Index = eidxKey11
                    End If
                    If eidxKeyRef <> TYPES_DB.ENTindexEnum.idx Then
                        oStm.SessionDTB.oEnt(Calendar).Index = eidxKeyRef
                    End If
                    Exit Sub
                End If
            End If


            ' Daily time under a weekday calendar; GetPeriodDeltaSpecialWeekDay multiplies the
            ' calendar delta by 7.
            If weareAtSameTimeSpecial Then
                ' i - Lini is the item index within the block. A negative delta moves the value
                ' back: for example i = Lini + 20 and pp = -7 writes Spos(Lini + 13). The -pp < i
                ' test keeps i + pp at 1 or more, but a target at or below Lini is never copied
                ' back. A result of 1 (no match) is dropped.
                For i = Lini + 1 To Lfin
                    If NEB(i) <> 0 Then
                        pp = GetPeriodDeltaSpecialWeekDay(oStm, DDeTime, i - Lini, addToOffs, Calendar, offsRef)
                        If pp < 0 And -pp < i Then
                            Spos(i + pp) = NEB(i)
                        End If
                    End If
                Next

            ElseIf weareAtSameTime Then
                ' The time DDe is the calendar, so GetPeriodDelta shifts the year part of the
                ' item's own code.
                For i = Lini + 1 To Lfin
                    If NEB(i) <> 0 Then
                        pp = GetPeriodDelta(oStm, DDeTime, i - Lini, addToOffs)
                        If pp < 0 And -pp < i Then
                            Spos(i + pp) = NEB(i)
                        End If
                    End If
                Next
            Else
                ' Any other calendar: GetPeriodDeltaSpecialAny finds the time item at the same
                ' ordinal place inside the shifted calendar item.
                For i = Lini + 1 To Lfin
                    If NEB(i) <> 0 Then
                        pp = GetPeriodDeltaSpecialAny(oStm, DDeTime, i - Lini, addToOffs, Calendar, offsRef)
                        If pp < 0 And -pp < i Then
                            Spos(i + pp) = NEB(i)
                        End If
                    End If
                Next
            End If


            ' Restores the session indexes switched above before NEB is rewritten.
            If eidxKey11 <> TYPES_DB.ENTindexEnum.idx Then
                oStm.SessionDTB.oEnt(DDeTime).Index = eidxKey11
            End If
            If eidxKeyRef <> TYPES_DB.ENTindexEnum.idx Then
                oStm.SessionDTB.oEnt(Calendar).Index = eidxKeyRef
            End If


            ' Copies back only the shifted block's range; NEB slots outside it keep their values.
            For i = Lini + 1 To Lfin
                NEB(i) = Spos(i)
            Next
        End Sub

        ''' <summary>
        ''' Shifts the NEB block by a fixed number of positions, or by code lookup for compliant
        ''' custom time entities. offs collects -1 for BlockFunction 1, -nrPyear for BlockFunction 2
        ''' and again for a previous-year block, plus the block's offset. For example BlockFunction
        ''' 2 with pyear set, nrPyear 12 and offset 0 gives -24. When offs ends at 0 nothing is
        ''' moved, even if nrPY was counted.
        ''' </summary>
        Public Sub NEBListPY_Classic(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wDDv As Short)

            oStm.oLay.LayProps.SubStrada = 0

            Dim Lini, Lfin, pp As Integer
            Dim nrdDDe, DDeTime, nrPY, ii As Short
            Dim yearOffs As Integer

            yearOffs = oStm.oDtb.DDv(wDDv).nrPyear
            DDeTime = oStm.oDtb.DDv(wDDv).time
            Dim offs As Integer

            Select Case oStm.oLay.Block(oStm.oLay.LayProps.blk).BlockFunction
                Case 1 ' comparison
                    'json version
                    offs -= 1
                Case 2 ' before A Fis
                    'json version
                    offs -= yearOffs
                    ' nrPY counts year steps for the code-based path and grows only for a time
                    ' entity flagged Compliant, so a non-compliant entity falls to the fixed
                    ' shift.
                    If oStm.oDtb.DDe(DDeTime).CustomTimeEntity.Compliant Then nrPY = 1
                Case 3
                    oStm.oLay.LayProps.SubStrada = 1
                Case 4
                    oStm.oLay.LayProps.SubStrada = 1
                Case 5
                    oStm.oLay.LayProps.SubStrada = 1
                Case 6
                    oStm.oLay.LayProps.SubStrada = 1
                Case 100 ' file delta
                    oStm.oLay.LayProps.SubStrada = 1
            End Select

            ' pyear is tested as a Boolean, so any nonzero value counts.
            If oStm.oLay.Block(oStm.oLay.LayProps.blk).pyear Then
                'json version
                offs -= yearOffs
                If oStm.oDtb.DDe(DDeTime).CustomTimeEntity.Compliant Then nrPY += 1
            End If


            offs += oStm.oLay.Block(oStm.oLay.LayProps.blk).offset
            ' Returns before any array is touched. A block whose offsets cancel out, such as
            ' offset equal to nrPyear with pyear set and no BlockFunction 1 or 2, keeps NEB
            ' unchanged.
            If offs = 0 Then Exit Sub


            nrdDDe = oStm.oDtb.DDv(wDDv).Dims.nrd

            If oStm.oDtb.DDv(wDDv).tenMode = 0 Then
                Lini = NEBini(nrdDDe) ' + Offs
                Lfin = NEBend(nrdDDe)
            Else
                Lini = NEBini(1) ' + Offs
                Lfin = NEBend(1)
            End If

            ' The extra |offs| slots keep i + offs inside the array when offs is positive.
            Dim Spos(Lfin + Math.Abs(offs)) As Double


            ' Code path: GetPeriodDelta moves each nonzero item's year back by nrPY years, with
            ' the same index switch and restore as in NEBListPY_Special and the same rule that
            ' non-negative deltas are dropped.
            If nrPY > 0 Then
                DDeTime = oStm.oDtb.DDv(wDDv).time

                If oStm.oDtb.ENT(DDeTime).XCDR.dicCX_Count = 0 Then oStm.oDtb.ENT(DDeTime).BLoadCodeDic(oStm)


                Dim eidxKey11 As TYPES_DB.ENTindexEnum = TYPES_DB.ENTindexEnum.idx
                If oStm.SessionDTB.oEnt(DDeTime).Index <> TYPES_DB.ENTindexEnum.idx Then
                    eidxKey11 = oStm.SessionDTB.oEnt(DDeTime).Index
                    oStm.SessionDTB.oEnt(DDeTime).Index = TYPES_DB.ENTindexEnum.idx
                End If

                For i = Lini + 1 To Lfin
                    If NEB(i) <> 0 Then
                        pp = GetPeriodDelta(oStm, DDeTime, i - Lini, nrPY)
                        If pp < 0 And -pp < i Then Spos(i + pp) = NEB(i)
                    End If
                Next

                If eidxKey11 <> TYPES_DB.ENTindexEnum.idx Then oStm.SessionDTB.oEnt(DDeTime).Index = eidxKey11

            Else
                ' Fixed shift: every slot, zero or not, moves by offs; for example offs -12 sends
                ' Lini + 15 to Lini + 3. Targets below 0 are dropped, and targets at or below Lini
                ' or above Lfin are not copied back.
                For i = Lini + 1 To Lfin
                    If i + offs >= 0 Then Spos(i + offs) = NEB(i)
                Next
            End If

            ' After the copy, slots of the block that received nothing hold 0.
            For i = Lini + 1 To Lfin
                NEB(i) = Spos(i)
            Next
        End Sub


        ''' <summary>
        ''' Applies block-level overrides to the mode chosen by NEBList, derives the join multiplier
        ''' Jdmk and calls the filler for the final mode. wmodo, EntsPos, Rofs and punta are ByRef
        ''' and may be changed here, so NEBList's variables see the overridden values after the
        ''' call.
        ''' </summary>
        Public Sub NEBList0(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                          ByRef FisPos As Short, ByRef FisDDe As Short, _
                          ByRef wDDv As Short, ByRef wmodo As Short, _
                          ByRef VisDDe As Short, ByRef VisPos As Short, _
                          ByRef EntsPos As Short, _
                          ByRef punta As Integer, ByRef Rofs As Short, _
                          ByRef TbyDDe As Short, ByRef wLstIni As Integer, ByRef wLstEnd As Integer, ByRef wXper As Decimal, _
                          ByRef wAdd1 As Short, _
                          ByRef wMeno As Integer, ByRef RofsTby As Short)

            ' Jdmk stays 0 unless a row entity is drawn in ROWmode 2 or 3. NEBList1, NEBList2 and
            ' the 6fis/6log fillers write join offsets only when Jdmk > 0.
            Dim Jdmk As Decimal = 0

            ' For reference blocks, IsRefQdr carries a row flag in its units digit and a column
            ' flag in its tens digit, so 11 enables both and 10 only columns. When RefToChkNow
            ' confirms, the mode becomes 5, which is served like mode 3.
            If oStm.oLay.Block(oStm.oLay.LayProps.blk).IsRefTo Then
                If VisPos = 1 And oStm.oLay.Block(oStm.oLay.LayProps.blk).IsRefQdr Mod 10 = 1 Then
                    If RefToChkNow(oStm, oStm.oLay.LayProps.blk, wDDv, EntsPos) Then wmodo = 5
                ElseIf VisPos = 2 And oStm.oLay.Block(oStm.oLay.LayProps.blk).IsRefQdr \ 10 = 1 Then
                    If RefToChkNow(oStm, oStm.oLay.LayProps.blk, wDDv, EntsPos) Then wmodo = 5
                ElseIf VisPos = 3 And RefToChkNow(oStm, oStm.oLay.LayProps.blk, wDDv, EntsPos) Then
                    wmodo = 5
                    VisPos = 3
                    EntsPos = 0
                    Rofs = 0
                    punta = 0
                End If
            End If


            'If Referencing Moreover Total by of other time
            If oStm.oLay.Block(oStm.oLay.LayProps.blk).TotalBy Then
                ' This runs after the reference check, so it overrides a mode 5 set above.
                If TbyDDe = 0 Then wmodo = 7 'MODE7: Table non setatta ma SelsON, oppure Elem non idx: ALL
            End If


            ' The join multiplier applies only to row entities in ROWmode 2 or 3; it comes from
            ' the job's DDj dims at slot EntsPos.
            If VisPos = 1 Then 'Qdr
                If oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = 2 OrElse _
                   oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = 3 Then ' cnj
                    If oStm.oDtb.DDv(wDDv).tenMode <> 0 Then
                        With oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj)
                            ' In ten mode the dims are seeded once, while dmk(1) is still 0, with
                            ' fixed values per EngineBit. Each value is a whole multiple of the
                            ' next; for onekme1_13, slot 1 gets 2000000000 and slot 2 gets 1. An
                            ' EngineBit not listed leaves them at 0.
                            If .Dims.dmk(1) = 0 Then
                                Select Case .EngineBit
                                    Case Is = EngineBit.once32 'ONEk32 - rep 1
                                        .Dims.dmk(1) = 1
                                    Case Is = EngineBit.onekme1_13 'ONEk1mENs, rep 13   
                                        .Dims.dmk(1) = 2000000000
                                        .Dims.dmk(2) = 1
                                    Case Is = EngineBit.onekme1Wmth3_16 'ONEk1mEs,wmth3, rep 16
                                        .Dims.dmk(1) = 100000000000000D
                                        .Dims.dmk(2) = 100000000
                                        .Dims.dmk(3) = 1
                                    Case Is = EngineBit.dayONEup_35 'ODEIxxx, rep 35
                                        .Dims.dmk(1) = 2500000000000000D
                                        .Dims.dmk(2) = 250000000000D
                                        .Dims.dmk(3) = 2500000
                                        .Dims.dmk(4) = 1
                                    Case Else
                                End Select
                            End If
                        End With
                    End If
                    ' Read in both modes; outside ten mode the dims are used exactly as already
                    ' stored in the job's DDj.
                    Jdmk = oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmk(EntsPos)
                End If

            End If

            ' Mode 1 places list entries directly, mode 2 through related physical items, modes 3
            ' and 5 through SelectModule, mode 4 once per related visual item, mode 6 spreads
            ' positions through relations, and mode 7 marks all items.
            Select Case wmodo

                Case 1

                    NEBList1(oStm, FisPos, FisDDe, VisPos, Rofs, _
                             wLstIni, wLstEnd, wXper, wAdd1, wMeno, Jdmk, EntsPos)

                Case 2

                    NEBList2(oStm, FisPos, FisDDe, VisPos, Rofs, _
                                wLstIni, wLstEnd, wXper, wAdd1, wMeno, Jdmk, EntsPos)

                Case 3, 5

                    SelectModule.SelNEBList3(oStm, NEB, NEBini(FisPos), FisDDe, punta)


                Case 4

                    ' The cnj variants are used only for rows in ROWmode 3; unlike the general
                    ' fillers they write NEDj join offsets and no QdrDwn/QdrAcr distances.
                    If oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = 3 And VisPos = 1 Then
                        NEBList4cnj(oStm, FisPos, FisDDe, VisPos, VisDDe, Rofs, _
                                    wLstIni, wLstEnd, wXper, wAdd1, wMeno, Jdmk, EntsPos)
                    Else
                        NEBList4(oStm, FisPos, FisDDe, VisPos, VisDDe, Rofs, _
                                 wLstIni, wLstEnd, wXper, wAdd1, wMeno, Jdmk, EntsPos)
                    End If

                Case 6

                    'VisPos puo' essere 1,2,3

                    If oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = 3 And VisPos = 1 Then
                        ' The fis form is used when the shown DDe is the physical one; the log
                        ' form is used when a different DDe is shown and a DDr relation must be
                        ' followed.
                        If VisDDe = FisDDe Then
                            NEBList6fisCnj(oStm, FisPos, FisDDe, VisPos, VisDDe, Rofs, _
                                    wLstIni, wLstEnd, wXper, wAdd1, wMeno, TbyDDe, Jdmk, EntsPos)
                        Else
                            NEBList6logCnj(oStm, FisPos, FisDDe, VisPos, VisDDe, Rofs, _
                             wLstIni, wLstEnd, wXper, wAdd1, wMeno, TbyDDe, Jdmk, EntsPos)
                        End If

                    Else

                        ' Headers go to SelectModule. RofsTby is the relation offset found by
                        ' NEBList's third fallback, and a nonzero value selects the log form.
                        If VisPos = 3 Then

                            If RofsTby = 0 Then
                                SelectModule.SelNEBList6fis(oStm, NEB, NEBini(FisPos), FisDDe, punta, Rofs)
                            Else
                                SelectModule.SelNEBList6log(oStm, NEB, NEBini(FisPos), FisDDe, VisDDe, TbyDDe, punta, Rofs, RofsTby)

                            End If

                        Else
                            If VisDDe = FisDDe Then
                                NEBList6fis(oStm, FisPos, FisDDe, VisPos, VisDDe, Rofs, _
                                         wLstIni, wLstEnd, wXper, wAdd1, wMeno, TbyDDe, Jdmk, EntsPos)
                            Else
                                NEBList6log(oStm, FisPos, FisDDe, VisPos, VisDDe, Rofs, _
                                 wLstIni, wLstEnd, wXper, wAdd1, wMeno, TbyDDe, Jdmk, EntsPos)
                            End If
                        End If
                    End If

                Case 7
                    NEBList7all(oStm, FisPos, FisDDe)

                Case Else

                    ' punta is ByRef, so clearing it here also clears NEBList's Punta.
                    punta = 0
                    SelectModule.SelNEBList3(oStm, NEB, NEBini(FisPos), FisDDe, punta)
            End Select



        End Sub

        ''' <summary>
        ''' Mode 4 for conjunction rows. Each row entry w is mapped to its related visual item i
        ''' through Rofs, and the first row reaching each i gives NEB slot i a position and writes a
        ''' join offset Jdmk * (w - 1). wreidx stores that offset plus 1 so that 0 can mean unset;
        ''' for example Jdmk 2000000000 and w 3 store 4000000001 and write 4000000000. NEDj is
        ''' written for every matching row, so later rows of the same i get the first row's offset.
        ''' </summary>
        Public Sub NEBList4cnj(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                         ByRef FisPos As Short, ByRef FisDDe As Short, _
                         ByRef VisPos As Short, ByRef VisDDe As Short, _
                         ByRef Rofs As Short, _
                         ByRef wLstIni As Integer, ByRef wLstEnd As Integer, ByRef wXper As Decimal, _
                         ByRef wAdd1 As Short, _
                         ByRef wMeno As Integer, _
                          ByRef Jdmk As Decimal, _
                          ByRef EntsPos As Short)


            Dim i, w, b As Integer
            Dim bb As Decimal

            Dim wreidx() As Decimal
            ReDim wreidx(oStm.oDtb.DDe(FisDDe).xMax)

            'imposto sessionEnt x disattivare il Key nel rel.enw.Navigate

            oStm.SessionDTB.oEnt(VisDDe).Index = TYPES_DB.ENTindexEnum.idx
            ' b counts rows that have a related item, starting from wMeno; rows not found or with
            ' no related item do not advance it.
            b = wMeno
            For wa = wLstIni + 1 To wLstEnd

                w = oStm.oLay.NED(wa).idx

                oStm.oDtb.ENT(VisDDe).BIdxSeek(oStm, w)

                If Not oStm.SessionDTB.oEnt(VisDDe).NoMatch Then
                    ' B_RelMoreGet gives the related item of row w through relation Rofs; a result
                    ' of 0 skips the row.
                    If oStm.oDtb.ENT(VisDDe).B_RelMoreGet(Rofs, w) > 0 Then
                        b += 1
                        bb = b * wXper + wAdd1
                        i = oStm.oDtb.ENT(VisDDe).B_RelMoreGet(Rofs, w)
                        If wreidx(i) = 0 Then
                            wreidx(i) = Jdmk * (w - 1) + 1
                            NEB(NEBini(FisPos) + i) += bb
                            NEJ(NEBini(FisPos) + i) = wreidx(i) - 1
                        End If
                        NEDj(oStm.oLay.NEDjIni(EntsPos) + w) = wreidx(i) - 1

                    End If

                End If


            Next

        End Sub


        ''' <summary>
        ''' Mode 4 for rows or columns. Each list entry w is mapped to its related visual item i,
        ''' and the first entry reaching i adds its position to NEB slot i, divided by 100000 for
        ''' columns. Later entries reaching the same i add nothing to NEB. Outside a conjunction job
        ''' they record in QdrDwn/QdrAcr how far their own position lies past the first one.
        ''' Negative entries are not placed but push every later position up by one through DDeM.
        ''' </summary>
        Public Sub NEBList4(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                         ByRef FisPos As Short, ByRef FisDDe As Short, _
                         ByRef VisPos As Short, ByRef VisDDe As Short, _
                         ByRef Rofs As Short, _
                         ByRef wLstIni As Integer, ByRef wLstEnd As Integer, ByRef wXper As Decimal, _
                         ByRef wAdd1 As Short, _
                         ByRef wMeno As Integer, _
                         ByRef Jdmk As Decimal, _
                         ByRef EntsPos As Short)


            Dim i, w, b As Integer
            Dim bb As Decimal
            Dim DDeM As Integer
            Dim Multp As Integer

            Dim wreidx() As Decimal
            ReDim wreidx(oStm.oDtb.DDe(FisDDe).xMax)

            '''''
            If VisPos = 1 Then
                'Cose solo x be and cnj - perchè nn uso nonEsiste

                '''''''''''''''QUI
                Multp = 1
            Else
                Multp = 100000
            End If

            ' Outside a conjunction job, the distance array for this direction is reallocated,
            ' clearing values from any earlier call. It is sized by the layout's value row or
            ' column count.
            If oStm.SessionDTB.oJob.JOBcnj = 0 Then
                If VisPos = 1 Then
                    Multp = 1
                    ReDim oStm.oLay.LayProps.QdrDwn(oStm.oLay.ValuesRN)
                Else
                    Multp = 100000
                    ReDim oStm.oLay.LayProps.QdrAcr(oStm.oLay.ValuesCN)
                End If
            End If

            'imposto sessionEnt x disattivare il Key nel rel.enw.Navigate

            oStm.SessionDTB.oEnt(VisDDe).Index = TYPES_DB.ENTindexEnum.idx
            b = wMeno
            For x = wLstIni + 1 To wLstEnd

                If VisPos = 1 Then
                    w = oStm.oLay.NED(x).idx
                Else
                    w = oStm.oLay.NEA(x).idx
                End If

                ' For example entries 5, -1, 8 with wMeno 0, wXper 1 and wAdd1 0 give positions 1
                ' and 3, because the -1 raises DDeM to 1 before 8 is placed.
                If w < 0 Then
                    DDeM += 1 'set x arrivare a NE.idx giusto nella riga giusta
                Else

                    'imposto sessionEnt x disattivare il Key nel rel.enw.Navigate

                    oStm.oDtb.ENT(VisDDe).BIdxSeek(oStm, w)


                    'CheckPoint x mostro le righe dove Index sta a Zero, e cioè per 
                    'le row.idx che corrispondono a righe >= dell'array, dove ordinate
                    'non sono presenti nell'array delle righe della combo.
                    'ES:
                    '   una sel con auto1 NATIONS ordianata A-Z
                    '   un array con solo 4 righe (BO, FR, GR, IT)
                    '   l'array ordinato per NAME
                    '   Vedrei le BO IT FR GR, e poi TUTTE le altre, sempre che siano '
                    '   ordnate in SEQ >= 5 e quindi nn considerate nell'array
                    If oStm.SessionDTB.oEnt(VisDDe).NoMatch Then Continue For

                    If oStm.oDtb.ENT(VisDDe).B_RelMoreGet(Rofs, w) > 0 Then
                        b += 1
                        ' bb is this entry's position; wreidx(i) keeps the first position reached
                        ' for item i, with 0 meaning not yet seen.
                        bb = b * wXper + wAdd1 + DDeM
                        i = oStm.oDtb.ENT(VisDDe).B_RelMoreGet(Rofs, w)
                        If wreidx(i) = 0 Then
                            wreidx(i) = bb
                            NEB(NEBini(FisPos) + i) += bb / Multp
                        Else
                            If oStm.SessionDTB.oJob.JOBcnj = 0 Then
                                If VisPos = 1 Then
                                    ' bb is a Decimal used as an index and is converted to Integer
                                    ' with rounding. For example a first position of 2 and a
                                    ' repeat at 5 store QdrDwn(5) = 3.
                                    oStm.oLay.LayProps.QdrDwn(bb) = bb - wreidx(i)
                                Else
                                    oStm.oLay.LayProps.QdrAcr(bb) = bb - wreidx(i)
                                End If
                            End If
                        End If

                    End If

                End If

            Next


            ' The count covers every list entry, including negative and unmatched ones.
            If oStm.SessionDTB.oJob.JOBcnj = 0 Then
                If VisPos = 1 Then
                    oStm.oLay.LayProps.QdrDwnNr = wLstEnd - wLstIni
                Else
                    oStm.oLay.LayProps.QdrAcrNr = wLstEnd - wLstIni
                End If
            End If

        End Sub


        ''' <summary>
        ''' Mode 6 for conjunction rows whose shown DDe is the physical one. Each matched row w
        ''' receives, in NEB slot w, the position of the first row that reached the same related
        ''' item i, so rows sharing i share one position. b still advances on repeats; for example
        ''' rows 1, 2 and 3, where 1 and 2 share an item, with wMeno 0, wXper 1 and wAdd1 0, get
        ''' positions 1, 1 and 3. Join offsets follow the same first-row rule as NEBList4cnj and go
        ''' to both NEJ and NEDj.
        ''' </summary>
        Public Sub NEBList6fisCnj(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                         ByRef FisPos As Short, ByRef FisDDe As Short, _
                         ByRef VisPos As Short, ByRef VisDDe As Short, _
                         ByRef Rofs As Short, _
                         ByRef wLstIni As Integer, ByRef wLstEnd As Integer, ByRef wXper As Decimal, _
                         ByRef wAdd1 As Short, _
                         ByRef wMeno As Integer, ByRef TbyDDe As Short, _
                         ByRef Jdmk As Decimal, _
                         ByRef EntsPos As Short)


            Dim i, w, b As Integer
            Dim bb As Decimal

            ' Wvec0 holds the first position per related item and wreidx holds the first join
            ' offset plus 1; both are indexed by the related item.
            Dim Wvec0() As Double
            ReDim Wvec0(oStm.oDtb.DDe(FisDDe).xMax)

            Dim wreidx() As Decimal
            ReDim wreidx(oStm.oDtb.DDe(FisDDe).xMax)

            'imposto sessionEnt x disattivare il Key nel rel.enw.Navigate

            oStm.SessionDTB.oEnt(VisDDe).Index = TYPES_DB.ENTindexEnum.idx
            b = wMeno
            For x = wLstIni + 1 To wLstEnd

                w = oStm.oLay.NED(x).idx

                oStm.oDtb.ENT(VisDDe).BIdxSeek(oStm, w)

                If Not oStm.SessionDTB.oEnt(VisDDe).NoMatch Then

                    If oStm.oDtb.ENT(VisDDe).B_RelMoreGet(Rofs, w) > 0 Then
                        b += 1
                        bb = b * wXper + wAdd1
                        i = oStm.oDtb.ENT(VisDDe).B_RelMoreGet(Rofs, w)
                        If Wvec0(i) = 0 Then
                            Wvec0(i) = bb
                            NEB(NEBini(FisPos) + w) += bb
                        Else
                            bb = Wvec0(i)
                            NEB(NEBini(FisPos) + w) += bb
                        End If
                        If wreidx(i) = 0 Then
                            wreidx(i) = Jdmk * (w - 1) + 1
                            NEJ(NEBini(FisPos) + w) = wreidx(i) - 1
                        Else
                            NEJ(NEBini(FisPos) + w) = wreidx(i) - 1
                        End If

                        NEDj(oStm.oLay.NEDjIni(EntsPos) + w) = wreidx(i) - 1


                    End If
                End If

            Next


        End Sub

        ''' <summary>
        ''' Mode 6 for a physical DDe shown directly. The first entry reaching related item i gives
        ''' its position to every item GetListRelated lists for i under Rofs, so one entry positions
        ''' a whole group. Repeats only record QdrDwn/QdrAcr distances, as in NEBList4. When Jdmk
        ''' &gt; 0, NEJ at the entry's own slot w is set to Jdmk * (w - 1).
        ''' </summary>
        Public Sub NEBList6fis(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                         ByRef FisPos As Short, ByRef FisDDe As Short, _
                         ByRef VisPos As Short, ByRef VisDDe As Short, _
                         ByRef Rofs As Short, _
                         ByRef wLstIni As Integer, ByRef wLstEnd As Integer, ByRef wXper As Decimal, _
                         ByRef wAdd1 As Short, _
                         ByRef wMeno As Integer, ByRef TbyDDe As Short, _
                         ByRef Jdmk As Decimal, _
                         ByRef EntsPos As Short)


            Dim i, w, b As Integer
            Dim bb As Decimal
            Dim DDeM As Integer
            Dim wvec() As Integer
            Dim nc As Integer
            Dim x, y, Multp As Integer

            Dim wreidx() As Decimal
            ReDim wreidx(oStm.oDtb.DDe(FisDDe).xMax)
            If VisPos = 1 Then
                'Cose solo x be and cnj - perchè nn uso nonEsiste

                '''''''''''''''QUI
                Multp = 1
            Else
                Multp = 100000
            End If

            If oStm.SessionDTB.oJob.JOBcnj = 0 Then
                If VisPos = 1 Then
                    Multp = 1
                    ReDim oStm.oLay.LayProps.QdrDwn(oStm.oLay.ValuesRN)
                Else
                    Multp = 100000
                    ReDim oStm.oLay.LayProps.QdrAcr(oStm.oLay.ValuesCN)
                End If
            End If


            b = wMeno
            For x = wLstIni + 1 To wLstEnd

                If VisPos = 1 Then
                    w = oStm.oLay.NED(x).idx
                Else
                    w = oStm.oLay.NEA(x).idx
                End If

                If w < 0 Then
                    DDeM += 1 'set x arrivare a NE.idx giusto nella riga giusta
                Else

                    'imposto sessionEnt x disattivare il Key nel rel.enw.Navigate
                    oStm.SessionDTB.oEnt(VisDDe).Index = TYPES_DB.ENTindexEnum.idx

                    oStm.oDtb.ENT(VisDDe).BIdxSeek(oStm, w)


                    'CheckPoint x mostro le righe dove Index sta a Zero, e cioè per 
                    'le row.idx che corrispondono a righe >= dell'array, dove ordinate
                    'non sono presenti nell'array delle righe della combo.
                    'ES:
                    '   una sel con auto1 NATIONS ordianata A-Z
                    '   un array con solo 4 righe (BO, FR, GR, IT)
                    '   l'array ordinato per NAME
                    '   Vedrei le BO IT FR GR, e poi TUTTE le altre, sempre che siano '
                    '   ordnate in SEQ >= 5 e quindi nn considerate nell'array
                    If oStm.SessionDTB.oEnt(VisDDe).NoMatch Then Continue For


                    If oStm.oDtb.ENT(VisDDe).B_RelMoreGet(Rofs, w) > 0 Then
                        b += 1
                        bb = b * wXper + wAdd1 + DDeM
                        i = oStm.oDtb.ENT(VisDDe).B_RelMoreGet(Rofs, w)
                        If wreidx(i) = 0 Then
                            wreidx(i) = bb
                            ' GetListRelated fills wvec and nc; wvec is read from 1 to nc.
                            oStm.oDtb.ENT(VisDDe).GetListRelated(oStm, Rofs, i, wvec, nc)

                            For y = 1 To nc
                                NEB(NEBini(FisPos) + wvec(y)) += bb / Multp
                            Next
                        Else
                            If oStm.SessionDTB.oJob.JOBcnj = 0 Then
                                If VisPos = 1 Then
                                    oStm.oLay.LayProps.QdrDwn(bb) = bb - wreidx(i)
                                Else
                                    oStm.oLay.LayProps.QdrAcr(bb) = bb - wreidx(i)
                                End If
                            End If
                            bb = wreidx(i)
                        End If

                        ' Assigned rather than added, and only at slot w; NEBList6log instead
                        ' writes at every related slot.
                        If Jdmk > 0 Then
                            NEJ(NEBini(FisPos) + w) = Jdmk * (w - 1)
                        End If

                    End If

                End If

            Next

            If oStm.SessionDTB.oJob.JOBcnj = 0 Then
                If VisPos = 1 Then
                    oStm.oLay.LayProps.QdrDwnNr = wLstEnd - wLstIni
                Else
                    oStm.oLay.LayProps.QdrAcrNr = wLstEnd - wLstIni
                End If
            End If
        End Sub

        ''' <summary>
        ''' Mode 6 for conjunction rows showing a DDe other than the physical one. It takes the same
        ''' steps as NEBList6log below, which the dispatcher uses in every other mode 6 case that is
        ''' not a header.
        ''' </summary>
        Public Sub NEBList6logCnj(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                         ByRef FisPos As Short, ByRef FisDDe As Short, _
                         ByRef VisPos As Short, ByRef VisDDe As Short, _
                         ByRef Rofs As Short, _
                         ByRef wLstIni As Integer, ByRef wLstEnd As Integer, ByRef wXper As Decimal, _
                         ByRef wAdd1 As Short, _
                         ByRef wMeno As Integer, ByRef TbyDDe As Short, _
                         ByRef Jdmk As Decimal, _
                         ByRef EntsPos As Short)

            Dim i, w, b, y, j As Integer
            Dim bb As Decimal
            Dim DDeM As Integer
            Dim wvec() As Integer
            Dim nc As Integer
            Dim x, Multp As Integer
            Dim reloffs As Short

            Dim wreidx() As Decimal
            ReDim wreidx(oStm.oDtb.DDe(FisDDe).xMax)
            If VisPos = 1 Then
                'Cose solo x be and cnj - perchè nn uso nonEsiste

                '''''''''''''''QUI
                Multp = 1
            Else
                Multp = 100000
            End If

            ' Finds the relation from the physical DDe to the shown DDe. Its offs, reloffs,
            ' expands each entry w into the physical items it covers; without such a relation
            ' reloffs stays 0 and is passed on as 0.
            For i = 1 To oStm.oDtb.DDrNr
                If oStm.oDtb.DDe(FisDDe).idx = oStm.oDtb.DDr(i).idxl And oStm.oDtb.DDe(VisDDe).idx = oStm.oDtb.DDr(i).idxm Then
                    reloffs = oStm.oDtb.DDr(i).offs
                    Exit For
                End If
            Next


            If oStm.SessionDTB.oJob.JOBcnj = 0 Then
                If VisPos = 1 Then
                    Multp = 1
                    ReDim oStm.oLay.LayProps.QdrDwn(oStm.oLay.ValuesRN)
                Else
                    Multp = 100000
                    ReDim oStm.oLay.LayProps.QdrAcr(oStm.oLay.ValuesCN)
                End If
            End If

            'imposto sessionEnt x disattivare il Key nel rel.enw.Navigate

            oStm.SessionDTB.oEnt(VisDDe).Index = TYPES_DB.ENTindexEnum.idx
            b = wMeno
            For x = wLstIni + 1 To wLstEnd

                If VisPos = 1 Then
                    w = oStm.oLay.NED(x).idx
                Else
                    w = oStm.oLay.NEA(x).idx
                End If

                If w < 0 Then
                    DDeM += 1 'set x arrivare a NE.idx giusto nella riga giusta
                Else

                    oStm.oDtb.ENT(VisDDe).BIdxSeek(oStm, w)

                    If Not oStm.SessionDTB.oEnt(VisDDe).NoMatch Then

                        If oStm.oDtb.ENT(VisDDe).B_RelMoreGet(Rofs, w) > 0 Then
                            b += 1
                            bb = b * wXper + wAdd1 + DDeM
                            i = oStm.oDtb.ENT(VisDDe).B_RelMoreGet(Rofs, w)
                            ' A first arrival fixes bb for item i; a repeat reuses it, so each
                            ' group of physical items gets the position of the first entry that
                            ' reached i.
                            If wreidx(i) = 0 Then
                                wreidx(i) = bb
                                oStm.oDtb.ENT(FisDDe).GetListRelated(oStm, reloffs, w, wvec, nc)
                                For y = 1 To nc
                                    j = wvec(y)
                                    NEB(NEBini(FisPos) + j) += bb / Multp
                                Next

                            Else
                                If oStm.SessionDTB.oJob.JOBcnj = 0 Then
                                    If VisPos = 1 Then
                                        oStm.oLay.LayProps.QdrDwn(bb) = bb - wreidx(i)
                                    Else
                                        oStm.oLay.LayProps.QdrAcr(bb) = bb - wreidx(i)
                                    End If
                                End If
                                bb = wreidx(i)
                                oStm.oDtb.ENT(FisDDe).GetListRelated(oStm, reloffs, w, wvec, nc)
                                For y = 1 To nc
                                    j = wvec(y)
                                    NEB(NEBini(FisPos) + j) += bb / Multp
                                Next
                            End If

                            ' nc and wvec come from whichever GetListRelated call just ran, so
                            ' each physical item of entry w gets Jdmk * (w - 1).
                            If Jdmk > 0 Then
                                For y = 1 To nc
                                    NEJ(NEBini(FisPos) + wvec(y)) = Jdmk * (w - 1)
                                Next
                            End If

                        End If

                    End If

                End If

            Next

            If oStm.SessionDTB.oJob.JOBcnj = 0 Then
                If VisPos = 1 Then
                    oStm.oLay.LayProps.QdrDwnNr = wLstEnd - wLstIni
                Else
                    oStm.oLay.LayProps.QdrAcrNr = wLstEnd - wLstIni
                End If
            End If
        End Sub

        ''' <summary>
        ''' Mode 6 through a relation. Each entry w is expanded by GetListRelated on the physical
        ''' DDe into physical items, and all of them receive a position. The first entry reaching
        ''' related visual item i sets that position, and later entries reaching i give their own
        ''' physical items the same first position. Repeats also record QdrDwn/QdrAcr distances
        ''' outside a conjunction job.
        ''' </summary>
        Public Sub NEBList6log(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                         ByRef FisPos As Short, ByRef FisDDe As Short, _
                         ByRef VisPos As Short, ByRef VisDDe As Short, _
                         ByRef Rofs As Short, _
                         ByRef wLstIni As Integer, ByRef wLstEnd As Integer, ByRef wXper As Decimal, _
                         ByRef wAdd1 As Short, _
                         ByRef wMeno As Integer, ByRef TbyDDe As Short, _
                         ByRef Jdmk As Decimal, _
                         ByRef EntsPos As Short)

            Dim i, w, b, y, j As Integer
            Dim bb As Decimal
            Dim DDeM As Integer
            Dim wvec() As Integer
            Dim nc As Integer
            Dim x, Multp As Integer
            Dim reloffs As Short

            Dim wreidx() As Decimal
            ReDim wreidx(oStm.oDtb.DDe(FisDDe).xMax)
            If VisPos = 1 Then
                'Cose solo x be and cnj - perchè nn uso nonEsiste

                '''''''''''''''QUI
                Multp = 1
            Else
                Multp = 100000
            End If

            ' The relation found here links the physical DDe to the shown DDe; if none matches,
            ' reloffs stays 0.
            For i = 1 To oStm.oDtb.DDrNr
                If oStm.oDtb.DDe(FisDDe).idx = oStm.oDtb.DDr(i).idxl And oStm.oDtb.DDe(VisDDe).idx = oStm.oDtb.DDr(i).idxm Then
                    reloffs = oStm.oDtb.DDr(i).offs
                    Exit For
                End If
            Next


            If oStm.SessionDTB.oJob.JOBcnj = 0 Then
                If VisPos = 1 Then
                    Multp = 1
                    ReDim oStm.oLay.LayProps.QdrDwn(oStm.oLay.ValuesRN)
                Else
                    Multp = 100000
                    ReDim oStm.oLay.LayProps.QdrAcr(oStm.oLay.ValuesCN)
                End If
            End If

            'imposto sessionEnt x disattivare il Key nel rel.enw.Navigate

            oStm.SessionDTB.oEnt(VisDDe).Index = TYPES_DB.ENTindexEnum.idx
            b = wMeno
            For x = wLstIni + 1 To wLstEnd

                If VisPos = 1 Then
                    w = oStm.oLay.NED(x).idx
                Else
                    w = oStm.oLay.NEA(x).idx
                End If

                If w < 0 Then
                    DDeM += 1 'set x arrivare a NE.idx giusto nella riga giusta
                Else

                    oStm.oDtb.ENT(VisDDe).BIdxSeek(oStm, w)

                    If Not oStm.SessionDTB.oEnt(VisDDe).NoMatch Then

                        If oStm.oDtb.ENT(VisDDe).B_RelMoreGet(Rofs, w) > 0 Then
                            b += 1
                            bb = b * wXper + wAdd1 + DDeM
                            i = oStm.oDtb.ENT(VisDDe).B_RelMoreGet(Rofs, w)
                            ' For example, if entries at positions 1 and 4 both reach i, the
                            ' second records a distance of 3 and adds 1, not 4, to its physical
                            ' items.
                            If wreidx(i) = 0 Then
                                wreidx(i) = bb
                                oStm.oDtb.ENT(FisDDe).GetListRelated(oStm, reloffs, w, wvec, nc)
                                For y = 1 To nc
                                    j = wvec(y)
                                    NEB(NEBini(FisPos) + j) += bb / Multp
                                Next

                            Else
                                If oStm.SessionDTB.oJob.JOBcnj = 0 Then
                                    If VisPos = 1 Then
                                        oStm.oLay.LayProps.QdrDwn(bb) = bb - wreidx(i)
                                    Else
                                        oStm.oLay.LayProps.QdrAcr(bb) = bb - wreidx(i)
                                    End If
                                End If
                                bb = wreidx(i)
                                oStm.oDtb.ENT(FisDDe).GetListRelated(oStm, reloffs, w, wvec, nc)
                                For y = 1 To nc
                                    j = wvec(y)
                                    NEB(NEBini(FisPos) + j) += bb / Multp
                                Next
                            End If

                            ' nc and wvec come from the GetListRelated call in whichever branch
                            ' ran, so every physical item of entry w gets Jdmk * (w - 1).
                            If Jdmk > 0 Then
                                For y = 1 To nc
                                    NEJ(NEBini(FisPos) + wvec(y)) = Jdmk * (w - 1)
                                Next
                            End If

                        End If

                    End If

                End If

            Next

            If oStm.SessionDTB.oJob.JOBcnj = 0 Then
                If VisPos = 1 Then
                    oStm.oLay.LayProps.QdrDwnNr = wLstEnd - wLstIni
                Else
                    oStm.oLay.LayProps.QdrAcrNr = wLstEnd - wLstIni
                End If
            End If
        End Sub


        ''' <summary>
        ''' Mode 1: each list entry's item index gets the next position directly, rows as whole
        ''' numbers and columns divided by 100000. For example, with wMeno 0, wXper 1 and wAdd1 1,
        ''' row entries 4, -1, 2 add 2 to item 4 and 4 to item 2, because the -1 adds one to every
        ''' later position. Rows also get join offsets when Jdmk &gt; 0. Other VisPos values add
        ''' nothing.
        ''' </summary>
        Public Sub NEBList1(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                         ByRef FisPos As Short, ByRef FisDDe As Short, _
                         ByRef VisPos As Short, ByRef Rofs As Short, _
                         ByRef wLstIni As Integer, ByRef wLstEnd As Integer, ByRef wXper As Decimal, _
                         ByRef wAdd1 As Short, _
                         ByRef wMeno As Integer, ByRef Jdmk As Decimal, _
                         ByRef EntsPos As Short)

            Dim i, w As Integer
            Dim DDeM As Integer

            w = wMeno

            Select Case VisPos
                Case 1 'Qdr
                    For i = wLstIni + 1 To wLstEnd
                        If oStm.oLay.NED(i).idx < 0 Then
                            DDeM += 1 'set x arrivare a NE.idx giusto nella riga giusta
                        Else
                            w += 1
                            NEB(NEBini(FisPos) + oStm.oLay.NED(i).idx) = NEB(NEBini(FisPos) + oStm.oLay.NED(i).idx) + w * wXper + wAdd1 + DDeM

                            If Jdmk > 0 Then
                                ' The Decimal form uses Jdmk * (idx - 1); the ten-mode UInt64 form
                                ' uses Jdmk * idx.
                                If Not oStm.SessionDTB.oJob.JOBcnjTenMode Then
                                    NEJ(NEBini(FisPos) + oStm.oLay.NED(i).idx) += Jdmk * (oStm.oLay.NED(i).idx - 1)
                                    ' NEDj is kept only in ROWmode 3, at the entity's own offset
                                    ' plus the item index.
                                    If oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = 3 Then
                                        NEDj(oStm.oLay.NEDjIni(EntsPos) + oStm.oLay.NED(i).idx) = Jdmk * (oStm.oLay.NED(i).idx - 1)
                                    End If
                                Else
                                    NEJ_Ten(NEBini(FisPos) + oStm.oLay.NED(i).idx) += _
                                        Jdmk * (oStm.oLay.NED(i).idx)
                                    If oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = 3 Then
                                        ' Every map from 0 to MAPSnr0 receives the same value,
                                        ' each at its own per-entity offset.
                                        For j = 0 To oStm.oDtb.MAPSnr0
                                            NEDj_Ten(j)(oStm.oLay.NEDjIni_Ten(j)(EntsPos) + oStm.oLay.NED(i).idx) = _
                                            Jdmk * (oStm.oLay.NED(i).idx)
                                        Next
                                    End If
                                End If
                            End If
                        End If

                    Next
                Case 2 'Acr
                    For i = wLstIni + 1 To wLstEnd
                        If oStm.oLay.NEA(i).idx < 0 Then
                            DDeM += 1 'set x arrivare a NE.idx giusto nella riga giusta
                        Else
                            w += 1
                            ' Column positions get no join offset in this mode.
                            NEB(NEBini(FisPos) + oStm.oLay.NEA(i).idx) += _
                                (w * wXper + wAdd1 + DDeM) / 100000
                        End If
                    Next
            End Select

        End Sub

        ''' <summary>
        ''' Mode 2: each list entry w is expanded by GetListRelated on the physical DDe under Rofs.
        ''' Every related physical item that passes the selection test gets the entry's position. b
        ''' advances once per nonnegative entry, whether or not any item passes. Unlike the mode 4
        ''' and 6 fillers, there is no BIdxSeek or NoMatch check.
        ''' </summary>
        Public Sub NEBList2(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                         ByRef FisPos As Short, ByRef FisDDe As Short, _
                         ByRef VisPos As Short, ByRef Rofs As Short, _
                         ByRef wLstIni As Integer, ByRef wLstEnd As Integer, ByRef wXper As Decimal, _
                         ByRef wAdd1 As Short, _
                         ByRef wMeno As Integer, ByRef Jdmk As Decimal, _
                         ByRef EntsPos As Short)

            Dim i, w, b As Integer
            Dim DDeM As Integer
            Dim wvec() As Integer
            Dim nc As Integer
            Dim bPoint As Integer
            Dim Multp As Integer

            If VisPos = 1 Then
                Multp = 1
            Else
                Multp = 100000
            End If

            b = wMeno
            For x = wLstIni + 1 To wLstEnd
                If VisPos = 1 Then
                    w = oStm.oLay.NED(x).idx
                Else
                    w = oStm.oLay.NEA(x).idx
                End If

                If w < 0 Then
                    DDeM += 1 'set x arrivare a NE.idx giusto nella riga giusta
                Else

                    oStm.oDtb.ENT(FisDDe).GetListRelated(oStm, Rofs, w, wvec, nc)

                    b += 1
                    For i = 1 To nc
                        bPoint = wvec(i)
                        Dim Add As Boolean = False

                        ' When the physical DDe's ItemNr equals the session's Instat value, every
                        ' item is added without asking SelStatusQuery; otherwise each item is
                        ' tested one by one.
                        If oStm.oDtb.DDe(FisDDe).ItemNr = oStm.SessionDTB.oEnt(FisDDe).Instat Then
                            Add = True
                        ElseIf SelectModule.SelStatusQuery(oStm, FisDDe, bPoint) Then
                            Add = True
                        End If

                        If Add Then
                            NEB(NEBini(FisPos) + bPoint) += (b * wXper + wAdd1 + DDeM) / Multp

                            If Jdmk > 0 Then
                                ' Added per physical item, while NEDj is set once at the entry's
                                ' own slot w.
                                NEJ(NEBini(FisPos) + bPoint) += Jdmk * (w - 1)
                                If oStm.oLay.LayProps.ROWmode(oStm.oLay.LayProps.blk) = 3 Then
                                    NEDj(oStm.oLay.NEDjIni(EntsPos) + w) = Jdmk * (w - 1)
                                End If
                            End If
                        End If

                    Next

                End If
            Next
        End Sub

        ''' <summary>
        ''' Mode 7 writes -1 into the NEB slot of every item from xMin to xMax of the physical DDe.
        ''' When the DDe is Dirty, it writes only to items BIdxSeek finds under the idx index.
        ''' Nothing is written when SelEnd is 0 or less.
        ''' </summary>
        Public Sub NEBList7all(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                            ByRef FisPos As Short, ByRef FisDDe As Short)

            If oStm.oDtb.DDe(FisDDe).SelEnd > 0 Then
                Dim w As Integer
                If oStm.oDtb.DDe(FisDDe).Dirty Then
                    oStm.SessionDTB.oEnt(FisDDe).Index = TYPES_DB.ENTindexEnum.idx
                    For i = oStm.oDtb.DDe(FisDDe).xMin To oStm.oDtb.DDe(FisDDe).xMax
                        oStm.oDtb.ENT(FisDDe).BIdxSeek(oStm, i)
                        If Not oStm.SessionDTB.oEnt(FisDDe).NoMatch Then
                            w = -1
                            NEB(NEBini(FisPos) + i) = w
                        End If
                    Next
                Else

                    For i = oStm.oDtb.DDe(FisDDe).xMin To oStm.oDtb.DDe(FisDDe).xMax
                        w = -1
                        NEB(NEBini(FisPos) + i) = w
                    Next
                End If
            End If
        End Sub


#Region "Private"


        ''' <summary>
        ''' Returns how many item indexes separate time item weidx from the same code with its year
        ''' part moved back wPY years. It returns 1 when weidx is out of range or the shifted code
        ''' is unknown, and callers drop any result that is not negative. For example, with
        ''' YearLength 4 and year text 2024, wPY 1 gives 2023; if that code has index 40 and weidx
        ''' is 52, the result is -12.
        ''' </summary>
        Private Function GetPeriodDelta(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wDDeTime As Short, ByVal weidx As Integer, ByRef wPY As Short) As Integer

            Dim ret As Integer

            Dim pp As Integer = 1
            Dim weydtS1, weydtS2 As String

            ' A custom format of YearLength zeros keeps the shifted year at full width; for
            ' example 9 with length 2 prints as 09.
            Dim Zeroes As New String("0"c, oStm.oDtb.DDe(wDDeTime).CustomTimeEntity.YearLength)

            If weidx > 0 AndAlso weidx <= oStm.oDtb.ENT(wDDeTime).IdxMax Then

                Dim wCod As String = oStm.oDtb.ENT(wDDeTime).XCDR.lstCOD_Get(weidx)

                weydtS1 = wCod.Substring(oStm.oDtb.DDe(wDDeTime).CustomTimeEntity.YearStart0, oStm.oDtb.DDe(wDDeTime).CustomTimeEntity.YearLength)

                ' Val reads the year text as a number, and CShort requires the shifted year to fit
                ' a Short.
                weydtS2 = CShort(Val(weydtS1) - wPY).ToString(Zeroes)

                ' String.Replace changes every occurrence of the year text in the code, not only
                ' the part at YearStart0.
                wCod = wCod.Replace(weydtS1, weydtS2)

                If oStm.oDtb.ENT(wDDeTime).XCDR.dicCX_ContainsKey(wCod) Then
                    pp = oStm.oDtb.ENT(wDDeTime).XCDR.dicCX_Get(wCod) - weidx
                End If
            End If

            ret = pp

            Return ret

        End Function

        ''' <summary>
        ''' Works like GetPeriodDelta, but the year shift is done on the calendar item. Time item
        ''' SidxFIS is mapped to calendar item ridx_FIS2VIS through XRELS_Get with offs - 4, and
        ''' that item's code is moved back wPY years. The difference of calendar indexes is
        ''' multiplied by 7 to give the time-index delta; for example a calendar difference of -52
        ''' returns -364. An exception, missing relation or unknown code returns 1, which callers
        ''' drop.
        ''' </summary>
        Private Function GetPeriodDeltaSpecialWeekDay(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef iDDeFIS As Short, _
                                                      ByVal SidxFIS As Integer, ByRef wPY As Short, _
                                                      ByVal iDDeVIS As Short, ByVal offs As Short) As Integer

            Try

                Dim ret As Integer

                Dim pp As Integer = 1
                Dim weydtS1 As String
                Dim weydtS2 As String

                ' The zero format takes its width from the calendar DDe, because the code being
                ' shifted is a calendar code.
                Dim Zeroes As New String("0"c, oStm.oDtb.DDe(iDDeVIS).CustomTimeEntity.YearLength)

                If SidxFIS > 0 AndAlso SidxFIS <= oStm.oDtb.ENT(iDDeFIS).IdxMax Then

                    Dim ridx_FIS2VIS = oStm.oDtb.ENT(iDDeFIS).XCDR.XRELS_Get(SidxFIS, offs - 4)

                    If ridx_FIS2VIS > 0 Then

                        Dim wCod As String = oStm.oDtb.ENT(iDDeVIS).XCDR.lstCOD_Get(ridx_FIS2VIS)

                        weydtS1 = wCod.Substring(oStm.oDtb.DDe(iDDeVIS).CustomTimeEntity.YearStart0, oStm.oDtb.DDe(iDDeVIS).CustomTimeEntity.YearLength)

                        weydtS2 = CShort(Val(weydtS1) - wPY).ToString(Zeroes)

                        wCod = wCod.Replace(weydtS1, weydtS2)

                        If oStm.oDtb.ENT(iDDeVIS).XCDR.dicCX_ContainsKey(wCod) Then

                            pp = oStm.oDtb.ENT(iDDeVIS).XCDR.dicCX_Get(wCod) - ridx_FIS2VIS

                            Return pp * 7
                        End If
                    End If
                End If

                Return 1

            Catch ex As Exception
                Return 1
            End Try


        End Function


        ''' <summary>
        ''' Maps time item SidxFIS to its calendar item and moves that item's code back wPY years.
        ''' It then returns the offset to the time item that holds the same ordinal place inside the
        ''' shifted calendar item. It returns 1 when any step finds nothing or throws.
        ''' </summary>
        Private Function GetPeriodDeltaSpecialAny(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef iDDeFIS As Short, _
                                                   ByVal SidxFIS As Integer, ByRef wPY As Short, _
                                                   ByVal iDDeVIS As Short, ByVal offs As Short) As Integer
            Try

                Dim ret As Integer

                Dim pp As Integer = 1
                Dim weydtS1 As String
                Dim weydtS2 As String

                Dim Zeroes As New String("0"c, oStm.oDtb.DDe(iDDeVIS).CustomTimeEntity.YearLength)

                If SidxFIS > 0 AndAlso SidxFIS <= oStm.oDtb.ENT(iDDeFIS).IdxMax Then

                    Dim ridx_FIS2VIS = oStm.oDtb.ENT(iDDeFIS).XCDR.XRELS_Get(SidxFIS, offs - 4)

                    If ridx_FIS2VIS > 0 Then

                        Dim wCod As String = oStm.oDtb.ENT(iDDeVIS).XCDR.lstCOD_Get(ridx_FIS2VIS)

                        weydtS1 = wCod.Substring(oStm.oDtb.DDe(iDDeVIS).CustomTimeEntity.YearStart0, oStm.oDtb.DDe(iDDeVIS).CustomTimeEntity.YearLength)

                        weydtS2 = CShort(Val(weydtS1) - wPY).ToString(Zeroes)

                        wCod = wCod.Replace(weydtS1, weydtS2)

                        If oStm.oDtb.ENT(iDDeVIS).XCDR.dicCX_ContainsKey(wCod) Then

                            Dim mxBlnk As Integer
                            Dim Blnk() As Integer

                            ' Blnk lists the time items related to the original calendar item
                            ' under offs. Sorting puts them in index order, so WDPos is the
                            ' ordinal place of SidxFIS among them.
                            oStm.oDtb.ENT(iDDeFIS).GetListRelated(oStm, offs, ridx_FIS2VIS, Blnk, mxBlnk)
                            If mxBlnk = 0 Then
                                Return 1
                            End If

                            Array.Sort(Blnk)

                            Dim WDPos As Integer = Array.IndexOf(Blnk, SidxFIS)
                            If WDPos = -1 Then Return 1

                            ' Index of the shifted calendar item, used to list the time items of
                            ' the earlier period.
                            Dim ridx_VIS2FIS = oStm.oDtb.ENT(iDDeVIS).XCDR.dicCX_Get(wCod)

                            Dim Blnk2() As Integer
                            Dim mxBlnk2 As Integer

                            oStm.oDtb.ENT(iDDeFIS).GetListRelated(oStm, offs, ridx_VIS2FIS, Blnk2, mxBlnk2)
                            ' WDPos is a zero-based position from Array.IndexOf. Indexing beyond
                            ' the end of Blnk2 would raise an exception, which the Catch also
                            ' turns into 1.
                            If mxBlnk2 = 0 OrElse WDPos > mxBlnk2 Then
                                Return 1
                            End If

                            Array.Sort(Blnk2)

                            ' For example, SidxFIS 400 at sorted position 3 and a sorted Blnk2
                            ' holding 35 at position 3 give 35 - 400 = -365.
                            pp = Blnk2(WDPos) - SidxFIS

                            Return pp
                        End If
                    End If
                End If

                Return 1

            Catch ex As Exception
                Return 1
            End Try


        End Function


#End Region


    End Class

#End Region

End Module
