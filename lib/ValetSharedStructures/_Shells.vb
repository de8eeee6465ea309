' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.ValetSharedStructures
    Public Class ValetMethods
    End Class
End Namespace
Namespace Global.ValetSharedStructures.TYPES_VLT
    Public Enum ColTypeEnum
        [ColCube]
        [ColDesc]
        [ColEnt]
        [ColNeutral]
        [ColSet]
    End Enum
    Public Enum ColTypeTimeEnum
        [ColTypeTimeDATE]
        [ColTypeTimeMONTH]
        [ColTypeTimeYEAR]
    End Enum
    Public Class ValetClass
    End Class
    Public Class ValetColsParamsClass
    End Class
    Public Class ValetCurrentQuerySQLClass
    End Class
    Public Class ValetDtbStandardParamsClass
    End Class
    Public Class ValetFiltersClass
    End Class
    Public Class ValetParamsClass
        Inherits Global.ValetSharedStructures.TYPES_VLT.ValetClass
    End Class
End Namespace
