' Stores and serves the data-read setup: named database connections and numbered read protocols.
' Connections live in one Dataset\Connections.dat under BEng_DB.pathBASE, written through
' SecureSerializer. Protocols live per database in DataRead.dat, written in binary form. In both
' cases a leftover XML file is decoded, converted to the binary form and deleted on the next load.
' Every edit loads the whole set, changes it in memory and saves it whole. Schema calls compose a
' text command in DtbStr, call RdbSCHEMA, and take their result from DtbStr afterwards or from
' RdbSCHEMA's return value.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml.Serialization
Imports System.Xml
Imports BoardUtilities.CalcEXLogics
Imports BoardSharedStructures

''' <summary>
''' One ETL formula tied to a grid cell by column and row; LoadProtocols XML-decodes Formula when it
''' imports a protocol file.
''' </summary>
<Serializable()> _
Public NotInheritable Class DReadETLcellType
    Public Col As Integer
    Public Row As Integer
    Public Formula As String
End Class

<Serializable()> _
Public NotInheritable Class DReadConnections
    Public Records As List(Of DReadConnection)
    ''' <summary>
    ''' Holds the last set that ReadSecureFile returned successfully; LoadConnections falls back to
    ''' it when both read attempts fail.
    ''' </summary>
    Private Shared cs As DReadConnections

    Public Sub New()
        Records = New List(Of DReadConnection)
    End Sub

    ''' <summary>
    ''' Matching ignores case but not surrounding spaces. There is no Exit For, so if two records
    ''' match, the later one is returned. Returns Nothing when nothing matches or no connections
    ''' file exists.
    ''' </summary>
    Public Shared Function LoadConnection(ByVal conName As String) As DReadConnection
        Dim ret As DReadConnection = Nothing
        Dim Protocols As DReadConnections = LoadConnections()

        If Not IsNothing(Protocols) Then
            For Each r As DReadConnection In Protocols.Records
                If UCase(r.conName) = UCase(conName) Then ret = r
            Next
        End If

        Return ret
    End Function

    ''' <summary>
    ''' When both the XML and the .dat file exist, the .dat wins and the XML is deleted unread. When
    ''' only the XML exists, each connection string is decoded, a secure .dat is written, and only
    ''' then is the XML deleted. A failed write throws before FileKill, so the XML survives for a
    ''' later retry. Returns Nothing when no .dat file is found.
    ''' </summary>
    Public Shared Function LoadConnections() As DReadConnections
        Dim WPath As String = BEng_DB.pathBASE & "\Dataset\Connections.xml"
        Dim ToFilePath As String = BEng_DB.pathBASE & "\Dataset\Connections.dat"
        Dim DirPath As String = BEng_DB.pathBASE & "\Dataset\"
        Dim DirFile As String = "Connections.dat" & "*"

        If FileExists(WPath) Then
            ' The two-argument FileExists is passed the Dataset directory and a name ending in an
            ' asterisk, so this test looks for the .dat by pattern rather than by exact path.
            If FileExists(DirPath, DirFile) Then
                FileKill(WPath)
            Else
                Dim Serializer As XmlSerializer = New XmlSerializer(GetType(DReadConnections))
                Dim LoadedReadTBL As DReadConnections
                Using fs As New FileStream(WPath, FileMode.Open)
                    LoadedReadTBL = Serializer.Deserialize(fs)
                End Using

                Try
                    For Each r As DReadConnection In LoadedReadTBL.Records
                        ' Only the connection string is XML-decoded; the other connection fields
                        ' go into the .dat unchanged.
                        r.conConnectionString = XMLdecode(r.conConnectionString)
                    Next
                    BoardUtilities.SecureSerializer.WriteSecureFile(LoadedReadTBL, ToFilePath)
                Catch ex As Exception
                    Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.ConnectionsWriteFileXMLtoDAT, ex)
                End Try

                FileKill(WPath)
            End If
        End If
        If FileExists(DirPath, DirFile) Then
            Try
                cs = BoardUtilities.SecureSerializer.ReadSecureFile(Of DReadConnections)(ToFilePath)
                Return cs
            Catch ex0 As Exception
                Try
                    cs = BoardUtilities.SecureSerializer.ReadSecureFile(Of DReadConnections)(ToFilePath)
                    Return cs
                Catch ex As Exception
                    If Not IsNothing(cs) Then Return cs
                    Throw New BoardServerException(BoardErrorCodes.ConnectionsDeserialization, ex)
                End Try
            End Try
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Overwrites the whole connections file with the set passed in, so callers must load first and
    ''' change the result to avoid losing records. Write failures surface as
    ''' ConnectionsSerialization.
    ''' </summary>
    Public Shared Sub SaveConnections(ByVal ThisReadCON As DReadConnections)
        Dim ToFilePath As String = BEng_DB.pathBASE & "\Dataset\Connections.dat"

        Try
            BoardUtilities.SecureSerializer.WriteSecureFile(ThisReadCON, ToFilePath)
        Catch ex As Exception
            Throw New BoardServerException(BoardErrorCodes.ConnectionsSerialization, ex)
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Matching trims and ignores case, and only the first match is removed. Exit For is required
    ''' right after Remove, because changing a List while For Each walks it makes the next step
    ''' throw. Returns the refreshed list, filtered for the caller as in GetConnectionsList.
    ''' </summary>
    Public Shared Function RemoveConnection(ByVal oStm As oStmType, ByVal ConName As String) As String()
        Dim ThisReadCON As New DReadConnections

        ThisReadCON = LoadConnections()

        For Each r As DReadConnection In ThisReadCON.Records
            If UCase(Trim(r.conName)) = UCase(Trim(ConName)) Then
                ThisReadCON.Records.Remove(r)
                Exit For
            End If
        Next

        SaveConnections(ThisReadCON)

        Dim conArray As String() = GetConnectionsList(oStm)
        Return conArray
    End Function

    ''' <summary>
    ''' Works as an upsert: any record whose trimmed, case-insensitive name equals the new one is
    ''' dropped, and the new record is appended at the end. With no existing file, a new set is
    ''' created. Always returns True; save failures come out as exceptions from SaveConnections.
    ''' </summary>
    Public Shared Function SaveClientConnection(ByVal CliConn As ProtocolConnection) As Boolean
        Dim ThisReadCON As DReadConnections = LoadConnections()
        If IsNothing(ThisReadCON) Then
            ThisReadCON = New DReadConnections
        Else
            For Each r As DReadConnection In ThisReadCON.Records
                If UCase(Trim(r.conName)) = UCase(Trim(CliConn.ConName)) Then
                    ThisReadCON.Records.Remove(r)
                    Exit For
                End If
            Next
        End If

        Dim c As DReadConnection = WrapConnectionToServer(CliConn)
        ThisReadCON.Records.Add(c)

        SaveConnections(ThisReadCON)
        Return True
    End Function

    ''' <summary>
    ''' Field-by-field copy from the client shape to the stored shape. Name and connection string
    ''' are trimmed, so stored names match the trimmed comparisons in the remove and upsert paths.
    ''' </summary>
    Public Shared Function WrapConnectionToServer(ByVal CliConn As ProtocolConnection) As DReadConnection
        Dim MyRead As New DReadConnection

        With CliConn
            MyRead.conName = Trim(.ConName)
            MyRead.conRDBMStype = .ConRDBMStype
            MyRead.conUserName = .ConUserName
            MyRead.conPassword = .ConPassword
            MyRead.conConnectionString = Trim(.ConConnectionString)
            MyRead.conPromptComplete = .ConPromptComplete
            MyRead.conTimeOut = .ConTimeOut
            MyRead.UseTransactionalPager = .UseTransactionalPager
            MyRead.conDisableCounting = .ConDisableCounting
            MyRead.conDisableSampling = .ConDisableSampling
        End With

        Return MyRead
    End Function

    ''' <summary>
    ''' Never returns Nothing: an unknown name yields a default ProtocolConnection with every field
    ''' unset, so callers must check ConName or similar to tell a miss from a hit.
    ''' </summary>
    Public Shared Function WrapConnectionToClient(ByVal ConName As String) As ProtocolConnection
        Dim Con As DReadConnection = LoadConnection(ConName)

        Dim CliConn As New ProtocolConnection
        If Not IsNothing(Con) Then
            With CliConn
                .ConName = Trim(Con.conName)
                .ConRDBMStype = Con.conRDBMStype
                .ConUserName = Con.conUserName
                .ConPassword = Con.conPassword
                .ConConnectionString = Trim(Con.conConnectionString)
                .ConPromptComplete = Con.conPromptComplete
                .ConTimeOut = Con.conTimeOut
                .UseTransactionalPager = Con.UseTransactionalPager
                .ConDisableCounting = Con.conDisableCounting
                .ConDisableSampling = Con.conDisableSampling
            End With
        End If

        Return CliConn
    End Function

    ''' <summary>
    ''' Each entry is the connection name prefixed with "@". The array grows in steps of 100 and is
    ''' cut to the exact count at the end. For example, three visible connections leave indices 0 to
    ''' 2. No visible connection yields the single entry "Empty". No connections file yields
    ''' Nothing.
    ''' </summary>
    Public Shared Function GetConnectionsList(ByVal oStm As oStmType) As String()
        Dim ThisReadCON As New DReadConnections
        Dim con As DReadConnection

        Dim conCaption As String
        Dim conArray() As String
        Dim conCount As Integer

        ThisReadCON = LoadConnections()
        If Not IsNothing(ThisReadCON) Then
            conCount = 0 : conCaption = String.Empty
            ReDim conArray(100)
            For Each con In ThisReadCON.Records
                ' A connection is listed without per-user filtering whenever ConnFilter, the
                ' statement, its user or the user name is missing. Otherwise
                ' VISIBLE_CLASSES.ConnFilterType.Allowed decides for this user and connection
                ' name.
                If IsNothing(ConnFilter) OrElse IsNothing(oStm) OrElse IsNothing(oStm.oUsr) OrElse String.IsNullOrEmpty(oStm.oUsr.UserName) OrElse VISIBLE_CLASSES.ConnFilterType.Allowed(oStm.oUsr.UserName, con.conName) Then
                    conArray(conCount) = "@" & con.conName
                    conCaption = conCaption & con.conName & "|"
                    conCount += 1
                    If conCount > UBound(conArray) Then
                        ReDim Preserve conArray(UBound(conArray) + 100)
                    End If
                End If
            Next

            If conCount = 0 Then
                ReDim conArray(0)
                conArray(0) = "Empty"
            Else
                ' conCount holds the number of entries, so it is lowered by one to become the last
                ' index that ReDim Preserve expects.
                conCount -= 1
                ReDim Preserve conArray(conCount)
            End If

            Return conArray
        End If

        Return Nothing
    End Function

