' Request and response message classes exchanged over a WCF service, each a sealed class of public
' fields that the DataContractSerializer writes under one shared XML namespace. Most operations
' come as a Request type paired with a Response type of matching name, and the caller reads the
' result from the response's fields. Every class is also marked Serializable, so it can go through
' the classic runtime formatters as well.
Namespace WCF_ServiceObjectTypes

''' <summary>
''' Only fields marked DataMember go on the wire, and each field's name becomes its element name, so
''' renaming a field or changing this namespace breaks compatibility with peers built against the
''' old contract.
''' </summary>
<System.Serializable(), System.Runtime.Serialization.DataContract([Namespace]:="http://vendor.example/Schemas/")> _
Public NotInheritable Class KLS_ULRequest
    <System.Runtime.Serialization.DataMember> Public DbNam As String
    <System.Runtime.Serialization.DataMember> Public SlaveName As String
    <System.Runtime.Serialization.DataMember> Public UsersNR As Integer
    <System.Runtime.Serialization.DataMember> Public PrivateNetwork As Boolean
    <System.Runtime.Serialization.DataMember> Public KLSdeltaEnts As KLSdeltaEntsType
    <System.Runtime.Serialization.DataMember> Public KLSdeltaCubes As KLSdeltaCubesType
End Class

<System.Serializable(), System.Runtime.Serialization.DataContract([Namespace]:="http://vendor.example/Schemas/")> _
Public NotInheritable Class KLS_ULResponse
    ''' <summary>
    ''' If the sender never sets ErrorCode, the receiver reads the Integer default of 0.
    ''' </summary>
    <System.Runtime.Serialization.DataMember> Public ErrorCode As Integer
End Class

<System.Serializable(), System.Runtime.Serialization.DataContract([Namespace]:="http://vendor.example/Schemas/")> _
Public NotInheritable Class KLS_HereIamRequest
    <System.Runtime.Serialization.DataMember> Public SlaveData As SlaveDataType
    ''' <summary>
    ''' The dictionary is keyed by String, and its ClusteredDBtype values are serialized along with
    ''' the message.
    ''' </summary>
    <System.Runtime.Serialization.DataMember> Public ClusteredDBs As BoardUtilities.GenericSerializableHashtable(Of String, ClusteredDBtype)
End Class


<System.Serializable(), System.Runtime.Serialization.DataContract([Namespace]:="http://vendor.example/Schemas/")> _
Public NotInheritable Class KLS_HereIamResponse
    <System.Runtime.Serialization.DataMember> Public Success As Boolean
    <System.Runtime.Serialization.DataMember> Public DownloadInterval_ms As Integer
    <System.Runtime.Serialization.DataMember> Public NextDownloadInterval_ms As Integer
    ''' <summary>
    ''' The DataContractSerializer writes a Dictionary as a list of key/value entries, so each
    ''' String key travels with its KLM_DLRequest value.
    ''' </summary>
    <System.Runtime.Serialization.DataMember> Public ClusteredDBsHistory As Dictionary(Of String, KLM_DLRequest)
End Class

