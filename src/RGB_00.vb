' Opens and closes per-index worker state under a per-index lock, rebuilds a layout's 32-slot
' entry table, formats entry values for display, and scans layout blocks for matching variables.
' NSetEntsAll is the main pipeline: it drops group-3 slots, copies in the session's screen
' entries, removes entries whose tree is not active (NGetLayActiveTrees), recounts, marks
' primaries, sorts by group, links adjacent parents and children, optionally builds transposition
' maps, and snapshots the result into EntsPark. NSetEntsParkGet restores that snapshot and
' recomputes the counters. ApriCNJ and ChiudiCNJ share each DDj element's SLK_CNJ lock and its run
' flag.
#Region " Imports "

Imports COMMON_GEN
Imports COMMON_D
Imports COMMON_TYPES_D
Imports COMMON_TYPES_NET
Imports TYPES_Layout
Imports TYPES_DB
Imports Bilanc0ENG
Imports RGA_01

Imports System.Runtime.InteropServices

Imports System.Data.SqlClient

#End Region

Module RGB_00



#Region " Apri "

	''' <summary>
	''' A non-positive index returns without locking. Checking run inside the lock means concurrent
	''' callers create the thread class and call BEngCNJopen only while run is false.
	''' </summary>
	Public Sub ApriCNJ(ByVal oStm As oStmType, ByRef wCnj As Short)
		'#########################################################
		'oStm  : in    oStmType        : Ingresso Archivi
		'wCnj  : in    Short           : Indice Conguaglio
		'#########################################################

		If wCnj <= 0 Then Exit Sub

		'-------------------------------------------------------------
		'multiutente'
		SyncLock oStm.oDtb.DDj(wCnj).SLK_CNJ
			'-------------------------------------------------------------
			If Not oStm.oDtb.DDj(wCnj).run Then
				Dim Chiavi As New THREADS.CNJthreadClass(oStm, oStm.oDtb.DDj(wCnj), False)
				Chiavi.BEngCNJopen()
			End If
		End SyncLock
	End Sub

	''' <summary>
	''' A positive wInt resets only that index; zero or negative sweeps 1 to DDjNr, e.g. wInt = 0
	''' with DDjNr = 3 resets indices 1, 2 and 3. All exceptions are swallowed.
	''' </summary>
	Public Sub ChiudiCNJ(ByVal oStm As oStmType, ByRef wInt As Short)
		Try

			'-------------------------------------------------------------
			'multiutente'
			Dim d, dStart, dEnd As Short
			If wInt > 0 Then
				dStart = wInt
				dEnd = wInt
			Else
				dStart = 1
				dEnd = oStm.oDtb.DDjNr

			End If
			'-------------------------------------------------------------

			For d = dStart To dEnd
				' The per-element Try lets the sweep continue past an element that throws.
				Try
					SyncLock oStm.oDtb.DDj(d).SLK_CNJ
						'-------------------------------------------------------------
						oStm.oDtb.DDj(d).run = False
						' Reset runs under the same lock ApriCNJ takes, so an open cannot
						' interleave with it.
						oStm.oDtb.DDj(d).InitializeJAR5(False)
						'-------------------------------------------------------------
					End SyncLock
				Catch ex As Exception
					'-------------------------------------------------------------
				End Try
			Next d

		Catch ex As Exception
			'-------------------------------------------------------------
		End Try
	End Sub

#End Region

#Region " NChkLay "

	''' <summary>
	''' Forwards to NChkLayCls; RealEnts and InstatZero are ByRef so values written by the class
	''' reach the caller.
	''' </summary>
	Public Sub NChkLay(ByVal oDtb As oDtbType, ByRef oLay As LayoutType, ByVal SessionDTB As clsSessionDTB, ByRef RealEnts As Boolean, Optional ByRef InstatZero As Boolean = False, Optional ByVal AnyUseIt As Boolean = False, Optional ByVal BeamCalling As Boolean = False)

		Dim objChecks As New NChkLayCls(oDtb, oLay, SessionDTB)
		objChecks.NChkLay(RealEnts, InstatZero, AnyUseIt, BeamCalling)

	End Sub

#End Region

