' Runs spreadsheet-style formulas over a layout's grid, and can also re-run a layout once for
' every combination of selected members. NexelJOBlancio resets the job state and checks the
' layout. It then works out which entities the formula cubes need beyond those the layout already
' fixes, rebuilds the screen entities from them and hands over to NexelJOBlancioDo. That method
' steps through the member combinations like an odometer and calls NexelJOBlancioDoDo to set the
' current members and run BLK_00.Lancio for each combination. NexelDo copies the grid into a
' FarPoint sheet model, builds one NexelCellClass per target cell, turns its references into sheet
' addresses through NexelTranslate, NexelReference and NexelGetRange, recalculates once and writes
' the results back to the grid and, where allowed, into cubes. State is shared through
' oStm.SessionDTB.oJob and oStm.oLay, and the command dictionaries must be filled by
' NexelCmdListSet before any reference is resolved.
Option Compare Text
Option Explicit On

Imports System.IO
Imports BoardCapsuleManager
Imports BoardSharedStructures

Public Module Lay_Nexel
    ''' <summary>
    ''' Batch run of a layout over member combinations. When UseConfigurationPages is set, every
    ''' screen entity is iterated. Otherwise only the dimensions of the formula cubes that the
    ''' layout does not already fix, directly or through an entity relation, are iterated. The
    ''' selection is pushed before the run and popped in the Finally, and any exception ends the run
    ''' without being reported.
    ''' </summary>
    Public Sub NexelJOBlancio(oStm As oStmType, UseConfigurationPages As Boolean)
        Dim SL = oStm.oLay
        Dim oDTB = oStm.oDtb

        ' Job fields are cleared first, so a target cube, block or conjunction left by an earlier
        ' run cannot carry over if this run stops at the layout check below.
        oStm.SessionDTB.oJob.JOBrunning = False
        oStm.SessionDTB.oJob.JOBassumeNullEqZero = False
        oStm.SessionDTB.oJob.JOBdisableHbmpMode = False
        oStm.SessionDTB.oJob.JOBdisablePatternAdvancedMode = False
        oStm.SessionDTB.oJob.JOBtargetDDv = 0
        oStm.SessionDTB.oJob.JOBcnj = 0
        oStm.SessionDTB.oJob.JOBtargetBlk = 0

        ' Clears any break request left on the layout before the run starts.
        oStm.oLay.LancioBreak = BreakType.none

        Try

            ' Entities are set, VRB is closed and the layout is checked in this order, because
            ' NChkLay sets the Semaforo value tested just below.
            NSetEntsG3(oStm)

            NSetEntsAll(oDTB, oStm.oLay, oStm.SessionDTB)

            ChiudiVRB(oStm)

            NChkLay(oDTB, oStm.oLay, oStm.SessionDTB, False, False, False, False)

            ' A check result below 2 stops the run here, before any temporary job data is removed.
            If oStm.oLay.Semaforo < 2 Then
                Exit Sub
            End If

            ' Temporary job data is removed only after the layout has passed the check.
            JOBkillTemp()

            ' Entity indexes (DDe) to iterate over, kept free of duplicates; its order later fixes
            ' the order of JOBents and of the rebuilt screen entities.
            Dim DDeCfg As New List(Of Short)

            ' Configuration pages: every distinct screen entity is iterated, whatever its current
            ' member.
            If UseConfigurationPages Then

                For i As Short = 1 To oStm.SessionDTB.oScr.EntsNr
                    If Not DDeCfg.Contains(oStm.SessionDTB.oScr.Ents(i).DDe) Then
                        DDeCfg.Add(oStm.SessionDTB.oScr.Ents(i).DDe)
                    End If
                Next

            Else

                ' Entities the layout already fixes: screen entities with a current member (CurIdx
                ' not 0), plus down and across entities flagged prim.
                Dim DDeLay As New List(Of Short)

                For rc As Short = 1 To oStm.SessionDTB.oScr.EntsNr
                    If oStm.SessionDTB.oScr.Ents(rc).CurIdx <> 0 Then
                        If Not DDeLay.Contains(oStm.SessionDTB.oScr.Ents(rc).DDe) Then
                            DDeLay.Add(oStm.SessionDTB.oScr.Ents(rc).DDe)
                        End If
                    End If
                Next

                ' Layout entities 1..EntsDwnNr+EntsAcrNr are the down entities followed by the
                ' across entities.
                For Ln As Short = 1 To SL.EntsDwnNr + SL.EntsAcrNr
                    If SL.Ents(Ln).prim Then
                        If Not DDeLay.Contains(SL.Ents(Ln).DDe) Then
                            DDeLay.Add(SL.Ents(Ln).DDe)
                        End If
                    End If
                Next

                ' Dimensions of every cube the formula blocks read or write; those the layout does
                ' not cover become entities to iterate.
                Dim DDeDDv As New List(Of Short)

                Dim ThisDDv As DDvType

                For blk As Short = 1 To SL.BlockNr

                    ' Only blocks linked to a formula block, of tipo 1, with a cube and a
                    ' non-empty algNX give a target cube; each such block overwrites the job
                    ' target, so the last one found wins.
                    If SL.Block(blk).NexelFormulaBlkID <> Guid.Empty Then

                        If SL.Block(blk).tipo = 1 AndAlso SL.Block(blk).DDv <> 0 Then

                            If Not String.IsNullOrEmpty(SL.Block(blk).algNX) Then

                                ThisDDv = oDTB.DDv(SL.Block(blk).DDv)

                                oStm.SessionDTB.oJob.JOBtargetDDv = ThisDDv.iDDv
                                oStm.SessionDTB.oJob.JOBtargetBlk = blk
                                oStm.SessionDTB.oJob.JOBcnj = ThisDDv.CNJ

                                For d As Short = 1 To ThisDDv.Dims.nrd
                                    If Not DDeDDv.Contains(ThisDDv.Dims.DDe(d)) Then
                                        DDeDDv.Add(ThisDDv.Dims.DDe(d))
                                    End If
                                Next

                                ' The block is marked for entry use;
                                ' DoEntrySaveValuesFromRowColToTargetCube writes straight into a
                                ' cube only for blocks with this use.
                                SL.Block(blk).UseIt = BlockUseCodes.BlockUseEntry

                            End If

                        End If

                    End If

                    ' A total formula with a "!" part may name further cubes, as in its SET
                    ' command; their dimensions are added as well, and the last cube found becomes
                    ' the job target.
                    If SL.Block(blk).NexelFormulaBlkID <> Guid.Empty AndAlso
                        Not String.IsNullOrEmpty(SL.Block(blk).algNXtot) AndAlso
                        SL.Block(blk).algNXtot.Contains("!") Then

                        ' A total formula that cannot be parsed adds nothing and does not stop the
                        ' run.
                        Try

                            Dim NexEndString = SL.Block(blk).algNXtot
                            ' The command is the text after the first "!". For example, with
                            ' "SET(V0510,V0520)" the pieces after the split on "|" are "SET(",
                            ' "V0510," and "V0520)".
                            Dim NexEndsCMD = NexEndString.Substring(NexEndString.IndexOf("!") + 1).Trim
                            ' Each capital "V" starts a new piece. String.Replace is
                            ' case-sensitive regardless of Option Compare Text, so a lower-case
                            ' "v" does not split.
                            Dim TotalCmds = NexEndsCMD.Replace("V", "|V").Split(CChar("|"))

                            For Each singleTot In TotalCmds

                                If singleTot.StartsWith("V") Then

                                    ' Only the first four characters of each piece are passed as
                                    ' the cube name; GetBiggestDDvByNam returns 0 or less when
                                    ' nothing matches, and that piece is then skipped.
                                    Dim ThisDDvIDX = BEng_DD.GetBiggestDDvByNam(oStm.oDtb, singleTot.Substring(0, 4))

                                    If ThisDDvIDX > 0 Then

                                        Dim ThisTotDDv = oStm.oDtb.DDv(ThisDDvIDX)
                                        oStm.SessionDTB.oJob.JOBtargetDDv = ThisDDvIDX
                                        For d As Short = 1 To ThisTotDDv.Dims.nrd
                                            If Not DDeDDv.Contains(ThisTotDDv.Dims.DDe(d)) Then
                                                DDeDDv.Add(ThisTotDDv.Dims.DDe(d))
                                            End If
                                        Next

                                    End If

                                End If

                            Next

                        Catch ex As Exception

                        End Try

                    End If

                Next

                ' A target dimension counts as covered if it is itself a layout entity, or if a
                ' DDr relation links a layout entity (idxl) to it (idxm). For example, with layout
                ' entity A and cube dimensions A and B, B is iterated only when no relation from A
                ' to B exists.
                Dim IsMember As Boolean

                ' IsMember is reset only per target dimension, so one match among the layout
                ' entities is enough; Exit For leaves only the relation loop.
                For Each Btgt In DDeDDv
                    IsMember = False
                    For Each Brif In DDeLay
                        If Btgt = Brif Then
                            IsMember = True
                        Else
                            For r As Short = 1 To oDTB.DDrNr
                                If oDTB.DDr(r).idxl = oDTB.DDe(Brif).idx AndAlso oDTB.DDr(r).idxm = oDTB.DDe(Btgt).idx Then
                                    IsMember = True
                                    Exit For
                                End If
                            Next
                        End If
                    Next
                    ' Uncovered dimensions are appended after any configuration entities, without
                    ' duplicates.
                    If Not IsMember Then
                        If Not DDeCfg.Contains(Btgt) Then
                            DDeCfg.Add(Btgt)
                        End If
                    End If
                Next

            End If

            ' Fresh per-run dictionaries, so temporary job arrays from an earlier run are not
            ' reused.
            oStm.SessionDTB.oJob.jarr128tmp = New Dictionary(Of Short, List(Of Decimal()))
            oStm.SessionDTB.oJob.jarr064tmp = New Dictionary(Of Short, List(Of Double()))

            oStm.SessionDTB.oJob.JarrModTmpAll = New Dictionary(Of Short, Short())
            oStm.SessionDTB.oJob.JarrModTmpDay = New Dictionary(Of Short, Short())

            ' The screen entity list is emptied and rebuilt from DDeCfg, so screen entity n is the
            ' same entity as JOBents(n) in NexelJOBlancioDo; NexelJOBlancioDoDo relies on that
            ' matching order.
            oStm.SessionDTB.oScr.Initialize()

            ' Each iterated entity starts with no current member (CurIdx 0) in group 3; its member
            ' is set per combination later.
            For Each DDe In DDeCfg
                With oStm.SessionDTB.oScr
                    .EntsNr += 1S
                    .Ents(.EntsNr).DDe = DDe
                    .Ents(.EntsNr).CurIdx = 0
                    .Ents(.EntsNr).idx = oStm.oDtb.DDe(DDe).idx
                    .Ents(.EntsNr).Grp = 3
                End With
            Next

            ' The current selection is pushed only if it is not already pushed; the Finally pops
            ' it under the same kind of guard.
            If oStm.SessionDTB.oSel.SelPushLastMode <> "Push" Then
                SelectModule.SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)
            End If

            NexelJOBlancioDo(oStm, DDeCfg)

        Catch ex As Exception

        Finally

            If oStm.SessionDTB.oSel.SelPushLastMode <> "Pop" Then
                SelectModule.SelPush(oStm, "Pop", False, Nothing, Nothing, Nothing, Nothing)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Builds JOBents from DDeLoopOver and runs NexelJOBlancioDoDo once per combination of selected
    ''' members. Each entity's members sit in oSel.SelA between SelIni+1 and SelEnd, and a position
    ''' counts as selected when its SelA value equals the entity's SelFlag. If no entity is given, a
    ''' single run is made; if any entity has no selected member, nothing runs.
    ''' </summary>
    Private Sub NexelJOBlancioDo(oStm As oStmType, DDeLoopOver As List(Of Short))

        Dim oDDv = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv)

        Dim Ent As Short
        Dim nEnts As Short
        Dim s As String
        Dim nr As Integer
        Dim Del As Boolean
        Dim rJOBentFound As Short
        Dim JOBstep As Integer
        Dim JOBstepNr As Integer = 1

        ' JOBents is used from index 1, so the array gets Count+1 slots and slot 0 stays empty.
        ReDim oStm.SessionDTB.oJob.JOBents(DDeLoopOver.Count)

        nEnts = 0

        For Each Ent In DDeLoopOver
            nEnts += 1S
            Dim aDDe As Short = Ent
            ' JOBstepNr becomes the product of the entities' Instat values and is only used as the
            ' denominator of the progress percentage.
            JOBstepNr *= oStm.SessionDTB.oEnt(aDDe).Instat
            oStm.SessionDTB.oJob.JOBents(nEnts) = New JOBentsType
            oStm.SessionDTB.oJob.JOBents(nEnts).DDe = aDDe
            oStm.SessionDTB.oJob.JOBents(nEnts).Tree = oStm.oDtb.DDe(aDDe).Tree
            oStm.SessionDTB.oJob.JOBents(nEnts).SelIni = oStm.oDtb.DDe(aDDe).SelIni
            oStm.SessionDTB.oJob.JOBents(nEnts).SelEnd = oStm.oDtb.DDe(aDDe).SelEnd
            oStm.SessionDTB.oJob.JOBents(nEnts).SelFlag = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(aDDe).Tree)
            ' IMPORTANT
            oStm.SessionDTB.oJob.JOBents(nEnts).Targetdmk = 0
            ' IMPORTANT
            oStm.SessionDTB.oJob.JOBents(nEnts).xMin = oStm.oDtb.DDe(aDDe).xMin
        Next
        oStm.SessionDTB.oJob.JOBentsNr = nEnts

        ' For each entity, the first selected position becomes both PointerFirst, the restart
        ' point, and Pointer, the current position.
        rJOBentFound = 0
        For Ent = 1 To oStm.SessionDTB.oJob.JOBentsNr
            For nr = oStm.SessionDTB.oJob.JOBents(Ent).SelIni + 1 To oStm.SessionDTB.oJob.JOBents(Ent).SelEnd
                If oStm.SessionDTB.oSel.SelA(nr) = oStm.SessionDTB.oJob.JOBents(Ent).SelFlag Then
                    oStm.SessionDTB.oJob.JOBents(Ent).PointerFirst = nr
                    oStm.SessionDTB.oJob.JOBents(Ent).Pointer = nr
                    rJOBentFound += 1S
                    Exit For
                End If
            Next
        Next

        ' For example, with three entities of which one has no selected member, rJOBentFound is 2
        ' and the sub returns without running anything.
        If rJOBentFound < oStm.SessionDTB.oJob.JOBentsNr Then
            Exit Sub
        End If

        Dim Msg As String
        ' The progress message names the target cube's est text and version.
        s = Z_Common.Means("Computing") & " <" & Trim(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).est) & " - " & Z_Common.Means("Version") & " " & CStr(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).ver) & ">"
        Msg = s

        ' With no entities to iterate, the layout is calculated exactly once.
        If (oStm.SessionDTB.oJob.JOBentsNr = 0) Then
            Del = True
            NexelJOBlancioDoDo(oStm, Msg, JOBstep, JOBstepNr)
        Else
            Del = True

            ' Odometer: entity 1 turns fastest. For example, entity 1 selected at positions 5 and
            ' 7 and entity 2 at 3 and 4 give the runs (5,3), (7,3), (5,4) and (7,4). The loop ends
            ' when no entity after the first has a further selected position.
            While (Del)
                For nr = oStm.SessionDTB.oJob.JOBents(1).Pointer To oStm.SessionDTB.oJob.JOBents(1).SelEnd
                    If oStm.SessionDTB.oSel.SelA(nr) = oStm.SessionDTB.oJob.JOBents(1).SelFlag Then
                        oStm.SessionDTB.oJob.JOBents(1).Pointer = nr
                        NexelJOBlancioDoDo(oStm, Msg, JOBstep, JOBstepNr)
                    End If
                Next

                ' Entity 1 restarts at its first selected position before the next entity is
                ' advanced.
                oStm.SessionDTB.oJob.JOBents(1).Pointer = oStm.SessionDTB.oJob.JOBents(1).PointerFirst
                Del = False
                ' The first later entity with another selected position after its Pointer moves on
                ' and stops the scan; each entity passed over without one restarts at
                ' PointerFirst, as a carry.
                For Ent = 2 To oStm.SessionDTB.oJob.JOBentsNr
                    For nr = oStm.SessionDTB.oJob.JOBents(Ent).Pointer + 1 To oStm.SessionDTB.oJob.JOBents(Ent).SelEnd
                        If oStm.SessionDTB.oSel.SelA(nr) = oStm.SessionDTB.oJob.JOBents(Ent).SelFlag Then
                            Del = True
                            oStm.SessionDTB.oJob.JOBents(Ent).Pointer = nr
                            Exit For
                        End If
                    Next
                    If Del Then
                        Exit For
                    Else
                        oStm.SessionDTB.oJob.JOBents(Ent).Pointer = oStm.SessionDTB.oJob.JOBents(Ent).PointerFirst
                    End If
                Next
            End While
        End If
    End Sub

    ''' <summary>
    ''' One run for the current combination: each iterated entity's current member is set on the
    ''' screen, in the selection and on the layout, progress is reported, and BLK_00.Lancio runs
    ''' with NexelJOBrunning raised. wJOBstep is ByRef so the step count carries across calls.
    ''' </summary>
    Private Sub NexelJOBlancioDoDo(oStm As oStmType, wMsg As String, ByRef wJOBstep As Integer, wJOBstepNr As Integer)

        Dim nEnt As Short
        Dim nEnts As Short

        Dim NewCurIdxBase As Integer

        ' Reset rapido
        nEnts = oStm.SessionDTB.oJob.JOBentsNr
        For nEnt = 1 To nEnts
            ' A position in SelA becomes a member index: Pointer - SelIni + xMin - 1. For example,
            ' with SelIni 100, Pointer 103 and xMin 1 it gives 3.
            NewCurIdxBase = oStm.SessionDTB.oJob.JOBents(nEnt).Pointer - oStm.SessionDTB.oJob.JOBents(nEnt).SelIni + oStm.SessionDTB.oJob.JOBents(nEnt).xMin - 1
            oStm.SessionDTB.oScr.Ents(nEnt).CurIdx = NewCurIdxBase
            ' Screen entity nEnt and the layout entity after all down and across entities are
            ' taken to be the same entity as JOBents(nEnt), in the order NexelJOBlancio built
            ' them.
            SelectModule.SelKeep(oStm, oStm.SessionDTB.oScr.Ents(nEnt).DDe, NewCurIdxBase)
            oStm.oLay.Ents(oStm.oLay.EntsDwnNr + oStm.oLay.EntsAcrNr + nEnt).CurIdx = NewCurIdxBase
        Next

        ' The step counter is raised before the run, so the first run is step 1.
        wJOBstep += 1

        ' Progress goes out only below the total. For example, with 4 steps it reports 25, 50 and
        ' 75, and the last step reports nothing.
        If wJOBstep < wJOBstepNr Then
            ProgressDataRead(oStm, CShort(wJOBstep / wJOBstepNr * 100), wMsg)
        End If

        Try

            ' WriteBack_IN_Allowed reads this flag, so formulas marked for data-flow write-back
            ' write only while a batch run is calculating.
            oStm.SessionDTB.oJob.NexelJOBrunning = True
            ' Dropping the row runs makes SetNexelVrow rebuild them for this run's rows.
            oStm.oLay.NexelVrow = Nothing

            ' The flag before the last three arguments is False only on the first step of the
            ' batch.
            BLK_00.Lancio(oStm, "oSSS", 0, True, False, Nothing, True, wJOBstep > 1, False, False, False)

        Catch ex As Exception

        Finally

            ' The flag is cleared and the selection popped after every run, even when Lancio
            ' throws.
            oStm.SessionDTB.oJob.NexelJOBrunning = False
            SelectModule.SelPush(oStm, "Pop", False, Nothing, Nothing, Nothing, Nothing)

        End Try

    End Sub

    ''' <summary>
    ''' Nexel calculation of the current layout, once its values are loaded. Every cell of a target
    ''' block (NexelBlkList: rule block -> target block) gets the formula its rule block gives it:
    ''' algNX on value rows and algNXtot on total rows (SingleRule), the formula of the row's member
    ''' of the deepest down entity (LayoutDeepestEntity), or the text of the rule block's cell at the
    ''' same row and column position (CubeTypeText). A formula is a sheet formula whose references
    ''' are written as [block,row,column] (see NexelReference), with data pickers "@[...]" and an
    ''' optional "!" write-back part (see NexelCellClass). The layout's grid is copied into a sheet
    ''' (sheet row and column = layout row and column), the formulas are translated and calculated
    ''' together, and the results go back into the grid, into the target block's own cube where
    ''' WriteBack_IN_Allowed, and into the cubes of the SET commands where WriteBack_EX_Allowed.
    ''' Totals of target blocks without a total formula are then summed again.
    ''' SheetsShared: the layouts of one request share oStm.Nexels, one sheet per layout named by its
    ''' title, and the results are copied into this layout's sheet. CrossSheet: the formulas may
    ''' read another layout of the request, "#Title[...]"; without it such a reference is an error.
    ''' </summary>
    Public Sub NexelDo(oStm As oStmType, SheetsShared As Boolean, CrossSheet As Boolean)

        Dim SL = oStm.oLay
        ' Nothing is done unless the layout has Nexel on, a rule-to-target block list and loaded
        ' values.
        If IsNothing(SL) OrElse Not SL.NexelON OrElse IsNothing(SL.NexelBlkList) OrElse IsNothing(SL.ValuesN) Then Exit Sub
        ' The command dictionaries are filled on first use, before any reference is resolved.
        If NexelCmdListMain.Count = 0 Then NexelCmdListSet()

        ' Rows may have changed since the last calculation, so the runs are built again.
        SL.NexelVrow = Nothing
        SetNexelVrow(SL)

        ' One extra row and column are added, so layout row v and column c can be used directly as
        ' indexes of the zero-based model; index 0 stays unused.
        Dim SF As New FarPoint.Win.Spread.Model.DefaultSheetDataModel(SL.ValuesRN + 1, SL.ValuesCN + 1)
        ' Automatic calculation is off, so each SetFormula below does not trigger a recalculation;
        ' the single Recalculate further down computes every cell together.
        SF.AutoCalculation = False
        NexelGridCopy(SL, 0, AddressOf SF.SetValue)

        ' Other layouts read by the formulas are copied below this one: sheet name -> row offset.
        Dim Foreign As New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)

        SL.NexelFFlst.Clear()
        ' Each rule block gives formulas to exactly one target block, the value of its dictionary
        ' entry.
        For Each Rules In SL.NexelBlkList.Keys
            Dim Target = SL.NexelBlkList(Rules)
            Dim B = SL.Block(Target)
            ' The last column of a multi-column block with totals is its row total, summed again
            ' below.
            Dim ColLast = If(B.tot AndAlso B.Bend - B.Bini > 1, B.Bend - 1, B.Bend)
            ' Row 1 is skipped, and so are rows without a stored row (Vrow not above 0).
            For v As Integer = 2 To SL.ValuesRN
                If SL.ValuesROW(v).Vrow <= 0 Then Continue For
                ' For example, a block with totals, Bini 4 and Bend 8 gets formulas in columns 5
                ' to 7, and column 8 is left to the totals pass.
                For c As Integer = B.Bini + 1 To ColLast
                    Dim Formula As String = Nothing
                    Try
                        Formula = NexelFormulaOf(oStm, SL, Rules, v, c - B.Bini)
                    Catch ex As Exception
                    End Try
                    If String.IsNullOrWhiteSpace(Formula) Then Continue For
                    ' Only the part before "!" is calculated, without a leading "=". For example,
                    ' "=[1]*2 !F" leaves "[1]*2", and an empty remainder gives no cell.
                    Dim Ante = If(Formula.Contains("!"), Formula.Substring(0, Formula.IndexOf("!")), Formula).Trim
                    If Ante.StartsWith("=") Then Ante = Ante.Substring(1).Trim
                    If Ante = String.Empty Then Continue For
                    ' Cells with pickers have their pickers replaced by values inside the
                    ' NexelCellClass constructor.
                    Dim HasPkr = Ante.Contains("@[")
                    ' A value cell is one picker and nothing else.
                    Dim IsValue = Ante.StartsWith("@[") AndAlso Ante.EndsWith("]") AndAlso Ante.IndexOf("@[", 1) = -1
                    ' Col is built by the constructor as Bini plus the position in the block.
                    ' DualRef is set only when cross-sheet references are allowed and the formula
                    ' contains "#". Every cell that is not a value cell is flagged IsAlg.
                    SL.NexelFFlst.Add(New NexelCellClass(oStm, Target, Rules, v, B.Bini, c - B.Bini, Formula, Ante, CrossSheet AndAlso Ante.Contains("#"), IsValue, B.AsDbl, 0, Nothing, HasPkr, False, Not IsValue))
                Next
            Next
        Next

        ' Second pass: a value cell gets its picker's number, and every other cell gets its
        ' translated formula. A cell in error gets neither and keeps the value copied from the
        ' grid.
        For Each FFi In SL.NexelFFlst
            If FFi.HasError Then Continue For
            Try
                If FFi.IsValue Then
                    SF.SetValue(FFi.Row, FFi.Col, FFi.ValueDBL)
                Else
                    ' Translation may set HasError on the cell; then no formula is placed.
                    FFi.FormulaPost = NexelTranslate(oStm, SL, FFi, SF, CrossSheet, Foreign)
                    If Not FFi.HasError Then SF.SetFormula(FFi.Row, FFi.Col, FFi.FormulaPost)
                End If
            Catch ex As Exception
                ' Any failure while placing the cell only marks that cell, so the other cells
                ' still calculate.
                FFi.HasError = True
            End Try
        Next

        ' Every formula is calculated here, in one pass, after all cells have been placed.
        SF.Recalculate()

        ' A cell in error keeps the value it was loaded with.
        For Each FFi In SL.NexelFFlst
            ' Results go back into the grid through ValuesROW(Row).Vrow, which maps the sheet row
            ' to the stored row.
            If FFi.HasError Then Continue For
            Dim Vrow = SL.ValuesROW(FFi.Row).Vrow
            Dim Result = SF.GetValue(FFi.Row, FFi.Col)
            Dim Changed As Boolean
            If FFi.AsDbl Then
                ' For a numeric block, an empty result counts as 0 and a Boolean result as 1 or 0.
                If IsNothing(Result) Then Result = 0.0
                If TypeOf Result Is Boolean Then Result = If(CBool(Result), 1.0, 0.0)
                ' Spreadsheet errors such as #DIV/0! come back as text.
                If TypeOf Result Is String AndAlso Not IsNumeric(Result) Then
                    FFi.HasError = True
                    Continue For
                End If
                FFi.ValueDBL = CDbl(Result)
                FFi.ValueOBJ = FFi.ValueDBL
                ' Changed is taken before the store is overwritten; it decides whether the in-cube
                ' write-back below happens.
                Changed = SL.ValuesN.DBL(Vrow, FFi.Col) <> FFi.ValueDBL
                SL.ValuesN.DBL(Vrow, FFi.Col) = FFi.ValueDBL
            Else
                FFi.ValueOBJ = Result
                If IsNumeric(Result) Then FFi.ValueDBL = CDbl(Result)
                ' Non-numeric blocks keep the result as an object and compare with Object.Equals,
                ' so a result of the same type and value counts as unchanged.
                Changed = Not Object.Equals(SL.ValuesN(Vrow, FFi.Col), Result)
                SL.ValuesN(Vrow, FFi.Col) = Result
            End If
            Try
                ' The target's own cube is written only when the value really changed and the
                ' cell's write-back mode allows it. The SET commands run whenever the cell has any
                ' and its EX mode allows them, even without a change.
                If Changed AndAlso FFi.WriteBack_IN_Allowed() Then NexelWriteIn(oStm, FFi)
                If FFi.ThenSETs.Count > 0 AndAlso FFi.WriteBack_EX_Allowed() Then
                    DoEntrySaveValuesFromRowColToTargetCube(oStm, FFi, FFi.ValueDBL, FFi.ValueOBJ)
                End If
            Catch ex As Exception
                FFi.HasError = True
            End Try
        Next

        ' Down totals are summed again only after every result is stored.
        BLK_00.DoDwnTotals(oStm, 3, False)

        If SheetsShared AndAlso Not IsNothing(oStm.Nexels) Then
            For Each Sheet In oStm.Nexels.Sheets
                ' Under Option Compare Text this "=" is case-insensitive, so a sheet named with
                ' the upper-case title still matches.
                If Sheet.SheetName = Trim(SL.LayTitle) Then NexelGridCopy(SL, 0, AddressOf Sheet.SetValue)
            Next
        End If

        ' The designer's check file: this layout's sheet, or every sheet of the request.
        If SL.NexelToExcelCheckFileMake AndAlso Not IsNothing(oStm.oUsr) Then
            ' With shared sheets the whole request's book is saved; otherwise a one-sheet book is
            ' built from this layout alone.
            Dim Book = If(SheetsShared, oStm.Nexels, Nothing)
            If IsNothing(Book) Then
                Book = New FarPoint.Win.Spread.FpSpread
                Dim Sheet As New FarPoint.Win.Spread.SheetView With {.SheetName = UCase(Trim(SL.LayTitle))}
                NexelGridCopy(SL, 0, AddressOf Sheet.SetValue)
                Book.Sheets.Add(Sheet)
            End If
            ' The per-user lock keeps two calculations from replacing the check file at the same
            ' time.
            SyncLock oStm.oUsr.SLK_NexelChkFile
                Directory.CreateDirectory(NexelTmpPathName)
                ' A new file name is used each time and the previous file is deleted after the
                ' save, so only the newest check file is kept and remembered.
                Dim FileName = Path.Combine(NexelTmpPathName, Guid.NewGuid.ToString("N") & ".xls")
                Book.SaveExcel(FileName)
                If Not String.IsNullOrEmpty(oStm.oUsr.NexelToExcelCheckFileName) AndAlso File.Exists(oStm.oUsr.NexelToExcelCheckFileName) Then
                    File.Delete(oStm.oUsr.NexelToExcelCheckFileName)
                End If
                oStm.oUsr.NexelToExcelCheckFileName = FileName
            End SyncLock
        End If

    End Sub

    ''' <summary>
    ''' The formula of one target cell, from its rule block; Nothing for a row that is neither a
    ''' value row (rife &gt; 0) nor a closing total (rife ending in -1, or the last row). Pos is the
    ''' cell's column position in its block, from 1.
    ''' </summary>
    Private Function NexelFormulaOf(oStm As oStmType, SL As LayoutType, Rules As Short, v As Integer, Pos As Integer) As String

        ' A value row has rife above 0.
        Dim IsValueRow = SL.ValuesROW(v).rife > 0
        ' VB's Mod keeps the sign of the dividend. For example, rife -21 gives -1, a closing
        ' total, while -20 gives 0 and returns Nothing unless the row is the last one.
        If Not IsValueRow AndAlso v <> SL.ValuesRN AndAlso SL.ValuesROW(v).rife Mod 10 <> -1 Then Return Nothing

        ' The formula comes from the rule block, not from the target block.
        Dim B = SL.Block(Rules)
        Select Case B.NexelMode
            Case NexelBlockModesEnum.CubeTypeText
                ' The text is read from the rule block's cell at the same position. A position
                ' past the rule block's last column, or an empty cell, falls through: value rows
                ' then get nothing and total rows get algNXtot.
                If B.Bini + Pos <= B.Bend Then
                    Dim Text = SL.ValuesN(SL.ValuesROW(v).Vrow, B.Bini + Pos)
                    If Not IsNothing(Text) AndAlso CStr(Text).Trim <> String.Empty Then Return CStr(Text)
                End If
                Return If(IsValueRow, Nothing, B.algNXtot)
            Case NexelBlockModesEnum.LayoutDeepestEntity
                ' Total rows always use the block's total formula in this mode.
                If Not IsValueRow Then Return B.algNXtot
                If IsNothing(B.NexelFormulas) Then Return Nothing
                ' Formulas are keyed by the deepest down entity, then by its member (index or code).
                Dim Members As Hashtable = Nothing
                ' Keys are compared as integers with NexelByRowEidx; if several match, the last
                ' one found is used.
                For Each EntKey In B.NexelFormulas.Keys
                    If CInt(EntKey) = SL.NexelByRowEidx Then Members = B.NexelFormulas(EntKey)
                Next
                If IsNothing(Members) Then Return Nothing
                Dim sIdx = SL.ValuesROW(v).sIdx
                ' The row's member code of the deepest down entity, trimmed, is matched against
                ' the member keys.
                Dim Code = oStm.oDtb.ENT(SL.NexelByRowDDe).XCDR.lstCOD_Get(sIdx).Trim
                For Each MemberKey In Members.Keys
                    ' A key matches either by trimmed code or by the member index written as text;
                    ' the first match is returned.
                    If CStr(MemberKey).Trim = Code OrElse CStr(MemberKey) = sIdx.ToString Then Return CStr(Members(MemberKey))
                Next
                Return Nothing
            Case Else
                ' SingleRule, and also None, take algNX on value rows and algNXtot on total rows.
                Return If(IsValueRow, B.algNX, B.algNXtot)
        End Select

    End Function

    ''' <summary>
    ''' Copies a layout's grid into a sheet, RowOffset rows down: numeric blocks with every value,
    ''' others with the cells that hold one.
    ''' </summary>
    Private Sub NexelGridCopy(SLg As LayoutType, RowOffset As Integer, Put As Action(Of Integer, Integer, Object))
        ' Sheet row is RowOffset + v, and the sheet column is the layout column itself. NexelDo
        ' uses offset 0; NexelReference uses the current row count when it appends another layout
        ' below.
        For v As Integer = 1 To SLg.ValuesRN
            Dim Vrow = SLg.ValuesROW(v).Vrow
            ' Rows without a stored row leave their sheet row empty.
            If Vrow <= 0 Then Continue For
            For b As Short = 1 To SLg.BlockNr
                For c As Integer = SLg.Block(b).Bini + 1 To SLg.Block(b).Bend
                    ' Numeric blocks copy zeros as well, so formulas read 0 rather than an empty
                    ' cell.
                    If SLg.Block(b).AsDbl Then
                        Put(RowOffset + v, c, SLg.ValuesN.DBL(Vrow, c))
                    ElseIf Not IsNothing(SLg.ValuesN(Vrow, c)) Then
                        Put(RowOffset + v, c, SLg.ValuesN(Vrow, c))
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Turns a cell's formula (pickers already replaced) into a sheet formula: every reference,
    ''' "[...]" or "#Title[...]", becomes an address, a range or a count; text in double quotes and
    ''' everything else is kept. Example: "[1]*(1+[2,-1])" on row 5 of a target whose cell is the
    ''' first column of its block, with blocks 1 and 2 starting at layout columns 2 and 3, gives
    ''' "C6*(1+D5)". A reference that cannot be resolved sets HasError.
    ''' </summary>
    Private Function NexelTranslate(oStm As oStmType, SL As LayoutType, FFi As NexelCellClass, SF As FarPoint.Win.Spread.Model.DefaultSheetDataModel, CrossSheet As Boolean, Foreign As Dictionary(Of String, Integer)) As String

        ' The text is scanned one character at a time; i always moves forward, past a whole quoted
        ' string or a whole reference at once.
        Dim F = FFi.FormulaAnte
        Dim Post As New System.Text.StringBuilder
        Dim i As Integer = 0
        While i < F.Length
            Select Case F(i)
                ' Quoted text is copied with its quotes. Without a closing quote, the rest of the
                ' formula is copied as it stands.
                Case """"c
                    Dim q = F.IndexOf(""""c, i + 1)
                    If q = -1 Then q = F.Length - 1
                    Post.Append(F, i, q - i + 1)
                    i = q + 1
                ' A reference starts with "#" (another sheet) or "["; the first "]" after it ends
                ' the reference.
                Case "#"c, "["c
                    Dim SheetName As String = String.Empty
                    Dim o = F.IndexOf("["c, i)
                    Dim e = F.IndexOf("]"c, i)
                    ' A "#" with no "[" after it, or a "]" before the "[", marks the cell in
                    ' error.
                    If o = -1 OrElse e < o Then
                        FFi.HasError = True
                        Return Nothing
                    End If
                    ' The sheet name is the trimmed text between "#" and "[".
                    If F(i) = "#"c Then SheetName = F.Substring(i + 1, o - i - 1).Trim
                    ' Body keeps the closing "]". For example, "[1,-1]" gives "1,-1]", which
                    ' NexelReference splits at "," and "]".
                    Dim Aim = NexelReference(oStm, SL, FFi, F.Substring(o + 1, e - o), SheetName, SF, CrossSheet, Foreign)
                    If String.IsNullOrEmpty(Aim) Then
                        FFi.HasError = True
                        Return Nothing
                    End If
                    Post.Append(Aim)
                    i = e + 1
                Case Else
                    Post.Append(F(i))
                    i += 1
            End Select
        End While
        Return Post.ToString

    End Function

    ''' <summary>
    ''' One reference, Body being the text after "[" up to and with "]". Fields, each "*" or empty
    ''' for the cell's own: block (a position in the layout from 1, +n/-n from the target block, or
    ''' a cube name or heading), row (+n/-n rows, or a member code of the deepest down entity) and
    ''' column (+n/-n from the cell's position in the block, or a member code of the across entity).
    ''' The row or the column field may instead hold a range command such as RANGE.UP or
    ''' COUNT.WHOLE (NexelGetRange), measured from the cell the other fields point at. Another
    ''' layout's cells are copied below this layout in SF, and its addresses moved there. Returns
    ''' Nothing when the reference cannot be resolved.
    ''' </summary>
    Private Function NexelReference(oStm As oStmType, SL As LayoutType, FFi As NexelCellClass, Body As String, SheetName As String, SF As FarPoint.Win.Spread.Model.DefaultSheetDataModel, CrossSheet As Boolean, Foreign As Dictionary(Of String, Integer)) As String

        Try
            ' SLr is the layout whose blocks and rows the reference addresses, SL is the layout
            ' being calculated; they differ only for "#Title[...]".
            Dim SLr = SL
            If SheetName <> String.Empty Then
                ' Another sheet is read only when cross-sheet references are allowed and
                ' NexelsLays knows the title.
                If Not CrossSheet OrElse IsNothing(oStm.NexelsLays) OrElse Not oStm.NexelsLays.ContainsKey(SheetName) Then Return Nothing
                SLr = oStm.NexelsLays(SheetName)
            End If

            ' Fields are indexed 1 to 3; WordsAsIs keeps the untrimmed row and column words for
            ' member codes.
            Dim Words(3) As String, WordsAsIs(3) As String
            Dim Rest = Body
            ' For example, "1,-1]" gives the block word "1" with separator ",", then the row word
            ' "-1" with separator "]", and the column field stays empty.
            For Fld As Short = 1 To 3
                Dim n = NexelGetJumpCharsNr(False, Rest, Words(Fld), WordsAsIs(Fld), Fld)
                ' An empty field returns 0 characters, so the separator is the very next
                ' character.
                If n <= 0 Then Words(Fld) = String.Empty : n = 0
                ' NexelGetJumpCharsNr also stops at ":" and ")", but only "," and "]" are accepted
                ' as separators here, so any other separator makes the reference fail.
                Dim Sep = Rest.Substring(n, 1)
                Rest = Rest.Substring(n + 1)
                If Sep = "]" Then Exit For
                ' A fourth field also makes the reference fail.
                If Sep <> "," OrElse Fld = 3 Then Return Nothing
            Next
            ' Missing fields become "*", the cell's own block, row or column.
            For Fld As Short = 1 To 3
                If String.IsNullOrEmpty(Words(Fld)) Then Words(Fld) = "*"
                If String.IsNullOrEmpty(WordsAsIs(Fld)) Then WordsAsIs(Fld) = Words(Fld)
            Next

            Dim Off As Integer
            Dim Blk As Integer = 0
            ' A relative block counts from the target block on this sheet, and from block 1 on
            ' another sheet. "*" gives offset 0.
            If NexelGetRelativeOffset(Words(1), Off) Then
                Blk = If(SheetName = String.Empty, FFi.blkTarget, 1) + Off
            ElseIf Not Integer.TryParse(Words(1), Blk) Then
                ' A word that is neither relative nor a number is looked up as a block name or
                ' heading; under Option Compare Text this match is case-insensitive.
                For b As Short = 1 To SLr.BlockNr
                    If Trim(SLr.Block(b).nam) = Words(1) OrElse Trim(SLr.Block(b).hdn) = Words(1) Then
                        Blk = b
                        Exit For
                    End If
                Next
            End If
            If Blk < 1 OrElse Blk > SLr.BlockNr Then Return Nothing
            ' The referenced block is kept on the cell; NexelGetRange and NexelGetColBySidx read
            ' it from there.
            FFi.blkRif = CShort(Blk)

            Dim Cmd As String = Nothing
            ' A command word has more than six characters, a "." at index 5 and a known main
            ' command before it. For example, "COUNT.WHOLE" or "RANGE.UP".
            Dim IsCmd = Function(w As String) w.Length > 6 AndAlso w.Substring(5, 1) = "." AndAlso NexelCmdListMain.ContainsKey(w.Substring(0, 5).ToUpper)

            ' By default the column is the same position in the referenced block as the cell's
            ' position in its own block.
            Dim ColBase = SLr.Block(Blk).Bini + FFi.ColOffset
            Dim Col = ColBase
            ' The column field is checked first and the row field second, so a row command
            ' replaces a column command when both are given.
            If IsCmd(Words(3)) Then
                Cmd = Words(3)
            ElseIf NexelGetRelativeOffset(Words(3), Off) Then
                Col = ColBase + Off
            Else
                ' The across entity is the block's own, or otherwise the first across entity of
                ' the layout.
                Dim AcrDDe = If(SLr.Block(Blk).AcrDDe > 0, SLr.Block(Blk).AcrDDe, SLr.Ents(SLr.EntsDwnNr + 1).DDe)
                ' The last argument is the column distance between the referenced block and the
                ' target block, used when the columns are searched in the target block.
                Col = NexelGetColBySidx(oStm.oDtb, SLr, FFi, AcrDDe, Words(3), WordsAsIs(3), SLr.Block(Blk).Bini - SLr.Block(FFi.blkTarget).Bini)
            End If
            ' The column must lie inside the referenced block, Bini+1 to Bend.
            If Col <= SLr.Block(Blk).Bini OrElse Col > SLr.Block(Blk).Bend Then Return Nothing

            Dim Row = FFi.Row
            If IsCmd(Words(2)) Then
                Cmd = Words(2)
            ElseIf NexelGetRelativeOffset(Words(2), Off) Then
                Row = FFi.Row + Off
            Else
                ' Rows are found by member code of the deepest down entity; an unknown code
                ' throws, and the Catch below turns that into Nothing.
                Row = NexelGetRowBySidx(oStm, SL, SheetName, Words(2), WordsAsIs(2), FFi.Row)
            End If
            ' The row must lie within the referenced layout's rows.
            If Row < 1 OrElse Row > SLr.ValuesRN Then Return Nothing

            Dim Aim As String
            If IsNothing(Cmd) Then
                ' Sheet addresses are one-based while the model is zero-based, so column and row
                ' both get +1. For example, row 5 and column 5 give "F6".
                Aim = NexelWrap(SheetName) & ColChar(Col + 1) & (Row + 1).ToString
            Else
                Dim SheetNameCmd = SheetName
                ' The sheet model is passed only for this sheet; for another sheet, count commands
                ' that read values fall back to counting every cell.
                Aim = NexelGetRange(oStm, True, Cmd, SL, FFi, Row, Col, SheetNameCmd, If(SheetName = String.Empty, SF, Nothing))
            End If
            If String.IsNullOrEmpty(Aim) Then Return Nothing

            ' A cell of another layout is read from a copy of that layout placed below this one.
            ' For example, with 20 rows in the model, 'Other'!C4 becomes C24, and the model grows
            ' to hold the copy. Each other sheet is copied only once per calculation.
            If SheetName <> String.Empty AndAlso Aim.Contains("!") Then
                Dim RowOffset As Integer
                If Not Foreign.TryGetValue(SheetName, RowOffset) Then
                    RowOffset = SF.RowCount
                    NexelGridCopy(SLr, RowOffset, AddressOf SF.SetValue)
                    SF.RowCount = RowOffset + SLr.ValuesRN + 1
                    Foreign.Add(SheetName, RowOffset)
                End If
                ' Every address in the text, including both ends of a range, is moved down by the
                ' same offset.
                Aim = Text.RegularExpressions.Regex.Replace(Aim.Substring(Aim.IndexOf("!") + 1), "([A-Z]+)([0-9]+)",
                    Function(m) m.Groups(1).Value & (CInt(m.Groups(2).Value) + RowOffset).ToString)
            End If
            ' ColChar gives "-" for a column out of its range.
            Return If(Aim.Contains("-"), Nothing, Aim)

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes a calculated value into the target block's own cube, at the cell's members; a
    ''' dimension the cell does not fix takes the single selected member of its entity. Nothing is
    ''' written unless every dimension has a member.
    ''' </summary>
    Private Sub NexelWriteIn(oStm As oStmType, FFi As NexelCellClass)

        Dim B = oStm.oLay.Block(FFi.blkTarget)
        ' Blocks without a cube have nothing to write into.
        If B.DDv <= 0 Then Exit Sub
        Dim DDv = oStm.oDtb.DDv(B.DDv)
        ' Members are worked out once and kept on the cell, for the SET commands as well.
        If IsNothing(FFi.CellMembers) Then
            FFi.CellMembers = ThisCellGetCubeMembersUsingValuesAndNED(oStm, FFi.Row, FFi.Col, Nothing, 0, Nothing, 0, False)
        End If

        ' Dimensions are indexed from 1, so at most 32 dimensions fit.
        Dim Idxs(32) As Integer
        ' Each dimension takes the cell's member, or else the single selected member of its
        ' entity; if a dimension gets neither, nothing is written.
        For d As Short = 1 To DDv.Dims.nrd
            Dim dde = DDv.Dims.DDe(d)
            If FFi.CellMembers.ContainsKey(dde) Then
                Idxs(d) = FFi.CellMembers(dde)
            ElseIf oStm.SessionDTB.oEnt(dde).Instat = 1 AndAlso oStm.SessionDTB.DDeSingIdx(dde) > 0 Then
                Idxs(d) = oStm.SessionDTB.DDeSingIdx(dde)
            Else
                Exit Sub
            End If
        Next

        ' Numeric blocks write the calculated double, other blocks the object result.
        Dim NewVal As Object = If(FFi.AsDbl, CObj(FFi.ValueDBL), FFi.ValueOBJ)
        Dim Parsed As Boolean = False
        ' The writing event stays reset while any write on this cube is in progress; the counter,
        ' kept at 0 or above, sets the event again when the last write ends, even if the save
        ' throws.
        SyncLock DDv.SLK_DDV_COUNTERS
            DDv.SLK_WRITING.Reset()
            DDv.SLK_WRITING_COUNTER += 1
        End SyncLock
        Try
            RGA_01.DoEntrySaveDoFis(oStm, DDv, Idxs, NewVal, False, Parsed, False)
        Finally
            SyncLock DDv.SLK_DDV_COUNTERS
                DDv.SLK_WRITING_COUNTER = Math.Max(0, DDv.SLK_WRITING_COUNTER - 1)
                If DDv.SLK_WRITING_COUNTER = 0 Then DDv.SLK_WRITING.Set()
            End SyncLock
        End Try
        ' When the save reports Parsed, the cube's conjunction is saved straight away through a
        ' CNJ thread.
        If Parsed Then
            Dim CnjThread = New THREADS.CNJthreadClass(oStm, oStm.oDtb.DDj(DDv.CNJ), False)
            CnjThread.BEngCNJsave()
        End If

    End Sub

    ''' <summary>
    ''' Runs the cell's SET commands after a calculation. The condition picks Then or Else, and each
    ''' named cube gets the value, negated for a lower-case name. A total block rescales the cube by
    ''' new value / current total through a one-block calculation layout. An entry block writes the
    ''' value at the cell's members. Returns True once any command has been applied, and False for a
    ''' non-numeric block or when the last command failed.
    ''' </summary>
    Private Function DoEntrySaveValuesFromRowColToTargetCube(oStm As oStmType, FFi As NexelCellClass, NewValDBL As Double, NewValOBJ As Object) As Boolean

        Dim Row = FFi.Row
        Dim Col = FFi.Col

        Dim cdx As Dictionary(Of Short, Integer) = FFi.CellMembers

        Dim ThisChanged As Boolean

        Dim SL = oStm.oLay

        ' No SET commands means nothing to do and False.
        If FFi.ThenSETs.Count = 0 Then
            Return False
        End If

        ThisChanged = False

        Dim ThisSets As List(Of String)
        Dim ThisRuns As List(Of String)

        Dim TrueIsCondOK = True

        ' The condition compares the new double with condDBL. For example, "IF >100 THEN
        ' SET(V0100) ELSE SET(V0200)" with a value of 150 uses the Then list.
        If FFi.condON Then
            Select Case FFi.condOperator
                Case NexelCellClass.NexelConditionOperatorwEnum.gt
                    TrueIsCondOK = NewValDBL > FFi.condDBL
                Case NexelCellClass.NexelConditionOperatorwEnum.lt
                    TrueIsCondOK = NewValDBL < FFi.condDBL
                Case NexelCellClass.NexelConditionOperatorwEnum.ge
                    TrueIsCondOK = NewValDBL >= FFi.condDBL
                Case NexelCellClass.NexelConditionOperatorwEnum.le
                    TrueIsCondOK = NewValDBL <= FFi.condDBL
                Case NexelCellClass.NexelConditionOperatorwEnum.eq
                    TrueIsCondOK = NewValDBL = FFi.condDBL
            End Select
        End If

        If TrueIsCondOK Then
            ThisSets = FFi.ThenSETs
            ThisRuns = FFi.ThenRUNs
        Else
            ThisSets = FFi.ElseSETs
            ThisRuns = FFi.ElseRUNs
        End If

        For Each RUN In ThisRuns
        Next

        For Each FF In ThisSets
            Try
                ' The block is the one holding the cell's column in the current layout.
                Dim blk As Short = SL.ValuesCOL(Col).blk

                ' ParseExecCMDdo lower-cases a cube name written with a leading "-", so a
                ' lower-case "v" means the value is written negated.
                Dim isNegated = FF.StartsWith("v")

                ' The name is upper-cased again for the lookup.
                Dim DDv = oStm.oDtb.DDv(oStm.oDtb.DDvBiggestByNam(FF.ToUpper))

                ' serve il fattore per scalarizzare l'aggregato negli elementi

                Dim ElementsNr As Double

                Dim ElementValue As Object

                ' A non-numeric block stops the whole function with False, skipping any remaining
                ' commands.
                If Not SL.Block(blk).AsDbl Then
                    Return False
                End If

                If isNegated Then
                    ElementValue = -NewValDBL
                Else
                    ElementValue = NewValDBL
                End If

                ' The cube's current total is taken as the divisor for the rescaling below.
                ElementsNr = JOB_02.JOB02total(oStm, DDv, False)

                Dim IsAlreadyParsed As Boolean = False

                ' Members are worked out here only if the constructor did not already do so.
                If cdx Is Nothing Then
                    cdx = ThisCellGetCubeMembersUsingValuesAndNED(oStm, Row, Col, Nothing, 0, Nothing, 0, False)
                End If

                ' A total block with a non-zero current total spreads the new value over the
                ' cube's cells: every cell is multiplied by new / current.
                If SL.Block(blk).UseIt = BlockUseCodes.BlockUseTotal AndAlso
                    ElementsNr <> 0 Then

                    ' The current layout is replaced by a one-block calculation layout and
                    ' restored in the Finally, so the calling layout survives a failure.
                    Dim dLayCopy = SL

                    Try

                        oStm.SessionDTB.oJob.JOBrunning = True

                        oStm.oLay = GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)
                        oStm.oLay.BlockNr = 1
                        ReDim oStm.oLay.Block(1)
                        oStm.oLay.Block(1).Initialize()

                        ' For example, a current total of 200 and a new value of 300 give a ratio
                        ' of 1.5 and the formula "a*1.5".
                        Dim ratio = NewValDBL / ElementsNr

                        ' A ratio of 1 leaves every cell as it is, so no calculation runs.
                        If ratio = 1 Then
                            ThisChanged = True
                            Exit Try
                        End If

                        oStm.oLay.Block(1).algNX = "a*" & ratio.ToString

                        ' A ratio printed in E notation is written again with 20 fixed decimals,
                        ' because the formula must carry a plain number.
                        If oStm.oLay.Block(1).algNX.Contains("E") Then
                            oStm.oLay.Block(1).algNX = "a*" & String.Format("{0:F20}", ratio)
                        End If

                        ' 44 is the character code of the comma; with a comma decimal separator
                        ' the formula's decimal comma is turned into a point.
                        If wbDecChar = 44 Then
                            oStm.oLay.Block(1).algNX = oStm.oLay.Block(1).algNX.Replace(",", ".")
                        End If

                        oStm.oLay.Block(1).nam = DDv.nam
                        oStm.oLay.Block(1).tipo = BlockTypeCode.BlockTypeCalc
                        ' The formula is prepared on the temporary layout before the cube data is
                        ' loaded and the job flow runs.
                        oStm.EngAlg.GloFormuleFF(oStm, True, False)

                        Dim Opz = DDv.tenMode = 0

                        DDv.BAR5Load(oStm, Opz)

                        oStm.oLay.IsJOB = True

                        JOB_00.JOBentsSet(oStm, 0, True, False, Nothing)

                        oStm.SessionDTB.oJob.JOBtargetDDv = DDv.iDDv
                        oStm.SessionDTB.oJob.JOBbiggestDDv = oStm.SessionDTB.oJob.JOBtargetDDv

                        ' An empty cube is left unchanged; only a cube with data goes through the
                        ' job flow.
                        If oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBbiggestDDv).IsEmpty(False) Then

                        Else
                            JOB_02.JOB02flow(oStm, True, False, False, False, True, False)
                            ThisChanged = True
                        End If

                    Catch ex As Exception
                        ' The exception is passed on after the Finally, and the outer Catch turns
                        ' it into ThisChanged = False.
                        Throw
                    Finally

                        oStm.oLay = dLayCopy
                        oStm.SessionDTB.oJob.JOBrunning = False

                    End Try

                ElseIf SL.Block(blk).UseIt = BlockUseCodes.BlockUseEntry Then

                    ' Entry block: each dimension takes the cell's member or the single selected
                    ' member of its entity, and the value is written only when every dimension got
                    ' one.
                    Dim Idxs(32) As Integer
                    Dim CoordGood As Short = 0

                    For Dim1 = 1 To DDv.Dims.nrd

                        Dim dde = DDv.Dims.DDe(Dim1)

                        If cdx.ContainsKey(dde) Then
                            CoordGood += 1S
                            Idxs(Dim1) = cdx(dde)
                            Continue For
                        End If

                        If oStm.SessionDTB.oEnt(dde).Instat = 1 AndAlso oStm.SessionDTB.DDeSingIdx(dde) > 0 Then
                            CoordGood += 1S
                            Idxs(Dim1) = oStm.SessionDTB.DDeSingIdx(dde)
                            Continue For
                        End If

                    Next

                    If CoordGood = DDv.Dims.nrd Then

                        ' The same writer counter and event are kept as in NexelWriteIn.
                        SyncLock DDv.SLK_DDV_COUNTERS
                            DDv.SLK_WRITING.Reset()
                            DDv.SLK_WRITING_COUNTER += 1
                        End SyncLock

                        Try
                            RGA_01.DoEntrySaveDoFis(oStm, DDv, Idxs, ElementValue, False, IsAlreadyParsed, False)
                        Finally
                            SyncLock DDv.SLK_DDV_COUNTERS
                                DDv.SLK_WRITING_COUNTER = Math.Max(0, DDv.SLK_WRITING_COUNTER - 1)
                                If DDv.SLK_WRITING_COUNTER = 0 Then DDv.SLK_WRITING.Set()
                            End SyncLock
                        End Try
                        ThisChanged = True
                    Else

                        ' tutto il resto verrà fatto alla fine

                    End If

                End If

                ' When the save reports the cube as parsed, its conjunction is saved straight away
                ' through a CNJ thread.
                If IsAlreadyParsed Then
                    ' serve per salvataggio worksheets che va fatto una volta per tutte le formule su udo => NO => enterral
                    ' lo facciamo per immediatezza => SI
                    Dim CnjThread = New THREADS.CNJthreadClass(oStm, oStm.oDtb.DDj(DDv.CNJ), False)
                    CnjThread.BEngCNJsave()
                End If

                ' After a command is processed, the block is no longer marked as having dirty
                ' values.
                SL.Block(blk).DirtyValues = False

                ThisChanged = True

            Catch ex As Exception
                ' A failing command only sets the result to False; the next commands are still
                ' tried.
                ThisChanged = False
            End Try
        Next

        Return ThisChanged

    End Function

    ''' <summary>
    ''' Sheet prefix for an address, such as 'Title'!; an empty name gives no prefix.
    ''' </summary>
    Private Function NexelWrap(SheetName As String) As String
        Return If(String.IsNullOrEmpty(SheetName), String.Empty, "'" & SheetName & "'" & "!")
    End Function

    ''' <summary>
    ''' Turns a range command word into an address, a range or a count, measured around the
    ''' reference row and column. The row run comes from NexelVrow: rows VrowIni..VrowEnd, written
    ''' as one-based addresses. SheetName is cleared on return through ByRef, and any failure
    ''' returns Nothing.
    ''' </summary>
    Private Function NexelGetRange(oStm As oStmType, ByRef active As Boolean, word As String, SLcur As LayoutType, FFi As NexelCellClass, RifRow1 As Integer, RifCol1 As Integer, ByRef SheetName As String, Optional SF As Object = Nothing) As String

        Try

            ' "[0-2],[0-4] : [:2],[:10] :  [0-2] : [0-4]"
            If word.Substring(5, 1) <> "." Then
                ' A word without "." at index 5 gives "0", since the Integer 0 is returned as
                ' text.
                SheetName = String.Empty
                Return 0
            End If

            Dim Aim = ""

            Dim colNr As Short
            Dim SheetNameWrapped As String = NexelWrap(SheetName)

            Dim SL As LayoutType
            Dim SheetOffset As Short

            ' For another sheet, colNr stays 0 and SheetOffset is 1, so block 1 of that layout is
            ' used; on this sheet, the referenced block is used.
            If Not String.IsNullOrEmpty(SheetName) Then
                SL = oStm.NexelsLays(SheetName)
                SheetOffset = 1
            Else
                SL = SLcur
                colNr = FFi.blkRif
            End If

            ' Main and range keys are found by containment in the upper-cased word, trying them in
            ' the order the dictionaries enumerate them. A word with no range key keeps _Default
            ' and is handled as WHOLE.
            Dim ToFind = word.ToUpper.Trim

            ' MAIN
            Dim NexelMain As NexelMainModesEnum
            For Each key In NexelCmdListMain.Keys
                If ToFind.Contains(key) Then
                    NexelMain = NexelCmdListMain(key)
                    Exit For
                End If
            Next

            ' RANGE
            Dim NexelRange As NexelAreaModesEnum
            For Each key In NexelCmdListRange.Keys
                If ToFind.Contains(key) Then
                    NexelRange = NexelCmdListRange(key)
                    Exit For
                End If
            Next

            ' The runs are built for the layout being read if it has none yet.
            If IsNothing(SL.NexelVrow) Then
                SetNexelVrow(SL)
            End If

            Aim = String.Empty

            Dim colNrTarget As Integer
            Dim RowRifCumulative As Integer

            ' RowRifCumulative is the reference row as a one-based sheet address.
            RowRifCumulative = RifRow1 + 1

            ' For example, with reference row 6 inside a run of rows 3 to 8, rowIni is 4, rowEnd
            ' is 9 and RowRifCumulative is 7.
            Dim rowIni As Integer = SL.NexelVrow(RifRow1).VrowIni + 1
            Dim rowEnd As Integer = SL.NexelVrow(RifRow1).VrowEnd + 1

            Select Case NexelRange
            ' WHOLE covers the run's rows across the block, from column address ColChar(Bini+2) to
            ' ColChar(Bend).
            Case NexelAreaModesEnum.Whole, NexelAreaModesEnum._Default
                colNrTarget = SL.Block(SheetOffset + colNr).Bini + 2
                Dim colNrTargetEnd = SL.Block(SheetOffset + colNr).Bend
                Select Case NexelMain
                Case NexelMainModesEnum.Range ' = 1
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & rowIni.ToString & ":" &
                      ColChar(colNrTargetEnd) & rowEnd.ToString
                Case NexelMainModesEnum.Count
                    ' COUNT gives rows times columns without reading any values.
                    Dim r As Integer = (rowEnd - rowIni + 1) * (Math.Abs(colNrTargetEnd - colNrTarget) + 1)
                    Aim = r.ToString
                Case NexelMainModesEnum.CountEX
                    ' CNTEX reads the values and counts the non-zero cells, going back to the
                    ' zero-based model with -1. Without a model, the call throws and every cell of
                    ' the area is counted instead.
                    Try
                        Dim rr As Integer = 0
                        For colNri As Integer = colNrTarget To colNrTargetEnd
                            For rowNri As Integer = rowIni To rowEnd
                                If SF.GetValue(rowNri - 1, colNri - 1) <> 0 Then
                                    rr += 1
                                End If
                            Next
                        Next
                        Aim = rr.ToString
                    Catch ex As Exception
                        Dim rr As Integer = (rowEnd - rowIni + 1) * (Math.Abs(colNrTargetEnd - colNrTarget) + 1)
                        Aim = rr.ToString
                    End Try
                Case NexelMainModesEnum.Point
                    Aim = SheetNameWrapped & ColChar(colNrTargetEnd) & rowEnd.ToString
                End Select
            ' UP runs from the start of the run to the reference row in the reference column. For
            ' example, with the numbers above and column E: RANGE.UP is "E4:E7", COUNT.UP is 4 and
            ' POINT.UP is "E4".
            Case NexelAreaModesEnum.Up
                colNrTarget = RifCol1 + 1
                Dim colNrTargetEnd As Integer = colNrTarget
                Select Case NexelMain
                Case NexelMainModesEnum.Range ' = 1
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & rowIni.ToString & ":" &
                      ColChar(colNrTargetEnd) & RowRifCumulative.ToString
                Case NexelMainModesEnum.Count
                    Dim r As Integer = Math.Abs(RowRifCumulative - rowIni + 1)
                    Aim = r.ToString
                Case NexelMainModesEnum.CountEX
                    Try
                        Dim rr As Integer = 0
                        For rowNri As Integer = rowIni To RowRifCumulative
                            If SF.GetValue(rowNri - 1, colNrTarget - 1) <> 0 Then
                                rr += 1
                            End If
                        Next
                        Aim = rr.ToString
                    Catch ex As Exception
                        Dim rr As Integer = Math.Abs(RowRifCumulative - rowIni + 1)
                        Aim = rr.ToString
                    End Try
                Case NexelMainModesEnum.Point
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & rowIni.ToString
                End Select
            ' DOWN runs from the reference row to the end of the run. For example, with the
            ' numbers above: "E7:E9" and a count of 3.
            Case NexelAreaModesEnum.Down
                colNrTarget = RifCol1 + 1
                Dim colNrTargetEnd As Integer = colNrTarget
                Select Case NexelMain
                Case NexelMainModesEnum.Range ' = 1
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & RowRifCumulative.ToString & ":" &
                      ColChar(colNrTargetEnd) & rowEnd.ToString
                Case NexelMainModesEnum.Count
                    Dim r As Integer = Math.Abs(rowEnd - RowRifCumulative + 1)
                    Aim = r.ToString
                Case NexelMainModesEnum.CountEX
                    Try
                        Dim rr As Integer = 0
                        For rowNri As Integer = RowRifCumulative To rowEnd
                            If SF.GetValue(rowNri - 1, colNrTarget - 1) <> 0 Then
                                rr += 1
                            End If
                        Next
                        Aim = rr.ToString
                    Catch ex As Exception
                        Dim rr As Integer = Math.Abs(rowEnd - RowRifCumulative + 1)
                        Aim = rr.ToString
                    End Try
                Case NexelMainModesEnum.Point
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & rowEnd.ToString
                End Select
            ' LEFT runs along the reference row from the block's first column to the reference
            ' column.
            Case NexelAreaModesEnum.Left
                colNrTarget = SL.Block(SheetOffset + colNr).Bini + 2
                Dim colNrTargetEnd As Integer = RifCol1 + 1
                Select Case NexelMain
                Case NexelMainModesEnum.Range ' = 1
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & RowRifCumulative.ToString & ":" &
                      ColChar(colNrTargetEnd) & RowRifCumulative.ToString
                Case NexelMainModesEnum.Count
                    Dim r As Integer = Math.Abs(colNrTargetEnd - colNrTarget + 1)
                    Aim = r.ToString
                Case NexelMainModesEnum.CountEX
                    Try
                        Dim rr As Integer = 0
                        For colNri As Integer = colNrTarget To colNrTargetEnd
                            If SF.GetValue(RowRifCumulative - 1, colNri - 1) <> 0 Then
                                rr += 1
                            End If
                        Next
                        Aim = rr.ToString
                    Catch ex As Exception
                        Dim rr As Integer = Math.Abs(colNrTargetEnd - colNrTarget + 1)
                        Aim = rr.ToString
                    End Try
                Case NexelMainModesEnum.Point
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & RowRifCumulative.ToString
                End Select
            ' RIGHT runs along the reference row from the reference column to the block's Bend
            ' column.
            Case NexelAreaModesEnum.Right
                colNrTarget = RifCol1 + 1
                Dim colNrTargetEnd As Integer = SL.Block(SheetOffset + colNr).Bend
                Select Case NexelMain
                Case NexelMainModesEnum.Range ' = 1
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & RowRifCumulative.ToString & ":" &
                      ColChar(colNrTargetEnd) & RowRifCumulative.ToString
                Case NexelMainModesEnum.Count
                    Dim r As Integer = Math.Abs(colNrTargetEnd - colNrTarget + 1)
                    Aim = r.ToString
                Case NexelMainModesEnum.CountEX
                    Try
                        Dim rr As Integer = 0
                        For colNri As Integer = colNrTarget To colNrTargetEnd
                            If SF.GetValue(RowRifCumulative - 1, colNri - 1) <> 0 Then
                                rr += 1
                            End If
                        Next
                        Aim = rr.ToString
                    Catch ex As Exception
                        Dim rr As Integer = Math.Abs(colNrTargetEnd - colNrTarget + 1)
                        Aim = rr.ToString
                    End Try
                Case NexelMainModesEnum.Point
                    Aim = SheetNameWrapped & ColChar(colNrTargetEnd) & RowRifCumulative.ToString
                End Select
            ' VERTICAL covers the whole run in the reference column, whatever the reference row.
            Case NexelAreaModesEnum.Vertical
                colNrTarget = RifCol1 + 1
                Dim colNrTargetEnd As Integer = colNrTarget
                Select Case NexelMain
                Case NexelMainModesEnum.Range ' = 1
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & rowIni.ToString & ":" &
                      ColChar(colNrTargetEnd) & rowEnd.ToString
                Case NexelMainModesEnum.Count
                    Dim r As Integer = Math.Abs(rowEnd - rowIni + 1)
                    Aim = r.ToString
                Case NexelMainModesEnum.CountEX
                    Try
                        Dim rr As Integer = 0
                        For rowNri As Integer = rowIni To rowEnd
                            If SF.GetValue(rowNri - 1, colNrTarget - 1) <> 0 Then
                                rr += 1
                            End If
                        Next
                        Aim = rr.ToString
                    Catch ex As Exception
                        Dim rr As Integer = Math.Abs(rowEnd - rowIni + 1)
                        Aim = rr.ToString
                    End Try
                Case NexelMainModesEnum.Point
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & rowEnd.ToString
                End Select
            ' HORIZONTAL covers the reference row across the block.
            Case NexelAreaModesEnum.Horizontal
                colNrTarget = SL.Block(SheetOffset + colNr).Bini + 2
                Dim colNrTargetEnd As Integer = SL.Block(SheetOffset + colNr).Bend
                Select Case NexelMain
                Case NexelMainModesEnum.Range ' = 1
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & RowRifCumulative.ToString & ":" &
                      ColChar(colNrTargetEnd) & RowRifCumulative.ToString
                Case NexelMainModesEnum.Count
                    Dim r As Integer = Math.Abs(colNrTargetEnd - colNrTarget + 1)
                    Aim = r.ToString
                Case NexelMainModesEnum.CountEX
                    Try
                        Dim rr As Integer = 0
                        For colNri As Integer = colNrTarget To colNrTargetEnd
                            If SF.GetValue(RowRifCumulative - 1, colNri - 1) <> 0 Then
                                rr += 1
                            End If
                        Next
                        Aim = rr.ToString
                    Catch ex As Exception
                        Dim rr As Integer = Math.Abs(colNrTargetEnd - colNrTarget + 1)
                        Aim = rr.ToString
                    End Try
                Case NexelMainModesEnum.Point
                    Aim = SheetNameWrapped & ColChar(colNrTargetEnd) & RowRifCumulative.ToString
                End Select
            ' TOP gives the same results as UP.
            Case NexelAreaModesEnum.Top
                colNrTarget = RifCol1 + 1
                Dim colNrTargetEnd As Integer = colNrTarget
                Select Case NexelMain
                Case NexelMainModesEnum.Range ' = 1
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & rowIni.ToString & ":" &
                      ColChar(colNrTargetEnd) & RowRifCumulative.ToString
                Case NexelMainModesEnum.Count
                    Dim r As Integer = Math.Abs(RowRifCumulative - rowIni + 1)
                    Aim = r.ToString
                Case NexelMainModesEnum.CountEX
                    Try
                        Dim rr As Integer = 0
                        For rowNri As Integer = rowIni To RowRifCumulative
                            If SF.GetValue(rowNri - 1, colNrTarget - 1) <> 0 Then
                                rr += 1
                            End If
                        Next
                        Aim = rr.ToString
                    Catch ex As Exception
                        Dim rr As Integer = Math.Abs(RowRifCumulative - rowIni + 1)
                        Aim = rr.ToString
                    End Try
                Case NexelMainModesEnum.Point
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & rowIni.ToString
                End Select
            ' BOTTOM gives the same results as DOWN.
            Case NexelAreaModesEnum.Bottom
                colNrTarget = RifCol1 + 1
                Dim colNrTargetEnd As Integer = colNrTarget
                Select Case NexelMain
                Case NexelMainModesEnum.Range ' = 1
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & RowRifCumulative.ToString & ":" &
                      ColChar(colNrTargetEnd) & rowEnd.ToString
                Case NexelMainModesEnum.Count
                    Dim r As Integer = Math.Abs(rowEnd - RowRifCumulative + 1)
                    Aim = r.ToString
                Case NexelMainModesEnum.CountEX
                    Try
                        Dim rr As Integer = 0
                        For rowNri As Integer = RowRifCumulative To rowEnd
                            If SF.GetValue(rowNri - 1, colNrTarget - 1) <> 0 Then
                                rr += 1
                            End If
                        Next
                        Aim = rr.ToString
                    Catch ex As Exception
                        Aim = Math.Abs(rowEnd - RowRifCumulative + 1).ToString
                    End Try
                Case NexelMainModesEnum.Point
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & rowEnd.ToString
                End Select
            ' SUBTOTAL and TOTAL only have a POINT form; their other forms leave Aim empty, so
            ' NexelReference rejects the reference.
            Case NexelAreaModesEnum.SubTotal
                colNrTarget = RifCol1 + 1
                Dim colNrTargetEnd As Integer = colNrTarget
                Select Case NexelMain
                Case NexelMainModesEnum.Range ' = 1
                Case NexelMainModesEnum.Count
                Case NexelMainModesEnum.CountEX
                Case NexelMainModesEnum.Point
                    ' The point is the row just after the run, as an address, which is the run's
                    ' total row when one follows it.
                    Dim rr As Integer = rowEnd + 1
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & rr.ToString
                End Select
            Case NexelAreaModesEnum.Total
                colNrTarget = RifCol1 + 1
                Dim colNrTargetEnd As Integer = colNrTarget
                Select Case NexelMain
                Case NexelMainModesEnum.Range ' = 1
                Case NexelMainModesEnum.Count
                Case NexelMainModesEnum.CountEX
                Case NexelMainModesEnum.Point
                    ' TOTAL points at the layout's last row.
                    Aim = SheetNameWrapped & ColChar(colNrTarget) & (SL.ValuesRN + 1).ToString
                End Select
            End Select
            ' The sheet name is cleared so the caller does not move the returned address again.
            SheetName = String.Empty
            Return Aim

        Catch ex As Exception
            SheetName = String.Empty
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the index of the first field separator in text, and sets word to the trimmed text
    ''' before it. For example, "-1]" gives 2 and "-1". A separator at index 0, or none at all,
    ''' returns 0 with an empty word. For fields 2 and 3, wordAsIs keeps the leading spaces.
    ''' </summary>
    Private Function NexelGetJumpCharsNr(IsByRow As Boolean, text As String, ByRef word As String, ByRef wordAsIs As String, FldNr As Short) As Integer

        Try

            ' "]", ",", ":" and ")" all count as separators, as does any ";" already in the text.
            text = text.Replace("]", ";").Replace(",", ";").Replace(":", ";").Replace(")", ";")

            Dim i = text.IndexOf(";")

            ' VB turns the Boolean False into 0 for the Integer result.
            If i <= 0 Then
                word = String.Empty
                Return False
            End If

            word = text.Substring(0, i).Trim

            ' Or evaluates both sides, which has no effect here because both sides are plain
            ' comparisons.
            If FldNr = 2 Or FldNr = 3 Then
                wordAsIs = RTrim(text.Substring(0, i))
            End If

            Return i

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' True when word is relative: "*" gives offset 0, "+n" or "-n" give n. Any other first
    ''' character, "&amp;" included, returns False, and the caller treats the word as an absolute
    ''' number, a name or a code.
    ''' </summary>
    Private Function NexelGetRelativeOffset(word As String, ByRef HereOffset As Integer, Optional SL As LayoutType = Nothing, Optional FFi As NexelCellClass = Nothing, Optional ColOffsetBase As Integer = 0) As Boolean
        Try

            Select Case word.Substring(0, 1)
            Case "&" ' NexelOffsetGCommand

            Case "*"
                HereOffset = 0
                Return True
            ' The sign is part of the parsed number. For example, "-2" gives -2; "+x" fails the
            ' parse and returns False.
            Case "-", "+" ' NexelOffsetCommand
                Return Integer.TryParse(word, HereOffset) ' row or column current
            Case Else ' NexRowAbsolute "0"oppure "0-n" = offset relativo da 0-Messo
                Return False
            End Select

        Catch ex As Exception
            FFi.HasError = True
            Return False
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Row of the member whose code is given, for the deepest down entity. On this sheet, the
    ''' current row's run is searched first, then rows 2 to ValuesRN-1; on another sheet, only the
    ''' whole range is searched. The last match wins, and 0 means no row.
    ''' </summary>
    Private Function NexelGetRowBySidx(oStm As oStmType, SL As LayoutType, SheetName As String, code As String, codeAsIs As String, RowCur As Integer) As Integer

        If Not String.IsNullOrEmpty(SheetName) Then
            SL = oStm.NexelsLays(SheetName)
        End If

        Dim sIdx As Integer
        Dim iRow As Integer
        ' The deepest down entity is the last down entity of the layout being read.
        Dim ENTidx As Short = SL.Ents(SL.EntsDwnNr).DDe

        ' The trimmed code is tried first, then the untrimmed one; an unknown code throws.
        If oStm.oDtb.ENT(ENTidx).XCDR.dicCX_ContainsKey(code) Then
            sIdx = oStm.oDtb.ENT(ENTidx).XCDR.dicCX_Get(code)
        ElseIf oStm.oDtb.ENT(ENTidx).XCDR.dicCX_ContainsKey(codeAsIs) Then
            sIdx = oStm.oDtb.ENT(ENTidx).XCDR.dicCX_Get(codeAsIs)
        Else
            Throw New Exception()
        End If

        ' Only on this sheet is the search limited to the run around the current row, so a code
        ' repeated in other runs resolves to the nearest one.
        If String.IsNullOrEmpty(SheetName) Then
            If IsNothing(SL.NexelVrow) Then
                SetNexelVrow(SL)
            End If
            For i As Integer = SL.NexelVrow(RowCur).VrowIni To SL.NexelVrow(RowCur).VrowEnd
                If SL.ValuesROW(i).sIdx = sIdx Then
                    iRow = i
                End If
            Next
        End If

        ' Without a match in the run, or on another sheet, every row except the first and the last
        ' is searched.
        If iRow = 0 Then
            For i As Integer = 2 To SL.ValuesRN - 1
                If SL.ValuesROW(i).sIdx = sIdx Then
                    iRow = i
                End If
            Next
        End If

        Return iRow

    End Function

    ''' <summary>
    ''' Column of the across member whose code is given. The referenced block's own columns are
    ''' searched when it has its own across entity; otherwise the target block's columns are
    ''' searched and the match is shifted by OffsetColBase. Returns 0 when no column matches, which
    ''' NexelReference rejects.
    ''' </summary>
    Private Function NexelGetColBySidx(oDtb As COMMON_TYPES_D.oDtbType, SL As LayoutType, FFi As NexelCellClass, HereDDe As Short, code As String, codeAsIs As String, OffsetColBase As Integer) As Integer

        Dim eIdx As Integer
        NexelGetColBySidx = 0

        If oDtb.ENT(HereDDe).XCDR.dicCX_ContainsKey(code) Then
            eIdx = oDtb.ENT(HereDDe).XCDR.dicCX_Get(code)
        ElseIf oDtb.ENT(HereDDe).XCDR.dicCX_ContainsKey(codeAsIs) Then
            eIdx = oDtb.ENT(HereDDe).XCDR.dicCX_Get(codeAsIs)
        Else
            Throw New Exception()
        End If

        ' Unknown codes throw above, so only a known member with no matching column returns 0.
        If SL.Block(FFi.blkRif).AcrDDe > 0 Then
            Dim b As Short = FFi.blkRif
            For c As Integer = SL.Block(b).Bini + 1 To SL.Block(b).Bend
                If SL.ValuesCOL(c).eidx = eIdx Then
                    NexelGetColBySidx = c
                    Exit For
                End If
            Next
        Else
            Dim b As Short = FFi.blkTarget
            For c As Integer = SL.Block(b).Bini + 1 To SL.Block(b).Bend
                If SL.ValuesCOL(c).eidx = eIdx Then
                    ' For example, a match at column 6 of a target block with Bini 4, referring to
                    ' a block with Bini 10, gives 6 + 6 = 12.
                    NexelGetColBySidx = c + OffsetColBase
                    Exit For
                End If
            Next
        End If

    End Function

    ''' <summary>
    ''' Builds NexelVrow: for each row, the first (VrowIni) and last (VrowEnd) value row of the run
    ''' of value rows (rife above 0) that it belongs to or closes. For example, with value rows 3 to
    ''' 6 and a total at row 7, rows 3 to 7 all get 3 and 6. NexelVcol is only sized here.
    ''' </summary>
    Public Sub SetNexelVrow(SL As LayoutType)

        ' The runs are kept until someone sets NexelVrow to Nothing, so callers clear it when the
        ' rows may have changed.
        If Not IsNothing(SL.NexelVrow) Then Exit Sub

        ReDim SL.NexelVrow(SL.ValuesRN)
        ReDim SL.NexelVcol(SL.ValuesCN)

        ' RIGHE
        Dim rowIni As Integer = 0
        ' Forward pass: a value row after a non-value row starts a run, and every later row keeps
        ' that start until the next run begins.
        For v As Integer = 2 To SL.ValuesRN
            With SL.NexelVrow(v)
                If SL.ValuesROW(v - 1).rife <= 0 AndAlso SL.ValuesROW(v).rife > 0 Then
                    rowIni = v
                End If
                .VrowIni = rowIni
            End With
        Next

        Dim rowEnd As Integer = 0
        ' Backward pass over rows ValuesRN-1 down to 2; the last row is set separately below.
        For v As Integer = SL.ValuesRN - 1 To 2 Step -1
            With SL.NexelVrow(v)
                ' A non-value row takes the last value row above it, so a total row ends at the
                ' run it closes.
                If SL.ValuesROW(v).rife <= 0 Then
                    For r As Integer = v - 1 To 2 Step -1
                        If SL.ValuesROW(r).rife > 0 Then
                            rowEnd = r
                            Exit For
                        End If
                    Next
                ElseIf SL.ValuesROW(v + 1).rife <= 0 AndAlso SL.ValuesROW(v).rife > 0 Then
                    rowEnd = v
                End If
                .VrowEnd = rowEnd
            End With
        Next
        ' The last row ends EntsDwnNr rows before the end. For example, with ValuesRN 10 and 2
        ' down entities it ends at row 8.
        SL.NexelVrow(SL.ValuesRN).VrowEnd = SL.ValuesRN - SL.EntsDwnNr

    End Sub

    ''' <summary>
    ''' One-based column number to sheet letters. For example, 1 gives "A", 28 gives "AB" and 702
    ''' gives "ZZ"; beyond two letters, or below 1, "-" is returned.
    ''' </summary>
    Private Function ColChar(num As Integer) As String
        num -= 1
        If num < 0 Or num >= 702 Then Return "-"
        If num < 26 Then
            Return Chr(num + 65)
        Else
            ' For example, 28 becomes 27, and 27 \ 26 = 1 gives "A" while 27 Mod 26 = 1 gives "B".
            Return Chr((num \ 26) + 64) & Chr((num Mod 26) + 65)
        End If
    End Function

    ''' <summary>
    ''' Dictionary.Add throws on an existing key, so this must run only once; NexelDo calls it only
    ''' while the main list is empty.
    ''' </summary>
    Public Sub NexelCmdListSet()

        ' MAIN
        NexelCmdListMain.Add("RANGE", NexelMainModesEnum.Range)
        NexelCmdListMain.Add("COUNT", NexelMainModesEnum.Count)
        NexelCmdListMain.Add("CNTEX", NexelMainModesEnum.CountEX)
        NexelCmdListMain.Add("POINT", NexelMainModesEnum.Point)

        ' RANGE
        NexelCmdListRange.Add("WHOLE", NexelAreaModesEnum.Whole)
        NexelCmdListRange.Add("UP", NexelAreaModesEnum.Up)
        NexelCmdListRange.Add("DOWN", NexelAreaModesEnum.Down)
        NexelCmdListRange.Add("LEFT", NexelAreaModesEnum.Left)
        NexelCmdListRange.Add("RIGHT", NexelAreaModesEnum.Right)
        NexelCmdListRange.Add("VERTICAL", NexelAreaModesEnum.Vertical)
        NexelCmdListRange.Add("HORIZONTAL", NexelAreaModesEnum.Horizontal)
        NexelCmdListRange.Add("TOP", NexelAreaModesEnum.Top)
        NexelCmdListRange.Add("BOTTOM", NexelAreaModesEnum.Bottom)
        ' SUBTOTAL is added before TOTAL, so a SUBTOTAL word, which also contains "TOTAL", is
        ' matched as SUBTOTAL when keys are enumerated in the order they were added.
        NexelCmdListRange.Add("SUBTOTAL", NexelAreaModesEnum.SubTotal)
        NexelCmdListRange.Add("TOTAL", NexelAreaModesEnum.Total)

    End Sub

    Public Const NexelSubPathName As String = "\Nexel"
    ''' <summary>
    ''' Five-letter command prefixes mapped to their main modes, looked up by NexelReference and
    ''' NexelGetRange.
    ''' </summary>
    Public NexelCmdListMain As New Dictionary(Of String, NexelMainModesEnum)
    Public NexelCmdListRange As New Dictionary(Of String, NexelAreaModesEnum)
    ''' <summary>
    ''' Folder for the designer's check files, under the system temp path.
    ''' </summary>
    Public NexelTmpPathName As String = IO.Path.Combine(System.IO.Path.GetTempPath, "Board", "Nexel")

    ''' <summary>
    ''' _Default is 0, so a word with no main key leaves NexelGetRange's Select without a matching
    ''' case and an empty result.
    ''' </summary>
    Public Enum NexelMainModesEnum
        _Default
        Range = 1 ' "[0-2],[0-4]"
        Count ' "[0-2],[0-4]"
        CountEX
        Point ' "[2],[4]"
    End Enum

    Public Enum NexelAreaModesEnum
        _Default
        Whole ' "[0-2],[0-4]"
        Up
        Down
        Left
        Right
        Vertical
        Horizontal
        Top
        Bottom
        SubTotal
        Total
    End Enum

    ''' <summary>
    ''' None and SingleRule are handled alike by NexelFormulaOf.
    ''' </summary>
    Public Enum NexelBlockModesEnum
        None
        SingleRule
        LayoutDeepestEntity
        CubeTypeText
    End Enum

    ''' <summary>
    ''' One target cell of a Nexel calculation. The constructor reads the write-back options and
    ''' SET/RUN commands from the part after "!", works out the cell's cube members when needed, and
    ''' replaces data pickers in FormulaAnte with their values. HasError then keeps the cell out of
    ''' the sheet, and it keeps its loaded value.
    ''' </summary>
    Public Class NexelCellClass

        Public oStm As oStmType

        ''' <summary>
        ''' blkTarget receives the result, blkFormula is the rule block, and blkRif is the block
        ''' most recently referenced while the formula was translated.
        ''' </summary>
        Public blkTarget As Short
        Public blkFormula As Short
        Public blkRif As Short
        ''' <summary>
        ''' Row is the layout row, and Col the layout column: the block's Bini plus ColOffset, the
        ''' position in the block from 1.
        ''' </summary>
        Public Row As Integer
        Public Col As Integer
        Public ColOffset As Integer

        ''' <summary>
        ''' FormulaAsIs is the full text including the "!" part; FormulaAnte is the part before "!"
        ''' with pickers replaced; FormulaPost is the translated sheet formula.
        ''' </summary>
        Public FormulaAsIs As String
        Public FormulaAnte As String
        Public FormulaPost As String
        Public ExecCMD As String

        Public HasError As Boolean
        Public DualRef As Boolean
        Public IsValue As Boolean
        Public AsDbl As Boolean
        Public HasPkr As Boolean
        Public IsAlg As Boolean

        Public ValueDBL As Double
        Public ValueOBJ As Object

        ''' <summary>
        ''' Entity index to member index for the cell, filled only when pickers or commands need it,
        ''' or later by the writers.
        ''' </summary>
        Public CellMembers As Dictionary(Of Short, Integer)

        Public condON As Boolean
        Public condDBL As Double

        Public WriteBackIN As NexelWriteBackEnum
        Public WriteBackEX As NexelWriteBackEXEnum
        Public condOperator As NexelConditionOperatorwEnum

        ''' <summary>
        ''' Cube names for SET, with a lower-case name meaning negated, and procedure names for RUN,
        ''' for the Then and Else branches of the condition.
        ''' </summary>
        Public ThenSETs As New List(Of String)
        Public ThenRUNs As New List(Of String)
        Public ElseSETs As New List(Of String)
        Public ElseRUNs As New List(Of String)


        Public Enum NexelWriteBackEnum
            Never
            OnDataEntry
            OnDataFlow
            OnDataChanges
            Always
        End Enum

        Public Enum NexelWriteBackEXEnum
            None
            Straight
            OnCondition
        End Enum

        Public Enum NexelConditionOperatorwEnum
            gt
            ge
            lt
            le
            eq
        End Enum

        ''' <summary>
        ''' Order matters: write-back options must be read before ExecCMD is parsed, and members
        ''' must exist before pickers are evaluated. Any exception marks the cell in error.
        ''' </summary>
        Public Sub New(_oStm As oStmType, _blk As Short, _blkFormula As Short, _Row As Integer, _Col As Integer, _ColOffset As Integer, _FormulaAsIs As String, _FormulaAnte As String, _DualRef As Boolean, _IsValue As Boolean, _AsDbl As Boolean, _ValueDBL As Double, _ValueOBJ As Object, _HasPkr As Boolean, _HasERR As Boolean, _IsAlg As Boolean)

            Try

                oStm = _oStm

                blkTarget = _blk

                blkFormula = _blkFormula

                Row = _Row
                ' _Col is the block's Bini, so Col ends up as the layout column.
                Col = _Col + _ColOffset

                ColOffset = _ColOffset

                FormulaAsIs = _FormulaAsIs
                FormulaAnte = _FormulaAnte

                FormulaPost = String.Empty

                HasError = False
                DualRef = _DualRef
                IsValue = _IsValue
                AsDbl = _AsDbl
                ValueDBL = _ValueDBL

                ValueOBJ = _ValueOBJ
                HasPkr = _HasPkr
                IsAlg = _IsAlg

                ' A cell created in error skips all parsing.
                If _HasERR Then
                    HasError = True
                    Exit Sub
                End If

                WriteBackOptionsSet()

                Dim mustParseEX As Boolean = False
                ' VB compares Nothing as equal to an empty string, so a formula without "!" skips
                ' command parsing.
                If ExecCMD <> String.Empty Then
                    If WriteBack_EX_Allowed() Then
                        ParseExecCMD()
                        If HasError Then
                            Exit Sub
                        End If
                        Dim countCommands = ThenSETs.Count + ThenRUNs.Count + ElseSETs.Count + ElseRUNs.Count
                        mustParseEX = countCommands > 0
                    End If
                End If

                ' Members are needed by the pickers and by the commands.
                If mustParseEX Or HasPkr Then
                    CellMembers = ThisCellGetCubeMembersUsingValuesAndNED(oStm, Row, Col, Nothing, 0, Nothing, 0, False)
                End If

                If HasPkr Then

                    Dim PickerTag As String

                    ' A value cell is a single picker; "@[" becomes "[" and the picker's number
                    ' becomes the cell's value.
                    If IsValue Then
                        FormulaAnte = FormulaAnte.Replace("@[", "[")
                        ValueDBL = JOB_02.JOB02DataPicker(oStm, FormulaAnte, CellMembers, True)
                        ' The error code left by the picker is cleared here and the cell is marked
                        ' in error.
                        If oStm.ERRcode = 10001 Then
                            oStm.ERRcode = 0
                            HasError = True
                            Exit Sub
                        End If
                    Else
                        ' Each picker inside a formula is replaced by its number. For example,
                        ' "@[a,b]*2" collects the tag "[a,b]", since "@" itself is not added, and
                        ' then becomes "12.5*2" if the picker gives 12.5.
                        Dim FA = FormulaAnte
                        Dim InPicker As Boolean = False
                        Dim lunFA As Short
                        lunFA = CShort(FA.Length - 1)
                        For f As Short = 0 To lunFA
                            Dim doCalc As Boolean = False
                            Dim [char] = FA.Substring(f, 1)
                            Select Case [char]
                                Case "@"
                                    If FA.Substring(f + 1, 1) = "[" Then
                                        InPicker = True
                                        PickerTag = String.Empty
                                    End If
                                Case "]"
                                    If InPicker Then
                                        ' ANTE:        @[{@[*,*,V0510.Cont.#{mp003},[xmc],*,[tot]],[ym],*,*}]
                                        ' @[!GrpYst.Introduced!MTD]
                                        ' MANCANTE.: CommandFunctionText = "{@[*,*,V0510.Cont.#{mp003},[xmc],*,[tot]],[ym],*,*}"
                                        ' CORRETTO: PickerTag = "@[*,*,V0510.Cont.#{mp003},[xmc],*,[tot]],[ym],*,*]"
                                        Dim lookAheadChk = FA.Substring(f + 1)
                                        ' A "]" ends the picker unless a "}" comes before the next
                                        ' "@["; in that case the picker runs on to that "}".
                                        Dim closureOK As Boolean
                                        If Not lookAheadChk.Contains("}") Then
                                            closureOK = False
                                        ElseIf lookAheadChk.IndexOf("@[") = -1 Then
                                            closureOK = True
                                        ElseIf lookAheadChk.IndexOf("}") < lookAheadChk.IndexOf("@[") Then
                                            closureOK = True
                                        Else
                                            closureOK = False
                                        End If
                                        PickerTag &= FA.Substring(f, 1)
                                        If Not closureOK Then
                                            doCalc = True
                                            InPicker = False
                                        End If
                                    End If
                                ' A "}" inside a picker always ends it, with the "}" included in
                                ' the tag.
                                Case "}"
                                    If InPicker Then
                                        doCalc = True
                                        PickerTag &= FA.Substring(f, 1)
                                    End If
                                    InPicker = False
                                Case Else
                                    If InPicker Then
                                        PickerTag &= FA.Substring(f, 1)
                                    End If
                            End Select
                            If doCalc Then
                                ValueDBL = JOB_02.JOB02DataPicker(oStm, PickerTag, CellMembers, True)
                                If oStm.ERRcode = 10001 Then
                                    oStm.ERRcode = 0
                                    HasError = True
                                    Exit Sub
                                End If
                                ' The tag is looked up again in the current FormulaAnte, which
                                ' already holds earlier replacements; a tag that is not found
                                ' marks the cell in error.
                                Dim ipos As Short = FormulaAnte.IndexOf("@" & PickerTag)
                                If ipos = -1 Then
                                    HasError = True
                                Else
                                    FormulaAnte = FormulaAnte.Remove(ipos, PickerTag.Length + 1)
                                    FormulaAnte = FormulaAnte.Insert(ipos, ValueDBL.ToString)
                                End If
                                PickerTag = String.Empty
                            End If
                        Next
                    End If
                End If

            Catch ex As Exception

                HasError = True

            End Try

        End Sub

        ''' <summary>
        ''' Reads the write-back letters after the first "!": nothing after it means OnDataFlow. The
        ''' first letter is N, E, F, C or A for the in-cube mode, and the second is N, S or C for
        ''' the SET commands. For example, "=[1]*2 !FS SET(V0100)" gives OnDataFlow, Straight and
        ''' ExecCMD "SET(V0100)".
        ''' </summary>
        Private Sub WriteBackOptionsSet()

            Dim WriteBackIN_Pos As Short = 0
            WriteBackIN = NexelWriteBackEnum.Never
            WriteBackEX = NexelWriteBackEXEnum.None

            ' Without "!", both modes stay at Never and None and ExecCMD stays Nothing.
            Dim p = FormulaAsIs.IndexOf("!")

            If p <> -1 Then

                If FormulaAsIs.Length - 1 - p = 0 Then

                    WriteBackIN = NexelWriteBackEnum.OnDataFlow

                ElseIf FormulaAsIs.Length - 1 - p > 0 Then

                    ' An unknown first letter keeps Never and is not skipped; an unknown second
                    ' letter is not skipped either.
                    Select Case FormulaAsIs.Substring(p + 1, 1).ToUpper
                    Case "N"
                        WriteBackIN_Pos = 1
                        WriteBackIN = NexelWriteBackEnum.Never
                    Case "E"
                        WriteBackIN_Pos = 1
                        WriteBackIN = NexelWriteBackEnum.OnDataEntry
                    Case "F"
                        WriteBackIN_Pos = 1
                        WriteBackIN = NexelWriteBackEnum.OnDataFlow
                    Case "C"
                        WriteBackIN_Pos = 1
                        WriteBackIN = NexelWriteBackEnum.OnDataChanges
                    Case "A"
                        WriteBackIN_Pos = 1
                        WriteBackIN = NexelWriteBackEnum.Always
                    Case Else
                        WriteBackIN = NexelWriteBackEnum.Never
                    End Select

                    If FormulaAsIs.Length - 1 - p > 1 Then

                        Select Case FormulaAsIs.Substring(p + 2, 1).ToUpper
                        Case "N"
                            WriteBackIN_Pos = 2
                            WriteBackEX = NexelWriteBackEXEnum.None
                        Case "S"
                            WriteBackIN_Pos = 2
                            WriteBackEX = NexelWriteBackEXEnum.Straight
                        Case "C"
                            WriteBackIN_Pos = 2
                            WriteBackEX = NexelWriteBackEXEnum.OnCondition
                        Case Else
                            WriteBackEX = NexelWriteBackEXEnum.None
                        End Select

                    End If

                End If

                ' The command is read after the last "!", skipping as many characters as letters
                ' were recognised.
                ExecCMD = FormulaAsIs.Substring(FormulaAsIs.LastIndexOf("!") + 1 + WriteBackIN_Pos).Trim

            End If

        End Sub

        ''' <summary>
        ''' Whether the result may be written into the target block's own cube. NexelWriteInplace
        ''' overrides the mode and only asks whether the block allows entry.
        ''' </summary>
        Public Function WriteBack_IN_Allowed() As Boolean

            ' With in-place writing on, the block's AllowEntry alone decides.
            If oStm.SessionDTB.oJob.NexelWriteInplace Then
                Return oStm.oLay.Block(blkTarget).AllowEntry
            End If

            ' OnDataEntry needs an entry in progress that is not avoiding saving, on a block that
            ' allows entry; OnDataFlow needs a batch run; OnDataChanges accepts either.
            Select Case WriteBackIN

            Case NexelWriteBackEnum.Never

                Return False

            Case NexelWriteBackEnum.OnDataEntry

                Return oStm.EntryRunning AndAlso Not oStm.EntryAvoidSaving AndAlso oStm.oLay.Block(blkTarget).AllowEntry

            Case NexelWriteBackEnum.OnDataFlow

                Return oStm.SessionDTB.oJob.NexelJOBrunning

            Case NexelWriteBackEnum.OnDataChanges

                Return oStm.SessionDTB.oJob.NexelJOBrunning OrElse (oStm.EntryRunning AndAlso Not oStm.EntryAvoidSaving AndAlso oStm.oLay.Block(blkTarget).AllowEntry)

            Case NexelWriteBackEnum.Always

                Return True

            End Select

        End Function

        ''' <summary>
        ''' Whether the SET commands may run. OnCondition is allowed like Straight, because the
        ''' condition itself is tested in DoEntrySaveValuesFromRowColToTargetCube.
        ''' </summary>
        Public Function WriteBack_EX_Allowed() As Boolean

            If oStm.SessionDTB.oJob.NexelWriteInplace Then Return True

            Select Case WriteBackEX
            Case NexelWriteBackEXEnum.None
                Return False
            Case NexelWriteBackEXEnum.Straight,
                    NexelWriteBackEXEnum.OnCondition
                Return True
            End Select

        End Function

        ''' <summary>
        ''' Splits ExecCMD into an optional condition and its Then and Else command lists. For
        ''' example, "if =&gt;10 then set(v0100) else set(v0200)" becomes "&gt;= 10", Then
        ''' SET(V0100) and Else SET(V0200). Any exception marks the cell in error.
        ''' </summary>
        Private Sub ParseExecCMD()

            If ExecCMD <> String.Empty Then
                Try
                    ' The text is upper-cased, ";" is read as ",", and "=>" and "=<" are read as
                    ' ">=" and "<=".
                    Dim pezzo = ExecCMD.ToUpper.Trim.Replace(";", ",").Replace("=>", ">=").Replace("=<", "<=")

                    ' A condition needs both "IF " and " THEN "; without them, the whole text is
                    ' the Then part.
                    Dim IsCondOK As Boolean = pezzo.Contains("IF ") AndAlso pezzo.Contains(" THEN ")
                    Dim IsElseOK As Boolean = IsCondOK AndAlso pezzo.Contains(" ELSE ")

                    Dim ppos As Short
                    Dim txt As Short
                    Dim StrCondition As String
                    Dim StrThen As String
                    Dim StrElse As String

                    If Not IsCondOK Then

                        StrCondition = String.Empty
                        condON = False
                        StrThen = pezzo
                        StrElse = String.Empty

                    Else

                        ppos = pezzo.IndexOf("IF ") + 3
                        txt = pezzo.IndexOf(" THEN ") - ppos
                        StrCondition = pezzo.Substring(ppos, txt).Trim
                        condON = True

                        ' Two-character operators are tested first, so ">=" is not read as ">". A
                        ' condition shorter than two characters makes Substring throw, which marks
                        ' the cell in error.
                        Select Case StrCondition.Substring(0, 2)
                        Case ">="
                            condOperator = NexelConditionOperatorwEnum.ge
                            condDBL = Val(StrCondition.Substring(2))
                        Case "<="
                            condOperator = NexelConditionOperatorwEnum.le
                            condDBL = Val(StrCondition.Substring(2))
                        ' Val reads the leading number after the operator; text that does not
                        ' start with a number gives 0.
                        Case Else
                            Select Case StrCondition.Substring(0, 1)
                            Case ">"
                                condOperator = NexelConditionOperatorwEnum.gt
                                condDBL = Val(StrCondition.Substring(1))
                            Case "<"
                                condOperator = NexelConditionOperatorwEnum.lt
                                condDBL = Val(StrCondition.Substring(1))
                            Case "="
                                condOperator = NexelConditionOperatorwEnum.eq
                                condDBL = Val(StrCondition.Substring(1))
                            Case Else
                                ' An unknown operator returns before any list is filled, so the
                                ' cell has no commands.
                                Return
                            End Select
                        End Select

                        If IsElseOK Then

                            ppos = pezzo.IndexOf(" THEN ") + 6
                            txt = pezzo.IndexOf(" ELSE ") - ppos
                            StrThen = pezzo.Substring(ppos, txt).Trim
                            StrElse = pezzo.Substring(pezzo.IndexOf(" ELSE ") + 6)

                        Else

                            StrThen = pezzo.Substring(pezzo.IndexOf(" THEN ") + 6)
                            StrElse = String.Empty

                        End If

                    End If

                    ParseExecCMDdo(StrThen, ThenSETs, ThenRUNs)

                    ParseExecCMDdo(StrElse, ElseSETs, ElseRUNs)

                Catch ex As Exception
                    HasError = True
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Fills the SET and RUN lists from one branch. SET takes the names up to the first ")",
        ''' and RUN up to the last one. Each name must be a known cube or procedure; otherwise the
        ''' cell is marked in error and parsing stops.
        ''' </summary>
        Private Sub ParseExecCMDdo(ThisPart As String, ByRef ThisSETs As List(Of String), ByRef ThisRUNs As List(Of String))

            Dim ppos As Short
            Dim txt As Short

            Dim SetPart As String
            Dim RunPart As String

            If ThisPart <> String.Empty Then

                If ThisPart.Contains("SET(") Then
                    ppos = ThisPart.IndexOf("SET(") + 4
                    txt = ThisPart.IndexOf(")") - ppos
                    SetPart = ThisPart.Substring(ppos, txt).Trim
                End If

                If ThisPart.Contains("RUN(") Then

                    ' The procedure names are loaded once per layout and compared
                    ' case-insensitively.
                    If IsNothing(oStm.oLay.NexelDbProceduresHashSet) Then
                        oStm.oLay.NexelDbProceduresHashSet = New HashSet(Of String)(
                            BoardCapsuleManager.BoardCapsuleManager.GetDatabaseProcedures(oStm.oDtb.DbNam, oStm.oUsr.SecProfile, ".hbmp"),
                            StringComparer.InvariantCultureIgnoreCase)
                    End If

                    ppos = ThisPart.IndexOf("RUN(") + 4
                    txt = ThisPart.LastIndexOf(")") - ppos
                    RunPart = ThisPart.Substring(ppos, txt).Trim

                End If

                If Not String.IsNullOrEmpty(SetPart) Then
                    Dim vars = SetPart.Split(","c)
                    For Each V In vars
                        Dim s = V.Trim
                        If s <> String.Empty Then
                            ' Each SET item must contain a capital "V"; the name runs from the
                            ' first "V" and must be an existing cube name.
                            If s.Contains("V") Then
                                Dim v1 = s.Substring(s.IndexOf("V"))
                                If oStm.oDtb.ExistingCubeNames.Contains(v1) Then
                                    ' A leading "-" is kept as a lower-case name, which the writer
                                    ' reads as "write the value negated". For example,
                                    ' "SET(V0100,-V0200)" gives "V0100" and "v0200".
                                    If s.StartsWith("-") Then
                                        v1 = v1.ToLower
                                    End If
                                    ThisSETs.Add(v1)
                                Else
                                    HasError = True
                                    Return
                                End If
                            Else
                                HasError = True
                                Return
                            End If
                        End If
                    Next
                End If

                If Not String.IsNullOrEmpty(RunPart) Then
                    Dim vars = RunPart.Split(","c)
                    For Each V In vars
                        Dim s = V.Trim
                        If s <> String.Empty Then
                            ' Only procedures in the layout's procedure set are accepted as RUN
                            ' items.
                            If oStm.oLay.NexelDbProceduresHashSet.Contains(s) Then
                                ThisRUNs.Add(s)
                            Else
                                HasError = True
                                Return
                            End If
                        End If
                    Next
                End If

            End If

        End Sub

    End Class

End Module
