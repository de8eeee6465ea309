' Keeps the selection set consistent with the database's entity relation graph, and lays that
' graph out as a diagram. DiagramCalc reduces the DDr relations to direct links and places every
' DDe entity in a tree with a row (vpos) and a horizontal fraction (hpos). It then fills the Tree
' summaries, recomputes the replication flags and ends by calling DspEntSet, which flattens the
' layout into the DspEnt display list. CheckSelSet filters and renumbers SelSet entries in one of
' several modes, and reads the Tree values DiagramCalc writes. SelLancio runs CheckSelSet in mode
' 5 and then calls SelSetArrays once per run of entries, while SelSetCompareToLast checks SelSet
' against a saved clsSelPark snapshot.
#Region "Imports"

Imports COMMON_TYPES_NET
Imports BoardSharedStructures.Shared1
Imports System.Linq
Imports BEng.TYPES_DB
Imports BEng.TYPES_DREAD

#End Region

Partial Module SelectModule


#Region "Public Members"

    ''' <summary>
    ''' Rebuilds SelSet in place, keeping only the entries whose verdict hh is non-zero for the mode
    ''' in azione, then renumbering SelNr into consecutive groups. azione -1 keeps every entry. A
    ''' value with no Case (0 or 4, for example) keeps none and empties the set. azione is ByRef but
    ''' is never assigned here, and any exception is caught and ignored.
    ''' </summary>
    Public Sub CheckSelSet(ByVal oStm As oStmType,
                           ByRef azione As Short, Optional ByVal wtree As Short = 0S)

        Dim w, sl, s, www, NewItemsNr, hh As Short
        Dim NewSelSet() As selsetType

        Try
            ' wtree 0 means "use the tree of the current SelEnt", so this relies on DDe.Tree
            ' having been filled by DiagramCalc.
            If (wtree = 0) Then wtree = oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).Tree

            ' Mode 1 does nothing at all when another entity in the same tree already has an entry
            ' with negative idx; SelSet is then left untouched.
            If (azione = 1) Then
                w = oStm.SessionDTB.oSel.SelSetNr
                sl = 1
                Do While (sl <= w)
                    If (oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelSet(sl).ENT).Tree = wtree) AndAlso (oStm.SessionDTB.oSel.SelSet(sl).idx < 0) AndAlso (oStm.SessionDTB.oSel.SelSet(sl).ENT <> oStm.SessionDTB.oSel.SelEnt) Then Exit Sub
                    sl = sl + 1
                Loop
            End If

            If (oStm.SessionDTB.oSel.SelSetNr > 0) Then
                ' Sized to the old count, the most that can be kept; like SelSet it is used
                ' 1-based, so slot 0 stays unused.
                ReDim NewSelSet(oStm.SessionDTB.oSel.SelSetNr)

                w = oStm.SessionDTB.oSel.SelSetNr
                sl = 1
                Do While (sl <= w)
                    ' hh is the verdict: 0 drops the entry and any non-zero value keeps it.
                    hh = 0S

                    Select Case (azione)
                        Case -1
                            hh = -1S

                        ' Mode 1 drops SelEnt's own entries, and any entity on the idxm side of a
                        ' DDr whose idxl side is SelEnt (both mapped through EntTbl). Every other
                        ' entity is kept. Example: with a relation SelEnt→E, an entry for E is
                        ' dropped while one for an unrelated F stays.
                        Case 1S
                            If (oStm.SessionDTB.oSel.SelSet(sl).ENT <> oStm.SessionDTB.oSel.SelEnt) Then
                                hh = -1S
                                www = oStm.oDtb.DDrNr
                                s = 1
                                Do While (s <= www)
                                    If (oStm.oDtb.EntTbl(oStm.oDtb.DDr(s).idxl) = oStm.SessionDTB.oSel.SelEnt And oStm.oDtb.EntTbl(oStm.oDtb.DDr(s).idxm) = oStm.SessionDTB.oSel.SelSet(sl).ENT) Then
                                        hh = 0S
                                        Exit Do
                                    End If
                                    s = s + 1
                                Loop
                            End If

                        ' Modes 2 and 3 keep entries whose entity lies in a tree other than wtree
                        ' and drop those inside it. With wtree 0, every entity other than SelEnt
                        ' is also kept, whatever its tree.
                        Case 2S, 3S
                            If (wtree = 0 And oStm.SessionDTB.oSel.SelSet(sl).ENT <> oStm.SessionDTB.oSel.SelEnt) Or
                               (oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelSet(sl).ENT).Tree <> wtree) Then
                                hh = -1S
                            End If

                        ' Mode 5 always keeps entries with mode 0 and idx 0, recording their
                        ' entity once in BasedOnInstatZeroDDe. Other entries survive only when
                        ' ExistsThisItem returns a value that converts to a non-zero Short.
                        Case 5S
                            If ((oStm.SessionDTB.oSel.SelSet(sl).mode = 0 AndAlso oStm.SessionDTB.oSel.SelSet(sl).idx = 0)) Then
                                hh = -1S
                                If (Not oStm.SessionDTB.BasedOnInstatZeroDDe.Contains(oStm.SessionDTB.oSel.SelSet(sl).ENT)) Then
                                    oStm.SessionDTB.BasedOnInstatZeroDDe.Add(oStm.SessionDTB.oSel.SelSet(sl).ENT)
                                End If
                            Else
                                hh = CType(ExistsThisItem(oStm, oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelSet(sl).ENT).idx, oStm.SessionDTB.oSel.SelSet(sl).idx), Short)
                            End If

                        ' Mode 6 keeps only entries whose entity is in tree 1: CType(True, Short)
                        ' is -1 and False is 0.
                        Case 6S
                            hh = CType((oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelSet(sl).ENT).Tree = 1S), Short)

                        ' Mode 7 drops SelEnt's own entries (hh stays 0) and keeps the others only
                        ' when ExistsThisItem gives a non-zero value.
                        Case 7S
                            If (oStm.SessionDTB.oSel.SelSet(sl).ENT <> oStm.SessionDTB.oSel.SelEnt) Then

                                '######### begin QUESTO INVECE VA BENISSIMO !!!!!!!!!!!!! lo hidden E' MANTENUTO
                                hh = CType(ExistsThisItem(oStm, oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelSet(sl).ENT).idx,
                                      oStm.SessionDTB.oSel.SelSet(sl).idx), Short)
                                '######### end

                            End If

                        ' Mode 8 mirrors mode 1 with the direction swapped: an entity is dropped
                        ' when a DDr has SelEnt on its idxm side and that entity on its idxl side.
                        Case 8S
                            If (oStm.SessionDTB.oSel.SelSet(sl).ENT = oStm.SessionDTB.oSel.SelEnt) Then
                                hh = 0S
                            Else
                                hh = -1S
                                www = oStm.oDtb.DDrNr
                                s = 1
                                Do While (s <= www)
                                    If (oStm.oDtb.EntTbl(oStm.oDtb.DDr(s).idxm) = oStm.SessionDTB.oSel.SelEnt And oStm.oDtb.EntTbl(oStm.oDtb.DDr(s).idxl) = oStm.SessionDTB.oSel.SelSet(sl).ENT) Then
                                        hh = 0S
                                        Exit Do
                                    End If
                                    s = s + 1
                                Loop
                            End If

                    End Select

                    ' Kept entries are copied in their original order. order becomes the new
                    ' position, while SelNr is carried over unchanged so the groups can be
                    ' renumbered below.
                    If (hh <> 0) Then
                        NewItemsNr = NewItemsNr + 1S
                        NewSelSet(NewItemsNr).SelNr = oStm.SessionDTB.oSel.SelSet(sl).SelNr
                        NewSelSet(NewItemsNr).ENT = oStm.SessionDTB.oSel.SelSet(sl).ENT
                        NewSelSet(NewItemsNr).idx = oStm.SessionDTB.oSel.SelSet(sl).idx
                        NewSelSet(NewItemsNr).mode = oStm.SessionDTB.oSel.SelSet(sl).mode
                        NewSelSet(NewItemsNr).order = NewItemsNr
                    End If

                    sl = sl + 1S
                Loop
            End If '- SelSetNr>0

            ' When nothing is kept, including an empty input set, SelSet becomes Nothing with
            ' count 0, so callers must test SelSetNr before indexing.
            If (NewItemsNr = 0) Then
                oStm.SessionDTB.oSel.SelSet = Nothing
                oStm.SessionDTB.oSel.SelSetNr = 0
                Exit Sub
            End If
            ' ReDim without Preserve discards the old entries, so from here on NewSelSet holds the
            ' only copy.
            ReDim oStm.SessionDTB.oSel.SelSet(NewItemsNr)
            oStm.SessionDTB.oSel.SelSetNr = NewItemsNr

            ' Group numbers are made dense: a new number starts whenever the original SelNr
            ' differs from that of the previous kept entry. Example: kept SelNr 2, 2, 5, 5, 9
            ' become 1, 1, 2, 2, 3.
            hh = 1
            w = oStm.SessionDTB.oSel.SelSetNr
            sl = 1

            Do While (sl <= w)
                If (sl > 1) Then
                    If (NewSelSet(sl).SelNr <> NewSelSet(sl - 1S).SelNr) Then hh = hh + 1S
                End If
                oStm.SessionDTB.oSel.SelSet(sl).SelNr = hh
                oStm.SessionDTB.oSel.SelSet(sl).ENT = NewSelSet(sl).ENT
                oStm.SessionDTB.oSel.SelSet(sl).idx = NewSelSet(sl).idx
                oStm.SessionDTB.oSel.SelSet(sl).mode = NewSelSet(sl).mode
                oStm.SessionDTB.oSel.SelSet(sl).order = sl
                sl = sl + 1S
            Loop
            ' SelSetCur ends as the highest group number, which is the last group.
            oStm.SessionDTB.oSel.SelSetCur = hh

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns true if no item has been added or deleted to the SelSet
    ''' </summary>
    ''' <param name="oStm"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SelSetCompareToLast(ByVal oStm As oStmType, selLast As clsSelPark) As Boolean

        Dim wRes As Boolean

        Try

            ' A missing snapshot, or one taken on a database with a different DbNam, counts as
            ' changed.
            If (selLast Is Nothing) Then Return False
            If (oStm.oDtb.DbNam <> selLast.DbNam) Then Return False

            ' Two empty sets compare equal without SelSetBk being touched.
            If (oStm.SessionDTB.oSel.SelSetNr = 0) AndAlso (selLast.SelSetNrBk = 0) Then Return True
            If (oStm.SessionDTB.oSel.SelSetNr <> selLast.SelSetNrBk) Then Return False

            ' Fields are compared at the same 1-based positions, so the same entries in a
            ' different order count as a change; the loop stops at the first mismatch.
            wRes = True
            For Index As Integer = 1 To oStm.SessionDTB.oSel.SelSetNr
                wRes = wRes And (oStm.SessionDTB.oSel.SelSet(Index).SelNr = selLast.SelSetBk(Index).SelNr)
                wRes = wRes And (oStm.SessionDTB.oSel.SelSet(Index).ENT = selLast.SelSetBk(Index).ENT)
                wRes = wRes And (oStm.SessionDTB.oSel.SelSet(Index).idx = selLast.SelSetBk(Index).idx)
                wRes = wRes And (oStm.SessionDTB.oSel.SelSet(Index).mode = selLast.SelSetBk(Index).mode)
                wRes = wRes And (oStm.SessionDTB.oSel.SelSet(Index).order = selLast.SelSetBk(Index).order)
                If Not wRes Then Exit For
            Next

            Return wRes

        Catch ex As Exception
            ' Any exception during the comparison reports a change rather than equality.
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Lays out the entity graph from scratch: DDe Tree, vpos, hpos, indn and order are all reset
    ''' below, so nothing from an earlier call survives. The later steps depend on the earlier ones,
    ''' in this order: direct links, tree assignment, row normalisation, horizontal ranks, then Tree
    ''' summaries.
    ''' </summary>
    Public Sub DiagramCalc(ByVal oStm As oStmType)
        Dim rtype() As readRtype
        Dim rnrr, fir, sec, er, va, uhi, ne, hne As Short
        Dim ri1, ri2 As Short
        Dim isucc As Boolean


        rnrr = oStm.oDtb.DDrNr
        fir = 1S
        ' A relation l→m is kept only if no other relation from l reaches some er that has a
        ' relation er→m, so links implied by a two-step path are left out; longer paths are not
        ' checked. Example: with A→B, B→C and A→C, A→C is dropped and rtype holds A→B and B→C.
        Do While (fir <= rnrr)
            ri1 = oStm.oDtb.DDr(fir).idxl
            ri2 = oStm.oDtb.DDr(fir).idxm
            isucc = False
            For sec = 1S To oStm.oDtb.DDrNr
                If (sec <> fir And oStm.oDtb.DDr(sec).idxl = ri1) Then
                    er = oStm.oDtb.DDr(sec).idxm
                    isucc = False
                    For va = 1S To oStm.oDtb.DDrNr
                        If (va <> sec And oStm.oDtb.DDr(va).idxl = er And oStm.oDtb.DDr(va).idxm = ri2) Then
                            isucc = True
                            Exit For
                        End If
                    Next va
                    If (isucc) Then Exit For
                End If
            Next sec
            If (Not isucc) Then
                'generico rdp trovato
                ne = ne + 1S
                ReDim Preserve rtype(ne)
                rtype(ne).less = ri1
                rtype(ne).more = ri2
            End If

            fir = fir + 1S
        Loop
        ' hne is the number of direct links in rtype, which is used 1-based; from here on ne is
        ' reused as a plain counter.
        hne = ne

        ' esta marks entities already placed. It is indexed by DDe position, whereas rtype stores
        ' idx values that EntTbl maps back to positions.
        Dim esta(oStm.oDtb.DDeNr) As Boolean

        For fir = 1S To oStm.oDtb.DDeNr
            oStm.oDtb.DDe(fir).Tree = 0
            oStm.oDtb.DDe(fir).vpos = 0
            oStm.oDtb.DDe(fir).hpos = 0
            esta(fir) = False
            oStm.oDtb.DDe(fir).indn = 0S
            oStm.oDtb.DDe(fir).order = 0S

        Next fir
        'costanti esterne
        ne = 0S
        ' Entities in no direct link are placed now. Those past position 10 go to tree 0, stacked
        ' one per row with vpos 1, 2, 3 and so on. Positions 1 to 10 with no items go to tree -9.
        ' Positions 1 to 10 that hold items but have no link stay unplaced, so each becomes its
        ' own tree below.
        For fir = 1S To oStm.oDtb.DDeNr
            For sec = 1S To hne
                If (oStm.oDtb.DDe(fir).idx = rtype(sec).less Or oStm.oDtb.DDe(fir).idx = rtype(sec).more) Then
                    GoTo limbo01
                End If
            Next
            If (fir > 10) Then
                ne = ne + 1S
                oStm.oDtb.DDe(fir).Tree = 0S
                oStm.oDtb.DDe(fir).vpos = ne
                oStm.oDtb.DDe(fir).hpos = 0.3F
                esta(fir) = True
                oStm.oDtb.DDe(fir).indn = 0S
                oStm.oDtb.DDe(fir).order = 0S
            ElseIf (oStm.oDtb.DDe(fir).ItemNr = 0) Then
                oStm.oDtb.DDe(fir).Tree = -9S
                oStm.oDtb.DDe(fir).vpos = 1S
                oStm.oDtb.DDe(fir).hpos = 0.3F
                esta(fir) = True
                oStm.oDtb.DDe(fir).indn = 0S
                oStm.oDtb.DDe(fir).order = 0S
            End If
