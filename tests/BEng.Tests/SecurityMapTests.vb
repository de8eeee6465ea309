Imports System.Security.Principal
Imports System.Threading
Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardSharedStructures.Security
Imports BoardUtilities

''' <summary>The security map: the ~Security database (users, profiles, languages, disabled
''' users, folder profiles) and the ~X companion of a database X (entities and cubes per user). The
''' layouts over the map's cubes fill the maps; sign-in refuses a new user at the key before it reads them.</summary>
Public Class SecurityMapTests

    Private Shared Function Req(Optional db As String = "") As ClientRequestWithFilters
        Return TestEngine.Request(db)
    End Function

    Private Shared Function Cb(name As String, type As DataTypeEnum, ParamArray dims As Integer()) As Tuple(Of String, DataTypeEnum, Integer())
        Return Tuple.Create(name, type, dims)
    End Function

    ''' <summary>Creates db (2020-2021) with the entities (11 on), where it names some, and defines the cubes (description, data type, entity indexes).</summary>
    Private Shared Sub MakeDb(db As String, entities As String(), ParamArray cubes As Tuple(Of String, DataTypeEnum, Integer())())
        If entities.Length > 0 Then Net_Database.DTB_TimeSet(Req(db), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2021}, True)
        For Each n In entities
            Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
            ents.Add(New CoreEntity With {.Idx = -1, .Description = n, .CodeWidth = 0, .DescWidth = 0, .MaxItemNumber = 1000}, DBActionEnum.Add)
            Net_Database.DTB_EntitiesDefinitionSet(Req(db), Nothing, ents, -1, False)
        Next
        For Each cu In cubes
            Dim cube As New Cube With {.Idx = -1, .Extended = cu.Item1, .DataType = cu.Item2}
            cube.Version.Add(New CubeVersion With {.VersionNumber = 1})
            For Each d In cu.Item3
                cube.Version(0).Dimensions.Add(New Dimension With {.EntityIdx = d})
            Next
            Net_Database.DTB_CubeDefine(Req(db), cube, CubeVersionsCreationMode.None, Nothing, False, False)
        Next
    End Sub

    ''' <summary>~Security as the reload reads it: Users 11, Profiles 12, Languages 13, Folder Profile List 14.</summary>
    Private Shared Sub MakeSecurityDb(entities As String())
        MakeDb("~Security", entities,
               Cb("Users Profile", DataTypeEnum.Text, 11), Cb("Users Language", DataTypeEnum.Alfanumeric, 11),
               Cb("Users Disabled", DataTypeEnum.Num, 11), Cb("Assigned Folders Profiles", DataTypeEnum.BinaryBoolean, 11, 14))
    End Sub

    ''' <summary>Codes, or descriptions, of the members of an entity of a loaded database.</summary>
    Private Shared Function Members(db As String, entity As Integer, Optional descriptions As Boolean = False) As List(Of String)
        Dim x = BEng_DB.DTBs(db).ENT(entity).XCDR
        Dim n = If(descriptions, x.lstDES_Count, x.lstCOD_Count)
        Return Enumerable.Range(1, n).Select(Function(k) If(descriptions, x.lstDES_Get(k), x.lstCOD_Get(k))).ToList
    End Function

    Private Shared Sub AddMember(db As String, entity As Integer, code As String)
        Net_Database.DTB_EntityElementsSet(Req(db), entity, New List(Of TypedPair(Of Element, DBActionEnum)) From {
            New TypedPair(Of Element, DBActionEnum)(New Element(0, code, code), DBActionEnum.Insert)})
    End Sub

    Private Shared Function Map(ParamArray users As String()) As Dictionary(Of String, String)
        Return users.ToDictionary(Function(u) u, Function(u) "YMapProf")
    End Function

    ''' <summary>Runs Body, then drops the users, profiles and databases named, and gives back the
    ''' maps, the database list and the security flags as they were.</summary>
    Private Shared Sub WithMap(dbs As String(), users As String(), profiles As String(), body As Action)
        TestEngine.Start()
        Dim active = BEng_DB.DTBsSecurityActive, activeDbs = BEng_DB.DTBSecurityActive.ToList, list = BEng_DB.DtbList
        Dim sec = BEng_DB.DTBsSecurity, lng = BEng_DB.DTBsLanguage, dis = BEng_DB.DTBsDisabled, fld = BEng_DB.DTBsFolderProfiles
        Try
            body()
        Finally
            BEng_DB.DTBsSecurityActive = False
            For Each u In users.Where(Function(x) NetSecurity.MasterAuthenticationObjects.ContainsKey(x))
                Net_Security.SEC_DeleteUser(Req, u)
            Next
            For Each p In profiles.Where(Function(x) NetSecurity.MasterProfiles.ContainsKey(x))
                Net_Security.SEC_DeleteUserProfile(Req, p)
            Next
            For Each db In dbs.Where(Function(x) Directory.Exists(Path.Combine(TestEngine.BoardFolder, "Database", x & ".hbmp")))
                Net_Database.DTB_DeleteDataBase(Req(db))
                BEng_DB.DTBs.Remove(db) ' "~" databases are never unloaded.
            Next
            BEng_DB.DTBsSecurityActive = active : BEng_DB.DtbList = list
            BEng_DB.DTBSecurityActive.Clear() : BEng_DB.DTBSecurityActive.AddRange(activeDbs)
            BEng_DB.DTBsSecurity = sec : BEng_DB.DTBsLanguage = lng : BEng_DB.DTBsDisabled = dis : BEng_DB.DTBsFolderProfiles = fld
        End Try
    End Sub

    ''' <summary>Reads lines "user;profile;disabled" into Users Profile (1) and Users Disabled (3) of ~Security,
    ''' or lines "user;profile" into Users Profile alone where withDisabled is False.</summary>
    Private Shared Sub ReadUsers(csv As String, Optional withDisabled As Boolean = True)
        Dim dir = Path.Combine(TestEngine.BoardFolder, "YMapFiles")
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "users.csv"), csv.Replace("|", vbCrLf) & vbCrLf)
        Dim p As New AsciiDataReadProtocol With {.Title = "users", .Path = dir, .Pattern = "*.csv", .CSVMode = True, .CSVDelimiter = ";", .URL = "", .Encoding = ""}
        p.Fields.Add(New AsciiDataReadField With {.Start = 1, .Width = 20, .Type = DBManagerDataReaderFieldTypeEnum.BRDCD, .EntityIdx = 11})
        p.Fields.Add(New AsciiDataReadField With {.Start = 2, .Width = 20, .Type = DBManagerDataReaderFieldTypeEnum.BRDHY, .HyperCubeIdx = 1})
        If withDisabled Then p.Fields.Add(New AsciiDataReadField With {.Start = 3, .Width = 4, .Type = DBManagerDataReaderFieldTypeEnum.BRDHY, .HyperCubeIdx = 3})
        Dim idx = Net_DataRead.RED_SetAsciiProtocol(Req("~Security"), p, New List(Of DB_Group))
        Net_Procedure.FLW_DataRead(Req("~Security"), "P", "", idx, DataReadProtocolType.Text, "all", False, False, False)
    End Sub

    ' The start turns the map on when ~Security exists; a profile saved reloads it: users, profiles
    ' and languages are merged in, members no longer listed get "(*) " once; the maps are built
    ' only once all three lists have members, here by the reload after a data read into the map's
    ' cubes: a user's profile from Users Profile, the disabled users from the nonzero cells of Users Disabled.
    <Fact>
    Public Sub SecurityDatabaseIsMergedAndADataReadFillsItsMaps()
        WithMap({"~Security"}, {"YMapAnn", "YMapBob"}, {"YMapProf"},
            Sub()
                MakeSecurityDb({"Users", "Profiles", "Languages", "Folder Profile List"})
                AddMember("~Security", 11, "YMapGone")
                Net_Security.SEC_ModifyUser(Req, New BoardUser("YMapAnn"))
                Net_Security.SEC_ModifyUser(Req, New BoardUser("YMapBob"))
                Z_Users.DtbListLoad()
                Assert.True(BEng_DB.DTBsSecurityActive)
                Net_Security.SEC_CreateUserProfile(Req, New BoardSecurityProfile With {.ProfileName = "YMapProf"})
                Assert.Contains("YMapAnn", Members("~Security", 11))
                Assert.Contains("YMapProf", Members("~Security", 12))
                Assert.Contains("English", Members("~Security", 13, True))
                Assert.Null(BEng_DB.DTBsSecurity)
                ReadUsers("YMapAnn;YMapProf;0|YMapBob;;1")
                Assert.Equal("YMapProf", BEng_DB.DTBsSecurity("YMapAnn"))
                Assert.False(BEng_DB.DTBsSecurity.ContainsKey("YMapBob"))
                Assert.Equal({"YMapBob"}, BEng_DB.DTBsDisabled.Keys)
                Net_Security.SEC_DeleteUserProfile(Req, "YMapProf")
                Dim descs = Members("~Security", 11, True)
                Assert.Contains("(*) YMapGone", descs)
                Assert.DoesNotContain("(*) (*) YMapGone", descs)
                Assert.Contains("YMapAnn", descs)
            End Sub)
    End Sub

    ' The Users Disabled cube is optional: without it the reload still maps each user's profile,
    ' and no user is disabled.
    <Fact>
    Public Sub SecurityDatabaseWithoutTheDisabledCubeStillMapsTheProfiles()
        WithMap({"~Security"}, {"YMapAnn"}, {"YMapProf"},
            Sub()
                MakeDb("~Security", {"Users", "Profiles", "Languages", "Folder Profile List"},
                       Cb("Users Profile", DataTypeEnum.Text, 11), Cb("Users Language", DataTypeEnum.Alfanumeric, 11),
                       Cb("Assigned Folders Profiles", DataTypeEnum.BinaryBoolean, 11, 14))
                Net_Security.SEC_ModifyUser(Req, New BoardUser("YMapAnn"))
                Z_Users.DtbListLoad()
                Net_Security.SEC_CreateUserProfile(Req, New BoardSecurityProfile With {.ProfileName = "YMapProf"})
                ReadUsers("YMapAnn;YMapProf", False)
                Assert.Equal("YMapProf", BEng_DB.DTBsSecurity("YMapAnn"))
                Assert.Empty(BEng_DB.DTBsDisabled)
            End Sub)
    End Sub

    ' A reload that finds the structure incomplete leaves every lookup Nothing, not one stale.
    <Fact>
    Public Sub ReloadOfAnIncompleteSecurityDatabaseClearsEveryMap()
        WithMap({"~Security"}, {}, {"YMapProf"},
            Sub()
                MakeSecurityDb({"Users", "Profiles", "Folder Profile List"})
                Z_Users.DtbListLoad()
                BEng_DB.DTBsSecurity = Map("YMapBob") : BEng_DB.DTBsLanguage = Map("YMapBob")
                BEng_DB.DTBsDisabled = New Dictionary(Of String, Boolean) From {{"YMapBob", True}}
                BEng_DB.DTBsFolderProfiles = New Dictionary(Of String, List(Of Guid)) From {{"YMapBob", New List(Of Guid)}}
                Net_Security.SEC_CreateUserProfile(Req, New BoardSecurityProfile With {.ProfileName = "YMapProf"})
                Assert.Null(BEng_DB.DTBsSecurity)
                Assert.Null(BEng_DB.DTBsLanguage)
                Assert.Null(BEng_DB.DTBsDisabled)
                Assert.Null(BEng_DB.DTBsFolderProfiles)
            End Sub)
    End Sub

    ' Sign-in of a user that the map lists as disabled and maps to a profile: the key refusal (its
    ' message, not the disabled refusal's) comes first, so neither the disabled refusal nor the
    ' mapped profile is reached.
    <Fact>
    Public Sub DisabledAndMappedUserIsRefusedAtTheKeyFirst()
        WithMap({}, {"YMapBob"}, {},
            Sub()
                Net_Security.SEC_ModifyUser(Req, New BoardUser("YMapBob") With {.PasswordEnabled = True, .PasswordHash = BoardAuthenticationObject.ComputePasswordHash("pw")})
                BEng_DB.DTBsSecurityActive = True
                BEng_DB.DTBsSecurity = Map("YMapBob")
                BEng_DB.DTBsDisabled = New Dictionary(Of String, Boolean) From {{"YMapBob", True}}
                Thread.CurrentPrincipal = New GenericPrincipal(New BoardIdentity("YMapBob"), New String() {})
                Try
                    Dim ex = Assert.ThrowsAny(Of BoardServerException)(Function() Net_Interface.NET_Connect(New ClientRequest With {.TaskID = Guid.NewGuid, .Password = "pw"},
                        False, False, KeyFileController.LicenseEnum.None, False, False, False, False, "", 0, Nothing))
                    Assert.Equal(KeyCtr.GetKeyErrorMessage, ex.Message)
                    Assert.False(NetTask.oUsrList.ContainsKey("YMapBob"))
                Finally
                    TestEngine.UseTestPrincipal()
                End Try
            End Sub)
    End Sub

    ' The companion ~YMapDb of YMapDb: a cube defined in YMapDb reloads it, its Entities and Cubes
    ' list YMapDb's entities and cubes, a deleted cube is marked "(*) ", and the per-user maps are
    ' built once all three lists have members: a row per user, a cell per entity (the member script
    ' read into Entity Members) and the codes of the read-only cubes in lowercase.
    <Fact>
    Public Sub CompanionDatabaseListsTheEntitiesAndCubesOfItsDatabaseAndMapsItsCells()
        WithMap({"YMapDb", "~YMapDb"}, {}, {},
            Sub()
                MakeDb("YMapDb", {"Customer"}, Cb("Sales", DataTypeEnum.Num, 11))
                MakeDb("~YMapDb", {"Users", "Entities", "Cubes"}, Cb("Entity Members", DataTypeEnum.Text, 11, 12),
                       Cb("Cubes Readonly", DataTypeEnum.Num, 11, 13), Cb("Cubes Exclude", DataTypeEnum.Num, 11, 13))
                AddMember("~YMapDb", 11, "YMapGone")
                Z_Users.DtbListLoad()
                Assert.Contains("YMapDb", BEng_DB.DTBSecurityActive)
                MakeDb("YMapDb", {}, Cb("Cost", DataTypeEnum.Num, 11))
                Assert.Null(BEng_DB.DTBs("YMapDb").SctUsrEntsDic)
                Assert.Contains("Customer", Members("~YMapDb", 12, True))
                Assert.Equal({"Sales", "Cost"}, Members("~YMapDb", 13, True))
                Dim dd = Net_Database.DTB_OpenByName(Req("YMapDb")).DD
                Net_Database.DTB_CubeDelete(Req("YMapDb"), dd.Cubes.Single(Function(x) x.Extended.Trim = "Cost").Name, dd.CubeGroups)
                Assert.Equal({"Sales", "(*) Cost"}, Members("~YMapDb", 13, True))
                Assert.Contains("(*) YMapGone", Members("~YMapDb", 11, True))
                ' user; entity D011; its member script; cube V001 read-only
                Dim dir = Path.Combine(TestEngine.BoardFolder, "YMapDbFiles")
                Directory.CreateDirectory(dir)
                File.WriteAllText(Path.Combine(dir, "x.csv"), "YMapGone;D011;C1;V001;1" & vbCrLf)
                Dim p As New AsciiDataReadProtocol With {.Title = "x", .Path = dir, .Pattern = "*.csv", .CSVMode = True, .CSVDelimiter = ";", .URL = "", .Encoding = ""}
                For Each f In {Tuple.Create(1, 11, 0), Tuple.Create(2, 12, 0), Tuple.Create(3, 0, 1), Tuple.Create(4, 13, 0), Tuple.Create(5, 0, 2)}
                    p.Fields.Add(New AsciiDataReadField With {.Start = f.Item1, .Width = 20, .Type = If(f.Item2 > 0, DBManagerDataReaderFieldTypeEnum.BRDCD, DBManagerDataReaderFieldTypeEnum.BRDHY), .EntityIdx = f.Item2, .HyperCubeIdx = f.Item3})
                Next
                Net_Procedure.FLW_DataRead(Req("~YMapDb"), "P", "", Net_DataRead.RED_SetAsciiProtocol(Req("~YMapDb"), p, New List(Of DB_Group)), DataReadProtocolType.Text, "all", False, False, False)
                Dim cells = BEng_DB.DTBs("YMapDb").SctUsrEntsDic("(*) YMapGone")
                Assert.Equal("Customer", cells.Single().First)
                Assert.Equal("C1", cells.Single().Second)
                Assert.Equal("v001", BEng_DB.DTBs("YMapDb").SctUsrCubesDic("(*) YMapGone")) ' read-only: the code in lowercase, as the cube write check looks it up
            End Sub)
    End Sub

End Class
