' Stores each presentation as serialized files in its own folder under the Board folder and checks
' the caller's rights to that presentation before every read or write. Each public method takes
' the shared lock; reads then call Demand for view rights and writes for edit rights, except that
' creating a new presentation needs no right. GetAvailablePresentations lists the folders and
' filters them through the same Allowed check. Rights come from Info.dat (owner) and Roles.dat,
' read fresh on each call, so changes apply to the next request. Scenarios are plain files beside
' the model, handed out and taken in as streams.
Imports System.IO
Imports BoardSharedStructures.Security

Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' Serialized into Info.dat; Owner is the field Allowed compares first.
    ''' </summary>
    <Serializable()>
    Public Class PresentationInfo
        ''' <summary>
        ''' Guid.Empty on save means a new presentation and gets a fresh Guid; the Guid's "N" text
        ''' names the folder.
        ''' </summary>
        Public Id As Guid
        Public Name As String
        Public Description As String
        ''' <summary>
        ''' Taken from the caller when a new presentation has none, and restored from the stored
        ''' file on every update, so SavePresentationInfo never changes it.
        ''' </summary>
        Public Owner As String
        ''' <summary>
        ''' Overwritten with the server's local time on every SavePresentationInfo.
        ''' </summary>
        Public LastModified As Date
    End Class

    ''' <summary>The content of a presentation, as the client sends it.</summary>
    <Serializable()>
    Public Class PresentationModel
        ''' <summary>
        ''' Opaque to this class: kept inside Model.dat and returned unchanged.
        ''' </summary>
        Public Content As Byte()
    End Class

    ''' <summary>
    ''' Keeps presentations as files under Dataset\Presentations\&lt;id&gt;\ of the Board folder:
    ''' Info.dat, Model.dat, Roles.dat and Scenarios\&lt;scenario id&gt;.dat. A presentation with
    ''' no roles is open to everyone; otherwise its owner and the users its roles name may see it,
    ''' and the owner and roles with CanEdit may change it.
    ''' </summary>
    Public Class PresentationManager
        ''' <summary>
        ''' One lock for all presentations, so a Demand and the file work after it never interleave
        ''' with another call of this class, even on a different presentation.
        ''' </summary>
        Private Shared ReadOnly _lock As New Object

        Private Shared Function Folder(ByVal PresentationId As Guid) As String
            ' "N" gives 32 hex digits without hyphens; Guid.TryParse in GetAvailablePresentations
            ' accepts that form when reading folder names back.
            Return Path.Combine(ServerSettings.Default.BoardFolder(), "Dataset", "Presentations", PresentationId.ToString("N"))
        End Function

        Private Shared Function FileIn(ByVal PresentationId As Guid, ByVal Name As String) As String
            Return Path.Combine(Folder(PresentationId), Name)
        End Function

        Private Shared Function ReadInfo(ByVal PresentationId As Guid) As PresentationInfo
            Return DataFiles.ReadObject(Of PresentationInfo)(FileIn(PresentationId, "Info.dat"))
        End Function

        Private Shared Function ReadRoles(ByVal PresentationId As Guid) As List(Of PresentationSecurityRole)
            Dim roles = DataFiles.ReadObject(Of List(Of PresentationSecurityRole))(FileIn(PresentationId, "Roles.dat"))
            ' When ReadObject gives Nothing an empty list is returned, which Allowed treats as
            ' open to everyone.
            If roles Is Nothing Then roles = New List(Of PresentationSecurityRole)
            Return roles
        End Function

        Private Shared Function SameUser(ByVal a As String, ByVal b As String) As Boolean
            ' Ordinal and case-insensitive, so "Alice" and "ALICE" are the same user; two Nothing
            ' values also compare equal.
            Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Checked in order: owner, then no roles means open, then a role naming the user. For
        ''' editing that role must also have CanEdit. Example: roles = {bob, CanEdit False}: bob may
        ''' view but not edit, carol may do neither, the owner both.
        ''' </summary>
        Private Shared Function Allowed(ByVal info As PresentationInfo, ByVal roles As List(Of PresentationSecurityRole), ByVal UserName As String, ByVal Edit As Boolean) As Boolean
            If info IsNot Nothing AndAlso SameUser(info.Owner, UserName) Then Return True
            If roles.Count = 0 Then Return True
            Return roles.Any(Function(r) SameUser(r.UserName, UserName) AndAlso (Not Edit OrElse r.CanEdit))
        End Function

        ''' <summary>
        ''' Without Info.dat there is no owner to match, so access rests on the roles alone. The
        ''' thrown exception carries the user name.
        ''' </summary>
        Private Shared Sub Demand(ByVal PresentationId As Guid, ByVal UserName As String, ByVal Edit As Boolean)
            If Not Allowed(ReadInfo(PresentationId), ReadRoles(PresentationId), UserName, Edit) Then
                Dim ex As New BoardSecurityException("No access to presentation " & PresentationId.ToString, BoardErrorCodes.CLIENT_USER_PERMISSION_DENIED)
                ex.Username = UserName
                Throw ex
            End If
        End Sub

        ''' <summary>The presentations that the role's user may see (or edit, when CanEdit); all of them for Nothing.</summary>
        Public Shared Function GetAvailablePresentations(ByVal RequiredSecurity As PresentationSecurityRole) As List(Of PresentationInfo)
            Dim ret As New List(Of PresentationInfo)
            Dim root As String = Path.Combine(ServerSettings.Default.BoardFolder(), "Dataset", "Presentations")
            ' No presentation saved yet gives an empty list.
            If Not Directory.Exists(root) Then Return ret
            SyncLock _lock
                For Each presentationDir As String In Directory.GetDirectories(root)
                    Dim id As Guid
                    ' Folders whose names are not GUIDs, or without readable info, are skipped.
                    If Not Guid.TryParse(Path.GetFileName(presentationDir), id) Then Continue For
                    Dim info = ReadInfo(id)
                    If info Is Nothing Then Continue For
                    ' Nothing means no filtering; otherwise the role's CanEdit chooses the edit or
                    ' view check.
                    If RequiredSecurity Is Nothing OrElse Allowed(info, ReadRoles(id), RequiredSecurity.UserName, RequiredSecurity.CanEdit) Then ret.Add(info)
                Next
            End SyncLock
            ' Sorted by name after the lock is released.
            Return ret.OrderBy(Function(i) i.Name).ToList()
        End Function

        Public Shared Function GetPresentationInfo(ByVal UserName As String, ByVal PresentationId As Guid) As PresentationInfo
            SyncLock _lock
                Demand(PresentationId, UserName, False)
                Return ReadInfo(PresentationId)
            End SyncLock
        End Function

        Public Shared Function GetPresentationSecurityRoles(ByVal UserName As String, ByVal PresentationId As Guid) As List(Of PresentationSecurityRole)
            SyncLock _lock
                Demand(PresentationId, UserName, False)
                Return ReadRoles(PresentationId)
            End SyncLock
        End Function

        Public Shared Function GetPresentationModel(ByVal UserName As String, ByVal PresentationId As Guid) As PresentationModel
            SyncLock _lock
                Demand(PresentationId, UserName, False)
                Return DataFiles.ReadObject(Of PresentationModel)(FileIn(PresentationId, "Model.dat"))
            End SyncLock
        End Function

        ''' <summary>Creates or updates a presentation's info; a new presentation belongs to the caller.</summary>
        Public Shared Sub SavePresentationInfo(ByVal UserName As String, ByVal Info As PresentationInfo)
            If Info Is Nothing Then Throw New ArgumentNullException(NameOf(Info))
            SyncLock _lock
                ' A fresh Guid leaves ReadInfo with nothing to find, so the new branch below is
                ' taken.
                If Info.Id = Guid.Empty Then Info.Id = Guid.NewGuid()
                Dim old = ReadInfo(Info.Id)
                ' Creating needs no right; updating needs edit rights and keeps the stored owner.
                If old Is Nothing Then
                    If String.IsNullOrEmpty(Info.Owner) Then Info.Owner = UserName
                Else
                    Demand(Info.Id, UserName, True)
                    Info.Owner = old.Owner
                End If
                Info.LastModified = Date.Now
                ModelFiles.Save(Info, FileIn(Info.Id, "Info.dat"))
            End SyncLock
        End Sub

        Public Shared Sub SavePresentationSecurityRoles(ByVal UserName As String, ByVal PresentationId As Guid, ByVal Roles As List(Of PresentationSecurityRole))
            SyncLock _lock
                Demand(PresentationId, UserName, True)
                ' Nothing is saved as an empty list, which opens the presentation to everyone.
                ModelFiles.Save(If(Roles, New List(Of PresentationSecurityRole)), FileIn(PresentationId, "Roles.dat"))
            End SyncLock
        End Sub

        Public Shared Sub SavePresentationModel(ByVal UserName As String, ByVal PresentationId As Guid, ByVal Model As PresentationModel)
            SyncLock _lock
                Demand(PresentationId, UserName, True)
                ' Nothing is stored as a model whose Content is Nothing.
                ModelFiles.Save(If(Model, New PresentationModel), FileIn(PresentationId, "Model.dat"))
            End SyncLock
        End Sub

        Public Shared Sub DeletePresentation(ByVal UserName As String, ByVal PresentationId As Guid)
            SyncLock _lock
                Demand(PresentationId, UserName, True)
                ' Recursive, so info, model, roles and every scenario go together.
                If Directory.Exists(Folder(PresentationId)) Then Directory.Delete(Folder(PresentationId), True)
            End SyncLock
        End Sub

        Private Shared Function ScenarioFile(ByVal PresentationId As Guid, ByVal ScenarioId As Guid) As String
            ' Scenarios\<scenario id in "N" form>.dat inside the presentation folder.
            Return Path.Combine(Folder(PresentationId), "Scenarios", ScenarioId.ToString("N") & ".dat")
        End Function

        ''' <summary>The scenario's content as a stream the caller closes, or Nothing when there is none.</summary>
        Public Shared Function GetScenario(ByVal UserName As String, ByVal Request As ScenarioRequest) As ScenarioFileInfo
            SyncLock _lock
                Demand(Request.PresentationId, UserName, False)
                Dim file As String = ScenarioFile(Request.PresentationId, Request.ScenarioId)
                ' No file gives Nothing rather than an empty stream.
                If Not IO.File.Exists(file) Then Return Nothing
                ' The stream outlives the lock, so the caller must dispose it; FileShare.Read lets
                ' other readers open the file meanwhile, but a SaveScenario on it fails until it
                ' is closed.
                Return New ScenarioFileInfo With {.PresentationId = Request.PresentationId, .ScenarioId = Request.ScenarioId,
                                                  .Stream = New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read)}
            End SyncLock
        End Function

        Public Shared Sub SaveScenario(ByVal UserName As String, ByVal Scenario As ScenarioFileInfo)
            SyncLock _lock
                Demand(Scenario.PresentationId, UserName, True)
                ' The new id is written into the caller's object, which is how the caller learns
                ' it.
                If Scenario.ScenarioId = Guid.Empty Then Scenario.ScenarioId = Guid.NewGuid()
                Dim file As String = ScenarioFile(Scenario.PresentationId, Scenario.ScenarioId)
                ' Creates the Scenarios folder on first use; does nothing when it exists.
                Directory.CreateDirectory(Path.GetDirectoryName(file))
                ' FileMode.Create truncates an existing scenario; copying starts at the source
                ' stream's current position, and a Nothing stream leaves an empty file.
                Using out As New FileStream(file, FileMode.Create, FileAccess.Write)
                    If Scenario.Stream IsNot Nothing Then Scenario.Stream.CopyTo(out)
                End Using
            End SyncLock
        End Sub

        Public Shared Sub DeleteScenario(ByVal UserName As String, ByVal PresentationId As Guid, ByVal ScenarioId As Guid)
            SyncLock _lock
                Demand(PresentationId, UserName, True)
                Dim file As String = ScenarioFile(PresentationId, ScenarioId)
                ' Once edit rights pass, deleting a missing scenario does nothing.
                If IO.File.Exists(file) Then IO.File.Delete(file)
            End SyncLock
        End Sub
    End Class

End Namespace
