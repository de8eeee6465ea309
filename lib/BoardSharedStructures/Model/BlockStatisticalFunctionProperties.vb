Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' Statistical (analytical) function of an infocube block. The engine keeps it in its
    ''' BLOCKtype.BlockFunctionAnalytical, which is saved with the layout.
    ''' </summary>
    <Serializable()>
    Public Class BlockStatisticalFunctionProperties

        ''' <summary>Function id (Z_Stats.BlockAnalyticalFunctionsEnum); 0 for none.</summary>
        Public Property BlockStatisticalFunctionID As Integer
        ''' <summary>Entity idx of the time entity; 0 for the layout's own.</summary>
        Public Property TimeEntityIdx As Integer
        ''' <summary>First period: 0 the first selected, -1 the first loaded, -2 the start of the year, -3 a moving year, above 0 that period.</summary>
        Public Property FirstPeriodIdx As Integer
        ''' <summary>Last period: 0 the last selected, -1 the last loaded, above 0 that period.</summary>
        Public Property LastPeriodIdx As Integer
        Public Property IgnoreLastPeriod As Boolean
        ''' <summary>Confidence in percent; 0 takes the default.</summary>
        Public Property ConfidencePct As Double
        Public Property PositiveValues As Boolean
        Public Property RelatedCoreBlockIDs As New List(Of BeamBlock)

    End Class

    ''' <summary>Which settings a statistical function uses, as listed to the client.</summary>
    <Serializable()>
    Public Class BlockStatisticalFunctionsEnablingProperties

        Public Property ID As Short
        Public Property Name As String
        Public Property Category As String
        Public Property TimeRange As Boolean
        Public Property IgnorePeriods As Boolean
        Public Property Cycle As Boolean
        Public Property RelatedBlocks As Boolean
        Public Property Covariates As Boolean
        Public Property IdsiARX As Boolean

    End Class

End Namespace
