Imports System.Data.SqlClient
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports Microsoft.AnalysisServices.AdomdClient

Imports BoardAdapters
Imports BoardSharedStructures
Imports BoardUtilities
Imports ValetSharedStructures

Partial Public Module TYPES_DB

#Region "JAR5T4DS"

	Partial Public Structure JAR5T4Dtype

		Public Sub WrapToArray(ByVal nrcnjRounded As UInteger)

			Arr5 = New List(Of ULong())
			Dim iStart As UInteger = 0

			' Chunk i holds indexes from i*K_JARR. The last chunk is cut at nrcnjRounded Mod
			' K_JARR, so nrcnjRounded must cover the highest stored index.
			For i As Short = 0 To lstCur

				iStart = i * K_JARR

				If i = lstCur Then

					Dim u((nrcnjRounded Mod K_JARR)) As ULong

					For Each k In Dic5(i).Keys
						u(Dic5(i)(k) - iStart) = k
					Next

					Dim t As Integer = Dic5(i).Count
					' Unused tail slots get the sentinel. This relies on the last chunk's indexes
					' running contiguously from its start.
					For g As UInteger = t To (nrcnjRounded Mod K_JARR)

						u(g) = 0 '0 is illegal both for Hash and Jdx

					Next

					Arr5.Add(u)

				Else

					Dim u((K_JARR - 1)) As ULong

					For Each k In Dic5(i).Keys
						u(Dic5(i)(k) - iStart) = k
					Next

					Arr5.Add(u)

				End If

			Next

		End Sub

		Public Sub CloneArray(ByRef TargetArray As List(Of ULong()))

			TargetArray = New List(Of ULong())

			For Each u In Arr5

				Dim v(u.Length - 1) As ULong

				Array.Copy(u, v, u.Length)

				TargetArray.Add(v)

			Next

		End Sub

		Public Function HshOf(ByVal i As UInteger) As ULong

			HshOf = Arr5(i \ K_JARR)(i Mod K_JARR)

		End Function

		Public Sub Clear(ByRef IdxsMax As Integer)

			IdxsMax = 0

			If Not IsNothing(Dic5) Then

				Dic5.Clear()
				lstCur = 0
				Dic5.Add(New Dictionary(Of ULong, UInteger))
				' The sentinel is put back so index 0 stays reserved after clearing.
				Dic5(0).Add(0UL, 0UI) '0 is illegal both for Hash And Jdx

			End If

			If Not IsNothing(Arr5) Then

				Arr5.Clear()

			End If

		End Sub


	End Structure

#End Region

