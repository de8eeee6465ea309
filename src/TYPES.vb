' Declares the shared data types of the engine. These include selection and entity-definition
' structures, codes for storage kinds and activities, per-session state (oStmType) and per-user
' state (oUsrType), plus XML-persisted classes for connection filters, the database story log and
' Federator timings. oStmType collects cubes and entities booked for saving and flushes them on
' the thread pool. Each flush runs under a database-wide lock and then clears their pending-change
' entries. ConnFilterType loads or writes ConnectionsFilter.xml into the global
' COMMON_GEN.ConnFilter, which Allowed then consults. DbStory appends one event at a time and
' rewrites its whole XML file on every call.
Imports System.Collections.Concurrent
Imports BoardSharedStructures

Partial Public Module TYPES_DB

    Public Enum ENTindexEnum
        idx
        cod
        des
    End Enum

    ''' <summary>
    ''' A Structure, so each element of an array of selsetType (such as clsSelPark.SelSetBk) is a
    ''' value. Assigning one to a variable copies it, and edits to the copy do not reach the array.
    ''' </summary>
    <System.Serializable()> Public Structure selsetType

        '. può essere selezionato anche un solo periodo b
        Public SelNr As Int16
        '. contiene l'indice 
        Public ENT As Int16
        '. l'INDICE selazionato (0 = ignora o annulla il livello 	ENT ) 
        Public idx As Int32
        '. contiene lo stato della selezione su quel livello  0=off 1=ib 2=si plus
        Public mode As Int16
        '. se > 0 una ri-arrangiatore dell'ordine orizzontali o verticali 
        Public order As Int16
    End Structure

    Partial Public NotInheritable Class clsSessionDTB
        Implements IDisposable

        ''' <summary>
        ''' One ConcurrentDictionary per map, indexed 0 through the upper bound given at
        ''' initialization. It is keyed by a 64-bit page key, and the byte value is only a payload.
        ''' Concurrent access lets several threads add keys to the same map without an outer lock.
        ''' </summary>
        Public tenPagesToAlign() As ConcurrentDictionary(Of UInt64, Byte)

        ''' <summary>
        ''' Allocates only on the first call; later calls leave the array as it is, whatever MAPSnr0
        ''' they pass. ReDim takes an upper bound, so MAPSnr0 = 3 yields four dictionaries at
        ''' indices 0 to 3. A negative value yields an empty array and the loop does not run.
        ''' </summary>
        Public Sub InitializeTenPagesToAlign(MAPSnr0 As Int16)
            If IsNothing(tenPagesToAlign) Then
                ReDim tenPagesToAlign(MAPSnr0)
                For iMap As Int16 = 0 To MAPSnr0
                    tenPagesToAlign(iMap) = New ConcurrentDictionary(Of UInt64, Byte)
                Next
            End If
        End Sub

    End Class


    ''' <summary>
    ''' Definition of one entity. As a Structure, reading oDtb.DDe(i) into a local gives a copy, so
    ''' a changed field persists only if it is written back through the array element.
    ''' </summary>
    Public Structure DDeType

        ''' <summary>
        ''' Key of the entity. ENTindexNew sorts by it, ENT5bookedSaveSTM finds the entity slot by
        ''' matching it against booked numbers, and the same value names the entity's files as a
        ''' six-digit E_ file.
        ''' </summary>
        Public idx As Int32
        '. iDDe
        Public iDDe As Int16
        '. nome (se  < 0  e non è multilink parla della PAGE con il suo nome, se  < 0  multilink parla del LEVEL  con il suo nome, come specificato nella 1^ riga del dimension)   
        Public nam As String


        '. acronimo per identificazione nei dati in ingresso
        Public est As String
        '. worst case per principale (pagina o livello) NO MULTILINK bit 2 su 3 
        Public wco As Int16
        '. worst case per Delta (result/main/home) NO MULTILINK bit 1 su 3 
        Public wde As Int16
        '. massimo indice 
        Public dmx As Int32
        '. default sarting criteria (sort put on Idx if there is a better tee column)
        Public srt As Int16
        '. DISPLAY CELLS ( 0 NO CHILDREN DISPLAY / 1= children display ) must call DISPLAY FUNCTION A GN_0
        Public dsp As Int16
        '. BP_1\Show_tree   2\Show in DeltaBook only     1 nd use MainInvariant 0 nd
        Public Tree As Int16
        '. vertical position data entry  MDC  
        Public vpos As Int16
        '. horizontal position data entry  MDC               0= CLOSED 
        Public hpos As Single
        '. indentation
        Public indn As Int16
        '. carico nell'ordine in cui son agganciate nel DTB
        Public order As Int16
        '. initial position of cursor
        Public xMin As Int32
        Public xMax As Int32

        '. obsolete dirty
        Public Dirty As Boolean
        '. se > 0 la selezione 
        Public ItemNr As Int32
        '. ini selection
        Public SelIni As Int32
        '. end selection
        Public SelEnd As Int32

        '. default 0 ma particolare per utente 0= non permesso 1= permesso e può crearne
        Public AllowUserView As Byte
        '. idem come sopra ma sul Sotto Livello ( Default = 0 )
        Public IsRollUp As Byte

        '. se < 0 abbreviazione Per Df Default = 0 Ok_as_is
        Public use As Int16
        '. n. ripetizioni annuali 
        Public nrPyear As Int16

        '. indentation
        Public vposM As Single
        '. horizontal position data entry  MDC               0= CLOSED 
        Public hposM As Single
        '.                0= CLOSED 
        Public RelOffsMax As Short

        '. different unique index view
        Public BUniqueName As String
        Public BUniqueAnteTag As String
        Public defaultRowFormatter As String

        Public group As String
        Public idxOriginal As Int32
        Public idxReplicated As Int32
        Public SelectDisabled As Boolean


        ''' <summary>
        ''' Two-dimensional table of strings; LangOn below is kept beside it as its on/off flag.
        ''' </summary>
        Public Lang(,) As String
        Public LangOn As Boolean

        Public Profiled As Boolean
        Public Trace As Boolean
        Public CustomTimeEntity As TYPES_DB.CustomTimeEntityPropertiesType


    End Structure


    ''' <summary>
    ''' Fields come in pairs for the two sides named less and more: estl/estm and idxl/idxm, with a
    ''' single offs shared by both.
    ''' </summary>
    Public Structure DDrType

        Public less As String
        Public more As String
        Public offs As Int16
        Public estl As String
        Public estm As String
        Public idxl As Int16
        Public idxm As Int16

    End Structure

    ''' <summary>
    ''' Constructed with an upper bound, so InstUBound = 4 gives Inst five slots, 0 to 4. SelM is
    ''' not allocated here and stays Nothing until assigned.
    ''' </summary>
    Public NotInheritable Class clsSelBuff
        Implements IDisposable

        Public wLastFase As Int16
        Public Inst() As Int32
        Public SelM() As Byte

        Public Sub New(ByVal InstUBound As Int16)
            ReDim Inst(InstUBound)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose


        End Sub

    End Class

    ''' <summary>
    ''' Snapshot of a selection kept by name in oUsrType.SelLast. The Bk fields hold copies of
    ''' selection sets, flags, the set count and the current set.
    ''' </summary>
    Public NotInheritable Class clsSelPark
        Implements IDisposable


        Public DbNam As String
        Public SelB() As Byte
        Public SelSetBk() As selsetType
        Public SelFlagBk() As Byte
        Public SelSetNrBk As Int16
        Public SelSetCurBk As Int16
        Public SelDDeInstat() As Int32
        Public SelDDeIdxSing() As Int32
        Public SelDDeEstSing() As String

        Public Sub Dispose() Implements IDisposable.Dispose


        End Sub

    End Class


    ''' <summary>
    ''' Storage kinds of a cube (DDvType.typ), one per BAR5lst list: S, D, I, C, T1, G and T3.
    ''' </summary>
    Public Enum DDtype As Short
        Snp = 1
        Dbl = 2
        Int = 3
        Chr = 4
        T10 = 5
        ''' <summary>
        ''' No member has the value 6. Dte is 7, the same number as DDvTypEnum.DAT and
        ''' DDvType.ntyp_G.
        ''' </summary>
        Dte = 7
        Txt = 8
    End Enum

    ''' <summary>
    ''' Non-numeric cube kinds (DDvType.typ): string, note, date and external file (BLOB).
    ''' </summary>
    Public Enum DDvTypEnum As Short
        ''' <summary>
        ''' STR shares value 5 with DDtype.T10 and DDvType.ntyp_T1, so a typ of 5 reads as a string
        ''' cube under either enumeration.
        ''' </summary>
        STR = 5
        NOTE = 6
        DAT = 7
        XFS = 8
    End Enum

    ''' <summary>
    ''' DDvType.typ of a cube with no type yet, and the integer type given to it by default.
    ''' </summary>
    Public Enum EngineTypeEnum As Short
        TypeNone = 0
        ''' <summary>
        ''' Same number as DDtype.Int and DDvType.ntyp_I, so a cube given the default type is stored
        ''' as an integer cube.
        ''' </summary>
        TypeInt32 = 3
    End Enum

    ''' <summary>
    ''' Sort order of an entity's members (DDe.srt): by index, by code or by description.
    ''' </summary>
    Public Enum EntSortEnum As Short
        Idx = 0
        Cod = 1
        Des = 2
    End Enum

    ''' <summary>
    ''' Selection state of a session entity (clsSessionENT.Instat): IstatB is a single member
    ''' selected.
    ''' </summary>
    Public Enum ENTinstatEnum As Short
        IstatB = 1
    End Enum

    ''' <summary>
    ''' Block view mode (BLOCKtype.UseIt): VmPhysRC is the physical, writable block.
    ''' </summary>
    Public Enum ViewModeCode As Short
        VmPhysRC = 1
    End Enum

    ''' <summary>
    ''' Codes of the ten-map cube kinds (DDvType.typ) as the BAR5TEN maps see them.
    ''' </summary>
    Public NotInheritable Class BAR5TEN
        ''' <summary>
        ''' Page layouts by typ: S pages (1), D pages (2 and 4), I pages (3); the others keep no
        ''' aligned pages.
        ''' </summary>
        Public Enum TMap As Short
            ''' <summary>
            ''' Values 1 to 7 match the ntyp codes in DDvType one for one.
            ''' </summary>
            _3D5TEN = 1
            _2D5TEN1d = 2
            _1D5TEN = 3
            _3D5TEN1 = 4
            _2D5TEN1 = 5
            _2D5TEN2 = 6
            _3Ds = 7
        End Enum

        ''' <summary>
        ''' Value kinds by typ: Single, Double, Integer, Duration (Double store), Text, List and
        ''' LastEntryWins (date pages).
        ''' </summary>
        Public Enum DataTypeEnum As Short
            iSingle = 1
            ''' <summary>
            ''' iDouble (2) and dDuration (4) match ntyp_D1 and ntyp_D2, the two codes that use the
            ''' Double store.
            ''' </summary>
            iDouble = 2
            iInteger = 3
            dDuration = 4
            iText = 5
            iList = 6
            iLastEntryWins = 7
        End Enum
    End Class

    Partial Public Class DDvType
        ' Storage kinds of typ as the ten-map tables see them.
        Public Const ntyp_S As Short = 1
        ''' <summary>
        ''' Neither this set nor the ALF set has a code 6; ntyp_G and ALF_date both jump to 7.
        ''' </summary>
        Public Const ntyp_D1 As Short = 2
        Public Const ntyp_I As Short = 3
        Public Const ntyp_D2 As Short = 4
        Public Const ntyp_T1 As Short = 5
        Public Const ntyp_G As Short = 7

        ' The same codes by value kind: bool and short values share the Double store.
        Public Const ALF_float As Short = 1
        Public Const ALF_bool As Short = 2
        Public Const ALF_int As Short = 3
        Public Const ALF_short As Short = 4
        Public Const ALF_string As Short = 5
        Public Const ALF_date As Short = 7

        ''' <summary>
        ''' Per map: MAPSx is the offset of the map's first field in the cube's field numbering.
        ''' </summary>
        Public MAPSbyte() As MAPSbyteType
    End Class

    ''' <summary>
    ''' Serializable so map offsets can travel with a serialized DDvType. For example, a map whose
    ''' first field is the cube's field 12 has MAPSx = 12.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class MAPSbyteType
        Public MAPSx As Integer
    End Class
