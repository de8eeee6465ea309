Namespace Global.BoardSharedStructures

    ''' <summary>A database object (entity, cube or selector) by kind and index; equal when both match.</summary>
    <Serializable()>
    Public Class DataBaseItem
        Implements IEquatable(Of DataBaseItem)

        Public Idx As Integer
        Public ItemType As DBItemTypeEnum

        Public Overloads Function Equals(ByVal other As DataBaseItem) As Boolean Implements IEquatable(Of DataBaseItem).Equals
            Return other IsNot Nothing AndAlso other.Idx = Idx AndAlso other.ItemType = ItemType
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return Equals(TryCast(obj, DataBaseItem))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Idx * 31 + CInt(ItemType)
        End Function
    End Class

    ''' <summary>Something that uses a database object: a screen or a procedure.</summary>
    <Serializable()>
    Public MustInherit Class ImpactAnalysisEntry
    End Class

    ''' <summary>A capsule screen that uses the object.</summary>
    <Serializable()>
    Public Class ScreenEntry
        Inherits ImpactAnalysisEntry

        Public CapsulePath As String
        Public ScreenID As Guid
        Public ScreenName As String
    End Class

    ''' <summary>A database procedure that uses the object.</summary>
    <Serializable()>
    Public Class DatabaseProcedureEntry
        Inherits ImpactAnalysisEntry

        Public DatabaseName As String
        Public ProcedureName As String
        Public ProcedureDescription As String
        Public Details As String
    End Class

End Namespace
