' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.FarPoint.Win.Chart
    Public Class ChartModel
    End Class
End Namespace
Namespace Global.FarPoint.Win.Spread
    Public Class FpSpread
    End Class
    Public Class SheetView
    End Class
    Public Class SpreadChart
    End Class
End Namespace
Namespace Global.FarPoint.Win.Spread.CellType
    Public Class NumberCellType
    End Class
End Namespace
Namespace Global.FarPoint.Win.Spread.Model
    Public Class DefaultSheetDataModel
    End Class
    Public Class GeneralFormatter
    End Class
End Namespace
