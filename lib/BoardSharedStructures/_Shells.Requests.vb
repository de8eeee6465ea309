' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BoardSharedStructures
    Public Class ActionResponse
        Inherits Global.BoardSharedStructures.ServerResponse
    End Class
    Public Class BenchmarkUtilities
    End Class
    Public Class BLOBFileInfo
    End Class
    Public Class BLOBFileRequest
    End Class
    Public Class BLOBFileWriteInfo
    End Class
    Public Class BLOBType
    End Class
    Public Class BoardContext
    End Class
    Public Class BoardDEFs
    End Class
    Public Class BoardDiagnostic
    End Class
    Public Enum BoardErrorCodes
        [ATO_APPENDDATA_EXPORT_TAKINGTOOLONG]
        [AlreadyScanningCRW]
        [BDB_DrlChkMDXflat_001]
        [BDB_DrlChkMDXflat_002]
        [BE_InvalidCodeInRules]
        [BackupDirectoryError]
        [BeamSharedGenericServerError]
        [BizFunctionCodeOnError]
        [CANNOT_CREATE_DATA_LAYOUT]
        [CANNOT_DO_PIVOT_TABLE_ON_COL]
        [CLIENT_PASSWORD_CHECK_FAILED]
        [CLIENT_USER_PERMISSION_DENIED]
        [CannotManageSparsity]
        [CantBuildSetOfElements]
        [CapsuleManagerLicenceExhausted]
        [CapsuleManagerLicenceUndefined]
        [Class_oStmType_Base_folder_does_not_exists]
        [Class_oStmType_Folder_does_not_exists]
        [Classes_oSct_No_table_defined_for_this_group]
        [ConnectMODE]
        [ConnectMSofficeDENY]
        [ConnectNOLICENSEleftDENY]
        [ConnectPROdeny]
        [ConnectionMOBILEdeny]
        [ConnectionsDeserialization]
        [ConnectionsSerialization]
        [ConnectionsWriteFileXMLtoDAT]
        [CrawlerDbForerstKo]
        [CrawlerObjectDisabled]
        [CrawlerScanning]
        [CubeWriteDENY]
        [DBSizeWillOverPass]
        [DDVpass_DENY]
        [DataReadSAPLicense]
        [DatabaseSecurityProfileConversionError]
        [DatabaseSecurityProfileDeserializeError]
        [DatabaseSecurityProfileSerializeError]
        [DatabaseSecurityProfilesDateMismatch]
        [DtbFileMAKER_ERR]
        [ErrorOnSelection]
        [ExecLayoutError]
        [FORMULA_CUBE_EXISTS]
        [FastTrackDatabaseNotAvailable]
        [FederatorLoad]
        [FileDoesntExist]
        [GENERIC_TIMEOUT]
        [GeneralETLerror]
        [GenericError]
        [GenericServerError]
        [HolderHasNoWrite]
        [HolderIsReadOnly]
        [HolderReadOnlyForInfocube]
        [IDX_holding_the_KEY]
        [IMPLICIT_RELATION_MISSING]
        [InvalidAuthenticationPoco]
        [InvalidIdentityType]
        [JobOutOfMemory]
        [LICENSE_QUERY_LIMIT]
        [LicenseKEY_BAD]
        [LicenseKEY_NOTsupported]
        [LoginNotAuthorized]
        [MachineCookieMultiUser]
        [MaxiEntityOpened]
        [MemoryException]
        [MissingSparsity]
        [MisuseOfFunctions]
        [NotFound]
        [PingDENY]
        [ProtocolsDeserialization]
        [RDBMSConnectionError]
        [RDBMSQueryException]
        [SECURITY_USER_NOCONNECT]
        [SERVER_DATABASE_NOT_FOUND]
        [SERVER_DATABASE_READONLY]
        [SecurityServerAdmin]
        [SelectID_SELECTION_BUILDER_EXCEPTION]
        [SelectID_VALUE_BINDING_MISSING_DATASETDBNAME]
        [ServerISConnectionEXPd3009]
        [ServerSideUserNotFound]
        [SetCrawlerScanStatus]
        [StealthKeepers]
        [SystemLoadDatabasesListError]
        [SystemPrincipalNotFound]
        [TEN_INVALID_SELECTION_ON_ELEMENTS]
        [UnknownDataProtocol]
        [UserLicenseInvalidation]
        [UserNotAuthorizedForValet]
        [UserNotFound]
        [WindowsGroupNotFound]
        [WrongPassword]
    End Enum
    Public Class BoardIdentity
    End Class
    Public Class BoardMailboxManager
    End Class
    Public Class BoardSAMLIdentity
    End Class
    Public Class BoardSecurityException
        Inherits Exception
    End Class
    Public Class BoardServerException
        Inherits Exception
    End Class
    Public Class BoardTaskInfo
    End Class
    Public Delegate Sub BoardTaskTerminatedDelegate()
    Public Enum CapsulesAccessMode
        [Allow]
        [Deny]
    End Enum
    Public Class CellResponse
    End Class
    Public Enum CheckPasswordResult
        [OldPassword]
        [WrongPassword]
    End Enum
    Public Class ClientFilters
    End Class
    Public Class ClientRequest
    End Class
    Public Class ClientRequestWithFilters
        Inherits Global.BoardSharedStructures.ClientRequest
    End Class
    Public Class CloseBehaviour
    End Class
    Public Class ConnectResponse
        Inherits Global.BoardSharedStructures.ServerResponse
    End Class
    Public Class CrawlerCubeResult
    End Class
    Public Class CrawlerEntityResult
    End Class
    Public Class CrawlerMemberResult
    End Class
    Public Class CrawlerResult
    End Class
    Public Class CrawlerScreenResult
    End Class
    Public Enum CrawlerSourceEnum
        [Cube]
        [SrcDDe]
        [SrcDDv]
        [SrcScr]
        [ThisCapsule]
    End Enum
    Public Enum CrawlerStatusEnum
        [Disabled]
        [Ready]
        [StartingUp]
    End Enum
    Public Enum Credentials
        [Password]
    End Enum
    Public Enum CrwPropsScreenInfoNatureEnum
        [CubeDescription]
        [ScreenDescriptionOrTitle]
    End Enum
    Public Enum CrwPropsScreenInfoSourceEnum
        [Algorithm]
        [CapsuleScreen]
        [CapsuleScreenAnnotation]
        [CoreLayoutTitle]
        [CubeMember]
        [Entity]
        [EntityShortName]
        [EntityShortNameByCol]
        [ThisCapsuleFileName]
    End Enum
    Public Class DatabaseFileInfo
    End Class
    Public Class DatabaseFileRequest
    End Class
    Public Class DataBaseItem
    End Class
    Public Class DataBaseMaintenanceResponse
    End Class
    Public Class DatabaseProcedureEntry
        Inherits Global.BoardSharedStructures.ImpactAnalysisEntry
    End Class
    Public Enum DBItemTypeEnum
        [Entity]
        [InfoCube]
        [Selector]
    End Enum
    Public Enum DbManagerLockType
        [Undefined]
    End Enum
    Public Enum DbModeEnum
        [DATA_ENTRY]
        [DATA_FLOW]
        [DD_RESETTABLE]
        [EXCLUSIVE]
        [READ_ONLY]
        [READ_WRITE_FAST]
        [READ_WRITE_SLOW]
        [WRITE_BACK]
    End Enum
    Public Class DbSecuritySettings
    End Class
    Public Class DbVerifyActionResponse
    End Class
    Public Class DisconnectMessage
        Inherits Global.BoardSharedStructures.MailboxMessagesBoard.MailboxMessage
    End Class
    Public Class DummyStreamInfo
    End Class
    Public Class ElementListServerResponse
    End Class
    Public Class GetAvailableLicensesResponse
    End Class
    Public Class ImpactAnalysisEntry
        Inherits Global.BoardSharedStructures.ScreenEntry
    End Class
    Public Enum InnedModeEnum
        [Authorized]
        [Failed]
        [NoValue]
    End Enum
    Public Enum LanguageEnum
        [BRA]
        [DEU]
        [ESP]
        [FRA]
        [GBR]
        [ITA]
        [SWE]
    End Enum
    Public Class LayoutResponse
        Inherits Global.BoardSharedStructures.SelectResponse
    End Class
    Public Class LDAPAuthenticator
    End Class
    Public Class MediaFileInfo
    End Class
    Public Class MediaFileRequest
    End Class
    Public Class NewElementIdxServerResponse
        Inherits Global.BoardSharedStructures.ServerResponse
    End Class
    Public Class PresentationInfo
    End Class
    Public Class PresentationManager
    End Class
    Public Class PresentationModel
    End Class
    Public Class ScenarioRequest
    End Class
    Public Class ScreenEntry
    End Class
    Public Class ScreenFileInfo
    End Class
    Public Class ScreenFileRequest
    End Class
    Public Class SelectResponse
        Inherits Global.BoardSharedStructures.ActionResponse
    End Class
    Public Class ServerResponse
    End Class
    Public Class ServerSettings
    End Class
    Public Class TSECURITYACCESS
    End Class
    Public Class UserStat
    End Class
    Public Class WinGroup
    End Class
    Public Class CloudFileInfo
    End Class
    Public Class ExcelFileRequest
    End Class
    Public Class FileUploadGroupDefinition
    End Class
    Public Class FileUploadManager
    End Class
    Public Class ScenarioFileInfo
    End Class
