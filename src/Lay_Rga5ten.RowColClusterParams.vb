' Resolves the grid row and column where a target value lands, and loads the master and slave
' cluster settings from XML files next to the executing assembly. A target is packed as row *
' 100000 + column, so integer division by 100000 gives the row and the remainder gives the column.
' When the row must come from another layout instance, the lookup scans every instance's enabled
' target slots and returns the matching job row. MasterParamsType.Load must run before
' SlaveParamsType.Load, because the slave loader reads the global IamMaster and adds to
' KLMslavesStatus, which the master loader creates.
Imports BEng.CLST_VISIBLE_CommonTypes
Imports BoardSharedStructures
Imports COMMON_TYPES_NET

Partial Public Module Lay_Rga5ten

  Partial Public Class tenRGA

    ''' <summary>
    ''' Flat array split into chunks of K_JARR entries; index n is read as chunk n \ K_JARR, slot n
    ''' Mod K_JARR.
    ''' </summary>
    Private jarrTENi As List(Of ULong())
    Private oStm As oStmType
    Private oDDv As DDvType
    Private LP As LayPropsType
    Private LPdyn As LayPropsDynType
    Private wBlk As Short
    Private SL As LayoutType

    ''' <summary>
    ''' Column offset subtracted from every decoded column.
    ''' </summary>
    Private BERColIni As Integer

    ''' <summary>
    ''' Returns the row and column through wRow and wCol. Outside EngineBit.Ten the target is DHpar
    ''' plus the SparCur entry of jarrTENi. For example, Tgt = 1200345 gives row 12 and column 345 -
    ''' BERColIni, and that row is then mapped as ROWmode dictates.
    ''' </summary>
    Private Sub GetMyRowColTEN(ByRef wRow As Integer, ByRef wCol As Integer, ByRef SparCur As Integer, ByVal MayBeEmpty As Boolean)
      Dim Tgt As ULong

      If oDDv.EngineBit = EngineBit.Ten Then
        Tgt = LPdyn.DHpar
      Else
        Tgt = LPdyn.DHpar + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)
      End If

      If MayBeEmpty Then                            'cella parametri dinamici vuota
        wRow = Tgt \ 100000      '= Tgt Div 100000
        ' The column is worked out in Double and converted back to Integer on assignment. It
        ' matches Tgt Mod 100000 minus the offset.
        wCol = Tgt - wRow * 100000.0 - BERColIni
        ' For an empty dynamic-parameter cell, the raw row is mapped through VRowDic rather than
        ' ValuesROW.
        wRow = SL.VRowDic(wRow)    'IDEM: NO TARGET
      Else
        If LP.ROWmode(wBlk) = 0 Then
          wRow = Tgt \ 100000
          wCol = Tgt - wRow * 100000.0 - BERColIni
          wRow = SL.ValuesROW(wRow).Vrow
        ElseIf LP.ROWmode(wBlk) < 3 Then
          ' When JobAcrDDe is 0 the column is forced to 0 and the packed column is ignored.
          If oStm.SessionDTB.oJob.JobAcrDDe = 0 Then wCol = 0 Else wCol = Tgt Mod 100000.0 - BERColIni
          ' The row comes from the raw jarrTENi entry alone, without DHpar. Its high part is
          ' already a real row index.
          wRow = jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR) \ 100000 'le vrow sono gia' state calcolate nel caricamento delle rows (=indici reali)
        Else 'ROWmode(wBlk) >= 3: gap di riga DINAMICO di righe
          If oStm.SessionDTB.oJob.JobAcrDDe = 0 Then wCol = 0 Else wCol = Tgt Mod 100000.0 - BERColIni
          ' The row is found by matching the DHcnj-based target against every instance's enabled
          ' slots.
          wRow = GetMyRowColCnjTEN(SparCur)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Returns JobVrow at the flat slot index ci of the first enabled slot, across instances
    ''' 0..MAPSnr0, whose value equals DHcnj plus the SparCur entry of jarrTENi. It also raises
    ''' LP.QdrDwnNr to that index if it is higher, so the field tracks the largest index matched so
    ''' far. If nothing matches, the loop ends and the function returns the Integer default 0.
    ''' </summary>
    Private Function GetMyRowColCnjTEN(ByRef SparCur As Integer) As Integer
      Dim Tgt As ULong
      Tgt = LPdyn.DHcnj + jarrTENi(SparCur \ K_JARR)(SparCur Mod K_JARR)
      Dim ci As Integer = -1
      For iRGA As Short = 0 To oDDv.BAR5TEN.MAPSnr0
        ' ci restarts for each instance because JarrByte and JobVrow are indexed by the flat
        ' position within one instance's JarrTgtTEN.
        ci = -1
        For Each arrTgt As ULong() In oStm.SessionDTB.oJob.tenRGA(iRGA).LPdyn.JarrTgtTEN
          For Each arrTgtValue As ULong In arrTgt
            ci += 1
            If oStm.SessionDTB.oJob.tenRGA(iRGA).LPdyn.JarrByte(ci) = 1 Then 'se rigaTEN abilitata
              If arrTgtValue = Tgt Then
                If LP.QdrDwnNr < ci Then
                  LP.QdrDwnNr = ci
                End If
                Return oStm.SessionDTB.oJob.JobVrow(ci)
              End If
            End If
          Next
        Next
      Next
    End Function
  End Class

  Private Structure LayPropsDynType
    Dim Sparini As Integer
    ''' <summary>
    ''' Base added to jarrTENi entries to form packed row/column targets in GetMyRowColTEN.
    ''' </summary>
    Dim DHpar As ULong
    ''' <summary>
    ''' Base added to jarrTENi entries to form the targets matched in GetMyRowColCnjTEN.
    ''' </summary>
    Dim DHcnj As ULong
    Dim JarrModNr As Integer

    Dim JarrMod() As Short
    Dim nrcnj As Integer            'ADDITA
    Dim nrcnjBit As Integer         'ADDITA
    ''' <summary>
    ''' One flag per flat slot of JarrTgtTEN; only slots flagged 1 take part in matching.
    ''' </summary>
    Dim JarrByte() As Byte
    Dim JarrByteTmp() As Byte
    ''' <summary>
    ''' Target values in chunks; the flat position across all chunks is the index into JarrByte.
    ''' </summary>
    Dim JarrTgtTEN As List(Of ULong())
  End Structure

