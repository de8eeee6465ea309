' Fans selection and variance-reset work out to every chunk in MAPSlist, keeps pair-keyed
' positions in a sharded dictionary, and derives a cube's dimension split and engine mode from its
' version-1 cube. BAR5TENtype passes its arguments to each chunk: the select methods run in
' parallel, while the reset runs in sequence. BAR5064type picks a shard from the pair's first
' integer. It keeps a flat key list that Add appends to and Keys rebuilds once removals leave it
' longer than Count. DDvType must run tenSetEngineParams_HJ before EngineBit is chosen, because
' the choice reads the nrd_J it sets.
Imports BoardSharedStructures
Imports BoardUtilities

Partial Public Module TYPES_DB
    Partial Public Class BAR5TENtype
        ''' <summary>
        ''' Always returns True once every chunk has finished. An exception thrown inside a chunk
        ''' comes back from Parallel.ForEach as an AggregateException. Every chunk receives the same
        ''' dicHSet instance.
        ''' </summary>
        Public Function SelectCutIron(ByVal oStm As oStmType, ByVal EntityIdx As Integer, ByVal Word As String, ByVal Distance As Integer, ByVal dicHSet As Dictionary(Of Integer, System.Collections.Concurrent.ConcurrentDictionary(Of Integer, Byte))) As Boolean
            ' The lambda captures these locals. Word_ is reassigned before the loop starts, so
            ' every chunk sees the normalized word.
            Dim oStm_ As oStmType = oStm
            Dim EntityIdx_ As Integer = EntityIdx
            Dim Word_ As String = Word
            Dim Distance_ As Integer = Distance
            Dim dicHSet_ As Dictionary(Of Integer, System.Collections.Concurrent.ConcurrentDictionary(Of Integer, Byte)) = dicHSet

            ' A Nothing Word fails here, before any chunk runs. Upper-casing does not affect the
            ' leading-quote test that follows.
            Word_ = Word_.ToUpper
            ' Only a word that starts with a double quote is rewritten. That rewrite removes every
            ' quote in the string, not just the outer pair, and turns each space into '+'. For
            ' example, "new york" in quotes becomes NEW+YORK, while an unquoted word keeps its
            ' spaces.
            If (Word_.StartsWith("""")) Then
                Word_ = Word_.Replace("""", "").Replace(" ", "+")
            End If
            System.Threading.Tasks.Parallel.ForEach(MAPSlist, Sub(iChunk) iChunk.SelectCutIronDo(oStm_, EntityIdx_, Word_, Distance_, dicHSet_))

            Return True
        End Function
        ''' <summary>
        ''' Same parallel fan-out as SelectCutIron but with no search word. All chunks share the one
        ''' dicHSet, and the method always returns True after they finish.
        ''' </summary>
        Public Function SelectBasedOn(ByVal oStm As oStmType, ByVal EntityIdx As Integer, ByVal dicHSet As Dictionary(Of Integer, System.Collections.Concurrent.ConcurrentDictionary(Of Integer, Byte))) As Boolean
            Dim oStm_ As oStmType = oStm
            Dim EntityIdx_ As Integer = EntityIdx
            Dim dicHSet_ As Dictionary(Of Integer, System.Collections.Concurrent.ConcurrentDictionary(Of Integer, Byte)) = dicHSet

            System.Threading.Tasks.Parallel.ForEach(MAPSlist, Sub(iChunk) iChunk.SelectBasedOnDo(oStm_, EntityIdx_, dicHSet_))

            Return True
        End Function
        ''' <summary>
        ''' Runs each chunk one after another in MAPSlist order, unlike the two select methods,
        ''' which run in parallel.
        ''' </summary>
        Public Sub VarZerator(ByVal VarMode As VarianceModeEnum)
            For Each iChunk In MAPSlist
                iChunk.VarZeratorDo(VarMode)
            Next
        End Sub
    End Class
    Public Class BAR5064type
        ''' <summary>
        ''' Add, Remove, Clear, Keys and tpKeysReset hold this lock. ContainsKey, Values and the
        ''' Item property do not take it.
        ''' </summary>
        Public SLK_TPKEYS_RESET As Object = New Object
        ''' <summary>
        ''' Shard count used when DB10params.PtrSizeCubes is outside 1 to 1000.
        ''' </summary>
        Const K_MOD_DEF = 30
        Dim K_MOD As Integer
        ''' <summary>
        ''' Holds K_MOD dictionaries. A pair lives in shard First Mod K_MOD, so with K_MOD 30 a pair
        ''' whose First is 47 goes to shard 17.
        ''' </summary>
        Dim tps As List(Of Dictionary(Of TypedPairFast(Of Integer, Double), Long))
        ''' <summary>
        ''' Incremented by Add and decremented only when Remove actually finds the key. It therefore
        ''' always equals the total entries across the shards.
        ''' </summary>
        Public Count As Integer
        ''' <summary>
        ''' Remove does not touch this list, so it can hold keys that are already gone until Keys
        ''' rebuilds it.
        ''' </summary>
        Public tpKeys As List(Of TypedPairFast(Of Integer, Double))
        Public Sub New()
            ' Both constructors use the same bounds, so the shard count stays between 1 and 1000.
            ' That also keeps the Mod used for shard selection away from zero.
            If (DB10params.PtrSizeCubes > 0 AndAlso DB10params.PtrSizeCubes <= 1000) Then
                K_MOD = DB10params.PtrSizeCubes
            Else
                K_MOD = K_MOD_DEF
            End If

            ' The list is created empty with room for K_MOD items. The loop below fills it so that
            ' every shard index from 0 to K_MOD-1 exists.
            tps = New List(Of Dictionary(Of TypedPairFast(Of Integer, Double), Long))(K_MOD)
            tpKeys = New List(Of TypedPairFast(Of Integer, Double))

            For i = 0 To (K_MOD - 1)
                tps.Add(New Dictionary(Of TypedPairFast(Of Integer, Double), Long))
            Next
            Count = 0
        End Sub
        Public Sub New(ByVal Capacity As Integer)
            If (DB10params.PtrSizeCubes > 0 AndAlso DB10params.PtrSizeCubes <= 1000) Then
                K_MOD = DB10params.PtrSizeCubes
            Else
                K_MOD = K_MOD_DEF
            End If

            tps = New List(Of Dictionary(Of TypedPairFast(Of Integer, Double), Long))(K_MOD)
            tpKeys = New List(Of TypedPairFast(Of Integer, Double))(Capacity)

            ' The / operator yields a Double, so Ceiling rounds up rather than truncating. With
            ' the default 30 shards and Capacity 100, each dictionary starts at 4. Capacity 0
            ' gives 0.
            Dim InnerCapacity As Integer = CInt(Math.Ceiling(Capacity / K_MOD)) 'capacity iniziale dei dictionary interni: K_MOD= 10; Capacity=199 --> CellaPerDic= 20
            For i = 0 To (K_MOD - 1)
                tps.Add(New Dictionary(Of TypedPairFast(Of Integer, Double), Long)(InnerCapacity))
            Next
            Count = 0
        End Sub

        ''' <summary>
        ''' First must not be negative. VB Mod keeps the dividend's sign, and a negative shard index
        ''' would throw ArgumentOutOfRangeException.
        ''' </summary>
        Public Function ContainsKey(ByVal tp As TypedPairFast(Of Integer, Double)) As Boolean
            Return tps(tp.First Mod K_MOD).ContainsKey(tp)
        End Function

        ''' <summary>
        ''' The list is rebuilt only when it holds more keys than Count, which happens after
        ''' removals. For example, 5 Adds and 2 Removes leave 5 keys against a Count of 3, which
        ''' triggers a rebuild to 3 keys. The live list is returned, not a copy.
        ''' </summary>
        Public Function Keys() As List(Of TypedPairFast(Of Integer, Double))
            SyncLock (SLK_TPKEYS_RESET)
                If (tpKeys.Count > Count) Then
                    ' tpKeysReset takes the same lock again. Monitor locks are re-entrant on the
                    ' same thread, so this nested SyncLock does not block.
                    tpKeysReset()
                End If
                Return tpKeys
            End SyncLock
        End Function
        ''' <summary>
        ''' Clears tpKeys and fills it from an enumerable built over all shards. When Count is 0 the
        ''' enumeration is skipped and the list stays empty.
        ''' </summary>
        Public Sub tpKeysReset()
            SyncLock (SLK_TPKEYS_RESET)
                If (tpKeys.Count > 0) Then
                    tpKeys.Clear()
                End If

                If (Count > 0) Then
                    tpKeys.AddRange(New ListOfDictionariesKeysEnumerable(Of TypedPairFast(Of Integer, Double), Long)(tps))
                End If
            End SyncLock
        End Sub
        ''' <summary>
        ''' Built over the shard list with no lock and no rebuild step, unlike Keys.
        ''' </summary>
        Public Function Values() As IEnumerable(Of Long)
            Values = New ListOfDictionariesValuesEnumerable(Of TypedPairFast(Of Integer, Double), Long)(tps)
        End Function
        ''' <summary>
        ''' Dictionary.Add throws ArgumentException on a duplicate pair. Because that happens before
        ''' tpKeys and Count change, all three stay consistent.
        ''' </summary>
        Public Sub Add(ByVal tp As TypedPairFast(Of Integer, Double), ByVal b5pos As Long)
            SyncLock (SLK_TPKEYS_RESET)
                tps(tp.First Mod K_MOD).Add(tp, b5pos)
                tpKeys.Add(tp)
                Count += 1
            End SyncLock
        End Sub
        ''' <summary>
        ''' A missing pair leaves Count unchanged. A pair that is found stays in tpKeys until the
        ''' next Keys call rebuilds it.
        ''' </summary>
        Public Sub Remove(ByVal tp As TypedPairFast(Of Integer, Double))
            SyncLock (SLK_TPKEYS_RESET)
                If (tps(tp.First Mod K_MOD).Remove(tp)) Then
                    Count -= 1
                End If
            End SyncLock
        End Sub
        ''' <summary>
        ''' Empties every shard, the key list and Count together under the lock, so Keys needs no
        ''' rebuild afterwards.
        ''' </summary>
        Public Sub Clear()
            SyncLock (SLK_TPKEYS_RESET)
                For Each iDic In tps
                    iDic.Clear()
                Next
                tpKeys.Clear()
                Count = 0
            End SyncLock
        End Sub
        ''' <summary>
        ''' The getter throws KeyNotFoundException for a missing pair. The setter reads the current
        ''' value first, so it cannot insert a new pair; new pairs must go through Add, which also
        ''' keeps tpKeys and Count right.
        ''' </summary>
        Default Public Property Item(ByVal tp As TypedPairFast(Of Integer, Double)) As Long
            Get
                Return tps(tp.First Mod K_MOD).Item(tp)
            End Get
            Set(value As Long)
                ' Writes only when the value differs, so an assignment of the same value leaves
                ' the shard untouched.
                If tps(tp.First Mod K_MOD).Item(tp) <> value Then
                    tps(tp.First Mod K_MOD).Item(tp) = value
                End If
            End Set
        End Property
    End Class
    <Serializable>
    Public Class ExpType
        Public nam As String
        Public idx As Integer
        Public est As String
        Public typ As Short
        Public time As Short
        Public Block() As BLOCKtype
        Public BlockNr As Short
        Public BlockExpPos As Short
        Public CubeRifIdx As Integer
        Public Dims As DDvTypeDims
    End Class
    <Serializable>
    Partial Public Class DDvType
        Public SLK_DDV As Object = New Object
        Public SLK_DDV2 As Object = New Object

        Public SLK_DDV_COUNTERS As Object = New Object
        ''' <summary>
        ''' Both events start signaled, so a wait on them returns at once until something resets
        ''' them. The counters start at 0.
        ''' </summary>
        Public SLK_WRITING As New System.Threading.ManualResetEvent(True)
        Public SLK_WRITING_COUNTER As Integer = 0
        Public SLK_READING As New System.Threading.ManualResetEvent(True)
        Public SLK_READING_COUNTER As Integer

        Public SLK_DDV_KLS As Object = New Object

        Public oDtb As oDtbType
        Public BAR5128 As BAR5128type
        Public BAR5064 As BAR5064type
        Public BAR5TEN As BAR5TENtype
        Public BAR5lstS As BAR5lstStype
        Public BAR5lstD As BAR5lstDtype
        Public BAR5lstI As List(Of BAR5typeI)
        Public BAR5lstC As BAR5lstCtype
        Public BAR5lstT1 As List(Of BAR5typeT1)
        Public BAR5lstG As List(Of BAR5typeG)
        Public BAR5lstT3 As List(Of BAR5typeT3)
        Public BAR5lstB As List(Of BAR5typeB)
        Public BAR5lstBit As List(Of BAR5typeBit)

        Public BAR5128MxDyn As BAR5128type
        Public BAR5064MxDyn As BAR5064type
        Public MxDynRunning As Boolean
        Public MxDynBLOBfileName As String
        Public BAR5lstSMxDyn As BAR5lstStype
        Public BAR5lstDMxDyn As BAR5lstDtype
        Public BAR5lstIMxDyn As List(Of BAR5typeI)
        Public BAR5lstCMxDyn As BAR5lstCtype
        Public BAR5lstT1MxDyn As List(Of BAR5typeT1)
        Public BAR5lstGMxDyn As List(Of BAR5typeG)
        Public BAR5lstT3MxDyn As List(Of BAR5typeT3)
        Public BAR5lstBMxDyn As List(Of BAR5typeB)
        Public BAR5lstBitMxDyn As List(Of BAR5typeBit)

        Public BAR5filename As String
        Public MAPSfilenameD() As String
        Public MAPSfilenameH() As String

        Public h_FLD_NR As Integer
        Public h_FLD_UB As Integer
        Public h_FLD_NR_bytes As Integer
        Public h_FLD_UB_bytes As Integer

        Public HdicLoaded As Boolean
        Public BAR5Loaded As Boolean

        Public nam As String
        Public tenMode As Short
        Public tenRuledEidx As Integer
        Public tenDimsAlreadyInOrder As Boolean
        Public tenVarianceList As New List(Of VarianceModeEnum)
        Public idx As Integer
        Public ver As Short 'versione del database
        Public tpID As New TypedPairFast(Of Integer, Short)
        Public tbl As String
        Public est As String
        Public typ As Short
        Public typSize As Short 'lunghezza (byte) del tipo dati
        Public typBLOB As Short 'BLOBtyp byte, num: 0=BYTE, 1=SHORT, 2=INTEGER, 3=DOUBLE  
        Public EngineBit As BoardSharedStructures.EngineBit
        Public EngineBitMxDyn As BoardSharedStructures.EngineBit
        Public time As Short
        Public nrPyear As Short 'Nr° di periodi per ogni anno
        Public pperiod As Decimal
        Public MXC As Integer
        Public iDDv As Short
        Public CNJ As Short
        Public Dims As New DDvTypeDims
        Public SizeLNG As Long 'dimensione del cubo espansa fino ad int64 in byte
        Public SizeLOG As Double 'dimensione del cubo espansa fino ad ldbl in byte

        Public prot As Short
        Public hidden As Boolean
        Public hiddenInSlaveProfile As Boolean

        Public tmpLocalCube As Boolean

        Public InRAM As Boolean
        Public InRAMok As Boolean
        Public IsRubberCube As Boolean
        Public IsRubberCubeWriteEnabled As Boolean
        Public BMeasureName As String
        Public BCubeName As String
        Public BLOBExtension As String
        Public Group As String

        Public PD_Trasposable As Boolean
        Public StrLen As Integer
        Public BookingNR As Integer
        Public BookingNeeded As Boolean
        Public iBiggest As Boolean
        Public IsVirtual As Boolean
        Public Profiled As Boolean
        Public Profile_JarrModList As List(Of JOB_02.JarrModType)
        Public BlobPagIdx As Integer = -1 'lo uso per la "Dyn" (usata in: BmsSqlPersistenceVirtualFile.newFileLoad, CreateQueues.NuovoCubo, CreateQueues.DeleteCube). (BlobPagIdx="non specificato dichiarato) 
        Public KLSlastUploadPagesCount As Integer = 0 '(scrive qui ogni dataview chiamato sul frontend) serve per contare il numero di pagine, sia per KLS classico che per KLS "by Crypto Codes"
        Public KLSlastUploadPagesCountTEN() As Integer '(scrive qui ogni dataview chiamato sul frontend) serve per contare il numero di pagine, usata x gestire chiusura del task da parte BrowseEND_SERVER

        ''' <summary>
        ''' Sets this cube's dimension count nrd and its J count from the version-1 cube, using the
        ''' tenMode and this cube's ver. A combination with no matching case keeps the old nrd and
        ''' nrd_J, but nrj and nrd_H are still recomputed at the end.
        ''' </summary>
        Private Sub tenSetEngineParams_HJ(ByVal oDDvVer1 As DDvType)
            Dim oRnkVarType As Short
            ' Only the FlexDataVersioningCube branch reads this number. It depends on the
            ' version-1 cube's typ, tenMode and nrd.
            Dim oDDvVerNr As Short = DDtenGetEngineParams_VerNr(oDDvVer1.typ, oDDvVer1.tenMode, oDDvVer1.Dims.nrd)

            Select Case oDDvVer1.tenMode
                Case M.TENmode.FlexDataCube
                    Select Case Me.ver
                        Case 1
                            Me.Dims.nrd = oDDvVer1.Dims.nrd
                            ' A version-1 FlexDataCube with 5 dimensions gets nrd_J 3, leaving
                            ' nrd_H 2. An nrd below 1 matches no case and keeps the previous
                            ' nrd_J.
                            Select Case Me.Dims.nrd
                                Case 1
                                    Me.Dims.nrd_J = 1
                                Case 2
                                    Me.Dims.nrd_J = 1
                                Case 3, 4
                                    Me.Dims.nrd_J = 2
                                Case Is > 4
                                    Me.Dims.nrd_J = 3
                            End Select
                        Case 2
                            ' Version 2 takes the H count of version 1 and has no J dimensions, so
                            ' its nrd_H equals its nrd.
                            Me.Dims.nrd = oDDvVer1.Dims.nrd_H
                            Me.Dims.nrd_J = 0
                    End Select
                Case M.TENmode.BigDataVersioningCube
                    ' Each step drops one dimension from nrd and one from nrd_J, so nrd_H stays
                    ' the same. For example, with 6 dimensions, version 1 gives 6 and 2, versions
                    ' 2 and 3 give 5 and 1, and version 4 gives 4 and 0; nrd_H is 4 every time.
                    Select Case Me.ver
                        Case 1
                            Me.Dims.nrd = oDDvVer1.Dims.nrd
                            Me.Dims.nrd_J = 2
                        Case 2, 3
                            Me.Dims.nrd = oDDvVer1.Dims.nrd - 1
                            Me.Dims.nrd_J = 1
                        Case 4
                            Me.Dims.nrd = oDDvVer1.Dims.nrd - 2
                            Me.Dims.nrd_J = 0
                    End Select

                Case M.TENmode.BigDataCube '"VAC_SHIFT" 'ENGINE_MODE_6
                    Select Case Me.ver
                        Case 1
                            Me.Dims.nrd = oDDvVer1.Dims.nrd
                            If (Me.tenRuledEidx > 0) Then
                                ' When time is non-zero, one dimension is left out of the rank
                                ' count. For example, 4 dimensions with non-zero time and a
                                ' positive tenRuledEidx give rank 3, so nrd_J is 2.
                                If (oDDvVer1.time = 0) Then
                                    oRnkVarType = Me.Dims.nrd
                                Else
                                    oRnkVarType = Me.Dims.nrd - 1
                                End If

                                If (oRnkVarType <= 2) Then
                                    Me.Dims.nrd_J = 1
                                Else
                                    Me.Dims.nrd_J = 2
                                End If
                            Else
                                Me.Dims.nrd_J = 2
                            End If
                        Case 2
                            Me.Dims.nrd = oDDvVer1.Dims.nrd - 2
                            ' Version 2 reads tenRuledEidx from the version-1 cube, while version
                            ' 1 reads it from this cube. In both versions, rank 2 or less with a
                            ' positive tenRuledEidx gives nrd_H equal to nrd minus 1; otherwise
                            ' nrd_H is nrd minus 2.
                            oRnkVarType = oDDvVer1.Dims.nrd - If(oDDvVer1.time = 0, 0, 1)
                            If (oDDvVer1.tenRuledEidx > 0 AndAlso oRnkVarType <= 2) Then
                                Me.Dims.nrd = oDDvVer1.Dims.nrd - 1
                            End If
                            Me.Dims.nrd_J = 0
                    End Select

                Case M.TENmode.FlexDataVersioningCube
                    ' A version number other than 3, 4 or 8 leaves nrd and nrd_J unchanged. In
                    ' each of these three layouts, nrd_H stays equal to the version-1 nrd minus
                    ' its J count, for every ver listed.
                    Select Case oDDvVerNr
                        Case 4
                            Select Case Me.ver
                                Case 1
                                    Me.Dims.nrd = oDDvVer1.Dims.nrd
                                    Me.Dims.nrd_J = 2
                                Case 2, 3
                                    Me.Dims.nrd = oDDvVer1.Dims.nrd - 1
                                    Me.Dims.nrd_J = 1
                                Case 4
                                    Me.Dims.nrd = oDDvVer1.Dims.nrd - 2
                                    Me.Dims.nrd_J = 0
                            End Select
                        Case 3
                            Select Case Me.ver
                                Case 1
                                    Me.Dims.nrd = oDDvVer1.Dims.nrd
                                    Me.Dims.nrd_J = 2
                                Case 2, 3
                                    Me.Dims.nrd = oDDvVer1.Dims.nrd - 1
                                    Me.Dims.nrd_J = 1
                            End Select
                        Case 8
                            Select Case Me.ver
                                ' With 8 versions and N dimensions, version 1 has 3 J dimensions.
                                ' Versions 2–4, 5–7 and 8 have 2, 1 and 0, each with one fewer
                                ' dimension, so nrd_H is N minus 3 throughout.
                                Case 1
                                    Me.Dims.nrd = oDDvVer1.Dims.nrd
                                    Me.Dims.nrd_J = 3
                                Case 2 To 4
                                    Me.Dims.nrd = oDDvVer1.Dims.nrd - 1
                                    Me.Dims.nrd_J = 2
                                Case 5 To 7
                                    Me.Dims.nrd = oDDvVer1.Dims.nrd - 2
                                    Me.Dims.nrd_J = 1
                                Case 8
                                    Me.Dims.nrd = oDDvVer1.Dims.nrd - 3
                                    Me.Dims.nrd_J = 0
                            End Select
                    End Select
                Case M.TENmode.SmartDataCube ' "FLX_SHIFT" 'ENGINE_MODE_4 'DDENGINE_FLXSHIFT
                    ' Version 1 has 4 J dimensions, and version 2 drops all 4, so nrd_H is nrd
                    ' minus 4 in both.
                    Select Case Me.ver
                        Case 1
                            Me.Dims.nrd = oDDvVer1.Dims.nrd
                            Me.Dims.nrd_J = 4
                        Case 2 'DDENGINE_FLXSHIFTFULL
                            Me.Dims.nrd = oDDvVer1.Dims.nrd - 4
                            Me.Dims.nrd_J = 0
                    End Select
                Case M.TENmode.SmartDataVersioningCube ' "FIX_SHIFT" 'ENGINE_MODE_5 'DDENGINE_FIXSHIFT
                    Select Case Me.ver
                        Case 1
                            Me.Dims.nrd = oDDvVer1.Dims.nrd
                            Me.Dims.nrd_J = 4
                        ' Versions 2 to 5 drop 3 dimensions and keep 1 J dimension, and version 6
                        ' drops all 4, so nrd_H stays nrd minus 4 as in version 1.
                        Case 2 To 5 'DDENGINE_FIXSHIFTROT0, DDENGINE_FIXSHIFTROT1, DDENGINE_FIXSHIFTROT2  
                            Me.Dims.nrd = oDDvVer1.Dims.nrd - 3
                            Me.Dims.nrd_J = 1
                        Case 6 'DDENGINE_FIXSHIFTFULL
                            Me.Dims.nrd = oDDvVer1.Dims.nrd - 4
                            Me.Dims.nrd_J = 0
                    End Select
            End Select

            Me.Dims.nrj = Me.Dims.nrd_J
            ' nrd_H is always derived here, after the Select, so it stays consistent with the
            ' chosen nrd and nrd_J.
            Me.Dims.nrd_H = Me.Dims.nrd - Me.Dims.nrd_J
        End Sub
        ''' <summary>
        ''' Calls the parameter step first, because the engine is picked from the nrd_J it sets. An
        ''' nrd_J outside 0 to 4 leaves EngineBit as it was.
        ''' </summary>
        Public Sub tenSetDDvEngine(ByVal oDDvVer1 As DDvType)
            tenSetEngineParams_HJ(oDDvVer1)
            Select Case Me.Dims.nrd_J
                Case 0
                    Me.EngineBit = BoardSharedStructures.EngineBit.LockStatic 'Constants.ENGINE_MODE_0
                Case 1
                    Me.EngineBit = BoardSharedStructures.EngineBit.singleRot 'Constants.ENGINE_MODE_1
                Case 2
                    Me.EngineBit = BoardSharedStructures.EngineBit.DoubleRot 'Constants.ENGINE_MODE_2
                Case 3
                    Me.EngineBit = BoardSharedStructures.EngineBit.TripleRot 'Constants.ENGINE_MODE_3
                Case 4
                    Me.EngineBit = BoardSharedStructures.EngineBit.Locks2vars 'Constants.ENGINE_MODE_4
            End Select
        End Sub

        ''' <summary>
        ''' _oDtb must not be Nothing: it is stored first and then read to size the page-count
        ''' array.
        ''' </summary>
        Sub Initialize(ByVal _oDtb As oDtbType, ByVal IsRubberCube As Boolean, ByVal nrd As Short)
            Me.oDtb = _oDtb
            ' Only a rubber cube with more than 32 dimensions gets arrays with upper bound nrd.
            ' Every other cube gets upper bound 32, whatever nrd is. For example, a rubber cube
            ' with nrd 40 gets indices 0 to 40, while a non-rubber cube with nrd 40 gets 0 to 32.
            If (IsRubberCube And nrd > 32) Then
                ReDim Me.Dims.dms(nrd)
                ReDim Me.Dims.dmh(nrd)
                ReDim Me.Dims.dmk(nrd)
                ReDim Me.Dims.isj(nrd)
                ReDim Me.Dims.DDe(nrd)
            Else
                ReDim Me.Dims.dms(32)
                ReDim Me.Dims.dmh(32)
                ReDim Me.Dims.dmk(32)
                ReDim Me.Dims.isj(32)
                ReDim Me.Dims.DDe(32)
            End If

            ' ReDim sets an upper bound, so there are MAPSnr0 + 1 counters, indexed 0 to MAPSnr0.
            ' Any earlier counts are discarded.
            ReDim KLSlastUploadPagesCountTEN(oDtb.MAPSnr0)
        End Sub
    End Class

End Module