End Namespace
Namespace Global.BoardSharedStructures.Globalization
    Public Class GlobalizationDictionaryFileInfo
    End Class
    Public Class GlobalizationDictionaryRequest
    End Class
End Namespace
Namespace Global.BoardSharedStructures.MailboxMessagesBoard
    Public Class MailboxMessage
    End Class
End Namespace
Namespace Global.BoardSharedStructures.Security
    Public Enum BindingSecurityMode
        [Default]
    End Enum
    Public Class BoardAuthenticationObject
        Inherits Global.BoardSharedStructures.Security.BoardUser
    End Class
    Public Class BoardDbProfile
    End Class
    Public Class BoardSecurityProfile
    End Class
    Public Class BoardUser
    End Class
    Public Class CapsulePermissionType
    End Class
    Public Class CapsulesSecurity
    End Class
    Public Enum CubeAccessMode
        [NoAccess]
        [Read]
        [Write]
    End Enum
    Public Enum DatabaseAccessMode
        [GrantRead]
        [GrantWrite]
    End Enum
    Public Class FolderProfile
    End Class
    Public Class FolderProfileManager
    End Class
    Public Enum LicenseMode
        [AdminSide]
        [Automatic]
        [ClientSide]
        [Disabled]
        [ReadWrite]
    End Enum
    Public Enum LicenseType
        [Advanced]
        [Base]
        [Crystal]
        [Full]
        [FullPack]
        [LimitedEdition]
        [Lite]
        [LitePlan]
        [Litp]
        [Mobile]
        [NewDbTool]
        [Office]
        [Spreadsheet]
        [Standard]
        [User]
        [Web]
        [Work]
    End Enum
    Public Class PresentationSecurityRole
    End Class
End Namespace
