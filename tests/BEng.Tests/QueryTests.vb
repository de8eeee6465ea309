Imports System.Security.Principal
Imports System.Threading
Imports BoardSharedStructures
Imports BoardSharedStructures.DBManagement
Imports BoardSharedStructures.Security
Imports BoardUtilities

Public Class QueryTests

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

    Private Shared Function Query(Db As String, Text As String, Optional Pivot As Boolean = False) As LayoutResponse
        Return Net_WebServerPages.NET_GetLayoutResponse(TestEngine.Request(Db), Text, Pivot)
    End Function

    ''' <summary>
    ''' Runs Text as the fixture user through the query reader behind the pages, with the query count
    ''' on or off, and gives the layout that the reader built.
    ''' </summary>
    Private Shared Function Direct(Db As String, Text As String, Optional Unlimited As Boolean = True, Optional ByRef Layout As TYPES_Layout.LayoutType = Nothing) As LayoutResponse
        Dim was = NetWebServerPages.QueryUnlimited
        Dim rq = TestEngine.Request(Db)
        Dim oStm As COMMON_TYPES_NET.oStmType = Nothing
        Dim rc = PreStreamIN(oStm, rq)
        Try
            NetWebServerPages.QueryUnlimited = Unlimited
            Direct = NetWebServerPages.WSPgetLayoutResponse(oStm, Text, New FPSpreadParams(FPSpreadParams.OutputTypeEnum.LayoutResponse), False, rq)
            Layout = oStm.oLay
        Finally
            NetWebServerPages.QueryUnlimited = was
            PreStreamOUT(rq, oStm, rc)
        End Try
    End Function

    ' ---- The pages that sign in with a user name and password ----

    ' They sign in as the thread's principal with no cookie, so the full sign-in runs: a wrong
    ' password is refused, and a right one reaches the key check, which the stand-in key closes.
    <Fact>
    Public Sub WebPagesSignInIsRefusedByTheKey()
        TestEngine.SalesDatabase("QWeb")
        Dim u As New BoardUser("QWebUser") With {.PasswordEnabled = True, .PasswordHash = BoardAuthenticationObject.ComputePasswordHash("pw")}
        MasterAuthenticationObjects.Add(u.Name, u)
        Thread.CurrentPrincipal = New GenericPrincipal(New BoardIdentity(u.Name), New String() {})
        Try
            Dim q = "DATABASE ""QWeb""|BYROW ""Customer""|SHOW ""Sales"""
            Dim db As String = Nothing
            Dim calls As New List(Of Func(Of Object)) From {
                Function() Net_WebServerPages.WSP_GetArray(q, u.Name, "pw", False),
                Function() Net_WebServerPages.WSP_ExecuteQuery(q, u.Name, "pw", False, db),
                Function() Net_WebServerPages.WSP_GetDD("QWeb", u.Name, "pw"),
                Function() Net_WebServerPages.WSP_GetEntityElements("QWeb", "Customer", u.Name, "pw"),
                Function() Net_WebServerPages.WSP_GetEntityElements("QWeb", 11, u.Name, "pw")}
            For Each c In calls
                Dim ex = Assert.Throws(Of BoardServerException)(Function() c())
                Assert.Equal(KeyCtr.GetKeyErrorMessage, ex.InnerException.Message)
            Next
            Dim wrong = Assert.Throws(Of BoardServerException)(Function() Net_WebServerPages.WSP_GetDD("QWeb", u.Name, "nope"))
            Assert.Equal(BoardErrorCodes.WrongPassword, wrong.ErrorCode)
            Assert.False(NetTask.oUsrList.ContainsKey(u.Name))
        Finally
            MasterAuthenticationObjects.Remove(u.Name)
            TestEngine.UseTestPrincipal()
        End Try
    End Sub

    ' ---- The query reader (NET_GetLayoutResponse runs it as the signed-in user) ----

    ' Keywords in any case, rows split at "|", a table title, an entity block with its options;
    ' NOTOTALS drops the total row and END TABLE ends the reading.
    <Fact>
    Public Sub QueryRowsBuildTheGrid()
        TestEngine.RevenueDatabase("QRows")
        Dim r = Query("QRows", "database ""QRows""|TABLE ""Q title""|byrow ""Store"" nototals|show ""Revenue""|" &
                      "Show ""Store"" DisplayCode heading ""Code""|END TABLE|SHOW ""Count""")
        Assert.Equal(";;a;b" & vbLf & ";Q title;Revenue;Code" & vbLf & "1;Store ROM;150;ROM" & vbLf & "2;Store MIL;45.5;MIL" & vbLf & "3;Store TUR;8;TUR" & vbLf & "4;Store NAP;;NAP" & vbLf, Grid(r))
    End Sub

    ' A SELECT row keeps the elements it names, by name or by {index}.
    <Fact>
    Public Sub SelectRowsKeepTheNamedOrIndexedElements()
        TestEngine.SalesDatabase("QSel")
        Dim rest = "END SELECT|BYROW ""Customer""|SHOW ""Sales""|SHOW ""1+2"""
        Dim g = Grid(Query("QSel", "DATABASE ""QSel""|SELECT|""Customer"" ""C2""|" & rest))
        Assert.Contains("Cust C2", g)
        Assert.DoesNotContain("Cust C1", g)
        g = Grid(Query("QSel", "DATABASE ""QSel""|SELECT|""Customer"" {3}|" & rest))
        Assert.Contains("Cust C3", g)
        Assert.DoesNotContain("Cust C2", g)
    End Sub

    ' A function name becomes its block (Count: a counter), SORT orders the rows by the block,
    ' and BYCOLUMN spreads the years across.
    <Fact>
    Public Sub FunctionsSortAndColumnsShapeTheGrid()
        TestEngine.RevenueDatabase("QFun")
        Dim g = Grid(Query("QFun", "DATABASE ""QFun""|BYROW ""Store""|SHOW ""Revenue""|SHOW ""Count"" SORT"))
        Assert.Contains(";;Revenue;Counter" & vbLf & "1;Store NAP;;1" & vbLf & "2;Store TUR;8;2" & vbLf & "3;Store MIL;45.5;3" & vbLf & "4;Store ROM;150;4" & vbLf & ";TOTAL;203.5;4", g)
        g = Grid(Query("QFun", "DATABASE ""QFun""|BYROW ""Store""|BYCOLUMN ""Year""|SHOW ""Revenue""|SHOW ""1+2"""))
        Assert.Contains("Revenue" & vbLf & "2021", g)
        Assert.Contains("1;Store ROM;;150;;150;3" & vbLf & "2;Store MIL;;45.5;;45.5;3" & vbLf & "3;Store TUR;;8;;8;3" & vbLf & "4;Store NAP;;;;;3" & vbLf & ";TOTAL;;203.5;;203.5;12", g)
        ' "80-95" is the ranking function alone, no formula; "Rule" "title" adds that rule's block
        Dim rules As New RulesXmlList
        rules.Records.Add(New RecordRule With {.RuleIdx = 1, .Title = "Double", .EntityIdx = 11, .RuleElement = {New RuleElementType With {.ElementIdx = 4, .Formula = "ROM*2"}}})
        Net_Database.DTB_RulesSave(TestEngine.Request("QFun"), rules)
        Dim lay As TYPES_Layout.LayoutType = Nothing
        Direct("QFun", "DATABASE ""QFun""|BYROW ""Store""|SHOW ""Revenue""|SHOW ""80-95""|SHOW ""Rule"" ""Double""", Layout:=lay)
        Assert.Equal({"1:0", "3:6", "4:1"}, Enumerable.Range(1, lay.BlockNr).Select(Function(n) lay.Block(n).tipo & ":" & If(lay.Block(n).tipo = 4, lay.Block(n).RuleIdx, lay.Block(n).BlockFunction)).ToArray())
    End Sub

    ' Options of a SHOW row: REFERTO gives each entity the element after it (by name or {index}),
    ' TOTALBY and DETAILBY name entities, FILTER [a;b] is the range a to b, and KEEPTOP counts only
    ' after a SORT on an earlier row.
    <Fact>
    Public Sub ShowRowOptionsAreReadIntoTheBlock()
        TestEngine.SalesDatabase("QOpt")
        Dim lay As TYPES_Layout.LayoutType = Nothing
        Direct("QOpt", "DATABASE ""QOpt""|BYROW ""Customer""|SHOW ""Sales"" REFERTO [""Year"":{2} ""Customer"":""C3""] " &
               "TOTALBY [""Customer"" ""Year""] DETAILBY [""Year""] FILTER [100;500] KEEPTOP 2", Layout:=lay)
        Dim b = lay.Block(1)
        Assert.Equal({"6:2", "11:3"}, b.ReferTo.Select(Function(s) s.EntityIdx & ":" & s.ElementsList(0).ElementIdx).ToArray())
        Assert.Equal("00000110000006", b.TotalByLst)
        Assert.Equal(6S, b.AcrDDe)
        Assert.Equal({100.0, 500.0}, {lay.Cnd(0).MinValue, lay.Cnd(0).MaxValue})
        Assert.Equal(0, lay.KeepTop)
        Direct("QOpt", "DATABASE ""QOpt""|BYROW ""Customer""|SHOW ""Sales"" SORT|SHOW ""1+2"" KEEPTOP 2", Layout:=lay)
        Assert.Equal(2, lay.KeepTop)
    End Sub

    ' ---- Error paths: a failed query ends with its error ----

    <Fact>
    Public Sub FailedQueriesEndWithTheirError()
        TestEngine.RevenueDatabase("QErr")
        Dim Fails = Function(Text As String, Pivot As Boolean) Assert.Throws(Of BoardServerException)(Function() Query("QErr", Text, Pivot)).ErrorCode
        Assert.Equal(BoardErrorCodes.SERVER_DATABASE_NOT_FOUND, Fails("DATABASE ""QErrMissing""|BYROW ""Store""|SHOW ""Revenue""", False))
        ' no cube block: no view to compute the rows on
        Assert.Equal(CType(3001, BoardErrorCodes), Fails("DATABASE ""QErr""|BYROW ""Store""|SHOW ""1+2""", False))
        ' a pivot table needs an entity by row; with one it adds the row entity as a column
        Assert.Equal(BoardErrorCodes.CANNOT_DO_PIVOT_TABLE_ON_COL, Fails("DATABASE ""QErr""|SHOW ""Revenue""|SHOW ""1+2""", True))
        Assert.Contains("1;Store ROM;150;3;Store ROM", Grid(Query("QErr", "DATABASE ""QErr""|BYROW ""Store""|SHOW ""Revenue""|SHOW ""1+2""", True)))
    End Sub

    ' Without a key that frees them, pages have 10 queries a process; NET_GetLayoutResponse is
    ' unlimited.
    <Fact>
    Public Sub QueryCountLimitHoldsWithoutAKey()
        TestEngine.SalesDatabase("QLim")
        Dim q = "DATABASE ""QLim""|BYROW ""Customer""|SHOW ""Sales""|SHOW ""1+2"""
        Dim ex = Assert.Throws(Of BoardServerException)(Sub()
                                                            For i = 1 To 11
                                                                Direct("QLim", q, Unlimited:=False)
                                                            Next
                                                        End Sub)
        Assert.Equal(BoardErrorCodes.LICENSE_QUERY_LIMIT, ex.ErrorCode)
        Assert.NotNull(Query("QLim", q))
    End Sub

    ' The array page gives the grid from index 1, a row an array; the query page's body (as
    ' WSP_ExecuteQuery runs it) gives the cube's values and totals.
    <Fact>
    Public Sub ArrayPageIsTheGridFromIndexOne()
        TestEngine.RevenueDatabase("QArr")
        Dim rq = TestEngine.Request("QArr")
        Dim oStm As COMMON_TYPES_NET.oStmType = Nothing
        Dim rc = PreStreamIN(oStm, rq)
        Try
            Dim q = "DATABASE ""QArr""|BYROW ""Store""|SHOW ""Revenue""|SHOW ""1+2"""
            Dim a = NetWebServerPages.WSPgetArray(oStm, q, New FPSpreadParams(FPSpreadParams.OutputTypeEnum.AsArray), False, rq)
            Assert.Null(a(0))
            Assert.Equal({Nothing, "Store MIL", "45.5", "3"}, a(3).Select(Function(x) If(x Is Nothing, Nothing, CStr(x))).ToArray())
            Assert.EndsWith("1;Store ROM;150;3" & vbLf & "2;Store MIL;45.5;3" & vbLf & "3;Store TUR;8;3" & vbLf & "4;Store NAP;;3" & vbLf & ";TOTAL;203.5;12" & vbLf,
                            Grid(NetWebServerPages.WSPgetLayoutResponse(oStm, q, New FPSpreadParams(FPSpreadParams.OutputTypeEnum.AsArray), False, rq)))
            ' a failed query ends with its error, as on the layout page
            Dim ex = Assert.Throws(Of BoardServerException)(Function() NetWebServerPages.WSPgetArray(oStm, "DATABASE ""QArr""|BYROW ""Store""|SHOW ""1+2""", New FPSpreadParams(FPSpreadParams.OutputTypeEnum.AsArray), False, rq))
            Assert.Equal(CType(3001, BoardErrorCodes), ex.ErrorCode)
        Finally
            PreStreamOUT(rq, oStm, rc)
        End Try
    End Sub

End Class
