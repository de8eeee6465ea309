' Defines three constructors for JLayClass. Each slices a row range into fixed-size blocks and
' builds one modulator per block. For each block it sets the shared field Sparini to the block's
' first row and then calls an Instat* helper, so that helper reads its starting row from Sparini.
' The first two constructors take the data view to use as a parameter. The third takes the target,
' and the "biggest" view used for alignment, from the session job. It also sets up the BAR5
' dictionaries, the TimeLag table and the target-to-big dimension maps before building the
' modulator lists.
Imports BoardSharedStructures


Partial Public Module JOB_02

	Partial Public NotInheritable Class JLayClass




		''' <summary>
		''' Builds aligned modulators (JarrModAlignType) into JarrModListBig for the given view,
		''' using the dynamic-max key (dmkMxDyn) for both target and big. MxDynS runs before any
		''' modulator is built, so the dimension state it sets is in place when the Instat* helpers
		''' run.
		''' </summary>
		Public Sub New(_oStm As oStmType, oDDv As DDvType)		' DFLT : usata CON RUNDAATA
			oStm = _oStm
			oDtb = oStm.oDtb
			oDDvTgt = oDDv
			oCnjTgt = oStm.oDtb.DDj(oDDvTgt.CNJ)
			nrdTgt = oDDvTgt.Dims.nrd
			nrjTgt = oDDvTgt.Dims.nrj
			dmkTgt = oDDvTgt.Dims.dmkMxDyn	' NUOVO
			dmkBig = oDDvTgt.Dims.dmkMxDyn	' NUOVO
			DDeTgt = oDDvTgt.Dims.DDe
			MxDynS(oStm, nrdTgt, DDeTgt)	' NUOVO

			' With no join layer, row count comes from the first dimension's entity. It is rounded
			' up to whole blocks. Example with xMax 40000 and block 16384: Truncate(39999/16384 +
			' 1) = 3, so nrcnj = 49152 and JarrModNr = 2. That gives three blocks starting at 0,
			' 16384 and 32768.
			If oDDvTgt.CNJ = 0 Then
				oDDeTgt = oStm.oDtb.DDe(oDDvTgt.Dims.DDe(1))
				Dim b_DDe = oDDvTgt.Dims.DDe(1)
				' Running dynamic-max views of typ 10 use a fixed block of 16384 rows and
				' 16384-wide modulators. All other cases use the view's h_FLD_NR rows and h_FLD_UB
				' width.
				If oDDvTgt.MxDynRunning AndAlso oDDvTgt.typ = 10 Then
					nrcnj = Math.Truncate((oStm.oDtb.DDe(b_DDe).xMax - 1) / 16384 + 1) * 16384
					JarrModNr = (nrcnj / 16384) - 1
					For i As Integer = 0 To JarrModNr ' loop sulle subsidiarie da join
						Dim Jmodulator As New JarrModAlignType(16384, nrjTgt)
						Sparini = i * 16384
						InstatNAlign(Jmodulator, oDDvTgt, oDDeTgt)
						JarrModListBig.Add(Jmodulator)
					Next i
				Else
					nrcnj = Math.Truncate((oStm.oDtb.DDe(b_DDe).xMax - 1) / oDDvTgt.h_FLD_NR + 1) * oDDvTgt.h_FLD_NR
					JarrModNr = (nrcnj / oDDvTgt.h_FLD_NR) - 1
					For i As Integer = 0 To JarrModNr
						Dim Jmodulator As New JarrModAlignType(oDDvTgt.h_FLD_UB, nrjTgt)
						Sparini = i * oDDvTgt.h_FLD_NR
						InstatNAlign(Jmodulator, oDDvTgt, oDDeTgt)
						JarrModListBig.Add(Jmodulator)
					Next i
				End If
				Exit Sub
			End If

			'qui solo se CNJ <> 0
			oCnjTgt = oStm.oDtb.DDj(oDDvTgt.CNJ)

			' Selects the join array that the Instat*Align helpers read: the MxDyn copy while
			' dynamic-max is running, otherwise the plain Arr5. The engine width decides between
			' the 128-bit and 64-bit arrays.
			If oDDvTgt.MxDynRunning Then
				If oCnjTgt.EngineBit = EngineBit.Bit128 Then
					JOBjarr128 = oCnjTgt.JAR5128.Arr5MxDyn
				Else
					JOBjarr064 = oCnjTgt.JAR5064.Arr5MxDyn
				End If
			Else
				If oCnjTgt.EngineBit = EngineBit.Bit128 Then
					JOBjarr128 = oCnjTgt.JAR5128.Arr5
				Else
					JOBjarr064 = oCnjTgt.JAR5064.Arr5
				End If
			End If

			nrcnj = oCnjTgt.IdxMaxRoundedMxDyn()
			' Example: if IdxMaxRoundedMxDyn returns 8191 and h_FLD_NR is 4096, JarrModNr =
			' 8192/4096 - 1 = 1, so two modulators are built.
			JarrModNr = ((oCnjTgt.IdxMaxRoundedMxDyn + 1) / oDDvTgt.h_FLD_NR) - 1
			' joined Modulators vector  List(Of)
			For i As Integer = 0 To JarrModNr ' loop sulle subsidiarie da join
				Dim Jmodulatorw As New JarrModAlignType(oDDvTgt.h_FLD_UB, nrjTgt)
				Sparini = i * oDDvTgt.h_FLD_NR

				If oCnjTgt.EngineBit = EngineBit.Bit128 Then
					InstatJ128Align(Jmodulatorw, oDDvTgt, nrjTgt, dmkTgt, DDeTgt)
				Else
					InstatJ064Align(Jmodulatorw, oDDvTgt, nrjTgt, dmkTgt, DDeTgt)
				End If

				JarrModListBig.Add(Jmodulatorw)
			Next i

		End Sub

		''' <summary>
		''' Builds plain modulators (JarrModType) into JarrModListTgt for the given view, using the
		''' ordinary key (dmk) and the non-MxDyn join arrays. PY turns on the previous-period lag
		''' table.
		''' </summary>
		Public Sub New(_oStm As oStmType, oDDv As DDvType, PY As Boolean)		' DFLT : usata SENZA rundataa
			oStm = _oStm
			oDtb = oStm.oDtb
			oDDvTgt = oDDv
			oCnjTgt = oStm.oDtb.DDj(oDDvTgt.CNJ)
			nrdTgt = oDDvTgt.Dims.nrd
			nrjTgt = oDDvTgt.Dims.nrj
			dmkTgt = oDDvTgt.Dims.dmk
			DDeTgt = oDDvTgt.Dims.DDe

			' Only the view's own time dimension is tested, so PeriodNr is 0 or 1 here. TimeLag is
			' created only when that time entity is Compliant; otherwise it keeps its earlier
			' value.
			If PY Then
				Dim PeriodNr As Int16 = 0
				Dim ADDe As Int16 = 0
				If oStm.oDtb.DDe(oDDv.time).CustomTimeEntity.Compliant Then
					PeriodNr += 1
					ADDe = oDDv.time
				End If
				If PeriodNr > 0 AndAlso ADDe > 0 Then
					TimeLag = New Dictionary(Of Integer, Integer)

					' Maps every index of the time entity, from xMin to xMax inclusive, to the
					' value GetPeriodDelta returns for a shift of -PeriodNr periods.
					For i As Integer = oDtb.DDe(ADDe).xMin To oDtb.DDe(ADDe).xMax
						TimeLag.Add(i, JOB_02.GetPeriodDelta(oStm, ADDe, i, -PeriodNr))
					Next
				End If
			End If

			' Sets the dimension selection for the target before the Instat helpers use it.
			SetDDeSelA(oStm, nrdTgt, DDeTgt)

			' The no-join path mirrors the first constructor's general case, but builds
			' JarrModType through InstatN.
			If oDDvTgt.CNJ = 0 Then
				oDDeTgt = oStm.oDtb.DDe(oDDvTgt.Dims.DDe(1))
				Dim b_DDe = oDDvTgt.Dims.DDe(1)
				nrcnj = Math.Truncate((oStm.oDtb.DDe(b_DDe).xMax - 1) / oDDvTgt.h_FLD_NR + 1) * oDDvTgt.h_FLD_NR
				JarrModNr = (nrcnj / oDDvTgt.h_FLD_NR) - 1
				For i As Integer = 0 To JarrModNr
					Dim Jmodulator As New JarrModType(oDDvTgt.h_FLD_UB)
					Sparini = i * oDDvTgt.h_FLD_NR
					InstatN(Jmodulator, oDDvTgt, oDDeTgt)
					JarrModListTgt.Add(Jmodulator)
				Next i
				Exit Sub
			End If

			'qui solo se CNJ <> 0
			If oCnjTgt.EngineBit = EngineBit.Bit128 Then
				JOBjarr128 = oCnjTgt.JAR5128.Arr5
			Else
				JOBjarr064 = oCnjTgt.JAR5064.Arr5
			End If

			' The block count follows IdxMaxRounded, not the entity's xMax. Each block starts at i
			' * h_FLD_NR.
			nrcnj = oCnjTgt.IdxMaxRounded()
			JarrModNr = ((oCnjTgt.IdxMaxRounded + 1) / oDDvTgt.h_FLD_NR) - 1
			For i As Integer = 0 To JarrModNr ' loop sulle subsidiarie da join
				Dim Jtgt As New JarrModType(oDDvTgt.h_FLD_UB)
				Sparini = i * oDDvTgt.h_FLD_NR

				If oCnjTgt.EngineBit = EngineBit.Bit128 Then
					InstatJ128(Jtgt, oDDvTgt, nrjTgt, dmkTgt, DDeTgt)
				Else
					InstatJ064(Jtgt, oDDvTgt, nrjTgt, dmkTgt, DDeTgt)
				End If

				JarrModListTgt.Add(Jtgt)
			Next i
		End Sub

		''' <summary>
		''' Reads the target view and block from the session job and sets up the BAR5 result stores
		''' for its engine width. It builds TimeLag from the layout's blocks. Then either path
		''' builds the modulators: the non-aligning path for the target, the aligning path for the
		''' biggest view, after mapping target dimensions onto it.
		''' </summary>
		Public Sub New(_oStm As oStmType, Aligning As Boolean) ' entrambe le opzioni usano un solo modulatore, valorizzato in pezzi di 8192 bytes
			oStm = _oStm
			oDtb = oStm.oDtb
			oLay = oStm.oLay
			EngAlg = oStm.EngAlg
			oDDvTgt = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv)	' ddv target
			oCnjTgt = oStm.oDtb.DDj(oDDvTgt.CNJ)	'           J data layer
			bTgt = oStm.SessionDTB.oJob.JOBtargetBlk
			bTgt0 = bTgt - 1

			nrdTgt = oDDvTgt.Dims.nrd
			nrjTgt = oDDvTgt.Dims.nrj
			dmkTgt = oDDvTgt.Dims.dmk
			DDeTgt = oDDvTgt.Dims.DDe

			' The 64-bit and 128-bit engines key their result dictionaries by an integer paired
			' with a Double or a Decimal. Wider engines get one dictionary per map, 0 to MAPSnr0.
			' Each map's dictionary is keyed by UInteger arrays and compared by the width-specific
			' comparer, which is built from the target's dimension count.
			Select Case oDDvTgt.EngineBit
				Case EngineBit.Bit064
					BAR5064_DBL = New Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Double), List(Of Double()))
					BAR5064_GT1 = New Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Double), List(Of BAR5dataType()))
				Case EngineBit.Bit128
					BAR5128_DBL = New Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Decimal), List(Of Double()))
					BAR5128_GT1 = New Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Decimal), List(Of BAR5dataType()))
				Case Else

					BAR5TEN = New Dictionary(Of UInteger(), Dictionary(Of Integer, List(Of Double())))(oDtb.MAPSnr0) {}
					For j0 As Int16 = 0 To oDtb.MAPSnr0		' NUOVO
						Select Case oDDvTgt.EngineBit
							Case EngineBit.Bit096
							Case EngineBit.Bit128
							Case EngineBit.Bit256
							Case EngineBit.Bit512
							Case EngineBit.Bit1024
								BAR5TEN(j0) = New Dictionary(Of UInteger(), Dictionary(Of Integer, List(Of Double())))(New Z_TestUtils.BoxEqualityComparerJ1(oDDvTgt.Dims.nrd))
							Case EngineBit.Bit2048
								BAR5TEN(j0) = New Dictionary(Of UInteger(), Dictionary(Of Integer, List(Of Double())))(New Z_TestUtils.BoxEqualityComparerJ2(oDDvTgt.Dims.nrd))
							Case EngineBit.Bit4096
								BAR5TEN(j0) = New Dictionary(Of UInteger(), Dictionary(Of Integer, List(Of Double())))(New Z_TestUtils.BoxEqualityComparerJ3(oDDvTgt.Dims.nrd))
							Case EngineBit.Bit16384
								BAR5TEN(j0) = New Dictionary(Of UInteger(), Dictionary(Of Integer, List(Of Double())))(New Z_TestUtils.BoxEqualityComparerJ4(oDDvTgt.Dims.nrd))
						End Select
					Next j0

					JarrModListTgtTEN = New List(Of JOB_02.JarrModType)(oDtb.MAPSnr0) {}
			End Select


			Dim PeriodNr As Int16 = 0
			Dim b_pyear_DDe As Int16 = 0
			' Counts blocks whose time entity is Compliant. A block counts once for BlockFunction
			' 2 and once more if pyear is set, so one block can add 2. b_pyear_DDe keeps the time
			' entity of the last block counted.
			For b As Int16 = 1 To oLay.BlockNr
				Dim k As Int16

				If oLay.Block(b).DDv > 0 Then
					Dim oDDv = oDtb.DDv(oLay.Block(b).DDv)
					k = oLay.Block(b).BlockFunction
					If k = 2 AndAlso oStm.oDtb.DDe(oDDv.time).CustomTimeEntity.Compliant Then
						PeriodNr += 1
						b_pyear_DDe = oDDv.time
					End If
					If oLay.Block(b).pyear AndAlso oStm.oDtb.DDe(oDDv.time).CustomTimeEntity.Compliant Then
						PeriodNr += 1
						b_pyear_DDe = oDDv.time
					End If
				End If
			Next
			' The lag grows with the count. Example: two qualifying blocks give PeriodNr 2, so
			' each index maps to GetPeriodDelta(..., -2).
			If PeriodNr > 0 AndAlso b_pyear_DDe > 0 Then
				TimeLag = New Dictionary(Of Integer, Integer)
				For i As Integer = oDtb.DDe(b_pyear_DDe).xMin To oDtb.DDe(b_pyear_DDe).xMax
					TimeLag.Add(i, JOB_02.GetPeriodDelta(oStm, b_pyear_DDe, i, -PeriodNr))
				Next
			End If

			If Not Aligning Then ' select none
'{{ START AREA  BIGGEST DDV
				oDDvBig = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBbiggestDDv)

				nrdBig = oDDvBig.Dims.nrd
				nrhBig = oDDvBig.Dims.nrd_H

				nrjBig = oDDvBig.Dims.nrj
				dmkBig = oDDvBig.Dims.dmk
				DDeBig = oDDvBig.Dims.DDe

				' Both selections are set, the biggest view's first and the target's after it.
				SetDDeSelA(oStm, nrdBig, DDeBig)
				SetDDeSelA(oStm, nrdTgt, DDeTgt)

				If oDDvTgt.CNJ = 0 Then
					oDDeTgt = oStm.oDtb.DDe(oDDvTgt.Dims.DDe(1))
					Dim b_DDe = oDDvTgt.Dims.DDe(1)
					nrcnj = Math.Truncate((oStm.oDtb.DDe(b_DDe).xMax - 1) / oDDvTgt.h_FLD_NR + 1) * oDDvTgt.h_FLD_NR
					JarrModNr = (nrcnj / oDDvTgt.h_FLD_NR) - 1

					For i As Integer = 0 To JarrModNr
						Dim mTgt As New JarrModType(oDDvTgt.h_FLD_UB)
						Sparini = i * oDDvTgt.h_FLD_NR
						InstatN(mTgt, oDDvTgt, oDDeTgt)
						JarrModListTgt.Add(mTgt)
					Next

					Return
				End If

				' A ten join builds a separate modulator list and a separate join array per map
				' j0. Each map's block count comes from its own IdxMaxRounded(j0).
				If oCnjTgt.ten Then
					JarrModListTgtTEN = New List(Of JOB_02.JarrModType)(oStm.oDtb.MAPSnr0) {}
					JOBjarrTEN_LNG = New List(Of ULong())(oStm.oDtb.MAPSnr0) {}
					For j0 As Int16 = 0 To oDDvTgt.BAR5TEN.MAPSnr0	' LA VERA SORGENTE
						JarrModListTgtTEN(j0) = New List(Of JOB_02.JarrModType)
						Select Case oCnjTgt.EngineBit
							Case EngineBit.Bit096
							Case EngineBit.Bit128
							Case EngineBit.Bit256
							Case EngineBit.Bit512
							Case EngineBit.Bit1024
								JOBjarrTEN_LNG(j0) = oCnjTgt.JAR5T1Ds(j0).Arr5
							Case EngineBit.Bit2048
								JOBjarrTEN_LNG(j0) = oCnjTgt.JAR5T2Ds(j0).Arr5
							Case EngineBit.Bit4096
								JOBjarrTEN_LNG(j0) = oCnjTgt.JAR5T3Ds(j0).Arr5
							Case EngineBit.Bit16384
								JOBjarrTEN_LNG(j0) = oCnjTgt.JAR5T4Ds(j0).Arr5
						End Select

						nrcnj = oCnjTgt.IdxMaxRounded(j0)
						JarrModNr = ((oCnjTgt.IdxMaxRounded(j0) + 1) / oDDvTgt.h_FLD_NR) - 1
						For i As Integer = 0 To JarrModNr
							Dim mTgt As New JarrModType(oDDvTgt.h_FLD_UB)
							Sparini = i * oDDvTgt.h_FLD_NR
							InstatJTEN(j0, mTgt, oDDvTgt, oCnjTgt, nrjTgt, dmkTgt, DDeTgt)
							JarrModListTgtTEN(j0).Add(mTgt)
						Next
					Next
					Return
				End If

				'****** qui solo se CNJ <> 0
				Select Case oCnjTgt.EngineBit
					Case EngineBit.Bit064
						JOBjarr064 = oCnjTgt.JAR5064.Arr5
					Case EngineBit.Bit128
						JOBjarr128 = oCnjTgt.JAR5128.Arr5
				End Select

				' An empty join leaves nrcnj at 0 and returns without adding any modulator to
				' JarrModListTgt.
				If oCnjTgt.IdxMax = 0 Then
					nrcnj = 0
					Exit Sub
				End If
				nrcnj = oCnjTgt.IdxMaxRounded()
				JarrModNr = ((oCnjTgt.IdxMaxRounded + 1) / oDDvTgt.h_FLD_NR) - 1

				For i As Integer = 0 To JarrModNr ' loop sulle subsidiarie da join
					Dim Jtgt As New JarrModType(oDDvTgt.h_FLD_UB)
					Sparini = i * oDDvTgt.h_FLD_NR
					If oCnjTgt.EngineBit = EngineBit.Bit128 Then
						InstatJ128(Jtgt, oDDvTgt, nrjTgt, dmkTgt, DDeTgt)
					Else
						InstatJ064(Jtgt, oDDvTgt, nrjTgt, dmkTgt, DDeTgt)
					End If
					JarrModListTgt.Add(Jtgt)
				Next i

				Exit Sub	'------------------------------------------------------

'}} END AREA BIGGEST DDV
			Else		'Aligning	'gestione ALIGN

				' When the first layout block is virtual, its view serves as the biggest view.
				' JOBbiggestDDv is then set to -1 in the session job.
				If oLay.Block(1).IsVirtual Then
					oDDvBig = oLay.Block(1).oDDv
					oStm.SessionDTB.oJob.JOBbiggestDDv = -1
				Else
					oDDvBig = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBbiggestDDv)
				End If

				nrdBig = oDDvBig.Dims.nrd
				nrhBig = oDDvBig.Dims.nrd_H


				nrjBig = oDDvBig.Dims.nrj
				dmkBig = oDDvBig.Dims.dmk
				DDeBig = oDDvBig.Dims.DDe

				SetDDeSelA(oStm, nrdBig, DDeBig)
				'creazione TgtToBig
				ReDim TgtToBigPos(nrdTgt)
				ReDim TgtToBigDDe(nrdTgt)
				ReDim TgtToBigOff(nrdTgt)
				ReDim TgtToBigIdx(nrdTgt)
				Dim TgtSameBigDDE As Boolean

				' Each target dimension is placed first on a big dimension with the same entity,
				' with offset -1. Failing that, it is placed through an entity relation whose idxl
				' side is the big dimension and whose idxm side is the target dimension, with
				' offset offs - 4.
				For i0 As Int16 = 1 To nrdTgt
					TgtSameBigDDE = False
					For j0 As Int16 = 1 To nrdBig
						If DDeTgt(i0) = DDeBig(j0) Then
							TgtToBigPos(i0) = j0
							TgtToBigDDe(i0) = DDeBig(j0)
							TgtToBigOff(i0) = -1
							TgtSameBigDDE = True
							Exit For
						End If
					Next
					If Not TgtSameBigDDE Then
						' Exit For leaves only the relation loop. The search over big dimensions
						' goes on, so a later big dimension that also matches overwrites the
						' entry.
						For j1 As Int16 = 1 To nrdBig
							For dr1 As Int16 = 1 To oDtb.DDrNr
								If oDtb.EntTbl(oDtb.DDr(dr1).idxl) = DDeBig(j1) AndAlso oDtb.EntTbl(oDtb.DDr(dr1).idxm) = DDeTgt(i0) Then
									TgtToBigPos(i0) = j1
									TgtToBigDDe(i0) = DDeBig(j1)
									TgtToBigOff(i0) = oDtb.DDr(dr1).offs - 4
									TgtSameBigDDE = True
									Exit For
								End If
							Next
						Next
					End If
				Next

				' With no join on the biggest view, aligned modulators are sized by nrjBig and
				' built from its first dimension, using the same block rounding as above.
				If oDDvBig.CNJ = 0 Then
					oDDeBig = oStm.oDtb.DDe(oDDvBig.Dims.DDe(1))
					Dim b_DDe = oDDvBig.Dims.DDe(1)
					nrcnj = Math.Truncate((oStm.oDtb.DDe(b_DDe).xMax - 1) / oDDvBig.h_FLD_NR + 1) * oDDvBig.h_FLD_NR
					JarrModNr = (nrcnj / oDDvBig.h_FLD_NR) - 1

					For i As Integer = 0 To JarrModNr
						Dim JmodulatorBIG As New JarrModAlignType(oDDvBig.h_FLD_UB, nrjBig)
						Sparini = i * oDDvBig.h_FLD_NR
						InstatNAlign(JmodulatorBIG, oDDvBig, oDDeBig)
						JarrModListBig.Add(JmodulatorBIG)
					Next i
					Exit Sub
				End If

				'ALIGN DATI dest su big !!
				' ***************************************************************************************************--------

				oCnjBig = oStm.oDtb.DDj(oDDvBig.CNJ) ' qui oDDvBig.cnj <> 0

				' Per-map aligned modulators for a ten join are created with nrjBig - 1 as their
				' second size, while InstatJTENAlign still receives nrjBig.
				If oCnjBig.ten Then
					JarrModListBigTEN = New List(Of JOB_02.JarrModAlignType)(oStm.oDtb.MAPSnr0) {}
					JOBjarrTEN_LNG = New List(Of ULong())(oStm.oDtb.MAPSnr0) {}

					For j0 As Int16 = 0 To oDDvBig.BAR5TEN.MAPSnr0

						JarrModListBigTEN(j0) = New List(Of JOB_02.JarrModAlignType)

						Select Case oCnjBig.EngineBit
							Case EngineBit.Bit096
							Case EngineBit.Bit128
							Case EngineBit.Bit256
							Case EngineBit.Bit512
							Case EngineBit.Bit1024
								JOBjarrTEN_LNG(j0) = oCnjBig.JAR5T1Ds(j0).Arr5
							Case EngineBit.Bit2048
								JOBjarrTEN_LNG(j0) = oCnjBig.JAR5T2Ds(j0).Arr5
							Case EngineBit.Bit4096
								JOBjarrTEN_LNG(j0) = oCnjBig.JAR5T3Ds(j0).Arr5
							Case EngineBit.Bit16384
								JOBjarrTEN_LNG(j0) = oCnjBig.JAR5T4Ds(j0).Arr5
						End Select

						nrcnj = oCnjBig.IdxMaxRounded(j0)
						JarrModNr = ((oCnjBig.IdxMaxRounded(j0) + 1) / oDDvBig.h_FLD_NR) - 1

						For i As Int32 = 0 To JarrModNr ' loop sulle subsidiarie da join
							Dim mw As New JarrModAlignType(oDDvBig.h_FLD_UB, nrjBig - 1S)
							Sparini = i * oDDvBig.h_FLD_NR

							InstatJTENAlign(j0, mw, oDDvBig, oCnjBig, nrjBig, dmkBig, DDeBig)

							JarrModListBigTEN(j0).Add(mw)
						Next i
					Next
					Exit Sub
				End If


				' The 64-bit and 128-bit join arrays are the only widths that get an array here.
				' The loop below calls InstatJ064Align for every width other than 128.
				Select Case oCnjBig.EngineBit
					Case EngineBit.Bit064
						JOBjarr064 = oCnjBig.JAR5064.Arr5
					Case EngineBit.Bit128
						JOBjarr128 = oCnjBig.JAR5128.Arr5
					Case EngineBit.Bit256
					Case EngineBit.Bit512
				End Select

				nrcnj = oCnjBig.IdxMaxRounded()
				JarrModNr = ((oCnjBig.IdxMaxRounded + 1) / oDDvBig.h_FLD_NR) - 1

				For i As Integer = 0 To JarrModNr ' loop sulle subsidiarie da join
					Dim iw As New JarrModAlignType(oDDvBig.h_FLD_UB, nrjBig)
					Sparini = i * oDDvBig.h_FLD_NR
					If oCnjBig.EngineBit = EngineBit.Bit128 Then
						InstatJ128Align(iw, oDDvBig, nrjBig, dmkBig, DDeBig)
					Else
						InstatJ064Align(iw, oDDvBig, nrjBig, dmkBig, DDeBig)
					End If
					JarrModListBig.Add(iw)
				Next i
				' qui tutto ok

			End If
		End Sub

	End Class

End Module
