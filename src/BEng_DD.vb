' Loads the in-memory data dictionary of an open database and derives its structures: entity
' descriptors DDe with their runtime entities ENT, relationships DDr, conjoint structures DDj, and
' cube versions DDv grouped by idx in HDDv. DD_Open loads entities, relationship lists, conjoint
' structures and cubes on worker threads and joins them before using their results. After an
' out-of-memory failure it retries the whole load with InMemory off. DD_Reset runs DD_Close,
' BEng_DB reloading and DD_Open under SLK_DataDictionary. DDramV1 to DDramV6ten derive each cube's
' dimension order, multipliers, sizes and biggest version. EntTbl, which maps an entity idx back
' to its DDe position, must exist before any lookup by idx.
Imports System.IO
Imports System.Threading
Imports System.Xml.Serialization
Imports BoardSharedStructures
Imports TYPES_DB
Imports BoardUtilities

' BEng_DD: DataDictionary Level of functions

Module BEng_DD


    ''' <summary>
    ''' Rebuilds EntTbl as a reverse map from entity idx to DDe position, sized by the largest idx
    ''' found. Example: DDe(1).idx = 1, DDe(2).idx = 11 and DDe(3).idx = 5 give EntTbl(0..11) with
    ''' EntTbl(1) = 1, EntTbl(11) = 2, EntTbl(5) = 3 and every other slot 0. If two DDe share an
    ''' idx, the later position wins. DDramV1 calls this when EntTbl is Nothing, and every later
    ''' lookup through EntTbl depends on it.
    ''' </summary>
    Public Sub EntTblSet(ByVal oStm As oStmType)
        ' si rifa' solo per l'ultimo
        Dim iDDe As Int16
        Dim Dmx, Dmn As Int16

        oStm.oDtb.EntTbl = Nothing
        Dmx = 0                                                 ' non uso 1 perche' verra' usato come assoluto dal bar
        Dmn = 0
        ' The first pass only finds the bounds. Dmx starts at 0, so the array has at least slot 0
        ' even when there is no DDe.
        For iDDe = 1 To oStm.oDtb.DDeNr
            If oStm.oDtb.DDe(iDDe).idx < Dmn Then
                Dmn = oStm.oDtb.DDe(iDDe).idx
            End If
            If oStm.oDtb.DDe(iDDe).idx > Dmx Then
                Dmx = oStm.oDtb.DDe(iDDe).idx
            End If
        Next
        ReDim oStm.oDtb.EntTbl(Dmx)
        ' The second pass fills the map. Slots for idx values that no DDe uses stay 0.
        For iDDe = 1 To oStm.oDtb.DDeNr
            oStm.oDtb.EntTbl(oStm.oDtb.DDe(iDDe).idx) = iDDe
        Next

    End Sub

    ''' <summary>
    ''' Redirects a replica entity to its original. Both ByRef arguments are rewritten only when the
    ''' database has replication and the DDe at EntTbl(EntitIdx) has idxOriginal &gt; 0: EntitIdx
    ''' becomes the original's idx and iDDe becomes its DDe position. Otherwise both keep the
    ''' caller's values, so iDDe stays 0 if the default was used. Example: EntitIdx 40 maps to
    ''' position 12, whose idxOriginal is 25, so EntitIdx becomes 25 and iDDe becomes EntTbl(25).
    ''' </summary>
    Public Sub EntityOriginalSet(ByVal oDtb As oDtbType, ByRef EntitIdx As Integer, Optional ByRef iDDe As Int16 = 0)
        If oDtb.HasReplication Then
            Dim iREPLICA = oDtb.EntTbl(EntitIdx)
            If oDtb.DDe(iREPLICA).idxOriginal > 0 Then
                EntitIdx = oDtb.DDe(iREPLICA).idxOriginal
                iDDe = oDtb.EntTbl(EntitIdx)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds an in-RAM virtual cube (version 1, iDDv 0). Its value type comes from oDDvBig. Its
    ''' whole shape comes from oDDvTgt: dimension count, Dims clone, conjoint index, tensor mode,
    ''' field layout, engine bit and time settings. Nothing is added to oDtb.DDv, so the result
    ''' exists only for the caller.
    ''' </summary>
    Public Function GetVirtualCube(ByVal oStm As oStmType, ByVal oDDvBig As DDvType, ByVal oDDvTgt As DDvType) As DDvType

        Dim oDDv As New DDvType

        oDDv.IsVirtual = True
        oDDv.ver = 1
        oDDv.iDDv = 0
        oDDv.typ = oDDvBig.typ
        oDDv.InRAM = True
        oDDv.InRAMok = True

        ' Initialize sizes Dims for the target's dimension count; the clone of the target's Dims
        ' replaces them a few lines below.
        oDDv.Initialize(oStm.oDtb, False, oDDvTgt.Dims.nrd)
        oDDv.tenMode = oDDvTgt.tenMode
        oDDv.EngineBit = oDDvTgt.EngineBit
        oDDv.h_FLD_NR = oDDvTgt.h_FLD_NR
        oDDv.h_FLD_UB = oDDvTgt.h_FLD_UB
        oDDv.h_FLD_NR_bytes = oDDvTgt.h_FLD_NR_bytes
        oDDv.h_FLD_UB_bytes = oDDvTgt.h_FLD_UB_bytes
        oDDv.Dims = Cloner.Clone(oDDvTgt.Dims)

        oDDv.CNJ = oDDvTgt.CNJ
        ' BAR5 storage is initialized after CNJ and tenMode are set, so it sees the copied values.
        ' For a tensor cube, the conjoint DDj is then taken from the target's BAR5TEN.
        oDDv.InitializeBAR5(oStm, False, False, False, False, -1, False)
        If oDDv.tenMode <> TensorTypeEnum.Unspecified Then
            oDDv.BAR5TEN.tenDDj = oDDvTgt.BAR5TEN.tenDDj
        End If


        ' The field layout and engine bit are assigned again after InitializeBAR5. Whatever that
        ' call sets, the virtual cube ends with the target's values; periods per year, productive
        ' period and time follow in the same way.
        oDDv.h_FLD_NR = oDDvTgt.h_FLD_NR
        oDDv.h_FLD_UB = oDDvTgt.h_FLD_UB
        oDDv.h_FLD_NR_bytes = oDDvTgt.h_FLD_NR_bytes
        oDDv.h_FLD_UB_bytes = oDDvTgt.h_FLD_UB_bytes
        oDDv.EngineBit = oDDvTgt.EngineBit
        oDDv.nrPyear = oDDvTgt.nrPyear
        oDDv.pperiod = oDDvTgt.pperiod
        oDDv.time = oDDvTgt.time

        Return oDDv

    End Function

    ''' <summary>
    ''' Builds an in-RAM virtual cube over a list of DDe positions with value type typ. The list is
    ''' sorted, and a first position of 10 or less is taken as the time dimension. dms is filled
    ''' with entity idx values, time is rotated to the last slot, and the other dimensions are
    ''' ranked by size into dmh. Sign-marked dimensions are flagged as conjoint (isj). Multipliers,
    ''' periods, DDe positions and an EngineBit from the estimated cell count follow. DDramV1 uses
    ''' the same ranking for stored cubes.
    ''' </summary>
    Public Function GetVirtualCube(ByVal oStm As oStmType, ByVal DDeLst As List(Of Int16), ByVal typ As Int16) As DDvType
        Dim oDDv As DDvType = New DDvType
        Dim c, iDDe, iDDv, ElePass, MaxIdxOfAllNotPrimeDDe, i, FinalTime As Int16
        Dim MaxVal, MarkerMax, SaveMarker As Int32
        Dim PrimeMirror(), NotPrimeMirror(), Prime() As Int32
        Dim PrimeArrDim As Int16 = 32

        ReDim PrimeMirror(PrimeArrDim), NotPrimeMirror(PrimeArrDim), Prime(PrimeArrDim)

        oDDv.oDtb = oStm.oDtb
        oDDv.ver = 1
        oDDv.iDDv = 0
        oDDv.InRAM = True
        oDDv.InRAMok = True
        oDDv.typ = typ

        ' Byte size per value type: 1 gives 4; 2, 4 and 7 give 8; 3 gives 2; 8 and 10 give 1; 5
        ' and 6 give -1. Any other code leaves typSize unchanged.
        Select Case typ
            Case 1
                oDDv.typSize = 4
            Case 2
                oDDv.typSize = 8
            Case 3
                oDDv.typSize = 2
            Case 4
                oDDv.typSize = 8
            Case 5, 6
                oDDv.typSize = -1
            Case 7
                oDDv.typSize = 8
            Case 8
                oDDv.typSize = 1
            Case 10
                oDDv.typSize = 1
        End Select

        oDDv.InitializeBAR5(oStm, False, False, False, False, -1, False)

        ' The list is sorted in place, so the caller's list is reordered too, and an empty list
        ' fails at DDeLst(0). After sorting, the smallest position decides the time dimension.
        ' Example: {15, 3, 12} becomes {3, 12, 15} and SaveMarker is 3; because 3 is 10 or less,
        ' the cube's time is DDe 3.
        DDeLst.Sort()
        SaveMarker = DDeLst(0)
        oDDv.Initialize(oStm.oDtb, False, DDeLst.Count)
        oDDv.Dims.nrd = DDeLst.Count

        ' la prima DDe, se di tempo, e' il time
        If SaveMarker <= 10 Then
            oDDv.time = DDeLst(0)
        Else
            oDDv.time = 0
        End If

        ' Time DDe 7 uses the database's DAY field layout; every other cube, with or without time,
        ' uses the standard layout.
        If oDDv.time = 7 Then
            oDDv.h_FLD_NR = oStm.oDtb.h_FLD_NR_DAY
            oDDv.h_FLD_UB = oStm.oDtb.h_FLD_UB_DAY
            oDDv.h_FLD_NR_bytes = oStm.oDtb.h_FLD_NR_bytes_DAY
            oDDv.h_FLD_UB_bytes = oStm.oDtb.h_FLD_UB_bytes_DAY
        Else
            oDDv.h_FLD_NR = oStm.oDtb.h_FLD_NR
            oDDv.h_FLD_UB = oStm.oDtb.h_FLD_UB
            oDDv.h_FLD_NR_bytes = oStm.oDtb.h_FLD_NR_bytes
            oDDv.h_FLD_UB_bytes = oStm.oDtb.h_FLD_UB_bytes
        End If

        ' dms is 1-based and holds entity idx values in the order of the sorted positions.
        For iDDv = 1 To oDDv.Dims.nrd
            oDDv.Dims.dms(iDDv) = oStm.oDtb.DDe(DDeLst(iDDv - 1)).idx
        Next

        ' Without time, dmh is a straight copy of dms across all 32 slots. With time, dms is
        ' shifted left one slot so the other dimensions occupy 1..nrd-1, slot 32 is zeroed and the
        ' time marker goes to slot nrd. Example: positions {3, 12, 15} with idx {3, 40, 30} give
        ' dms {3, 40, 30} and dmh {40, 30, 3}. The marker stored is the DDe position SaveMarker.
        If oDDv.time = 0 Then
            For iDDv = 1 To PrimeArrDim
                oDDv.Dims.dmh(iDDv) = oDDv.Dims.dms(iDDv)
            Next
        Else
            oDDv.Dims.dmh(PrimeArrDim) = 0                                       '  Fine lista Prime
            For iDDv = 1 To PrimeArrDim - 1
                oDDv.Dims.dmh(iDDv) = oDDv.Dims.dms(iDDv + 1)
            Next
            oDDv.Dims.dmh(oDDv.Dims.nrd) = SaveMarker
        End If

        ' FinalTime is the number of leading dmh slots that take part in ranking. The time slot is
        ' left out, so it stays last.
        If oDDv.time = 0 Then
            FinalTime = oDDv.Dims.nrd
        Else
            FinalTime = oDDv.Dims.nrd - 1
        End If

        ' Each ranked slot gets a weight: the DDe's dmx, or its xMax when dmx is 0. NotPrimeMirror
        ' keeps the idx for tie-breaking. MaxIdxOfAllNotPrimeDDe keeps the largest idx seen, which
        ' bounds the tie-break scan. dmh is compared by absolute value, so a sign-marked entry
        ' still finds its DDe. A slot whose idx matches no DDe keeps weight 0. A slot matching
        ' MarkerMax gets weight 2000000000, which is picked before any smaller weight.
        MaxIdxOfAllNotPrimeDDe = 0
        For iDDv = 1 To FinalTime
            PrimeMirror(iDDv) = 0
            For iDDe = 1 To oStm.oDtb.DDeNr
                If oStm.oDtb.DDe(iDDe).idx = Math.Abs(oDDv.Dims.dmh(iDDv)) Then
                    PrimeMirror(iDDv) = oStm.oDtb.DDe(iDDe).dmx
                    If PrimeMirror(iDDv) = 0 Then
                        PrimeMirror(iDDv) = oStm.oDtb.DDe(iDDe).xMax
                    End If
                    NotPrimeMirror(iDDv) = oStm.oDtb.DDe(iDDe).idx
                    If oStm.oDtb.DDe(iDDe).idx > MaxIdxOfAllNotPrimeDDe Then
                        MaxIdxOfAllNotPrimeDDe = oStm.oDtb.DDe(iDDe).idx
                    End If
                    If MarkerMax > 0 Then
                        If oStm.oDtb.DDe(iDDe).idx = MarkerMax Then ' rubber
                            PrimeMirror(iDDv) = 2000000000
                        End If
                    End If
                    Exit For
                End If
            Next
        Next

        ' srotolo nelle primes degradando di rango da sinistra verso destra
        ElePass = 0
        ' Selection sort by weight, largest first, into Prime. Each round finds the largest
        ' remaining weight, takes one slot holding it and zeroes that weight. Databases first
        ' created at version 201 or earlier take the leftmost slot among ties; newer ones take the
        ' tied slot with the smallest idx. Example: idx 40 weight 100, idx 30 weight 500, idx 25
        ' weight 100. The newer order is 30, 25, 40 and the older order is 30, 40, 25.
        Do Until ElePass = FinalTime
            MaxVal = 0
            For iDDv = 1 To FinalTime
                If PrimeMirror(iDDv) > MaxVal Then
                    MaxVal = PrimeMirror(iDDv)
                End If
            Next
            If oStm.oDtb.BeXmlHDR.DtbFirstVer <= 201 Then
                For iDDv = 1 To FinalTime
                    If PrimeMirror(iDDv) = MaxVal Then
                        ElePass += 1
                        Prime(ElePass) = oDDv.Dims.dmh(iDDv)
                        PrimeMirror(iDDv) = 0      'per non levarmelo piu il massimo se ce ne sono vari uguali
                        Exit For
                    End If
                Next
            Else
                For c = 1 To MaxIdxOfAllNotPrimeDDe
                    For iDDv = 1 To FinalTime
                        If PrimeMirror(iDDv) = MaxVal AndAlso
                                NotPrimeMirror(iDDv) = c Then
                            ElePass += 1
                            Prime(ElePass) = oDDv.Dims.dmh(iDDv)
                            PrimeMirror(iDDv) = 0      'per non levarmelo piu il massimo se ce ne sono vari uguali
                            Exit For
                        End If
                    Next
                    If ElePass = FinalTime Then Exit For
                Next
            End If
        Loop

        ' cosi sono ordinate, le DDe prime e poi le non prime
        ElePass = 0
        ' Negative (conjoint-marked) entries go first, then positive ones, each group keeping its
        ' rank order; zero entries are dropped. Example: Prime {30, -12, 40} becomes dmh {-12, 30,
        ' 40}.
        For iDDv = 1 To FinalTime
            If Prime(iDDv) < 0 Then
                ElePass += 1
                oDDv.Dims.dmh(ElePass) = Prime(iDDv)
            End If
        Next
        For iDDv = 1 To FinalTime
            If Prime(iDDv) > 0 Then
                ElePass += 1
                oDDv.Dims.dmh(ElePass) = Prime(iDDv)
            End If
        Next

        ' The sign becomes the isj flag and dmh keeps only the absolute idx. From here on,
        ' conjoint dimensions are the leading slots flagged isj.
        For iDDv = 1 To FinalTime
            If oDDv.Dims.dmh(iDDv) < 0 Then
                oDDv.Dims.isj(iDDv) = True
                oDDv.Dims.dmh(iDDv) = Math.Abs(oDDv.Dims.dmh(iDDv))
            End If
        Next

        ' The conjoint dimension count is fixed at 1 here, whereas DDramV2 counts the isj flags of
        ' stored cubes.
        oDDv.Dims.nrj = 1

        ' dmk starts as each slot's dimension size (dmx of the DDe with that idx), or 1 for empty
        ' slots, over at least 32 slots. The multiplier passes below read these raw sizes.
        For iDDe = 1 To Math.Max(32S, oDDv.Dims.nrd)
            oDDv.Dims.dmk(iDDe) = 1
            If oDDv.Dims.dmh(iDDe) > 0 Then
                For i = 1 To oStm.oDtb.DDeNr
                    If oStm.oDtb.DDe(i).idx = oDDv.Dims.dmh(iDDe) Then
                        oDDv.Dims.dmk(iDDe) = oStm.oDtb.DDe(i).dmx
                    End If
                Next
            End If
        Next

        ' Multipliers are derived only for non-rubber cubes that have time or no positive prot.
        ' Without a conjoint (CNJ 0) the old layout applies: dmk(1) = 1, and dmk(n) is the product
        ' of the sizes in slots 2..n-1. The loop runs downward, so each product still reads raw
        ' sizes. Example: sizes {7, 10, 20, 12} give dmk {1, 1, 10, 200}. An overflow zeroes
        ' dmk(2..nrd).
        If Not oDDv.IsRubberCube Then
            If oDDv.prot <= 0 OrElse oDDv.time <> 0 Then
                If oDDv.CNJ = 0 Then '  vecchio tipo
                    oDDv.Dims.dmk(1) = 1
                    Try
                        For iDDe = oDDv.Dims.nrd To 2 Step -1
                            oDDv.Dims.dmk(iDDe) = 1
                            If iDDe > 1 Then
                                For i = 2 To iDDe - 1
                                    oDDv.Dims.dmk(iDDe) *= oDDv.Dims.dmk(i)
                                Next
                            End If
                        Next
                    Catch ex As Exception
                        For iDDe = oDDv.Dims.nrd To 2 Step -1
                            oDDv.Dims.dmk(iDDe) = 0
                        Next
                    End Try
                Else
                    ' With a conjoint, key slots and pkey (isj) slots are multiplied separately:
                    ' each slot takes the product of the raw sizes of earlier slots of its own
                    ' kind. Example: isj {T, T, F, F} with sizes {5, 6, 10, 20} give dmk {1, 5, 1,
                    ' 10}.
                    For iDDe = oDDv.Dims.nrd To 1 Step -1
                        If Not oDDv.Dims.isj(iDDe) Then ' key
                            oDDv.Dims.dmk(iDDe) = 1
                            If iDDe > 1 Then
                                For i = 1 To iDDe - 1
                                    If Not oDDv.Dims.isj(i) Then
                                        oDDv.Dims.dmk(iDDe) *= oDDv.Dims.dmk(i)
                                    End If
                                Next
                            End If
                        Else ' pkey
                            oDDv.Dims.dmk(iDDe) = 1
                            If iDDe > 1 Then
                                For i = 1 To iDDe - 1
                                    If oDDv.Dims.isj(i) Then
                                        oDDv.Dims.dmk(iDDe) *= oDDv.Dims.dmk(i)
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
            End If
        End If

        ' For a cube with time, periods per year come from the time DDe, and the productive period
        ' is the multiplier of the last slot, where time was placed. If that read fails, the
        ' period is 0.
        If oDDv.time > 0 Then
            MaxVal = oStm.oDtb.DDe(oDDv.time).nrPyear
            oDDv.nrPyear = MaxVal
            Try
                oDDv.pperiod = oDDv.Dims.dmk(oDDv.Dims.nrd)    ' periodo produttivo della cube.
            Catch ex As Exception
                oDDv.pperiod = 0
            End Try
        End If

        ' Maps each dmh idx back to its DDe position through EntTbl, which must already be built.
        For i = 1 To oStm.oDtb.DDvNr
            For iDDv = 1 To oDDv.Dims.nrd
                oDDv.Dims.DDe(iDDv) = oStm.oDtb.EntTbl(oDDv.Dims.dmh(iDDv))
            Next
        Next

        ' EngineBit is chosen from an estimated cell count held in a Decimal. The count starts
        ' from the last slot: its period count from BeDD_LoadPeriodsDmx when its DDe position is
        ' 10 or less, otherwise its dmx. It is then multiplied by the dmx of the non-conjoint
        ' slots 2..nrd-1. Above the larger threshold the bit is 3, above 1000000000000000 it is 2,
        ' otherwise 1. Example: 12 periods × 1000 × 5000 = 60000000 gives 1. A Decimal overflow or
        ' a failed lookup lands in the catch and gives 6.
        Try
            Dim CubeSize As Decimal = 1
            Dim LastDDe As Integer
            If oDDv.Dims.isj(oDDv.Dims.nrd) Then
                oDDv.EngineBit = CType(4, EngineBit)
            Else
                LastDDe = oDDv.Dims.DDe(oDDv.Dims.nrd)
                If LastDDe <= 10 Then
                    CubeSize = BEng_DB.BeDD_LoadPeriodsDmx(CShort(LastDDe))
                Else
                    CubeSize = oStm.oDtb.DDe(LastDDe).dmx
                End If
            End If
            For iDDe = 2 To oDDv.Dims.nrd - 1
                If Not oDDv.Dims.isj(iDDe) Then
                    CubeSize *= oStm.oDtb.DDe(oDDv.Dims.DDe(iDDe)).dmx
                End If
            Next
            If CubeSize > 79000000000000000000000000000D Then
                oDDv.EngineBit = CType(3, EngineBit)
            ElseIf CubeSize > 1000000000000000D Then
                oDDv.EngineBit = CType(2, EngineBit)
            Else
                oDDv.EngineBit = CType(1, EngineBit)
            End If
        Catch ex As Exception
            oDDv.EngineBit = CType(6, EngineBit)
        End Try

        Return oDDv

    End Function

    ''' <summary>
    ''' Sets the global WinLanguage from the trimmed label (est) of the first DDe, matched against
    ''' the word for month in several languages. Any other label, including an empty one, falls back
    ''' to GBR.
    ''' </summary>
    Public Sub GetWinLanguage(ByVal oStm As oStmType)

        Select Case Trim(oStm.oDtb.DDe(1).est)
            Case "Month"
                WinLanguage = LanguageEnum.GBR ' gb
            Case "Mois"
                WinLanguage = LanguageEnum.FRA '  franch
            Case "Monat"
                WinLanguage = LanguageEnum.DEU '  deutsch
            Case "Mese"
                WinLanguage = LanguageEnum.ITA '  italian
            Case "Mês"
                WinLanguage = LanguageEnum.BRA '  brazil
            Case "Mes"
                WinLanguage = LanguageEnum.ESP  '  spanish
            Case "Månad"
                WinLanguage = LanguageEnum.SWE '  swedesh
            Case Else
                WinLanguage = LanguageEnum.GBR '  english
        End Select

    End Sub

    ''' <summary>
    ''' Recomputes and persists the bounds of dirty entities: the single position wDDe when it is
    ''' above 0, otherwise all of them. Read-only databases are left alone. For each dirty entity,
    ''' the entity resets its min and max indexes, Dirty is cleared, xMin and xMax are copied from
    ''' it, and the DDe record is saved through BeMaintain_DDe with "edit". On Error Resume Next
    ''' makes a failing statement fall through to the next one instead of stopping the loop.
    ''' </summary>
    Public Sub ResetDDeDirty(ByVal oStm As oStmType, ByRef wDDe As Int16)

        ' Mi serve per il SaveFilter

        On Error Resume Next

        If oStm.oDtb.secDTBro Then
            Exit Sub
        End If

        Dim DDeINI, DDeLIM, iDDe As Int16

        If wDDe > 0 Then
            DDeINI = wDDe
            DDeLIM = wDDe
        Else
            DDeINI = 1
            DDeLIM = oStm.oDtb.DDeNr
        End If

        For iDDe = DDeINI To DDeLIM

            If oStm.oDtb.DDe(iDDe).Dirty Then

                Dim oEnt As clsENT = oStm.oDtb.ENT(iDDe)

                oEnt.ResetIdxMinMax(True, True)

                oStm.oDtb.DDe(iDDe).Dirty = False                                   ' Fondamentale devo resettare il dirty se entity e' pulita (colpo di coda su performance non trascurabile)
                oStm.oDtb.DDe(iDDe).xMin = oStm.oDtb.ENT(iDDe).IdxMin
                oStm.oDtb.DDe(iDDe).xMax = oStm.oDtb.ENT(iDDe).IdxMax
                BEng_DB.BeMaintain_DDe(oStm, "edit", iDDe, 0)

            End If

        Next

    End Sub

    ''' <summary>
    ''' Scans the DDe from position 11 upward and leaves at the first one whose highest used index
    ''' xMax is above its declared dmx. Nothing outside the method is changed.
    ''' </summary>
    Public Sub DD_ChkOver(ByVal oStm As oStmType)

        On Error Resume Next
        Dim iDDe As Int16
        Dim HereDDename As String

        For iDDe = 11 To oStm.oDtb.DDeNr
            If oStm.oDtb.DDe(iDDe).xMax > oStm.oDtb.DDe(iDDe).dmx Then
                HereDDename = Trim(oStm.oDtb.DDe(iDDe).est)
                Exit Sub
            End If
        Next

    End Sub

    ''' <summary>
    ''' Asks every entity from position 11 upward to recompute its code and description widths. Only
    ''' if at least one reports a change is the version bumped and the DDe XML serialized, once for
    ''' the whole pass. An exception stops both the remaining entities and the save.
    ''' </summary>
    Public Sub DD_ResetCodeDescWidth(ByVal oDtb As oDtbType)
        Try
            Dim Modified = False
            For iDDe As Int16 = 11 To oDtb.DDeNr
                If oDtb.ENT(iDDe).ResetCodeDescWidth(oDtb, False) Then
                    Modified = True
                End If
            Next
            If Modified Then
                oDtb.DtbVerSet(0, True)
                oDtb.BeXmlDDeSerialize()
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Saves the booked changes of one entity and then bumps the database version. The entity is
    ''' addressed by its idx and mapped to its DDe position through EntTbl. The data dictionary lock
    ''' serializes this with DD_Reset and DD_ResetE2.
    ''' </summary>
    Public Sub DD_ResetE1(ByVal oStm As oStmType, ByVal EntityIdx As Integer, ByVal ResetOrderBy As Boolean)


        SyncLock oStm.oDtb.SLK_DataDictionary

            Dim iDDe As Int16 = oStm.oDtb.EntTbl(EntityIdx)

            ' ----------- ritornava anche il campo dirty
            oStm.oDtb.ENT(iDDe).ENT5saveBook(oStm, ResetOrderBy)

            oStm.oDtb.DtbVerSet(0, True)

        End SyncLock

    End Sub

    ''' <summary>
    ''' Refreshes one DDe's item count, session item count and xMin/xMax from its entity. Locks are
    ''' taken dictionary first, then entity; code that takes both should keep that order. For
    ''' positions 4, 5, 9 and 10 with any item, the custom time analysis is redone so nrPyear and
    ''' the period masks follow the current codes.
    ''' </summary>
    Public Sub DD_ResetE2(ByVal oStm As oStmType, ByVal iDDe As Int16)

        SyncLock oStm.oDtb.SLK_DataDictionary
            SyncLock oStm.oDtb.ENT(iDDe).SLK_ENT
                oStm.oDtb.DDe(iDDe).ItemNr = oStm.oDtb.ENT(iDDe).GetItemNr
                oStm.SessionDTB.oEnt(iDDe).Instat = oStm.oDtb.ENT(iDDe).GetItemNr
                oStm.oDtb.DDe(iDDe).xMin = oStm.oDtb.ENT(iDDe).IdxMin
                oStm.oDtb.DDe(iDDe).xMax = oStm.oDtb.ENT(iDDe).IdxMax
                Select Case iDDe
                    Case 4, 5, 9, 10
                        If oStm.oDtb.ENT(iDDe).IdxMax > 0 Then
                            DDTimeFunctionSpecialDo(oStm, iDDe)
                        End If
                    Case Else
                End Select
            End SyncLock
        End SyncLock

    End Sub

    ''' <summary>
    ''' Applies masks from the core entities to the custom time settings. Entities 2, 4, 5 and 9 map
    ''' to array slots 0 to 3; all others are skipped, and a missing slot is created. When a mask
    ''' differs, it is stored and the year span is read from the first and last Y ("MM-YYYY" gives
    ''' start 3, length 4). Compliant is then set if the entity has items, and the setting is
    ''' attached to its DDe. Any change rewrites bm1Calendar.xml, reloads it and bumps the version.
    ''' </summary>
    Public Sub DDTimeFunctionSpecialSave(ByVal oDtb As oDtbType, DbEntities As GenericSerializableHashtable(Of CoreEntity, DBActionEnum))

        Dim xmlFileName As String = IO.Path.Combine(oDtb.pathDbNam, "bm1Calendar.xml")

        Dim CustomTimeEntityChanged As Boolean = False

        For Each oCoreEntity As CoreEntity In DbEntities.Keys
            Dim iDDe As Int16
            Dim iArr As Int16
            Select Case oCoreEntity.Idx
                Case 2
                    iDDe = oCoreEntity.Idx
                    iArr = 0
                Case 4
                    iDDe = oCoreEntity.Idx
                    iArr = 1
                Case 5
                    iDDe = oCoreEntity.Idx
                    iArr = 2
                Case 9
                    iDDe = oCoreEntity.Idx
                    iArr = 3
                Case 3
                    Continue For
                Case Else
                    Continue For
            End Select
            If IsNothing(oDtb.CustomTimeEntityProperties(iArr)) Then
                oDtb.CustomTimeEntityProperties(iArr) = New CustomTimeEntityPropertiesType
                CustomTimeEntityChanged = True
            End If
            If IsNothing(oDtb.DDe(iDDe).CustomTimeEntity) Then
                oDtb.DDe(iDDe).CustomTimeEntity = New CustomTimeEntityPropertiesType
            End If
            Dim CustomTimeEntity As CustomTimeEntityPropertiesType = oDtb.CustomTimeEntityProperties(iArr)
            CustomTimeEntity.Compliant = False
            ' The DDe position is parsed from the name after its first character, so "A004" gives
            ' 4.
            CustomTimeEntity.iDDe = Val(CustomTimeEntity.Name.Substring(1))
            If CustomTimeEntity.Mask <> oCoreEntity.Mask Then
                CustomTimeEntityChanged = True
                CustomTimeEntity.Mask = oCoreEntity.Mask
                If CustomTimeEntity.Mask.Contains("Y") Then
                    CustomTimeEntity.YearStart0 = CustomTimeEntity.Mask.IndexOf("Y")
                    CustomTimeEntity.YearLength = CustomTimeEntity.Mask.LastIndexOf("Y") - CustomTimeEntity.YearStart0 + 1
                    CustomTimeEntity.Compliant = (oDtb.ENT(CustomTimeEntity.iDDe).IdxMax > 0)
                End If
                oDtb.DDe(CustomTimeEntity.iDDe).CustomTimeEntity = CustomTimeEntity
            End If
        Next

        ' The file is deleted, written from the whole array, and read back through
        ' DDTimeFunctionSpecialInitialize, which rebuilds every time DDe's setting from it.
        If CustomTimeEntityChanged Then
            Dim xs As New XmlSerializer(GetType(CustomTimeEntityPropertiesType()))
            Z_Users.FileKill(xmlFileName)
            Dim s As New FileStream(xmlFileName, FileMode.Create)
            xs.Serialize(s, oDtb.CustomTimeEntityProperties)
            s.Close()
            DDTimeFunctionSpecialInitialize(oDtb, False)
            oDtb.DtbVerSet(0, True)
        End If

    End Sub

    ''' <summary>
    ''' Loads the custom time settings from bm1Calendar.xml in the database folder. When the file is
    ''' missing, or Reset deletes it first, four defaults with empty masks are written for DDe 2, 4,
    ''' 5 and 9. Time DDe 1 to 10 then receive fresh settings, the loaded entries are attached to
    ''' their DDe, and DDe 7, 8 and 10 get fixed masks. DDTimeFunctionSpecial and
    ''' DDTimeFunctionSpecialSave call this before analysing codes.
    ''' </summary>
    Public Sub DDTimeFunctionSpecialInitialize(ByVal oDtb As oDtbType, ByVal Reset As Boolean)
        Dim xmlFileName As String = oDtb.pathDbNam + "bm1Calendar.xml"
        If Reset Then
            Z_Users.FileKill(xmlFileName)
        End If
        If Z_Users.FileExists(xmlFileName) Then
            Dim xs As New XmlSerializer(GetType(CustomTimeEntityPropertiesType()))
            Using s As New FileStream(xmlFileName, FileMode.Open)
                oDtb.CustomTimeEntityProperties = CType(xs.Deserialize(s), CustomTimeEntityPropertiesType())
            End Using
        Else
            ReDim oDtb.CustomTimeEntityProperties(3)
            Dim mask As String = String.Empty
            Dim YearLength As Int16 = 0
            Dim iDDe, iArr As Int16
            iArr = 0
            oDtb.CustomTimeEntityProperties(iArr) = New CustomTimeEntityPropertiesType
            iDDe = 2
            ' Names are "A" plus a three-digit position, such as "A002". The position is parsed
            ' back from this name later, so both must keep the same format.
            oDtb.CustomTimeEntityProperties(iArr).Name = "A" + iDDe.ToString("000")
            oDtb.CustomTimeEntityProperties(iArr).Mask = mask
            oDtb.CustomTimeEntityProperties(iArr).iDDe = iDDe
            oDtb.CustomTimeEntityProperties(iArr).YearStart0 = 0
            oDtb.CustomTimeEntityProperties(iArr).YearLength = YearLength
            iArr = 1
            oDtb.CustomTimeEntityProperties(iArr) = New CustomTimeEntityPropertiesType
            iDDe = 4
            oDtb.CustomTimeEntityProperties(iArr).Name = "A" + iDDe.ToString("000")
            oDtb.CustomTimeEntityProperties(iArr).Mask = mask
            oDtb.CustomTimeEntityProperties(iArr).iDDe = iDDe
            oDtb.CustomTimeEntityProperties(iArr).YearStart0 = 0
            oDtb.CustomTimeEntityProperties(iArr).YearLength = YearLength
            iArr = 2
            oDtb.CustomTimeEntityProperties(iArr) = New CustomTimeEntityPropertiesType
            iDDe = 5
            oDtb.CustomTimeEntityProperties(iArr).Name = "A" + iDDe.ToString("000")
            oDtb.CustomTimeEntityProperties(iArr).Mask = mask
            oDtb.CustomTimeEntityProperties(iArr).iDDe = iDDe
            oDtb.CustomTimeEntityProperties(iArr).YearStart0 = 0
            oDtb.CustomTimeEntityProperties(iArr).YearLength = YearLength
            iArr = 3
            oDtb.CustomTimeEntityProperties(iArr) = New CustomTimeEntityPropertiesType
            iDDe = 9
            oDtb.CustomTimeEntityProperties(iArr).Name = "A" + iDDe.ToString("000")
            oDtb.CustomTimeEntityProperties(iArr).Mask = mask
            oDtb.CustomTimeEntityProperties(iArr).iDDe = iDDe
            oDtb.CustomTimeEntityProperties(iArr).YearStart0 = 0
            oDtb.CustomTimeEntityProperties(iArr).YearLength = YearLength
            Dim xs As New XmlSerializer(GetType(CustomTimeEntityPropertiesType()))
            Z_Users.FileKill(xmlFileName)
            Dim s As New FileStream(xmlFileName, FileMode.Create)
            xs.Serialize(s, oDtb.CustomTimeEntityProperties)
            s.Close()
        End If
        ' Every time DDe starts from a blank setting. Positions with neither a stored entry nor a
        ' fixed mask below keep that blank setting.
        For iDDe As Int16 = 1 To 10
            oDtb.DDe(iDDe).CustomTimeEntity = New CustomTimeEntityPropertiesType
        Next
        ' An entry is compliant only when its mask contains Y and its entity has items. The year
        ' span runs from the first Y to the last, so mask "YYYYQ" gives start 0 and length 4.
        For Each CustomTimeEntity As CustomTimeEntityPropertiesType In oDtb.CustomTimeEntityProperties
            CustomTimeEntity.Compliant = False
            CustomTimeEntity.iDDe = Val(CustomTimeEntity.Name.Substring(1))
            If CustomTimeEntity.Mask.Contains("Y") Then
                CustomTimeEntity.YearStart0 = CustomTimeEntity.Mask.IndexOf("Y")
                CustomTimeEntity.YearLength = CustomTimeEntity.Mask.LastIndexOf("Y") - CustomTimeEntity.YearStart0 + 1
                CustomTimeEntity.Compliant = (oDtb.ENT(CustomTimeEntity.iDDe).IdxMax > 0)
            End If
            oDtb.DDe(CustomTimeEntity.iDDe).CustomTimeEntity = CustomTimeEntity
        Next
        ' Fixed settings: DDe 7 has an eight-character mask, DDe 8 a six-character mask and DDe 10
        ' a year-only mask, each starting with a four-character year. ^ marks the year positions
        ' in the period masks. MinPeriodMask is a year's first period, and SingularPeriodMask
        ' plays the role DDTimeFunctionSpecialDo gives it: the period missing from some years.
        ' Each is compliant only when its entity has items.
        With oDtb.DDe(7).CustomTimeEntity
            .iDDe = 7
            .Mask = "YYYY----"
            .Name = oDtb.DDe(7).nam
            .YearStart0 = 0
            .YearLength = 4
            .Compliant = oDtb.ENT(7).IdxMax > 0
            .MinPeriodMask = "^^^^0101"
            .SingularPeriodMask = "^^^^0229"
        End With
        With oDtb.DDe(8).CustomTimeEntity
            .iDDe = 8
            .Mask = "YYYY--"
            .Name = oDtb.DDe(8).nam
            .YearStart0 = 0
            .YearLength = 4
            .Compliant = oDtb.ENT(8).IdxMax > 0
            .MinPeriodMask = "^^^^01"
            .SingularPeriodMask = "^^^^53"
        End With

        With oDtb.DDe(10).CustomTimeEntity
            .iDDe = 10
            .Mask = "YYYY"
            .Name = oDtb.DDe(10).nam
            .YearStart0 = 0
            .YearLength = 4
            .Compliant = oDtb.ENT(10).IdxMax > 0
            .MinPeriodMask = "^^^^"
            .SingularPeriodMask = String.Empty
        End With

    End Sub

    ''' <summary>
    ''' Reloads the custom time settings and recomputes the periods of compliant DDe 2, 4, 5 and 9.
    ''' It then stores the compliant time DDe with the smallest vpos in
    ''' CustomTimeEntityLowestLevelDDe. Any exception ends the method silently, leaving whatever was
    ''' set so far.
    ''' </summary>
    Public Sub DDTimeFunctionSpecial(ByVal oStm As oStmType)
        Try

            DDTimeFunctionSpecialInitialize(oStm.oDtb, False)

            For iDDe As Int16 = 1 To 10
                Select Case iDDe
                    Case 2, 4, 5, 9
                        If oStm.oDtb.DDe(iDDe).CustomTimeEntity.Compliant Then
                            DDTimeFunctionSpecialDo(oStm, iDDe)
                        End If
                    Case 10
                End Select
            Next
            ' lowest DDE:
            Dim LowestVPOS As Int16 = Int16.MaxValue
            Dim HereLowestLevelDDe As Int16 = 0  ' dovrebbe restituire sempre qualcosa? no, anche 0
            ' DDe 7 and 8 are left out of this scan. The result stays 0 when no candidate is
            ' compliant.
            For iDDe As Int16 = 1 To 10
                If iDDe = 7 Or iDDe = 8 Then Continue For 'escludo DAY e WEEK
                If oStm.oDtb.DDe(iDDe).CustomTimeEntity.Compliant Then
                    If oStm.oDtb.DDe(iDDe).vpos < LowestVPOS Then
                        HereLowestLevelDDe = iDDe
                        LowestVPOS = oStm.oDtb.DDe(iDDe).vpos
                    End If
                End If
            Next
            ' A compliant DDe 8 with a smaller vpos than the winner replaces it.
            If oStm.oDtb.DDe(8).CustomTimeEntity.Compliant Then ' WEEK di oggi
                If oStm.oDtb.DDe(8).vpos < LowestVPOS Then
                    HereLowestLevelDDe = 8
                End If
            End If
            oStm.oDtb.CustomTimeEntityLowestLevelDDe = HereLowestLevelDDe
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Derives the period structure of a custom time entity from its codes. Every code must have
    ''' the mask's length. The year span is replaced by "^^^^" to get the period pattern, and
    ''' patterns are grouped by the year text. nrPyear is the number of distinct patterns, and
    ''' MinPeriodMask is the smallest. Example: codes 202001..202053 and 202101..202152 give 53
    ''' patterns; year 2021 holds 52 and lacks "^^^^53", so SingularPeriodMask is "^^^^53" and
    ''' nrPyear becomes 52.
    ''' </summary>
    Public Sub DDTimeFunctionSpecialDo(ByVal oStm As oStmType, ByVal iDDe As Int16)

        Dim Compliant As Boolean = True
        Try
            Dim MaxLen As Int16 = Int16.MaxValue
            Dim MinLen As Int16 = 0
            Dim KeyStart As Int16 = oStm.oDtb.DDe(iDDe).CustomTimeEntity.YearStart0
            Dim KeyLen As Int16 = oStm.oDtb.DDe(iDDe).CustomTimeEntity.YearLength
            Dim AllPeriods As New HashSet(Of String)
            Dim HashOfPeriodsByKey As New Dictionary(Of String, HashSet(Of String))
            ' MinPeriod is seeded from the first code of the first list. A missing code, or one
            ' too short to hold the year, makes the entity non-compliant at once, and Finally
            ' still stores that result.
            Dim MinPeriod = oStm.oDtb.ENT(iDDe).XCDR.lstCOD(0)(0)
            If String.IsNullOrEmpty(MinPeriod) OrElse MinPeriod.Length < (KeyLen + KeyStart) Then
                Compliant = False
                Exit Sub
            Else
                MinPeriod = (MinPeriod.Substring(0, KeyStart) + "^^^^" + MinPeriod.Substring(KeyStart + KeyLen))

            End If
            Dim MaxPeriod = MinPeriod
            For Each lstCOD In oStm.oDtb.ENT(iDDe).XCDR.lstCOD
                For Each s In lstCOD
                    ' MaxLen tracks the shortest code length seen and MinLen the longest, so any
                    ' difference between them means mixed lengths. A code whose length differs
                    ' from the mask also stops the analysis as non-compliant.
                    MaxLen = Math.Min(MaxLen, s.Length)
                    MinLen = Math.Max(MinLen, s.Length)
                    If MaxLen <> MinLen Then
                        Compliant = False
                        Exit Sub
                    End If
                    If MinLen <> oStm.oDtb.DDe(iDDe).CustomTimeEntity.Mask.Length Then
                        Compliant = False
                        Exit Sub
                    End If
                    Dim Period = s.Substring(0, KeyStart) + "^^^^" + s.Substring(KeyStart + KeyLen)
                    Dim KeyForSearch As String = s.Substring(KeyStart, KeyLen)
                    If Not HashOfPeriodsByKey.ContainsKey(KeyForSearch) Then
                        HashOfPeriodsByKey.Add(KeyForSearch, New HashSet(Of String))
                    End If
                    HashOfPeriodsByKey(KeyForSearch).Add(Period)
                    ' Min and max patterns follow String.Compare ordering, and AllPeriods collects
                    ' each distinct pattern once.
                    If String.Compare(Period, MinPeriod) = -1 Then MinPeriod = Period
                    If String.Compare(MaxPeriod, Period) = -1 Then MaxPeriod = Period
                    AllPeriods.Add(Period)
                Next
            Next
            oStm.oDtb.DDe(iDDe).nrPyear = AllPeriods.Count
            oStm.oDtb.DDe(iDDe).CustomTimeEntity.MinPeriodMask = MinPeriod
            ' A year that holds every pattern but one, where the missing pattern is the largest,
            ' marks that pattern as singular and removes it from the count of periods per year.
            ' Only the first such year is used.
            For Each key As String In HashOfPeriodsByKey.Keys
                If HashOfPeriodsByKey(key).Count = AllPeriods.Count - 1 Then
                    If Not HashOfPeriodsByKey(key).Contains(MaxPeriod) Then
                        oStm.oDtb.DDe(iDDe).CustomTimeEntity.SingularPeriodMask = MaxPeriod
                        oStm.oDtb.DDe(iDDe).nrPyear -= 1
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            Compliant = False
        Finally
            ' Compliant is written in Finally, so every exit, early or failed, records its result.
            oStm.oDtb.DDe(iDDe).CustomTimeEntity.Compliant = Compliant
        End Try

    End Sub

    ''' <summary>
    ''' Reloads the data dictionary under SLK_DataDictionary, with DDresetting raised until Finally
    ''' clears it, even on failure. The order is fixed: close entities (flushing pending saves),
    ''' optionally reload and reset the conjoint structures, then load the DD through BeDD_Load.
    ''' Session entity connections are then optionally reopened, and DD_Open rebuilds entities and
    ''' cubes without a progress bar. The version bump and the language labels come last.
    ''' </summary>
    Public Sub DD_Reset(ByVal oStm As oStmType, ByVal LetCnjStay As Boolean, ByVal CnjToo As Boolean, ByVal VerSet As Boolean, ByVal ResetSessionEnt As Boolean, ByVal ReloadDDV As Boolean, Optional ByVal tenDDeIdxItemNr As Dictionary(Of Integer, Integer) = Nothing)

        SyncLock oStm.oDtb.SLK_DataDictionary

            Try
                oStm.oDtb.DDresetting = True

                DD_Close(oStm, LetCnjStay, True)     ' Invece il CNJ e' anche meglio tenerlo, basta che sia sempre rinrecrementalmente allineato.

                ' --- le strutture CNJ --- considera anche la UNICA CNJ, ATTENZIONE SE DISALLINEA e i valori hanno gia' prodotto incrementale error. (ad es. blocco cancellazioni.)
                If CnjToo Then
                    ' The conjoint reload runs when IamSlaveAny is false or SparsityAutoRenew is
                    ' set. It loads the DD and resets conjoints before the general load below,
                    ' which then loads the DD again.
                    If Not IamSlaveAny OrElse iSlaveData.SparsityAutoRenew Then
                        ' se resettiamo la dd, ricarichiamo anche i cnj
                        BEng_DB.BeDD_Load(oStm, ReloadDDV, tenDDeIdxItemNr)
                        BEng_DB.ResetConjoint(oStm)
                    End If
                End If

                BEng_DB.BeDD_Load(oStm, ReloadDDV, tenDDeIdxItemNr)

                ' connessioni congiunte utente
                If ResetSessionEnt Then
                    BEng_DB.BDB_SessionOpenENT(oStm)
                End If

                DD_Open(oStm, ReloadDDV, False, False)

                If VerSet Then
                    oStm.oDtb.DtbVerSet(0, True)
                End If

                ' le etichette nel lingua di questa dimensione per la corrispondenza fra i nomi delle grids e le langword...
                If Not oStm.BeamRunning Then
                    oStm.oDtb.LangDic(oStm)
                End If

            Finally
                oStm.oDtb.DDresetting = False
            End Try

        End SyncLock

    End Sub
    ''' <summary>
    ''' Flushes booked entity saves, then booked cube saves, only when storage is not shared and the
    ''' saving policy is Punctual or Immediate. SLK_PENDING_CHANGES keeps this flush from
    ''' interleaving with others that take that lock. WaitForJoin is passed to both calls, and
    ''' exceptions are ignored so closing continues.
    ''' </summary>
    Private Sub DD_SavePendingChangesIfNeeded(ByVal oDtb As oDtbType, ByVal WaitForJoin As Boolean)
        Try
            If Not oDtb.KLSsharedStorage AndAlso (ServerSettings.Default.SavingPolicy = SavingPolicyEnum.Punctual Or ServerSettings.Default.SavingPolicy = SavingPolicyEnum.Immediate) Then
                SyncLock oDtb.SLK_PENDING_CHANGES
                    oDtb.ENT5bookedSaveDTB(WaitForJoin)
                    oDtb.BAR5bookedSaveDTB(WaitForJoin)
                End SyncLock
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Closes every loaded entity. Pending saves are flushed first; each entity then unloads its
    ''' file and its slot is cleared, and finally the ENT array itself is released. Slot 0 is not
    ''' used. Conjoint structures are closed unless LetCnjStay is set. A database with no DDe
    ''' returns at once, and On Error Resume Next lets later steps run after a failed one.
    ''' </summary>
    Public Sub DD_Close(ByVal oStm As oStmType, ByVal LetCnjStay As Boolean, ByVal WaitforJoin As Boolean)

        On Error Resume Next
        Dim iDDe As Int16
        If oStm.oDtb.DDeNr = 0 Then Exit Sub ' devo controllare se ho un dtb aperto per chiudere

        DD_SavePendingChangesIfNeeded(oStm.oDtb, WaitforJoin)

        If Not IsNothing(oStm.oDtb) Then
            If Not IsNothing(oStm.oDtb.ENT) Then
                For iDDe = 1 To oStm.oDtb.ENT.Length - 1
                    If Not IsNothing(oStm.oDtb.ENT(iDDe)) Then
                        oStm.oDtb.ENT(iDDe).BUnloadFileEnt(oStm)
                        oStm.oDtb.ENT(iDDe) = Nothing
                    End If
                Next
            End If
        End If
        oStm.oDtb.ENT = Nothing


        ' ----------- Inoltre il CNJ lo devo ricostruire. benissimo 
        If Not LetCnjStay Then
            ChiudiCNJ(oStm, -1)
        End If

    End Sub

    ''' <summary>
    ''' Opens all runtime structures of the data dictionary in a fixed order. Entities, relationship
    ''' lists and profiling passes come first, then conjoint structures, cube groups and
    ''' replication, then cube periods and tensor phase two. Diagram, time settings and selections
    ''' finish the load. The body sits in a loop that runs again only after an out-of-memory failure
    ''' with InMemory on; the retry frees entities and conjoints, turns InMemory off and starts
    ''' over. If the out-of-memory flag is still set afterwards, MaxiEntityOpened is thrown.
    ''' </summary>
    Public Sub DD_Open(ByVal oStm As oStmType, ByVal ReloadDDV As Boolean, ByVal ShowProgressBar As Boolean, Optional ByVal ResetConjointDo As Boolean = False)

        Dim iDDe As Int16
        ' Da chiamare una sola volta all'avvio!  
        If oStm.oDtb.DDeNr = 0 Then Exit Sub  ' y appena aperto non c'e' neanche la DD (poi dopo l'apertura del dtb si mette ad uno)

        Dim redoDD_Open As Boolean

        Do
            redoDD_Open = False

            Try

                If (ShowProgressBar) Then
                    Z_Common.ProgressGeneric(oStm, 5, "Loading Entities <" + oStm.oDtb.DbNam + ">")
                End If

                ' A data mart profile switches profiling on. The first pass (Exploring) loads
                ' every entity; the block further down then records which entities the user's
                ' security reduces and jumps back to entityStart to reload only those (Selecting).
                ' After that pass the mode becomes Activated, and later steps mark the conjoints
                ' and cubes that use profiled entities.
                If Not String.IsNullOrEmpty(oStm.oDtb.iDataMartProfile) Then
                    oStm.oDtb.Profile = New Dictionary(Of Int16, TypesMaster.ProfileClass)
                    oStm.oDtb.KLSprofileOn = KLSprofileModeEnum.Exploring
                End If

                ' ENT is sized to DDeNr so entities are addressed by their 1-based DDe position;
                ' slot 0 stays empty.
                ReDim oStm.oDtb.ENT(oStm.oDtb.DDeNr)

                Dim l_iDDelst As New List(Of Int16)
                For iDDe = 1 To oStm.oDtb.DDeNr
                    l_iDDelst.Add(iDDe)
                Next

entityStart:

                ' One thread per DDe builds its entity through ENTctorClass. With MultiCore off,
                ' each thread is joined right after it starts, which makes the load sequential.
                ' Results are copied into ENT only after every thread has joined.
                Dim l_oEntThreads As New List(Of Thread)
                Dim thr As Thread

                Dim l_tDic As New Dictionary(Of Int16, THREADS.ENTctorClass)
                For Each iDDe In l_iDDelst
                    Dim L_oEntThreadCtor = New THREADS.ENTctorClass(oStm, iDDe)
                    l_tDic.Add(iDDe, L_oEntThreadCtor)
                    thr = New Thread(AddressOf L_oEntThreadCtor.Ctor)
                    l_oEntThreads.Add(thr)
                    thr.Start()
                    If Not ServerSettings.Default.MultiCore Then
                        thr.Join()
                    End If
                Next

                For Each Thr In l_oEntThreads
                    Thr.Join()
                Next

                For Each iDDe In l_tDic.Keys
                    oStm.oDtb.ENT(iDDe) = l_tDic(iDDe).oENT
                Next

                ' During the Exploring pass, the width reset, memory logging and the relationship
                ' progress step are skipped; they run on the pass that follows.
                If oStm.oDtb.KLSprofileOn <> KLSprofileModeEnum.Exploring Then
                    DD_ResetCodeDescWidth(oStm.oDtb)
                    MemoryStatusLog(oStm, "Entities", 1)
                End If

                If oStm.oDtb.KLSprofileOn <> KLSprofileModeEnum.Exploring Then
                    If (ShowProgressBar) Then
                        Z_Common.ProgressGeneric(oStm, 10, "Loading Relationships <" + oStm.oDtb.DbNam + ">")
                    End If
                End If

                ' Relationship lists are loaded only in memory mode or under federation, and only
                ' for entities with items whose RelOffsMax is positive. One thread per offset
                ' 0..RelOffsMax-4 loads a list, which is stored in EntsMoreSidxList under its
                ' offs0. Example: RelOffsMax 6 starts three threads, for offsets 0, 1 and 2; a
                ' RelOffsMax below 4 starts none.
                If ServerSettings.Default.InMemory Or oStm.oDtb.FederatorOn Then

                    For iDDe = 1 To oStm.oDtb.DDeNr
                        Dim L_oEntThreadCtor As New List(Of THREADS.EMLXthreadClass)
                        If (oStm.oDtb.ENT(iDDe).GetItemNr > 0 And oStm.oDtb.DDe(iDDe).RelOffsMax > 0) Then      ' senza questo caricavo file inesistenti anche delle direzioni up e down 
                            oStm.oDtb.ENT(iDDe).ClearEntsMoreSidxList()
                            l_oEntThreads = New List(Of Thread)
                            For i As Int16 = 0 To oStm.oDtb.DDe(iDDe).RelOffsMax - 4 '' se sono < ignoro
                                Dim oEMLXthread As New THREADS.EMLXthreadClass(oStm.oDtb.ENT(iDDe), i, oStm.SessionDTB.TMPloaded)
                                L_oEntThreadCtor.Add(oEMLXthread)
                                thr = New Thread(AddressOf oEMLXthread.LoadEntsMoreSidx)
                                l_oEntThreads.Add(thr)
                                thr.Start()
                                If Not ServerSettings.Default.MultiCore Then
                                    thr.Join()
                                End If
                            Next
                            For Each Thr In l_oEntThreads
                                Thr.Join()
                            Next
                            For Each oEMLXthread In L_oEntThreadCtor
                                oStm.oDtb.ENT(iDDe).EntsMoreSidxList.Add(oEMLXthread.offs0, oEMLXthread.ret)
                            Next
                        End If
                    Next

                End If

                ' Under federation, both ends of a relationship become selectable when the
                ' less-side entity has a unique name and items, and its list at offset offs-4 has
                ' items. A missing list raises inside the Try and leaves that relationship's flags
                ' unchanged.
                If oStm.oDtb.FederatorOn Then
                    For i As Int32 = 1 To oStm.oDtb.DDrNr


                        Dim idxl, idxm As Int32
                        idxl = oStm.oDtb.EntTbl(oStm.oDtb.DDr(i).idxl)
                        idxm = oStm.oDtb.EntTbl(oStm.oDtb.DDr(i).idxm)
                        If Not String.IsNullOrEmpty(oStm.oDtb.DDe(idxl).BUniqueName) Then
                            Try
                                If oStm.oDtb.ENT(idxl).GetItemNr > 0 AndAlso oStm.oDtb.ENT(idxl).EntsMoreSidxList(CShort(oStm.oDtb.DDr(i).offs - 4)).ItmNr > 0 Then
                                    oStm.oDtb.DDe(idxl).SelectDisabled = False
                                    oStm.oDtb.DDe(idxm).SelectDisabled = False
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                End If

                If oStm.oDtb.KLSprofileOn <> KLSprofileModeEnum.Exploring Then
                    MemoryStatusLog(oStm, "Relationships", 1)
                End If

                ' End of the Exploring pass. Diagram, entity statistics, time settings, screen and
                ' selection state, and the security check are computed, so the session's
                ' per-entity counts (Instat) reflect the user's profile. Entities whose Instat is
                ' below their ItemNr are the ones to reload. Each is marked Profiled and gets a
                ' ProfileClass keyed by its position and sized by xMax.
                If oStm.oDtb.KLSprofileOn = KLSprofileModeEnum.Exploring Then
                    DiagramCalc(oStm)
                    DDRamE1(oStm)
                    DDTimeFunctionSpecial(oStm)
                    oStm.SessionDTB.oScr.Initialize()
                    ReDim oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.TreeNr)
                    oStm.SessionDTB.oSel.SelEnt = 0
                    SelResetAll(oStm, True)
                    oStm.SessionDTB.oSct.Profile = oStm.oDtb.iDataMartProfile.ToUpper.Trim
                    BEng_Security.SecurityCheckUser(oStm, oStm.oDtb.BeXmlHDR.SCTdate)
                    BEng_Security.SctSelKeepAll(oStm)
                    ' Next lines need to be called in particular order
                    l_iDDelst.Clear()
                    For i As Int16 = 1 To oStm.oDtb.DDeNr
                        If oStm.SessionDTB.oEnt(i).Instat < oStm.oDtb.DDe(i).ItemNr Then
                            l_iDDelst.Add(i)
                            oStm.oDtb.DDe(i).Profiled = True
                            oStm.oDtb.Profile.Add(i, New TypesMaster.ProfileClass(i, oStm.oDtb.DDe(i).xMax))
                        End If
                    Next
                    oStm.oDtb.KLSprofileOn = KLSprofileModeEnum.Selecting
                    GoTo entityStart
                End If
                ' After the Selecting reload, the profile stays active for the rest of the load.
                If oStm.oDtb.KLSprofileOn = KLSprofileModeEnum.Selecting Then
                    oStm.oDtb.KLSprofileOn = KLSprofileModeEnum.Activated
                End If

                If ShowProgressBar Then
                    Z_Common.ProgressGeneric(oStm, 70, "Loading Sparse Structures <" + oStm.oDtb.DbNam + ">")
                End If

                ' --------------------- CNJ
                l_oEntThreads = New List(Of Thread)
                ' Conjoint structures open in DDj order. In Activated mode, a DDj that uses any
                ' profiled entity is itself profiled. Its ProfileClass is stored under the
                ' negative of its index, so conjoint keys never collide with entity keys. A thread
                ' opens each DDj only in memory mode or when it is a tensor conjoint, and all
                ' threads are joined before memory is logged.
                For i As Int16 = 1 To oStm.oDtb.DDjNr

                    If oStm.oDtb.KLSprofileOn = KLSprofileModeEnum.Activated Then
                        For j As Int16 = 1 To oStm.oDtb.DDj(i).Dims.nrd
                            If oStm.oDtb.DDe(oStm.oDtb.DDj(i).Dims.DDe(j)).Profiled Then
                                oStm.oDtb.DDj(i).Profiled = True
                                oStm.oDtb.Profile.Add(-i, New TypesMaster.ProfileClass(-i, oStm.oDtb.DDj(i).IdxMaxRounded))
                                Exit For
                            End If
                        Next
                    End If

                    '  ovviamente segue lo stesso ordine delle CNJ
                    If ServerSettings.Default.InMemory OrElse oStm.oDtb.DDj(i).ten Then
                        Dim oCnjThreadCtor = New THREADS.CNJthreadClass(oStm, oStm.oDtb.DDj(i), False)
                        thr = New Thread(AddressOf oCnjThreadCtor.BEngCNJopen)
                        l_oEntThreads.Add(thr)
                        thr.Start()
                        If Not ServerSettings.Default.MultiCore Then
                            thr.Join()
                        End If
                    End If

                Next
                If l_oEntThreads.Count > 0 Then
                    For Each Thr In l_oEntThreads
                        Thr.Join()
                    Next
                End If

                MemoryStatusLog(oStm, "Sparsity", 1)

                ' attenzione in tal caso ritorna qui l'elenco delle joints appena determinato
                ' questo qui lo posso fare nel seguito, quando mi servono, dopo aver fatto la card (in cui ho dichiarato i conjoint manualmente)    

                DDRamE1(oStm)

                ' --------------------- DDV

                If Not IsTransporter Then

                    ' Tensor groups that hold more than one version, with dimensions not already
                    ' in order, get their cube idx reset. For value types above 4 the ordering
                    ' flag is read from the group's first element, otherwise from its second.
                    ' DDtenResetCubeIdx can set ResetConjoint, which, like the ResetConjointDo
                    ' argument, makes BEng_DB.ResetConjoint run after every cube's BAR5 storage is
                    ' initialized again.
                    Dim ResetConjoint As Boolean = False
                    For Each k As Integer In oStm.oDtb.HDDv.Keys
                        If oStm.oDtb.HDDv(k)(0).typ > 4 Then
                            If oStm.oDtb.HDDv(k)(0).tenMode > TensorTypeEnum.Unspecified AndAlso
                                oStm.oDtb.HDDv(k).Count > 1 AndAlso
                                Not oStm.oDtb.HDDv(k)(0).tenDimsAlreadyInOrder Then
                                Z_Test.DDtenResetCubeIdx(oStm.oDtb, k, ResetConjoint, False)
                            End If
                        Else
                            If oStm.oDtb.HDDv(k)(0).tenMode > TensorTypeEnum.Unspecified AndAlso
                                oStm.oDtb.HDDv(k).Count > 1 AndAlso
                                Not oStm.oDtb.HDDv(k)(1).tenDimsAlreadyInOrder Then
                                Z_Test.DDtenResetCubeIdx(oStm.oDtb, k, ResetConjoint, False)
                            End If
                        End If

                    Next
                    If ResetConjoint Then
                        ResetConjointDo = ResetConjoint
                    End If
                    For iDDv As Int16 = 1 To oStm.oDtb.DDvNr
                        oStm.oDtb.DDv(iDDv).InitializeBAR5(oStm, False, False, False, False, -1, False)
                    Next
                    If ResetConjointDo Then
                        BEng_DB.ResetConjoint(oStm)
                    End If
                End If

                ' --------------------- Replication
                DDRamE1(oStm)
                ' Replication is checked after the entity statistics are refreshed. For each DDe
                ' with idxReplicated > 0, the entity found at EntTbl(idxReplicated) aligns itself
                ' using that DDe position. Failures are ignored so the load goes on.
                Try
                    CheckReplication(oStm.oDtb)
                    If oStm.oDtb.HasReplication Then
                        For iDDe = 1 To oStm.oDtb.DDeNr
                            If oStm.oDtb.DDe(iDDe).idxReplicated > 0 Then
                                oStm.oDtb.ENT(oStm.oDtb.EntTbl(oStm.oDtb.DDe(iDDe).idxReplicated)).ReplicatedAlignToOriginal(oStm, iDDe)
                            End If
                        Next
                    End If
                Catch ex As Exception

                End Try
                ' --------------------- DDV
                If Not IsTransporter Then
                    ' Sizes must be computed before DDramV4, because the biggest version of each
                    ' group is chosen by SizeLOG. With cubes loaded on demand, non-tensor cubes
                    ' and tensor version 1 are marked out of RAM here, so DD_OpenThisHDDv skips
                    ' them until they are requested.
                    DDramV3(oStm.oDtb)
                    DDramV4(oStm.oDtb, False)
                    If DB10params.CubesOnDemand.Loading Then

                        For iDDv As Int16 = 1 To oStm.oDtb.DDvNr

                            If oStm.oDtb.DDv(iDDv).tenMode = TensorTypeEnum.Unspecified OrElse
                                    oStm.oDtb.DDv(iDDv).ver = 1 Then
                                oStm.oDtb.DDv(iDDv).InRAM = False
                            End If

                        Next

                    End If


                    If (ShowProgressBar) Then
                        Z_Common.ProgressGeneric(oStm, 20, "Loading Cubes <" + oStm.oDtb.DbNam + ">")
                    End If
                    ' The alignment list exists only in Activated mode and is Nothing otherwise;
                    ' DD_OpenThisHDDv touches it only in that mode. Under FastDbLoad_Test, all
                    ' groups share one thread list that is joined after the loop, instead of each
                    ' group joining its own threads.
                    Dim ListOfDDvIdxToAlign As List(Of Integer)
                    If oStm.oDtb.KLSprofileOn = KLSprofileModeEnum.Activated Then
                        ListOfDDvIdxToAlign = New List(Of Integer)
                    End If
                    Dim l_ThreadsOpen As List(Of Thread)
                    If DB10params.FastDbLoad_Test Then
                        l_ThreadsOpen = New List(Of Thread)
                    End If
                    If ReloadDDV Then
                        For Each iHDDv As Integer In oStm.oDtb.HDDv.Keys
                            Dim ast As String = String.Empty
                            DD_OpenThisHDDv(oStm, iHDDv, False, ListOfDDvIdxToAlign, ast, If(DB10params.FastDbLoad_Test, l_ThreadsOpen, Nothing))
                            If ServerSettings.Default.MultiCoreOnLoadingCubes And ast <> String.Empty Then
                                MemoryStatusLog(oStm, "Cube: " + ast, -iHDDv)
                            End If

                        Next

                    End If
                    If DB10params.FastDbLoad_Test Then
                        For Each thr In l_ThreadsOpen
                            thr.Join()
                        Next

                    End If

                    ' Once cubes are loaded, the session security profile is set to
                    ' BEng_Security.PITAGORA, replacing the profile assigned in the Exploring
                    ' pass. Cube groups flagged during loading are then aligned.
                    oStm.SessionDTB.oSct.Profile = BEng_Security.PITAGORA
                    If oStm.oDtb.KLSprofileOn = KLSprofileModeEnum.Activated AndAlso ListOfDDvIdxToAlign.Count > 0 Then
                        AlignListOfCubeIdx(oStm, ListOfDDvIdxToAlign, True, True, True)
                    End If
                End If



                If ShowProgressBar Then
                    Z_Common.ProgressGeneric(oStm, 85, "Loading Common Structures <" + oStm.oDtb.DbNam + ">")
                End If

                ' Code dictionaries for every entity are loaded, along with description
                ' dictionaries where wde > 0, only for cell-based testing or federation.
                If DB10params.TestCellBased Or oStm.oDtb.FederatorOn Then
                    For iDDe = 1 To oStm.oDtb.DDeNr
                        oStm.oDtb.ENT(iDDe).BLoadCodeDic(oStm)
                        If oStm.oDtb.DDe(iDDe).wde > 0 Then
                            oStm.oDtb.ENT(iDDe).BLoadDescDic(oStm)
                        End If
                    Next
                End If

                MemoryStatusLog(oStm, "Utilities", 1)

                ' qui le meno solo in Ram, non provo come fatto x il dtbro on file
                RULinRam(oStm, True, False)

                oStm.oDtb.ExpressionsAndCubeNamesListLoad()

            Catch ex As Exception

                ' VB error 7 is out of memory. That error, or the shared OutOfMemRaised flag, is
                ' recorded so Finally can retry without InMemory. Any other failure is rethrown
                ' wrapped as MemoryException.
                If Err.Number = 7 Or COMMON_GEN.OutOfMemRaised Then
                    COMMON_GEN.OutOfMemRaised = True
                Else
                    Throw New BoardServerException(BoardErrorCodes.MemoryException, ex)
                End If

            Finally
                Try
                    If oStm.oDtb.KLSprofileOn = KLSprofileModeEnum.Activated Then
                        Try
                            GC.Collect()
                            GC.Collect()
                            GC.Collect()
                            GC.Collect()
                            GC.Collect()
                            GC.Collect()
                        Catch ex As Exception

                        End Try
                    End If

                    ' Out-of-memory retry: entities are dropped and each conjoint is reset to lazy
                    ' under its own lock, since it may be partly loaded. Errors and the flag are
                    ' cleared, and InMemory is turned off in the shared settings, so the retry and
                    ' later opens take the non-InMemory branches.
                    If ServerSettings.Default.InMemory And (COMMON_GEN.OutOfMemRaised Or Err.Number = 7) Then
                        oStm.oDtb.ENT = Nothing
                        For iDDe = 1 To oStm.oDtb.DDjNr
                            ' ed in tutti i casi li riporto lazy per sicurezza, in quanto possono essere  allineati e caricati parzialmente
                            SyncLock oStm.oDtb.DDj(iDDe).SLK_CNJ
                                oStm.oDtb.DDj(iDDe).InitializeJAR5(False)
                            End SyncLock
                        Next
                        System.Windows.Forms.Application.DoEvents()
                        Err.Clear()
                        OutOfMemRaised = False
                        ServerSettings.Default.InMemory = False
                        redoDD_Open = True

                    End If
                Catch ex As Exception

                End Try
            End Try

        Loop While redoDD_Open

        If OutOfMemRaised Then
            Throw New BoardServerException(BoardErrorCodes.MaxiEntityOpened)
        End If

        ' These derivations run after the loop: entity statistics, periods of all cubes (waited
        ' on), tensor phase two, diagram and time settings, then a reset and push of selections.
        DDRamE1(oStm)

        If Not IsTransporter Then
            DDramV5(oStm.oDtb, 0, True)
            DDramV6ten(oStm.oDtb)
        End If
        DiagramCalc(oStm)
        DDTimeFunctionSpecial(oStm)

        SelResetAll(oStm, True)

        SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)

        MemoryStatusLog(oStm, "DataDictionary", 1)

        If (ShowProgressBar) Then
            Z_Common.ProgressGeneric(oStm, 100, "Loading DB <" + oStm.oDtb.DbNam + ">")
        End If


        ' Timer variances are created only when none exist, so an existing set survives reopening.
        If IsNothing(oStm.oDtb.TimerVariances) Then
            oStm.oDtb.TimerVariancesReset(Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Loads the versions of one cube group (iHDDv). With tLst Nothing, a local list is used and
    ''' all threads are joined here. With a caller's list, the caller joins them, unless a tensor
    ''' version 1 was seen; that forces a join here before tenAlignHDDv. CubeExtended returns the
    ''' label of the last cube started. When called on demand, periods are computed for the group
    ''' and it is recorded in HDDvLoadedOnDemand.
    ''' </summary>
    Public Sub DD_OpenThisHDDv(ByVal oStm As oStmType, ByVal iHDDv As Integer, ByVal OnDemandNowRequested As Boolean, ByRef ListOfDDvIdxToAlign As List(Of Integer),
                               ByRef CubeExtended As String, ByVal tLst As List(Of Thread))

        Dim Aspe4AllThreads As Boolean
        If IsNothing(tLst) Then
            tLst = New List(Of Thread)
            Aspe4AllThreads = True
        Else
            Aspe4AllThreads = False
        End If
        Dim l_oEntThreads As Thread

        Dim SecondOrder As Boolean = False
        Dim FirstOrder As DDvType


        Dim Lst = oStm.oDtb.HDDv(iHDDv)
        CubeExtended = String.Empty
        ' In Activated mode, a version is profiled when any of its dimensions is a profiled
        ' entity. If that dimension is among the first nrj, Profile_JarrModList is fetched when
        ' still Nothing. Groups with a profiled version and more than one version are queued for
        ' alignment by idx.
        If oStm.oDtb.KLSprofileOn = KLSprofileModeEnum.Activated Then
            Dim HasAtLeastAJ As Boolean = False
            For Each DDv In Lst
                If Not DB10params.CubesOnDemand.Loading OrElse DDv.InRAM OrElse OnDemandNowRequested Then
                    For j As Int16 = 1 To DDv.Dims.nrd
                        If oStm.oDtb.DDe(DDv.Dims.DDe(j)).Profiled Then
                            DDv.Profiled = True
                            HasAtLeastAJ = True
                            If j <= DDv.Dims.nrj AndAlso IsNothing(DDv.Profile_JarrModList) Then
                                DDv.Profile_JarrModList = oStm.oDtb.ProfileGetMyJarrModList(DDv)
                            End If
                            Exit For
                        End If
                    Next
                End If
            Next
            If HasAtLeastAJ AndAlso Lst.Count > 1 Then
                ListOfDDvIdxToAlign.Add(Lst(0).idx)
            End If

        End If

        ' With on-demand loading, only versions in RAM or explicitly requested are handled. A cube
        ' named in the session's PassInfos is hidden for this profile, and a queued non-biggest
        ' version is only marked Profiled. Otherwise a non-empty cube is loaded by a BAR5 thread,
        ' which is joined and logged at once when multi-core cube loading is off. Tensor versions
        ' other than 1 are skipped; version 1 is loaded and triggers the second-order alignment.
        For Each DDv In Lst
            If Not DB10params.CubesOnDemand.Loading OrElse DDv.InRAM OrElse OnDemandNowRequested Then
                DDv.BookingNeeded = False
                If oStm.oDtb.KLSprofileOn = KLSprofileModeEnum.Activated AndAlso oStm.SessionDTB.oSct.PassInfos.Contains(DDv.nam) Then
                    oStm.oDtb.DDv(DDv.iDDv).hidden = True
                    oStm.oDtb.DDv(DDv.iDDv).hiddenInSlaveProfile = True
                Else
                    If oStm.oDtb.KLSprofileOn = KLSprofileModeEnum.Activated AndAlso
                        ListOfDDvIdxToAlign.Contains(DDv.idx) AndAlso
                        Not DDv.iBiggest Then

                        DDv.Profiled = True
                    Else
                        If Not DDv.IsEmpty(False) Then
                            If DDv.tenMode > TensorTypeEnum.Unspecified Then
                                If DDv.ver <> 1 Then
                                    Continue For
                                End If
                                FirstOrder = DDv
                                SecondOrder = True
                            End If
                            If DDv.tenMode > TensorTypeEnum.Unspecified AndAlso DDv.ver <> 1 Then
                                SecondOrder = True
                            Else
                                CubeExtended = DDv.est

                                Dim oDDvThread As New THREADS.BAR5threadClass(oStm.oDtb, DDv, oStm.SessionDTB.TMPloaded)
                                l_oEntThreads = New Thread(AddressOf oDDvThread.BAR5loadDo)
                                tLst.Add(l_oEntThreads)
                                l_oEntThreads.Start()
                                If Not ServerSettings.Default.MultiCoreOnLoadingCubes Then
                                    l_oEntThreads.Join()
                                    If DDv.h_FLD_NR = oStm.oDtb.h_FLD_NR_DAY Then
                                        MemoryStatusLog(oStm, "DailyCube: " + CubeExtended + " V." + DDv.ver.ToString(), -DDv.iDDv)
                                    Else
                                        MemoryStatusLog(oStm, "Cube: " + CubeExtended + " V." + DDv.ver.ToString(), -DDv.iDDv)
                                    End If

                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        If Aspe4AllThreads Or
            SecondOrder Then
            For Each l_oEntThreads In tLst
                l_oEntThreads.Join()
            Next
        End If

        ' vettoriale
        If SecondOrder Then
            Z_Test.tenAlignHDDv(oStm, FirstOrder.idx, True)
        End If
        ' Periods are recomputed only if the group's biggest version holds data, and the group is
        ' added to HDDvLoadedOnDemand only once.
        If OnDemandNowRequested Then
            Dim tp = GetBiggestDDvByIdx(oStm.oDtb, iHDDv)
            If Not oStm.oDtb.DDv(tp.First).IsEmpty(False) Then
                DDramV5(oStm.oDtb, iHDDv, True)
            End If
            If Not oStm.oDtb.HDDvLoadedOnDemand.Contains(iHDDv) Then
                oStm.oDtb.HDDvLoadedOnDemand.Add(iHDDv)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the dimension arrays of every conjoint structure. A DDj name is a run of 4-character
    ''' DDe names, so "AAAABBBBCCCC" gives nrd = nrj = 3. Each chunk is looked up by DDe nam to put
    ''' its idx in dms. Tensor conjoints take dmh from dms, DDe positions directly and dmk 0. Others
    ''' copy dmh and dmk of the isj slots from the first cube whose CNJ points to them, then map dmh
    ''' to DDe positions through EntTbl.
    ''' </summary>
    Public Sub DDramJdmh(ByVal oStm As oStmType)

        '   aggiungere se servira' tutti gli indirizzi delle dimensioni
        Dim idx, jx, iDDe, iDDv, iDDery As Int16
        Dim amb As String
        ' per le DDJ 
        For iDDe = 1 To oStm.oDtb.DDjNr
            oStm.oDtb.DDj(iDDe).Dims.nrd = Len(Trim(oStm.oDtb.DDj(iDDe).nam)) \ 4
            oStm.oDtb.DDj(iDDe).Dims.nrj = oStm.oDtb.DDj(iDDe).Dims.nrd
            For idx = 1 To oStm.oDtb.DDj(iDDe).Dims.nrd
                amb = Mid(oStm.oDtb.DDj(iDDe).nam, idx * 4 - 3, 4)
                For iDDery = 1 To oStm.oDtb.DDeNr
                    If oStm.oDtb.DDe(iDDery).nam = amb Then
                        oStm.oDtb.DDj(iDDe).Dims.dms(idx) = oStm.oDtb.DDe(iDDery).idx
                        If oStm.oDtb.DDj(iDDe).ten Then
                            oStm.oDtb.DDj(iDDe).Dims.DDe(idx) = iDDery
                            oStm.oDtb.DDj(iDDe).Dims.dmh(idx) = oStm.oDtb.DDj(iDDe).Dims.dms(idx)
                            oStm.oDtb.DDj(iDDe).Dims.dmk(idx) = 0
                        End If
                        Exit For
                    End If
                Next
            Next
            If Not oStm.oDtb.DDj(iDDe).ten Then
                jx = 0
                For iDDv = 1 To oStm.oDtb.DDvNr
                    If oStm.oDtb.DDv(iDDv).CNJ = iDDe Then
                        For idx = 1 To oStm.oDtb.DDv(iDDv).Dims.nrd
                            If oStm.oDtb.DDv(iDDv).Dims.isj(idx) Then
                                jx += 1
                                oStm.oDtb.DDj(iDDe).Dims.dmh(jx) = oStm.oDtb.DDv(iDDv).Dims.dmh(idx)
                                oStm.oDtb.DDj(iDDe).Dims.dmk(jx) = oStm.oDtb.DDv(iDDv).Dims.dmk(idx)
                            End If
                        Next
                        Exit For
                    End If
                Next
                For idx = 1 To oStm.oDtb.DDj(iDDe).Dims.nrd
                    oStm.oDtb.DDj(iDDe).Dims.DDe(idx) = oStm.oDtb.EntTbl(oStm.oDtb.DDj(iDDe).Dims.dmh(idx))
                Next
            End If

        Next

    End Sub

    ''' <summary>
    ''' Refreshes item count, session item count, xMin/xMax and index order from each loaded entity
    ''' whose idxOriginal is 0. ENT must be loaded for each of those positions.
    ''' </summary>
    Private Sub DDRamE1(ByVal oStm As oStmType)

        Dim iDDe As Int16
        For iDDe = 1 To oStm.oDtb.DDeNr
            If oStm.oDtb.DDe(iDDe).idxOriginal = 0 Then 'se e' un replica lo alleno dopo all'originale
                Dim oEnt = oStm.oDtb.ENT(iDDe)

                oStm.oDtb.DDe(iDDe).ItemNr = oEnt.GetItemNr
                oStm.SessionDTB.oEnt(iDDe).Instat = oStm.oDtb.DDe(iDDe).ItemNr
                oStm.oDtb.DDe(iDDe).xMin = oEnt.IdxMin
                oStm.oDtb.DDe(iDDe).xMax = oEnt.IdxMax
                ENTindex(oStm, iDDe)
                oEnt = Nothing
            End If
        Next

    End Sub

    ''' <summary>
    ''' Sets RelOffsMax of each DDe to the largest offs among relationships whose less side (idxl)
    ''' is that DDe's idx, or 0 when there is none; DD_Open uses it to decide how many relationship
    ''' lists to load. Each relationship then copies the name and label of its less and more sides.
    ''' A relationship whose two sides share one idx gets only the less side filled.
    ''' </summary>
    Public Sub DDramR1(ByVal oDtb As oDtbType)

        Dim iDDe As Int16
        Dim jx As Int16
        Dim RelOffsTmp As Int16
        For iDDe = 1 To oDtb.DDeNr
            RelOffsTmp = 0
            For jx = 1 To oDtb.DDrNr
                If oDtb.DDr(jx).idxl = oDtb.DDe(iDDe).idx Then
                    RelOffsTmp = Math.Max(RelOffsTmp, oDtb.DDr(jx).offs)
                End If
            Next
            oDtb.DDe(iDDe).RelOffsMax = RelOffsTmp
        Next

        For jx = 1 To oDtb.DDrNr
            For iDDe = 1 To oDtb.DDeNr
                If oDtb.DDe(iDDe).idx = oDtb.DDr(jx).idxl Then
                    oDtb.DDr(jx).less = oDtb.DDe(iDDe).nam
                    oDtb.DDr(jx).estl = oDtb.DDe(iDDe).est
                ElseIf oDtb.DDe(iDDe).idx = oDtb.DDr(jx).idxm Then
                    oDtb.DDr(jx).more = oDtb.DDe(iDDe).nam
                    oDtb.DDr(jx).estm = oDtb.DDe(iDDe).est
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Fills cube slot k from a stored record. The V1 part sets identity, table name, tensor
    ''' settings, value type and size, blob settings, dimension order and field layout. The V2 part
    ''' ranks the dimensions, conjoint first, into dmh and isj, then maps DDe positions. Rubber
    ''' cubes with more than 32 dimensions get work arrays as wide as their dimension count. DDramV2
    ''' builds conjoints and multipliers on these results.
    ''' </summary>
    Public Sub DDramV1(ByVal oStm As oStmType, ByRef k As Int16, ByRef RecDDv As RecordDDv)

        Dim c, iDDe, iDDv, ElePass, MaxIdxOfAllNotPrimeDDe, FinalTime As Int16
        Dim LastNotPrime, MaxVal, SaveMarker As Int32
        Dim PrimeMirror(), NotPrimeMirror(), Prime() As Int32
        Dim PrimeArrDim As Int16

        'in origine erano 10 maxdim, poi so saliti fino a 16 per liquidita', in attesa di clessidra nel quale togliero' il limite
        'anche se il limite rimane in prozac solo per i vettoriali.
        PrimeArrDim = 32
        If RecDDv.IsRubberCube And RecDDv.nrd > 32 Then
            PrimeArrDim = RecDDv.nrd
        End If

        ReDim PrimeMirror(PrimeArrDim), NotPrimeMirror(PrimeArrDim), Prime(PrimeArrDim)

        ' V1
        oStm.oDtb.DDv(k).Initialize(oStm.oDtb, RecDDv.IsRubberCube, RecDDv.nrd)

        With RecDDv
            ' essenziali da sx
            oStm.oDtb.DDv(k).nam = .nam
            oStm.oDtb.DDv(k).idx = .idx
            oStm.oDtb.DDv(k).ver = .ver
            ' The table name is the cube name plus a four-digit version, so "SALE" version 2 gives
            ' "SALE0002". The BAR5 and map file names are built from it.
            oStm.oDtb.DDv(k).tbl = String.Concat(.nam, Format(.ver, "0000"))
            oStm.oDtb.DDv(k).tpID.First = .idx
            oStm.oDtb.DDv(k).tpID.Second = .ver

            oStm.oDtb.DDv(k).est = .est
            oStm.oDtb.DDv(k).Group = .Group

            oStm.oDtb.DDv(k).tenMode = .tenMode

            oStm.oDtb.DDv(k).tenRuledEidx = .tenRuledEidx
            Dim VarianceList = .tenVariances
            ' Only tensor version 1 reads its variance list. Each non-zero VarianceModeEnum whose
            ' name's first letter appears in the string is added, so two modes sharing a first
            ' letter both match that letter.
            If .tenMode > TensorTypeEnum.Unspecified AndAlso
                              .ver = 1 AndAlso
                              Not String.IsNullOrEmpty(VarianceList) Then
                For Each vrc As BoardSharedStructures.VarianceModeEnum In VarianceModeEnumList
                    If vrc <> 0 Then
                        If VarianceList.Contains(vrc.ToString().Substring(0, 1)) Then

                            oStm.oDtb.DDv(k).tenVarianceList.Add(vrc)
                        End If
                    End If
                Next
            End If
            oStm.oDtb.DDv(k).EngineBit = .EngineBit

            oStm.oDtb.DDv(k).typ = .typ



            Select Case .typ
                Case 1
                    oStm.oDtb.DDv(k).typSize = 4
                Case 2
                    oStm.oDtb.DDv(k).typSize = 8
                Case 3
                    oStm.oDtb.DDv(k).typSize = 2
                Case 4
                    oStm.oDtb.DDv(k).typSize = 8
                Case 5, 6
                    oStm.oDtb.DDv(k).typSize = -1
                Case 7
                    oStm.oDtb.DDv(k).typSize = 8
                Case 8
                    oStm.oDtb.DDv(k).typSize = 1
                Case 10
                    oStm.oDtb.DDv(k).typSize = 1
            End Select

            oStm.oDtb.DDv(k).typBLOB = .typBLOB
            oStm.oDtb.DDv(k).MXC = .MXC   ' memory blob MXC memoria costante distributiva
            oStm.oDtb.DDv(k).hidden = .hidden
            oStm.oDtb.DDv(k).StrLen = .StrLen
            oStm.oDtb.DDv(k).prot = .prot

            ' Tensor versions other than 1 are always kept in RAM; other cubes keep the stored
            ' InRAM.
            If oStm.oDtb.DDv(k).tenMode = TensorTypeEnum.Unspecified Then
                oStm.oDtb.DDv(k).InRAM = .InRAM
            Else
                If oStm.oDtb.DDv(k).ver = 1 Then
                    oStm.oDtb.DDv(k).InRAM = .InRAM
                Else
                    oStm.oDtb.DDv(k).InRAM = True
                End If

            End If
            oStm.oDtb.DDv(k).IsRubberCube = .IsRubberCube
            oStm.oDtb.DDv(k).IsRubberCubeWriteEnabled = .IsRubberCubeWriteEnabled
            oStm.oDtb.DDv(k).BCubeName = .BCubeName
            oStm.oDtb.DDv(k).BMeasureName = .BMeasureName
            oStm.oDtb.DDv(k).BLOBExtension = .BLOBExtension
            ' Blob type 12 without an extension defaults to .rtf, and an unset value type becomes
            ' Int32.
            If oStm.oDtb.DDv(k).typBLOB = 12 AndAlso
                String.IsNullOrEmpty(.BLOBExtension) Then
                oStm.oDtb.DDv(k).BLOBExtension = ".rtf" 'default
            End If

            If oStm.oDtb.DDv(k).typ = TYPES_DB.EngineTypeEnum.TypeNone Then
                oStm.oDtb.DDv(k).typ = TYPES_DB.EngineTypeEnum.TypeInt32
                ' attn che e' necessario mantenere vecchia versione se gia' esiste nella cartella, o fare ritrasforntazione da granularita mista a singola della cube.
            End If

            ' For value type 10, the record's MXC is the marker idx that the ranking below gives
            ' top weight.
            MaxVal = 0
            If oStm.oDtb.DDv(k).typ = 10 Then MaxVal = .MXC
            oStm.oDtb.DDv(k).Dims.nrd = .nrd

            ' #####, per le cubi normali
            If oStm.oDtb.DDv(k).tenMode <= TensorTypeEnum.Unspecified Then ' ord dim - Questo e il vecchio sort delle dimensioni
                ' Non-tensor dimensions are sorted by absolute idx while keeping their sign, so
                ' {-30, 5, 12} becomes {5, 12, -30}. SortedList rejects duplicate keys, so two
                ' dimensions with the same absolute idx raise here.
                Dim s As New SortedList(Of Int32, Int32)
                For iDDv = 0 To .nrd - 1
                    s.Add(Math.Abs(.dms(iDDv)), .dms(iDDv))
                Next
                For iDDv = 0 To .nrd - 1
                    .dms(iDDv) = s.Values(iDDv)
                Next
            End If

            oStm.oDtb.DDv(k).BAR5filename = String.Concat(oStm.oDtb.pathDbNam, oStm.oDtb.DDv(k).tbl, ".bm5")

            ' Tensor cubes get one data and one header file name per map 0..MAPSnr0, in subfolders
            ' named "Map00000" and up.
            If oStm.oDtb.DDv(k).tenMode > TensorTypeEnum.Unspecified Then
                ReDim oStm.oDtb.DDv(k).MAPSfilenameD(oStm.oDtb.MAPSnr0), oStm.oDtb.DDv(k).MAPSfilenameH(oStm.oDtb.MAPSnr0)
                For iDDv = 0 To oStm.oDtb.MAPSnr0
                    oStm.oDtb.DDv(k).MAPSfilenameD(iDDv) = IO.Path.Combine(oStm.oDtb.pathDbNam, "Map" & iDDv.ToString("00000"), oStm.oDtb.DDv(k).tbl & ".bmD")
                    oStm.oDtb.DDv(k).MAPSfilenameH(iDDv) = IO.Path.Combine(oStm.oDtb.pathDbNam, "Map" & iDDv.ToString("00000"), oStm.oDtb.DDv(k).tbl & ".bmH")
                Next
            End If

            ' q(1) deve essere il time
            SaveMarker = .dms(0)
            ' After sorting, the first dimension is the time when its absolute idx matches one of
            ' DDe 1 to 10, and time then holds that idx.
            For iDDe = 1 To 10
                If oStm.oDtb.DDe(iDDe).idx = Math.Abs(SaveMarker) Then
                    oStm.oDtb.DDv(k).time = Math.Abs(SaveMarker)
                    Exit For
                End If
            Next

            ' Daily cubes use the DAY field layout, except that tensor daily cubes with absolute
            ' date indexes use fixed field counts.
            If oStm.oDtb.DDv(k).time = 7 Then
                If oStm.oDtb.DDv(k).tenMode > TensorTypeEnum.Unspecified Then
                    Select Case oStm.oDtb.BeXmlHDR.IdxRead
                        Case DateIdxTypeEnum.Absolute
                            oStm.oDtb.DDv(k).h_FLD_NR = 2400
                            oStm.oDtb.DDv(k).h_FLD_UB = 2399
                            oStm.oDtb.DDv(k).h_FLD_NR_bytes = 300
                            oStm.oDtb.DDv(k).h_FLD_UB_bytes = 299
                        Case DateIdxTypeEnum.Cardinal
                            oStm.oDtb.DDv(k).h_FLD_NR = oStm.oDtb.h_FLD_NR_DAY
                            oStm.oDtb.DDv(k).h_FLD_UB = oStm.oDtb.h_FLD_UB_DAY
                            oStm.oDtb.DDv(k).h_FLD_NR_bytes = oStm.oDtb.h_FLD_NR_bytes_DAY
                            oStm.oDtb.DDv(k).h_FLD_UB_bytes = oStm.oDtb.h_FLD_UB_bytes_DAY
                    End Select
                Else
                    oStm.oDtb.DDv(k).h_FLD_NR = oStm.oDtb.h_FLD_NR_DAY
                    oStm.oDtb.DDv(k).h_FLD_UB = oStm.oDtb.h_FLD_UB_DAY
                    oStm.oDtb.DDv(k).h_FLD_NR_bytes = oStm.oDtb.h_FLD_NR_bytes_DAY
                    oStm.oDtb.DDv(k).h_FLD_UB_bytes = oStm.oDtb.h_FLD_UB_bytes_DAY
                End If

            Else
                oStm.oDtb.DDv(k).h_FLD_NR = oStm.oDtb.h_FLD_NR
                oStm.oDtb.DDv(k).h_FLD_UB = oStm.oDtb.h_FLD_UB

                oStm.oDtb.DDv(k).h_FLD_NR_bytes = oStm.oDtb.h_FLD_NR_bytes
                oStm.oDtb.DDv(k).h_FLD_UB_bytes = oStm.oDtb.h_FLD_UB_bytes
            End If

            ' The record's 0-based dms become the cube's 1-based dms, with the possible time
            ' marker in the first slot.
            oStm.oDtb.DDv(k).Dims.dms(1) = SaveMarker

            For iDDv = 2 To .nrd
                oStm.oDtb.DDv(k).Dims.dms(iDDv) = .dms(iDDv - 1)
            Next
        End With
        ' ----------------------------------------------------------------------------
        ' V2.
        ' ----------------------------------------------------------------------------

        ' crea, per le cube e le unspecified, il vettore delle dmh
        If oStm.oDtb.DDv(k).tenMode > TensorTypeEnum.Unspecified Then
            ' Tensor cubes keep their stored order: the sign of each dms becomes isj, and dmh
            ' keeps the absolute idx.
            For iDDv = 1 To PrimeArrDim
                oStm.oDtb.DDv(k).Dims.isj(iDDv) = oStm.oDtb.DDv(k).Dims.dms(iDDv) < 0
                oStm.oDtb.DDv(k).Dims.dmh(iDDv) = Math.Abs(oStm.oDtb.DDv(k).Dims.dms(iDDv))
            Next
        Else
            ' determina le nonPrimes e le Prime
            If oStm.oDtb.DDv(k).time = 0 Then
                ' Same layout and ranking as GetVirtualCube. Without time, dmh copies dms; with
                ' time, the time marker moves to slot nrd and the rest shift left. Each slot is
                ' then weighted by dmx, else xMax, or 2000000000 for the marker idx.
                For iDDv = 1 To PrimeArrDim
                    oStm.oDtb.DDv(k).Dims.dmh(iDDv) = oStm.oDtb.DDv(k).Dims.dms(iDDv)
                Next
            Else
                'serve il dmh ordinato PRIME rispetto al CNJ
                oStm.oDtb.DDv(k).Dims.dmh(PrimeArrDim) = 0                                       '  Fine lista Prime
                For iDDv = 1 To PrimeArrDim - 1
                    oStm.oDtb.DDv(k).Dims.dmh(iDDv) = oStm.oDtb.DDv(k).Dims.dms(iDDv + 1)
                Next
                oStm.oDtb.DDv(k).Dims.dmh(oStm.oDtb.DDv(k).Dims.nrd) = SaveMarker
            End If

            If oStm.oDtb.DDv(k).time = 0 Then
                FinalTime = oStm.oDtb.DDv(k).Dims.nrd
            Else
                FinalTime = oStm.oDtb.DDv(k).Dims.nrd - 1
            End If
            MaxIdxOfAllNotPrimeDDe = 0
            For iDDv = 1 To FinalTime
                PrimeMirror(iDDv) = 0
                For iDDe = 1 To oStm.oDtb.DDeNr ' ne cerco una non prime
                    If oStm.oDtb.DDe(iDDe).idx = Math.Abs(oStm.oDtb.DDv(k).Dims.dmh(iDDv)) Then
                        PrimeMirror(iDDv) = oStm.oDtb.DDe(iDDe).dmx
                        If PrimeMirror(iDDv) = 0 Then
                            PrimeMirror(iDDv) = oStm.oDtb.DDe(iDDe).xMax
                        End If
                        NotPrimeMirror(iDDv) = oStm.oDtb.DDe(iDDe).idx
                        If oStm.oDtb.DDe(iDDe).idx > MaxIdxOfAllNotPrimeDDe Then
                            MaxIdxOfAllNotPrimeDDe = oStm.oDtb.DDe(iDDe).idx
                        End If
                        If MaxVal > 0 Then
                            If oStm.oDtb.DDe(iDDe).idx = MaxVal Then ' rubber
                                PrimeMirror(iDDv) = 2000000000
                            End If
                        End If
                        Exit For
                    End If
                Next
            Next

            ' srotolo nelle primes degradando di rango da sinistra verso destra
            If Not IsTransporter AndAlso MaxIdxOfAllNotPrimeDDe <> 0 Then
                ' Ranking is skipped for transporters and when no slot matched a DDe. Prime then
                ' stays all zeros, the regrouping writes nothing, and dmh keeps the unranked
                ' order.
                ElePass = 0
                Do Until ElePass = FinalTime
                    LastNotPrime = 0           'cerco il primo dim ordine piu' grande di tutta la riga 
                    For iDDv = 1 To FinalTime
                        If PrimeMirror(iDDv) > LastNotPrime Then
                            LastNotPrime = PrimeMirror(iDDv)
                        End If
                    Next
                    If oStm.oDtb.BeXmlHDR.DtbFirstVer <= 201 Then
                        For iDDv = 1 To FinalTime
                            If PrimeMirror(iDDv) = LastNotPrime Then
                                ElePass += 1
                                Prime(ElePass) = oStm.oDtb.DDv(k).Dims.dmh(iDDv)
                                PrimeMirror(iDDv) = 0      'per non levarmelo piu il massimo se ce ne sono vari uguali
                                Exit For            'elimino la prima e' sufficente se dopo vado in ordine di idx
                            End If
                        Next
                    Else
                        For c = 1 To MaxIdxOfAllNotPrimeDDe
                            For iDDv = 1 To FinalTime
                                If PrimeMirror(iDDv) = LastNotPrime AndAlso
                                        NotPrimeMirror(iDDv) = c Then
                                    ElePass += 1
                                    Prime(ElePass) = oStm.oDtb.DDv(k).Dims.dmh(iDDv)
                                    PrimeMirror(iDDv) = 0      'per non levarmelo piu il massimo se ce ne sono vari uguali
                                    Exit For            'elimino la prima e' sufficente se dopo vado in ordine di idx
                                End If
                            Next
                            If ElePass = FinalTime Then Exit For
                        Next
                    End If

                Loop
            End If

            ' cosi sono ordinate, le DDe prime e poi le non prime sono ordinate
            ElePass = 0
            ' Negative entries move first, then positive ones, and the sign becomes isj, as in
            ' GetVirtualCube.
            For iDDv = 1 To FinalTime
                If Prime(iDDv) < 0 Then
                    ElePass += 1
                    oStm.oDtb.DDv(k).Dims.dmh(ElePass) = Prime(iDDv)
                End If
            Next
            For iDDv = 1 To FinalTime
                If Prime(iDDv) > 0 Then
                    ElePass += 1
                    oStm.oDtb.DDv(k).Dims.dmh(ElePass) = Prime(iDDv)
                End If
            Next

            For iDDv = 1 To FinalTime
                If oStm.oDtb.DDv(k).Dims.dmh(iDDv) < 0 Then
                    oStm.oDtb.DDv(k).Dims.isj(iDDv) = True
                    oStm.oDtb.DDv(k).Dims.dmh(iDDv) = Math.Abs(oStm.oDtb.DDv(k).Dims.dmh(iDDv))
                End If
            Next
        End If

        ' EntTbl is built on first need, and each dmh idx is then mapped to its DDe position.
        If IsNothing(oStm.oDtb.EntTbl) Then
            EntTblSet(oStm)
        End If
        For iDDv = 1 To oStm.oDtb.DDv(k).Dims.nrd
            oStm.oDtb.DDv(k).Dims.DDe(iDDv) = oStm.oDtb.EntTbl(oStm.oDtb.DDv(k).Dims.dmh(iDDv))
        Next

    End Sub

    ''' <summary>
    ''' Derives conjoint data for all loaded cubes after DDramV1. It counts the isj slots (at least
    ''' 1), finds the conjoint index by name, and fills raw sizes and position multipliers in dmk.
    ''' Periods per year and productive period follow, then conjoint dimensions (DDramJdmh), the idx
    ''' groups (HDDv) and the tensor lookup dictionaries. Finally, an Absolute date index setting is
    ''' changed to Cardinal and saved when no tensor cube has DDe 7 as its time.
    ''' </summary>
    Public Sub DDramV2(ByVal oStm As oStmType)

        Dim iDDv, iDDe, k As Int16
        ' strutture sparse.	in dmk bar	ontiene i moltiplicatori di questa dimensione (tangente nel punto alla curva e' come una costante rispetto alla posizione
        Dim HereEstList As String

        ' Qui mancano le incongruenze di Valet.. come ad es. ng-001-nam che e' case dypend dimensione e ritorna una dimensione diversa
        ' per identificare l'errore in latenza.

        For k = 1 To oStm.oDtb.DDvNr
            Dim nrJ As Int16 = 0
            For iDDv = 1 To oStm.oDtb.DDv(k).Dims.nrd
                If oStm.oDtb.DDv(k).Dims.isj(iDDv) Then nrJ += 1
            Next
            oStm.oDtb.DDv(k).Dims.nrj = Math.Max(1, nrJ)
        Next

        ' The conjoint is matched by trimmed name against GetCnjNam's result. Cubes without isj
        ' slots get an empty name and keep their CNJ. Tensor version 1 cubes also pass the DDj to
        ' their BAR5TEN.
        For k = 1 To oStm.oDtb.DDvNr
            HereEstList = GetCnjNam(oStm, oStm.oDtb.DDv(k))
            If HereEstList <> "" Then
                For i = 1 To oStm.oDtb.DDjNr
                    If Trim(oStm.oDtb.DDj(i).nam) = Trim(HereEstList) Then
                        oStm.oDtb.DDv(k).CNJ = i

                        If oStm.oDtb.DDv(k).tenMode > TensorTypeEnum.Unspecified AndAlso oStm.oDtb.DDv(k).ver = 1 AndAlso
                            Not IsNothing(oStm.oDtb.DDv(k).BAR5TEN) Then
                            oStm.oDtb.DDv(k).BAR5TEN.tenDDj = oStm.oDtb.DDj(i)
                        End If

                    End If
                Next
            End If
        Next

        ' Raw sizes fill at least 32 slots, with 1 where dmh is empty; the products below read
        ' them.
        For k = 1 To oStm.oDtb.DDvNr
            Dim dmhMax = Math.Max(32S, oStm.oDtb.DDv(k).Dims.nrd)
            For iDDv = 1 To dmhMax   '32       ' <= nrd
                oStm.oDtb.DDv(k).Dims.dmk(iDDv) = 1
                If oStm.oDtb.DDv(k).Dims.dmh(iDDv) > 0 Then
                    For i = 1 To oStm.oDtb.DDeNr
                        If oStm.oDtb.DDe(i).idx = oStm.oDtb.DDv(k).Dims.dmh(iDDv) Then
                            oStm.oDtb.DDv(k).Dims.dmk(iDDv) = oStm.oDtb.DDe(i).dmx ' dmk cte e' lo calcolo piu' vavnti
                        End If
                    Next
                End If ' moltipl dei dmk calcolato al termine serve per la grandezza del cnj in byte.
            Next
        Next

        ' serve per 									cube rettangolari con prototipo
        For k = 1 To oStm.oDtb.DDvNr
            ' Same multiplier rules as GetVirtualCube. The old layout needs both no conjoint and
            ' no tensor mode; every other cube multiplies keys and pkeys separately. An overflow
            ' zeroes the affected multipliers.
            If Not oStm.oDtb.DDv(k).IsRubberCube AndAlso
                (oStm.oDtb.DDv(k).prot <= 0 OrElse
                    oStm.oDtb.DDv(k).time <> 0) Then

                If oStm.oDtb.DDv(k).CNJ = 0 AndAlso oStm.oDtb.DDv(k).tenMode = TensorTypeEnum.Unspecified Then '  vecchio tipo
                    oStm.oDtb.DDv(k).Dims.dmk(1) = 1
                    Try
                        For iDDv = oStm.oDtb.DDv(k).Dims.nrd To 2 Step -1
                            oStm.oDtb.DDv(k).Dims.dmk(iDDv) = 1
                            If iDDv > 1 Then
                                For y = 2 To iDDv - 1
                                    oStm.oDtb.DDv(k).Dims.dmk(iDDv) *= oStm.oDtb.DDv(k).Dims.dmk(y)
                                Next y
                            End If
                        Next
                    Catch ex As Exception
                        For iDDv = oStm.oDtb.DDv(k).Dims.nrd To 2 Step -1
                            oStm.oDtb.DDv(k).Dims.dmk(iDDv) = 0
                        Next
                    End Try
                Else
                    Try
                        For iDDv = oStm.oDtb.DDv(k).Dims.nrd To 1 Step -1
                            If Not oStm.oDtb.DDv(k).Dims.isj(iDDv) Then ' key
                                ' strutt fissate per cubi estese e key
                                oStm.oDtb.DDv(k).Dims.dmk(iDDv) = 1
                                If iDDv > 1 Then
                                    For y = 1 To iDDv - 1
                                        If Not oStm.oDtb.DDv(k).Dims.isj(y) Then
                                            oStm.oDtb.DDv(k).Dims.dmk(iDDv) *= oStm.oDtb.DDv(k).Dims.dmk(y)
                                        End If
                                    Next y
                                End If
                            Else ' pkey
                                ' strutt fissate per cubi estese e key
                                oStm.oDtb.DDv(k).Dims.dmk(iDDv) = 1
                                If iDDv > 1 Then
                                    For y = 1 To iDDv - 1
                                        If oStm.oDtb.DDv(k).Dims.isj(y) Then
                                            oStm.oDtb.DDv(k).Dims.dmk(iDDv) *= oStm.oDtb.DDv(k).Dims.dmk(y)
                                        End If
                                    Next y
                                End If

                            End If

                        Next iDDv
                    Catch ex As Exception
                        For iDDv = oStm.oDtb.DDv(k).Dims.nrd To 1 Step -1
                            oStm.oDtb.DDv(k).Dims.dmk(iDDv) = 0
                        Next
                    End Try
                End If
            End If
        Next

        ' For cubes with time, the productive period is the last slot's multiplier; tensor cubes
        ' use 1 instead.
        For k = 1 To oStm.oDtb.DDvNr
            If oStm.oDtb.DDv(k).time > 0 Then
                iDDe = oStm.oDtb.DDe(oStm.oDtb.DDv(k).time).nrPyear
                oStm.oDtb.DDv(k).nrPyear = iDDe
                Try
                    If oStm.oDtb.DDv(k).tenMode = TensorTypeEnum.Unspecified Then
                        oStm.oDtb.DDv(k).pperiod = oStm.oDtb.DDv(k).Dims.dmk(oStm.oDtb.DDv(k).Dims.nrd)    ' periodo produttivo della cube.
                    Else
                        oStm.oDtb.DDv(k).pperiod = 1  'non serve.
                    End If
                Catch ex As Exception
                    oStm.oDtb.DDv(k).pperiod = 0
                End Try
            End If
        Next

        DDramJdmh(oStm)

        ' Crea dei vettori a dimensione di scope per facilitare testing e scansioni del vettoriali.
        DDramV2HDDv(oStm.oDtb)
        For k = 1 To oStm.oDtb.DDvNr
            ' Each tensor cube idx gets one dictionary per map, keyed by UInt32 arrays, with a
            ' comparer chosen by nrd_J from 1 to 4. Any other nrd_J leaves that map's slot
            ' Nothing, and an idx already present is not rebuilt.
            If oStm.oDtb.DDv(k).tenMode > TensorTypeEnum.Unspecified AndAlso
                Not oStm.oDtb.HtenDICS.ContainsKey(oStm.oDtb.DDv(k).idx) Then
                Dim DDv = oStm.oDtb.DDv(k)
                Dim l_MultiMapDic(oStm.oDtb.MAPSnr0) As Dictionary(Of UInt32(), UInt32)
                For i As Int16 = 0 To oStm.oDtb.MAPSnr0
                    Select Case oStm.oDtb.DDv(k).Dims.nrd_J
                        Case = 1
                            l_MultiMapDic(i) = New Dictionary(Of UInt32(), UInt32)(New BoxEqualityComparerJ1(DDv.Dims.nrd))
                        Case = 2
                            l_MultiMapDic(i) = New Dictionary(Of UInt32(), UInt32)(New BoxEqualityComparerJ2(DDv.Dims.nrd))
                        Case = 3
                            l_MultiMapDic(i) = New Dictionary(Of UInt32(), UInt32)(New BoxEqualityComparerJ3(DDv.Dims.nrd))
                        Case = 4
                            l_MultiMapDic(i) = New Dictionary(Of UInt32(), UInt32)(New BoxEqualityComparerJ4(DDv.Dims.nrd))
                    End Select
                Next

                oStm.oDtb.HtenDICS.Add(DDv.idx, l_MultiMapDic)
            End If

        Next
        ' Absolute date indexes are kept only if a tensor cube uses DDe 7 as its time. Otherwise
        ' the header switches to Cardinal and is saved at once.
        If oStm.oDtb.BeXmlHDR.IdxRead = DateIdxTypeEnum.Absolute Then
            Dim LogicalAbsolute As Boolean = False
            For k = 1 To oStm.oDtb.DDvNr
                If oStm.oDtb.DDv(k).tenMode > TensorTypeEnum.Unspecified AndAlso oStm.oDtb.DDv(k).time = 7 Then
                    LogicalAbsolute = True
                    Exit For
                End If
            Next
            If Not LogicalAbsolute Then
                oStm.oDtb.BeXmlHDR.IdxRead = DateIdxTypeEnum.Cardinal
                oStm.oDtb.BeDDheaderSerialize()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Groups cube versions by idx in DDv slot order, so each list holds its versions in slot
    ''' order; a version already in a list is not added twice. The dictionary is replaced rather
    ''' than cleared.
    ''' </summary>
    Private Sub DDramV2HDDv(ByVal oDtb As oDtbType)
        ' Sorrogate key for oDtb.HDDv is (dd0000.idx)
        oDtb.HDDv = New Dictionary(Of Integer, List(Of DDvType))
        Dim k As Int16
        For k = 1 To oDtb.DDvNr
            If Not oDtb.HDDv.ContainsKey(oDtb.DDv(k).idx) Then
                Dim DDvLst As New List(Of DDvType)
                DDvLst.Add(oDtb.DDv(k))
                oDtb.HDDv.Add(oDtb.DDv(k).idx, DDvLst)

            Else
                If Not oDtb.HDDv(oDtb.DDv(k).idx).Contains(oDtb.DDv(k)) Then
                    oDtb.HDDv(oDtb.DDv(k).idx).Add(oDtb.DDv(k))
                End If
            End If

        Next
    End Sub


    ''' <summary>
    ''' SizeLOG adds log10(items + 1) over the dimensions, so 99 and 999 items give 2 + 3 = 5; a
    ''' failure sets Double.MaxValue. SizeLNG multiplies item counts, so 1000 and 500 give 500000.
    ''' Once the running product is above 9223372036.854776, it is set to Int64.MaxValue instead of
    ''' multiplied, and a failure also gives Int64.MaxValue. Dimensions with DDe 0 are left out of
    ''' both.
    ''' </summary>
    Public Sub DDramV3(ByVal oDtb As oDtbType)
        ' size log e lng 
        Dim Log As Double
        Dim Lng As Int64
        Dim k, ind As Int16
        For k = 1 To oDtb.DDvNr
            Log = 0.00
            For ind = 1 To oDtb.DDv(k).Dims.nrd
                Try
                    If oDtb.DDv(k).Dims.DDe(ind) > 0 Then
                        Log += Math.Log10(oDtb.ENT(oDtb.DDv(k).Dims.DDe(ind)).GetItemNr + 1)
                    End If
                Catch ex As Exception
                    Log = Double.MaxValue
                    Exit For
                End Try
            Next

            oDtb.DDv(k).SizeLOG = Log
        Next

        For k = 1 To oDtb.DDvNr
            Lng = 1
            For ind = 1 To oDtb.DDv(k).Dims.nrd
                Try
                    If oDtb.DDv(k).Dims.DDe(ind) > 0 Then
                        If Lng > 9223372036.854776 Then
                            Lng = Int64.MaxValue
                        Else
                            Lng *= oDtb.ENT(oDtb.DDv(k).Dims.DDe(ind)).GetItemNr
                        End If
                    End If
                Catch ex As Exception
                    Lng = Int64.MaxValue
                    Exit For
                End Try
            Next

            oDtb.DDv(k).SizeLNG = Lng
        Next
    End Sub


    ''' <summary>
    ''' Marks the biggest version of each idx group and indexes it two ways. DDvBiggestByIdx keeps
    ''' the full GetBiggestDDvByIdx result. DDvBiggestByNam maps each cube name to the biggest slot
    ''' of the group that the first version with that name belongs to. HDDv must exist or be rebuilt
    ''' through ResetHDDv, and SizeLOG must be current.
    ''' </summary>
    Public Sub DDramV4(ByVal oDtb As oDtbType, ByVal ResetHDDv As Boolean)

        If ResetHDDv Then
            DDramV2HDDv(oDtb)
        End If

        Dim iDDv As Int16
        ' resetto iBiggest

        For iDDv = 1 To oDtb.DDvNr
            oDtb.DDv(iDDv).iBiggest = False
        Next


        ' Salvo nel dictionary i BIGGEST DDVs
        oDtb.DDvBiggestByIdx = New Dictionary(Of Integer, TypedPairFast(Of Int16, Boolean))
        For Each index In oDtb.HDDv.Keys
            oDtb.DDvBiggestByIdx.Add(index, GetBiggestDDvByIdx(oDtb, index))
            oDtb.DDv(oDtb.DDvBiggestByIdx((index)).First).iBiggest = True
        Next

        Dim dic As New Dictionary(Of String, Integer)

        ' scopic 
        For iDDv = 1 To oDtb.DDvNr
            If Not dic.ContainsKey(oDtb.DDv(iDDv).nam) Then
                dic.Add(oDtb.DDv(iDDv).nam, oDtb.DDv(iDDv).idx)
            End If
        Next

        oDtb.DDvBiggestByNam = New Dictionary(Of String, Int16)
        For Each nam In dic.Keys
            oDtb.DDvBiggestByNam.Add(nam, oDtb.DDvBiggestByIdx(dic((nam))).First)
        Next

    End Sub

    ''' <summary>
    ''' Computes loaded periods for the biggest version of each group, or only for ThisHDDv when it
    ''' is non-zero; a value of 0 also replaces HDDVLoadedPeriods. One thread runs per group and is
    ''' joined only when WaitForJoin is set. DDvBiggestByIdx must already hold each group, and
    ''' failures are ignored.
    ''' </summary>
    Public Sub DDramV5(ByVal oDtb As oDtbType, ByVal ThisHDDv As Integer, ByVal WaitForJoin As Boolean)
        ' Gestione dei periodi di ogni cubo 28/06/2016
        ' Questa routine richiede il peso del DbNam!!
        Try

            If ThisHDDv = 0 Then
                oDtb.HDDVLoadedPeriods = New Dictionary(Of Integer, CubesLoadedPeriodsType)
            End If

            Dim l_oEntThreads As Thread
            Dim L_oEntThdList As New List(Of Thread)
            For Each index In oDtb.HDDv.Keys
                If ThisHDDv = 0 OrElse ThisHDDv = index Then
                    Dim oDDvThread As New THREADS.BAR5PeriodsThreadClass(oDtb, oDtb.DDv(oDtb.DDvBiggestByIdx(index).First))
                    l_oEntThreads = New Thread(AddressOf oDDvThread.BAR5PeriodsSet)
                    L_oEntThdList.Add(l_oEntThreads)
                    l_oEntThreads.Start()
                End If
            Next

            If WaitForJoin Then

                For Each l_oEntThreads In L_oEntThdList
                    l_oEntThreads.Join()
                Next

            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Runs the second initialization phase of every tensor cube; DD_Open calls it after cube
    ''' loading.
    ''' </summary>
    Public Sub DDramV6ten(ByVal oDtb As oDtbType)
        ' solo per vettoriali
        Dim k As Int16

        For k = 1 To oDtb.DDvNr
            If oDtb.DDv(k).tenMode > TensorTypeEnum.Unspecified Then
                oDtb.DDv(k).BAR5TEN.InitializePhase2()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Chooses the session index order of entity i from its srt code: 1 sorts by code, 2 by
    ''' description, and any other value by idx.
    ''' </summary>
    Public Sub ENTindex(ByVal oStm As oStmType, ByVal i As Int16)


        Select Case oStm.oDtb.DDe(i).srt
            Case 1
                oStm.SessionDTB.oEnt(i).Index = ENTindexEnum.cod
            Case 2
                oStm.SessionDTB.oEnt(i).Index = ENTindexEnum.des
            Case Else
                oStm.SessionDTB.oEnt(i).Index = ENTindexEnum.idx
        End Select

    End Sub

    ''' <summary>
    ''' Refreshes xMin, xMax and ItemNr of one DDe (wDDe &gt; 0) or of all, persisting only when min
    ''' or max changed; read-only databases are skipped. With AllowIdxMaxToZero False, the entity
    ''' resets its bounds in the mode used while loading. With True, matched by the RuleResetMarker
    ''' case, it resets in the mode that can shrink xMax, and Dirty is cleared when the entity ends
    ''' with IdxMax 0. Both ByRef arguments stay unchanged.
    ''' </summary>
    Public Sub SetDDeXmax(ByVal oStm As oStmType, ByRef wDDe As Int16, Optional ByRef AllowIdxMaxToZero As Boolean = False)
        ' imposta il parametro xMin e xMax della DDe corrente

        Dim RuleResetMarker As Boolean = True
        If oStm.oDtb.secDTBro Then Exit Sub
        Dim DDeINI, DDeLIM, iDDe As Int16
        Dim MinVal, MaxVal As Int32


        If wDDe > 0 Then
            DDeINI = wDDe
            DDeLIM = wDDe
        Else
            DDeINI = 1
            DDeLIM = oStm.oDtb.DDeNr
        End If
        For iDDe = DDeINI To DDeLIM
            MinVal = oStm.oDtb.DDe(iDDe).xMin
            MaxVal = oStm.oDtb.DDe(iDDe).xMax

            Select Case AllowIdxMaxToZero
                Case False ' viene chiamata in caricamento in cui si tiene conto solo della dipendenza incrementale di Xmax, senza provocare nuove interrelazioni.  
                    oStm.oDtb.ENT(iDDe).ResetIdxMinMax(True, False)
                    oStm.oDtb.DDe(iDDe).xMin = oStm.oDtb.ENT(iDDe).IdxMin
                    oStm.oDtb.DDe(iDDe).xMax = oStm.oDtb.ENT(iDDe).IdxMax
                    oStm.oDtb.DDe(iDDe).ItemNr = oStm.oDtb.ENT(iDDe).GetItemNr()

                    If MinVal = oStm.oDtb.ENT(iDDe).IdxMin And MaxVal = oStm.oDtb.ENT(iDDe).IdxMax Then Continue For

                    BEng_DB.BeMaintain_DDe(oStm, "edit", iDDe, 0)

                Case RuleResetMarker ' questo permette un shrink del xMax, -DDe10PrjPROTdmx, e attivazione del marker
                    ' Attento non e' robusto verso le propagaazioni remote. se si cambiano viaj, e si vuole reinizializzare le relazioni/marker a PROT
                    oStm.oDtb.ENT(iDDe).ResetIdxMinMax(True, True) ' se e' in prot, fa un resetmaker che non tornera' a meno che non si tracci la variazione
                    ' e si consumi due spazi memoria (iDDe, Oggetto)               ' in entita'. (possibile overhead in threading ). Valuutare in futuro
                    If oStm.oDtb.DDe(iDDe).Dirty And oStm.oDtb.ENT(iDDe).IdxMax = 0 Then
                        ' se con questo nuovo meccanismo non c'e' piu', il dirty e' stato resettato a escludere qualcosa che era stato incluso al di fuori delle ente, triggerando un shrink.
                        ' il nuovo meccamimso triggera anche il proprio grow, e in presenza degli automatismi shrink segue immediatamente un grow, invalidando automaticamente il segnale.
                        ' In questo modo volutamente si rimane in sync (ottimale questo precendere, con il meccanismo SLK_ renewtype).
                        oStm.oDtb.DDe(iDDe).Dirty = False
                    End If

                    oStm.oDtb.DDe(iDDe).xMin = oStm.oDtb.ENT(iDDe).IdxMin
                    oStm.oDtb.DDe(iDDe).xMax = oStm.oDtb.ENT(iDDe).IdxMax
                    oStm.oDtb.DDe(iDDe).ItemNr = oStm.oDtb.ENT(iDDe).GetItemNr()

                    If MinVal = oStm.oDtb.ENT(iDDe).IdxMin And MaxVal = oStm.oDtb.ENT(iDDe).IdxMax Then Continue For

                    BEng_DB.BeMaintain_DDe(oStm, "edit", iDDe, 0)

            End Select

        Next

    End Sub

    ''' <summary>
    ''' Builds the name of the conjoint a cube uses. Tensor cubes return an empty name for versions
    ''' above 1 or when they have no conjoint dimensions; otherwise the names of the dimensions
    ''' after nrd_H are joined. Other cubes join the 4-character names of the DDe found among their
    ''' isj slots, in DDe position order. GetCnjNamDo then normalizes the result into the form
    ''' DDramV2 matches against DDj names.
    ''' </summary>
    Public Function GetCnjNam(ByVal oStm As oStmType, ByVal oDDv As DDvType) As String

        Dim i, k As Int16
        Dim amb As Int16
        Dim It As String = String.Empty      ' 18 sono lunghi i codici di tutte le 28
        If oDDv.tenMode > TensorTypeEnum.Unspecified Then
            If oDDv.ver > 1 Then Return It
            If oDDv.Dims.nrd_J < 1 Then Return It
            If oDDv.Dims.nrd_H >= 0 Then
                For i = oDDv.Dims.nrd_H + 1 To oDDv.Dims.nrd
                    amb = oDDv.Dims.DDe(i)
                    It = It & oStm.oDtb.DDe(amb).nam
                Next
            End If
        Else ' cube vere e proprie
            For amb = 1 To oStm.oDtb.DDeNr  ' si potrebbe cercare nelle 100 card anziche nelle 3000, anche sfruttando il fatto di essere ordinate.
                For k = 1 To oDDv.Dims.nrd
                    If oDDv.Dims.isj(k) And oDDv.Dims.dmh(k) = oStm.oDtb.DDe(amb).idx Then
                        It = It & oStm.oDtb.DDe(amb).nam
                        Exit For
                    End If
                Next
            Next
        End If
        'same code as the caller of this function is using
        Return GetCnjNamDo(oStm.oDtb, oDDv.tenMode, It, False)

    End Function

    ''' <summary>
    ''' Normalizes a conjoint name. Tensor names get a trailing #. Otherwise each 4-character chunk
    ''' is matched to a DDe name, and the matches are rejoined in ascending idx order. Example:
    ''' "BBBBAAAA" with AAAA idx 12 and BBBB idx 30 becomes "AAAABBBB", and IsChanged turns True.
    ''' Unmatched chunks are dropped, and when nothing matches the result is Nothing. A repeated
    ''' chunk raises on the duplicate key, and On Error Resume Next carries on without it.
    ''' </summary>
    Public Function GetCnjNamDo(ByVal HereDtb As oDtbType, ByVal tenMode As Int16, ByVal OldName As String, Optional ByRef IsChanged As Boolean = False) As String

        On Error Resume Next
        If tenMode > TensorTypeEnum.Unspecified Then
            Return OldName & "#"
        Else
            Dim it As String
            Dim sortedList As New SortedList(Of Integer, String)
            For i As Int16 = 1 To Len(OldName) Step 4 ' 4 shift
                For amb As Int16 = 1 To HereDtb.DDeNr  ' si potrebbe cercare nelle 100 card anziche nelle 3000, anche sfruttando il fatto di essere ordinate.
                    If HereDtb.DDe(amb).nam = Mid$(OldName, i, 4) Then
                        sortedList.Add(HereDtb.DDe(amb).idx, HereDtb.DDe(amb).nam)
                    End If
                Next
            Next
            For i As Int16 = 0 To CShort(sortedList.Count - 1)
                it += sortedList.Values(i)
            Next

            If it <> OldName Then
                IsChanged = True
            End If

            Return it
        End If
    End Function

    ''' <summary>
    ''' Turns a conjoint's 4-character name chunks into a readable list of labels: "AAAABBBB" with
    ''' labels Product and Customer gives "{Product} {Customer}". Chunks are compared trimmed, and a
    ''' database without conjoints returns an empty string.
    ''' </summary>
    Public Function GetCnjExtendedName(ByVal oDtb As oDtbType, ByVal wDDj As Int32) As String

        On Error Resume Next
        Dim i, k As Int32
        Dim r, Namej, nameret As String

        nameret = ""
        If oDtb.DDjNr = 0 Then Return nameret

        Namej = Trim(oDtb.DDj(wDDj).nam)

        r = ""
        nameret = ""
        For i = 1 To Len(Namej) Step 4
            r = Mid(Namej, i, 4)

            For k = 1 To oDtb.DDeNr  ' si potrebbe cercare nelle 100 card anziche nelle 3000, anche sfruttando il fatto di essere ordinate.
                If Trim(oDtb.DDe(k).nam) = Trim(r) Then
                    nameret = nameret & " {" & Trim(oDtb.DDe(k).est) & "}"
                End If
            Next
        Next
        nameret = Trim(nameret)
        Return nameret

    End Function

    ''' <summary>
    ''' Returns the slot of the version named nam with the largest SizeLOG, or 0 when no version has
    ''' that name. Ties keep the earlier slot, and while the best SizeLOG is 0 any later version
    ''' replaces it.
    ''' </summary>
    Public Function GetBiggestDDvByNam(ByVal oDtb As oDtbType, ByVal nam As String) As Int16
        ' objects arent oDtb.DDv, obviously.
        Dim i As Int16
        Dim SizeLOG As Double = 0.0
        Dim Returned As Int16 = 0
        For i = 1 To oDtb.DDvNr
            If oDtb.DDv(i).nam = nam Then
                If SizeLOG = 0 Or
                    SizeLOG < oDtb.DDv(i).SizeLOG Then
                    SizeLOG = oDtb.DDv(i).SizeLOG

                    Returned = i
                End If
            End If
        Next
        Return Returned
    End Function

    ''' <summary>
    ''' First holds the slot of the biggest version of idx, chosen by SizeLOG as in
    ''' GetBiggestDDvByNam. Second tells whether every other version in the group can be served by
    ''' the biggest. Each of its dimensions must be one of the biggest's dimensions, or the more
    ''' side of a relationship whose less side is one of them. Example: a biggest version over
    ''' product and month covers a version over brand and month when a relationship has product on
    ''' its less side and brand on its more side. HDDv and EntTbl must be built, and an exception
    ''' leaves Second True.
    ''' </summary>
    Public Function GetBiggestDDvByIdx(ByVal oDtb As oDtbType, ByVal idx As Integer) As TypedPairFast(Of Int16, Boolean)
        ' objects arent oDtb.DDv, obviously.
        Dim i As Int16
        Dim SizeLOG As Double = 0.0
        Dim returned As New TypedPairFast(Of Int16, Boolean)
        For i = 1 To oDtb.DDvNr
            If oDtb.DDv(i).idx = idx Then
                If SizeLOG = 0 Or
                    SizeLOG < oDtb.DDv(i).SizeLOG Then
                    SizeLOG = oDtb.DDv(i).SizeLOG

                    returned.First = i
                End If
            End If
        Next
        returned.Second = True ' is the card applicable
        ' here I test the cube card to see if it applies to other cubes.
        Try
            Dim BiggestDDv = oDtb.DDv(returned.First)
            Dim Biggestnrd As Short = BiggestDDv.Dims.nrd
            Dim BiggestDDe = BiggestDDv.Dims.DDe
            For Each otherDDv In oDtb.HDDv((idx))
                If otherDDv.iDDv <> BiggestDDv.iDDv Then
                    Dim otherNrd As Short = otherDDv.Dims.nrd
                    Dim otherDDe = otherDDv.Dims.DDe
                    For otherDimIdx As Int16 = 1 To otherNrd
                        Dim found As Boolean = False
                        For BiggestDimIdx As Int16 = 1 To Biggestnrd
                            If otherDDe(otherDimIdx) = BiggestDDe(BiggestDimIdx) Then
                                found = True
                                Exit For
                            End If
                        Next
                        If Not found Then
                            For j As Int16 = 1 To Biggestnrd
                                For k As Int16 = 1 To oDtb.DDrNr
                                    If oDtb.EntTbl(oDtb.DDr(k).idxl) = BiggestDDe(j) AndAlso
                                        oDtb.EntTbl(oDtb.DDr(k).idxm) = otherDDe(otherDimIdx) Then
                                        found = True
                                        Exit For
                                    End If
                                Next
                            Next
                        End If
                        If Not found Then
                            returned.Second = False
                            Exit For
                        End If

                    Next
                    If Not returned.Second Then
                        Exit For
                    End If

                End If
            Next

        Catch ex As Exception
            returned.Second = True
        End Try

        Return returned
    End Function

End Module
