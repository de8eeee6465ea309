Imports System.ServiceModel
Imports BoardSharedStructures.Security

Namespace Global.BoardUtilities

    ''' <summary>The net.tcp bindings of the cluster service.</summary>
    Public NotInheritable Class BindingFactory

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A client binding for the given transfer mode, with send, receive, open and close
        ''' timeouts of timeoutMinutes and message and buffer limits that let whole cube deltas
        ''' through. Default security is none: the cluster runs inside a private network and the
        ''' receiver does no authentication.
        ''' </summary>
        Public Shared Function CreateClientBinding(ByVal transferMode As TransferMode, ByVal securityMode As BindingSecurityMode, ByVal timeoutMinutes As Integer) As NetTcpBinding
            Dim binding As New NetTcpBinding()
            Select Case securityMode
                Case BindingSecurityMode.Default
                    binding.Security.Mode = Global.System.ServiceModel.SecurityMode.None
            End Select
            binding.TransferMode = transferMode
            Dim timeout As TimeSpan = TimeSpan.FromMinutes(Math.Max(1, timeoutMinutes))
            binding.OpenTimeout = timeout
            binding.CloseTimeout = timeout
            binding.SendTimeout = timeout
            binding.ReceiveTimeout = timeout
            binding.MaxReceivedMessageSize = Integer.MaxValue
            binding.MaxBufferSize = Integer.MaxValue
            binding.MaxBufferPoolSize = Integer.MaxValue
            binding.ReaderQuotas.MaxArrayLength = Integer.MaxValue
            binding.ReaderQuotas.MaxBytesPerRead = Integer.MaxValue
            binding.ReaderQuotas.MaxStringContentLength = Integer.MaxValue
            binding.ReaderQuotas.MaxDepth = 256
            binding.ReaderQuotas.MaxNameTableCharCount = Integer.MaxValue
            Return binding
        End Function

    End Class

End Namespace
