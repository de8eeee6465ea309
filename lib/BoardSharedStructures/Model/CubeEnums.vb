Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' Sparsity of a cube. The levels rise with sparsity: the engine caps a cube of up to four
    ''' dimensions at 1 (TopBottom) with Math.Min(1, level). The names the engine reads back from
    ''' a big-data cube's tenMode (COMMON_TYPES_D: Complete, Partial, High) stand for the levels
    ''' Net_Database.DTB_CubeDefine turns into that tenMode (None, TopBottom, MegaSparse); Valet's
    ''' WholeCube is defined with tenMode 1 or 3, TopBottom's.
    ''' </summary>
    Public Enum CubeSparsityLevel
        None = 0
        TopBottom = 1
        MegaSparse = 2
        WholeCube = TopBottom
        Complete = None
        [Partial] = TopBottom
        High = MegaSparse
    End Enum

    ''' <summary>
    ''' Versioning of a big-data cube. COMMON_TYPES_D reads None and Complete back for the tenModes
    ''' that DTB_CubeDefine makes of VarOff and VarOnD; Valet defines Cube with tenMode 1 (VarOff)
    ''' and Dimensional with tenMode 3 (VarOnD).
    ''' </summary>
    Public Enum CubeVersioningLevel
        None = 0
        VarOff = None
        VarOnD = 2
        Complete = VarOnD
        Cube = VarOff
        Dimensional = VarOnD
    End Enum

    ''' <summary>
    ''' How versions are created for a new cube: each mode includes the ones below it
    ''' (NetDatabase.CubeVersionsAutoDo tests Vmode >= BeforeLast2, >= BeforeLast3, >= AfterNone).
    ''' </summary>
    Public Enum CubeVersionsCreationMode
        None = 0
        BeforeLast2 = 1
        BeforeLast3 = 2
        AfterNone = 3
        FullCreation = 4
    End Enum

    Public Enum CubeModeEnum
        CubeMolap = 0
        CubeRolap = 1
    End Enum

    ''' <summary>
    ''' Data type of a cube. The value is the engine's type code, stored as is in the database
    ''' definition (BEng_DB.BDB_VrbDfn writes CByte(DataType)): 1 single, 2 floating, 3 integer,
    ''' 4 currency amounts (scaled by 10000), 5 text, 7 date, 8 attachment (BLOB). ClusterModule
    ''' switches DDv.typ on these names: Alfanumeric the Single pages (1), Floating and Percent the
    ''' Double pages (2, 4), Integer the Integer pages (3), Time the text pages (5), Datetime the
    ''' date pages (7).
    ''' </summary>
    Public Enum DataTypeEnum
        BinaryBoolean = 0
        [Integer] = 3 ' ClusterModule: BAR5TENpageTypeI
        Floating = 2
        Num = 3
        Amount = 4
        Text = 5
        Alfanumeric = 1 ' ClusterModule: BAR5TENpageTypeS
        [Date] = 7
        Attachment = 8
        Percent = 4 ' ClusterModule: BAR5TENpageTypeD, as Floating
        Datetime = 7 ' ClusterModule: BAR5TENpageTypeG
        Time = 5 ' ClusterModule: BAR5TENpageTypeT1
    End Enum

    ''' <summary>
    ''' Variance (versioning) modes of a cube. The database stores a cube's modes as the first
    ''' letters of their names; 0 is no variance, and the timed modes follow TimedBegin.
    ''' </summary>
    Public Enum VarianceModeEnum
        Uninitialized = -1
        None = 0
        normal = 0
        Delta = 1
        Previous = 2
        ''' <summary>The cube's main store: the plain mode of a block (DDvType.IsEmpty and GetNrRec, src/TYPES_DB.DDvBAR5Access.vb, read the main store only for BaseLine).</summary>
        BaseLine = 0
        RealBase = 4
        MasterBase = 5
        aBASE = 6
        Bias = 7
        AmountAtHome = 8
        AddictablePeriods = 9
        SystemVariance = 10
        USINGAlone = 11
        Complete = 12
        Variations_First = 13
        FIX_SHIFT = 14
        FLX_SHIFT = 15
        VAC_SHIFT_TIME = 16
        STD_ROT = 17
        DYNAMIC_ROT = 18
        DYNAMIC_LOCK = 19
        TimedBegin = 100
        Change_minute = 101
        Change_hour = 102
        Change_day = 103
        Change_tenday = 104
        Change_week = 105
        Change_month = 106
        Change_quarter = 107
        Change_year = 108
    End Enum

End Namespace
