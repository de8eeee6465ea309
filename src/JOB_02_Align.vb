' Reads the cells of a sparse source data set stored in sharded pages, maps each cell's
' coordinates onto a target data set's dimensions, and adds its value into the target's page
' buffers. AlignDoTENiMap handles one source shard: it walks every record key, checks it with
' InstatHAlign, decodes each chapter's packed values and turns each selected field into a target
' coordinate vector. AlignDoTENiMapDo then repeats the write once for every combination of Propag
' index lists. AlignDoTENiMapDoDo finds the target shard and slot, locks that shard, and adds the
' value into a per-page Double array. The three methods share class-level state: mapping tables,
' dimension counts, the source and target data sets, and the BAR5TEN buffers.
Imports BoardSharedStructures
Imports KpiMatrixOperator
Partial Public Module JOB_02
Partial Class JLayClass


     'Delta (shift) 
     'Warning: TimeLagUse=True is effective only when the Timelag Tgt DV is filled at the end in time dimension + its related Big DV <> Tgt
     ' it is run after all the Tgt DV in Session are filled
     Private Sub AlignDoTENiMap(ByVal iMap0 As Short, ByVal pVidx() As Integer, ByVal TimeLagUse As Boolean, ByVal Propag As List(Of PropagType), ByVal Delta As Int32, ByVal CalcNeeded As Boolean, ByVal PropagByRelPosIT As Short)
          ' Walks every record key of source shard iMap0, with an optional per-record time lag,
          ' and decodes the chapters of the matching page. For each selected field it resolves the
          ' target index of every dimension. It then calls AlignDoTENiMapDo once, or once per
          ' related member when GetListRelated returned a list. The three page-type branches below
          ' differ only in how the page is fetched and how the value is read.
          Dim iRel As Int32 = 0
          ' Slots 1 to nrdTgt hold the target index resolved for each target dimension. A slot
          ' that the current field does not write keeps the value it was given earlier.
          Dim vVidxTgt(oDDvTgt.Dims.nrd) As Int32, Count As Int32
          Dim TgtInBigValD As Double

          ' Used only to turn Count into a progress percentage. The loop body never runs for an
          ' empty shard, so this is never a divisor of zero.
          Dim nrTenRecs As Int32 = oDDvBig.BAR5TEN.tenDICS(iMap0).Count

          Dim pText As String
          ' The progress caption differs by mode, followed by the target data set's name and
          ' version.
          If CalcNeeded Then
               pText = Means("Computing")
          Else
               pText = Means("Aligning")
          End If
          pText = pText & " <" & Trim(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).est) & " - " & Means("Version") & " " & oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).ver & ">"

          ' The full coordinate vector handed to the writer: either resolved indexes (real
          ' dimensions) or fixed indexes taken from pVidx (abstract dimensions).
          Dim vVidxBig(0 To oDDvTgt.Dims.nrd) As Int32

          ' bAux and relPos receive the list of related members. The propagation loop reads bAux
          ' from 1 to relPos, and relPos = 0 means a single write with no propagation. Both are
          ' declared once for the whole method, so they hold whatever the last call that set them
          ' left.
          Dim bAux() As Int32 = Nothing, relPos As Integer
          For Each RecKey As UInt32() In oDDvBig.BAR5TEN.tenDICS(iMap0).Keys
               ' With TimeLagUse, the first element of the record key is a time index, and the
               ' shift comes from the TimeLag table instead of the Delta argument.
               If TimeLagUse Then
                    Dim TimeKey As Int32 = CInt(RecKey(0))
                    ' Time positions without a TimeLag entry are skipped entirely and are not
                    ' counted toward progress.
                    If Not TimeLag.ContainsKey(TimeKey) Then Continue For
                    ' Delta is passed ByVal, so replacing it here affects only this record and
                    ' later ones, not the caller.
                    Delta = TimeLag(TimeKey)
                    ' A zero lag is skipped, as is a shifted time position that is not selected in
                    ' the target's time dimension. Example: with TimeKey 5 and a lag of 2, the
                    ' record is processed only if entry 7 of the target time selection is
                    ' non-zero.
                    If Delta = 0 OrElse DDeSelA(oDDvTgt.time)(TimeKey + Delta) = 0 Then Continue For
               End If
               ' ----------------------------------------------
               ' ALIGN Values which are on Time-Key position 
               ' along all other dimensions which are Key
               ' ----------------------------------------------
               Count += 1
               ' Only shard 0 reports progress, so parallel shards do not all update it. Count Mod
               ' BUF_LEN = 1 fires on records 1, BUF_LEN+1, 2*BUF_LEN+1, and so on. Because
               ' skipped time keys are not counted, the percentage can stay below 100.
               If iMap0 = 0 Then
                    If Count Mod BUF_LEN = 1 Then
                         ProgressDataRead(oStm, CType(Count / nrTenRecs * 100, Byte), pText)
                    End If
               End If

               ' Only records for which InstatHAlign returns True are decoded. The record key, the
               ' shift and the output buffers are all passed to it.
               If InstatHAlign(oDDvBig.Dims, RecKey, Delta, vVidxTgt, bAux, relPos) Then
                    Dim PageKey As UInt32 = oDDvBig.BAR5TEN.tenDICS(iMap0)(RecKey)
                    ' The storage type decides which page accessor is used. The MANY_STS branch
                    ' converts its values to Double, and MANY_DVT2 and MANY_DVT4/MANY_JOB read
                    ' from separate accessors.
                    Select Case oDDvBig.typ
                         Case DIMtype.MANY_DVT2
                              Dim aX As BAR5TENpageTypeS = oDDvBig.BAR5TEN.PageGet_S(iMap0, PageKey, VarianceModeEnum.NONE)
                              ' Each page holds chapters keyed by chapter number. A chapter is
                              ' processed only when the mapping list for this shard and chapter
                              ' has InStatus set.
                              For Each iCH As Int32 In aX.cptr.Keys
                                   If JarrModListBigTEN(iMap0)(iCH).InStatus Then
                                        ' -------------------------------------------
                                        ' Loop among Bit ON into Target Sparse Field
                                        ' -------------------------------------------
                                        iRel = -1
                                        Dim aXch As BAR5TENchapterTypeS = aX.cptr(iCH)
                                        For iFld As Int32 = 0 To oDDvBig.h_FLD_UB
                                             If aXch.bits(iFld) Then
                                                  ' The counter advances for every set bit, even when
                                                  ' SelJ rejects the field. Without this, later fields
                                                  ' would read the wrong packed value.
                                                  iRel += 1
                                                  ' --------------------------------------------------
                                                  ' Read Val from Memory
                                                  ' --------------------------------------------------
                                                  If JarrModListBigTEN(iMap0)(iCH).SelJ(iFld) = 1 Then
                                                       TgtInBigValD = aXch.vals(iRel)
                                                       ' Positions after the first nrhBig are the per-field
                                                       ' dimensions. BigX is indexed from zero, so position
                                                       ' nrhBig+1 reads row 0 of the field's column.
                                                       For TgtInBigPos As Short = nrhBig + 1 To nrdBig
                                                            ' -------------------------------------------------------------
                                                            ' Collect target position in SORCE Disk List for Every Target 
                                                            ' -------------------------------------------------------------
                                                            Dim BigIdxVoid As Int32 = JarrModListBigTEN(iMap0)(iCH).BigX(TgtInBigPos - nrhBig - 1, iFld)
                                                            For jdim As Short = 1 To nrdTgt
                                                                 ' A positive TgtToBigPos equal to this position maps
                                                                 ' the target dimension directly. An offset of -1
                                                                 ' copies the source index. An offset of 0 or more
                                                                 ' replaces it with the related index found through
                                                                 ' the source entity's relation at that offset.
                                                                 If TgtToBigPos(jdim) = TgtInBigPos Then
                                                                      If TgtToBigOff(jdim) = -1 Then
                                                                           vVidxTgt(jdim) = BigIdxVoid
                                                                      ElseIf TgtToBigOff(jdim) >= 0 Then
                                                                           vVidxTgt(jdim) = oDtb.ENT(DDeBig(TgtInBigPos)).XCDR.XRELS_Get(BigIdxVoid, TgtToBigOff(jdim))
                                                                      End If
                                                                 Else
                                                                      ' A negated position marks a target dimension that
                                                                      ' is filled from a list of related members instead
                                                                      ' of a single index. The list goes into bAux and
                                                                      ' relPos, with the relation offset shifted by 4 for
                                                                      ' GetListRelated.
                                                                      If -TgtToBigPos(jdim) = TgtInBigPos AndAlso TgtToBigOff(jdim) >= 0 Then oDtb.ENT(DDeTgt(jdim)).GetListRelated(oStm, CShort(TgtToBigOff(jdim) + 4), BigIdxVoid, bAux, relPos)
                                                                 End If
                                                            Next
                                                       Next


                                                       ' A positive pVidx marks a real dimension, which
                                                       ' takes the resolved index. Zero or negative is
                                                       ' abstract, and the fixed index is its negation.
                                                       ' Example: pVidx(jdim) = -3 writes index 3.
                                                       For jdim As Short = 1 To nrdTgt
                                                            ' --------------------------------------------------
                                                            ' Case Time-Key: Get Source Idx declared in Mapping for each TIME in Target
                                                            '      Real:     Store the idx found as it is in REAL fields
                                                            '      Abstract: Store the idx found in PREVIOUS REAL time field
                                                            ' --------------------------------------------------
                                                            If pVidx(jdim) > 0 Then
                                                                 ' REAL DATA
                                                                 vVidxBig(jdim) = vVidxTgt(jdim)
                                                            Else
                                                                 ' ABSTRACT: Write in tge Sparse Field corresponding to
                                                                 vVidxBig(jdim) = -pVidx(jdim)
                                                            End If
                                                       Next

                                                       ' With no related list, the value is written once.
                                                       ' Otherwise the same value is written once per
                                                       ' related member, each one placed in slot
                                                       ' PropagByRelPosIT.
                                                       If relPos = 0 Then
                                                            AlignDoTENiMapDo(iMap0, Propag, vVidxBig, TgtInBigValD, False, False)
                                                       Else
                                                            ' Propagation to all SubItems for a given ParentItem
                                                            For PropagByRelPos As Int32 = 1 To relPos
                                                                 ' Real Target Idx is relPos-loop
                                                                 vVidxBig(PropagByRelPosIT) = bAux(PropagByRelPos)
                                                                 AlignDoTENiMapDo(iMap0, Propag, vVidxBig, TgtInBigValD, False, False)
                                                            Next
                                                       End If
                                                  End If
                                             End If
                                        Next
                                   End If
                              Next

                         ' Same decoding as the branch above, using the page type returned by
                         ' PageGet_D.
                         Case DIMtype.MANY_DVT4, DIMtype.MANY_JOB
                              Dim aX As BAR5TENpageTypeD = oDDvBig.BAR5TEN.PageGet_D(iMap0, PageKey, VarianceModeEnum.NONE)
                              For Each iCH As Int32 In aX.cptr.Keys
                                   If JarrModListBigTEN(iMap0)(iCH).InStatus Then
                                        ' -------------------------------------------
                                        ' Loop among Bit ON into Target Sparse Field
                                        ' -------------------------------------------
                                        iRel = -1
                                        Dim aXch As BAR5TENchapterTypeD = aX.cptr(iCH)
                                        For iFld As Int32 = 0 To oDDvBig.h_FLD_UB
                                             If aXch.bits(iFld) Then
                                                  iRel += 1
                                                  ' --------------------------------------------------
                                                  ' Read Val from Memory
                                                  ' --------------------------------------------------
                                                  If JarrModListBigTEN(iMap0)(iCH).SelJ(iFld) = 1 Then
                                                       TgtInBigValD = aXch.vals(iRel)
                                                       For TgtInBigPos As Short = nrhBig + 1 To nrdBig
                                                            ' --------------------------------------------------------------
                                                            ' Collect target position in SORCE Disk List for Every Target 
                                                            ' --------------------------------------------------------------
                                                            Dim BigIdxVoid As Int32 = JarrModListBigTEN(iMap0)(iCH).BigX(TgtInBigPos - nrhBig - 1, iFld)
                                                            For jdim As Short = 1 To nrdTgt
                                                                 If TgtToBigPos(jdim) = TgtInBigPos Then
                                                                      If TgtToBigOff(jdim) = -1 Then
                                                                           vVidxTgt(jdim) = BigIdxVoid
                                                                      ElseIf TgtToBigOff(jdim) >= 0 Then
                                                                           vVidxTgt(jdim) = oDtb.ENT(DDeBig(TgtInBigPos)).XCDR.XRELS_Get(BigIdxVoid, TgtToBigOff(jdim))
                                                                      End If
                                                                 Else
                                                                      If -TgtToBigPos(jdim) = TgtInBigPos AndAlso TgtToBigOff(jdim) >= 0 Then oDtb.ENT(DDeTgt(jdim)).GetListRelated(oStm, CShort(TgtToBigOff(jdim) + 4), BigIdxVoid, bAux, relPos)
                                                                 End If
                                                            Next
                                                       Next

                                                       For jdim As Short = 1 To nrdTgt
                                                            ' --------------------------------------------------
                                                            ' Case Time-Key: Get Source Idx declared in Mapping for each TIME in Target
                                                            '      Real:     Store the idx found as it is in REAL fields
                                                            '      Abstract: Store the idx found in PREVIOUS REAL time field
                                                            ' --------------------------------------------------
                                                            If pVidx(jdim) > 0 Then
                                                                 ' REAL DATA
                                                                 vVidxBig(jdim) = vVidxTgt(jdim)
                                                            Else
                                                                 ' ABSTRACT: Write in tge Sparse Field corresponding to
                                                                 vVidxBig(jdim) = -pVidx(jdim)
                                                            End If
                                                       Next
                                                       If relPos = 0 Then
                                                            AlignDoTENiMapDo(iMap0, Propag, vVidxBig, TgtInBigValD, False, False)
                                                       Else
                                                            ' Propagation to all SubItems for a given ParentItem
                                                            For PropagByRelPos As Int32 = 1 To relPos
                                                                 ' Real Target Idx is relPos-loop
                                                                 vVidxBig(PropagByRelPosIT) = bAux(PropagByRelPos)
                                                                 AlignDoTENiMapDo(iMap0, Propag, vVidxBig, TgtInBigValD, False, False)
                                                            Next
                                                       End If
                                                  End If
                                             End If
                                        Next
                                   End If
                              Next

                         ' Same decoding again, using PageGet_I, which takes no variance mode; the
                         ' stored values are converted to Double before being added.
                         Case DIMtype.MANY_STS
                              Dim aX As BAR5TENpageTypeI = oDDvBig.BAR5TEN.PageGet_I(iMap0, PageKey)
                              For Each iCH As Int32 In aX.cptr.Keys
                                   If JarrModListBigTEN(iMap0)(iCH).InStatus Then
                                        ' -------------------------------------------
                                        ' Loop among Bit ON into Target Sparse Field
                                        ' -------------------------------------------
                                        iRel = -1
                                        Dim aXch As BAR5TENchapterTypeI = aX.cptr(iCH)
                                        For iFld As Int32 = 0 To oDDvBig.h_FLD_UB
                                             If aXch.bits(iFld) Then
                                                  iRel += 1
                                                  ' --------------------------------------------------
                                                  ' Read Val from Memory
                                                  ' --------------------------------------------------
                                                  If JarrModListBigTEN(iMap0)(iCH).SelJ(iFld) = 1 Then
                                                       TgtInBigValD = CDbl(aXch.vals(iRel))
                                                       For TgtInBigPos As Short = nrhBig + 1 To nrdBig
                                                            ' --------------------------------------------------------------
                                                            ' Collect target position in SOURCE Disk List for Every Target 
                                                            ' --------------------------------------------------------------
                                                            Dim BigIdxVoid As Int32 = JarrModListBigTEN(iMap0)(iCH).BigX(TgtInBigPos - nrhBig - 1, iFld)
                                                            For jdim As Short = 1 To nrdTgt
                                                                 If TgtToBigPos(jdim) = TgtInBigPos Then
                                                                      If TgtToBigOff(jdim) = -1 Then
                                                                           vVidxTgt(jdim) = BigIdxVoid
                                                                      ElseIf TgtToBigOff(jdim) >= 0 Then
                                                                           vVidxTgt(jdim) = oDtb.ENT(DDeBig(TgtInBigPos)).XCDR.XRELS_Get(BigIdxVoid, TgtToBigOff(jdim))
                                                                      End If
                                                                 Else
                                                                      If -TgtToBigPos(jdim) = TgtInBigPos AndAlso TgtToBigOff(jdim) >= 0 Then oDtb.ENT(DDeTgt(jdim)).GetListRelated(oStm, CShort(TgtToBigOff(jdim) + 4), BigIdxVoid, bAux, relPos)
                                                                 End If
                                                            Next
                                                       Next

                                                       For jdim As Short = 1 To nrdTgt
                                                            ' --------------------------------------------------
                                                            ' Case Time-Key: Get Source Idx declared in Mapping for each TIME in Target
                                                            '      Real:     Store the idx found as it is in REAL fields
                                                            '      Abstract: Store the idx found in PREVIOUS REAL time field
                                                            ' --------------------------------------------------
                                                            If pVidx(jdim) > 0 Then
                                                                 ' REAL DATA
                                                                 vVidxBig(jdim) = vVidxTgt(jdim)
                                                            Else
                                                                 ' ABSTRACT: Write in tge Sparse Field corresponding to
                                                                 vVidxBig(jdim) = -pVidx(jdim)
                                                            End If
                                                       Next
                                                       If relPos = 0 Then
                                                            AlignDoTENiMapDo(iMap0, Propag, vVidxBig, TgtInBigValD, False, False)
                                                       Else
                                                            ' Propagation to all SubItems for a given ParentItem
                                                            For PropagByRelPos As Int32 = 1 To relPos
                                                                 ' Real Target Idx is relPos-loop
                                                                 vVidxBig(PropagByRelPosIT) = bAux(PropagByRelPos)
                                                                 AlignDoTENiMapDo(iMap0, Propag, vVidxBig, TgtInBigValD, False, False)
                                                            Next
                                                       End If
                                                  End If
                                             End If
                                        Next
                                   End If
                              Next
                    End Select
               End If
          Next
     End Sub

     ''' <summary>
     ''' When Propag is set, this writes TgtInBigValD at every combination of the Propag index
     ''' lists, stepping like an odometer. Each PropagType's ListOfIdx supplies the indexes for its
     ''' VidxPos slot of vVidx. vVidx is the caller's array and is changed in place, so those slots
     ''' keep the last combination written.
     ''' </summary>
     Private Sub AlignDoTENiMapDo(ByVal iMap0 As Short, ByVal Propag As List(Of PropagType), ByVal vVidx() As Int32, ByVal TgtInBigValD As Double, ByVal IsInplace As Boolean, ByVal Jchanged As Boolean)
          If IsNothing(Propag) Then
               AlignDoTENiMapDoDo(iMap0, vVidx, TgtInBigValD, False, False)
          Else
               ' xPos is advanced on new PropagType objects built from each entry, and each walk
               ' starts from the xPos they were built with.
               Dim oPhl As New List(Of PropagType)
               For Each cPh As PropagType In Propag
                    oPhl.Add(New PropagType(cPh))
               Next
               Dim flgEnd As Boolean = True
               ' The first entry changes fastest, and a carry moves to the next entry only when
               ' one wraps to 0. The loop ends once every entry has wrapped. Example: lists of 2
               ' and 3 entries, starting at 0, give six writes: (0,0) (1,0) (0,1) (1,1) (0,2)
               ' (1,2).
               While flgEnd
                    For Each cPh As PropagType In oPhl
                         vVidx(cPh.VidxPos) = cPh.ListOfIdx(cPh.xPos)
                    Next
                    AlignDoTENiMapDoDo(iMap0, vVidx, TgtInBigValD, False, False)
                    flgEnd = False
                    'Add counter
                    For iPh As Int16 = 0 To oPhl.Count - 1
                         ' At the last index the entry wraps to 0 and the carry continues.
                         ' Otherwise it advances, flgEnd becomes True, and the carry stops.
                         If oPhl(iPh).xPos = oPhl(iPh).ListOfIdx.Count - 1 Then
                              oPhl(iPh).xPos = 0
                         Else
                              oPhl(iPh).xPos = oPhl(iPh).xPos + 1
                              flgEnd = True
                         End If
                         ' Brings an xPos that lies outside its list back to 0.
                         If oPhl(iPh).xPos > oPhl(iPh).ListOfIdx.Count - 1 Then oPhl(iPh).xPos = 0
                         If flgEnd Then Exit For
                    Next
               End While
          End If


     End Sub
     ''' <summary>
     ''' Adds one value to the target buffer at the coordinates in vVidx, using slots 1 to nrd. The
     ''' last dimension chooses the shard. The leading nrd_H dimensions form the page key. The
     ''' trailing one to four dimensions, chosen by EngineBit, give a relative slot that is split
     ''' into page number and field.
     ''' </summary>
     Private Sub AlignDoTENiMapDoDo(ByVal iMap0 As Short, ByVal vVidx() As Int32, ByVal TgtInBigValD As Double, ByVal IsInplace As Boolean, ByVal Jchanged As Boolean)
          Dim DimVoid As Int16 = oDDvTgt.Dims.nrd
          Dim DDj As DDjType = oDDvTgt.BAR5TEN.tenDDj

          Dim hCdx As Boolean = False, iRel As Int32 = 0
          Dim nrcTgtInBigVal As Int16 = -1
          ' Example: with MAPSnr = 4 and a last-dimension index of 10, shard 2 is chosen. The lock
          ' is per shard, so writers to different shards do not block each other.
          Dim iMap As Int16 = CType((vVidx(DimVoid) Mod oDtb.MAPSnr), Int16)
          SyncLock SLK_TEN_MAP_TGT(iMap)

               ' The key uses the leading nrd_H target dimensions, with vVidx slot 1 stored at key
               ' position 0.
               Dim vVidxTgt(0 To oDDvTgt.Dims.nrd_H - 1) As UInt32
               For ix As Int16 = 1 To oDDvTgt.Dims.nrd_H
                    vVidxTgt(ix - 1) = CType(vVidx(ix), UInt32)
               Next

               ' While propagation through relations runs and the job does not loop over all
               ' sparsity members, the slot is only looked up, never created. Otherwise IdxOfSet
               ' finds or creates it.
               If DDE_PropagThroughRelRunning AndAlso Not oStm.SessionDTB.oJob.LoopOverAllSparsityMembers Then
                    Select Case DDj.EngineBit
                         Case EngineBit.MAP05TIMEL
                              iRel = CType(DDj.JAR5T1Ds(iMap).IdxOfGet(CType(vVidx(DimVoid), UInt32)), Int32)
                         Case EngineBit.MAP05TIMEL2
                              iRel = CType(DDj.JAR5T2Ds(iMap).IdxOfGet(CType(vVidx(DimVoid - 1), UInt32), CType(vVidx(DimVoid), UInt32)), Int32)
                         Case EngineBit.MAP05TIMEL3
                              iRel = CType(DDj.JAR5T3Ds(iMap).IdxOfGet(CType(vVidx(DimVoid - 2), UInt32), CType(vVidx(DimVoid - 1), UInt32), CType(vVidx(DimVoid), UInt32)), Int32)
                         Case EngineBit.MAP05TIMEL4
                              iRel = CType(DDj.JAR5T4Ds(iMap).IdxOfGet(CType(vVidx(DimVoid - 3), UInt32), CType(vVidx(DimVoid - 2), UInt32), CType(vVidx(DimVoid - 1), UInt32), CType(vVidx(DimVoid), UInt32)), Int32)
                    End Select
                    ' A lookup that returns 0 means there is no existing slot, so nothing is
                    ' written. An EngineBit not listed in the cases also leaves iRel at 0 and
                    ' returns here.
                    If iRel = 0 Then Return
               Else
                    Select Case DDj.EngineBit
                         Case EngineBit.MAP05TIMEL
                              iRel = CType(DDj.JAR5T1Ds(iMap).IdxOfSet(CType(vVidx(DimVoid), UInt32), hCdx, False, False, False), Int32)
                         Case EngineBit.MAP05TIMEL2
                              iRel = CType(DDj.JAR5T2Ds(iMap).IdxOfSet(CType(vVidx(DimVoid - 1), UInt32), CType(vVidx(DimVoid), UInt32), hCdx, False, False, False), Int32)
                         Case EngineBit.MAP05TIMEL3
                              iRel = CType(DDj.JAR5T3Ds(iMap).IdxOfSet(CType(vVidx(DimVoid - 2), UInt32), CType(vVidx(DimVoid - 1), UInt32), CType(vVidx(DimVoid), UInt32), hCdx, False, False, False), Int32)
                         Case EngineBit.MAP05TIMEL4
                              iRel = CType(DDj.JAR5T4Ds(iMap).IdxOfSet(CType(vVidx(DimVoid - 3), UInt32), CType(vVidx(DimVoid - 2), UInt32), CType(vVidx(DimVoid - 1), UInt32), CType(vVidx(DimVoid), UInt32), hCdx, False, False, False), Int32)
                    End Select
               End If

               ' Splits iRel into a page and a field within it. Example: with h_FLD_NR = 64 and
               ' iRel = 130, the page is 2 and the field is 130 - 128 = 2.
               Dim iPg As Int32 = CType(Math.Truncate(iRel / oDDvTgt.h_FLD_NR), Int32)
               nrcTgtInBigVal = CType(iRel - (iPg * oDDvTgt.h_FLD_NR), Int16)
               ' A negative iRel gives a negative field index. For example, -1 truncates to page 0
               ' with field -1, so the write is skipped.
               If nrcTgtInBigVal < 0 Then Return

               ' Creates the per-key page dictionary the first time this key is written in this
               ' shard.
               If Not BAR5TEN(iMap).ContainsKey(vVidxTgt) Then BAR5TEN(iMap).Add(vVidxTgt, New Dictionary(Of Int32, List(Of Double())))
               If Not BAR5TEN(iMap)(vVidxTgt).ContainsKey(iPg) Then
                    BAR5TEN(iMap)(vVidxTgt)(iPg) = New List(Of Double())()
                    Dim oLDv As New List(Of Double())
                    ' Each page list keeps index 0 empty, and its Double array of h_FLD_UB+1
                    ' fields is at index 1.
                    oLDv.Add(Nothing) 'index=0 not used
                    Dim D(0 To oDDvTgt.h_FLD_UB) As Double
                    oLDv.Add(D)
                    BAR5TEN(iMap)(vVidxTgt)(iPg) = oLDv
               End If

               ' Values are summed, so several source cells that map to the same target slot add
               ' up rather than overwrite each other.
               BAR5TEN(iMap)(vVidxTgt)(iPg)(1)(nrcTgtInBigVal) += TgtInBigValD
          End SyncLock
     End Sub

End Class
End Module
