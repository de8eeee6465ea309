' Reads one layout block's data from a DDv file on a worker thread, then runs the QdrDo variants
' that the block's quadrant settings call for. NBlocchiDo is the general entry and NBlocchiJOBdo
' the job-driven one. Each registers as a reader on oDDv, waiting on SLK_WRITING unless the layout
' is saving entries, and opens BR. Each then dispatches to an NBuf routine chosen by protection,
' typ, ten mode and EngineBit, and on exit releases the reader count and signals the
' AutoResetEvent passed as state. In ten mode NBlocchiDo stores one tenRGA per map in oJob.tenRGA,
' and NBlocchiJOBdo later renews and executes those same objects; GetMyRowCol128/064 turn a packed
' jarr position into row and column, and JOBjarrRetrieve copies a job's cached jarr arrays and
' JarrMod into this instance.
Imports System.IO
Imports System.Threading.Tasks
Imports BoardSharedStructures
Imports COMMON_GEN
Imports COMMON_TYPES_D
Imports COMMON_TYPES_NET
Imports TYPES_DB
Imports TYPES_Layout

Partial Module Lay_Rga2

    Partial Public NotInheritable Class RGT

#Region " Dichiarazioni "

        ''' <summary>
        ''' UnaDwn and UnaAcr, when false, each ask for QDR work in the final stage of NBlocchiDo;
        ''' NBlocchiJOBdo recomputes UnaDwn from the block's entities before using it.
        ''' </summary>
        Public UnaDwn As Boolean
        Public UnaAcr As Boolean
        ''' <summary>
        ''' wGetData gates the full data loads and the whole QDR stage in NBlocchiDo; when it is
        ''' false only the MayBeEmpty probe path loads anything.
        ''' </summary>
        Public wGetData As Boolean
        Private i As Integer
        ''' <summary>
        ''' blkProgress is incremented before each NBuf call that reports progress, and is passed
        ''' together with blkProgressNr as the total.
        ''' </summary>
        Private blkProgress As Short
        Private blkProgressNr As Short
        Private e As Short
        Private AcrAdded As Boolean
        Private NEBmax As Integer
        Private oDDj As DDjType
        Private IsByDay As Boolean
        Private ThreadGuid As Guid
        Private BlkThreadString As String
        Public SQLclear As Boolean = False
        Public VrbTotal As Double = 0

#End Region

