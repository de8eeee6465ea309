' Writes one edited layout cell back into the cube that holds its data. DoEntrySaveDo works out
' the cell's block row, block column and member indexes from the layout grids, and then takes one
' of two routes. On a physical block it maps the cell to one index per cube dimension and passes
' it to DoEntrySaveDoFis or to an RGT scan. Otherwise it records a new/old ratio in ValRat, and
' QdrDo_ValRat may copy that ratio to matching rows and columns. DoEntrySaveDoFis chooses the
' standard page writer (STD) or the tensor page writer (TEN) based on the cube's tenMode.
#Region "Imports"

Imports BEng.Namings.CubeTypes
Imports BEng.Namings.LayoutRCs
Imports BoardSharedStructures.BoardEnums
Imports BEng.My.Resources
Imports System.Data.OleDb
Imports Board.File
Imports BoardDBAConcurrentAvailableInMemory
Imports BoardSharedStructures.BoardStructures.RepositoriesStructures
Imports BoardUtilities
Imports TYPES_Layout
Imports BoardSharedStructures.BoardStructures
Imports BoardSharedStructures
Imports COMMON_TYPES_NET
Imports TYPES_DB
Imports THREADS
Imports Z_Test

#End Region

Partial Module RGA_01

    Private Sub DoEntrySaveDo(
        ByVal oStm As oStmType,
        ByVal RowColReferredToSpread As Boolean,
        ByVal b As Int16,
        ByVal wDDv As Int16,
        ByVal Enr As Int16,
        ByVal EnrFis As Int16,
        ByVal ContextRow As Int32,
        ByVal ContextCol As Int32,
        ByVal BlockPhysical As Boolean,
        ByVal ForceEvenV1eqV2 As Boolean,
        ByRef Jchanged As Boolean,
        ByRef RubberCubeEdited As Boolean,
        ByRef vEidx() As Int32,
        ByRef vSidx() As Int32,
        ByRef vVidx() As Int32,
        ByRef vEpos() As Int16,
        ByRef vEnts() As Int16,
        ByRef vEgrp() As Int16
    )

        With oStm.oLay
            'action type is cell data entry
            'only studies allow save of PseudoRange default value formulas
            If Not BlockPhysical Then
                ' A non-physical block keeps its result only as a ratio in ValRat, so without
                ' ValRat there is nothing to update.
                If IsNothing(.ValRat) Then Exit Sub
            End If


            Dim RRRR As Int32
            Dim ccc As Int32
            Dim BlockRat As Int32
            Dim BlockVal As Int32

            ' In spread mode, row 7 of SpreadRatLng gives the values row and row 8 gives the value
            ' row, and SpreadCat converts the spread column into a values column. In grid mode the
            ' values row itself is the context, and SSrow points back to the spread row that is
            ' used for the entity scan below.
            If RowColReferredToSpread Then
                BlockRat = .SpreadRatLng(7, ContextRow)
                BlockVal = .SpreadRatLng(8, ContextRow)
                ccc = .SpreadCat(ContextCol)
                RRRR = ContextRow
            Else
                BlockRat = ContextRow
                BlockVal = .ValuesROW(ContextRow).Vrow
                ccc = ContextCol
                RRRR = .ValuesROW(ContextRow).SSrow
            End If

            ' Stops when the row has no value slot or no pending new value exists at the target
            ' position.
            If BlockVal <= 0 Then Exit Sub
            If .ValNew.GetIsNothingALL(BlockVal, ccc) Then Exit Sub
            ' The row must carry data (rife > 0). The single exception is value row 2 in a layout
            ' that has no down entities.
            If Not (.ValuesROW(BlockRat).rife > 0 Or (.EntsDwnNr = 0 And BlockVal = 2)) Then Exit Sub

            If Not BlockPhysical Then
                ' Starts the ratio at 1 for AsDbl blocks, so the entry counts as unchanged until
                ' the ratio branch below overwrites it.
                If .Block(b).AsDbl Then
                    .ValRat.DBL(BlockVal, ccc) = 1
                End If
            End If

            Dim z As Int32
            Dim vDBRow = .ValuesN(BlockVal, ccc)
            Dim vNewROW = .ValNew(BlockVal, ccc)
            ' Blob lists cannot be compared by value, so both sides are replaced with -7. As a
            ' result, two blob cells always compare as equal and are skipped unless
            ' ForceEvenV1eqV2 is set.
            If TypeOf vDBRow Is List(Of BoardSharedStructures.BLOBType) Then
                vDBRow = -7
            End If
            If TypeOf vNewROW Is List(Of BoardSharedStructures.BLOBType) Then
                vNewROW = -7
            End If
            If vDBRow = vNewROW AndAlso Not ForceEvenV1eqV2 Then Exit Sub


            If BlockPhysical Then
                Dim NewVal = .ValNew(BlockVal, ccc)
                ' Finds the member index of every block entity. Group 1 reads rows, group 2 reads
                ' columns and group 3 reads the entity's current selection.
                For I = 1 To Enr
                    Select Case vEgrp(I)
                        Case 1
                            ' An entity code of -1 marks the row's innermost entity, so the member
                            ' is on this spread row. For an outer entity, the loop walks up
                            ' through rows RRRR-1 to 2 and takes the nearest row whose
                            ' SpreadRatLng(2) holds that entity. If no row matches, vSidx(I) keeps
                            ' its earlier value.
                            If vEnts(I) = -1 Then
                                vSidx(I) = .SpreadRatLng(1, RRRR)
                            Else
                                For z = RRRR - 1 To 2 Step -1
                                    If .SpreadRatLng(2, z) = vEnts(I) Then
                                        vSidx(I) = .SpreadRatLng(1, z)
                                        Exit For
                                    End If
                                Next
                            End If
                        ' This mirrors group 1 across columns: -2 takes this column's member, and
                        ' any other code scans left for the nearest column whose DDe matches.
                        Case 2
                            If vEnts(I) = -2 Then
                                vSidx(I) = .ValuesCOL(ccc).eidx
                            Else
                                For z = ccc - 1 To 2 Step -1
                                    If .ValuesCOL(z).DDe = vEnts(I) Then
                                        vSidx(I) = .ValuesCOL(z).eidx
                                        Exit For
                                    End If
                                Next
                            End If
                        Case 3
                            vSidx(I) = .Ents(vEnts(I)).CurIdx
                    End Select
                Next

                ' vEpos(I) gives the block entry that feeds cube dimension I, and 0 means none.
                ' The clear resets 32 slots, so vVidx must hold at least 32 elements, and any
                ' dimension that stays unmapped is left at 0.
                EnrFis = 0
                Array.Clear(vVidx, 0, 32)
                With oStm.oDtb.DDv(wDDv)
                    For I = 1 To .Dims.nrd
                        If vEpos(I) > 0 Then
                            EnrFis += 1
                            vVidx(I) = vSidx(vEpos(I))
                        End If
                    Next
                    'fix-up for possible open set
                    If EnrFis <> .Dims.nrd Then
                        Dim DDe As Int16
                        For I = 1 To .Dims.nrd
                            If vVidx(I) = 0 Then
                                DDe = .Dims.DDe(I)
                                With oStm.SessionDTB.oEnt(DDe)
                                    If .Instat = 1 Then
                                        If oStm.SessionDTB.DDeSingIdx(DDe) > 0 Then
                                            EnrFis += 1
                                            vVidx(I) = oStm.SessionDTB.DDeSingIdx(DDe)
                                        End If
                                    End If
                                End With
                            End If
                        Next
                    End If

                    '#Region "Live Link for Enrichments"

                    If EnrFis <> .Dims.nrd Then
                        ' Only blocks with UseIt 4 try to derive the remaining dimensions from
                        ' relationships between the entities that are already resolved.
                        If oStm.oLay.Block(b).UseIt = 4 Then
                            For I = 1 To .Dims.nrd

                                If vVidx(I) = 0 Then

                                    For J = 1 To Enr
                                        ' An entry is usable as a relationship source only when
                                        ' both its entity and its member are known. Once vVidx(I)
                                        ' is set, the later entries for that dimension are
                                        ' skipped.
                                        If vVidx(I) = 0 AndAlso vEidx(J) > 0 AndAlso vSidx(J) > 0 Then

                                            Dim PRDe As Int16 = .Dims.DDe(I)
                                            With oStm.oDtb
                                                For Each DDr As DDrType In .DDr
                                                    ' A DDr row links entity idxl (the source) to entity
                                                    ' idxm (the dimension). offs selects which related
                                                    ' member the source record returns.
                                                    If DDr.idxl = vEidx(J) AndAlso DDr.idxm = .DDe(PRDe).idx Then
                                                        Dim IE = .EntTbl(vEidx(J))
                                                        Dim offs = DDr.offs
                                                        ' Positions the source entity on the member just
                                                        ' found. NoMatch in the session entity then reports
                                                        ' whether that member exists.
                                                        .ENT(IE).BIdxSeek(oStm, vSidx(J))
                                                        If Not oStm.SessionDTB.oEnt(IE).NoMatch Then
                                                            vVidx(I) = .ENT(IE).B_RelMoreGet(oStm, offs)
                                                            ' Both statements belong to the If, so the relation
                                                            ' scan stops at the first relation that returns a
                                                            ' positive index.
                                                            If vVidx(I) > 0 Then EnrFis += 1 : Exit For
                                                        End If
                                                    End If
                                                Next
                                            End With
                                        End If
                                    Next

                                End If
                            Next
                        End If
                    End If

                    '#End Region

                    If EnrFis = .Dims.nrd Then
                        ' Types below 5 are numeric and are scaled by the block factor. For
                        ' example, an entry of 3 with factor 1000 is stored as 3000. Text and date
                        ' types pass through unchanged.
                        If .typ < 5 Then NewVal *= oStm.oLay.Block(b).factor
                        ' Unprotected cubes are written cell by cell. Protected cubes go through
                        ' an RGT scan, which receives the old value (vDBRow) and can set
                        ' RubberCubeEdited.
                        If .prot = 0 Then
                            With oStm.oDtb.DDv(wDDv)
                                ' SLK_WRITING stays reset while any write on this cube is in
                                ' progress. The decrement runs in a Finally block, so it always
                                ' runs even when the save throws. Math.Max keeps the counter
                                ' from going below zero.
                                SyncLock .SLK_DDV_COUNTERS
                                    .SLK_WRITING.Reset() : .SLK_WRITING_COUNTER += 1
                                End SyncLock
                                Try
                                    DoEntrySaveDoFis(oStm, oStm.oDtb.DDv(wDDv), vVidx, NewVal, False, Jchanged, False)
                                Finally
                                    SyncLock .SLK_DDV_COUNTERS
                                        .SLK_WRITING_COUNTER = Math.Max(0, .SLK_WRITING_COUNTER - 1)
                                        If .SLK_WRITING_COUNTER = 0 Then .SLK_WRITING.Set()
                                    End SyncLock
                                End Try
                            End With
                        Else
                            Dim RGT As New Lay_Rga2.RGT(oStm, Z_Users.Clone(oStm.oLay.LayProps), New Lay_Rga3.NEBtype, wDDv, False, False, False, 0, Nothing, Nothing)
                            RGT.SQLclear = False
                            RGT.RdbScanEF(oStm, wDDv, vVidx, NewVal, False, vDBRow, RubberCubeEdited)
                        End If
                        ' Returns after a full save. If any dimension is still 0 at this point,
                        ' the With block ends and nothing is written.
                        Exit Sub
                    End If
                End With

            ElseIf vDBRow <> 0 Then
                ' A non-physical block stores new/old as a ratio. For example, changing 200 to 250
                ' stores 1.25. An old value of 0 writes no ratio.
                .ValRat.DBL(BlockVal, ccc) = vNewROW / vDBRow
                If .Block(b).UseIt = 4 Then
                    QdrDo_ValRat(oStm.oLay, .Block(b), vNewROW / vDBRow)
                End If
            End If

        End With

    End Sub

    ''' <summary>
    ''' Copies one ratio into ValRat for the rows and columns in the block that QdrDwn and QdrAcr
    ''' mark with 0. In each group of QdrDwnNr rows, or QdrAcrNr columns, only the first marked row
    ''' or column receives it.
    ''' </summary>
    Private Sub QdrDo_ValRat(ByVal SL As LayoutType, ByVal LayBlk As BLOCKtype, ByVal ratio As Double)
        Dim k As Int32
        Dim BVR As Int32
        Dim l As Int32
        With SL.LayProps
            If .QdrDwnNr > 0 Then
                Dim EntsDwnNrOffset As Int32 = 0
                ' Counts the trailing down entities flagged XChild, stopping at the first one
                ' without the flag. The count shifts the QdrDwn lookup index.
                For i = SL.EntsDwnNr To 1 Step -1
                    If SL.ents(i).XChild Then EntsDwnNrOffset += 1 Else Exit For
                Next
                k = 2
                Do While k < SL.ValuesRN
                    ' A group starts where a row with data follows a row without data.
                    If SL.ValuesROW(k - 1).rife <= 0 And SL.ValuesROW(k).rife > 0 Then
                        For kkx = k To k + .QdrDwnNr - 1
                            BVR = SL.ValuesROW(kkx).Vrow
                            If BVR > 0 Then
                                ' Converts the row's place within its group to a QdrDwn slot. For
                                ' example, with offset 0 and the group starting at row 5, rows 5,
                                ' 6 and 7 use slots 2, 3 and 4.
                                l = kkx - k + 2 + EntsDwnNrOffset
                                ' When QdrDwn(l) is 0, kkx - QdrDwn(l) equals kkx, so the inner
                                ' test checks the same row. The ratio is then written to every
                                ' column of the block from Bini+1 to Bend, and only this one row
                                ' in the group receives it.
                                If .QdrDwn(l) = 0 Then
                                    If SL.ValuesROW(kkx - .QdrDwn(l)).Vrow > 0 Then
                                        For c = LayBlk.Bini + 1 To LayBlk.Bend
                                            SL.ValRat.DBL(BVR, c) = ratio
                                        Next
                                    End If
                                    Exit For
                                End If
                            End If
                        Next
                        ' Moves past the whole group so the rows inside it are not scanned again
                        ' as group starts.
                        k += .QdrDwnNr
                    Else
                        k += 1
                    End If
                Loop
            End If

            If .QdrAcrNr > 0 Then
                k = LayBlk.Bini + 1
                Do While k < LayBlk.Bend
                    ' An across group starts where a "V" column follows a column that is not "V".
                    ' QdrAcr is indexed by the absolute column number, not by the position within
                    ' the group.
                    If SL.ValuesCOL(k - 1).LTVG <> "V" And SL.ValuesCOL(k).LTVG = "V" Then
                        For kkx = k To k + .QdrAcrNr - 1
                            ' Writes the ratio to the first column in the group whose QdrAcr value
                            ' is 0, for every row of the layout that has a value slot.
                            If .QdrAcr(kkx) = 0 Then
                                For R = 2 To SL.ValuesRN
                                    BVR = SL.ValuesROW(R).Vrow
                                    If BVR > 0 Then
                                        SL.ValRat.DBL(BVR, kkx) = ratio
                                    End If
                                Next
                                Exit For
                            End If
                        Next
                        k += .QdrAcrNr
                    Else
                        k += 1
                    End If
                Loop
            End If
        End With
    End Sub

    ''' <summary>
    ''' Routes a resolved cell address to a writer: tenMode 0 uses the standard page layout, and any
    ''' other value uses the tensor layout. The arguments are passed through unchanged.
    ''' </summary>
    Public Sub DoEntrySaveDoFis(
        ByVal oStm As oStmType,
        ByRef oDDv As DDvType,
        ByRef vVidx() As Int32,
        ByRef NEWval As Object,
        ByRef IsInplace As Boolean,
        ByRef Jchanged As Boolean,
        ByVal IsDataEntryAsync As Boolean
    )

        ' vVidx must contain one member index for each cube dimension, starting at 1.
        If oDDv.tenMode = 0 Then

            DoEntrySaveDoFisSTD(oStm, oDDv, vVidx, NEWval, IsInplace, Jchanged, IsDataEntryAsync)
        Else
            DoEntrySaveDoFisTEN(oStm, oDDv, vVidx, NEWval, IsInplace, Jchanged, IsDataEntryAsync)
        End If


    End Sub

    ''' <summary>
    ''' Turns one index per dimension into a page key and a cell position, then writes NEWval into
    ''' that cell and saves the page and the book. Each dimension contributes dmk × (index − 1) to a
    ''' running sum, much like a mixed-radix number.
    ''' </summary>
    Public Sub DoEntrySaveDoFisSTD(
        ByVal oStm As oStmType,
        ByRef oDDv As DDvType,
        ByRef vVidx() As Int32,
        ByRef NEWval As Object,
        ByRef IsInplace As Boolean,
        ByRef Jchanged As Boolean,
        ByVal IsDataEntryAsync As Boolean
    )

        '==========================================================================================================================================================================
        Try
            Dim [DIM] As Int16
            Dim pageBy_KEY As Decimal
            Dim pageBy_LST As Int32
            Dim CellIdxBy_KEY As Int16
            Dim SummaryKey As Decimal = 0
            Dim SummaryLST As Decimal = 0
            Dim myR4id As Int32 = 0
            ' CNJ chooses the addressing scheme. 0 means the first dimension alone gives the
            ' position in the page list. Any other value means the dimensions flagged isj are
            ' combined and then looked up in the DDj index with that number.
            Dim sUID As Int16 = oDDv.CNJ
            Dim UIDkey As Boolean

            Dim IsDbl As Boolean
            Dim PageSet As BoardUtilities.TypedPairFast(Of Int32, Decimal)
            Dim PageSetDbl As BoardUtilities.TypedPairFast(Of Int32, Double)
            Dim T1()
            Dim bFLD() As Boolean
            ' In the non-CNJ case, dimension 1 gives the position and dimensions 2 to nrd give the
            ' key. For example, with dmk(1)=1 and vVidx(1)=38, myR4id becomes 37.
            If sUID = 0 Then
                SummaryLST = oDDv.Dims.dmk(1) * CDec(vVidx(1) - 1)
                ' A value beyond Int32 throws here. The Catch below passes it on, so the cell is
                ' not saved and the caller is told.
                myR4id = SummaryLST
                For [DIM] = 2 To oDDv.Dims.nrd
                    SummaryKey += oDDv.Dims.dmk([DIM]) * CDec(vVidx([DIM]) - 1)
                Next
            Else
                For [DIM] = 1 To oDDv.Dims.nrd
                    If Not oDDv.Dims.isj([DIM]) Then
                        SummaryKey += oDDv.Dims.dmk([DIM]) * CDec(vVidx([DIM]) - 1)
                    Else
                        SummaryLST += oDDv.Dims.dmk([DIM]) * CDec(vVidx([DIM]) - 1)
                    End If
                Next
                ' EngineBit 2 keeps the combined index as 128-bit Decimal values, while the other
                ' engines use Double. In both cases IdxOf returns the slot and sets UIDkey when
                ' the combination was new.
                If oStm.oDtb.DDj(sUID).EngineBit = 2 Then
                    myR4id = oStm.oDtb.DDj(sUID).JAR5128.IdxOf(SummaryLST, oStm.oDtb.DDj(sUID).IdxMax, UIDkey, False, True)
                Else
                    myR4id = oStm.oDtb.DDj(sUID).JAR5064.IdxOf(CDbl(SummaryLST), oStm.oDtb.DDj(sUID).IdxMax, UIDkey, False, True)
                End If
                ' A new combination changes the DDj index. An in-place save writes it right away,
                ' and otherwise Jchanged tells the caller to save it later.
                If UIDkey Then
                    If IsInplace Then
                        Dim oCNJ As New CNJthreadClass(oStm, oStm.oDtb.DDj(sUID), False)
                        oCNJ.BEngCNJsave()
                    Else
                        Jchanged = True
                    End If
                End If
            End If

            pageBy_KEY = SummaryKey
            ' Splits the slot into a page and a cell. For example, with h_FLD_NR 16 and myR4id 37,
            ' the page is 2 and the cell is 5.
            pageBy_LST = System.Math.Truncate(myR4id / oDDv.h_FLD_NR)
            CellIdxBy_KEY = myR4id - pageBy_LST * oDDv.h_FLD_NR

            ' This is True whenever DoEntrySaveDoFis is the caller, because that route only leads
            ' here when tenMode is 0.
            IsDbl = oDDv.tenMode = 0
            oDDv.BAR5Load(oStm, IsDbl)

            oDDv.GetNrRec(0, VarianceModeEnum.RealBase)
            ' Only the pair matching the engine is built, and the other is passed as its default
            ' value. The key is stored as Decimal or as Double accordingly.
            If oDDv.EngineBit = EngineBit.BP5128 Then
                PageSet = New BoardUtilities.TypedPairFast(Of Int32, Decimal)(pageBy_LST, pageBy_KEY)
            Else
                PageSetDbl = New BoardUtilities.TypedPairFast(Of Int32, Double)(pageBy_LST, pageBy_KEY)
            End If

            ReDim T1(oDDv.h_FLD_NR - 1)
            ReDim bFLD(oDDv.h_FLD_NR - 1)
            Dim isvalsetOK As Boolean = False
            ' isvalsetOK reports whether the cell will hold a value. Zero numbers, empty text and
            ' dates that are invalid or equal to 0 all count as empty. A Nothing value, or a type
            ' not listed here, leaves it False.
            If Not IsNothing(NEWval) Then
                Select Case oDDv.typ
                    Case 1 To 4, 10
                        isvalsetOK = (CDbl(NEWval) <> 0)
                    Case 5, 6, 8
                        isvalsetOK = Not String.IsNullOrEmpty(NEWval)
                    Case 7
                        isvalsetOK = (IsDate(NEWval) AndAlso DateValue(NEWval).ToOADate <> 0)
                End Select

            End If

            ' The page arrays cover every cell of the page, but only this one cell is flagged, so
            ' savePage changes only that cell.
            bFLD(CellIdxBy_KEY) = True
            T1(CellIdxBy_KEY) = NEWval
            'SET will take care of differences expressed in DBtype rather than BLBtype
            oDDv.BAR5savePage(oStm, PageSetDbl, PageSet, bFLD, T1, isvalsetOK, False, False)
            oDDv.BAR5saveBook(oStm, False, True, IsDataEntryAsync)

            ' A blob cell also records where it sits, so the blob data can be stored against the
            ' same page and field.
            If oDDv.typ = 8 AndAlso Not (NEWval = 0) Then
                oStm.oLay.LayProps.BLOBtoSave = New BLOBType
                With oStm.oLay.LayProps.BLOBtoSave
                    ' Combines the last three characters of the cube name with the version. For
                    ' example, a name ending in "012" with ver 3 gives 12 × 10000 + 3 = 120003.
                    .DDv = Val(Right(oDDv.nam, 3)) * 10000 + oDDv.ver
                    Dim pagepossetBy_LST As Int64
                    If oDDv.EngineBit = 2 Then
                        pagepossetBy_LST = oDDv.BAR5128(PageSet)
                    Else
                        pagepossetBy_LST = oDDv.BAR5064(PageSetDbl)
                    End If
                    .pagf = oDDv.BAR5lstT3get(pagepossetBy_LST, Nothing).pagIdx
                    .f = CellIdxBy_KEY
                End With
            End If
        Catch ex As Exception
            ' Rethrows the exception without change, so the caller sees the original exception and
            ' stack.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Tensor form of the cell write. The dimension indexes from tenSidx(1) onward become the page
    ''' key, and the last one to four indexes (depending on EngineBit) find the cell through the CNJ
    ''' slice structures. The page is then changed through the typed BAR5TEN page for the cube's
    ''' data type.
    ''' </summary>
    Public Sub DoEntrySaveDoFisTEN(
        ByVal oStm As oStmType,
        ByRef oDDv As DDvType,
        ByRef tenSidx() As Int32,
        ByRef NEWval As Object,
        ByRef IsInplace As Boolean,
        ByRef Jchanged As Boolean,
        ByVal IsDataEntryAsync As Boolean
    )


        Dim I As Int16

        ' A true slave also merges the change into the delta cube. That requires the database to
        ' be a slave, the provider mode to be on, and the cube to be the biggest one and not a
        ' temporary local cube.
        Dim lIsTrueSlave As Boolean = oStm.oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider AndAlso oDDv.iBiggest AndAlso Not (oDDv.tmpLocalCube)

        Try
            Dim decay As Int16 = oDDv.Dims.nrd

            '#Region "BAR5 caching written by THIS session the pool of PENDING saves. THESE ARE POOLS SHARED BY ALL SESSIONS"
            Dim nrd = oDDv.Dims.nrd_H - 1
            Dim oJx() As DDjType = oStm.oDtb.DDj
            Dim sUID As Int16 = oDDv.CNJ
            ' Copies the 1-based indexes into a 0-based key with nrd_H elements, which is used to
            ' look up the page in the slice dictionary.
            Dim tenVIDX(nrd) As UInt32
            For I = 0 To nrd
                tenVIDX(I) = tenSidx(I + 1)
            Next
            ' The last dimension's index picks the slice. For example, with MAPSnr 8 and a last
            ' index of 21, the slice is 5.
            Dim absSLC As Int16 = tenSidx(decay) Mod oStm.oDtb.MAPSnr
            Dim PAG As UInt32
            Dim lIsAllocatedPage As Boolean
            ' An unknown key receives the next free page number in this slice, which equals the
            ' dictionary's current count. lIsAllocatedPage tells the code below whether to load
            ' the page or start an empty one.
            If oDDv.BAR5TEN.tenDICS(absSLC).ContainsKey(tenVIDX) Then
                PAG = oDDv.BAR5TEN.tenDICS(absSLC).Item(tenVIDX)
                lIsAllocatedPage = True
            Else
                PAG = oDDv.BAR5TEN.tenDICS(absSLC).Count
                oDDv.BAR5TEN.tenDICS(absSLC).Add(tenVIDX, PAG)
                lIsAllocatedPage = False
            End If
            ' Packs the page number and the cube id into one key for the session's list of pages
            ' to align. For example, page 12 of cube 7 gives 120007. TryAdd ignores keys that are
            ' already present.
            Dim Pag0 As UInt64 = (PAG * 10000 + oDDv.iDDv)
            oStm.SessionDTB.tenPagesToAlign(absSLC).TryAdd(Pag0, Nothing)
            '#End Region

            '#Region "indexing the CNJ target page AND position inside page"
            Dim CellIdxBy_KEY As UInt32
            Dim isNEW As Boolean = False
            Select Case oDDv.EngineBit
                Case EngineBit.SG128
                    ' The engine sets how many of the last indexes form the cell key: 1 for SG, 2
                    ' for DB, 3 for TR and 4 for FO. isNEW reports when this combination was
                    ' added.
                    CellIdxBy_KEY = oJx(sUID).JAR5T1Ds(absSLC).IdxOfSet(tenSidx(decay), isNEW, False, True, False)
                Case EngineBit.DB128
                    CellIdxBy_KEY = oJx(sUID).JAR5T2Ds(absSLC).IdxOfSet(tenSidx(decay - 1), tenSidx(decay), isNEW, False, True, False)
                Case EngineBit.TR128
                    CellIdxBy_KEY = oJx(sUID).JAR5T3Ds(absSLC).IdxOfSet(tenSidx(decay - 2), tenSidx(decay - 1), tenSidx(decay), isNEW, False, True, False)
                Case EngineBit.FO128
                    CellIdxBy_KEY = oJx(sUID).JAR5T4Ds(absSLC).IdxOfSet(tenSidx(decay - 3), tenSidx(decay - 2), tenSidx(decay - 1), tenSidx(decay), isNEW, False, True, False)
            End Select

            ' A new combination changes the CNJ index. It is saved at once for in-place edits, or
            ' flagged through Jchanged for the caller.
            If isNEW Then
                'UID saved
                If IsInplace Then
                    Dim oCNJ As New CNJthreadClass(oStm, oDDv.BAR5TEN.tenDDj, False)
                    oCNJ.BEngCNJsave()
                Else
                    Jchanged = True
                End If
            End If
            '#End Region

            oDDv.BAR5Load(oStm, False)
            oDDv.GetNrRec(0, VarianceModeEnum.RealBase)

            Dim isvalsetOK As Boolean = False
            If Not IsNothing(NEWval) Then
                Select Case oDDv.typ
                    Case 1 To 4, 10
                        isvalsetOK = (CDbl(NEWval) <> 0)
                    Case 5, 6, 8
                        isvalsetOK = Not String.IsNullOrEmpty(NEWval)
                    Case 7
                        isvalsetOK = (IsDate(NEWval) AndAlso DateValue(NEWval).ToOADate <> 0)
                End Select
            End If

            If lIsTrueSlave Then
                ' The slave merge receives the page and field computed from CellIdxBy_KEY. For
                ' example, with h_FLD_NR 16, cell 37 becomes page 2, field 5.
                Call oDDv.KLSdeltaCubeMergeTEN(oStm, absSLC, tenVIDX, CellIdxBy_KEY \ oDDv.h_FLD_NR, CellIdxBy_KEY Mod oDDv.h_FLD_NR, NEWval)
            End If

            Dim CellWrite As Boolean = False
            Dim PageWrite As Boolean = False
            Select Case oDDv.typ
                Case 1
                    Dim pageBLB As BAR5TENpageTypeS
                    If lIsAllocatedPage Then
                        pageBLB = oDDv.BAR5TEN.pageGet_S(absSLC, PAG, VarianceModeEnum.RealBase)
                    Else
                        pageBLB = New BAR5TENpageTypeS(oDDv.h_FLD_NR)
                    End If

                    Dim pageBLBold As BAR5TENpageTypeS
                    ' When variances are tracked, a copy of the page is taken before the cell
                    ' changes. The copy and the changed page then go to pageSet_*_VAR together so
                    ' the difference can be recorded.
                    If oDDv.tenVarianceList.Count > 0 Then
                        pageBLBold = oDDv.BAR5TEN.MAPSlist(absSLC).VarGetClone_hbmp_S(pageBLB)
                    End If

                    ' Single-precision cube: the value is stored as Single. CellWrite reports
                    ' whether the cell actually changed.
                    Call pageBLB.Add(CellIdxBy_KEY, CSng(NEWval), False, True, isvalsetOK, CellWrite)

                    If oDDv.tenVarianceList.Count > 0 Then
                        oDDv.BAR5TEN.pageSet_S_VAR(absSLC, pageBLBold, pageBLB, tenVIDX)
                    End If
                    ' A page is stored back when it was just created or when the cube is not held
                    ' in RAM. Otherwise the page from pageGet is assumed to already be the live
                    ' copy.
                    If Not lIsAllocatedPage OrElse Not oDDv.InRAMok Then
                        PageWrite = oDDv.BAR5TEN.pageSet_S(absSLC, PAG, pageBLB, False)
                    End If
                Case 2, 4
                    Dim pageBLB As BAR5TENpageTypeD
                    If lIsAllocatedPage Then
                        pageBLB = oDDv.BAR5TEN.pageGet_D(absSLC, PAG, VarianceModeEnum.RealBase)
                    Else
                        pageBLB = New BAR5TENpageTypeD(oDDv.h_FLD_NR)
                    End If
                    Dim pageBLBold As BAR5TENpageTypeD
                    If oDDv.tenVarianceList.Count > 0 Then
                        pageBLBold = oDDv.BAR5TEN.MAPSlist(absSLC).VarGetClone_hbmp_D(pageBLB)
                    End If
                    ' Type 4 is stored in the double page multiplied by 10000. For example, 1.25
                    ' is stored as 12500.
                    If oDDv.typ = 4 Then
                        NEWval *= 10000L
                    End If
                    Call pageBLB.Add(CellIdxBy_KEY, CDbl(NEWval), False, True, isvalsetOK, CellWrite)
                    If oDDv.tenVarianceList.Count > 0 Then
                        oDDv.BAR5TEN.pageSet_D_VAR(absSLC, pageBLBold, pageBLB, tenVIDX)
                    End If
                    If Not lIsAllocatedPage OrElse Not oDDv.InRAMok Then
                        PageWrite = oDDv.BAR5TEN.pageSet_D(absSLC, PAG, pageBLB, False)
                    End If
                Case 3
                    Dim pageBLB As BAR5TENpageTypeI
                    If lIsAllocatedPage Then
                        pageBLB = oDDv.BAR5TEN.pageGet_I(absSLC, PAG)
                    Else
                        pageBLB = New BAR5TENpageTypeI(oDDv.h_FLD_NR)
                    End If
                    ' Type 3 is stored as Short. Types 3, 5 and 7 keep no variance copy, and any
                    ' type not listed here writes no page.
                    Call pageBLB.Add(CellIdxBy_KEY, CShort(NEWval), False, True, isvalsetOK, CellWrite)
                    'no variance keeping at ten level
                    If Not lIsAllocatedPage OrElse Not oDDv.InRAMok Then
                        PageWrite = oDDv.BAR5TEN.pageSet_I(absSLC, PAG, pageBLB, False)
                    End If
                Case 5
                    Dim pageBLB As BAR5TENpageTypeT1
                    If lIsAllocatedPage Then
                        pageBLB = oDDv.BAR5TEN.pageGet_T1(absSLC, PAG)
                    Else
                        pageBLB = New BAR5TENpageTypeT1(oDDv.h_FLD_NR)
                    End If
                    Call pageBLB.Add(CellIdxBy_KEY, CStr(NEWval), False, isvalsetOK, CellWrite)
                    If Not lIsAllocatedPage OrElse Not oDDv.InRAMok Then
                        PageWrite = oDDv.BAR5TEN.pageSet_T1(absSLC, PAG, pageBLB)
                    End If
                Case 7
                    Dim pageBLB As BAR5TENpageTypeG
                    If lIsAllocatedPage Then
                        pageBLB = oDDv.BAR5TEN.pageGet_G(absSLC, PAG)
                    Else
                        pageBLB = New BAR5TENpageTypeG(oDDv.h_FLD_NR)
                    End If
                    Call pageBLB.Add(CellIdxBy_KEY, CDate(NEWval), False, isvalsetOK, CellWrite)
                    If Not lIsAllocatedPage OrElse Not oDDv.InRAMok Then
                        PageWrite = oDDv.BAR5TEN.pageSet_G(absSLC, PAG, pageBLB)
                    End If
            End Select

            ' The book is saved for cubes held in RAM, or for any cube whose page write reported
            ' success.
            If oDDv.InRAMok OrElse PageWrite Then oDDv.BAR5saveBook(oStm, False, True, IsDataEntryAsync)

        Catch ex As Exception
            Throw
        End Try

    End Sub

End Module
