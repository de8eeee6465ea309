' Checks, and on request repairs, the stored links between elements of related entities in a tree,
' and saves an explicit map of such links. BDB_RelationsBottomUp scans each lower entity's
' elements upward against each candidate parent. BDB_RelationsTopDown walks each tree level by
' level from its deepest level and looks for upper-level elements that nothing refers to. With
' Adjust set, both add placeholder elements via BCodMerge, write the new links, then save each
' changed entity, reload its per-offset sidx lists and optionally run implicit relations per tree.
' On the normal path they re-index the scanned entity range and set DtbStr to "KK", or to "KO"
' when an exception is caught. Option Compare Text makes string equality such as the "tempo" check
' case-insensitive.
Option Compare Text

Imports COMMON_TYPES_NET
Imports BoardUtilities
Imports BoardSharedStructures

Partial Public Module BEng_DB

#Region "Database Measure Service (relations)"

    ''' <summary>
    ''' Makes relations list between entities DDe[Less].nam (if .hgv=Entity.Code) and DDr[iR].Less
    ''' </summary>
    ''' <param name="oStm"></param>
    ''' <param name="Adjust">Se vero, sistema le posizioni relative in oDtb.ENT..., da impostare a False se le relazioni sono sistemate.</param>
    ''' <param name="ImplictRelsRequired"></param>
    ''' <param name="DDreset"></param>
    ''' <param name="EntityIdx"></param>
    ''' <returns>Lista degli errori trovati</returns>
    ''' <remarks>Aggiornando oDtb.DDrex, sistema le relazioni implicite.
    ''' DA CHIAMARE prima di mergeLevel (consolidamento).
    ''' </remarks>
    Public Function BDB_RelationsBottomUp(oStm As oStmType, Adjust As Boolean, Optional ImplictRelsRequired As Boolean = False, Optional ByRef DDreset As Boolean = False, Optional EntityIdx As Integer = -1) As List(Of TypedPair(Of Integer, Integer))
      With oStm
        Dim DDmn As Integer
        Dim DDmx As Integer
        Dim DDrm As Integer

        Dim ir As Integer

        Dim offs As Integer
        Dim ix As Integer

        Dim StopNormalProcessing As Boolean
        Dim ix0 As Integer
        Dim Tree As Short

        Dim LocalBDrelErrs As New List(Of TypedPair(Of Integer, Integer))
        Dim RelatedEntities As List(Of Short) = New List(Of Short)
        Dim UpdElements As HashSet(Of Short)
        Dim UpdTree As HashSet(Of Short)

        Dim desc As String
        Dim onlyLesZero As Boolean
        Dim ZeroElm As Boolean
        Dim FirstTime As Boolean

        Dim maxList As HashSet(Of Short)

        Try
          ' Tree stays 0 unless EntityIdx is positive; a tree number of 1 or less returns the
          ' empty list before any index is changed.
          If EntityIdx > 0 Then
            Tree = .oDtb.DDe(.oDtb.EntTbl(EntityIdx)).Tree
            If Tree <= 1 Then
              Return LocalBDrelErrs
            End If
          End If

          ' Only an entity above 10 with a real tree narrows the scan to the entities of that
          ' tree, while candidate parents still span 11..DDeNr; an index from 1 to 10 falls
          ' through to the full ranges below.
          If EntityIdx > 10 AndAlso Tree > 1 Then
            DDmn = 11
            DDmx = .oDtb.DDeNr
            For i1 As Short = 11 To .oDtb.DDeNr
              If .oDtb.DDe(i1).Tree = Tree Then RelatedEntities.Add(i1)
            Next
          Else
            ' In "tempo" mode only entities 1..10 are scanned, and any request to adjust returns
            ' an empty list at once.
            If .dummyStr = "tempo" Then
              If Adjust Then
                Return LocalBDrelErrs
              End If
              DDmn = 1
              DDmx = 10
            Else
              DDmn = 11
              DDmx = .oDtb.DDeNr
            End If
            For i1 As Short = DDmn To DDmx
              RelatedEntities.Add(i1)
            Next

          End If

          ' Entities are ordered with the ENTindexNew comparer and switched to the idx index
          ' before the seeks below; the range is re-indexed at the end.
          RelatedEntities.Sort(AddressOf .ENTindexNew)

          For Each e0 As Short In RelatedEntities
            .SessionDTB.oEnt(e0).Index = TYPES_DB.ENTindexEnum.idx
          Next

          UpdElements = New HashSet(Of Short)
          UpdTree = New HashSet(Of Short)
          maxList = New HashSet(Of Short)

          For Each pl As Short In RelatedEntities
            ir = pl

            ' Every entity in range is tried as parent, so without Adjust links to a parent or a
            ' grandparent are both checked.
            For eDep As Short = DDmn To DDmx  'padre o nonno

              ' The first DDr row whose less name is pl's nam and whose idxm is eDep's idx is
              ' used; the Exit For below stops the search after it.
              For DDrm = 1 To .oDtb.DDrNr
                If .oDtb.DDr(DDrm).less <> .oDtb.DDe(pl).nam Then Continue For
                If .oDtb.DDr(DDrm).idxm <> .oDtb.DDe(eDep).idx Then Continue For

                If Adjust Then
                  ' With Adjust, only a parent exactly one vertical position above the child is
                  ' repaired; other rows share this test, so deeper ancestors are skipped.
                  If .oDtb.DDe(eDep).vpos <> .oDtb.DDe(pl).vpos + 1 Then Continue For
                End If

                StopNormalProcessing = False
                ix0 = eDep

                ' If either entity has no elements the scan is skipped and the relation is
                ' reported as an error.
                If .oDtb.DDe(ir).ItemNr > 0 And .oDtb.DDe(ix0).ItemNr > 0 Then
                  offs = .oDtb.DDr(DDrm).offs
                  .oDtb.ENT(ir).MoveFirst(oStm)
                  StopNormalProcessing = True
                  ' Each element of ir is visited; its link at offs is broken when the read gives
                  ' Nothing or the value is not found in ix0 by BIdxSeek.
                  While .SessionDTB.oEnt(ir).Sidx <> 0

                    If .oDtb.ENT(ir).B_RelMoreGet(oStm, offs) = Nothing Then
                      StopNormalProcessing = False
                    Else
                      ix = .oDtb.ENT(ir).B_RelMoreGet(oStm, offs)
                      .oDtb.ENT(ix0).BIdxSeek(oStm, ix)
                      If .SessionDTB.oEnt(ix0).NoMatch Then
                        StopNormalProcessing = False
                      End If
                    End If

                    If Not StopNormalProcessing Then
                      ' Without Adjust, the first broken element ends the scan. With Adjust,
                      ' StopNormalProcessing is not set back to True, so the relation is also
                      ' reported after it has been repaired.
                      If Not Adjust Then
                        Exit While
                      End If

                      desc = String.Empty
                      onlyLesZero = False
                      ' A parent with a description width (wde > 0) gives the placeholder the
                      ' description "Not Available"; its code is "_".
                      If .oDtb.DDe(ix0).wde > 0 Then
                        desc = "Not Available"
                      End If
                      ZeroElm = False
                      ' After the merge, the parent's current Sidx is written into the child's
                      ' slot at offs, so each broken child element in this scan points to that
                      ' element.
                      .oDtb.ENT(ix0).BCodMerge(oStm, "_", True, FirstTime, desc, False, True, True, onlyLesZero, ZeroElm, False, False, False, 0)
                      ix = .SessionDTB.oEnt(ix0).Sidx
                      .oDtb.ENT(ir).B_RelMoreSet(oStm, offs, ix)
                      UpdElements.Add(ir)
                      UpdElements.Add(ix0)
                      ' ZeroElm returned by BCodMerge marks the child for ResetCodeDescWidth after
                      ' saving.
                      If ZeroElm Then
                        maxList.Add(ir)
                      End If
                      UpdTree.Add(.oDtb.DDe(ir).Tree)

                    End If
                    .oDtb.ENT(ir).MoveNext(oStm)

                    ' A Sidx of 0 after MoveNext means the entity has been passed through, which
                    ' ends the scan.
                    If .SessionDTB.oEnt(ir).Sidx = 0 Then Exit While


                  End While
                Else
                  StopNormalProcessing = False
                End If

                If Not StopNormalProcessing Then
                  ' Each failing relation is reported once, as its (idxl, idxm) pair from DDr.
                  LocalBDrelErrs.Add(New TypedPair(Of Integer, Integer)(.oDtb.DDr(DDrm).idxl, .oDtb.DDr(DDrm).idxm))
                End If
                Exit For
              Next
            Next
          Next
          ' Each changed child or parent is saved, its maximum recomputed and its sidx lists
          ' rebuilt; DDreset is set True only here.
          If Adjust Then
            For Each ir In UpdElements
              DDreset = True 'in database force a message conferm

              .oDtb.ENT(ir).ENT5saveBook(oStm, True)

              SetDDeXmax(oStm, ir, False)

              If maxList.Contains(ir) Then
                .oDtb.ENT(ir).ResetCodeDescWidth(.oDtb, False)
              End If

              Dim result As New List(Of THREADS.EMLXthreadClass)

              ' One worker per offset key p runs from 0 to RelOffsMax - 4, each with its own
              ' AutoResetEvent on the thread pool; for example RelOffsMax 6 gives keys 0, 1 and 2.
              ' BDB_RelSav stores relation offset offs under key offs - 4.
              If .oDtb.ENT(ir).GetItemNr > 0 And .oDtb.DDe(ir).RelOffsMax > 0 Then  'But if they are also empty, .Etm3T_RelationMore(1, offs) = 0.
                .oDtb.ENT(ir).ClearEntsMoreSidxList()
                Dim listOfAutoResets As New List(Of Threading.AutoResetEvent)
                For p As Short = 0 To .oDtb.DDe(ir).RelOffsMax - 4
                  Dim t1 As New THREADS.EMLXthreadClass(.oDtb.ENT(ir), p, .SessionDTB.TMPloaded)
                  result.Add(t1)
                  Dim resetEvent1 As New Threading.AutoResetEvent(False)
                  listOfAutoResets.Add(resetEvent1)
                  Call Threading.ThreadPool.QueueUserWorkItem(AddressOf t1.LoadEntsMoreSidx, resetEvent1)
                  ' Without MultiCore each worker is waited for and its event dropped before the
                  ' next is queued, so they run one at a time; with MultiCore WAIT_JOIN_HERE waits
                  ' for all events left in the list.
                  If Not ServerSettings.Default.MultiCore Then 'Se MultiCore è False:
                    resetEvent1.WaitOne()
                    resetEvent1.Dispose()
                    listOfAutoResets.Remove(resetEvent1)
                    resetEvent1 = Nothing
                  End If
                Next
                WAIT_JOIN_HERE(listOfAutoResets)  '<---the only difference with the sequential version.
                ' Results are read only after the join, so every worker has set ret before its
                ' offs0 entry is added to the list cleared above.
                For Each t1 As THREADS.EMLXthreadClass In result
                  .oDtb.ENT(ir).EntsMoreSidxList.Add(t1.offs0, t1.ret)
                Next
              End If
            Next
            ' Implicit relations run once for each tree that had a repaired element.
            If ImplictRelsRequired Then
              For Each ixTree As Short In UpdTree
                RELNor_EseguiImplicit(oStm, ixTree)
              Next
            End If
          End If

          ' The whole DDmn..DDmx range is re-indexed, even when only one tree was scanned.
          For ir = DDmn To DDmx
            BEng_DD.ENTindex(oStm, ir)
          Next

          BDB_RelationsBottomUp = LocalBDrelErrs
          DtbStr = "KK"
        Catch ex As Exception
          ' On an exception the function returns Nothing, since its result was never assigned, and
          ' DtbStr becomes "KO".
          Err.Clear()
          DtbStr = "KO"
        End Try

      End With   'oStm
    End Function

    ''' <summary>
    ''' Makes relations list between entities DDe[More].nam (if .hgv=Entity.Code) and DDr[iR].More
    ''' </summary>
    ''' <param name="oStm"></param>
    ''' <param name="Adjust">Se vero, sistema le posizioni relative in oDtb.ENT..., da impostare a False se le relazioni sono sistemate.</param>
    ''' <param name="ImplictRelsRequired"></param>
    ''' <param name="DDreset"></param>
    ''' <param name="EntityIdx"></param>
    ''' <returns>Lista degli errori trovati</returns>
    ''' <remarks>Aggiornando oDtb.DDrex, sistema le relazioni implicite.
    ''' DA CHIAMARE prima di mergeLevel (consolidamento).
    ''' </remarks>
    Public Function BDB_RelationsTopDown(oStm As oStmType, Adjust As Boolean, Optional ImplictRelsRequired As Boolean = False, Optional ByRef DDreset As Boolean = False, Optional EntityIdx As Integer = -1) As List(Of TypedPair(Of Integer, Integer))

      With oStm
        Dim pr As Integer

        Dim j As Integer
        Dim i As Integer
        Dim ir As Short
        Dim Lsx As Short
        Dim Msx As Short

        Dim ix As Integer
        Dim StopAll As Boolean

        Dim ixt As Integer
        Dim ix0 As Integer

        Dim LocalBDrelErrs As New List(Of TypedPair(Of Integer, Integer))

        Dim AdjustedTrees As HashSet(Of Short)
        Dim AdjustedElements As HashSet(Of Short)
        Dim str1 As String
        Dim descStr As String
        Dim onlyLesZero As Boolean
        Dim ZeroElm As Boolean
        Dim FirstTime As Boolean
        Dim RelatedTrees As List(Of Short) = New List(Of Short)
        Dim Tree As Short
        Dim maxList As HashSet(Of Short)

        ' Unlike the bottom-up scan, DDreset is cleared here, so it reports only changes made by
        ' this call.
        DDreset = False
        Try
          If EntityIdx > 0 Then
            Tree = .oDtb.DDe(.oDtb.EntTbl(EntityIdx)).Tree
            If Tree <= 1 Then
              Return LocalBDrelErrs
            End If
          End If

          ' The trees to scan: only the given entity's tree; in "tempo" mode every tree of
          ' entities 1..10, including trees 0 and 1; otherwise each distinct tree above 1 among
          ' 11..DDeNr.
          If EntityIdx > 10 AndAlso Tree > 1 Then
            Lsx = 11
            Msx = .oDtb.DDeNr
            RelatedTrees.Add(Tree)
          Else
            If .dummyStr = "tempo" Then
              If Adjust Then
                Return LocalBDrelErrs
              End If
              Lsx = 1
              Msx = 10
              For i1 As Short = Lsx To Msx
                If Not RelatedTrees.Contains(.oDtb.DDe(i1).Tree) Then
                  RelatedTrees.Add(.oDtb.DDe(i1).Tree)
                End If
              Next
            Else
              Lsx = 11
              Msx = .oDtb.DDeNr
              For i1 As Short = Lsx To Msx
                If .oDtb.DDe(i1).Tree > 1 AndAlso Not RelatedTrees.Contains(.oDtb.DDe(i1).Tree) Then
                  RelatedTrees.Add(.oDtb.DDe(i1).Tree)
                End If
              Next
            End If

          End If

          AdjustedElements = New HashSet(Of Short)
          AdjustedTrees = New HashSet(Of Short)
          maxList = New HashSet(Of Short)

          For Each Tree In RelatedTrees

            ' EntsPosOrd holds the non-empty entities of the tree from the deepest level up; for 3
            ' levels, those at vpos 3 come first, then vpos 2, then vpos 1, each level in entity
            ' order.
            Dim EndLevel As Short = oStm.oDtb.Tree(Tree).levels
            Dim EntsPosOrd As List(Of Short) = New List(Of Short)
            For LevPos As Short = EndLevel To 1 Step -1
              For Ent As Short = Lsx To Msx
                If oStm.oDtb.DDe(Ent).Tree = Tree AndAlso oStm.oDtb.DDe(Ent).vpos = LevPos AndAlso oStm.oDtb.DDe(Ent).ItemNr > 0 Then
                  EntsPosOrd.Add(Ent)
                End If
              Next
            Next

            ' Passes repeat while the previous pass adjusted something; without Adjust, Adjusted2
            ' stays False and one pass is made. EntsPosOrd is not rebuilt, so an entity empty at
            ' the start is never checked.
            Dim Adjusted2 As Boolean = True

            While Adjusted2
              Adjusted2 = False

              For LevPos As Short = EndLevel To 2 Step -1
                For i = 0 To EntsPosOrd.Count - 1
                  ix0 = EntsPosOrd(i)
                  ' ix0 is an entity at level LevPos; because the list runs from deep to shallow,
                  ' its candidates ixt at level LevPos - 1 come later in the list.
                  If oStm.oDtb.DDe(ix0).vpos <> LevPos Then Continue For
                  For j = i + 1 To EntsPosOrd.Count - 1
                    ixt = EntsPosOrd(j)
                    If oStm.oDtb.DDe(ixt).vpos = LevPos - 1 Then
                      For ir = 1 To oStm.oDtb.DDrNr
                        ' The relation row must have the upper entity ixt as idxl and ix0 as idxm;
                        ' only the first such row is handled.
                        If oStm.oDtb.DDr(ir).idxl = oStm.oDtb.DDe(ixt).idx And oStm.oDtb.DDr(ir).idxm = oStm.oDtb.DDe(ix0).idx Then
                          pr = oStm.oDtb.DDr(ir).offs
                          StopAll = True

                          oStm.oDtb.ENT(ix0).MoveFirst(oStm)
                          While oStm.SessionDTB.oEnt(ix0).Sidx <> 0

                            ' An element of ix0 is orphaned when no element of ixt holds its Sidx
                            ' at offset pr.
                            If Not oStm.oDtb.ENT(ixt).GetListRelatedAny(oStm, pr, oStm.SessionDTB.oEnt(ix0).Sidx) Then
                              StopAll = False

                              If Not Adjust Then Exit While

                              ' The placeholder code is "»" plus the orphan's code. A description
                              ' "Abc" becomes "» Abc", one already starting with "»" such as
                              ' "»Abc" becomes "»»Abc", and with no description width it stays
                              ' empty.
                              str1 = "»" + oStm.oDtb.ENT(ix0).B_CodeGet(oStm)
                              descStr = String.Empty
                              If oStm.oDtb.DDe(ix0).wde > 0 Then
                                descStr = oStm.oDtb.ENT(ix0).B_DescGet(oStm, True)
                                If IsNothing(descStr) Then
                                  descStr = String.Empty
                                End If

                                If descStr.StartsWith("»") Then
                                  descStr = "»" + descStr
                                Else
                                  descStr = "» " + descStr
                                End If
                              End If
                              onlyLesZero = False
                              ZeroElm = False
                              ' BCodMerge adds the placeholder to ixt. Its link at pr then points
                              ' to the orphan, and the cached sidx entry for key pr - 4 is dropped
                              ' until the rebuild below.
                              oStm.oDtb.ENT(ixt).BCodMerge(oStm, str1, True, onlyLesZero, descStr, False, True, True, FirstTime, ZeroElm, False, False, False, 0)

                              oStm.oDtb.ENT(ixt).B_RelMoreSet(oStm, pr, oStm.SessionDTB.oEnt(ix0).Sidx)

                              oStm.oDtb.ENT(ixt).EntsMoreSidxList.Remove(pr - 4)
                              Adjusted2 = True

                              AdjustedElements.Add(ixt)

                              If ZeroElm Then
                                maxList.Add(ixt)
                              End If
                              AdjustedTrees.Add(Tree)


                            End If
                            oStm.oDtb.ENT(ix0).MoveNext(oStm)

                            If oStm.SessionDTB.oEnt(ix0).Sidx = 0 Then Exit While

                          End While
                          ' The pair is reported once per relation row, even when every orphan has
                          ' been repaired.
                          If Not StopAll Then
                            LocalBDrelErrs.Add(New TypedPair(Of Integer, Integer)(oStm.oDtb.DDr(ir).idxl, oStm.oDtb.DDr(ir).idxm))
                          End If

                          Exit For
                        End If
                      Next
                    End If
                  Next
                Next
              Next
            End While
          Next

          ' Saving, width reset and the threaded rebuild of sidx lists follow the same rules as in
          ' the bottom-up scan, applied to the upper entities that received placeholders.
          If Adjust Then
            For Each iX In AdjustedElements
              DDreset = True 'in database force a message conferm

              .oDtb.ENT(iX).ENT5saveBook(oStm, True)

              SetDDeXmax(oStm, iX, False)

              If maxList.Contains(iX) Then
                .oDtb.ENT(iX).ResetCodeDescWidth(.oDtb, False)
              End If
              Dim result As New List(Of THREADS.EMLXthreadClass)

              If .oDtb.ENT(iX).GetItemNr > 0 And .oDtb.DDe(iX).RelOffsMax > 0 Then  'But if they are also empty, .Etm3T_RelationMore(1, offs) = 0.
                .oDtb.ENT(iX).ClearEntsMoreSidxList()
                Dim listOfAutoResets As New List(Of Threading.AutoResetEvent)
                For p As Short = 0 To .oDtb.DDe(iX).RelOffsMax - 4
                  Dim t1 As New THREADS.EMLXthreadClass(.oDtb.ENT(iX), p, .SessionDTB.TMPloaded)
                  result.Add(t1)
                  Dim resetEvent1 As New Threading.AutoResetEvent(False)
                  listOfAutoResets.Add(resetEvent1)
                  Call Threading.ThreadPool.QueueUserWorkItem(AddressOf t1.LoadEntsMoreSidx, resetEvent1)
                  If Not ServerSettings.Default.MultiCore Then 'Se MultiCore è False:
                    resetEvent1.WaitOne()
                    resetEvent1.Dispose()
                    listOfAutoResets.Remove(resetEvent1)
                    resetEvent1 = Nothing
                  End If
                Next
                WAIT_JOIN_HERE(listOfAutoResets)  '<---the only difference with the sequential version.
                For Each t1 As THREADS.EMLXthreadClass In result
                  .oDtb.ENT(iX).EntsMoreSidxList.Add(t1.offs0, t1.ret)
                Next
              End If
            Next
            If ImplictRelsRequired Then
              For Each ixTree As Short In AdjustedTrees
                RELNor_EseguiImplicit(oStm, ixTree)
              Next
            End If
          End If

          ' Re-indexing covers Lsx..Msx, whichever trees were scanned.
          For ir = Lsx To Msx
            BEng_DD.ENTindex(oStm, ir)
          Next

          BDB_RelationsTopDown = LocalBDrelErrs
          DtbStr = "KK"
        Catch ex As Exception
          Err.Clear()
          DtbStr = "KO"
        End Try

      End With   'oStm

    End Function

    ''' <summary>
    ''' Writes the mapped related index into each listed element of the less entity, at the offset
    ''' of the first DDr row joining LessEntityIdx to MoreEntityIdx. It returns True on success. It
    ''' returns False through Nothing when either index is 0 or no row matches, and also False after
    ''' an error.
    ''' </summary>
    Public Function BDB_RelSav(oStm As oStmType, LessEntityIdx As Integer, MoreEntityIdx As Integer, RelatedElements As GenericSerializableHashtable(Of Integer, Integer)) As Boolean

      With oStm
        Dim p1 As Integer

        Dim ix As Integer
        Dim LR As Integer

        Dim RelatedEntID As Short
        Dim RelOffset As Short
        Dim LessEntity As Short
        Dim MoreEntity As Short

        Dim RecordModified As Boolean = False

        On Error GoTo ErrExit

        For RelatedEntID = 1 To .oDtb.DDrNr
          If .oDtb.DDr(RelatedEntID).idxl = LessEntityIdx And .oDtb.DDr(RelatedEntID).idxm = MoreEntityIdx Then
            LR = RelatedEntID
            Exit For
          End If
        Next
        ' LR stays 0 when no DDr row matches. This early exit leaves DtbStr at "KK" and does not
        ' re-index.
        If LessEntityIdx = 0 Or MoreEntityIdx = 0 Or LR = 0 Then
          DtbStr = "KK"
          Return Nothing
        End If
        ' DDr rows use the raw indexes, while DDe, ENT and session entities are reached through
        ' EntTbl.
        LessEntity = .oDtb.EntTbl(LessEntityIdx)
        MoreEntity = .oDtb.EntTbl(MoreEntityIdx)
        RelOffset = .oDtb.DDr(LR).offs

        .SessionDTB.oEnt(LessEntity).Index = TYPES_DB.ENTindexEnum.idx

        ' Keys not found in the less entity are skipped. RecordModified is set only when a stored
        ' value differs, so an unchanged map causes no save and no log entry.
        For Each ElementEntIdx As Integer In RelatedElements.Keys
          ix = RelatedElements(ElementEntIdx)
          .oDtb.ENT(LessEntity).BIdxSeek(oStm, ElementEntIdx)
          If Not .SessionDTB.oEnt(LessEntity).NoMatch Then
            If .oDtb.ENT(LessEntity).B_RelMoreGet(oStm, RelOffset) <> ix Then
              .oDtb.ENT(LessEntity).B_RelMoreSet(oStm, RelOffset, ix)
              RecordModified = True
            End If
          End If
        Next

        If RecordModified Then
          .oDtb.ENT(LessEntity).ENT5saveBook(oStm, False)

          ' In memory mode only the changed offset's sidx entry is reloaded, on this thread and
          ' under SLK_TMP; for offset 7 the key is 3, the same key the rebuild loops use.
          If ServerSettings.Default.InMemory Then
            SyncLock .oDtb.ENT(LessEntity).SLK_TMP
              Dim EiOffs As Short = RelOffset - 4
              Dim oTH = New THREADS.EMLXthreadClass(.oDtb.ENT(LessEntity), EiOffs, .SessionDTB.TMPloaded)
              .oDtb.ENT(LessEntity).EntsMoreSidxList(EiOffs) = oTH.LoadEntsMoreSidx(Nothing)
            End SyncLock
          End If

          ' An "RM" log entry names both entities by their trimmed est values.
          Call DtbLogSet(oStm, "RM", "Relation Modified", False, Trim(.oDtb.DDe(LessEntity).est) & " / " & Trim(.oDtb.DDe(MoreEntity).est), "", 0, 0, 0, 0, "", "")
        End If

        DtbStr = "KK"

        ' Entities 11..DDeNr are re-indexed on success and again in the error path.
        For p1 = 11 To .oDtb.DDeNr
          ENTindex(oStm, p1)
        Next

        BDB_RelSav = True
      End With
      Exit Function

ErrExit:
      ' Resume Next lets the error path re-index every entity even if one call fails; the function
      ' returns False and DtbStr becomes "KO".
      On Error Resume Next

      Err.Clear()

      For p1 As Integer = 11 To oStm.oDtb.DDeNr
        ENTindex(oStm, p1)
      Next

      DtbStr = "KO"
      Exit Function

    End Function
#End Region

End Module
