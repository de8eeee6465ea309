' Server-side handlers that change a database's structure. They define and delete cubes and plan
' their automatic versions, add, edit, clear and remove entities and their elements, save and
' delete expressions, clear or create a database and unload it from DTBs, and store federator and
' FastTrack settings in files. Several handlers follow the same order: they change the in-memory
' DDe/DDv arrays and BeXml* records of oStm.oDtb, persist them through the Be*Serialize or
' BeXmlDDSave calls, call a DD_Reset-family method, and build the response from DDChangedAsk. The
' Wrap* helpers convert client groups, rules and time settings to and from server types.
' CubeDefineCore relies on CubeVersionsAuto, which delegates the version plan to
' CubeVersionsAutoDo, and entity removal relies on the two CheckReplication overloads to clear
' broken links between originals and replicas.
Imports ExpressionEvaluator.BEng_calc

Module NetDatabase

    ''' <summary>
    ''' Plans automatic versions before defining the cube, with no sparsity filter passed, so every
    ''' dimension that CubeVersionsAutoDo finds eligible may start out sparse. In big-data mode the
    ''' planned versions are discarded again, and the single remaining version gets every dimension
    ''' non-sparse. The variance flags handed to BDB_VrbDfn are built from the cube's enabled
    ''' variance modes.
    ''' </summary>
    Public Sub CubeDefineCore(ByVal ThisCube As BoardSharedStructures.Cube, ByVal VersionsCreationMode As BoardSharedStructures.CubeVersionsCreationMode, ByVal DbGroups As System.Collections.Generic.List(Of BoardSharedStructures.DBManagement.DB_Group), ByVal oStm As oStmType)

        CubeVersionsAuto(oStm.oDtb, ThisCube, VersionsCreationMode, Nothing)

        If ThisCube.BigDataMode > 0 Then
            Dim oCubVer As BoardSharedStructures.CubeVersion
            Dim z1y As Integer, nr1y As Integer

            ' Version(0) is read before any Clear, so the first version object survives and is
            ' re-added as the only one.
            oCubVer = ThisCube.Version(0)
            If ThisCube.Version.Count > 1 Then
                '' Cube has been segmented - remove segmentation if required
                ThisCube.Version.Clear()
                ThisCube.Version.Add(oCubVer)
            End If

            '' Force sparsity to False
            '' The creation of all the dimensions as non sparse is required
            '' Also, sparsity is convenient to classical cubes.
            nr1y = oCubVer.Dimensions.Count - 1
            For z1y = 0 To nr1y
                oCubVer.Dimensions(z1y).IsSparse = False
            Next
        End If

        Dim CheckFlags As String = String.Empty
        If IsNothing(ThisCube.VarianceModeList) = False AndAlso ThisCube.VarianceModeList.Count > 0 Then
            For Each varianceMode In ThisCube.VarianceModeList
                If varianceMode = BoardSharedStructures.VarianceModeEnum.None Then
                    Continue For
                End If
                ' Each mode other than None adds the first character of its enum name. Two enabled
                ' modes whose names share a first letter add that letter twice, and a list holding
                ' only None, or no list at all, leaves CheckFlags empty.
                CheckFlags += varianceMode.ToString().Substring(0, 1)
            Next
        End If

        ' Besides the cube, its groups and CheckFlags, only the two rubber-cube settings come from
        ' the cube; the remaining arguments are fixed values.
        BDB_VrbDfn(oStm, ThisCube, DbGroups, ThisCube.IsRubberCube, ThisCube.IsRubberCubeWriteEnabled, "", "", False, 0, CheckFlags, 0)

    End Sub

    ''' <summary>
    ''' Deletes a cube or an expression by name. Expressions that depend on it are removed
    ''' transitively from ExpressionsList and from the cube groups. Then the name is removed from
    ''' the dictionary, the client's groups are applied, matching protocols are dropped, the cube's
    ''' files are deleted after DD_Close, and the reset dictionary is returned through BDB_GetDD.
    ''' </summary>
    Public Function CubeDeleteCore(Request As BoardSharedStructures.ClientRequest, ByVal CubeName As String, ByVal DbGroups As System.Collections.Generic.List(Of BoardSharedStructures.DBManagement.DB_Group), ByVal oStm As oStmType) As BoardSharedStructures.ServerResponse
        ' The count is taken before any removal; comparing it at the end is how the method knows
        ' whether the expression file and the groups need rewriting.
        Dim nrExp As Short = oStm.oDtb.ExpressionsList.Count
        Dim ExpNamesToRemove As New System.Collections.Generic.List(Of String)
        ' A name starting with E is treated as an expression name (ExpressionSave creates names as
        ' E plus three digits) and is queued only if it exists. Any other name is treated as a
        ' cube, and every expression with a block naming it is queued.
        If CubeName.StartsWith("E") Then
            If oStm.oDtb.ExpressionsList.ContainsKey(CubeName) Then ExpNamesToRemove.Add(CubeName)
        Else
            If oStm.oDtb.ExpressionsList.Count > 0 Then
                For Each exp As BEng.TYPES_DB.ExpType In oStm.oDtb.ExpressionsList.Values
                    Dim nrM As Int16 = exp.BlockNr
                    ' Blocks are 1-based up to BlockNr; slot 0 is not inspected, and empty slots
                    ' or blank names are skipped.
                    For j As Int16 = 1 To nrM
                        If Not (IsNothing(exp.Block(j))) Then
                            If Not (String.IsNullOrEmpty(exp.Block(j).nam)) Then
                                If exp.Block(j).nam = CubeName Then
                                    If ExpNamesToRemove.Contains(exp.nam) = False Then ExpNamesToRemove.Add(exp.nam)
                                End If
                            End If
                        End If
                    Next
                Next
            End If
        End If
        ' Worklist loop: each pass walks a snapshot, because ExpNamesToRemove gains dependents and
        ' loses processed names during the pass. Example: cube X used by E001, and E002 using
        ' E001. Pass one removes E001 and queues E002, pass two removes E002, and the empty list
        ' ends the loop.
        While ExpNamesToRemove.Count > 0
            '' Delete the expression and also the expressions that call it
            Dim ExpNamesToRemoveTemp = New System.Collections.Generic.List(Of String)(ExpNamesToRemove)
            For Each expNam In ExpNamesToRemoveTemp
                If oStm.oDtb.ExpressionsList.ContainsKey(expNam) = False Then
                    '' This should never happen. It would mean a corruption in the db
                    '' In this situation, no expression is deleted, and execution is given back to skerpgui, which will
                    '' receive the error message "Cannot delete Expression {0}" which will be traslated in a proper message for the final user
                    ExpNamesToRemove.Clear()
                    Exit For
                End If
                ' Only the first group holding the expression's idx loses it.
                For Each gr In oStm.oDtb.BeXmlDDv.Groups
                    If gr.Items.Contains(oStm.oDtb.ExpressionsList(expNam).idx) Then
                        gr.Items.Remove(oStm.oDtb.ExpressionsList(expNam).idx)
                        Exit For
                    End If
                Next
                Dim TheExpression = oStm.oDtb.ExpressionsList(expNam)
                For Each exp As BEng.TYPES_DB.ExpType In oStm.oDtb.ExpressionsList.Values
                    Dim nrM As Int16 = exp.BlockNr
                    For j As Int16 = 1 To nrM
                        If Not (IsNothing(exp.Block(j))) Then
                            If Not (String.IsNullOrEmpty(exp.Block(j).nam)) Then
                                If exp.Block(j).IsExpression = True AndAlso exp.Block(j).nam = expNam Then
                                    ' The ContainsKey test keeps expressions that are already
                                    ' deleted from being queued again, and the Contains test
                                    ' prevents duplicates. Together they end the loop even when
                                    ' two expressions reference each other.
                                    If oStm.oDtb.ExpressionsList.ContainsKey(exp.nam) = True AndAlso ExpNamesToRemove.Contains(exp.nam) = False Then
                                        ExpNamesToRemove.Add(exp.nam)
                                    End If
                                End If
                            End If
                        End If
                    Next
                Next
                If oStm.oDtb.ExpressionsList.ContainsKey(expNam) = True Then
                    oStm.oDtb.ExpressionsList.Remove(expNam)
                End If
                If ExpNamesToRemove.Contains(expNam) Then ExpNamesToRemove.Remove(expNam)
            Next
        End While
        ' The expression file is rewritten only when at least one expression went away; the group
        ' edits made above are saved by BeXmlDDSave and copied into CubeGroups for the client.
        If nrExp <> oStm.oDtb.ExpressionsList.Count Then
            BoardUtilities.SerializationHelper.SerializeToBinaryFile(oStm.oDtb.ExpressionsList, oStm.oDtb.pathDTB + "\Tools\Expressions.dat")

            oStm.oDtb.BeXmlDDSave(True)
            oStm.oDtb.DD.CubeGroups = WrapGroupsToClient(oStm.oDtb.BeXmlDDv.Groups)
        End If

        Dim rD As New RecordDDv
        rD.nam = CubeName
        ' Removes the entry by name; this runs for expression names as well as cube names.
        BeMaintain_DDv(oStm, "remove_nam", rD)


        ' The groups received from the client replace the server's cube groups after the removal,
        ' so the client's grouping is what remains in memory.
        oStm.oDtb.BeXmlDDv.Groups = WrapGroupsFromClient(DbGroups)

        '' Remove protocols that had this cube/entity as unique source of the protocol
        DReadProtocols.RemoveProtocolsByDeletedNam(oStm, CubeName)

        ' The remaining steps run in a fixed order: close, kill_files by name, SecondaFase with
        ' idx 0, reset, then the security coordinates are reloaded when security is active, before
        ' the fresh dictionary is returned.
        BEng_DD.DD_Close(oStm, False, True)

        rD.nam = CubeName
        BeMaintain_DDv(oStm, "kill_files", rD)

        rD.nam = CubeName
        rD.idx = 0
        BeMaintain_DDv(oStm, "SecondaFase", rD)

        BEng_DD.DD_Reset(oStm, False, True, True, False, False)

        If BEng_DB.DTBsSecurityActive Then
            '' adjust Auth and Protocols cube
            NetSecurity.SecurityReloadCoordinates(oStm.oDtb)
        End If

        Return BDB_GetDD(oStm, Request)

    End Function

    ''' <summary>
    ''' Applies a batch of entity actions keyed by client entity. Add or Modified with a negative
    ''' idx creates an entity, Remove deletes it together with its replica, Clear empties it, and
    ''' Edit changes its definition in place. Afterwards the client's entity groups replace the
    ''' stored ones, minus removed replicas, and the entity records are serialized. The header is
    ''' serialized too when the cut-off changed or replication ended. The method returns True with
    ''' DtbStr OK, or False with DtbStr KO when anything throws.
    ''' </summary>
    Public Function DTBEntitiesDefinitionSet(ByVal oStm As oStmType, ByVal DbGroups As System.Collections.Generic.List(Of BoardSharedStructures.DBManagement.DB_Group), ByVal DbEntities As BoardUtilities.GenericSerializableHashtable(Of BoardSharedStructures.CoreEntity, BoardUtilities.DBActionEnum), ByVal CutOff As Integer, ByVal EntitiesBooster As Boolean) As Boolean

        ' res is set by Add, Modified, Remove and Clear but not by Edit, so a batch of edits only
        ' ends in DtbVerSet(0) instead of DD_Reset in the Finally block.
        Dim res As Boolean = False
        ' isO marks the header for a rewrite at the end; it is set by a changed cut-off or by a
        ' removal that leaves no replication.
        Dim isO As Boolean

        Try
            Dim ret As New BoardSharedStructures.ServerResponse
            Dim w1x, i2x, w4x As Short
            Dim done As Boolean
            Dim entSort, w2x, b1i, like_i As Short
            Dim nrd, i1x, tempIdx As Integer
            Dim etp, ettd, ngr As String
            Dim ckd, rollUp As Byte
            Dim rg As Single
            Dim rgy As Single
            Dim existingEntity As TYPES_DB.DDeType
            ' Maps the ordinal of an edited, populated entity to its new maximum item count, for
            ' the single MxDynGo resize after the loop.
            Dim PreviousNrofItems As New Dictionary(Of Short, Integer)
            ' Idx of replica entities deleted along with their originals; they are dropped from
            ' the client groups before those are stored.
            Dim repUpdate As New List(Of Integer)

            ' -1 leaves the cut-off untouched, and 0 is stored as 1000. The header is rewritten
            ' only if the value actually changed, at once, because removing an entity below
            ' reloads the header from its file.
            If CutOff <> -1 Then
                oStm.oDtb.AsyCutOffNr = 0
                oStm.oDtb.AsyCutOffNr = CutOff
                If oStm.oDtb.AsyCutOffNr = 0 Then oStm.oDtb.AsyCutOffNr = 1000

                isO = False
                If oStm.oDtb.BeXmlHDR.EntCutOff <> oStm.oDtb.AsyCutOffNr Then
                    isO = True
                    oStm.oDtb.BeXmlHDR.EntCutOff = oStm.oDtb.AsyCutOffNr
                    oStm.oDtb.BeDDheaderSerialize()
                End If
            End If

            For Each k As BoardSharedStructures.CoreEntity In DbEntities.Keys
                i1x = k.Idx  '' the idx zero corresponds to a request of definition of a new entity
                If i1x > 0 Then existingEntity = oStm.oDtb.DDe(oStm.oDtb.EntTbl(i1x))

                w2x = k.CodeWidth
                b1i = k.DescWidth
                nrd = k.MaxItemNumber
                entSort = CShort(k.SortBy)
                ' Display is stored one higher: a client Display of 0 becomes dsp 1.
                like_i = k.Display + 1
                ' Boolean to byte: True converts to Short -1 and is negated to 1; False stays 0.
                ' The same conversion is used for rollUp.
                ckd = CByte(-CShort(k.AllowUserView))
                rollUp = CByte(-CShort(k.IsRollupEntity))
                ' Both positions are written as 0 for every created and edited entity.
                rgy = 0
                rg = 0
                etp = k.Description
                ettd = k.DefaultRowFormatter
                ngr = k.Group
                tempIdx = 0
                Select Case DbEntities(k)
                    Case BoardUtilities.DBActionEnum.Add, BoardUtilities.DBActionEnum.Modified
                        res = True
                        ' Add or Modified with idx 0 is rejected. A positive idx falls through
                        ' with nothing changed except res.
                        If i1x = 0 Then Throw New BoardSharedStructures.BoardServerException("ERROR 4655")

                        If i1x < 0 Then
                            '' A new entity comes with a temporary negative index
                            tempIdx = i1x
                            i1x = 0
                            BEng_Utils.DtbLogSet(oStm, "ED", "Entity Defined", False, Trim(etp))

                            ' The array grows by one so that slot DDeNr+1 exists. It is filled and
                            ' passed to BeMaintain_DDe, which returns the real idx, before DDeNr
                            ' itself is raised.
                            ReDim Preserve oStm.oDtb.DDe(oStm.oDtb.DDeNr + 1)

                            With oStm.oDtb.DDe(oStm.oDtb.DDeNr + 1)
                                .est = etp
                                .wco = w2x
                                .wde = b1i
                                .dmx = nrd
                                .srt = entSort
                                .dsp = like_i
                                .AllowUserView = ckd
                                .IsRollUp = rollUp
                                .hposM = rgy
                                .vposM = rg
                                .defaultRowFormatter = ettd
                                .group = ngr
                            End With
                            i1x = BEng_DB.BeMaintain_DDe(oStm, "define", oStm.oDtb.DDeNr + 1)

                            '' Replace the temporary index in the groups with the real one
                            If Not IsNothing(DbGroups) And tempIdx < 0 Then
                                For Each gr In DbGroups
                                    If gr.Items.Contains(tempIdx) Then
                                        Dim pos As Integer = gr.Items.IndexOf(tempIdx)
                                        gr.Items(pos) = i1x
                                        Exit For
                                    End If
                                Next
                            End If

                            ' DDeNr is raised only after define, and EntTblSet then runs with the
                            ' new count before the next key is handled.
                            oStm.oDtb.DDeNr += 1
                            ReDim Preserve oStm.oDtb.DDe(oStm.oDtb.DDeNr)

                            BEng_DD.EntTblSet(oStm)
                        End If
                    Case BoardUtilities.DBActionEnum.Remove
                        res = True

                        '' Now the system deletes also the replication
                        '' Replication check
                        Dim iBelong As Boolean = False '' this entity is not of any type
                        ' Finds the entity's ordinal by idx. With replication on, an original
                        ' first loses its replica, which is deleted (errors ignored) and its idx
                        ' kept in repUpdate. A replica instead clears the back-link on its
                        ' original, in both the DDe array and the BeXmlDDe records. The entity
                        ' itself is deleted afterwards.
                        For w1x = 1 To oStm.oDtb.DDeNr
                            If oStm.oDtb.DDe(w1x).idx = i1x Then
                                If oStm.oDtb.HasReplication Then
                                    If oStm.oDtb.DDe(w1x).idxReplicated > 0 Then
                                        iBelong = True
                                        Dim replicaOrdinal As Short = oStm.oDtb.EntTbl(oStm.oDtb.DDe(w1x).idxReplicated)
                                        If replicaOrdinal > 0 Then
                                            Try
                                                repUpdate.Add(oStm.oDtb.DDe(replicaOrdinal).idx)
                                                ' A failing replica delete is swallowed, so the
                                                ' original is still removed; the replica's idx is
                                                ' already in repUpdate by then.
                                                BEng_DB.GENdelENT(oStm, replicaOrdinal)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    ElseIf oStm.oDtb.DDe(w1x).idxOriginal > 0 Then
                                        iBelong = True
                                        Dim originalOrdinal As Short = oStm.oDtb.EntTbl(oStm.oDtb.DDe(w1x).idxOriginal)
                                        If originalOrdinal > 0 Then
                                            oStm.oDtb.DDe(originalOrdinal).idxReplicated = 0
                                            For Each rdd As RecordDDe In oStm.oDtb.BeXmlDDe.Records
                                                If rdd.idx = oStm.oDtb.DDe(originalOrdinal).idx Then rdd.idxReplicated = 0
                                            Next
                                        End If
                                    End If
                                End If
                                BEng_Utils.DtbLogSet(oStm, "ER", "Entity Removed", False, Trim(etp))
                                BEng_DB.GENdelENT(oStm, w1x)
                                Exit For
                            End If
                        Next
                        ' The record-based overload runs first, and the array-based one runs only
                        ' when it returns False, because of OrElse. When no replication is left,
                        ' isO forces a header rewrite.
                        If iBelong = True Then
                            '' Rilevare se ancora un gruppo replicate o un replicato resta nel database
                            '' se no attivare la release della configurazione sorgente
                            oStm.oDtb.HasReplication = CheckReplication(oStm) OrElse CheckReplication(oStm.oDtb)
                            isO = isO OrElse Not oStm.oDtb.HasReplication
                        End If
                    Case BoardUtilities.DBActionEnum.Clear
                        res = True

                        ' There is no Exit For, so every ordinal with this idx is cleared.
                        For w1x = 1 To oStm.oDtb.DDeNr
                            If oStm.oDtb.DDe(w1x).idx = i1x Then
                                '' Entity identified by idx
                                BEng_Utils.DtbLogSet(oStm, "EC", "Entity Cleared", False, Trim(etp))
                                BEng_DB.GENclrENT(oStm, w1x)
                            End If
                        Next
                    Case BoardUtilities.DBActionEnum.Edit
                        For w1x = 1 To oStm.oDtb.DDeNr
                            If oStm.oDtb.DDe(w1x).idx = i1x Then
                                ' The definition of an empty entity is replaced without further
                                ' checks. For a populated one, a change of code or description
                                ' width clears it; otherwise a change of maximum items is checked
                                ' against the cubes that use the entity.
                                If oStm.oDtb.DDe(w1x).ItemNr > 0 Then
                                    '' If this entity contains anything, check if the new definitions are compliant
                                    If oStm.oDtb.DDe(w1x).wco <> w2x Or oStm.oDtb.DDe(w1x).wde <> b1i Then
                                        BEng_DB.GENclrENT(oStm, w1x)
                                    ElseIf oStm.oDtb.DDe(w1x).dmx <> nrd Then
                                        done = False
                                        ' done becomes True when any non-empty cube has this
                                        ' entity among its dimensions. An empty cube only ends the
                                        ' scan of its own dimensions, and the outer loop is never
                                        ' left early, so any later cube can still set the flag.
                                        For i2x = 1 To oStm.oDtb.DDvNr
                                            For w4x = 1 To oStm.oDtb.DDv(i2x).Dims.nrd
                                                If oStm.oDtb.DDv(i2x).Dims.DDe(w4x) = w1x Then
                                                    If oStm.oDtb.DDv(i2x).IsEmpty = True Then Exit For
                                                    done = True
                                                    Exit For
                                                End If
                                            Next
                                        Next
                                        If done = True Then
                                            ' Shrinking below xMax clears the entity, and any size
                                            ' change on a used entity is recorded once per ordinal
                                            ' for MxDynGo. Example: with xMax 500, a new maximum
                                            ' of 300 clears the entity and records 300, while 800
                                            ' only records 800.
                                            If nrd < oStm.oDtb.DDe(w1x).xMax Then
                                                '' this is a reduction in size that can be accepted
                                                BEng_DB.GENclrENT(oStm, w1x)
                                            End If
                                            If PreviousNrofItems.ContainsKey(w1x) = False Then PreviousNrofItems.Add(w1x, nrd)
                                        End If
                                    End If
                                End If

                                ' The new definition is written even when the entity was cleared
                                ' above.
                                With oStm.oDtb.DDe(w1x)
                                    .est = etp
                                    .wco = w2x
                                    .wde = b1i
                                    .dmx = nrd
                                    .srt = entSort
                                    .dsp = like_i
                                    .AllowUserView = ckd
                                    .IsRollUp = rollUp
                                    .hposM = rgy
                                    .vposM = rg
                                    .defaultRowFormatter = ettd
                                    .group = ngr
                                End With
                                BEng_DB.BeMaintain_DDe(oStm, "edit", w1x)
                                BEng_Utils.DtbLogSet(oStm, "EM", "Entity Modified", False, Trim(etp))
                                Exit For
                            End If
                        Next
                End Select
            Next k

            If PreviousNrofItems.Count > 0 Then
                ' Runs once for all resized entities, after every key has been applied.
                Mx_Dyn.MxDynGo(oStm, 1.1F, PreviousNrofItems, True, False, Nothing)
            End If

            If IsNothing(DbGroups) = False AndAlso DbGroups.Count > 0 Then
                ' Stored groups are replaced only when the client sent a non-empty list, and the
                ' idx collected in repUpdate are dropped from them.
                oStm.oDtb.BeXmlDDe.Groups = WrapGroupsFromClient(DbGroups, repUpdate)
            End If

            ' The entity records are serialized on every successful run; the header only when isO
            ' was set.
            oStm.oDtb.BeXmlDDeSerialize()
            If isO Then oStm.oDtb.BeDDheaderSerialize()

            BEng_DB.DtbStr = "OK"

            Return True
        Catch ex As Exception
            Err.Clear()
            BEng_DB.DtbStr = "KO"
            Return False
        Finally
            Try
                ' res chooses the clean-up: after a structural change the dictionary is reset,
                ' otherwise DtbVerSet(0) runs.
                If res Then
                    BEng_DD.DD_Reset(oStm, False, False, True, False, False)
                Else
                    oStm.oDtb.DtbVerSet(0)
                End If
            Catch ex As Exception
                '' this instruction is called after the maximum number of elements has been changed.
                '' DD_Reset is called and used only to check if DDe content is consitent with DtbConsitencyCheck
                '' Since at this point the cube have loaded the previous number of maximum items, the test will 
                '' always return assertion failure.
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Builds one descriptor line per entity and per cube, in the form nam;est;Action=X. Entities
    ''' with idx up to 10, or with no items, are skipped. Empty action arguments default to D for
    ''' entities, 1 for numeric cubes and Abc for text cubes. Returns Nothing if anything throws.
    ''' </summary>
    Public Function RandomizerText(oDtb As COMMON_TYPES_D.oDtbType, ActionOnEntitities As String, ActionOnNumericCubes As String, ActionOnTextCubes As String) As System.Collections.Generic.List(Of String)
        Try
            Dim entitiesOnlyList As New List(Of String)
            If String.IsNullOrEmpty(ActionOnEntitities) Then ActionOnEntitities = "D"
            If String.IsNullOrEmpty(ActionOnNumericCubes) Then ActionOnNumericCubes = "1"
            If String.IsNullOrEmpty(ActionOnTextCubes) Then ActionOnTextCubes = "Abc"

            '' The first 10 entities are not considered
            For jz As Int16 = 1 To oDtb.DDeNr
                Dim ent As BEng.TYPES_DB.DDeType = oDtb.DDe(jz)
                If ent.idx <= 10 Or ent.ItemNr = 0 Then Continue For
                Dim str As String = ent.nam + ";" + ent.est + ";Action=" + ActionOnEntitities
                entitiesOnlyList.Add(str)
            Next jz

            For Each i As Integer In oDtb.HDDv.Keys
                ' Only the first version in each HDDv entry is read, so a segmented cube appears
                ' once.
                Dim cub As BEng.TYPES_DB.DDvType = oDtb.HDDv(i)(0)
                Dim act As String = String.Empty
                ' Types 1 to 4 get the numeric action and type 5 the text action; type 7 gets
                ' Today, and types 8 and 10 get Clear. Any other type leaves the action empty, so
                ' its line ends with Action= and nothing after it.
                Select Case cub.typ
                    Case 1, 2, 3, 4
                        act = ActionOnNumericCubes
                    Case 5 'Varianza a stringa
                        act = ActionOnTextCubes
                    Case 7
                        act = "Today"
                    Case 8
                        act = "Clear"
                    Case 10 'Mat_Tsl_Col 
                        act = "Clear"
                End Select
                Dim str As String = cub.nam + ";" + cub.est + ";Action=" + act
                entitiesOnlyList.Add(str)
            Next i

            Return entitiesOnlyList
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function RandomizerExec(oStm As oStmType, Actions As String, ActionsNR As Integer) As Boolean

        Return Nothing

    End Function

    ''' <summary>
    ''' Computes a total for each version of a numeric cube, keyed by version number. Every DDv row
    ''' with the cube's name is indexed by version in icub, and a row of type above 4 makes the
    ''' method return Nothing. In-RAM versions (prot 0) that hold data are totalled by DoTotalClass
    ''' on the thread pool, one AutoResetEvent each. Versions with prot set are totalled
    ''' synchronously through RGT. Empty prot-0 versions add no entry.
    ''' </summary>
    Public Function DTBCubeVerify(ByVal oStm As oStmType, ByVal ThisCube As BoardSharedStructures.Cube) As BoardUtilities.GenericSerializableHashtable(Of Integer, Double)

        Dim verifyResults As New BoardUtilities.GenericSerializableHashtable(Of Integer, Double)

        Dim cub As String
        Dim cubTotalNam As String
        Dim i2x As Short
        Dim oc As Double
        ' Slots 0 to 256 are indexed by version number; a higher version number would raise an
        ' index error.
        Dim icub(256) As Short

        cub = Trim(ThisCube.Name)

        Dim nv1x As Short = 0

        For i1x As Short = 1 To oStm.oDtb.DDvNr
            If oStm.oDtb.DDv(i1x).nam = cub Then
                If oStm.oDtb.DDv(i1x).typ > 4 Then
                    ' -7 in nv1x marks a non-numeric cube. nv1x is reused as the loop counter
                    ' below only when it is not -7.
                    nv1x = -7
                    ' Non numeric cube
                    Exit For
                End If
                ' i2x ends as the highest version number found and bounds the loop below; version
                ' numbers that are missing leave icub at 0 and are skipped.
                If (i2x < oStm.oDtb.DDv(i1x).ver) Then
                    i2x = oStm.oDtb.DDv(i1x).ver
                End If
                icub(oStm.oDtb.DDv(i1x).ver) = i1x
            End If
        Next i1x

        If nv1x <> -7 Then

            '''''''''''''''''''''''''''''''''''''''''''''''''
            '   we assume all cubes from the same family
            '''''''''''''''''''''''''''''''''''''''''''''''''
            Dim eventObject As System.Threading.AutoResetEvent
            Dim eventList As New List(Of System.Threading.AutoResetEvent)()
            For nv1x = 1 To i2x

                oc = 0
                If icub(nv1x) > 0 Then
                    If oStm.oDtb.DDv(icub(nv1x)).prot = 0 Then
                        If oStm.oDtb.DDv(icub(nv1x)).IsEmpty = False Then
                            oStm.oDtb.DDv(icub(nv1x)).BAR5Load(oStm, False)

                            Dim ct As New THREADS2.DoTotalClass(oStm, cubTotalNam, icub(nv1x), verifyResults, nv1x)
                            eventObject = New System.Threading.AutoResetEvent(False)
                            eventList.Add(eventObject)
                            ' With MultiCore off, each job is awaited at once and its event is
                            ' removed, so WAIT_JOIN_HERE is handed only the events of jobs running
                            ' in parallel.
                            System.Threading.ThreadPool.QueueUserWorkItem(New System.Threading.WaitCallback(AddressOf ct.DoTotal), eventObject)
                            If BoardSharedStructures.ServerSettings.Default.MultiCore = False Then
                                eventObject.WaitOne()
                                eventObject.Dispose()
                                eventList.Remove(eventObject)
                                eventObject = Nothing
                            End If
                        End If
                    Else
                        oc = -7
                        ' VrbTotal is seeded with -7 before RdbMain, and whatever RdbMain leaves
                        ' there is stored for this version.
                        Dim RGT As New Lay_Rga2.RGT(oStm, New TYPES_Layout.LayPropsType, New Lay_Rga3.NEBtype, oStm.oDtb.DDv(icub(nv1x))) With
                        {
                            .SQLclear = False,
                            .VrbTotal = oc
                        }
                        RGT.RdbMain(Nothing)
                        oc = RGT.VrbTotal
                        verifyResults.Add(nv1x, oc)
                    End If
                End If
            Next nv1x

            WAIT_JOIN_HERE(eventList)

            Return verifyResults
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces or extends a cube's versions with the plan from CubeVersionsAutoDo. It does nothing
    ''' when the mode is None (unless Force is set), when the cube already has several versions, or
    ''' when its first version is not number 1. The existing first version is kept, and the plan's
    ''' first entry skipped, only when that version holds data, has no ProtocolIdx and Force is off.
    ''' Otherwise all versions are rebuilt from number 1, and a first version with a ProtocolIdx
    ''' keeps it.
    ''' </summary>
    Public Sub CubeVersionsAuto(oDtb As COMMON_TYPES_D.oDtbType, ByRef C As BoardSharedStructures.Cube, Vmode As BoardSharedStructures.CubeVersionsCreationMode, EidxSparse As List(Of Integer), Optional Force As Boolean = False)

        If Vmode = BoardSharedStructures.CubeVersionsCreationMode.None AndAlso Force = False Then Return
        If C.Version.Count > 1 Then Return '' Cube already segmented
        Dim oVer As BoardSharedStructures.CubeVersion = C.Version(0)

        If oVer.VersionNumber <> 1 Then Return  '' dynamic cubes
        Dim dicX As New Dictionary(Of Integer, Integer)
        For ndm As Integer = 0 To oVer.Dimensions.Count - 1
            Dim eidx As Integer = oVer.Dimensions(ndm).EntityIdx
            ' Maps each dimension's entity idx to that entity's xMax; EntityIdx 0 is ignored.
            ' Dictionary.Add throws if the same entity appears twice.
            If eidx <> 0 Then dicX.Add(eidx, oDtb.DDe(oDtb.EntTbl(eidx)).xMax)
        Next

        ' A non-zero ProtocolIdx sets IsRolap. Such a cube is rebuilt rather than extended, and
        ' its first planned version has no sparse dimension.
        Dim IsRolap As Boolean = (oVer.ProtocolIdx <> 0)
        Dim bx As Boolean = Not C.Version(0).IsEmpty AndAlso Not IsRolap AndAlso Not Force

        If Not bx Then
            C.Version.Clear()
        Else
            While C.Version.Count > 1
                C.Version.Remove(CShort(C.Version.Count - 1))
            End While
        End If

        Dim seq As List(Of List(Of BoardSharedStructures.Dimension)) = CubeVersionsAutoDo(dicX, IsRolap, Vmode, EidxSparse)
        Dim nvr As Short = 0

        For Each xx As List(Of BoardSharedStructures.Dimension) In seq
            ' With bx, the existing version 1 stands for the plan's first entry, so the new
            ' versions are numbered from 2.
            If bx And nvr = 0 Then
                nvr = 1 ''   1 properly excludes the first version!  
            Else
                Dim CubVer As New BoardSharedStructures.CubeVersion
                With CubVer
                    .Dimensions = xx
                    .InRAM = True
                    nvr += 1
                    .VersionNumber = nvr
                    .ProtocolIdx = 0
                    If IsRolap And nvr = 1 Then .ProtocolIdx = oVer.ProtocolIdx
                End With
                C.Version.Add(CubVer)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Plans the dimension lists for a cube's versions. The full list lx comes first: the time
    ''' entity (idx 10 or less), then the other entities from largest xMax to smallest. Depending on
    ''' the mode and on the number of non-time dimensions, copies of lx with some positions set to 0
    ''' are added. Zeros are dropped when the lists become Dimension objects, and sparsity is
    ''' decided per entity.
    ''' </summary>
    Private Function CubeVersionsAutoDo(dicX As Dictionary(Of Integer, Integer), IsRolap As Boolean, Vmode As BoardSharedStructures.CubeVersionsCreationMode, EidxSparse As List(Of Integer)) As List(Of List(Of BoardSharedStructures.Dimension))
        Dim eidxTIme As Integer
        Dim eidx As Integer
        Dim i1x As Integer

        Dim nrdx As Short = 0

        Dim seq As New List(Of List(Of BoardSharedStructures.Dimension))
        Dim szq As New List(Of List(Of Integer))


        '' Excluding Time we score all entites from SMAL to BIG
        Dim dicY As New List(Of Integer)
        For Each ee As Integer In dicX.Keys
            ' An idx of 10 or less is taken as time. If several appear, the last one seen wins,
            ' and the others are left out of every version.
            If ee <= 10 Then
                eidxTIme = ee
            Else
                dicY.Add(dicX(ee))
            End If
        Next
        dicY.Sort()

        Dim lx As New List(Of Integer)
        szq.Add(lx)
        '' Time always goes in the first position
        If eidxTIme > 0 Then lx.Add(eidxTIme)

        ' Walks the sizes from biggest down. For each size, the first key in dicX order with that
        ' xMax that is not yet placed is appended, which handles ties. Example: dicX {1:12,
        ' 20:100, 21:5000, 22:100} gives lx = [1, 21, 20, 22].
        For j As Integer = dicY.Count - 1 To 0 Step -1

            For Each ee As Integer In dicX.Keys
                If ee <= 10 Then Continue For
                If dicX(ee) = dicY(j) Then
                    If lx.Contains(ee) = False Then
                        lx.Add(ee)
                        Exit For
                    End If
                End If
            Next
        Next

        '' Count real dimensions
        For Each i1x In lx
            If i1x > 10 Then nrdx += 1
        Next
        Dim i2x As Short
        '' Time as it is can always go in the first position
        If lx(0) <= 10 Then i2x = 1 Else i2x = 0

        '' 19/06/2015 elaborate dimensions from contribution
        If lx(0) = 7 Then lx(0) = 1

        Dim j1x As New List(Of Short)

        ' One copy per non-time position, with that single position zeroed. Example: lx = [1, 21,
        ' 20, 22] with i2x 1 gives [1,21,20,0], [1,21,0,22] and [1,0,20,22].
        If Vmode = BoardSharedStructures.CubeVersionsCreationMode.BeforeLast2 AndAlso nrdx >= 2 Then
            If j1x.Contains(lx.Count - 1) = False Then j1x.Add(lx.Count - 1)

            For i1x = lx.Count - 1 To i2x Step -1
                Dim ls As New List(Of Integer)(lx)
                szq.Add(ls)
                ls(i1x) = 0
            Next
        End If

        ' With more than three non-time dimensions, one copy per pair of non-time positions, with
        ' both positions zeroed.
        If Vmode >= BoardSharedStructures.CubeVersionsCreationMode.BeforeLast2 AndAlso nrdx > 3 Then
            If j1x.Contains(lx.Count - 2) = False Then j1x.Add(lx.Count - 2)

            For i1x = lx.Count - 1 To i2x Step -1
                For j As Integer = i1x - 1 To i2x Step -1
                    If i1x <> j Then
                        Dim ls As New List(Of Integer)(lx)
                        szq.Add(ls)
                        ls(i1x) = 0
                        ls(j) = 0
                    End If
                Next
            Next
        End If
        ' One copy per pair of non-time positions that keeps that pair and zeroes every other
        ' non-time position. With lx = [1, 21, 20, 22] this gives [1,21,20,0], [1,21,0,22] and
        ' [1,0,20,22].
        If Vmode >= BoardSharedStructures.CubeVersionsCreationMode.BeforeLast3 AndAlso nrdx > 2 AndAlso j1x.Contains(3) = False Then
            j1x.Add(3)

            For i1x = i2x To lx.Count - 1
                For j As Integer = i1x + 1 To lx.Count - 1
                    If i1x <> j Then
                        Dim ls As New List(Of Integer)(lx)
                        For nws As Short = i2x To lx.Count - 1
                            If i1x <> nws And j <> nws Then
                                ls(nws) = 0
                            End If
                        Next
                        szq.Add(ls)
                    End If
                Next
            Next
        End If

        ' Applies only when no earlier rule added a copy: one copy per non-time position, keeping
        ' that entity alone beside time. Example: lx = [1, 21, 20] gives [1,21,0] and [1,0,20].
        If Vmode >= BoardSharedStructures.CubeVersionsCreationMode.AfterNone AndAlso szq.Count = 1 AndAlso lx.Count > 2 AndAlso nrdx > 1 AndAlso j1x.Contains(2) = False Then
            j1x.Add(2)

            For i1x = i2x To lx.Count - 1
                Dim ls As New List(Of Integer)(lx)
                For j As Integer = i2x To lx.Count - 1
                    If i1x <> j Then
                        ls(j) = 0
                    End If
                Next
                szq.Add(ls)
            Next
        End If
        ' szq(0) is lx itself, so only the full first list gets time 7 back; copies made after the
        ' switch to 1 keep 1.
        If eidxTIme = 7 Then szq(0)(0) = eidxTIme

        For isq As Short = 0 To szq.Count - 1
            Dim x As New List(Of BoardSharedStructures.Dimension)
            seq.Add(x)
            For Each eidx In szq(isq)
                If eidx > 0 Then
                    Dim OneDimension As New BoardSharedStructures.Dimension
                    OneDimension.EntityIdx = eidx
                    ' eidx <= 10 is tested first, so the time idx (possibly 1 after the switch
                    ' above, which need not be a key of dicX) never reaches the dicX lookup.
                    ' Entities with xMax under 10, and every dimension of the first list when
                    ' IsRolap, are non-sparse. Other entities are sparse when EidxSparse is
                    ' Nothing or lists them.
                    If eidx <= 10 OrElse dicX(eidx) < 10 OrElse (isq = 0 And IsRolap) Then
                        OneDimension.IsSparse = False
                    Else
                        If IsNothing(EidxSparse) Then OneDimension.IsSparse = True Else If EidxSparse.Contains(eidx) Then OneDimension.IsSparse = True Else OneDimension.IsSparse = False
                    End If
                    x.Add(OneDimension)
                End If
            Next
            Dim n As Short = 0
            For Each dd As BoardSharedStructures.Dimension In x
                If dd.IsSparse = True Then n += 1
            Next
            ' n is 1 here. A single sparse dimension is turned back, so a version has either no
            ' sparse dimension or at least two.
            If n > 0 And n < 2 Then
                For Each dd As BoardSharedStructures.Dimension In x
                    dd.IsSparse = False
                Next

            End If
        Next

        Return seq
    End Function


    ''' <summary>
    ''' Copies client groups into server groups, leaving out any idx listed in RemovedIdxList. Group
    ''' order is kept, and a group stays even when filtering leaves it empty.
    ''' </summary>
    Public Function WrapGroupsFromClient(ByVal DbGroups As List(Of BoardSharedStructures.DBManagement.DB_Group), Optional ByVal RemovedIdxList As List(Of Integer) = Nothing) As System.Collections.Generic.List(Of DD_Group(Of Integer))
        Dim res As New List(Of DD_Group(Of Integer))

        For Each gr In DbGroups
            Dim NewTreeDbGroup = New DD_Group(Of Integer)
            NewTreeDbGroup.Description = gr.Description
            For Each idx In gr.Items
                If IsNothing(RemovedIdxList) OrElse RemovedIdxList.Contains(idx) = False Then
                    NewTreeDbGroup.Items.Add(idx)
                End If
            Next
            res.Add(NewTreeDbGroup)
        Next

        Return res
    End Function

    ''' <summary>
    ''' Plain copy of server groups into client groups, with the same descriptions and item order.
    ''' </summary>
    Public Function WrapGroupsToClient(ByVal DDGroups As System.Collections.Generic.List(Of DD_Group(Of Integer))) As List(Of BoardSharedStructures.DBManagement.DB_Group)
        Dim res As New List(Of BoardSharedStructures.DBManagement.DB_Group)

        For Each gr In DDGroups
            Dim NewTreeDbGroup = New BoardSharedStructures.DBManagement.DB_Group
            NewTreeDbGroup.Description = gr.Description
            For Each idx In gr.Items
                NewTreeDbGroup.Items.Add(idx)
            Next
            res.Add(NewTreeDbGroup)
        Next

        Return res

    End Function

    ''' <summary>
    ''' Empties the database, or only its cubes, and then applies the page-size settings. Nothing is
    ''' rewritten after the clear unless the header was never read or its page settings differ from
    ''' the ones just computed. In that case the header is updated and saved, the database is
    ''' re-initialized, each cube gets the day or the general page values according to its time
    ''' frequency, and the dictionary is reset unless only DDv was reset.
    ''' </summary>
    Public Sub NetDtbClearAll(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal CubesOnly As Boolean, ByVal DbPageSize As BoardUtilities.PageSize, ByVal ResetJustDDv As Boolean, ByVal ResetMaxItemNr As Boolean)
        ' Azzera il database 
        BEng_DB.DTB_Svuota(oStm, CubesOnly, ResetJustDDv)
        If CubesOnly = True And ResetMaxItemNr Then BEng_DB.SetMaxItemNr(oStm, Nothing, True, True, 2)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        oStm.oDtb.h_FLD_NR = 2400
        ' The daily page count starts at 24 and is replaced only for Small, Medium and Large; any
        ' other PageSize keeps 24.
        oStm.oDtb.h_FLD_NR_DAY = 24

        Select Case DbPageSize
            Case BoardUtilities.PageSize.Small
                oStm.oDtb.h_FLD_NR_DAY = TYPES_DB.h_FLD_NR_DAY_SMALL
            Case BoardUtilities.PageSize.Medium
                oStm.oDtb.h_FLD_NR_DAY = TYPES_DB.h_FLD_NR_DAY_MEDIUM
            Case BoardUtilities.PageSize.Large
                oStm.oDtb.h_FLD_NR_DAY = TYPES_DB.h_FLD_NR_DAY_LARGE
        End Select
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''   Rielaborato dopo introduzione evento DayPage Save
        ''   Quando la giornata viene toccata si riazzera la cache
        If oStm.oDtb.BeXmlHDR.IdxRead = 0 OrElse
                (oStm.oDtb.BeXmlHDR.h_FLD_NR <> oStm.oDtb.h_FLD_NR OrElse oStm.oDtb.BeXmlHDR.h_FLD_NR_DAY <> oStm.oDtb.h_FLD_NR_DAY) Then
            oStm.oDtb.BeXmlHDR.h_FLD_NR = oStm.oDtb.h_FLD_NR
            oStm.oDtb.BeXmlHDR.h_FLD_NR_DAY = oStm.oDtb.h_FLD_NR_DAY
            ' IdxRead is set to 1, so a later call with the same settings skips this block.
            oStm.oDtb.BeXmlHDR.IdxRead = 1
            oStm.oDtb.Initialize(oStm, True)
            oStm.oDtb.BeDDheaderSerialize()

            For nd1y As Short = 1 To oStm.oDtb.DDvNr
                ' The _UB and _bytes values are copied after Initialize has run with the new
                ' h_FLD_NR values.
                If oStm.oDtb.DDv(nd1y).time = TimeFrequency.Day Then
                    oStm.oDtb.DDv(nd1y).h_FLD_NR = oStm.oDtb.h_FLD_NR_DAY
                    oStm.oDtb.DDv(nd1y).h_FLD_UB = oStm.oDtb.h_FLD_UB_DAY
                    oStm.oDtb.DDv(nd1y).h_FLD_NR_bytes = oStm.oDtb.h_FLD_NR_bytes_DAY
                    oStm.oDtb.DDv(nd1y).h_FLD_UB_bytes = oStm.oDtb.h_FLD_UB_bytes_DAY
                Else
                    oStm.oDtb.DDv(nd1y).h_FLD_NR = oStm.oDtb.h_FLD_NR
                    oStm.oDtb.DDv(nd1y).h_FLD_UB = oStm.oDtb.h_FLD_UB
                    oStm.oDtb.DDv(nd1y).h_FLD_NR_bytes = oStm.oDtb.h_FLD_NR_bytes
                    oStm.oDtb.DDv(nd1y).h_FLD_UB_bytes = oStm.oDtb.h_FLD_UB_bytes
                End If
            Next

            If ResetJustDDv = False Then BEng_DD.DD_Reset(oStm, False, True, True, False, False)
        End If

    End Sub

    ''' <summary>
    ''' Converts client rules to server rules, copying the groups and each rule's elements index by
    ''' index, with RulElement redimensioned to the source's upper bound. With CRul Nothing the If
    ''' is skipped and the function returns Nothing, the default for its type.
    ''' </summary>
    Public Function WrapRulesFromClient(ByVal CRul As BoardSharedStructures.RulesXmlList) As RulXmlList
        If IsNothing(CRul) = False Then
            Dim res As New RulXmlList

            Dim DbGroups As New List(Of DD_Group(Of Integer))

            For Each gr In CRul.Groups
                Dim NewTreeDbGroup = New DD_Group(Of Integer)
                NewTreeDbGroup.Description = gr.Description
                For Each idx In gr.Items
                    NewTreeDbGroup.Items.Add(idx)
                Next
                DbGroups.Add(NewTreeDbGroup)
            Next

            res.Groups = DbGroups

            For Each rule In CRul.Records
                Dim recRule As New RecordRul
                recRule.EntityIdx = rule.EntityIdx
                recRule.Title = rule.Title
                recRule.IsUserCreated = rule.IsUserCreated
                ReDim recRule.RulElement(UBound(rule.RuleElement))
                For r As Integer = 0 To UBound(rule.RuleElement)
                    recRule.RulElement(r).ElementIdx = rule.RuleElement(r).ElementIdx
                    recRule.RulElement(r).Formula = rule.RuleElement(r).Formula
                Next
                recRule.RulIdx = rule.RuleIdx
                res.Records.Add(recRule)
            Next
            Return res
        End If
    End Function

    ''' <summary>
    ''' Converts the given server rule list for the client, creating a new RuleElementType for each
    ''' element. It returns Nothing when the session database's BeXmlRules is Nothing or has no
    ''' records, whatever RulList holds.
    ''' </summary>
    Public Function WrapRulesToClient(oStm As COMMON_TYPES_NET.oStmType, ByVal RulList As RulXmlList) As BoardSharedStructures.RulesXmlList
        If IsNothing(oStm.oDtb.BeXmlRules) Then Return Nothing
        If oStm.oDtb.BeXmlRules.Records.Count = 0 Then Return Nothing
        Dim res As New BoardSharedStructures.RulesXmlList

        Dim DbGroups As New List(Of BoardSharedStructures.DBManagement.DB_Group)

        For Each gr In RulList.Groups
            Dim NewTreeDbGroup = New BoardSharedStructures.DBManagement.DB_Group
            NewTreeDbGroup.Description = gr.Description
            For Each idx In gr.Items
                NewTreeDbGroup.Items.Add(idx)
            Next
            DbGroups.Add(NewTreeDbGroup)
        Next

        res.Groups = DbGroups

        For Each rule In RulList.Records
            Dim recRule As New BoardSharedStructures.RecordRule
            recRule.EntityIdx = rule.EntityIdx
            recRule.Title = rule.Title
            recRule.IsUserCreated = rule.IsUserCreated
            ReDim recRule.RuleElement(UBound(rule.RulElement))
            For r As Integer = 0 To UBound(rule.RulElement)
                recRule.RuleElement(r) = New BoardSharedStructures.RuleElementType
                recRule.RuleElement(r).ElementIdx = rule.RulElement(r).ElementIdx
                recRule.RuleElement(r).Formula = rule.RulElement(r).Formula
            Next
            recRule.RuleIdx = rule.RulIdx
            res.Records.Add(recRule)
        Next
        Return res
    End Function

    '' Verifica la presenza di replicazioni che sono state rotte. Se una rottura viene scoperta, le entità coinvolte
    '' alla rotture perdono la proprietà Replicated o Derivated Entity

    Public Function CheckReplication(ByVal oDtb As COMMON_TYPES_D.oDtbType) As Boolean
        ' Checks original/replica links in the DDe array from ordinal 11 on. A link counts only
        ' when it is returned: the replica's idxOriginal must equal this entity's idx, or the
        ' original's idxReplicated must. Links that are not returned are zeroed, and the function
        ' returns True if any valid link remains. Example: idx 40 with idxReplicated 55, where
        ' entity 55 has idxOriginal 40, is a valid pair.
        Dim repDetected As Boolean = False

        For i1x As Short = 11 To oDtb.DDeNr
            If oDtb.DDe(i1x).idxReplicated > 0 Then
                Dim w1x As Short = oDtb.EntTbl(oDtb.DDe(i1x).idxReplicated)
                If oDtb.DDe(w1x).idxOriginal = oDtb.DDe(i1x).idx Then
                    repDetected = True
                Else
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    '' BROKEN REPLICATION
                    '' Remove replicated status from entity
                    oDtb.DDe(i1x).idxReplicated = 0
                End If
            End If
        Next

        For i1x As Short = 11 To oDtb.DDeNr
            If oDtb.DDe(i1x).idxOriginal > 0 Then
                Dim w1x As Short = oDtb.EntTbl(oDtb.DDe(i1x).idxOriginal)
                If oDtb.DDe(w1x).idxReplicated = oDtb.DDe(i1x).idx Then
                    repDetected = True
                Else
                    '' BROKEN REPLICATION
                    '' Remove replicated status from entity
                    oDtb.DDe(i1x).idxOriginal = 0
                End If
            End If
        Next
        Return repDetected
    End Function

    ''' <summary>
    ''' Works on the BeXmlDDe records instead of the array and only checks that the linked idx
    ''' exists among them, not that the link is returned. Dangling idxReplicated or idxOriginal
    ''' values are set to 0. Returns False at once when HasReplication is off, otherwise True if any
    ''' link points to an existing record.
    ''' </summary>
    Public Function CheckReplication(ByVal oStm As oStmType) As Boolean
        If oStm.oDtb.HasReplication = False Then Return False
        Dim exists As Boolean, replic As Boolean = False
        For Each rD As RecordDDe In oStm.oDtb.BeXmlDDe.Records
            If rD.idxReplicated > 0 Then
                exists = False
                For Each rDx As RecordDDe In oStm.oDtb.BeXmlDDe.Records
                    If rDx.idx = rD.idxReplicated Then
                        exists = True : replic = True
                        Exit For
                    End If
                Next
                If exists = False Then rD.idxReplicated = 0
            End If
            If rD.idxOriginal > 0 Then
                exists = False
                For Each rDx As RecordDDe In oStm.oDtb.BeXmlDDe.Records
                    If rDx.idx = rD.idxOriginal Then
                        exists = True : replic = True
                    End If
                Next
                If exists = False Then rD.idxOriginal = 0
            End If
        Next
        Return replic
    End Function

    ''' <summary>
    ''' Appends a complete DDe entry, lets BeMaintain_DDe define it, and stores the returned idx
    ''' both in the entry and as the result. As in the creation branch of DTBEntitiesDefinitionSet,
    ''' DDeNr is raised only after define, and EntTblSet then runs with the new count.
    ''' </summary>
    Public Function DTBaddEntity(oStm As COMMON_TYPES_NET.oStmType, NewDDe As TYPES_DB.DDeType) As Integer

        BEng_Utils.DtbLogSet(oStm, "ED", "Entity Defined", False, Trim(NewDDe.est))

        ReDim Preserve oStm.oDtb.DDe(oStm.oDtb.DDeNr + 1)

        oStm.oDtb.DDe(oStm.oDtb.DDeNr + 1) = NewDDe

        oStm.oDtb.DDe(oStm.oDtb.DDeNr + 1).idx = BeMaintain_DDe(oStm, "define", oStm.oDtb.DDeNr + 1)

        DTBaddEntity = oStm.oDtb.DDe(oStm.oDtb.DDeNr + 1).idx

        oStm.oDtb.DDeNr += 1
        BEng_DD.EntTblSet(oStm)

    End Function

    ''' <summary>
    ''' Renames one element's description. A blank description returns an empty response with DtbStr
    ''' KK, with no reset or finalization. Otherwise the text is cut to the entity's description
    ''' width, the element is found by idx, and it is renamed only if its right-trimmed description
    ''' differs. Errors jump to Errore and set DtbStr KO. Both paths reach Fine, which resets the
    ''' entity with DD_ResetE1 and returns the changes since the client's cache version.
    ''' </summary>
    <SoftKill>
    Public Function ATOElementDescriptionSave(oStm As oStmType, Request As BoardSharedStructures.ClientRequest,
                                               EntityIdx As Integer, ElementIdx As Integer,
                                               ElementDescription As String) As BoardSharedStructures.ServerResponse

        Dim updateReplication As Boolean
        Dim ServerResult As New BoardSharedStructures.ServerResponse
        Dim changed, chg As String, Fld As String
        Dim i1x As Integer
        On Error GoTo Errore

        If String.IsNullOrEmpty(ElementDescription) Then
            BEng_DB.DtbStr = "KK"
            Return ServerResult
        End If

        Dim EntityOrdinal As Short = oStm.oDtb.EntTbl(EntityIdx)
        BEng_DD.ENTindex(oStm, EntityOrdinal)
        'INPUT PARAMETERS 
        i1x = ElementIdx
        Fld = ElementDescription
        ' Example: with wde 20 the first 20 characters are kept; the comparison below then ignores
        ' trailing spaces.
        Fld = Left(Fld, oStm.oDtb.DDe(EntityOrdinal).wde)

        oStm.SessionDTB.oEnt(EntityOrdinal).Index = TYPES_DB.ENTindexEnum.idx
        oStm.oDtb.ENT(EntityOrdinal).BIdxSeek(oStm, i1x)

        If Not oStm.SessionDTB.oEnt(EntityOrdinal).NoMatch Then
            If Not String.IsNullOrEmpty(Trim(Fld)) Then
                changed = RTrim(oStm.oDtb.ENT(EntityOrdinal).B_DescGet(oStm,
                                                                False))
                chg = RTrim(Fld)

                If changed <> chg Then
                    ' An entity with srt 2 passes updateReplication True to DD_ResetE1 once a
                    ' description has changed.
                    If oStm.oDtb.DDe(EntityOrdinal).srt = 2 Then updateReplication = True
                    oStm.oDtb.ENT(EntityOrdinal).BRenameDes(oStm, i1x, changed, chg)
                    oStm.oDtb.ENT(EntityOrdinal).BIdxSeek(oStm, i1x)
                End If
            End If
        End If

        ' The log entry is written even when no element matched or nothing changed.
        BEng_Utils.DtbLogSet(oStm, "EM", "Entity Modified", False, Trim(oStm.oDtb.DDe(EntityOrdinal).est))
        BEng_DB.DtbStr = "OK"
        GoTo Fine

