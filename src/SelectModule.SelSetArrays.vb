' Keeps the selection state in SelA, a flat array where each entity owns slots SelIni+1 to SelEnd
' and item sIdx sits at SelIni - xMin + 1 + sIdx. An item is selected when its slot equals SelFlag
' of its tree, and each step in a non-zero tree raises that flag, so items at flag-1 are the prior
' result. SelSetArrays applies the latest SelSet group to SelEnt, then spreads it to the tree's
' other entities, either from the cached SelB array or through SelSetArraysRel. That walk fills
' one related entity per pass via SelSetArraysRel1 or SelSetArraysRel1k, and Instat and SelSingIdx
' track each marking.
Imports BoardSharedStructures.RequireState
Imports BoardAdapters
Partial Module SelectModule

    ''' <summary>
    ''' Restarts selection for one tree. With no current selection set it resets everything;
    ''' otherwise it resizes the arrays, puts the tree's flag back to its base value and rebuilds
    ''' the single-item fields of each displayed entity in that tree.
    ''' </summary>
    Sub SelResetTree(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wtree As Short)
        Dim i As Short
        Dim wD As Short

        oStm.SessionDTB.oSel.SelChange = -1
        If oStm.SessionDTB.oSel.SelSetCur = 0 Then
            'full table selection in a new object start
            SelResetAll(oStm, True)
            ' Set again after SelResetAll so the method always ends with SelChange at -1, whatever
            ' that call leaves.
            oStm.SessionDTB.oSel.SelChange = -1
            Exit Sub
        End If
        RedimArrays(oStm, wtree)

        ' Tree 0 always works at flag 1 (see SelSetArrays). The other trees restart from 0, so the
        ' next SelSetArrays call raises them to 1.
        If wtree = 0 Then
            oStm.SessionDTB.oSel.SelFlag(wtree) = 1
        Else
            oStm.SessionDTB.oSel.SelFlag(wtree) = 0
        End If
        CheckSelSet(oStm, 3, wtree)
        'ricalcolo minimo
        wD = oStm.oDtb.DspEntNr
        For i = 1 To wD
            If oStm.oDtb.DspEnt(i).Tree = wtree Then
                ' An entity with exactly one item has that item positioned on and recorded as the
                ' single selected value, together with its display text.
                If oStm.oDtb.DDe(oStm.oDtb.DspEnt(i).DDe).ItemNr = 1 Then
                    oStm.SessionDTB.oEnt(oStm.oDtb.DspEnt(i).DDe).Index = TYPES_DB.ENTindexEnum.idx
                    oStm.oDtb.ENT(oStm.oDtb.DspEnt(i).DDe).MoveFirst(oStm)
                    oStm.SessionDTB.oSel.SelSingIdx(oStm.oDtb.DspEnt(i).DDe) = oStm.SessionDTB.oEnt(oStm.oDtb.DspEnt(i).DDe).Sidx
                    oStm.SessionDTB.oSel.SelSingEst(oStm.oDtb.DspEnt(i).DDe) = NE0Display(oStm, oStm.oDtb.DspEnt(i).DDe)
                ElseIf wtree = 0 Then
                    If oStm.oDtb.DspEnt(i).DDe = oStm.SessionDTB.oSel.SelEnt Then
                        oStm.SessionDTB.oSel.SelSingIdx(oStm.oDtb.DspEnt(i).DDe) = 0
                        oStm.SessionDTB.oSel.SelSingEst(oStm.oDtb.DspEnt(i).DDe) = String.Empty
                    End If
                Else
                    ' In the other trees every multi-item entity is cleared.
                    oStm.SessionDTB.oSel.SelSingIdx(oStm.oDtb.DspEnt(i).DDe) = 0
                    oStm.SessionDTB.oSel.SelSingEst(oStm.oDtb.DspEnt(i).DDe) = String.Empty
                End If
            End If
        Next

    End Sub


    ''' <summary>
    ''' Applies the latest selection step on SelEnt to SelA, counts the result into Instat, and
    ''' propagates it to the rest of the tree. FromSecurity allows the SelB shortcut.
    ''' </summary>
    Public Sub SelSetArrays(ByVal oStm As COMMON_TYPES_NET.oStmType,
        Optional ByVal FromSecurity As Boolean = False)
        Dim i As Integer
        Dim k As Integer
        Dim w As Integer
        Dim wD As Short
        Dim wT As Short
        Dim wstep As Byte
        Dim wstart As Byte

        Try

            oStm.SessionDTB.oSel.RelsInLoop = 0

            ' One slot per entity index 0..DDeNr, kept in step with the entity count on every
            ' call.
            ReDim Preserve oStm.SessionDTB.oSel.SelSingIdx(oStm.oDtb.DDeNr)
            ReDim Preserve oStm.SessionDTB.oSel.SelSingEst(oStm.oDtb.DDeNr)

            wT = oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).Tree

            ' Change to the count i for each group entry: +1 when the group adds items, -1 when a
            ' removal step takes them out.
            wD = 1

            ' Tree 0 does not stack steps. Its flag stays 1 and each call rebuilds the SelEnt
            ' slots directly.
            If wT = 0 Then
                oStm.SessionDTB.oSel.SelFlag(wT) = 1
                ' A negative idx on the last entry marks a removal step. For removal, wstep 1
                ' keeps the current 1s and the group's items become 1-1=0. Otherwise the current
                ' 1s become 2 and the group items become 2-1=1; the count loop below then zeroes
                ' the 2s, leaving only the group selected.
                If (oStm.SessionDTB.oSel.SelSet(oStm.SessionDTB.oSel.SelSetNr).ENT = oStm.SessionDTB.oSel.SelEnt _
                        And oStm.SessionDTB.oSel.SelSet(oStm.SessionDTB.oSel.SelSetNr).idx < 0) Then
                    wstart = 1
                    wstep = 1
                Else
                    wstart = 1
                    wstep = 2
                End If
                For w = oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).SelIni + 1 _
                    To oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).SelEnd
                    If oStm.SessionDTB.oSel.SelA(w) = 1 Then
                        oStm.SessionDTB.oSel.SelA(w) = wstep
                    End If
                Next
                ' Walks back over the trailing SelSet entries that share SelEnt and the last
                ' entry's SelNr; these entries form the latest step. A SelNr of 0 only shows a
                ' message, and processing continues.
                For k = oStm.SessionDTB.oSel.SelSetNr To 1 Step -1
                    If oStm.SessionDTB.oSel.SelSet(k).ENT <> oStm.SessionDTB.oSel.SelEnt Then Exit For
                    If oStm.SessionDTB.oSel.SelSet(k).SelNr = 0 Then
                        Dim msg As String = "SelSetArray Error"
                        M_box(msg)
                    End If
                    If oStm.SessionDTB.oSel.SelSet(k).SelNr <> oStm.SessionDTB.oSel.SelSet(oStm.SessionDTB.oSel.SelSetNr).SelNr Then Exit For

                    ' Example: SelIni 100, xMin 1 and idx -3 give w 3 and slot 100-1+1+3 = 103.
                    w = Math.Abs(oStm.SessionDTB.oSel.SelSet(k).idx)
                    oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).SelIni - oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).xMin + 1 + w) = wstep - wstart
                Next
                ' Counts the slots left at 1, which is the size of the new selection.
                i = 0
                For w = oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).SelIni + 1 To oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).SelEnd
                    If oStm.SessionDTB.oSel.SelA(w) = 1 Then
                        i = i + 1
                    ElseIf oStm.SessionDTB.oSel.SelA(w) = 2 Then
                        oStm.SessionDTB.oSel.SelA(w) = 0
                    End If
                Next
            Else
                ' The flag is a Byte. At 250, SelRicala is called and the flag restarts at 1
                ' before the increment, keeping it below 255.
                If oStm.SessionDTB.oSel.SelFlag(wT) = 250 Then
                    SelRicala(oStm, wT)
                    oStm.SessionDTB.oSel.SelFlag(wT) = 1
                End If

                ' New level: items still at the old flag value now count as the previous result.
                oStm.SessionDTB.oSel.SelFlag(wT) += 1
                'update instat
                If oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).SelectDisabled = False Then
                    For w = 1 To oStm.oDtb.DspEntNr
                        If oStm.oDtb.DDe(oStm.oDtb.DspEnt(w).DDe).Tree = wT Then
                            oStm.SessionDTB.oEnt(oStm.oDtb.DspEnt(w).DDe).Instat = 0
                        End If
                    Next
                End If

                wstep = oStm.SessionDTB.oSel.SelFlag(wT)
                ' A removal step first promotes the whole previous result while counting it, then
                ' puts the group's entries back to wstep-1, with i dropping by one each. For an
                ' add step, wstart stays 0 and wD stays 1, so each group item goes to wstep and i
                ' rises by one. For example, flag 4 becomes 5 and two entries give i = 2.
                If (oStm.SessionDTB.oSel.SelSet(oStm.SessionDTB.oSel.SelSetNr).ENT = oStm.SessionDTB.oSel.SelEnt _
                        And oStm.SessionDTB.oSel.SelSet(oStm.SessionDTB.oSel.SelSetNr).idx < 0) Then
                    wstart = 1
                    wD = -1
                    For w = oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).SelIni + 1 To oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).SelEnd
                        If oStm.SessionDTB.oSel.SelA(w) = wstep - 1 Then
                            i = i + 1
                            oStm.SessionDTB.oSel.SelA(w) = wstep
                        End If
                    Next
                End If
                For k = oStm.SessionDTB.oSel.SelSetNr To 1 Step -1
                    If oStm.SessionDTB.oSel.SelSet(k).ENT <> oStm.SessionDTB.oSel.SelEnt Then Exit For
                    If oStm.SessionDTB.oSel.SelSet(k).SelNr = 0 Then
                        Dim msg As String = "SelSetArray Error"
                        M_box(msg)
                    End If
                    If oStm.SessionDTB.oSel.SelSet(k).SelNr <> oStm.SessionDTB.oSel.SelSet(oStm.SessionDTB.oSel.SelSetNr).SelNr Then Exit For
                    w = Math.Abs(oStm.SessionDTB.oSel.SelSet(k).idx)

                    i += wD

                    oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).SelIni - oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).xMin + 1 + w) = wstep - wstart
                Next
            End If
            ' Instat of SelEnt receives the count i. SelSingIdx is cleared and refilled only when
            ' the count is exactly one.
            oStm.SessionDTB.oEnt(oStm.SessionDTB.oSel.SelEnt).Instat = i
            oStm.SessionDTB.oSel.SelSingIdx(oStm.SessionDTB.oSel.SelEnt) = 0
            ' The single selected slot is turned back into an item index: slot 103 with SelIni 100
            ' and xMin 1 gives 103-100+1-1 = 3.
            If i = 1 Then
                For w = oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).SelIni + 1 To oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).SelEnd
                    If oStm.SessionDTB.oSel.SelA(w) = oStm.SessionDTB.oSel.SelFlag(wT) Then
                        oStm.SessionDTB.oSel.SelSingIdx(oStm.SessionDTB.oSel.SelEnt) = w - oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).SelIni + oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).xMin - 1
                        Exit For
                    End If
                Next
            End If
            ' Disabled entities, and (below) tree 0, stop here without touching related entities.
            If oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).SelectDisabled Then Exit Sub
            If oStm.oDtb.DDrNr > 1 Then
                BruciaEnt(oStm)
            End If

            If oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).Tree = 0 Then
                'selection in a related entity: if it's the tree column then
                'the names are al filled at the start up of the tree
                'as all the names can't appear quickly enogh and only the first 
                'part of them is displayed and exported to the last level data view
                Exit Sub
            End If

            ' SLK_SelB guards the user's SelB while it is read. The cached path runs only when it
            ' is enabled, requested, present and sized like SelA, because it is indexed with
            ' SelA's slots.
            SyncLock oStm.oUsr.SLK_SelB
                If TYPES_DB.DB10params.UserSecurityCache AndAlso FromSecurity AndAlso Not IsNothing(oStm.oUsr.SelB) AndAlso
                        UBound(oStm.SessionDTB.oSel.SelA) = UBound(oStm.oUsr.SelB) Then
                    SelSetArraysRelSct(oStm, wT)
                Else
                    SelSetArraysRel(oStm)
                    ' The relation walk flagged a pass in which no entity could be chosen, so the
                    ' tree's selection is restarted.
                    If oStm.SessionDTB.oSel.RelsInLoop Then
                        SelResetTree(oStm, wT)
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            ' The rethrow keeps the original stack trace.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Propagates to each other entity of the tree from the user's SelB array. An item stays in
    ''' only if it was in the previous result (flag-1) and its SelB slot is 1. Instat and DDeInstat
    ''' receive the count, and SelSingIdx is written only when the count is 1; otherwise it keeps
    ''' its earlier value.
    ''' </summary>
    Private Sub SelSetArraysRelSct(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal wTree As Short)
        'Set Relations for the current selected tree
        'the readers of the relatiuos tables are taken from the SEC relations
        'and assumes that the loops is cut at the Board preparation
        'if thre are more than one SEC relations, the are all passed.

        Dim instat As Integer
        Dim iLcl1 As Integer
        Dim selector As Byte
        Dim wDDe As Short

        ' Entity indexes start at 11 here. SelEnt is skipped because SelSetArrays has already set
        ' it.
        For wDDe = 11 To oStm.oDtb.DDeNr
            If wDDe = oStm.SessionDTB.oSel.SelEnt Then Continue For
            selector = oStm.SessionDTB.oSel.SelFlag(wTree)
            If oStm.oDtb.DDe(wDDe).Tree <> wTree Then Continue For
            instat = 0
            Dim singidx As Integer = 0
            For sIdx As Integer = oStm.oDtb.DDe(wDDe).xMin To oStm.oDtb.DDe(wDDe).xMax
                ' Same slot formula as SelA elsewhere: SelIni 100, xMin 1 and sIdx 3 give 103.
                iLcl1 = oStm.oDtb.DDe(wDDe).SelIni - oStm.oDtb.DDe(wDDe).xMin + 1 + sIdx
                If oStm.SessionDTB.oSel.SelA(iLcl1) = selector - 1 AndAlso oStm.oUsr.SelB(iLcl1) = 1 Then
                    singidx = sIdx
                    instat += 1
                    oStm.SessionDTB.oSel.SelA(iLcl1) = selector
                End If
            Next
            oStm.SessionDTB.oEnt(wDDe).Instat = instat
            oStm.SessionDTB.DDeInstat(wDDe) = instat
            If instat = 1 Then
                oStm.SessionDTB.oSel.SelSingIdx(wDDe) = singidx
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks the relation table outward from SelEnt, one pass per newly reached entity, until no
    ''' displayed entity of the tree with items is left unreached. Each pass picks an unreached
    ''' entity fromK related to a reached entity fromT, collects fromK's other relations into
    ''' SelRelSet, and fills them all in one sweep.
    ''' </summary>
    Public Sub SelSetArraysRel(ByVal oStm As COMMON_TYPES_NET.oStmType, Optional ByRef FromSparsity As Boolean = False)
        'Set Relations for the current selected tree
        'the readers of the relatiuos tables are taken from the REL relations 
        'assuming that the loops is cut at the Board preparation
        'if thre are more than one REL relations, they are all passed.

        Dim selset As Short
        Dim wstep As Short
        Dim fromK As Short
        Dim fromT As Short
        Dim mkamount As Short
        Dim wR As Short
        Dim wE As Short
        Dim DDePos As Short
        Dim i1 As Short
        Dim wD1 As Short
        Dim wD2 As Short
        Dim wM As Short
        Dim wT As Short
        Dim wR0 As Short
        Dim wR1 As Short

        ' wLas(e) marks entities already reached. It is sized to DDeNr so entity indexes address
        ' it directly.
        Dim wLas(oStm.oDtb.DDeNr) As Boolean

        wT = oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).Tree
        wD2 = oStm.oDtb.DspEntNr
        For wD1 = 1 To wD2
            If oStm.oDtb.DDe(oStm.oDtb.DspEnt(wD1).DDe).Tree = wT Then
                wLas(oStm.oDtb.DspEnt(wD1).DDe) = False
            End If
        Next

        wLas(oStm.SessionDTB.oSel.SelEnt) = True

        While True
            wM += 1
            ' Guard: the walk stops silently after 9000 passes.
            If wM = 9000 Then Exit Sub

            ' 30000 is the "none found" sentinel for both vpos minima.
            wR0 = 30000
            wR1 = 30000

            fromK = 0
            fromT = 0
            DDePos = 0
            For wD1 = 1 To wD2

                ' A candidate is unreached, in the tree, has items, and has a relation whose idxl
                ' is its own idx and whose idxm side is already reached. The lowest vpos on the
                ' idxl side wins, with ties going to the later one. Among one candidate's
                ' relations, the lowest vpos on the reached side picks fromT and the offset.
                If oStm.oDtb.DspEnt(wD1).Tree = wT _
                        And wLas(oStm.oDtb.DspEnt(wD1).DDe) = False _
                        And oStm.oDtb.DDe(oStm.oDtb.DspEnt(wD1).DDe).ItemNr > 0 Then
                    For wR = 1 To oStm.oDtb.DDrNr
                        If oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDr(wR).idxl)).ItemNr > 0 _
                            And oStm.oDtb.DDr(wR).idxl = oStm.oDtb.DspEnt(wD1).idx _
                            And wLas(oStm.oDtb.EntTbl(oStm.oDtb.DDr(wR).idxm)) = True _
                            AndAlso wR0 >= oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDr(wR).idxl)).vpos Then
                            wR0 = oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDr(wR).idxl)).vpos
                            ' A new candidate restarts the reached-side minimum, so its first
                            ' relation is always taken.
                            If fromK <> oStm.oDtb.DspEnt(wD1).DDe Then
                                wR1 = 30000
                            End If
                            If wR1 > oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDr(wR).idxm)).vpos Then
                                wR1 = oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDr(wR).idxm)).vpos
                                fromK = oStm.oDtb.DspEnt(wD1).DDe
                                fromT = oStm.oDtb.EntTbl(oStm.oDtb.DDr(wR).idxm)
                                DDePos = oStm.oDtb.DDr(wR).offs
                            End If
                        End If
                    Next
                End If
            Next

            ' First pass only: if no entity points at a reached one, look for relations that start
            ' at SelEnt and end at an unreached entity. SelEnt then becomes fromK, the last match
            ' wins, and 29999 records the hit.
            If wM = 1 And wR0 = 30000 Then
                For wD1 = 1 To wD2
                    If oStm.oDtb.DspEnt(wD1).Tree = wT _
                            And wLas(oStm.oDtb.DspEnt(wD1).DDe) = False _
                            And oStm.oDtb.DDe(oStm.oDtb.DspEnt(wD1).DDe).ItemNr > 0 Then
                        For i1 = 1 To oStm.oDtb.DDrNr
                            If oStm.oDtb.DDr(i1).idxl = oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).idx _
                                    And oStm.oDtb.DDr(i1).idxm = oStm.oDtb.DDe(oStm.oDtb.DspEnt(wD1).DDe).idx Then
                                wR0 = 29999
                                fromK = oStm.SessionDTB.oSel.SelEnt
                                fromT = oStm.oDtb.EntTbl(oStm.oDtb.DDr(i1).idxm)
                                DDePos = oStm.oDtb.DDr(i1).offs
                            End If
                        Next
                    End If
                Next
            End If

            ' CInt avoids Short overflow, since 30000 + 30000 = 60000 is beyond 32767. A sum below
            ' 60000 with no fromK means a sentinel was lowered without an entity being chosen.
            If fromK = 0 And CInt(wR0) + wR1 < 60000 Then
                oStm.SessionDTB.oSel.RelsInLoop = True
            End If

            If fromK <> 0 Then
                wE = 0
                ' SelRelSet lists the other unreached entities one relation away from fromK. They
                ' are marked reached now, so they are filled in this same pass by following the
                ' stored offsets.
                Erase oStm.SessionDTB.oSel.SelRelSet
                For wD1 = 1 To oStm.oDtb.DDrNr
                    If oStm.oDtb.DDr(wD1).idxl = oStm.oDtb.DDe(fromK).idx _
                            And wLas(oStm.oDtb.EntTbl(oStm.oDtb.DDr(wD1).idxm)) = False _
                            And oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDr(wD1).idxm)).ItemNr > 0 Then
                        wE += 1
                        ReDim Preserve oStm.SessionDTB.oSel.SelRelSet(wE)
                        oStm.SessionDTB.oSel.SelRelSet(wE).less = fromK
                        oStm.SessionDTB.oSel.SelRelSet(wE).more = oStm.oDtb.EntTbl(oStm.oDtb.DDr(wD1).idxm)
                        oStm.SessionDTB.oSel.SelRelSet(wE).offs = oStm.oDtb.DDr(wD1).offs
                        wLas(oStm.SessionDTB.oSel.SelRelSet(wE).more) = True
                    End If
                Next
                wLas(fromK) = True
                wLas(fromT) = True
                ' mkamount becomes nonzero only for the narrowing fill with SelSetArraysRel1k.
                ' That needs SelMode 1, more than one set, fromK other than SelEnt, and an earlier
                ' step (smaller SelNr) on an entity of the same tree. FromSparsity forces SelMode
                ' 1 with the list-based fill.
                If FromSparsity Then
                    mkamount = 0
                    oStm.SessionDTB.oSel.SelMode = 1
                ElseIf oStm.SessionDTB.oSel.SelSetCur > 1 And Not fromK = oStm.SessionDTB.oSel.SelEnt _
                            And oStm.SessionDTB.oSel.SelMode = 1 Then
                    wstep = oStm.SessionDTB.oSel.SelSet(oStm.SessionDTB.oSel.SelSetNr).SelNr
                    For selset = oStm.SessionDTB.oSel.SelSetNr To 1 Step -1
                        If oStm.SessionDTB.oSel.SelSet(selset).ENT <> 0 Then
                            If oStm.SessionDTB.oSel.SelSet(selset).SelNr < wstep _
                                    And oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelSet(selset).ENT).Tree = oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).Tree Then
                                mkamount = -1
                                Exit For
                            End If
                        End If
                    Next
                End If
                If mkamount <> 0 Then
                    SelSetArraysRel1k(oStm, fromK, fromT, DDePos)
                Else
                    SelSetArraysRel1(oStm, fromK, fromT, DDePos)
                End If


                ' Another pass is needed while any displayed entity of the tree with items is
                ' still unreached; otherwise the loop ends.
                For wD1 = 1 To oStm.oDtb.DspEntNr
                    If oStm.oDtb.DDe(oStm.oDtb.DspEnt(wD1).DDe).Tree = wT _
                            And wLas(oStm.oDtb.DspEnt(wD1).DDe) = False _
                            And oStm.oDtb.DDe(oStm.oDtb.DspEnt(wD1).DDe).ItemNr > 0 Then
                        Continue While
                    End If
                Next
            End If
            Exit While
        End While
    End Sub


    ''' <summary>
    ''' Narrowing fill of wless by scanning all its items. An item in the previous result (flag-1)
    ''' is kept when its related wmore item, read at offset wOffs, is in wmore's current selection.
    ''' The same record then pushes its SelRelSet neighbours through SelSetArraysRel2k.
    ''' </summary>
    Sub SelSetArraysRel1k(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wless As Short, ByRef wmore As Short, ByRef wOffs As Short)
        Dim RelSetUb As Integer
        Dim i As Integer ' index OF THE KEY table
        Dim Idx As Integer 'dde index of the relation
        Dim relSetSlot As Short

        RelSetUb = GetUbRelSet(oStm)
        oStm.SessionDTB.oEnt(wless).Index = TYPES_DB.ENTindexEnum.idx

        For i = oStm.oDtb.DDe(wless).xMin To oStm.oDtb.DDe(wless).xMax

            ' SelStatusQuery compares against the tree flag, so lowering the flag by one for the
            ' call tests for the previous level. Both branches raise it back.
            oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).Tree) -= 1

            If SelStatusQuery(oStm, wless, i) Then

                oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).Tree) += 1
                oStm.oDtb.ENT(wless).BIdxSeek(oStm, i)
                ' No record for this index, so there is nothing to follow.
                If oStm.SessionDTB.oEnt(wless).NoMatch Then Continue For
                If SelStatusQuery(oStm, wmore, oStm.oDtb.ENT(wless).B_RelMoreGet(oStm, wOffs)) Then

                    SelSetArraysRel2k(oStm, i, wless, wless)
                    If RelSetUb > 0 Then
                        For relSetSlot = 1 To RelSetUb
                            Idx = oStm.oDtb.ENT(wless).B_RelMoreGet(oStm, oStm.SessionDTB.oSel.SelRelSet(relSetSlot).offs)
                            SelSetArraysRel2k(oStm, Idx, wless, oStm.SessionDTB.oSel.SelRelSet(relSetSlot).more)
                        Next
                    End If
                End If
            Else
                oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).Tree) += 1
            End If
        Next


    End Sub



    ''' <summary>
    ''' Fills wless from the items selected in wmore. Each selected wmore item lists its related
    ''' wless items, which are marked with SelSetArraysRel2k in SelMode 1 (narrowing) or with
    ''' SelSetArraysRel2t otherwise (widening). A marked item also marks its SelRelSet neighbours.
    ''' </summary>
    Public Sub SelSetArraysRel1(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wless As Short, ByRef wmore As Short, ByRef wOffs As Short)
        'wless is sel by this procedure (wmore is sel as starting point of the relation)
        Dim RelSetUb As Integer
        Dim i As Integer ' index of the Key table
        Dim k As Integer
        Dim L As Integer 'dde index of the relation
        Dim I2 As Integer
        Dim wEst() As Integer
        Dim wN As Integer
        Dim relSetSlot As Short

        RelSetUb = GetUbRelSet(oStm)

        If wless <> oStm.SessionDTB.oSel.SelEnt Then
            SelListSet(oStm, wmore)
            ' With no selected item in wmore, nothing can be related.
            If oStm.SessionDTB.oEnt(wmore).Instat = 0 Then Exit Sub
            For k = 1 To UBound(oStm.SessionDTB.oSel.SelList)
                oStm.oDtb.ENT(wless).GetListRelated(oStm, wOffs, oStm.SessionDTB.oSel.SelList(k), wEst, wN)
                For i = 1 To wN
                    I2 = wEst(i)
                    ' RelPickup is cleared before the call so that it reports only whether this
                    ' item was newly promoted.
                    If oStm.SessionDTB.oSel.SelMode = 1 Then
                        oStm.SessionDTB.oSel.RelPickup = 0
                        SelSetArraysRel2k(oStm, I2, wless, wless)
                    Else
                        SelSetArraysRel2t(oStm, I2, wless, wless)
                    End If

                    ' In mode 1, neighbours are followed only for newly picked items, so an item
                    ' reached twice is followed once. In mode 2 they are always followed.
                    If (RelSetUb > 0 _
                        And (oStm.SessionDTB.oSel.RelPickup Or oStm.SessionDTB.oSel.SelMode = 2)) Then
                        oStm.oDtb.ENT(wless).BIdxSeek(oStm, wEst(i))
                        For relSetSlot = 1 To RelSetUb
                            L = oStm.oDtb.ENT(wless).B_RelMoreGet(oStm, oStm.SessionDTB.oSel.SelRelSet(relSetSlot).offs)
                            If L > 0 Then
                                If oStm.SessionDTB.oSel.SelMode = 1 Then
                                    SelSetArraysRel2k(oStm, L, wless, oStm.SessionDTB.oSel.SelRelSet(relSetSlot).more)
                                Else
                                    SelSetArraysRel2t(oStm, L, wless, oStm.SessionDTB.oSel.SelRelSet(relSetSlot).more)
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            Exit Sub
        End If

        ' Here wless is SelEnt itself (the first-pass fallback). Its items are already set, so
        ' only its SelRelSet neighbours are filled from each selected item.
        SelListSet(oStm, oStm.SessionDTB.oSel.SelEnt)

        oStm.SessionDTB.oEnt(wless).Index = TYPES_DB.ENTindexEnum.idx

        For k = 1 To UBound(oStm.SessionDTB.oSel.SelList)
            oStm.oDtb.ENT(wless).BIdxSeek(oStm, oStm.SessionDTB.oSel.SelList(k))
            If oStm.SessionDTB.oEnt(wless).NoMatch = False And RelSetUb > 0 Then
                For relSetSlot = 1 To RelSetUb
                    L = oStm.oDtb.ENT(wless).B_RelMoreGet(oStm, oStm.SessionDTB.oSel.SelRelSet(relSetSlot).offs)
                    If L > 0 Then
                        If oStm.SessionDTB.oSel.SelMode = 1 Then
                            SelSetArraysRel2k(oStm, L, wless, oStm.SessionDTB.oSel.SelRelSet(relSetSlot).more)
                        Else
                            SelSetArraysRel2t(oStm, L, wless, oStm.SessionDTB.oSel.SelRelSet(relSetSlot).more)
                        End If
                    End If
                Next
            End If
        Next

    End Sub

    ''' <summary>
    ''' Narrowing mark: the wmore item is promoted only if it sits at the previous level, flag-1,
    ''' and RelPickup tells the caller whether it was. An index of 0 means there is no related item.
    ''' </summary>
    Private Sub SelSetArraysRel2k(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wIdx As Integer, ByRef wless As Short, ByRef wmore As Short)
        Dim wT As Short
        Dim wSelFl As Byte

        If wIdx = 0 Then Exit Sub


        wT = oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).Tree
        wSelFl = oStm.SessionDTB.oSel.SelFlag(wT) - 1

        oStm.SessionDTB.oSel.RelPickup = 0
        If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wmore).SelIni - oStm.oDtb.DDe(wmore).xMin + 1 + wIdx) = wSelFl Then
            oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wmore).SelIni - oStm.oDtb.DDe(wmore).xMin + 1 + wIdx) = wSelFl + 1
            oStm.SessionDTB.oSel.RelPickup = True
        End If
        If oStm.SessionDTB.oSel.RelPickup Then
            ' Instat counts promotions. SelSingIdx holds the item while the count is 1 and becomes
            ' 0 once the count grows.
            oStm.SessionDTB.oEnt(wmore).Instat += 1
            If oStm.SessionDTB.oEnt(wmore).Instat = 1 Then
                oStm.SessionDTB.oSel.SelSingIdx(wmore) = wIdx
            Else
                oStm.SessionDTB.oSel.SelSingIdx(wmore) = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Widening mark: any wmore item below the current flag is raised to it, so items outside the
    ''' previous result can join. Instat and SelSingIdx are updated as in SelSetArraysRel2k.
    ''' </summary>
    Private Sub SelSetArraysRel2t(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wIdx As Integer, ByRef wless As Short, ByRef wmore As Short)
        Dim wT As Short
        Dim wsel As Byte

        If wIdx = 0 Then Exit Sub

        wT = oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).Tree
        wsel = oStm.SessionDTB.oSel.SelFlag(wT)

        If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wmore).SelIni - oStm.oDtb.DDe(wmore).xMin + 1 + wIdx) < wsel Then
            'if it is not in the selection
            oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wmore).SelIni - oStm.oDtb.DDe(wmore).xMin + 1 + wIdx) = wsel
            'remember.....it.is.IN.
            oStm.SessionDTB.oEnt(wmore).Instat += 1
            If oStm.SessionDTB.oEnt(wmore).Instat = 1 Then
                oStm.SessionDTB.oSel.SelSingIdx(wmore) = wIdx
            Else
                oStm.SessionDTB.oSel.SelSingIdx(wmore) = 0
            End If
        End If
    End Sub


    ''' <summary>
    ''' True when item sIdx of wDDe is at its tree's current flag. An index outside xMin..xMax
    ''' returns False.
    ''' </summary>
    Function SelStatusQuery(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wDDe As Short, ByRef sIdx As Integer) As Boolean

        If sIdx < oStm.oDtb.DDe(wDDe).xMin Or sIdx > oStm.oDtb.DDe(wDDe).xMax Then Exit Function

        Return oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wDDe).SelIni - oStm.oDtb.DDe(wDDe).xMin + 1 + sIdx) = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(wDDe).Tree)

    End Function

    ''' <summary>
    ''' Marks item sIdx of wDDe at its tree's current flag. Indexes outside xMin..xMax are ignored.
    ''' </summary>
    Sub SetStatusQuery(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wDDe As Short, ByRef sIdx As Integer)

        If sIdx < oStm.oDtb.DDe(wDDe).xMin Or sIdx > oStm.oDtb.DDe(wDDe).xMax Then Exit Sub

        oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wDDe).SelIni - oStm.oDtb.DDe(wDDe).xMin + 1 + sIdx) = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(wDDe).Tree)

    End Sub

End Module
