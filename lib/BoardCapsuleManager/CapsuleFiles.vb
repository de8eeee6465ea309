Imports System.IO
Imports System.ServiceModel

Namespace Global.BoardCapsuleManager

    ''' <summary>
    ''' A capsule file or its definition (Capsule.bcps), streamed to or from the client. CapsulePath
    ''' is relative to the Capsules folder, e.g. "Sales\Budget.cpsx".
    ''' </summary>
    <MessageContract()>
    Public Class CapsuleFileInfo
        <MessageHeader(MustUnderstand:=True)>
        Public CapsulePath As String
        <MessageHeader()>
        Public LastModified As DateTime
        <MessageBodyMember(Order:=1)>
        Public Stream As Stream
    End Class

    <MessageContract()>
    Public Class CapsuleFileRequest
        <MessageBodyMember(Order:=1)>
        Public CapsulePath As String
    End Class

    ''' <summary>
    ''' One entry of a capsule file, e.g. SubPath "Media\Logo.png", streamed to or from the client.
    ''' </summary>
    <MessageContract()>
    Public Class CapsuleContentFileInfo
        <MessageHeader(MustUnderstand:=True)>
        Public CapsulePath As String
        <MessageHeader(MustUnderstand:=True)>
        Public SubPath As String
        <MessageHeader()>
        Public LastModified As DateTime
        <MessageBodyMember(Order:=1)>
        Public Stream As Stream
    End Class

    <MessageContract()>
    Public Class CapsuleContentRequest
        <MessageBodyMember(Order:=1)>
        Public CapsulePath As String
        <MessageBodyMember(Order:=2)>
        Public SubPath As String
    End Class

End Namespace
