' Reads the result of a relational SQL query or a multidimensional MDX query and writes each
' returned value into the layout grid oStm.oLay.ValuesN. For every row or cell, the dimension
' member codes are looked up in entity indexes with BCodSeekIdx. The found Sidx positions are
' turned into offsets through BlkNEB.NEB, and their sum is split into an integer row and a
' five-digit fractional column. RdbMainSQLread walks a data reader and RdbMainMDXread walks a
' flattened cell set, while RdbMainMDXcube hands the cell set to RdbMainMDXcubeDO, which steps
' through axis positions like an odometer. The three readers share LP.DHpar/LP.DHcnj as scratch
' accumulators, and in vrb-only mode they just sum the value column into VrbTotal.
Imports System.Data.OleDb
Imports Microsoft.AnalysisServices.AdomdClient

Imports BEng.Lay_Rga1
Imports BEng.Lay_Rga3
Imports BEng.SKE_Main
Imports BEng.SKE_MDX_FRX
Imports BEng.RGA_01

Partial Module Lay_Rga2

	Partial Public NotInheritable Class RGT

		''' <summary>
		''' Walks every combination of positions on axes 0 to mAXX-1, innermost axis fastest.
		''' pVet(mAXX) is never assigned, so the last axis is always read at position 0. For each
		''' combination it resolves member codes to entity indexes, computes the grid cell and
		''' stores the cell value there.
		''' </summary>
		Private Function RdbMainMDXcubeDO(ByVal oStm As oStmType, ByVal HereCELL As CellSet, ByVal wDDv As Short,
											ByVal mNRD As Short, ByVal EDDe() As Short, ByVal Evrb() As Short, ByVal Is_3_For As Boolean,
											ByRef wLast As Integer) As Boolean
			Dim IsOK As Boolean
			Dim IsEndOfQuery As Boolean

			' mAXX is the highest axis index, so the odometer below covers axes 0 to mAXX-1.
			Dim mAXX As Short = HereCELL.Axes.Count - 1

			Dim iAXX As Short
			Dim wIdi As Short

			Dim pMAX(mAXX) As pMaxType
			Dim pVet(mAXX) As Integer
			Dim yOk As Boolean
			Dim nNumIsOk As Boolean
			Dim j As Short
			Dim ADDe As Short
			Dim wHere As String

			' Idf, IdsOK and SUniq are indexed by iAXX = axis + 1, while Ids is indexed by the
			' dimension number Evrb(iAXX). All of them hold up to 32 entries.
			Dim Idf(32) As Integer
			Dim Ids(32) As Long
			Dim IdsOK(32) As Boolean
			Dim SUniq(32) As String

			'     MATRIX de LETTURA - LOAD DATASET
			IsOK = False

			For iAXX = 0 To mAXX
				Idf(iAXX + 1) = -1
				pMAX(iAXX) = New pMaxType
				pMAX(iAXX).pMax = HereCELL.Axes(iAXX).Positions.Count - 1
			Next
			' Starting the innermost counter at -1 makes the first increment land on position 0.
			wIdi = mAXX - 1
			pMAX(wIdi).p = -1
			Do Until IsEndOfQuery
				yOk = False
				wIdi = mAXX - 1
				Do Until yOk
					pMAX(wIdi).p += 1
					If pMAX(wIdi).p <= pMAX(wIdi).pMax Then
						yOk = True
					Else
						' On overflow the axis wraps to 0 and the next outer axis is advanced. Its
						' Idf cache is cleared so its member code is looked up again. Overflow of
						' axis 0 ends the walk.
						pMAX(wIdi).p = 0
						Idf(wIdi + 1) = -1
						If wIdi = 0 Then
							IsEndOfQuery = True
							Exit Do
						Else
							wIdi -= 1
							Idf(wIdi + 1) = -1
						End If
					End If
				Loop

				If IsEndOfQuery Then Exit Do

				nNumIsOk = True

				For wIdi = 0 To mAXX - 1
					iAXX = wIdi + 1
					pVet(wIdi) = pMAX(wIdi).p
					ADDe = EDDe(Evrb(iAXX))
					' If the axis is still at the position already resolved, the cached SUniq is
					' reused. If an earlier lookup for it failed (IdsOK False), the whole
					' combination is skipped.
					If Idf(iAXX) = pMAX(wIdi).p Then
						If IdsOK(iAXX) = False Then
							nNumIsOk = False
							Exit For
						End If
						GoTo subSeek
					End If
					If HereCELL.Axes(wIdi).Positions.Count = 0 Then
						nNumIsOk = False
						Exit For
					End If
					' The member's UniqueName is shortened by GetShortCOD into the code that the
					' entity index is searched with.
					SUniq(iAXX) = GetShortCOD(oStm.oDtb, Trim(HereCELL.Axes(wIdi).Positions(pMAX(wIdi).p).Members(0).UniqueName))
