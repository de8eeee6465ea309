' Moves TEN values between the job-level buffers (the BERs pages, BAR5TEN and JobVrow) and the
' working state of a tenRGA instance, one map (iMap0) at a time. NBuf_JOB_TEN_BER_to_BERs spreads
' a block's BER rows over the BERs columns that belong to that block. NBuf_JWR_TEN picks the same
' column range again, prepares the jarr map, and sends each field group flagged -1 to NBuf_JwrDo,
' which fills the first BAR5TEN row for a pattern key and pointer from BERs rows found through
' jarrTENi or JobVrow. NBuf_LAY_TEN walks every stored pattern of the map, refreshes the
' LPdyn.JarrMod flags, loads the groups flagged -1 through the NBuffer_1 routines and stores
' changed pages back. The methods share LP, LPdyn (JarrMod, Sparini, DHpar), oDDv and iMap0, and
' JarrMod has to be built (JarrGet_AJ, JarrSet_AJTEN or JOBjarrRetrieve) before any loop reads it.
Partial Public Module Lay_Rga5ten   'RGA 

#Region "non RGA2"
    Partial Public Class tenRGA
        '************************************************************************************************
        '*  Istanza del modulo RigaTEN
        '************************************************************************************************
        '
        '
        '
        '
        '
        '
        '
        '
        '
        '
        '


        ''' <summary>
        ''' Copies the block's BER rows into the job's BERs page for the current map. With JobAcrDDe
        ''' 0 only column 0 is copied, to column blk - 1. Otherwise columns 0 to iCend go to an
        ''' offset of (blk - 1) times (iCend + 1). For example, Bini 2, Bend 7 and blk 3 give iCend
        ''' 3, so columns 0 to 3 land at 8 to 11.
        ''' </summary>
        Private Sub NBuf_JOB_TEN_BER_to_BERs()
            '******************************************************************
            '       trasferisce nel ciclo per la FLD_NR 
            ' i valori letti da driver in BERs 
            '******************************************************************
            Dim iCini As Integer
            Dim iCend As Integer
            Dim BpadCini As Integer
            ' The BERs column offset depends on the job mode: JobAcrDDe 0 gives each block one
            ' column, and any other value gives each block a run of columns as wide as its inner
            ' span.
            If oStm.SessionDTB.oJob.JobAcrDDe = 0 Then ' solo la prima banda
                iCini = 0
                iCend = 0
                BpadCini = (LP.blk - 1)
            Else ' tutto lo spettro di ascisse
                iCini = 0
                ' The inner span has Bend - Bini - 1 columns, so the last index is one less than
                ' that. Bini 2 and Bend 7 give 4 columns, indices 0 to 3. Block runs only tile
                ' without gaps or overlap when every block has the same span, because the offset
                ' multiplies the current block's width by blk - 1.
                iCend = oStm.oLay.Block(LP.blk).Bend - oStm.oLay.Block(LP.blk).Bini - 2
                BpadCini = (LP.blk - 1) * (iCend + 1)
            End If

            ' Rows run from 0 through SL.ValuesRN inclusive and keep their index. Both Me.BER and
            ' the BERs page therefore need at least ValuesRN + 1 rows, and the page needs enough
            ' columns for the highest block's offset.
            For r As Integer = 0 To SL.ValuesRN
                For iC As Integer = iCini To iCend
                    oStm.SessionDTB.oJob.BERs(iMap0)(r, iC + BpadCini) = Me.BER(r, iC)
                Next
            Next

        End Sub
        ''' <summary>
        ''' Builds the jarr map for this instance's DDv and, for each target column, sends the field
        ''' groups that JarrMod flags -1 to NBuf_JwrDo, which copies BERs values into BAR5TEN.
        ''' NBuf_JwrDo is called only in the ROWmode 1 or 2 branch with TraslaBlk 0. EngineBit 10
        ''' stops after the loads, the record count and mNRD.
        ''' </summary>
        Private Sub NBuf_JWR_TEN()
            '******************************************************************
            '       ESTRAE i dati dal DB relativi a questa BandaSigma
            ' per riga sigma e colonna ascisse
            '*******************************************************************
            Dim SparCur As Integer
            Dim colI As Integer
            Dim BandaI As Integer
            Dim RowI As Integer
            Dim enj As Short
            ' DDvOffset is never assigned, so it keeps the default 0 and SparCur below is just
            ' Sparini - 1.
            Dim DDvOffset As Short
            Dim PXEXmfS(,) As Decimal
            Dim OLDval As Decimal
            Dim FLDrec As Decimal
            Dim achr As Char
            Dim SQLstring As String
            Dim rstSource As Integer
            Dim wtyp As Integer
            Dim curtyp As Short
            Dim cptrP As Integer

            Dim rsti As DataSet
            ' Box stays 0 except in the non-summarizing JobAcrDDe > 0 branch, which sets it to the
            ' target block's Bini. NBuf_JwrDo adds it to the column count to pick the ValuesCOL
            ' entry.
            Dim Box As Integer
            Dim BLKi As Short
            Dim rR As Short
            Dim jmin, jmax As Integer
            Dim oldConJ As Boolean

            Dim newBand As Boolean
            Dim NewSign As Boolean
            Dim newRow As Boolean
            Dim startIstogSpar As Integer
            Dim RowIstogMins As Integer
            Dim FirstDatoIn As Boolean
            Dim SumToDtb As Boolean
            Dim Fnew As Decimal


            Dim ps As Boolean
            Dim ecti As Collection
            Dim tmpString As String
            Dim DH() As Decimal '= Tpar
            Dim ijk As Short
            Dim kk As Integer
            Dim Fld_Box As Decimal
            Dim Fld_BLK As Decimal
            '
            Dim dataTable As String
            Dim deb As Short


            ' DH is filled 1-based: slot 0 stays 0 and slots 1 to nrd take the dimension values
            ' dmk.
            ReDim DH(oDDv.Dims.nrd)
            For ijk = 1 To [oDDv].Dims.nrd
                DH(ijk) = Me.oDDv.Dims.dmk(ijk)
            Next
            Dim ixt As UInteger = oDDv.iDDv
            oDDv.BAR5Load(oStm, False)

            ' GetNrRec is called after BAR5Load, for this map and this block's variance mode. Its
            ' result is not checked here, unlike in NBuf_LAY_TEN, where a count of 0 ends the
            ' call.
            oDDv.GetNrRec(Me.iMap0, oStm.oLay.Block(Me.wBlk).VarianceMode)

            curtyp = oDDv.typ
            'dichiarato per SubDimensione
            Me.LP.mNRD = oDDv.Dims.nrd

            ' When summarizing, block 1 is always used. JobAcrDDe 0 fixes the column at 2.
            ' Otherwise the block's inner positions Bini + 1 to Bend - 1 are used, so Bini 2 and
            ' Bend 7 give columns 3 to 6.
            If oStm.SessionDTB.oJob.JOBsummarizing Then
                RowI = 2
                BLKi = 1
                If oStm.SessionDTB.oJob.JobAcrDDe = 0 Then
                    'posizione corrente
                    jmin = 2
                    jmax = 2
                Else 'tutte le posizioni
                    jmin = oStm.oLay.Block(BLKi).Bini + 1
                    jmax = oStm.oLay.Block(BLKi).Bend - 1
                End If
            Else 'prendo solo il mio blocco
                BLKi = oStm.SessionDTB.oJob.JOBtargetBlk
                If oStm.SessionDTB.oJob.JobAcrDDe = 0 Then
                    ' This is the same column NBuf_JOB_TEN_BER_to_BERs writes for JobAcrDDe 0 (blk
                    ' - 1), so the value stored there is the one read back.
                    jmin = BLKi - 1
                    jmax = BLKi - 1
                Else 'tutte le posizioni
                    ' The width is taken from block 1 for every target block. Bini 2 and Bend 7
                    ' give BAend1 4, so target block 3 gets jmin 8 and jmax 11, the same columns
                    ' NBuf_JOB_TEN_BER_to_BERs fills for block 3 when that block is as wide as
                    ' block 1.
                    Dim BAend1 As Integer = oStm.oLay.Block(1).Bend - oStm.oLay.Block(1).Bini - 1
                    jmin = (BLKi - 1) * BAend1
                    jmax = jmin + BAend1 - 1
                    Box = oStm.oLay.Block(BLKi).Bini
                End If

            End If
            ' DHpar is cleared before the jarr map is set up.
            LPdyn.DHpar = 0
            Dim enabledBit As BoardSharedStructures.EngineBit = oDDv.EngineBit ' serve per gestire puntamenti ad algoritmi diversi 
            ' EngineBit 10 does no per-field work here. Any other value sets mNRJ to EngineBit -
            ' 10, so 12 gives 2.
            If enabledBit = 10 Then
            Else
                Dim cnjRef = oDDv.CNJ

                Me.LP.mNRJ = CInt(enabledBit) - CInt(10)

                ' attenzione che qui non sta mica leggendo DH 
                '
                If Me.LP.ROWmode(Me.LP.blk) = 1 Or Me.LP.ROWmode(Me.LP.blk) = 2 Then
                    JOBjarrRetrieve(oDDv.CNJ)
                Else
                    JarrGet_AJ(enabledBit)
                End If
                '
                'qui va processato direttamente lo spettro degli ordinate
                If oStm.SessionDTB.oJob.JobAcrDDe > 0 And (oStm.oLay.WintOn = 2 Or oStm.oLay.RuleOn = 2) Then 'targetted
                    Dim Instato As Boolean = oStm.SessionDTB.oEnt(oStm.SessionDTB.oJob.JobAcrDDe).Instat
                    Dim DDeCur = oStm.oDtb.DDe(oStm.SessionDTB.oJob.JobAcrDDe)
                End If
                ' jmin and jmax are inclusive, so a single-column job runs the loop once.
                For colI = jmin To jmax
                    'indici per il ciclo 
                    If oStm.oLay.TraslaBlk = 0 Then
                        If LP.ROWmode(LP.blk) = 1 Or LP.ROWmode(LP.blk) = 2 Then
                            ' NewSign True arrives in NBuf_JwrDo as ROWSready, which makes it look
                            ' up the BERs row through jarrTENi rather than JobVrow.
                            NewSign = True
                            For wtyp = 0 To Me.LPdyn.JarrModNr - 1
                                Me.LPdyn.Sparini = wtyp * Me.oDDv.h_FLD_NR
                                ' Sparini \ h_FLD_NR gives wtyp back, so this reads JarrMod(wtyp +
                                ' 1), which counts the groups from 1. NBuf_LAY_TEN reads
                                ' JarrMod(sparP) with no offset.
                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR + 1) = -1 Then
                                    ' SparCur points one slot before the group's first slot
                                    ' because NBuf_JwrDo increments it before each read. For
                                    ' example, wtyp 2 and h_FLD_NR 5 give SparCur 9, and slots 10
                                    ' to 14 are read.
                                    SparCur = Me.LPdyn.Sparini - 1 + DDvOffset
                                    ' The arguments map by position: curtyp goes to wtyp, the
                                    ' group index wtyp becomes the BAR5TEN pointer key cptrP, colI
                                    ' becomes BERsCol, Box becomes wColIni, and colI - jmin + 1
                                    ' becomes wColCount, so the first column of the range passes
                                    ' 1.
                                    NBuf_JwrDo(oStm, SparCur, curtyp, wtyp, colI, Box, colI - jmin + 1, NewSign)
                                End If
                            Next
                        Else
                            NewSign = False
                            For wtyp = 0 To Me.LPdyn.JarrModNr - 1
                                Me.LPdyn.Sparini = wtyp * Me.LP.h_FLD_NR
                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.LP.h_FLD_NR + 1) > -2 Then
                                    Dim ecwty As Integer = LPdyn.JarrMod(LPdyn.Sparini \ Me.LP.h_FLD_NR + 1)
                                    If LPdyn.JarrMod(LPdyn.Sparini \ Me.LP.h_FLD_NR + 1) = -1 Then
                                        SparCur = Me.LPdyn.Sparini - 1 + DDvOffset
                                    End If
                                End If
                            Next
                        End If
                    Else
                        Dim parToLoad As Integer = System.Math.Abs(oStm.oLay.TraslaBlk) Mod 100
                        If oStm.oLay.TraslaBlk <= 100 Then
                            parToLoad = oStm.oLay.TraslaBlk
                        End If
                        If LP.ROWmode(LP.blk) = 1 Or LP.ROWmode(LP.blk) = 2 Then
                            NewSign = True
                            For wtyp = 0 To Me.LPdyn.JarrModNr - 1
                                Me.LPdyn.Sparini = wtyp * Me.LP.h_FLD_NR
                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.LP.h_FLD_NR + 1) = -1 Then
                                    SparCur = Me.LPdyn.Sparini - 1 + DDvOffset
                                End If
                            Next
                        Else
                            NewSign = False
                            For wtyp = 0 To Me.LPdyn.JarrModNr - 1
                                Me.LPdyn.Sparini = wtyp * Me.LP.h_FLD_NR
                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.LP.h_FLD_NR + 1) > -2 Then
                                    Dim ecwty As Integer = LPdyn.JarrMod(LPdyn.Sparini \ Me.LP.h_FLD_NR + 1)
                                    If LPdyn.JarrMod(LPdyn.Sparini \ Me.LP.h_FLD_NR) = -1 Then
                                        SparCur = Me.LPdyn.Sparini - 1 + DDvOffset
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If

        End Sub
        '
        '   !!!!!!!!!!   codice ridondante con NBuf_JWR !!!!
        Private Sub NBuf_JwrDo( _
            ByVal oStm As COMMON_TYPES_NET.oStmType, _
           ByVal SparCur As Integer, _
           ByRef wtyp As Short, _
           ByRef cptrP As Integer, _
           ByRef BERsCol As Integer, _
           ByVal wColIni As Integer, _
           ByVal wColCount As Integer, _
           ByRef ROWSready As Boolean)
            '***********************************************
            '   interpreta il VarValues come previsto 
            '*****************************************
            Dim laypro As TYPES_Layout.LayPropsType = oStm.oLay.LayProps
            Dim wBloDI As Short
            Dim VRowI As ULong
            Dim vali As UInteger ' indice valore per uscita 
            Dim jcol As Short
            Dim jvar As Short
            Dim Box As Integer
            Dim sRiga As String
            Dim WnewOld As Boolean
            Dim WModDisp As Short
            Dim ps As Boolean
            Dim tmpk As String

            ' arr3x is a scratch pattern of nrd_H entries. It is filled only when one pattern
            ' position varies by column.
            Dim arr3x(oDDv.Dims.nrd_H - 1) As UInteger
            Dim arr2() As UInteger
            Dim arrIdx As Integer
            Dim BAR5TENtmp As Dictionary(Of UInteger(), Dictionary(Of Integer, Double()))
            ' determina il pattern attuale dell'argomento E sul select 
            Dim arr3() As UInteger

            ' JOBpatternAcrDDePos0 = -1 means no pattern position varies, so the instance's own
            ' arr3 array becomes the key. Otherwise Me.arr3 is copied and position
            ' JOBpatternAcrDDePos0 is overwritten with the eidx of ValuesCOL(wColIni + wColCount).
            ' For example, Box 0 and wColCount 3 read ValuesCOL(3). An eidx of 0 ends the call
            ' before anything is created or written.
            If oStm.SessionDTB.oJob.JOBpatternAcrDDePos0 = -1 Then
                arr3 = Me.arr3
            Else
                ' The copy leaves Me.arr3 unchanged for the later columns, each of which
                ' overwrites the same position with its own eidx.
                Array.Copy(Me.arr3, arr3x, oDDv.Dims.nrd_H)
                Dim ccum As Integer = oStm.oLay.ValuesCOL(wColIni + wColCount).eidx
                If ccum = 0 Then
                    Exit Sub
                Else
                    arr3x(oStm.SessionDTB.oJob.JOBpatternAcrDDePos0) = ccum
                    arr3 = arr3x
                End If
            End If


            ' The three levels are created on demand: the pattern key, then pointer cptrP, then a
            ' first row of h_FLD_NR zeros. After this the (0) lookup below always finds a row, and
            ' only that first row is filled here.
            If Not oStm.SessionDTB.oJob.BAR5TEN(iMap0).ContainsKey(arr3) Then
                oStm.SessionDTB.oJob.BAR5TEN(iMap0).Add(arr3, New Dictionary(Of Integer, List(Of Double())))
            End If

            If Not oStm.SessionDTB.oJob.BAR5TEN(iMap0)(arr3).ContainsKey(cptrP) Then
                oStm.SessionDTB.oJob.BAR5TEN(iMap0)(arr3).Add(cptrP, New List(Of Double()))
            End If

            If oStm.SessionDTB.oJob.BAR5TEN(iMap0)(arr3)(cptrP).Count = 0 Then
                Dim st(laypro.h_FLD_NR - 1) As Double
                oStm.SessionDTB.oJob.BAR5TEN(iMap0)(arr3)(cptrP).Add(st)
            End If

            ' Arrays are reference types, so BAR5TENnew is the stored row itself. The writes below
            ' land directly in BAR5TEN with no store-back step, and BERpage likewise reads the
            ' job's live page.
            Dim BAR5TENnew As Double() = oStm.SessionDTB.oJob.BAR5TEN(iMap0)(arr3)(cptrP)(0)
            Dim BERpage As Double(,) = oStm.SessionDTB.oJob.BERs(iMap0)

            ' The two branches differ only in where the BERs row comes from. ROWSready True
            ' decodes it from the jarrTENi slot value, and False reads JobVrow at the same slot
            ' index.
            If ROWSready Then
                For jrow As Short = 0 To laypro.h_FLD_NR - 1   ' caricamento solo su righe lette
                    SparCur = SparCur + 1
                    ' jarrTENi is chunked: slot s sits in chunk s \ K_JARR at offset s Mod K_JARR.
                    ' A slot holding ULong.MaxValue counts as empty and is skipped, and the target
                    ' entry keeps its previous value, which is 0 for a newly created row.
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        ' The BERs row is the slot value divided by 100000 with the remainder
                        ' dropped, so 3200007 gives row 32. A result of 0 is skipped, which means
                        ' BERs row 0 is never copied from.
                        VRowI = jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) \ 100000
                        If VRowI > 0 Then
                            BAR5TENnew(jrow) = BERpage(VRowI, BERsCol)
                        End If
                    End If
                Next
            Else ' from JobVrow
                For jrow As Short = 0 To laypro.h_FLD_NR - 1   ' caricamento solo su righe lette
                    SparCur = SparCur + 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        ' A row is only taken from JobVrow when jarrTENi still holds a non-empty
                        ' entry for the same slot. JobVrow is indexed by the absolute slot number,
                        ' not by chunk.
                        VRowI = oStm.SessionDTB.oJob.JobVrow(SparCur)
                        If VRowI > 0 Then
                            BAR5TENnew(jrow) = BERpage(VRowI, BERsCol)
                        End If
                    End If
                Next

            End If

        End Sub


        ''' <summary>
        ''' Walks every stored pattern of the current map and block variance mode, keeps those
        ''' InstatH accepts, and loads their values. EngineBit 10 loads whole pages through
        ''' NBuffer_1aROquick_J00. EngineBit 11 to 14 refresh JarrMod per pointer, pass the entries
        ''' flagged -1 to NBuffer_1_J03, and store changed pages back.
        ''' </summary>
        Private Sub NBuf_LAY_TEN()
            '******************************************************************
            '       CARICA UNA RIGA PAGINA come previsto in JarrN
            '

            Dim olAccrTop As Long
            Dim sparP As Integer
            Dim ColI As Short
            Dim SparCur As Integer



            Dim readByMode As Boolean ' indica lettura secondo  ?????
            Dim wtyp As Short = oDDv.typ
            Dim Hit As Boolean
            Dim nCols As Integer

            Dim recMin As ULong
            Dim recSwitch As ULong
            Dim ColIrec As ULong
            Dim ColAval As Boolean
            Dim retval As Double
            Dim retVALi As Integer
            Dim nullo As Boolean
            Dim OLDval As Decimal
            Dim Old1stPos As Short
            Dim newSigma, newRow As String
            Dim OLDsgValues As UInteger
            Dim OldHotMask As Boolean
            Dim OVVmodY As UInteger
            Dim erro As Boolean
            Dim colData, lckEnabled As Boolean
            Dim SQLstring As String
            Dim vaccr As Z_Test.BAR5TENpageTypeS
            Dim nP As Short


            Dim spar As Integer

            Dim Deb As Short
            ' SubStrada 1 forces StradaJ to 1, so the jarr map comes from JarrGet_AJ. The method
            ' then leaves through NBuffer_3 before StradaH is read.
            If LP.SubStrada = 1 Then
                LP.StradaJ = 1
                LP.StradaH = 1
            End If

            Dim newBand As Boolean
            Dim NewSign As Boolean
            Dim endprocess As Boolean
            Dim narri As Boolean
            Dim Empty As Boolean
            Dim FirstDatoIn As Boolean
            Dim SumToDtb As Boolean

            Dim ok As Boolean
            Dim ps As Boolean
            Dim ecti As Collection
            Dim tmpString As String
            Dim DH() As Decimal '= Tpar
            Dim varBlock As String
            Dim bbl As Short
            Dim bsgb As Short
            Dim idid As String
            Dim jjj As Integer
            Dim hhh As Integer
            Dim nowone As Boolean
            Dim MGDdtbRow As String
            Dim vir As Boolean
            Dim readStrada As Boolean
            Dim cptrP As Integer

            Dim extendUPmove As Boolean
            Dim savingmode As Boolean
            Dim variatoListaBias As Boolean
            Dim dctVarRes As Double
            Dim arr3() As UInteger
            Dim BAR5TENval As Z_Test.BAR5TENpageTypeS

            'processa solo i campi che ha in immediata disponibilita     
            'vir se vuole o non vuole leggerli
            vir = oStm.oLay.EntrySaving And Me.SL.DirtyValues And Me.LayBlk.AllowEntry And Me.LayBlk.UseIt = 2 And Not Me.LayBlk.EntryFis
            ' OrElse binds more loosely than AndAlso, so UseIt 4 on a block that is not EntryFis
            ' is enough on its own. The next two lines still require ver 1 and LayBlk.DirtyValues
            ' in every case.
            vir = vir OrElse Me.LayBlk.UseIt = 4 AndAlso Not Me.LayBlk.EntryFis
            vir = vir And oDDv.ver = 1

            ' e se vuole solo quelli che sono stati modificati
            vir = vir And Me.LayBlk.DirtyValues

            'variazione lista Bias

            variatoListaBias = vir AndAlso oDDv.tenVarianceList.Count > 0 AndAlso oStm.oLay.Block(wBlk).VarianceMode = BoardSharedStructures.VarianceModeEnum.Bias
            ' A map with no records for this variance mode ends the call before any jarr or
            ' JarrMod work.
            If oDDv.GetNrRec(Me.iMap0, oStm.oLay.Block(Me.wBlk).VarianceMode) = 0 Then
                Exit Sub
            End If
            LP.mNRD = oDDv.Dims.nrd
            LPdyn.DHpar = 0
            Dim enabledBit As BoardSharedStructures.EngineBit = oDDv.EngineBit
            Me.LP.mNRJ = CInt(enabledBit) - CInt(10) ' numero run per EngineBit  
            '
            '  !!!! ricordare che JwrDo crea riga BAR5 a cura di JarrMod se non c'é 

            LPdyn.DHcnj = 0

            ' Conj mode (EngineBit 10) leaves JarrMod as it is. Every other EngineBit must build
            ' the map first, and a False result from either builder ends the call.
            If enabledBit = 10 Then 'conj mode
            Else

                If LP.StradaJ = 2 Then
                    If Not JarrSet_AJTEN(enabledBit, oDDv.Dims) Then
                        Exit Sub
                    End If
                Else
                    If Not JarrGet_AJ(enabledBit) Then
                        Exit Sub
                    End If
                End If
            End If


            ' In this path, every JarrMod entry from 0 to UBound is reset to the InstatJ result,
            ' with Sparini updated alongside each entry. NBuffer_3 then runs with ColI still 0 and
            ' the method returns, so the pattern walk below is not reached.
            If LP.SubStrada = 1 Then
                If enabledBit <> 10 Then
                    For sparP = 0 To UBound(LPdyn.JarrMod)
                        Me.LPdyn.Sparini = sparP * Me.oDDv.h_FLD_NR
                        LPdyn.JarrMod(sparP) = InstatJ(oDDv.Dims)
                    Next
                End If

                NBuffer_3(ColI, wtyp, vir)
                Exit Sub  'andrebbe sulla singola riga CNJ 
            End If

            If LP.StradaH = 1 Then

                Dim kt As Integer

                ' kt starts at -1 and advances for every key, including those InstatH rejects. It
                ' is therefore the key's position in loopList, and the first key gets 0.
                kt = -1
                Dim loopList As New List(Of UInteger())
                ' The loop runs over a copied list of keys, so changes made inside the loop to the
                ' tenDICS_ASK dictionary cannot invalidate the enumeration.
                loopList.AddRange(oDDv.BAR5TEN.tenDICS_ASK(iMap0, oStm.oLay.Block(Me.wBlk).VarianceMode).Keys)
                For Each item As UInteger() In loopList

                    kt = kt + 1
                    ' esamina Instat
                    If Me.InstatH(oDDv.Dims, item) Then

                        ' ec is the page index stored for this pattern key. It selects the page in
                        ' the tenVals lists or in PageGet, and PageSet writes back to the same
                        ' index.
                        Dim ec As UInteger = oDDv.BAR5TEN.tenDICS_ASK(iMap0, oStm.oLay.Block(Me.wBlk).VarianceMode)(item)

                        ' With EngineBit 10 the whole page is passed to NBuffer_1aROquick_J00,
                        ' from the store for the DDv typ. typ 2 and 4 share the double store, the
                        ' Count > ec test skips a page that does not exist, and any typ not listed
                        ' loads nothing.
                        Select Case oDDv.EngineBit
                            Case 10
                                Select Case oDDv.typ
                                    Case 1
                                        If oDDv.BAR5TEN.tenVals_S(iMap0).Count > ec Then
                                            Me.NBuffer_1aROquick_J00(oDDv.BAR5TEN.tenVals_S(iMap0)(ec))
                                        End If
                                    Case 2, 4
                                        If oDDv.BAR5TEN.tenVals_D(iMap0).Count > ec Then
                                            Me.NBuffer_1aROquick_J00(oDDv.BAR5TEN.tenVals_D(iMap0)(ec))
                                        End If
                                    Case 3
                                        If oDDv.BAR5TEN.tenVals_I(iMap0).Count > ec Then
                                            Me.NBuffer_1aROquick_J00(oDDv.BAR5TEN.tenVals_I(iMap0)(ec))
                                        End If
                                    Case 5
                                        If oDDv.BAR5TEN.tenHBMP_T1(iMap0).Count > ec Then
                                            Me.NBuffer_1aROquick_J00(oDDv.BAR5TEN.tenVals_T1(iMap0)(ec))
                                        End If
                                    Case 7
                                        If oDDv.BAR5TEN.tenVals_G(iMap0).Count > ec Then
                                            Me.NBuffer_1aROquick_J00(oDDv.BAR5TEN.tenVals_G(iMap0)(ec))
                                        End If
                                End Select
                            ' For EngineBit 11, JarrMod is refreshed with InstatJ_T1D. The 12 to
                            ' 14 branch below repeats this logic with InstatJ.
                            Case 11
                                Select Case oDDv.typ

                                    Case 1
