Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' Sparsity of a cube. The levels rise with sparsity: the engine caps a cube of up to four
    ''' dimensions at 1 (TopBottom) with Math.Min(1, level).
    ''' </summary>
    Public Enum CubeSparsityLevel
        None = 0
        TopBottom = 1
        MegaSparse = 2
        WholeCube = 3
        Complete = 4
        [Partial] = 5
        High = 6
    End Enum

    Public Enum CubeVersioningLevel
        None = 0
        VarOff = 1
        VarOnD = 2
        Complete = 3
        Cube = 4
        Dimensional = 5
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
    ''' definition (BEng_DB.BDB_VrbDfn writes CByte(DataType)): 1 integer, 2 floating, 3 long,
    ''' 4 currency amounts (scaled by 10000), 5 text, 7 date, 8 attachment (BLOB).
    ''' </summary>
    Public Enum DataTypeEnum
        BinaryBoolean = 0
        [Integer] = 1
        Floating = 2
        Num = 3
        Amount = 4
        Text = 5
        Alfanumeric = 6
        [Date] = 7
        Attachment = 8
        Percent = 9
        Datetime = 11
        Time = 12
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
        BaseLine = 3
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
