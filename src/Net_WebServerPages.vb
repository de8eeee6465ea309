''' <summary>
''' Runs layout and array queries and reads data dictionaries and entity members on behalf of
''' callers. NET_GetLayoutResponse works on the client's own request, while the WSP_ methods build a
''' fresh ClientRequest from a user name and password, tagged with the WSP constants and a new GUID.
''' Every method does its work between PreStreamIN and a PreStreamOUT in a Finally block, and
''' ReturnCode starts as NoValue so PreStreamOUT still receives a defined code if PreStreamIN
''' throws.
''' </summary>
Public NotInheritable Class Net_WebServerPages


    ''' <summary>
    ''' Each WSP_ request carries these as FullMethodName and TaskDescription, so all of them share
    ''' one method name however many run at once.
    ''' </summary>
    Const WSP_TASK_METHOD As String = "WSP"
    Const WSP_TASK_DESCRIPTION As String = "WSP_Query"


#Region "WSP_GetLayoutResponse"


    Public Shared Function NET_GetLayoutResponse(ByVal Request As BoardSharedStructures.ClientRequest, ByVal Query As String, ByVal PivotTable As Boolean) As BoardSharedStructures.LayoutResponse
        Dim oSV As COMMON_TYPES_NET.oStmType
        Dim ReturnCode As InnedModeEnum = InnedModeEnum.NoValue
        Try
            ReturnCode = PreStreamIN(oSV, Request)
            ' QueryUnlimited is set only by this entry point, and nothing in this class sets it
            ' back.
            QueryUnlimited = True
            ' This path asks for LayoutResponse output, whereas WSP_ExecuteQuery calls the same
            ' WSPgetLayoutResponse with AsArray.
            Dim Param As New FPSpreadParams(FPSpreadParams.OutputTypeEnum.LayoutResponse)
            Return WSPgetLayoutResponse(oSV, Query, Param, PivotTable, Request)
        Finally
            PreStreamOUT(Request, oSV, ReturnCode)
        End Try
    End Function
#End Region

#Region "WSP_GetArray"
    <BoardUtilities.BoardMasterIgnoreMethod()> _
    Public Shared Function WSP_GetArray(ByVal Query As String, ByVal UserName As String, ByVal Password As String, ByVal PivotTable As Boolean) As Object()()
        Dim oSV As COMMON_TYPES_NET.oStmType = New COMMON_TYPES_NET.oStmType
        Dim Request As BoardSharedStructures.ClientRequest = New BoardSharedStructures.ClientRequest()
        Request.Username = UserName
        Request.Password = Password
        Request.TaskDescription = WSP_TASK_DESCRIPTION
        Request.FullMethodName = WSP_TASK_METHOD
        ' A new GUID per call makes each invocation a separate task even when the same user
        ' repeats the same query.
        Request.TaskID = System.Guid.NewGuid()
        Dim ReturnCode As InnedModeEnum = InnedModeEnum.NoValue
        Try
            ReturnCode = PreStreamIN(oSV, Request)
            Dim Param As New FPSpreadParams(FPSpreadParams.OutputTypeEnum.AsArray)
            WSP_GetArray = WSPgetArray(oSV, Query, Param, PivotTable, Request)
            ' The database name is copied only after the query succeeds, so PreStreamOUT finds it
            ' on Request for successful calls, and it is not copied when the query throws.
            Request.DbName = oSV.oDtb.DbNam
        Catch ex As Exception
            Throw ex
        Finally
            PreStreamOUT(Request, oSV, ReturnCode)
        End Try
    End Function
#End Region

#Region "WSP_ExecuteQuery"
    <BoardUtilities.BoardMasterIgnoreMethod()> _
    Public Shared Function WSP_ExecuteQuery(ByVal Query As String, ByVal UserName As String, ByVal Password As String, ByVal PivotTable As Boolean, ByRef DbName As String) As BoardSharedStructures.LayoutResponse
        Dim oSV As COMMON_TYPES_NET.oStmType = New COMMON_TYPES_NET.oStmType
        Dim Request As BoardSharedStructures.ClientRequest = New BoardSharedStructures.ClientRequest()
        Request.Username = UserName
        Request.Password = Password
        Request.TaskDescription = WSP_TASK_DESCRIPTION
        Request.FullMethodName = WSP_TASK_METHOD
        Request.TaskID = System.Guid.NewGuid()
        Request.CacheVersion = String.Empty
        Dim ReturnCode As InnedModeEnum = InnedModeEnum.NoValue
        Try
            ReturnCode = PreStreamIN(oSV, Request)
            Dim Param As New FPSpreadParams(FPSpreadParams.OutputTypeEnum.AsArray)
            WSP_ExecuteQuery = WSPgetLayoutResponse(oSV, Query, Param, PivotTable, Request)
            Request.DbName = oSV.oDtb.DbNam
            ' The ByRef DbName tells the caller which database the session answered from; on an
            ' exception it keeps its incoming value.
            DbName = oSV.oDtb.DbNam
        Catch ex As Exception
            Throw ex
        Finally
            PreStreamOUT(Request, oSV, ReturnCode)
        End Try
    End Function
#End Region