#Region "JAR5128Ds"

	''' <summary>
	''' Being a structure, a copy shares Dic5 with the original but gets its own lstCur. Add and
	''' IdxOf must therefore run on the field held in DDjType.
	''' </summary>
	Public Structure JAR5128type

		Public lstCur As Integer
		Public Dic5 As List(Of Dictionary(Of Decimal, Integer))
		Public Arr5 As List(Of Decimal())
		Public Arr5MxDyn As List(Of Decimal())
		Public oDtb As oDtbType
		Public oDDj As DDjType

		Public Sub Add(ByVal HshJ As Decimal, ByVal i As Integer)

			' A chunk is closed once it holds K_JARR entries, and the first chunk counts its
			' sentinel among them.
			If Dic5(lstCur).Count = K_JARR Then

				Dic5.Add(New Dictionary(Of Decimal, Integer))
				lstCur += 1

			End If

			Dic5(lstCur).Add(HshJ, i)

		End Sub

		''' <summary>
		''' Returns 0 when the hash is absent. 0 is the sentinel's index, so it never names a real
		''' entry.
		''' </summary>
		Public Function IdxOf(ByVal HshJ As Decimal) As Integer

			Dim tmpIdx As Integer

			For j As Short = 0 To lstCur
				If Dic5(j).TryGetValue(HshJ, tmpIdx) Then
					Return tmpIdx
				End If
			Next

		End Function

		''' <summary>
		''' This function should return immediately an Idx for an HshJ. If this cnj is already in this cache
		''' the correct Idx is returned (and Added is set to false).
		''' If this cnj is not present, it should be added to the cache, and an uptodate Idx given (the same number is the number of cnjs globally registered).
		''' If this Dtb is distributed, this number should be taken from Cluster (be it set as a Valet member or as the Cluster Director),
		''' trying not to lock KLM while all this management is done.
		''' </summary>
		''' <param name="HshJ">Cnj to add</param>
		''' <param name="IdxMax">Current value for nr of added Cnjs</param>
		''' <param name="Added">Returny param telling the caller if the Cnj was added to that corrent Dtb</param>
		''' <param name="IsDataEntryPhisical">If true this is part of a DataEntry process. Under normal conditions this is meaningless, because INSERTs are related to batchs, not to RMG jobs, but during Compact this info should be used with great care. IN DUBIO keep false</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function IdxOf(ByVal HshJ As Decimal, ByRef IdxMax As Integer, Optional ByRef Added As Boolean = False, Optional ByVal KLMcalling As Boolean = False, Optional ByVal IsDataEntryPhisical As Boolean = False) As Integer

			'''' NB: THIS METHOD MUST BE RIGOROUSLY CODED AS THREAD_SAFE!!!
			'''' IDXsMAX IS PASSED BY REF AND, AS SUCH, IS MUCH MORE PERFORMANT THAN THE Oddj.IdxMax
			SyncLock oDDj.SLK_CNJ

				Added = False

				With oDDj

					Dim tmpIdx As Integer

					' Lookup comes before any booking or counter change. An existing hash returns
					' its index with Added left False and makes no cluster call.
					For j As Short = 0 To lstCur
						If Dic5(j).TryGetValue(HshJ, tmpIdx) Then
							Return tmpIdx
						End If
					Next

					If oDtb.iSlave Then

						If IamMaster Then

							' A booking held by someone else is polled six times, one second
							' apart, while SLK_CNJ stays held. Every other insert on this DDj
							' therefore waits up to about six seconds before this throws.
							If .KLS_Booked AndAlso Not .KLS_BookedByThisSlave Then

								For j As Short = 0 To 5

									If .KLS_Booked Then
										Thread.Sleep(1000)
									Else
										Exit For
									End If


								Next

								If .KLS_Booked Then

									Throw New BoardServerException(BoardErrorCodes.CannotManageSparsity, "Unable to manage sparsity - try later")

								End If

							End If

							' On the master the index comes from the local counter. KLM and
							' data-entry calls skip the booking.
							IdxMax += 1

							If Not KLMcalling AndAlso Not IsDataEntryPhisical Then

								.KLS_Booked = True
								.KLS_BookedByThisSlave = True
								'And release upon receive of .5064 disjoint cjrrs column

							End If

						Else

							' A slave that already holds the booking numbers locally without
							' asking the cluster.
							If .KLS_BookedByThisSlave Then

								IdxMax += 1

							Else

								' Only a slave without its own booking asks the cluster for the
								' index, and -1 means none was granted. The hash is converted to
								' ULong here, so it must fit that range or the conversion throws.
								Dim res = KLS_GetNewCnjIdx(oDtb.DbNam, .iDDj, CType(HshJ, ULong), IsDataEntryPhisical, 0)

								If res.IdxMax = -1 Then Throw New BoardServerException(BoardErrorCodes.CannotManageSparsity, "Unable to manage sparsity - try later")
								IdxMax = res.IdxMax

								'NB: Si puo' sparare il NEW Sparse se si e' in Stato USABLE (se la connessione e' ON-LINE ovviamente

								If Not IsDataEntryPhisical Then .KLS_BookedByThisSlave = True

							End If

						End If

					Else
						'Single User Cluster
						IdxMax += 1

					End If

					If IamMaster Then

						If KLMcalling Then

							' A KLM caller on the master gets -1 when the DDj is already booked.
							' The hash is then neither stored in Dic5 nor merged into any delta.
							If .KLS_Booked Then

								IdxMax -= 1
								Return -1

							Else

								If Not IsDataEntryPhisical Then

									.KLS_Booked = True
									.KLS_BookedByThisSlave = False
									'And release upon receive OF KLM uploading command

								End If

							End If

						End If

					End If

					' The delta is written before Add. If the merge throws, the hash stays out of
					' Dic5.
					If IamMaster Then

						oDtb.KLMdeltaJarrs.MergeJarr128(.iDDj, HshJ, IdxMax)

					ElseIf oDtb.iSlave Then

						oDtb.KLSdeltaJarrs.MergeJarr128(.iDDj, HshJ, IdxMax)

					End If

					Call Add(HshJ, IdxMax)
					Added = True
					Return IdxMax

				End With

			End SyncLock

		End Function

		''' <summary>
		''' Adds an index assigned elsewhere. A hash already present returns False and changes
		''' nothing. oDDj.IdxMax is raised so later local increments do not reuse Idx. SLK_CNJ is
		''' not taken here.
		''' </summary>
		Public Function IdxMerge(ByVal HshJ As Decimal, ByRef Idx As Integer) As Boolean

			For j As Short = 0 To lstCur
				If Dic5(j).ContainsKey(HshJ) Then Return False
			Next

			Call Add(HshJ, Idx)
			oDDj.IdxMax = Math.Max(oDDj.IdxMax, Idx)

			Return True

		End Function


		Public Sub WrapToArray(ByVal nrcnjRounded As Integer)

			Arr5 = New List(Of Decimal())
			Dim iStart As Integer = 0

			' Chunk i holds indexes from i*K_JARR. The last chunk gets nrcnjRounded Mod K_JARR + 1
			' slots, so nrcnjRounded must be at least the highest stored index.
			For i As Short = 0 To lstCur

				iStart = i * K_JARR

				If i = lstCur Then

					Dim u((nrcnjRounded Mod K_JARR)) As Decimal

					For Each k In Dic5(i).Keys
						u(Dic5(i)(k) - iStart) = k
					Next

					Dim t As Integer = Dic5(i).Count
					' Slots from the entry count to the end get the sentinel, so unused positions
					' never read as a real hash. This relies on the last chunk's indexes running
					' contiguously from its start.
					For g As Integer = t To (nrcnjRounded Mod K_JARR)

						' -1 matches the sentinel InitializeJAR5 puts in the first Decimal chunk.
						u(g) = Decimal.MinusOne '-1 is illegal both for Hash and Jdx

					Next

					Arr5.Add(u)

				Else

					Dim u((K_JARR - 1)) As Decimal

					For Each k In Dic5(i).Keys
						u(Dic5(i)(k) - iStart) = k
					Next

					Arr5.Add(u)

				End If

			Next

		End Sub

		Public Sub CloneArray(ByRef TargetArray As List(Of Decimal()))

			TargetArray = New List(Of Decimal())

			' Each chunk is copied into a new array, so writes to the target do not reach Arr5.
			' Arr5 must already be built.
			For Each u In Arr5

				Dim v(u.Length - 1) As Decimal

				Array.Copy(u, v, u.Length)

				TargetArray.Add(v)

			Next

		End Sub

		Public Function HshOf(ByVal i As Integer) As Decimal

			' Index i reads chunk i \ K_JARR at offset i Mod K_JARR, so it is valid only after
			' WrapToArray has covered i.
			HshOf = Arr5(i \ K_JARR)(i Mod K_JARR)

		End Function

	End Structure

