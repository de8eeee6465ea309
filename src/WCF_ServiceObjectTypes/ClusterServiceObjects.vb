' Data contracts exchanged between master and slaves in the cluster service: per-database and
' per-slave configuration, plus the delta payloads a download carries. KLSdeltaEntsType,
' KLSdeltaJarrsType and KLSdeltaCubesType gather changes into nested dictionaries, keyed first by
' an Int16 group and then by index or hash. Their merge methods keep the first value written per
' key. The cube and jarr deltas are sized by an upper map bound, MapsNR0, that must also be passed
' to their IsEmpty. KLM_DLRequest bundles the three deltas for the master download and can save
' itself to a per-day file. KLE_DLResponse returns them to a slave together with the timing for
' its next download.
Imports System.Xml.Serialization
Imports BoardUtilities
Imports CLST_DB_TAB

Namespace WCF_ServiceObjectTypes

    ''' <summary>
    ''' Per-database record. Fields marked XmlIgnore stay in the data contract but are left out of
    ''' XML serialization.
    ''' </summary>
    <Serializable(), System.Runtime.Serialization.DataContract(namespace:="http://jalmenia.com/Schemas/")>
    Public NotInheritable Class ClusteredDBtype
        'use next public property as Primary Key
        <System.Runtime.Serialization.DataMember> Public DataMartProfile As String
        ''' <summary>
        ''' The name-only constructor sets this to an empty string; the parameterless constructor
        ''' leaves it Nothing.
        ''' </summary>
        <System.Runtime.Serialization.DataMember> Public LocalTemporaryCubes As String

        'these values must be distinct for Master & each Slave
        <System.Runtime.Serialization.DataMember, XmlIgnore> Public TodayNr As Integer
        ''' <summary>
        ''' Not set by either constructor, so it starts at 0 until assigned.
        ''' </summary>
        <System.Runtime.Serialization.DataMember, XmlIgnore> Public DLCounter As Long

        Public Sub New()
        End Sub

        Public Sub New(ByVal _DataMartProfile As String)
            DataMartProfile = _DataMartProfile
            LocalTemporaryCubes = String.Empty
        End Sub

    End Class

    <Serializable(), System.Runtime.Serialization.DataContract(namespace:="http://jalmenia.com/Schemas/")>
    Public NotInheritable Class SlaveDataType
        ''' <summary>
        ''' Per-slave configuration plus runtime state. The fields marked XmlIgnore travel in the
        ''' data contract but are excluded from XML output.
        ''' </summary>
        <System.Runtime.Serialization.DataMember> Public SlaveName As String
        <System.Runtime.Serialization.DataMember> Public SlaveAddress As String
        <System.Runtime.Serialization.DataMember> Public BasePort As Integer
        <System.Runtime.Serialization.DataMember> Public MasterAddress As String
        <System.Runtime.Serialization.DataMember> Public DbSharedStoragePath As String
        <System.Runtime.Serialization.DataMember> Public OverallProfile As String
        <System.Runtime.Serialization.DataMember> Public PerformanceIndex As Integer
        ''' <summary>
        ''' Delay and UploadInterval_min are Single values copied straight from the constructor
        ''' arguments; this class does no range checking.
        ''' </summary>
        <System.Runtime.Serialization.DataMember> Public Delay As Single
        <System.Runtime.Serialization.DataMember> Public UploadInterval_min As Single
        <System.Runtime.Serialization.DataMember> Public DataConsumer As Boolean
        <System.Runtime.Serialization.DataMember> Public DataProvider As Boolean
        <System.Runtime.Serialization.DataMember> Public CubesAutoAlign As Boolean
        <System.Runtime.Serialization.DataMember> Public SparsityAutoRenew As Boolean
        'following property is NOT serialized
        <System.Runtime.Serialization.DataMember, XmlIgnore> Public PrivateNetwork As Boolean
        'following variables are calculated on Run
        <System.Runtime.Serialization.DataMember, XmlIgnore> Public UsersNr As Integer
        <System.Runtime.Serialization.DataMember, XmlIgnore> Public LastDownloadTime As Date
        ''' <summary>
        ''' Set to True by RemoteClusterService.KLM_DL when a download to this slave's SlaveAddress
        ''' fails.
        ''' </summary>
        <System.Runtime.Serialization.DataMember, XmlIgnore> Public Disconnected As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The parameterless constructor leaves every field at its default. This one also switches
        ''' DataConsumer, DataProvider and CubesAutoAlign on and SparsityAutoRenew off.
        ''' </summary>
        Public Sub New(ByVal _SlaveName As String, _
                       ByVal _Address As String, _
                       ByVal _BasePort As Integer, _
                       ByVal _MasterAddress As String, _
                       ByVal _DbStoragePath As String, _
                       ByVal _OverallProfile As String, _
                       ByVal _PerformanceIndex As Integer, _
                       ByVal _Delay As Single, _
                       ByVal _UploadInterval As Single, _
                       ByVal _PrivateNetwork As Boolean)
            SlaveName = _SlaveName
            SlaveAddress = _Address
            BasePort = _BasePort
            MasterAddress = _MasterAddress
            DbSharedStoragePath = _DbStoragePath
            OverallProfile = _OverallProfile
            PerformanceIndex = _PerformanceIndex
            Delay = _Delay
            UploadInterval_min = _UploadInterval
            ' UsersNr starts at 0 and LastDownloadTime and Disconnected keep their defaults until
            ' the run updates them.
            UsersNr = 0

            PrivateNetwork = _PrivateNetwork

            DataConsumer = True
            DataProvider = True
            CubesAutoAlign = True
            SparsityAutoRenew = False

        End Sub

    End Class

    '##################################################################################################################################
    '##################################################################################################################################
    '#################################################       SLAVE TO MASTER       ####################################################
    '##################################################################################################################################
    '##################################################################################################################################

#Region "Download from Master by each Slave"

#Region "Merge"

    ''' <summary>
    ''' One changed entity element: its index, code, description, and a map from relation offset to
    ''' the related index.
    ''' </summary>
    <Serializable(), System.Runtime.Serialization.DataContract(namespace:="http://jalmenia.com/Schemas/")>
    Public NotInheritable Class KLSdeltaElementType
        <System.Runtime.Serialization.DataMember> Public Sidx As Integer
        <System.Runtime.Serialization.DataMember> Public Code As String
        <System.Runtime.Serialization.DataMember> Public Desc As String
        ''' <summary>
        ''' Both constructors allocate this map, so merges can write into it without a null check.
        ''' </summary>
        <System.Runtime.Serialization.DataMember> Public RelsOffsMoreIdx As Dictionary(Of Int16, Integer)
        Public Sub New()
            RelsOffsMoreIdx = New Dictionary(Of Int16, Integer)
        End Sub
        Public Sub New(ByVal _sIdx As Integer, ByVal _Cod As String, ByVal _Des As String)
            RelsOffsMoreIdx = New Dictionary(Of Int16, Integer)
            Code = _Cod
            Desc = _Des
            Sidx = _sIdx
        End Sub
    End Class

    <Serializable(), System.Runtime.Serialization.DataContract(namespace:="http://jalmenia.com/Schemas/")>
    Public NotInheritable Class KLSdeltaEntsType
        ''' <summary>
        ''' Outer key is the Int16 group passed as iDDe; inner key is the element index sIdx.
        ''' </summary>
        <System.Runtime.Serialization.DataMember> Public DDeElements As Dictionary(Of Int16, Dictionary(Of Integer, KLSdeltaElementType))
        Public Sub New()
            DDeElements = New Dictionary(Of Int16, Dictionary(Of Integer, KLSdeltaElementType))
        End Sub

        ''' <summary>
        ''' First write wins: an existing element is left untouched. If MergeRels created it first,
        ''' its Code and Desc stay empty. For example, MergeRels(2, 7, 1, 40) followed by
        ''' MergeElement(2, 7, "A", "B") leaves Code empty.
        ''' </summary>
        Public Sub MergeElement(ByVal iDDe As Int16, ByVal sIdx As Integer, ByVal Cod As String, ByVal Des As String)
            If (Not DDeElements.ContainsKey(iDDe)) Then DDeElements.Add(iDDe, New Dictionary(Of Integer, KLSdeltaElementType))
            If (Not DDeElements(iDDe).ContainsKey(sIdx)) Then DDeElements(iDDe)(sIdx) = New KLSdeltaElementType(sIdx, Cod, Des)
        End Sub
        ''' <summary>
        ''' Creates a placeholder element with empty Code and Desc if needed. Unlike MergeElement, a
        ''' repeated offset overwrites the earlier MoreIdx, so the last write wins.
        ''' </summary>
        Public Sub MergeRels(ByVal iDDe As Int16, ByVal sIdx As Integer, ByVal offs As Int16, ByVal MoreIdx As Integer)
            If (Not DDeElements.ContainsKey(iDDe)) Then DDeElements.Add(iDDe, New Dictionary(Of Integer, KLSdeltaElementType))
            If (Not DDeElements(iDDe).ContainsKey(sIdx)) Then DDeElements(iDDe)(sIdx) = New KLSdeltaElementType(sIdx, String.Empty, String.Empty)
            DDeElements(iDDe)(sIdx).RelsOffsMoreIdx(offs) = MoreIdx
        End Sub
        ''' <summary>
        ''' Groups are only added together with an element, so a zero group count means no elements
        ''' were merged.
        ''' </summary>
        Public Function IsEmpty() As Boolean
            Return (DDeElements.Count = 0)
        End Function
    End Class

    <Serializable(), System.Runtime.Serialization.DataContract(namespace:="http://jalmenia.com/Schemas/")>
    Public NotInheritable Class KLSdeltaCubesType
        ''' <summary>
        ''' CubeIdxsToClear and TimeIdxsToClear are not examined by IsEmpty, so a delta holding only
        ''' clear requests still reports empty.
        ''' </summary>
        <System.Runtime.Serialization.DataMember> Public CubeIdxsToClear As HashSet(Of Int32)
        <System.Runtime.Serialization.DataMember> Public TimeIdxsToClear As KeyValuePair(Of Int16, List(Of Integer))
        <System.Runtime.Serialization.DataMember> Public iDDv128 As Dictionary(Of Int16, Dictionary(Of TypedPairFast(Of Int32, Decimal), DeltaCubeBitsAndValuesType))
        <System.Runtime.Serialization.DataMember> Public iDDv064 As Dictionary(Of Int16, Dictionary(Of TypedPairFast(Of Int32, Double), DeltaCubeBitsAndValuesType))
        ''' <summary>
        ''' Array of per-map dictionaries, indexed 0 to MapsNR0.
        ''' </summary>
        <System.Runtime.Serialization.DataMember> Public iDDvTEN As Dictionary(Of Int16, Dictionary(Of UInt32(), Dictionary(Of Integer, DeltaCubeBitsAndValuesType)))()

        ''' <summary>
        ''' MapsNR0 is an upper bound, not a count: 2 gives iDDvTEN indices 0 to 2, three
        ''' dictionaries.
        ''' </summary>
        Public Sub New(ByVal MapsNR0 As Int16)
            CubeIdxsToClear = New HashSet(Of Int32)

            ' KeyValuePair is a structure, so Nothing leaves it at its default: key 0 and a
            ' Nothing list.
            TimeIdxsToClear = Nothing

            iDDv128 = New Dictionary(Of Int16, Dictionary(Of TypedPairFast(Of Int32, Decimal), DeltaCubeBitsAndValuesType))
            iDDv064 = New Dictionary(Of Int16, Dictionary(Of TypedPairFast(Of Int32, Double), DeltaCubeBitsAndValuesType))
            ReDim iDDvTEN(MapsNR0)
            For iMap0 As Int16 = 0 To MapsNR0
                iDDvTEN(iMap0) = New Dictionary(Of Int16, Dictionary(Of UInt32(), Dictionary(Of Integer, DeltaCubeBitsAndValuesType)))
            Next

        End Sub

        ''' <summary>
        ''' Must receive a MapsNR0 no larger than the one used at construction, or the loop indexes
        ''' past the end of iDDvTEN.
        ''' </summary>
        Public Function IsEmpty(ByVal MapsNR0 As Int16) As Boolean
            If (iDDv064.Count <> 0 OrElse iDDv128.Count <> 0) Then Return False
            For iMap0 As Int16 = 0 To MapsNR0
                If (iDDvTEN(iMap0).Count <> 0) Then Return False
            Next
            Return True
        End Function

    End Class

    <Serializable(), System.Runtime.Serialization.DataContract(namespace:="http://jalmenia.com/Schemas/")>
    Public NotInheritable Class KLSdeltaJarrsType
        ''' <summary>
        ''' Per-group maps from a hash value to an index, one map per hash width, with JarrTEN
        ''' holding one such map per map index.
        ''' </summary>
        <System.Runtime.Serialization.DataMember> Public Jarr128 As Dictionary(Of Int16, Dictionary(Of Decimal, Int32))
        <System.Runtime.Serialization.DataMember> Public Jarr064 As Dictionary(Of Int16, Dictionary(Of Double, Int32))
        <System.Runtime.Serialization.DataMember> Public JarrTEN As Dictionary(Of Int16, Dictionary(Of ULong, Int32))()

        ''' <summary>
        ''' Same sizing rule as KLSdeltaCubesType: MapsNR0 is the last valid index of JarrTEN.
        ''' </summary>
        Public Sub New(ByVal MapsNR0 As Int16)
            Jarr128 = New Dictionary(Of Int16, Dictionary(Of Decimal, Int32))
            Jarr064 = New Dictionary(Of Int16, Dictionary(Of Double, Int32))
            ReDim JarrTEN(MapsNR0)
            For iMap0 As Int16 = 0 To MapsNR0
                JarrTEN(iMap0) = New Dictionary(Of Int16, Dictionary(Of ULong, Int32))
            Next
        End Sub

        ''' <summary>
        ''' First write wins per hash: an existing Idx for HshJ is kept, and later Idx values for
        ''' the same hash are dropped.
        ''' </summary>
        Public Sub MergeJarr128(ByVal iDDj As Int16, ByVal HshJ As Decimal, ByVal Idx As Int32)
            If (Not Jarr128.ContainsKey(iDDj)) Then Jarr128.Add(iDDj, New Dictionary(Of Decimal, Int32))
            If (Not Jarr128(iDDj).ContainsKey(HshJ)) Then Jarr128(iDDj)(HshJ) = Idx
        End Sub

        Public Sub MergeJarr064(ByVal iDDj As Int16, ByVal HshJ As Double, ByVal Idx As Int32)
            If (Not Jarr064.ContainsKey(iDDj)) Then Jarr064.Add(iDDj, New Dictionary(Of Double, Int32))
            If (Not Jarr064(iDDj).ContainsKey(HshJ)) Then Jarr064(iDDj)(HshJ) = Idx
        End Sub

        ''' <summary>
        ''' iMap0 must lie in 0 to MapsNR0 as sized by the constructor; the inner group and hash
        ''' follow the same first-write-wins rule.
        ''' </summary>
        Public Sub MergeJarrTEN(ByVal iMap0 As Int16, ByVal iDDj As Int16, ByVal HshJ As ULong, ByVal Idx As Int32)
            If (Not JarrTEN(iMap0).ContainsKey(iDDj)) Then JarrTEN(iMap0).Add(iDDj, New Dictionary(Of ULong, Int32))
            If (Not JarrTEN(iMap0)(iDDj).ContainsKey(HshJ)) Then JarrTEN(iMap0)(iDDj)(HshJ) = Idx
        End Sub
        ''' <summary>
        ''' Checks the two flat maps first, then each per-map dictionary up to MapsNR0, which must
        ''' match the constructor's bound.
        ''' </summary>
        Public Function IsEmpty(ByVal MapsNR0 As Int16) As Boolean
            If (Jarr064.Count <> 0 OrElse Jarr128.Count <> 0) Then Return False
            For iMap0 As Int16 = 0 To MapsNR0
                If (JarrTEN(iMap0).Count <> 0) Then Return False
            Next
            Return True
        End Function
    End Class

    <Serializable(), System.Runtime.Serialization.DataContract(namespace:="http://jalmenia.com/Schemas/")>
    Public NotInheritable Class DeltaCubeBitsAndValuesType
        ''' <summary>
        ''' Both arrays are sized h_FLD_UB + 1, for example h_FLD_UB = 4 gives five bits and wrecX
        ''' indices 0 to 4.
        ''' </summary>
        <System.Runtime.Serialization.DataMember> Public Bits As BitArray
        <System.Runtime.Serialization.DataMember> Public wrecX As Object()

        Public Sub New(ByVal h_FLD_UB As Int16, ByVal RedimWrecX As Boolean)
            Bits = New BitArray(h_FLD_UB + 1)
            ' When RedimWrecX is False, wrecX stays Nothing and only the bit array exists.
            If (RedimWrecX) Then
                ReDim wrecX(h_FLD_UB)
            End If
        End Sub
    End Class

