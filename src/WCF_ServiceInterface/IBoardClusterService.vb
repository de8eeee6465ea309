' Declares a WCF contract of eight request-reply operations. Six pass opaque byte arrays, so the
' code on each end sets their payload layout, not the contract; the other two take typed request
' and response objects that WCF serializes.
Imports System.ServiceModel

Namespace WCF_ServiceInterface

    ''' <summary>
    ''' The cluster service contract: a slave registers with the master and exchanges cube deltas and index allocations with it.
    ''' </summary>
    <ServiceContract()>
    Public Interface IBoardClusterService

        ''' <summary>
        ''' Each operation's default action name comes from its method name, so renaming one breaks
        ''' clients built against the old contract.
        ''' </summary>
        <OperationContract()>
        Function KLM_DL(Request As Byte()) As Byte()

        <OperationContract()>
        Function KLE_DL(Request As Byte()) As Byte()

        <OperationContract()>
        Function KLS_HereIam(Request As WCF_ServiceObjectTypes.KLS_HereIamRequest) As WCF_ServiceObjectTypes.KLS_HereIamResponse

        <OperationContract()>
        Function KLS_UL(Request As Byte()) As Byte()

        <OperationContract()>
        Function KLS_GetNewEntitySidx(Request As Byte()) As Byte()

        <OperationContract()>
        Function KLS_GetNewJarrIdx(Request As Byte()) As Byte()

        <OperationContract()>
        Function KLS_SetNewJarrIdx(Request As Byte()) As Byte()

        <OperationContract()>
        Function GetServerAddress(Request As WCF_ServiceObjectTypes.GetServerAddressRequest) As WCF_ServiceObjectTypes.GetServerAddressResponse

    End Interface

End Namespace
