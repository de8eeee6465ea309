' Maps flat cube positions to per-dimension member numbers and checks each member against the
' session selection. The same check is used to filter stored position arrays, the reverse step
' builds positions from selected members into a cube index, and a final routine derives selections
' on linked cubes. A position is split from the highest dimension down: the first step divides by
' that dimension's multiplier in Dims.dmk, and each later step divides the remainder left by the
' previous multiplier by its own, giving 1-based member numbers. A member passes when it lies in
' xMin..xMax, its SelA slot equals the SelFlag of its tree, and BIdxSeek leaves the session
' NoMatch flag false, so the seek must come before NoMatch is read. The merge routines sum
' dmk(pos) * (member - 1) over flagged dimensions and share LastH on the job cube between calls.
Imports System.Data.SqlClient
Imports BoardSharedStructures.EngineBit

Partial Module SelectModule
#Region "Functions Select ja upfP,downf,nextf"
    ''' <summary>
    ''' Decodes hpag into member numbers for dimensions nrd down to 2, skipping those flagged isj,
    ''' and fills weidx and wEcod for each; dimension 1 is never decoded here. It returns False at
    ''' the first member that is out of range, not selected or not found, leaving the arrays partly
    ''' filled; only a full pass returns True. Example with dmk(3)=20, dmk(2)=5 and hpag=47:
    ''' dimension 3 gets Int(47/20)+1 = 3, dimension 2 gets Int((47-40)/5)+1 = 2.
    ''' </summary>
    Public Function aAsciiInstatH(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal oDDv As TYPES_DB.DDvType, ByRef hpag As Decimal, ByRef wEnts() As Short, ByRef weidx() As Integer, ByRef wEcod() As String) As Boolean
        Dim tmpval, lastj, delh As Decimal
        Dim i As Short
        aAsciiInstatH = False
        'ultimo reduttor del cubo con valori calcolati come da parametri
        delh = hpag
        ' Walks from the highest dimension down because each step needs the multiplier of the
        ' dimension handled just before it.
        For i = oDDv.Dims.nrd To 2 Step -1
            If oDDv.Dims.isj(i) Then Continue For
            Dim enti As Short = wEnts(i)
            ' lastj starts at the Decimal default 0, which marks the first dimension not skipped;
            ' isj dimensions leave lastj untouched, so the next remainder uses the last processed
            ' multiplier.
            If lastj = 0 Then
                tmpval = Int(delh / (oDDv.Dims.dmk(i))) + 1
                lastj = oDDv.Dims.dmk(i)                'memorizzo il reduttore
            Else
                ' These two lines give the remainder of delh after removing whole multiples of the
                ' previous multiplier, the part that belongs to lower dimensions.
                tmpval = Int(delh / lastj)
                tmpval = delh - (tmpval * lastj)
                lastj = oDDv.Dims.dmk(i)                'memorizzo il reduttore
                ' Adding 1 turns the 0-based quotient into the 1-based member number compared with
                ' xMin..xMax and passed to BIdxSeek.
                tmpval = Int(tmpval / lastj) + 1
            End If
            tmpval = Math.Truncate(tmpval)
            ' Or and OrElse share one precedence and evaluate left to right, so the SelA lookup is
            ' reached only for members inside xMin..xMax. The slot is SelIni - xMin + 1 + member;
            ' with SelIni 100, xMin 1 and member 3 that is slot 103.
            If tmpval < oStm.oDtb.DDe(enti).xMin Or tmpval > oStm.oDtb.DDe(enti).xMax OrElse
            oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(enti).SelIni - oStm.oDtb.DDe(enti).xMin + 1 + tmpval) <> oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(enti).Tree) Then Exit Function
            ' The seek's outcome is read only through the session NoMatch flag of the same entity
            ' on the next line.
            oStm.oDtb.ENT(enti).BIdxSeek(oStm, CInt(tmpval))
            If oStm.SessionDTB.oEnt(enti).NoMatch Then Exit Function
            weidx(i) = tmpval
            ' B_CodeGet is called only after a successful seek on the same entity.
            wEcod(i) = oStm.oDtb.ENT(enti).B_CodeGet(oStm)
        Next i
        Return True
    End Function

    ''' <summary>
    ''' Sets to -1 each slot of LP.jarr128 from 1 to nrcnj whose position fails the member checks on
    ''' cube DDj(j). Unlike aAsciiInstatH, every dimension from nrd to 1 is decoded, including
    ''' dimension 1, with no isj skip. A failing dimension only sets IsInsert to False, so later
    ''' dimensions are still checked and seeked before the slot is cleared.
    ''' </summary>
    Public Sub TENmigrateCubeJarrSetCnj128(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef j As Short, ByRef wEnts() As Short, ByVal LP As TYPES_Layout.LayPropsType)
        Dim tmpval, lastj, delh As Decimal
        Dim i As Short
        Dim k As Integer
        Dim IsInsert As Boolean
        Dim nrdj As Short

        nrdj = oStm.oDtb.DDj(j).Dims.nrd
        For k = 1 To LP.nrcnj
            ' Slot k lives in chunk k \ K_JARR at offset k Mod K_JARR, so k = 2 * K_JARR + 5 sits
            ' in chunk 2, offset 5. Slots already at -1 count as empty and are skipped.
            If LP.jarr128(k \ K_JARR)(k Mod K_JARR) > -1 Then
                delh = LP.jarr128(k \ K_JARR)(k Mod K_JARR)
                IsInsert = True
                ' lastj is reset per entry; without it the first dimension of the next entry would
                ' take the remainder branch with a stale multiplier.
                lastj = 0
                ' For nrd 3 with multipliers 20, 5 and 1 and position 47, the members come out as
                ' 3, 2 and 3, the last from remainder 2.
                For i = nrdj To 1 Step -1
                    Dim enti As Short = wEnts(i)
                    If lastj = 0 Then
                        tmpval = Int(delh / (oStm.oDtb.DDj(j).Dims.dmk(i))) + 1
                        lastj = oStm.oDtb.DDj(j).Dims.dmk(i)                'memorizzo il reduttore
                    Else
                        tmpval = Int(delh / lastj)
                        tmpval = delh - (tmpval * lastj)
                        lastj = oStm.oDtb.DDj(j).Dims.dmk(i)                'memorizzo il reduttore
                        tmpval = Int(tmpval / lastj) + 1
                    End If
                    tmpval = Math.Truncate(tmpval)
                    ' The range test comes first, so the SelA index below is built only for
                    ' members within xMin..xMax.
                    If tmpval < oStm.oDtb.DDe(enti).xMin Or tmpval > oStm.oDtb.DDe(enti).xMax Then
                        IsInsert = False
                    Else
                        If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(enti).SelIni - oStm.oDtb.DDe(enti).xMin + 1 + tmpval) <> oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(enti).Tree) Then
                            IsInsert = False
                        Else
                            ' The seek runs only for members that passed the range and selection
                            ' checks.
                            oStm.oDtb.ENT(enti).BIdxSeek(oStm, CInt(tmpval))
                            If oStm.SessionDTB.oEnt(enti).NoMatch Then
                                IsInsert = False
                            End If
                        End If
                    End If
                Next i
                ' -1 is the empty marker tested at the top of the loop; it is written into the
                ' array LP refers to, not into a local copy of the entry.
                If Not IsInsert Then LP.jarr128(k \ K_JARR)(k Mod K_JARR) = -1
            End If
        Next k
    End Sub
    ''' <summary>
    ''' Same filtering as TENmigrateCubeJarrSetCnj128, applied to LP.jarr064; only the storage
    ''' differs, so any change to the decoding or checks must be made in both.
    ''' </summary>
    Public Sub TENmigrateCubeJarrSetCnj064(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef j As Short, ByRef wEnts() As Short, ByVal LP As TYPES_Layout.LayPropsType)
        Dim tmpval, lastj, delh As Decimal
        Dim i As Short
        Dim k As Integer
        Dim IsInsert As Boolean
        Dim nrdj As Short

        nrdj = oStm.oDtb.DDj(j).Dims.nrd
        For k = 1 To LP.nrcnj
            If LP.jarr064(k \ K_JARR)(k Mod K_JARR) > -1 Then
                delh = LP.jarr064(k \ K_JARR)(k Mod K_JARR)
                IsInsert = True
                lastj = 0
                For i = nrdj To 1 Step -1
                    Dim enti As Short = wEnts(i)
                    If lastj = 0 Then
                        tmpval = Int(delh / (oStm.oDtb.DDj(j).Dims.dmk(i))) + 1
                        lastj = oStm.oDtb.DDj(j).Dims.dmk(i)                'memorizzo il reduttore
                    Else
                        tmpval = Int(delh / lastj)
                        tmpval = delh - (tmpval * lastj)
                        lastj = oStm.oDtb.DDj(j).Dims.dmk(i)                'memorizzo il reduttore
                        tmpval = Int(tmpval / lastj) + 1
                    End If
                    tmpval = Math.Truncate(tmpval)
                    If tmpval < oStm.oDtb.DDe(enti).xMin Or tmpval > oStm.oDtb.DDe(enti).xMax Then
                        IsInsert = False
                    Else
                        If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(enti).SelIni - oStm.oDtb.DDe(enti).xMin + 1 + tmpval) <> oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(enti).Tree) Then
                            IsInsert = False
                        Else
                            oStm.oDtb.ENT(enti).BIdxSeek(oStm, CInt(tmpval))
                            If oStm.SessionDTB.oEnt(enti).NoMatch Then
                                IsInsert = False
                            End If
                        End If
                    End If
                Next i
                ' A cleared entry becomes -1, so later passes over jarr064 skip it.
                If Not IsInsert Then LP.jarr064(k \ K_JARR)(k Mod K_JARR) = -1
            End If
        Next k
    End Sub
    ''' <summary>
    ''' Same filtering over LP.jarr128 for cube DDj(j): every dimension is decoded and checked, and
    ''' the slot becomes -1 if any member fails.
    ''' </summary>
    Public Sub aAsciiJarrSetCnj128(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef j As Short, ByRef wEnts() As Short, ByVal LP As TYPES_Layout.LayPropsType)
        Dim tmpval, lastj, delh As Decimal
        Dim i As Short
        Dim k As Integer
        Dim IsInsert As Boolean
        Dim nrdj As Short

        nrdj = oStm.oDtb.DDj(j).Dims.nrd
        For k = 1 To LP.nrcnj
            If LP.jarr128(k \ K_JARR)(k Mod K_JARR) > -1 Then
                delh = LP.jarr128(k \ K_JARR)(k Mod K_JARR)
                IsInsert = True
                lastj = 0
                For i = nrdj To 1 Step -1
                    Dim enti As Short = wEnts(i)
                    If lastj = 0 Then
                        ' For the highest dimension the member is the count of whole multiples of
                        ' its multiplier, plus 1.
                        tmpval = Int(delh / (oStm.oDtb.DDj(j).Dims.dmk(i))) + 1
                        lastj = oStm.oDtb.DDj(j).Dims.dmk(i)                'memorizzo il reduttore
                    Else
                        tmpval = Int(delh / lastj)
                        tmpval = delh - (tmpval * lastj)
                        lastj = oStm.oDtb.DDj(j).Dims.dmk(i)                'memorizzo il reduttore
                        tmpval = Int(tmpval / lastj) + 1
                    End If
                    tmpval = Math.Truncate(tmpval)
                    If tmpval < oStm.oDtb.DDe(enti).xMin Or tmpval > oStm.oDtb.DDe(enti).xMax Then
                        IsInsert = False
                    Else
                        If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(enti).SelIni - oStm.oDtb.DDe(enti).xMin + 1 + tmpval) <> oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(enti).Tree) Then
                            IsInsert = False
                        Else
                            oStm.oDtb.ENT(enti).BIdxSeek(oStm, CInt(tmpval))
                            If oStm.SessionDTB.oEnt(enti).NoMatch Then
                                IsInsert = False
                            End If
                        End If
                    End If
                Next i
                If Not IsInsert Then LP.jarr128(k \ K_JARR)(k Mod K_JARR) = -1
            End If
        Next k
    End Sub
    ''' <summary>
    ''' Same filtering over LP.jarr064; it matches the other three JarrSetCnj routines line for
    ''' line, so they must be kept in step.
    ''' </summary>
    Public Sub aAsciiJarrSetCnj064(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef j As Short, ByRef wEnts() As Short, ByVal LP As TYPES_Layout.LayPropsType)
        Dim tmpval, lastj, delh As Decimal
        Dim i As Short
        Dim k As Integer
        Dim IsInsert As Boolean
        Dim nrdj As Short

        nrdj = oStm.oDtb.DDj(j).Dims.nrd
        For k = 1 To LP.nrcnj
            If LP.jarr064(k \ K_JARR)(k Mod K_JARR) > -1 Then
                delh = LP.jarr064(k \ K_JARR)(k Mod K_JARR)
                IsInsert = True
                lastj = 0
                For i = nrdj To 1 Step -1
                    Dim enti As Short = wEnts(i)
                    If lastj = 0 Then
                        tmpval = Int(delh / (oStm.oDtb.DDj(j).Dims.dmk(i))) + 1
                        lastj = oStm.oDtb.DDj(j).Dims.dmk(i)                'memorizzo il reduttore
                    Else
                        tmpval = Int(delh / lastj)
                        tmpval = delh - (tmpval * lastj)
                        lastj = oStm.oDtb.DDj(j).Dims.dmk(i)                'memorizzo il reduttore
                        tmpval = Int(tmpval / lastj) + 1
                    End If
                    tmpval = Math.Truncate(tmpval)
                    If tmpval < oStm.oDtb.DDe(enti).xMin Or tmpval > oStm.oDtb.DDe(enti).xMax Then
                        IsInsert = False
                    Else
                        If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(enti).SelIni - oStm.oDtb.DDe(enti).xMin + 1 + tmpval) <> oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(enti).Tree) Then
                            IsInsert = False
                        Else
                            oStm.oDtb.ENT(enti).BIdxSeek(oStm, CInt(tmpval))
                            If oStm.SessionDTB.oEnt(enti).NoMatch Then
                                IsInsert = False
                            End If
                        End If
                    End If
                Next i
                If Not IsInsert Then LP.jarr064(k \ K_JARR)(k Mod K_JARR) = -1
            End If
        Next k
    End Sub
    ''' <summary>
    ''' Recursively enumerates the selected members of each IsRto-flagged dimension from wpos on,
    ''' adding every resulting position to the JAR5128 index of cube JOBcnj. Each level adds
    ''' dmk(wpos) * (member - 1) to Hval. At the last flagged dimension, each sum is added to every
    ''' base in Hmerge(1..HmergeNr) and passed to IdxOf. Jadded is only ever set to True here, never
    ''' reset.
    ''' </summary>
    Public Sub aamDoMergeLoop128(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal wpos As Short, ByRef Hval As Decimal,
                                                ByRef HmergeNr As Integer, ByRef Jadded As Boolean, ByRef IsRto() As Boolean,
                                                ByRef Hmerge() As Decimal)
        Dim wDi, wDf As Integer
        Dim wEnty As Byte
        Dim wTablej As Short
        Dim nexti As Short = 0
        Dim tmpval As Decimal
        ' nexti is the next flagged dimension after wpos; if none remains it stays 0 and this
        ' level is the innermost.
        For wDi = wpos + 1 To oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.nrd
            If IsRto(wDi) Then nexti = wDi : Exit For
        Next
        ' dmh(wpos) gives the entity on this dimension, mapped to its table index through EntTbl;
        ' wEnty is the SelA value that marks a selected member of that entity's tree.
        wTablej = oStm.oDtb.EntTbl(oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmh(wpos))
        wEnty = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(wTablej).Tree)
        Dim IsNew As Boolean
        If nexti = 0 Then
            'instat
            For wDi = oStm.oDtb.DDe(wTablej).xMin To oStm.oDtb.DDe(wTablej).xMax
                If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wTablej).SelIni - oStm.oDtb.DDe(wTablej).xMin + 1 + wDi) = wEnty Then
                    ' Example: Hval 0, dmk(wpos) 10 and member 3 give 20; with Hmerge(1) = 5 the
                    ' position sent to IdxOf is 25.
                    tmpval = Hval + oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmk(wpos) * (wDi - 1)
                    ' With HmergeNr 0 nothing is added for this member.
                    For wDf = 1 To HmergeNr
                        ' LastH holds the last position sent to IdxOf for this cube, so an
                        ' immediate repeat is skipped; repeats that are not consecutive still
                        ' reach IdxOf, and Jadded is set only when it reports IsNew.
                        If oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).LastH <> Hmerge(wDf) + tmpval Then
                            'aggiornamento jar e idx
                            oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).JAR5128.IdxOf(Hmerge(wDf) + tmpval, oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).IdxMax, IsNew, False, False)
                            If IsNew Then Jadded = True
                            oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).LastH = Hmerge(wDf) + tmpval
                        End If
                    Next wDf
                End If
            Next wDi
        Else
            For wDi = oStm.oDtb.DDe(wTablej).xMin To oStm.oDtb.DDe(wTablej).xMax
                If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wTablej).SelIni - oStm.oDtb.DDe(wTablej).xMin + 1 + wDi) = wEnty Then
                    tmpval = Hval + oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmk(wpos) * (wDi - 1)
                    ' tmpval is recomputed for each member, so passing it ByRef as the next Hval
                    ' cannot disturb this level's running sum.
                    aamDoMergeLoop128(oStm, nexti, tmpval, HmergeNr, Jadded, IsRto, Hmerge)
                End If
            Next wDi
        End If
    End Sub
    ''' <summary>
    ''' Same enumeration as aamDoMergeLoop128, but it adds to JAR5064 and takes Double base offsets;
    ''' Hmerge(wDf) + tmpval mixes Double and Decimal, so the position is a Double.
    ''' </summary>
    Public Sub aamDoMergeLoop064(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal wpos As Short, ByRef Hval As Decimal,
                                                ByRef HmergeNr As Integer, ByRef Jadded As Boolean, ByRef IsRto() As Boolean,
                                                ByRef Hmerge() As Double)
        Dim wDi, wDf As Integer
        Dim wEnty As Byte
        Dim wTablej As Short
        Dim nexti As Short = 0
        Dim tmpval As Decimal
        For wDi = wpos + 1 To oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.nrd
            If IsRto(wDi) Then nexti = wDi : Exit For
        Next
        wTablej = oStm.oDtb.EntTbl(oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmh(wpos))
        wEnty = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(wTablej).Tree)
        Dim IsNew As Boolean
        If nexti = 0 Then
            'instat
            For wDi = oStm.oDtb.DDe(wTablej).xMin To oStm.oDtb.DDe(wTablej).xMax
                If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wTablej).SelIni - oStm.oDtb.DDe(wTablej).xMin + 1 + wDi) = wEnty Then
                    tmpval = Hval + oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmk(wpos) * (wDi - 1)
                    For wDf = 1 To HmergeNr
                        If oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).LastH <> Hmerge(wDf) + tmpval Then
                            'aggiornamento jar e idx
                            oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).JAR5064.IdxOf(Hmerge(wDf) + tmpval, oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).IdxMax, IsNew, False, False)
                            If IsNew Then Jadded = True
                            oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).LastH = Hmerge(wDf) + tmpval
                        End If
                    Next wDf
                End If
            Next wDi
        Else
            For wDi = oStm.oDtb.DDe(wTablej).xMin To oStm.oDtb.DDe(wTablej).xMax
                If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wTablej).SelIni - oStm.oDtb.DDe(wTablej).xMin + 1 + wDi) = wEnty Then
                    tmpval = Hval + oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).Dims.dmk(wpos) * (wDi - 1)
                    ' Recurses into the 064 variant, so the whole enumeration stays on JAR5064.
                    aamDoMergeLoop064(oStm, nexti, tmpval, HmergeNr, Jadded, IsRto, Hmerge)
                End If
            Next wDi
        End If
    End Sub

    ''' <summary>
    ''' Derives the selections implied on linked cubes by the selection of entity
    ''' CrossSparsityEntityIdx. It returns Nothing for indexes of 10 or less and passes any
    ''' exception on to the caller.
    ''' </summary>
    Public Function CnjSelection(oStm As COMMON_TYPES_NET.oStmType, CrossSparsityEntityIdx As Integer) As List(Of BoardSharedStructures.UserSelection)
        ' selList is handed to each CnjSelectionDo call and is the list returned on success.
        Dim selList As New List(Of BoardSharedStructures.UserSelection)

        Try
            Dim bx, b, by As Short
            Dim CnjEntTbl As New List(Of Integer)
            Dim csEntTbl As New List(Of Integer)
            Select Case CrossSparsityEntityIdx
                Case Is <= 10
                    Return Nothing
                Case Else
                    ' bx is the table index of the starting entity and by its tree; both variables
                    ' are reused as loop counters further down.
                    bx = oStm.oDtb.EntTbl(CrossSparsityEntityIdx)
                    by = oStm.oDtb.DDe(bx).Tree   'tree del campo della selezione principale
                    ' b is still 0 here, so it always takes the tree, and it keeps that value
                    ' after by is reused; it is what CnjSelectionDo receives.
                    If b = 0 Then
                        b = by
                    End If
                    ' CnjEntTbl ends up holding only the starting entity's idx.
                    If Not CnjEntTbl.Contains(oStm.oDtb.DDe(bx).idx) Then CnjEntTbl.Add(oStm.oDtb.DDe(bx).idx)
                    ' csEntTbl collects entities whose Instat is below ItemNr: the starting entity
                    ' itself for tree 0, or every entity on its tree when the tree is above 1. A
                    ' tree of 1 or below 0 matches no case and leaves csEntTbl empty, so no cube
                    ' is processed and an empty list is returned after two passes.
                    Select Case by
                        Case 0
                            'se ITEM
                            If oStm.SessionDTB.oEnt(bx).Instat < oStm.oDtb.DDe(bx).ItemNr Then
                                csEntTbl.Add(oStm.oDtb.DDe(bx).idx)
                            End If
                        Case Is > 1
                            'se HIE>1
                            For bx = 1 To oStm.oDtb.DDeNr
                                If oStm.oDtb.DDe(bx).Tree = by Then
                                    'cerco il FOCUS dell'HIE > 1
                                    If oStm.SessionDTB.oEnt(bx).Instat < oStm.oDtb.DDe(bx).ItemNr Then
                                        'se trovo un FOCUS proseguo,altrimenti exit function
                                        csEntTbl.Add(oStm.oDtb.DDe(bx).idx)

                                    End If
                                End If
                            Next
                    End Select
                    ' crossHistory starts with the entity being processed and is passed to every
                    ' CnjSelectionDo call.
                    Dim crossHistory As New HashSet(Of Integer)
                    crossHistory.Add(CrossSparsityEntityIdx)
                    ' CrossNotApplied selects which cubes a pass considers: first those whose ten
                    ' equals True, then, only if that pass processed none, those whose ten equals
                    ' False.
                    Dim CrossNotApplied As Boolean = True
                    Dim CrossSwitch As Boolean = False

                    '=================================prima parte

msOnce:
                    For bx = 1 To oStm.oDtb.DDjNr
                        With oStm.oDtb.DDj(bx)
                            ' Cubes on the SessionADO or SessionTSL engines are never considered.
                            If .EngineBit = SessionADO Then Continue For
                            If .EngineBit = SessionTSL Then Continue For
                            If oStm.oDtb.DDj(bx).ten <> CrossNotApplied Then Continue For
                            Dim IsDone As Boolean = False
                            'dimensione incrociata
                            Select Case True
                                Case True
                                    Dim cnjcnt As Short = 0
                                    ' Counts the cube's dimensions that use the starting entity;
                                    ' since CnjEntTbl holds one idx, the count exceeds 1 only when
                                    ' that entity sits on several dimensions, and such cubes are
                                    ' skipped.
                                    For by = 1 To oStm.oDtb.DDj(bx).Dims.nrd
                                        If CnjEntTbl.Contains(oStm.oDtb.DDj(bx).Dims.dms(by)) Then cnjcnt += 1
                                    Next
                                    If cnjcnt <= 1 Then
                                        'se c'è una dimensione  (nodo selezionato) nella tabella Dimensionale
                                        '==============================='
                                        'se c'è almeno una dimensione (nodo selezionato) 
                                        For Each cse As Short In csEntTbl
                                            For by = 1 To oStm.oDtb.DDj(bx).Dims.nrd
                                                'verifico se sono le stesse dimensioni
                                                If cse = oStm.oDtb.DDj(bx).Dims.dms(by) Then
                                                    CrossSwitch = True
                                                    CnjSelectionDo(oStm, oStm.oDtb.DDj(bx), b, selList, crossHistory)

                                                    IsDone = True
                                                    Exit For
                                                End If
                                            Next
                                            If IsDone Then Exit For
                                        Next
                                    End If
                            End Select
                        End With

                    Next
                    ' Returns after a pass that processed at least one cube, or after the second
                    ' pass; otherwise CrossNotApplied is flipped and the loop reruns, giving at
                    ' most two passes.
                    If CrossSwitch OrElse Not CrossNotApplied Then
                        Return selList
                    Else
                        CrossNotApplied = Not CrossNotApplied
                        GoTo msOnce
                    End If
            End Select
        Catch ex As Exception
            ' Partial results are discarded and the error is passed on to the caller, so a
            ' failure never yields a partial or empty list.
            selList.Clear()
            ' Throw without an operand keeps the original stack trace.
            Throw
        End Try
    End Function
#End Region

End Module
