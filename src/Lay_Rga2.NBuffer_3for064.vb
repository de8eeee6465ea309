' Reads stored cell records of a data block from the record stores on oDDv and places their values
' in the layout's value grid. NBuffer_3for takes one key NpgJ and walks a range of time periods.
' For each stored record it decodes the fields by type, then either adds the result into
' SL.ValuesN, keeps the newest period per cell, or collects per-period values in VPeriods. The two
' NBuffer_2 overloads, one for Decimal buffers and one for Double buffers, step through every
' combination of positions across dimensions mNRJ+1 to mNRD. They turn each combination into an
' offset key and pass each matching record to NBuffer_1. All methods choose between the
' Decimal-keyed BAR5128 and the Double-keyed BAR5064 by oDDv.EngineBit, and they share layout
' state through LP.
Imports BoardLinqDB.ORMDBModel
Imports BusinessLogicLayer
Imports System.Threading
Imports Task = System.Threading.Tasks.Task
Imports System.Threading.Tasks
Imports System.Data.SqlClient
Imports System.Reflection

Partial Module Lay_Rga2


    Partial Public NotInheritable Class RGT

#Region "Common"

#End Region
        ''' <summary>
        ''' Works in one of three modes chosen by HereBlockFunction. ByMovingAverage and BySum keep
        ''' one row per period in wValues. Any other value adds all periods into Values and finally
        ''' writes Values(rc) / wDivi. SparCur is ByRef: it moves forward by LP.h_FLD_NR only when
        ''' at least one period has a record. An early exit or an empty range leaves SparCur,
        ''' SL.ValuesN, VLast and VPeriods untouched.
        ''' </summary>
        Private Sub NBuffer_3for(ByRef JarrMIX As List(Of Double()),
                                 ByRef SparCur As Integer, ByRef wtyp As Short, ByRef NpgJ As Integer,
                                 ByRef HshH As Double, ByRef wDDv As Short, ByRef HsLag As Decimal,
                                 ByRef NrPrd As Integer, ByRef NrCycle As Integer, NrCycleLogic As Integer, wFirst As Integer,
                                 wLast As Integer, wFirstLogic As Integer, wLastLogic As Integer, ByRef wDivi As Short,
                                 HereBlockFunction As Short, ByRef TimePunt As Integer, nrrec As Integer,
                                 ByRef VLast(,) As Integer,
                                 ByRef VPeriods As Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Integer), Double()),
                                 DDeTimeXmin As Integer, DDeTimeXminLogic As Integer, oENT As clsENT, iDDrLogic As Short)
            ' Held as Double but always filled through an Integer copy around GetMyRowCol064, so
            ' its value is whole and the CInt casts below do not round it.
            Dim wRow As Double
            Dim wColumn As Integer
            Dim wCol As Short
            ' Indexed by absolute period t and field number. It is filled only when IsTemp is set;
            ' in plain mode it is never allocated.
            Dim wValues(,) As Object
            ' Remainder of HshH after whole multiples of HsLag. It is added back into every lookup
            ' key so that the key keeps its position inside the lag.
            Dim HerePRD As Double
            Dim wIniMem As Long
            Dim wf As Short
            Dim rc As Short
            Dim wb As Integer
            Dim t As Integer
            ' Becomes True as soon as any period in the range has a stored record. The whole
            ' write-back stage at the end runs only when it is True.
            Dim NewRec As Boolean
            ' Plain-mode accumulator with one entry per field, summed over every period in the
            ' range.
            Dim Values(LP.h_FLD_NR) As Object
            Dim IsTemp As Boolean = False
            ' Passed to GetMyRowCol064. It is True only when LP.MayBeEmpty is set, rows are not
            ' all shown, and the job problem is Woptim.
            Dim LastCycle As Boolean = LP.MayBeEmpty AndAlso Not SL.RowsShowAll AndAlso
                                               Me.oStm.SessionDTB.oJob.JOBcnj = oStm.enuJobProblem.Woptim
            ' Number of whole HsLag steps in HshH. For example, HshH = 37 and HsLag = 10 give t =
            ' 3.
            t = Math.Truncate(HshH / HsLag)
            NewRec = False
            ' Both time modes store per-period values instead of summing them into Values.
            If HereBlockFunction = TimeSeriesSpecialFunction.ByMovingAverage Then
                IsTemp = True
                If NrCycleLogic = 0 Then
                    ' When TimePunt is positive, only the call whose t equals TimePunt - 1 does
                    ' any work. The else branch below repeats the same test for the NrCycleLogic
                    ' <> 0 case.
                    If TimePunt > 0 AndAlso (t <> TimePunt - 1) Then
                        Exit Sub
                    End If       'sett 2010
                ElseIf TimePunt > 0 AndAlso (t <> TimePunt - 1) Then
                    Exit Sub 'Mix
                End If
                ' Rows run from 0 to wLast, and loops later index them by t from wFirst to wLast.
                ' In this mode wFirst and wLast are not shifted by t.
                wValues = New Object(wLast, LP.h_FLD_NR) {}
            Else
                ' BySum sums each field per period. The scan at the end then keeps the newest
                ' non-empty period.
                If HereBlockFunction = TimeSeriesSpecialFunction.BySum Then
                    IsTemp = True
                    If TimePunt > 0 And t <> TimePunt - 1 Then
                        Exit Sub 'Mix
                    End If
                    ' Sized so that it can hold wLast after the shift by t below. For example, t =
                    ' 3 and wLast = 4 give an upper bound of 7, which matches wLast = 3 + 4 = 7.
                    wValues = New Object(t + Math.Max(wLast, 0), LP.h_FLD_NR) {}
                    ' With no cycle, the range starts at the first period of the time dimension.
                    ' With a cycle, it starts t steps past wFirst.
                    If LayBlk.Cycle = 0 Then
                        wFirst = (oStm.oDtb.DDe(oDDv.time).xMin - 1)
                    Else
                        wFirst = t + wFirst
                    End If
                Else
                    ' Outside the time modes, the window is moved by the same t periods.
                    wFirst = t + wFirst
                End If
                wLast = t + wLast
                ' Keeps the window from starting before the first period of the time dimension.
                ' For example, xMin = 1 and wFirst = -3 give wFirst = 0, so the loop starts at
                ' period index 0.
                If wFirst + 1 < oStm.oDtb.DDe(oDDv.time).xMin Then wFirst = oStm.oDtb.DDe(oDDv.time).xMin - 1
            End If
            wIniMem = wFirst

            Dim DimQ As Integer
            DimQ = Math.Abs(wLast - wFirst)
            ' t is reused as the loop variable below, so it is recomputed here for the
            ' remainder.
            t = Math.Truncate(HshH / HsLag)
            ' Continuing the example HshH = 37 and HsLag = 10: t = 3 gives HerePRD = 7, so period
            ' 5 is looked up under key 7 + 5 * 10 = 57.
            HerePRD = HshH - t * HsLag
            ' The two loops below differ only in dictionary and key type: Decimal keys in BAR5128,
            ' Double keys in BAR5064. A change made to one loop must be made to the other.
            If oDDv.EngineBit = BoardSharedStructures.EngineBit.Alpha Then
                For t = wFirst To wLast
                    Dim offsTempDominio As Integer
                    If HereBlockFunction = TimeSeriesSpecialFunction.ByMovingAverage Then
                        ' In moving-average mode wFirst and wLast stay relative to the time
                        ' dimension, so DDeTimeXmin is added to form the stored period. The other
                        ' modes already hold absolute periods.
                        offsTempDominio = t + DDeTimeXmin
                    Else
                        offsTempDominio = t
                    End If

                    Dim PBar5128 As New BoardUtilities.TypedPairFast(Of Integer, Decimal)(NpgJ, HerePRD + (offsTempDominio * HsLag))

                    ' Periods with no stored record are skipped and add nothing.
                    If oDDv.BAR5128.ContainsKey(PBar5128) Then
                        NewRec = True
                        ' The record stores values only for fields whose bit is set, packed one
                        ' after another. wCol starts at -1 so that the first set bit reads
                        ' vals(0).
                        wCol = -1
                        wIniMem = oDDv.BAR5128(PBar5128)

                        Select Case wtyp
                            Case enuTypExcel.A04Str
                                Dim vSb As TYPES_DB.BAR5typeS
                                Dim bitSb As BitArray
                                vSb = oDDv.BAR5lstSget(wIniMem, BR)
                                bitSb = vSb.BitArr
                                If IsTemp Then
                                    ' For example, bits 1,0,1 give field 0 the value vals(0),
                                    ' leave field 1 empty and give field 2 the value vals(1).
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitSb(wf) = True Then
                                            wCol += 1
                                            ' String values are converted with CDbl and summed, so
                                            ' text that is not numeric raises an error here.
                                            wValues(t, wf) = wValues(t, wf) + CDbl(vSb.vals(wCol))

                                        End If
                                    Next
                                Else
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitSb(wf) = True Then
                                            wCol += 1
                                            Values(wf) += CDbl(vSb.vals(wCol))
                                        End If
                                    Next
                                End If
                            Case enuTypExcel.A05Date
                                Dim vDb As TYPES_DB.BAR5typeD
                                Dim bitDb As BitArray
                                vDb = oDDv.BAR5lstDget(wIniMem, BR)
                                bitDb = vDb.BitArr
                                If IsTemp Then
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitDb(wf) = True Then
                                            wCol += 1
                                            wValues(t, wf) += vDb.vals(wCol)
                                        End If
                                    Next
                                Else
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitDb(wf) = True Then
                                            wCol += 1
                                            Values(wf) += vDb.vals(wCol)
                                        End If
                                    Next
                                End If

                            Case enuTypExcel.A03Int
                                Dim vIb As TYPES_DB.BAR5typeI
                                Dim bitIb As BitArray
                                vIb = oDDv.BAR5lstIget(wIniMem, BR)
                                ' Integer records expose raw bits, so a BitArray is built from
                                ' them. String, date and currency records already carry a BitArr.
                                bitIb = New BitArray(vIb.bits)
                                If IsTemp Then
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitIb(wf) = True Then
                                            wCol += 1
                                            wValues(t, wf) += vIb.vals(wCol)
                                        End If
                                    Next
                                Else
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitIb(wf) = True Then
                                            wCol += 1
                                            Values(wf) += vIb.vals(wCol)
                                        End If
                                    Next
                                End If
                            Case enuTypExcel.A02Cur
                                Dim vCb As TYPES_DB.BAR5typeC
                                Dim bitCb As BitArray
                                vCb = oDDv.BAR5lstCget(wIniMem, BR)
                                bitCb = vCb.BitArr

                                If IsTemp Then
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitCb(wf) = True Then
                                            wCol += 1
                                            ' Stored currency is divided by 10000 before it is
                                            ' added. For example, a stored 123450 adds 12.345.
                                            wValues(t, wf) += vCb.vals(wCol) / 10000
                                        End If
                                    Next
                                Else
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitCb(wf) = True Then
                                            wCol += 1
                                            Values(wf) += vCb.vals(wCol) / 10000
                                        End If
                                    Next
                                End If
                            Case enuTypExcel.A09Perc
                                Dim vTb1 As TYPES_DB.BAR5typeT1
                                Dim bitT1b As BitArray
                                vTb1 = oDDv.BAR5lstT1get(wIniMem, BR)
                                bitT1b = New BitArray(vTb1.bits)
                                If IsTemp Then
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitT1b(wf) = True Then
                                            wCol += 1
                                            ' Percent values are assigned, not added, so the last
                                            ' period in the range that has this field wins.
                                            wValues(t, wf) = vTb1.vals(wCol)
                                        End If
                                    Next
                                Else
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitT1b(wf) = True Then
                                            wCol += 1
                                            Values(wf) = vTb1.vals(wCol)
                                        End If
                                    Next
                                End If


                            Case enuTypExcel.A12TextOption
                                Dim vGb As TYPES_DB.BAR5typeG
                                Dim bitTG As BitArray
                                vGb = oDDv.BAR5lstGget(wIniMem, BR)
                                bitTG = New BitArray(vGb.bits)
                                If IsTemp Then
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitTG(wf) = True Then
                                            wCol += 1
                                            ' Text options are also assigned, so the later period
                                            ' overwrites the earlier one.
                                            wValues(t, wf) = vGb.vals(wCol)
                                        End If
                                    Next
                                Else
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitTG(wf) = True Then
                                            wCol += 1
                                            Values(wf) = vGb.vals(wCol)
                                        End If
                                    Next
                                End If
                            Case enuTypExcel.A13Boolean
                                Dim vGb As TYPES_DB.BAR5typeT3
                                Dim bitTG As BitArray
                                vGb = oDDv.BAR5lstT3get(wIniMem, BR)
                                bitTG = New BitArray(vGb.bits)
                                If IsTemp Then
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitTG(wf) = True Then
                                            wCol += 1
                                            ' SparCur + wf + 1 is the slot that the write-back
                                            ' loop will reach for field wf, because it increments
                                            ' SparCur before each use.
                                            wValues(t, wf) = RTrimT3(oStm, Nothing, oDDv, wIniMem, vGb.pagIdx, wf, SparCur + wf + 1, LP)
                                        End If
                                    Next
                                Else
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitTG(wf) = True Then
                                            wCol += 1
                                            Values(wf) = RTrimT3(oStm, Nothing, oDDv, wIniMem, vGb.pagIdx, wf, SparCur + wf + 1, LP)
                                        End If
                                    Next
                                End If

                        End Select
                    End If
                Next t
            Else

                ' Same decoding as the Alpha branch, using Double keys into BAR5064.
                For t = wFirst To wLast
                    Dim offsTempDominio As Integer
                    If HereBlockFunction = TimeSeriesSpecialFunction.ByMovingAverage Then
                        offsTempDominio = t + DDeTimeXmin
                    Else
                        offsTempDominio = t
                    End If
                    Dim PBar5064 As New BoardUtilities.TypedPairFast(Of Integer, Double)(NpgJ, HerePRD + (offsTempDominio * HsLag))
                    If oDDv.BAR5064.ContainsKey(PBar5064) Then
                        NewRec = True
                        wCol = -1
                        wIniMem = oDDv.BAR5064(PBar5064)

                        Select Case wtyp
                            Case enuTypExcel.A04Str
                                Dim vSs As TYPES_DB.BAR5typeS
                                Dim bitSs As BitArray
                                vSs = oDDv.BAR5lstSget(wIniMem, BR)
                                bitSs = vSs.BitArr
                                If IsTemp Then
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitSs(wf) = True Then
                                            wCol += 1
                                            ' String values are summed per period after CDbl, as
                                            ' in the Alpha branch.
                                            wValues(t, wf) = wValues(t, wf) + CDbl(vSs.vals(wCol))

                                        End If
                                    Next
                                Else
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitSs(wf) = True Then
                                            wCol += 1
                                            Values(wf) += CDbl(vSs.vals(wCol))
                                        End If
                                    Next
                                End If


                            Case enuTypExcel.A05Date
                                Dim vDs As TYPES_DB.BAR5typeD
                                Dim bitDs As BitArray
                                vDs = oDDv.BAR5lstDget(wIniMem, BR)
                                bitDs = vDs.BitArr
                                If IsTemp Then
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitDs(wf) = True Then
                                            wCol += 1
                                            wValues(t, wf) += vDs.vals(wCol)
                                        End If
                                    Next
                                Else
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitDs(wf) = True Then
                                            wCol += 1
                                            Values(wf) += vDs.vals(wCol)
                                        End If
                                    Next
                                End If

                            Case enuTypExcel.A03Int
                                Dim vIs As TYPES_DB.BAR5typeI
                                Dim bitIs As BitArray
                                vIs = oDDv.BAR5lstIget(wIniMem, BR)
                                bitIs = New BitArray(vIs.bits)
                                If IsTemp Then
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitIs(wf) = True Then
                                            wCol += 1
                                            wValues(t, wf) += vIs.vals(wCol)
                                        End If
                                    Next
                                Else
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitIs(wf) = True Then
                                            wCol += 1
                                            Values(wf) += vIs.vals(wCol)
                                        End If
                                    Next
                                End If


                            Case enuTypExcel.A02Cur
                                Dim vCs As TYPES_DB.BAR5typeC
                                Dim bitCs As BitArray
                                vCs = oDDv.BAR5lstCget(wIniMem, BR)
                                bitCs = vCs.BitArr
                                If IsTemp Then
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitCs(wf) = True Then
                                            wCol += 1
                                            ' Currency is scaled down by 10000 here as well.
                                            wValues(t, wf) += vCs.vals(wCol) / 10000
                                        End If
                                    Next
                                Else
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitCs(wf) = True Then
                                            wCol += 1
                                            Values(wf) += vCs.vals(wCol) / 10000
                                        End If
                                    Next
                                End If
                            Case enuTypExcel.A09Perc
                                Dim vTs1 As TYPES_DB.BAR5typeT1
                                Dim bitTs1 As BitArray
                                vTs1 = oDDv.BAR5lstT1get(wIniMem, BR)
                                bitTs1 = New BitArray(vTs1.bits)
                                If IsTemp Then
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitTs1(wf) = True Then
                                            wCol += 1
                                            ' Percent is assigned per period, not summed.
                                            wValues(t, wf) = vTs1.vals(wCol)
                                        End If
                                    Next
                                Else
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitTs1(wf) = True Then
                                            wCol += 1
                                            Values(wf) = vTs1.vals(wCol)
                                        End If
                                    Next
                                End If

                            Case enuTypExcel.A12TextOption
                                Dim vGs As TYPES_DB.BAR5typeG
                                Dim bitTG As BitArray
                                vGs = oDDv.BAR5lstGget(wIniMem, BR)
                                bitTG = New BitArray(vGs.bits)
                                If IsTemp Then
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitTG(wf) = True Then
                                            wCol += 1
                                            wValues(t, wf) = vGs.vals(wCol)
                                        End If
                                    Next
                                Else
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitTG(wf) = True Then
                                            wCol += 1
                                            Values(wf) = vGs.vals(wCol)
                                        End If
                                    Next
                                End If

                            Case enuTypExcel.A13Boolean
                                Dim vGs As TYPES_DB.BAR5typeT3
                                Dim bitTG As BitArray
                                vGs = oDDv.BAR5lstT3get(wIniMem, BR)
                                bitTG = New BitArray(vGs.bits)
                                If IsTemp Then
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitTG(wf) = True Then
                                            wCol += 1
                                            ' Boolean fields are read through RTrimT3 with the
                                            ' same slot offset as the Alpha branch.
                                            wValues(t, wf) = RTrimT3(oStm, Nothing, oDDv, wIniMem, vGs.pagIdx, wf, SparCur + wf + 1, LP)
                                        End If
                                    Next
                                Else
                                    For wf = 0 To LP.h_FLD_NR - 1
                                        If bitTG(wf) = True Then
                                            wCol += 1
                                            Values(wf) = RTrimT3(oStm, Nothing, oDDv, wIniMem, vGs.pagIdx, wf, SparCur + wf + 1, LP)
                                        End If
                                    Next
                                End If

                        End Select
                    End If
                Next t
            End If

            ' Write-back: each field rc maps to the next slot after SparCur.
            If NewRec Then
                For rc = 0 To LP.h_FLD_NR - 1
                    ' SparCur moves forward for every field, even when the slot is skipped, so
                    ' slot positions stay aligned with field numbers.
                    SparCur = SparCur + 1
                    ' JarrMIX is split into chunks of K_JARR entries. For example, with K_JARR =
                    ' 1000, slot 2503 is chunk 2 at position 503. Only slots holding a value above
                    ' -1 are written.
                    If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                        Dim dumRow = CInt(wRow)
                        ' Gives the grid row and column for slot SparCur. The row goes through an
                        ' Integer local and is copied back into wRow.
                        GetMyRowCol064(dumRow, wColumn, SparCur, LastCycle)
                        wRow = dumRow
                        If HereBlockFunction = TimeSeriesSpecialFunction.BySum Then
                            ' Scans from the newest period back and stops at the first non-empty
                            ' value that is text, a date, an attachment or non-zero. A period newer
                            ' than VLast replaces the cell and is recorded in VLast. The same period
                            ' adds to the cell, or replaces it for text, dates and attachments. An
                            ' older period leaves the cell as it is.
                            For wb = wLast To wFirst Step -1
                                ' Percent, text option and boolean values count whenever they are
                                ' present. Other types count only when non-zero, so a zero sum
                                ' makes the scan move to an older period.
                                If Not IsNothing(wValues(wb, rc)) AndAlso (wtyp = enuTypExcel.A09Perc OrElse wtyp = enuTypExcel.A12TextOption OrElse wtyp = enuTypExcel.A13Boolean OrElse wValues(wb, rc) <> 0) Then
                                    ' VLast is ByRef and kept per cell across calls. For example,
                                    ' if VLast is 5 and a value is found at period 7, the cell is
                                    ' replaced and VLast becomes 7. A later call finding period 7
                                    ' adds to the cell, and one finding period 6 leaves it alone.
                                    If wb > VLast(CInt(wRow), wColumn) Then
                                        VLast(CInt(wRow), wColumn) = wb
                                        SL.ValuesN(CInt(wRow), wColumn) = wValues(wb, rc)
                                        Exit For
                                    Else
                                        If wb = VLast(wRow, wColumn) Then
                                            If wtyp = enuTypExcel.A09Perc Or wtyp = enuTypExcel.A12TextOption Or wtyp = enuTypExcel.A13Boolean Then
                                                SL.ValuesN(CInt(wRow), wColumn) = wValues(wb, rc)
                                            Else
                                                SL.ValuesN(CInt(wRow), wColumn) = SL.ValuesN(CInt(wRow), wColumn) + wValues(wb, rc)
                                            End If
                                            Exit For
                                        Else
                                            Exit For
                                        End If
                                    End If
                                End If
                            Next wb
                        ElseIf HereBlockFunction = TimeSeriesSpecialFunction.ByMovingAverage Then
                            ' Every period with a value is collected into the cell's array in
                            ' VPeriods, which outlives this call through the ByRef parameter.
                            For t = wFirst To wLast
                                If Not IsNothing(wValues(t, rc)) Then
                                    Dim PVPeriod As New BoardUtilities.TypedPairFast(Of Integer, Integer)(wRow, wColumn)
                                    ' The entry is first added with no array, and the array is
                                    ' created on first use just below.
                                    If Not VPeriods.ContainsKey(PVPeriod) Then
                                        VPeriods.Add(PVPeriod, Nothing)
                                    End If
                                    If iDDrLogic = 0 Then
                                        If IsNothing(VPeriods(PVPeriod)) Then
                                            ' One slot per cycle step, indexed by t - wFirst. For
                                            ' example, with wFirst = 2, period 4 goes to slot 2.
                                            VPeriods(PVPeriod) = New Double(0 To NrCycle - 1) {}
                                        End If
                                        VPeriods(PVPeriod)(t - wFirst) += wValues(t, rc)
                                    Else
                                        If IsNothing(VPeriods(PVPeriod)) Then
                                            VPeriods(PVPeriod) = New Double(0 To NrCycleLogic - 1) {}
                                        End If
                                        ' With a logic relation, the period is mapped through
                                        ' B_RelMoreGet and moved to a zero-based position in the
                                        ' logic time dimension. It is then indexed relative to
                                        ' wFirstLogic in an array of NrCycleLogic slots.
                                        Dim PosDominioRelazione As Integer = oENT.B_RelMoreGet(oStm.oDtb.DDr(iDDrLogic).offs, t + DDeTimeXmin + 1) - 1 - DDeTimeXminLogic
                                        VPeriods(PVPeriod)(PosDominioRelazione - wFirstLogic) += wValues(t, rc)
                                    End If
                                End If
                            Next
                        Else
                            ' Plain mode adds the field total divided by wDivi. For example,
                            ' Values(rc) = 30 and wDivi = 3 add 10 to the cell.
                            SL.ValuesN(CInt(wRow), wColumn) = SL.ValuesN(CInt(wRow), wColumn) + (Values(rc) / wDivi)
                        End If
                    End If
                Next rc
            End If
        End Sub

        ''' <summary>
        ''' Walks every combination of positions over dimensions mNRJ+1 to mNRD, like an odometer
        ''' whose first dimension turns fastest. For each combination and each changed slot group in
        ''' LP.JarrMod, it looks up the record and hands it to NBuffer_1. This overload takes
        ''' Decimal buffers and computes the offset as Decimal.
        ''' </summary>
        Private Sub NBuffer_2(ByRef JarrMIX As List(Of Decimal()), ByRef wAdd As Short,
                              ByRef wWrite As Boolean, BlkNEB2 As Lay_Rga3.NEBtype)
            ' Current position and reset position for each dimension, indexed by dimension number
            ' up to 32.
            Dim dimVai(32) As Integer
            Dim dimFin(32) As Integer
            Dim wi As Short
            Dim Riep As Short = 0
            Dim wa As Short
            Dim wh As Integer
            Dim wc As Integer
            Dim dH As Decimal
            Dim wg As Integer
            ' Each dimension starts at the first position after NEBini whose NEB value is at least
            ' 0. That position is also kept in dimFin as the value to reset to.
            For wi = LP.mNRJ + 1 To LP.mNRD
                dimVai(wi) = BlkNEB2.NEBini(wi) + 1
                Dim ix As Integer = BlkNEB2.NEBend(wi)
                Do While dimVai(wi) <= ix
                    If BlkNEB2.NEB(dimVai(wi)) >= 0 Then
                        dimFin(wi) = dimVai(wi)
                        Riep += 1
                        Exit Do
                    End If
                    dimVai(wi) = dimVai(wi) + 1
                Loop
            Next wi
            ' Riep counts the dimensions that found a start, so the method returns if any
            ' dimension has none. If mNRD equals mNRJ, Riep stays 0 and the loop below never runs.
            If Not Riep >= LP.mNRD - LP.mNRJ Then Exit Sub
            Do While Riep > 0
                dH = 0
                LP.DHpar = 0
                For wa = LP.mNRJ + 1 To LP.mNRD
                    ' dmk gives the stride of each dimension and Sidx the one-based index at the
                    ' current position. For example, strides 1 and 10 with indices 3 and 2 give dH
                    ' = 1 * 2 + 10 * 1 = 12.
                    dH += oStm.oDtb.DDv(LayBlk.DDv).Dims.dmk(wa) * (BlkNEB2.Sidx(dimVai(wa)) - 1)
                    ' LP.DHpar is left holding the sum of NEB values for the current combination,
                    ' so NBuffer_1 can read it through LP.
                    LP.DHpar += BlkNEB2.NEB(dimVai(wa))
                Next wa
                For wh = 0 To UBound(LP.JarrMod)
                    ' Start slot of group wh, moved by wAdd.
                    LP.Sparini = wh * LP.h_FLD_NR + wAdd
                    ' When StradaJ is 1, groups whose state is still 0 get their state from
                    ' InstatJ on first sight.
                    If LP.StradaJ = 1 And LP.JarrMod(wh) = 0 Then LP.JarrMod(wh) = InstatJ(JarrMIX)
                    If LP.JarrMod(wh) = enuMod.Changed Then
                        ''lo so che non e' bello ma tanto chi ci capisce qualcosa?
                        wg = Math.Truncate(LP.Sparini / LP.h_FLD_NR)
                        If oDDv.EngineBit = BoardSharedStructures.EngineBit.Alpha Then
                            Dim PBar5128 As New BoardUtilities.TypedPairFast(Of Integer, Decimal)(wg, dH)
                            If oDDv.BAR5128.ContainsKey(PBar5128) Then
                                ' NBuffer_1 receives the slot just before the group's first slot
                                ' as its cursor.
                                wc = LP.Sparini - 1
                                NBuffer_1(JarrMIX, wc, wWrite, oDDv.BAR5128(PBar5128), Nothing)
                            End If
                        Else
                            Dim PBar5064 As New BoardUtilities.TypedPairFast(Of Integer, Double)(wg, dH)
                            If oDDv.BAR5064.ContainsKey(PBar5064) Then
                                wc = LP.Sparini - 1
                                NBuffer_1(JarrMIX, wc, wWrite, oDDv.BAR5064(PBar5064), Nothing)
                            End If
                        End If
                    End If
                Next wh
                ' Advance the odometer: the first dimension steps forward. If it runs past NEBend
                ' it resets to dimFin and the carry moves on to the next dimension. For example,
                ' ranges 3..4 and 7..8 visit (3,7), (4,7), (3,8) and (4,8). When every dimension
                ' wraps, Riep stays 0 and the loop ends. Positions after the start are not
                ' rechecked against NEB.
                Riep = 0
                For wi = LP.mNRJ + 1 To LP.mNRD
                    dimVai(wi) = dimVai(wi) + 1
                    If dimVai(wi) > BlkNEB2.NEBend(wi) Then
                        dimVai(wi) = dimFin(wi)
                    Else
                        Riep = wi
                        Exit For
                    End If
                Next wi
            Loop
        End Sub
        ''' <summary>
        ''' Double-buffer counterpart of the overload above. It computes dH as Double and converts
        ''' it with CDec for the Decimal-keyed store.
        ''' </summary>
        Private Sub NBuffer_2(ByRef JarrMIX As List(Of Double()), ByRef wAdd As Short,
                              ByRef wWrite As Boolean, BlkNEB2 As Lay_Rga3.NEBtype)
            Dim dimVai(32) As Integer
            Dim dimFin(32) As Integer
            Dim wi As Short
            Dim Riep As Short = 0
            Dim wa As Short
            Dim wh As Integer
            Dim wc As Integer
            Dim dH As Double
            Dim wg As Integer
            For wi = LP.mNRJ + 1 To LP.mNRD
                dimVai(wi) = BlkNEB2.NEBini(wi) + 1
                Dim ix As Integer = BlkNEB2.NEBend(wi)
                Do While dimVai(wi) <= ix
                    If BlkNEB2.NEB(dimVai(wi)) >= 0 Then
                        dimFin(wi) = dimVai(wi)
                        Riep += 1
                        Exit Do
                    End If
                    dimVai(wi) = dimVai(wi) + 1
                Loop
            Next wi
            ' Returns when any dimension in the range has no position with a non-negative NEB
            ' value.
            If Not Riep >= LP.mNRD - LP.mNRJ Then Exit Sub
            Do While Riep > 0
                dH = 0
                LP.DHpar = 0
                For wa = LP.mNRJ + 1 To LP.mNRD
                    ' Same stride-times-index sum as the Decimal overload, built in Double.
                    dH += (oStm.oDtb.DDv(LayBlk.DDv).Dims.dmk(wa) * (BlkNEB2.Sidx(dimVai(wa)) - 1))
                    LP.DHpar += BlkNEB2.NEB(dimVai(wa))
                Next wa
                For wh = 0 To UBound(LP.JarrMod)
                    LP.Sparini = wh * LP.h_FLD_NR + wAdd
                    If LP.StradaJ = 1 And LP.JarrMod(wh) = 0 Then LP.JarrMod(wh) = InstatJ(JarrMIX)
                    If LP.JarrMod(wh) = enuMod.Changed Then
                        ''lo so che non e' bello ma tanto chi ci capisce qualcosa?
                        wg = Math.Truncate(LP.Sparini / LP.h_FLD_NR)
                        If oDDv.EngineBit = BoardSharedStructures.EngineBit.Alpha Then
                            ' The Double offset is converted to Decimal here, so both overloads
                            ' form BAR5128 keys the same way.
                            Dim PBar5128 As New BoardUtilities.TypedPairFast(Of Integer, Decimal)(wg, CDec(dH))
                            If oDDv.BAR5128.ContainsKey(PBar5128) Then
                                wc = LP.Sparini - 1
                                NBuffer_1(JarrMIX, wc, wWrite, oDDv.BAR5128(PBar5128), Nothing)
                            End If
                        Else
                            Dim PBar5064 As New BoardUtilities.TypedPairFast(Of Integer, Double)(wg, dH)
                            If oDDv.BAR5064.ContainsKey(PBar5064) Then
                                wc = LP.Sparini - 1
                                NBuffer_1(JarrMIX, wc, wWrite, oDDv.BAR5064(PBar5064), Nothing)
                            End If
                        End If
                    End If
                Next wh
                ' Same odometer step as the Decimal overload: the first dimension turns fastest
                ' and wraps back to dimFin.
                Riep = 0
                For wi = LP.mNRJ + 1 To LP.mNRD
                    dimVai(wi) = dimVai(wi) + 1
                    If dimVai(wi) > BlkNEB2.NEBend(wi) Then
                        dimVai(wi) = dimFin(wi)
                    Else
                        Riep = wi
                        Exit For
                    End If
                Next wi
            Loop
        End Sub

    End Class


End Module
