' Serves client requests as shared entry points on Net_Interface: sign-in and licensing,
' selections, layout execution, data entry, binary objects, presentations, dataset files, and
' server start-up and shutdown. Nearly every request method follows one pattern. PreStreamIN turns
' the caller into a session stream (oStm) and returns a mode. The work goes to engine modules such
' as AnswerSel, NetInterface and NetProcedure. PreStreamOUT in a Finally block receives the same
' stream and mode, even when the work throws. On a cluster slave, layout and data entry calls also
' hold CommitLock as readers for their whole duration. NET_ServerInitialize sets up shared state
' that the others read: DB10params, the cluster role flags and the save and sync timers. Option
' Compare Text makes every = and <> between strings here case-insensitive.
Option Compare Text

Imports System.Globalization
Imports BEng.BEng_DB
Imports BEng.BEng_Security
Imports BEng.CLST_VISIBLE_CommonTypes
Imports BEng.COMMON_GEN
Imports BEng.COMMON_TYPES_D
Imports BEng.COMMON_TYPES_NET
Imports BEng.Lay_Nexel
Imports BEng.NetInterface
Imports BEng.TYPES_DB
Imports BEng.TYPES_Layout
Imports BoardBaseClasses
Imports BoardSharedStructures
Imports BoardSharedStructures.CustomizationUtilities
Imports BoardSharedStructures.Security
Imports CUsrLic = BoardSharedStructures.Security
Imports BoardSAMLUtils
Imports BoardUtilities
Imports BoardSharedStructures.BoardMailboxManager
Imports BoardUtilities.Utils
Imports BoardUtilities.TotalModeEnum
Imports BoardUtilities.SerializationHelper
Imports BoardUtilities.HTTPJSONHelper
Imports KeyFileController

Public NotInheritable Class Net_Interface
	''' <summary>
	''' File name appended to the executable's folder by GetSAMLSettings; the leading backslash
	''' makes it a path segment.
	''' </summary>
	Const CONST_SAMLSETTINGS_FILE As String = "\SAMLSettings.xml"
	''' <summary>
	''' Filled on first use by GetSAMLSettings and reused afterwards; it stays Nothing until SAML
	''' settings are first requested.
	''' </summary>
	Private Shared samlSettings As SAMLSettings

	''' <summary>
	''' Returns the total of the named cube under the request's selections.
	''' </summary>
	Public Shared Function NET_GetValue(ByVal Request As ClientRequestWithFilters,
	ByVal CubeNam As String, ByVal PY As Boolean) As Double
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			Dim CellNewValue As Double

			' XuserMODE keeps NoValue if PreStreamIN throws, so the Finally hands PreStreamOUT
			' NoValue rather than a mode that was never granted; the request methods below repeat
			' this pattern.
			XuserMODE = PreStreamIN(oStm, Request)

			' The screen state is initialized before AnswerSel applies the request's filters, so
			' the total is computed on a screen set up by this call.
			oStm.SessionDTB.oScr.Initialize()

			Dim retCellReply As SelectResponse = Nothing
			AnswerSel(oStm, Request, retCellReply)
			Dim c_sel As New Dictionary(Of Int16, Integer)
			' The cube is looked up by name through GetBiggestDDvByNam; that index selects the DDv
			' that JOB02total evaluates together with the PY flag.
			Dim DDv As DDvType = oStm.oDtb.DDv(BEng_DD.GetBiggestDDvByNam(oStm.oDtb, CubeNam))

			CellNewValue = JOB02total(oStm, DDv, PY)
			Return CellNewValue
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Drops the cached layouts that the user holds under Request.ServerCacheID; it runs only for
	''' an authorized caller, and any exception is swallowed.
	''' </summary>
	Public Shared Sub NET_ScreenClosed(ByVal Request As ClientRequest, ByVal Screen_ID As Guid)
		Dim U As oUsrType = Nothing
		If PreStreamIN(U) = InnedModeEnum.Authorized Then
			Try
				' oLays is shared by every request of the same user, so the lookup and Clear
				' happen while SLK_oLays is held.
				SyncLock U.SLK_oLays
					If U.oLays.ContainsKey(Request.ServerCacheID) Then
						U.oLays(Request.ServerCacheID).Clear()
					End If
				End SyncLock
			Catch ex As Exception
			End Try
		End If
	End Sub

	''' <summary>
	''' Evaluates a data picker expression under the request's selections plus optional per-entity
	''' keeps, and returns the value.
	''' </summary>
	Public Shared Function NET_DataPickerGetValue(ByVal Request As ClientRequestWithFilters, ByVal Expression As String,
	ByVal SelectKeepEntityMembers As BoardUtilities.GenericSerializableHashtable(Of Integer, Integer)) As Double
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			Dim CellNewValue As Double

			' A database name before '[' is split off. For example, 'Budget [Amount]' sets DbName
			' to 'Budget', sets Expression to '[Amount]' and drops the client filters. An
			' expression that starts with '[' keeps the request's database and filters.
			If Not String.IsNullOrEmpty(Expression) AndAlso Trim(Expression).IndexOf("[") > 0 Then
				Request.DbName = Trim(Expression.Remove(Expression.IndexOf("[")))
				Expression = Trim(Expression.Substring(Expression.IndexOf("[")))
				Request.ClientFilters = Nothing
			End If
			XuserMODE = PreStreamIN(oStm, Request)

			oStm.SessionDTB.oScr.Initialize()

			Dim retCellReply As SelectResponse = Nothing
			AnswerSel(oStm, Request, retCellReply)
			Dim c_sel As New Dictionary(Of Int16, Integer)
			' Keep pairs arrive as entity index to element index; each entity index is translated
			' with EntTbl to the engine's entity id before JOB02DataPicker receives the map.
			If Not IsNothing(SelectKeepEntityMembers) AndAlso SelectKeepEntityMembers.Count > 0 Then
				For Each entityIDx As Integer In SelectKeepEntityMembers.Keys
					c_sel.Add(oStm.oDtb.EntTbl(entityIDx), SelectKeepEntityMembers(entityIDx))
				Next
			End If
			CellNewValue = JOB02DataPicker(oStm, Expression, c_sel, False)
			Return CellNewValue
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Lists the database names found as backups in a folder, sorted, for users with an Advanced
	''' licence level; a folder that does not exist gives NotFound.
	''' </summary>
	Public Shared Function NET_DbRestoreGetList(ByVal Request As ClientRequest, ByVal BkupFolderName As String) As List(Of String)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)
			LicenseLevelCheck(oStm.oUsr, LicenseType.Advanced)
			Dim List As New List(Of String)
			Dim dirs As String()
			Dim DtbNam As String

			' With no folder given, the BackupDirectory setting is used, or
			' pathBASE\Database\_Backup when that setting is empty.
			If String.IsNullOrEmpty(BkupFolderName) Then
				If String.IsNullOrEmpty(ServerSettings.Default.BackupDirectory) Then
					BkupFolderName = pathBASE & "\Database\_Backup"
				Else
					BkupFolderName = ServerSettings.Default.BackupDirectory
				End If
			End If

			If Not System.IO.Directory.Exists(BkupFolderName) Then
				Throw New BoardServerException(BoardErrorCodes.NotFound)
			End If

			' Backups are folders ending in .hbmp, and the name before the first dot is listed.
			' For example, 'Sales.hbmp' gives 'Sales', since InStr finds the dot at 6 and Left
			' keeps 5 characters, and 'Q1.Sales.hbmp' gives 'Q1'.
			dirs = System.IO.Directory.GetDirectories(BkupFolderName, "*.hbmp")
			For Each D In dirs
				DtbNam = D.ToString
				DtbNam = System.IO.Path.GetFileName(DtbNam)
				DtbNam = Left(DtbNam, InStr(DtbNam, ".") - 1)
				List.Add(Trim(DtbNam))
			Next

			List.Sort()
			Return List
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Writes one value per cube at the coordinates given by Axis. It builds a throw-away layout
	''' with one block per cube, pins each Axis entity to one page element, and runs the write
	''' through NETDataEntry. Spreadsheet licences are refused.
	''' </summary>
	Public Shared Function NET_InsertRows(ByVal Request As ClientRequestWithFilters, ByVal Axis As BoardUtilities.GenericSerializableHashtable(Of Integer, Integer),
	ByVal CubeValues As BoardUtilities.GenericSerializableHashtable(Of String, Object), ByVal AlignCubes As Boolean) As Boolean
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)
			If oStm.oUsr.SecProfile.License = CUsrLic.LicenseType.Spreadsheet Then
				Throw New BoardSecurityException(BoardErrorCodes.DDVpass_DENY)
			End If

			' The filters are edited on cliReq2, the result of Clone, not on Request itself, which
			' PreStreamOUT receives afterwards.
			Dim cliReq2 As ClientRequestWithFilters = Clone(Request)
			Dim cliLay As New CoreLayout : cliLay = New CoreLayout : cliLay.DatabaseName = cliReq2.DbName
			Dim cliWrt(CubeValues.Keys.Count - 1) As SpreadCellChangedClass
			Dim NumBlks As Int16 = -1
			Dim Col As Integer
			' One cube is written at row 1, column 2. Several cubes go in row 2 from column 1; for
			' example, three cubes land at columns 1, 2 and 3.
			If CubeValues.Count = 1 Then
				Col = 2
			Else
				Col = 1
			End If
			' Each cube gets its own block at the next position, with factor 1, one decimal, no
			' row total and entry allowed; its changed cell carries the new value and DBNull as
			' the old one.
			For Each cubeName As String In CubeValues.Keys
				NumBlks += 1
				Dim Blk As New InfocubeBlock
				cliLay.Blocks.Add(Blk.ID, Blk)
				Blk.CubeName = cubeName
				Blk.Factor = 1
				Blk.RowTotal = False
				Blk.TotalMode = 0
				Blk.Position = NumBlks
				Blk.DecDigits = 1 : Blk.AllowChanges = True
				cliWrt(NumBlks) = New SpreadCellChangedClass
				With cliWrt(NumBlks)
					.Col = NumBlks + Col
					If CubeValues.Count = 1 Then
						.Row = 1
					Else
						.Row = 2
					End If
					.NewValue = CubeValues(cubeName)
					.OldValue = DBNull.Value
				End With
			Next

			cliLay.RowShowAll = True : cliLay.ColShowAll = True : cliLay.AllowLogicChanges = True : cliLay.DownTotal = False
			' The page filter list for the request's database is created if absent, so the Axis
			' loop can add to it.
			If IsNothing(cliReq2.ClientFilters.Pages(cliReq2.DbName)) Then cliReq2.ClientFilters.Pages(cliReq2.DbName) = New List(Of UserSelection)
			' Axis pins each entity to one element. An existing page filter for that entity is
			' reused and emptied, or a new one is added, and the element from Axis becomes its
			' only member.
			For Each Idx As Integer In Axis.Keys
				Dim filter As UserSelection = Nothing
				For Each fi As UserSelection In cliReq2.ClientFilters.Pages(cliReq2.DbName)
					If fi.EntityIdx = Idx Then
						filter = fi
						Exit For
					End If
				Next
				If IsNothing(filter) Then
					filter = New UserSelection
					cliReq2.ClientFilters.Pages(cliReq2.DbName).Add(filter)
				End If
				filter.EntityIdx = Idx
				With filter
					.ElementsList.Clear()
					Dim item As New UserSelectionElement
					item.ElementIdx = Axis(Idx)
					.ElementsList.Add(item)
				End With
			Next
			' The synthetic layout and changed cells go to NETDataEntry with AlignCubes passed
			' through; True is returned whenever that call does not throw.
			NetInterface.NETDataEntry(oStm, cliReq2, cliLay, False, cliWrt, AlignCubes, True, False, True)
			Return True
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Describes the current selection as text after the request's filters have been applied.
	''' </summary>
	Public Shared Function NET_GetSelectionAsText(ByVal Request As ClientRequestWithFilters, ByVal EntityIdx As Integer) As String
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)
			AnswerSel(oStm, Request)

			Dim ddEid As Short
			' A positive EntityIdx describes that entity's selection, and an index that EntTbl
			' maps to 0 gives an empty string. Zero or negative describes all selections under the
			' label 'All'.
			If EntityIdx > 0 Then
				ddEid = oStm.oDtb.EntTbl(EntityIdx)
				If ddEid = 0 Then Return String.Empty
				Return GetSelectionDDe(oStm, ddEid)
			Else
				Return GetSelectionAll(oStm, "All")
			End If
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Returns the drill-through table for a client-side protocol index, reading through the File
	''' protocol; IgnoreMoreAggregateEntities is passed through unchanged.
	''' </summary>
	Public Shared Function NET_DrillThrough(ByVal Request As ClientRequestWithFilters, ByVal ProtocolIdxClientSide As Integer,
	ByVal IgnoreMoreAggregateEntities As Boolean) As DataTable
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			Return NetDrillThrough(oStm, Request, ProtocolIdxClientSide, BoardUtilities.DataReadProtocolType.File, IgnoreMoreAggregateEntities)
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Prepares the server process. It saves the settings that NET_ServerClose restores, loads
	''' DB10params and the master and slave parameters, and works out this process's cluster role
	''' (registering a slave with KLS_HereIam). It then builds the save, sync and activity timers,
	''' runs MainEx, and only then starts the cluster timers and service host. It returns False only
	''' when a bound slave cannot find its own entry.
	''' </summary>
	<BoardUtilities.BoardMasterIgnoreMethod()>
	Public Shared Function NET_ServerInitialize(ByVal KeyFilePath As String) As Boolean
		' SavingPolicy and InMemory are captured before anything below can change them, so
		' NET_ServerClose can put them back.
		CLST_VISIBLE_CommonTypes.OriginalSavingPolicy = BoardSharedStructures.ServerSettings.Default.SavingPolicy
		CLST_VISIBLE_CommonTypes.OriginalInMemory = BoardSharedStructures.ServerSettings.Default.InMemory
		KLS_DbStoragePath = BoardPathExtendedGet(BoardSharedStructures.ServerSettings.Default.BoardPath)

		' IsMyComputer turns off the binary query dumps made by the layout and data entry methods.
		IsMyComputer = My.Application.Info.ProductName = "BoardServerTest"
		IsTransporter = My.Application.Info.ProductName.ToUpper.Contains("TRANSPORT")

		' Once LocalEngine is True, a later call returns right after the lines above. In local
		' mode, the timers and cluster set-up below therefore run once per process.
		If LocalEngine Then
			Return True
		End If

		' LocalEngine is decided after the early exit, from whether the current context is a
		' server; the forced private network and TimerUsersActive below depend on it.
		LocalEngine = Not BoardContext.Current.IsServer
		oStmMain.oUsr = oUsrMain
		ValetSharedStructures.ValetMethods.ValetDateNamesLoad()

		' The slave binding is read from the SlaveParams present before the reload below, because
		' SlaveParamsType.Load replaces that object; iSlaveName is the name looked up afterwards.
		Dim iSlaveName As String = Nothing
		Dim iSlaveBound As Boolean
		If Not IsNothing(CLST_VISIBLE_CommonTypes.SlaveParams) Then
			iSlaveBound = True : iSlaveName = CLST_VISIBLE_CommonTypes.SlaveParams.SlaveName
		Else
			iSlaveBound = False
		End If
		DB10params = DB10paramsType.Load()
		CLST_VISIBLE_CommonTypes.MasterParams = CLST_VISIBLE_CommonTypes.MasterParamsType.Load(CLST_VISIBLE_CommonTypes.IamMaster, iSlaveBound)
		CLST_VISIBLE_CommonTypes.SlaveParams = CLST_VISIBLE_CommonTypes.SlaveParamsType.Load(CLST_VISIBLE_CommonTypes.IamSlaveAny, CLST_VISIBLE_CommonTypes.MultiProcessMoreInstancesSlaves, KLMslavesStatus, iSlaveBound)

		' On-demand cube loading forces InMemory on; NET_ServerClose restores the saved value
		' under the same condition.
		If DB10params.CubesOnDemand.Loading Then
			BoardSharedStructures.ServerSettings.Default.InMemory = True
		End If
		ThreadsOneByOne = False
		' A bound slave must find its own entry by name in the reloaded SlavesData. If none
		' matches, initialization stops with False before any timer or service exists.
		If iSlaveBound Then
			For Each slv As WCF_ServiceObjectTypes.SlaveDataType In CLST_VISIBLE_CommonTypes.SlaveParams.SlavesData
				If slv.SlaveName = iSlaveName Then
					CLST_VISIBLE_CommonTypes.iSlaveData = slv
					Exit For
				End If
			Next
			If IsNothing(CLST_VISIBLE_CommonTypes.iSlaveData) Then
				Return False
			Else
				CLST_VISIBLE_CommonTypes.IamSlaveAny = True
			End If
		End If

		Dim SlaveDownLoaderEvent As Boolean = False

		If CLST_VISIBLE_CommonTypes.IamMaster Then
			DB10params.HBMPlogEvents = CLST_VISIBLE_CommonTypes.IamMaster
			DB10params.CPSXlogEvents = False : DB10params.MORElogEvents = False
			' DownloadInterval_min is turned into milliseconds: 15 minutes gives 15 × 1000 × 60 =
			' 900,000 ms. The repeating timer is started only after MainEx.
			KLM_DownLoader = New System.Timers.Timer(CLST_VISIBLE_CommonTypes.MasterParams.DownloadInterval_min * 1000 * 60)
			KLM_DownLoader.AutoReset = True
		End If

		Dim response As WCF_ServiceObjectTypes.KLS_HereIamResponse = Nothing
		' For any slave role, the first SlavesData entry becomes iSlaveData. A master that is also
		' a slave never uses the private network, while a non-master in a local engine, or one
		' with no SlaveAddress, is forced onto it.
		If CLST_VISIBLE_CommonTypes.IamSlaveAny Then
			If CLST_VISIBLE_CommonTypes.IamMaster Then
				CLST_VISIBLE_CommonTypes.SlaveParams.SlavesData(0).PrivateNetwork = False
			Else
				If LocalEngine OrElse String.IsNullOrEmpty(CLST_VISIBLE_CommonTypes.SlaveParams.SlavesData(0).SlaveAddress) Then
					CLST_VISIBLE_CommonTypes.SlaveParams.SlavesData(0).PrivateNetwork = True 'FORCED to JSON
				End If
			End If

			CLST_VISIBLE_CommonTypes.iSlaveData = CLST_VISIBLE_CommonTypes.SlaveParams.SlavesData(0)

			' On the private network the slave announces itself with KLS_HereIam. A null or failed
			' reply clears IamSlaveAny and jumps to NON_DOWNLOADING_SLAVE; an exception also
			' clears the flag and falls through to the same label.
			If CLST_VISIBLE_CommonTypes.iSlaveData.PrivateNetwork Then
				Try
					response = KLS_HereIam()
					If IsNothing(response) OrElse Not response.Success Then
						CLST_VISIBLE_CommonTypes.IamSlaveAny = False
						GoTo NON_DOWNLOADING_SLAVE
					Else
						KLS_TmpClusteredDBsHistory = response.ClusteredDBsHistory
					End If
				Catch ex As Exception
					CLST_VISIBLE_CommonTypes.IamSlaveAny = False
				End Try
			Else
				' Off the private network, only an unbound slave registers. A non-master with a
				' DbSharedStoragePath moves KLS_DbStoragePath there, and KLS_HereIam is called
				' only when KLMslavesStatus is absent or lacks this slave's name.
				If Not iSlaveBound Then
					If Not CLST_VISIBLE_CommonTypes.IamMaster AndAlso Not iSlaveBound AndAlso Not String.IsNullOrEmpty(CLST_VISIBLE_CommonTypes.iSlaveData.DbSharedStoragePath) Then
						KLS_DbStoragePath = BoardPathExtendedGet(CLST_VISIBLE_CommonTypes.iSlaveData.DbSharedStoragePath)
					End If
					If IsNothing(KLMslavesStatus) OrElse Not KLMslavesStatus.ContainsKey(CLST_VISIBLE_CommonTypes.iSlaveData.SlaveName) Then
						Try
							response = KLS_HereIam()
							If IsNothing(response) OrElse Not response.Success Then
								CLST_VISIBLE_CommonTypes.IamSlaveAny = False
								GoTo NON_DOWNLOADING_SLAVE
							Else
								KLS_TmpClusteredDBsHistory = response.ClusteredDBsHistory
							End If
						Catch ex As Exception
							CLST_VISIBLE_CommonTypes.IamSlaveAny = False
						End Try
					End If
				End If
			End If