End Module

''' <summary>
''' Module fields are Shared, so these timing counters are one set for the whole process, not per
''' user. oUsrType keeps its own copies under the same names.
''' </summary>
Public Module COMMON_TYPES_NET

    Public ElapsedConnection As Int32
    ''' <summary>
    ''' Two rows of 21 counters each, indexed (0..1, 0..20).
    ''' </summary>
    Public ElapsedCode(0 To 1, 0 To 20) As Int32
    Public ElapsedAuthorize As Int32
    Public ElapsedPreStreamIn As Int32
    Public ElapsedPreStreamOut As Int32
    Public ElapsedSessionOpenInit As Int32
    Public ElapsedSessionOpenLock As Int32

    Public LayoutResponseTimeMAX As Int32
    Public LayoutResponseTimeTOT As Int32
    Public LayoutResponseNR As Int32

    Public ElapsedLayoutRequestStart As Int32
    Public ElapsedLayoutRequestIntervalMAX As Int32
    ''' <summary>
    ''' Seeded with Int32.MaxValue, the usual start of a running minimum, so any recorded interval
    ''' is less than or equal to it and replaces it.
    ''' </summary>
    Public ElapsedLayoutRequestIntervalMIN As Int32 = Int32.MaxValue
    Public ElapsedLayoutRequestCount As Int32

    Public ThreadsOneByOne As Boolean

    Public Enum Activity_enum
        Undefined = 0
        DbOpen = 1
        DbBackup = 2
        DbRestore = 3
        DbRename = 4
        DbDelete = 5
        DbVerify = 6
        DbSpecial = 7
        DbRandomizer = 8
        Normalize = 9
        TimeSet = 10
        DbSparsityLoad = 11
        SavePendingChanges = 12
        CubesExtract = 13
        CubesReload = 14
        TreesExtract = 15
        TreesReload = 16
        EntityExtract = 17
        MaxItemNrMaximize = 18
        GetCubeValue = 19
        ATO = 20
        Crawler = 21
        ''' <summary>
        ''' Variances and VariancesDefine have no explicit value. VB numbers them from the previous
        ''' member, giving 22 and 23, which fills the gap up to KLS_Cluster = 24.
        ''' </summary>
        Variances
        VariancesDefine
        KLS_Cluster = 24
        TEN_GetValue = 25
        DataPicker = 26
        InsertRows = 27
        Selection = 28
        BasedOn = 29
        CutIron = 30
        Nexel = 31
        BLOB = 32
        BEAM = 33
        Transport = 34
        FastTrack = 35
        Federator = 36
        WebServices = 37
        Studio = 38
        MDX = 39
        XLS = 40
        Impact = 41
        Presentation = 42
        Cloud = 43

        LayoutToSpread = 44
        LayoutToScreen = 45
        LayoutToScreenSync = 46
        LayoutToPivotTable = 47
        LayoutSpecial = 48
        DataEntry = 49
        DataEntryCommit = 50
        DataEntryPhysical = 51
        DataEntrySplitSplat = 52
        DataRead = 53
        DataReadSpecial = 54
        DataFlow = 55
        DataSave = 56
        DataOther = 57
        CubeGroupsDefine = 58
        CubeDefine = 59
        CubeDelete = 60
        CubeAlign = 61
        CubeClear = 62
        CubeVerify = 63
        CubeCopy = 64
        CubeMigrate = 65
        CubesSizeAndPeriods = 66

        Expression = 67

        Entity = 68
        EntityClear = 69
        EntityReplication = 70
        EntityFormat = 71
        EntityCode = 72
        EntityElements = 73
        GetEntitiesByTree = 74

        Relations = 75
        RulesLoad = 76
        RulesSave = 77
        Security = 78

    End Enum

    ''' <summary>
    ''' State of one running request. It holds references to the user, the open database, layouts,
    ''' the session DTB, the client request and response, and activity flags. It also owns the lists
    ''' of cubes and entities waiting to be saved.
    ''' </summary>
    Public NotInheritable Class oStmType


        Public SLK_TEN_GENERIC As Object

        Public dummy As Integer
        Public dummyStr As String

        Public ERRmessage As String
        Public ERRcode As Short

        Public TimerBegin As Double

        Public ProcedureName As String

        ''' <summary>
        ''' Starts as an empty string rather than Nothing, so string comparisons and concatenation
        ''' work before anything is assigned.
        ''' </summary>
        Public CpxSecList As String = ""

        Public EngAlg As ComputeClass

        Public Nexels As FarPoint.Win.Spread.FpSpread
        Public NexelsLays As Dictionary(Of String, TYPES_Layout.LayoutType)

        Public oUsr As oUsrType
        Public oDtb As COMMON_TYPES_D.oDtbType
        Public oLay As TYPES_Layout.LayoutType
        Public oLaysSession As TYPES_Layout.LayoutType
        Public oFrx As oFrxType

        Public SessionDTB As TYPES_DB.clsSessionDTB

        Public Request As ClientRequestWithFilters
        Public RequestForceAnswerSel As Boolean
        Public Response As SelectResponse


        Public LayCur As Integer = 0
        Public LayMax As Integer = 0
        Public LayStepTitle As String = String.Empty
        ''' <summary>
        ''' True whenever ProcedureName holds text; setting it to "" or Nothing marks that no
        ''' procedure is running.
        ''' </summary>
        Function ProcedureRunning() As Boolean
            Return (Not String.IsNullOrEmpty(ProcedureName))
        End Function

        ''' <summary>
        ''' Reads the stop flag of the task registered under TaskGuid in NetTask.BoardTaskList.
        ''' oUsrType.BreakASAP performs the identical lookup.
        ''' </summary>
        Function BreakASAP(TaskGuid As Guid) As Boolean
            Return NetTask.BoardTaskList(TaskGuid).IsStopRequested
        End Function

        Public ThreadQueued As Boolean
        Public DDresettable As Boolean
        Public DifferentThread As Boolean
        Public IsATO As Boolean

        Public EntryRunning As Boolean
        Public EntryCommitting As Boolean
        Public EntryAvoidSaving As Boolean

        Public SecurityRunning As Boolean

        Public MigratingCubesToBigBEng As Boolean
        Public AntiCamera As Boolean

        Public KLSdeltaCubes As WCF_ServiceObjectTypes.KLSdeltaCubesType

        Public BtsL As BeamTSL.BtsLearning.BtsLearningCls

        Public BeamRunning As Boolean = False

        Public FtkMoreConnections As Boolean
        Public IsDesignMode As Boolean

        Public OriginalTaskGuid As Guid

