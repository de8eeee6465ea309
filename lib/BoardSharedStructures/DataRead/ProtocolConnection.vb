Namespace Global.BoardSharedStructures

    ''' <summary>A named database connection as the clients edit it.</summary>
    <Serializable()>
    Public Class ProtocolConnection
        Public ConName As String
        Public ConRDBMStype As Byte
        Public ConUserName As String
        Public ConPassword As String
        Public ConConnectionString As String
        Public ConPromptComplete As Boolean
        Public ConTimeOut As Integer
        Public UseTransactionalPager As Boolean
        Public ConDisableCounting As Boolean
        Public ConDisableSampling As Boolean
    End Class

    ''' <summary>A named connection to a SAP extraction server.</summary>
    <Serializable()>
    Public Class TheobaldConnection
        Public Name As String
    End Class

End Namespace
