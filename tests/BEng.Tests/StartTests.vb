' Tests of engine start-up: the engine's own start is refused at the key check, and the start-up
' steps run after it still lay out the base folder tree.
Imports BoardSharedStructures

Public Class StartTests

    <Fact>
    Public Sub StartIsRefusedWithoutAValidKey()
        TestEngine.Start()
        ' Start catches the refusal and keeps it in StartError instead of letting it throw.
        Dim ex = Assert.IsType(Of BoardServerException)(TestEngine.StartError)
        Assert.Contains("licence", ex.Message.ToLower())
        Assert.False(KeyCtr.KeyMasterFileOK)
    End Sub

    <Fact>
    Public Sub StartUpBehindTheKeyCheckLaysOutTheBaseFolder()
        TestEngine.Start()
        For Each folder In {"Capsules", "Database", "Datamart", "Dataset", "Dataset/Log", "Dataset/FastTrack", "Job", "Users"}
            Assert.True(Directory.Exists(Path.Combine(TestEngine.BoardFolder, folder)), folder)
        Next
        ' Both sides are compared with "\" as the only separator, so a mix of slash styles doesn't
        ' fail the test.
        Assert.Equal(TestEngine.BoardFolder.Replace("/", "\"), BEng_DB.pathBASE.Replace("/", "\"))
    End Sub

End Class
