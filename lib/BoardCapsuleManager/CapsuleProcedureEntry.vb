Namespace Global.BoardCapsuleManager

    ''' <summary>An impact-analysis hit in a procedure stored in a capsule.</summary>
    <Serializable()>
    Public Class CapsuleProcedureEntry
        Inherits Global.BoardSharedStructures.ImpactAnalysisEntry

        Public Property CapsulePath As String
        Public Property ProcedureName As String
        Public Property ProcedureDescription As String
        Public Property Details As String
    End Class

End Namespace
