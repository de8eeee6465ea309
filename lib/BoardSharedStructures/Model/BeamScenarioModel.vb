Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' A predictive scenario: the layout that reads the series, the role of each block, the
    ''' forecast settings and the cubes written. Kept as a .beam file in the database's
    ''' Beam\Predictive folder.
    ''' </summary>
    <Serializable()>
    Public Class BeamScenarioModel

        Private Const FileExtension As String = ".beam"

        Public Property Name As String = String.Empty
        Public Property DisplayName As String = String.Empty
        Public Property CoreLayout As CoreLayout
        Public Property ClientFilters As ClientFilters
        Public Property Blocks As New List(Of BeamBlock)
        Public Property Outputs As New List(Of BeamOutputSetting)
        Public Property TargetCubeIdx As Integer
        ''' <summary>Version reconciled on: -1 the tail, -2 the root, 0 none, above 0 that version.</summary>
        Public Property ReconciliationCubeVersion As Integer
        Public Property GlobalMethod As BeamClustering.BeamGlobalMethod
        ''' <summary>Confidence in percent.</summary>
        Public Property Confidence As Double = 90
        ''' <summary>Number of periods forecast.</summary>
        Public Property Horizon As Integer
        Public Property FirstLoadedPeriodIdx As Integer
        Public Property LastLoadedPeriodIdx As Integer
        Public Property IgnoreLastPeriod As Boolean
        Public Property PositiveValues As Boolean
        Public Property MergeObservedValues As Boolean
        Public Property MultiThreading As Boolean
        Public Property HoltWintersSmothingAlpha As Double
        Public Property HoltWintersSmothingBeta As Double
        Public Property HoltWintersSmothingGamma As Double

        Public Sub SaveToFile(FilePath As String)
            ModelFiles.Save(Me, FilePath)
        End Sub

        Public Shared Function LoadFromFile(FilePath As String) As BeamScenarioModel
            Return ModelFiles.Load(Of BeamScenarioModel)(FilePath)
        End Function

        ''' <summary>Every scenario saved in the folder.</summary>
        Public Shared Function LoadBeams(Folder As String) As List(Of BeamScenarioModel)
            Return ModelFiles.LoadAll(Of BeamScenarioModel)(Folder, FileExtension)
        End Function

    End Class

    ''' <summary>An output of a predictive scenario and the cube it is written to.</summary>
    <Serializable()>
    Public Class BeamOutputSetting

        Public Property OutputType As BeamClustering.BeamOutputType
        Public Property OutputCubeIdx As Integer

    End Class

    ''' <summary>
    ''' A clustering: the layout that reads the members, the entity clustered and the one that
    ''' receives the clusters. Kept as a .clst file in the database's Beam\Clustering folder.
    ''' </summary>
    <Serializable()>
    Public Class BeamClusteringModel

        Private Const FileExtension As String = ".clst"

        Public Property Name As String = String.Empty
        ''' <summary>Format of the cluster names.</summary>
        Public Property GroupName As String = String.Empty
        Public Property CoreLayout As CoreLayout
        Public Property ClientFilters As ClientFilters
        Public Property Blocks As New List(Of BeamBlock)
        Public Property NumberOfClusters As Integer
        Public Property Randomize As Boolean
        Public Property SourceEntityIdx As Integer
        ''' <summary>Entity that receives the clusters; 0 for none.</summary>
        Public Property TargetEntityIdx As Integer
        Public Property PagingEntityIdx As Integer
        Public Property PagingDistinctGroups As Boolean

        Public Sub SaveToFile(FilePath As String)
            ModelFiles.Save(Me, FilePath)
        End Sub

        Public Shared Function LoadFromFile(FilePath As String) As BeamClusteringModel
            Return ModelFiles.Load(Of BeamClusteringModel)(FilePath)
        End Function

        ''' <summary>Every clustering saved in the folder.</summary>
        Public Shared Function LoadBeams(Folder As String) As List(Of BeamClusteringModel)
            Return ModelFiles.LoadAll(Of BeamClusteringModel)(Folder, FileExtension)
        End Function

    End Class

    ''' <summary>A file of a predictive scenario asked by the client.</summary>
    <Serializable()>
    Public Class BeamFileRequest

        Public Property DbName As String
        Public Property ScenarioName As String
        Public Property FileType As BeamFileType

    End Class

    ''' <summary>
    ''' A saved point-and-click configuration: a layout and its filters. Kept as a .nxl file in
    ''' the database's Nexel folder.
    ''' </summary>
    <Serializable()>
    Public Class NexelConfiguration

        Private Const FileExtension As String = ".nxl"

        Public Property CoreLayout As CoreLayout
        Public Property ClientFilters As ClientFilters

        Public Sub SaveToFile(FilePath As String)
            ModelFiles.Save(Me, FilePath)
        End Sub

        Public Shared Function LoadFromFile(FilePath As String) As NexelConfiguration
            Return ModelFiles.Load(Of NexelConfiguration)(FilePath)
        End Function

        ''' <summary>Every configuration saved in the folder.</summary>
        Public Shared Function Load(Folder As String) As List(Of NexelConfiguration)
            Return ModelFiles.LoadAll(Of NexelConfiguration)(Folder, FileExtension)
        End Function

    End Class

End Namespace
