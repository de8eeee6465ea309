' Declares the data shapes and shared state used while reading data into the database, with a few
' helpers. CreateCallback and ProtocolIsAscii serve protocol handling. The structures hold
' per-read cube versions, entities, relations, values and per-field buffers. oFrxType bundles what
' one read needs, including its DReadStatistics. CommonXMLtype keeps the latest statistics per
' protocol in bm1Common.xml, read by CommonXmlLoad and rewritten by CommonXmlSave_DReadProt.
Imports System.IO
Imports System.Text
Imports System.Reflection

Imports COMMON_TYPES_NET
Imports BoardAdapters.Utils
Imports BoardSharedStructures
Imports BoardUtilities
Public Module TYPES_DREAD
    ''' <summary>
    ''' The callback receives the state as Object and casts it back with DirectCast, so passing
    ''' anything other than an oStmType raises InvalidCastException before GetAsciiProtocol runs.
    ''' </summary>
    Public Function CreateCallback(ByVal oStm As oStmType) As BoardConnectorStreamReaderCallback
        Dim ReadCallback As New BoardConnectorStreamReaderCallback With {.oStm = oStm}
        ReadCallback.CallbackFunc = Function(__oStm As Object, prot As Integer) DataReadParams.GetAsciiProtocol(DirectCast(__oStm, oStmType), prot)
        Return ReadCallback
    End Function

    ''' <summary>
    ''' Protocols 1 through 10000 inclusive count as ASCII: 10000 gives True, while 0, negatives and
    ''' 10001 give False.
    ''' </summary>
    Public Function ProtocolIsAscii(prot As Short) As Boolean
        Return prot > 0 AndAlso prot <= 10000
    End Function

    Public Structure readCubeVerType
        Public oBuf As THREADS.oBufType '???serve?
        Public DDv As Short
        Public oDDv As TYPES_DB.DDvType
        Public tbl As String
        Public tblH As String
        Public TABL As Short
        Public valn As Short
        Public nrd As Short
        Public CNJ As Short
        Public acr As Short
        Public divi As Single
        Public repl As Short
        ''' <summary>
        ''' VBFixedArray only declares an upper bound of 32 for VB file I/O and allocates nothing;
        ''' Initialize must run before these arrays are touched.
        ''' </summary>
        <VBFixedArray(32)> Public enti() As Integer
        <VBFixedArray(32)> Public kpag() As Decimal
        <VBFixedArray(32)> Public isj() As Boolean

        ''' <summary>
        ''' ReDim with bound 32 yields 33 elements, indices 0 to 32, matching the declared
        ''' VBFixedArray bound.
        ''' </summary>
        Public Sub Initialize()
            oBuf = New THREADS.oBufType
            ReDim enti(32)
            ReDim kpag(32)
            ReDim isj(32)
        End Sub
    End Structure

   
    Public Structure readEtype
        Public TABL As Short
        Public name As String
        Public eidx As Integer
        Public tidx As Integer
        Public scod As Integer
        Public wCod As Integer
        Public sdes As Integer
        Public wDes As Integer
        Public code As String
        Public appn As Short
        Public desc As String
        Public descrepl As Short
        Public reload As Boolean
    End Structure

    <Serializable> Public Structure readRtype
        Public less As Short
        Public more As Short
        Public offs As Short
    End Structure


    Public Structure readCubeType 'struttura di memorizzazione valori cubo
        Public VarVal As String
        Public VarDbl As Double
        Public VarValOK As Boolean
        Public VarValType As Byte
        Public sVal As Integer
        Public wVal As Integer
        Public divi As Single
    End Structure
  

    ''' <summary>
    ''' Each Fbuf structure in this module sizes f to the h_FLD_UB of DDv wDDv, giving h_FLD_UB + 1
    ''' slots. ReDim without Preserve discards any earlier contents.
    ''' </summary>
    <Serializable> Public Structure FbufDType
        Public f() As Double
        Sub InitializeFbuf(oStm As oStmType, ByVal wDDv As Short)
            ReDim f(oStm.oDtb.DDv(wDDv).h_FLD_UB)
        End Sub
    End Structure


    <Serializable> Public Structure FbufIType
        Public f() As Short
        Sub InitializeFbuf(oStm As oStmType, ByVal wDDv As Short)
            ReDim f(oStm.oDtb.DDv(wDDv).h_FLD_UB)
        End Sub
    End Structure


    <Serializable> Public Structure FbufCType
        Public f() As Double
        Sub InitializeFbuf(oStm As oStmType, ByVal wDDv As Short)
            ReDim f(oStm.oDtb.DDv(wDDv).h_FLD_UB)
        End Sub
    End Structure

    <Serializable> Public Structure FbufT1Type
        Public f() As String
        Sub InitializeFbuf(oStm As oStmType, ByVal wDDv As Short)
            ReDim f(oStm.oDtb.DDv(wDDv).h_FLD_UB)
        End Sub
    End Structure

    <Serializable> Public Structure FbufT3Type
        Public f() As Byte
        Sub InitializeFbuf(oStm As oStmType, ByVal wDDv As Short)
            ReDim f(oStm.oDtb.DDv(wDDv).h_FLD_UB)
        End Sub
    End Structure

    <Serializable> Public Structure FbufBType
        Public f() As String
        Sub InitializeFbuf(oStm As oStmType, ByVal wDDv As Short)
            ReDim f(oStm.oDtb.DDv(wDDv).h_FLD_UB)
        End Sub
    End Structure

    <Serializable> Public Structure FbufGType
        Public f() As Date
        Sub InitializeFbuf(oStm As oStmType, ByVal wDDv As Short)
            ReDim f(oStm.oDtb.DDv(wDDv).h_FLD_UB)
        End Sub
    End Structure

