' Builds the flat list of elements that each layout entity of one group contributes (group 1, 2 or
' 3, stored in NED, NEA or NEG), and records selections made element by element. SelNEXList walks
' the group's entities from the highest position down and sizes the target array from their Instat
' counts. It fills each entity's slice (LstIni+1 to LstEnd) in one of three ways: from explicit
' selection entries, by walking the entity index, or by scanning every element. It may then sort
' the slice, and it merges parent/child chains through the recursive SelNEXListOrder. Afterwards
' it derives each entity's Xper multiplier and trims the array. SelKeep and SelKeepList append
' entries to the session SelSet, and SelNEXList later reads those entries back in their stored
' order.
Imports BANDB = BoardAdapters.BoardDataDB
Imports System.Data.SqlClient
Imports System.Linq
Imports BoardSharedStructures
Imports COMMON_TYPES_NET
Imports ValetServices
Imports BoardSAMLUtils

Partial Module SelectModule


#Region "Use of Selections"

    '               NEX blocks
    '      "TWO arrays" to manage relationships
    '               Not hierarchical
    '            Used by Board >= 4.0.8
    '                   BEng >= 5.2

    Sub SelNEXList(ByVal oStm As oStmType, ByRef Gruppo As Short, ByRef ModoAsk As Short)

        ' CurEnts walks layout positions. WEnts holds the trimmed length of the last description
        ' written and is compared against l to keep the widest.
        Dim CurEnts, WEnts As Short
        ' LentCur is the last filled slot of the target list. It restarts at PrevLstEnd for each
        ' entity, so slots are 1-based and slot 0 is left unused.
        Dim LentCur As Integer
        Dim i As Integer
        ' ThisDDe is the entity number looked up in EntTbl and l is the running maximum width.
        ' Prec keeps the position of a chain's pure child. The child sits at a higher position, so
        ' it is met first in the descending walk and is used later when the top parent is reached.
        Dim ThisDDe, Prec, LastParent, l As Short
        Dim Modo As Short
        Dim TheSelectedIdx As Integer
        ' Avanti means this entity's slice gets sorted by its NEXList keys. AvantiOLD means the
        ' slice is built from explicit SelSet entries in their stored order instead.
        Dim Avanti, AvantiOLD As Boolean
        Dim nePN As Integer ' Progressive Nexel Number
        ' NEXList holds one sort key per list slot, at the same index as the entry, so keys and
        ' entries can be swapped together.
        Dim NEXList() As String = Nothing
        ' oNEXordered receives the nested parent/child layout produced by SelNEXListOrder before
        ' it is copied back into the group's array.
        Dim oNEXordered() As ODEntType
        ' conta is the write cursor of SelNEXListOrder. It is passed ByRef so every recursive
        ' level advances the same counter.
        Dim conta As Integer

        ' Each group clears its own array first, so any early exit leaves it Nothing. Groups 1 and
        ' 2 also stop at once when the layout has no down or across entities. Group 3 has no such
        ' check and relies on the count below.
        If Gruppo = 1 Then
            oStm.oLay.NED = Nothing
            If oStm.oLay.EntsDwnNr = 0 Then Exit Sub
        ElseIf Gruppo = 2 Then
            oStm.oLay.NEA = Nothing
            If oStm.oLay.EntsAcrNr = 0 Then Exit Sub
        ElseIf Gruppo = 3 Then
            oStm.oLay.NEG = Nothing
        End If

        ' Definisco il numero di NEX
        nePN = 0
        ' The first pass only counts slots. Each entity of the group with a nonzero idx adds its
        ' Instat, and a parent adds twice that, because SelNEXListOrder writes an "L" and a "T"
        ' entry for each parent element. Example: a parent with Instat 3 and a child with Instat
        ' 10 reserve 3*2 + 10 = 16 slots.
        For CurEnts = oStm.oLay.EntsNr To 1 Step -1
            If oStm.oLay.Ents(CurEnts).idx <> 0 And oStm.oLay.Ents(CurEnts).Grp = Gruppo Then
                ThisDDe = oStm.oDtb.EntTbl(oStm.oLay.Ents(CurEnts).idx)
                If oStm.oLay.Ents(CurEnts).XParent Then
                    ' in questo caso va considerata un'entita figlia, che mi da' Instat NEX
                    ' ed uno registro padre che e' propedeutico per individuare Instat NEX
                    ' es. per Blocchi in registri padre formati da una stringa di testo e il relativo codice numerico,
                    '    tale codice numerico va considerato come uno tra le possibili scelte per specificare Instat NEX
                    '    In questo caso vanno gestite 3 voci (le prime due per riferimento al registro padre)
                    '                                 Des. registro padre - Des. registro figlio
                    '                                 Cod. registro padre - Des. registro figlio
                    '                                         Des. registro figlio
                    nePN += (oStm.SessionDTB.oEnt(ThisDDe).Instat * 2)
                Else
                    nePN += oStm.SessionDTB.oEnt(ThisDDe).Instat
                End If
            End If
        Next

        ' With nothing to list in any entity of the group, the array stays Nothing as cleared
        ' above.
        If nePN = 0 Then Exit Sub

        Select Case Gruppo
            Case 1
                ' ReDim gives nePN + 1 slots, so indices 1..nePN fit with slot 0 unused.
                ReDim oStm.oLay.NED(nePN)
            Case 2
                ReDim oStm.oLay.NEA(nePN)
            Case 3
                ReDim oStm.oLay.NEG(nePN)
        End Select
        ' oNEXoffs is indexed like the target list. For a child slot it holds the parent element
        ' index read through the XChildOffs relation. The sort swaps it in step with the entries
        ' so that each child keeps its parent.
        Dim oNEXoffs(nePN) As Integer ' Gestione Registri Padre Figli, Offset relativo ai parent
        ' PrevLstEnd is the last slot used by entities already handled, and each new slice starts
        ' right after it.
        Dim PrevLstEnd As Integer = 0 ' Gestione Registri Padre Figli, e' il precedente valore di Lista End per la gestione di oNEXoffs

        ' The second pass fills the slots in the same descending order as the counting pass, so
        ' the totals match.
        nePN = 0
        For CurEnts = oStm.oLay.EntsNr To 1 Step -1

            If oStm.oLay.Ents(CurEnts).idx <> 0 And oStm.oLay.Ents(CurEnts).Grp = Gruppo Then

                ThisDDe = oStm.oDtb.EntTbl(oStm.oLay.Ents(CurEnts).idx)
                ' LstIni is the slot just before this entity's first entry.
                oStm.oLay.Ents(CurEnts).LstIni = PrevLstEnd
                Dim NewOp As Short = 0
                ' A pure child records its position in Prec, plus the relation offset that yields
                ' its parent's element index. Entities that are both child and parent keep NewOp =
                ' 0 here and are matched to their parent later, inside SelNEXListOrder.
                If oStm.oLay.Ents(CurEnts).XChild And Not oStm.oLay.Ents(CurEnts).XParent Then
                    ' Devo interrogare i valori del DDt di Parent
                    ' Se abbiamo uno tra i seguenti
                    '    Des. registro padre - Des. registro figlio
                    '    Cod. registro padre - Des. registro figlio
                    Prec = CurEnts
                    NewOp = oStm.oLay.Ents(CurEnts).XChildOffs
                End If

                Dim wTree As Short = oStm.oDtb.DDe(ThisDDe).Tree
                ' wSel is the SelA value that marks an element of this entity's tree as selected,
                ' and all three fill paths compare against it.
                Dim wSel As Byte = oStm.SessionDTB.oSel.SelFlag(wTree)
                ' The display mode defaults to the entity's dsp. For the down group
                ' (RowDisplay(0)) and the across group (RowDisplay(1)) a positive row setting
                ' overrides it. Group 3 always calls NE0Display without a mode.
                Dim wDsp As Short = oStm.oDtb.DDe(ThisDDe).dsp
                Select Case Gruppo
                    Case 1
                        If oStm.oLay.RowDisplay(0) > 0 Then
                            wDsp = oStm.oLay.RowDisplay(0)
                        End If
                    Case 2
                        If oStm.oLay.RowDisplay(1) > 0 Then
                            wDsp = oStm.oLay.RowDisplay(1)
                        End If
                End Select
                If oStm.oDtb.DDe(ThisDDe).wde = 0 Then
                    ' The Displayed Description of the element is ""
                    ' ("Desc = Code" definition has changed)
                    ' Why does not happen in all cases?
                    ' Because sometimes you specify the
                    ' the dsp reference
                    ' ------------------------
                    ' In case of a empty display width (wde = 0)
                    ' Difference between Navigation and Selection:
                    ' In navigation
                    ' No list visualization
                    ' but we need no empty strings
                    ' what do we do?
                    ' ------------------------
                    ' Force "code" Description (wDsp = 3)
                    wDsp = 3
                End If
                ' Sorting needs every one of these to hold: srt > 0, group 1 not under a layout
                ' SortBlk, no job running, ThisDDe above 10, and Instat above 1.
                Avanti = oStm.oDtb.DDe(ThisDDe).srt > 0 '0=unknown, >0=sortable, <0=no
                Avanti = Avanti And Not (Gruppo = 1 And oStm.oLay.SortBlk <> 0)
                Avanti = Avanti And Not oStm.SessionDTB.oJob.JOBrunning
                Avanti = Avanti And ThisDDe > 10
                Avanti = Avanti And oStm.SessionDTB.oEnt(ThisDDe).Instat > 1
                AvantiOLD = False
                ' When SelSet holds an entry with a positive idx for this entity, the list follows
                ' those entries and sorting is dropped. Child entities and the RuleDDe entity
                ' never take this path.
                If Avanti And oStm.SessionDTB.oSel.SelSetNr > 0 And Not oStm.oLay.Ents(CurEnts).XChild And ThisDDe <> oStm.oLay.RuleDDe Then
                    For i = 1 To oStm.SessionDTB.oSel.SelSetNr
                        ' la seguente e' la condizione che mi fa capire se ci sono
                        ' blocchi in selezione che sono stati filtrati con la
                        ' formula: aggiorna ne selezionabili a ogni passo
                        If oStm.SessionDTB.oSel.SelSet(i).ENT = ThisDDe And oStm.SessionDTB.oSel.SelSet(i).idx > 0 Then
                            Avanti = False
                            AvantiOLD = True
                        End If
                    Next
                End If
                ' The slot cursor restarts at the end of the previous slice.
                LentCur = PrevLstEnd

                ' The starting width is the length of the RetDesAll text for this position, so
                ' MaxChars never ends up below it.
                l = CShort(Len(RetDesAll(oStm, CurEnts, True, "selbk")))
                ' NEXList is re-created, without Preserve, for each sorted entity. Keys of earlier
                ' slices are lost, and the sort reads only the current slice, from PrevLstEnd+1 to
                ' LentCur.
                If Avanti Then
                    ' !!!! SOLO se NON siamo in questa situazione
                    ' -  Rule standard (senza prefiltri)
                    ' I B R |
                    '       | 2 5
                    '       | B
                    '       | I B R 1
                    ' -  Selezione di Par faccio Sel e nella riga Parent ho solo B
                    ' I Par B R |
                    '           | 2 5
                    '           | B
                    '           | I B R 1
                    ' -  Rule con Prefiltro GE con Multiparent
                    ' I B R | B | B
                    '       |   |
                    '       | 2 | 5
                    '       |   |
                    '       | B | B
                    '       | I | B R 1
                    ' -  Rule con Prefiltro Unidirezionale, con multiparent, ma solo selezione di Par1
                    ' I B R | B | B1
                    '       |   |
                    '       | 2 | 5
                    '       |   |
                    '       | B | B1
                    '       | I | B1 R 1
                    ReDim NEXList(PrevLstEnd + oStm.SessionDTB.oEnt(ThisDDe).Instat)
                End If

                ' Modo 1 = scorro l'indice, altrimenti cerco ogni elemento selezionato
                If ModoAsk > 0 Then
                    ' Any ModoAsk other than 1 lands in the element-scan branch below, because
                    ' only AvantiOLD and Modo = 1 are tested before the Else.
                    Modo = ModoAsk
                Else
                    ' Mode 1 (walk the index) is the default. Mode 2 (test every element from xMin
                    ' to xMax) is chosen for entities with more than 3000 items when Instat is
                    ' below 2000 and half of ItemNr exceeds six times Instat. Example: 12000 items
                    ' with Instat 900 gives 6000 > 5400, so mode 2; with Instat 1100, 6000 < 6600
                    ' keeps mode 1.
                    Modo = 1
                    If ThisDDe > 10 And oStm.oDtb.DDe(ThisDDe).ItemNr > 3000 Then
                        If oStm.SessionDTB.oEnt(ThisDDe).Instat < 2000 And oStm.oDtb.DDe(ThisDDe).ItemNr * 0.5 > oStm.SessionDTB.oEnt(ThisDDe).Instat * 6 Then
                            Modo = 2
                        End If
                        ' Mode 2 falls back to 1 when the down or across group holds more than one
                        ' entity.
                        If Modo = 2 Then
                            If Gruppo = 1 And oStm.oLay.EntsDwnNr > 1 Then
                                Modo = 1
                            End If
                            If Gruppo = 2 And oStm.oLay.EntsAcrNr > 1 Then
                                Modo = 1
                            End If
                        End If
                    End If
                End If

                ' Explicit-selection path: entries are appended in SelSet order. Each one must
                ' still carry the wSel flag in SelA and must be found by BIdxSeek (NoMatch false).
                If AvantiOLD Then
                    ' sono qui quando devo gestire la selezione di par / Holding
                    oStm.SessionDTB.oEnt(ThisDDe).Index = ENTindexEnum.idx
                    For i = 1 To oStm.SessionDTB.oSel.SelSetNr
                        ' SelA is addressed as SelIni - xMin + 1 + idx, so element xMin maps to
                        ' SelIni + 1. Example: SelIni 100, xMin 1, idx 5 reads SelA(105).
                        If oStm.SessionDTB.oSel.SelSet(i).ENT = ThisDDe AndAlso oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(ThisDDe).SelIni - oStm.oDtb.DDe(ThisDDe).xMin + 1 + oStm.SessionDTB.oSel.SelSet(i).idx) = wSel Then
                            oStm.oDtb.ENT(ThisDDe).BIdxSeek(oStm, oStm.SessionDTB.oSel.SelSet(i).idx)
                            If Not oStm.SessionDTB.oEnt(ThisDDe).NoMatch Then
                                Dim valid As Boolean = True
                                ' For a child, an element whose parent relation reads 0 is
                                ' skipped. Otherwise the parent index is stored in the slot that
                                ' LentCur + 1 is about to fill, before LentCur advances.
                                If NewOp > 0 Then
                                    If oStm.oDtb.ENT(ThisDDe).B_RelMoreGet(oStm, NewOp) = 0 Then
                                        valid = False
                                    Else
                                        oNEXoffs(LentCur + 1) = oStm.oDtb.ENT(ThisDDe).B_RelMoreGet(oStm, NewOp)
                                    End If
                                End If
                                If valid Then
                                    LentCur += 1
                                    Select Case Gruppo
                                        Case 1
                                            oStm.oLay.NED(LentCur).idx = oStm.SessionDTB.oSel.SelSet(i).idx
                                            ' While a job runs no description is built, so Des
                                            ' stays empty and the width check reuses the previous
                                            ' WEnts.
                                            If Not oStm.SessionDTB.oJob.JOBrunning Then
                                                oStm.oLay.NED(LentCur).Des = NE0DisplayRC(oStm, ThisDDe, wDsp)
                                                WEnts = CShort(Len(RTrim(oStm.oLay.NED(LentCur).Des)))
                                            End If
                                        Case 2
                                            oStm.oLay.NEA(LentCur).idx = oStm.SessionDTB.oSel.SelSet(i).idx
                                            If Not oStm.SessionDTB.oJob.JOBrunning Then
                                                oStm.oLay.NEA(LentCur).Des = NE0DisplayRC(oStm, ThisDDe, wDsp)
                                                WEnts = CShort(Len(RTrim(oStm.oLay.NEA(LentCur).Des)))
                                            End If
                                        Case 3
                                            oStm.oLay.NEG(LentCur).idx = oStm.SessionDTB.oSel.SelSet(i).idx
                                            If Not oStm.SessionDTB.oJob.JOBrunning Then
                                                oStm.oLay.NEG(LentCur).Des = NE0Display(oStm, ThisDDe)
                                                WEnts = CShort(Len(RTrim(oStm.oLay.NEG(LentCur).Des)))
                                            End If
                                    End Select
                                    If WEnts > l Then l = WEnts
                                End If
                            End If
                        End If
                    Next
                ElseIf Modo = 1 Then
                    ' benché la selsetnr sia > 0, è la prima rule eseguita e quindi Instat = 0 (ENTindex), ergo
                    ' ricalcolo indice...nel caso Sel/Holding faccio una B-ENTindex anche
                    '                         nella "x" oppure nella "o"
                    '                         se prima ho una "x"
                    '                            e poi ho una "o" ... considero il più stretto
                    ' Faccio entindex solo se in un dato momento ho una rule formata. Non anche sel / HLD manuale.... qui mettere il discorso di
                    '  HLD manuale...faccio B-Entindex se il jobrunning è falso e sono in NeXel per ent padre....In tutte le altre situazioni,
                    '  è sempre a false (perchè sono in sel / hld manuale) e non faccio btree quindi. Se sono in entail, e in particolare
                    '  in nexel solo per il padre (Gruppo non posizionato su 1) o se sono in sel HLD manuali faccio e-index altrimenti
                    '  lascio così com'è il codice per DB "corretti" (senza field "spurii")
                    If Not oStm.SessionDTB.oJob.JOBrunning OrElse (oStm.oLay.NexelON And Gruppo = 1) Then
                        ENTindex(oStm, ThisDDe)               ' reimposta l'indice con la codeattribute
                    Else
                        oStm.SessionDTB.oEnt(ThisDDe).Index = ENTindexEnum.idx
                    End If
                    ' inserisco nella lista il primo record
                    oStm.oDtb.ENT(ThisDDe).MoveFirst(oStm)
                    Select Case Gruppo
                        Case 1
                            ' Elements come out in index order, and only those flagged wSel are
                            ' kept. MoveNext runs for every element, selected or not, so the loop
                            ' always advances.
                            While oStm.SessionDTB.oEnt(ThisDDe).Sidx <> 0
                                TheSelectedIdx = oStm.SessionDTB.oEnt(ThisDDe).Sidx
                                If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(ThisDDe).SelIni - oStm.oDtb.DDe(ThisDDe).xMin + 1 + TheSelectedIdx) = wSel Then
                                    Dim valid As Boolean = True
                                    If NewOp > 0 Then
                                        If oStm.oDtb.ENT(ThisDDe).B_RelMoreGet(oStm, NewOp) = 0 Then
                                            valid = False
                                        Else
                                            oNEXoffs(LentCur + 1) = oStm.oDtb.ENT(ThisDDe).B_RelMoreGet(oStm, NewOp)
                                        End If
                                    End If
                                    If valid Then
                                        LentCur += 1
                                        oStm.oLay.NED(LentCur).idx = TheSelectedIdx
                                        If Not oStm.SessionDTB.oJob.JOBrunning Then
                                            oStm.oLay.NED(LentCur).Des = NE0DisplayRC(oStm, ThisDDe, wDsp)
                                            WEnts = CShort(Len(RTrim(oStm.oLay.NED(LentCur).Des)))
                                            If WEnts > l Then l = WEnts
                                        End If
                                    End If
                                End If
                                oStm.oDtb.ENT(ThisDDe).MoveNext(oStm)
                            End While
                        Case 2
                            While oStm.SessionDTB.oEnt(ThisDDe).Sidx <> 0
                                TheSelectedIdx = oStm.SessionDTB.oEnt(ThisDDe).Sidx
                                If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(ThisDDe).SelIni - oStm.oDtb.DDe(ThisDDe).xMin + 1 + TheSelectedIdx) = wSel Then
                                    Dim valid As Boolean = True
                                    If NewOp > 0 Then
                                        If oStm.oDtb.ENT(ThisDDe).B_RelMoreGet(oStm, NewOp) = 0 Then
                                            valid = False
                                        Else
                                            oNEXoffs(LentCur + 1) = oStm.oDtb.ENT(ThisDDe).B_RelMoreGet(oStm, NewOp)
                                        End If
                                    End If
                                    If valid Then
                                        LentCur += 1
                                        oStm.oLay.NEA(LentCur).idx = TheSelectedIdx
                                        If Not oStm.SessionDTB.oJob.JOBrunning Then
                                            oStm.oLay.NEA(LentCur).Des = NE0DisplayRC(oStm, ThisDDe, wDsp)
                                            WEnts = CShort(Len(RTrim(oStm.oLay.NEA(LentCur).Des)))
                                            If WEnts > l Then l = WEnts
                                        End If
                                    End If
                                End If
                                oStm.oDtb.ENT(ThisDDe).MoveNext(oStm)
                            End While
                        Case 3
                            While oStm.SessionDTB.oEnt(ThisDDe).Sidx <> 0
                                TheSelectedIdx = oStm.SessionDTB.oEnt(ThisDDe).Sidx
                                If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(ThisDDe).SelIni - oStm.oDtb.DDe(ThisDDe).xMin + 1 + TheSelectedIdx) = wSel Then
                                    Dim valid As Boolean = True
                                    If NewOp > 0 Then
                                        If oStm.oDtb.ENT(ThisDDe).B_RelMoreGet(oStm, NewOp) = 0 Then
                                            valid = False
                                        Else
                                            oNEXoffs(LentCur + 1) = oStm.oDtb.ENT(ThisDDe).B_RelMoreGet(oStm, NewOp)
                                        End If
                                    End If
                                    If valid Then
                                        LentCur += 1
                                        oStm.oLay.NEG(LentCur).idx = TheSelectedIdx
                                        If Not oStm.SessionDTB.oJob.JOBrunning Then
                                            oStm.oLay.NEG(LentCur).Des = NE0Display(oStm, ThisDDe)
                                            WEnts = CShort(Len(RTrim(oStm.oLay.NEG(LentCur).Des)))
                                            If WEnts > l Then l = WEnts
                                        End If
                                    End If
                                End If
                                oStm.oDtb.ENT(ThisDDe).MoveNext(oStm)
                            End While
                    End Select
                    ' Index order is taken as final here, and NEXList was never filled on this
                    ' path, so sorting is turned off.
                    Avanti = False
                Else
                    ' ricalcolo gli indici
                    oStm.SessionDTB.oEnt(ThisDDe).Index = ENTindexEnum.idx

                    ' Every index from xMin to xMax is tested against SelA, and only flagged ones
                    ' are sought with BIdxSeek, so entries come out in ascending index order.
                    For i = oStm.oDtb.DDe(ThisDDe).xMin To oStm.oDtb.DDe(ThisDDe).xMax

                        If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(ThisDDe).SelIni - oStm.oDtb.DDe(ThisDDe).xMin + 1 + i) = wSel Then
                            oStm.oDtb.ENT(ThisDDe).BIdxSeek(oStm, i)
                            If Not oStm.SessionDTB.oEnt(ThisDDe).NoMatch Then
                                Dim valid As Boolean = True
                                If NewOp > 0 Then
                                    If oStm.oDtb.ENT(ThisDDe).B_RelMoreGet(oStm, NewOp) = 0 Then
                                        valid = False
                                    Else
                                        oNEXoffs(LentCur + 1) = oStm.oDtb.ENT(ThisDDe).B_RelMoreGet(oStm, NewOp)
                                    End If
                                End If
                                If valid Then
                                    LentCur += 1
                                    Select Case Gruppo
                                        Case 1
                                            oStm.oLay.NED(LentCur).idx = i
                                            If Not oStm.SessionDTB.oJob.JOBrunning Then
                                                oStm.oLay.NED(LentCur).Des = NE0DisplayRC(oStm, ThisDDe, wDsp)
                                                WEnts = CShort(Len(RTrim(oStm.oLay.NED(LentCur).Des)))
                                            End If
                                        Case 2
                                            oStm.oLay.NEA(LentCur).idx = i
                                            If Not oStm.SessionDTB.oJob.JOBrunning Then
                                                oStm.oLay.NEA(LentCur).Des = NE0DisplayRC(oStm, ThisDDe, wDsp)
                                                WEnts = CShort(Len(RTrim(oStm.oLay.NEA(LentCur).Des)))
                                            End If
                                        Case 3
                                            oStm.oLay.NEG(LentCur).idx = i
                                            If Not oStm.SessionDTB.oJob.JOBrunning Then
                                                oStm.oLay.NEG(LentCur).Des = NE0Display(oStm, ThisDDe)
                                                WEnts = CShort(Len(RTrim(oStm.oLay.NEG(LentCur).Des)))
                                            End If
                                    End Select
                                    If WEnts > l Then l = WEnts
                                    ' SORTING SENZA Ricerca Lineare
                                    '               Passo 1
                                    '    Assegno la Description
                                    If Avanti Then
                                        ' The sort key is the trimmed code when srt = 1 and the
                                        ' trimmed description for any other positive srt. It is
                                        ' stored at the same slot as the entry just written.
                                        If oStm.oDtb.DDe(ThisDDe).srt = 1 Then
                                            NEXList(LentCur) = RTrim(oStm.oDtb.ENT(ThisDDe).B_CodeGet(oStm))
                                        Else
                                            NEXList(LentCur) = RTrim(oStm.oDtb.ENT(ThisDDe).B_DescGet(oStm, False))
                                        End If
                                    End If
                                End If 'valid
                            End If 'noMatch
                        End If 'wSel
                    Next

                End If

                ' MaxChars is the widest description in this slice, or the RetDesAll length if
                ' that is wider.
                oStm.oLay.Ents(CurEnts).MaxChars = l

