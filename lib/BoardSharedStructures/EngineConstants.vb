Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' Constants and small enums that the engine uses unqualified for the codes of its own Short
    ''' fields: cube storage kinds (DDv.typ), tensor engines (DDv.EngineBit, DDj.EngineBit),
    ''' client block kinds (BLOCKtype.tipo) and the like. Values are those the engine stores and
    ''' compares with.
    ''' </summary>
    Public Module EngineConstants

#Region "Cube storage kinds (DDv.typ)"
        ' One per BAR5 list: S, D, I, C (coefficients kept times 10000), T1 (text and coloured
        ' text share it), G (dates) and T3.
        Public Const DB_Simple As Short = 1
        Public Const DB_Double As Short = 2
        Public Const DB_Integer As Short = 3
        Public Const DB_Coeffs100 As Short = 4
        Public Const DB_T1 As Short = 5
        Public Const DB_ColorTxt As Short = 6
        Public Const DB_datetime As Short = 7
        Public Const DB_char As Short = 8

        ''' <summary>DDv.typ seen as a kind of value.</summary>
        Public Enum eVarType As Short
            PercNumber = 4
            Tlt = 4
            AlfaNumerical = 5
            Data = 7
        End Enum

        ''' <summary>DDv.typ of a cube read from or written to an SQL table.</summary>
        Public Enum eBoardDataType As Short
            [CHAR] = 5
            MEMO = 6
            DATE_ = 7
            CPWD = 8
        End Enum

        ''' <summary>DDv.typ of a cube as a job's assembling pass sees it.</summary>
        Public Enum DTypeENUM As Short
            Alfa = 1
            Float = 2
            [Integer] = 3
            CurrenC = 4
        End Enum
#End Region

#Region "Tensor engines (EngineBit)"
        ' The sparse engine keeps its values in the tenVals lists (EngineBit 10, as the engine's
        ' K_MAX_ITEMS_NOT_SPARSE); the point engines keep pages in tenHBMP and find a cell through
        ' the join's JAR5T1Ds to JAR5T4Ds (EngineBit 11 to 14, one to four trailing indexes).
        Public Const ENG_SPARSE As EngineBit = EngineBit.LockStatic
        Public Const ENG_SPARSE_Y As EngineBit = EngineBit.LockStatic
        Public Const ENG_POINT As EngineBit = EngineBit.JAR5T1
        Public Const ENG_POINT_SNGL As EngineBit = EngineBit.JAR5T2
        Public Const ENG_POINT_MULT As EngineBit = EngineBit.JAR5T3
        Public Const ENG_POINT_HYPER As EngineBit = EngineBit.JAR5T4

        Public Const T5_BT_DEF As EngineBit = ENG_SPARSE
        Public Const T1_BT_DIM4 As EngineBit = EngineBit.JAR5T1
        Public Const T2_BT_DIM4 As EngineBit = EngineBit.JAR5T2
        Public Const T3_BT_DIM4 As EngineBit = EngineBit.JAR5T3
        Public Const T4_BT_DIM4 As EngineBit = EngineBit.JAR5T4

        Public Const oBoardSingle As EngineBit = EngineBit.JAR5T1
        Public Const oBoard64 As EngineBit = EngineBit.JAR5T2
        Public Const oBoard96 As EngineBit = EngineBit.JAR5T3
        Public Const oBoard128 As EngineBit = EngineBit.JAR5T4

        ''' <summary>DDv.tenMode: 0 is a plain cube, computed on the whole-model dictionaries.</summary>
        Public Enum eTenMode As Short
            Main = 0
        End Enum

        ''' <summary>DDv.tenMode as a job sees it: 0 is a cube without tensor maps.</summary>
        Public Enum oJobMode As Short
            None = 0
        End Enum
#End Region

#Region "Layout blocks"
        ' BLOCKtype.tipo of a block sent by the client: cube, formula, function (ranking), rule,
        ' expression and entity. An expression block is turned into a formula block.
        Public Const T_INFOCUBE As Short = 1
        Public Const T_ALGO As Short = 2
        Public Const T_RANKING As Short = 3
        Public Const T_RULE As Short = 4
        Public Const T_EXPRESSION As Short = 5
        Public Const T_DIMENSION As Short = 6

        ''' <summary>BLOCKtype.BlockFunction: 100 computes the block's statistics.</summary>
        Public Enum eBlockFunction As Short
            AnalyticalOperation = 100
        End Enum

        ''' <summary>LayPropsType.ROWmode of a block: rows by time member (NEB) or by join (NEJ).</summary>
        Public Enum eRowMode As Short
            TimeDDE = 0
            ExtendedCNJ = 2
        End Enum
#End Region

#Region "Cubes and selections"
        ''' <summary>DDv.prot: 0 is a cube not read by a protocol.</summary>
        Public Enum eProtType As Short
            None = 0
        End Enum

        ''' <summary>Version of the cubes a flow extracts: 0 is every cube.</summary>
        Public Enum flwMODEnum
            PPG = 0
        End Enum

        ''' <summary>SelectionType.SelMode: 1 intersects the selection steps.</summary>
        Public Enum SelMode As Short
            smOverall = 1
        End Enum
#End Region

    End Module

End Namespace
