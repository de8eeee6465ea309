' Exercises the database-management calls of Net_Database, with a few from Net_Procedure,
' Net_DataRead and Net_Interface, against real folders under TestEngine.BoardFolder. Each test
' works on a database name of its own, so tests never share folders or entries in BEng_DB.DTBs.
' The private helpers build every request through TestEngine.Request and chain into one setup
' path: NewDb creates the database, AddEntity defines an entity and returns its idx, and
' SetElements or DefineCube then hang members or cubes on that idx. Tests that change process-wide
' state, such as saving policy, log flags or the thread principal, put it back in a Finally block.
Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities

Public Class DatabaseTests

    ''' <summary>
    ''' Builds the time span a database is created or changed with, 2020 to 2022 unless given.
    ''' ActiveQuarter is always set, so every database made here has quarters switched on.
    ''' </summary>
    Private Shared Function Years(Optional yFrom As Integer = 2020, Optional yTo As Integer = 2022) As DBManager_TimeProperties
        Return New DBManager_TimeProperties With {.YearFrom = yFrom, .YearTo = yTo, .ActiveQuarter = True}
    End Function

    ''' <summary>
    ''' Creates a database named Name over the default years. The last argument True is the form the
    ''' tests use for creating a database, while TimeSetOnAnOpenDatabase passes False to change an
    ''' existing one.
    ''' </summary>
    Private Shared Function NewDb(Name As String) As ServerResponse
        Return Net_Database.DTB_TimeSet(TestEngine.Request(Name), Years(), True)
    End Function

    ''' <summary>
    ''' A database lives in BoardFolder\Database\Name.hbmp. Tests check this folder or files inside
    ''' it to see what reached disk.
    ''' </summary>
    Private Shared Function DbFolder(Name As String) As String
        Return Path.Combine(TestEngine.BoardFolder, "Database", Name & ".hbmp")
    End Function

    ''' <summary>Adds an entity to the database and gives its idx.</summary>
    Private Shared Function AddEntity(Db As String, Description As String) As Integer
        ' The hashtable maps each entity definition to the action to take. One entry with Idx -1
        ' and action Add asks for a new entity, whose idx the engine assigns.
        Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
        ents.Add(New CoreEntity With {.Idx = -1, .Description = Description, .CodeWidth = 6, .DescWidth = 20, .MaxItemNumber = 100}, DBActionEnum.Add)
        Dim r = Net_Database.DTB_EntitiesDefinitionSet(TestEngine.Request(Db), Nothing, ents, -1, False)
        ' Finds the new entity in the returned dictionary by its trimmed description, so trailing
        ' padding in the stored text does not matter. First throws when nothing matches, which
        ' fails the calling test. Two entities with the same description would return whichever
        ' comes first, so the tests give every entity a distinct description.
        Return r.DD.Entities.Values.First(Function(e) e.CoreEntity.Description.Trim = Description).Idx
    End Function

    ''' <summary>
    ''' Applies one action to every element given, in argument order, through a single
    ''' DTB_EntityElementsSet call, so a test can insert, update or delete several members at once.
    ''' </summary>
    Private Shared Function SetElements(Db As String, EntIdx As Integer, Action As DBActionEnum, ParamArray Elements As Element()) As ServerResponse
        Dim lst As New List(Of TypedPair(Of Element, DBActionEnum))
        For Each e In Elements
            lst.Add(New TypedPair(Of Element, DBActionEnum)(e, Action))
        Next
        Return Net_Database.DTB_EntityElementsSet(TestEngine.Request(Db), EntIdx, lst)
    End Function

    ''' <summary>
    ''' Creating a database writes bm1Hdr.dat into its folder, and DTB_TimeGet returns the years
    ''' passed at creation.
    ''' </summary>
    <Fact>
    Public Sub CreateDatabaseWritesItsTimeDictionary()
        Dim r = Net_Database.DTB_TimeSet(TestEngine.Request("BSales"), Years(), True)
        Assert.True(File.Exists(Path.Combine(DbFolder("BSales"), "bm1Hdr.dat")))
        Dim t = Net_Database.DTB_TimeGet(TestEngine.Request("BSales"))
        Assert.Equal(2020, t.YearFrom)
        Assert.Equal(2022, t.YearTo)
    End Sub

    ''' <summary>
    ''' Unloading with True removes the database from BEng_DB.DTBs. Opening it by name loads it back
    ''' from disk and adds it again, and DTB_Log then lists it under the "DB List" key.
    ''' </summary>
    <Fact>
    Public Sub UnloadThenOpenReadsTheDatabaseBack()
        NewDb("BOpen")
        Assert.True(Net_Database.DTB_Unload(TestEngine.Request("BOpen"), True))
        Assert.False(BEng_DB.DTBs.ContainsKey("BOpen"))
        Dim r = Net_Database.DTB_OpenByName(TestEngine.Request("BOpen"))
        Assert.NotNull(r)
        Assert.True(BEng_DB.DTBs.ContainsKey("BOpen"))
        Dim log = Net_Database.DTB_Log(TestEngine.Request("BOpen"), False)
        Assert.Contains("BOpen", log("DB List"))
    End Sub

    ''' <summary>
    ''' After the rename the old folder is gone and the new one exists. Creating "BOld" again then
    ''' succeeds and makes its Vectors subfolder, and deleting "BNew" removes that folder without
    ''' touching the recreated "BOld".
    ''' </summary>
    <Fact>
    Public Sub RenameThenDeleteMovesAndRemovesTheFolder()
        NewDb("BOld")
        Net_Database.DTB_RenameDataBase(TestEngine.Request("BOld"), "BNew")
        Assert.False(Directory.Exists(DbFolder("BOld")))
        Assert.True(Directory.Exists(DbFolder("BNew")))
        NewDb("BOld")
        Assert.True(Directory.Exists(Path.Combine(DbFolder("BOld"), "Vectors")))
        Dim r = Net_Database.DTB_DeleteDataBase(TestEngine.Request("BNew"))
        Assert.False(Directory.Exists(DbFolder("BNew")))
    End Sub

    ''' <summary>
    ''' A new entity gets an idx above 10. CubeVersionWithAnUnsetDimension relies on this when it
    ''' sorts its dimensions.
    ''' </summary>
    <Fact>
    Public Sub NewEntityIsDefined()
        NewDb("BEnt")
        Dim idx = AddEntity("BEnt", "Customer")
        Assert.True(idx > 10)
    End Sub

    ''' <summary>
    ''' Two inserted codes raise the entity's ItemNumber to 2. DTB_CodeExists finds a code by text
    ''' in the given entity; the tests always pass 0 as its third argument.
    ''' </summary>
    <Fact>
    Public Sub ElementsAreAddedAndFoundByCode()
        NewDb("BElm")
        Dim idx = AddEntity("BElm", "Product")
        Dim r = SetElements("BElm", idx, DBActionEnum.Insert, New Element(0, "P1", "Bike"), New Element(0, "P2", "Car"))
        Assert.Equal(2, r.DD.GetEntity(idx).ItemNumber)
        Assert.True(Net_Database.DTB_CodeExists(TestEngine.Request("BElm"), idx, 0, "P2"))
    End Sub

    ''' <summary>
    ''' A second entity, Region, is added so the Store entity is not the only one. Deleting S1
    ''' leaves one member and makes the code unfindable.
    ''' </summary>
    <Fact>
    Public Sub DeletedElementLeavesTheEntity()
        NewDb("BElmDel")
        Dim idx = AddEntity("BElmDel", "Store")
        AddEntity("BElmDel", "Region")
        SetElements("BElmDel", idx, DBActionEnum.Insert, New Element(0, "S1", "North"), New Element(0, "S2", "South"))
        ' Delete and update name the member with 1 as the first Element argument, the same number
        ' the relation tests use for the first code inserted. Insert passes 0.
        Dim r = SetElements("BElmDel", idx, DBActionEnum.Delete, New Element(1, "S1", ""))
        Assert.Equal(1, r.DD.GetEntity(idx).ItemNumber)
        Assert.False(Net_Database.DTB_CodeExists(TestEngine.Request("BElmDel"), idx, 0, "S1"))
    End Sub

    ''' <summary>
    ''' Updating member 1 with a new code replaces the code: I9 is found and I1 no longer is.
    ''' </summary>
    <Fact>
    Public Sub UpdatedElementTakesItsNewCode()
        NewDb("BElmUpd")
        Dim idx = AddEntity("BElmUpd", "Item")
        SetElements("BElmUpd", idx, DBActionEnum.Insert, New Element(0, "I1", "One"))
        SetElements("BElmUpd", idx, DBActionEnum.Update, New Element(1, "I9", "Nine"))
        Assert.True(Net_Database.DTB_CodeExists(TestEngine.Request("BElmUpd"), idx, 0, "I9"))
        Assert.False(Net_Database.DTB_CodeExists(TestEngine.Request("BElmUpd"), idx, 0, "I1"))
    End Sub

    ''' <summary>
    ''' Defines City as related to State, checks the pair in the relations scan, then links members
    ''' by number. Both cities, 1 (C1) and 2 (C2), map to state 1 (IT), and
    ''' DTB_RelationElementsGetIdx returns the same map.
    ''' </summary>
    <Fact>
    Public Sub RelationIsDefinedAndItsElementsLinked()
        NewDb("BRel")
        Dim city = AddEntity("BRel", "City")
        Dim state = AddEntity("BRel", "State")
        SetElements("BRel", city, DBActionEnum.Insert, New Element(0, "C1", "Rome"), New Element(0, "C2", "Milan"))
        SetElements("BRel", state, DBActionEnum.Insert, New Element(0, "IT", "Italy"))
        Net_Database.DTB_RelationDefine(TestEngine.Request("BRel"), city, New List(Of Integer) From {state})
        Assert.Contains(Net_Database.DTB_RelationsScan(TestEngine.Request("BRel")), Function(p) p.First = city AndAlso p.Second = state)
        Dim links As New GenericSerializableHashtable(Of Integer, Integer)
        links.Add(1, 1) : links.Add(2, 1)
        Assert.True(Net_Database.DTB_RelationElementsSetIdx(TestEngine.Request("BRel"), city, state, links))
        Dim got = Net_Database.DTB_RelationElementsGetIdx(TestEngine.Request("BRel"), city, state)
        Assert.Equal(1, got(1))
        Assert.Equal(1, got(2))
    End Sub

    ''' <summary>
    ''' Wraps a cube definition around the given entity idxs. Idx -1 asks for a new cube, and there
    ''' is exactly one version, numbered 1, with one Dimension per idx in argument order. No
    ''' version-creation mode and an empty group list are passed, so only this version is defined.
    ''' </summary>
    Private Shared Function DefineCube(Db As String, Description As String, ParamArray Dims As Integer()) As ServerResponse
        Dim c As New Cube With {.Idx = -1, .Extended = Description, .DataType = DataTypeEnum.Amount}
        c.Version.Add(New CubeVersion With {.VersionNumber = 1, .Dimensions = Dims.Select(Function(d) New Dimension With {.EntityIdx = d}).ToList})
        Return Net_Database.DTB_CubeDefine(TestEngine.Request(Db), c, CubeVersionsCreationMode.None, New List(Of DB_Group), False, False)
    End Function

    ''' <summary>
    ''' The defined cube is found by its trimmed Extended text, and its engine-given name starts
    ''' with "V". DTB_CubeDelete takes that name plus the current cube groups and returns a
    ''' dictionary that no longer holds the cube.
    ''' </summary>
    <Fact>
    Public Sub CubeIsDefinedThenDeleted()
        NewDb("BCub")
        Dim prod = AddEntity("BCub", "Product")
        Dim r = DefineCube("BCub", "Revenue", prod, 9)
        Dim made = r.DD.Cubes.Single(Function(x) x.Extended.Trim = "Revenue")
        Assert.StartsWith("V", made.Name)
        r = Net_Database.DTB_CubeDelete(TestEngine.Request("BCub"), made.Name, r.DD.CubeGroups)
        Assert.DoesNotContain(r.DD.Cubes, Function(x) x.Extended.Trim = "Revenue")
    End Sub

    ' A version dimension left at entity 0 is not written, and not counted either.
    <Fact>
    Public Sub CubeVersionWithAnUnsetDimensionKeepsTheOthers()
        NewDb("BCubZero")
        Dim prod = AddEntity("BCubZero", "Product")
        ' Passes prod, 0 and 9 as dimensions. Only prod and 9 come back, and sorting puts 9 first
        ' because a new entity's idx is above 10, giving {9, prod}.
        Dim r = DefineCube("BCubZero", "Units", prod, 0, 9)
        Dim made = r.DD.Cubes.Single(Function(x) x.Extended.Trim = "Units")
        Assert.Equal({9, prod}, made.Version.Single().Dimensions.Select(Function(d) d.EntityIdx).OrderBy(Function(x) x).ToArray())
    End Sub

    ' A sparsity of six entities of a million members each is past Decimal's range: the structure
    ' is marked KO and the cube is still defined, and read back after a reload.
    <Fact>
    Public Sub CubeOnASparsityPastDecimalRangeMarksTheStructureKO()
        NewDb("BCubKO")
        ' The month time entity is always the first dimension. The loop then adds six sparse
        ' entities, each allowing 1,000,000 members.
        Dim dims As New List(Of Dimension) From {New Dimension With {.EntityIdx = TimeEnts.Month}}
        For n = 1 To 6
            Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
            ' MaxItemNumber sets the member count used for the sparsity. Six dimensions of
            ' 1,000,000 give 10^36 combinations, while Decimal tops out near 7.9×10^28.
            ents.Add(New CoreEntity With {.Idx = -1, .Description = "E" & n, .CodeWidth = 6, .DescWidth = 20, .MaxItemNumber = 1000000}, DBActionEnum.Add)
            Dim r = Net_Database.DTB_EntitiesDefinitionSet(TestEngine.Request("BCubKO"), Nothing, ents, -1, False)
            dims.Add(New Dimension With {.EntityIdx = r.DD.Entities.Values.First(Function(e) e.CoreEntity.Description.Trim = "E" & n).Idx, .IsSparse = True})
        Next
        Dim c As New Cube With {.Idx = -1, .Extended = "Wide", .DataType = DataTypeEnum.Amount}
        c.Version.Add(New CubeVersion With {.VersionNumber = 1, .Dimensions = dims})
        Net_Database.DTB_CubeDefine(TestEngine.Request("BCubKO"), c, CubeVersionsCreationMode.None, New List(Of DB_Group), False, False)
        ' The loaded database's BeXmlDDj holds a single record whose EngineBit must be KO. The
        ' unload and reopen that follow show the definition still reaches disk and reads back.
        Assert.Equal(EngineBit.KO, BEng_DB.DTBs("BCubKO").BeXmlDDj.Records.Single().EngineBit)
        Assert.True(Net_Database.DTB_Unload(TestEngine.Request("BCubKO"), True))
        Assert.Equal("Wide", Net_Database.DTB_OpenByName(TestEngine.Request("BCubKO")).DD.Cubes.Single().Extended.Trim)
    End Sub

    ''' <summary>
    ''' Saving a rule list writes bm1Rules.dat. Loading it back gives the one rule with its title
    ''' and its formula for element 2, both compared after Trim.
    ''' </summary>
    <Fact>
    Public Sub RulesAreSavedAndLoadedBack()
        NewDb("BRul")
        Dim acc = AddEntity("BRul", "Account")
        SetElements("BRul", acc, DBActionEnum.Insert, New Element(0, "A1", "Sales"), New Element(0, "A2", "Costs"))
        Dim rules As New RulesXmlList
        rules.Records.Add(New RecordRule With {.RuleIdx = 1, .Title = "Margin", .EntityIdx = acc, .RuleElement = {New RuleElementType With {.ElementIdx = 2, .Formula = "A1*0.5"}}})
        Net_Database.DTB_RulesSave(TestEngine.Request("BRul"), rules)
        Assert.True(File.Exists(Path.Combine(DbFolder("BRul"), "bm1Rules.dat")))
        Dim back = Net_Database.DTB_RulesLoad(TestEngine.Request("BRul"))
        Dim rule = back.Records.Single()
        Assert.Equal("Margin", rule.Title.Trim)
        Assert.Equal("A1*0.5", rule.RuleElement.Single(Function(e) e.ElementIdx = 2).Formula.Trim)
    End Sub

    ' A lag belongs to the code it is written on: the first code's lag goes to no other code.
    <Fact>
    Public Sub RuleFormulaGivesEachCodeItsOwnLag()
        NewDb("BRulLag")
        Dim acc = AddEntity("BRulLag", "Account")
        SetElements("BRulLag", acc, DBActionEnum.Insert, New Element(0, "A1", "Sales"), New Element(0, "A2", "Costs"), New Element(0, "A3", "Margin"))
        Dim rules As New RulesXmlList
        ' The formula for element 3 mixes a reference written "[.A2]" with a plain "[A1]". The
        ' compiled text kept in the loaded database's Rules(1).RuleText(3) must read "B2+A1", so
        ' the dotted form changes only A2.
        rules.Records.Add(New RecordRule With {.RuleIdx = 1, .Title = "Lagged", .EntityIdx = acc, .RuleElement = {New RuleElementType With {.ElementIdx = 3, .Formula = "[.A2]+[A1]"}}})
        Net_Database.DTB_RulesSave(TestEngine.Request("BRulLag"), rules)
        Assert.Equal("B2+A1", BEng_DB.DTBs("BRulLag").Rules(1).RuleText(3))
    End Sub

    ''' <summary>
    ''' A profile granting database read access and read access to cube V001 is saved to bm1Sct.dat.
    ''' DTB_SecurityLoad returns a table keyed by profile name that carries both access modes.
    ''' </summary>
    <Fact>
    Public Sub SecurityProfilesAreSavedAndLoadedBack()
        NewDb("BSec")
        Dim profiles As New GenericSerializableHashtable(Of String, Security.BoardDbProfile)
        Dim cubes As New GenericSerializableHashtable(Of String, Security.CubeAccessMode)
        cubes.Add("V001", Security.CubeAccessMode.Read)
        profiles.Add("Readers", New Security.BoardDbProfile With {.ProfileName = "Readers", .DbAccessMode = Security.DatabaseAccessMode.GrantRead, .CubesProfiles = cubes})
        Assert.True(Net_Database.DTB_SecuritySave(TestEngine.Request("BSec"), profiles))
        Assert.True(File.Exists(Path.Combine(DbFolder("BSec"), "bm1Sct.dat")))
        Dim back = Net_Database.DTB_SecurityLoad(TestEngine.Request("BSec"))
        Assert.Equal(Security.DatabaseAccessMode.GrantRead, back("Readers").DbAccessMode)
        Assert.Equal(Security.CubeAccessMode.Read, back("Readers").CubesProfiles("V001"))
    End Sub

    <Fact>
    Public Sub DatabaseImageGoesFromOneDatabaseToAnother()
        ' Only the source gets an entity, so its dictionary files differ from those of the freshly
        ' created destination before the transfer.
        NewDb("BTrpSrc")
        AddEntity("BTrpSrc", "Supplier")
        NewDb("BTrpDst")
        ' The Files list takes a wildcard pattern, so every bm1DD*.dat file of the source goes
        ' into the image.
        Dim img = Net_Database.TRP_DbImageGet(New DatabaseFileRequest With {.Database = "BTrpSrc", .Files = New List(Of String) From {"bm1DD*.dat"}})
        Assert.True(img.Length > 0)
        ' Retargeting the image at another database only needs its DatabaseName changed.
        ' MoreActions strings are an action keyword written straight before its argument.
        img.DatabaseName = "BTrpDst"
        img.MoreActions = New List(Of String) From {"ENTCREATESupplier"}
        Net_Database.TRP_DbImageSet(img)
        ' The entity dictionary file bm1DDe.dat must be byte-for-byte the same in both folders
        ' after the image is applied.
        Assert.Equal(File.ReadAllBytes(Path.Combine(DbFolder("BTrpSrc"), "bm1DDe.dat")), File.ReadAllBytes(Path.Combine(DbFolder("BTrpDst"), "bm1DDe.dat")))
        Assert.Contains("ENTCREATE", Net_Database.TRP_DbImageSetGetResult(TestEngine.Request("BTrpDst")))
        Dim files = Net_Database.TRP_GetDbListOfFiles(TestEngine.Request("BTrpSrc"))
        ' TRP_GetDbListOfFiles returns a map keyed by file name, and at least one key starts with
        ' "E_", compared without regard to case.
        Assert.Contains(files.Keys, Function(k) k.StartsWith("E_", StringComparison.OrdinalIgnoreCase))
    End Sub

    <Fact>
    Public Sub SideConfigurationsAreSavedAndLoadedBack()
        NewDb("BSide")
        Net_Database.DTB_SaveDatabaseFederator(TestEngine.Request("BSide"), "<fed>one</fed>")
        Assert.Equal("<fed>one</fed>", Net_Database.DTB_LoadDatabaseFederator(TestEngine.Request("BSide")))
        Net_Database.FTK_FastTrackSave(TestEngine.Request("BSide"), New FastTrack.FastTrackConfiguration, "BProto")
        Assert.Contains("BProto", Net_Database.FTK_FastTrackLoadProtocols(TestEngine.Request("BSide")))
        Assert.NotNull(Net_Database.FTK_FastTrackLoad(TestEngine.Request("BSide"), "BProto"))
        Net_Database.BEAM_PredictiveScenarioSave(TestEngine.Request("BSide"), New BeamScenarioModel With {.Name = "Fc", .Horizon = 6}, "Fc")
        Assert.Equal(6, Net_Database.BEAM_PredictiveScenariosLoad(TestEngine.Request("BSide")).Single().Horizon)
        Net_Database.NXL_ConfigurationSave(TestEngine.Request("BSide"), New NexelConfiguration, "Nx")
        Assert.Single(Net_Database.NXL_ConfigurationsLoad(TestEngine.Request("BSide")))
    End Sub

    <Fact>
    Public Sub RandomizerListsEntitiesWithItemsAndCubes()
        ' Client gets one member while Empty gets none, so the randomizer's text holds exactly one
        ' line, for Client, ending in ";Action=D". The three empty strings are passed as-is.
        NewDb("BRnd")
        Dim idx = AddEntity("BRnd", "Client")
        AddEntity("BRnd", "Empty")
        SetElements("BRnd", idx, DBActionEnum.Insert, New Element(0, "K1", "Ann"))
        Dim txt = Net_Database.DTB_RandomizerText(TestEngine.Request("BRnd"), "", "", "")
        Assert.Single(txt)
        Assert.EndsWith(";Action=D", txt(0))
        Assert.Contains("Client", txt(0))
    End Sub

    ''' <summary>
    ''' Writes three known bytes into the source cube's data file, named from the cube name plus
    ''' "0001.bm5" as at the final assert. The copy must have its own file under its own name
    ''' holding the same bytes.
    ''' </summary>
    <Fact>
    Public Sub CubeCopyCarriesTheDataFileOfTheSourceCube()
        NewDb("BCubCopy")
        Dim prod = AddEntity("BCubCopy", "Product")
        Dim r = DefineCube("BCubCopy", "Units", prod)
        Dim src = r.DD.Cubes.Single()
        File.WriteAllBytes(Path.Combine(DbFolder("BCubCopy"), "V0010001.bm5"), {1, 2, 3})
        ' The target cube has Idx -1 and a new Extended text, so the copy is a new cube. The
        ' current cube groups are passed along.
        r = Net_Database.DTB_CubeCopy(TestEngine.Request("BCubCopy"), src, New Cube With {.Idx = -1, .Extended = "Units copy"}, r.DD.CubeGroups, False, False)
        Dim copy = r.DD.Cubes.Single(Function(x) x.Extended.Trim = "Units copy")
        Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(Path.Combine(DbFolder("BCubCopy"), copy.Name & "0001.bm5")))
    End Sub

    ' Rules and error paths

    <Fact>
    Public Sub TimeSetOnAnOpenDatabaseExtendsItsYearsForwardOnly()
        NewDb("BTimeMod")
        Net_Database.DTB_TimeSet(TestEngine.Request("BTimeMod"), Years(2019, 2024), False)
        Assert.Equal(2022, Net_Database.DTB_TimeGet(TestEngine.Request("BTimeMod")).YearTo)
        Net_Database.DTB_TimeSet(TestEngine.Request("BTimeMod"), Years(2020, 2024), False)
        Dim t = Net_Database.DTB_TimeGet(TestEngine.Request("BTimeMod"))
        Assert.Equal(2020, t.YearFrom)
        Assert.Equal(2024, t.YearTo)
    End Sub

    ''' <summary>
    ''' Deleting a database frees its name: creating it again writes a new bm1Hdr.dat and Vectors
    ''' folder in the same place.
    ''' </summary>
    <Fact>
    Public Sub DeletedDatabaseCanBeMadeAgainUnderItsName()
        NewDb("BAgain")
        Net_Database.DTB_DeleteDataBase(TestEngine.Request("BAgain"))
        NewDb("BAgain")
        Assert.True(File.Exists(Path.Combine(DbFolder("BAgain"), "bm1Hdr.dat")))
        Assert.True(Directory.Exists(Path.Combine(DbFolder("BAgain"), "Vectors")))
    End Sub

    <Fact>
    Public Sub RenameOutsideTheDatabaseFolderIsRefused()
        NewDb("BEscape")
        Assert.Throws(Of ArgumentException)(Sub() Net_Database.DTB_RenameDataBase(TestEngine.Request("BEscape"), "..\..\BOut"))
        Assert.False(Directory.Exists(Path.Combine(TestEngine.BaseFolder, "BOut.hbmp")))
    End Sub

    ''' <summary>
    ''' BUnl is created only so the engine has a database loaded. Unloading a name that was never
    ''' made returns False rather than throwing.
    ''' </summary>
    <Fact>
    Public Sub UnloadOfADatabaseNotLoadedAnswersFalse()
        NewDb("BUnl")
        Assert.False(Net_Database.DTB_Unload(TestEngine.Request("BNeverMade"), True))
    End Sub

    ''' <summary>
    ''' Changing the log password with an old password that cannot match, made unique by a fresh
    ''' Guid, raises BoardSecurityException.
    ''' </summary>
    <Fact>
    Public Sub LogPasswordChangeNeedsTheOldPassword()
        Assert.Throws(Of BoardSecurityException)(Sub() Net_Database.DTB_SetLogPassord(TestEngine.Request(), "new", "not the old one " & Guid.NewGuid.ToString))
    End Sub

    ''' <summary>
    ''' An Add with Idx 0 is not accepted, and a Remove with the real idx takes Channel out. The
    ''' final dictionary holds neither.
    ''' </summary>
    <Fact>
    Public Sub EntityWithIdxZeroIsRefusedAndRemovedEntityLeaves()
        NewDb("BEntRm")
        Dim idx = AddEntity("BEntRm", "Channel")
        Dim bad As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
        bad.Add(New CoreEntity With {.Idx = 0, .Description = "Bad"}, DBActionEnum.Add)
        Net_Database.DTB_EntitiesDefinitionSet(TestEngine.Request("BEntRm"), Nothing, bad, -1, False)
        Dim rm As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
        rm.Add(New CoreEntity With {.Idx = idx, .Description = "Channel"}, DBActionEnum.Remove)
        Dim r = Net_Database.DTB_EntitiesDefinitionSet(TestEngine.Request("BEntRm"), Nothing, rm, -1, False)
        Assert.DoesNotContain(r.DD.Entities.Values, Function(e) e.CoreEntity.Description.Trim = "Bad" OrElse e.Idx = idx)
    End Sub

    ''' <summary>
    ''' After B1 exists, inserting B1 again and a code of only spaces adds nothing: ItemNumber stays
    ''' 1.
    ''' </summary>
    <Fact>
    Public Sub InsertingAnExistingCodeAddsNoElementAndEmptyCodesAreSkipped()
        NewDb("BElmDup")
        Dim idx = AddEntity("BElmDup", "Brand")
        SetElements("BElmDup", idx, DBActionEnum.Insert, New Element(0, "B1", "Acme"))
        Dim r = SetElements("BElmDup", idx, DBActionEnum.Insert, New Element(0, "B1", "Acme again"), New Element(0, "  ", "blank"))
        Assert.Equal(1, r.DD.GetEntity(idx).ItemNumber)
    End Sub

    ''' <summary>
    ''' Defining City a second time with Nothing instead of a list removes its earlier relation to
    ''' State from the scan.
    ''' </summary>
    <Fact>
    Public Sub RelationDefinedWithoutMoreEntitiesDropsTheOldOnes()
        NewDb("BRelRm")
        Dim city = AddEntity("BRelRm", "City")
        Dim state = AddEntity("BRelRm", "State")
        Net_Database.DTB_RelationDefine(TestEngine.Request("BRelRm"), city, New List(Of Integer) From {state})
        Net_Database.DTB_RelationDefine(TestEngine.Request("BRelRm"), city, Nothing)
        Assert.DoesNotContain(Net_Database.DTB_RelationsScan(TestEngine.Request("BRelRm")), Function(p) p.First = city AndAlso p.Second = state)
    End Sub

    ''' <summary>
    ''' Shop relates to both Town and Nation, and Town to Nation, giving the path Shop to Nation
    ''' through Town. The NormalizationPath arguments come back as LessEntityIdx a, MoreEntityIdx c,
    ''' ImplicitIdx b and CanExec True.
    ''' </summary>
    <Fact>
    Public Sub NormalizationPathsAreSavedAndLoadedBack()
        NewDb("BNorm")
        Dim a = AddEntity("BNorm", "Shop")
        Dim b = AddEntity("BNorm", "Town")
        Dim c = AddEntity("BNorm", "Nation")
        Net_Database.DTB_RelationDefine(TestEngine.Request("BNorm"), a, New List(Of Integer) From {b, c})
        Net_Database.DTB_RelationDefine(TestEngine.Request("BNorm"), b, New List(Of Integer) From {c})
        Assert.True(Net_Database.DTB_NormalizeSave(TestEngine.Request("BNorm"), New List(Of NormalizationPath) From {New NormalizationPath(a, c, b, True)}))
        ' DTB_NormalizeExec with Nothing must answer True on a database that has relations but no
        ' members.
        Assert.True(Net_Database.DTB_NormalizeExec(TestEngine.Request("BNorm"), Nothing))
        Dim back = Net_Database.DTB_NormalizeLoad(TestEngine.Request("BNorm")).Single()
        Assert.Equal(a, back.LessEntityIdx)
        Assert.Equal(c, back.MoreEntityIdx)
        Assert.Equal(b, back.ImplicitIdx)
        Assert.True(back.CanExec)
    End Sub

    ' Shop -> Nation is recomputed as Shop -> Town -> Nation.
    <Fact>
    Public Sub NormalizeTakesEachShopsNationFromItsTown()
        NewDb("BNormRun")
        Dim a = AddEntity("BNormRun", "Shop")
        Dim b = AddEntity("BNormRun", "Town")
        Dim c = AddEntity("BNormRun", "Nation")
        SetElements("BNormRun", a, DBActionEnum.Insert, New Element(0, "S1", "Shop 1"), New Element(0, "S2", "Shop 2"))
        SetElements("BNormRun", b, DBActionEnum.Insert, New Element(0, "T1", "Town 1"), New Element(0, "T2", "Town 2"))
        SetElements("BNormRun", c, DBActionEnum.Insert, New Element(0, "N1", "Nation 1"), New Element(0, "N2", "Nation 2"))
        Net_Database.DTB_RelationDefine(TestEngine.Request("BNormRun"), a, New List(Of Integer) From {b, c})
        Net_Database.DTB_RelationDefine(TestEngine.Request("BNormRun"), b, New List(Of Integer) From {c})
        Dim links As New GenericSerializableHashtable(Of Integer, Integer)
        ' The same map, 1 to 2 and 2 to 1, is used for both levels, as the trailing notes show.
        links.Add(1, 2) : links.Add(2, 1)
        Net_Database.DTB_RelationElementsSetIdx(TestEngine.Request("BNormRun"), a, b, links) ' S1 in T2, S2 in T1
        Net_Database.DTB_RelationElementsSetIdx(TestEngine.Request("BNormRun"), b, c, links) ' T1 in N2, T2 in N1
        ' Sets both shops to nation 2 directly. Normalizing must overwrite this from the towns.
        Dim stale As New GenericSerializableHashtable(Of Integer, Integer)
        stale.Add(1, 2) : stale.Add(2, 2)
        Net_Database.DTB_RelationElementsSetIdx(TestEngine.Request("BNormRun"), a, c, stale)
        Net_Database.DTB_NormalizeSave(TestEngine.Request("BNormRun"), New List(Of NormalizationPath) From {New NormalizationPath(a, c, b, True)})
        Net_Procedure.FLW_Normalize(TestEngine.Request("BNormRun"), "P", "", a)
        Dim got = Net_Database.DTB_RelationElementsGetIdx(TestEngine.Request("BNormRun"), a, c)
        ' S1 is in T2 and T2 is in N1, so got(1) is 1. S2 is in T1 and T1 is in N2, so got(2) is
        ' 2. The stale map gave 2 to both.
        Assert.Equal(1, got(1))
        Assert.Equal(2, got(2))
    End Sub

    ''' <summary>
    ''' Saving an empty profile table after a non-empty one deletes bm1Sct.dat, and loading then
    ''' returns an empty table.
    ''' </summary>
    <Fact>
    Public Sub EmptySecurityTableRemovesTheSecurityFile()
        NewDb("BSecClr")
        Dim profiles As New GenericSerializableHashtable(Of String, Security.BoardDbProfile)
        profiles.Add("All", New Security.BoardDbProfile With {.ProfileName = "All", .DbAccessMode = Security.DatabaseAccessMode.GrantWrite})
        Net_Database.DTB_SecuritySave(TestEngine.Request("BSecClr"), profiles)
        Net_Database.DTB_SecuritySave(TestEngine.Request("BSecClr"), New GenericSerializableHashtable(Of String, Security.BoardDbProfile))
        Assert.False(File.Exists(Path.Combine(DbFolder("BSecClr"), "bm1Sct.dat")))
        Assert.Empty(Net_Database.DTB_SecurityLoad(TestEngine.Request("BSecClr")))
    End Sub

    <Fact>
    Public Sub SideConfigurationNamesOutsideTheirFolderAreRefused()
        NewDb("BSideEsc")
        ' Each side-configuration kind refuses a name that climbs out of its folder differently:
        ' BEAM save throws ArgumentException, FastTrack save returns without writing BOut.ftk into
        ' BoardFolder, and Nexel remove answers False.
        Assert.Throws(Of ArgumentException)(Sub() Net_Database.BEAM_PredictiveScenarioSave(TestEngine.Request("BSideEsc"), New BeamScenarioModel, "..\..\..\x"))
        Net_Database.FTK_FastTrackSave(TestEngine.Request("BSideEsc"), New FastTrack.FastTrackConfiguration, "..\..\BOut")
        Assert.False(File.Exists(Path.Combine(TestEngine.BoardFolder, "BOut.ftk")))
        Assert.False(Net_Database.NXL_ConfigurationRemove(TestEngine.Request("BSideEsc"), "..\..\..\x"))
    End Sub

    <Fact>
    Public Sub BeamScenarioIsRenamedThenRemoved()
        NewDb("BBeam")
        Net_Database.BEAM_PredictiveScenarioSave(TestEngine.Request("BBeam"), New BeamScenarioModel With {.Name = "A"}, "A")
        Assert.True(Net_Database.BEAM_PredictiveScenarioRename(TestEngine.Request("BBeam"), "A", "B"))
        Dim folder = Path.Combine(DbFolder("BBeam"), "Beam", "Predictive")
        Assert.True(File.Exists(Path.Combine(folder, "B.beam")))
        Assert.True(Net_Database.BEAM_PredictiveScenarioRemove(TestEngine.Request("BBeam"), "B"))
        Assert.Empty(Directory.GetFiles(folder))
    End Sub

    <Fact>
    Public Sub TransportDeleteCommandOutsideTheDatabaseIsLoggedAsFailed()
        NewDb("BTrpDlt")
        ' A file is written outside the database first, so the test can show the transported
        ' delete command did not remove it.
        Dim outside = Path.Combine(TestEngine.BoardFolder, "BKeep.txt")
        File.WriteAllText(outside, "x")
        Dim img = Net_Database.TRP_DbImageGet(New DatabaseFileRequest With {.Database = "BTrpDlt", .Files = New List(Of String) From {"bm1Hdr.dat"}})
        img.MoreActions = New List(Of String) From {"FILE__DLT..\..\BKeep.txt"}
        Net_Database.TRP_DbImageSet(img)
        Assert.True(File.Exists(outside))
        ' The refused FILE__DLT command is still reported in the result log that
        ' DTB_DbImageSetGetResult returns for the target database.
        Assert.Contains("FILE__DLT", Net_Database.TRP_DbImageSetGetResult(TestEngine.Request("BTrpDlt")))
    End Sub

    <Fact>
    Public Sub UserBelowTheLicenceLevelIsRefusedAndMakesNoDatabase()
        ' Registers a user "bviewer" with only a User licence, reusing the test session's cookie
        ' with the user name in front so the session resolves to this user.
        Dim cookie = TestEngine.Request().MachineCookie
        NetTask.oUsrList("bviewer") = New COMMON_TYPES_NET.oUsrType With {.UserName = "bviewer", .MachineCookie = "bviewer" & cookie, .IsActive = True, .FirstLogin = Now, .LastActivityTime = Now,
            .SecProfile = New Security.BoardSecurityProfile With {.License = Security.LicenseType.User}}
        Try
            ' The principal is thread state, so the Finally block must restore the test principal
            ' or later tests on this thread would run as bviewer.
            Threading.Thread.CurrentPrincipal = New System.Security.Principal.GenericPrincipal(New BoardIdentity("bviewer"), New String() {})
            Dim req As New ClientRequestWithFilters With {.DbName = "BDenied", .MachineCookie = "bviewer" & cookie, .TaskID = Guid.NewGuid}
            ' Creating a database as this user raises BoardSecurityException, and the database
            ' folder is never made.
            Assert.Throws(Of BoardSecurityException)(Sub() Net_Database.DTB_TimeSet(req, Years(), True))
            Assert.False(Directory.Exists(DbFolder("BDenied")))
        Finally
            TestEngine.UseTestPrincipal()
        End Try
    End Sub

    <Fact>
    Public Sub LogModeIsSetAndReadBack()
        ' The log-event flag is a process-wide setting. The test inverts it, reads it back by its
        ' display name "Database Log Events", and in Finally restores the old value and saves it
        ' so other tests see the original.
        Dim before = TYPES_DB.DB10params.HBMPlogEvents
        Try
            Assert.True(Net_Database.DTB_LogModeSet(TestEngine.Request(), New List(Of TypedPair(Of String, Boolean)) From {New TypedPair(Of String, Boolean)("Database Log Events", Not before)}))
            Assert.Equal(Not before, Net_Database.DTB_LogModeGet(TestEngine.Request()).Single(Function(p) p.First = "Database Log Events").Second)
        Finally
            TYPES_DB.DB10params.HBMPlogEvents = before : TYPES_DB.DB10params.Save()
        End Try
    End Sub

    ''' <summary>
    ''' Saving a row format for an entity under a name writes Tools\EntitiesFormat.dat. Loading by
    ''' entity and name returns the one row, and after delete the load returns Nothing.
    ''' </summary>
    <Fact>
    Public Sub RowFormatIsSavedLoadedAndDeleted()
        NewDb("BFmt")
        Dim idx = AddEntity("BFmt", "Line")
        Dim fmt As New GenericSerializableHashtable(Of Integer, RowFormat)
        fmt.Add(1, New RowFormat)
        Net_Database.DTB_EntityRowsFormatSave(TestEngine.Request("BFmt"), idx, "Bold", fmt, True)
        Assert.True(File.Exists(Path.Combine(DbFolder("BFmt"), "Tools", "EntitiesFormat.dat")))
        Assert.Single(Net_Database.DTB_EntityRowsFormatLoad(TestEngine.Request("BFmt"), idx, "Bold"))
        Net_Database.DTB_EntityRowsFormatDelete(TestEngine.Request("BFmt"), idx, "Bold")
        Assert.Null(Net_Database.DTB_EntityRowsFormatLoad(TestEngine.Request("BFmt"), idx, "Bold"))
    End Sub

    ' Persistence: members and cube values reach disk and come back after an unload.

    <Fact>
    Public Sub PMembersSurviveAnUnloadAndReopen()
        ' Inserted members are on disk once the database is unloaded. The file is Vectors\E_ plus
        ' the idx padded to six digits plus .ent, so idx 11 gives E_000011.ent.
        NewDb("PEnt")
        Dim idx = AddEntity("PEnt", "Product")
        SetElements("PEnt", idx, DBActionEnum.Insert, New Element(0, "P1", "Bike"), New Element(0, "P2", "Car"))
        Assert.True(Net_Database.DTB_Unload(TestEngine.Request("PEnt"), True))
        Assert.True(File.Exists(Path.Combine(DbFolder("PEnt"), "Vectors", "E_" & idx.ToString("000000") & ".ent")))
        Dim r = Net_Database.DTB_OpenByName(TestEngine.Request("PEnt"))
        Assert.Equal(2, r.DD.GetEntity(idx).ItemNumber)
        Assert.True(Net_Database.DTB_CodeExists(TestEngine.Request("PEnt"), idx, 0, "P2"))
    End Sub

    <Fact>
    Public Sub PCubeValuesReadFromAFileSurviveASaveAndReopen()
        NewDb("PRead")
        Dim cust = AddEntity("PRead", "Customer")
        Dim c As New Cube With {.Idx = -1, .Extended = "Amount", .DataType = DataTypeEnum.Floating}
        ' The cube is dimensioned by month and customer and holds floating values. It is the first
        ' cube defined, which the later asserts read as V001 and as key 1.
        c.Version.Add(New CubeVersion With {.VersionNumber = 1, .Dimensions = {TimeEnts.Month, cust}.Select(Function(d) New Dimension With {.EntityIdx = d}).ToList})
        Net_Database.DTB_CubeDefine(TestEngine.Request("PRead"), c, CubeVersionsCreationMode.None, New List(Of DB_Group), False, False)
        Dim dir = Path.Combine(TestEngine.BoardFolder, "PReadFiles")
        Directory.CreateDirectory(dir)
        ' Three CSV rows carry a date, a customer code and a value. Their values 10, 5 and 2 add
        ' up to the 17 the asserts read back.
        File.WriteAllText(Path.Combine(dir, "s.csv"), "20210115;C01;10" & vbCrLf & "20210220;C02;5" & vbCrLf & "20210220;C01;2" & vbCrLf)
        Dim p As New AsciiDataReadProtocol With {.Title = "s", .Path = dir, .Pattern = "*.csv", .CSVMode = True, .CSVDelimiter = ";", .URL = "", .Encoding = ""}
        ' In CSV mode Start is the column number: column 1 is a date feeding the month entity,
        ' column 2 a customer code, and column 3 the value for cube 1.
        p.Fields.Add(New AsciiDataReadField With {.Start = 1, .Width = 8, .Type = DBManagerDataReaderFieldTypeEnum.BRDDT, .EntityIdx = TimeEnts.Month})
        p.Fields.Add(New AsciiDataReadField With {.Start = 2, .Width = 6, .Type = DBManagerDataReaderFieldTypeEnum.BRDCD, .EntityIdx = cust, .Mode = DBManagerReadTypeEnum.APPEND})
        p.Fields.Add(New AsciiDataReadField With {.Start = 3, .Width = 10, .Type = DBManagerDataReaderFieldTypeEnum.BRDHY, .HyperCubeIdx = 1})
        Dim idx = Net_DataRead.RED_SetAsciiProtocol(TestEngine.Request("PRead"), p, New List(Of DB_Group))
        ' Runs the protocol saved above by the idx it was given. FLW_SavePendingChanges then
        ' writes V0010001.bm5 to disk before the unload.
        Net_Procedure.FLW_DataRead(TestEngine.Request("PRead"), "", "", idx, DataReadProtocolType.Text, "all", False, True, False)
        Net_Procedure.FLW_SavePendingChanges(TestEngine.Request("PRead"), "", "", False)
        Assert.True(File.Exists(Path.Combine(DbFolder("PRead"), "V0010001.bm5")))
        Assert.True(Net_Database.DTB_Unload(TestEngine.Request("PRead"), True))
        Net_Database.DTB_OpenByName(TestEngine.Request("PRead"))
        ' Both value reads, one through Net_Interface and one through Net_Procedure, must give the
        ' 17 total after reopening from disk.
        Assert.Equal(17.0, Net_Interface.NET_GetValue(TestEngine.Request("PRead"), "V001", False))
        Assert.Equal(17.0, CDbl(Net_Procedure.FLW_GetCubeValue(TestEngine.Request("PRead"), "", "", "V001")))
        Assert.True(Net_Database.DTB_CubesSizeAndPeriods(TestEngine.Request("PRead"))(1).First.Size > 0)
    End Sub

    <Fact>
    Public Sub PClearedEntityIsReloadedFromItsExtract()
        NewDb("PTree")
        Dim idx = AddEntity("PTree", "Customer")
        SetElements("PTree", idx, DBActionEnum.Insert, New Element(0, "K1", "Ann"), New Element(0, "K2", "Bob"))
        ' The extract is taken while K1 and K2 exist. Clearing the entity removes K1, and the
        ' reload restores the members from that extract.
        Net_Procedure.FLW_AllTreesExtract(TestEngine.Request("PTree"), "", "", "", True)
        Net_Procedure.FLW_ClearEntity(TestEngine.Request("PTree"), "", "", idx)
        Assert.False(Net_Database.DTB_CodeExists(TestEngine.Request("PTree"), idx, 0, "K1"))
        Net_Procedure.FLW_AllTreesReload(TestEngine.Request("PTree"), "", "", "", False, False)
        Assert.True(Net_Database.DTB_CodeExists(TestEngine.Request("PTree"), idx, 0, "K2"))
        ' The reloaded members also reach disk: after unload and reopen the entity again counts 2
        ' members.
        Assert.True(Net_Database.DTB_Unload(TestEngine.Request("PTree"), True))
        Assert.Equal(2, Net_Database.DTB_OpenByName(TestEngine.Request("PTree")).DD.GetEntity(idx).ItemNumber)
    End Sub

    <Fact>
    Public Sub PBookedMembersAreWrittenByThePendingSaveAndByTheUnload()
        ' Saving by number with a threshold of 1000 keeps a single insert from being written on
        ' its own. This lets the test tell a pending save from an automatic one.
        Dim policy = ServerSettings.Default.SavingPolicy
        Try
            ServerSettings.Default.SavingPolicy = SavingPolicyEnum.ByNumber
            ServerSettings.Default.SavingPolicyChangesNR = 1000
            NewDb("PBook")
            Dim idx = AddEntity("PBook", "Store")
            Dim ent = Path.Combine(DbFolder("PBook"), "Vectors", "E_" & idx.ToString("000000") & ".ent")
            SetElements("PBook", idx, DBActionEnum.Insert, New Element(0, "S1", "North"))
            ' Right after the first insert the entity file does not exist yet.
            ' FLW_SavePendingChanges creates it.
            Assert.False(File.Exists(ent))
            Net_Procedure.FLW_SavePendingChanges(TestEngine.Request("PBook"), "", "", False)
            Assert.True(File.Exists(ent))
            SetElements("PBook", idx, DBActionEnum.Insert, New Element(0, "S2", "South"))
            ' S2 is never saved explicitly. The unload must write it, since the reopened entity
            ' counts 2 members.
            Assert.True(Net_Database.DTB_Unload(TestEngine.Request("PBook"), True))
            Assert.Equal(2, Net_Database.DTB_OpenByName(TestEngine.Request("PBook")).DD.GetEntity(idx).ItemNumber)
        Finally
            ' The policy is restored from the value read at the start, while the change count is
            ' set to 1.
            ServerSettings.Default.SavingPolicy = policy
            ServerSettings.Default.SavingPolicyChangesNR = 1
        End Try
    End Sub

    ' A big-data cube defined again as the engine gives it
    ' back (Partial sparsity, no versioning) keeps its tenMode instead of turning into a plain cube.
    <Fact>
    Public Sub BigDataCubeDefinedAgainAsReadBackStaysBigData()
        NewDb("EBig")
        Dim c As New Cube With {.Idx = -1, .Extended = "Big", .DataType = DataTypeEnum.Floating, .BigDataMode = 1,
                                .SparsityLevel = CubeSparsityLevel.TopBottom, .VersioningLevel = CubeVersioningLevel.VarOff}
        ' AddEntity runs inside the initializer, so the customer and product entities exist before
        ' the cube is defined.
        c.Version.Add(New CubeVersion With {.VersionNumber = 1, .Dimensions = {TimeEnts.Month, AddEntity("EBig", "Customer"), AddEntity("EBig", "Product")}.Select(Function(d) New Dimension With {.EntityIdx = d}).ToList})
        ' The cube goes in with TopBottom sparsity and comes back with Partial. Defining that
        ' returned cube again must keep BigDataMode 1 and a tenMode of 1 in the engine's DDv(1).
        Dim back = Net_Database.DTB_CubeDefine(TestEngine.Request("EBig"), c, CubeVersionsCreationMode.None, New List(Of DB_Group), False, False).DD.Cubes.Single()
        Assert.Equal(CubeSparsityLevel.Partial, back.SparsityLevel)
        back = Net_Database.DTB_CubeDefine(TestEngine.Request("EBig"), back, CubeVersionsCreationMode.None, New List(Of DB_Group), False, False).DD.Cubes.Single()
        Assert.Equal(1, back.BigDataMode)
        Assert.Equal(1S, BEng_DB.DTBs("EBig").DDv(1).tenMode)
    End Sub

    ' An image unpacked over a longer file of the database replaces it whole.
    <Fact>
    Public Sub DatabaseImageOverALongerFileLeavesNoneOfItsOldBytes()
        NewDb("BTrcSrc")
        NewDb("BTrcDst")
        Net_Database.DTB_SaveDatabaseFederator(TestEngine.Request("BTrcSrc"), "<fed>one</fed>")
        ' The destination's federator text is over 5000 characters, far longer than the source's,
        ' so any tail of the old file left behind would change what is read back.
        Net_Database.DTB_SaveDatabaseFederator(TestEngine.Request("BTrcDst"), "<fed>" & New String("x"c, 5000) & "</fed>")
        Dim img = Net_Database.TRP_DbImageGet(New DatabaseFileRequest With {.Database = "BTrcSrc", .Files = New List(Of String) From {"Federator.dat"}})
        img.DatabaseName = "BTrcDst"
        img.MoreActions = New List(Of String)
        Net_Database.TRP_DbImageSet(img)
        ' The destination must read exactly the source's short text, with nothing of its longer
        ' old content.
        Assert.Equal("<fed>one</fed>", Net_Database.DTB_LoadDatabaseFederator(TestEngine.Request("BTrcDst")))
    End Sub

End Class
