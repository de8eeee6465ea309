' Declares the state types the engine keeps per connection, per user selection, per job and per
' open database, plus a few small structures, a tensor storage-mode enum and a quarter-of-year
' extension. Most logic sits in oDtbType, whose Initialize must run after the page sizes, map
' count, paths and DbNam are set, because it derives sizes, creates cluster delta buffers and
' builds map folders from them. Cube and entity changes are queued in the booked lists, and the
' BAR5saver and ENT5saver one-shot timers or direct calls drain them into thread-pool saves. The
' Be*Deserialize methods turn legacy XML metadata into binary .dat files and load them, and
' NetDataDictionary turns the loaded arrays into the client dictionary that DDChangedAsk hands out
' per user. TimerVariancesReset registers cubes per timed variance mode and starts a periodic
' timer whose handler zeroes those cubes when the matching calendar unit changes, persisting the
' last-run times to bm1Variances.dat.
Imports System.Data.Common
Imports BoardSharedStructures
Imports BoardUtilities
Imports BoardUtilities.SerializationHelper
Imports Microsoft.AnalysisServices.AdomdClient

Public Module COMMON_TYPES_D

    ''' <summary>
    ''' Connection state for one data source: the connection factory, the open DbConnection, an
    ''' ADOMD connection for Analysis Services sources, the active reader and transaction,
    ''' credentials and read-protocol settings. The Db* fields are typed as the provider-neutral
    ''' base classes, so any ADO.NET provider's objects can be stored in them.
    ''' </summary>
    Public NotInheritable Class oConType
        Public NFCT As BoardDBConnection.BoardDBConnectionFactory
        Public NCON As DbConnection  '.OleDbConnection
        Public NCAT As AdomdConnection
        Public NDST As DbDataReader  '.OleDbDataReader
        Public NTRA As DbTransaction  '.OleDbTransaction
        Public RDBMStype As Byte
        Public RDBMSname As String
        Public ODBCquery As String
        Public conUserName As String
        Public conPassword As String
        Public ReadProt As DReadProtocol
        Public ReadCampNr As Short
        Public UseTransactionalPager As Boolean
        Public conDisableSampling As Boolean
        Public conDisableCounting As Boolean

        ''' <summary>
        ''' Object used only as a SyncLock target; creating it with New gives every connection
        ''' instance its own independent lock.
        ''' </summary>
        Public SLK_CON As New Object
    End Class

    ''' <summary>
    ''' Marked Serializable so a selection can go through binary serialization; any field type added
    ''' here has to be serializable too, or serializing the whole object throws.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class oSelType
        '
        Public SelEnt As Short
        Public SelEntDone() As Short
        Public SelMode As Short
        Public SelChange As Short
        Public SelList() As Integer
        Public SelListDDe As Short
        Public RelsInLoop As Short
        Public RelPickup As Short
        '
        Public SelSingIdx() As Integer
        Public SelSingEst() As String
        Public SelRelSet() As readRtype
        Public SelA() As Byte
        Public SelSet() As selsetType
        Public SelFlag() As Byte
        '
        Public SelSetNr As Integer
        Public SelSetCur As Integer
        Public SelPushLastMode As String
        Public SelDtbCache As String
        'Status dynamic user selection
        Public SelDynPeriods As BoardSharedStructures.DynamicUserSelection

        ''' <summary>
        ''' Created with the instance, so it is never Nothing on a fresh object, unlike
        ''' SelDynPeriods, which is only assigned elsewhere.
        ''' </summary>
        Public SelDynEntities As New List(Of BoardSharedStructures.DynamicUserSelection)
        '
        Public PushSelB() As Byte
        ''' <summary>
        ''' The Push*Bk fields are a backup slot next to the live selection fields; PushSelSetNrBk
        ''' and PushSelSetCurBk are Short while SelSetNr and SelSetCur are Integer, so a value
        ''' copied between them has to stay within the Short range or the conversion overflows.
        ''' </summary>
        Public PushSelSetBk() As selsetType
        Public PushSelFlagBk() As Byte
        Public PushSelSetNrBk As Short
        Public PushSelSetCurBk As Short
        '
    End Class

    ''' <summary>
    ''' Class, not structure: after a ReDim of oJobType.JOBents every element is Nothing and has to
    ''' be created with New before its fields are set.
    ''' </summary>
    Public NotInheritable Class JOBentsType
        Public DDe As Short
        Public Tree As Short
        Public SelIni As Integer
        Public SelEnd As Integer
        Public SelFlag As Byte
        Public xMin As Integer
        Public Pointer As Integer
        Public PointerFirst As Integer
        Public Targetdmk As Decimal
        '
    End Class

    ''' <summary>
    ''' Mutable working state of one job run: flags, target indices and temporary buffers keyed by
    ''' Short. Only tpLst is created with the instance; the dictionaries and arrays stay Nothing
    ''' until the job code assigns them.
    ''' </summary>
    Public NotInheritable Class oJobType
        Public JOBrunning As Boolean
        Public JOBTotalsNeeded As Boolean
        Public JOBsummarizing As Boolean
        Public JOBassumeNullEqZero As Boolean
        Public JOBdisableHbmpMode As Boolean
        Public JOBdisablePatternAdvancedMode As Boolean
        Public JOBdisablePatternMatrixMode As Boolean

        '
        'Job NexelWriting
        '
        Public NexelJOBrunning As Boolean
        Public NexelWriteInplace As Boolean
        '
        Public LoopOverAllSparsityMembers As Boolean
        '
        Public JoinMode As Boolean
        Public JoinClear As Boolean

        '
        Public JOBbiggestDDv As Short
        Public JOBtargetBlk As Short
        Public JOBtargetDDv As Short
        Public JOBcnj As Short
        Public JOBcnjChanged As Boolean
        Public JOBcnjTenMode As Boolean
        Public GT1_Required As Boolean
        '
        Public JobAcrDDe As Short
        Public JOBpatternAcrDDePos0 As Short
        Public JobAcrHsh As Double
        Public JobVrow() As Integer
        Public JOBents() As JOBentsType
        Public JOBentsNr As Short
        Public tpLst As New List(Of Decimal)
        Public jarr128tmp As Dictionary(Of Short, List(Of Decimal()))
        Public jarr064tmp As Dictionary(Of Short, List(Of Double()))
        Public JarrModTmpAll As Dictionary(Of Short, Short())
        Public JarrModTmpDay As Dictionary(Of Short, Short())

        ''' <summary>
        ''' Arrays of dictionaries: a ReDim gives Nothing elements, so each slot needs its own New
        ''' Dictionary before use.
        ''' </summary>
        Public jarrTENtmp() As Dictionary(Of Short, List(Of ULong()))
        Public JarrModTmpAllTEN() As Dictionary(Of Short, Short())
        Public JarrModTmpDayTEN() As Dictionary(Of Short, Short())

        Public tenRGA() As Lay_Rga5ten.tenRGA

        Public BAR5TEN() As Dictionary(Of UInteger(), Dictionary(Of Integer, List(Of Double())))

        ''' <summary>
        ''' Jagged array whose elements are two-dimensional Double arrays, each sized independently.
        ''' </summary>
        Public BERs()(,) As Double
        '
        Public JarrByteTmp() As Byte
        '
    End Class

    ''' <summary>
    ''' Everything loaded for one open database: the metadata arrays and their XML/binary mirrors,
    ''' file paths, cluster delta buffers, lock objects, save queues and timers. The size fields
    ''' h_FLD_NR, h_FLD_NR_DAY and MAPSnr0 plus pathDTB, pathDbNam and DbNam must be assigned before
    ''' Initialize runs, since it derives values and folders from them.
    ''' </summary>
    Public NotInheritable Class oDtbType
        '
        Public CustomTimeEntityProperties() As TYPES_DB.CustomTimeEntityPropertiesType
        Public CustomTimeEntityLowestLevelDDe As Short

        '
        Public ValetFiltersDefault As ValetSharedStructures.TYPES_VLT.ValetFiltersClass
        '
        Public MAPSnr As Short
        ''' <summary>
        ''' Upper bound of the map range: Initialize creates folders Map00000 through this number
        ''' and passes it to every delta buffer constructor, and BeXmlDDjDeserialize resizes jarrsNr
        ''' arrays to it.
        ''' </summary>
        Public MAPSnr0 As Short
        '
        'Contains starting points for each HISDD date
        '
        Public HtenDICS As Dictionary(Of Integer, Dictionary(Of UInteger(), UInteger)())
        '
        'Synchronization Locks
        '
        Public SLK_KLS As New Object
        '
        Public KLMdeltaCubes As WCF_ServiceObjectTypes.KLSdeltaCubesType
        ''' <summary>
        ''' The Previous and Daily delta buffers, like KLMdeltaCubes, are created by Initialize only
        ''' when IamMaster is set, so they stay Nothing on a slave.
        ''' </summary>
        Public KLMdeltaCubesPrevious As WCF_ServiceObjectTypes.KLSdeltaCubesType
        Public KLMdeltaCubesDaily As WCF_ServiceObjectTypes.KLSdeltaCubesType
        Public KLSdeltaCubes As WCF_ServiceObjectTypes.KLSdeltaCubesType
        '
        Public KLMdeltaJarrs As WCF_ServiceObjectTypes.KLSdeltaJarrsType
        Public KLMdeltaJarrsPrevious As WCF_ServiceObjectTypes.KLSdeltaJarrsType
        Public KLMdeltaJarrsDaily As WCF_ServiceObjectTypes.KLSdeltaJarrsType
        Public KLSdeltaJarrs As WCF_ServiceObjectTypes.KLSdeltaJarrsType
        '
        Public KLMdeltaEnts As WCF_ServiceObjectTypes.KLSdeltaEntsType
        Public KLMdeltaEntsPrevious As WCF_ServiceObjectTypes.KLSdeltaEntsType
        Public KLMdeltaEntsDaily As WCF_ServiceObjectTypes.KLSdeltaEntsType
        Public KLSdeltaEnts As WCF_ServiceObjectTypes.KLSdeltaEntsType
        '
        Public KLMdailyFilePath As String
        ''' <summary>
        ''' KLMTodayNr and KLMDLCounter are passed to TypesMaster.KLMverGetFromThisPath by
        ''' KLMsettings together with pathDbNam.
        ''' </summary>
        Public KLMTodayNr As Integer
        '
        Public KLMDLCounter As Long
        '
        'True for all the slaves and the master if sharing storage, false if MEM-APPEND mode is enabled
        '
        Public KLSsharedStorage As Boolean
        '
        'True if MASTER + @ least one SLAVEs or SLAVE
        '
        Public KLSisClustered As Boolean
        '
        'Set of cubes to be read in the calculating loop
        '
        Public KLSdatareadingCubeIdxs As HashSet(Of Integer)
        '
        'Set of slave cubes that schedule summarization during the next calculating loop
        '
        Public KLSsummarizingCubeIdxsNEXT As HashSet(Of Integer)
        '
        'Counters to track the number of receives per sender
        '
        Public KLMdeltaCubesReceivesCount As Dictionary(Of String, Dictionary(Of Short, Integer))
        ''' <summary>
        ''' Receive counters keyed first by sender and then by a Short key; both dictionaries are
        ''' created only on the master in Initialize.
        ''' </summary>
        Public KLMdeltaJarrsReceivesCount As Dictionary(Of String, Dictionary(Of Short, Integer))

        '
        'Anyone uploaded data after the start of the last calculating loop?
        '
        Public KLMsomethingUploadedMeanwhile As Boolean

        '
        '
        '
        Public iSlave As Boolean
        ''' <summary>
        ''' Set by Initialize: empty unless this database is a slave, the process is not also
        ''' master, and its cluster entry carries a non-empty DataMartProfile.
        ''' </summary>
        Public iDataMartProfile As String
        ''' <summary>
        ''' Reset to Normal on every Initialize call.
        ''' </summary>
        Public KLSprofileOn As ClusterModule.KLSprofileModeEnum
        ''' <summary>
        ''' Keyed by entity index; ProfileGetMyJarrModList indexes it directly, so the key it
        ''' computes has to be present or a KeyNotFoundException is raised.
        ''' </summary>
        Public Profile As Dictionary(Of Short, ProfileClass)


        ''' <summary>
        ''' Lock objects, one per guarded area; each is a fresh Object per database instance, so
        ''' locks never span two databases.
        ''' </summary>
        Public SLK_DB As New Object
        Public SLK_DataDictionary As New Object

        ''' <summary>
        ''' SLK_BAR5BookedSaving guards only the copy-and-clear of BAR5bookedDTB, while
        ''' SLK_ENT5BookedSaving is held for the whole entity save loop in ENT5bookedSaveDTB.
        ''' </summary>
        Public SLK_BAR5BookedSaving As New Object
        Public SLK_ENT5BookedSaving As New Object
        Public SLK_HDDv As New Object
        ''' <summary>
        ''' RAMreleaseHDDvs holds this lock while it reloads and forgets the on-demand cubes listed
        ''' in HDDvLoadedOnDemand.
        ''' </summary>
        Public SLK_HDDv_ON_DEMAND As New Object
        Public SLK_PENDING_CHANGES As New Object

        Public SLK_RESETTABLE_NR As New Object
        Public SLK_NOTQUEUEDUSER_NR As New Object
        Public DDresettableNR As Integer
        Public DDresetting As Boolean
        Public NotQueuedUsersNR As Integer
        Public LK_ExclusiveUser As oUsrType
        Public LK_ExclusivePersistency As Boolean = False
        Public LK_ExclusiveLastActivityTime As Date
        ''' <summary>
        ''' Created with the instance, so the queue is empty rather than Nothing before any user
        ''' joins it.
        ''' </summary>
        Public LK_UsersQueue As New List(Of oUsrType)

        Public SctDtbProfiles As New BoardUtilities.GenericSerializableHashtable(Of String, SctDtbProfileType)()

        Public SctPassOn As Short

        Public SctUsrEntsDic As Dictionary(Of String, List(Of BoardUtilities.TypedPairFast(Of String, String)))
        Public SctUsrCubesDic As Dictionary(Of String, String)

        Public oCommon As New CommonXMLtype
        ''' <summary>
        ''' h_FLD_NR is an input; Initialize derives the upper bound and the byte counts of the page
        ''' bitmap from it, and the *_DAY group from h_FLD_NR_DAY in the same way.
        ''' </summary>
        Public h_FLD_NR As Integer
        Public h_FLD_UB As Integer
        Public h_FLD_NR_bytes As Integer
        Public h_FLD_UB_bytes As Integer
        Public h_FLD_NR_DAY As Integer
        Public h_FLD_UB_DAY As Integer
        Public h_FLD_NR_bytes_DAY As Integer
        Public h_FLD_UB_bytes_DAY As Integer
        '
        Public ENT() As clsENT
        ''' <summary>
        ''' NetDataDictionary marks a writable entity as demanded when its ItemNr does not exceed
        ''' this value.
        ''' </summary>
        Public AsyCutOffNr As Integer
        ''' <summary>
        ''' Reset to 0 by Initialize.
        ''' </summary>
        Public ChangesNr As Integer
        Public AsyFY As Short

        Public BimList As String

        ''' <summary>
        ''' In-memory copies of the metadata files; the Be*Deserialize methods replace them from
        ''' disk, the Be*Serialize methods write them back, and BeXmlDDClose swaps in empty
        ''' instances.
        ''' </summary>
        Public BeXmlHDR As New bm1Header
        Public BeXmlHDRstory As New VISIBLE_CLASSES.DbStory
        Public BeXmlDDe As New DDeXmlList
        Public BeXmlDDv As New DDvXmlList
        Public BeXmlDDr As New DDrXmlList
        Public BeXmlDDj As New DDjXmlList
        Public BeXmlRules As New RulXmlList
        Public BeXmlForecast As New ForecastParams

        Public DTBisRO As Boolean
        Public secDTBex As Boolean
        Public secDTBro As Boolean
        Public DTBcorrupted As Boolean

        Public HasReplication As Boolean

        ''' <summary>
        ''' pathDTB is used as a folder and joined with a backslash, while pathDbNam is concatenated
        ''' directly with names such as bm1Hdr.dat, so it has to carry its own trailing separator or
        ''' prefix.
        ''' </summary>
        Public pathDTB As String
        Public pathDbName As String
        ''' <summary>
        ''' Starts empty; DtbVerGet returns 0 and DtbVerSet writes nothing while this is blank or
        ''' only spaces.
        ''' </summary>
        Public DbNam As String = String.Empty
        Public pathDbNam As String
        Public pathDTBlast As String
        Public WordPassLast As String

        ''' <summary>
        ''' Refreshed from BeXmlHDR.DtbLocale each time the header is serialized or loaded from the
        ''' .dat file.
        ''' </summary>
        Public DTBculture As System.Globalization.CultureInfo

        ''' <summary>
        ''' Cached dictionary version as a string; once set, DtbVerGet returns it without touching
        ''' Bdb.ver unless ForceGet is passed, and DDChangedAsk compares a client's cached version
        ''' against it.
        ''' </summary>
        Public DDversion As String

        ''' <summary>
        ''' Client-facing dictionary; NetDataDictionary builds a complete new instance and then
        ''' swaps this reference in one assignment.
        ''' </summary>
        Public DD As New BoardSharedStructures.DataDictionary

        ''' <summary>
        ''' The DDe, DDj, DDr and DDv collections are read from index 1 up to their *Nr count by the
        ''' loops in this class; element 0 is not visited by those loops.
        ''' </summary>
        Public DspEnt() As EdspType
        Public DspEntNr As Short
        Public Tree() As TreeType
        Public TreeNr As Short
        Public DDe() As DDeType
        Public DDeNr As Short
        ''' <summary>
        ''' Maps an entity idx to its position in DDe and ENT, as RAMrelease and PendingChangesGet
        ''' use it.
        ''' </summary>
        Public EntTbl() As Short

        Public DDj() As DDjType
        Public DDjNr As Short
        Public DDr() As DDrType
        Public DDrNr As Short
        ''' <summary>
        ''' A List rather than an array, so DDvSortByTbl can sort it in place; TimerVariancesReset
        ''' also skips its first element with Skip(1).
        ''' </summary>
        Public DDv As List(Of DDvType)
        Public DDvNr As Short

        ''' <summary>
        ''' PendingChangesGet reads the First member of the entry for a cube idx as the DDv position
        ''' of that cube.
        ''' </summary>
        Public DDvBiggestByIdx As Dictionary(Of Integer, BoardUtilities.TypedPairFast(Of Short, Boolean))
        Public DDvBiggestByNam As Dictionary(Of String, Short)
        '
        Public HDDv As Dictionary(Of Integer, List(Of DDvType))
        Public HDDVLoadedPeriods As New Dictionary(Of Integer, BoardSharedStructures.CubesLoadedPeriodsType)
        ''' <summary>
        ''' Created by Initialize only when on-demand loading is configured, and otherwise left
        ''' Nothing.
        ''' </summary>
        Public HDDvLoadedOnDemand As List(Of Integer)
        '
        Public WSP_Initialized As Boolean
        ''' <summary>
        ''' Lookup tables filled by WSP_Initialize: upper-cased trimmed extended names of cubes to
        ''' cube names, and of entities to entity idx.
        ''' </summary>
        Public WSP_Cube As New Dictionary(Of String, String)
        Public WSP_Entity As New Dictionary(Of String, Integer)
        '
        Public ExistingCubeNames As New List(Of String)
        Public ExpressionsList As New BoardUtilities.GenericSerializableHashtable(Of String, ExpType)(False)
        ''' <summary>
        ''' Keyed by a pair of entity idx and format name; EntitiesFormatListLoad loads it and
        ''' groups the format names per entity into the client dictionary.
        ''' </summary>
        Public EntitiesRowsFormat As New BoardUtilities.GenericSerializableHashtable(Of BoardUtilities.TypedPair(Of Integer, String),
            BoardUtilities.GenericSerializableHashtable(Of Integer, BoardSharedStructures.RowFormat))
        '
        Public Rules As New Dictionary(Of Integer, oRulType)
        Public RulesCodesDics As New Dictionary(Of Short, Dictionary(Of String, Integer))

        ''' <summary>
        ''' Set by LangDic when at least one entity ended up with a loaded translation table.
        ''' </summary>
        Public LangOn As Boolean
        Public FederatorOn As Boolean
        Public TraceOn As Boolean
        ' fast access to language translations --  shortid -> i4 
        Public LangIDdic As Dictionary(Of String, Integer)

        ''' <summary>
        ''' Copied from the header; the length field holds the tag length plus one, for example 3
        ''' for a two-character tag, and 0 when the tag is empty.
        ''' </summary>
        Public BUniqueAnteTag As String
        Public BUniqueAnteTagLen As Short
        '
        'SavingPolicy TOP
        '
        Public BAR5bookedDTB As New List(Of BoardUtilities.TypedPairFast(Of Integer, Short))
        Public ENT5bookedDTB As New List(Of Integer)
        ''' <summary>
        ''' Pending-change keys share one list: a positive value is a cube idx and a negative value
        ''' is the negated entity idx, as PendingChangesGet and the save methods use them.
        ''' </summary>
        Public OBJ5PendingChanges As New List(Of Integer)
        ''' <summary>
        ''' WithEvents lets the Handles clauses below bind to whichever Timer instance is assigned;
        ''' Initialize creates both as one-shot 180-second timers.
        ''' </summary>
        Public WithEvents BAR5saver As Timers.Timer
        Public WithEvents ENT5saver As Timers.Timer

        '
        'boards 7.4 data read protocol append procedure ; migration from append to REPLACE is not supported yet
        '
        Public DataReadProtocolsWithoutAppend As New HashSet(Of Integer)
        Public DataReadAppendingUsersList As New List(Of String)


        '
        'Variance (Timed DDv Zerator)
        '
        Public TimedVarianceMostFrequent As VarianceModeEnum
        Public TimedVarianceDDvList As Dictionary(Of VarianceModeEnum, HashSet(Of DDvType))
        Public TimedVarianceLastRun As Dictionary(Of VarianceModeEnum, Date)
        Public WithEvents TimerVariances As Timers.Timer

        ''' <summary>
        ''' Prepares a freshly loaded database: derives page bitmap sizes, resets transient state,
        ''' decides slave and master roles, allocates cluster delta buffers for those roles and
        ''' makes sure every map folder exists. It depends on h_FLD_NR, h_FLD_NR_DAY, MAPSnr0,
        ''' pathDTB and DbNam being set first.
        ''' </summary>
        Public Sub Initialize(oStm As oStmType, oScrToo As Boolean)
            '
            h_FLD_UB = h_FLD_NR - 1
            h_FLD_NR_bytes = h_FLD_NR \ 8
            h_FLD_UB_bytes = h_FLD_NR_bytes - 1
            '
            h_FLD_UB_DAY = h_FLD_NR_DAY - 1
            h_FLD_NR_bytes_DAY = h_FLD_NR_DAY \ 8
            h_FLD_UB_bytes_DAY = h_FLD_NR_bytes_DAY - 1
            '
            HtenDICS = New Dictionary(Of Integer, Dictionary(Of UInteger(), UInteger)())
            '
            If oScrToo Then
                ' The session's oScr is reinitialized only when the caller asks for it with
                ' oScrToo.
                oStm.SessionDTB.oScr.Initialize()
            End If
            '
            BAR5saver = New Timers.Timer(180 * 1000)
            BAR5saver.AutoReset = False
            '
            ENT5saver = New Timers.Timer(180 * 1000)
            ENT5saver.AutoReset = False
            '
            ChangesNr = 0
            '
            iSlave = IamSlaveAny AndAlso SlaveParams.ClusteredDBs.ContainsKey(DbNam)

            '
            iDataMartProfile = String.Empty ' reinitialized 
            ' A data mart profile applies only to a database that is a slave here while the
            ' process is not also the master.
            If iSlave AndAlso Not IamMaster AndAlso Not String.IsNullOrEmpty(SlaveParams.ClusteredDBs(DbNam).DataMartProfile) Then
                iDataMartProfile = SlaveParams.ClusteredDBs(DbNam).DataMartProfile
            End If
            '
            'Clusters Initializations
            '
            If IamMaster Then
                ' The master keeps three delta sets, current, Previous and Daily, each for
                ' entities, jarrs and cubes, and the jarr and cube buffers are sized by MAPSnr0.
                KLMdeltaEnts = New WCF_ServiceObjectTypes.KLSdeltaEntsType
                KLMdeltaJarrs = New WCF_ServiceObjectTypes.KLSdeltaJarrsType(MAPSnr0)
                KLMdeltaCubes = New WCF_ServiceObjectTypes.KLSdeltaCubesType(MAPSnr0)
                KLMdeltaJarrsReceivesCount = New Dictionary(Of String, Dictionary(Of Short, Integer))
                KLMdeltaCubesReceivesCount = New Dictionary(Of String, Dictionary(Of Short, Integer))
                '
                KLMdeltaEntsPrevious = New WCF_ServiceObjectTypes.KLSdeltaEntsType
                KLMdeltaJarrsPrevious = New WCF_ServiceObjectTypes.KLSdeltaJarrsType(MAPSnr0)
                KLMdeltaCubesPrevious = New WCF_ServiceObjectTypes.KLSdeltaCubesType(MAPSnr0)
                '
                KLMdeltaEntsDaily = New WCF_ServiceObjectTypes.KLSdeltaEntsType
                KLMdeltaJarrsDaily = New WCF_ServiceObjectTypes.KLSdeltaJarrsType(MAPSnr0)
                KLMdeltaCubesDaily = New WCF_ServiceObjectTypes.KLSdeltaCubesType(MAPSnr0)
                '
                KLMsomethingUploadedMeanwhile = False
            End If
            '
            If iSlave Then
                ' A slave gets its own delta buffers and an empty set for cubes scheduled to
                ' summarize in the next calculating loop; a process that is both master and slave
                ' gets both groups.
                KLSdeltaEnts = New WCF_ServiceObjectTypes.KLSdeltaEntsType
                KLSdeltaJarrs = New WCF_ServiceObjectTypes.KLSdeltaJarrsType(MAPSnr0)
                KLSdeltaCubes = New WCF_ServiceObjectTypes.KLSdeltaCubesType(MAPSnr0)
                KLSsummarizingCubeIdxsNEXT = New HashSet(Of Integer)
            End If
            KLSprofileOn = ClusterModule.KLSprofileModeEnum.Normal
            '
            'NEW DEMMA BEGIN
            '
            If DB10params.CubesOnDemand.Loading Then
                ' RAMreleaseHDDvs walks this list, so on-demand unloading relies on on-demand
                ' loading being enabled too, or the list is Nothing.
                HDDvLoadedOnDemand = New List(Of Integer)
            End If
            '
            'NEW DEMMA END
            '
            For I4 As Short = 0 To MAPSnr0
                ' One folder per map, both bounds included: with MAPSnr0 = 3 the folders Map00000,
                ' Map00001, Map00002 and Map00003 are made under pathDTB.
                MkFolder(pathDTB & "\" & "Map" & I4.ToString("00000"), False)
            Next
            '
            'VariancModeEnumListTimedDesc
            '
            VarianceModeEnumListTimedReversed = New List(Of VarianceModeEnum)
            For Each VarMode As VarianceModeEnum In VarianceModeEnumList
                If VarMode > VarianceModeEnum.TimedBegin Then
                    VarianceModeEnumListTimedReversed.Add(VarMode)
                End If
            Next
            VarianceModeEnumListTimedReversed.Reverse()
        End Sub

        ''' <summary>
        ''' Elapsed of a System.Timers.Timer without a synchronizing object runs on a thread-pool
        ''' thread; False means the save is queued without waiting for the worker threads to finish.
        ''' </summary>
        Private Sub BAR5saver_tick() Handles BAR5saver.Elapsed
            BAR5bookedSaveDTB(False)
        End Sub

        ''' <summary>
        ''' Same as the cube saver: runs on a thread-pool thread and does not wait for the queued
        ''' entity file saves.
        ''' </summary>
        Private Sub ENT5saver_tick() Handles ENT5saver.Elapsed
            ENT5bookedSaveDTB(False)
        End Sub

        ''' <summary>
        ''' Walks the timed modes from the highest enum value down; each mode, when reached while
        ''' FirstValue is still False, fires only if its calendar unit changed since its last run.
        ''' Once one mode fires, FirstValue becomes True and every later mode in the list fires
        ''' without its own check, stamping its last run with Now and calling VarZerator on each
        ''' registered cube.
        ''' </summary>
        Private Sub TimerVariances_Elapsed() Handles TimerVariances.Elapsed

            Dim FirstValue As Boolean = False

            For Each VarMode As VarianceModeEnum In VarianceModeEnumListTimedReversed

                Select Case VarMode
                    Case VarianceModeEnum.Change_minute
                        If Not FirstValue Then
                            ' Only the Minute component is compared; the hour and day checks below
                            ' compare just their own component in the same way.
                            If Now.Minute = TimedVarianceLastRun(VarMode).Minute Then
                                Continue For
                            End If
                        End If
                        '
                        FirstValue = True
                        '
                        TimedVarianceLastRun(VarMode) = Now
                        '
                        If TimedVarianceDDvList(VarMode).Count > 0 Then
                            For Each DDv_VarMode As DDvType In TimedVarianceDDvList(VarMode)
                                DDv_VarMode.BAR5TEN.VarZerator(VarMode)
                            Next
                        End If
                    Case VarianceModeEnum.Change_hour
                        If Not FirstValue Then
                            If Now.Hour = TimedVarianceLastRun(VarMode).Hour Then
                                Continue For
                            End If
                        End If
                        '
                        FirstValue = True
                        '
                        TimedVarianceLastRun(VarMode) = Now
                        '
                        If TimedVarianceDDvList(VarMode).Count > 0 Then
                            For Each DDv_VarMode As DDvType In TimedVarianceDDvList(VarMode)
                                DDv_VarMode.BAR5TEN.VarZerator(VarMode)
                            Next
                        End If
                    Case VarianceModeEnum.Change_day
                        If Not FirstValue Then
                            If Now.Day = TimedVarianceLastRun(VarMode).Day Then
                                Continue For
                            End If
                        End If
                        '
                        FirstValue = True
                        '
                        TimedVarianceLastRun(VarMode) = Now
                        '
                        If TimedVarianceDDvList(VarMode).Count > 0 Then
                            For Each DDv_VarMode As DDvType In TimedVarianceDDvList(VarMode)
                                DDv_VarMode.BAR5TEN.VarZerator(VarMode)
                            Next
                        End If
                    Case VarianceModeEnum.Change_week
                        If Not FirstValue Then
                            ' Without an earlier mode firing, the week mode runs only on a Monday,
                            ' and at most once that day because the day of month must differ from
                            ' the last run.
                            If Now.DayOfWeek <> DayOfWeek.Monday Then
                                Continue For
                            End If
                            '
                            If Now.Day = TimedVarianceLastRun(VarMode).Day Then
                                Continue For
                            End If
                        End If
                        '
                        FirstValue = True
                        '
                        TimedVarianceLastRun(VarMode) = Now
                        '
                        If TimedVarianceDDvList(VarMode).Count > 0 Then
                            For Each DDv_VarMode As DDvType In TimedVarianceDDvList(VarMode)
                                DDv_VarMode.BAR5TEN.VarZerator(VarMode)
                            Next
                        End If
                    Case VarianceModeEnum.Change_tenday
                        If Not FirstValue Then
                            ' Without an earlier mode firing, the ten-day mode runs on days whose
                            ' Mod 10 is 1, that is 1, 11 and 21; day 31 also gives 1, so it is
                            ' excluded by the next check.
                            If Not Now.Day Mod 10 = 1 Then
                                Continue For
                            End If
                            If Now.Day = 31 Then
                                Continue For
                            End If
                            If Now.Day = TimedVarianceLastRun(VarMode).Day Then
                                Continue For
                            End If
                        End If
                        '
                        FirstValue = True
                        '
                        TimedVarianceLastRun(VarMode) = Now
                        '
                        If TimedVarianceDDvList(VarMode).Count > 0 Then
                            For Each DDv_VarMode As DDvType In TimedVarianceDDvList(VarMode)
                                DDv_VarMode.BAR5TEN.VarZerator(VarMode)
                            Next
                        End If
                    Case VarianceModeEnum.Change_month
                        If Not FirstValue Then
                            If Now.Month = TimedVarianceLastRun(VarMode).Month Then
                                Continue For
                            End If
                        End If
                        '
                        FirstValue = True
                        '
                        TimedVarianceLastRun(VarMode) = Now
                        '
                        If TimedVarianceDDvList(VarMode).Count > 0 Then
                            For Each DDv_VarMode As DDvType In TimedVarianceDDvList(VarMode)
                                DDv_VarMode.BAR5TEN.VarZerator(VarMode)
                            Next
                        End If
                    Case VarianceModeEnum.Change_quarter
                        If Not FirstValue Then
                            ' GetQuarter is the extension at the end of this module, so May and
                            ' June both give quarter 2 and compare as equal.
                            If Now.GetQuarter = TimedVarianceLastRun(VarMode).GetQuarter Then
                                Continue For
                            End If
                        End If
                        '
                        FirstValue = True
                        '
                        TimedVarianceLastRun(VarMode) = Now
                        '
                        If TimedVarianceDDvList(VarMode).Count > 0 Then
                            For Each DDv_VarMode As DDvType In TimedVarianceDDvList(VarMode)
                                DDv_VarMode.BAR5TEN.VarZerator(VarMode)
                            Next
                        End If
                    Case VarianceModeEnum.Change_year
                        If Now.Year = TimedVarianceLastRun(VarMode).Year Then
                            Continue For
                        End If
                        '
                        FirstValue = True
                        '
                        TimedVarianceLastRun(VarMode) = Now
                        '
                        If TimedVarianceDDvList(VarMode).Count > 0 Then
                            For Each DDv_VarMode As DDvType In TimedVarianceDDvList(VarMode)
                                DDv_VarMode.BAR5TEN.VarZerator(VarMode)
                            Next
                        End If
                End Select
            Next
            '
            If FirstValue Then
                ' The run times are saved only when some mode fired; one retry follows after 200
                ' ms, and if that fails too the new times stay only in memory until the next
                ' successful save.
                Try
                    SerializeToBinaryFile(TimedVarianceLastRun, pathDbNam & "bm1Variances.dat")
                Catch ex As Exception
                    Try
                        System.Threading.Thread.Sleep(200)
                        SerializeToBinaryFile(TimedVarianceLastRun, pathDbNam & "bm1Variances.dat")
                    Catch

                    End Try
                End Try
            End If
            '
        End Sub


        ''' <summary>
        ''' Runs the zeroing immediately without any calendar check: Uninitialized selects every
        ''' timed mode, any other value only that mode. Each selected mode gets Now as its last run,
        ''' its registered cubes are zeroed, and the run times are saved with one retry.
        ''' </summary>
        Public Sub TimerVariances_ZeratorForced(ThisVarMode As VarianceModeEnum)
            '
            For Each VarMode As VarianceModeEnum In VarianceModeEnumListTimedReversed

                ' Uninitialized works as a wildcard here; a non-timed mode matches nothing in the
                ' list, so then only the save at the end runs.
                If ThisVarMode <> VarianceModeEnum.Uninitialized Then
                    If VarMode <> ThisVarMode Then
                        Continue For
                    End If
                End If

                Select Case VarMode
                    Case VarianceModeEnum.Change_minute
                        '
                        TimedVarianceLastRun(VarMode) = Now
                        '
                        If TimedVarianceDDvList(VarMode).Count > 0 Then
                            For Each DDv_VarMode As DDvType In TimedVarianceDDvList(VarMode)
                                DDv_VarMode.BAR5TEN.VarZerator(VarMode)
                            Next
                        End If
                    Case VarianceModeEnum.Change_hour
                        '
                        TimedVarianceLastRun(VarMode) = Now
                        '
                        If TimedVarianceDDvList(VarMode).Count > 0 Then
                            For Each DDv_VarMode As DDvType In TimedVarianceDDvList(VarMode)
                                DDv_VarMode.BAR5TEN.VarZerator(VarMode)
                            Next
                        End If
                    Case VarianceModeEnum.Change_day
                        '
                        TimedVarianceLastRun(VarMode) = Now
                        '
                        If TimedVarianceDDvList(VarMode).Count > 0 Then
                            For Each DDv_VarMode As DDvType In TimedVarianceDDvList(VarMode)
                                DDv_VarMode.BAR5TEN.VarZerator(VarMode)
                            Next
                        End If
                    Case VarianceModeEnum.Change_week
                        '
                        TimedVarianceLastRun(VarMode) = Now
                        '
                        If TimedVarianceDDvList(VarMode).Count > 0 Then
                            For Each DDv_VarMode As DDvType In TimedVarianceDDvList(VarMode)
                                DDv_VarMode.BAR5TEN.VarZerator(VarMode)
                            Next
                        End If
                    Case VarianceModeEnum.Change_tenday
                        '
                        TimedVarianceLastRun(VarMode) = Now
                        '
                        If TimedVarianceDDvList(VarMode).Count > 0 Then
                            For Each DDv_VarMode As DDvType In TimedVarianceDDvList(VarMode)
                                DDv_VarMode.BAR5TEN.VarZerator(VarMode)
                            Next
                        End If
                    Case VarianceModeEnum.Change_month
                        '
                        TimedVarianceLastRun(VarMode) = Now
                        '
                        If TimedVarianceDDvList(VarMode).Count > 0 Then
                            For Each DDv_VarMode As DDvType In TimedVarianceDDvList(VarMode)
                                DDv_VarMode.BAR5TEN.VarZerator(VarMode)
                            Next
                        End If
                    Case VarianceModeEnum.Change_quarter
                        '
                        TimedVarianceLastRun(VarMode) = Now
                        '
                        If TimedVarianceDDvList(VarMode).Count > 0 Then
                            For Each DDv_VarMode As DDvType In TimedVarianceDDvList(VarMode)
                                DDv_VarMode.BAR5TEN.VarZerator(VarMode)
                            Next
                        End If
                    Case VarianceModeEnum.Change_year
                        '
                        TimedVarianceLastRun(VarMode) = Now
                        '
                        If TimedVarianceDDvList(VarMode).Count > 0 Then
                            For Each DDv_VarMode As DDvType In TimedVarianceDDvList(VarMode)
                                DDv_VarMode.BAR5TEN.VarZerator(VarMode)
                            Next
                        End If
                End Select
            Next
            '
            Try
                ' Saved even when no mode matched, with the same single retry after 200 ms and a
                ' silent second failure.
                SerializeToBinaryFile(TimedVarianceLastRun, pathDbNam & "bm1Variances.dat")
            Catch ex As Exception
                Try
                    System.Threading.Thread.Sleep(200)
                    SerializeToBinaryFile(TimedVarianceLastRun, pathDbNam & "bm1Variances.dat")
                Catch

                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Registers cubes for timed variance zeroing. With no argument it rebuilds the per-mode
        ''' cube sets, reloads or creates the last-run times and registers every cube; with a cube
        ''' it registers only that one. It then creates the timer if none exists, or otherwise
        ''' shortens the running timer's interval when the new cube needs a more frequent mode.
        ''' </summary>
        Public Sub TimerVariancesReset(Optional oDDv As DDvType = Nothing)
            '
            Dim wDDvList As New List(Of DDvType)
            '
            If IsNothing(oDDv) Then
                '
                '
                TimedVarianceDDvList = New Dictionary(Of VarianceModeEnum, HashSet(Of DDvType))
                '
                Dim VariancesFilePath As String = pathDbNam & "bm1Variances.dat"
                ' Last-run times come from the saved file so a restart does not zero cubes again
                ' for a unit that already ran; without a file the dictionary starts empty.
                If FileExists(VariancesFilePath) Then
                    TimedVarianceLastRun = DeserializeFromBinaryFile(VariancesFilePath)
                Else
                    TimedVarianceLastRun = New Dictionary(Of VarianceModeEnum, Date)
                End If
                '
                For Each VarMode As VarianceModeEnum In VarianceModeEnumList
                    ' Every mode in VarianceModeEnumList gets an empty cube set, including
                    ' non-timed ones, so lookups by any mode never miss; a mode missing from the
                    ' loaded file gets Now, so it first fires only when its unit next changes.
                    TimedVarianceDDvList.Add(VarMode, New HashSet(Of DDvType))
                    '
                    If Not TimedVarianceLastRun.ContainsKey(VarMode) Then
                        TimedVarianceLastRun.Add(VarMode, Now)
                    End If
                Next
                '
                wDDvList.AddRange(DDv.Skip(1))
                '
            Else

                ' Single-cube registration; when no timer exists yet, the branch below still
                ' computes the most frequent mode and creates the timer from this one cube.
                wDDvList.Add(oDDv)
                '
            End If
            '
            If IsNothing(TimerVariances) Then
                '
                TimedVarianceMostFrequent = VarianceModeEnum.Uninitialized
                '
                Dim iMostFrequent As Short = Short.MaxValue
                '
                For Each DDv_VarMode As DDvType In wDDvList
                    '
                    If DDv_VarMode.tenVarianceList.Count > 0 Then
                        ' Only modes above TimedBegin are timed; the smallest such enum value seen
                        ' across all cubes becomes TimedVarianceMostFrequent.
                        For Each VarMode As VarianceModeEnum In DDv_VarMode.tenVarianceList
                            '
                            If VarMode > VarianceModeEnum.TimedBegin Then
                                '
                                iMostFrequent = Math.Min(iMostFrequent, VarMode)
                                '
                                TimedVarianceDDvList(VarMode).Add(DDv_VarMode)
                                '
                            End If
                            '
                        Next
                    End If
                    '
                Next
                '
                If iMostFrequent < Short.MaxValue Then
                    '
                    TimedVarianceMostFrequent = iMostFrequent
                    '
                    Select Case TimedVarianceMostFrequent
                        Case VarianceModeEnum.Change_minute
                            ' Interval chosen from the most frequent mode: minute gives 30,000 ms,
                            ' hour gives 600,000 ms, any other mode 3,600,000 ms. For a cube
                            ' registered for hour and month the minimum is hour, so the timer
                            ' checks every ten minutes.
                            TimerVariances = New Timers.Timer(30 * 1000)
                        Case VarianceModeEnum.Change_hour
                            TimerVariances = New Timers.Timer(10 * 60 * 1000)
                        Case Else
                            TimerVariances = New Timers.Timer(60 * 60 * 1000)
                    End Select
                    ' AutoReset makes the timer repeat; it keeps running for the lifetime of the
                    ' database object.
                    TimerVariances.AutoReset = True
                    TimerVariances.Start()
                    '
                    GC.KeepAlive(TimerVariances)
                    '
                End If
                '
            ElseIf Not IsNothing(oDDv) Then

                ' Timer already exists: the cube is added through its own oDtb reference, and the
                ' interval only ever shrinks, so registering a cube with a less frequent mode
                ' leaves the current interval as it is.
                For Each VarMode As VarianceModeEnum In oDDv.tenVarianceList

                    If VarMode > VarianceModeEnum.TimedBegin Then
                        '
                        oDDv.oDtb.TimedVarianceDDvList(VarMode).Add(oDDv)
                        ' For example, with hour as the current most frequent mode, a cube
                        ' registering minute sets the interval to 30,000 ms.
                        If VarMode < oDDv.oDtb.TimedVarianceMostFrequent Then
                            '
                            oDDv.oDtb.TimedVarianceMostFrequent = VarMode
                            '
                            Select Case VarMode
                                Case VarianceModeEnum.Change_minute
                                    oDDv.oDtb.TimerVariances.Interval = 30 * 1000
                                Case VarianceModeEnum.Change_hour
                                    oDDv.oDtb.TimerVariances.Interval = 10 * 60 * 1000
                                Case Else
                                    oDDv.oDtb.TimerVariances.Interval = 60 * 60 * 1000
                            End Select
                            '
                        End If
                    End If
                    '
                Next
                '
            End If
            '
            '
        End Sub

        ''' <summary>
        ''' Orders the DDe array by idx ascending; Array.Sort is not stable, so entries with equal
        ''' idx may end in any order.
        ''' </summary>
        Public Sub DDeSortByIdx()
            Array.Sort(DDe,
               Function(e1 As DDeType, e2 As DDeType)
                   Return e1.idx.CompareTo(e2.idx)
               End Function)
            '
        End Sub


        ''' <summary>
        ''' Orders cubes by idx and then version through the key idx * 10000 + ver, then renumbers
        ''' iDDv so each cube's iDDv equals its list position again.
        ''' </summary>
        Public Sub DDvSortByTbl()
            '
            DDv.Sort(
               Function(e1, e2)
                   ' For example idx 12 ver 3 gives 120003, which sorts before idx 12 ver 10
                   ' (120010) and idx 13 ver 1 (130001); the ordering holds while ver stays below
                   ' 10000.
                   Return (e1.idx * 10000 + e1.ver).CompareTo(e2.idx * 10000 + e2.ver)
               End Function)
            '
            For I4 As Short = 1 To DDvNr
                ' Renumbering has to follow every sort, since other code reaches a cube by its
                ' iDDv position.
                DDv(I4).iDDv = I4
            Next
            '
        End Sub

        ''' <summary>
        ''' Drains the cube save queue. Shared storage just discards the queue; otherwise the queue
        ''' is swapped out under its lock, dirty DDj objects are saved inline under the Threaded
        ''' policy, and each booked cube gets a thread-pool save. With WaitForJoin the call returns
        ''' only after every queued save has signalled. Under the Immediate policy this method only
        ''' empties the queue.
        ''' </summary>
        Public Sub BAR5bookedSaveDTB(WaitForJoin As Boolean)

            If BAR5bookedDTB.Count = 0 Then Return

            ' On shared storage the entries are dropped without saving anything.
            If KLSsharedStorage Then
                BAR5bookedDTB.Clear()
                Return
            End If

            ' Copying and clearing under the lock lets other threads keep booking cubes while the
            ' saves below run on the snapshot.
            Dim NewL5BAR5bookedDTB As New List(Of BoardUtilities.TypedPairFast(Of Integer, Short))
            '--------------------------------------------------------------------------------------------
            SyncLock SLK_BAR5BookedSaving
                '
                NewL5BAR5bookedDTB.AddRange(BAR5bookedDTB)
                BAR5bookedDTB.Clear()
                '
            End SyncLock
            '--------------------------------------------------------------------------------------------

            If ServerSettings.Default.SavingPolicy <> SavingPolicyEnum.Immediate Then
                '
                Dim THJOINS1 As New List(Of System.Threading.AutoResetEvent)
                '
                If ServerSettings.Default.SavingPolicy = SavingPolicyEnum.Threaded Then
                    ' Each DDj is saved synchronously under its own SLK_CNJ; an exception during
                    ' the save sets Dirty back to True so a later run tries again.
                    For Each oDDj As DDjType In DDj
                        If Not IsNothing(oDDj) Then
                            SyncLock oDDj.SLK_CNJ
                                If oDDj.Dirty Then
                                    Try
                                        ' A throwaway oStmType pointing at this database is all
                                        ' the save thread class needs here.
                                        Dim oStm As New oStmType
                                        oStm.oDtb = Me
                                        Dim oThread As New THREADS.CNJthreadClass(oStm, oDDj, True)
                                        oThread.BEngCNJsave()
                                    Catch ex As Exception
                                        oDDj.Dirty = True
                                    End Try
                                End If
                            End SyncLock
                        End If
                    Next
                End If
                '
                Dim THJOINS4 As New List(Of System.Threading.AutoResetEvent)
                ' Linear search of DDv for the matching (idx, version) pair, so the cost grows
                ' with booked entries times cube count.
                For Each TPv As BoardUtilities.TypedPairFast(Of Integer, Short) In NewL5BAR5bookedDTB
                    '
                    Dim bFound As Boolean = False
                    Dim oDDv As DDvType
                    '
                    For I4 As Short = 1 To DDvNr
                        If DDv(I4).tpID.First = TPv.First AndAlso DDv(I4).tpID.Second = TPv.Second Then
                            oDDv = DDv(I4)
                            bFound = True
                            Exit For
                        End If
                    Next
                    '
                    If Not bFound Then
                        Try
                            '
                            FileKill(pathDbNam & "V" & Format(TPv.First, "000") & Format(TPv.Second, "0000") & ".bm?")
                            Continue For
                            '
                        Catch ex As Exception
                            Continue For
                        End Try
                    End If
                    '
                    oDDv.BookingNR = (oDDv.BookingNR + 1) Mod 1000000
                    '
                    Dim oSaverThread As New THREADS.BAR5threadClass(Me, oDDv, WaitForJoin)
                    Dim oSaverReset As New System.Threading.AutoResetEvent(False)
                    THJOINS4.Add(oSaverReset)
                    System.Threading.ThreadPool.QueueUserWorkItem(AddressOf oSaverThread.BAR5save, oSaverReset)
                    '
                    If Not ServerSettings.Default.MultiCore Then
                        oSaverReset.WaitOne()
                        oSaverReset.Dispose()
                        THJOINS4.Remove(oSaverReset)
                        oSaverReset = Nothing
                    End If
                    '
                Next
                '
                'for v5 cubes
                '
                For Each TPv As BoardUtilities.TypedPairFast(Of Integer, Short) In NewL5BAR5bookedDTB
                    ' Pending-change marks are removed for every booked cube right after queueing,
                    ' not after the saves complete.
                    PendingChangesRemove(TPv.First)
                Next
                '
                If WaitForJoin Then
                    WAIT_JOIN_HERE(THJOINS1)
                    WAIT_JOIN_HERE(THJOINS4)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Drains the entity save queue under SLK_ENT5BookedSaving for the whole run. Each snapshot
        ''' entry is removed from the queue individually; missing entities have their vector files
        ''' deleted, the rest get a thread-pool FileEntSave, and the pending-change marks are
        ''' cleared with negated ids.
        ''' </summary>
        Public Sub ENT5bookedSaveDTB(WaitForJoin As Boolean)
            '
            If ENT5bookedDTB.Count = 0 Then Return
            '
            If KLSsharedStorage Then
                ' On shared storage the entity queue is discarded without saving.
                ENT5bookedDTB.Clear()
                Return
            End If
            '
            SyncLock SLK_ENT5BookedSaving
                '
                Dim THJOINS8 As New List(Of System.Threading.AutoResetEvent)
                '
                Dim latestL5ENT5bookedDTB As New List(Of Integer)(ENT5bookedDTB)
                '
                For Each oENTx As Integer In latestL5ENT5bookedDTB
                    '
                    ENT5bookedDTB.Remove(oENTx)
                    '
                    Dim bFound As Boolean = False
                    Dim oEnt As clsENT
                    '
                    For RcdDDe As Short = 1 To DDeNr
                        ' DDe and ENT are parallel, so the position found by idx in DDe selects
                        ' the entity object in ENT.
                        If DDe(RcdDDe).idx = oENTx Then
                            oEnt = ENT(RcdDDe)
                            bFound = True
                            Exit For
                        End If
                    Next
                    '
                    If Not bFound Then
                        Try
                            ' An entity that no longer exists has its vector files deleted: idx 42
                            ' gives Vectors\E_000042.* under pathDbNam, and any failure is
                            ' ignored.
                            FileKill(pathDbNam & "Vectors\E_" & Format(oENTx, "000000") & ".*")
                            Continue For
                        Catch ex As Exception
                            Continue For
                        End Try
                    End If
                    '
                    oEnt.BookingNR = (oEnt.BookingNR + 1) Mod 1000000
                    '
                    With ENT(oEnt.iDDe)
                        ' HereBookingNr receives the booking number just incremented, before the
                        ' save is queued; Remove above drops only the first occurrence of an id,
                        ' so a duplicate booking of the same entity stays in the queue for the
                        ' next run.
                        .HereBookingNr = ENT(oEnt.iDDe).BookingNR
                        Dim oFileSaveReset As New System.Threading.AutoResetEvent(False)
                        THJOINS8.Add(oFileSaveReset)
                        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf .FileEntSave,
                                                                      oFileSaveReset)
                        '
                        If Not ServerSettings.Default.MultiCore Then
                            ' Without MultiCore each entity save is waited for and its event
                            ' disposed before the next one is queued.
                            oFileSaveReset.WaitOne()
                            oFileSaveReset.Dispose()
                            THJOINS8.Remove(oFileSaveReset)
                            oFileSaveReset = Nothing
                        End If
                        '
                    End With
                Next
                '
                'for v5 cubes
                '
                For Each oENTx As Integer In latestL5ENT5bookedDTB
                    ' Entities are tracked as negative keys in the pending-change list, so the id
                    ' is negated here.
                    PendingChangesRemove(-oENTx)
                Next
                '
                If WaitForJoin Then
                    WAIT_JOIN_HERE(THJOINS8)
                End If
                '
            End SyncLock
        End Sub

        ''' <summary>
        ''' Frees temporary memory recorded in TMPloaded, a list of pairs. A positive First is an
        ''' entity idx whose Second picks a cache: -2 clears DicDX, -1 clears DicCX, any other value
        ''' is a key removed from EntsMoreSidxList. A negative First marks a cube whose DDv position
        ''' is the negated Second. Every item's exception is swallowed so one failure does not stop
        ''' the rest.
        ''' </summary>
        Public Sub RAMrelease(oStm As oStmType, TMPloaded As System.Collections.Generic.List(Of BoardUtilities.TypedPairFast(Of Integer, Short)), AvoidReloading As Boolean)
            '
            If TMPloaded.Count > 0 Then
                ' Entity caches are released only when the server does not keep everything in
                ' memory.
                If Not ServerSettings.Default.InMemory Then
                    For Each oTmp As BoardUtilities.TypedPairFast(Of Integer, Short) In TMPloaded
                        Try
                            If oTmp.First > 0 Then
                                Dim E2a As Short = EntTbl(oTmp.First)
                                SyncLock ENT(E2a).SLK_TMP
                                    Try
                                        ' Each entity is cleared under its own SLK_TMP lock,
                                        ' reached through EntTbl from the entity idx.
                                        Select Case oTmp.Second
                                            Case -2
                                                ENT(E2a).ClearDicDX()
                                            Case -1
                                                ENT(E2a).ClearDicCX()
                                            Case Else
                                                If ENT(E2a).EntsMoreSidxList.ContainsKey(oTmp.Second) Then
                                                    ENT(E2a).EntsMoreSidxList.Remove(oTmp.Second)
                                                End If
                                        End Select
                                    Catch ex As Exception
                                    End Try
                                End SyncLock
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If
                '
                If DB10params.CubesOnDemand.Unloading AndAlso DB10params.CubesOnDemand.MemoryCollectorEnabled Then
                    RAMreleaseHDDvs(oStm)
                ElseIf Not ServerSettings.Default.InMemory OrElse DB10params.CubesOnDemand.Unloading Then
                    '
                    For Each oTmp As BoardUtilities.TypedPairFast(Of Integer, Short) In TMPloaded
                        Try
                            If oTmp.First < 0 Then
                                ' Tensor cubes (tenMode above 0) are skipped here.
                                If DDv(-oTmp.Second).tenMode > 0 Then
                                    Continue For
                                End If
                                ' The pair (-15, -4) points at DDv(4); it is reloaded only when
                                ' that cube's idx is 15 and it is not marked InRAM, and the empty
                                ' branches leave a mismatched or in-memory cube alone.
                                If DDv(-oTmp.Second).idx <> Math.Abs(oTmp.First) Then
                                ElseIf DDv(-oTmp.Second).InRAM Then
                                Else
                                    DDv(-oTmp.Second).BAR5Reload(oStm, AvoidReloading)
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If
                '
            End If
            Return
            '
        End Sub


        ''' <summary>
        ''' Releases every cube loaded on demand once free physical memory falls to the configured
        ''' boundary or below, by reloading each listed cube with the avoid flag and then clearing
        ''' the list.
        ''' </summary>
        Public Sub RAMreleaseHDDvs(oStm As oStmType)

            If DB10params.CubesOnDemand.Unloading AndAlso DB10params.CubesOnDemand.MemoryCollectorEnabled Then
                ' Available bytes divided by 1073741824 (2^30) gives gibibytes; for example 1.5
                ' free against a boundary of 2 triggers the release.
                If (New Microsoft.VisualBasic.Devices.ComputerInfo().AvailablePhysicalMemory / 1073741824) <= DB10params.CubesOnDemand.MemoryLowBoundary_GB Then
                    ' The lock taken is oStm.oDtb's, which matches this instance only when the
                    ' session points at this database.
                    SyncLock oStm.oDtb.SLK_HDDv_ON_DEMAND
                        For Each iHDDv As Integer In HDDvLoadedOnDemand
                            For Each oDDv As DDvType In HDDv(iHDDv)
                                oDDv.BAR5Reload(oStm, True)
                            Next
                        Next
                        HDDvLoadedOnDemand.Clear()
                    End SyncLock
                End If
            End If


        End Sub
        ''' <summary>
        ''' Rebuilds the set of read protocols that never append: a protocol is added unless one of
        ''' its fields has tipo "Code" and mode "Append". An exception stops the loop and leaves the
        ''' set holding only the protocols handled so far.
        ''' </summary>
        Public Sub DataReadProtocolsWithoutAppendSet(ReadXML As DReadProtocols)
            '
            'We identify the $Read STVal prots that don't request data appending
            '
            DataReadProtocolsWithoutAppend.Clear()

            Try
                Dim ExistAppend As Boolean = False
                For Each rec As DReadProtocol In ReadXML.Records
                    ExistAppend = False
                    For Each oField As DReadField In rec.Field
                        If oField.tipo = "Code" AndAlso
                           oField.mode = "Append" Then
                            ExistAppend = True
                            Exit For
                        End If

                    Next
                    If Not ExistAppend Then
                        DataReadProtocolsWithoutAppend.Add(rec.prot)
                    End If
                Next
            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' Rebuilds the translation tables: for each entity it looks for cubes whose extended name,
        ''' in upper case, starts with the entity's name followed by " LOCALIZE". InStr returning 1
        ''' means a prefix match, so entity "Product" matches cube "PRODUCT LOCALIZE IT". Each
        ''' matching cube reloads the entity's Lang array, and the database flag turns on when any
        ''' entity succeeds.
        ''' </summary>
        Public Sub LangDic(oStm As oStmType)
            LangOn = False
            LangIDdic = New Dictionary(Of String, Integer)(System.StringComparer.InvariantCultureIgnoreCase)
            For r As Short = 1 To oStm.oDtb.DDeNr
                DDe(r).LangOn = False
                For C As Short = 1 To oStm.oDtb.DDvNr
                    If InStr(oStm.oDtb.DDv(C).est.ToUpper, oStm.oDtb.DDe(r).est.ToUpper & " LOCALIZE") = 1 Then
                        LangDicSet(oStm, oStm.oDtb.DDe(r), C)
                        If oStm.oDtb.DDe(r).LangOn Then oStm.oDtb.LangOn = True
                    End If
                Next
            Next
        End Sub
        '
        Private Sub LangDicSet(oStm As oStmType, ByRef HereDDe As DDeType, wDDv As Short)
            '
            Dim nrd As Short
            Dim wEnts() As Short
            Dim weidx() As Integer
            ' Loads one translation cube into HereDDe.Lang, a two-dimensional array over the
            ' cube's first two dimensions. The cube is assumed to have at least two dimensions;
            ' LangOn is set only after the whole load succeeds.
            Dim HereDDv As DDvType = oStm.oDtb.DDv(wDDv)
            '
            Try
                '
                With HereDDv
                    '
                    nrd = .Dims.nrd
                    '
                    ReDim wEnts(nrd)
                    ReDim weidx(nrd)
                    Dim bis1rowByCol As Boolean
                    '
                    For I4 As Short = 1 To nrd
                        wEnts(I4) = .Dims.DDe(I4)
                    Next
                    '
                    bis1rowByCol = wEnts(1) = HereDDe.iDDe
                    '
                    If bis1rowByCol Then
                        ' Orientation depends on which dimension is the entity: when it is the
                        ' cube's first dimension the array is (second entity xMax, this entity
                        ' xMax), otherwise (first xMax, second xMax), so Lang is always indexed
                        ' with this entity second.
                        ReDim HereDDe.Lang(oStm.oDtb.DDe(wEnts(2)).xMax, oStm.oDtb.DDe(wEnts(1)).xMax)
                    Else
                        ReDim HereDDe.Lang(oStm.oDtb.DDe(wEnts(1)).xMax, oStm.oDtb.DDe(wEnts(2)).xMax)
                    End If
                    '
                    Dim ROWpos0, indx As Integer
                    '
                    'loading virtual layout
                    '
                    indx = 0
                    ' A virtual layout is built for the cube and its row map jarr064 filled, which
                    ' gives the entity index of each row slot.
                    oStm.oLay = GetMyLayout(oStm, 2400)
                    aAsciiJarrSetNor064(oStm, HereDDv, oStm.oLay.LayProps, False)

                    ' Number of page modules minus one, with CInt rounding to nearest: nrcnj 1024
                    ' and h_FLD_NR 256 give 3, that is modules 0 to 3, while nrcnj 1000 gives
                    ' 3.906 - 1 = 2.906, which rounds to 3.
                    oStm.oLay.LayProps.JarrModNr = CInt(oStm.oLay.LayProps.nrcnj / oStm.oDtb.h_FLD_NR - 1)
                    ReDim oStm.oLay.LayProps.JarrMod(oStm.oLay.LayProps.JarrModNr)
                    'segna quali moduli sono occupati
                    For indx2 As Integer = 0 To oStm.oLay.LayProps.JarrModNr
                        ' A module is marked -2, or 1 as soon as one slot in its h_FLD_NR range
                        ' holds an index above -1; jarr064 is jagged, so slot d3 lives at chunk d3
                        ' \ K_JARR, offset d3 Mod K_JARR.
                        oStm.oLay.LayProps.JarrMod(indx2) = -2
                        For d3 As Integer = indx2 * oStm.oDtb.h_FLD_NR To (indx2 + 1) * oStm.oDtb.h_FLD_NR - 1
                            If oStm.oLay.LayProps.jarr064(d3 \ K_JARR)(d3 Mod K_JARR) > (-1) Then
                                oStm.oLay.LayProps.JarrMod(indx2) = 1
                                Exit For
                            End If
                        Next d3
                    Next indx2
                    '
                    '
                    Dim tbl As String = .tbl
                    '
                    Dim FileNamE As String = oStm.oDtb.pathDbNam & tbl & ".bm5"
                    '
                    If Not FileExists(FileNamE) Then
                        ' Exit Sub inside Try still runs the Finally block, so ENTindex is called
                        ' for every dimension even on these early exits, and LangOn stays as
                        ' LangDic reset it.
                        Exit Sub
                    End If
                    ' Files under 100 bytes are treated as holding no data.
                    If FileLenght(FileNamE) < 100 Then
                        Exit Sub
                    End If
                    '
                    .BAR5Load(oStm, True)
                    ' An empty cube also leaves the entity without translations.
                    If .GetNrRec(0) = 0 Then
                        Exit Sub
                    End If
                    '
                    For I4 As Integer = 0 To .BAR5064.Count - 1
                        '
                        Dim MyParam As BoardUtilities.TypedPairFast(Of Integer, Double) = .BAR5064.tpKeys(I4)
                        '
                        Dim oBAR5typeT1 As BAR5typeT1 = .BAR5lstT1get(.BAR5064(MyParam), Nothing)
                        ' Bit i of the page marks that field i has a stored value; PosPack counts
                        ' set bits to index the packed vals array, so bits 1,0,1 map fields 0 and
                        ' 2 to vals(0) and vals(1).
                        Dim BArr As New System.Collections.BitArray(oBAR5typeT1.bits)
                        Dim PosPack As Short = -1
                        Dim oBAR5val
                        '
                        If oStm.oLay.LayProps.JarrMod(MyParam.First) <> 1 Then
                        Else
                            '
                            ROWpos0 = MyParam.First * oStm.oDtb.h_FLD_NR + indx
                            '
                            If LangDicSetEidx(oStm, wDDv, MyParam.Second, wEnts, weidx) Then
                                'Entity Row here Is found
                                For indx2 As Short = 0 To oStm.oDtb.h_FLD_NR - 1
                                    If Not BArr(indx2) Then
                                    Else
                                        PosPack += 1
                                        ' The row map at slot indx2 + ROWpos0 + 1 gives the first
                                        ' dimension's entity index; a negative value means the row
                                        ' lies past the last row and is skipped.
                                        If oStm.oLay.LayProps.jarr064((indx2 + ROWpos0 + 1) \ K_JARR)((indx2 + ROWpos0 + 1) Mod K_JARR) >= 0 Then
                                            oBAR5val = oBAR5typeT1.vals(PosPack)
                                            If Not String.IsNullOrEmpty(oBAR5val) Then
                                                ' Line breaks inside a translation become single
                                                ' spaces.
                                                oBAR5val = Replace(oBAR5val, vbCrLf, Space(1))
                                                weidx(1) = CInt(oStm.oLay.LayProps.jarr064((indx2 + ROWpos0 + 1) \ K_JARR)((indx2 + ROWpos0 + 1) Mod K_JARR))
                                                If bis1rowByCol Then
                                                    ' weidx(2) comes from LangDicSetEidx and weidx(1)
                                                    ' from the row map, placed according to the
                                                    ' orientation chosen above.
                                                    HereDDe.Lang(weidx(2), weidx(1)) = oBAR5val.ToString
                                                Else
                                                    HereDDe.Lang(weidx(1), weidx(2)) = oBAR5val.ToString
                                                End If
                                            Else
                                            End If
                                        Else
                                            'End of Row Number passed 
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                    '
                    HereDDe.LangOn = True
                    '
                End With
                '
            Catch ex As Exception
                ' Any failure leaves the entity without translations; the Finally block still
                ' runs.
                HereDDe.LangOn = False
                Exit Sub
            Finally
                '
                For I4 As Short = 1 To nrd
                    ' Runs on every exit path, so each dimension entity's index is rebuilt after
                    ' the cube load.
                    ENTindex(oStm, wEnts(I4))
                Next
                '
            End Try

        End Sub

        ''' <summary>
        ''' Splits the page key hpag into one entity index per dimension, from the last dimension
        ''' down to the second, skipping dimensions flagged isj; the first dimension comes from the
        ''' row map instead. It returns False when an index is out of the entity's range or has no
        ''' matching member, and records each member code's index in LangIDdic.
        ''' </summary>
        Private Function LangDicSetEidx(oStm As oStmType, ByRef wDDv As Short, ByRef hpag As Double,
                                 ByRef wEnts() As Short, ByRef weidx() As Integer) As Boolean
            '
            Dim bret As Boolean = False
            Dim i0 As Short
            '
            Dim eidx As Double
            Dim moltEnt As Double
            Dim tmpHpag As Double = hpag
            '
            For i0 = oStm.oDtb.DDv(wDDv).Dims.nrd To 2 Step -1
                '
                If Not oStm.oDtb.DDv(wDDv).Dims.isj(i0) Then
                    '
                    Dim kke As Short = wEnts(i0)
                    '
                    If moltEnt = 0 Then
                        ' The first decoded dimension divides the whole key by its multiplier:
                        ' hpag 25 with dmk 10 gives Int(2.5) + 1 = 3, and 10 becomes the running
                        ' multiplier.
                        eidx = Int(tmpHpag / oStm.oDtb.DDv(wDDv).Dims.dmk(i0)) + 1
                        moltEnt = oStm.oDtb.DDv(wDDv).Dims.dmk(i0)
                    Else
                        ' Later dimensions take the remainder under the previous multiplier: 25 -
                        ' 2 * 10 = 5, and with dmk 1 that gives Int(5) + 1 = 6, so the example
                        ' yields indices 3 and 6.
                        eidx = Int(tmpHpag / moltEnt)
                        eidx = tmpHpag - (eidx * moltEnt)
                        moltEnt = oStm.oDtb.DDv(wDDv).Dims.dmk(i0)
                        eidx = Int(eidx / moltEnt) + 1
                    End If
                    eidx = Math.Truncate(eidx)
                    '
                    If eidx < oStm.oDtb.DDe(kke).xMin Or
                       eidx > oStm.oDtb.DDe(kke).xMax Then
                        ' An index outside xMin to xMax means the key does not map to a valid
                        ' member, and the row is skipped by the caller.
                        Return bret
                    End If
                    '
                    oStm.oDtb.ENT(kke).BIdxSeek(oStm, CInt(eidx))
                    If oStm.SessionDTB.oEnt(kke).NoMatch Then
                        Return bret
                    End If
                    '
                    weidx(i0) = eidx
                    '
                    Dim liDsx As String = oStm.oDtb.ENT(kke).B_CodeGet(oStm)
                    ' The first index seen for a code wins; later rows with the same code do not
                    ' overwrite it.
                    If Not oStm.oDtb.LangIDdic.ContainsKey(liDsx) Then
                        oStm.oDtb.LangIDdic.Add(liDsx, weidx(i0))
                    End If

                    '
                End If
            Next
            '
            bret = True
            '
            Return bret
            '
        End Function


        ''' <summary>
        ''' Reloads the saved expression definitions and then rebuilds ExistingCubeNames from the
        ''' cube names plus the expression names. A transporter image keeps the file in the database
        ''' folder; otherwise it is read from the Tools subfolder, and only when that folder exists.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining Or Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
        Public Sub ExpressionsAndCubeNamesListLoad()
            '
            Dim IsTransporter As Boolean = BEng_Security.IsTransporterDbImage(DbNam)
            '
            Try
                '
                ExpressionsList.Clear()
                '
                Dim FilePath As String = "\Tools\Expressions.dat"
                ' The FilePath assignments here pick between the two locations; the initial value
                ' is always overwritten.
                If IsTransporter Then
                    FilePath = "\Expressions.dat"
                Else
                    FilePath = "\Tools\Expressions.dat"
                End If
                '
                If IsTransporter OrElse
                   System.IO.Directory.Exists(pathDTB & "\Tools") Then
                    If FileExists(pathDTB & FilePath) Then
                        Try
                            ' A file that fails to deserialize is renamed with the .IsCorrupted
                            ' suffix so it is not retried, and ExpressionsList stays empty from
                            ' the Clear above.
                            ExpressionsList = DeserializeFromBinaryFile(pathDTB & FilePath)
                        Catch ex As Exception
                            Try
                                Rename(pathDTB & FilePath, pathDTB & FilePath & ".IsCorrupted")
                            Catch ex2 As Exception
                            End Try
                        End Try
                    End If
                End If
            Catch ex As Exception
            End Try
            '
            Try
                '
                ExistingCubeNames.Clear()
                ' Cube names are added before expression names, and a name already present is
                ' never added twice.
                For I4 As Short = 1 To DDvNr
                    If ExistingCubeNames.Contains(DDv(I4).nam) Then Continue For
                    ExistingCubeNames.Add(DDv(I4).nam)
                Next
                '
                For Each wName As String In ExpressionsList.Keys
                    '
                    If ExistingCubeNames.Contains(wName) Then Continue For
                    ExistingCubeNames.Add(wName)
                    '
                Next
                '
            Catch ex As Exception
                '
            End Try
        End Sub

        ''' <summary>
        ''' Clears and reloads the per-entity row formats from EntitiesFormat.dat, in the database
        ''' folder for a transporter image or under Tools otherwise, and groups the format names by
        ''' entity idx into wDD. Keys (5,"A"), (5,"B") and (7,"A") become 5: A, B and 7: A.
        ''' Deserialization errors are not caught here.
        ''' </summary>
        Public Sub EntitiesFormatListLoad(ByRef wDD As BoardSharedStructures.DataDictionary)
            '
            Dim IsTransporter As Boolean = BEng_Security.IsTransporterDbImage(DbNam)
            '
            EntitiesRowsFormat.Clear()
            wDD.EntityRowFormats.Clear()
            '
            If IsTransporter OrElse
                  System.IO.Directory.Exists(pathDTB & "\Tools") Then
                '
                Dim FilePath As String
                If IsTransporter Then
                    FilePath = pathDTB & "\EntitiesFormat.dat"
                Else
                    FilePath = pathDTB & "\Tools\EntitiesFormat.dat"
                End If
                '

                If FileExists(FilePath) Then
                    EntitiesRowsFormat = DeserializeFromBinaryFile(FilePath)
                    '
                    For Each tp As BoardUtilities.TypedPair(Of Integer, String) In EntitiesRowsFormat.Keys
                        '
                        Dim rowFrmts As List(Of String)
                        '
                        If Not wDD.EntityRowFormats.ContainsKey(tp.First) Then
                            rowFrmts = New List(Of String)
                            rowFrmts.Add(tp.Second)
                            wDD.EntityRowFormats.Add(tp.First, rowFrmts)
                        Else
                            rowFrmts = wDD.EntityRowFormats(tp.First)
                            If Not rowFrmts.Contains(tp.Second) Then
                                rowFrmts.Add(tp.Second)
                            End If
                        End If
                        '
                    Next
                    '
                End If
                '
            End If
            '
        End Sub
        '
        Private Function BeDDStoryDeserialize() As Boolean
            '
            Dim retValue As Boolean
            '
            Dim FileName As String = pathDbNam & "bm1Story.xml"
            '
            If FileExists(FileName) Then
                '
                Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(VISIBLE_CLASSES.DbStory))
                ' Loads bm1Story.xml when present and returns True only then, so
                ' BeDDheaderDeserialize copies the story's current state only when the file was
                ' read.
                Dim myFileStream As New System.IO.FileStream(FileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                BeXmlHDRstory = CType(serializer.Deserialize(myFileStream), VISIBLE_CLASSES.DbStory)
                myFileStream.Close()
                '
                retValue = True
                '
            End If
            '
            Return retValue
            '
        End Function
        '
        Public Sub BeDDheaderSerialize()
            ' Nothing is written on shared storage; otherwise the old header file is deleted
            ' before writing and DTBculture is refreshed from the header's locale.
            If KLSsharedStorage Then
                Exit Sub
            End If
            '
            FileKill(pathDbNam & "bm1Hdr.dat")
            '
            SerializeToBinaryFile(BeXmlHDR, pathDbNam & "bm1Hdr.dat")
            '
            Me.DTBculture = New System.Globalization.CultureInfo(Me.BeXmlHDR.DtbLocale)
            '
        End Sub

        ''' <summary>
        ''' Migrates and loads the header: a legacy bm1Hdr.xml is read, its SCTdate blanked, written
        ''' out as bm1Hdr.dat and deleted, so migration happens once. The .dat file then sets the
        ''' header, culture and tag fields, a zero MAPSnr is replaced with the configured default
        ''' and saved, and the story file, when present, overrides State and StateDesc.
        ''' </summary>
        Public Sub BeDDheaderDeserialize()
            '
            Dim FileNameXml As String = pathDbNam & "bm1Hdr.xml"
            Dim FileNameDat As String = pathDbNam & "bm1Hdr.dat"
            '
            If FileExists(FileNameXml) Then
                '
                Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(bm1Header))
                Dim myFileStream As New System.IO.FileStream(pathDbNam & "bm1Hdr.xml", System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim TMPbeXmlHDR As bm1Header
                Try
                    TMPbeXmlHDR = CType(serializer.Deserialize(myFileStream), bm1Header)
                    ' The stream is closed in Finally, so a failed XML read still releases the
                    ' file before the exception propagates.
                    TMPbeXmlHDR.SCTdate = String.Empty
                Finally
                    myFileStream.Close()
                End Try
                '
                SerializeToBinaryFile(TMPbeXmlHDR, FileNameDat)
                FileKill(FileNameXml)
                '
            End If
            '
            If FileExists(FileNameDat) Then
                BeXmlHDR = DeserializeFromBinaryFile(FileNameDat)
                Me.DTBculture = New System.Globalization.CultureInfo(Me.BeXmlHDR.DtbLocale)
                '
                If String.IsNullOrEmpty(BeXmlHDR.BUniqueAnteTag) Then
                    BUniqueAnteTag = String.Empty
                    BUniqueAnteTagLen = 0
                Else
                    BUniqueAnteTag = BeXmlHDR.BUniqueAnteTag
                    ' The stored length is one more than the tag's length, for example 5 for a
                    ' four-character tag.
                    BUniqueAnteTagLen = Len(BUniqueAnteTag) + 1
                End If
                '
                'MAPS correction
                '
                If BeXmlHDR.MAPSnr = 0 Then
                    ' A header saved with MAPSnr 0 gets the configured map count and is written
                    ' back immediately.
                    BeXmlHDR.MAPSnr = DB10params.MAPS.MAPS_NR
                    SerializeToBinaryFile(BeXmlHDR, FileNameDat)
                End If
                '
            End If
            '
            If BeDDStoryDeserialize() Then
                ' The story file takes precedence for the current state, so these values overwrite
                ' whatever the header file held.
                BeXmlHDR.State = BeXmlHDRstory.CurrentStatus.State
                BeXmlHDR.StateDesc = BeXmlHDRstory.CurrentStatus.StateDesc
            End If
            '
        End Sub
        '
        Public Sub BeXmlDDeSerialize()
            '
            If KLSsharedStorage Then
                ' Skipped on shared storage; otherwise the file is written while holding the
                ' list's own SLK_DDE_XML lock.
                Exit Sub
            End If
            '
            SyncLock BeXmlDDe.SLK_DDE_XML
                '
                SerializeToBinaryFile(BeXmlDDe, pathDbNam & "bm1DDe.dat")
                '
            End SyncLock
        End Sub
        '
        Public Sub BeXmlDDeDeserialize()
            '
            Dim fileNameXml As String = pathDbNam & "bm1DDe.xml"
            Dim fileNameDat As String = pathDbNam & "bm1DDe.dat"
            '
            If FileExists(fileNameXml) Then
                ' Legacy XML is decoded once: each record's est passes through XMLdecode before
                ' the binary copy is written and the XML file deleted. Afterwards SLK_DDE_XML is
                ' always assigned a fresh object, so the serializer always finds a lock to take,
                ' even when nothing was loaded.
                Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(DDeXmlList))
                Dim myFileStream As New System.IO.FileStream(fileNameXml, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                'reset of XML structures
                Dim newXMLlist As DDeXmlList = CType(serializer.Deserialize(myFileStream), DDeXmlList)
                myFileStream.Close()
                '
                For Each X As RecordDDe In newXMLlist.Records
                    X.est = XMLdecode(X.est)
                Next
                '
                SerializeToBinaryFile(newXMLlist, fileNameDat)
                FileKill(fileNameXml)

            End If
            '
            If FileExists(fileNameDat) Then
                BeXmlDDe = DeserializeFromBinaryFile(fileNameDat)
            End If
            '
            BeXmlDDe.SLK_DDE_XML = New Object
        End Sub
        '
        Public Sub BeXmlDDvSerialize()
            ' Skipped on shared storage, like every serializer in this class.
            If KLSsharedStorage Then
                Exit Sub
            End If
            '
            SerializeToBinaryFile(BeXmlDDv, pathDbNam & "bm1DDv.dat")
            '
        End Sub
        '

        Public Sub BeXmlDDvDeserialize()
            '
            Dim fileNameXml As String = pathDbNam & "bm1DDv.xml"
            Dim fileNameDat As String = pathDbNam & "bm1DDv.dat"
            '
            If FileExists(fileNameXml) Then
                ' Same one-time migration as for entities: extended names are XML-decoded, written
                ' to bm1DDv.dat and the XML removed before the binary file is loaded.
                Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(DDvXmlList))
                Dim myFileStream As New System.IO.FileStream(fileNameXml, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim TmpbeXmlDDv As New DDvXmlList
                TmpbeXmlDDv = CType(serializer.Deserialize(myFileStream), DDvXmlList)
                myFileStream.Close()
                '
                For Each X As RecordDDv In TmpbeXmlDDv.Records
                    X.est = XMLdecode(X.est)
                Next
                '
                SerializeToBinaryFile(TmpbeXmlDDv, fileNameDat)
                FileKill(fileNameXml)
                '
            End If
            '
            If FileExists(fileNameDat) Then
                BeXmlDDv = DeserializeFromBinaryFile(fileNameDat)
            End If
            '
        End Sub
        '
        Public Function BeXmlDDrSerialize() As Boolean
            '
            Dim retValue As Boolean
            '
            If KLSsharedStorage Then
                ' Returns False when skipped on shared storage and True after the file is written.
                Exit Function
            End If
            '
            SerializeToBinaryFile(BeXmlDDr, pathDbNam & "bm1DDr.dat")
            retValue = True
            '
            Return retValue
        End Function
        '
        Public Sub BeXmlDDrDeserialize()
            Dim fileNameXml As String = pathDbNam & "bm1DDr.xml"
            Dim fileNameDat As String = pathDbNam & "bm1DDr.dat"
            '
            If FileExists(fileNameXml) Then
                ' Migrates bm1DDr.xml to bm1DDr.dat without decoding any field, then loads the
                ' binary file.
                Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(DDrXmlList))
                Dim myFileStream As New System.IO.FileStream(fileNameXml, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim TmpbeXmlDDr As New DDrXmlList

                TmpbeXmlDDr = CType(serializer.Deserialize(myFileStream), DDrXmlList)
                myFileStream.Close()
                '
                SerializeToBinaryFile(TmpbeXmlDDr, fileNameDat)
                FileKill(fileNameXml)
                '
            End If
            '
            If FileExists(fileNameDat) Then
                BeXmlDDr = DeserializeFromBinaryFile(fileNameDat)
            End If
            '
        End Sub
        '
        Public Sub BeXmlDDjSerialize()
            ' Skipped on shared storage.
            If KLSsharedStorage Then
                Exit Sub
            End If
            '
            SerializeToBinaryFile(BeXmlDDj, pathDbNam & "bm1DDj.dat")
            '
        End Sub
        '
        Public Sub BeXmlDDjDeserialize()
            '
            Dim fileNameXml As String = pathDbNam & "bm1DDj.xml"
            Dim fileNameDat As String = pathDbNam & "bm1DDj.dat"
            Dim myFileStream As System.IO.FileStream
            '
            If FileExists(fileNameXml) Then
                Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(DDjXmlList))
                myFileStream = New System.IO.FileStream(fileNameXml, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim TmpbeXmlDDj As New DDjXmlList
                TmpbeXmlDDj = CType(serializer.Deserialize(myFileStream), DDjXmlList)
                myFileStream.Close()
                SerializeToBinaryFile(TmpbeXmlDDj, fileNameDat)
                FileKill(fileNameXml)
                '
            End If
            '
            Dim wModified As Boolean
            If FileExists(fileNameDat) Then
                BeXmlDDj = DeserializeFromBinaryFile(fileNameDat)
                wModified = False
                For Each rcd As RecordDDj In BeXmlDDj.Records
                    ' A record whose jarrsNr is missing or whose count differs from MAPSnr is
                    ' resized to 0 to MAPSnr0, which gives MAPSnr0 + 1 zeroed slots, and a tensor
                    ' record also gets jarrNr reset to 0; the file is rewritten once if any record
                    ' changed.
                    If IsNothing(rcd.jarrsNr) OrElse rcd.jarrsNr.Count <> MAPSnr Then
                        ReDim rcd.jarrsNr(MAPSnr0)
                        If rcd.ten Then
                            rcd.jarrNr = 0
                        End If
                        wModified = True
                    End If
                Next
                '
                If wModified Then
                    SerializeToBinaryFile(BeXmlDDj, pathDbNam & "bm1DDj.dat")
                End If
                '
            End If
            '
        End Sub
        '
        Public Function BeXmlRulesSerialize(RulesList As RulXmlList) As Boolean
            ' Returns True even when the write is skipped on shared storage.
            If KLSsharedStorage Then
                Return True
            End If
            SerializeToBinaryFile(RulesList, pathDbNam & "bm1Rules.dat")
            Return True
        End Function
        '
        Public Sub BeXmlRulesDeserialize()
            '
            Dim fileNameXml As String = pathDbNam & "bm1Rules.xml"
            Dim fileNameDat As String = pathDbNam & "bm1Rules.dat"
            Dim myFileStream As System.IO.FileStream
            '
            If FileExists(fileNameXml) Then
                ' Titles and formulas are XML-decoded once during migration; the stream is closed
                ' in Finally before the binary file is written.
                Dim serializer As New System.Xml.Serialization.XmlSerializer(GetType(RulXmlList))
                myFileStream = New System.IO.FileStream(fileNameXml, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                Dim TmpbeXmlRules As New RulXmlList
                Try
                    TmpbeXmlRules = CType(serializer.Deserialize(myFileStream), RulXmlList)
                    For Each rec As RecordRul In TmpbeXmlRules.Records
                        rec.Title = XMLdecode(rec.Title)
                        For Each rr As RulElementType In rec.RulElement
                            rr.Formula = XMLdecode(rr.Formula)
                        Next
                    Next
                Finally
                    myFileStream.Close()
                End Try
                SerializeToBinaryFile(TmpbeXmlRules, fileNameDat)
                FileKill(fileNameXml)
                '
            End If
            '
            If FileExists(fileNameDat) Then
                BeXmlRules = DeserializeFromBinaryFile(fileNameDat)
            End If
            '
        End Sub

        ''' <summary>
        ''' Writes ForecastParams.xml only when it does not exist yet, so an existing file is never
        ''' overwritten; errors while writing are ignored.
        ''' </summary>
        Public Sub BeXmlForecastSerialize()
            '
            If KLSsharedStorage Then
                Exit Sub
            End If
            '
            Dim Filename As String = pathDbNam & "ForecastParams.xml"
            '
            If FileExists(Filename) Then
                Exit Sub
            End If
            '
            Try
                Dim xserial As New System.Xml.Serialization.XmlSerializer(GetType(ForecastParams))
                FileKill(Filename)
                Dim FileStm As New System.IO.FileStream(Filename, System.IO.FileMode.Create)
                '
                xserial.Serialize(FileStm, BeXmlForecast)
                FileStm.Close()
                '
            Catch ex As Exception
            End Try
            '
        End Sub

        ''' <summary>
        ''' Loads ForecastParams.xml; a file that fails to parse is replaced in memory by default
        ''' parameters and renamed with the .IsCorrupted suffix, and a missing file leaves
        ''' BeXmlForecast unchanged.
        ''' </summary>
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining Or Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
        Public Sub BeXmlForecastDeserialize()
            Dim FileNamE As String = pathDbNam & "ForecastParams.xml"
            If FileExists(FileNamE) Then
                Try
                    Dim xserial As New System.Xml.Serialization.XmlSerializer(GetType(ForecastParams))
                    Using FileStm = New System.IO.FileStream(FileNamE, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                        BeXmlForecast = CType(xserial.Deserialize(FileStm), ForecastParams)
                    End Using
                Catch ex As Exception
                    BeXmlForecast = New ForecastParams
                    Try
                        Rename(FileNamE, FileNamE & ".IsCorrupted")
                    Catch
                    End Try
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Replaces the in-memory metadata lists with empty instances; rules and forecast
        ''' parameters are left untouched.
        ''' </summary>
        Public Sub BeXmlDDClose(Optional HeaderToo As Boolean = True)
            '
            If HeaderToo Then
                BeXmlHDR = New bm1Header
            End If
            '
            BeXmlDDe = New DDeXmlList
            BeXmlDDv = New DDvXmlList
            BeXmlDDr = New DDrXmlList
            BeXmlDDj = New DDjXmlList
            '
        End Sub
        '
        Public Sub BeXmlDDLoad(Optional HeaderToo As Boolean = True)
            '
            If HeaderToo Then
                ' Loads the header first when asked, then entities, cubes, DDj and DDr.
                BeDDheaderDeserialize()
            End If
            BeXmlDDeDeserialize() '
            BeXmlDDvDeserialize()
            BeXmlDDjDeserialize()
            BeXmlDDrDeserialize()
            '
        End Sub
        '
        Public Sub BeXmlDDSave(Optional HeaderToo As Boolean = True)
            '
            If KLSsharedStorage Then
                ' Nothing is written on shared storage, and each serializer also checks this
                ' itself.
                Exit Sub
            End If
            '
            If HeaderToo Then
                BeDDheaderSerialize()
            End If
            BeXmlDDeSerialize() '
            BeXmlDDvSerialize()
            BeXmlDDjSerialize()
            BeXmlDDrSerialize()
            '
        End Sub
        '
        Public Function NetDataDictionaryUser(oStm As oStmType) As BoardSharedStructures.DataDictionary

            ' Works on a deep clone, so setting per-user access modes never alters the shared DD.
            ' With the default binary comparison, a cube whose upper-case name appears in the
            ' user's PassInfos gets Write, one whose lower-case name appears gets Read, and any
            ' other gets NoAccess; InStr matches substrings, so "SALES" also matches inside a
            ' longer upper-case name. Custom time entity masks are then copied onto the matching
            ' entities.
            Dim xdata As BoardSharedStructures.DataDictionary
            xdata = BoardUtilities.Cloner.Clone(Of BoardSharedStructures.DataDictionary)(DD)

            For Each oCube As BoardSharedStructures.Cube In xdata.Cubes
                '
                If InStr(oStm.SessionDTB.oSct.PassInfos, oCube.Name.ToUpper) > 0 Then
                    oCube.CubeAccessMode = BoardSharedStructures.Security.CubeAccessMode.Write
                ElseIf InStr(oStm.SessionDTB.oSct.PassInfos, oCube.Name.ToLower) > 0 Then
                    oCube.CubeAccessMode = BoardSharedStructures.Security.CubeAccessMode.Read
                Else
                    oCube.CubeAccessMode = BoardSharedStructures.Security.CubeAccessMode.NoAccess
                End If
                '
            Next
            '
            For Each oCTEP As TYPES_DB.CustomTimeEntityPropertiesType In oStm.oDtb.CustomTimeEntityProperties
                xdata.Entities(oCTEP.iDDe).CoreEntity.Mask = oCTEP.Mask
            Next
            '
            Return xdata
            '
        End Function

        ''' <summary>
        ''' Builds a new client dictionary from the loaded arrays: rules, groups, page size,
        ''' entities with their flags, aggregation links, one Cube per run of same-named DDv entries
        ''' with a CubeVersion per entry, and one single-version Cube per expression. It then sets
        ''' the cache version, refreshes lookups, adds row formats and publishes the result as
        ''' Me.DD. On a transporter image only the row formats are loaded.
        ''' </summary>
        Public Sub NetDataDictionary(wLng As Integer)

            Dim oCube As New BoardSharedStructures.Cube
            Dim newE As BoardSharedStructures.Entity
            Dim DD As New BoardSharedStructures.DataDictionary

            If COMMON_GEN.IsTransporter Then
                '
                EntitiesFormatListLoad(DD)
                '
                Return

            End If

            '
            'rules
            '
            If Not IsNothing(BeXmlRules) Then
                ' Rule idx to title pairs, added only when rules were loaded.
                For Each oRule As RecordRul In BeXmlRules.Records
                    DD.RulesList.Add(oRule.RulIdx, oRule.Title)
                Next
            End If

            DD.EntityGroups = WrapGroupsToClient(BeXmlDDe.Groups)
            '
            DD.EntitiesCutOff = BeXmlHDR.EntCutOff
            DD.EntitiesBooster = BeXmlHDR.EntitiesBooster
            '
            Select Case BeXmlHDR.h_FLD_NR_DAY
                Case TYPES_DB.h_FLD_NR_DAY_SMALL
                    DD.PageSize = BoardUtilities.PageSize.Small
                Case TYPES_DB.h_FLD_NR_DAY_MEDIUM
                    DD.PageSize = BoardUtilities.PageSize.Medium
                Case TYPES_DB.h_FLD_NR_DAY_LARGE
                    DD.PageSize = BoardUtilities.PageSize.Large
                Case Else
                    DD.PageSize = BoardUtilities.PageSize.Small
            End Select

            '
            'Entities
            '
            DD.DBVersion = BeXmlHDR.DtbFirstVer
            DD.HasReplication = HasReplication
            '
            'Below 1000 & AsyCutOffNr
            '
            For RecordDDe As Integer = 1 To DDeNr

                ' An entity with ItemNr above 0 is writable; it is demanded when it sits in the
                ' first ten positions or its ItemNr is at most AsyCutOffNr. With a cutoff of 1000,
                ' position 20 and ItemNr 500 is demanded, and ItemNr 0 is neither.
                Dim isWritable As Boolean = DDe(RecordDDe).ItemNr > 0
                Dim isDemanded As Boolean = isWritable And (RecordDDe <= 10 Or DDe(RecordDDe).ItemNr <= AsyCutOffNr)
                '
                Dim isHidden As Boolean = False
                '
                If RecordDDe <= 10 Then
                    '
                    'YEAR hours
                    'Month
                    'Day
                    'Quarter
                    'Semester
                    'Week
                    '1Q
                    '10 Days
                    'Month starts minute
                    'Month starts hour
                    '
                    If (RecordDDe > 0 AndAlso RecordDDe < 4) OrElse
                       (RecordDDe > 5 AndAlso RecordDDe < 9) Then
                        '
                        isHidden = True
                    End If
                    '
                    'need to filter date from v5 v6?
                    '
                    If RecordDDe = 2 AndAlso DD.DBVersion >= 740 Then
                        ' Positions 1 to 3 and 6 to 8 are hidden, except position 2, which stays
                        ' visible when DBVersion is at least 740.
                        isHidden = False
                    End If
                    '
                End If
                ' Compliant is read only when a custom time entity is attached; otherwise the flag
                ' stays False.
                Dim isCustomTimeCompliant As Boolean = False
                If Not IsNothing(DDe(RecordDDe).CustomTimeEntity) Then
                    isCustomTimeCompliant = DDe(RecordDDe).CustomTimeEntity.Compliant
                End If
                '
                newE = New BoardSharedStructures.Entity(DDe(RecordDDe).idx, DDe(RecordDDe).est, DDe(RecordDDe).wco, DDe(RecordDDe).wde,
                                                        DDe(RecordDDe).ItemNr, DDe(RecordDDe).dmx, DDe(RecordDDe).srt, Math.Max(0, DDe(RecordDDe).dsp - 1),
                                                        DDe(RecordDDe).IsRollUp = 1, DDe(RecordDDe).AllowUserView = 1,
                                                        isDemanded, isWritable,
                                                        DDe(RecordDDe).xMin, DDe(RecordDDe).xMax, DDe(RecordDDe).Tree, DDe(RecordDDe).vpos, DDe(RecordDDe).hpos,
                                                        DDe(RecordDDe).idxOriginal, DDe(RecordDDe).idxReplicated, DDe(RecordDDe).LangOn,
                                                        DDe(RecordDDe).defaultRowFormatter,
                                                        isHidden, isCustomTimeCompliant, DDe(RecordDDe).group)


                '
                DD.Entities.Add(newE.Idx, newE)
                '
            Next RecordDDe
            '
            'Aggregator Entities
            '
            For RecordDDr As Integer = 1 To DDrNr
                ' The idxm entity is added to the MoreAggregate list of the idxl entity, so both
                ' have to be present in DD.Entities or GetEntity fails.
                newE = DD.GetEntity(DDr(RecordDDr).idxl)
                newE.MoreAggregate.Add(DD.GetEntity(DDr(RecordDDr).idxm))

            Next RecordDDr
            '
            'Cubes
            '
            DD.CubeGroups = WrapGroupsToClient(BeXmlDDv.Groups)
            '
            'query expression?
            '
            Dim dbname As String = String.Empty
            '
            For RecordDVs As Integer = 1 To DDvNr
                '
                If DDv(RecordDVs).nam <> dbname Then
                    '
                    dbname = DDv(RecordDVs).nam
                    '
                    oCube = New BoardSharedStructures.Cube

                    'BLOB support
                    '
                    Select Case DDv(RecordDVs).typ
                        ' A BLOB cube (typ 8) reports its underlying typBLOB as the data type.
                        Case 8 'A_BLOB
                            oCube.DataType = DDv(RecordDVs).typBLOB
                        Case Else
                            oCube.DataType = DDv(RecordDVs).typ
                    End Select

                    oCube.Idx = DDv(RecordDVs).idx
                    oCube.Extended = DDv(RecordDVs).est
                    oCube.Name = DDv(RecordDVs).nam
                    oCube.MXCEntityIdx = DDv(RecordDVs).MXC
                    oCube.Hidden = DDv(RecordDVs).hidden
                    oCube.IsRubberCube = DDv(RecordDVs).IsRubberCube
                    oCube.IsRubberCubeWriteEnabled = DDv(RecordDVs).IsRubberCubeWriteEnabled
                    oCube.IsExpression = False
                    oCube.BLOBExtension = DDv(RecordDVs).BLOBExtension
                    oCube.Group = DDv(RecordDVs).Group

                    '
                    oCube.CubeAccessMode = BoardSharedStructures.Security.CubeAccessMode.NoAccess
                    '
                    'Begin TBF
                    '
                    Select Case DDv(RecordDVs).tenMode
                        ' tenMode 0 is an ordinary cube and jumps past the sparsity mapping; any
                        ' other value sets BigDataMode 1, and a value outside the six enum members
                        ' leaves the sparsity and versioning levels at their defaults.
                        Case 0
                            oCube.BigDataMode = 0
                            GoTo EndBigDataMode
                        Case Else
                            oCube.BigDataMode = 1
                    End Select
                    '
                    Select Case DDv(RecordDVs).tenMode
                        Case M.TENmode.BigDataCube
                            oCube.SparsityLevel = BoardSharedStructures.CubeSparsityLevel.Complete
                            oCube.VersioningLevel = BoardSharedStructures.CubeVersioningLevel.None
                        Case M.TENmode.BigDataVersioningCube
                            oCube.SparsityLevel = BoardSharedStructures.CubeSparsityLevel.Complete
                            oCube.VersioningLevel = BoardSharedStructures.CubeVersioningLevel.Complete
                        Case M.TENmode.FlexDataCube
                            oCube.SparsityLevel = BoardSharedStructures.CubeSparsityLevel.Partial
                            oCube.VersioningLevel = BoardSharedStructures.CubeVersioningLevel.None
                        Case M.TENmode.FlexDataVersioningCube
                            oCube.SparsityLevel = BoardSharedStructures.CubeSparsityLevel.Partial
                            oCube.VersioningLevel = BoardSharedStructures.CubeVersioningLevel.Complete
                        Case M.TENmode.SmartDataCube
                            oCube.SparsityLevel = BoardSharedStructures.CubeSparsityLevel.High
                            oCube.VersioningLevel = BoardSharedStructures.CubeVersioningLevel.None
                        Case M.TENmode.SmartDataVersioningCube
                            oCube.SparsityLevel = BoardSharedStructures.CubeSparsityLevel.High
                            oCube.VersioningLevel = BoardSharedStructures.CubeVersioningLevel.Complete
                    End Select

EndBigDataMode:
                    '
                    'End of TBF
                    '
                    oCube.VarianceModeList = New HashSet(Of VarianceModeEnum)
                    ' Every variance mode except Uninitialized is exposed on the cube.
                    If DDv(RecordDVs).tenVarianceList.Count > 0 Then
                        For Each varmode As VarianceModeEnum In DDv(RecordDVs).tenVarianceList
                            '
                            If varmode <> VarianceModeEnum.Uninitialized Then
                                oCube.VarianceModeList.Add(varmode)
                            End If
                        Next
                    End If

                    DD.Cubes.Add(oCube)
                    '
                End If
                '
                'version house keeping
                '
                Dim oVersion As New BoardSharedStructures.CubeVersion
                '
                oVersion.VersionNumber = DDv(RecordDVs).ver
                oVersion.Size = DDv(RecordDVs).SizeLNG
                oVersion.SizeLog = DDv(RecordDVs).SizeLOG
                oVersion.EngineBit = DDv(RecordDVs).EngineBit
                oVersion.ProtocolIdx = 0
                ' Protocols are stored offset below -10000: prot -10025 gives ProtocolIdx 25, and
                ' anything from -10000 upward gives 0.
                If DDv(RecordDVs).prot < -10000 Then oVersion.ProtocolIdx = (-DDv(RecordDVs).prot) - 10000
                '
                For Col As Integer = 1 To DDv(RecordDVs).Dims.nrd
                    '
                    Dim newCubeDimension2 As New BoardSharedStructures.Dimension
                    ' A negative dimension entry marks a sparse dimension: -12 becomes entity 12
                    ' with IsSparse True.
                    newCubeDimension2.EntityIdx = Math.Abs(DDv(RecordDVs).Dims.dms(Col))
                    newCubeDimension2.IsSparse = DDv(RecordDVs).Dims.dms(Col) < 0
                    oVersion.Dimensions.Add(newCubeDimension2)
                    '
                Next
                '
                oVersion.InRAM = DDv(RecordDVs).InRAM
                oVersion.IsEmpty = DDv(RecordDVs).IsEmpty()

                oCube.Version.Add(oVersion)
                '
            Next RecordDVs
            '
            '
            'Expressions
            '
            For Each Expr As ExpType In ExpressionsList.Values
                '
                oCube = New BoardSharedStructures.Cube

                ' Expressions become cubes with a fixed single version that is always in memory
                ' and never empty, and with no access until NetDataDictionaryUser assigns it.
                oCube.DataType = Expr.typ
                oCube.Idx = Expr.idx
                oCube.Extended = Expr.est
                oCube.Name = Expr.nam
                oCube.MXCEntityIdx = 0
                oCube.Hidden = False
                oCube.IsRubberCube = False
                oCube.IsRubberCubeWriteEnabled = False
                oCube.IsExpression = True
                oCube.BLOBExtension = ""
                oCube.CubeAccessMode = BoardSharedStructures.Security.CubeAccessMode.NoAccess

                '
                'version house keeping (1 and static)
                '
                Dim oVersion As New BoardSharedStructures.CubeVersion

                oVersion.VersionNumber = 1
                oVersion.Size = 100
                oVersion.SizeLog = 2
                oVersion.EngineBit = BoardSharedStructures.EngineBit.DTB
                oVersion.ProtocolIdx = 0
                '
                For Col As Integer = 1 To Expr.Dims.nrd
                    '
                    Dim newCubeDimension As New BoardSharedStructures.Dimension
                    newCubeDimension.EntityIdx = Math.Abs(Expr.Dims.dms(Col))
                    newCubeDimension.IsSparse = Expr.Dims.dms(Col) < 0
                    oVersion.Dimensions.Add(newCubeDimension)
                    '
                Next
                '
                oVersion.InRAM = True

                oVersion.IsEmpty = False

                oCube.Version.Add(oVersion)
                DD.Cubes.Add(oCube)
            Next
            '
            '
            If wLng = -1 Then
                ' -1 takes the version from DtbVerGet; any other value is used directly as the
                ' version string.
                DDversion = DtbVerGet(0).ToString
            Else
                DDversion = wLng.ToString
            End If
            '
            DD.CacheVersion = DDversion

            ' Lookups are rebuilt only when WSP_Initialize has already run once, so they follow
            ' the new arrays.
            If Me.WSP_Initialized Then
                Me.WSP_Initialize()
            End If

            ' Row formats are loaded into the new dictionary before it is published.
            EntitiesFormatListLoad(DD)

            ' Clients calling NetDataDictionaryUser see either the old or the new dictionary,
            ' since the reference is swapped in one assignment.
            Me.DD = DD

            '
        End Sub

        ''' <summary>
        ''' Returns Nothing when the client's cached version equals DDversion, so the client keeps
        ''' its copy; otherwise it returns a fresh per-user copy.
        ''' </summary>
        Public Function DDChangedAsk(oStm As oStmType, CachedVersion As String) As BoardSharedStructures.DataDictionary
            If CachedVersion = Me.DDversion Then
                Return Nothing
            Else
                Return NetDataDictionaryUser(oStm)
            End If
        End Function
        '
        Public Sub DDChangedChk()
            ' Rebuilds the client dictionary when DDversion differs from the version DtbVerGet
            ' reports.
            If Me.DDversion <> Me.DtbVerGet(0).ToString Then
                NetDataDictionary(-1)
            End If
        End Sub
        '
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining Or Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
        Public Function DtbVerGet(DtbEdition0_bmN As Short, Optional ForceGet As Boolean = False) As Integer
            '
            Dim oRead() As Integer
            ' Reads Bdb.ver as an array of 32-bit integers and returns the slot chosen by
            ' DtbEdition0_bmN; a 20-byte file gives LOF / 4 - 1 = 4, that is slots 0 to 4. When
            ' DDversion is already set and ForceGet is False, the cached string is returned
            ' converted to Integer. With On Error Resume Next a failing statement is skipped, and
            ' the result stays 0 when reading fails.
            Dim I4 As Short
            '
            If String.IsNullOrEmpty(DDversion) OrElse ForceGet Then
                On Error Resume Next
                '
                DtbVerGet = 0
                ' A blank database name returns 0 without touching any file.
                If Trim(DbNam) = String.Empty Then Exit Function
                '
                Dim FileNamE As String = pathDbNam & "Bdb.ver"
                If Not FileExists(FileNamE) Then
                    ' A missing file is created with initial values by DtbVerSet(-1), which also
                    ' rebuilds the client dictionary.
                    DtbVerSet(-1)
                End If
                '
                Dim fil As Short = FreeFile()
                FileOpen(fil, FileNamE, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                '
                I4 = CShort(LOF(fil) / 4 - 1)
                ReDim oRead(I4)

                FileGet(fil, oRead, , , )
                FileClose(fil)
                '
                DtbVerGet = oRead(DtbEdition0_bmN)
                '
            Else
                ' DDversion is a String, so this relies on implicit conversion to Integer.
                DtbVerGet = DDversion
            End If
        End Function
        '
        <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining Or Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
        Public Sub DtbVerSet(DtbEdition0_bmN As Short, Optional bmdWrite As Boolean = False)
            '
            On Error Resume Next
            '
            Dim FileNamE As String
            ' Writes one or all version slots of Bdb.ver with a fresh stamp and then rebuilds the
            ' client dictionary with that stamp, which makes DDChangedAsk hand new copies to
            ' clients. Errors are skipped statement by statement through On Error Resume Next.
            Dim fil As Short
            Dim FileEXI As Boolean
            Dim nNowMMssMM As Integer
            Dim oRead() As Integer

            ' When any per-user cache is enabled, every user's cached selections and security
            ' range are dropped first, under that user's SLK_SelB lock.
            If DB10params.UserLayoutCache OrElse DB10params.UserSelectCache OrElse DB10params.UserSecurityCache Then
                For Each oUsr As KeyValuePair(Of String, oUsrType) In NetTask.oUsrList
                    If IsNothing(oUsr) Then Exit For
                    Dim wUsr As oUsrType = oUsr.Value
                    SyncLock wUsr.SLK_SelB
                        wUsr.SecPassRangeOn = False
                        wUsr.SelLast = New Dictionary(Of String, clsSelPark)
                        wUsr.SelB = Nothing
                    End SyncLock
                Next
            End If

            If Trim(DbNam) = String.Empty Then
                Exit Sub
            End If

            'Modifica_FineMarzo04 (Wstamp)
            nNowMMssMM = CInt(Now.ToOADate() Mod 1000) * 1000000 + CInt(Microsoft.VisualBasic.DateAndTime.Timer * 10)
            'Modifica_FineMarzo04 (Wstamp)

            FileNamE = pathDbNam & "Bdb.ver"

            ' Checked before opening, because a binary-mode FileOpen creates the file when it does
            ' not exist.
            FileEXI = FileExists(FileNamE)

            fil = CShort(FreeFile())

            FileOpen(fil, FileNamE, OpenMode.Binary, OpenAccess.ReadWrite, OpenShare.Shared)

            If FileEXI Then
                ' An existing file is read whole and grown to at least five slots with ReDim
                ' Preserve; a new file starts with five zeroed slots.
                Dim I4 As Short = CShort(LOF(fil) / 4 - 1)
                ReDim oRead(I4)

                FileGet(fil, oRead, , , )

                If I4 < 4 Then
                    ReDim Preserve oRead(4)
                End If
            Else
                ReDim oRead(4)
            End If

            ' -1 writes the stamp into slot 0 and fixed values into slots 1 to 3; 0 to 3 update
            ' only that slot. Slot 4 is set to 0 in every case.
            Select Case DtbEdition0_bmN
                Case -1
                    oRead(0) = nNowMMssMM
                    oRead(1) = 740
                    oRead(2) = 10
                    oRead(3) = 2
                Case 0
                    oRead(0) = nNowMMssMM
                Case 1
                    oRead(1) = 740
                Case 2
                    oRead(2) = 10
                Case 3
                    oRead(3) = 2
            End Select

            oRead(4) = 0

            ' On shared storage nothing is written, yet the dictionary below is still rebuilt with
            ' the new stamp.
            If KLSsharedStorage Then
            Else
                FilePut(fil, oRead, , )
            End If
            ' The file is closed before NetDataDictionary runs with the new stamp as its version.
            FileClose(fil)
            '
            NetDataDictionary(nNowMMssMM)
            '
        End Sub
        '

        Public Function h_REC_LEN(ByRef wDDv As Short) As Integer
            ' Bytes in one page bitmap, independent of the cube passed: 256 fields give 32.
            Return (h_FLD_NR \ 8)
        End Function
        '
        Public Sub WSP_Initialize()
            '
            WSP_Initialized = True
            '
            WSP_Cube.Clear()
            ' Both maps are cleared before refilling, so removed cubes and entities disappear from
            ' them.
            WSP_Entity.Clear()
            '
            For C As Integer = 1 To Me.DDvNr
                ' Several cube versions share the same extended name, so only the first per name
                ' is kept.
                If Not Me.WSP_Cube.ContainsKey(Trim(Me.DDv(C).est).ToUpper) Then
                    Me.WSP_Cube.Add(Trim(Me.DDv(C).est).ToUpper, Me.DDv(C).nam)
                End If
            Next
            For C As Integer = 1 To Me.DDeNr
                ' Entities use Add without a presence check, so two entities with the same trimmed
                ' upper-case name raise an exception here.
                Me.WSP_Entity.Add(Trim(Me.DDe(C).est).ToUpper, Me.DDe(C).idx)
            Next
            '
        End Sub
        '
        'SavingPolicy TOP
        '
        Public Sub PendingChangesAdd(ObjIdx As Integer)

            ' Keeps at most one mark per key; List.Contains scans linearly, and any exception is
            ' ignored.
            Try
                If Not OBJ5PendingChanges.Contains(ObjIdx) Then
                    OBJ5PendingChanges.Add(ObjIdx)
                End If
            Catch ex As Exception
            End Try
            '
        End Sub

        Public Sub PendingChangesRemove(ObjIdx As Integer)
            Try
                ' Removing a key that is not present does nothing.
                If OBJ5PendingChanges.Contains(ObjIdx) Then
                    OBJ5PendingChanges.Remove(ObjIdx)
                End If
            Catch ex As Exception
            End Try
            '
        End Sub


        Public Function PendingChangesGet() As String

            Dim out As String = String.Empty

            Try
                ' Builds a report block for the pending marks: positive keys resolve to a cube
                ' through DDvBiggestByIdx, negative keys to an entity through EntTbl; a key that
                ' fails to resolve is left out, and an empty list returns an empty string.
                If OBJ5PendingChanges.Count = 0 Then Return out
                '
                out = vbCrLf & ".................... InRAM Pending Changes"
                For Each oEntx As Integer In OBJ5PendingChanges
                    Try
                        If oEntx > 0 Then
                            'CUBE
                            out = out & vbCrLf & vbTab & "Cube: " & Me.DDv(Me.DDvBiggestByIdx(oEntx).First).est
                        Else
                            'ENT
                            out = out & vbCrLf & vbTab & "Entity: " & DDe(EntTbl(-oEntx)).est
                        End If
                    Catch ex As Exception
                    End Try
                Next
                out = out & vbCrLf & "...................................." & vbCrLf & vbCrLf
                '
            Catch ex As Exception
            End Try
            '
            Return out

        End Function

        '
        'SavingPolicy BOTTOM
        '
        'Audit TOP
        '
        Public Function DataReadAppendingGet(UserName As String) As Boolean
            '
            Try
                ' UserName is not used: with exclusive appending enabled the answer is True
                ' whenever any user is appending, and False when the setting is off.
                If Not DB10params.DataReadAppendExclusive Then Return False
                Return DataReadAppendingUsersList.Count > 0
            Catch ex As Exception
                Return False
            End Try
            '
        End Function
        '
        Public Sub DataReadAppendingSet(ByRef Unlock0_Lock1 As Short, UserName As String)

            If Not DB10params.DataReadAppendExclusive Then Exit Sub
            '
            Try
                ' 0 removes the user and 1 adds the user once; any other value changes nothing,
                ' and nothing is recorded when exclusive appending is off.
                Select Case Unlock0_Lock1
                    Case 0
                        If DataReadAppendingUsersList.Contains(UserName) Then
                            DataReadAppendingUsersList.Remove(UserName)
                        End If
                    Case 1
                        If Not DataReadAppendingUsersList.Contains(UserName) Then
                            DataReadAppendingUsersList.Add(UserName)
                        End If
                End Select
            Catch ex As Exception
            End Try

        End Sub
        '
        'Audit BOTTOM
        '
        Public Function ProfileGetMyJarrModList(oDDv As DDvType) As Object
            ' Chooses the profile key: the first dimension's entity for a cube with CNJ 0,
            ' otherwise the negated CNJ. A cube with time 7 uses the daily module list, any other
            ' the standard one, and each list is built on first request through SetJarrModList.
            If oDDv.CNJ = 0 Then
                Dim DDe1 As Short = oDDv.Dims.DDe(1) 'First Dimension
                If oDDv.time = 7 Then
                    If IsNothing(Profile(DDe1).JarrModList_Day) Then
                        Profile(DDe1).SetJarrModList(Me, True)
                    End If
                    Return Profile(DDe1).JarrModList_Day
                Else
                    If IsNothing(Profile(DDe1).JarrModList) Then
                        Profile(DDe1).SetJarrModList(Me, False)
                    End If
                    Return Profile(DDe1).JarrModList
                End If
            Else
                Dim JavaDDeDimension As Short = -oDDv.CNJ
                'Give Tenability to JavaBox Jarrs
                If oDDv.time = 7 Then
                    If IsNothing(Profile(JavaDDeDimension).JarrModList_Day) Then
                        Profile(JavaDDeDimension).SetJarrModList(Me, True)
                    End If
                    Return Profile(JavaDDeDimension).JarrModList_Day
                Else
                    If IsNothing(Profile(JavaDDeDimension).JarrModList) Then
                        Profile(JavaDDeDimension).SetJarrModList(Me, False)
                    End If
                    Return Profile(JavaDDeDimension).JarrModList
                End If
            End If
        End Function
        '
        Public Sub KLMsettings()

            ' Loads the counters from the database path, then on a master that clusters this
            ' database creates the Dataset and Cluster folders and picks the folder for daily
            ' files: the configured transaction log path with a per-database subfolder when it
            ' exists, otherwise Dataset\<db>\Cluster under pathBASE. Errors are ignored.
            Try
                '
                TypesMaster.KLMverGetFromThisPath(pathDbNam, KLMTodayNr, KLMDLCounter)
                '
                If IamMaster AndAlso Not IsNothing(SlaveParams.ClusteredDBs) AndAlso SlaveParams.ClusteredDBs.ContainsKey(DbNam) Then
                    '
                    '
                    '
                    Dim MYDTB As String = DbNam
                    '
                    MkFolder(pathBASE & "\Dataset\" & MYDTB, False)
                    ' Folders are made under pathBASE\Dataset for this database name and its
                    ' Cluster subfolder.
                    MkFolder(pathBASE & "\Dataset\" & MYDTB & "\Cluster", False)
                    '
                    If Not String.IsNullOrEmpty(MasterParams.TransactionLogPath) Then
                        Try
                            ' A configured log path that does not exist is cleared in the shared
                            ' MasterParams, so this and any later call fall back to the Cluster
                            ' folder.
                            If Not System.IO.Directory.Exists(MasterParams.TransactionLogPath) Then
                                MasterParams.TransactionLogPath = String.Empty
                                GoTo Cont1
                            End If
                            If Not System.IO.Directory.Exists(IO.Path.Combine(MasterParams.TransactionLogPath, MYDTB)) Then
                                System.IO.Directory.CreateDirectory(IO.Path.Combine(MasterParams.TransactionLogPath, MYDTB))
                            End If
                        Catch ex As Exception
                        End Try
                    End If
Cont1:
                    If Not String.IsNullOrEmpty(MasterParams.TransactionLogPath) Then
                        ' The per-database subfolder of the log path, created just above when it
                        ' was missing.
                        Me.KLMdailyFilePath = IO.Path.Combine(MasterParams.TransactionLogPath, MYDTB)
                    Else
                        Me.KLMdailyFilePath = IO.Path.Combine(pathBASE, "Dataset", MYDTB, "Cluster")
                    End If
                    '
                End If
            Catch ex As Exception
            End Try
            '
        End Sub
        '
        '
        '
    End Class

    Public Structure BEngJarr2Type
        Public MyPtr() As Integer
        Public MyPtrNr As Integer
        Public MyJarrPos As Integer
    End Structure

    Public Structure BEngJarrPtrType
        Public jarrPtr() As Integer
    End Structure
    '
    Public Structure EdspType
        Public DDe As Short
        Public idx As Integer
        Public est As String
        Public Tree As Short
    End Structure
    '
    Public Structure TreeType
        Public entbase As Short
        Public levels As Short
        Public entities As Short
    End Structure
    '
    ''' <summary>
    ''' Storage modes of a tensor cube (DDv.tenMode), as BDB_VrbDfn receives them from the cube's
    ''' sparsity (none, top-bottom, mega sparse) and versioning (off, on demand) levels.
    ''' </summary>
    Public NotInheritable Class M
        ''' <summary>
        ''' Values 1 to 6 have no member for 0; NetDataDictionary treats tenMode 0 as an ordinary
        ''' cube, and any non-zero value as one of these storage modes.
        ''' </summary>
        Public Enum TENmode As Short
            FlexDataCube = 1
            BigDataVersioningCube = 2
            FlexDataVersioningCube = 3
            SmartDataCube = 4
            SmartDataVersioningCube = 5
            BigDataCube = 6
        End Enum
    End Class
    '
    ''' <summary>
    ''' Quarter of the year of a date, 1 to 4.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function GetQuarter(ByVal d As Date) As Integer
        ' Months 1 to 3 give 1 and 10 to 12 give 4; May gives (5 - 1) \ 3 + 1 = 2.
        Return (d.Month - 1) \ 3 + 1
    End Function
    '
End Module
