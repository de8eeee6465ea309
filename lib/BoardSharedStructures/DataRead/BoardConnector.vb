Namespace Global.BoardSharedStructures

    ' Items of a connector server, passed between the clients and that server as they are.

    ''' <summary>An adapter (kind of source) of a connector server.</summary>
    <Serializable()>
    Public Class BoardConnectorAdapter
    End Class

    ''' <summary>A connection defined on a connector server.</summary>
    <Serializable()>
    Public Class BoardConnectorConnection
    End Class

    ''' <summary>A query defined on a connector server.</summary>
    <Serializable()>
    Public Class BoardConnectorQuery
    End Class

    ''' <summary>A table seen through a connector connection.</summary>
    <Serializable()>
    Public Class BoardConnectorTable
    End Class

    ''' <summary>A field of a connector table or query.</summary>
    <Serializable()>
    Public Class BoardConnectorField
    End Class

    ''' <summary>The queries a connector server offers.</summary>
    <Serializable()>
    Public Class BoardConnectorRepositoryMetadata
    End Class

    ''' <summary>The fields of one connector query.</summary>
    <Serializable()>
    Public Class BoardConnectorQueryMetaData
    End Class

    ''' <summary>
    ''' Lets a reader of "http://BoardConnector/n" addresses find protocol n: CallbackFunc is
    ''' called with oStm and the protocol number.
    ''' </summary>
    Public Class BoardConnectorStreamReaderCallback
        Public oStm As Object
        Public CallbackFunc As Func(Of Object, Integer, AsciiDataReadProtocol)
    End Class

End Namespace
