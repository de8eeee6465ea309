Imports BoardUtilities

Namespace Global.ValetSharedStructures.TYPES_VLT

    ''' <summary>
    ''' The choices a user made on a data source, keyed by source column name, so that a later
    ''' detection on the same source applies them again: forced roles, ignored columns,
    ''' code/description pairs, renames and relationships.
    ''' </summary>
    <Serializable()> Public Class ValetFiltersClass
        ''' <summary>These are the database's default filters: a new object is the default (ValetDtbFiltersLoad, src/NetValetActions.vb); copies are marked False.</summary>
        Public IsDefault As Boolean = True
        Public ValetDtbStandardParams As New ValetDtbStandardParamsClass
        ''' <summary>Source name to ignored flag.</summary>
        Public Ignore As New Dictionary(Of String, Boolean)(StringComparer.InvariantCultureIgnoreCase)
        ''' <summary>For each role, the source names forced to it.</summary>
        Public OfTypeHSet As New Dictionary(Of ColTypeEnum, HashSet(Of String))
        ''' <summary>Forced pairs, each written "|code source|desc source|".</summary>
        Public CodeAndDesc As New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
        ''' <summary>Board name to the source names renamed to it.</summary>
        Public Associations As New Dictionary(Of String, HashSet(Of String))(StringComparer.InvariantCultureIgnoreCase)
        ''' <summary>(upper-cased source name, upper-cased source name) to link enabled.</summary>
        Public Relationships As New Dictionary(Of TypedPairFast(Of String, String), Boolean)

        Public Sub New()
            For Each ColType As ColTypeEnum In [Enum].GetValues(GetType(ColTypeEnum))
                OfTypeHSet(ColType) = New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
            Next
        End Sub

        ''' <summary>
        ''' True when no choice is recorded, the standard parameters included.
        ''' </summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                If Ignore.Count > 0 OrElse CodeAndDesc.Count > 0 OrElse Associations.Count > 0 OrElse Relationships.Count > 0 Then Return False
                For Each TypeSet As HashSet(Of String) In OfTypeHSet.Values
                    If TypeSet.Count > 0 Then Return False
                Next
                Return IsNothing(ValetDtbStandardParams) OrElse ValetDtbStandardParams.IsEmpty
            End Get
        End Property
    End Class

End Namespace
