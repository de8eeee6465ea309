' Builds and keeps up to date the per-row pages of sparse chapter data for one map (iMap0), plus
' the variance pages derived from them. ConvertToHBMPdo picks a typed converter from oDDv.typ. The
' Single converter drains the temporary read buffer tmpREAD_S row by row into stored pages. When
' variance modes are listed, it compares each updated page with a baseline using VarGetDelta, then
' stores, overwrites or accumulates the result (through VarGetMerge) in tenHBMP_S_VAR, indexed
' through tenDICS_VAR. Each chapter holds only the fields whose bit is set, with vals packed in
' ascending field order, so every pairwise routine walks both bit sets in step and keeps a
' separate index into each packed array.
Imports BEng.DEBUG_ASSIST
Imports BoardSharedStructures
Imports System.Collections.Concurrent
Imports BEng.MODELdefinition

Partial Public Module TYPES_DB
    Partial Public Class BAR5TENtypeMAP
        '---------------------------------------------------------------------------
        Private Function VARtenDICSreversedGet() As Generic.Dictionary(Of UInt32, UInt32())
            ' Inverts the map's tenDICS so a page row index leads back to its key array.
            ' Dictionary.Add throws if two keys of tenDICS share the same row value, so each row
            ' index is expected to appear once.
            Dim resp As New Generic.Dictionary(Of UInt32, UInt32())
            ' The iteration order of tenDICS does not matter, because each entry is simply
            ' re-added with key and value swapped.
            For Each key1 In Me.oDDv.BAR5TEN.tenDICS(Me.iMap0).Keys
                resp.Add(Me.oDDv.BAR5TEN.tenDICS(Me.iMap0)(key1), key1)
            Next
            Return resp
        End Function
        '---------------------------------------------------------------------------
        Public Function VarGetClone_hbmp_S(hbmp As BAR5TENpageTypeS) As BAR5TENpageTypeS
            ' Produces a deep copy, so later edits to the source page (for example AddLast during
            ' conversion) do not reach the copy. Chapter keys are kept unchanged.
            Dim pasteHBMP As New BAR5TENpageTypeS(Me.oDDv.h_FLD_NR, hbmp.cptr.Count)
            For Each kSrc In hbmp.cptr.Keys
                ' A fresh BitArray is filled field by field rather than shared, so the copy's bits
                ' are independent; positions above h_FLD_UB stay False.
                Dim thisBits = New BitArray(Me.oDDv.h_FLD_NR)
                Dim thisVals(hbmp.cptr(kSrc).vals.Length - 1) As Single
                For kFld As Int32 = 0 To Me.oDDv.h_FLD_UB
                    thisBits(kFld) = hbmp.cptr(kSrc).bits(kFld)
                Next
                ' vals is copied whole, so the packed order (one value per set bit, ascending
                ' field) carries over unchanged.
                Array.Copy(hbmp.cptr(kSrc).vals, thisVals, hbmp.cptr(kSrc).vals.Length)
                Dim thisChapter As New BAR5TENchapterTypeS(thisBits, thisVals)
                pasteHBMP.cptr.Add(kSrc, thisChapter)
            Next
            Return pasteHBMP
        End Function
        Public Function VarGetClone_hbmp_D(hbmp As BAR5TENpageTypeD) As BAR5TENpageTypeD
            ' Double counterpart of VarGetClone_hbmp_S with the same deep-copy rules.
            Dim pasteHBMP As New BAR5TENpageTypeD(Me.oDDv.h_FLD_NR, hbmp.cptr.Count)
            For Each kSrc In hbmp.cptr.Keys
                Dim thisBits = New BitArray(Me.oDDv.h_FLD_NR)
                Dim thisVals(hbmp.cptr(kSrc).vals.Length - 1) As Double
                For kFld As Int32 = 0 To Me.oDDv.h_FLD_UB
                    thisBits(kFld) = hbmp.cptr(kSrc).bits(kFld)
                Next
                Array.Copy(hbmp.cptr(kSrc).vals, thisVals, hbmp.cptr(kSrc).vals.Length)
                Dim thisChapter As New BAR5TENchapterTypeD(thisBits, thisVals)
                pasteHBMP.cptr.Add(kSrc, thisChapter)
            Next
            Return pasteHBMP
        End Function
        '---------------------------------------------------------------------------
        Public Function VarGetDelta_hbmp_S(hbmpOLD As BAR5TENpageTypeS, hbmpNEW As BAR5TENpageTypeS) As BAR5TENpageTypeS
            ' Builds the change set that turns hbmpOLD into hbmpNEW, chapter by chapter. Chapters
            ' whose values are all equal are left out, so an unchanged page yields an empty cptr,
            ' which the converter treats as nothing to store.
            Dim deltaHBMP As New BAR5TENpageTypeS(Me.oDDv.h_FLD_NR)
            ' cptr is replaced with an empty dictionary so the result starts with no chapters,
            ' whatever the constructor set up.
            deltaHBMP.cptr = New Generic.Dictionary(Of Int32, BAR5TENchapterTypeS)

            'look for differences
            For Each kSrc As Int32 In hbmpOLD.cptr.Keys
                If Not IsNothing(hbmpNEW.cptr) AndAlso hbmpNEW.cptr.ContainsKey(kSrc) Then
                    Dim oldChapter = hbmpOLD.cptr(kSrc)
                    Dim newChapter = hbmpNEW.cptr(kSrc)

                    ' The -1 starts mean the first set bit met moves each index to 0; oldIn and
                    ' newIn always point at the value for the current field in each packed vals
                    ' array.
                    Dim oldIn As Int16 = -1
                    Dim newIn As Int16 = -1
                    Dim deltaIn As Int16 = -1
                    Dim oldBits = oldChapter.bits
                    Dim newBits = newChapter.bits
                    Dim deltaBits As New BitArray(Me.oDDv.h_FLD_NR)
                    ' Sized for the worst case, in which every old and every new field differs; it
                    ' is trimmed to the real count after the loop.
                    Dim deltaVals(oldChapter.vals.Count + newChapter.vals.Count - 1) As Single
                    ' Worked example: old bits {0,2} vals {5,3}, new bits {2,3} vals {4,1}. Field
                    ' 0 is old-only, giving -5; field 2 is in both and 4-3 gives 1; field 3 is
                    ' new-only, giving 1. The result is bits {0,2,3} with vals {-5,1,1}, and
                    ' deltaVals is trimmed from 4 slots to 3.
                    For kFld As Int16 = 0 To Me.oDDv.h_FLD_UB
                        ' Both indexes must advance on every set bit, even when no delta is
                        ' written for that field, or later fields would read the wrong packed
                        ' value.
                        If oldBits(kFld) Then
                            oldIn += 1
                            Dim S = oldChapter.vals(oldIn)
                        End If
                        If newBits(kFld) Then
                            newIn += 1
                            Dim S = newChapter.vals(newIn)
                        End If
                        If oldBits(kFld) And newBits(kFld) Then
                            ' the fld exists on both Old & New chapters
                            If newChapter.vals(newIn) <> oldChapter.vals(oldIn) Then
                                deltaIn += 1
                                deltaBits(kFld) = True
                                deltaVals(deltaIn) = newChapter.vals(newIn) - oldChapter.vals(oldIn)
                            End If
                        ElseIf oldBits(kFld) Then
                            ' the fld does not exist on the New chapters....change sing and flag all cell in the Old chapter
                            deltaIn += 1
                            deltaBits(kFld) = True
                            deltaVals(deltaIn) = -oldChapter.vals(oldIn)
                        ElseIf newBits(kFld) Then
                            ' the fld does not exist on the Old chapters....flag all cell in the New chapter
                            deltaIn += 1
                            deltaBits(kFld) = True
                            deltaVals(deltaIn) = newChapter.vals(newIn)
                        End If
                    Next
                    ' deltaIn still -1 means no field differed, so the chapter is omitted from the
                    ' delta instead of being added empty.
                    If deltaIn <> -1 Then
                        ReDim Preserve deltaVals(deltaIn)
                        Dim deltaChapter As New BAR5TENchapterTypeS(deltaBits, deltaVals)
                        deltaHBMP.cptr.Add(kSrc, deltaChapter)
                    End If
                Else
                    ' the chapter does not exist on the New page....change sing and flag all cell in the entire Old chapter
                    Dim deltaChapter = hbmpOLD.cptr(kSrc)
                    For Ix002 As Int32 = 0 To deltaChapter.vals.Length - 1
                        deltaChapter.vals(Ix002) = -deltaChapter.vals(Ix002)
                    Next
                    deltaHBMP.cptr.Add(kSrc, deltaChapter)
                End If
            Next

            ' quello che c'è sul NEW page e non c'è sul OLD page va aggiunto
            If Not IsNothing(hbmpNEW.cptr) Then
                ' Chapters found only in the new page go into the delta unchanged, since the whole
                ' chapter counts as added. They are the same objects as in hbmpNEW.
                For Each kSrc As Int32 In hbmpNEW.cptr.Keys
                    If Not hbmpOLD.cptr.ContainsKey(kSrc) Then
                        Dim newChapter = hbmpNEW.cptr(kSrc)
                        deltaHBMP.cptr.Add(kSrc, newChapter)
                    End If
                Next
            End If

            Return deltaHBMP
        End Function
        Public Function VarGetDelta_hbmp_D(hbmpOLD As BAR5TENpageTypeD, hbmpNEW As BAR5TENpageTypeD) As BAR5TENpageTypeD
            ' Double counterpart of VarGetDelta_hbmp_S. Field matching, the omission of unchanged
            ' chapters and the in-place negation of chapters missing from the new page all work
            ' the same way.
            Dim deltaHBMP As New BAR5TENpageTypeD(Me.oDDv.h_FLD_NR)
            deltaHBMP.cptr = New Generic.Dictionary(Of Int32, BAR5TENchapterTypeD)

            'look for differences
            For Each kSrc As Int32 In hbmpOLD.cptr.Keys
                If Not IsNothing(hbmpNEW.cptr) AndAlso hbmpNEW.cptr.ContainsKey(kSrc) Then
                    Dim oldChapter = hbmpOLD.cptr(kSrc)
                    Dim newChapter = hbmpNEW.cptr(kSrc)

                    Dim oldIn As Int16 = -1
                    Dim newIn As Int16 = -1
                    Dim deltaIn As Int16 = -1
                    Dim oldBits = oldChapter.bits
                    Dim newBits = newChapter.bits
                    Dim deltaBits As New BitArray(Me.oDDv.h_FLD_NR)
                    ' Worst-case size as in the Single version; it is trimmed by ReDim Preserve
                    ' once the real count is known.
                    Dim deltaVals(oldChapter.vals.Count + newChapter.vals.Count - 1) As Double
                    For kFld As Int16 = 0 To Me.oDDv.h_FLD_UB
                        If oldBits(kFld) Then
                            oldIn += 1
                            Dim S = CSng(oldChapter.vals(oldIn))
                        End If
                        If newBits(kFld) Then
                            newIn += 1
                            Dim S = CSng(newChapter.vals(newIn))
                        End If
                        If oldBits(kFld) And newBits(kFld) Then
                            ' the fld exists on both Old & New chapters
                            If newChapter.vals(newIn) <> oldChapter.vals(oldIn) Then
                                deltaIn += 1
                                deltaBits(kFld) = True
                                ' Differences are taken in Double, so no precision is lost in the
                                ' stored delta.
                                deltaVals(deltaIn) = newChapter.vals(newIn) - oldChapter.vals(oldIn)
                            End If
                        ElseIf oldBits(kFld) Then
                            ' the fld does not exist on the New chapters....change sing and flag all cell in the Old chapter
                            deltaIn += 1
                            deltaBits(kFld) = True
                            deltaVals(deltaIn) = -oldChapter.vals(oldIn)
                        ElseIf newBits(kFld) Then
                            ' the fld does not exist on the Old chapters....flag all cell in the New chapter
                            deltaIn += 1
                            deltaBits(kFld) = True
                            deltaVals(deltaIn) = newChapter.vals(newIn)
                        End If
                    Next
                    ' A chapter with no differing field is dropped here.
                    If deltaIn <> -1 Then
                        ReDim Preserve deltaVals(deltaIn)
                        Dim deltaChapter As New BAR5TENchapterTypeD(deltaBits, deltaVals)
                        deltaHBMP.cptr.Add(kSrc, deltaChapter)
                    End If
                Else
                    ' the chapter does not exist on the New page....change sing and flag all cell in the entire Old chapter
                    Dim deltaChapter = hbmpOLD.cptr(kSrc)
                    For Ix002 As Int32 = 0 To deltaChapter.vals.Length - 1
                        deltaChapter.vals(Ix002) = -deltaChapter.vals(Ix002)
                    Next
                    deltaHBMP.cptr.Add(kSrc, deltaChapter)
                End If
            Next

            ' quello che c'è sul NEW page e non c'è sul OLD page va aggiunto
            If Not IsNothing(hbmpNEW.cptr) Then
                ' New-only chapters are passed through by reference.
                For Each kSrc As Int32 In hbmpNEW.cptr.Keys
                    If Not hbmpOLD.cptr.ContainsKey(kSrc) Then
                        Dim newChapter = hbmpNEW.cptr(kSrc)
                        deltaHBMP.cptr.Add(kSrc, newChapter)
                    End If
                Next
            End If

            Return deltaHBMP
        End Function
        '---------------------------------------------------------------------------
        Public Function VarGetMerge_hbmp_S(hbmpOLD As BAR5TENpageTypeS, hbmpNEW As BAR5TENpageTypeS) As BAR5TENpageTypeS
            ' Adds two delta pages into one accumulated delta: fields found on both sides are
            ' summed, and one-sided fields and chapters are carried over unchanged. Unlike
            ' VarGetDelta, every set bit produces an entry, so a chapter found on both sides never
            ' comes out empty unless both were empty.
            Dim mergeHBMP As New BAR5TENpageTypeS(Me.oDDv.h_FLD_NR)
            mergeHBMP.cptr = New Generic.Dictionary(Of Int32, BAR5TENchapterTypeS)

            'look for differences
            For Each kSrc As Int32 In hbmpOLD.cptr.Keys
                If Not IsNothing(hbmpNEW.cptr) AndAlso hbmpNEW.cptr.ContainsKey(kSrc) Then
                    Dim oldChapter = hbmpOLD.cptr(kSrc)
                    Dim newChapter = hbmpNEW.cptr(kSrc)

                    ' Same dual-index walk as in VarGetDelta: each index moves only on its own set
                    ' bits, so it stays aligned with that chapter's packed vals.
                    Dim oldIn As Int16 = -1
                    Dim newIn As Int16 = -1
                    Dim deltaIn As Int16 = -1
                    Dim oldBits = oldChapter.bits
                    Dim newBits = newChapter.bits
                    Dim deltaBits As New BitArray(Me.oDDv.h_FLD_NR)
                    Dim deltaVals(oldChapter.vals.Count + newChapter.vals.Count - 1) As Single
                    For kFld As Int16 = 0 To Me.oDDv.h_FLD_UB
                        If oldBits(kFld) Then
                            oldIn += 1
                            Dim S = oldChapter.vals(oldIn)
                        End If
                        If newBits(kFld) Then
                            newIn += 1
                            Dim S = newChapter.vals(newIn)
                        End If
                        If oldBits(kFld) And newBits(kFld) Then
                            ' the fld exists on both Old & New chapters
                            deltaIn += 1
                            deltaBits(kFld) = True
                            ' Cells present on both sides are summed, which accumulates deltas.
                            ' Example: stored delta {fld2: 3} merged with {fld2: 4, fld5: -1}
                            ' gives {fld2: 7, fld5: -1}.
                            deltaVals(deltaIn) = newChapter.vals(newIn) + oldChapter.vals(oldIn)
                        ElseIf oldBits(kFld) Then
                            ' the fld does not exist on the New chapters.
                            deltaIn += 1
                            deltaBits(kFld) = True
                            ' Old-only fields keep their stored value, since the new delta made no
                            ' change there.
                            deltaVals(deltaIn) = oldChapter.vals(oldIn)
                        ElseIf newBits(kFld) Then
                            ' the fld does not exist on the Old chapters.
                            deltaIn += 1
                            deltaBits(kFld) = True
                            deltaVals(deltaIn) = newChapter.vals(newIn)
                        End If
                    Next
                    If deltaIn <> -1 Then
                        ReDim Preserve deltaVals(deltaIn)
                        Dim deltaChapter As New BAR5TENchapterTypeS(deltaBits, deltaVals)
                        mergeHBMP.cptr.Add(kSrc, deltaChapter)
                    End If
                Else
                    ' the chapter does not exist on the New page....
                    Dim deltaChapter = hbmpOLD.cptr(kSrc)
                    ' Chapters missing from the newer delta are kept by reference with their
                    ' accumulated values.
                    mergeHBMP.cptr.Add(kSrc, deltaChapter)
                End If
            Next

            ' quello che c'è sul NEW page e non c'è sul OLD page va aggiunto
            If Not IsNothing(hbmpNEW.cptr) Then
                ' Chapters only in the newer delta are carried over as they are, because there is
                ' nothing to add them to.
                For Each kSrc As Int32 In hbmpNEW.cptr.Keys
                    If Not hbmpOLD.cptr.ContainsKey(kSrc) Then
                        Dim newChapter = hbmpNEW.cptr(kSrc)
                        mergeHBMP.cptr.Add(kSrc, newChapter)
                    End If
                Next
            End If

            Return mergeHBMP
        End Function
        Public Function VarGetMerge_hbmp_D(hbmpOLD As BAR5TENpageTypeD, hbmpNEW As BAR5TENpageTypeD) As BAR5TENpageTypeD
            ' Double counterpart of VarGetMerge_hbmp_S with the same summing rules.
            Dim mergeHBMP As New BAR5TENpageTypeD(Me.oDDv.h_FLD_NR)
            mergeHBMP.cptr = New Generic.Dictionary(Of Int32, BAR5TENchapterTypeD)

            'look for differences
            For Each kSrc As Int32 In hbmpOLD.cptr.Keys
                If Not IsNothing(hbmpNEW.cptr) AndAlso hbmpNEW.cptr.ContainsKey(kSrc) Then
                    Dim oldChapter = hbmpOLD.cptr(kSrc)
                    Dim newChapter = hbmpNEW.cptr(kSrc)

                    Dim oldIn As Int16 = -1
                    Dim newIn As Int16 = -1
                    Dim deltaIn As Int16 = -1
                    Dim oldBits = oldChapter.bits
                    Dim newBits = newChapter.bits
                    Dim deltaBits As New BitArray(Me.oDDv.h_FLD_NR)
                    Dim deltaVals(oldChapter.vals.Count + newChapter.vals.Count - 1) As Double
                    For kFld As Int16 = 0 To Me.oDDv.h_FLD_UB
                        If oldBits(kFld) Then
                            oldIn += 1
                            Dim S = CSng(oldChapter.vals(oldIn))
                        End If
                        If newBits(kFld) Then
                            newIn += 1
                            Dim S = CSng(newChapter.vals(newIn))
                        End If
                        If oldBits(kFld) And newBits(kFld) Then
                            ' the fld exists on both Old & New chapters
                            deltaIn += 1
                            deltaBits(kFld) = True
                            ' Example: stored 2.5 plus incoming -0.5 gives 2.0 at this field.
                            deltaVals(deltaIn) = newChapter.vals(newIn) + oldChapter.vals(oldIn)
                        ElseIf oldBits(kFld) Then
                            ' the fld does not exist on the New chapters.
                            deltaIn += 1
                            deltaBits(kFld) = True
                            deltaVals(deltaIn) = oldChapter.vals(oldIn)
                        ElseIf newBits(kFld) Then
                            ' the fld does not exist on the Old chapters.
                            deltaIn += 1
                            deltaBits(kFld) = True
                            deltaVals(deltaIn) = newChapter.vals(newIn)
                        End If
                    Next
                    If deltaIn <> -1 Then
                        ReDim Preserve deltaVals(deltaIn)
                        Dim deltaChapter As New BAR5TENchapterTypeD(deltaBits, deltaVals)
                        mergeHBMP.cptr.Add(kSrc, deltaChapter)
                    End If
                Else
                    ' the chapter does not exist on the New page....
                    Dim deltaChapter = hbmpOLD.cptr(kSrc)
                    ' Old-only chapters are kept by reference.
                    mergeHBMP.cptr.Add(kSrc, deltaChapter)
                End If
            Next

            ' quello che c'è sul NEW page e non c'è sul OLD page va aggiunto
            If Not IsNothing(hbmpNEW.cptr) Then
                ' New-only chapters are carried over by reference.
                For Each kSrc As Int32 In hbmpNEW.cptr.Keys
                    If Not hbmpOLD.cptr.ContainsKey(kSrc) Then
                        Dim newChapter = hbmpNEW.cptr(kSrc)
                        mergeHBMP.cptr.Add(kSrc, newChapter)
                    End If
                Next
            End If

            Return mergeHBMP
        End Function
        '-----------------------------------------------------------------------------------------------
        Public Sub ConvertToHBMPdo(oStm As oStmType, DataReadMode As DataReadModeEnum, oDDj As DDjType)
            ' Only the converter matching the map's data type runs; dDuration shares the Double
            ' path. A type not listed here converts nothing, but the wrap step below still runs.
            Select Case Me.oDDv.typ
                Case BAR5TEN.DataTypeEnum.iSingle : Me.ConvertToHBMPdo_S(oStm, DataReadMode)
                Case BAR5TEN.DataTypeEnum.iDouble, BAR5TEN.DataTypeEnum.dDuration : Me.ConvertToHBMPdo_D(oStm, DataReadMode)
                Case BAR5TEN.DataTypeEnum.iInteger : Me.ConvertToHBMPdo_I(oStm, DataReadMode)
                Case BAR5TEN.DataTypeEnum.iText : Me.ConvertToHBMPdo_T1(oStm)
                Case BAR5TEN.DataTypeEnum.iLastEntryWins : Me.ConvertToHBMPdo_G(oStm)
            End Select

            ' After the conversion, the engine-specific array for this map is wrapped to
            ' IdxMaxRounded. Only the array that matches EngineBit is touched.
            Select Case oDDj.EngineBit
                Case DBL_Engine.JOLLY1 : oDDj.JAR5T1Ds(Me.iMap0).WrapToArray(oDDj.IdxMaxRounded(Me.iMap0))
                Case DBL_Engine.JOLLY2 : oDDj.JAR5T2Ds(Me.iMap0).WrapToArray(oDDj.IdxMaxRounded(Me.iMap0))
                Case DBL_Engine.JOLLY3 : oDDj.JAR5T3Ds(Me.iMap0).WrapToArray(oDDj.IdxMaxRounded(Me.iMap0))
                Case DBL_Engine.JOLLY4 : oDDj.JAR5T4Ds(Me.iMap0).WrapToArray(oDDj.IdxMaxRounded(Me.iMap0))
            End Select
        End Sub
        '-----------------------------------------------------------------------------------------------
        Private Sub ConvertToHBMPdo_S(oStm As oStmType, DataReadMode As DataReadModeEnum)
            ' thisHNow holds one list of key/value pairs per row, read but not yet applied;
            ' thisHOld is only used to count the rows that already have a stored page.
            Dim thisHNow = Me.oDDv.BAR5TEN.tmpREAD_S(Me.iMap0)
            Dim thisHOld = Me.oDDv.BAR5TEN.tenHBMP_S(Me.iMap0)
            ' Rows with an index up to oldPageIdx already have a page; any higher index is a row
            ' that is new to this map.
            Dim oldPageIdx As Int32 = thisHOld.Count - 1
            Dim oldHBMP As BAR5TENpageTypeS                 ' old hbmp of the current vartmp page 
            Dim varDELTApage As BAR5TENpageTypeS
            Dim varDICS As Generic.Dictionary(Of UInt32, UInt32())
            Dim myCubeDeltaBitsAndValues As BEng.WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType
            ' Per-cell bits and values are gathered for the cluster only when all four conditions
            ' hold. The dataset must be a slave, iSlaveData must be a data provider, the map must
            ' be the biggest one, and the cube must not be local.
            Dim bitsAndValues_populate As Boolean = oStm.oDtb.iSlave AndAlso iSlaveData.DataProvider AndAlso Me.oDDv.iBiggest AndAlso Not Me.oDDv.tmpLocalCube
            ' Together with idxOldCol, this caches the current row and column, so the cube entry
            ' is fetched only when either changes.
            Dim idxOldRow As Int32 = -1         ' the row index of the last dic_ITM that was cached in myRsltCube 
            Dim idxOldCol As Int32 = -1         ' the Col index of the last dic_ITM that was cached in myRsltCube

            ' Passed on to AddLast for every pair; it is True only in Merge mode.
            Dim AddNotRemove As Boolean = (DataReadMode = DataReadModeEnum.Merge)
            ' Variance bookkeeping runs only when at least one variance mode is configured for
            ' this map.
            Dim updateDELTAs As Boolean = Me.oDDv.tenVarianceList.Count > 0

            If bitsAndValues_populate OrElse updateDELTAs Then
                ' The reversed dictionary is needed by both optional steps, to turn a row index
                ' into its key array; otherwise it is not built.
                varDICS = Me.VARtenDICSreversedGet()
            End If

            Dim varOLDpage As BAR5TENpageTypeS

            For var_ROW_Ix As Int32 = 0 To thisHNow.Count - 1
                ' Rows with no pending pairs are skipped, so their stored pages and variances stay
                ' untouched.
                If thisHNow(var_ROW_Ix).Count = 0 Then Continue For

                Dim oldPageExists As Boolean = False
                Dim pageNEW As BAR5TENpageTypeS
                If var_ROW_Ix > oldPageIdx Then
                    oldPageExists = False

                    pageNEW = New BAR5TENpageTypeS(Me.oDDv.h_FLD_NR)
                Else
                    oldPageExists = True
                    pageNEW = Me.oDDv.BAR5TEN.PageGet_S(Me.iMap0, var_ROW_Ix, 0)

                    If DataReadMode <> DataReadModeEnum.Replace Then
                        If updateDELTAs Then
                            ' The snapshot is taken before AddLast changes pageNEW; it becomes the
                            ' baseline for the delta. In Replace mode the baseline comes from
                            ' tenDICS_VAR_TMP_S instead, so no clone is made.
                            oldHBMP = Me.VarGetClone_hbmp_S(pageNEW)
                        End If
                    End If
                End If

                Dim oneRowVarTMP_List = thisHNow(var_ROW_Ix)
                'riordina in base alla chiave
                oneRowVarTMP_List.Sort(Function(x, y) x.Key.CompareTo(y.Key))

                For Each kvp As tenKeyValPair(Of Single) In oneRowVarTMP_List
                    pageNEW.AddLast(kvp.Key, kvp.Value, AddNotRemove)
                    If bitsAndValues_populate Then
                        ' A key splits into a column (key \ h_FLD_NR) and a field within it (key
                        ' Mod h_FLD_NR). For example, with h_FLD_NR = 64, key 130 is column 2,
                        ' field 2.
                        If var_ROW_Ix <> idxOldRow OrElse CULng(kvp.Key) \ Me.oDDv.h_FLD_NR <> idxOldCol Then
                            ' The result is reused for every later key in the same row and column,
                            ' so it is assigned before the Bits and wrecX writes that follow.
                            myCubeDeltaBitsAndValues = ClusterModule.GetMyBitsAndValues(oStm, Me.oDDv, Me.iMap0, varDICS(var_ROW_Ix), CInt(CULng(kvp.Key) \ Me.oDDv.h_FLD_NR), Nothing)
                        End If
                        myCubeDeltaBitsAndValues.Bits(CInt(CULng(kvp.Key) Mod Me.oDDv.h_FLD_NR)) = True
                        myCubeDeltaBitsAndValues.wrecX(CInt(CULng(kvp.Key) Mod Me.oDDv.h_FLD_NR)) = kvp.Value
                        idxOldRow = var_ROW_Ix : idxOldCol = CULng(kvp.Key) \ Me.oDDv.h_FLD_NR
                    End If
                Next
                ' The consumed row is released at once; the whole buffer is cleared at the end of
                ' the method.
                thisHNow(var_ROW_Ix) = Nothing

                ' The updated page is stored before the variances are computed, and the delta
                ' compares this same object against the baseline.
                Me.oDDv.BAR5TEN.PageSet_S(Me.iMap0, var_ROW_Ix, pageNEW, False)

                If updateDELTAs Then
                    ' Variance pages are found by the row's key array, not by row index, so they
                    ' stay linked to the same logical row.
                    Dim indexKmbo = varDICS(var_ROW_Ix)
                    For Each ixVarianza As VarianceModeEnum In Me.oDDv.tenVarianceList
                        Dim chapterDELTAs_found As Boolean = False
                        ' Replace mode takes the baseline from the temporary variance store for
                        ' this key; other modes use the pre-update snapshot, which exists only if
                        ' the row already had a page.
                        If DataReadMode = DataReadModeEnum.Replace Then
                            If Me.oDDv.BAR5TEN.tenDICS_VAR_TMP_S(Me.iMap0)(ixVarianza).ContainsKey(indexKmbo) Then
                                chapterDELTAs_found = True
                                varOLDpage = Me.oDDv.BAR5TEN.tenDICS_VAR_TMP_S(Me.iMap0)(ixVarianza)(indexKmbo)
                            End If
                        Else
                            If oldPageExists Then
                                chapterDELTAs_found = True
                                varOLDpage = oldHBMP
                            End If
                        End If
                        If chapterDELTAs_found Then
                            Dim newHBMP = pageNEW
                            ' If the new page matches the baseline exactly, the delta has no
                            ' chapters and nothing is stored for this mode.
                            varDELTApage = Me.VarGetDelta_hbmp_S(varOLDpage, newHBMP)
                            If Not IsNothing(varDELTApage) AndAlso Not IsNothing(varDELTApage.cptr) AndAlso varDELTApage.cptr.Count <> 0 Then
                                Dim chapterDELTAs_index As UInt32
                                If Me.oDDv.BAR5TEN.tenDICS_VAR(Me.iMap0)(ixVarianza).ContainsKey(indexKmbo) Then
                                    chapterDELTAs_index = Me.oDDv.BAR5TEN.tenDICS_VAR(Me.iMap0)(ixVarianza)(indexKmbo)
                                Else
                                    ' An unknown key is given the next slot, equal to the current
                                    ' count, so keys map to positions in tenHBMP_S_VAR in order of
                                    ' arrival.
                                    chapterDELTAs_index = CUInt(Me.oDDv.BAR5TEN.tenDICS_VAR(Me.iMap0)(ixVarianza).Count)
                                End If
                                Me.oDDv.BAR5TEN.tenDICS_VAR(Me.iMap0)(ixVarianza)(indexKmbo) = chapterDELTAs_index
                                ' An index inside the list means a stored variance page already
                                ' exists at that slot; otherwise the delta is appended, which
                                ' lands at the new slot index.
                                If Me.oDDv.BAR5TEN.tenHBMP_S_VAR(Me.iMap0)(ixVarianza).Count - 1 >= chapterDELTAs_index Then
                                    ' Delta mode keeps only the latest change, while every other
                                    ' mode adds the new change to what is already stored.
                                    If ixVarianza = VarianceModeEnum.Delta Then
                                        Me.oDDv.BAR5TEN.tenHBMP_S_VAR(Me.iMap0)(ixVarianza)(CInt(chapterDELTAs_index)) = varDELTApage
                                    Else
                                        Me.oDDv.BAR5TEN.tenHBMP_S_VAR(Me.iMap0)(ixVarianza)(CInt(chapterDELTAs_index)) = Me.VarGetMerge_hbmp_S(Me.oDDv.BAR5TEN.tenHBMP_S_VAR(Me.iMap0)(ixVarianza)(CInt(chapterDELTAs_index)), varDELTApage)
                                    End If
                                Else
                                    Me.oDDv.BAR5TEN.tenHBMP_S_VAR(Me.iMap0)(ixVarianza).Add(varDELTApage)
                                End If
                            End If
                        Else
                            ' With no baseline (a new row, or no entry in the temporary store),
                            ' the full new page counts as the variance. It is stored as a clone so
                            ' later edits to the page do not change it. Dictionary.Add throws if
                            ' the key is already registered for this mode.
                            Dim chapterDELTAs_index As UInt32 = CUInt(Me.oDDv.BAR5TEN.tenDICS_VAR(Me.iMap0)(ixVarianza).Count)
                            Me.oDDv.BAR5TEN.tenDICS_VAR(Me.iMap0)(ixVarianza).Add(indexKmbo, chapterDELTAs_index)
                            Me.oDDv.BAR5TEN.tenHBMP_S_VAR(Me.iMap0)(ixVarianza).Add(Me.VarGetClone_hbmp_S(pageNEW))
                        End If
                    Next
                End If
            Next
            ' Clearing the buffer marks all pending reads for this map as applied; a second call
            ' finds nothing to convert.
            Me.oDDv.BAR5TEN.tmpREAD_S(Me.iMap0) = Nothing
        End Sub

    End Class
End Module
