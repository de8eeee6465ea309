Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports BoardSharedStructures
Imports BoardSharedStructures.Security

Namespace Global.BoardUtilities

    ''' <summary>Small helpers shared by the server: user names, strings, files, worker processes.</summary>
    Public NotInheritable Class Utils

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The account name without its domain: "DOMAIN\user" and "user@domain" both give "user".
        ''' Nothing stays Nothing.
        ''' </summary>
        Public Shared Function RemoveDomain(ByVal userName As String) As String
            If String.IsNullOrEmpty(userName) Then Return userName
            Dim name As String = userName
            Dim slash As Integer = name.LastIndexOf("\"c)
            If slash >= 0 Then name = name.Substring(slash + 1)
            Dim at As Integer = name.IndexOf("@"c)
            If at > 0 Then name = name.Substring(0, at)
            Return name
        End Function

        ''' <summary>Replaces every occurrence of oldValue in text, comparing as comparisonType says.</summary>
        Public Shared Function ReplaceString(ByVal text As String, ByVal oldValue As String, ByVal newValue As String, ByVal comparisonType As StringComparison) As String
            If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(oldValue) Then Return text
            Dim sb As New StringBuilder(text.Length)
            Dim start As Integer = 0
            Dim pos As Integer = text.IndexOf(oldValue, start, comparisonType)
            While pos >= 0
                sb.Append(text, start, pos - start)
                sb.Append(newValue)
                start = pos + oldValue.Length
                pos = If(start >= text.Length, -1, text.IndexOf(oldValue, start, comparisonType))
            End While
            sb.Append(text, start, text.Length - start)
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' A folder or file path from a setting: environment variables expanded, blanks trimmed. A
        ''' relative path is taken under BasePath when one is given; an empty setting gives "".
        ''' </summary>
        Public Shared Function ParseFilePath(ByVal FilePath As String, ByVal BasePath As String) As String
            If String.IsNullOrWhiteSpace(FilePath) Then Return String.Empty
            Dim result As String = Environment.ExpandEnvironmentVariables(FilePath.Trim())
            If Not String.IsNullOrEmpty(BasePath) AndAlso Not Path.IsPathRooted(result) Then result = Path.Combine(BasePath, result)
            Return result
        End Function

        ''' <summary>The SHA-256 of the file's content in hexadecimal, or an empty string when there is no file.</summary>
        Public Shared Function GetFileHash(ByVal path As String) As String
            If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then Return String.Empty
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using sha As SHA256 = SHA256.Create()
                    Dim hash As Byte() = sha.ComputeHash(fs)
                    Dim sb As New StringBuilder(hash.Length * 2)
                    For Each b As Byte In hash
                        sb.Append(b.ToString("x2"))
                    Next
                    Return sb.ToString()
                End Using
            End Using
        End Function

        ''' <summary>True when the file is a program: a Windows (MZ) or ELF executable, or a script with "#!".</summary>
        Public Shared Function IsExeFile(ByVal path As String) As Boolean
            If Not File.Exists(path) Then Return False
            Dim head(3) As Byte
            Dim n As Integer
            Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
                n = fs.Read(head, 0, head.Length)
            End Using
            If n >= 2 AndAlso head(0) = AscW("M"c) AndAlso head(1) = AscW("Z"c) Then Return True
            If n >= 4 AndAlso head(0) = &H7F AndAlso head(1) = AscW("E"c) AndAlso head(2) = AscW("L"c) AndAlso head(3) = AscW("F"c) Then Return True
            If n >= 2 AndAlso head(0) = AscW("#"c) AndAlso head(1) = AscW("!"c) Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Completes the sign-in answer for the user: the authenticated name is the user's own
        ''' when the server has not set another one.
        ''' </summary>
        Public Shared Function SetConnectResponse(ByVal userName As String, ByVal profile As BoardSecurityProfile, ByVal response As ConnectResponse) As ConnectResponse
            If response Is Nothing Then Return Nothing
            If String.IsNullOrEmpty(response.AuthenticatedUserName) Then response.AuthenticatedUserName = userName
            Return response
        End Function

        ''' <summary>
        ''' Starts one more worker process of this server for a local cluster slave: the same
        ''' program with the same arguments, followed by /worker:&lt;slaveName&gt; /port:&lt;basePort&gt;.
        ''' </summary>
        Public Shared Function StartNewServerWorker(ByVal slaveName As String, ByVal basePort As Integer) As Process
            Dim entry As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
            Dim program As String = If(entry IsNot Nothing, entry.Location, Process.GetCurrentProcess().MainModule.FileName)
            Dim args As New List(Of String)
            Dim current As String() = Environment.GetCommandLineArgs()
            For i As Integer = 1 To current.Length - 1
                If current(i).StartsWith("/worker:", StringComparison.OrdinalIgnoreCase) OrElse current(i).StartsWith("/port:", StringComparison.OrdinalIgnoreCase) Then Continue For
                args.Add(current(i))
            Next
            args.Add("/worker:" & slaveName)
            args.Add("/port:" & basePort.ToString())

            Dim psi As New ProcessStartInfo()
            If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso program.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
                psi.FileName = "mono"
                args.Insert(0, program)
            Else
                psi.FileName = program
            End If
            psi.Arguments = String.Join(" ", args.Select(Function(a) Quote(a)))
            psi.UseShellExecute = False
            psi.WorkingDirectory = Environment.CurrentDirectory
            Return Process.Start(psi)
        End Function

        Private Shared Function Quote(ByVal arg As String) As String
            If arg.Length > 0 AndAlso arg.IndexOfAny({" "c, ControlChars.Tab, ControlChars.Quote}) < 0 Then Return arg
            Return ControlChars.Quote & arg.Replace(ControlChars.Quote, "\" & ControlChars.Quote) & ControlChars.Quote
        End Function

    End Class

End Namespace
