Imports System.IO
Imports Newtonsoft.Json.Linq

Namespace Global.BoardProcedureRunner

    ''' <summary>
    ''' The procedure store of running procedures: check points (the saved context of a procedure
    ''' that is running), frozen procedures (the context of a procedure that failed, kept with a
    ''' report until it is run again or dropped) and the locks on database procedures and database
    ''' managers. Contexts are kept per user under &lt;base&gt;\Users\Procedures\&lt;user&gt;; the
    ''' failure reports go to &lt;base&gt;\Dataset\Log\FailedProcedures.log. The steps of a procedure
    ''' are run by the engine; this store keeps where each one is.
    ''' </summary>
    Public NotInheritable Class BoardProcedureRunner

        Private Shared ReadOnly FilesLock As New Object
        Private Shared ReadOnly Locks As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Private Sub New()
        End Sub

#Region "Files"

        Private Shared ReadOnly Property BasePath As String
            Get
                Return Global.BoardCapsuleManager.BoardCapsuleManager.BasePath
            End Get
        End Property

        Private Shared Function UserFolder(ByVal UserName As String, ByVal Kind As String) As String
            Dim folder As String = Global.BoardCapsuleManager.BoardCapsuleManager.NativePath(
                BasePath & "\Users\Procedures\" & Global.BoardCapsuleManager.BoardCapsuleManager.SafeFileName(UserName) & "\" & Kind)
            Directory.CreateDirectory(folder)
            Return folder
        End Function

        ''' <summary>The file name of a context id: a Guid in its usual form, any other id made fit for a file name.</summary>
        Private Shared Function IdFileName(ByVal ID As String) As String
            Dim g As Guid
            If Guid.TryParse(ID, g) Then Return g.ToString & ".ctx"
            Return Global.BoardCapsuleManager.BoardCapsuleManager.SafeFileName(ID) & ".ctx"
        End Function

        Private Shared Function CheckpointFile(ByVal ID As String, ByVal UserName As String) As String
            Return Path.Combine(UserFolder(UserName, "Checkpoints"), IdFileName(ID))
        End Function

        Private Shared Function FrozenFile(ByVal ContextID As Guid, ByVal UserName As String) As String
            Return Path.Combine(UserFolder(UserName, "Frozen"), IdFileName(ContextID.ToString))
        End Function

        Private Shared ReadOnly IdNames As String() = {"ID", "ContextID", "ProcedureContextID", "Guid"}

        ''' <summary>
        ''' The id a procedure context carries: an ID (or ContextID, ProcedureContextID, Guid)
        ''' attribute or element of its XML root, or a property of that name in a JSON context.
        ''' </summary>
        Friend Shared Function ContextId(ByVal Context As String) As String
            If String.IsNullOrWhiteSpace(Context) Then Throw New ArgumentException("Empty procedure context.", "Context")
            Dim text As String = Context.Trim
            If text.StartsWith("<") Then
                Dim root As XElement = XDocument.Parse(text).Root
                For Each name As String In IdNames
                    Dim attr As XAttribute = root.Attributes.FirstOrDefault(Function(a) String.Equals(a.Name.LocalName, name, StringComparison.OrdinalIgnoreCase))
                    If attr IsNot Nothing AndAlso attr.Value <> String.Empty Then Return attr.Value
                    Dim el As XElement = root.Elements.FirstOrDefault(Function(e) String.Equals(e.Name.LocalName, name, StringComparison.OrdinalIgnoreCase))
                    If el IsNot Nothing AndAlso el.Value <> String.Empty Then Return el.Value
                Next
            ElseIf text.StartsWith("{") Then
                Dim obj As JObject = JObject.Parse(text)
                For Each name As String In IdNames
                    Dim token As JToken = obj.GetValue(name, StringComparison.OrdinalIgnoreCase)
                    If token IsNot Nothing AndAlso token.ToString <> String.Empty Then Return token.ToString
                Next
            End If
            Throw New ArgumentException("The procedure context carries no ID.", "Context")
        End Function

#End Region

#Region "Check points"

        ''' <summary>Saves the context of a running procedure, under the id it carries.</summary>
        Public Shared Sub UpdateCheckpoint(ByVal Context As String, ByVal UserName As String)
            Dim file As String = CheckpointFile(ContextId(Context), UserName)
            SyncLock FilesLock
                IO.File.WriteAllText(file, Context)
            End SyncLock
        End Sub

        ''' <summary>The saved context, or Nothing when there is none.</summary>
        Public Shared Function GetCheckpoint(ByVal ID As String, ByVal UserName As String) As String
            Dim file As String = CheckpointFile(ID, UserName)
            SyncLock FilesLock
                If Not IO.File.Exists(file) Then Return Nothing
                Return IO.File.ReadAllText(file)
            End SyncLock
        End Function

        Public Shared Sub DeleteCheckpoint(ByVal ID As String, ByVal UserName As String)
            Dim file As String = CheckpointFile(ID, UserName)
            SyncLock FilesLock
                If IO.File.Exists(file) Then IO.File.Delete(file)
            End SyncLock
        End Sub

#End Region

#Region "Failed and frozen procedures"

        ''' <summary>
        ''' Records that a procedure failed: its check point becomes a frozen procedure, and a line
        ''' with the procedure, user, last edit, last action and comment goes to the failure log.
        ''' </summary>
        Public Shared Sub ProcessFailedProcedure(ByVal ContextID As Guid, ByVal ProcedureName As String, ByVal UserName As String,
                                                 ByVal LastEdit As String, ByVal LastAction As String, ByVal Comment As String)
            Dim checkpoint As String = CheckpointFile(ContextID.ToString, UserName)
            Dim frozen As String = FrozenFile(ContextID, UserName)
            Dim logFolder As String = Global.BoardCapsuleManager.BoardCapsuleManager.NativePath(BasePath & "\Dataset\Log")
            SyncLock FilesLock
                If IO.File.Exists(checkpoint) Then
                    If IO.File.Exists(frozen) Then IO.File.Delete(frozen)
                    IO.File.Move(checkpoint, frozen)
                End If
                Directory.CreateDirectory(logFolder)
                IO.File.AppendAllText(Path.Combine(logFolder, "FailedProcedures.log"),
                                      "Procedure Failed" & vbTab &
                                      "Context: " & ContextID.ToString & vbTab &
                                      "Procedure Name: " & ProcedureName & vbTab &
                                      "User: " & UserName & vbTab &
                                      "Last Edit: " & LastEdit & vbTab &
                                      "Last Action: " & LastAction & vbTab &
                                      "Comment: " & Comment & vbTab &
                                      "Frozen: " & IO.File.Exists(frozen).ToString & vbTab &
                                      " Action date: " & Date.Now.ToString & Environment.NewLine)
            End SyncLock
        End Sub

        ''' <summary>The frozen context, or Nothing when there is none.</summary>
        Public Shared Function GetFrozenProcedure(ByVal ProcedureContextGuid As Guid, ByVal UserName As String) As String
            Dim file As String = FrozenFile(ProcedureContextGuid, UserName)
            SyncLock FilesLock
                If Not IO.File.Exists(file) Then Return Nothing
                Return IO.File.ReadAllText(file)
            End SyncLock
        End Function

        Public Shared Sub DeleteFrozenProcedure(ByVal ProcedureContextGuid As Guid, ByVal UserName As String)
            Dim file As String = FrozenFile(ProcedureContextGuid, UserName)
            SyncLock FilesLock
                If IO.File.Exists(file) Then IO.File.Delete(file)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Puts a frozen procedure back to run: its context becomes the user's check point again,
        ''' from which the procedure goes on; the frozen copy is dropped unless KeepFrozen.
        ''' </summary>
        Public Shared Sub RunFrozenProcedure(ByVal ProcedureContext As String, ByVal UserName As String,
                                             ByVal SecProfile As Global.BoardSharedStructures.Security.BoardSecurityProfile, ByVal KeepFrozen As Boolean)
            Dim id As String = ContextId(ProcedureContext)
            Dim checkpoint As String = CheckpointFile(id, UserName)
            Dim frozen As String = Path.Combine(UserFolder(UserName, "Frozen"), IdFileName(id))
            SyncLock FilesLock
                IO.File.WriteAllText(checkpoint, ProcedureContext)
                If Not KeepFrozen AndAlso IO.File.Exists(frozen) Then IO.File.Delete(frozen)
            End SyncLock
        End Sub

#End Region

#Region "Locks"

        Private Shared Sub TakeLock(ByVal Key As String, ByVal What As String, ByVal UserName As String)
            SyncLock Locks
                Dim holder As String = Nothing
                If Locks.TryGetValue(Key, holder) AndAlso Not String.Equals(holder, UserName, StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidOperationException(What & " is locked by " & holder & ".")
                End If
                Locks(Key) = UserName
            End SyncLock
        End Sub

        Private Shared Sub ReleaseLock(ByVal Key As String, ByVal UserName As String)
            SyncLock Locks
                Dim holder As String = Nothing
                If Locks.TryGetValue(Key, holder) AndAlso String.Equals(holder, UserName, StringComparison.OrdinalIgnoreCase) Then Locks.Remove(Key)
            End SyncLock
        End Sub

        Private Shared Function DatabaseKey(ByVal DatabaseName As String, ByVal Extension As String) As String
            If DatabaseName.EndsWith(Extension, StringComparison.OrdinalIgnoreCase) Then Return DatabaseName
            Return DatabaseName & Extension
        End Function

        ''' <summary>Locks a database procedure for editing by UserName; refused while another user holds it.</summary>
        Public Shared Sub LockDatabaseProcedure(ByVal DatabaseName As String, ByVal Extension As String, ByVal ProcedureName As String, ByVal UserName As String)
            TakeLock("P|" & DatabaseKey(DatabaseName, Extension) & "|" & ProcedureName, "The procedure " & ProcedureName, UserName)
        End Sub

        Public Shared Sub UnlockDatabaseProcedure(ByVal DatabaseName As String, ByVal Extension As String, ByVal ProcedureName As String, ByVal UserName As String)
            ReleaseLock("P|" & DatabaseKey(DatabaseName, Extension) & "|" & ProcedureName, UserName)
        End Sub

        ''' <summary>Locks a database's manager of the given kind for UserName; refused while another user holds it.</summary>
        Public Shared Sub LockDatabaseManager(ByVal DatabaseName As String, ByVal UserName As String, ByVal LockType As Global.BoardSharedStructures.DbManagerLockType)
            TakeLock("M|" & DatabaseName & "|" & LockType.ToString, "The database manager of " & DatabaseName, UserName)
        End Sub

        Public Shared Sub UnlockDatabaseManager(ByVal DatabaseName As String, ByVal UserName As String, ByVal LockType As Global.BoardSharedStructures.DbManagerLockType)
            ReleaseLock("M|" & DatabaseName & "|" & LockType.ToString, UserName)
        End Sub

#End Region

    End Class

End Namespace
