' Saves one edited grid cell back to its data view and supplies helpers for period offsets, memory
' release and decoding linear cell hashes. DoEntrySaveCell takes one of two routes. A cell in an
' ITFRAN block with a non-zero previous value is rescaled by running a temporary one-block job. A
' SINGolo block whose every dimension resolves to a member is written directly under the data
' view's writer counter. The period helpers all save the session entity's Index mode, switch
' between idx and cod seeks and restore it, so callers see no change. InstatJ and InstatHask split
' a linear hash into per-dimension indexes using the dmk multipliers.
#Region "Imports"

Imports BEng.COMMON_TYPES_NET.oStmType
Imports RDBMS_Access.dtbAdo

#End Region

Partial Module RGA_01

#Region "Save Cell"

    ''' <summary>
    ''' Returns True when the value was written or the rescale job ran (or the ratio was already 1).
    ''' Any exception, or a SINGolo cell whose dimensions are not all resolved, returns False.
    ''' CellMembers maps dimension entity to member index; when omitted it is resolved from the
    ''' layout, values and NED.
    ''' </summary>
    Public Function DoEntrySaveCell(ByVal oStm As COMMON_TYPES_NET.oStmType,
                               ByVal Vrow As Integer, ByVal Vcol As Integer,
                               ByVal NewValDBL As Double, ByVal NewValOBJ As Object, _
                               Optional CellMembers As Dictionary(Of Short, Integer) = Nothing) As Boolean

        Dim oLay As TYPES_Layout.LayoutType = oStm.oLay   ' *** BACKUP OBJ GLO ***
        Dim rc As Boolean = False

        Try
            '-----------------------------
            ' di base Cell values sono ACCESSIBLE-CELL SI invece OPPOSTA-I-O è context senza jarr!
            ' questo limita persino l-'uso dello stesso layout e valueN + precedentemente caricato
            '-----------------------------

            Dim BLK As Short = oStm.oLay.ValuesCOL(Vcol).blk
            ' The block owning the column decides the target data view, whether values are handled
            ' as Double, and which save route applies.
            Dim oDDv As TYPES_DB.DDvType = oStm.oDtb.DDv(oStm.oLay.Block(BLK).DDv)

            Dim NewVal As Object
            Dim prevVal As Double

            ' prevVal is only set on the Double path, so for object blocks it stays 0 and the
            ' ITFRAN rescale route below is never taken.
            If oLay.Block(BLK).AsDbl Then
                NewVal = NewValDBL
                prevVal = oStm.oLay.ValuesN.DBL(Vrow, Vcol)
            Else
                NewVal = NewValOBJ
                Dim prevValObj As Object = oStm.oLay.ValuesN.DBL(Vrow, Vcol)
            End If

            Dim bCNJ2Save As Boolean = False

            If IsNothing(CellMembers) Then
                ' Resolved once here and reused by the SINGolo branch, which needs a member for
                ' every dimension of the data view.
                CellMembers = NetInterface.ThisCellGetCubeMembersUsingValuesAndNED(oStm, Vrow, Vcol, Nothing, 0, Nothing, 0, False)
            End If

            '-----------------
            ' FLAG DoThisCell() per Valori pre LA CHIAMATA XCEL (separato per AllowEntry e CALCdependent)
            '   + ValuesN da calcolare puntualmente SOLO SE PagePath LO SEGNALA IN NED (ITFRAN)
            ' ITEMtsk STESSA ISTANZA di 3,7,BL,.. almeno annuale ITFRAN
            '-----------------

            If oStm.oLay.Block(BLK).UseIt = TYPES_Layout.STMalgEnum.ITFRAN AndAlso prevVal <> 0 Then
                '   a*(x/prevVal)  o a*%   va**      +  a**%

                Dim oSavLay As TYPES_Layout.LayoutType = oStm.oLay

                ' The active layout is swapped for a scratch one-block layout; Finally restores
                ' the saved layout and clears JOBrunning even on Exit Try or an exception.
                Try
                    oStm.SessionDTB.oJob.JOBrunning = True
                    oStm.oLay = NetInterface.GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)
                    oStm.oLay.BlockNr = 1
                    ReDim oStm.oLay.Block(1)
                    oStm.oLay.Block(1).Initialize()

                    ' Ratio between new and old cell value, e.g. prev 200 and new 250 give 1.25,
                    ' producing the formula "a*1.25" that scales the view's values by that factor.
                    Dim nuovoStat = NewValDBL / prevVal

                    ' A ratio of exactly 1 means nothing changes; the job is skipped but the save
                    ' still counts as successful.
                    If nuovoStat = 1 Then
                        rc = True  ' Gia è ok
                        Exit Try
                    End If

                    ' se voce a valore ToSet quota calcolata dalla nuova per tot prodotto e prov.
                    oStm.oLay.Block(1).alg = "a*" & nuovoStat.ToString
                    '--------------------------------
                    '   FIX WRITING COMMAND
                    '--------------------------------
                    If oStm.oLay.Block(1).alg.Contains("E") Then
                        ' Double.ToString can produce exponent notation for very large or small
                        ' ratios, which is rewritten as fixed 20-decimal text.
                        oStm.oLay.Block(1).alg = "a*" & String.Format("{0:F20}", nuovoStat)
                    End If
                    ' When wbDecChar is 44, commas in the formula text are replaced by dots.
                    If COMMON_GEN.wbDecChar = 44 Then oStm.oLay.Block(1).alg = oStm.oLay.Block(1).alg.Replace(",", ".")
                    '--------------------------------
                    oStm.oLay.Block(1).nam = oDDv.nam
                    oStm.oLay.Block(1).tipo = 1
                    ' The formula must be compiled and the view's BAR5 reloaded before the job
                    ' entities and target are set.
                    oStm.EngAlg.GloFormuleFF(oStm, True, False)

                    'ricarica BAR5
                    Dim ForceEmptyCells As Boolean = (oDDv.tenMode = BoardSharedStructures.TenutoCorrenteSrv.LivelliNulliPresenti)
                    oDDv.BAR5Load(oStm, ForceEmptyCells)

                    oStm.oLay.IsJOB = True
                    JOB_00.JOBentsSet(oStm, 0, True, False, Nothing)

                    oStm.SessionDTB.oJob.JOBtargetDDv = oDDv.iDDv
                    oStm.SessionDTB.oJob.JOBbiggestDDv = oStm.SessionDTB.oJob.JOBtargetDDv

                    ' The job flow runs, and rc becomes True, only when the target data view is
                    ' not empty; otherwise rc stays False.
                    If Not oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBbiggestDDv).IsEmpty(False) Then

                        JOB_02.JOB02flow(oStm, True, False, False, False, True, False)
                        rc = True

                    End If

                Catch ex As Exception
                    rc = False
                Finally
                    oStm.oLay = oSavLay
                    oStm.SessionDTB.oJob.JOBrunning = False
                End Try

                ' The rescale route skips the SINGolo write and goes straight to the shared tail
                ' (Pop, CNJ save, clearing DirtyValues).
                GoTo EndFx
            End If

            '------------------------------------------
            ' allow save only Single VALUE (no MULTI) OR nothing was selected!
            '------------------------------------------

            If oStm.oLay.Block(BLK).UseIt = TYPES_Layout.STMalgEnum.SINGolo Then
                ' changed (162-17/11/2017)
                ' IsValueCol deve cercare SOLO SINGOLI e lasciare OOPOSTA-I-O (anche senza JARR!)
                Dim dmk(32) As Integer
                ' nrd counts the dimensions resolved to a member index. It comes from CellMembers
                ' first; otherwise it uses the session singleton index, when the entity is IstatB
                ' and that index is positive. dmk(j) holds the resolved member for dimension
                ' position j.
                Dim nrd As Short = 0
                For j As Short = 1 To oDDv.Dims.nrd

                    Dim iDDe As Short = oDDv.Dims.DDe(j)
                    If CellMembers.ContainsKey(iDDe) Then
                        nrd += 1
                        dmk(j) = CType(CellMembers(iDDe), Integer)
                    ElseIf oStm.SessionDTB.oEnt(iDDe).Instat = TYPES_DB.ENTinstatEnum.IstatB AndAlso
                    oStm.SessionDTB.DDeSingIdx(iDDe) > 0 Then
                        nrd += 1
                        dmk(j) = oStm.SessionDTB.DDeSingIdx(iDDe)
                    End If

                Next j

                ' The direct write happens only if every dimension of the view got a member; a
                ' partially resolved cell is not saved and rc remains False.
                If nrd = oDDv.Dims.nrd Then
                    'check locure

                    '-----------------------------
                    ' Set Iif Singleton RW Mutex locks added, so CAN open and read,
                    ' but WAIT when open for WRITE (here or in PUSH methods)
                    '-----------------------------
                    SyncLock oDDv.SLK_DDV_COUNTERS
                        ' While the counter is above zero, SLK_WRITING stays reset so code waiting
                        ' on it blocks; the counter and event are changed only under
                        ' SLK_DDV_COUNTERS.
                        oDDv.SLK_WRITING.Reset()
                        oDDv.SLK_WRITING_COUNTER += 1
                    End SyncLock

                    Try
                        ' bCNJ2Save is passed here and checked after EndFx; when True, the DDj
                        ' linked to this view's CNJ is saved through a CNJ thread object.
                        DoEntrySaveDoFis(oStm, oDDv, dmk, NewVal, False, bCNJ2Save, False)
                    Finally
                        SyncLock oDDv.SLK_DDV_COUNTERS
                            ' Decrement is clamped at 0, and only the last finishing writer sets
                            ' SLK_WRITING again, releasing waiters.
                            oDDv.SLK_WRITING_COUNTER = Math.Max(0, oDDv.SLK_WRITING_COUNTER - 1)
                            If oDDv.SLK_WRITING_COUNTER = 0 Then
                                oDDv.SLK_WRITING.Set()
                            End If
                        End SyncLock
                    End Try

                    rc = True
                End If

            End If

