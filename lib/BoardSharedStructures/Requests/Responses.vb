Imports BoardUtilities

Namespace Global.BoardSharedStructures

    ''' <summary>What every answer carries: dictionary changes, database rights, cookie, crawler state.</summary>
    <Serializable()>
    Public Class ServerResponse
        Public DD As DataDictionary
        Public DbSecuritySettings As DbSecuritySettings
        Public MachineCookie As String
        Public CrawlerStatus As CrawlerStatusEnum
    End Class

    ''' <summary>The caller's rights on the database it works on.</summary>
    <Serializable()>
    Public Class DbSecuritySettings
        Public IsProfileManager As Boolean
        Public DbAccessMode As Security.DatabaseAccessMode
        Public HasSelectOnProfile As Boolean
    End Class

    <Serializable()>
    Public Class ActionResponse
        Inherits SelectResponse

        Public Succeeded As Boolean
    End Class

    ' The engine passes and casts every action answer as a selection answer.
    <Serializable()>
    Public Class SelectResponse
        Inherits ServerResponse

        Public ClientFilters As ClientFilters
        Public ServerFilters As ServerFilters
    End Class

    ''' <summary>A rendered layout: values, cell details, row and column attributes.</summary>
    <Serializable()>
    Public Class LayoutResponse
        Inherits ActionResponse

        Public Values As Object(,)
        Public CellsInfo As New List(Of CellInfo)
        Public SpreadRowAttributes As SpreadRowAttribute()
        Public SpreadColAttributes As SpreadColAttribute()
        Public ErrorCode As BoardErrorCodes
    End Class

    ''' <summary>The answer to a sign-in: the user's rights and the server's features.</summary>
    <Serializable()>
    Public Class ConnectResponse
        Inherits ServerResponse

        Public AuthenticatedUserName As String
        Public AvailableDatabases As List(Of String)
        Public License As Security.LicenseType
        Public IsAdmin As Boolean
        Public IsBigBeng As Boolean
        Public OperationTimeout As Integer
        Public ServerCultureInfo As String
        Public UserCapsuleLanguage As String
        Public ForceNewPasswordAfterLogin As Boolean
        Public OldPasswords As List(Of String)
        Public ManagePassword As Boolean
        Public BackupDirectory As String
        Public DenyLayout As Boolean
        Public DenySelect As Boolean
        Public DenyExportAndPrint As Boolean
        Public DenyProcedureEditing As Boolean
        Public AllowCorporateIdentityDesign As Boolean
        Public AllowValet As Boolean
        Public IsBroadcastingEnabled As Boolean
        Public BeamEnabled As Boolean
        Public ClusteringEnabled As Boolean
        Public NexelEnabled As Boolean
        Public BlockStatisticalFunctionsEnablingProp As List(Of BlockStatisticalFunctionsEnablingProperties)
        Public IsSecurityFolderProfileEnabled As Boolean
        Public FolderRights As Dictionary(Of String, TSECURITYACCESS)
    End Class

    <Serializable()>
    Public Class CellResponse
        Inherits ServerResponse

        Public MessageResponse As String
        Public ObjectResponse As Object
    End Class

    ''' <summary>A page of an entity's elements; ArrayPosition is -1 once the list is exhausted.</summary>
    <Serializable()>
    Public Class ElementListServerResponse
        Inherits ServerResponse

        Public ArrayPosition As Integer
        Public Elements As New List(Of Element)
    End Class

    <Serializable()>
    Public Class NewElementIdxServerResponse
        Inherits ServerResponse

        Public NewElementIdx As Integer
    End Class

    <Serializable()>
    Public Class DataBaseMaintenanceResponse
        Inherits ServerResponse

        Public AvailableDatabases As List(Of String)
    End Class

    <Serializable()>
    Public Class DbVerifyActionResponse
        Inherits ActionResponse

        Public VerifyMessage As String
    End Class

    ''' <summary>Free seats per licence type (-1: unlimited) and free Office add-in seats.</summary>
    <Serializable()>
    Public Class GetAvailableLicensesResponse
        Public LicenseCounter As New Dictionary(Of Security.LicenseType, Integer)
        Public MSOfficeCounter As Integer
    End Class

    ''' <summary>One signed-in user's activity, as listed to administrators.</summary>
    <Serializable()>
    Public Class UserStat
        Public Username As String
        Public IsLoggedIn As Boolean
        Public LastLoginTime As Date
        Public LastLogoutTime As Date
        Public LastOperation As String
        Public LastOperationTime As Date
        Public CurrentDatabase As String
    End Class

    ''' <summary>Access granted on a capsule folder.</summary>
    Public Enum TSECURITYACCESS
        NoAccess = 0
        Read = 1
        Write = 2
    End Enum

End Namespace