#Region "Inizio Sorting dei Blocchi in NEX"

                If Avanti Then

                    ' in base a wSrt inizio ad ordinare i parametri
                    '                    SORTING SENZA Ricerca Lineare
                    '   Passo 2
                    Dim i2, iNext As Integer
                    Dim WTxtSwap As String

                    Dim bDid As Boolean
                    Dim WStep, StartStep, EndStep As Integer
                    ' simile a bubble-sort, ma più veloce se riesco ad avvicinarmi

                    WStep = 0
                    ' The sort runs over the slice from PrevLstEnd+1 to LentCur. WStep starts at
                    ' 0, so CInt(8*0/11) = 0 and the clamp makes it 1. Since CInt(8*1/11) is also
                    ' 1, every pass compares neighbours, and the loop ends after a full pass with
                    ' no swap (bDid stays True).
                    bDid = False
                    StartStep = PrevLstEnd + 1
                    EndStep = LentCur
                    While Not (WStep = 1) Or Not bDid
                        WStep = CInt(8 * WStep / 11)
                        If WStep < 1 Then WStep = 1
                        bDid = True
                        For i2 = StartStep To EndStep - WStep
                            iNext = i2 + WStep

                            ' Keys are compared as strings. Entries, keys and oNEXoffs move
                            ' together, so each child's parent offset stays attached to its entry.
                            If NEXList(i2) > NEXList(iNext) Then
                                Select Case Gruppo
                                    Case 1
                                        Dim OEt = oStm.oLay.NED(i2)
                                        oStm.oLay.NED(i2) = oStm.oLay.NED(iNext)
                                        oStm.oLay.NED(iNext) = OEt
                                    Case 2
                                        Dim OEt = oStm.oLay.NEA(i2)
                                        oStm.oLay.NEA(i2) = oStm.oLay.NEA(iNext)
                                        oStm.oLay.NEA(iNext) = OEt
                                    Case 3
                                        Dim OEt = oStm.oLay.NEG(i2)
                                        oStm.oLay.NEG(i2) = oStm.oLay.NEG(iNext)
                                        oStm.oLay.NEG(iNext) = OEt
                                End Select
                                WTxtSwap = NEXList(i2)
                                NEXList(i2) = NEXList(iNext)
                                NEXList(iNext) = WTxtSwap
                                Dim WOffSwap As Integer = oNEXoffs(i2)
                                oNEXoffs(i2) = oNEXoffs(iNext)
                                oNEXoffs(iNext) = WOffSwap
                                bDid = False
                            End If

                        Next
                    End While

                End If

