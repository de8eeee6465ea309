' Keeps an in-memory index from each database name and database item (an entity, info cube or
' selector, keyed by type and index) to the capsule screens, capsule procedures and database
' procedures that reference it, and answers lookups against it. A background task creates the
' single instance, starts file watchers on capsule files and on database procedure archives, scans
' both into a local dictionary and only then publishes it to _result. Each watcher event first
' strips the entries tied to the changed file and queues its path. A 30-second one-shot timer,
' restarted on every event, then reparses the queued files into a temporary dictionary that
' MergeResults folds into _result. The shared query functions read _result under _resultLock and
' return copies filtered by the caller's session and, for screens, by capsule permission.
Imports System.Threading
Imports System.Threading.Tasks
Imports BoardSharedStructures
Imports BoardCapsuleManager
Imports CRW_01
Imports System.IO
Imports BoardUtilities
Imports System.Data
Imports System.Xml.Linq

Public Class ImpactAnalysis

    ''' <summary>
    ''' The one instance, created on a background task by InitializeCpsIndexing; the shared queries
    ''' return Nothing while it or its _result is still unset.
    ''' </summary>
    Private Shared _instance As ImpactAnalysis


    ''' <summary>
    ''' Database name, then item (type plus index), then the entries referencing that item. It stays
    ''' Nothing until the start-up scan has finished, and is then changed in place by MergeResults
    ''' and by the watcher-driven removals.
    ''' </summary>
    Private Property _result As Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry)))
    ''' <summary>
    ''' Held while _result or its lists are read or changed: the timers, the watcher callbacks and
    ''' the queries each run on their own thread.
    ''' </summary>
    Private ReadOnly _resultLock As New Object

    ''' <summary>
    ''' Per-database oDtbCrwType cache, filled on first use by GetDTBsCRW and used to turn cube
    ''' names into indexes and to check entity indexes.
    ''' </summary>
    Private _DTBsCRW As Dictionary(Of String, oDtbCrwType)
    ''' <summary>Held while _DTBsCRW or bannedDB is read or changed: both timers index at once.</summary>
    Private ReadOnly _DTBsCRWLock As New Object
    Private CrwCpsScr As Dictionary(Of Integer, Tuple(Of String, String, Guid))

    Private WithEvents _CpsFileSystemWatcher As FileSystemWatcher
    Private WithEvents _ProcFileSystemWatcher As FileSystemWatcher
    ''' <summary>
    ''' These are only assigned through ActivateTimer's ByRef parameter; because the fields are
    ''' WithEvents, that write goes through their setter on return, which attaches the Elapsed
    ''' handlers declared with Handles.
    ''' </summary>
    Private WithEvents CpsIndexerTimerNewFile As Timers.Timer
    Private WithEvents ProcIndexerTimerNewFile As Timers.Timer

    ''' <summary>
    ''' Upper-cased so CpsFileSystemEventRised can drop any event under the pinboard folder with a
    ''' case-insensitive prefix test.
    ''' </summary>
    Private _pimboardPath As String = NativePath(pathBASE & "\Capsules\Pinboard").ToUpper

    ''' <summary>
    ''' Paths waiting for the next capsule reindex; the timer handler swaps in an empty queue before
    ''' processing, so events that arrive while indexing runs wait for the next countdown.
    ''' </summary>
    Private _newScreensList As New Concurrent.ConcurrentQueue(Of String)
    Private _newProcsList As New Concurrent.ConcurrentQueue(Of String)
    Private _DeletedScreensList As New Concurrent.ConcurrentQueue(Of String)
    Private _DeletedProcsList As New Concurrent.ConcurrentQueue(Of String)
    ''' <summary>
    ''' Databases with no bm1DDv.dat file; GetDTBsCRW answers Nothing for them for the rest of the
    ''' instance's life without checking the disk again.
    ''' </summary>
    Private bannedDB As New HashSet(Of String)
    Private _DataBasesToAvoid As HashSet(Of String) = Nothing

    ''' <summary>
    ''' Returns at once: construction and the full scan run on a thread-pool task, so the caller is
    ''' not blocked by the scan.
    ''' </summary>
    Public Shared Sub InitializeCpsIndexing()
        Task.Run(
            Sub()
                _instance = New ImpactAnalysis
                _instance.InternalInitializeIndexing()
            End Sub)
    End Sub


    ''' <summary>
    ''' The watchers start before the scan so files changed during it are queued; their timers find
    ''' _result still Nothing and keep restarting until the scan publishes it.
    ''' </summary>
    Private Sub InternalInitializeIndexing()

        _CpsFileSystemWatcher = New FileSystemWatcher(NativePath(pathBASE & "\Capsules\"), "*.cpsx")
        _CpsFileSystemWatcher.IncludeSubdirectories = True
        _CpsFileSystemWatcher.EnableRaisingEvents = True
        GC.KeepAlive(_CpsFileSystemWatcher)

        ' Matches the procedure archive of every database, which sits in a subfolder named after
        ' the database with a ".hbmp" suffix.
        _ProcFileSystemWatcher = New FileSystemWatcher(NativePath(pathBASE & "\Database\"), "bm1Procedures.dat")
        _ProcFileSystemWatcher.IncludeSubdirectories = True
        _ProcFileSystemWatcher.EnableRaisingEvents = True


        GC.KeepAlive(_ProcFileSystemWatcher)

        ' Capsules are indexed before database procedures, both into this local dictionary;
        ' assigning it to _result only at the end keeps queries answering Nothing rather than a
        ' partial index.
        Dim result As New Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry)))

        AllCpsIndexing(result)

        AllDBProcIndexing(result)

        _result = result


    End Sub
    ''' <summary>
    ''' Example: db "Sales" is cached if pathBASE\Database\Sales.hbmp\bm1DDv.dat exists, else
    ''' banned. If building oDtbCrwType throws, the exception is swallowed, nothing is cached or
    ''' banned, and the next call tries again. The lock matters because both timer handlers can call
    ''' this at the same time.
    ''' </summary>
    Private Function GetDTBsCRW(db As String) As oDtbCrwType
        SyncLock _DTBsCRWLock
            If IsNothing(bannedDB) Then
                bannedDB = New HashSet(Of String)
            End If
            If bannedDB.Contains(db) Then Return Nothing

            If IsNothing(_DTBsCRW) Then
                _DTBsCRW = New Dictionary(Of String, oDtbCrwType)
            End If

            Try
                If Not _DTBsCRW.ContainsKey(db) Then
                    If FileExists(pathBASE & "\Database\" & db & ".hbmp\" & "bm1DDv.dat") Then

                        _DTBsCRW.Add(db, New oDtbCrwType(db))
                    Else
                        bannedDB.Add(db)
                        Return Nothing
                    End If
                End If
                Return _DTBsCRW.Item(db)
            Catch ex As Exception
                Return Nothing
            End Try
        End SyncLock

    End Function
    ''' <summary>
    ''' Debounce: a missing timer is created as a 30-second one-shot (AutoReset False), while an
    ''' existing one is stopped and started so the countdown begins again. Example: events at 0 s
    ''' and 20 s give a single Elapsed at about 50 s.
    ''' </summary>
    Private Sub ActivateTimer(ByRef timer As Timers.Timer)
        If timer Is Nothing Then
            timer = New Timers.Timer(30000)
            timer.AutoReset = False
            GC.KeepAlive(timer)
            timer.Start()
        Else
            timer.Stop()
            timer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Three levels of merge: a new database or new item takes the temporary list object as it is,
    ''' and an existing list gets each entry appended unless Contains already finds an equal one.
    ''' The target is always the _result field, whatever the first argument holds.
    ''' </summary>
    Private Sub MergeResults(result As Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry))), tempResult As Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry))))
        SyncLock _resultLock
            If Not IsNothing(tempResult) Then
                If IsNothing(_result) Then
                    _result = New Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry)))
                End If
                For Each db In tempResult.Keys
                    If Not _result.ContainsKey(db) Then
                        _result.Add(db, tempResult(db))
                    Else
                        For Each itm In tempResult(db).Keys
                            If Not _result(db).ContainsKey(itm) Then
                                _result(db).Add(itm, tempResult(db)(itm))
                            Else
                                For Each antry In tempResult(db)(itm)
                                    If Not _result(db)(itm).Contains(antry) Then
                                        _result(db)(itm).Add(antry)
                                    End If
                                Next
                            End If
                        Next
                    End If
                Next
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Reads AvoidIndexingDBs once as a semicolon list: "A; B" becomes "A" and "B" because "; " is
    ''' collapsed first, but other spaces stay part of the name. Later changes to the setting are
    ''' not seen, and the default HashSet comparison is case-sensitive.
    ''' </summary>
    Private ReadOnly Property DataBasesToAvoid As HashSet(Of String)
        Get
            If IsNothing(_DataBasesToAvoid) Then
                _DataBasesToAvoid = New HashSet(Of String)
                If IsNothing(ServerSettings.Default.AvoidIndexingDBs) Then Return _DataBasesToAvoid
                For Each db In ServerSettings.Default.AvoidIndexingDBs.Replace("; ", ";").Split(";")
                    _DataBasesToAvoid.Add(db)
                Next
            End If
            Return _DataBasesToAvoid
        End Get
    End Property
    ''' <summary>
    ''' Builds the database and item levels on demand and adds the entry only if no equal entry is
    ''' already in the list. The key is a newly built DataBaseItem, so an existing key is matched
    ''' only through DataBaseItem's own equality.
    ''' </summary>
    Private Sub AddItemToList(ItemType As DBItemTypeEnum, idx As Integer, DbNam As String, entry As ImpactAnalysisEntry, result As Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry))))

        If DbNam.StartsWith("~") Then Return
        If String.IsNullOrEmpty(DbNam) Then Exit Sub

        If IsNothing(result) Then Exit Sub


        If Not result.ContainsKey(DbNam) Then
            result.Add(DbNam, New Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry)))
        End If

        Dim dataBaseItem = New DataBaseItem
        dataBaseItem.Idx = idx
        dataBaseItem.ItemType = ItemType
        If Not result(DbNam).ContainsKey(dataBaseItem) Then
            result(DbNam).Add(dataBaseItem, New List(Of ImpactAnalysisEntry))
        End If
        If Not result(DbNam)(dataBaseItem).Contains(entry) Then
            result(DbNam)(dataBaseItem).Add(entry)
        End If

    End Sub
    ''' <summary>The path in this system's own separator, the form the watchers report.</summary>
    Private Shared Function NativePath(FullPath As String) As String
        ' On Windows this changes nothing; on other systems it turns the backslashes used
        ' throughout into the native separator, so paths compare equal to the ones the watchers
        ' report.
        Return FullPath.Replace("\"c, Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' A capsule's path relative to the Capsules folder, in lower case: the name the index keeps
    ''' for its screens and procedures, whether the path came from the start-up scan or a watcher.
    ''' </summary>
    Private Shared Function CapsuleName(FullPath As String) As String
        ' Example: with pathBASE "C:\Base", "C:\Base\Capsules\Sales\Q1.cpsx" gives
        ' "sales\q1.cpsx". RemoveCapsuleFromResult compares stored names with an exact match, so
        ' every path that is stored or removed must pass through this function.
        Return NativePath(FullPath.ToLower).Replace(NativePath(pathBASE.ToLower & "\capsules\"), String.Empty).TrimStart(Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' Serves both watchers on thread-pool threads. Any exception is swallowed, so a malformed
    ''' event is dropped without stopping the watchers.
    ''' </summary>
    Private Sub CpsFileSystemEventRised(sender As Object, e As FileSystemEventArgs) Handles _CpsFileSystemWatcher.Created,
     _CpsFileSystemWatcher.Changed, _CpsFileSystemWatcher.Deleted, _CpsFileSystemWatcher.Renamed, _ProcFileSystemWatcher.Created,
     _ProcFileSystemWatcher.Changed, _ProcFileSystemWatcher.Deleted, _ProcFileSystemWatcher.Renamed

        Try
            If e.FullPath.ToUpper.StartsWith(_pimboardPath) Then Exit Sub

            ' The capsule watcher is told apart by comparing hash codes with the sender; only
            ' paths ending in lower-case ".cpsx" go on.
            If Not IsNothing(sender) AndAlso Not IsNothing(_CpsFileSystemWatcher) AndAlso sender.GetHashCode = _CpsFileSystemWatcher.GetHashCode AndAlso e.FullPath.EndsWith(".cpsx") Then

                Dim cpsName As String = CapsuleName(e.FullPath)
                ' A rename removes the entries stored under the old name and queues the new path.
                ' A delete only removes entries. Any other change removes the entries and queues
                ' the file for a full reparse.
                If e.ChangeType = WatcherChangeTypes.Renamed Then
                    Dim renEvtArgs = CType(e, RenamedEventArgs)
                    RemoveCapsuleFromResult(CapsuleName(renEvtArgs.OldFullPath))
                Else
                    RemoveCapsuleFromResult(cpsName)
                End If
                If e.ChangeType <> WatcherChangeTypes.Deleted Then
                'Verra ammesso un solo _cpsIndexerTimerNewFile, se il timer era attivo lo resetta.
                'Cosi evito il caso in cui il timer parte durante l'indicizzazione di uno Screen
                'Nel caso in cui non ho resettato un timer ne aspetto ancora 30secondi prima dell'indicizzazione
                If IsNothing(_newScreensList) Then
                    _newScreensList = New Concurrent.ConcurrentQueue(Of String)
                End If
                _newScreensList.Enqueue(e.FullPath)
                ActivateTimer(CpsIndexerTimerNewFile)
                End If
            End If

            ' A change to a procedure archive removes every DatabaseProcedureEntry of that
            ' database, whichever procedure changed, and queues the archive so the timer reparses
            ' it whole.
            If sender.GetHashCode = _ProcFileSystemWatcher.GetHashCode AndAlso e.FullPath.EndsWith(".dat") Then
                'Rimuove dal database il link al procedimento cancellato
                Dim tmpDbProcFile = Path.GetDirectoryName(e.FullPath).Split(Path.DirectorySeparatorChar).Last
                ' Example: "...\Database\Sales.hbmp\bm1Procedures.dat" gives the folder
                ' "Sales.hbmp", then "Sales". A folder name shorter than ".hbmp" throws here, and
                ' the outer Catch drops the event.
                tmpDbProcFile = tmpDbProcFile.Remove(tmpDbProcFile.Length - ".hbmp".Length)
                SyncLock _resultLock
                    If Not IsNothing(_result) Then
                        If _result.ContainsKey(tmpDbProcFile) Then
                            For Each itm In _result(tmpDbProcFile).Keys
                                Try
                                    ' Only the entries are removed; items left with empty lists
                                    ' keep their keys.
                                    _result(tmpDbProcFile)(itm).RemoveAll(Function(el2 As ImpactAnalysisEntry) TypeOf el2 Is DatabaseProcedureEntry)
                                Catch ex As Exception

                                End Try
                            Next
                        End If
                    End If
                End SyncLock
                'Verra ammesso un solo _procIndexerTimerNewFile, se il timer era attivo lo resetta.
                'Cosi evito il caso in cui il timer parte durante l'indicizzazione di un procedimento
                'Nel caso in cui non ho resettato un timer ne aspetto ancora 30secondi prima dell'indicizzazione
                If IsNothing(_newProcsList) Then
                    _newProcsList = New Concurrent.ConcurrentQueue(Of String)
                End If
                _newProcsList.Enqueue(e.FullPath)
                ActivateTimer(ProcIndexerTimerNewFile)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Walks every database and item and removes the screen and capsule-procedure entries whose
    ''' CapsulePath equals cpsName exactly; database procedure entries are left alone. Emptied lists
    ''' stay in place.
    ''' </summary>
    Private Sub RemoveCapsuleFromResult(cpsName As String)
        SyncLock _resultLock
            If Not IsNothing(_result) Then
                For Each db In _result.Keys
                    For Each itm In _result(db).Keys
                        Try
                            _result(db)(itm).RemoveAll(Function(el2 As ImpactAnalysisEntry)
                                                           If TypeOf el2 Is ScreenEntry Then
                                                               Dim el As ScreenEntry = el2
                                                               If IsNothing(el) Then Return False
                                                               Return (el.CapsulePath = cpsName)
                                                           ElseIf TypeOf el2 Is CapsuleProcedureEntry Then
                                                               Dim el As CapsuleProcedureEntry = el2
                                                               If IsNothing(el) Then Return False
                                                               Return (el.CapsulePath = cpsName)
                                                           Else
                                                               Return False
                                                           End If
                                                       End Function)
                        Catch ex As Exception

                        End Try
                    Next
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs once the 30-second countdown ends with no new capsule event. The queued paths are
    ''' indexed into a private dictionary without the lock and merged into _result under it, so
    ''' queries block only during the merge.
    ''' </summary>
    Private Sub CpsIndexerTimerElapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles CpsIndexerTimerNewFile.Elapsed
        Dim result As New Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry)))
        ' Until the initial scan publishes _result, the queued files wait for another countdown.
        If IsNothing(_result) Then ActivateTimer(CpsIndexerTimerNewFile) : Exit Sub
        If IsNothing(_newScreensList) Then
            _newScreensList = New Concurrent.ConcurrentQueue(Of String)
            Exit Sub
        End If
        ' Paths queued after this swap wait for the next countdown.
        Dim tmpConcurrentQueue = _newScreensList
        _newScreensList = New Concurrent.ConcurrentQueue(Of String)
        ' Distinct ensures a file saved several times during one countdown is parsed once.
        Dim tmpList = tmpConcurrentQueue.Distinct.ToList
        CpsIndexing(tmpList, result)
        MergeResults(_result, result)
    End Sub

    ''' <summary>
    ''' Mirrors the capsule handler for procedure archives. The watcher handler has already removed
    ''' the database's procedure entries, so reparsing whole archives restores exactly the current
    ''' set.
    ''' </summary>
    Private Sub ProcIndexerTimerElapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles ProcIndexerTimerNewFile.Elapsed
        Dim result As New Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry)))
        ' Until the initial scan publishes _result, the queued files wait for another countdown.
        If IsNothing(_result) Then ActivateTimer(ProcIndexerTimerNewFile) : Exit Sub
        If IsNothing(_newProcsList) Then
            _newProcsList = New Concurrent.ConcurrentQueue(Of String)
            Exit Sub
        End If
        Dim tmpConcurrentQueue = _newProcsList
        _newProcsList = New Concurrent.ConcurrentQueue(Of String)
        Dim tmpList = tmpConcurrentQueue.Distinct.ToList
        DbProcedureIndexing(tmpList, result)
        MergeResults(_result, result)
    End Sub
    ''' <summary>
    '''  Indicizza tutte le procedure
    ''' </summary>
    ''' <param name="tempResult"></param>
    ''' <remarks></remarks>
    Private Sub AllDBProcIndexing(tempResult As Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry))))

        ' Finds bm1Procedures.dat at any depth under Database; DbProcedureIndexing works out each
        ' database name from the path.
        Dim dbProcedureFiles = Directory.GetFileSystemEntries(pathBASE & "\Database\", "bm1Procedures.dat", SearchOption.AllDirectories).ToList

        DbProcedureIndexing(dbProcedureFiles, tempResult)

    End Sub

    ''' <summary>
    '''  Indicizza tutte le capsule
    ''' </summary>
    ''' <param name="tempResult"></param>
    ''' <remarks></remarks>
    Private Sub AllCpsIndexing(tempResult As Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry))))

        ' Lists every capsule, pinboard ones included; AnalyzeCapsule filters out pinboard and
        ' underscore paths.
        Dim CpsxFiles = Directory.GetFileSystemEntries(pathBASE & "\Capsules\", "*.cpsx", SearchOption.AllDirectories).ToList

        CpsIndexing(CpsxFiles, tempResult)

    End Sub

    ''' <summary>
    ''' Opens each listed member of the zip archive and parses it as a procedure; a member that
    ''' cannot be read or parsed is skipped alone. entryCreationFunc decides which entry type is
    ''' recorded, so the same parser serves capsule and database procedures.
    ''' </summary>
    Private Sub ParseProcedureFiles(tempResult As Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry))),
                                    tmpDbProcFile As String,
                                    procList As List(Of String),
                                    entryCreationFunc As Func(Of String, String, String, ImpactAnalysisEntry))
        If Not String.IsNullOrEmpty(tmpDbProcFile) Then


            For Each sProcFile In procList

                Try
                    Using stProc As Stream = Zipper.ReadFromZip(tmpDbProcFile, sProcFile)
                        ParseProcedure(tempResult, stProc, entryCreationFunc)
                    End Using


                Catch ex As Exception

                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' The root must carry a Name attribute or the whole procedure is skipped by the outer Catch.
    ''' Each element carrying DatabaseName, the root included, opens a database scope. Each
    ''' descendant with EntityIdx adds an Entity reference, and each with CubeName adds an InfoCube
    ''' reference. Nested scopes count an element once for each enclosing scope, and each reference
    ''' gets a freshly created entry.
    ''' </summary>
    Private Sub ParseProcedure(tempResult As Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry))),
                                   stProc As Stream,
                                   entryCreationFunc As Func(Of String, String, String, ImpactAnalysisEntry))

        Try
            Dim DbProc = XDocument.Load(stProc)

            Dim procName = DbProc.Root.Attribute("Name").Value
            Dim procDescription As String = String.Empty
            If Not IsNothing(DbProc.Root.Attribute("Description")) Then
                procDescription = DbProc.Root.Attribute("Description").Value
            End If

            Dim DTBXEls = DbProc.Root.DescendantsAndSelf.Where(Function(el) el.Attributes("DatabaseName").Count > 0).Distinct.ToList

            For Each dtbx In DTBXEls


                Dim ENTXEls = dtbx.DescendantsAndSelf.Where(Function(el) el.Attributes("EntityIdx").Count > 0).Distinct.ToList

                Dim tmpDtbName As String = dtbx.Attribute("DatabaseName").Value
                Dim tmpDetails As String = String.Empty

                ' Detail text is taken only from scope elements whose local name contains
                ' "dataflow" in any case; every other scope records empty details.
                If dtbx.Name.LocalName.ToLower.Contains("dataflow") AndAlso Not IsNothing(dtbx.Attribute("Detail")) Then
                    tmpDetails = dtbx.Attribute("Detail").Value
                End If

                ' Databases listed in the avoid setting, and system databases starting with "~",
                ' add nothing from this scope.
                If Not DataBasesToAvoid.Contains(tmpDtbName) AndAlso Not tmpDtbName.StartsWith("~") Then
                    For Each enx In ENTXEls
                        Try
                            ' The attribute text is converted to Integer on the call; a
                            ' non-numeric value throws, and only that element is skipped.
                            AddItemToList(DBItemTypeEnum.Entity, enx.Attribute("EntityIdx").Value, tmpDtbName, entryCreationFunc.Invoke(procName, procDescription, tmpDetails), tempResult)
                        Catch ex As Exception

                        End Try
                    Next

                    Dim ICBXEls = dtbx.DescendantsAndSelf.Where(Function(el) el.Attributes("CubeName").Count > 0).Distinct.ToList

                    For Each icbx In ICBXEls

                        Try

                            ' Cube names become indexes through the database's oDtbCrwType. A
                            ' database without a descriptor adds no cube references, and a name
                            ' the indexer does not know throws, skipping only that cube.
                            If Not IsNothing(GetDTBsCRW(tmpDtbName)) Then
                                AddItemToList(DBItemTypeEnum.InfoCube, GetDTBsCRW(tmpDtbName).CubeIdxFromName(icbx.Attribute("CubeName").Value), tmpDtbName, entryCreationFunc.Invoke(procName, procDescription, tmpDetails), tempResult)

                            End If

                        Catch ex As Exception

                        End Try
                    Next
                End If

            Next


        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Only archive members ending in ".bpr", in any case, are parsed; each entry records the
    ''' capsule under its CapsuleName form so later removals match it.
    ''' </summary>
    Private Sub ParseCpsProcedure(capsulePath As String, tempresult As Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry))), cps As Capsule)

        Dim tmpCapsulePath = capsulePath

        Try
            'Ogni file di procedimento viene esplorato e va a compilare tempResult
            Dim VwZipFiles = Zipper.ViewZipFiles(tmpCapsulePath)
            Dim tmpProcList = VwZipFiles.Where(Function(f As String) f.ToLower.EndsWith(".bpr")).ToList
            ParseProcedureFiles(tempresult, tmpCapsulePath, tmpProcList,
                                    Function(procName As String, procDescription As String, tmpDetails As String) New CapsuleProcedureEntry With {
                                             .ProcedureDescription = procDescription,
                                             .ProcedureName = procName,
                                             .CapsulePath = CapsuleName(tmpCapsulePath),
                                             .Details = tmpDetails
                                         })

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Each archive's database name is the path relative to the Database folder, cut at the first
    ''' ".hbmp". Every member of the archive is parsed as a procedure. A failure in one archive
    ''' skips that archive only.
    ''' </summary>
    Private Sub DbProcedureIndexing(dbProcedureFiles As List(Of String), tempResult As Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry))))

        For Each file As String In dbProcedureFiles

            Try

                Dim tmpDbName = NativePath(file).Replace(NativePath(pathBASE & "\Database\"), String.Empty).TrimStart(Path.DirectorySeparatorChar)
                Dim idxOfhbmp = tmpDbName.ToLower.IndexOf(".hbmp")
                ' Example: "Sales.hbmp\bm1Procedures.dat" gives "Sales". A path without ".hbmp"
                ' gives IndexOf -1, so Remove throws and the file is skipped.
                tmpDbName = tmpDbName.Remove(idxOfhbmp, tmpDbName.Length - idxOfhbmp)
                If DataBasesToAvoid.Contains(tmpDbName) Then Continue For
                If tmpDbName.StartsWith("~") Then Continue For
                Dim VwZipFiles = Zipper.ViewZipFiles(file)
                ParseProcedureFiles(tempResult, file, VwZipFiles,
                                    Function(procName As String, procDescription As String, tmpDetails As String) New DatabaseProcedureEntry With {
                                             .ProcedureDescription = procDescription,
                                             .ProcedureName = procName,
                                             .DatabaseName = tmpDbName,
                                             .Details = tmpDetails
                                         })
            Catch ex As Exception

            End Try


        Next

    End Sub

    Private Sub CpsIndexing(CpsxFiles As IEnumerable(Of String), result As Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry))))
        ' When IsMyComputer is True, no capsule is indexed, neither at start-up nor on watcher
        ' events.
        If IsMyComputer Then Exit Sub
        If IsNothing(CpsxFiles) Then Exit Sub
        If result Is Nothing Then
            result = New Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry)))
        End If
        For Each capsulePath In CpsxFiles
            AnalyzeCapsule(capsulePath, result)

        Next
    End Sub

    ''' <summary>
    ''' Deserializes Capsule.bcps from the capsule archive, then indexes its procedures and then its
    ''' screens into result. Any failure, such as a missing member or schema file, skips the rest of
    ''' that capsule.
    ''' </summary>
    Private Sub AnalyzeCapsule(capsulePath As String, result As Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry))))

        Try
            ' Pinboard capsules are skipped, as is any path containing "\_", meaning folders or
            ' files whose name starts with an underscore. Both sides are compared in the full
            ' native form, as a listing may mix separators or double them.
            If String.IsNullOrEmpty(capsulePath) OrElse Path.GetFullPath(NativePath(capsulePath)).ToLower.StartsWith(Path.GetFullPath(NativePath(pathBASE.ToLower & "\capsules\pinboard"))) OrElse Path.GetFullPath(NativePath(capsulePath)).Contains(NativePath("\_")) Then
                Exit Sub
            End If

            ' One DataSet per capsule, loaded with the CrwType schema, so the tables and relations
            ' AnalyzeScreen reads exist even when a screen file has no rows for them.
            Dim ds = New DataSet
            ds.ReadXmlSchema(CrwType.GetSchemaFileName)

            Dim SecProfile As New Security.BoardSecurityProfile
            SecProfile.IsAdmin = True
            Dim cps As Capsule

            Using st As Stream = Zipper.ReadFromZip(capsulePath, "Capsule.bcps")
                cps = SerializationHelper.DeserializeCapsuleFromStream(st)
            End Using

            'indicizzo le procedure
            If cps.ProceduresList.Count <> 0 Then
                ParseCpsProcedure(capsulePath, result, cps)
            End If

            'indicizzo gli screen
            If cps.ScreenList.Count <> 0 Then
                ParseScreen(capsulePath, result, ds, cps)
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Each screen key of the capsule is looked up as "&lt;guid&gt;.bscr" in the archive, and only
    ''' present members are read. EntryNotFoundException skips one screen, but any other exception
    ''' reaches AnalyzeCapsule and ends the remaining screens of that capsule.
    ''' </summary>
    Private Sub ParseScreen(capsulePath As String, result As Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry))), dsScreen As DataSet, cps As Capsule)
        Dim searchedScreens As Integer = 0

        If Not IsNothing(cps) AndAlso Not IsNothing(cps.ScreenList) Then

            For Each item In cps.ScreenList.Keys
                Dim screenId As Guid
                Try
                    screenId = item
                    If Zipper.FileExistsInZip(capsulePath, screenId.ToString & ".bscr", True) Then


                        Using st As Stream = Zipper.ReadFromZip(capsulePath, screenId.ToString & ".bscr")
                            ' Clear drops the previous screen's rows but keeps the schema, so
                            ' references do not carry over from one screen to the next.
                            dsScreen.Clear()
                            dsScreen.ReadXml(st)

                            AnalyzeScreen(dsScreen, CapsuleName(capsulePath), result)
                        End Using

                        searchedScreens += 1
                    End If
                Catch ex1 As EntryNotFoundException
                    Continue For
                End Try
            Next

        End If

    End Sub

    ''' <summary>
    ''' Needs a Screen row with DefaultDatabase, ScreenName and Guid, and a default database that is
    ''' not a system database and has a descriptor. Cube names and layout entity indexes are checked
    ''' against that default database's oDtbCrwType, even when a block names another database. Any
    ''' exception ends this screen's analysis but keeps the entries already added.
    ''' </summary>
    Private Sub AnalyzeScreen(dsScreen As DataSet, capsulePath As String, result As Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry))))
        Dim DefaultDb As String = String.Empty
        Dim ScreenName As String = String.Empty
        Dim ScreenId As Guid = Nothing
        Dim tmpCRW As oDtbCrwType

        Try
            Dim db As String
            With dsScreen.Tables("Screen")
                If .Rows.Count = 0 Then
                    Exit Sub
                End If
                DefaultDb = .Rows(0).Item("DefaultDatabase").ToString
                If String.IsNullOrEmpty(DefaultDb) Then
                    Exit Sub
                End If
                ScreenName = .Rows(0).Item("ScreenName").ToString
                ' Guid.Parse throws on a malformed value, ending the analysis of this screen
                ' before anything is added.
                ScreenId = Guid.Parse(.Rows(0).Item("Guid").ToString)

                If DefaultDb = String.Empty OrElse ScreenName = String.Empty OrElse IsNothing(ScreenId) Then
                    Exit Sub
                End If

                'Analizzo solo database non di sistema
                If DefaultDb.StartsWith("~") Then
                    Exit Sub
                End If


            End With

            ' Keyed by cube name alone, in any case, so a cube that appears in several blocks,
            ' even under different databases, is recorded once per screen.
            Dim infocubeAdded As New HashSet(Of String)(StringComparer.InvariantCultureIgnoreCase)

            tmpCRW = GetDTBsCRW(DefaultDb)

            If IsNothing(tmpCRW) Then
                Exit Sub
            End If

            For Each row As DataRow In dsScreen.Tables("InfoCubeBlock").Rows
                db = row.Item("DatabaseName").ToString

                If DataBasesToAvoid.Contains(db) Then Continue For
                If db.StartsWith("~") Then Continue For

                Dim cubeName = row.Item("CubeName").ToString
                'US/MZ evito di aggiungere di nuovo le stesse capsule allo stesso screen
                If infocubeAdded.Contains(cubeName) Then Continue For
                infocubeAdded.Add(cubeName)
                ' Cube names the default database does not know are skipped.
                If tmpCRW.CubeIdxFromName.ContainsKey(cubeName) Then
                    Dim cube As String = tmpCRW.CubeEstFromName(cubeName)
                    Dim CubeIdx As Integer = tmpCRW.CubeIdxFromName(cubeName)


                    AddItemToList(DBItemTypeEnum.InfoCube, CubeIdx, db, New ScreenEntry With {
                                            .ScreenName = ScreenName,
                                            .ScreenID = ScreenId,
                                            .CapsulePath = capsulePath
                                        }, result)
                End If
            Next

            'Indexing the EntityBlock
            For Each row As DataRow In dsScreen.Tables("EntityBlock").Rows
                ' Entity blocks go straight to AddItemToList, which drops only "~" databases; the
                ' avoid setting is not consulted here.
                Dim tmpEntity As String = row.Item("DatabaseName").ToString
                ' The implicit Integer conversion throws on DBNull or non-numeric text, ending
                ' this screen's analysis.
                Dim EntityIdx As Integer = row.Item("EntityIdx")

                AddItemToList(DBItemTypeEnum.Entity, EntityIdx, tmpEntity, New ScreenEntry With {
                                            .ScreenName = ScreenName,
                                            .ScreenID = ScreenId,
                                            .CapsulePath = capsulePath
                                        }, result)
            Next

            'indexing the coreLayout by Row
            For Each row As DataRow In dsScreen.Tables("CoreLayout.ByRowSerialize").Rows
                ' The database comes from the parent CoreLayout row through the schema relation,
                ' and the entity indexes come from the Int32 rows nested under each Array child.
                Dim tmpDtb As String = row.GetParentRow("CoreLayout_CoreLayout.ByRowSerialize").Item("DatabaseName")
                Dim ArraysByRow As DataRow() = row.GetChildRows("CoreLayout.ByRowSerialize_Array")
                For Each arrayEl In ArraysByRow
                    Dim tmpEntIdxByRow As DataRow() = arrayEl.GetChildRows("Array_Int32")
                    For Each ent In tmpEntIdxByRow
                        Dim tmpEntIdx As Integer = ent("Int32_Text")
                        ' Only indexes above 10 that the default database's EntsEstFromIdx knows
                        ' are recorded.
                        If tmpEntIdx > 10 Then
                            If tmpCRW.EntsEstFromIdx.ContainsKey(tmpEntIdx) Then
                                AddItemToList(DBItemTypeEnum.Entity, tmpEntIdx, tmpDtb, New ScreenEntry With {
                                            .ScreenName = ScreenName,
                                            .ScreenID = ScreenId,
                                           .CapsulePath = capsulePath
                                        }, result)
                            End If
                        End If
                    Next
                Next
            Next

            'Indexing the SelectorControl
            For Each row As DataRow In dsScreen.Tables("SelectorControl").Rows
                ' A selector with no selected entity or no selected database records nothing.
                If Not IsDBNull(row.Item("SelectedEntityIdx")) AndAlso Not IsDBNull(row.Item("SelectedDatabase")) Then
                    Dim tmpDb As String = row.Item("SelectedDatabase").ToString
                    Dim tmpSelectorEntityIdx As Integer = CInt(row.Item("SelectedEntityIdx"))

                    AddItemToList(DBItemTypeEnum.Selector, tmpSelectorEntityIdx, tmpDb, New ScreenEntry With {
                                                        .ScreenName = ScreenName,
                                                        .ScreenID = ScreenId,
                                                        .CapsulePath = capsulePath
                                                    }, result)

                End If
            Next

            'Indexing the PagerControl
            For Each row As DataRow In dsScreen.Tables("PagerControl").Rows
                ' Pager selections are stored as Selector items too, so a query for a Selector
                ' item returns selector and pager references together.
                If Not IsDBNull(row.Item("SelectedEntityIdx")) AndAlso Not IsDBNull(row.Item("SelectedDatabase")) Then
                    Dim tmpDb As String = row.Item("SelectedDatabase").ToString
                    Dim tmpSelectorEntityIdx As Integer = CInt(row.Item("SelectedEntityIdx"))

                    AddItemToList(DBItemTypeEnum.Selector, tmpSelectorEntityIdx, tmpDb, New ScreenEntry With {
                                                        .ScreenName = ScreenName,
                                                        .ScreenID = ScreenId,
                                                        .CapsulePath = capsulePath
                                                    }, result)

                End If
            Next

            'indexing the coreLayout by Column
            For Each row As DataRow In dsScreen.Tables("CoreLayout.ByColSerialize").Rows
                ' Same walk as the by-row layout, through the by-column relations.
                Dim tmpDtb As String = row.GetParentRow("CoreLayout_CoreLayout.ByColSerialize").Item("DatabaseName")
                Dim ArraysByCol As DataRow() = row.GetChildRows("CoreLayout.ByColSerialize_Array")
                For Each arrayEl In ArraysByCol
                    Dim tmpEntIdxByCol As DataRow() = arrayEl.GetChildRows("Array_Int32")
                    For Each ent In tmpEntIdxByCol
                        Dim tmpEntIdx As Integer = ent("Int32_Text")
                        If tmpEntIdx > 10 Then
                            If tmpCRW.EntsEstFromIdx.ContainsKey(tmpEntIdx) Then
                                AddItemToList(DBItemTypeEnum.Entity, tmpEntIdx, tmpDtb, New ScreenEntry With {
                                            .ScreenName = ScreenName,
                                            .ScreenID = ScreenId,
                                            .CapsulePath = capsulePath
                                        }, result)
                            End If
                        End If
                    Next
                Next
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing before the scan completes; otherwise it returns a filtered copy covering
    ''' every database that is not a system database, is present in DTBs and opens read-only for the
    ''' session. The lock is held for the whole walk; FilterSearchResult takes the same lock again,
    ''' which Monitor allows on the same thread. A database whose processing throws after being
    ''' added is kept with the items gathered so far.
    ''' </summary>
    Public Shared Function GetScreenImpactAnalysisStructure(oStm As COMMON_TYPES_NET.oStmType) As Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry)))

        If _instance Is Nothing OrElse IsNothing(_instance._result) Then
            Return Nothing
        End If

        Dim ret = New Dictionary(Of String, Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry)))
        SyncLock _instance._resultLock
            For Each singleDb In _instance._result.Keys

                If singleDb.StartsWith("~") Then Continue For

                Try

                    If Not DTBs.Keys.Contains(singleDb) Then Continue For

                    If Not BDB_SessionOpen_Init(oStm, singleDb, False, DbModeEnum.READ_ONLY) Then Continue For
                    Dim sngleDbItem As New Dictionary(Of DataBaseItem, List(Of ImpactAnalysisEntry))
                    ret.Add(singleDb, sngleDbItem)

                    For Each singleItem In _instance._result(singleDb).Keys
                        sngleDbItem.Add(singleItem, FilterSearchResult(oStm, singleDb, singleItem))
                    Next

                Catch ex As Exception

                End Try

            Next
        End SyncLock
        Return ret

    End Function

    ''' <summary>
    ''' Returns a new list, so callers cannot change the index. Screen entries are kept only when
    ''' RequestPermission for their capsule path does not throw; other entries are kept as they are.
    ''' Returns an empty list when the database or item is absent.
    ''' </summary>
    Private Shared Function FilterSearchResult(oStm As COMMON_TYPES_NET.oStmType, tmpDb As String, dbitem As DataBaseItem) As List(Of ImpactAnalysisEntry)
        Dim Ret As New List(Of ImpactAnalysisEntry)
        If IsNothing(_instance) OrElse IsNothing(_instance._result) Then Return Ret

        If tmpDb.StartsWith("~") Then Return Ret
        SyncLock _instance._resultLock
            If _instance._result.ContainsKey(tmpDb) Then
                If _instance._result(tmpDb).ContainsKey(dbitem) Then
                    For Each ent In _instance._result(tmpDb)(dbitem)
                        If TypeOf ent Is ScreenEntry Then
                            Try
                                Security.CapsulesSecurity.RequestPermission(CType(ent, ScreenEntry).CapsulePath, oStm.oUsr.SecProfile, Security.CapsulePermissionType.Filtered)
                                Ret.Add(ent)
                            Catch
                                '# User is not present in ScreenEntry.Owner
                            End Try
                        Else
                            Ret.Add(ent)
                        End If

                    Next

                End If
            End If
        End SyncLock

        Return Ret

    End Function

    ''' <summary>
    ''' Returns Nothing for an empty or system database and before the instance exists; the lookup
    ''' itself is done by the instance method.
    ''' </summary>
    Public Shared Function AnalyzeImpact(oStm As COMMON_TYPES_NET.oStmType, Database As String, objectType As DataBaseItem) As List(Of ImpactAnalysisEntry)

        If _instance Is Nothing OrElse String.IsNullOrEmpty(Database) Then Return Nothing

        If Database.StartsWith("~") Then Return Nothing

        Return _instance.InternalAnalyzeImpact(oStm, Database, objectType)

    End Function

    ''' <summary>
    ''' Nothing means the database has no references, the item has none, the database is not in
    ''' DTBs, or the session cannot open it. A known item returns FilterSearchResult's list, which
    ''' may be empty after permission filtering. The Return statements inside SyncLock release the
    ''' lock on the way out.
    ''' </summary>
    Private Function InternalAnalyzeImpact(oStm As COMMON_TYPES_NET.oStmType, Database As String, objectType As DataBaseItem) As List(Of ImpactAnalysisEntry)
        If _result Is Nothing Then Return Nothing

        If String.IsNullOrEmpty(Database) OrElse Database.StartsWith("~") Then Return Nothing

        SyncLock _resultLock
            If _result.ContainsKey(Database) Then
                Try
                    If Not DTBs.Keys.Contains(Database) Then Return Nothing
                    If Not BDB_SessionOpen_Init(oStm, Database, False, DbModeEnum.READ_ONLY) Then Return Nothing
                Catch ex As Exception
                    Return Nothing
                End Try

                If _result.Item(Database).ContainsKey(objectType) Then
                    Return FilterSearchResult(oStm, Database, objectType)
                End If
            End If
        End SyncLock

        Return Nothing

    End Function
End Class
