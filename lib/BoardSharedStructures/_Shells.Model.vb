' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BoardSharedStructures
    Public Enum AxisLocation
        [Far]
        [Near]
    End Enum
    Public Enum BlkTyp
        [Area]
    End Enum
    Public Enum BlockTypeEnum
        [Cube]
    End Enum
    Public Class LabelArea
    End Class
    Public Class oCubeEst
    End Class
    Public Class oLayType
    End Class
    Public Class RecordDDv
    End Class
    Public Class XYBubbleSeries
    End Class
    Public Class XYPlotArea
    End Class
End Namespace