#End Region

#Region "Request: KLM_DL"
    <Serializable(), System.Runtime.Serialization.DataContract(namespace:="http://jalmenia.com/Schemas/")>
    Public NotInheritable Class KLM_DLRequest
        <System.Runtime.Serialization.DataMember> Public DbNam As String
        <System.Runtime.Serialization.DataMember> Public TodayNR As Integer
        <System.Runtime.Serialization.DataMember> Public DLCounter As Long
        <System.Runtime.Serialization.DataMember> Public KLMdeltaCubes As KLSdeltaCubesType
        <System.Runtime.Serialization.DataMember> Public KLMdeltaJarrs As KLSdeltaJarrsType
        <System.Runtime.Serialization.DataMember> Public KLMdeltaEnts As KLSdeltaEntsType
        ''' <summary>
        ''' Not marked DataMember and set only by the full constructor, so Save works only on
        ''' instances built that way.
        ''' </summary>
        Private DailyFileName As String

        Public Sub New()

        End Sub

        ''' <summary>
        ''' With Initialize False, every field stays at its default: Nothing for references and 0
        ''' for numbers. With True, the deltas are sized from oDtb.MAPSnr0.
        ''' </summary>
        Public Sub New(ByVal Initialize As Boolean, ByVal oDtb As oDtbType)
            If (Initialize) Then
                DbNam = String.Empty
                TodayNR = 0
                DLCounter = 0
                KLMdeltaCubes = New KLSdeltaCubesType(oDtb.MAPSnr0)
                KLMdeltaJarrs = New KLSdeltaJarrsType(oDtb.MAPSnr0)
                KLMdeltaEnts = New KLSdeltaEntsType
            End If
        End Sub

        Public Sub New(ByVal _oDtb As oDtbType, _
                ByVal _TodayNR As Integer, _
                ByVal _DLCounter As Long, _
                ByVal _KLMdeltaEnts As KLSdeltaEntsType, _
                ByVal _KLMdeltaJarrs As KLSdeltaJarrsType, _
                ByVal _KLMdeltaCubes As KLSdeltaCubesType)
            DbNam = _oDtb.DbNam

            TodayNR = _TodayNR
            DLCounter = _DLCounter
            KLMdeltaEnts = _KLMdeltaEnts
            KLMdeltaJarrs = _KLMdeltaJarrs
            KLMdeltaCubes = _KLMdeltaCubes
            ' Uses today's whole-day OLE Automation date number as the file name, so every request
            ' built on the same day targets the same .dat file in KLMdailyFilePath.
            DailyFileName = System.IO.Path.Combine(_oDtb.KLMdailyFilePath, Today.ToOADate.ToString & ".dat")
        End Sub

        ''' <summary>
        ''' Writes the whole request to DailyFileName through SerializationHelper.
        ''' </summary>
        Public Sub Save()
            SerializationHelper.SerializeToBinaryFile(Me, DailyFileName)
        End Sub
    End Class

    <Serializable(), System.Runtime.Serialization.DataContract(namespace:="http://jalmenia.com/Schemas/")>
    Public NotInheritable Class KLM_DLResponse
        ''' <summary>
        ''' The only field in the master's reply to KLM_DL.
        ''' </summary>
        <System.Runtime.Serialization.DataMember> Public ErrorCode As Integer

        Public Sub New()
        End Sub

    End Class

