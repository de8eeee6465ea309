' Grows the maximum item counts (dmx) of selected entities and rebuilds every DDv and DDj that
' depends on them. MxDynGo picks the target entities and gathers the affected DDe, DDv and DDj.
' MxDynDDvMXnte and MxDynDDjMXnte then park each current content in the MxDyn fields and reset the
' live storage. Only after that does SetMaxItemNrCUR write the new dmx values. Once sizes are
' reread, one MxDynClass worker per non-empty DDv runs on the thread pool, and after the join all
' data and the XML dictionaries are saved.
Imports System.Threading
Imports System.Reflection

Imports BoardSharedStructures
Imports BoardUtilities
Imports COMMON_TYPES_NET

Module Mx_Dyn

    ''' <summary>
    ''' Snapshots one DDv before its sizes change: after loading, the dmk clone, the engine bit and
    ''' each BAR5 container are assigned to the matching MxDyn fields. Only the 64-bit or the
    ''' 128-bit container is assigned, chosen by EngineBit, and the live storage is then
    ''' reinitialized. Always returns True.
    ''' </summary>
    Public Function MxDynDDvMXnte(oStm As oStmType, oDDv As TYPES_DB.DDvType) As Boolean


        oDDv.BAR5Load(oStm, True)

        oDDv.Dims.dmkMxDyn = Cloner.Clone(oDDv.Dims.dmk)
        oDDv.EngineBitMxDyn = oDDv.EngineBit
        If oDDv.EngineBit = EngineBit.EngineBit128 Then
            oDDv.BAR5128MxDyn = oDDv.BAR5128
        Else
            oDDv.BAR5064MxDyn = oDDv.BAR5064
        End If
        oDDv.BAR5lstSMxDyn = oDDv.BAR5lstS
        oDDv.BAR5lstDMxDyn = oDDv.BAR5lstD
        oDDv.BAR5lstIMxDyn = oDDv.BAR5lstI
        oDDv.BAR5lstCMxDyn = oDDv.BAR5lstC
        oDDv.BAR5lstT1MxDyn = oDDv.BAR5lstT1
        oDDv.BAR5lstGMxDyn = oDDv.BAR5lstG
        oDDv.BAR5lstT3MxDyn = oDDv.BAR5lstT3
        oDDv.BAR5lstBitMxDyn = oDDv.BAR5lstBit

        ' For typ 8 the name is path, nam and a four-digit ver, e.g. ver 7 gives nam0007.bmb. Any
        ' older copy under that name plus an underscore is deleted first, because the move or
        ' rename to the underscore name fails if the target exists.
        If oDDv.typ = 8 Then 'se è tabella BINARY elimino il file
            oDDv.MxDynBLOBfileName = oStm.oDtb.pathDbNam & oDDv.nam & Format(oDDv.ver, "0000") & ".bmb"
            If IO.Directory.Exists(oDDv.MxDynBLOBfileName & "_") Then : IO.Directory.Delete(oDDv.MxDynBLOBfileName & "_", True) : End If

            If IO.Directory.Exists(oDDv.MxDynBLOBfileName) Then : IO.Directory.Move(oDDv.MxDynBLOBfileName, oDDv.MxDynBLOBfileName & "_") : End If

            If FileExists(oDDv.MxDynBLOBfileName & "_") Then : FileKill(oDDv.MxDynBLOBfileName & "_") : End If
            If FileExists(oDDv.MxDynBLOBfileName) Then : Rename(oDDv.MxDynBLOBfileName, oDDv.MxDynBLOBfileName & "_") : End If
        End If

        oDDv.InitializeBAR5(oStm, True, True, False, False, -1, False)

        Return True
    End Function


    ''' <summary>
    ''' Snapshots one DDj: the active container's Arr5 moves to Arr5MxDyn and the live Arr5 is
    ''' cleared. Returns False when IdxMax is 0 or Dic5 is Nothing, but by then the dmk and engine
    ''' bit copies are already made.
    ''' </summary>
    Public Function MxDynDDjMXnte(oStm As oStmType, oDDj As TYPES_DB.DDjType) As Boolean

        If Not oDDj.run Then
            RGB_00.ApriCNJ(oStm, oDDj.iDDj)
        End If

        oDDj.Dims.dmkMxDyn = Cloner.Clone(oDDj.Dims.dmk)
        oDDj.EngineBitMxDyn = oDDj.EngineBit
        If oDDj.EngineBit = EngineBit.EngineBit128 Then
            If oDDj.IdxMax = 0 OrElse IsNothing(oDDj.JAR5128.Dic5) Then
                GoTo ExitFalse
            End If

            ' When Arr5 is Nothing or empty, WrapToArray is called with IdxMaxRounded first, so
            ' the snapshot never takes an empty Arr5.
            If IsNothing(oDDj.JAR5128.Arr5) OrElse oDDj.JAR5128.Arr5.Count = 0 Then
                oDDj.JAR5128.WrapToArray(oDDj.IdxMaxRounded())
            End If
            oDDj.JAR5128.Arr5MxDyn = oDDj.JAR5128.Arr5
            oDDj.JAR5128.Arr5 = Nothing

        Else
            If oDDj.IdxMax = 0 OrElse IsNothing(oDDj.JAR5064.Dic5) Then
                GoTo ExitFalse
            End If

            If IsNothing(oDDj.JAR5064.Arr5) OrElse oDDj.JAR5064.Arr5.Count = 0 Then
                oDDj.JAR5064.WrapToArray(oDDj.IdxMaxRounded())
            End If
            oDDj.JAR5064.Arr5MxDyn = oDDj.JAR5064.Arr5
            oDDj.JAR5064.Arr5 = Nothing

        End If

        ' Saving IdxMax, zeroing it and reinitializing JAR5 happen inside one SLK_CNJ lock, so
        ' other code holding that lock never sees a partial reset.
        SyncLock oDDj.SLK_CNJ
            oDDj.IdxMaxMxDyn = oDDj.IdxMax
            oDDj.IdxMax = 0
            oDDj.InitializeJAR5(True)

        End SyncLock

        Return True

ExitFalse:
        Return False
    End Function

    ''' <summary>
    ''' A Nothing or empty MxDynEntsList makes the method pick entities itself and forces RoundMX
    ''' and LoopingOverAllEntities to True, overriding the caller. Ends with no change when no
    ''' entity qualifies or no active DDv uses one.
    ''' </summary>
    Public Sub MxDynGo(oStm As oStmType _
                           , MaxItemNrMultiplier As Single _
                           , MxDynEntsList As Dictionary(Of Short, Integer) _
                           , RoundMX As Boolean _
                           , LoopingOverAllEntities As Boolean _
                           , FtkMaxItemNrMultipliers As Dictionary(Of Short, Single) _
                           )

        If IsNothing(MxDynEntsList) Then : MxDynEntsList = New Dictionary(Of Short, Integer) : End If

        If MxDynEntsList.Count = 0 Then
            RoundMX = True
            LoopingOverAllEntities = True

            For wE As Short = 11 To oStm.oDtb.DDeNr
                Dim y As Single = MaxItemNrMultiplier
                If Not IsNothing(FtkMaxItemNrMultipliers) Then
                    If FtkMaxItemNrMultipliers.ContainsKey(wE) Then
                        y = FtkMaxItemNrMultipliers(wE)
                    End If
                End If

                ' For a Single, Nothing equals 0, so a zero multiplier becomes 1.1; any other
                ' value is raised to at least 1, e.g. 0.8 becomes 1.
                If y = Nothing Then
                    y = 1.1
                Else
                    y = Math.Max(y, 1)
                End If

                ' Only entities 11 to DDeNr whose dmx is below the scaled xMax are added: xMax
                ' 1000 with y 1.1 gives a target of 1100.
                If oStm.oDtb.DDe(wE).dmx < oStm.oDtb.DDe(wE).xMax * y Then
                    MxDynEntsList.Add(wE, CInt(oStm.oDtb.DDe(wE).xMax * y))
                End If
            Next
        End If

        If MxDynEntsList.Count = 0 Then : GoTo NotAnyEnt : End If

        'decido quali sono le mie DDv coinvolte e quali sono NON coinvolte 
        Dim INentities As New List(Of Short)
        ' INentities lists every entity used by an active DDv (idx not 0, prot 0). SetMaxItemNrCUR
        ' never resets these, even when they are not resized.
        For Each iDDv In oStm.oDtb.DDv

            If iDDv.idx = 0 OrElse iDDv.prot <> 0 Then Continue For

            For Each iDDe As Short In iDDv.Dims.DDe
                If Not INentities.Contains(iDDe) Then
                    INentities.Add(iDDe)
                End If
            Next
        Next

        'decido quali sono le mie DDe coinvolte
        Dim DDeList As New List(Of TYPES_DB.DDeType)
        Dim DDvList As New List(Of TYPES_DB.DDvType)
        For Each iDDv In oStm.oDtb.DDv

            If iDDv.idx = 0 OrElse iDDv.prot <> 0 Then Continue For

            If iDDv.CNJ > 0 Then
                RGB_00.ApriCNJ(oStm, iDDv.CNJ)
            End If


            For Each iDDe As Short In iDDv.Dims.DDe
                If Not MxDynEntsList.ContainsKey(iDDe) Then Continue For

                Dim oDDe = oStm.oDtb.DDe(iDDe)

                If Not DDeList.Contains(oDDe) Then
                    DDeList.Add(oDDe)
                End If

                'aggiungo DDv
                If Not iDDv.IsEmpty(False) AndAlso Not DDvList.Contains(iDDv) Then
                    DDvList.Add(iDDv)
                End If
            Next
        Next
        If DDeList.Count = 0 Then : GoTo NotAnyEnt : End If


        'decidere quali sono le DDj coinvolte. le DDj CNJ NON vanno aperte
        Dim DDjList As New List(Of TYPES_DB.DDjType)
        For Each iDDj As TYPES_DB.DDjType In oStm.oDtb.DDj
            If IsNothing(iDDj) OrElse iDDj.idx = 0 Then Continue For

            For Each iIdxE As Short In iDDj.Dims.dms
                If MxDynEntsList.ContainsKey(iIdxE) Then
                    'memorizzo iDDj
                    If Not DDjList.Contains(iDDj) Then
                        DDjList.Add(iDDj)
                    End If

                    Exit For
                End If
            Next
        Next

        'ridefinisco i dm della DDv
        For Each iDDv In DDvList
            ' Snapshots must precede SetMaxItemNrCUR so the MxDyn fields keep the contents built
            ' under the old dmx.
            MxDynDDvMXnte(oStm, iDDv)
        Next

        'ridefinisco i dm della DDj
        For Each iDDj In DDjList
            MxDynDDjMXnte(oStm, iDDj)
        Next

        'prestipulo i nuovi xMax ==> dmx
        SetMaxItemNrCUR(oStm.oDtb _
                            , DDeList _
                            , MxDynEntsList _
                            , RoundMX _
                            , LoopingOverAllEntities _
                            , INentities)

        'rileggo la dimensione delle matrici ridefinite
        Dim oRecDDv As RecordDDv = Nothing
        ' Each DDv is passed to DDramV1 with the XML record of the same idx and ver; DDramV2 then
        ' runs once.
        For Each iDDv In DDvList

            For Each oDDv As RecordDDv In oStm.oDtb.BeXmlDDv.Records
                If oDDv.idx = iDDv.idx And iDDv.ver = oDDv.ver Then
                    oRecDDv = oDDv
                    Exit For
                End If
            Next
            BEng_DD.DDramV1(oStm, iDDv.iDDv, oRecDDv)
        Next
        BEng_DD.DDramV2(oStm)


        Dim myWaitHandles As New List(Of AutoResetEvent)
        For Each iDDv In DDvList
            If iDDv.EngineBitMxDyn = EngineBit.EngineBit128 Then
                If iDDv.BAR5128MxDyn.Count = 0 Then
                    Continue For
                End If
            Else
                If iDDv.BAR5064MxDyn.Count = 0 Then
                    Continue For
                End If
            End If

            Dim o As New MxDynClass(oStm, iDDv)

            Dim myAutoResetEvent As New AutoResetEvent(False)
            myWaitHandles.Add(myAutoResetEvent)
            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf o.Exec), myAutoResetEvent)
            ' Without MultiCore each worker is awaited right after queuing and its handle dropped,
            ' so workers run one at a time and WAIT_JOIN_HERE receives an empty list.
            If Not ServerSettings.Default.MultiCore Then
                myAutoResetEvent.WaitOne()
                myAutoResetEvent.Dispose()
                myWaitHandles.Remove(myAutoResetEvent)
                myAutoResetEvent = Nothing
            End If

        Next
        Z_Common.WAIT_JOIN_HERE(myWaitHandles)

        For Each iDDv In DDvList
            iDDv.BAR5saveBook(oStm, False, False, False)
        Next

        For Each iDDj In DDjList
            iDDj.JAR5064.Arr5MxDyn = Nothing
            Dim oCNJ As New THREADS.CNJthreadClass(oStm, iDDj, False)
            oCNJ.BEngCNJsave()

        Next


        ' Serializing last persists the dmx values that SetMaxItemNrCUR wrote into the DDe
        ' records.
        oStm.oDtb.DtbVerSet(0, True)

        oStm.oDtb.BeXmlDDeSerialize()
        oStm.oDtb.BeXmlDDvSerialize()

