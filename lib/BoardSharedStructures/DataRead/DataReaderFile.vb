Namespace Global.BoardSharedStructures

    ''' <summary>A file offered to a data read, named by its full path.</summary>
    <Serializable()>
    Public Class DataReaderFile
        Public Path As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal Path As String)
            Me.Path = Path
        End Sub
    End Class

End Namespace
