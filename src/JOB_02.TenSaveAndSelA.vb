' Copies values from the source blocks of a layout into the target data view oDDvTgt, one map at a
' time. SelA walks the layout blocks that have a data view. It sends a block to SelADo1 when the
' block's time axes match the target's one for one, and otherwise to SelADo4, which first builds a
' per-axis mapping to the target. Both start one task per map index 0..MAPSnr0; the tasks run one
' after another when ThreadsOneByOne is set and are otherwise awaited together. TEN_SaveiMap takes
' what BAR5TEN(iMap0) holds for one map and writes it into the target's pages, storing only the
' nonzero selected fields in packed chapters.
Imports BEng.BEGlobals
Imports BEng.DEFG
Imports BEng.DEFS
Imports BEng.DEFV
Imports BEng.DEFA
Imports BoardSharedStructures
Imports BEng.COMMON_TYPES_D
Imports TYPES_DB
Imports TYPES_Layout
Imports BEng.Z_Test
Imports BEng.COMMON_TYPES_NET
Imports BEng.COMMON_TYPES_VB
Imports BEng.FUNC_CONV_BB
Imports System.IO.Compression
Imports System.Numerics
Imports System.Windows
Imports Beam
Imports ValetobjectNeedsToBeConverted
Imports System.ServiceModel
Imports BoardAdapters
Imports System.ServiceModel.Description
Imports BoardSilverlightSharedStructures