Errore:
        On Error Resume Next
        Err.Clear()
        BEng_DB.DtbStr = "KO"

Fine:
        On Error Resume Next
        BEng_DD.DD_ResetE1(oStm, EntityIdx, updateReplication)

        ServerResult.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
        Z_Users.ServerResponseFinalize(ServerResult, oStm.oUsr)
        Return ServerResult
    End Function

    ''' <summary>
    ''' Inserts or updates an element and any nested aggregated elements, then links them through
    ''' existing entity relations. The tree is flattened parent first. Unless the request is
    ''' auto-incremental, every new element's code is checked first, and a code that already exists
    ''' aborts before anything is written. Each element is then inserted, taking its new idx from
    ''' BCodMerge, or renamed if AllowDescEditing is set, and its idx is written back into the
    ''' element.
    ''' </summary>
    Public Function ATOElementSave(oStm As oStmType,
                                   Request As BoardSharedStructures.ClientRequest,
                                   ElementParams As BoardSharedStructures.ATONewElement) As BoardSharedStructures.NewElementIdxServerResponse

        Dim issue_notation As Boolean
        Dim offset As Short
        Dim ServerResult As New BoardSharedStructures.NewElementIdxServerResponse

        Dim EntityOrdinal As Short
        Dim IDX As Integer
        Dim ValueString As String, DescriptionString As String
        Dim changed, chg As String
        Dim multipleSelection As Boolean = False
        Dim cod_key As Short
        On Error GoTo Errore

        Dim elements As New List(Of Elem)
        ATOGetElems(ElementParams, elements)

        BEng_DD.EntTblSet(oStm)

        If ElementParams.AutoIncremental = False Then
            For Each element In elements
                IDX = element.ThisElement.Idx
                ' A negative idx is treated as new, the same as 0.
                If IDX < 0 Then IDX = 0
                If IDX = 0 Then
                    EntityOrdinal = oStm.oDtb.EntTbl(element.EntityIdx)

                    oStm.SessionDTB.oEnt(EntityOrdinal).Index = TYPES_DB.ENTindexEnum.cod
                    ValueString = element.ThisElement.Code
                    cod_key = 0
                    oStm.oDtb.ENT(EntityOrdinal).BCodSeekIdx(oStm, ValueString, cod_key)

                    If oStm.SessionDTB.oEnt(EntityOrdinal).NoMatch = False Then
                        ' Any code match aborts through Errore with DtbStr KO; since this check
                        ' runs before the insert loop, no element of the batch has been inserted
                        ' yet.
                        Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.IDX_holding_the_KEY)
                    End If
                    IDX = oStm.SessionDTB.oEnt(EntityOrdinal).Sidx
                End If
            Next
        End If
        For Each element In elements
            EntityOrdinal = oStm.oDtb.EntTbl(element.EntityIdx)
            BEng_DD.ENTindex(oStm, EntityOrdinal)
            ' INPUT PARAMETERS
            IDX = element.ThisElement.Idx
            If IDX < 0 Then IDX = 0

            ValueString = element.ThisElement.Code
            DescriptionString = RTrim(element.ThisElement.Description)

            If IDX = 0 Then 'insert
                If element.AutoIncremental = True Then
                    ' Example: IdxMax 41 and wco 5 give IDX 42 and code 00042. A blank description
                    ' becomes today's date as yyyy-MM-dd.
                    IDX = oStm.oDtb.ENT(EntityOrdinal).IdxMax + 1
                    ValueString = Format(IDX, New String("0"c, oStm.oDtb.DDe(EntityOrdinal).wco))

                    If String.IsNullOrEmpty(Trim(DescriptionString)) Then DescriptionString = Format(Now, "yyyy-MM-dd")
                End If

                oStm.oDtb.ENT(EntityOrdinal).BCodMerge(oStm, ValueString, True, issue_notation, DescriptionString, True, True, True, multipleSelection, element.ResetOrderBy, False, False, False, 0)
                ' The new idx is read from the session's Sidx after BCodMerge.
                IDX = oStm.SessionDTB.oEnt(EntityOrdinal).Sidx

            ElseIf ElementParams.AllowDescEditing Then
                ' updating
                oStm.SessionDTB.oEnt(EntityOrdinal).Index = TYPES_DB.ENTindexEnum.idx
                oStm.oDtb.ENT(EntityOrdinal).BIdxSeek(oStm, IDX)

                If oStm.SessionDTB.oEnt(EntityOrdinal).NoMatch = False Then
                    If Not String.IsNullOrEmpty(Trim(DescriptionString)) Then
                        changed = RTrim(oStm.oDtb.ENT(EntityOrdinal).B_DescGet(oStm, False))
                        chg = RTrim(DescriptionString)
                        If changed <> chg Then
                            ' As in ATOElementDescriptionSave, srt 2 sets ResetOrderBy, which is
                            ' applied in Fine.
                            If oStm.oDtb.DDe(EntityOrdinal).srt = 2 Then element.ResetOrderBy = True
                            oStm.oDtb.ENT(EntityOrdinal).BRenameDes(oStm, IDX, changed, chg)
                            oStm.oDtb.ENT(EntityOrdinal).BIdxSeek(oStm, IDX)
                        End If
                    End If
                End If
            End If

            ' elements holds the root first, so the root's idx is returned unless it resolved to
            ' 0.
            If ServerResult.NewElementIdx = 0 Then ServerResult.NewElementIdx = IDX ' take the first & active idx

            oStm.SessionDTB.oEnt(EntityOrdinal).Index = TYPES_DB.ENTindexEnum.idx

            oStm.oDtb.ENT(EntityOrdinal).BIdxSeek(oStm, IDX)
            element.ThisElement.Idx = IDX

            ' Each element's entity is reset with DD_ResetE2 and its definition rewritten with
            ' edit, one element after another.
            BEng_DD.DD_ResetE2(oStm, EntityOrdinal)

            BEng_DB.BeMaintain_DDe(oStm, "edit", EntityOrdinal)
            BEng_Utils.DtbLogSet(oStm, "EM", "Entity Modified", False, Trim(oStm.oDtb.DDe(EntityOrdinal).est))

        Next

        Dim repUpdate As New BoardUtilities.GenericSerializableHashtable(Of Integer, Integer)
        '' Stabilisco la relazione solo se ho fatto almeno una transizione con successo
        For i2y = elements.Count - 1 To 0 Step -1
            For i1y = elements.Count - 1 To 0 Step -1
                For i4y As Int16 = 1 To oStm.oDtb.DDrNr

                    If oStm.oDtb.DDr(i4y).idxl =
                        elements(i2y).EntityIdx And oStm.oDtb.DDr(i4y).idxm =
                        elements(i1y).EntityIdx Then

                        repUpdate.Clear()
                        repUpdate.Add(elements(i2y).ThisElement.Idx, elements(i1y).ThisElement.Idx)
                        If BEng_DB.BDB_RelSav(oStm, elements(i2y).EntityIdx, elements(i1y).EntityIdx, repUpdate) = False Then
                            Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.IMPLICIT_RELATION_MISSING)
                        End If

                        'Replicate yesterday relations 
                        Dim ww As Short = oStm.oDtb.EntTbl(elements(i1y).EntityIdx)

                        ''''''''''''''''''''''''''''''''''''''''''''''''''''
                        For i5y As Int16 = 1 To oStm.oDtb.DDrNr
                            ' offset becomes the largest offs among relations leaving i1y's
                            ' entity. It is declared once and is not reset between pairs.
                            If oStm.oDtb.DDr(i5y).idxl = elements(i1y).EntityIdx Then
                                If offset < oStm.oDtb.DDr(i5y).offs Then offset = oStm.oDtb.DDr(i5y).offs
                            End If
                        Next
                        ''''''''''''''''''''''''''''''''''''''''''''''''''''

                        For j As Short = 4 To offset
                            ' For offsets from 4 up to offset, each relation of i1y's entity
                            ' stored at that offset is carried over to i2y. The value B_RelMoreGet
                            ' returns for offset j on ww's entity is saved as i2y's link to the
                            ' same target entity, when i2y's entity has a relation to that target.
                            For i5y As Int16 = 1 To oStm.oDtb.DDrNr
                                If oStm.oDtb.DDr(i5y).idxl = elements(i1y).EntityIdx And oStm.oDtb.DDr(i5y).offs = j Then
                                    Dim njj = oStm.oDtb.ENT(ww).B_RelMoreGet(oStm, j)
                                    For lk1 As Int16 = 1 To oStm.oDtb.DDrNr
                                        If oStm.oDtb.DDr(lk1).idxl = elements(i2y).EntityIdx And oStm.oDtb.DDr(lk1).idxm = oStm.oDtb.DDr(i5y).idxm Then
                                            repUpdate.Clear()
                                            repUpdate.Add(elements(i2y).ThisElement.Idx, njj)
                                            If BEng_DB.BDB_RelSav(oStm, elements(i2y).EntityIdx, oStm.oDtb.DDr(lk1).idxm, repUpdate) = False Then
                                                Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.IMPLICIT_RELATION_MISSING)
                                            End If
                                        End If
                                    Next lk1
                                End If
                            Next i5y
                        Next j

                        Exit For
                    End If

                Next
            Next
        Next


        For Each element In elements
            IDX = element.ThisElement.Idx
            EntityOrdinal = oStm.oDtb.EntTbl(element.EntityIdx)
        Next

        BEng_DB.DtbStr = "OK"
        GoTo Fine

