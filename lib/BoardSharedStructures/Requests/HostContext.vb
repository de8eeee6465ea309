Imports System.Security.Principal

Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' What the host tells the engine about where it runs. The host sets Current before start-up;
    ''' until it does, the engine runs as a server.
    ''' </summary>
    Public Class BoardContext
        Private Shared _current As New BoardContext With {.IsServer = True}

        Public Shared Property Current As BoardContext
            Get
                Return _current
            End Get
            Set(value As BoardContext)
                If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
                _current = value
            End Set
        End Property

        ''' <summary>True when the engine serves remote clients; False for an engine embedded in a desktop program.</summary>
        Public Property IsServer As Boolean
    End Class

    ''' <summary>A user the host has authenticated by the engine's own user list; put on the thread principal.</summary>
    <Serializable()>
    Public Class BoardIdentity
        Implements IIdentity

        Private ReadOnly _name As String

        Public Sub New(ByVal Name As String)
            _name = Name
        End Sub

        Public ReadOnly Property Name As String Implements IIdentity.Name
            Get
                Return _name
            End Get
        End Property

        Public Overridable ReadOnly Property AuthenticationType As String Implements IIdentity.AuthenticationType
            Get
                Return "Board"
            End Get
        End Property

        Public ReadOnly Property IsAuthenticated As Boolean Implements IIdentity.IsAuthenticated
            Get
                Return Not String.IsNullOrEmpty(_name)
            End Get
        End Property
    End Class

    ''' <summary>A user the host has authenticated through a SAML identity provider.</summary>
    <Serializable()>
    Public Class BoardSAMLIdentity
        Inherits BoardIdentity

        Public Sub New(ByVal Name As String)
            MyBase.New(Name)
        End Sub

        Public Overrides ReadOnly Property AuthenticationType As String
            Get
                Return "SAML"
            End Get
        End Property
    End Class

    ''' <summary>Trace lines for diagnosing the engine.</summary>
    Public Class BoardDiagnostic
        Public Shared Sub TraceEnter(ByVal Name As String)
            Trace.WriteLine(String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] enter {2}", Date.Now, Threading.Thread.CurrentThread.ManagedThreadId, Name))
        End Sub
    End Class

    ''' <summary>A short measure of this machine: arithmetic, memory and disk speed, as a text report.</summary>
    Public Class BenchmarkUtilities
        Public Shared Function RunBenchmark() As String
            Dim report As New Text.StringBuilder
            Dim sw = Stopwatch.StartNew()
            Dim acc As Double = 0
            For i As Integer = 1 To 20000000
                acc += Math.Sqrt(i) / i
            Next
            sw.Stop()
            report.AppendLine(String.Format("CPU: 20,000,000 square roots in {0} ms (checksum {1:F3})", sw.ElapsedMilliseconds, acc))

            sw.Restart()
            Dim block(64 * 1024 * 1024 - 1) As Byte
            For i As Integer = 0 To block.Length - 1 Step 4096
                block(i) = CByte(i And &HFF)
            Next
            Dim copy(block.Length - 1) As Byte
            Buffer.BlockCopy(block, 0, copy, 0, block.Length)
            sw.Stop()
            report.AppendLine(String.Format("Memory: 64 MB written and copied in {0} ms", sw.ElapsedMilliseconds))

            Dim tmp As String = IO.Path.GetTempFileName()
            Try
                sw.Restart()
                IO.File.WriteAllBytes(tmp, block)
                Dim back = IO.File.ReadAllBytes(tmp)
                sw.Stop()
                report.AppendLine(String.Format("Disk: 64 MB written and read back in {0} ms ({1} bytes)", sw.ElapsedMilliseconds, back.Length))
            Finally
                IO.File.Delete(tmp)
            End Try
            report.AppendLine(String.Format("Processors: {0}", Environment.ProcessorCount))
            Return report.ToString
        End Function
    End Class

End Namespace
