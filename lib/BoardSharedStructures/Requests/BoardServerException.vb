' Two serializable exceptions that carry a BoardErrorCodes value back to the client. Each one
' writes its code as an Int32 under "ErrorCode" in GetObjectData and reads it back in its
' serialization constructor, so the code survives the trip. BoardSecurityException carries
' Username and ExtraMessage the same way. A constructor either takes a code and uses its name as
' the message, takes a message together with a code, or wraps an exception and keeps that
' exception's code when it is one of these two types.
Imports System.Runtime.Serialization

Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' An engine error sent back to the client: an error code, a message and, where there is one,
    ''' the exception that caused it.
    ''' </summary>
    <Serializable()>
    Public Class BoardServerException
        Inherits Exception

        Public Property ErrorCode As BoardErrorCodes

        Public Sub New(ByVal ErrorCode As BoardErrorCodes)
            MyBase.New(ErrorCode.ToString)
            Me.ErrorCode = ErrorCode
        End Sub

        ''' <summary>
        ''' The cast does not check the value, so a number with no named member still becomes the
        ''' code, and the message is then that number's digits.
        ''' </summary>
        Public Sub New(ByVal ErrorCode As Integer)
            Me.New(CType(ErrorCode, BoardErrorCodes))
        End Sub

        Public Sub New(ByVal ErrorCode As BoardErrorCodes, ByVal InnerException As Exception)
            ' With an inner exception, the message is the code name, then ": ", then the inner
            ' message; for example, code name X with inner "disk full" gives "X: disk full". With
            ' no inner exception, the message is just the code name.
            MyBase.New(ErrorCode.ToString & If(InnerException Is Nothing, "", ": " & InnerException.Message), InnerException)
            Me.ErrorCode = ErrorCode
        End Sub

        Public Sub New(ByVal ErrorCode As BoardErrorCodes, ByVal Message As String)
            MyBase.New(Message)
            Me.ErrorCode = ErrorCode
        End Sub

        ''' <summary>
        ''' This is the (code, message) overload with its arguments swapped, so either order builds
        ''' the same exception.
        ''' </summary>
        Public Sub New(ByVal Message As String, ByVal ErrorCode As BoardErrorCodes)
            Me.New(ErrorCode, Message)
        End Sub

        ''' <summary>
        ''' Without a code, the exception counts as GenericServerError.
        ''' </summary>
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
            Me.ErrorCode = BoardErrorCodes.GenericServerError
        End Sub

        ''' <summary>Wraps any exception; a BoardServerException keeps its code.</summary>
        Public Sub New(ByVal InnerException As Exception)
            ' A Nothing inner exception fails both TypeOf tests below, so it ends up with
            ' GenericServerError as both its message and its code.
            MyBase.New(If(InnerException Is Nothing, BoardErrorCodes.GenericServerError.ToString, InnerException.Message), InnerException)
            If TypeOf InnerException Is BoardServerException Then
                Me.ErrorCode = DirectCast(InnerException, BoardServerException).ErrorCode
            ElseIf TypeOf InnerException Is BoardSecurityException Then
                Me.ErrorCode = DirectCast(InnerException, BoardSecurityException).ErrorCode
            Else
                Me.ErrorCode = BoardErrorCodes.GenericServerError
            End If
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
            ' The key and the Int32 type must match what GetObjectData writes, or deserializing
            ' fails.
            Me.ErrorCode = CType(info.GetInt32("ErrorCode"), BoardErrorCodes)
        End Sub

        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)
            info.AddValue("ErrorCode", CInt(Me.ErrorCode))
        End Sub

    End Class

    ''' <summary>
    ''' A refused sign-in or right: the error code, the user concerned and extra details for the
    ''' security log.
    ''' </summary>
    <Serializable()>
    Public Class BoardSecurityException
        Inherits Exception

        Public Property ErrorCode As BoardErrorCodes
        Public Property Username As String
        Public Property ExtraMessage As String

        Public Sub New(ByVal ErrorCode As BoardErrorCodes)
            MyBase.New(ErrorCode.ToString)
            Me.ErrorCode = ErrorCode
        End Sub

        Public Sub New(ByVal ErrorCode As Integer)
            Me.New(CType(ErrorCode, BoardErrorCodes))
        End Sub

        Public Sub New(ByVal Message As String, ByVal ErrorCode As BoardErrorCodes)
            MyBase.New(Message)
            Me.ErrorCode = ErrorCode
        End Sub

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
            ' Unlike BoardServerException, a message alone defaults to LoginNotAuthorized here.
            Me.ErrorCode = BoardErrorCodes.LoginNotAuthorized
        End Sub

        Public Overrides ReadOnly Property Message As String
            Get
                ' ExtraMessage goes on a line of its own after the base message, and only when it
                ' has text.
                If String.IsNullOrEmpty(ExtraMessage) Then Return MyBase.Message
                Return MyBase.Message & vbCrLf & ExtraMessage
            End Get
        End Property

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
            Me.ErrorCode = CType(info.GetInt32("ErrorCode"), BoardErrorCodes)
            Me.Username = info.GetString("Username")
            Me.ExtraMessage = info.GetString("ExtraMessage")
        End Sub

        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)
            info.AddValue("ErrorCode", CInt(Me.ErrorCode))
            info.AddValue("Username", Me.Username)
            info.AddValue("ExtraMessage", Me.ExtraMessage)
        End Sub

    End Class

End Namespace
