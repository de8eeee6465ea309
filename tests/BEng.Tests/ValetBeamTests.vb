Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities
Imports ValetSharedStructures
Imports ValetSharedStructures.TYPES_VLT

''' <summary>Valet import and blend (J12), predictive scenarios and clustering (J13).</summary>
Public Class ValetBeamTests

    Private Const Cust As Integer = 11

    Private Shared Function Req(db As String) As ClientRequestWithFilters
        Return TestEngine.Request(db)
    End Function

    Private Shared Sub NewDb(db As String)
        Net_Database.DTB_TimeSet(Req(db), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2022}, True)
    End Sub

    Private Shared Function WithValet(Of T)(f As Func(Of T)) As T
        Dim u = NetTask.oUsrList(TestEngine.TestUser)
        u.SecProfile.AllowValet = True
        Try
            Return f()
        Finally
            u.SecProfile.AllowValet = False
        End Try
    End Function

    Private Shared Function Shared_(file As String) As String
        Return Path.Combine(TestEngine.BoardFolder, "Dataset", "FastTrack", file)
    End Function

    ''' <summary>Writes a file into the shared Valet folder and lists the folder as a client does at connect.</summary>
    Private Shared Sub Share(file As String, text As String)
        IO.File.WriteAllText(Shared_(file), text)
        Net_Valet.VLT_GetValetFilesAtConnect(Req(""))
    End Sub

    Private Shared Function Cells(db As String, cube As Integer) As Integer
        Dim dv = BEng_DB.DTBs(db).DDv(cube)
        Return If(dv.BAR5064 Is Nothing, 0, dv.BAR5064.Count)
    End Function

    Private Shared Function Blend(db As String, file As String) As ActionResponse
        Return WithValet(Function() Net_Procedure.FLW_ValetDetectAndBlend(Req(db), file, "", True, ""))
    End Function

    ' J12 Valet import and blend

    <Fact>
    Public Sub DetectAndBlendOfASharedCsvBuildsEntitiesAndCubes()
        NewDb("V1Blend")
        Share("V1sales.csv", "Month;Customer;Sales" & vbLf & "202101;C1;10" & vbLf & "202102;C2;5" & vbLf & "202102;C1;2" & vbLf)
        Dim r = Blend("V1Blend", "V1sales.csv")
        Assert.Equal(2, r.DD.Entities(Cust).ItemNumber)
        Dim d = BEng_DB.DTBs("V1Blend")
        Assert.Equal("Sales", d.DDv(1).est.Trim)
        Assert.Equal(1, d.DDv(1).time) ' the month entity
        Assert.Equal(2, Cells("V1Blend", 1))
    End Sub

    <Fact>
    Public Sub AColumnNamedYearLandsOnTheYearEntity()
        NewDb("V1Year")
        Share("V1year.csv", "Year;Region;Units" & vbLf & "2021;North;1" & vbLf & "2022;South;2" & vbLf)
        Blend("V1Year", "V1year.csv")
        Assert.Equal(6, BEng_DB.DTBs("V1Year").DDv(1).time)
        Assert.Equal(2, Cells("V1Year", 1))
    End Sub

End Class
