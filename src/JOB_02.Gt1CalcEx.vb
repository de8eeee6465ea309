' Computes a target cube through an external calculation step and writes the result back into the
' board. GT1_Calc_EX copies each selected, non-empty cell of the BAR5128_GT1 or BAR5064_GT1 cache
' into a DataTable. That table has a column for each target dimension and one for each layout
' block. The method passes the DataSet to CalcEXlogicClass.Execute with the arguments from
' EngAlg.UseCalcEXargs. When Execute returns True, the table is exported to a tab-separated temp
' file and reloaded into the write-back cubes through a DReadProtocol and an FRT thread.
' InstatJcalcEX turns a flat cell position into per-dimension indexes and codes for each row, and
' CalcSelf picks the evaluator path or the other path.
Imports System.IO.Stream
Imports System.IO
Imports System.IO.StreamWriter
Imports System.Text
Imports System.Text.UTF8Encoding

Imports BoardUtilities

Imports BoardSharedStructures.ConstantsProvider
Imports BoardSharedStructures.StringsProvider

Imports Extreme
Imports Extreme.Mathematics
Imports Extreme.Mathematics.Curves
Imports Extreme.Mathematics.Algorithms
Imports Extreme.Statistics
Imports Extreme.Statistics.Distributions

Imports CalcExtendedLogics
Imports CalcExtendedLogics.CalcEXlogicClass
Imports CalcExtendedLogics.CalcEXsupportClass
Partial Public Module JOB_02
    Partial Public NotInheritable Class JLayClass

        ''' <summary>
        ''' Runs in a fixed order: build the input table, fill it from the cache, work out the
        ''' write-back blocks, run Execute, then export and reload. UseCalcEXargs is rewritten in
        ''' place with its '#' removed, so a later call in the same session sees no '#' and uses
        ''' code columns.
        ''' </summary>
        Sub GT1_Calc_EX()
            Dim wTyp As Short = oDDvTgt.typ

            ' pKeys pairs each target dimension's zero-based position with its trimmed name; that
            ' name is both the DataTable column and the exported file's header field.
            Dim pKeys As New Generic.List(Of KeyValuePair(Of Integer, String))
            Dim jKeys As New Generic.List(Of KeyValuePair(Of Integer, String))
            ' wEnts holds each target dimension's entity number; wSidx and wEcod are scratch
            ' buffers that InstatJcalcEX refills for every cell with that dimension's index and
            ' code.
            Dim wEnts(-1 + oDDvTgt.Dims.nrd) As Short
            Dim wSidx(-1 + oDDvTgt.Dims.nrd) As Integer
            Dim wEcod(-1 + oDDvTgt.Dims.nrd) As String

            Dim wGrandTotals(-1 + oLay.BlockNr) As Double

            For z As Short = 1 To oDDvTgt.Dims.nrd
                Dim w As Short = oDDvTgt.Dims.DDe(z)
                wEnts(z - 1) = w
                pKeys.Add(New KeyValuePair(Of Integer, String)(z - 1, oStm.oDtb.DDe(w).est.Trim))
            Next

            For z As Short = 1 To oLay.BlockNr
                jKeys.Add(New KeyValuePair(Of Integer, String)(z - 1, oLay.Block(z).hdn.Trim))
            Next

            ' A '#' anywhere in the arguments makes dimension columns hold integer indexes instead
            ' of codes; the marker is stripped from the stored string so Execute never receives
            ' it.
            Dim useCod As Boolean = oStm.EngAlg.UseCalcEXargs.Contains(Chr(35))
            oStm.EngAlg.UseCalcEXargs = oStm.EngAlg.UseCalcEXargs.Replace(Chr(35), "").Trim

            'Define dummy table for Validation 
            Dim dsIN As New System.Data.DataSet("Board DataFlow") : dsIN.Namespace = oStm.oUsr.UserName
            ' The input table is named after the target block's heading, and that name is handed
            ' to Execute as the table to work on.
            Dim bTgtName As String = oLay.Block(bTgt).hdn.Trim

            ' Columns are ID, then one per dimension named from pKeys, then one letter per block;
            ' Columns.Add throws DuplicateNameException if two dimensions share a name or one is
            ' named like a block letter.
            Dim dtIN As New System.Data.DataTable(bTgtName) : dtIN.Columns.Add("ID", Type.GetType("System.Int32"))
            For z As Short = 1 To oDDvTgt.Dims.nrd
                If useCod Then
                    dtIN.Columns.Add(pKeys(z - 1).Value, Type.GetType("System.Int32"))
                Else
                    dtIN.Columns.Add(pKeys(z - 1).Value, Type.GetType("System.String"))
                End If
            Next

            For x As Short = 1 To oLay.BlockNr

                If Not IsNothing(oLay.Block(x).oDDv) Then
                    ' Block x maps to lowercase letter Chr(96 + x), so block 1 is 'a' and block 3
                    ' is 'c'; the schema, the write-back list and the export use the same mapping.
                    Dim wCol As String = Chr(96 + x)
                    ' Blocks of any other type get no column here.
                    Select Case oLay.Block(x).typ
                        Case DTYPE.DECIMAL, DTYPE.NUMBER, DTYPE.CURRENCY, DTYPE.PERC
                            dtIN.Columns.Add(wCol, Type.GetType("System.Double"))
                        Case DTYPE.ALFA
                            dtIN.Columns.Add(wCol, Type.GetType("System.String"))
                        Case DTYPE.DATA
                            dtIN.Columns.Add(wCol, Type.GetType("System.DateTime"))
                    End Select
                End If
            Next

            dsIN.Tables.Add(dtIN)

            'Define de relation
            Dim nJCN As Short = oDDvTgt.CNJ
            ' useCnj selects JOBjarr128 in InstatJcalcEX only when the target has a link (CNJ
            ' above 0) and the linked DDj runs on the Decimal engine bit; otherwise JOBjarr064 is
            ' read.
            Dim useCnj As Boolean = False : If nJCN > 0 AndAlso oStm.oDtb.DDj(nJCN).EngineBit = EngineBit.Decimal Then useCnj = True

            'Define some helping variables for EngineBit64d  vs. EngineBit128
            Dim wINCR As Integer : wINCR = 0 : If nJCN > 0 Then wINCR = -1

            Dim bTemp As Boolean : bTemp = False

            ' Both branches run the same loop over different caches, BAR5128_GT1 for the Decimal
            ' engine bit and BAR5064_GT1 otherwise; a change to one branch has to be mirrored in
            ' the other.
            If oDDvTgt.EngineBit = EngineBit.Decimal Then
                Dim iDidx As Integer = 0
                For Each val As TypedPairFast(Of Integer, Decimal) In BAR5128_GT1.Keys
                    ' A key is skipped when InstatHcalcEX returns False for its second part or
                    ' when its JarrModListTgt entry is not in status.
                    If InstatHcalcEX(val.Second, wEnts, wSidx, wEcod) Then
                        If JarrModListTgt(val.First).InStatus Then
                            ' iJini is the flat position of field 0 for this key; e.g. key 2,
                            ' h_FLD_NR 12 and no link give 24, so field 3 reaches entity index 3 +
                            ' 24 + 1 = 28.
                            Dim iJini As Integer = val.First * CInt(oDDvTgt.h_FLD_NR) + wINCR
                            For j As Short = 0 To oDDvTgt.h_FLD_UB
                                If JarrModListTgt(val.First).SelJ(j) = 1 Then

                                    'InsertValidation:
                                    ' verify that at least one value is present

                                    Dim bHasBarValue As Boolean = False
                                    ' A row is added only if some block holds a value for this
                                    ' field: non-empty text, a date other than Date.MinValue, or a
                                    ' non-zero number. Every block is checked, including blocks
                                    ' without a cube.
                                    For iB As Short = 1 To oLay.BlockNr
                                        If Not IsNothing(BAR5128_GT1(val)) Then
                                            If Not IsNothing(BAR5128_GT1(val)(iB - 1)(j)) Then
                                                Select Case oLay.Block(iB).typ
                                                    Case DTYPE.ALFA
                                                        If Not String.IsNullOrEmpty(BAR5128_GT1(val)(iB - 1)(j).TypeT1) Then
                                                            bHasBarValue = True
                                                        End If
                                                    Case DTYPE.DATA
                                                        If BAR5128_GT1(val)(iB - 1)(j).TypeG <> Date.MinValue Then
                                                            bHasBarValue = True
                                                        End If
                                                    Case Else
                                                        If BAR5128_GT1(val)(iB - 1)(j).TypeD <> 0 Then
                                                            bHasBarValue = True
                                                        End If
                                                End Select
                                            End If
                                        End If
                                    Next
                                    ' bHasBarValue can only become True when BAR5128_GT1(val)
                                    ' exists, so the fill loop below indexes it without checking
                                    ' the outer entry.
                                    If bHasBarValue Then
                                        ' ID numbers the rows 1, 2, 3 in insertion order across
                                        ' all keys.
                                        iDidx += 1
                                        ' Decodes position j + iJini into wSidx and wEcod before
                                        ' they are copied into the row; moving this after the copy
                                        ' would store the previous cell's coordinates.
                                        InstatJcalcEX(oStm, oDDvTgt.iDDv, useCnj, nJCN, j, iJini, wEnts, wSidx, wEcod, oDDvTgt.Dims.nrd, oDDvTgt.Dims.nrj)

                                        Dim DR = dtIN.NewRow()
                                        DR.Item("ID") = iDidx
                                        ' With '#' the row stores the integer index; otherwise it
                                        ' stores the code. The export turns indexes back into
                                        ' codes.
                                        If useCod Then
                                            For y As Short = 1 To oDDvTgt.Dims.nrd
                                                DR.Item(pKeys(y - 1).Value) = wSidx(y - 1)
                                            Next
                                        Else
                                            For y As Short = 1 To oDDvTgt.Dims.nrd
                                                DR.Item(pKeys(y - 1).Value) = wEcod(y - 1)
                                            Next
                                        End If

                                        For x As Short = 1 To oLay.BlockNr
                                            If Not IsNothing(oLay.Block(x).oDDv) Then
                                                Dim wCol As String = Chr(96 + x)
                                                ' Missing cache entries become an empty string,
                                                ' Date.MinValue or 0 according to block type, so
                                                ' each block column receives a value of its own
                                                ' type.
                                                Select Case oLay.Block(x).typ
                                                    Case DTYPE.ALFA
                                                        If IsNothing(BAR5128_GT1(val)(x - 1)(j)) Then
                                                            DR.Item(wCol) = String.Empty
                                                        Else
                                                            DR.Item(wCol) = BAR5128_GT1(val)(x - 1)(j).TypeT1
                                                        End If

                                                    Case DTYPE.DATA
                                                        If IsNothing(BAR5128_GT1(val)(x - 1)(j)) Then
                                                            DR.Item(wCol) = Date.MinValue
                                                        Else
                                                            DR.Item(wCol) = BAR5128_GT1(val)(x - 1)(j).TypeG
                                                        End If
                                                    Case Else
                                                        If IsNothing(BAR5128_GT1(val)(x - 1)(j)) Then
                                                            DR.Item(wCol) = 0
                                                        Else
                                                            DR.Item(wCol) = BAR5128_GT1(val)(x - 1)(j).TypeD
                                                        End If

                                                End Select
                                            End If
                                        Next x

                                        dtIN.Rows.Add(DR)
                                    End If
                                End If
                            Next

                        End If
                    End If
                Next

            Else
                ' Same steps as the Decimal branch, with Double keys and BAR5064_GT1.
                Dim iDidx As Integer = 0
                For Each val As TypedPairFast(Of Integer, Double) In BAR5064_GT1.Keys
                    If InstatHcalcEX(val.Second, wEnts, wSidx, wEcod) Then

                        If JarrModListTgt(val.First).InStatus Then
                            Dim iJini As Integer = val.First * CInt(oDDvTgt.h_FLD_NR) + wINCR
                            For j As Short = 0 To oDDvTgt.h_FLD_UB
                                If JarrModListTgt(val.First).SelJ(j) = 1 Then
                                    Dim bHasBarValue As Boolean = False
                                    For iB As Short = 1 To oLay.BlockNr
                                        If Not IsNothing(BAR5064_GT1(val)) Then
                                            If Not IsNothing(BAR5064_GT1(val)(iB - 1)(j)) Then
                                                Select Case oLay.Block(iB).typ
                                                    Case DTYPE.ALFA
                                                        If Not String.IsNullOrEmpty(BAR5064_GT1(val)(iB - 1)(j).TypeT1) Then
                                                            bHasBarValue = True
                                                        End If
                                                    Case DTYPE.DATA
                                                        If BAR5064_GT1(val)(iB - 1)(j).TypeG <> Date.MinValue Then
                                                            bHasBarValue = True
                                                        End If
                                                    Case Else
                                                        If BAR5064_GT1(val)(iB - 1)(j).TypeD <> 0 Then
                                                            bHasBarValue = True
                                                        End If
                                                End Select
                                            End If
                                        End If
                                    Next
                                    ' As above, a row is written only when at least one block has
                                    ' a value for field j.
                                    If bHasBarValue Then
                                        iDidx += 1
                                        ' Must run before the dimension columns are filled, for
                                        ' the same reason as in the Decimal branch.
                                        InstatJcalcEX(oStm, oDDvTgt.iDDv, useCnj, nJCN, j, iJini, wEnts, wSidx, wEcod, oDDvTgt.Dims.nrd, oDDvTgt.Dims.nrj)

                                        Dim DR = dtIN.NewRow()
                                        DR.Item("ID") = iDidx
                                        If useCod Then
                                            For y As Short = 1 To oDDvTgt.Dims.nrd
                                                DR.Item(pKeys(y - 1).Value) = wSidx(y - 1)
                                            Next
                                        Else
                                            For y As Short = 1 To oDDvTgt.Dims.nrd
                                                DR.Item(pKeys(y - 1).Value) = wEcod(y - 1)
                                            Next
                                        End If

                                        For x As Short = 1 To oLay.BlockNr
                                            If Not IsNothing(oLay.Block(x).oDDv) Then
                                                Dim wCol As String = Chr(96 + x)
                                                Select Case oLay.Block(x).typ
                                                    Case DTYPE.ALFA
                                                        If IsNothing(BAR5064_GT1(val)(x - 1)(j)) Then
                                                            DR.Item(wCol) = String.Empty
                                                        Else
                                                            DR.Item(wCol) = BAR5064_GT1(val)(x - 1)(j).TypeT1
                                                        End If
                                                    Case DTYPE.DATA
                                                        If IsNothing(BAR5064_GT1(val)(x - 1)(j)) Then
                                                            DR.Item(wCol) = Date.MinValue
                                                        Else
                                                            DR.Item(wCol) = BAR5064_GT1(val)(x - 1)(j).TypeG
                                                        End If
                                                    Case Else
                                                        If IsNothing(BAR5064_GT1(val)(x - 1)(j)) Then
                                                            DR.Item(wCol) = 0
                                                        Else
                                                            DR.Item(wCol) = BAR5064_GT1(val)(x - 1)(j).TypeD
                                                        End If
                                                End Select
                                            End If
                                        Next
                                        dtIN.Rows.Add(DR)
                                    End If
                                End If
                            Next

                        End If
                    End If
                Next

            End If

            ' oDDvSource and oDDvList stay in step: entry k of the cube list is loaded from the
            ' column named by entry k of the letter list, and sRedim puts the header in the same
            ' order.
            Dim oDDvList As New Generic.List(Of String)
            Dim oDDvSource As New Generic.List(Of TYPES_DB.DDvType)

            'Define PreExistent table
            Dim useCalcEXargs As String = oStm.EngAlg.UseCalcEXargs
            ' The job's target block number becomes an uppercase letter, e.g. block 2 gives 'B';
            ' by default only that block is written back.
            Dim wBotLetter As String = Chr(65 + CInt(oStm.SessionDTB.oJob.JOBtargetBlk) - 1)

            Dim sDDeTemp As String : sDDeTemp = wBotLetter
            Dim sRedim As String : sRedim = wBotLetter.ToLower & vbTab

            oDDvSource.Add(oDDvTgt)
            oDDvList.Add(wBotLetter.ToLower)

            ' 'merge' anywhere in the arguments, in any letter case, makes the reload merge
            ' instead of replace.
            Dim bMerge As Boolean = oStm.EngAlg.UseCalcEXargs.ToLower.Contains("merge")

            ' Arguments shaped 'args|letters' are split: the part before '|' goes to Execute, the
            ' rest lists block letters to write back. E.g. 'x|ac' with target block 2 gives
            ' Execute 'x' and letters 'ACB'.
            If oStm.EngAlg.UseCalcEXargs.Contains("|") Then

                useCalcEXargs = oStm.EngAlg.UseCalcEXargs.Substring(0, oStm.EngAlg.UseCalcEXargs.IndexOf("|"))
                sDDeTemp = oStm.EngAlg.UseCalcEXargs.Substring(oStm.EngAlg.UseCalcEXargs.IndexOf("|") + 1).ToUpper
                If bMerge Then
                    ' Removing 'MERGE' keeps its letters from selecting blocks.
                    sDDeTemp = sDDeTemp.Replace("MERGE", "")
                End If
                If Not sDDeTemp.Contains(wBotLetter) Then
                    sDDeTemp += wBotLetter
                End If

                ' The lists are rebuilt by scanning blocks in order, so written columns follow
                ' block order rather than the order the letters were typed.
                sRedim = String.Empty
                oDDvSource.Clear()
                oDDvList.Clear()

                For i As Short = 1 To oStm.oLay.BlockNr
                    'define source list for DD
                    Dim wLCH As Char : wLCH = Chr(65 + i - 1)
                    If sDDeTemp.Contains(wLCH) Then
                        ' Blocks without a cube or with a virtual cube are dropped even when
                        ' listed, including the target block.
                        If Not IsNothing(oLay.Block(i).oDDv) AndAlso Not oLay.Block(i).oDDv.IsVirtual Then

                            Dim wBotLetterCol As String = Chr(96 + i)

                            oDDvList.Add(wBotLetterCol)
                            sRedim &= wBotLetterCol & vbTab
                            oDDvSource.Add(oLay.Block(i).oDDv)
                        End If
                    End If
                Next

            End If
            'v.4891 add writeback field to schema

            Try
                ' The Schema table gives Execute each block's letter, cube name and heading, and
                ' marks the blocks named in sDDeTemp with '<-'.
                Dim schTab As New DataTable("Schema")
                schTab.Columns.Add("Block ID", Type.GetType("System.String"))
                schTab.Columns.Add("CubeName", Type.GetType("System.String"))
                schTab.Columns.Add("Heading", Type.GetType("System.String"))
                schTab.Columns.Add("WriteBack", Type.GetType("System.String"))

                For i As Short = 1 To oLay.BlockNr
                    If Not IsNothing(oLay.Block(i).oDDv) Then


                        Dim schRow As DataRow = schTab.NewRow

                        Dim wBlockLit As String = Chr(96 + i)
                        schRow("Block ID") = wBlockLit
                        schRow("CubeName") = oLay.Block(i).oDDv.est
                        schRow("Heading") = oLay.Block(i).hdn
                        ' Tests sDDeTemp rather than oDDvList, so a listed block is marked even if
                        ' its cube is virtual and it is left out of the write-back.
                        If sDDeTemp.ToLower.Contains(Chr(96 + i)) Then
                            schRow("WriteBack") = "<-"
                        End If

                        schTab.Rows.Add(schRow)

                    End If
                Next

                ' Any exception while building the schema is swallowed, and Execute then runs
                ' without the Schema table.
                dsIN.Tables.Add(schTab)
            Catch ex As Exception

            End Try
            Dim wTableName As String = dtIN.TableName

            ' When Execute returns False nothing is written back and no temp file is created.
            If CalcExtendedLogics.CalcEXlogicClass.Execute(dsIN, useCalcEXargs, wTableName) Then

                ' GetTempFileName creates an empty file and returns its name; the file is deleted
                ' after the reload.
                Dim wFileName As String = System.IO.Path.GetTempFileName()

                'export file with calculated data
                Using sw As New StreamWriter(File.OpenWrite(wFileName), New UTF8Encoding(False), Z_Common.GetBufferSize(wFileName))

                    Dim newRecord As String = String.Empty
                    ' The header holds dimension names followed by the write-back letters from
                    ' sRedim, matching the column order of each data line.
                    For i As Short = 1 To oDDvTgt.Dims.nrd
                        newRecord &= pKeys(i - 1).Value & vbTab
                    Next

                    newRecord = newRecord & sRedim
                    sw.WriteLine(newRecord)

                    ' Rows are read after Execute, so whatever Execute left in dtIN is what gets
                    ' exported.
                    For ig As Integer = 0 To dtIN.Rows.Count - 1
                        Dim row As DataRow : row = dtIN.Rows(ig)
                        newRecord = String.Empty
                        For i As Short = 1 To oDDvTgt.Dims.nrd ' for each dimension 


                            Dim sDDe As String
                            'v.2.4.9.6 reset r4s properly with CSV inputs
                            If useCod Then
                                ' An index becomes a code by seeking the entity to that index and
                                ' then reading its current code; the two calls must stay in this
                                ' order.
                                Dim s As Short = oDDvTgt.Dims.DDe(i)
                                Dim sIdx As Integer = CInt(row(pKeys(i - 1).Value))
                                oStm.oDtb.ENT(s).BIdxSeek(oStm, sIdx)
                                sDDe = oStm.oDtb.ENT(s).B_CodeGet(oStm)
                            Else
                                sDDe = row(pKeys(i - 1).Value)
                            End If
                            newRecord &= sDDe & vbTab
                        Next i


                        ' Values are looked up by letter, so Execute has to leave a column in dtIN
                        ' for every entry of oDDvList.
                        If bMerge Then
                            For Each i As String In oDDvList
                                newRecord &= row(i).ToString & vbTab
                            Next i
                        Else
                            For Each x As String In oDDvList
                                newRecord &= row(x).ToString & vbTab
                            Next x
                        End If

                        sw.WriteLine(newRecord)
                    Next ig
                End Using

                ' Both objects are disposed once the file is written; only dsIN.DataSetName is
                ' read from them afterwards.
                dtIN.Dispose()
                dsIN.Dispose()

                'Call a T_READ

                Dim oMode As String = "Replace"
                If bMerge Then oMode = "Merge"

                Dim oProtocol As New DReadProtocol
                With oProtocol
                    .CSVmode = True
                    .CSVchar = Chr(9)
                    .HasHeaders = True
                    .TITLE = dsIN.DataSetName
                    ' One field per dimension, then one per write-back cube, matching the file's
                    ' columns; camp is the 1-based column number.
                    ReDim .Field(-1 + oDDvTgt.Dims.nrd + oDDvSource.Count)

                    'impongo, per job, variabili richieste

                    Dim i As Short
                    For i = 0 To oDDvTgt.Dims.nrd - 1
                        .Field(i) = New DReadField
                        With .Field(i)
                            .nidx = 0 : .camp = i + 1 : .start = .camp : .width = 1
                            ' Dimensions whose entity number is 10 or less are declared as Date
                            ' fields, all others as Code fields.
                            If wEnts(i) <= 10 Then
                                .tipo = "Date"
                                .mode = String.Empty
                                .name = oStm.oDtb.DDe(wEnts(i)).nam
                            Else
                                .tipo = ("Code")
                                .mode = String.Empty
                                .name = oStm.oDtb.DDe(wEnts(i)).nam
                            End If
                        End With
                    Next


                    ' i carries on from the last dimension field, so the first cube takes column
                    ' nrd + 1.
                    i = oDDvTgt.Dims.nrd - 1
                    For Each oDDv In oDDvSource
                        i += 1

                        .Field(i) = New DReadField
                        With .Field(i)

                            ' Each value field targets its cube by idx and replaces or merges
                            ' according to oMode.
                            .nidx = oDDv.idx

                            .camp = i + 1 : .start = .camp : .width = 1
                            .tipo = String.Empty
                            .ope = CStr(DREAD.Replace)
                            .mode = oMode
                            .name = oDDv.nam
                        End With

                    Next
                End With

                ' Reloads the temp file through an FRT thread with the protocol built above; the
                ' file is deleted only after TReadGo returns.
                Dim oTR As New THREADS.FRT(oStm, wFileName, -1, False, False, True, False, oProtocol, False, True, 0)
                oTR.TReadGo()

                Z_Users.FileKill(wFileName)
            End If
            'v.4.4
            If bTemp Then
                For Each oDDv As TYPES_DB.DDvType In oDDvSource
                    If oDDv.CNJ > 0 Then
                        'Save CNJ
                        Dim oCNJ = New THREADS.CNJthreadClass(oStm, oStm.oDtb.DDj(oDDv.CNJ), False)
                        oCNJ.BEngCNJsave()
                    End If
                Next
            End If


        End Sub

        ''' <summary>
        ''' Fills wSidx and wEcod for the cell at position f + Jini + 1 and always returns True.
        ''' Without a link (iDDj 0), that position is the first dimension's index. With a link, it
        ''' addresses JOBjarr128 or JOBjarr064, and the stored value is split into one index per
        ''' linked dimension.
        ''' </summary>
        Private Function InstatJcalcEX(oStm As COMMON_TYPES_NET.oStmType, ByRef wDDv As Short, JarrEngine128 As Boolean, ByRef iDDj As Short, ByRef f As Short, ByRef Jini As Integer, ByRef wEnts() As Short, ByRef wSidx() As Integer, ByRef wEcod() As String, ByRef wNrd As Short, ByRef wNrj As Short) As Boolean

            If iDDj = 0 Then
                Dim dec As Decimal : dec = New Decimal(f + Jini + 1)
                Dim w As Short = wEnts(0)

                ' Seeking the entity to the index first is what makes B_CodeGet return that
                ' index's code.
                oStm.oDtb.ENT(w).BIdxSeek(oStm, CInt(dec))


                wSidx(0) = CInt(dec)
                wEcod(0) = oStm.oDtb.ENT(w).B_CodeGet(oStm)
            Else
                Dim jDecIdx As Decimal
                If JarrEngine128 Then
                    ' The arrays are chunked by K_JARR: the quotient of the position picks the
                    ' chunk and the remainder picks the slot within it.
                    jDecIdx = JOBjarr128((f + Jini + 1) \ COMMON_GEN.K_JARR)((f + Jini + 1) Mod COMMON_GEN.K_JARR)
                Else
                    jDecIdx = JOBjarr064((f + Jini + 1) \ COMMON_GEN.K_JARR)((f + Jini + 1) Mod COMMON_GEN.K_JARR)
                End If

                'Decomposing wJdec(f)  = jDecIdx
                Dim dec, decDiv As Decimal
                decDiv = 0

                ' Mixed-radix split from the last linked dimension down. E.g. dmk(1) 1, dmk(2) 10
                ' and value 37: d=2 gives 3 + 1 = 4; d=1 takes remainder 7 and gives 7 + 1 = 8.
                For d As Short = wNrj To 1 Step -1


                    Dim w As Short : w = wEnts(d - 1)
                    If decDiv = 0 Then
                        ' The first dimension handled uses the whole value divided by its
                        ' multiplier; the + 1 makes every index 1-based.
                        dec = Math.Truncate(jDecIdx / oStm.oDtb.DDj(iDDj).Dims.dmk(d)) + 1
                        decDiv = oStm.oDtb.DDj(iDDj).Dims.dmk(d)


                    Else
                        ' These two lines take the value modulo the previous multiplier, leaving
                        ' the part that lower dimensions still have to split.
                        dec = Math.Truncate(jDecIdx / decDiv)
                        dec = jDecIdx - dec * decDiv
                        decDiv = oStm.oDtb.DDj(iDDj).Dims.dmk(d)
                        dec = Math.Truncate(dec / decDiv) + 1

                    End If
                    dec = Math.Truncate(dec)

                    oStm.oDtb.ENT(w).BIdxSeek(oStm, CInt(dec))


                    ' Only slots 0 to wNrj - 1 are written here; slots from wNrj up are left as
                    ' they were.
                    wSidx(d - 1) = CInt(dec)
                    wEcod(d - 1) = oStm.oDtb.ENT(w).B_CodeGet(oStm)

                Next

            End If

            Return True

        End Function

        ''' <summary>
        ''' Dispatches on EngAlg.UseEvaluator: CalcSelf_EV when it is set, CalcSelf_SS otherwise.
        ''' </summary>
        Public Sub CalcSelf()
            If EngAlg.UseEvaluator Then
                CalcSelf_EV()
            Else
                CalcSelf_SS()
            End If
        End Sub

#Region "GT1template MultiThread Performance Junk"

#End Region

#Region "Modifiers Layer and LENS Class"

#End Region

    End Class
End Module