#Region "oDDv.typ=1"
                                        BAR5TENval = oDDv.BAR5TEN.PageGet_S(iMap0, ec, oStm.oLay.Block(Me.wBlk).VarianceMode)
                                        '
                                        ' se ci sono nuovi Bias presenti nella entry
                                        If variatoListaBias Then
                                            ' vaccr is taken from the page as it was fetched,
                                            ' before the loop hands the page's cptr entries to
                                            ' NBuffer_1_J03. PageSet_S_VAR then gets both vaccr
                                            ' and the processed page.
                                            vaccr = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_S(BAR5TENval)
                                        End If

                                        'dopo aver recuperato la mappa la processa 
                                        endprocess = False
                                        'qui forza ogni volta l'adeguamento del BAR5

                                        For Each sparP In BAR5TENval.cptr.Keys
                                            ' sparP is a pointer key of the page, and Sparini \
                                            ' h_FLD_NR gives sparP back, so JarrMod is indexed
                                            ' 0-based by pointer. Entries of -2 or lower are
                                            ' skipped, and entries of 0 or more are recomputed.
                                            ' Entries that are -1 at that point, including ones
                                            ' that were just recomputed to -1, are loaded in the
                                            ' same pass.
                                            Me.LPdyn.Sparini = sparP * Me.oDDv.h_FLD_NR
                                            If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) > -2 Then
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) >= 0 Then
                                                    LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = InstatJ_T1D(Me.oDDv.Dims)
                                                End If
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = -1 Then
                                                    ' ColI is never assigned, so SparCur is sparP *
                                                    ' h_FLD_NR - 1. For example, sparP 3 and h_FLD_NR 4
                                                    ' give 11, one slot before the group's first slot.
                                                    SparCur = Me.LPdyn.Sparini - 1 + ColI
                                                    ' endprocess is reset to False before the loop and
                                                    ' passed in with vir, the pattern position kt, the
                                                    ' key and the pointer. When it comes back True, the
                                                    ' page is written back.
                                                    NBuffer_1_J03(BAR5TENval.cptr(sparP), SparCur, vir, kt, endprocess, item, sparP)
                                                End If
                                            End If
                                        Next sparP

                                        ' For a page kept in RAM, only a changed Bias list is
                                        ' written through PageSet_S_VAR, and BookingNeeded is
                                        ' raised. Otherwise the whole page is stored again at
                                        ' index ec. If endprocess stays False, nothing is written.
                                        If endprocess Then   'cambio o inserimento di qualche valore
                                            If oDDv.InRAMok Then
                                                If variatoListaBias Then
                                                    oDDv.BAR5TEN.PageSet_S_VAR(iMap0, vaccr, BAR5TENval, item)
                                                End If
                                                oDDv.BookingNeeded = True
                                            Else
                                                oDDv.BAR5TEN.PageSet_S(iMap0, ec, BAR5TENval, True)
                                                ' esce con update DB che ha ACCENTRO 
                                            End If
                                        End If
