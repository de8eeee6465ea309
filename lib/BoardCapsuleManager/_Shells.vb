' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BoardCapsuleManager
    Public Class BoardCapsuleManager
    End Class
    Public Class Capsule
    End Class
    Public Class CapsuleContentFileInfo
    End Class
    Public Class CapsuleContentRequest
    End Class
    Public Class CapsuleFileInfo
    End Class
    Public Class CapsuleFileRequest
    End Class
    Public Class CapsuleGlobalizationUtils
    End Class
    Public Class CapsuleProcedureEntry
        Inherits Global.BoardSharedStructures.ImpactAnalysisEntry
    End Class
    Public Class CapsuleTileProperties
    End Class
    Public Class CapsuleUserPropertiesShared
    End Class
    Public Class EntryNotFoundException
        Inherits Exception
    End Class
    Public Class RenameDatabaseName
    End Class
    Public Class Zipper
    End Class
End Namespace