subSeek:
					Idf(iAXX) = pMAX(wIdi).p
					IdsOK(iAXX) = True

					oStm.oDtb.ENT(ADDe).BCodSeekIdx(oStm, SUniq(iAXX), 0)
					If oStm.SessionDTB.oEnt(ADDe).NoMatch Then
						nNumIsOk = False
					Else
						Ids(Evrb(iAXX)) = oStm.SessionDTB.oEnt(ADDe).Sidx
						' The dimension's offset must exist inside NEB and must not be negative,
						' otherwise the combination gets no cell.
						If BlkNEB.NEBini(Evrb(iAXX)) + Ids(Evrb(iAXX)) > UBound(BlkNEB.NEB) OrElse BlkNEB.NEB(BlkNEB.NEBini(Evrb(iAXX)) + Ids(Evrb(iAXX))) < 0.0# Then nNumIsOk = False
					End If

				Next

				If nNumIsOk Then

					nNumIsOk = False

					' pVet gives one position per axis as the cell coordinates.
					If IsNothing(HereCELL.Item(pVet).Value) = False Then

						wHere = HereCELL.Item(pVet).Value.ToString
						nNumIsOk = wHere <> Nothing

						If nNumIsOk Then
							yOk = True
							LP.DHpar = New Decimal(0.0#)
							LP.DHcnj = New Decimal(0.0#)
							' The grid coordinate is the sum of the per-dimension NEB offsets.
							' With Is_3_For, the last dimension uses slot wLast + 1 instead of its
							' looked-up index.
							For j = 1 To mNRD
								If Is_3_For And j = mNRD Then
									LP.DHpar += BlkNEB.NEB(BlkNEB.NEBini(j) + wLast + 1)
								Else
									If BlkNEB.NEBini(j) + Ids(j) > UBound(BlkNEB.NEB) Then
										yOk = False
										For iAXX = 1 To mAXX
											' A failed offset marks every axis mapped to this
											' dimension as bad. Later combinations that keep that
											' axis position are then skipped at the cache check.
											If Evrb(iAXX) = j Then IdsOK(iAXX) = False
										Next
										Exit For
									End If
									If BlkNEB.NEB(BlkNEB.NEBini(j) + Ids(j)) < 0.0# Then
										yOk = False
										For iAXX = 1 To mAXX
											If Evrb(iAXX) = j Then IdsOK(iAXX) = False
										Next
										Exit For
									End If

									LP.DHpar += BlkNEB.NEB(BlkNEB.NEBini(j) + Ids(j))
								End If
							Next
							If yOk Then
								Dim cDHpar As Double
								Dim cDHcnj As Long
								' The integer part is the row and five fractional digits are the
								' column. For example, 12.00345 gives row 12 and column 345.
								cDHpar = Int(LP.DHpar)
								cDHcnj = (LP.DHpar - cDHpar) * 100000

								If Is_3_For Then
									' With Is_3_For, the computed row is only a key into
									' ValuesROW, whose Vrow gives the real grid row.
									cDHpar = oStm.oLay.ValuesROW(cDHpar).Vrow
								End If

								' Types 5, 6 and 8 are stored as text with trailing blanks trimmed
								' and "|" turned into line breaks. Type 7 is stored as is. Any
								' other type is added as a number, so several hits on the same
								' cell accumulate.
								Select Case oStm.oDtb.DDv(wDDv).typ
									Case 5, 6, 8
										oStm.oLay.ValuesN(cDHpar, cDHcnj) = Replace(RTrim(wHere), "|", vbCrLf)
									Case 7
										oStm.oLay.ValuesN(cDHpar, cDHcnj) = wHere
									Case Else
										oStm.oLay.ValuesN(cDHpar, cDHcnj) += CType(wHere, Double)
								End Select
							End If
						End If
					End If
				End If
			Loop

			Return IsOK

		End Function

		''' <summary>
		''' Returns 0 unless the DDv entry has a protocol with a nonzero field count of at least nrd
		''' + 1 and its named connection loads. As side effects it sets oCon.ReadCampNr and
		''' oCon.RDBMStype.
		''' </summary>
		Public Function GetRDBMStype(ByVal oStm As oStmType, ByRef wDDv As Object) As Short
			Dim wMyProt As Short
			Dim oRea As DReadProtocol
			Dim myRName As String
			Dim myRobj As DReadConnection

			GetRDBMStype = 0

			wMyProt = oStm.oDtb.DDv(wDDv).prot
			If wMyProt <> 0 Then
				oRea = DReadProtocols.LoadProtocol(oStm, wMyProt)
				oStm.SessionDTB.oCon.ReadCampNr = oRea.Field.Length
				If oStm.SessionDTB.oCon.ReadCampNr Then
					If oStm.SessionDTB.oCon.ReadCampNr >= (oStm.oDtb.DDv(wDDv).Dims.nrd + 1) Then
						myRName = oRea.conName
						myRobj = DReadConnections.LoadConnection(myRName)
						If IsNothing(myRobj) = False Then
							oStm.SessionDTB.oCon.RDBMStype = myRobj.conRDBMStype
							GetRDBMStype = oStm.SessionDTB.oCon.RDBMStype
						End If
					End If
				End If
			End If
		End Function

		''' <summary>
		''' Runs HEREquery on the session connection and maps each reader row into the grid. Edrs(k)
		''' is the column ordinal of dimension k, and the value is read from ordinal mNRD. The
		''' function returns True only after the full, non-vrb read.
		''' </summary>
		Private Function RdbMainSQLread(ByVal oStm As oStmType, ByRef wDDv As Short, ByRef wVrbOnly As Boolean,
										ByRef VrbTotal As Double, ByRef EDDe() As Short, ByRef Edrs() As Short,
										ByRef HSEL As BoardDBConnection.TransactionalDataSetPager, ByRef HEREquery As String,
										ByRef eti As Short, ByRef Is_3_For As Boolean,
										ByRef wLast As Integer, ByVal mNRD As Short) As Boolean

			Dim oLay As LayoutType
			Dim kVrb As Integer
			Dim kDrs As Integer
			Dim wCountRow As Integer

			Dim Ids(32) As Integer
			Dim sUni1(32) As String
			Dim sUni2(32) As String
			Dim ida(32) As Boolean

			Dim hhID As Short
			Dim IsOK As Boolean
			Dim sUniq As String
			Dim sUniqTest As String

			Dim cTimeType As Short
			Dim cDHpar As Double
			Dim cDHcnj As Integer
			Dim mStrVal As String

			oLay = oStm.oLay

			'===============================================================================================
			'    READ DATASET
			'===============================================================================================

			RdbMainSQLread = False

			' The query is logged before line breaks are flattened to spaces. Because HEREquery is
			' ByRef, the caller also gets the flattened text.
			oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, HEREquery)
			HEREquery = Replace(HEREquery, vbCrLf, " ")
			HEREquery = Replace(HEREquery, vbCr, " ")
			HEREquery = Replace(HEREquery, vbLf, " ")

			Dim Lcom = oStm.SessionDTB.oCon.NFCT.Command
			Lcom.CommandText = HEREquery
			Lcom.Connection = oStm.SessionDTB.oCon.NCON

			oStm.SessionDTB.oCon.NDST = Lcom.ExecuteReader

			With oStm.SessionDTB.oCon.NDST

				wCountRow = 0

				LP.DHpar = New Decimal(0.0#)
				LP.DHcnj = New Decimal(0.0#)
				LP.mNRJ = 1
				' Each dimension entity is switched to its code index and rewound before the code
				' seeks below.
				For hhID = 1 To mNRD
					oStm.SessionDTB.oEnt(EDDe(hhID)).Index = ENTindexEnum.cod
					oStm.oDtb.ENT(EDDe(hhID)).MoveFirst(oStm)
				Next

				If wVrbOnly Then
					VrbTotal = 0
					Do While .Read
						If IsNothing(.GetValue(mNRD)) = False Then
							wCountRow += 1
							' Val only understands a dot as decimal separator and stops at the
							' first other character, so "12,5" adds 12.
							VrbTotal += Val(.GetValue(mNRD).ToString)
						End If
					Loop
					If Not .IsClosed Then .Close()
				Else
					kDrs = 0

					' Only when the time slot eti points to entity 7 is its column type passed to
					' GetFieldType. A resulting kDrs of 3 makes that column formatted as yyyyMMdd.
					If eti > 0 Then
						If EDDe(eti) = 7 Then
							GetFieldType(.GetFieldType(Edrs(eti)), kDrs)
						End If
					End If

					Do While .Read

						wCountRow += 1

						' Rows whose value column is DBNull are counted but produce no cell.
						IsOK = Not .IsDBNull(mNRD)

						If IsOK Then

							For kVrb = 1 To mNRD

								sUniq = .GetValue(Edrs(kVrb)).ToString

								' Null or blank codes are mapped to "_" so they can still be
								' searched.
								If IsNothing(sUniq) Then
									sUniq = "_"
								Else
									sUniq = RTrim(sUniq)
									If sUniq = String.Empty Then
										sUniq = "_"
									End If
								End If

								sUni1(kVrb) = sUniq

								' sUni2 and ida remember the previous row's code and whether its
								' lookup succeeded. A repeated code reuses Ids(kVrb) without
								' seeking, or rejects the row at once if that lookup had failed.
								' Continue For also skips the time conversion.
								If sUni2(kVrb) = sUni1(kVrb) Then
									If ida(kVrb) = True Then
										Continue For
									Else
										IsOK = False
										Exit For
									End If
								Else
									sUni2(kVrb) = sUni1(kVrb)
									ida(kVrb) = True
								End If

								If eti = kVrb Then
									If kDrs = 3 Then
										If Not .IsDBNull(Edrs(kVrb)) Then sUni1(kVrb) = Format(.GetValue(Edrs(kVrb)), "yyyyMMdd")
									Else
										' If RdbTime leaves the code unchanged, eti is set to 0.
										' This stops conversion for later rows and, being ByRef,
										' is also seen by the caller.
										sUniqTest = RdbTime(oStm, EDDe(kVrb), sUni1(kVrb))
										If sUni1(kVrb) = sUniqTest Then
											eti = 0
										End If
									End If
								End If

								oStm.oDtb.ENT(EDDe(kVrb)).BCodSeekIdx(oStm, sUni1(kVrb), 0)
								If Not oStm.SessionDTB.oEnt(EDDe(kVrb)).NoMatch Then
									Ids(kVrb) = oStm.SessionDTB.oEnt(EDDe(kVrb)).Sidx
								Else
									IsOK = False
									ida(kVrb) = False
									Exit For
								End If
							Next
						End If

						If IsOK Then

							LP.DHpar = New Decimal(0.0#)
							LP.DHcnj = New Decimal(0.0#)

							For kVrb = 1 To mNRD
								' The offset summing, bounds checks and Is_3_For handling match
								' RdbMainMDXcubeDO. Here a failure clears ida so the same code is
								' rejected on the following rows.
								If Is_3_For And kVrb = mNRD Then
									LP.DHpar += BlkNEB.NEB(BlkNEB.NEBini(kVrb) + wLast + 1)
								Else
									If BlkNEB.NEBini(kVrb) + Ids(kVrb) > UBound(BlkNEB.NEB) Then
										IsOK = False
										ida(kVrb) = False
										Exit For
									End If
									If BlkNEB.NEB(BlkNEB.NEBini(kVrb) + Ids(kVrb)) < 0.0# Then
										IsOK = False
										ida(kVrb) = False
										Exit For
									End If

									LP.DHpar += BlkNEB.NEB(BlkNEB.NEBini(kVrb) + Ids(kVrb))
								End If
							Next

							If IsOK Then
								cDHpar = Int(LP.DHpar)
								cDHcnj = (LP.DHpar - cDHpar) * 100000

								If Is_3_For Then
									cDHpar = oLay.ValuesROW(cDHpar).Vrow
								End If

								cTimeType = oStm.oDtb.DDv(wDDv).typ
								Select Case cTimeType
									Case 5, 6, 8
										mStrVal = String.Empty
										mStrVal = RTrim(.GetValue(mNRD).ToString)
										oLay.ValuesN(cDHpar, cDHcnj) = Replace(mStrVal, "|", vbCrLf)
									Case 7
										oLay.ValuesN(cDHpar, cDHcnj) = .GetValue(mNRD).ToString
									Case Else
										' With a comma decimal character, CType parses by the
										' current culture ("1,5" gives 1.5). Otherwise Val parses
										' with a dot.
										If wbDecChar = Asc(",") Then
											oLay.ValuesN(cDHpar, cDHcnj) += CType(.GetValue(mNRD).ToString, Double)
										Else
											oLay.ValuesN(cDHpar, cDHcnj) += Val(.GetValue(mNRD).ToString)
										End If
								End Select
							End If

						End If

					Loop	' al prossimo record...

					If Not .IsClosed Then
						.Close()
						.Dispose()
					End If

					' The pager passed in is closed and cleared so the caller does not reuse it.
					If Not IsNothing(HSEL) Then
						HSEL.Close()
						HSEL = Nothing
					End If

					RdbMainSQLread = True

				End If

			End With

		End Function

		''' <summary>
		''' Runs the MDX text on the NCAT connection and keeps the cell set in FlatMDX.HereCELL. If
		''' FlatMDX.Initialize fails the result stays False. In vrb-only mode the value field of
		''' each flat row is summed, and otherwise cell walking is done by RdbMainMDXcubeDO.
		''' </summary>
		Private Function RdbMainMDXcube(ByVal oStm As oStmType, ByRef FlatMDX As SKE_MDX_FRX, ByRef wDDv As Short, ByRef wVrbOnly As Boolean,
										ByRef VrbTotal As Double, ByRef EDDe() As Short, ByRef Edrs() As Short, ByVal Evrb() As Short,
										ByRef HSEL As BoardDBConnection.TransactionalDataSetPager, ByRef HEREquery As String, ByRef eti As Short,
										ByRef Is_3_For As Boolean, ByRef wLast As Integer, ByVal mNRD As Short) As Boolean
			Dim j As Integer
			Dim i As Integer

			Dim wCountRow As Integer

			RdbMainMDXcube = False

			oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, HEREquery)
			HEREquery = Replace(HEREquery, vbCrLf, " ")
			HEREquery = Replace(HEREquery, vbCr, " ")
			HEREquery = Replace(HEREquery, vbLf, " ")

			Dim Lmdx = New AdomdCommand

			Lmdx = oStm.SessionDTB.oCon.NCAT.CreateCommand
			Lmdx.CommandText = HEREquery
			Lmdx.Connection = oStm.SessionDTB.oCon.NCAT

			FlatMDX.HereCELL = Lmdx.ExecuteCellSet

			If FlatMDX.Initialize Then

				wCountRow = 0

				LP.DHpar = New Decimal(0.0#)
				LP.DHcnj = New Decimal(0.0#)
				LP.mNRJ = 1
				For j = 1 To mNRD
					oStm.SessionDTB.oEnt(EDDe(j)).Index = ENTindexEnum.cod
					oStm.oDtb.ENT(EDDe(j)).MoveFirst(oStm)
				Next

				If wVrbOnly Then
					VrbTotal = 0
					Do While FlatMDX.FlatRow > 0
						If IsNothing(FlatMDX.FieldValue(mNRD)) = False Then
							wCountRow += 1
							' Unlike the SQL reader, the value is parsed with CType, that is, by
							' the current culture.
							VrbTotal += CType(FlatMDX.FieldValue(mNRD).ToString, Double)
						End If
					Loop

				Else
					i = 0

					If eti > 0 Then
						If EDDe(eti) = 7 Then
							GetFieldType(FlatMDX.FieldValue(Edrs(eti)).GetType, i)
						End If
					End If

					RdbMainMDXcubeDO(oStm, FlatMDX.HereCELL, wDDv, mNRD, EDDe, Evrb, Is_3_For, wLast)

					If Not IsNothing(HSEL) Then
						HSEL.Close()
						HSEL = Nothing
					End If

					RdbMainMDXcube = True

				End If
			Else
				Exit Function
			End If

		End Function

		''' <summary>
		''' Same row handling as RdbMainSQLread, but rows come from FlatMDX.FlatRow and fields from
		''' FlatMDX.FieldValue instead of a data reader. There is no reader to close, only the HSEL
		''' pager.
		''' </summary>
		Private Function RdbMainMDXread(ByVal oStm As oStmType, ByRef FlatMDX As SKE_MDX_FRX, ByRef wDDv As Short,
										ByRef wVrbOnly As Boolean, ByRef VrbTotal As Double,
										ByRef EDDe() As Short, ByRef Edrs() As Short,
										ByRef HSEL As BoardDBConnection.TransactionalDataSetPager,
										ByRef HEREquery As String, ByRef eti As Short,
										ByRef Is_3_For As Boolean, ByRef wLast As Integer,
										ByVal mNRD As Short) As Boolean

			Dim kVrb As Integer
			Dim kDrs As Integer
			Dim wCountRow As Integer

			Dim Ids(32) As Integer
			Dim sUni1(32) As String
			Dim sUni2(32) As String
			Dim ida(32) As Boolean

			Dim IsOK As Boolean
			Dim sUniq As String
			Dim sUniqTest As String

			Dim cTimeType As Short
			Dim cDHpar As Double
			Dim cDHcnj As Integer
			Dim mStrVal As String

			Dim j As Integer

			'===============================================================================================
			'    READ DATASET
			'===============================================================================================

			RdbMainMDXread = False

			oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, HEREquery)
			HEREquery = Replace(HEREquery, vbCrLf, " ")
			HEREquery = Replace(HEREquery, vbCr, " ")
			HEREquery = Replace(HEREquery, vbLf, " ")

			Dim Lmdx = New AdomdCommand

			Lmdx = oStm.SessionDTB.oCon.NCAT.CreateCommand
			Lmdx.CommandText = HEREquery
			Lmdx.Connection = oStm.SessionDTB.oCon.NCAT

			FlatMDX.HereCELL = Lmdx.ExecuteCellSet

			If FlatMDX.Initialize Then

				wCountRow = 0

				LP.DHpar = New Decimal(0.0#)
				LP.DHcnj = New Decimal(0.0#)
				LP.mNRJ = 1
				For j = 1 To mNRD
					oStm.SessionDTB.oEnt(EDDe(j)).Index = ENTindexEnum.cod
					oStm.oDtb.ENT(EDDe(j)).MoveFirst(oStm)
				Next

				If wVrbOnly Then
					VrbTotal = 0
					Do While FlatMDX.FlatRow > 0
						If IsNothing(FlatMDX.FieldValue(mNRD)) = False Then
							wCountRow += 1
							VrbTotal += CType(FlatMDX.FieldValue(mNRD).ToString, Double)
						End If
					Loop


				Else
					kDrs = 0

					If eti > 0 Then
						If EDDe(eti) = 7 Then
							GetFieldType(FlatMDX.FieldValue(Edrs(eti)).GetType, kDrs)
						End If
					End If

					Do While FlatMDX.FlatRow > 0

						wCountRow += 1

						' A row is kept only when its value field is not Nothing.
						IsOK = IsNothing(FlatMDX.FieldValue(mNRD)) = False

						If IsOK Then

							For kVrb = 1 To mNRD

								sUniq = FlatMDX.FieldValue(Edrs(kVrb)).ToString

								If IsNothing(sUniq) Then
									sUniq = "_"
								Else
									sUniq = RTrim(sUniq)
									If sUniq = String.Empty Then
										sUniq = "_"
									End If
								End If

								sUni1(kVrb) = sUniq

								If sUni2(kVrb) = sUni1(kVrb) Then
									If ida(kVrb) = True Then
										Continue For
									Else
										IsOK = False
										Exit For
									End If
								Else
									sUni2(kVrb) = sUni1(kVrb)
									ida(kVrb) = True
								End If

								If eti = kVrb Then
									If kDrs = 3 Then
										' Unlike the SQL path, the date field is formatted without
										' a null check.
										sUni1(kVrb) = Format(FlatMDX.FieldValue(Edrs(kVrb)), "yyyyMMdd")
									Else
										sUniqTest = RdbTime(oStm, EDDe(kVrb), sUni1(kVrb))
										If sUni1(kVrb) = sUniqTest Then
											eti = 0
										End If
									End If
								End If

								oStm.oDtb.ENT(EDDe(kVrb)).BCodSeekIdx(oStm, sUni1(kVrb), 0)
								If Not oStm.SessionDTB.oEnt(EDDe(kVrb)).NoMatch Then
									Ids(kVrb) = oStm.SessionDTB.oEnt(EDDe(kVrb)).Sidx
								Else
									IsOK = False
									ida(kVrb) = False
									Exit For
								End If
							Next
						End If

						If IsOK Then

							LP.DHpar = New Decimal(0.0#)
							LP.DHcnj = New Decimal(0.0#)

							For kVrb = 1 To mNRD
								If Is_3_For And kVrb = mNRD Then
									LP.DHpar += BlkNEB.NEB(BlkNEB.NEBini(kVrb) + wLast + 1)
								Else
									If BlkNEB.NEBini(kVrb) + Ids(kVrb) > UBound(BlkNEB.NEB) Then
										IsOK = False
										ida(kVrb) = False
										Exit For
									End If
									If BlkNEB.NEB(BlkNEB.NEBini(kVrb) + Ids(kVrb)) < 0.0# Then
										IsOK = False
										ida(kVrb) = False
										Exit For
									End If

									LP.DHpar += BlkNEB.NEB(BlkNEB.NEBini(kVrb) + Ids(kVrb))
								End If
							Next

							If IsOK Then
								cDHpar = Int(LP.DHpar)
								cDHcnj = (LP.DHpar - cDHpar) * 100000

								If Is_3_For Then
									cDHpar = oStm.oLay.ValuesROW(cDHpar).Vrow
								End If

								cTimeType = oStm.oDtb.DDv(wDDv).typ
								Select Case cTimeType
									Case 5, 6, 8
										mStrVal = String.Empty
										mStrVal = RTrim(FlatMDX.FieldValue(mNRD).ToString)
										oStm.oLay.ValuesN(cDHpar, cDHcnj) = Replace(mStrVal, "|", vbCrLf)
									Case 7
										oStm.oLay.ValuesN(cDHpar, cDHcnj) = FlatMDX.FieldValue(mNRD).ToString
									Case Else
										' Numeric values always go through CType here, regardless
										' of wbDecChar.
										oStm.oLay.ValuesN(cDHpar, cDHcnj) += CType(FlatMDX.FieldValue(mNRD).ToString, Double)
								End Select
							End If

						End If

					Loop	' al prossimo record...

					If Not IsNothing(HSEL) Then
						HSEL.Close()
						HSEL = Nothing
					End If

					RdbMainMDXread = True

				End If

			End If

		End Function

	End Class

End Module