#Region "WSP_GetDD"
    <BoardUtilities.BoardMasterIgnoreMethod()> _
    Public Shared Function WSP_GetDD(ByVal DbName As String, ByVal UserName As String, ByVal Password As String) As BoardSharedStructures.DataDictionary
        Dim oSV As COMMON_TYPES_NET.oStmType = New COMMON_TYPES_NET.oStmType
        Dim Request As BoardSharedStructures.ClientRequest = New BoardSharedStructures.ClientRequest()
        Request.DbName = DbName
        Request.Username = UserName
        Request.Password = Password
        Request.TaskDescription = WSP_TASK_DESCRIPTION
        Request.FullMethodName = WSP_TASK_METHOD
        Request.TaskID = System.Guid.NewGuid()
        Request.CacheVersion = String.Empty
        Dim ReturnCode As InnedModeEnum = InnedModeEnum.NoValue
        Try
            ReturnCode = PreStreamIN(oSV, Request)
            ' No query runs here; the result is whatever DDChangedAsk returns for the session's
            ' database object.
            WSP_GetDD = oSV.oDtb.DDChangedAsk(oSV, "")
        Catch ex As Exception
            Throw ex
        Finally
            PreStreamOUT(Request, oSV, ReturnCode)
        End Try
    End Function
#End Region

#Region "WSP_GetEntityElements"
    <BoardUtilities.BoardMasterIgnoreMethod()> _
    Public Shared Function WSP_GetEntityElements(ByVal DbName As String, ByVal EntityExtendedName As String, ByVal UserName As String, ByVal Password As String) As List(Of BoardSharedStructures.Element)
        Dim oSV As COMMON_TYPES_NET.oStmType = New COMMON_TYPES_NET.oStmType
        Dim Request As BoardSharedStructures.ClientRequestWithFilters = New BoardSharedStructures.ClientRequestWithFilters()
        Request.DbName = DbName
        Request.Username = UserName
        Request.Password = Password
        Request.TaskDescription = WSP_TASK_DESCRIPTION
        Request.FullMethodName = WSP_TASK_METHOD
        Request.TaskID = System.Guid.NewGuid()
        Request.CacheVersion = String.Empty
        Dim ReturnCode As InnedModeEnum = InnedModeEnum.NoValue
        Dim Found As Boolean
        Try
            ReturnCode = PreStreamIN(oSV, Request)
            ' The session is reopened read-only on DbName before the entity table is searched; the
            ' index-based overload does not do this.
            BEng_DB.BDB_SessionOpen_Reset(oSV, DbName, True, DbModeEnum.READ_ONLY, False)
            EntityExtendedName = EntityExtendedName.ToLower()
            ' Entities are numbered from 1 to DDeNr, and the first one whose extended name matches
            ' after trimming and lowercasing wins, so " Customer " finds "customer"; with DDeNr of
            ' 0 the loop is skipped and the entity is reported missing.
            For i As Short = 1 To oSV.oDtb.DDeNr
                If Trim(oSV.oDtb.DDe(i).est.ToLower()) = Trim(EntityExtendedName) Then
                    Found = True
                    ' More than 300 items is refused, so an entity of exactly 300 still returns
                    ' its members; the other overload throws "Too Many Members" with different
                    ' capitals, which matters to callers that compare messages.
                    If oSV.oDtb.DDe(i).ItemNr > 300 Then
                        Throw New Exception("Too many members")
                    End If
                    AnswerSel(oSV, Request, Nothing, Nothing, True, 0)
                    ' The members are fetched with the loop index i as the entity number.
                    WSP_GetEntityElements = AsyNoUseGetSel(oSV, 0, 0, i, False, BoardUtilities.SearchOption.Contains, Nothing, False).Elements
                    Exit For
                End If
            Next
            If Not Found Then Throw New Exception("Entity Not Found")
        Catch ex As Exception
            Throw ex
        Finally
            PreStreamOUT(Request, oSV, ReturnCode)
        End Try
    End Function
#End Region

#Region "WSP_GetEntityElements"
    <BoardUtilities.BoardMasterIgnoreMethod()> _
        Public Shared Function WSP_GetEntityElements(ByVal DbName As String, ByVal EntityIdx As Integer, ByVal UserName As String, ByVal Password As String) As List(Of BoardSharedStructures.Element)
        Dim oSV As COMMON_TYPES_NET.oStmType = New COMMON_TYPES_NET.oStmType
        Dim Request As BoardSharedStructures.ClientRequestWithFilters = New BoardSharedStructures.ClientRequestWithFilters()
        Request.DbName = DbName
        Request.Username = UserName
        Request.Password = Password
        Request.TaskDescription = WSP_TASK_DESCRIPTION
        Request.FullMethodName = WSP_TASK_METHOD
        Request.TaskID = System.Guid.NewGuid()
        Request.CacheVersion = String.Empty
        Dim ReturnCode As InnedModeEnum = InnedModeEnum.NoValue
        Try
            ReturnCode = PreStreamIN(oSV, Request)
            ' EntTbl maps the caller's index to an internal entity number, and 0 from it means
            ' there is no such entity.
            Dim oEntIdx As Short = oSV.oDtb.EntTbl(EntityIdx)
            If oEntIdx = 0 Then Throw New Exception("Entity Not Found")
            If oSV.oDtb.DDe(oEntIdx).ItemNr > 300 Then Throw New Exception("Too Many Members")

            AnswerSel(oSV, Request, Nothing, Nothing, True, 0)
            WSP_GetEntityElements = AsyNoUseGetSel(oSV, 0, 0, oEntIdx, False, BoardUtilities.SearchOption.Contains, Nothing, False).Elements
        Catch ex As Exception
            Throw ex
        Finally
            PreStreamOUT(Request, oSV, ReturnCode)
        End Try
    End Function
#End Region

End Class