Errore:
        On Error Resume Next
        Err.Clear()
        BEng_DB.DtbStr = "KO"

Fine:
        On Error Resume Next
        ' Fine runs after success and after errors alike, so elements not reached before an error
        ' are still reset. With replication on, entities that have a replica get ResetOrderBy, and
        ' each element's entity is reset by DD_ResetE1.
        For Each element In elements
            EntityOrdinal = oStm.oDtb.EntTbl(element.EntityIdx)

            If oStm.oDtb.HasReplication Then
                If oStm.oDtb.DDe(EntityOrdinal).idxReplicated <> 0 Then element.ResetOrderBy = True
            End If
            BEng_DD.DD_ResetE1(oStm, element.EntityIdx, element.ResetOrderBy)
        Next

        ServerResult.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
        Z_Users.ServerResponseFinalize(ServerResult, oStm.oUsr)
        Return ServerResult
    End Function

    Private Sub ATOGetElems(ByRef e As BoardSharedStructures.ATONewElement, ByRef list As List(Of Elem))
        ' Depth first, with each parent before its MoreAggElements, so index 0 is always the top
        ' element, and each node keeps its own AutoIncremental flag.
        list.Add(New Elem(e.ThisElement, e.EntityIdx, e.AutoIncremental))
        For Each ee As BoardSharedStructures.ATONewElement In e.MoreAggElements
            ATOGetElems(ee, list)
        Next
    End Sub


