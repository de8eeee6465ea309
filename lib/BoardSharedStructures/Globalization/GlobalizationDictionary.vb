' WCF message contracts for a globalization dictionary: both the request and the reply carry the
' language and the last update time as message headers, and the reply builds on StreamMessage.
Imports System.ServiceModel

Namespace Global.BoardSharedStructures.Globalization

    <MessageContract()>
    Public Class GlobalizationDictionaryRequest
        <MessageHeader()> Public Language As String
        <MessageHeader()> Public LastUpdateDateTime As Date
    End Class

    <MessageContract()>
    Public Class GlobalizationDictionaryFileInfo
        Inherits StreamMessage

        <MessageHeader()> Public Language As String
        <MessageHeader()> Public LastUpdateDateTime As Date
    End Class

End Namespace
