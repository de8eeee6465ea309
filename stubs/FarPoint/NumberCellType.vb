' Stand-in for the FarPoint Spread number cell type: how many decimals a numeric cell shows, carried into the saved workbook as its number format.
Namespace Global.FarPoint.Win.Spread.CellType

    <Serializable()>
    Public Class NumberCellType

        Private _decimalPlaces As Integer = 2

        Public Property DecimalPlaces As Integer
            Get
                Return _decimalPlaces
            End Get
            Set(value As Integer)
                If value < 0 Then Throw New ArgumentOutOfRangeException(NameOf(DecimalPlaces))
                _decimalPlaces = value
            End Set
        End Property

        ''' <summary>
        ''' The spreadsheet number format: "0" or "0." followed by one "0" per decimal.
        ''' </summary>
        Friend ReadOnly Property FormatString As String
            Get
                Return If(_decimalPlaces = 0, "0", "0." & New String("0"c, _decimalPlaces))
            End Get
        End Property

    End Class

End Namespace
