' Runs a calculation for the layout's target block over every selected cell of a shared
' multi-dimensional cache, by one of three routes. The first is an extended route: it exports rows
' to a DataSet, runs CalcEXlogicClass.Execute, and re-imports the chosen block columns from a
' tab-separated temp file. The second is an expression evaluator (ev2 and formula), and the third
' is a spreadsheet-like object (SF). GT1_Calc picks the route from EngAlg flags and the target's
' map mode. Every routine reads the same shared state: the BAR5128_* or BAR5064_* dictionary
' chosen by the target's EngineBit, plus JarrModListTgt status and selection flags and oLay
' blocks. Each dictionary key's First indexes JarrModListTgt, and its Second goes to an InstatH
' filter.
Imports BEng.CALC_DB
Imports BoardAdapters
Imports BEng.JOB_02
Imports BoardLogics
Imports BoardSharedStructures
Imports BoardUtilities
Imports System.IO
Partial Public Module JOB_02

    Partial Public NotInheritable Class JLayClass

#Region "Calc Functions"

#Region "EX"

        ''' <summary>
        ''' Builds a table named after the target block's heading. Its columns are ID, one per
        ''' dimension field, and one per block that has an oDDv. Each block column is named by the
        ''' block's lowercase letter and typed by the block's typ: 1-4 Double, 5 String, 7 DateTime;
        ''' other typ values get no column. The table is filled with the non-empty selected cells,
        ''' passed to the external logic with a command, and the result columns are written back
        ''' through a file reader.
        ''' </summary>
        Public Sub DBL_Calc_EX()
            Dim typ As Int32 = oDDvTgt.typ
            Dim headersFlds As New List(Of KeyValuePair(Of Integer, String))
            Dim headersBlocks As New List(Of KeyValuePair(Of Integer, String))
            ' These arrays are zero-based and sized by nrd, while Dims.DDe is indexed from 1, so
            ' dimension i lands in slot i-1.
            Dim fldIDX(oDDvTgt.Dims.nrd - 1) As Short
            Dim ValIDX(oDDvTgt.Dims.nrd - 1) As Int32
            Dim strValIDX(oDDvTgt.Dims.nrd - 1) As String
            Dim values(oLay.BlockNr - 1) As Double
            For i As Short = 1 To oDDvTgt.Dims.nrd
                Dim fld As Short = oDDvTgt.Dims.DDe(i)
                fldIDX(i - 1) = fld
                ' Each header is the trimmed est text of the field, and it doubles as that
                ' dimension's column name in the table and the file.
                headersFlds.Add(New KeyValuePair(Of Integer, String)(i - 1, oStm.oDtb.DDe(fld).est.Trim))
            Next
            For i As Short = 1 To oLay.BlockNr
                headersBlocks.Add(New KeyValuePair(Of Integer, String)(i - 1, oLay.Block(i).hdn.Trim))
            Next

            ' A '#' anywhere in the args switches the dimension columns to Int32 codes. The args
            ' with the '#' removed are stored back into oStm.EngAlg, so every later read of
            ' UseCalcEXargs in this method (cmd, merge and '|' parsing) sees them without it.
            Dim UseCodes As Boolean = oStm.EngAlg.UseCalcEXargs.Contains("#")
            oStm.EngAlg.UseCalcEXargs = oStm.EngAlg.UseCalcEXargs.Replace("#", "").Trim
            ' Prepare and FIll DataTable

            Dim dataGrid As System.Data.DataTable = Nothing
            Dim ds = New DataSet("Board DataFlow")
            ds.Namespace = oStm.oUsr.UserName
            Dim TgtName = oLay.Block(bTgt).hdn.Trim
            dataGrid = New System.Data.DataTable(TgtName)

            ' Define Session Cubes DataTable
            ' id
            dataGrid.Columns.Add("ID", System.Type.GetType("System.Int32"))

            ' flds
            If UseCodes Then
                For i As Short = 1 To oDDvTgt.Dims.nrd
                    dataGrid.Columns.Add(headersFlds.Item(i - 1).Value, System.Type.GetType("System.Int32"))
                Next
            Else
                For i As Short = 1 To oDDvTgt.Dims.nrd
                    dataGrid.Columns.Add(headersFlds.Item(i - 1).Value, System.Type.GetType("System.String"))
                Next
            End If
            ' cubes
            For i As Short = 1 To oLay.BlockNr
                If IsNothing(oLay.Block(i).oDDv) = False Then
                    ' Block numbers map to lowercase letters by Chr(96 + i): block 1 gives "a" and
                    ' block 3 gives "c". The same mapping names the row values, the Schema rows
                    ' and the write-back list.
                    Dim bid As String = Chr(96 + i)
                    Select Case oLay.Block(i).typ
                        Case 1, 2, 3, 4
                            dataGrid.Columns.Add(bid, System.Type.GetType("System.Double"))
                        Case 5
                            dataGrid.Columns.Add(bid, System.Type.GetType("System.String"))
                        Case 7
                            dataGrid.Columns.Add(bid, System.Type.GetType("System.DateTime"))
                    End Select
                End If
            Next

            ds.Tables.Add(dataGrid)


            ' bCNJ is True only when the target has a CNJ above zero and that DDj runs on the BEng
            ' engine bit.
            Dim CNJ As Short = oDDvTgt.CNJ
            Dim bCNJ As Boolean = False
            If CNJ > 0 Then If oStm.oDtb.DDj(CNJ).EngineBit = EngineBit.BEng Then bCNJ = True
            ' Jbase is -1 when a CNJ exists and 0 otherwise; it shifts the base index iii handed
            ' to InstatJcalcEX.
            Dim Jbase = 0 : If CNJ > 0 Then Jbase = -1
            Dim bUpToCNJ As Boolean = False

            ' FILL TABLE
            If oDDvTgt.EngineBit = EngineBit.BEng Then
                Dim cntr As Int32 = 0
                For Each cursor In BAR5128_DBL.Keys
                    ' The row's dimension columns are read from ValIDX and strValIDX right after
                    ' InstatHcalcEX and InstatJcalcEX run, and nothing else in this method writes
                    ' those arrays.
                    If InstatHcalcEX(cursor.Second, fldIDX, ValIDX, strValIDX) Then
                        If JarrModListTgt(cursor.First).InStatus Then
                            ' The base index for this key. For example, with First = 3, h_FLD_NR =
                            ' 12 and a CNJ present, iii = 3 * 12 - 1 = 35.
                            Dim iii As Int32 = cursor.First * oDDvTgt.h_FLD_NR + Jbase
                            For kTGT As Short = 0 To oDDvTgt.h_FLD_UB

                                ' Only positions whose SelJ flag equals 1 are exported; the rest
                                ' of 0..h_FLD_UB are skipped.
                                If JarrModListTgt(cursor.First).SelJ(kTGT) = 1 Then
                                    ' check empty row
                                    Dim nonEmpty As Boolean = False
                                    ' A cell is kept only if at least one block holds a non-null,
                                    ' non-zero value at kTGT. All-zero cells are dropped, and
                                    ' because cntr rises only for kept cells, the IDs run 1, 2, 3
                                    ' with no gaps.
                                    For ii As Short = 1 To oLay.BlockNr
                                        If Not IsNothing(BAR5128_DBL(cursor)) AndAlso
                                        Not IsNothing(BAR5128_DBL(cursor).Item(ii - 1)(kTGT)) AndAlso
                                        BAR5128_DBL(cursor)(ii - 1)(kTGT) <> 0R Then
                                            nonEmpty = True
                                        End If
                                    Next

                                    If nonEmpty Then
                                        cntr += 1
                                        ' fill instat value for k-field
                                        InstatJcalcEX(oStm, oDDvTgt.iDDv, bCNJ, CNJ, kTGT, iii, fldIDX, ValIDX, strValIDX, oDDvTgt.Dims.nrd, oDDvTgt.Dims.nrj)

                                        Dim row = dataGrid.NewRow
                                        ' id
                                        row("ID") = cntr

                                        ' flds
                                        If UseCodes Then
                                            For i As Short = 1 To oDDvTgt.Dims.nrd
                                                row(headersFlds.Item(i - 1).Value) = ValIDX(i - 1)
                                            Next
                                        Else
                                            For i As Short = 1 To oDDvTgt.Dims.nrd
                                                row(headersFlds.Item(i - 1).Value) = strValIDX(i - 1)
                                            Next
                                        End If
                                        ' cubes
                                        For i As Short = 1 To oLay.BlockNr
                                            If IsNothing(oLay.Block(i).oDDv) = False Then
                                                Dim bid As String = Chr(96 + i)
                                                ' Every block with an oDDv gets its value from the
                                                ' cache slot i-1 at position kTGT, in the column
                                                ' named by the same letter defined above.
                                                row(bid) = BAR5128_DBL(cursor)(i - 1)(kTGT)
                                            End If
                                        Next
                                        dataGrid.Rows.Add(row)
                                    End If
                                End If

                            Next
                        End If
                    End If
                Next
            Else
                Dim cntr As Int32 = 0
                ' Same export as the BEng branch, over BAR5064_DBL.
                For Each cursor In BAR5064_DBL.Keys
                    If InstatHcalcEX(cursor.Second, fldIDX, ValIDX, strValIDX) Then
                        If JarrModListTgt(cursor.First).InStatus Then
                            Dim iii As Int32 = cursor.First * oDDvTgt.h_FLD_NR + Jbase
                            For kTGT As Short = 0 To oDDvTgt.h_FLD_UB

                                If JarrModListTgt(cursor.First).SelJ(kTGT) = 1 Then
                                    ' check empty row
                                    Dim nonEmpty As Boolean = False
                                    For ii As Short = 1 To oLay.BlockNr
                                        If Not IsNothing(BAR5064_DBL(cursor)) AndAlso
                                        Not IsNothing(BAR5064_DBL(cursor).Item(ii - 1)(kTGT)) AndAlso
                                        BAR5064_DBL(cursor)(ii - 1)(kTGT) <> 0R Then
                                            nonEmpty = True
                                        End If
                                    Next

                                    If nonEmpty Then
                                        cntr += 1
                                        ' fill instat value for k-field
                                        InstatJcalcEX(oStm, oDDvTgt.iDDv, bCNJ, CNJ, kTGT, iii, fldIDX, ValIDX, strValIDX, oDDvTgt.Dims.nrd, oDDvTgt.Dims.nrj)

                                        Dim row = dataGrid.NewRow
                                        ' id
                                        row("ID") = cntr

                                        ' flds
                                        If UseCodes Then
                                            For i As Short = 1 To oDDvTgt.Dims.nrd
                                                row(headersFlds.Item(i - 1).Value) = ValIDX(i - 1)
                                            Next
                                        Else
                                            For i As Short = 1 To oDDvTgt.Dims.nrd
                                                row(headersFlds.Item(i - 1).Value) = strValIDX(i - 1)
                                            Next
                                        End If
                                        ' cubes
                                        For i As Short = 1 To oLay.BlockNr
                                            If IsNothing(oLay.Block(i).oDDv) = False Then
                                                Dim bid As String = Chr(96 + i)
                                                ' Same cache read as the BEng branch: slot i-1 at
                                                ' position kTGT, under the block's letter.
                                                row(bid) = BAR5064_DBL(cursor)(i - 1)(kTGT)
                                            End If
                                        Next
                                        dataGrid.Rows.Add(row)
                                    End If
                                End If

                            Next
                        End If
                    End If
                Next
            End If

            ' The table name (the target heading) is what Execute receives as its target.
            Dim oTgt As String = dataGrid.TableName
            ' Calc
            Dim blList As New List(Of String)
            Dim oDDvTgts As New List(Of DDvType)
            Dim cmd = oStm.EngAlg.UseCalcEXargs
            ' JOBtargetBlk is converted to an uppercase letter, so 2 gives "B". By default only
            ' that block is written back: blList holds "b" and oDDvTgts holds just the target.
            Dim blk As String = Chr(65 + oStm.SessionDTB.oJob.JOBtargetBlk - 1)
            Dim oWorkOnTarget As String = blk
            Dim oWriteBack As String = blk
            oDDvTgts.Add(oDDvTgt)
            blList.Add(blk.ToLower)
            ' Merge is detected case-insensitively anywhere in the args, and it switches the write
            ' mode from Replace to Merge.
            Dim bMerge As Boolean = oStm.EngAlg.UseCalcEXargs.ToLower.Contains("merge")

            ' The args can have the form command|blocks. For example, "X|ac" with target B gives
            ' cmd "X" and oWorkOnTarget "ACB". Blocks A, B and C, where they have a non-virtual
            ' oDDv, then go into blList and oDDvTgts in block order, and into oWriteBack as
            ' "a<TAB>b<TAB>c<TAB>".
            If oStm.EngAlg.UseCalcEXargs.Contains("|") Then
                cmd = oStm.EngAlg.UseCalcEXargs.Substring(0, oStm.EngAlg.UseCalcEXargs.IndexOf("|"))
                oWorkOnTarget = oStm.EngAlg.UseCalcEXargs.Substring(oStm.EngAlg.UseCalcEXargs.IndexOf("|") + 1).ToUpper
                ' The word MERGE must be removed because the selection tests single letters with
                ' Contains; otherwise its letters M, E, R and G would select those blocks.
                If bMerge Then oWorkOnTarget = oWorkOnTarget.Replace("MERGE", "")
                ' The job's target block is always among the write-back blocks, even if the list
                ' omits it.
                If oWorkOnTarget.Contains(blk) = False Then oWorkOnTarget &= blk
                oWriteBack = String.Empty
                oDDvTgts.Clear()
                blList.Clear()
                For i As Short = 1 To oStm.oLay.BlockNr
                    Dim ib = Chr(65 + i - 1)
                    If oWorkOnTarget.Contains(ib) AndAlso Not IsNothing(oLay.Block(i).oDDv) AndAlso oLay.Block(i).oDDv.IsVirtual = False Then
                        Dim id As String = Chr(96 + i)
                        blList.Add(id)
                        oWriteBack &= id & vbTab
                        oDDvTgts.Add(oLay.Block(i).oDDv)
                    End If
                Next
            End If

            ' Add Schema table
            Try
                ' The Schema table lists each block that has an oDDv, with its cube name and
                ' heading. It marks with "<-" the blocks whose letter appears in oWorkOnTarget.
                ' Any exception here is swallowed, so the DataSet may go to Execute without this
                ' table.
                Dim dbTB = New System.Data.DataTable("Schema")
                dbTB.Columns.Add("Block ID", System.Type.GetType("System.String"))
                dbTB.Columns.Add("CubeName", System.Type.GetType("System.String"))
                dbTB.Columns.Add("Heading", System.Type.GetType("System.String"))
                dbTB.Columns.Add("WriteBack", System.Type.GetType("System.String"))
                For r As Short = 1 To oLay.BlockNr
                    If IsNothing(oLay.Block(r).oDDv) = False Then
                        Dim row As System.Data.DataRow
                        row = dbTB.NewRow
                        Dim bid = Chr(96 + r)
                        row("Block ID") = bid
                        row("CubeName") = oLay.Block(r).oDDv.est
                        row("Heading") = oLay.Block(r).hdn
                        If (oWorkOnTarget).ToLower.Contains(Chr(96 + r)) Then row("WriteBack") = "<-"
                        dbTB.Rows.Add(row)
                    End If
                Next
                ds.Tables.Add(dbTB)
            Catch ex As Exception

            End Try

            ' Nothing is written back unless Execute returns True. The file below is built from
            ' dataGrid after Execute, so only values present in that table's columns at that point
            ' reach the cube.
            If CalcExtendedLogics.CalcEXlogicClass.Execute(ds, cmd, oTgt) Then
                Dim MyFileName As String = Path.GetTempFileName()
                ' write DATA
                Using sw As New StreamWriter(File.OpenWrite(MyFileName), New Text.UTF8Encoding(False), Z_Common.GetBufferSize(MyFileName))
                    ' Write the blockhead
                    Dim fields_RowData As String = String.Empty
                    ' The header line holds the dimension headings followed by oWriteBack,
                    ' matching the column order of the data lines.
                    For i As Short = 1 To oDDvTgt.Dims.nrd
                        fields_RowData &= headersFlds.Item(i - 1).Value & vbTab
                    Next
                    fields_RowData &= oWriteBack
                    sw.WriteLine(fields_RowData)
                    ' Parse the blocks
                    For i As Int32 = 0 To dataGrid.Rows.Count - 1
                        fields_RowData = String.Empty
                        Dim row As System.Data.DataRow = dataGrid.Rows(i)
                        Dim s As String
                        For ir As Short = 1 To oDDvTgt.Dims.nrd
                            ' With codes, the Int32 stored in the row is turned back into code
                            ' text: ENT(fld) is positioned with BIdxSeek and then read with
                            ' B_CodeGet.
                            If UseCodes Then
                                Dim fld As Short = oDDvTgt.Dims.DDe(ir)
                                Dim ix As Int32 = CType(row(headersFlds.Item(ir - 1).Value), Int32)
                                oStm.oDtb.ENT(fld).BIdxSeek(oStm, ix)
                                s = oStm.oDtb.ENT(fld).B_CodeGet(oStm)
                            Else
                                s = CType(row(headersFlds.Item(ir - 1).Value), String)
                            End If
                            fields_RowData &= s & vbTab
                        Next
                        ' Only the blList columns are written, in blList order, which is the same
                        ' order used for oWriteBack and the value fields of the read protocol.
                        For Each blListEl As String In blList
                            fields_RowData &= row(blListEl).ToString & vbTab
                        Next

                        sw.WriteLine(fields_RowData)
                    Next
                End Using
                dataGrid.Dispose()
                ds.Dispose()

                ' Write back section
                Dim mode = "Replace"
                If bMerge Then mode = "Merge"
                ' The read protocol describes the temp file as tab-separated with a header line.
                ' Dimension fields come first and then one value field per cube in oDDvTgts,
                ' matching the file's columns.
                Dim RP As New DReadProtocol With {.CSVmode = True, .CSVchar = vbTab, .HasHeaders = True}
                With RP
                    Dim i As Short
                    .TITLE = ds.DataSetName
                    ReDim .Field(oDDvTgt.Dims.nrd - 1 + oDDvTgts.Count)
                    For i = 0 To oDDvTgt.Dims.nrd - 1
                        .Field(i) = New DReadField
                        .Field(i).nidx = 0
                        ' camp is the 1-based file column, and start is set to the same number.
                        .Field(i).camp = i + 1
                        .Field(i).start = .Field(i).camp
                        .Field(i).width = 1
                        ' Dimension fields whose id is 10 or below are read as Date, and the rest
                        ' as Code.
                        If fldIDX(i) <= 10 Then
                            .Field(i).tipo = "Date"
                            .Field(i).mode = ""
                            .Field(i).name = oStm.oDtb.DDe(fldIDX(i)).nam
                        Else
                            .Field(i).tipo = "Code"
                            .Field(i).mode = ""
                            .Field(i).name = oStm.oDtb.DDe(fldIDX(i)).nam
                        End If
                    Next
                    ' Value fields continue after the dimensions. For example, with nrd = 3 and
                    ' two cubes, they are Field(3) and Field(4) with camp 4 and 5, each bound to
                    ' its cube's idx.
                    i = oDDvTgt.Dims.nrd - 1
                    For Each DDvTgtEL As DDvType In oDDvTgts
                        i += 1
                        .Field(i) = New DReadField
                        .Field(i).nidx = DDvTgtEL.idx
                        .Field(i).camp = i + 1
                        .Field(i).start = .Field(i).camp
                        .Field(i).width = 1
                        .Field(i).tipo = String.Empty
                        .Field(i).ope = 1
                        ' Every value field uses the same mode: Merge when the args asked for it,
                        ' Replace otherwise.
                        .Field(i).mode = mode
                        .Field(i).name = DDvTgtEL.nam
                    Next
                End With

                ' The reader loads the temp file into the cubes through RP, and the file is
                ' deleted once TReadGo returns.
                Dim engine As New THREADS.FRT(oStm, MyFileName, -1, False, False, True, False, RP, False, True, 0)
                engine.TReadGo()

                FileKill(MyFileName)
            End If
            ' When bUpToCNJ is set, each write-back cube that has a CNJ above zero is saved
            ' through its own CNJthreadClass.
            If bUpToCNJ Then
                For Each oDDvTgtEL As DDvType In oDDvTgts
                    If oDDvTgtEL.CNJ > 0 Then
                        Dim gThread As New THREADS.CNJthreadClass(oStm, oStm.oDtb.DDj(oDDvTgtEL.CNJ), False)
                        gThread.BEngCNJsave()
                    End If
                Next
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Without a map, one calculation runs, with priority EX, then evaluator, then spreadsheet.
        ''' With a map, the TEN_ equivalents run once for each iMap from 0 to MAPSnr0 inclusive,
        ''' using the same priority.
        ''' </summary>
        Public Sub GT1_Calc()
            If oDDvTgt.tenMode = MapModeEn.noMap Then
                If EngAlg.UseCalcEX Then
                    GT1_Calc_EX()
                ElseIf EngAlg.UseEvaluator Then
                    GT1_Calc_EV()
                Else
                    GT1_Calc_SS()
                End If
            Else
                For iMap As Int16 = 0 To oDDvTgt.oDtb.MAPSnr0
                    If EngAlg.UseCalcEX Then
                        TEN_Calc_EXiMap(iMap)
                    ElseIf EngAlg.UseEvaluator Then
                        TEN_Calc_EViMap(iMap)
                    Else
                        TEN_Calc_SSiMap(iMap)
                    End If
                Next
            End If
        End Sub
        ''' <summary>
        ''' For each selected position, binds the evaluator variables A, B, C and so on to the
        ''' blocks in slots before the target slot bTgt0; null cells are bound as 0. It then stores
        ''' formula.Value times f into the target slot. Blocks after the target are not bound.
        ''' </summary>
        Public Sub GT1_Calc_EV()
            Dim f As Int64 = 1
            Dim typ As Int32 = oDDvTgt.typ
            ' Tlt targets are scaled by 10000, so a formula result of 1.25 is stored as 12500;
            ' every other type is stored unscaled.
            If typ = eVarType.Tlt Then f = 10000

            If oDDvTgt.EngineBit = EngineBit.BEng Then
                For Each cursor In BAR5128_GT1.Keys
                    If InstatH(cursor.Second) Then
                        If JarrModListTgt(cursor.First).InStatus Then
                            For kTGT As Int16 = 0 To oDDvTgt.h_FLD_UB
                                If JarrModListTgt(cursor.First).SelJ(kTGT) = 1 Then
                                    For k1 As Int16 = 0 To bTgt0 - 1
                                        If IsNothing(BAR5128_GT1(cursor)(k1)(kTGT)) Then
                                            ' Chr(65 + k1) maps slot 0 to variable "A" and slot 2
                                            ' to "C".
                                            EngAlg.ev2.SetVariable(Chr(65 + k1), 0.0)
                                        Else
                                            EngAlg.ev2.SetVariable(Chr(65 + k1), BAR5128_GT1(cursor)(k1)(kTGT).TypeD)
                                        End If

                                    Next
                                    ' The target cell is created on first use, so cells that were
                                    ' absent in the cache get a value.
                                    If IsNothing(BAR5128_GT1(cursor)(bTgt0)(kTGT)) Then BAR5128_GT1(cursor)(bTgt0)(kTGT) = New BAR5dataType
                                    BAR5128_GT1(cursor)(bTgt0)(kTGT).TypeD = EngAlg.formula.Value * f
                                End If
                            Next
                        End If
                    End If
                Next
            Else
                ' Same evaluation as the BEng branch, over BAR5064_GT1.
                For Each cursor1 In BAR5064_GT1.Keys
                    If InstatH(cursor1.Second) Then
                        If JarrModListTgt(cursor1.First).InStatus Then
                            For kTGT As Int16 = 0 To oDDvTgt.h_FLD_UB
                                If JarrModListTgt(cursor1.First).SelJ(kTGT) = 1 Then
                                    For k1 As Int16 = 0 To bTgt0 - 1

                                        If IsNothing(BAR5064_GT1(cursor1)(k1)(kTGT)) Then
                                            EngAlg.ev2.SetVariable(Chr(65 + k1), 0.0)
                                        Else
                                            EngAlg.ev2.SetVariable(Chr(65 + k1), BAR5064_GT1(cursor1)(k1)(kTGT).TypeD)
                                        End If
                                    Next
                                    ' Target cell creation on first use, as in the BEng branch.
                                    If IsNothing(BAR5064_GT1(cursor1)(bTgt0)(kTGT)) Then BAR5064_GT1(cursor1)(bTgt0)(kTGT) = New BAR5dataType
                                    BAR5064_GT1(cursor1)(bTgt0)(kTGT).TypeD = EngAlg.formula.Value * f
                                End If
                            Next
                        End If
                    End If
                Next

            End If

        End Sub

        ''' <summary>
        ''' For each selected position, pushes every block other than bTgt whose tipo is not 2 into
        ''' SF cell (j, 0), typed by that block's oDDv typ. Type 5 goes in as text, 7 as a date and
        ''' anything else as a double. It then recalculates and reads cell (bTgt, 0) back into the
        ''' cache's target slot bTgt0.
        ''' </summary>
        Public Sub GT1_Calc_SS()
            Dim typ As Int32 = oDDvTgt.typ

            If oDDvTgt.EngineBit = EngineBit.BEng Then
                For Each cursor In BAR5128_GT1.Keys
                    If InstatH(cursor.Second) Then
                        If JarrModListTgt(cursor.First).InStatus Then
                            For kTGT As Short = 0 To oDDvTgt.h_FLD_UB
                                If JarrModListTgt(cursor.First).SelJ(kTGT) = 1 Then
                                    For j As Short = 1 To oLay.BlockNr
                                        If j <> bTgt AndAlso oLay.Block(j).tipo <> 2 Then
                                            Select Case oLay.Block(j).oDDv.typ
                                                Case 5
                                                    If IsNothing(BAR5128_GT1(cursor)(j - 1)(kTGT)) Then
                                                        ' Absent cells are sent as defaults: an empty string
                                                        ' for text, Date.MinValue for dates and 0.0 for
                                                        ' numbers.
                                                        EngAlg.SF.SetValue(j, 0, String.Empty)
                                                    Else
                                                        EngAlg.SF.SetValue(j, 0, BAR5128_GT1(cursor)(j - 1)(kTGT).TypeT1)
                                                    End If
                                                Case 7
                                                    If IsNothing(BAR5128_GT1(cursor)(j - 1)(kTGT)) Then
                                                        EngAlg.SF.SetValue(j, 0, Date.MinValue)
                                                    Else
                                                        EngAlg.SF.SetValue(j, 0, BAR5128_GT1(cursor)(j - 1)(kTGT).TypeG)
                                                    End If
                                                Case Else
                                                    If IsNothing(BAR5128_GT1(cursor)(j - 1)(kTGT)) Then
                                                        EngAlg.SF.SetValue(j, 0, 0.0)
                                                    Else
                                                        EngAlg.SF.SetValue(j, 0, BAR5128_GT1(cursor)(j - 1)(kTGT).TypeD)
                                                    End If
                                            End Select
                                        End If
                                    Next
                                    ' Recalculate must come after all the inputs are set and
                                    ' before the target is read; otherwise the target cell would
                                    ' reflect the previous position's inputs.
                                    EngAlg.SF.Recalculate()
                                    If IsNothing(BAR5128_GT1(cursor)(bTgt0)(kTGT)) Then BAR5128_GT1(cursor)(bTgt0)(kTGT) = New BAR5dataType
                                    Dim l As Int32
                                    ' The read-back uses the target block's own oDDv typ, so a
                                    ' text or date target fills TypeT1 or TypeG instead of TypeD.
                                    l = oLay.Block(bTgt).oDDv.typ
                                    Select Case l
                                        Case 5
                                            BAR5128_GT1(cursor)(bTgt0)(kTGT).TypeT1 = EngAlg.SF.GetValue(bTgt, 0)
                                        Case 7
                                            BAR5128_GT1(cursor)(bTgt0)(kTGT).TypeG = EngAlg.SF.GetValue(bTgt, 0)
                                        Case Else
                                            BAR5128_GT1(cursor)(bTgt0)(kTGT).TypeD = EngAlg.SF.GetValue(bTgt, 0)
                                    End Select
                                End If
                            Next
                        End If
                    End If
                Next
            Else
                ' Same spreadsheet pass as the BEng branch, over BAR5064_GT1.
                For Each cursor1 In BAR5064_GT1.Keys
                    If InstatH(cursor1.Second) Then
                        If JarrModListTgt(cursor1.First).InStatus Then
                            For kTGT As Short = 0 To oDDvTgt.h_FLD_UB
                                If JarrModListTgt(cursor1.First).SelJ(kTGT) = 1 Then
                                    For j As Short = 1 To oLay.BlockNr
                                        If j <> bTgt AndAlso oLay.Block(j).tipo <> 2 Then
                                            Dim l = oLay.Block(j).oDDv.typ
                                            Select Case l
                                                Case 5
                                                    If IsNothing(BAR5064_GT1(cursor1)(j - 1)(kTGT)) Then
                                                        EngAlg.SF.SetValue(j, 0, String.Empty)
                                                    Else
                                                        EngAlg.SF.SetValue(j, 0, BAR5064_GT1(cursor1)(j - 1)(kTGT).TypeT1)
                                                    End If
                                                Case 7
                                                    If IsNothing(BAR5064_GT1(cursor1)(j - 1)(kTGT)) Then
                                                        EngAlg.SF.SetValue(j, 0, Date.MinValue)
                                                    Else
                                                        EngAlg.SF.SetValue(j, 0, BAR5064_GT1(cursor1)(j - 1)(kTGT).TypeG)
                                                    End If
                                                Case Else
                                                    If IsNothing(BAR5064_GT1(cursor1)(j - 1)(kTGT)) Then
                                                        EngAlg.SF.SetValue(j, 0, 0.0)
                                                    Else
                                                        EngAlg.SF.SetValue(j, 0, BAR5064_GT1(cursor1)(j - 1)(kTGT).TypeD)
                                                    End If
                                            End Select
                                        End If
                                    Next
                                    ' As in the BEng branch, recalculation sits between setting
                                    ' the inputs and reading the target.
                                    EngAlg.SF.Recalculate()
                                    If IsNothing(BAR5064_GT1(cursor1)(bTgt0)(kTGT)) Then BAR5064_GT1(cursor1)(bTgt0)(kTGT) = New BAR5dataType
                                    Select Case oLay.Block(bTgt).oDDv.typ
                                        Case 5
                                            BAR5064_GT1(cursor1)(bTgt0)(kTGT).TypeT1 = EngAlg.SF.GetValue(bTgt, 0)
                                        Case 7
                                            BAR5064_GT1(cursor1)(bTgt0)(kTGT).TypeG = EngAlg.SF.GetValue(bTgt, 0)
                                        Case Else
                                            BAR5064_GT1(cursor1)(bTgt0)(kTGT).TypeD = EngAlg.SF.GetValue(bTgt, 0)
                                    End Select
                                End If
                            Next
                        End If
                    End If
                Next

            End If

        End Sub

#End Region


#Region "BITMAPS"

#End Region

    End Class

End Module
