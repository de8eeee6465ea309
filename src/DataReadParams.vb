' Maps the server's stored data-read configuration to and from the shared structures used
' elsewhere. It reads and writes the encrypted Theobald SAP connection list, filtered by user, and
' converts stored protocol records and groups into typed ASCII, ODBC, ROLAP and drill-through
' objects. Each setter loads the whole store with DReadProtocols.LoadProtocols, replaces one
' record or one group list, and saves the whole store back. A single integer, prot, encodes both
' kind and index: ASCII keeps the index (1 to 9999), ODBC adds 10000, drill-through adds 20000,
' and ROLAP stores minus the index minus 10000. The Wrap functions encode and the Get functions
' decode, so change them together.
Option Strict On
Option Explicit On
Imports BoardSharedStructures
Imports BoardUtilities
Imports BoardSharedStructures.DBManagement

''' <summary>
''' Holds only shared members and keeps no state of its own. All persistent state lives in the
''' protocol store and in the connections file under BEng_DB.pathBASE.
''' </summary>
Public NotInheritable Class DataReadParams

#Region " Theobald Connections "

  ''' <summary>
  ''' Returns the Theobald connections visible to the user in oStm, or an empty list when the file
  ''' is absent. The file is decrypted through SecureSerializer and then filtered through the shared
  ''' ConnFilter. With no filter, or no user name on oStm, the whole list is returned. An admin
  ''' listed in the filter gets everything and a user missing from the filter gets nothing. Any
  ''' other user gets only the connections for which ConnFilterType.Allowed accepts the pair of user
  ''' name and connection name.
  ''' </summary>
  Public Shared Function REDTheobaldGetConnections(ByVal oStm As oStmType) As List(Of TheobaldConnection)
    Dim PathConnectionsFile As String = BEng_DB.pathBASE & "\Dataset\SAPConnections.dat"
    Dim path As String = BEng_DB.pathBASE & "\Dataset\"
    Dim file As String = "SAPConnections.dat*"

    ' The existence check takes the folder and a wildcard file pattern separately, while the read
    ' below uses the exact file path built on the first line.
    If FileExists(path, file) Then
      Try
        Dim Connections As List(Of TheobaldConnection) = SecureSerializer.ReadSecureFile(Of List(Of TheobaldConnection))(PathConnectionsFile)
        If IsNothing(ConnFilter) Then Return Connections
        If Not IsNothing(oStm) AndAlso Not IsNothing(oStm.oUsr) AndAlso Not String.IsNullOrEmpty(oStm.oUsr.UserName) Then
          ' Admin status is read only after the key test succeeds, so the dictionary indexer is
          ' never reached for an unknown user name.
          If ConnFilter.Users.ContainsKey(oStm.oUsr.UserName) AndAlso ConnFilter.Users(oStm.oUsr.UserName).UserAdmin Then Return Connections 'Go Admin if User is admin
          If Not ConnFilter.Users.ContainsKey(oStm.oUsr.UserName) Then Return New List(Of TheobaldConnection)
          Dim ConnsAllowed As New List(Of TheobaldConnection)
          For Each Connection In Connections
            ' Filtering keeps the order of the file; connections the user may not see are dropped
            ' rather than replaced.
            If BEng.VISIBLE_CLASSES.ConnFilterType.Allowed(oStm.oUsr.UserName, Connection.Name) Then ConnsAllowed.Add(Connection)
          Next
          Return ConnsAllowed
        Else
          Return Connections
        End If
      Catch ex As Exception
        ' Any failure while reading, decrypting or filtering is rethrown as a BoardServerException
        ' that keeps the original exception as its inner cause, so callers handle one error type.
        Throw New BoardServerException(CType(9004, BoardErrorCodes), ex)
      End Try
    End If

    Return New List(Of TheobaldConnection)
  End Function

  ''' <summary>
  ''' Adds, replaces or deletes one Theobald connection in the encrypted file. The list is loaded,
  ''' or started empty when the file is absent. The first entry whose name matches is removed, and
  ''' TheoConn is appended only when AddThisConnection is True, then the whole list is written back.
  ''' True therefore acts as insert-or-update and moves an updated entry to the end; False acts as
  ''' delete. Deleting an unknown name rewrites the file unchanged. Errors from the write are not
  ''' wrapped.
  ''' </summary>
  Public Shared Sub REDTheobaldSaveConnection(ByVal oStm As oStmType, ByVal TheoConn As TheobaldConnection, ByVal AddThisConnection As Boolean)
    Dim PathConnectionsFile As String = BEng_DB.pathBASE & "\Dataset\SAPConnections.dat"
    Dim path As String = BEng_DB.pathBASE & "\Dataset\"
    Dim file As String = "SAPConnections.dat*"
    Dim Connections As List(Of TheobaldConnection)
    If FileExists(path, file) Then
      Try
        Connections = SecureSerializer.ReadSecureFile(Of List(Of TheobaldConnection))(PathConnectionsFile)
      Catch ex As Exception
        Throw New BoardServerException(CType(9004, BoardErrorCodes), ex)
      End Try
    Else
      Connections = New List(Of TheobaldConnection)
    End If

    For Each TheoConnRec In Connections
      ' Names compare without case or surrounding blanks, so " Prod " and "PROD" are treated as
      ' the same connection; only the first match is removed.
      If UCase(Trim(TheoConnRec.Name)) = UCase(Trim(TheoConn.Name)) Then
        Connections.Remove(TheoConnRec)
        ' Leaving the loop right after Remove is required: a List enumerator raises
        ' InvalidOperationException on its next step once the list has changed.
        Exit For
      End If
    Next
    If AddThisConnection Then Connections.Add(TheoConn)
    SecureSerializer.WriteSecureFile(Connections, PathConnectionsFile)
  End Sub

#End Region


