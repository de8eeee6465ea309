' Server-side entry points for capsule, screen, media, procedure, checkpoint, mailbox and
' localization requests, all exposed as Shared members. Most follow one pattern:
' Z_Users.PreStreamIN is called with a user variable, and only when it reports
' InnedModeEnum.Authorized does the method read that user's UserName or SecProfile, optionally
' call Z_Users.LicenseLevelCheck, and hand the work to BoardCapsuleManager, BoardProcedureRunner,
' BoardMailboxManager or CapsuleGlobalizationUtils. Methods acting on a database that has a
' security file instead use the PreStreamIN overload taking an oStmType, the request and a
' DbModeEnum, and pair it with PreStreamOUT in a Finally block. When the user check fails,
' functions fall through to their default value or to an explicit empty list, False or
' Integer.MinValue. Changes to capsules and procedures are appended to log files under pathBASE
' only when the matching DB10params flags are set.
Imports BeamCommon
Imports BoardAdapters
Imports BoardSharedStructures.Security
Imports BoardSharedStructures.Globalization
Imports BoardSharedStructures
Imports BeamClustering
Imports BoardUtilities
Imports BoardCapsuleManager.BoardCapsuleManager
Imports BoardSimulator.BoardSimulator
Imports BoardProcedureRunner.BoardProcedureRunner
Imports BoardCapsuleManager
Imports BoardSharedStructures.MailboxMessagesBoard
Imports BeamTSL