' Reached by the GoTo or by falling through; IamSlaveAny decides whether any slave timer is built.
NON_DOWNLOADING_SLAVE:
			If CLST_VISIBLE_CommonTypes.IamSlaveAny Then 'inserito xch le BoardErrLog le svuota anche se non ci sono aggiornamenti
				' An upload interval of 0 forces Delay to 0, so a slave that never uploads never
				' takes the delayed path.
				If CLST_VISIBLE_CommonTypes.iSlaveData.UploadInterval_min = 0 Then
					CLST_VISIBLE_CommonTypes.iSlaveData.Delay = 0
				End If
				' Only a non-master slave with a positive Delay gets the one-shot KLS_Delayer, for
				' example 2 minutes giving 120,000 ms, and no uploader here. SlaveDownLoaderEvent
				' makes the start-up block below start the delayer instead of KLS_UpLoader.
				If CLST_VISIBLE_CommonTypes.iSlaveData.Delay > 0 AndAlso Not CLST_VISIBLE_CommonTypes.IamMaster Then 'solo lo slave può stare down sotto
					SlaveDownLoaderEvent = True
					KLS_Delayer = New System.Timers.Timer(CLST_VISIBLE_CommonTypes.iSlaveData.Delay * 1000 * 60)
					KLS_Delayer.AutoReset = False
				Else
					If CLST_VISIBLE_CommonTypes.iSlaveData.UploadInterval_min <> 0 Then
						KLS_UpLoader = New System.Timers.Timer(CLST_VISIBLE_CommonTypes.iSlaveData.UploadInterval_min * 1000 * 60)
						KLS_UpLoader.AutoReset = True
					End If
					' This branch is reached on the private network only after a successful
					' KLS_HereIam, since every failing path cleared IamSlaveAny. A data-consuming
					' slave therefore polls at the interval from that reply, starting at once.
					If CLST_VISIBLE_CommonTypes.iSlaveData.PrivateNetwork AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataConsumer Then
						KLE_DownLoadInterval_ms = response.NextDownloadInterval_ms
						KLE_DownLoader = New System.Timers.Timer(KLE_DownLoadInterval_ms)
						KLE_DownLoader.AutoReset = True
						KLE_DownLoader.Start()
						GC.KeepAlive(KLE_DownLoader)
					End If
				End If
			End If
		End If

		' A sparsity pointer size from 1 to 4199 scales K_JARR by 2400; for example, 4 gives
		' 9,600. Zero, negative or larger values leave K_JARR as it was.
		If DB10params.PtrSizeSparsities > 0 AndAlso DB10params.PtrSizeSparsities < 4200 Then
			K_JARR = 2400 * DB10params.PtrSizeSparsities
		End If

		' Thread pool limits change only when configured as positive, and the worker and I/O
		' counts are passed as a pair.
		If DB10params.ThreadPoolMinThreads > 0 Then Threading.ThreadPool.SetMinThreads(DB10params.ThreadPoolMinThreads, DB10params.ThreadPoolMinThreadsIO)
		If DB10params.ThreadPoolMaxThreads > 0 Then Threading.ThreadPool.SetMaxThreads(DB10params.ThreadPoolMaxThreads, DB10params.ThreadPoolMaxThreadsIO)

		' Daily page sizes are taken only when positive and a multiple of 24: 48 replaces the
		' default, while 50 or 0 keeps it.
		If DB10params.DailyCubesPageSizeSmall > 0 AndAlso DB10params.DailyCubesPageSizeSmall Mod 24 = 0 Then h_FLD_NR_DAY_SMALL = DB10params.DailyCubesPageSizeSmall
		If DB10params.DailyCubesPageSizeMedium > 0 AndAlso DB10params.DailyCubesPageSizeMedium Mod 24 = 0 Then h_FLD_NR_DAY_MEDIUM = DB10params.DailyCubesPageSizeMedium
		If DB10params.DailyCubesPageSizeLarge > 0 AndAlso DB10params.DailyCubesPageSizeLarge Mod 24 = 0 Then h_FLD_NR_DAY_LARGE = DB10params.DailyCubesPageSizeLarge

		' On a server, TimerUsersActive runs every 5 × 60000 = 300,000 ms and is created once,
		' even if initialization runs again.
		If Not LocalEngine AndAlso IsNothing(TimerUsersActive) Then
			TimerUsersActive = New System.Timers.Timer(5 * 60000)
			TimerUsersActive.AutoReset = True
			TimerUsersActive.Start()
			GC.KeepAlive(TimerUsersActive)
		End If

		' In asynchronous data entry mode the saving policy decides idle saving: policy 0 turns
		' SaveOnBoardIdle on, policy 1 on a slave turns it off, and any other case keeps the
		' configured value.
		If DB10params.DataEntryAsyncMode Then
			If ServerSettings.Default.SavingPolicy = 0 Then
				ServerSettings.Default.SaveOnBoardIdle = True 'the Master will save when busy
			ElseIf IamSlaveAny AndAlso ServerSettings.Default.SavingPolicy = 1 Then
				ServerSettings.Default.SaveOnBoardIdle = False 'delegates serving to Slaves (Master do not serve anyhow)
			End If
		End If

		' IntervalMinutes feeds both the idle timer and the every-N-minutes timer: a configured 90
		' gives 5,400,000 ms, and 0 or less falls back to 60 minutes, 3,600,000 ms.
		Dim IntervalMinutes As Short
		If DB10params.IntervalMinutes > 0 Then
			IntervalMinutes = DB10params.IntervalMinutes
		Else
			IntervalMinutes = 60
		End If
		' The one-shot idle timer is created but not started here, so it fires only after
		' something else calls Start; with idle saving off the field is dropped.
		If ServerSettings.Default.SaveOnBoardIdle Then
			If IsNothing(TimerBoardIdle) Then
				TimerBoardIdle = New System.Timers.Timer(CDbl(IntervalMinutes * 60000))
				TimerBoardIdle.AutoReset = False  '!!!! non cambiare la configurazione del timer, altrimenti vanno cambiate tutte le call di TimerBoardIdle.start
			End If
		Else
			TimerBoardIdle = Nothing
		End If
		' The first interval is the time left until the next midnight; for example, at 22:00 it is
		' 7,200,000 ms. The timer is started at once and left to repeat.
		If ServerSettings.Default.SaveAtMidnight Then
			If IsNothing(TimerSaveAtMidnigh) Then
				TimerSaveAtMidnigh = New System.Timers.Timer((Today.AddDays(1) - Now).TotalMilliseconds)
				TimerSaveAtMidnigh.AutoReset = True : TimerSaveAtMidnigh.Start()
				GC.KeepAlive(TimerSaveAtMidnigh)
			End If
		Else
			TimerSaveAtMidnigh = Nothing
		End If

		' Pending changes are also saved on a repeating IntervalMinutes timer when
		' SavePendingChangesEvery_N_Minutes is set.
		If DB10params.SavePendingChangesEvery_N_Minutes Then
			If IsNothing(TimerSaveEvery_N_Minutes) Then
				TimerSaveEvery_N_Minutes = New System.Timers.Timer(CDbl(IntervalMinutes * 60000))
				TimerSaveEvery_N_Minutes.AutoReset = True
				TimerSaveEvery_N_Minutes.Start()
				GC.KeepAlive(TimerSaveEvery_N_Minutes)
			End If
		Else
			TimerSaveEvery_N_Minutes = Nothing
		End If

		' MainEx runs with parameters and timers prepared but the cluster timers not yet started;
		' database security coordinates are loaded afterwards, and only when DTBsSecurityActive is
		' set.
		MainEx(KeyFilePath)
		If DTBsSecurityActive Then
			NetSecurity.SecurityLoadCoordinatesFromSctDTBs()
		End If

		VISIBLE_CLASSES.ConnFilterType.TryLoad()

		' A master with extra slave instances launches them through a one-shot timer 5 seconds
		' after start-up.
		If CLST_VISIBLE_CommonTypes.IamMaster Then
			If CLST_VISIBLE_CommonTypes.MultiProcessMoreInstancesSlaves.Count > 0 Then
				KLS_SlavesLauncher = New System.Timers.Timer(5000)
				KLS_SlavesLauncher.AutoReset = False : KLS_SlavesLauncher.Start()
			End If
		End If
		' Slave timers start only after MainEx and only when UploadInterval_min is positive: the
		' delayer if the delayed path was chosen, otherwise the uploader built earlier.
		If CLST_VISIBLE_CommonTypes.IamSlaveAny Then
			If CLST_VISIBLE_CommonTypes.iSlaveData.UploadInterval_min > 0 Then
				If SlaveDownLoaderEvent Then
					KLS_Delayer.Start()
				Else
					KLS_UpLoader.Start()
					GC.KeepAlive(KLS_UpLoader)
				End If
			End If
		End If

		' The next master download is kept as milliseconds within a day. The tick count is folded
		' into 0..86,399,999, and the double Mod keeps a negative tick count positive. The
		' interval is then added and the sum wrapped again. For example, tick 86,000,000 plus a 10
		' minute interval gives 86,600,000, which wraps to 200,000.
		If CLST_VISIBLE_CommonTypes.IamMaster Then
			KLM_DownLoader.Start()
			KLM_NextDownLoadTime_ms = CInt((((GetTickCount() Mod 86400000) + 86400000) Mod 86400000 + CLST_VISIBLE_CommonTypes.MasterParams.DownloadInterval_min * 60000) Mod 86400000.0F)
			GC.KeepAlive(KLM_DownLoader)
		End If
		' Masters and slaves each get a new KLS_ErrLog and open the cluster service host; a server
		' with neither role does neither.
		If CLST_VISIBLE_CommonTypes.IamSlaveAny OrElse CLST_VISIBLE_CommonTypes.IamMaster Then
			KLS_ErrLog = New KLS_ErrLogType
			KLX_ServiceHostOpen()
		End If

		NexelCmdListSet()

		ImpactAnalysis.InitializeCpsIndexing()
		' When the AzureSAS setting is not empty, it is appended to 'use s: ' and run through the
		' net command with no window. The process is not waited on, and a failure to start it is
		' ignored, so initialization still returns True.
		Try
			If Not String.IsNullOrEmpty(BoardSharedStructures.ServerSettings.Default.AzureSAS) Then
				Dim UnstableSecureMount As String = "use s: " & BoardSharedStructures.ServerSettings.Default.AzureSAS
				Dim PSI As New ProcessStartInfo("net", UnstableSecureMount) With {.UseShellExecute = False, .CreateNoWindow = True}
				Dim P As New Process With {.StartInfo = PSI}
				P.Start()
			End If
		Catch
		End Try

		Return True
	End Function

	''' <summary>
	''' Shutdown sequence. It stops the idle timer and saves pending changes under saving policies 0
	''' to 2. It then deletes the DBLock.lck file of each database not on shared cluster storage. In
	''' Finally it restores InMemory and SavingPolicy from the values that NET_ServerInitialize
	''' saved. Each stage swallows its own errors.
	''' </summary>
	<BoardUtilities.BoardMasterIgnoreMethod()>
	Public Shared Function NET_ServerClose() As Boolean
		Try
			If Not IsNothing(TimerBoardIdle) AndAlso TimerBoardIdle.Enabled Then TimerBoardIdle.Stop() 'TimerBoardIdle può anche borked e disattivo
		Catch ex As Exception
		End Try
		Try
			' Policies 0, 1 and 2 save through NET_SavePendingChanges with WaitForJoin True before
			' the lock files are removed.
			If ServerSettings.Default.SavingPolicy = 0 Or
			ServerSettings.Default.SavingPolicy = 1 Or
			ServerSettings.Default.SavingPolicy = 2 Then
				NET_SavePendingChanges(True)
			End If
			Try
				' For a database at pathDbNam the file removed is pathDbNam\DBLock.lck; a failed
				' delete does not stop the loop over the other databases.
				For Each DTB As oDtbType In BEng_DB.DTBs.Values
					If Not DTB.KLSsharedStorage Then
						Try
							FileKill(IO.Path.Combine(DTB.pathDbNam, "DBLock.lck"))
						Catch ex As Exception
						End Try
					End If
				Next
			Catch ex As Exception
			End Try
		Catch ex As Exception
		Finally
			' InMemory is restored only when on-demand cube loading forced it on at start-up, and
			' SavingPolicy only for a master or slave.
			If DB10params.CubesOnDemand.Loading Then
				BoardSharedStructures.ServerSettings.Default.InMemory = CLST_VISIBLE_CommonTypes.OriginalInMemory
			End If
			If CLST_VISIBLE_CommonTypes.IamMaster Or CLST_VISIBLE_CommonTypes.IamSlaveAny Then
				BoardSharedStructures.ServerSettings.Default.SavingPolicy = CLST_VISIBLE_CommonTypes.OriginalSavingPolicy
			End If
		End Try
		Return True
	End Function

	''' <summary>
	''' Saves the booked entity changes and then the bar changes of each database not on shared
	''' cluster storage, with both saves inside one hold of that database's SLK_PENDING_CHANGES
	''' lock. The first exception stops the loop and returns False, leaving the remaining databases
	''' unsaved.
	''' </summary>
	<BoardUtilities.BoardMasterIgnoreMethod()>
	Public Shared Function NET_SavePendingChanges(ByVal WaitForJoin As Boolean) As Boolean
		Try
			For Each DTB As oDtbType In DTBs.Values
				If Not DTB.KLSsharedStorage Then
					SyncLock DTB.SLK_PENDING_CHANGES
						DTB.ENT5bookedSaveDTB(WaitForJoin)
						DTB.BAR5bookedSaveDTB(WaitForJoin)
					End SyncLock
				End If
			Next
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	''' <summary>
	''' Answers from KeyCtr.WebServices, with no session opened.
	''' </summary>
	<BoardUtilities.BoardMasterIgnoreMethod()>
	Public Shared Function NET_WebServicesAllowed(ByVal KeyFilePath As String) As Boolean
		Return KeyCtr.WebServices
	End Function

	''' <summary>
	''' Opens and releases the caller's session, then returns True; a refusal in PreStreamIN reaches
	''' the caller as an exception.
	''' </summary>
	Public Shared Function NET_RefreshConnection(ByVal Request As ClientRequest) As Boolean
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			Return True
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Lets SAMLUtils validate the response against the cached settings and return the enabled
	''' groups. Only the first group is turned into an encoded token; with no group the result is
	''' Nothing. No session is opened.
	''' </summary>
	Public Shared Function NET_ValidateSAMLResponse(ByVal Request As ClientRequest, ByVal SAMLResponse As String) As String
		Dim settings As SAMLSettings = CType(GetSAMLSettings(), SAMLSettings)

		Dim enabledGroups As List(Of String) = SAMLUtils.ProcessSAMLResponse(SAMLResponse, settings)

		If enabledGroups IsNot Nothing AndAlso enabledGroups.Count > 0 Then
			Return SAMLUtils.GetEncodedToken(enabledGroups(0))
		End If

		Return Nothing
	End Function

	''' <summary>
	''' Builds a sign-in request from the same cached settings; GetSAMLSettings throws 'SAML not
	''' configured' when the settings file is absent.
	''' </summary>
	Public Shared Function NET_GetSAMLAuthRequest(ByVal Request As ClientRequest) As SAMLAuthenticationRequest
		Return SAMLUtils.CreateAuthenticationRequest(CType(GetSAMLSettings(), SAMLSettings))
	End Function

	''' <summary>
	''' At sign-in, the check points that the user's procedures left when an earlier session ended
	''' while they ran (the store keeps them under &lt;base&gt;\Users\Procedures\&lt;user&gt;\Checkpoints)
	''' become frozen procedures, which the client can fetch and run again from where they stopped.
	''' </summary>
	Private Shared Sub LoadCheckpointedProcedures(ByVal UserName As String)
		' A blank user name has no checkpoint folder to look in.
		If String.IsNullOrEmpty(UserName) Then Exit Sub
		Dim SafeUser As String = UserName
		For Each c As Char In "\/:*?""<>|"
			SafeUser = SafeUser.Replace(c, "_"c)
		Next
		' The path is built with backslashes and then mapped to the platform separator, so it
		' resolves where the separator is a slash as well.
		Dim Folder As String = (BoardCapsuleManager.BoardCapsuleManager.BasePath & "\Users\Procedures\" & SafeUser & "\Checkpoints").Replace("\"c, IO.Path.DirectorySeparatorChar)
		If Not IO.Directory.Exists(Folder) Then Exit Sub
		For Each CheckpointFile As String In IO.Directory.GetFiles(Folder, "*.ctx")
			Dim ContextID As Guid
			' Only files whose base name parses as a Guid are processed; that Guid is the context
			' id handed to the procedure runner.
			If Not Guid.TryParse(IO.Path.GetFileNameWithoutExtension(CheckpointFile), ContextID) Then Continue For
			Dim ProcedureName As String = String.Empty
			Try
				' ProcedureName comes from a root attribute matched case-insensitively. Unreadable
				' or malformed checkpoint content leaves it empty, and the checkpoint is still
				' reported.
				Dim Root As XElement = XDocument.Parse(BoardProcedureRunner.BoardProcedureRunner.GetCheckpoint(ContextID.ToString, UserName)).Root
				Dim NameNode = Root.Attributes.FirstOrDefault(Function(a) String.Equals(a.Name.LocalName, "ProcedureName", StringComparison.OrdinalIgnoreCase))
				If NameNode IsNot Nothing Then ProcedureName = NameNode.Value
			Catch ex As Exception
			End Try
			' Each checkpoint goes to ProcessFailedProcedure with the interruption message. An
			' IOException skips that file, while any other exception ends the loop and reaches
			' NET_Connect.
			Try
				BoardProcedureRunner.BoardProcedureRunner.ProcessFailedProcedure(ContextID, ProcedureName, UserName, String.Empty, String.Empty, "Interrupted: the session ended while the procedure ran")
			Catch ex As IO.IOException
			End Try
		Next
	End Sub

	''' <summary>
	''' Returns the settings cached in samlSettings, deserializing SAMLSettings.xml from the
	''' executable's folder on first use. If the file does not exist a BoardServerException is
	''' thrown and nothing is cached, so the next call tries again.
	''' </summary>
	Private Shared Function GetSAMLSettings() As Object
		If samlSettings Is Nothing Then

			Dim settingsPath As String = System.Windows.Forms.Application.ExecutablePath
			settingsPath = IO.Path.GetDirectoryName(settingsPath) & CONST_SAMLSETTINGS_FILE

			If Not FileExists(settingsPath) Then
				Throw New BoardServerException("SAML not configured")
			End If

			samlSettings = SAMLSettingsUtils.DeserializeSAMLSettings(samlSettings, settingsPath)
		End If

		Return samlSettings
	End Function

	''' <summary>
	''' Signs a user in. It opens a read-only session and checks the licence the client presents
	''' against the user's profile, settling the effective key in oUsr.ChiaveHL. It enables add-ins
	''' for Office and mobile callers, records culture and session settings, and returns a
	''' ConnectResponse built from the profile and key file. Refusals throw BoardSecurityException,
	''' which is logged before being rethrown.
	''' </summary>
	Public Shared Function NET_Connect( _
	ByVal Request As ClientRequest,
	ByVal IsOfficeCalling As Boolean,
	ByVal IsMobileCalling As Boolean,
	ByVal ClientLicense As KeyFileController.LicenseEnum, ByVal cliMDBenabled As Boolean, ByVal cliRDBenabled As Boolean,
	ByVal ClientMSofficeForAllEnabled As Boolean,
	ByVal ClientMobileForAllEnabled As Boolean,
	ByVal LanguageElements As String,
	ByVal SessionDuration As Single,
	ByVal ClientCulture As CultureInfo
	) As ConnectResponse
		' DB10params is loaded here when it is still Nothing, because ShowElapsedTime is read just
		' below.
		If IsNothing(DB10params) Then DB10params = DB10paramsType.Load
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Dim ElapsedLogin As Integer
		' While ShowElapsedTime is on, ConnectIN counts attempts and ConnectOK counts successes,
		' and ElapsedLogin holds the start tick for ElapsedConnection.
		If DB10params.ShowElapsedTime Then
			ConnectIN += 1
			ElapsedLogin = GetTickCount()
		End If
		Try
			XuserMODE = PreStreamIN(oStm, Request, DbModeEnum.READ_ONLY, True, False, False, , , False, Nothing, False, False, False, False, False, True)
			CheckIfB6running()

			Dim Response As New ConnectResponse()
			Response.IsBigBeng = False
			Z_Stats.BlockanalyticalFunctionsEnabledSet()
			Response.BlockStatisticalFunctionsEnablingProp = Z_Stats.BlockAnalyticalFunctionsEnabled
			Response.OperationTimeout = oStm.oUsr.SecProfile.OperationTimeout
			Response.ServerCultureInfo = CultureInfo.CurrentCulture.Name

			Dim DBu As BoardUser
			' A database user whose password is flagged for change or has expired still signs in,
			' but the response tells the client to force a new password and carries the previous
			' ones.
			If Not String.IsNullOrEmpty(Request.Username) _
			AndAlso NetSecurity.MasterAuthenticationObjects.ContainsKey(Request.Username) _
			AndAlso TypeOf NetSecurity.MasterAuthenticationObjects(Request.Username) Is BoardUser Then
				DBu = DirectCast(NetSecurity.MasterAuthenticationObjects(Request.Username), BoardUser)
				If DBu.ForceOnNextLogin OrElse DBu.IsPasswordExpired Then
					Response.ForceNewPasswordAfterLogin = True
					Response.OldPasswords = DBu.LastPasswords
				End If
			End If

			' A Mobile licence may connect only from a mobile client.
			If oStm.oUsr.SecProfile.License = CUsrLic.LicenseType.Mobile AndAlso Not IsMobileCalling Then Throw New BoardSecurityException(BoardErrorCodes.LicenseKEY_BAD)

			oStm.oUsr.ChiaveHL = ChiaveHLfromUsrProfile(oStm.oUsr)
			Dim Chiave As Short
			' In client-side assignment the client's licence maps to a key: Base 0, Crystal 100,
			' Spreadsheet 200, Web 210, Worker 310. Authoring and Pro are refused with their own
			' codes, and any other value becomes -7 and is refused as a bad key.
			If oStm.oUsr.SecProfile.LicenseAssignMode = CUsrLic.LicenseMode.ClientSide Then
				Select Case ClientLicense
					Case LicenseEnum.Authoring : Chiave = -7 : Throw New BoardSecurityException(BoardErrorCodes.ConnectMODE)
					Case LicenseEnum.Base : Chiave = 0
					Case LicenseEnum.Crystal : Chiave = 100
					Case LicenseEnum.Spreadsheet : Chiave = 200
					Case LicenseEnum.Web : Chiave = 210
					Case LicenseEnum.Worker : Chiave = 310
					Case LicenseEnum.Pro : Chiave = -7 : Throw New BoardSecurityException(BoardErrorCodes.ConnectPROdeny)
					Case Else : Chiave = -7
				End Select
				If Chiave = -7 Then Throw New BoardSecurityException(BoardErrorCodes.LicenseKEY_BAD)
				' The profile's key is then switched toward the client's key. Profile 100 with
				' client 200 becomes 200. Profile 210 with client 200 becomes 200 but with client
				' 0 stays 210. Profile 300 with client 100 becomes 100 but with client 0 stays
				' 300. Profile 310 or any unlisted value takes the client's key, and profile 200
				' never changes.
				Select Case oStm.oUsr.ChiaveHL
					Case 0 : If Chiave > 0 Then oStm.oUsr.ChiaveHL = Chiave
					Case 100 : If Chiave > 100 Then oStm.oUsr.ChiaveHL = Chiave
					Case 210 : If Chiave = 200 Then oStm.oUsr.ChiaveHL = Chiave
					Case 300 : If Chiave < 300 And Chiave <> 0 Then oStm.oUsr.ChiaveHL = Chiave
					Case 310 : oStm.oUsr.ChiaveHL = Chiave
					Case 200 'NESSUN SWITCH
					Case Else : oStm.oUsr.ChiaveHL = Chiave
				End Select

				' In client-side mode, an Office or mobile caller needs both the client's for-all
				' flag and the profile flag; without both, the user is removed from the task list
				' and refused.
				If IsOfficeCalling Then
					oStm.oUsr.MSofficeAddIn = ClientMSofficeForAllEnabled And oStm.oUsr.SecProfile.IsMSOfficeEnabled
					If Not oStm.oUsr.MSofficeAddIn Then NetTask.UserRemove(oStm.oUsr.UserName, Request.TaskID) : Throw New BoardSecurityException(BoardErrorCodes.ConnectMSofficeDENY)
				ElseIf IsMobileCalling Then
					oStm.oUsr.MobileAddIn = ClientMobileForAllEnabled And oStm.oUsr.SecProfile.IsMobileEnabled
					If Not oStm.oUsr.MobileAddIn Then NetTask.UserRemove(oStm.oUsr.UserName, Request.TaskID) : Throw New BoardSecurityException(BoardErrorCodes.ConnectionMOBILEdeny)
				End If
			ElseIf oStm.oUsr.SecProfile.LicenseAssignMode = CUsrLic.LicenseMode.AdminSide Then
				If IsOfficeCalling Then
					If KeyCtr.KeyMasterFileOK Then
						oStm.oUsr.MSofficeAddIn = oStm.oUsr.SecProfile.IsMSOfficeEnabled
					Else
						oStm.oUsr.MSofficeAddIn = (ClientLicense <> 0 And ClientMSofficeForAllEnabled)
					End If
					If Not oStm.oUsr.MSofficeAddIn Then NetTask.UserRemove(oStm.oUsr.UserName, Request.TaskID) : Throw New BoardSecurityException(BoardErrorCodes.ConnectMSofficeDENY)
				ElseIf IsMobileCalling Then
					If oStm.oUsr.SecProfile.License = CUsrLic.LicenseType.Mobile Then
						oStm.oUsr.MobileAddIn = True
					ElseIf KeyCtr.KeyMasterFileOK Then
						oStm.oUsr.MobileAddIn = oStm.oUsr.SecProfile.IsMobileEnabled
					Else
						oStm.oUsr.MobileAddIn = (ClientLicense <> 0 And ClientMobileForAllEnabled)
					End If
					If Not oStm.oUsr.MobileAddIn Then NetTask.UserRemove(oStm.oUsr.UserName, Request.TaskID) : Throw New BoardSecurityException(BoardErrorCodes.ConnectionMOBILEdeny)
				End If
			End If

			' A key of -7 is refused. In online licence mode, with a valid master key file and
			' admin-side assignment, the user must also find a free licence.
			If oStm.oUsr.ChiaveHL = -7 Then
				NetTask.UserRemove(oStm.oUsr.UserName, Request.TaskID)
				Throw New BoardSecurityException(BoardErrorCodes.LicenseKEY_BAD)
			ElseIf KeyCtr.KeyMasterFileOK And KeyCtr.LicenseMode = KeyFileController.LicenseModeEnum.OnLine AndAlso oStm.oUsr.SecProfile.LicenseAssignMode = CUsrLic.LicenseMode.AdminSide Then
				If Not IsLicAvailable_CUser(oStm.oUsr) Then NetTask.UserRemove(oStm.oUsr.UserName, Request.TaskID) : Throw New BoardSecurityException(BoardErrorCodes.ConnectNOLICENSEleftDENY)
			End If
			' Only keys 0, 100, 200, 210 and 310 map to a response licence, and 310 is reported as
			' Mobile. Any other key, such as a 300 left unchanged above, removes the user and is
			' refused as not supported.
			Select Case oStm.oUsr.ChiaveHL
				Case 0 : Response.License = CUsrLic.LicenseType.Base
				Case 100 : Response.License = CUsrLic.LicenseType.Crystal
				Case 210 : Response.License = CUsrLic.LicenseType.Web
				Case 200 : Response.License = CUsrLic.LicenseType.Spreadsheet
				Case 310 : Response.License = CUsrLic.LicenseType.Mobile
				Case Else : NetTask.UserRemove(oStm.oUsr.UserName, Request.TaskID) : Throw New BoardSecurityException(BoardErrorCodes.LicenseKEY_NOTsupported)
			End Select
			' Without a valid master key file, MDBenabled and RDBenabled are taken from the
			' client's flags.
			If Not KeyCtr.KeyMasterFileOK Then
				MDBenabled = cliMDBenabled : RDBenabled = cliRDBenabled
			End If

			' A client that sends no culture gets the server's current culture.
			If IsNothing(ClientCulture) Then
				oStm.oUsr.ClientCulture = CultureInfo.CurrentCulture
			Else
				oStm.oUsr.ClientCulture = ClientCulture
			End If
			oStm.oUsr.LanguageElements = Trim(LanguageElements)
			' A zero or negative SessionDuration keeps the user's previous duration; SessionID
			' goes up by one on every connect that gets this far.
			If SessionDuration > 0 Then oStm.oUsr.SessionDuration = SessionDuration
			With oStm.oUsr
				.SessionID += 1
			End With
			Response.AvailableDatabases = DtbList

			' Office add-in connections skip reloading interrupted procedures; other clients get
			' their checkpoints turned into frozen procedures here.
			If Not IsOfficeCalling Then LoadCheckpointedProcedures(oStm.oUsr.UserName)

			Response.DenyLayout = oStm.oUsr.SecProfile.DenyLayoutDesigner
			Response.DenySelect = oStm.oUsr.SecProfile.DenySelect
			Response.AllowCorporateIdentityDesign = oStm.oUsr.SecProfile.AllowCorporateIdentityDesign
			Response.DenyExportAndPrint = oStm.oUsr.SecProfile.DenyExportAndPrint
			Response.DenyProcedureEditing = oStm.oUsr.SecProfile.DenyProcedureEditing
			Response.UserCapsuleLanguage = oStm.oUsr.SecProfile.CapsuleLanguage
			Response.IsAdmin = oStm.oUsr.SecProfile.IsAdmin
			Response.IsBroadcastingEnabled = KeyCtr.Broadcast
			Response.BeamEnabled = KeyCtr.BEAM
			Response.ClusteringEnabled = KeyCtr.Clustering
			Response.NexelEnabled = DB10params.ExtendedMode.ToUpper.Contains("NX")

			Response.BackupDirectory = ServerSettings.Default.BackupDirectory
			Response.ManagePassword = ServerSettings.Default.ManagePassword

			' The display name comes from the matching authentication object when there is one,
			' otherwise from the raw authenticated name.
			If Not IsNothing(NetSecurity.MasterAuthenticationObjects(oStm.oUsr.UserNameAuthenticated)) Then
				Response.AuthenticatedUserName = NetSecurity.MasterAuthenticationObjects(oStm.oUsr.UserNameAuthenticated).Name
			Else
				Response.AuthenticatedUserName = oStm.oUsr.UserNameAuthenticated
			End If

			' A user whose default database profile equals PITAGORA() is granted Valet access on
			' the profile object itself before it is reported.
			If oStm.oUsr.SecProfile.DatabaseDefaultProfile = PITAGORA() Then
				oStm.oUsr.SecProfile.AllowValet = True
			End If
			Response.AllowValet = oStm.oUsr.SecProfile.AllowValet

			If ServerSettings.Default.IsSecurityFolderProfileEnabled Then
				Response.IsSecurityFolderProfileEnabled = True
				Response.FolderRights = oStm.oUsr.SecProfile.GetFolderRights()
			Else
				Response.IsSecurityFolderProfileEnabled = False
				Response.FolderRights = Nothing
			End If

			' Customizations from the Dataset folder are added and the response is finalized.
			' SetConnectResponse then returns the object that is actually sent, replacing
			' Response.
			ReadCustomizations(pathBASE & "\Dataset\", Response)
			ServerResponseFinalize(Response, oStm.oUsr)
			Response = BoardUtilities.Utils.SetConnectResponse(oStm.oUsr.UserNameAuthenticated, oStm.oUsr.SecProfile, Response)

			If DB10params.ShowElapsedTime Then
				ConnectOK += 1
				oStm.oUsr.ElapsedConnection = (GetTickCount() - ElapsedLogin)
			End If
			NetSecurity.SecurityLogging("Login Succeeded", Request, oStm.oUsr.UserName)
			Return Response
		Catch ex As BoardSecurityException
			Try
				Dim logUsername = Request.Username
				If String.IsNullOrEmpty(logUsername) Then
					logUsername = Threading.Thread.CurrentPrincipal.Identity.Name
				End If
				NetSecurity.SecurityLogging(ex.ErrorCode, Request, logUsername)
			Catch
			End Try
			Throw ex
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Updates the language and culture of a signed-in session; unlike NET_Connect, a Nothing
	''' culture is stored as it is.
	''' </summary>
	Public Shared Sub NET_UpdateUserCulture(ByVal Request As ClientRequest, ByVal LanguageElements As String, ByVal ClientCulture As CultureInfo)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)
			oStm.oUsr.LanguageElements = Trim(LanguageElements)
			oStm.oUsr.ClientCulture = ClientCulture
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Sub

	''' <summary>
	''' Signs a user out. With KeepAlive on, an authorized user's record is kept as inactive with
	''' the logout time. Otherwise, in online licence mode, the user is removed only if none of
	''' their tasks is still running. Either way the layout caches and parked selections are
	''' emptied. An unauthorized caller is removed with all tasks. Exceptions are swallowed, and the
	''' function then returns its default, False.
	''' </summary>
	Public Shared Function NET_Disconnect(ByVal Request As ClientRequest) As Boolean
		Try
			Dim U As oUsrType = Nothing
			If PreStreamIN(U) = InnedModeEnum.Authorized Then
				If ServerSettings.Default.KeepAlive Then
					U.IsActive = False
					U.LastLogoutTime = Now
				Else
					If KeyCtr.LicenseMode = KeyFileController.LicenseModeEnum.OnLine AndAlso Not NetTask.UserHasTasksRunning(U.UserName) Then NetTask.UserRemove(U.UserName, Request.TaskID)
				End If
				NetSecurity.SecurityLogging("..Logout Succeeded", Request, U.UserName)
				U.oLays.Clear()
				U.SelLast = New Dictionary(Of String, clsSelPark)
			Else
				NetTask.UserRemoveAlongWithAllHisTasks(U.UserName)
			End If
			Return True
		Catch ex As Exception
		End Try
	End Function

	''' <summary>
	''' Passes the session to ImpactAnalysis for the named database and object type.
	''' </summary>
	Public Shared Function NET_AnalyzeImpact(ByVal Request As ClientRequest, ByVal Database As String, ByVal objectType As BoardSharedStructures.DataBaseItem) As List(Of BoardSharedStructures.ImpactAnalysisEntry)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			Return ImpactAnalysis.AnalyzeImpact(oStm, Database, objectType)
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Returns the screen impact structure for the current session, keyed by name and then by
	''' database item type.
	''' </summary>
	Public Shared Function NET_GetScreenImpactAnalysisStructure(ByVal Request As ClientRequest) As Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry)))
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			Return ImpactAnalysis.GetScreenImpactAnalysisStructure(oStm)
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Resolves each index in ListElementIdx in order, so REPLY lines up with the input list; a
	''' failing lookup ends the whole call.
	''' </summary>
	Public Shared Function NET_ElementListByIdx(ByVal Request As ClientRequest, ByVal EntityIdx As Integer, ByVal ListElementIdx As List(Of Integer)) As List(Of Element)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)
			Dim REPLY As New List(Of Element)
			For Each i As Integer In ListElementIdx
				REPLY.Add(NetInterface.GetElementByIdx(oStm, EntityIdx, i))
			Next
			Return REPLY

		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	Public Shared Function NET_ElementByIdx(ByVal Request As ClientRequest, ByVal EntityIdx As Integer, ByVal ElementIdx As Integer) As Element
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)
			Return NetInterface.GetElementByIdx(oStm, EntityIdx, ElementIdx)
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Pages through an entity's elements. Normally it returns the window from Row for RowsNeeded
	''' items of the list filtered by the request's selections. With ReturnInactive it returns that
	''' window of the elements the filtered list leaves out.
	''' </summary>
	Public Shared Function NET_EntityElements(ByVal Request As ClientRequestWithFilters,
	ByVal EntityIdx As Integer,
	ByVal Row As Integer,
	ByVal RowsNeeded As Integer,
	ByVal SearchMode As BoardUtilities.SearchOption,
	ByVal SearchPattern As String,
	ByVal IsRegex As Boolean,
	ByVal ReturnInactive As Boolean) As ElementListServerResponse
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)
			Dim ddEid = oStm.oDtb.EntTbl(EntityIdx)
			' An entity index unknown to the database, where EntTbl gives 0, or an entity with no
			' items yields Nothing.
			If ddEid = 0 OrElse oStm.oDtb.DDe(ddEid).ItemNr = 0 Then Return Nothing
			Dim response As ElementListServerResponse = Nothing
			' With ReturnInactive, the filtered read starts at 0 with 0 rows; its Elements serve
			' below as the active set to exclude.
			If ReturnInactive Then
				AnswerSel(oStm, Request)
				response = AsyNoUseGetSel(oStm, 0, 0, ddEid, False, SearchMode, SearchPattern, IsRegex)
			Else
				AnswerSel(oStm, Request)
				response = AsyNoUseGetSel(oStm, Row, RowsNeeded, ddEid, False, SearchMode, SearchPattern, IsRegex)
			End If

			If ReturnInactive Then
				Dim allItems As New List(Of Element)
				' The filters are cleared on a cloned request and applied, so the reads that
				' follow run without the caller's selections.
				Dim clearRequest As ClientRequestWithFilters = BoardUtilities.Cloner.Clone(Of ClientRequestWithFilters)(Request)
				clearRequest.ClientFilters = New ClientFilters()
				AnswerSel(oStm, clearRequest)

				Dim arrayPosition = 0

				Dim allResponse = New ElementListServerResponse()
				Do
					' Each pass reads RowsNeeded elements from arrayPosition and keeps those not
					' in the active set, and ArrayPosition -1 marks the end. The loop stops at the
					' end or once Row+RowsNeeded inactive items are gathered. For example, Row 20
					' with RowsNeeded 10 stops at 30 and returns items 20 to 29.
					Dim temp = AsyNoUseGetSel(oStm, arrayPosition, RowsNeeded, ddEid, False, SearchMode, SearchPattern, IsRegex)
					arrayPosition = temp.ArrayPosition
					' Except is a LINQ set operation: it compares Elements by their equality and
					' also drops repeats within the batch.
					allItems.AddRange(temp.Elements.Except(response.Elements))

					If temp.ArrayPosition = -1 Then
						allResponse.ArrayPosition = -1
					Else
						allResponse.ArrayPosition = 0
					End If
				Loop Until allResponse.ArrayPosition = -1 OrElse allItems.Count >= Row + RowsNeeded

				allResponse.Elements = allItems.Skip(Row).Take(RowsNeeded).ToList()
				Return allResponse
			Else
				Return response
			End If
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Reports, per entity eIdx, the session's Instat after every filter is cleared. Empty ENT
	''' slots are skipped, and an entity whose lookup or insert throws is left out.
	''' </summary>
	Public Shared Function NET_ActiveCountByEntity(ByVal Request As ClientRequestWithFilters) As Dictionary(Of Integer, Integer)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)
			Dim items As New List(Of Element)
			Dim clearRequest = Cloner.Clone(Of ClientRequestWithFilters)(Request)
			Dim ddEid As Short
			clearRequest.ClientFilters = New ClientFilters()
			AnswerSel(oStm, clearRequest)
			Dim response = New Dictionary(Of Integer, Integer)
			For Each ent In oStm.oDtb.ENT
				If IsNothing(ent) Then Continue For
				ddEid = ent.iDDe
				Try
					response.Add(ent.eIdx, oStm.SessionDTB.oEnt(ddEid).Instat)
				Catch
				End Try
			Next
			Return response
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Applies the request's selections database by database, and returns the resulting select
	''' state plus data dictionary changes for the request's own database.
	''' </summary>
	Public Shared Function NET_SelectKeep(ByVal Request As ClientRequestWithFilters, ByVal CrossSparsityEntityIdx As Integer) As SelectResponse
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			' When DB10params.Dummy(0) is -7 and no cross-sparsity entity was passed, one is taken
			' from the request. It is the first selection clicked as KeepCrossSparsity, or else
			' the last selection, whose Clicked is set to -1 first.
			If DB10params.Dummy(0) = -7 AndAlso CrossSparsityEntityIdx = 0 AndAlso
			Not IsNothing(Request.ClientFilters) AndAlso
			Not IsNothing(Request.ClientFilters.Selections) AndAlso
			Request.ClientFilters.Selections.ContainsKey(Request.DbName) AndAlso
			Not IsNothing(Request.ClientFilters.Selections(Request.DbName)) AndAlso
			Request.ClientFilters.Selections(Request.DbName).Count > 0 Then
				For Each wFi As UserSelection In Request.ClientFilters.Selections(Request.DbName)
					If wFi.Clicked = PagerActionEnum.KeepCrossSparsity Then CrossSparsityEntityIdx = wFi.EntityIdx : Exit For
				Next
				If CrossSparsityEntityIdx = 0 Then
					Dim Mem As Integer = Request.ClientFilters.Selections(Request.DbName).Count - 1
					Request.ClientFilters.Selections(Request.DbName)(Mem).Clicked = -1 'nasconde tutte le colonne cross (non - ma meglio che reintegri le tot speso)
					CrossSparsityEntityIdx = CInt(Request.ClientFilters.Selections(Request.DbName)(Mem).EntityIdx)
				End If
			End If

			' The last argument tells PreStreamIN whether a cross-sparsity entity is in play.
			XuserMODE = PreStreamIN(oStm, Request, , True, False, False, , , , , , (CrossSparsityEntityIdx <> 0))

			Dim response As New SelectResponse
			Dim DbNam = oStm.oDtb.DbNam
			Dim Capsuling = oStm.SessionDTB.Capsuling

			' Each database named in Selections gets its own session: the current one is closed, a
			' new one is opened with the same Capsuling, and oDtbCur follows the switch before
			' AnswerSel runs.
			For Each currentDb As String In Request.ClientFilters.Selections.Keys
				If DbNam <> currentDb Then
					BEng_DB.BDB_SessionClose(oStm, True)
					DbNam = currentDb
					oStm.oUsr.oDtbCur = DbNam
					BEng_DB.BDB_SessionOpen_Reset(oStm, DbNam, Capsuling)
				End If
				AnswerSel(oStm, Request, response, Nothing, True, CrossSparsityEntityIdx)
				' Only the request's own database contributes DD changes, computed against
				' Request.CacheVersion.
				If oStm.oDtb.DbNam.ToUpper = Request.DbName.ToUpper Then
					response.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
				End If
			Next

			ServerResponseFinalize(response, oStm.oUsr)
			Return response
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Reconciles the selection after an aggregated entity changed. A cross-sparsity select sends
	''' the entity straight to AnswerSel. Otherwise an empty response is returned unless another
	''' selected entity sits on the same tree as EntityIdx.
	''' </summary>
	Public Shared Function NET_SelectTo(ByVal Request As ClientRequestWithFilters, ByVal EntityIdx As Integer, ByVal CrossSparsitySelect As Boolean) As SelectResponse
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			Dim response As New SelectResponse
			Dim ddE = oStm.oDtb.EntTbl(EntityIdx)
			Dim thatEidx As Integer = 0
			If CrossSparsitySelect Then
				thatEidx = EntityIdx
			Else
				If Request.ClientFilters.Selections(Request.DbName) Is Nothing Or ddE = 0 Or oStm.oDtb.DDe(ddE).Tree = 0 Then Return response

				Dim hasOtherAggregatedEntities As Boolean = False
				' Suppose EntityIdx maps to an entity on tree 2 and a different selected entity is
				' also on tree 2; the selections are then reconciled. If it is alone on its tree,
				' the empty response goes back.
				For c_sel As Integer = 0 To Request.ClientFilters.Selections(Request.DbName).Count - 1
					Dim tmpDdE As Integer = oStm.oDtb.EntTbl(Request.ClientFilters.Selections(Request.DbName)(c_sel).EntityIdx)
					If oStm.oDtb.DDe(tmpDdE).Tree = oStm.oDtb.DDe(ddE).Tree And Not (tmpDdE = ddE) Then
						hasOtherAggregatedEntities = True
					End If
				Next
				If Not hasOtherAggregatedEntities Then
					Return response
				End If
			End If
			If thatEidx > 0 Then
				AnswerSel(oStm, Request, response, , True, thatEidx)
			Else
				' The first AnswerSel applies the incoming selections. NetChkSelSet then rewrites
				' them for ddE, and a forced second AnswerSel applies the rewritten list, which is
				' also echoed in the response.
				AnswerSel(oStm, Request, , , True, thatEidx)
				Dim Selections = NetChkSelSet(oStm, Request.ClientFilters.Selections(oStm.oDtb.DbNam), 0, CShort(ddE), False)
				Request.ClientFilters.Selections(oStm.oDtb.DbNam) = Selections
				oStm.RequestForceAnswerSel = True
				AnswerSel(oStm, Request, response, , True)
				response.ClientFilters.Selections(oStm.oDtb.DbNam) = Selections
			End If

			' DD is cleared, so this reply never carries data dictionary changes.
			response.DD = Nothing

			ServerResponseFinalize(response, oStm.oUsr)
			Return response
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Writes the toolbox customization under the Dataset folder without opening a session; the
	''' result comes from WriteCustomizedToolbox.
	''' </summary>
	Public Shared Function NET_SaveToolboxCustomization(ByVal Request As ClientRequest, ByVal Toolbox As String) As Boolean
		Return WriteCustomizedToolbox(pathBASE & "\Dataset\", Toolbox)
	End Function

	''' <summary>
	''' Writes the corporate colors under the Dataset folder, also without a session.
	''' </summary>
	Public Shared Function NET_SaveColorCustomization(ByVal Request As ClientRequest, ByVal CorporateColors As String) As Boolean
		Return WriteCorporateColors(pathBASE & "\Dataset\", CorporateColors)
	End Function

	''' <summary>
	''' Lists the loaded databases for which BDB_SessionOpen_Init succeeds on this session; a
	''' database that returns False or throws is left out.
	''' </summary>
	Public Shared Function NET_GetLoadeDatabases(ByVal Request As ClientRequest) As String()
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			Dim list As New List(Of String)
			For Each dbName As String In DTBs.Keys
				Try
					If Not BEng_DB.BDB_SessionOpen_Init(oStm, dbName, False) Then Continue For
					list.Add(dbName)
				Catch
				End Try
			Next
			Return list.ToArray()
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' NetProcedure rewrites the request's filters with the cube-based cut, and the same Request
	''' object is returned carrying those changes.
	''' </summary>
	Public Shared Function NET_GetRequestCutIronOnCube(ByVal Request As ClientRequestWithFilters, ByVal EntityIdx As Integer,
	ByVal CubeName As String, ByVal Word As String, ByVal Distance As Integer, ByVal KeepMode As Boolean) As ClientRequestWithFilters
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			NetProcedure.GetRequestCutIronOnCube(oStm, Request, EntityIdx, CubeName, Word, Distance, KeepMode)
			Return Request
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' As above, but the cut is made on the entity's codes or descriptions.
	''' </summary>
	Public Shared Function NET_GetRequestCutIronOnEntity(ByVal Request As ClientRequestWithFilters, ByVal EntityIdx As Integer,
	ByVal OnDescription As Boolean, ByVal Word As String, ByVal Distance As Integer,
	ByVal CrossSparsity As Boolean, ByVal KeepMode As Boolean) As ClientRequestWithFilters
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			NetProcedure.GetRequestCutIronOnEntity(oStm, Request, EntityIdx, OnDescription, Word, Distance, CrossSparsity, KeepMode)
			Return Request
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' As above, with the filter derived from the named cube.
	''' </summary>
	Public Shared Function NET_GetRequestBasedOn(ByVal Request As ClientRequestWithFilters, ByVal EntityIdx As Integer,
	ByVal CubeName As String, ByVal KeepMode As Boolean) As ClientRequestWithFilters
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			NetProcedure.GetRequestBasedOn(oStm, Request, EntityIdx, CubeName, KeepMode)
			Return Request
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' The same cube cut as NET_GetRequestCutIronOnCube, but the elements found are returned in a
	''' UserSelectionList instead of the request.
	''' </summary>
	Public Shared Function NET_GetElementsCutIronOnCube(ByVal Request As ClientRequestWithFilters, ByVal EntityIdx As Integer,
	ByVal CubeName As String, ByVal Word As String, ByVal Distance As Integer, ByVal KeepMode As Boolean) As UserSelectionList
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)
			Dim response As New UserSelectionList
			response.Items.AddRange(NetProcedure.GetRequestCutIronOnCube(oStm, Request, EntityIdx, CubeName, Word, Distance, KeepMode))
			Return response
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Returns the selections found by the entity cut instead of the request.
	''' </summary>
	Public Shared Function NET_GetElementsCutIronOnEntity(ByVal Request As ClientRequestWithFilters, ByVal EntityIdx As Integer,
	ByVal OnDescription As Boolean, ByVal Word As String, ByVal Distance As Integer,
	ByVal CrossSparsity As Boolean, ByVal KeepMode As Boolean) As List(Of UserSelection)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)
			Return NetProcedure.GetRequestCutIronOnEntity(oStm, Request, EntityIdx, OnDescription, Word, Distance, CrossSparsity, KeepMode)
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Returns the single selection derived from the cube instead of the request.
	''' </summary>
	Public Shared Function NET_GetElementsBasedOn(ByVal Request As ClientRequestWithFilters, ByVal EntityIdx As Integer,
	ByVal CubeName As String, ByVal KeepMode As Boolean) As UserSelection
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)
			Return NetProcedure.GetRequestBasedOn(oStm, Request, EntityIdx, CubeName, KeepMode)
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Reapplies the request's selections only for a database with a security file whose session
	''' has PassRangeOn; otherwise Nothing is returned.
	''' </summary>
	Public Shared Function NET_SelectResetAll(ByVal Request As ClientRequestWithFilters) As SelectResponse
		If Not DtbHasSecurityFile(Request.DbName) Then Return Nothing

		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			If Not oStm.SessionDTB.oSct.PassRangeOn Then Return Nothing
			Dim response As New SelectResponse
			AnswerSel(oStm, Request, response)
			response.DD = Nothing

			ServerResponseFinalize(response, oStm.oUsr)
			Return response
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Runs every layout of a screen in one session and returns one LayoutResponse per layout Guid.
	''' The master layout runs first, then the rest in key order. The session switches database
	''' whenever a layout belongs to another one. A layout that fails with BoardServerException gets
	''' an error response, and the others still run.
	''' </summary>
	Public Shared Function NET_LayoutToScreen(ByVal Request As ClientRequestWithFilters,
	ByVal cliLayList As BoardUtilities.GenericSerializableHashtable(Of Guid, ExecuteLayoutArgument),
	ByVal cliLayMasterGuid As Guid
	) As BoardUtilities.GenericSerializableHashtable(Of Guid, LayoutResponse)
		Dim oStm As oStmType = Nothing
		Dim ElapsedThisStarting As Integer = GetTickCount()
		' Timing statistics start from the sixth request, once the count is above 5. Starts at
		' ticks 1000 and then 1400 feed an interval of 400 into MIN and MAX.
		If ElapsedLayoutRequestCount > 5 Then
			ElapsedLayoutRequestIntervalMIN = Math.Min(ElapsedLayoutRequestIntervalMIN, ElapsedThisStarting - ElapsedLayoutRequestStart)
			ElapsedLayoutRequestIntervalMAX = Math.Max(ElapsedLayoutRequestIntervalMAX, ElapsedThisStarting - ElapsedLayoutRequestStart)
		End If
		ElapsedLayoutRequestCount += 1
		ElapsedLayoutRequestStart = ElapsedThisStarting
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Dim ElapsedStarting As Integer
		Dim EntsByPageLastUsed As List(Of LayoutEntityByPage) = Nothing
		Try
			' On a slave, layout execution holds CommitLock as a reader until the Finally block.
			If CLST_VISIBLE_CommonTypes.IamSlaveAny Then CommitLock.EnterReadLock()
			Dim layPushNeeded As Boolean
			Dim layMaster As CoreLayout

			Dim layListToExecute As New List(Of Guid)
			' A master Guid not present in cliLayList is ignored, and the order is then the key
			' order alone.
			If cliLayMasterGuid <> Guid.Empty AndAlso cliLayList.ContainsKey(cliLayMasterGuid) Then
				layListToExecute.Add(cliLayMasterGuid)
			End If

			Dim layCore As Guid
			Dim selectionFoundInAnyLay As Boolean = False
			For Each currentLayGuid In cliLayList.Keys
				layCore = currentLayGuid
				If Not layListToExecute.Contains(layCore) Then
					layListToExecute.Add(layCore)
				End If
				If cliLayList(layCore).Layout.Selections IsNot Nothing AndAlso cliLayList(layCore).Layout.Selections.Count > 0 Then
					selectionFoundInAnyLay = True
				End If
			Next

			' PreStreamIN receives a layout only when no layout carries its own selections, and
			' then it receives the first one in execution order.
			If Not selectionFoundInAnyLay Then
				layMaster = cliLayList(layListToExecute.Item(0)).Layout
			Else
				layMaster = Nothing
			End If
			XuserMODE = PreStreamIN(oStm, Request,, True, False, False, , , False, layMaster)

			ElapsedStarting = GetTickCount()
			Dim answer As New BoardUtilities.GenericSerializableHashtable(Of Guid, LayoutResponse)
			Dim DbNam = oStm.oDtb.DbNam
			Dim Capsuling = oStm.SessionDTB.Capsuling

			layPushNeeded = True
			Dim SelParked As New clsSelPark
			Dim cliLayFilter As ClientFilters = Nothing
			' The page filters are cloned before the loop, because the loop overwrites
			' Request.ClientFilters.Selections with each layout's own selections.
			If selectionFoundInAnyLay AndAlso Request.ClientFilters IsNot Nothing Then
				cliLayFilter = Cloner.Clone(Of ClientFilters)(Request.ClientFilters)
			Else
				cliLayFilter = Nothing
			End If

			' LayMax, LayCur and LayStepTitle describe the progress of this run; LayCur goes up by
			' one per layout started.
			oStm.LayMax = cliLayList.Count
			oStm.oLay.MasterGUID = cliLayMasterGuid
			Dim _firstLay = True
			For Each layGuid In layListToExecute
				' NetTask.IsBreakASAP stops the loop early, and the layouts already run keep their
				' responses.
				If NetTask.IsBreakASAP Then
					Exit For
				End If

				oStm.LayCur += 1

				' Query dumps are written only for the first layout and never on IsMyComputer; a
				' failed write is ignored.
				If DB10params.SaveBinaryQueries AndAlso Not IsMyComputer And oStm.LayCur = 1 Then
					Try
						SerializeToBinaryFile(Request, pathBASE & "\Dataset\" & "LastLayoutSel.dat")
						SerializeToBinaryFile(cliLayList(layGuid), pathBASE & "\Dataset\" & "LastLayoutQry.dat")
					Catch ex As Exception
					End Try
				End If

				' An untitled layout is named by position, so the third one started becomes
				' 'Layout #3'.
				If String.IsNullOrEmpty(cliLayList(layGuid).Layout.Title) Then
					oStm.LayStepTitle = "Layout #" & oStm.LayCur.ToString
				Else
					oStm.LayStepTitle = cliLayList(layGuid).Layout.Title
				End If

				Dim DbNameChanged As Boolean = False
				' A layout from another database closes the session and opens one on that
				' database. It forces a push, forgets the last page entities and starts a fresh
				' parked selection, and its response carries that database's DD changes.
				If Not DbNam = cliLayList(layGuid).DBName Then
					BEng_DB.BDB_SessionClose(oStm, True)
					DbNameChanged = True
					DbNam = cliLayList(layGuid).DBName
					oStm.oUsr.oDtbCur = DbNam
					BEng_DB.BDB_SessionOpen_Reset(oStm, DbNam, Capsuling)
					layPushNeeded = True
					EntsByPageLastUsed = Nothing
					SelParked = New clsSelPark
				End If

				Try
					If selectionFoundInAnyLay Then
						layPushNeeded = True
						' A layout with its own selections always pushes. The request takes the
						' layout's selections, the screen's page filters are added to its
						' References, and AnswerSel is forced.
						Request.ClientFilters.Selections(DbNam) = cliLayList(layGuid).Layout.Selections
						If cliLayFilter IsNot Nothing AndAlso cliLayFilter.Selections IsNot Nothing AndAlso Not IsNothing(cliLayFilter.Selections(DbNam)) Then
							For Each item As UserSelection In cliLayFilter.Selections(DbNam)
								cliLayList(layGuid).Layout.References.Add(item) 'solo se filtri pagina x schermo (NON mappati nel layout)
							Next
						End If
						oStm.RequestForceAnswerSel = True
						Dim layResponse = NetInterface.ExecLayoutAnteLancio(oStm, Request, cliLayList(layGuid).Layout, layGuid, layPushNeeded, SelParked, selectionFoundInAnyLay, , _firstLay)
						EntsByPageLastUsed = cliLayList(layGuid).Layout.EntitiesByPage
						If DbNameChanged Then
							layResponse.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
						End If
						answer.Add(layGuid, layResponse)
					Else
						' Otherwise a push is needed when the page entities differ from the
						' previous layout's, compared with LayoutEntityByPageComparer. The first
						' layout always pushes because EntsByPageLastUsed starts as Nothing, and
						' reselection is forced only after the first.
						layPushNeeded = IsNothing(EntsByPageLastUsed) OrElse Not cliLayList(layGuid).Layout.EntitiesByPage.SequenceEqual(EntsByPageLastUsed, New LayoutEntityByPageComparer())
						If layPushNeeded AndAlso Not _firstLay Then
							oStm.RequestForceAnswerSel = True
						End If
						Dim layResponse = NetInterface.ExecLayoutAnteLancio(oStm, Request, cliLayList(layGuid).Layout, layGuid, layPushNeeded, SelParked, False, , _firstLay)
						EntsByPageLastUsed = cliLayList(layGuid).Layout.EntitiesByPage
						If DbNameChanged Then
							layResponse.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
						End If
						answer.Add(layGuid, layResponse)
					End If
					_firstLay = False
				Catch ex As BoardServerException
					Dim response As New LayoutResponse()
					response.ErrorCode = ex.ErrorCode
					answer.Add(layGuid, response)
				End Try
			Next

			' The parked selection is disposed only when the loop completes normally.
			SelParked.Dispose()

			Return (answer)

		Finally
			If CLST_VISIBLE_CommonTypes.IamSlaveAny Then CommitLock.ExitReadLock()
			PreStreamOUT(Request, oStm, XuserMODE)
			' Response times are always stored on the user, but they enter the MAX, TOT and NR
			' totals only after five requests. ElapsedPreStreamOut measures the whole call from
			' ElapsedThisStarting, PreStreamOUT included.
			If Not oStm Is Nothing AndAlso Not oStm.oUsr Is Nothing Then
				oStm.oUsr.LayoutResponseTime = GetTickCount() - ElapsedStarting
				If ElapsedLayoutRequestCount > 5 Then
					LayoutResponseTimeMAX = Math.Max(LayoutResponseTimeMAX, oStm.oUsr.LayoutResponseTime)
					If ElapsedLayoutRequestCount > 5 Then
						LayoutResponseTimeTOT += oStm.oUsr.LayoutResponseTime
						If ElapsedLayoutRequestCount > 5 Then LayoutResponseNR += 1
					End If
				End If
				oStm.oUsr.ElapsedPreStreamOut = GetTickCount() - ElapsedThisStarting
				If ElapsedLayoutRequestCount > 5 Then ElapsedPreStreamOut = Math.Max(ElapsedPreStreamOut, oStm.oUsr.ElapsedPreStreamOut)
			End If
		End Try
	End Function

	''' <summary>
	''' Runs a screen like NET_LayoutToScreen, but for bare CoreLayouts on the request's database
	''' only, and in two phases. Layouts that come back waiting (Semaforo above 1) are collected.
	''' After all layouts have run, each collected one is finished by Lay_Nexel.NexelDo and
	''' ExecLayoutPostLancio.
	''' </summary>
	Public Shared Function NET_LayoutToScreenSync(ByVal Request As ClientRequestWithFilters,
	ByVal cliLayList As BoardUtilities.GenericSerializableHashtable(Of Guid, CoreLayout),
	ByVal cliLayMasterGuid As Guid
	) As BoardUtilities.GenericSerializableHashtable(Of Guid, LayoutResponse)
		Dim answer As New BoardUtilities.GenericSerializableHashtable(Of Guid, LayoutResponse)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Dim ElapsedThisStarting As Integer = GetTickCount()
		If ElapsedLayoutRequestCount > 5 Then
			ElapsedLayoutRequestIntervalMIN = Math.Min(ElapsedLayoutRequestIntervalMIN, ElapsedThisStarting - ElapsedLayoutRequestStart)
			ElapsedLayoutRequestIntervalMAX = Math.Max(ElapsedLayoutRequestIntervalMAX, ElapsedThisStarting - ElapsedLayoutRequestStart)
		End If
		' The whole screen is dumped once before the loop, to LastScreenSel.dat and
		' LastScreenQry.dat.
		If DB10params.SaveBinaryQueries AndAlso Not IsMyComputer Then
			Try
				SerializeToBinaryFile(Request, pathBASE & "\Dataset\" & "LastScreenSel.dat")
				SerializeToBinaryFile(cliLayList, pathBASE & "\Dataset\" & "LastScreenQry.dat")
			Catch ex As Exception
			End Try
		End If
		ElapsedLayoutRequestCount += 1
		ElapsedLayoutRequestStart = ElapsedThisStarting
		Dim ElapsedStarting As Integer
		Dim EntsByPageLastUsed As List(Of LayoutEntityByPage) = Nothing
		Try
			If CLST_VISIBLE_CommonTypes.IamSlaveAny Then CommitLock.EnterReadLock()

			Dim needSelAsync As Boolean = False
			Dim layPushNeeded As Boolean
			Dim layMaster As CoreLayout

			Dim layListToExecute As New List(Of Guid)
			If cliLayMasterGuid <> Guid.Empty AndAlso cliLayList.ContainsKey(cliLayMasterGuid) Then
				layListToExecute.Add(cliLayMasterGuid)
			End If

			Dim layCore As Guid
			Dim selectionFoundInAnyLay As Boolean = False
			For Each currentLayGuid In cliLayList.Keys
				layCore = currentLayGuid
				If Not layListToExecute.Contains(layCore) Then
					layListToExecute.Add(layCore)
				End If
				If cliLayList(layCore).Selections IsNot Nothing AndAlso cliLayList(layCore).Selections.Count > 0 Then
					selectionFoundInAnyLay = True
				End If
			Next
			layMaster = Nothing
			If Not selectionFoundInAnyLay Then
				layMaster = cliLayList(layListToExecute.Item(0))
			End If
			XuserMODE = PreStreamIN(oStm, Request,, True, False, False, , , False, layMaster)

			ElapsedStarting = GetTickCount()
			layPushNeeded = True
			' layPredSyncAdded lets only the first answered layout carry DD changes.
			' layPredSyncBusy records whether the previous layout had References or left
			' alignment. layPredSyncWaiting turns on the post phase.
			Dim layPredSyncAdded As Boolean = True
			Dim layPredSyncBusy As Boolean = False
			Dim layPredSyncWaiting As Boolean = False
			Dim SelParkedOut As New clsSelPark
			Dim layCollctn0 As New Dictionary(Of Guid, LayoutType)
			Dim cliLayFilter As ClientFilters = Nothing
			If selectionFoundInAnyLay AndAlso Request.ClientFilters IsNot Nothing Then
				cliLayFilter = Cloner.Clone(Of ClientFilters)(Request.ClientFilters)
			End If

			oStm.LayMax = cliLayList.Count
			oStm.oLay.MasterGUID = cliLayMasterGuid
			Dim _firstLay = True
			For Each layGuid In layListToExecute
				If NetTask.IsBreakASAP Then
					Exit For
				End If

				oStm.LayCur += 1

				If String.IsNullOrEmpty(cliLayList(layGuid).Title) Then
					oStm.LayStepTitle = "Layout #" & oStm.LayCur.ToString
				Else
					oStm.LayStepTitle = cliLayList(layGuid).Title
				End If

				Try
					If selectionFoundInAnyLay Then
						layPushNeeded = True
						' Unlike NET_LayoutToScreen, selections always go under Request.DbName,
						' since no database switch happens here.
						Request.ClientFilters.Selections(Request.DbName) = cliLayList(layGuid).Selections
						If cliLayFilter IsNot Nothing AndAlso cliLayFilter.Selections IsNot Nothing AndAlso Not IsNothing(cliLayFilter.Selections(Request.DbName)) Then
							For Each item As UserSelection In cliLayFilter.Selections(Request.DbName)
								cliLayList(layGuid).References.Add(item) 'solo se filtri pagina x schermo (NON mappati nel layout)
							Next
						End If
						oStm.RequestForceAnswerSel = True
						Dim layResponse = NetInterface.ExecLayoutAnteLancio(oStm, Request, cliLayList(layGuid), layGuid, layPushNeeded, SelParkedOut, selectionFoundInAnyLay, , _firstLay)
						EntsByPageLastUsed = cliLayList(layGuid).EntitiesByPage
						If layPredSyncAdded Then
							layResponse.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
						End If
						layPredSyncAdded = False
						answer.Add(layGuid, layResponse)
					Else
						layPushNeeded = IsNothing(EntsByPageLastUsed) OrElse Not cliLayList(layGuid).EntitiesByPage.SequenceEqual(EntsByPageLastUsed, New LayoutEntityByPageComparer())
						' When the pages are unchanged after a busy layout, the selection parked
						' in SelParkedOut is popped first, so this layout starts from it.
						If Not layPushNeeded Then
							If layPredSyncBusy Then
								SelPark(oStm, SelParkedOut, "Pop")
							End If
						End If
						layPredSyncBusy = Not IsNothing(cliLayList(layGuid).References) AndAlso cliLayList(layGuid).References.Count > 0
						If cliLayList(layGuid).Align = AlignDirection.Left Then
							layPredSyncBusy = True
						End If
						If layPushNeeded AndAlso Not _firstLay Then
							oStm.RequestForceAnswerSel = True
						End If
						Dim Error_Server_BUSY = True
						' Error_Server_BUSY goes in as True and is read back. Only when it returns
						' False does Semaforo decide whether this layout waits for the post phase,
						' and a multi-sheet need sets needSelAsync.
						Dim layResponse = NetInterface.ExecLayoutAnteLancio(oStm, Request, cliLayList(layGuid), layGuid, layPushNeeded, SelParkedOut, , , _firstLay, True, Error_Server_BUSY)

						If Not Error_Server_BUSY Then
							If Not IsNothing(oStm.oLay) AndAlso oStm.oLay.Semaforo > 1 Then
								layPredSyncWaiting = True
								If oStm.oLay.NexelMultiSheetNeeded Then
									needSelAsync = True
								End If
							End If
						End If
						' Each layout run in this branch is kept in layCollctn0, so the post phase
						' can load it back into oStm.oLay.
						layCollctn0.Add(layGuid, oStm.oLay)
						' After a busy layout on unchanged pages, the parked selection is popped
						' again; if this layout selected anything itself, that selection is pushed
						' with SelPush.
						If Not layPushNeeded Then
							If layPredSyncBusy Then
								SelPark(oStm, SelParkedOut, "Pop")
								If Not IsNothing(oStm.oLay.LaySelect) AndAlso oStm.oLay.LaySelect.Count > 0 Then
									SelPush(oStm, "Push", False)
								End If
							End If
						End If
						EntsByPageLastUsed = cliLayList(layGuid).EntitiesByPage
						If layPredSyncAdded Then
							layResponse.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
						End If
						layPredSyncAdded = False
						answer.Add(layGuid, layResponse)
					End If
					_firstLay = False
				Catch ex As BoardServerException
					Dim response As New LayoutResponse()
					response.ErrorCode = ex.ErrorCode
					answer.Add(layGuid, response)
				End Try
			Next
			Try
				' The post phase runs only if some layout is waiting. With no multi-sheet need,
				' each layout that is not multi-sheet is finished in turn. Otherwise a workbook of
				' sheets is built first.
				If layPredSyncWaiting Then
					Dim SemNxSyncAsync As Boolean = False
					Dim needSelAsyncMain As Boolean = needSelAsync
					If Not needSelAsyncMain AndAlso Not SemNxSyncAsync Then
						For Each layGuid In layCollctn0.Keys
							If Not layCollctn0(layGuid).NexelMultiSheetNeeded Then
								oStm.oLay = layCollctn0(layGuid)
								Lay_Nexel.NexelDo(oStm, needSelAsync, False)
								answer(layGuid) = NetInterface.ExecLayoutPostLancio(oStm, Request, answer.Item(layGuid), cliLayList(layGuid), layGuid, layPushNeeded, SelParkedOut,,, _firstLay)
							End If
						Next
					Else
						' The spreadsheet control and its title map live on the session stream;
						' they are created once and reused by later calls.
						If IsNothing(oStm.Nexels) Then
							oStm.Nexels = New FarPoint.Win.Spread.FpSpread()
							oStm.NexelsLays = New Dictionary(Of String, LayoutType)(StringComparer.InvariantCultureIgnoreCase)
						End If
						Dim LayoutIdMem As Short = 0
						Dim SheetCheckName As New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)
						For Each layGuid In layCollctn0.Keys
							LayoutIdMem += 1
							oStm.oLay = layCollctn0(layGuid)
							' Sheet titles must be unique, so an empty or repeated title becomes
							' '#' plus the layout's position in three digits. Titles Sales, Sales
							' and empty give Sales, #002 and #003. Sheet names are trimmed and
							' upper-cased.
							If String.IsNullOrEmpty(oStm.oLay.LayTitle) OrElse SheetCheckName.Contains(oStm.oLay.LayTitle) Then oStm.oLay.LayTitle = "#" + Format(LayoutIdMem, "000")
							SheetCheckName.Add(oStm.oLay.LayTitle)
							oStm.NexelsLays(oStm.oLay.LayTitle) = oStm.oLay
							Dim newSheet As New FarPoint.Win.Spread.SheetView
							newSheet.SheetName = oStm.oLay.LayTitle.Trim.ToUpper
							' Each sheet is one row and one column larger than the layout's values
							' and has automatic calculation off.
							newSheet.AutoCalculation = False : newSheet.RowCount = oStm.oLay.ValuesRN + 1 : newSheet.ColumnCount = oStm.oLay.ValuesCN + 1
							oStm.Nexels.Sheets.Add(newSheet)
						Next

						' Single-sheet layouts finish first. Multi-sheet ones run NexelDo with
						' True only after every sheet exists. Both use the layPushNeeded and
						' _firstLay values left by the last layout of the loop.
						For Each layGuid In layCollctn0.Keys
							If Not layCollctn0(layGuid).NexelMultiSheetNeeded Then
								oStm.oLay = layCollctn0(layGuid)
								Lay_Nexel.NexelDo(oStm, needSelAsync, False)
								answer(layGuid) = NetInterface.ExecLayoutPostLancio(oStm, Request, answer.Item(layGuid), cliLayList(layGuid), layGuid, layPushNeeded, SelParkedOut,,, _firstLay)
							End If
						Next
						For Each layGuid In layCollctn0.Keys
							If layCollctn0(layGuid).NexelMultiSheetNeeded Then
								oStm.oLay = layCollctn0(layGuid)
								Lay_Nexel.NexelDo(oStm, needSelAsync, True)
								answer(layGuid) = NetInterface.ExecLayoutPostLancio(oStm, Request, answer.Item(layGuid), cliLayList(layGuid), layGuid, layPushNeeded, SelParkedOut,,, _firstLay)
							End If
						Next
					End If
				End If
			Catch
				Throw
			End Try
			SelParkedOut.Dispose()

			Return (answer)
		Finally
			If CLST_VISIBLE_CommonTypes.IamSlaveAny Then CommitLock.ExitReadLock()
			PreStreamOUT(Request, oStm, XuserMODE)
			If Not oStm Is Nothing AndAlso Not oStm.oUsr Is Nothing Then
				oStm.oUsr.LayoutResponseTime = GetTickCount() - ElapsedStarting
				If ElapsedLayoutRequestCount > 5 Then
					LayoutResponseTimeMAX = Math.Max(LayoutResponseTimeMAX, oStm.oUsr.LayoutResponseTime)
					If ElapsedLayoutRequestCount > 5 Then
						LayoutResponseTimeTOT += oStm.oUsr.LayoutResponseTime
						If ElapsedLayoutRequestCount > 5 Then LayoutResponseNR += 1
					End If
				End If
				oStm.oUsr.ElapsedPreStreamOut = GetTickCount() - ElapsedThisStarting
				If ElapsedLayoutRequestCount > 5 Then ElapsedPreStreamOut = Math.Max(ElapsedPreStreamOut, oStm.oUsr.ElapsedPreStreamOut)

				If DB10params.ShowElapsedTime Then
					Try
						' With ShowElapsedTime on, cell (1,1) of each values grid with more than
						' two cells is overwritten with a diagnostic text: user and task counts,
						' overall and engine times, and connect counters.
						For Each item As LayoutResponse In answer.Values
							If Not IsNothing(item.Values) AndAlso DirectCast(item.Values, Object(,)).Length > 2 Then
								Dim Dump As String = "Users:" & Linq.Enumerable.Count(Linq.Enumerable.Skip(NetTask.oUsrList, 0)).ToString & "  Tasks:" & Linq.Enumerable.Count(Linq.Enumerable.Skip(NetTask.BoardTaskList, 0)).ToString & vbCrLf
								Dump &= "OverAllElapsed:" & (oStm.oUsr.ElapsedPreStreamOut / 1000).ToString("#,##0.000") & "  MDEngine:" & Trim(DirectCast(item.Values, Object(,))(1, 1)) & vbCrLf
								DirectCast(item.Values, Object(,))(1, 1) = Dump & "ConnectionsNR in:" & ConnectIN.ToString & " ok:" & ConnectOK.ToString & "  LastElapsed:" & (oStm.oUsr.ElapsedConnection / 1000).ToString("#,##0.0")
							End If
						Next
					Catch
					End Try
				End If
			End If
		End Try
	End Function

	''' <summary>
	''' Runs one layout for a spreadsheet client and returns its response with DD changes; LayMax
	''' and LayCur are both 1.
	''' </summary>
	Public Shared Function NET_LayoutToSpread(ByVal Request As ClientRequestWithFilters, ByVal cliLay As CoreLayout, ByVal cliLayGuid As Guid) As LayoutResponse
		Dim oStm As oStmType = Nothing
		Dim Response As LayoutResponse = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Dim ElapsedThisStarting As Integer = GetTickCount()
		If ElapsedLayoutRequestCount > 5 Then
			ElapsedLayoutRequestIntervalMIN = Math.Min(ElapsedLayoutRequestIntervalMIN, ElapsedThisStarting - ElapsedLayoutRequestStart)
			ElapsedLayoutRequestIntervalMAX = Math.Max(ElapsedLayoutRequestIntervalMAX, ElapsedThisStarting - ElapsedLayoutRequestStart)
		Else
			ElapsedLayoutRequestIntervalMIN = 777 'se parto subito con interval minore
		End If
		ElapsedLayoutRequestCount += 1
		ElapsedLayoutRequestStart = ElapsedThisStarting
		Dim ElapsedStarting As Integer
		Try
			If CLST_VISIBLE_CommonTypes.IamSlaveAny Then CommitLock.EnterReadLock()
			XuserMODE = PreStreamIN(oStm, Request,, True, False, False, , , False, cliLay)

			ElapsedStarting = GetTickCount()
			Dim cliLayFilter As ClientFilters = Nothing
			Dim selectionFoundInAnyLay As Boolean
			If Not IsNothing(cliLay.Selections) AndAlso cliLay.Selections.Count > 0 Then selectionFoundInAnyLay = True
			If selectionFoundInAnyLay AndAlso Request.ClientFilters IsNot Nothing Then
				cliLayFilter = Cloner.Clone(Of ClientFilters)(Request.ClientFilters)
			End If
			oStm.LayMax = 1 : oStm.LayCur = 1

			' A title containing '|' sends the dump to BeamSel.dat and BeamQry.dat; any other
			' title sends it to the LastLayout files.
			If DB10params.SaveBinaryQueries AndAlso Not IsMyComputer Then
				Try
					Dim TimBound0, TimBound1 As String
					If Not String.IsNullOrEmpty(cliLay.Title) AndAlso cliLay.Title.Contains("|") Then
						TimBound0 = "BeamSel.dat" : TimBound1 = "BeamQry.dat"
					Else
						TimBound0 = "LastLayoutSel.dat" : TimBound1 = "LastLayoutQry.dat"
					End If
					SerializeToBinaryFile(Request, pathBASE + "\Dataset\" & TimBound0)
					SerializeToBinaryFile(cliLay, pathBASE + "\Dataset\" & TimBound1)
				Catch ex As Exception
				End Try
			End If

			If String.IsNullOrEmpty(cliLay.Title) Then
				oStm.LayStepTitle = "Layout #" & oStm.LayCur.ToString
			Else
				oStm.LayStepTitle = cliLay.Title
			End If

			' A layout with its own selections goes through the selection path with extra flags
			' and no parked selection. Otherwise, a Nexel layout called from the Nexel designer
			' first asks for the check file.
			If selectionFoundInAnyLay Then
				Request.ClientFilters.Selections(Request.DbName) = cliLay.Selections
				If cliLayFilter IsNot Nothing AndAlso cliLayFilter.Selections IsNot Nothing AndAlso Not IsNothing(cliLayFilter.Selections(Request.DbName)) Then
					For Each item As UserSelection In cliLayFilter.Selections(Request.DbName)
						cliLay.References.Add(item) 'solo se filtri pagina x schermo (NON mappati nel layout)
					Next
				End If

				oStm.RequestForceAnswerSel = True
				Response = NetInterface.ExecLayoutAnteLancio(oStm, Request, cliLay, cliLayGuid, True, Nothing, selectionFoundInAnyLay, False, True, False)
			Else
				If oStm.oLay.NexelON AndAlso Request.IsNexelDesigner Then oStm.oLay.NexelToExcelCheckFileMake = True
				Response = NetInterface.ExecLayoutAnteLancio(oStm, Request, cliLay, cliLayGuid, True, Nothing)
			End If

			Response.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)

			Return (Response)
		Finally
			If CLST_VISIBLE_CommonTypes.IamSlaveAny Then CommitLock.ExitReadLock()
			PreStreamOUT(Request, oStm, XuserMODE)
			If Not oStm Is Nothing AndAlso Not oStm.oUsr Is Nothing Then
				oStm.oUsr.LayoutResponseTime = GetTickCount() - ElapsedStarting
				If ElapsedLayoutRequestCount > 5 Then
					LayoutResponseTimeMAX = Math.Max(LayoutResponseTimeMAX, oStm.oUsr.LayoutResponseTime)
					If ElapsedLayoutRequestCount > 5 Then
						LayoutResponseTimeTOT += oStm.oUsr.LayoutResponseTime
						If ElapsedLayoutRequestCount > 5 Then LayoutResponseNR += 1
					End If
				End If
				oStm.oUsr.ElapsedPreStreamOut = GetTickCount() - ElapsedThisStarting
				If ElapsedLayoutRequestCount > 5 Then ElapsedPreStreamOut = Math.Max(ElapsedPreStreamOut, oStm.oUsr.ElapsedPreStreamOut)

				If DB10params.ShowElapsedTime AndAlso Not IsNothing(Response) AndAlso Not IsNothing(Response.Values) AndAlso DirectCast(Response.Values, Object(,)).Length > 2 Then
					Dim Dump As String = "Users:" & Linq.Enumerable.Count(Linq.Enumerable.Skip(NetTask.oUsrList, 0)).ToString & "  Tasks:" & Linq.Enumerable.Count(Linq.Enumerable.Skip(NetTask.BoardTaskList, 0)).ToString & vbCrLf
					Dump &= "OverAllElapsed:" & (oStm.oUsr.ElapsedPreStreamOut / 1000).ToString("#,##0.000") & "  MDEngine:" & Trim(DirectCast(Response.Values, Object(,))(1, 1)) & vbCrLf
					DirectCast(Response.Values, Object(,))(1, 1) = Dump & "ConnectionsNR in:" & ConnectIN.ToString & " ok:" & ConnectOK.ToString & "  LastElapsed:" & (oStm.oUsr.ElapsedConnection / 1000).ToString("#,##0.0")
				End If
			End If
		End Try
	End Function

	''' <summary>
	''' Runs one layout with the job flagged for in-place Nexel writing; both job flags are set
	''' before ExecLayoutAnteLancio runs.
	''' </summary>
	Public Shared Function NXL_NexelWriteInplace(ByVal Request As ClientRequestWithFilters, ByVal cliLay As CoreLayout, ByVal cliLayGuid As Guid) As LayoutResponse
		Dim oStm As oStmType = Nothing
		Dim Response As LayoutResponse
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			If CLST_VISIBLE_CommonTypes.IamSlaveAny Then CommitLock.EnterReadLock()
			XuserMODE = PreStreamIN(oStm, Request,, True, False, False, , , False, cliLay)
			oStm.LayMax = 1 : oStm.LayCur = 1
			oStm.SessionDTB.oJob.NexelWriteInplace = True : oStm.SessionDTB.oJob.NexelJOBrunning = True
			Response = NetInterface.ExecLayoutAnteLancio(oStm, Request, cliLay, cliLayGuid, True, Nothing)
			Response.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)
			Return (Response)
		Finally
			If CLST_VISIBLE_CommonTypes.IamSlaveAny Then CommitLock.ExitReadLock()
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Returns the current user's Nexel check file as a BLOB stream, reading the name and opening
	''' the stream while SLK_NexelChkFile is held. With no file name, or for an unauthorized caller,
	''' the function returns its default Nothing; failures become DtbFileMAKER_ERR.
	''' </summary>
	<BoardUtilities.BoardMasterIgnoreMethod()>
	Public Shared Function NXL_GetExcelCheckFile(ByVal Request As ExcelFileRequest) As BLOBFileInfo
		Dim oStm As oUsrType = Nothing
		If PreStreamIN(oStm) = InnedModeEnum.Authorized Then
			Try
				SyncLock oStm.SLK_NexelChkFile
					If Not String.IsNullOrEmpty(oStm.NexelToExcelCheckFileName) Then
						Dim BLOB As IO.Stream = COMMON_GEN.GetThisBLOB(oStm.NexelToExcelCheckFileName)
						Dim response = New BLOBFileInfo(BLOB)
						Return response
					End If
				End SyncLock
			Catch ex As Exception
				Throw New BoardServerException(BoardErrorCodes.DtbFileMAKER_ERR, ex)
			End Try
		End If
	End Function


	''' <summary>
	''' Runs one layout for a pivot-table response, always with a new parked selection; the layout's
	''' own selections are handled as in NET_LayoutToSpread.
	''' </summary>
	Public Shared Function NET_LayoutToPivotTable(ByVal Request As ClientRequestWithFilters, ByVal cliLay As CoreLayout, ByVal cliLayGuid As Guid) As LayoutResponse
		Dim oStm As oStmType = Nothing
		Dim Response As LayoutResponse
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			If CLST_VISIBLE_CommonTypes.IamSlaveAny Then CommitLock.EnterReadLock()
			XuserMODE = PreStreamIN(oStm, Request)
			Dim cliLayFilter As ClientFilters = Nothing
			Dim selectionFoundInAnyLay As Boolean
			If Not IsNothing(cliLay.Selections) AndAlso cliLay.Selections.Count > 0 Then selectionFoundInAnyLay = True
			If selectionFoundInAnyLay AndAlso Request.ClientFilters IsNot Nothing Then
				cliLayFilter = Cloner.Clone(Of ClientFilters)(Request.ClientFilters)
			End If

			If selectionFoundInAnyLay Then
				Request.ClientFilters.Selections(Request.DbName) = cliLay.Selections
				If cliLayFilter IsNot Nothing AndAlso cliLayFilter.Selections IsNot Nothing AndAlso Not IsNothing(cliLayFilter.Selections(Request.DbName)) Then
					For Each item As UserSelection In cliLayFilter.Selections(Request.DbName)
						cliLay.References.Add(item) 'solo se filtri pagina x schermo (NON mappati nel layout)
					Next
				End If

				oStm.RequestForceAnswerSel = True
				Response = NetInterface.ExecLayoutAnteLancio(oStm, Request, cliLay, cliLayGuid, True, New TYPES_DB.clsSelPark, selectionFoundInAnyLay, True, True)
			Else
				Response = NetInterface.ExecLayoutAnteLancio(oStm, Request, cliLay, cliLayGuid, True, New TYPES_DB.clsSelPark, False, True, True)
			End If
			Response.DD = oStm.oDtb.DDChangedAsk(oStm, Request.CacheVersion)

			Return (Response)
		Finally
			If CLST_VISIBLE_CommonTypes.IamSlaveAny Then CommitLock.ExitReadLock()
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Writes the changed cells of one layout through NetInterface.NETDataEntry. The database mode
	''' follows the flags: AvoidSaving gives READ_ONLY, disabled concurrency data entry gives
	''' READ_WRITE_FAST, and anything else gives DATA_ENTRY. A layout cached for this session is
	''' reused where the rules below allow.
	''' </summary>
	<SoftKill()>
	Public Shared Function NET_DataEntry(ByVal Request As ClientRequestWithFilters, ByVal cliLay As CoreLayout, ByVal cliLayGuid As Guid,
	ByVal CellChanged() As SpreadCellChangedClass, ByVal AlignCubes As Boolean,
	ByVal AvoidExecLayout As Boolean, ByVal AvoidSaving As Boolean) As LayoutResponse
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			' A slave takes the CommitLock read side only when changes may be saved, and the
			' Finally applies the same test to release it.
			If Not AvoidSaving AndAlso CLST_VISIBLE_CommonTypes.IamSlaveAny Then CommitLock.EnterReadLock()

			Dim UserMODE As DbModeEnum = DbModeEnum.DATA_ENTRY
			Dim ReadOnly_byUserMode = False
			If AvoidSaving Then
				ReadOnly_byUserMode = True
				UserMODE = DbModeEnum.READ_ONLY
			ElseIf Not DB10params.Concurrency.DataEntryEnabled Then
				ReadOnly_byUserMode = False
				UserMODE = DbModeEnum.READ_WRITE_FAST
			End If
			Dim Lay2Pre As CoreLayout
			' The client layout reaches PreStreamIN only when it allows logic changes or has page
			' entities.
			If cliLay.AllowLogicChanges OrElse (Not IsNothing(cliLay.EntitiesByPage) AndAlso cliLay.EntitiesByPage.Count > 0) Then
				Lay2Pre = cliLay ' nel caso uno crei u layout + pl, e usi dataentry, il dtb il preAllign usa quello attuale xch' e quello nuovo
			Else
				Lay2Pre = Nothing
			End If
			XuserMODE = PreStreamIN(oStm, Request, UserMODE, True, False, False, , , False, Lay2Pre, ReadOnly_byUserMode, False, False, False, False, False, cliLayGuid)
			oStm.EntryRunning = True : oStm.EntryAvoidSaving = AvoidSaving
			oStm.SessionDTB.InitializeTenPagesToAlign(oStm.oDtb.MAPSnr0) 'IF SPREADSHEET!!!! (AVOID First overgrown pages CACHE)
			If DB10params.SaveBinaryQueries AndAlso Not IsMyComputer Then
				Try
					Dim DataEntryDat As New NET_DataEntry_Dat_Class
					DataEntryDat.Request = Request
					DataEntryDat.AlignCubes = AlignCubes
					DataEntryDat.AvoidExecLayout = AvoidExecLayout
					DataEntryDat.AvoidSaving = AvoidSaving
					DataEntryDat.CellChanged = CellChanged
					DataEntryDat.cliLay = cliLay
					DataEntryDat.cliLayGuid = cliLayGuid
					DataEntryDat.ServerCacheID = Request.ServerCacheID
					Dim NameDat As String
					' The dump name tells a logic entry from a physical one by the cached layout's
					' AllowLogicEntry for this cache id and Guid.
					If oStm.oUsr.oLays.ContainsKey(Request.ServerCacheID) AndAlso oStm.oUsr.oLays(Request.ServerCacheID).ContainsKey(cliLayGuid) AndAlso oStm.oUsr.oLays(Request.ServerCacheID)(cliLayGuid).AllowLogicEntry <> 0 Then
						NameDat = pathBASE + "\Dataset\" & "LastDataEntryLogico.dat"
					Else
						NameDat = pathBASE + "\Dataset\" & "LastDataEntryFisico.dat"
					End If
					SerializeToBinaryFile(DataEntryDat, NameDat)
				Catch ex As Exception
				End Try
			End If
			Dim LayOnSession As Boolean = False
			Dim BasedOnCurrentCache As Boolean = False
			Dim TmpLay = oStm.oLay
			If Not IsNothing(oStm.oLaysSession) Then
				oStm.oLay = oStm.oLaysSession : oStm.oLay.IsInUserCache = True : LayOnSession = True
				BasedOnCurrentCache = oStm.oLaysSession.AllowLogicEntry <> 0
				' Take a cached logic-entry layout. A change in a block whose UseIt is 2 or whose
				' EntryFis is False makes the write based on the current cache. If every changed
				' cell sits in a physical-entry block, it is not.
				If BasedOnCurrentCache Then
					BasedOnCurrentCache = False
					For Each wCell As SpreadCellChangedClass In CellChanged
						Dim Blk As Short = oStm.oLay.GetBlockFromSpreadCell(wCell)
						If oStm.oLay.Block(Blk).UseIt = 2 OrElse Not oStm.oLay.Block(Blk).EntryFis Then BasedOnCurrentCache = True : Exit For
					Next
				End If
				' When saving, a cache-based write or a layout flagged DDvEntryTwiceFis drops the
				' session layout and restores the previous oStm.oLay. The exception is a single
				' changed cell with a BasedOnCubeName: it keeps the session layout in oStm.oLay,
				' while LayOnSession stays False.
				If Not AvoidSaving AndAlso (BasedOnCurrentCache OrElse oStm.oLaysSession.DDvEntryTwiceFis) Then LayOnSession = False
				If Not LayOnSession Then
					If Not (CellChanged.Count = 1 AndAlso Not String.IsNullOrEmpty(CellChanged(0).BasedOnCubeName)) Then
						oStm.oLay = TmpLay
						If Not IsNothing(oStm.oLay) Then oStm.oLay.IsInUserCache = False
					End If
				End If
			End If
			Return NetInterface.NETDataEntry(oStm, Request, cliLay, LayOnSession, CellChanged, AlignCubes, AvoidExecLayout, AvoidSaving, BasedOnCurrentCache)
		Finally
			If Not AvoidSaving AndAlso CLST_VISIBLE_CommonTypes.IamSlaveAny Then CommitLock.ExitReadLock()
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Commits the cell changes pending on the session layout, taken from its LayProps.CellChanged
	''' rather than from the caller. Without such pending cells the call is refused with
	''' CubeWriteDENY.
	''' </summary>
	<SoftKill()>
	Public Shared Function NET_DataEntryCommitChanges(ByVal Request As ClientRequestWithFilters, ByVal cliLay As CoreLayout, ByVal cliLayGuid As Guid,
	ByVal BasedOnBlocks As BoardUtilities.GenericSerializableHashtable(Of Short, BoardUtilities.TypedPair(Of String, Boolean)),
	ByVal AlignCubes As Boolean) As LayoutResponse
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			If CLST_VISIBLE_CommonTypes.IamSlaveAny Then CommitLock.EnterReadLock()
			XuserMODE = PreStreamIN(oStm, Request, DbModeEnum.DATA_ENTRY, True, False, False, , , False, Nothing, True, False, False, False, False, False, cliLayGuid)
			oStm.EntryRunning = True : oStm.EntryCommitting = True : oStm.EntryAvoidSaving = False
			oStm.SessionDTB.InitializeTenPagesToAlign(oStm.oDtb.MAPSnr0) 'IF SPREADSHEET!!!! (AVOID First overgrown pages CACHE)

			Dim LayOnSession As Boolean = False
			If Not IsNothing(oStm.oLaysSession) AndAlso Not IsNothing(oStm.oLaysSession.LayProps.CellChanged) AndAlso oStm.oLaysSession.LayProps.CellChanged.Count > 0 Then
				oStm.oLay = oStm.oLaysSession
				' For a logic-entry layout, each page entity is kept on the element the client
				' currently shows before the commit.
				If oStm.oLay.AllowLogicEntry <> 0 AndAlso Not IsNothing(cliLay.EntitiesByPage) Then
					For Each entityByPage In cliLay.EntitiesByPage
						SelectModule.SelKeep(oStm, oStm.oDtb.EntTbl(entityByPage.EntityIdx), entityByPage.CurrentElementIdx)
					Next
				End If
				LayOnSession = True
			End If
			If LayOnSession Then

				Dim ListaCelleChanged As List(Of SpreadCellChangedClass) = oStm.oLaysSession.LayProps.CellChanged

				' Duplicates are reduced to the last change per row and column: [(1,1)=5, (2,2)=3,
				' (1,1)=7] leaves [(2,2)=3, (1,1)=7]. With three repeats one item can be collected
				' twice, and the second Remove then finds nothing.
				If ListaCelleChanged.Count > 1 Then
					Dim Cd As List(Of SpreadCellChangedClass) = New List(Of SpreadCellChangedClass)
					For Pos0 As Integer = ListaCelleChanged.Count - 1 To 0 Step -1
						For Pos1 = Pos0 - 1 To 0 Step -1
							If ListaCelleChanged(Pos0).Row = ListaCelleChanged(Pos1).Row AndAlso
							ListaCelleChanged(Pos0).Col = ListaCelleChanged(Pos1).Col Then
								Cd.Add(ListaCelleChanged(Pos1))
							End If
						Next
					Next
					For Each z In Cd
						ListaCelleChanged.Remove(z)
					Next
				End If

				' Each cell's block is found through SpreadCat and ValuesCOL, and BasedOnBlocks is
				' keyed by block number minus one, so block 3 uses key 2. A block with no entry
				' clears the based-on cube and the previous-year flag.
				For indx = 0 To ListaCelleChanged.Count - 1
					Dim SpreadColumn As Integer = ListaCelleChanged(indx).Col
					Dim ValuesCol As Integer = oStm.oLay.SpreadCat(SpreadColumn)
					Dim ThisBlk As Short = oStm.oLay.ValuesCOL(ValuesCol).blk
					If IsNothing(BasedOnBlocks) OrElse Not BasedOnBlocks.ContainsKey(CShort(ThisBlk - 1)) Then
						ListaCelleChanged(indx).BasedOnCubeName = Nothing : ListaCelleChanged(indx).BasedOnPreviousYear = False
					Else
						ListaCelleChanged(indx).BasedOnCubeName = BasedOnBlocks(CShort(ThisBlk - 1)).First
						ListaCelleChanged(indx).BasedOnPreviousYear = BasedOnBlocks(CShort(ThisBlk - 1)).Second
					End If
				Next
				' The session layout is passed as such only for physical entry without
				' DDvEntryTwiceFis, and oLaysAvoidSavingDone is reset once the commit returns.
				LayOnSession = oStm.oLay.AllowLogicEntry = 0 AndAlso oStm.oLay.DDvEntryTwiceFis = False 'SOLO PER QUELLO DEL FISICO
				Dim Result = NetInterface.NETDataEntry(oStm, Request, cliLay, LayOnSession, ListaCelleChanged.ToArray, AlignCubes, False, False, True)
				oStm.oUsr.oLaysAvoidSavingDone = False
				Return (Result)
			Else
				Throw New BoardServerException(BoardErrorCodes.CubeWriteDENY)
			End If
		Finally
			If CLST_VISIBLE_CommonTypes.IamSlaveAny Then CommitLock.ExitReadLock()
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Writes cells straight through ExecDataEntry3 on the session layout. Spreadsheet licences are
	''' refused, and so are sessions with PassOn above 0 at PassDbLevel 0. With no session layout
	''' the result is False.
	''' </summary>
	<SoftKill()>
	Public Shared Function NET_DataEntryStraight(ByVal Request As ClientRequestWithFilters, ByVal cliLayGuid As Guid, ByVal CellChanged() As SpreadCellChangedClass, ByVal AlignCubes As Boolean) As Boolean
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			If CLST_VISIBLE_CommonTypes.IamSlaveAny Then CommitLock.EnterReadLock()
			XuserMODE = PreStreamIN(oStm, Request, DbModeEnum.DATA_ENTRY, True, False, False, , , , Nothing, False, False, False, False, False, False, cliLayGuid)
			oStm.EntryRunning = True
			oStm.oUsr.oLaysAvoidSavingDone = False
			oStm.SessionDTB.InitializeTenPagesToAlign(oStm.oDtb.MAPSnr0) 'IF SPREADSHEET!!!! (AVOID First overgrown pages CACHE)

			Dim LayOnSession As Boolean = False
			If Not IsNothing(oStm.oLaysSession) Then LayOnSession = True : oStm.oLay = oStm.oLaysSession
			If LayOnSession Then
				If oStm.oUsr.SecProfile.License = CUsrLic.LicenseType.Spreadsheet Then Throw New BoardSecurityException(BoardErrorCodes.CubeWriteDENY)
				If oStm.SessionDTB.oSct.PassOn > 0 And oStm.SessionDTB.oSct.PassDbLevel = 0 Then Throw New BoardServerException(BoardErrorCodes.CubeWriteDENY)
				Return NetInterface.ExecDataEntry3(oStm, Request, CellChanged, AlignCubes)
			Else
				Return False
			End If
		Finally
			If CLST_VISIBLE_CommonTypes.IamSlaveAny Then CommitLock.ExitReadLock()
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Checks that the caller is known, without opening a session. A BoardIdentity always passes. A
	''' Windows identity passes when its name is an authentication object, or when it is in a role
	''' named by a WinGroup object. Anything else throws PingDENY.
	''' </summary>
	Public Shared Function NET_Ping() As Boolean
		Dim success As Boolean = False
		Dim userName As String = Threading.Thread.CurrentPrincipal.Identity.Name
		If TypeOf Threading.Thread.CurrentPrincipal.Identity Is BoardIdentity Then
			success = True
		ElseIf TypeOf Threading.Thread.CurrentPrincipal.Identity Is System.Security.Principal.WindowsIdentity Then
			If NetSecurity.MasterAuthenticationObjects.ContainsKey(userName) Then
				success = True
			Else
				For Each authObj As BoardAuthenticationObject In NetSecurity.MasterAuthenticationObjects.Values
					If TypeOf authObj Is WinGroup AndAlso Threading.Thread.CurrentPrincipal.IsInRole(authObj.Name) Then
						success = True
						Exit For
					End If
				Next
			End If
		End If

		If success Then
			Return True
		Else
			Throw New BoardSecurityException(BoardErrorCodes.PingDENY)
		End If
	End Function


	''' <summary>
	''' Runs the benchmark for an authorized user with an Advanced licence level; an unauthorized
	''' caller gets the default Nothing.
	''' </summary>
	Public Shared Function NET_SpeedTest(ByVal Request As ClientRequest) As String
		Dim oStm As oUsrType = Nothing
		If PreStreamIN(oStm) = InnedModeEnum.Authorized Then
			LicenseLevelCheck(oStm, LicenseType.Advanced)
			Dim Response As String = BenchmarkUtilities.RunBenchmark()
			Return Response
		End If
	End Function

	''' <summary>
	''' Reads a database BLOB by its attributes without opening a session; any failure becomes
	''' DtbFileMAKER_ERR with the cause attached.
	''' </summary>
	<BoardUtilities.BoardMasterIgnoreMethod()>
	Public Shared Function NET_GetBLOBfromDatabase(ByVal ThisBLOB As BLOBFileRequest) As BLOBFileInfo
		Try
			Dim response As BLOBFileInfo
			Dim File As IO.Stream = COMMON_GEN.GetThisBLOB(ThisBLOB.DbName, ThisBLOB.BlobFileAttributes)
			response = New BLOBFileInfo(File)
			Return response
		Catch ex As Exception
			Throw New BoardServerException(BoardErrorCodes.DtbFileMAKER_ERR, ex)
		End Try
	End Function

	''' <summary>
	''' Stores a BLOB. Content supplied by the caller is written directly. Otherwise a one-cell data
	''' entry on a WRITE_BACK session toggles the cell, and any BLOB produced by the executed layout
	''' is stored.
	''' </summary>
	<SoftKill()>
	<BoardUtilities.BoardMasterIgnoreMethod()>
	Public Shared Sub NET_SetBLOBtoDatabase(ByVal ThisBLOB As BLOBFileWriteInfo)
		Dim oStm As oStmType = Nothing
		If Not IsNothing(ThisBLOB.BLOBtoSave) Then
			COMMON_GEN.SetThisBLOB(ThisBLOB, ThisBLOB.BLOBtoSave) 'meglio nel dataentry xch' bypaserebbe SecCtr.isCurrentAdmin x i layout propri del db DUMMY
		Else
			Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
			Try
				XuserMODE = PreStreamIN(oStm, ThisBLOB.Request, DbModeEnum.WRITE_BACK)
				Dim cCell(0) As SpreadCellChangedClass
				' The cell becomes a 0/1 toggle. A NewValue of 1 or -1 becomes 1 with OldValue 0,
				' and any other number, such as 5 or 0, becomes 0 with OldValue 1. No value at all
				' gives 1 with OldValue 0.
				If Not IsNothing(ThisBLOB.Cell.NewValue) Then
					If Math.Abs(ThisBLOB.Cell.NewValue) = 1 Then
						ThisBLOB.Cell.NewValue = 1 : ThisBLOB.Cell.OldValue = 0
					Else
						ThisBLOB.Cell.NewValue = 0 : ThisBLOB.Cell.OldValue = 1
					End If
				Else
					ThisBLOB.Cell.NewValue = 1 : ThisBLOB.Cell.OldValue = 0
				End If
				cCell(0) = ThisBLOB.Cell
				' oStm.oLay is cleared before NETDataEntry runs ThisBLOB.Layout; BLOBtoSave is
				' then read from the oLay left behind.
				oStm.oLay = Nothing
				NetInterface.NETDataEntry(oStm, ThisBLOB.Request, ThisBLOB.Layout, False, cCell, False, True, False, False)
				If Not IsNothing(oStm.oLay.LayProps.BLOBtoSave) Then COMMON_GEN.SetThisBLOB(ThisBLOB, oStm.oLay.LayProps.BLOBtoSave)
			Finally
				PreStreamOUT(ThisBLOB.Request, oStm, XuserMODE)
			End Try
		End If
	End Sub

	''' <summary>
	''' Lists presentations for the required role; unlike the presentation calls below, no user name
	''' is passed to PresentationManager.
	''' </summary>
	Public Shared Function NET_GetAvailablePresentations(ByVal Request As ClientRequest, ByVal requiredSecurity As PresentationSecurityRole) As List(Of PresentationInfo)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			Return PresentationManager.GetAvailablePresentations(requiredSecurity)
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' The presentation calls open a session only to pass the authenticated user name to
	''' PresentationManager.
	''' </summary>
	Public Shared Function NET_GetPresentationInfo(ByVal Request As ClientRequest, ByVal presentationId As Guid) As PresentationInfo
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			Return PresentationManager.GetPresentationInfo(oStm.oUsr.UserNameAuthenticated, presentationId)
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	Public Shared Function NET_GetPresentationSecurityRoles(ByVal Request As ClientRequest, ByVal presentationId As Guid) As List(Of PresentationSecurityRole)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			Return PresentationManager.GetPresentationSecurityRoles(oStm.oUsr.UserNameAuthenticated, presentationId)
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	Public Shared Function NET_GetPresentationModel(ByVal Request As ClientRequest, ByVal presentationId As Guid) As PresentationModel
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			Return PresentationManager.GetPresentationModel(oStm.oUsr.UserNameAuthenticated, presentationId)
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	Public Shared Sub NET_SavePresentationInfo(ByVal Request As ClientRequest, ByVal presentationInfo As PresentationInfo)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			PresentationManager.SavePresentationInfo(oStm.oUsr.UserNameAuthenticated, presentationInfo)
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Sub

	''' <summary>
	''' Returns a scenario for an authorized caller; an unauthorized caller or any exception gets
	''' the default Nothing.
	''' </summary>
	<BoardUtilities.BoardMasterIgnoreMethod()>
	Public Shared Function NET_GetScenario(ByVal scenarioRequest As ScenarioRequest) As ScenarioFileInfo
		Try
			Dim oStm As oUsrType = Nothing
			If PreStreamIN(oStm) = InnedModeEnum.Authorized Then
				Return PresentationManager.GetScenario(oStm.UserNameAuthenticated, scenarioRequest)
			End If
		Catch
		End Try
	End Function

	Public Shared Sub NET_SavePresentationSecurityRoles(ByVal Request As ClientRequest, ByVal presentationId As Guid, ByVal securityRoles As List(Of PresentationSecurityRole))
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			PresentationManager.SavePresentationSecurityRoles(oStm.oUsr.UserNameAuthenticated, presentationId, securityRoles)
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Sub

	Public Shared Sub NET_SavePresentationModel(ByVal Request As ClientRequest, ByVal presentationId As Guid, ByVal model As PresentationModel)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			PresentationManager.SavePresentationModel(oStm.oUsr.UserNameAuthenticated, presentationId, model)
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Sub

	''' <summary>
	''' Saves a scenario for an authorized caller; unlike NET_GetScenario, exceptions reach the
	''' caller.
	''' </summary>
	<BoardUtilities.BoardMasterIgnoreMethod()>
	Public Shared Sub NET_SaveScenario(ByVal scenarioFileInfo As ScenarioFileInfo)
		Try
			Dim oStm As oUsrType = Nothing
			If PreStreamIN(oStm) = InnedModeEnum.Authorized Then
				PresentationManager.SaveScenario(oStm.UserNameAuthenticated, scenarioFileInfo)
			End If
		Catch
			Throw
		End Try
	End Sub

	Public Shared Sub NET_DeletePresentation(ByVal Request As ClientRequest, ByVal presentationId As Guid)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			PresentationManager.DeletePresentation(oStm.oUsr.UserNameAuthenticated, presentationId)
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Sub

	Public Shared Sub NET_DeleteScenario(ByVal Request As ClientRequest, ByVal presentationId As Guid, ByVal scenarioId As Guid)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request)

			PresentationManager.DeleteScenario(oStm.oUsr.UserNameAuthenticated, presentationId, scenarioId)
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Sub

	''' <summary>
	''' Reads or writes one cube value for a spreadsheet formula. A one-block layout is built on the
	''' session, and the coordinates become screen entities or cell selections. BFunction sets the
	''' block's time function before the layout runs, and a NewValue is written through
	''' ExecDataEntry0. ObjectResponse holds the result and MessageResponse a trace of the inputs.
	''' </summary>
	<SoftKill()>
	Public Shared Function XLS_BCube(ByVal Request As ClientRequestWithFilters, ByVal BCube As String,
	ByVal Coordinates() As String, ByVal BFunction As String, Optional ByVal NewValue As Object = Nothing) As CellResponse
		Dim oStm As oStmType = Nothing
		Dim Response As New CellResponse
		' A local engine enables both database types before the session opens.
		If LocalEngine Then
			MDBenabled = True : RDBenabled = True
		End If
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Dim BlockFunction As String
		Dim Trov As New TYPES_Layout.oCelType
		Dim Pos, eidx, ecur As Integer
		Dim EntCol As Boolean
		Try
			' A NewValue switches the session to READ_WRITE_FAST; without one it stays read-only.
			Dim UserMODE As DbModeEnum = DbModeEnum.READ_ONLY
			If Not IsNothing(NewValue) Then
				UserMODE = DbModeEnum.READ_WRITE_FAST
			End If

			XuserMODE = PreStreamIN(oStm, Request, UserMODE, True, False, False, , , , , , True)

			' GetMyLayout supplies the working layout, and the page filters for this database go
			' through TranslateDynabar before the coordinates are read.
			oStm.oLay = NetInterface.GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)
			NetInterface.TranslateDynabar(oStm, Request.ClientFilters.Pages(oStm.oDtb.DbNam))

			' Each coordinate that DDSearch finds as an entity member is appended to the screen
			' entities with Grp 3 and its element as CurIdx. Every coordinate, found or not, is
			' echoed into MessageResponse.
			If Not IsNothing(Coordinates) Then
				For Pos = 0 To UBound(Coordinates)
					If DDSearch(oStm, Coordinates(Pos), eidx, ecur, EntCol, Trov) Then
						If EntCol Then
							oStm.SessionDTB.oScr.EntsNr += 1
							oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).DDe = eidx
							oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).idx = oStm.oDtb.DDe(eidx).idx
							oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).CurIdx = ecur
							oStm.SessionDTB.oScr.Ents(oStm.SessionDTB.oScr.EntsNr).Grp = 3
						End If
					End If
					Response.MessageResponse += Coordinates(Pos) & vbCrLf
				Next
			End If
			oStm.oLay.ValuesN = Nothing

			oStm.oLay.BlockNr = 1
			ReDim oStm.oLay.Block(1)
			oStm.oLay.Block(1).Initialize()

			Dim DdvToSet As Integer = oStm.oDtb.DDvNr
			' The cube is matched on its est name, trimmed and upper-cased, and the first match
			' wins. For a write, PassInfos is checked for the cube's name before the block takes
			' it.
			For Pos = 1 To DdvToSet
				If UCase(Trim(oStm.oDtb.DDv(Pos).est)) = UCase(Trim(BCube)) Then
					If Not IsNothing(NewValue) Then 'WR
						If InStr(oStm.SessionDTB.oSct.PassInfos, oStm.oDtb.DDv(Pos).nam.ToUpper) > 0 Then Throw New BoardServerException(BoardErrorCodes.DDVpass_DENY)
						If InStr(oStm.SessionDTB.oSct.PassInfos, oStm.oDtb.DDv(Pos).nam.ToLower) > 0 Then Throw New BoardServerException(BoardErrorCodes.CubeWriteDENY)
					End If
					oStm.oLay.Block(1).nam = oStm.oDtb.DDv(Pos).nam
					BCube = Trim(oStm.oDtb.DDv(Pos).est)
					Response.MessageResponse = BCube & vbCrLf & Response.MessageResponse & vbCrLf
					Exit For
				End If
			Next
			With oStm.oLay.Block(1)
				.factor = 1 : .tipo = 1 : .pyear = 0 : .BlockFunction = 0 : .FiscalYear = 0
				If IsNothing(NewValue) Then
					BlockFunction = Trim(LCase(BFunction))
				Else
					BlockFunction = String.Empty
				End If

				' BFunction is lower-cased and matched by substring, later tests overriding
				' earlier ones. 'ycv fy' gives YTD with FiscalYear 1, 'py' sets pyear to -1, and
				' 'pp ymt' ends as YMT. For writes the string is ignored.
				If InStr(BlockFunction, "pp") > 0 Then .BlockFunction = TYPES_Layout.BlkTyp.PyPy
				If InStr(BlockFunction, "py") > 0 Then .pyear = -1
				If InStr(BlockFunction, "ycv") > 0 Then .BlockFunction = TYPES_Layout.BlkTyp.YTD
				If InStr(BlockFunction, "ymt") > 0 Then .BlockFunction = TYPES_Layout.BlkTyp.YMT
				If InStr(BlockFunction, "yma") > 0 Then .BlockFunction = TYPES_Layout.BlkTyp.YMA
				If InStr(BlockFunction, "lastvalue") > 0 Then .BlockFunction = TYPES_Layout.BlkTyp.LastValue
				If InStr(BlockFunction, "cycle") > 0 Then .Cycle = CType(NetWebServerPages.ParseValue("cycle", BlockFunction), Short)
				If InStr(BlockFunction, "offset") > 0 Then .offset = CType(NetWebServerPages.ParseValue("offset", BlockFunction), Short)
				Select Case .BlockFunction
					Case TYPES_Layout.BlkTyp.YTD, TYPES_Layout.BlkTyp.YMT, TYPES_Layout.BlkTyp.YMA
						If InStr(BlockFunction, "fy") > 0 Then .FiscalYear = 1
				End Select
				' A non-empty function string that leaves the block at Area with no previous year,
				' such as 'xyz', throws ArgumentException, which the handler below does not catch.
				If BlockFunction <> "" And .BlockFunction = BlkTyp.Area And .pyear = 0 Then Throw New ArgumentException("BoardFunction Mismatch")
			End With
			' An unmatched cube leaves the block name empty and returns 'N.A.' with a not-found
			' message.
			If Trim(oStm.oLay.Block(1).nam) <> String.Empty Then
				oStm.RequestForceAnswerSel = True
				AnswerSel(oStm, Request, , Trov)

				' A read runs the layout and, when Semaforo exceeds 1, takes column 2 of the row
				' mapped from ValuesROW(2); otherwise the result is 'N.A.'.
				If IsNothing(NewValue) Then
					BLK_00.Lancio(oStm, "none", 1, True)
					If oStm.oLay.Semaforo > 1 Then
						Dim wRow As Integer = oStm.oLay.ValuesROW(2).Vrow
						Response.ObjectResponse = oStm.oLay.ValuesN(wRow, 2)
						If DB10params.LayoutLogEvents Then CpsLogSet(Request, oStm, False)
					Else
						Response.ObjectResponse = "N.A."
					End If
				Else
					' A write allows entry on the block, runs the layout and writes the one
					' changed cell, then reads the stored value back into the 'Saved' message.
					Dim cCell(0) As SpreadCellChangedClass
					cCell(0) = New SpreadCellChangedClass(1, 2, NewValue, DBNull.Value)
					oStm.oLay.Block(1).AllowEntry = True : oStm.oLay.ColsShowAll = True
					BLK_00.Lancio(oStm, "none", 1, True)
					NetInterface.ExecDataEntry0(oStm, Request, cCell, False, False, False)
					Dim wRow As Integer = oStm.oLay.ValuesROW(2).Vrow
					Response.ObjectResponse = "Saved <" & BCube & ">=" & oStm.oLay.ValuesN(wRow, 2)
				End If
			Else
				Response.ObjectResponse = "N.A."
				Response.MessageResponse = "Cube <" & BCube & "> Not Found"
			End If
			Return Response
		Catch ex As BoardServerException
			Response.ObjectResponse = "N.A."
			Response.MessageResponse = ex.Message
			Return Response
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Turns coordinate strings into user selections. An entity-member coordinate gives one
	''' selection holding that element. A cell coordinate gives one selection holding every element
	''' of its cell selection set. Unrecognised coordinates are skipped, and a BoardServerException
	''' makes the call return Nothing.
	''' </summary>
	Public Shared Function XLS_GetFiltersFromScript(ByVal Request As ClientRequest, ByVal Coordinates() As String) As List(Of UserSelection)
		Dim oStm As oStmType = Nothing
		Dim Pos, eidx, ecur As Integer
		Dim EntCol As Boolean
		Dim retSelections As New List(Of UserSelection)
		If LocalEngine Then
			MDBenabled = True : RDBenabled = True
		End If
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			Dim UserMODE As DbModeEnum = DbModeEnum.READ_ONLY
			XuserMODE = PreStreamIN(oStm, Request, UserMODE, True, False, False)
			If Not IsNothing(Coordinates) Then
				For Pos = 0 To UBound(Coordinates)
					Dim slDD As New TYPES_Layout.oCelType
					If DDSearch(oStm, Coordinates(Pos), eidx, ecur, EntCol, slDD) Then
						Dim filterFromScript As New BoardSharedStructures.UserSelection()
						retSelections.Add(filterFromScript)
						If EntCol Then
							filterFromScript.EntityIdx = oStm.oDtb.DDe(eidx).idx
							Dim uItem As New UserSelectionElement(ecur)
							filterFromScript.ElementsList.Add(uItem)
						Else
							' Each element of the set also overwrites EntityIdx, so the selection
							' ends with the entity of the last element.
							For c As Integer = 1 To slDD.CellSelSetNr
								filterFromScript.EntityIdx = oStm.oDtb.DDe(CInt(slDD.CellSelSet(c).ENT)).idx
								Dim uItem As New UserSelectionElement(slDD.CellSelSet(c).idx)
								filterFromScript.ElementsList.Add(uItem)
							Next
						End If
					End If
				Next
			End If
			Return retSelections
		Catch ex As BoardServerException
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Lists the names of the files directly in the Dataset folder for users with an Advanced
	''' licence level, while SLK_SECURITY_SAVING is held.
	''' </summary>
	<SoftKill()>
	Public Shared Function CLOUD_ListFiles(ByVal Request As ClientRequest) As List(Of String)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request,, False, True)
			LicenseLevelCheck(oStm.oUsr, LicenseType.Advanced)
			SyncLock SLK_SECURITY_SAVING 'SECURITY or LOG file save&encr
				Dim x = New IO.DirectoryInfo(pathBASE & "\Dataset").EnumerateFiles
				Dim response = x.Select(Function(y) y.Name).ToList()
				Return response
			End SyncLock
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Uploads a file into the Dataset folder for an Advanced licence level. The name is checked
	''' before any session opens, and GetDatasetFilePath keeps the target inside the folder. A file
	''' detected as executable after writing is deleted and refused.
	''' </summary>
	<BoardUtilities.BoardMasterIgnoreMethod()>
	Public Shared Sub CLOUD_UploadFile(ByVal mediaInfo As CloudFileInfo)
		CheckFilePath(mediaInfo.FileName)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, mediaInfo.Request,, False, True)
			LicenseLevelCheck(oStm.oUsr, LicenseType.Advanced)
			Dim filePath As String = GetDatasetFilePath(mediaInfo.FileName)
			Dim bytesRead As Integer
			' buffer(4096) declares 4097 bytes, because the upper bound is inclusive in Visual
			' Basic; the copy loop ends when Read returns 0.
			Dim buffer(4096) As Byte
			Using outputStream As New System.IO.FileStream(filePath, IO.FileMode.Create, IO.FileAccess.Write)
				Do
					bytesRead = mediaInfo.Stream.Read(buffer, 0, buffer.Length)
					If bytesRead > 0 Then outputStream.Write(buffer, 0, bytesRead)
				Loop While bytesRead > 0
			End Using
			If Utils.IsExeFile(filePath) Then
				IO.File.Delete(filePath)
				Throw New BoardServerException("Invalid file")
			End If
		Finally
			PreStreamOUT(mediaInfo.Request, oStm, XuserMODE)
		End Try
	End Sub

	''' <summary>
	''' Deletes a Dataset file for an Advanced licence level, with the same name checks as the
	''' upload.
	''' </summary>
	Public Shared Sub CLOUD_DeleteFile(ByVal Request As ClientRequest, ByVal path As String)
		CheckFilePath(path)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request,, False, True)
			LicenseLevelCheck(oStm.oUsr, LicenseType.Advanced)
			Dim myFile = New IO.FileInfo(GetDatasetFilePath(path))
			myFile.Delete()
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Sub

	''' <summary>
	''' Resolves a name against the Dataset folder and refuses anything outside it. 'sub\a.csv'
	''' resolves under Dataset and passes, while '..\a.csv' resolves beside it and throws. The
	''' separator appended to basePath also rejects a sibling folder such as DatasetOld that shares
	''' the prefix.
	''' </summary>
	Private Shared Function GetDatasetFilePath(ByVal fileName As String) As String
		Dim basePath As String = IO.Path.GetFullPath(pathBASE & "\Dataset").TrimEnd("\"c)
		Dim fullPath As String = IO.Path.GetFullPath(IO.Path.Combine(basePath, fileName))
		If Not fullPath.StartsWith(basePath & IO.Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
			Throw New BoardServerException("Invalid file")
		End If
		Return fullPath
	End Function

	''' <summary>
	''' Saves the file upload group definitions for users with an Advanced licence level.
	''' </summary>
	Public Shared Sub CLOUD_SaveFileUploadDefinition(ByVal Request As ClientRequest, ByVal table As BoardUtilities.GenericSerializableHashtable(Of Guid, FileUploadGroupDefinition))
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request,, False, True)
			LicenseLevelCheck(oStm.oUsr, LicenseType.Advanced)
			FileUploadManager.SaveDefinitions(table)
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Sub

	''' <summary>
	''' Loads the file upload group definitions for users with an Advanced licence level.
	''' </summary>
	Public Shared Function CLOUD_LoadFileUploadDefinition(ByVal Request As ClientRequest) As BoardUtilities.GenericSerializableHashtable(Of Guid, FileUploadGroupDefinition)
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request,, False, True)
			LicenseLevelCheck(oStm.oUsr, LicenseType.Advanced)
			Dim response = FileUploadManager.LoadDefinitions()
			Return response
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function

	''' <summary>
	''' Finds the time element to select for a dynabar period option. Extra is '-', the entity as
	''' two digits and the option's numeric value, so entity 3 with an option worth 2 gives '-032'.
	''' XelPeriods fills retIdx, which stays 0 if nothing is set.
	''' </summary>
	Public Shared Function GetTimeEntityItemToSelect(ByVal Request As ClientRequest, ByVal wDDe As Short, ByVal periodOption As BoardUtilities.DynabarPeriodOptionsEnum) As Integer
		Dim oStm As oStmType = Nothing
		Dim XuserMODE As InnedModeEnum = InnedModeEnum.NoValue
		Try
			XuserMODE = PreStreamIN(oStm, Request,, False, True)

			BEng_DB.BDB_SessionOpen_Init(oStm, Request.DbName, False)
			Dim Extra As String = "-" & wDDe.ToString("00") & CInt(periodOption)
			Dim retIdx As Integer = 0
			XelPeriods(oStm, Extra, True, retIdx)
			Return retIdx
		Finally
			PreStreamOUT(Request, oStm, XuserMODE)
		End Try
	End Function
End Class