#End Region
                                    Case 2, 4
                                        ' esce in lampo 
                                        ' incuba nella pagina e setta predisposition 
                                        Dim BAR5TENval_D As Z_Test.BAR5TENpageTypeD
                                        Dim vaccr_D As Z_Test.BAR5TENpageTypeD
                                        ' This is the same sequence as typ 1, on the double page
                                        ' type shared by typ 2 and 4, with PageGet_D,
                                        ' VarGetClone_hbmp_D and PageSet_D or PageSet_D_VAR.
                                        BAR5TENval_D = oDDv.BAR5TEN.PageGet_D(iMap0, ec, oStm.oLay.Block(Me.wBlk).VarianceMode)
                                        'processa la mappa 
                                        If variatoListaBias Then
                                            vaccr_D = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_D(BAR5TENval_D)
                                        End If
                                        endprocess = False


                                        For Each sparP In BAR5TENval_D.cptr.Keys
                                            Me.LPdyn.Sparini = sparP * Me.oDDv.h_FLD_NR
                                            If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) > -2 Then
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) >= 0 Then
                                                    LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = InstatJ_T1D(Me.oDDv.Dims)
                                                End If
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = -1 Then
                                                    SparCur = Me.LPdyn.Sparini - 1 + ColI
                                                    NBuffer_1_J03(BAR5TENval_D.cptr(sparP), SparCur, vir, kt, endprocess, item, sparP)
                                                End If
                                            End If
                                        Next

                                        If endprocess Then   'cambio o inserimento di qualche valore

                                            If oDDv.InRAMok Then
                                                If variatoListaBias Then
                                                    oDDv.BAR5TEN.PageSet_D_VAR(iMap0, vaccr_D, BAR5TENval_D, item)
                                                End If
                                                oDDv.BookingNeeded = True
                                            Else
                                                oDDv.BAR5TEN.PageSet_D(iMap0, ec, BAR5TENval_D, True)
                                            End If
                                        End If

                                    Case 3
                                        ' esce in lampo 
                                        ' incuba nella pagina e setta predisposition 
                                        Dim BAR5TENval_I As Z_Test.BAR5TENpageTypeI = oDDv.BAR5TEN.PageGet_I(iMap0, ec)
                                        endprocess = False
                                        For Each sparP In BAR5TENval_I.cptr.Keys
                                            Me.LPdyn.Sparini = sparP * Me.oDDv.h_FLD_NR
                                            If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) > -2 Then
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) >= 0 Then
                                                    LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = InstatJ_T1D(Me.oDDv.Dims)
                                                End If
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = -1 Then
                                                    SparCur = Me.LPdyn.Sparini - 1 + ColI
                                                    'qui siamo in nBuffer totally managed
                                                    NBuffer_1_J03(BAR5TENval_I.cptr(sparP), SparCur, vir, kt, endprocess, item, sparP)
                                                End If
                                            End If
                                        Next

                                        If endprocess Then   'cambio o inserimento di qualche valore
                                            If oDDv.InRAMok Then

                                                oDDv.BookingNeeded = True

                                            Else
                                                oDDv.BAR5TEN.PageSet_I(iMap0, ec, BAR5TENval_I, True)
                                            End If
                                        End If
                                    Case 5
                                        ' esce in lampo 
                                        ' incuba nella pagina e setta predisposition 
                                        Dim BAR5TENval_T1 As Z_Test.BAR5TENpageTypeT1 = oDDv.BAR5TEN.PageGet_T1(iMap0, ec)
                                        For Each sparP In BAR5TENval_T1.cptr.Keys
                                            Me.LPdyn.Sparini = sparP * Me.oDDv.h_FLD_NR
                                            If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) > -2 Then
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) >= 0 Then
                                                    LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = InstatJ_T1D(Me.oDDv.Dims)
                                                End If
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = -1 Then
                                                    SparCur = Me.LPdyn.Sparini - 1 + ColI
                                                    NBuffer_1_J03(BAR5TENval_T1.cptr(sparP), SparCur)
                                                End If
                                            End If
                                        Next
                                    Case 7
                                        ' esce in lampo 
                                        ' incuba nella pagina e setta predisposition 
                                        Dim BAR5TENval_G As Z_Test.BAR5TENpageTypeG = oDDv.BAR5TEN.PageGet_G(iMap0, ec)
                                        For Each sparP In BAR5TENval_G.cptr.Keys
                                            Me.LPdyn.Sparini = sparP * Me.oDDv.h_FLD_NR
                                            If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) > -2 Then
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) >= 0 Then
                                                    LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = InstatJ_T1D(Me.oDDv.Dims)
                                                End If
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = -1 Then
                                                    SparCur = Me.LPdyn.Sparini - 1 + ColI

                                                    NBuffer_1_J03(BAR5TENval_G.cptr(sparP), SparCur)
                                                End If
                                            End If
                                        Next
                                End Select
                            ' This branch matches the EngineBit 11 branch line for line, except
                            ' that JarrMod entries of 0 or more are recomputed with InstatJ
                            ' instead of InstatJ_T1D.
                            Case 12, 13, 14
                                Select Case oDDv.typ
                                    Case 1
