' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BoardDBConnection
    Public Class BoardDBConnectionFactory
    End Class
    Public Class FactoryRDBMS
    End Class
    Public Class Layout_XwXSaveFlags
    End Class
    Public Enum RDBMSTypes
        [Invalid]
        [Sqlite]
    End Enum
    Public Class TransactionalDataSetPager
    End Class
End Namespace
