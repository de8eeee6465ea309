Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' What a data-read field carries. The BRD* members are the protocol field kinds; the other
    ''' names are the same kinds under the names used by generated protocols (Code, Des, Val) and
    ''' by the .cfg layout files (Code/CodeEntity, Descriptor/DescEntity, Date/DateEntity,
    ''' Value/CubeEntity), so each pair compares equal.
    ''' </summary>
    Public Enum DBManagerDataReaderFieldTypeEnum
        BRDNN = 0
        BRDCD = 1
        BRDDS = 2
        BRDDT = 3
        BRDHY = 4
        BRDMR = 5
        Code = BRDCD
        CodeEntity = BRDCD
        Des = BRDDS
        Descriptor = BRDDS
        DescEntity = BRDDS
        [Date] = BRDDT
        DateEntity = BRDDT
        Val = BRDHY
        Value = BRDHY
        CubeEntity = BRDHY
    End Enum

    ''' <summary>
    ''' How a data-read field feeds its target: entity modes (NONE, APPEND, REPLACE) and the
    ''' source of an SQL field (Table, Constant, Expression).
    ''' </summary>
    Public Enum DBManagerReadTypeEnum
        NONE = 0
        APPEND = 1
        REPLACE = 2
        Table = 3
        Constant = 4
        Expression = 5
    End Enum

    ''' <summary>How a data read treats the cells it writes.</summary>
    Public Enum DataReadModeEnum
        Incremental = 0
        Replace = 1
        Merge = 2
    End Enum

    ''' <summary>
    ''' Kinds of relational source, as stored in a connection's RDBMS type byte. Values above 50
    ''' are OLAP sources read through MDX.
    ''' </summary>
    Public Enum RDBMSType As Byte
        Informix = 4
        CSV = 6
        MySql = 7
        Oracle = 8
    End Enum

    ''' <summary>Editor of a layout column; the values are the cube type codes of text, list and date.</summary>
    Public Enum ColumnTypeEnum
        TextBox = 5
        ComboBox = 6
        DateTimePicker = 7
    End Enum

    ''' <summary>How the selection of an entity is sent: by list, by removed items or by bitmap.</summary>
    Public Enum FiltersTypeEnum
        NotFiltered = 0
        TotalyFiltered = 1
        HideAll = 2
        IdxListUse = 3
        IdxListRemoveItems = 4
        BitListUse = 5
    End Enum

    ''' <summary>What a click on a pager entity asks for.</summary>
    Public Enum PagerActionEnum
        None = 0
        KeepCrossSparsity = 1
    End Enum

End Namespace