#Region "Expressions"

    ''' <summary>
    ''' One flattened element together with its entity idx. ResetOrderBy starts False and is raised
    ''' during the save for entities that are passed True to DD_ResetE1 in Fine.
    ''' </summary>
    Private Class Elem
        Public ThisElement As BoardSharedStructures.Element
        Public EntityIdx As Integer
        Public ResetOrderBy As Boolean
        Public AutoIncremental As Boolean
        Public Sub New(e As BoardSharedStructures.Element, x As Integer, _AutoIncremental As Boolean)
            ThisElement = e
            EntityIdx = x
            ResetOrderBy = False
            AutoIncremental = _AutoIncremental
        End Sub
    End Class

    ''' <summary>
    ''' Removes the named expressions that exist and ignores the rest; unlike CubeDeleteCore, it
    ''' does not follow expressions that use them. Only when something was removed are the
    ''' expression file rewritten, the dictionary reset and the changes attached. The response is
    ''' finalized either way.
    ''' </summary>
    Public Function ExpressionDelete(oStm As oStmType, Request As BoardSharedStructures.ClientRequest, ExpNames As List(Of String)) As BoardSharedStructures.ServerResponse

        Dim res As New BoardSharedStructures.ServerResponse

        Dim ExpRemoved As Boolean = False
        For Each expName In ExpNames
            If oStm.oDtb.ExpressionsList.ContainsKey(expName) = True Then
                ExpRemoved = True
                oStm.oDtb.ExpressionsList.Remove(expName)
            End If
        Next
        If ExpRemoved = True Then
            BoardUtilities.SerializationHelper.SerializeToBinaryFile(oStm.oDtb.ExpressionsList, oStm.oDtb.pathDTB + "\Tools\Expressions.dat")


            BEng_DD.DD_Reset(oStm, True, False, True, False, False)
            res.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
        End If
        Z_Users.ServerResponseFinalize(res, oStm.oUsr)
        Return res
    End Function

    ''' <summary>
    ''' Saves an expression built from client layout blocks, named by the label of block
    ''' ExpressionBlockID. A blank label returns Nothing. A label equal to any cube's description
    ''' aborts with FORMULA_CUBE_EXISTS. A label equal to an existing expression's description
    ''' updates that expression; otherwise a new one is created. The blocks are translated in
    ''' position order, the reference cube is taken from the first block, the list is saved, the
    ''' dictionary reset and the expression put in the Expressions group.
    ''' </summary>
    Public Function ExpressionSave(oStm As oStmType, Request As BoardSharedStructures.ClientRequest, clientBlocks As SortedList(Of Guid, BoardSharedStructures.Block), ExpressionBlockID As Guid) As BoardSharedStructures.ServerResponse

        Dim res As New BoardSharedStructures.ServerResponse


        ''Update the expressions from the definition layout   
        Dim exp As BEng.TYPES_DB.ExpType = Nothing

        Dim expDescription As String
        Dim i1 As Integer
        Dim oAlgorithmBlock As BoardSharedStructures.AlgorithmBlock = clientBlocks(ExpressionBlockID)

        expDescription = Trim(oAlgorithmBlock.Label)

        If String.IsNullOrEmpty(expDescription) = False Then

            For Each k As Integer In oStm.oDtb.HDDv.Keys
                ' Case-insensitive match on the trimmed description of each cube's first version.
                If Trim((oStm.oDtb.HDDv(k)(0).est.ToUpper)) = Trim(expDescription.ToUpper) Then
                    Throw New BoardSharedStructures.BoardServerException(BoardSharedStructures.BoardErrorCodes.FORMULA_CUBE_EXISTS)
                End If
            Next

            For Each expFind As BEng.TYPES_DB.ExpType In oStm.oDtb.ExpressionsList.Values
                ' The stored description is trimmed and the label is already trimmed; the
                ' comparison ignores case.
                If Trim(expFind.est).ToLower = expDescription.ToLower Then
                    exp = expFind
                    Exit For
                End If
            Next

            If IsNothing(exp) = True Then
                NetTransport.DbManagerLog(oStm, NetTransport.TRPDbChangesEnum.Expressions)

                exp = New BEng.TYPES_DB.ExpType
                ' The header counter is raised and saved at once, so every new expression uses up
                ' a counter value even when the name search below picks another number.
                oStm.oDtb.BeXmlHDR.IdxExpression = oStm.oDtb.BeXmlHDR.IdxExpression + 1
                oStm.oDtb.BeDDheaderSerialize()

                i1 = oStm.oDtb.BeXmlHDR.IdxExpression
                ' Example: counter 12 gives idx 100012 and name E012.
                exp.idx = i1 + 100000
                exp.nam = "E" + Format(i1, "000")

                ' The name becomes the lowest unused one from E001 to E999; e.g. with E001, E002
                ' and E004 taken it is E003. With all 999 taken, the counter-based name stays.
                For i1 = 1 To 999
                    Dim expFind As Boolean = False
                    For Each expL As BEng.TYPES_DB.ExpType In oStm.oDtb.ExpressionsList.Values
                        If expL.nam = "E" + Format(i1, "000") Then
                            expFind = True
                            Exit For
                        End If
                    Next
                    If expFind = False Then
                        exp.nam = "E" + Format(i1, "000")
                        Exit For
                    End If
                Next

            End If

            ' The untrimmed label is stored as the description.
            exp.est = oAlgorithmBlock.Label

            exp.BlockNr = clientBlocks.Count

            ' Block is 1-based; slot 0 stays empty.
            ReDim exp.Block(clientBlocks.Count)

            For i1 = 1 To clientBlocks.Count
                For Each block In clientBlocks.Values
                    ' Slot i1 gets the client block whose Position is i1 - 1, so positions 0 to
                    ' n-1 fill slots 1 to n; a block whose position lies outside that range is not
                    ' stored.
                    If block.Position = i1 - 1 Then

                        exp.Block(i1) = NetInterface.TranslateLayoutBlock(oStm, block, Nothing)
                        If block.ID = ExpressionBlockID Then
                            exp.BlockExpPos = i1
                            ' AlgTyp 0 gives typ 2, 1 or 3 give 5, and 2 gives 7; other values
                            ' leave typ unchanged.
                            Select Case exp.Block(i1).AlgTyp
                                Case 0
                                    exp.typ = 2
                                Case 1, 3
                                    exp.typ = 5
                                Case 2
                                    exp.typ = 7
                            End Select
                        End If
                    End If
                Next
            Next

            Dim DDv As TYPES_DB.DDvType
            ' The first block decides the reference cube. An E name uses GetBiggestDDvByIdx on the
            ' referenced expression's CubeRifIdx, and any other name uses GetBiggestDDvByNam. Time
            ' and dimensions are taken from that cube, the dimensions as a clone.
            If exp.Block(1).nam.StartsWith("E") Then
                DDv = oStm.oDtb.DDv(BEng_DD.GetBiggestDDvByIdx(oStm.oDtb, oStm.oDtb.ExpressionsList(exp.Block(1).nam).CubeRifIdx).First)
            Else
                DDv = oStm.oDtb.DDv(BEng_DD.GetBiggestDDvByNam(oStm.oDtb, exp.Block(1).nam))
            End If

            exp.CubeRifIdx = DDv.idx
            exp.time = DDv.time
            exp.Dims = BoardUtilities.Cloner.Clone(Of TYPES_DB.DDvTypeDims)(DDv.Dims)

            ' AddOrReplace keeps one entry per name, so an update replaces the earlier expression.
            oStm.oDtb.ExpressionsList.AddOrReplace(exp.nam, exp)
            Z_Users.MkFolder(oStm.oDtb.pathDTB + "\Tools", False)

            BoardUtilities.SerializationHelper.SerializeToBinaryFile(oStm.oDtb.ExpressionsList, oStm.oDtb.pathDTB + "\Tools\Expressions.dat")

            BEng_DD.DD_Reset(oStm, True, False, True, False, False)

            SKE_FastTrack.SetMyDDvGroup(oStm.oDtb, "Expressions", exp.idx)
            oStm.oDtb.BeXmlDDSave(True)
            oStm.oDtb.DD.CubeGroups = WrapGroupsToClient(oStm.oDtb.BeXmlDDv.Groups)

            res.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
            Z_Users.ServerResponseFinalize(res, oStm.oUsr)
            Return res
        End If
        Return Nothing

    End Function

