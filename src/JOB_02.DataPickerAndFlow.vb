' Implements a job module's data movement between cubes: evaluating a bracketed cube formula to
' one number, aligning or clearing a job's target cube, building virtual cubes for previous-year,
' total-by and summarize blocks, and running the main fill, calculate and save flow.
' JOB02DataPicker may switch the session to another database, narrows the selection, builds a
' throwaway layout whose blocks are cube totals, and evaluates the rewritten formula. The align,
' clear and flow routines share one locking pattern on the target cube: take SLK_DDV2, reset
' SLK_WRITING, wait on SLK_READING, work, then set SLK_WRITING again in a Finally. The
' virtual-cube builders all end in JOB02setVirtualCubeDo, which aligns data from a source cube
' into the new cube and stores it on the layout block.
Imports BoardSharedStructures
Imports BoardUtilities
Imports COMMON_TYPES_D
Imports TYPES_DB
Imports TYPES_Layout

Partial Public Module JOB_02


    ''' <summary>
    ''' called from CalcExFbkChild in Job_07
    ''' </summary>
    Private Function JOB02DataPicker(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal PkrExpression As String, ByVal SelectKeepEntityMembers As Dictionary(Of Short, List(Of Integer)), ByVal DoSelPop As Boolean) As Double

        'examples of the expression:
        '   1[m.v23]
        '   ta[m.v23]
        '   er[v23.Eq]      Data of Cube V23 must be Equities not Beta
        '   CALENDAR_RESOLVER_PY([v5.UDC])

        Dim oDtbcurrent As String
        ' Captured before any database switch, so the Finally block can tell whether the session
        ' moved and restore it.
        Dim oDtbStart As oDtbType = oStm.oDtb

        Try
            Dim tmp As Double = 0.0#

            'passage in case peer is done in different database
            If Not String.IsNullOrEmpty(PkrExpression) Then
                ' A prefix before the first bracket names a database. For example, "ta[m.v23]"
                ' gives database "ta" and expression "[m.v23]". A leading bracket gives index 0
                ' and so keeps the current database.
                If Trim(PkrExpression).IndexOf("[") > 0 Then
                    'Recupero eventuale nome DATABASE
                    oDtbcurrent = Trim(PkrExpression.Remove(PkrExpression.IndexOf("[")))
                    PkrExpression = Trim(PkrExpression.Substring(PkrExpression.IndexOf("[")))

                    'imposta l'ambiente al database indicato
                    'devo fare le SelSET da quel database
                    'per evitare problemi sul calcolo EX
                    BDB_SessionClose(oStm, True)
                    ' The session is closed, repointed and reopened read-only, then the selections
                    ' are reset and pushed, so later selection calls act on the named database.
                    oStm.oUsr.oDtbCur = oDtbcurrent
                    BDB_SessionOpen_Reset(oStm, oDtbcurrent, True, DbModeEnum.READ_ONLY, False)
                    Call SelResetAll(oStm, True)
                    Call SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)

                End If
            End If

            ' A braced tail lists entities to keep, separated by semicolons. For example,
            ' "[v23]{X;Y}" leaves "[v23]" as the expression and yields entities "X" and "Y". Each
            ' entity is resolved to a dimension and member indices.
            If PkrExpression.Contains("{") Then
                Dim bb As String = Trim(PkrExpression.Remove(0, PkrExpression.IndexOf("{")))
                PkrExpression = Trim(PkrExpression.Remove(PkrExpression.IndexOf("{")))

                'rimane nella bb la stringa fra parentesi graffe
                Dim olstEnt() As String = Trim(((bb.Replace("{", "")).Replace("}", ""))).ToUpper.Split(";"c)

                Dim dmd As Integer
                Dim mbrIdx As Integer
                Dim IsSingleMbr As Boolean

                If Not IsNothing(olstEnt) Then
                    ' ha verificato che le dimensioni esistono (in Align).
                    Dim oCel As New oCelType
                    For ndim = 0 To UBound(olstEnt)
                        ' If an entity cannot be resolved, the error code is set but the loop goes
                        ' on with the remaining entities.
                        If DDSearch(oStm, olstEnt(ndim), dmd, mbrIdx, IsSingleMbr, oCel) Then
                            Dim DditmLst As New List(Of Integer)
                            If IsSingleMbr Then
                                DditmLst.Add(mbrIdx)
                            Else
                                ' When the entity is not a single member, the members come from
                                ' the cell's selection set, which is read from index 1.
                                For zut As Integer = 1 To oCel.CellSelSetNr
                                    DditmLst.Add(oCel.CellSelSet(zut).idx)
                                Next
                            End If

                            If dmd > 0 And DditmLst.Count > 0 Then
                                ' A 0 is inserted at index 0 so the member list becomes 1-based.
                                ' The YCV branch below reads the first real member at index 1 for
                                ' this reason. An entry for the same dimension is overwritten.
                                DditmLst.Insert(0, 0)
                                SelectKeepEntityMembers(CShort(dmd)) = DditmLst
                            End If

                        Else
                            oStm.ERRcode = 10001
                        End If
                    Next

                End If
            End If


            ' Upper-casing here makes the later matching of names, the ".PY" suffix and ".YCV"
            ' case-insensitive.
            PkrExpression = PkrExpression.ToUpper

            'check ddv name
            If PkrExpression.Length >= 6 Then
                ' Renaming is skipped when the expression already starts with an internal name
                ' such as "[V023]": "[V" or "[E", three characters that Val reads as positive,
                ' then "]" as the sixth character. Expressions shorter than six characters are
                ' never renamed.
                If Not ((PkrExpression.Substring(0, 2) = "[V" OrElse
                    PkrExpression.Substring(0, 2) = "[E") AndAlso
                    PkrExpression.Substring(5, 1) = "]" AndAlso
                    Val(Mid$(PkrExpression, 3, 3)) > 0.0#) Then

                    Dim tmppk As List(Of TYPES_DB.DDvType)

                    ' Each external cube name in brackets is replaced by the internal name taken
                    ' from the first DDv of each list. Expression names are handled the same way
                    ' in the next loop.
                    For Each tmppk In oStm.oDtb.HDDv.Values
                        If PkrExpression.Contains("[" & tmppk(0).est.ToUpper & "]") Then
                            PkrExpression = PkrExpression.Replace("[" & tmppk(0).est.ToUpper & "]", "[" & tmppk(0).nam.ToUpper & "]")
                        End If

                    Next

                    'check expression name
                    Dim tmpexp As TYPES_DB.ExpType
                    For Each tmpexp In oStm.oDtb.ExpressionsList.Values
                        If PkrExpression.Contains("[" & tmpexp.est.ToUpper & "]") Then
                            PkrExpression = PkrExpression.Replace("[" & tmpexp.est.ToUpper & "]", "[" & tmpexp.nam.ToUpper & "]")
                        End If

                    Next
                End If
            End If

            PkrExpression = PkrExpression.Replace("[", "")
            PkrExpression = PkrExpression.Replace("]", "")

            ' ".YCV" marks the calendar-resolver case. It is removed from the text so that it
            ' cannot interfere with the block scan.
            Dim IsYcv As Boolean = PkrExpression.ToUpper.Contains(".YCV")

            If IsYcv Then
                PkrExpression = PkrExpression.Replace(".YCV", "")
            End If


            'in this point we handle the keeper entity case, if it is a time period, we have to expand it to get all the time members
            'and also if we are in CALENDAR_RESOLVER_PY(periodPY) operator
            Dim KeepentNr As Integer
            Dim keepentIdx() As Integer

            If Not IsNothing(SelectKeepEntityMembers) Then
                If SelectKeepEntityMembers.Count > 0 Then
                    For Each dmd As Short In SelectKeepEntityMembers.Keys

                        'When we use CALENDAR_RESOLVER_PY operator
                        If IsYcv And dmd <= 10 Then
                            ' In the calendar-resolver case, for dimensions up to 10, index 1
                            ' holds the selected end period. GetPeriodFirst's result is added to
                            ' it to get the start. For example, end 9 with a result of -2 gives
                            ' start 7, count 3, and array slots 1..3 holding 7, 8, 9, while slot 0
                            ' stays 0.
                            Dim endper As Integer = SelectKeepEntityMembers(dmd)(1)
                            Dim startper As Integer

                            startper = endper + GetPeriodFirst(oStm, dmd, endper)

                            KeepentNr = (endper - startper) + 1
                            keepentIdx = New Integer(KeepentNr) {}

                            For zut As Integer = startper To endper
                                keepentIdx(zut - startper + 1) = zut
                            Next


                            SelKeepList(oStm, dmd, keepentIdx, UserSelectionMode.Single)

                        Else
                            ' For other dimensions, the stored list is passed as is, with its
                            ' leading 0 placeholder, as a single-mode keep selection.
                            SelKeepList(oStm, dmd, SelectKeepEntityMembers(dmd).ToArray, UserSelectionMode.Single)
                        End If

                    Next
                End If
            End If


            'select all blocks
            Dim score As Short
            Dim ch As Char
            Dim PkrNam As String

            Dim LstBlocks As New List(Of TypedPairFast(Of String, Boolean))

            ' Scans for block names: a "V" or "E" followed by three characters that Val reads as
            ' positive, for example "V023". A name is used only if it exists in the database's
            ' cube names.
            For score = 1 To PkrExpression.Length

                ch = Mid$(PkrExpression.ToUpper, score, 1)
                If (CStr(ch) = "V") OrElse (CStr(ch) = "E") Then

                    If Val(Mid$(PkrExpression, score + 1, 3)) > 0.0# Then

                        PkrNam = Mid$(PkrExpression.ToUpper, score, 4)

                        'hashtable with cube names
                        If oStm.oDtb.ExistingCubeNames.Contains(PkrNam) Then

                            Dim isPY As Boolean = False

                            If Mid$(PkrExpression.ToUpper, score + 4, 3) = ".PY" Then
                                isPY = True
                                ' After a match, the scan skips past it. Adding 6 plus the loop
                                ' step moves over the seven characters of "V023.PY", and adding 3
                                ' plus the step moves over the four characters of "V023". As a
                                ' result, "V023" and "V023.PY" become two separate blocks.
                                score += 6
                            Else
                                isPY = False
                                score += 3
                            End If

                            Dim copyBlk As New TypedPairFast(Of String, Boolean)(PkrNam, isPY)
                            ' A name/flag pair that Contains already finds in the list is not
                            ' added again, so a cube repeated in the formula yields one block.
                            If Not LstBlocks.Contains(copyBlk) Then
                                LstBlocks.Add(copyBlk)
                            End If

                        End If

                    End If

                End If

            Next


            ' Build Layout definiton
            Dim oLayEx As LayoutType = GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)
            Dim formulaScope As String = PkrExpression
            Dim Hasexpressions1 As Boolean

            ' Blocks are used from index 1, so ReDim to BlockNr leaves slot 0 unused. Block n
            ' later gets the formula variable Chr(64 + n): A for 1, B for 2.
            oLayEx.BlockNr = LstBlocks.Count
            ReDim oLayEx.Block(oLayEx.BlockNr)
            Dim nBlock As Int16 = 0
            For Each oblock In LstBlocks
                nBlock += 1
                oLayEx.Block(nBlock).Initialize()
                oLayEx.Block(nBlock).nam = oblock.First
                If oblock.First.StartsWith("E") Then
                    Hasexpressions1 = True
                    oLayEx.Block(nBlock).IsExpression = True
                End If
                oLayEx.Block(nBlock).pyear = If(oblock.Second, -1, 0) '-1 means Y-1 
                oLayEx.Block(nBlock).factor = 1.0#
                oLayEx.Block(nBlock).tipo = 1

                'replace in order to have consistent naming of cubes
                formulaScope.Replace(oblock.First.ToLower, oblock.First.ToUpper)
            Next
            ' Records the block count before ExpressionsAdjustBlocks runs on layouts that contain
            ' expression blocks.
            oLayEx.BlockNrAnteExpressions = oLayEx.BlockNr


            If Hasexpressions1 Then
                BLK_00.ExpressionsAdjustBlocks(oStm, oLayEx)
            End If

            ' While a job is running, the layout takes every entity of the current layout.
            ' Otherwise it takes the screen entities, leaving out the dimensions already fixed by
            ' the keep list.
            If oStm.SessionDTB.oJob.JOBrunning Then
                For idx As Short = 1 To oStm.oLay.EntsNr
                    oLayEx.Ents(idx) = oStm.oLay.Ents(idx)
                Next
                oLayEx.EntsNr = oStm.oLay.EntsNr

                RGB_00.NSetEntsAll(oStm.oDtb, oLayEx, oStm.SessionDTB)
            Else

                oLayEx.EntsNr = 0

                For idx As Int16 = 1 To oStm.SessionDTB.oScr.EntsNr

                    If SelectKeepEntityMembers.ContainsKey(oStm.SessionDTB.oScr.Ents(idx).DDe) Then

                    Else
                        oLayEx.EntsNr += 1
                        oLayEx.Ents(oLayEx.EntsNr) = oStm.SessionDTB.oScr.Ents(idx)
                    End If
                Next


            End If


            Dim semaforo As Boolean
            ' NChkLay validates the layout. A Semaforo above 1 is needed to read data; otherwise
            ' the error code is set and the result is 0.
            RGB_00.NChkLay(oStm.oDtb, oLayEx, oStm.SessionDTB, True, semaforo, True, False)

            Dim VinBbs As New Dictionary(Of Char, Double)


            If oLayEx.Semaforo > 1 Then
                Dim oDDv As TYPES_DB.DDvType
                Dim SLL_or_BAR5Load As Boolean

                ' Each non-expression block has its cube loaded and totaled, with the
                ' previous-year flag taken from pyear, and the total is stored under the block's
                ' letter. Expression blocks get no variable here.
                For nBlock = 1 To oLayEx.BlockNr

                    If Not oLayEx.Block(nBlock).IsExpression Then
                        oDDv = oStm.oDtb.DDv(oLayEx.Block(nBlock).DDv)
                        SLL_or_BAR5Load = (oDDv.tenMode = 0)
                        oDDv.BAR5Load(oStm, SLL_or_BAR5Load)
                        VinBbs.Add(Chr(64 + nBlock), JOB02total(oStm, oDDv, oLayEx.Block(nBlock).pyear <> 0))
                    End If
                Next

            Else
                oStm.ERRcode = 10001

                tmp = 0.0#
                Return tmp
            End If

            'When we make peer go from an expression.Y-1 then we have to recalculate the FF for the current block as an expression 
            For nBlock = 1 To oLayEx.BlockNr

                If oLayEx.Block(nBlock).pyear <> 0 Then
                    If oLayEx.Block(nBlock).IsExpression Then
                        If Not GloFormuleFFexp(oLayEx, oLayEx.Block(nBlock).alg, nBlock) Then
                            tmp = 0.0#
                            Return tmp
                        End If
                        PkrExpression = PkrExpression.Replace(oLayEx.Block(nBlock).nam & ".PY", oLayEx.Block(nBlock).alg.ToUpper)
                    Else
                        PkrExpression = PkrExpression.Replace(oLayEx.Block(nBlock).nam & ".PY", Chr(64 + nBlock))
                    End If
                End If
            Next
            For nBlock = 1 To oLayEx.BlockNr

                ' Not on the Integer pyear is bitwise: 0 becomes -1, which is true, and -1 becomes
                ' 0, which is false. So this pass handles only current-year blocks.
                If Not oLayEx.Block(nBlock).pyear Then
                    If oLayEx.Block(nBlock).IsExpression Then
                        ' An expression block is inlined as its algorithm text, which
                        ' GloFormuleFFexp prepares. If that fails, the result is 0.
                        If Not GloFormuleFFexp(oLayEx, oLayEx.Block(nBlock).alg, nBlock) Then
                            tmp = 0.0#
                            Return tmp
                        End If
                        PkrExpression = PkrExpression.Replace(oLayEx.Block(nBlock).nam, oLayEx.Block(nBlock).alg.ToUpper)

                    Else
                        PkrExpression = PkrExpression.Replace(oLayEx.Block(nBlock).nam, Chr(64 + nBlock))

                    End If
                End If

            Next

            Dim fxf As New ComputeClass

            ' The formula is parsed with VB syntax after one Double variable is declared per block
            ' letter. The block totals are then assigned, and Value gives the result.
            fxf.ev2 = New EvalBEng.Evaluator(EvalBEng.eParserSyntax.Vb, False)
            For Each ckey As Char In VinBbs.Keys
                fxf.ev2.AddVariable(New EvalBEng.EvalVariable(ckey, 0.0#, ckey, GetType(System.Double)))
            Next
            fxf.formula = fxf.ev2.Parse(PkrExpression, True)

            For Each ckey As Char In VinBbs.Keys
                fxf.ev2.SetVariable(ckey, VinBbs(ckey))
            Next
            tmp = fxf.formula.Value

            Return tmp


        Catch ex As Exception
            Return 0.0#
        Finally
            ' If the database did not change, the selection pushed by the caller is popped only
            ' when DoSelPop is set. Otherwise the original database is reopened read-only with
            ' reset, freshly pushed selections, as at the switch above.
            If oDtbStart.DbNam = oStm.oDtb.DbNam Then
                If DoSelPop Then
                    Call SelPush(oStm, "Pop", False, Nothing, Nothing, Nothing, Nothing)
                End If
            Else
                BDB_SessionClose(oStm, True)
                oStm.oUsr.oDtbCur = oDtbStart.DbNam
                BDB_SessionOpen_Reset(oStm, oDtbStart.DbNam, True, DbModeEnum.READ_ONLY, False)
                Call SelResetAll(oStm, True)
                Call SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)
            End If

        End Try
    End Function

    ''' <summary>
    ''' Aligns the job's data into the target cube and saves the book. It returns False if any step
    ''' throws, and otherwise Align's result.
    ''' </summary>
    Public Function JOB02align(ByVal oStm As COMMON_TYPES_NET.oStmType) As Boolean

        JOB02align = True

        Try
            Dim oJLayClass As New JLayClass(oStm, True)

            SyncLock oJLayClass.oDDvTgt.SLK_DDV2
                Try
                    Try
                        ' Writers are flagged as busy and readers are awaited before the cube
                        ' changes. The Finally block sets SLK_WRITING again even when Align or the
                        ' save fails.
                        oJLayClass.oDDvTgt.SLK_WRITING.Reset()
                        oJLayClass.oDDvTgt.SLK_READING.WaitOne()

                        JOB02align = oJLayClass.Align(oStm, 1, False, False, False, False, False, 0, False, False, True)

                        'PATCH: salva del database
                        oJLayClass.oDDvTgt.BAR5saveBook(oStm, True, False, False)

                    Catch ex As Exception
                        Throw ex
                    End Try
                Finally
                    oJLayClass.oDDvTgt.SLK_WRITING.Set()
                End Try
            End SyncLock

            Return JOB02align
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the job target cube and saves it unless AvoidSaving is set. An already empty cube
    ''' returns True without taking the lock. Exceptions give False.
    ''' </summary>
    Public Function JOB02clear(ByVal oStm As COMMON_TYPES_NET.oStmType, Optional ByVal AvoidSaving As Boolean = False) As Boolean

        Try

            Dim oDDvTgt As DDvType = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv)

            If oDDvTgt.IsEmpty(False) Then Return True

            Dim oJLayClass As New JLayClass(oStm, False)

            SyncLock oJLayClass.oDDvTgt.SLK_DDV2
                Try
                    Try

                        oJLayClass.oDDvTgt.SLK_WRITING.Reset()
                        oJLayClass.oDDvTgt.SLK_READING.WaitOne()

                        'API cell by cell
                        oJLayClass.Clear()
                        ' JOB02flow passes AvoidSaving as True, because the cube is refilled and
                        ' saved later in the same flow.
                        If AvoidSaving = False Then oJLayClass.oDDvTgt.BAR5saveBook(oStm, True, False, False)

                    Catch ex As Exception
                        Throw ex
                    End Try
                Finally
                    oJLayClass.oDDvTgt.SLK_WRITING.Set()
                End Try
            End SyncLock

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' builds a virtual cube in case of a reference to previous year (Y-1)
    ''' DDeAttr in ReferTo takes precedence over DDeAttr found in DDvTgt dims
    ''' </summary>
    Public Function JOB02setVirtualCubeReferTo(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal blk As Short) As Boolean

        Dim oLay As LayoutType = oStm.oLay
        Dim oDDvTgt As DDvType = oStm.oDtb.DDv(oLay.Block(blk).DDv)

        ' Only blocks marked IsRefTo are processed. The current selections are parked, replaced by
        ' the block's refer-to selection, and restored in the Finally block.
        If oLay.Block(blk).IsRefTo Then

            Dim oSelPark As clsSelPark
            Try
                oSelPark = New clsSelPark   '  store values 

                Call SelPark(oStm, oSelPark, "Push", False)

                SelectReferTo(oStm, blk)

                Dim chgdim As Boolean = False
                Dim lst_dims As New List(Of Short)

                'fix (in particular for DDeAttrInDim with opposite velums)
                For idim As Int16 = 1 To oDDvTgt.Dims.nrd

                    'Job_ReferTo Deve contenere tutte le dimensioni CDC e CMK 
                    If oLay.Block(blk).Job_ReferTo.ContainsKey(oDDvTgt.Dims.DDe(idim)) AndAlso
                        oDDvTgt.Dims.DDe(idim) <> oLay.Block(blk).Job_ReferTo(oDDvTgt.Dims.DDe(idim)).First Then

                        chgdim = True
                        lst_dims.Add(oLay.Block(blk).Job_ReferTo(oDDvTgt.Dims.DDe(idim)).First)

                    Else
                        lst_dims.Add(oDDvTgt.Dims.DDe(idim))
                    End If
                Next

                'create a new virtual cube only if there is a modification
                If chgdim Then
                    'create new virtual cube
                    Dim oDDvNet As DDvType = GetVirtualCube(oStm, lst_dims, oDDvTgt.typ)
                    oStm.oLay.Block(blk).oDDv = JOB02setVirtualCubeDo(oStm, blk, oDDvTgt, oDDvNet, 0, False, False)
                    oStm.oLay.Block(blk).IsVirtual = True
                End If

            Finally
                Call SelPark(oStm, oSelPark, "Pop", False)
            End Try

        End If

    End Function

    ''' <summary>
    '''Da lanciare sempre preventivamente alla conversione dimMacro
    ''' </summary>
    ''' <param name="oStm"></param>
    ''' <param name="blk"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function JOB02setVirtualCubeTotalBy(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal blk As Short) As Boolean

        Dim oLay As LayoutType = oStm.oLay
        Dim oDDvTgt As DDvType = oStm.oDtb.DDv(oLay.Block(blk).DDv)

        'This change should avoid the creation of virtual cubes with totalby also for Calc, not EX
        If oLay.Block(blk).TotalBy Then

            Dim vLstDDe As New List(Of Short)
            For Each iDDe In oLay.Block(blk).Job_TotalBy.Values
                vLstDDe.Add(iDDe)
            Next

            Dim oDDvNet As DDvType = GetVirtualCube(oStm, vLstDDe, oDDvTgt.typ)

            oStm.oLay.Block(blk).oDDv = JOB02setVirtualCubeDo(oStm, blk, oDDvTgt, oDDvNet, 0, False, False)
            oStm.oLay.Block(blk).IsVirtual = True
        End If
    End Function

    ''' <summary>
    '''Da lanciare sempre preventivamente alla conversione dimMacro
    ''' </summary>
    ''' <param name="oStm"></param>
    ''' <param name="blk"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function JOB02setVirtualCubeSummarize(ByVal oStm As COMMON_TYPES_NET.oStmType,
                                              ByVal blk As Short,
                                              VirtualDDeLst As List(Of Short),
                                              DDe_Propag As Short
                                              ) As Boolean
        Dim oLay As LayoutType = oStm.oLay
        ' The source is the block's current cube, which may itself be virtual. Its IsVirtual flag
        ' is passed on so Align can treat it accordingly.
        Dim oDDvTgt As DDvType = oLay.Block(blk).oDDv

        Dim oDDvNet As DDvType = GetVirtualCube(oStm, VirtualDDeLst, oDDvTgt.typ)

        oStm.oLay.Block(blk).oDDv = JOB02setVirtualCubeDo(oStm, blk, oDDvTgt, oDDvNet, DDe_Propag, oLay.Block(blk).IsVirtual, False)
        oStm.oLay.Block(blk).IsVirtual = True

    End Function

    ''' <summary>
    '''Serve per copiare i valori da un cubo weight a un cubo extended
    ''' </summary>
    ''' <param name="oStm"></param>
    ''' <param name="oDDvBig"></param>
    ''' <param name="oDDvTgt"></param>
    ''' <param name="DDe_Propag"></param>
    ''' <returns></returns> 
    ''' <remarks></remarks>
    Public Function JOB02setVirtualCubeSummarize(ByVal oStm As COMMON_TYPES_NET.oStmType,
                                              ByVal blk As Short,
                                              oDDvBig As DDvType,
                                              oDDvTgt As DDvType,
                                              DDe_Propag As Short,
                                              DDE_PropagThroughRelAllow As Boolean
                                              ) As Boolean
        Dim oLay As LayoutType = oStm.oLay

        'returns a virtual DDv
        Dim oDDvNet As DDvType = GetVirtualCube(oStm, oDDvBig, oDDvTgt)

        oStm.oLay.Block(blk).oDDv = JOB02setVirtualCubeDo(oStm, blk, oDDvBig, oDDvNet, DDe_Propag, oLay.Block(blk).IsVirtual, DDE_PropagThroughRelAllow)
        oStm.oLay.Block(blk).IsVirtual = True

    End Function

    'Questa è quella che carica effettivamente in memoria
    'DDE_PropagThroughRelAllow
    'nec per gest DDE in Ext Cube Summarization [DDe_Propag, RelName].
    'Allow passa dal Calc nella JobClass and Dfn nella CalcBlockNew 
    '[DDe_Propag, -1]: rel propag vietata (x. speciale, ovvero se nDim=1 o parent>0 in dims),
    '                 propag abil con inner join.
    Private Function JOB02setVirtualCubeDo(ByVal oStm As COMMON_TYPES_NET.oStmType,
                                           ByVal blk As Short,
                                           ByVal oDDvBig As DDvType,
                                           ByVal oDDvTgt As DDvType,
                                           ByVal DDe_Propag As Short,
                                           ByVal oDDvBigIsVirtual As Boolean,
                                           ByVal DDE_PropagThroughRelAllow As Boolean) As DDvType


        ' Aligns from oDDvBig into oDDvTgt for the given block through a temporary JLayClass, with
        ' propagation by DDe_Propag. On any exception it returns Nothing, and the callers store
        ' that on the block.
        Try

            'makes a temporary job class and aligns peer data
            Dim oJLayClass As New JLayClass(oStm, oDDvBig, oDDvTgt, DDE_PropagThroughRelAllow)

            'call align
            Try
                oJLayClass.Align(oStm, blk, False, False, True, False, True, DDe_Propag, oDDvBigIsVirtual, False, False)

            Catch ex As Exception
                Throw ex
            End Try

            Return oDDvTgt

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' A tenMode of 0 selects the load mode for each cube. Both cubes are loaded before their
    ''' indices are placed in the job, then the flow runs in SetBeqA mode with the previous-year
    ''' flag.
    ''' </summary>
    Public Function JOB02setBeqA(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal ADDv As Short, ByVal BDDv As Short, ByVal Bpy As Boolean) As Boolean

        Dim tenmodeADDv As Boolean = (oStm.oDtb.DDv(ADDv).tenMode = 0)
        Dim tenmodeBDDv As Boolean = (oStm.oDtb.DDv(BDDv).tenMode = 0)

        'all block are active?
        oStm.oDtb.DDv(ADDv).BAR5Load(oStm, tenmodeADDv)
        oStm.oDtb.DDv(BDDv).BAR5Load(oStm, tenmodeBDDv)

        oStm.SessionDTB.oJob.JOBbiggestDDv = ADDv
        oStm.SessionDTB.oJob.JOBtargetDDv = BDDv

        Return JOB02flow(oStm, False, False, True, Bpy, False, False)
    End Function

    Public Function JOB02flow(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal SingleBlockSelf As Boolean, ByVal BlkNrEQ2 As Boolean, ByVal SetBeqA As Boolean, ByVal Bpy As Boolean, Optional ByVal AvoidWait As Boolean = False, Optional DataFlowBackCompatible As Boolean = False) As Boolean

        Try

            ' In two-block mode, block 1 is the source and block 2 the target. The target is
            ' cleared without saving before the JLayClass is built.
            If BlkNrEQ2 Then
                'blkNr=2 -> write over DDvTgt  or DDvTGT=="DMC".v00
                oStm.SessionDTB.oJob.JOBbiggestDDv = oStm.oLay.Block(1).DDv
                oStm.SessionDTB.oJob.JOBtargetDDv = oStm.oLay.Block(2).DDv

                'after having set JOBbiggestDDv and JOBtargetDDv to peer oStm.oLay.Block(1).DDv and oStm.oLay.Block(2).DDv 
                'oDDvTgt columns AND rows are first cleared 
                JOB02clear(oStm, True)

            ElseIf SetBeqA Then
                'oDDvTgt columns AND rows are first cleared 
                JOB02clear(oStm, True)
            End If

            'makes a temporary job class and aligns peer data
            Dim oJLayClass As New JLayClass(oStm, (BlkNrEQ2 Or SetBeqA))

            oStm.SessionDTB.oJob.GT1_Required = False
            Try
                ' GT1 mode is needed when any block's cube has type 5 or 7. If the scan throws,
                ' the job falls back to the DBL path.
                For z As Short = 1 To oStm.oLay.BlockNr

                    If (oStm.oLay.Block(z).DDv > 0) Then
                        Select Case oStm.oDtb.DDv(oStm.oLay.Block(z).DDv).typ
                            Case 5, 7
                                oStm.SessionDTB.oJob.GT1_Required = True
                        End Select
                    End If

                Next

            Catch ex As Exception
                oStm.SessionDTB.oJob.GT1_Required = False
            End Try


            ' With AvoidWait, only CalcSelf runs, with no lock, no wait, no save and no book
            ' write.
            If AvoidWait Then

                oJLayClass.CalcSelf()

                Return True
            End If

            SyncLock oJLayClass.oDDvTgt.SLK_DDV2
                Try
                    Try
                        'setting flags
                        If AvoidWait = False AndAlso oStm.EngAlg.UseCalcEX = False Then
                            oJLayClass.oDDvTgt.SLK_WRITING.Reset()
                            oJLayClass.oDDvTgt.SLK_READING.WaitOne()
                        End If

                        If BlkNrEQ2 Then
                            'oJLayClass.oDDvBig copied into oJLayClass.oDDvTgt 

                            Dim RIGHT_ALLIGN As Boolean = True
                            Try
                                ' The alignment is right-aligned unless block 2's algorithm is
                                ' "a". A missing algorithm also keeps right alignment.
                                If oStm.oLay.Block(2).alg.ToLower.Trim = "a" Then
                                    RIGHT_ALLIGN = False
                                End If
                            Catch ex As Exception
                                RIGHT_ALLIGN = True
                            End Try

                            'if ALG= "" => right allign
                            oJLayClass.Align(oStm, 1, RIGHT_ALLIGN, False, False, False, False, 0, False, True, True)

                        Else
                            ' In SetBeqA mode, data is aligned from the big cube into the target,
                            ' and Bpy selects previous-year data.
                            If SetBeqA Then

                                'oJLayClass.oDDvBig copied into oJLayClass.oDDvTgt 
                                oJLayClass.Align(oStm, 1, False, True, False, Bpy, False, 0, False, False, True)

                            Else
                                If SingleBlockSelf Then
                                    oJLayClass.CalcSelf()
                                Else
                                    'Data could be !!only!! filled here with Fill_BackCompatible

                                    If DataFlowBackCompatible Then
                                        oJLayClass.Fill_BackCompatible(oStm)
                                    ElseIf oStm.SessionDTB.oJob.GT1_Required Then

                                        oJLayClass.GT1_Fill(oStm)

                                    Else
                                        oJLayClass.DBL_Fill(oStm)
                                    End If


                                    If oStm.SessionDTB.oJob.GT1_Required Then

                                        oJLayClass.GT1_Calc()

                                    Else
                                        oJLayClass.DBL_Calc()
                                    End If

                                    'save

                                    If Not oStm.EngAlg.UseCalcEX Then
                                        If oStm.SessionDTB.oJob.GT1_Required Then

                                            oJLayClass.GT1_Save(False, False, False)

                                        Else
                                            'otherwise when a peer brings a block into a formula, and the block is empty, an ex checknr fail leaves an Column/Formula cell value
                                            oJLayClass.DBL_Save(False, False, False)

                                        End If
                                    End If

                                End If

                            End If

                        End If

                        'PATCH: salva del database
                        If Not oStm.EngAlg.UseCalcEX Then
                            ' The book is saved, and for cubes with a non-zero tenMode
                            ' tenAlignHDDv is also run, only when UseCalcEX is off.
                            oJLayClass.oDDvTgt.BAR5saveBook(oStm, True, False, False)
                        End If
                        If Not oStm.EngAlg.UseCalcEX Then
                            If Not oJLayClass.oDDvTgt.tenMode = 0 Then
                                'not to be used for SAVE.FILE.COMMIT
                                tenAlignHDDv(oStm, oJLayClass.oDDvTgt.idx, False)
                            End If
                        End If
                    Catch ex As Exception
                        Throw ex
                    End Try
                Finally
                    If AvoidWait = False AndAlso oStm.EngAlg.UseCalcEX = False Then
                        oJLayClass.oDDvTgt.SLK_WRITING.Set()
                    End If
                End Try
            End SyncLock

            Return True


        Catch ex As Exception
            ' Any exception, including one rethrown from inside the lock, makes the flow return
            ' False after the Finally block has set SLK_WRITING again.
            Return False
        End Try


    End Function


End Module
