' Removes from one map the pages whose primary key falls in selected time periods, in four nearly
' identical variants. Each variant edits a different page store: tenHBMP_S, _D, _I or _T1. Only
' the S and D variants also keep variance pages. Each variant collects the keys in tenDICS(iMap0)
' whose first element is a period to clear, then either empties that key-to-page dictionary or
' rebuilds it with page numbers closed up over the gaps. Removed pages are queued in
' SessionDTB.tenPagesToAlign when that table exists, the page store is then shrunk in RAM or on
' disk, and for ver 1 the tenDimsAlreadyInOrder flag is reset once no map has any keys left.
Partial Public Module TYPES_DB
    Partial Public Class BAR5TENtypeMAP

        ''' <summary>
        ''' Primary keys are UInt32 arrays whose element 0 is the time period, and tenDICS(iMap0)
        ''' maps each key to its page number in tenHBMP_S(iMap0). When downloading, keys are chosen
        ''' from the KLM_TimePeriodsToClear list; otherwise SelStatusQuery decides. Variance pages
        ''' are read through the old page numbers, so that step comes before the page store is
        ''' shrunk.
        ''' </summary>
        Private Sub ClearSelectedPeriodsDo_S(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal KLM_Downloading As Boolean, ByVal KLM_TimePeriodsToClear As KeyValuePair(Of Short, List(Of Integer)))
            Dim tenNDC_DICS As Dictionary(Of UInt32(), UInt32) = Me.oDDv.BAR5TEN.tenDICS(Me.iMap0)
            Dim tenNDC_HBMP = Me.oDDv.BAR5TEN.tenHBMP_S(Me.iMap0)

            Dim jnr0 As Short = Me.oDDv.Dims.nrd_H - 1S

            Dim tenNDC_PageNrs_toRemove As New List(Of UInt32)

            Dim tenNDC_PKs_toRemove As New HashSet(Of UInt32())

            ' Page alignment is tracked only when both the session's tenPagesToAlign array and its
            ' entry for this map exist; otherwise no alignment index is written below.
            Dim bPageAlign As Boolean = If(IsNothing(oStm.SessionDTB.tenPagesToAlign), False, If(IsNothing(oStm.SessionDTB.tenPagesToAlign(Me.iMap0)), False, True))

            If KLM_Downloading = True Then
                ' While downloading, the call applies only to the dimension whose time equals the
                ' pair's Key; for any other it leaves everything untouched.
                If Not Me.oDDv.time = KLM_TimePeriodsToClear.Key Then Exit Sub
                ' A HashSet gives constant-time lookups of each key's period in the loop below,
                ' and duplicate periods in the list collapse into one.
                Dim tenNDC_TimePeriods_toRemove As New HashSet(Of Integer)(KLM_TimePeriodsToClear.Value)
                For Each tenNDC_PK In tenNDC_DICS.Keys
                    If tenNDC_TimePeriods_toRemove.Contains(tenNDC_PK(0)) Then

                        Dim tenNDCpageNr As UInt32 = tenNDC_DICS(tenNDC_PK)
                        tenNDC_PageNrs_toRemove.Add(tenNDCpageNr)
                        tenNDC_PKs_toRemove.Add(tenNDC_PK)

                    End If
                Next
            Else
                For Each tenNDC_PK In tenNDC_DICS.Keys
                    ' Outside a download, a key is taken only when SelStatusQuery returns True for
                    ' this time dimension and the key's period.
                    If Not SelStatusQuery(oStm, Me.oDDv.time, tenNDC_PK(0)) Then Continue For

                    Dim tenNDCpageNr As UInt32 = tenNDC_DICS(tenNDC_PK)
                    tenNDC_PageNrs_toRemove.Add(tenNDCpageNr)
                    tenNDC_PKs_toRemove.Add(tenNDC_PK)

                Next
            End If

            ' With no matching key nothing changes, not even the alignment queue.
            If tenNDC_PageNrs_toRemove.Count = 0 Then Exit Sub

            ' When every key is selected, no renumbering is needed, so the dictionary is emptied
            ' in place. It is the same object held in tenDICS(iMap0), so the map sees the change
            ' directly.
            If tenNDC_PageNrs_toRemove.Count = tenNDC_DICS.Count Then 'tolgo tutto

                If bPageAlign = True Then
                    For Each tenNDC_PK In tenNDC_PKs_toRemove
                        Dim tenNDCpageNr As UInt32 = tenNDC_DICS(tenNDC_PK)

                        ' The alignment index packs page number and dimension index into one ULong
                        ' as page * 10000 + iDDv, computed in Double. For example, page 7 of
                        ' dimension 3 gives 70003. TryAdd leaves an index that is already queued
                        ' as it is.
                        Dim IdxIJ As ULong = CULng(tenNDCpageNr * 10000.0 + Me.oDDv.iDDv)

                        oStm.SessionDTB.tenPagesToAlign(Me.iMap0).TryAdd(IdxIJ, 0)
                        ' This block is nested in the bPageAlign test, so PageSet_S_VAR receives
                        ' the page, read by its current number together with its key, only when
                        ' alignment is tracked.
                        If Me.oDDv.tenVarianceList.Count > 0 Then
                            Me.oDDv.BAR5TEN.PageSet_S_VAR(Me.iMap0, Me.oDDv.BAR5TEN.PageGet_S(Me.iMap0, tenNDCpageNr), Nothing, tenNDC_PK)
                        End If
                    Next
                End If

                tenNDC_DICS.Clear()

            Else 'I have to do "smart destroy"

                ' Partial removal: a copy built with the key comparer for the number of J
                ' dimensions receives the new page numbers, while tenNDC_DICS keeps the old ones
                ' for comparison.
                Dim tenNDC_DICS_REV As Dictionary(Of UInt32(), UInt32)
                Select Case Me.oDDv.Dims.nrd_J
                    Case 1S
                        tenNDC_DICS_REV = New Dictionary(Of UInt32(), UInt32)(tenNDC_DICS, tmpDICeqJ1)
                    Case 2S
                        tenNDC_DICS_REV = New Dictionary(Of UInt32(), UInt32)(tenNDC_DICS, tmpDICeqJ2)
                    Case 3S
                        tenNDC_DICS_REV = New Dictionary(Of UInt32(), UInt32)(tenNDC_DICS, tmpDICeqJ3)
                    Case 4S
                        tenNDC_DICS_REV = New Dictionary(Of UInt32(), UInt32)(tenNDC_DICS, tmpDICeqJ4)
                End Select

                ' Each surviving key ends up lowered by the count of removed pages with a smaller
                ' original number, because every comparison reads the unchanged tenNDC_DICS.
                ' Example: keys A to E on pages 0 to 4, removing B (1) and D (3). C goes from 2 to
                ' 1, E goes from 4 to 3 to 2, and A stays 0, giving dense pages 0 to 2. The
                ' ContainsKey test skips keys already dropped from the copy.
                For Each tenNDC_PK_toRemove In tenNDC_PKs_toRemove
                    Dim tenNDCpageNrCNYcbl As UInt32 = tenNDC_DICS(tenNDC_PK_toRemove)
                    For Each PK In tenNDC_DICS.Keys
                        If tenNDC_DICS(PK) > tenNDCpageNrCNYcbl AndAlso tenNDC_DICS_REV.ContainsKey(PK) Then tenNDC_DICS_REV(PK) -= 1UL
                    Next
                    tenNDC_DICS_REV.Remove(tenNDC_PK_toRemove)

                    ' Each removed key's page is saved under every variance name in
                    ' tenDICS_VAR_TMP_S, read by its original number while the page store still
                    ' holds it.
                    If Me.oDDv.tenVarianceList.Count > 0 Then 'non voglio perdere le EPV
                        For Each var_name In Me.oDDv.tenVarianceList
                            Me.oDDv.BAR5TEN.tenDICS_VAR_TMP_S(Me.iMap0)(var_name)(tenNDC_PK_toRemove) = Me.oDDv.BAR5TEN.PageGet_S(Me.iMap0, tenNDCpageNrCNYcbl)
                        Next
                    End If

                    If bPageAlign = True Then

                        ' Same packing as in the full-clear case, using the key's original page
                        ' number.
                        Dim IdxIJ As ULong = CULng(tenNDCpageNrCNYcbl * 10000.0 + Me.oDDv.iDDv)

                        oStm.SessionDTB.tenPagesToAlign(Me.iMap0).TryAdd(IdxIJ, 0)
                    End If

                Next
                ' The renumbered copy replaces the map's dictionary, so later lookups see the
                ' compacted page numbers.
                Me.oDDv.BAR5TEN.tenDICS(Me.iMap0) = tenNDC_DICS_REV
                tenNDC_DICS = tenNDC_DICS_REV
            End If

            ' Sorting lets the RAM loop below walk from the highest page down, which keeps each
            ' lower page's index valid. For pages 1 and 3, page 3 goes first; removing page 1
            ' first would shift page 3 down to 2.
            tenNDC_PageNrs_toRemove.Sort() 'important: must be in increasing order

            If Me.oDDv.InRAMok = True Then
                For j = tenNDC_PageNrs_toRemove.Count - 1 To 0 Step -1
                    Dim tenNDC_PageNrCNYcbl As UInt32 = tenNDC_PageNrs_toRemove(j)

                    tenNDC_HBMP.RemoveAt(tenNDC_PageNrCNYcbl)
                    ' DskPagPos entries after the removed page move down one slot, so they stay
                    ' aligned with the shortened page store.
                    For k As Integer = tenNDC_PageNrCNYcbl To Me.DskPagPos.Count - 2
                        Me.DskPagPos(k) = Me.DskPagPos(k + 1) 'shift down of 1 position
                    Next
                    Me.DskPagPos.Remove(Me.DskPagPos.Count - 1)
                Next
                If Me.DskPagPos.Count = 1 Then Me.DskPagPos.Clear()

            Else 'on disk  tenNDC_PageNrs_toRemove is used to  "shrink" the file(s).

                ' On disk, ClearPageList receives the original page numbers as a set, matching the
                ' gaps that the renumbering above closed.
                Dim tenNDC_PageNrs_toRemove_H As New HashSet(Of Integer)
                For j = 0 To tenNDC_PageNrs_toRemove.Count - 1
                    tenNDC_PageNrs_toRemove_H.Add(tenNDC_PageNrs_toRemove(j))
                Next

                Me.oDDv.BAR5TEN.ClearPageList(Me.iMap0, tenNDC_PageNrs_toRemove_H)
            End If
            ' For ver 1, tenDimsAlreadyInOrder is reset only when every map from 0 to MAPSnr0 has
            ' a missing or empty key dictionary; a single populated map keeps the flag as it is.
            If Me.oDDv.ver = 1 Then
                Dim isPopulated = False
                For im As Short = 0 To oStm.oDtb.MAPSnr0
                    If Not IsNothing(Me.oDDv.BAR5TEN.tenDICS(im)) AndAlso Me.oDDv.BAR5TEN.tenDICS(im).Count > 0 Then
                        isPopulated = True
                        Exit For
                    End If
                Next
                If isPopulated = False Then Me.oDDv.tenDimsAlreadyInOrder = False
            End If
        End Sub
        ''' <summary>
        ''' Same steps as ClearSelectedPeriodsDo_S, applied to tenHBMP_D and to the D page, variance
        ''' and temporary variance members.
        ''' </summary>
        Private Sub ClearSelectedPeriodsDo_D(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal KLM_Downloading As Boolean, ByVal KLM_TimePeriodsToClear As KeyValuePair(Of Short, List(Of Integer)))
            Dim tenNDC_DICS As Dictionary(Of UInt32(), UInt32) = Me.oDDv.BAR5TEN.tenDICS(Me.iMap0)
            Dim tenNDC_HBMP = Me.oDDv.BAR5TEN.tenHBMP_D(Me.iMap0)

            Dim jnr0 As Short = Me.oDDv.Dims.nrd_H - 1S

            Dim tenNDC_PageNrs_toRemove As New List(Of UInt32)

            Dim tenNDC_PKs_toRemove As New HashSet(Of UInt32())

            Dim bPageAlign As Boolean = If(IsNothing(oStm.SessionDTB.tenPagesToAlign), False, If(IsNothing(oStm.SessionDTB.tenPagesToAlign(Me.iMap0)), False, True))

            If KLM_Downloading = True Then
                ' A download for a different time dimension returns before any key is examined.
                If Not Me.oDDv.time = KLM_TimePeriodsToClear.Key Then Exit Sub
                Dim tenNDC_TimePeriods_toRemove As New HashSet(Of Integer)(KLM_TimePeriodsToClear.Value)
                For Each tenNDC_PK In tenNDC_DICS.Keys
                    If tenNDC_TimePeriods_toRemove.Contains(tenNDC_PK(0)) Then

                        Dim tenNDCpageNr As UInt32 = tenNDC_DICS(tenNDC_PK)
                        tenNDC_PageNrs_toRemove.Add(tenNDCpageNr)
                        tenNDC_PKs_toRemove.Add(tenNDC_PK)

                    End If
                Next
            Else
                For Each tenNDC_PK In tenNDC_DICS.Keys
                    If Not SelStatusQuery(oStm, Me.oDDv.time, tenNDC_PK(0)) Then Continue For

                    Dim tenNDCpageNr As UInt32 = tenNDC_DICS(tenNDC_PK)
                    tenNDC_PageNrs_toRemove.Add(tenNDCpageNr)
                    tenNDC_PKs_toRemove.Add(tenNDC_PK)

                Next
            End If

            If tenNDC_PageNrs_toRemove.Count = 0 Then Exit Sub

            ' Count equality means every key was picked, because the scan above adds each key to
            ' the list at most once.
            If tenNDC_PageNrs_toRemove.Count = tenNDC_DICS.Count Then 'tolgo tutto

                If bPageAlign = True Then
                    For Each tenNDC_PK In tenNDC_PKs_toRemove
                        Dim tenNDCpageNr As UInt32 = tenNDC_DICS(tenNDC_PK)

                        Dim IdxIJ As ULong = CULng(tenNDCpageNr * 10000.0 + Me.oDDv.iDDv)

                        oStm.SessionDTB.tenPagesToAlign(Me.iMap0).TryAdd(IdxIJ, 0)
                        If Me.oDDv.tenVarianceList.Count > 0 Then
                            Me.oDDv.BAR5TEN.PageSet_D_VAR(Me.iMap0, Me.oDDv.BAR5TEN.PageGet_D(Me.iMap0, tenNDCpageNr), Nothing, tenNDC_PK)
                        End If
                    Next
                End If

                ' Emptying in place keeps tenDICS(iMap0) pointing at the same, now empty,
                ' dictionary.
                tenNDC_DICS.Clear()

            Else 'I have to do "smart destroy"

                Dim tenNDC_DICS_REV As Dictionary(Of UInt32(), UInt32)
                Select Case Me.oDDv.Dims.nrd_J
                    Case 1S
                        tenNDC_DICS_REV = New Dictionary(Of UInt32(), UInt32)(tenNDC_DICS, tmpDICeqJ1)
                    Case 2S
                        tenNDC_DICS_REV = New Dictionary(Of UInt32(), UInt32)(tenNDC_DICS, tmpDICeqJ2)
                    Case 3S
                        tenNDC_DICS_REV = New Dictionary(Of UInt32(), UInt32)(tenNDC_DICS, tmpDICeqJ3)
                    Case 4S
                        tenNDC_DICS_REV = New Dictionary(Of UInt32(), UInt32)(tenNDC_DICS, tmpDICeqJ4)
                End Select

                ' The order in which the HashSet yields removed keys does not change the result,
                ' because every decrement compares original page numbers.
                For Each tenNDC_PK_toRemove In tenNDC_PKs_toRemove
                    Dim tenNDCpageNrCNYcbl As UInt32 = tenNDC_DICS(tenNDC_PK_toRemove)
                    For Each PK In tenNDC_DICS.Keys
                        If tenNDC_DICS(PK) > tenNDCpageNrCNYcbl AndAlso tenNDC_DICS_REV.ContainsKey(PK) Then tenNDC_DICS_REV(PK) -= 1UL
                    Next
                    tenNDC_DICS_REV.Remove(tenNDC_PK_toRemove)

                    If Me.oDDv.tenVarianceList.Count > 0 Then 'non voglio perdere le EPV
                        For Each var_name In Me.oDDv.tenVarianceList
                            ' The indexer overwrites by key, so saving the same key again keeps
                            ' only the latest page.
                            Me.oDDv.BAR5TEN.tenDICS_VAR_TMP_D(Me.iMap0)(var_name)(tenNDC_PK_toRemove) = Me.oDDv.BAR5TEN.PageGet_D(Me.iMap0, tenNDCpageNrCNYcbl)
                        Next
                    End If

                    If bPageAlign = True Then

                        Dim IdxIJ As ULong = CULng(tenNDCpageNrCNYcbl * 10000.0 + Me.oDDv.iDDv)

                        oStm.SessionDTB.tenPagesToAlign(Me.iMap0).TryAdd(IdxIJ, 0)
                    End If

                Next
                Me.oDDv.BAR5TEN.tenDICS(Me.iMap0) = tenNDC_DICS_REV
                tenNDC_DICS = tenNDC_DICS_REV
            End If

            tenNDC_PageNrs_toRemove.Sort() 'important: must be in increasing order

            If Me.oDDv.InRAMok = True Then
                ' Positions are taken from the end of the sorted list, highest page first.
                For j = tenNDC_PageNrs_toRemove.Count - 1 To 0 Step -1
                    Dim tenNDC_PageNrCNYcbl As UInt32 = tenNDC_PageNrs_toRemove(j)

                    tenNDC_HBMP.RemoveAt(tenNDC_PageNrCNYcbl)
                    For k As Integer = tenNDC_PageNrCNYcbl To Me.DskPagPos.Count - 2
                        Me.DskPagPos(k) = Me.DskPagPos(k + 1) 'shift down of 1 position
                    Next
                    Me.DskPagPos.Remove(Me.DskPagPos.Count - 1)
                Next
                If Me.DskPagPos.Count = 1 Then Me.DskPagPos.Clear()

            Else 'on disk  tenNDC_PageNrs_toRemove is used to  "shrink" the file(s).

                Dim tenNDC_PageNrs_toRemove_H As New HashSet(Of Integer)
                For j = 0 To tenNDC_PageNrs_toRemove.Count - 1
                    tenNDC_PageNrs_toRemove_H.Add(tenNDC_PageNrs_toRemove(j))
                Next

                ' The disk store is shrunk through ClearPageList, not through tenHBMP_D, so
                ' tenNDC_HBMP is used only in the RAM branch.
                Me.oDDv.BAR5TEN.ClearPageList(Me.iMap0, tenNDC_PageNrs_toRemove_H)
            End If
            If Me.oDDv.ver = 1 Then
                Dim isPopulated = False
                For im As Short = 0 To oStm.oDtb.MAPSnr0
                    If Not IsNothing(Me.oDDv.BAR5TEN.tenDICS(im)) AndAlso Me.oDDv.BAR5TEN.tenDICS(im).Count > 0 Then
                        isPopulated = True
                        Exit For
                    End If
                Next
                If isPopulated = False Then Me.oDDv.tenDimsAlreadyInOrder = False
            End If
        End Sub
        ''' <summary>
        ''' Same as ClearSelectedPeriodsDo_S on tenHBMP_I, but with no variance handling: neither
        ''' the full clear nor the renumbering saves pages for variance names.
        ''' </summary>
        Private Sub ClearSelectedPeriodsDo_I(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal KLM_Downloading As Boolean, ByVal KLM_TimePeriodsToClear As KeyValuePair(Of Short, List(Of Integer)))
            Dim tenNDC_DICS As Dictionary(Of UInt32(), UInt32) = Me.oDDv.BAR5TEN.tenDICS(Me.iMap0)
            Dim tenNDC_HBMP = Me.oDDv.BAR5TEN.tenHBMP_I(Me.iMap0)

            Dim jnr0 As Short = Me.oDDv.Dims.nrd_H - 1S

            Dim tenNDC_PageNrs_toRemove As New List(Of UInt32)

            Dim tenNDC_PKs_toRemove As New HashSet(Of UInt32())

            Dim bPageAlign As Boolean = If(IsNothing(oStm.SessionDTB.tenPagesToAlign), False, If(IsNothing(oStm.SessionDTB.tenPagesToAlign(Me.iMap0)), False, True))

            If KLM_Downloading = True Then
                If Not Me.oDDv.time = KLM_TimePeriodsToClear.Key Then Exit Sub
                Dim tenNDC_TimePeriods_toRemove As New HashSet(Of Integer)(KLM_TimePeriodsToClear.Value)
                For Each tenNDC_PK In tenNDC_DICS.Keys
                    If tenNDC_TimePeriods_toRemove.Contains(tenNDC_PK(0)) Then

                        Dim tenNDCpageNr As UInt32 = tenNDC_DICS(tenNDC_PK)
                        tenNDC_PageNrs_toRemove.Add(tenNDCpageNr)
                        tenNDC_PKs_toRemove.Add(tenNDC_PK)

                    End If
                Next
            Else
                For Each tenNDC_PK In tenNDC_DICS.Keys
                    If Not SelStatusQuery(oStm, Me.oDDv.time, tenNDC_PK(0)) Then Continue For

                    Dim tenNDCpageNr As UInt32 = tenNDC_DICS(tenNDC_PK)
                    tenNDC_PageNrs_toRemove.Add(tenNDCpageNr)
                    tenNDC_PKs_toRemove.Add(tenNDC_PK)

                Next
            End If

            If tenNDC_PageNrs_toRemove.Count = 0 Then Exit Sub

            If tenNDC_PageNrs_toRemove.Count = tenNDC_DICS.Count Then 'tolgo tutto

                If bPageAlign = True Then
                    For Each tenNDC_PK In tenNDC_PKs_toRemove
                        Dim tenNDCpageNr As UInt32 = tenNDC_DICS(tenNDC_PK)

                        ' With alignment tracked, every key of the map is queued before the
                        ' dictionary is emptied.
                        Dim IdxIJ As ULong = CULng(tenNDCpageNr * 10000.0 + Me.oDDv.iDDv)

                        oStm.SessionDTB.tenPagesToAlign(Me.iMap0).TryAdd(IdxIJ, 0)
                    Next
                End If

                tenNDC_DICS.Clear()

            Else 'I have to do "smart destroy"

                Dim tenNDC_DICS_REV As Dictionary(Of UInt32(), UInt32)
                Select Case Me.oDDv.Dims.nrd_J
                    Case 1S
                        tenNDC_DICS_REV = New Dictionary(Of UInt32(), UInt32)(tenNDC_DICS, tmpDICeqJ1)
                    Case 2S
                        tenNDC_DICS_REV = New Dictionary(Of UInt32(), UInt32)(tenNDC_DICS, tmpDICeqJ2)
                    Case 3S
                        tenNDC_DICS_REV = New Dictionary(Of UInt32(), UInt32)(tenNDC_DICS, tmpDICeqJ3)
                    Case 4S
                        tenNDC_DICS_REV = New Dictionary(Of UInt32(), UInt32)(tenNDC_DICS, tmpDICeqJ4)
                End Select

                For Each tenNDC_PK_toRemove In tenNDC_PKs_toRemove
                    Dim tenNDCpageNrCNYcbl As UInt32 = tenNDC_DICS(tenNDC_PK_toRemove)
                    For Each PK In tenNDC_DICS.Keys
                        ' Example: removing page 5 from pages 0 to 5 finds no higher page, so
                        ' nothing is decremented and only the key itself is dropped from the copy.
                        If tenNDC_DICS(PK) > tenNDCpageNrCNYcbl AndAlso tenNDC_DICS_REV.ContainsKey(PK) Then tenNDC_DICS_REV(PK) -= 1UL
                    Next
                    tenNDC_DICS_REV.Remove(tenNDC_PK_toRemove)

                    If bPageAlign = True Then

                        Dim IdxIJ As ULong = CULng(tenNDCpageNrCNYcbl * 10000.0 + Me.oDDv.iDDv)

                        oStm.SessionDTB.tenPagesToAlign(Me.iMap0).TryAdd(IdxIJ, 0)
                    End If

                Next
                Me.oDDv.BAR5TEN.tenDICS(Me.iMap0) = tenNDC_DICS_REV
                tenNDC_DICS = tenNDC_DICS_REV
            End If

            tenNDC_PageNrs_toRemove.Sort() 'important: must be in increasing order

            If Me.oDDv.InRAMok = True Then
                For j = tenNDC_PageNrs_toRemove.Count - 1 To 0 Step -1
                    Dim tenNDC_PageNrCNYcbl As UInt32 = tenNDC_PageNrs_toRemove(j)

                    ' RemoveAt takes the UInt32 page number directly as the index into tenHBMP_I.
                    tenNDC_HBMP.RemoveAt(tenNDC_PageNrCNYcbl)
                    For k As Integer = tenNDC_PageNrCNYcbl To Me.DskPagPos.Count - 2
                        Me.DskPagPos(k) = Me.DskPagPos(k + 1) 'shift down of 1 position
                    Next
                    Me.DskPagPos.Remove(Me.DskPagPos.Count - 1)
                Next
                If Me.DskPagPos.Count = 1 Then Me.DskPagPos.Clear()

            Else 'on disk  tenNDC_PageNrs_toRemove is used to  "shrink" the file(s).

                Dim tenNDC_PageNrs_toRemove_H As New HashSet(Of Integer)
                For j = 0 To tenNDC_PageNrs_toRemove.Count - 1
                    tenNDC_PageNrs_toRemove_H.Add(tenNDC_PageNrs_toRemove(j))
                Next

                Me.oDDv.BAR5TEN.ClearPageList(Me.iMap0, tenNDC_PageNrs_toRemove_H)
            End If
            If Me.oDDv.ver = 1 Then
                Dim isPopulated = False
                ' The scan reads tenDICS after this map's dictionary has been cleared or replaced,
                ' so this map counts as empty when all its keys were removed.
                For im As Short = 0 To oStm.oDtb.MAPSnr0
                    If Not IsNothing(Me.oDDv.BAR5TEN.tenDICS(im)) AndAlso Me.oDDv.BAR5TEN.tenDICS(im).Count > 0 Then
                        isPopulated = True
                        Exit For
                    End If
                Next
                If isPopulated = False Then Me.oDDv.tenDimsAlreadyInOrder = False
            End If
        End Sub
        ''' <summary>
        ''' Same as ClearSelectedPeriodsDo_I, on tenHBMP_T1 and likewise without variance handling.
        ''' </summary>
        Private Sub ClearSelectedPeriodsDo_T1(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal KLM_Downloading As Boolean, ByVal KLM_TimePeriodsToClear As KeyValuePair(Of Short, List(Of Integer)))
            Dim tenNDC_DICS As Dictionary(Of UInt32(), UInt32) = Me.oDDv.BAR5TEN.tenDICS(Me.iMap0)
            Dim tenNDC_HBMP = Me.oDDv.BAR5TEN.tenHBMP_T1(Me.iMap0)

            Dim jnr0 As Short = Me.oDDv.Dims.nrd_H - 1S

            Dim tenNDC_PageNrs_toRemove As New List(Of UInt32)

            Dim tenNDC_PKs_toRemove As New HashSet(Of UInt32())

            Dim bPageAlign As Boolean = If(IsNothing(oStm.SessionDTB.tenPagesToAlign), False, If(IsNothing(oStm.SessionDTB.tenPagesToAlign(Me.iMap0)), False, True))

            If KLM_Downloading = True Then
                If Not Me.oDDv.time = KLM_TimePeriodsToClear.Key Then Exit Sub
                Dim tenNDC_TimePeriods_toRemove As New HashSet(Of Integer)(KLM_TimePeriodsToClear.Value)
                For Each tenNDC_PK In tenNDC_DICS.Keys
                    If tenNDC_TimePeriods_toRemove.Contains(tenNDC_PK(0)) Then

                        Dim tenNDCpageNr As UInt32 = tenNDC_DICS(tenNDC_PK)
                        tenNDC_PageNrs_toRemove.Add(tenNDCpageNr)
                        tenNDC_PKs_toRemove.Add(tenNDC_PK)

                    End If
                Next
            Else
                For Each tenNDC_PK In tenNDC_DICS.Keys
                    ' Keys whose period SelStatusQuery rejects are skipped, leaving their pages
                    ' and numbers untouched unless renumbering lowers them.
                    If Not SelStatusQuery(oStm, Me.oDDv.time, tenNDC_PK(0)) Then Continue For

                    Dim tenNDCpageNr As UInt32 = tenNDC_DICS(tenNDC_PK)
                    tenNDC_PageNrs_toRemove.Add(tenNDCpageNr)
                    tenNDC_PKs_toRemove.Add(tenNDC_PK)

                Next
            End If

            If tenNDC_PageNrs_toRemove.Count = 0 Then Exit Sub

            If tenNDC_PageNrs_toRemove.Count = tenNDC_DICS.Count Then 'tolgo tutto

                If bPageAlign = True Then
                    For Each tenNDC_PK In tenNDC_PKs_toRemove
                        Dim tenNDCpageNr As UInt32 = tenNDC_DICS(tenNDC_PK)

                        Dim IdxIJ As ULong = CULng(tenNDCpageNr * 10000.0 + Me.oDDv.iDDv)

                        oStm.SessionDTB.tenPagesToAlign(Me.iMap0).TryAdd(IdxIJ, 0)
                    Next
                End If

                tenNDC_DICS.Clear()

            Else 'I have to do "smart destroy"

                Dim tenNDC_DICS_REV As Dictionary(Of UInt32(), UInt32)
                ' nrd_J chooses among the four comparers tmpDICeqJ1 to tmpDICeqJ4, so the copy
                ' matches keys the same way as it does for 1 to 4 J dimensions.
                Select Case Me.oDDv.Dims.nrd_J
                    Case 1S
                        tenNDC_DICS_REV = New Dictionary(Of UInt32(), UInt32)(tenNDC_DICS, tmpDICeqJ1)
                    Case 2S
                        tenNDC_DICS_REV = New Dictionary(Of UInt32(), UInt32)(tenNDC_DICS, tmpDICeqJ2)
                    Case 3S
                        tenNDC_DICS_REV = New Dictionary(Of UInt32(), UInt32)(tenNDC_DICS, tmpDICeqJ3)
                    Case 4S
                        tenNDC_DICS_REV = New Dictionary(Of UInt32(), UInt32)(tenNDC_DICS, tmpDICeqJ4)
                End Select

                For Each tenNDC_PK_toRemove In tenNDC_PKs_toRemove
                    Dim tenNDCpageNrCNYcbl As UInt32 = tenNDC_DICS(tenNDC_PK_toRemove)
                    For Each PK In tenNDC_DICS.Keys
                        If tenNDC_DICS(PK) > tenNDCpageNrCNYcbl AndAlso tenNDC_DICS_REV.ContainsKey(PK) Then tenNDC_DICS_REV(PK) -= 1UL
                    Next
                    tenNDC_DICS_REV.Remove(tenNDC_PK_toRemove)

                    If bPageAlign = True Then

                        Dim IdxIJ As ULong = CULng(tenNDCpageNrCNYcbl * 10000.0 + Me.oDDv.iDDv)

                        ' Alignment entries here use the page number from before renumbering, the
                        ' same number the page store is shrunk by below.
                        oStm.SessionDTB.tenPagesToAlign(Me.iMap0).TryAdd(IdxIJ, 0)
                    End If

                Next
                Me.oDDv.BAR5TEN.tenDICS(Me.iMap0) = tenNDC_DICS_REV
                tenNDC_DICS = tenNDC_DICS_REV
            End If

            tenNDC_PageNrs_toRemove.Sort() 'important: must be in increasing order

            If Me.oDDv.InRAMok = True Then
                For j = tenNDC_PageNrs_toRemove.Count - 1 To 0 Step -1
                    Dim tenNDC_PageNrCNYcbl As UInt32 = tenNDC_PageNrs_toRemove(j)

                    ' Because the list is sorted and walked backwards, this index still refers to
                    ' the page originally at that number.
                    tenNDC_HBMP.RemoveAt(tenNDC_PageNrCNYcbl)
                    For k As Integer = tenNDC_PageNrCNYcbl To Me.DskPagPos.Count - 2
                        Me.DskPagPos(k) = Me.DskPagPos(k + 1) 'shift down of 1 position
                    Next
                    Me.DskPagPos.Remove(Me.DskPagPos.Count - 1)
                Next
                If Me.DskPagPos.Count = 1 Then Me.DskPagPos.Clear()

            Else 'on disk  tenNDC_PageNrs_toRemove is used to  "shrink" the file(s).

                Dim tenNDC_PageNrs_toRemove_H As New HashSet(Of Integer)
                For j = 0 To tenNDC_PageNrs_toRemove.Count - 1
                    tenNDC_PageNrs_toRemove_H.Add(tenNDC_PageNrs_toRemove(j))
                Next

                ' The HashSet(Of Integer) receives the UInt32 page numbers converted as they are
                ' copied.
                Me.oDDv.BAR5TEN.ClearPageList(Me.iMap0, tenNDC_PageNrs_toRemove_H)
            End If
            If Me.oDDv.ver = 1 Then
                Dim isPopulated = False
                ' MAPSnr0 is the last map index, so the loop covers maps 0 through MAPSnr0
                ' inclusive and stops at the first map with keys.
                For im As Short = 0 To oStm.oDtb.MAPSnr0
                    If Not IsNothing(Me.oDDv.BAR5TEN.tenDICS(im)) AndAlso Me.oDDv.BAR5TEN.tenDICS(im).Count > 0 Then
                        isPopulated = True
                        Exit For
                    End If
                Next
                If isPopulated = False Then Me.oDDv.tenDimsAlreadyInOrder = False
            End If
        End Sub
    End Class
End Module
