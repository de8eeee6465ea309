Namespace Global.BoardSharedStructures.TYPES_Layout

    ''' <summary>BLOCKtype.tipo of a layout block; 1 is a plain table block.</summary>
    Public Enum LAYOUT_blockTipo
        BTP_NORMAL = 1
    End Enum

End Namespace