End Module

''' <summary>
''' Public fields are what XmlSerializer writes, so each one here appears in bm1Common.xml.
''' </summary>
Public NotInheritable Class DReadStatistics

    Public prot As Short
    Public Execute As Boolean
    Public Done As Boolean = False
    Public SelectedFile As String
    Public OnErrStop As Boolean
    Public DoLogFile As Boolean
    Public LastDate As String
    Public ElapsedTimeDbl As Double

    Public RecordsRead As Integer
    Public RecordsDiscarded As Integer

    Public ErrorMessage As String

End Class

Public NotInheritable Class CommonXMLtype

    ''' <summary>
    ''' Keyed by protocol number; the save method removes before adding, so each protocol holds at
    ''' most one entry.
    ''' </summary>
    Public DReadStats As New GenericSerializableHashtable(Of Integer, DReadStatistics)

    ''' <summary>
    ''' Reads the file only on a non-slave database where it exists, otherwise returns an empty
    ''' instance. Deserialization errors propagate to the caller.
    ''' </summary>
    Public Shared Function CommonXmlLoad(oStm As COMMON_TYPES_NET.oStmType) As CommonXMLtype
        ''questo serve?
        If oStm.oDtb.iSlave = False AndAlso FileExists(oStm.oDtb.pathDbNam & "bm1Common.xml") Then
            Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(CommonXMLtype))
            Using nfs As New FileStream(oStm.oDtb.pathDbNam & "bm1Common.xml", FileMode.Open, FileAccess.Read)
                CommonXmlLoad = DirectCast(ser.Deserialize(nfs), CommonXMLtype)
            End Using
        Else
            CommonXmlLoad = New CommonXMLtype
        End If
    End Function

    ''' <summary>
    ''' Inside SLK_DataDictionary the entry for this protocol is replaced. The whole object is
    ''' rewritten to bm1Common.xml only when KLSsharedStorage is False, deleting the old file first.
    ''' Returns True or throws.
    ''' </summary>
    Function CommonXmlSave_DReadProt(oStm As COMMON_TYPES_NET.oStmType, HereReadStats As DReadStatistics) As Boolean
        SyncLock oStm.oDtb.SLK_DataDictionary


            Dim iKey As Short = HereReadStats.prot
            If DReadStats.Contains(iKey) Then DReadStats.Remove(iKey)
            DReadStats.Add(iKey, HereReadStats)

            'questo serve?
            If oStm.oDtb.KLSsharedStorage = False Then
                Dim ser As New System.Xml.Serialization.XmlSerializer(GetType(CommonXMLtype))
                Z_Users.FileKill(oStm.oDtb.pathDbNam & "bm1Common.xml")
                Using nfs As New FileStream(oStm.oDtb.pathDbNam & "bm1Common.xml", FileMode.Create)
                    ser.Serialize(nfs, Me)
                End Using
            End If

            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' XmlSerializer requires this public parameterless constructor.
    ''' </summary>
    Sub New()

    End Sub
End Class

Public NotInheritable Class oFrxType
    Public Stats As New DReadStatistics
    Public ReaderProt As New DReadProtocol

    Public oReadFinalize As FRX_00.ReadFinalizeType

    Public total As Double
    Public BEng128required As Boolean
    Public DDreset As Boolean
    Public ODBCmode As Boolean
    Public CSVmode As Boolean
    Public HasHeaders As Boolean
    Public HTTPmode As Boolean
    Public Encoding As String
    Public IsMeasureMD As Boolean
    Public UseFilters As Boolean
    Public LockDtb As Boolean

    Public IsBit As Boolean
    Public bmdWrite As Boolean
    Public AnyAppend As Boolean


    Public ReaderFieldTipo() As Short
    Public ReaderFieldID() As Integer
    Public ReaderFieldNr As Short

    Public ETLon As Boolean
    Public SampleTopRecs As Integer

    Public MaxBuf As Short
    Public RecBuf As Short
    Public iacr As Short 'variabile fictious indice accumulator
    Public Rents() As TYPES_DREAD.readEtype
    Public Rels() As TYPES_DREAD.readRtype 'dimensiono per arco temporale
    Public RVars() As TYPES_DREAD.readCubeVerType
    Public Vals() As TYPES_DREAD.readCubeType

    Public ValAcr(,,) As String '----- valori delle variabili che non hanno cubo (memorizzati come stringhe)
    Public PghAcr064(,,) As Double  '--- valori delle variabili che non hanno cubo  x16
    Public PghAcr128(,,) As Decimal  '--- valori delle variabili che non hanno cubo  x16
    Public Eax() As Integer
    Public EaMax As Short
    Public eacr As Short
    Public oldREnts() As String 'tengo conto di un time split nel caso RRalB ed usato in  fillPagDFltE e altri per gestire f(r) 

    Public Pbuf128(,) As Decimal 'contiene i PBuf in 128bit
    Public frI As Short
    Public frE As Short
    Public frEI As Short
    Public frR As Short
    Public frCubeVer As Short
    Public frCube As Short

    Public wmaxlen As Short

    Public DataReadMode As DataReadModeEnum

    Public ODBCerror As String


    Public rigaSplit() As String
    Public nrrec As Integer
    Public ets As Short
    Public et As Short
    Public etw As Short
    Public etnr As Integer
    Public etiType As Integer
    Public etidx As Integer
    Public wE As Short
    Public etcod As String
    Public etcod1 As String
    Public etcodl As String
    Public etcodl1 As String
    Public etsub() As Integer
    Public etvar() As Integer

    Public inizio As Double
    Public tparz As Double

    Public DayWeekRelOffs As Short

    Public EngEtl As New ComputeClass

    Public FlatMDX As New SKE_MDX_FRX

    Public HideCol1 As Boolean
    ''' <summary>
    ''' Separator used by SetRigaSplitted; semicolon unless changed.
    ''' </summary>
    Public CSVchar As Char = ";"c
    Public tenRentsXCDR As Dictionary(Of Short, XCDRtype)

    ''' <summary>
    ''' Returns True only when splitting gives at least one field. If GetRigaSplitted throws,
    ''' rigaSplit keeps its previous value; if it returns Nothing, rigaSplit becomes Nothing and the
    ''' Length check's exception yields False.
    ''' </summary>
    Public Function SetRigaSplitted(ByVal riga As String, Optional ByVal FastForChunks As Boolean = False) As Boolean
        Try
            Me.rigaSplit = BEng_DB.GetRigaSplitted(riga, CSVchar, FastForChunks)
            SetRigaSplitted = (Me.rigaSplit.Length > 0)
        Catch ex As Exception
            SetRigaSplitted = False
        End Try
    End Function


End Class
