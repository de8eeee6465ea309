' Fills the job buffer from the ten store for the current map and block, but only when the engine
' bit is not 10. oDDv supplies three things: the lookup from keys to page indices, the typed
' pages, and the flags that decide whether a changed page is written back or only marked through
' BookingNeeded. LP and LPdyn carry the shared state. LPdyn.JarrMod holds one mark per scan slot,
' and LPdyn.Sparini holds the current slot's start, set just before each per-slot call. When
' SubStrada is 1, NBuffer_3 does the copy. Otherwise the keys are walked here and NBuffer_1_J03
' copies each pending slot, and NBuf_JOB_TEN_BER_to_BERs follows in both cases.
Imports BoardSharedStructures

Partial Public Module Lay_Rga5ten

	Partial Public Class tenRGA
		''' <summary>
		''' Runs setup, then branches on engine bit, SubStrada, row mode, engine bit again and value
		''' type. Returns early, leaving the buffer state untouched, when the store reports no
		''' records.
		''' </summary>
		Private Sub NBuf_JOB_TEN()
#Region "11.12 (only copy in Jbuf) 11.14 getbuffer"
			Dim NewB0 As Integer
			' Offset added to each slot start when NewB0 is computed. It starts at zero, and the
			' per-key loops run only on the path where NBuffer_3 is not called, so there NewB0 is
			' simply Sparini - 1.
			Dim UC_SINGLE As Short
			Dim TYPv As Short
			' Handed to NBuffer_3 and to the long NBuffer_1_J03 overload; it is set to False below
			' before either is reached.
			Dim UseLESSmem As Boolean
			' When True, each S or D page is cloned before the copy, so PageSet_S_VAR or
			' PageSet_D_VAR receive both the old and the new page.
			Dim KeepOLD As Boolean

			TYPv = oDDv.typ
			' Runs before the record check, so StradaH is forced to 1 even when the method exits
			' early below.
			If LP.SubStrada = 1 Then LP.StradaH = 1
			Dim i, MBi As Integer
			Dim entrato As Boolean
			UseLESSmem = False
			' With prot 0 the store is loaded from oStm first. A record count of zero for iMap0
			' and the block's VarianceMode then ends the method before mNRD or DHpar are touched.
			If oDDv.prot = 0 Then
				oDDv.BAR5Load(oStm, False)
				If oDDv.GetNrRec(iMap0, oStm.oLay.Block(wBlk).VarianceMode) = 0 Then Exit Sub
			End If
			LP.mNRD = oDDv.Dims.nrd
			LPdyn.DHpar = 0                                              '{to initialize each time before get from ten or Jbuf }



			' Only engine bits other than 10 do any work. With EngineBit 10 the method ends after
			' the setup above.
			Select Case oDDv.EngineBit
				Case Is <> 10
					' mNRJ is the engine bit less 10, e.g. EngineBit 12 gives mNRJ 2 and EngineBit
					' 11 gives 1.
					LP.mNRJ = oDDv.EngineBit - 10
					LPdyn.DHcnj = 0
					' Row modes 1 and 2 fetch by the CNJ value, and any other row mode fetches by
					' engine bit. The same row-mode test picks the loop family further down.
					If LP.ROWmode(LP.blk) = 1 Or LP.ROWmode(LP.blk) = 2 Then
						JOBjarrRetrieve(oDDv.CNJ)
					Else
						JarrGet_AJ(oDDv.EngineBit)
					End If
					If LP.SubStrada = 1 Then
						If LP.ROWmode(LP.blk) = 1 Or LP.ROWmode(LP.blk) = 2 Then
						Else
							' Outside row modes 1 and 2, every JarrMod slot from 0 to its upper
							' bound is recomputed by InstatJcnj. Sparini is set to the slot start
							' first, e.g. slot 2 with h_FLD_NR 5 gives Sparini 10.
							Dim mbi2 = UBound(LPdyn.JarrMod)
							For MBi = 0 To mbi2
								LPdyn.Sparini = MBi * oDDv.h_FLD_NR : LPdyn.JarrMod(MBi) = InstatJcnj(oDDv.Dims)
							Next
						End If
						' On this path NBuffer_3 performs the whole copy, and no key is walked
						' here.
						NBuffer_3(UC_SINGLE, TYPv, UseLESSmem)
					Else
						Try
							' i counts every key visited, matching or not, and is passed to
							' NBuffer_1_J03. Starting at -1 makes the first key 0.
							i = -1

							' Row modes 1 and 2 copy a slot only when its JarrMod entry is exactly
							' -1. EngineBit 11 with type 5 is the one case here that first
							' recomputes the entry, as the other branch does.
							If LP.ROWmode(LP.blk) = 1 Or LP.ROWmode(LP.blk) = 2 Then
								Dim KEYL As New List(Of UInt32())
								' The keys are copied into a list first, so the loop does not
								' enumerate the lookup's live key collection while pages are
								' written back.
								KEYL.AddRange(oDDv.BAR5TEN.tenDICS_ASK(iMap0, oStm.oLay.Block(wBlk).VarianceMode).Keys)
								For Each kv2 As UInt32() In KEYL
									i += 1
									' InstatH filters keys against the current dimensions. Skipped
									' keys still advance i.
									If InstatH(oDDv.Dims, kv2) Then
										' kv2v is the index of this key's page in the typed store.
										' The same index is used to read the page and to write it
										' back.
										Dim kv2v = oDDv.BAR5TEN.tenDICS_ASK(iMap0, oStm.oLay.Block(wBlk).VarianceMode)(kv2)
										Select Case oDDv.EngineBit
											Case 10
												Select Case oDDv.typ
													Case 1 : NBuffer_1aROquick_J00(oDDv.BAR5TEN.tenVals_S(iMap0)(kv2v))
													Case 2, 4 : NBuffer_1aROquick_J00(oDDv.BAR5TEN.tenVals_D(iMap0)(kv2v))
													Case 3 : NBuffer_1aROquick_J00(oDDv.BAR5TEN.tenVals_I(iMap0)(kv2v))
													Case 5 : NBuffer_1aROquick_J00(oDDv.BAR5TEN.tenVals_T1(iMap0)(kv2v))
													Case 7 : NBuffer_1aROquick_J00(oDDv.BAR5TEN.tenVals_G(iMap0)(kv2v))
												End Select
											Case 11
												' typ 1 reads S pages, 2 and 4 share D pages, 3
												' reads I, 5 reads T1 and 7 reads G. Any other typ
												' copies nothing for the key.
												Select Case oDDv.typ
													Case 1
														Dim chapX = oDDv.BAR5TEN.PageGet_S(iMap0, kv2v, oStm.oLay.Block(wBlk).VarianceMode)
														Dim OLDch As Z_Test.BAR5TENpageTypeS
														If KeepOLD Then OLDch = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_S(chapX)
														' entrato is reset per page. Nothing else in the
														' loop assigns it, so it can only become True
														' through NBuffer_1_J03, and it decides whether the
														' page is stored back.
														entrato = False
														For Each ScanNr As Integer In chapX.cptr.Keys
															' Sparini is ScanNr * h_FLD_NR, so dividing back by
															' h_FLD_NR yields ScanNr, e.g. ScanNr 3 with
															' h_FLD_NR 8 gives Sparini 24 and index 3. An
															' h_FLD_NR of 0 raises a divide-by-zero error, which
															' the Catch rethrows.
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																' NewB0 is one before the slot start plus UC_SINGLE,
																' e.g. Sparini 24 gives 23 while UC_SINGLE is zero.
																NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																NBuffer_1_J03(chapX.cptr(ScanNr), NewB0, UseLESSmem, i, entrato, kv2, ScanNr)
															End If
														Next
														' With InRAMok, a touched page is only marked
														' through BookingNeeded, after the optional VAR
														' call. Without it, PageSet_S writes the page back
														' under kv2v.
														If entrato Then
															If oDDv.InRAMok Then
																If KeepOLD Then oDDv.BAR5TEN.PageSet_S_VAR(iMap0, OLDch, chapX, kv2)
																oDDv.BookingNeeded = True
															Else
																oDDv.BAR5TEN.PageSet_S(iMap0, kv2v, chapX, True)
															End If
														End If
													Case 2, 4
														Dim CHAPd = oDDv.BAR5TEN.PageGet_D(iMap0, kv2v, oStm.oLay.Block(wBlk).VarianceMode)
														Dim OLDcd As Z_Test.BAR5TENpageTypeD
														If KeepOLD Then OLDcd = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_D(CHAPd)
														entrato = False
														For Each ScanNr As Integer In CHAPd.cptr.Keys
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																NBuffer_1_J03(CHAPd.cptr(ScanNr), NewB0, UseLESSmem, i, entrato, kv2, ScanNr)
															End If
														Next
														' Same store-back rule as for S pages, using the D
														' variants.
														If entrato Then
															If oDDv.InRAMok Then
																If KeepOLD Then oDDv.BAR5TEN.PageSet_D_VAR(iMap0, OLDcd, CHAPd, kv2)
																oDDv.BookingNeeded = True
															Else
																oDDv.BAR5TEN.PageSet_D(iMap0, kv2v, CHAPd, True)
															End If
														End If
													Case 3
														Dim chapX = oDDv.BAR5TEN.PageGet_I(iMap0, kv2v)
														entrato = False
														For Each ScanNr As Integer In chapX.cptr.Keys
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																NBuffer_1_J03(chapX.cptr(ScanNr), NewB0, UseLESSmem, i, entrato, kv2, ScanNr)
															End If
														Next
														If entrato Then
															If oDDv.InRAMok Then oDDv.BookingNeeded = True Else oDDv.BAR5TEN.PageSet_I(iMap0, kv2v, chapX, True)
														End If
													Case 5
														Dim chapT1 = oDDv.BAR5TEN.PageGet_T1(iMap0, kv2v)
														For Each ScanNr As Integer In chapT1.cptr.Keys 'principio
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															' Entries of -2 or lower are skipped. An entry of 0
															' or more is replaced by InstatJ_T1Dcnj, and the
															' slot is copied only if that new value is -1.
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) > -2 Then
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJ_T1Dcnj(oDDv.Dims)
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																	NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																	' T1 and G pages use the short NBuffer_1_J03
																	' overload with no entrato, so these pages are never
																	' stored back by this method.
																	NBuffer_1_J03(chapT1.cptr(ScanNr), NewB0)
																End If
															End If
														Next
													Case 7
														Dim chapG = oDDv.BAR5TEN.PageGet_G(iMap0, kv2v)
														For Each ScanNr As Integer In chapG.cptr.Keys
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																NBuffer_1_J03(chapG.cptr(ScanNr), NewB0)
															End If
														Next
												End Select
											' Engine bits 12 to 14 repeat the EngineBit 11
											' handling for this row mode, except that T1 pages use
											' the plain -1 test with no recompute.
											Case 12, 13, 14
												Select Case oDDv.typ
													Case 1
														Dim chapX = oDDv.BAR5TEN.PageGet_S(iMap0, kv2v, oStm.oLay.Block(wBlk).VarianceMode)
														Dim OLDch As Z_Test.BAR5TENpageTypeS
														If KeepOLD Then OLDch = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_S(chapX)
														entrato = False
														For Each ScanNr As Integer In chapX.cptr.Keys
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																NBuffer_1_J03(chapX.cptr(ScanNr), NewB0, UseLESSmem, i, entrato, kv2, ScanNr)
															End If
														Next
														If entrato Then
															If oDDv.InRAMok Then
																If KeepOLD Then oDDv.BAR5TEN.PageSet_S_VAR(iMap0, OLDch, chapX, kv2)
																oDDv.BookingNeeded = True
															Else
																oDDv.BAR5TEN.PageSet_S(iMap0, kv2v, chapX, True)
															End If
														End If
													Case 2, 4
														Dim CHAPd = oDDv.BAR5TEN.PageGet_D(iMap0, kv2v, oStm.oLay.Block(wBlk).VarianceMode)
														Dim OLDcd As Z_Test.BAR5TENpageTypeD
														If KeepOLD Then OLDcd = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_D(CHAPd)
														entrato = False
														For Each ScanNr As Integer In CHAPd.cptr.Keys
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																NBuffer_1_J03(CHAPd.cptr(ScanNr), NewB0, UseLESSmem, i, entrato, kv2, ScanNr)
															End If
														Next
														If entrato Then
															If oDDv.InRAMok Then
																If KeepOLD Then oDDv.BAR5TEN.PageSet_D_VAR(iMap0, OLDcd, CHAPd, kv2)
																oDDv.BookingNeeded = True
															Else
																oDDv.BAR5TEN.PageSet_D(iMap0, kv2v, CHAPd, True)
															End If
														End If
													Case 3
														Dim chapX = oDDv.BAR5TEN.PageGet_I(iMap0, kv2v)
														entrato = False
														For Each ScanNr As Integer In chapX.cptr.Keys
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																NBuffer_1_J03(chapX.cptr(ScanNr), NewB0, UseLESSmem, i, entrato, kv2, ScanNr)
															End If
														Next
														If entrato Then
															If oDDv.InRAMok Then oDDv.BookingNeeded = True Else oDDv.BAR5TEN.PageSet_I(iMap0, kv2v, chapX, True)
														End If
													Case 5
														Dim chapT1 = oDDv.BAR5TEN.PageGet_T1(iMap0, kv2v)
														' In this row mode only an entry of exactly -1 is
														' copied, so T1 entries of 0 or more stay as they
														' are.
														For Each ScanNr As Integer In chapT1.cptr.Keys 'canon
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																NBuffer_1_J03(chapT1.cptr(ScanNr), NewB0)
															End If
														Next
													Case 7
														Dim chapG = oDDv.BAR5TEN.PageGet_G(iMap0, kv2v)
														For Each ScanNr As Integer In chapG.cptr.Keys
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																NBuffer_1_J03(chapG.cptr(ScanNr), NewB0)
															End If
														Next
												End Select
										End Select
									End If
								Next
							Else

								' Other row modes apply a three-way test to every type. An entry
								' of -2 or lower skips the slot, an entry of 0 or more is
								' recomputed first, and an entry of -1 is copied.
								Dim KEYL As New List(Of UInt32()) 'virtual DIMs ? NO RISC:?
								KEYL.AddRange(oDDv.BAR5TEN.tenDICS_ASK(iMap0, oStm.oLay.Block(wBlk).VarianceMode).Keys)
								For Each kv2 As UInt32() In KEYL
									i += 1
									' Same key filter and counter as in the row-mode branch.
									If InstatH(oDDv.Dims, kv2) Then
										Dim kv2v = oDDv.BAR5TEN.tenDICS_ASK(iMap0, oStm.oLay.Block(wBlk).VarianceMode)(kv2)
										Select Case oDDv.EngineBit
											Case 10
												Select Case oDDv.typ
													Case 1 : NBuffer_1aROquick_J00(oDDv.BAR5TEN.tenVals_S(iMap0)(kv2v))
													Case 2, 4 : NBuffer_1aROquick_J00(oDDv.BAR5TEN.tenVals_D(iMap0)(kv2v))
													Case 3 : NBuffer_1aROquick_J00(oDDv.BAR5TEN.tenVals_I(iMap0)(kv2v))
													Case 5 : NBuffer_1aROquick_J00(oDDv.BAR5TEN.tenVals_T1(iMap0)(kv2v))
													Case 7 : NBuffer_1aROquick_J00(oDDv.BAR5TEN.tenVals_G(iMap0)(kv2v))
												End Select
											Case 11
												Select Case oDDv.typ
													Case 1
														Dim chapX = oDDv.BAR5TEN.PageGet_S(iMap0, kv2v, oStm.oLay.Block(wBlk).VarianceMode)
														Dim OLDch As Z_Test.BAR5TENpageTypeS
														If KeepOLD Then OLDch = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_S(chapX)
														entrato = False
														For Each ScanNr As Integer In chapX.cptr.Keys
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															' EngineBit 11 recomputes with InstatJ_T1Dcnj for
															' every type in this branch, not only for T1.
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) > -2 Then
																' The recomputed value stays in JarrMod even when it
																' is not -1 and the slot is not copied.
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJ_T1Dcnj(oDDv.Dims)
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																	NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																	NBuffer_1_J03(chapX.cptr(ScanNr), NewB0, UseLESSmem, i, entrato, kv2, ScanNr)
																End If
															End If
														Next
														' Store-back depends on entrato exactly as in the
														' row-mode branch.
														If entrato Then
															If oDDv.InRAMok Then
																If KeepOLD Then oDDv.BAR5TEN.PageSet_S_VAR(iMap0, OLDch, chapX, kv2)
																oDDv.BookingNeeded = True
															Else
																oDDv.BAR5TEN.PageSet_S(iMap0, kv2v, chapX, True)
															End If
														End If
													Case 2, 4
														Dim CHAPd = oDDv.BAR5TEN.PageGet_D(iMap0, kv2v, oStm.oLay.Block(wBlk).VarianceMode)
														Dim OLDcd As Z_Test.BAR5TENpageTypeD
														If KeepOLD Then OLDcd = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_D(CHAPd)
														entrato = False
														For Each ScanNr As Integer In CHAPd.cptr.Keys
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) > -2 Then
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJ_T1Dcnj(oDDv.Dims)
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																	NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																	NBuffer_1_J03(CHAPd.cptr(ScanNr), NewB0, UseLESSmem, i, entrato, kv2, ScanNr)
																End If
															End If
														Next
														If entrato Then
															If oDDv.InRAMok Then
																If KeepOLD Then oDDv.BAR5TEN.PageSet_D_VAR(iMap0, OLDcd, CHAPd, kv2)
																oDDv.BookingNeeded = True
															Else
																oDDv.BAR5TEN.PageSet_D(iMap0, kv2v, CHAPd, True)
															End If
														End If
													Case 3
														Dim chapX = oDDv.BAR5TEN.PageGet_I(iMap0, kv2v)
														entrato = False
														For Each ScanNr As Integer In chapX.cptr.Keys
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) > -2 Then
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJ_T1Dcnj(oDDv.Dims)
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																	NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																	NBuffer_1_J03(chapX.cptr(ScanNr), NewB0, UseLESSmem, i, entrato, kv2, ScanNr)
																End If
															End If
														Next
														If entrato Then
															If oDDv.InRAMok Then oDDv.BookingNeeded = True Else oDDv.BAR5TEN.PageSet_I(iMap0, kv2v, chapX, True)
														End If
													Case 5
														Dim chapT1 = oDDv.BAR5TEN.PageGet_T1(iMap0, kv2v)
														For Each ScanNr As Integer In chapT1.cptr.Keys 'canon
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															' T1 pages get the recompute here as well, but still
															' use the short overload and are not stored back.
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) > -2 Then
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJ_T1Dcnj(oDDv.Dims)
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																	NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																	NBuffer_1_J03(chapT1.cptr(ScanNr), NewB0)
																End If
															End If
														Next
													Case 7
														Dim chapG = oDDv.BAR5TEN.PageGet_G(iMap0, kv2v)
														For Each ScanNr As Integer In chapG.cptr.Keys
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															' G pages follow the same three-way test, with no
															' store-back.
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) > -2 Then
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJ_T1Dcnj(oDDv.Dims)
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																	NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																	NBuffer_1_J03(chapG.cptr(ScanNr), NewB0)
																End If
															End If
														Next
												End Select
											' Engine bits 12 to 14 recompute entries with
											' InstatJcnj instead of InstatJ_T1Dcnj; the rest of
											' each case matches EngineBit 11.
											Case 12, 13, 14
												Select Case oDDv.typ
													Case 1
														Dim chapX = oDDv.BAR5TEN.PageGet_S(iMap0, kv2v, oStm.oLay.Block(wBlk).VarianceMode)
														Dim OLDch As Z_Test.BAR5TENpageTypeS
														If KeepOLD Then OLDch = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_S(chapX)
														entrato = False
														For Each ScanNr As Integer In chapX.cptr.Keys
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) > -2 Then
																' InstatJcnj is the same function that resets all
																' slots on the SubStrada 1 path.
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJcnj(oDDv.Dims)
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																	NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																	NBuffer_1_J03(chapX.cptr(ScanNr), NewB0, UseLESSmem, i, entrato, kv2, ScanNr)
																End If
															End If
														Next
														If entrato Then
															If oDDv.InRAMok Then
																If KeepOLD Then oDDv.BAR5TEN.PageSet_S_VAR(iMap0, OLDch, chapX, kv2)
																oDDv.BookingNeeded = True
															Else
																oDDv.BAR5TEN.PageSet_S(iMap0, kv2v, chapX, True)
															End If
														End If
													Case 2, 4
														Dim CHAPd = oDDv.BAR5TEN.PageGet_D(iMap0, kv2v, oStm.oLay.Block(wBlk).VarianceMode)
														Dim OLDcd As Z_Test.BAR5TENpageTypeD
														If KeepOLD Then OLDcd = oDDv.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_D(CHAPd)
														entrato = False
														For Each ScanNr As Integer In CHAPd.cptr.Keys
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) > -2 Then
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJcnj(oDDv.Dims)
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																	NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																	NBuffer_1_J03(CHAPd.cptr(ScanNr), NewB0, UseLESSmem, i, entrato, kv2, ScanNr)
																End If
															End If
														Next
														' When no slot was copied, entrato stays False and
														' the D page is neither flagged nor rewritten.
														If entrato Then
															If oDDv.InRAMok Then
																If KeepOLD Then oDDv.BAR5TEN.PageSet_D_VAR(iMap0, OLDcd, CHAPd, kv2)
																oDDv.BookingNeeded = True
															Else
																oDDv.BAR5TEN.PageSet_D(iMap0, kv2v, CHAPd, True)
															End If
														End If
													Case 3
														Dim chapX = oDDv.BAR5TEN.PageGet_I(iMap0, kv2v)
														entrato = False
														For Each ScanNr As Integer In chapX.cptr.Keys
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) > -2 Then
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJcnj(oDDv.Dims)
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																	NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																	NBuffer_1_J03(chapX.cptr(ScanNr), NewB0, UseLESSmem, i, entrato, kv2, ScanNr)
																End If
															End If
														Next
														If entrato Then
															If oDDv.InRAMok Then oDDv.BookingNeeded = True Else oDDv.BAR5TEN.PageSet_I(iMap0, kv2v, chapX, True)
														End If
													Case 5
														Dim chapT1 = oDDv.BAR5TEN.PageGet_T1(iMap0, kv2v)
														For Each ScanNr As Integer In chapT1.cptr.Keys 'canon
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															' T1 under engine bits 12 to 14 now also goes
															' through the three-way test, unlike in row modes 1
															' and 2.
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) > -2 Then
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJcnj(oDDv.Dims)
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																	NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																	NBuffer_1_J03(chapT1.cptr(ScanNr), NewB0)
																End If
															End If
														Next
													Case 7
														Dim chapG = oDDv.BAR5TEN.PageGet_G(iMap0, kv2v)
														For Each ScanNr As Integer In chapG.cptr.Keys
															LPdyn.Sparini = ScanNr * oDDv.h_FLD_NR
															' Last type case: G pages, same test, short
															' overload.
															If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) > -2 Then
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) >= 0 Then LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = InstatJcnj(oDDv.Dims)
																If LPdyn.JarrMod(LPdyn.Sparini \ oDDv.h_FLD_NR) = -1 Then
																	NewB0 = LPdyn.Sparini - 1 + UC_SINGLE
																	NBuffer_1_J03(chapG.cptr(ScanNr), NewB0)
																End If
															End If
														Next
												End Select
										End Select
									End If
								Next
							End If
						Catch ex As Exception
							' Rethrows the caught exception unchanged. Any failure in the key
							' walk, including a divide-by-zero from h_FLD_NR, then skips
							' NBuf_JOB_TEN_BER_to_BERs.
							Throw

						End Try

					End If
					' This runs after both SubStrada paths, once the per-key copy has
					' completed.
					NBuf_JOB_TEN_BER_to_BERs()
			End Select
#End Region
		End Sub

	End Class

End Module
