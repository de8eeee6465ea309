' Builds entities, relationships, cubes and read protocols in the database held by oStm from a
' list of SQL queries, then loads their data. FastTrackExec runs the stages in a fixed order: it
' normalizes query titles, checks connections and derives each field's SQL expression, table and
' library. It then creates missing entities and reads entity data, optionally detects hierarchies
' by scanning for sparsity, creates or reuses cubes, and finally saves MOLAP and ROLAP protocols
' and runs the loading threads. The helpers below number and save protocols, file items into
' groups, and work out which entities are still open to appending. Shared state is oStm (its data
' dictionary oDtb and its session connection) and the ReadXML protocol list, which is saved after
' each protocol change and from which EidxAppendList is rebuilt.
Imports System.Xml.Serialization
Imports BoardSharedStructures.FastTrack
Imports BoardSharedStructures
Imports BeamClustering.BmcCLSTR
Imports BoardUtilities
Imports BoardAdapters
Imports BoardSharedStructures.Z_Users.FOREIGN_QUERY
Imports System.IO

Public Module SKE_FastTrack

#Region " Fast Track Fields Base Object "

  ''' <summary>
  ''' Mutates the configuration while it runs: query titles, SQL text, field Idx, SQLExpB, SQLTable,
  ''' SQLLib, protocol numbers and cube mode are all written back onto FTKparams.Queries, so later
  ''' stages read values set by earlier ones. FtkFileName prefixes query titles and names the
  ''' entity, cube and protocol groups.
  ''' </summary>
  Public Function FastTrackExec(oStm As COMMON_TYPES_NET.oStmType,
                                FTKparams As FastTrackConfiguration,
                                FtkFileName As String) As ActionResponse

    Dim R_Resp As New ActionResponse
    ' Maps entity idx to dmx for entities with a positive dmx, walking the 1-based DDe array; a
    ' duplicate idx would make Add throw.
    Dim MaxItemNr As New Dictionary(Of Integer, Integer)
    For ee As Short = 1 To oStm.oDtb.DDeNr
      If oStm.oDtb.DDe(ee).dmx <= 0 Then Continue For
      MaxItemNr.Add(oStm.oDtb.DDe(ee).idx, oStm.oDtb.DDe(ee).dmx)
    Next

    ' GET PROTOCOLS --------------------------------------------------------------------------
    For Each Qry As SqlQuery In FTKparams.Queries
      ' Prefixes each title only once, so running the same configuration again leaves it
      ' unchanged; for example file "Sales" and query "Orders" give "Sales.Orders". The title then
      ' keys the name dictionary, the groups and the protocol titles.
      If Not Qry.QueryTitle.StartsWith(FtkFileName & ".") Then
        ' If the query title does not start with FtkFileName then add it
        Qry.QueryTitle = FtkFileName & "." & Qry.QueryTitle
      End If
    Next

    ' ReadXML is later passed ByRef to FastTrackSaveProtocol, which edits its Records and saves it
    ' each time.
    Dim ReadXML As DReadProtocols = DReadProtocols.LoadProtocols(oStm)
    ' True marks an entity that no saved protocol appends to (see GetEidxAppendList); new read
    ' protocols then use Append mode for it.
    Dim EidxAppendList As Dictionary(Of Integer, Boolean) = GetEidxAppendList(oStm.oDtb, ReadXML)

    ' ======================================================================================
    ' STEP - 1: Entities
    ' ======================================================================================

    Dim FieldsAsNameToSqlExpBCollection As New Dictionary(Of TypedPairFast(Of String, String), String)

    ' Configuration Check.
    ' Collect the connections used by the queries and check that each one is available.
    Z_Common.ProgressGeneric(oStm, 4, "Checking Connections Availability")
    ' Distinct connection names. An empty query list leaves the list empty and aborts with the
    ' same error as an unavailable database.
    Dim Connections As New List(Of String)
    For Each Qry As SqlQuery In FTKparams.Queries
      If Not (Connections.Contains(Qry.Connection.ConName)) Then
        Connections.Add(Qry.Connection.ConName)
      End If
    Next

    If Connections.Count = 0 Then

      Throw New BoardServerException(BoardErrorCodes.FastTrackDatabaseNotAvailable)

    End If

    oStm.FtkMoreConnections = Connections.Count > 1

    ' check all the connections are available
    For Each cn In Connections
      ' Each connection is opened through RdbCONNECT_NCON; a False result or an exception aborts
      ' the whole run before anything is created.
      If Not CheckForConnectionsAvailability(oStm, cn) Then
        Throw New BoardServerException(BoardErrorCodes.FastTrackDatabaseNotAvailable)
      End If
    Next

    ' 1. Check the list of fields - there should not be any *
    ' 2. For each field assign the necessary information for DReadProtocol
    For Each Qry As SqlQuery In FTKparams.Queries
      Dim ExpB_Replaced As Boolean = False

      ' Spaces are removed and the text lowered, so both "* FROM" and "*from" match. Only the
      ' literal " * " is swapped for the field list, e.g. "SELECT * FROM T" with fields a and b
      ' becomes "SELECT a, b FROM T"; SQLExpB here is whatever the configuration carries, because
      ' SetSqlExpB runs later.
      If Qry.SQLCommand.ToLower.Replace(" ", String.Empty).Contains("*from") Then
        Dim ChangedQuery As String = FtkGetAsteriskFields(Qry)
        Qry.SQLCommand = Qry.SQLCommand.Replace(" * ", " " & ChangedQuery & " ")
        ExpB_Replaced = True
      End If

      ' HereQuery is a whitespace-normalized copy used for parsing; it replaces the stored SQL
      ' only when the asterisk was expanded.
      Dim HereQuery As String = Qry.SQLCommand
      CleanQueryFromCarriageReturn(HereQuery)
      If ExpB_Replaced Then
        Qry.SQLCommand = HereQuery
      End If

      Dim TableAndLib As String = String.Empty
      ' Takes the text after the first " from " (InStr is 1-based, +6 skips the keyword) up to the
      ' next space; "select a from lib.tab where x" gives "lib.tab". Without " from " InStr
      ' returns 0 and Mid starts at the sixth character.
      Dim OnlyTable As String = Trim(Mid(HereQuery, InStr(HereQuery.ToLower, " from ") + 6))
      If OnlyTable.Contains(" ") Then OnlyTable = Trim(Left(OnlyTable, InStr(OnlyTable, " ") - 1))
      ' Only the first two dot-separated parts are used: "lib.tab" gives library "lib" and table
      ' "tab"; with no dot the library stays empty.
      If OnlyTable.Contains(".") Then
        TableAndLib = OnlyTable.Split(CType(".", Char))(0)
        OnlyTable = OnlyTable.Split(CType(".", Char))(1)
      End If

      ' The As_Name should always be not empty
      For Each QField As SQLField In Qry.Fields
        ' Key is (query title, field name); the value is the external name, AsName when set,
        ' otherwise the trimmed field name. Every later lookup of an entity or cube by external
        ' name goes through this dictionary, and a repeated field name in one query overwrites the
        ' earlier entry.
        Dim HereSqlExpB As TypedPairFast(Of String, String) = New TypedPairFast(Of String, String)(Qry.QueryTitle, QField.FieldName)
        If String.IsNullOrEmpty(QField.AsName) Then
          FieldsAsNameToSqlExpBCollection(HereSqlExpB) = Trim(QField.FieldName)
          'otherwise QField.AsName should contains a value
        Else
          FieldsAsNameToSqlExpBCollection(HereSqlExpB) = Trim(QField.AsName)
        End If

        ' Assigning SQLTable And SQLLib value.
        ' SQLLib is assigned to every field, because the very same table can come with a different SQLLib for different fields.
        ' If a field name contains a dot, the part before the dot is reported as SQLTable
        ' (for example when querying an Excel file there is a dot between sheet name and field name).

        If QField.FieldName.Contains(".") Then
          ' SQLTable.SQLField
          QField.SQLTable = QField.FieldName.Split(CType(".", Char))(0)
          QField.SQLLib = TableAndLib
        Else
          QField.SQLTable = OnlyTable
          QField.SQLLib = TableAndLib
        End If
      Next
    Next

    ' Must run after SQLTable and SQLLib are set above, since its fallback SetSqlExpB2 builds
    ' expressions from them.
    SetSqlExpB(oStm, FTKparams.Queries)

    ' Create Metadata
    ' ==================================================================================================

    For Each Qry As SqlQuery In FTKparams.Queries

      ' MeasureCheck
      Qry.IsMeasure = False
      ' Search for first Measure field
      For Each QField As SQLField In Qry.Fields
        ' A query counts as a cube query when any of its fields is a Measure; other queries only
        ' feed entities.
        Select Case QField.FieldType
          Case FieldType.Measure
            Qry.IsMeasure = True
            Exit For
        End Select
      Next

    Next

    Z_Common.ProgressGeneric(oStm, 6, "Creating Metadata <" & FtkFileName & "> On <" & FtkFileName & "> On <" & oStm.oDtb.DbNam & ">")

    For Each Qry As SqlQuery In FTKparams.Queries
      For Each QField As SQLField In Qry.Fields

        ' Date and Entity fields are matched to an existing entity by case-insensitive trimmed est
        ' against the external name; the first match supplies Idx.
        Select Case QField.FieldType
          Case FieldType.Date, FieldType.Entity
            ' similar method to DD Inizializer at SKE_Main
            Dim DdeAlreadyExists As Boolean = False
            For Each item In oStm.oDtb.DDe
              ' load if either AsName or the FieldName
              If Trim(item.est).ToUpper = FieldsAsNameToSqlExpBCollection(New TypedPairFast(Of String, String)(Qry.QueryTitle, QField.FieldName)).ToUpper Then
                QField.Idx = item.idx
                DdeAlreadyExists = True
                Exit For
              End If
            Next
            ' No existing entity matched: a new one is created with idx -1 and DTBaddEntity
            ' returns the real idx.
            If Not DdeAlreadyExists Then
              ' Load information from DB
              Dim NewDde As New TYPES_DB.DDeType
              NewDde.idx = -1
              NewDde.est = FieldsAsNameToSqlExpBCollection(New TypedPairFast(Of String, String)(Qry.QueryTitle, QField.FieldName))
              NewDde.wco = 0
              NewDde.wde = 0
              NewDde.dmx = 0
              NewDde.BUniqueName = String.Empty
              NewDde.AllowUserView = 1
              Dim isDescription As Boolean = False
              ' When a Description field of the same query has the same external name as this
              ' entity field, the new entity gets dsp/srt 2/2; otherwise 3/1.
              For Each DInField In Qry.Fields
                If DInField.FieldType = FieldType.Description AndAlso FieldsAsNameToSqlExpBCollection(New TypedPairFast(Of String, String)(Qry.QueryTitle, QField.FieldName)) = FieldsAsNameToSqlExpBCollection(New TypedPairFast(Of String, String)(Qry.QueryTitle, DInField.FieldName)) Then
                  isDescription = True
                  Exit For
                End If
              Next
              If isDescription _
                Then
                NewDde.dsp = 2
                NewDde.srt = 2
              Else
                NewDde.dsp = 3
                NewDde.srt = 1
              End If

              ' A new entity is marked True in EidxAppendList so it gets Append mode below, and is
              ' filed into an entity group named after the query title.
              NewDde.idx = NetDatabase.DTBaddEntity(oStm, NewDde)
              If Not EidxAppendList.ContainsKey(NewDde.idx) Then
                EidxAppendList.Add(NewDde.idx, True)
              End If

              QField.Idx = NewDde.idx
              SetMyDDeGroup(oStm.oDtb, Qry.QueryTitle, QField.Idx)
            End If
        End Select
      Next
    Next

    ' The dictionary is saved and reset here, after all new entities exist and before the EntTbl
    ' and DDe lookups made while building protocols.
    oStm.oDtb.BeXmlDDSave(True)
    BEng_DD.DD_Reset(oStm, False, False, False, False, False, Nothing)

    ' ======================================================================================
    ' STEP - 2: Entities Data Load
    ' ======================================================================================

    Z_Common.ProgressGeneric(oStm, 10, "Loading Entities <" & FtkFileName & "> On <" & oStm.oDtb.DbNam & ">")

    ' Titles of measure queries that must first read their entity items because they carry an
    ' appendable entity (idx above 10 and True in EidxAppendList).
    Dim CubesNeedingItemlist As New List(Of String)

    ' ==========================================================================================
    ' Mark Required Entities
    ' ==========================================================================================
    Dim RequiredEntitiesNrNew As New List(Of Integer)
    For Each Qry As SqlQuery In FTKparams.Queries
      Select Case Qry.IsMeasure
        Case True

          For Each QField As SQLField In Qry.Fields
            Select Case QField.FieldType
              Case FieldType.Entity
                ' Each such entity marks only the first measure query that contains it, because
                ' RequiredEntitiesNrNew is checked before the title is added.
                If QField.Idx > 10 AndAlso EidxAppendList(QField.Idx) AndAlso Not RequiredEntitiesNrNew.Contains(QField.Idx) Then
                  If Not CubesNeedingItemlist.Contains(Qry.QueryTitle) Then
                    CubesNeedingItemlist.Add(Qry.QueryTitle)
                  End If
                  RequiredEntitiesNrNew.Add(QField.Idx)
                End If
            End Select
          Next

      End Select

    Next

    Dim doRelations As Boolean = False
    Dim RequiredEntitiesNr As New List(Of Integer)

    Dim AllRQProts As New List(Of DReadProtocol)                ' This contains the protocols that have been read

    Dim AllTodoThrList As New List(Of System.Threading.Thread)  ' Used to Store Threads
    Dim DataLoad As Boolean = False
    Dim ThrDo As System.Threading.Thread
    Dim CreatedAtLeastOneRelationship As Boolean = False

    ' ---------------------------------------------------------------------------------------------
    ' Protocols for the entity queries and for the cubes needing the item list
    ' ---------------------------------------------------------------------------------------------
    For Each Qry As SqlQuery In FTKparams.Queries

      If Qry.IsMeasure Then
        ' DataLoad is updated only on measure queries; for other queries the Not IsMeasure test on
        ' the next check is enough to build the protocol.
        DataLoad = CubesNeedingItemlist.Contains(Qry.QueryTitle)
      End If

      ' Relationship detection in step 3 runs when any query asks for hierarchies.
      If Qry.Settings.CreateHierarchies Then
        doRelations = True
      End If

      If Not Qry.IsMeasure OrElse DataLoad Then

        If Not IsNothing(Qry.Connection) Then
          DReadConnections.SaveClientConnection(Qry.Connection)
        End If

        ' First-pass read protocol. Fields are packed with xi: Description fields are never placed
        ' on their own but only right after the entity field they describe, and camp is the
        ' 1-based column position in the select list.
        Dim MolapProt = New DReadProtocol
        With MolapProt
          .conName = Qry.Connection.ConName
          .sqlSelect = Qry.SQLCommand
          .sqlManual = 1
          .sqlDateFormat = "YYYYMMDD"
          .TITLE = Qry.QueryTitle
          .sqlBuffer = 200
          .sqlCastMode = 0
          .sqlJoin = New List(Of SqlJoin)
          .AcrossEidx = 0
          .AcrossSidx = Nothing

          .ETLformulas = New List(Of DReadETLcellType)
          ReDim .Field(Qry.Fields.Count - 1)

          Dim xi As Short = -1
          For Z As Short = 0 To CShort(Qry.Fields.Count - 1)
            If Qry.Fields(Z).FieldType <> FieldType.Description Then
              xi += 1S
              .Field(xi) = New DReadField
              .Field(xi).nidx = Qry.Fields(Z).Idx
              .Field(xi).camp = CType(Z + 1, Short)
              .Field(xi).start = .Field(xi).camp
              .Field(xi).width = 1
              .Field(xi).sqlTable = Qry.Fields(Z).SQLTable
              .Field(xi).sqlField = Qry.Fields(Z).SQLfield
              .Field(xi).sqlLib = Qry.Fields(Z).SQLLib
              .Field(xi).sqlexpB = Qry.Fields(Z).SQLExpB
              Select Case Qry.Fields(Z).FieldType

                Case FieldType.Date
                  .Field(xi).tipo = "Date"
                  .Field(xi).mode = String.Empty
                  ' EntTbl turns an entity idx into its position in DDe, from which the name is
                  ' taken.
                  .Field(xi).name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Qry.Fields(Z).Idx)).nam
                  If Not RequiredEntitiesNr.Contains(Qry.Fields(Z).Idx) Then
                    RequiredEntitiesNr.Add(Qry.Fields(Z).Idx)
                  End If

                Case FieldType.Entity
                  .Field(xi).name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Qry.Fields(Z).Idx)).nam
                  If Not RequiredEntitiesNr.Contains(Qry.Fields(Z).Idx) Then
                    RequiredEntitiesNr.Add(Qry.Fields(Z).Idx)
                  End If
                  ' Entity indices up to 10 are written as Date fields, and Continue For skips the
                  ' Append mode and the description pairing.
                  If .Field(xi).nidx <= 10 Then
                    .Field(xi).tipo = "Date"
                    .Field(xi).mode = String.Empty
                    Continue For
                  End If
                  .Field(xi).tipo = "Code"
                  ' Append when the entity is still appendable or the query is not a measure
                  ' query; otherwise mode stays empty.
                  If EidxAppendList(.Field(xi).nidx) OrElse Not Qry.IsMeasure Then
                    .Field(xi).mode = "Append"
                  Else
                    .Field(xi).mode = String.Empty
                  End If
                  ' Looks forward for the first Description field with the same external name
                  ' (case-insensitive) and places it in the next slot, sharing the entity's nidx
                  ' and name with Replace mode.
                  For r As Short = CShort(Z + 1) To CShort(Qry.Fields.Count - 1)
                    If Qry.Fields(r).FieldType = FieldType.Description AndAlso FieldsAsNameToSqlExpBCollection(New TypedPairFast(Of String, String)(Qry.QueryTitle, Qry.Fields(r).FieldName)).ToLower = FieldsAsNameToSqlExpBCollection(New TypedPairFast(Of String, String)(Qry.QueryTitle, Qry.Fields(Z).FieldName)).ToLower Then
                      xi += 1S
                      .Field(xi) = New DReadField
                      .Field(xi).nidx = .Field(xi - 1).nidx
                      .Field(xi).camp = CType(r + 1, Short)
                      .Field(xi).start = .Field(xi).camp
                      .Field(xi).width = 1
                      .Field(xi).sqlTable = Qry.Fields(r).SQLTable
                      .Field(xi).sqlField = Qry.Fields(r).SQLfield
                      .Field(xi).sqlLib = Qry.Fields(r).SQLLib
                      .Field(xi).sqlexpB = Qry.Fields(r).SQLExpB
                      .Field(xi).tipo = "Desc"
                      .Field(xi).mode = "Replace"
                      .Field(xi).name = .Field(xi - 1).name
                      Exit For
                    End If
                  Next

                Case FieldType.Measure
                  If DataLoad Then
                    ' Keeps the fields placed before this measure; xi was already raised for it,
                    ' so xi - 1 is the last entity slot kept.
                    ReDim Preserve .Field(xi - 1)

                    ' ======================================================================================
                    ' STEP - Molap Values
                    ' ======================================================================================
                    Try
                      ' Normalizes whitespace and forces ", " after every comma, so that ", <expr>
                      ' from " or ", <expr>," can be found as plain text.
                      Dim MostBestSubQuery As String = MolapProt.sqlSelect.Replace(vbCrLf, " ")
                      MostBestSubQuery = MostBestSubQuery.Replace(vbCr, " ")
                      MostBestSubQuery = MostBestSubQuery.Replace(vbLf, " ")
                      MostBestSubQuery = MostBestSubQuery.Replace(vbTab, " ")
                      MostBestSubQuery = MostBestSubQuery.Replace(",", ", ")
                      While MostBestSubQuery.IndexOf(",  ") > -1
                        MostBestSubQuery = MostBestSubQuery.Replace(",  ", ", ")
                      End While
                      Dim MostBestFieldName As String = ", " & Qry.Fields(Z).SQLExpB.ToLower
                      Dim MostBestFieldNameStartsAt As Short = CShort(MostBestSubQuery.ToLower.IndexOf(MostBestFieldName & " from "))
                      If MostBestFieldNameStartsAt = -1 Then MostBestFieldNameStartsAt = CShort(MostBestSubQuery.ToLower.IndexOf(MostBestFieldName & ","))
                      Dim MostBestFromStartsAt As Short = CShort(MostBestSubQuery.ToLower.IndexOf(" from "))
                      ' Removes from the measure column up to " from ", so every column from the
                      ' first measure onward is dropped: "select a, b, m, n from t" becomes
                      ' "select a, b from t". A measure that is the first column (position 0) is
                      ' not removed.
                      If MostBestFieldNameStartsAt > 0 AndAlso MostBestFromStartsAt > 0 Then
                        MostBestSubQuery = MostBestSubQuery.Remove(MostBestFieldNameStartsAt, CShort(MostBestFromStartsAt - MostBestFieldNameStartsAt))
                      End If

                      MolapProt.sqlSelect = MostBestSubQuery

                      ' Entity fields with nidx up to 10 are set to None, so this entity-only read
                      ' does not load them.
                      For jx As Short = 0 To CShort(MolapProt.Field.Count - 1)
                        If MolapProt.Field(jx).nidx <= 10 Then
                          MolapProt.Field(jx).tipo = "None"
                        End If
                      Next

                      ' Reuses a saved protocol when its number is at least 10000 in absolute
                      ' value, its SQL text matches case-insensitively, it has the same field
                      ' count and every field passes FtkObjAreEqual; the first match wins.
                      Dim FoundProtocolNr As Integer = 0
                      For Each AlreadyLoadedProt In ReadXML.Records
                        If Math.Abs(AlreadyLoadedProt.prot) < 10000 Then Continue For
                        If String.IsNullOrEmpty(AlreadyLoadedProt.sqlSelect) Then
                          Continue For
                        End If
                        If AlreadyLoadedProt.sqlSelect.ToLower = MolapProt.sqlSelect.ToLower Then
                          If AlreadyLoadedProt.Field.Count = MolapProt.Field.Count Then
                            FoundProtocolNr = AlreadyLoadedProt.prot
                            For h As Short = 0 To CShort(AlreadyLoadedProt.Field.Count - 1)
                              If Not FtkObjAreEqual(AlreadyLoadedProt.Field(h), MolapProt.Field(h)) Then
                                FoundProtocolNr = 0
                                Exit For
                              End If
                            Next
                          End If
                        End If
                        If FoundProtocolNr <> 0 Then Exit For
                      Next
                      ' Any exception in this block is swallowed and prot keeps its value; Exit
                      ' For below then ends the field loop, so the remaining fields are not
                      ' processed.
                      MolapProt.prot = CType(FoundProtocolNr, Short)
                    Catch ex As Exception

                    End Try

                    Exit For
                  Else
                    .Field(xi).tipo = String.Empty
                    .Field(xi).ope = CStr(1)
                    .Field(xi).name = Z_Common.GetCubeNameFromIdx(oStm.oDtb, Qry.Fields(Z).Idx)
                    Continue For
                  End If
                Case FieldType.None
                  .Field(xi).tipo = "None"
                Case Else

              End Select
            End If
          Next

          ' Drops slots left empty by unpaired Description fields: five fields with one unpaired
          ' description end with xi = 3, so the array shrinks to four entries.
          If .Field.Count > (xi + 1) Then ReDim Preserve .Field(xi)

        End With

        ' A reused protocol keeps its number; otherwise prot is 0 and FastTrackSaveProtocol
        ' assigns a new one. Because the saved protocol changes which entities are appended,
        ' EidxAppendList is rebuilt right after.
        If DataLoad AndAlso MolapProt.prot <> 0 Then
          Qry.ProtocolIdxMOLAP = MolapProt.prot
        Else
          Qry.ProtocolIdxMOLAP = FastTrackSaveProtocol(oStm:=oStm, _
                                                       ReadXML:=ReadXML, _
                                                       NewProt:=MolapProt, _
                                                       IsSQL:=True, _
                                                       IsRolap:=False, _
                                                       GroupTitle:=FtkFileName)
          EidxAppendList = GetEidxAppendList(oStm.oDtb, ReadXML)
        End If

        Dim SqlSamplingNr As Integer
        ' With SampleMode on, SampleTopNr rows are read; 0 means no limit.
        If Qry.Settings.SampleMode Then
          SqlSamplingNr = Qry.Settings.SampleTopNr
        Else
          SqlSamplingNr = 0
        End If
        AllRQProts.Add(MolapProt)
        ' The protocol is kept in AllRQProts so it can be read again after new relationships are
        ' created; the thread is only queued here.
        Dim tre As New THREADS.FRT(oStm, String.Empty, CShort(Qry.ProtocolIdxMOLAP), False, False, True, False, MolapProt, False, True, SqlSamplingNr)
        ThrDo = New System.Threading.Thread(AddressOf tre.TReadGo)
        AllTodoThrList.Add(ThrDo) ' Deploy the threads
      End If

    Next

    ' Each thread is started and joined before the next, so entity reads run one at a time in
    ' query order and are finished before relationships are examined.
    For Each ThrDo In AllTodoThrList
      ThrDo.Start()
      ThrDo.Join()
    Next

    Dim ImplicitRelCubes As New List(Of String)
    ' Per query title: positive entries are entity numbers flagged sparse, negative entries encode
    ' a pair of entity numbers as -(a * 10000 + b), as built in ScanForSparsityDo.
    Dim CubesSparsity As New Dictionary(Of String, List(Of Integer)) ' String is the query title, List(of integers) are the sparsity results

    ' ======================================================================================
    ' STEP - 3: Relationships
    ' ======================================================================================

    If doRelations Then

      Z_Common.ProgressGeneric(oStm, 20, "Loading Relationships <" & FtkFileName & "> On <" & oStm.oDtb.DbNam & ">")

      Dim Lrels As New List(Of Integer)
      Dim LMrels As New Dictionary(Of Integer, List(Of Integer))

      ' Relations whose less side has idx above 10 and touch a required entity on either side are
      ' grouped by less-side idx, with the list of their more-side indices.
      For Each Rel As TYPES_DB.DDrType In oStm.oDtb.DDr
        If Rel.idxl <= 10 Then Continue For
        If Not (RequiredEntitiesNr.Contains(Rel.idxl) Or RequiredEntitiesNr.Contains(Rel.idxm)) Then Continue For   'these entities will be loaded as attributes
        If Not Lrels.Contains(Rel.idxl) Then Lrels.Add(Rel.idxl)
        If Not LMrels.ContainsKey(Rel.idxl) Then
          LMrels.Add(Rel.idxl, New List(Of Integer))
        End If
        LMrels(Rel.idxl).Add(Rel.idxm)
      Next

      ' Correct MoreEidx judging by relationship Upper Limit and Offset
      ' -----------------------------------------------------------------
      Dim Xrels As New List(Of TypedPairFast(Of Integer, Integer))
      Dim DupCount As New Dictionary(Of TypedPairFast(Of Integer, Integer), Dictionary(Of Integer, Integer))

      ' Within one less entity, each pair of its more entities is ordered so the one with more
      ' items (xMax) comes first; pairs with equal xMax are skipped. Each ordered pair is a
      ' candidate relation from the larger to the smaller entity.
      For Each LessEidx As Integer In Lrels
        Dim toAdd As New List(Of TypedPairFast(Of Short, Short))
        Dim XrelsSingle As New List(Of TypedPairFast(Of Integer, Integer))
        Dim LessEntNr As Short = oStm.oDtb.EntTbl(LessEidx)
        Dim MoreOffs1 As Short
        Dim MoreOffs2 As Short
        For mm As Integer = 0 To LMrels(LessEidx).Count - 1
          Dim MoreEidx1 As Integer = LMrels(LessEidx).Item(mm)
          For mmm As Integer = mm + 1 To LMrels(LessEidx).Count - 1
            Dim MoreEidx2 As Integer = LMrels(LessEidx).Item(mmm)
            Dim MoreEntNr1 As Short = oStm.oDtb.EntTbl(MoreEidx1)
            Dim MoreEntNr2 As Short = oStm.oDtb.EntTbl(MoreEidx2)
            If oStm.oDtb.DDe(MoreEntNr1).xMax > oStm.oDtb.DDe(MoreEntNr2).xMax Then
              toAdd.Add(New TypedPairFast(Of Short, Short)(MoreEntNr1, MoreEntNr2))
              XrelsSingle.Add(New TypedPairFast(Of Integer, Integer)(MoreEidx1, MoreEidx2))
            ElseIf oStm.oDtb.DDe(MoreEntNr1).xMax < oStm.oDtb.DDe(MoreEntNr2).xMax Then
              toAdd.Add(New TypedPairFast(Of Short, Short)(MoreEntNr2, MoreEntNr1))
              XrelsSingle.Add(New TypedPairFast(Of Integer, Integer)(MoreEidx2, MoreEidx1))
            End If
          Next
        Next
        For Each Rel As TypedPairFast(Of Integer, Integer) In XrelsSingle

          ' offs minus 4 is the position inside each XRELS row that holds the value for that more
          ' entity.
          For Each DDR In oStm.oDtb.DDr
            If DDR.idxl = LessEidx And DDR.idxm = Rel.First Then MoreOffs1 = DDR.offs - 4S
            If DDR.idxl = LessEidx And DDR.idxm = Rel.Second Then MoreOffs2 = DDR.offs - 4S
          Next

          Dim ItWorks As Boolean = True

          Dim ldx As XCDRtype = oStm.oDtb.ENT(LessEntNr).XCDR
          ' Load the duplicate values of Mrels(MoreOffs1).Item(xx) not listed in Mrels(MoreOffs2)
          Dim MoreMrels As New Dictionary(Of Integer, Integer)
          ' The candidate holds only if each value in the first column always comes with the same
          ' value in the second; rows (city 3, region 1) and (city 3, region 2) reject it, as does
          ' any exception.
          Try
            For Each Elements() As Integer In ldx.XRELS_Values()
              If Not MoreMrels.ContainsKey(Elements(MoreOffs1)) Then
                MoreMrels.Add(Elements(MoreOffs1), Elements(MoreOffs2))
              Else
                If MoreMrels(Elements(MoreOffs1)) <> Elements(MoreOffs2) Then
                  ItWorks = False
                  Exit For
                End If
              End If
            Next
          Catch ex As Exception
            ItWorks = False
          End Try

          ' Only the first occurrence of a pair is kept, together with its value map for filling
          ' the new relation.
          If ItWorks AndAlso Not DupCount.ContainsKey(Rel) Then
            Xrels.Add(Rel)
            DupCount.Add(Rel, MoreMrels)
          End If
        Next
      Next
      ' Add Xrels And DupCount To Ldx

      If Xrels.Count > 0 Then

        Dim TouchedEntities As New List(Of Short)

        For Each Rel As TypedPairFast(Of Integer, Integer) In Xrels
          ' After the merge, the last column of the first entity's XRELS rows is filled from the
          ' value map for every key found in it; keys missing from the map are left as they are.
          BEng_DB.BeMaintain_DDr(oStm, "merge", Rel.First, Rel.Second, 0, 0, False)

          Dim LessEntNr As Short = oStm.oDtb.EntTbl(Rel.First)
          Dim XCDR As XCDRtype = oStm.oDtb.ENT(LessEntNr).XCDR

          Dim MoreNr As Short = CType(XCDR.XRELS_Values_0_Length() - 1, Short)
          Dim BindingField As Integer() = XCDR.XRELS_Keys()
          For Each BindingVR As Integer In BindingField
            If DupCount(Rel).ContainsKey(BindingVR) Then
              XCDR.XRELS_Set(BindingVR, MoreNr, DupCount(Rel).Item(BindingVR))
            End If
          Next

          If Not TouchedEntities.Contains(LessEntNr) Then TouchedEntities.Add(LessEntNr)
        Next

        ' When the merge changed the number of relations, the DDr array is rebuilt from the XML
        ' records; it is 1-based, so slot 0 stays empty.
        If oStm.oDtb.DDrNr <> oStm.oDtb.BeXmlDDr.Records.Count Then
          ' re-serialization of the DDr from the results of the clustering

          oStm.oDtb.DDrNr = CType(oStm.oDtb.BeXmlDDr.Records.Count, Short)

          ReDim oStm.oDtb.DDr(oStm.oDtb.DDrNr)
          For hhh As Short = 1 To oStm.oDtb.DDrNr
            Dim myrec As RecordDDr = oStm.oDtb.BeXmlDDr.Records(hhh - 1)
            oStm.oDtb.DDr(hhh).idxl = CType(myrec.lessidx, Short)
            oStm.oDtb.DDr(hhh).idxm = CType(myrec.moreidx, Short)
            oStm.oDtb.DDr(hhh).offs = CType(myrec.offs, Short)
            myrec = Nothing
          Next
        End If

        ' Diagram and dictionary data are recomputed after the relation changes; then only the
        ' entities actually changed are written to file.
        SelectModule.DiagramCalc(oStm)
        BEng_DD.DDramR1(oStm.oDtb)
        BEng_DD.DDTimeFunctionSpecial(oStm)

        For Each Ind As Short In TouchedEntities
          ' Only the entities touched by the clustering are saved
          oStm.oDtb.ENT(Ind).FileEntSave(False, False, False)
        Next

      End If

      ' ======================================================================================
      ' STEP - Implicit Relationships
      ' ======================================================================================

      Z_Common.ProgressGeneric(oStm, 25, "Loading Implicit Relationships <" & FtkFileName & "> On <" & oStm.oDtb.DbNam & ">")

      Dim TouchedEntities0 As New List(Of Short)

      For Each Qry As SqlQuery In FTKparams.Queries

        ' The scan result is stored per title and reused in step 4, so each query is scanned at
        ' most once when relationships are processed.
        CubesSparsity(Qry.QueryTitle) = ScanForSparsity(oStm, Qry)
        If IsNothing(CubesSparsity(Qry.QueryTitle)) Then Continue For

        For Each Items0xReFormat As Integer In CubesSparsity(Qry.QueryTitle)

          ' Non-negative entries are sparse-dimension candidates, not pairs.
          If Items0xReFormat >= 0 Then
            Continue For
          End If

          If Not ImplicitRelCubes.Contains(Qry.QueryTitle) Then
            ImplicitRelCubes.Add(Qry.QueryTitle)
          End If

          ' Decodes the pair: -120005 gives 12 (integer division by 10000) and 5 (remainder). The
          ' first number is the entity whose item count equals the distinct-pair count, and each
          ' of its items maps to one item of the second.
          Dim LowerEntNr As Short = CType(-Items0xReFormat \ 10000, Short)
          Dim UpperEntNr As Short = CType(-Items0xReFormat Mod 10000, Short)
          Dim LowerEidx As Integer = oStm.oDtb.DDe(LowerEntNr).idx
          Dim UpperEidx As Integer = oStm.oDtb.DDe(UpperEntNr).idx
          ' Enter Relationships Between Entities

          Dim RelationshipAlreadyExists As Boolean = False
          ' A relation is created only if none exists with the same less and more indices.
          For xRel As Short = 1 To oStm.oDtb.DDrNr
            If oStm.oDtb.DDr(xRel).idxl = LowerEidx AndAlso oStm.oDtb.DDr(xRel).idxm = UpperEidx Then
              RelationshipAlreadyExists = True
              Exit For
            End If
          Next

          If Not RelationshipAlreadyExists Then

            CreatedAtLeastOneRelationship = True

            BEng_DB.BeMaintain_DDr(oStm, "merge", LowerEidx, UpperEidx, 0, 0, False)
            Dim XCDR10 As XCDRtype = oStm.oDtb.ENT(LowerEntNr).XCDR
            Dim MergedOff0 As Short = CType(XCDR10.XRELS_Values_0_Length() - 1, Short)
            If Not TouchedEntities0.Contains(LowerEntNr) Then
              TouchedEntities0.Add(LowerEntNr)
            End If

            ' Same DDr rebuild as above, needed after each merge because the next existence check
            ' reads DDr directly.
            If oStm.oDtb.DDrNr <> oStm.oDtb.BeXmlDDr.Records.Count Then
              ' re-serialization of the DDr from the results of the clustering

              oStm.oDtb.DDrNr = CType(oStm.oDtb.BeXmlDDr.Records.Count, Short)

              ReDim oStm.oDtb.DDr(oStm.oDtb.DDrNr)
              For hhh As Short = 1 To oStm.oDtb.DDrNr
                Dim myrec As RecordDDr = oStm.oDtb.BeXmlDDr.Records(hhh - 1)
                oStm.oDtb.DDr(hhh).idxl = CType(myrec.lessidx, Short)
                oStm.oDtb.DDr(hhh).idxm = CType(myrec.moreidx, Short)
                oStm.oDtb.DDr(hhh).offs = CType(myrec.offs, Short)
                myrec = Nothing
              Next
            End If
          End If

        Next ' Qry.QueryTitle ----------------------------------------------------------------------------

        ' RELOAD - CPR - CPR - CPR - CPR - CPR - CPR - CPR - CPR - CPR - CPR - CPR - CPR - CPR - CPR - CPR
        ' Do the Reload now
        If TouchedEntities0.Count > 0 Then
          SelectModule.DiagramCalc(oStm)
          BEng_DD.DDramR1(oStm.oDtb)
          BEng_DD.DDTimeFunctionSpecial(oStm)
        End If
        ' RELOAD - CPR - CPR - CPR - CPR - CPR - CPR - CPR - CPR - CPR - CPR - CPR - CPR - CPR - CPR - CPR

      Next ' For Each Qry As SqlQuery In FTKparams.Queries ---------------------------------------------

      ' ======================================================================================
      ' STEP - Data Reload
      ' ======================================================================================

      If CreatedAtLeastOneRelationship AndAlso AllRQProts.Count > 0 Then

        ' Restart threads and merge them back again after reading
        AllTodoThrList = New List(Of System.Threading.Thread)
        For Each p As DReadProtocol In AllRQProts
          Dim TH As New THREADS.FRT(oStm, String.Empty, p.prot, False, False, True, False, p, False, True, 0)
          ThrDo = New System.Threading.Thread(AddressOf TH.TReadGo)
          AllTodoThrList.Add(ThrDo)
        Next

        For Each ThrDo In AllTodoThrList
          ThrDo.Start()
          ThrDo.Join()
        Next

        If TouchedEntities0.Count > 0 Then
          For Each Entljdx As Short In TouchedEntities0
            oStm.oDtb.ENT(Entljdx).FileEntSave(False, False, False)
          Next
        End If

      End If

    End If

    ' ======================================================================================
    ' STEP - 4: Creating Cubes Metadata
    ' ======================================================================================

    Dim RolapProtocolsIdx As New Dictionary(Of String, Integer)
    ' Per measure query, the entity indices used as cube dimensions; step 5 uses them to choose
    ' the ROLAP group-by columns.
    Dim MolapProtocolsIdx As New Dictionary(Of String, List(Of Integer))

    ' Creating Cubes metadata
    For Each Qry As SqlQuery In FTKparams.Queries
      If Not Qry.IsMeasure Then Continue For

      MolapProtocolsIdx.Add(Qry.QueryTitle, New List(Of Integer))

      ' Next free ROLAP number: one below the lowest saved number under -10000, or -10001 if none;
      ' with -10001 and -10003 saved it is -10004, in any record order.
      Dim HereRolapIdx As Integer = -10001
      For Each HereProt In ReadXML.Records
        If HereRolapIdx >= HereProt.prot And HereProt.prot < -10000 Then
          HereRolapIdx = HereProt.prot - 1
        End If
      Next

      For Each QField As SQLField In Qry.Fields
        Select Case QField.FieldType

          Case FieldType.Measure

            ' Create a new cube
            Dim NewCube As New BoardSharedStructures.Cube
            With NewCube
              ' Extended is the external name, which is also used below to find an existing cube
              ' with the same est.
              .Extended = FieldsAsNameToSqlExpBCollection(New TypedPairFast(Of String, String)(Qry.QueryTitle, QField.FieldName))
              .Idx = -1
              .Name = String.Empty

              ' Create the list of dimensions of the cube, and the lists of the dimensions found by the sparsity scan
              Dim NewDimensions As New List(Of BoardSharedStructures.Dimension)

              Dim NewDimensionsAsIntegersSorted As New List(Of Integer)
              Dim NewDimensionsAsIntegersSparse As New List(Of Integer)
              Dim SuggestedCubeDimensions As New List(Of Short)

              ' Scans now when step 3 did not run for this query.
              If Not CubesSparsity.ContainsKey(Qry.QueryTitle) Then CubesSparsity(Qry.QueryTitle) = ScanForSparsity(oStm, Qry)
              ' Positive entries list entity indices that are sparse candidates; for a pair entry
              ' only the second number's entity is collected, and those entities are left out of
              ' the dimensions below.
              For Each EntNr As Integer In CubesSparsity(Qry.QueryTitle)
                If EntNr > 0 Then
                  NewDimensionsAsIntegersSorted.Add(oStm.oDtb.DDe(EntNr).idx)
                ElseIf EntNr < 0 Then
                  Dim MoreEntNr As Short = CType(-EntNr Mod 10000, Short)
                  Dim MoreEidx As Integer = oStm.oDtb.DDe(MoreEntNr).idx
                  NewDimensionsAsIntegersSparse.Add(MoreEidx)
                End If
              Next

              For Each D2 As SQLField In Qry.Fields
                ' If it is entity ensure cube contains correct dimensions
                Select Case D2.FieldType
                  Case FieldType.Date, _
                       FieldType.Entity
                    ' Idx is looked up again by external name; 0 (not found) adds no dimension.
                    D2.Idx = GetMyEidx(oStm.oDtb, FieldsAsNameToSqlExpBCollection(New TypedPairFast(Of String, String)(Qry.QueryTitle, D2.FieldName)), FTKparams)
                    If D2.Idx <> 0 AndAlso Not NewDimensionsAsIntegersSparse.Contains(D2.Idx) Then

                      Dim NewDime As New BoardSharedStructures.Dimension
                      NewDime.EntityIdx = D2.Idx

                      ' Sparse flag only for MOLAP cubes, for the dimensions found by the sparsity scan
                      NewDime.IsSparse = Not QField.IsRolap AndAlso NewDimensionsAsIntegersSorted.Contains(NewDime.EntityIdx)

                      NewDimensions.Add(NewDime)
                      MolapProtocolsIdx(Qry.QueryTitle).Add(NewDime.EntityIdx)
                    End If
                End Select
              Next

              Dim MySuggestedCubeName As String = String.Empty

              ' Search for an existing Cube
              Dim ThisPrt As TYPES_DB.DDvType = Nothing
              ' The first cube with the same external name is compared on ROLAP flag (negative
              ' prot), dimension count and membership of each new dimension; any mismatch records
              ' its name for removal, a full match reuses its idx and name.
              For Each d2x As TYPES_DB.DDvType In oStm.oDtb.DDv
                If Trim(d2x.est).ToUpper = FieldsAsNameToSqlExpBCollection(New TypedPairFast(Of String, String)(Qry.QueryTitle, QField.FieldName)).ToUpper Then
                  ' BLOCK START ----------------------------------------------------------------------------------------------------------------------------
                  ThisPrt = oStm.oDtb.DDv(oStm.oDtb.DDvBiggestByIdx(d2x.idx).First)
                  Dim ThisVrs As Boolean = oStm.oDtb.DDvBiggestByIdx(d2x.idx).Second
                  ' CHECK RolapCube, Dimensions - In Case Conditions are not satisfied use Suggested CubeName
                  If (ThisPrt.prot < 0) <> QField.IsRolap _
                  OrElse ThisPrt.Dims.nrd <> NewDimensions.Count Then
                    MySuggestedCubeName = d2x.nam
                  Else
                    For Each Bd In NewDimensions
                      If Not ThisPrt.Dims.dmh.Contains(Bd.EntityIdx) Then
                        MySuggestedCubeName = d2x.nam
                        Exit For
                      End If
                    Next
                  End If
                  If MySuggestedCubeName <> String.Empty Then Exit For
                  ' BLOCK END ----------------------------------------------------------------------------------------------------------------------------
                  .Idx = d2x.idx
                  .Name = d2x.nam
                  Exit For
                End If
              Next

              ' The mismatching cube is removed by name and .Idx stays -1, so a new cube is
              ' defined below.
              If MySuggestedCubeName <> String.Empty Then
                ' Remove the existing cube that does not match
                Dim NewCube0 As New RecordDDv
                NewCube0.nam = MySuggestedCubeName
                BEng_DB.BeMaintain_DDv(oStm, "remove_nam", NewCube0, False, False)
              End If

              ' Following Informations are defined in any case
              With NewCube
                .IsRubberCube = False
                .Hidden = False
                .DataType = Qry.CubeDataType

                ' Add Version Part
                .Version = New CubeVersionCollection
                Dim NewCubeVersion As New CubeVersion

                NewCube.Version.Add(NewCubeVersion)
                With NewCubeVersion
                  .Dimensions = NewDimensions
                  .InRAM = True
                  .VersionNumber = 1
                  .ProtocolIdx = 0

                  ' Yes even here as it MUST AGREE WITH Query.ProtocolIDxROLAP
                  If QField.IsRolap Then
                    ' Turns the ROLAP number into a positive index: -10004 gives 4, and the
                    ' decrement gives the next ROLAP measure of the same query 5. Step 5 maps it
                    ' back with -4 - 10000 = -10004.
                    .ProtocolIdx = Math.Abs(HereRolapIdx) - 10000
                    HereRolapIdx -= 1
                    QField.RolapProtocolIdx = .ProtocolIdx
                    Qry.ProtocolIdxROLAP = .ProtocolIdx
                    Try
                      ' A repeated SQL expression makes Add throw; the exception is swallowed and
                      ' the first number stays.
                      RolapProtocolsIdx.Add(QField.SQLExpB, .ProtocolIdx)
                    Catch ex As Exception
                      ' there is a problem with the uniqueness of the String name expression.
                    End Try
                    Qry.CubeMode = CubeModeEnum.CubeRolap
                  End If
                End With

                If QField.IsRolap Then
                  .Version(0).ProtocolIdx = Qry.ProtocolIdxROLAP
                End If

                ' New cubes get automatic aggregated versions and are defined through BDB_VrbDfn,
                ' which returns the cube idx; VersionsCount is set only on this path and is read
                ' in step 5.
                If .Idx <= 0 Then
                  NetDatabase.CubeVersionsAuto(oStm.oDtb, NewCube, Qry.Settings.AggregatedVersions, NewDimensionsAsIntegersSorted, True)
                  Qry.VersionsCount = CType(NewCube.Version.Count, Short)
                  QField.Idx = BEng_DB.BDB_VrbDfn(oStm, NewCube, Nothing, False, False, "", "", False, 0, "", 0)
                  SetMyDDvGroup(oStm.oDtb, Qry.QueryTitle, QField.Idx)
                Else
                  QField.Idx = .Idx
                End If
              End With

            End With

        End Select
      Next QField

    Next Qry

    oStm.oDtb.BeXmlDDSave(True)

    ' ======================================================================================
    ' STEP - Optimizing Cubes - DIMETV & DIMPRT
    ' ======================================================================================

    Z_Common.ProgressGeneric(oStm, 35, "Optimizing Cubes MaxItemNr <" & FtkFileName & "> On <" & oStm.oDtb.DbNam & ">")

    ' Each entity takes the largest MaxItemNrMultiplier of the queries using it; 1.5 and 2 give 2.
    Dim DimToOptim As New Dictionary(Of Short, Single)
    For Each Qry As SqlQuery In FTKparams.Queries
      For Each QField As SQLField In Qry.Fields
        Select Case QField.FieldType
          Case FieldType.Entity
            If QField.Idx <> 0 Then
              If Not DimToOptim.ContainsKey(CShort(QField.Idx)) Then
                DimToOptim.Add(CShort(QField.Idx), CSng(Qry.Settings.MaxItemNrMultiplier))
              Else
                DimToOptim(CShort(QField.Idx)) = CSng(Math.Max(DimToOptim(CShort(QField.Idx)), Qry.Settings.MaxItemNrMultiplier))
              End If
            End If
        End Select
      Next
    Next

    Mx_Dyn.MxDynGo(oStm, 0, Nothing, True, False, DimToOptim)

    ' ======================================================================================
    ' STEP - MultiThread Data - Reload
    ' ======================================================================================
    AllTodoThrList = New List(Of System.Threading.Thread)
    ' Set when an entity of a Code field has no items (xMax 0); it is declared outside the loop.
    Dim HasEmptyEntity As Boolean = False

    For Each Qry As SqlQuery In FTKparams.Queries
      If Not Qry.IsMeasure Then Continue For

      ' Molap Connection Reporting
      If Not IsNothing(Qry.Connection) Then
        DReadConnections.SaveClientConnection(Qry.Connection)
      End If

      ' Second-pass protocol: one slot per column, including Description and Measure fields, with
      ' measures in Replace mode.
      Dim MolapProt = New DReadProtocol
      With MolapProt
        .conName = Qry.Connection.ConName                      ' Saved for MOLAP only
        .sqlSelect = Qry.SQLCommand
        .sqlManual = 1
        .sqlDateFormat = "YYYYMMDD"
        .TITLE = Qry.QueryTitle
        .sqlBuffer = 200
        .sqlCastMode = 0
        .sqlJoin = New List(Of SqlJoin)
        .AcrossEidx = 0
        .AcrossSidx = Nothing

        .ETLformulas = New List(Of DReadETLcellType)  ' Saved for ROLAP
        ReDim .Field(Qry.Fields.Count - 1)

        For Z As Short = 0 To CShort(Qry.Fields.Count - 1)
          .Field(Z) = New DReadField
          .Field(Z).nidx = Qry.Fields(Z).Idx
          .Field(Z).camp = CType(Z + 1, Short)
          .Field(Z).start = .Field(Z).camp
          .Field(Z).width = 1
          .Field(Z).sqlTable = Qry.Fields(Z).SQLTable
          .Field(Z).sqlField = Qry.Fields(Z).SQLfield
          .Field(Z).sqlLib = Qry.Fields(Z).SQLLib
          .Field(Z).sqlexpB = Qry.Fields(Z).SQLExpB
          Select Case Qry.Fields(Z).FieldType

            Case FieldType.Date
              .Field(Z).tipo = "Date"
              .Field(Z).mode = String.Empty
              .Field(Z).name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Qry.Fields(Z).Idx)).nam

            Case FieldType.Entity
              If .Field(Z).nidx <= 10 Then
                .Field(Z).tipo = "Date"
                .Field(Z).mode = String.Empty
                .Field(Z).name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Qry.Fields(Z).Idx)).nam
              Else
                .Field(Z).tipo = "Code"
                If EidxAppendList(.Field(Z).nidx) OrElse Not Qry.IsMeasure Then
                  .Field(Z).mode = "Append"
                Else
                  .Field(Z).mode = String.Empty
                End If
                .Field(Z).name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Qry.Fields(Z).Idx)).nam
                If oStm.oDtb.DDe(oStm.oDtb.EntTbl(Qry.Fields(Z).Idx)).xMax = 0 Then
                  HasEmptyEntity = True
                End If
              End If

            Case FieldType.Description
              .Field(Z).tipo = "Desc"
              .Field(Z).mode = "Replace"
              .Field(Z).name = oStm.oDtb.DDe(oStm.oDtb.EntTbl(Qry.Fields(Z).Idx)).nam

            Case FieldType.Measure
              .Field(Z).tipo = String.Empty
              .Field(Z).ope = CStr(1)
              .Field(Z).mode = "Replace"
              .Field(Z).name = Z_Common.GetCubeNameFromIdx(oStm.oDtb, Qry.Fields(Z).Idx)

            Case FieldType.None
              .Field(Z).tipo = "None"
            Case Else

          End Select
        Next

      End With

      ' A MOLAP read is saved and queued when the cube is MOLAP, has more than one version or an
      ' entity is empty. prot is 0 here, so FastTrackSaveProtocol removes any saved protocol with
      ' the same generated title and assigns a new number.
      If Qry.CubeMode = CubeModeEnum.CubeMolap Or Qry.VersionsCount > 1 Or HasEmptyEntity Then
        Qry.ProtocolIdxMOLAP = FastTrackSaveProtocol(oStm:=oStm, _
                                                     ReadXML:=ReadXML, _
                                                     NewProt:=MolapProt, _
                                                     IsSQL:=True, _
                                                     IsRolap:=False, _
                                                     GroupTitle:=FtkFileName)
        EidxAppendList = GetEidxAppendList(oStm.oDtb, ReadXML)

        Dim SqlSamplingNr As Integer
        If Qry.Settings.SampleMode Then
          SqlSamplingNr = Qry.Settings.SampleTopNr
        Else
          SqlSamplingNr = 0
        End If
        Dim tre As New THREADS.FRT(oStm, String.Empty, CShort(Qry.ProtocolIdxMOLAP), False, False, True, False, MolapProt, False, True, SqlSamplingNr)
        ThrDo = New System.Threading.Thread(AddressOf tre.TReadGo)
        AllTodoThrList.Add(ThrDo) ' Deploy the threads
      End If

      ' ======================================================================================
      ' STEP - Rolap Values
      ' ======================================================================================
      If Qry.CubeMode = CubeModeEnum.CubeRolap Then

        Dim CloneMsk As String = MolapProt.sqlSelect.Replace(vbCrLf, " ")
        CloneMsk = CloneMsk.Replace(vbCr, " ")
        CloneMsk = CloneMsk.Replace(vbLf, " ")
        CloneMsk = CloneMsk.Replace(vbTab, " ")
        ' joins not considered yet
        While CloneMsk.IndexOf(",  ") > -1
          CloneMsk = CloneMsk.Replace(",  ", ", ")
        End While
        ' IndexOf is 0-based and Mid 1-based, so +1 makes the from-part start at the space:
        ' "select a, m from t" gives " from t".
        Dim CloneFrom As String = Mid(CloneMsk, CloneMsk.ToLower.IndexOf(" from ") + 1)

        Dim RemFields As New List(Of DReadField)
        ' Starts with the text before the first field's sqlField, e.g. "select ", then appends
        ' each dimension's expression and ", ".
        Dim GroupByFlds As String = Left(MolapProt.sqlSelect, MolapProt.sqlSelect.IndexOf(MolapProt.Field(0).sqlField))
        For Each hf As DReadField In MolapProt.Field
          Select Case hf.tipo
            Case "Date", "Code"
              If hf.nidx > 0 AndAlso MolapProtocolsIdx(Qry.QueryTitle).Contains(hf.nidx) Then
                RemFields.Add(hf)
                GroupByFlds = GroupByFlds & hf.sqlexpB & ", "
              End If
          End Select
        Next

        Dim MyWorkingProt = CType(Z_Users.Clone(MolapProt), DReadProtocol)
        ' ReDim to Count gives one extra slot at the end, which receives the measure field at
        ' 1007.
        ReDim MyWorkingProt.Field(RemFields.Count)
        For h As Short = 1 To CShort(RemFields.Count)
          MyWorkingProt.Field(h - 1) = RemFields(h - 1)
        Next

        ' RolapProtocolsIdx holds ROLAP measures from all queries; only those whose expression
        ' matches a field of this query produce a protocol. The SQL becomes prefix, dimensions,
        ' measure, a line break, then the from-part.
        For Each TheEnt As String In RolapProtocolsIdx.Keys

          For Each ThePrt As DReadField In MolapProt.Field

            If ThePrt.sqlexpB = TheEnt Then
              Dim RolapProt = CType(Z_Users.Clone(MyWorkingProt), DReadProtocol)
              With RolapProt
                .TITLE = TheEnt
                .Field(.Field.Count - 1) = ThePrt
                .prot = CType(-RolapProtocolsIdx(TheEnt) - 10000, Short)
                .sqlCastMode = 1
                .sqlFeedMode = 1
                .sqlBuffer = 200
                .sqlSelect = GroupByFlds & TheEnt & vbCrLf & CloneFrom
              End With
              ' With IsRolap True and default arguments, FastTrackSaveProtocol sets sqlBuffer and
              ' sqlFeedMode from its parameters, which default to 0.
              Qry.ProtocolIdxROLAP = FastTrackSaveProtocol(oStm:=oStm, _
                                                           ReadXML:=ReadXML, _
                                                           NewProt:=RolapProt, _
                                                           IsSQL:=True, _
                                                           IsRolap:=True, _
                                                           GroupTitle:=FtkFileName)
              EidxAppendList = GetEidxAppendList(oStm.oDtb, ReadXML)
              Exit For
            End If
          Next

        Next

      End If
    Next

    Z_Common.ProgressGeneric(oStm, 50, "Loading Cubes <" & FtkFileName & "> On <" & oStm.oDtb.DbNam & ">")

    ' Do not load in multicore if the same cube is loaded by more queries
    Dim ServerMulticore As Boolean = BoardSharedStructures.ServerSettings.Default.MultiCore
    ' Multicore loading is turned off when the same cube idx is a measure in two queries.
    If ServerMulticore Then
      For Each Qry As SqlQuery In FTKparams.Queries
        For Each QField As SQLField In Qry.Fields
          If QField.FieldType = FieldType.Measure Then
            For Each Query2 As SqlQuery In FTKparams.Queries
              If Query2 IsNot Qry Then
                For Each QField2 As SQLField In Query2.Fields
                  If QField2.FieldType = FieldType.Measure AndAlso QField2.Idx = QField.Idx Then
                    ServerMulticore = False
                    Exit For
                  End If
                Next
                If Not ServerMulticore Then Exit For
              End If
            Next
          End If
          If Not ServerMulticore Then Exit For
        Next
        If Not ServerMulticore Then Exit For
      Next
    End If

    ' A second check on Entity fields whose Mode converts to -1 and whose idx appears in another
    ' query.
    If ServerMulticore Then
      ' Entities appended by more queries
      For Each Qry As SqlQuery In FTKparams.Queries
        For Each QField As SQLField In Qry.Fields
          If QField.FieldType = FieldType.Entity AndAlso CType(QField.Mode, Integer) = -1 Then
            For Each Query2 As SqlQuery In FTKparams.Queries
              If Query2 IsNot Qry Then
                For Each QField2 As SQLField In Query2.Fields
                  If QField2.FieldType = FieldType.Entity AndAlso CType(QField.Mode, Integer) = -1 AndAlso QField2.Idx = QField.Idx Then
                    ServerMulticore = False
                    Exit For
                  End If
                Next
                If Not ServerMulticore Then Exit For
              End If
            Next
          End If
          If Not ServerMulticore Then Exit For
        Next
        If Not ServerMulticore Then Exit For
      Next
    End If

    If ServerMulticore Then
      ' First pass registers each CNJ of every version of every measure cube with count 0; the
      ' second counts the positive ones, and a CNJ seen twice turns multicore off.
      Dim FankyNumbersCheck As New Dictionary(Of Short, Short)
      For Each Qry As SqlQuery In FTKparams.Queries
        For Each fld As SQLField In Qry.Fields
          If fld.FieldType = FieldType.Measure Then
            For Each CbVer As TYPES_DB.DDvType In oStm.oDtb.HDDv(fld.Idx)
              If Not FankyNumbersCheck.ContainsKey(CbVer.CNJ) Then FankyNumbersCheck.Add(CbVer.CNJ, 0S)
            Next
          End If
        Next
      Next

      For Each Qry As SqlQuery In FTKparams.Queries
        For Each fld As SQLField In Qry.Fields
          If fld.FieldType = FieldType.Measure Then
            For Each CbVer As TYPES_DB.DDvType In oStm.oDtb.HDDv(fld.Idx)
              If CbVer.CNJ > 0 Then
                FankyNumbersCheck(CbVer.CNJ) += 1S
                If FankyNumbersCheck(CbVer.CNJ) > 1 Then
                  ServerMulticore = False
                  Exit For
                End If
              End If
            Next
          End If
          If Not ServerMulticore Then Exit For
        Next
        If Not ServerMulticore Then Exit For
      Next
    End If


    '############################################################################################
    ' Launch Threads
    '############################################################################################
    For Each thr As System.Threading.Thread In AllTodoThrList
      ' Without multicore each thread is joined right after starting, so reads run in order; with
      ' it all run together and the loop below waits for them. Join on a finished thread returns
      ' at once.
      thr.Start()
      If Not ServerMulticore Then
        thr.Join()
      End If
    Next

    For Each thr As System.Threading.Thread In AllTodoThrList
      thr.Join()
    Next

    ' ======================================================================================
    ' STEP - Finalize
    ' ======================================================================================

    oStm.oDtb.BeXmlDDvSerialize()
    oStm.oDtb.BeXmlDDjSerialize()

    ' Refresh the code dictionaries
    BEng_DD.DD_ResetCodeDescWidth(oStm.oDtb)
    oStm.oDtb.NetDataDictionary(-1)

    ' Reset Virtual Version Number
    oStm.oDtb.DtbVerSet(0, True)

    With R_Resp
      CType(R_Resp, SelectResponse).ServerFilters = Nothing
      ' Reports the dictionary changes to the client before the response is finalized for the
      ' user.
      .DD = oStm.oDtb.DDChangedAsk(oStm, String.Empty)

      Z_Users.ServerResponseFinalize(R_Resp, oStm.oUsr)
    End With

    Return R_Resp
  End Function

  ''' <summary>
  ''' Returns the protocol number under which NewProt was stored. Found is True on both paths below,
  ''' so the result is NewProt.prot.
  ''' </summary>
  Private Function FastTrackSaveProtocol(ByVal oStm As COMMON_TYPES_NET.oStmType,
                           ByRef ReadXML As DReadProtocols,
                           ByVal NewProt As DReadProtocol,
                           ByVal IsSQL As Boolean,
                           ByVal IsRolap As Boolean,
                           ByVal GroupTitle As String,
                           Optional ByVal SqlBuffer As Integer = 0,
                           Optional ByVal SqlFeedMode As Byte = 0,
                           Optional ByVal SrvGroup As DD_Group(Of Integer) = Nothing) As Integer

    Dim ProtIndex As Integer = 0
    Dim ProtIdx As Integer
    Dim Found As Boolean = False
    Dim NewProtIdx As Integer

    ' protocol numbering
    ' ------------------------------------------------------------------------------------
    '        Standard Protocols       1 - 10000
    '        SQL Protocols        10001 - 20000
    '        Excel Protocols      20001 - 30000
    '        ROLAP Protocols     < -10000
    ' ------------------------------------------------------------------------------------

    If NewProt.prot = 0 Then

      ' set the title and remove an existing protocol with the same title
      NewProt.TITLE = FtkGetProtocolTitle(oStm.oDtb, NewProt)
      ' Only for new protocols (prot 0): the generated title replaces TITLE and a saved protocol
      ' with the same title, case-insensitive, is dropped, so rerunning replaces rather than
      ' duplicates.
      Dim RiserProt As DReadProtocol = Nothing

      For Each readX In ReadXML.Records
        If readX.TITLE.ToLower = NewProt.TITLE.ToLower Then
          RiserProt = readX
          Exit For
        End If
      Next
      If Not IsNothing(RiserProt) Then
        ReadXML.Records.Remove(RiserProt)
      End If

      If IsRolap Then
        NewProtIdx = -10001
        For Each readx2 In ReadXML.Records
          ' ROLAP numbers go one below the lowest saved number under -10000, starting at -10001.
          If NewProtIdx >= readx2.prot And readx2.prot < -10000 Then
            NewProtIdx = readx2.prot - 1
          End If
        Next
        NewProt.prot = CType(NewProtIdx, Short)
      Else
        If IsSQL Then
          NewProtIdx = 10001
        Else
          NewProtIdx = 1
        End If
        For Each readx3 In ReadXML.Records
          ' SQL numbers go one above the highest saved number in 10001-20000: with 10001 and 10004
          ' saved the result is 10005, in any record order.
          If NewProtIdx <= readx3.prot And (readx3.prot > 10000 And readx3.prot <= 20000) Then NewProtIdx = readx3.prot + 1
        Next
        NewProt.prot = CType(NewProtIdx, Short)
      End If
    End If

    If IsRolap Then
      NewProt.sqlBuffer = SqlBuffer
      NewProt.sqlFeedMode = SqlFeedMode
    End If

    ' A record with the same number is replaced in place; otherwise the protocol is appended.
    For Each yProt In ReadXML.Records
      If yProt.prot = NewProt.prot Then
        ProtIdx = ReadXML.Records.IndexOf(yProt)
        ReadXML.Records.Item(ProtIdx) = NewProt
        Found = True
        Exit For
      End If
    Next
    If Not Found Then
      ReadXML.Records.Add(NewProt)
      Found = True
    End If

    Dim IsExcel As Integer = -1
    If NewProt.prot > 0 And NewProt.prot <= 10000 Then      ' 1 - 10000 = Standard
    ElseIf NewProt.prot > 10000 And NewProt.prot <= 20000 Then      ' 10001 - 20000 = SQL
      ' For SQL-range numbers the offset from 10000 (10005 gives 5) is filed into the GroupsOLEDB
      ' group named GroupTitle; other ranges get no group.
      IsExcel = NewProt.prot - 10000
    ElseIf NewProt.prot > 20000 And NewProt.prot <= 30000 Then      ' 20001 - 30000 = Excel
    ElseIf NewProt.prot < 0 Then
    End If
    If IsExcel > 0 Then
      SetMyDReadGroup(oStm.oDtb, ReadXML, GroupTitle, IsExcel)
    End If
    ' The whole list is saved after every call, so ReadXML on disk matches memory.
    DReadProtocols.SaveProtocols(oStm, ReadXML)

    If Found Then ProtIndex = NewProt.prot

    Return ProtIndex
  End Function

  ''' <summary>
  ''' Resolves an external name to an entity idx: first any DDe whose est matches
  ''' case-insensitively, then an Entity field of a non-measure SQL query with the same AsName; 0
  ''' when neither matches.
  ''' </summary>
  Private Function GetMyEidx(ByVal oDtb As COMMON_TYPES_D.oDtbType,
                             ByVal AsName As String,
                             ByVal FTKparams As FastTrackConfiguration) As Integer
    Dim EntNr As Short                       ' To be used in conjunction with oStm.Dxb.EnT()
    For EntNr = 1 To oDtb.DDeNr
      If oDtb.DDe(EntNr).est.ToUpper = AsName.ToUpper Then
        Return oDtb.DDe(EntNr).idx
      End If
    Next
    For Each MQ As Query In FTKparams.Queries
      If Not (TypeOf MQ Is SqlQuery) Then Continue For
      Dim SqlMQ As SqlQuery = CType(MQ, SqlQuery)
      If SqlMQ.IsMeasure Then Continue For
      For Each QF As SQLField In SqlMQ.Fields
        Select Case QF.FieldType
          Case FieldType.Entity
            If QF.AsName.ToUpper = AsName.ToUpper Then
              Return QF.Idx
            End If
        End Select
      Next
    Next
    Return 0 ' Element Not Found
  End Function

  ''' <summary>
  ''' An entity already in any group stays there; otherwise it joins the group whose description
  ''' equals GroupTitle case-insensitively, which is created when missing.
  ''' </summary>
  Private Sub SetMyDDeGroup(ByVal oDtb As COMMON_TYPES_D.oDtbType,
                             ByVal GroupTitle As String,
                             ByVal EntityIdx As Integer)
    For Each libx As DD_Group(Of Integer) In oDtb.BeXmlDDe.Groups
      If libx.Items.Contains(EntityIdx) Then
        Return
      End If
    Next
    Dim GroupFound As Boolean = False
    Dim CurrentGroup As DD_Group(Of Integer) = Nothing
    For Each libx As DD_Group(Of Integer) In oDtb.BeXmlDDe.Groups
      If libx.Description.ToUpper = GroupTitle.ToUpper Then
        GroupFound = True
        CurrentGroup = libx
        Exit For
      End If
    Next
    If Not GroupFound Then
      Dim NewGroup As New DD_Group(Of Integer)
      NewGroup.Description = GroupTitle
      oDtb.BeXmlDDe.Groups.Add(NewGroup)
      CurrentGroup = NewGroup
    End If
    If Not CurrentGroup.Items.Contains(EntityIdx) Then
      CurrentGroup.Items.Add(EntityIdx)
    End If
  End Sub

  ''' <summary>
  ''' Same rule as SetMyDDeGroup, applied to cube groups.
  ''' </summary>
  Public Sub SetMyDDvGroup(ByVal oDtb As COMMON_TYPES_D.oDtbType,
                             ByVal GroupTitle As String,
                             ByVal CubeIdx As Integer)
    For Each libx As DD_Group(Of Integer) In oDtb.BeXmlDDv.Groups
      If libx.Items.Contains(CubeIdx) Then
        Return
      End If
    Next
    Dim GroupFound As Boolean = False
    Dim CurrentGroup As DD_Group(Of Integer) = Nothing
    For Each libx As DD_Group(Of Integer) In oDtb.BeXmlDDv.Groups
      If libx.Description.ToUpper = GroupTitle.ToUpper Then
        GroupFound = True
        CurrentGroup = libx
        Exit For
      End If
    Next
    If Not GroupFound Then
      Dim NewGroup As New DD_Group(Of Integer)
      NewGroup.Description = GroupTitle
      oDtb.BeXmlDDv.Groups.Add(NewGroup)
      CurrentGroup = NewGroup
    End If
    If Not CurrentGroup.Items.Contains(CubeIdx) Then
      CurrentGroup.Items.Add(CubeIdx)
    End If
  End Sub

  ''' <summary>
  ''' Same rule as SetMyDDeGroup, applied to the GroupsOLEDB protocol groups.
  ''' </summary>
  Private Sub SetMyDReadGroup(ByVal oDtb As COMMON_TYPES_D.oDtbType,
                              ByRef ReadXML As DReadProtocols,
                              ByVal GroupTitle As String,
                             ByVal ProtIdx As Integer)
    For Each libx As DD_Group(Of Integer) In ReadXML.GroupsOLEDB
      If libx.Items.Contains(ProtIdx) Then
        Return
      End If
    Next
    Dim GroupFound As Boolean = False
    Dim CurrentGroup As DD_Group(Of Integer) = Nothing
    For Each libx As DD_Group(Of Integer) In ReadXML.GroupsOLEDB
      If libx.Description.ToUpper = GroupTitle.ToUpper Then
        GroupFound = True
        CurrentGroup = libx
        Exit For
      End If
    Next
    If Not GroupFound Then
      Dim NewGroup As New DD_Group(Of Integer)
      NewGroup.Description = GroupTitle
      ReadXML.GroupsOLEDB.Add(NewGroup)
      CurrentGroup = NewGroup
    End If
    If Not CurrentGroup.Items.Contains(ProtIdx) Then
      CurrentGroup.Items.Add(ProtIdx)
    End If
  End Sub

  ''' <summary>
  ''' Builds a protocol title: "TITLE [cube title,..]" when a non-Code, non-Desc, non-Date field
  ''' names a cube with a title, else "TITLE [est,..]" for the Code entity with the smallest vpos.
  ''' Otherwise, or on any exception, it is "TITLE[FieldsNr=n]", e.g. "Sales.Orders[FieldsNr=3]".
  ''' </summary>
  Private Function FtkGetProtocolTitle(ByVal oDtb As COMMON_TYPES_D.oDtbType, ByVal ThisProt As DReadProtocol) As String
    Dim UnderScoreString As String = Nothing
    Try
      UnderScoreString = ThisProt.TITLE & "[FieldsNr=" & ThisProt.Field.Count.ToString & "]"

      Dim HereString As String = UnderScoreString
      Dim MinimIndex As Short = 0                   '<nidx> Non deve esser 0 alla fine
      Dim MinimPosition As Short = Short.MaxValue

      Dim HasCubeName As Boolean = False
      Dim CubeName As String = String.Empty

      For Each f1 In ThisProt.Field
        If IsNothing(f1) Then Continue For
        If f1.nidx <= 0 Then Continue For

        Select Case f1.tipo
          Case "Code"
            ' The entity whose vpos is lowest wins; MinimIndex holds its DDe position.
            If oDtb.DDe(oDtb.EntTbl(f1.nidx)).vpos < MinimPosition Then
              MinimPosition = oDtb.DDe(oDtb.EntTbl(f1.nidx)).vpos
              MinimIndex = oDtb.EntTbl(f1.nidx)
            End If

          Case "Desc", "Date"
            ' OK
          Case Else
            ' looking for the cube name
            If String.IsNullOrEmpty(CubeName) Then
              Dim GetCubeName As String = String.Empty
              Try
                GetCubeName = Z_Common.GetCubeNameFromIdx(oDtb, f1.nidx)
              Catch ex As Exception
                ' Skip the string

              End Try
              If Not String.IsNullOrEmpty(GetCubeName) Then
                CubeName = Z_Common.GetCubeTitleFromName(oDtb, GetCubeName)
                If Not String.IsNullOrEmpty(CubeName) Then
                  HasCubeName = True
                End If
              End If
            End If

        End Select
      Next

      If HasCubeName Then
        HereString = ThisProt.TITLE & " [" & CubeName & ",..]"

      ElseIf MinimIndex > 0 Then
        HereString = ThisProt.TITLE & " [" & oDtb.DDe(MinimIndex).est & ",..]"

      End If

      Return HereString
    Catch ex As Exception
      Return UnderScoreString

    End Try

  End Function

  ''' <summary>
  ''' Joins the fields' SQLExpB with ", ": a and b give "a, b". With no fields Remove gets -2 and
  ''' throws, and the text "Undefined Query" is returned.
  ''' </summary>
  Public Function FtkGetAsteriskFields(qry As SqlQuery) As String
    Try
      Dim replace As String = String.Empty
      Dim cnt As Integer = 0
      For Each f As SQLField In qry.Fields
        cnt += 1
        replace = replace & f.SQLExpB & ", "
      Next
      ' Remove last comma
      replace = replace.Remove(replace.Length - 2)
      Return replace
    Catch ex As Exception
      Return "Undefined Query"
    End Try
  End Function

  ''' <summary>
  ''' Compares public fields by value; both Nothing is equal, one Nothing is not, and objects of
  ''' different types count as equal.
  ''' </summary>
  Public Function FtkObjAreEqual(ByVal o1 As Object, ByVal o2 As Object) As Boolean

    ' If only one of the objects is Nothing return False
    If IsNothing(o1) And Not IsNothing(o2) Then Return False
    If Not IsNothing(o1) And IsNothing(o2) Then Return False

    ' Both Nothing Case
    If (IsNothing(o1) And IsNothing(o2)) Then

      Return True

    End If

    ' If the types are different return True
    If o1.GetType() <> o2.GetType() Then Return True

    ' Compare the values of the individual fields. If they are different return False.

    Dim obj1Info As Reflection.FieldInfo() = o1.GetType().GetFields()
    ' Fields whose value in o1 is Nothing, an array or a System.Collections.Generic collection are
    ' skipped, and a field whose comparison throws counts as equal.
    For Each fiObj1 As Reflection.FieldInfo In obj1Info
      Try
        ' if null skip
        If IsNothing(fiObj1.GetValue(o1)) Then Continue For

        ' If it is an array exclude
        If fiObj1.GetValue(o1).GetType().IsArray Then Continue For

        If fiObj1.GetValue(o1).GetType().Namespace = "System.Collections.Generic" Then Continue For

        If Not fiObj1.GetValue(o1) = fiObj1.GetValue(o2) Then
          Return False
        End If

      Catch ex As Exception

      End Try

    Next

    Return True

  End Function

  ''' <summary>
  ''' Marks each entity False when a saved protocol appends to it and True otherwise. Entity names
  ''' from DDe position 11 on are keyed by nam, so a repeated name makes Add throw and a field name
  ''' not found makes the lookup throw.
  ''' </summary>
  Public Function GetEidxAppendList(ByVal oDtb As COMMON_TYPES_D.oDtbType, ByVal ReadXML As DReadProtocols) As Dictionary(Of Integer, Boolean)

    Dim SortedEidx As New Dictionary(Of String, Integer)
    For r As Short = 11 To oDtb.DDeNr
      SortedEidx.Add(oDtb.DDe(r).nam, oDtb.DDe(r).idx)
    Next

    Dim ResultList As New Dictionary(Of Integer, Boolean)
    Dim DescFound As Boolean = False

    ' HasEntity really means the protocol has a non-entity field (any tipo other than Code, Date,
    ' Desc or More) with nidx above 0.
    For readGl = 0 To ReadXML.Records.Count - 1
      Dim HasEntity As Boolean = False
      For Each f As DReadField In ReadXML.Records(readGl).Field
        Select Case f.tipo
          Case "Code", "Date", "Desc", "More"
          Case Else
            If f.nidx > 0 Then
              HasEntity = True
              Exit For
            End If
        End Select

      Next

      ' Without such fields, every Code field in Append mode marks its entity as appended.
      If Not HasEntity Then
        For Each f As DReadField In ReadXML.Records(readGl).Field
          Dim EidxAppendThis As Integer = 0
          Select Case f.tipo
            Case "Code"
              If f.mode = "Append" Then

                ' Load eidx from the field name
                EidxAppendThis = SortedEidx(f.name)

                If Not ResultList.ContainsKey(EidxAppendThis) Then

                  ResultList.Add(EidxAppendThis, False)

                End If
              End If
          End Select
        Next
      Else
        ' With such fields, a Code field in Append mode marks its entity only when a Desc field of
        ' the same entity is present; DescFound then ends the field scan.
        For Each f As DReadField In ReadXML.Records(readGl).Field
          Dim EidxAppendThis As Integer = 0
          Select Case f.tipo
            Case "Code"
              EidxAppendThis = SortedEidx(f.name)
              If f.mode = "Append" Then

                For Each f2 As DReadField In ReadXML.Records(readGl).Field
                  If f2.tipo = "Desc" Then
                    If SortedEidx(f2.name) = EidxAppendThis Then

                      If Not ResultList.ContainsKey(EidxAppendThis) Then

                        ResultList.Add(EidxAppendThis, False)

                      End If

                      DescFound = True
                      Exit For
                    End If
                  End If
                Next
              End If
          End Select
          If DescFound Then Exit For
        Next
      End If
    Next

    ' Every entity not marked above is open to appending.
    For Each k In SortedEidx.Values
      If Not ResultList.ContainsKey(k) Then
        ResultList.Add(k, True)
      End If
    Next

    Return ResultList

  End Function

  ''' <summary>
  ''' Any exception while connecting counts as unavailable.
  ''' </summary>
  Private Function CheckForConnectionsAvailability(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal ConName As String) As Boolean

    Try
      Return SKE_Main.RdbCONNECT_NCON(oStm, ConName, "", "", False)
    Catch ex As Exception
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Opens the query's connection for ScanForSparsityDo and returns an empty list if the connection
  ''' fails or anything throws. ScanForSparsityDo replaces the connection object when it ends, so
  ''' each call connects again.
  ''' </summary>
  Private Function ScanForSparsity(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal qry As SqlQuery) As List(Of Integer)

    Try
      If Not SKE_Main.RdbCONNECT_NCON(oStm, qry.Connection.ConName, "", "", False) Then
        Return New List(Of Integer)
      End If

      Return ScanForSparsityDo(oStm, qry)

    Catch ex As Exception
      Return New List(Of Integer)
    Finally
      Try
        ' close the data reader (if other than Nothing) and clear the query of the connection
        If Not (IsNothing(oStm.SessionDTB.oCon)) Then
          If Not IsNothing(oStm.SessionDTB.oCon.NDST) Then
            If Not oStm.SessionDTB.oCon.NDST.IsClosed Then
              oStm.SessionDTB.oCon.NDST.Close()
            End If
          End If
          oStm.SessionDTB.oCon.ODBCquery = String.Empty

        End If
      Catch ex As Exception
      End Try
    End Try

  End Function

  ''' <summary>
  ''' For each pair of entity fields, counts the distinct value pairs in the query's own FROM part.
  ''' A count equal to the larger item count triggers a row-by-row test of whether one entity
  ''' determines the other (stored as a negative pair entry); for measure queries a low count flags
  ''' both entities as sparse.
  ''' </summary>
  Private Function ScanForSparsityDo(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal qry As SqlQuery) As List(Of Integer)

    Try

      Dim dsiNxList As New List(Of Short)
      Dim DsiHash As New Dictionary(Of Short, Short)
      Dim dsiNxListExp As New List(Of Integer)
      Dim ltNxList As New List(Of Short)
      Dim gtNxList As New List(Of Short)

      ' Creates a list of fields and the associated step number used in the query statement
      Dim IdxLoaded As Short = -1

      For Each qfld As SQLField In qry.Fields
        IdxLoaded += 1S
        Select Case qfld.FieldType
          Case FieldType.Entity
            ' Entity idx below 10 is skipped, and an entity with no items makes the whole scan
            ' return an empty list.
            If qfld.Idx < 10 Then Continue For
            Dim HereEntNr As Short = oStm.oDtb.EntTbl(qfld.Idx)
            If oStm.oDtb.DDe(HereEntNr).ItemNr = 0 Then Return New List(Of Integer)
            dsiNxList.Add(HereEntNr)
            DsiHash.Add(HereEntNr, IdxLoaded)
        End Select
      Next

      For z As Short = 0 To CShort(dsiNxList.Count - 1)
        For zz As Short = CShort(z + 1) To CShort(dsiNxList.Count - 1)
          Dim CurrentPair As New TypedPairFast(Of Short, Short)(dsiNxList(z), dsiNxList(zz))
          Dim ResultCount As Integer

          ' Get rid of All Carriage Return Linefeed Replace
          Dim HereQuery As String = qry.SQLCommand.Replace(", ", ",")
          ' Substring(7) drops the leading "SELECT "; the from-part is taken from the last "
          ' FROM".
          HereQuery = "," & RTrim(HereQuery.Substring(7))
          CleanQueryFromCarriageReturn(HereQuery)

          Dim FromStartsAt As Integer = HereQuery.ToUpper.LastIndexOf(" FROM")
          Dim CloneFrom As String = HereQuery.Substring(FromStartsAt)

          Dim HereString As String = _
                "SELECT DISTINCT " & qry.Fields(DsiHash(dsiNxList(z))).SQLExpB & _
                ", " & qry.Fields(DsiHash(dsiNxList(zz))).SQLExpB & CloneFrom

          ' Count the distinct pairs of the two entities

          Dim UpperLine0 As System.Data.Common.DbCommand = oStm.SessionDTB.oCon.NFCT.Command

          oStm.SessionDTB.oCon.ODBCquery = HereString
          UpperLine0.CommandText = oStm.SessionDTB.oCon.ODBCquery
          UpperLine0.Connection = oStm.SessionDTB.oCon.NCON

          ' Counting The Results - OLE and SQL - The query is dynamically composed
          ResultCount = 0
          Try

            ResultCount = CType(oStm.SessionDTB.oCon.NFCT.GetQueryCount(oStm.SessionDTB.oCon.NCON, HereString, CType(oStm.SessionDTB.oCon.RDBMStype, RDBMSType)), Integer)

            ' If, say, 100 distinct pairs equal entity A's 100 items, each A item occurs once, so
            ' A may determine B; A goes in dsi_Upper and its column in BuIdxChildOf.
            If ResultCount = Math.Max(oStm.oDtb.DDe(dsiNxList(z)).xMax, oStm.oDtb.DDe(dsiNxList(zz)).xMax) Then
              ' One entity could be the parent of the other: check all the pairs
              Dim dsi_Lower As Short
              Dim dsi_Upper As Short
              Dim BuIdxChildOf As Short
              Dim BuIdxParentOf As Short
              If ResultCount = oStm.oDtb.DDe(dsiNxList(z)).xMax Then
                dsi_Upper = dsiNxList(z)
                dsi_Lower = dsiNxList(zz)
                BuIdxChildOf = 0      ' Deve essere l'Inverso
                BuIdxParentOf = 1
              Else
                dsi_Upper = dsiNxList(zz)
                dsi_Lower = dsiNxList(z)
                BuIdxChildOf = 1      ' Deve essere l'Inverso
                BuIdxParentOf = 0
              End If

              ' Code dictionaries are loaded only when empty, and those loaded here are listed in
              ' gtNxList and cleared at the end.
              If oStm.oDtb.ENT(dsi_Upper).XCDR.dicCX_Count() = 0 Then
                oStm.oDtb.ENT(dsi_Upper).BLoadCodeDic(oStm)
                gtNxList.Add(dsi_Upper)
              End If
              If oStm.oDtb.ENT(dsi_Lower).XCDR.dicCX_Count() = 0 Then
                oStm.oDtb.ENT(dsi_Lower).BLoadCodeDic(oStm)
                gtNxList.Add(dsi_Lower)
              End If

              Dim SparseMatrix() As Integer
              ' Indexed by dsi_Upper's item number and holding dsi_Lower's; 0 stands for an empty
              ' value.
              ReDim SparseMatrix(ResultCount)

              oStm.SessionDTB.oCon.NDST = UpperLine0.ExecuteReader()
              Dim ContinueRead As Boolean = oStm.SessionDTB.oCon.NDST.Read
              Dim TmpVal As String
              Dim LowerValEidx As Integer
              Dim UpperValEidx As Integer
              Dim DataOK As Boolean = True


              Do While ContinueRead

                TmpVal = RTrim((oStm.SessionDTB.oCon.NDST.GetValue(BuIdxChildOf).ToString()))

                If TmpVal = String.Empty Then
                  LowerValEidx = 0
                Else
                  LowerValEidx = CType(oStm.oDtb.ENT(dsi_Upper).XCDR.dicCX_Get(TmpVal), Integer)
                End If

                TmpVal = RTrim((oStm.SessionDTB.oCon.NDST.GetValue(BuIdxParentOf).ToString()))

                If TmpVal = String.Empty Then
                  UpperValEidx = 0
                Else
                  UpperValEidx = CType(oStm.oDtb.ENT(dsi_Lower).XCDR.dicCX_Get(TmpVal), Integer)
                End If

                ' A child item met again with a different parent value marks the pair unusable and
                ' stops the read. Otherwise the slot takes the latest parent value.
                If SparseMatrix(LowerValEidx) <> 0 Then
                  If SparseMatrix(LowerValEidx) <> UpperValEidx Then
                    DataOK = False
                    Exit Do
                  End If
                End If
                SparseMatrix(LowerValEidx) = UpperValEidx
                ContinueRead = oStm.SessionDTB.oCon.NDST.Read

              Loop
              If DataOK Then
                ' Upper 12 and lower 5 are stored as -120005, and 5 is remembered in ltNxList.
                dsiNxListExp.Add(CType(-dsi_Upper * 10000 - dsi_Lower, Integer))
                If Not ltNxList.Contains(dsi_Lower) Then ltNxList.Add(dsi_Lower)
              End If

            End If
            If qry.IsMeasure Then
              ' A limit outside 1 to 100 is replaced and written back to the settings: 45 for two
              ' entity fields, 37 otherwise.
              If qry.Settings.SparsityUpperLimit <= 0 OrElse qry.Settings.SparsityUpperLimit > 100 Then
                Select Case dsiNxList.Count
                  Case 2
                    qry.Settings.SparsityUpperLimit = 45
                  Case 3
                    qry.Settings.SparsityUpperLimit = 37
                  Case Else
                    qry.Settings.SparsityUpperLimit = 37
                End Select
              End If

              ' With limit 45 and item counts 100 and 20 the threshold is 45 / 100 * 2000 = 900
              ' pairs, so 500 distinct pairs flag both entities.
              If ResultCount < qry.Settings.SparsityUpperLimit / 100 * oStm.oDtb.DDe(dsiNxList(z)).xMax * oStm.oDtb.DDe(dsiNxList(zz)).xMax _
                Then
                If Not dsiNxListExp.Contains(dsiNxList(z)) Then dsiNxListExp.Add(dsiNxList(z))
                If Not dsiNxListExp.Contains(dsiNxList(zz)) Then dsiNxListExp.Add(dsiNxList(zz))
              End If
            End If
          Catch ex As Exception

          Finally
            Try
              ' close the data reader (if other than Nothing) and clear the query of the connection
              If Not (IsNothing(oStm.SessionDTB.oCon)) Then
                If Not IsNothing(oStm.SessionDTB.oCon.NDST) Then
                  If Not oStm.SessionDTB.oCon.NDST.IsClosed Then
                    oStm.SessionDTB.oCon.NDST.Close()
                  End If
                End If
                oStm.SessionDTB.oCon.ODBCquery = String.Empty

              End If
            Catch ex As Exception
            End Try

          End Try

        Next
      Next

      For Each a As Short In gtNxList
        oStm.oDtb.ENT(a).ClearDicCX()
      Next

      ' Entities that are the second member of a found pair are dropped from the sparse
      ' candidates. Fewer than two entries clears the list, pair entries included.
      For Each a As Short In ltNxList
        If dsiNxListExp.Contains(a) Then dsiNxListExp.Remove(a)
      Next
      If dsiNxListExp.Count < 2 Then
        dsiNxListExp.Clear()
      End If

      Return dsiNxListExp
    Catch ex As Exception
      Return New List(Of Integer)
    Finally
      Try
        ' close the data reader (if other than Nothing), clear the query and reset the connection
        If Not (IsNothing(oStm.SessionDTB.oCon)) Then
          If Not IsNothing(oStm.SessionDTB.oCon.NDST) Then
            If Not oStm.SessionDTB.oCon.NDST.IsClosed Then
              oStm.SessionDTB.oCon.NDST.Close()
            End If
          End If
          oStm.SessionDTB.oCon.ODBCquery = String.Empty
          If Not IsNothing(oStm.SessionDTB.oCon.NCON) Then
            oStm.SessionDTB.oCon.NCON.Close()
          End If
        End If
        ' The connection object is always replaced here, even after an error.
        oStm.SessionDTB.oCon = New COMMON_TYPES_D.oConType
      Catch ex As Exception
      End Try
    End Try

  End Function

  ''' <summary>
  ''' Splits the select list of each query into its field expressions, in order, and stores each in
  ''' SQLExpB. When the number of parts differs from the number of fields, SetSqlExpB2 builds them
  ''' from library, table and field names instead.
  ''' </summary>
  Private Sub SetSqlExpB(oStm As COMMON_TYPES_NET.oStmType, Queries As List(Of Query))

    For Each qry As SqlQuery In Queries
      ' Sql command
      Dim RightStringSelect As String = Trim(Trim(qry.SQLCommand).Substring(7))

      ' Get rid of All Carriage Return Linefeed Replace
      CleanQueryFromCarriageReturn(RightStringSelect)

      ' Skip Distinct
      Dim DistinctIdx As Integer = RightStringSelect.ToUpper.LastIndexOf("DISTINCT")
      ' Starts after the last DISTINCT and ends before the last " FROM", leaving only the select
      ' list.
      If DistinctIdx > -1 Then RightStringSelect = Trim(RightStringSelect.Substring(DistinctIdx + 8))
      Dim FromIdx As Integer = RightStringSelect.ToUpper.LastIndexOf(" FROM")
      RightStringSelect = RightStringSelect.Substring(0, FromIdx)

      Dim IsInQuotes As Boolean = False
      For z As Short = 0 To CShort(RightStringSelect.Length - 1)
        Select Case CType(RightStringSelect.Substring(z, 1), Char)
          ' Each bracket character, opening or closing, flips the flag, and commas met while it is
          ' set become "~" so Split keeps "isnull(b, 0)" whole. Remove then Insert keeps the
          ' length, so the loop index stays valid.
          Case "("c, ")"c, "["c, "]"c, "{"c, "}"c
            IsInQuotes = Not IsInQuotes
          Case ","c
            If IsInQuotes Then
              RightStringSelect = RightStringSelect.Remove(z, 1).Insert(z, "~")
            End If
          Case Else

        End Select
      Next

      Dim FieldMatch As String() = RightStringSelect.Split(CType(",", Char))

      If FieldMatch.Count <> qry.Fields.Count Then
        ' Something has gone wrong with one of the fields, revert to a less secure version
        SetSqlExpB2(oStm, qry)
        Continue For
      End If

      Dim MyIdx As Short = -1
      For Each qfield As SQLField In qry.Fields
        MyIdx += 1S
        ' Parts are trimmed and "~" is turned back into ",", and they are assigned to fields by
        ' position.
        qfield.SQLExpB = Replace(Trim(FieldMatch(MyIdx)), "~", ",")
      Next
    Next
  End Sub

  ''' <summary>
  ''' Builds SQLExpB from names: lib.tab.fld when the library is set and the select part contains
  ''' "lib.", "tab." and the field, else tab.fld when the table qualifies in the same way, else fld
  ''' alone. Each name is first passed through COMMON_GEN.ExpQuadre.
  ''' </summary>
  Private Sub SetSqlExpB2(oStm As COMMON_TYPES_NET.oStmType, ByVal qry As SqlQuery)

    ' Get rid of All Carriage Return LineFeed Replace
    Dim HereQuery As String = qry.SQLCommand.Replace(", ", ",")
    HereQuery = "," & RTrim(HereQuery.Substring(7))
    CleanQueryFromCarriageReturn(HereQuery)

    Dim fld1 As String
    Dim tab1 As String
    Dim lib1 As String

    Dim FromStartsAt As Integer = HereQuery.ToUpper.LastIndexOf(" FROM")
    Dim FieldsPart As String = HereQuery.Substring(0, FromStartsAt) & ","
    Dim FromPart As String = HereQuery.Substring(FromStartsAt)
    For Each f1 As SQLField In qry.Fields
      lib1 = COMMON_GEN.ExpQuadre(oStm, f1.SQLLib, False)
      tab1 = COMMON_GEN.ExpQuadre(oStm, f1.SQLTable, False)
      fld1 = COMMON_GEN.ExpQuadre(oStm, f1.SQLfield, False)

      ' Here is searching for:  ", lib1.tab1.fld1," otherwise ", tab1.fld1," otherwise ", fld1,"
      If Not String.IsNullOrEmpty(f1.SQLLib) AndAlso FieldsPart.Contains(f1.SQLLib & ".") AndAlso FieldsPart.Contains(f1.SQLTable & ".") AndAlso FieldsPart.Contains(f1.SQLfield) Then
        f1.SQLExpB = lib1 & "." & tab1 & "." & fld1
      ElseIf Not String.IsNullOrEmpty(f1.SQLTable) AndAlso FieldsPart.Contains(f1.SQLTable & ".") AndAlso FieldsPart.Contains(f1.SQLfield) Then
        f1.SQLExpB = tab1 & "." & fld1
      Else
        f1.SQLExpB = fld1
      End If
    Next

  End Sub

  ''' <summary>
  ''' Turns CR/LF, lone CR and LF into spaces, then replaces double spaces in one pass: "a" + CRLF +
  ''' "  b" gives three spaces and then two. Tabs are left as they are.
  ''' </summary>
  Private Sub CleanQueryFromCarriageReturn(ByRef HereQuery As String)
    HereQuery = Replace(HereQuery, vbCrLf, " ")
    HereQuery = Replace(HereQuery, vbCr, " ")
    HereQuery = Replace(HereQuery, vbLf, " ")
    HereQuery = Replace(HereQuery, "  ", " ")
  End Sub

#End Region

End Module
