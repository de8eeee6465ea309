' Feeds the current block's job buffers from a loaded DDv record set, in one variant keyed by
' Decimal (BAR5128) and one keyed by Double (BAR5064). Each variant picks the CNJ table
' (LP.jarr128 or LP.jarr064) from the engine bit of the connected DDj. It either passes the whole
' set to NBuffer_3 or sends records one at a time to NBuffer_1, filtered through LP.JarrMod. The
' QdrDoCnj routines copy a value from one job row to every other flagged job row that shares the
' same target key in LP.JarrTgt064/LP.JarrTgt128. They read LP.JarrTgt and LP.JarrByte, which the
' JarrDecodeToFactor methods rebuild by decoding packed keys into summed NEDj factors.
' DrlChkMDXcube turns an ADOMD cell set into rows of a DataTable.
Option Strict Off
Option Explicit On

Imports BoardSharedStructures
Imports BoardUtilities
Imports Microsoft.VisualBasic.ControlChars
Imports Microsoft.VisualBasic.Strings
Imports ValetSharedStructures

Partial Module Lay_Rga2
Partial Public NotInheritable Class RGT

    ''' <summary>
    ''' Loads the Decimal-keyed BAR5128 set of oDDv and sends its records into the job buffers.
    ''' LP.SubStrada = 1 hands the whole set to NBuffer_3. Any other value walks the records and
    ''' calls NBuffer_1 for each record whose JarrMod slot is -1.
    ''' </summary>
    Public Sub NBuf_JOB_128()

        Dim k As Integer
        Dim Ns As Integer
        Dim cnj As Short

        Dim JoffLim As Short
        Dim bDistinct As Boolean
        Dim xDDvType As Short

        ' Captured before any branch so that NBuffer_3 gets the DDv type on the SubStrada path.
        xDDvType = oDDv.typ
        If LP.SubStrada = 1 Then
            LP.StradaJ = 1
            LP.StradaH = 1
        End If

        ' attenzione - bDistinct va messo a FALSE nella uscita per fermarsi come definito se si usa NBuf_JOB_128!!!! 
        bDistinct = False

        ' carica dtbDDv 
        If oDDv.prot = 0 Then
            ' Only an unprotected DDv (prot = 0) is loaded and later filtered. A protected one
            ' skips loading and takes the fixed mNRJ = 1, JoffLim = 1 setup below.
            oDDv.BAR5Load(oStm, False)
            ' integrazione 3.2.2 che legge DTBDDV solo se è valorizzato 
            If oDDv.GetNrRec(0, VarianceModeEnum.BaseLine) = 0 Then GoTo uscita
        End If

        ' mNRD and mNRJ give the dimension counts of the DDv and of its connected DDj. mNRJ stays
        ' 0 when the DDv has no CNJ.
        LP.mNRD = oDDv.Dims.nrd
        LP.DHpar = 0
        cnj = oDDv.CNJ

        LP.mNRJ = 0

        If cnj > 0 Then
            LP.mNRJ = oStm.oDtb.DDj(cnj).Dims.nrd
        End If

        LP.DHcnj = 0

        ' Set to True only when prot = 0 and cnj > 0 on an ENG200 engine. Every other case uses
        ' jarr064, even in this Decimal method, although the record loops still read BAR5128.
        Dim isCNJ200 As Boolean = False

        ' controlla se necessario applicare filtro 
        If oDDv.prot = 0 Then
            If cnj > 0 Then
                isCNJ200 = (oStm.oDtb.DDj(cnj).EngineBit = EngineBit.ENG200)
                ' ROWmode 1 or 2 loads the full CNJ table into the jarr array that matches the
                ' engine. Other modes call JarrGet_AJ instead.
                If LP.ROWmode(LP.blk) = 1 Or LP.ROWmode(LP.blk) = 2 Then
                    If isCNJ200 Then
                        'carica tabella CNJ 
                        JOBjarrRetrieve(cnj, LP.jarr128)
                    Else
                        ' carica tabella CNJ 
                        JOBjarrRetrieve(cnj, LP.jarr064)
                    End If
                Else
                    JarrGet_AJ(cnj, 0)
                End If

            Else
                ' Both branches do the same thing: build the AN_ table from the first dimension,
                ' then force one J dimension and an offset of 1.
                If LP.mNRD = 1 Then
                    'qui devo settare JarrAJ ad OGNI colonna libera di ogni riga libera 
                    JarrSet_AN(oDDv.Dims.DDe(1), wDDv)
                    ' dim di emergenza 
                    LP.mNRJ = 1
                    ' JoffLim adds one to each buffer index k. It keeps its default of 0 only when
                    ' prot = 0 and cnj > 0.
                    JoffLim = 1
                Else
                    JarrSet_AN(oDDv.Dims.DDe(1), wDDv)
                    ' dim di emergenza 
                    LP.mNRJ = 1
                    JoffLim = 1
                End If
            End If

        Else
            LP.mNRJ = 1
            JoffLim = 1
        End If


        ' With SubStrada = 1 the JarrMod slots are resolved first and then the whole set goes to
        ' NBuffer_3. The other branch feeds NBuffer_1 record by record.
        If LP.SubStrada = 1 Then

            '* provvisorio per qdr di perfomances
            If Not (LP.ROWmode(LP.blk) = 1 Or LP.ROWmode(LP.blk) = 2) Then
                If cnj > 0 Then
                    If isCNJ200 Then
                        ' estrae costante di connotazione rispetto al filtro
                        For Ns = 0 To UBound(LP.JarrMod)
                            ' Sparini \ h_FLD_NR gives back Ns (for a nonzero h_FLD_NR), so the
                            ' test reads the same slot that is overwritten. Slots at -2 or below
                            ' keep their value, and all others take InstatJcnj's result.
                            LP.Sparini = Ns * LP.h_FLD_NR
                            If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) > -2 Then
                                LP.JarrMod(Ns) = InstatJcnj(LP.jarr128) ' sovrascrive JarrMod da tabella CNJ 
                            End If
                        Next
                    Else
                        ' estrae costante di connotazione rispetto al filtro
                        For Ns = 0 To UBound(LP.JarrMod)
                            LP.Sparini = Ns * LP.h_FLD_NR
                            If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) > -2 Then
                                LP.JarrMod(Ns) = InstatJcnj(LP.jarr064) ' sovrascrive JarrMod da tabella CNJ 
                            End If
                        Next
                    End If
                End If
            End If
            If isCNJ200 Then
                ' The isCNJ200 choice here also decides which table NBuffer_3 gets when cnj is 0:
                ' jarr064, because isCNJ200 is still False.
                NBuffer_3(LP.jarr128, wDDv, JoffLim, xDDvType, bDistinct)
            Else
                NBuffer_3(LP.jarr064, wDDv, JoffLim, xDDvType, bDistinct)
            End If
            'qui uscita

        Else


            ' Any exception stops the remaining records. It is counted in ElapsedCode slot 4
            ' and passed on to the caller.
            Try
                ' In ROWmode 1 or 2 the CNJ table was loaded up front, so JarrMod is used as it
                ' stands, with no lazy InstatJcnj step.
                If LP.ROWmode(LP.blk) = 1 Or LP.ROWmode(LP.blk) = 2 Then

                    ' a valle di bulkstore per ciascun blocco qui carico in modo sistematico TUTTE le tuple del DDv 
                    For ElIdx = 0 To oDDv.BAR5128.Count - 1
                        ' Each key pairs a position (First) with a Decimal value (Second). InstatH
                        ' must accept the value before the position is used.
                        Dim p As TypedPairFast(Of Integer, Decimal) = oDDv.BAR5128.tpKeys(ElIdx)
                        ' attento jcnj -1 non sempre corretto su ddv X 
                        If InstatH(p.Second) Then

                            ' Example: with h_FLD_NR = 3 and p.First = 5, Sparini is 15 and the
                            ' JarrMod slot is 15 \ 3 = 5. k is 14 when JoffLim is 0, or 15 when
                            ' JoffLim is 1.
                            LP.Sparini = p.First * LP.h_FLD_NR
                            ' Only slots marked -1 send their record. Any other value skips it.
                            If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = -1 Then
                                k = LP.Sparini - 1 + JoffLim
                                If isCNJ200 Then
                                    NBuffer_1(LP.jarr128, k, bDistinct, oDDv.BAR5128(p), Nothing)
                                Else
                                    NBuffer_1(LP.jarr064, k, bDistinct, oDDv.BAR5128(p), Nothing)
                                End If
                            End If
                        End If
                    Next

                Else
                    If isCNJ200 Then

                        ' scorre tutti gli elementi e quindi seleziona gli elementi pari 
                        For ElIdx = 0 To oDDv.BAR5128.Count - 1
                            Dim p As TypedPairFast(Of Integer, Decimal) = oDDv.BAR5128.tpKeys(ElIdx)
                            ' attento jcnj -1 non sempre corretto su ddv X 
                            If InstatH(p.Second) Then
                                LP.Sparini = p.First * LP.h_FLD_NR
                                ' Slots at -2 or below are skipped for good. Slots at 0 or above
                                ' are resolved through InstatJcnj the first time a record reaches
                                ' them, and later records see the stored result.
                                If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) > -2 Then
                                    ' estrae costante di connotazione rispetto al filtro 
                                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) >= 0 Then
                                        ' sovrascrive JarrMod da tabella CNJ 
                                        LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = InstatJcnj(LP.jarr128)
                                    End If
                                    ' Checked after the possible overwrite, so a slot that
                                    ' InstatJcnj has just set to -1 sends this same record.
                                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = -1 Then
                                        k = LP.Sparini - 1 + JoffLim
                                        NBuffer_1(LP.jarr128, k, bDistinct, oDDv.BAR5128(p), Nothing)
                                    End If
                                End If
                            End If
                        Next


                    Else

                        ' scorre tutti gli elementi e quindi seleziona gli elementi pari 
                        For ElIdx = 0 To oDDv.BAR5128.Count - 1
                            Dim p As TypedPairFast(Of Integer, Decimal) = oDDv.BAR5128.tpKeys(ElIdx)
                            ' attento jcnj -1 non sempre corretto su ddv X 
                            If InstatH(p.Second) Then
                                LP.Sparini = p.First * LP.h_FLD_NR
                                If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) > -2 Then
                                    ' estrae costante di connotazione rispetto al filtro 
                                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) >= 0 Then
                                        ' sovrascrive JarrMod da tabella CNJ 
                                        LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = InstatJcnj(LP.jarr064)
                                    End If
                                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = -1 Then
                                        k = LP.Sparini - 1 + JoffLim
                                        NBuffer_1(LP.jarr064, k, bDistinct, oDDv.BAR5128(p), Nothing)
                                    End If
                                End If
                            End If
                        Next

                    End If
                End If
            Catch ex As Exception
                COMMON_TYPES_NET.ElapsedCode(0, 4) += 1  '  4= JarrMod_ComputeRecs
                Throw
            End Try

' Reached directly from the GoTo when the DDv has no baseline records, so nothing is buffered in
' that case.
uscita:
            Exit Sub

        End If

    End Sub

    ''' <summary>
    ''' Same flow as NBuf_JOB_128, but it reads the Double-keyed BAR5064 set and sets only StradaH
    ''' (not StradaJ) on the SubStrada path.
    ''' </summary>
    Public Sub NBuf_JOB_064()

        Dim k As Integer
        Dim Ns As Integer
        Dim cnj As Short

        Dim JoffLim As Short
        Dim bDistinct As Boolean

        Dim xDDvType As Short

        xDDvType = oDDv.typ
        If LP.SubStrada = 1 Then
            LP.StradaH = 1
        End If

        ' attenzione - bDistinct va messo a FALSE nella uscita per fermarsi come definito se si usa NBuf_JOB!!!! 
        bDistinct = False

        ' carica dtbDDv 
        If oDDv.prot = 0 Then
            oDDv.BAR5Load(oStm, False)
            ' integrazione 3.2.2 che legge DTBDDV solo se è valorizzato 
            If oDDv.GetNrRec(0, VarianceModeEnum.BaseLine) = 0 Then GoTo uscita
        End If

        LP.mNRD = oDDv.Dims.nrd
        LP.DHpar = 0
        ' cnj selects the connected DDj. A value of 0 or below means there is no CNJ table, and
        ' the AN_ table is built instead.
        cnj = oDDv.CNJ

        LP.mNRJ = 0

        If cnj > 0 Then
            LP.mNRJ = oStm.oDtb.DDj(cnj).Dims.nrd
        End If

        LP.DHcnj = 0

        Dim isCNJ200 As Boolean = False

        ' controlla se necessario applicare filtro 
        If oDDv.prot = 0 Then
            If cnj > 0 Then
                isCNJ200 = (oStm.oDtb.DDj(cnj).EngineBit = EngineBit.ENG200)
                If LP.ROWmode(LP.blk) = 1 Or LP.ROWmode(LP.blk) = 2 Then
                    If isCNJ200 Then
                        'carica tabella CNJ 
                        JOBjarrRetrieve(cnj, LP.jarr128)
                    Else
                        ' carica tabella CNJ 
                        JOBjarrRetrieve(cnj, LP.jarr064)
                    End If
                Else
                    JarrGet_AJ(cnj, 0)
                End If

            Else
                If LP.mNRD = 1 Then
                    'qui devo settare JarrAJ ad OGNI colonna libera di ogni riga libera 
                    JarrSet_AN(oDDv.Dims.DDe(1), wDDv)
                    ' dim di emergenza 
                    LP.mNRJ = 1
                    JoffLim = 1
                Else
                    JarrSet_AN(oDDv.Dims.DDe(1), wDDv)
                    ' dim di emergenza 
                    LP.mNRJ = 1
                    JoffLim = 1
                End If
            End If

        Else
            LP.mNRJ = 1
            JoffLim = 1
        End If

        If LP.SubStrada = 1 Then
            ' 9.8 spostato qui SUBSTRADA
            '* provvisorio per qdr di perfomances
            If Not (LP.ROWmode(LP.blk) = 1 Or LP.ROWmode(LP.blk) = 2) Then
                If cnj > 0 Then
                    If isCNJ200 Then
                        ' estrae costante di connotazione rispetto al filtro
                        For Ns = 0 To UBound(LP.JarrMod)
                            ' As in the Decimal variant, the index Sparini \ h_FLD_NR is Ns
                            ' itself. So each slot above -2 is overwritten in place and the rest
                            ' are left as they are.
                            LP.Sparini = Ns * LP.h_FLD_NR
                            If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) > -2 Then
                                LP.JarrMod(Ns) = InstatJcnj(LP.jarr128) ' sovrascrive JarrMod da tabella CNJ 
                            End If
                        Next
                    Else
                        ' estrae costante di connotazione rispetto al filtro
                        For Ns = 0 To UBound(LP.JarrMod)
                            LP.Sparini = Ns * LP.h_FLD_NR
                            If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) > -2 Then
                                LP.JarrMod(Ns) = InstatJcnj(LP.jarr064) ' sovrascrive JarrMod da tabella CNJ 
                            End If
                        Next
                    End If
                End If
            End If
            If isCNJ200 Then
                NBuffer_3(LP.jarr128, wDDv, JoffLim, xDDvType, bDistinct)
            Else
                NBuffer_3(LP.jarr064, wDDv, JoffLim, xDDvType, bDistinct)
            End If
            'qui uscita

        Else

            Try
                If LP.ROWmode(LP.blk) = 1 Or LP.ROWmode(LP.blk) = 2 Then

                    ' a valle di bulkstore per ciascun blocco qui carico in modo sistematico TUTTE le tuple del DDv 
                    For ElIdx = 0 To oDDv.BAR5064.Count - 1
                        ' Keys pair a position (First) with a Double value (Second). On an ENG200
                        ' CNJ the records still go into jarr128.
                        Dim p As TypedPairFast(Of Integer, Double) = oDDv.BAR5064.tpKeys(ElIdx)

                        If InstatH(p.Second) Then
                            LP.Sparini = p.First * LP.h_FLD_NR
                            ' The same -1 rule applies here. Example: p.First = 2 with h_FLD_NR =
                            ' 4 gives Sparini 8, slot 2, and k = 7 + JoffLim.
                            If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = -1 Then
                                k = LP.Sparini - 1 + JoffLim
                                If isCNJ200 Then
                                    NBuffer_1(LP.jarr128, k, bDistinct, oDDv.BAR5064(p), Nothing)
                                Else
                                    NBuffer_1(LP.jarr064, k, bDistinct, oDDv.BAR5064(p), Nothing)
                                End If
                            End If
                        End If
                    Next

                Else
                    If isCNJ200 Then

                        ' scorre tutti gli elementi e quindi seleziona gli elementi pari 
                        For ElIdx = 0 To oDDv.BAR5064.Count - 1
                            Dim p As TypedPairFast(Of Integer, Double) = oDDv.BAR5064.tpKeys(ElIdx)
                            ' attento jcnj -1 non sempre corretto su ddv X 
                            If InstatH(p.Second) Then
                                LP.Sparini = p.First * LP.h_FLD_NR
                                ' Slots at 0 or above take the jarr128 InstatJcnj result the first
                                ' time they are reached. The -1 test that follows then decides
                                ' whether the record is buffered.
                                If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) > -2 Then
                                    ' estrae costante di connotazione rispetto al filtro 
                                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) >= 0 Then
                                        ' sovrascrive JarrMod da tabella CNJ 
                                        LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = InstatJcnj(LP.jarr128)
                                    End If
                                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = -1 Then
                                        k = LP.Sparini - 1 + JoffLim
                                        NBuffer_1(LP.jarr128, k, bDistinct, oDDv.BAR5064(p), Nothing)
                                    End If
                                End If
                            End If
                        Next

                    Else

                        ' scorre tutti gli elementi e quindi seleziona gli elementi pari 
                        For ElIdx = 0 To oDDv.BAR5064.Count - 1
                            Dim p As TypedPairFast(Of Integer, Double) = oDDv.BAR5064.tpKeys(ElIdx)
                            ' attento jcnj -1 non sempre corretto su ddv X 
                            If InstatH(p.Second) Then
                                LP.Sparini = p.First * LP.h_FLD_NR
                                If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) > -2 Then
                                    ' estrae costante di connotazione rispetto al filtro 
                                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) >= 0 Then
                                        ' sovrascrive JarrMod da tabella CNJ 
                                        LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = InstatJcnj(LP.jarr064)
                                    End If
                                    If LP.JarrMod(LP.Sparini \ LP.h_FLD_NR) = -1 Then
                                        k = LP.Sparini - 1 + JoffLim
                                        NBuffer_1(LP.jarr064, k, bDistinct, oDDv.BAR5064(p), Nothing)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                ' Slot 4 of ElapsedCode row 0 counts failures here. Throw with no argument
                ' rethrows the same exception to the caller.
                COMMON_TYPES_NET.ElapsedCode(0, 4) += 1  '  4= JarrMod_ComputeRecs
                Throw
            End Try

uscita:
            Exit Sub
        End If

    End Sub


    ''' <summary>
    ''' Chooses the Double-typed or the general storage of SL.ValuesN according to LayBlk.AsDbl. The
    ''' matching logic is the same in both.
    ''' </summary>
    Private Sub QdrDoCnj064(ByVal oStm As COMMON_TYPES_NET.oStmType)

        If Me.LayBlk.AsDbl = True Then
            QdrDoCnj064_DBL(oStm)
        Else
            QdrDoCnj064_ALL(oStm)
        End If

    End Sub
    ''' <summary>
    ''' For each flagged job row up to QdrDwnNr whose cell in column wBlk + 1 already has a value,
    ''' copies that value to every other flagged row with the same Double target key. Each row is
    ''' cleared once it is filled, so no row is written twice.
    ''' </summary>
    Private Sub QdrDoCnj064_ALL(ByVal oStm As COMMON_TYPES_NET.oStmType)

        Dim n As Integer
        Dim i As Integer
        Dim u As Integer
        Dim x As Double
        Dim y As Object

        With oStm.SessionDTB.oJob

            ' The outer loop stops at QdrDwnNr, but matches are searched over the whole JarrByte
            ' range up to u, including rows before and after n.
            u = UBound(LP.JarrByte)
            ' testata qdr solo su primo campo dell'AN_
            For n = 1 To LP.QdrDwnNr
                If LP.JarrByte(n) = 1 Then
                    ' A flagged row with an empty cell does not act as a source. It stays flagged,
                    ' so a later source with the same key can still fill it.
                    If Not SL.ValuesN.GetIsNothingALL(.JobVrow(n), wBlk + 1) Then
                        y = SL.ValuesN(.JobVrow(n), wBlk + 1)
                        ' JarrTgt064 is stored in chunks of K_JARR. Flat index n maps to chunk n \
                        ' K_JARR at offset n Mod K_JARR, so with K_JARR = 1000, n = 1234 is chunk
                        ' 1, offset 234.
                        x = LP.JarrTgt064(n \ K_JARR)(n Mod K_JARR)
                        ' The source is cleared before the inner scan so that it does not match
                        ' itself.
                        LP.JarrByte(n) = 0
                        For i = 1 To u
                            If LP.JarrByte(i) = 1 Then
                                ' Both sides are compared as Double, so only keys that are exactly
                                ' equal get the value.
                                If CDbl(LP.JarrTgt064(i \ K_JARR)(i Mod K_JARR)) = x Then
                                    SL.ValuesN(.JobVrow(i), wBlk + 1) = y
                                    LP.JarrByte(i) = 0
                                End If
                            End If
                        Next
                    End If
                End If
            Next

        End With

    End Sub
    ''' <summary>
    ''' Same propagation as QdrDoCnj064_ALL, but it reads and writes the typed DBL storage of
    ''' SL.ValuesN, so y is a Double and not an Object.
    ''' </summary>
    Private Sub QdrDoCnj064_DBL(ByVal oStm As COMMON_TYPES_NET.oStmType)

        Dim o As Long
        Dim n As Integer
        Dim i As Integer
        Dim u As Integer
        Dim x As Double
        Dim y As Double

        With oStm.SessionDTB.oJob

            u = UBound(LP.JarrByte)
            ' testata qdr solo su primo campo dell'AN_
            For n = 1 To LP.QdrDwnNr
                If LP.JarrByte(n) = 1 Then
                    If Not SL.ValuesN.GetIsNothingDBL(.JobVrow(n), wBlk + 1) Then
                        y = SL.ValuesN.DBL(.JobVrow(n), wBlk + 1)
                        x = LP.JarrTgt064(n \ K_JARR)(n Mod K_JARR)
                        LP.JarrByte(n) = 0
                        For i = 1 To u
                            If LP.JarrByte(i) = 1 Then
                                If CDbl(LP.JarrTgt064(i \ K_JARR)(i Mod K_JARR)) = x Then
                                    SL.ValuesN.DBL(.JobVrow(i), wBlk + 1) = y
                                    LP.JarrByte(i) = 0
                                End If
                            End If
                        Next
                    End If
                End If
            Next

        End With

    End Sub

    ''' <summary>
    ''' Decimal-key counterpart of QdrDoCnj064. It chooses the DBL or general path of SL.ValuesN
    ''' according to LayBlk.AsDbl.
    ''' </summary>
    Private Sub QdrDoCnj128(ByVal oStm As COMMON_TYPES_NET.oStmType)

        If Me.LayBlk.AsDbl = True Then
            QdrDoCnj128_DBL(oStm)
        Else
            QdrDoCnj128_ALL(oStm)
        End If

    End Sub
    ''' <summary>
    ''' Same propagation as QdrDoCnj064_ALL, keyed on the Decimal JarrTgt128. Keys are compared as
    ''' Decimal without conversion.
    ''' </summary>
    Private Sub QdrDoCnj128_ALL(ByVal oStm As COMMON_TYPES_NET.oStmType)

        Dim n As Integer
        Dim i As Integer
        Dim u As Integer
        Dim x As Decimal
        Dim y As Object

        With oStm.SessionDTB.oJob

            u = UBound(LP.JarrByte)
            ' testata qdr solo su primo campo dell'AN_
            For n = 1 To LP.QdrDwnNr
                If LP.JarrByte(n) = 1 Then
                    If Not SL.ValuesN.GetIsNothingALL(.JobVrow(n), wBlk + 1) Then
                        y = SL.ValuesN(.JobVrow(n), wBlk + 1)
                        x = LP.JarrTgt128(n \ K_JARR)(n Mod K_JARR)
                        LP.JarrByte(n) = 0
                        For i = 1 To u
                            If LP.JarrByte(i) = 1 Then
                                ' Equality on Decimal keys: the value is copied only where the
                                ' stored key is exactly x.
                                If LP.JarrTgt128(i \ K_JARR)(i Mod K_JARR) = x Then
                                    SL.ValuesN(.JobVrow(i), wBlk + 1) = y
                                    LP.JarrByte(i) = 0
                                End If
                            End If
                        Next
                    End If
                End If
            Next

        End With

    End Sub
    ''' <summary>
    ''' Decimal keys with Double cell storage: the key comparison uses Decimal, and the copied value
    ''' moves through the DBL accessor.
    ''' </summary>
    Private Sub QdrDoCnj128_DBL(ByVal oStm As COMMON_TYPES_NET.oStmType)

        Dim o As Long
        Dim n As Integer
        Dim i As Integer
        Dim u As Integer
        Dim x As Decimal
        Dim y As Double

        With oStm.SessionDTB.oJob

            u = UBound(LP.JarrByte)
            ' testata qdr solo su primo campo dell'AN_
            For n = 1 To LP.QdrDwnNr
                If LP.JarrByte(n) = 1 Then
                    If Not SL.ValuesN.GetIsNothingDBL(.JobVrow(n), wBlk + 1) Then
                        y = SL.ValuesN.DBL(.JobVrow(n), wBlk + 1)
                        x = LP.JarrTgt128(n \ K_JARR)(n Mod K_JARR)
                        LP.JarrByte(n) = 0
                        For i = 1 To u
                            If LP.JarrByte(i) = 1 Then
                                If LP.JarrTgt128(i \ K_JARR)(i Mod K_JARR) = x Then
                                    SL.ValuesN.DBL(.JobVrow(i), wBlk + 1) = y
                                    LP.JarrByte(i) = 0
                                End If
                            End If
                        Next
                    End If
                End If
            Next

        End With

    End Sub

    ''' <summary>
    ''' Rebuilds LP.JarrTgt128 and LP.JarrByte for the job's CNJ. Each flagged packed key is
    ''' replaced by the sum of the NEDj factors of its per-dimension positions.
    ''' </summary>
    Public Sub JarrDecodeToFactor128()
        Dim k As Integer
        Dim i As Integer
        Dim Fct As Decimal
        Dim Fct2 As Decimal
        Dim ProgVar As Decimal
        Dim NodeBias As Decimal
        Dim NrDim As Short
        Dim IdxMax As Integer

        With oStm.SessionDTB.oJob
            NrDim = oStm.oDtb.DDj(.JOBcnj).Dims.nrd
            ' IdxMax sets the last index processed and the final upper bound of JarrByte.
            IdxMax = oStm.oDtb.DDj(.JOBcnj).IdxMaxRounded()
            oStm.oDtb.DDj(.JOBcnj).JAR5128.CloneArray(LP.JarrTgt128)
            ' The flags are copied from JarrByteTmp and then resized to IdxMax. Entries past the
            ' old length start at 0 and are never decoded, and flags past IdxMax are dropped.
            ReDim LP.JarrByte(.JarrByteTmp.Length - 1)
            Array.Copy(.JarrByteTmp, LP.JarrByte, .JarrByteTmp.Length)
            ReDim Preserve LP.JarrByte(IdxMax)
            For k = 1 To IdxMax
                If LP.JarrByte(k) = 1 Then
                    Fct2 = 0
                    NodeBias = 0
                    Fct = LP.JarrTgt128(k \ K_JARR)(k Mod K_JARR)
                    ' Mixed-radix decode from the highest dimension down, with dmk(i) as the place
                    ' values. Example: NrDim = 2, dmk(2) = 10, dmk(1) = 1, Fct = 37. For i = 2,
                    ' ProgVar = Fix(3.7) + 1 = 4. For i = 1, the remainder is 37 - 3 * 10 = 7,
                    ' giving ProgVar = 8.
                    For i = NrDim To 1 Step -1
                        ' A NodeBias of 0 marks the first (highest) dimension, which uses Fct
                        ' directly. Each later dimension first takes the remainder modulo the
                        ' previous dimension's dmk.
                        If NodeBias = 0 Then
                            ProgVar = Fix(Fct / oStm.oDtb.DDj(.JOBcnj).Dims.dmk(i)) + 1
                            NodeBias = oStm.oDtb.DDj(.JOBcnj).Dims.dmk(i)
                        Else
                            ProgVar = Fix(Fct / NodeBias)
                            ProgVar = Fct - ProgVar * NodeBias
                            NodeBias = oStm.oDtb.DDj(.JOBcnj).Dims.dmk(i)
                            ProgVar = Fix(ProgVar / NodeBias) + 1
                        End If
                        ProgVar = Fix(ProgVar)
                        ' ProgVar is 1-based, so NEDjIni(i) + ProgVar picks that dimension's entry
                        ' in the NEDj table. Continuing the example: Fct2 = NEDj(NEDjIni(2) + 4) +
                        ' NEDj(NEDjIni(1) + 8).
                        Fct2 += BlkNEB.NEDj(oStm.oLay.NEDjIni(i) + ProgVar)
                    Next


                    ' The decoded factor sum overwrites the packed key in place, so unflagged
                    ' slots keep their original keys.
                    LP.JarrTgt128(k \ K_JARR)(k Mod K_JARR) = CDec(Fct2)
                End If
            Next
        End With
    End Sub

    Public Sub JarrDecodeToFactor064()
        Dim k As Integer
        Dim i As Integer
        Dim Fct As Double
        Dim Fct2 As Double
        Dim ProgVar As Double
        Dim NodeBias As Double
        Dim NrDim As Short
        Dim IdxMax As Integer

        With oStm.SessionDTB.oJob
            NrDim = oStm.oDtb.DDj(.JOBcnj).Dims.nrd
            IdxMax = oStm.oDtb.DDj(.JOBcnj).IdxMaxRounded()
            oStm.oDtb.DDj(.JOBcnj).JAR5064.CloneArray(LP.JarrTgt064)
            ReDim LP.JarrByte(.JarrByteTmp.Length - 1)
            Array.Copy(.JarrByteTmp, LP.JarrByte, .JarrByteTmp.Length)
            ReDim Preserve LP.JarrByte(IdxMax)
            For k = 1 To IdxMax
                If LP.JarrByte(k) = 1 Then
                    Fct2 = 0.0R
                    NodeBias = 0.0R
                    Fct = LP.JarrTgt064(k \ K_JARR)(k Mod K_JARR)
                    For i = NrDim To 1 Step -1
                        If NodeBias = 0.0R Then
                            ' Fix truncates toward zero, so for nonnegative keys it gives the
                            ' integer quotient. The + 1 makes the position 1-based.
                            ProgVar = Fix(Fct / Convert.ToDouble(oStm.oDtb.DDj(.JOBcnj).Dims.dmk(i))) + 1
                            NodeBias = Convert.ToDouble(oStm.oDtb.DDj(.JOBcnj).Dims.dmk(i))
                        Else
                            ProgVar = Fix(Fct / NodeBias)
                            ProgVar = Fct - ProgVar * NodeBias
                            NodeBias = Convert.ToDouble(oStm.oDtb.DDj(.JOBcnj).Dims.dmk(i))
                            ProgVar = Fix(ProgVar / NodeBias) + 1
                        End If
                        ProgVar = Fix(ProgVar)
                        Fct2 += Convert.ToDouble(BlkNEB.NEDj(oStm.oLay.NEDjIni(i) + ProgVar))
                    Next


                    ' Double factor sums replace the packed keys in place. Only slots with
                    ' JarrByte = 1 change.
                    LP.JarrTgt064(k \ K_JARR)(k Mod K_JARR) = Fct2
                End If
            Next
        End With
    End Sub


    ''' <summary>
    ''' Walks every combination of positions on all axes except the last, acting as a counter across
    ''' those axes. For each combination it reads the cells along the last axis and adds a DataTable
    ''' row if any cell is non-empty. It always returns True.
    ''' </summary>
    Public Function DrlChkMDXcube(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef dt As System.Data.DataTable, ByVal HereCELL As Microsoft.AnalysisServices.AdomdClient.CellSet, ByVal mNRD As Short) As Boolean

        'qui si implementa una modulistica che parallelizza l''ANC_.....
        'variabili locali per la gestione inline della matrice  HereCELL
        Dim Ns As Short
        Dim Nd As Short
        Dim nd2 As Short
        Dim NrDalias As Short

        Dim OrMultiSel() As Integer
        Dim SubPointer() As Short
        Dim pMax() As SKE_Main.pMaxType
        Dim k4 As Short
        Dim EndData As Boolean
        Dim FlagRow As Boolean
        Dim FlagNull As Boolean
        Dim result0 As String
        Dim k3 As Short
        'dichiarazione costanti e var comuni in area dichiarativa 
        NrDalias = HereCELL.Axes.Count - 1
        ReDim SubPointer(NrDalias)
        ReDim pMax(NrDalias)
        ReDim OrMultiSel(NrDalias)
        ' parole has indexes 0 to 32 and is filled from index 1, so mNRD must be at most 32.
        Dim parole(32) As String
        Dim OrMultiSelSml(32) As Integer
        Dim k100 As Short
        For Ns = 0 To NrDalias
            OrMultiSelSml(Ns + 1) = -1
            pMax(Ns) = New SKE_Main.pMaxType
            ' pMax holds the last valid position of each axis, and p is that axis's current
            ' position.
            pMax(Ns).pMax = HereCELL.Axes(Ns).Positions.Count - 1
        Next
        Nd = NrDalias - 1
        ' Starting the innermost row counter at -1 makes the first increment land on position 0.
        pMax(Nd).p = -1

        EndData = False
        Do While EndData = False
            FlagRow = False
            Ns = NrDalias - 1
            Do While FlagRow = False
                ' Advances the innermost counter. When it passes its pMax it resets to 0 and
                ' carries into the previous axis. Example: two row axes with maxima 1 and 2 go
                ' from (0, 2) to (1, 0). An overflow on axis 0 ends the walk.
                pMax(Ns).p += 1
                If pMax(Ns).p <= pMax(Ns).pMax Then
                    FlagRow = True
                Else
                    pMax(Ns).p = 0
                    OrMultiSelSml(Ns + 1) = -1
                    If Ns = 0 Then
                        EndData = True
                        Exit Do
                    Else
                        Ns -= 1
                        OrMultiSelSml(Ns + 1) = -1
                    End If
                End If
            Loop

            If EndData = True Then Exit Do
            FlagNull = True
            For Ns = 0 To NrDalias - 1
                nd2 = Ns + 1
                OrMultiSel(Ns) = pMax(Ns).p
                ' Each row axis contributes the trimmed unique name of the first member at its
                ' current position, stored in parole(1) to parole(NrDalias).
                parole(nd2) = Trim(HereCELL.Axes(Ns).Positions(pMax(Ns).p).Members(0).UniqueName)
            Next
            FlagNull = False
            ' The last-axis position restarts at -1 for every combination. Cells are read at
            ' positions 0 to mNRD - NrDalias - 1.
            pMax(NrDalias).p = -1
            'gestione della colonna finale
            For k4 = NrDalias To mNRD - 1
                pMax(NrDalias).p += 1
                OrMultiSel(NrDalias) = pMax(NrDalias).p
                ' A missing cell value becomes an empty string. Only a value that is non-empty as
                ' text marks the row to be kept.
                If IsNothing(HereCELL(OrMultiSel).Value) Then
                    result0 = String.Empty
                Else
                    result0 = HereCELL(OrMultiSel).Value.ToString
                    If Not String.IsNullOrEmpty(result0) Then
                        FlagNull = True
                    End If
                End If
                parole(k4 + 1) = result0
            Next
            ' Rows whose cells are all empty are dropped, so the table holds only combinations
            ' that have data.
            If FlagNull = True Then
                Dim newrow As DataRow
                newrow = dt.NewRow
                ' The row is added to the table before its fields are filled. Column k3 - 1 takes
                ' parole(k3), so the member names come first, followed by the cell values.
                dt.Rows.Add(newrow)
                For k3 = 1 To mNRD
                    newrow(k3 - 1) = parole(k3)
                Next
            End If
            k100 += 1
            ' k100 caps the walk at 301 combinations, whether or not the axes have been exhausted.
            If k100 > 300 Then Exit Do
        Loop
        DrlChkMDXcube = True

    End Function

End Class
End Module
