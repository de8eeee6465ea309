Imports BoardUtilities

Namespace Global.ValetSharedStructures.TYPES_VLT

    ''' <summary>
    ''' The detected layout of a data source: its columns and their roles, the links between
    ''' columns and the import settings. As a ValetClass it also describes its own source, and
    ''' its Params are itself unless set otherwise.
    ''' </summary>
    <Serializable()> Public Class ValetParamsClass
        Inherits ValetClass

        ''' <summary>Index of the last column.</summary>
        Public Cmax As Integer = -1
        ''' <summary>Index of the last data row of the source.</summary>
        Public Rmax As Integer = -1
        Public ColsParams As New Dictionary(Of Integer, ValetColsParamsClass)
        ''' <summary>(from column, to column) to link enabled.</summary>
        Public ColsLM As New Dictionary(Of TypedPairFast(Of Integer, Integer), Boolean)
        ''' <summary>Entity and time columns that no enabled link points to.</summary>
        Public ColsRootList As New HashSet(Of Integer)
        Public ValetDtbStandardParams As New ValetDtbStandardParamsClass
        Public Warnings As List(Of String)

        Public Sub New()
        End Sub

        Public Sub New(ByVal SourceFileName As String, ByVal DataSourceName As String, ByVal FinalFileName As String, ByVal IsSharedSource As Boolean)
            MyBase.New(SourceFileName, DataSourceName, FinalFileName, IsSharedSource)
        End Sub

        Public Overrides Property Params As ValetParamsClass
            Get
                If IsNothing(ParamsValue) Then Return Me
                Return ParamsValue
            End Get
            Set(value As ValetParamsClass)
                If value Is Me Then value = Nothing
                ParamsValue = value
            End Set
        End Property

        ''' <summary>Index of the column with this source name, or -1.</summary>
        Private Function ColBySourceName(ByVal SourceName As String) As Integer
            For Each kvp As KeyValuePair(Of Integer, ValetColsParamsClass) In ColsParams
                If String.Equals(kvp.Value.SourceName, SourceName, StringComparison.InvariantCultureIgnoreCase) Then Return kvp.Key
            Next
            Return -1
        End Function

        ''' <summary>
        ''' The recorded code/description pairs that name two columns of this source, as (code
        ''' column, description column).
        ''' </summary>
        Public Function UseForcedCodeAndDesc(ByVal Filters As ValetFiltersClass) As List(Of TypedPairFast(Of Integer, Integer))
            Dim Result As New List(Of TypedPairFast(Of Integer, Integer))
            If IsNothing(Filters) Then Return Result
            For Each Pair As String In Filters.CodeAndDesc
                Dim Parts() As String = Pair.Split("|"c)
                If Parts.Length < 3 Then Continue For
                Dim CodeCol As Integer = ColBySourceName(Parts(1))
                Dim DescCol As Integer = ColBySourceName(Parts(2))
                If CodeCol < 0 OrElse DescCol < 0 OrElse CodeCol = DescCol Then Continue For
                Result.Add(New TypedPairFast(Of Integer, Integer)(CodeCol, DescCol))
            Next
            Return Result
        End Function

        ''' <summary>
        ''' The recorded relationships that name two columns of this source, as (from column, to
        ''' column) to enabled.
        ''' </summary>
        Public Function UseForcedRelationships(ByVal Filters As ValetFiltersClass) As Dictionary(Of TypedPairFast(Of Integer, Integer), Boolean)
            Dim Result As New Dictionary(Of TypedPairFast(Of Integer, Integer), Boolean)
            If IsNothing(Filters) Then Return Result
            For Each kvp As KeyValuePair(Of TypedPairFast(Of String, String), Boolean) In Filters.Relationships
                Dim FromCol As Integer = ColBySourceName(kvp.Key.First)
                Dim ToCol As Integer = ColBySourceName(kvp.Key.Second)
                If FromCol < 0 OrElse ToCol < 0 OrElse FromCol = ToCol Then Continue For
                Result(New TypedPairFast(Of Integer, Integer)(FromCol, ToCol)) = kvp.Value
            Next
            Return Result
        End Function
    End Class

End Namespace
