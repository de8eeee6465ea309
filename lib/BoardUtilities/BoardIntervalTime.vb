Imports System.Runtime.Serialization

Namespace Global.BoardUtilities

    ''' <summary>
    ''' A date range held in a grid cell that folds several dates: the earliest (First) and the
    ''' latest (Last).
    ''' </summary>
    <Serializable()>
    <DataContract()>
    Public Structure BoardIntervalTime
        <DataMember()>
        Public First As Date?
        <DataMember()>
        Public Last As Date?

        Public Sub New(ByVal first As Date, ByVal last As Date)
            Me.First = first
            Me.Last = last
        End Sub

        Public Overrides Function ToString() As String
            Return First.ToString() & " - " & Last.ToString()
        End Function
    End Structure

End Namespace
