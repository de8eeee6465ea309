Namespace Global.BoardSharedStructures

    ''' <summary>A cube as the client sees it: its definition and its versions.</summary>
    <Serializable()>
    Public Class Cube

        ''' <summary>Cube idx; below 0 for a cube still to be created.</summary>
        Public Property Idx As Integer
        ''' <summary>Internal name, e.g. V001.</summary>
        Public Property Name As String = String.Empty
        ''' <summary>Description shown to users.</summary>
        Public Property Extended As String = String.Empty
        Public Property DataType As DataTypeEnum
        Public Property MXCEntityIdx As Integer
        Public Property Hidden As Boolean
        Public Property Group As String = String.Empty
        Public Property IsExpression As Boolean
        Public Property IsRubberCube As Boolean
        Public Property IsRubberCubeWriteEnabled As Boolean
        Public Property BLOBExtension As String = String.Empty
        Public Property CubeAccessMode As Security.CubeAccessMode
        ''' <summary>0 for a classic cube, 1 for a big data (tensor) cube.</summary>
        Public Property BigDataMode As Integer
        Public Property SparsityLevel As CubeSparsityLevel = CubeSparsityLevel.None
        Public Property VersioningLevel As CubeVersioningLevel = CubeVersioningLevel.None
        Public Property VarianceModeList As New HashSet(Of VarianceModeEnum)
        Public Property Version As New CubeVersionCollection

    End Class

    ''' <summary>The versions of a cube, version 1 first.</summary>
    <Serializable()>
    Public Class CubeVersionCollection
        Inherits List(Of CubeVersion)

        ''' <summary>Removes the version at this index.</summary>
        Public Overloads Sub Remove(Index As Integer)
            RemoveAt(Index)
        End Sub

    End Class

    ''' <summary>One version of a cube: its dimensions and where it is kept.</summary>
    <Serializable()>
    Public Class CubeVersion

        Public Property VersionNumber As Integer
        Public Property Dimensions As New List(Of Dimension)
        Public Property EngineBit As EngineBit
        ''' <summary>Idx of the data reader that fills the version; 0 for none.</summary>
        Public Property ProtocolIdx As Integer
        Public Property Size As Long
        Public Property SizeLog As Long
        Public Property InRAM As Boolean
        Public Property IsEmpty As Boolean

    End Class

    ''' <summary>A dimension of a cube version: the entity and whether it is sparse.</summary>
    <Serializable()>
    Public Class Dimension

        Public Property EntityIdx As Integer
        Public Property IsSparse As Boolean

    End Class

    ''' <summary>Size of a cube on disk, in bytes and as shown.</summary>
    <Serializable()>
    Public Class CubeSize

        Public Property Size As Long
        Public Property FormattedSize As String

    End Class

    ''' <summary>The periods for which a cube holds data.</summary>
    <Serializable()>
    Public Class CubesLoadedPeriodsType

        ''' <summary>DDv position of the cube version.</summary>
        Public Property CubeDDv As Integer
        Public Property VersionNumber As Integer
        Public Property TimeEntityIdx As Integer
        Public Property FirstLoadedPeriod As Integer
        Public Property LastLoadedPeriod As Integer

        Public Sub New()
        End Sub

        Public Sub New(CubeDDv As Integer, VersionNumber As Integer, TimeEntityIdx As Integer, FirstLoadedPeriod As Integer, LastLoadedPeriod As Integer)
            Me.CubeDDv = CubeDDv
            Me.VersionNumber = VersionNumber
            Me.TimeEntityIdx = TimeEntityIdx
            Me.FirstLoadedPeriod = FirstLoadedPeriod
            Me.LastLoadedPeriod = LastLoadedPeriod
        End Sub

    End Class

End Namespace
