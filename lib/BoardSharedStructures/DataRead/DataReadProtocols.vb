' Holds a database's data-read protocols in one list, with their groups kept in a separate list
' for each protocol kind.
Imports BoardSharedStructures.DBManagement

Namespace Global.BoardSharedStructures

    ''' <summary>The protocols of a database and their groups, by kind.</summary>
    <Serializable()>
    Public Class DataReadProtocols
        Public ASCIIGroups As New List(Of DB_Group)
        Public ODBCGroups As New List(Of DB_Group)
        Public SAPGroups As New List(Of DB_Group)
        Public ConnectorGroups As New List(Of DB_Group)
        Public DrillThroughGroups As New List(Of DB_Group)
        ''' <summary>
        ''' Items can be any DataReadProtocol subclass, so each protocol's kind comes from its type.
        ''' </summary>
        Public Protocols As New List(Of DataReadProtocol)
    End Class

End Namespace
