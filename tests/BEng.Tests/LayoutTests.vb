Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardUtilities

Public Class LayoutTests

    ''' <summary>Creates database Name (2020-2022) with an entity Customer of three members and a cube Sales by Month and Customer.</summary>
    Private Shared Function MakeDb(Name As String) As DataDictionary
        Dim dd = Net_Database.DTB_TimeSet(TestEngine.Request(Name), New DBManager_TimeProperties With {.YearFrom = 2020, .YearTo = 2022}, True).DD
        Dim ents As New GenericSerializableHashtable(Of CoreEntity, DBActionEnum)
        ents.Add(New CoreEntity With {.Idx = -1, .Description = "Customer", .CodeWidth = 6, .DescWidth = 20, .MaxItemNumber = 100}, DBActionEnum.Add)
        dd = Net_Database.DTB_EntitiesDefinitionSet(TestEngine.Request(Name), Nothing, ents, -1, False).DD
        Dim cust = dd.Entities.Values.First(Function(e) e.CoreEntity.Description = "Customer").Idx
        Dim cube As New Cube With {.Idx = -1, .Extended = "Sales", .DataType = DataTypeEnum.Num}
        Dim v As New CubeVersion With {.VersionNumber = 1}
        v.Dimensions.Add(New Dimension With {.EntityIdx = 1})
        v.Dimensions.Add(New Dimension With {.EntityIdx = cust})
        cube.Version.Add(v)
        dd = Net_Database.DTB_CubeDefine(TestEngine.Request(Name), cube, CubeVersionsCreationMode.None, Nothing, False, False).DD
        Dim els As New List(Of TypedPair(Of Element, DBActionEnum))
        For Each c In {"C1", "C2", "C3"}
            els.Add(New TypedPair(Of Element, DBActionEnum)(New Element(0, c, "Cust " & c), DBActionEnum.Insert))
        Next
        Return Net_Database.DTB_EntityElementsSet(TestEngine.Request(Name), cust, els).DD
    End Function

    Private Shared Function SalesLayout(Db As String, Optional Algorithm As String = Nothing) As CoreLayout
        Dim lay As New CoreLayout With {.Title = "Sales by customer", .DatabaseName = Db}
        Dim b As New InfocubeBlock With {.BlockType = 1, .Position = 0, .CubeName = "V001"}
        lay.Blocks.Add(b.ID, b)
        If Algorithm IsNot Nothing Then
            Dim a As New AlgorithmBlock With {.BlockType = 2, .Position = 1, .Algorithm = Algorithm}
            lay.Blocks.Add(a.ID, a)
        End If
        lay.Entities.Add(New LayoutEntity With {.EntityIdx = 11, .Group = EntityGroup.Row})
        lay.ByRowIdx.Add(11)
        Return lay
    End Function

    Private Shared Function Render(Db As String, lay As CoreLayout, Optional id As Guid = Nothing) As LayoutResponse
        If id = Guid.Empty Then id = Guid.NewGuid
        Dim args As New GenericSerializableHashtable(Of Guid, ExecuteLayoutArgument)
        args.Add(id, New ExecuteLayoutArgument With {.DBName = Db, .Layout = lay})
        Return Net_Interface.NET_LayoutToScreen(TestEngine.Request(Db), args, id)(id)
    End Function

    ''' <summary>The grid as text, a line per row, cells split by ";".</summary>
    Private Shared Function Grid(r As LayoutResponse) As String
        Dim s = ""
        For i = 0 To r.Values.GetLength(0) - 1
            For j = 0 To r.Values.GetLength(1) - 1
                s &= CStr(r.Values(i, j)) & If(j < r.Values.GetLength(1) - 1, ";", "")
            Next
            s &= vbLf
        Next
        Return s
    End Function

    ' Job 3: a layout by customer with a cube block and an algorithm block. With the stand-in key
    ' MDBenabled is False, so the cube block computes nothing; rows and the algorithm still come.
    <Fact>
    Public Sub LayoutToScreenGivesARowPerCustomer()
        MakeDb("A2Render")
        Dim r = Render("A2Render", SalesLayout("A2Render", "1+2"))
        Assert.Equal(BoardErrorCodes.NoError, r.ErrorCode)
        Dim g = Grid(r)
        Assert.Contains("1;C1 Cust C1;3" & vbLf & "2;C2 Cust C2;3" & vbLf & "3;C3 Cust C3;3", g)
    End Sub

End Class