#End Region


    ''' <summary>
    ''' Converts the client time settings and applies them to the session database, with the third
    ''' argument False.
    ''' </summary>
    Public Sub DTBTimeSet(oStm As oStmType, Request As BoardSharedStructures.ClientRequest, DbTime As BoardSharedStructures.DBManagement.DBManager_TimeProperties)
        Dim DbTimeT As New DtbTimePropertiesClass

        DbTimeT = WrapTimeCS(DbTime)

        BDB_TimeSet(oStm, DbTimeT, False)

    End Sub

    ''' <summary>
    ''' Starts a new database under DbNam, unloading a loaded one of that name first. The new
    ''' oDtbType goes to oStmMain, which also receives the time settings with bimonth forced off.
    ''' oStm only gets a fresh session with the PITAGORA profile and session entities 1 to 10.
    ''' </summary>
    Public Sub DTBCreateNew(oStm As oStmType, DbNam As String, DbTime As BoardSharedStructures.DBManagement.DBManager_TimeProperties)

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ''   La seguente funzione è una variante della Dtb_New nella DB_Management
        If DTBs.ContainsKey(DbNam) Then
            DTBUnload(DbNam, True)
        End If


        Dim DbTimeT As New DtbTimePropertiesClass

        DbTimeT = WrapTimeCS(DbTime)
        DbTimeT.ActiveBimonth = False

        Dim newDb As New COMMON_TYPES_D.oDtbType
        oStmMain.oDtb = newDb
        SetDbNam(oStmMain, DbNam, String.Empty)

        oStm.SessionDTB = New TYPES_DB.clsSessionDTB

        oStm.SessionDTB.oSct.Profile = BEng_Security.PITAGORA
        ReDim oStm.SessionDTB.oEnt(10)
        Dim i1 As Short
        For i1 = 1 To 10
            oStm.SessionDTB.oEnt(i1) = New clsSessionENT(i1)
        Next
        BDB_TimeSet(oStmMain, DbTimeT, True)
    End Sub

    ''' <summary>
    ''' Clears the DB infrastructure files
    ''' </summary>
    ''' <param name="DbNam">name of the database to be cleared</param>
    ''' <remarks></remarks>
    Public Sub DTBkill(DbNam As String)
        ' Errors are ignored throughout. The database is unloaded if loaded, and its folders are
        ' removed only when DbName resolves inside the Database folder; the Vectors subfolder goes
        ' before the database folder.
        On Error Resume Next
        If DTBs.ContainsKey(DbNam) Then
            DTBUnload(DbNam, True)
        End If

        Dim dbFolder As String = BEng_DB.pathBASE + "\Database\" + DbNam + ".hbmp"
        Dim isInside As Boolean = IsPathInsideFolder(BEng_DB.pathBASE + "\Database", dbFolder)
        If isInside = False Then Exit Sub

        Z_Users.RmFolder(BEng_DB.pathBASE + "\Database\" + DbNam + ".hbmp\Vectors")
        Z_Users.RmFolder(BEng_DB.pathBASE + "\Database\" + DbNam + ".hbmp")

    End Sub

    ''' <summary>
    ''' Both paths are made absolute, which resolves .. segments, and the base gets a trailing
    ''' separator so that a sibling such as Database2 does not pass for Database. The comparison
    ''' ignores case. The base folder itself does not count as inside, and any path GetFullPath
    ''' rejects gives False. Example: a DbName of ..\x resolves to a folder next to Database and
    ''' fails.
    ''' </summary>
    Private Function IsPathInsideFolder(ByVal baseFolder As String, ByVal filePath As String) As Boolean
        Try
            Dim fullBase As String = System.IO.Path.GetFullPath(baseFolder)
            If Not fullBase.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then fullBase += System.IO.Path.DirectorySeparatorChar
            Dim fullPath As String = System.IO.Path.GetFullPath(filePath)
            Return fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Tells whether ElementCode already belongs to a different element of the entity. Finding the
    ''' code on ElementIdx itself counts as not existing, so an element may keep its own code. An
    ''' unknown entity or a blank code returns False without calling ENTindex.
    ''' </summary>
    Public Function DtbCodeExists(oStm As oStmType, EntityIdx As Integer, ElementIdx As Integer, ElementCode As String) As Boolean
        Dim bExists As Boolean

        Dim i1x As Integer = oStm.oDtb.EntTbl(EntityIdx)
        If i1x <> 0 Then

            oStm.SessionDTB.oEnt(i1x).Index = TYPES_DB.ENTindexEnum.cod
            ElementCode = RTrim(ElementCode)
            If ElementCode <> String.Empty Then

                Dim cod_key As Short = 0
                oStm.oDtb.ENT(i1x).BCodSeekIdx(oStm, ElementCode, cod_key)

                If oStm.SessionDTB.oEnt(i1x).NoMatch = True Then
                    bExists = False
                Else
                    If oStm.SessionDTB.oEnt(i1x).Sidx = ElementIdx Then
                        bExists = False
                    Else
                        bExists = True
                    End If
                End If

                ' ENTindex runs after the seek on the code index, before returning.
                BEng_DD.ENTindex(oStm, i1x)
                Return bExists
            End If
        End If
    End Function

    ''' <summary>
    ''' Unloads the databasesss currently loaded in memory
    ''' </summary>
    ''' <param name="DbName">name of the database to be unloaded</param>
    ''' <param name="CurrentDbOnly">if True, only the instance DbName will be unloaded from memory, while other databases (loaded by other clients) will not be influenced. If False, all databases will be unloaded from memoty</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DTBUnload(DbName As String, Optional CurrentDbOnly As Boolean = True) As Boolean


        If DTBs.Count = 0 Then
            '' This situation can happen if there are other calls listed before the close instruction which userlogoff handles
            '' Some other call, maybe a synch save, is occuring after from the thread running the BROKEN PIPE exception in CommunicationLayer
            '' So, after the other call have been completed, the call to the closure function appears. 
            '' Nothing to close, let's return back
            Return False
        End If

        If CurrentDbOnly Then
            If String.IsNullOrEmpty(DbName) = True OrElse DTBs.ContainsKey(DbName) = False Then Return False

        End If

        Dim unloaded As Boolean = False

        Dim loadedDBs As New List(Of String)()
        ' The names are copied first because entries are removed from DTBs inside the loop.
        If CurrentDbOnly Then
            loadedDBs.Add(DbName)
        Else
            For Each loadedDb As String In DTBs.Keys()
                loadedDBs.Add(loadedDb)
            Next
        End If

        Try
            unloaded = True

            For Each Dtbnam1h As String In loadedDBs
                ' Names starting with ~ are skipped and stay loaded; they do not change the
                ' result.
                If Dtbnam1h.ToLower.StartsWith("~") Then Continue For

                Try
                    Try
                        ' Stopping the saver may fail, e.g. when none is set; that is ignored and
                        ' the final saves still run.
                        DTBs(Dtbnam1h).BAR5saver.Stop()
                        DTBs(Dtbnam1h).BAR5saver = Nothing
                    Catch ex As Exception

                    End Try

                    ' Booked entity and cube data are saved before the references are dropped.
                    DTBs(Dtbnam1h).ENT5bookedSaveDTB(True)
                    DTBs(Dtbnam1h).BAR5bookedSaveDTB(True)

                    DTBs(Dtbnam1h).ENT = Nothing
                    DTBs(Dtbnam1h).DDv.Clear()
                    DTBs(Dtbnam1h).DDv = Nothing

                    DTBs(Dtbnam1h) = Nothing

                Catch ex As Exception
                    unloaded = False
                Finally

                    Try
                        ' The entry is removed whatever happened above. A failure of the final
                        ' save above, here, or outside the loop makes the result False.
                        DTBs.Remove(Dtbnam1h)
                    Catch ex As Exception
                        unloaded = False
                    End Try

                End Try


            Next

        Catch ex As Exception
            unloaded = False
        Finally
            ' The collector is forced only when every unload succeeded.
            If unloaded = True Then
                Try
                    GC.Collect()
                    GC.Collect()
                    GC.Collect()
                    GC.Collect()


                Catch ex As Exception

                End Try
            End If
        End Try

        Return unloaded

    End Function

    ''' <summary>
    ''' Describes each sparsity: its id as S plus three digits, its extended name, the entities in
    ''' it, the cube versions using it and a fill percentage. The entity list comes from nam, read
    ''' as 4-character entity names. s is IdxMax as a percentage of the product of the entities'
    ''' item counts. Example: entities with 200 and 50 items give m = 10000, and IdxMax 1500 gives s
    ''' = 15.
    ''' </summary>
    Public Function DTBSparsityLoad(ByVal oDtb As COMMON_TYPES_D.oDtbType) As List(Of BoardSharedStructures.Sparsity)
        Dim lst As New List(Of BoardSharedStructures.Sparsity)

        Dim i1x As Integer, i2x As Integer, w1x As Integer, w2x As Integer
        Dim w4x As String, w5x As String

        Dim wf As String, m As Double, s As Double
        Dim sparseMode As BoardUtilities.SparseModeEnum
        ' Nothing assigns the enum's default value, which every entry gets.
        sparseMode = Nothing

        For i1x = 1 To oDtb.DDjNr
            w4x = "S" + Format(oDtb.DDj(i1x).idx, "000")
            w5x = GetCnjExtendedName(oDtb, i1x)
            wf = Trim(oDtb.DDj(i1x).nam)
            m = 1

            Dim dimensionsInSparsity = New List(Of BoardSharedStructures.SparsityDetail)
            For i2x = 1 To Len(wf) Step 4
                For w1x = 1 To oDtb.DDeNr
                    ' A 4-character piece that matches no entity is skipped and adds no factor to
                    ' m.
                    If oDtb.DDe(w1x).nam = Mid(wf, i2x, 4) Then
                        Dim entityInSparsity = New BoardSharedStructures.SparsityDetail(oDtb.DDe(w1x).nam, Trim(oDtb.DDe(w1x).est))
                        dimensionsInSparsity.Add(entityInSparsity)
                        m = m * oDtb.DDe(w1x).ItemNr
                        Exit For
                    End If
                Next
            Next

            Dim cubesInSparsity = New List(Of BoardSharedStructures.SparsityDetail)
            For w2x = 1 To oDtb.DDvNr
                If oDtb.DDv(w2x).CNJ = i1x Then
                    ' Cube rows are matched by CNJ against the sparsity's ordinal i1x. Version 2
                    ' is shown as [ver.002].
                    Dim cubeInSparsity = New BoardSharedStructures.SparsityDetail(oDtb.DDv(w2x).nam, Trim(oDtb.DDv(w2x).est) + " [ver." + Format(oDtb.DDv(w2x).ver, "000]"))
                    cubesInSparsity.Add(cubeInSparsity)
                End If
            Next

            ' m is 0 when any listed entity has no items; s is then 0 instead of a division by
            ' zero.
            If m > 0 Then
                s = oDtb.DDj(i1x).IdxMax * 100 / m
            Else
                s = 0
            End If

            Dim sparse = New BoardSharedStructures.Sparsity(Trim(w4x), w5x, sparseMode, 0, oDtb.DDj(i1x).IdxMax, s)
            sparse.CubeVersions = cubesInSparsity
            sparse.Entities = dimensionsInSparsity
            lst.Add(sparse)
        Next

        Return lst

    End Function

    ''' <summary>
    ''' Field-by-field copy of the client time settings. The two week-description flags become one
    ''' code: week only gives 0, date only 1, both 2. Both False leaves the code at the new object's
    ''' default.
    ''' </summary>
    Public Function WrapTimeCS(ByVal DbTime As BoardSharedStructures.DBManagement.DBManager_TimeProperties) As DtbTimePropertiesClass
        Dim DbTimeT = New DtbTimePropertiesClass
        Dim DbTimeC As DtbTimePropertiesClass
        DbTimeC = Nothing

        With DbTimeT
            .ActiveBimonth = DbTime.ActiveBimonth
            .ActiveDay = DbTime.ActiveDay
            .ActiveQuarter = DbTime.ActiveQuarter
            .ActiveWeek = DbTime.ActiveWeek
            .ActiveFiscalYear = DbTime.ActiveFiscalYear
            .BimonthBeginOnMonth = DbTime.BimonthBegin
            .TimeLanguage = DbTime.TimeLanguage
            .YearFrom = DbTime.YearFrom
            .YearTo = DbTime.YearTo
            .FiscalYearAllowed = DbTime.FiscalYearAllowed
            .FiscalYearBeginOnMonth = DbTime.FiscalYearBeginsOnMonth
            .FiscalYearMask = DbTime.FiscalYearMask
            .QuarterMask = DbTime.QuarterMask
            .QuarterReferredToFiscalYear = DbTime.QuarterReferredToFiscalYear
            .WeekFirstDay = DbTime.WeekFirstDay
            .WeekMask = DbTime.WeekMask
            .WeekFirstOfTheYear = DbTime.FirstWeekOfTheYear
            If DbTime.WeekDescDate = False And DbTime.WeekDescWeek = True Then
                .WeekBoardPreviousVersionDescription = 0
            ElseIf DbTime.WeekDescDate = True And DbTime.WeekDescWeek = False Then
                .WeekBoardPreviousVersionDescription = 1
            ElseIf DbTime.WeekDescDate = True And DbTime.WeekDescWeek = True Then
                .WeekBoardPreviousVersionDescription = 2
            End If
        End With
        DbTimeC = DbTimeT
        Return DbTimeC
    End Function


    ''' <summary>
    ''' Inverse of WrapTimeCS; a code other than 0, 1 or 2 leaves both week flags at their defaults.
    ''' </summary>
    Public Function WrapTimeSC(ByVal DtbTime As DtbTimePropertiesClass) As BoardSharedStructures.DBManagement.DBManager_TimeProperties
        Dim DbTimeT = New BoardSharedStructures.DBManagement.DBManager_TimeProperties
        Dim DbTimeC As BoardSharedStructures.DBManagement.DBManager_TimeProperties
        DbTimeC = Nothing


        With DbTimeT
            .ActiveBimonth = DtbTime.ActiveBimonth
            .ActiveDay = DtbTime.ActiveDay
            .ActiveQuarter = DtbTime.ActiveQuarter
            .ActiveWeek = DtbTime.ActiveWeek
            .ActiveFiscalYear = DtbTime.ActiveFiscalYear
            .BimonthBegin = DtbTime.BimonthBeginOnMonth
            .TimeLanguage = DtbTime.TimeLanguage
            .YearFrom = DtbTime.YearFrom
            .YearTo = DtbTime.YearTo
            .FiscalYearAllowed = DtbTime.FiscalYearAllowed
            .FiscalYearBeginsOnMonth = DtbTime.FiscalYearBeginOnMonth
            .FiscalYearMask = DtbTime.FiscalYearMask
            .QuarterMask = DtbTime.QuarterMask
            .QuarterReferredToFiscalYear = DtbTime.QuarterReferredToFiscalYear
            .WeekFirstDay = DtbTime.WeekFirstDay
            .WeekMask = DtbTime.WeekMask
            .FirstWeekOfTheYear = DtbTime.WeekFirstOfTheYear
            Select Case DtbTime.WeekBoardPreviousVersionDescription
                Case 0
                    .WeekDescDate = False
                    .WeekDescWeek = True
                Case 1
                    .WeekDescDate = True
                    .WeekDescWeek = False
                Case 2
                    .WeekDescDate = True
                    .WeekDescWeek = True
            End Select
        End With
        DbTimeC = DbTimeT
        Return DbTimeC
    End Function


#Region "Save and Load Federator, FastTrack, Protocol"

    ''' <summary>
    ''' Stores the federator text as the entry Federator.obj in the database's Federator.dat
    ''' archive. A name resolving outside the Database folder, or any write error, gives False.
    ''' </summary>
    Public Function DTBSaveDatabaseFederator(ByVal DbName As String, ByVal FederatorAsString As String) As Boolean
        Dim filepath As String = BEng_DB.pathBASE + "\Database\" + DbName + ".hbmp\Federator.dat"
        Try
            If Not IsPathInsideFolder(BEng_DB.pathBASE + "\Database", filepath) Then Return False
            Using ms = BoardUtilities.SerializationHelper.FromStringToStream(FederatorAsString)
                BoardUtilities.DBZipper.WriteInZip(ms, filepath, "Federator.obj")
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads Federator.obj back as text. Unlike the save, an invalid name throws ArgumentException,
    ''' and read errors reach the caller.
    ''' </summary>
    Public Function DTBLoadDatabaseFederator(ByVal DbName As String) As String
        Dim filepath As String = BEng_DB.pathBASE + "\Database\" + DbName + ".hbmp\Federator.dat"
        If Not IsPathInsideFolder(BEng_DB.pathBASE + "\Database", filepath) Then Throw New ArgumentException("Invalid database name", "DbName")
        Using ms = BoardUtilities.DBZipper.ReadFromZip(filepath, "Federator.obj")
            Dim FederatorAsString As String = BoardUtilities.SerializationHelper.FromStreamToString(ms)
            Return FederatorAsString
        End Using

    End Function


    ''' <summary>
    ''' Saves a FastTrack configuration as XML in Dataset\FastTrack with the .ftk extension; a name
    ''' outside that folder, or any error, gives False.
    ''' </summary>
    Public Function DTBFastTrackSave(ByVal Filename As String, ByVal ThisFastTrack As BoardSharedStructures.FastTrack.FastTrackConfiguration) As Boolean
        Dim filepath As String = BEng_DB.pathBASE + "\Dataset\FastTrack\" + Filename + ".ftk"
        Try
            If Not IsPathInsideFolder(BEng_DB.pathBASE + "\Dataset\FastTrack", filepath) Then Return False
            ThisFastTrack.SaveToXML(filepath)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads a .ftk file; a name resolving outside the folder throws ArgumentException.
    ''' </summary>
    Public Function DTBFastTrackLoad(ByVal Filename As String) As BoardSharedStructures.FastTrack.FastTrackConfiguration
        Dim filepath As String = BEng_DB.pathBASE + "\Dataset\FastTrack\" + Filename + ".ftk"
        If Not IsPathInsideFolder(BEng_DB.pathBASE + "\Dataset\FastTrack", filepath) Then Throw New ArgumentException("Invalid file name", "Filename")
        Return BoardSharedStructures.FastTrack.FastTrackConfiguration.LoadFromXML(filepath)
    End Function

    ''' <summary>
    ''' Lists the FastTrack files in the fixed folder; no caller-supplied name is involved, so no
    ''' path check is made.
    ''' </summary>
    Public Function DTBFastTrackLoadProtocols() As List(Of String)
        Return BoardSharedStructures.FastTrack.FastTrackConfiguration.LoadFileList(BEng_DB.pathBASE + "\Dataset\FastTrack")
    End Function

    ''' <summary>
    ''' Deletes a .ftk file after the same path check; any failure gives False.
    ''' </summary>
    Public Function DTBFastTrackRemove(ByVal Filename As String) As Boolean
        Dim filepath As String = BEng_DB.pathBASE + "\Dataset\FastTrack\" + Filename + ".ftk"
        Try
            If Not IsPathInsideFolder(BEng_DB.pathBASE + "\Dataset\FastTrack", filepath) Then Return False
            Z_Users.FileKill(filepath)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

End Module