' Shared tail for both routes. Pop runs unless a NexelJOB is running. DirtyValues is cleared on
' oStm.oLay, which the ITFRAN Finally has already restored. An exception before this point skips
' the whole tail.
EndFx:
            '-----------------
            ' POP FIRST
            '-----------------
            If Not oStm.SessionDTB.oJob.NexelJOBrunning Then
                Call SelectModule.SelPush(oStm, "Pop", False, Nothing, Nothing, Nothing, Nothing)
            End If

            If bCNJ2Save Then
                Dim dLoc As New THREADS.CNJthreadClass(oStm, oStm.oDtb.DDj(oDDv.CNJ), False)
                dLoc.BEngCNJsave()
            End If

            oStm.oLay.Block(BLK).DirtyValues = False

        Catch ex As Exception
            rc = False
        End Try

        Return rc
    End Function

#End Region

#Region "Get Y/FY Member Indexes"

    ''' <summary>
    ''' Returns the offset from the given time member to the first period of its year (0 if not found)
    ''' </summary>
    Public Function GetPeriodFirst(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                                   ByRef wDDeTime As Short, _
                                   ByRef weidx As Integer) As Integer

        ' Offset in Sidx positions from weidx to the first period of its year, e.g. target Sidx
        ' 100 with weidx 104 gives -4. It returns 0 when either seek fails; neither ByRef argument
        ' is changed.
        Dim hshStart As Integer
        Dim tmpCOD As String
        Dim myKeepIdx As TYPES_DB.ENTindexEnum
        Dim rootPer As String
        Dim multiPerNext As String

        ' The mask holds "^^^^", which the compliant branch replaces with the year part of the
        ' member code.
        rootPer = oStm.oDtb.DDe(wDDeTime).CustomTimeEntity.MinPeriodMask
        myKeepIdx = oStm.SessionDTB.oEnt(wDDeTime).Index
        oStm.SessionDTB.oEnt(wDDeTime).Index = TYPES_DB.ENTindexEnum.idx
        hshStart = 0

        ' Index must be idx for BIdxSeek and cod for B_CodeGet and BCodSeekIdx; the caller's mode
        ' is put back at the end.
        oStm.oDtb.ENT(wDDeTime).BIdxSeek(oStm, weidx)
        If Not oStm.SessionDTB.oEnt(wDDeTime).NoMatch Then
            oStm.SessionDTB.oEnt(wDDeTime).Index = TYPES_DB.ENTindexEnum.cod
            tmpCOD = oStm.oDtb.ENT(wDDeTime).B_CodeGet(oStm)
            If wDDeTime = 7 Then ' only year
                ' For dimension 7 the first period code is the 4-character year followed by
                ' "0101"; other non-compliant dimensions use the year followed by "01".
                tmpCOD = Left(tmpCOD, 4) & "0101"
            Else
                If oStm.oDtb.DDe(wDDeTime).CustomTimeEntity.Compliant Then
                    ' For compliant custom time entities, the year is cut from the code at
                    ' YearStart0 for YearLength characters and inserted into MinPeriodMask.
                    multiPerNext = tmpCOD.Substring(oStm.oDtb.DDe(wDDeTime).CustomTimeEntity.YearStart0, oStm.oDtb.DDe(wDDeTime).CustomTimeEntity.YearLength)
                    tmpCOD = rootPer.Replace("^^^^", multiPerNext)
                Else
                    tmpCOD = Left(tmpCOD, 4) & "01"
                End If
            End If

            oStm.oDtb.ENT(wDDeTime).BCodSeekIdx(oStm, tmpCOD, 0)

            If Not oStm.SessionDTB.oEnt(wDDeTime).NoMatch Then
                hshStart = oStm.SessionDTB.oEnt(wDDeTime).Sidx - weidx
            End If
        End If
        oStm.SessionDTB.oEnt(wDDeTime).Index = myKeepIdx
        Return hshStart
    End Function

    ''' <summary>
    ''' Returns the offset from the given fiscal time member to the first related period of its year (0 if not found)
    ''' </summary>
    Public Function GetPeriodFirstYCV(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                                      ByRef iDDeFIS As Short, ByRef SidxFIS As Integer, _
                                      ByVal iDDeVIS As Short, ByVal offs As Short) As Integer

        ' Like GetPeriodFirst, but the year is read from a related visible-dimension member.
        ' Returns 0 for an empty mask, a failed lookup, no related members or any exception.
        ' Finally restores the FIS index mode on every exit.
        Dim myKeepIdx As TYPES_DB.ENTindexEnum
        Dim rootPer As String
        Dim multiPerNext As String
        Dim codFIS As String
        Dim hshStart As Integer

        rootPer = oStm.oDtb.DDe(iDDeVIS).CustomTimeEntity.MinPeriodMask
        If String.IsNullOrEmpty(rootPer) Then Return 0

        Try
            myKeepIdx = oStm.SessionDTB.oEnt(iDDeFIS).Index
            oStm.SessionDTB.oEnt(iDDeFIS).Index = TYPES_DB.ENTindexEnum.idx
            hshStart = 0

            oStm.oDtb.ENT(iDDeFIS).BIdxSeek(oStm, SidxFIS)
            If Not oStm.SessionDTB.oEnt(iDDeFIS).NoMatch Then
                Dim SidxFIS_V4Cod As Integer
                ' The FIS member is mapped to its related member through XRELS_Get with offs-4,
                ' and that member's code is read from the VIS entity.
                SidxFIS_V4Cod = oStm.oDtb.ENT(iDDeFIS).XCDR.XRELS_Get(SidxFIS, CType(offs - 4, Short))
                codFIS = oStm.oDtb.ENT(iDDeVIS).XCDR.lstCOD_Get(SidxFIS_V4Cod)
                multiPerNext = codFIS.Substring(oStm.oDtb.DDe(iDDeVIS).CustomTimeEntity.YearStart0, oStm.oDtb.DDe(iDDeVIS).CustomTimeEntity.YearLength)
                codFIS = rootPer.Replace("^^^^", multiPerNext)

                ' The rebuilt first-period code must exist in the VIS code dictionary, otherwise
                ' the offset is 0.
                If oStm.oDtb.ENT(iDDeVIS).XCDR.dicCX_ContainsKey(codFIS) Then
                    Dim sidxVIS As Integer = oStm.oDtb.ENT(iDDeVIS).XCDR.dicCX_Get(codFIS)
                    Dim CodIdxV As Integer() = Nothing
                    Dim nrRV As Integer = Nothing
                    oStm.oDtb.ENT(iDDeFIS).GetListRelated(oStm, offs, sidxVIS, CodIdxV, nrRV)
                    If nrRV = 0 Then
                        Return 0
                    Else
                        ' Related FIS indexes are sorted ascending, and the element at index 1
                        ' gives the start; the offset is that index minus SidxFIS.
                        Array.Sort(CodIdxV)
                        'periodo successivo all-'anno
                        hshStart = CodIdxV(1) - SidxFIS
                    End If
                Else
                    Return 0
                End If
            End If
        Catch ex As Exception
            Return 0
        Finally
            oStm.SessionDTB.oEnt(iDDeFIS).Index = myKeepIdx
        End Try

        Return hshStart

    End Function

    ''' <summary>
    ''' Returns the offset from the given time member to the first period of its financial year
    ''' when the financial year starts from a month different from January
    ''' </summary>
    Public Function GetPeriodFirstFY(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                                     ByRef wDDeTime As Short, _
                                     ByRef weidx As Integer, _
                                     ByRef HshH As Decimal) As Integer

        ' Financial-year variant: AsyFY+1 is the first month of the financial year. A period
        ' before it belongs to the previous year. E.g. AsyFY 3 and a code with period 02 select
        ' year minus 1, period 04, suffix 01.
        Dim hshStart As Integer
        Dim tmpCOD As String
        Dim myKeepIdx As TYPES_DB.ENTindexEnum

        myKeepIdx = oStm.SessionDTB.oEnt(wDDeTime).Index
        oStm.SessionDTB.oEnt(wDDeTime).Index = TYPES_DB.ENTindexEnum.idx
        hshStart = 0

        oStm.oDtb.ENT(wDDeTime).BIdxSeek(oStm, weidx)
        If Not oStm.SessionDTB.oEnt(wDDeTime).NoMatch Then

            tmpCOD = Trim(oStm.oDtb.ENT(wDDeTime).B_CodeGet(oStm))
            ' Code layout assumed: 4 year characters, then 2 period characters starting at
            ' position 5; Val yields 0 for non-numeric text.
            Dim Anno As Short = CType(Val(Left(tmpCOD, 4)), Short)
            Dim Periodo As Short = CType(Val(Mid(tmpCOD, 5, 2)), Short)
            If Periodo < oStm.oDtb.AsyFY + 1 Then Anno -= 1S
            tmpCOD = Format(Anno, "0000") & Format(oStm.oDtb.AsyFY + 1, "00") & "01"

            oStm.SessionDTB.oEnt(wDDeTime).Index = TYPES_DB.ENTindexEnum.cod
            oStm.oDtb.ENT(wDDeTime).BCodSeekIdx(oStm, tmpCOD, 0)
            '20111027
            If oStm.SessionDTB.oEnt(wDDeTime).NoMatch Then
                ' If the computed first period does not exist, the offset falls back to minus
                ' HshH, converted with CInt rounding.
                hshStart = CInt(-HshH)
            Else
                hshStart = oStm.SessionDTB.oEnt(wDDeTime).Sidx - weidx
            End If
        End If
        oStm.SessionDTB.oEnt(wDDeTime).Index = myKeepIdx   ' must be after cod-search (as linked to BCodSeekIdx)
        Return hshStart
    End Function

