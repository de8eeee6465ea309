Namespace Global.BoardSharedStructures.DBManagement

    ''' <summary>A named group of entities, cubes, rules or data readers, by idx.</summary>
    <Serializable()>
    Public Class DB_Group

        Public Property Description As String = String.Empty
        Public Property Items As New List(Of Integer)

        Public Sub New()
        End Sub

        Public Sub New(Description As String)
            Me.Description = Description
        End Sub

    End Class

End Namespace