#Region "Double Save Handling"

        ''' <summary>
        ''' Cubes waiting to be saved, each identified by a pair that is matched against
        ''' DDv.tpID.First and Second. ENT5bookedSTM holds entity numbers matched against DDe.idx.
        ''' </summary>
        Public BAR5bookedSTM As New List(Of BoardUtilities.TypedPairFast(Of Integer, Int16))
        Public ENT5bookedSTM As New List(Of Integer)

        ''' <summary>
        ''' Flushes every booked cube. Returns at once on an empty list, without taking the lock.
        ''' Under the database-wide SLK_BAR5BookedSaving lock, it iterates over a copy of the list
        ''' so entries can be removed from the original during the loop. Each pair is looked up
        ''' linearly across DDv 1 to DDvNr. A found cube is saved on the thread pool; a missing one
        ''' has its files deleted. The pending-change entries of all copied pairs are then removed.
        ''' </summary>
        Public Sub BAR5bookedSaveSTM(WaitForJoin As Boolean)
            If BAR5bookedSTM.Count = 0 Then Exit Sub
            SyncLock oDtb.SLK_BAR5BookedSaving
                Dim ThreadList As New List(Of System.Threading.AutoResetEvent)
                Dim BAR5bookedSTM_nc As New List(Of BoardUtilities.TypedPairFast(Of Integer, Int16))(BAR5bookedSTM)
                For Each par As BoardUtilities.TypedPairFast(Of Integer, Int16) In BAR5bookedSTM_nc
                    Me.BAR5bookedSTM.Remove(par)
                    Dim bSosta As Boolean = False
                    Dim DDv As TYPES_DB.DDvType
                    For iDDv As Int16 = 1 To oDtb.DDvNr
                        If oDtb.DDv(iDDv).tpID.First = par.First AndAlso oDtb.DDv(iDDv).tpID.Second = par.Second Then
                            DDv = oDtb.DDv(iDDv)
                            bSosta = True
                            Exit For
                        End If
                    Next
                    ' A booked cube with no matching DDv no longer exists, so its files are
                    ' removed from disk. For First = 12 and Second = 7, the pattern is
                    ' V0120007.bm?. Failures are swallowed so one missing file does not stop the
                    ' flush.
                    If Not bSosta Then
                        'BAR5 can have been deleted in the meantime, then we must delete it from disk
                        Try
                            Z_Users.FileKill(oDtb.pathDbNam + "V" + Format(par.First, "000") + Format(par.Second, "0000") + ".bm?")
                        Catch ex As Exception
                        End Try
                    Else
                        ' BookingNR wraps at one million, so 999999 becomes 0. DDvType is a class,
                        ' so the increment updates the object held in oDtb.DDv.
                        DDv.BookingNR = (DDv.BookingNR + 1) Mod 1000000
                        Dim HereThread As New THREADS.BAR5threadClass(oDtb, DDv, WaitForJoin)
                        Dim ASY As New System.Threading.AutoResetEvent(False) 'true means first must release
                        ThreadList.Add(ASY)
                        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf HereThread.BAR5save, ASY)
                        ' Without MultiCore, the loop waits for each save to signal and drops its
                        ' event, so saves run one at a time. ThreadList is then empty by the time
                        ' of the join.
                        If Not BoardSharedStructures.ServerSettings.Default.MultiCore Then
                            ASY.WaitOne()
                            ASY.Dispose()
                            ThreadList.Remove(ASY)
                            ASY = Nothing
                        End If
                    End If
                Next

                For Each par As BoardUtilities.TypedPairFast(Of Integer, Int16) In BAR5bookedSTM_nc
                    ' Cube pending changes are keyed by the positive First value, while entities
                    ' use negated numbers, so both share one key space without clashing.
                    oDtb.PendingChangesRemove(par.First)
                Next

                ' With WaitForJoin, the method blocks inside the lock until every queued save has
                ' signalled its event. Without it, saves may still be running after the lock is
                ' released.
                If WaitForJoin Then WAIT_JOIN_HERE(ThreadList)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Same flow as BAR5bookedSaveSTM for entities, under the separate SLK_ENT5BookedSaving
        ''' lock. An entity is located by finding the DDe whose idx equals the booked number, and
        ''' that slot selects oDtb.ENT.
        ''' </summary>
        Public Sub ENT5bookedSaveSTM(ByVal oStm As oStmType, WaitForJoin As Boolean)

            If ENT5bookedSTM.Count = 0 Then Exit Sub

            SyncLock oDtb.SLK_ENT5BookedSaving

                Dim ThreadList As New List(Of System.Threading.AutoResetEvent)
                Dim ENT5bookedSTM_nc As New List(Of Integer)(ENT5bookedSTM)

                For Each idx As Integer In ENT5bookedSTM_nc
                    ENT5bookedSTM.Remove(idx)
                    Dim ENT As clsENT
                    Dim bSosta As Boolean = False
                    For iDDe As Int16 = 1 To oDtb.DDeNr
                        If oDtb.DDe(iDDe).idx = idx Then
                            ENT = oDtb.ENT(iDDe)
                            bSosta = True
                            Exit For
                        End If
                    Next
                    ' A booked number with no DDe means the entity is gone, so its vector files
                    ' are deleted. Entity 42 gives Vectors\E_000042.*, and errors are ignored.
                    If Not bSosta Then
                        'ENT can have been deleted in the meantime, then we must delete it from disk
                        Try
                            Z_Users.FileKill(oDtb.pathDbNam + "Vectors\E_" + Format(idx, "000000") + ".*")
                        Catch ex As Exception
                        End Try
                    Else
                        ' BookingNR is incremented modulo one million and copied into
                        ' HereBookingNr before FileEntSave is queued, so the save thread carries
                        ' the booking number current at queue time.
                        ENT.BookingNR = (ENT.BookingNR + 1) Mod 1000000
                        Dim HereENT As clsENT = oStm.oDtb.ENT(ENT.iDDe)
                        HereENT.HereBookingNr = oStm.oDtb.ENT(ENT.iDDe).BookingNR
                        Dim ASY As New System.Threading.AutoResetEvent(False) 'true means first must release
                        ThreadList.Add(ASY)
                        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf HereENT.FileEntSave, ASY)
                        If Not ServerSettings.Default.MultiCore Then
                            ASY.WaitOne()
                            ASY.Dispose()
                            ThreadList.Remove(ASY)
                            ASY = Nothing
                        End If

                    End If

                Next

                For Each idx As Integer In ENT5bookedSTM_nc
                    ' Entity pending changes use the negated number, so entity 42 clears key -42
                    ' and never collides with cube key 42.
                    oDtb.PendingChangesRemove(-idx)
                Next

                If WaitForJoin Then WAIT_JOIN_HERE(ThreadList)
            End SyncLock

        End Sub

