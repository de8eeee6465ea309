' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BoardSharedStructures
    Public Class ADODB
    End Class
    Public Class Application
    End Class
    Public Class AsciiDataReadField
    End Class
    Public Class AsciiDataReadProtocol
        Inherits Global.BoardSharedStructures.DataReadProtocol
    End Class
    Public Class BoardConnectorAdapter
    End Class
    Public Class BoardConnectorConnection
    End Class
    Public Class BoardConnectorField
    End Class
    Public Class BoardConnectorQuery
    End Class
    Public Class BoardConnectorQueryMetaData
    End Class
    Public Class BoardConnectorRepositoryMetadata
    End Class
    Public Class BoardConnectorStreamReaderCallback
    End Class
    Public Class BoardConnectorTable
    End Class
    Public Enum ColumnTypeEnum
        [ComboBox]
        [DateTimePicker]
        [TextBox]
    End Enum
    Public Class CSVParseFileResponse
    End Class
    Public Class DataReaderFile
    End Class
    Public Enum DataReadModeEnum
        [Incremental]
        [Merge]
        [Replace]
    End Enum
    Public Class DataReadProtocol
    End Class
    Public Class DataReadProtocols
    End Class
    Public Class DataReadSqlTablesResponse
    End Class
    Public Enum DBManagerDataReaderFieldTypeEnum
        [BRDCD]
        [BRDDS]
        [BRDDT]
        [BRDHY]
        [BRDMR]
        [BRDNN]
        [Code]
        [CodeEntity]
        [CubeEntity]
        [Date]
        [DateEntity]
        [Des]
        [DescEntity]
        [Descriptor]
        [Val]
        [Value]
    End Enum
    Public Enum DBManagerReadTypeEnum
        [APPEND]
        [Constant]
        [Expression]
        [NONE]
        [REPLACE]
        [Table]
    End Enum
    Public Class DrillThroughDataReadProtocol
        Inherits Global.BoardSharedStructures.DataReadProtocol
    End Class
    Public Class ETLFormula
    End Class
    Public Enum FiltersTypeEnum
        [BitListUse]
        [HideAll]
        [IdxListRemoveItems]
        [IdxListUse]
        [NotFiltered]
        [TotalyFiltered]
    End Enum
    Public Class ODBCDataReadField
        Inherits Global.BoardSharedStructures.ROLAPDataReadField
    End Class
    Public Class ODBCDataReadProtocol
        Inherits Global.BoardSharedStructures.ROLAPDataReadProtocol
    End Class
    Public Enum PagerActionEnum
        [KeepCrossSparsity]
        [None]
    End Enum
    Public Class ParseFileResponse
    End Class
    Public Class PreconfiguredField
    End Class
    Public Class ProtocolConnection
    End Class
    Public Enum RDBMSType
        [CSV]
        [Informix]
        [MySql]
        [Oracle]
    End Enum
    Public Class ROLAPDataReadField
    End Class
    Public Class ROLAPDataReadProtocol
    End Class
    Public Class SAPQueryMetaData
    End Class
    Public Class SAPRepositoryMetadata
    End Class
    Public Class SAPUtils
    End Class
    Public Class SQLField
    End Class
    Public Class SqlJoin
    End Class
    Public Class TheobaldConnection
    End Class
End Namespace
Namespace Global.BoardSharedStructures.FastTrack
    Public Class FastTrackConfiguration
    End Class
End Namespace
Namespace Global.BoardSharedStructures.Z_Users.FOREIGN_QUERY
    Public Class Query
    End Class
    Public Class SqlQuery
        Inherits Global.BoardSharedStructures.Z_Users.FOREIGN_QUERY.Query
    End Class
End Namespace
