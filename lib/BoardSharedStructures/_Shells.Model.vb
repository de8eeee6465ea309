' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BoardSharedStructures
    Public Enum BlockTypeEnum
        [Cube]
    End Enum
    Public Class oLayType
    End Class
End Namespace
