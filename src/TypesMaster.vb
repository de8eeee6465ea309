' Keeps a day number and a download counter either on the in-memory database object or in the
' header of a binary "Bdb.klm" file, and KLMverSetToDTB writes to both when shared storage is on.
' It also sends a delta packet to a remote node and builds block-wise selection lists from profile
' bit arrays. KLM_DL_Class captures all of its inputs in the constructor, so Exec can run later on
' another thread and signal the caller through an event. ProfileClass instances for joined tables
' read the bit arrays of the element profiles reached through oDtb.Profile, so those element
' profiles must be filled before SetJarrModList runs on a joined table.
Imports COMMON_TYPES_D

Public Module TypesMaster

    ''' <summary>
    ''' Copies the two counters from the object and always returns True.
    ''' </summary>
    Public Function KLMverGetFromDTB(ByVal oDtb As oDtbType,
                                     ByRef TodayNR As Integer,
                                     ByRef DLCounter As Long) As Boolean

        TodayNR = oDtb.KLMTodayNr
        DLCounter = oDtb.KLMDLCounter

        Return True

    End Function
    ''' <summary>
    ''' FilePath is joined directly to the file name, so it must already end with a separator. The
    ''' method returns False, with both counters zeroed, when the file is missing or any read fails.
    ''' </summary>
    Public Function KLMverGetFromThisPath(ByVal FilePath As String,
                                          ByRef TodayNR As Integer,
                                          ByRef DLCounter As Long) As Boolean

        Dim fileName As String
        Dim tmpFile As Short = 0

        TodayNR = 0
        DLCounter = 0

        Try

            fileName = FilePath & "Bdb.klm"
            If FileExists(fileName) Then

                'apertura files binari 
                tmpFile = FreeFile()

                tmpFile = FreeFile()
                FileOpen(tmpFile, fileName, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)

                'header
                FileGet(tmpFile, TodayNR, 1)
                ' TodayNR is read as 4 bytes starting at byte 1, and DLCounter as the next 8 bytes
                ' from the current position. This is the layout KLMverSetToThisPath writes.
                FileGet(tmpFile, DLCounter)

                '==============================================
                FileClose(tmpFile)

                Return True

            Else
                TodayNR = 0
                DLCounter = 0
                Return False
            End If

        Catch ex As Exception
            ' tmpFile is nonzero only after FreeFile has returned, so the handle is closed only if
            ' it was obtained.
            If tmpFile <> 0 Then FileClose(tmpFile)
            TodayNR = 0
            DLCounter = 0
            Return False
        End Try

    End Function
    ''' <summary>
    ''' The object is updated first, and the file copy is refreshed only when KLSsharedStorage is
    ''' set. pathDbNam is used as the directory prefix.
    ''' </summary>
    Public Sub KLMverSetToDTB(ByVal oDtb As oDtbType,
                              ByVal TodayNR As Integer,
                              ByVal DLCounter As Long)

        oDtb.KLMTodayNr = TodayNR
        oDtb.KLMDLCounter = DLCounter

        If oDtb.KLSsharedStorage Then

            Call KLMverSetToThisPath(oDtb.pathDbNam, TodayNR, DLCounter)
        End If

    End Sub
    ''' <summary>
    ''' Writes the header that KLMverGetFromThisPath reads, so changing the type or order of the two
    ''' values breaks existing files. Binary mode creates the file when it is missing. Errors end in
    ''' the Catch, so the caller carries on whether or not the header was written.
    ''' </summary>
    Public Sub KLMverSetToThisPath(ByVal FilePath As String,
                                   ByVal TodayNR As Integer,
                                   ByVal DLCounter As Long)

        Dim fileName As String
        Dim tmpFile As Short = 0

        Try

            fileName = FilePath & "Bdb.klm"

            'apertura files binari 
            tmpFile = FreeFile()

            ' Shared mode lets KLMverGetFromThisPath, which also opens with OpenShare.Shared, read
            ' the file while it is open here.
            FileOpen(tmpFile, fileName, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)

            'header
            FilePut(tmpFile, TodayNR, 1)
            FilePut(tmpFile, DLCounter)

            FileClose(tmpFile)

        Catch ex As Exception
            If tmpFile <> 0 Then FileClose(tmpFile)
        End Try

    End Sub

    ''' <summary>
    ''' Holds a snapshot of one send to a slave. Exec takes a plain Object state so it can be run as
    ''' a callback on another thread.
    ''' </summary>
    Public NotInheritable Class KLM_DL_Class
        Private SlaveAddress As String
        Private SlaveName As String
        Private BasePort As Integer
        Private oDtb As oDtbType
        Private DbNam As String
        Private KLMdeltaCubes As WCF_ServiceObjectTypes.KLSdeltaCubesType
        Private KLMdeltaJarrs As WCF_ServiceObjectTypes.KLSdeltaJarrsType
        Private KLMdeltaEnts As WCF_ServiceObjectTypes.KLSdeltaEntsType
        Private TodayNR As Integer
        Private DLCounter As Long
        '
        Public Sub New(ByVal _SlaveName As String,
                       ByVal _oDtb As oDtbType,
                       ByVal _TodayNR As Integer,
                       ByVal _DLCounter As Long,
                       ByVal _KLMdeltaEnts As WCF_ServiceObjectTypes.KLSdeltaEntsType,
                       ByVal _KLMdeltaJarrs As WCF_ServiceObjectTypes.KLSdeltaJarrsType,
                       ByVal _KLMdeltaCubes As WCF_ServiceObjectTypes.KLSdeltaCubesType,
                       ByVal _SlaveAddress As String, ByVal _BasePort As Integer)

            oDtb = _oDtb
            ' DbNam is copied at construction, so a later change to oDtb.DbNam does not reach the
            ' request.
            DbNam = _oDtb.DbNam
            TodayNR = _TodayNR
            DLCounter = _DLCounter
            KLMdeltaEnts = _KLMdeltaEnts
            KLMdeltaJarrs = _KLMdeltaJarrs
            KLMdeltaCubes = _KLMdeltaCubes
            SlaveName = _SlaveName
            SlaveAddress = _SlaveAddress
            BasePort = _BasePort

        End Sub
        ''' <summary>
        ''' Opens a client to SlaveAddress on BasePort + 5 (for example, 8000 gives 8005) and sends
        ''' the captured counters and deltas. Cubes are compacted only now, not in the constructor.
        ''' Exceptions are swallowed, and the Finally block still signals and records timing, so a
        ''' waiting caller is released even when the send fails.
        ''' </summary>
        Public Sub Exec(ByVal state As Object)

            Dim dtStart As Integer = GetTickCount()

            Try

                Dim clsIntRem1 As WCF_ImplementsSender.RemoteClusterService
                clsIntRem1 = New WCF_ImplementsSender.RemoteClusterService(SlaveAddress, BasePort + 5)

                Dim KLM_DLRequest As New WCF_ServiceObjectTypes.KLM_DLRequest
                With KLM_DLRequest
                    .DbNam = DbNam
                    .TodayNR = TodayNR
                    .DLCounter = DLCounter
                    .KLMdeltaEnts = KLMdeltaEnts
                    .KLMdeltaJarrs = KLMdeltaJarrs
                    ' 11.07.2019
                    ' riduce dimensioni del messaggio e preserva il ciclo core impegnato da Far -> WCF
                    .KLMdeltaCubes = KLMgetCubesCompact(oDtb, KLMdeltaCubes)
                End With

                Call clsIntRem1.KLM_DL(KLM_DLRequest, SlaveAddress)
            Catch objExc As Exception
            Finally
                ' state must be Nothing or an AutoResetEvent; any other type makes CType throw
                ' inside Finally.
                If Not IsNothing(state) Then
                    CType(state, System.Threading.AutoResetEvent).Set()
                End If
                ' dtStart comes from GetTickCount at entry, so the recorded time covers both
                ' building the request and the remote call.
                Call ElapsedSet(dtStart, 2, True)
            End Try

        End Sub
    End Class

    Public NotInheritable Class ProfileClass

        ''' <summary>
        ''' Bit n marks 1-based position n as selected. The array exists only when DDeDDj &gt; 0.
        ''' </summary>
        Public DDeBitArray As System.Collections.BitArray
        '
        Public JarrModList As Generic.List(Of JOB_02.JarrModType)
        ''' <summary>
        ''' JarrModList and JarrModList_Day are kept separately because each uses its own block
        ''' width: h_FLD_NR or h_FLD_NR_DAY.
        ''' </summary>
        Public JarrModList_Day As Generic.List(Of JOB_02.JarrModType)
        '
        Private xMax As Integer
        Private nrcnj As Integer
        Private JarrModNr As Integer
        Private h_FLD_NR As Integer
        Private h_FLD_UB As Integer
        ''' <summary>
        ''' A positive value indexes oDtb.DDe. Zero or a negative value is the negated index into
        ''' oDtb.DDj.
        ''' </summary>
        Private DDeDDj As Short
        '
        Public Sub New(ByVal _DDeDDj As Short, ByVal _xMax As Integer)

            DDeDDj = _DDeDDj
            xMax = _xMax
            ' The size is xMax + 1 so that positions 1..xMax index directly; slot 0 is never read
            ' by ProfileInstatN.
            If _DDeDDj > 0 Then DDeBitArray = New System.Collections.BitArray(xMax + 1)

        End Sub
        ''' <summary>
        ''' The target list is created or cleared, and the block width is set, before the emptiness
        ''' checks. An empty source therefore leaves an empty list, not a stale one.
        ''' </summary>
        Sub SetJarrModList(ByVal oDtb As oDtbType,
                           ByVal Daily As Boolean)
            ' produce liste per stati
            ' 1) profile engine
            ' 2) JOB_02 (snapshot)

            Dim tmp As Integer

            Dim xJarrModList As Generic.List(Of JOB_02.JarrModType)

            If Daily Then

                h_FLD_NR = oDtb.h_FLD_NR_DAY
                If IsNothing(JarrModList_Day) Then
                    JarrModList_Day = New Generic.List(Of JOB_02.JarrModType)
                Else
                    JarrModList_Day.Clear()
                End If
                xJarrModList = JarrModList_Day

            Else

                h_FLD_NR = oDtb.h_FLD_NR
                If IsNothing(JarrModList) Then
                    JarrModList = New Generic.List(Of JOB_02.JarrModType)
                Else
                    JarrModList.Clear()
                End If
                xJarrModList = JarrModList

            End If
            ' h_FLD_UB is the last slot index inside a block.
            h_FLD_UB = h_FLD_NR - 1

            If DDeDDj > 0 AndAlso oDtb.DDe(DDeDDj).xMax = 0 Then Exit Sub
            If DDeDDj <= 0 AndAlso oDtb.DDj(CType(DDeDDj * -1, Short)).IdxMax = 0 Then Exit Sub

            If DDeDDj > 0 Then

                Dim i As Short = DDeDDj

                With oDtb.DDe(i)
                    ' Rounds xMax up to a multiple of the block width. For example, with xMax = 25
                    ' and h_FLD_NR = 10, Truncate(24/10 + 1) = 3 gives 30, so JarrModNr = 2 and
                    ' the blocks start at 0, 10 and 20.
                    nrcnj = Math.Truncate(((oDtb.DDe(i).xMax - 1) / h_FLD_NR + 1)) * h_FLD_NR
                End With

                JarrModNr = CInt(nrcnj / h_FLD_NR - 1)
                For k As Integer = 0 To JarrModNr
                    Dim LivSx As New JOB_02.JarrModType(h_FLD_UB)
                    ' tmp is the zero-based start offset of block k, which each ProfileInstat
                    ' routine receives as Sparini.
                    tmp = k * h_FLD_NR

                    Call ProfileInstatN(LivSx, tmp)
                    '
                    xJarrModList.Add(LivSx)
                    '
                Next
            Else

                Dim j As Short = CType(DDeDDj * -1, Short)

                With oDtb.DDj(j)

                    nrcnj = .IdxMaxRounded

                    ' IdxMaxRounded is treated as the last index of a range that is a multiple of
                    ' the block width. For example, 99 with width 10 gives 100/10 - 1 = 9, so
                    ' there are blocks 0..9.
                    JarrModNr = CInt((.IdxMaxRounded + 1) / h_FLD_NR - 1)

                    For k As Integer = 0 To JarrModNr
                        Dim LivSx As New JOB_02.JarrModType(h_FLD_UB)
                        tmp = k * h_FLD_NR

                        ' For the tensor kinds, each map 0..MAPSnr0 is scanned into the same
                        ' block. Slots are only ever set to 1, so a slot ends up selected if it
                        ' qualifies in any map.
                        Select Case .EngineBit

                            Case BoardSharedStructures.EngineBit.J064

                                Call ProfileInstatJ064(oDtb, oDtb.DDj(j), LivSx, tmp, .JAR5064.Arr5)

                            Case BoardSharedStructures.EngineBit.J128

                                Call ProfileInstatJ128(oDtb, oDtb.DDj(j), LivSx, tmp, .JAR5128.Arr5)

                            Case BoardSharedStructures.EngineBit.J1DT

                                For t As Short = 0 To oDtb.MAPSnr0
                                    Call ProfileInstatJTEN_LNG(oDtb, oDtb.DDj(j), LivSx, tmp, .JAR5T1Ds(t).Arr5)
                                Next

                            Case BoardSharedStructures.EngineBit.J2DT

                                For t As Short = 0 To oDtb.MAPSnr0
                                    Call ProfileInstatJTEN_LNG(oDtb, oDtb.DDj(j), LivSx, tmp, .JAR5T2Ds(t).Arr5)
                                Next

                            Case BoardSharedStructures.EngineBit.J3DT

                                For t As Short = 0 To oDtb.MAPSnr0
                                    Call ProfileInstatJTEN_LNG(oDtb, oDtb.DDj(j), LivSx, tmp, .JAR5T3Ds(t).Arr5)
                                Next

                            Case BoardSharedStructures.EngineBit.J4DT

                                For t As Short = 0 To oDtb.MAPSnr0
                                    Call ProfileInstatJTEN_LNG(oDtb, oDtb.DDj(j), LivSx, tmp, .JAR5T4Ds(t).Arr5)
                                Next

                        End Select
                        '
                        xJarrModList.Add(LivSx)
                        '
                    Next

                End With
            End If
        End Sub
        ''' <summary>
        ''' Slot l of a block starting at Sparini maps to position Sparini + l + 1. For example,
        ''' Sparini 20 and l 4 give position 25. Positions above xMax in the padded last block stay
        ''' unselected.
        ''' </summary>
        Private Sub ProfileInstatN(ByVal JM As JOB_02.JarrModType,
                                   ByVal Sparini As Integer)

            Dim DeCod As Long

            Dim dd As Integer = Sparini

            For l As Short = 0 To h_FLD_UB

                dd += 1

                DeCod = dd

                If DeCod <= xMax Then

                    If DDeBitArray(DeCod) = True Then

                        JM.SelJ(l) = 1
                        JM.InStatus = True

                    End If

                End If

            Next l

        End Sub
        ''' <summary>
        ''' Slot l reads stored value i = Sparini + l from a list chunked into K_JARR-sized arrays,
        ''' and -1 marks an empty slot. The value is decoded as a mixed-radix number whose place
        ''' weights are dmk(nrd) down to dmk(1). The slot is selected only if every decoded position
        ''' is set in its dimension's profile. For example, with dmk(2) = 10, dmk(1) = 1 and value
        ''' 23: k = 2 gives Truncate(2.3) + 1 = 3; k = 1 gives remainder 23 - 2*10 = 3, so 3/1 + 1 =
        ''' 4.
        ''' </summary>
        Private Sub ProfileInstatJ128(ByVal oDtb As oDtbType,
                                      ByVal oDDj As TYPES_DB.DDjType,
                                      ByVal JM As JOB_02.JarrModType,
                                      ByVal Sparini As Integer,
                                      ByVal JOBjarr128 As List(Of Decimal())) ' in pratica impegnati occorre leggere vettore e non lista

            Dim JdimDe As Long
            Dim dd As Long
            Dim XCumQuotAnt As Decimal
            Dim XCumQuot As Decimal
            Dim nrd0i As Short

            Dim i As Integer = Sparini - 1

            For l As Short = 0 To h_FLD_UB

                i += 1
                XCumQuot = JOBjarr128(i \ K_JARR)(i Mod K_JARR)

                If XCumQuot <> -1 Then

                    XCumQuotAnt = 0
                    nrd0i = 0

                    For k As Short = oDDj.Dims.nrd To 1 Step -1

                        ' A zero previous weight marks the first, most significant step, so this
                        ' relies on every dmk being nonzero.
                        If XCumQuotAnt = 0 Then

                            JdimDe = Math.Truncate(XCumQuot / oDDj.Dims.dmk(k)) + 1

                            XCumQuotAnt = oDDj.Dims.dmk(k)

                        Else

                            dd = CType(Math.Truncate(XCumQuot / XCumQuotAnt), Long)

                            dd = CType(((XCumQuot) - (CDec(dd) * XCumQuotAnt)), Long)

                            XCumQuotAnt = oDDj.Dims.dmk(k)

                            JdimDe = Math.Truncate(dd / XCumQuotAnt) + 1

                        End If

                        ' The first failing dimension ends the loop, which leaves nrd0i below nrd.
                        ' OrElse skips the bit lookup once JdimDe exceeds xMax.
                        If (JdimDe > xMax) OrElse (oDtb.Profile(oDDj.Dims.DDe(k)).DDeBitArray(JdimDe) = False) Then Exit For

                        nrd0i += 1S

                    Next

                    If nrd0i = oDDj.Dims.nrd Then

                        JM.SelJ(l) = 1
                        JM.InStatus = True

                    End If

                End If
            Next l
        End Sub
        ''' <summary>
        ''' Uses the same decoding as ProfileInstatJ128, but on Double values, so the division and
        ''' the remainder are done in floating point before converting to Long.
        ''' </summary>
        Private Sub ProfileInstatJ064(ByVal oDtb As oDtbType,
                                      ByVal oDDj As TYPES_DB.DDjType,
                                      ByVal JM As JOB_02.JarrModType,
                                      ByVal Sparini As Integer,
                                      ByVal JOBjarr064 As List(Of Double())) ' in pratica impegnati occorre leggere vettore e non lista

            Dim JdimDe As Long
            Dim dd As Long
            Dim XCumQuotAnt As Double
            Dim XCumQuot As Double
            Dim nrd0i As Short

            Dim i As Integer = Sparini - 1

            For l As Short = 0 To h_FLD_UB

                i += 1
                XCumQuot = JOBjarr064(i \ K_JARR)(i Mod K_JARR)

                If XCumQuot <> -1 Then

                    XCumQuotAnt = 0
                    nrd0i = 0

                    For k As Short = oDDj.Dims.nrd To 1 Step -1

                        If XCumQuotAnt = 0 Then

                            JdimDe = Math.Truncate(XCumQuot / CType(oDDj.Dims.dmk(k), Double)) + 1

                            XCumQuotAnt = oDDj.Dims.dmk(k)

                        Else

                            dd = CType(Math.Truncate(XCumQuot / XCumQuotAnt), Long)

                            ' The remainder is computed in Double and then converted, which gives
                            ' the offset within the previous, larger weight.
                            dd = CType(((XCumQuot) - (dd * XCumQuotAnt)), Long)

                            XCumQuotAnt = oDDj.Dims.dmk(k)

                            JdimDe = Math.Truncate(dd / XCumQuotAnt) + 1

                        End If

                        If (JdimDe > xMax) OrElse (oDtb.Profile(oDDj.Dims.DDe(k)).DDeBitArray(JdimDe) = False) Then Exit For

                        nrd0i += 1S

                    Next

                    If nrd0i = oDDj.Dims.nrd Then

                        JM.SelJ(l) = 1
                        JM.InStatus = True

                    End If

                End If
            Next l
        End Sub
        ''' <summary>
        ''' Uses the same decoding as ProfileInstatJ128 on one map's ULong values, each widened to
        ''' Double before the -1 test and the arithmetic.
        ''' </summary>
        Private Sub ProfileInstatJTEN_LNG(ByVal oDtb As oDtbType,
                                          ByVal oDDj As TYPES_DB.DDjType,
                                          ByVal JM As JOB_02.JarrModType,
                                          ByVal Sparini As Integer,
                                          ByVal JOBjarrTEN As List(Of ULong())) ' in pratica impegnati occorre leggere vettore e non lista

            Dim JdimDe As Long
            Dim dd As Long
            Dim XCumQuotAnt As Double
            Dim XCumQuot As Double
            Dim nrd0i As Short

            Dim i As Integer = Sparini - 1

            For l As Short = 0 To h_FLD_UB

                i += 1
                XCumQuot = JOBjarrTEN(i \ K_JARR)(i Mod K_JARR)

                If XCumQuot <> -1 Then

                    XCumQuotAnt = 0
                    nrd0i = 0

                    For k As Short = oDDj.Dims.nrd To 1 Step -1

                        If XCumQuotAnt = 0 Then

                            JdimDe = Math.Truncate(XCumQuot / CType(oDDj.Dims.dmk(k), Double)) + 1

                            XCumQuotAnt = oDDj.Dims.dmk(k)

                        Else

                            dd = CType(Math.Truncate(XCumQuot / XCumQuotAnt), Long)

                            dd = CType(((XCumQuot) - (dd * XCumQuotAnt)), Long)

                            XCumQuotAnt = oDDj.Dims.dmk(k)

                            JdimDe = Math.Truncate(dd / XCumQuotAnt) + 1

                        End If

                        If (JdimDe > xMax) OrElse (oDtb.Profile(oDDj.Dims.DDe(k)).DDeBitArray(JdimDe) = False) Then Exit For

                        nrd0i += 1S

                    Next

                    If nrd0i = oDDj.Dims.nrd Then

                        JM.SelJ(l) = 1
                        JM.InStatus = True

                    End If

                End If
            Next l
        End Sub
    End Class

End Module