#End Region

        ''' <summary>
        ''' Orders entity numbers by the idx of their entity definition, for List.Sort.
        ''' </summary>
        Public Function ENTindexNew(ByVal e1 As Short, ByVal e2 As Short) As Integer
            ' Returns the sign of comparing the two entities' idx values. If DDe(3).idx = 10 and
            ' DDe(5).idx = 4, the call with (3, 5) is positive, so entity 5 sorts before 3.
            Return oDtb.DDe(e1).idx.CompareTo(oDtb.DDe(e2).idx)
        End Function

        ''' <summary>
        ''' Job sparsity cases: Woptim is a job that runs on no sparsity (JOBcnj 0).
        ''' </summary>
        Public Enum enuJobProblem As Short
            Woptim = 0
        End Enum
    End Class

    ''' <summary>
    ''' State kept per user across requests. It holds identity and security settings, timings,
    ''' selection buffers and parked selections, layouts by sector, recent query texts and the lock
    ''' objects that guard them.
    ''' </summary>
    Public NotInheritable Class oUsrType

        ''' <summary>
        ''' Each instance creates its own lock objects, so locking them serializes work for one user
        ''' without blocking other users.
        ''' </summary>
        Public SLK_oLays As New Object
        Public SLK_Select As New Object
        Public SLK_SelB As New Object
        Public SLK_NexelChkFile As New Object

        Public DEntryAsyncState As New List(Of System.Threading.ManualResetEvent)

        Public ClientCulture As System.Globalization.CultureInfo


        Public ElapsedStart As Int32

        Public ElapsedConnection As Int32
        Public ElapsedAuthorize As Int32
        Public ElapsedPreStreamIn As Int32
        Public ElapsedPreStreamOut As Int32
        Public ElapsedSessionOpenInit As Int32
        Public ElapsedSessionOpenLock As Int32
        Public LayoutResponseTime As Int32

        '- username 
        Public UserName As String

        '- username (all capital without domain prefix and other special characters)
        '- probably could be translated with a dictionary
        Public UserNameAuthenticated As String

        '- password criptata
        Public PasswordHash As String

        '- somma palpiti
        '- giorni di servizio
        Public FirstLogin As Date
        Public LastActivityTime As Date
        Public IsActive As Boolean

        '- page 0
        Public SessionID As Int32 = 0

        Public LastRDBMStype As Byte

        Public LastOperation As String

        Public LastLogoutTime As Date

        Public ChiaveHL As Int16

        Public MSofficeAddIn As Boolean
        Public MobileAddIn As Boolean

        Public SecProfile As BoardSharedStructures.Security.BoardSecurityProfile

        Public SecPassRangeOn As Boolean
        Public SecPassRangeSel() As BEngCpsType_Select
        Public SecPassRangeSelUser As BoardUtilities.GenericSerializableHashtable(Of String, List(Of UserSelection))

        Public SelB() As Byte

        ''' <summary>
        ''' Parked selections keyed by name; each clsSelPark also records the database name it came
        ''' from.
        ''' </summary>
        Public SelLast As New Dictionary(Of String, TYPES_DB.clsSelPark)

        Public SecRunning As Boolean



        '------------------------
        '--- LAYOUTS BY SECTOR
        '------------------------
        Public oLays As New Dictionary(Of String, Dictionary(Of Guid, TYPES_Layout.LayoutType))

        '------------------------
        '--- LAYOUTS 
        '------------------------
        Public oLaysAvoidSavingDone As Boolean

        '------------------------
        '--- PENDING CHANGES
        '------------------------
        Public JOBdbName As String = String.Empty
        Public JOBselAsAdmin As Boolean

        Public JOBnameUnlimited As String = String.Empty

        '------------------------
        '--- CONTAINS LABELS 
        '------------------------
        Public LanguageElements As String = String.Empty

        Public CpxSecList As String = ""

        '------- DB IN USE
        Public oDtbCur As String = String.Empty
        Public oDtbPre As String = String.Empty

        '------- COMPUTER
        '- HTMP code
        Public MachineCookie As String

        ''' <summary>
        ''' Concurrent because cookie entries can be checked and added from several request threads
        ''' at once.
        ''' </summary>
        Public ExpiredCookies As New ConcurrentDictionary(Of String, Boolean)

        Public Locked As Boolean = False
        ''' <summary>
        ''' Initialized when the user object is created, not when Locked is set.
        ''' </summary>
        Public LockDateTime As Date = Now

        Public QueryMessages As New List(Of String)


        Public CrwProps As Dictionary(Of Guid, CRW_01.CrwPropsType)


        ' prova di Nexel

        Public SessionDuration As Single = 60.0 / (24.0 * 60.0)


        Public Nexels As FarPoint.Win.Spread.FpSpread
        Public NexelToExcelCheckFileName As String

        Public UserValet As ValetSharedStructures.TYPES_VLT.ValetClass
        Public UserValetFilters As ValetSharedStructures.TYPES_VLT.ValetFiltersClass
        Public UserValetCurrentQuerySQL As ValetSharedStructures.TYPES_VLT.ValetCurrentQuerySQLClass

        ''' <summary>
        ''' Recomputed on every read from UserName through RemoveDomain, and typed as Object rather
        ''' than String.
        ''' </summary>
        Public ReadOnly Property UserNameWithoutDomain As Object
            Get
                Return BoardUtilities.Utils.RemoveDomain(UserName)
            End Get
        End Property

        ''' <summary>
        ''' Records a query text only when the sector's PassDbLevel is 2. With On Error Resume Next,
        ''' an error on any line skips to the next line instead of propagating. The list is
        ''' recreated if Nothing and capped at ten. With ten entries, the oldest at index 0 is
        ''' removed before the new one is added, so the ten most recent remain.
        ''' </summary>
        Public Sub AddQueryMessage(HereSct As oSctType, HereQuery As String)
            On Error Resume Next
            If HereSct.PassDbLevel <> 2 Then Exit Sub
            If IsNothing(QueryMessages) Then
                QueryMessages = New List(Of String)
            End If
            If QueryMessages.Count >= 10 Then QueryMessages.Remove(QueryMessages(0))
            QueryMessages.Add(HereQuery)
        End Sub

        Function BreakASAP(TaskGuid As Guid) As Boolean
            Return NetTask.BoardTaskList(TaskGuid).IsStopRequested
        End Function

    End Class

    ''' <summary>
    ''' Jarred-map engines of a DDj, one per JAR5TnDs table (see DDjType.InitializeJAR5).
    ''' </summary>
    Public Enum Engines
        ''' <summary>
        ''' Each engine takes its value from the matching EngineBit flag, E4 to E7, so engines can
        ''' be tested as bits.
        ''' </summary>
        BAR5T1 = BoardSharedStructures.EngineBit.E4
        BAR5T2 = BoardSharedStructures.EngineBit.E5
        BAR5T3 = BoardSharedStructures.EngineBit.E6
        BAR5T4 = BoardSharedStructures.EngineBit.E7
    End Enum

    ''' <summary>
    ''' Connection kinds stored in oCon.RDBMStype that the engine tests by name.
    ''' </summary>
    Public Enum DBMS_Type As Short
        SAS = 51
    End Enum