#Region " NSetEnts  "

	''' <summary>
	''' Replaces the group-2 slots with block b's AcrDDe entry, placed as primary in the first slot
	''' whose idx is 0, then compacts the table in group order and recounts. With no free slot
	''' nothing is inserted.
	''' </summary>
	Public Sub NSetEntsBlockAcrDDe(ByVal oDtb As oDtbType, ByRef oLay As LayoutType, ByVal SessionDTB As clsSessionDTB, ByRef b As Short)
		'#******************************************************************************
		'lNSetEntsBlockAcrDDe
		'#******************************************************************************

		Dim d, e, g, m As Short
		Dim oEnt As ODEntsType
		Dim aEnt(32) As ODEntsType

		' dei DDe presenti nel blocco, azzera attuali e altri

		For d = 1 To 32
			' oEnt is never assigned, so this writes a default structure with idx 0 and Grp 0,
			' freeing the slot for the insert below.
			If oLay.Ents(d).Grp = 2 Then oLay.Ents(d) = oEnt
		Next d

		' inserisce il DDe del blocco

		m = oLay.Block(b).AcrDDe
		For d = 1 To 32

			If oLay.Ents(d).idx = 0 Then
				oLay.Ents(d).DDe = m
				oLay.Ents(d).est = Trim(oDtb.DDe(m).est)
				oLay.Ents(d).Grp = 2
				oLay.Ents(d).idx = oDtb.DDe(m).idx
				oLay.Ents(d).prim = True
				Exit For
			End If

		Next d

		' predispone ordinamento

		g = 0
		' Stable regrouping: group 1, then 2, then 3, keeping slot order within a group; slots
		' with another Grp are dropped. E.g. slots [Grp2 A, Grp1 B, Grp3 C] become B, A, C.
		For e = 1 To 3
			For d = 1 To 32
				If oLay.Ents(d).idx > 0 And oLay.Ents(d).Grp = e Then
					g = g + 1
					aEnt(g) = oLay.Ents(d)
				End If
			Next d
		Next e

		' aggiorna tabella oLay

		Array.Clear(oLay.Ents, 0, oLay.Ents.Length)

		For d = 1 To g
			oLay.Ents(d) = aEnt(d)
		Next d

		' Set to 1 without counting; EntsDwnNr is left as it was.
		oLay.EntsAcrNr = 1
		oLay.EntsNr = 0
		oLay.EntsNrPrim = 0

		For d = 1 To 32
			If oLay.Ents(d).idx <> 0 Then
				e = oDtb.EntTbl(oLay.Ents(d).idx)
				oLay.EntsNr = oLay.EntsNr + 1
				If oLay.Ents(d).prim Then oLay.EntsNrPrim = oLay.EntsNrPrim + 1
			End If
		Next d

	End Sub

	Public Sub NSetEntsG3(ByVal oStm As oStmType)

		oStm.SessionDTB.oScr.EntsNr = 0
		oStm.SessionDTB.oScr.EntsNrPrim = 0

		For c As Short = 1 To 32
			If oStm.SessionDTB.oScr.Ents(c).idx > 0 Then
				' id scr
				Dim idxH As Short = oStm.oDtb.EntTbl(oStm.SessionDTB.oScr.Ents(c).idx)
				oStm.SessionDTB.oScr.Ents(c).est = Trim(oStm.oDtb.DDe(idxH).est)
				oStm.SessionDTB.oScr.Ents(c).Grp = 3
				oStm.SessionDTB.oScr.Ents(c).DDe = idxH
				oStm.SessionDTB.oScr.EntsNr += 1

			Else
				' no id scr
				oStm.SessionDTB.oScr.Ents(c).est = String.Empty
				oStm.SessionDTB.oScr.Ents(c).Grp = 0
				oStm.SessionDTB.oScr.Ents(c).DDe = 0
				oStm.SessionDTB.oScr.Ents(c).CurIdx = 0
				oStm.SessionDTB.oScr.Ents(c).CurDes = String.Empty
			End If
		Next

		' These loops read slots 1 to EntsNr, so they rely on the occupied screen slots being the
		' first EntsNr ones.
		For c As Short = 1 To oStm.SessionDTB.oScr.EntsNr
			oStm.SessionDTB.oScr.Ents(c).prim = True
		Next

		' An entry loses primary status when some DDr row has it as idxm and another screen entry
		' as idxl; cost is EntsNr squared times DDrNr.
		For c As Short = 1 To oStm.SessionDTB.oScr.EntsNr
			For d As Short = 1 To oStm.SessionDTB.oScr.EntsNr
				For e As Short = 1 To oStm.oDtb.DDrNr
					If oStm.oDtb.DDr(e).idxm = oStm.SessionDTB.oScr.Ents(c).idx And oStm.oDtb.DDr(e).idxl = oStm.SessionDTB.oScr.Ents(d).idx Then oStm.SessionDTB.oScr.Ents(c).prim = False
				Next
			Next
		Next

		For c As Short = 1 To oStm.SessionDTB.oScr.EntsNr
			' EntsNrPrim was zeroed at the top, so this count starts fresh.
			If oStm.SessionDTB.oScr.Ents(c).prim Then oStm.SessionDTB.oScr.EntsNrPrim = oStm.SessionDTB.oScr.EntsNrPrim + 1

		Next



	End Sub

	''' <summary>
	''' Snapshot of slots 1 to 32 that NSetEntsParkGet copies back.
	''' </summary>
	Public Sub NSetEntsPark(ByVal oDtb As oDtbType, ByRef oLay As LayoutType)

		For c As Short = 1 To 32
			oLay.EntsPark(c) = oLay.Ents(c)
		Next

	End Sub

	Public Sub NSetEntsAll(ByVal oDtb As oDtbType, ByRef oLay As LayoutType, ByVal SessionDTB As clsSessionDTB)


		Dim b, d, e, f, j As Short
		Dim oEnt As ODEntsType
		Dim aEnt(32) As ODEntsType

		' dei DDe presenti nel blocco, azzera attuali

		For e = 1 To 32
			' Only group-3 slots are reset; groups 1 and 2 survive into the rebuilt table.
			If oLay.Ents(e).Grp = 3 Then oLay.Ents(e) = oEnt
		Next e

		' inserisce gli idx del blocco assegnati dal programma

		For d = 1 To 32
			' Each screen entry with idx > 0 takes the first free layout slot; when none is free
			' it is silently dropped.
			If SessionDTB.oScr.Ents(d).idx > 0 Then
				For e = 1 To 32
					If oLay.Ents(e).idx = 0 Then
						oLay.Ents(e) = SessionDTB.oScr.Ents(d)
						Exit For
					End If
				Next e
			End If
		Next d

		' verifica esistenza gerarchia in layout

		Dim a5 As Collections.Generic.HashSet(Of Short)
		Dim a As Boolean = False
		' The set holds negated DDe indices of block dimensions and their ancestors, plus positive
		' tree numbers.
		a5 = NGetLayActiveTrees(oDtb, oLay)

		For e = 1 To 32
			j = oLay.Ents(e).DDe
			If j > 0 Then
				If oDtb.DDe(j).Tree = 0 Then
					' An entry with Tree 0 is kept only if its own negated index is present;
					' otherwise its tree number must be. E.g. DDe 12 with Tree 0 needs -12, with
					' Tree 4 needs 4.
					a = a5.Contains(-j)
				Else
					a = a5.Contains(oDtb.DDe(j).Tree)
				End If
				If Not a Then oLay.Ents(e) = oEnt
			End If
		Next e

		' aggiorna visualizzazione tabella da archivi DDe

		For e = 1 To 32
			oLay.Ents(e).est = String.Empty
		Next

		oLay.EntsNr = 0
		oLay.EntsAcrNr = 0
		oLay.EntsDwnNr = 0

		For e = 1 To 32
			If oLay.Ents(e).idx <> 0 Then
				' DDe is re-derived from idx through EntTbl, so a stale stored DDe is refreshed
				' here.
				j = oDtb.EntTbl(oLay.Ents(e).idx)
				oLay.EntsNr += 1
				oLay.Ents(e).DDe = j
				oLay.Ents(e).est = Trim(oDtb.DDe(j).est)
				If oLay.Ents(e).Grp = 1 Then oLay.EntsDwnNr += 1
				If oLay.Ents(e).Grp = 2 Then oLay.EntsAcrNr += 1
			End If
		Next

		' verifica elementi primari

		oLay.EntsNrPrim = 0

		For e = 1 To 32
			oLay.Ents(e).prim = True
			oLay.Ents(e).XChild = False
			oLay.Ents(e).XChildOffs = 0
			oLay.Ents(e).XParent = False
		Next e

		For d = 1 To 32
			For f = 1 To 32
				For b = 1 To oDtb.DDrNr
					' xi: a DDr row has slot d as idxm and slot f as idxl.
					Dim xi As Boolean = oDtb.DDr(b).idxm = oLay.Ents(d).idx And oDtb.DDr(b).idxl = oLay.Ents(f).idx
					' xj exempts the relation when d is group 1 or 2 and f is a group-3 entry with
					' CurIdx 0; only unexempted relations clear prim.
					Dim xj As Boolean = oLay.Ents(d).Grp < 3 And oLay.Ents(f).Grp = 3 And oLay.Ents(f).CurIdx = 0
					If xi And Not xj Then oLay.Ents(d).prim = False
				Next b
			Next f
		Next d

		For d = 1 To 32
			If oLay.Ents(d).idx <> 0 And oLay.Ents(d).prim Then oLay.EntsNrPrim = oLay.EntsNrPrim + 1
		Next d

		' predispone ordinamento

		j = 0
		' Same stable 1, 2, 3 regrouping as in NSetEntsBlockAcrDDe.
		For e = 1 To 3 'Ordine: Down, Across, Filter
			For d = 1 To 32
				If oLay.Ents(d).idx > 0 And oLay.Ents(d).Grp = e Then
					j = j + 1
					aEnt(j) = oLay.Ents(d)
				End If
			Next d
		Next e

		' aggiorna elenco oLay

		Array.Clear(oLay.Ents, 0, oLay.Ents.Length)
		For d = 1 To oLay.EntsNr
			oLay.Ents(d) = aEnt(d)
		Next d

		' riconosce figli e padri

		For d = 2 To oLay.EntsNr
			If oLay.Ents(d).Grp = oLay.Ents(d - 1).Grp Then
				For b = 1 To oDtb.DDrNr
					If oDtb.DDr(b).idxl = oLay.Ents(d).idx And oDtb.DDr(b).idxm = oLay.Ents(d - 1).idx Then
						oLay.Ents(d).XChild = True
						oLay.Ents(d).XChildOffs = oDtb.DDr(b).offs
						oLay.Ents(d - 1).XParent = True
						Exit For
					End If
				Next b
			End If
		Next d

		' riconosce transposizioni

		If oLay.PD_TrasposeIn Then

			' Ent2Set maps a partner DDe index to an entry index and Tree2Set a partner tree to a
			' tree; -7 marks a key that received two different values.
			Dim Tree2Set As New Dictionary(Of Short, Short)
			Dim Ent2Set As New Dictionary(Of Short, Short)

			oLay.PD_Tree.Clear()
			oLay.PD_DDe.Clear()

			For d = 1 To oLay.EntsNr
				Dim a0 As Short = oLay.Ents(d).DDe
				Dim a1 As Short

				' idxReplicated is tried before idxOriginal. If either side has Tree 0 the pair is
				' recorded per entry, otherwise per tree.
				If oDtb.DDe(a0).idxReplicated > 0 Then
					a1 = oDtb.EntTbl(oDtb.DDe(a0).idxReplicated)
					If oDtb.DDe(a0).Tree = 0 Or oDtb.DDe(a1).Tree = 0 Then
						If Ent2Set.ContainsKey(a1) Then
							If Ent2Set(a1) <> a0 Then Ent2Set(a1) = -7
						Else
							Ent2Set.Add(a1, a0)
						End If
					ElseIf Tree2Set.ContainsKey(oDtb.DDe(a1).Tree) Then
						If Tree2Set(oDtb.DDe(a1).Tree) <> oDtb.DDe(a0).Tree Then Tree2Set(oDtb.DDe(a1).Tree) = -7
					Else
						Tree2Set.Add(oDtb.DDe(a1).Tree, oDtb.DDe(a0).Tree)
					End If

				ElseIf oDtb.DDe(a0).idxOriginal > 0 Then
					a1 = oDtb.EntTbl(oDtb.DDe(a0).idxOriginal)
					If oDtb.DDe(a0).Tree = 0 Or oDtb.DDe(a1).Tree = 0 Then
						If Ent2Set.ContainsKey(a1) Then
							If Ent2Set(a1) <> a0 Then Ent2Set(a1) = -7
						Else
							Ent2Set.Add(a1, a0)
						End If
					ElseIf Tree2Set.ContainsKey(oDtb.DDe(a1).Tree) Then
						If Tree2Set(oDtb.DDe(a1).Tree) <> oDtb.DDe(a0).Tree Then Tree2Set(oDtb.DDe(a1).Tree) = -7
					Else
						Tree2Set.Add(oDtb.DDe(a1).Tree, oDtb.DDe(a0).Tree)
					End If

				End If
			Next d

			' Keeps pairs with a positive value whose key is not also some pair's value. E.g.
			' {5→9, 9→11}: 5→9 is kept, 9→11 is dropped because 9 is a value.
			For Each a7 As Short In Ent2Set.Keys
				If Ent2Set(a7) > 0 AndAlso Not Ent2Set.ContainsValue(a7) Then oLay.PD_DDe.Add(a7, Ent2Set(a7))
			Next

			For Each a8 As Short In Tree2Set.Keys
				' Same filter for trees, and a8 > 1 also excludes trees 0 and 1.
				If a8 > 1 AndAlso Tree2Set(a8) > 0 AndAlso Not Tree2Set.ContainsValue(a8) Then oLay.PD_Tree.Add(a8, Tree2Set(a8))
			Next

			' The flag set by NGetLayActiveTrees is cleared when no pair qualifies.
			If oLay.PD_DDe.Count = 0 And oLay.PD_Tree.Count = 0 Then oLay.PD_TrasposeIn = False

		End If

		' completa

		For d = 1 To 32
			oLay.EntsPark(d) = oLay.Ents(d)
		Next

	End Sub

	''' <summary>
	''' Restores the snapshot and recounts; the primary count reads slots 1 to EntsNr, relying on
	''' occupied slots being packed at the front as NSetEntsAll leaves them.
	''' </summary>
	Public Sub NSetEntsParkGet(ByVal oDtb As oDtbType, ByRef oLay As LayoutType)

		For c As Short = 1 To 32
			oLay.Ents(c) = oLay.EntsPark(c)
		Next

		oLay.EntsNr = 0
		oLay.EntsAcrNr = 0
		oLay.EntsDwnNr = 0

		For c As Short = 1 To 32
			If oLay.Ents(c).idx <> 0 Then
				oLay.EntsNr = oLay.EntsNr + 1
				If oLay.Ents(c).Grp = 1 Then oLay.EntsDwnNr = oLay.EntsDwnNr + 1
				If oLay.Ents(c).Grp = 2 Then oLay.EntsAcrNr = oLay.EntsAcrNr + 1
			End If
		Next

		oLay.EntsNrPrim = 0

		For c As Short = 1 To oLay.EntsNr
			If oLay.Ents(c).prim Then oLay.EntsNrPrim = oLay.EntsNrPrim + 1
		Next c

	End Sub

