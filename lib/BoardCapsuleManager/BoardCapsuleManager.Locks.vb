' Keeps edit locks on whole capsules, on screens and on capsule procedures in one shared
' dictionary, guarded by SyncLock on that dictionary. Every key has the form kind|relative capsule
' path|id, so the key of a part also locates the key of its capsule. A lock is re-entrant for its
' owner, with user names compared ignoring case, and other users are refused until the owner
' releases it. Part locks also refuse a client whose copy is older than the last save, so callers
' must pass the time the client opened the item. The locks live only in memory and are gone when
' the process ends.
Namespace Global.BoardCapsuleManager

    ' Locks on capsules, screens and capsule procedures: kept in memory while the server runs.
    ' A lock belongs to one user; that user may take it again, others are refused until it is
    ' released.
    Partial Public NotInheritable Class BoardCapsuleManager

        Private Class LockHolder
            Public UserName As String
            Public Since As DateTime
            Public Description As String
        End Class

        ''' <summary>
        ''' Keys ignore case, so capsule paths that differ only in case share a lock.
        ''' </summary>
        Private Shared ReadOnly Locks As New Dictionary(Of String, LockHolder)(StringComparer.OrdinalIgnoreCase)

        Private Shared Function LockKey(ByVal Kind As String, ByVal CapsulePath As String, ByVal Id As String) As String
            ' For example, "S" with "Sales/Budget.cpsx" gives "S|Sales\Budget.cpsx|<guid>".
            ' RelativePath turns full and relative paths, and either slash, into one key, and it
            ' throws on "..".
            Return Kind & "|" & RelativePath(CapsulePath) & "|" & Id
        End Function

        ''' <summary>The user holding Key, when it is not UserName; Nothing otherwise.</summary>
        Private Shared Function OtherHolder(ByVal Key As String, ByVal UserName As String) As LockHolder
            Dim holder As LockHolder = Nothing
            ' Returns Nothing both when there is no lock and when UserName holds it; callers use
            ' ContainsKey to tell the two apart.
            If Locks.TryGetValue(Key, holder) AndAlso Not String.Equals(holder.UserName, UserName, StringComparison.OrdinalIgnoreCase) Then Return holder
            Return Nothing
        End Function

        Private Shared Function LockedBy(ByVal What As String, ByVal Holder As LockHolder) As Exception
            Return New InvalidOperationException(What & " is locked by " & Holder.UserName & " since " & FormatTime(Holder.Since) & ".")
        End Function

        Private Shared Sub Release(ByVal Key As String, ByVal UserName As String)
            SyncLock Locks
                ' Removes the lock when the caller holds it or when nobody does. Another user's
                ' lock stays in place and no error is raised.
                If OtherHolder(Key, UserName) Is Nothing Then Locks.Remove(Key)
            End SyncLock
        End Sub

        ''' <summary>Locks the capsule for UserName: 1 when the user holds the lock, 0 when another user does.</summary>
        Public Shared Function LockCapsule(ByVal path As String, ByVal UserName As String) As Integer
            ' With a Nothing profile, CheckFolder returns at once, so this only requires that the
            ' capsule exists.
            ExistingCapsuleFile(path, Nothing)
            Dim key As String = LockKey("C", path, String.Empty)
            SyncLock Locks
                If OtherHolder(key, UserName) IsNot Nothing Then Return 0
                ' When the user takes the lock again, the original Since time is kept.
                If Not Locks.ContainsKey(key) Then Locks(key) = New LockHolder With {.UserName = UserName, .Since = DateTime.Now}
                Return 1
            End SyncLock
        End Function

        Public Shared Sub UnlockCapsule(ByVal path As String, ByVal UserName As String)
            Release(LockKey("C", path, String.Empty), UserName)
        End Sub

        ''' <summary>
        ''' Locks one part of a capsule for UserName. Refused when another user holds the part or the
        ''' whole capsule, and when the part was saved after the client opened it.
        ''' </summary>
        Private Shared Sub LockPart(ByVal Key As String, ByVal What As String, ByVal path As String, ByVal UserName As String, ByVal Description As String, ByVal SavedAfterOpening As Boolean)
            SyncLock Locks
                ' The capsule lock is checked before the part lock, so the error names the capsule
                ' when both are held.
                Dim holder As LockHolder = OtherHolder(LockKey("C", path, String.Empty), UserName)
                If holder IsNot Nothing Then Throw LockedBy("The capsule", holder)
                holder = OtherHolder(Key, UserName)
                If holder IsNot Nothing Then Throw LockedBy(What, holder)
                ' Checked after ownership, so even the lock's own holder is refused while holding
                ' a copy that is out of date.
                If SavedAfterOpening Then Throw New InvalidOperationException(What & " was saved after it was opened: open it again.")
                If Not Locks.ContainsKey(Key) Then Locks(Key) = New LockHolder With {.UserName = UserName, .Since = DateTime.Now, .Description = Description}
            End SyncLock
        End Sub

        Public Shared Sub LockScreen(ByVal path As String, ByVal ScreenID As Guid, ByVal UserName As String, ByVal clientOpenedTime As DateTime)
            ' Reads the zip entry before LockPart takes the dictionary lock.
            Dim newer As Boolean = ScreenSavedAfter(path, ScreenID, clientOpenedTime)
            LockPart(LockKey("S", path, ScreenID.ToString), "The screen", path, UserName, Nothing, newer)
        End Sub

        Public Shared Sub UnlockScreen(ByVal path As String, ByVal ScreenID As Guid, ByVal UserName As String)
            Release(LockKey("S", path, ScreenID.ToString), UserName)
        End Sub

        Public Shared Sub LockCapsuleProcedure(ByVal path As String, ByVal procedureID As String, ByVal description As String, ByVal UserName As String, ByVal clientOpenedTime As DateTime)
            Dim full As String = ExistingCapsuleFile(path, Nothing)
            Dim modified As DateTime? = Zipper.EntryLastWriteTime(full, ProcedureEntry(procedureID))
            ' Both times are compared in UTC. A procedure with no entry yet counts as not newer,
            ' so it can be locked.
            Dim newer As Boolean = modified.HasValue AndAlso modified.Value.ToUniversalTime > clientOpenedTime.ToUniversalTime
            LockPart(LockKey("P", path, procedureID), "The procedure " & description, path, UserName, description, newer)
        End Sub

        Public Shared Sub UnlockCapsuleProcedure(ByVal path As String, ByVal procedureID As String, ByVal description As String, ByVal UserName As String)
            Release(LockKey("P", path, procedureID), UserName)
        End Sub

    End Class

End Namespace