#Region "oDDv.typ=1"
                                        'qui va preso solo il primo pattern gia buono !
                                        BAR5TENval = oDDv.BAR5TEN.PageGet_S(iMap0, ec, oStm.oLay.Block(Me.wBlk).VarianceMode)
                                        '
                                        ' se ci sono nuovi Bias presenti nella entry
                                        If variatoListaBias Then
                                            vaccr = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_S(BAR5TENval)
                                        End If

                                        'dopo aver recuperato la mappa la processa 
                                        endprocess = False
                                        'qui forza ogni volta l'adeguamento del BAR5

                                        For Each sparP In BAR5TENval.cptr.Keys
                                            Me.LPdyn.Sparini = sparP * Me.oDDv.h_FLD_NR
                                            If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) > -2 Then
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) >= 0 Then
                                                    ' Here InstatJ sets the flag for each pointer. Only
                                                    ' entries it returns as -1 go on to NBuffer_1_J03.
                                                    LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = InstatJ(Me.oDDv.Dims)
                                                End If
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = -1 Then
                                                    SparCur = Me.LPdyn.Sparini - 1 + ColI
                                                    NBuffer_1_J03(BAR5TENval.cptr(sparP), SparCur, vir, kt, endprocess, item, sparP)
                                                End If
                                            End If
                                        Next sparP

                                        If endprocess Then   'cambio o inserimento di qualche valore
                                            If oDDv.InRAMok Then
                                                If variatoListaBias Then
                                                    oDDv.BAR5TEN.PageSet_S_VAR(iMap0, vaccr, BAR5TENval, item)
                                                End If
                                                oDDv.BookingNeeded = True
                                            Else
                                                oDDv.BAR5TEN.PageSet_S(iMap0, ec, BAR5TENval, True)
                                                ' esce con update DB che ha ACCENTRO 
                                            End If
                                        End If