NotAnyEnt:
    End Sub

    ''' <summary>
    ''' Writes the new dmx into each DDeList entity and its XML record (matched by idx); with
    ''' RoundMX False the dmx stays unchanged. With LoopingOverAllEntities, every entity 11 to DDeNr
    ''' outside both DDeList and DDeListIsCubeDim gets dmx reset to Nothing.
    ''' </summary>
    Private Sub SetMaxItemNrCUR(oDtb As COMMON_TYPES_D.oDtbType, DDeList As List(Of TYPES_DB.DDeType), MxDynEntsList As Dictionary(Of Short, Integer), RoundMX As Boolean, LoopingOverAllEntities As Boolean, DDeListIsCubeDim As List(Of Short))
        Dim DDeCorrenti As New List(Of Short)

        'prima carico le DDe coinvolte
        For Each oDDe In DDeList
            DDeCorrenti.Add(oDDe.iDDe)

            Dim y As Integer = MxDynEntsList(oDDe.iDDe)

            Dim c As Integer
            If RoundMX Then
                Dim base10Fact As Double
                Dim cyphersFact As Double
                ' Targets under 100 go to the next multiple of 10 above them: y 57 becomes 67,
                ' cyphersFact 7, 70 exceeds 67 so c is -10, giving 60.
                If Int(Math.Log10(y)) <= 1 Then   ' ie: y=1.......99 ===> 100
                    y += 10
                    base10Fact = 10

                    cyphersFact = Int(y / base10Fact) + 1
                    If (base10Fact * cyphersFact) > y Then
                        c = -10
                    Else
                        c = 0
                    End If
                Else
                    ' Larger targets keep their two leading digits plus one: y 1234 gives
                    ' base10Fact 100, cyphersFact Int(12.34)+1 = 13, so dmx 1300; y 100 gives 110.
                    base10Fact = 10 ^ (Int(Math.Log10(y)) - 1)
                    cyphersFact = Int((y / (10 ^ Int(Math.Log10(y)))) * 10) + 1
                    c = 0
                End If
                oDtb.DDe(oDDe.iDDe).dmx = CInt(base10Fact * cyphersFact + c)
            End If

            'memorizzo in xml cube
            For Each rec As RecordDDe In oDtb.BeXmlDDe.Records
                If rec.idx = oDDe.idx Then
                    rec.dmx = oDtb.DDe(oDDe.iDDe).dmx
                    Exit For
                End If
            Next

        Next

        If LoopingOverAllEntities Then
            'poi le DDe NON coinvolte
            For iDDe As Short = 11 To oDtb.DDeNr
                If Not DDeCorrenti.Contains(iDDe) Then
                    If Not DDeListIsCubeDim.Contains(iDDe) Then
                        oDtb.DDe(iDDe).dmx = Nothing
                        'memorizzo in xml cube
                        For Each rec As RecordDDe In oDtb.BeXmlDDe.Records
                            If rec.idx = oDtb.DDe(iDDe).idx Then
                                rec.dmx = oDtb.DDe(iDDe).dmx
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next
        End If

    End Sub

End Module
