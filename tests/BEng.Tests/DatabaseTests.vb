Imports BoardSharedStructures

Public Class DatabaseTests

    <Fact>
    Public Sub CreateDatabaseWritesItsTimeDictionary()
        Dim t As New DBManagement.DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2022, .ActiveQuarter = True}
        Dim r = Net_Database.DTB_TimeSet(TestEngine.Request("Sales"), t, True)
        Dim folder = Path.Combine(TestEngine.BoardFolder, "Database", "Sales.hbmp")
        Assert.True(File.Exists(Path.Combine(folder, "bm1Hdr.dat")))
    End Sub

End Class
