Namespace Global.BoardSharedStructures.DBManagement

    ''' <summary>The time settings of a database, as the client edits them.</summary>
    <Serializable()>
    Public Class DBManager_TimeProperties

        Public Property YearFrom As Short
        Public Property YearTo As Short
        Public Property ActiveBimonth As Boolean
        Public Property ActiveQuarter As Boolean
        Public Property ActiveWeek As Boolean
        Public Property ActiveDay As Boolean
        Public Property ActiveFiscalYear As Boolean
        Public Property FiscalYearAllowed As Boolean = True
        Public Property BimonthBegin As Short
        Public Property TimeLanguage As Integer
        Public Property WeekFirstDay As Integer
        Public Property FirstWeekOfTheYear As Short
        Public Property FiscalYearBeginsOnMonth As Short
        Public Property FiscalYearMask As String
        Public Property QuarterMask As String
        Public Property WeekMask As String
        Public Property QuarterReferredToFiscalYear As Boolean
        ''' <summary>Weeks are described by their first date.</summary>
        Public Property WeekDescDate As Boolean
        ''' <summary>Weeks are described by their number.</summary>
        Public Property WeekDescWeek As Boolean

    End Class

End Namespace
