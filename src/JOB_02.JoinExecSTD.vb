' Joins the stored data of two layout blocks into a third. Each block's records are first unpacked
' into rows of coordinates plus a value. The rows of block 2 are grouped by the coordinates they
' share with block 1, and every block 1 row is matched against its group to produce target rows.
' JoinExecSTD drives the run and calls JoinBlockTable_STD once per block; that method fills the
' block's JoinTable(0) with ARRs and VALs lists, which JoinExecSTD then reads. Target values come
' from the block 3 formula, or from a plain product when that formula is a*b, and are passed
' through AlignDo064 or AlignDo128 into buffers that BAR5savePage writes out. JoinExecSTD shares
' oStm and sets the class fields oDDvTgt, nrdTgt, oCnjTgt and TgtInBigValD before the alignment
' calls, and it drops every block's JoinTable when it ends.
Option Strict Off
Option Explicit On

Imports BoardSharedStructures
Imports BoardAdapters
Imports BoardUtilities

Partial Public Module JOB_02

   Partial Public NotInheritable Class JLayClass

      ''' <summary>
      ''' Join standard (normale)
      ''' </summary>
      Public Function JoinExecSTD() As Boolean

         Dim Progress As String
         Dim nrcnj As Integer
         ' Only one of these buffers is created, chosen by the target's EngineBit: Decimal keys
         ' when it is 2, Double keys otherwise.
         Dim dic128 As Dictionary(Of TypedPairFast(Of Integer, Decimal), JOBAlignBufClass) = Nothing
         Dim dic064 As Dictionary(Of TypedPairFast(Of Integer, Double), JOBAlignBufClass) = Nothing

         ' Any exception inside turns into a False result. The Finally below clears all join
         ' tables on every exit path, including the early returns.
         Try

            'parto dall'oggetto BMD
            Progress = Means("Computing") & " <" & Trim(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).est) & " - " & Means("Version") & " " & oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).ver & ">"
            ' Progress is reported as 5 at the start and 10 after the blocks are loaded, then
            ' rises towards 100 while block 1 rows are joined.
            ProgressDataRead(oStm, 5, Progress)

            ' Blocks with DDv 0 are skipped, yet the code after this loop reads blocks 1, 2 and 3
            ' directly, so those three must be set.
            For I As Short = 1 To oStm.oLay.BlockNr
               If oStm.oLay.Block(I).DDv > 0 Then

                  'controllo se file esistente
                  Dim oDDv As TYPES_DB.DDvType

                  ' Virtual blocks, and blocks that already carry an oDDv, use it as it is.
                  ' Otherwise the database entry is fetched and cached on the block, so that later
                  ' reads such as DDvLeft below find it there.
                  If oStm.oLay.Block(I).IsVirtual Then
                     oDDv = oStm.oLay.Block(I).oDDv
                  ElseIf Not IsNothing(oStm.oLay.Block(I).oDDv) Then
                     oDDv = oStm.oLay.Block(I).oDDv
                  Else
                     oDDv = oStm.oDtb.DDv(oStm.oLay.Block(I).DDv)
                     oStm.oLay.Block(I).oDDv = oDDv
                  End If

                  ' A fresh one-slot JoinTable is created so that JoinBlockTable_STD has slot 0 to
                  ' write its lists into.
                  oStm.oLay.Block(I).JoinTable = New TYPES_Layout.JoinTableType(0) {}
                  ' After this call block I's JoinTable(0) holds the unpacked rows. An empty block
                  ' 1 or 2 ends the join with False, since no target row could come from it.
                  JoinBlockTable_STD(oStm, oDDv, I)

                  'Testo il primer blocco di join (Left)
                  If (I = 1 OrElse I = 2) AndAlso oStm.oLay.Block(I).JoinTable(0).ARRs.Count = 0 Then
                     JoinExecSTD = False
                     Exit Function
                  End If

               End If

            Next I

            ' Loading is done. TgtEstNor, set next, is False only when the block 3 formula, with
            ' spaces removed and lowercased, equals a*b, so 'A * B' also takes the plain product
            ' path.
            ProgressDataRead(oStm, 10, Progress)

            '---------------------
            '     JoinDo
            '---------------------

            Dim TgtEstNor As Boolean = oStm.oLay.Block(3).alg.Replace(" ", "").Trim.ToLower <> "a*b"

            ' Block 1 is the left side, block 2 the right side and block 3 the target; these are
            ' the oDDv objects resolved in the loop above.
            Dim DDvLeft As TYPES_DB.DDvType = oStm.oLay.Block(1).oDDv           ' Tables
            Dim DDvRyte As TYPES_DB.DDvType = oStm.oLay.Block(2).oDDv           ' Files
            Dim DDvTgt As TYPES_DB.DDvType = oStm.oLay.Block(3).oDDv
            ' These are the lists JoinBlockTable_STD stored: ARRs(k) holds the
            ' zero-based-by-dimension coordinates of row k, and VALs(k) holds its value.
            Dim LftArr As List(Of Integer()) = oStm.oLay.Block(1).JoinTable(0).ARRs   ' Tables
            Dim LftVal As List(Of Double) = oStm.oLay.Block(1).JoinTable(0).VALs
            Dim RytArr As List(Of Integer()) = oStm.oLay.Block(2).JoinTable(0).ARRs   ' Files
            Dim RytVal As List(Of Double) = oStm.oLay.Block(2).JoinTable(0).VALs

            ' Array/Val del join di arrivo di VERT, 
            ' eventualmente salvati dall'elaborazione DB12 di una Gen dopo l'elaborazione JoinDo
            Dim LayArr As List(Of Integer()) = oStm.oLay.Block(3).JoinTable(0).ARRs
            ' The block 3 lists are reused as the output. They are cleared before the join, so any
            ' rows already in them are discarded.
            Dim LayVal As List(Of Double) = oStm.oLay.Block(3).JoinTable(0).VALs

            ' oDDvTgt and nrdTgt are class fields, set here so that the alignment and save steps
            ' below work on the target.
            oDDvTgt = DDvTgt
            nrdTgt = oDDvTgt.Dims.nrd
            ' The connection's IdxMax is noted before the join, so that CNJ is saved at the end
            ' only when alignment has raised it.
            If DDvTgt.CNJ > 0 Then
               oCnjTgt = oStm.oDtb.DDj(DDvTgt.CNJ)
               nrcnj = oCnjTgt.IdxMax
            End If

            '---------------------------
            '     JoinDo Files
            '------------------------

            Dim DDvRyteTgt As TYPES_DB.DDvType = oStm.oDtb.DDv(oStm.oLay.Block(2).DDv)
            ' nrKey counts right dimensions whose entity also appears on the left. DDvRyteTgt is
            ' fetched from the database even when block 2 is virtual, and it is used only to check
            ' this count.
            Dim nrKey As Short = 0
            Dim KeyLeft As New HashSet(Of Short)
            Dim KeyRyte As New HashSet(Of Short)
            ' Keys are zero-based left columns and values are zero-based right columns. The key
            ' order of this dictionary fixes the order of shared coordinates in every lookup key
            ' built below.
            Dim KeyDDv As New Dictionary(Of Short, Short) ' colonna In files / colonna In tabelle

            ' individua il parent comune fra tabella e files, per le chiavi eguali esistenti in entrambi
            Dim colGenLft As Short = -1
            ' colGenLft ends as the zero-based right column whose entity is not on the left, and
            ' colGenRyt as the target column with that entity. If several right columns are
            ' unmatched, the last one wins.
            Dim colGenRyt As Short = -1

            ' Example: left dims (region, product), right dims (product, month), target (region,
            ' product, month). KeyDDv gets {1 -> 0}, nrKey is 1, colGenLft is 1 and colGenRyt is
            ' 2.
            For I As Short = 1 To DDvRyte.Dims.nrd
               Dim idEntR As Short = DDvRyte.Dims.DDe(I)
               Dim key As Boolean = False

               For J As Short = 1 To DDvLeft.Dims.nrd
                  If idEntR = DDvLeft.Dims.DDe(J) Then
                     ' Add throws if a left column is matched twice, and the outer Catch turns
                     ' that into False.
                     KeyDDv.Add(J - 1, I - 1)
                     key = True
                     nrKey += 1
                     KeyLeft.Add(idEntR)
                     KeyRyte.Add(I)
                  End If
               Next

               If Not key Then
                  colGenLft = I - 1
                  For J As Short = 1 To DDvTgt.Dims.nrd
                     ' If the target has no dimension with this entity, colGenRyt stays -1 and the
                     ' join stops below.
                     If DDvTgt.Dims.DDe(J) = idEntR Then colGenRyt = J - 1
                  Next
               End If
            Next

            ' nessuna ennupla del parent comune, non effettua il join
            If colGenLft < 0 Then
               ' A right side with no unshared dimension, or a target that lacks it, leaves
               ' nothing to add to the left rows.
               JoinExecSTD = False
               Exit Function
            End If
            If colGenRyt < 0 Then
               JoinExecSTD = False
               Exit Function
            End If

            '---------------------------
            '     PRE ANALISI GLOBALE 
            '---------------------------

            ' per ottimizzazione crea chiave p/nrec associato
            If nrKey <> DDvRyteTgt.Dims.nrd - 1 Then
               ' Exactly one right dimension may lie outside the key, the one at colGenLft; any
               ' other count stops the join.
               JoinExecSTD = False
               Exit Function
            End If

            'inserisce files in tabella chiave relativa

            Dim Idx As Integer
            ' Right rows are grouped by their shared coordinates, and each entry lists the free
            ' coordinate and value of every right row with that key. Lookups rely on
            ' BoxEqualityComparerARRAY, built with nrKey, to match key arrays that are built
            ' separately on the two sides.
            Dim boxKeyRyte As New Dictionary(Of UInteger(), List(Of TypedPairFast(Of Integer, Double)))(New BoxEqualityComparerARRAY(nrKey))

            For K As Integer = 0 To RytArr.Count - 1
               Dim ARR() As Integer = RytArr(K)
               Dim VAL As Double = RytVal(K)
               ' Integer coordinates are stored as UInteger, in KeyDDv key order.
               Dim key(nrKey - 1) As UInteger
               Dim boxKey As New TypedPairFast(Of Integer, Double)
               Idx = -1

               For Each element As Short In KeyDDv.Keys
                  Idx += 1
                  key(Idx) = ARR(KeyDDv(element))
                  ' boxKey pairs the row's coordinate at colGenLft with the row's value.
                  boxKey.First = ARR(colGenLft)
                  boxKey.Second = VAL
               Next

               ' Example: right rows (7,1)=10 and (7,2)=5 both get key {7}, and together they
               ' produce the list [(1,10),(2,5)].
               If Not boxKeyRyte.ContainsKey(key) Then boxKeyRyte.Add(key, New List(Of TypedPairFast(Of Integer, Double)))
               boxKeyRyte(key).Add(boxKey)

            Next

            '-----inverse mapping from files to Table-----

            Dim KeyMap As New Dictionary(Of Short, Short)

            ' KeyMap sends each zero-based left column to the target column with the same entity.
            ' A left column with no match in the target makes KeyMap(I) throw below, which ends in
            ' False.
            For I As Short = 1 To DDvLeft.Dims.nrd
               Dim idEntL As Short = DDvLeft.Dims.DDe(I)
               For J As Short = 1 To DDvTgt.Dims.nrd
                  If idEntL = DDvTgt.Dims.DDe(J) Then KeyMap.Add(I - 1, J - 1)
               Next
            Next I

            '-----------------------------------------------------------

            '---------------------------
            '     PRE ANALISI 
            '---------------------------


            'memorize in join table past 1 srcrcd with num for pre analysis and crea structure

            Dim n_events As Integer = LftArr.Count
            ' The output lists are cleared before filling; they are the same objects held by block
            ' 3's JoinTable(0).
            LayArr.Clear()
            LayVal.Clear()

            For znr As Integer = 0 To LftArr.Count - 1

               ' Progress is reported on rows 1, 501, 1001 and so on, scaled into 10..100. For
               ' 2000 rows, row 1001 reports 10 + 1001/2000*90, about 55.
               If znr Mod 500 = 1 Then ProgressDataRead(oStm, 10 + CType((znr / (n_events) * 90), Short), Progress)

               Dim AVVA() As Integer = LftArr(znr)
               Dim VAA As Double = LftVal(znr)

               ' ARRB is the target row with the left coordinates in place. The slot at colGenRyt
               ' is filled for each match below.
               Dim ARRB(DDvTgt.Dims.nrd - 1) As Integer
               For I As Short = 0 To DDvLeft.Dims.nrd - 1
                  ARRB(KeyMap(I)) = AVVA(I)
               Next I


               ' kCnj takes the left coordinates at the shared columns in KeyDDv key order, the
               ' same order used for the right keys, so equal shared coordinates give equal keys.
               Dim kCnj(nrKey - 1) As UInteger

               Idx = -1
               For Each element As Short In KeyDDv.Keys
                  Idx += 1
                  kCnj(Idx) = AVVA(element)
               Next

               ' A left row with no matching right group adds nothing; each match in the group
               ' adds one target row.
               If boxKeyRyte.ContainsKey(kCnj) Then
                  Dim lstKeyRyte As List(Of TypedPairFast(Of Integer, Double)) = boxKeyRyte(kCnj)
                  For Each itmKey As TypedPairFast(Of Integer, Double) In lstKeyRyte

                     ' Each match gets its own copy of ARRB, since LayArr keeps the array
                     ' reference. For example, left row (3,7)=2 with the group above gives (3,7,1)
                     ' and (3,7,2).
                     Dim ARR(DDvTgt.Dims.nrd - 1) As Integer
                     Array.Copy(ARRB, ARR, nrdTgt)
                     ARR(colGenRyt) = itmKey.First
                     LayArr.Add(ARR)
                     Dim VAL As Double

                     ' With a formula, A is the left value and B the right value. They go either
                     ' to the evaluator or to spreadsheet cells (1,0) and (2,0), with the result
                     ' read from (3,0).
                     If TgtEstNor Then

                        If EngAlg.UseEvaluator Then

                           EngAlg.ev2.SetVariable("A", VAA)
                           EngAlg.ev2.SetVariable("B", itmKey.Second)
                           VAL = EngAlg.formula.Value

                        Else

                           'posiziono il valore nella cella A1 del foglio di calcolo
                           EngAlg.SF.SetValue(1, 0, VAA)
                           'posiziono il valore nella cella B1 del foglio di calcolo
                           EngAlg.SF.SetValue(2, 0, itmKey.Second)
                           'ricalcolo il foglio
                           EngAlg.SF.Recalculate()
                           'leggo il risultato
                           VAL = EngAlg.SF.GetValue(3, 0)

                        End If

                     Else

                        ' With a*b, a left value of 2 and right values of 10 and 5 give 20 and 10.
                        VAL = VAA * itmKey.Second

                     End If
                     ' LayVal stays index-aligned with LayArr, one value per row.
                     LayVal.Add(VAL)

                  Next

               End If

            Next

            'salvo le ARR/VAL nella struttura del layout
            oStm.oLay.Block(3).JoinTable(0).ARRs = LayArr
            ' Assigning back keeps block 3 pointing at the output lists, although the Finally
            ' later sets every JoinTable to Nothing.
            oStm.oLay.Block(3).JoinTable(0).VALs = LayVal

            '            ADD to AlignDo to align with end join in THREADS

            If oDDvTgt.EngineBit = 2 Then
               ' BUF_LEN sets only the initial capacity. Each entry filled by AlignDo is later
               ' written by BAR5savePage.
               dic128 = New Dictionary(Of TypedPairFast(Of Integer, Decimal), JOBAlignBufClass)(BUF_LEN)
            Else
               dic064 = New Dictionary(Of TypedPairFast(Of Integer, Double), JOBAlignBufClass)(BUF_LEN)
            End If

            For znj As Integer = 0 To LayArr.Count - 1

               ' TgtInBigValD is set to the row's value just before the AlignDo call, which is
               ' passed only the coordinates.
               Dim VV() As Integer = LayArr(znj)

               'per ottimizzare le destinazioni fuori CNJ
               TgtInBigValD = LayVal(znj)

               ' XX is one-based: slot 0 stays 0 and the coordinates fill 1..nrdTgt, so (3,7,1)
               ' becomes (0,3,7,1).
               Dim XX(nrdTgt) As Integer
               Array.Copy(VV, 0, XX, 1, nrdTgt)

               ' Scrive i risultati su un buffer
               If oDDvTgt.EngineBit = 2 Then
                  AlignDo128(Nothing, dic128, XX, False, False, TgtEstNor)
               Else
                  AlignDo064(Nothing, dic064, XX, False, False, TgtEstNor)
               End If

            Next


            'SALVO CNJ
            If oDDvTgt.CNJ > 0 AndAlso oCnjTgt.iDDj > 0 Then
               ' CNJ is saved only when the target connection has grown past the IdxMax noted
               ' before the join.
               If oCnjTgt.IdxMax > nrcnj Then
                  Dim ThrCnj064 As New THREADS.CNJthreadClass(oStm, oCnjTgt, False)
                  ThrCnj064.BEngCNJsave()
               End If
            End If

            'salvo struttura BAR
            If oDDvTgt.EngineBit = 2 Then
               'scrive buffer 128
               For Each element As TypedPairFast(Of Integer, Decimal) In dic128.Keys
                  ' Each buffered entry is written as one page with its boolX and wrecX. dic128 is
                  ' created above whenever EngineBit is 2, so it is set here.
                  oDDvTgt.BAR5savePage(oStm, Nothing, element, dic128(element).boolX, dic128(element).wrecX, True, False, False)
               Next
            Else
               'scrive buffer 64
               For Each element As TypedPairFast(Of Integer, Double) In dic064.Keys
                  oDDvTgt.BAR5savePage(oStm, element, Nothing, dic064(element).boolX, dic064(element).wrecX, True, False, False)
               Next
            End If

            JoinExecSTD = True

         Catch ex As Exception
            ' The exception is not reported; the caller sees only False.
            JoinExecSTD = False

         Finally
            ' Clearing JoinTable releases the unpacked rows of every block. Errors in this cleanup
            ' are ignored, so they cannot replace the result.
            Try
               For I As Short = 1 To oStm.oLay.BlockNr
                  oStm.oLay.Block(I).JoinTable = Nothing
               Next
            Catch ex As Exception
            End Try

         End Try

      End Function

      ''' <summary>
      ''' Join standard (Normale)  (non usare la funet Sort per N gradi di libertà)
      ''' </summary>
      ''' <remarks>2016-01-29 suddiviso il metodo in STD-VAR-LAG</remarks>
      Private Sub JoinBlockTable_STD(oStm As COMMON_TYPES_NET.oStmType, oDDv As TYPES_DB.DDvType, blk As Short)

         ' ARR and VAL collect the rows kept by the filters below, index-aligned, and end up in
         ' the block's JoinTable(0).
         Dim ARR As New List(Of Integer())
         Dim VAL As New List(Of Double)
         Dim nrd As Short
         Dim oEl() As Short = Nothing
         Dim bin As System.IO.BinaryReader = Nothing

         ' set dell'hfld per analisi dati
         oStm.oLay.LayProps.h_FLD_NR = oDDv.h_FLD_NR

         ' LayProps.h_FLD_NR, set just above, is the number of cells per page used by the range
         ' and cell loops below. iDDv is passed to the page filter.
         Dim iDDv As Short = oDDv.iDDv

         Try

            ' The store is opened and its pages are loaded; ChiudiVRB in the Finally closes it on
            ' every path.
            ApriVRBone(oStm, oDDv, False)

            oDDv.BAR5Load(oStm, False)

            ' With no records nothing is read, nrd stays 0, and the block gets empty lists.
            If oDDv.GetNrRec(0, 0) <> 0 Then

               nrd = oDDv.Dims.nrd
               ' oEl is filled one-based by dimension, so it gets nrd+1 slots and slot 0 is left
               ' unused.
               ReDim oEl(nrd)
               Dim RARindexE(nrd) As Integer

               For I1 As Short = 1 To nrd
                  oEl(I1) = oDDv.Dims.DDe(I1)
                  ' Each entity's index mode is set to idx here. The Finally calls ENTindex on
                  ' each of them whether or not the read succeeds.
                  oStm.SessionDTB.oEnt(oEl(I1)).Index = TYPES_DB.ENTindexEnum.idx
               Next

               '------------------------------------------------
               ' sovrrapposizione con CNJ  o RGA delle colonne
               '------------------------------------------------

               Dim isCnj128 As Boolean = False
               Dim iDDj As Short = oDDv.CNJ
               Dim Coeff As Integer
               Dim iFLT As Boolean = False
               Dim lenFLT As Short


               ' Without a connection (iDDj 0), Coeff is 0 and lenFLT is 1. With a connection,
               ' Coeff is -1 and lenFLT takes the connection's dimension count.
               If iDDj = 0 Then
                  Coeff = 0
                  lenFLT = 1
                  aAsciiJarrSetNor064(oStm, oDDv, oStm.oLay.LayProps, oDDv.typ = 10)
                  'per vecchio UNIX
                  If iFLT Then
                     oStm.oLay.LayProps.JarrModNr = CType(oStm.oLay.LayProps.nrcnj / (128 * 128) - 1, Integer)

                  Else
                     ' JarrModNr is the last page number, nrcnj / h_FLD_NR - 1. For example, 4096
                     ' slots at 1024 per page gives 3, so JarrMod covers pages 0..3. The division
                     ' is floating point, and CType rounds the result to the nearest integer.
                     oStm.oLay.LayProps.JarrModNr = CType(oStm.oLay.LayProps.nrcnj / oStm.oLay.LayProps.h_FLD_NR - 1, Integer)
                  End If

                  ReDim oStm.oLay.LayProps.JarrMod(oStm.oLay.LayProps.JarrModNr)

               Else
                  Coeff = -1
                  lenFLT = oStm.oDtb.DDj(iDDj).Dims.nrd
                  If Not FileExists(Trim(oStm.oDtb.DDj(iDDj).FileName)) Then
                     ' A missing connection file skips all reading; the block still gets its empty
                     ' lists after esci.
                     GoTo esci
                  End If
                  Dim R As New RGT(oStm, oStm.oLay.LayProps)

                  '===================
                  R.JarrGet_AJ(iDDj, 0)
                  ' The connection's EngineBit picks the Decimal jarr128 table or the Double
                  ' jarr064 table, and isCnj128 makes every later check read the matching one.
                  If oStm.oDtb.DDj(iDDj).EngineBit = 2 Then
                     isCnj128 = True
                     aAsciiJarrSetCnj128(oStm, iDDj, oEl, oStm.oLay.LayProps)
                  Else

                     aAsciiJarrSetCnj064(oStm, iDDj, oEl, oStm.oLay.LayProps)

                  End If

               End If

               ' Each page is marked 1 if any of its slots in the jarr table is non-negative, and
               ' -2 otherwise, so pages with no usable slot are skipped whole when reading. Slot s
               ' lives at chunk s \ K_JARR, offset s Mod K_JARR.
               If isCnj128 Then

                  For idxmd As Integer = 0 To oStm.oLay.LayProps.JarrModNr
                     oStm.oLay.LayProps.JarrMod(idxmd) = -2
                     For idx128 As Integer = idxmd * oStm.oLay.LayProps.h_FLD_NR To (idxmd + 1) * oStm.oLay.LayProps.h_FLD_NR - 1
                        If oStm.oLay.LayProps.JarrMod(idxmd) = -2 AndAlso oStm.oLay.LayProps.jarr128(idx128 \ K_JARR)(idx128 Mod K_JARR) > Decimal.MinusOne Then
                           oStm.oLay.LayProps.JarrMod(idxmd) = 1
                           Exit For
                        End If
                     Next
                  Next

               ElseIf oDDv.typ = 10 Then
                  ' For typ 10, pages are a fixed 16384 slots wide instead of h_FLD_NR.
                  For idxmd As Integer = 0 To oStm.oLay.LayProps.JarrModNr
                     oStm.oLay.LayProps.JarrMod(idxmd) = -2
                     For idx64 As Integer = idxmd * 16384 To (idxmd + 1) * 16384 - 1
                        If oStm.oLay.LayProps.jarr064(idx64 \ K_JARR)(idx64 Mod K_JARR) > -1 Then
                           oStm.oLay.LayProps.JarrMod(idxmd) = 1
                           Exit For
                        End If
                     Next
                  Next
               Else
                  For idxmd As Integer = 0 To oStm.oLay.LayProps.JarrModNr
                     oStm.oLay.LayProps.JarrMod(idxmd) = -2
                     For idx64 As Integer = idxmd * oStm.oLay.LayProps.h_FLD_NR To (idxmd + 1) * oStm.oLay.LayProps.h_FLD_NR - 1
                        If oStm.oLay.LayProps.jarr064(idx64 \ K_JARR)(idx64 Mod K_JARR) > -1 Then
                           oStm.oLay.LayProps.JarrMod(idxmd) = 1
                           Exit For
                        End If
                     Next
                  Next
               End If
               Dim RARrcd As Long = -1

               If oDDv.EngineBit = 2 Then

                  ' Each key pairs a page number (First) with Felem (Second), which the page
                  ' filter checks.
                  For idxBuf As Integer = 0 To oDDv.BAR5128.Count - 1
                     Dim itmBuff As TypedPairFast(Of Integer, Decimal) = oDDv.BAR5128.tpKeys(idxBuf)

                     RARrcd += 1

                     ' Pages marked -2 above are skipped without decoding.
                     If oStm.oLay.LayProps.JarrMod(itmBuff.First) <> 1 Then Continue For

                     Dim Felem As Decimal = itmBuff.Second
                     Dim index As Integer = itmBuff.First
                     Dim RARindex As Integer

                     If iFLT Then
                        RARindex = index * 16384 + Coeff
                     Else
                        ' Cell c of the page is checked at slot RARindex + c + 1. With h_FLD_NR
                        ' 1024, page 2 and cell 5, that slot is 2054 without a connection and 2053
                        ' with one, because Coeff is -1.
                        RARindex = index * oStm.oLay.LayProps.h_FLD_NR + Coeff
                     End If

                     ' The filter can reject the whole page for this Felem; RARindexE is passed on
                     ' to the row builder as well.
                     If Not JoinBlockTableInstatH_STD(oStm, iDDv, Felem, oEl, RARindexE) Then Continue For

                     Select Case oDDv.typ

                        Case 1 ' BitArray + float

                           ' The bitmap marks which of the h_FLD_NR cells are stored. vals is
                           ' packed, so x advances only on set bits and stays aligned even when a
                           ' zero value is then skipped.
                           Dim strc As TYPES_DB.BAR5typeS = oDDv.BAR5lstSget(oDDv.BAR5128(itmBuff), bin)
                           Dim bitmap As BitArray = strc.BitArr

                           Dim x As Integer = -1

                           For RARcolF As Short = 0 To oStm.oLay.LayProps.h_FLD_NR - 1

                              If Not bitmap(RARcolF) Then Continue For
                              x += 1
                              If strc.vals(x) = 0 Then Continue For
                              If isCnj128 Then
                                 ' Cells whose slot in the jarr table is negative are dropped.
                                 If oStm.oLay.LayProps.jarr128(CInt((RARcolF + RARindex + 1) \ K_JARR))(CInt((RARcolF + RARindex + 1) Mod K_JARR)) < 0 Then Continue For
                              Else
                                 If oStm.oLay.LayProps.jarr064(CInt((RARcolF + RARindex + 1) \ K_JARR))(CInt((RARcolF + RARindex + 1) Mod K_JARR)) < 0 Then Continue For
                              End If
                              Dim OutVAL As Double = strc.vals(x)
                              ' The row builder is given ARR and VAL together with the cell
                              ' position, the dimension entities and OutVAL.
                              JoinBlockTableAddRow_STD(oStm, oDDv, ARR, VAL, isCnj128, iDDj, RARcolF, RARindex, oEl, RARindexE, nrd, lenFLT, OutVAL)

                           Next

                        Case 2  ' Boolean BitArray + float

                           Dim strc As TYPES_DB.BAR5typeD = oDDv.BAR5lstDget(oDDv.BAR5128(itmBuff), bin)
                           Dim bitmap As BitArray = strc.BitArr

                           Dim x As Integer = -1

                           For RARcolF As Short = 0 To oStm.oLay.LayProps.h_FLD_NR - 1

                              If Not bitmap(RARcolF) Then Continue For
                              x += 1
                              If strc.vals(x) = 0 Then Continue For
                              If isCnj128 Then
                                 If oStm.oLay.LayProps.jarr128(CInt((RARcolF + RARindex + 1) \ K_JARR))(CInt((RARcolF + RARindex + 1) Mod K_JARR)) < 0 Then Continue For
                              Else
                                 If oStm.oLay.LayProps.jarr064(CInt((RARcolF + RARindex + 1) \ K_JARR))(CInt((RARcolF + RARindex + 1) Mod K_JARR)) < 0 Then Continue For
                              End If
                              Dim OutVAL As Double = strc.vals(x)
                              JoinBlockTableAddRow_STD(oStm, oDDv, ARR, VAL, isCnj128, iDDj, RARcolF, RARindex, oEl, RARindexE, nrd, lenFLT, OutVAL)

                           Next

                        Case 3  'integer + BitArray

                           Dim strc As TYPES_DB.BAR5typeI = oDDv.BAR5lstIget(oDDv.BAR5128(itmBuff), bin)
                           ' typ 3 keeps its bits in raw form, so the BitArray is built from them
                           ' here.
                           Dim bitmap As BitArray = New BitArray(strc.bits)

                           Dim x As Integer = -1

                           For RARcolF As Short = 0 To oStm.oLay.LayProps.h_FLD_NR - 1

                              If Not bitmap(RARcolF) Then Continue For
                              x += 1
                              If strc.vals(x) = 0 Then Continue For
                              If isCnj128 Then
                                 If oStm.oLay.LayProps.jarr128(CInt((RARcolF + RARindex + 1) \ K_JARR))(CInt((RARcolF + RARindex + 1) Mod K_JARR)) < 0 Then Continue For

                              Else
                                 If oStm.oLay.LayProps.jarr064(CInt((RARcolF + RARindex + 1) \ K_JARR))(CInt((RARcolF + RARindex + 1) Mod K_JARR)) < 0 Then Continue For

                              End If
                              Dim OutVAL As Double = strc.vals(x)
                              JoinBlockTableAddRow_STD(oStm, oDDv, ARR, VAL, isCnj128, iDDj, RARcolF, RARindex, oEl, RARindexE, nrd, lenFLT, OutVAL)

                           Next

                        Case 4  '  CoeffStruct

                           Dim strc As TYPES_DB.BAR5typeC = oDDv.BAR5lstCget(oDDv.BAR5128(itmBuff), bin)
                           Dim bitmap As BitArray = strc.BitArr

                           Dim x As Integer = -1

                           For RARcolF As Short = 0 To oStm.oLay.LayProps.h_FLD_NR - 1

                              If Not bitmap(RARcolF) Then Continue For
                              x += 1
                              If strc.vals(x) = 0 Then Continue For
                              If isCnj128 Then
                                 If oStm.oLay.LayProps.jarr128(CInt((RARcolF + RARindex + 1) \ K_JARR))(CInt((RARcolF + RARindex + 1) Mod K_JARR)) < 0 Then Continue For
                              Else
                                 If oStm.oLay.LayProps.jarr064(CInt((RARcolF + RARindex + 1) \ K_JARR))(CInt((RARcolF + RARindex + 1) Mod K_JARR)) < 0 Then Continue For
                              End If
                              ' CoeffStruct values are stored scaled by 10000, so 12500 becomes
                              ' 1.25.
                              Dim OutVAL As Double = strc.vals(x) / 10000
                              JoinBlockTableAddRow_STD(oStm, oDDv, ARR, VAL, isCnj128, iDDj, RARcolF, RARindex, oEl, RARindexE, nrd, lenFLT, OutVAL)

                           Next

                     End Select

                  Next

               Else

                  ' The Double-keyed pages are read the same way as the Decimal ones above. Only
                  ' the key type and the page store differ, and the Double Second is widened to
                  ' Decimal for the filter.
                  For idxBuf As Integer = 0 To oDDv.BAR5064.Count - 1
                     Dim itmBuff As TypedPairFast(Of Integer, Double) = oDDv.BAR5064.tpKeys(idxBuf)


                     RARrcd += 1

                     If oStm.oLay.LayProps.JarrMod(itmBuff.First) <> 1 Then Continue For

                     Dim Felem As Decimal = itmBuff.Second
                     Dim index As Integer = itmBuff.First
                     Dim RARindex As Integer

                     If iFLT Then
                        RARindex = index * 16384 + Coeff
                     Else
                        RARindex = index * oStm.oLay.LayProps.h_FLD_NR + Coeff
                     End If

                     If Not JoinBlockTableInstatH_STD(oStm, iDDv, Felem, oEl, RARindexE) Then Continue For

                     Select Case oDDv.typ

                        Case 1 ' BitArray + float

                           Dim strc As TYPES_DB.BAR5typeS = oDDv.BAR5lstSget(oDDv.BAR5064(itmBuff), bin)
                           Dim bitmap As BitArray = strc.BitArr

                           Dim x As Integer = -1

                           For RARcolF As Short = 0 To oStm.oLay.LayProps.h_FLD_NR - 1

                              If Not bitmap(RARcolF) Then Continue For
                              x += 1
                              If strc.vals(x) = 0 Then Continue For
                              If isCnj128 Then
                                 If oStm.oLay.LayProps.jarr128(CInt((RARcolF + RARindex + 1) \ K_JARR))(CInt((RARcolF + RARindex + 1) Mod K_JARR)) < 0 Then Continue For
                              Else
                                 If oStm.oLay.LayProps.jarr064(CInt((RARcolF + RARindex + 1) \ K_JARR))(CInt((RARcolF + RARindex + 1) Mod K_JARR)) < 0 Then Continue For
                              End If
                              Dim OutVAL As Double = strc.vals(x)
                              JoinBlockTableAddRow_STD(oStm, oDDv, ARR, VAL, isCnj128, iDDj, RARcolF, RARindex, oEl, RARindexE, nrd, lenFLT, OutVAL)

                           Next

                        Case 2  ' Boolean BitArray + float

                           Dim strc As TYPES_DB.BAR5typeD = oDDv.BAR5lstDget(oDDv.BAR5064(itmBuff), bin)
                           Dim bitmap As BitArray = strc.BitArr

                           Dim x As Integer = -1

                           For RARcolF As Short = 0 To oStm.oLay.LayProps.h_FLD_NR - 1

                              If Not bitmap(RARcolF) Then Continue For
                              x += 1
                              If strc.vals(x) = 0 Then Continue For
                              If isCnj128 Then
                                 If oStm.oLay.LayProps.jarr128(CInt((RARcolF + RARindex + 1) \ K_JARR))(CInt((RARcolF + RARindex + 1) Mod K_JARR)) < 0 Then Continue For
                              Else
                                 If oStm.oLay.LayProps.jarr064(CInt((RARcolF + RARindex + 1) \ K_JARR))(CInt((RARcolF + RARindex + 1) Mod K_JARR)) < 0 Then Continue For
                              End If
                              Dim OutVAL As Double = strc.vals(x)
                              JoinBlockTableAddRow_STD(oStm, oDDv, ARR, VAL, isCnj128, iDDj, RARcolF, RARindex, oEl, RARindexE, nrd, lenFLT, OutVAL)

                           Next

                        Case 3  'integer + BitArray

                           Dim strc As TYPES_DB.BAR5typeI = oDDv.BAR5lstIget(oDDv.BAR5064(itmBuff), bin)
                           Dim bitmap As BitArray = New BitArray(strc.bits)

                           Dim x As Integer = -1

                           For RARcolF As Short = 0 To oStm.oLay.LayProps.h_FLD_NR - 1

                              If Not bitmap(RARcolF) Then Continue For
                              x += 1
                              If strc.vals(x) = 0 Then Continue For
                              If isCnj128 Then
                                 If oStm.oLay.LayProps.jarr128(CInt((RARcolF + RARindex + 1) \ K_JARR))(CInt((RARcolF + RARindex + 1) Mod K_JARR)) < 0 Then Continue For
                              Else
                                 If oStm.oLay.LayProps.jarr064(CInt((RARcolF + RARindex + 1) \ K_JARR))(CInt((RARcolF + RARindex + 1) Mod K_JARR)) < 0 Then Continue For
                              End If
                              Dim OutVAL As Double = strc.vals(x)
                              JoinBlockTableAddRow_STD(oStm, oDDv, ARR, VAL, isCnj128, iDDj, RARcolF, RARindex, oEl, RARindexE, nrd, lenFLT, OutVAL)

                           Next

                        Case 4  '  CoeffStruct

                           Dim strc As TYPES_DB.BAR5typeC = oDDv.BAR5lstCget(oDDv.BAR5064(itmBuff), bin)
                           Dim bitmap As BitArray = strc.BitArr

                           Dim x As Integer = -1

                           For RARcolF As Short = 0 To oStm.oLay.LayProps.h_FLD_NR - 1

                              If Not bitmap(RARcolF) Then Continue For
                              x += 1
                              If strc.vals(x) = 0 Then Continue For
                              If isCnj128 Then
                                 If oStm.oLay.LayProps.jarr128(CInt((RARcolF + RARindex + 1) \ K_JARR))(CInt((RARcolF + RARindex + 1) Mod K_JARR)) < 0 Then Continue For
                              Else
                                 If oStm.oLay.LayProps.jarr064(CInt((RARcolF + RARindex + 1) \ K_JARR))(CInt((RARcolF + RARindex + 1) Mod K_JARR)) < 0 Then Continue For
                              End If
                              Dim OutVAL As Double = strc.vals(x) / 10000
                              JoinBlockTableAddRow_STD(oStm, oDDv, ARR, VAL, isCnj128, iDDj, RARcolF, RARindex, oEl, RARindexE, nrd, lenFLT, OutVAL)

                           Next

                     End Select

                  Next

               End If

' A missing connection file jumps here, leaving ARR and VAL empty.
esci:

            End If

            Dim xx As Short = 0

            ' The lists go into slot 0 of the JoinTable that the caller created. An exception
            ' before this point leaves that slot without them, and the empty Catch hides the
            ' error.
            oStm.oLay.Block(blk).JoinTable(xx).iBlk = blk
            oStm.oLay.Block(blk).JoinTable(xx).ARRs = ARR
            oStm.oLay.Block(blk).JoinTable(xx).VALs = VAL

         Catch ex As Exception
         Finally

            Try
               ChiudiVRB(oStm)
            Catch ex As Exception
            End Try

            ' nrd is 0 when no records were found, so no entity is touched in that case.
            For I1 As Short = 1 To nrd
               Call ENTindex(oStm, oEl(I1))
            Next

         End Try
      End Sub
   End Class


End Module
