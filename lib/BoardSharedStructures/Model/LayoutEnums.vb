Namespace Global.BoardSharedStructures

    ' The display codes of RGB_00.NE0DisplayRC: 1 description, 2 code and description, 3 code.
    Public Enum EntityDisplay
        [Nothing] = 0
        CodeOnly = 3
        TextOnly = 1
        CodeAndText = 2
    End Enum

    Public Enum PointAndClickMode
        None = 0
        RuleByLayoutRowColumn = 1
        MultipleByLayoutDeepestEntity = 2
        MultipleByTextTypeInfocubeRow = 3
    End Enum

    ''' <summary>Total of a block: the engine turns every mode but None, First and Last into a summary function.</summary>
    Public Enum TotalModeEnum
        None = 0
        Sum = 1
        Mean = 2
        StdDev = 3
        Max = 4
        Min = 5
        Variance = 6
        First = 7
        Last = 8
    End Enum

    ''' <summary>Summary function of a block (TYPES_Layout.BLOCKtype.SummaryFunction).</summary>
    Public Enum BlockSummaryEnum
        Sum = 1
        Mean = 2
        StdDev = 3
        Max = 4
        Min = 5
        Variance = 6
    End Enum

    ''' <summary>
    ''' Block function of a layout block (TYPES_Layout.BLOCKtype.BlockFunction: 0 raw values,
    ''' 1 sum, 2 average, 3 standard deviation, 4 max, 5 min); the analytical kinds follow.
    ''' </summary>
    Public Enum BlockFunctionEnum
        Statistical = 100 ' Lay_Rga2.NBuffer_3for064, Lay_Rga2.NBuf_ALL and Lay_Rga5ten.NBuffer_3 test BlockFunction = 100
        ' The time-series IDs (15000 to 15300) are forecast by Frcst_Do_IdsiARX, which runs only for
        ' BlockFunction 200 (src/Lay_Fct.vb, src/BLK_00.vb).
        Trend = 200
    End Enum

    Public Enum BlockStatisticalFunctionEnum
        None = 0
    End Enum

    ''' <summary>Row and column cell kinds sent with a layout: label, total, value, group.</summary>
    Public Enum LTVGenum
        L = 0
        T = 1
        V = 2
        G = 3
    End Enum

    Public Enum VarTypeEnum
        avTypeNumeric = 0
        avTypeVirtNumeric = 1
        avTypeStaticVirtNumeric = 2
        avTypeVirtText = 3
        avTypeStaticVirtText = 4
    End Enum

    Public Enum UserSelectionMode
        Standard = 0
        [Single] = 1
        [Include] = 2
        Neg = 3
        Inherited = 4
        ByCode = 5
        All = 6
        Ins = 7
        [Strict] = 8
        [Partial] = 9
        add = 10
        Mode1281888 = 11
        Keep = 12
    End Enum

    ''' <summary>
    ''' Entities a data reader field can name besides the database's own: the time entities by
    ''' their idx (the DDe slots a database is created with, see TimeEnts), the others below 0
    ''' so that they never match an entity of the database.
    ''' </summary>
    Public Enum EntityIdentifier
        Months = 1
        Trimesters = 3
        Semesters = 4
        Years = 6
        Days = 7
        Versions = -1
        Scenarios = -2
        LoadGroups = -3
        Layouts = -4
        Users = -5
    End Enum

    ''' <summary>Positions (DDe slots) of the time entities that every database is created with.</summary>
    Public Enum TimeEnts
        Month = 1
        Bimonth = 2
        Quarter = 3
        Year = 6
        Day = 7
        Week = 8
        FiscalYear = 10
    End Enum

    Public Enum DateIdxTypeEnum
        Absolute = 0
        Cardinal = 1
    End Enum

    Public Enum TensorTypeEnum
        Unspecified = 0
    End Enum

    ' A block's Function as src/Lay_Rga2.NBuffer_3_128.vb, Lay_Rga2.NBuffer_3_064.vb and Lay_Rga2.NBuffer_3for064.vb switch on it: 6 the latest period found, 100 the moving average.
    Public Enum TimeSeriesSpecialFunction
        BySum = 6
        ByMovingAverage = 100
    End Enum

    ' DDv.typ as NBuffer_3for (src/Lay_Rga2.NBuffer_3for128.vb) switches on it: bool the S list (1), dec D (2), int I (3), dbl C (4), str T1 (5), dtm G (7), lng T3 (8).
    Public Enum BasicType
        str = 5
        int = 3
        lng = 8
        dbl = 4
        dec = 2
        bool = 1
        dtm = 7
    End Enum

    ' DDv.typ as TYPES_DB.BAR5Types (BAR5TENtypeMAP) switches on it: nbr 1 Single, dbl 2, int 3, dec 4 (Double store), bul 5 text, dat 7 date.
    Public Enum BoardTypes
        nbr = 1
        int = 3
        dbl = 2
        dec = 4
        bul = 5
        dat = 7
    End Enum

    ' DDv.typ as Lay_Rga5ten.NBuf_MAY_TEN switches on it: STR tenVals_S (1), DBL and S64 tenVals_D (2, 4), INT tenVals_I (3), T1 (5), BIT tenVals_G (7).
    Public Enum TypeEnum
        INT = 3
        DBL = 2
        S64 = 4
        STR = 1
        T1 = 5
        BIT = 7
    End Enum

    Public Enum VarValTypeENUM
        numVal = 0
        strVal = 1
        boolVal = 2
    End Enum

End Namespace
