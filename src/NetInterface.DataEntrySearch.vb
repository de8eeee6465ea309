' Applies cell edits from a spreadsheet layout to its value grid and cubes, then reruns rules and
' totals and builds the response sent back. It also parses text coordinates into entity members
' and selection rows, orders total columns, and records per-cell lock and suggestion flags. Unless
' saving is deferred, edits are either queued as thread-pool saves per block or written into the
' in-memory grid ValNew and saved by RGA_01.DoEntrySave. In every case ValuesN also receives the
' new values, so later rule and total passes see them. Reverse rules send derived edits back
' through the same entry routine one cell at a time, and only the outermost call recalculates and
' returns a LayoutResponse. All routines share state through the oStmType session, mainly its
' layout oLay.
Imports BoardSharedStructures
Imports BoardUtilities
Imports System.ServiceModel

Partial Module NetInterface
#Region "DataEntry"

  ''' <summary>
  ''' Returns a filled LayoutResponse only for a top-level call (IsSubroutine False). Recursive
  ''' calls fall off the end and return Nothing. AllBlocksPhisical is an in/out switch: it picks the
  ''' queued per-block save when every touched block qualifies, and its final value is handed on to
  ''' the reverse-rule recursion.
  ''' </summary>
  Private Function ExecDataEntry2(ByVal oStm As oStmType, ByVal CellChanged() As SpreadCellChangedClass, ByVal IsSubroutine As Boolean, ByVal AvoidSaving As Boolean, ByVal AlignCubes As Boolean, ByVal oDDvTgt As TYPES_DB.DDvType, ByVal AllBlocksPhisical As Boolean, ByVal ServerCacheID As String) As LayoutResponse
    Dim SL As TYPES_Layout.LayoutType = oStm.oLay
    Dim LayoutResponse As New LayoutResponse
    Dim CubeIdxsUpdated As New List(Of Integer)
    Dim RowChanged As Integer
    Dim ColChanged As Integer
    Dim RowNew As Integer
    Dim ColNew As Integer
    Dim CellGet As Integer
    Dim uu As Integer
    Dim IsReverse As Boolean = False
    Dim ReversedCellsChanged As List(Of SpreadCellChangedClass)
    Dim AreBlocksDwnVisible As Boolean
    Dim CellsInfo As Dictionary(Of TypedPairFast(Of Integer, Integer), CellInfo)
    Dim dBlocks As Dictionary(Of Int16, List(Of SpreadCellChangedClass))

    ' Deferred mode only appends the edits to LayProps.CellChanged, creating the list on first
    ' use. Nothing is saved and no cube index is collected, but ValuesN is still updated below.
    If AvoidSaving Then
      If IsNothing(SL.LayProps.CellChanged) Then SL.LayProps.CellChanged = New List(Of SpreadCellChangedClass)
      SL.LayProps.CellChanged.AddRange(CellChanged)
    Else

      Dim BlockNr As Int16

      ' Groups the edits by the block that owns each spread cell, for both save paths. IsReverse
      ' is set if any touched block has UseIt 4, and NBlocchi is rerun later for that case.
      dBlocks = New Dictionary(Of Int16, List(Of SpreadCellChangedClass))
      For uu = 0 To UBound(CellChanged)
        BlockNr = SL.GetBlockFromSpreadCell(CellChanged(uu))
        If SL.Block(BlockNr).UseIt = 4 Then IsReverse = True
        If Not dBlocks.ContainsKey(BlockNr) Then dBlocks(BlockNr) = New List(Of SpreadCellChangedClass)
        dBlocks(BlockNr).Add(CellChanged(uu))
      Next

      ' Only the outermost call checks whether every touched block qualifies for the queued save.
      ' Blocks in LayoutDeepestEntity mode are exempt. For any other block, the check fails on a
      ' non-EntryFis block, typ above 4, a protected cube, or a tenMode cube when cubes must be
      ' aligned. The first failure ends the scan.
      If AllBlocksPhisical AndAlso Not IsSubroutine Then
        For uu = 0 To UBound(CellChanged)
          BlockNr = SL.GetBlockFromSpreadCell(CellChanged(uu))
          With SL.Block(BlockNr)
            If Not .NexelMode = Lay_Nexel.NexelBlockModesEnum.LayoutDeepestEntity Then
              If Not .EntryFis Then AllBlocksPhisical = False
              If .typ > 4 Then
                AllBlocksPhisical = False
              End If
              If oStm.oDtb.DDv(.DDv).prot Then AllBlocksPhisical = False
              If oStm.oDtb.DDv(.DDv).tenMode > 0 Then
                If AlignCubes Then AllBlocksPhisical = False
              End If
              If AllBlocksPhisical = False Then Exit For
            End If
          End With
        Next
      End If
      ' Queues one Save per block on the thread pool. The event passed as its state is registered
      ' in oUsr.DEntryAsyncState and is not waited on here, so this call can return before the
      ' data is written.
      If AllBlocksPhisical Then
        For Each BlockNrPhysical As Int16 In dBlocks.Keys
          Dim oDDv As TYPES_DB.DDvType = oStm.oDtb.DDv(SL.Block(BlockNrPhysical).DDv)
          Dim DEntryAsync As New TYPES_Layout.DEntryAsyncAllClass(oStm, oDDv, dBlocks(BlockNrPhysical).ToArray)
          Dim DEntryFinished As New Threading.ManualResetEvent(False)
          oStm.oUsr.DEntryAsyncState.Add(DEntryFinished)
          Dim idare As Threading.WaitCallback = AddressOf DEntryAsync.Save
          System.Threading.ThreadPool.QueueUserWorkItem(idare, DEntryFinished)
        Next
      Else
        ' ValNew has the same rows and columns as ValuesN. Edited cells are mapped into it so that
        ' DoEntrySave receives the new values in value-grid coordinates.
        SL.ValNew = New TYPES_Layout.ValuesJtype(SL.ValuesN._Rows, SL.ValuesCN, SL, True)
        For uu = 0 To UBound(CellChanged)
          RowChanged = CellChanged(uu).Row
          ColChanged = CellChanged(uu).Col
          ' With no down entities and more than one block, spread columns sit one place left of
          ' category columns. Spread column 2 is therefore read as 3 before SpreadCat maps it.
          If (SL.EntsDwnNr = 0) AndAlso SL.BlockNr > 1 Then ColChanged += 1
          RowNew = SL.SpreadRatLng(oSpreadlng.RowInValues, RowChanged)
          ColNew = SL.SpreadCat(ColChanged)
          SL.ValNew(RowNew, ColNew) = CellChanged(uu).NewValue
          BlockNr = SL.ValuesCOL(ColNew).blk
          SL.Block(BlockNr).DirtyValues = True
          SL.DirtyValues = True
          If SL.Block(BlockNr).DDv > 0 Then
            ' EntryCommitting is raised for blocks that are entry-physical and of typ above 4. A
            ' non-physical block clears AllBlocksPhisical, and that value reaches the reverse-rule
            ' calls.
            If SL.Block(BlockNr).EntryFis AndAlso SL.Block(BlockNr).typ > 4 Then oStm.EntryCommitting = True
            If Not SL.Block(BlockNr).EntryFis Then AllBlocksPhisical = False
            ' Records each cube index at most once, giving the list aligned at the end.
            If CubeIdxsUpdated.Contains(oStm.oDtb.DDv(SL.Block(BlockNr).DDv).idx) Then Continue For
            CubeIdxsUpdated.Add(oStm.oDtb.DDv(SL.Block(BlockNr).DDv).idx)
          End If
        Next
        RGA_01.DoEntrySave(oStm, True, False, Nothing, True, dBlocks)
      End If

    End If

    ' Runs on every path, so ValuesN matches the edit even when saving is deferred or queued. Row
    ' 0 entries are column headers and are skipped.
    For uu = 0 To UBound(CellChanged)
      If Not CellChanged(uu).Row = 0 Then ' skip columns
        RowChanged = CellChanged(uu).Row
        ColChanged = CellChanged(uu).Col
        If (SL.EntsDwnNr = 0) AndAlso SL.BlockNr > 1 Then ColChanged += 1
        RowNew = SL.SpreadRatLng(oSpreadlng.RowInValues, RowChanged)
        ColNew = SL.SpreadCat(ColChanged)
        SL.ValuesN(RowNew, ColNew) = CellChanged(uu).NewValue

      End If
    Next
    ' Nested calls apply reverse rules only when DB10params.ReverseRulesRecursionEnabled is set.
    ' The top-level call always does.
    If (Not IsSubroutine) OrElse TYPES_DB.DB10params.ReverseRulesRecursionEnabled Then
      If Not IsNothing(SL.oRul) AndAlso SL.oRul.IsReverseFound Then
        ReversedCellsChanged = New List(Of SpreadCellChangedClass)
        RULES_00.DoRulesReverse(oStm, CellChanged, AvoidSaving, ReversedCellsChanged)
        For Each ReversedCell As SpreadCellChangedClass In ReversedCellsChanged
          Dim ReversedCellSingle(0) As SpreadCellChangedClass
          ReversedCellSingle(0) = ReversedCell
          ' Each derived edit is sent alone as a subroutine call with cube alignment off. Only
          ' this outer call recalculates, and only it aligns the cubes it collected.
          ExecDataEntry2(oStm, ReversedCellSingle, True, AvoidSaving, False, oDDvTgt, AllBlocksPhisical, ServerCacheID)
        Next
      End If
      If Not IsSubroutine Then
        If IsReverse Then
          RGA_01.NBlocchi(oStm, Nothing, False)
        End If

        ' Detects down-type or special blocks that need the extra calculation pass. RuleDDe ends
        ' up with the rule entity of the last block that has a rule.
        For CellGet = 1 To SL.BlockNr
          If SL.Block(CellGet).tipo = 2 Or SL.Block(CellGet).Special = 1 Then AreBlocksDwnVisible = True
          If SL.Block(CellGet).RuleIdx <> 0 Then SL.RuleDDe = RULES_00.GetRulesDDe(oStm, SL.Block(CellGet).RuleIdx)
        Next
        ' The rule and total stages run in a fixed order: rules stage 1, down totals 0, formulas
        ' and values when down blocks exist, rules stage 2 and totals 1, then rules stage 4 and
        ' totals 2 when RuleLag is set. Each stage reads the results of the one before it.
        If SL.RuleDDe > 0 Then SelectModule.A_Sel_Rules_Do_A(oStm, 1)
        If SL.RuleDDe > 0 And SL.RuleDat Then RULES_00.ExecRules(oStm, 1, "V", False)
        BLK_00.DoDwnTotals(oStm, 0, False)
        SelectModule.SelResetAll(oStm, True)
        ' The selection saved for this client cache ID is restored under SLK_SelB, and only when
        ' it holds saved sets. The lock serialises access to SelLast, which is shared by the
        ' user's requests.
        SyncLock (oStm.oUsr.SLK_SelB)
          If oStm.oUsr.SelLast.ContainsKey(ServerCacheID) Then
            If oStm.oUsr.SelLast(ServerCacheID).SelSetNrBk > 0 Then
              SelectModule.SelPark(oStm, oStm.oUsr.SelLast(ServerCacheID), "Pop", False)
            End If
          End If

        End SyncLock
        If AreBlocksDwnVisible Then oStm.EngAlg.GloFormuleFF(oStm, False, False)
        If AreBlocksDwnVisible Then
          oStm.EngAlg.ValuesCalcFF(oStm)
          RULES_00.ConsolidationCube(oStm)
          If Not IsNothing(SL.oRul) AndAlso (SL.RuleDDe > 0 And SL.RuleAlg) Then RULES_00.ExecRules(oStm, 2, "V", False)
          BLK_00.DoDwnTotals(oStm, 1, False)
        End If
        If SL.RuleDDe > 0 And SL.RuleLag Then
          RULES_00.ExecRules(oStm, 4, "V", False)
          BLK_00.DoDwnTotals(oStm, 2, False)
        End If
        ' Dirty flags are cleared once the recalculation has consumed them, so the next edit
        ' starts from a clean layout.
        SL.DirtyValues = False
        For CellGet = 1 To SL.BlockNr
          SL.Block(CellGet).DirtyValues = False
        Next
        ' LancioRunning stays -1 while the response grid and attributes are read from the layout,
        ' and is reset to 0 afterwards.
        SL.LancioRunning = -1


        CellsInfo = New Dictionary(Of TypedPairFast(Of Integer, Integer), BoardSharedStructures.CellInfo)
        LayoutResponse.Values = SpreadGetHorizontal(oStm, CellsInfo)
        BuildCellsInfo(CellsInfo, LayoutResponse.CellsInfo)
        LayoutResponse.SpreadColAttributes = SpreadAttColGet(oStm)
        LayoutResponse.SpreadRowAttributes = SpreadAttRowGet(oStm)
        SL.LancioRunning = 0


        ' CubeIdxsUpdated is filled only on the in-memory save path. The call waits for the
        ' alignment unless DB10params.DataEntryAsyncMode is on.
        If AlignCubes Then
          AlignListOfCubeIdx(oStm, CubeIdxsUpdated, True, False, Not TYPES_DB.DB10params.DataEntryAsyncMode)
        End If


        Return LayoutResponse
      End If
    End If
  End Function
  ''' <summary>
  ''' Always saves through the in-memory grid, with no physical-path check, reverse rules or
  ''' recalculation, then optionally aligns the touched cubes. It returns True whenever it
  ''' completes.
  ''' </summary>
  Public Function ExecDataEntry3(ByVal oStm As oStmType, ByVal Request As BoardSharedStructures.ClientRequestWithFilters, ByVal CellChanged() As SpreadCellChangedClass, ByVal AlignCubes As Boolean) As Boolean
    Dim SL As TYPES_Layout.LayoutType = oStm.oLay
    Dim LayoutResponse As New LayoutResponse
    Dim CubeIdxsUpdated As New List(Of Integer)
    Dim RowChanged As Integer
    Dim ColChanged As Integer
    Dim RowNew As Integer
    Dim ColNew As Integer


    SL.ValNew = New TYPES_Layout.ValuesJtype(SL.ValuesN._Rows, SL.ValuesCN, SL, True)

    Dim dBlocks As New Dictionary(Of Int16, List(Of SpreadCellChangedClass))

    Dim BlockNr As Int16

    For uu As Integer = 0 To UBound(CellChanged)
      RowChanged = CellChanged(uu).Row
      ColChanged = CellChanged(uu).Col
      If (SL.EntsDwnNr = 0) AndAlso SL.BlockNr > 1 Then ColChanged += 1
      RowNew = SL.SpreadRatLng(oSpreadlng.RowInValues, RowChanged)
      ColNew = SL.SpreadCat(ColChanged)
      SL.ValNew(RowNew, ColNew) = CellChanged(uu).NewValue
      ' The block is read from the value column's blk, and the edits are grouped by that block for
      ' DoEntrySave.
      BlockNr = SL.ValuesCOL(ColNew).blk
      If Not dBlocks.ContainsKey(BlockNr) Then dBlocks(BlockNr) = New List(Of SpreadCellChangedClass)
      dBlocks(BlockNr).Add(CellChanged(uu))
      SL.Block(BlockNr).DirtyValues = True
      SL.DirtyValues = True
      If SL.Block(BlockNr).DDv > 0 Then
        If CubeIdxsUpdated.Contains(oStm.oDtb.DDv(SL.Block(BlockNr).DDv).idx) Then Continue For
        CubeIdxsUpdated.Add(oStm.oDtb.DDv(SL.Block(BlockNr).DDv).idx)
      End If
    Next
    RGA_01.DoEntrySave(oStm, True, False, Nothing, True, dBlocks)

    If AlignCubes Then
      AlignListOfCubeIdx(oStm, CubeIdxsUpdated, True, False, Not TYPES_DB.DB10params.DataEntryAsyncMode)
    End If
    Return True
  End Function

  ''' <summary>
  ''' Builds an AlignAsyncClass for the given cube indexes. Alignment work is queued only if IsBkup
  ''' is True after the constructor call, since it starts as False.
  ''' </summary>
  Public Sub AlignListOfCubeIdx(ByVal oStm As oStmType, ByVal CubeIdxs As List(Of Integer), ByVal UseFilters As Boolean, ByVal ForceAllPages As Boolean, ByVal WaitForJoin As Boolean)

    Dim AlignAsync As TYPES_Layout.AlignAsyncClass
    Dim AlignFinished As Threading.AutoResetEvent
    Dim idare As System.Threading.WaitCallback
    Dim IsBkup As Boolean = False
    AlignAsync = New TYPES_Layout.AlignAsyncClass(oStm, UseFilters, ForceAllPages, CubeIdxs, IsBkup, WaitForJoin)
    ' With WaitForJoin the caller blocks on the event handed to Align as its state, then disposes
    ' it. Otherwise it returns at once.
    If IsBkup Then
      AlignFinished = New Threading.AutoResetEvent(False)
      idare = AddressOf AlignAsync.Align
      System.Threading.ThreadPool.QueueUserWorkItem(idare, AlignFinished)
      If WaitForJoin Then
        AlignFinished.WaitOne()
        AlignFinished.Dispose()
      End If
    End If
  End Sub
#End Region

  ''' <summary>
  ''' Parses iCoordinate in the form "[ENTITY=]value", "value,value,..." or "from TO to" and
  ''' resolves each value to an entity member. Lists and ranges need a non-Nothing oCel, because
  ''' they append selection rows to it. On success iCoordinate is rewritten with entity and resolved
  ''' text. On failure it becomes a warning and the result is False.
  ''' </summary>
  Public Function DDSearch(ByVal oStm As oStmType, ByRef iCoordinate As String, ByRef wDDe As Integer, ByRef wSidx As Integer, ByRef IsByPage As Boolean, Optional ByVal oCel As TYPES_Layout.oCelType = Nothing) As Boolean
    ' Keeps the raw input for the warning, because iCoordinate may already be partly rebuilt when
    ' a lookup fails.
    Dim Crd As String = iCoordinate
    Dim IndiceRange As Integer
    Dim DescValues As String
    Dim wSidxTo As Integer

    Dim DDeMin As Int16
    Dim DDeMax As Int16
    Dim e As Integer
    Dim d As Integer
    Dim DdeName As String

    wDDe = 0
    wSidx = 0
    DdeName = ""
    DDeMin = 0
    DDeMax = 0


    Dim CoordGet() As String
    Dim CoordNr As Short = 0
    IsByPage = False
    Dim CrdNr As Integer = 0
    ReDim CoordGet(0)

    ' Without "=", every entity from 1 to DDeNr is searched. With it, the text before "=" must
    ' match an entity's est field, ignoring case and spaces.
    e = InStr(iCoordinate, "=")
    If e = 0 Then
      CoordGet(0) = UCase(iCoordinate)
      DDeMin = 1
      DDeMax = oStm.oDtb.DDeNr
      DdeName = ""
    Else
      CoordGet(0) = UCase(Trim(Mid(iCoordinate, e + 1)))
      DdeName = UCase(Trim(Left(iCoordinate, e - 1)))
      ' The loop does not stop at a match, so if two entities share the name, the last one is
      ' used.
      For d = 1 To oStm.oDtb.DDeNr
        If UCase(Trim(oStm.oDtb.DDe(d).est)) = DdeName Then
          DDeMin = d
          DDeMax = d
        End If
      Next d
      If DDeMin = 0 Then
        iCoordinate = "Warning! <" & iCoordinate & "> Not Found"
        GoTo ExitPointDDfindNORES
      End If
    End If
    ' " TO " and " : " are turned into ":". "A to C" becomes "A:C" after upper-casing, which makes
    ' a range.
    If CoordGet(0).Contains(" TO ") Then CoordGet(0) = CoordGet(0).Replace(" TO ", ":")
    If CoordGet(0).Contains(" : ") Then CoordGet(0) = CoordGet(0).Replace(" : ", ":")

    ' The range is split before the comma check. A comma in its left half switches to list mode.
    e = InStr(CoordGet(0), ":")
    If e > 0 Then
      CoordNr = 2
      ReDim Preserve CoordGet(1)
      CoordGet(1) = Mid(CoordGet(0), e + 1)
      CoordGet(0) = Left(CoordGet(0), e - 1)
      CrdNr = 1
    End If
    e = InStr(CoordGet(0), ",")
    If e > 0 Then
      CoordNr = 1
      DescValues = Replace(CoordGet(0) & vbCrLf, ",", vbCrLf)
      COMMON_GEN.ParseCommandsZeroBase(CoordGet, DescValues, False, False)
      CrdNr = UBound(CoordGet)
    End If
    ' IsByPage is True only for a single value, with no list or range.
    IsByPage = CoordNr = 0
    Select Case CoordNr
      Case 0
        ' A single value is resolved with no selection rows written.
        If DDSearchDo(oStm, CoordGet(0), DescValues, DDeMin, DDeMax, wDDe, wSidx) Then
          iCoordinate = Trim(oStm.oDtb.DDe(wDDe).est) & "=" & DescValues
          Return True
        Else
          GoTo ExitPointDDfind
        End If
      Case 1
        DDSearch = False
        ' Makes room for one new row per value, all tagged with the next selection number.
        ' Example: CellSelSetNr 3 and "A,B" give CrdNr 1, the array grows to index 5, and rows 4
        ' and 5 are written.
        ReDim Preserve oCel.CellSelSet(oCel.CellSelSetNr + CrdNr + 1)
        oCel.CellSelSetCur += 1S

        Dim g As Integer = 0
        For e = 0 To CrdNr


          Dim j As Integer = 1
          DescValues = String.Empty

          ' Each value may resolve in a different entity within the range, but the prefix uses the
          ' entity of the first value. j is 1, so idx is the member's Sidx.
          If DDSearchDo(oStm, CoordGet(e), DescValues, DDeMin, DDeMax, wDDe, wSidx) Then
            If e = 0 Then iCoordinate = Trim(oStm.oDtb.DDe(wDDe).est) & "="
            iCoordinate &= DescValues
            If e < CrdNr Then iCoordinate &= ","

            g = oCel.CellSelSetNr + e + 1
            oCel.CellSelSet(g).SelNr = oCel.CellSelSetCur
            oCel.CellSelSet(g).ENT = wDDe
            oCel.CellSelSet(g).mode = 1
            oCel.CellSelSet(g).order = g
            oCel.CellSelSet(g).idx = j * wSidx
          Else
            GoTo ExitPointDDfind
          End If
        Next
        ' The row count moves forward only after all values resolve. A miss jumps to the warning
        ' with the count unchanged.
        oCel.CellSelSetNr = oCel.CellSelSetNr + CrdNr + 1
        Return True
      Case 2
        DDSearch = False
        ' Both ends must resolve, or control drops to the warning. ENT in the rows is the entity
        ' found for the upper end.
        If DDSearchDo(oStm, CoordGet(0), DescValues, DDeMin, DDeMax, wDDe, wSidx) Then
          iCoordinate = Trim(oStm.oDtb.DDe(wDDe).est) & "=" & DescValues
          If DDSearchDo(oStm, CoordGet(1), DescValues, DDeMin, DDeMax, wDDe, wSidxTo) Then
            iCoordinate &= ":" & DescValues
            ' Both ends are included, in either order: members 5 to 8, or 8 to 5, give IndiceRange 4.
            IndiceRange = Math.Abs(wSidxTo - wSidx) + 1
            ReDim Preserve oCel.CellSelSet(oCel.CellSelSetNr + IndiceRange)
            oCel.CellSelSetCur += 1S

            Dim j As Integer = 1
            Dim g As Integer = oCel.CellSelSetNr
            ' Writes one row for every Sidx between the two ends, inclusive, whatever their order.
            ' Each row's order is its slot index.
            For e = Math.Min(wSidx, wSidxTo) To Math.Max(wSidx, wSidxTo)
              g += 1
              oCel.CellSelSet(g).SelNr = oCel.CellSelSetCur
              oCel.CellSelSet(g).ENT = wDDe
              oCel.CellSelSet(g).mode = 1
              oCel.CellSelSet(g).order = g
              oCel.CellSelSet(g).idx = j * e
            Next
            oCel.CellSelSetNr = oCel.CellSelSetNr + IndiceRange
            Return True
          End If
        End If
      Case Else
        GoTo ExitPointDDfindNORES
    End Select


' Reached on a lookup miss. The unnamed-entity case jumps past this label because it has already
' set its own warning.
ExitPointDDfind:
    iCoordinate = "Warning! <" & Crd & "> Not Found"
ExitPointDDfindNORES:


  End Function
  ''' <summary>
  ''' Looks up one value over entities DDeMin to DDeMax. All of them are tried by code first, then
  ''' all by description. A code match in a later entity therefore wins over a description match in
  ''' an earlier one. The result is True on a match, with wDDe, wSidx and iCoordinate set.
  ''' </summary>
  Public Function DDSearchDo(ByVal oStm As oStmType, ByRef uCoordinate As String, ByRef iCoordinate As String, ByVal DDeMin As Int16, ByVal DDeMax As Int16, ByRef wDDe As Integer, ByRef wSidx As Integer) As Boolean
    Dim d As Integer

    For d = DDeMin To DDeMax
      oStm.SessionDTB.oEnt(d).Index = TYPES_DB.ENTindexEnum.cod
      oStm.oDtb.ENT(d).BCodSeekIdx(oStm, uCoordinate, 0)
      If Not oStm.SessionDTB.oEnt(d).NoMatch Then
        wDDe = d
        wSidx = oStm.SessionDTB.oEnt(d).Sidx
        iCoordinate = uCoordinate
        Return True
      End If
      ' ENTindex is called on each entity that did not match before moving to the next.
      BEng_DD.ENTindex(oStm, d)
    Next
    For d = DDeMin To DDeMax
      oStm.SessionDTB.oEnt(d).Index = TYPES_DB.ENTindexEnum.des
      oStm.oDtb.ENT(d).BDesSeekIdx(oStm, uCoordinate, 0)
      If Not oStm.SessionDTB.oEnt(d).NoMatch Then
        wDDe = d
        wSidx = oStm.SessionDTB.oEnt(d).Sidx
        ' A description match returns the member's trimmed description, not the input text.
        iCoordinate = Trim(oStm.oDtb.ENT(d).B_DescGet(oStm, False))
        Return True
      End If
      BEng_DD.ENTindex(oStm, d)
    Next
    ' On no match the function keeps its default False, and only iCoordinate carries the warning.
    iCoordinate = "Warning! <" & uCoordinate & "> Not Found"

  End Function
  ''' <summary>
  ''' Builds TotXEnt, which maps each spread column to its display position according to SL.TotPos.
  ''' Mode 0 keeps the order. Mode 1 puts total ("G") columns after column 1. Mode 2 puts them
  ''' before it.
  ''' </summary>
  Private Sub SetTotPos(ByVal oStm As oStmType, SL As TYPES_Layout.LayoutType, ByRef Forza As Boolean, Optional ByRef TotXEnt() As Integer = Nothing)
    Dim SpreadCN As Integer = SL.SpreadCN
    ' Totals are placed only when there are across entities, more than two spread columns, and
    ' some visible block with row totals.
    If SL.EntsAcrNr = 0 Or SpreadCN = 2 Then SL.TotPos = 0
    If SpreadCN < 3 Then SpreadCN = 3
    Dim Cell As Integer
    Dim Entry As Integer
    Dim EntryToTot As Int16
    Dim blk As Short
    Dim EntryWalk As Int16
    Dim EndIsSet As Boolean = False
    Dim TotPositions() As Integer
    If SL.TotPos > 0 Then
      For blk = 1 To SL.BlockNr
        If SL.Block(blk).RowTot And Not SL.Block(blk).ColHide Then EndIsSet = True
      Next
      If Not EndIsSet Then SL.TotPos = 0
    End If
    ' TotPositions(k) holds the spread column shown at position k. SpreadCN is at least 3 here,
    ' which sizes both arrays.
    ReDim TotPositions(SpreadCN), TotXEnt(SpreadCN)
    Select Case SL.TotPos
      Case 0 ' nessun totale (neanche fine)
        For Entry = 1 To SpreadCN
          TotPositions(Entry) = Entry
        Next

      ' The "G" columns are taken to be the last EntryToTot columns. Example: SpreadCN 5 with
      ' columns 4 and 5 as "G" gives TotPositions 1..5 = 1, 4, 5, 2, 3.
      Case 1
        Dim Entry2 As Integer = 1
        TotPositions(Entry2) = 1
        EntryToTot = 0
        For Entry = 2 To SpreadCN
          Cell = SL.SpreadCat(Entry)
          blk = SL.ValuesCOL(Cell).blk
          If SL.ValuesCOL(Cell).LTVG = "G" Then
            EntryToTot += 1
          End If
        Next
        For EntryWalk = 1 To EntryToTot
          Entry2 += 1
          TotPositions(Entry2) = SpreadCN - EntryToTot + EntryWalk
        Next

        For Entry = 2 To SpreadCN
          Cell = SL.SpreadCat(Entry)
          blk = SL.ValuesCOL(Cell).blk
          If Not SL.ValuesCOL(Cell).LTVG = "G" Then
            Entry2 += 1
            TotPositions(Entry2) = Entry
          End If
        Next
      ' The same example in this mode gives 4, 5, 1, 2, 3.
      Case 2 ' top & dwn
        Dim Entry2 As Integer = 0
        EntryToTot = 0
        For Entry = 2 To SpreadCN
          Cell = SL.SpreadCat(Entry)
          blk = SL.ValuesCOL(Cell).blk
          If SL.ValuesCOL(Cell).LTVG = "G" Then
            EntryToTot += 1
          End If
        Next
        For EntryWalk = 1 To EntryToTot
          Entry2 += 1
          TotPositions(Entry2) = SpreadCN - EntryToTot + EntryWalk
        Next
        Entry2 += 1
        TotPositions(Entry2) = 1
        For Entry = 2 To SpreadCN
          Cell = SL.SpreadCat(Entry)
          blk = SL.ValuesCOL(Cell).blk
          If Not SL.ValuesCOL(Cell).LTVG = "G" Then
            Entry2 += 1
            TotPositions(Entry2) = Entry
          End If
        Next
        ' Copies the first position into slot 0, so position 0 also maps to the first total
        ' column.
        TotPositions(0) = TotPositions(1)
    End Select

    ' Inverts the permutation. In the mode-2 example TotXEnt(4) is first set to 0 by slot 0, then
    ' overwritten with 1, and the final map is 1→3, 2→4, 3→5, 4→1, 5→2.
    For EntryWalk = 0 To SpreadCN
      TotXEnt(TotPositions(EntryWalk)) = EntryWalk
    Next EntryWalk
  End Sub
  ''' <summary>
  ''' Updates the entry keyed by (Row, Col), adding one with Row and Column set if none exists.
  ''' IsCellValue picks the value lock over the total lock.
  ''' </summary>
  Public Sub SetCellInfosLock(CellsInfos As Dictionary(Of TypedPairFast(Of Integer, Integer), BoardSharedStructures.CellInfo), Row As Integer, Col As Integer, Lock As Boolean, IsCellValue As Boolean)
    If IsNothing(CellsInfos) Then CellsInfos = New Dictionary(Of TypedPairFast(Of Integer, Integer), BoardSharedStructures.CellInfo)
    Dim CellInfo As BoardSharedStructures.CellInfo = Nothing
    Dim CellKey As New TypedPairFast(Of Integer, Integer)(Row, Col)
    CellsInfos.TryGetValue(CellKey, CellInfo)
    If IsNothing(CellInfo) Then
      CellInfo = New BoardSharedStructures.CellInfo

      CellInfo.Row = Row
      CellInfo.Column = Col
      CellsInfos.Add(New TypedPairFast(Of Integer, Integer)(Row, Col), CellInfo)
    End If
    If IsCellValue Then
      CellInfo.IsLocked = Lock
    Else
      CellInfo.IsLockedTotal = Lock
    End If
  End Sub
  ''' <summary>
  ''' Uses the same get-or-add lookup by (Row, Col) as SetCellInfosLock, then sets only
  ''' SuggestedValue.
  ''' </summary>
  Public Sub SetCellInfosSuggest(CellsInfos As Dictionary(Of TypedPairFast(Of Integer, Integer), BoardSharedStructures.CellInfo), Row As Integer, Col As Integer, SuggestedValue As Object)
    If IsNothing(CellsInfos) Then CellsInfos = New Dictionary(Of TypedPairFast(Of Integer, Integer), BoardSharedStructures.CellInfo)
    Dim CellInfo As BoardSharedStructures.CellInfo = Nothing
    Dim CellKey As New TypedPairFast(Of Integer, Integer)(Row, Col)
    CellsInfos.TryGetValue(CellKey, CellInfo)
    If IsNothing(CellInfo) Then
      CellInfo = New BoardSharedStructures.CellInfo
      CellInfo.Row = Row
      CellInfo.Column = Col
      CellsInfos.Add(New TypedPairFast(Of Integer, Integer)(Row, Col), CellInfo)
    End If
    CellInfo.SuggestedValue = SuggestedValue
  End Sub
  ''' <summary>
  ''' True when the layout has selections and security is on with range checks active (PassOn above
  ''' 0 and PassRangeOn). During a running job, a user selecting as admin gets False.
  ''' </summary>
  Private Function ApplySecurityLater(oStm As oStmType) As Boolean
    Dim res As Boolean = False
    Try
      ' Guards against missing session parts before any security field is read. Any exception
      ' returns False.
      If Not IsNothing(oStm) AndAlso Not IsNothing(oStm.oLay) AndAlso Not IsNothing(oStm.oLay.LaySelect) AndAlso oStm.oLay.LaySelect.Count > 0 AndAlso Not IsNothing(oStm.oDtb) AndAlso Not IsNothing(oStm.SessionDTB.oSct) Then
        If oStm.SessionDTB.oJob.JOBrunning Then
          If Not oStm.oUsr.JOBselAsAdmin AndAlso (oStm.SessionDTB.oSct.PassOn > 0 And oStm.SessionDTB.oSct.PassRangeOn) Then res = True
        Else
          If oStm.SessionDTB.oSct.PassOn > 0 And oStm.SessionDTB.oSct.PassRangeOn Then res = True
        End If
      End If
    Catch ex As Exception
      res = False
    End Try
    Return res
  End Function
End Module