#End Region

                '                        Calcolo il numero di riferimenti di Gruppo in NEX
                '                           quindi PadreFiglio Value
                '                                  Figlio Value
                nePN = LentCur
                NewOp = 0
                ' LstEnd closes this slice. A parent then reserves Instat further slots, the
                ' second half of its doubled count. With a single parent level the merged block (2
                ' per parent element plus the matched children) fits within that bound.
                oStm.oLay.Ents(CurEnts).LstEnd = nePN
                If oStm.oLay.Ents(CurEnts).XParent Then
                    nePN += oStm.SessionDTB.oEnt(ThisDDe).Instat
                End If

                ' ---------------------------------------------------------------------------------------
                ' Padri hanno sempre lo stesso ordine
                ' Una volta ordinati con Sort i Figli per codice padre
                ' Vado a dare lo Stesso Ordine al Comb Box visualizzato
                ' ---------------------------------------------------------------------------------------

                If oStm.oLay.Ents(CurEnts).XParent And Not oStm.oLay.Ents(CurEnts).XChild Then
                    LastParent = CurEnts
                    ReDim oNEXordered(nePN)
                    ' conta starts at the child's LstIni, which is the first slot of the chain,
                    ' because the child was processed first.
                    conta = oStm.oLay.Ents(Prec).LstIni
                    Select Case Gruppo
                        Case 1
                            SelNEXListOrder(oStm, CurEnts, LastParent, Prec, oStm.oLay.NED, oNEXordered, conta, 0, oNEXoffs)
                            ' The copy runs up to nePN, including the reserved slots. Slots past
                            ' conta hold default entries, and later slices overwrite them or the
                            ' final ReDim Preserve cuts them.
                            For LentCur = oStm.oLay.Ents(Prec).LstIni + 1 To nePN
                                oStm.oLay.NED(LentCur) = oNEXordered(LentCur)
                            Next
                        Case 2
                            SelNEXListOrder(oStm, CurEnts, LastParent, Prec, oStm.oLay.NEA, oNEXordered, conta, 0, oNEXoffs)
                            For LentCur = oStm.oLay.Ents(Prec).LstIni + 1 To nePN
                                oStm.oLay.NEA(LentCur) = oNEXordered(LentCur)
                            Next
                        Case 3
                            SelNEXListOrder(oStm, CurEnts, LastParent, Prec, oStm.oLay.NEG, oNEXordered, conta, 0, oNEXoffs)
                            For LentCur = oStm.oLay.Ents(Prec).LstIni + 1 To nePN
                                oStm.oLay.NEG(LentCur) = oNEXordered(LentCur)
                            Next
                    End Select

                    ' The merged block now ends at conta. That value becomes the child's LstEnd
                    ' and, through PrevLstEnd, the start point of the next entity.
                    nePN = conta
                    oStm.oLay.Ents(Prec).LstEnd = nePN

                End If

                PrevLstEnd = nePN

            End If

        Next