<System.Serializable(), System.Runtime.Serialization.DataContract([Namespace]:="http://vendor.example/Schemas/")> _
Public NotInheritable Class KLS_GetNewEntitySidxRequest
    <System.Runtime.Serialization.DataMember> Public DbNam As String
    ''' <summary>
    ''' Int16 limits iDDe to the range -32768 to 32767.
    ''' </summary>
    <System.Runtime.Serialization.DataMember> Public iDDe As Int16
    <System.Runtime.Serialization.DataMember> Public Code As String
    <System.Runtime.Serialization.DataMember> Public Desc As String
    <System.Runtime.Serialization.DataMember> Public IsDataReader As Boolean
    <System.Runtime.Serialization.DataMember> Public SlaveName As String
End Class


<System.Serializable(), System.Runtime.Serialization.DataContract([Namespace]:="http://vendor.example/Schemas/")> _
Public NotInheritable Class KLS_GetNewEntitySidxResponse
    <System.Runtime.Serialization.DataMember> Public sIdx As Integer
End Class

<System.Serializable(), System.Runtime.Serialization.DataContract([Namespace]:="http://vendor.example/Schemas/")> _
Public NotInheritable Class KLS_GetNewJarrIdxRequest
    <System.Runtime.Serialization.DataMember> Public DbNam As String
    <System.Runtime.Serialization.DataMember> Public iDDj As Int16
    <System.Runtime.Serialization.DataMember> Public iMap0 As Int16
    ''' <summary>
    ''' ULong is an unsigned 64-bit value, so it can carry hashes above Long.MaxValue without going
    ''' negative.
    ''' </summary>
    <System.Runtime.Serialization.DataMember> Public HshJ_ULong As ULong
    <System.Runtime.Serialization.DataMember> Public IsDataEntryPhisical As Boolean
End Class

<System.Serializable(), System.Runtime.Serialization.DataContract([Namespace]:="http://vendor.example/Schemas/")> _
Public NotInheritable Class KLS_SetNewJarrIdxRequest
    <System.Runtime.Serialization.DataMember> Public DbNam As String
    <System.Runtime.Serialization.DataMember> Public SlaveName As String
    ''' <summary>
    ''' iDDj is an Integer here but an Int16 in KLS_GetNewJarrIdxRequest, so a value copied into
    ''' that type must fit in -32768 to 32767.
    ''' </summary>
    <System.Runtime.Serialization.DataMember> Public iDDj As Integer
    <System.Runtime.Serialization.DataMember> Public IdxMax As Integer
    ''' <summary>
    ''' The maps are keyed by Decimal, Double and ULong, and the key's exact value and type are part
    ''' of the lookup.
    ''' </summary>
    <System.Runtime.Serialization.DataMember> Public Jarr128 As Dictionary(Of Decimal, Integer)
    <System.Runtime.Serialization.DataMember> Public Jarr064 As Dictionary(Of Double, Integer)
    ''' <summary>
    ''' An array of dictionaries: each element is serialized as its own key/value list, and an unset
    ''' array is sent as nil.
    ''' </summary>
    <System.Runtime.Serialization.DataMember> Public JarrTEN() As Dictionary(Of ULong, Integer)
End Class

<System.Serializable(), System.Runtime.Serialization.DataContract([Namespace]:="http://vendor.example/Schemas/")> _
Public NotInheritable Class KLS_GetNewJarrIdxResponse
    <System.Runtime.Serialization.DataMember> Public IdxMax As Integer
End Class


<System.Serializable(), System.Runtime.Serialization.DataContract([Namespace]:="http://vendor.example/Schemas/")> _
Public NotInheritable Class KLS_SetNewJarrIdxResponse
    <System.Runtime.Serialization.DataMember> Public Succeded As Boolean
End Class


<System.Serializable(), System.Runtime.Serialization.DataContract([Namespace]:="http://vendor.example/Schemas/")> _
Public NotInheritable Class GetServerAddressRequest
    <System.Runtime.Serialization.DataMember> Public UserName As String
End Class

<System.Serializable(), System.Runtime.Serialization.DataContract([Namespace]:="http://vendor.example/Schemas/")> _
Public NotInheritable Class GetServerAddressResponse
    <System.Runtime.Serialization.DataMember> Public Address As String
    <System.Runtime.Serialization.DataMember> Public Port As Integer
    <System.Runtime.Serialization.DataMember> Public SlaveName As String
    ''' <summary>
    ''' Declaring this constructor removes VB's implicit parameterless one, so callers must supply
    ''' all three values. The DataContractSerializer does not run constructors when it deserializes,
    ''' so incoming messages are still read.
    ''' </summary>
    Public Sub New(ByVal _Address As String, ByVal _Port As Integer, ByVal _SlaveName As String)
        Address = _Address
        Port = _Port
        SlaveName = _SlaveName
    End Sub
End Class

End Namespace
