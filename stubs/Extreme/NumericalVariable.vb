' Stand-in for the Extreme.Statistics numerical variable: a named column of observations fed to the regression models.
Namespace Global.Extreme.Statistics

    <Serializable()>
    Public Class NumericalVariable

        Private ReadOnly _name As String
        Private ReadOnly _data As Double()

        Public Sub New(ByVal data As Double())
            Me.New(String.Empty, data)
        End Sub

        Public Sub New(ByVal name As String, ByVal data As Double())
            If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
            _name = If(name, String.Empty)
            _data = CType(data.Clone(), Double())
        End Sub

        Friend ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Friend ReadOnly Property Data As Double()
            Get
                Return _data
            End Get
        End Property

    End Class

End Namespace
