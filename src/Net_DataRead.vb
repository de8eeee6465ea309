' Server-side entry points that let a client read and maintain data-reader settings: external
' connector queries and connections, SAP-style connections, SQL/ODBC connections and tables,
' ASCII/CSV file previews, and the stored reader protocols with their groups. Every method except
' four metadata lookups follows one bracket: PreStreamIN is given a local oStm and the Request and
' returns a mode, LicenseLevelCheck runs on oStm.oUsr at level 0, the work is handed to
' DataReadParams, DReadProtocols, DReadConnections, SKE_Main, BoardConnectorUtils or a BDB_
' helper, and a Finally passes the same Request, oStm and saved mode to PreStreamOUT. The four
' lookups instead call a single-argument PreStreamIN on a user value and run their body only when
' it returns Authorized. The class holds no fields, so any state shared between calls lives in the
' modules it delegates to.
Imports BoardIpaServices
Imports System.Data.Common
Imports System.Runtime.InteropServices
Imports COMMON_TYPES_NET
Imports BeamCommon.FileIndexers
Imports BoardSharedStructures
Imports BoardSharedStructures.Utils
Imports ValetSharedStructures
Imports BoardSharedStructures.BoardConnectorQueryExportCl

''' <summary>
''' Sealed and made only of Shared members, so every entry point is reached through the class name
''' and no call can depend on an instance built by an earlier one.
''' </summary>
Public NotInheritable Class Net_DataRead

