Namespace Global.BoardCommon

    ''' <summary>Statistical functions of the predictive blocks.</summary>
    Public NotInheritable Class BoardStatsFunctions

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The functions that read a fixed span of past periods; their ids stand apart from the
        ''' block analytical functions (Z_Stats.BlockAnalyticalFunctionsEnum, up to 17800).
        ''' </summary>
        Public Enum BeamStatisticalFunctionIDs As Short
            Avg3 = 20100
            StdDev3 = 20200
            MedianLast3Years = 20300
            Stern20Years = 20400
            Alpha = 20500
            Beta = 20600
            R2 = 20700
        End Enum

    End Class

End Namespace
