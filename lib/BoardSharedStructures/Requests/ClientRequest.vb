Imports BoardUtilities

Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' What every client call carries: who calls (user, password, machine cookie, client licence),
    ''' which database and cache version it works on, and the task it runs as.
    ''' </summary>
    <Serializable()>
    Public Class ClientRequest
        Public Username As String
        Public Password As String
        Public MachineName As String
        Public MachineCookie As String
        Public ClientLicense As KeyFileController.LicenseEnum = KeyFileController.LicenseEnum.None
        Public DbName As String
        Public CacheVersion As String
        Public ServerCacheID As String
        Public TaskID As Guid
        Public TaskDescription As String
        Public FullMethodName As String
        Public CapsulePath As String
        Public ScreenTitle As String
        Public IsDesignMode As Boolean

        ''' <summary>A new request with no credentials and a task id of its own.</summary>
        Public Shared ReadOnly Property EmptyRequest As ClientRequest
            Get
                Return CreateRequest(String.Empty)
            End Get
        End Property

        ''' <summary>A new request on the given database (may be empty) with a task id of its own.</summary>
        Public Shared Function CreateRequest(ByVal DbName As String) As ClientRequest
            Return New ClientRequest With {.DbName = DbName, .CacheVersion = String.Empty, .TaskID = Guid.NewGuid()}
        End Function
    End Class

    ''' <summary>A request that also carries the client's selections and pages.</summary>
    <Serializable()>
    Public Class ClientRequestWithFilters
        Inherits ClientRequest

        Public ClientFilters As New ClientFilters
        Public IsNexelDesigner As Boolean

        Public Sub New()
        End Sub

        ''' <summary>A request with the same fields as Request and no filters.</summary>
        Public Sub New(ByVal Request As ClientRequest)
            For Each f In GetType(ClientRequest).GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                f.SetValue(Me, f.GetValue(Request))
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The client's selections and pages, per database name. A missing database reads as Nothing.
    ''' </summary>
    <Serializable()>
    Public Class ClientFilters
        Public Selections As New GenericSerializableHashtable(Of String, List(Of UserSelection))
        Public Pages As New GenericSerializableHashtable(Of String, List(Of UserSelection))
        Public ActiveCountSelection As New GenericSerializableHashtable(Of String, GenericSerializableHashtable(Of Integer, Integer))
        Public ActiveCountPages As New GenericSerializableHashtable(Of String, GenericSerializableHashtable(Of Integer, Integer))
    End Class

End Namespace
