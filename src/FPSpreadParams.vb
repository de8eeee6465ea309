''' <summary>
''' Holds output options for a spreadsheet render: the output type plus header, gridline and
''' zero-display flags. The constructor turns both gridlines on, hides zeros, and shows headers for
''' every output type except PDF.
''' </summary>
Public NotInheritable Class FPSpreadParams

    Enum OutputTypeEnum As Byte
        LayoutResponse = 0
        AsArray = 1
        AsXLS = 2
        AsPDF = 3
        AsHTML = 4
        AsXML = 5
    End Enum

    Public OutputType As OutputTypeEnum
    Public Indenting As String

    Public ShowHeaders As Boolean
    Public ShowHorizontalGrid As Boolean
    Public ShowVerticalGrid As Boolean
    Public ShowZeros As Boolean

    Public Sub New(Output As OutputTypeEnum)
        OutputType = Output
        ShowHeaders = OutputType <> OutputTypeEnum.AsPDF
        ShowHorizontalGrid = True
        ShowVerticalGrid = True
        ShowZeros = False
    End Sub

End Class