#End Region
                                    Case 2, 4
                                        ' esce in lampo 
                                        ' incuba nella pagina e setta predisposition 
                                        Dim BAR5TENval_D As Z_Test.BAR5TENpageTypeD
                                        Dim vaccr_D As Z_Test.BAR5TENpageTypeD
                                        BAR5TENval_D = oDDv.BAR5TEN.PageGet_D(iMap0, ec, oStm.oLay.Block(Me.wBlk).VarianceMode)
                                        'processa la mappa 
                                        If variatoListaBias Then
                                            vaccr_D = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_D(BAR5TENval_D)
                                        End If
                                        endprocess = False


                                        For Each sparP In BAR5TENval_D.cptr.Keys
                                            Me.LPdyn.Sparini = sparP * Me.oDDv.h_FLD_NR
                                            If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) > -2 Then
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) >= 0 Then
                                                    LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = InstatJ(Me.oDDv.Dims)
                                                End If
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = -1 Then
                                                    SparCur = Me.LPdyn.Sparini - 1 + ColI
                                                    NBuffer_1_J03(BAR5TENval_D.cptr(sparP), SparCur, vir, kt, endprocess, item, sparP)
                                                End If
                                            End If
                                        Next

                                        If endprocess Then   'cambio o inserimento di qualche valore

                                            If oDDv.InRAMok Then
                                                If variatoListaBias Then
                                                    oDDv.BAR5TEN.PageSet_D_VAR(iMap0, vaccr_D, BAR5TENval_D, item)
                                                End If
                                                oDDv.BookingNeeded = True
                                            Else
                                                oDDv.BAR5TEN.PageSet_D(iMap0, ec, BAR5TENval_D, True)
                                            End If
                                        End If

                                    Case 3
                                        ' esce in lampo 
                                        ' incuba nella pagina e setta predisposition 
                                        Dim BAR5TENval_I As Z_Test.BAR5TENpageTypeI = oDDv.BAR5TEN.PageGet_I(iMap0, ec)
                                        endprocess = False
                                        For Each sparP In BAR5TENval_I.cptr.Keys
                                            Me.LPdyn.Sparini = sparP * Me.oDDv.h_FLD_NR
                                            If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) > -2 Then
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) >= 0 Then
                                                    LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = InstatJ(Me.oDDv.Dims)
                                                End If
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = -1 Then
                                                    SparCur = Me.LPdyn.Sparini - 1 + ColI
                                                    'qui siamo in nBuffer totally managed
                                                    NBuffer_1_J03(BAR5TENval_I.cptr(sparP), SparCur, vir, kt, endprocess, item, sparP)
                                                End If
                                            End If
                                        Next

                                        If endprocess Then   'cambio o inserimento di qualche valore
                                            If oDDv.InRAMok Then

                                                oDDv.BookingNeeded = True

                                            Else
                                                oDDv.BAR5TEN.PageSet_I(iMap0, ec, BAR5TENval_I, True)
                                            End If
                                        End If

                                    Case 5
                                        ' esce in lampo 
                                        ' incuba nella pagina e setta predisposition 
                                        Dim BAR5TENval_T1 As Z_Test.BAR5TENpageTypeT1 = oDDv.BAR5TEN.PageGet_T1(iMap0, ec)
                                        For Each sparP In BAR5TENval_T1.cptr.Keys
                                            Me.LPdyn.Sparini = sparP * Me.oDDv.h_FLD_NR
                                            If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) > -2 Then
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) >= 0 Then
                                                    LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = InstatJ(Me.oDDv.Dims)
                                                End If
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = -1 Then
                                                    SparCur = Me.LPdyn.Sparini - 1 + ColI
                                                    NBuffer_1_J03(BAR5TENval_T1.cptr(sparP), SparCur)
                                                End If
                                            End If
                                        Next
                                    Case 7
                                        ' esce in lampo 
                                        ' incuba nella pagina e setta predisposition 
                                        Dim BAR5TENval_G As Z_Test.BAR5TENpageTypeG = oDDv.BAR5TEN.PageGet_G(iMap0, ec)
                                        For Each sparP In BAR5TENval_G.cptr.Keys
                                            Me.LPdyn.Sparini = sparP * Me.oDDv.h_FLD_NR
                                            If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) > -2 Then
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) >= 0 Then
                                                    LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = InstatJ(Me.oDDv.Dims)
                                                End If
                                                If LPdyn.JarrMod(LPdyn.Sparini \ Me.oDDv.h_FLD_NR) = -1 Then
                                                    SparCur = Me.LPdyn.Sparini - 1 + ColI

                                                    NBuffer_1_J03(BAR5TENval_G.cptr(sparP), SparCur)
                                                End If
                                            End If
                                        Next
                                End Select
                        End Select
                    End If

                Next


            End If
        End Sub
        '
        Private Sub NBuf_MAY_TENdo_J00()
            '******************************************************************
            '       interpreta il recuperato déja in BAR5TEN 
            '*****************************************
            Dim wSpar As Integer = Me.LPdyn.DHpar \ 100000
            Dim wrecid As ULong
            ' Each new key gets the next ThisRow number, and a repeated key keeps the number it
            ' got first. Rows are therefore numbered in the order their keys first appear: with
            ' ThisRow 4, a new key gets 5.
            If Not SL.VRowDic.ContainsKey(wSpar) Then
                SL.ThisRow = SL.ThisRow + 1
                SL.VRowDic(wSpar) = SL.ThisRow
            End If
        End Sub

    End Class
#End Region


End Module
