' Runs the engine as a console server. It marks the shared board context as the server side, sets
' the thread's principal to the current user with no roles, and starts the server with the key
' file path. It then blocks until Ctrl+C and closes the server. Exit code 1 means startup returned
' false or threw, and 0 means a normal stop.
Imports System.Security.Principal
Imports System.Threading
Imports BoardSharedStructures

Namespace Global.BEng.Host

    ''' <summary>
    ''' The host's part: starts the engine with the key file named on the command line, serves until
    ''' stopped (Ctrl+C), then closes it.
    ''' </summary>
    Public Module Program

        Public Function Main(args As String()) As Integer
            ' With no argument, an empty key file path is still passed to the server.
            Dim keyFilePath As String = If(args.Length > 0, args(0), String.Empty)
            BoardContext.Current.IsServer = True
            Thread.CurrentPrincipal = New GenericPrincipal(New BoardIdentity(Environment.UserName), New String() {})
            Try
                If Not Net_Interface.NET_ServerInitialize(keyFilePath) Then
                    Console.WriteLine("The server did not start.")
                    Return 1
                End If
            Catch ex As Exception
                Console.WriteLine("The server refused to start: " & ex.Message)
                Return 1
            End Try
            Console.WriteLine("The server is running; press Ctrl+C to stop.")
            Dim stopped As New ManualResetEvent(False)
            AddHandler Console.CancelKeyPress, Sub(sender, e)
                                                   ' Cancelling keeps the process alive, so
                                                   ' NET_ServerClose below still runs after Ctrl+C.
                                                   e.Cancel = True
                                                   stopped.Set()
                                               End Sub
            stopped.WaitOne()
            Net_Interface.NET_ServerClose()
            Console.WriteLine("The server stopped.")
            Return 0
        End Function

    End Module

End Namespace