#End Region

#Region "JAR5064Ds"

	Public Structure JAR5064type

		Public lstCur As Integer
		Public Dic5 As List(Of Dictionary(Of Double, Integer))
		Public Arr5 As List(Of Double())
		Public Arr5MxDyn As List(Of Double())
		Public oDtb As oDtbType
		Public oDDj As DDjType

		Public Sub Add(ByVal HshJ As Double, ByVal i As Integer)

			If Dic5(lstCur).Count = K_JARR Then

				Dic5.Add(New Dictionary(Of Double, Integer))
				lstCur += 1

			End If

			Dic5(lstCur).Add(HshJ, i)

		End Sub

		Public Function IdxOf(ByVal HshJ As Double) As Integer

			Dim tmpIdx As Integer

			For j As Short = 0 To lstCur
				If Dic5(j).TryGetValue(HshJ, tmpIdx) Then
					Return tmpIdx
				End If
			Next

		End Function

		''' <summary>
		''' This function should return immediately an Idx for an HshJ. If this cnj is already in this cache
		''' the correct Idx is returned (and Added is set to false).
		''' If this cnj is not present, it should be added to the cache, and an uptodate Idx given (the same number is the number of cnjs globally registered).
		''' If this Dtb is distributed, this number should be taken from Cluster (be it set as a Valet member or as the Cluster Director),
		''' trying not to lock KLM while all this management is done.
		''' </summary>
		''' <param name="HshJ">Cnj to add</param>
		''' <param name="IdxMax">Current value for nr of added Cnjs</param>
		''' <param name="Added">Returny param telling the caller if the Cnj was added to that corrent Dtb</param>
		''' <param name="IsDataEntryPhisical">If true this is part of a DataEntry process. Under normal conditions this is meaningless, because INSERTs are related to batchs, not to RMG jobs, but during Compact this info should be used with great care. IN DUBIO keep false</param>
		''' <returns></returns>
		''' <remarks></remarks>
		Public Function IdxOf(ByVal HshJ As Double, ByRef IdxMax As Integer, Optional ByRef Added As Boolean = False, Optional ByVal KLMcalling As Boolean = False, Optional ByVal IsDataEntryPhisical As Boolean = False) As Integer

			'''' NB: THIS METHOD MUST BE RIGOROUSLY CODED AS THREAD_SAFE!!!
			'''' IDXsMAX IS PASSED BY REF AND, AS SUCH, IS MUCH MORE PERFORMANT THAN THE Oddj.IdxMax
			SyncLock oDDj.SLK_CNJ

				Added = False

				With oDDj

					Dim tmpIdx As Integer

					For j As Short = 0 To lstCur
						If Dic5(j).TryGetValue(HshJ, tmpIdx) Then
							Return tmpIdx
						End If
					Next

					If oDtb.iSlave Then

						If IamMaster Then

							' Same wait as the Decimal table: up to six polls one second apart,
							' under SLK_CNJ.
							If .KLS_Booked AndAlso Not .KLS_BookedByThisSlave Then

								For j As Short = 0 To 5

									If .KLS_Booked Then
										Thread.Sleep(1000)
									Else
										Exit For
									End If


								Next

								If .KLS_Booked Then

									Throw New BoardServerException(BoardErrorCodes.CannotManageSparsity, "Unable to manage sparsity - try later")

								End If

							End If

							IdxMax += 1

							If Not KLMcalling AndAlso Not IsDataEntryPhisical Then

								.KLS_Booked = True
								.KLS_BookedByThisSlave = True
								'And release upon receive of .5064 disjoint cjrrs column

							End If

						Else

							If .KLS_BookedByThisSlave Then

								IdxMax += 1

							Else

								' The Double hash is converted to ULong for the cluster call, so
								' it must fit that range.
								Dim res = KLS_GetNewCnjIdx(oDtb.DbNam, .iDDj, CType(HshJ, ULong), IsDataEntryPhisical, 0)

								If res.IdxMax = -1 Then Throw New BoardServerException(BoardErrorCodes.CannotManageSparsity, "Unable to manage sparsity - try later")
								IdxMax = res.IdxMax

								'NB: Si puo' sparare il NEW Sparse se si e' in Stato USABLE (se la connessione e' ON-LINE ovviamente

								If Not IsDataEntryPhisical Then .KLS_BookedByThisSlave = True

							End If

						End If

					Else
						'Single User Cluster
						IdxMax += 1

					End If

					If IamMaster Then

						If KLMcalling Then

							' As in the Decimal table, -1 tells a KLM caller the DDj is booked and
							' nothing is stored.
							If .KLS_Booked Then

								IdxMax -= 1
								Return -1

							Else

								If Not IsDataEntryPhisical Then

									.KLS_Booked = True
									.KLS_BookedByThisSlave = False
									'And release upon receive OF KLM uploading command

								End If

							End If

						End If

					End If

					If IamMaster Then

						oDtb.KLMdeltaJarrs.MergeJarr064(.iDDj, HshJ, IdxMax)

					ElseIf oDtb.iSlave Then

						oDtb.KLSdeltaJarrs.MergeJarr064(.iDDj, HshJ, IdxMax)

					End If

					Call Add(HshJ, IdxMax)
					Added = True
					Return IdxMax

				End With

			End SyncLock

		End Function

		Public Function IdxMerge(ByVal HshJ As Double, ByRef Idx As Integer) As Boolean

			For j As Short = 0 To lstCur
				If Dic5(j).ContainsKey(HshJ) Then Return False
			Next

			Call Add(HshJ, Idx)
			oDDj.IdxMax = Math.Max(oDDj.IdxMax, Idx)

			Return True

		End Function

		Public Sub WrapToArray(ByVal nrcnjRounded As Integer)

			Arr5 = New List(Of Double())
			Dim iStart As Integer = 0

			For i As Short = 0 To lstCur

				iStart = i * K_JARR

				If i = lstCur Then

					Dim u((nrcnjRounded Mod K_JARR)) As Double

					For Each k In Dic5(i).Keys
						u(Dic5(i)(k) - iStart) = k
					Next

					Dim t As Integer = Dic5(i).Count
					For g As Integer = t To (nrcnjRounded Mod K_JARR)

						' -1 matches the sentinel InitializeJAR5 puts in the first Double chunk.
						u(g) = -1 '-1 is illegal both for Hash and Jdx

					Next

					Arr5.Add(u)

				Else

					Dim u((K_JARR - 1)) As Double

					For Each k In Dic5(i).Keys
						u(Dic5(i)(k) - iStart) = k
					Next

					Arr5.Add(u)

				End If

			Next

		End Sub

		Public Sub CloneArray(ByRef TargetArray As List(Of Double()))

			TargetArray = New List(Of Double())

			For Each u In Arr5

				Dim v(u.Length - 1) As Double

				Array.Copy(u, v, u.Length)

				TargetArray.Add(v)

			Next

		End Sub

		Public Function HshOf(ByVal i As Integer) As Double

			HshOf = Arr5(i \ K_JARR)(i Mod K_JARR)

		End Function

	End Structure

#End Region

#Region "DDj"

	Public NotInheritable Class DDjType

		Public SLK_CNJ As Object 'CONCURRENCY CONTROL FOR CNJ INSERT
		Public JAR5128 As JAR5128type '.5128 DATADM HASH JARRED MAP OF CNJS
		Public JAR5064 As JAR5064type '.5064 DATADM HASH JARRED MAP OF CNJS
		Public JAR5T1Ds As JAR5T1Dtype() '.5128 DATADM HASH JARRED MAP OF CNJS
		Public JAR5T2Ds As JAR5T2Dtype() '.5128 DATADM HASH JARRED MAP OF CNJS
		Public JAR5T3Ds As JAR5T3Dtype() '.5128 DATADM HASH JARRED MAP OF CNJS
		Public JAR5T4Ds As JAR5T4Dtype() '.5128 DATADM HASH JARRED MAP OF CNJS
		Public IdxsMax As Integer()
		Public idx As Integer 'serve per serializzare
		Public IdxMax As Integer 'serve per addare al Dic5
		Public IdxMaxMxDyn As Integer 'serve per addare al Dic5 Delta
		Public nam As String
		Public ten As Boolean
		Public bool As Short
		Public oDtb As oDtbType
		Public iDDj As Short 'serve per serializzare da duck a oDDj
		Public run As Boolean
		Public EngineBit As EngineBit
		Public EngineBitMxDyn As EngineBit
		Public h_FLD_NR As Integer
		Public LastH As Decimal
		Public LastS As Integer
		Public K_BUF As Integer
		Public FileName As String
		Public FileNames() As String
		Public Delta As Integer
		Public Saving As Boolean

		Public Profiled As Boolean

		Public Dirty As Boolean = False

		Public KLS_Booked As Boolean 'vale per tutte le CNJs di questo DDj
		Public KLS_BookedByThisSlave As Boolean 'vale per tutte le CNJs di questo DDj

		Public KLSlastUploadJarrsCount As Integer = 0

		Public Dims As New DDvTypeDims

		Public Sub New(ByVal _oDtb As oDtbType, ByVal _iDDj As Short, ByVal _h_FLD_NR As Integer, ByVal HereEngineBitCNJ As EngineBit, ByVal HereDDjNam As String)

			oDtb = _oDtb
			iDDj = _iDDj
			h_FLD_NR = _h_FLD_NR
			' One lock per DDj. The tables reach it through the oDDj reference each of them holds.
			SLK_CNJ = New Object
			' One counter per map, indexes 0 to MAPSnr0.
			ReDim IdxsMax(oDtb.MAPSnr0)
			ReDim Dims.dms(32)
			ReDim Dims.dmh(32)
			ReDim Dims.dmk(32)
			ReDim Dims.DDe(32)

			EngineBit = HereEngineBitCNJ
			InitializeJAR5()

		End Sub

		Public Sub InitializeJAR5(Optional ByVal IsMxDyn As Boolean = False)

			run = IsMxDyn
			Select Case EngineBit
				Case EngineBit.E4
					' E4 to E7 keep one table per map, while M128 and M64 keep a single table for
					' the whole DDj.
					ReDim JAR5T1Ds(oDtb.MAPSnr0)
					For i As Short = 0 To oDtb.MAPSnr0
						JAR5T1Ds(i) = Nothing
						JAR5T1Ds(i).Dic5 = New List(Of Dictionary(Of UInteger, UInteger))
						JAR5T1Ds(i).Dic5.Add(New Dictionary(Of UInteger, UInteger))
						JAR5T1Ds(i).Dic5(0).Add(0UI, 0UI) '0 is illegal both for Hash And Jdx
						JAR5T1Ds(i).lstCur = 0
						JAR5T1Ds(i).oDDj = Me
						JAR5T1Ds(i).oDtb = oDtb
						JAR5T1Ds(i).iMap0 = i
						JAR5T1Ds(i).SLK_DIC5 = New Object
					Next
				Case EngineBit.E5
					ReDim JAR5T2Ds(oDtb.MAPSnr0)
					For i As Short = 0 To oDtb.MAPSnr0
						JAR5T2Ds(i) = Nothing
						JAR5T2Ds(i).Dic5 = New List(Of Dictionary(Of ULong, UInteger))
						JAR5T2Ds(i).Dic5.Add(New Dictionary(Of ULong, UInteger))
						JAR5T2Ds(i).Dic5(0).Add(0UL, 0UI) '0 is illegal both for Hash And Jdx
						JAR5T2Ds(i).lstCur = 0
						JAR5T2Ds(i).oDDj = Me
						JAR5T2Ds(i).oDtb = oDtb
						JAR5T2Ds(i).iMap0 = i
						JAR5T2Ds(i).SLK_DIC5 = New Object
					Next
				Case EngineBit.E6
					ReDim JAR5T3Ds(oDtb.MAPSnr0)
					For i As Short = 0 To oDtb.MAPSnr0
						JAR5T3Ds(i) = Nothing
						JAR5T3Ds(i).Dic5 = New List(Of Dictionary(Of ULong, UInteger))
						JAR5T3Ds(i).Dic5.Add(New Dictionary(Of ULong, UInteger))
						JAR5T3Ds(i).Dic5(0).Add(0UL, 0UI) '0 is illegal both for Hash And Jdx
						JAR5T3Ds(i).lstCur = 0
						JAR5T3Ds(i).oDDj = Me
						JAR5T3Ds(i).oDtb = oDtb
						JAR5T3Ds(i).iMap0 = i
						JAR5T3Ds(i).SLK_DIC5 = New Object
					Next
				Case EngineBit.E7
					ReDim JAR5T4Ds(oDtb.MAPSnr0)
					For i As Short = 0 To oDtb.MAPSnr0
						JAR5T4Ds(i) = Nothing
						JAR5T4Ds(i).Dic5 = New List(Of Dictionary(Of ULong, UInteger))
						JAR5T4Ds(i).Dic5.Add(New Dictionary(Of ULong, UInteger))
						JAR5T4Ds(i).Dic5(0).Add(0UL, 0UI) '0 is illegal both for Hash And Jdx
						JAR5T4Ds(i).lstCur = 0
						JAR5T4Ds(i).oDDj = Me
						JAR5T4Ds(i).oDtb = oDtb
						JAR5T4Ds(i).iMap0 = i
						JAR5T4Ds(i).SLK_DIC5 = New Object
					Next
				Case EngineBit.M128
					' With IsMxDyn the structure is not reset, so fields such as Arr5 and
					' Arr5MxDyn survive while Dic5 is rebuilt.
					If Not IsMxDyn Then JAR5128 = Nothing
					JAR5128.Dic5 = New List(Of Dictionary(Of Decimal, Integer))
					JAR5128.Dic5.Add(New Dictionary(Of Decimal, Integer))
					JAR5128.Dic5(0).Add(-1D, 0) '-1 is illegal both for Hash And Jdx
					JAR5128.lstCur = 0
					JAR5128.oDDj = Me
					JAR5128.oDtb = oDtb
				Case EngineBit.M64
					If Not IsMxDyn Then JAR5064 = Nothing
					JAR5064.Dic5 = New List(Of Dictionary(Of Double, Integer))
					JAR5064.Dic5.Add(New Dictionary(Of Double, Integer))
					JAR5064.Dic5(0).Add(-1, 0) '-1 is illegal both for Hash And Jdx
					JAR5064.lstCur = 0
					JAR5064.oDDj = Me
					JAR5064.oDtb = oDtb
			End Select

		End Sub

		Public Function IdxMaxRounded() As Integer

			' Rounds up to one below the next multiple of h_FLD_NR and is never below IdxMax. With
			' h_FLD_NR 2400: IdxMax 4799 gives 4799, 4800 gives 7199, 5000 gives 7199.
			Return CInt(Math.Truncate(IdxMax / h_FLD_NR + 1) * h_FLD_NR - 1)

		End Function

		Public Function IdxMaxRounded(ByVal iMap0 As Object) As Integer

			' Same rounding with a fixed step of 2400 on the per-map counter, e.g. IdxsMax(iMap0)
			' 100 gives 2399.
			Return CInt(Math.Truncate(IdxsMax(iMap0) / 2400 + 1) * 2400 - 1)

		End Function

		Public Function IdxMaxRoundedMxDyn() As Integer

			Return CInt(Math.Truncate(IdxMaxMxDyn / h_FLD_NR + 1) * h_FLD_NR - 1)

		End Function

		Public Sub ResetJarrModList(ByVal iMap0 As Short)

			Select Case EngineBit

				Case EngineBit.M128
					' Every engine wraps with the h_FLD_NR rounding of IdxMax, the per-map tables
					' included.
					JAR5128.WrapToArray(IdxMaxRounded)
					run = True

				Case EngineBit.M64
					JAR5064.WrapToArray(IdxMaxRounded)
					run = True

				Case EngineBit.E4
					JAR5T1Ds(iMap0).WrapToArray(IdxMaxRounded)
					run = True

				Case EngineBit.E5
					JAR5T2Ds(iMap0).WrapToArray(IdxMaxRounded)
					run = True

				Case EngineBit.E6
					JAR5T3Ds(iMap0).WrapToArray(IdxMaxRounded)
					run = True

				Case EngineBit.E7
					JAR5T4Ds(iMap0).WrapToArray(IdxMaxRounded)
					run = True

			End Select

			' Profiles for a DDj are keyed by the negated iDDj. Each list present is rebuilt after
			' wrapping, the day list with True.
			If Not IsNothing(oDtb.Profile) AndAlso oDtb.Profile.ContainsKey(-iDDj) Then

				If Not IsNothing(oDtb.Profile(-iDDj).JarrModList_Day) Then
					oDtb.Profile(-iDDj).SetJarrModList(oDtb, True)
				End If

				If Not IsNothing(oDtb.Profile(-iDDj).JarrModList) Then
					oDtb.Profile(-iDDj).SetJarrModList(oDtb, False)
				End If

			End If

		End Sub

	End Class

#End Region

#Region "SessionDTB"
	Partial Public NotInheritable Class clsSessionDTB
		Implements IDisposable

		Public SLK_oEnts As New Object
		Public DbNam As String
		Public oScr As New ScreenPropsType
		Public oCon As New oConType
		Public oSel As New oSelType
		Public oSct As New oSctType
		Public oJob As New oJobType
		Public oEnt() As clsSessionENT
		Public SLK_LayProps As New Object
		Public Capsuling As Boolean 'controls if a symbol is to be writed on RVW as is, or as raw data
		Public DDeInstat() As Integer
		Public DDeSingIdx() As Integer
		Public DDeSingEst() As String
		Public EntsInstat() As Integer
		Public SelRules As clsSelBuff
		Public SelFrcst As clsSelBuff
		Public RAMfree As Integer 'in MBytes
		Public RAMprocess As Integer 'in MBytes
		Public XelSetNr As Integer
		Public XelSet() As selsetType
		Public XelName As String
		Public XelDDe As Integer
		Public LangIDX As Integer = 0 'zero based
		Public BasedOnInstatZeroDDe As New List(Of Integer)
		Public TMPloaded As New List(Of TypedPairFast(Of Integer, Short))

		Public Sub New()

		End Sub

		Public Sub New(ByVal oStmSource As oStmType, ByVal ConnectionAlso As Boolean)

			With oStmSource.SessionDTB

				DbNam = .DbNam

				' When ConnectionAlso is False, oCon stays the fresh instance from the field
				' initializer. SLK_CON is shared with the source, while ReadProt is cloned.
				If ConnectionAlso Then
					oCon = New oConType
					oCon.conPassword = .oCon.conPassword
					oCon.conUserName = .oCon.conUserName
					oCon.SLK_CON = .oCon.SLK_CON
					oCon.RDBMSname = .oCon.RDBMSname
					oCon.RDBMStype = .oCon.RDBMStype
					oCon.ReadCampNr = .oCon.ReadCampNr
					oCon.ReadProt = CType(Z_Users.Clone(.oCon.ReadProt), DReadProtocol)
					oCon.UseTransactionalPager = .oCon.UseTransactionalPager
					oCon.conDisableCounting = .oCon.conDisableCounting
					oCon.conDisableSampling = .oCon.conDisableSampling
				End If

				' oEnt, TMPloaded and tenPagesToAlign are the same instances as in the source
				' session, so changes to them show in both.
				oEnt = .oEnt
				oSct = .oSct
				oSel = .oSel

				RAMfree = .RAMfree
				RAMprocess = .RAMprocess
				TMPloaded = .TMPloaded

				tenPagesToAlign = .tenPagesToAlign

			End With

		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
		End Sub

	End Class

#End Region

End Module
