' Client and server halves of the cluster messaging contract IBoardClusterService.
' RemoteClusterService targets one host and port. Each of its public calls builds a fresh
' ChannelFactory through GetClusterFactory and opens a channel. For most operations it serializes
' the typed request to bytes, sends them, and deserializes the returned bytes into the typed
' response. BoardClusterService on the receiving side reverses these steps around
' BoardClusterServiceImplementation, while KLS_HereIam and GetServerAddress pass typed objects
' directly on both sides.
Imports System.ServiceModel
Imports System.Xml.Serialization
Imports BoardSharedStructures.Security
Imports CLST_VISIBLE_CommonTypes
Imports BEng.WCF_ServiceInterface
Imports BEng.WCF_ServiceObjectTypes
Imports BoardUtilities
Imports BoardUtilities.WcfExceptionManagement

Namespace WCF_ImplementsSender
    ''' <summary>
    ''' Sender side: some calls log failures and return Nothing, KLS_HereIam and KLS_GetNewJarrIdx
    ''' retry, and the rest let exceptions propagate to the caller.
    ''' </summary>
    Public NotInheritable Class RemoteClusterService

#Region "Declarations"

        ''' <summary>
        ''' Set only by the constructor and read each time GetClusterFactory builds an endpoint
        ''' address.
        ''' </summary>
        Private _Host As String
        Private _Port As Integer

#End Region

#Region "Methods"

#Region "Sender"

