Imports System.Xml.Serialization

Namespace Global.BoardSharedStructures.Z_Users.FOREIGN_QUERY

    ''' <summary>A query of a fast-track set-up.</summary>
    <Serializable()>
    <XmlInclude(GetType(SqlQuery))>
    Public Class Query
        Public QueryTitle As String
    End Class

    ''' <summary>What a fast-track query field becomes in the database.</summary>
    Public Enum FieldType
        None = 0
        Entity = 1
        Description = 2
        [Date] = 3
        Measure = 4
    End Enum

    ''' <summary>
    ''' An SQL query of a fast-track set-up: its statement, its connection, its fields and the
    ''' cube and protocols made from it.
    ''' </summary>
    <Serializable()>
    Public Class SqlQuery
        Inherits Query

        Public Connection As ProtocolConnection
        Public SQLCommand As String
        Public Fields As New List(Of SQLField)
        Public Settings As New SqlQuerySettings
        Public IsMeasure As Boolean
        Public CubeDataType As DataTypeEnum
        Public CubeMode As CubeModeEnum
        Public VersionsCount As Short
        Public ProtocolIdxMOLAP As Integer
        Public ProtocolIdxROLAP As Integer
    End Class

    ''' <summary>How a fast-track query is loaded and how its cube is built.</summary>
    <Serializable()>
    Public Class SqlQuerySettings
        Public CreateHierarchies As Boolean
        Public SampleMode As Boolean
        Public SampleTopNr As Integer
        Public AggregatedVersions As CubeVersionsCreationMode
        Public MaxItemNrMultiplier As Double
        Public SparsityUpperLimit As Double
    End Class

    ''' <summary>A field of a fast-track SQL query and the entity or cube it maps to.</summary>
    <Serializable()>
    Public Class SQLField
        Public FieldName As String
        Public AsName As String
        Public FieldType As FieldType
        Public Mode As Integer
        Public Idx As Integer
        Public IsRolap As Boolean
        Public RolapProtocolIdx As Integer
        Public SQLLib As String
        Public SQLTable As String
        Public SQLfield As String
        Public SQLExpB As String
    End Class

End Namespace