#Region " New "

        ''' <summary>
        ''' Full constructor used by the block workers: besides storing the arguments it resolves
        ''' oDDv from wDDv and oDDj from that DDv's CNJ, and builds BlkThreadString by appending the
        ''' block number padded to four digits, so block 7 adds "0007".
        ''' </summary>
        Public Sub New(ByVal _oStm As oStmType, _
                       ByVal _LP As LayPropsType, _
                       ByVal _BlkNEB As Lay_Rga3.NEBtype, _
                       ByVal _wDDv As Short, _
                       ByVal _UnaDwn As Boolean, _
                       ByVal _UnaAcr As Boolean, _
                       ByVal _wGetData As Boolean, _
                       ByVal _blkProgressNr As Short, _
                       ByVal _ThreadGuid As Guid, _
                       ByVal _MainThreadString As String)
            oStm = _oStm
            LP = _LP
            BlkNEB = _BlkNEB
            SL = oStm.oLay
            wDDv = _wDDv
            UnaDwn = _UnaDwn
            UnaAcr = _UnaAcr
            wGetData = _wGetData
            blkProgressNr = _blkProgressNr
            ThreadGuid = _ThreadGuid
            BlkThreadString = _MainThreadString & LP.blk.ToString("0000")
            oDDv = oStm.oDtb.DDv(wDDv)
            oDDj = oStm.oDtb.DDj(oDDv.CNJ)
            ' IsByDay is true only when the DDv time field equals 7; JOBjarrRetrieve uses it to
            ' pick the day or the all variant of JarrMod.
            IsByDay = (oDDv.time = 7)
        End Sub

        'utlizzato da ReadWriteCube
        Public Sub New(ByVal _oStm As oStmType, _
                       ByVal _LP As LayPropsType, _
                       ByVal _BlkNEB As Lay_Rga3.NEBtype, _
                       ByVal _oDDv As DDvType)
            ' Takes the DDv object directly and derives wDDv from its iDDv; the flag, progress and
            ' thread fields keep their defaults.
            oStm = _oStm
            LP = _LP
            BlkNEB = _BlkNEB
            SL = oStm.oLay
            wDDv = _oDDv.iDDv
            oDDv = _oDDv
            oDDj = oStm.oDtb.DDj(oDDv.CNJ)
            IsByDay = (oDDv.time = 7)
        End Sub

        'utlizzato da Extract_Lay,lke routine che chiamano una Layout esterno
        Public Sub New(ByVal _oStm As oStmType, _
                       ByVal _LP As LayPropsType)
            ' Sets only oStm, LP and SL; oDDv and oDDj, which both block workers read, stay
            ' Nothing.
            oStm = _oStm
            LP = _LP
            SL = oStm.oLay
        End Sub

        Public Sub New()
        End Sub

        Public Sub NBlocchiJOBdo(ByVal state As Object)

            'in caso di successo, LP è chiuso e non-disponibile dal thread chiamante
            'in caso di successo, oStm viene recuperato dal thread chiamante quando chiude LegTBL
            Dim tmpR As EngineBit
            Try

                ' Waits for SLK_WRITING unless the layout is saving entries, then under
                ' SLK_DDV_COUNTERS resets SLK_READING and counts this reader, so SLK_READING stays
                ' reset while any reader is registered and is set again in Finally when the count
                ' returns to zero.
                If Not oStm.oLay.EntrySaving Then oDDv.SLK_WRITING.WaitOne()
                SyncLock oDDv.SLK_DDV_COUNTERS
                    oDDv.SLK_READING.Reset()
                    oDDv.SLK_READING_COUNTER += 1
                End SyncLock

                ' dmk is sized nrd+1 and filled from index 1, leaving slot 0 unfilled, so it is
                ' indexed directly by dimension number.
                ReDim dmk(oDDv.Dims.nrd)
                For iDim As Short = 1 To oDDv.Dims.nrd
                    dmk(iDim) = oDDv.Dims.dmk(iDim)
                Next

                wBlk = LP.blk
                LayBlk = SL.Block(wBlk)

                ' BR is opened read-only with ReadWrite sharing so the file can stay open
                ' elsewhere; Finally disposes it on every exit path, including the Exit Sub on a
                ' break.
                BR = oDDv.GetBR(FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                'gestione override originale! Forza la routine a scaricare quando c' una/acr originali diseguali
                UnaDwn = False
                ' UnaDwn is forced False, then set True if some entity is not XParent, has Grp 1
                ' and a positive FisDDe in this block; the whole scan is skipped when IsRefTo is
                ' set and IsRefQdr Mod 10 equals 1, for example 21, leaving UnaDwn False.
                If (LayBlk.IsRefTo And LayBlk.IsRefQdr Mod 10 = 1) = 0 Then
                    For e = 1 To SL.EntsNr
                        ' An entity is ignored for the scan when the block has TotalBy set and
                        ' that entity's TotalByDDe is zero.
                        If Not (LayBlk.TotalBy And LayBlk.TotalByDDe(e) = 0) _
                        Then
                            If Not SL.Ents(e).XParent And SL.Ents(e).Grp = 1 And LayBlk.FisDDe(e) > 0 Then
                                UnaDwn = True
                            End If
                        End If
                    Next
                End If

                ' When no entity set UnaDwn, each non-negative NEB entry up to NEBend(1) is
                ' shifted by 2, so 3 becomes 5, while negative entries are left as they are.
                If Not UnaDwn Then
                    For i = 1 To BlkNEB.NEBend(1)
                        If BlkNEB.NEB(i) >= 0 Then BlkNEB.NEB(i) = BlkNEB.NEB(i) + 2
                    Next
                End If

                ' Dispatch order matters: a protected DDv read with SubStrada 0 goes to RdbMain
                ' first, typ 10 goes to NBuf_MXC with progress 1 of 1, and only the rest reach the
                ' jarr decoding and the job buffer routines.
                If LP.SubStrada = 0 And oStm.oDtb.DDv(wDDv).prot <> 0 Then
                    'gestione dv protetti

                    RdbMain(Nothing)

                ElseIf oStm.oDtb.DDv(wDDv).typ = 10 Then
                    NBuf_MXC(wDDv, 1, 1)

                Else

                    ' For ROWmode 3 the jarr data is first decoded according to the EngineBit of
                    ' the job's CNJ, not of this DDv; the ten engines decode through each map's
                    ' tenRGA, so oJob.tenRGA must already hold MAPSnr0+1 objects, as NBlocchiDo
                    ' stores them.
                    If LP.ROWmode(wBlk) = 3 Then
                        tmpR = oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).EngineBit
                        Select Case tmpR
                            Case EngineBit.Engine_JARR128
                                'CONVERSIONE --> RIVISTO RIVISTO
                                JarrDecodeToFactor128()
                            Case EngineBit.Engine_JARR064
                                JarrDecodeToFactor064()
                            Case EngineBit.Engine_JARR_TEN_SFSU, _
                                 EngineBit.Engine_JARR_TEN_SFMU, _
                                 EngineBit.Engine_JARR_TEN_MFSU, _
                                 EngineBit.Engine_JARR_TEN_MFMU
                                For tenId As Short = 0 To oDDv.BAR5TEN.MAPSnr0 Step 1
                                    oStm.SessionDTB.oJob.tenRGA(tenId).JarrDecodeToFactorTEN()
                                Next
                        End Select
                    End If

                    ' In ten mode each tenRGA kept by NBlocchiDo is renewed for this block and its
                    ' ExecJOB task started; with ThreadsOneByOne each task is awaited before the
                    ' next starts, otherwise all run together and WaitAll blocks until every one
                    ' ends.
                    If oStm.oDtb.DDv(wDDv).tenMode Then
                        Dim arrays() As Task
                        ReDim arrays(oStm.oDtb.MAPSnr0)
                        Dim tenRGA() As Lay_Rga5ten.tenRGA = oStm.SessionDTB.oJob.tenRGA

                        For tenId As Short = 0 To oDDv.BAR5TEN.MAPSnr0 Step 1
                            tenRGA(tenId).ReNew(oStm, oDDv, tenId, wBlk, BlkNEB, SL, tenId, oStm.oDtb.MAPSnr, LP, True)
                        Next
                        For tenId As Short = 0 To oDDv.BAR5TEN.MAPSnr0 Step 1
                            arrays(tenId) = tenRGA(tenId).ExecJOB()
                            If ThreadsOneByOne Then arrays(tenId).Wait()
                        Next
                        If Not ThreadsOneByOne Then Task.WaitAll(arrays)

                        tenRGA = Nothing

                        tenRGA = Nothing
                    Else
                        ' Non-ten DDvs use the job buffer routine matching their own EngineBit;
                        ' any other EngineBit loads nothing here.
                        Select Case oStm.oDtb.DDv(wDDv).EngineBit
                            Case EngineBit.Engine_JARR128
                                NBuf_JOB_128()
                            Case EngineBit.Engine_JARR064
                                NBuf_JOB_064()
                        End Select
                    End If
                End If

                ' A break raised during loading skips all QDR work, while Finally still releases
                ' the reader and signals the caller.
                If oStm.oLay.LancioBreak Then Exit Sub

                ' The QDR pass uses the conjunction routines when ROWmode is 3 and QdrDwnNr is
                ' positive, QdrDo(0) for ROWmode 0 with a positive QdrDwnNr, and otherwise
                ' QdrDo(1) only when UnaDwn is false; QdrDwnNr is zeroed after the first two
                ' cases.
                If oStm.oDtb.DDv(wDDv).tenMode Then
                    Dim i As Short
                    If LP.ROWmode(wBlk) = 3 And LP.QdrDwnNr > 0 Then
                        For i = 0 To oDDv.BAR5TEN.MAPSnr0 Step 1
                            oStm.SessionDTB.oJob.tenRGA(i).QdrDoCnjTEN(oStm)
                        Next
                        LP.QdrDwnNr = 0

                    ElseIf LP.ROWmode(wBlk) = 0 And LP.QdrDwnNr > 0 Then
                        QdrDo(0)
                        LP.QdrDwnNr = 0
                    ElseIf Not UnaDwn Then
                        QdrDo(1)
                    End If
                Else
                    If LP.ROWmode(wBlk) = 3 And LP.QdrDwnNr > 0 Then
                        ' The 128 or 064 conjunction variant follows the job CNJ's EngineBit,
                        ' matching the decoding chosen before loading.
                        If oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).EngineBit = EngineBit.Engine_JARR128 Then
                            QdrDoCnj128(oStm)
                        Else
                            QdrDoCnj064(oStm)
                        End If
                        LP.QdrDwnNr = 0

                    ElseIf LP.ROWmode(wBlk) = 0 And LP.QdrDwnNr > 0 Then
                        QdrDo(0)
                        LP.QdrDwnNr = 0
                    ElseIf Not UnaDwn Then
                        QdrDo(1)
                    End If
                End If

            Catch excbk As Exception
                ' Any exception becomes a layout break by setting LancioBreak to -1 instead of
                ' being rethrown.
                oStm.oLay.LancioBreak = -1

            Finally
                If Not IsNothing(BR) Then BR.Dispose()
                SyncLock oDDv.SLK_DDV_COUNTERS
                    ' The count is clamped at zero, and SLK_READING is set once the last reader
                    ' has left.
                    oDDv.SLK_READING_COUNTER = Math.Max(0, oDDv.SLK_READING_COUNTER - 1)
                    If oDDv.SLK_READING_COUNTER = 0 Then oDDv.SLK_READING.Set()
                End SyncLock
                ' state, when given, must be an AutoResetEvent; it is set on every exit path so
                ' the launching thread can wait for this block.
                If Not IsNothing(state) Then
                    CType(state, System.Threading.AutoResetEvent).Set()
                End If
            End Try

        End Sub

        Public Sub NBlocchiDo(ByVal state As Object)

            'in caso di successo, LP è chiuso e non-disponibile dal thread chiamante
            'in caso di successo, oStm viene recuperato dal thread chiamante quando chiude LegTBL

            Dim readerCounted As Boolean = False
            Try

                ' A block whose VarianceMode is not in this DDv's tenVarianceList is skipped
                ' entirely; Finally still signals state.
                If SL.Block(LP.blk).VarianceMode Then
                    If Not oDDv.tenVarianceList.Contains(SL.Block(LP.blk).VarianceMode) Then Exit Sub
                End If

                If Not oStm.oLay.EntrySaving Then oDDv.SLK_WRITING.WaitOne()
                SyncLock oDDv.SLK_DDV_COUNTERS
                    oDDv.SLK_READING.Reset()
                    oDDv.SLK_READING_COUNTER += 1
                    readerCounted = True
                End SyncLock

                ReDim dmk(oDDv.Dims.nrd)
                For iDim As Short = 1 To oDDv.Dims.nrd
                    dmk(iDim) = oDDv.Dims.dmk(iDim)
                Next

                wBlk = LP.blk
                LayBlk = SL.Block(wBlk)

                BR = oDDv.GetBR(FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                ' Typ 10 data goes to NBuf_MXC only when wGetData is set, with blkProgress
                ' advanced first and reported against blkProgressNr.
                If LP.SubStrada = 0 And oDDv.prot <> 0 Then
                    'gestione dv protetti

                    RdbMain(Nothing)

                ElseIf oDDv.typ = 10 Then

                    If wGetData Then
                        blkProgress += 1
                        NBuf_MXC(wDDv, blkProgress, blkProgressNr)
                    End If
                Else
                    ' When the block may be empty and no data is requested, StradaJ and StradaH
                    ' are set to 1 and only the probe runs: NBuf_MAY without a job CNJ, otherwise
                    ' the CNJ routines.
                    If LP.MayBeEmpty And Not wGetData Then

                        LP.StradaJ = 1
                        LP.StradaH = 1

                        If oStm.SessionDTB.oJob.JOBcnj = 0 Then
                            If oDDv.tenMode = 0 Then
                                NBuf_MAY(wDDv)
                            Else
                                ' In ten mode one tenRGA per map, from 0 to MAPSnr0, is built for
                                ' NBuf_MAY_TEN and then dropped.
                                For tenId As Short = 0 To oDDv.BAR5TEN.MAPSnr0
                                    Dim tenRGA As New Lay_Rga5ten.tenRGA(oStm, oDDv, tenId, wBlk, BlkNEB, SL, tenId, oStm.oDtb.MAPSnr, LP)
                                    tenRGA.NBuf_MAY_TEN()
                                Next
                            End If
                        Else
                            'quando non esiste la flagcube il primo giro del lancio verifica se esistono dati e se sono tutti a zero 

                            If oStm.SessionDTB.oJob.JOBrunning Then
                                ' While a job runs and this is its target block in ROWmode 1, a
                                ' job CNJ with IdxMax 0 and IdxsMax summing to 0 is treated as an
                                ' empty target: event 30087 is logged, LancioBreak is set in
                                ' Finally so the break holds even if logging throws, and the
                                ' method exits.
                                If oStm.SessionDTB.oJob.JOBtargetBlk = wBlk Then
                                    If LP.ROWmode(wBlk) = 1 Then
                                        If oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).IdxMax = 0 Then
                                            If oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).IdxsMax.Sum = 0 Then
                                                Try
                                                    oStm.oDtb.BeXmlHDRstory.AddNewEvent(oStm,
                                                                                        False, "30087", "DataFlow Empty Target Sparsity",
                                                                                        "JOBlaunch", "DB", "TargetCube:" & oDDv.nam & "/Sparsity:S" & Format(oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).idx, "000"))

                                                Finally
                                                    oStm.oLay.LancioBreak = -1
                                                End Try
                                                Exit Sub
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            If oDDv.tenMode = 0 Then
                                NBuf_CNJ_STD(wDDv)
                            Else
                                ' oJob.tenRGA is reallocated with MAPSnr0+1 slots and each tenRGA
                                ' is kept after NBuf_CNJ_TEN, because NBlocchiJOBdo later calls
                                ' ReNew and ExecJOB on these same objects.
                                ReDim oStm.SessionDTB.oJob.tenRGA(oDDv.BAR5TEN.MAPSnr0)
                                For tenId As Short = 0 To oDDv.BAR5TEN.MAPSnr0
                                    Dim tenRGA As New Lay_Rga5ten.tenRGA(oStm, oDDv, tenId, wBlk, BlkNEB, SL, tenId, oStm.oDtb.MAPSnr, LP)
                                    tenRGA.NBuf_CNJ_TEN()
                                    oStm.SessionDTB.oJob.tenRGA(tenId) = tenRGA
                                Next
                            End If
                        End If
                    Else
                        ' With wGetData set the full load runs: the ten routine when tenMode is
                        ' positive, else the 128 or 064 routine by this DDv's EngineBit, each
                        ' given blkProgress after incrementing it.
                        If wGetData Then
                            blkProgress += 1
                            If oDDv.tenMode > 0 Then
                                NBuf_ALL_TEN(wDDv, blkProgress, blkProgressNr)
                            Else
                                Select Case oDDv.EngineBit
                                    Case EngineBit.Engine_JARR128
                                        NBuf_ALL_128(wDDv, blkProgress, blkProgressNr)
                                    Case EngineBit.Engine_JARR064
                                        NBuf_ALL_064(wDDv, blkProgress, blkProgressNr)
                                End Select
                            End If
                        End If
                    End If
                End If

                ' A break from loading ends the method before any QdrDo call.
                If oStm.oLay.LancioBreak Then Exit Sub

                ' The QDR stage runs only when data was requested and there is QDR work: explicit
                ' down or across quadrants, UnaDwn or UnaAcr false, or a dirty QDR tree.
                If wGetData AndAlso (LP.QdrDwnNr > 0 Or LP.QdrAcrNr > 0 _
                Or (Not UnaDwn) _
                Or (Not UnaAcr) _
                Or LayBlk.QDRdirtyTree) Then

                    'dati in scarico
                    'abilita dovrà essere posizionato esternamente per chiamare una routine che permetta di verificare se ci sono dati

                    Dim testCadutaInGrid As Boolean = LayBlk.IsTwinQDR
                    ' testCadutaInGrid starts from IsTwinQDR; for a UseIt 4 twin candidate it also
                    ' turns true with at least 2 down entities on different trees or at least 3 on
                    ' the same tree, so different trees with EntsDwnNr 2 give true but the same
                    ' tree with 2 gives false.
                    If LayBlk.UseIt = 4 AndAlso LayBlk.IsTwinQDRcandidate Then
                        testCadutaInGrid = testCadutaInGrid OrElse (LayBlk.QDRdifferentTrees AndAlso Not SL.EntsDwnNr < 2)
                        testCadutaInGrid = testCadutaInGrid OrElse (Not LayBlk.QDRdifferentTrees AndAlso Not SL.EntsDwnNr < 3)
                    End If

                    'gestione twinQDR su scarico di griglia
                    If testCadutaInGrid Then
                        ' A twin QDR is only marked on the layout and on the block here, and every
                        ' QdrDo call below is skipped for it.
                        SL.ContainsTwinQDR = True
                        SL.Block(wBlk).IsTwinQDR = True
                    Else

                        ' Explicit quadrant lists are handled by QdrDo(0) and then cleared, arrays
                        ' and counts both, so the later modes never see them.
                        If LP.QdrDwnNr > 0 Or LP.QdrAcrNr > 0 Then
                            QdrDo(0)
                            'gestione QDR che scende/scende non su alberi diversi e non master
                            LP.QdrDwn = Nothing
                            LP.QdrAcr = Nothing
                            LP.QdrDwnNr = 0
                            LP.QdrAcrNr = 0
                        End If

                        ' The mode follows which directions still need data: 3 for both, 2 for
                        ' across only, and for down only 1, unless QDRdifferentTrees is set
                        ' without QDRonAxisNotRequired, which gives 8.
                        If SL.EntsDwnNr > 0 And Not UnaDwn And SL.EntsAcrNr > 0 And Not UnaAcr Then
                            'dati in scarico su indici scendenti e indici ascendenti
                            QdrDo(3)
                        ElseIf SL.EntsDwnNr > 0 And Not UnaDwn Then
                            'dati in scarico su indici scendenti-----------OLD routine scarica solo su equiPART
                            If LayBlk.QDRonAxisNotRequired Then
                                'scarico su indici ditrinuiti su elementi tabellari multipli scende anche se multitree
                                'scarico classico, scende anche se multitree, non cè da sotravivere
                                'routin normale su indici scendenti
                                QdrDo(1)
                            ElseIf Not LayBlk.QDRdifferentTrees Then
                                'routin normale su indici scendenti
                                QdrDo(1)
                            Else
                                'SE solo SL.EntsDwnNr = 1
                                'routine "REQfirstEqPART" comunque in scarico 
                                'ma poichè il QDR non è su asse questa routine non può lavorare !!!
                                'ENTIX non è ancora implementato e quindi qui ENTIX deve essere diseguale ENTIY
                                'routine normale su indici scendenti
                                QdrDo(8)
                            End If
                        ElseIf SL.EntsAcrNr > 0 And Not UnaAcr Then
                            'dati in scarico su indici ascendenti
                            QdrDo(2)
                        End If

                        ' Dirty or different trees get a further pass: 5 for a UseIt 4 block with
                        ' at least 2 down entities whose first FisDDe differs from the first
                        ' entity's DDe but shares its tree and whose Rofs(1) is positive,
                        ' otherwise 4 when the tree is dirty; exceptions here are swallowed so
                        ' they do not break the block.
                        If LayBlk.QDRdirtyTree OrElse LayBlk.QDRdifferentTrees _
                        Then
                            Try
                                If LayBlk.QDRdifferentTrees Then
                                    If SL.Block(wBlk).UseIt = 4 _
                                    AndAlso SL.EntsDwnNr >= 2 _
                                    AndAlso LayBlk.FisDDe(1) <> SL.Ents(1).DDe _
                                    AndAlso oStm.oDtb.DDe(LayBlk.FisDDe(1)).Tree = oStm.oDtb.DDe(SL.Ents(1).DDe).Tree _
                                    AndAlso LayBlk.Rofs(1) > 0 Then
                                        'routine "REQfirstEqPART" comunque in scarico 
                                        ' ma il QDR è stato spostato dalla verifica di REQfirsrEqPART in qdrPREFIXcked
                                        'ed inesorabilmente viene caricata la gerarchica "Member()" ... ora toglie gli helper "DiffPos"
                                        '....e tutti gli Helper [NotOver]
                                        ' QUI SI LANCIA LA ROUTINE DI EMERGENZA per forzare un cambio di  "ritrovo" dei membri che portano al caricamento
                                        QdrDo(5)
                                    ElseIf LayBlk.QDRdirtyTree Then
                                        QdrDo(4)
                                    End If
                                ElseIf LayBlk.QDRdirtyTree Then
                                    QdrDo(4)
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                End If

            Catch excbk As Exception
                'non dovrebbe passare dall'eccezione
                If Not IsNothing(oStm.oLay) Then oStm.oLay.LancioBreak = -1

            Finally
                ' Finally disposes BR, releases the reader count only if it was taken, and signals
                ' state, as NBlocchiJOBdo does.
                If Not IsNothing(BR) Then BR.Dispose()
                SyncLock oDDv.SLK_DDV_COUNTERS
                    If readerCounted Then
                        oDDv.SLK_READING_COUNTER = Math.Max(0, oDDv.SLK_READING_COUNTER - 1)
                        If oDDv.SLK_READING_COUNTER = 0 Then oDDv.SLK_READING.Set()
                    End If
                End SyncLock
                If Not IsNothing(state) Then
                    CType(state, System.Threading.AutoResetEvent).Set()
                End If
            End Try
        End Sub

        ''' <summary>
        ''' SparCur is split into chunk SparCur \ K_JARR and offset SparCur Mod K_JARR of the
        ''' chunked jarr128, so with K_JARR 1000 the value 2503 gives chunk 2, offset 503; DHcnj is
        ''' added and the sum truncated. The JarrTgt arrays are walked as one flat sequence counted
        ''' by e1, and the first target equal to that position whose JarrByte is 1 returns
        ''' JobVrow(e1) and raises QdrDwnNr to at least e1. With no match the result is 0, the
        ''' Integer default.
        ''' </summary>
        Private Function GetMyRowColCnj128(ByRef SparCur As Integer) As Integer
            Dim wPos As Decimal
            Dim e1 As Integer
            wPos = System.Decimal.Truncate(LP.DHcnj + LP.jarr128(SparCur \ K_JARR)(SparCur Mod K_JARR))
            e1 = -1

            If oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).EngineBit = EngineBit.Engine_JARR128 Then
                For Each JarrArr As Decimal() In LP.JarrTgt128
                    For Each tgt As Decimal In JarrArr
                        e1 += 1
                        If LP.JarrByte(e1) = 1 AndAlso tgt = wPos Then
                            If LP.QdrDwnNr < e1 Then LP.QdrDwnNr = e1
                            GetMyRowColCnj128 = oStm.SessionDTB.oJob.JobVrow(e1)
                            Exit Function
                        End If
                    Next
                Next
            Else
                For Each JarrArr As Double() In LP.JarrTgt064
                    For Each tgt As Double In JarrArr
                        e1 += 1
                        If LP.JarrByte(e1) = 1 AndAlso tgt = wPos Then
                            If LP.QdrDwnNr < e1 Then LP.QdrDwnNr = e1
                            GetMyRowColCnj128 = oStm.SessionDTB.oJob.JobVrow(e1)
                            Exit Function
                        End If
                    Next
                Next
            End If

        End Function

        ''' <summary>
        ''' Same search as GetMyRowColCnj128 but reading jarr064, whose Double value is converted to
        ''' Decimal before DHcnj is added; the target arrays walked still follow the job CNJ's
        ''' EngineBit.
        ''' </summary>
        Private Function GetMyRowColCnj064(ByRef SparCur As Integer) As Integer
            Dim wPos As Decimal
            Dim e1 As Integer
            wPos = System.Decimal.Truncate(LP.DHcnj + CDec(LP.jarr064(SparCur \ K_JARR)(SparCur Mod K_JARR)))
            e1 = -1

            If oStm.oDtb.DDj(oStm.SessionDTB.oJob.JOBcnj).EngineBit = EngineBit.Engine_JARR128 Then
                For Each JarrArr As Decimal() In LP.JarrTgt128
                    For Each tgt As Decimal In JarrArr
                        e1 += 1
                        If LP.JarrByte(e1) = 1 AndAlso tgt = wPos Then
                            If LP.QdrDwnNr < e1 Then LP.QdrDwnNr = e1
                            GetMyRowColCnj064 = oStm.SessionDTB.oJob.JobVrow(e1)
                            Exit Function
                        End If
                    Next
                Next
            Else
                For Each JarrArr As Double() In LP.JarrTgt064
                    For Each tgt As Double In JarrArr
                        e1 += 1
                        If LP.JarrByte(e1) = 1 AndAlso tgt = wPos Then
                            If LP.QdrDwnNr < e1 Then LP.QdrDwnNr = e1
                            GetMyRowColCnj064 = oStm.SessionDTB.oJob.JobVrow(e1)
                            Exit Function
                        End If
                    Next
                Next
            End If

        End Function

        ''' <summary>
        ''' wPos is DHpar plus the jarr128 value at SparCur; its integer part is the row and its
        ''' fraction times 100000 the column, so 12.00003 gives row 12 and column 3.
        ''' </summary>
        Public Sub GetMyRowCol128(ByRef wRow As Integer, ByRef wCol As Integer, ByRef SparCur As Integer, MayBeEmpty As Boolean)
            Dim wPos As Decimal
            wPos = LP.DHpar + LP.jarr128(SparCur \ K_JARR)(SparCur Mod K_JARR)
            ' With MayBeEmpty the row is mapped through SL.VRowDic; otherwise ROWmode 0 maps it
            ' through ValuesROW().Vrow, other modes below 3 take the raw jarr value, and mode 3 or
            ' above asks GetMyRowColCnj128.
            If MayBeEmpty Then

                wRow = Decimal.Truncate(wPos)
                wCol = (wPos - wRow) * 100000
                wRow = SL.VRowDic(wRow)

            Else
                If LP.ROWmode(wBlk) = 0 Then

                    wRow = Decimal.Truncate(wPos)
                    wCol = (wPos - wRow) * 100000
                    wRow = SL.ValuesROW(wRow).Vrow

                ElseIf LP.ROWmode(wBlk) < 3 Then
                    ' Without a job across DDe the column is fixed at wBlk + 1, so block 2 writes
                    ' column 3; otherwise it comes from the fraction of wPos.
                    If oStm.SessionDTB.oJob.JobAcrDDe = 0 Then
                        wCol = wBlk + 1
                    Else
                        wCol = (wPos - Decimal.Truncate(wPos)) * 100000
                    End If

                    ' Here the row is the jarr value itself, without DHpar added.
                    wRow = LP.jarr128(SparCur \ K_JARR)(SparCur Mod K_JARR)
                Else
                    If oStm.SessionDTB.oJob.JobAcrDDe = 0 Then
                        wCol = wBlk + 1
                    Else
                        wCol = (wPos - Decimal.Truncate(wPos)) * 100000
                    End If

                    wRow = GetMyRowColCnj128(SparCur)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Double counterpart of GetMyRowCol128 with the same branches; DHpar is converted to
        ''' Double before the jarr064 value is added.
        ''' </summary>
        Public Sub GetMyRowCol064(ByRef wRow As Integer, ByRef wCol As Integer, ByRef SparCur As Integer, MayBeEmpty As Boolean)
            Dim wPos As Double = CDbl(LP.DHpar) + LP.jarr064(SparCur \ K_JARR)(SparCur Mod K_JARR)
            If MayBeEmpty Then

                wRow = CInt(Math.Truncate(wPos))
                wCol = (wPos - wRow) * 100000
                wRow = SL.VRowDic(wRow)

            Else
                If LP.ROWmode(wBlk) = 0 Then

                    wRow = CInt(Math.Truncate(wPos))
                    wCol = (wPos - wRow) * 100000
                    wRow = SL.ValuesROW(wRow).Vrow

                ElseIf LP.ROWmode(wBlk) < 3 Then
                    If oStm.SessionDTB.oJob.JobAcrDDe = 0 Then
                        wCol = wBlk + 1
                    Else
                        wCol = (wPos - Math.Truncate(wPos)) * 100000
                    End If


                    wRow = LP.jarr064(SparCur \ K_JARR)(SparCur Mod K_JARR)
                Else
                    If oStm.SessionDTB.oJob.JobAcrDDe = 0 Then
                        wCol = wBlk + 1
                    Else
                        wCol = (wPos - Math.Truncate(wPos)) * 100000
                    End If

                    wRow = GetMyRowColCnj064(SparCur)

                End If
            End If

        End Sub

        ''' <summary>
        ''' Copies the job's cached jarr128 chunks for CNJ wCnj into a new JarrMIX, array by array,
        ''' so edits to JarrMIX leave oJob.jarr128tmp unchanged; any list passed in is replaced.
        ''' </summary>
        Public Sub JOBjarrRetrieve(ByRef wCnj As Short, ByRef JarrMIX As List(Of Decimal()))
            Dim oJob As oJobType = oStm.SessionDTB.oJob
            JarrMIX = New List(Of Decimal())
            For Each jarrtmp As Decimal() In oJob.jarr128tmp(wCnj)
                Dim jarradd(jarrtmp.Length - 1) As Decimal
                Array.Copy(jarrtmp, jarradd, jarrtmp.Length)
                JarrMIX.Add(jarradd)
            Next

            ' nrcnj takes IdxMaxRounded and JarrModNr is (IdxMaxRounded + 1) / h_FLD_NR - 1, so 99
            ' and 10 give 9.
            LP.nrcnj = oStm.oDtb.DDj(wCnj).IdxMaxRounded
            LP.JarrModNr = (oStm.oDtb.DDj(wCnj).IdxMaxRounded + 1) / LP.h_FLD_NR - 1
            ' LP.JarrMod is replaced by a copy of the job's day or all table for this CNJ,
            ' depending on IsByDay set in the constructors.
            If IsByDay Then
                ReDim LP.JarrMod(oJob.JarrModTmpDay(wCnj).Length - 1)
                Array.Copy(oJob.JarrModTmpDay(wCnj), LP.JarrMod, oJob.JarrModTmpDay(wCnj).Length)
            Else
                ReDim LP.JarrMod(oJob.JarrModTmpAll(wCnj).Length - 1)
                Array.Copy(oJob.JarrModTmpAll(wCnj), LP.JarrMod, oJob.JarrModTmpAll(wCnj).Length)
            End If
        End Sub

        ''' <summary>
        ''' Double twin of the Decimal overload, reading jarr064tmp; the nrcnj, JarrModNr and
        ''' JarrMod steps are identical.
        ''' </summary>
        Public Sub JOBjarrRetrieve(ByRef wCnj As Short, ByRef JarrMIX As List(Of Double()))
            Dim oJob As oJobType = oStm.SessionDTB.oJob
            JarrMIX = New List(Of Double())
            For Each jarrtmp As Double() In oJob.jarr064tmp(wCnj)
                Dim jarradd(jarrtmp.Length - 1) As Double
                Array.Copy(jarrtmp, jarradd, jarrtmp.Length)
                JarrMIX.Add(jarradd)
            Next

            LP.nrcnj = oStm.oDtb.DDj(wCnj).IdxMaxRounded
            LP.JarrModNr = (oStm.oDtb.DDj(wCnj).IdxMaxRounded + 1) / LP.h_FLD_NR - 1

            If IsByDay Then
                ReDim LP.JarrMod(oJob.JarrModTmpDay(wCnj).Length - 1)
                Array.Copy(oJob.JarrModTmpDay(wCnj), LP.JarrMod, oJob.JarrModTmpDay(wCnj).Length)
            Else
                ReDim LP.JarrMod(oJob.JarrModTmpAll(wCnj).Length - 1)
                Array.Copy(oJob.JarrModTmpAll(wCnj), LP.JarrMod, oJob.JarrModTmpAll(wCnj).Length)
            End If
        End Sub

#End Region

    End Class

End Module
