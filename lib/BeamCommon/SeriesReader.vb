Imports System.Reflection
Imports BoardSharedStructures

Namespace Global.BeamCommon

    ''' <summary>
    ''' Reads a SimpleSeries (declared with the shared structures) by the types of its members:
    ''' its values are its Double() member, its sampling its SamplingEnum member and its sign
    ''' rule its PositiveValues (or only Boolean) member, whatever their names.
    ''' </summary>
    Friend Module SeriesReader

        Private Function MemberValue(ByVal Series As Object, ByVal MemberType As Type, ByVal PreferredNames As String()) As Object
            If IsNothing(Series) Then Return Nothing
            Dim Found As New List(Of KeyValuePair(Of String, Func(Of Object)))
            For Each Field As FieldInfo In Series.GetType().GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
                If Field.FieldType Is MemberType Then
                    Dim f As FieldInfo = Field
                    Found.Add(New KeyValuePair(Of String, Func(Of Object))(f.Name.TrimStart("_"c), Function() f.GetValue(Series)))
                End If
            Next
            For Each Prop As PropertyInfo In Series.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                If Prop.PropertyType Is MemberType AndAlso Prop.CanRead AndAlso Prop.GetIndexParameters().Length = 0 Then
                    Dim p As PropertyInfo = Prop
                    Found.Add(New KeyValuePair(Of String, Func(Of Object))(p.Name, Function() p.GetValue(Series, Nothing)))
                End If
            Next
            If Found.Count = 0 Then Return Nothing
            For Each Name As String In PreferredNames
                For Each Candidate In Found
                    If String.Equals(Candidate.Key, Name, StringComparison.OrdinalIgnoreCase) Then Return Candidate.Value()
                Next
            Next
            Return Found(0).Value()
        End Function

        Friend Function Values(ByVal Series As SimpleSeries) As Double()
            Return If(TryCast(MemberValue(Series, GetType(Double()), {"Values", "Data", "Y", "Series"}), Double()), New Double() {})
        End Function

        Friend Function PositiveValues(ByVal Series As SimpleSeries) As Boolean
            Dim Value As Object = MemberValue(Series, GetType(Boolean), {"PositiveValues", "Positive"})
            Return Not IsNothing(Value) AndAlso CBool(Value)
        End Function

        ''' <summary>Periods per year of the series' sampling, 1 when it has no season.</summary>
        Friend Function SeasonLength(ByVal Series As SimpleSeries) As Integer
            Dim Value As Object = MemberValue(Series, GetType(SamplingEnum), {"Sampling", "SamplingType"})
            If IsNothing(Value) Then Return 1
            Select Case CType(Value, SamplingEnum)
                Case SamplingEnum.MONTHLY : Return 12
                Case SamplingEnum.QUARTERLY : Return 4
                Case SamplingEnum.WEEKLY : Return 52
                Case SamplingEnum.DAILY : Return 7
                Case Else : Return 1
            End Select
        End Function

    End Module

End Namespace
