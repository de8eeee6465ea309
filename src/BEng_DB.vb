' Keeps the engine's shared database state, sizes each DDe of a database, and picks an engine bit
' width for each DDv and DDj built on those DDe. SetMaxItemNr gathers the DDv, the DDe they use
' and the DDj that share those DDe. It seeds a dictionary with Int32.MaxValue for every DDe and
' has SetMaxItemNrCUR or SetMaxItemNrMAX fill it. It then multiplies the counts per DDv and per
' DDj and chooses EB1, EB2 or EB3 by comparing each product with H_ENG_064 and H_ENG_128. With
' ApplyToDDe it writes counts and bits into the in-memory definitions and their XML records,
' serializes them and reloads the DDv list; otherwise it only builds estimate text.
Option Strict On
Option Explicit On

Imports BoardSharedStructures
Imports TYPES_DB
Imports COMMON_TYPES_NET
Imports COMMON_TYPES_D

Partial Public Module BEng_DB
    ' Header keys deliverables
    ' 10 : estensione .bmd 
    Public Const bm1Version As Short = 740
    Public Const DTB_LAST_UPDATE As Short = 6                                         ' finito agg da {Ver: 730}
    Public Const bmdVersion As Short = 10
    Public Const bm2Version As Short = 2
    Public Const K_ARR As Short = 30000
    Public pathBASE As String
    Public pathTEMP As String
    Public Const DTBext As String = ".hbmp"
    Public Const K_BM As String = ".bm"
    Public Const DbName As String = "bm1Hdr.dat"
    Public Const DbStoryXML As String = "bm1Story.xml"
    Public Const BLOBext As String = ".bmb"
    Public DTBsSecurity As Dictionary(Of String, String)
    Public DTBsLanguage As Dictionary(Of String, String)
    Public DTBsDisabled As Dictionary(Of String, Boolean)
    Public DTBsFolderProfiles As Dictionary(Of String, List(Of Guid))
    Public CRW As CRW_01.CrwType
    Public CRWscanning As Boolean
    Public RowsLimit As Integer
    Public oStmMain As New oStmType
    Public oUsrMain As New oUsrType
    Public DtbList As New List(Of String)
    ''' <summary>
    ''' Keys are compared ignoring case under the invariant culture, so names that differ only in
    ''' letter case reach the same entry.
    ''' </summary>
    Public DTBs As New Dictionary(Of String, oDtbType)(StringComparer.InvariantCultureIgnoreCase)
    Private SecurityActiveSetting As Boolean = False
    ' True only on the thread that defines the security database's own entities and cubes, which
    ' sees security off while other requests keep their checks.
    <ThreadStatic()> Public SecurityOffOnThisThread As Boolean
    ''' <summary>
    ''' Reading gives True only when the shared setting is on and the current thread has not
    ''' switched security off. Writing changes only the shared setting, so each thread keeps its own
    ''' SecurityOffOnThisThread value.
    ''' </summary>
    Public Property DTBsSecurityActive As Boolean
        Get
            Return SecurityActiveSetting AndAlso Not SecurityOffOnThisThread
        End Get
        Set(value As Boolean)
            SecurityActiveSetting = value
        End Set
    End Property
    Public DTBSecurityActive As New List(Of String)
    ''' <summary>
    ''' Case-insensitive set: an entry added once also matches later lookups written in another
    ''' letter case.
    ''' </summary>
    Public MkFolderListDone As New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
    ''' <summary>
    ''' H_ENG_064 and H_ENG_128 are the product thresholds used below: a product above H_ENG_064
    ''' gives EB2 and above H_ENG_128 gives EB3. H_ENG_128 lies just under Decimal.MaxValue.
    ''' </summary>
    Public Const H_ENG_128 As Decimal = 79000000000000000000000000000D
    Public Const H_ENG_064 As Decimal = 1000000000000000000D

#Region "Private "
    ''' <summary>
    ''' Fills DDeDmxCalc from current sizes. For each dimension entry of each listed DDv it takes
    ''' the first DDe whose idx equals the absolute dms value. It records that DDe's dmx if set;
    ''' otherwise BeDD_LoadPeriodsDmx for idx up to 10, or xMax times MaxItemNrMultiplier rounded
    ''' up.
    ''' </summary>
    Private Sub SetMaxItemNrCUR(oDtb As oDtbType, DDvList As List(Of DDvType), MaxItemNrMultiplier As Single, DDeDmxCalc As Dictionary(Of DDeType, Integer))
        For Each DDv As DDvType In DDvList
            For ii As Short = 1 To DDv.Dims.nrd
                For iDDe As Short = 1 To oDtb.DDeNr
                    If Math.Abs(DDv.Dims.dms(ii)) = oDtb.DDe(iDDe).idx Then
                        ' Leaving the DDe search here writes nothing, so a DDe with xMax of zero
                        ' or less keeps the caller's Int32.MaxValue seed.
                        If oDtb.DDe(iDDe).xMax <= 0 Then Exit For
                        If oDtb.DDe(iDDe).dmx = 0 Then
                            If oDtb.DDe(iDDe).idx <= 10 Then
                                DDeDmxCalc(oDtb.DDe(iDDe)) = BeDD_LoadPeriodsDmx(iDDe)
                            Else
                                ' Rounds up with headroom. Below 100, the leading digit plus one
                                ' is tripled: 7 gives 1*(7+1)*3 = 24, and 45 gives 10*(4+1)*3 =
                                ' 150. From 100 up, two significant digits are kept and the second
                                ' is raised by one: 1234 gives 100*(12+1) = 1300.
                                Dim MaxItemNr As Integer = CInt(oDtb.DDe(iDDe).xMax * MaxItemNrMultiplier)
                                Dim Est1 As Double, Est2 As Double
                                If Int(Math.Log10(MaxItemNr)) <= 1 Then
                                    Est1 = 10 ^ Int(Math.Log10(MaxItemNr))
                                    Est2 = Int(MaxItemNr / (10 ^ Int(Math.Log10(MaxItemNr)))) + 1
                                    Est2 = Est2 * 3
                                Else
                                    Est1 = 10 ^ (Int(Math.Log10(MaxItemNr)) - 1)
                                    Est2 = Int(MaxItemNr / (10 ^ Int(Math.Log10(MaxItemNr))) * 10) + 1
                                End If
                                DDeDmxCalc(oDtb.DDe(iDDe)) = CInt(Est1 * Est2)
                            End If
                        Else
                            DDeDmxCalc(oDtb.DDe(iDDe)) = oDtb.DDe(iDDe).dmx
                        End If
                        Exit For
                    End If
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' True when any dimension of the DDv has xMax of exactly zero. SetMaxItemNr uses it to keep
    ''' such a DDv out of those pulled in through shared DDe.
    ''' </summary>
    Private Function HasZeroXMax(oDtb As oDtbType, DDv As DDvType) As Boolean
        For jj As Integer = 1 To DDv.Dims.nrd
            If oDtb.DDe(DDv.Dims.DDe(jj)).xMax = 0 Then Return True
        Next
        Return False
    End Function
    ''' <summary>
    ''' Fills DDeDmxCalc with the largest counts that keep each DDv's and DDj's product of counts
    ''' under an engine threshold. For each, it multiplies the known sizes (dmx, or xMax scaled by
    ''' the saturation percentage) and divides the threshold by that product. The root of the
    ''' quotient over the number of counted dimensions gives Coeff, the equal growth allowed to
    ''' each. Entries start at Int32.MaxValue and are only lowered through Math.Min, so a DDe shared
    ''' by several keeps the tightest cap.
    ''' </summary>
    Private Sub SetMaxItemNrMAX(oDtb As oDtbType,
                                DDvList As List(Of DDvType), DDjList As List(Of DDjType), DDeList As List(Of DDeType),
                                DDeDmxCalc As Dictionary(Of DDeType, Integer))
        Dim PK_CNJ As Decimal
        Dim DimsPk_CNJ As Decimal
        Dim DimsNrDimsSET As Short

        ' MAXVECSAT bounds only the counts set from DDv dimensions; the DDj pass below does not
        ' apply it.
        Const MAXVECSAT As Integer = 1000000000
        ' A setting of 20, for example, gives 1.2, so an xMax of 1000 counts as 1200.
        Dim MaxItemNrSaturationMult As Double = 1.0 + ServerSettings.Default.MaxItemNrSaturationPct / 100.0
        Dim Coeff As Double
        Dim DimsNrDimsMAXnew As Integer
        Dim DimsNrDimsMAX As Short
        Dim thisDDe As DDeType
        Dim EngineDecay As Decimal
        Dim PK_av As Decimal
        For Each DDv As DDvType In DDvList
            PK_CNJ = Decimal.One
            DimsPk_CNJ = Decimal.One
            DimsNrDimsSET = 0
            ' When isj of the last entry is False, that entry is the condition. With an index up
            ' to 10 it goes into DimsPk_CNJ, which divides the threshold but is not counted in
            ' DimsNrDimsSET, so it takes no share of Coeff. A larger index starts PK_CNJ and is
            ' counted.
            If DDv.Dims.isj(DDv.Dims.nrd) = False Then
                ' conditions
                DimsNrDimsMAX = DDv.Dims.DDe(DDv.Dims.nrd)
                If DimsNrDimsMAX <= 10 Then
                    If oDtb.DDe(DimsNrDimsMAX).dmx > 0 Then
                        DimsPk_CNJ = oDtb.DDe(DimsNrDimsMAX).dmx
                    Else
                        DimsPk_CNJ = BeDD_LoadPeriodsDmx(DimsNrDimsMAX)
                    End If
                Else
                    If oDtb.DDe(DimsNrDimsMAX).dmx > 0 Then
                        PK_CNJ = oDtb.DDe(DimsNrDimsMAX).dmx
                        DimsNrDimsSET += 1S
                    Else
                        PK_CNJ = CDec(oDtb.DDe(DimsNrDimsMAX).xMax * MaxItemNrSaturationMult)
                        DimsNrDimsSET += 1S
                    End If
                End If
            End If
            ' Middle entries 2 to nrd-1 with isj False are the areas; each multiplies PK_CNJ by
            ' its dmx or saturated xMax and is counted. The first entry never enters the product.
            For ii As Integer = 2 To DDv.Dims.nrd - 1
                If DDv.Dims.isj(ii) = False Then
                    ' areas
                    DimsNrDimsMAX = DDv.Dims.DDe(ii)
                    If oDtb.DDe(DimsNrDimsMAX).dmx > 0 Then
                        PK_CNJ *= oDtb.DDe(DimsNrDimsMAX).dmx
                        DimsNrDimsSET += 1S
                    Else
                        PK_CNJ = CDec(PK_CNJ * oDtb.DDe(DimsNrDimsMAX).xMax * MaxItemNrSaturationMult)
                        DimsNrDimsSET += 1S
                    End If
                End If
            Next

            ' Example, saturation 0: two areas with xMax 1000 and a condition with a period count
            ' of 12. PK_CNJ is 1e6 and 1.2e7 stays under H_ENG_064, so EngineDecay = 1e18/12 ≈
            ' 8.33e16 and PK_av ≈ 8.33e10.
            If PK_CNJ * DimsPk_CNJ > H_ENG_064 Then
                EngineDecay = H_ENG_128 / DimsPk_CNJ
            Else
                EngineDecay = H_ENG_064 / DimsPk_CNJ
            End If
            PK_av = EngineDecay / PK_CNJ

            ' Raising every counted dimension by Coeff multiplies PK_CNJ by exactly PK_av. In the
            ' example, Coeff = sqrt(8.33e10) ≈ 288,675, so each area may reach about 2.89e8, and
            ' 2.89e8 * 2.89e8 * 12 ≈ 1e18.
            Coeff = PK_av ^ (1.0 / DimsNrDimsSET)

            ' With a condition present, the first entry is only clamped to MAXVECSAT (a seed of
            ' Int32.MaxValue becomes 1e9); it gets no Coeff share.
            If DDv.Dims.isj(DDv.Dims.nrd) = False Then
                thisDDe = oDtb.DDe(DDv.Dims.DDe(1))
                If thisDDe.iDDe > 10 Then
                    DDeDmxCalc(thisDDe) = Math.Min(DDeDmxCalc(thisDDe), MAXVECSAT)
                End If
            End If

            ' The loop runs to nrd, so a condition with index above 10, which was counted, is
            ' scaled too. The new cap is the smallest of the current entry, MAXVECSAT and xMax
            ' times the saturation multiplier times Coeff.
            For ii As Integer = 2 To DDv.Dims.nrd
                If DDv.Dims.isj(ii) = False Then
                    thisDDe = oDtb.DDe(DDv.Dims.DDe(ii))
                    If thisDDe.iDDe > 10 Then
                        DimsNrDimsMAXnew = CInt(Math.Min(DDeDmxCalc(thisDDe), Math.Min(MAXVECSAT, thisDDe.xMax * MaxItemNrSaturationMult * Coeff)))
                        DDeDmxCalc(thisDDe) = DimsNrDimsMAXnew
                    End If
                End If
            Next
        Next

        Dim NrDimsMAX As Short
        ' For a DDj every dimension is in PK_CNJ, so the threshold is used whole. The root is over
        ' nrd even when a dimension with neither dmx nor xMax above zero added nothing, which
        ' lowers Coeff for the others when PK_av is above one.
        For Each DDj As DDjType In DDjList
            PK_CNJ = Decimal.One
            NrDimsMAX = DDj.Dims.nrd
            For ii As Integer = 1 To DDj.Dims.nrd
                thisDDe = oDtb.DDe(oDtb.EntTbl(DDj.Dims.dms(ii)))
                If thisDDe.dmx > 0 Then
                    PK_CNJ *= thisDDe.dmx
                ElseIf thisDDe.xMax > 0 Then
                    PK_CNJ = CDec(PK_CNJ * thisDDe.xMax * MaxItemNrSaturationMult)
                End If
            Next
            If PK_CNJ > H_ENG_064 Then
                EngineDecay = H_ENG_128
            Else
                EngineDecay = H_ENG_064
            End If
            PK_av = EngineDecay / PK_CNJ
            Coeff = PK_av ^ (1.0 / NrDimsMAX)
            For ii As Integer = 1 To DDj.Dims.nrd
                thisDDe = oDtb.DDe(oDtb.EntTbl(DDj.Dims.dms(ii)))
                ' A set dmx overwrites whatever a DDv gave this DDe, while the other entries only
                ' ever go down.
                If thisDDe.dmx > 0 Then
                    DDeDmxCalc(thisDDe) = thisDDe.dmx
                ElseIf thisDDe.xMax > 0 Then
                    DDeDmxCalc(thisDDe) = CInt(Math.Min(DDeDmxCalc(thisDDe), thisDDe.xMax * MaxItemNrSaturationMult * Coeff))
                End If
            Next
        Next
        ' Final pass. An entry still at Int32.MaxValue was never limited and becomes 0, and a set
        ' dmx wins. Other values are rounded down to two significant digits: 288,675,134 gives
        ' 10^7*28 = 280,000,000, and 47 gives 10*4 = 40.
        For Each thisDDe In DDeList
            If DDeDmxCalc(thisDDe) = Int32.MaxValue Then
                DDeDmxCalc(thisDDe) = 0
            Else
                If thisDDe.dmx > 0 Then
                    DDeDmxCalc(thisDDe) = thisDDe.dmx
                Else
                    Dim Est1 As Double, Est2 As Double
                    If Int(Math.Log10(DDeDmxCalc(thisDDe))) <= 1 Then
                        Est1 = 10 ^ Int(Math.Log10(DDeDmxCalc(thisDDe)))
                        Est2 = Int(DDeDmxCalc(thisDDe) / (10 ^ Int(Math.Log10(DDeDmxCalc(thisDDe)))))
                    Else
                        Est1 = 10 ^ (Int(Math.Log10(DDeDmxCalc(thisDDe))) - 1)
                        Est2 = Int(DDeDmxCalc(thisDDe) / (10 ^ Int(Math.Log10(DDeDmxCalc(thisDDe)))) * 10)
                    End If
                    DDeDmxCalc(thisDDe) = CInt(Est1 * Est2)
                End If
            End If
        Next
    End Sub
#End Region

#Region "Public"
    ''' <summary>
    ''' A DDvList of Nothing means all DDv of oStm.oDtb are considered. MaxItemNrMaximize selects
    ''' SetMaxItemNrMAX; otherwise SetMaxItemNrCUR runs with MaxItemNrMultiplier. ApplyToDDe writes
    ''' the results back and reloads; otherwise only estimate text is made.
    ''' </summary>
    Public Sub SetMaxItemNr(oStm As oStmType, DDvList As List(Of DDvType),
                            ApplyToDDe As Boolean, MaxItemNrMaximize As Boolean, MaxItemNrMultiplier As Single)

        Dim oDtb As oDtbType = oStm.oDtb
        '============================================================================================================
        ' get DDvList from oDtb
        '============================================================================================================
        If IsNothing(DDvList) Then
            DDvList = New List(Of DDvType)

            ' Every DDv is listed except those with a dimension whose xMax is zero.
            For iDDv As Integer = 1 To oStm.oDtb.DDvNr
                Dim thisDDv As DDvType = oStm.oDtb.DDv(iDDv)
                ' Under ApplyToDDe, a DDv that is not empty ends the call here, before the Try, so
                ' nothing is computed or written. Counts are only applied while every DDv visited
                ' is empty.
                If ApplyToDDe And Not thisDDv.IsEmpty(False) Then Exit Sub
                Dim SkipThis As Boolean = False
                For jj As Integer = 1 To thisDDv.Dims.nrd
                    Dim iDDe As Short = thisDDv.Dims.DDe(jj)
                    If oDtb.DDe(iDDe).xMax = 0 Then
                        SkipThis = True
                        Exit For
                    End If
                Next
                If SkipThis = False Then DDvList.Add(oStm.oDtb.DDv(iDDv))
            Next
        End If
        '============================================================================================================

        Dim DmxKept(oDtb.DDeNr) As Integer
        ' For a maximize-and-apply run, the dmx of each DDe with idx above 10 is kept in DmxKept
        ' and set to 0, so SetMaxItemNrMAX sizes it from xMax instead of reusing it.
        If ApplyToDDe And MaxItemNrMaximize Then
            For iDDe As Integer = 11 To oDtb.DDeNr
                If oDtb.DDe(iDDe).idx <= 10 Then Continue For
                DmxKept(iDDe) = oDtb.DDe(iDDe).dmx
                oDtb.DDe(iDDe).dmx = 0
            Next
        End If

        Try
            ' Exit Sub inside the Try still runs the Finally block, so zeroed dmx values are put
            ' back.
            If DDvList.Count = 0 Then Exit Sub
            ' add xMax<>0 DDE in DDV(s)
            Dim DDeList As New List(Of DDeType)
            For Each thisDDv As DDvType In DDvList
                ' DDv Dims
                For jj As Integer = 1 To thisDDv.Dims.nrd
                    Dim iDDe As Short = thisDDv.Dims.DDe(jj)
                    If oDtb.DDe(iDDe).xMax = 0 Then Continue For
                    If Not DDeList.Contains(oDtb.DDe(iDDe)) Then DDeList.Add(oDtb.DDe(iDDe))
                Next
            Next
            ' add eventually missing DDe in DDv(s) for the ones necessary
            For Each thisDDeForcedFree As DDeType In DDeList
                ' DDV
                For iDDv As Integer = 1 To oDtb.DDvNr
                    ' Pulls in each other DDv that uses a DDe from DDeList with index above 10,
                    ' unless it is already listed or has a zero-xMax dimension. This way a shared
                    ' DDe is sized against every DDv using it.
                    Dim thisDDv As DDvType = oDtb.DDv(iDDv)
                    For jj As Integer = 1 To thisDDv.Dims.nrd
                        Dim iDDe As Short = thisDDv.Dims.DDe(jj)
                        If iDDe <= 10 Then Continue For
                        If thisDDeForcedFree.iDDe <> iDDe Then Continue For
                        ' The same non-empty check ends the call here too, but inside the Try, so
                        ' the Finally block still restores dmx.
                        If ApplyToDDe And Not thisDDv.IsEmpty(False) Then Exit Sub
                        If DDvList.Contains(thisDDv) OrElse HasZeroXMax(oDtb, thisDDv) Then Exit For
                        DDvList.Add(thisDDv)
                        Exit For
                    Next
                Next
            Next
            ' Adds the positive-xMax DDe of the DDv just pulled in.
            For Each thisDDv As DDvType In DDvList
                ' DDv Dims
                For jj As Integer = 1 To thisDDv.Dims.nrd
                    Dim iDDe As Short = thisDDv.Dims.DDe(jj)
                    If oDtb.DDe(iDDe).xMax > 0 Then
                        If Not DDeList.Contains(oDtb.DDe(iDDe)) Then DDeList.Add(oDtb.DDe(iDDe))
                    End If
                Next
            Next
            ' get DDjList from DDeList
            Dim DDjList As New List(Of DDjType)
            ' Collects each DDj that has a dimension, mapped through EntTbl, which is a DDe in
            ' DDeList with xMax above zero.
            For Each thisDDeForcedFree As DDeType In DDeList
                ' DDj
                For iDDj As Integer = 1 To oDtb.DDjNr
                    For jj As Integer = 1 To oDtb.DDj(iDDj).Dims.nrd
                        Dim iDDe As Short = oDtb.EntTbl(oDtb.DDj(iDDj).Dims.dms(jj))
                        If thisDDeForcedFree.iDDe <> iDDe Then Continue For
                        If oDtb.DDe(iDDe).xMax <= 0 Then Continue For
                        If Not DDjList.Contains(oDtb.DDj(iDDj)) Then DDjList.Add(oDtb.DDj(iDDj))
                    Next
                Next
            Next
            ' add remaining DDe in DDj(s), not already in DDeList
            For Each thisDDj As DDjType In DDjList
                ' All DDe of those DDj join DDeList whatever their xMax, so each has a DDeDmxCalc
                ' key before the DDj loops read it; a missing key would make the dictionary
                ' indexer throw.
                For jj As Integer = 1 To thisDDj.Dims.nrd
                    Dim iDDe As Short = oDtb.EntTbl(thisDDj.Dims.dms(jj))
                    If Not DDeList.Contains(oDtb.DDe(iDDe)) Then
                        DDeList.Add(oDtb.DDe(iDDe))
                    End If
                Next
            Next
            ' Int32.MaxValue marks an entry not yet limited: Math.Min against it keeps any real
            ' cap, and the apply step skips an entry still holding it.
            Dim DDeDmxCalc As New Dictionary(Of DDeType, Integer)
            For Each DDe As DDeType In DDeList
                DDeDmxCalc.Add(DDe, Int32.MaxValue)
            Next
            Dim BitDDv As New Dictionary(Of DDvType, EngineBit)
            For Each DDv As DDvType In DDvList
                BitDDv.Add(DDv, CType(0, EngineBit))
            Next
            Dim BitDDj As New Dictionary(Of DDjType, EngineBit)
            For Each DDj As DDjType In DDjList
                BitDDj.Add(DDj, CType(0, EngineBit))
            Next

            ' oDtb
            If MaxItemNrMaximize Then
                SetMaxItemNrMAX(oDtb, DDvList, DDjList, DDeList, DDeDmxCalc)
            Else
                SetMaxItemNrCUR(oDtb, DDvList, MaxItemNrMultiplier, DDeDmxCalc)
            End If

            ' A DDv's product uses only its condition and area counts, the same split as in
            ' SetMaxItemNrMAX. An entry of 0 makes the product 0 and gives EB1. For example, 2.8e8
            ' * 2.8e8 * 12 ≈ 9.4e17 stays under H_ENG_064 and gives EB1.
            For Each DDv As DDvType In DDvList
                Dim PK_CNJ As Decimal
                Dim DimsPk_CNJ As Decimal
                PK_CNJ = Decimal.One
                DimsPk_CNJ = Decimal.One
                If DDv.Dims.isj(DDv.Dims.nrd) = False Then
                    ' conditions
                    Dim Dim_NRD As DDeType = oDtb.DDe(DDv.Dims.DDe(DDv.Dims.nrd))
                    DimsPk_CNJ = DDeDmxCalc(Dim_NRD)
                End If
                ' areas
                For ii As Integer = 2 To DDv.Dims.nrd - 1
                    Dim Dim_NRD As DDeType = oDtb.DDe(DDv.Dims.DDe(ii))
                    If DDv.Dims.isj(ii) = False Then
                        PK_CNJ *= DDeDmxCalc(Dim_NRD)
                    End If
                Next
                ' Decimal multiplication throws OverflowException above Decimal.MaxValue. The
                ' Catch below passes it on, and nothing after this point is computed or saved.
                If PK_CNJ * DimsPk_CNJ > H_ENG_128 Then
                    BitDDv(DDv) = EngineBit.EB3
                Else
                    If PK_CNJ * DimsPk_CNJ > H_ENG_064 Then
                        BitDDv(DDv) = EngineBit.EB2
                    Else
                        BitDDv(DDv) = EngineBit.EB1
                    End If
                End If
                ' When IsMyComputer is True, a message box names each DDv whose stored EngineBit
                ' differs from the new one.
                If IsMyComputer Then
                    If DDv.EngineBit <> BitDDv(DDv) Then
                        MsgBox(DDv.nam & " " & BitDDv(DDv).ToString)
                    End If
                End If
            Next

            Dim NrDimsMAX As Short
            ' A DDj's product takes all of its dimensions, mapped through EntTbl as in
            ' SetMaxItemNrMAX.
            For Each DDj As DDjType In DDjList
                Dim PK_CNJ As Decimal = Decimal.One
                NrDimsMAX = DDj.Dims.nrd
                For ii As Integer = 1 To DDj.Dims.nrd
                    Dim Dim_NRD As DDeType = oDtb.DDe(oDtb.EntTbl(DDj.Dims.dms(ii)))
                    PK_CNJ *= DDeDmxCalc(Dim_NRD)
                Next
                If PK_CNJ > H_ENG_128 Then
                    BitDDj(DDj) = EngineBit.EB3
                Else
                    If PK_CNJ > H_ENG_064 Then
                        BitDDj(DDj) = EngineBit.EB2
                    Else
                        BitDDj(DDj) = EngineBit.EB1
                    End If
                End If
                If IsMyComputer Then
                    If DDj.EngineBit <> BitDDj(DDj) Then
                        MsgBox(DDj.idx.ToString & " " & BitDDj(DDj).ToString)
                    End If
                End If
            Next
            ' SAVE
            '============================================================================================================
            ' 170925 - BitEng++ - for JAR5 again....
            '============================================================================================================
            If ApplyToDDe Then
                '===========================================================================================================
                For Each DDe As DDeType In DDeList
                    ' A count is written only for a DDe with index above 10, only when the count
                    ' is neither 0 nor the seed, and only where the stored dmx is 0. Existing
                    ' nonzero dmx stay; after the maximize zeroing, every such dmx is open to
                    ' replacement.
                    If DDe.iDDe <= 10 Then Continue For
                    Dim oNewValue As Integer = DDeDmxCalc(DDe)
                    If oNewValue = 0 OrElse oNewValue = Int32.MaxValue Then Continue For
                    If oDtb.DDe(DDe.iDDe).dmx <> 0 Then Continue For
                    ' The count goes to the listed DDe, the oDtb array entry and the first XML
                    ' record with the same idx. The DDe records are then serialized once.
                    DDe.dmx = oNewValue
                    oDtb.DDe(DDe.iDDe).dmx = oNewValue
                    For Each rec As RecordDDe In oStm.oDtb.BeXmlDDe.Records
                        If rec.idx <> DDe.idx Then Continue For
                        rec.dmx = oNewValue
                        Exit For
                    Next
                Next
                oDtb.BeXmlDDeSerialize()
                '===========================================================================================================
                For Each DDj As DDjType In DDjList
                    Dim oNewValue As EngineBit = BitDDj(DDj)
                    DDj.EngineBit = oNewValue
                    oDtb.DDj(DDj.iDDj).EngineBit = oNewValue
                    For Each rec As RecordDDj In oStm.oDtb.BeXmlDDj.Records
                        If rec.idx <> DDj.idx Then Continue For
                        rec.EngineBit = oNewValue
                        ' JAR5 is reinitialized under the DDj's SLK_CNJ lock, so other code
                        ' locking the same object waits. This happens only for a DDj whose XML
                        ' record was found.
                        SyncLock DDj.SLK_CNJ
                            DDj.InitializeJAR5(False)
                        End SyncLock
                        Exit For
                    Next
                Next
                oDtb.BeXmlDDjSerialize()
                '===========================================================================================================
                For Each DDv As DDvType In DDvList
                    Dim oNewValue As EngineBit = BitDDv(DDv)
                    DDv.EngineBit = oNewValue
                    oDtb.DDv(DDv.iDDv).EngineBit = oNewValue
                    For Each rec As RecordDDv In oStm.oDtb.BeXmlDDv.Records
                        ' DDv records must match on both idx and ver.
                        If rec.idx <> DDv.idx Or rec.ver <> DDv.ver Then Continue For
                        rec.EngineBit = oNewValue
                        Exit For
                    Next
                Next
                oDtb.BeXmlDDvSerialize()
                ' refresh DDv
                '===========================================================================================================
                oStm.oDtb.DDv.Clear()
                ' assign DDv pointer

                ' Load header DDv(s)
                '===========================================================================================================
                oStm.oDtb.DDv.Add(New DDvType)
                ' The DDv list is rebuilt from the XML records just serialized. A blank DDvType at
                ' index 0 keeps it 1-based, and record ii-1 fills entry ii before sorting and the
                ' follow-up passes, which end with DtbVerSet.
                For ii As Short = 1 To oStm.oDtb.DDvNr
                    oStm.oDtb.DDv.Add(New DDvType)
                    DDramV1(oStm, ii, oStm.oDtb.BeXmlDDv.Records(CInt(ii - 1)))
                Next
                BeDD_LoadSort(oStm, "DDv")
                DDramV2(oStm)
                DDramV3(oDtb)
                DDramV4(oDtb, False)
                SetDDvEngineVRB(oDtb, False)
                SetDDvEngineCNJ(oDtb, False)
                oDtb.DtbVerSet(0, True)
            Else
                ' Without ApplyToDDe nothing is changed. A listed DDe with a positive count gets
                ' "### est # count" with thousands separators (280000000 shows as 280,000,000). A
                ' listed DDe with a 0 count gets plain est, and an unlisted one gets est in braces
                ' after dots.
                Dim EstMsg(oDtb.DDeNr) As String
                For iDDe As Short = 1 To oDtb.DDeNr
                    Dim thisDDe As DDeType = oDtb.DDe(iDDe)
                    If DDeList.Contains(thisDDe) Then
                        If DDeDmxCalc(thisDDe) > 0 Then
                            EstMsg(iDDe) = "### " & thisDDe.est & " # " & DDeDmxCalc(thisDDe).ToString("#,###")
                        Else
                            EstMsg(iDDe) = thisDDe.est
                        End If
                    Else
                        EstMsg(iDDe) = "................{" & thisDDe.est & "}"
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any exception goes on to the caller. Definitions already serialized before it stay
            ' written.
            Err.Clear()
            ' Throw without an argument keeps the original stack trace.
            Throw
        Finally
            ' Runs after success, early exit or exception. Only a DDe still at 0 gets its kept dmx
            ' back, so counts written by the apply step stay.
            For iDDe As Integer = 11 To oDtb.DDeNr
                If oDtb.DDe(iDDe).dmx = 0 Then oDtb.DDe(iDDe).dmx = DmxKept(iDDe)
            Next
        End Try
    End Sub
#End Region

End Module
