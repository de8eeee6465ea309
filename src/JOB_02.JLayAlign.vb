Option Strict Off
Imports BoardSharedStructures.CalcHelperTypes
Imports FarPoint.Win.Spread.CellType
Imports System.Runtime.InteropServices
Imports BoardUtilities

Partial Public Module JOB_02

    Partial Public NotInheritable Class JLayClass

        ''' <summary>
        ''' Returns True once every buffered row has been passed to the save. Returns False when a
        ''' target dimension cannot be mapped, pinned or propagated, or when a summarizing entry for
        ''' the source cube shows up while the loops run. CalcNeeded sizes the buffers from the
        ''' source and adds a calc pass before saving. SetVirtualCube and SetBeqA choose the source
        ''' cube, and Bpy adds a shift of nrPyear periods in BEq mode. VirtualBuilder,
        ''' VirtualDDePropag and AllowPropag decide how unmapped target dimensions are handled.
        ''' oDDvBigIsVirtual skips all locking, and AquireLock selects the polling wait.
        ''' </summary>
        Public Function Align(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal blk As Short, ByVal CalcNeeded As Boolean, ByVal SetBeqA As Boolean, ByVal SetVirtualCube As Boolean, ByVal Bpy As Boolean, _
                       Optional ByVal VirtualBuilder As Boolean = False, Optional ByVal VirtualDDePropag As Short = 0, Optional ByVal oDDvBigIsVirtual As Boolean = False, Optional ByVal AllowPropag As Boolean = False, Optional ByVal AquireLock As Boolean = True) As Boolean
            ' se SetVirtualCube allora Virtual contiene DDvTgt e lo employa per spalmarsi su tutto ciò che gli Viene 
            '                              sollecitato di modificare
            ' se SetBeqA allora RisBUF contiene BEq e ne assume lo stesso TIME, in assenza di TIME in DDvTgt
            ' se Bpy allora RisBUF contiene BpY  e ne assume lo stesso TIME, in assenza di TIME in DDvTgt

            Dim oDDvSrc As TYPES_DB.DDvType
            ' iDDe holds the entity of the target dimension being resolved. iExBig is the running
            ' index into the packed value array of one source record.
            Dim iDDe As Short, iExBig As Integer
            ' ExBig has two roles. First it records whether a period shift falls on a compliant
            ' custom time entity, which switches to per-key lags. Later it holds the record number
            ' read from the source key dictionary.
            Dim ExBig As Long
            ' i first collects the time shift in periods and is later reused for the per-key lag
            ' read from TimeLag. j starts as the source's periods per year and is later reused as
            ' a dimension counter.
            Dim i, j As Integer
            ' Subtracted from each source key coordinate before the status test, so a negative
            ' value moves the tested position forward along the last dimension.
            Dim MyOffset As Decimal
            ' When True there is no fixed offset: each key takes its own lag from TimeLag, and
            ' keys without a non-zero lag are skipped.
            Dim AllowNullTime As Boolean = False
            ' Stays Nothing unless some target dimension is propagated, and is passed unchanged to
            ' every AlignDo call.
            Dim Propag As List(Of PropagType) = Nothing

            ' Target row buffers keyed like the source engine's dictionaries. Only the one
            ' matching oDDvBig.EngineBit is created below.
            Dim BAR5128 As Dictionary(Of TypedPairFast(Of Integer, Decimal), JOBAlignBufClass)
            Dim BAR5064 As Dictionary(Of TypedPairFast(Of Integer, Double), JOBAlignBufClass)
            ' x is the initial capacity of the buffer. y counts the keys that passed the time
            ' filter and drives the progress reports.
            Dim x, y As Integer
            ' Snapshot of the target conj's IdxMax taken before spreading. It is compared
            ' afterwards to tell whether the spread added conj indices.
            Dim IdxConj As Integer
            ' ct is the number of related members held in aList for a hidden target dimension.
            ' When it is zero, each cell gets a single write.
            Dim ct As Integer

            ' The source depends on the mode: the big cube itself when building the virtual cube,
            ' the job's biggest DDv for BEq alignment, and otherwise the DDv of the layout's first
            ' block.
            If SetVirtualCube Then
                '-----------------------------------------------------------------
                ' determina DDv 'RisBUF' 
                '-----------------------------------------------------------------
                oDDvSrc = oDDvBig
            ElseIf SetBeqA Then
                '-----------------------------------------------------------------
                ' determina DDv   'Bptr2' 
                '-----------------------------------------------------------------
                oDDvSrc = oDtb.DDv(oStm.SessionDTB.oJob.JOBbiggestDDv)
            Else
                '-----------------------------------------------------------------
                ' determina DDv   'Bptr1' 
                '-----------------------------------------------------------------
                oDDvSrc = oDtb.DDv(oLay.Block(1).DDv)
            End If

            ' All work sits inside Try so the Finally block gives back the read lease on every
            ' path, including the early Return False exits and exceptions.
            Try
                ' A virtual source cube takes no lease, so both this acquire step and the release
                ' in Finally are skipped for it.
                If Not oDDvBigIsVirtual Then
                    ' While the layout is saving an entry, the wait for writers is skipped, but
                    ' the reader counter is still raised below.
                    If Not oStm.oLay.EntrySaving Then
                        If AquireLock Then
                            ' Polls the source's writer event in one-second slices. On each
                            ' timeout it signals the target's writer event for about a second,
                            ' resets it, and then blocks until the target's reader event is set
                            ' before polling again. The loop ends only when the source's
                            ' SLK_WRITING is signalled.
                            While Not oDDvBig.SLK_WRITING.WaitOne(1000)
                                oDDvTgt.SLK_WRITING.Set()
                                System.Threading.Thread.Sleep(1000)
                                oDDvTgt.SLK_WRITING.Reset()
                                'se DDvTgt era in scrittura (la termino automaticamente)
                                oDDvTgt.SLK_READING.WaitOne() ' e posso ricominciare
                            End While
                        Else
                            ' Without AquireLock the call blocks, with no timeout, until the
                            ' source's writer event is signalled.
                            oDDvBig.SLK_WRITING.WaitOne()
                        End If
                        ' se DDvBig è in scrittura, attendo
                    End If
                    ' The reset and the increment are done under the same lock that Finally uses
                    ' for its decrement, so the reader event and the counter change together.
                    SyncLock oDDvBig.SLK_DDV_COUNTERS
                        ' Resetting SLK_READING marks the cube as being read. It is set again only
                        ' when the last reader leaves in Finally.
                        oDDvBig.SLK_READING.Reset()
                        oDDvBig.SLK_READING_COUNTER += 1
                    End SyncLock
                    ' ora DDvBig non è in scrittura e specifico che inizio la lettura
                    ' rendendolo in attesa di lettura ( nessuno, anche in lettura potrà scriverci)
                End If

                ' i starts at zero, and every adjustment below adds to or subtracts from it. The
                ' total decides between no shift, a per-key shift and a fixed shift.
                i = 0
                ' Periods per year of the source, used as the size of a one-year shift.
                j = oDDvSrc.nrPyear
                ' A virtual cube whose time dimension differs from the target's marks the block as
                ' virtual time, which turns off the block-based shift below.
                If SetVirtualCube AndAlso oDDvSrc.time <> oDDvTgt.time Then
                    oLay.Block(blk).IsVirtualTime = True
                End If
                ' In BEq mode only Bpy contributes, as a shift of one full year of periods. The
                ' block's function, pyear and offset are ignored.
                If SetBeqA Then
                    If Bpy Then
                        i -= j
                        ' When the source's time entity is a compliant custom one, ExBig is
                        ' raised. This later selects the per-key TimeLag path instead of a fixed
                        ' stride.
                        If oStm.oDtb.DDe(oDDvSrc.time).CustomTimeEntity.Compliant Then
                            ExBig += 1
                        End If
                    End If
                Else
                    If Not oLay.Block(blk).IsVirtualTime Then
                        ' BlockFunction 1 subtracts one period and 2 subtracts nrPyear periods.
                        ' Any other value adds nothing here.
                        Select Case oLay.Block(blk).BlockFunction
                            Case 1
                                i -= 1
                            Case 2
                                i -= j
                                If oStm.oDtb.DDe(oDDvSrc.time).CustomTimeEntity.Compliant Then
                                    ' Assigned rather than incremented, so this case contributes
                                    ' exactly one before pyear is checked.
                                    ExBig = 1
                                End If
                        End Select
                        ' A non-zero pyear subtracts another full year, so together with
                        ' BlockFunction 2 the shift is 2 × nrPyear periods.
                        If oLay.Block(blk).pyear <> 0 Then
                            i -= j
                            If oStm.oDtb.DDe(oDDvSrc.time).CustomTimeEntity.Compliant Then
                                ExBig += 1
                            End If
                        End If
                        ' The block's own offset is added last and can cancel the earlier shifts.
                        ' If i ends at zero, no shift is applied at all, even when ExBig was
                        ' raised.
                        i += oLay.Block(blk).offset
                    End If
                End If

                ' Three outcomes: no shift; a shift through a compliant time entity, resolved per
                ' key from TimeLag; or a fixed shift of i strides of the last source dimension.
                If i = 0 Then
                    MyOffset = 0.0
                    AllowNullTime = False

                ElseIf ExBig > 0 Then
                    MyOffset = 0.0
                    AllowNullTime = True


                Else
                    ' Worked example: nrPyear 12 with BlockFunction 2, pyear 0 and offset 0 gives
                    ' i = -12. With dmk(nrd) = 1000, MyOffset is -12000, so a source coordinate of
                    ' 5000 is tested at 17000.
                    MyOffset = i * oDDvSrc.Dims.dmk(oDDvSrc.Dims.nrd)
                    AllowNullTime = False

                End If

                ' iDom walks the cell slots of a source record. iXls holds the member at one
                ' source jerarchic position for that cell.
                Dim iDom As Short
                Dim iXls As Integer

                ' aIdx is the target coordinate passed to AlignDo. aPos records, for each target
                ' dimension, where its index comes from: a source position if positive, a fixed
                ' index stored negated if negative, and propagation if zero.
                Dim aIdx(oDDvTgt.Dims.nrd) As Integer
                Dim aPos(oDDvTgt.Dims.nrd) As Integer
                Dim aList() As Integer
                ' The last target dimension mapped to a hidden (negative) source position. Entries
                ' of aList are written into this slot.
                Dim lastHiddenPos As Short = 0
                For q As Short = 1 To nrdTgt
                    iDDe = oDDvTgt.Dims.DDe(q)
                    ' A negative TgtToBigPos marks a dimension whose members come from a related
                    ' list. If several dimensions are marked, only the last one is kept here.
                    If TgtToBigPos(q) < 0 Then
                        lastHiddenPos = q
                    End If
                    ' The sign is dropped so that hidden and direct positions both take their
                    ' value from TgtToBigIdx when aIdx is assembled.
                    aPos(q) = Math.Abs(TgtToBigPos(q))
                    ' A target dimension with no source position must be pinned, made virtual or
                    ' propagated. If none of these applies, the alignment stops with False.
                    If aPos(q) = 0 Then
                        ' A single index selected for this entity in the session pins the
                        ' dimension. It is stored negated so that aIdx reads it back as a positive
                        ' index.
                        If oStm.SessionDTB.DDeSingIdx(iDDe) > 0 Then
                            aPos(q) = -oStm.SessionDTB.DDeSingIdx(iDDe)
                        ElseIf VirtualBuilder And iDDe <> VirtualDDePropag Then
                            aPos(q) = -1
                            oDDvTgt.Dims.DDe(q) = -iDDe
                        ElseIf AllowPropag OrElse iDDe = VirtualDDePropag Then
                            ' The list is created lazily, so Propag stays Nothing when no
                            ' dimension is propagated.
                            If IsNothing(Propag) Then Propag = New List(Of PropagType)
                            Dim P1 As New PropagType
                            P1.VidxPos = q
                            For u As Integer = 1 To oStm.oDtb.DDe(iDDe).xMax
                                If SelectModule.SelStatusQuery(oStm, iDDe, u) Then
                                    P1.ListOfIdx.Add(u)
                                End If
                            Next
                            Propag.Add(P1)
                        Else
                            ' Reached when a dimension has no source position, no single index and
                            ' no propagation rule. The Finally block still gives back the read
                            ' lease.
                            Return False
                        End If
                    End If
                Next
                ' With CalcNeeded the capacity is half the source key count, rounded up, plus one.
                ' For example, 1001 keys give Ceiling(500.5) + 1 = 502. For engines 10 to 14, the
                ' first map's count is multiplied by MAPSnr.
                If CalcNeeded Then
                    Select Case oDDvBig.EngineBit
                        Case 10 To 14 ' front end job
                            x = Math.Ceiling(oDDvBig.BAR5TEN.tenDICS(0).Count * oDDvBig.oDtb.MAPSnr / 2) + 1
                        Case 1
                            x = Math.Ceiling(oDDvBig.BAR5064.Count / 2) + 1
                        Case 2
                            x = Math.Ceiling(oDDvBig.BAR5128.Count / 2) + 1
                    End Select
                Else
                    ' Without a calc pass a fixed BUF_LEN capacity is used.
                    x = BUF_LEN
                End If

                ' Only the buffer matching the source engine is created. For every other engine,
                ' one dictionary per map index 0..MAPSnr0 is built instead, and x is not used.
                Select Case oDDvBig.EngineBit
                    Case 1
                        BAR5064 = New Dictionary(Of TypedPairFast(Of Integer, Double), JOBAlignBufClass)(x)
                    Case 2
                        BAR5128 = New Dictionary(Of TypedPairFast(Of Integer, Decimal), JOBAlignBufClass)(x)
                    Case Else
                        ReDim BAR5TEN(oDtb.MAPSnr0)
                        For JJ As Short = 0 To oDtb.MAPSnr0
                            ' The comparer for the UInteger() row keys is chosen by the target's
                            ' engine and built with its dimension count. Any target engine outside
                            ' 11 to 14 leaves that map's entry Nothing.
                            Select Case oDDvTgt.EngineBit
                                Case 11
                                    BAR5TEN(JJ) = New Dictionary(Of UInteger(), Dictionary(Of Integer, List(Of Double())))(New Z_TestUtils.BoxEqualityComparerJ1(oDDvTgt.Dims.nrd))
                                Case 12
                                    BAR5TEN(JJ) = New Dictionary(Of UInteger(), Dictionary(Of Integer, List(Of Double())))(New Z_TestUtils.BoxEqualityComparerJ2(oDDvTgt.Dims.nrd))
                                Case 13
                                    BAR5TEN(JJ) = New Dictionary(Of UInteger(), Dictionary(Of Integer, List(Of Double())))(New Z_TestUtils.BoxEqualityComparerJ3(oDDvTgt.Dims.nrd))
                                Case 14
                                    BAR5TEN(JJ) = New Dictionary(Of UInteger(), Dictionary(Of Integer, List(Of Double())))(New Z_TestUtils.BoxEqualityComparerJ4(oDDvTgt.Dims.nrd))
                            End Select
                        Next
                End Select
                ' in targa si tiene conto degli eventuali dati di tipo Conj  
                ' esistenti anche "extra" rispetto alla scomposizione Jeratiche
                ' dell'Oggetto
                If oDDvTgt.CNJ > 0 Then IdxConj = oCnjTgt.IdxMax

                ' Progress text: "Computing" or "Aligning" through Z_Common.Means, followed by the
                ' est and version of the job's target DDv in angle brackets.
                Dim Msg As String
                If CalcNeeded Then
                    Msg = Z_Common.Means("Computing")
                Else
                    Msg = Z_Common.Means("Aligning")
                End If
                Msg += " <" & Trim(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).est) & " - "
                Msg += Z_Common.Means("Version") & " " & CStr(oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).ver) & ">"

                ' Removes any pending summarizing entry for this cube first. After that, only an
                ' entry added while the loops run makes them stop with False.
                If CLST_VISIBLE_CommonTypes.IamSlaveAny AndAlso oStm.oDtb.KLSsummarizingCubeIdxsNEXT.Contains(oDDvBig.idx) Then
                    oStm.oDtb.KLSsummarizingCubeIdxsNEXT.Remove(oDDvBig.idx)
                End If

                ' The related-list count starts at zero before the first key.
                ct = 0


                ' The key layout follows the source engine: Decimal coordinates for 2, Double
                ' coordinates for 1, and one task per map for 10 to 14. Other engines spread
                ' nothing.
                Select Case oDDvBig.EngineBit
                    ' INTEGER
                    Case 2 ' INTEGER
                        Dim pBar5128 As TYPES_DB.BAR5typeS
                        Dim BitBar5128 As BitArray
                        Dim Chiave128 As TypedPairFast(Of Integer, Decimal)
                        Dim REC As Decimal

                        ' Total key count, used only as the denominator of the progress
                        ' percentage.
                        Dim ctr As Integer = oDDvBig.BAR5128.Count

                        ' Each key pairs an index into JarrModListBig (First) with the cell's
                        ' linear coordinate (Second). The dictionary value is the record number in
                        ' the list for the source's stored type.
                        For Each Chiave128 In oDDvBig.BAR5128.Keys()
                            ' Checked on every key, so a summarizing entry that appears for this
                            ' cube during the run stops the spread before anything is saved.
                            If CLST_VISIBLE_CommonTypes.IamSlaveAny AndAlso oStm.oDtb.KLSsummarizingCubeIdxsNEXT.Contains(oDDvBig.idx) Then
                                Return False
                            End If
                            ' Per-key lag: REC is the 1-based slice of the last dimension. For
                            ' example, dmkBig(nrdBig) = 100 and Second = 250 give REC = 3. Keys
                            ' whose record has no lag, or a lag of zero, are skipped.
                            If AllowNullTime Then
                                REC = Math.Truncate(Chiave128.Second / dmkBig(nrdBig)) + 1
                                If TimeLag.ContainsKey(REC) Then
                                    i = TimeLag(REC)
                                    ' A non-zero lag counts as True. The shifted time member REC +
                                    ' i must be selected in DDeSelA, and MyOffset becomes -i
                                    ' strides. With a lag of 12 and a stride of 100, coordinate
                                    ' 250 is tested at 1450.
                                    If i Then
                                        If DDeSelA(oDDvSrc.time)(REC + i) = 0 Then Continue For
                                        MyOffset = -i * dmkBig(nrdBig)
                                    Else
                                        Continue For
                                    End If
                                Else
                                    Continue For
                                End If
                            End If
                            ' Only keys that passed the time filter are counted, so skipped keys
                            ' do not move the percentage.
                            y += 1
                            ' Progress is reported on the first counted key and then once every
                            ' BUF_LEN keys.
                            If y Mod BUF_LEN = 1 Then Z_Common.ProgressDataRead(oStm, y / ctr * 100, Msg)

                            ' Skips keys whose shifted coordinate fails InstatHAlign or whose
                            ' JarrMod entry is out of status. InstatHAlign also receives aList and
                            ' ct.
                            If Not InstatHAlign(Chiave128.Second - MyOffset, aList, ct) OrElse Not JarrModListBig(Chiave128.First).InStatus Then Continue For

                            ' ExBig now holds the record number in the source's typed record list,
                            ' no longer the compliance count.
                            ExBig = oDDvBig.BAR5128(Chiave128)

                            ' Reset for every key, so each record's packed values are read from
                            ' index 0. The first set bit brings the index to 0.
                            iExBig = -1 ' corrisponde ovviamente a  0 - 1

                            ' The stored value type of the source selects the record list. A typ
                            ' with no branch here writes nothing for the key.
                            Select Case oDDvBig.typ
                                Case 1 ' vecchio tipo         BIT-
                                    ' BIT-type record: its BitArr flags which cell slots hold a
                                    ' value.
                                    pBar5128 = oDDvBig.BAR5lstS(ExBig)
                                    BitBar5128 = pBar5128.BitArr
                                    ' Gestione SLICE  quì dovrà girare il Fori  
                                    For iDom = 0 To oDDvBig.h_FLD_UB
                                        ' Only set bits own a value, so iExBig advances only here.
                                        ' With bits 1,0,1, slot 0 reads vals(0) and slot 2 reads
                                        ' vals(1).
                                        If BitBar5128(iDom) Then
                                            iExBig += 1
                                            If JarrModListBig(Chiave128.First).SelJ(iDom) = 1 Then ' la riga passa la selezione
                                                ' The value is stored in the shared TgtInBigValD
                                                ' field. The AlignDo calls below receive only the
                                                ' coordinate.
                                                TgtInBigValD = pBar5128.vals(iExBig)
                                                ' ora devo individuare posizione e valori nel Big selezionato
                                                For q As Short = 1 To nrjBig
                                                    ' Member at source position q for the current cell.
                                                    iXls = JarrModListBig(Chiave128.First).BigX(q, iDom)
                                                    For I2 As Short = 1 To nrdTgt
                                                        If TgtToBigPos(I2) = q Then
                                                            ' An offset of -1 copies the member directly. A
                                                            ' non-negative offset maps it through the entity's
                                                            ' XRELS relation. Any other offset leaves
                                                            ' TgtToBigIdx as it was.
                                                            If TgtToBigOff(I2) = -1 Then
                                                                TgtToBigIdx(I2) = iXls
                                                            ElseIf TgtToBigOff(I2) >= 0 Then
                                                                ' posso stabilire l'Xelem del campo Tgt
                                                                TgtToBigIdx(I2) = oDtb.ENT(DDeBig(q)).XCDR.XRELS_Get(iXls, TgtToBigOff(I2))
                                                            End If
                                                        ElseIf -TgtToBigPos(I2) = q Then
                                                            ' A hidden dimension collects all members related to
                                                            ' this source member into aList, with the count in
                                                            ' ct. The relation code passed is the offset plus 4.
                                                            If TgtToBigOff(I2) >= 0 Then
                                                                oDtb.ENT(DDeTgt(I2)).GetListRelated(oStm, TgtToBigOff(I2) + 4, iXls, aList, ct)
                                                            End If
                                                        End If
                                                    Next
                                                Next
                                                ' A positive aPos takes the derived index. Otherwise
                                                ' the negated fixed index is used, which gives 1 for
                                                ' virtual-built dimensions and 0 for propagated
                                                ' ones.
                                                For jj As Short = 1 To nrdTgt
                                                    If aPos(jj) > 0 Then
                                                        aIdx(jj) = TgtToBigIdx(jj)
                                                    Else
                                                        aIdx(jj) = -aPos(jj)
                                                    End If


                                                Next
                                                ' With no related list, one write is made. Otherwise
                                                ' there is one write per aList entry, each placed in
                                                ' the slot of the last hidden dimension.
                                                If ct = 0 Then
                                                    ' The write path follows the target engine:
                                                    ' AlignDo128 with the Decimal-keyed buffer for 2,
                                                    ' and AlignDo064 with the Double-keyed buffer
                                                    ' otherwise.
                                                    If oDDvTgt.EngineBit = 2 Then
                                                        AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                    Else
                                                        AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                    End If

                                                Else
                                                    ' aList is read from index 1 to ct. Only
                                                    ' aIdx(lastHiddenPos) changes between these writes.
                                                    For jj As Integer = 1 To ct
                                                        aIdx(lastHiddenPos) = aList(jj)
                                                        If oDDvTgt.EngineBit = 2 Then
                                                            AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                        Else
                                                            AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                        End If
                                                    Next

                                                End If

                                            End If
                                        End If

                                    Next ' loop idx dom in oggetto


                                ' Decimal records are walked the same way: the bit array comes
                                ' from the record, and packed values are read in set-bit order.
                                Case 2 ' DECIMAL silent
                                    Dim pBar5S As TYPES_DB.BAR5typeD
                                    Dim BitBar5S As BitArray
                                    ' ExBig picks this key's record from the Decimal record list.
                                    pBar5S = oDDvBig.BAR5lstD(ExBig)
                                    BitBar5S = pBar5S.BitArr
                                    ' Gestione SLICE  quì dovrà girare il Fori  per la visibilità 
                                    For iDom = 0 To oDDvBig.h_FLD_UB
                                        If BitBar5S(iDom) Then
                                            iExBig += 1
                                            ' A cell not selected in the row's SelJ still uses up
                                            ' its packed value, because iExBig was already
                                            ' advanced above.
                                            If JarrModListBig(Chiave128.First).SelJ(iDom) = 1 Then
                                                ' The Decimal value is left in TgtInBigValD for the
                                                ' writes below.
                                                TgtInBigValD = pBar5S.vals(iExBig)
                                                ' ora devo individuare posizione e valori nel Big selezionato
                                                For q As Short = 1 To nrjBig
                                                    iXls = JarrModListBig(Chiave128.First).BigX(q, iDom)
                                                    For I2 As Short = 1 To nrdTgt
                                                        If TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) = -1 Then
                                                                TgtToBigIdx(I2) = iXls
                                                            ElseIf TgtToBigOff(I2) >= 0 Then
                                                                ' posso stabilire l'Xelem del campo Tgt
                                                                TgtToBigIdx(I2) = oDtb.ENT(DDeBig(q)).XCDR.XRELS_Get(iXls, TgtToBigOff(I2))
                                                            End If
                                                        ElseIf -TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) >= 0 Then
                                                                oDtb.ENT(DDeTgt(I2)).GetListRelated(oStm, TgtToBigOff(I2) + 4, iXls, aList, ct)
                                                            End If
                                                        End If
                                                    Next
                                                Next
                                                ' j is reused here as the dimension counter, since
                                                ' its periods-per-year value is no longer needed.
                                                For j = 1 To nrdTgt
                                                    If aPos(j) > 0 Then
                                                        aIdx(j) = TgtToBigIdx(j)
                                                    Else
                                                        aIdx(j) = -aPos(j)
                                                    End If


                                                Next
                                                ' The number of writes follows ct, as in the BIT
                                                ' branch: one write, or one per related member.
                                                If ct = 0 Then
                                                    If oDDvTgt.EngineBit = 2 Then
                                                        AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                    Else
                                                        AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                    End If

                                                Else
                                                    For jj As Integer = 1 To ct
                                                        aIdx(lastHiddenPos) = aList(jj)
                                                        If oDDvTgt.EngineBit = 2 Then
                                                            AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                        Else
                                                            AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                        End If
                                                    Next

                                                End If

                                            End If
                                        End If

                                    Next ' loop idx dom in oggetto


                                ' C/4 records keep their flags as raw bits, so a new BitArray is
                                ' built from them for each key before the walk.
                                Case 3 ' vecchio tipo            C/4
                                    Dim pBar5I As TYPES_DB.BAR5typeI
                                    Dim BitBar5I As BitArray
                                    pBar5I = oDDvBig.BAR5lstI(ExBig)
                                    BitBar5I = New BitArray(pBar5I.bits)
                                    ' Gestione SLICE  quì dovrà girare il Fori  per la visibilità 
                                    For iDom = 0 To oDDvBig.h_FLD_UB
                                        If BitBar5I(iDom) Then
                                            ' Advances only for set bits, so the C/4 values stay
                                            ' aligned with the slots that hold data.
                                            iExBig += 1
                                            If JarrModListBig(Chiave128.First).SelJ(iDom) = 1 Then
                                                ' The C/4 value goes into the same TgtInBigValD
                                                ' field used for BIT and Decimal records.
                                                TgtInBigValD = pBar5I.vals(iExBig)
                                                ' ora devo individuare posizione e valori nel Big selezionato
                                                For q As Short = 1 To nrjBig
                                                    iXls = JarrModListBig(Chiave128.First).BigX(q, iDom)
                                                    For I2 As Short = 1 To nrdTgt
                                                        If TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) = -1 Then
                                                                TgtToBigIdx(I2) = iXls
                                                            ElseIf TgtToBigOff(I2) >= 0 Then
                                                                ' posso stabilire l'Xelem del campo Tgt
                                                                TgtToBigIdx(I2) = oDtb.ENT(DDeBig(q)).XCDR.XRELS_Get(iXls, TgtToBigOff(I2))
                                                            End If
                                                        ElseIf -TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) >= 0 Then
                                                                oDtb.ENT(DDeTgt(I2)).GetListRelated(oStm, TgtToBigOff(I2) + 4, iXls, aList, ct)
                                                            End If
                                                        End If
                                                    Next
                                                Next
                                                ' Assembles aIdx from derived and fixed indexes
                                                ' before the writes.
                                                For j = 1 To nrdTgt
                                                    If aPos(j) > 0 Then
                                                        aIdx(j) = TgtToBigIdx(j)
                                                    Else
                                                        aIdx(j) = -aPos(j)
                                                    End If


                                                Next
                                                If ct = 0 Then
                                                    If oDDvTgt.EngineBit = 2 Then
                                                        AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                    Else
                                                        AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                    End If

                                                Else
                                                    For jj As Integer = 1 To ct
                                                        aIdx(lastHiddenPos) = aList(jj)
                                                        If oDDvTgt.EngineBit = 2 Then
                                                            AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                        Else
                                                            AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                        End If
                                                    Next

                                                End If

                                            End If
                                        End If

                                    Next ' loop idx dom in oggetto


                                ' B/8 records provide a BitArray directly, so no conversion is
                                ' needed.
                                Case 4 ' vecchio tipo            B/8
                                    Dim pBar5C As TYPES_DB.BAR5typeC
                                    Dim BitBar5C As BitArray
                                    pBar5C = oDDvBig.BAR5lstC(ExBig)
                                    BitBar5C = pBar5C.BitArr
                                    ' Gestione SLICE  quì dovrà girare il Fori  per la visibilità 
                                    For iDom = 0 To oDDvBig.h_FLD_UB
                                        If BitBar5C(iDom) Then
                                            iExBig += 1
                                            If JarrModListBig(Chiave128.First).SelJ(iDom) = 1 Then
                                                ' B/8 values are stored scaled by 10000 and are
                                                ' divided back here, so 12345 becomes 1.2345.
                                                TgtInBigValD = pBar5C.vals(iExBig) / 10000
                                                ' ora devo individuare posizione e valori nel Big selezionato
                                                For q As Short = 1 To nrjBig
                                                    iXls = JarrModListBig(Chiave128.First).BigX(q, iDom)
                                                    For I2 As Short = 1 To nrdTgt
                                                        If TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) = -1 Then
                                                                TgtToBigIdx(I2) = iXls
                                                            ElseIf TgtToBigOff(I2) >= 0 Then
                                                                ' posso stabilire l'Xelem del campo Tgt
                                                                TgtToBigIdx(I2) = oDtb.ENT(DDeBig(q)).XCDR.XRELS_Get(iXls, TgtToBigOff(I2))
                                                            End If
                                                        ElseIf -TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) >= 0 Then
                                                                oDtb.ENT(DDeTgt(I2)).GetListRelated(oStm, TgtToBigOff(I2) + 4, iXls, aList, ct)
                                                            End If
                                                        End If
                                                    Next
                                                Next
                                                ' Fills aIdx for the B/8 cell, using the same aPos
                                                ' rule as the other branches.
                                                For j = 1 To nrdTgt
                                                    If aPos(j) > 0 Then
                                                        aIdx(j) = TgtToBigIdx(j)
                                                    Else
                                                        aIdx(j) = -aPos(j)
                                                    End If


                                                Next
                                                If ct = 0 Then
                                                    If oDDvTgt.EngineBit = 2 Then
                                                        AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                    Else
                                                        AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                    End If

                                                Else
                                                    For jj As Integer = 1 To ct
                                                        aIdx(lastHiddenPos) = aList(jj)
                                                        If oDDvTgt.EngineBit = 2 Then
                                                            AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                        Else
                                                            AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                        End If
                                                    Next

                                                End If

                                            End If
                                        End If

                                    Next ' loop idx dom in oggetto

                                ' Text records keep their own packed values and raw bits, which
                                ' are turned into a BitArray per key.
                                Case 5 ' vecchio tipo            TIPI TESTO  
                                    Dim pBar5T As TYPES_DB.BAR5typeT1
                                    Dim BitBar5T As BitArray
                                    pBar5T = oDDvBig.BAR5lstT1(ExBig)
                                    BitBar5T = New BitArray(pBar5T.bits)
                                    ' Gestione SLICE  quì dovrà girare il Fori  per la visibilità 
                                    For iDom = 0 To oDDvBig.h_FLD_UB
                                        If BitBar5T(iDom) Then
                                            iExBig += 1
                                            If JarrModListBig(Chiave128.First).SelJ(iDom) = 1 Then
                                                ' Text values are kept in TgtInBigValT1, not
                                                ' TgtInBigValD.
                                                TgtInBigValT1 = pBar5T.vals(iExBig)
                                                For q As Short = 1 To nrjBig

                                                    iXls = JarrModListBig(Chiave128.First).BigX(q, iDom)
                                                    For I2 As Short = 1 To nrdTgt

                                                        If TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) = -1 Then
                                                                TgtToBigIdx(I2) = iXls
                                                            ElseIf TgtToBigOff(I2) >= 0 Then
                                                                ' posso stabilire l'Xelem del campo Tgt
                                                                TgtToBigIdx(I2) = oDtb.ENT(DDeBig(q)).XCDR.XRELS_Get(iXls, TgtToBigOff(I2))
                                                            End If
                                                        ElseIf -TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) >= 0 Then
                                                                ' A hidden dimension receives its related members
                                                                ' for this text cell in the same way.
                                                                oDtb.ENT(DDeTgt(I2)).GetListRelated(oStm, TgtToBigOff(I2) + 4, iXls, aList, ct)
                                                            End If
                                                        End If
                                                    Next
                                                Next

                                                For j = 1 To nrdTgt
                                                    If aPos(j) > 0 Then
                                                        aIdx(j) = TgtToBigIdx(j)
                                                    Else
                                                        aIdx(j) = -aPos(j)
                                                    End If


                                                Next
                                                ' The text cell is written through the same
                                                ' target-engine dispatch as the numeric cells.
                                                If ct = 0 Then
                                                    If oDDvTgt.EngineBit = 2 Then
                                                        AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                    Else
                                                        AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                    End If

                                                Else
                                                    For jj As Integer = 1 To ct
                                                        aIdx(lastHiddenPos) = aList(jj)
                                                        If oDDvTgt.EngineBit = 2 Then
                                                            AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                        Else
                                                            AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                        End If
                                                    Next

                                                End If

                                            End If
                                        End If

                                    Next ' loop idx dom in oggetto

                                ' Gmema records: the raw bits become a BitArray, and the values
                                ' are kept in TgtInBigValG.
                                Case 7 ' vecchio tipo            tipo Gmema
                                    Dim pBar5G As TYPES_DB.BAR5typeG
                                    Dim BitBar5G As BitArray
                                    pBar5G = oDDvBig.BAR5lstG(ExBig)
                                    BitBar5G = New BitArray(pBar5G.bits)

                                    ' Gestione SLICE  quì dovrà girare il Fori  per la visibilità 
                                    For iDom = 0 To oDDvBig.h_FLD_UB
                                        If BitBar5G(iDom) Then
                                            iExBig += 1
                                            If JarrModListBig(Chiave128.First).SelJ(iDom) = 1 Then
                                                ' A Gmema value goes into its own shared field,
                                                ' TgtInBigValG.
                                                TgtInBigValG = pBar5G.vals(iExBig)
                                                For q As Short = 1 To nrjBig
                                                    iXls = JarrModListBig(Chiave128.First).BigX(q, iDom)
                                                    For I2 As Short = 1 To nrdTgt
                                                        If TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) = -1 Then
                                                                TgtToBigIdx(I2) = iXls
                                                            ElseIf TgtToBigOff(I2) >= 0 Then
                                                                ' posso stabilire l'Xelem del campo Tgt
                                                                TgtToBigIdx(I2) = oDtb.ENT(DDeBig(q)).XCDR.XRELS_Get(iXls, TgtToBigOff(I2))
                                                            End If
                                                        ElseIf -TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) >= 0 Then
                                                                oDtb.ENT(DDeTgt(I2)).GetListRelated(oStm, TgtToBigOff(I2) + 4, iXls, aList, ct)
                                                            End If
                                                        End If
                                                    Next
                                                Next
                                                For j = 1 To nrdTgt
                                                    If aPos(j) > 0 Then
                                                        aIdx(j) = TgtToBigIdx(j)
                                                    Else
                                                        aIdx(j) = -aPos(j)
                                                    End If


                                                Next
                                                ' Writes the Gmema cell once, or once per related
                                                ' member when ct is non-zero.
                                                If ct = 0 Then
                                                    If oDDvTgt.EngineBit = 2 Then
                                                        AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                    Else
                                                        AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                    End If

                                                Else
                                                    For jj As Integer = 1 To ct
                                                        aIdx(lastHiddenPos) = aList(jj)
                                                        If oDDvTgt.EngineBit = 2 Then
                                                            AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                        Else
                                                            AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                        End If
                                                    Next

                                                End If

                                            End If
                                        End If

                                    Next ' loop idx dom in oggetto
                            End Select
                        Next
                    ' Double-keyed source: the same per-key walk as the Decimal case, with REC
                    ' held as a Long and the shifted coordinate kept in front.
                    Case 1 ' REAL
                        Dim pBar5064 As TYPES_DB.BAR5typeS
                        Dim BitBar5064 As BitArray
                        Dim Chiave064 As TypedPairFast(Of Integer, Double)
                        Dim REC As Long
                        ' Total key count, used only for the progress percentage.
                        Dim ctr As Integer = oDDvBig.BAR5064.Count
                        Dim front As Double
                        For Each Chiave064 In oDDvBig.BAR5064.Keys()
                            ' The same per-key check on the summarizing list as in the Decimal
                            ' loop stops the spread with False.
                            If CLST_VISIBLE_CommonTypes.IamSlaveAny AndAlso oStm.oDtb.KLSsummarizingCubeIdxsNEXT.Contains(oDDvBig.idx) Then
                                Return False
                            End If
                            ' Same TimeLag rule as in the Decimal loop: records with no lag or a
                            ' zero lag are skipped, and the shifted time member must be selected.
                            If AllowNullTime Then
                                REC = Math.Truncate(Chiave064.Second / dmkBig(nrdBig)) + 1
                                If TimeLag.ContainsKey(REC) Then
                                    i = TimeLag(REC)
                                    If i Then
                                        If DDeSelA(oDDvSrc.time)(REC + i) = 0 Then Continue For
                                        ' A non-zero lag replaces the fixed offset for this key
                                        ' only. The next lagged key sets its own value.
                                        MyOffset = -i * dmkBig(nrdBig)
                                    Else
                                        Continue For
                                    End If
                                Else
                                    Continue For
                                End If
                            End If
                            ' Counts only keys that passed the time filter, as in the Decimal
                            ' loop.
                            y += 1
                            If y Mod BUF_LEN = 1 Then Z_Common.ProgressDataRead(oStm, y / ctr * 100, Msg)
                            ' MyOffset is subtracted, so with MyOffset 0 the key's own coordinate
                            ' is tested unchanged.
                            front = Chiave064.Second - MyOffset
                            ' The status test and the JarrMod row check are split into two skips
                            ' here. Together they match the single combined test of the Decimal
                            ' loop.
                            If Not InstatHAlign(front, aList, ct) Then Continue For
                            If Not JarrModListBig(Chiave064.First).InStatus Then Continue For

                            ' Record number in the typed list for this Double key.
                            ExBig = oDDvBig.BAR5064(Chiave064)

                            ' Reset for every key, so the packed values of each record are read
                            ' from index 0.
                            iExBig = -1 ' corrisponde ovviamente a  0 - 1

                            ' The branches below repeat the Decimal loop for each stored type.
                            ' Only the key type differs.
                            Select Case oDDvBig.typ
                                Case 1 ' vecchio tipo         BIT-
                                    ' BIT record for this key. Its bit array marks which slots
                                    ' carry values.
                                    pBar5064 = oDDvBig.BAR5lstS(ExBig)
                                    BitBar5064 = pBar5064.BitArr
                                    ' Gestione SLICE  quì dovrà girare il Fori  per la visibilità 
                                    For iDom = 0 To oDDvBig.h_FLD_UB
                                        ' A set bit means a stored value. Unset slots are skipped
                                        ' without using one.
                                        If BitBar5064(iDom) Then
                                            iExBig += 1
                                            If JarrModListBig(Chiave064.First).SelJ(iDom) = 1 Then ' la riga passa la selezione
                                                ' Stored in the shared TgtInBigValD field for the
                                                ' writes.
                                                TgtInBigValD = pBar5064.vals(iExBig)
                                                ' ora devo individuare posizione e valori nel Big selezionato
                                                For q As Short = 1 To nrjBig
                                                    ' Member at source position q for this cell, used to
                                                    ' derive the target indexes.
                                                    iXls = JarrModListBig(Chiave064.First).BigX(q, iDom)
                                                    For I2 As Short = 1 To nrdTgt
                                                        If TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) = -1 Then
                                                                TgtToBigIdx(I2) = iXls
                                                            ElseIf TgtToBigOff(I2) >= 0 Then
                                                                ' posso stabilire l'Xelem del campo Tgt
                                                                TgtToBigIdx(I2) = oDtb.ENT(DDeBig(q)).XCDR.XRELS_Get(iXls, TgtToBigOff(I2))
                                                            End If
                                                        ElseIf -TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) >= 0 Then
                                                                ' The related-member list for a hidden dimension is
                                                                ' gathered here, and its count is left in ct.
                                                                oDtb.ENT(DDeTgt(I2)).GetListRelated(oStm, TgtToBigOff(I2) + 4, iXls, aList, ct)
                                                            End If
                                                        End If
                                                    Next
                                                Next
                                                ' Positive aPos reads TgtToBigIdx, and non-positive
                                                ' aPos reads the negated fixed index.
                                                For j = 1 To nrdTgt
                                                    If aPos(j) > 0 Then
                                                        aIdx(j) = TgtToBigIdx(j)
                                                    Else
                                                        aIdx(j) = -aPos(j)
                                                    End If


                                                Next
                                                ' With ct zero the cell is written once. Otherwise
                                                ' it is written for every related member.
                                                If ct = 0 Then
                                                    If oDDvTgt.EngineBit = 2 Then
                                                        AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                    Else
                                                        AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                    End If

                                                Else
                                                    For jj As Integer = 1 To ct
                                                        aIdx(lastHiddenPos) = aList(jj)
                                                        If oDDvTgt.EngineBit = 2 Then
                                                            AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                        Else
                                                            AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                        End If
                                                    Next

                                                End If

                                            End If
                                        End If

                                    Next ' loop idx dom in oggetto


                                ' Decimal records under a Double key: the bit array and values
                                ' come from BAR5lstD.
                                Case 2 ' DECIMAL silent
                                    Dim pBar5S As TYPES_DB.BAR5typeD
                                    Dim BitBar5S As BitArray
                                    pBar5S = oDDvBig.BAR5lstD(ExBig)
                                    BitBar5S = pBar5S.BitArr
                                    ' Gestione SLICE  quì dovrà girare il Fori  per la visibilità 
                                    For iDom = 0 To oDDvBig.h_FLD_UB
                                        If BitBar5S(iDom) Then
                                            iExBig += 1
                                            ' Cells outside the row's selection are skipped after
                                            ' their value has already been counted.
                                            If JarrModListBig(Chiave064.First).SelJ(iDom) = 1 Then
                                                TgtInBigValD = pBar5S.vals(iExBig)
                                                ' ora devo individuare posizione e valori nel Big selezionato
                                                For q As Short = 1 To nrjBig
                                                    iXls = JarrModListBig(Chiave064.First).BigX(q, iDom)
                                                    For I2 As Short = 1 To nrdTgt
                                                        If TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) = -1 Then
                                                                TgtToBigIdx(I2) = iXls
                                                            ElseIf TgtToBigOff(I2) >= 0 Then
                                                                ' posso stabilire l'Xelem del campo Tgt
                                                                TgtToBigIdx(I2) = oDtb.ENT(DDeBig(q)).XCDR.XRELS_Get(iXls, TgtToBigOff(I2))
                                                            End If
                                                        ElseIf -TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) >= 0 Then
                                                                ' Fills aList for the hidden dimension from the
                                                                ' relation at the offset plus 4.
                                                                oDtb.ENT(DDeTgt(I2)).GetListRelated(oStm, TgtToBigOff(I2) + 4, iXls, aList, ct)
                                                            End If
                                                        End If
                                                    Next
                                                Next
                                                For j = 1 To nrdTgt
                                                    If aPos(j) > 0 Then
                                                        aIdx(j) = TgtToBigIdx(j)
                                                    Else
                                                        aIdx(j) = -aPos(j)
                                                    End If


                                                Next
                                                ' One write, or one write per aList entry,
                                                ' dispatched by the target engine.
                                                If ct = 0 Then
                                                    If oDDvTgt.EngineBit = 2 Then
                                                        AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                    Else
                                                        AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                    End If

                                                Else
                                                    For jj As Integer = 1 To ct
                                                        aIdx(lastHiddenPos) = aList(jj)
                                                        If oDDvTgt.EngineBit = 2 Then
                                                            AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                        Else
                                                            AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                        End If
                                                    Next

                                                End If

                                            End If
                                        End If

                                    Next ' loop idx dom in oggetto


                                ' C/4 records under a Double key: a new BitArray is built from the
                                ' raw bits for each key.
                                Case 3 ' vecchio tipo            C/4
                                    Dim pBar5I As TYPES_DB.BAR5typeI
                                    Dim BitBar5I As BitArray
                                    pBar5I = oDDvBig.BAR5lstI(ExBig)
                                    BitBar5I = New BitArray(pBar5I.bits)
                                    ' Gestione SLICE  quì dovrà girare il Fori  per la visibilità 
                                    For iDom = 0 To oDDvBig.h_FLD_UB
                                        If BitBar5I(iDom) Then
                                            iExBig += 1
                                            If JarrModListBig(Chiave064.First).SelJ(iDom) = 1 Then
                                                ' The C/4 value is stored unchanged in TgtInBigValD.
                                                TgtInBigValD = pBar5I.vals(iExBig)
                                                ' ora devo individuare posizione e valori nel Big selezionato
                                                For q As Short = 1 To nrjBig
                                                    iXls = JarrModListBig(Chiave064.First).BigX(q, iDom)
                                                    For I2 As Short = 1 To nrdTgt
                                                        If TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) = -1 Then
                                                                TgtToBigIdx(I2) = iXls
                                                            ElseIf TgtToBigOff(I2) >= 0 Then
                                                                ' posso stabilire l'Xelem del campo Tgt
                                                                TgtToBigIdx(I2) = oDtb.ENT(DDeBig(q)).XCDR.XRELS_Get(iXls, TgtToBigOff(I2))
                                                            End If
                                                        ElseIf -TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) >= 0 Then
                                                                oDtb.ENT(DDeTgt(I2)).GetListRelated(oStm, TgtToBigOff(I2) + 4, iXls, aList, ct)
                                                            End If
                                                        End If
                                                    Next
                                                Next
                                                For j = 1 To nrdTgt
                                                    If aPos(j) > 0 Then
                                                        aIdx(j) = TgtToBigIdx(j)
                                                    Else
                                                        aIdx(j) = -aPos(j)
                                                    End If


                                                Next
                                                ' Writes the C/4 cell through AlignDo128 or
                                                ' AlignDo064, according to the target engine.
                                                If ct = 0 Then
                                                    If oDDvTgt.EngineBit = 2 Then
                                                        AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                    Else
                                                        AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                    End If

                                                Else
                                                    For jj As Integer = 1 To ct
                                                        aIdx(lastHiddenPos) = aList(jj)
                                                        If oDDvTgt.EngineBit = 2 Then
                                                            AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                        Else
                                                            AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                        End If
                                                    Next

                                                End If

                                            End If
                                        End If

                                    Next ' loop idx dom in oggetto


                                ' B/8 records under a Double key provide their BitArray directly.
                                Case 4 ' vecchio tipo            B/8
                                    Dim pBar5C As TYPES_DB.BAR5typeC
                                    Dim BitBar5C As BitArray
                                    pBar5C = oDDvBig.BAR5lstC(ExBig)
                                    BitBar5C = pBar5C.BitArr
                                    ' Gestione SLICE  quì dovrà girare il Fori  per la visibilità 
                                    For iDom = 0 To oDDvBig.h_FLD_UB
                                        If BitBar5C(iDom) Then
                                            iExBig += 1
                                            If JarrModListBig(Chiave064.First).SelJ(iDom) = 1 Then
                                                ' Removes the 10000 scaling, as in the Decimal loop.
                                                TgtInBigValD = pBar5C.vals(iExBig) / 10000
                                                ' ora devo individuare posizione e valori nel Big selezionato
                                                For q As Short = 1 To nrjBig
                                                    iXls = JarrModListBig(Chiave064.First).BigX(q, iDom)
                                                    For I2 As Short = 1 To nrdTgt
                                                        If TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) = -1 Then
                                                                TgtToBigIdx(I2) = iXls
                                                            ElseIf TgtToBigOff(I2) >= 0 Then
                                                                ' posso stabilire l'Xelem del campo Tgt
                                                                TgtToBigIdx(I2) = oDtb.ENT(DDeBig(q)).XCDR.XRELS_Get(iXls, TgtToBigOff(I2))
                                                            End If
                                                        ElseIf -TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) >= 0 Then
                                                                oDtb.ENT(DDeTgt(I2)).GetListRelated(oStm, TgtToBigOff(I2) + 4, iXls, aList, ct)
                                                            End If
                                                        End If
                                                    Next
                                                Next
                                                For j = 1 To nrdTgt
                                                    If aPos(j) > 0 Then
                                                        aIdx(j) = TgtToBigIdx(j)
                                                    Else
                                                        aIdx(j) = -aPos(j)
                                                    End If


                                                Next
                                                ' The number of writes for the B/8 cell follows ct.
                                                If ct = 0 Then
                                                    If oDDvTgt.EngineBit = 2 Then
                                                        AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                    Else
                                                        AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                    End If

                                                Else
                                                    For jj As Integer = 1 To ct
                                                        aIdx(lastHiddenPos) = aList(jj)
                                                        If oDDvTgt.EngineBit = 2 Then
                                                            AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                        Else
                                                            AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                        End If
                                                    Next

                                                End If

                                            End If
                                        End If

                                    Next ' loop idx dom in oggetto

                                ' Text records under a Double key, with bits converted to a
                                ' BitArray for each key.
                                Case 5 ' vecchio tipo            TIPI TESTO  
                                    Dim pBar5T As TYPES_DB.BAR5typeT1
                                    Dim BitBar5T As BitArray
                                    pBar5T = oDDvBig.BAR5lstT1(ExBig)
                                    BitBar5T = New BitArray(pBar5T.bits)
                                    ' Gestione SLICE  quì dovrà girare il Fori  per la visibilità 
                                    For iDom = 0 To oDDvBig.h_FLD_UB
                                        If BitBar5T(iDom) Then
                                            iExBig += 1
                                            If JarrModListBig(Chiave064.First).SelJ(iDom) = 1 Then
                                                ' The text value goes into TgtInBigValT1.
                                                TgtInBigValT1 = pBar5T.vals(iExBig)
                                                For q As Short = 1 To nrjBig

                                                    iXls = JarrModListBig(Chiave064.First).BigX(q, iDom)
                                                    For I2 As Short = 1 To nrdTgt

                                                        If TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) = -1 Then
                                                                TgtToBigIdx(I2) = iXls
                                                            ElseIf TgtToBigOff(I2) >= 0 Then
                                                                ' posso stabilire l'Xelem del campo Tgt
                                                                TgtToBigIdx(I2) = oDtb.ENT(DDeBig(q)).XCDR.XRELS_Get(iXls, TgtToBigOff(I2))
                                                            End If
                                                        ElseIf -TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) >= 0 Then
                                                                oDtb.ENT(DDeTgt(I2)).GetListRelated(oStm, TgtToBigOff(I2) + 4, iXls, aList, ct)
                                                            End If
                                                        End If
                                                    Next
                                                Next

                                                For j = 1 To nrdTgt
                                                    If aPos(j) > 0 Then
                                                        aIdx(j) = TgtToBigIdx(j)
                                                    Else
                                                        aIdx(j) = -aPos(j)
                                                    End If


                                                Next
                                                ' Writes the text cell once, or once per related
                                                ' member.
                                                If ct = 0 Then
                                                    If oDDvTgt.EngineBit = 2 Then
                                                        AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                    Else
                                                        AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                    End If

                                                Else
                                                    For jj As Integer = 1 To ct
                                                        aIdx(lastHiddenPos) = aList(jj)
                                                        If oDDvTgt.EngineBit = 2 Then
                                                            AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                        Else
                                                            AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                        End If
                                                    Next

                                                End If

                                            End If
                                        End If

                                    Next ' loop idx dom in oggetto

                                ' Gmema records under a Double key, with bits converted to a
                                ' BitArray for each key.
                                Case 7 ' vecchio tipo            tipo Gmema
                                    Dim pBar5G As TYPES_DB.BAR5typeG
                                    Dim BitBar5G As BitArray
                                    pBar5G = oDDvBig.BAR5lstG(ExBig)
                                    BitBar5G = New BitArray(pBar5G.bits)

                                    ' Gestione SLICE  quì dovrà girare il Fori  per la visibilità 
                                    For iDom = 0 To oDDvBig.h_FLD_UB
                                        If BitBar5G(iDom) Then
                                            iExBig += 1
                                            If JarrModListBig(Chiave064.First).SelJ(iDom) = 1 Then
                                                ' The Gmema value goes into TgtInBigValG.
                                                TgtInBigValG = pBar5G.vals(iExBig)
                                                For q As Short = 1 To nrjBig
                                                    iXls = JarrModListBig(Chiave064.First).BigX(q, iDom)
                                                    For I2 As Short = 1 To nrdTgt
                                                        If TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) = -1 Then
                                                                TgtToBigIdx(I2) = iXls
                                                            ElseIf TgtToBigOff(I2) >= 0 Then
                                                                ' posso stabilire l'Xelem del campo Tgt
                                                                TgtToBigIdx(I2) = oDtb.ENT(DDeBig(q)).XCDR.XRELS_Get(iXls, TgtToBigOff(I2))
                                                            End If
                                                        ElseIf -TgtToBigPos(I2) = q Then
                                                            If TgtToBigOff(I2) >= 0 Then
                                                                oDtb.ENT(DDeTgt(I2)).GetListRelated(oStm, TgtToBigOff(I2) + 4, iXls, aList, ct)
                                                            End If
                                                        End If
                                                    Next
                                                Next
                                                For j = 1 To nrdTgt
                                                    If aPos(j) > 0 Then
                                                        aIdx(j) = TgtToBigIdx(j)
                                                    Else
                                                        aIdx(j) = -aPos(j)
                                                    End If


                                                Next
                                                ' The last write step of the Double loop, with the
                                                ' same ct rule as every branch.
                                                If ct = 0 Then
                                                    If oDDvTgt.EngineBit = 2 Then
                                                        AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                    Else
                                                        AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                    End If

                                                Else
                                                    For jj As Integer = 1 To ct
                                                        aIdx(lastHiddenPos) = aList(jj)
                                                        If oDDvTgt.EngineBit = 2 Then
                                                            AlignDo128(Propag, BAR5128, aIdx, False, False, CalcNeeded)
                                                        Else
                                                            AlignDo064(Propag, BAR5064, aIdx, False, False, CalcNeeded)

                                                        End If
                                                    Next

                                                End If

                                            End If
                                        End If

                                    Next ' loop idx dom in oggetto
                            End Select
                        Next
                    ' Engines 10 to 14: the per-key walk runs inside AlignDoTEN, one task per map.
                    ' The summarizing-list check happens once here rather than on every key.
                    Case 10 To 14 ' FRONEND JOB
                        If CLST_VISIBLE_CommonTypes.IamSlaveAny AndAlso oStm.oDtb.KLSsummarizingCubeIdxsNEXT.Contains(oDDvBig.idx) Then
                            Return False
                        End If
                        ' One new lock object per map index 0..MAPSnr0 is placed in the shared
                        ' SLK_TEN_MAP_TGT array before any task starts.
                        ReDim SLK_TEN_MAP_TGT(oDDvTgt.oDtb.MAPSnr0)
                        For JJ As Short = 0 To oDDvTgt.oDtb.MAPSnr0
                            SLK_TEN_MAP_TGT(JJ) = New Object
                        Next
                        Dim Tsk(oDDvTgt.oDtb.MAPSnr0) As Threading.Tasks.Task
                        For JJ As Short = 0 To oDDvTgt.oDtb.MAPSnr0
                            ' Each task receives its map index, the period shift i, the null-time
                            ' flag, the propagation list and the hidden slot computed above.
                            Tsk(JJ) = AlignDoTEN(JJ, aPos, AllowNullTime, Propag, i, CalcNeeded, lastHiddenPos)
                            ' With ThreadsOneByOne, each map's task is awaited before the next one
                            ' starts, so the maps run in sequence. Otherwise they all run together
                            ' and are awaited below.
                            If COMMON_TYPES_NET.ThreadsOneByOne Then
                                Tsk(JJ).Wait()
                            End If
                        Next
                        If Not COMMON_TYPES_NET.ThreadsOneByOne Then
                            ' WaitAll makes sure every map has finished before the conj and save
                            ' steps below run.
                            Threading.Tasks.Task.WaitAll(Tsk)
                        End If

                End Select

                '-------------------------------------------------------
                'fine della spalmatura dei dati, aggiornamento conj
                '-------------------------------------------------------


                If oDDvTgt.CNJ > 0 Then
                    ' Conj data is saved only if the spread raised IdxMax above the snapshot, or,
                    ' for a multi-map conj, if any map has a non-zero IdxsMax.
                    If oCnjTgt.iDDj > 0 Then
                        If oCnjTgt.IdxMax > IdxConj OrElse (oCnjTgt.ten AndAlso oCnjTgt.IdxsMax.Sum > 0) Then
                            Dim ss As New THREADS.CNJthreadClass(oStm, oCnjTgt, False)
                            ss.BEngCNJsave()
                        End If
                    End If
                End If

                'devo definire JarrModListTgt se stiamo lavorando in VirtualModeBuild
                If oDDvTgt.CNJ > 0 AndAlso VirtualBuilder Then
                    ' In virtual build mode the target's JarrMod lists are rebuilt from its conj
                    ' arrays, per map for a multi-map conj.
                    If oCnjTgt.ten Then
                        ReDim JarrModListTgtTEN(oStm.oDtb.MAPSnr0)
                        For JJ As Short = 0 To oDDvTgt.BAR5TEN.MAPSnr0
                            JarrModListTgtTEN(JJ) = New List(Of JarrModType)
                            ' The conj engine, 11 to 14, selects which typed array set feeds
                            ' JOBjarrTEN_LNG for this map. Other values leave that entry
                            ' unchanged.
                            Select Case oCnjTgt.EngineBit
                                Case 11
                                    JOBjarrTEN_LNG(JJ) = oCnjTgt.JAR5T1Ds(JJ).Arr5
                                Case 12
                                    JOBjarrTEN_LNG(JJ) = oCnjTgt.JAR5T2Ds(JJ).Arr5
                                Case 13
                                    JOBjarrTEN_LNG(JJ) = oCnjTgt.JAR5T3Ds(JJ).Arr5
                                Case 14
                                    JOBjarrTEN_LNG(JJ) = oCnjTgt.JAR5T4Ds(JJ).Arr5
                            End Select

                            nrcnj = oCnjTgt.IdxMaxRounded(JJ)
                            ' Number of h_FLD_NR-wide blocks minus one. IdxMaxRounded 255 with
                            ' h_FLD_NR 64 gives 256 / 64 - 1 = 3, so blocks 0 to 3 are built.
                            JarrModNr = (oCnjTgt.IdxMaxRounded(JJ) + 1) / oDDvTgt.h_FLD_NR - 1

                            For I1 As Integer = 0 To JarrModNr

                                Dim oJarris As JarrModType
                                oJarris = New JarrModType(oDDvTgt.h_FLD_UB)
                                ' Sparini, the first index of the block (0, 64, 128 and 192 in
                                ' that example), is a shared field set just before InstatJTEN,
                                ' which is not given it as an argument.
                                Sparini = I1 * oDDvTgt.h_FLD_NR
                                InstatJTEN(JJ, oJarris, oDDvTgt, oCnjTgt, nrjTgt, dmkTgt, DDeTgt)
                                JarrModListTgtTEN(JJ).Add(oJarris)
                            Next
                        Next
                    Else
                        ' Single-map conj: the 64-bit or 128-bit JAR5 array becomes the shared
                        ' JOBjarr source for the builders.
                        Select Case oCnjTgt.EngineBit
                            Case 1
                                JOBjarr064 = oCnjTgt.JAR5064.Arr5
                            Case 2
                                JOBjarr128 = oCnjTgt.JAR5128.Arr5
                        End Select

                        nrcnj = oCnjTgt.IdxMaxRounded

                        ' Same block-count rule as the per-map case above.
                        JarrModNr = (oCnjTgt.IdxMaxRounded + 1) / oDDvTgt.h_FLD_NR - 1

                        For I1 As Integer = 0 To JarrModNr

                            Dim oJarris As JarrModType
                            oJarris = New JarrModType(oDDvTgt.h_FLD_UB)
                            ' As above, Sparini has to hold the block start before the InstatJ
                            ' call for this block.
                            Sparini = I1 * oDDvTgt.h_FLD_NR
                            ' The conj engine chooses the Decimal builder (2) or the Double
                            ' builder.
                            If oCnjTgt.EngineBit = 2 Then
                                InstatJ128(oJarris, oDDvTgt, nrjTgt, dmkTgt, DDeTgt)
                            Else
                                InstatJ064(oJarris, oDDvTgt, nrjTgt, dmkTgt, DDeTgt)
                            End If
                            JarrModListTgt.Add(oJarris)
                        Next
                    End If


                End If
                ' Write-back follows the source engine again, matching the buffer that was created
                ' for it.
                Select Case oDDvBig.EngineBit
                    Case 2
                        For Each Riga As TypedPairFast(Of Integer, Decimal) In BAR5128.Keys
                            ' With CalcNeeded, each buffered row goes through AlignCalc before it
                            ' is saved.
                            If CalcNeeded Then
                                AlignCalc(BAR5128(Riga).boolX, BAR5128(Riga).wrecX, oDDvTgt.h_FLD_UB)
                            End If
                            ' The Decimal key goes in the 128-bit key argument and Nothing in the
                            ' 64-bit one. The sixth argument is Not CalcNeeded.
                            oDDvTgt.BAR5savePage(oStm, Nothing, Riga, BAR5128(Riga).boolX, BAR5128(Riga).wrecX, True, Not CalcNeeded, False)
                        Next
                    Case 1
                        For Each Riga As TypedPairFast(Of Integer, Double) In BAR5064.Keys
                            If CalcNeeded Then
                                AlignCalc(BAR5064(Riga).boolX, BAR5064(Riga).wrecX, oDDvTgt.h_FLD_UB)
                            End If
                            ' The reverse layout: the Double key goes first, and the Decimal slot
                            ' is Nothing.
                            oDDvTgt.BAR5savePage(oStm, Riga, Nothing, BAR5064(Riga).boolX, BAR5064(Riga).wrecX, True, Not CalcNeeded, False)
                        Next
                    Case 10 To 14
                        ' When the target tracks Previous variance, that variance is zeroed before
                        ' the calc pass and the save.
                        If oDDvTgt.tenVarianceList.Contains(BoardSharedStructures.VarianceModeEnum.Previous) Then
                            oDDvTgt.BAR5TEN.VarZerator(BoardSharedStructures.VarianceModeEnum.Previous)
                        End If
                        If CalcNeeded Then
                            ' The calc pass works on the element at index 1 of each time entry's
                            ' list, for every map, row and time key.
                            For JJ As Short = 0 To oDtb.MAPSnr0
                                For Each Riga As UInteger() In BAR5TEN(JJ).Keys
                                    For Each iTempo As Integer In BAR5TEN(JJ)(Riga).Keys
                                        AlignCalcTEN(BAR5TEN(JJ)(Riga)(iTempo)(1), oDDvTgt.h_FLD_UB)
                                    Next
                                Next
                            Next
                        End If
                        ' Saves run as one task per map, with the same ThreadsOneByOne choice as
                        ' the spreading tasks.
                        Dim Tsk2(oDDvTgt.oDtb.MAPSnr0) As Threading.Tasks.Task
                        For JJ As Short = 0 To oDDvTgt.oDtb.MAPSnr0
                            Tsk2(JJ) = TEN_Save(JJ, True, False, False)
                            If COMMON_TYPES_NET.ThreadsOneByOne Then
                                Tsk2(JJ).Wait()
                            End If
                        Next

                        ' In parallel mode every map's save must complete before True is returned.
                        If Not COMMON_TYPES_NET.ThreadsOneByOne Then
                            Threading.Tasks.Task.WaitAll(Tsk2)
                        End If
                End Select

                ' Success is reported only after all buffered rows have been passed to the save.
                ' The Finally block still runs after this return.
                Return True
                '-------------------------------------------------------
                'fine spalmatura dei valori
                '-------------------------------------------------------
                'the Big Slices are consumed and the 
                'Big Fori  works on the Reduced variables  _R_
                '-------------------------------------------------------
                'Release Lock on Cube
            Finally
                ' Gives back the read lease taken at the start. A virtual source took none, so
                ' this step is skipped for it.
                If Not oDDvBigIsVirtual Then
                    SyncLock oDDvBig.SLK_DDV_COUNTERS
                        ' Math.Max keeps the counter from going below zero, for example when an
                        ' exception was thrown before the increment.
                        oDDvBig.SLK_READING_COUNTER = Math.Max(0, oDDvBig.SLK_READING_COUNTER - 1)
                        ' Only when the last reader leaves is SLK_READING set again, which
                        ' releases whoever waits on the cube's reader event.
                        If oDDvBig.SLK_READING_COUNTER = 0 Then
                            ' solo quando il cubo non è in uso  da parte di alcuno lo  rilascio e lo rendo disponibile in scrittura
                            ' resetto perchè se vogliamo allineare RisBUF ( i target ) e poi produrre un nuovo BIG, che avrà lo stesso valore di RisBuf, occorerebbe che 
                            ' se qualcuno è residuato sul proprio Fori non sia messo in condizioni di scrivere ed il busy servirebbe per farlo slittare ad altra versione
                            oDDvBig.SLK_READING.Set()
                        End If
                    End SyncLock
                End If

            End Try

        End Function

    End Class
End Module
