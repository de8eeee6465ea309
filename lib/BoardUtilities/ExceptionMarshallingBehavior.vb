' Turns unhandled service exceptions into faults and turns those faults back into exceptions on
' the client. On the service, ApplyDispatchBehavior puts an ExceptionToFaultHandler on the error
' handlers of a channel dispatcher: one endpoint's dispatcher, or every dispatcher of the host.
' Its ProvideFault wraps the exception in an ExceptionDetail fault. On the client,
' ApplyClientBehavior adds a FaultToExceptionInspector, whose AfterReceiveReply reads that detail
' from a fault reply. It then throws either a rebuilt exception of the named type or a typed
' FaultException, and a fault without an ExceptionDetail passes through unchanged.
Imports System.Collections.ObjectModel
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher

Namespace Global.BoardUtilities.WcfExceptionManagement

    ''' <summary>
    ''' Carries exceptions across a WCF call. On the service (as a service or endpoint behaviour,
    ''' or an attribute on the service class) an unhandled exception becomes a fault that holds its
    ''' type and message; on the client (as an endpoint behaviour) such a fault is raised again as
    ''' an exception of the same type when the client knows the type, otherwise as the fault.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class ExceptionMarshallingBehavior
        Inherits Attribute
        Implements IEndpointBehavior, IServiceBehavior

        Public Sub AddBindingParameters(endpoint As ServiceEndpoint, bindingParameters As BindingParameterCollection) Implements IEndpointBehavior.AddBindingParameters
        End Sub

        Public Sub ApplyClientBehavior(endpoint As ServiceEndpoint, clientRuntime As ClientRuntime) Implements IEndpointBehavior.ApplyClientBehavior
            clientRuntime.MessageInspectors.Add(New FaultToExceptionInspector())
        End Sub

        Public Sub ApplyDispatchBehavior(endpoint As ServiceEndpoint, endpointDispatcher As EndpointDispatcher) Implements IEndpointBehavior.ApplyDispatchBehavior
            ' The handler goes on the channel dispatcher that owns this endpoint, so it also
            ' covers any other endpoint sharing that dispatcher.
            endpointDispatcher.ChannelDispatcher.ErrorHandlers.Add(New ExceptionToFaultHandler())
        End Sub

        Public Sub Validate(endpoint As ServiceEndpoint) Implements IEndpointBehavior.Validate
        End Sub

        Public Sub AddBindingParameters(serviceDescription As ServiceDescription, serviceHostBase As ServiceHostBase, endpoints As Collection(Of ServiceEndpoint), bindingParameters As BindingParameterCollection) Implements IServiceBehavior.AddBindingParameters
        End Sub

        Public Sub ApplyDispatchBehavior(serviceDescription As ServiceDescription, serviceHostBase As ServiceHostBase) Implements IServiceBehavior.ApplyDispatchBehavior
            For Each cd As ChannelDispatcherBase In serviceHostBase.ChannelDispatchers
                ' Only ChannelDispatcher instances carry ErrorHandlers; other dispatcher kinds in
                ' the host list are skipped.
                Dim dispatcher As ChannelDispatcher = TryCast(cd, ChannelDispatcher)
                If dispatcher IsNot Nothing Then dispatcher.ErrorHandlers.Add(New ExceptionToFaultHandler())
            Next
        End Sub

        Public Sub Validate(serviceDescription As ServiceDescription, serviceHostBase As ServiceHostBase) Implements IServiceBehavior.Validate
        End Sub

        Private NotInheritable Class ExceptionToFaultHandler
            Implements IErrorHandler

            Public Function HandleError([error] As Exception) As Boolean Implements IErrorHandler.HandleError
                ' False leaves WCF's own handling of the error in place after the fault is sent;
                ' this handler only shapes the fault.
                Return False
            End Function

            Public Sub ProvideFault([error] As Exception, version As MessageVersion, ByRef fault As Message) Implements IErrorHandler.ProvideFault
                ' A FaultException already is a fault the contract can describe, so it goes out
                ' exactly as WCF would send it.
                If TypeOf [error] Is FaultException Then Exit Sub
                ' ExceptionDetail keeps the type name, message, stack trace and inner chain; the
                ' message also becomes the fault reason the client sees when no rebuild happens.
                Dim fe As New FaultException(Of ExceptionDetail)(New ExceptionDetail([error]), [error].Message)
                fault = Message.CreateMessage(version, fe.CreateMessageFault(), fe.Action)
            End Sub
        End Class

        Private NotInheritable Class FaultToExceptionInspector
            Implements IClientMessageInspector

            Public Function BeforeSendRequest(ByRef request As Message, channel As IClientChannel) As Object Implements IClientMessageInspector.BeforeSendRequest
                Return Nothing
            End Function

            Public Sub AfterReceiveReply(ByRef reply As Message, correlationState As Object) Implements IClientMessageInspector.AfterReceiveReply
                If reply Is Nothing OrElse Not reply.IsFault Then Exit Sub
                ' Reading a fault consumes a message, so the reply is buffered once: one copy goes
                ' back to WCF as the reply and another is parsed here. Integer.MaxValue puts no
                ' size cap on the buffer.
                Dim buffer As MessageBuffer = reply.CreateBufferedCopy(Integer.MaxValue)
                reply = buffer.CreateMessage()
                Dim mf As MessageFault = MessageFault.CreateFault(buffer.CreateMessage(), Integer.MaxValue)
                If Not mf.HasDetail Then Exit Sub
                Dim detail As ExceptionDetail
                Try
                    ' A detail of another type throws here, and the reply is then left for WCF to
                    ' raise as its usual fault.
                    detail = mf.GetDetail(Of ExceptionDetail)()
                Catch ex As Exception
                    Exit Sub
                End Try
                Dim rebuilt As Exception = Rebuild(detail)
                ' Throwing from the inspector ends the proxy call with this exception instead of a
                ' return value.
                If rebuilt IsNot Nothing Then Throw rebuilt
                ' When the type cannot be rebuilt, the detail still reaches the caller, carrying
                ' the original fault reason.
                Throw New FaultException(Of ExceptionDetail)(detail, mf.Reason)
            End Sub

            Private Shared Function Rebuild(ByVal detail As ExceptionDetail) As Exception
                ' Any step that cannot produce an exception returns Nothing, and the caller then
                ' throws the FaultException instead.
                If detail Is Nothing OrElse String.IsNullOrEmpty(detail.Type) Then Return Nothing
                Dim t As Type = Nothing
                ' The type is looked up by full name in each assembly already loaded on the
                ' client, and the first match wins; a type whose assembly was never loaded is not
                ' found.
                For Each asm As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                    t = asm.GetType(detail.Type, False)
                    If t IsNot Nothing Then Exit For
                Next
                If t Is Nothing OrElse Not GetType(Exception).IsAssignableFrom(t) Then Return Nothing
                ' Inner details are rebuilt first, by the same rules. Example: an
                ' InvalidOperationException whose inner exception is an ArgumentException builds
                ' the ArgumentException through its (String) constructor, then the outer one
                ' through (String, Exception).
                Dim inner As Exception = Rebuild(detail.InnerException)
                Try
                    ' Without a (String, Exception) constructor the rebuilt inner exception is
                    ' dropped and only the message constructor is tried; the server stack trace is
                    ' never copied.
                    If inner IsNot Nothing AndAlso t.GetConstructor({GetType(String), GetType(Exception)}) IsNot Nothing Then
                        Return CType(Activator.CreateInstance(t, detail.Message, inner), Exception)
                    End If
                    If t.GetConstructor({GetType(String)}) IsNot Nothing Then
                        Return CType(Activator.CreateInstance(t, detail.Message), Exception)
                    End If
                Catch ex As Reflection.TargetInvocationException
                End Try
                ' Reached when the type has neither constructor, or when its constructor threw.
                Return Nothing
            End Function
        End Class

    End Class

End Namespace