#End Region

#Region "Request: KLE_DL"
    <Serializable(), System.Runtime.Serialization.DataContract(namespace:="http://jalmenia.com/Schemas/")>
    Public NotInheritable Class KLE_DLRequest
        <System.Runtime.Serialization.DataMember> Public DbNam As String
        ''' <summary>
        ''' The sender logs KLE_DL failures against DbNam and SlaveName.
        ''' </summary>
        <System.Runtime.Serialization.DataMember> Public SlaveName As String

        Public Sub New()
            'do nothing --- reserved for serialization
        End Sub

    End Class

    <Serializable(), System.Runtime.Serialization.DataContract(namespace:="http://jalmenia.com/Schemas/")>
    Public NotInheritable Class KLE_DLResponse
        <System.Runtime.Serialization.DataMember> Public DbNam As String
        <System.Runtime.Serialization.DataMember> Public KLMdeltaCubes As KLSdeltaCubesType
        <System.Runtime.Serialization.DataMember> Public KLMdeltaJarrs As KLSdeltaJarrsType
        <System.Runtime.Serialization.DataMember> Public KLMdeltaEnts As KLSdeltaEntsType
        <System.Runtime.Serialization.DataMember> Public DownloadInterval_ms As Integer
        <System.Runtime.Serialization.DataMember> Public NextDownloadInterval_ms As Integer

        ''' <summary>
        ''' Requires DTBs to contain _DbNam, because the lookup feeds KLMgetCubesCompact. The jarr
        ''' and entity deltas are passed through unchanged.
        ''' </summary>
        Public Sub New(ByVal _DbNam As String, _
            ByVal _KLMdeltaCubes As KLSdeltaCubesType, _
            ByVal _KLMdeltaJarrs As KLSdeltaJarrsType, _
            ByVal _KLMdeltaEnts As KLSdeltaEntsType)

            DbNam = _DbNam
            Dim oDtb As oDtbType = DTBs(_DbNam)
            KLMdeltaCubes = KLMgetCubesCompact(oDtb, _KLMdeltaCubes)
            KLMdeltaJarrs = _KLMdeltaJarrs
            KLMdeltaEnts = _KLMdeltaEnts

            ' Converts the configured minutes to milliseconds, for example 5 minutes gives 300000.
            DownloadInterval_ms = CLST_VISIBLE_CommonTypes.MasterParams.DownloadInterval_min * 60000


            ' Milliseconds until KLM_NextDownLoadTime_ms within a day, plus random jitter.
            ' GetTickCount is folded into 0 to 86399999 by adding a day and taking Mod again. Rnd
            ' in [0, 1) makes the jitter 1% to 11% of DownloadMaxDelay_sec in ms, so 600 seconds
            ' gives 6000 to 66000 ms.
            NextDownloadInterval_ms = CInt(KLM_NextDownLoadTime_ms - ((GetTickCount() Mod 86400000) + 86400000) Mod 86400000 + _
                CLST_VISIBLE_CommonTypes.MasterParams.DownloadMaxDelay_sec * 1000 * (Rnd() + 0.1) / 10)
            ' A target earlier in the day wraps to tomorrow. For example, next time 3600000,
            ' current 82800000 and jitter 10000 give -79190000, and adding 86400000 yields
            ' 7210000.
            If (NextDownloadInterval_ms < 0) Then NextDownloadInterval_ms += 86400000

        End Sub

    End Class

#End Region

#End Region



End Namespace
