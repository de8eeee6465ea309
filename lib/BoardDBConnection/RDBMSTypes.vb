Namespace Global.BoardDBConnection

    ''' <summary>
    ''' Kinds of relational source, as stored in a connection's RDBMS type byte (0 while not yet
    ''' known).
    ''' </summary>
    Public Enum RDBMSTypes As Byte
        Invalid = 0
        Sqlite = 9
    End Enum

    ''' <summary>Relational sources that need their own handling, by RDBMS type byte.</summary>
    Public Enum eRDBMS As Byte
        Informix7 = 4
        Oracle = 8
    End Enum

    ''' <summary>Where a layout block keeps the values entered in it (block UseIt).</summary>
    Public Enum Layout_XwXSaveFlags As Short
        ''' <summary>Entered values are written back to the block's external table.</summary>
        SaveOnFile = 4
    End Enum

End Namespace
