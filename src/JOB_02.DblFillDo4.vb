' Maps each key of a source dataview onto the keys of the job's target dataview, and stores one
' double per target field and layout block in shared dictionaries keyed by target key. GT1_Fill
' works through the layout blocks in two passes. The first pass handles plain blocks: it works out
' a time offset and picks GT1_FillDo1, GT1_FillDo2 or GT1_FillDo3. The second pass handles blocks
' that need QDR or RFT_TBY: it turns the offset into HsLag or TimeLagUse for GT1_FillDo4.
' DBL_FillDo4 builds source-to-target coordinate maps once per block, then decodes every target
' key into coordinates. DBL_FillDo4do turns those coordinates back into source coordinates and
' caches the last target and source lookups on the block.
Option Strict Off
Option Explicit On

Imports BEng.BEConst
Imports BEng.DbConst
Imports BEng.BEConst.CONSOLE
Imports BEng.DbConst.NODE
Imports BEng.DbConst.PROC_LOADING

Imports BoardUtilities
Imports Extreme.Mathematics
Imports Extreme.Statistics

Partial Public Module JOB_02
	
	Partial Class JLayClass
		
		'QUOTE - QUERY TARGET DATAVIEW
		
		'UNQUOTE
		
		Private Sub DBL_FillDo4(ByVal oLay As LayoutType, ByVal oDDv As DDvType, ByVal iBlkPointer As Short, ByVal oDDvTrueDims As DDvTypeDims, ByVal HsLag As Decimal, ByVal TimeLagUse As Boolean)

			' The arrays below are 1-based and indexed by source dimension, except PtrTrgToGiv,
			' which is indexed by target dimension. Slot 0 is unused. Each source dim is resolved
			' by the first of four tests that succeeds. The tests are a negative DDe, equal DDe, a
			' forward DDr relation and a reverse DDr relation. A dim that passes none keeps all
			' defaults, which DBL_FillDo4do reads as source coordinate 1.
			Dim PtrTrgToSgn(oDDv.Dims.nrd) As Boolean 'gestisce il segno per tradurre da sourceview a queryview
			Dim PtrTrgToSca(oDDv.Dims.nrd) As Short 'indica il dims nel dataview target - serve per determinare la loro posizione nella chiave
			Dim PtrTrgToPut(oDDv.Dims.nrd) As Short 'indica il dims in dtb.Dims - serve solo se segno e' <0 in PtrTrgToSgn
			Dim PtrTrgToPtD(oDDv.Dims.nrd) As Short 'indica il DDe in dtb.DDe - serve solo se segno e' <0 in PtrTrgToSgn
			Dim PtrTrgToOff(oDDv.Dims.nrd) As Short 'indica l'offset all'interno dell'entita' - serve solo se segno e' <0 in PtrTrgToSgn
			Dim PtrTrgToGiv(oDDvTgt.Dims.nrd) As Boolean 'serva a segnare gli elementi delle chiavi mancanti (gestione speciale)
			Dim ReferToBlk(oDDv.Dims.nrd) As Integer 'x gestire il ReferTo dell'entity-invoice
			Dim vSidxTgt As Integer()
			Dim IsCnj As Boolean
			Dim i, id As Short
			Dim FoundIt As Boolean
			Dim id1 As Short
			Dim id2 As Short
			' ReferToBlk pins a source coordinate to a fixed member taken from the block's
			' Job_ReferTo map. DBL_FillDo4do applies it ahead of every other mapping.
			For i = 1 To oDDv.Dims.nrd
				If oLay.Block(iBlkPointer + 1).IsRefTo <> 0 Then
					If oLay.Block(iBlkPointer + 1).Job_ReferTo.ContainsKey(oDDvTrueDims.DDe(i)) Then
						ReferToBlk(i) = oLay.Block(iBlkPointer + 1).Job_ReferTo(oDDvTrueDims.DDe(i)).Second
					End If
				End If
				FoundIt = False
				If Not FoundIt Then
					For id = 1 To oDDvTgt.Dims.nrd
						' A negative DDe marks a source dim that is not taken from the target. Its
						' sign is cleared in place, and this test does not depend on id, so the
						' loop leaves on its first pass. With Sca left at 0, the source coordinate
						' becomes 1.
						If oDDv.Dims.DDe(i) < 0 Then
							oDDv.Dims.DDe(i) = System.Math.Abs(oDDv.Dims.DDe(i))
							PtrTrgToSgn(i) = False 'gestisce il segno per tradurre da sourceview a queryview
							PtrTrgToSca(i) = 0 'indica il dims nel dataview target - serve per determinare la loro posizione nella chiave
							PtrTrgToPut(i) = 0 'indica il dims in dtb.Dims - serve solo se segno e' <0 in PtrTrgToSgn
							PtrTrgToPtD(i) = oDDv.Dims.DDe(i) 'indica il dims in dtb.Dims - serve solo se segno e' <0 in PtrTrgToSgn
							PtrTrgToOff(i) = 0
							PtrTrgToGiv(id) = True
							FoundIt = True
							Exit For
						End If
					Next
				End If
				' The two dataviews share the same dimension, so the target coordinate is copied
				' straight across (Put = 0).
				If Not FoundIt Then
					For id = 1 To oDDvTgt.Dims.nrd
						If oDDv.Dims.DDe(i) = oDDvTgt.Dims.DDe(id) Then
							PtrTrgToSgn(i) = True
							PtrTrgToSca(i) = id
							PtrTrgToPut(i) = 0
							PtrTrgToPtD(i) = oDDv.Dims.DDe(i) 'indica il dims in dtb.Dims - serve solo se segno e' <0 in PtrTrgToSgn
							PtrTrgToOff(i) = 0
							PtrTrgToGiv(id) = True
							FoundIt = True
							Exit For
						End If
					Next
				End If
				' A relation from the source dim's dmh to the target dim's dmh. Put keeps the
				' positive DDr index, Off keeps the relation offset, and PtD keeps the target
				' entity that DBL_FillDo4do will seek in.
				If Not FoundIt Then
					For id = 1 To oDDvTgt.Dims.nrd
						For id1 = 1 To oDtb.DDrNr
							If oDtb.DDr(id1).idxl = oDDv.Dims.dmh(i) AndAlso oDtb.DDr(id1).idxm = oDDvTgt.Dims.dmh(id) Then
								PtrTrgToSgn(i) = True
								PtrTrgToSca(i) = id
								PtrTrgToPut(i) = id1
								PtrTrgToPtD(i) = oDDvTgt.Dims.DDe(id) 'indica il dims in dtb.Dims - serve solo se segno e' <0 in PtrTrgToSgn
								PtrTrgToOff(i) = oDtb.DDr(id1).offs
								PtrTrgToGiv(id) = True
								FoundIt = True
								Exit For
							End If
						Next
						If FoundIt Then Exit For
					Next
				End If
				' Same as above with the relation read the other way round. The DDr index is
				' stored negated, so the two directions can be told apart. DBL_FillDo4do handles
				' both alike because it only tests for a nonzero value.
				If Not FoundIt Then
					For id = 1 To oDDvTgt.Dims.nrd
						For id1 = 1 To oDtb.DDrNr
							If oDtb.DDr(id1).idxl = oDDvTgt.Dims.dmh(id) AndAlso oDtb.DDr(id1).idxm = oDDv.Dims.dmh(i) Then
								PtrTrgToSgn(i) = True
								PtrTrgToSca(i) = id
								PtrTrgToPut(i) = -id1
								PtrTrgToPtD(i) = oDDvTgt.Dims.DDe(id) 'indica il dims in dtb.Dims - serve solo se segno e' <0 in PtrTrgToSgn
								PtrTrgToOff(i) = oDtb.DDr(id1).offs
								PtrTrgToGiv(id) = True
								FoundIt = True
								Exit For
							End If
						Next
						If FoundIt Then Exit For
					Next
				End If
			Next

			' The block's previous-key caches are sized here. Any earlier cached key therefore has
			' its contents reset to zeros before the fill loop starts.
			ReDim vSidxTgt(oDDvTgt.Dims.nrd)
			ReDim oLay.Block(iBlkPointer + 1).vSidxPre(oDDv.Dims.nrd)
			ReDim oLay.Block(iBlkPointer + 1).vSidxTgtPre(oDDvTgt.Dims.nrd)

			' In map mode (tenMode > 0), every map index from 0 to MAPSnr0 gets its own value and
			' key caches.
			If oDDvTgt.tenMode > 0 Then
				ReDim oLay.Block(iBlkPointer + 1).ThisValuePreTEN(oDtb.MAPSnr0)
				ReDim oLay.Block(iBlkPointer + 1).vSidxPreTEN(oDtb.MAPSnr0)
				ReDim oLay.Block(iBlkPointer + 1).vSidxTgtPreTEN(oDtb.MAPSnr0)
				For i = 0 To oDtb.MAPSnr0
					ReDim oLay.Block(iBlkPointer + 1).vSidxPreTEN(i)(oDDv.Dims.nrd)
					ReDim oLay.Block(iBlkPointer + 1).vSidxTgtPreTEN(i)(oDDvTgt.Dims.nrd)
				Next
			End If

			' The target key uses the 128-bit conjunction hash when the target has a CNJ whose
			' engine is JAR5128. Those branches then decode in Decimal; the others decode in
			' Double.
			IsCnj = oDDvTgt.CNJ > 0 AndAlso oDtb.DDj(oDDvTgt.CNJ).EngineBit = EngineBit.JAR5128Bit

			Select Case oDDv.EngineBit
				Case EngineBit.JAR5128Bit
					If IsCnj Then
						For Each Kv In BAR5128_DBL.Keys
							Dim DecVal01 As Decimal
							Dim DecVal02 As Decimal
							Dim DecVal03 As Decimal
							Dim Vtgt As Integer
							' Each packed key holds h_FLD_NR fields. Field i gets its own target
							' key, and the result is stored at field slot i of the block's array.
							For i = 0 To oDDvTgt.h_FLD_UB
								Vtgt = 0
								' With a single conjunction dim, the first coordinate is the
								' running field number, 1-based. Example: First = 2, h_FLD_NR =
								' 12, i = 3 gives 28.
								If nrjTgt = 1 Then
									Vtgt = Kv.First * oDDvTgt.h_FLD_NR + i + 1
									vSidxTgt(1) = Vtgt
								Else
									Vtgt = Kv.First * oDDvTgt.h_FLD_NR + i
									' HshOf turns the field number back into a combined
									' conjunction value. A result of -1 means no entry, so the
									' field is skipped and its slot is left untouched.
									DecVal02 = oDtb.DDj(oDDvTgt.CNJ).JAR5128.HshOf(Vtgt)
									If DecVal02 = -1 Then Continue For
									DecVal03 = 0
									' Splits the combined value into mixed-radix digits, from the
									' highest conjunction dim down. Each digit is shifted to be
									' 1-based. Example: dmkTgt(2) = 10, dmkTgt(1) = 1, value 37.
									' This gives trunc(37/10)+1 = 4 for dim 2. For dim 1 it gives
									' trunc((37 - 3*10)/1)+1 = 8. Only dims flagged in PtrTrgToGiv
									' receive the digit.
									For id2 = nrjTgt To 1 Step -1
										If DecVal03 = 0 Then
											DecVal01 = Math.Truncate(DecVal02 / dmkTgt(id2)) + 1
											DecVal03 = dmkTgt(id2)
										Else
											DecVal01 = Math.Truncate(DecVal02 / DecVal03)
											DecVal01 = DecVal02 - DecVal01 * DecVal03
											DecVal03 = dmkTgt(id2)
											DecVal01 = Math.Truncate(DecVal01 / DecVal03) + 1
										End If
										Vtgt = CInt(DecVal01)
										If PtrTrgToGiv(id2) Then
											vSidxTgt(id2) = Vtgt
										End If
									Next
								End If
								' The dims after the conjunction are decoded from Kv.Second in the
								' same way. The top dim is Second divided by its multiplier; each
								' lower dim is the remainder of the dim above divided by its own
								' multiplier, plus 1. Example: dmk(3) = 12, dmk(2) = 1, Second =
								' 29. This gives dim 3 = 3 and dim 2 = 29 - 24 + 1 = 6.
								For id2 = nrdTgt To nrjTgt + 1 Step -1
									If PtrTrgToGiv(id2) Then
										If id2 = nrdTgt Then
											DecVal01 = Math.Truncate(Kv.Second / dmkTgt(id2)) + 1
										Else
											DecVal01 = Math.Truncate((Kv.Second - Math.Truncate(Kv.Second / dmkTgt(id2 + 1)) * dmkTgt(id2 + 1)) / dmkTgt(id2)) + 1
										End If
										vSidxTgt(id2) = CInt(DecVal01)
									End If
								Next
								' The result list is 0-based by block, so iBlkPointer addresses
								' this block's slot. DBL_FillDo4do takes the 1-based block number,
								' iBlkPointer + 1.
								BAR5128_DBL(Kv)(iBlkPointer)(i) = DBL_FillDo4do(oStm, iBlkPointer + 1, oDDv, oDDvTgt.Dims.DDe, vSidxTgt, PtrTrgToSgn, PtrTrgToSca, PtrTrgToPut, PtrTrgToPtD, PtrTrgToOff, ReferToBlk, HsLag, TimeLagUse)
							Next
						Next
					Else
						' This branch has the same steps as the Decimal one above, done in Double,
						' and it reads the 64-bit conjunction hash.
						For Each Kv In BAR5128_DBL.Keys
							Dim DecVal01 As Double
							Dim DecVal02 As Double
							Dim DecVal03 As Double
							Dim Vtgt As Integer
							For i = 0 To oDDvTgt.h_FLD_UB
								Vtgt = 0
								If nrjTgt = 1 Then
									Vtgt = Kv.First * oDDvTgt.h_FLD_NR + i + 1
									vSidxTgt(1) = Vtgt
								Else
									Vtgt = Kv.First * oDDvTgt.h_FLD_NR + i
									DecVal02 = oDtb.DDj(oDDvTgt.CNJ).JAR5064.HshOf(Vtgt)
									If DecVal02 = -1 Then Continue For
									DecVal03 = 0
									For id2 = nrjTgt To 1 Step -1
										If DecVal03 = 0 Then
											DecVal01 = Math.Truncate(DecVal02 / CDbl(dmkTgt(id2))) + 1
											DecVal03 = CDbl(dmkTgt(id2))
										Else
											DecVal01 = Math.Truncate(DecVal02 / DecVal03)
											DecVal01 = DecVal02 - DecVal01 * DecVal03
											DecVal03 = CDbl(dmkTgt(id2))
											DecVal01 = Math.Truncate(DecVal01 / DecVal03) + 1
										End If
										Vtgt = CInt(DecVal01)
										If PtrTrgToGiv(id2) Then
											vSidxTgt(id2) = Vtgt
										End If
									Next
								End If
								For id2 = nrdTgt To nrjTgt + 1 Step -1
									If PtrTrgToGiv(id2) Then
										If id2 = nrdTgt Then
											DecVal01 = CDbl(Math.Truncate(Kv.Second / dmkTgt(id2)) + 1)
										Else
											DecVal01 = CDbl(Math.Truncate((Kv.Second - Math.Truncate(Kv.Second / dmkTgt(id2 + 1)) * dmkTgt(id2 + 1)) / dmkTgt(id2)) + 1)
										End If
										vSidxTgt(id2) = CInt(DecVal01)
									End If
								Next
								BAR5128_DBL(Kv)(iBlkPointer)(i) = DBL_FillDo4do(oStm, iBlkPointer + 1, oDDv, oDDvTgt.Dims.DDe, vSidxTgt, PtrTrgToSgn, PtrTrgToSca, PtrTrgToPut, PtrTrgToPtD, PtrTrgToOff, ReferToBlk, HsLag, TimeLagUse)
							Next
						Next
					End If

				Case EngineBit.JAR5064Bit
					' A 64-bit source key can still sit on a 128-bit conjunction. IsCnj chooses
					' the JAR5128 hash and Decimal arithmetic here too.
					If IsCnj Then
						For Each Kv In BAR5064_DBL.Keys
							Dim DecVal01 As Decimal
							Dim DecVal02 As Decimal
							Dim DecVal03 As Decimal
							Dim Vtgt As Integer
							For i = 0 To oDDvTgt.h_FLD_UB
								Vtgt = 0
								If nrjTgt = 1 Then
									Vtgt = Kv.First * oDDvTgt.h_FLD_NR + i + 1
									vSidxTgt(1) = Vtgt
								Else
									Vtgt = Kv.First * oDDvTgt.h_FLD_NR + i
									DecVal02 = oDtb.DDj(oDDvTgt.CNJ).JAR5128.HshOf(Vtgt)
									If DecVal02 = -1 Then Continue For
									DecVal03 = 0
									For id2 = nrjTgt To 1 Step -1
										If DecVal03 = 0 Then
											DecVal01 = Math.Truncate(DecVal02 / dmkTgt(id2)) + 1
											DecVal03 = dmkTgt(id2)
										Else
											DecVal01 = Math.Truncate(DecVal02 / DecVal03)
											DecVal01 = DecVal02 - DecVal01 * DecVal03
											DecVal03 = dmkTgt(id2)
											DecVal01 = Math.Truncate(DecVal01 / DecVal03) + 1
										End If
										Vtgt = CInt(DecVal01)
										If PtrTrgToGiv(id2) Then
											vSidxTgt(id2) = Vtgt
										End If
									Next
								End If
								For id2 = nrdTgt To nrjTgt + 1 Step -1
									If PtrTrgToGiv(id2) Then
										If id2 = nrdTgt Then
											DecVal01 = Math.Truncate(Kv.Second / dmkTgt(id2)) + 1
										Else
											DecVal01 = Math.Truncate((Kv.Second - Math.Truncate(Kv.Second / dmkTgt(id2 + 1)) * dmkTgt(id2 + 1)) / dmkTgt(id2)) + 1
										End If
										vSidxTgt(id2) = CInt(DecVal01)
									End If
								Next
								BAR5064_DBL(Kv)(iBlkPointer)(i) = DBL_FillDo4do(oStm, iBlkPointer + 1, oDDv, oDDvTgt.Dims.DDe, vSidxTgt, PtrTrgToSgn, PtrTrgToSca, PtrTrgToPut, PtrTrgToPtD, PtrTrgToOff, ReferToBlk, HsLag, TimeLagUse)
							Next
						Next
					Else
						For Each Kv In BAR5064_DBL.Keys
							Dim DecVal01 As Double
							Dim DecVal02 As Double
							Dim DecVal03 As Double
							Dim Vtgt As Integer
							For i = 0 To oDDvTgt.h_FLD_UB
								Vtgt = 0
								If nrjTgt = 1 Then
									Vtgt = Kv.First * oDDvTgt.h_FLD_NR + i + 1
									vSidxTgt(1) = Vtgt
								Else
									Vtgt = Kv.First * oDDvTgt.h_FLD_NR + i
									DecVal02 = oDtb.DDj(oDDvTgt.CNJ).JAR5064.HshOf(Vtgt)
									If DecVal02 = -1.0 Then Continue For
									DecVal03 = 0
									For id2 = nrjTgt To 1 Step -1
										If DecVal03 = 0 Then
											DecVal01 = Math.Truncate(DecVal02 / CDbl(dmkTgt(id2))) + 1
											DecVal03 = CDbl(dmkTgt(id2))
										Else
											DecVal01 = Math.Truncate(DecVal02 / DecVal03)
											DecVal01 = DecVal02 - DecVal01 * DecVal03
											DecVal03 = CDbl(dmkTgt(id2))
											DecVal01 = Math.Truncate(DecVal01 / DecVal03) + 1
										End If
										Vtgt = CInt(DecVal01)
										If PtrTrgToGiv(id2) Then
											vSidxTgt(id2) = Vtgt
										End If
									Next
								End If
								For id2 = nrdTgt To nrjTgt + 1 Step -1
									If PtrTrgToGiv(id2) Then
										If id2 = nrdTgt Then
											DecVal01 = Math.Truncate(Kv.Second / CDbl(dmkTgt(id2))) + 1
										Else
											DecVal01 = Math.Truncate((Kv.Second - Math.Truncate(Kv.Second / CDbl(dmkTgt(id2 + 1))) * CDbl(dmkTgt(id2 + 1))) / CDbl(dmkTgt(id2))) + 1
										End If
										vSidxTgt(id2) = CInt(DecVal01)
									End If
								Next
								BAR5064_DBL(Kv)(iBlkPointer)(i) = DBL_FillDo4do(oStm, iBlkPointer + 1, oDDv, oDDvTgt.Dims.DDe, vSidxTgt, PtrTrgToSgn, PtrTrgToSca, PtrTrgToPut, PtrTrgToPtD, PtrTrgToOff, ReferToBlk, HsLag, TimeLagUse)
							Next
						Next
					End If

				' Other engines are handled one map at a time by TEN_FillDo4iMap. It gets the same
				' coordinate maps plus PtrTrgToGiv.
				Case Else
					For i = 0 To oDDv.oDtb.MAPSnr0
						TEN_FillDo4iMap(i, oStm, iBlkPointer, oDDv, oDDvTgt.Dims.DDe, vSidxTgt, PtrTrgToGiv, PtrTrgToSgn, PtrTrgToSca, PtrTrgToPut, PtrTrgToPtD, PtrTrgToOff, ReferToBlk, HsLag, TimeLagUse)
					Next
			End Select


		End Sub

		''' <summary>
		''' Returns the source value for one decoded target key. Two caches on the block keep
		''' repeated work down. A target key equal to the previous one returns the stored value
		''' straight away. A source key equal to the previous one skips GetValueFromSidxesSTD_DBL.
		''' </summary>
		Private Function DBL_FillDo4do(ByVal oStm As oStmType, ByVal iBlk As Short, ByVal oDDv As DDvType, ByVal DDeTgt As Short(), ByVal vSidxTgt As Integer(), _
							   ByVal RelsToTgtBol() As Boolean, ByVal RelsToTgtPtr() As Short, ByVal RelsToTgtRel() As Short, ByVal RelsToTgtDDe() As Short, ByVal RelsToTgtOff() As Short, ByVal ReferToBlk() As Integer, ByVal HsLag As Decimal, ByVal TimeLagUse As Boolean) As Double

			Dim value As Double
			Dim vSidxSrc(oDDv.Dims.nrd) As Integer
			' vSidxTgt is reused by the caller, so the previous key is kept in the block's own
			' array by copying.
			If vSidxTgt.SequenceEqual(oLay.Block(iBlk).vSidxTgtPre) Then
				Return oStm.oLay.Block(iBlk).ThisValueTypedPre_DBL
			End If
			MyCopyMemory(Of Integer)(oLay.Block(iBlk).vSidxTgtPre, 0, vSidxTgt, 0, vSidxTgt.Length)
			For i = 1 To oDDv.Dims.nrd
				' The precedence is: a fixed ReferTo member, then the default coordinate 1 for
				' unmapped dims, then a direct copy or a relation lookup.
				If ReferToBlk(i) <> 0 Then
					vSidxSrc(i) = ReferToBlk(i)
				ElseIf RelsToTgtPtr(i) = 0 Then
					vSidxSrc(i) = 1
				ElseIf RelsToTgtBol(i) Then
					If RelsToTgtRel(i) = 0 Then
						vSidxSrc(i) = vSidxTgt(RelsToTgtPtr(i))
					Else
						' A relation is resolved by seeking the target member in the related
						' entity and then reading the member stored at the relation offset.
						oDtb.ENT(RelsToTgtDDe(i)).BIdxSeek(oStm, vSidxTgt(RelsToTgtPtr(i)))
						' Every early return caches a result of 0 together with the partly filled
						' source key. The next call with the same target key then returns 0
						' without searching again.
						If oStm.SessionDTB.oEnt(RelsToTgtDDe(i)).NoMatch Then
							' If the related member is missing, the function returns 0, and that 0 is
							' cached for this target.
							oStm.oLay.Block(iBlk).vSidxPre = vSidxSrc
							oStm.oLay.Block(iBlk).ThisValueTypedPre_DBL = value
							Return value
						End If
						vSidxSrc(i) = oDtb.ENT(RelsToTgtDDe(i)).B_RelMoreGet(oStm, RelsToTgtOff(i))
						' A related member of 0 means no link, so the value is 0.
						If vSidxSrc(i) = 0 Then
							oStm.oLay.Block(iBlk).vSidxPre = vSidxSrc
							oStm.oLay.Block(iBlk).ThisValueTypedPre_DBL = value
							Return value
						End If
					End If
				End If
			Next
			' applico eventuale lag per virtuale time con mapsn>0
			If TimeLagUse Then
				' When TimeLagUse is set, the HsLag passed in is replaced by a lag looked up for
				' the source's time coordinate, which is its last dim. A missing lag or a lag of 0
				' makes the value 0.
				HsLag = 0
				Dim ErrLag As Boolean = False
				Dim tmpI32 As Integer = vSidxSrc(oDDv.Dims.nrd)
				If Not TimeLag.ContainsKey(tmpI32) Then
					ErrLag = True
				ElseIf TimeLag(tmpI32) = 0 Then
					ErrLag = True
				End If
				If ErrLag Then
					oStm.oLay.Block(iBlk).vSidxPre = vSidxSrc
					oStm.oLay.Block(iBlk).ThisValueTypedPre_DBL = value
					Return value
				End If
				' The lag is negated so the lookup moves back in time. Example: lag 12 gives -12.
				HsLag = CDec(-TimeLag(tmpI32))
			End If
			' The lag shifts only the last (time) coordinate. Example: time member 30 with HsLag
			' -12 reads member 18.
			If HsLag <> 0 Then
				vSidxSrc(oDDv.Dims.nrd) += HsLag
			End If

			' Only a source key that differs from the previous one reaches the data store.
			' vSidxSrc is a new array on each call, so keeping its reference as the cache is
			' enough.
			If Not vSidxSrc.SequenceEqual(oStm.oLay.Block(iBlk).vSidxPre) Then
				oStm.oLay.Block(iBlk).vSidxPre = vSidxSrc
				oStm.oLay.Block(iBlk).ThisValueTypedPre_DBL = GetValueFromSidxesSTD_DBL(oDtb, oDDv, vSidxSrc)
			End If
			Return oStm.oLay.Block(iBlk).ThisValueTypedPre_DBL

		End Function


		''' <summary>
		''' Expands one packed record into a dense array with one double per field. The record's
		''' bitmask flags the fields that are present, and vals holds only those fields, in order.
		''' Example: bits 1,0,1 with vals {5,7} gives {5,0,7}. A typ outside 1 to 4 returns all
		''' zeros.
		''' </summary>
		Private Function DBL_FillValsD(ByVal oDDv As DDvType, ByVal b5pos As Long) As Double()
			Dim value(oDDv.h_FLD_UB) As Double
			Dim k As Short
			Dim kk As Short = -1
			Select Case oDDv.typ
				Case 1
					With oDDv.BAR5lstS(b5pos)
						Dim btarr As BitArray = .BitArr
						For k = 0 To oDDv.h_FLD_NR - 1
							If btarr(k) Then
								kk += 1
								value(k) = .vals(kk)
							End If
						Next
					End With
				Case 2
					With oDDv.BAR5lstD(b5pos)
						Dim btarr As BitArray = .BitArr
						For k = 0 To oDDv.h_FLD_NR - 1
							If btarr(k) Then
								kk += 1
								value(k) = .vals(kk)
							End If
						Next
					End With

				Case 3
					With oDDv.BAR5lstI(b5pos)
						' The integer variant stores raw bits, so a BitArray is built from them.
						Dim btarr As New BitArray(.bits)
						For k = 0 To oDDv.h_FLD_NR - 1
							If btarr(k) Then
								kk += 1
								value(k) = .vals(kk)
							End If
						Next
					End With

				Case 4
					With oDDv.BAR5lstC(b5pos)
						Dim btarr As BitArray = .BitArr
						For k = 0 To oDDv.h_FLD_NR - 1
							If btarr(k) Then
								kk += 1
								' Currency values are stored scaled by 10000 and are divided back
								' here.
								value(k) = CDbl(.vals(kk) / 10000)
							End If
						Next
					End With
			End Select
			Return value
		End Function

#Region "GT1 Version"

		''' <summary>
		''' Fills every layout block with a DDv. Plain blocks are filled first and blocks needing
		''' QDR or RFT_TBY afterwards, so the second group runs only after every plain block is
		''' done.
		''' </summary>
		Public Sub GT1_Fill(ByVal oStm As oStmType)

			Dim iBlk As Short

			Dim oDDv As DDvType

			For iBlk = 1 To oLay.BlockNr
				'di sopra indica direttamente qual 'e' la fact in cui, iDDv=0 indica solo che c'e' un blocco base (vedi anche read dei dati--
				If oLay.Block(iBlk).DDv > 0 Then

					'non tutte le target hanno un RelTim, ma se non ce li ha non hanno neanche la source base
					'e viceversa la source base non puo' non avere un target con ReltTim, quindi non si verificano casi particolari
					If oLay.Block(iBlk).Job_QDR_Needed Then Continue For
					If oLay.Block(iBlk).Job_RFT_TBY Then Continue For
					oDDv = oLay.Block(iBlk).oDDv

					'NUOVA GESTIONE CONCORRENZA =============================
					Try
						' Reader registration on shared source dataviews. The job's own target
						' dataview and virtual blocks are not registered. The code waits on
						' SLK_WRITING unless entries are being saved, then counts itself in and
						' resets SLK_READING.
						If Not oLay.Block(iBlk).IsVirtual AndAlso oDDv.iDDv <> oStm.SessionDTB.oJob.JOBtargetDDv Then
							If Not oLay.EntrySaving Then oDDv.SLK_WRITING.WaitOne()

							SyncLock oDDv.SLK_DDV_COUNTERS
								oDDv.SLK_READING.Reset()
								oDDv.SLK_READING_COUNTER += 1
							End SyncLock
						End If


						' i32OffsetSrc is counted in time periods. RelativeTime moves back by 1
						' and RelativeData by a full year of nrPyear periods. A nonzero pyear adds
						' another year, and the block's own offset is added last. offsPrg counts
						' year steps on a custom compliant time entity.
						Dim i32OffsetSrc As Integer = 0
						Dim offsPrg As Short = 0

						Dim okFill As Boolean = True
						' Virtual blocks that are not time-based keep offset 0 and therefore get a
						' plain copy.
						If oLay.Block(iBlk).IsVirtual Then
							okFill = oLay.Block(iBlk).IsVirtualTime  ' con virtuali di tipo time riempio comunque il blocco
						End If
						If okFill Then
							Dim oDDvNrPY As Integer = oDDv.nrPyear
							Select Case oLay.Block(iBlk).BlockFunction
								Case LayoutBlockType.RelativeTimeBlock
									i32OffsetSrc += -1
								Case LayoutBlockType.RelativeDataBlock
									i32OffsetSrc += -oDDvNrPY
									If oStm.oDtb.DDe(oDDv.time).CustomTimeEntity.Compliant Then offsPrg = 1
							End Select
							If oLay.Block(iBlk).pyear <> 0 Then
								i32OffsetSrc += -oDDvNrPY
								If oStm.oDtb.DDe(oDDv.time).CustomTimeEntity.Compliant Then offsPrg += 1
							End If
							i32OffsetSrc += oLay.Block(iBlk).offset
						End If

						' The Finally clause still runs after Continue For, so the reader count is
						' always released.
						If i32OffsetSrc = 0 Then
							GT1_FillDo1(oDDv, iBlk - 1) 'se non ci sono Current, Relative o modifiers
							Continue For
						ElseIf offsPrg > 0 Then
							GT1_FillDo2(oDDv, iBlk - 1)
							Continue For
						End If

						' In non-map mode the period offset is scaled by the last target dim's
						' multiplier. Example: -12 periods with multiplier 1 stays -12.
						If oDDv.tenMode = 0 Then
							i32OffsetSrc = CInt(CDec(i32OffsetSrc) * oDDv.Dims.dmk(nrdTgt))
						End If
						GT1_FillDo3(oDDv, iBlk - 1, i32OffsetSrc)

					Finally
						'NUOVA GESTIONE CONCORRENZA =============================
						If Not oLay.Block(iBlk).IsVirtual AndAlso oDDv.iDDv <> oStm.SessionDTB.oJob.JOBtargetDDv Then

							' The counter is clamped at 0, and SLK_READING is set again only when
							' the last reader leaves.
							SyncLock oDDv.SLK_DDV_COUNTERS
								oDDv.SLK_READING_COUNTER = Math.Max(0, oDDv.SLK_READING_COUNTER - 1)
								If oDDv.SLK_READING_COUNTER = 0 Then
									oDDv.SLK_READING.Set()
								End If
							End SyncLock

						End If
					End Try

				End If
			Next iBlk

			Dim oDDvTrueDims As DDvTypeDims
			Dim HsLag As Decimal
			Dim TimeLagUse As Boolean
			' Second pass: only blocks needing QDR or RFT_TBY get past this point. Their
			' coordinate maps are built against the block's own true dims.
			For iBlk = 1 To oLay.BlockNr
				If oLay.Block(iBlk).DDv <= 0 Then Continue For
				oDDv = oLay.Block(iBlk).oDDv
				Try
					If oLay.Block(iBlk).Job_QDR_Needed OrElse oLay.Block(iBlk).Job_RFT_TBY Then
						oDDvTrueDims = oDtb.DDv(oLay.Block(iBlk).DDv).Dims
						Dim i32OffsetSrc As Integer = 0
						Dim offsPrg As Short = 0
						HsLag = 0
						TimeLagUse = False
						If Not oLay.Block(iBlk).IsVirtual Then
							' The period offset is computed only when the source's last dim has a
							' DDe of at most 10. Otherwise HsLag stays 0.
							If oDDv.Dims.DDe(oDDv.Dims.nrd) <= 10 Then
								Dim oDDvNrPY As Integer = oDDv.nrPyear
								Select Case oLay.Block(iBlk).BlockFunction
									Case LayoutBlockType.RelativeTimeBlock
										i32OffsetSrc += -1
									Case LayoutBlockType.RelativeDataBlock
										i32OffsetSrc += -oDDvNrPY
										If oStm.oDtb.DDe(oDDv.time).CustomTimeEntity.Compliant Then offsPrg = 1
								End Select
								If oLay.Block(iBlk).pyear <> 0 Then
									i32OffsetSrc += -oDDvNrPY
									If oStm.oDtb.DDe(oDDv.time).CustomTimeEntity.Compliant Then offsPrg += 1
								End If
								i32OffsetSrc += oLay.Block(iBlk).offset
							End If

							' A zero offset means no shift. A custom compliant year step defers to
							' the per-member TimeLag table. Any other offset becomes a fixed shift
							' scaled by the last dim's multiplier.
							If i32OffsetSrc = 0 Then ' non cambia
								HsLag = 0
								TimeLagUse = False
							ElseIf offsPrg > 0 Then
								HsLag = 0
								TimeLagUse = True
							Else
								HsLag = CDec(i32OffsetSrc) * oDDv.Dims.dmk(oDDv.Dims.nrd)
								TimeLagUse = False
							End If
						End If
						GT1_FillDo4(oLay, oDDv, iBlk - 1, oDDvTrueDims, HsLag, TimeLagUse)
					Else
						Continue For
					End If
				Finally
					' Restores every dim sign of the dataview to non-negative, even when the block
					' is skipped by Continue For or the fill throws. DBL_FillDo4 reads negative
					' DDe values as markers, so they must not carry over to other blocks.
					For isid As Short = 1 To oDDv.Dims.nrd
						oDDv.Dims.DDe(isid) = System.Math.Abs(oDDv.Dims.DDe(isid))
					Next
				End Try
			Next

		End Sub


		''' <summary>
		''' Copies a block's source values unchanged into the GT1 dictionaries. Only keys that pass
		''' both status tests are copied, and a key's list is created the first time it is seen.
		''' </summary>
		Private Sub GT1_FillDo1(ByVal oDDv As DDvType, ByVal iBlkPointer As Short)

			Dim Kdbl As TypedPairFast(Of Integer, Decimal)
			Dim KdblL As List(Of BAR5dataType())
			Dim Kdou As TypedPairFast(Of Integer, Double)
			Dim KdouL As List(Of BAR5dataType())

			Select Case oDDv.EngineBit

				Case EngineBit.JAR5128Bit

					For i As Integer = 0 To oDDv.BAR5128.Count - 1
						Kdbl = oDDv.BAR5128.tpKeys(i)

						'If it is InStat_H AND has been modified (immission) by M4 or higher, add it to dictionaries
						If InstatH(Kdbl.Second) AndAlso JarrModListTgt(Kdbl.First).InStatus Then

							' A new key gets one list entry per layout block. The entry is Nothing
							' for blocks without a DDv and a field array otherwise. List index
							' iBlkPointer therefore matches block iBlkPointer + 1.
							If Not BAR5128_GT1.ContainsKey(Kdbl) Then
								KdblL = New List(Of BAR5dataType())
								For i1 As Short = 1 To oLay.BlockNr
									If oLay.Block(i1).DDv = 0 Then
										KdblL.Add(Nothing)
									Else
										Dim BAR5list(oDDvTgt.h_FLD_UB) As BAR5dataType
										KdblL.Add(BAR5list)
									End If
								Next
								BAR5128_GT1.Add(Kdbl, KdblL)
							End If

							BAR5128_GT1(Kdbl)(iBlkPointer) = GT1_FillValsD(oDDv, oDDv.BAR5128(Kdbl))
						End If

					Next

				Case EngineBit.JAR5064Bit

					For i As Integer = 0 To oDDv.BAR5064.Count - 1
						Kdou = oDDv.BAR5064.tpKeys(i)

						If InstatH(Kdou.Second) AndAlso JarrModListTgt(Kdou.First).InStatus Then
							If Not BAR5064_GT1.ContainsKey(Kdou) Then
								KdouL = New List(Of BAR5dataType())
								For i1 As Short = 1 To oLay.BlockNr
									If oLay.Block(i1).DDv = 0 Then
										KdouL.Add(Nothing)
									Else
										Dim BAR5list(oDDvTgt.h_FLD_UB) As BAR5dataType
										KdouL.Add(BAR5list)
									End If
								Next
								BAR5064_GT1.Add(Kdou, KdouL)
							End If
							BAR5064_GT1(Kdou)(iBlkPointer) = GT1_FillValsD(oDDv, oDDv.BAR5064(Kdou))
						End If

					Next

				' Other engines run one task per map. With ThreadsOneByOne each task is awaited as
				' it starts; otherwise all tasks are awaited together.
				Case Else
					Dim oTasks(oDDv.oDtb.MAPSnr0) As Task
					For i = 0 To oDDv.oDtb.MAPSnr0
						oTasks(i) = TEN_FillDo1(i, oDDv, iBlkPointer)
						If ThreadsOneByOne Then oTasks(i).Wait()
					Next
					If Not ThreadsOneByOne Then Task.WaitAll(oTasks)
			End Select

		End Sub
#End Region

	End Class

End Module
