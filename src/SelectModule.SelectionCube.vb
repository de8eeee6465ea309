' Selection helpers that keep every entity's item selection in one shared byte array, SelA. Item
' value n of entity e sits at slot SelIni - xMin + 1 + n, and it counts as selected when that byte
' equals SelFlag of the entity's tree. CnjSelectionDo carries a selection through a
' multi-dimensional table of stored keys: it raises each involved tree's flag and marks only the
' key tuples whose coordinates were all selected, then recounts Instat and reports UserSelection
' entries. ShowListLMT and ShowListALL fill SelList from the entity cursor, and SelListNoSort
' supplies a stored order when one fits. A_Sel_Rules_Do_A and A_Sel_Frcst_Do_A are phase 1/phase 2
' pairs that snapshot SelA and Instat in a clsSelBuff, widen the selection, then restore it.
Imports System.Diagnostics.StackTrace
Imports BeamTSL.TSL

Imports BoardSharedStructures
Imports TYPES_DB
Imports COMMON_TYPES_NET
Imports BEng.BEng_DB
Imports BEng.BEng_DD

Partial Module SelectModule
#Region "Selection Cube"
	''' <summary>
	''' Raising the flag by one stops old selections from matching, so only tuples fully inside the
	''' previous selection end up selected. ret gets one add-mode UserSelection per entity, and
	''' EntsIdxDone, shared across calls, keeps an entity from being reported twice. Any exception
	''' is swallowed and the sub just returns, which can leave SelFlag raised while SelA is
	''' unchanged.
	''' </summary>
	Private Sub CnjSelectionDo(oStm As oStmType, oDDj As TYPES_DB.DDjType, TreeClicked As Short,
					ByRef ret As Generic.List(Of UserSelection),
					ByRef EntsIdxDone As Generic.HashSet(Of Integer))
		Try
			' When IdxMax is 0, nothing is opened and no flag or slot changes.
			If oDDj.IdxMax = 0 Then Exit Sub
			ApriCNJ(oStm, oDDj.iDDj)
			Dim Dim1 As Short = oDDj.Dims.nrd
			Dim Eordr(Dim1) As Short
			Dim Vordr(Dim1) As Integer
			Dim wSel() As Byte
			Dim SelVal(Dim1) As Byte
			Dim NewSval(Dim1) As Byte
			Dim e As Short
            Dim d As Short
            Dim v As Integer
            Dim i As Integer

			' Trees other than the clicked one are reset before any flag is read, so the SelVal
			' snapshot below sees their reset state.
			For d = 1 To Dim1
				Eordr(d) = oStm.oDtb.EntTbl(oDDj.Dims.dmh(d))
				Dim Tree As Short = oStm.oDtb.DDe(Eordr(d)).Tree
				If Tree <> TreeClicked Then SelResetTree(oStm, Tree)				'AD LIB v5.0.345
			Next

			For d = 1 To Dim1
                Eordr(d) = oStm.oDtb.EntTbl(oDDj.Dims.dmh(d))
                SelVal(d) = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(Eordr(d)).Tree) 'Current selection
                NewSval(d) = SelVal(d) + 1                                                    'newSel ove current is ON
            Next

            ' Flags are written in a separate pass after all SelVal values are read. This way two
            ' dimensions on the same tree both get the same old value instead of one reading the
            ' already raised flag.
            For d = 1 To Dim1
                oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(Eordr(d)).Tree) = NewSval(d)
            Next

            ' wSel is a working copy: tuples are tested against the unchanged SelA and marks go
            ' into wSel. Marking a tuple therefore cannot stop a later tuple that shares a
            ' coordinate from matching.
            ReDim wSel(UBound(oStm.SessionDTB.oSel.SelA))
            MyCopyMemory(wSel, 1, oStm.SessionDTB.oSel.SelA, 1, UBound(oStm.SessionDTB.oSel.SelA))
            Select Case oDDj.EngineBit
				Case EngineBit.reg32k
					Dim hshy As Decimal
					Dim x As Decimal
					Dim prev As Decimal
					' Each stored key is a mixed-radix number with place value dmk(d) for
					' dimension d, decoded from the highest dimension down. Example with Dim1 = 2,
					' dmk(2) = 10, dmk(1) = 1 and key 37: d = 2 gives Int(3.7) + 1 = 4, then d = 1
					' takes 37 mod 10 = 7 and gives 7 / 1 + 1 = 8.
					For v = 1 To oDDj.IdxMax
						hshy = oDDj.JAR5128.HshOf(v)
						Dim Nxt0 As Boolean = True
						prev = 0
						For d = Dim1 To 1 Step -1
							e = Eordr(d)
							If prev = 0 Then
								x = Int(hshy / oDDj.Dims.dmk(d)) + 1
								prev = oDDj.Dims.dmk(d)
							Else
								x = Int(hshy / prev)
								x = hshy - x * prev
								prev = oDDj.Dims.dmk(d)
								x = Int(x / prev) + 1
							End If
							x = Math.Truncate(x)
							' The decoded value is used as item value n and mapped to its slot as
							' at the end of this sub; with SelIni = 100, xMin = 1 and x = 4 the
							' slot is 104.
							Vordr(d) = oStm.oDtb.DDe(e).SelIni - oStm.oDtb.DDe(e).xMin + 1 + x
							If oStm.SessionDTB.oSel.SelA(Vordr(d)) <> SelVal(d) Then Nxt0 = False 'This position of this index is negative
						Next
						' A tuple is marked only when every coordinate was selected under the old
						' flags; one unselected coordinate rejects the whole tuple.
						If Nxt0 Then
							For d = 1 To Dim1
								wSel(Vordr(d)) = NewSval(d)
							Next
						End If
					Next
				' Same decoding as the Decimal case, using Double arithmetic for keys from
				' JAR5064.
				Case EngineBit.reg64k
					Dim hshy As Double
					Dim x As Double
					Dim prev As Double
					For v = 1 To oDDj.IdxMax
						hshy = oDDj.JAR5064.HshOf(v)
						Dim Nxt0 As Boolean = True
						prev = 0
						For d = Dim1 To 1 Step -1
							e = Eordr(d)
							If prev = 0 Then
								x = Int(hshy / oDDj.Dims.dmk(d)) + 1
								prev = oDDj.Dims.dmk(d)
							Else
								x = Int(hshy / prev)
								x = hshy - x * prev
								prev = oDDj.Dims.dmk(d)
								x = Int(x / prev) + 1
							End If
							x = Math.Truncate(x)
							Vordr(d) = oStm.oDtb.DDe(e).SelIni - oStm.oDtb.DDe(e).xMin + 1 + x
							If oStm.SessionDTB.oSel.SelA(Vordr(d)) <> SelVal(d) Then Nxt0 = False 'This position of this index is negative
						Next
						If Nxt0 Then
							For d = 1 To Dim1
								wSel(Vordr(d)) = NewSval(d)
							Next
						End If
					Next
				' Returns without copying wSel back or recounting, after the flags have already
				' been raised above.
				Case EngineBit.CNJsDPY
					Exit Sub
				' The ent2D, ent3D and ent4D cases walk every map from 0 to MAPSnr0 and take
				' decoded zero-based coordinates from SidxsOf, so Valuz(d - 1) belongs to
				' dimension d.
				Case EngineBit.ent2D
					Dim jdx As ULong
					For i = 0 To oStm.oDtb.MAPSnr0
						For v = 1 To oDDj.IdxsMax(i)
							jdx = oDDj.JAR5T2Ds(i).HshOf(v)
							Dim Nxt0 As Boolean = True
							Dim Valuz() As Integer = oDDj.JAR5T2Ds(0).SidxsOf(jdx)
							For d = Dim1 To 1 Step -1
								e = Eordr(d)
								Vordr(d) = oStm.oDtb.DDe(e).SelIni - oStm.oDtb.DDe(e).xMin + 1 + Valuz(d - 1)
								If oStm.SessionDTB.oSel.SelA(Vordr(d)) <> SelVal(d) Then Nxt0 = False 'This position of this index is negative
							Next
							If Nxt0 Then
								For d = 1 To Dim1
									wSel(Vordr(d)) = NewSval(d)
								Next
							End If
						Next
					Next
				Case EngineBit.ent3D
					Dim jdx As ULong
					For i = 0 To oStm.oDtb.MAPSnr0
						For v = 1 To oDDj.IdxsMax(i)
							jdx = oDDj.JAR5T3Ds(i).HshOf(v)
							Dim Nxt0 As Boolean = True
							Dim Valuz() As Integer = oDDj.JAR5T3Ds(0).SidxsOf(jdx)
							For d = Dim1 To 1 Step -1
								e = Eordr(d)
								Vordr(d) = oStm.oDtb.DDe(e).SelIni - oStm.oDtb.DDe(e).xMin + 1 + Valuz(d - 1)
								If oStm.SessionDTB.oSel.SelA(Vordr(d)) <> SelVal(d) Then Nxt0 = False 'This position of this index is negative
							Next
							If Nxt0 Then
								For d = 1 To Dim1
									wSel(Vordr(d)) = NewSval(d)
								Next
							End If
						Next
					Next
				Case EngineBit.ent4D
					Dim jdx As ULong
					For i = 0 To oStm.oDtb.MAPSnr0
						For v = 1 To oDDj.IdxsMax(i)
							jdx = oDDj.JAR5T4Ds(i).HshOf(v)
							Dim Nxt0 As Boolean = True
							Dim Valuz() As Integer = oDDj.JAR5T4Ds(0).SidxsOf(jdx)
							For d = Dim1 To 1 Step -1
								e = Eordr(d)
								Vordr(d) = oStm.oDtb.DDe(e).SelIni - oStm.oDtb.DDe(e).xMin + 1 + Valuz(d - 1)
								If oStm.SessionDTB.oSel.SelA(Vordr(d)) <> SelVal(d) Then Nxt0 = False 'This position of this index is negative
							Next
							If Nxt0 Then
								For d = 1 To Dim1
									wSel(Vordr(d)) = NewSval(d)
								Next
							End If
						Next
					Next
			End Select
            ' Publishes all marks at once; SelA now holds NewSval on every coordinate of every
            ' accepted tuple.
            MyCopyMemory(oStm.SessionDTB.oSel.SelA, 1, wSel, 1, UBound(oStm.SessionDTB.oSel.SelA))
            ' For each dimension, Instat becomes the number of its slots holding the new flag,
            ' after the Instat of every displayed entity on the same tree is cleared.
            For d = 1 To Dim1
                Dim cnt0 As Integer = 0
                e = Eordr(d)
                'Ricalcolo degli elementi selezionati (Instat)
                For i = oStm.oDtb.DDe(e).SelIni + 1 To oStm.oDtb.DDe(e).SelEnd
                    If oStm.SessionDTB.oSel.SelA(i) = NewSval(d) Then cnt0 += 1
                Next
                For i = 1 To oStm.oDtb.DspEntNr
                    If oStm.oDtb.DDe(oStm.oDtb.DspEnt(i).DDe).Tree = oStm.oDtb.DDe(e).Tree Then
                        oStm.SessionDTB.oEnt(oStm.oDtb.DspEnt(i).DDe).Instat = 0
                    End If
                Next

                oStm.SessionDTB.oEnt(e).Instat = cnt0
                oStm.SessionDTB.oSel.SelSingIdx(e) = 0                  'missione 444
                ' SelSingIdx maps the single selected slot back to its item value, the inverse of
                ' the slot formula: slot 104 with SelIni = 100 and xMin = 1 gives 4. It stays 0
                ' when none or several are selected.
                If cnt0 = 1 Then                                        'missione 444
                    For i = oStm.oDtb.DDe(e).SelIni + 1 To oStm.oDtb.DDe(e).SelEnd
                        If oStm.SessionDTB.oSel.SelA(i) = NewSval(d) Then
                            oStm.SessionDTB.oSel.SelSingIdx(e) = i - oStm.oDtb.DDe(e).SelIni + oStm.oDtb.DDe(e).xMin - 1
                            Exit For
                        End If
                    Next
                End If

                ' Entities on tree 0 get their counts but are neither made SelEnt nor reported in
                ' ret.
                If oStm.oDtb.DDe(e).Tree = 0 Then Continue For
                oStm.SessionDTB.oSel.SelEnt = e
                SelSetArraysRel(oStm, True) 'Rebuild selected elements
                ' Reported elements are item values from xMin to xMax whose slot holds the tree's
                ' flag, re-read after SelSetArraysRel, and for which ExistsThisItem is true.
                If Not EntsIdxDone.Contains(oStm.oDtb.DDe(e).idx) Then
                    EntsIdxDone.Add(oStm.oDtb.DDe(e).idx)
                    Dim lstSel = New UserSelection With {.Mode = UserSelectionMode.add, .EntityIdx = oStm.oDtb.DDe(e).idx}
                    Dim tm = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(e).Tree)
                    For n = oStm.oDtb.DDe(e).xMin To oStm.oDtb.DDe(e).xMax
                        If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(e).SelIni - oStm.oDtb.DDe(e).xMin + 1 + n) = tm AndAlso
                                      ExistsThisItem(oStm, oStm.oDtb.DDe(e).idx, n) Then
                            lstSel.ElementsList.Add(New UserSelectionElement(n))
                        End If
                    Next
                    ret.Add(lstSel)
                End If
            Next
		Catch ex As Exception
			Err.Clear()
		End Try
	End Sub

    ''' <summary>
    ''' Counts every item of entity e as in the selection, and marks the entity used only when it
    ''' has at least one item.
    ''' </summary>
    Public Sub RedimArraysSub(oStm As oStmType, ByRef e As Short)                  'tolta da Select
        oStm.SessionDTB.oEnt(e).Instat = oStm.oDtb.DDe(e).ItemNr 'apro l'EX
        If oStm.oDtb.DDe(e).ItemNr > 0 Then oStm.oDtb.DDe(e).use = True Else oStm.oDtb.DDe(e).use = False
    End Sub

    ''' <summary>
    ''' Returns True only when entity went is above 10, has SelSet entries, and SelList has exactly
    ''' that many slots; SelList(1..r) then gets the stored idx values in SelSet order. Otherwise,
    ''' or on an exception, it returns ret as it stood.
    ''' </summary>
    Private Function SelListNoSort(oStm As oStmType, ByRef went As Short) As Boolean
		Dim ret As Boolean
		Dim fid As Short
		Dim ds As Integer
		Dim r As Integer
		Try
			' fid only records whether any entry matched; r counts the matches.
			If oStm.SessionDTB.oSel.SelSetNr <> 0 And went > 10 Then
				ret = False
				For ds = 1 To oStm.SessionDTB.oSel.SelSetNr
					If oStm.SessionDTB.oSel.SelSet(ds).ENT = went Then
						ret = True
						fid = -1
						r += 1
					End If
				Next
				If fid = 0 Then ret = False : Exit Function
				' SelList is rebuilt for SelEnt when it is missing or was built for another
				' entity, so the size check below uses the current entity's list.
				If IsNothing(oStm.SessionDTB.oSel.SelList) OrElse oStm.SessionDTB.oSel.SelListDDe <> oStm.SessionDTB.oSel.SelEnt Then
					SelListSet(oStm, oStm.SessionDTB.oSel.SelEnt)
				End If
				' A size mismatch gives up without writing SelList, leaving the caller to build
				' it.
				If IsNothing(oStm.SessionDTB.oSel.SelList) OrElse r <> UBound(oStm.SessionDTB.oSel.SelList) Then ret = False : Exit Function
				r = 0
				For ds = 1 To oStm.SessionDTB.oSel.SelSetNr
					If oStm.SessionDTB.oSel.SelSet(ds).ENT = went Then
						r += 1
						oStm.SessionDTB.oSel.SelList(r) = oStm.SessionDTB.oSel.SelSet(ds).idx
					End If
				Next
			End If
		Catch ex As Exception
		End Try
		Return ret
	End Function

