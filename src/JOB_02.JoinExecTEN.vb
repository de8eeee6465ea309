' Joins two source blocks of a layout into a third target block, then stores the result per map in
' nested dictionaries. JoinExecTEN loads each block's metadata and join table, matches block 2's
' dimensions against block 1 and indexes block 2's rows by their shared values. For each block-1
' row it then emits one target row per matching block-2 row, with a value computed as A*B or by
' the block-3 formula. JoinExecTEN_Do runs JoinExecTEN_DoDoTENiMapDo as one task per map, and each
' task fills its own BAR5TEN entry. The target is then saved, and the Finally block drops every
' block's JoinTable whatever the outcome.
Imports BoardSharedStructures
Imports BoardUtilities

Partial Public Module JOB_02

    Partial Public NotInheritable Class JLayClass


        ''' <summary>
        ''' Returns True only after the join and the saves complete. An empty source, a dimension
        ''' mismatch or any exception returns False. DDeSelA is passed unchanged to each block's
        ''' JoinBlockTable.
        ''' </summary>
        Public Function JoinExecTEN(ByVal DDeSelA As Generic.Dictionary(Of Short, Byte())) As Boolean

            '----------------------------------------------------------------------
            '2. metadata consistency check
            '----------------------------------------------------------------------
            'that target Block exists
            '----------------------------------------------------------------------
            Try

                Dim key As String = "Computing"
                ' key is the progress label, built from the translated words "Computing" and
                ' "Version" plus the target's est and ver; every ProgressDataRead call below
                ' reuses it.
                key = Means(key) & " <" & Trim(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).est) & " - "
                key &= Means("Version") & " " & oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).ver & ">"

                ProgressDataRead(oStm, 5, key)
                '----------------------------------------------------------------------
                'that target Block exists
                'reads AFF of 2 blocks
                Dim NoDimsCMPmap1 As Integer = 0
                Dim NoDimsCMPmap2 As Integer = 0
                ' Blocks with DDv 0 are skipped. A virtual block uses its in-memory oDDv, and any
                ' other block reuses an attached oDDv. Otherwise the metadata is fetched from
                ' oStm.oDtb and cached on the block, which later code reads as Block(i).oDDv.
                For i As Short = 1 To oStm.oLay.BlockNr
                    If oStm.oLay.Block(i).DDv > 0 Then
                        Dim oDDvTmp As DDvType
                        'if block is virtual load if from memory of program
                        If oStm.oLay.Block(i).IsVirtual Then
                            oDDvTmp = oStm.oLay.Block(i).oDDv
                            'only blocks the metadata is loaded now
                        ElseIf Not IsNothing(oStm.oLay.Block(i).oDDv) Then
                            oDDvTmp = oStm.oLay.Block(i).oDDv
                        Else
                            oDDvTmp = oStm.oDtb.DDv(oStm.oLay.Block(i).DDv)
                            oStm.oLay.Block(i).oDDv = oDDvTmp
                        End If
                        ' BAR5Load runs before JoinBlockTable, and the per-map JoinTable rows read
                        ' below come from these calls.
                        oDDvTmp.BAR5Load(oStm, False)
                        oDDvTmp.BAR5TEN.JoinBlockTable(oStm, i, DDeSelA)
                    End If
                Next


                'reads ARRs of both blocks
                Dim MapNr As Short = oStm.oDtb.MAPSnr0
                ' Maps run from 0 to MAPSnr0 inclusive, and the totals count rows across all maps.
                ' An early Return False still passes through Finally, which clears the join
                ' tables.
                For MapNr0 As Short = 0 To MapNr
                    NoDimsCMPmap1 += oStm.oLay.Block(1).JoinTable(MapNr0).ARRs.Count
                    NoDimsCMPmap2 += oStm.oLay.Block(2).JoinTable(MapNr0).ARRs.Count
                Next
                'in some cases that id dimensione combination have no elements
                'in MAP combination
                If NoDimsCMPmap1 = 0 Then Return False
                If NoDimsCMPmap2 = 0 Then Return False

                '----------------------------------------------------------------------
                'if Formula not of IN1*IN2 type
                '----------------------------------------------------------------------
                ProgressDataRead(oStm, 10, key)
                ' Spaces are removed and the text lowered, so "A * B " becomes "a*b" and takes the
                ' plain product at the multiply step. Anything else, such as "A+B", goes through
                ' EngAlg.
                Dim UseEvaluator As Boolean = (oStm.oLay.Block(3).alg.Replace(" ", "").Trim.ToLower <> "a*b")
                Dim oDDvBl1 As DDvType = oStm.oLay.Block(1).oDDv
                Dim oDDvBl2 As DDvType = oStm.oLay.Block(2).oDDv
                Dim oDDvBl3 As DDvType = oStm.oLay.Block(3).oDDv

                'for each map combination elaborates ARRs3 & VALs3
                Dim ARRs1(MapNr) As Generic.List(Of Integer())
                Dim VALs1(MapNr) As Generic.List(Of Double)
                Dim ARRs2(MapNr) As Generic.List(Of Integer())
                Dim VALs2(MapNr) As Generic.List(Of Double)

                ' ARRs3 and VALs3 hold the same list objects as block 3's JoinTable, so the Clear
                ' calls below empty those lists themselves.
                Dim ARRs3(MapNr) As Generic.List(Of Integer())
                Dim VALs3(MapNr) As Generic.List(Of Double)



                For MapNr0 As Short = 0 To MapNr
                    ARRs1(MapNr0) = oStm.oLay.Block(1).JoinTable(MapNr0).ARRs
                    VALs1(MapNr0) = oStm.oLay.Block(1).JoinTable(MapNr0).VALs

                    ARRs2(MapNr0) = oStm.oLay.Block(2).JoinTable(MapNr0).ARRs
                    VALs2(MapNr0) = oStm.oLay.Block(2).JoinTable(MapNr0).VALs

                    ARRs3(MapNr0) = oStm.oLay.Block(3).JoinTable(MapNr0).ARRs
                    VALs3(MapNr0) = oStm.oLay.Block(3).JoinTable(MapNr0).VALs
                Next

                '----------------------------------------------------------------------
                'arrange targetDDc()
                oDDvTgt = oDDvBl3
                ' oDDvTgt and nrdTgt are class fields that JoinExecTEN_DoDoTENiMapDo also reads,
                ' so they must be set before JoinExecTEN_Do runs.
                nrdTgt = oDDvTgt.Dims.nrd
                '----------------------------------------------------------------------
                If oDDvTgt.CNJ > 0 Then
                    oCnjTgt = oStm.oDtb.DDj(oDDvTgt.CNJ)
                    Dim IdxMaxTgt As Integer = oCnjTgt.IdxMax
                End If
                Dim oDDvBl1_2 As DDvType = oStm.oDtb.DDv(oStm.oLay.Block(2).DDv)
                '----------------------------------------------------------------------
                Dim NoEqDims As Short = 0
                Dim ListOfE1 As New HashSet(Of Short)
                Dim ListOfD2 As New HashSet(Of Short)
                Dim InPos As New Generic.Dictionary(Of Short, Short)
                Dim OutPosFreeblock1 As Short = -1
                Dim OutPosFree As Short = -1
                ' InPos maps a zero-based block-1 position to the block-2 position with the same
                ' element code. An unmatched block-2 dimension leaves its block-2 position in
                ' OutPosFreeblock1 and its block-3 position in OutPosFree. Example: block 1
                ' [E5,E7], block 2 [E7,E9] and block 3 [E5,E7,E9] give InPos(1)=0, NoEqDims=1,
                ' OutPosFreeblock1=1 and OutPosFree=2.
                For D As Short = 1 To oDDvBl2.Dims.nrd
                    Dim Ex2 As Short = oDDvBl2.Dims.DDe(D)
                    Dim bl2D1Eq As Boolean = False
                    For D1 As Short = 1 To oDDvBl1.Dims.nrd
                        If Ex2 = oDDvBl1.Dims.DDe(D1) Then

                            ' Add throws if one block-1 position matches twice, and the Catch then
                            ' returns False.
                            InPos.Add(D1 - 1, D - 1)
                            bl2D1Eq = True


                            NoEqDims += 1
                            ListOfE1.Add(Ex2)
                            ListOfD2.Add(D)
                        End If
                    Next
                    If Not bl2D1Eq Then
                        OutPosFreeblock1 = D - 1

                        For D3 As Short = 1 To oDDvBl3.Dims.nrd
                            If oDDvBl3.Dims.DDe(D3) = Ex2 Then
                                OutPosFree = D3 - 1
                            End If
                        Next

                    End If
                Next
                If OutPosFreeblock1 < 0 Then Return False
                If OutPosFree < 0 Then Return False
                ' Exactly one block-2 dimension may be free. For example, three dimensions with
                ' two shared passes, while three with one shared returns False.
                If NoEqDims <> oDDvBl1_2.Dims.nrd - 1 Then Return False

                Dim InPos32DDvTgt As New Generic.Dictionary(Of Short, Short)
                ' Maps each block-1 position to its block-3 position. The target-row loop looks up
                ' every block-1 position, so a block-1 dimension missing from block 3 raises
                ' KeyNotFoundException, which ends in False.
                For D1 As Short = 1 To oDDvBl1.Dims.nrd
                    Dim Ex1 As Short = oDDvBl1.Dims.DDe(D1)
                    For D3 As Short = 1 To oDDvBl3.Dims.nrd
                        If Ex1 = oDDvBl3.Dims.DDe(D3) Then
                            InPos32DDvTgt.Add(D1 - 1, D3 - 1)

                        End If
                    Next
                Next

                ' Index of block-2 rows keyed by their shared-dimension values. Each lookup builds
                ' a fresh key array, so matching depends on the comparer constructed with
                ' NoEqDims.
                Dim BAR5TEN_map As Generic.Dictionary(Of UInt32(), Generic.List(Of TypedPairFast(Of Integer, Double))) _
        = New Generic.Dictionary(Of UInt32(), Generic.List(Of TypedPairFast(Of Integer, Double)))(New Z_TestUtils.BoxEqualityComparerARRAY(NoEqDims))
                ' Rows from every map go into one index, so a block-1 row of any map pairs with
                ' block-2 rows from all maps.
                For MapNr0_i As Short = 0 To MapNr
                    For ARRsKey As Integer = 0 To ARRs2(MapNr0_i).Count - 1
                        Dim ARRs1_c As Integer() = ARRs2(MapNr0_i)(ARRsKey)
                        Dim VALs1_c As Double = VALs2(MapNr0_i)(ARRsKey)
                        Dim BAR5TEN_mapKey(NoEqDims - 1) As UInt32
                        Dim BAR5TEN_TypedPair As TypedPairFast(Of Integer, Double) = Nothing
                        Dim Pos As Short = -1
                        ' Keys follow InPos.Keys order in both loops, so block-2 values taken at
                        ' InPos(E) line up with block-1 values taken at E. Converting a negative
                        ' coordinate to UInt32 throws, which ends in False.
                        For Each E As Short In InPos.Keys
                            Pos += 1
                            BAR5TEN_mapKey(Pos) = ARRs1_c(InPos(E))
                        Next
                        BAR5TEN_TypedPair.First = ARRs1_c(OutPosFreeblock1)
                        BAR5TEN_TypedPair.Second = VALs1_c
                        If Not BAR5TEN_map.ContainsKey(BAR5TEN_mapKey) Then
                            BAR5TEN_map.Add(BAR5TEN_mapKey, New Generic.List(Of TypedPairFast(Of Integer, Double)))
                        End If
                        ' Rows with equal keys accumulate. Each pair keeps the free-dimension
                        ' value and the block-2 value.
                        BAR5TEN_map(BAR5TEN_mapKey).Add(BAR5TEN_TypedPair)

                    Next
                Next
                For MapNr0 As Short = 0 To MapNr
                    Dim ARRsC As Integer = ARRs1(MapNr0).Count
                    ARRs3(MapNr0).Clear()
                    VALs3(MapNr0).Clear()

                    For ARRsKey As Integer = 0 To ARRs1(MapNr0).Count - 1

                        ' Progress is reported at rows 1, 501, 1001 and so on. For example, with
                        ' 2000 rows, row 1001 gives 10 + CShort(45.045) = 55.
                        If ARRsKey Mod 500 = 1 Then
                            ProgressDataRead(oStm, 10 + CShort(ARRsKey / ARRsC * 90), key)
                        End If

                        Dim ARRs1_c As Integer() = ARRs1(MapNr0)(ARRsKey)
                        Dim VALs1_c As Double = VALs1(MapNr0)(ARRsKey)
                        'build ARR
                        '----------------------------------------------------------------------
                        'added 9-2015
                        Dim ARRs23_c3(oDDvBl3.Dims.nrd - 1) As Integer
                        ' Template target row: block-1 values are placed at their block-3
                        ' positions, and only the free slot changes per match.
                        For D1 As Short = 0 To oDDvBl1.Dims.nrd - 1
                            ARRs23_c3(InPos32DDvTgt(D1)) = ARRs1_c(D1)
                        Next
                        '----------------------------------------------------------------------
                        Dim BAR5TEN_mapKey(NoEqDims - 1) As UInt32
                        Dim Pos As Short = -1
                        For Each E As Short In InPos.Keys
                            Pos += 1
                            BAR5TEN_mapKey(Pos) = ARRs1_c(E)
                        Next
                        ' Block-1 rows with no matching key add nothing. Each match adds exactly
                        ' one row and one value, which keeps ARRs3 and VALs3 index-aligned;
                        ' JoinExecTEN_DoDoTENiMapDo reads iVALs3 by the row's position.
                        If BAR5TEN_map.ContainsKey(BAR5TEN_mapKey) Then
                            Dim BAR5TEN_MappedList As Generic.List(Of TypedPairFast(Of Integer, Double))
                            BAR5TEN_MappedList = BAR5TEN_map(BAR5TEN_mapKey)
                            For Each BAR5elem In BAR5TEN_MappedList
                                Dim ARRs23_c3onNthPos(oDDvBl3.Dims.nrd - 1) As Integer
                                ' A new array is made for each match because the list keeps the
                                ' reference. It copies nrdTgt elements, which is block 3's
                                ' dimension count.
                                System.Array.Copy(ARRs23_c3, ARRs23_c3onNthPos, nrdTgt)
                                ARRs23_c3onNthPos(OutPosFree) = BAR5elem.First
                                ARRs3(MapNr0).Add(ARRs23_c3onNthPos)
                                Dim VALs3_c3 As Double
                                If UseEvaluator Then
                                    ' The ev2 path sets variables A and B and reads formula.Value.
                                    ' The SF path writes rows 1 and 2 of column 0, recalculates
                                    ' and reads row 3. Both use the shared EngAlg one row at a
                                    ' time on this thread, before any task starts.
                                    If EngAlg.UseEvaluator Then
                                        'formula has sq.or.rad
                                        EngAlg.ev2.SetVariable("A", VALs1_c)
                                        EngAlg.ev2.SetVariable("B", BAR5elem.Second)
                                        VALs3_c3 = CDbl(EngAlg.formula.Value)
                                    Else
                                        '-------------------------
                                        EngAlg.SF.SetValue(1, 0, VALs1_c)
                                        EngAlg.SF.SetValue(2, 0, BAR5elem.Second)
                                        EngAlg.SF.Recalculate()
                                        VALs3_c3 = CDbl(EngAlg.SF.GetValue(3, 0))
                                        '-------------------------
                                    End If
                                Else
                                    VALs3_c3 = VALs1_c * BAR5elem.Second
                                End If
                                VALs3(MapNr0).Add(VALs3_c3)
                            Next
                        End If
                    Next

                    ' Puts the rebuilt lists back on block 3's JoinTable for this map.
                    oStm.oLay.Block(3).JoinTable(MapNr0).ARRs = ARRs3(MapNr0)
                    oStm.oLay.Block(3).JoinTable(MapNr0).VALs = VALs3(MapNr0)

                Next

                'new version, 1 thread for each iMap
                ReDim BAR5TEN(oDtb.MAPSnr0)
                ' Creates one dictionary per map, with a comparer chosen by the target's EngineBit
                ' and built with its nrd. Any other EngineBit leaves the entry Nothing, so the
                ' worker tasks fail, and the exception raised while waiting reaches the Catch.
                For iMap0 As Short = 0 To oDtb.MAPSnr0
                    Select Case oDDvTgt.EngineBit

                        Case EngineBit.JAR5T1
                            BAR5TEN(iMap0) = New Generic.Dictionary(Of UInt32(), Generic.Dictionary(Of Integer, Generic.List(Of Double())))(New Z_TestUtils.BoxEqualityComparerJ1(oDDvTgt.Dims.nrd))
                        Case EngineBit.JAR5T2
                            BAR5TEN(iMap0) = New Generic.Dictionary(Of UInt32(), Generic.Dictionary(Of Integer, Generic.List(Of Double())))(New Z_TestUtils.BoxEqualityComparerJ2(oDDvTgt.Dims.nrd))
                        Case EngineBit.JAR5T3
                            BAR5TEN(iMap0) = New Generic.Dictionary(Of UInt32(), Generic.Dictionary(Of Integer, Generic.List(Of Double())))(New Z_TestUtils.BoxEqualityComparerJ3(oDDvTgt.Dims.nrd))
                        Case EngineBit.JAR5T4
                            BAR5TEN(iMap0) = New Generic.Dictionary(Of UInt32(), Generic.Dictionary(Of Integer, Generic.List(Of Double())))(New Z_TestUtils.BoxEqualityComparerJ4(oDDvTgt.Dims.nrd))
                    End Select
                Next


                ' Must run after BAR5TEN is allocated and before the saves below, which write the
                ' files listed in the comment that follows.
                JoinExecTEN_Do(oStm, ARRs3, VALs3)


                '-------------------------------------------------------------
                'SAVE DBL version
                Dim RecOvrWrite As Boolean = False
                Dim CompHstPrcSave As Boolean = False
                Dim CompHstPrcSaveAllBlocks As Boolean = True
                '-------------------------------------------------------------
                '-------------------------------------------------------------
                'FILES: BAR5,BAR5TEN,CMPBOARD,TEN=RANKDBL
                '-------------------------------------------------------------
                DBL_Save(RecOvrWrite, CompHstPrcSave, CompHstPrcSaveAllBlocks)
                tenAlignHDDv(oStm, oDDvTgt.idx, False)
                oDDvTgt.BAR5saveBook(oStm, True, False, False)
                '-------------------------------------------------------------

                Return True

            Catch ex As Exception
                Return False
            Finally
                ' The inner Try keeps a failure while clearing from replacing the function's
                ' result. It runs after early returns and exceptions as well, releasing every
                ' block's rows.
                Try
                    For iMap As Short = 1 To oStm.oLay.BlockNr
                        oStm.oLay.Block(iMap).JoinTable = Nothing
                    Next
                Catch ex As Exception

                End Try


            End Try

        End Function


        ''' <summary>
        ''' Starts one task per map, from 0 to oDDvTgt.oDtb.MAPSnr0, each with that map's row and
        ''' value lists. With ThreadsOneByOne each task is awaited before the next starts. Otherwise
        ''' all run together and WaitAll rethrows any task fault as an AggregateException.
        ''' </summary>
        Public Function JoinExecTEN_Do(ByVal oStm As oStmType, ByVal ARRs3() As Generic.List(Of Integer()), ByVal VALs3() As Generic.List(Of Double)) As Boolean

            'one task for each Map (period), all in parallel unless ThreadsOneByOne
            '======================================================
            Dim onThreads(oDDvTgt.oDtb.MAPSnr0) As Task
            For iMap0 As Short = 0 To oDDvTgt.oDtb.MAPSnr0
                onThreads(iMap0) = JoinExecTEN_DoDoTEN(iMap0, ARRs3(iMap0), VALs3(iMap0))
                If ThreadsOneByOne Then onThreads(iMap0).Wait()
            Next
            If Not ThreadsOneByOne Then Task.WaitAll(onThreads)
            '======================================================

        End Function

        Public Function JoinExecTEN_DoDoTEN(ByVal iMap0 As Short, ByVal iARRs3 As Generic.List(Of Integer()), ByVal iVALs3 As Generic.List(Of Double)) As Task
            ' The lambda captures this call's parameters, so each task keeps its own map index and
            ' lists.
            Dim onThreads = Task.Factory.StartNew(Sub() JoinExecTEN_DoDoTENiMapDo(iMap0, iARRs3, iVALs3))
            Return onThreads
        End Function

        ''' <summary>
        ''' Stores each joined value. The first nrd_H coordinates form the key, and the last one to
        ''' four coordinates resolve through tenDDj to a flat index that is split into a field and a
        ''' column. Each task writes only BAR5TEN(iMap), so no two tasks fill the same dictionary.
        ''' </summary>
        Private Sub JoinExecTEN_DoDoTENiMapDo _
                      (ByVal iMap As Short, ByVal iARRs3 As Generic.List(Of Integer()), ByVal iVALs3 As Generic.List(Of Double))
            '-------------------------------------------------------------
            'tent da iMap to tenFld and tenCol position
            'tenRnk(bh)0  BAR5TEN= tenFld-tenCol modeby nrd_H
            '-------------------------------------------------------------
            Dim tenDDj As DDjType = oDDvTgt.BAR5TEN.tenDDj
            Dim tenIdx As Integer = 0
            Dim tenCol As Short = -1
            ' Both values are upper bounds, count minus one. The local nrdTgt hides the class
            ' field of the same name and is one less than it.
            Dim nrd_HTgt As Short = oDDvTgt.Dims.nrd_H - 1
            Dim nrdTgt As Short = oDDvTgt.Dims.nrd - 1
            Dim iARR0 As Integer = -1
            For Each iARR As Integer() In iARRs3
                iARR0 += 1
                Dim newVAL1 As Double = iVALs3(iARR0)
                Dim tenFld As Integer
                Dim uiARR(nrd_HTgt) As UInt32
                For D As Short = 0 To nrd_HTgt
                    uiARR(D) = iARR(D)
                Next
                ' Example: JAR5T2 passes the last two coordinates. Any other EngineBit never
                ' assigns tenIdx, so it stays 0 and every row is skipped.
                Select Case tenDDj.EngineBit
                    Case EngineBit.JAR5T1
                        tenIdx = tenDDj.JAR5T1Ds(iMap).IdxOfGet(iARR(nrdTgt))
                    Case EngineBit.JAR5T2
                        tenIdx = tenDDj.JAR5T2Ds(iMap).IdxOfGet(iARR(nrdTgt - 1), iARR(nrdTgt))
                    Case EngineBit.JAR5T3
                        tenIdx = tenDDj.JAR5T3Ds(iMap).IdxOfGet(iARR(nrdTgt - 2), iARR(nrdTgt - 1), iARR(nrdTgt))
                    Case EngineBit.JAR5T4
                        tenIdx = tenDDj.JAR5T4Ds(iMap).IdxOfGet(iARR(nrdTgt - 3), iARR(nrdTgt - 2), iARR(nrdTgt - 1), iARR(nrdTgt))
                End Select
                ' A zero index skips just this row, so later rows of iMap are still
                ' stored.
                If tenIdx = 0 Then Continue For

                ' The flat index is split by h_FLD_NR. Example: tenIdx 37 with h_FLD_NR 10 gives
                ' tenFld 3 and tenCol 7.
                tenFld = CInt(Math.Truncate(tenIdx / oDDvTgt.h_FLD_NR))
                tenCol = tenIdx - tenFld * oDDvTgt.h_FLD_NR
                ' Only a negative tenIdx reaches this check; for example, -13 with 10 gives tenFld
                ' -1 and tenCol -3. The Exit Sub then stops the whole map, not just the row.
                If tenCol < 0 Then
                    Exit Sub
                End If
                If Not BAR5TEN(iMap).ContainsKey(uiARR) Then
                    BAR5TEN(iMap).Add(uiARR, New Generic.Dictionary(Of Integer, Generic.List(Of Double())))
                End If
                ' The first value for a key and field creates a list holding one zeroed array of
                ' h_FLD_UB+1 columns. Later rows with the same key and tenIdx overwrite the
                ' earlier value.
                If Not BAR5TEN(iMap)(uiARR).ContainsKey(tenFld) Then
                    BAR5TEN(iMap)(uiARR)(tenFld) = New Generic.List(Of Double())
                    Dim lstTENARRs3 As New Generic.List(Of Double())
                    Dim arrtenfld As Double() = New Double(oDDvTgt.h_FLD_UB) {}
                    lstTENARRs3.Add(arrtenfld)
                    BAR5TEN(iMap)(uiARR)(tenFld) = lstTENARRs3
                End If
                BAR5TEN(iMap)(uiARR)(tenFld)(0)(tenCol) = newVAL1
            Next
        End Sub

    End Class

End Module