End Class

''' <summary>
''' Group lists for each source kind, plus the protocol records, all saved together as one
''' DataRead.dat per database.
''' </summary>
<Serializable()> _
Public NotInheritable Class DReadProtocols
    Public GroupsASCII As New List(Of DD_Group(Of Integer))
    Public GroupsOLEDB As New List(Of DD_Group(Of Integer))
    Public GroupsDT As New List(Of DD_Group(Of Integer))
    Public GroupsSAP As New List(Of DD_Group(Of Integer))
    Public GroupsBoardConnector As New List(Of DD_Group(Of Integer))
    Public Records As New List(Of DReadProtocol)

    ''' <summary>
    ''' An XML file in the database folder is decoded field by field, rewritten as binary
    ''' DataRead.dat and deleted. The .dat is then read and passed through
    ''' TypesSlave.KLS_WrapProtocols before it is returned. A database with neither file gets an
    ''' empty set, not Nothing.
    ''' </summary>
    Public Shared Function LoadProtocols(ByVal oStm As oStmType) As DReadProtocols
        Dim WPath As String = oStm.oDtb.pathDbNam & "DataRead.xml"
        Dim ToFilePath As String = oStm.oDtb.pathDbNam & "DataRead.dat"

        If FileExists(WPath) Then
            Dim Serializer As XmlSerializer = New XmlSerializer(GetType(DReadProtocols))
            Dim LoadedReadTBL As DReadProtocols
            Using fs As New FileStream(WPath, FileMode.Open)
                LoadedReadTBL = Serializer.Deserialize(fs)
            End Using

            Try
                Dim wObj As Object
                For Each r As DReadProtocol In LoadedReadTBL.Records
                    wObj = r
                    XMLdecodeObj(wObj)
                    ' XMLdecodeObj works on an Object reference, so the record is boxed into wObj
                    ' and cast back before its string fields are decoded one by one.
                    r = CType(wObj, DReadProtocol)

                    r.path = XMLdecode(r.path)
                    r.pattern = XMLdecode(r.pattern)
                    r.TITLE = XMLdecode(r.TITLE)
                    r.conName = XMLdecode(r.conName)
                    r.sqlWhere = XMLdecode(r.sqlWhere)
                    r.sqlSelect = XMLdecode(r.sqlSelect)

                    For Each c As DReadField In r.Field
                        c.sqlField = XMLdecode(c.sqlField)
                        c.sqlexpB = XMLdecode(c.sqlexpB)
                    Next

                    For Each c As DReadETLcellType In r.ETLformulas
                        c.Formula = XMLdecode(c.Formula)
                    Next
                Next

                BoardUtilities.SerializationHelper.SerializeToBinaryFile(LoadedReadTBL, ToFilePath)
            Catch ex As Exception
                Throw New BoardSharedStructures.BoardServerException(ex)
            End Try

            FileKill(WPath)
        End If

        If FileExists(ToFilePath) Then
            Try
                Dim ret As DReadProtocols = CType(BoardUtilities.SerializationHelper.DeserializeFromBinaryFile(ToFilePath), DReadProtocols)
                TypesSlave.KLS_WrapProtocols(oStm.oDtb, ret)

                ' Binary deserialization does not run field initializers, so lists missing from
                ' the stored data would be Nothing. These three are replaced with empty lists so
                ' callers can add to them directly.
                If IsNothing(ret.GroupsDT) Then ret.GroupsDT = New List(Of DD_Group(Of Integer))
                If IsNothing(ret.GroupsSAP) Then ret.GroupsSAP = New List(Of DD_Group(Of Integer))
                If IsNothing(ret.GroupsBoardConnector) Then ret.GroupsBoardConnector = New List(Of DD_Group(Of Integer))
                Return ret
            Catch ex As Exception
                Throw New BoardServerException(BoardErrorCodes.ProtocolsDeserialization, ex)
            End Try
        End If

        Return New DReadProtocols
    End Function

    ''' <summary>
    ''' Writes nothing when the database uses KLS shared storage, so in that mode edits made through
    ''' RemoveProtocol and similar calls are not written to disk by this method.
    ''' </summary>
    Public Shared Sub SaveProtocols(ByVal oStm As oStmType, ByVal ThisReadXML As DReadProtocols)
        If Not oStm.oDtb.KLSsharedStorage Then
            BoardUtilities.SerializationHelper.SerializeToBinaryFile(ThisReadXML, oStm.oDtb.pathDbNam & "DataRead.dat")
        End If
        Return
    End Sub

    ''' <summary>
    ''' Looks up by the encoded server-side number, not by the client index. The matched record
    ''' itself is changed before it is returned, so the changes stay on that object. Returns Nothing
    ''' when no record has this number.
    ''' </summary>
    Public Shared Function LoadProtocol(ByVal oStm As oStmType, ByVal prot As Integer) As DReadProtocol
        Dim ThisReadXML As New DReadProtocols

        ThisReadXML = LoadProtocols(oStm)

        For Each r As DReadProtocol In ThisReadXML.Records
            If r.prot = prot Then
                Dim ret As DReadProtocol = r

                ' Any number at or beyond 10000 in either direction is an ODBC, ROLAP or
                ' drill-through protocol (see GetProtocolIdxServerSide). For those, the SQL text
                ' is brought to CRLF endings. The first Replace collapses CRLF to LF so the second
                ' does not double it: "a" CRLF "b" LF "c" becomes "a" CRLF "b" CRLF "c".
                If Math.Abs(prot) >= 10000 Then
                    r.sqlSelect = Replace(Replace(r.sqlSelect, vbCrLf, vbLf), vbLf, vbCrLf)
                Else
                    ' Text protocols not in CSV mode get their separator reset to a semicolon,
                    ' whatever value was stored.
                    If Not r.CSVmode Then r.CSVchar = ";"c
                End If
                If r.BoardConnector Then
                    r.path = "http://BoardConnector/" & prot
                End If
                Return ret
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The command is a "d" followed by the connection name and the table, one per CRLF-terminated
    ''' line. Success is judged only by DtbStr holding exactly "OK" after RdbSCHEMA returns.
    ''' </summary>
    Public Shared Function SqlRemoveTable(ByVal oStm As oStmType, ByVal ConName As String, ByVal Table As String) As Boolean
        DtbStr = "d" & Trim(ConName) & vbCrLf &
                 Trim(Table) & vbCrLf

        Dim wProt As New DReadProtocol
        wProt.conName = ConName
        Call RdbSCHEMA(oStm, wProt)

        Return DtbStr = "OK"
    End Function

    ''' <summary>
    ''' Returns Nothing when the protocol's connection is unknown. Otherwise the session's RDBMS
    ''' type is set from the stored connection before table names are quoted. The command is "t"
    ''' plus the connection name, then one "||" line per non-blank table, and the resulting DtbStr
    ''' is split into Lines.
    ''' </summary>
    Public Shared Function GetSqlTableFields(ByVal oStm As oStmType, ByVal Protocol As DReadProtocol, ByVal Tables() As String) As String()
        Dim Lines() As String = Nothing

        Dim RdbCon As DReadConnection = DReadConnections.LoadConnection(Protocol.conName)
        If Not IsNothing(RdbCon) Then
            oStm.SessionDTB.oCon.RDBMStype = RdbCon.conRDBMStype

            Dim Table As String
            DtbStr = "t" & Trim(Protocol.conName) & vbCrLf
            For kT As Integer = 0 To UBound(Tables)
                Table = Trim(Tables(kT))
                If Table <> "" Then
                    ' Below type 50, names go through ExpQuadre. For a dotted name only the text
                    ' after the first dot is passed, so "dbo.Sales" keeps "dbo." and quotes just
                    ' "Sales".
                    If oStm.SessionDTB.oCon.RDBMStype < 50 Then
                        Dim pp As Integer = InStr(Table, ".")
                        If pp = 0 Then
                            Table = ExpQuadre(oStm, Table, False)
                        Else
                            Table = Left(Table, pp) & ExpQuadre(oStm, Mid(Table, pp + 1), False)
                        End If
                    End If
                    DtbStr = DtbStr & "||" & Trim(Table) & vbCrLf
                End If
            Next

            Call RdbSCHEMA(oStm, Protocol)

            ParseCommandsZeroBase(Lines, DtbStr, False, False)
        End If

        Return Lines
    End Function

    ''' <summary>
    ''' The table filter travels on a temporary protocol record. A session DTB is created if it is
    ''' missing, since RdbSCHEMA is given oStm and the field-listing path reads oStm.SessionDTB.
    ''' </summary>
    Public Shared Function GetSqlTables(ByVal oStm As oStmType, ByVal conName As String, ByVal Filter As String) As List(Of String)
        '---------------------------------------------------------------------------------------------
        'carico elenco delle tabelle
        '---------------------------------------------------------------------------------------------
        DtbStr = "r" & Trim(conName)

        Dim wProt As New DReadProtocol
        wProt.conName = Trim(conName)
        wProt.TblFilter = Filter

        If IsNothing(oStm.SessionDTB) Then
            oStm.SessionDTB = New clsSessionDTB
        End If

        Return RdbSCHEMA(oStm, wProt)
    End Function

    ''' <summary>
    ''' Encodes the client index into the server-side prot range by protocol class. With Idx 5: text
    ''' gives 5, ROLAP gives -10005, ODBC gives 10005, drill-through gives 20005. SrvProt is Short,
    ''' so an index that pushes the result past the Short range overflows. Other classes throw
    ''' UnknownDataProtocol.
    ''' </summary>
    Public Shared Function GetProtocolType(ByVal Protocol As DataReadProtocol, Optional ByRef SrvProt As Short = 0) As BoardUtilities.DataReadProtocolType
        If TypeOf Protocol Is AsciiDataReadProtocol Then
            SrvProt = Protocol.Idx
            Return BoardUtilities.DataReadProtocolType.Text
        ElseIf TypeOf Protocol Is ROLAPDataReadProtocol Then
            SrvProt = -Protocol.Idx - 10000
            Return BoardUtilities.DataReadProtocolType.ROLAP
        ElseIf TypeOf Protocol Is DrillThroughDataReadProtocol Then
            SrvProt = Protocol.Idx + 20000
            Return BoardUtilities.DataReadProtocolType.DrillThrough
        ElseIf TypeOf Protocol Is ODBCDataReadProtocol Then
            SrvProt = Protocol.Idx + 10000
            Return BoardUtilities.DataReadProtocolType.ODBC
        End If
        Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.UnknownDataProtocol)
    End Function

    ''' <summary>
    ''' Same encoding as GetProtocolType, but driven by the type value. SAP shares the text range,
    ''' so SAP and text protocols with equal indexes map to the same number.
    ''' </summary>
    Public Shared Function GetProtocolIdxServerSide(ByVal ProtocolTypeClientSide As BoardUtilities.DataReadProtocolType, ByVal ProtocolIdxClientSide As Integer) As Integer
        Dim Prot As Integer
        Select Case ProtocolTypeClientSide
            Case BoardUtilities.DataReadProtocolType.Text, BoardUtilities.DataReadProtocolType.Sap
                Prot = ProtocolIdxClientSide
            Case BoardUtilities.DataReadProtocolType.ROLAP
                Prot = -ProtocolIdxClientSide - 10000
            Case BoardUtilities.DataReadProtocolType.ODBC
                Prot = ProtocolIdxClientSide + 10000
            Case BoardUtilities.DataReadProtocolType.DrillThrough
                Prot = ProtocolIdxClientSide + 20000
            Case Else
                Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.UnknownDataProtocol)
        End Select
        Return Prot
    End Function

    ''' <summary>
    ''' Removes every field whose name equals DeletedNam exactly, including case, from every
    ''' protocol. A protocol left with no fields is removed entirely. Removal waits until the loop
    ''' ends, because Records cannot change while it is being enumerated. Saves and returns True
    ''' only when at least one field matched.
    ''' </summary>
    Public Shared Function RemoveProtocolsByDeletedNam(ByVal oStm As oStmType, ByVal DeletedNam As String) As Boolean
        Dim ThisReadXML As New DReadProtocols
        ThisReadXML = LoadProtocols(oStm)

        Dim DeletedFieldList As New List(Of DReadField)
        Dim WorkingList As New List(Of DReadProtocol)
        Dim RetVal As Boolean = False
        Dim ResultCount As Integer

        For Each Protocol As DReadProtocol In ThisReadXML.Records
            If DeletedFieldList.Count > 0 Then DeletedFieldList.Clear()
            For Each field As DReadField In Protocol.Field
                If field.name = DeletedNam Then DeletedFieldList.Add(field)
            Next

            If DeletedFieldList.Count > 0 Then
                RetVal = True
                ' newFields is sized for all fields and filled with the survivors. For example, 4
                ' fields with 1 match give ResultCount 3, and the array is cut to indices 0 to 2.
                Dim newFields(Protocol.Field.Count - 1) As DReadField
                ResultCount = 0
                For idx As Integer = 0 To Protocol.Field.Count - 1
                    If Not DeletedFieldList.Contains(Protocol.Field(idx)) Then
                        newFields(ResultCount) = Protocol.Field(idx)
                        ResultCount += 1
                    End If
                Next
                If ResultCount = 0 Then
                    WorkingList.Add(Protocol)
                Else
                    ReDim Preserve newFields(ResultCount - 1)
                    Protocol.Field = newFields
                End If
            End If
        Next

        If WorkingList.Count > 0 Then
            For Each Protocol As DReadProtocol In WorkingList
                ThisReadXML.Records.Remove(Protocol)
            Next
        End If

        If RetVal Then
            Call DReadProtocols.SaveProtocols(oStm, ThisReadXML)
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Removes the first record with this encoded number. Unlike RemoveProtocolsByDeletedNam, it
    ''' saves even when nothing matched; the return value tells whether a record was found.
    ''' </summary>
    Public Shared Function RemoveProtocol(ByVal oStm As oStmType, ByVal prot As Short) As Boolean
        Dim ThisReadXML As New DReadProtocols
        Dim retVal As Boolean = False

        ThisReadXML = LoadProtocols(oStm)
        For Each r As DReadProtocol In ThisReadXML.Records
            If r.prot = prot Then
                ThisReadXML.Records.Remove(r)
                retVal = True
                Exit For
            End If
        Next

        Call SaveProtocols(oStm, ThisReadXML)
        Return retVal
    End Function

End Class

<Serializable()> _
Public NotInheritable Class DReadConnection
    Public conName As String
    Public conRDBMStype As Byte
    Public conUserName As String
    Public conPassword As String
    Public conConnectionString As String
    Public conPromptComplete As Boolean
    Public conTimeOut As Integer
    Public UseTransactionalPager As Boolean
    Public conDisableSampling As Boolean
    Public conDisableCounting As Boolean
End Class

<Serializable()> _
Public NotInheritable Class DReadProtocol
    ''' <summary>
    ''' Encoded server-side number: raw index for text and SAP, 10000 plus index for ODBC, 20000
    ''' plus index for drill-through, minus 10000 minus index for ROLAP.
    ''' </summary>
    Public prot As Short
    Public path As String
    Public pattern As String
    Public TITLE As String
    Public conName As String                ' rif. DReadConnection.conName 
    Public TblFilter As String              ' Filtro Elenco Tabelle/Viste
    Public sqlJoin As List(Of BoardSharedStructures.SqlJoin)
    Public sqlWhere As String
    Public sqlBuffer As Integer
    Public sqlFeedMode As Byte
    Public sqlCastMode As Byte
    Public sqlJoinMode As Byte
    Public sqlDateMode As Byte
    Public sqlDateFormat As String
    Public sqlManual As Short
    Public sqlSelect As String
    Public AcrossEidx As Short
    Public AcrossSidx() As Integer
    ''' <summary>
    ''' Replaced wholesale, not changed in place, by RemoveProtocolsByDeletedNam, so other
    ''' references to the old array keep the fields that were removed.
    ''' </summary>
    Public Field() As DReadField
    Public ETLformulas As New List(Of DReadETLcellType)
    Public HTTPmode As Boolean = False
    Public CSVmode As Boolean = False
    Public CSVchar As Char = ";"c
    Public Theobald As Boolean = False
    Public TheobaldConnectionName As String     ' rif. DReadConnection.conName
    Public TheobaldQuery As String              ' Query per estrazione campi
    Public BoardConnectorQueryName As String
    Public BoardConnector As Boolean = False
    Public HasHeaders As Boolean = False
    Public Encoding As String = "utf-8"

End Class

<Serializable()> _
Public NotInheritable Class DReadField
    Public camp As Short
    Public tipo As String
    ''' <summary>
    ''' Compared exactly, including case, against the deleted name in RemoveProtocolsByDeletedNam.
    ''' </summary>
    Public name As String
    Public nidx As Integer
    Public start As Short
    Public width As Short
    Public mode As String
    Public ope As String
    Public sqlLib As String
    Public sqlTable As String
    Public sqlField As String
    Public sqlexpB As String
    Public RdbTblLeft As Integer
    Public RdbTblTop As Integer
    Public MoreOpt As Byte
    Public FlagSum As Byte
    Public FlagNoWhere As Byte

End Class

<Serializable()> _
Public NotInheritable Class FLW_DataRead_Dat_Class
    Public Request As ClientRequestWithFilters
    ''' <summary>
    ''' This pair has the same types as the two arguments of GetProtocolIdxServerSide, which turns
    ''' them into the server-side prot value.
    ''' </summary>
    Public ProtocolIdxClientSide As Integer
    Public ProtocolTypeClientSide As BoardUtilities.DataReadProtocolType
    Public FileSpecs As String
End Class

<Serializable()> _
Public NotInheritable Class NET_DataEntry_Dat_Class
    Public Request As ClientRequestWithFilters
    Public ServerCacheID As String
    Public cliLay As BoardSharedStructures.CoreLayout
    Public cliLayGuid As Guid
    Public CellChanged() As SpreadCellChangedClass
    Public AlignCubes As Boolean
    Public AvoidExecLayout As Boolean
    Public AvoidSaving As Boolean
End Class
