' Ordering, resetting and walking the per-session selection state, then running jobs over every
' combination of selected items. Each entity owns a contiguous slice SelIni+1..SelEnd of the
' shared SelA array, and an item counts as selected when its slot equals the SelFlag of the
' entity's tree. RedimArrays lays out those slices, and SelListSet, SelectTo and SelJOBexec read
' them. SelJOBexec builds JOBents from the target variable's dimensions and reaches JOB_00.JOBexec
' through SelJOBexecDo or directly, wrapping each call in SelPush "JobKeep"/"Pop". SelSetOrder and
' SelEntDoneDo reorder and compact the SelSet list.
Imports TSO = BEng_TSO
Imports STRU = COMMON_TYPES_D
Imports BoardSharedStructures

Partial Friend Module SelectModule
    ''' <summary>
    ''' Sorts SelSet by its order field, then renumbers it, but only when every entry has a nonzero
    ''' order. After sorting, order is set to the new position for entries with idx &gt; 0 and to 0
    ''' otherwise. SelNr groups runs of entries that share ENT and the same selected state (idx &gt;
    ''' 0). Example: sorted ENT 5,5,7 all with idx &gt; 0 gives SelNr 1,1,2 and SelSetCur 2.
    ''' </summary>
    Public Sub SelSetOrder(ByVal oStm As COMMON_TYPES_NET.oStmType)
        With oStm.SessionDTB.oSel 'gestico order: 
        If .SelSetNr = 0 Then Exit Sub
        Dim s, i As Short
        Dim x As Short
        Dim [Type] As Integer
        Dim Newtype As TYPES_DB.selsetType()
        Dim Min As Short
        Dim Max As Short
        Dim index As Short
        Dim LastEnt As Integer
        Dim LastWasSel As Boolean

        ' A single unordered entry aborts the whole reorder, so a partially ordered list stays
        ' untouched.
        For s = 1 To .SelSetNr
            If .SelSet(s).order = 0 Then Exit Sub
        Next
        '
        For i = 1 To .SelSetNr
            If Max = 0 Or Max < .SelSet(i).order Then Max = .SelSet(i).order
            If Min = 0 Or Min > .SelSet(i).order Then Min = .SelSet(i).order
        Next
        If Min = 0 Or Max = 0 Then Exit Sub
        ' Newtype is 1-based like SelSet, so slot 0 stays unused.
        ReDim Newtype(.SelSetNr)
        Try 'catturata dopo 
            ' Scans order values Min..Max and takes the first entry for each value, so gaps are
            ' skipped. Duplicate orders leave index below SelSetNr, and the exit just after this
            ' loop then leaves SelSet unchanged (orders 1,1,2 give index 2 against 3 entries).
            For i = Min To Max
                For s = 1 To .SelSetNr
                    If .SelSet(s).order = i Then
                        index += 1
                        Newtype(index) = .SelSet(s)
                        Exit For
                    End If
                Next
            Next
            '
            If index <> .SelSetNr Then Exit Sub
            '
            s = 0 'indice di ciascuna Rubrica 
            i = 0 'comando ! 
            [Type] = 0
            If .SelSetNr > 0 Then
                ' Seeding from the first entry means only an ENT change can open group 1, because
                ' [Type] starts at 0.
                LastWasSel = (Newtype(1).idx > 0)
            End If
            For x = 1 To .SelSetNr
                .SelSet(x) = Newtype(x)
                If .SelSet(x).idx > 0 Then
                    .SelSet(x).order = x
                Else
                    .SelSet(x).order = 0
                End If
                ' A new group starts whenever the entity or the selected state differs from the
                ' previous entry.
                If .SelSet(x).ENT <> [Type] Or (.SelSet(x).idx > 0) <> LastWasSel Then i += 1
                .SelSet(x).SelNr = i
                [Type] = .SelSet(x).ENT
                LastWasSel = (.SelSet(x).idx > 0)
            Next
            ' The last group number becomes the current set.
            .SelSetCur = i 'Sopravvive SelCollZero
        Catch ex As Exception
        End Try
        Try
            If Not IsNothing(Newtype) Then Array.Clear(Newtype, 0, Newtype.Length)
        Catch ex As Exception
        End Try
        End With
    End Sub

    Public Sub SelRicalaAll(oStm As COMMON_TYPES_NET.oStmType)
        Dim i As Short
        For i = 0 To oStm.oDtb.TreeNr
            ' Tree 0 is never recomputed; flags above 1 mark trees whose marks are normalised back
            ' to flag 1.
            If i <> 0 And oStm.SessionDTB.oSel.SelFlag(i) > 1 Then
                Call SelRicala(oStm, i)
                oStm.SessionDTB.oSel.SelFlag(i) = 1
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rewrites the SelA slots of every laid-out entity in tree wtree. Slots equal to the tree's
    ''' current flag become 1 and all others become 0, so the caller can then set the flag to 1 and
    ''' keep the same selection.
    ''' </summary>
    Public Sub SelRicala(oStm As COMMON_TYPES_NET.oStmType, ByRef wtree As Short)
        Dim DDeCnt As Short
        Dim x As Integer
        Dim y As Integer
        Dim SelFlagOld As Byte
        SelFlagOld = oStm.SessionDTB.oSel.SelFlag(wtree)
        '
        For DDeCnt = 1 To oStm.oDtb.DDeNr
            If oStm.oDtb.DDe(DDeCnt).Tree = wtree And oStm.oDtb.DDe(DDeCnt).SelEnd > 0 Then
                For x = oStm.oDtb.DDe(DDeCnt).SelIni + 1 To oStm.oDtb.DDe(DDeCnt).SelEnd
                    If oStm.SessionDTB.oSel.SelA(x) = SelFlagOld Then
                        oStm.SessionDTB.oSel.SelA(x) = 1
                    Else
                        oStm.SessionDTB.oSel.SelA(x) = 0
                    End If
                Next x
            End If
        Next DDeCnt
    End Sub
    ''' <summary>
    ''' OneTree = -10 rebuilds the whole layout and SelA; 0 selects every item of the current SelEnt
    ''' if it is in tree 0; any other value clears all slots of that tree. Errors jump to ErrEnd, so
    ''' a failure can leave the work half done.
    ''' </summary>
    Public Sub RedimArrays(oStm As COMMON_TYPES_NET.oStmType, ByRef OneTree As Short)
        Dim DDeCnt As Short
        Dim y As Integer
        Dim x As Integer
        '
        On Error GoTo ErrEnd
        '
        If OneTree = -10 Then
            'solo reset!
            y = 0
            '
            For DDeCnt = 1 To oStm.oDtb.DDeNr
                ' Entities with no items, or in tree -9, get no slice and keep their previous
                ' SelIni/SelEnd.
                If oStm.oDtb.DDe(DDeCnt).ItemNr > 0 And oStm.oDtb.DDe(DDeCnt).Tree <> -9 Then
                    oStm.oDtb.DDe(DDeCnt).SelIni = y
                    ' Slices are packed back to back. Example: xMin 1..3 gives SelIni 0, SelEnd 3;
                    ' the next entity with xMin 5..6 gets SelIni 3, SelEnd 5. Item i then sits at
                    ' SelIni - xMin + 1 + i.
                    y += oStm.oDtb.DDe(DDeCnt).xMax - oStm.oDtb.DDe(DDeCnt).xMin + 1
                    oStm.oDtb.DDe(DDeCnt).SelEnd = y
                    Call RedimArraysSub(oStm, DDeCnt)
                End If
            Next DDeCnt
            ' SelA is re-created after all slices are known, so every slot starts at 0 and index 0
            ' is unused.
            ReDim oStm.SessionDTB.oSel.SelA(y)
            For DDeCnt = 1 To oStm.oDtb.DDeNr
                ' Tree 0 entities start fully marked with 1.
                If oStm.oDtb.DDe(DDeCnt).Tree = 0 Then
                    For x = oStm.oDtb.DDe(DDeCnt).SelIni + 1 To oStm.oDtb.DDe(DDeCnt).SelEnd
                        oStm.SessionDTB.oSel.SelA(x) = 1
                    Next
                End If
            Next DDeCnt
        ElseIf OneTree = 0 Then
            DDeCnt = oStm.SessionDTB.oSel.SelEnt
            ' Relies on SelIni/SelEnd from an earlier -10 layout; nothing is laid out here.
            If oStm.oDtb.DDe(DDeCnt).SelEnd > 0 And oStm.oDtb.DDe(DDeCnt).Tree = OneTree Then
                For x = oStm.oDtb.DDe(DDeCnt).SelIni + 1 To oStm.oDtb.DDe(DDeCnt).SelEnd
                    oStm.SessionDTB.oSel.SelA(x) = 1
                Next x
                Call RedimArraysSub(oStm, DDeCnt)
            End If
        Else
            For DDeCnt = 1 To oStm.oDtb.DDeNr
                If oStm.oDtb.DDe(DDeCnt).SelEnd > 0 And oStm.oDtb.DDe(DDeCnt).Tree = OneTree Then
                    For x = oStm.oDtb.DDe(DDeCnt).SelIni + 1 To oStm.oDtb.DDe(DDeCnt).SelEnd
                        oStm.SessionDTB.oSel.SelA(x) = 0
                    Next x
                    Call RedimArraysSub(oStm, DDeCnt)
                End If
            Next DDeCnt
        End If
        '
ErrEnd:
        ' Reached both normally and after an error.
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Returns an Include selection listing the selected item numbers of the current SelEnt.
    ''' Returns Nothing when nothing is selected, when every item is selected, or on an exception.
    ''' </summary>
    Public Function SelectTo(oStm As COMMON_TYPES_NET.oStmType) As UserSelection
        Dim UboundSet As Short
        Dim Sel As New UserSelection
        Sel.Mode = UserSelectionMode.Include
        Sel.EntityIdx = oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).idx
        ' Marks the selection as changed and switches to mode 2 before the list is rebuilt.
        oStm.SessionDTB.oSel.SelChange = -1
        oStm.SessionDTB.oSel.SelMode = 2
        ' Fills SelList as a 1-based list, so its upper bound equals the number of selected items.
        SelListSet(oStm, oStm.SessionDTB.oSel.SelEnt)
        Dim i As Short
        Dim UboundList As Integer
        Call CheckSelSet(oStm, 2, 0)
        Try
            UboundList = UBound(oStm.SessionDTB.oSel.SelList, 1)
            If UboundList = 0 Then Exit Function
            ' Fewer selected items than ItemNr means a true subset; a full selection is returned
            ' as Nothing.
            Dim IsPartial As Boolean = UboundList < oStm.oDtb.DDe(oStm.SessionDTB.oSel.SelEnt).ItemNr
            If oStm.SessionDTB.oSel.SelSetNr > 0 Then
                UboundSet = CShort(UBound(oStm.SessionDTB.oSel.SelSet, 1))
            End If
            ' Grows SelSet by the list length while keeping existing entries.
            ReDim Preserve oStm.SessionDTB.oSel.SelSet(UboundSet + UboundList)
            For i = 1 To UboundList
                If IsPartial Then
                    Dim Element As New UserSelectionElement
                    Element.ElementIdx = oStm.SessionDTB.oSel.SelList(i)
                    Sel.ElementsList.Add(Element)
                End If
            Next
            If IsPartial Then
                SelectTo = Sel
            Else
                SelectTo = Nothing
            End If
        Catch ex As Exception
            SelectTo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Compacts SelSet in place, keeping entries with ENT &gt; 0 and idx &lt;&gt; 0. It then
    ''' rebuilds SelEntDone with one entry per run of equal ENT values. Example: ENT 4,4,7,4 gives
    ''' SelEntDone 4,7,4.
    ''' </summary>
    Public Sub SelEntDoneDo(oStm As COMMON_TYPES_NET.oStmType)
        Try
            With oStm.SessionDTB.oSel
                .SelEntDone = Nothing
                If .SelSetNr = 0 Then Exit Sub
                Dim LastEnt, i As Short
                Dim Cnt As Short = 0
                For i = 1 To .SelSetNr
                    ' Copies SelNr, ENT, idx and mode only; order in the kept slots stays whatever
                    ' was already there.
                    If .SelSet(i).ENT > 0 And .SelSet(i).idx <> 0 Then
                        Cnt += 1
                        .SelSet(Cnt).SelNr = .SelSet(i).SelNr
                        .SelSet(Cnt).ENT = .SelSet(i).ENT
                        .SelSet(Cnt).idx = .SelSet(i).idx
                        .SelSet(Cnt).mode = .SelSet(i).mode
                        ' After the loop this holds the SelNr of the last kept entry.
                        .SelSetCur = .SelSet(Cnt).SelNr
                    End If
                Next
                .SelSetNr = Cnt
                ' With nothing kept the array is not trimmed; only SelSetNr becomes 0.
                If .SelSetNr > 0 Then
                    ReDim Preserve .SelSet(.SelSetNr)
                End If
                Cnt = 0
                LastEnt = 0
                For i = 1 To .SelSetNr
                    ' Compares only with the previous entry, so an entity reappearing later is
                    ' listed again.
                    If .SelSet(i).ENT > 0 And .SelSet(i).ENT <> LastEnt Then
                        LastEnt = .SelSet(i).ENT
                        Cnt += 1
                        ReDim Preserve .SelEntDone(Cnt)
                        .SelEntDone(Cnt) = .SelSet(i).ENT
                    End If
                Next
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs the job for the target DDv over the selected item combinations. A single free dimension
    ''' (or a CNJ target with no JOBents) runs once. Otherwise it walks tpLst when
    ''' LoopOverAllMembers is False, or every combination of selected slots when it is True. It
    ''' always finishes with SelPush "Keep" and a save.
    ''' </summary>
    Public Sub SelJOBexec(ByVal oStm As COMMON_TYPES_NET.oStmType, Optional ByVal LoopOverAllMembers As Boolean = False)
        Dim p As Integer
        Dim JOBstepNr As Integer
        Dim JOBents, index As Short
        Dim msg As String
        Dim AllPointersAtEnd As Boolean

        Dim i As Short
        Dim JOBstep As Integer
        Dim Ent As Short
        Dim [Continue] As Boolean
        '
        Dim jIdx As Short
        jIdx = oStm.SessionDTB.oJob.JOBtargetDDv
        Dim V As TYPES_DB.DDvType
        V = oStm.oDtb.DDv(jIdx)
        Dim PopMode As String = "Pop"
        With oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv)
            ' PopMode is always "Pop", so a stack left in "Keep" state is popped first.
            If PopMode = "Pop" And oStm.SessionDTB.oSel.SelPushLastMode = "Keep" Then Call SelPush(oStm, "Pop") 'POP popit from the top of stack
            JOBstepNr = 1
            ReDim oStm.SessionDTB.oJob.JOBents(.Dims.nrd)
            ' Dimension 1 is skipped unless tenMode > 0; dimensions with isj set and the across
            ' entity never become JOBents.
            For i = If(oStm.oDtb.DDv(jIdx).tenMode > 0, 1, 2) To .Dims.nrd 'JOBMgr: a second clic shows A2 ; all this for screen managing...
                If Not .Dims.isj(i) And .Dims.DDe(i) <> oStm.SessionDTB.oJob.JobAcrDDe Then
                    JOBents += 1
                    Ent = oStm.oDtb.EntTbl(.Dims.dmh(i))
                    ' JOBstepNr becomes the product of the Instat counts, for example 3 and 4
                    ' selected items give 12 steps.
                    JOBstepNr *= oStm.SessionDTB.oEnt(Ent).Instat 'IMPORTANTISSIMO, come calcola JOBstepNr=maximum number of possible combinations?
                    oStm.SessionDTB.oJob.JOBents(JOBents) = New JOBentsType
                    oStm.SessionDTB.oJob.JOBents(JOBents).DDe = Ent
                    oStm.SessionDTB.oJob.JOBents(JOBents).Tree = oStm.oDtb.DDe(Ent).Tree
                    oStm.SessionDTB.oJob.JOBents(JOBents).SelIni = oStm.oDtb.DDe(Ent).SelIni
                    oStm.SessionDTB.oJob.JOBents(JOBents).SelEnd = oStm.oDtb.DDe(Ent).SelEnd
                    ' The flag is captured now, so later flag changes do not affect which slots
                    ' count as selected.
                    oStm.SessionDTB.oJob.JOBents(JOBents).SelFlag = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(Ent).Tree)
                    oStm.SessionDTB.oJob.JOBents(JOBents).Targetdmk = .Dims.dmk(i)
                    oStm.SessionDTB.oJob.JOBents(JOBents).xMin = oStm.oDtb.DDe(Ent).xMin
                End If
            Next 'Nb combining ent may not be the ones with selected intersections
            oStm.SessionDTB.oJob.JOBentsNr = JOBents
            'FIRST POINTER POSITION
            index = 0
            ' Each JOBent's Pointer and PointerFirst start at its first selected slot.
            For i = 1 To oStm.SessionDTB.oJob.JOBentsNr
                For p = oStm.SessionDTB.oJob.JOBents(i).SelIni + 1 To oStm.SessionDTB.oJob.JOBents(i).SelEnd
                    If oStm.SessionDTB.oSel.SelA(p) = oStm.SessionDTB.oJob.JOBents(i).SelFlag Then
                        oStm.SessionDTB.oJob.JOBents(i).PointerFirst = p
                        oStm.SessionDTB.oJob.JOBents(i).Pointer = p 'all entities pointers to the first selected intersection
                        index += 1
                        Exit For
                    End If
                Next
            Next
            ' An entity with no selected slot stops the job entirely.
            If index < oStm.SessionDTB.oJob.JOBentsNr Then Exit Sub '=0 MEANS NOTHINNG SELECTED
            '
            'loop over all possible combinations of selected intersections, to execute the Job code
            msg = Means("Computing") & " <" & Trim(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).est) & " - " & Means("Version") & " " & oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).ver & ">"
            'Condizione Non ricorsiva
            If .Dims.nrd + If(oStm.SessionDTB.oJob.JobAcrDDe <> 0, -1, 0) = 1 Or ((.CNJ > 0) And (oStm.SessionDTB.oJob.JOBentsNr = 0)) Then
                ' Row offset comes from the pointers just set, so this single run uses each
                ' entity's first selected item.
                [Continue] = True
                SelJOBexecDo(oStm, msg, JOBstep, JOBstepNr)
                Call SelPush(oStm, "Keep")
                V.BAR5saveBook(oStm, True, False, False)
                Exit Sub
            Else
                If Not LoopOverAllMembers Then
                    JOBstep = 0
                    ' The step total is replaced by the tpLst size for progress reporting.
                    JOBstepNr = oStm.SessionDTB.oJob.tpLst.Count
                    For Each t In oStm.SessionDTB.oJob.tpLst
                        Dim flagOK As Boolean = True
                        Dim pp As Decimal
                        ' Decodes row offset t into 1-based positions per dimension using the dmk
                        ' strides, from the highest dimension down to nrj+1. Example: dmk(j)=1,
                        ' dmk(j+1)=4, t=9 gives pp 3 for j+1 and Fix((9-8)/1)+1 = 2 for j.
                        For j = .Dims.nrd To .Dims.nrj + 1 Step -1
                            If j = .Dims.nrd Then
                                pp = Fix(t / .Dims.dmk(j)) + 1
                            Else
                                pp = Fix((t - Fix(t / .Dims.dmk(j + 1)) * .Dims.dmk(j + 1)) / .Dims.dmk(j)) + 1
                            End If
                            ' A decoded position outside the entity's xMin..xMax rejects this t
                            ' without running the job.
                            If pp > oStm.oDtb.DDe(.Dims.DDe(j)).xMax OrElse pp < oStm.oDtb.DDe(.Dims.DDe(j)).xMin Then
                                flagOK = False
                                Exit For
                            End If
                            For jjj = 1 To oStm.SessionDTB.oJob.JOBentsNr
                                If oStm.SessionDTB.oJob.JOBents(jjj).DDe = .Dims.DDe(j) Then
                                    ' JOBents occupy the layout slots after the down and across
                                    ' entities; Pointer is set with the same slot mapping
                                    ' RedimArrays uses.
                                    oStm.oLay.Ents(oStm.oLay.EntsDwnNr + oStm.oLay.EntsAcrNr + jjj).CurIdx = pp
                                    oStm.SessionDTB.oJob.JOBents(jjj).Pointer = oStm.SessionDTB.oJob.JOBents(jjj).SelIni - oStm.SessionDTB.oJob.JOBents(jjj).xMin + 1 + pp
                                    Exit For
                                End If
                            Next
                        Next
                        'progress bar
                        If flagOK = True Then
                            JOBstep += 1
                            ' Progress is reported only every tenth step.
                            If JOBstep Mod 10 = 0 AndAlso JOBstep < JOBstepNr Then
                                ProgressDataRead(oStm, CByte(JOBstep / JOBstepNr * 100), msg)
                            End If
                            '
                            Call SelPush(oStm, "JobKeep")
                            ' t is passed as the row offset, already in the form SelJOBexecDo
                            ' builds from pointers.
                            JOB_00.JOBexec(oStm, t, Nothing, JOBstep, False, Nothing)
                            Call SelPush(oStm, PopMode)
                        End If
                    Next
                Else
                    [Continue] = True
                    ' Odometer over selected slots: entity 1 sweeps all its selected slots on each
                    ' pass, then the first of entities 2..N that can move advances and the ones
                    ' before it reset. Example: entity 1 at {2,4}, entity 2 at {7,9} runs
                    ' (2,7),(4,7),(2,9),(4,9), then stops.
                    While [Continue]
                        For p = oStm.SessionDTB.oJob.JOBents(1).Pointer To oStm.SessionDTB.oJob.JOBents(1).SelEnd
                            If oStm.SessionDTB.oSel.SelA(p) = oStm.SessionDTB.oJob.JOBents(1).SelFlag Then
                                oStm.SessionDTB.oJob.JOBents(1).Pointer = p
                                Call SelPush(oStm, "JobKeep")
                                SelJOBexecDo(oStm, msg, JOBstep, JOBstepNr)
                                Call SelPush(oStm, PopMode)
                            End If
                        Next
                        ' Resetting here lets the next pass of entity 1 start again from its first
                        ' selected slot.
                        oStm.SessionDTB.oJob.JOBents(1).Pointer = oStm.SessionDTB.oJob.JOBents(1).PointerFirst
                        [Continue] = False
                        For i = 2 To oStm.SessionDTB.oJob.JOBentsNr 'tengo fermo la prima entity e faccio avanzare le altre sul loro percorso
                            For p = oStm.SessionDTB.oJob.JOBents(i).Pointer + 1 To oStm.SessionDTB.oJob.JOBents(i).SelEnd
                                If oStm.SessionDTB.oSel.SelA(p) = oStm.SessionDTB.oJob.JOBents(i).SelFlag Then
                                    [Continue] = True
                                    oStm.SessionDTB.oJob.JOBents(i).Pointer = p
                                    Exit For
                                End If
                            Next
                            If [Continue] Then Exit For
                            ' An entity that cannot advance wraps to its first slot and carries
                            ' into the next entity.
                            oStm.SessionDTB.oJob.JOBents(i).Pointer = oStm.SessionDTB.oJob.JOBents(i).PointerFirst
                        Next
                    End While
                End If
            End If
            ' Leaves the selection stack in "Keep" state, which the next call detects at its
            ' start.
            Call SelPush(oStm, "Keep")
            V.BAR5saveBook(oStm, True, False, False)
        End With
    End Sub

    ''' <summary>
    ''' Turns each pointer back into an item number (Pointer - SelIni + xMin - 1) and sums Targetdmk
    ''' * (item - 1) into the row offset. Example: SelIni 3, xMin 5, Pointer 4 gives item 5 and
    ''' contributes 4*dmk. wJOBstep is incremented for the caller.
    ''' </summary>
    Public Sub SelJOBexecDo(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal wMsg As String, ByRef wJOBstep As Integer, ByVal wJOBstepNr As Integer)
        Dim wRow As Decimal
        Dim i As Short
        With oStm.SessionDTB.oJob
            wRow = 0
            For i = 1 To .JOBentsNr
                wRow += .JOBents(i).Targetdmk * (.JOBents(i).Pointer - .JOBents(i).SelIni + .JOBents(i).xMin - 1 - 1)
                oStm.oLay.Ents(oStm.oLay.EntsDwnNr + oStm.oLay.EntsAcrNr + i).CurIdx = (.JOBents(i).Pointer - .JOBents(i).SelIni + .JOBents(i).xMin) - 1
            Next
            wJOBstep += 1
            If wJOBstep < wJOBstepNr Then ProgressDataRead(oStm, CByte(wJOBstep / wJOBstepNr * 100), wMsg)
            JOB_00.JOBexec(oStm, wRow, Nothing, wJOBstep, False, Nothing)
        End With
    End Sub
    '
    Public Sub SelJOBexecDoTen(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal arr3 As UInt32(), ByVal wMsg As String, ByRef wJOBstep As Integer, ByVal wJOBstepNr As Integer, ByVal JL2 As JOB_02.JLayClass)
        ' Same as SelJOBexecDo, but the item indices come from arr3 (0-based, one per JOBent) and
        ' the job is called with row 0 and the layout object.
        Dim i As Short
        With oStm.SessionDTB.oJob
            For i = 1 To .JOBentsNr
                oStm.oLay.Ents(oStm.oLay.EntsDwnNr + oStm.oLay.EntsAcrNr + i).CurIdx = arr3(i - 1)
            Next
            wJOBstep += 1
            If wJOBstep < wJOBstepNr Then ProgressDataRead(oStm, CByte(wJOBstep / wJOBstepNr * 100), wMsg)
            ' No progress update on the last step, because wJOBstep is no longer below wJOBstepNr.
            JOB_00.JOBexec(oStm, 0, arr3, wJOBstep, True, JL2)
        End With
    End Sub
    '
    Public Sub SelListSet(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef e As Short)
        ' Rebuilds SelList as a 1-based list of item numbers whose slot matches the tree flag and
        ' that still exist. It sets the entity's Instat to their count; with no slice, SelList
        ' stays Nothing and Instat is kept.
        oStm.SessionDTB.oSel.SelList = Nothing
        Dim EntTree As Short
        Dim SelFlag As Byte
        Dim i As Integer
        Dim j As Integer
        EntTree = oStm.oDtb.DDe(e).Tree
        SelFlag = oStm.SessionDTB.oSel.SelFlag(EntTree)
        If oStm.oDtb.DDe(e).SelEnd > 0 Then
            ' Entities listed here always get an empty list and Instat 0.
            If oStm.SessionDTB.BasedOnInstatZeroDDe.Contains(e) Then
                j = 0
                ReDim oStm.SessionDTB.oSel.SelList(j)
            Else
                ' Sized for every item; it is trimmed to the match count afterwards.
                ReDim oStm.SessionDTB.oSel.SelList(oStm.oDtb.DDe(e).xMax - oStm.oDtb.DDe(e).xMin + 1)
                For i = oStm.oDtb.DDe(e).xMin To oStm.oDtb.DDe(e).xMax
                    If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(e).SelIni - oStm.oDtb.DDe(e).xMin + 1 + i) = SelFlag Then
                        If BEng_DB.ExistsThisItem(oStm, oStm.oDtb.DDe(e).idx, i) Then
                            j += 1
                            oStm.SessionDTB.oSel.SelList(j) = i
                        End If
                    End If
                Next i
                ' Zero matches leave only the unused slot 0, so the upper bound is 0.
                If j = 0 Then
                    ReDim oStm.SessionDTB.oSel.SelList(j)
                Else
                    ReDim Preserve oStm.SessionDTB.oSel.SelList(j)
                End If
            End If
            oStm.SessionDTB.oEnt(e).Instat = j
        End If
        ' Recorded even when no list was built.
        oStm.SessionDTB.oSel.SelListDDe = e
    End Sub

    ''' <summary>
    ''' Full reset of the selection state. After RedimArrays(-10), tree 0 slots hold 1 and all
    ''' others 0, and with flags 0 for every tree except 1 for tree 0, every laid-out slot matches
    ''' its tree flag. Errors are swallowed.
    ''' </summary>
    Public Sub SelResetAll(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wCancSet As Boolean)
        Dim j As Short
        Dim index As Short
        Try
            oStm.SessionDTB.oSct.PassSelError = False
            ' Preserves existing entries while making sure there is one slot per DDe.
            ReDim Preserve oStm.SessionDTB.oSel.SelSingIdx(oStm.oDtb.DDeNr)
            ReDim Preserve oStm.SessionDTB.oSel.SelSingEst(oStm.oDtb.DDeNr)
            ' wCancSet picks mode 4 or 5 of CheckSelSet.
            If wCancSet Then
                Call CheckSelSet(oStm, 4, 0)
            Else
                Call CheckSelSet(oStm, 5, 0)
            End If
            Call RedimArrays(oStm, -10) 'azzeramento!tutto quanto presente in oSct...
            For j = 0 To oStm.oDtb.TreeNr
                oStm.SessionDTB.oSel.SelFlag(j) = 0
            Next
            oStm.SessionDTB.oSel.SelFlag(0) = 1
            '
            For index = 1 To oStm.oDtb.DspEntNr
                ' Single-item displayed entities are positioned on their first record and cache
                ' its index and display text; others are cleared.
                If oStm.oDtb.DDe(oStm.oDtb.DspEnt(index).DDe).ItemNr = 1 Then
                    oStm.SessionDTB.oEnt(oStm.oDtb.DspEnt(index).DDe).Index = TYPES_DB.ENTindexEnum.idx 'Bisognerebbe prendere voce 1 e su quello andare al primo elemento presente senza DateFrom o DateTo
                    oStm.oDtb.ENT(oStm.oDtb.DspEnt(index).DDe).MoveFirst(oStm)
                    oStm.SessionDTB.oSel.SelSingIdx(oStm.oDtb.DspEnt(index).DDe) = oStm.SessionDTB.oEnt(oStm.oDtb.DspEnt(index).DDe).Sidx
                    oStm.SessionDTB.oSel.SelSingEst(oStm.oDtb.DspEnt(index).DDe) = RGB_00.NE0Display(oStm, oStm.oDtb.DspEnt(index).DDe)
                Else
                    oStm.SessionDTB.oSel.SelSingIdx(oStm.oDtb.DspEnt(index).DDe) = 0
                    oStm.SessionDTB.oSel.SelSingEst(oStm.oDtb.DspEnt(index).DDe) = String.Empty
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

End Module