#Region "define Ents().Xper"

        ' NextStep is built from the highest position down. A parent gets Xper 0 and adds
        ' 2*Instat. Any other entity takes the current NextStep as its Xper; the first one then
        ' multiplies by size + 2, and later ones multiply by size and add 2. Example: sizes 5 then
        ' 3 give Xper 1 and 7, and NextStep ends at 7*3 + 2 = 23.
        Dim NextStep As Decimal = 1
        For CurEnts = oStm.oLay.EntsNr To 1 Step -1
            ' N.B. descending order -> XChild right posed
            If oStm.oLay.Ents(CurEnts).idx <> 0 And oStm.oLay.Ents(CurEnts).Grp = Gruppo Then
                If oStm.oLay.Ents(CurEnts).XParent Then
                    oStm.oLay.Ents(CurEnts).Xper = 0
                    Dim WEntSize As Integer = oStm.SessionDTB.oEnt(oStm.oLay.Ents(CurEnts).DDe).Instat
                    NextStep += (2 * WEntSize)
                Else
                    oStm.oLay.Ents(CurEnts).Xper = NextStep

                    ' The size is the slice length, except for a child, where it is Instat,
                    ' because the child's LstEnd was moved to the end of the merged chain.
                    Dim WEntSize As Integer = oStm.oLay.Ents(CurEnts).LstEnd - oStm.oLay.Ents(CurEnts).LstIni
                    If oStm.oLay.Ents(CurEnts).XChild Then
                        WEntSize = oStm.SessionDTB.oEnt(oStm.oLay.Ents(CurEnts).DDe).Instat
                    End If

                    ' NextStep is still 1 only when no parent has added to it and no other entity
                    ' has multiplied it.
                    If NextStep = 1 Then
                        NextStep *= (WEntSize + 2)
                    Else
                        NextStep *= WEntSize
                        NextStep += 2
                    End If
                End If
            End If
        Next