#Region "Sel Rules"

	''' <summary>
	''' Builds a 1-based SelList from the selected items of SelEnt in cursor order, unless
	''' SelListNoSort has already supplied the stored order.
	''' </summary>
	Private Sub ShowListLMT(oStm As oStmType)
		Dim pos As Integer
		If SelListNoSort(oStm, oStm.SessionDTB.oSel.SelEnt) Then Exit Sub
        ReDim oStm.SessionDTB.oSel.SelList(oStm.oDtb.ENT(oStm.SessionDTB.oSel.SelEnt).GetItemNr())
        Call ENTindex(oStm, oStm.SessionDTB.oSel.SelEnt)
        oStm.oDtb.ENT(oStm.SessionDTB.oSel.SelEnt).MoveFirst(oStm)
        While oStm.SessionDTB.oEnt(oStm.SessionDTB.oSel.SelEnt).Sidx <> 0
            If SelStatusQuery(oStm, oStm.SessionDTB.oSel.SelEnt, oStm.SessionDTB.oEnt(oStm.SessionDTB.oSel.SelEnt).Sidx) Then
                pos += 1
                oStm.SessionDTB.oSel.SelList(pos) = oStm.SessionDTB.oEnt(oStm.SessionDTB.oSel.SelEnt).Sidx
            End If
            oStm.oDtb.ENT(oStm.SessionDTB.oSel.SelEnt).MoveNext(oStm)
        End While
        ' With no selected item SelList becomes Nothing; otherwise it is trimmed so that UBound
        ' equals the count.
        If pos = 0 Then oStm.SessionDTB.oSel.SelList = Nothing : Exit Sub
        If pos < oStm.oDtb.ENT(oStm.SessionDTB.oSel.SelEnt).GetItemNr() Then
            ReDim Preserve oStm.SessionDTB.oSel.SelList(pos)
        End If
    End Sub

	''' <summary>
	''' Same walk as ShowListLMT without the selection filter or the final trim, so slots past the
	''' last visited item stay 0 when the cursor yields fewer than GetItemNr items.
	''' </summary>
	Private Sub ShowListALL(oStm As oStmType)
		Dim pos As Integer
        ReDim oStm.SessionDTB.oSel.SelList(oStm.oDtb.ENT(oStm.SessionDTB.oSel.SelEnt).GetItemNr())
        ENTindex(oStm, oStm.SessionDTB.oSel.SelEnt)
        oStm.oDtb.ENT(oStm.SessionDTB.oSel.SelEnt).MoveFirst(oStm)
        While oStm.SessionDTB.oEnt(oStm.SessionDTB.oSel.SelEnt).Sidx <> 0
            pos += 1
            oStm.SessionDTB.oSel.SelList(pos) = oStm.SessionDTB.oEnt(oStm.SessionDTB.oSel.SelEnt).Sidx
            oStm.oDtb.ENT(oStm.SessionDTB.oSel.SelEnt).MoveNext(oStm)
        End While
    End Sub

	''' <summary>
	''' Phase 1 saves the rule entity's slots and Instat, then selects all its items by writing the
	''' tree's current flag into every slot. Phase 2 restores both and disposes the buffer. A second
	''' phase 2 in a row returns at once, so the snapshot is never restored twice.
	''' </summary>
	Public Sub A_Sel_Rules_Do_A(oStm As oStmType, ByRef wFase As Short)
		If IsNothing(oStm.SessionDTB.SelRules) Then
			oStm.SessionDTB.SelRules = New clsSelBuff(0)
		Else
			If oStm.SessionDTB.SelRules.wLastFase = 2 And wFase = 2 Then Exit Sub
		End If
		oStm.SessionDTB.SelRules.wLastFase = wFase
		Dim d As Integer
		Dim th As Short = CShort(oStm.oLay.RuleDDe)
		Dim tr As Short = oStm.oDtb.DDe(th).Tree
		Dim curFLG As Byte = oStm.SessionDTB.oSel.SelFlag(tr)
		Select Case wFase
			Case 1
				'Apre l'ent se chiuso
				oStm.SessionDTB.SelRules.Inst(0) = oStm.SessionDTB.oEnt(th).Instat
				' SelM is sized to SelEnd and indexed by the same slot numbers as SelA, so the
				' restore loop copies slot for slot.
				ReDim oStm.SessionDTB.SelRules.SelM(oStm.oDtb.DDe(th).SelEnd)
				For d = oStm.oDtb.DDe(th).SelIni + 1 To oStm.oDtb.DDe(th).SelEnd
					oStm.SessionDTB.SelRules.SelM(d) = oStm.SessionDTB.oSel.SelA(d)
					oStm.SessionDTB.oSel.SelA(d) = curFLG
				Next
				oStm.SessionDTB.oEnt(th).Instat = oStm.oDtb.DDe(th).ItemNr
			Case 2
				For d = oStm.oDtb.DDe(th).SelIni + 1 To oStm.oDtb.DDe(th).SelEnd
					oStm.SessionDTB.oSel.SelA(d) = oStm.SessionDTB.SelRules.SelM(d)
				Next
				oStm.SessionDTB.oEnt(th).Instat = oStm.SessionDTB.SelRules.Inst(0)
				oStm.SessionDTB.SelRules.Dispose()
		End Select
	End Sub

#End Region

#Region "Forecasted Values"
	''' <summary>
	''' Phase 1 snapshots SelA up to the highest SelEnd of entities 1 to 10, plus their Instat. For
	''' each of those entities it then selects every slot from the first up to the last one holding
	''' SelFlag(1). Phase 2 restores the snapshot and disposes the buffer, with the same
	''' repeated-phase-2 guard as A_Sel_Rules_Do_A.
	''' </summary>
	Public Sub A_Sel_Frcst_Do_A(oStm As oStmType, ByRef wFase As Short)
		Dim c As Short
		Dim h As Integer
		Dim d As Integer
		Dim f As Integer
		If IsNothing(oStm.SessionDTB.SelFrcst) Then
			oStm.SessionDTB.SelFrcst = New clsSelBuff(10)
		Else
			If oStm.SessionDTB.SelFrcst.wLastFase = 2 And wFase = 2 Then Exit Sub
		End If
		oStm.SessionDTB.SelFrcst.wLastFase = wFase
		Select Case wFase
			Case 1
				For c = 1 To 10
					If oStm.oDtb.DDe(c).SelEnd > h Then h = oStm.oDtb.DDe(c).SelEnd
					oStm.SessionDTB.SelFrcst.Inst(c) = oStm.SessionDTB.oEnt(c).Instat
				Next
				ReDim oStm.SessionDTB.SelFrcst.SelM(h)

				For d = 1 To h
					oStm.SessionDTB.SelFrcst.SelM(d) = oStm.SessionDTB.oSel.SelA(d)
				Next

				For c = 1 To 10
					If oStm.oDtb.DDe(c).SelEnd > 0 Then
						' Scanning down finds the last selected slot f, and each slot newly set up
						' to f adds one to Instat. Example: slots 101 to 105 with 102 and 104
						' selected give f = 104, set 101 and 103, and raise Instat by 2.
						For f = oStm.oDtb.DDe(c).SelEnd To oStm.oDtb.DDe(c).SelIni + 1 Step -1
							If oStm.SessionDTB.oSel.SelA(f) = oStm.SessionDTB.oSel.SelFlag(1) Then
								For d = oStm.oDtb.DDe(c).SelIni + 1 To f
									If oStm.SessionDTB.oSel.SelA(d) <> oStm.SessionDTB.oSel.SelFlag(1) Then
										oStm.SessionDTB.oSel.SelA(d) = oStm.SessionDTB.oSel.SelFlag(1)
										oStm.SessionDTB.oEnt(c).Instat = oStm.SessionDTB.oEnt(c).Instat + 1
									End If
								Next
								Exit For
							End If
						Next
					End If
				Next
			Case 2
				' Restores exactly the slots saved in phase 1, from 1 to UBound(SelM).
				For d = 1 To UBound(oStm.SessionDTB.SelFrcst.SelM)
					oStm.SessionDTB.oSel.SelA(d) = oStm.SessionDTB.SelFrcst.SelM(d)
				Next

				For c = 1 To 10
					oStm.SessionDTB.oEnt(c).Instat = oStm.SessionDTB.SelFrcst.Inst(c)
				Next
				oStm.SessionDTB.SelFrcst.Dispose()
		End Select
	End Sub

#End Region

#Region "Backtracking selection"

	''' <summary>
	''' Returns a selected item value of the entity behind screen entry e, or 0 when none is found.
	''' Period lookups through XelPeriods come first when G3period is 1 or 2. Entities 1, 7 and 6
	''' then fall back to the NEG list from LstEnd down; others scan it upward from LstIni + 1 only
	''' when G3noAll is set.
	''' </summary>
	Public Function SelNEGfirst(oStm As oStmType, ByRef e As Short) As Integer '20110729 rivisto con BtrLmtFutNEG
		Dim it As Integer
		Dim fnd As Boolean
		Dim lp As Integer
		Dim pk As Integer
		Dim ini As Integer
		Dim ret As Integer
		Dim th As Short = oStm.oDtb.EntTbl(oStm.SessionDTB.oScr.Ents(e).idx)
		Dim curFLG As Byte = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(th).Tree)
		ini = oStm.SessionDTB.oScr.Ents(e).LstIni + 1
		pk = oStm.SessionDTB.oScr.Ents(e).LstEnd
		ret = 0
		Dim per As String
		Dim hasPer As Boolean
		Dim r As Short
		' hasPer is set for entities 1, 7 and 6, and, when entity 7 has items, for entity 3 or any
		' entity linked in DDr with idxl = 7 and idxm = th.
		If oStm.SessionDTB.oScr.Ents(e).G3period = 1 OrElse oStm.SessionDTB.oScr.Ents(e).G3period = 2 Then
			hasPer = False
			fnd = False
			Select Case th
				Case 1, 7, 6
					hasPer = True
				Case Else
					If oStm.oDtb.DDe(7).ItemNr > 0 Then
						If th = 3 Then
							hasPer = True
						Else
							For r = 1 To oStm.oDtb.DDrNr
								If oStm.oDtb.DDr(r).idxl = 7 And oStm.oDtb.DDr(r).idxm = th Then
									hasPer = True
									Exit For
								End If
							Next
						End If
					End If
			End Select
			If hasPer Then
				' The key is a dash, th in two digits and 1, for example -071 for th = 7. Only a
				' positive it is used, and G3period = 2 steps it back by one item before the
				' selection test.
				per = "-" & th.ToString("00") & 1
				XelPeriods(oStm, per, True, it)
				If it > 0 Then
					If oStm.SessionDTB.oScr.Ents(e).G3period = 2 Then it -= 1
					If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(th).SelIni - oStm.oDtb.DDe(th).xMin + 1 + it) = curFLG Then fnd = True
					If fnd Then
						ret = it
						Return ret
					End If
				End If
			End If
		End If
		' For entities 1, 7 and 6 this block always returns: first it tries a period key ending in
		' G3period itself (th = 1 with G3period = 2 gives -012), then the NEG list from its end,
		' then 0.
		If Not fnd AndAlso oStm.SessionDTB.oScr.Ents(e).G3period <> 0 Then
			Select Case th
				Case 1, 7, 6
					fnd = False
					Select Case oStm.SessionDTB.oScr.Ents(e).G3period
						Case 1, 2
							per = "-" & th.ToString("00") & oStm.SessionDTB.oScr.Ents(e).G3period
							XelPeriods(oStm, per, True, it)
							If it > 0 AndAlso oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(th).SelIni - oStm.oDtb.DDe(th).xMin + 1 + it) = curFLG Then fnd = True
					End Select
					If fnd Then
						ret = it
						Return ret
					End If
					For lp = pk To ini Step -1
						If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(th).SelIni - oStm.oDtb.DDe(th).xMin + 1 + oStm.oLay.NEG(lp).idx) = curFLG Then
							ret = oStm.oLay.NEG(lp).idx
							Return ret
						End If
					Next
					Return ret
			End Select
		End If
		' Only other entities get here; with G3noAll set, the first selected NEG entry in list
		' order wins.
		If oStm.SessionDTB.oScr.Ents(e).G3noAll Then
			For lp = ini To pk
				If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(th).SelIni - oStm.oDtb.DDe(th).xMin + 1 + oStm.oLay.NEG(lp).idx) = curFLG Then
					ret = oStm.oLay.NEG(lp).idx
					Exit For
				End If
			Next
		End If
		Return ret
	End Function
#End Region

#End Region
End Module