#End Region

#Region "NEG Liberation"

    ''' <summary>
    ''' Releases layout arrays. NEA is always dropped and ValuesN and NEG only on request. NED is
    ''' kept when ForceKeepingNED is set, or when values are kept and the rule has IsReverseFound.
    ''' Does nothing without a layout.
    ''' </summary>
    Public Sub NLiberaRam(ByVal oStm As COMMON_TYPES_NET.oStmType,
                      ByRef AncheNEG As Boolean, ByRef AncheValues As Boolean, _
                      Optional ForceKeepingNED As Boolean = False)

        If IsNothing(oStm.oLay) Then Return  ' ***EXIT POINT***

        If Not ForceKeepingNED AndAlso
       (AncheValues OrElse IsNothing(oStm.oLay.oRul) OrElse Not oStm.oLay.oRul.IsReverseFound) Then oStm.oLay.NED = Nothing

        oStm.oLay.NEA = Nothing

        If AncheValues Then oStm.oLay.ValuesN = Nothing
        If AncheNEG Then oStm.oLay.NEG = Nothing

    End Sub

    ''' <summary>
    ''' Clears the Jarr lists in place and drops JarrMod, JarrByte and, conditionally,
    ''' QdrDwn/QdrAcr. Any exception is swallowed, so a partial clear is possible.
    ''' </summary>
    Public Sub NLiberaJarr(ByVal oStm As COMMON_TYPES_NET.oStmType)

        Try
            If Not IsNothing(oStm.oLay) AndAlso Not IsNothing(oStm.oLay.LayProps) Then

                If Not IsNothing(oStm.oLay.LayProps.jarr128) Then oStm.oLay.LayProps.jarr128.Clear()
                If Not IsNothing(oStm.oLay.LayProps.jarr064) Then oStm.oLay.LayProps.jarr064.Clear()
                If Not IsNothing(oStm.oLay.LayProps.JarrMod) Then oStm.oLay.LayProps.JarrMod = Nothing
                If Not IsNothing(oStm.oLay.LayProps.JarrByte) Then oStm.oLay.LayProps.JarrByte = Nothing

                If Not IsNothing(oStm.oLay.LayProps.JarrTgt128) Then oStm.oLay.LayProps.JarrTgt128.Clear()
                If Not IsNothing(oStm.oLay.LayProps.JarrTgt064) Then oStm.oLay.LayProps.JarrTgt064.Clear()

                ' QdrDwn and QdrAcr are kept when any OPPOSTO block allows entry without EntryFis,
                ' since such entry still needs them.
                Dim EntryPresiming = False
                For Each oBlock In oStm.oLay.Block
                    If oBlock.UseIt = TYPES_Layout.STMalgEnum.OPPOSTO AndAlso
                        oBlock.AllowEntry AndAlso Not oBlock.EntryFis Then
                        EntryPresiming = True
                        Exit For
                    End If
                Next

                If Not EntryPresiming Then
                    If Not IsNothing(oStm.oLay.LayProps.QdrDwn) Then oStm.oLay.LayProps.QdrDwn = Nothing
                    If Not IsNothing(oStm.oLay.LayProps.QdrAcr) Then oStm.oLay.LayProps.QdrAcr = Nothing
                End If

            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns -2 when no slot was rewritten and -1 when at least one was. It walks h_FLD_NR slots
    ''' starting at Sparini in the chunked list (chunk i \ K_JARR, offset i Mod K_JARR).
    ''' </summary>
    Private Function InstatJ(ByVal LP As TYPES_Layout.LayPropsType, _
                      ByVal BlkNeb As Lay_Rga3.NEBtype, _
                      ByRef JarrMIX As List(Of Decimal()), _
                      ByVal dmk() As Decimal) As Short

        ' INSERISCE DIRETTAMENTE "9" al posto del valore per mantenere situazione OK per saveRow (e non salvare zero X submatrici "senza neg")
        Dim wJ, wJJ As Decimal
        Dim wK As Decimal
        Dim rcJ As Short
        Dim i As Integer

        rcJ = -2
        i = LP.Sparini - 1
        For j As Integer = 1 To LP.h_FLD_NR
            i += 1
            ' Only slots holding a value above -1 are handled; each is marked -1 at once, so it is
            ' consumed even if decoding later fails.
            wK = JarrMIX(i \ COMMON_GEN.K_JARR)(i Mod COMMON_GEN.K_JARR)   ' DOUBLE >= 0  e che NON siano Repeat
            If wK > -1 Then
                JarrMIX(i \ COMMON_GEN.K_JARR)(i Mod COMMON_GEN.K_JARR) = -1
                ' Decodes the hash per dimension from the top (mNRJ) down. With dmk 1,10,100 and
                ' wK 237, the indexes are 3, 4 and 8, and the slot gets
                ' NEB(NEBini(3)+3)+NEB(NEBini(2)+4)+NEB(NEBini(1)+8).
                wJ = Math.Truncate(wK / dmk(LP.mNRJ)) + 1
                If BlkNeb.NEBini(LP.mNRJ) + wJ <= BlkNeb.NEBend(LP.mNRJ) Then
                    If Not (BlkNeb.NEB(BlkNeb.NEBini(LP.mNRJ) + wJ) < 0) Then
                        wJJ = BlkNeb.NEB(BlkNeb.NEBini(LP.mNRJ) + wJ)
                        For K2 As Integer = LP.mNRJ - 1 To 1 Step -1
                            wJ = Math.Truncate((wK - Math.Truncate(wK / dmk(K2 + 1)) * dmk(K2 + 1)) / dmk(K2)) + 1
                            ' If any dimension index runs past NEBend or hits a negative NEB
                            ' entry, the slot is left at -1 and not counted.
                            If BlkNeb.NEBini(K2) + wJ <= BlkNeb.NEBend(K2) AndAlso Not (BlkNeb.NEB(BlkNeb.NEBini(K2) + wJ) < 0) Then
                                wJJ += BlkNeb.NEB(BlkNeb.NEBini(K2) + wJ)
                            Else
                                GoTo nextj
                            End If
                        Next
                        rcJ = -1
                        JarrMIX(i \ COMMON_GEN.K_JARR)(i Mod COMMON_GEN.K_JARR) = wJJ
                    End If
                End If
            End If
nextj:
        Next
        Return rcJ

    End Function

    ''' <summary>
    ''' Double overload of the same decoding. Indexes pass through Long and CInt, and the sum of NEB
    ''' entries is accumulated as Double.
    ''' </summary>
    Private Function InstatJ(ByVal LP As TYPES_Layout.LayPropsType, _
                    ByVal BlkNeb As Lay_Rga3.NEBtype, _
                    ByRef JarrMIX As List(Of Double()), _
                    ByVal dmk() As Decimal) As Short

        ' INSERISCE DIRETTAMENTE "9" al posto del valore per mantenere situazione OK per saveRow (e non salvare zero X submatrici "senza neg")
        Dim wJ As Long, wJj As Double
        Dim wK As Double
        Dim rcJ As Short
        Dim i As Integer

        rcJ = -2
        i = LP.Sparini - 1
        For j As Integer = 1 To LP.h_FLD_NR
            i += 1
            wK = JarrMIX(i \ COMMON_GEN.K_JARR)(i Mod COMMON_GEN.K_JARR)   ' DOUBLE >= 0  e che NON siano Repeat
            If wK > -1 Then
                JarrMIX(i \ COMMON_GEN.K_JARR)(i Mod COMMON_GEN.K_JARR) = -1
                wJ = CType(Math.Truncate(wK / dmk(LP.mNRJ)) + 1, Long)
                If BlkNeb.NEBini(LP.mNRJ) + wJ <= BlkNeb.NEBend(LP.mNRJ) Then
                    If Not (BlkNeb.NEB(CInt(BlkNeb.NEBini(LP.mNRJ) + wJ)) < 0) Then
                        wJj = BlkNeb.NEB(CInt(BlkNeb.NEBini(LP.mNRJ) + wJ))
                        For K2 As Integer = LP.mNRJ - 1 To 1 Step -1
                            wJ = CType(Math.Truncate((wK - Math.Truncate(wK / dmk(K2 + 1)) * dmk(K2 + 1)) / dmk(K2)) + 1, Long)
                            If BlkNeb.NEBini(K2) + wJ <= BlkNeb.NEBend(K2) AndAlso Not (BlkNeb.NEB(CInt(BlkNeb.NEBini(K2) + wJ)) < 0) Then
                                wJj += BlkNeb.NEB(CInt(BlkNeb.NEBini(K2) + wJ))
                            Else
                                GoTo nextj
                            End If
                        Next
                        rcJ = -1
                        JarrMIX(i \ COMMON_GEN.K_JARR)(i Mod COMMON_GEN.K_JARR) = wJj
                    End If
                End If
            End If
nextj:
        Next
        Return rcJ

    End Function

#End Region

    ''' <summary>
    ''' Decodes the hash dimensions above nrj, from nrd downward, the same way as InstatJ. It
    ''' returns False at the first member rejected by SelStatusQuery, and True when all pass or when
    ''' nrd does not exceed nrj.
    ''' </summary>
    Public Function InstatHask(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                                ByRef oDDv As TYPES_DB.DDvType, _
                                ByRef hash As Decimal) As Boolean

        ' . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . 
        ' 20100925 NON si sono capiti gli scopi precisi di questa funzione !!!
        ' . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . 

        If oDDv.Dims.nrd > oDDv.Dims.nrj Then

            Dim WDx As Decimal

            For i As Short = oDDv.Dims.nrd To oDDv.Dims.nrj + 1 Step -1
                If i = oDDv.Dims.nrd Then
                    ' Top dimension index is trunc(hash/dmk(nrd))+1; lower ones take the remainder
                    ' by dmk(i+1), divide by dmk(i) and add 1.
                    WDx = Math.Truncate(hash / oDDv.Dims.dmk(i)) + 1
                    If Not SelStatusQuery(oStm, oDDv.Dims.DDe(i), CType(WDx, Integer)) Then Return False
                Else
                    WDx = Math.Truncate((hash - _
                                         Math.Truncate(hash / oDDv.Dims.dmk(i + 1)) * _
                                         oDDv.Dims.dmk(i + 1)) / _
                                         oDDv.Dims.dmk(i)) + 1
                    If Not SelStatusQuery(oStm, oDDv.Dims.DDe(i), CType(WDx, Integer)) Then Return False
                End If
            Next i

        End If

        Return True


    End Function

    ''' <summary>
    ''' Double overload. Each index is truncated to Long and converted to Integer before the status
    ''' query, otherwise identical to the Decimal version.
    ''' </summary>
    Public Function InstatHask(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                            ByRef oDDv As TYPES_DB.DDvType, _
                            ByRef hash As Double) As Boolean

        ' . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . 
        ' 20100925 NON si sono capiti gli scopi precisi di questa funzione !!!
        ' . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . . 

        If oDDv.Dims.nrd > oDDv.Dims.nrj Then

            Dim wDx As Long

            For i As Short = oDDv.Dims.nrd To oDDv.Dims.nrj + 1 Step -1
                If i = oDDv.Dims.nrd Then
                    wDx = CType(Math.Truncate(hash / oDDv.Dims.dmk(i)) + 1, Long)
                    If Not SelStatusQuery(oStm, oDDv.Dims.DDe(i), CType(wDx, Integer)) Then Return False
                Else
                    wDx = CType(Math.Truncate((hash - _
                                         Math.Truncate(hash / oDDv.Dims.dmk(i + 1)) * _
                                         oDDv.Dims.dmk(i + 1)) / _
                                         oDDv.Dims.dmk(i)) + 1, Long)
                    If Not SelStatusQuery(oStm, oDDv.Dims.DDe(i), CType(wDx, Integer)) Then Return False
                End If
            Next i

        End If

        Return True


    End Function


End Module
