' Stand-in for the FarPoint Spread general formatter: a .NET format string applied to the values a chart labels.
Imports System.Globalization

Namespace Global.FarPoint.Win.Spread.Model

    <Serializable()>
    Public Class GeneralFormatter

        Private _formatString As String = String.Empty
        Private _invariant As Boolean

        ''' <summary>
        ''' Sets the format ("0.0", "#,0.00"...). UseInvariantCulture picks the invariant culture
        ''' instead of the current one for separators.
        ''' </summary>
        Public Sub SetFormatString(ByVal formatString As String, ByVal useInvariantCulture As Boolean)
            _formatString = If(formatString, String.Empty)
            _invariant = useInvariantCulture
        End Sub

        ''' <summary>
        ''' The value as text in the format set; text that is not a number is returned as it is.
        ''' </summary>
        Friend Function Format(ByVal value As Object) As String
            If value Is Nothing Then Return String.Empty
            Dim culture As CultureInfo = If(_invariant, CultureInfo.InvariantCulture, CultureInfo.CurrentCulture)
            Dim f = TryCast(value, IFormattable)
            If f IsNot Nothing AndAlso _formatString.Length > 0 Then Return f.ToString(_formatString, culture)
            Return Convert.ToString(value, culture)
        End Function

    End Class

End Namespace