limbo01:
        Next
        ' er keeps the tree-0 count for levels(0).
        er = ne

        'tree variabili ed’ema interne
        va = 0S
        ' Each round seeds a new tree with the first unplaced entity at vpos 0, then Fase2 spreads
        ' that tree across direct links until a full pass places nothing more. The Do ends when no
        ' unplaced entity is left to seed.
        Do
            For fir = 1S To oStm.oDtb.DDeNr
                If (Not esta(fir)) Then
                    va = va + 1S
                    oStm.oDtb.DDe(fir).vpos = 0S
                    esta(fir) = True
                    oStm.oDtb.DDe(fir).Tree = va
                    GoTo Fase2
                End If
            Next fir
            Exit Do
Fase2:
            ne = 0S
            ' A child (more side) sits one row below its placed parent, and a parent one row above
            ' its placed child, so vpos can go negative. Example: seeding B at 0 with links A→B
            ' and B→C puts A at -1 and C at 1.
            For fir = 1S To oStm.oDtb.DDeNr
                If (Not esta(fir)) Then
                    uhi = oStm.oDtb.DDe(fir).idx
                    For sec = 1S To hne
                        If (rtype(sec).less = uhi And esta(oStm.oDtb.EntTbl(rtype(sec).more))) Then
                            esta(fir) = True
                            oStm.oDtb.DDe(fir).Tree = va
                            oStm.oDtb.DDe(fir).vpos = CType(oStm.oDtb.DDe(oStm.oDtb.EntTbl(rtype(sec).more)).vpos - 1, Short)
                            ne = ne + 1S
                            Exit For
                        ElseIf (rtype(sec).more = uhi And esta(oStm.oDtb.EntTbl(rtype(sec).less))) Then
                            esta(fir) = True
                            oStm.oDtb.DDe(fir).Tree = va
                            oStm.oDtb.DDe(fir).vpos = CType(oStm.oDtb.DDe(oStm.oDtb.EntTbl(rtype(sec).less)).vpos + 1, Short)
                            ne = ne + 1S
                            Exit For
                        End If
                    Next sec
                End If
            Next fir
            If (ne > 0) Then GoTo Fase2
        Loop

        ' TreeNr counts only the seeded trees. Tree 0 is not included in it but still gets slot 0
        ' in levels and in Tree.
        oStm.oDtb.TreeNr = va
        'calcolo profonditÓ tree
        If (va = 1 And er > 0) Then oStm.oDtb.TreeNr = 1S
        Dim levels() As Short
        ReDim levels(oStm.oDtb.TreeNr)
        ' levels(0) holds the tree-0 entity count, since that tree is a single column of rows
        ' rather than a layered graph.
        If (oStm.oDtb.TreeNr > -1) Then levels(0) = er
        ' Each real tree is shifted so its top row becomes 1, and levels records how many rows it
        ' spans. Example: vpos -1, 0, 1 give levels 3 and become 1, 2, 3.
        For fir = 0S To oStm.oDtb.TreeNr
            If (fir <> 0) Then
                va = -10000
                uhi = +10000
                For sec = 1S To oStm.oDtb.DDeNr
                    If (oStm.oDtb.DDe(sec).Tree = fir) Then
                        If (oStm.oDtb.DDe(sec).vpos > va) Then va = oStm.oDtb.DDe(sec).vpos
                        If (oStm.oDtb.DDe(sec).vpos < uhi) Then uhi = oStm.oDtb.DDe(sec).vpos
                    End If
                Next sec
                levels(fir) = CType(va - uhi + 1, Short)
                For sec = 1S To oStm.oDtb.DDeNr
                    If (oStm.oDtb.DDe(sec).Tree = fir) Then oStm.oDtb.DDe(sec).vpos = CType(oStm.oDtb.DDe(sec).vpos - uhi + 1, Short)
                Next sec
            End If
        Next fir

        'composizione arrays contemporanei
        Dim linec(), cola() As Short
        Dim bis As Short

        ' hpos is worked out row by row: linec lists the entities on row sec and cola those on row
        ' sec+1. Each row ends with hpos = rank/(count+1), spreading its entities evenly between 0
        ' and 1. A tree with a single row is skipped, so its hpos stays at the 0 set by the reset.
        For fir = 0S To oStm.oDtb.TreeNr
            If (fir <> 0) Then
                For sec = 1S To levels(fir) - 1S
                    ne = 0S
                    For er = 1S To oStm.oDtb.DDeNr
                        If (oStm.oDtb.DDe(er).Tree = fir And oStm.oDtb.DDe(er).vpos = sec) Then
                            ne = ne + 1S
                            ReDim Preserve linec(ne)
                            linec(ne) = er
                            ' Row 1 is ranked in DDe order. Example: three entities get 1, 2, 3
                            ' here and 0.25, 0.5, 0.75 after the division below.
                            If (sec = 1S) Then oStm.oDtb.DDe(er).hpos = CType(ne, Short)
                        End If
                    Next er
                    If (sec = 1S) Then
                        For va = 1S To UBound(linec)
                            oStm.oDtb.DDe(linec(va)).hpos = oStm.oDtb.DDe(linec(va)).hpos / (UBound(linec) + 1)
                        Next va
                    End If
                    ne = 0S
                    For er = 1S To oStm.oDtb.DDeNr
                        If (oStm.oDtb.DDe(er).Tree = fir And oStm.oDtb.DDe(er).vpos = sec + 1S) Then
                            ne = ne + 1S
                            ReDim Preserve cola(ne)
                            cola(ne) = er
                        End If
                    Next er
                    ' Each child on the next row is numbered in the order its direct parents are
                    ' met on the current row. A child with several parents keeps the number from
                    ' the last match, which can leave gaps.
                    ne = 0S
                    For bis = 1S To UBound(linec)
                        For er = 1S To UBound(cola)
                            For va = 1S To hne
                                If (rtype(va).less = oStm.oDtb.DDe(linec(bis)).idx And rtype(va).more = oStm.oDtb.DDe(cola(er)).idx) Then
                                    ne = ne + 1S
                                    oStm.oDtb.DDe(cola(er)).hpos = CType(ne, Short)
                                    Exit For
                                End If
                            Next va
                        Next er
                    Next bis
                    ' Children with no direct parent on the row above are numbered after all the
                    ' others.
                    For er = 1S To UBound(cola)
                        If (oStm.oDtb.DDe(cola(er)).hpos = 0) Then
                            ne = ne + 1S
                            oStm.oDtb.DDe(cola(er)).hpos = ne
                        End If
                    Next er
                    ' Closes the gaps: scanning values 1, 2, 3 upward, each child is renumbered by
                    ' its rank, so values 2 and 3 become 1 and 2. The scan ends once every child
                    ' is ranked, with 30000 as a hard bound.
                    ne = 0S
                    bis = 1S
                    Do
                        For er = 1S To UBound(cola)
                            If (oStm.oDtb.DDe(cola(er)).hpos = bis) Then
                                ne = ne + 1S
                                oStm.oDtb.DDe(cola(er)).hpos = ne
                            End If
                            If (ne = UBound(cola)) Then Exit Do
                        Next er
                        If (ne = UBound(cola)) Then Exit Do
                        bis = bis + 1S
                    Loop While (bis <= 30000)
                    ' Same spreading as row 1: rank/(count+1).
                    For er = 1S To UBound(cola)
                        oStm.oDtb.DDe(cola(er)).hpos = oStm.oDtb.DDe(cola(er)).hpos / (UBound(cola) + 1)
                    Next er
                Next sec
            End If
        Next fir

        For fir = 1S To oStm.oDtb.DDeNr
            esta(fir) = False
        Next fir

        ' Tree and SelFlag get slots 0 to TreeNr, and Tree(0) is left with default values. entbase
        ' ends as the last entity in DDe order on the tree's top row, and entities as its member
        ' count.
        ReDim oStm.oDtb.Tree(oStm.oDtb.TreeNr)
        ReDim oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.TreeNr)

        For fir = 0S To oStm.oDtb.TreeNr
            If (fir <> 0) Then
                oStm.oDtb.Tree(fir).levels = levels(fir)
                ne = 0S
                For sec = 1S To oStm.oDtb.DDeNr
                    If (oStm.oDtb.DDe(sec).Tree = fir And oStm.oDtb.DDe(sec).vpos <= 1) Then
                        oStm.oDtb.Tree(fir).entbase = sec
                    End If
                    If (oStm.oDtb.DDe(sec).Tree = fir) Then ne = ne + 1S
                Next sec

                oStm.oDtb.Tree(fir).entities = ne

            End If
        Next fir

        'STABILISCE SE E'REPLICATO

        If (oStm.oDtb.HasReplication) Then

            ' The flag is cleared and set again for each variable name found to be replicated. DDv
            ' entries sharing a nam form one group only while they are adjacent.
            oStm.oDtb.HasReplication = False

            Dim st, tr, indr As Short
            Dim Index1, Index2 As Short
            Dim var As String = String.Empty


            ' Index1 walks group starts. At the end of a group it is set to Index2 - 1, so Next
            ' lands on the first entry of the next name, or past DDvNr.
            For Index1 = 1S To oStm.oDtb.DDvNr
                If (var <> oStm.oDtb.DDv(Index1).nam) Then

                    var = oStm.oDtb.DDv(Index1).nam
                    ' st tracks original dimensions and tr replicated ones: -7 means no tree
                    ' recorded yet, and -8 means conflicting trees were seen.
                    st = -7S
                    tr = -7S
                    Dim condrep As Boolean : condrep = False
                    For Index2 = Index1 To oStm.oDtb.DDvNr
                        If (var <> oStm.oDtb.DDv(Index2).nam) Then Exit For
                        For sec = 1S To oStm.oDtb.DDv(Index2).Dims.nrd
                            indr = oStm.oDtb.DDv(Index2).Dims.DDe(sec)
                            ' Any dimension entity with an idxOriginal or idxReplicated link marks
                            ' the variable name as replicated and ends the scan of that entry's
                            ' dimensions.
                            If (oStm.oDtb.DDe(indr).idxOriginal > 0S OrElse oStm.oDtb.DDe(indr).idxReplicated > 0S) Then
                                condrep = True
                                Exit For
                            End If
                            If (oStm.oDtb.DDe(indr).Tree = 0S) Then  'neutral
                                If (oStm.oDtb.DDe(indr).idxOriginal > 0S) Then '4.1.33B
                                    If (st = -7S) Then  'set st = item tree
                                        st = oStm.oDtb.DDe(indr).Tree
                                    End If
                                    For ne = sec + 1S To oStm.oDtb.DDv(Index2).Dims.nrd
                                        If (oStm.oDtb.DDe(indr).idxOriginal = oStm.oDtb.DDe(oStm.oDtb.DDv(Index2).Dims.DDe(ne)).idx) Then
                                            st = -8S 'A1
                                            Exit For
                                        End If
                                    Next ne
                                ElseIf (oStm.oDtb.DDe(indr).idxReplicated > 0S) Then '4.1.33B
                                    If (tr = -7S) Then  'set tr = item tree
                                        tr = oStm.oDtb.DDe(indr).Tree
                                    End If
                                    For ne = sec + 1S To oStm.oDtb.DDv(Index2).Dims.nrd
                                        If (oStm.oDtb.DDe(indr).idxReplicated = oStm.oDtb.DDe(oStm.oDtb.DDv(Index2).Dims.DDe(ne)).idx) Then
                                            tr = -8S 'A1
                                            Exit For
                                        End If
                                    Next ne
                                End If
                            Else
                                If (oStm.oDtb.DDe(indr).idxOriginal > 0S) Then '4.1.33B
                                    If (st = -7S) Then  'set st = item tree
                                        st = oStm.oDtb.DDe(indr).Tree
                                    ElseIf (st <> oStm.oDtb.DDe(indr).Tree) Then
                                        st = -8S 'A2
                                        Exit For
                                    End If
                                End If
                                If (oStm.oDtb.DDe(indr).idxReplicated > 0S) Then '4.1.33B
                                    If (tr = -7S) Then  'set tr = item tree
                                        tr = oStm.oDtb.DDe(indr).Tree
                                    ElseIf (tr <> oStm.oDtb.DDe(indr).Tree) Then
                                        tr = -8S 'A2
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    Next Index2
                    ' When the group counts as replicated, every DDv entry with that name is
                    ' marked PD_Trasposable and HasReplication is set.
                    If ((condrep) OrElse (((st <> 1S) And (st <> -7S) And (tr = -7S)) OrElse ((st = -7S) And (tr <> 1S) And (tr <> -7S)))) Then
                        oStm.oDtb.HasReplication = True
                        For va = Index1 To oStm.oDtb.DDvNr
                            If (var <> oStm.oDtb.DDv(va).nam) Then Exit For
                            oStm.oDtb.DDv(va).PD_Trasposable = True
                        Next va
                    End If
                    Index1 = Index2 - 1S
                End If
            Next Index1

        End If

        ' HasReplication is then replaced by CheckReplication's result, so the loop above matters
        ' afterwards through the PD_Trasposable marks it leaves.
        oStm.oDtb.HasReplication = NetDatabase.CheckReplication(oStm.oDtb)

        ' DspEntSet reads the Tree, levels and vpos values computed above, so it must run last.
        Call DspEntSet(oStm)

    End Sub

    ''' <summary>
    ''' Builds DspEnt in display order. The entities at positions 1 to 10 that hold items come
    ''' first, with 7 leading; then entities from 11 up, tree by tree and row by row; then the
    ''' tree-0 entities. Positions 1 to 10 are forced into tree 1, overriding what DiagramCalc
    ''' assigned.
    ''' </summary>
    Public Sub DspEntSet(ByVal oStm As oStmType)

        Dim eno, j, sl, w As Short
        Dim est1() As Short
        ReDim est1(10)

        w = 0S
        ' est1(j) is -1 when position j has items and 0 otherwise. w counts the empty positions,
        ' so DspEnt loses one slot per empty fixed position. Example: DDeNr 15 with two empty
        ' positions gives rows 1 to 13.
        For j = 1S To 10S
            est1(j) = CType(oStm.oDtb.DDe(j).ItemNr > 0, Short)
            If (Not est1(j)) Then w = w + 1S
        Next j
        ReDim oStm.oDtb.DspEnt(CType(oStm.oDtb.DDeNr - w, Short))
        w = 0S

        ' Position 7, when it holds items, is always the first row and is shown without indent.
        If (est1(7) <> 0S) Then
            oStm.oDtb.DspEnt(1).DDe = 7
            oStm.oDtb.DspEnt(1).idx = oStm.oDtb.DDe(7).idx
            oStm.oDtb.DspEnt(1).est = oStm.oDtb.DDe(7).est
            oStm.oDtb.DspEnt(1).Tree = 1
            oStm.oDtb.DDe(7).Tree = 1S
            w = 1S
        End If

        For j = 1S To 10S
            ' j <> 7 becomes -1 or 0 and is And-ed bitwise with est1(j), so only positions other
            ' than 7 that hold items pass. Every row except the first gets a two-space indent.
            If ((CType(j <> 7, Short)) And est1(j)) <> 0S Then
                w = w + 1S
                oStm.oDtb.DspEnt(w).DDe = j
                oStm.oDtb.DspEnt(w).idx = oStm.oDtb.DDe(j).idx
                If (w = 1S) Then
                    oStm.oDtb.DspEnt(w).est = oStm.oDtb.DDe(j).est
                Else
                    oStm.oDtb.DspEnt(w).est = "  " + oStm.oDtb.DDe(j).est
                End If
                oStm.oDtb.DspEnt(w).Tree = 1
                oStm.oDtb.DDe(j).Tree = 1S
            End If
        Next j

        ' Tree members are listed row by row, and only top-row entities are shown unindented.
        For eno = 1S To oStm.oDtb.TreeNr
            For sl = 1S To oStm.oDtb.Tree(eno).levels
                For j = 11S To oStm.oDtb.DDeNr
                    If (oStm.oDtb.DDe(j).Tree = eno And oStm.oDtb.DDe(j).vpos = sl) Then
                        w = w + 1S
                        oStm.oDtb.DspEnt(w).Tree = eno
                        oStm.oDtb.DspEnt(w).DDe = j
                        oStm.oDtb.DspEnt(w).idx = oStm.oDtb.DDe(j).idx
                        If (oStm.oDtb.DDe(j).vpos <= 1S) Then
                            oStm.oDtb.DspEnt(w).est = oStm.oDtb.DDe(j).est
                        Else
                            oStm.oDtb.DspEnt(w).est = "  " + oStm.oDtb.DDe(j).est
                        End If
                    End If
                Next j
            Next sl
        Next eno

        For j = 11S To oStm.oDtb.DDeNr
            If (oStm.oDtb.DDe(j).Tree = 0S) Then
                w = w + 1S
                oStm.oDtb.DspEnt(w).Tree = 0S
                oStm.oDtb.DspEnt(w).DDe = j
                oStm.oDtb.DspEnt(w).idx = oStm.oDtb.DDe(j).idx
                oStm.oDtb.DspEnt(w).est = oStm.oDtb.DDe(j).est
            End If
        Next j

        ' DspEntNr is taken from the array bound set at the top, not from the number of rows
        ' written.
        oStm.oDtb.DspEntNr = CType(UBound(oStm.oDtb.DspEnt), Short)

    End Sub

    ''' <summary>
    ''' Tidies the selection, then hands it to SelSetArrays run by run. With wRedim the selection is
    ''' reset through SelResetAll; otherwise a non-empty set is filtered by CheckSelSet in mode 5.
    ''' </summary>
    Public Sub SelLancio(ByVal oStm As oStmType, ByVal wRedim As Boolean)

        Dim i, w As Short

        Try
            If (wRedim) Then
                SelResetAll(oStm, False)
            ElseIf (oStm.SessionDTB.oSel.SelSetNr > 0) Then
                CheckSelSet(oStm, 5S)
            End If

            If (oStm.SessionDTB.oSel.SelSetNr = 0) Then Exit Sub

            ' A run ends where the next entry has a different entity, or where idx > 0 differs
            ' between this entry and the next. At each run end, SelEnt is set to that entity and
            ' SelSetNr is cut to i, so SelSetArrays sees only entries 1 to i. Example: (ENT 3, idx
            ' 2), (3, 5), (4, 0) end runs at 2 and 3.
            w = oStm.SessionDTB.oSel.SelSetNr
            Dim wnidx As Integer
            Dim succ As Boolean = (oStm.SessionDTB.oSel.SelSet(1).idx > 0)
            For i = 1S To w
                ' For the last entry wnidx is 0, so the run ends whenever its entity is not 0;
                ' succ keeps its value from the previous step.
                If (i = w) Then
                    wnidx = 0
                Else
                    wnidx = oStm.SessionDTB.oSel.SelSet(i + 1S).ENT
                    succ = (oStm.SessionDTB.oSel.SelSet(i + 1S).idx > 0)
                End If

                If ((oStm.SessionDTB.oSel.SelSet(i).ENT <> wnidx) Or ((oStm.SessionDTB.oSel.SelSet(i).idx > 0) = (Not succ))) Then
                    oStm.SessionDTB.oSel.SelEnt = oStm.SessionDTB.oSel.SelSet(i).ENT
                    oStm.SessionDTB.oSel.SelSetNr = i
                    SelSetArrays(oStm, False)
                End If
            Next i
            oStm.SessionDTB.oSel.SelSetNr = w
        Catch ex As Exception
        Finally
            ' Restoring the full count in Finally keeps SelSet's count intact even if SelSetArrays
            ' throws. On the early exit above, w is still 0, which matches the empty set.
            oStm.SessionDTB.oSel.SelSetNr = w
        End Try

    End Sub

#End Region

End Module
