' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BoardUtilities
    Public Enum AlignDirection
        [DataDown]
        [Left]
    End Enum
    Public Class AndOr
    End Class
    Public Class AscDesc
    End Class
    Public Enum CodeDesc
        [Both]
        [Code]
        [DescriptionOnly]
        [NoDescNoCode]
    End Enum
    Public Enum DataReadProtocolType
        [Beam]
        [DataImport]
        [DrillThrough]
        [Entities]
        [EntityDependents]
        [File]
        [ODBC]
        [ROLAP]
        [SAPconnector]
        [Sap]
        [Services]
        [Text]
    End Enum
    Public Enum DBActionEnum
        [Add]
        [Clear]
        [Delete]
        [Edit]
        [Insert]
        [Modified]
        [NoAction]
        [Remove]
        [Update]
    End Enum
    Public Class Declarations
    End Class
    Public Enum DimTimeDef
        [year]
    End Enum
    Public Enum DisplayEnum
        [Both]
    End Enum
    Public Class DREAD
    End Class
    Public Enum DTYPE
        [ALFA]
        [CURRENCY]
        [DATA]
        [DECIMAL]
        [NUMBER]
        [PERC]
    End Enum
    Public Enum DynabarPeriodOptionsEnum
        [Undefined]
    End Enum
    Public Enum EntityGroup
        [ByPage]
        [Column]
        [Page]
        [Row]
    End Enum
    Public Enum FisDataTypeEnum
        [tipB]
        [tipC]
        [tipD]
        [tipG]
        [tipI]
        [tipS]
        [tipT1]
    End Enum
    Public Class FUN_CODE
    End Class
    Public Class HorizontalAlign
    End Class
    Public Class Lay_Pyear
    End Class
    Public Class LAY_useIt
    End Class
    Public Enum LayoutBlockType
        [RelativeDataBlock]
        [RelativeTimeBlock]
    End Enum
    Public Enum PageSize
        [Large]
        [Medium]
        [Small]
    End Enum
    Public Class ProfileActions
    End Class
    Public Enum RamBoosterLevel
        [RamboostLargeMatrix]
        [RamboostSmallMatrix]
        [WithoutRamboosting]
    End Enum
    Public Enum SavingPolicyEnum
        [ByNumber]
        [ByTimer]
        [DBsOnDisk]
        [DetachFacts]
        [DoNotSave]
        [FaultTolerant]
        [FullInMemory]
        [Immediate]
        [KLSonRAM]
        [Lazy]
        [NoData]
        [OnExternEvent]
        [Punctual]
        [StmEnd]
        [Threaded]
        [ePrevalent]
    End Enum
    Public Enum SearchOption
        [Contains]
        [NoEmptyBoth]
        [NoEmptyCode]
        [NoEmptySearch]
    End Enum
    Public Enum SortByEnum
        [DefinitionASC]
    End Enum
    Public Enum SparseModeEnum
        [Undefined]
    End Enum
    Public Enum TypeOfFieldEnum
        [AAAA_stringvalue]
        [BLOB_stringvalue]
        [CHECK_doublevalue]
        [CURR_doublevalue]
        [DATEtime_datetimevalue]
        [DESC_stringvalue]
        [UBYT_integervalue]
    End Enum
End Namespace
Namespace Global.BoardUtilities.WcfExceptionManagement
End Namespace
