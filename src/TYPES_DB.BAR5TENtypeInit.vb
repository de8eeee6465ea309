' Builds and prepares the per-map storage of a BAR5TEN value set, and turns one map of it into a
' flat join table of coordinate arrays and numeric values. The BAR5TENtype constructor sizes its
' per-map arrays (indices 0 to MAPSnr0) by engine bit, value type and version. After that,
' InitializePhase1 creates one BAR5TENtypeMAP per index, InitializePhase2 sizes the chunk
' capacity, and InitializeVariances adds per-variance dictionaries and page lists.
' JoinBlockTableDo_NUM reads a map's key dictionary and baseline pages, filters them by
' per-dimension selections and stores the surviving rows in a block's join table.
Imports BoardSharedStructures.TypesBase
Imports BoardSharedStructures.SpecialDIMs
Imports BoardSharedStructures

Partial Public Module TYPES_DB

#Region "BAR5TEN"

    Partial Public Class BAR5TENtypeMAP

        ''' <summary>
        ''' Produces one row per stored cell whose coordinates are all selected. The first nrd_H
        ''' coordinates come from the dictionary key, and the rest are decoded from the cell's
        ''' packed join value. Coordinate c of dimension r counts as selected when
        ''' DDeSelA(Dims.DDe(r + 1))(c) is nonzero.
        ''' </summary>
        Public Sub JoinBlockTableDo_NUM(ByVal oStm As oStmType, ByVal blk As Short, ByVal DDeSelA As Dictionary(Of Short, Byte()))

            ' Rows and their values are kept in step, so ARRs(i) pairs with VALs(i).
            Dim tmpARRs As New List(Of Integer())
            Dim tmpVALs As New List(Of Double)

            ' Key dictionary of this map: each key holds the header coordinates, and each value is
            ' a page index passed to PageGet_S.
            Dim d2 As Dictionary(Of UInteger(), UInteger) = oDDv.BAR5TEN.tenDICS(iMap0)
            Dim nRdH1 As Short = oDDv.Dims.nrd_H - 1
            Dim nRd As Integer = oDDv.Dims.nrd
            Dim oDDj As DDjType = oDDv.BAR5TEN.tenDDj

            ' Scratch coordinate buffer reused for every row. Slots 0 to nrd_H - 1 are rewritten
            ' per key and the remaining slots per cell, which is why it is copied before being
            ' stored.
            Dim cArr(oDDv.Dims.nrd - 1) As Integer
            Dim cIdx As Integer
            Dim cArrUI As UInteger : Dim cArrUL As ULong

            For Each keyH As UInteger() In d2.Keys

                Dim save As Boolean = True

                ' Stops at the first unselected header coordinate and leaves cArr partly
                ' overwritten. This does no harm, because a skipped key is never stored and the
                ' next key rewrites these slots.
                For r1 As Short = 0 To nRdH1

                    cIdx = CInt(keyH(r1))

                    ' Dims.DDe is indexed from 1, hence r1 + 1; a dimension missing from DDeSelA
                    ' makes the Item lookup throw.
                    If DDeSelA.Item(oDDv.Dims.DDe(r1 + 1))(cIdx) = 0 Then
                        save = False : Exit For
                    End If

                    cArr(r1) = cIdx

                Next

                '-----------------------------------------------
                If Not save Then Continue For
                '-----------------------------------------------

                Dim pageIdx As UInteger = d2(keyH)
                ' The page is always read as a Single-valued page of the BaseLine variance.
                Dim oPage As BAR5TENpageTypeS = oDDv.BAR5TEN.PageGet_S(CShort(iMap0), pageIdx, VarianceModeEnum.BaseLine)

                For Each chapterKey As Integer In oPage.cptr.Keys

                    ' Position in oChapter.vals. Values are stored densely in the order of set
                    ' bits, so this advances for every set bit, including cells the selection
                    ' later rejects.
                    Dim valIdx As Integer = -1
                    Dim oChapter As BAR5TENchapterTypeS = oPage.cptr(chapterKey)
                    Dim bits As BitArray = oChapter.bits

                    ' Each chapter covers h_FLD_NR cells, one per bit from 0 to h_FLD_UB.
                    For bitIdx As Integer = 0 To oDDv.h_FLD_UB

                        If bits(bitIdx) Then

                            ' Global cell number; for example, if h_FLD_NR were 64, chapter 3 bit
                            ' 5 gives 3 * 64 + 5 = 197.
                            Dim cellIdx As Integer = chapterKey * oDDv.h_FLD_NR + bitIdx

                            'Get columns
                            Dim sColsA As Integer()
                            ' Arr5 is chunked, so cell 197 is read at Arr5(197 \ K_JARR)(197 Mod
                            ' K_JARR). SidxsOf decodes the packed value (UInteger for T1, ULong
                            ' for T2 to T4) into the coordinates of dimensions nrd_H onward.
                            Select Case oDDj.EngineBit
                                Case T1_BT_DIM4 : cArrUI = CUInt(oDDj.JAR5T1Ds(iMap0).Arr5(cellIdx \ K_JARR)(cellIdx Mod K_JARR)) : sColsA = oDDj.JAR5T1Ds(iMap0).SidxsOf(cArrUI)
                                Case T2_BT_DIM4 : cArrUL = oDDj.JAR5T2Ds(iMap0).Arr5(cellIdx \ K_JARR)(cellIdx Mod K_JARR) : sColsA = oDDj.JAR5T2Ds(iMap0).SidxsOf(cArrUL)
                                Case T3_BT_DIM4 : cArrUL = oDDj.JAR5T3Ds(iMap0).Arr5(cellIdx \ K_JARR)(cellIdx Mod K_JARR) : sColsA = oDDj.JAR5T3Ds(iMap0).SidxsOf(cArrUL)
                                Case T4_BT_DIM4 : cArrUL = oDDj.JAR5T4Ds(iMap0).Arr5(cellIdx \ K_JARR)(cellIdx Mod K_JARR) : sColsA = oDDj.JAR5T4Ds(iMap0).SidxsOf(cArrUL)
                                Case T5_BT_DEF
                            End Select

                            valIdx += 1

                            ' Reset for each cell, since a previous cell's rejection may have
                            ' cleared it.
                            save = True

                            For r1 As Short = oDDv.Dims.nrd_H To CShort(oDDv.Dims.nrd - 1)

                                ' sColsA starts at the first non-header dimension, so dimension r1
                                ' reads entry r1 - nrd_H.
                                cIdx = sColsA(r1 - oDDv.Dims.nrd_H)

                                If DDeSelA(oDDv.Dims.DDe(r1 + 1))(cIdx) = 0 Then
                                    '-----------------------------------------------
                                    save = False : Exit For
                                    '-----------------------------------------------
                                End If

                                cArr(r1) = cIdx

                            Next
                            '------------
                            If save Then
                                '------------
                                Dim tmpArr(oDDv.Dims.nrd - 1) As Integer
                                ' Copies all nrd coordinates so that later rows, which reuse cArr,
                                ' cannot alter rows already stored.
                                Array.Copy(cArr, tmpArr, nRd)
                                tmpARRs.Add(tmpArr)
                                ' The chapter value at the set-bit position is widened to Double.
                                tmpVALs.Add(CDbl(oChapter.vals(valIdx)))
                            End If
                            '------------

                        End If

                    Next

                Next

            Next

            ' Replaces rather than appends the join table of this map in block blk; any earlier
            ' ARRs and VALs are dropped.
            oStm.oLay.Block(blk).JoinTable(iMap0).iBlk = blk

            oStm.oLay.Block(blk).JoinTable(iMap0).ARRs = tmpARRs
            oStm.oLay.Block(blk).JoinTable(iMap0).VALs = tmpVALs

        End Sub

        ''' <summary>
        ''' Text values build no join table, and the block's JoinTable is left untouched.
        ''' </summary>
        Public Sub JoinBlockTableDo_TXT(ByVal oStm As oStmType, ByVal blk As Short, ByVal DDeSelA As Dictionary(Of Short, Byte()))
            '' N/A
        End Sub

        ''' <summary>
        ''' Date values build no join table, and the block's JoinTable is left untouched.
        ''' </summary>
        Public Sub JoinBlockTableDo_DAY(ByVal oStm As oStmType, ByVal blk As Short, ByVal DDeSelA As Dictionary(Of Short, Byte()))
            '' N/A
        End Sub

    End Class

    Partial Public NotInheritable Class BAR5TENtype

        ''' <summary>
        ''' Owning value set, also handed to every map created in InitializePhase1.
        ''' </summary>
        Private oDDv As DDvType

        Public tenDDj As DDjType
        ''' <summary>
        ''' One key dictionary per map index, mapping coordinate keys to page indices.
        ''' </summary>
        Public tenDICS() As Dictionary(Of UInteger(), UInteger)

        ''' <summary>
        ''' Plain value lists, allocated only for the T5_BT_DEF engine bit.
        ''' </summary>
        Public tenVals_S() As List(Of Single)
        Public tenVals_D() As List(Of Double)
        Public tenVals_I() As List(Of Integer)
        Public tenVals_T1() As List(Of String)
        Public tenVals_G() As List(Of Date)

        ''' <summary>
        ''' Page lists per map, allocated only for the T1 to T4 engine bits.
        ''' </summary>
        Public tenHBMP_S() As List(Of BAR5TENpageTypeS)
        Public tenHBMP_D() As List(Of BAR5TENpageTypeD)
        Public tenHBMP_I() As List(Of BAR5TENpageTypeI)
        Public tenHBMP_T1() As List(Of BAR5TENpageTypeT1)
        Public tenHBMP_G() As List(Of BAR5TENpageTypeG)

        ''' <summary>
        ''' Read buffers, allocated only when ver is 1.
        ''' </summary>
        Public tmpREAD_S() As List(Of List(Of tenKeyValPair(Of Single)))
        Public tmpREAD_D() As List(Of List(Of tenKeyValPair(Of Double)))
        Public tmpREAD_I() As List(Of List(Of tenKeyValPair(Of Int16)))
        Public tmpREAD_T1() As List(Of List(Of tenKeyValPair(Of String)))
        Public tmpREAD_G() As List(Of List(Of tenKeyValPair(Of DateTime)))

        'Variances

        Public tenDICS_VAR() As Dictionary(Of VarianceModeEnum, Dictionary(Of UInteger(), UInteger))
        ''' <summary>
        ''' Per-map page lists keyed by variance mode, filled by InitializeVariances.
        ''' </summary>
        Public tenHBMP_S_VAR() As Dictionary(Of VarianceModeEnum, List(Of BAR5TENpageTypeS))
        Public tenHBMP_D_VAR() As Dictionary(Of VarianceModeEnum, List(Of BAR5TENpageTypeD))

        Public tenDICS_VAR_TMP_S() As Dictionary(Of VarianceModeEnum, Dictionary(Of UInteger(), BAR5TENpageTypeS))
        Public tenDICS_VAR_TMP_D() As Dictionary(Of VarianceModeEnum, Dictionary(Of UInteger(), BAR5TENpageTypeD))
        'End Variances

        Public MAPSnr0 As Int16
        ''' <summary>
        ''' Fixed at 1000 by the constructor.
        ''' </summary>
        Public tmpPAGcapacity As UInteger
        ''' <summary>
        ''' Stays zero until InitializePhase2 computes it.
        ''' </summary>
        Public tmpPAGcapacityPreEachChunk As UInteger

        Public JincCount As UInteger

        ''' <summary>
        ''' One map object per index 0 to MAPSnr0, filled by InitializePhase1.
        ''' </summary>
        Public MAPSlist() As BAR5TENtypeMAP

        ''' <summary>
        ''' Arrays are sized MAPSnr0 + 1, but their elements stay Nothing. Only the arrays matching
        ''' the engine bit and value type are allocated; the others remain Nothing.
        ''' </summary>
        Public Sub New(ByVal _oDDv As DDvType)

            oDDv = _oDDv

            MAPSnr0 = oDDv.oDtb.MAPSnr0

            ReDim MAPSlist(MAPSnr0)

            ' Index 0, or a set already virtual, gets its own empty dictionary array. It is also
            ' marked virtual on oDDv, so the engine-bit branches below treat index 0 as virtual.
            If oDDv.idx = 0 OrElse oDDv.IsVirtual Then

                ReDim tenDICS(MAPSnr0)

                oDDv.IsVirtual = True

            Else
                ' Otherwise the database's dictionary array for this index is shared by reference.
                tenDICS = oDDv.oDtb.HtenDICS(oDDv.idx)
            End If

            Select Case oDDv.EngineBit
                Case T5_BT_DEF
                    Select Case oDDv.typ
                        Case oDDv.ALF_float : ReDim tenVals_S(MAPSnr0)
                        ' Bool and short values are both kept as Double lists.
                        Case oDDv.ALF_bool : ReDim tenVals_D(MAPSnr0)
                        Case oDDv.ALF_date : ReDim tenVals_G(MAPSnr0)
                        Case oDDv.ALF_short : ReDim tenVals_D(MAPSnr0)
                        Case oDDv.ALF_int : ReDim tenVals_I(MAPSnr0)
                        Case oDDv.ALF_string : ReDim tenVals_T1(MAPSnr0)
                    End Select
                Case T1_BT_DIM4

                    If oDDv.IsVirtual Then

                        ' A virtual set builds its own join descriptor with its own h_FLD_NR. A
                        ' version-1 set reuses the database descriptor at CNJ, and any other set
                        ' gets a new one with h_FLD_NR_DEF.
                        tenDDj = New DDjType(oDDv.oDtb, 0, oDDv.h_FLD_NR, oDDv.EngineBit, "")

                    Else

                        If oDDv.ver = 1 Then
                            tenDDj = oDDv.oDtb.DDj(oDDv.CNJ)
                        Else
                            tenDDj = New DDjType(oDDv.oDtb, 0, h_FLD_NR_DEF, T1_BT_DIM4, "")
                        End If

                    End If


                    Select Case oDDv.typ
                        Case oDDv.ALF_float
                            ReDim tenHBMP_S(MAPSnr0)
                            ' In this branch, read buffers are made for version 1 even when the
                            ' set is virtual.
                            If oDDv.ver = 1 Then ReDim tmpREAD_S(MAPSnr0)
                        Case oDDv.ALF_int
                            ReDim tenHBMP_I(MAPSnr0)
                            If oDDv.ver = 1 Then ReDim tmpREAD_I(MAPSnr0)
                        Case oDDv.ALF_string
                            ReDim tenHBMP_T1(MAPSnr0)
                            If oDDv.ver = 1 Then ReDim tmpREAD_T1(MAPSnr0)
                        Case oDDv.ALF_date
                            ReDim tenHBMP_G(MAPSnr0)
                            If oDDv.ver = 1 Then ReDim tmpREAD_G(MAPSnr0)
                        Case oDDv.ALF_bool, oDDv.ALF_short
                            ReDim tenHBMP_D(MAPSnr0)
                            If oDDv.ver = 1 Then ReDim tmpREAD_D(MAPSnr0)
                    End Select

                Case T2_BT_DIM4, T3_BT_DIM4, T4_BT_DIM4

                    If oDDv.IsVirtual Then

                        tenDDj = New DDjType(oDDv.oDtb, 0, oDDv.h_FLD_NR, oDDv.EngineBit, "")

                    Else

                        If oDDv.ver = 1 Then
                            tenDDj = oDDv.oDtb.DDj(oDDv.CNJ)
                        Else
                            tenDDj = New DDjType(oDDv.oDtb, 0, h_FLD_NR_DEF, oDDv.EngineBit, "")
                        End If

                    End If

                    Select Case oDDv.typ
                        Case oDDv.ALF_float
                            ReDim tenHBMP_S(MAPSnr0)
                            ' Here, read buffers are made for version 1 only when the set is not
                            ' virtual.
                            If oDDv.ver = 1 AndAlso Not oDDv.IsVirtual Then ReDim tmpREAD_S(MAPSnr0)
                        Case oDDv.ALF_int
                            ReDim tenHBMP_I(MAPSnr0)
                            If oDDv.ver = 1 AndAlso Not oDDv.IsVirtual Then ReDim tmpREAD_I(MAPSnr0)
                        Case oDDv.ALF_string
                            ReDim tenHBMP_T1(MAPSnr0)
                            If oDDv.ver = 1 AndAlso Not oDDv.IsVirtual Then ReDim tmpREAD_T1(MAPSnr0)
                        Case oDDv.ALF_date
                            ReDim tenHBMP_G(MAPSnr0)
                            If oDDv.ver = 1 AndAlso Not oDDv.IsVirtual Then ReDim tmpREAD_G(MAPSnr0)
                        Case oDDv.ALF_bool, oDDv.ALF_short
                            ReDim tenHBMP_D(MAPSnr0)
                            If oDDv.ver = 1 AndAlso Not oDDv.IsVirtual Then ReDim tmpREAD_D(MAPSnr0)
                    End Select

            End Select

            tmpPAGcapacity = 1000
            tmpPAGcapacityPreEachChunk = 0 '' N/A
            JincCount = 0

        End Sub

        ''' <summary>
        ''' Must run after the constructor, which sizes MAPSlist; calling it again replaces every
        ''' existing map.
        ''' </summary>
        Public Sub InitializePhase1()
            For i1 As Short = 0 To MAPSnr0
                Dim _oMAPS As New BAR5TENtypeMAP(oDDv, i1)
                MAPSlist(i1) = _oMAPS
            Next
        End Sub

        Public Sub InitializePhase2()

            ' The fill factor shrinks as the number of header dimensions grows.
            Dim factor As Double = 1
            Dim capacity As ULong

            Select Case oDDv.Dims.nrd_H
                Case 0 : factor = 0.68
                Case 1 : factor = 0.5644
                Case 2 : factor = 0.45220000000000005
                Case Else : factor = 0.34
            End Select

            ' Product over the header dimensions of ItemNr * factor, converted by CULng (rounding
            ' to nearest) after each step. For example, with nrd_H 2 and 100 and 50 items: 100 *
            ' 0.4522 = 45.22 becomes 45, then 45 * 50 * 0.4522 = 1017.45 becomes 1017. With nrd_H
            ' 0 the loop does not run and capacity stays 1.
            capacity = 1
            For i1 As Short = 1 To oDDv.Dims.nrd_H
                capacity = CULng(capacity * (oDDv.oDtb.DDe(oDDv.Dims.DDe(i1)).ItemNr * factor))
            Next

            ' Capped at 300000 so that CUInt cannot overflow. The result is written through
            ' oDDv.BAR5TEN and mirrored into Z_Test.
            oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk = CUInt(Math.Min(300000.0, capacity))
            Z_Test.tenDIC_CapacityEachChunk = oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk

        End Sub

        Public Sub InitializeVariances()

            ' ReDim Preserve keeps the dictionaries from earlier calls. The method can therefore
            ' be repeated to add newly listed variances without losing existing ones.
            ReDim Preserve tenDICS_VAR(MAPSnr0)

            For i1 As Short = 0 To MAPSnr0
                If IsNothing(tenDICS_VAR(i1)) Then
                    tenDICS_VAR(i1) = New Dictionary(Of VarianceModeEnum, Dictionary(Of UInteger(), UInteger))
                End If

                ' The key comparer is chosen by nrd_J and built with nrd. For an nrd_J outside 1
                ' to 4, the per-map dictionary is created but no variance entries are added.
                Select Case oDDv.Dims.nrd_J

                    Case 1

                        For Each variance In oDDv.tenVarianceList

                            If Not tenDICS_VAR(i1).ContainsKey(variance) Then
                                tenDICS_VAR(i1)(variance) = New Dictionary(Of UInteger(), UInteger)(New BoxEqualityComparerJ1(oDDv.Dims.nrd))
                            End If

                        Next

                    Case 2

                        For Each variance In oDDv.tenVarianceList

                            If Not tenDICS_VAR(i1).ContainsKey(variance) Then
                                tenDICS_VAR(i1)(variance) = New Dictionary(Of UInteger(), UInteger)(New BoxEqualityComparerJ2(oDDv.Dims.nrd))
                            End If

                        Next

                    Case 3

                        For Each variance In oDDv.tenVarianceList

                            If Not tenDICS_VAR(i1).ContainsKey(variance) Then
                                tenDICS_VAR(i1)(variance) = New Dictionary(Of UInteger(), UInteger)(New BoxEqualityComparerJ3(oDDv.Dims.nrd))
                            End If

                        Next

                    Case 4

                        For Each variance In oDDv.tenVarianceList

                            If Not tenDICS_VAR(i1).ContainsKey(variance) Then
                                tenDICS_VAR(i1)(variance) = New Dictionary(Of UInteger(), UInteger)(New BoxEqualityComparerJ4(oDDv.Dims.nrd))
                            End If

                        Next

                End Select

            Next

            ' Only float and bool/short sets get variance page lists; int, string and date sets
            ' get none.
            Select Case oDDv.typ

                Case oDDv.ALF_float
                    ReDim Preserve tenHBMP_S_VAR(MAPSnr0)

                    For i1 As Short = 0 To MAPSnr0
                        If IsNothing(tenHBMP_S_VAR(i1)) Then
                            tenHBMP_S_VAR(i1) = New Dictionary(Of VarianceModeEnum, List(Of BAR5TENpageTypeS))
                        End If

                        For Each variance In oDDv.tenVarianceList

                            If Not tenHBMP_S_VAR(i1).ContainsKey(variance) Then
                                tenHBMP_S_VAR(i1).Add(variance, New List(Of BAR5TENpageTypeS))
                            End If

                        Next

                    Next

                Case oDDv.ALF_bool, oDDv.ALF_short
                    ReDim Preserve tenHBMP_D_VAR(MAPSnr0)

                    For i1 As Short = 0 To MAPSnr0
                        If IsNothing(tenHBMP_D_VAR(i1)) Then
                            tenHBMP_D_VAR(i1) = New Dictionary(Of VarianceModeEnum, List(Of BAR5TENpageTypeD))
                        End If

                        For Each variance In oDDv.tenVarianceList

                            If Not tenHBMP_D_VAR(i1).ContainsKey(variance) Then
                                tenHBMP_D_VAR(i1).Add(variance, New List(Of BAR5TENpageTypeD))
                            End If

                        Next

                    Next

                Case oDDv.ALF_int

                Case oDDv.ALF_string

                Case oDDv.ALF_date

            End Select

        End Sub

    End Class

#End Region

End Module
