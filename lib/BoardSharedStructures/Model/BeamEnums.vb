' Enumerations for predictive and clustering scenarios: the role of each block, the kinds of
' exported file, the sampling of a series and the types of its variation.
Namespace Global.BoardSharedStructures

    Public Enum BeamBlockType
        Response = 0
        CovariateModel = 1
        DependentCovariateModel = 2
        Labeling = 3
        TABLEBlock = 4
        ITEMS_TABLE = 5
    End Enum

    Public Enum BeamFileType
        Spreadsheet = 0
        Chart = 1
    End Enum

    Public Enum TsSamplingEnum
        NotDefined = 0
        Week = 1
        Month = 2
        Trimester = 3
        Quarter = 4
        Semester = 5
        Year = 6
    End Enum

    Public Enum TsTypeEnum
        BaseLevelVariation = 0
        TrendVariation = 1
        SeasonalVariation = 2
    End Enum

    ''' <summary>
    ''' The values do not match TsSamplingEnum (MONTHLY is 3 here but Month is 2 there), so convert
    ''' between the two by name, not by number.
    ''' </summary>
    Public Enum SamplingEnum
        UNKNOWN = 0
        DAILY = 1
        WEEKLY = 2
        MONTHLY = 3
        QUARTERLY = 4
        YEARLY = 5
    End Enum

    Public Enum ModelDataEnum
        Past = 0
    End Enum

End Namespace
