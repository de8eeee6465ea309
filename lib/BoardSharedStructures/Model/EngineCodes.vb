Namespace Global.BoardSharedStructures

    ' Codes that the engine compares with the Short fields of its own structures (DDv.typ, .prot,
    ' .time, .tenMode, BLOCKtype.tipo, .UseIt, LayoutType.LancioBreak...). Where the engine shows
    ' the number (0 for a plain cube: tenMode = 0, prot = 0, time = 0), the value is that number.

    ' DDv.typ by the tensor read buffer it fills: S (Single), D (Double, also typ 4), I, T1, G.
    Public Enum ArrayComputationTypeEnum
        BAR5STR = 1
        BAR5FLT = 2
        BAR5INT = 3
        BAR5FRM = 4
        BAR5STU = 5
        BAR5DAT = 7
    End Enum

    ''' <summary>Row modes of a layout block (LayPropsType.ROWmode).</summary>
    Public Enum BEng_ROWmode
        avr__ = 1
        sgma = 2
    End Enum

    ''' <summary>Time granularity of a cube (DDv.time); 0 is a cube without time, 7 a daily one.</summary>
    Public Enum BfinxTimeGran
        unt = 0
    End Enum

    Public Enum BlkRowEnum
        BlockValue = 0
    End Enum

    Public Enum LayValuesEnum
        Data = 0
    End Enum

    ''' <summary>BLOCKtype.tipo of a layout block: 1 table/details, 2 table with variables.</summary>
    Public Enum BlockTypeCode
        BlockTypeCalc = 2
    End Enum

    Public Enum TipBlq
        EvolBlq = 3
    End Enum

    Public Enum BlockUseCodes
        BlockUseEntry = 1
        BlockUseTotal = 2
    End Enum

    ''' <summary>LayoutType.LancioBreak: 0 while a job runs undisturbed.</summary>
    Public Enum BreakType
        none = 0
    End Enum

    ''' <summary>The jolly tensor engines of a join (EngineBit 11 to 14, JAR5T1Ds to JAR5T4Ds).</summary>
    Public Enum DBL_Engine
        JOLLY1 = 11
        JOLLY2 = 12
        JOLLY3 = 13
        JOLLY4 = 14
    End Enum

    ''' <summary>DDv.typ by the list it fills: DBL_Save128 and DBL_Save064 (src/JOB_02.DblSave.vb) switch it on BAR5lstS, D, I, C (1 to 4).</summary>
    Public Enum DDC_TypeS
        PD_TypeS = 1
        PD_TypeD = 2
        PD_TypeI = 3
        PD_TypeC = 4
    End Enum

    ''' <summary>DDv.typ by the list it fills: 1 S, 2 D, 3 I, 4 C, 5 T1, 7 G, 8 T3, 10 Bit (src/TYPES_DB.DDvBAR5Access.vb, THREADS.vb).</summary>
    Public Enum DDvBAR
        TS = 1
        TD = 2
        TI = 3
        TC = 4
        T1 = 5
        T3 = 8
        G = 7
        Bits = 10
    End Enum

    Public Enum DdvsS
        never = 0
    End Enum

    ''' <summary>DDv.typ by the tensor pages AlignDoTENiMap (src/JOB_02_Align.vb) reads: S pages for 1, D pages for 2 and 4, I pages for 3 (ALF_float, ALF_bool, ALF_short, ALF_int in src/TYPES.vb, TYPES_DB.BAR5TENtypeInit.vb).</summary>
    Public Enum DIMtype
        MANY_DVT2 = 1
        MANY_DVT4 = 2
        MANY_JOB = 4
        MANY_STS = 3
    End Enum

    ''' <summary>BLOCKtype.BlockFunction values of the period functions.</summary>
    Public Enum e_BlkFunction
        PeriodoPrec = 6
        PeriodoSuFact = 7
    End Enum

    ''' <summary>DDv.typ as NBuffer_1aWrite (src/Lay_Rga2.NBuffer_1aWrite.vb) switches it: DB_Simple, DB_Double, DB_Integer, DB_Coeffs100, DB_datetime.</summary>
    Public Enum FFsT
        alfa = 1
        Number = 2
        [Integer] = 3
        valuta = 4
        [Date] = 7
    End Enum

    ''' <summary>DDv.prot: 0 for values entered by hand, not read by a protocol.</summary>
    Public Enum ItemProt
        NoProceduralValue = 0
    End Enum

    Public Enum TYPE_DBtblType
        Data_ = 0
    End Enum

    ''' <summary>DDv.typ of a cube.</summary>
    Public Enum ItemType
        oVar = 1
    End Enum

    ''' <summary>KLMmergeDeltas targets: KLS_DLA, this server's own pending cube deltas (KLSdeltaCubes).</summary>
    Public Enum KeyLightMonster
        KLS_DLA = 3
    End Enum

    Public Enum LayoutTypeEnum
        RESULTS = 0
    End Enum

    ''' <summary>DDv.tenMode: 0 is a plain (flat) cube without a tensor map.</summary>
    Public Enum MapModeEn
        noMap = 0
    End Enum

    Public Enum tenModeEnum
        OfFlat = 0
    End Enum

    Public Enum TenutoCorrenteSrv
        LivelliNulliPresenti = 1
    End Enum

    ''' <summary>SelectionType.SelMode: 1 replaces the selection, 2 adds to it.</summary>
    Public Enum SelModeType
        SelAdd = 2
    End Enum

    Public Enum TimeYesCls
        RecursionCase = -1
    End Enum

    ''' <summary>DDv.typ by the list GetMembersBasedOn and MxDyn (src/JOB_02.MembersAndMxDyn.vb) read: S 1, D 2, I 3, C 4, T1 5 and 6, G 7, T3 8, Bit 10 (src/TYPES_DB.DDvBAR5Access.vb); i_HI, not allowed there, takes no list's code.</summary>
    Public Enum TipBD
        i_BIT = 1
        i_INT = 3
        i_DBL = 2
        i_BIG = 10
        i_SNG = 6
        i_CHR = 4
        i_T1 = 5
        i_T3 = 8
        i_HI = 9
        i_OBJ = 7
    End Enum

    Public Enum TYPE_
        JVAR_ = 1
        JGRID_ = 2
        JFILt_ = 3
        JINPT_ = 4
        JSPAR_ = 5
        JFORM_ = 6
        JGRAF_ = 7
    End Enum

    Public Enum VERsDIMs
        COS5T1 = 1
        COS5T1d = 2
        COS5T1ap = 3
        COS5T1bp = 4
        WFP5TBSp = 5
        WFP5TBBp = 6
        WFP5TBMlcf = 7
    End Enum

    ''' <summary>Row record of a protocol read (FRX_00.ReadGo2ReplaceTEN declares arrays of it).</summary>
    <Serializable()>
    Public Class UtiRecType
    End Class

    ''' <summary>Holder of the routes a layout read can take (LayPropsType.StradaH, .SubStrada).</summary>
    Public Class VS_TSL_PackageCls
        Public Enum enumStradaHFrom
            None = 0
            Buf_MX = 1
        End Enum
    End Class

End Namespace