End Module

Namespace VISIBLE_CLASSES

    ''' <summary>
    ''' Per-user allow list of connection names, persisted as ConnectionsFilter.xml under
    ''' BEng_DB.pathBASE\Dataset. Load and TryLoad install the result in the global
    ''' COMMON_GEN.ConnFilter rather than in the instance they are called on.
    ''' </summary>
    <System.Serializable()> Public Class ConnFilterType
        Public Users As BoardUtilities.GenericSerializableHashtable(Of String, ConnFilters)

        ''' <summary>
        ''' Parameterless constructor as required for XML deserialization; Users stays Nothing.
        ''' </summary>
        Public Sub New()
        End Sub


        ''' <summary>
        ''' With Example = True, builds a sample filter: User#1 as admin, and User#2 and User#N
        ''' restricted to two sample connection names. With False, Users stays Nothing.
        ''' </summary>
        Public Sub New(Example As Boolean)
            If Example Then
                Users = New BoardUtilities.GenericSerializableHashtable(Of String, ConnFilters)(False)
                Users.Add("User#1", New ConnFilters(True))
                Users.Add("User#2", New ConnFilters(False))
                Users.Add("User#N", New ConnFilters(False))
            End If
        End Sub

        ''' <summary>
        ''' Deletes any existing file, then writes with FileMode.Create. Only the Users table is
        ''' serialized, not the ConnFilterType wrapper, which is why Load deserializes that table
        ''' type.
        ''' </summary>
        Public Sub Save()
            Dim path As String = BEng_DB.pathBASE + "\Dataset\" + "ConnectionsFilter.xml"
            Dim oFormat As New System.Xml.Serialization.XmlSerializer(GetType(BoardUtilities.GenericSerializableHashtable(Of String, ConnFilters)))
            Z_Users.FileKill(path)
            Dim oStream As New System.IO.FileStream(path, System.IO.FileMode.Create)
            oFormat.Serialize(oStream, Users)
            oStream.Close()
        End Sub

        ''' <summary>
        ''' Exceptions from reading or parsing propagate to the caller. When no file exists, the
        ''' sample filter becomes the global and is written to disk, so a later load finds a file.
        ''' </summary>
        Public Sub Load()
            Dim path As String = BEng_DB.pathBASE + "\Dataset\" + "ConnectionsFilter.xml"
            If Z_Users.FileExists(path) Then
                Dim oFormat As New System.Xml.Serialization.XmlSerializer(GetType(BoardUtilities.GenericSerializableHashtable(Of String, ConnFilters)))
                Using oStream As New System.IO.FileStream(path, System.IO.FileMode.Open)
                    COMMON_GEN.ConnFilter = New ConnFilterType
                    COMMON_GEN.ConnFilter.Users = oFormat.Deserialize(oStream)
                End Using
            Else
                COMMON_GEN.ConnFilter = New ConnFilterType(True)
                COMMON_GEN.ConnFilter.Save()
            End If
        End Sub
        ''' <summary>
        ''' Returns True only after a successful read. An unreadable file is replaced on disk by the
        ''' sample filter, which also becomes the global, and False is returned. A missing file sets
        ''' the global to Nothing, and Allowed then returns True for every user.
        ''' </summary>
        Public Shared Function TryLoad() As Boolean
            Dim path As String = BEng_DB.pathBASE + "\Dataset\" + "ConnectionsFilter.xml"
            If Z_Users.FileExists(path) Then
                Try
                    Dim oFormat As New System.Xml.Serialization.XmlSerializer(GetType(BoardUtilities.GenericSerializableHashtable(Of String, ConnFilters)))
                    Using oStream As New System.IO.FileStream(path, System.IO.FileMode.Open)
                        COMMON_GEN.ConnFilter = New ConnFilterType
                        COMMON_GEN.ConnFilter.Users = oFormat.Deserialize(oStream)
                    End Using
                    Return True
                Catch ex As Exception
                    COMMON_GEN.ConnFilter = New ConnFilterType(True)
                    COMMON_GEN.ConnFilter.Save()
                End Try
            Else
                COMMON_GEN.ConnFilter = Nothing
            End If
            Return False
        End Function

        ''' <summary>
        ''' Rules in order: no filter loaded allows all. A user absent from Users is refused. An
        ''' admin is allowed regardless of list. An exact name match is allowed. Otherwise names are
        ''' compared trimmed and upper-cased, so " sales " in the list admits a request for "SALES".
        ''' </summary>
        Public Shared Function Allowed(UserName As String, ConnName As String) As Boolean
            If IsNothing(COMMON_GEN.ConnFilter) Then
                Return True
            End If
            If COMMON_GEN.ConnFilter.Users.ContainsKey(UserName) Then
                If COMMON_GEN.ConnFilter.Users(UserName).UserAdmin Then
                    Return True
                Else
                    If COMMON_GEN.ConnFilter.Users(UserName).AllowedConnenctions.Contains(ConnName) Then
                        Return True
                    Else
                        ConnName = ConnName.Trim().ToUpper()
                        For Each cName As String In COMMON_GEN.ConnFilter.Users(UserName).AllowedConnenctions
                            If cName.Trim.ToUpper = ConnName Then Return True
                        Next
                        Return False
                    End If
                End If
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Non-admins start with two sample names. Admins get an empty list, since Allowed never
        ''' reads the list for them.
        ''' </summary>
        <System.Serializable()> Public Class ConnFilters
            Public UserAdmin As Boolean
            Public AllowedConnenctions As List(Of String)

            Public Sub New()
            End Sub

            Public Sub New(_UserAdmin As Boolean)
                UserAdmin = _UserAdmin
                AllowedConnenctions = New List(Of String)
                If Not UserAdmin Then
                    AllowedConnenctions.Add("Connection #1")
                    AllowedConnenctions.Add("Connection #N")
                End If
            End Sub


        End Class
    End Class

    Public NotInheritable Class DbDevUtils

        Public oDtb As COMMON_TYPES_D.oDtbType

        Public Sub New(DbName As String)
        End Sub
    End Class

    ''' <summary>
    ''' One logged event. The full constructor captures the current Err.Number and Err.Description
    ''' at construction, so the last VB error is logged with the event. EventDate is formatted with
    ''' the current culture.
    ''' </summary>
    <System.Serializable()> Public NotInheritable Class DbStoryEventsClass

        Public State As Integer
        Public StateDesc As String
        Public DbFunction As String
        Public DbObject As String
        Public DbObjectDetail As String
        Public ErrNumber As Integer
        Public ErrDescription As String

        Public EventDate As String
        Public UserName As String

        Public Sub New()
        End Sub

        Public Sub New(oStm As oStmType, aState As Integer, aStateDesc As String, aDbFunction As String, aDbObject As String, aDbObjectDetail As String)
            State = aState
            StateDesc = aStateDesc
            DbFunction = aDbFunction
            DbObject = aDbObject
            DbObjectDetail = aDbObjectDetail

            ErrNumber = Err.Number
            ErrDescription = Err.Description

            EventDate = Now.ToString
            UserName = oStm.oUsr.UserName
        End Sub
    End Class

    ''' <summary>
    ''' History of database events persisted as bm1Story.xml beside the database. AddNewEvent
    ''' appends to Story and rewrites the whole file, so the file grows with every event.
    ''' </summary>
    <System.Serializable()> Public NotInheritable Class DbStory

        Public BoardLogo As String
        Public DtbFirstVer As Int32
        Public DtbFirstDate As String
        Public DtbLastVer As Int32
        Public DtbLastUpdate As Int16

        Public CurrentStatus As DbStoryEventsClass
        Public Story As New List(Of DbStoryEventsClass)

        Public Sub AddNewEvent(oStm As oStmType, NewDtbVerSet As Boolean, State As Integer, StateDesc As String, DbFunction As String, DbObject As String, DbObjectDetail As String)

            Dim path As String = oStm.oDtb.pathDbNam & "bm1Story.xml"
            Dim evnt As New DbStoryEventsClass(oStm, State, StateDesc, DbFunction, DbObject, DbObjectDetail)
            Story.Add(evnt)
            CurrentStatus = evnt
            ' Clears the VB Err object right after it is captured, so the next event does not
            ' inherit this error.
            Err.Clear()

            ' The version is updated before the header values are copied below, so the story
            ' header carries the new version.
            If NewDtbVerSet Then oStm.oDtb.DtbVerSet(0, True)

            With oStm.oDtb
                .BeXmlHDRstory.BoardLogo = BEng_DB.GetBoardLogo()
                .BeXmlHDRstory.DtbFirstDate = Date.FromOADate(.BeXmlHDR.DtbFirstDateLng).ToString
                .BeXmlHDRstory.DtbFirstVer = .BeXmlHDR.DtbFirstVer
                .BeXmlHDRstory.DtbLastUpdate = .BeXmlHDR.DtbLastUpdate
                .BeXmlHDRstory.DtbLastVer = .BeXmlHDR.DtbLastVer
                ' Only states above 30000 are written into the database header and serialized with
                ' it. State 30001 updates the header; 30000 does not.
                If State > 30000 Then
                    .BeXmlHDR.State = State
                    .BeXmlHDR.StateDesc = StateDesc
                    .BeDDheaderSerialize()
                End If
            End With

            Dim oFormat As New System.Xml.Serialization.XmlSerializer(GetType(DbStory))
            Z_Users.FileKill(path)
            Dim oStream As New System.IO.FileStream(path, System.IO.FileMode.Create)
            oFormat.Serialize(oStream, Me)
            oStream.Close()

        End Sub

    End Class

    ''' <summary>
    ''' TimeIni and TimeEnd are excluded from XML, so a serialized action keeps only its caption and
    ''' the elapsed text set by Close.
    ''' </summary>
    <System.Serializable()> Public NotInheritable Class FederatorActionClass

        Public Action As String

        <System.Xml.Serialization.XmlIgnore()>
        Public TimeIni As Date
        <System.Xml.Serialization.XmlIgnore()>
        Public TimeEnd As Date

        Public Elapsed As String


        Public Sub New()
        End Sub
        Public Sub New(Caption As String)
            Action = Caption
            TimeIni = Now
        End Sub

        ''' <summary>
        ''' Formats hours without wrapping at 24. A span of 26 h 5 min 9 s gives 26:05:09, because
        ''' the hours come from the floor of TotalHours while minutes and seconds are zero-padded.
        ''' </summary>
        Public Sub Close()
            TimeEnd = Now
            Dim Diff As TimeSpan
            Diff = TimeEnd - TimeIni
            Elapsed = CLng(Math.Floor(Diff.TotalHours)).ToString & ":" & Diff.Minutes.ToString("00") & ":" & Diff.Seconds.ToString("00")

        End Sub

    End Class

    ''' <summary>
    ''' Same timing scheme as FederatorActionClass, plus a list of actions. Close times only the
    ''' job, and each action needs its own Close to get its Elapsed text.
    ''' </summary>
    <System.Serializable()> Public NotInheritable Class FederatorJobClass

        Public Job As String

        <System.Xml.Serialization.XmlIgnore()>
        Public TimeIni As Date
        <System.Xml.Serialization.XmlIgnore()>
        Public TimeEnd As Date

        Public Elapsed As String

        Public Actions As New List(Of FederatorActionClass)

        Public Sub New()
        End Sub

        Public Sub New(Caption As String)
            Job = Caption
            TimeIni = Now
        End Sub

        Public Sub Close()
            TimeEnd = Now
            Dim Diff As TimeSpan
            Diff = TimeEnd - TimeIni
            Elapsed = CLng(Math.Floor(Diff.TotalHours)).ToString & ":" & Diff.Minutes.ToString("00") & ":" & Diff.Seconds.ToString("00")
        End Sub

    End Class

End Namespace