#End Region

        ' adatto la lista al numero effettivo di elementi
        Select Case Gruppo
            Case 1
                ' The array is trimmed to the slots actually filled; after the loop, nePN is the
                ' end of the last slice.
                If nePN <> UBound(oStm.oLay.NED) Then
                    ReDim Preserve oStm.oLay.NED(nePN)
                End If
            Case 2
                If nePN <> UBound(oStm.oLay.NEA) Then
                    ReDim Preserve oStm.oLay.NEA(nePN)
                End If
            Case 3
                If nePN <> UBound(oStm.oLay.NEG) Then
                    ReDim Preserve oStm.oLay.NEG(nePN)
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Recursive merge of a parent/child chain. For each element of the top parent it writes an "L"
    ''' entry, then the matching entries of the next position (CurEnts + 1), then a "T" entry.
    ''' Intermediate positions keep an element whose XChildOffs relation, read after BIdxSeek,
    ''' equals PaIdx. The child position keeps entries whose precomputed NEXoffs equals PaIdx. The
    ''' chain must occupy consecutive positions from wLastParent to wFirstChild.
    ''' </summary>
    Sub SelNEXListOrder(ByVal oStm As oStmType, ByVal CurEnts As Short, ByVal wLastParent As Short, ByRef wFirstChild As Short, ByRef NEX() As ODEntType, ByRef NEXord() As ODEntType, ByRef conta As Integer, ByRef PaIdx As Integer, ByRef NEXoffs() As Integer)

        Dim LentCur As Integer
        ' ThisDDe holds a layout position here, not an entity number, and the entity is looked up
        ' through EntTbl where it is needed.
        Dim ThisDDe As Short = CurEnts
        Dim WTxt As String
        Dim ThisEnt, Offs As Short

        ' At the top parent every element of its own slice opens a group, whatever PaIdx is (the
        ' first call passes 0).
        If ThisDDe = wLastParent Then
            For LentCur = oStm.oLay.Ents(ThisDDe).LstIni + 1 To oStm.oLay.Ents(ThisDDe).LstEnd
                conta += 1
                Dim currOldIdx As Integer = NEX(LentCur).idx
                Dim WNexIdx As Integer = NEX(LentCur).idx
                ' Both marker entries carry the negated element idx and a Des made of "L" or "T",
                ' the three-digit position and the element's description. The element itself is
                ' not written as a plain entry.
                WTxt = Format(ThisDDe, "000") & NEX(LentCur).Des
                NEXord(conta).idx = -(WNexIdx)
                NEXord(conta).Des = "L" & WTxt

                ' Recursion with the next position, passing this element's idx as PaIdx. conta
                ' comes back past all the nested entries.
                SelNEXListOrder(oStm, CShort(ThisDDe + 1), wLastParent, wFirstChild, NEX, NEXord, conta, currOldIdx, NEXoffs)

                conta += 1
                NEXord(conta).idx = -(WNexIdx)
                NEXord(conta).Des = "T" & WTxt

            Next
        Else
            ' The child level ends the recursion. Matching entries are copied unchanged, in the
            ' order the child slice was sorted.
            If ThisDDe = wFirstChild Then
                ThisEnt = oStm.oDtb.EntTbl(oStm.oLay.Ents(ThisDDe).idx)
                Offs = oStm.oLay.Ents(ThisDDe).XChildOffs
                oStm.SessionDTB.oEnt(ThisEnt).Index = ENTindexEnum.idx
                For LentCur = oStm.oLay.Ents(ThisDDe).LstIni + 1 To oStm.oLay.Ents(ThisDDe).LstEnd
                    If NEXoffs(LentCur) = PaIdx Then
                        conta += 1
                        NEXord(conta) = NEX(LentCur)
                    End If
                Next
            Else
                ThisEnt = oStm.oDtb.EntTbl(oStm.oLay.Ents(ThisDDe).idx)
                Offs = oStm.oLay.Ents(ThisDDe).XChildOffs
                oStm.SessionDTB.oEnt(ThisEnt).Index = ENTindexEnum.idx
                For LentCur = oStm.oLay.Ents(ThisDDe).LstIni + 1 To oStm.oLay.Ents(ThisDDe).LstEnd
                    ' An intermediate element not found by BIdxSeek is dropped. A found one opens
                    ' its own L/T group only when its parent relation equals PaIdx.
                    oStm.oDtb.ENT(ThisEnt).BIdxSeek(oStm, NEX(LentCur).idx)
                    If Not oStm.SessionDTB.oEnt(ThisEnt).NoMatch Then
                        If oStm.oDtb.ENT(ThisEnt).B_RelMoreGet(oStm, Offs) = PaIdx Then
                            conta += 1
                            Dim currOldIdx As Integer = NEX(LentCur).idx
                            Dim WNexIdx As Integer = NEX(LentCur).idx
                            WTxt = Format(ThisDDe, "000") & NEX(LentCur).Des
                            NEXord(conta).idx = -(WNexIdx)
                            NEXord(conta).Des = "L" & WTxt

                            SelNEXListOrder(oStm, CShort(ThisDDe + 1), wLastParent, wFirstChild, NEX, NEXord, conta, currOldIdx, NEXoffs)

                            conta += 1
                            NEXord(conta).idx = -(WNexIdx)
                            NEXord(conta).Des = "T" & WTxt

                        End If
                    End If
                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Records a single element as the selection of entity ThisDDe. It appends a mode-1 SelSet
    ''' entry whose SelNr is the incremented SelSetCur, forces the entity's Instat to 1, then calls
    ''' SelSetArrays and SelEntDoneDo.
    ''' </summary>
    Sub SelKeep(ByVal oStm As oStmType, ByVal ThisDDe As Short, ByVal ThisIdx As Integer)

        Dim i As Integer

        oStm.SessionDTB.oSel.SelEnt = ThisDDe
        ' SelEnt is assigned first, so CheckSelSet is called with oStm already naming the entity,
        ' and before the counters move.
        CheckSelSet(oStm, 1, 0)
        oStm.SessionDTB.oSel.SelSetNr += 1
        oStm.SessionDTB.oSel.SelSetCur += 1

        i = oStm.SessionDTB.oSel.SelSetNr
        ' The first entry re-creates SelSet with slots 0..1. Later entries grow it with Preserve
        ' only when i passes the current upper bound, and slot 0 is never written.
        If i = 1 Then
            ReDim oStm.SessionDTB.oSel.SelSet(i)
        ElseIf i > UBound(oStm.SessionDTB.oSel.SelSet) Then
            ReDim Preserve oStm.SessionDTB.oSel.SelSet(i)
        End If
        With oStm.SessionDTB.oSel.SelSet(i)
            .SelNr = CShort(oStm.SessionDTB.oSel.SelSetCur)
            .ENT = oStm.SessionDTB.oSel.SelEnt
            .idx = ThisIdx
            .mode = 1
        End With
        oStm.SessionDTB.oSel.SelMode = 1                          '- Mode
        ' Instat is set to 1 to match the single kept element, and SelNEXList uses Instat to size
        ' its lists.
        oStm.SessionDTB.oEnt(oStm.SessionDTB.oSel.SelEnt).Instat = 1
        SelSetArrays(oStm, False)
        SelEntDoneDo(oStm)
    End Sub

    ''' <summary>
    ''' Converts a UserSelection into a 1-based index array (slot 0 left at 0) and forwards it to
    ''' the overload below, mapping EntityIdx through EntTbl. An empty list returns without touching
    ''' the selection state.
    ''' </summary>
    Sub SelKeepList(ByVal oStm As oStmType, ByVal UsrSel As UserSelection, Optional ByVal HereMode As UserSelectionMode = UserSelectionMode.ByCode)
        If UsrSel.ElementsList.Count = 0 Then Exit Sub
        Dim arr(UsrSel.ElementsList.Count) As Integer
        For IdxElmt = 1 To UsrSel.ElementsList.Count
            arr(IdxElmt) = UsrSel.ElementsList(IdxElmt - 1).ElementIdx
        Next
        SelKeepList(oStm, oStm.oDtb.EntTbl(UsrSel.EntityIdx), arr, HereMode)
    End Sub

    ''' <summary>
    ''' Appends every element of ListIdx(1..UBound) as SelSet entries that share one SelNr, the
    ''' given mode and a running order. Slot 0 is ignored, so an array holding only slot 0 changes
    ''' nothing.
    ''' </summary>
    Sub SelKeepList(ByVal oStm As oStmType, ByVal ThisDDe As Short, ByVal ListIdx() As Integer, Optional ByVal HereMode As UserSelectionMode = UserSelectionMode.ByCode)

        Dim i, wUB As Integer

        wUB = 0
        wUB = UBound(ListIdx)
        If wUB = 0 Then Exit Sub

        oStm.SessionDTB.oSel.SelEnt = ThisDDe
        oStm.SessionDTB.oSel.SelMode = HereMode
        CheckSelSet(oStm, oStm.SessionDTB.oSel.SelMode, 0)
        ' SelSet grows once for the whole batch. Entries are written at SelSetNr + i, and SelSetNr
        ' is advanced only after the loop, so the offsets stay relative to the old count.
        ReDim Preserve oStm.SessionDTB.oSel.SelSet(oStm.SessionDTB.oSel.SelSetNr + wUB)
        ' SelSetCur advances once per call, so all elements of this list share the same SelNr.
        oStm.SessionDTB.oSel.SelSetCur += 1

        For i = 1 To wUB
            With oStm.SessionDTB.oSel.SelSet(oStm.SessionDTB.oSel.SelSetNr + i)
                .SelNr = CShort(oStm.SessionDTB.oSel.SelSetCur)
                .ENT = ThisDDe
                .idx = ListIdx(i)
                .mode = oStm.SessionDTB.oSel.SelMode
                ' order records each entry's absolute position in SelSet.
                .order = oStm.SessionDTB.oSel.SelSetNr + i
            End With
        Next
        oStm.SessionDTB.oSel.SelSetNr += wUB
        ' Instat becomes the number of indices passed, with any repeated index counted again.
        oStm.SessionDTB.oEnt(oStm.SessionDTB.oSel.SelEnt).Instat = wUB             ' x ritornare bene le selezioni
        SelSetArrays(oStm, False)
        SelEntDoneDo(oStm)
    End Sub

#End Region

End Module