End Module

Public Module CLST_VISIBLE_CommonTypes

  Public MasterParams As MasterParamsType
  Public SlaveParams As SlaveParamsType
  Public IamMaster As Boolean
  Public IamSlaveAny As Boolean
  Public iSlaveData As BEng.WCF_ServiceObjectTypes.SlaveDataType
  Public OriginalSavingPolicy As BoardUtilities.SavingPolicyEnum
  Public OriginalInMemory As Boolean
  Public MultiProcessMoreInstancesSlaves As List(Of BEng.WCF_ServiceObjectTypes.SlaveDataType)
  Public Const MasterAddressLocalhost As String = "localhost"

  ''' <summary>
  ''' Master settings kept in a fixed-name XML file in the executing assembly's folder.
  ''' </summary>
  <Serializable()> Public NotInheritable Class MasterParamsType
    Public IamMaster As Boolean = False
    Public DownloadInterval_min As Single = 60
    Public DownloadMaxDelay_sec As Integer = 10
    Public DailyHistoryLenght As Integer = 0 '=0: automatico . Valori minimo 14
    Public FaultTolerance As Boolean = False ' SERVIREBBE ANCHE X SLAVE CONNESSO A QUALCHE ALTRO SLAVE..
    Public TransactionLogPath As String = String.Empty

    Private Const FileName As String = "AdulaParamsMaster.xml"

#If SILVERLIGHT = True OrElse Not Adulation Then
    ''' <summary>
    ''' Any write error is swallowed, so a failed save leaves the earlier file, or none, without
    ''' notice.
    ''' </summary>
    Public Sub Save()
      Try
        BoardUtilities.SerializationHelper.SerializeToXmlFile(Of CLST_VISIBLE_CommonTypes.MasterParamsType)(Me, System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\" & FileName)
      Catch ex As Exception
      End Try
    End Sub
    ''' <summary>
    ''' Loads from disk and sets _IamMaster as a side effect. A missing, stale or unreadable file is
    ''' replaced by a default instance, which is saved at once.
    ''' </summary>
    Public Shared Function Load(ByRef _IamMaster As Boolean, ByVal _IamMultiProcessSlaveInstance As Boolean) As MasterParamsType
      Dim oMaster As CLST_VISIBLE_CommonTypes.MasterParamsType
      Dim FilePath As String
      FilePath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\" & FileName
      If Z_Users.FileExists(FilePath) Then

        Try
          ' A file whose last-write time, as an OLE Automation date, is below a fixed cutoff is
          ' deleted rather than read.
          If FileDateTime(FilePath).ToOADate < 41693.46 Then
            Z_Users.FileKill(FilePath)
            oMaster = New CLST_VISIBLE_CommonTypes.MasterParamsType
            oMaster.Save()
          Else
            oMaster = BoardUtilities.SerializationHelper.DeserializeFromXmlFile(Of CLST_VISIBLE_CommonTypes.MasterParamsType)(FilePath)
          End If
        Catch ex As Exception
          oMaster = New CLST_VISIBLE_CommonTypes.MasterParamsType
          oMaster.Save()
        End Try


      Else
        oMaster = New CLST_VISIBLE_CommonTypes.MasterParamsType
        oMaster.Save()
      End If

      ' A multi-process slave instance is never master, whatever the file says.
      If _IamMultiProcessSlaveInstance Then
        _IamMaster = False
      Else
        _IamMaster = oMaster.IamMaster
        If _IamMaster Then
          ' The master starts with empty status dictionaries, which SlaveParamsType.Load later
          ' fills.
          KLMslavesStatus = New Dictionary(Of String, WCF_ServiceObjectTypes.SlaveDataType)
          KLEslavesStatus = New Dictionary(Of String, WCF_ServiceObjectTypes.SlaveDataType)
        End If
      End If
      Return oMaster
    End Function
#End If
  End Class

  <Serializable()> Public NotInheritable Class SlaveParamsType
    <NonSerialized()> _
    Public SlaveName As String
    Public IamSlave As Boolean
    Public SlavesData As List(Of BEng.WCF_ServiceObjectTypes.SlaveDataType)
    Public ClusteredDBs As BoardUtilities.GenericSerializableHashtable(Of String, BEng.WCF_ServiceObjectTypes.ClusteredDBtype)

    Private Const FileName As String = "AdulaParamsSlave.xml"

#If SILVERLIGHT = True OrElse Not Adulation Then

    Sub New()

    End Sub
    ''' <summary>
    ''' The AsExample value is not read. This builds a template with one placeholder slave and two
    ''' placeholder clustered databases. Under LocalEngine the slave has an empty address, port 0
    ''' and a final flag of True; otherwise it has an address placeholder, port 9700 and False.
    ''' </summary>
    Sub New(ByVal AsExample As Boolean)
      Me.IamSlave = False
      Me.SlavesData = New List(Of BEng.WCF_ServiceObjectTypes.SlaveDataType)
      Me.ClusteredDBs = New BoardUtilities.GenericSerializableHashtable(Of String, BEng.WCF_ServiceObjectTypes.ClusteredDBtype)(False)
      Dim _MachineName As String = Environment.MachineName
      If COMMON_GEN.LocalEngine Then
        Me.SlavesData.Add(New BEng.WCF_ServiceObjectTypes.SlaveDataType(".. SlaveName..", String.Empty, 0, "..MasterPublicAddress..", ".. MasterBoardPath ..", ".. DB1 profile if any ..", 100, 1.5, 20, True))
        Me.ClusteredDBs.Add("..DbName1 without extension..", New BEng.WCF_ServiceObjectTypes.ClusteredDBtype(".. DB1 profile if any .."))
        Me.ClusteredDBs.Add("..DbName2 without extension..", New BEng.WCF_ServiceObjectTypes.ClusteredDBtype(".. DB2 profile if any .."))
      Else
        Me.SlavesData.Add(New BEng.WCF_ServiceObjectTypes.SlaveDataType(".. SlaveName..", "..SlavePublicAddress..", 9700, "..MasterPublicAddress..", ".. MasterBoardPath ..", ".. DB1 profile if any ..", 100, 1.5, 20, False))
        Me.ClusteredDBs.Add("..DbName1 without extension..", New BEng.WCF_ServiceObjectTypes.ClusteredDBtype(".. DB1 profile if any .."))
        Me.ClusteredDBs.Add("..DbName2 without extension..", New BEng.WCF_ServiceObjectTypes.ClusteredDBtype(".. DB2 profile if any .."))
      End If
    End Sub
    Public Sub Save()
      Try
        BoardUtilities.SerializationHelper.SerializeToXmlFile(Of CLST_VISIBLE_CommonTypes.SlaveParamsType)(Me, System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\" & FileName)
      Catch ex As Exception
      End Try
    End Sub
    ''' <summary>
    ''' Uses the same missing/stale/unreadable fallback as the master loader, but with the example
    ''' template. _IamSlaveAny is true only when IamSlave is set and ClusteredDBs holds at least one
    ''' database.
    ''' </summary>
    Public Shared Function Load(ByRef _IamSlaveAny As Boolean, ByRef _MultiProcessMoreInstancesSlaves As List(Of BEng.WCF_ServiceObjectTypes.SlaveDataType), ByRef _KLMslavesStatus As Dictionary(Of String, BEng.WCF_ServiceObjectTypes.SlaveDataType), ByVal _IamMultiProcessSlaveInstance As Boolean) As SlaveParamsType
      Dim oSlave As SlaveParamsType
      Dim FilePath As String

      FilePath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\" & FileName
      If Z_Users.FileExists(FilePath) Then

        Try
          If FileDateTime(FilePath).ToOADate < 42021.45 Then
            Z_Users.FileKill(FilePath)
            oSlave = New CLST_VISIBLE_CommonTypes.SlaveParamsType(True)
            oSlave.Save()
          Else
            oSlave = BoardUtilities.SerializationHelper.DeserializeFromXmlFile(Of CLST_VISIBLE_CommonTypes.SlaveParamsType)(FilePath)
          End If
        Catch ex As Exception
          oSlave = New CLST_VISIBLE_CommonTypes.SlaveParamsType(True)
          oSlave.Save()
        End Try
      Else
        oSlave = New CLST_VISIBLE_CommonTypes.SlaveParamsType(True)
        oSlave.Save()
      End If

      _IamSlaveAny = oSlave.IamSlave AndAlso Not IsNothing(oSlave.ClusteredDBs) AndAlso oSlave.ClusteredDBs.Count > 0
      ' Reads SlavesData(0), so a slave configuration needs at least one entry. With no shared
      ' storage path, each database's counters are filled from its folder under the board path.
      If _IamSlaveAny AndAlso Not IamMaster AndAlso String.IsNullOrEmpty(oSlave.SlavesData(0).DbSharedStoragePath) Then
        For Each akey As String In oSlave.ClusteredDBs.Keys
          TypesMaster.KLMverGetFromThisPath(BoardPathExtendedGet(BoardSharedStructures.ServerSettings.Default.BoardPath) & "\Database\" & akey & ".hbmp\", oSlave.ClusteredDBs(akey).TodayNr, oSlave.ClusteredDBs(akey).DLCounter)
        Next
      ElseIf Not IsNothing(oSlave.ClusteredDBs) Then
        For Each akey As String In oSlave.ClusteredDBs.Keys
          Dim path_KLM As String = BoardSharedStructures.ServerSettings.Default.BoardPath & "Board\Database\" & akey & ".hbmp\"
          ' Outside that case, both counters are reset to -1.
          oSlave.ClusteredDBs(akey).TodayNr = -1
          oSlave.ClusteredDBs(akey).DLCounter = -1
        Next
      End If

      If Not _IamMultiProcessSlaveInstance Then
        _MultiProcessMoreInstancesSlaves = New List(Of BEng.WCF_ServiceObjectTypes.SlaveDataType)
        ' Every entry except the first is taken as an extra multi-process slave instance.
        For i As Short = 1 To oSlave.SlavesData.Count - 1
          _MultiProcessMoreInstancesSlaves.Add(oSlave.SlavesData(i))
        Next
        If IamMaster Then
          For Each oSD As BEng.WCF_ServiceObjectTypes.SlaveDataType In oSlave.SlavesData
            ' Dictionary.Add throws on a repeated SlaveName, and nothing here catches it.
            KLMslavesStatus.Add(oSD.SlaveName, oSD)
          Next
        End If
      End If

      Return oSlave

    End Function
#End If
  End Class

End Module
