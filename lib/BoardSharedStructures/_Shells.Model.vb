' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BoardSharedStructures
    Public Class AlgorithmBlock
        Inherits Global.BoardSharedStructures.Block
    End Class
    Public Enum ArrayComputationTypeEnum
        [BAR5DAT]
        [BAR5FLT]
        [BAR5FRM]
        [BAR5INT]
        [BAR5STR]
        [BAR5STU]
    End Enum
    Public Class ATONewElement
    End Class
    Public Enum AxisLocation
        [Far]
        [Near]
    End Enum
    Public Enum BasicType
        [bool]
        [dbl]
        [dec]
        [dtm]
        [int]
        [lng]
        [str]
    End Enum
    Public Class BeamBlock
    End Class
    Public Enum BeamBlockType
        [CovariateModel]
        [DependentCovariateModel]
        [ITEMS_TABLE]
        [Labeling]
        [Response]
        [TABLEBlock]
    End Enum
    Public Class BeamClusteringModel
    End Class
    Public Class BeamFileRequest
    End Class
    Public Enum BeamFileType
        [Chart]
        [Spreadsheet]
    End Enum
    Public Class BeamScenarioModel
    End Class
    Public Enum BEng_ROWmode
        [avr__]
        [sgma]
    End Enum
    Public Enum BfinxTimeGran
        [unt]
    End Enum
    Public Enum BlkRowEnum
        [BlockValue]
    End Enum
    Public Class Block
    End Class
    Public Enum BlockFunctionEnum
        [Statistical]
        [Trend]
    End Enum
    Public Enum BlockStatisticalFunctionEnum
        [None]
    End Enum
    Public Class BlockStatisticalFunctionProperties
    End Class
    Public Class BlockStatisticalFunctionsEnablingProperties
    End Class
    Public Enum BlockSummaryEnum
        [Max]
        [Mean]
        [Min]
        [StdDev]
        [Sum]
        [Variance]
    End Enum
    Public Class BlockTypeCode
    End Class
    Public Enum BlockTypeEnum
        [Cube]
    End Enum
    Public Enum BlockUseCodes
        [BlockUseEntry]
        [BlockUseTotal]
    End Enum
    Public Enum BoardTypes
        [bul]
        [dat]
        [dbl]
        [dec]
        [int]
        [nbr]
    End Enum
    Public Class BreakType
    End Class
    Public Class CellInfo
    End Class
    Public Class CoreEntity
    End Class
    Public Class CoreLayout
    End Class
    Public Class CovariateCls
    End Class
    Public Class Cube
    End Class
    Public Enum CubeModeEnum
        [CubeMolap]
        [CubeRolap]
    End Enum
    Public Class CubeSize
    End Class
    Public Class CubesLoadedPeriodsType
    End Class
    Public Enum CubeSparsityLevel
        [Complete]
        [High]
        [MegaSparse]
        [None]
        [Partial]
        [TopBottom]
        [WholeCube]
    End Enum
    Public Class CubeVersion
    End Class
    Public Class CubeVersionCollection
    End Class
    Public Enum CubeVersioningLevel
        [Complete]
        [Cube]
        [Dimensional]
        [None]
        [VarOff]
        [VarOnD]
    End Enum
    Public Enum CubeVersionsCreationMode
        [AfterNone]
        [BeforeLast2]
        [BeforeLast3]
        [FullCreation]
        [None]
    End Enum
    Public Class DataDictionary
    End Class
    Public Enum DataTypeEnum
        [Alfanumeric]
        [Amount]
        [Attachment]
        [BinaryBoolean]
        [Date]
        [Datetime]
        [Floating]
        [Integer]
        [Num]
        [Percent]
        [Text]
        [Time]
    End Enum
    Public Enum DateIdxTypeEnum
        [Absolute]
        [Cardinal]
    End Enum
    Public Enum DBL_Engine
        [JOLLY1]
        [JOLLY2]
        [JOLLY3]
        [JOLLY4]
    End Enum
    Public Enum DDC_TypeS
        [PD_TypeC]
        [PD_TypeD]
        [PD_TypeI]
        [PD_TypeS]
    End Enum
    Public Enum DDvBAR
        [Bits]
        [G]
        [T1]
        [T3]
        [TC]
        [TD]
        [TI]
        [TS]
    End Enum
    Public Enum DdvsS
        [never]
    End Enum
    Public Class Dimension
    End Class
    Public Enum DIMtype
        [MANY_DVT2]
        [MANY_DVT4]
        [MANY_JOB]
        [MANY_STS]
    End Enum
    Public Class DynamicUserSelection
        Inherits Global.BoardSharedStructures.UserSelection
    End Class
    Public Enum e_BlkFunction
        [PeriodoPrec]
        [PeriodoSuFact]
    End Enum
    Public Class Element
    End Class
    Public Enum EngineBit
        [AllPers]
        [Alpha]
        [B11]
        [B12]
        [B13]
        [B14]
        [BAR5064]
        [BAR5064_INT]
        [BAR5128]
        [BAR5128_DEC]
        [BAR5128_INT]
        [BEng]
        [BIT064]
        [BMP]
        [BP5128]
        [BUDGET]
        [Bit096]
        [Bit1024]
        [Bit128]
        [Bit16384]
        [Bit2048]
        [Bit256]
        [Bit4096]
        [Bit512]
        [Bmd64_128]
        [BtDM]
        [C64]
        [CNJsDPY]
        [COSTS]
        [DB128]
        [DEN064]
        [DEN128]
        [DTB]
        [D_DBL]
        [Db5128]
        [Decimal]
        [DimEng1]
        [DimEng1T1]
        [DimEng1T2]
        [DimEng1T3]
        [DimEng1T4]
        [DimEng32]
        [DoubleRot]
        [E128]
        [E4]
        [E5]
        [E6]
        [E7]
        [EB1]
        [EB2]
        [EB3]
        [ENG200]
        [Eng128]
        [Engine128]
        [Engine16bit]
        [Engine32bit]
        [Engine48bit]
        [Engine64_Ref]
        [Engine64bit]
        [EngineBit128]
        [Engine_Empty]
        [Engine_JARR064]
        [Engine_JARR128]
        [Engine_JARR_TEN_MFMU]
        [Engine_JARR_TEN_MFSU]
        [Engine_JARR_TEN_SFMU]
        [Engine_JARR_TEN_SFSU]
        [FO128]
        [HBME]
        [HBMP]
        [HBMT]
        [HUGE]
        [J]
        [J00]
        [J064]
        [J128]
        [J1DT]
        [J2DT]
        [J3DT]
        [J4DT]
        [JAR5064]
        [JAR5064Bit]
        [JAR5128]
        [JAR5128Bit]
        [JAR5T1]
        [JAR5T1D]
        [JAR5T2]
        [JAR5T2D]
        [JAR5T3]
        [JAR5T3D]
        [JAR5T4]
        [JAR5T4D]
        [JCE]
        [JEngine1]
        [JEngine2]
        [JEngine3]
        [JEngine4]
        [JR1]
        [JR2]
        [JR3]
        [JR4]
        [JTB1]
        [JTB2]
        [JTB2_MAIN_VIEW]
        [JTB3]
        [JTB4]
        [Jarr128]
        [KO]
        [LGP]
        [Large64]
        [LockStatic]
        [Locks2vars]
        [M128]
        [M64]
        [MAP05TIMEL]
        [MAP05TIMEL2]
        [MAP05TIMEL3]
        [MAP05TIMEL4]
        [MODULAR_DAILY]
        [MODULAR_TENDAILY]
        [MODULAR_TENMONTHLY]
        [MODULAR_WEEKLY]
        [NUMdouble]
        [NotApplicable]
        [OneTwentyEight_bit]
        [Other]
        [Quadruple128]
        [SG128]
        [SIMD128]
        [SIMD64]
        [SessionADO]
        [SessionTSL]
        [T1]
        [T128]
        [T1D]
        [T2]
        [T2D]
        [T3]
        [T3D]
        [T4]
        [T4D]
        [TEN0]
        [TEN012]
        [TEN016]
        [TEN032]
        [TEN064]
        [TR128]
        [Ten]
        [Ten1]
        [Ten2]
        [Ten3]
        [Ten4]
        [TripleRot]
        [TwoEngine]
        [WFP_ACT]
        [WFP_PLAN]
        [X1]
        [X2]
        [X3]
        [X4]
        [_101_1D]
        [_101_2D]
        [_101_3D]
        [_101_4D]
        [_128]
        [b_128]
        [c1024]
        [c2048]
        [c4096]
        [c960]
        [dayONEup_35]
        [decimal128]
        [eBit128]
        [eBit256]
        [eBit32]
        [eBit64]
        [ent2D]
        [ent3D]
        [ent4D]
        [once32]
        [onekme1Wmth3_16]
        [onekme1_13]
        [reg32k]
        [reg64k]
        [singleRot]
    End Enum
    Public Class Entity
    End Class
    Public Class EntityBlock
        Inherits Global.BoardSharedStructures.Block
    End Class
    Public Enum EntityDisplay
        [CodeAndText]
        [CodeOnly]
        [Nothing]
        [TextOnly]
    End Enum
    Public Enum EntityIdentifier
        [Days]
        [Layouts]
        [LoadGroups]
        [Months]
        [Scenarios]
        [Semesters]
        [Trimesters]
        [Users]
        [Versions]
        [Years]
    End Enum
    Public Class ExecuteLayoutArgument
    End Class
    Public Class ExpressionBlock
        Inherits Global.BoardSharedStructures.Block
    End Class
    Public Enum FFsT
        [Date]
        [Integer]
        [Number]
        [alfa]
        [valuta]
    End Enum
    Public Class FilterParams
    End Class
    Public Class ForecastSeries
    End Class
    Public Class InfocubeBlock
        Inherits Global.BoardSharedStructures.Block
    End Class
    Public Class ItemProt
    End Class
    Public Class ItemType
    End Class
    Public Class KeyLightMonster
    End Class
    Public Class LabelArea
    End Class
    Public Class LayoutEntity
    End Class
    Public Class LayoutEntityByPage
        Inherits Global.BoardSharedStructures.LayoutEntity
    End Class
    Public Class LayoutEntityByPageComparer
    End Class
    Public Enum LayoutTypeEnum
        [RESULTS]
    End Enum
    Public Enum LayValuesEnum
        [Data]
    End Enum
    Public Class ListOfDictionariesKeysEnumerable(Of T0, T1)
    End Class
    Public Class ListOfDictionariesValuesEnumerable(Of T0, T1)
    End Class
    Public Enum LTVGenum
        [G]
        [L]
        [T]
        [V]
    End Enum
    Public Class MapModeEn
    End Class
    Public Enum ModelDataEnum
        [Past]
    End Enum
    Public Class NexelConfiguration
    End Class
    Public Class NormalizationPath
    End Class
    Public Class oCubeEst
    End Class
    Public Class oLayType
    End Class
    Public Class OutlierType
    End Class
    Public Enum PointAndClickMode
        [MultipleByLayoutDeepestEntity]
        [MultipleByTextTypeInfocubeRow]
        [None]
        [RuleByLayoutRowColumn]
    End Enum
    Public Class RankingBlock
        Inherits Global.BoardSharedStructures.Block
    End Class
    Public Class RecordRule
    End Class
    Public Class RowFormat
    End Class
    Public Class RuleBlock
        Inherits Global.BoardSharedStructures.Block
    End Class
    Public Class RuleElementType
    End Class
    Public Class RulElementType
    End Class
    Public Class RulesXmlList
    End Class
    Public Enum SamplingEnum
        [DAILY]
        [MONTHLY]
        [QUARTERLY]
        [UNKNOWN]
        [WEEKLY]
        [YEARLY]
    End Enum
    Public Class SelModeType
    End Class
    Public Class ServerFilters
    End Class
    Public Class SimpleCovariate
    End Class
    Public Class SimpleSeries
    End Class
    Public Class Sparsity
    End Class
    Public Class SparsityDetail
    End Class
    Public Class SparsityOperation
    End Class
    Public Class SpreadCellChangedClass
    End Class
    Public Class SpreadColAttribute
    End Class
    Public Class SpreadRowAttribute
    End Class
    Public Enum tenModeEnum
        [OfFlat]
    End Enum
    Public Enum TensorTypeEnum
        [Unspecified]
    End Enum
    Public Class TenutoCorrenteSrv
    End Class
    Public Enum TimeEnts
        [Bimonth]
        [Day]
        [FiscalYear]
        [Month]
        [Quarter]
        [Week]
        [Year]
    End Enum
    Public Enum TimeSeriesSpecialFunction
        [ByMovingAverage]
        [BySum]
    End Enum
    Public Class TimeYesCls
    End Class
    Public Enum TipBD
        [i_BIG]
        [i_BIT]
        [i_CHR]
        [i_DBL]
        [i_HI]
        [i_INT]
        [i_OBJ]
        [i_SNG]
        [i_T1]
        [i_T3]
    End Enum
    Public Class TipBlq
    End Class
    Public Enum TotalModeEnum
        [First]
        [Last]
        [Max]
        [Mean]
        [Min]
        [None]
        [StdDev]
        [Sum]
        [Variance]
    End Enum
    Public Enum TsSamplingEnum
        [Month]
        [NotDefined]
        [Quarter]
        [Semester]
        [Trimester]
        [Week]
        [Year]
    End Enum
    Public Enum TsTypeEnum
        [BaseLevelVariation]
        [SeasonalVariation]
        [TrendVariation]
    End Enum
    Public Enum TYPE_
        [JFILt_]
        [JFORM_]
        [JGRAF_]
        [JGRID_]
        [JINPT_]
        [JSPAR_]
        [JVAR_]
    End Enum
    Public Class TYPE_DBtblType
    End Class
    Public Enum TypeEnum
        [BIT]
        [DBL]
        [INT]
        [S64]
        [STR]
        [T1]
    End Enum
    Public Class UserSelection
    End Class
    Public Class UserSelectionElement
    End Class
    Public Class UserSelectionList
    End Class
    Public Enum UserSelectionMode
        [All]
        [ByCode]
        [Include]
        [Inherited]
        [Ins]
        [Mode1281888]
        [Neg]
        [Partial]
        [Single]
        [Standard]
        [Strict]
        [add]
    End Enum
    Public Class UtiRecType
    End Class
    Public Enum VarianceModeEnum
        [AddictablePeriods]
        [AmountAtHome]
        [BaseLine]
        [Bias]
        [Change_day]
        [Change_hour]
        [Change_minute]
        [Change_month]
        [Change_quarter]
        [Change_tenday]
        [Change_week]
        [Change_year]
        [Complete]
        [DYNAMIC_LOCK]
        [DYNAMIC_ROT]
        [Delta]
        [FIX_SHIFT]
        [FLX_SHIFT]
        [MasterBase]
        [None]
        [Previous]
        [RealBase]
        [STD_ROT]
        [SystemVariance]
        [TimedBegin]
        [USINGAlone]
        [Uninitialized]
        [VAC_SHIFT_TIME]
        [Variations_First]
        [aBASE]
        [normal]
    End Enum
    Public Enum VarTypeEnum
        [avTypeNumeric]
        [avTypeStaticVirtNumeric]
        [avTypeStaticVirtText]
        [avTypeVirtNumeric]
        [avTypeVirtText]
    End Enum
    Public Enum VarValTypeENUM
        [boolVal]
        [numVal]
        [strVal]
    End Enum
    Public Enum VERsDIMs
        [COS5T1]
        [COS5T1ap]
        [COS5T1bp]
        [COS5T1d]
        [WFP5TBBp]
        [WFP5TBMlcf]
        [WFP5TBSp]
    End Enum
    Public Class VS_TSL_PackageCls
    End Class
    Public Class XYBubbleSeries
    End Class
    Public Class XYPlotArea
    End Class
End Namespace
Namespace Global.BoardSharedStructures.DBManagement
    Public Class DB_Group
    End Class
    Public Class DBManager_TimeProperties
    End Class
End Namespace
Namespace Global.BoardSharedStructures.TYPES_Layout
    Public Enum LAYOUT_blockTipo
        [BTP_NORMAL]
    End Enum
End Namespace
