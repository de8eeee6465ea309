Namespace Global.ValetSharedStructures.TYPES_VLT

    ''' <summary>
    ''' What is known of one source column: its names, the role given to it, and what sampling its
    ''' values showed.
    ''' </summary>
    <Serializable()> Public Class ValetColsParamsClass
        Public SourceName As String = String.Empty
        Public BoardName As String = String.Empty
        ''' <summary>Entity or cube index in the database; 0 none, -1 to be created.</summary>
        Public idx As Integer

        Public ColType As ColTypeEnum = ColTypeEnum.ColNeutral
        Public ColTypeTime As ColTypeTimeEnum
        Public ColIgnore As Boolean
        Public ColForced As Boolean
        ''' <summary>Column of the code of a code/description pair; 0 means no pair.</summary>
        Public ColIDcode As Integer
        ''' <summary>Column of the description of a code/description pair; 0 means no pair.</summary>
        Public ColIDdesc As Integer

        Public ColIsNumeric As Boolean
        Public ColIsDate As Boolean
        Public ColIsText As Boolean

        ''' <summary>Every non-empty value reads as a number.</summary>
        Public ColSeemsNumeric As Boolean
        ''' <summary>Every non-empty value is made of digits only.</summary>
        Public ColSeemsNumeric2 As Boolean
        ''' <summary>Every non-empty value reads as a date.</summary>
        Public ColSeemsDate As Boolean
        ''' <summary>Every non-empty value is a period code: yyyy, yyyyMM or yyyyMMdd.</summary>
        Public ColSeemsTime As Boolean

        Public MinValueSampled As Double
        Public MaxValueSampled As Double
        Public MinYearSampled As Integer
        Public MaxYearSampled As Integer

        Public ItemMinLength As Integer
        Public ItemMaxLength As Integer
        Public ItemAvgLength As Integer
        Public SaturationPct As Single
        Public Hset As HashSet(Of String)
        Public HsetCount As Integer
        ''' <summary>Share (0..100) of sampled values already found as codes of the entity.</summary>
        Public MatchPct As Short

        Public Sub New()
        End Sub

        Public Sub New(ByVal SourceName As String)
            Me.SourceName = SourceName
            Me.BoardName = SourceName
        End Sub
    End Class

End Namespace