#End Region

#Region " ApriVRB "

	''' <summary>
	''' Sets blk to 1, then opens only when oDDv is given and its prot is 0.
	''' </summary>
	Public Sub ApriVRBone(ByVal oStm As oStmType, ByVal oDDv As DDvType, ByRef wWrite As Boolean)
		'#****************************************************************************
		' Disposizioni, per classe di memorizzazione:
		' 0) RAM: Matrice
		' 1) RAM: Variabili
		'#########################################################
		'oStm  : in/out  oStmType        : Ingresso Archivi Blocco
		'oDDv  : in/out  DDvType         : Variabili e flag blocco
		'wWrite: in/out  Boolean         : Flag di scrittura
		'#########################################################

		oStm.oLay.LayProps.blk = 1
		If Not IsNothing(oDDv) AndAlso oDDv.prot = 0 Then ApriCNJ(oStm, oDDv.CNJ)

	End Sub

	''' <summary>
	''' secDTBro forces ROnly to True; otherwise DirtyValues forces False; otherwise the caller's
	''' value stands. Each block's DDv with prot 0 is then opened.
	''' </summary>
	Public Sub ApriVRB(ByVal oStm As oStmType, ByRef ROnly As Boolean)
		' #########################################################
		'ROnly : in/out  Boolean         : Disposizione comando
		' #########################################################

		Dim d, CNJnr As Short

		If oStm.oLay.BlockNr = 0 Then Exit Sub

		If oStm.oDtb.secDTBro Then
			ROnly = True
		ElseIf oStm.oLay.DirtyValues Then
			ROnly = False
		End If

		For d = 1 To oStm.oLay.BlockNr
			CNJnr = oStm.oLay.Block(d).DDv
			If CNJnr > 0 AndAlso oStm.oDtb.DDv(CNJnr).prot = 0 Then ApriCNJ(oStm, oStm.oDtb.DDv(CNJnr).CNJ)
		Next d

	End Sub

#End Region

#Region " Chiudi "

	''' <summary>
	''' Clears ValuesN, closes all files opened with FileOpen, then calls NLiberaRam; every failure
	''' is swallowed so the close sequence never throws.
	''' </summary>
	Public Sub Chiudi(ByVal oStm As oStmType)
		' Chiude database già aperto
		' Nota: le variabili in COMMON_D restano inizializzate per tutto il ciclo del Client

		Try
			'# =============================================================
			'direttori ed archivi base (eventuale chiusura record database)

			oStm.oLay.ValuesN = Nothing

			Try
				FileClose()
			Catch ex As Exception
			End Try

			' blocco attivo (eventuale chiusura record o disconnessione, ed eventualmente database)

			RGA_01.NLiberaRam(oStm, False, True, False)

		Catch ex As Exception

		End Try
	End Sub

	Public Sub ChiudiVRB(ByVal oStm As oStmType)
	End Sub

#End Region

#Region " NE0Display "

	''' <summary>
	''' Returns Nothing while BeamRunning. Indices up to 10 bypass wDisp, except that 3 or
	''' TestCellBased gives the code; index 7 holds an OLE Automation date rendered as a short date
	''' in the client culture. Above 10, ShowCD forces mode 2, and since wDisp is ByRef the caller
	''' sees the change. E.g. code "A01", description "North", mode 2 gives "A01 North". Any
	''' exception yields an empty string.
	''' </summary>
	Public Function NE0DisplayRC(ByVal oStm As oStmType, ByRef wDDe As Short, ByRef wDisp As Short) As String
		'#******************************************************************************

		Dim Result As String

		Try
			'#############################################################

			If oStm.BeamRunning Then
				Result = Nothing
				Return Result
			End If

			'#############################################################

			Select Case wDDe

				Case Is <= 10

					If wDDe = 7 Then
						Result = Date.FromOADate(CDbl(oStm.oDtb.ENT(wDDe).B_DescGet(oStm, False))).ToString("d", oStm.oUsr.ClientCulture)

					ElseIf wDisp = 3 Or DB10params.TestCellBased Then
						Result = RTrim(oStm.oDtb.ENT(wDDe).B_CodeGet(oStm))

					Else
						Result = RTrim(oStm.oDtb.ENT(wDDe).B_DescGet(oStm, False))

					End If

				Case Else
					If ShowCD Then wDisp = 2

					Select Case wDisp
						Case 1
							Result = RTrim(oStm.oDtb.ENT(wDDe).B_DescGet(oStm, False))
						Case 2
							Result = RTrim(oStm.oDtb.ENT(wDDe).B_CodeGet(oStm) & " " & oStm.oDtb.ENT(wDDe).B_DescGet(oStm, False))
						Case 3
							Result = RTrim(oStm.oDtb.ENT(wDDe).B_CodeGet(oStm))
						Case Else
							Result = RTrim(oStm.oDtb.ENT(wDDe).B_DescGet(oStm, False))
					End Select
			End Select

		Catch ex As Exception

			Result = String.Empty

		End Try

		Return Result
	End Function

	''' <summary>
	''' Unlike NE0DisplayRC, the mode comes from the entry's dsp and the ShowCD override stays
	''' local. The description is read only when wde &gt; 0; otherwise t is Nothing, mode 1 returns
	''' Nothing and mode 2 returns just the code because RTrim removes the trailing space.
	''' BeamRunning returns Nothing.
	''' </summary>
	Public Function NE0Display(ByVal oStm As oStmType, ByRef wDDe As Short) As String
		'##############################################################
		' Disposizione, per classe di memorizzazione:
		' 0) VRB, RAM: CntMtr
		' 1) VRB, RAM: CntMtx
		' 2) VRB, RAM: CntVar

		'oStm     : in    oStmType        : Ingresso Archivi
		'wDDe     : in    Short           : Indice DDe
		'##############################################################

		Dim t As String

		Try
			'#############################################################

			If oStm.BeamRunning Then Exit Function

			'#############################################################

			If wDDe = 7 Then
				t = Date.FromOADate(CDbl(oStm.oDtb.ENT(wDDe).B_DescGet(oStm, False))).ToString("d", oStm.oUsr.ClientCulture)

			Else
				If oStm.oDtb.DDe(wDDe).wde > 0 Then t = RTrim(oStm.oDtb.ENT(wDDe).B_DescGet(oStm, False))
			End If

			Dim wDsp As Short = oStm.oDtb.DDe(wDDe).dsp

			' se ShowCD = TRUE imposta visualizzazione codice + descrizione
			If COMMON_GEN.ShowCD AndAlso wDDe > 10 Then wDsp = 2

			' visualizzazione dimensione ...
			Select Case wDsp

				Case 1              ' descrizione : visualizza la descrizione
					NE0Display = t

				Case 2              ' codice+descrizione : visualizza codice+descrizione
					NE0Display = RTrim(oStm.oDtb.ENT(wDDe).B_CodeGet(oStm) & " " & t)

				Case 3              ' codice : visualizza solo il codice
					NE0Display = RTrim(oStm.oDtb.ENT(wDDe).B_CodeGet(oStm))

				Case Else           ' altro : visualizza la descrizione
					NE0Display = t

			End Select

		Catch ex As Exception

			NE0Display = String.Empty

		End Try
	End Function