Partial Public Module JOB_02


	Partial Public Class JLayClass

		''' <summary>
		''' Writes every key held in BAR5TEN(iMap0) into a page of the target view for map iMap0.
		''' bTgt1 picks which value array of each chapter list is written: index 1 when Aligning,
		''' index 0 when JoinOrPatternMode, else bTgt0. With Aligning, EqConstant or
		''' JoinOrPatternMode every field may be written; otherwise only fields whose SelJ entry is
		''' nonzero.
		''' </summary>
		Private Sub TEN_SaveiMap(ByVal iMap0 As Short, ByVal Aligning As Boolean, ByVal EqConstant As Boolean, ByVal JoinOrPatternMode As Boolean)
			Dim oDDv As TYPES_DB.DDvType = oDDvTgt
			Dim Inobol As Boolean
			Dim rgValue() As Double
			Dim JarrModList() As Byte
			Dim vHigh As Integer
			Dim iHvect As Integer
			Dim i As Integer
			' When all four conditions hold, every field written below is also mirrored into the
			' object returned by ClusterModule.GetMyBitsAndValues, with Bits(i) set and wrecX(i)
			' given the value.
			Dim DelayCC As Boolean = (oStm.oDtb.iSlave AndAlso iSlaveData.DataProvider AndAlso oDDv.iBiggest AndAlso Not oDDv.tmpLocalCube)
			' A non-empty variance list makes the Single and Double branches also hand the page to
			' the *_VAR setters.
			Dim Varianza As Boolean = (oDDv.tenVarianceList.Count > 0)
			Dim bTgt1 As Short = bTgt0
			If (Aligning) Then bTgt1 = 1 Else If (JoinOrPatternMode) Then bTgt1 = 0
			Dim EqAbsolute As Boolean = (Aligning OrElse EqConstant OrElse JoinOrPatternMode)

			' Each key maps chapter numbers iH to a list of value arrays, one per target choice.
			For Each AKey As UInt32() In BAR5TEN(iMap0).Keys
				Dim IgnoreDIC As Boolean
				Dim AVal As UInt32
				' Each key owns a page number. An existing entry means the page exists and is
				' loaded. Otherwise the next number is the dictionary count (three entries give
				' page 3), and a fresh empty page is built.
				If oDDv.BAR5TEN.tenDICS(iMap0).ContainsKey(AKey) = True Then
					AVal = oDDv.BAR5TEN.tenDICS(iMap0)(AKey)
					IgnoreDIC = True
				Else
					AVal = oDDv.BAR5TEN.tenDICS(iMap0).Count
					oDDv.BAR5TEN.tenDICS(iMap0).Add(AKey, AVal)
					IgnoreDIC = False
				End If
				' Pag0 packs page and view as AVal*10000 + iDDv, e.g. page 3 of view 12 gives
				' 30012. TryAdd leaves a page that is already queued as it is.
				Dim Pag0 As UInt64 = AVal * 10000 + oDDv.iDDv
				oStm.SessionDTB.tenPagesToAlign(iMap0).TryAdd(Pag0, 0)
				' typ picks the value width: 1 stores Single, 2 and 4 store Double, 3 stores
				' Short; 5, 6 and 7 write nothing.
				Select Case oDDv.typ

					Case 1
						Dim oPagS As BAR5TENpageTypeS
						If IgnoreDIC = True Then oPagS = oDDv.BAR5TEN.PageGet_S(iMap0, AVal, Nothing) Else oPagS = New BAR5TENpageTypeS(oDDv.h_FLD_NR)
						Dim oPagSVar As BAR5TENpageTypeS
						' Obtained from oPagS before the chapter loop changes it, and handed
						' together with the updated page to PageSet_S_VAR.
						If Varianza = True Then oPagSVar = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_S(oPagS)
						Dim oCPTR As Dictionary(Of Integer, List(Of Double())) = BAR5TEN(iMap0)(AKey)
						For Each iH As Integer In oCPTR.Keys
							rgValue = oCPTR(iH)(bTgt1)
							' JarrModList is loaded only when not EqAbsolute. The OrElse tests
							' below short-circuit on EqAbsolute, so the array is never indexed in
							' that case.
							If Not EqAbsolute Then JarrModList = JarrModListTgtTEN(iMap0)(iH).SelJ
							' A chapter holds one bit per field plus a packed vals array with only
							' the values of set bits, in field order.
							If oPagS.cptr.ContainsKey(iH) = False Then
								Dim nBit As New BitArray(oDDv.h_FLD_NR)
								iHvect = -1
								For i = 0 To oDDv.h_FLD_UB
									Inobol = (EqAbsolute OrElse JarrModList(i) <> 0)
									nBit(i) = Inobol AndAlso rgValue(i) <> 0
									' Subtracting a True bit adds 1, since True is -1 in VB, so
									' iHvect ends at the count of set bits minus one, which is the
									' upper bound nVect needs. For example, values {0,5,0,7} with
									' all fields eligible set bits 1 and 3 and leave iHvect = 1,
									' giving nVect {5,7}.
									iHvect -= nBit(i)
								Next
								' If no field is both eligible and nonzero, iHvect stays at -1 and
								' no chapter is added for iH.
								If iHvect <> -1 Then
									Dim nVect((iHvect)) As Single
									iHvect = -1
									vHigh = -1
									For i = 0 To oDDvTgt.h_FLD_UB
										If nBit(i) = True Then
											iHvect = iHvect + 1
											nVect(iHvect) = CType(rgValue(i), Single)
											If DelayCC = True Then
												Dim oBit As BEng.WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, oDDv, iMap0, AKey, iH, Nothing)
												oBit.Bits(i) = True
												oBit.wrecX(i) = rgValue(i)
											End If
										End If
									Next
									Dim nCHAPTER As New BAR5TENchapterTypeS(nBit, nVect)
									oPagS.cptr.Add(iH, nCHAPTER)
								End If
							Else
								' Merges into an existing chapter. iHvect tracks the position in
								' vals of field i, so values of set bits are overwritten (a zero
								' is stored and the bit stays set) and new nonzero fields are
								' inserted in place.
								Dim oCHAPTER As BAR5TENchapterTypeS = oPagS.cptr(iH)
								Dim oCHAPTERbit As BitArray = oCHAPTER.bits
								iHvect = -1
								vHigh = -1
								For i = 0 To oDDv.h_FLD_UB
									Inobol = (EqAbsolute OrElse JarrModList(i) <> 0)
									If oCHAPTERbit(i) = True Then
										iHvect = iHvect + 1
										If Inobol = True Then
											oCHAPTER.vals(iHvect) = CType(rgValue(i), Single)
											If DelayCC = True Then
												Dim oBit As BEng.WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, oDDv, iMap0, AKey, iH, Nothing)
												oBit.Bits(i) = True
												oBit.wrecX(i) = rgValue(i)
											End If
										End If
									Else
										If Inobol = True AndAlso rgValue(i) <> 0 Then
											oCHAPTERbit(i) = True
											iHvect = iHvect + 1
											' ReDim Preserve to upper bound Length grows vals by
											' one, then Array.Copy shifts the tail right to open
											' slot iHvect. For example, bits on fields 1 and 3
											' with vals {5,7} and a new 3 on field 2 give {5,7,0},
											' then {5,7,7}, then {5,3,7}.
											ReDim Preserve oCHAPTER.vals(oCHAPTER.vals.Length)
											Array.Copy(oCHAPTER.vals, iHvect, oCHAPTER.vals, iHvect + 1, oCHAPTER.vals.Length - iHvect - 1)
											oCHAPTER.vals(iHvect) = CType(rgValue(i), Single)
											If DelayCC = True Then
												Dim oBit As BEng.WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, oDDv, iMap0, AKey, iH, Nothing)
												oBit.Bits(i) = True
												oBit.wrecX(i) = rgValue(i)
											End If
										End If
									End If
								Next
							End If
						Next
						' The page is written back only after every chapter of this key has been
						' merged.
						oDDv.BAR5TEN.PageSet_S(iMap0, AVal, oPagS, False)
						If Varianza = True Then oDDv.BAR5TEN.PageSet_S_VAR(iMap0, oPagSVar, oPagS, AKey)

					Case 2, 4 'HBmp Or Tmp
						Dim oPagD As BAR5TENpageTypeD
						' Same steps as the Single branch, with the Double values stored without
						' conversion.
						If IgnoreDIC = True Then oPagD = oDDv.BAR5TEN.PageGet_D(iMap0, AVal, Nothing) Else oPagD = New BAR5TENpageTypeD(oDDv.h_FLD_NR)
						Dim oPagDVar As BAR5TENpageTypeD
						If Varianza = True Then oPagDVar = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_D(oPagD)
						Dim oCPTR As Dictionary(Of Integer, List(Of Double())) = BAR5TEN(iMap0)(AKey)
						For Each iH As Integer In oCPTR.Keys
							rgValue = oCPTR(iH)(bTgt1)
							If Not EqAbsolute Then JarrModList = JarrModListTgtTEN(iMap0)(iH).SelJ
							If oPagD.cptr.ContainsKey(iH) = False Then
								Dim nBit As New BitArray(oDDv.h_FLD_NR)
								iHvect = -1
								For i = 0 To oDDv.h_FLD_UB
									Inobol = (EqAbsolute OrElse JarrModList(i) <> 0)
									nBit(i) = Inobol AndAlso rgValue(i) <> 0
									iHvect -= nBit(i)
								Next
								If iHvect <> -1 Then
									Dim nVect((iHvect)) As Double
									iHvect = -1
									vHigh = -1
									For i = 0 To oDDvTgt.h_FLD_UB
										If nBit(i) = True Then
											iHvect = iHvect + 1
											nVect(iHvect) = rgValue(i)
											If DelayCC = True Then
												Dim oBit As BEng.WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, oDDv, iMap0, AKey, iH, Nothing)
												oBit.Bits(i) = True
												oBit.wrecX(i) = rgValue(i)
											End If
										End If
									Next
									Dim nCHAPTER As New BAR5TENchapterTypeD(nBit, nVect)
									oPagD.cptr.Add(iH, nCHAPTER)
								End If
							Else
								Dim oCHAPTER As BAR5TENchapterTypeD = oPagD.cptr(iH)
								Dim oCHAPTERbit As BitArray = oCHAPTER.bits
								iHvect = -1
								vHigh = -1
								For i = 0 To oDDv.h_FLD_UB
									Inobol = (EqAbsolute OrElse JarrModList(i) <> 0)
									If oCHAPTERbit(i) = True Then
										iHvect = iHvect + 1
										If Inobol = True Then
											oCHAPTER.vals(iHvect) = rgValue(i)
											If DelayCC = True Then
												Dim oBit As BEng.WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, oDDv, iMap0, AKey, iH, Nothing)
												oBit.Bits(i) = True
												oBit.wrecX(i) = rgValue(i)
											End If
										End If
									Else
										If Inobol = True AndAlso rgValue(i) <> 0 Then
											oCHAPTERbit(i) = True
											iHvect = iHvect + 1
											ReDim Preserve oCHAPTER.vals(oCHAPTER.vals.Length)
											Array.Copy(oCHAPTER.vals, iHvect, oCHAPTER.vals, iHvect + 1, oCHAPTER.vals.Length - iHvect - 1)
											oCHAPTER.vals(iHvect) = rgValue(i)
											If DelayCC = True Then
												Dim oBit As BEng.WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, oDDv, iMap0, AKey, iH, Nothing)
												oBit.Bits(i) = True
												oBit.wrecX(i) = rgValue(i)
											End If
										End If
									End If
								Next
							End If
						Next
						oDDv.BAR5TEN.PageSet_D(iMap0, AVal, oPagD, False)
						If Varianza = True Then oDDv.BAR5TEN.PageSet_D_VAR(iMap0, oPagDVar, oPagD, AKey)

					Case 3
						Dim oPagI As BAR5TENpageTypeI
						' Same steps, with CType rounding each Double to the nearest Short; this
						' branch has no variance page.
						If IgnoreDIC = True Then oPagI = oDDv.BAR5TEN.PageGet_I(iMap0, AVal) Else oPagI = New BAR5TENpageTypeI(oDDv.h_FLD_NR)
						Dim oCPTR As Dictionary(Of Integer, List(Of Double())) = BAR5TEN(iMap0)(AKey)
						For Each iH As Integer In oCPTR.Keys
							rgValue = oCPTR(iH)(bTgt1)
							If Not EqAbsolute Then JarrModList = JarrModListTgtTEN(iMap0)(iH).SelJ
							If oPagI.cptr.ContainsKey(iH) = False Then
								Dim nBit As New BitArray(oDDv.h_FLD_NR)
								iHvect = -1
								For i = 0 To oDDv.h_FLD_UB
									Inobol = (EqAbsolute OrElse JarrModList(i) <> 0)
									nBit(i) = Inobol AndAlso rgValue(i) <> 0
									iHvect -= nBit(i)
								Next
								If iHvect <> -1 Then
									Dim nVect((iHvect)) As Short
									iHvect = -1
									vHigh = -1
									For i = 0 To oDDvTgt.h_FLD_UB
										If nBit(i) = True Then
											iHvect = iHvect + 1
											nVect(iHvect) = CType(rgValue(i), Short)
											If DelayCC = True Then
												Dim oBit As BEng.WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, oDDv, iMap0, AKey, iH, Nothing)
												oBit.Bits(i) = True
												oBit.wrecX(i) = rgValue(i)
											End If
										End If
									Next
									Dim nCHAPTER As New BAR5TENchapterTypeI(nBit, nVect)
									oPagI.cptr.Add(iH, nCHAPTER)
								End If
							Else
								Dim oCHAPTER As BAR5TENchapterTypeI = oPagI.cptr(iH)
								Dim oCHAPTERbit As BitArray = oCHAPTER.bits
								iHvect = -1
								vHigh = -1
								For i = 0 To oDDv.h_FLD_UB
									Inobol = (EqAbsolute OrElse JarrModList(i) <> 0)
									If oCHAPTERbit(i) = True Then
										iHvect = iHvect + 1
										If Inobol = True Then
											oCHAPTER.vals(iHvect) = CType(rgValue(i), Short)
											If DelayCC = True Then
												Dim oBit As BEng.WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, oDDv, iMap0, AKey, iH, Nothing)
												oBit.Bits(i) = True
												oBit.wrecX(i) = rgValue(i)
											End If
										End If
									Else
										If Inobol = True AndAlso rgValue(i) <> 0 Then
											oCHAPTERbit(i) = True
											iHvect = iHvect + 1
											ReDim Preserve oCHAPTER.vals(oCHAPTER.vals.Length)
											Array.Copy(oCHAPTER.vals, iHvect, oCHAPTER.vals, iHvect + 1, oCHAPTER.vals.Length - iHvect - 1)
											oCHAPTER.vals(iHvect) = CType(rgValue(i), Short)
											If DelayCC = True Then
												Dim oBit As BEng.WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, oDDv, iMap0, AKey, iH, Nothing)
												oBit.Bits(i) = True
												oBit.wrecX(i) = rgValue(i)
											End If
										End If
									End If
								Next
							End If
						Next
						oDDv.BAR5TEN.PageSet_I(iMap0, AVal, oPagI, False)

					Case 5 'HProd

					Case 6 'HCod

					Case 7 'HRis

				End Select

			Next

		End Sub

		''' <summary>
		''' Visits layout blocks 1..BlockNr that have a data view. A block counts as similar only
		''' when it has the same number of time axes as the target and the same DDe on each of them.
		''' Similar blocks go to SelADo1; the others go to SelADo4 with the dims that oDtb holds for
		''' that view. Both receive the zero-based index iL - 1.
		''' </summary>
		Sub SelA(ByVal oStm As COMMON_TYPES_NET.oStmType) 'ASSIEME


			For iL = 1 To oLay.BlockNr 'iL s1

				If oLay.Block(iL).DDv > 0 Then
					Dim oDDv As TYPES_DB.DDvType = oLay.Block(iL).oDDv
					Dim isSIMILAR As Boolean = False
					If (oDDv.Dims.nrd_H = oDDvTgt.Dims.nrd_H) Then
						'COMPARO IL VETTORE DEGLI ELEMENTI NEL TEMPO OGGETTO DEL BLOCCO ASSIEMATO CON ELEMENTI SULL'ASSE DEL TEMPO DEL CUBO DI DESTINAZIONE
						isSIMILAR = True
						For i = 1 To oDDv.Dims.nrd_H
							If oDDv.Dims.DDe(i) <> oDDvTgt.Dims.DDe(i) Then
								isSIMILAR = False
								Exit For
							End If
						Next
					End If

					If isSIMILAR = True Then
						'è un esempio??? credo proprio di si
						SelADo1(oDDv, iL - 1)
					Else
						Dim oDDvTrueDims As TYPES_DB.DDvTypeDims = oDtb.DDv(oLay.Block(iL).DDv).Dims
						SelADo4(oLay, oDDv, iL - 1, oDDvTrueDims)
					End If

				End If
			Next

		End Sub



		''' <summary>
		''' Starts one task per map. With ThreadsOneByOne, each task is awaited before the next one
		''' starts; otherwise all are awaited together. Either way the sub returns only after every
		''' map is done.
		''' </summary>
		Private Sub SelADo1(ByVal oDDv As TYPES_DB.DDvType, ByVal iBlkPointer As Short)
			' qua sono sicuro che ci siano corrispondenze assolute di tempo tra gli startings anagrafici del blocco di origine 
			' e quelli del blocco di destinazione

			Dim oTaskMulti(oDDv.oDtb.MAPSnr0) As Task
			For iMap0 = 0 To oDDv.oDtb.MAPSnr0
				oTaskMulti(iMap0) = SelADo1TEN(iMap0, oDDv, iBlkPointer)
				If COMMON_TYPES_NET.ThreadsOneByOne Then oTaskMulti(iMap0).Wait()
			Next
			If COMMON_TYPES_NET.ThreadsOneByOne = False Then Task.WaitAll(oTaskMulti)

		End Sub

		''' <summary>
		''' Wraps SelADo1TENiMap in a started task. The lambda captures its arguments, so each task
		''' keeps its own iMap0.
		''' </summary>
		Function SelADo1TEN(ByVal iMap0 As Short, ByVal oDDv As TYPES_DB.DDvType, ByVal iBlkPointer As Short) As Task
			Return Task.Factory.StartNew(Sub() SelADo1TENiMap(iMap0, oDDv, iBlkPointer))
		End Function

		Private Sub SelADo1TENiMap(ByVal iMap0 As Short, ByVal oDDv As TYPES_DB.DDvType, ByVal iBlkPointer As Short)
			Dim ListAFrom As New List(Of UInt32())
			ListAFrom.AddRange(oDDv.BAR5TEN.tenDICS_ASK(iMap0, Nothing).Keys)
			' qua sono sicuro che ci siano corrispondenze assolute di tempo tra gli startings anagrafici del blocco di origine 
			' e quelli del blocco di destinazione
			If oDDv.time = 0 Then
				' With time 0, every source key accepted by InstatH gets an empty chapter
				' dictionary under the same key, added only once.
				For Each ADic In ListAFrom
					If InstatH(oDDv.Dims, ADic) = True Then
						If BAR5TEN(iMap0).ContainsKey(ADic) = False Then BAR5TEN(iMap0).Add(ADic, New Dictionary(Of Integer, List(Of Double())))
					End If
				Next
			Else
				' Otherwise, keys accepted by InstatHpattern are fanned out. For each value in
				' PatternTimeReplace, a copy of the first nrd_H elements gets that value in slot
				' 0, so two pattern times turn one source key into two target keys.
				For Each ADic In ListAFrom
					If InstatHpattern(oDDv.Dims, ADic) = True Then
						For Each timeP In PatternTimeReplace
							Dim newAKey(oDDv.Dims.nrd_H - 1) As UInt32
							Array.Copy(ADic, newAKey, oDDv.Dims.nrd_H)
							newAKey(0) = timeP
							If BAR5TEN(iMap0).ContainsKey(newAKey) = False Then BAR5TEN(iMap0).Add(newAKey, New Dictionary(Of Integer, List(Of Double())))
						Next
					End If
				Next
			End If

		End Sub

		''' <summary>
		''' For each source axis i, fills parallel arrays describing how it reaches the target:
		''' whether it maps (Bol), to which target time axis (Pos), through which oDtb.DDr relation
		''' (Rel, 0 for none), which DDe it takes there, and the relation offset. Index 0 of each
		''' array stays unused.
		''' </summary>
		Private Sub SelADo4(ByVal oLay As TYPES_Layout.LayoutType, ByVal oDDv As TYPES_DB.DDvType, ByVal iBlkPointer As Short, ByVal oDDvTrueDims As TYPES_DB.DDvTypeDims)
			Dim _CurToTgtBol(oDDv.Dims.nrd) As Boolean
			Dim _CurToTgtPos(oDDv.Dims.nrd) As Short
			Dim _CurToTgtRel(oDDv.Dims.nrd) As Short
			Dim _CurInTgtDDe(oDDv.Dims.nrd) As Short
			Dim _CurToTgtRelOff(oDDv.Dims.nrd) As Short

			Dim ReferToBlk(oDDv.Dims.nrd) As Integer
			For i = 1 To oDDv.Dims.nrd
				' iBlkPointer is zero-based, so adding 1 returns to the layout's one-based block
				' index. ReferToBlk(i) is filled only when the block declares a ReferTo for this
				' DDe.
				If oLay.Block(iBlkPointer + 1).IsRefTo <> 0 Then
					'Determino se nella Dims è stato definito rerferto ( e nel caso anche quale blocco) per la DDE di questo oDDvTrueDims.DDe(i),
					If oLay.Block(iBlkPointer + 1).Job_ReferTo.ContainsKey(oDDvTrueDims.DDe(i)) = True Then
						ReferToBlk(i) = oLay.Block(iBlkPointer + 1).Job_ReferTo(oDDvTrueDims.DDe(i)).Second
					End If
				End If

				Dim FindOK As Boolean = False
				If FindOK = False Then
					' A negative DDe marks an axis that is not carried to the target. It is made
					' positive in oDDv.Dims itself and keeps its own DDe. The test does not depend
					' on j0, so it fires on the first pass whenever the target has at least one
					' time axis.
					For j0 = 1 To oDDvTgt.Dims.nrd_H
						If oDDv.Dims.DDe(i) < 0 Then
							oDDv.Dims.DDe(i) = Math.Abs(oDDv.Dims.DDe(i))
							_CurToTgtBol(i) = False
							_CurToTgtPos(i) = 0
							_CurToTgtRel(i) = 0
							_CurInTgtDDe(i) = oDDv.Dims.DDe(i)
							_CurToTgtRelOff(i) = 0
							Dim jInTgtDDe As Boolean = oDDv.Dims.isj(i)
							FindOK = True
							Exit For
						End If
					Next
				End If

				' Second choice: the same DDe on a target time axis, mapped directly with no
				' relation.
				If FindOK = False Then
					For j0 = 1 To oDDvTgt.Dims.nrd_H
						If oDDv.Dims.DDe(i) = oDDvTgt.Dims.DDe(j0) Then
							'qua TUTTO LO STESSO
							_CurToTgtBol(i) = True
							_CurToTgtPos(i) = j0
							_CurToTgtRel(i) = 0
							_CurInTgtDDe(i) = oDDv.Dims.DDe(i)
							_CurToTgtRelOff(i) = 0
							Dim jInTgtDDe As Boolean = oDDv.Dims.isj(i)
							FindOK = True
							Exit For
						End If
					Next
				End If

				If FindOK = False Then
					'PARTENDO DALL'ELEMENTO (asse,elemento) SULLA MAPPA CORRENTE (ereditata dal calling Sub) 
					'CERCO LA MAPPA DI DESTINAZIONE (ossia la mappa definita per il blocco corrente ossia oDDvTgt.Dims.DDe) 
					For j0 = 1 To oDDvTgt.Dims.nrd_H
						For k = 1 To oDtb.DDrNr
							' Third choice: a relation whose idxl is the source axis dmh and whose
							' idxm is a target axis dmh. Its index k and offs are stored, and the
							' first match ends both loops.
							If oDtb.DDr(k).idxl = oDDv.Dims.dmh(i) AndAlso oDtb.DDr(k).idxm = oDDvTgt.Dims.dmh(j0) Then
								_CurToTgtBol(i) = True
								_CurToTgtPos(i) = j0
								_CurToTgtRel(i) = k
								_CurInTgtDDe(i) = oDDvTgt.Dims.DDe(j0)
								_CurToTgtRelOff(i) = oDtb.DDr(k).offs
								FindOK = True
								Exit For
							End If
						Next
						If FindOK = True Then Exit For
					Next
				End If

				If FindOK = False Then
					'PARTENDO DALL'ELEMENTO (asse, elemento) SULLA MAPPA DEL BLOCCO DI DESTINAZIONE
					'CERCO LA MAPPA CORRENTE (ossia la mappa definita per il blocco corrente ossia oDDv.Dims.DDe)
					For j0 = 1 To oDDvTgt.Dims.nrd_H
						' Last choice: the reverse relation, from a target axis dmh to the source
						' axis dmh, stored with a negated index. With no match at all, the axis
						' keeps False and zeros.
						For k = 1 To oDtb.DDrNr
							If oDtb.DDr(k).idxl = oDDvTgt.Dims.dmh(j0) AndAlso oDtb.DDr(k).idxm = oDDv.Dims.dmh(i) Then
								_CurToTgtBol(i) = True
								_CurToTgtPos(i) = j0
								_CurToTgtRel(i) = -k ' MENO k (negativo) per dire che è dal tgt verso Js
								_CurInTgtDDe(i) = oDDvTgt.Dims.DDe(j0)
								_CurToTgtRelOff(i) = oDtb.DDr(k).offs
								FindOK = True
								Exit For
							End If
						Next
						If FindOK = True Then Exit For
					Next
				End If

			Next

			' The block's per-axis and per-map index buffers are reallocated before any task
			' starts, giving each map its own vSidxPreTEN and vSidxTgtPreTEN slot sized by the
			' axis counts.
			ReDim oLay.Block(iBlkPointer + 1).vSidxPre(oDDv.Dims.nrd_H)
			ReDim oLay.Block(iBlkPointer + 1).vSidxTgtPre(oDDvTgt.Dims.nrd_H)
			ReDim oLay.Block(iBlkPointer + 1).ThisValuePreTEN(oDtb.MAPSnr0)
			ReDim oLay.Block(iBlkPointer + 1).vSidxPreTEN(oDtb.MAPSnr0)
			ReDim oLay.Block(iBlkPointer + 1).vSidxTgtPreTEN(oDtb.MAPSnr0)
			For iMap0 = 0 To oDtb.MAPSnr0
				ReDim oLay.Block(iBlkPointer + 1).vSidxPreTEN(iMap0)(oDDv.Dims.nrd)
				ReDim oLay.Block(iBlkPointer + 1).vSidxTgtPreTEN(iMap0)(oDDvTgt.Dims.nrd)
			Next

			' Same one-task-per-map scheme as SelADo1.
			Dim oTaskMulti(oDDv.oDtb.MAPSnr0) As Task
			For iMap0 = 0 To oDDv.oDtb.MAPSnr0
				oTaskMulti(iMap0) = SelADo4TEN(iMap0, oStm, iBlkPointer, oDDv, oDDvTgt.Dims.DDe, _CurToTgtBol, _CurToTgtPos, _CurToTgtRel, _CurInTgtDDe, _CurToTgtRelOff, ReferToBlk)
				If COMMON_TYPES_NET.ThreadsOneByOne Then oTaskMulti(iMap0).Wait()
			Next
			If COMMON_TYPES_NET.ThreadsOneByOne = False Then Task.WaitAll(oTaskMulti)

		End Sub

		Function SelADo4TEN(ByVal iMap0 As Short, ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal iBlkPointer As Short, ByVal oDDv As TYPES_DB.DDvType, ByVal DDeTgt() As Short, ByVal _CurToTgtBol() As Boolean, ByVal _CurToTgtPos() As Short, ByVal _CurToTgtRel() As Short, ByVal _CurInTgtDDe() As Short, ByVal _CurToTgtRelOff() As Short, ByVal ReferToBlk() As Integer) As Task
			' The lambda passes oDDvTgt.Dims.DDe as read when the task runs, not the DDeTgt
			' argument.
			Return Task.Factory.StartNew(Sub() SelADo4TENiMap(iMap0, oStm, iBlkPointer, oDDv, oDDvTgt.Dims.DDe, _CurToTgtBol, _CurToTgtPos, _CurToTgtRel, _CurInTgtDDe, _CurToTgtRelOff, ReferToBlk))
		End Function

		Private Sub SelADo4TENiMap(ByVal iMap0 As Short, ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal iBlkPointer As Short, ByVal oDDv As TYPES_DB.DDvType, ByVal DDeTgt() As Short, ByVal _CurToTgtBol() As Boolean, ByVal _CurToTgtPos() As Short, ByVal _CurToTgtRel() As Short, ByVal _CurInTgtDDe() As Short, ByVal _CurToTgtRelOff() As Short, ByVal ReferToBlk() As Integer)
			Dim ListAFrom As New List(Of UInt32())
			ListAFrom.AddRange(oDDv.BAR5TEN.tenDICS_ASK(iMap0, Nothing).Keys)
			' Each source key that passes InstatH (time 0) or InstatHpattern (otherwise) goes on
			' its own to SelADo4TENiMapDo with the shared axis mapping. Unlike SelADo1TENiMap,
			' keys are not expanded by pattern time here.
			For Each AKey As UInt32() In ListAFrom
				If oDDv.time = 0 Then
					If InstatH(oDDv.Dims, AKey) = True Then
						SelADo4TENiMapDo(iMap0, oStm, AKey, iBlkPointer, oDDv, oDDvTgt.Dims.DDe, _CurToTgtBol, _CurToTgtPos, _CurToTgtRel, _CurInTgtDDe, _CurToTgtRelOff, ReferToBlk)
					End If
				Else
					If InstatHpattern(oDDv.Dims, AKey) = True Then
						SelADo4TENiMapDo(iMap0, oStm, AKey, iBlkPointer, oDDv, oDDvTgt.Dims.DDe, _CurToTgtBol, _CurToTgtPos, _CurToTgtRel, _CurInTgtDDe, _CurToTgtRelOff, ReferToBlk)
					End If
				End If
			Next
		End Sub


	End Class

End Module
