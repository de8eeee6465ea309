' Drives the engine's layout, selection, attachment, presentation, dataset-file, customisation and
' crawler entry points through Net_Interface and Net_Crawler, with each test building its own
' named database through TestEngine. Three helpers prepare the ground. EmptyDb makes a database
' with only a time range. SalesLayout builds a one-block layout on cube V001 with entity 11 by
' row. Render wraps a layout in the keyed table that NET_LayoutToScreen takes and reads the answer
' back by the same key. The crawler test changes the shared BEng_DB.CRW and puts it back in a
' Finally.
Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities

Public Class LayoutTests

    ''' <summary>
    ''' Makes the named database with the single year 2020 as its time range and nothing else, for
    ''' tests that need a database to exist but use no entity or cube.
    ''' </summary>
    Private Shared Sub EmptyDb(Name As String)
        Net_Database.DTB_TimeSet(TestEngine.Request(Name), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2020}, True)
    End Sub

    ''' <summary>
    ''' Builds a layout with one infocube block at position 0 on cube V001 and entity 11 as its only
    ''' row entity. The entity is entered both in Entities and in ByRowIdx. Callers change the
    ''' block's CubeName or add blocks before rendering.
    ''' </summary>
    Private Shared Function SalesLayout(Db As String) As CoreLayout
        Dim lay As New CoreLayout With {.Title = "Sales by customer", .DatabaseName = Db}
        Dim b As New InfocubeBlock With {.BlockType = T_INFOCUBE, .Position = 0, .CubeName = "V001"}
        ' Blocks is keyed by each block's own ID, so any further block is added under its own ID,
        ' as the second test does.
        lay.Blocks.Add(b.ID, b)
        lay.Entities.Add(New LayoutEntity With {.EntityIdx = 11, .Group = EntityGroup.Row})
        lay.ByRowIdx.Add(11)
        Return lay
    End Function

    ''' <summary>
    ''' NET_LayoutToScreen takes a table of layouts keyed by Guid and answers under the same keys. A
    ''' fresh Guid wraps this one layout, and its answer is picked out by that key.
    ''' </summary>
    Private Shared Function Render(Db As String, lay As CoreLayout) As LayoutResponse
        Dim id = Guid.NewGuid
        Dim args As New GenericSerializableHashtable(Of Guid, ExecuteLayoutArgument)
        args.Add(id, New ExecuteLayoutArgument With {.DBName = Db, .Layout = lay})
        Return Net_Interface.NET_LayoutToScreen(TestEngine.Request(Db), args, id)(id)
    End Function

    ' A block on a cube the database lacks finds no view; the layout answers with code 3001.
    <Fact>
    Public Sub LayoutOnAMissingCubeAnswers3001()
        TestEngine.SalesDatabase("A2NoCube")
        Dim lay = SalesLayout("A2NoCube")
        ' Values(0) is the block SalesLayout added. Only its cube name changes, so the row entity
        ' setup stays as it was.
        CType(lay.Blocks.Values(0), InfocubeBlock).CubeName = "V009"
        Assert.Equal(CType(3001, BoardErrorCodes), Render("A2NoCube", lay).ErrorCode)
    End Sub

    ' A block on a missing cube keeps the layout unservable even when a later block fits its cube.
    <Fact>
    Public Sub MissingCubeBeforeAFittingBlockAnswers3001()
        TestEngine.SalesDatabase("A2NoCube2")
        Dim lay = SalesLayout("A2NoCube2")
        CType(lay.Blocks.Values(0), InfocubeBlock).CubeName = "V009"
        ' The added block sits at position 1 on V001, so the error can only come from the first
        ' block's cube.
        Dim b As New InfocubeBlock With {.BlockType = T_INFOCUBE, .Position = 1, .CubeName = "V001"}
        lay.Blocks.Add(b.ID, b)
        Assert.Equal(CType(3001, BoardErrorCodes), Render("A2NoCube2", lay).ErrorCode)
    End Sub

    ' A selection based on a cube keeps the members that have data in it.
    <Fact>
    Public Sub SelectionBasedOnACubeKeepsTheMembersWithData()
        TestEngine.RevenueDatabase("A2Based")
        ' Two calls ask the same question, entity 11 against cube V001. The first returns the
        ' selection itself. The second returns it inside a request's filters, under the database
        ' name.
        Dim s = Net_Interface.NET_GetElementsBasedOn(TestEngine.Request("A2Based"), 11, "V001", False)
        Assert.Equal({1, 2, 3}, s.ElementsList.Select(Function(e) e.ElementIdx))
        Dim rq = Net_Interface.NET_GetRequestBasedOn(TestEngine.Request("A2Based"), 11, "V001", False)
        Assert.Equal({1, 2, 3}, rq.ClientFilters.Selections("A2Based").Single(Function(x) x.EntityIdx = 11).ElementsList.Select(Function(e) e.ElementIdx))
    End Sub

    ' An attachment written straight into a cube's archive is read back; NewValue 0 removes it.
    <Fact>
    Public Sub AttachmentIsWrittenReadAndRemoved()
        TestEngine.SalesDatabase("A2Blob")
        ' The same BLOBType instance addresses the write and both later reads, so all three refer
        ' to the same attachment.
        Dim t As New BLOBType With {.DDv = 10001, .pagf = 7, .f = 2}
        Dim w As New BLOBFileWriteInfo With {.Request = TestEngine.Request("A2Blob"), .BLOBtoSave = t,
            .Cell = New SpreadCellChangedClass With {.NewValue = 1}, .Stream = New MemoryStream(Text.Encoding.UTF8.GetBytes("note"))}
        Net_Interface.NET_SetBLOBtoDatabase(w)
        Dim q As New BLOBFileRequest With {.DbName = "A2Blob", .BlobFileAttributes = t}
        Using rd As New StreamReader(Net_Interface.NET_GetBLOBfromDatabase(q).Stream)
            Assert.Equal("note", rd.ReadToEnd())
        End Using
        ' Reusing the writer w keeps Request, BLOBtoSave and Stream unchanged, so only the cell
        ' value differs between the two writes.
        w.Cell.NewValue = 0
        Net_Interface.NET_SetBLOBtoDatabase(w)
        ' After the removal, the read does not return an empty stream. It throws, and the test
        ' checks the error code the exception carries.
        Assert.Equal(BoardErrorCodes.DtbFileMAKER_ERR, Assert.Throws(Of BoardServerException)(Function() Net_Interface.NET_GetBLOBfromDatabase(q)).ErrorCode)
    End Sub

    ' A presentation saved with its model and a scenario is listed, read back and deleted.
    <Fact>
    Public Sub PresentationIsSavedListedAndDeleted()
        Dim id = Guid.NewGuid
        ' Only an existing database is prepared; the presentation calls use no entity or cube.
        EmptyDb("A2Deck")
        Net_Interface.NET_SavePresentationInfo(TestEngine.Request("A2Deck"), New PresentationInfo With {.Id = id, .Name = "A2Deck", .Owner = TestEngine.TestUser})
        Net_Interface.NET_SavePresentationModel(TestEngine.Request("A2Deck"), id, New PresentationModel With {.Content = {1, 2, 3}})
        Dim sc = Guid.NewGuid
        ' The scenario is tied to the presentation only through PresentationId; NET_SaveScenario
        ' and NET_GetScenario take no request.
        Net_Interface.NET_SaveScenario(New ScenarioFileInfo With {.PresentationId = id, .ScenarioId = sc, .Stream = New MemoryStream({9})})
        Assert.Contains(Net_Interface.NET_GetAvailablePresentations(TestEngine.Request("A2Deck"), Nothing), Function(p) p.Id = id)
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, Net_Interface.NET_GetPresentationModel(TestEngine.Request("A2Deck"), id).Content)
        ' ReadByte returns the first stored byte, so 9 shows the one-byte stream came back intact.
        Assert.Equal(9, Net_Interface.NET_GetScenario(New ScenarioRequest With {.PresentationId = id, .ScenarioId = sc}).Stream.ReadByte())
        Net_Interface.NET_DeletePresentation(TestEngine.Request("A2Deck"), id)
        Assert.DoesNotContain(Net_Interface.NET_GetAvailablePresentations(TestEngine.Request("A2Deck"), Nothing), Function(p) p.Id = id)
    End Sub

    ' A file uploaded to the dataset folder is listed and deleted; names that leave the folder are refused.
    <Fact>
    Public Sub DatasetFileIsUploadedListedAndDeleted()
        EmptyDb("A2Files")
        Net_Interface.CLOUD_UploadFile(New CloudFileInfo With {.Request = TestEngine.Request("A2Files"), .FileName = "A2data.csv", .Stream = New MemoryStream({65, 66})})
        Assert.Contains("A2data.csv", Net_Interface.CLOUD_ListFiles(TestEngine.Request("A2Files")))
        Net_Interface.CLOUD_DeleteFile(TestEngine.Request("A2Files"), "A2data.csv")
        Assert.DoesNotContain("A2data.csv", Net_Interface.CLOUD_ListFiles(TestEngine.Request("A2Files")))
    End Sub

    ''' <summary>
    ''' A name that climbs out with .. and a name that goes into a subfolder both throw
    ''' BoardServerException, on delete and on upload alike.
    ''' </summary>
    <Fact>
    Public Sub DatasetRefusesNamesOutsideItsFolder()
        Assert.Throws(Of BoardServerException)(Sub() Net_Interface.CLOUD_DeleteFile(TestEngine.Request(), "..\A2x.txt"))
        Assert.Throws(Of BoardServerException)(Sub() Net_Interface.CLOUD_UploadFile(New CloudFileInfo With {.Request = TestEngine.Request(), .FileName = "sub\A2x.txt", .Stream = New MemoryStream({65})}))
    End Sub

    ' Customisations are written into the dataset folder.
    <Fact>
    Public Sub CustomizationIsSaved()
        Assert.True(Net_Interface.NET_SaveColorCustomization(TestEngine.Request(), "A2#112233"))
        Assert.True(Net_Interface.NET_SaveToolboxCustomization(TestEngine.Request(), "A2tools"))
        ' Each file in the Dataset folder is read whole. Assert.Contains on a list of strings
        ' needs an exact match, so each saved string must be the entire text of some file.
        Dim texts = Directory.GetFiles(Path.Combine(TestEngine.BoardFolder, "Dataset")).Select(Function(f) File.ReadAllText(f)).ToList()
        Assert.Contains("A2#112233", texts)
        Assert.Contains("A2tools", texts)
    End Sub

    ' The crawler lists the loaded databases; a search without a scan is refused.
    <Fact>
    Public Sub CrawlerListsDatabasesAndNeedsAScan()
        TestEngine.SalesDatabase("A2Crawl")
        Assert.Contains("A2Crawl", Net_Crawler.CRW_GetDbList(TestEngine.Request()))
        ' A two-letter search on a scanned database gives Nothing rather than an error.
        Assert.Null(Net_Crawler.CRW_Find(TestEngine.Request("A2Crawl"), "ab"))
        ' A server where no scan has run yet.
        Dim scanned = BEng_DB.CRW
        BEng_DB.CRW = Nothing
        Try
            Assert.Equal(BoardErrorCodes.CrawlerObjectDisabled, Assert.Throws(Of BoardServerException)(Function() Net_Crawler.CRW_Find(TestEngine.Request("A2Crawl"), "Cust")).ErrorCode)
        Finally
            BEng_DB.CRW = scanned
        End Try
    End Sub

End Class
