' Reads one record's values from the sparse bar store for a range of time columns. It then either
' writes them into the layout grid `SL.ValuesN` or collects them per period for a later moving
' average. `NBuffer_3for` rebuilds each column's lookup key from the record hash `HshH`, and finds
' the bar index in `BAR5128` or `BAR5064`. It unpacks the fields flagged in the bar's bit mask and
' gathers them into either a per-column buffer or a single-row buffer. A second pass moves
' `SparCur` along the sparse cursor, one slot per field, and routes each kept value by the block
' function. `VLast` and `VPeriods` are shared with the caller and carry state across calls.
Imports System.Data.OleDb
Imports COMMON_TYPES_NET

Imports TYPES_Layout
Imports TYPES_DB
Imports TYPES_ENT
Imports BoardUtilities
Imports BoardSharedStructures

Partial Module Lay_Rga2

    Partial Class RGT

        ''' <summary>
        ''' Works on one record per call, identified by `NpgJ` and `HshH`. `SparCur` is a cursor the
        ''' caller owns: it advances by `LP.h_FLD_NR` only when at least one column was found, so
        ''' the caller sees no movement for a record with no data in the window. `wFirst` and
        ''' `wLast` are passed ByVal, so the window shifts made below stay local.
        ''' </summary>
        Private Sub NBuffer_3for(ByRef JarrMIX As System.Collections.Generic.List(Of System.Decimal()), _
                                        ByRef SparCur As Integer, _
                                        ByRef wtyp As Short, _
                                        ByRef NpgJ As Integer, _
                                        ByRef HshH As Decimal, _
                                        ByRef wDDv As Short, _
                                        ByRef HsLag As Decimal, _
                                        ByRef NrPrd As Integer, _
                                        ByRef NrCycle As Integer, _
                                        ByVal NrCycleLogic As Integer, _
                                        ByVal wFirst As Integer, _
                                        ByVal wLast As Integer, _
                                        ByVal wFirstLogic As Integer, _
                                        ByVal wLastLogic As Integer, _
                                        ByRef wDivi As Short, _
                                        ByVal HereBlockFunction As Short, _
                                        ByRef TimePunt As Integer, _
                                        ByVal nrrec As Integer, _
                                        ByRef VLast As Integer(,), _
                                        ByRef VPeriods As Dictionary(Of TypedPairFast(Of Integer, Integer), Double()), _
                                        ByVal DDeTimeXmin As Integer, _
                                        ByVal DDeTimeXminLogic As Integer, _
                                        ByVal oENT As clsENT, _
                                        ByVal iDDrLogic As Short)
            'engine raccolta dati da tabella SPARSE direttamente in RIGA
            Dim r As Short
            Dim f As Short
            Dim j As Long
            Dim k As Integer
            Dim colLast As Decimal
            Dim colCur As Integer
            Dim RowIdx As Decimal
            Dim ColIdx As Integer
            ' Single-row buffer used when no special block function applies; each slot starts as
            ' Nothing, which late-bound addition treats as zero, so the first `+=` simply stores
            ' the value.
            Dim MyArryBuf(LP.h_FLD_NR) As Object
            ' Per-column buffer indexed as (column, field), allocated only for the moving-average
            ' and sum functions.
            Dim ArryBuf(,) As Object

            Dim TargetReached As Boolean = False
            ' Passed to `GetMyRowCol128` when mapping a sparse slot to a grid cell; it is true
            ' only when the layout may be empty and neither all rows are shown nor the job has a
            ' nonzero `JOBcnj`.
            Dim isCNJ As Boolean = (LP.MayBeEmpty AndAlso Not (SL.RowsShowAll OrElse (oStm.SessionDTB.oJob.JOBcnj <> 0)))

            ' Column position of this record: the hash packs the column as `HshH \ HsLag` and a
            ' remainder below `HsLag`; for example HshH = 5012 with HsLag = 1000 gives t = 5.
            Dim t As Integer = Math.Truncate(HshH / HsLag)
            Dim LastFound As Boolean = False

            ' For moving average and sum, `TargetReached` switches collection to the per-column
            ' buffer, so every column in the window keeps its own value.
            If HereBlockFunction = TimeSeriesSpecialFunction.ByMovingAverage Then
                'per ogni gruppo
                'calcoli medio intero periodo
                TargetReached = True
                ' With `TimePunt` set, only the record whose column is `TimePunt - 1` is
                ' processed; any other record leaves without reading or writing anything.
                If NrCycleLogic = 0 Then
                    'potrei arrivare a TimePunt
                    If TimePunt > 0 Then
                        If Not t = TimePunt - 1 Then
                            Exit Sub
                        End If
                    End If
                Else
                    ' Same gating as above; the jump to `Next_rec` ends the call exactly like
                    ' `Exit Sub`.
                    If TimePunt > 0 Then
                        'se non sono arrivato a TimePunt salto
                        If Not t = TimePunt - 1 Then
                            GoTo Next_rec
                        End If
                    End If
                End If

                ' The moving-average window is not shifted by `t`, so `ArryBuf` rows run
                ' 0..`wLast` and are indexed directly by the column counter.
                ReDim ArryBuf(wLast, LP.h_FLD_NR)

            ElseIf HereBlockFunction = TimeSeriesSpecialFunction.BySum Then
                'per ogni gruppo
                'calcoli somma intero periodo 
                TargetReached = True
                ' Uses the non-short-circuit `And`, so `t` is compared even when `TimePunt` is 0;
                ' the outcome is the same as the gating above.
                If TimePunt > 0 And Not t = TimePunt - 1 Then
                    ' se non sono arrivato a TimePunt salto
                    GoTo Next_rec
                End If

                ' Sized before the window is shifted so it can hold up to row `t + wLast`; with
                ' `wLast` negative, the `Math.Max` keeps the upper bound at `t`.
                ReDim ArryBuf(t + Math.Max(wLast, 0), LP.h_FLD_NR)

                ' When the block has no cycle, the window starts at the first position of the time
                ' dimension (stored 0-based as `xMin - 1`), so the sum spans every column up to `t
                ' + wLast`.
                If LayBlk.Cycle = 0 Then
                    wFirst = oStm.oDtb.DDe(oDDv.time).xMin - 1

                Else
                    wFirst = t + wFirst
                End If
                ' Worked case: t = 10, wFirst = -2, wLast = 0 gives a window of 8..10; with wFirst
                ' = -12 the start would be -2.
                wLast = t + wLast
                ' Clamps the start so it never falls before the time dimension's first position;
                ' with `xMin` = 1 a start of -2 becomes 0.
                If wFirst + 1 < oStm.oDtb.DDe(oDDv.time).xMin Then
                    wFirst = oStm.oDtb.DDe(oDDv.time).xMin - 1
                End If

            Else
                ' Default path: the window is relative to the record's own column `t`, shifted and
                ' clamped the same way as for sum.
                wFirst = t + wFirst
                wLast = t + wLast
                If wFirst + 1 < oStm.oDtb.DDe(oDDv.time).xMin Then
                    wFirst = oStm.oDtb.DDe(oDDv.time).xMin - 1
                End If

            End If

            Dim TargetResiduousRecords As Integer = Math.Abs(wLast - wFirst)

            'prima colonna utile
            colCur = Math.Truncate(HshH / HsLag)
            ' Remainder part of the hash; adding `column * HsLag` to it rebuilds the hash of the
            ' same record at another column. With `HsLag` = 1000 and remainder 12, column 3 gives
            ' 3012.
            colLast = HshH - (colCur * HsLag)

            ' Both branches walk the same window and unpack bars the same way. They differ only in
            ' the index dictionary: `BAR5128` with a Decimal key part, or `BAR5064` with a Double
            ' key part.
            If oDDv.EngineBit = EngineBit.AllPers Then
                'cicla nell'arco delle colonne
                For colCur = wFirst To wLast

                    Dim colOffs As Integer
                    If HereBlockFunction = TimeSeriesSpecialFunction.ByMovingAverage Then
                        ' In moving-average mode the window is counted from the time dimension's
                        ' start, so `DDeTimeXmin` is added back before building the lookup key.
                        colOffs = colCur + DDeTimeXmin
                    Else
                        colOffs = colCur
                    End If

                    ' Lookup key pairs the record's page identifier with the rebuilt hash for this
                    ' column; a column absent from the index is skipped silently.
                    Dim key = New TypedPairFast(Of Integer, Decimal)( _
                        NpgJ, _
                        colLast + (colOffs * HsLag))

                    If oDDv.BAR5128.ContainsKey(key) Then
                        LastFound = True
                        ' `r` indexes the packed value array: values are stored only for fields
                        ' whose bit is set. With bits 1,0,1, field 0 reads `vals(0)` and field 2
                        ' reads `vals(1)`.
                        r = -1
                        j = oDDv.BAR5128(key)

                        ' Each value type has its own bar list and getter; `bool`, `dec`, `int`
                        ' and `dbl` values are added together, while `str`, `dtm` and `lng` values
                        ' are assigned, so the last found column wins.
                        Select Case wtyp
                            Case BoardSharedStructures.BasicType.bool
                                'BARstate
                                Dim vBAR As TYPES_DB.BAR5typeS = oDDv.BAR5lstSget(j, BR)
                                Dim bits As System.Collections.BitArray = vBAR.BitArr

                                If TargetReached Then
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            ' The Boolean is converted to Double before adding, so
                                            ' several flagged columns count up instead of being
                                            ' combined logically.
                                            ArryBuf(colCur, f) += CDbl(vBAR.vals(r))
                                        End If
                                    Next
                                Else
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            MyArryBuf(f) += CDbl(vBAR.vals(r))
                                        End If
                                    Next
                                End If

                            Case BoardSharedStructures.BasicType.dec
                                Dim vBAR As TYPES_DB.BAR5typeD = oDDv.BAR5lstDget(j, BR)
                                Dim bits As System.Collections.BitArray = vBAR.BitArr

                                If TargetReached Then
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            ArryBuf(colCur, f) += vBAR.vals(r)
                                        End If
                                    Next
                                Else
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            MyArryBuf(f) += vBAR.vals(r)
                                        End If
                                    Next
                                End If

                            Case BoardSharedStructures.BasicType.int
                                'BARstate1
                                Dim vBAR As TYPES_DB.BAR5typeI = oDDv.BAR5lstIget(j, BR)
                                ' Here the bit mask is built from the bar's raw `bits` field
                                ' instead of reading a ready `BitArr`.
                                Dim bits As New System.Collections.BitArray(vBAR.bits)
                                If TargetReached Then
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            ArryBuf(colCur, f) += vBAR.vals(r)
                                        End If
                                    Next
                                Else
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then

                                            r = r + 1
                                            MyArryBuf(f) += vBAR.vals(r)
                                        End If
                                    Next
                                End If

                            Case BoardSharedStructures.BasicType.dbl
                                'BARstateC
                                Dim vBAR As TYPES_DB.BAR5typeC = oDDv.BAR5lstCget(j, BR)
                                Dim bits As System.Collections.BitArray = vBAR.BitArr

                                If TargetReached Then
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            ' Stored values are divided by 10000, so a stored
                                            ' 12345 contributes 1.2345.
                                            ArryBuf(colCur, f) += (vBAR.vals(r) / 10000)
                                        End If
                                    Next
                                Else
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1

                                            MyArryBuf(f) += (vBAR.vals(r) / 10000)
                                        End If
                                    Next
                                End If

                            Case BoardSharedStructures.BasicType.str
                                'BARstateT1
                                Dim vBAR As TYPES_DB.BAR5typeT1 = oDDv.BAR5lstT1get(j, BR)
                                Dim bits As New System.Collections.BitArray(vBAR.bits)

                                If TargetReached Then
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            ' Text cannot be summed, so within the per-column
                                            ' buffer each column holds its own value unchanged.
                                            ArryBuf(colCur, f) = vBAR.vals(r)
                                        End If
                                    Next
                                Else
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            MyArryBuf(f) = vBAR.vals(r)

                                        End If
                                    Next
                                End If

                            Case BoardSharedStructures.BasicType.dtm
                                Dim vBAR As TYPES_DB.BAR5typeG = oDDv.BAR5lstGget(j, BR)
                                Dim bits As New System.Collections.BitArray(vBAR.bits)

                                If TargetReached Then
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            ArryBuf(colCur, f) = vBAR.vals(r)
                                        End If
                                    Next
                                Else
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            MyArryBuf(f) = vBAR.vals(r)
                                        End If
                                    Next
                                End If

                            Case BoardSharedStructures.BasicType.lng
                                'BARstate3
                                Dim vBAR As TYPES_DB.BAR5typeT3 = oDDv.BAR5lstT3get(j, BR)
                                Dim bits As New System.Collections.BitArray(vBAR.bits)

                                If TargetReached Then
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            ' Text for this type comes from `RTrimT3`, given the
                                            ' field index and `SparCur + f + 1`. That is the
                                            ' sparse slot this field will occupy in the writing
                                            ' pass below, because the cursor is incremented before
                                            ' use there.
                                            ArryBuf(colCur, f) = RTrimT3(oStm, Nothing, oDDv, j, vBAR.pagIdx, f, SparCur + f + 1, LP)
                                        End If
                                    Next
                                Else
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            MyArryBuf(f) = RTrimT3(oStm, Nothing, oDDv, j, vBAR.pagIdx, f, SparCur + f + 1, LP)
                                        End If
                                    Next
                                End If

                        End Select
                    End If
                Next

            Else
                ' Same unpacking as the branch above, driven by the `BAR5064` index.
                For colCur = wFirst To wLast

                    Dim colOffs As Integer
                    If HereBlockFunction = TimeSeriesSpecialFunction.ByMovingAverage Then
                        colOffs = colCur + DDeTimeXmin
                    Else
                        colOffs = colCur
                    End If

                    ' The rebuilt hash is carried as Double here, matching the key type of
                    ' `BAR5064`.
                    Dim key = New TypedPairFast(Of Integer, Double)( _
                        NpgJ, _
                           colLast + (colOffs * HsLag))

                    If oDDv.BAR5064.ContainsKey(key) Then
                        LastFound = True
                        ' Reset for each found record so that every bar's packed values are read
                        ' from the start.
                        r = -1
                        j = oDDv.BAR5064(key)

                        Select Case wtyp
                            Case BoardSharedStructures.BasicType.bool
                                'BARstate
                                Dim vBAR As TYPES_DB.BAR5typeS = oDDv.BAR5lstSget(j, BR)
                                Dim bits As System.Collections.BitArray = vBAR.BitArr

                                If TargetReached Then
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            ArryBuf(colCur, f) += CDbl(vBAR.vals(r))
                                        End If
                                    Next
                                Else
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            MyArryBuf(f) += CDbl(vBAR.vals(r))
                                        End If
                                    Next
                                End If

                            Case BoardSharedStructures.BasicType.dec
                                Dim vBAR As TYPES_DB.BAR5typeD = oDDv.BAR5lstDget(j, BR)
                                Dim bits As System.Collections.BitArray = vBAR.BitArr

                                If TargetReached Then
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            ArryBuf(colCur, f) += vBAR.vals(r)
                                        End If
                                    Next
                                Else
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            MyArryBuf(f) += vBAR.vals(r)
                                        End If
                                    Next
                                End If

                            Case BoardSharedStructures.BasicType.int
                                'BARstate1
                                Dim vBAR As TYPES_DB.BAR5typeI = oDDv.BAR5lstIget(j, BR)
                                Dim bits As New System.Collections.BitArray(vBAR.bits)
                                If TargetReached Then
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            ArryBuf(colCur, f) += vBAR.vals(r)
                                        End If
                                    Next
                                Else
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then

                                            r = r + 1
                                            MyArryBuf(f) += vBAR.vals(r)
                                        End If
                                    Next
                                End If

                            Case BoardSharedStructures.BasicType.dbl
                                'BARstateC
                                Dim vBAR As TYPES_DB.BAR5typeC = oDDv.BAR5lstCget(j, BR)
                                Dim bits As System.Collections.BitArray = vBAR.BitArr

                                If TargetReached Then
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            ' Same scaling by 10000 as in the Decimal-keyed
                                            ' branch.
                                            ArryBuf(colCur, f) += (vBAR.vals(r) / 10000)
                                        End If
                                    Next
                                Else
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1

                                            MyArryBuf(f) += (vBAR.vals(r) / 10000)
                                        End If
                                    Next
                                End If

                            Case BoardSharedStructures.BasicType.str
                                'BARstateT1
                                Dim vBAR As TYPES_DB.BAR5typeT1 = oDDv.BAR5lstT1get(j, BR)
                                Dim bits As New System.Collections.BitArray(vBAR.bits)

                                If TargetReached Then
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            ' Assignment keeps each column's text separate in the
                                            ' per-column buffer.
                                            ArryBuf(colCur, f) = vBAR.vals(r)
                                        End If
                                    Next
                                Else
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            MyArryBuf(f) = vBAR.vals(r)

                                        End If
                                    Next
                                End If

                            Case BoardSharedStructures.BasicType.dtm
                                Dim vBAR As TYPES_DB.BAR5typeG = oDDv.BAR5lstGget(j, BR)
                                Dim bits As New System.Collections.BitArray(vBAR.bits)

                                If TargetReached Then
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            ArryBuf(colCur, f) = vBAR.vals(r)
                                        End If
                                    Next
                                Else
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            MyArryBuf(f) = vBAR.vals(r)
                                        End If
                                    Next
                                End If

                            Case BoardSharedStructures.BasicType.lng
                                'BARstate3
                                Dim vBAR As TYPES_DB.BAR5typeT3 = oDDv.BAR5lstT3get(j, BR)
                                Dim bits As New System.Collections.BitArray(vBAR.bits)

                                If TargetReached Then
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            ' The slot number matches the one this field receives
                                            ' when the cursor advances in the writing pass.
                                            ArryBuf(colCur, f) = RTrimT3(oStm, Nothing, oDDv, j, vBAR.pagIdx, f, SparCur + f + 1, LP)
                                        End If
                                    Next
                                Else
                                    For f = 0 To LP.h_FLD_NR - 1
                                        If bits.Item(f) Then
                                            r = r + 1
                                            MyArryBuf(f) = RTrimT3(oStm, Nothing, oDDv, j, vBAR.pagIdx, f, SparCur + f + 1, LP)
                                        End If
                                    Next
                                End If

                        End Select
                    End If
                Next
            End If

            ' Skipped when no column in the window had data, which leaves the grid, `VLast`,
            ' `VPeriods` and `SparCur` untouched.
            If LastFound Then

                For f = 0 To LP.h_FLD_NR - 1
                    ' The cursor moves once per field, including fields whose slot is skipped, so
                    ' the caller's `SparCur` stays aligned with the field layout.
                    SparCur = SparCur + 1
                    ' `JarrMIX` is a chunked list: the slot is found as chunk `SparCur \ K_JARR`,
                    ' position `SparCur Mod K_JARR`. With a chunk size of 1000, slot 2503 reads
                    ' chunk 2, position 503. Only slots holding a value above -1 are written.
                    If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > CDec(-1) Then
                        ' Fills `RowIdx` and `ColIdx` (both passed by reference) with the grid
                        ' cell for this slot.
                        GetMyRowCol128(RowIdx, ColIdx, SparCur, isCNJ)
                        If HereBlockFunction = TimeSeriesSpecialFunction.BySum Then

                            ' Scans from the newest period back and acts only on the first
                            ' non-empty value that is text, a date, an attachment or non-zero. VLast keeps the newest period already
                            ' written to each cell across calls. A newer period replaces the cell,
                            ' the same period adds to it, and an older period is ignored.
                            For k = wLast To wFirst Step -1
                                ' Type codes 5, 7 and 8 take any present value; the other types
                                ' skip zeros, so an all-zero column never claims the cell.
                                If Not IsNothing(ArryBuf(k, f)) AndAlso (wtyp = 5 OrElse wtyp = 7 OrElse wtyp = 8 OrElse ArryBuf(k, f) <> 0) Then
                                    If k > VLast(RowIdx, ColIdx) Then
                                        VLast(RowIdx, ColIdx) = k
                                        SL.ValuesN(RowIdx, ColIdx) = (ArryBuf(k, f))
                                        Exit For
                                        'exit for appena trova dato
                                    ElseIf k = VLast(RowIdx, ColIdx) Then
                                        ' String, date and attachment values cannot be added, so
                                        ' for the same period the value is replaced.
                                        If wtyp = 5 Or wtyp = 7 Or wtyp = 8 Then  'stringa o data
                                            SL.ValuesN(RowIdx, ColIdx) = (ArryBuf(k, f))
                                        Else
                                            SL.ValuesN(RowIdx, ColIdx) += (ArryBuf(k, f))
                                        End If
                                        Exit For
                                    Else
                                        ' An older period leaves the cell as it is, and the scan
                                        ' also stops, so earlier columns are never examined.
                                        Exit For
                                    End If
                                End If
                            Next k

                        ElseIf HereBlockFunction = TimeSeriesSpecialFunction.ByMovingAverage Then
                            'faccio medio
                            For colCur = wFirst To wLast
                                ' Columns with no data in the window add nothing, so the period
                                ' vector keeps a zero there.
                                If IsNothing(ArryBuf(colCur, f)) Then Continue For

                                ' One period vector is kept per grid cell; the key is the cell
                                ' coordinates, so later calls landing on the same cell add into
                                ' the same vector.
                                Dim key As New TypedPairFast(Of Integer, Integer)(CInt(RowIdx), ColIdx)
                                Dim vctr As Double()

                                If Not VPeriods.ContainsKey(key) Then
                                    VPeriods.Add(key, Nothing)
                                End If
                                ' With no logical dimension, the vector has `NrCycle` slots
                                ' indexed by the offset within the window; for example, column 7
                                ' in a window starting at 5 goes to slot 2.
                                If iDDrLogic = 0 Then
                                    If IsNothing(VPeriods(key)) Then
                                        vctr = New Double(NrCycle - 1) {}
                                        VPeriods(key) = vctr
                                    End If
                                    ' The vector is created on first use only; later records for
                                    ' the same cell accumulate into it.
                                    VPeriods(key)(colCur - wFirst) += ArryBuf(colCur, f)
                                Else
                                    If IsNothing(VPeriods(key)) Then
                                        vctr = New Double(NrCycleLogic - 1) {}
                                        VPeriods(key) = vctr
                                    End If

                                    ' Maps the physical time column to its logical period through
                                    ' the relation: the call gets a 1-based position, and the `-1`
                                    ' plus `DDeTimeXminLogic` turn the result into a 0-based index
                                    ' within the logical dimension.
                                    Dim ridx As Integer = oENT.B_RelMoreGet(oStm.oDtb.DDr(iDDrLogic).offs, colCur + DDeTimeXmin + 1) - 1 - DDeTimeXminLogic
                                    ' Several physical columns can map to the same logical period,
                                    ' and their values add together in one slot.
                                    VPeriods(key)(ridx - wFirstLogic) += ArryBuf(colCur, f)
                                End If


                            Next

                        Else 'se normale e ok allora somma

                            ' Default path: the field's total over the window is divided by
                            ' `wDivi` before it is added, so with a total of 10 and `wDivi` = 2
                            ' the cell gains 5.
                            SL.ValuesN(RowIdx, ColIdx) += (MyArryBuf(f) / wDivi)

                        End If
                    End If
                Next
            End If
' Common exit point for the gating jumps above; reaching it skips all collection and writing.
Next_rec:
        End Sub


    End Class

End Module
