' Saves edited layout values back to storage and picks the access strategy for a block's data.
' DoEntrySave is the entry point: it switches the database to write mode and chooses the blocks to
' save. It reshapes dimensions for the duration of the save, calls DoEntrySaveDo for each edited
' cell, then recalculates through Lancio and books the touched DDv objects. NBuf_JwrDo builds one
' page of field values from the layout grid by walking a shared cursor through JarrMIX, then hands
' the page to BAR5savePage. AutoNB sets LayProps.StradaJ and StradaH from item counts. Layout
' flags such as EntrySaving and DirtyValues on oStm.oLay are shared between these routines and the
' rest of the module.
Option Strict Off
Option Explicit On

Imports BoardUtilities
Imports BoardUtilities.CommonUtilities
Imports BoardSharedStructures
Imports COMMON_TYPES_NET
Imports TYPES_DB
Imports TYPES_Layout
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.CompilerServices

Partial Module RGA_01
#Region " Normal Enter Buffer Jwr "

    ''' <summary>
    ''' Fills one page of h_FLD_NR field values for grid column wCol and passes it to
    ''' oDDv.BAR5savePage. SparCur is a ByRef cursor into JarrMIX that is advanced once per field
    ''' before each read, so the caller passes the slot just before the first field and gets back
    ''' the last slot consumed.
    ''' </summary>
    Private Sub NBuf_JwrDo(ByVal oStm As oStmType, ByRef JarrMIX As List(Of Double()), ByVal oDDv As DDvType, ByRef SparCur As Integer,
                           ByRef wtyp As Short, ByRef NpgJ As Integer, ByRef NpgH As Decimal, ByRef wCol As Integer,
                           ByRef ROWSready As Boolean)
        Dim oLD As LayoutType = oStm.oLay
        Dim oLP As LayPropsType = oStm.oLay.LayProps

        ' Parallel per-field arrays, indexed 0 to h_FLD_NR-1: the value to store and whether the
        ' field has a source cell in JarrMIX.
        Dim LDCV_Value(oLP.h_FLD_NR - 1) As Object
        Dim LDCV_Enabled(oLP.h_FLD_NR - 1) As Boolean
        Dim jj As Short
        Dim RowNbr As Double
        Dim SetValues As Boolean
        Dim IsVRBatchRow As Boolean
        Dim IsDateCol As Boolean
        Dim IsDouble As Boolean
        Dim DefaultValue As Object
        ' The column type decides both how a cell is read and what counts as empty. TextBox and
        ' ComboBox are text, with "" as empty. DateTimePicker is a date, with Nothing as empty.
        ' Every other type is numeric, with 0 as empty.
        If wtyp = ColumnTypeEnum.TextBox Or wtyp = ColumnTypeEnum.ComboBox Then
            IsDateCol = False
            IsDouble = False
            DefaultValue = String.Empty
        ElseIf wtyp = ColumnTypeEnum.DateTimePicker Then
            IsDateCol = True
            IsDouble = False
            DefaultValue = Nothing
        Else
            IsDouble = True
            IsDateCol = False
            DefaultValue = 0
        End If
        ' Becomes True as soon as any field gets a non-empty value, and is passed on to
        ' BAR5savePage.
        SetValues = False
        Dim NewJpair As New TypedPairFast(Of Integer, Decimal)
        Dim NewJPpair As New TypedPairFast(Of Integer, Double)
        ' Row lookup differs by mode. Without a CNJ link, the JarrMIX slot holds a grid row that
        ' is mapped through ValuesROW. With a CNJ link and ROWSready, the slot value is used
        ' directly as the row. Otherwise the row comes from JobVrow at the same cursor position.
        If oStm.SessionDTB.oJob.JOBcnj = 0 Then
            For jj = 0 To oLP.h_FLD_NR - 1
                LDCV_Value(jj) = DefaultValue
                LDCV_Enabled(jj) = False
                ' JarrMIX is chunked K_JARR entries per array. Cursor 2*K_JARR+5, for example,
                ' reads element 5 of chunk 2. A value of -1 or less means the field has no source
                ' cell and stays disabled with the default value.
                SparCur += 1
                If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                    LDCV_Enabled(jj) = True
                    ' The stored value may carry a fraction, so it is truncated to a whole row
                    ' before being translated through ValuesROW into the row used by ValuesN.
                    RowNbr = Math.Truncate(JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR))
                    RowNbr = oLD.ValuesROW(RowNbr).Vrow
                    If IsDateCol Then
                        If Not IsNothing(oLD.ValuesN(RowNbr, wCol)) Then
                            If IsDate(oLD.ValuesN(RowNbr, wCol)) Then
                                ' Only a date other than the default Date value counts as filled.
                                ' DateValue keeps just the date part of the cell.
                                If DateValue(oLD.ValuesN(RowNbr, wCol)) <> Nothing Then
                                    LDCV_Value(jj) = DateValue(oLD.ValuesN(RowNbr, wCol))
                                    SetValues = True
                                End If
                            End If
                        End If
                    ElseIf IsDouble Then
                        ' A numeric cell equal to zero is treated as empty and left at the default
                        ' 0.
                        If CDbl(oLD.ValuesN(RowNbr, wCol)) <> 0.0 Then
                            LDCV_Value(jj) = oLD.ValuesN(RowNbr, wCol)
                            SetValues = True
                        End If
                    Else
                        '* per noefix
                        If Trim(oLD.ValuesN(RowNbr, wCol)) <> "" Then
                            ' Text cells count as filled only when they hold something other than
                            ' spaces; the untrimmed cell value is what gets stored.
                            LDCV_Value(jj) = oLD.ValuesN(RowNbr, wCol)
                            SetValues = True
                        End If
                    End If
                End If
            Next
        Else
            '* per cnj
            If ROWSready Then
                For jj = 0 To oLP.h_FLD_NR - 1
                    LDCV_Value(jj) = DefaultValue
                    LDCV_Enabled(jj) = False
                    SparCur += 1
                    If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                        LDCV_Enabled(jj) = True
                        ' In ready CNJ mode the JarrMIX slot already holds the ValuesN row, so no
                        ' ValuesROW translation is applied.
                        RowNbr = JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)
                        ' Row 0 or less leaves the field enabled but with its default value.
                        If RowNbr > 0 Then
                            If IsDateCol Then
                                If Not IsNothing(oLD.ValuesN(RowNbr, wCol)) Then
                                    If IsDate(oLD.ValuesN(RowNbr, wCol)) Then
                                        If DateValue(oLD.ValuesN(RowNbr, wCol)) <> Nothing Then
                                            LDCV_Value(jj) = DateValue(oLD.ValuesN(RowNbr, wCol))
                                            SetValues = True
                                        End If
                                    End If
                                End If
                            ElseIf IsDouble Then
                                If CDbl(oLD.ValuesN(RowNbr, wCol)) <> 0.0 Then
                                    LDCV_Value(jj) = oLD.ValuesN(RowNbr, wCol)
                                    SetValues = True
                                End If
                            Else
                                If Trim(oLD.ValuesN(RowNbr, wCol)) <> "" Then
                                    LDCV_Value(jj) = oLD.ValuesN(RowNbr, wCol)
                                    SetValues = True
                                End If
                            End If
                        End If
                    End If
                Next
            Else
                '* cnj non ready
                For jj = 0 To oLP.h_FLD_NR - 1
                    LDCV_Value(jj) = DefaultValue
                    LDCV_Enabled(jj) = False
                    SparCur += 1
                    If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                        LDCV_Enabled(jj) = True
                        ' JobVrow is indexed by the same cursor as JarrMIX, so both must stay
                        ' aligned slot for slot.
                        RowNbr = oStm.SessionDTB.oJob.JobVrow(SparCur)
                        If RowNbr > 0 Then
                            If IsDateCol Then
                                If Not IsNothing(oLD.ValuesN(RowNbr, wCol)) Then
                                    If IsDate(oLD.ValuesN(RowNbr, wCol)) Then
                                        If DateValue(oLD.ValuesN(RowNbr, wCol)) <> Nothing Then
                                            LDCV_Value(jj) = DateValue(oLD.ValuesN(RowNbr, wCol))
                                            SetValues = True
                                        End If
                                    End If
                                End If
                            ElseIf IsDouble Then
                                If CDbl(oLD.ValuesN(RowNbr, wCol)) <> 0.0 Then
                                    LDCV_Value(jj) = oLD.ValuesN(RowNbr, wCol)
                                    SetValues = True
                                End If
                            Else
                                If Trim(oLD.ValuesN(RowNbr, wCol)) <> "" Then
                                    LDCV_Value(jj) = oLD.ValuesN(RowNbr, wCol)
                                    SetValues = True
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If
        ' Only one pair gets the page numbers. The Decimal pair is used for the J engine;
        ' otherwise NpgH is converted into the Double pair. The other pair is passed still
        ' default-constructed.
        If oDDv.EngineBit = EngineBit.J Then
            NewJpair = New TypedPairFast(Of Integer, Decimal)(NpgJ, NpgH)
        Else
            NewJPpair = New TypedPairFast(Of Integer, Double)(NpgJ, NpgH)
        End If
        ' Page coordinates, enabled flags, values and the any-value flag are all handed to the DDv
        ' in a single save call.
        oDDv.BAR5savePage(oStm, NewJPpair, NewJpair, LDCV_Enabled, LDCV_Value, SetValues, False, False)
    End Sub
