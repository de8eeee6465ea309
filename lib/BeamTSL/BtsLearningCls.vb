Imports BoardSharedStructures

Namespace Global.BeamTSL.BtsLearning

    ''' <summary>
    ''' A predictive run: the periods observed and to forecast, the smoothing settings, the
    ''' hierarchy of nodes with their series, and the file the learned models are kept in.
    ''' </summary>
    Public Class BtsLearningCls
        ''' <summary>First and last observed period, as 1-based positions on the time entity.</summary>
        Public FirstLoadedPeriod As Integer
        Public LastLoadedPeriod As Integer
        Public PeriodsNrObserved As Integer
        Public PeriodsNrForecast As Integer
        ''' <summary>Forecast with the models kept from an earlier run instead of learning again.</summary>
        Public ForecastUpdate As Boolean
        ''' <summary>Layout block of the observed (response) values.</summary>
        Public OBSblk As Integer
        ''' <summary>Cube version the observed periods were taken from.</summary>
        Public OBSdDv As Integer
        ''' <summary>Time entity of the series.</summary>
        Public OBStime As Integer
        Public OBStimeType As TsSamplingEnum
        Public GlobalMethod As BtsGlobalMethodEnum
        ''' <summary>File (xml) the learned models are kept in.</summary>
        Public ModelFileName As String
        Public ForecastNegativeValuesMode As eForecastNegativeValuesMode
        ''' <summary>Path and name, without extension, of the result files.</summary>
        Public ResultFileName As String
        Public ScenarioName As String
        ''' <summary>Smoothing weights; 0 lets learning choose.</summary>
        Public HW_alpha As Single
        Public HW_beta As Single
        Public HW_gamma As Single
        Public MergeObservedValues As Boolean
        Public ConfidencePct As Short = 90
        ''' <summary>Cube version the hierarchy is reconciled on; 0 none.</summary>
        Public ReconciliationNodeID As Integer
        Public MultiCore As Boolean
        Public MultiCoreNr As Integer
        Public EnabledOutputs As New HashSet(Of BeamWriteToEnum)
        Public Nodes As New List(Of NodeCls)
        ''' <summary>Covariate ID to the covariate series (history and forecast periods).</summary>
        Public CovariatesDictionary As New Dictionary(Of Integer, CovariateCls)
        ''' <summary>ID of the last series created; -1 before the first.</summary>
        Public IDcounterTS As Integer = -1

        Public Sub New(ByVal FirstLoadedPeriod As Integer, ByVal LastLoadedPeriod As Integer, ByVal PeriodsNrObserved As Integer, ByVal PeriodsNrForecast As Integer,
                       ByVal ForecastUpdate As Boolean, ByVal OBSblk As Integer, ByVal OBSdDv As Integer, ByVal OBStime As Integer, ByVal OBStimeType As TsSamplingEnum,
                       ByVal GlobalMethod As BtsGlobalMethodEnum, ByVal ModelFileName As String, ByVal ForecastNegativeValuesMode As Byte)
            Me.FirstLoadedPeriod = FirstLoadedPeriod
            Me.LastLoadedPeriod = LastLoadedPeriod
            Me.PeriodsNrObserved = PeriodsNrObserved
            Me.PeriodsNrForecast = PeriodsNrForecast
            Me.ForecastUpdate = ForecastUpdate
            Me.OBSblk = OBSblk
            Me.OBSdDv = OBSdDv
            Me.OBStime = OBStime
            Me.OBStimeType = OBStimeType
            Me.GlobalMethod = GlobalMethod
            Me.ModelFileName = ModelFileName
            Me.ForecastNegativeValuesMode = CType(ForecastNegativeValuesMode, eForecastNegativeValuesMode)
        End Sub
    End Class

End Namespace