#Region "Helpers"

        ''' <summary>
        ''' Builds a streamed NetTcpBinding and a factory for a net.tcp endpoint at the stored host
        ''' and port under the path BoardClusterService. Callers wrap the result in Using, so each
        ''' request gets its own factory, and the factory is disposed when the call returns.
        ''' </summary>
        Private Function GetClusterFactory() As ChannelFactory(Of IBoardClusterService)
            Dim NetBindinG As NetTcpBinding = BindingFactory.CreateClientBinding(ServiceModel.TransferMode.Streamed, BindingSecurityMode.Default, 10)
            Dim factory As ChannelFactory(Of IBoardClusterService) = New ChannelFactory(Of IBoardClusterService)(NetBindinG, New EndpointAddress("net.tcp://" & _Host & ":" & _Port & "/BoardClusterService"))
            factory.Endpoint.Address = New EndpointAddress("net.tcp://" & _Host & ":" & _Port & "/BoardClusterService")
            factory.Endpoint.Binding = NetBindinG
            factory.Endpoint.Contract.Name = GetType(IBoardClusterService).ToString
            ' Attached to every factory built here, so every sender method gets this behavior on
            ' its endpoint.
            factory.Endpoint.Behaviors.Add(New ExceptionMarshallingBehavior())

            Return factory
        End Function

#End Region

#Region "Dispatch Request (Sync)"

        ''' <summary>
        ''' ThisSlaveAddress is used only when the call fails, to find which entry in
        ''' KLMslavesStatus to flag as disconnected.
        ''' </summary>
        Public Function KLM_DL(ByVal Request As KLM_DLRequest, ByVal ThisSlaveAddress As String) As KLM_DLResponse
            Using factory As ChannelFactory(Of IBoardClusterService) = GetClusterFactory()
                Dim oClusterService As IBoardClusterService = factory.CreateChannel()

                Try
                    ' SerializeToBytes and DeserializeFromBytes are both called with True,
                    ' matching the receiver, which uses the same flag.
                    Return CType(SerializationHelper.DeserializeFromBytes(oClusterService.KLM_DL(SerializationHelper.SerializeToBytes(Request, True)), True), WCF_ServiceObjectTypes.KLM_DLResponse)
                Catch ex As Exception
                    'should mark the slave with keys Name or ThisSlaveAddress as disContected
                    Dim slavename As String
                    Try
                        ' Linear scan over the status map for the first key whose SlaveAddress
                        ' equals ThisSlaveAddress; the loop stops at the first match.
                        For Each n As Object In KLMslavesStatus.Keys
                            If (KLMslavesStatus(n).SlaveAddress = ThisSlaveAddress) Then
                                slavename = CType(n, String)
                                Exit For
                            End If
                        Next
                        KLS_ErrLog.LogUpdate(KLS_ErrLogType.EventType.MasterDownload, ex, Request.DbNam, slavename)
                        ' Marking the entry Disconnected is the only state change this sender
                        ' makes on failure. If it or the lookup throws, the empty inner Catch
                        ' swallows the error.
                        KLMslavesStatus(slavename).Disconnected = True

                    Catch ex1 As Exception

                    End Try
                    ' Leaving the Try reaches End Function with no Return, so a failed download
                    ' yields Nothing to the caller instead of an exception.
                    Exit Try

                End Try
            End Using
        End Function

        ''' <summary>
        ''' On any exception the failure is logged as an AntDownload event with the request's
        ''' database and slave name, and the function returns Nothing.
        ''' </summary>
        Public Function KLE_DL(ByVal Request As KLE_DLRequest) As KLE_DLResponse
            Using factory As ChannelFactory(Of IBoardClusterService) = GetClusterFactory()
                Dim oClusterService As IBoardClusterService = factory.CreateChannel()
                Try
                    Return CType(SerializationHelper.DeserializeFromBytes(oClusterService.KLE_DL(SerializationHelper.SerializeToBytes(Request, True)), True), WCF_ServiceObjectTypes.KLE_DLResponse)
                Catch ex As Exception
                    KLS_ErrLog.LogUpdate(KLS_ErrLogType.EventType.AntDownload, ex, Request.DbNam, Request.SlaveName)
                    Exit Try
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Same pattern as KLE_DL, but failures are logged as SlaveUpload events, and a failure
        ''' returns Nothing.
        ''' </summary>
        Public Function KLS_UL(ByVal Request As KLS_ULRequest) As KLS_ULResponse
            Using factory As ChannelFactory(Of IBoardClusterService) = GetClusterFactory()
                Dim oClusterService As IBoardClusterService = factory.CreateChannel()
                Try
                    Return CType(SerializationHelper.DeserializeFromBytes(oClusterService.KLS_UL(SerializationHelper.SerializeToBytes(Request, True)), True), WCF_ServiceObjectTypes.KLS_ULResponse)
                Catch ex As Exception
                    KLS_ErrLog.LogUpdate(KLS_ErrLogType.EventType.SlaveUpload, ex, Request.DbNam, Request.SlaveName)
                    Exit Try
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Retries the call for as long as the endpoint cannot be reached within a time window,
        ''' then gives up and returns Nothing.
        ''' </summary>
        Public Function KLS_HereIam(ByVal Request As KLS_HereIamRequest) As KLS_HereIamResponse
            Dim TimeSpanInterval As Integer = 60000
            ' A positive DB10params.Dummy(3) sets the window in minutes, for example 2 gives
            ' 120000 ms; zero or negative falls back to 300000 ms.
            If (DB10params.Dummy(3) > 0) Then
                TimeSpanInterval = TimeSpanInterval * DB10params.Dummy(3)
            Else
                TimeSpanInterval = TimeSpanInterval * 5 ' 5 minutes is the default TimeOut
            End If
            ' Start mark for the retry window; each failure compares the current GetTickCount
            ' against it.
            Dim tickCount As Integer = GetTickCount()

            Using factory As ChannelFactory(Of IBoardClusterService) = GetClusterFactory()
                Dim oClusterService As IBoardClusterService
                Do
                    oClusterService = factory.CreateChannel()
                    Try
                        Return oClusterService.KLS_HereIam(Request)
                    Catch ex As Exception
                        ' Retries only when all three hold: an EndpointNotFoundException, a
                        ' message containing "time span", and elapsed ticks below the window. Any
                        ' other exception ends the loop.
                        If ((TypeOf ex Is EndpointNotFoundException) AndAlso ex.Message.ToLower.Contains("time span") AndAlso (Math.Abs(GetTickCount() - tickCount) < TimeSpanInterval)) Then
                            ' The faulted channel is aborted before the loop creates a new one
                            ' from the same factory on the next pass.
                            CType(oClusterService, ICommunicationObject).Abort()
                            Threading.Thread.Sleep(1000)

                        Else
                            Exit Do
                        End If

                    End Try
                Loop


            End Using
        End Function

        ''' <summary>
        ''' No Try here: any communication or deserialization exception reaches the caller.
        ''' </summary>
        Public Function KLS_GetNewEntitySidx(ByVal Request As KLS_GetNewEntitySidxRequest) As KLS_GetNewEntitySidxResponse
            Using factory As ChannelFactory(Of IBoardClusterService) = GetClusterFactory()
                Dim oClusterService As IBoardClusterService = factory.CreateChannel()
                Return CType(SerializationHelper.DeserializeFromBytes(oClusterService.KLS_GetNewEntitySidx(SerializationHelper.SerializeToBytes(Request, True)), True), WCF_ServiceObjectTypes.KLS_GetNewEntitySidxResponse)
            End Using
        End Function

        ''' <summary>
        ''' Reuses one channel for up to six calls (cicli 0 to 5), pausing one second after each
        ''' reply whose IdxMax is -1.
        ''' </summary>
        Public Function KLS_GetNewJarrIdx(ByVal Request As KLS_GetNewJarrIdxRequest) As KLS_GetNewJarrIdxResponse
            Using factory As ChannelFactory(Of IBoardClusterService) = GetClusterFactory()
                Dim oClusterService As IBoardClusterService = factory.CreateChannel()
                Dim cicli As Short = 0
                Dim response As KLS_GetNewJarrIdxResponse
                ' response starts as Nothing, so the first call is always made.
                Do While (IsNothing(response) OrElse response.IdxMax = -1) AndAlso cicli <= 5
                    response = CType(SerializationHelper.DeserializeFromBytes(oClusterService.KLS_GetNewJarrIdx(SerializationHelper.SerializeToBytes(Request, True)), True), WCF_ServiceObjectTypes.KLS_GetNewJarrIdxResponse)
                    If (response.IdxMax = -1) Then Threading.Thread.Sleep(1000)
                    cicli = cicli + 1
                Loop

                ' If all six replies carry IdxMax -1, that last reply is returned as is, so
                ' callers must still check for -1.
                Return response
            End Using
        End Function

        ''' <summary>
        ''' Exceptions propagate to the caller, as in KLS_GetNewEntitySidx.
        ''' </summary>
        Public Function KLS_SetNewJarrIdx(ByVal Request As KLS_SetNewJarrIdxRequest) As KLS_SetNewJarrIdxResponse
            Using factory As ChannelFactory(Of IBoardClusterService) = GetClusterFactory()
                Dim oClusterService As IBoardClusterService = factory.CreateChannel()
                Return CType(SerializationHelper.DeserializeFromBytes(oClusterService.KLS_SetNewJarrIdx(SerializationHelper.SerializeToBytes(Request, True)), True), WCF_ServiceObjectTypes.KLS_SetNewJarrIdxResponse)
            End Using
        End Function

        ''' <summary>
        ''' Sends the typed request without byte serialization, matching the receiver's
        ''' GetServerAddress signature. Exceptions propagate to the caller.
        ''' </summary>
        Public Function GetServerAddress(ByVal Request As GetServerAddressRequest) As GetServerAddressResponse
            Using factory As ChannelFactory(Of IBoardClusterService) = GetClusterFactory()
                Dim oClusterService As IBoardClusterService = factory.CreateChannel()
                Return oClusterService.GetServerAddress(Request)
            End Using
        End Function

#End Region

#End Region

#End Region

        ''' <summary>
        ''' Host and port are fixed for the instance's lifetime; every call targets this endpoint.
        ''' </summary>
        Public Sub New(ByVal host As String, ByVal port As Integer)
            _Host = host
            _Port = port
        End Sub

    End Class
