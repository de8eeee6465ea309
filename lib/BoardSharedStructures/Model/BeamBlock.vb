Namespace Global.BoardSharedStructures

    ''' <summary>Role of a layout block in a predictive or clustering scenario.</summary>
    <Serializable()>
    Public Class BeamBlock

        ''' <summary>ID of the layout block (Block.ID) this role belongs to.</summary>
        Public Property BlockId As Guid
        Public Property BlockType As BeamBlockType
        Public Property IsForced As Boolean
        Public Property MaxLag As Integer
        Public Property Ranking As Boolean

    End Class

    ''' <summary>A covariate series of a predictive node.</summary>
    <Serializable()>
    Public Class CovariateCls

        Public Property Forced As Boolean
        Public Property MaxLag As Integer
        Public Property tsCovariate As Double()

        Public Sub New()
        End Sub

        ''' <summary>A covariate covering periods 0 to LastPeriod.</summary>
        Public Sub New(LastPeriod As Integer)
            ReDim _tsCovariate(LastPeriod)
        End Sub

    End Class

    ''' <summary>An outlier found in a series: the periods of the event.</summary>
    <Serializable()>
    Public Class OutlierType
        Public Property EventPeriodIDs As New List(Of Integer)
    End Class

End Namespace
