' Writes pages of data for each map of a BAR5TEN structure and fans per-map work out over MAPSlist
' in parallel. When oDDv.InRAMok is set, the PageSet methods replace or append entries in the
' in-memory tenHBMP lists. Otherwise they write into the map's file named by oDDv.MAPSfilenameH,
' whose layout is tracked by MAPSlist(iMap0).DskPagPos. That dictionary maps page number n to the
' byte offset where page n starts, plus one extra key for the end of the last page, so each page's
' size is the difference of two neighbouring entries. Every disk write and ClearPageList must
' leave file and offsets in step, because later calls read them back.
Option Explicit On

Imports BoardAdapters
Imports BoardSharedStructures
Imports ValetSharedStructures
Imports Microsoft.AnalysisServices.AdomdClient
Imports BoardSilverlightSharedStructures
Imports ValetAutoServiceReference.Z_Adapter_WB_WEB_AutoQuery
Imports System.Data.OleDb
Imports COMMON_TYPES_NET
Imports System.IO.MemoryMappedFiles
Imports FarPoint.Spread
Imports System.IO
Imports Z_Test
Imports System.Threading.Tasks
Imports System.Collections.Concurrent

Partial Public Module TYPES_DB
   Partial Public NotInheritable Class BAR5TENtype


        'variance mode data struct: indice 1: map0; indice 2: variance mode; value: number of divisions must be same as tenDICS, index for tenHBMP_D_VAR

        Public Function PageSet_D_VAR(ByVal iMap0 As Int16, ByVal hbmpOLD As BAR5TENpageTypeD, ByVal hbmpNEW As BAR5TENpageTypeD, ByVal arr3() As UInt32) As Boolean
            ' Only the in-memory variance lists are updated here, so False comes back when the
            ' data is not in RAM or no variance mode is listed.
            If Not (oDDv.InRAMok AndAlso (oDDv.tenVarianceList.Count > 0)) Then Return False

            ' A missing key array also yields False before any list is touched.
            If IsNothing(arr3) Then Return False

            ' Each active variance mode keeps its own key-to-page dictionary and page list, so the
            ' same update is repeated for every mode.
            For Each varMode As VarianceModeEnum In oDDv.tenVarianceList
                ' trovatoBase tells whether the key already had a page in the base data before
                ' this write; trovato tells whether this mode already has a variance page for it.
                Dim trovatoBase As Boolean = oDDv.BAR5TEN.tenDICS(iMap0).ContainsKey(arr3)
                Dim trovato As Boolean = oDDv.BAR5TEN.tenDICS_VAR(iMap0)(varMode).ContainsKey(arr3)
                If trovatoBase Then
                    ' When a base page exists, only the change from hbmpOLD to hbmpNEW is
                    ' recorded, as computed by the map's VarGetDelta_hbmp_D.
                    Dim hbmpDELTA As BAR5TENpageTypeD = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetDelta_hbmp_D(hbmpOLD, hbmpNEW)
                    If trovato Then
                        ' An existing variance page is found through the index stored in the
                        ' dictionary, and the delta is merged into it, so repeated writes to the
                        ' same key accumulate.
                        Dim pag As Int32 = CInt(oDDv.BAR5TEN.tenDICS_VAR(iMap0)(varMode).Item(arr3))
                        Dim hbmpCurrent As BAR5TENpageTypeD = oDDv.BAR5TEN.tenHBMP_D_VAR(iMap0)(varMode).Item(pag)
                        oDDv.BAR5TEN.tenHBMP_D_VAR(iMap0)(varMode).Item(pag) = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetMerge_hbmp_D(hbmpCurrent, hbmpDELTA)
                    Else
                        ' A new variance page gets the next index, equal to the dictionary count
                        ' before adding; this lines up with the list position only while
                        ' dictionary and list counts stay equal, e.g. with 3 entries in both, the
                        ' key maps to 3 and the delta becomes list item 3.
                        Dim ChapNew As UInt32 = CType(oDDv.BAR5TEN.tenDICS_VAR(iMap0)(varMode).Count, UInt32)
                        oDDv.BAR5TEN.tenDICS_VAR(iMap0)(varMode).Add(arr3, ChapNew)
                        oDDv.BAR5TEN.tenHBMP_D_VAR(iMap0)(varMode).Add(hbmpDELTA)
                    End If
                Else
                    ' Without a base page there is nothing to take a difference from, so the
                    ' variance page holds a clone of hbmpNEW, replacing any earlier one.
                    If trovato Then
                        Dim pag As Int32 = CInt(oDDv.BAR5TEN.tenDICS_VAR(iMap0)(varMode).Item(arr3))
                        oDDv.BAR5TEN.tenHBMP_D_VAR(iMap0)(varMode).Item(pag) = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_D(hbmpNEW)
                    Else
                        ' Same append rule as above, storing a clone of the new page instead of a
                        ' delta.
                        Dim ChapNew As UInt32 = CType(oDDv.BAR5TEN.tenDICS_VAR(iMap0)(varMode).Count, UInt32)
                        oDDv.BAR5TEN.tenDICS_VAR(iMap0)(varMode).Add(arr3, ChapNew)
                        oDDv.BAR5TEN.tenHBMP_D_VAR(iMap0)(varMode).Add(oDDv.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_D(hbmpNEW))
                    End If
                End If
            Next
            ' All pages are recorded, so the function returns True.
            Return True
        End Function

        ''' <summary>
        ''' Stores page pagf of map iMap0 and returns True when the page was appended or the map
        ''' file had to be rebuilt, False when an existing slot was overwritten in place.
        ''' SamePageSize reuses the old slot size instead of estimating one, which always leads to
        ''' the in-place path.
        ''' </summary>
        Public Function PageSet_I(ByVal iMap0 As Int16, ByVal pagf As UInt32, ByVal hbmp As BAR5TENpageTypeI, Optional ByVal SamePageSize As Boolean = False) As Boolean
            If oDDv.InRAMok Then
                ' In RAM, an index inside the list overwrites that item; any other index appends
                ' at the end of the list, whatever the value of pagf.
                If pagf <= oDDv.BAR5TEN.tenHBMP_I(iMap0).Count - 1 Then
                    oDDv.BAR5TEN.tenHBMP_I(iMap0).Item(pagf) = hbmp
                    Return False
                Else
                    oDDv.BAR5TEN.tenHBMP_I(iMap0).Add(hbmp)
                    Return True
                End If
            Else
                ' REC counts the entries of hbmp.cptr that hold at least one value; the size
                ' estimate charges a per-record header only for those.
                Dim [REC] As Integer = Enumerable.Count(hbmp.cptr, Function(c) c.Value.vals.Count > 0)
                ' DskPagPos has one more key than there are pages, so pagf up to Count - 2 names a
                ' page already on disk; anything higher is a new page appended to the file.
                If pagf <= oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos.Count - 2 Then
                    Dim PagSizOld As Integer = CInt(oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf + 1) - oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf))
                    Dim PagSiz As Integer
                    If SamePageSize Then
                        PagSiz = PagSizOld
                    Else
                        ' Estimated size: (8 + h_FLD_NR_bytes) bytes per non-empty record, 4 more
                        ' bytes, plus 2 bytes per value. With h_FLD_NR_bytes 2, REC 3 and 10
                        ' values: (8 + 2) * 3 + 4 + 20 = 54 bytes.
                        PagSiz = 8
                        PagSiz += oDDv.h_FLD_NR_bytes
                        PagSiz = PagSiz * [REC]
                        PagSiz += 4
                        For Each cptr In hbmp.cptr
                            PagSiz += CInt(cptr.Value.vals.Count * 2)
                        Next
                    End If
                    ' A page larger than its slot cannot be written in place, so the whole file is
                    ' copied into a temporary file in the map's folder with the new page in the
                    ' middle; later offsets move by DeltaSiz, which therefore has to equal the
                    ' extra bytes PageSave_I actually writes.
                    If PagSiz > PagSizOld Then
                        Dim DeltaSiz As UInt64 = CULng(PagSiz - PagSizOld)
                        Dim MAPStmpFNam As String = System.IO.Path.Combine(oDDv.oDtb.pathDbNam, "Map" & iMap0.ToString("00000"), Path.GetRandomFileName)
                        Using binRead As BinaryReader = New BinaryReader(File.Open(oDDv.MAPSfilenameH(iMap0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                            Using binWrit As BinaryWriter = New BinaryWriter(File.Open(MAPStmpFNam, FileMode.Create, FileAccess.Write, FileShare.None))
                                Dim ulPagSiz As Integer
                                ' The reader starts at offset 0 and copies pages 0 to pagf - 1 one
                                ' after another, which relies on pages being stored back to back
                                ' from the start of the file.
                                For rec0 As Integer = 0 To CInt(pagf - 1)
                                    ulPagSiz = CInt(oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(rec0 + 1) - oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(rec0))
                                    Dim RB1(ulPagSiz - 1) As Byte
                                    binRead.Read(RB1, 0, ulPagSiz)
                                    binWrit.Write(RB1)
                                Next
                                PageSave_I(oDDv, binWrit, hbmp)
                                ' The old page is skipped by jumping the reader to where the next
                                ' page began; the remaining pages are then copied unchanged.
                                binRead.BaseStream.Position = oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf + 1)
                                For rec0 As Integer = CInt(pagf + 1) To oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos.Count - 2
                                    ulPagSiz = CInt(oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(rec0 + 1) - oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(rec0))
                                    Dim RB1(ulPagSiz - 1) As Byte
                                    binRead.Read(RB1, 0, ulPagSiz)
                                    binWrit.Write(RB1)
                                Next
                                ' Offsets are shifted only after copying because the copy loops
                                ' read the old offsets; the loop runs to Count - 1 so the end key
                                ' moves too. E.g. old slot 40 bytes, new page 54: every later
                                ' offset grows by 14.
                                For rec0 As Integer = CInt(pagf + 1) To oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos.Count - 1
                                    oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(rec0) += DeltaSiz
                                Next
                            End Using
                        End Using
                        ' The original file is deleted and replaced by the temporary one only
                        ' after the Using blocks have closed both streams.
                        FileKill(oDDv.MAPSfilenameH(iMap0))
                        IO.File.Move(MAPStmpFNam, oDDv.MAPSfilenameH(iMap0))
                        Return True
                    Else
                        ' A page that fits is written over its old slot; DskPagPos is left alone,
                        ' so the slot keeps its old size and any bytes past the new data stay as
                        ' they were.
                        Using binWrit As BinaryWriter = New BinaryWriter(File.Open(oDDv.MAPSfilenameH(iMap0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite))
                            binWrit.BaseStream.Position = oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf)
                            PageSave_I(oDDv, binWrit, hbmp)
                        End Using
                        Return False
                    End If
                Else
                    ' Append mode puts the stream at the end of the file, and that position
                    ' becomes the new page's start; the position after writing becomes its end
                    ' key.
                    Using binWrit As BinaryWriter = New BinaryWriter(File.Open(oDDv.MAPSfilenameH(iMap0), FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
                        oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf) = binWrit.BaseStream.Position
                        PageSave_I(oDDv, binWrit, hbmp)
                        oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf + 1) = binWrit.BaseStream.Position
                    End Using
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' Same scheme as PageSet_I for T1 pages, except the size is always recomputed and values
        ''' are charged by their Length rather than a fixed width.
        ''' </summary>
        Public Function PageSet_T1(ByVal iMap0 As Int16, ByVal pagf As UInt32, ByVal hbmp As BAR5TENpageTypeT1) As Boolean
            If oDDv.InRAMok Then
                If pagf <= oDDv.BAR5TEN.tenHBMP_T1(iMap0).Count - 1 Then
                    oDDv.BAR5TEN.tenHBMP_T1(iMap0).Item(pagf) = hbmp
                    Return False
                Else
                    oDDv.BAR5TEN.tenHBMP_T1(iMap0).Add(hbmp)
                    Return True
                End If
            Else
                Dim [REC] As Integer = Enumerable.Count(hbmp.cptr, Function(c) c.Value.vals.Count > 0)
                If pagf <= oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos.Count - 2 Then
                    Dim PagSiz As Integer
                    ' Estimated size: (4 + 4 + h_FLD_NR_bytes) per non-empty record, 4 more, plus
                    ' the Length of every value. With h_FLD_NR_bytes 2, REC 2 and values of length
                    ' 5 and 7: 10 * 2 + 4 + 12 = 36.
                    PagSiz = 4
                    PagSiz += 4
                    PagSiz += oDDv.h_FLD_NR_bytes
                    PagSiz = PagSiz * [REC]
                    PagSiz += 4
                    For Each cptr In hbmp.cptr
                        For Each tmp1 In cptr.Value.vals
                            PagSiz += tmp1.Length
                        Next
                    Next
                    Dim PagSizOld As Integer = CInt(oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf + 1) - oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf))
                    If PagSiz > PagSizOld Then
                        Dim DeltaSiz As UInt64 = CULng(PagSiz - PagSizOld)
                        Dim MAPStmpFNam As String = System.IO.Path.Combine(oDDv.oDtb.pathDbNam, "Map" & iMap0.ToString("00000"), Path.GetRandomFileName)
                        Using binRead As BinaryReader = New BinaryReader(File.Open(oDDv.MAPSfilenameH(iMap0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                            Using binWrit As BinaryWriter = New BinaryWriter(File.Open(MAPStmpFNam, FileMode.Create, FileAccess.Write, FileShare.None))
                                Dim ulPagSiz As Integer
                                For rec0 As Integer = 0 To CInt(pagf - 1)
                                    ulPagSiz = CInt(oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(rec0 + 1) - oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(rec0))
                                    Dim RB1(ulPagSiz - 1) As Byte
                                    binRead.Read(RB1, 0, ulPagSiz)
                                    binWrit.Write(RB1)
                                Next
                                ' PageSave_T1 writes at the temporary file's current position,
                                ' right after the copied earlier pages.
                                PageSave_T1(oDDv, binWrit, hbmp)
                                binRead.BaseStream.Position = oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf + 1)
                                For rec0 As Integer = CInt(pagf + 1) To oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos.Count - 2
                                    ulPagSiz = CInt(oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(rec0 + 1) - oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(rec0))
                                    Dim RB1(ulPagSiz - 1) As Byte
                                    binRead.Read(RB1, 0, ulPagSiz)
                                    binWrit.Write(RB1)
                                Next
                                ' Later offsets and the end key shift by the growth, after the
                                ' copy has finished reading the old ones.
                                For rec0 As Integer = CInt(pagf + 1) To oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos.Count - 1
                                    oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(rec0) += DeltaSiz
                                Next
                            End Using
                        End Using
                        FileKill(oDDv.MAPSfilenameH(iMap0))
                        IO.File.Move(MAPStmpFNam, oDDv.MAPSfilenameH(iMap0))
                        Return True
                    Else
                        ' The page fits its slot: overwritten in place with offsets unchanged, so
                        ' False is returned.
                        Using binWrit As BinaryWriter = New BinaryWriter(File.Open(oDDv.MAPSfilenameH(iMap0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite))
                            binWrit.BaseStream.Position = oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf)
                            PageSave_T1(oDDv, binWrit, hbmp)
                        End Using
                        Return False
                    End If
                Else
                    Using binWrit As BinaryWriter = New BinaryWriter(File.Open(oDDv.MAPSfilenameH(iMap0), FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
                        oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf) = binWrit.BaseStream.Position
                        PageSave_T1(oDDv, binWrit, hbmp)
                        oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf + 1) = binWrit.BaseStream.Position
                    End Using
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' G pages follow the same in-RAM and on-disk rules as PageSet_I and PageSet_T1, with each
        ''' value charged a fixed 8 bytes.
        ''' </summary>
        Public Function PageSet_G(ByVal iMap0 As Int16, ByVal pagf As UInt32, ByVal hbmp As BAR5TENpageTypeG) As Boolean
            If oDDv.InRAMok Then
                If pagf <= oDDv.BAR5TEN.tenHBMP_G(iMap0).Count - 1 Then
                    oDDv.BAR5TEN.tenHBMP_G(iMap0).Item(pagf) = hbmp
                    Return False
                Else
                    oDDv.BAR5TEN.tenHBMP_G(iMap0).Add(hbmp)
                    Return True
                End If
            Else
                Dim [REC] As Integer = Enumerable.Count(hbmp.cptr, Function(c) c.Value.vals.Count > 0)
                If pagf <= oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos.Count - 2 Then
                    Dim PagSiz As Integer
                    ' Example: h_FLD_NR_bytes 2, REC 1 and 3 values give (4 + 4 + 2) * 1 + 4 + 3 *
                    ' 8 = 38 bytes.
                    PagSiz = 4
                    PagSiz += 4
                    PagSiz += oDDv.h_FLD_NR_bytes
                    PagSiz = PagSiz * [REC]
                    PagSiz += 4
                    For Each cptr In hbmp.cptr
                        PagSiz += CInt(cptr.Value.vals.Count * 8)
                    Next
                    Dim PagSizOld As Integer = CInt(oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf + 1) - oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf))
                    If PagSiz > PagSizOld Then
                        Dim DeltaSiz As UInt64 = CULng(PagSiz - PagSizOld)
                        Dim MAPStmpFNam As String = System.IO.Path.Combine(oDDv.oDtb.pathDbNam, "Map" & iMap0.ToString("00000"), Path.GetRandomFileName)
                        Using binRead As BinaryReader = New BinaryReader(File.Open(oDDv.MAPSfilenameH(iMap0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                            Using binWrit As BinaryWriter = New BinaryWriter(File.Open(MAPStmpFNam, FileMode.Create, FileAccess.Write, FileShare.None))
                                Dim ulPagSiz As Integer
                                For rec0 As Integer = 0 To CInt(pagf - 1)
                                    ulPagSiz = CInt(oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(rec0 + 1) - oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(rec0))
                                    Dim RB1(ulPagSiz - 1) As Byte
                                    binRead.Read(RB1, 0, ulPagSiz)
                                    binWrit.Write(RB1)
                                Next
                                PageSave_G(oDDv, binWrit, hbmp)
                                binRead.BaseStream.Position = oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf + 1)
                                For rec0 As Integer = CInt(pagf + 1) To oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos.Count - 2
                                    ulPagSiz = CInt(oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(rec0 + 1) - oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(rec0))
                                    Dim RB1(ulPagSiz - 1) As Byte
                                    binRead.Read(RB1, 0, ulPagSiz)
                                    binWrit.Write(RB1)
                                Next
                                For rec0 As Integer = CInt(pagf + 1) To oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos.Count - 1
                                    oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(rec0) += DeltaSiz
                                Next
                            End Using
                        End Using
                        FileKill(oDDv.MAPSfilenameH(iMap0))
                        IO.File.Move(MAPStmpFNam, oDDv.MAPSfilenameH(iMap0))
                        Return True
                    Else
                        Using binWrit As BinaryWriter = New BinaryWriter(File.Open(oDDv.MAPSfilenameH(iMap0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite))
                            binWrit.BaseStream.Position = oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf)
                            PageSave_G(oDDv, binWrit, hbmp)
                        End Using
                        Return False
                    End If
                Else
                    ' A page past the last one is appended, and its start and end keys are written
                    ' into DskPagPos.
                    Using binWrit As BinaryWriter = New BinaryWriter(File.Open(oDDv.MAPSfilenameH(iMap0), FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
                        oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf) = binWrit.BaseStream.Position
                        PageSave_G(oDDv, binWrit, hbmp)
                        oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf + 1) = binWrit.BaseStream.Position
                    End Using
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' Rewrites map iMap0's file without the pages whose numbers are in HSetPagesToRemove, then
        ''' renumbers the kept pages from 0, so pages after a removed one get lower numbers. Only
        ''' the disk file and DskPagPos change; the in-memory page lists are not touched. Always
        ''' returns True.
        ''' </summary>
        Public Function ClearPageList(ByVal iMap0 As Int16, ByVal HSetPagesToRemove As HashSet(Of Int32)) As Boolean
            Dim PagSiz As Int32
            Dim MAPStmpFNam As String = System.IO.Path.Combine(oDDv.oDtb.pathDbNam, "Map" & iMap0.ToString("00000"), Path.GetRandomFileName)
            Using binRead As BinaryReader = New BinaryReader(File.Open(oDDv.MAPSfilenameH(iMap0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                Using binWrit As BinaryWriter = New BinaryWriter(File.Open(MAPStmpFNam, FileMode.Create, FileAccess.Write, FileShare.None))
                    ' Keys are walked in the dictionary's enumeration order, which this loop takes
                    ' to be ascending page order; each kept page is read at its own offset, so
                    ' removed pages are simply left out of the output.
                    For Each DskPagKEY In oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos.Keys
                        If Not HSetPagesToRemove.Contains(DskPagKEY) Then
                            PagSiz = CInt(oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(DskPagKEY + 1) - oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(DskPagKEY))
                            Dim RB1(PagSiz - 1) As Byte
                            binRead.BaseStream.Position = oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(DskPagKEY)
                            binRead.Read(RB1, 0, PagSiz)
                            binWrit.Write(RB1)
                        End If
                        ' When key + 2 is missing, key + 1 is the end key, so the current key was
                        ' the last page and the loop stops before treating the end key as a page.
                        If oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos.ContainsKey(DskPagKEY + 2) Then Continue For Else Exit For
                    Next
                End Using
            End Using
            ' The temporary file replaces the original only after both streams are closed.
            FileKill(oDDv.MAPSfilenameH(iMap0))
            IO.File.Move(MAPStmpFNam, oDDv.MAPSfilenameH(iMap0))

            ' New offsets are rebuilt from the old sizes of the kept pages, packed from 0.
            ' Example: offsets {0:0, 1:10, 2:30, 3:60} with page 1 removed give {0:0, 1:10, 2:40}.
            Dim NewDskPagPos As Dictionary(Of Int32, Int64) = New Dictionary(Of Int32, Int64)
            Dim NewDskPagPosVal As Int64 = 0
            Dim PagsNr As Int32 = -1
            For Each DskPagKEY In oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos.Keys
                If Not HSetPagesToRemove.Contains(DskPagKEY) Then
                    PagsNr += 1
                    PagSiz = CInt(oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(DskPagKEY + 1) - oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos(DskPagKEY))
                    NewDskPagPos.Add(PagsNr, NewDskPagPosVal)
                    NewDskPagPosVal += PagSiz
                End If
                If oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos.ContainsKey(DskPagKEY + 2) Then Continue For Else Exit For
            Next
            ' The end key is added only when at least one page survives; removing every page
            ' leaves DskPagPos empty.
            If (PagsNr > -1) Then
                NewDskPagPos.Add(PagsNr + 1, NewDskPagPosVal)
            End If
            oDDv.BAR5TEN.MAPSlist(iMap0).DskPagPos = NewDskPagPos
            Return True
        End Function

        ''' <summary>
        ''' Starts one alignment task per map and waits for them. Unless ForceAllPages is set, maps
        ''' whose entry in PagesToAlign is empty are skipped and the others get their own page set;
        ''' with ForceAllPages every map gets Nothing as its page set.
        ''' </summary>
        Public Sub Align(ByVal HDDv As List(Of DDvType), ByVal oDDvJ00 As DDvType, ByVal ForceAllPages As Boolean, ByVal PagesToAlign() As ConcurrentDictionary(Of UInt64, Byte))
            ' One slot per map index 0 to MAPSnr0; tasksIndex starts at -1 and points at the last
            ' filled slot.
            Dim tasks(oDDv.oDtb.MAPSnr0) As Task
            Dim tasksIndex As Int16 = -1
            Dim mapPagesToAlign As ConcurrentDictionary(Of UInt64, Byte) = Nothing
            For MAPS0 As Int16 = 0 To oDDv.oDtb.MAPSnr0
                If Not ForceAllPages Then
                    If PagesToAlign(MAPS0).Count = 0 Then Continue For
                    mapPagesToAlign = PagesToAlign(MAPS0)
                End If
                tasksIndex += 1
                tasks(tasksIndex) = MAPSlist(MAPS0).Align(HDDv, oDDvJ00, ForceAllPages, mapPagesToAlign)
                ' With ThreadsOneByOne each task is awaited before the next map starts, so the
                ' maps run one after another.
                If ThreadsOneByOne Then
                    tasks(tasksIndex).Wait()
                End If
            Next
            If tasksIndex > -1 Then
                ' Unused trailing slots are cut off because Task.WaitAll rejects an array with
                ' null entries; when no task was started, nothing is waited on.
                If tasksIndex < oDDv.oDtb.MAPSnr0 Then ReDim Preserve tasks(tasksIndex)
                If Not ThreadsOneByOne Then Task.WaitAll(tasks)
            End If
        End Sub

        ''' <summary>
        ''' Converts every map in parallel, then clears the shared temporary read buffer that
        ''' matches oDDv.typ.
        ''' </summary>
        Public Sub ConvertToHBMP(ByVal oStm As oStmType, ByVal DataReadMode As DataReadModeEnum)
            Dim oDDvJ00 As DDjType = oStm.oDtb.DDj(oDDv.CNJ)
            ' Parallel.ForEach returns only after every map has finished, so the buffer below is
            ' cleared after all conversions; each call gets the same DDj entry chosen by oDDv.CNJ.
            Parallel.ForEach(MAPSlist,
                   Sub(p)
                       p.ConvertToHBMPdo(oStm, DataReadMode, oDDvJ00)
                   End Sub)
            ' Types not listed here leave every buffer as it is.
            Select Case oDDv.typ
                Case Is = ArrayComputationTypeEnum.BAR5STR
                    Array.Clear(oDDv.BAR5TEN.tmpREAD_S, 0, oDDv.BAR5TEN.tmpREAD_S.Length)
                Case Is = ArrayComputationTypeEnum.BAR5FLT, ArrayComputationTypeEnum.BAR5FRM
                    Array.Clear(oDDv.BAR5TEN.tmpREAD_D, 0, oDDv.BAR5TEN.tmpREAD_D.Length)
                Case Is = ArrayComputationTypeEnum.BAR5INT
                    Array.Clear(oDDv.BAR5TEN.tmpREAD_I, 0, oDDv.BAR5TEN.tmpREAD_I.Length)
                Case Is = ArrayComputationTypeEnum.BAR5STU
                    Array.Clear(oDDv.BAR5TEN.tmpREAD_T1, 0, oDDv.BAR5TEN.tmpREAD_T1.Length)
                Case Is = ArrayComputationTypeEnum.BAR5DAT
                    Array.Clear(oDDv.BAR5TEN.tmpREAD_G, 0, oDDv.BAR5TEN.tmpREAD_G.Length)
            End Select
        End Sub

        ''' <summary>
        ''' Collects a J00 total over all maps in Totl, which starts at 0 because Nothing for a
        ''' Double is 0.
        ''' </summary>
        Public Function GetTotalJ00() As Double
            Dim Totl As Double = Nothing
            Parallel.ForEach(MAPSlist,
                Sub(p)
                    ' The lock on this instance lets only one map call touch Totl at a time, so
                    ' the calls run one after another despite the parallel loop, in no fixed
                    ' order.
                    SyncLock Me
                        p.TotalGetJ00(Totl)
                    End SyncLock
                End Sub)
            Return Totl
        End Function

        ''' <summary>
        ''' Same pattern as GetTotalJ00, for the HBMP totals.
        ''' </summary>
        Public Function GetTotalHBMP() As Double
            Dim Totl As Double = Nothing
            Parallel.ForEach(MAPSlist,
                Sub(p)
                    SyncLock Me
                        p.TotalGetHBMP(Totl)
                    End SyncLock
                End Sub)
            Return Totl
        End Function

        ''' <summary>
        ''' A map index of -1 clears the periods in every map in parallel; any other value clears
        ''' only that map. Always returns True.
        ''' </summary>
        Public Function ClearSelectedPeriods(ByVal oStm As oStmType, ByVal this_iMap0 As Int16, ByVal KLM_Downloading As Boolean, ByVal KLM_TimePeriodsToClear As KeyValuePair(Of Int16, List(Of Int32))) As Boolean
            If (this_iMap0 = -1) Then
                Parallel.ForEach(MAPSlist,
                        Sub(p)
                            p.ClearSelectedPeriodsDo(oStm, KLM_Downloading, KLM_TimePeriodsToClear)
                        End Sub)
            Else
                MAPSlist(this_iMap0).ClearSelectedPeriodsDo(oStm, KLM_Downloading, KLM_TimePeriodsToClear)
            End If
            Return True
        End Function

        Public Function ExtractAscii(ByVal oStm As oStmType, ByVal TW As TextWriter, ByVal FloatingPoint As Boolean, ByVal TabDelimited As Boolean, ByVal AsciiFileName As String) As Boolean
            ' A new object is stored on oStm before the parallel loop, so every map call sees the
            ' same instance; all maps also write through the same TextWriter.
            oStm.SLK_TEN_GENERIC = New Object()
            Parallel.ForEach(MAPSlist,
                    Sub(p)
                        p.ExtractAsciiDo(oStm, TW, FloatingPoint, TabDelimited, AsciiFileName)
                    End Sub)
            Return True
        End Function

        Public Function JoinBlockTable(ByVal oStm As oStmType, ByVal blk As Int16, ByVal DDeSelA As Dictionary(Of Short, Byte())) As Boolean
            ' JoinTable is recreated with one empty slot per map index 0 to MAPSnr0, discarding
            ' earlier contents, before JoinBlockTableDo runs on each map in parallel.
            ReDim oStm.oLay.Block(blk).JoinTable(oStm.oDtb.MAPSnr0)
            Parallel.ForEach(MAPSlist,
                Sub(p)
                    p.JoinBlockTableDo(oStm, blk, DDeSelA)
                End Sub)
            Return True
        End Function



   End Class

End Module
