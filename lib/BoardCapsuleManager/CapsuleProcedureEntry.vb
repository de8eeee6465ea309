Imports System.Runtime.Serialization

Namespace Global.BoardCapsuleManager

    ''' <summary>An impact-analysis hit in a procedure stored in a capsule.</summary>
    <Serializable()>
    <DataContract()>
    Public Class CapsuleProcedureEntry
        Inherits Global.BoardSharedStructures.ImpactAnalysisEntry

        <DataMember()>
        Public Property CapsulePath As String
        <DataMember()>
        Public Property ProcedureName As String
        <DataMember()>
        Public Property ProcedureDescription As String
        <DataMember()>
        Public Property Details As String
    End Class

End Namespace