#Region " Data Read Protocols"

  ''' <summary>
  ''' Reads Protocols File and restores the Protocol's collections based on DReadProtocols structure.
  ''' This device is necessary due to the fact that old 5.x protocol structures eventually needs to be revised
  ''' in order to adapt them to any new variable or behaviour. Here is held the knowledge of which Protocol type it is.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks>
  ''' DReadProtocols.LoadProtocols allows to read any 5.7.0+ version of Protocols
  ''' DReadProtocols.Upgrade() actually does the upgrade and boost protocol versions at least to 5.9.7 
  ''' </remarks>
  Public Shared Function GetProtocols(oStm As oStmType, DrillThroughOnly As Boolean) As BoardSharedStructures.DataReadProtocols
    ' Builds one DataReadProtocols snapshot from the stored records. When DrillThroughOnly is
    ' True, the ASCII, ODBC, SAP and Connector group lists are not assigned and only records with
    ' prot 20001 to 30000 are converted. Otherwise every record is sorted into a type by its prot
    ' range.
    Dim result As New BoardSharedStructures.DataReadProtocols
    Dim REDprotocols = DReadProtocols.LoadProtocols(oStm)

    'Protocols

    Dim CommonGroupDesc As DBManagement.DB_Group

    '1. Ascii
    If Not DrillThroughOnly Then
      ' Each stored group is copied into a fresh DB_Group, so the result shares no group object
      ' with the loaded store; the same copy pattern repeats for every group kind below.
      Dim ProtsGroupAscii As New List(Of BoardSharedStructures.DBManagement.DB_Group)
      For Each GrpASCII In REDprotocols.GroupsASCII
        CommonGroupDesc = New DBManagement.DB_Group
        CommonGroupDesc.Description = GrpASCII.Description
        For Each Prot As Integer In GrpASCII.Items
          CommonGroupDesc.Items.Add(Prot)
        Next
        ProtsGroupAscii.Add(CommonGroupDesc)
      Next
      result.ASCIIGroups = ProtsGroupAscii

      '2. Odbc
      Dim ProtsGroupOdbc As New List(Of BoardSharedStructures.DBManagement.DB_Group)
      ' ODBC groups are kept in the store under GroupsOLEDB.
      For Each GrpODBC In REDprotocols.GroupsOLEDB
        CommonGroupDesc = New DBManagement.DB_Group
        CommonGroupDesc.Description = GrpODBC.Description
        For Each Prot As Integer In GrpODBC.Items
          CommonGroupDesc.Items.Add(Prot)
        Next
        ProtsGroupOdbc.Add(CommonGroupDesc)
      Next
      result.ODBCGroups = ProtsGroupOdbc

      '3. Sap
      Dim ProtsGroupSAP As New List(Of BoardSharedStructures.DBManagement.DB_Group)
      For Each GrpSAP In REDprotocols.GroupsSAP
        CommonGroupDesc = New DBManagement.DB_Group
        CommonGroupDesc.Description = GrpSAP.Description
        For Each Prot As Integer In GrpSAP.Items
          CommonGroupDesc.Items.Add(Prot)
        Next
        ProtsGroupSAP.Add(CommonGroupDesc)
      Next
      result.SAPGroups = ProtsGroupSAP

      '4. Connector
      Dim ProtsGroupConnector As New List(Of BoardSharedStructures.DBManagement.DB_Group)
      For Each GrpConnector In REDprotocols.GroupsBoardConnector
        CommonGroupDesc = New DBManagement.DB_Group
        CommonGroupDesc.Description = GrpConnector.Description
        For Each Prot As Integer In GrpConnector.Items
          CommonGroupDesc.Items.Add(Prot)
        Next
        ProtsGroupConnector.Add(CommonGroupDesc)
      Next
      result.ConnectorGroups = ProtsGroupConnector
    End If

    'Drill Through
    Dim ProtsGroupTD As New List(Of BoardSharedStructures.DBManagement.DB_Group)
    ' Drill-through groups are copied in both modes.
    For Each GrpTD In REDprotocols.GroupsDT
      CommonGroupDesc = New DBManagement.DB_Group
      CommonGroupDesc.Description = GrpTD.Description
      For Each Prot As Integer In GrpTD.Items
        CommonGroupDesc.Items.Add(Prot)
      Next
      ProtsGroupTD.Add(CommonGroupDesc)
    Next
    result.DrillThroughGroups = ProtsGroupTD

    '5. Now analyzes every single protcol
    If Not IsNothing(REDprotocols.Records) Then
      If DrillThroughOnly Then
        For Each RECprt As DReadProtocol In REDprotocols.Records
          ' The drill-through index is the stored value minus 20000; for example, prot 20003 gives
          ' Idx 3.
          If RECprt.prot > 20000 And RECprt.prot <= 30000 Then
            Dim drtprot As New DrillThroughDataReadProtocol
            drtprot.Title = RECprt.TITLE
            drtprot.Idx = RECprt.prot - 20000
            If Not IsNothing(RECprt.ETLformulas) Then drtprot.HasETLFormulas = (RECprt.ETLformulas.Count > 0)
            ' Statistics are looked up by the stored prot value, not by Idx. The cast back
            ' succeeds because WrapDataReadStats returns the same object it receives.
            drtprot = CType(WrapDataReadStats(oStm, drtprot, RECprt.prot), DrillThroughDataReadProtocol)
            result.Protocols.Add(drtprot)
          End If
        Next
      Else
        For Each RECprt As DReadProtocol In REDprotocols.Records
          ' Records with prot of zero or below (including ROLAP, which is stored negative) or
          ' above 30000 match none of the three branches and are left out of the list.
          If RECprt.prot > 0 And RECprt.prot <= 10000 Then
            '1. Ascii
            Dim asciiprot As New AsciiDataReadProtocol
            asciiprot.Title = RECprt.TITLE
            asciiprot.Idx = RECprt.prot
            asciiprot.HTTPMode = RECprt.HTTPmode
            asciiprot.Encoding = RECprt.Encoding
            asciiprot.TheobaldConnector = RECprt.Theobald
            asciiprot.BoardConnector = RECprt.BoardConnector
            asciiprot.BoardConnectorQueryName = RECprt.BoardConnectorQueryName
            asciiprot.TheobaldQuery = RECprt.TheobaldQuery
            ' A record stored with prot exactly 10000 passes the range test above but fails this
            ' one, so it is listed without URL, path, pattern or files.
            If asciiprot.Idx < 10000 Then
              If RECprt.HTTPmode Then
                asciiprot.URL = RECprt.path
                asciiprot.Pattern = String.Empty
              Else
                asciiprot.Path = RECprt.path
                asciiprot.Pattern = RECprt.pattern
                ' Files are enumerated from disk at call time. A path that does not exist gives an
                ' empty Files list rather than an error.
                If IO.Directory.Exists(Trim(RECprt.path)) Then
                  For Each pFile In IO.Directory.GetFiles(Trim(RECprt.path), Trim(RECprt.pattern))
                    asciiprot.Files.Add(New DataReaderFile(pFile))
                  Next
                End If
              End If
            End If
            asciiprot.CSVMode = RECprt.CSVmode
            asciiprot.CSVFirstRowAsHeader = RECprt.HasHeaders
            ' When CSV mode is off, the delimiter is reported as a semicolon whatever character is
            ' stored.
            If RECprt.CSVmode Then
              asciiprot.CSVDelimiter = CStr(RECprt.CSVchar)
            Else
              asciiprot.CSVDelimiter = ";"
            End If
            ' HasETLFormulas is only a flag in this listing; the formulas themselves are loaded by
            ' the single-protocol getters.
            If Not IsNothing(RECprt.ETLformulas) Then asciiprot.HasETLFormulas = (RECprt.ETLformulas.Count > 0)
            asciiprot = CType(WrapDataReadStats(oStm, asciiprot, RECprt.prot), AsciiDataReadProtocol)
            result.Protocols.Add(asciiprot)
          ElseIf RECprt.prot > 10000 And RECprt.prot <= 20000 Then
            '2. Odbc
            Dim odbcprot As New ODBCDataReadProtocol
            odbcprot.Title = RECprt.TITLE
            ' The ODBC index is the stored value minus 10000; for example, prot 10012 gives Idx
            ' 12.
            odbcprot.Idx = RECprt.prot - 10000
            If Not IsNothing(RECprt.ETLformulas) Then odbcprot.HasETLFormulas = (RECprt.ETLformulas.Count > 0)
            odbcprot = CType(WrapDataReadStats(oStm, odbcprot, RECprt.prot), ODBCDataReadProtocol)
            result.Protocols.Add(odbcprot)
          ElseIf RECprt.prot > 20000 And RECprt.prot <= 30000 Then
            '3. DrillThrough
            Dim drtprot As New DrillThroughDataReadProtocol
            drtprot.Title = RECprt.TITLE
            drtprot.Idx = RECprt.prot - 20000
            If Not IsNothing(RECprt.ETLformulas) Then drtprot.HasETLFormulas = (RECprt.ETLformulas.Count > 0)
            drtprot = CType(WrapDataReadStats(oStm, drtprot, RECprt.prot), DrillThroughDataReadProtocol)
            result.Protocols.Add(drtprot)
          End If
        Next
      End If
    End If

    Return result
  End Function

  ''' <summary>Give us an Ascii Data Read Protocol.</summary>
  ''' <param name="oStm"></param>
  ''' <param name="ProtocolIdx"></param>
  ''' <returns>AsciiDataReadProtocol object</returns>
  Public Shared Function GetAsciiProtocol(ByVal oStm As oStmType, ByVal ProtocolIdx As Integer) As AsciiDataReadProtocol
    ' Returns the full ASCII protocol whose stored prot equals ProtocolIdx, or Nothing if no
    ' record matches. ASCII indices are stored unshifted, so no offset applies. Unlike
    ' GetProtocols, this also loads ETL formulas, field definitions, the across selection and the
    ' Theobald connection name.
    Dim REDprotocols = DReadProtocols.LoadProtocols(oStm)
    For Each RECprt As DReadProtocol In REDprotocols.Records
      If RECprt.prot = ProtocolIdx Then


        Dim asciiprot As New AsciiDataReadProtocol

        asciiprot.Title = RECprt.TITLE
        asciiprot.Idx = RECprt.prot
        asciiprot.HTTPMode = RECprt.HTTPmode
        asciiprot.Encoding = RECprt.Encoding
        ' In HTTP mode the stored path holds the URL, and Path and Pattern are cleared.
        ' WrapAsciiProtocol fills the same stored field in the other direction.
        If RECprt.HTTPmode Then
          asciiprot.URL = RECprt.path
          asciiprot.Path = String.Empty
          asciiprot.Pattern = String.Empty
        Else
          asciiprot.URL = String.Empty
          asciiprot.Path = RECprt.path
          asciiprot.Pattern = RECprt.pattern
        End If
        asciiprot.CSVMode = RECprt.CSVmode
        If RECprt.CSVmode Then
          asciiprot.CSVDelimiter = CStr(RECprt.CSVchar)
        Else
          asciiprot.CSVDelimiter = ";"
        End If
        asciiprot.TheobaldConnector = RECprt.Theobald
        asciiprot.TheobaldConnectionName = RECprt.TheobaldConnectionName
        asciiprot.TheobaldQuery = RECprt.TheobaldQuery
        asciiprot.BoardConnector = RECprt.BoardConnector
        asciiprot.BoardConnectorQueryName = RECprt.BoardConnectorQueryName

        asciiprot.CSVFirstRowAsHeader = RECprt.HasHeaders
        asciiprot.AcrossEntityIdx = RECprt.AcrossEidx
        ' An across entity index of 0 means none is set, so the element array is sized to a single
        ' slot instead of being copied.
        If RECprt.AcrossEidx = 0 Then
          ReDim asciiprot.AcrossElementIdx(0)
        Else
          ' Otherwise the element array is copied slot by slot with the same upper bound as the
          ' stored array.
          ReDim asciiprot.AcrossElementIdx(UBound(RECprt.AcrossSidx))
          Dim c As Integer
          For c = 0 To UBound(RECprt.AcrossSidx)
            asciiprot.AcrossElementIdx(c) = RECprt.AcrossSidx(c)
          Next
        End If

        ' The file list is built only for indices 0 to 9999 whose path names an existing
        ' directory.
        If asciiprot.Idx >= 0 And asciiprot.Idx < 10000 Then
          If IO.Directory.Exists(Trim(RECprt.path)) Then
            For Each pFile In IO.Directory.GetFiles(Trim(RECprt.path), Trim(RECprt.pattern))
              asciiprot.Files.Add(New DataReaderFile(pFile))
            Next
          End If
        End If

        For Each etlford As DReadETLcellType In RECprt.ETLformulas
          Dim fx As New BoardSharedStructures.ETLFormula
          fx.Col = etlford.Col : fx.Row = etlford.Row : fx.Formula = etlford.Formula
          asciiprot.ETLFormulas.Add(fx)
        Next

        For Each Field As DReadField In RECprt.Field
          Dim oField As New AsciiDataReadField
          With oField
            ' Val reads the leading number of the stored text, so a divisor saved as "1000"
            ' becomes 1000 and non-numeric text becomes 0.
            .Start = Field.start : .Width = Field.width : .DivideBy = Val(Field.ope)
            Select Case Field.tipo
              Case "Code"
                .Type = DBManagerDataReaderFieldTypeEnum.BRDCD
                ' Entity fields are stored by name. The index is looked up again against the
                ' database in oStm on every read.
                .EntityIdx = Z_Common.GetEntityIdxFromName(oStm, Field.name)
                .HyperCubeIdx = 0
              Case "Desc"
                .Type = DBManagerDataReaderFieldTypeEnum.BRDDS
                .EntityIdx = Z_Common.GetEntityIdxFromName(oStm, Field.name)
                .HyperCubeIdx = 0
              Case "Date"
                .Type = DBManagerDataReaderFieldTypeEnum.BRDDT
                .EntityIdx = Z_Common.GetEntityIdxFromName(oStm, Field.name)
                .HyperCubeIdx = 0
              ' Every other tag is read as a hypercube field using the stored nidx. This includes
              ' "More", "None" and the empty tag written for hypercube fields.
              Case Else ''Case "Hype" or something unknown
                .Type = DBManagerDataReaderFieldTypeEnum.BRDHY
                .EntityIdx = Nothing
                .HyperCubeIdx = Field.nidx
            End Select
            ' Mode text other than "Append" or "Replace", including the empty string written for
            ' NONE, reads back as NONE.
            Select Case Field.mode
              Case "Append" : .Mode = DBManagerReadTypeEnum.APPEND
              Case "Replace" : .Mode = DBManagerReadTypeEnum.REPLACE
              Case Else : .Mode = DBManagerReadTypeEnum.NONE
            End Select
          End With
          asciiprot.Fields.Add(oField)
        Next
        Return asciiprot

      End If
    Next

    Return Nothing
  End Function

  ''' <summary>saves in Protocols Xml file the Ascii Data Read Protocols Groups and Protocols collections.</summary>
  ''' <param name="oStm"></param>
  ''' <param name="AsciiGroups">New groups to save.</param>
  ''' <returns>False id Board was unable to save, True otherwise.</returns>
  ''' <remarks>It reads old xml structure and preserves all except Ascii. Then overwrites the file.</remarks>
  Public Shared Function SetAsciiGroups(ByVal oStm As oStmType, ByVal AsciiGroups As List(Of DBManagement.DB_Group)) As Boolean
    ' Replaces the whole ASCII group list with copies of AsciiGroups and saves the store. The
    ' other group lists and all records are written back as loaded. The result is True whenever
    ' SaveProtocols returns without throwing.
    Dim REDprotocols = DReadProtocols.LoadProtocols(oStm)
    Dim REDRes As Boolean = False

    Dim RECgroups As New List(Of DD_Group(Of Integer))
    For Each CMNgroup In AsciiGroups
      Dim RECgroupDesc As New DD_Group(Of Integer)
      RECgroupDesc.Description = CMNgroup.Description
      For Each cmnProt In CMNgroup.Items
        RECgroupDesc.Items.Add(cmnProt)
      Next
      RECgroups.Add(RECgroupDesc)
    Next
    REDprotocols.GroupsASCII = RECgroups

    DReadProtocols.SaveProtocols(oStm, REDprotocols)

    REDRes = True
    Return REDRes
  End Function

  ''' <summary>saves in Protocols Xml file the Ascii Data Read Protocols Groups and Protocols collections.</summary>
  ''' <param name="oStm"></param>
  ''' <param name="Protocol">New Protocol to save.</param>
  ''' <param name="AsciiGroups">Grpups used by the protocol.</param>
  ''' <remarks>
  ''' - If the protocol is Acall new idx will be created.
  ''' 	- Protocol call must be set with Idx = 0
  ''' 	- False is returned if converted protocol Idx is zero
  ''' - If protocol Idx is within Protocol's Ascii range (0 &lt; idx &lt; 10000) then first idx free will be asigned 
  ''' - Rest of protocols are saved with its own idx into XML structure.
  ''' </remarks>
  Public Shared Function SetAsciiProtocol(ByVal oStm As oStmType, ByVal Protocol As AsciiDataReadProtocol, ByVal AsciiGroups As List(Of DBManagement.DB_Group)) As Integer
    ' Inserts or updates one ASCII protocol, replaces the ASCII group list, and returns the index
    ' under which the protocol was saved. A protocol with Idx 0 is new and receives the next
    ' index. In each group, the first item equal to 0 is replaced by that index, so callers mark a
    ' new protocol's group membership with 0.
    Dim REDprotocols = DReadProtocols.LoadProtocols(oStm)
    Dim REDNewProtIdx As Integer = 0

    Dim FirstReplacableIdxFound As Integer
    Dim PosFound As Integer
    Dim ProtFound As Boolean = False

    Dim NewAsciiProtIsCall As Boolean = False
    'Calculate Which is going to be index we can replace (if asigned)
    If Protocol.Idx = 0 Then
      NewAsciiProtIsCall = True
      FirstReplacableIdxFound = 1 'asigned first free
      For Each REDProt As DReadProtocol In REDprotocols.Records
        ' The scan gives one above the highest ASCII index in use, not the lowest gap: records 2,
        ' 5 and 10003 give 6, and an empty store gives 1. Negative ROLAP values never reach the
        ' running value, and ODBC or drill-through values fail the < 10000 test.
        If FirstReplacableIdxFound <= REDProt.prot And REDProt.prot < 10000 Then
          FirstReplacableIdxFound = REDProt.prot + 1
        End If
      Next
      ' The new index is written into the caller's Protocol object, so the caller also sees it
      ' after the call.
      Protocol.Idx = CShort(FirstReplacableIdxFound)
    End If

    Dim REDProtocol As New DReadProtocol
    ' WrapAsciiProtocol must run after the index is assigned, because it copies Idx into prot.
    REDProtocol = WrapAsciiProtocol(oStm, Protocol)

    'if protocol is not a new one, search for idx
    For Each REDProt As DReadProtocol In REDprotocols.Records
      If REDProt.prot = REDProtocol.prot Then
        PosFound = REDprotocols.Records.IndexOf(REDProt)
        REDprotocols.Records(PosFound) = REDProtocol
        ProtFound = True
        Exit For
      End If
    Next

    If Not ProtFound Then
      REDprotocols.Records.Add(REDProtocol)
      ProtFound = True
    End If


    Dim RECGroups As New List(Of DD_Group(Of Integer))
    For Each CMNGroup In AsciiGroups
      Dim RECGroup As New DD_Group(Of Integer)
      RECGroup.Description = CMNGroup.Description
      If Not IsNothing(CMNGroup.Items) Then
        For Each cmnProt In CMNGroup.Items
          RECGroup.Items.Add(cmnProt)
        Next
      End If
      ' Only the first 0 in each group is rewritten, so a group holds the new index once. Groups
      ' without a 0 are kept as given.
      For jdx As Integer = 0 To RECGroup.Items.Count - 1
        'replace prot idx by new one once!
        If NewAsciiProtIsCall And RECGroup.Items(jdx) = 0 Then
          RECGroup.Items(jdx) = Protocol.Idx
          Exit For
        End If
      Next
      RECGroups.Add(RECGroup)
    Next
    REDprotocols.GroupsASCII = RECGroups

    DReadProtocols.SaveProtocols(oStm, REDprotocols)

    ' ProtFound is True on every path by this point. The call therefore returns Protocol.Idx: the
    ' existing index for an update, or the assigned one for a new protocol.
    If ProtFound Then REDNewProtIdx = Protocol.Idx
    Return REDNewProtIdx
  End Function

  ''' <summary>saves in Protocols Xml file the Odbc Data Read Protocols Groups and Protocols collections.</summary>
  ''' <param name="oStm"></param>
  ''' <param name="OdbcGroups">New groups to save.</param>
  ''' <returns>False id Board was unable to save, True otherwise.</returns>
  ''' <remarks>It reads old xml structure and preserves all except Odbc. Then overwrites the file.</remarks>
  Public Shared Function SetOdbcGroups(ByVal oStm As oStmType, ByVal OdbcGroups As List(Of DBManagement.DB_Group)) As Boolean
    ' Follows the same load, replace and save sequence as SetAsciiGroups, applied to the ODBC
    ' group list held in GroupsOLEDB.
    Dim REDprotocols = DReadProtocols.LoadProtocols(oStm)
    Dim REDRes As Boolean = False

    Dim RECgroups As New List(Of DD_Group(Of Integer))
    For Each REDgroup In OdbcGroups
      Dim RECgroupDesc As New DD_Group(Of Integer)
      RECgroupDesc.Description = REDgroup.Description
      For Each REDProt In REDgroup.Items
        RECgroupDesc.Items.Add(REDProt)
      Next
      RECgroups.Add(RECgroupDesc)
    Next
    REDprotocols.GroupsOLEDB = RECgroups

    DReadProtocols.SaveProtocols(oStm, REDprotocols)

    REDRes = True
    Return REDRes
  End Function

  ''' <summary>saves in Protocols Xml file the Odbc Data Read Protocols Groups and Protocols collections.</summary>
  ''' <param name="oStm"></param>
  ''' <param name="Protocol">New Protocol to save.</param>
  ''' <param name="OdbcGroups">Grpups used by the protocol.</param>
  ''' <param name="ReadXML">OPTIONAL Already loaded REDprotocols. Used when we are saving both, Ascii and Odbc protocols</param>
  ''' <remarks>
  ''' - If the protocol is Acall new idx will be created.
  ''' 	- Protocol call must be set with Idx = 0
  ''' 	- False is returned if converted protocol Idx is zero
  ''' - If protocol Idx is within Protocol's Odbc range (0 &lt; idx &lt; 20000) then first idx free will be asigned 
  ''' - Rest of protocols are saved with its own idx into XML structure.
  ''' </remarks>
  Public Shared Function SetOdbcProtocol(ByVal oStm As oStmType, ByVal Protocol As ODBCDataReadProtocol, ByVal OdbcGroups As List(Of DBManagement.DB_Group),
                                         Optional ByRef ReadXML As DReadProtocols = Nothing, Optional SrvGroup As DD_Group(Of Integer) = Nothing) As Integer
    ' Inserts or updates one ODBC or ROLAP protocol and returns its index. ReadXML is ByRef, so a
    ' caller can pass a store it already loaded and get back that store with the change applied.
    ' This lets several saves share one load. With OdbcGroups, the whole ODBC group list is
    ' replaced. Without it, SrvGroup, if it has a description, is merged in by description.
    If IsNothing(ReadXML) Then ReadXML = DReadProtocols.LoadProtocols(oStm)
    Dim REDNewProtIdx As Integer = 0

    Dim FirstReplacableIdxFound As Integer
    Dim PosFound As Integer
    Dim ProtFound As Boolean = False

    Dim NewOdbcProtIsCall As Boolean = False
    ' ROLAP protocols share this method but use the negative prot range. The test is on the
    ' runtime type, because a ROLAPDataReadProtocol arrives typed as an ODBCDataReadProtocol.
    Dim RealROLAPprotocol As Boolean = TypeOf Protocol Is ROLAPDataReadProtocol
    If Protocol.Idx = 0 Then
      NewOdbcProtIsCall = True

      'Calculate Which is going to be index we can replace (if asigned)
      If RealROLAPprotocol Then
        ' For ROLAP the scan runs downward and yields one below the lowest stored value. Records
        ' -10001 and -10003 give -10004, so Idx becomes 10004 - 10000 = 4, which WrapOdbcProtocol
        ' stores back as -4 - 10000 = -10004.
        FirstReplacableIdxFound = -10001
        For Each REDProt As DReadProtocol In ReadXML.Records
          If FirstReplacableIdxFound >= REDProt.prot And REDProt.prot < -10000 Then
            FirstReplacableIdxFound = REDProt.prot - 1
          End If
        Next
        Protocol.Idx = CShort(-FirstReplacableIdxFound - 10000)
      Else
        ' For plain ODBC the scan yields one above the highest value in 10001 to 20000. Records
        ' 10001 and 10004 give 10005, so Idx becomes 5; an empty range gives Idx 1.
        FirstReplacableIdxFound = 10001
        For Each REDProt As DReadProtocol In ReadXML.Records
          If FirstReplacableIdxFound <= REDProt.prot And (REDProt.prot > 10000 And REDProt.prot <= 20000) Then
            FirstReplacableIdxFound = REDProt.prot + 1
          End If
        Next
        Protocol.Idx = CShort(FirstReplacableIdxFound - 10000)
      End If
    End If

    Dim REDProtocol As New DReadProtocol
    REDProtocol = WrapOdbcProtocol(oStm, Protocol)

    If RealROLAPprotocol Then
      REDProtocol.sqlBuffer = CType(Protocol, ROLAPDataReadProtocol).SqlBuffer
      REDProtocol.sqlFeedMode = CType(Protocol, ROLAPDataReadProtocol).SqlFeedMode
    End If


    'if protocol is not a new one, search for idx
    For Each REDProt As DReadProtocol In ReadXML.Records
      ' A matching prot replaces the stored record at the same position; since ROLAP and ODBC use
      ' opposite signs, an ODBC and a ROLAP protocol with the same Idx never match each other.
      If REDProt.prot = REDProtocol.prot Then
        PosFound = ReadXML.Records.IndexOf(REDProt)
        ReadXML.Records(PosFound) = REDProtocol
        ProtFound = True
        Exit For
      End If
    Next

    If Not ProtFound Then
      ReadXML.Records.Add(REDProtocol)
      ProtFound = True
    End If

    ' When OdbcGroups is given, GroupsOLEDB is replaced completely and the 0 placeholder rule of
    ' SetAsciiProtocol applies.
    If Not IsNothing(OdbcGroups) Then
      Dim RECGroups As New List(Of DD_Group(Of Integer))
      For Each CMNGroup In OdbcGroups
        Dim RECGroup As New DD_Group(Of Integer)
        RECGroup.Description = CMNGroup.Description
        If Not IsNothing(CMNGroup.Items) Then
          For Each cmnProt In CMNGroup.Items
            RECGroup.Items.Add(cmnProt)
          Next
        End If
        For jdx As Integer = 0 To RECGroup.Items.Count - 1
          'replace prot idx by new one once!
          If NewOdbcProtIsCall And RECGroup.Items(jdx) = 0 Then
            RECGroup.Items(jdx) = Protocol.Idx
            Exit For
          End If
        Next
        RECGroups.Add(RECGroup)
      Next
      ReadXML.GroupsOLEDB = RECGroups
    Else
      ' Without OdbcGroups, only a SrvGroup with a non-empty description changes the groups. With
      ' neither, the group lists are saved as loaded.
      If Not IsNothing(SrvGroup) AndAlso Not String.IsNullOrEmpty(SrvGroup.Description) Then
        Dim ItsAOldSrvGroup As DD_Group(Of Integer) = Nothing
        For Each srv In ReadXML.GroupsOLEDB
          ' Groups are matched by exact, case-sensitive description, and the first match is used.
          If srv.Description = SrvGroup.Description Then
            ItsAOldSrvGroup = srv
            Exit For
          End If
        Next
        If IsNothing(ItsAOldSrvGroup) Then
          ' Both branches add to a group's Items list, which the stored entry shares, so the index
          ' is saved even though it is added after insertion or lookup.
          ReadXML.GroupsOLEDB.Add(SrvGroup)
          SrvGroup.Items.Add(Protocol.Idx)
        ElseIf Not ItsAOldSrvGroup.Items.Contains(Protocol.Idx) Then
          ItsAOldSrvGroup.Items.Add(Protocol.Idx)
        End If
      End If
    End If

    DReadProtocols.SaveProtocols(oStm, ReadXML)

    If ProtFound Then REDNewProtIdx = Protocol.Idx
    Return REDNewProtIdx
  End Function

  ''' <summary>saves in Protocols Xml file the Drill Through Data Read Protocols Groups and Protocols collections.</summary>
  ''' <param name="oStm"></param>
  ''' <param name="DTGroups">New groups to save.</param>
  ''' <returns>False id Board was unable to save, True otherwise.</returns>
  ''' <remarks>It reads old xml structure and preserves all except Drill Through. Then overwrites the file.</remarks>
  Public Shared Function SetDTGroups(ByVal oStm As oStmType, ByVal DTGroups As List(Of DBManagement.DB_Group)) As Boolean
    ' Follows the same load, replace and save sequence as SetAsciiGroups, applied to the
    ' drill-through group list.
    Dim REDprotocols = DReadProtocols.LoadProtocols(oStm)
    Dim REDRes As Boolean = False

    Dim RECgroups As New List(Of DD_Group(Of Integer))
    For Each REDgroup In DTGroups
      Dim RECgroupDesc As New DD_Group(Of Integer)
      RECgroupDesc.Description = REDgroup.Description
      For Each REDProt In REDgroup.Items
        RECgroupDesc.Items.Add(REDProt)
      Next
      RECgroups.Add(RECgroupDesc)
    Next
    REDprotocols.GroupsDT = RECgroups

    DReadProtocols.SaveProtocols(oStm, REDprotocols)

    REDRes = True
    Return REDRes
  End Function

  ''' <summary>saves in Protocols Xml file the DrillThrough Data Read Protocols Groups and Protocols collections.</summary>
  ''' <param name="oStm"></param>
  ''' <param name="Protocol">New Protocol to save.</param>
  ''' <param name="DTGroups">Grpups used by the protocol.</param>
  ''' <remarks>
  ''' - If the protocol is a new one new idx will be created.
  ''' 	- New protocol call must be set with Idx = 0
  ''' 	- False is returned if converted protocol Idx is zero
  ''' - If protocol Idx is within Protocol's DrillThroughrange (20000 &lt; idx &lt; 30000) then first idx free will be asigned 
  ''' - Rest of protocols are saved with its own idx into XML structure.
  ''' </remarks>
  Public Shared Function SetDTProtocol(ByVal oStm As oStmType, ByVal Protocol As DrillThroughDataReadProtocol, ByVal DTGroups As List(Of DBManagement.DB_Group)) As Integer
    ' Inserts or updates one drill-through protocol and returns its index, using the same
    ' placeholder rule as the other savers. Unlike SetAsciiProtocol, a DTGroups of Nothing leaves
    ' the drill-through group list as loaded.
    Dim REDprotocols = DReadProtocols.LoadProtocols(oStm)
    Dim REDNewProtIdx As Integer = 0

    Dim FirstReplacableIdxFound As Integer
    Dim PosFound As Integer
    Dim ProtFound As Boolean = False

    Dim NewDTProtIsCall As Boolean = False
    If Protocol.Idx = 0 Then
      NewDTProtIsCall = True

      'Calculate Which is going to be index we can replace (if asigned)
      FirstReplacableIdxFound = 20000 + 1
      ' The scan yields one above the highest value in 20001 to 30000. Records 20002 and 20007
      ' give 20008, so Idx becomes 8.
      For Each REDProt As DReadProtocol In REDprotocols.Records
        If FirstReplacableIdxFound <= REDProt.prot And (REDProt.prot > 20000 And REDProt.prot <= 30000) Then
          FirstReplacableIdxFound = REDProt.prot + 1
        End If
      Next
      ' WrapDTProtocol converts 20000 + Idx to Short, which raises OverflowException for any Idx
      ' above 12767.
      Protocol.Idx = CShort(FirstReplacableIdxFound - 20000)
    End If

    Dim REDProtocol As New DReadProtocol
    REDProtocol = WrapDTProtocol(oStm, Protocol)

    'if protocol is not a new one (or even zero representing new asigned one), search for idx
    For Each REDProt As DReadProtocol In REDprotocols.Records
      If REDProt.prot = REDProtocol.prot Then
        PosFound = REDprotocols.Records.IndexOf(REDProt)
        REDprotocols.Records(PosFound) = REDProtocol
        ProtFound = True
        Exit For
      End If
    Next

    If Not ProtFound Then
      REDprotocols.Records.Add(REDProtocol)
      ProtFound = True
    End If

    If Not IsNothing(DTGroups) Then
      Dim RECGroups As New List(Of DD_Group(Of Integer))
      For Each CMNGroup In DTGroups
        Dim RECGroup As New DD_Group(Of Integer)
        RECGroup.Description = CMNGroup.Description
        If Not IsNothing(CMNGroup.Items) Then
          For Each cmnProt In CMNGroup.Items
            RECGroup.Items.Add(cmnProt)
          Next
        End If
        For jdx As Integer = 0 To RECGroup.Items.Count - 1
          'replace prot idx by new one once!
          If NewDTProtIsCall And RECGroup.Items(jdx) = 0 Then
            RECGroup.Items(jdx) = Protocol.Idx
            Exit For
          End If
        Next
        RECGroups.Add(RECGroup)
      Next
      REDprotocols.GroupsDT = RECGroups
    End If

    DReadProtocols.SaveProtocols(oStm, REDprotocols)
    If ProtFound Then REDNewProtIdx = Protocol.Idx
    Return REDNewProtIdx
  End Function

  ''' <summary>saves in Protocols Xml file the Sap Data Read Protocols Groups R/3 or Integration collections.</summary>
  ''' <param name="oStm"></param>
  ''' <param name="SAPGroups">New groups to save.</param>
  ''' <returns>False id Board was unable to save, True otherwise.</returns>
  ''' <remarks>It reads old xml structure and preserves all except Sap. Then overwrites the file.</remarks>
  Public Shared Function SetSAPGroups(ByVal oStm As oStmType, ByVal SAPGroups As List(Of DBManagement.DB_Group)) As Boolean
    ' Follows the same load, replace and save sequence as SetAsciiGroups, applied to the SAP group
    ' list.
    Dim REDprotocols = DReadProtocols.LoadProtocols(oStm)
    Dim REDRes As Boolean = False

    Dim RECgroups As New List(Of DD_Group(Of Integer))
    For Each REDgroup In SAPGroups
      Dim RECgroupDesc As New DD_Group(Of Integer)
      RECgroupDesc.Description = REDgroup.Description
      For Each REDProt In REDgroup.Items
        RECgroupDesc.Items.Add(REDProt)
      Next
      RECgroups.Add(RECgroupDesc)
    Next
    REDprotocols.GroupsSAP = RECgroups

    DReadProtocols.SaveProtocols(oStm, REDprotocols)
    REDRes = True
    Return REDRes
  End Function

  ''' <summary>saves in Protocols Xml file the Sap Connector Data Read Protocols Groups R/3 or Integration collections.</summary>
  ''' <param name="oStm"></param>
  ''' <param name="BoardConnectorGroups">New group to save.</param>
  ''' <returns>False id Board was unable to save, True otherwise.</returns>
  ''' <remarks>It reads old xml structure and preserves all except Sap. Then overwrites the file.</remarks>
  Public Shared Function SetBoardConnectorGroups(ByVal oStm As oStmType, ByVal BoardConnectorGroups As List(Of DBManagement.DB_Group)) As Boolean
    ' Follows the same load, replace and save sequence as SetAsciiGroups, applied to the Board
    ' Connector group list.
    Dim REDprotocols = DReadProtocols.LoadProtocols(oStm)
    Dim REDRes As Boolean = False

    Dim RECgroups As New List(Of DD_Group(Of Integer))
    For Each REDgroup In BoardConnectorGroups
      Dim RECgroupDesc As New DD_Group(Of Integer)
      RECgroupDesc.Description = REDgroup.Description
      For Each REDProt In REDgroup.Items
        RECgroupDesc.Items.Add(REDProt)
      Next
      RECgroups.Add(RECgroupDesc)
    Next
    REDprotocols.GroupsBoardConnector = RECgroups

    DReadProtocols.SaveProtocols(oStm, REDprotocols)
    REDRes = True
    Return REDRes
  End Function

  ''' <summary>saves in Protocols Xml file the Ascii Data Read Protocols Groups and Protocols collections.</summary>
  ''' <param name="oStm"></param>
  ''' <param name="Protocol">New Protocol to save.</param>
  ''' <param name="AsciiGroups">Grpups used by the protocol.</param>
  ''' <remarks>
  ''' - If the protocol is Acall new idx will be created.
  ''' 	- Protocol call must be set with Idx = 0
  ''' 	- False is returned if converted protocol Idx is zero
  ''' - If protocol Idx is within Protocol's Ascii range (0 &lt; idx &lt; 10000) then first idx free will be asigned 
  ''' - Rest of protocols are saved with its own idx into XML structure.
  ''' </remarks>
  Public Shared Function SetSAPAndConnectorProtocol(ByVal oStm As oStmType, ByVal Protocol As AsciiDataReadProtocol, ByVal AsciiGroups As List(Of DBManagement.DB_Group), Optional IsBoardConnector As Boolean = False) As Integer
    ' Saves an SAP or Board Connector protocol the way SetAsciiProtocol saves an ASCII one, with
    ' the same record type, index range 1 to 9999 and placeholder rule. Only the target group list
    ' differs: AsciiGroups replaces GroupsBoardConnector when IsBoardConnector is True and
    ' GroupsSAP otherwise. GroupsASCII is saved as loaded.
    Dim REDprotocols = DReadProtocols.LoadProtocols(oStm)
    Dim REDNewProtIdx As Integer = 0

    Dim FirstReplacableIdxFound As Integer
    Dim PosFound As Integer
    Dim ProtFound As Boolean = False

    Dim NewAsciiProtIsCall As Boolean = False
    'Calculate Which is going to be index we can replace (if asigned)
    If Protocol.Idx = 0 Then
      NewAsciiProtIsCall = True
      ' Allocation scans every record below 10000, so SAP, Connector and ASCII protocols draw from
      ' one sequence, and a newly assigned index never takes a value already in use.
      FirstReplacableIdxFound = 1 'asigned first free
      For Each REDProt As DReadProtocol In REDprotocols.Records
        If FirstReplacableIdxFound <= REDProt.prot And REDProt.prot < 10000 Then
          FirstReplacableIdxFound = REDProt.prot + 1
        End If
      Next
      Protocol.Idx = CShort(FirstReplacableIdxFound)
    End If

    Dim REDProtocol As New DReadProtocol
    REDProtocol = WrapAsciiProtocol(oStm, Protocol)

    'if protocol is not a new one (or even zero representing new asigned one), search for idx
    For Each REDProt As DReadProtocol In REDprotocols.Records
      If REDProt.prot = REDProtocol.prot Then
        PosFound = REDprotocols.Records.IndexOf(REDProt)
        REDprotocols.Records(PosFound) = REDProtocol
        ProtFound = True
        Exit For
      End If
    Next

    If Not ProtFound Then
      REDprotocols.Records.Add(REDProtocol)
      ProtFound = True
    End If

    Dim RECGroups As New List(Of DD_Group(Of Integer))
    For Each CMNGroup In AsciiGroups
      Dim RECGroup As New DD_Group(Of Integer)
      RECGroup.Description = CMNGroup.Description
      If Not IsNothing(CMNGroup.Items) Then
        For Each cmnProt In CMNGroup.Items
          RECGroup.Items.Add(cmnProt)
        Next
      End If
      For jdx As Integer = 0 To RECGroup.Items.Count - 1
        'replace prot idx by new one once!
        If NewAsciiProtIsCall And RECGroup.Items(jdx) = 0 Then
          RECGroup.Items(jdx) = Protocol.Idx
          Exit For
        End If
      Next
      RECGroups.Add(RECGroup)
    Next
    If IsBoardConnector Then
      REDprotocols.GroupsBoardConnector = RECGroups
    Else
      REDprotocols.GroupsSAP = RECGroups
    End If

    DReadProtocols.SaveProtocols(oStm, REDprotocols)

    If ProtFound Then REDNewProtIdx = Protocol.Idx
    Return REDNewProtIdx
  End Function

  ''' <summary>Give us an Odbc Data Read Protocol.</summary>
  ''' <param name="oStm"></param>
  ''' <param name="ProtocolIdx"></param>
  ''' <returns>ODBCDataReadProtocol object</returns>
  Public Shared Function GetOdbcProtocol(ByVal oStm As oStmType, ByVal ProtocolIdx As Integer, IsRolap As Boolean) As ODBCDataReadProtocol

    ' Returns the ODBC protocol with index ProtocolIdx, or the ROLAP one when IsRolap is True, or
    ' Nothing when no record matches. Index 4 is looked up as prot 10004 for ODBC and -10004 for
    ' ROLAP. Connection settings come from DReadConnections, looked up by the stored connection
    ' name. When that lookup returns Nothing, only ConName is set.
    Dim REDprotocols = DReadProtocols.LoadProtocols(oStm)
    For Each RECProt As DReadProtocol In REDprotocols.Records
      If (Not IsRolap And RECProt.prot = 10000 + ProtocolIdx) Or (IsRolap And RECProt.prot = -10000 - ProtocolIdx) Then

        Dim OdbcProt As ODBCDataReadProtocol
        If Not IsRolap Then
          OdbcProt = New ODBCDataReadProtocol
          OdbcProt.Idx = RECProt.prot - 10000
        Else
          OdbcProt = New ROLAPDataReadProtocol
          ' The stored value is negated before the offset is removed: -(-10004) - 10000 gives 4
          ' again.
          OdbcProt.Idx = CShort(-RECProt.prot) - 10000
        End If

        OdbcProt.Title = RECProt.TITLE

        With OdbcProt.ProtocolConnection

          .ConName = RECProt.conName
          Dim OdbcConnection = DReadConnections.LoadConnection(.ConName)
          If Not IsNothing(OdbcConnection) Then
            .ConRDBMStype = OdbcConnection.conRDBMStype
            .ConUserName = OdbcConnection.conUserName
            .ConPassword = OdbcConnection.conPassword
            .ConConnectionString = OdbcConnection.conConnectionString
            .ConPromptComplete = OdbcConnection.conPromptComplete
            .ConTimeOut = OdbcConnection.conTimeOut
            .ConDisableCounting = OdbcConnection.conDisableCounting
            .ConDisableSampling = OdbcConnection.conDisableSampling
          End If

        End With
        OdbcProt.TablesFilter = RECProt.TblFilter
        OdbcProt.SqlCastMode = RECProt.sqlCastMode
        OdbcProt.SqlDateFormat = RECProt.sqlDateFormat
        OdbcProt.SqlDateMode = RECProt.sqlDateMode
        If IsRolap Then
          CType(OdbcProt, ROLAPDataReadProtocol).SqlBuffer = RECProt.sqlBuffer
          CType(OdbcProt, ROLAPDataReadProtocol).SqlFeedMode = RECProt.sqlFeedMode
        End If
        OdbcProt.SqlJoin = RECProt.sqlJoin
        OdbcProt.SqlJoinMode = RECProt.sqlJoinMode
        OdbcProt.SqlSelect = RECProt.sqlSelect
        OdbcProt.SqlWhere = RECProt.sqlWhere
        OdbcProt.SqlManual = RECProt.sqlManual

        ' ETL formulas are copied cell by cell as column, row and formula text.
        For Each ETLFormula As DReadETLcellType In RECProt.ETLformulas
          Dim fx As New BoardSharedStructures.ETLFormula
          fx.Col = ETLFormula.Col : fx.Row = ETLFormula.Row : fx.Formula = ETLFormula.Formula
          OdbcProt.ETLFormulas.Add(fx)
        Next

        For Each Field As DReadField In RECProt.Field
          ' Fields are created as ROLAPDataReadField for both kinds; FlagNoWhere and MoreOpt are
          ' read from the store only for ROLAP.
          Dim oField As New ROLAPDataReadField
          With oField
            .FlagSum = Field.FlagSum
            ' In a single-line If, every statement after Then is conditional, so neither flag is
            ' copied for plain ODBC.
            If IsRolap Then .FlagNoWhere = Field.FlagNoWhere : .MoreOpt = Field.MoreOpt
            .RdbTblLeft = Field.RdbTblLeft : .RdbTblTop = Field.RdbTblTop : .SqlexpB = Field.sqlexpB : .Sqlfield = Field.sqlField : .Sqltable = Field.sqlTable : .SqlLib = Field.sqlLib
            Select Case Field.tipo
              Case "Code"
                .Type = DBManagerDataReaderFieldTypeEnum.BRDCD
                .EntityIdx = Z_Common.GetEntityIdxFromName(oStm, Field.name)
                .HyperCubeIdx = 0
              Case "Desc"
                .Type = DBManagerDataReaderFieldTypeEnum.BRDDS
                .EntityIdx = Z_Common.GetEntityIdxFromName(oStm, Field.name)
                .HyperCubeIdx = 0
              Case "Date"
                .Type = DBManagerDataReaderFieldTypeEnum.BRDDT
                .EntityIdx = Z_Common.GetEntityIdxFromName(oStm, Field.name)
                .HyperCubeIdx = 0
              ' Unlike the ASCII reader, "More" and "None" map to their own field types here. The
              ' empty tag written for hypercube fields falls to Case Else and restores nidx.
              Case "More"
                .Type = DBManagerDataReaderFieldTypeEnum.BRDMR
                .EntityIdx = Nothing
                .HyperCubeIdx = 0
              Case "None"
                .Type = DBManagerDataReaderFieldTypeEnum.BRDNN
                .EntityIdx = Nothing
                .HyperCubeIdx = 0
              Case Else ''Case "Hype" or something unknown
                .Type = DBManagerDataReaderFieldTypeEnum.BRDHY
                .EntityIdx = Nothing
                .HyperCubeIdx = Field.nidx
            End Select
            Select Case Field.mode
              Case "Append" : .Mode = DBManagerReadTypeEnum.APPEND
              Case "Replace" : .Mode = DBManagerReadTypeEnum.REPLACE
              Case Else : .Mode = DBManagerReadTypeEnum.NONE
            End Select
          End With
          OdbcProt.Fields.Add(oField)
        Next

        Return OdbcProt
      End If
    Next

    Return Nothing
  End Function

  ''' <summary>Give us an Odbc Drillthrough Data Read Protocol.</summary>
  ''' <param name="oStm"></param>
  ''' <param name="ProtocolIdx"></param>
  ''' <returns>ODBCDataReadProtocol object</returns>
  Public Shared Function GetDTProtocol(ByVal oStm As oStmType, ByVal ProtocolIdx As Integer) As ODBCDataReadProtocol

    ' Returns the drill-through protocol stored as prot 20000 + ProtocolIdx, or Nothing. The
    ' declared type is the ODBC base, but the object is a DrillThroughDataReadProtocol, so callers
    ' can cast it back. Buffer, feed mode and the ROLAP-only field flags are not read.
    Dim REDprotocols = DReadProtocols.LoadProtocols(oStm)
    For Each RECProt As DReadProtocol In REDprotocols.Records
      If RECProt.prot = 20000 + ProtocolIdx Then

        Dim OdbcProt As New DrillThroughDataReadProtocol
        OdbcProt.Idx = RECProt.prot - 20000
        OdbcProt.Title = RECProt.TITLE

        With OdbcProt.ProtocolConnection
          .ConName = RECProt.conName
          Dim OdbcConnection = DReadConnections.LoadConnection(.ConName)
          If Not IsNothing(OdbcConnection) Then
            .ConRDBMStype = OdbcConnection.conRDBMStype
            .ConUserName = OdbcConnection.conUserName
            .ConPassword = OdbcConnection.conPassword
            .ConConnectionString = OdbcConnection.conConnectionString
            .ConPromptComplete = OdbcConnection.conPromptComplete
            .ConTimeOut = OdbcConnection.conTimeOut
            .ConDisableCounting = OdbcConnection.conDisableCounting
            .ConDisableSampling = OdbcConnection.conDisableSampling
          End If
        End With
        OdbcProt.TablesFilter = RECProt.TblFilter
        OdbcProt.SqlCastMode = RECProt.sqlCastMode
        OdbcProt.SqlDateFormat = RECProt.sqlDateFormat
        OdbcProt.SqlDateMode = RECProt.sqlDateMode
        OdbcProt.SqlJoin = RECProt.sqlJoin
        OdbcProt.SqlJoinMode = RECProt.sqlJoinMode
        OdbcProt.SqlSelect = RECProt.sqlSelect
        OdbcProt.SqlWhere = RECProt.sqlWhere
        OdbcProt.SqlManual = RECProt.sqlManual

        For Each ETLFormula As DReadETLcellType In RECProt.ETLformulas
          Dim fx As New BoardSharedStructures.ETLFormula
          fx.Col = ETLFormula.Col : fx.Row = ETLFormula.Row : fx.Formula = ETLFormula.Formula
          OdbcProt.ETLFormulas.Add(fx)
        Next

        For Each Field As DReadField In RECProt.Field
          Dim oField As New ROLAPDataReadField
          With oField
            .FlagSum = Field.FlagSum
            .RdbTblLeft = Field.RdbTblLeft : .RdbTblTop = Field.RdbTblTop : .SqlexpB = Field.sqlexpB : .Sqlfield = Field.sqlField : .Sqltable = Field.sqlTable : .SqlLib = Field.sqlLib
            Select Case Field.tipo
              Case "Code"
                .Type = DBManagerDataReaderFieldTypeEnum.BRDCD
                .EntityIdx = Z_Common.GetEntityIdxFromName(oStm, Field.name)
                .HyperCubeIdx = 0
              Case "Desc"
                .Type = DBManagerDataReaderFieldTypeEnum.BRDDS
                .EntityIdx = Z_Common.GetEntityIdxFromName(oStm, Field.name)
                .HyperCubeIdx = 0
              Case "Date"
                .Type = DBManagerDataReaderFieldTypeEnum.BRDDT
                .EntityIdx = Z_Common.GetEntityIdxFromName(oStm, Field.name)
                .HyperCubeIdx = 0
              Case "More"
                .Type = DBManagerDataReaderFieldTypeEnum.BRDMR
                .EntityIdx = Nothing
                .HyperCubeIdx = 0
              Case "None"
                .Type = DBManagerDataReaderFieldTypeEnum.BRDNN
                .EntityIdx = Nothing
                .HyperCubeIdx = 0
              Case Else ''Case "Hype" or something unknown
                .Type = DBManagerDataReaderFieldTypeEnum.BRDHY
                .EntityIdx = Nothing
                .HyperCubeIdx = Field.nidx
            End Select
            Select Case Field.mode
              Case "Append" : .Mode = DBManagerReadTypeEnum.APPEND
              Case "Replace" : .Mode = DBManagerReadTypeEnum.REPLACE
              Case Else : .Mode = DBManagerReadTypeEnum.NONE
            End Select
          End With
          OdbcProt.Fields.Add(oField)
        Next

        Return OdbcProt
      End If
    Next

    Return Nothing
  End Function

  ''' <summary>
  ''' Copies run statistics and execution options for the stored prot value into prt and returns the
  ''' same object. Nothing changes when the database has no common block or no entry for prot. The
  ''' saved selected file is taken only if it still exists and sits directly in the protocol's path,
  ''' compared without case, so a file from another folder is not shown.
  ''' </summary>
  Private Shared Function WrapDataReadStats(ByVal oStm As oStmType, ByVal prt As AsciiDataReadProtocol, ByVal prot As Integer) As DataReadProtocol

    If Not IsNothing(oStm.oDtb.oCommon) AndAlso Not IsNothing(oStm.oDtb.oCommon.DReadStats(prot)) Then
      With oStm.oDtb.oCommon.DReadStats(prot)
        If Not IsNothing(oStm.oDtb.oCommon.DReadStats(prot)) Then
          Dim SelctdFile As New DataReaderFile(.SelectedFile)
          If FileExists(SelctdFile.Path) AndAlso IO.Path.GetDirectoryName(SelctdFile.Path).ToUpper = prt.Path.ToUpper Then prt.SelectedFile = SelctdFile
          prt.Execute = .Execute : prt.OnErrorStop = .OnErrStop : prt.Log = .DoLogFile
          prt.LastDate = .LastDate
          ' Elapsed time is kept as a Double and turned into display text through
          ' Z_Common.TimeToString.
          prt.Elapsed = Z_Common.TimeToString(.ElapsedTimeDbl)
          prt.ValidRec = .RecordsRead
          prt.DiscRec = .RecordsDiscarded
        End If
      End With
    End If
    Return prt
  End Function

  ''' <summary>
  ''' ODBC counterpart that copies the same statistics without a selected file. Drill-through
  ''' protocols also resolve to this overload, because they are ODBCDataReadProtocol instances.
  ''' </summary>
  Private Shared Function WrapDataReadStats(ByVal oStm As oStmType, ByVal prt As ODBCDataReadProtocol, ByVal prot As Integer) As DataReadProtocol

    If Not IsNothing(oStm.oDtb.oCommon) AndAlso Not IsNothing(oStm.oDtb.oCommon.DReadStats(prot)) Then
      With oStm.oDtb.oCommon.DReadStats(prot)
        If Not IsNothing(oStm.oDtb.oCommon.DReadStats(prot)) Then
          prt.Execute = .Execute : prt.OnErrorStop = .OnErrStop : prt.Log = .DoLogFile
          prt.LastDate = .LastDate
          prt.Elapsed = Z_Common.TimeToString(.ElapsedTimeDbl)
          prt.ValidRec = .RecordsRead
          prt.DiscRec = .RecordsDiscarded
        End If
      End With
    End If
    Return prt
  End Function

  ''' <summary>
  ''' Converts an ASCII, SAP or Connector protocol object into the stored record, the reverse of
  ''' GetAsciiProtocol. prot is Idx unchanged. Entity fields are saved by entity name, hypercube
  ''' fields by both cube name and index, and type and mode enums become the text tags the getters
  ''' read.
  ''' </summary>
  Public Shared Function WrapAsciiProtocol(oStm As oStmType, Protocol As AsciiDataReadProtocol) As DReadProtocol
    Dim REDProtocol As New DReadProtocol

    ' The bound given is Fields.Count - 1, so zero fields give an empty array, and each field
    ' below fills one slot in order.
    REDProtocol.Field = New DReadField(Protocol.Fields.Count - 1) {}
    With REDProtocol
      .prot = CShort(Protocol.Idx) : .TITLE = Protocol.Title : .path = Protocol.Path : .pattern = Protocol.Pattern
      .HTTPmode = Protocol.HTTPMode : .Encoding = Protocol.Encoding
      ' In HTTP mode the URL is stored in path and the pattern is left empty, overwriting the
      ' values set on the line above.
      If Protocol.HTTPMode Then
        .path = Protocol.URL
        .pattern = String.Empty
      Else
        .path = Protocol.Path
        .pattern = Protocol.Pattern
      End If
      ' CChar keeps only the first character of the delimiter string, so "; " is stored as ';'.
      .CSVmode = Protocol.CSVMode : .CSVchar = CChar(Protocol.CSVDelimiter) : .HasHeaders = Protocol.CSVFirstRowAsHeader
      .Theobald = Protocol.TheobaldConnector
      .TheobaldConnectionName = Protocol.TheobaldConnectionName
      .BoardConnectorQueryName = Protocol.BoardConnectorQueryName
      .TheobaldQuery = Protocol.TheobaldQuery
      .BoardConnector = Protocol.BoardConnector
      .AcrossEidx = CShort(Protocol.AcrossEntityIdx)
      ' Mirrors GetAsciiProtocol: when there is no across entity, a single-slot element array is
      ' stored.
      If .AcrossEidx = 0 Then
        ReDim .AcrossSidx(0)
      Else
        ReDim .AcrossSidx(UBound(Protocol.AcrossElementIdx))
        Dim c As Integer
        For c = 0 To UBound(Protocol.AcrossElementIdx)
          .AcrossSidx(c) = Protocol.AcrossElementIdx(c)
        Next
      End If
    End With

    ' ETL formulas are copied cell by cell as column, row and formula text.
    For Each etlford As BoardSharedStructures.ETLFormula In Protocol.ETLFormulas
      Dim fx As New DReadETLcellType
      fx.Col = etlford.Col : fx.Row = etlford.Row : fx.Formula = etlford.Formula
      REDProtocol.ETLformulas.Add(fx)
    Next

    Dim c2 As Integer = 0
    For Each Field As AsciiDataReadField In Protocol.Fields
      Dim oField As New DReadField
      With oField
        .start = Field.Start : .width = Field.Width : .ope = Field.DivideBy.ToString
        Select Case Field.Type
          Case DBManagerDataReaderFieldTypeEnum.BRDCD
            .tipo = "Code"
            ' The entity index is mapped through EntTbl before the name is read from DDe. Only the
            ' name is stored, and the getters resolve it again by name.
            .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Field.EntityIdx)).nam
            .nidx = 0
          Case DBManagerDataReaderFieldTypeEnum.BRDDS
            .tipo = "Desc"
            .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Field.EntityIdx)).nam
            .nidx = 0
          Case DBManagerDataReaderFieldTypeEnum.BRDDT
            .tipo = "Date"
            .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Field.EntityIdx)).nam
            .nidx = 0
          Case DBManagerDataReaderFieldTypeEnum.BRDMR
            .tipo = "More"
            .name = String.Empty
            .nidx = 0
          Case DBManagerDataReaderFieldTypeEnum.BRDNN
            .tipo = "None"
            .name = String.Empty
            .nidx = 0
          ' Hypercube fields are written with an empty tag. The getters treat any unrecognised tag
          ' as hypercube, which is how these fields are recognised on reading.
          Case DBManagerDataReaderFieldTypeEnum.BRDHY
            .tipo = String.Empty
            .name = GetCubeNameFromIdx(oStm.oDtb, Field.HyperCubeIdx)
            .nidx = Field.HyperCubeIdx
          Case Else
            .tipo = String.Empty
            .name = String.Empty
            .nidx = 0
        End Select
        Select Case Field.Mode
          Case DBManagerReadTypeEnum.APPEND : .mode = "Append"
          Case DBManagerReadTypeEnum.REPLACE : .mode = "Replace"
          ' NONE and any other mode are stored as an empty string, which the getters read back as
          ' NONE.
          Case Else : .mode = String.Empty
        End Select
      End With


      REDProtocol.Field(c2) = oField
      c2 += 1
    Next
    Return REDProtocol
  End Function

  ''' <summary>
  ''' Converts an ODBC or ROLAP protocol into the stored record, the reverse of GetOdbcProtocol. The
  ''' runtime type picks the prot encoding. It also decides whether buffer, feed mode and the
  ''' per-field ROLAP flags are saved; plain ODBC stores 0 for buffer and feed mode.
  ''' </summary>
  Public Shared Function WrapOdbcProtocol(ByVal oStm As oStmType, ByVal Protocol As ODBCDataReadProtocol) As DReadProtocol
    Dim REDProtocol As New DReadProtocol
    Dim RealROLAPprotocol As Boolean = TypeOf Protocol Is ROLAPDataReadProtocol
    REDProtocol.Field = New DReadField(Protocol.Fields.Count - 1) {}
    With REDProtocol
      If RealROLAPprotocol Then
        ' For example, Idx 4 is stored as -10004 for ROLAP and as 10004 for ODBC.
        .prot = CShort(-Protocol.Idx - 10000)
      Else
        .prot = CShort(Protocol.Idx + 10000)
      End If

      .TITLE = Protocol.Title

      .conName = Protocol.ProtocolConnection.ConName
      .TblFilter = Protocol.TablesFilter
      .sqlCastMode = Protocol.SqlCastMode
      .sqlDateFormat = Protocol.SqlDateFormat
      .sqlDateMode = Protocol.SqlDateMode
      If RealROLAPprotocol Then
        .sqlBuffer = CType(Protocol, ROLAPDataReadProtocol).SqlBuffer
        .sqlFeedMode = CType(Protocol, ROLAPDataReadProtocol).SqlFeedMode
      Else
        .sqlBuffer = 0
        .sqlFeedMode = 0
      End If
      .sqlJoin = Protocol.SqlJoin
      .sqlJoinMode = Protocol.SqlJoinMode
      ' Line breaks are normalised in two steps: CRLF first becomes LF, then every LF becomes
      ' CRLF. Text with a CRLF after a and a bare LF after b is saved with CRLF after both, and
      ' existing CRLFs are not doubled.
      .sqlSelect = Replace(Replace(Protocol.SqlSelect, ControlChars.CrLf, vbLf), vbLf, ControlChars.CrLf)
      .sqlWhere = Protocol.SqlWhere : .sqlManual = Protocol.SqlManual
    End With
    For Each etlford As ETLFormula In Protocol.ETLFormulas
      Dim fx As New DReadETLcellType
      fx.Col = etlford.Col : fx.Row = etlford.Row : fx.Formula = etlford.Formula
      REDProtocol.ETLformulas.Add(fx)
    Next

    Dim c2 As Integer = 0
    For Each Field As ODBCDataReadField In Protocol.Fields
      Dim oField As New DReadField
      With oField
        .FlagSum = Field.FlagSum
        If RealROLAPprotocol Then
          ' The cast requires every field of a ROLAP protocol to be a ROLAPDataReadField, which is
          ' how GetOdbcProtocol creates them.
          .FlagNoWhere = CType(Field, ROLAPDataReadField).FlagNoWhere
          .MoreOpt = CType(Field, ROLAPDataReadField).MoreOpt
        End If
        .RdbTblLeft = Field.RdbTblLeft : .RdbTblTop = Field.RdbTblTop : .sqlexpB = Field.SqlexpB : .sqlField = Field.Sqlfield : .sqlTable = Field.Sqltable : .sqlLib = Field.SqlLib
        Select Case Field.Type
          Case DBManagerDataReaderFieldTypeEnum.BRDCD
            .tipo = "Code"
            .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Field.EntityIdx)).nam
            .nidx = 0
          Case DBManagerDataReaderFieldTypeEnum.BRDDS
            .tipo = "Desc"
            .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Field.EntityIdx)).nam
            .nidx = 0
          Case DBManagerDataReaderFieldTypeEnum.BRDDT
            .tipo = "Date"
            .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Field.EntityIdx)).nam
            .nidx = 0
          Case DBManagerDataReaderFieldTypeEnum.BRDMR
            .tipo = "More"
            .name = String.Empty
            .nidx = 0
          Case DBManagerDataReaderFieldTypeEnum.BRDNN
            .tipo = "None"
            .name = String.Empty
            .nidx = 0
          Case DBManagerDataReaderFieldTypeEnum.BRDHY
            .tipo = String.Empty
            .name = GetCubeNameFromIdx(oStm.oDtb, Field.HyperCubeIdx)
            .nidx = Field.HyperCubeIdx
          Case Else
            .tipo = String.Empty
            .name = String.Empty
            .nidx = 0
        End Select
        Select Case Field.Mode
          Case DBManagerReadTypeEnum.APPEND : .mode = "Append"
          Case DBManagerReadTypeEnum.REPLACE : .mode = "Replace"
          Case Else : .mode = String.Empty
        End Select
      End With
      REDProtocol.Field(c2) = oField
      c2 += 1
    Next
    Return REDProtocol
  End Function

  ''' <summary>
  ''' Converts a drill-through protocol into the stored record with prot = Idx + 20000; for example,
  ''' Idx 8 becomes 20008. Buffer, feed mode and the ROLAP field flags are always written as 0. The
  ''' SELECT text is stored without line-break normalisation.
  ''' </summary>
  Public Shared Function WrapDTProtocol(ByVal oStm As oStmType, ByVal Protocol As DrillThroughDataReadProtocol) As DReadProtocol
    Dim REDProtocol As New DReadProtocol
    REDProtocol.Field = New DReadField(Protocol.Fields.Count - 1) {}
    With REDProtocol
      .prot = CShort(Protocol.Idx + 20000)
      .TITLE = Protocol.Title
      .conName = Protocol.ProtocolConnection.ConName
      .TblFilter = Protocol.TablesFilter
      .sqlCastMode = Protocol.SqlCastMode
      .sqlDateFormat = Protocol.SqlDateFormat
      .sqlDateMode = Protocol.SqlDateMode
      .sqlBuffer = 0
      .sqlFeedMode = 0
      .sqlJoin = Protocol.SqlJoin
      .sqlJoinMode = Protocol.SqlJoinMode
      .sqlSelect = Protocol.SqlSelect
      .sqlWhere = Protocol.SqlWhere
      .sqlManual = Protocol.SqlManual
    End With
    For Each etlford As ETLFormula In Protocol.ETLFormulas
      Dim fx As New DReadETLcellType
      fx.Col = etlford.Col : fx.Row = etlford.Row : fx.Formula = etlford.Formula
      REDProtocol.ETLformulas.Add(fx)
    Next

    Dim c2 As Integer = 0
    ' Each field is mapped with the same tag and mode text as WrapOdbcProtocol, so GetDTProtocol
    ' reads it back through the same cases.
    For Each Field As ODBCDataReadField In Protocol.Fields
      Dim oField As New DReadField
      With oField
        .FlagSum = Field.FlagSum
        .FlagNoWhere = 0
        .MoreOpt = 0
        .RdbTblLeft = Field.RdbTblLeft : .RdbTblTop = Field.RdbTblTop : .sqlexpB = Field.SqlexpB : .sqlField = Field.Sqlfield : .sqlTable = Field.Sqltable : .sqlLib = Field.SqlLib
        Select Case Field.Type
          Case DBManagerDataReaderFieldTypeEnum.BRDCD
            .tipo = "Code"
            .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Field.EntityIdx)).nam
            .nidx = 0
          Case DBManagerDataReaderFieldTypeEnum.BRDDS
            .tipo = "Desc"
            .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Field.EntityIdx)).nam
            .nidx = 0
          Case DBManagerDataReaderFieldTypeEnum.BRDDT
            .tipo = "Date"
            .name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Field.EntityIdx)).nam
            .nidx = 0
          Case DBManagerDataReaderFieldTypeEnum.BRDMR
            .tipo = "More"
            .name = String.Empty
            .nidx = 0
          Case DBManagerDataReaderFieldTypeEnum.BRDNN
            .tipo = "None"
            .name = String.Empty
            .nidx = 0
          Case DBManagerDataReaderFieldTypeEnum.BRDHY
            .tipo = String.Empty
            .name = GetCubeNameFromIdx(oStm.oDtb, Field.HyperCubeIdx)
            .nidx = Field.HyperCubeIdx
          Case Else
            .tipo = String.Empty
            .name = String.Empty
            .nidx = 0
        End Select
        Select Case Field.Mode
          Case DBManagerReadTypeEnum.APPEND : .mode = "Append"
          Case DBManagerReadTypeEnum.REPLACE : .mode = "Replace"
          Case Else : .mode = String.Empty
        End Select
      End With


      REDProtocol.Field(c2) = oField
      c2 += 1
    Next
    Return REDProtocol
  End Function

#End Region

End Class
