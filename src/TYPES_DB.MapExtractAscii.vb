' Exports the stored cells of one sparse map to a text writer, one line per cell. There is one
' variant for each page kind (D, I, T1, G); they differ only in the page getter they call, and D
' also rescales type 4 values. Each variant walks the map's dictionary of leading-dimension keys
' and filters each key through the session selection. It then loads the page, scans each chapter's
' bit array for stored fields, and rebuilds the trailing indices from the engine's JAR tables. It
' filters again, looks up every dimension's code, and passes codes and value to
' ExtractAsciiDo_AddRow. JoinBlockTableDo routes a block join to a handler chosen by value type.
Imports System.Collections.Generic
Imports BEng.VECTOR_CALC_TYPES
Imports BEng.SEL_TYPES
Imports System.Security
Imports System.IO

Imports COMMON_TYPES_NET
Imports System.ServiceModel
Imports System.Reflection
Imports System.Data.SqlClient
Imports Microsoft.AnalysisServices.AdomdClient
Imports BEng.COMMON_GEN
Imports BoardSharedStructures

Partial Public Module TYPES_DB


    Partial Public Class BAR5TENtypeMAP

        ''' <summary>
        ''' Writes one row per stored cell of map iMap0 whose every member passes the current
        ''' selection. Base pages are read (no variance mode), and type 4 values are rescaled before
        ''' formatting.
        ''' </summary>
        Public Sub ExtractAsciiDo_D(ByVal oStm As oStmType, ByVal TW As TextWriter, ByVal FloatingPoint As Boolean, ByVal TabDelimited As Boolean, ByVal AsciiFileName As String)

            ' Each key holds the enumeration indices of the leading nrd_H dimensions, and its
            ' value is the UInt32 that the page getter uses to fetch that key's page.
            Dim D As Dictionary(Of UInt32(), UInt32) = oDDv.BAR5TEN.tenDICS(iMap0)

            Dim nEntities_H As Int16 = oDDv.Dims.nrd_H - 1
            Dim DDj As DDjType = oDDv.BAR5TEN.tenDDj

            ' tsvX is used from index 1 to nrd, and slot 0 is never touched. Slots 1..nrd_H are
            ' filled from the page key and the rest from the field's subscripts, so each slot is
            ' rewritten for every cell that reaches the code lookup.
            Dim tsvX As Int32() = New Int32(oDDv.Dims.nrd) {}

            ' iRow starts at -1, so the first key is row 0 and reports progress at once. When D is
            ' empty the loop never runs, so the division by nRows is never reached.
            Dim iRow As Int32 = -1
            Dim nRows As Int32 = Nothing
            nRows = D.Count
            Dim EnumX As Int32

            For Each oUI4A As UInt32() In D.Keys

                ' Only the first map (iMap0 = 0) reports progress, once every 100 keys. For
                ' example, with 2500 keys, row 1000 reports CType(1000 / 2500 * 100, Byte) = 40.
                If iMap0 = 0 Then
                    iRow += 1
                    If iRow Mod 100 = 0 Then
                        ProgressGeneric(oStm, CType(iRow / nRows * 100, Byte),
                                              Trim(oDDv.est) & " " & "<" & AsciiFileName & ">")
                    End If
                End If

                Dim SelStatusOK As Boolean = True

                ' Key element i_nrd_H - 1 belongs to dimension i_nrd_H, because the key array is
                ' zero-based and dimensions are one-based. The first index that fails selection
                ' ends the loop, so the page for that key is never loaded.
                For i_nrd_H As Int16 = 1 To oDDv.Dims.nrd_H
                    EnumX = oUI4A(i_nrd_H - 1)
                    If Not SelectModule.SelStatusQuery(oStm, oDDv.Dims.DDe(i_nrd_H), EnumX) Then
                        SelStatusOK = False
                        Exit For
                    End If
                    tsvX(i_nrd_H) = EnumX
                Next

                If SelStatusOK Then

                    ' A page is fetched only for keys whose leading indices all passed selection.
                    ' VarianceModeEnum.None requests base values.
                    Dim oPag_D As BAR5TENpageTypeD = oDDv.BAR5TEN.PageGet_D(CType(iMap0, Int16), D(oUI4A), VarianceModeEnum.None)

                    ' cptr holds only the chapters present on this page. In each chapter, bits
                    ' marks which of its h_FLD_NR field slots hold a value.
                    For Each oPagChapIdx As Int32 In oPag_D.cptr.Keys
                        ' TenSidx is reset for every chapter and counts the set bits seen so far.
                        ' It starts at -1 so that the first set bit reads vals(0). For example,
                        ' bits 0,1,0,1 make fields 1 and 3 read vals(0) and vals(1).
                        Dim TenSidx As Int32 = -1
                        Dim oChap_D As BAR5TENchapterTypeD = oPag_D.cptr(oPagChapIdx)
                        Dim DbvChap As BitArray = oChap_D.bits
                        For iFld As Int32 = 0 To oDDv.h_FLD_UB
                            If DbvChap(iFld) Then
                                ' The flag is reset for each stored field because the previous
                                ' field's trailing check or code lookup may have cleared it.
                                SelStatusOK = True
                                ' oPtr is the field's flat position across the page: chapter index
                                ' times fields per chapter, plus the field. With 64 fields per
                                ' chapter, chapter 3 field 5 gives 197. That position is then
                                ' split by K_JARR into the outer and inner index of Arr5.
                                Dim oPtr As Int32 = CInt(oPagChapIdx * oDDv.h_FLD_NR + iFld)
                                Dim TenSbsX As Int32()
                                ' EngineBit selects the JAR table that holds the cell's key: 11
                                ' reads a UInt32 table, and 12 to 14 read UInt64 tables. SidxsOf
                                ' converts that key into the trailing dimensions' enumeration
                                ' indices.
                                Select Case DDj.EngineBit
                                    Case 11
                                        Dim Sid5U32 As UInt32 = DDj.JAR5T1Ds(iMap0).Arr5(oPtr \ K_JARR)(oPtr Mod K_JARR)
                                        TenSbsX = DDj.JAR5T1Ds(iMap0).SidxsOf(Sid5U32)
                                    Case 12
                                        Dim Sbs5U64 As UInt64 = DDj.JAR5T2Ds(iMap0).Arr5(oPtr \ K_JARR)(oPtr Mod K_JARR)
                                        TenSbsX = DDj.JAR5T2Ds(iMap0).SidxsOf(Sbs5U64)
                                    Case 13
                                        Dim Sbs5U64 As UInt64 = DDj.JAR5T3Ds(iMap0).Arr5(oPtr \ K_JARR)(oPtr Mod K_JARR)
                                        TenSbsX = DDj.JAR5T3Ds(iMap0).SidxsOf(Sbs5U64)
                                    Case 14
                                        Dim Sbs5U64 As UInt64 = DDj.JAR5T4Ds(iMap0).Arr5(oPtr \ K_JARR)(oPtr Mod K_JARR)
                                        TenSbsX = DDj.JAR5T4Ds(iMap0).SidxsOf(Sbs5U64)
                                    Case K_MAX_ITEMS_NOT_SPARSE
                                End Select

                                ' TenSidx advances for every set bit, even when the cell is
                                ' filtered out below, so the vals index stays aligned with the bit
                                ' order.
                                TenSidx += 1

                                ' Trailing dimension iNrd reads TenSbsX(iNrd - nrd_H - 1). For
                                ' example, with nrd_H = 2 and nrd = 4, dimensions 3 and 4 read
                                ' TenSbsX(0) and TenSbsX(1).
                                For iNrd As Int16 = oDDv.Dims.nrd_H + 1 To oDDv.Dims.nrd
                                    EnumX = TenSbsX(iNrd - oDDv.Dims.nrd_H - 1)
                                    If Not SelectModule.SelStatusQuery(oStm, oDDv.Dims.DDe(iNrd), EnumX) Then
                                        SelStatusOK = False
                                        Exit For
                                    End If
                                    tsvX(iNrd) = EnumX
                                Next

                                If SelStatusOK Then
                                    ' The entity seeks, code reads and the write to TW all run
                                    ' under SLK_TEN_GENERIC. This serialises them with any other
                                    ' code that takes the same lock, so nothing moves the entity
                                    ' position between a seek and its code read.
                                    SyncLock oStm.SLK_TEN_GENERIC

                                        ' EcodVs uses the same 1..nrd indexing as tsvX, and AddRow
                                        ' reads it that way.
                                        Dim EcodVs(oDDv.Dims.nrd) As String
                                        Dim oVal As Object

                                        For i_nrd As Int16 = 1 To oDDv.Dims.nrd
                                            Dim i_FLD As Int16 = oDDv.Dims.DDe(i_nrd)
                                            ' BIdxSeek must come before the NoMatch test and
                                            ' B_CodeGet, because both read the result of this
                                            ' seek. If a dimension has no matching record or an
                                            ' empty code, the whole cell is dropped.
                                            oStm.oDtb.ENT(i_FLD).BIdxSeek(oStm, tsvX(i_nrd))
                                            If oStm.SessionDTB.oEnt(i_FLD).NoMatch Then
                                                SelStatusOK = 0
                                            Else
                                                EcodVs(i_nrd) = oStm.oDtb.ENT(i_FLD).B_CodeGet(oStm)
                                                If String.IsNullOrEmpty(EcodVs(i_nrd)) Then
                                                    SelStatusOK = 0
                                                End If
                                            End If
                                        Next

                                        ' Continue For moves to the next field of the chapter,
                                        ' because the iFld loop is the innermost open For. Leaving
                                        ' the block this way releases the lock.
                                        If Not SelStatusOK Then
                                            Continue For
                                        End If

                                        ' Only this page kind rescales type 4 values: the stored
                                        ' value is divided by 10000 as a Double, so 12345 becomes
                                        ' 1.2345.
                                        If (oDDv.typ = 4) Then
                                            oVal = CDbl(oChap_D.vals(TenSidx) / 10000)
                                        Else
                                            oVal = oChap_D.vals(TenSidx)
                                        End If

                                        Dim AsciiRow As String = ExtractAsciiDo_AddRow(oDDv, EcodVs, oVal, TabDelimited, FloatingPoint)
                                        ' A row that comes back empty is not written, so no blank
                                        ' lines reach the file.
                                        If Not String.IsNullOrEmpty(AsciiRow) Then
                                            TW.WriteLine(AsciiRow)
                                        End If
                                    End SyncLock
                                End If
                            End If
                        Next
                    Next
                End If

            Next

        End Sub

        Public Sub ExtractAsciiDo_I(ByVal oStm As oStmType, ByVal TW As TextWriter, ByVal FloatingPoint As Boolean, ByVal TabDelimited As Boolean, ByVal AsciiFileName As String)

            Dim D As Dictionary(Of UInt32(), UInt32) = oDDv.BAR5TEN.tenDICS(iMap0)

            Dim nEntities_H As Int16 = oDDv.Dims.nrd_H - 1
            Dim DDj As DDjType = oDDv.BAR5TEN.tenDDj

            Dim tsvX As Int32() = New Int32(oDDv.Dims.nrd) {}

            Dim iRow As Int32 = -1
            Dim nRows As Int32 = Nothing
            nRows = D.Count
            Dim EnumX As Int32

            For Each oUI4A As UInt32() In D.Keys

                If iMap0 = 0 Then
                    iRow += 1
                    If iRow Mod 100 = 0 Then
                        ProgressGeneric(oStm, CType(iRow / nRows * 100, Byte),
                                            Trim(oDDv.est) & " " & "<" & AsciiFileName & ">")
                    End If
                End If

                Dim SelStatusOK As Boolean = True

                For i_nrd_H As Int16 = 1 To oDDv.Dims.nrd_H
                    EnumX = oUI4A(i_nrd_H - 1)
                    If Not SelectModule.SelStatusQuery(oStm, oDDv.Dims.DDe(i_nrd_H), EnumX) Then
                        SelStatusOK = False
                        Exit For
                    End If
                    tsvX(i_nrd_H) = EnumX
                Next

                If SelStatusOK Then

                    ' PageGet_I takes no variance mode. Its chapters use the same bits and dense
                    ' vals layout that the TenSidx counter relies on.
                    Dim oPag_I As BAR5TENpageTypeI = oDDv.BAR5TEN.PageGet_I(CType(iMap0, Int16), D(oUI4A))

                    For Each oPagChapIdx As Int32 In oPag_I.cptr.Keys
                        Dim TenSidx As Int32 = -1
                        Dim oChap_I As BAR5TENchapterTypeI = oPag_I.cptr(oPagChapIdx)
                        Dim DbvChap As BitArray = oChap_I.bits
                        For iFld As Int32 = 0 To oDDv.h_FLD_UB
                            If DbvChap(iFld) Then
                                SelStatusOK = True
                                Dim oPtr As Int32 = CInt(oPagChapIdx * oDDv.h_FLD_NR + iFld)
                                Dim TenSbsX As Int32()
                                Select Case DDj.EngineBit
                                    Case 11
                                        Dim Sid5U32 As UInt32 = DDj.JAR5T1Ds(iMap0).Arr5(oPtr \ K_JARR)(oPtr Mod K_JARR)
                                        TenSbsX = DDj.JAR5T1Ds(iMap0).SidxsOf(Sid5U32)
                                    Case 12
                                        Dim Sbs5U64 As UInt64 = DDj.JAR5T2Ds(iMap0).Arr5(oPtr \ K_JARR)(oPtr Mod K_JARR)
                                        TenSbsX = DDj.JAR5T2Ds(iMap0).SidxsOf(Sbs5U64)
                                    Case 13
                                        Dim Sbs5U64 As UInt64 = DDj.JAR5T3Ds(iMap0).Arr5(oPtr \ K_JARR)(oPtr Mod K_JARR)
                                        TenSbsX = DDj.JAR5T3Ds(iMap0).SidxsOf(Sbs5U64)
                                    Case 14
                                        Dim Sbs5U64 As UInt64 = DDj.JAR5T4Ds(iMap0).Arr5(oPtr \ K_JARR)(oPtr Mod K_JARR)
                                        TenSbsX = DDj.JAR5T4Ds(iMap0).SidxsOf(Sbs5U64)
                                    Case K_MAX_ITEMS_NOT_SPARSE
                                End Select

                                ' As in the D walk, this counter must advance for every set bit so
                                ' that vals stays in step with the bit order.
                                TenSidx += 1

                                For iNrd As Int16 = oDDv.Dims.nrd_H + 1 To oDDv.Dims.nrd
                                    EnumX = TenSbsX(iNrd - oDDv.Dims.nrd_H - 1)
                                    If Not SelectModule.SelStatusQuery(oStm, oDDv.Dims.DDe(iNrd), EnumX) Then
                                        SelStatusOK = False
                                        Exit For
                                    End If
                                    tsvX(iNrd) = EnumX
                                Next

                                If SelStatusOK Then
                                    SyncLock oStm.SLK_TEN_GENERIC

                                        Dim EcodVs(oDDv.Dims.nrd) As String
                                        Dim oVal As Object

                                        For i_nrd As Int16 = 1 To oDDv.Dims.nrd
                                            Dim i_FLD As Int16 = oDDv.Dims.DDe(i_nrd)
                                            oStm.oDtb.ENT(i_FLD).BIdxSeek(oStm, tsvX(i_nrd))
                                            ' Any dimension without a match or a code drops the
                                            ' cell. The flag is tested only after every dimension
                                            ' has been sought.
                                            If oStm.SessionDTB.oEnt(i_FLD).NoMatch Then
                                                SelStatusOK = 0
                                            Else
                                                EcodVs(i_nrd) = oStm.oDtb.ENT(i_FLD).B_CodeGet(oStm)
                                                If String.IsNullOrEmpty(EcodVs(i_nrd)) Then
                                                    SelStatusOK = 0
                                                End If
                                            End If
                                        Next

                                        If Not SelStatusOK Then
                                            Continue For
                                        End If

                                        ' The value goes to AddRow exactly as stored. For a type 4
                                        ' map no division by 10000 is applied here.
                                        oVal = oChap_I.vals(TenSidx)

                                        Dim AsciiRow As String = ExtractAsciiDo_AddRow(oDDv, EcodVs, oVal, TabDelimited, FloatingPoint)
                                        If Not String.IsNullOrEmpty(AsciiRow) Then
                                            TW.WriteLine(AsciiRow)
                                        End If
                                    End SyncLock
                                End If
                            End If
                        Next
                    Next
                End If

            Next

        End Sub

        ''' <summary>
        ''' Performs the same walk as ExtractAsciiDo_I over T1 pages, with values passed to AddRow
        ''' unchanged.
        ''' </summary>
        Public Sub ExtractAsciiDo_T1(ByVal oStm As oStmType, ByVal TW As TextWriter, ByVal FloatingPoint As Boolean, ByVal TabDelimited As Boolean, ByVal AsciiFileName As String)

            Dim D As Dictionary(Of UInt32(), UInt32) = oDDv.BAR5TEN.tenDICS(iMap0)

            Dim nEntities_H As Int16 = oDDv.Dims.nrd_H - 1
            Dim DDj As DDjType = oDDv.BAR5TEN.tenDDj

            Dim tsvX As Int32() = New Int32(oDDv.Dims.nrd) {}

            Dim iRow As Int32 = -1
            Dim nRows As Int32 = Nothing
            nRows = D.Count
            Dim EnumX As Int32

            For Each oUI4A As UInt32() In D.Keys

                If iMap0 = 0 Then
                    iRow += 1
                    If iRow Mod 100 = 0 Then
                        ProgressGeneric(oStm, CType(iRow / nRows * 100, Byte),
                                              Trim(oDDv.est) & " " & "<" & AsciiFileName & ">")
                    End If
                End If

                Dim SelStatusOK As Boolean = True

                For i_nrd_H As Int16 = 1 To oDDv.Dims.nrd_H
                    EnumX = oUI4A(i_nrd_H - 1)
                    If Not SelectModule.SelStatusQuery(oStm, oDDv.Dims.DDe(i_nrd_H), EnumX) Then
                        SelStatusOK = False
                        Exit For
                    End If
                    tsvX(i_nrd_H) = EnumX
                Next

                If SelStatusOK Then

                    ' Pages are fetched with PageGet_T1, and the chapter and field layout is read
                    ' the same way as for the other page kinds.
                    Dim oPag_T1 As BAR5TENpageTypeT1 = oDDv.BAR5TEN.PageGet_T1(CType(iMap0, Int16), D(oUI4A))

                    For Each oPagChapIdx As Int32 In oPag_T1.cptr.Keys
                        Dim TenSidx As Int32 = -1
                        Dim oChap_T1 As BAR5TENchapterTypeT1 = oPag_T1.cptr(oPagChapIdx)
                        Dim DbvChap As BitArray = oChap_T1.bits
                        For iFld As Int32 = 0 To oDDv.h_FLD_UB
                            If DbvChap(iFld) Then
                                SelStatusOK = True
                                Dim oPtr As Int32 = CInt(oPagChapIdx * oDDv.h_FLD_NR + iFld)
                                Dim TenSbsX As Int32()
                                Select Case DDj.EngineBit
                                    Case 11
                                        Dim Sid5U32 As UInt32 = DDj.JAR5T1Ds(iMap0).Arr5(oPtr \ K_JARR)(oPtr Mod K_JARR)
                                        TenSbsX = DDj.JAR5T1Ds(iMap0).SidxsOf(Sid5U32)
                                    Case 12
                                        Dim Sbs5U64 As UInt64 = DDj.JAR5T2Ds(iMap0).Arr5(oPtr \ K_JARR)(oPtr Mod K_JARR)
                                        TenSbsX = DDj.JAR5T2Ds(iMap0).SidxsOf(Sbs5U64)
                                    Case 13
                                        Dim Sbs5U64 As UInt64 = DDj.JAR5T3Ds(iMap0).Arr5(oPtr \ K_JARR)(oPtr Mod K_JARR)
                                        TenSbsX = DDj.JAR5T3Ds(iMap0).SidxsOf(Sbs5U64)
                                    Case 14
                                        Dim Sbs5U64 As UInt64 = DDj.JAR5T4Ds(iMap0).Arr5(oPtr \ K_JARR)(oPtr Mod K_JARR)
                                        TenSbsX = DDj.JAR5T4Ds(iMap0).SidxsOf(Sbs5U64)
                                    Case K_MAX_ITEMS_NOT_SPARSE
                                End Select

                                ' TenSidx must advance before the trailing-index filter so that
                                ' skipped cells still use up their vals slot.
                                TenSidx += 1

                                For iNrd As Int16 = oDDv.Dims.nrd_H + 1 To oDDv.Dims.nrd
                                    EnumX = TenSbsX(iNrd - oDDv.Dims.nrd_H - 1)
                                    If Not SelectModule.SelStatusQuery(oStm, oDDv.Dims.DDe(iNrd), EnumX) Then
                                        SelStatusOK = False
                                        Exit For
                                    End If
                                    tsvX(iNrd) = EnumX
                                Next

                                If SelStatusOK Then
                                    SyncLock oStm.SLK_TEN_GENERIC

                                        Dim EcodVs(oDDv.Dims.nrd) As String
                                        Dim oVal As Object

                                        For i_nrd As Int16 = 1 To oDDv.Dims.nrd
                                            Dim i_FLD As Int16 = oDDv.Dims.DDe(i_nrd)
                                            oStm.oDtb.ENT(i_FLD).BIdxSeek(oStm, tsvX(i_nrd))
                                            If oStm.SessionDTB.oEnt(i_FLD).NoMatch Then
                                                SelStatusOK = 0
                                            Else
                                                EcodVs(i_nrd) = oStm.oDtb.ENT(i_FLD).B_CodeGet(oStm)
                                                If String.IsNullOrEmpty(EcodVs(i_nrd)) Then
                                                    SelStatusOK = 0
                                                End If
                                            End If
                                        Next

                                        If Not SelStatusOK Then
                                            Continue For
                                        End If

                                        ' The value is passed to AddRow as stored, without
                                        ' rescaling.
                                        oVal = oChap_T1.vals(TenSidx)

                                        Dim AsciiRow As String = ExtractAsciiDo_AddRow(oDDv, EcodVs, oVal, TabDelimited, FloatingPoint)
                                        If Not String.IsNullOrEmpty(AsciiRow) Then
                                            TW.WriteLine(AsciiRow)
                                        End If
                                    End SyncLock
                                End If
                            End If
                        Next
                    Next
                End If

            Next

        End Sub

        ''' <summary>
        ''' Performs the same walk as ExtractAsciiDo_I over G pages, with values passed to AddRow
        ''' unchanged.
        ''' </summary>
        Public Sub ExtractAsciiDo_G(ByVal oStm As oStmType, ByVal TW As TextWriter, ByVal FloatingPoint As Boolean, ByVal TabDelimited As Boolean, ByVal AsciiFileName As String)

            Dim D As Dictionary(Of UInt32(), UInt32) = oDDv.BAR5TEN.tenDICS(iMap0)

            Dim nEntities_H As Int16 = oDDv.Dims.nrd_H - 1
            Dim DDj As DDjType = oDDv.BAR5TEN.tenDDj

            Dim tsvX As Int32() = New Int32(oDDv.Dims.nrd) {}

            Dim iRow As Int32 = -1
            Dim nRows As Int32 = Nothing
            nRows = D.Count
            Dim EnumX As Int32

            For Each oUI4A As UInt32() In D.Keys

                If iMap0 = 0 Then
                    iRow += 1
                    If iRow Mod 100 = 0 Then
                        ProgressGeneric(oStm, CType(iRow / nRows * 100, Byte),
                                              Trim(oDDv.est) & " " & "<" & AsciiFileName & ">")
                    End If
                End If

                Dim SelStatusOK As Boolean = True

                For i_nrd_H As Int16 = 1 To oDDv.Dims.nrd_H
                    EnumX = oUI4A(i_nrd_H - 1)
                    If Not SelectModule.SelStatusQuery(oStm, oDDv.Dims.DDe(i_nrd_H), EnumX) Then
                        SelStatusOK = False
                        Exit For
                    End If
                    tsvX(i_nrd_H) = EnumX
                Next

                If SelStatusOK Then

                    ' Pages are fetched with PageGet_G, and only for keys whose leading indices
                    ' passed selection.
                    Dim oPag_G As BAR5TENpageTypeG = oDDv.BAR5TEN.PageGet_G(CType(iMap0, Int16), D(oUI4A))

                    For Each oPagChapIdx As Int32 In oPag_G.cptr.Keys
                        Dim TenSidx As Int32 = -1
                        Dim oChap_G As BAR5TENchapterTypeG = oPag_G.cptr(oPagChapIdx)
                        Dim DbvChap As BitArray = oChap_G.bits
                        For iFld As Int32 = 0 To oDDv.h_FLD_UB
                            If DbvChap(iFld) Then
                                SelStatusOK = True
                                Dim oPtr As Int32 = CInt(oPagChapIdx * oDDv.h_FLD_NR + iFld)
                                Dim TenSbsX As Int32()
                                Select Case DDj.EngineBit
                                    Case 11
                                        Dim Sid5U32 As UInt32 = DDj.JAR5T1Ds(iMap0).Arr5(oPtr \ K_JARR)(oPtr Mod K_JARR)
                                        TenSbsX = DDj.JAR5T1Ds(iMap0).SidxsOf(Sid5U32)
                                    Case 12
                                        Dim Sbs5U64 As UInt64 = DDj.JAR5T2Ds(iMap0).Arr5(oPtr \ K_JARR)(oPtr Mod K_JARR)
                                        TenSbsX = DDj.JAR5T2Ds(iMap0).SidxsOf(Sbs5U64)
                                    Case 13
                                        Dim Sbs5U64 As UInt64 = DDj.JAR5T3Ds(iMap0).Arr5(oPtr \ K_JARR)(oPtr Mod K_JARR)
                                        TenSbsX = DDj.JAR5T3Ds(iMap0).SidxsOf(Sbs5U64)
                                    Case 14
                                        Dim Sbs5U64 As UInt64 = DDj.JAR5T4Ds(iMap0).Arr5(oPtr \ K_JARR)(oPtr Mod K_JARR)
                                        TenSbsX = DDj.JAR5T4Ds(iMap0).SidxsOf(Sbs5U64)
                                    Case K_MAX_ITEMS_NOT_SPARSE
                                End Select

                                ' Advancing here for every set bit keeps vals(TenSidx) matched to
                                ' the current field.
                                TenSidx += 1

                                For iNrd As Int16 = oDDv.Dims.nrd_H + 1 To oDDv.Dims.nrd
                                    EnumX = TenSbsX(iNrd - oDDv.Dims.nrd_H - 1)
                                    If Not SelectModule.SelStatusQuery(oStm, oDDv.Dims.DDe(iNrd), EnumX) Then
                                        SelStatusOK = False
                                        Exit For
                                    End If
                                    tsvX(iNrd) = EnumX
                                Next

                                If SelStatusOK Then
                                    SyncLock oStm.SLK_TEN_GENERIC

                                        Dim EcodVs(oDDv.Dims.nrd) As String
                                        Dim oVal As Object

                                        For i_nrd As Int16 = 1 To oDDv.Dims.nrd
                                            Dim i_FLD As Int16 = oDDv.Dims.DDe(i_nrd)
                                            oStm.oDtb.ENT(i_FLD).BIdxSeek(oStm, tsvX(i_nrd))
                                            If oStm.SessionDTB.oEnt(i_FLD).NoMatch Then
                                                SelStatusOK = 0
                                            Else
                                                EcodVs(i_nrd) = oStm.oDtb.ENT(i_FLD).B_CodeGet(oStm)
                                                If String.IsNullOrEmpty(EcodVs(i_nrd)) Then
                                                    SelStatusOK = 0
                                                End If
                                            End If
                                        Next

                                        If Not SelStatusOK Then
                                            Continue For
                                        End If

                                        ' The stored value is passed on unchanged, and AddRow
                                        ' formats it according to oDDv.typ.
                                        oVal = oChap_G.vals(TenSidx)

                                        Dim AsciiRow As String = ExtractAsciiDo_AddRow(oDDv, EcodVs, oVal, TabDelimited, FloatingPoint)
                                        If Not String.IsNullOrEmpty(AsciiRow) Then
                                            TW.WriteLine(AsciiRow)
                                        End If
                                    End SyncLock
                                End If
                            End If
                        Next
                    Next
                End If

            Next

        End Sub

        ''' <summary>
        ''' Builds one output line from the dimension codes in Ecod(1..nrd) followed by the value.
        ''' Slot 0 of Ecod is ignored. The line is either tab-delimited or made of fixed-width
        ''' columns.
        ''' </summary>
        Private Function ExtractAsciiDo_AddRow(ByVal oDDv As DDvType,
                                        ByVal Ecod As String(), ByVal oVal As Object,
                                        ByVal TabDelimited As Boolean, ByVal FloatingPoint As Boolean) As String

            Dim CellVal As String = String.Empty
            Dim CellValuStr As String

            ' In tab mode each code is followed by a tab, then the value is appended with no
            ' trailing tab, and the method returns early.
            If TabDelimited Then
                For d As Int16 = 1 To oDDv.Dims.nrd
                    CellVal += Ecod(d) & vbTab
                Next
                ' Types 1 to 3 and type 4 are formatted alike. FloatingPoint uses ToString, and
                ' otherwise Format gives five decimals, so 1.2345 becomes "1.23450".
                Select Case oDDv.typ
                    Case 1 To 3
                        If FloatingPoint Then
                            CellVal += oVal.ToString
                        Else
                            CellVal += Format(oVal, "0.00000")
                        End If
                    Case 4
                        If FloatingPoint Then
                            CellVal += oVal.ToString
                        Else
                            CellVal += Format(oVal, "0.00000")
                        End If
                    Case 5
                        ' Line breaks and tabs in text are replaced by spaces so that one value
                        ' cannot split the row or add a column. vbNewLine is replaced first, so a
                        ' CR LF pair becomes one space rather than two.
                        If oVal.ToString.Contains(vbNewLine) Then oVal = Replace(oVal.ToString, vbNewLine, " ")
                        If oVal.ToString.Contains(vbCr) Then oVal = Replace(oVal.ToString, vbCr, " ")
                        If oVal.ToString.Contains(vbLf) Then oVal = Replace(oVal.ToString, vbLf, " ")
                        If oVal.ToString.Contains(vbTab) Then oVal = Replace(oVal.ToString, vbTab, " ")
                        CellVal += oVal.ToString
                    Case 8
                        CellVal += oVal.ToString
                    Case 7
                        ' Date values are written as eight digits, year first.
                        CellVal += Format(oVal, "yyyyMMdd")
                    Case 10
                        CellVal += oVal.ToString
                    ' Other types add nothing after the codes, so their row ends with the last
                    ' code's tab.
                    Case Else
                End Select

                Return CellVal
            End If

            ' In fixed-width mode each code is fitted by FixedLenString to the wco width of its
            ' dimension's field, so the columns line up from row to row.
            For d As Int16 = 1 To oDDv.Dims.nrd
                Dim i_FLD As Int16 = oDDv.Dims.DDe(d)
                CellVal += FixedLenString(Ecod(d), oDDv.oDtb.DDe(i_FLD).wco)
            Next

            Select Case oDDv.typ
                Case 1 To 4
                    Dim CellValA As String
                    If FloatingPoint Then
                        CellValA = oVal.ToString
                    Else
                        CellValA = Format(oVal, "0.00000")
                    End If

                    ' Numbers are right-aligned in a 20-character column. A shorter string is
                    ' left-padded with spaces, so "1.23450" (7 characters) gets 13 spaces in
                    ' front. A string of 20 or more characters goes through FixedLenString with
                    ' width 20.
                    If Len(CellValA) < 20 Then
                        CellValuStr = New String(CChar(" "), 20 - Len(CellValA)) & CellValA
                    Else
                        CellValuStr = FixedLenString(CellValA, 20)
                    End If
                    CellVal += CellValuStr
                Case 5
                    ' Text is padded on the right to StrLen. PadRight never shortens a string, so
                    ' longer text keeps its full length.
                    CellVal += oVal.ToString.PadRight(oDDv.StrLen)
                Case 7
                    ' Dates use the same eight-digit, year-first form as tab mode. Any other type
                    ' adds only the codes.
                    CellVal += Format(oVal, "yyyyMMdd")
            End Select

            Return CellVal
        End Function

        ''' <summary>
        ''' Dispatches a block join by value type: types 1 to 4 share the numeric handler, 5 goes to
        ''' the text handler and 7 to the day handler. Type 6, and any type not listed, does
        ''' nothing.
        ''' </summary>
        Public Sub JoinBlockTableDo(ByVal oStm As oStmType, ByVal blk As Short, ByVal DDeSelA As Dictionary(Of Short, Byte()))
            Select Case oDDv.typ
                Case 1, 2, 3, 4
                    JoinBlockTableDo_NUM(oStm, blk, DDeSelA)
                Case 5
                    JoinBlockTableDo_TXT(oStm, blk, DDeSelA)
                Case 7
                    JoinBlockTableDo_DAY(oStm, blk, DDeSelA)
                Case 6
            End Select
        End Sub


    End Class

End Module