#Region "[BoardConnector]"

    ''' <summary>
    ''' Returns the connector query list from a BoardConnectorUtils instance created for this call
    ''' alone, so nothing is cached between requests here.
    ''' </summary>
    Public Shared Function RED_BoardConnectorGetQueries(ByVal Request As BoardSharedStructures.ClientRequest) As List(Of BoardSharedStructures.BoardConnectorQuery)
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            ' _InnedModeEnum starts as NoValue so that if PreStreamIN throws, the Finally still
            ' hands PreStreamOUT a defined mode. LicenseLevelCheck reads oStm.oUsr, so it must
            ' come after PreStreamIN, which receives oStm first.
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            Dim res = New BoardAdapters.Utils.BoardConnectorUtils().GetQueries()
            Return res
        Finally
            ' The Finally runs after Return has evaluated res but before the caller gets it.
            ' PreStreamOUT is therefore called on success and on any exception, including one from
            ' LicenseLevelCheck.
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try

    End Function

    ''' <summary>
    ''' Writes the given query list through a fresh BoardConnectorUtils. The Call keyword is needed
    ''' because the statement starts with New; the Sub returns nothing, so a failed save surfaces
    ''' only as an exception.
    ''' </summary>
    Public Shared Sub RED_BoardConnectorSetQueries(ByVal Request As BoardSharedStructures.ClientRequest, ByVal queries As List(Of BoardSharedStructures.BoardConnectorQuery))
        Dim oStm As COMMON_TYPES_NET.oStmType

        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            Call New BoardAdapters.Utils.BoardConnectorUtils().SetQueries(queries)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try

    End Sub

    ''' <summary>
    ''' Connection counterpart of RED_BoardConnectorGetQueries, with the same bracket and a fresh
    ''' utility instance per call.
    ''' </summary>
    Public Shared Function RED_BoardConnectorGetConnections(ByVal Request As BoardSharedStructures.ClientRequest) As List(Of BoardSharedStructures.BoardConnectorConnection)
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            Dim res = New BoardAdapters.Utils.BoardConnectorUtils().GetConnections()
            Return res
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try

    End Function

    ''' <summary>
    ''' Connection counterpart of RED_BoardConnectorSetQueries; the list is passed through unchanged
    ''' and nothing is returned.
    ''' </summary>
    Public Shared Sub RED_BoardConnectorSetConnections(ByVal Request As BoardSharedStructures.ClientRequest, ByVal connections As List(Of BoardSharedStructures.BoardConnectorConnection))
        Dim oStm As COMMON_TYPES_NET.oStmType

        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            Call New BoardAdapters.Utils.BoardConnectorUtils().SetConnections(connections)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the given query for the given adapter and connection and returns its rows as a
    ''' DataTable. The three objects are forwarded as received, so any check on them happens inside
    ''' BoardConnectorUtils.
    ''' </summary>
    Public Shared Function RED_BoardConnectorExecuteQuery(ByVal Request As BoardSharedStructures.ClientRequest,
                                                          ByVal adapter As BoardSharedStructures.BoardConnectorAdapter,
                                                          ByVal query As BoardSharedStructures.BoardConnectorQuery,
                                                          ByVal conn As BoardSharedStructures.BoardConnectorConnection) As DataTable
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            Dim res = New BoardAdapters.Utils.BoardConnectorUtils().ExecuteQuery(adapter, query, conn)

            Return res
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Same inputs as RED_BoardConnectorExecuteQuery, but the result is the query's field list
    ''' instead of its rows.
    ''' </summary>
    Public Shared Function RED_BoardConnectorQueryFields(ByVal Request As BoardSharedStructures.ClientRequest,
                                                         ByVal adapter As BoardSharedStructures.BoardConnectorAdapter,
                                                         ByVal query As BoardSharedStructures.BoardConnectorQuery,
                                                         ByVal conn As BoardSharedStructures.BoardConnectorConnection) As List(Of BoardSharedStructures.BoardConnectorField)
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            Dim res = New BoardAdapters.Utils.BoardConnectorUtils().QueryFields(adapter, query, conn)

            Return res
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Returns the Boolean from BoardConnectorUtils.Login unchanged. A utility instance is not kept
    ''' between calls, so only what Login stores outside this class can link it to a later Logout.
    ''' </summary>
    Public Shared Function RED_BoardConnectorLogin(ByVal Request As BoardSharedStructures.ClientRequest, ByVal adapter As BoardSharedStructures.BoardConnectorAdapter, ByVal connection As BoardSharedStructures.BoardConnectorConnection) As Boolean
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            Dim res = New BoardAdapters.Utils.BoardConnectorUtils().Login(adapter, connection)
            Return res
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Mirror of RED_BoardConnectorLogin; the Boolean from Logout is returned as is.
    ''' </summary>
    Public Shared Function RED_BoardConnectorLogout(ByVal Request As BoardSharedStructures.ClientRequest, ByVal adapter As BoardSharedStructures.BoardConnectorAdapter, ByVal conn As BoardSharedStructures.BoardConnectorConnection) As Boolean
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            Dim res = New BoardAdapters.Utils.BoardConnectorUtils().Logout(adapter, conn)
            Return res
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Lists every table the adapter reports for the connection, returned as an IList.
    ''' </summary>
    Public Shared Function RED_BoardConnectorGetAllTables(ByVal Request As BoardSharedStructures.ClientRequest, ByVal adapter As BoardSharedStructures.BoardConnectorAdapter, ByVal conn As BoardSharedStructures.BoardConnectorConnection) As IList(Of BoardSharedStructures.BoardConnectorTable)
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            Dim res = New BoardAdapters.Utils.BoardConnectorUtils().GetAllTables(adapter, conn)
            Return res
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Lists the fields of one table, chosen by the table object the client passes in.
    ''' </summary>
    Public Shared Function RED_BoardConnectorGetAllFields(ByVal Request As BoardSharedStructures.ClientRequest, ByVal adapter As BoardSharedStructures.BoardConnectorAdapter, ByVal table As BoardSharedStructures.BoardConnectorTable, ByVal conn As BoardSharedStructures.BoardConnectorConnection) As IList(Of BoardSharedStructures.BoardConnectorField)
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            Dim res = New BoardAdapters.Utils.BoardConnectorUtils().GetAllFields(adapter, table, conn)
            Return res
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Unlike RED_BoardConnectorExecuteQuery, this takes the query as a plain String and returns
    ''' the count as a String, exactly as ExecuteCount produces them.
    ''' </summary>
    Public Shared Function RED_BoardConnectorExecuteCount(ByVal Request As BoardSharedStructures.ClientRequest, ByVal adapter As BoardSharedStructures.BoardConnectorAdapter, ByVal query As String, ByVal conn As BoardSharedStructures.BoardConnectorConnection) As String
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            Dim res = New BoardAdapters.Utils.BoardConnectorUtils().ExecuteCount(adapter, query, conn)
            Return res
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

#End Region

#Region "Data Read"

    ''' <summary>
    ''' The SAPconnector key is tested before the Try, so a missing license throws a
    ''' BoardServerException with code 5006 without PreStreamIN or PreStreamOUT ever running.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_TheobaldGetConnections(ByVal Request As BoardSharedStructures.ClientRequest) As Generic.List(Of BoardSharedStructures.TheobaldConnection)
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        If COMMON_GEN.KeyCtr.SAPconnector = False Then Throw New BoardServerException(CType(5006, BoardErrorCodes), "SAPconnector license required")

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            ' The result is assigned to the function name rather than returned; the value is still
            ' handed back after the Finally runs.
            RED_TheobaldGetConnections = DataReadParams.REDTheobaldGetConnections(oStm)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try

    End Function

    ''' <summary>
    ''' Saves a connection by calling REDTheobaldSaveConnection with True; the same call with False
    ''' removes one. True is returned whenever that call does not throw.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_TheobaldSaveConnection(ByVal Request As BoardSharedStructures.ClientRequest, ByVal TheoConn As BoardSharedStructures.TheobaldConnection) As Boolean
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        If COMMON_GEN.KeyCtr.SAPconnector = False Then Throw New BoardServerException(CType(5006, BoardErrorCodes), "SAPconnector license required")

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            ' The True flag selects the save path of REDTheobaldSaveConnection;
            ' RED_TheobaldRemoveConnection passes False to the same method.
            DataReadParams.REDTheobaldSaveConnection(oStm, TheoConn, True)
            Return True
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try

    End Function

    ''' <summary>
    ''' Same license gate and bracket as RED_TheobaldSaveConnection. Only the False flag differs,
    ''' and the result is True whenever the call does not throw.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_TheobaldRemoveConnection(ByVal Request As BoardSharedStructures.ClientRequest, ByVal TheoConn As BoardSharedStructures.TheobaldConnection) As Boolean
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        If COMMON_GEN.KeyCtr.SAPconnector = False Then Throw New BoardServerException(CType(5006, BoardErrorCodes), "SAPconnector license required")

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            DataReadParams.REDTheobaldSaveConnection(oStm, TheoConn, False)
            RED_TheobaldRemoveConnection = True
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try

    End Function

    ''' <summary>
    ''' oStm here is a user value, not a stream value, and the single-argument PreStreamIN is used.
    ''' The SAPconnector license check still runs first and throws code 5006 when the key is absent.
    ''' </summary>
    Public Shared Function RED_GetTheobaldQueries(ByVal Request As BoardSharedStructures.ClientRequest, ByVal ConnectionURL As String) As BoardSharedStructures.SAPRepositoryMetadata
        Dim oStm As COMMON_TYPES_NET.oUsrType = Nothing

        If COMMON_GEN.KeyCtr.SAPconnector = False Then Throw New BoardServerException(CType(5006, BoardErrorCodes), "SAPconnector license required")

        ' The body runs only when PreStreamIN returns Authorized. Any other mode skips it, and the
        ' function returns the default value of SAPRepositoryMetadata.
        If PreStreamIN(oStm) = InnedModeEnum.Authorized Then
            LicenseLevelCheck(oStm, 0)

            ' Only ConnectionURL is passed on, so the metadata depends on that URL alone.
            RED_GetTheobaldQueries = SKE_Main.TheobaldSupportType.GetTheobaldQueries(ConnectionURL)
        End If
    End Function

    ''' <summary>
    ''' Same gate as RED_GetTheobaldQueries. Only ConnectionURL and QueryName reach
    ''' GetTheobaldQueryFields, and the function returns the type's default value when PreStreamIN
    ''' is not Authorized.
    ''' </summary>
    Public Shared Function RED_GetTheobaldQueryFields(ByVal Request As BoardSharedStructures.ClientRequest, ByVal ConnectionURL As String, ByVal QueryName As String) As BoardSharedStructures.SAPQueryMetaData
        Dim oStm As COMMON_TYPES_NET.oUsrType = Nothing

        If COMMON_GEN.KeyCtr.SAPconnector = False Then Throw New BoardServerException(CType(5006, BoardErrorCodes), "SAPconnector license required")

        If PreStreamIN(oStm) = InnedModeEnum.Authorized Then
            LicenseLevelCheck(oStm, 0)

            RED_GetTheobaldQueryFields = SKE_Main.TheobaldSupportType.GetTheobaldQueryFields(ConnectionURL, QueryName)
        End If
    End Function

    ''' <summary>
    ''' Same Authorized-only pattern as the Theobald lookups, but without the SAPconnector license
    ''' check. GetBoardConnectorQueries takes no arguments.
    ''' </summary>
    Public Shared Function RED_GetBoardConnectorQueries(ByVal Request As BoardSharedStructures.ClientRequest) As BoardSharedStructures.BoardConnectorRepositoryMetadata
        Dim oStm As COMMON_TYPES_NET.oUsrType = Nothing

        If PreStreamIN(oStm) = InnedModeEnum.Authorized Then
            LicenseLevelCheck(oStm, 0)

            RED_GetBoardConnectorQueries = SKE_Main.BoardConnectorSupportType.GetBoardConnectorQueries()
        End If
    End Function

    ''' <summary>
    ''' Returns field metadata for one named connector query under the same Authorized-only gate.
    ''' Without authorization it returns the type's default value.
    ''' </summary>
    Public Shared Function RED_GetBoardConnectorQueryFields(ByVal Request As BoardSharedStructures.ClientRequest, ByVal QueryName As String) As BoardSharedStructures.BoardConnectorQueryMetaData
        Dim oStm As COMMON_TYPES_NET.oUsrType = Nothing

        If PreStreamIN(oStm) = InnedModeEnum.Authorized Then
            LicenseLevelCheck(oStm, 0)

            RED_GetBoardConnectorQueryFields = SKE_Main.BoardConnectorSupportType.GetBoardConnectorQueryFields(QueryName)
        End If
    End Function

    ''' <summary>
    ''' Returns the dimensions of the named cube on the named connection as a dictionary from key to
    ''' a list of strings, built by SKE_Main.MdxSCHEMAdims from oStm.
    ''' </summary>
    Public Shared Function RED_GetMdxDimensions(ByVal Request As BoardSharedStructures.ClientRequest, ByVal ConnectionName As String, ByVal CubeName As String) As Dictionary(Of String, List(Of String))
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_GetMdxDimensions = SKE_Main.MdxSCHEMAdims(oStm, ConnectionName, CubeName)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Runs an ODBC read protocol and returns its rows. The client's protocol is first wrapped by
    ''' DataReadParams.WrapOdbcProtocol, and the wrapped result is what BDB_DrlChk executes, with
    ''' True as its last argument.
    ''' </summary>
    Public Shared Function RED_GetSqlDataTable(ByVal Request As BoardSharedStructures.ClientRequest, ByVal Protocol As BoardSharedStructures.ODBCDataReadProtocol) As DataTable
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Dim DbDrlParams As New DReadProtocol()

        Try
            ' The fifth PreStreamIN argument is True exactly when Request.DbName is not a key of
            ' DTBs, so this call can proceed for a database name that DTBs does not hold.
            _InnedModeEnum = PreStreamIN(oStm, Request, , False, Not (DTBs.ContainsKey(Request.DbName)))
            LicenseLevelCheck(oStm.oUsr, 0)
            DbDrlParams = DataReadParams.WrapOdbcProtocol(oStm, Protocol)
            Dim s As DataTable = BDB_DrlChk(oStm, DbDrlParams, True)
            Return s
        Catch exc As DbException
            Throw New BoardServerException(exc)
        Catch exc As COMException
            Throw New BoardServerException(exc)
        Catch exc As Exception
            ' Any other failure is wrapped the same way, so this method only lets
            ' BoardServerException reach the caller. The Finally still runs PreStreamOUT after the
            ' wrapping throw.
            Throw New BoardServerException(exc)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try

    End Function

    ''' <summary>
    ''' Creates a SQL table for a cube, then reads back that table's fields. The column switches
    ''' (user id, created, modified and custom date with its format) pass straight through to
    ''' SKE_Main.SqlCreateTable, and the fifth argument is always False here.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_SqlCreateTable(ByVal Request As BoardSharedStructures.ClientRequest, ByVal CubeRdb As BoardSharedStructures.Cube, ByVal CubeVersion As Int16, ByVal ConName As String, ByVal User_ID As Boolean,
                                              ByVal Date_Created As Boolean, ByVal Date_Modified As Boolean, ByVal Date_Custom As Boolean, ByVal Date_Custom_Format As String) As String()
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Dim DbDrlParams As DReadProtocol

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            ' The String returned by SqlCreateTable is used as the table name in the next call.
            Dim CubeMetadata As String = SKE_Main.SqlCreateTable(oStm, CubeRdb, CubeVersion, ConName, False, User_ID, Date_Created, Date_Modified, Date_Custom, Date_Custom_Format)
            DbDrlParams = New DReadProtocol
            DbDrlParams.conName = ConName
            ' A new DReadProtocol with only conName set carries the connection, and the
            ' single-element array {CubeMetadata} makes GetSqlTableFields look at just the created
            ' table.
            RED_SqlCreateTable = DReadProtocols.GetSqlTableFields(oStm, DbDrlParams, {CubeMetadata})
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Removes the named table on the named connection and returns the Boolean from
    ''' DReadProtocols.SqlRemoveTable.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_SqlRemoveTable(ByVal Request As BoardSharedStructures.ClientRequest, ByVal ConName As String, ByVal Table As String) As Boolean
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_SqlRemoveTable = DReadProtocols.SqlRemoveTable(oStm, ConName, Table)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function


    ''' <summary>
    ''' Returns field descriptions for the listed tables on one connection. As in
    ''' RED_SqlCreateTable, a DReadProtocol with only conName set is enough for GetSqlTableFields.
    ''' </summary>
    Public Shared Function RED_GetSqlTableFields(ByVal Request As BoardSharedStructures.ClientRequest, ByVal ConName As String, ByVal Tables() As String) As String()
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Dim DbDrlParams As DReadProtocol

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            ' A fresh DReadProtocol per call means no other field of it carries a value set by an
            ' earlier request.
            DbDrlParams = New DReadProtocol
            DbDrlParams.conName = ConName
            RED_GetSqlTableFields = DReadProtocols.GetSqlTableFields(oStm, DbDrlParams, Tables)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Always returns a response object. The connection part is filled before any session work, and
    ''' the table list becomes Nothing if anything inside the Try fails.
    ''' </summary>
    Public Shared Function RED_GetSqlTables(ByVal Request As BoardSharedStructures.ClientRequest, ByVal ConName As String, ByVal Filter As String) As BoardSharedStructures.DataReadSqlTablesResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue


        Dim result = New DataReadSqlTablesResponse

        ' This runs before the Try, so an exception from WrapConnectionToClient reaches the caller
        ' directly and PreStreamIN is never called.
        result.Connection = DReadConnections.WrapConnectionToClient(ConName)

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request, , False, Not (DTBs.ContainsKey(Request.DbName)))
            LicenseLevelCheck(oStm.oUsr, 0)


            result.Tables = DReadProtocols.GetSqlTables(oStm, Trim(ConName), Filter)
        Catch exc As Exception
            result.Tables = Nothing
        Finally
            ' Assigning the result in the Finally makes it the return value on both the success
            ' path and the caught-exception path. Only the table lookup trims ConName;
            ' WrapConnectionToClient received it as passed.
            RED_GetSqlTables = result
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Returns the client view of a saved connection, built the same way as the Connection part of
    ''' RED_GetSqlTables but inside the usual bracket.
    ''' </summary>
    Public Shared Function RED_SqlGetConnection(ByVal Request As BoardSharedStructures.ClientRequest, ByVal ConName As String) As BoardSharedStructures.ProtocolConnection
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_SqlGetConnection = DReadConnections.WrapConnectionToClient(ConName)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Stores a connection sent by the client and returns the Boolean from SaveClientConnection.
    ''' Unlike most calls here, oStm is not passed to the save.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_SqlSaveConnection(ByVal Request As BoardSharedStructures.ClientRequest, ByVal CliConn As BoardSharedStructures.ProtocolConnection) As Boolean
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_SqlSaveConnection = DReadConnections.SaveClientConnection(CliConn)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Removes the named connection and returns the String array produced by
    ''' DReadConnections.RemoveConnection.
    ''' </summary>
    Public Shared Function RED_SqlRemoveConnection(ByVal Request As BoardSharedStructures.ClientRequest, ByVal ConName As String) As String()
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_SqlRemoveConnection = DReadConnections.RemoveConnection(oStm, ConName)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Builds one name list from the ODBC sources and the saved connections, with the ODBC names
    ''' first.
    ''' </summary>
    Public Shared Function RED_GetConnectionsList(ByVal Request As BoardSharedStructures.ClientRequest, Optional ByVal DefaultName As String = "") As String()
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Dim odbcList() As String

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request, , False, Not (DTBs.ContainsKey(Request.DbName)))
            LicenseLevelCheck(oStm.oUsr, 0)

            ' DefaultName goes only to ODBClist; the saved-connection list is read from oStm
            ' alone.
            odbcList = BEng_Utils.ODBClist(DefaultName)
            Dim Cnctns() As String = DReadConnections.GetConnectionsList(oStm)
            Dim first As Boolean

            ' A one-entry ODBC list whose entry is "Empty" counts as no ODBC sources. A list of
            ' any other length, including one holding "Empty" among other names, is kept as is.
            If odbcList.Length = 1 Then
                If odbcList(0) = "Empty" Then first = True
            End If

            ' With no ODBC sources the saved connections are returned alone, even when that array
            ' is Nothing.
            If first = True Then
                RED_GetConnectionsList = Cnctns
            Else
                ' When there are no saved connections, the ODBC list is returned untouched.
                If IsNothing(Cnctns) Then
                    RED_GetConnectionsList = odbcList
                Else
                    Dim l As Integer = odbcList.Length

                    ' UBound is Length - 1, so the new upper bound gives room for exactly
                    ' Cnctns.Length more entries. Example: 3 ODBC names (UBound 2) and 2
                    ' connections give upper bound 4, length 5, and the copy fills indexes 3 and
                    ' 4. An empty Cnctns leaves the size unchanged and copies nothing.
                    ReDim Preserve odbcList(UBound(odbcList) + Cnctns.Length)
                    Array.Copy(Cnctns, 0, odbcList, l, Cnctns.Length)

                    RED_GetConnectionsList = odbcList
                End If
            End If
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Lists files in Path that match Pattern. PreStreamIN gets only the fourth argument False
    ''' here, and BDB_LstFil is given neither oStm nor Request.
    ''' </summary>
    Public Shared Function RED_GetAsciiProtocolFileList(ByVal Request As BoardSharedStructures.ClientRequest, ByVal Path As String, ByVal Pattern As String) As Generic.List(Of BoardSharedStructures.DataReaderFile)
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request, , False)
            LicenseLevelCheck(oStm.oUsr, 0)

            Dim result As New Generic.List(Of DataReaderFile)
            RED_GetAsciiProtocolFileList = BDB_LstFil(Path, Pattern)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Returns a parse preview of one ASCII file. wPath, wFile and Row go unchanged to
    ''' BDB_FileParse_ASC with the session value.
    ''' </summary>
    Public Shared Function RED_GetAsciiParseFile(ByVal Request As BoardSharedStructures.ClientRequest, ByVal wPath As String, ByVal wFile As String, ByVal Row As Integer) As BoardSharedStructures.ParseFileResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request, , False)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_GetAsciiParseFile = BDB_FileParse_ASC(oStm, wPath, wFile, Row)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' CSV counterpart of RED_GetAsciiParseFile. Besides the start Row it passes how many rows to
    ''' return, the delimiter character and whether the first line holds headers.
    ''' </summary>
    Public Shared Function RED_GetCSVparseFile(ByVal Request As BoardSharedStructures.ClientRequest, ByVal wPath As String, ByVal wFile As String, ByVal Row As Integer, ByVal RowsNeeded As Integer, ByVal CSVdelimiter As Char, ByVal HasHeaders As Boolean) As CSVParseFileResponse
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Try
            _InnedModeEnum = PreStreamIN(oStm, Request, , False)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_GetCSVparseFile = BDB_FileParse_CSV(oStm, wPath, wFile, Row, RowsNeeded, CSVdelimiter, HasHeaders)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored reader protocols from DataReadParams.GetProtocols, with DrillThroughOnly
    ''' passed through to limit the list.
    ''' </summary>
    Public Overloads Shared Function RED_GetProtocols(ByVal Request As BoardSharedStructures.ClientRequest, ByVal DrillThroughOnly As Boolean) As DataReadProtocols
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_GetProtocols = DataReadParams.GetProtocols(oStm, DrillThroughOnly)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Removes a protocol picked by its type rather than by the whole object. ProtocolType starts
    ''' at 0 and is handed to GetProtocolType before RemoveProtocol uses it, so the value removed is
    ''' whatever that call leaves in it.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_RemoveProtocol(ByVal Request As BoardSharedStructures.ClientRequest, ByVal Protocol As BoardSharedStructures.DataReadProtocol) As Boolean
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Dim ProtocolType As Int16

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            DReadProtocols.GetProtocolType(Protocol, ProtocolType)
            RED_RemoveProtocol = DReadProtocols.RemoveProtocol(oStm, ProtocolType)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Reads one ASCII protocol by its index from the session's stored protocols.
    ''' </summary>
    Public Shared Function RED_GetAsciiProtocol(ByVal Request As BoardSharedStructures.ClientRequest, ByVal ProtocolIdx As Integer) As BoardSharedStructures.AsciiDataReadProtocol
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_GetAsciiProtocol = DataReadParams.GetAsciiProtocol(oStm, ProtocolIdx)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same GetAsciiProtocol call and return type as RED_GetAsciiProtocol, so a SAP
    ''' protocol is read back as an ASCII protocol and only ProtocolIdx decides which entry is
    ''' returned.
    ''' </summary>
    Public Shared Function RED_GetSAPProtocol(ByVal Request As BoardSharedStructures.ClientRequest, ByVal ProtocolIdx As Integer) As BoardSharedStructures.AsciiDataReadProtocol
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)


            RED_GetSAPProtocol = DataReadParams.GetAsciiProtocol(oStm, ProtocolIdx)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Same as RED_GetSAPProtocol: connector protocols are also read back through GetAsciiProtocol
    ''' by index.
    ''' </summary>
    Public Shared Function RED_GetBoardConnectorProtocol(ByVal Request As BoardSharedStructures.ClientRequest, ByVal ProtocolIdx As Integer) As BoardSharedStructures.AsciiDataReadProtocol
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)


            RED_GetBoardConnectorProtocol = DataReadParams.GetAsciiProtocol(oStm, ProtocolIdx)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Reads one ODBC protocol by index. The False flag tells GetOdbcProtocol the request is not
    ''' for ROLAP, which RED_GetRolapProtocol sets to True.
    ''' </summary>
    Public Shared Function RED_GetOdbcProtocol(ByVal Request As BoardSharedStructures.ClientRequest, ByVal ProtocolIdx As Integer) As BoardSharedStructures.ODBCDataReadProtocol
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_GetOdbcProtocol = DataReadParams.GetOdbcProtocol(oStm, ProtocolIdx, False)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Reads one drill-through protocol by index through its own DataReadParams getter.
    ''' </summary>
    Public Shared Function RED_GetDTProtocol(ByVal Request As BoardSharedStructures.ClientRequest, ByVal ProtocolIdx As Integer) As BoardSharedStructures.DrillThroughDataReadProtocol
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_GetDTProtocol = DataReadParams.GetDTProtocol(oStm, ProtocolIdx)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' ROLAP protocols share GetOdbcProtocol with ODBC ones. Only the third argument, True here,
    ''' separates the two requests.
    ''' </summary>
    Public Shared Function RED_GetRolapProtocol(ByVal Request As BoardSharedStructures.ClientRequest, ByVal ProtocolIdx As Integer) As BoardSharedStructures.ROLAPDataReadProtocol
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_GetRolapProtocol = DataReadParams.GetOdbcProtocol(oStm, ProtocolIdx, True)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try

    End Function


    ''' <summary>
    ''' Replaces the SAP reader groups and returns the Boolean from DataReadParams.SetSAPGroups. No
    ''' DbManagerLog entry is written for group changes.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_SetSAPGroups(ByVal Request As BoardSharedStructures.ClientRequest, ByVal SAPGroups As List(Of DBManagement.DB_Group)) As Boolean
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_SetSAPGroups = DataReadParams.SetSAPGroups(oStm, SAPGroups)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function


    ''' <summary>
    ''' Connector groups are saved through their own setter. The parameter is named SAPGroups but
    ''' holds the connector group list.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_SetBoardConnectorGroups(ByVal Request As BoardSharedStructures.ClientRequest, ByVal SAPGroups As List(Of DBManagement.DB_Group)) As Boolean
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_SetBoardConnectorGroups = DataReadParams.SetBoardConnectorGroups(oStm, SAPGroups)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Saves a SAP protocol with its groups and returns the protocol index chosen by the save.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_SetSAPProtocol(ByVal Request As BoardSharedStructures.ClientRequest, ByVal Protocol As BoardSharedStructures.AsciiDataReadProtocol, ByVal SAPGroups As List(Of DBManagement.DB_Group)) As Integer
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Dim ProtocolIdx As Integer

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            ' SAP and connector protocols share SetSAPAndConnectorProtocol; the last argument is
            ' False for SAP and True in RED_SetBoardConnectorProtocol.
            ProtocolIdx = DataReadParams.SetSAPAndConnectorProtocol(oStm, Protocol, SAPGroups, False)
            ' The DataReader change is logged only after the save returns, so a save that throws
            ' leaves no log entry. The index is then returned to the client.
            NetTransport.DbManagerLog(oStm, NetTransport.TRPDbChangesEnum.DataReader)
            RED_SetSAPProtocol = ProtocolIdx
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Connector version of RED_SetSAPProtocol: it passes True to the shared setter and then writes
    ''' the same DataReader log entry.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_SetBoardConnectorProtocol(ByVal Request As BoardSharedStructures.ClientRequest, ByVal Protocol As BoardSharedStructures.AsciiDataReadProtocol, ByVal BoardConnectorGroups As List(Of DBManagement.DB_Group)) As Integer
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Dim ProtocolIdx As Integer

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            ProtocolIdx = DataReadParams.SetSAPAndConnectorProtocol(oStm, Protocol, BoardConnectorGroups, True)
            NetTransport.DbManagerLog(oStm, NetTransport.TRPDbChangesEnum.DataReader)
            RED_SetBoardConnectorProtocol = ProtocolIdx
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the ASCII reader groups and returns the setter's Boolean, with no DbManagerLog
    ''' entry.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_SetAsciiGroups(ByVal Request As BoardSharedStructures.ClientRequest, ByVal AsciiGroups As List(Of DBManagement.DB_Group)) As Boolean
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_SetAsciiGroups = DataReadParams.SetAsciiGroups(oStm, AsciiGroups)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function


    ''' <summary>
    ''' Saves an ASCII protocol with its groups, logs a DataReader change only if the save returns,
    ''' and returns the resulting index.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_SetAsciiProtocol(ByVal Request As BoardSharedStructures.ClientRequest, ByVal Protocol As BoardSharedStructures.AsciiDataReadProtocol, ByVal AsciiGroups As List(Of DBManagement.DB_Group)) As Integer
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Dim ProtocolIdx As Integer

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            ProtocolIdx = DataReadParams.SetAsciiProtocol(oStm, Protocol, AsciiGroups)
            NetTransport.DbManagerLog(oStm, NetTransport.TRPDbChangesEnum.DataReader)
            RED_SetAsciiProtocol = ProtocolIdx
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the ODBC reader groups and returns the setter's Boolean, with no DbManagerLog
    ''' entry.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_SetOdbcGroups(ByVal Request As BoardSharedStructures.ClientRequest, ByVal OdbcGroups As List(Of DBManagement.DB_Group)) As Boolean
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_SetOdbcGroups = DataReadParams.SetOdbcGroups(oStm, OdbcGroups)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function


    ''' <summary>
    ''' Saves an ODBC protocol, logs a DataReader change after it, and returns the index.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_SetOdbcProtocol(ByVal Request As BoardSharedStructures.ClientRequest, ByVal Protocol As BoardSharedStructures.ODBCDataReadProtocol, ByVal OdbcGroups As List(Of DBManagement.DB_Group)) As Integer
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Dim ProtocolIdx As Integer

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            ' The last two arguments are Nothing here; RED_SetRolapProtocol also passes Nothing
            ' for the groups.
            ProtocolIdx = DataReadParams.SetOdbcProtocol(oStm, Protocol, OdbcGroups, Nothing, Nothing)
            NetTransport.DbManagerLog(oStm, NetTransport.TRPDbChangesEnum.DataReader)
            RED_SetOdbcProtocol = ProtocolIdx
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Saves a ROLAP protocol through the ODBC setter. It takes no group list, so all three
    ''' trailing arguments are Nothing.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_SetRolapProtocol(ByVal Request As BoardSharedStructures.ClientRequest, ByVal Protocol As BoardSharedStructures.ROLAPDataReadProtocol) As Integer
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue
        Dim ProtocolIdx As Integer

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            ' The save runs before the log call, so a failed save is not logged. The index it
            ' returns is what the client receives.
            ProtocolIdx = DataReadParams.SetOdbcProtocol(oStm, Protocol, Nothing, Nothing, Nothing)

            NetTransport.DbManagerLog(oStm, NetTransport.TRPDbChangesEnum.DataReader)
            RED_SetRolapProtocol = ProtocolIdx
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the drill-through groups and returns the Boolean from SetDTGroups.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_SetDTGroups(ByVal Request As BoardSharedStructures.ClientRequest, ByVal DTGroups As List(Of DBManagement.DB_Group)) As Boolean
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_SetDTGroups = DataReadParams.SetDTGroups(oStm, DTGroups)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

    ''' <summary>
    ''' Saves a drill-through protocol with its groups and returns SetDTProtocol's value directly.
    ''' Unlike the other protocol setters, it writes no DbManagerLog entry.
    ''' </summary>
    <SoftKill>
    Public Shared Function RED_SetDTProtocol(ByVal Request As BoardSharedStructures.ClientRequest, ByVal Protocol As BoardSharedStructures.DrillThroughDataReadProtocol, ByVal DTGroups As List(Of DBManagement.DB_Group)) As Integer
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim _InnedModeEnum As InnedModeEnum = InnedModeEnum.NoValue

        Try
            _InnedModeEnum = PreStreamIN(oStm, Request)
            LicenseLevelCheck(oStm.oUsr, 0)

            RED_SetDTProtocol = DataReadParams.SetDTProtocol(oStm, Protocol, DTGroups)
        Finally
            PreStreamOUT(Request, oStm, _InnedModeEnum)
        End Try
    End Function

#End Region

End Class