#End Region

#Region " Precalcolo "

	''' <summary>
	''' For each type-1 block, finds DDv entries with the same nam and adds each dimension's negated
	''' DDe index. It then climbs DDr rows: where the idxl entry equals n and the idxm entry has
	''' ItemNr &gt; 0, n moves to that parent. Since n changes during a single pass, a parent row is
	''' followed only if it comes after the child's row; e.g. rows (4→6), (6→8) add -6 and -8, but
	''' in reverse order only -6. As a side effect it sets PD_TrasposeIn.
	''' </summary>
	Private Function NGetLayActiveTrees(ByVal oDtb As oDtbType, ByRef oLay As LayoutType) As Collections.Generic.HashSet(Of Short)

		Dim i, n As Short
		Dim j, k As Short
		Dim n0, y As Short

		Dim a5 As New Collections.Generic.HashSet(Of Short)

		For y = 1 To oLay.BlockNr
			If oLay.Block(y).tipo = 1 Then
				For i = 1 To oDtb.DDvNr 'cerca variabile in archivio
					If oLay.Block(y).nam = oDtb.DDv(i).nam Then

						' test trasponibilità
						If oDtb.DDv(i).PD_Trasposable Then oLay.PD_TrasposeIn = True

						' verifica presenza albero
						For k = 1 To oDtb.DDv(i).Dims.nrd 'dimensioni
							n = oDtb.DDv(i).Dims.DDe(k)

							If Not a5.Contains(-n) Then a5.Add(-n)

							For n0 = 1 To oDtb.DDrNr
								If oDtb.EntTbl(oDtb.DDr(n0).idxl) = n And oDtb.DDe(oDtb.EntTbl(oDtb.DDr(n0).idxm)).ItemNr > 0 Then
									n = oDtb.EntTbl(oDtb.DDr(n0).idxm)
									If Not a5.Contains(-n) Then a5.Add(-n)
								End If
							Next
						Next

					End If
				Next i

			End If
		Next y

		' Adds the tree number of every DDe whose negated index is present; a tree of 0 can enter
		' the set.
		For j = 1 To oDtb.DDeNr
			n = oDtb.DDe(j).Tree
			If a5.Contains(-j) AndAlso Not a5.Contains(n) Then a5.Add(n)
		Next j

		Return a5

	End Function

	''' <summary>
	''' True when any type-1 block names a DDv that IsRubberCube; also sets PD_TrasposeIn, which is
	''' never reset to False here.
	''' </summary>
	Public Function NGetLayRubberAndTrasposable(ByVal oStm As oStmType) As Boolean

		Dim i, y As Short
		Dim Result As Boolean

		For y = 1 To oStm.oLay.BlockNr
			If oStm.oLay.Block(y).tipo = 1 Then
				For i = 1 To oStm.oDtb.DDvNr
					If oStm.oLay.Block(y).nam = oStm.oDtb.DDv(i).nam Then
						' test Rubber
						If oStm.oDtb.DDv(i).IsRubberCube Then Result = True

						' test trasponibilità
						If oStm.oDtb.DDv(i).PD_Trasposable Then oStm.oLay.PD_TrasposeIn = True

					End If
				Next i
			End If
		Next

		Return Result

	End Function

#End Region

End Module
