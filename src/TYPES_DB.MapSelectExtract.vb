' Removes selected time periods from a paged map and reads selected cells out of it, either to
' collect matching dimension indices or to write them as text. Each map slot `iMap0` has a
' dictionary whose keys are arrays of the outer `nrd_H` dimension indices, with the time index
' first, and whose values are page numbers. Every reader filters those outer indices with
' `SelStatusQuery`, opens the page, and takes each set bit of a chapter's field mask as one stored
' cell. It then turns that cell's slot into the inner dimension indices through the engine's
' jagged lookup table and filters those too. `ClearSelectedPeriodsDo_G` drops whole pages and
' renumbers the remaining ones so that page numbers stay dense for the in-memory page list or the
' disk page list.
Imports System
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.IO
Imports System.Math
Imports BEng.Z_Test  'if moved out of root namespace BEng!!
Imports sui = System.UInt32
Imports sul = System.UInt64

Partial Public Module TYPES_DB


  Partial Public Class BAR5TENtypeMAP

    ''' <summary>
    ''' Only reads keys in the first pass and collects removals, because changing a `Dictionary`
    ''' while enumerating its keys throws.
    ''' </summary>
    Private Sub ClearSelectedPeriodsDo_G(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal KLM_Downloading As Boolean, ByVal KLM_TimePeriodsToClear As KeyValuePair(Of Int16, List(Of Int32)))
      'creates a copy of passed Dictionary
      'checks if Selected then removes from Dictionary
      'after, if nothing is left in Dictionary build new empty one
      'but this is terribly slow on LARGE Dictionaries because of (Basic) Dictionary instability.
      Dim tenDICS As Dictionary(Of sui(), UInt32) = oDDv.BAR5TEN.tenDICS(iMap0)
      ' `tenCS` holds pages by position, and the dictionary values are those positions, so the
      ' in-RAM branch below removes by page number.
      Dim tenCS As List(Of BAR5TENpageTypeG) = oDDv.BAR5TEN.tenHBMP_G(iMap0)
      Dim nrd_H As Int16 = oDDv.Dims.nrd_H - 1
      Dim RowsToBeRemoved As New List(Of UInt32)
      Dim tmpHSet As New HashSet(Of sui())
      ' True only when both the session collection and its slot for this map exist, so the later
      ' `TryAdd` calls never touch a missing slot.
      Dim tmpPagesToAlign As Boolean = (Not IsNothing(oStm.SessionDTB.tenPagesToAlign) AndAlso Not IsNothing(oStm.SessionDTB.tenPagesToAlign(iMap0)))

      ' In download mode the request applies only when its key names this variable's time
      ' dimension. Otherwise selection status on `oDDv.time` decides which periods go.
      If KLM_Downloading Then
        If oDDv.time <> KLM_TimePeriodsToClear.Key Then Exit Sub
        ' Copied into a `HashSet` so each key costs one lookup instead of a list scan.
        Dim tmpKLM_TimePeriodsToClear As New HashSet(Of Int32)(KLM_TimePeriodsToClear.Value)
        For Each sa As UInt32() In tenDICS.Keys
          If tmpKLM_TimePeriodsToClear.Contains(sa(0)) Then
            Dim page As UInt32 = tenDICS(sa)
            RowsToBeRemoved.Add(page)
            tmpHSet.Add(sa)
          End If
        Next
      Else
        For Each sa As UInt32() In tenDICS.Keys
          If SelectModule.SelStatusQuery(oStm, oDDv.time, sa(0)) Then
            Dim page As UInt32 = tenDICS(sa)
            RowsToBeRemoved.Add(page)
            tmpHSet.Add(sa)
          End If
        Next
      End If

      ' With nothing picked, the method returns before touching pages, disk data or
      ' `tenDimsAlreadyInOrder`.
      If RowsToBeRemoved.Count = 0 Then Exit Sub
      ' Each key adds exactly one page to `RowsToBeRemoved`, so equal counts mean every key was
      ' picked and the dictionary can simply be cleared.
      If RowsToBeRemoved.Count = tenDICS.Count Then 'Every page Selected

        If tmpPagesToAlign Then
          For Each itm As sui() In tmpHSet
            ' Packs page and variable into one number as page*10000 + `iDDv`. For example, page 7
            ' of variable 3 gives 70003. The packing stays distinct only while `iDDv` is below
            ' 10000.
            Dim IdxIJ As sul = CType(Round(tenDICS.Item(itm) * 10000 + oDDv.iDDv), sul)
            oStm.SessionDTB.tenPagesToAlign(iMap0).TryAdd(IdxIJ, CType(0, Byte))
          Next
        End If
        tenDICS.Clear()
        'no need to empty tenCS here as it's done later out of InRamOK condition.

      Else
        ' The copy keeps the key comparer chosen by `nrd_J`, because keys are arrays and need a
        ' content comparer to be found by value.
        Dim tmpDICeq As Dictionary(Of sui(), UInt32)
        Select Case oDDv.Dims.nrd_J
          Case 1 : tmpDICeq = New Dictionary(Of sui(), UInt32)(tenDICS, tmpDICeqJ1)
          Case 2 : tmpDICeq = New Dictionary(Of sui(), UInt32)(tenDICS, tmpDICeqJ2)
          Case 3 : tmpDICeq = New Dictionary(Of sui(), UInt32)(tenDICS, tmpDICeqJ3)
          Case 4 : tmpDICeq = New Dictionary(Of sui(), UInt32)(tenDICS, tmpDICeqJ4)
        End Select

        ' For each removed key, every key whose original page is higher loses one in the copy. The
        ' comparison reads the untouched `tenDICS`, so it always uses original page numbers.
        ' Example: pages 0 to 4, removing pages 1 and 3, turns 4 into 2 and 2 into 1, and leaves 0
        ' alone.
        For Each sa1 As sui() In tmpHSet
          Dim indexToBeshifted As UInt32 = tenDICS.Item(sa1)
          ' --- new alternative
          For Each sa2 As sui() In tenDICS.Keys
            ' `ContainsKey` skips keys already removed from the copy by an earlier pass.
            If tenDICS(sa2) > indexToBeshifted AndAlso tmpDICeq.ContainsKey(sa2) Then
              tmpDICeq(sa2) -= 1  'decrement index if subsequent element in Dictionary 
            End If
          Next
          tmpDICeq.Remove(sa1)
          If tmpPagesToAlign Then
            Dim IdxIJ As sul = CType(Round(indexToBeshifted * 10000 + oDDv.iDDv), sul)
            oStm.SessionDTB.tenPagesToAlign(iMap0).TryAdd(IdxIJ, CType(0, Byte))
          End If
        Next
        ' Both the stored slot and the local are replaced, so the count check in version 1 and any
        ' later reader see the compacted dictionary.
        oDDv.BAR5TEN.tenDICS(iMap0) = tmpDICeq
        tenDICS = tmpDICeq

      End If

      ' Sorted ascending and then walked from the end, so removing a higher page first leaves
      ' lower positions valid. For pages {3, 1}, page 3 goes first and then page 1.
      RowsToBeRemoved.Sort()
      If oDDv.InRAMok Then
        For indx As Int32 = RowsToBeRemoved.Count - 1 To 0 Step -1
          Dim page As Int32 = RowsToBeRemoved.Item(indx)
          tenCS.RemoveAt(page)
          ' Shifts disk positions one step left from the removed page, keeping `DskPagPos` aligned
          ' with `tenCS`.
          For i As Int32 = page To DskPagPos.Count - 2
            DskPagPos.Item(i) = DskPagPos.Item(i + 1)
          Next
          DskPagPos.Remove(DskPagPos.Count - 1)
        Next
        ' A single leftover entry is cleared as well, leaving the list empty.
        If DskPagPos.Count = 1 Then DskPagPos.Clear()
      Else
        'rewrite Disk Chapter (actually requires rewrite of all disk chapters, new uint[] for Disk Items-Position (INDEX) vector.
        'this can be done only after the InMemory tenDIC vector has been formerly resettled.
        Dim HSet As New HashSet(Of Int32)
        ' `ClearPageList` takes a set of `Int32` page numbers, so the sorted `UInt32` list is
        ' converted.
        For Each x As UInt32 In RowsToBeRemoved : HSet.Add(x) : Next
        oDDv.BAR5TEN.ClearPageList(iMap0, HSet)
      End If

      ' For version 1, if no map slot from 0 to `MAPSnr0` still holds any key, the dimension-order
      ' flag is reset. Slots that are `Nothing` are skipped.
      If oDDv.ver = 1 Then
        Dim found As Boolean = False
        For iMap As Int16 = 0 To oStm.oDtb.MAPSnr0
          If IsNothing(oDDv.BAR5TEN.tenDICS(iMap)) Then Continue For
          If oDDv.BAR5TEN.tenDICS(iMap).Count > 0 Then found = True : Exit For
        Next
        If Not found Then oDDv.tenDimsAlreadyInOrder = False
      End If

    End Sub

    '*********************** FIND TEXT - CUT when IRONed with pattern INSIDE
    Public Sub SelectCutIronDo(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal EntityIdx As Int32,
                               ByVal Word As String, ByVal Distance As Int32,
                               ByVal dicHSet As Dictionary(Of Int32, ConcurrentDictionary(Of Int32, Byte)))
      ' Walks every key, keeps only those whose outer indices are all selected, and stores those
      ' indices in `ia(1..nrd_H)`; `ia(0)` stays unused. Inner indices fill the rest of `ia` per
      ' cell. A cell whose uppercased text is within `Distance` edits of `Word` marks all its
      ' indices.
      Dim tenDICS As Dictionary(Of sui(), UInt32) = oDDv.BAR5TEN.tenDICS(iMap0)
      Dim nrd_H As Int16 = oDDv.Dims.nrd_H - 1
      Dim tenDDj As DDjType = oDDv.BAR5TEN.tenDDj
      Dim ia(oDDv.Dims.nrd) As Int32
      Dim prgctr As Int32 = 0
      Dim prgmax As Int32 = tenDICS.Count
      For Each sa As sui() In tenDICS.Keys
        Dim _i As Int32
        Dim sel As Boolean = True
        For i As Int16 = 1 To oDDv.Dims.nrd_H
          _i = sa(i - 1)
          If Not SelStatusQuery(oStm, oDDv.Dims.DDe(i), _i) Then
            sel = False : Exit For
          Else : ia(i) = _i
          End If
        Next i
        If sel Then
          Dim bb As UInt32 = tenDICS.Item(sa)
          ' Text pages come from `PageGet_T1`, keyed by the page number stored in the dictionary.
          Dim pag As BAR5TENpageTypeT1 = oDDv.BAR5TEN.PageGet_T1(iMap0, bb)
          For Each en As Int32 In pag.cptr.Keys
            Dim str As Int32 = -1
            Dim ch As BAR5TENchapterTypeT1 = pag.cptr.Item(en)
            Dim ba As BitArray = ch.bits
            ' `vals` is packed densely, one entry per set bit, and `str` counts set bits to
            ' address it. If bits 0, 2 and 5 are set, they read `vals(0)`, `vals(1)` and
            ' `vals(2)`.
            For fld As Int32 = 0 To oDDv.h_FLD_UB
              If ba(fld) Then
                ' The global slot is `en` * `h_FLD_NR` + `fld`. For example, chapter 3 with 64
                ' fields and field 5 gives 197. `Arr5` is split into blocks of `K_JARR`, read as
                ' block `i0 \ K_JARR` at offset `i0 Mod K_JARR`. `SidxsOf` returns the inner
                ' indices in dimension order.
                Dim i0 As Int32 = en * oDDv.h_FLD_NR + fld
                Dim Sdis() As Int32
                Select Case tenDDj.EngineBit
                  Case COMMON_TYPES_NET.Engines.BAR5T1 : Sdis = tenDDj.JAR5T1Ds(iMap0).SidxsOf(tenDDj.JAR5T1Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                  Case COMMON_TYPES_NET.Engines.BAR5T2 : Sdis = tenDDj.JAR5T2Ds(iMap0).SidxsOf(tenDDj.JAR5T2Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                  Case COMMON_TYPES_NET.Engines.BAR5T3 : Sdis = tenDDj.JAR5T3Ds(iMap0).SidxsOf(tenDDj.JAR5T3Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                  Case COMMON_TYPES_NET.Engines.BAR5T4 : Sdis = tenDDj.JAR5T4Ds(iMap0).SidxsOf(tenDDj.JAR5T4Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                End Select
                str += 1
                ' Reset for each cell, because the previous cell may have failed the inner filter.
                ' The outer filter already passed for this key.
                sel = True
                For i As Int16 = oDDv.Dims.nrd_H + 1 To oDDv.Dims.nrd
                  _i = Sdis(i - oDDv.Dims.nrd_H - 1)
                  If Not SelStatusQuery(oStm, oDDv.Dims.DDe(i), _i) Then
                    sel = False : Exit For
                  Else : ia(i) = _i
                  End If
                Next
                If sel Then
                  Dim s As String = ch.vals(str)
                  ' Only the stored value is uppercased; `Word` is used as given. A cell counts
                  ' when the returned distance is at most `Distance`.
                  If LevenshteinEX(Word, s.ToUpper, Distance) <= Distance Then
                    For i As Int16 = 1 To oDDv.Dims.nrd
                      ' Adds every dimension's index to the set kept under that dimension's `dmh`
                      ' key. `TryAdd` ignores repeats, and `Item` throws if `dicHSet` lacks that
                      ' key.
                      dicHSet.Item(oDDv.Dims.dmh(i)).TryAdd(ia(i), CType(0, Byte))
                    Next
                  End If
                End If
              End If
            Next
          Next
        End If
      Next
    End Sub

    '*********************** FIND VALUE - ONLY VALUE - any typ
    Public Sub SelectBasedOnDo(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal EntityIdx As Int32,
                               ByVal dicHSet As Dictionary(Of Int32, ConcurrentDictionary(Of Int32, Byte)))
      ' Uses the same outer-then-inner filtering as `SelectCutIronDo`, but reads the page type
      ' named by `oDDv.typ` and marks a cell when its value is non-zero. For types 2, 3 and 4,
      ' each index must also be found by `BIdxSeek` on its entity; type 1 skips that check. Other
      ' types mark nothing.
      Dim tenDICS As Dictionary(Of sui(), UInt32) = oDDv.BAR5TEN.tenDICS(iMap0)
      Dim nrd_H As Int16 = oDDv.Dims.nrd_H - 1
      Dim tenDDj As DDjType = oDDv.BAR5TEN.tenDDj
      Dim ia(oDDv.Dims.nrd) As Int32
      Dim prgctr As Int32 = 0
      Dim prgmax As Int32 = tenDICS.Count
      For Each sa As sui() In tenDICS.Keys
        Dim _i As Int32
        Dim sel As Boolean = True
        For i As Int16 = 1 To oDDv.Dims.nrd_H
          _i = sa(i - 1)
          If Not SelStatusQuery(oStm, oDDv.Dims.DDe(i), _i) Then
            sel = False : Exit For
          Else : ia(i) = _i
          End If
        Next i
        If sel Then
          Dim bb As UInt32 = tenDICS.Item(sa)
          Select Case oDDv.typ
            Case 1
              Dim pag As BAR5TENpageTypeS = oDDv.BAR5TEN.PageGet_S(iMap0, bb, BoardSharedStructures.VarianceModeEnum.NONE)
              For Each en As Int32 In pag.cptr.Keys
                Dim str As Int32 = -1
                Dim ch As BAR5TENchapterTypeS = pag.cptr.Item(en)
                Dim ba As BitArray = ch.bits
                For fld As Int32 = 0 To oDDv.h_FLD_UB
                  If ba(fld) Then
                    ' Reset for each set bit, because a failed inner filter on the previous bit
                    ' left `sel` False.
                    sel = True
                    Dim i0 As Int32 = en * oDDv.h_FLD_NR + fld
                    Dim Sdis() As Int32
                    Select Case tenDDj.EngineBit
                      Case COMMON_TYPES_NET.Engines.BAR5T1 : Sdis = tenDDj.JAR5T1Ds(iMap0).SidxsOf(tenDDj.JAR5T1Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                      Case COMMON_TYPES_NET.Engines.BAR5T2 : Sdis = tenDDj.JAR5T2Ds(iMap0).SidxsOf(tenDDj.JAR5T2Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                      Case COMMON_TYPES_NET.Engines.BAR5T3 : Sdis = tenDDj.JAR5T3Ds(iMap0).SidxsOf(tenDDj.JAR5T3Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                      Case COMMON_TYPES_NET.Engines.BAR5T4 : Sdis = tenDDj.JAR5T4Ds(iMap0).SidxsOf(tenDDj.JAR5T4Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                    End Select
                    str += 1
                    For i As Int16 = oDDv.Dims.nrd_H + 1 To oDDv.Dims.nrd
                      _i = Sdis(i - oDDv.Dims.nrd_H - 1)
                      If Not SelStatusQuery(oStm, oDDv.Dims.DDe(i), _i) Then
                        sel = False : Exit For
                      Else : ia(i) = _i
                      End If
                    Next
                    ' Zero values never mark indices, even when every index is selected.
                    If sel AndAlso ch.vals(str) <> 0 Then
                      For i As Int16 = 1 To oDDv.Dims.nrd
                        dicHSet.Item(oDDv.Dims.dmh(i)).TryAdd(ia(i), CType(0, Byte))
                      Next
                    End If
                  End If
                Next
              Next
            Case 2, 4
              Dim pag As BAR5TENpageTypeD = oDDv.BAR5TEN.PageGet_D(iMap0, bb, BoardSharedStructures.VarianceModeEnum.NONE)
              For Each en As Int32 In pag.cptr.Keys
                Dim str As Int32 = -1
                Dim ch As BAR5TENchapterTypeD = pag.cptr.Item(en)
                Dim ba As BitArray = ch.bits
                For fld As Int32 = 0 To oDDv.h_FLD_UB
                  If ba(fld) Then
                    sel = True
                    Dim i0 As Int32 = en * oDDv.h_FLD_NR + fld
                    Dim Sdis() As Int32
                    Select Case tenDDj.EngineBit
                      Case COMMON_TYPES_NET.Engines.BAR5T1 : Sdis = tenDDj.JAR5T1Ds(iMap0).SidxsOf(tenDDj.JAR5T1Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                      Case COMMON_TYPES_NET.Engines.BAR5T2 : Sdis = tenDDj.JAR5T2Ds(iMap0).SidxsOf(tenDDj.JAR5T2Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                      Case COMMON_TYPES_NET.Engines.BAR5T3 : Sdis = tenDDj.JAR5T3Ds(iMap0).SidxsOf(tenDDj.JAR5T3Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                      Case COMMON_TYPES_NET.Engines.BAR5T4 : Sdis = tenDDj.JAR5T4Ds(iMap0).SidxsOf(tenDDj.JAR5T4Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                    End Select
                    str += 1
                    For i As Int16 = oDDv.Dims.nrd_H + 1 To oDDv.Dims.nrd
                      _i = Sdis(i - oDDv.Dims.nrd_H - 1)
                      If Not SelStatusQuery(oStm, oDDv.Dims.DDe(i), _i) Then
                        sel = False : Exit For
                      Else : ia(i) = _i
                      End If
                    Next
                    If sel Then
                      For i As Int16 = 1 To oDDv.Dims.nrd
                        Dim u As Int16 = oDDv.Dims.DDe(i)
                        ' `BIdxSeek` positions the entity on the index, and the session entity's
                        ' `NoMatch` reports a miss. The loop checks all dimensions even after a
                        ' miss.
                        oStm.oDtb.ENT(u).BIdxSeek(oStm, ia(i))
                        If oStm.SessionDTB.oEnt(u).NoMatch Then sel = False
                      Next
                      If sel AndAlso ch.vals(str) <> 0 Then
                        For i As Int16 = 1 To oDDv.Dims.nrd
                          dicHSet.Item(oDDv.Dims.dmh(i)).TryAdd(ia(i), CType(0, Byte))
                        Next
                      End If
                    End If
                  End If
                Next
              Next
            Case 3
              Dim pag As BAR5TENpageTypeI = oDDv.BAR5TEN.PageGet_I(iMap0, bb)
              For Each en As Int32 In pag.cptr.Keys
                Dim str As Int32 = -1
                Dim ch As BAR5TENchapterTypeI = pag.cptr.Item(en)
                Dim ba As BitArray = ch.bits
                For fld As Int32 = 0 To oDDv.h_FLD_UB
                  If ba(fld) Then
                    sel = True
                    Dim i0 As Int32 = en * oDDv.h_FLD_NR + fld
                    Dim Sdis() As Int32
                    Select Case tenDDj.EngineBit
                      Case COMMON_TYPES_NET.Engines.BAR5T1 : Sdis = tenDDj.JAR5T1Ds(iMap0).SidxsOf(tenDDj.JAR5T1Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                      Case COMMON_TYPES_NET.Engines.BAR5T2 : Sdis = tenDDj.JAR5T2Ds(iMap0).SidxsOf(tenDDj.JAR5T2Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                      Case COMMON_TYPES_NET.Engines.BAR5T3 : Sdis = tenDDj.JAR5T3Ds(iMap0).SidxsOf(tenDDj.JAR5T3Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                      Case COMMON_TYPES_NET.Engines.BAR5T4 : Sdis = tenDDj.JAR5T4Ds(iMap0).SidxsOf(tenDDj.JAR5T4Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                      Case Else
                    End Select
                    str += 1
                    For i As Int16 = oDDv.Dims.nrd_H + 1 To oDDv.Dims.nrd
                      _i = Sdis(i - oDDv.Dims.nrd_H - 1)
                      If Not SelStatusQuery(oStm, oDDv.Dims.DDe(i), _i) Then
                        sel = False : Exit For
                      Else : ia(i) = _i
                      End If
                    Next
                    If sel Then
                      For i As Int16 = 1 To oDDv.Dims.nrd
                        Dim u As Int16 = oDDv.Dims.DDe(i)
                        oStm.oDtb.ENT(u).BIdxSeek(oStm, ia(i))
                        If oStm.SessionDTB.oEnt(u).NoMatch Then sel = False
                      Next
                      If sel AndAlso ch.vals(str) <> 0 Then
                        For i As Int16 = 1 To oDDv.Dims.nrd
                          dicHSet.Item(oDDv.Dims.dmh(i)).TryAdd(ia(i), CType(0, Byte))
                        Next
                      End If
                    End If
                  End If
                Next
              Next
            Case Else
          End Select
        End If
      Next

    End Sub


    Public Sub ExtractAsciiDo(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal TW As TextWriter, ByVal FloatingPoint As Boolean, ByVal TabDelimited As Boolean, ByVal AsciiFileName As String)
      ' Chooses the writer by value type. Type 6 and unknown types write nothing.
      Select Case oDDv.typ
        Case 1 : ExtractAsciiDo_S(oStm, TW, FloatingPoint, TabDelimited, AsciiFileName)
        Case 2, 4 : ExtractAsciiDo_D(oStm, TW, FloatingPoint, TabDelimited, AsciiFileName)
        Case 3 : ExtractAsciiDo_I(oStm, TW, FloatingPoint, TabDelimited, AsciiFileName)
        Case 5 : ExtractAsciiDo_T1(oStm, TW, FloatingPoint, TabDelimited, AsciiFileName)
        Case 6
        Case 7 : ExtractAsciiDo_G(oStm, TW, FloatingPoint, TabDelimited, AsciiFileName)
        Case Else
      End Select
    End Sub

    Public Sub ExtractAsciiDo_S(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal TW As TextWriter, ByVal FloatingPoint As Boolean, ByVal TabDelimited As Boolean, ByVal AsciiFileName As String)
      ' Writes one line for each selected, non-empty single-type cell. It uses the same outer and
      ' inner filtering as the finders, and each line carries the code strings of all dimensions
      ' plus the value.
      Dim tenDICS As Dictionary(Of sui(), UInt32) = oDDv.BAR5TEN.tenDICS(iMap0)
      Dim nrd_H As Int16 = oDDv.Dims.nrd_H - 1
      Dim tenDDj As DDjType = oDDv.BAR5TEN.tenDDj
      Dim ia(oDDv.Dims.nrd) As Int32
      Dim Singolo As Int32 = -1
      Dim prgmax As Int32 = tenDICS.Count
      For Each sa As sui() In tenDICS.Keys
        ' Progress comes only from map 0, every 100 keys. `Singolo` starts at -1, so the first key
        ' reports 0, and key 300 of 1200 reports 25 percent.
        If iMap0 = 0 Then
          Singolo += 1
          If Singolo Mod 100 = 0 Then ProgressGeneric(oStm, CType(Singolo / prgmax * 100, Byte), Trim(oDDv.est) & " <" & AsciiFileName & ">")
        End If
        Dim _i As Int32
        Dim sel As Boolean = True
        For i As Int16 = 1 To oDDv.Dims.nrd_H
          _i = sa(i - 1)
          If Not SelStatusQuery(oStm, oDDv.Dims.DDe(i), _i) Then
            sel = False : Exit For
          Else : ia(i) = _i
          End If
        Next i
        If sel Then
          Dim bb As UInt32 = tenDICS.Item(sa)
          Dim pag As BAR5TENpageTypeS = oDDv.BAR5TEN.PageGet_S(iMap0, bb, BoardSharedStructures.VarianceModeEnum.NONE)
          For Each en As Int32 In pag.cptr.Keys
            Dim str As Int32 = -1
            Dim ch As BAR5TENchapterTypeS = pag.cptr.Item(en)
            Dim ba As BitArray = ch.bits
            For fld As Int32 = 0 To oDDv.h_FLD_UB
              If ba(fld) Then
                sel = True
                Dim i0 As Int32 = en * oDDv.h_FLD_NR + fld
                Dim Sdis() As Int32
                Select Case tenDDj.EngineBit
                  Case COMMON_TYPES_NET.Engines.BAR5T1 : Sdis = tenDDj.JAR5T1Ds(iMap0).SidxsOf(tenDDj.JAR5T1Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                  Case COMMON_TYPES_NET.Engines.BAR5T2 : Sdis = tenDDj.JAR5T2Ds(iMap0).SidxsOf(tenDDj.JAR5T2Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                  Case COMMON_TYPES_NET.Engines.BAR5T3 : Sdis = tenDDj.JAR5T3Ds(iMap0).SidxsOf(tenDDj.JAR5T3Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                  Case COMMON_TYPES_NET.Engines.BAR5T4 : Sdis = tenDDj.JAR5T4Ds(iMap0).SidxsOf(tenDDj.JAR5T4Ds(iMap0).Arr5(i0 \ K_JARR)(i0 Mod K_JARR))
                  Case Else
                End Select
                str += 1
                For i As Int16 = oDDv.Dims.nrd_H + 1 To oDDv.Dims.nrd
                  _i = Sdis(i - oDDv.Dims.nrd_H - 1)
                  If Not SelStatusQuery(oStm, oDDv.Dims.DDe(i), _i) Then
                    sel = False : Exit For
                  Else : ia(i) = _i
                  End If
                Next
                If sel Then
                  ' The seek, the code read that depends on it and the write happen under one
                  ' lock, so other holders of `SLK_TEN_GENERIC` cannot move the entity position in
                  ' between.
                  SyncLock oStm.SLK_TEN_GENERIC
                    Dim s(oDDv.Dims.nrd) As String
                    For i As Int16 = 1 To oDDv.Dims.nrd
                      Dim u As Int16 = oDDv.Dims.DDe(i)
                      oStm.oDtb.ENT(u).BIdxSeek(oStm, ia(i))
                      If oStm.SessionDTB.oEnt(u).NoMatch Then
                        sel = False
                      Else
                        ' A missing index or an empty code drops the whole row, because `sel`
                        ' turns False before the row is built.
                        s(i) = oStm.oDtb.ENT(u).B_CodeGet(oStm)
                        If String.IsNullOrEmpty(s(i)) Then sel = False
                      End If
                    Next
                    ' Skips to the next field. Leaving the `SyncLock` block this way still
                    ' releases the lock.
                    If Not sel Then Continue For
                    Dim vl As Object = ch.vals(str)
                    ' `ExtractAsciiDo_AddRow` builds the line from the codes and the value. An
                    ' empty result writes nothing.
                    Dim valstr As String = ExtractAsciiDo_AddRow(oDDv, s, vl, TabDelimited, FloatingPoint)
                    If Not String.IsNullOrEmpty(valstr) Then TW.WriteLine(valstr)
                  End SyncLock
                End If
              End If
            Next
          Next
        End If
      Next
    End Sub

  End Class

End Module
