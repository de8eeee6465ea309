Imports BoardSharedStructures
Imports BoardAdapters
Imports BoardUtilities
Imports BoardSAMLUtils
Imports BEng.JOB_02.JLayClass
Imports BEng.JOB_00

Partial Public Module JOB_02
#Region "J.Lay"

    '''<remarks>***Related to DDV-type Layout </remarks>
    Partial Public NotInheritable Class JLayClass
#Region "Manage J Layout"

#Region "ClassArguments"



        'DDjData, 



        'TEN



#End Region

        '========================================= JOIN JBIG
        Public Sub New(ByVal _oStm As COMMON_TYPES_NET.oStmType, ByVal _oDDvBig As DDvType, ByVal _oDDvTgt As DDvType, ByVal DDE_PropagThroughRelAllow As Boolean)
            'Check *TGT.cnj=0 for this in procedure JOBdriversPerform/caller
            'is subroutine or infinte loop
            '**********SET UP HELPER-CLASSES****************

            oStm = _oStm
            oDtb = oStm.oDtb
            oLay = oStm.oLay
            EngAlg = oStm.EngAlg

            '============================Manage PerformRequest================================


            oDDvBig = _oDDvBig
            oDDvTgt = _oDDvTgt    'to be copied *AFTER* J.xtg layout

            'Restricts J layout to needs of x.TGT layout
            'JarrIdxTgt and DdrIdxDflt are relations between the current J.jTGT JARR item and J.jARR items that must filled in with default values

            '*** Set up Jtgt/DDvTgt parameters====================
            '================================================
            '  JTGT related data
            '================================================
            '  The JOBdataObj"jTgt" is fully represented by:
            '  - layout table for the T First (lower) dimensions
            '  - by a bookmark table for the K Last (upper) dimensions


            oCnjTgt = oStm.oDtb.DDj(oDDvTgt.CNJ)

            bTgt = oStm.SessionDTB.oJob.JOBtargetBlk     'target block for CALC of "4 modules.
            ' This is the block just before the target, so a JOBtargetBlk of 1 gives 0.
            bTgt0 = bTgt - 1

            nrdTgt = oDDvTgt.Dims.nrd    'Dimensions. start with deterministic
            nrjTgt = oDDvTgt.Dims.nrj    'then  stochastic or memorized values

            dmkTgt = oDDvTgt.Dims.dmk       'array with multiplicators

            '*** SET UP Jtgt/DDeTgt DDE table as selected for SUF in Forecastlayout. 
            'If Jbig contains DDE then ok. If Not jtgt has to be changed, which requires internal copies

            DDeTgt = Cloner.Clone(oDDvTgt.Dims.DDe)
            '*** SET UP Jtgt/dmkTgt array with multiplicators


            '*** SET UP Jtgt/rell.with JBig DDe
            If oDDvTgt.EngineBit = EngineBit.BAR5128 Then
                ' Only the dictionary pair matching the target engine bit is created. The other
                ' pair stays Nothing.
                BAR5128_DBL = New Dictionary(Of TypedPairFast(Of Integer, Decimal), List(Of Double()))
                BAR5128_GT1 = New Dictionary(Of TypedPairFast(Of Integer, Decimal), List(Of BAR5dataType()))
            Else
                BAR5064_DBL = New Dictionary(Of TypedPairFast(Of Integer, Double), List(Of Double()))
                BAR5064_GT1 = New Dictionary(Of TypedPairFast(Of Integer, Double), List(Of BAR5dataType()))

            End If


            '=============JointimeLag
            'Init with OPENMP is for timeLag of 0
            'Lag is only managed for non-parallel
            Dim nrSupportDDE As Short = 0            'Not FixDDE
            Dim idxDDeSupport As Short = 0

            ' Past blocks and pyear blocks with a compliant custom time entity both count, and a
            ' block that is both counts twice. Only the time entity of the last such block is kept
            ' in idxDDeSupport, and its xMin..xMax range drives TimeLag.
            For b As Short = 1 To oLay.BlockNr
                If oLay.Block(b).DDv > 0 Then
                    Dim DDv As DDvType = oDtb.DDv(oLay.Block(b).DDv)
                    Select Case oLay.Block(b).BlockFunction
                        Case ModelDataEnum.Past
                            ' DDv.time must be a valid index into oDtb.DDe for every block that
                            ' has a DDv.
                            If oStm.oDtb.DDe(DDv.time).CustomTimeEntity.Compliant Then
                                nrSupportDDE += 1
                                idxDDeSupport = DDv.time
                            End If
                    End Select

                    'substitute between dynamic/predicted
                    If oLay.Block(b).pyear Then
                        If oStm.oDtb.DDe(DDv.time).CustomTimeEntity.Compliant Then
                            nrSupportDDE += 1
                            idxDDeSupport = DDv.time
                        End If
                    End If
                End If
            Next

            If nrSupportDDE > 0 AndAlso idxDDeSupport > 0 Then
                TimeLag = New Dictionary(Of Integer, Integer)

                For I As Integer = oDtb.DDe(idxDDeSupport).xMin To oDtb.DDe(idxDDeSupport).xMax
                    TimeLag.Add(
                        I,                  'Upper Time idx 
                        GetPeriodDelta(oStm, idxDDeSupport, I, -nrSupportDDE))         'rounded to base down.
                Next
            End If
            '==============
            '============================================================
            '  JBIG related data
            '============================================================
            'DDj
            'DDeBig Stream

            'DDvBig data/parameters
            nrdBig = oDDvBig.Dims.nrd            'full matrix "J" starts with detereministic dimensions
            nrhBig = oDDvBig.Dims.nrd_H          'history and substit overlapping indicators with years 
            nrjBig = oDDvBig.Dims.nrj            'stochastic dimension in full matrix

            dmkBig = oDDvBig.Dims.dmk                  'array with multiplier factors by dimension    

            DDeBig = oDDvBig.Dims.DDe
            'DDData    

            '=====================================================
            '  SELECT DDE's "d" dimensions in Tgt/Big [Do]
            '=====================================================
            SetDDeSelA(oStm, nrdTgt, DDeTgt)        'SET TRUE FOR SELECTED DDE
            SetDDeSelA(oStm, nrdBig, DDeBig)        'PROBABLY NOT NEEDED


            '=====================================================
            'ASSOCIATE NON SELECTOR/STANDARD DDE TO FULL BACKBONE layout. DO NOT CHANGE +
            '=====================================================

            '****RELATE TARGET NON DET-SELECTING DDE (D,M,Y,S) to BIG
            '   OFF IS NEGATIVE TO SHIFT Target cursor to right. If Offs -> 1 than to left of -1 position


            ReDim TgtToBigPos(nrdTgt)          'NOTE NEGATIVE if INDEX IS POINTING TO RELATION IDXL/IDXM
            ReDim TgtToBigDDe(nrdTgt)
            ReDim TgtToBigOff(nrdTgt)
            ReDim TgtToBigIdx(nrdTgt)

            ' Target dimensions are 1-based, so slot 0 of each mapping array stays unused. A
            ' dimension that none of the three cases matches keeps Pos, DDe and Off at 0.
            For td As Int16 = 1 To nrdTgt

                Dim bFOUND As Boolean = False

                '*TP1 Check first match case: DDEtgt(td)=DDEbig(bd):  offs=-1 ***FIRST SEARCH CASE
                For bd As Int16 = 1 To nrdBig
                    'For ro=-1 move cursor at previous point (should reloop once Done)
                    If DDeTgt(td) = DDeBig(bd) Then
                        ' The first big dimension with the same entity wins. The offset -1 marks a
                        ' direct match.
                        TgtToBigPos(td) = bd
                        TgtToBigDDe(td) = DDeBig(bd)

                        TgtToBigOff(td) = -1
                        bFOUND = True
                        Exit For
                    End If
                Next                    'NEXT DDErel searched for match

                '*TP2 Check Second match case: Is DDEtgt(td)=Relation And DDEbig(bd) is an operand: offs >0  ****SECOND SEARCH CASE
                If Not bFOUND Then
                    For bd As Int16 = 1 To nrdBig        'Loop DDE on big tuple
                        For r As Int16 = 1 To oDtb.DDrNr
                            'VERIFICA
                            If oDtb.EntTbl(oDtb.DDr(r).idxl) = DDeBig(bd) AndAlso oDtb.EntTbl(oDtb.DDr(r).idxm) = DDeTgt(td) Then
                                'LEX!!!
                                TgtToBigPos(td) = bd
                                TgtToBigDDe(td) = DDeBig(bd)

                                ' Relation offsets are stored shifted down by 4. An offs of 5
                                ' gives 1, and an offs of 3 gives -1, which is the same value a
                                ' direct match gets in case 1.
                                TgtToBigOff(td) = CShort(oDtb.DDr(r).offs - 4)                    '=CROSS, offs-1 +1 = Ro-RelExprOffs
                                bFOUND = True
                                Exit For            'exit if relation found , with offset 
                            End If
                        Next            'NEXT DDE of big data to check
                        If bFOUND Then Exit For
                    Next   'NEXT Relation to tcheck if is mapped in J
                End If
                '*TP3 INVERTED RELATIONS REQUIRED "INFER IDD" to generate estimate
                If Not bFOUND Then     'such relations are part-representative for the J in INFER MODE

                    If DDE_PropagThroughRelAllow Then      'Global Enviroment Parameter. OFF to fall back behaviour
                        ' This flag is set as soon as case 3 is tried, even if no inverted
                        ' relation matches below.
                        DDE_PropagThroughRelRunning = True      'needs to run otherwise the system break when INFER

                        'Is DDEtgt(td)=Relation AND DDEbig(bd) is an operand: offs >0

                        For bd As Int16 = 1 To nrdBig        'Loop DDE on big tuple
                            For r As Int16 = 1 To oDtb.DDrNr
                                'VERIFICA
                                If oDtb.EntTbl(oDtb.DDr(r).idxm) = DDeBig(bd) AndAlso oDtb.EntTbl(oDtb.DDr(r).idxl) = DDeTgt(td) Then
                                    ' The negative sign marks an inverted relation: the target
                                    ' entity sits on idxl and the big entity on idxm. The big
                                    ' position is the absolute value, so this entry cannot be used
                                    ' as an array index as it stands.
                                    TgtToBigPos(td) = CShort(-bd)         'negative if inverted relation
                                    TgtToBigDDe(td) = DDeBig(bd)     'important this marker, for checking when building F in infer inverse matrix
                                    TgtToBigOff(td) = CShort(oDtb.DDr(r).offs - 4)                    '=CROSS, offs-1 +1 in RIC

                                    bFOUND = True
                                    Exit For
                                End If
                            Next   'NEXT DDErel searched for match

                            'inverted relation to be copied manually
                        Next            'NEXT DDE of big data to check
                    Else

                        'Check is= NOT FOUND in inverted relations= char is missing also as non-selector. Not mapped in J

                    End If
                End If
            Next  'next DDEtgt to check=

            '***********************************************************************
            '****************** Detach sets from input table ******************************
            '***********************************************************************          

            'in cds the selD and nrj is only applied to result bank. It is zero in selection
            'therefore the selD and nrj in caculation procedure as standard is only for cyc in  dimension
            'the difference there in selT/nrj but here in selS/nrs-nrvar


            '=====================================================
            'SET SPARSITY PREFIXES/INPUT 
            'BASED ON OFFSET OF OPERANDS DDE FROM MIN OF RESULT DDE 
            '=====================================================


            'CLAUSE ALLOWS to exclude non open x dimensions which are not in input FILE
            'smaller than the itesign. This is a sort of variants
            'Equal design code force non open x dimensions to nrvar=1 

            If oStm.SessionDTB.oJob.LoopOverAllSparsityMembers Then
                DDJ_AllDimsFound_Or_Forced_LetOpenSparsity = True
            Else
                Try 'check is transaction have been forced to leave open
                    DDJ_AllDimsFound_Or_Forced_LetOpenSparsity = False
                    ' Sparsity is left open only when the target has its own CNJ, different from
                    ' the big one, and every deterministic dimension of that CNJ also appears in
                    ' DDeBig. A shared CNJ keeps the flag False.
                    If oDDvTgt.CNJ > 0 AndAlso oDDvTgt.CNJ <> oDDvBig.CNJ Then
                        ' This local hides the oCnjTgt field, which keeps the value set earlier in
                        ' this constructor.
                        Dim oCnjTgt As DDjType = oStm.oDtb.DDj(oDDvTgt.CNJ)
                        DDJ_AllDimsFound_Or_Forced_LetOpenSparsity = True
                        For i1 As Short = 1 To oCnjTgt.Dims.nrd      'check file is bigger than formula
                            If Not DDeBig.Contains(oCnjTgt.Dims.DDe(i1)) Then
                                DDJ_AllDimsFound_Or_Forced_LetOpenSparsity = False
                                Exit For
                            End If
                        Next
                    End If
                Catch ex As Exception
                    DDJ_AllDimsFound_Or_Forced_LetOpenSparsity = False
                End Try
            End If
            '*********************************************************************************


            If oDDvBig.CNJ = 0 Then
                'caso Number no sparsity
                oDDeBig = oStm.oDtb.DDe(oDDvBig.Dims.DDe(1))                 'DDE index
                Dim idxDDE As Short = oDDvBig.Dims.DDe(1)        'easy reference
                ' This rounds xMax up to a whole number of pages of h_FLD_NR, using only the first
                ' dimension. With h_FLD_NR 12, xMax 24 gives 24 and xMax 25 gives 36.
                nrcnj = CInt(Math.Truncate((oStm.oDtb.DDe(idxDDE).xMax - 1) / oDDvBig.h_FLD_NR + 1) * oDDvBig.h_FLD_NR)           '*** FIRST DIM IN TIME ./1

                '*** number of partial pages: 0 based
                '*** Integer division returns integer but small or big numbers cannot be representated/fix double errors
                JarrModNr = CInt(nrcnj / oDDvBig.h_FLD_NR - 1)       'ok

                For pg As Integer = 0 To JarrModNr

                    '***********************************************************************
                    '*********************** CREATE "j" instance. "*****************************
                    '***********************************************************************
                    Dim oJ As New JarrModAlignType(oDDvBig.h_FLD_UB, nrjBig)
                    ' Sparini is the first sparse index covered by this page, pg * h_FLD_NR, so
                    ' page 2 of 12 starts at 24. It is a field rather than an argument, so it is
                    ' set before the import call for the page.
                    Sparini = pg * oDDvBig.h_FLD_NR

                    '***********************************************************************
                    '*********************** IMPORT CAL/UC VALUES "*****************************
                    '***********************************************************************

                    InstatNAlign(oJ, oDDvBig, oDDeBig)          'AS
                    '===========================================================
                    JarrModListBig.Add(oJ)      'RESERVE STRUCTURE BY BLOCK
                Next
                ' The non-sparse case is complete here. The CNJ lookup below relies on oDDvBig.CNJ
                ' being above 0.
                Exit Sub
            End If



            ' ===== LOAD BigCNJ DATA INPUT FILE
            oCnjBig = oStm.oDtb.DDj(oDDvBig.CNJ)


            If oCnjBig.ten Then
                ' These arrays are sized from oDtb.MAPSnr0, but the loop below runs to
                ' oDDvBig.BAR5TEN.MAPSnr0. That bound must not exceed oDtb.MAPSnr0, or the
                ' indexing throws.
                ReDim JarrModListBigTEN(oStm.oDtb.MAPSnr0)
                ReDim JOBjarrTEN_LNG(oStm.oDtb.MAPSnr0)

                For ten As Short = 0 To oDDvBig.BAR5TEN.MAPSnr0
                    JarrModListBigTEN(ten) = New List(Of JarrModAlignType)
                    ' An engine bit outside these four leaves JOBjarrTEN_LNG(ten) as Nothing.
                    Select Case oCnjBig.EngineBit
                        Case EngineBit.BAR5064_INT
                            JOBjarrTEN_LNG(ten) = oCnjBig.JAR5T1Ds(ten).Arr5
                        Case EngineBit.BAR5064
                            JOBjarrTEN_LNG(ten) = oCnjBig.JAR5T2Ds(ten).Arr5
                        Case EngineBit.BAR5128_DEC
                            JOBjarrTEN_LNG(ten) = oCnjBig.JAR5T3Ds(ten).Arr5
                        Case EngineBit.BAR5128_INT
                            JOBjarrTEN_LNG(ten) = oCnjBig.JAR5T4Ds(ten).Arr5
                    End Select

                    '===============MODPAGE ON J

                    nrcnj = oCnjBig.IdxMaxRounded(ten)          'support variab


                    '*** number of partial pages: 0 based
                    '*** Integer division returns integer but small or big numbers cannot be representated/fix double errors
                    JarrModNr = CInt(((oCnjBig.IdxMaxRounded(ten) + 1) / oDDvBig.h_FLD_NR) - 1)       'ok

                    For pg As Integer = 0 To JarrModNr

                        '***********************************************************************
                        '*********************** CREATE "j" instance. "*****************************
                        '***********************************************************************
                        Dim oJ As New JarrModAlignType(oDDvBig.h_FLD_UB, CShort(nrjBig - 1))
                        Sparini = pg * oDDvBig.h_FLD_NR

                        '***********************************************************************
                        '*********************** IMPORT CAL/UC VALUES "*****************************
                        '***********************************************************************

                        InstatJTENAlign(ten, oJ, oDDvBig, oCnjBig, nrjBig, dmkBig, DDeBig)          'AS
                        '===========================================================
                        JarrModListBigTEN(ten).Add(oJ)      'RESERVE STRUCTURE BY BLOCK
                    Next
                Next
                ' The TEN layout fills only JarrModListBigTEN, so JarrModListBig stays empty on
                ' this path.
                Exit Sub
            End If

            ' Only D_DBL and BAR5128 load a source array. For any other engine bit the pages below
            ' are still added, but no import call runs.
            Select Case oCnjBig.EngineBit
                Case EngineBit.D_DBL
                    JOBjarr064 = oCnjBig.JAR5064.Arr5
                Case EngineBit.BAR5128
                    JOBjarr128 = oCnjBig.JAR5128.Arr5

            End Select

            '===============MODPAGE ON J

            nrcnj = oCnjBig.IdxMaxRounded()          'support variab

            '*** number of partial pages: 0 based
            '*** Integer division returns integer but small or big numbers cannot be representated/fix double errors
            JarrModNr = CInt(((oCnjBig.IdxMaxRounded() + 1) / oDDvBig.h_FLD_NR) - 1)       'ok

            For pg As Integer = 0 To JarrModNr

                '***********************************************************************
                '*********************** CREATE "j" instance. "*****************************
                '***********************************************************************
                Dim oJ As New JarrModAlignType(oDDvBig.h_FLD_UB, nrjBig)
                Sparini = pg * oDDvBig.h_FLD_NR

                '***********************************************************************
                '*********************** IMPORT CAL/UC VALUES "*****************************
                '***********************************************************************
                Select Case oCnjBig.EngineBit
                    Case EngineBit.D_DBL
                        InstatJ064Align(oJ, oDDvBig, nrjBig, dmkBig, DDeBig)          'AS
                    Case EngineBit.BAR5128
                        InstatJ128Align(oJ, oDDvBig, nrjBig, dmkBig, DDeBig)          'AS

                End Select
                '===========================================================
                JarrModListBig.Add(oJ)      'RESERVE STRUCTURE BY BLOCK
            Next
        End Sub 'JOIN CTOR CLASS


        '========================================= JOIN JTGT
        '''<remarks>JOB.PerformRequest transaction oriented. </remarks>
        '''  NOT TO BE USED FOR REPORTING XPS, Copy, and DDLagg,.. whose JARR have variable shape
        Public Sub New(ByVal _oStm As COMMON_TYPES_NET.oStmType, ByVal _FLWmode As String, tenMode As Boolean)

            '*** First Executed by ==> JOBdriversPerform.
            '*** Second time Executed By ==> CalcProcedures... + PerformSaveJOBH in a loop (one execute per time).

            'alg below is not foreseen to be used for RicStkInstantana in stochastic list, 
            'as it is used for JTgtA of Ric style
            '=====================================================================
            'SymbolList n-sets * (L+LR/ 2(j))...    'Building S STK and alpha


            If tenMode Then
                'self with environments  
                New_JoinTEN(_oStm, _FLWmode)
            Else   'loop obs frequency
                'self with environments  
                New_JoinSTD(_oStm, _FLWmode)

            End If
        End Sub

        ''' <summary>
        ''' Builds the target pages per map index. Layout block 3 supplies the target, and pages are
        ''' made only when JoinClear is set.
        ''' </summary>
        Private Sub New_JoinTEN(ByVal _oStm As COMMON_TYPES_NET.oStmType, ByVal _FLWmode As String)

            oStm = _oStm
            oDtb = oStm.oDtb
            oLay = oStm.oLay
            EngAlg = oStm.EngAlg


            'sered for tgt fw ass e mm
            If _FLWmode = FLWmodeEnum.JOIN.ToString Then
                Try
                    'layout is L over J

                    '==================TGT
                    '============================================================
                    '  J Tgt related data
                    '============================================================
                    oDDvTgt = oStm.oDtb.DDv(oStm.oLay.Block(3).DDv)
                    oCnjTgt = oStm.oDtb.DDj(oDDvTgt.CNJ)


                    'because block is  always data, no pivot table
                    'Because bTgt is Global it is the one for target

                    bTgt = oStm.SessionDTB.oJob.JOBtargetBlk     'target block for CALC of "4 modules.
                    bTgt0 = bTgt - 1
                    nrdTgt = oDDvTgt.Dims.nrd    'Dimensions. start with deterministic
                    nrjTgt = oDDvTgt.Dims.nrj    'then  stochastic or memorized values

                    dmkTgt = oDDvTgt.Dims.dmk       'array with multiplicators
                    DDeTgt = Cloner.Clone(oDDvTgt.Dims.DDe)
                    ' Here the DDe selection is set before the JoinClear test. The standard path
                    ' sets it only inside that test.
                    SetDDeSelA(oStm, nrdTgt, DDeTgt)        'SET TRUE FOR SELECTED DDE

                    If oStm.SessionDTB.oJob.JoinClear Then

                        '*** reserve spaces for fw and rel if exist
                        ReDim JarrModListTgtTEN(oStm.oDtb.MAPSnr0)

                        ReDim JOBjarrTEN_LNG(oStm.oDtb.MAPSnr0)


                        ' The loop bound comes from oDDvTgt.BAR5TEN.MAPSnr0, while both arrays
                        ' were sized from oDtb.MAPSnr0, so the bound must not exceed that size.
                        For ten As Short = 0 To oDDvTgt.BAR5TEN.MAPSnr0
                            JarrModListTgtTEN(ten) = New List(Of JarrModType)

                            Select Case oCnjTgt.EngineBit
                                Case EngineBit.BAR5064_INT
                                    JOBjarrTEN_LNG(ten) = oCnjTgt.JAR5T1Ds(ten).Arr5
                                Case EngineBit.BAR5064
                                    JOBjarrTEN_LNG(ten) = oCnjTgt.JAR5T2Ds(ten).Arr5
                                Case EngineBit.BAR5128_DEC
                                    JOBjarrTEN_LNG(ten) = oCnjTgt.JAR5T3Ds(ten).Arr5
                                Case EngineBit.BAR5128_INT
                                    JOBjarrTEN_LNG(ten) = oCnjTgt.JAR5T4Ds(ten).Arr5
                            End Select

                            nrcnj = oCnjTgt.IdxMaxRounded(ten)          'support variab

                            '*** number of partial pages: 0 based
                            '*** Integer division returns integer but small or big numbers cannot be representated/fix double errors
                            JarrModNr = CInt(((oCnjTgt.IdxMaxRounded(ten) + 1) / oDDvTgt.h_FLD_NR) - 1)       'ok

                            For pg As Integer = 0 To JarrModNr
                                'JOB.STEP2:SET up J-bigX 
                                Dim oJ As New JarrModType(oDDvTgt.h_FLD_UB)
                                Sparini = pg * oDDvTgt.h_FLD_NR     'reset basic design only once

                                InstatJTEN(ten, oJ, oDDvTgt, oCnjTgt, nrjTgt, dmkTgt, DDeTgt)
                                JarrModListTgtTEN(ten).Add(oJ)      'RESERVE STRUCTURE BY BLOCK
                            Next
                        Next
                    End If

                Catch ex As Exception
                    ' A Nothing oDDvTgt is the only failure signal. Lists filled before the
                    ' exception keep their pages.
                    oDDvTgt = Nothing  'FAILED
                End Try
            End If
        End Sub

        '========================================= JOIN JTGT
        '''<remarks>JOB.PerformRequest transaction oriented. </remarks>
        '''  NOT TO BE USED FOR REPORTING XPS, Copy, and DDLagg,.. whose JARR have variable shape
        Private Sub New_JoinSTD(ByVal _oStm As COMMON_TYPES_NET.oStmType, ByVal _FLWmode As String)

            '*** First Executed by ==> JOBdriversPerform.
            '*** Second time Executed By ==> CalcProcedures... + PerformSaveJOBH in a loop (one execute per time).

            'alg below is not foreseen to be used for RicStkInstantana in stochastic list, 
            'as it is used for JTgtA of Ric style
            '=====================================================================
            'Indexing "s" on "n" sets depends on dim grid and cannot be implemented by generic rutine.
            'It is created on line by pivot block related method
            'BUT because transactioonal aspect it can be created once and tghen only having relation look for the correct index at runtime
            '
            'Building S STK
            'If J and S have different J structure (different nrs) this should be anticip**********

            oStm = _oStm
            oDtb = oStm.oDtb
            oLay = oStm.oLay
            EngAlg = oStm.EngAlg


            'sered for tgt fw ass e mm
            If _FLWmode = FLWmodeEnum.JOIN.ToString Then
                Try
                    'layout is L over J

                    '==================TGT
                    '============================================================
                    '  J Tgt related data
                    '============================================================
                    oDDvTgt = oStm.oDtb.DDv(oStm.oLay.Block(3).DDv)
                    If oDDvTgt.CNJ > 0 Then
                        oCnjTgt = oStm.oDtb.DDj(oDDvTgt.CNJ)
                    End If
                    oCnjTgt = oStm.oDtb.DDj(oDDvTgt.CNJ)


                    'because block is  always data, no pivot table
                    'Because bTgt is Global it is the one for target

                    bTgt = oStm.SessionDTB.oJob.JOBtargetBlk     'target block for CALC of "4 modules.
                    bTgt0 = bTgt - 1
                    nrdTgt = oDDvTgt.Dims.nrd    'Dimensions. start with deterministic
                    nrjTgt = oDDvTgt.Dims.nrj    'then  stochastic or memorized values

                    dmkTgt = oDDvTgt.Dims.dmk       'array with multiplicators
                    DDeTgt = Cloner.Clone(oDDvTgt.Dims.DDe)

                    If oStm.SessionDTB.oJob.JoinClear Then

                        SetDDeSelA(oStm, nrdTgt, DDeTgt)        'SET TRUE FOR SELECTED DDE

                        ' Without a CNJ, the pages cover the first dimension's range rounded up to
                        ' whole pages. xMax 25 with h_FLD_NR 12 gives 36 entries in pages 0 to 2.
                        If oDDvTgt.CNJ = 0 Then
                            'caso Number no sparsity
                            oDDeTgt = oStm.oDtb.DDe(oDDvTgt.Dims.DDe(1))                 'DDE index
                            Dim idxDDE As Short = oDDvTgt.Dims.DDe(1)        'easy reference
                            nrcnj = CInt(Math.Truncate((oStm.oDtb.DDe(idxDDE).xMax - 1) / oDDvTgt.h_FLD_NR + 1) * oDDvTgt.h_FLD_NR)           '*** FIRST DIM IN TIME ./1

                            '*** number of partial pages: 0 based
                            '*** Integer division returns integer but small or big numbers cannot be representated/fix double errors
                            JarrModNr = CInt(nrcnj / oDDvTgt.h_FLD_NR - 1)       'ok

                            For pg As Integer = 0 To JarrModNr

                                '***********************************************************************
                                '*********************** CREATE "j" instance. "*****************************
                                '***********************************************************************
                                Dim oJ As New JarrModType(oDDvTgt.h_FLD_UB)
                                Sparini = pg * oDDvTgt.h_FLD_NR

                                '***********************************************************************
                                '*********************** IMPORT CAL/UC VALUES "*****************************
                                '***********************************************************************

                                InstatN(oJ, oDDvTgt, oDDeTgt)          'AS

                                '===========================================================
                                JarrModListTgt.Add(oJ)      'RESERVE STRUCTURE BY BLOCK
                            Next
                        Else

                            'caso 1 sparsity
                            If oCnjTgt.EngineBit = EngineBit.BAR5128 Then
                                ' Every engine bit other than BAR5128 is read through the 64-bit
                                ' array.
                                JOBjarr128 = oCnjTgt.JAR5128.Arr5
                            Else
                                JOBjarr064 = oCnjTgt.JAR5064.Arr5
                            End If

                            ' An empty conj produces no pages. JarrModListTgt stays empty and
                            ' JarrModNr keeps any earlier value.
                            If oCnjTgt.IdxMax = 0 Then
                                nrcnj = 0    'For reporting, a dummy zero size jtgt
                            Else
                                '===============MODPAGE ON J

                                nrcnj = oCnjTgt.IdxMaxRounded()          'support variab

                                '*** number of partial pages: 0 based
                                '*** Integer division returns integer but small or big numbers cannot be representated/fix double errors
                                JarrModNr = CInt(((oCnjTgt.IdxMaxRounded() + 1) / oDDvTgt.h_FLD_NR) - 1)       'ok

                                For pg As Integer = 0 To JarrModNr

                                    '***********************************************************************
                                    '*********************** CREATE "j" instance. "*****************************
                                    '***********************************************************************
                                    Dim oJ As New JarrModType(oDDvTgt.h_FLD_UB)
                                    Sparini = pg * oDDvTgt.h_FLD_NR

                                    '***********************************************************************
                                    '*********************** IMPORT CAL/UC VALUES "*****************************
                                    '***********************************************************************
                                    If oCnjTgt.EngineBit = EngineBit.BAR5128 Then
                                        InstatJ128(oJ, oDDvTgt, nrjTgt, dmkTgt, DDeTgt)          'AS
                                    Else
                                        InstatJ064(oJ, oDDvTgt, nrjTgt, dmkTgt, DDeTgt)          'AS
                                    End If

                                    '===========================================================
                                    JarrModListTgt.Add(oJ)      'RESERVE STRUCTURE BY BLOCK
                                Next
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' A Nothing oDDvTgt marks failure, and pages already added to JarrModListTgt
                    ' stay in place.
                    oDDvTgt = Nothing  'FAILED
                End Try
            End If
        End Sub

#End Region

    End Class
#End Region

End Module
