' Fills the layout buffers BER (numbers and dates) and BERtxt (text) from sparse chapter records,
' with one overload per value kind: S holds Single, D Double, I Short, T1 String and G Date. Each
' chapter pairs a BitArray, telling which fields hold a value, with a packed vals array, while the
' ByRef cursor SparCur walks jarrTENi, so each call continues where the previous one stopped. A
' jarrTENi entry added to LPdyn.DHpar gives a number whose part above 100000 is the row and whose
' remainder, less BERColIni, is the column; ULong.MaxValue marks a slot with no cell.
' NBuf_MAY_TENdo only numbers rows, NBuffer_1_J03 picks a write, quick or slow fill, and the J00
' overloads place one value straight at LPdyn.DHpar. NBuffer_3_IsTheLastLogicPeriod separately
' decides whether a time slice is the last of its period.
Option Strict Off
Option Explicit On

Imports BEng.Lay_Rga3
Imports BEng.Lay_Rga3.Lay_Rga3
Imports System.Collections
Imports System.Collections.Concurrent
Imports COMMON_TYPES_NET
Imports BEng.TYPES_Layout
Imports BEng.TYPES_DB
Imports BEng.COMMON_GEN
Imports BEng.WCF_ServiceObjectTypes


Partial Public Module Lay_Rga5ten
    Partial Public Class tenRGA
        ''' <summary>
        ''' Numbers the rows for a chapter. For every one of the h_FLD_UB+1 field slots, set or not,
        ''' it advances SparCur and, if the slot is not the ULong.MaxValue marker, takes the row
        ''' part TimeP of LPdyn.DHpar plus the slot entry. The first time a TimeP appears it gets
        ''' the next value of SL.ThisRow, so rows are numbered in order of first appearance and a
        ''' repeated TimeP keeps its number.
        ''' </summary>
        Private Sub NBuf_MAY_TENdo(ByVal cptrI As Z_Test.BAR5TENchapterTypeS, ByRef SparCur As Integer)
            Dim iCol As Integer, TimeP As Integer, GenIdx As Short, bit As Integer
            Dim bits As BitArray
            bits = cptrI.bits
            ' With RowsShowAll the number is kept in the ValuesROW array indexed by TimeP, where 0
            ' means not yet numbered, so TimeP must fall inside that array; otherwise a dictionary
            ' keyed by TimeP holds only the rows that actually occur.
            If SL.RowsShowAll Then
                For GenIdx = 0 To oDDv.h_FLD_UB
                    SparCur += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        ' Worked example: DHpar 1200000 plus slot entry 300007 gives 1500007, and
                        ' integer division by 10^5 gives TimeP 15; the remainder 7 is the column
                        ' part and does not affect the row.
                        TimeP = (LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)) \ (10 ^ 5)
                        If SL.ValuesROW(TimeP).Vrow = 0 Then
                            SL.ThisRow = SL.ThisRow + 1
                            SL.ValuesROW(TimeP).Vrow = SL.ThisRow
                        End If
                    End If
                Next
            Else
                For GenIdx = 0 To oDDv.h_FLD_UB
                    SparCur += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        TimeP = (LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)) \ (10 ^ 5)
                        ' ContainsKey guards the insert, so a TimeP met again in this or a later
                        ' chapter does not consume a new row number.
                        If Not SL.VRowDic.ContainsKey(TimeP) Then
                            SL.ThisRow = SL.ThisRow + 1
                            SL.VRowDic(TimeP) = SL.ThisRow
                        End If
                    End If
                Next
            End If

        End Sub
        ''' <summary>
        ''' Row numbering reads only jarrTENi and the field count, never vals, so this Double
        ''' overload behaves exactly as the Single one.
        ''' </summary>
        Private Sub NBuf_MAY_TENdo(ByVal cptrI As Z_Test.BAR5TENchapterTypeD, ByRef SparCur As Integer)
            Dim iCol As Integer, TimeP As Integer, GenIdx As Short, bit As Integer
            Dim bits As BitArray
            bits = cptrI.bits
            If SL.RowsShowAll Then
                For GenIdx = 0 To oDDv.h_FLD_UB
                    SparCur += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        TimeP = (LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)) \ (10 ^ 5)
                        If SL.ValuesROW(TimeP).Vrow = 0 Then
                            SL.ThisRow = SL.ThisRow + 1
                            SL.ValuesROW(TimeP).Vrow = SL.ThisRow
                        End If
                    End If
                Next
            Else
                For GenIdx = 0 To oDDv.h_FLD_UB
                    SparCur += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        TimeP = (LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)) \ (10 ^ 5)
                        If Not SL.VRowDic.ContainsKey(TimeP) Then
                            SL.ThisRow = SL.ThisRow + 1
                            SL.VRowDic(TimeP) = SL.ThisRow
                        End If
                    End If
                Next
            End If

        End Sub
        ''' <summary>
        ''' Same row numbering for Short chapters.
        ''' </summary>
        Private Sub NBuf_MAY_TENdo(ByVal cptrI As Z_Test.BAR5TENchapterTypeI, ByRef SparCur As Integer)
            Dim iCol As Integer, TimeP As Integer, GenIdx As Short, bit As Integer
            Dim bits As BitArray
            bits = cptrI.bits
            If SL.RowsShowAll Then
                For GenIdx = 0 To oDDv.h_FLD_UB
                    SparCur += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        TimeP = (LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)) \ (10 ^ 5)
                        If SL.ValuesROW(TimeP).Vrow = 0 Then
                            SL.ThisRow = SL.ThisRow + 1
                            SL.ValuesROW(TimeP).Vrow = SL.ThisRow
                        End If
                    End If
                Next
            Else
                For GenIdx = 0 To oDDv.h_FLD_UB
                    SparCur += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        TimeP = (LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)) \ (10 ^ 5)
                        If Not SL.VRowDic.ContainsKey(TimeP) Then
                            SL.ThisRow = SL.ThisRow + 1
                            SL.VRowDic(TimeP) = SL.ThisRow
                        End If
                    End If
                Next
            End If

        End Sub
        ''' <summary>
        ''' Same row numbering for text chapters.
        ''' </summary>
        Private Sub NBuf_MAY_TENdo(ByVal cptrI As Z_Test.BAR5TENchapterTypeT1, ByRef SparCur As Integer)
            Dim iCol As Integer, TimeP As Integer, GenIdx As Short, bit As Integer
            Dim bits As BitArray
            bits = cptrI.bits
            If SL.RowsShowAll Then
                For GenIdx = 0 To oDDv.h_FLD_UB
                    SparCur += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        TimeP = (LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)) \ (10 ^ 5)
                        If SL.ValuesROW(TimeP).Vrow = 0 Then
                            SL.ThisRow = SL.ThisRow + 1
                            SL.ValuesROW(TimeP).Vrow = SL.ThisRow
                        End If
                    End If
                Next
            Else
                For GenIdx = 0 To oDDv.h_FLD_UB
                    SparCur += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        TimeP = (LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)) \ (10 ^ 5)
                        If Not SL.VRowDic.ContainsKey(TimeP) Then
                            SL.ThisRow = SL.ThisRow + 1
                            SL.VRowDic(TimeP) = SL.ThisRow
                        End If
                    End If
                Next
            End If

        End Sub
        ''' <summary>
        ''' Same row numbering for date chapters.
        ''' </summary>
        Private Sub NBuf_MAY_TENdo(ByVal cptrI As Z_Test.BAR5TENchapterTypeG, ByRef SparCur As Integer)
            Dim iCol As Integer, TimeP As Integer, GenIdx As Short, bit As Integer
            Dim bits As BitArray
            bits = cptrI.bits
            If SL.RowsShowAll Then
                For GenIdx = 0 To oDDv.h_FLD_UB
                    SparCur += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        TimeP = (LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)) \ (10 ^ 5)
                        If SL.ValuesROW(TimeP).Vrow = 0 Then
                            SL.ThisRow = SL.ThisRow + 1
                            SL.ValuesROW(TimeP).Vrow = SL.ThisRow
                        End If
                    End If
                Next
            Else
                For GenIdx = 0 To oDDv.h_FLD_UB
                    SparCur += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        TimeP = (LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)) \ (10 ^ 5)
                        If Not SL.VRowDic.ContainsKey(TimeP) Then
                            SL.ThisRow = SL.ThisRow + 1
                            SL.VRowDic(TimeP) = SL.ThisRow
                        End If
                    End If
                Next
            End If

        End Sub
        ''' <summary>
        ''' Chooses how a Single chapter reaches BER. Nothing happens, and SparCur does not move,
        ''' unless LP.SubStrada is 0. A write goes through the ratio-scaling path with the page set
        ''' tenPagesToAlign(iMap0). A read takes the quick path only when LP.ROWmode(wBlk) is 0 and
        ''' LP.MayBeEmpty is off, because the quick path uses the row part of each key directly with
        ''' no lookup in SL.VRowDic.
        ''' </summary>
        Private Sub NBuffer_1_J03(ByVal cptrI As Z_Test.BAR5TENchapterTypeS, ByRef SparCur As Integer,
                                  ByVal wWrite As Boolean, ByVal pagf As Integer, ByRef SavePage As Boolean, ByVal arr3() As UInteger, ByVal cptrK As Integer)
            Dim lPg As Integer, LoadI As Integer
            If LP.SubStrada = 0 Then
                If wWrite Then
                    NBuffer_1aWrite_J03(cptrI, SparCur, oStm.SessionDTB.tenPagesToAlign(iMap0), pagf, SavePage, arr3, cptrK)
                Else
                    ' Uses And rather than AndAlso, so both conditions are evaluated before the
                    ' choice is made.
                    If LP.ROWmode(wBlk) = 0 And Not LP.MayBeEmpty Then
                        NBuffer_1aROquick_J03(cptrI, SparCur)
                    Else
                        NBuffer_1aROslow(cptrI, SparCur)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same dispatch for Double chapters.
        ''' </summary>
        Private Sub NBuffer_1_J03(ByVal cptrI As Z_Test.BAR5TENchapterTypeD, ByRef SparCur As Integer,
                                  ByVal wWrite As Boolean, ByVal pagf As Integer, ByRef SavePage As Boolean, ByVal arr3() As UInteger, ByVal cptrK As Integer)
            Dim lPg As Integer, LoadI As Integer
            If LP.SubStrada = 0 Then
                If wWrite Then
                    NBuffer_1aWrite_J03(cptrI, SparCur, oStm.SessionDTB.tenPagesToAlign(iMap0), pagf, SavePage, arr3, cptrK)
                Else
                    If LP.ROWmode(wBlk) = 0 And Not LP.MayBeEmpty Then
                        NBuffer_1aROquick_J03(cptrI, SparCur)
                    Else
                        NBuffer_1aROslow(cptrI, SparCur)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Same dispatch for Short chapters.
        ''' </summary>
        Private Sub NBuffer_1_J03(ByVal cptrI As Z_Test.BAR5TENchapterTypeI, ByRef SparCur As Integer,
                                  ByVal wWrite As Boolean, ByVal pagf As Integer, ByRef SavePage As Boolean, ByVal arr3() As UInteger, ByVal cptrK As Integer)
            Dim lPg As Integer, LoadI As Integer
            If LP.SubStrada = 0 Then
                If wWrite Then
                    NBuffer_1aWrite_J03(cptrI, SparCur, oStm.SessionDTB.tenPagesToAlign(iMap0), pagf, SavePage, arr3, cptrK)
                Else
                    If LP.ROWmode(wBlk) = 0 And Not LP.MayBeEmpty Then
                        NBuffer_1aROquick_J03(cptrI, SparCur)
                    Else
                        NBuffer_1aROslow(cptrI, SparCur)
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Text chapters have no write branch, so only the two read paths exist, chosen by the same
        ''' ROWmode and MayBeEmpty test.
        ''' </summary>
        Private Sub NBuffer_1_J03(ByVal cptrI As Z_Test.BAR5TENchapterTypeT1, ByRef SparCur As Integer)
            Dim lPg As Integer, LoadI As Integer
            If LP.SubStrada = 0 Then
                If LP.ROWmode(wBlk) = 0 And Not LP.MayBeEmpty Then
                    NBuffer_1aROquick_J03(cptrI, SparCur)
                Else
                    NBuffer_1aROslow(cptrI, SparCur)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Date chapters likewise have only the quick and slow read paths.
        ''' </summary>
        Private Sub NBuffer_1_J03(ByVal cptrI As Z_Test.BAR5TENchapterTypeG, ByRef SparCur As Integer)
            Dim lPg As Integer, LoadI As Integer
            If LP.SubStrada = 0 Then
                If LP.ROWmode(wBlk) = 0 And Not LP.MayBeEmpty Then
                    NBuffer_1aROquick_J03(cptrI, SparCur)
                Else
                    NBuffer_1aROslow(cptrI, SparCur)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Places one Single value at the cell encoded by LPdyn.DHpar itself, with no jarrTENi
        ''' offset and no SparCur movement, adding it to what BER already holds.
        ''' </summary>
        Private Sub NBuffer_1aROquick_J00(ByVal vals As Single)
            Dim Seq As ULong, iRow As Integer, iCol As Integer
            Seq = LPdyn.DHpar
            iRow = Seq \ 100000
            ' Example: DHpar 1500007 with BERColIni 2 gives row 15 and column 5; the multiply uses
            ' 100000.0, so the subtraction runs in Double and is converted to Integer on
            ' assignment.
            iCol = Seq - iRow * 100000.0 - BERColIni
            ' The raw row part is then replaced by the number SL.VRowDic holds for it, so that key
            ' is expected to be registered already.
            If LP.MayBeEmpty Then  ' in this case there are gaps in the figures based on dates !
                iRow = SL.VRowDic(iRow)
            End If

            BER(iRow, iCol) += vals
        End Sub

        ''' <summary>
        ''' Same placement for a Double value.
        ''' </summary>
        Private Sub NBuffer_1aROquick_J00(ByVal vals As Double)
            Dim Seq As ULong, iRow As Integer, iCol As Integer
            Seq = LPdyn.DHpar
            iRow = Seq \ 100000
            iCol = Seq - iRow * 100000.0 - BERColIni
            If LP.MayBeEmpty Then  ' in this case there are gaps in the figures based on dates !
                iRow = SL.VRowDic(iRow)
            End If

            BER(iRow, iCol) += vals
        End Sub
        ''' <summary>
        ''' Same placement for an Integer value, with a wider remapping rule below.
        ''' </summary>
        Private Sub NBuffer_1aROquick_J00(ByVal vals As Integer)
            Dim Seq As ULong, iRow As Integer, iCol As Integer
            Seq = LPdyn.DHpar
            iRow = Seq \ 100000
            iCol = Seq - iRow * 100000.0 - BERColIni
            ' Unlike the other J00 overloads, this one also remaps the row whenever
            ' LP.ROWmode(wBlk) is not 0, not only when MayBeEmpty is set.
            If LP.ROWmode(wBlk) <> 0 OrElse LP.MayBeEmpty Then  ' in this case there are gaps in the figures based on dates !
                iRow = SL.VRowDic(iRow)
            End If

            BER(iRow, iCol) += vals
        End Sub
        ''' <summary>
        ''' Text goes into BERtxt and replaces any earlier text at that cell instead of
        ''' accumulating.
        ''' </summary>
        Private Sub NBuffer_1aROquick_J00(ByVal vals As String)
            Dim Seq As ULong, iRow As Integer, iCol As Integer
            Seq = LPdyn.DHpar
            iRow = Seq \ 100000
            iCol = Seq - iRow * 100000.0 - BERColIni
            If LP.MayBeEmpty Then  ' in this case there are gaps in the figures based on dates !
                iRow = SL.VRowDic(iRow)
            End If
            BERtxt(iRow, iCol) = vals
        End Sub
        ''' <summary>
        ''' Dates are stored as OLE Automation date numbers and overwrite the cell, so of two dates
        ''' for one cell only the last remains.
        ''' </summary>
        Private Sub NBuffer_1aROquick_J00(ByVal vals As Date)
            Dim Seq As ULong, iRow As Integer, iCol As Integer
            Seq = LPdyn.DHpar
            iRow = Seq \ 100000
            iCol = Seq - iRow * 100000.0 - BERColIni
            If LP.MayBeEmpty Then  ' in this case there are gaps in the figures based on dates !
                iRow = SL.VRowDic(iRow)
            End If

            BER(iRow, iCol) = vals.ToOADate
        End Sub
        ''' <summary>
        ''' Quick read for Single chapters. It walks all h_FLD_UB+1 field slots, advancing SparCur
        ''' for each, and takes the next packed value for each set bit. That value is added to BER
        ''' at the row and column decoded from LPdyn.DHpar plus the slot entry, with no row
        ''' remapping.
        ''' </summary>
        Private Sub NBuffer_1aROquick_J03(ByVal cptrI As Z_Test.BAR5TENchapterTypeS, ByRef SparCur As Integer)
            Dim iRow As Integer, iCol As Integer, GenIdx As Short, idxVals As Short
            Dim bits As BitArray, vals() As Single, lVal As Single, Value As ULong

            ' Starts at -1 so the first set bit reads vals(0); vals holds only set fields, e.g.
            ' bits 1,0,1 map fields 0 and 2 to vals(0) and vals(1).
            idxVals = -1
            bits = cptrI.bits
            vals = cptrI.vals

            For GenIdx = 0 To oDDv.h_FLD_UB
                SparCur += 1
                If bits(GenIdx) Then
                    ' The value index moves on for every set bit, even when the slot turns out to
                    ' be the ULong.MaxValue marker, which keeps vals aligned with the bits.
                    idxVals += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        ' Example: DHpar 1200000 plus entry 300007 is 1500007, giving row 15 and,
                        ' with BERColIni 2, column 5.
                        Value = LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)
                        iRow = Value \ 100000
                        iCol = Value - iRow * 100000.0 - BERColIni
                        ' Accumulates, so values from several chapters landing on one cell are
                        ' summed there.
                        BER(iRow, iCol) += vals(idxVals)

                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Same walk as the Single overload, adding Double values.
        ''' </summary>
        Private Sub NBuffer_1aROquick_J03(ByVal cptrI As Z_Test.BAR5TENchapterTypeD, ByRef SparCur As Integer)
            Dim iRow As Integer, iCol As Integer, GenIdx As Short, idxVals As Short
            Dim bits As BitArray, vals() As Double, lVal As Double, Value As ULong

            idxVals = -1
            bits = cptrI.bits
            vals = cptrI.vals

            For GenIdx = 0 To oDDv.h_FLD_UB
                SparCur += 1
                If bits(GenIdx) Then
                    idxVals += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        Value = LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)
                        iRow = Value \ 100000
                        iCol = Value - iRow * 100000.0 - BERColIni
                        BER(iRow, iCol) += vals(idxVals)
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Same walk, adding Short values into BER.
        ''' </summary>
        Private Sub NBuffer_1aROquick_J03(ByVal cptrI As Z_Test.BAR5TENchapterTypeI, ByRef SparCur As Integer)
            Dim iRow As Integer, iCol As Integer, GenIdx As Short, idxVals As Short
            Dim bits As BitArray, vals() As Short, lVal As Short, Value As ULong

            idxVals = -1
            bits = cptrI.bits
            vals = cptrI.vals

            For GenIdx = 0 To oDDv.h_FLD_UB
                SparCur += 1
                If bits(GenIdx) Then
                    idxVals += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        Value = LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)
                        iRow = Value \ 100000
                        iCol = Value - iRow * 100000.0 - BERColIni
                        BER(iRow, iCol) += vals(idxVals)
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Same walk for text chapters.
        ''' </summary>
        Private Sub NBuffer_1aROquick_J03(ByVal cptrI As Z_Test.BAR5TENchapterTypeT1, ByRef SparCur As Integer)
            Dim iRow As Integer, iCol As Integer, GenIdx As Short, idxVals As Short
            Dim bits As BitArray, vals() As String, lVal As String, Value As ULong

            idxVals = -1
            bits = cptrI.bits
            vals = cptrI.vals

            For GenIdx = 0 To oDDv.h_FLD_UB
                SparCur += 1
                If bits(GenIdx) Then
                    idxVals += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        Value = LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)
                        iRow = Value \ 100000
                        iCol = Value - iRow * 100000.0 - BERColIni
                        ' Text overwrites BERtxt at the decoded cell rather than summing.
                        BERtxt(iRow, iCol) = vals(idxVals)
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Same walk for date chapters.
        ''' </summary>
        Private Sub NBuffer_1aROquick_J03(ByVal cptrI As Z_Test.BAR5TENchapterTypeG, ByRef SparCur As Integer)
            Dim iRow As Integer, iCol As Integer, GenIdx As Short, idxVals As Short
            Dim bits As BitArray, vals() As Date, lVal As Date, Value As ULong

            idxVals = -1
            bits = cptrI.bits
            vals = cptrI.vals

            For GenIdx = 0 To oDDv.h_FLD_UB
                SparCur += 1
                If bits(GenIdx) Then
                    idxVals += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        Value = LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)
                        iRow = Value \ 100000
                        iCol = Value - iRow * 100000.0 - BERColIni
                        ' Dates overwrite the cell as OLE Automation numbers.
                        BER(iRow, iCol) = vals(idxVals).ToOADate
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Write path for Single chapters, with the quick read's walk and cell decoding. Before
        ''' adding each value it reads SL.ValRat.DBL at the row and raw column (column plus
        ''' BERColIni). If that ratio is not 1, the value is scaled, the page is marked for saving
        ''' and for alignment, and, when registration applies, the scaled value is also recorded in
        ''' the chapter's delta bits and values.
        ''' </summary>
        Private Sub NBuffer_1aWrite_J03(ByVal cptrI As Z_Test.BAR5TENchapterTypeS, ByRef SparCur As Integer,
                ByRef tenPagesToAlign As ConcurrentDictionary(Of ULong, Byte), ByVal pagf As Integer, ByRef SavePage As Boolean, ByVal arr3() As UInteger, ByVal cptrK As Integer)
            Dim iRow As Integer, iCol As Integer, GenIdx As Short, idxVals As Short
            Dim bits As BitArray, lVal As Single, Value As ULong, vals() As Single
            Dim NeedToRegister As Boolean

            ' Computed once per call, not per field; AndAlso stops at the first false condition,
            ' and all four must hold for scaled cells to be registered.
            NeedToRegister = oStm.oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider AndAlso oDDv.iBiggest AndAlso Not oDDv.tmpLocalCube


            idxVals = -1
            bits = cptrI.bits
            vals = cptrI.vals

            For GenIdx = 0 To oDDv.h_FLD_UB
                SparCur += 1
                If bits(GenIdx) Then
                    idxVals += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        Value = LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)
                        iRow = Value \ 100000
                        iCol = Value - iRow * 100000.0 - BERColIni
                        ' A ratio of exactly 1 leaves the value, SavePage and tenPagesToAlign
                        ' untouched, so only cells whose ratio differs from 1 cause a save.
                        If SL.ValRat.DBL(iRow, iCol + BERColIni) <> 1 Then
                            Dim AdhocPag As ULong
                            ' The page key puts pagf above four decimal digits that hold iDDv,
                            ' e.g. pagf 37 and iDDv 5 give 370005; TryAdd ignores a key already
                            ' present, so each page is listed once however many of its cells are
                            ' scaled.
                            AdhocPag = pagf * 10000.0 + oDDv.iDDv
                            tenPagesToAlign.TryAdd(AdhocPag, 0)

                            ' The scaled value replaces the entry in vals, so both the registered
                            ' value and the amount added to BER below are the scaled one.
                            vals(idxVals) *= SL.ValRat.DBL(iRow, iCol + BERColIni)
                            ' This method only ever sets SavePage, never clears it, so once any
                            ' cell is scaled it stays True for the caller.
                            SavePage = True
                            If NeedToRegister Then
                                ' The bits and values record is fetched for each scaled cell, and
                                ' field GenIdx is marked present with its scaled value.
                                Dim b1 As DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, oDDv, iMap0, arr3, cptrK, Nothing)
                                b1.Bits(GenIdx) = True
                                b1.wrecX(GenIdx) = vals(idxVals)
                            End If
                        End If
                        ' Added for every valid slot, whether it was scaled or not.
                        BER(iRow, iCol) += vals(idxVals)

                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Same write path for Double chapters.
        ''' </summary>
        Private Sub NBuffer_1aWrite_J03(ByVal cptrI As Z_Test.BAR5TENchapterTypeD, ByRef SparCur As Integer,
               ByRef tenPagesToAlign As ConcurrentDictionary(Of ULong, Byte), ByVal pagf As Integer, ByRef SavePage As Boolean, ByVal arr3() As UInteger, ByVal cptrK As Integer)
            Dim iRow As Integer, iCol As Integer, GenIdx As Short, idxVals As Short
            Dim bits As BitArray, lVal As Double, Value As ULong, vals() As Double
            Dim NeedToRegister As Boolean

            NeedToRegister = oStm.oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider AndAlso oDDv.iBiggest AndAlso Not oDDv.tmpLocalCube


            idxVals = -1
            bits = cptrI.bits
            vals = cptrI.vals

            For GenIdx = 0 To oDDv.h_FLD_UB
                SparCur += 1
                If bits(GenIdx) Then
                    idxVals += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        Value = LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)
                        iRow = Value \ 100000
                        iCol = Value - iRow * 100000.0 - BERColIni
                        If SL.ValRat.DBL(iRow, iCol + BERColIni) <> 1 Then
                            Dim AdhocPag As ULong
                            AdhocPag = pagf * 10000.0 + oDDv.iDDv
                            tenPagesToAlign.TryAdd(AdhocPag, 0)

                            vals(idxVals) *= SL.ValRat.DBL(iRow, iCol + BERColIni)
                            SavePage = True
                            If NeedToRegister Then
                                Dim b1 As DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, oDDv, iMap0, arr3, cptrK, Nothing)
                                b1.Bits(GenIdx) = True
                                b1.wrecX(GenIdx) = vals(idxVals)
                            End If
                        End If
                        BER(iRow, iCol) += vals(idxVals)

                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Same write path for Short chapters.
        ''' </summary>
        Private Sub NBuffer_1aWrite_J03(ByVal cptrI As Z_Test.BAR5TENchapterTypeI, ByRef SparCur As Integer,
         ByRef tenPagesToAlign As ConcurrentDictionary(Of ULong, Byte), ByVal pagf As Integer, ByRef SavePage As Boolean, ByVal arr3() As UInteger, ByVal cptrK As Integer)
            Dim iRow As Integer, iCol As Integer, GenIdx As Short, idxVals As Short
            Dim bits As BitArray, lVal As Single, Value As ULong, vals() As Short
            Dim NeedToRegister As Boolean

            NeedToRegister = oStm.oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider AndAlso oDDv.iBiggest AndAlso Not oDDv.tmpLocalCube


            idxVals = -1
            bits = cptrI.bits
            vals = cptrI.vals

            For GenIdx = 0 To oDDv.h_FLD_UB
                SparCur += 1
                If bits(GenIdx) Then
                    idxVals += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        Value = LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)
                        iRow = Value \ 100000
                        iCol = Value - iRow * 100000.0 - BERColIni
                        If SL.ValRat.DBL(iRow, iCol + BERColIni) <> 1 Then
                            Dim AdhocPag As ULong
                            AdhocPag = pagf * 10000.0 + oDDv.iDDv
                            tenPagesToAlign.TryAdd(AdhocPag, 0)

                            ' A Short multiplied by a Double ratio is converted back to Short on
                            ' assignment under Option Strict Off, so the stored value is rounded
                            ' to a whole number.
                            vals(idxVals) *= SL.ValRat.DBL(iRow, iCol + BERColIni)
                            SavePage = True
                            If NeedToRegister Then
                                Dim b1 As DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, oDDv, iMap0, arr3, cptrK, Nothing)
                                b1.Bits(GenIdx) = True
                                b1.wrecX(GenIdx) = vals(idxVals)
                            End If
                        End If
                        BER(iRow, iCol) += vals(idxVals)

                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Slow read for Single chapters. It walks slots and values exactly like the quick path,
        ''' but gets the target cell from GetMyRowColTEN, passing the slot position and the
        ''' NoTimeAggreg flag, instead of decoding it inline. NBuffer_1_J03 takes this path when
        ''' ROWmode is not 0 or MayBeEmpty is on.
        ''' </summary>
        Private Sub NBuffer_1aROslow(ByVal cptrI As Z_Test.BAR5TENchapterTypeS, ByRef SparCur As Integer)
            Dim iRow As Integer, iCol As Integer, GenIdx As Short, idxVals As Short
            Dim bits As BitArray, vals() As Single, lVal As Single, Value As ULong
            Dim suppressTimechange, NoTimeAggreg As Boolean


            ' Computed once per call: true only when gaps are possible, not all rows are shown,
            ' and the session job's JOBcnj is 0.
            NoTimeAggreg = LP.MayBeEmpty AndAlso Not SL.RowsShowAll AndAlso oStm.SessionDTB.oJob.JOBcnj = 0
            idxVals = -1
            bits = cptrI.bits
            vals = cptrI.vals

            For GenIdx = 0 To oDDv.h_FLD_UB
                SparCur += 1
                If bits(GenIdx) Then
                    idxVals += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        ' Called only for set bits on valid slots, so the marker slots never reach
                        ' the row and column lookup.
                        GetMyRowColTEN(iRow, iCol, SparCur, NoTimeAggreg)
                        BER(iRow, iCol) += vals(idxVals)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Same slow walk, adding Double values.
        ''' </summary>
        Private Sub NBuffer_1aROslow(ByVal cptrI As Z_Test.BAR5TENchapterTypeD, ByRef SparCur As Integer)
            Dim iRow As Integer, iCol As Integer, GenIdx As Short, idxVals As Short
            Dim bits As BitArray, vals() As Double, lVal As Double, Value As ULong
            Dim suppressTimechange, NoTimeAggreg As Boolean

            NoTimeAggreg = LP.MayBeEmpty AndAlso Not SL.RowsShowAll AndAlso oStm.SessionDTB.oJob.JOBcnj = 0
            idxVals = -1
            bits = cptrI.bits
            vals = cptrI.vals

            For GenIdx = 0 To oDDv.h_FLD_UB
                SparCur += 1
                If bits(GenIdx) Then
                    idxVals += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        GetMyRowColTEN(iRow, iCol, SparCur, NoTimeAggreg)
                        BER(iRow, iCol) += vals(idxVals)
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Same slow walk, adding Short values.
        ''' </summary>
        Private Sub NBuffer_1aROslow(ByVal cptrI As Z_Test.BAR5TENchapterTypeI, ByRef SparCur As Integer)
            Dim iRow As Integer, iCol As Integer, GenIdx As Short, idxVals As Short
            Dim bits As BitArray, vals() As Short, lVal As Short, Value As ULong
            Dim suppressTimechange, NoTimeAggreg As Boolean

            NoTimeAggreg = LP.MayBeEmpty AndAlso Not SL.RowsShowAll AndAlso oStm.SessionDTB.oJob.JOBcnj = 0
            idxVals = -1
            bits = cptrI.bits
            vals = cptrI.vals

            For GenIdx = 0 To oDDv.h_FLD_UB
                SparCur += 1
                If bits(GenIdx) Then
                    idxVals += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        GetMyRowColTEN(iRow, iCol, SparCur, NoTimeAggreg)
                        BER(iRow, iCol) += vals(idxVals)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Same slow walk for text, overwriting BERtxt at each cell.
        ''' </summary>
        Private Sub NBuffer_1aROslow(ByVal cptrI As Z_Test.BAR5TENchapterTypeT1, ByRef SparCur As Integer)
            Dim iRow As Integer, iCol As Integer, GenIdx As Short, idxVals As Short
            Dim bits As BitArray, vals() As String, lVal As String, Value As ULong
            Dim suppressTimechange, NoTimeAggreg As Boolean

            NoTimeAggreg = LP.MayBeEmpty AndAlso Not SL.RowsShowAll AndAlso oStm.SessionDTB.oJob.JOBcnj = 0
            idxVals = -1
            bits = cptrI.bits
            vals = cptrI.vals

            For GenIdx = 0 To oDDv.h_FLD_UB
                SparCur += 1
                If bits(GenIdx) Then
                    idxVals += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        GetMyRowColTEN(iRow, iCol, SparCur, NoTimeAggreg)
                        BERtxt(iRow, iCol) = vals(idxVals)
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Same slow walk for dates, overwriting each cell with its OLE Automation number.
        ''' </summary>
        Private Sub NBuffer_1aROslow(ByVal cptrI As Z_Test.BAR5TENchapterTypeG, ByRef SparCur As Integer)
            Dim iRow As Integer, iCol As Integer, GenIdx As Short, idxVals As Short
            Dim bits As BitArray, vals() As Date, lVal As Date, Value As ULong
            Dim suppressTimechange, NoTimeAggreg As Boolean

            NoTimeAggreg = LP.MayBeEmpty AndAlso Not SL.RowsShowAll AndAlso oStm.SessionDTB.oJob.JOBcnj = 0

            idxVals = -1
            bits = cptrI.bits
            vals = cptrI.vals

            For GenIdx = 0 To oDDv.h_FLD_UB
                SparCur += 1
                If bits(GenIdx) Then
                    idxVals += 1
                    If jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) < ULong.MaxValue Then
                        GetMyRowColTEN(iRow, iCol, SparCur, NoTimeAggreg)
                        BER(iRow, iCol) = vals(idxVals).ToOADate
                    End If
                End If
            Next
        End Sub
        ''' <summary>
        ''' Has no body, so a call leaves wAdd, wWrite and every buffer unchanged.
        ''' </summary>
        Private Sub NBuffer_2(ByRef wAdd As Short, ByRef wWrite As Boolean, ByVal BlkNEB2 As Lay_Rga3.NEBtype)
            'cannot access this phase for RGA5
        End Sub
        ''' <summary>
        ''' Decides whether slice sIdx ends the logical period. It tests, in order, the last
        ''' existing slice, the last slice in status and the last loaded slice, then compares the
        ''' B_RelMoreGet values of entity FisDDe at offset TimeLogicRofs for sIdx, sIdx+1 and the
        ''' last loaded slice. The first rule that matches decides, so a slice that is both last
        ''' existing and last in status returns True. Inside this function oStm is the parameter,
        ''' which hides the class member of that name.
        ''' </summary>
        Private Function NBuffer_3_IsTheLastLogicPeriod(ByVal oStm As oStmType, ByVal FisDDe As Short, ByVal TimeLogicRofs As Short,
                                                     ByVal sIdx As Integer, ByVal sIdxLastInStatus As Integer, ByVal sIdxLastLoaded As Integer, ByVal sIdxLastExisting As Integer) As Boolean
            Try
                ' if the current sliceCur is the last existing DDV item, so we reach the END. OK
                If sIdx = sIdxLastExisting Then
                    Return True
                End If
                ' if we are in "status" slice, so current is after last existing, but there IS more
                If sIdx = sIdxLastInStatus Then
                    ' now we check IF the slices after the Status are actually "done". TESTED 20130917
                    Return sIdxLastLoaded > sIdxLastInStatus ' if something was loaded after last status, so SOME information from lInStatus was NOT loaded
                End If

                Dim relAbsI1 As Integer
                ' The slice after sIdx; only the B_RelMoreGet checks below use it.
                relAbsI1 = sIdx + 1

                ' if the current sliceCur is the last LOADed slice then it IS the last OK, unless it has some "more"

                If sIdx = sIdxLastLoaded Then
                    Return True
                End If

                ' if relabsI1 is 0, we step right to the last in the slice, and slices can have only one element ...
                If oStm.oDtb.ENT(FisDDe).B_RelMoreGet(TimeLogicRofs, relAbsI1) = 0 Then
                    Return True
                End If

                Dim LastRelATMoreSliceI1 As Integer
                ' Reads the same value as the test just above, which was not 0 if execution got
                ' here.
                LastRelATMoreSliceI1 = oStm.oDtb.ENT(FisDDe).B_RelMoreGet(TimeLogicRofs, relAbsI1)
                ' from a pair LSREL,LSABS, get the highest relabs in the LSABS TAB DAY
                Dim LastRelATMoreSliceCur As Integer
                ' Both comparison values add 1, making them the successors of the current and last
                ' loaded slices' values, while the next slice's value is used as is.
                LastRelATMoreSliceCur = oStm.oDtb.ENT(FisDDe).B_RelMoreGet(TimeLogicRofs, sIdx) + 1
                Dim LastRelATMoreSliceLoaded As Integer
                LastRelATMoreSliceLoaded = oStm.oDtb.ENT(FisDDe).B_RelMoreGet(TimeLogicRofs, sIdxLastLoaded) + 1

                ' Worked example: values 4 for sIdx, 5 for sIdx+1 and 8 for the last loaded slice
                ' give 5 = 4+1 and 5 <> 8+1, so True; if sIdx+1 gave 7 instead, the first test
                ' fails and the result is False.
                Return (LastRelATMoreSliceI1 = LastRelATMoreSliceCur) AndAlso Not (LastRelATMoreSliceI1 = LastRelATMoreSliceLoaded)
            Catch ex As Exception
                ' Any exception raised by the checks above is swallowed and reported as not the
                ' last period.
                Return False
            End Try
        End Function
    End Class
End Module
