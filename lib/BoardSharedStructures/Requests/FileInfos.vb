Imports System.IO
Imports System.ServiceModel
Imports BoardUtilities

Namespace Global.BoardSharedStructures

    ''' <summary>Where a BLOB cell's object sits in the cube's archive: cube, page and field.</summary>
    <Serializable()>
    Public Class BLOBType
        ''' <summary>Archive number: name suffix * 10000 + version.</summary>
        Public DDv As Integer
        Public pagf As Integer
        Public f As Short
        ''' <summary>(dimension, member index) pairs that place the cell.</summary>
        Public BLOBEntities As List(Of TypedPair(Of Integer, Integer))
    End Class

    ''' <summary>A message whose body is a stream; the stream is closed with the message.</summary>
    Public MustInherit Class StreamMessage
        Implements IDisposable

        <MessageBodyMember(Order:=1)>
        Public Stream As Stream

        Public Sub Dispose() Implements IDisposable.Dispose
            If Stream IsNot Nothing Then
                Stream.Dispose()
                Stream = Nothing
            End If
        End Sub
    End Class

    <MessageContract()>
    Public Class BLOBFileInfo
        Inherits StreamMessage

        Public Sub New()
        End Sub

        Public Sub New(ByVal Stream As Stream)
            Me.Stream = Stream
        End Sub
    End Class

    <MessageContract()>
    Public Class BLOBFileRequest
        <MessageHeader()> Public DbName As String
        <MessageHeader()> Public BlobFileAttributes As BLOBType
    End Class

    ''' <summary>A BLOB to write into a cell: the request and layout of the data entry, the cell and the content.</summary>
    <MessageContract()>
    Public Class BLOBFileWriteInfo
        Inherits StreamMessage

        <MessageHeader()> Public Request As ClientRequestWithFilters
        <MessageHeader()> Public Layout As CoreLayout
        <MessageHeader()> Public Cell As SpreadCellChangedClass
        <MessageHeader()> Public BLOBtoSave As BLOBType
    End Class

    ''' <summary>
    ''' A database image going to or coming from the transporter: the database name, the zip stream,
    ''' its length, and the list of commands to run after unpacking (or the change log on the way
    ''' back).
    ''' </summary>
    <MessageContract()>
    Public Class DatabaseFileInfo
        Inherits StreamMessage

        <MessageHeader()> Public DatabaseName As String
        <MessageHeader()> Public Length As Long
        <MessageHeader()> Public MoreActions As List(Of String)
        <MessageHeader()> Public Username As String
        <MessageHeader()> Public Password As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal DatabaseName As String, ByVal Stream As Stream, ByVal Length As Long, ByVal MoreActions As List(Of String))
            Me.DatabaseName = DatabaseName
            Me.Stream = Stream
            Me.Length = Length
            Me.MoreActions = MoreActions
        End Sub

        ''' <summary>The credentials sent with the image, or Nothing when none were sent.</summary>
        Public ReadOnly Property GetCredentials As Credentials
            Get
                Return Credentials.FromPair(Username, Password)
            End Get
        End Property
    End Class

    ''' <summary>A request for a database image: the database and the file patterns to pack.</summary>
    <MessageContract()>
    Public Class DatabaseFileRequest
        <MessageHeader()> Public Database As String
        <MessageHeader()> Public Files As New List(Of String)
        <MessageHeader()> Public Username As String
        <MessageHeader()> Public Password As String

        Public ReadOnly Property GetCredentials As Credentials
            Get
                Return Credentials.FromPair(Username, Password)
            End Get
        End Property
    End Class

    <MessageContract()>
    Public Class MediaFileRequest
        <MessageHeader()> Public CapsulePath As String
        <MessageHeader()> Public MediaGuid As Guid
    End Class

    <MessageContract()>
    Public Class MediaFileInfo
        Inherits StreamMessage

        <MessageHeader()> Public CapsulePath As String
        <MessageHeader()> Public MediaGuid As Guid
        <MessageHeader()> Public FileName As String
    End Class

    <MessageContract()>
    Public Class ScreenFileRequest
        <MessageHeader()> Public CapsulePath As String
        <MessageHeader()> Public ScreenGuid As Guid
        ''' <summary>The client's layout cache id (the ServerCacheID of its requests).</summary>
        <MessageHeader()> Public CachingId As String
    End Class

    <MessageContract()>
    Public Class ScreenFileInfo
        Inherits StreamMessage

        <MessageHeader()> Public CapsulePath As String
        <MessageHeader()> Public ScreenGuid As Guid
    End Class

    ''' <summary>A stream sent only to measure the network.</summary>
    <MessageContract()>
    Public Class DummyStreamInfo
        Inherits StreamMessage
    End Class

    ''' <summary>A file uploaded into the Dataset folder.</summary>
    <MessageContract()>
    Public Class CloudFileInfo
        Inherits StreamMessage

        <MessageHeader()> Public Request As ClientRequest
        <MessageHeader()> Public FileName As String
    End Class

    <MessageContract()>
    Public Class ExcelFileRequest
        <MessageHeader()> Public Request As ClientRequest
    End Class

    <MessageContract()>
    Public Class ScenarioRequest
        <MessageHeader()> Public PresentationId As Guid
        <MessageHeader()> Public ScenarioId As Guid
    End Class

    <MessageContract()>
    Public Class ScenarioFileInfo
        Inherits StreamMessage

        <MessageHeader()> Public PresentationId As Guid
        <MessageHeader()> Public ScenarioId As Guid
    End Class

End Namespace