#End Region
    ''' <summary>
    ''' Chooses LP.StradaJ (1 or 2) for the DDv shown in block LP.blk, and always sets StradaH to 1.
    ''' Any exception falls back to 1 for both.
    ''' </summary>
    Public Sub AutoNB(ByVal oStm As oStmType, ByRef LP As LayPropsType)
        Try
            Dim wDDv As Short
            Dim Blk As Short = LP.blk
            Dim I As Short
            Dim oDDv As DDvType
            wDDv = oStm.oLay.Block(Blk).DDv
            Dim DimPrd As Decimal
            Dim DimAnl As Decimal
            Dim NrPrd As Decimal
            Dim NrAnl As Decimal
            Dim nrItems As Decimal
            ' Every factor below starts at 1, so a product over no dimensions stays 1.
            oDDv = oStm.oDtb.DDv(wDDv)
            With oDDv
                Dim wCnj As Short = .CNJ
                DimPrd = 1
                DimAnl = 1
                NrPrd = 1
                NrAnl = 1
                nrItems = 1
                ' With a CNJ link, nrItems is the linked DDj's rounded maximum index. DimAnl
                ' multiplies the Instat of dimensions flagged isj, and NrAnl multiplies their
                ' ItemNr.
                If wCnj > 0 Then
                    nrItems = oStm.oDtb.DDj(wCnj).IdxMaxRounded
                    For I = 1 To .Dims.nrd
                        If .Dims.isj(I) Then
                            DimAnl = DimAnl * oStm.SessionDTB.oEnt(.Dims.DDe(I)).Instat
                            NrAnl = NrAnl * oStm.oDtb.DDe(.Dims.DDe(I)).ItemNr
                        Else
                            DimPrd = DimPrd * oStm.SessionDTB.oEnt(.Dims.DDe(I)).Instat
                            NrPrd = NrPrd * oStm.oDtb.DDe(.Dims.DDe(I)).ItemNr
                        End If
                    Next
                Else
                    ' Without a CNJ link, only the first dimension feeds DimAnl and nrItems.
                    DimAnl = oStm.SessionDTB.oEnt(.Dims.DDe(1)).Instat
                    nrItems = oStm.oDtb.DDe(.Dims.DDe(1)).ItemNr
                    If .prot = 0 Then
                        For I = 2 To .Dims.nrd
                            DimPrd = DimPrd * oStm.SessionDTB.oEnt(.Dims.DDe(I)).Instat
                            NrPrd = NrPrd * oStm.oDtb.DDe(.Dims.DDe(I)).ItemNr
                        Next
                    Else
                        For I = 2 To .Dims.nrd
                            ' When prot is non-zero, each further dimension's factors are divided
                            ' by 100 before being multiplied in.
                            DimPrd = DimPrd * oStm.SessionDTB.oEnt(.Dims.DDe(I)).Instat / 100
                            NrPrd = NrPrd * oStm.oDtb.DDe(.Dims.DDe(I)).ItemNr / 100
                        Next
                    End If
                End If

                ' A non-zero tenMode forces strategy 1 regardless of sizes.
                If .tenMode > 0 Then
                    LP.StradaJ = 1
                ElseIf wCnj > 0 Then
                    ' Strategy 2 needs DimAnl under 2,000,000, NrAnl under 20,000,000,000, and
                    ' DimAnl below nrItems/2500. For example, nrItems 10,000,000 gives a limit of
                    ' 4000, so DimAnl 3000 with NrAnl 1,000,000 picks 2, while DimAnl 5000 picks
                    ' 1.
                    If (DimAnl < 2000000.0 And NrAnl < 20000000000.0 And DimAnl < (nrItems / 2500)) Then
                        LP.StradaJ = 2
                    Else
                        LP.StradaJ = 1
                    End If
                Else
                    ' Without a CNJ link, strategy 2 is picked when DimAnl is under a tenth of
                    ' nrItems. For example, nrItems 1000 with DimAnl 50 gives 2, and DimAnl 200
                    ' gives 1.
                    If DimAnl < (nrItems / 10) Then
                        LP.StradaJ = 2
                    Else
                        LP.StradaJ = 1
                    End If
                End If
                LP.StradaH = 1
            End With
        Catch exc As Exception
            ' On any failure both strategies fall back to 1, so LP is never left half set.
            LP.StradaJ = 1
            LP.StradaH = 1
        End Try
    End Sub