End Namespace

Namespace WCF_ImplementsReceiver
    ''' <summary>
    ''' Receiver counterpart of RemoteClusterService. Each byte-based method deserializes with flag
    ''' True, delegates to BoardClusterServiceImplementation and serializes the result with True, so
    ''' both sides must keep the same flag.
    ''' </summary>
    Public NotInheritable Class BoardClusterService
        Implements IBoardClusterService

#Region "Dispatch Request (Sync)"

        Function KLM_DL(Request As Byte()) As Byte() Implements IBoardClusterService.KLM_DL
            Return SerializationHelper.SerializeToBytes(BoardClusterServiceImplementation.KLM_DL(SerializationHelper.DeserializeFromBytes(Request, True)), True)
        End Function

        Function KLE_DL(Request As Byte()) As Byte() Implements IBoardClusterService.KLE_DL
            Return SerializationHelper.SerializeToBytes(BoardClusterServiceImplementation.KLE_DL(SerializationHelper.DeserializeFromBytes(Request, True)), True)
        End Function

        ''' <summary>
        ''' Typed pass-through with no byte conversion, matching the sender, which also skips
        ''' serialization for this call.
        ''' </summary>
        Function KLS_HereIam(Request As WCF_ServiceObjectTypes.KLS_HereIamRequest) As WCF_ServiceObjectTypes.KLS_HereIamResponse Implements IBoardClusterService.KLS_HereIam
            Return BoardClusterServiceImplementation.KLS_HereIam(Request)
        End Function

        Function KLS_UL(Request As Byte()) As Byte() Implements IBoardClusterService.KLS_UL
            Return SerializationHelper.SerializeToBytes(BoardClusterServiceImplementation.KLS_UL(SerializationHelper.DeserializeFromBytes(Request, True)), True)
        End Function

        Function KLS_GetNewEntitySidx(Request As Byte()) As Byte() Implements IBoardClusterService.KLS_GetNewEntitySidx
            Return SerializationHelper.SerializeToBytes(BoardClusterServiceImplementation.KLS_GetNewEntitySidx(SerializationHelper.DeserializeFromBytes(Request, True)), True)
        End Function

        Function KLS_GetNewJarrIdx(Request As Byte()) As Byte() Implements IBoardClusterService.KLS_GetNewJarrIdx
            Return SerializationHelper.SerializeToBytes(BoardClusterServiceImplementation.KLS_GetNewJarrIdx(SerializationHelper.DeserializeFromBytes(Request, True)), True)
        End Function

        Function KLS_SetNewJarrIdx(Request As Byte()) As Byte() Implements IBoardClusterService.KLS_SetNewJarrIdx
            Return SerializationHelper.SerializeToBytes(BoardClusterServiceImplementation.KLS_SetNewJarrIdx(SerializationHelper.DeserializeFromBytes(Request, True)), True)
        End Function

        Function GetServerAddress(Request As WCF_ServiceObjectTypes.GetServerAddressRequest) As WCF_ServiceObjectTypes.GetServerAddressResponse Implements IBoardClusterService.GetServerAddress
            Return BoardClusterServiceImplementation.GetServerAddress(Request)
        End Function

#End Region

    End Class
End Namespace