''' <summary>
''' Every member is Shared and the class is NotInheritable, so callers reach it through the type
''' name; apart from the LocalizationPath constant it keeps no state of its own.
''' </summary>
Public NotInheritable Class Net_Capsules

    ''' <summary>
    ''' Returns the authorized user's QueryMessages in reverse order, with an empty string placed
    ''' before each entry. For QueryMessages A, B, C the result is "", C, "", B, "", A. An empty
    ''' QueryMessages gives an empty list, because the loop runs from -1 to 0 with Step -1 and is
    ''' never entered. When the user is not authorized the function result is never assigned, so the
    ''' caller gets Nothing rather than the empty list.
    ''' </summary>
    Public Shared Function DBM_GetQueryMessages(Request As ClientRequest) As List(Of String)
        Dim oU As oUsrType
        Dim PreStreamINStatus As InnedModeEnum
        Dim Messages As List(Of String)
        Messages = New List(Of String)
        PreStreamINStatus = Z_Users.PreStreamIN(oU)
        If PreStreamINStatus = InnedModeEnum.Authorized Then
            ' The counter is a Short, so CShort throws OverflowException when QueryMessages holds
            ' more than 32768 entries (Count - 1 above 32767).
            For i As Short = CShort(oU.QueryMessages.Count - 1) To 0 Step -1
                Messages.Add(String.Empty)
                Messages.Add(oU.QueryMessages(i))
            Next
            DBM_GetQueryMessages = Messages
        End If

    End Function

    ''' <summary>
    ''' Locks the database manager of DatabaseName for the current user with the given LockType, and
    ''' requires a Standard licence. The authentication path depends on whether BEng_Security
    ''' reports a security file for the database. With one, the call goes through the stream-based
    ''' PreStreamIN in EXCLUSIVE mode and is closed by PreStreamOUT. Without one, the plain user
    ''' check is used.
    ''' </summary>
    Public Shared Sub DBM_LockDBManager(Request As ClientRequest, DatabaseName As String, LockType As DbManagerLockType)
        Dim oSTM As oStmType
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        If BEng_Security.DtbHasSecurityFile(DatabaseName) Then
            ' Set explicitly before the Try so that, if PreStreamIN itself throws, the Finally
            ' block still passes PreStreamOUT a defined status.
            PreStreamStatus = InnedModeEnum.NoValue
            Try
                ' The status is only stored for PreStreamOUT. The lock call below runs whenever
                ' PreStreamIN and LicenseLevelCheck return without throwing.
                PreStreamStatus = Z_Users.PreStreamIN(oSTM, Request, DbModeEnum.EXCLUSIVE)
                Z_Users.LicenseLevelCheck(oSTM.oUsr, Security.LicenseType.Standard)
                LockDatabaseManager(DatabaseName, oSTM.oUsr.UserName, LockType:=LockType)
            Finally
                ' Runs on success and on any exception, so PreStreamOUT is reached after every
                ' PreStreamIN attempt in this branch, including when the licence check or the lock
                ' throws.
                Z_Users.PreStreamOUT(Request, oSTM, PreStreamStatus)
            End Try
        Else
            ' Starts as Nothing. After PreStreamIN, its UserName is the name passed to
            ' LockDatabaseManager.
            oU = Nothing
            If Z_Users.PreStreamIN(oU) = InnedModeEnum.Authorized Then
                Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Standard)
                LockDatabaseManager(DatabaseName, oU.UserName, LockType:=LockType)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Releases the database manager lock. Unlike DBM_LockDBManager, it never consults the security
    ''' file and always takes the plain PreStreamIN(oU) path. It still requires a Standard licence
    ''' before UnlockDatabaseManager is called with DatabaseName, the user name and LockType, the
    ''' same values a lock passes.
    ''' </summary>
    Public Shared Sub DBM_UnlockDBManager(Request As ClientRequest, DatabaseName As String, LockType As DbManagerLockType)
        Dim oU As oUsrType
        oU = Nothing
        If Z_Users.PreStreamIN(oU) = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Standard)
            UnlockDatabaseManager(DatabaseName, oU.UserName, LockType:=LockType)
        End If
    End Sub

    ''' <summary>
    ''' Locks one procedure of DatabaseName for the current user. It follows the same two-branch
    ''' pattern as DBM_LockDBManager, but opens the stream in READ_ONLY rather than EXCLUSIVE mode.
    ''' The fixed string ".hbmp" is passed through to LockDatabaseProcedure unchanged, and the
    ''' unlock method passes the same string.
    ''' </summary>
    Public Shared Sub DBM_LockDBProcedure(Request As ClientRequest, DatabaseName As String, ProcedureName As String)
        Dim oSTM As oStmType
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        If BEng_Security.DtbHasSecurityFile(DatabaseName) Then
            PreStreamStatus = InnedModeEnum.NoValue
            Try
                ' READ_ONLY here, while saving or deleting a database procedure uses
                ' READ_WRITE_FAST and locking the manager uses EXCLUSIVE.
                PreStreamStatus = Z_Users.PreStreamIN(oSTM, Request, DbModeEnum.READ_ONLY)
                Z_Users.LicenseLevelCheck(oSTM.oUsr, Security.LicenseType.Standard)
                LockDatabaseProcedure(DatabaseName, ".hbmp", ProcedureName, oSTM.oUsr.UserName)

            Finally
                Z_Users.PreStreamOUT(Request, oSTM, PreStreamStatus)
            End Try
        Else
            oU = Nothing
            If Z_Users.PreStreamIN(oU) = InnedModeEnum.Authorized Then
                Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Standard)
                LockDatabaseProcedure(DatabaseName, ".hbmp", ProcedureName, oU.UserName)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Counterpart of DBM_LockDBProcedure. It always uses the plain user check, whatever the
    ''' database's security file, and passes the same ".hbmp" string and ProcedureName to
    ''' UnlockDatabaseProcedure that the lock call passes.
    ''' </summary>
    Public Shared Sub DBM_UnlockDBProcedure(Request As ClientRequest, DatabaseName As String, ProcedureName As String)
        Dim oU As oUsrType
        oU = Nothing
        If Z_Users.PreStreamIN(oU) = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Standard)
            UnlockDatabaseProcedure(DatabaseName, ".hbmp", ProcedureName, oU.UserName)
        End If
    End Sub

    ''' <summary>
    ''' Lists the files matching *.BAT directly inside the Job folder; subfolders are not searched.
    ''' Each path returned by Directory.GetFiles is wrapped in a DataReaderFile. The list is created
    ''' up front, so an unauthorized user and a missing Job folder both yield an empty list rather
    ''' than Nothing.
    ''' </summary>
    Public Shared Function PRO_GetBatchFiles(Request As ClientRequest) As List(Of DataReaderFile)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        Dim sPath As String
        Dim sFiles As String()
        Dim response As List(Of DataReaderFile) = New List(Of DataReaderFile)

        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            ' pathBASE is followed directly by a leading backslash: for pathBASE X this gives
            ' X\Job.
            sPath = pathBASE + "\Job"
            If System.IO.Directory.Exists(sPath) Then
                ' The Exists check above avoids the DirectoryNotFoundException that GetFiles
                ' throws for a missing folder.
                sFiles = System.IO.Directory.GetFiles(sPath, "*.BAT")
                For Each item As String In sFiles
                    response.Add(New DataReaderFile(item))
                Next
            End If
        End If

        Return response

    End Function

    ''' <summary>
    ''' Stores Context as a checkpoint under the authorized user's name. When the user check fails,
    ''' nothing is stored and nothing is reported back.
    ''' </summary>
    Public Shared Sub PRO_UpdateCheckPoint(Request As ClientRequest, Context As String)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum

        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            UpdateCheckpoint(Context, oU.UserName)
        End If

    End Sub

    ''' <summary>
    ''' Looks up checkpoint ID for the authorized user. response is assigned only inside the If, so
    ''' an unauthorized call returns Nothing.
    ''' </summary>
    Public Shared Function PRO_GetCheckPoint(Request As ClientRequest, ID As String) As String
        Dim response As String
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum

        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            response = GetCheckpoint(ID, oU.UserName)
        End If
        Return response

    End Function

    ''' <summary>
    ''' Deletes checkpoint ID under the authorized user's name. Without authorization it returns
    ''' silently.
    ''' </summary>
    Public Shared Sub PRO_DeleteCheckPoint(Request As ClientRequest, ID As String)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum

        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            DeleteCheckpoint(ID, oU.UserName)
        End If

    End Sub

    ''' <summary>
    ''' Forwards a client's report of a failed procedure run. The server-side user name is inserted
    ''' between ProcedureName and LastEdit, in ProcessFailedProcedure's argument order, and
    ''' ContextID goes first.
    ''' </summary>
    Public Shared Sub PRO_ReportFailedProcedure(Request As ClientRequest, ProcedureName As String, LastEdit As String, _
                                                LastAction As String, Comment As String, ContextID As Guid)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum

        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            ProcessFailedProcedure(ContextID, ProcedureName, oU.UserName, LastEdit, LastAction, Comment)
        End If

    End Sub

    ''' <summary>
    ''' Removes the frozen procedure identified by ProcedureContextGuid for the authorized user;
    ''' PRO_GetFrozenProcedure takes the same kind of guid.
    ''' </summary>
    Public Shared Sub PRO_DeleteFrozenProcedure(Request As ClientRequest, ProcedureContextGuid As Guid)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum

        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            DeleteFrozenProcedure(ProcedureContextGuid, oU.UserName)
        End If
    End Sub

    ''' <summary>
    ''' Deletes mailbox message Guid by passing it, together with the authorized user's name, to
    ''' BoardMailboxManager.DeleteMessage. Nothing happens when the check fails.
    ''' </summary>
    Public Shared Sub PRO_DeleteMessage(Request As ClientRequest, Guid As Guid)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum

        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            BoardSharedStructures.BoardMailboxManager.DeleteMessage(Guid, oU.UserName)
        End If

    End Sub

    ''' <summary>
    ''' Returns the frozen procedure text for ProcedureContextGuid and the authorized user. It
    ''' returns Nothing when the user check fails, since response is otherwise never assigned.
    ''' </summary>
    Public Shared Function PRO_GetFrozenProcedure(Request As ClientRequest, ProcedureContextGuid As Guid) As String
        Dim response As String
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum

        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            response = BoardProcedureRunner.BoardProcedureRunner.GetFrozenProcedure(ProcedureContextGuid, oU.UserName)
        End If

        Return response

    End Function

    ''' <summary>
    ''' Hands the ProcedureContext string to RunFrozenProcedure with the caller's name and security
    ''' profile. This entry point always passes False as the last argument.
    ''' </summary>
    Public Shared Sub PRO_RunFrozenProcedure(Request As ClientRequest, ProcedureContext As String)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum

        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            BoardProcedureRunner.BoardProcedureRunner.RunFrozenProcedure(ProcedureContext, oU.UserName, oU.SecProfile, False)
        End If
    End Sub

    ''' <summary>
    ''' Mailbox poll for the current user. It uses PreStreamINNoUserActive instead of PreStreamIN
    ''' and gives three outcomes the client can tell apart: the user's messages when authorized, an
    ''' empty list when not, and a single DisconnectMessage when anything in the Try block throws.
    ''' </summary>
    Public Shared Function PRO_GetMessages(Request As ClientRequest) As List(Of MailboxMessage)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        Dim response As List(Of MailboxMessage)
        oU = Nothing
        Try
            PreStreamStatus = Z_Users.PreStreamINNoUserActive(oU)
            If PreStreamStatus = InnedModeEnum.Authorized Then
                response = BoardSharedStructures.BoardMailboxManager.GetMessages(oU.UserName)
            Else
                response = New List(Of MailboxMessage)
            End If

        Catch ex As Exception
            ' Any exception, including one from the user check itself, becomes this one-element
            ' list and is not propagated to the caller.
            response = New List(Of MailboxMessage) From {New BoardSharedStructures.DisconnectMessage}
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Saves Procedure at ProcedurePath inside CapsulePath under the user's security profile, and
    ''' requires an Advanced licence. When either modification-log flag is on, it appends one
    ''' tab-separated entry followed by an empty line to CapsuleProcedureModification.log.
    ''' </summary>
    <SoftKill>
    Public Shared Sub PRO_SaveCapsuleProcedure(Request As ClientRequest, CapsulePath As String, ProcedurePath As String, Procedure As String)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.SaveCapsuleProcedure(CapsulePath, ProcedurePath, Procedure, oU.SecProfile)

            If DB10params.CpsModificationLogEvents OrElse DB10params.ProcedureModificationLogEvents Then
                ' The procedure name logged is the third '#'-separated part of ProcedurePath: for
                ' "A#B#Daily" it is "Daily". With fewer than two '#' characters, Split yields
                ' fewer than three parts and indexing throws IndexOutOfRangeException. The save
                ' above has already run by then.
                BoardAsyncLogger.Log(pathBASE + "\Dataset\Log\CapsuleProcedureModification.log", _
                                     "Capsule procedure Saved" + vbTab + _
                                     "Capsule: " + CapsulePath + vbTab + _
                                     "Procedure Name: " + ProcedurePath.Split("#")(2) + vbTab + _
                                     "User: " + oU.UserName + vbTab + _
                                     " Action date: " + Date.Now.ToString, False)
                ' The empty entry written next separates this record from the following one in the
                ' log. The delete path writes no such line.
                BoardAsyncLogger.Log(pathBASE + "\Dataset\Log\CapsuleProcedureModification.log", String.Empty, False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the procedure text from LoadCapsuleProcedure under the user's security profile;
    ''' reading needs no licence level. When the user is unauthorized, control reaches End Function
    ''' without a Return, so the caller gets Nothing.
    ''' </summary>
    Public Shared Function PRO_LoadCapsuleProcedure(Request As ClientRequest, CapsulePath As String, ProcedurePath As String) As String
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Return BoardCapsuleManager.BoardCapsuleManager.LoadCapsuleProcedure(CapsulePath, ProcedurePath, oU.SecProfile)
        End If
    End Function

    ''' <summary>
    ''' Deletes a procedure from a capsule, with an Advanced licence. It logs to the same
    ''' CapsuleProcedureModification.log as the save path and takes the name from the third
    ''' '#'-separated part of ProcedurePath in the same way.
    ''' </summary>
    <SoftKill>
    Public Shared Sub PRO_DeleteCapsuleProcedure(Request As ClientRequest, CapsulePath As String, ProcedurePath As String)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.DeleteCapsuleProcedure(CapsulePath, ProcedurePath, oU.SecProfile)
            If DB10params.CpsModificationLogEvents OrElse DB10params.ProcedureModificationLogEvents Then
                BoardUtilities.BoardAsyncLogger.Log(pathBASE + "\Dataset\Log\CapsuleProcedureModification.log", _
                                                    "Capsule Procedure Deleted" + vbTab + _
                                                    "Capsule Path: " + CapsulePath + vbTab + _
                                                    "Procedure Name: " + ProcedurePath.Split("#")(2) + vbTab + _
                                                    "User: " + oU.UserName + vbTab + _
                                                    " Action date: " + Date.Now.ToString, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves a database procedure using the same two-branch authentication as the lock methods. It
    ''' uses READ_WRITE_FAST stream mode when the database has a security file, and requires a
    ''' Standard licence. UserName is filled in only after a successful save in either branch, and
    ''' the log entry is written only when it is non-empty. A save that throws, or an unauthorized
    ''' call on the plain path, therefore writes no record.
    ''' </summary>
    <SoftKill>
    Public Shared Sub PRO_SaveDatabaseProcedure(Request As ClientRequest, ProcedurePath As String, DatabaseName As String, Procedure As String)
        Dim oSTM As oStmType
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        ' The empty string doubles as the "nothing was saved" marker tested before logging.
        Dim UserName As String = String.Empty
        If BEng_Security.DtbHasSecurityFile(DatabaseName) Then
            PreStreamStatus = InnedModeEnum.NoValue
            Try
                PreStreamStatus = Z_Users.PreStreamIN(oSTM, Request, DbModeEnum.READ_WRITE_FAST)
                Z_Users.LicenseLevelCheck(oSTM.oUsr, Security.LicenseType.Standard)
                BoardCapsuleManager.BoardCapsuleManager.SaveDatabaseProcedure(ProcedurePath, DatabaseName, Procedure, oSTM.oUsr.SecProfile)
                UserName = oSTM.oUsr.UserName
            Finally
                Z_Users.PreStreamOUT(Request, oSTM, PreStreamStatus)
            End Try
        Else
            oU = Nothing
            PreStreamStatus = Z_Users.PreStreamIN(oU)
            If PreStreamStatus = InnedModeEnum.Authorized Then
                Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Standard)
                BoardCapsuleManager.BoardCapsuleManager.SaveDatabaseProcedure(ProcedurePath, DatabaseName, Procedure, oU.SecProfile)
                UserName = oU.UserName
            End If
        End If

        ' Only the procedure flag matters here; CpsModificationLogEvents is not consulted for
        ' database procedures. The entry and a trailing empty line go to
        ' DbProcedureModification.log, and the name again comes from the third '#'-separated part
        ' of ProcedurePath.
        If DB10params.ProcedureModificationLogEvents AndAlso UserName <> String.Empty Then
            BoardUtilities.BoardAsyncLogger.Log(pathBASE + "\Dataset\Log\DbProcedureModification.log", _
                                                "Database Procedure Saved" + vbTab + _
                                                "Database: " + DatabaseName + vbTab + _
                                                "Procedure Name: " + ProcedurePath.Split("#")(2) + vbTab + _
                                                "User: " + UserName + vbTab + _
                                                " Action date: " + Date.Now.ToString, False)
            BoardUtilities.BoardAsyncLogger.Log(pathBASE + "\Dataset\Log\DbProcedureModification.log", String.Empty, False)
        End If

    End Sub

    ''' <summary>
    ''' Reads through the plain user check even when the database has a security file, so no stream
    ''' is opened. It returns Nothing when the user is unauthorized.
    ''' </summary>
    Public Shared Function PRO_LoadDatabaseProcedure(Request As ClientRequest, ProcedurePath As String, DatabaseName As String) As String
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Return BoardCapsuleManager.BoardCapsuleManager.LoadDatabaseProcedure(ProcedurePath, DatabaseName, oU.SecProfile)
        End If
    End Function

    ''' <summary>
    ''' Deletes a database procedure with the same branches, stream mode and licence level as
    ''' PRO_SaveDatabaseProcedure. UserName is captured after the delete, so the log entry can name
    ''' the user.
    ''' </summary>
    <SoftKill>
    Public Shared Sub PRO_DeleteDatabaseProcedure(Request As ClientRequest, ProcedurePath As String, DatabaseName As String)
        Dim oSTM As oStmType
        Dim oU As oUsrType
        Dim UserName As String = String.Empty
        Dim PreStreamStatus As InnedModeEnum
        If BEng_Security.DtbHasSecurityFile(DatabaseName) Then
            PreStreamStatus = InnedModeEnum.NoValue
            Try
                PreStreamStatus = Z_Users.PreStreamIN(oSTM, Request, DbModeEnum.READ_WRITE_FAST)
                Z_Users.LicenseLevelCheck(oSTM.oUsr, Security.LicenseType.Standard)
                BoardCapsuleManager.BoardCapsuleManager.DeleteDatabaseProcedure(ProcedurePath, DatabaseName, oSTM.oUsr.SecProfile)
                UserName = oSTM.oUsr.UserName
            Finally
                Z_Users.PreStreamOUT(Request, oSTM, PreStreamStatus)
            End Try
        Else
            oU = Nothing
            PreStreamStatus = Z_Users.PreStreamIN(oU)
            If PreStreamStatus = InnedModeEnum.Authorized Then
                Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Standard)
                BoardCapsuleManager.BoardCapsuleManager.DeleteDatabaseProcedure(ProcedurePath, DatabaseName, oU.SecProfile)
                UserName = oU.UserName
            End If
        End If
        ' The entry goes to DbProcedureModification.log without the trailing empty line the save
        ' path writes.
        If DB10params.ProcedureModificationLogEvents Then
            BoardUtilities.BoardAsyncLogger.Log(pathBASE + "\Dataset\Log\DbProcedureModification.log", _
                                                "Database Procedure Deleted" + vbTab + _
                                                "Database: " + DatabaseName + vbTab + _
                                                "Procedure Name: " + ProcedurePath.Split("#")(2) + vbTab + _
                                                "User: " + UserName + vbTab + _
                                                " Action date: " + Date.Now.ToString, False)
        End If
    End Sub

    ''' <summary>
    ''' Lists the procedures of DatabaseName through the user's security profile, or returns Nothing
    ''' when unauthorized.
    ''' </summary>
    Public Shared Function PRO_GetDatabaseProcedures(Request As ClientRequest, DatabaseName As String) As List(Of String)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Return BoardCapsuleManager.BoardCapsuleManager.GetDatabaseProcedures(DatabaseName, oU.SecProfile)
        End If
    End Function

    ''' <summary>
    ''' Passes the client's LastModifiedDate for ImageID under path to IsMediaChanged and returns
    ''' its answer. An unauthorized call returns False, the same value as that answer's false case,
    ''' so the client cannot tell the two apart.
    ''' </summary>
    Public Shared Function CPS_IsMediaChanged(Request As ClientRequest, path As String, ImageID As Guid, LastModifiedDate As DateTime) As Boolean
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Return BoardCapsuleManager.BoardCapsuleManager.IsMediaChanged(path, ImageID, LastModifiedDate, oU.SecProfile)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns LockCapsule's integer for path and the user, after an Advanced licence check. A
    ''' failed user check returns Integer.MinValue, which callers can tell apart from a lock result
    ''' only if LockCapsule itself never returns that value.
    ''' </summary>
    Public Shared Function CPS_LockCapsule(Request As ClientRequest, path As String) As Integer
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            Return BoardCapsuleManager.BoardCapsuleManager.LockCapsule(path, oU.UserName)
        End If
        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Releases the capsule lock for the user's name. It requires the same Advanced licence as
    ''' locking.
    ''' </summary>
    Public Shared Sub CPS_UnlockCapsule(Request As ClientRequest, path As String)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.UnlockCapsule(path, oU.UserName)
        End If
    End Sub

    ''' <summary>
    ''' Locks one screen of the capsule under the user's name and passes the client's
    ''' clientOpenedTime through to LockScreen unchanged.
    ''' </summary>
    Public Shared Sub CPS_LockScreen(Request As ClientRequest, path As String, ScreenID As Guid, clientOpenedTime As System.DateTime)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.LockScreen(path, ScreenID, oU.UserName, clientOpenedTime)
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of CPS_LockScreen. It takes the same path, ScreenID and user name but no opened
    ''' time.
    ''' </summary>
    Public Shared Sub CPS_UnlockScreen(Request As ClientRequest, path As String, ScreenID As Guid)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.UnlockScreen(path, ScreenID, oU.UserName)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the lock calls, ScreenHasNewVersion receives no user name; the user is only needed
    ''' for the licence check. Because this method is a Sub, it sends no value back to the client.
    ''' </summary>
    Public Shared Sub CPS_CheckScreenHasNewVersion(Request As ClientRequest, path As String, ScreenID As Guid, clientOpenedTime As System.DateTime)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.ScreenHasNewVersion(path, ScreenID, clientOpenedTime)
        End If
    End Sub

    ''' <summary>
    ''' Locks capsule procedure procedureID within path. description is passed alongside, and the
    ''' unlock method passes the same three values plus the user name.
    ''' </summary>
    Public Shared Sub CPS_LockProcedure(Request As ClientRequest, path As String, procedureID As String, description As String, clientOpenedTime As System.DateTime)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.LockCapsuleProcedure(path, procedureID, description, oU.UserName, clientOpenedTime)
        End If
    End Sub

    Public Shared Sub CPS_UnlockProcedure(Request As ClientRequest, path As String, procedureID As String, description As String)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.UnlockCapsuleProcedure(path, procedureID, description, oU.UserName)
        End If
    End Sub

    ''' <summary>
    ''' Returns the caller's per-user capsule properties, keyed by string, or Nothing when
    ''' unauthorized.
    ''' </summary>
    Public Shared Function CPS_GetCapsulesProperties(Request As ClientRequest) As IDictionary(Of String, CapsuleUserPropertiesShared)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Return BoardCapsuleManager.BoardCapsuleManager.GetCapsulesProperties(oU.UserName)
        End If
    End Function

    ''' <summary>
    ''' Stores properties for capsulePath under the user's name. No licence level is required,
    ''' unlike the tile properties save below.
    ''' </summary>
    Public Shared Sub CPS_SaveCapsulesProperties(Request As ClientRequest, capsulePath As String, properties As CapsuleUserPropertiesShared)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            SaveCapsulesProperties(capsulePath, properties, oU.UserName)
        End If
    End Sub

    ''' <summary>
    ''' Tile properties are read through the security profile rather than the user name. They are
    ''' therefore not per-user like the capsule properties above.
    ''' </summary>
    Public Shared Function CPS_GetCapsuleTileProperties(Request As ClientRequest, Path As String) As CapsuleTileProperties
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Return BoardCapsuleManager.BoardCapsuleManager.GetCapsuleTileProperties(Path, oU.SecProfile)
        End If
    End Function

    ''' <summary>
    ''' Saving tile properties requires an Advanced licence and passes the security profile, not the
    ''' user name.
    ''' </summary>
    Public Shared Sub CPS_SaveCapsuleTileProperties(Request As ClientRequest, capsulePath As String, properties As CapsuleTileProperties)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            SaveCapsuleTileProperties(capsulePath, properties, oU.SecProfile)
        End If
    End Sub

    ''' <summary>
    ''' Records the opened time for capsulePath under the user's name, with no licence check.
    ''' </summary>
    Public Shared Sub CPS_SaveOpenedTime(Request As ClientRequest, capsulePath As String)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            SaveOpenedTime(capsulePath, oU.UserName)
        End If
    End Sub

    ''' <summary>
    ''' Renames a capsule folder under the user's profile, with an Advanced licence, and returns the
    ''' FullSelectableDirectory from RenameDirectory; Nothing when unauthorized. Folder renames
    ''' write no log entry.
    ''' </summary>
    <SoftKill>
    Public Shared Function CPS_RenameDirectory(Request As ClientRequest, oldPath As String, newPath As String) As BoardUtilities.FullSelectableDirectory
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            Return BoardCapsuleManager.BoardCapsuleManager.RenameDirectory(oldPath, newPath, oU.SecProfile)
        End If
    End Function

    ''' <summary>
    ''' Renames a capsule. When CpsModificationLogEvents is set, it logs both the original and the
    ''' new path to CapsuleModification.log.
    ''' </summary>
    <SoftKill>
    Public Shared Sub CPS_RenameCapsule(Request As ClientRequest, oldPath As String, newPath As String)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.RenameCapsule(oldPath, newPath, oU.SecProfile)
            If DB10params.CpsModificationLogEvents Then
                BoardUtilities.BoardAsyncLogger.Log(pathBASE + "\Dataset\Log\CapsuleModification.log", _
                                                    "Capsule Renamed" + vbTab + _
                                                    "Original Path: " + oldPath + vbTab + _
                                                    "New Path: " + newPath + vbTab + _
                                                    "User: " + oU.UserName + vbTab + _
                                                    " Action date: " + Date.Now.ToString, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the screen's modified date as the String given by GetScreenModifiedDate, or Nothing
    ''' when unauthorized.
    ''' </summary>
    Public Shared Function CPS_GetScreenModifiedDate(Request As ClientRequest, Path As String, ScreenGuid As Guid) As String
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Return BoardCapsuleManager.BoardCapsuleManager.GetScreenModifiedDate(Path, ScreenGuid, oU.SecProfile)
        End If
    End Function

    ''' <summary>
    ''' Same as the screen variant, but for the capsule as a whole.
    ''' </summary>
    Public Shared Function CPS_GetCapsuleModifiedDate(Request As ClientRequest, Path As String) As String
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Return BoardCapsuleManager.BoardCapsuleManager.GetCapsuleModifiedDate(Path, oU.SecProfile)
        End If
    End Function

    ''' <summary>
    ''' Assigns the result to the function name instead of using Return, so the log step still runs
    ''' after the delete. The result is Nothing when the user check fails.
    ''' </summary>
    <SoftKill>
    Public Shared Function CPS_DeleteCapsule(Request As ClientRequest, path As String) As BoardUtilities.FullSelectableDirectory
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            CPS_DeleteCapsule = BoardCapsuleManager.BoardCapsuleManager.DeleteCapsule(path, oU.SecProfile)
            If DB10params.CpsModificationLogEvents Then
                BoardUtilities.BoardAsyncLogger.Log(pathBASE + "\Dataset\Log\CapsuleModification.log", _
                                                    "Capsule Deleted" + vbTab + _
                                                    "Path: " + path + vbTab + _
                                                    "User: " + oU.UserName + vbTab + _
                                                    " Action date: " + Date.Now.ToString, False)
            End If
        End If
    End Function

    ''' <summary>
    ''' IgnoreProfile is passed on together with the security profile, so GetCapsulesTree receives
    ''' both and decides how they shape the tree.
    ''' </summary>
    Public Shared Function CPS_GetCapsulesTree(Request As ClientRequest, IgnoreProfile As Boolean) As FullSelectableDirectory
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Return BoardCapsuleManager.BoardCapsuleManager.GetCapsulesTree(oU.SecProfile, IgnoreProfile)
        End If
    End Function

    ''' <summary>
    ''' Builds the tree straight from the CAPSULE_DIR folder with FullTreeBuilder, without handing
    ''' over the user's security profile or IgnoreProfile. Authorization only decides whether the
    ''' tree is built at all.
    ''' </summary>
    Public Shared Function CPS_GetFullCapsulesTree(Request As ClientRequest, IgnoreProfile As Boolean) As FullSelectableDirectory
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Return BoardUtilities.FullTreeBuilder.BuildTree(New IO.DirectoryInfo(CAPSULE_DIR))
        End If
    End Function

    ''' <summary>
    ''' Creates the folder path under the user's profile, with an Advanced licence, and returns
    ''' MakeDirectory's FullSelectableDirectory; Nothing when unauthorized.
    ''' </summary>
    <SoftKill>
    Public Shared Function CPS_MakeDirectory(Request As ClientRequest, path As String) As FullSelectableDirectory
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            Return BoardCapsuleManager.BoardCapsuleManager.MakeDirectory(path, oU.SecProfile)
        End If
    End Function

    ''' <summary>
    ''' Deletes the folder path under the user's profile, with the same licence rule as creating
    ''' one. Folder deletions are not logged.
    ''' </summary>
    <SoftKill>
    Public Shared Function CPS_DeleteDirectory(Request As ClientRequest, path As String) As FullSelectableDirectory
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            Return BoardCapsuleManager.BoardCapsuleManager.DeleteDirectory(path, oU.SecProfile)
        End If
    End Function


    ''' <summary>
    ''' Deletes one screen from the capsule at cpsPath. The log entry writes screenGuid through
    ''' ToString in the standard hyphenated form.
    ''' </summary>
    <SoftKill>
    Public Shared Sub CPS_DeleteScreen(Request As ClientRequest, cpsPath As String, screenGuid As Guid)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.DeleteScreen(cpsPath, screenGuid, oU.SecProfile)
            If DB10params.CpsModificationLogEvents Then
                BoardUtilities.BoardAsyncLogger.Log(pathBASE + "\Dataset\Log\CapsuleModification.log", _
                                                    "Screen Deleted" + vbTab + _
                                                    "Capsule Path: " + cpsPath + vbTab + _
                                                    "Screen Id: " + screenGuid.ToString + vbTab + _
                                                    "User: " + oU.UserName + vbTab + _
                                                    " Action date: " + Date.Now.ToString, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies sourcePath to destinationPath through the capsule manager under the user's security
    ''' profile.
    ''' </summary>
    <SoftKill>
    Public Shared Sub CPS_CopyCapsuleFile(Request As ClientRequest, sourcePath As String, destinationPath As String)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            BoardCapsuleManager.BoardCapsuleManager.CopyCapsuleFile(sourcePath, destinationPath, oU.SecProfile)
        End If
    End Sub

    ''' <summary>
    ''' Takes a MediaFileRequest instead of a ClientRequest. The user is still resolved by
    ''' PreStreamIN(oU), as everywhere else in this class.
    ''' </summary>
    <BoardMasterIgnoreMethod()>
    Public Shared Function CPS_GetMedia(mediaRequest As MediaFileRequest) As MediaFileInfo
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Return BoardCapsuleManager.BoardCapsuleManager.GetMedia(mediaRequest, oU.SecProfile)
        End If
    End Function

    ''' <summary>
    ''' Adds the media described by mediaInfo under the user's security profile. Nothing is
    ''' returned, even when the user check fails.
    ''' </summary>
    <BoardMasterIgnoreMethod()>
    Public Shared Sub CPS_AddMedia(mediaInfo As MediaFileInfo)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            BoardCapsuleManager.BoardCapsuleManager.AddMedia(mediaInfo, oU.SecProfile)
        End If
    End Sub

    ''' <summary>
    ''' Deletes media mediaGuid from path, with an Advanced licence.
    ''' </summary>
    Public Shared Sub CPS_DeleteMedia(Request As ClientRequest, path As String, mediaGuid As Guid)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.DeleteMedia(path, mediaGuid, oU.SecProfile)
        End If
    End Sub

    ''' <summary>
    ''' Before the capsule loads, the user's oLays dictionary is emptied and SelLast is replaced
    ''' with a new empty dictionary, each under its own lock object, so no entries from an earlier
    ''' capsule carry over. Any exception from this reset is swallowed and the load still runs.
    ''' </summary>
    <BoardMasterIgnoreMethod()>
    Public Shared Function CPS_GetCapsule(fileRequest As CapsuleFileRequest) As CapsuleFileInfo
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Try
                ' The two lock objects are held one at a time, never nested.
                SyncLock oU.SLK_oLays
                    oU.oLays.Clear()
                End SyncLock
                SyncLock oU.SLK_SelB
                    ' A fresh dictionary replaces SelLast rather than calling Clear(), so any
                    ' other reference to the old dictionary keeps its content.
                    oU.SelLast = New Dictionary(Of String, clsSelPark)()
                End SyncLock
            Catch ex As Exception
            End Try
            Return BoardCapsuleManager.BoardCapsuleManager.GetCapsule(fileRequest, oU.SecProfile)
        End If
    End Function

    ''' <summary>
    ''' Resets only the cached state for this screen's CachingId: its oLays entry is cleared in
    ''' place and its SelLast entry is replaced by a new clsSelPark, leaving other screens' entries
    ''' untouched. Keys not present are skipped, so no new entries are created. Reset failures are
    ''' swallowed, as in CPS_GetCapsule.
    ''' </summary>
    <BoardMasterIgnoreMethod()>
    Public Shared Function CPS_GetScreen(ByVal fileRequest As ScreenFileRequest) As ScreenFileInfo
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Try
                SyncLock oU.SLK_oLays
                    If oU.oLays.ContainsKey(fileRequest.CachingId) Then
                        ' Clear() is called on the stored value, so the key stays in oLays with an
                        ' emptied value.
                        oU.oLays(fileRequest.CachingId).Clear()
                    End If
                End SyncLock
                SyncLock oU.SLK_SelB
                    If oU.SelLast.ContainsKey(fileRequest.CachingId) Then
                        oU.SelLast(fileRequest.CachingId) = New clsSelPark()
                    End If
                End SyncLock
            Catch ex As Exception
            End Try
            Return BoardCapsuleManager.BoardCapsuleManager.GetScreen(fileRequest, oU.SecProfile)

        End If
    End Function

    ''' <summary>
    ''' Saves the whole capsule under the user's profile, with an Advanced licence. The log entry
    ''' records capsuleFile.CapsulePath.
    ''' </summary>
    <BoardMasterIgnoreMethod()>
    <SoftKill>
    Public Shared Sub CPS_SaveCapsule(ByVal capsuleFile As CapsuleFileInfo)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.SaveCapsule(capsuleFile, oU.SecProfile)
            If DB10params.CpsModificationLogEvents Then
                BoardUtilities.BoardAsyncLogger.Log(pathBASE + "\Dataset\Log\CapsuleModification.log", _
                                                    "Capsule Modified" + vbTab + _
                                                    "Capsule Path: " + capsuleFile.CapsulePath + vbTab + _
                                                    "User: " + oU.UserName + vbTab + _
                                                    " Action date: " + Date.Now.ToString, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The log call here passes its parts as a string array rather than one tab-joined string with
    ''' a False flag. The first part names the folder of SubPath: for SubPath "Images\logo.png" it
    ''' reads "Capsule Content Modified (Images)".
    ''' </summary>
    <BoardMasterIgnoreMethod()>
    Public Shared Sub CPS_SaveCapsuleContent(capsuleFile As CapsuleContentFileInfo)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.SaveCapsuleContent(capsuleFile, oU.SecProfile)
            If DB10params.CpsModificationLogEvents Then
                BoardUtilities.BoardAsyncLogger.Log(pathBASE + "\Dataset\Log\CapsuleModification.log", New String() { _
                                                    "Capsule Content Modified (" + System.IO.Path.GetDirectoryName(capsuleFile.SubPath) + ")", _
                                                    "Capsule Path: " + capsuleFile.CapsulePath, _
                                                    "User: " + oU.UserName, _
                                                    " Action date: " + Date.Now.ToString})
            End If
        End If
    End Sub

    ''' <summary>
    ''' The only read method in the class with an explicit Else that returns Nothing, which has the
    ''' same effect as the implicit fall-through in the others.
    ''' </summary>
    <BoardMasterIgnoreMethod()>
    Public Shared Function CPS_GetCapsuleContent(fileRequest As CapsuleContentRequest) As CapsuleContentFileInfo
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Return BoardCapsuleManager.BoardCapsuleManager.GetCapsuleContent(fileRequest, oU.SecProfile)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Applies the list of database renames inside capsulePath. The log entry records only the
    ''' capsule path and the user, not the individual names in NewDbNames.
    ''' </summary>
    Public Shared Sub CPS_DbRename(Request As ClientRequest, capsulePath As String, NewDbNames As List(Of BoardCapsuleManager.RenameDatabaseName))
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.RenameCapsuleDatabases(capsulePath, NewDbNames, oU.SecProfile)
            If DB10params.CpsModificationLogEvents Then
                BoardUtilities.BoardAsyncLogger.Log(pathBASE + "\Dataset\Log\CapsuleModification.log", _
                                                    "Db Renamed" + vbTab + _
                                                    "Capsule Path: " + capsulePath + vbTab + _
                                                    "User: " + oU.UserName + vbTab + _
                                                    " Action date: " + Date.Now.ToString, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves one screen, with an Advanced licence. The log entry records the capsule path and the
    ''' screen guid.
    ''' </summary>
    <BoardMasterIgnoreMethod()>
    <SoftKill>
    Public Shared Sub CPS_SaveScreen(screenFile As ScreenFileInfo)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.SaveScreen(screenFile, oU.SecProfile)
            If DB10params.CpsModificationLogEvents Then
                BoardUtilities.BoardAsyncLogger.Log(pathBASE + "\Dataset\Log\CapsuleModification.log", _
                                                    "Screen Modified" + vbTab + _
                                                    "Capsule Path: " + screenFile.CapsulePath + vbTab + _
                                                    "Screen Id: " + screenFile.ScreenGuid.ToString + vbTab + _
                                                    "User: " + oU.UserName + vbTab + _
                                                    " Action date: " + Date.Now.ToString, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the capsule file through DownloadCapsuleFile under the user's profile, with no
    ''' licence check, or Nothing when unauthorized.
    ''' </summary>
    <BoardMasterIgnoreMethod()>
    Public Shared Function CPS_DownloadCapsuleFile(ByVal fileRequest As CapsuleFileRequest) As CapsuleFileInfo
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Return BoardCapsuleManager.BoardCapsuleManager.DownloadCapsuleFile(fileRequest, oU.SecProfile)
        End If
    End Function

    ''' <summary>
    ''' Uploads a capsule file through UploadCapsuleFile under the user's profile, after an Advanced
    ''' licence check.
    ''' </summary>
    <BoardMasterIgnoreMethod()>
    <SoftKill>
    Public Shared Sub CPS_UploadCapsuleFile(ByVal capsuleFile As CapsuleFileInfo)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, Security.LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.UploadCapsuleFile(capsuleFile, oU.SecProfile)
        End If
    End Sub

    ''' <summary>
    ''' Hands the DummyStreamInfo to ConsumeStream after an Advanced licence check. Neither the
    ''' user's profile nor the user's name is passed.
    ''' </summary>
    <BoardMasterIgnoreMethod()>
    <SoftKill>
    Public Shared Sub CPS_NetworkBenchmark(ByVal capsuleFile As DummyStreamInfo)
        Dim oU As oUsrType
        Dim PreStreamStatus As InnedModeEnum
        oU = Nothing
        PreStreamStatus = Z_Users.PreStreamIN(oU)
        If PreStreamStatus = InnedModeEnum.Authorized Then
            Z_Users.LicenseLevelCheck(oU, LicenseType.Advanced)
            BoardCapsuleManager.BoardCapsuleManager.ConsumeStream(capsuleFile)
        End If
    End Sub

#Region "Localization"
    ''' <summary>
    ''' Saves WordsList into the localization folder, which is pathBASE followed by
    ''' LocalizationPath: for pathBASE X that is X\Dataset\Localization.
    ''' </summary>
    <BoardMasterIgnoreMethod()>
    Public Shared Sub CPS_SaveGlobalizationStrings(WordsList As List(Of String))
        CapsuleGlobalizationUtils.SaveGlobalizationStrings(WordsList, pathBASE + LocalizationPath)
    End Sub

    ''' <summary>
    ''' Returns the dictionary for Request.Language, handing over Request.LastUpdateDateTime
    ''' together with the localization folder.
    ''' </summary>
    <BoardMasterIgnoreMethod()>
    Public Shared Function CPS_GetGlobalizationDictionary(ByVal Request As GlobalizationDictionaryRequest) As GlobalizationDictionaryFileInfo
        Return CapsuleGlobalizationUtils.GetGlobalizationDictionary(Request.Language, Request.LastUpdateDateTime, pathBASE + LocalizationPath)
    End Function

    ''' <summary>
    ''' Deletes the localization data for lang in the localization folder after the user check.
    ''' </summary>
    Public Shared Sub CPS_DeleteGlobalizationFile(ByVal Request As ClientRequest, lang As String)
        Dim oU As oUsrType
        oU = Nothing
        If Z_Users.PreStreamIN(oU) = InnedModeEnum.Authorized Then
            CapsuleGlobalizationUtils.Delete(lang, pathBASE + LocalizationPath)
        End If
    End Sub

    ''' <summary>
    ''' Lists the files in the localization folder. lang is not passed on, so the result depends
    ''' only on that folder.
    ''' </summary>
    Public Shared Function CPS_GlobalizationGetAvailableFiles(ByVal Request As ClientRequest, lang As String) As List(Of String)
        Return CapsuleGlobalizationUtils.GetAvailableFiles(pathBASE + LocalizationPath)
    End Function

    ''' <summary>
    ''' Uses the SaveGlobalizationStrings overload that also takes the request, the language, the
    ''' client's last update time and a list of string pairs. The simpler overload used by
    ''' CPS_SaveGlobalizationStrings takes only WordsList and the folder.
    ''' </summary>
    Public Shared Sub CPS_UpdateGlobalizationStrings(ByVal Request As ClientRequest, language As String, lastUpdateDateTime As DateTime, wordsList As List(Of BoardUtilities.TypedPair(Of String, String)))
        Dim oU As oUsrType
        oU = Nothing
        If Z_Users.PreStreamIN(oU) = InnedModeEnum.Authorized Then
            CapsuleGlobalizationUtils.SaveGlobalizationStrings(Request, language, lastUpdateDateTime, wordsList, pathBASE + LocalizationPath)
        End If
    End Sub


#End Region

    ''' <summary>
    ''' Starts with a backslash because every use appends it directly after pathBASE, the same way
    ''' the log and Job paths are built.
    ''' </summary>
    Public Const LocalizationPath As String = "\Dataset\Localization"

End Class