#Region "Save"

    ''' <summary>
    ''' Writes edited values to storage and returns True on success. It returns False if the
    ''' write-mode switch fails or any step throws. BlkList limits the blocks to save, and
    ''' BlkOkCellChanged limits the work to listed changed cells. With QuickMode the recalculation
    ''' and booking pass is skipped.
    ''' </summary>
    Public Function DoEntrySave(ByVal oStm As oStmType, ByVal QuickMode As Boolean, ByVal AvoidRules As Boolean,
                        Optional ByVal BlkList As List(Of Short) = Nothing, Optional ByVal CalcAllBlocks As Boolean = True,
                        Optional ByVal BlkOkCellChanged As Dictionary(Of Short, List(Of SpreadCellChangedClass)) = Nothing) As Boolean

        '*****************************************************************

        Const K_NOTEMPTY = 1

        '*****************************************************************

        Dim oLD As LayoutType = oStm.oLay
        Dim oLP As LayPropsType = oStm.oLay.LayProps

        Dim blkk As Short
        Dim ent, xui As Integer
        Dim CB As Short
        ' Slot tables indexed from 1. Each filled slot k describes one primary layout entity: its
        ' dimension index, its position code, and its group (1 down, 2 across, 3 other).
        Dim updtDDe(32) As Integer
        Dim updtDDwh(32) As Integer
        Dim updtWhi(32) As Integer
        Dim updtCidx(32) As Short
        Dim updtSens(32) As Short
        Dim updtGrp(32) As Short
        Dim oDDv As DDvType
        Dim AnyRubberCubeData As Boolean
        Dim oRubberOldDims As Dictionary(Of Short, DDvTypeDims)
        Dim oPrimaryDimsBeforeTraspose As Dictionary(Of Short, DDvTypeDims)
        Dim AnyDataTrasposable As Boolean
        Dim FISent As Boolean
        Dim RunLancio As Boolean
        Dim ro As Short
        Dim oUpdtList As New List(Of DDvType)
        Dim NbufDirtyOK As Boolean = False
        Dim LastDDvToCommit As Short = Nothing
        Dim BlksToEnter As List(Of Short)


        ' -1 is True in VB, so DDvs of non-FIS blocks are queued for booking in the first block
        ' loop.
        oLD.AllowLogicEntry = -1


        Dim MustcloseXConn As Boolean = False
        ' Nothing below runs unless write mode is obtained. In that case the function ends without
        ' a Return and yields False.
        If BDB_SwitchRW(oStm) Then  '*** switching to write mode

            oLD.EntrySaving = True

            ' Block selection order: an explicit BlkList wins. Without a changed-cell map, every
            ' block that allows entry and has tipo other than 2 is taken. Otherwise the blocks are
            ' the keys of the changed-cell map.
            If Not IsNothing(BlkList) Then
                BlksToEnter = BlkList
            ElseIf IsNothing(BlkOkCellChanged) Then
                BlksToEnter = New List(Of Short)
                For blkk = 1 To oLD.BlockNr
                    If oLD.Block(blkk).AllowEntry AndAlso oLD.Block(blkk).tipo <> 2 Then
                        BlksToEnter.Add(blkk)
                    End If
                Next

            Else
                BlksToEnter = New List(Of Short)
                BlksToEnter.AddRange(BlkOkCellChanged.Keys)
            End If
            ' BlksToEnter must hold at least one block. The first block's DDv supplies both the
            ' reading wait handle and the lock used around Lancio.
            Dim oDDv0 As DDvType = (oStm.oDtb.DDv(oLD.Block(BlksToEnter(0)).DDv))
            Try
                '6 marzo 2016
                'qui abbiamo introdotto per il flash un implicito blocco 
                'delle singole DDv perchè il salvataggio può essere fatto
                'per una DDv alla volta selezionando il blocco

                oDDv0.SLK_READING.WaitOne()
                ' Cell saving happens only when the layout both allows entry and has dirty values.
                ' The recalculation and booking steps below still run either way.
                If oLD.AllowEntry And oLD.DirtyValues Then
                    ' Rubber-cube and transposed dimensions are swapped in for the save. The
                    ' previous dimension sets are kept so the Finally block can restore them
                    ' whatever happens.
                    AnyRubberCubeData = NGetLayRubberAndTrasposable(oStm)
                    If AnyRubberCubeData Then
                        oRubberOldDims = RubberCubeDo(oStm, False)
                    End If

                    If oLD.PD_TrasposeIn Then
                        oPrimaryDimsBeforeTraspose = PD_Traspose(oStm)
                    End If

                    ' First pass: FIS blocks set AnyDataTrasposable, and the DDvs of the other
                    ' selected blocks are collected for booking after recalculation.
                    For blkk = 1 To oLD.BlockNr
                        If BlksToEnter.Contains(blkk) Then
                            FISent = oLD.Block(blkk).EntryFis
                            If FISent Then
                                AnyDataTrasposable = True
                            ElseIf oLD.AllowLogicEntry And oLD.Block(blkk).DDv > 0 Then
                                oUpdtList.Add(oStm.oDtb.DDv(oLD.Block(blkk).DDv))
                            End If
                        End If
                    Next
                    ' Layout check and ApriVRB run only when an FIS block is present. ChiudiVRB
                    ' later runs under the same flag, on both success and failure.
                    If AnyDataTrasposable Then
                        NChkLay(oStm.oDtb, oLD, oStm.SessionDTB, True, False, False, False)
                        ApriVRB(oStm, False)
                    End If


                    Dim wDDv As Short
                    Dim oMyDDv As DDvType
                    Dim maxK As Short
                    Dim updtSensOK As Short
                    For blkk = 1 To oLD.BlockNr
                        Dim AcrDDe As Boolean = False
                        If BlksToEnter.Contains(blkk) Then
                            FISent = oLD.Block(blkk).EntryFis
                            If Not FISent Then
                                ' Non-FIS blocks are skipped unless ValRat exists.
                                If IsNothing(oLD.ValRat) Then
                                    Continue For
                                End If
                            End If

                            ' Bini is the column before the block's first one, so ent to xui spans
                            ' the block's own columns.
                            ent = oLD.Block(blkk).Bini + 1
                            xui = oLD.Block(blkk).Bend


                            '*** LOOKING FOR THE LAYOUT PRIMARY DIMENSION POS ('CB') AND SLICES ***
                            Dim k, i As Short

                            If FISent Then
                                AcrDDe = oStm.EntryCommitting
                                wDDv = oLD.Block(blkk).DDv
                                ' The slot tables are rebuilt from slot 1 for each FIS block. k
                                ' counts the filled slots and ends as maxK.
                                k = 0
                                If oLD.EntsDwnNr > 0 Then '      riga
                                    For CB = 1 To oLD.EntsDwnNr
                                        If oLD.Ents(CB).prim Then
                                            k += 1
                                            updtDDe(k) = oLD.Ents(CB).idx
                                            If CB = oLD.EntsDwnNr Then
                                                ' The last down entity is marked -1 instead of its
                                                ' DDe, and the last across entity (or a single
                                                ' across DDe) is marked -2.
                                                updtCidx(k) = -1
                                            Else
                                                updtCidx(k) = oLD.Ents(CB).DDe
                                            End If
                                            updtGrp(k) = 1
                                        End If
                                    Next
                                End If
                                If oLD.EntsAcrNr > 0 Then '      colonna di sinistra
                                    For CB = oLD.EntsDwnNr + 1 To oLD.EntsDwnNr + oLD.EntsAcrNr
                                        If oLD.Ents(CB).prim Then
                                            k += 1
                                            updtDDe(k) = oLD.Ents(CB).idx
                                            If CB = oLD.EntsDwnNr + oLD.EntsAcrNr Then
                                                updtCidx(k) = -2
                                            Else
                                                updtCidx(k) = oLD.Ents(CB).DDe
                                            End If
                                            updtGrp(k) = 2
                                        End If
                                    Next
                                ElseIf oLD.Block(blkk).AcrDDe > 0 Then '   singolo 
                                    k += 1
                                    updtCidx(k) = -2
                                    updtDDe(k) = oStm.oDtb.DDe(oLD.Block(blkk).AcrDDe).idx '*** idx = Nr dimensioni
                                    updtGrp(k) = 2
                                End If
                                ' Group 3 entities enter only when they have a current index
                                ' (CurIdx > 0), and their slot stores the entity position CB
                                ' itself.
                                For CB = 1 To oLD.EntsNr '
                                    If oLD.Ents(CB).Grp = 3 And oLD.Ents(CB).prim Then
                                        If oLD.Ents(CB).CurIdx > 0 Then
                                            k += 1
                                            updtDDe(k) = oLD.Ents(CB).idx '*** idx = Nr dimensioni
                                            updtCidx(k) = CB
                                            updtGrp(k) = 3
                                        End If
                                    End If
                                Next
                                maxK = k
                                k = 0
                                ' updtSens maps each DDv dimension position to the slot holding
                                ' that dimension. For example, with dmh = (7, 3), updtDDe(1)=3 and
                                ' updtDDe(2)=7, the result is updtSens(1)=2 and updtSens(2)=1.
                                Array.Clear(updtSens, 0, 32)

                                For CB = 1 To maxK
                                    For i = 1 To oStm.oDtb.DDv(wDDv).Dims.nrd
                                        If updtDDe(CB) = oStm.oDtb.DDv(wDDv).Dims.dmh(i) Then
                                            k += 1
                                            updtSens(i) = CB

                                            Exit For

                                        End If
                                    Next i
                                Next CB

                            End If

                            ' Reset per block; it comes back True only if a cell save touched
                            ' linked CNJ data.
                            Dim GotCNJ As Boolean = False
                            If IsNothing(BlkOkCellChanged) Then
                                ' Without a changed-cell map, every "V" column of the block is
                                ' saved for every data row from 2 to ValuesRN, with False marking
                                ' a full scan.
                                For jj As Integer = ent To xui
                                    If oLD.ValuesCOL(jj).LTVG = "V" Then
                                        Dim jRN As Integer
                                        For jRN = 2 To oLD.ValuesRN
                                            DoEntrySaveDo(oStm, False, blkk, wDDv, maxK, updtSensOK, jRN, jj, FISent, AcrDDe, GotCNJ, _
                                            NbufDirtyOK, updtDDe, updtDDwh, updtWhi, updtSens, updtCidx, updtGrp)
                                        Next
                                    End If
                                Next
                            Else
                                If BlkOkCellChanged.ContainsKey(blkk) Then
                                    Dim jRN As Integer
                                    Dim RowNbr As Integer
                                    For Each oCell As SpreadCellChangedClass In BlkOkCellChanged(blkk)
                                        jRN = oCell.Row
                                        RowNbr = oCell.Col

                                        ' The cell's Col is used as the column argument. It is
                                        ' shifted by one when the layout has no down entities and
                                        ' more than one block, to line it up with the layout's
                                        ' column numbering.
                                        If oLD.EntsDwnNr = 0 AndAlso oLD.BlockNr > 1 Then
                                            RowNbr += 1
                                        End If
                                        DoEntrySaveDo(oStm, True, blkk, wDDv, maxK, updtSensOK, jRN, RowNbr, FISent, AcrDDe, GotCNJ, _
                                        NbufDirtyOK, updtDDe, updtDDwh, updtWhi, updtSens, updtCidx, updtGrp)
                                    Next
                                End If

                            End If

                            ' Linked CNJ data touched in this block is saved once per block
                            ' through the DDj of the DDv's CNJ link, rather than once per cell.
                            If GotCNJ Then
                                Dim oThrClass As New THREADS.CNJthreadClass(oStm, oStm.oDtb.DDj(oStm.oDtb.DDv(wDDv).CNJ), False)
                                oThrClass.BEngCNJsave()
                            End If
                        End If
                        ' Only FIS blocks have their dirty flag cleared here.
                        If FISent Then
                            oLD.Block(blkk).DirtyValues = False
                        End If
                    Next

                    LastDDvToCommit = wDDv
                End If

                ' When a cell save used the NCAT connection and it is still open, it is closed
                ' before recalculation starts.
                If NbufDirtyOK AndAlso Not IsNothing(oStm.SessionDTB.oCon.NCAT) Then
                    If (oStm.SessionDTB.oCon.NCAT.State <> ConnectionState.Closed) Then
                        RdbXCONNclose(oStm, True, Nothing, Nothing)
                    End If

                End If

                '*** UPDATE SHELL & SENS TO VIRTUAL ***
                If Not QuickMode Then
                    ' CalcAllBlocks drops the block filter so Lancio recalculates every block.
                    If CalcAllBlocks Then
                        BlkList = Nothing
                    End If
                    ' With FIS data, the VRB opened above is closed first, and Lancio always runs
                    ' with rules applied (AvoidRules is passed as False).
                    If AnyDataTrasposable Then
                        ChiudiVRB(oStm)

                        Lancio(oStm, "oSSS", 0, True, False, BlkList, True)
                    Else
                        ' Without FIS data, Lancio runs under the first DDv's SLK_DDV2 lock and
                        ' honours AvoidRules.
                        SyncLock oDDv0.SLK_DDV2
                            Lancio(oStm, "oSSS", 0, True, AvoidRules, BlkList, True)

                        End SyncLock
                    End If

                    ' Booking runs after recalculation, and only for queued DDvs that report
                    ' BookingNeeded.
                    For Each mDDv As DDvType In oUpdtList
                        If mDDv.BookingNeeded Then
                            mDDv.BAR5saveBook(oStm, False, True)
                        End If

                    Next
                End If
                oLD.EntrySaving = False
                Return True
            Catch exw As Exception
                ' On failure EntrySaving is cleared and any opened VRB is closed before returning
                ' False. The Finally block still restores the dimensions.
                oLD.EntrySaving = False
                If AnyDataTrasposable Then
                    ChiudiVRB(oStm)
                End If
                Return False

            Finally
                ' The original dimension sets are put back whether the save succeeded or failed.
                If AnyRubberCubeData Then
                    RubberCubeResetToOriginal(oStm, oRubberOldDims)
                End If
                If oLD.PD_TrasposeIn Then
                    RubberCubeResetToOriginal(oStm, oPrimaryDimsBeforeTraspose)
                End If
            End Try
        End If
    End Function

#End Region
End Module
