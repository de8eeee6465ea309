Namespace Global.ValetSharedStructures.TYPES_VLT

    ''' <summary>
    ''' The import settings a database keeps with its default filters.
    ''' </summary>
    <Serializable()> Public Class ValetDtbStandardParamsClass
        ''' <summary>Each row becomes an item of an anchor entity (column 0, REC_ID).</summary>
        Public FlatMode As Boolean
        ''' <summary>Code/description column pairs are looked for.</summary>
        Public CodeDescMode As Boolean
        ''' <summary>New cubes are built in big-data mode.</summary>
        Public BigData As Boolean

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Not (FlatMode OrElse CodeDescMode OrElse BigData)
            End Get
        End Property
    End Class

End Namespace
