' Holds the worker classes that load and save database structures, each built from its inputs and
' then driven by one entry method that may run on a separate thread. FRT copies a session into a
' new thread-marked session, runs a file read, then saves whatever was booked. CNJthreadClass
' reads and writes the key arrays of a DDj entry, either one file per map or one file in total;
' the saving policy decides whether it writes now or only marks the entry dirty. ENTctorClass
' builds and loads an entity, EMLXthreadClass inverts relation offsets into per-target lists,
' BAR5threadClass loads and saves a DDv's keyed records for each engine width, and
' BAR5PeriodsThreadClass finds the lowest and highest period among the loaded keys. Methods that
' take a state argument treat it as an AutoResetEvent and set it in a Finally block, so a waiting
' caller is released even when the work fails.
Imports System.Threading
Imports System.IO
Imports BoardCommon
Imports BoardSharedStructures
Imports COMMON_TYPES_NET
Imports BoardUtilities

Public Module THREADS

    ''' <summary>
    ''' Holds one relation offset per entity index, filled by LoadEntsMoreSidx for indexes 1 to
    ''' IdxMax; an index absent from XRELS_keys keeps the default 0, which LoadEntsMoreSidx reads as
    ''' "no target".
    ''' </summary>
    Public Structure EntsMoreRelsOffsType
        Public rIdx() As Int32
    End Structure

    ''' <summary>
    ''' One target slot of the inverse index: morenr is the number of entity indexes pointing at
    ''' this target, and more lists them from position 1 to morenr.
    ''' </summary>
    Public Structure EntsMoreSidxItmType
        ''' <summary>
        ''' Used twice during the build: first as a counter to size more, then reset to 0 and
        ''' counted up again as the write position, so after the build it equals the number of
        ''' filled entries.
        ''' </summary>
        Public morenr As Int32
        ''' <summary>
        ''' Allocated with upper bound morenr, so slot 0 is never written and the entries sit at
        ''' 1..morenr.
        ''' </summary>
        Public more() As Int32
    End Structure

    ''' <summary>
    ''' Inverse view of one relation offset: Itm is indexed by target value from 0 to ItmNr, and
    ''' RelOffs keeps the forward mapping it was built from.
    ''' </summary>
    Public Class EntsMoreSidxType
        ''' <summary>
        ''' Has ItmNr + 1 slots, because ReDim with MAX gives indexes 0 to MAX.
        ''' </summary>
        Public Itm() As EntsMoreSidxItmType
        ''' <summary>
        ''' Set to MAX only after both counting passes succeed, so a nonzero value means Itm and
        ''' RelOffs were fully built.
        ''' </summary>
        Public ItmNr As Int32
        ''' <summary>
        ''' Forward mapping kept next to the inverse one, so callers can go from an entity to its
        ''' target and from a target to its entities.
        ''' </summary>
        Public RelOffs As EntsMoreRelsOffsType

        ''' <summary>
        ''' Acts only when ItmNr is above 0. An instance whose build never reached the final
        ''' assignment, and so still has ItmNr 0, is left as it is.
        ''' </summary>
        Public Sub Clear()
            If Me.ItmNr > 0 Then
                Erase Me.Itm
                Me.ItmNr = 0
                ' Assigns a fresh structure, so the old rIdx array is no longer referenced from
                ' here.
                Me.RelOffs = New EntsMoreRelsOffsType
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Marked Serializable, so the runtime serializers can copy all of these buffer arrays,
    ''' including the BitArray ones, as one object graph.
    ''' </summary>
    <Serializable()> Public Class oBufType

        ''' <summary>
        ''' A Short value carried with the buffers.
        ''' </summary>
        Public PageVRB As Short

        Public Pbuf064() As Double
        Public Pbuf128() As Decimal
        Public Jbuf() As Int32

        Public FbufS() As FbufDType
        Public FbufD() As FbufDType
        Public FbufI() As FbufIType
        Public FbufC() As FbufCType
        Public FbufT1() As FbufT1Type
        Public FbufG() As FbufGType
        Public FbufT3() As FbufT3type
        Public FbufB() As FbufBtype
        ''' <summary>
        ''' Each element is a System.Collections.BitArray, so one bit per field is kept instead of
        ''' one byte.
        ''' </summary>
        Public FbufBit() As System.Collections.BitArray

    End Class

    ''' <summary>
    ''' Keeps its own session object and the read arguments, so TReadGo can run on a worker thread
    ''' without using the caller's oStmType instance.
    ''' </summary>
    Public Class FRT
        Private oStm As oStmType
        Private FileName As String
        Private prot As Short
        Private errSTOP As Boolean
        Private doLog As Boolean
        Private Execute As Boolean
        Private HereRelNormalize As Boolean
        Private ThisProtocol As DReadProtocol = Nothing
        Private UseFilters As Boolean
        Private SampleTopRecs As Int32

        ''' <summary>
        ''' Builds a new oStmType that shares the caller's oDtb and oUsr references but gets its own
        ''' clsSessionDTB, built from the caller's session with True as the second argument. The
        ''' remaining arguments are only copied into fields for TReadGo. Nothing reads _Multicore
        ''' here.
        ''' </summary>
        Sub New(_oStm As oStmType, _FileName As String, _prot As Short, _errSTOP As Boolean, _doLog As Boolean, _Execute As Boolean _
                , Optional _HereRelNormalize As Boolean = False _
                , Optional _ThisProtocol As DReadProtocol = Nothing _
                , Optional _UseFilters As Boolean = False _
                , Optional _Multicore As Boolean = True _
                , Optional _SampleTopRecs As Int32 = 0 _
                )

            ' A fresh session object keeps the caller's session fields apart from the ones changed
            ' on the worker thread; only the database and user references are shared.
            Me.oStm = New oStmType
            Me.oStm.oDtb = _oStm.oDtb
            Me.oStm.oUsr = _oStm.oUsr
            ' Set before the session DTB is created, so the new oStmType is already flagged as
            ' running on a different thread when clsSessionDTB is built.
            Me.oStm.DifferentThread = True
            ' The source session is the caller's _oStm, not the new copy, so its state is taken
            ' from the thread that created this object.
            Me.oStm.SessionDTB = New clsSessionDTB(_oStm, True)

            Me.FileName = _FileName
            Me.prot = _prot
            Me.errSTOP = _errSTOP
            Me.doLog = _doLog
            Me.Execute = _Execute
            Me.HereRelNormalize = _HereRelNormalize
            Me.ThisProtocol = _ThisProtocol
            Me.UseFilters = _UseFilters
            Me.SampleTopRecs = _SampleTopRecs

        End Sub

        ''' <summary>
        ''' Runs the read and then the two booked saves in order, all on the private session. There
        ''' is no Try block, so if ReadGo throws, neither save runs and the exception reaches
        ''' whoever started the thread.
        ''' </summary>
        Public Sub TReadGo()
            ' Passes the stored arguments, with fixed True and False values in the last positions
            ' that this class never lets the caller change.
            FRX_00.ReadGo(Me.oStm, Me.FileName, Me.prot, Me.errSTOP, Me.doLog, Me.Execute, Me.HereRelNormalize, Me.ThisProtocol, Me.UseFilters, True, Me.SampleTopRecs, False)

            ' Runs only after ReadGo has returned, so entity bookings made during the read are
            ' included; the session passes itself as the first argument.
            Me.oStm.ENT5bookedSaveSTM(Me.oStm, False)
            Me.oStm.BAR5bookedSaveSTM(False)

        End Sub

    End Class

    ''' <summary>
    ''' Reads and writes the key arrays of one DDj entry. oDDj.ten picks between one file per map,
    ''' using FileNames indexed by map, and a single file, using FileName.
    ''' </summary>
    Public Class CNJthreadClass
        Private oStm As oStmType
        Private oDDj As DDjType
        Private oDtb As oDtbType
        Private FileName As String
        ''' <summary>
        ''' Assigned from oDDj.FileNames, so this field and the entry refer to the same array
        ''' object; element changes show in both.
        ''' </summary>
        Private FileNames() As String
        Private ForceSaving As Boolean
        Private LP As TYPES_Layout.LayPropsType

        ''' <summary>
        ''' Takes oDtb from the given session. ForceSaving lets the save methods write even when the
        ''' saving policy is Lazy.
        ''' </summary>
        Public Sub New(_oStm As oStmType, _oDDj As DDjType, Optional _ForceSaving As Boolean = False)
            Me.oStm = _oStm
            Me.oDtb = Me.oStm.oDtb
            Me.oDDj = _oDDj
            Me.ForceSaving = _ForceSaving
            ' Trimmed here, so later file checks and opens use the name without surrounding
            ' spaces.
            Me.FileName = Trim(Me.oDDj.FileName)
            ' Per-map file names for ten mode, indexed 0 to oDtb.MAPSnr0 in BEngCNJopenTENdo and
            ' BEngCNJsaveTENdo.
            Me.FileNames = Me.oDDj.FileNames
        End Sub

        ''' <summary>
        ''' Does nothing for an entry whose iDDj is 0. Otherwise it loads either every map file or
        ''' the single file, depending on oDDj.ten.
        ''' </summary>
        Public Sub BEngCNJopen()
            If Me.oDDj.iDDj = 0 Then Return

            ' ten selects the per-map layout. The standard path uses IdxMax, while the ten path
            ' uses IdxsMax for each map and keeps IdxMax as their sum.
            If Me.oDDj.ten Then
                Me.BEngCNJopenTEN()
            Else
                Me.BEngCNJopenSTD()
            End If

        End Sub

        ''' <summary>
        ''' Map indexes run from 0 to MAPSnr0 inclusive, so MAPSnr0 = 2 opens three map files.
        ''' </summary>
        Private Sub BEngCNJopenTEN()
            ' Maps are opened one after another on this thread. Each call can change oDDj.IdxMax,
            ' so the total is only final after the last map.
            For i As Int16 = 0 To Me.oDtb.MAPSnr0
                Me.BEngCNJopenTENdo(i)
            Next

        End Sub

        ''' <summary>
        ''' Loads one map's keys. When the file is missing or the map's count is 0, the in-memory
        ''' dictionary is only wrapped to an array of IdxMaxRounded(iMap0) slots. Otherwise the
        ''' stored keys are added with positions 1 to jmax and then wrapped. Either way run ends
        ''' True for engine bits T1 to T4.
        ''' </summary>
        Private Sub BEngCNJopenTENdo(iMap0 As Short)
            Dim ii As Int32
            Dim run As Boolean = False

            If Me.oDDj.iDDj = 0 Then Exit Sub

            ' A missing file forces the wrap-only path whatever count is held in memory.
            If Not FileExists(Me.FileNames(iMap0)) Then run = True

            ' A count of 0 also forces the wrap-only path, so an existing file is not opened for
            ' an empty map.
            Dim jmax As Int32 = Me.oDDj.IdxsMax(iMap0)
            ' Both checks only set run, so a missing file with a nonzero count and a present file
            ' with a zero count end the same way.
            If jmax = 0 Then run = True

            If run Then
                ' Engine bits other than DimEng1T1 to DimEng1T4 match no case, so nothing is
                ' wrapped and oDDj.run keeps its old value.
                Select Case Me.oDDj.EngineBit
                    Case EngineBit.DimEng1T1
                        Me.oDDj.JAR5T1Ds(iMap0).WrapToArray(Me.oDDj.IdxMaxRounded(iMap0))
                        Me.oDDj.run = True
                    Case EngineBit.DimEng1T2
                        Me.oDDj.JAR5T2Ds(iMap0).WrapToArray(Me.oDDj.IdxMaxRounded(iMap0))
                        Me.oDDj.run = True
                    Case EngineBit.DimEng1T3
                        Me.oDDj.JAR5T3Ds(iMap0).WrapToArray(Me.oDDj.IdxMaxRounded(iMap0))
                        Me.oDDj.run = True
                    Case EngineBit.DimEng1T4
                        Me.oDDj.JAR5T4Ds(iMap0).WrapToArray(Me.oDDj.IdxMaxRounded(iMap0))
                        Me.oDDj.run = True
                End Select
                ' Returns before the file is opened, so the reading block below only runs when the
                ' file exists and the stored count is nonzero.
                Exit Sub
            End If

            ' Opened read-only with FileShare.ReadWrite, so another handle may still have the file
            ' open for writing. Layout read: an Int32 count, then one key read before the loop and
            ' overwritten, then count keys. The loop's ii gives each key its 1-based position; a
            ' count of 3 adds keys at positions 1, 2 and 3.
            Using BR As New BinaryReader(File.Open(Me.FileNames(iMap0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                jmax = BR.ReadInt32
                ' The count stored in the file replaces this map's IdxsMax entry, and the total
                ' IdxMax is adjusted by the difference.
                Me.oDDj.IdxMax += jmax - Me.oDDj.IdxsMax(iMap0)
                Me.oDDj.IdxsMax(iMap0) = jmax

                ' Key width follows the engine bit: T1 reads 4-byte values into a UInt32, and T2
                ' to T4 read 8-byte values into a UInt64.
                Select Case Me.oDDj.EngineBit
                    Case EngineBit.DimEng1T1
                        ' This first value is overwritten by the loop's first read, so it is
                        ' consumed without being added.
                        Dim s As UInt32 = BR.ReadInt32
                        ' ii starts at 1, so the dictionary positions are 1-based and the last one
                        ' equals the count read from the file.
                        For ii = 1 To jmax
                            s = BR.ReadInt32
                            Me.oDDj.JAR5T1Ds(iMap0).Add(s, ii)
                        Next
                        ' Wrapped only after every key is added, using the rounded size for this
                        ' map rather than the raw count.
                        Me.oDDj.JAR5T1Ds(iMap0).WrapToArray(Me.oDDj.IdxMaxRounded(iMap0))
                        Me.oDDj.run = True
                    Case EngineBit.DimEng1T2
                        ' T2 to T4 follow the same pattern as T1 with 8-byte keys, so each record
                        ' takes 8 bytes in the file.
                        Dim s As UInt64 = BR.ReadInt64
                        For ii = 1 To jmax
                            s = BR.ReadInt64
                            Me.oDDj.JAR5T2Ds(iMap0).Add(s, ii)
                        Next
                        Me.oDDj.JAR5T2Ds(iMap0).WrapToArray(Me.oDDj.IdxMaxRounded(iMap0))
                        Me.oDDj.run = True
                    Case EngineBit.DimEng1T3
                        Dim s As UInt64 = BR.ReadUInt64
                        For ii = 1 To jmax
                            s = BR.ReadInt64
                            Me.oDDj.JAR5T3Ds(iMap0).Add(s, ii)
                        Next
                        Me.oDDj.JAR5T3Ds(iMap0).WrapToArray(Me.oDDj.IdxMaxRounded(iMap0))
                        Me.oDDj.run = True
                    Case EngineBit.DimEng1T4
                        Dim s As UInt64 = BR.ReadUInt64
                        For ii = 1 To jmax
                            s = BR.ReadInt64
                            Me.oDDj.JAR5T4Ds(iMap0).Add(s, ii)
                        Next
                        Me.oDDj.JAR5T4Ds(iMap0).WrapToArray(Me.oDDj.IdxMaxRounded(iMap0))
                        Me.oDDj.run = True
                End Select

            End Using
        End Sub

        ''' <summary>
        ''' Single-file load. It returns early for iDDj 0 or a missing file. It reads the file only
        ''' when the in-memory IdxMax is nonzero, and then replaces IdxMax with the count stored in
        ''' the file.
        ''' </summary>
        Private Sub BEngCNJopenSTD()
            Dim ii As Int32

            If Me.oDDj.iDDj = 0 Then Exit Sub

            ' With no file, the dictionaries, IdxMax and run stay exactly as they were.
            If Not FileExists(Me.FileName) Then Exit Sub

            ' A zero IdxMax skips the file even if it exists, so an entry known to be empty never
            ' opens it.
            Dim jmax As Int32 = Me.oDDj.IdxMax
            If jmax <> 0 Then

                Using BR As New BinaryReader(File.Open(Me.FileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    ' The stored count decides how many keys are read, and it replaces IdxMax
                    ' before the keys are added.
                    jmax = BR.ReadInt32
                    Me.oDDj.IdxMax = jmax

                    ' DimEng32 keys are 16-byte Decimals and DimEng1 keys are 8-byte Doubles. As
                    ' in the per-map reader, one value is read before the loop and then
                    ' overwritten. Other engine bits read only the count.
                    Select Case Me.oDDj.EngineBit
                        Case EngineBit.DimEng32
                            ' Consumed and overwritten by the loop's first read, so it is never
                            ' added.
                            Dim s As Decimal = BR.ReadDecimal
                            For ii = 1 To jmax
                                s = BR.ReadDecimal
                                Me.oDDj.JAR5128.Add(s, ii)
                            Next
                            Me.oDDj.JAR5128.WrapToArray(Me.oDDj.IdxMaxRounded)
                            Me.oDDj.run = True
                        Case EngineBit.DimEng1
                            ' Same pattern as the Decimal case, with 8 bytes per key.
                            Dim s As Double = BR.ReadDouble
                            For ii = 1 To jmax
                                s = BR.ReadDouble
                                Me.oDDj.JAR5064.Add(s, ii)
                            Next
                            Me.oDDj.JAR5064.WrapToArray(Me.oDDj.IdxMaxRounded)
                            Me.oDDj.run = True

                    End Select
                End Using

            End If

        End Sub

        ''' <summary>
        ''' Same guard and dispatch as BEngCNJopen, so an entry with iDDj 0 is never wrapped or
        ''' written.
        ''' </summary>
        Public Sub BEngCNJsave()
            If Me.oDDj.iDDj = 0 Then Exit Sub

            If Me.oDDj.ten Then
                Me.BEngCNJsaveTEN()
            Else
                Me.BEngCNJsaveSTD()
            End If

        End Sub

        ''' <summary>
        ''' First wraps every map's dictionary and sets run, whatever the saving policy. Then:
        ''' DoNotSave returns; Lazy without ForceSaving marks the entry Dirty and returns; shared
        ''' storage returns without touching Dirty. Only after those checks does it rewrite each map
        ''' file, sum the counts, store them in the catalog record and serialize the catalog XML.
        ''' </summary>
        Private Sub BEngCNJsaveTEN()
            Dim DDj As RecordDDj

            Try

                ' The wrapping happens before the policy checks, so the in-memory arrays are
                ' refreshed even when nothing is written to disk.
                For iMap0 As Int16 = 0 To Me.oDtb.MAPSnr0
                    Select Case Me.oDDj.EngineBit
                        Case EngineBit.DimEng1T1
                            Me.oDDj.JAR5T1Ds(iMap0).WrapToArray(Me.oDDj.IdxMaxRounded(iMap0))
                        Case EngineBit.DimEng1T2
                            Me.oDDj.JAR5T2Ds(iMap0).WrapToArray(Me.oDDj.IdxMaxRounded(iMap0))
                        Case EngineBit.DimEng1T3
                            Me.oDDj.JAR5T3Ds(iMap0).WrapToArray(Me.oDDj.IdxMaxRounded(iMap0))
                        Case EngineBit.DimEng1T4
                            Me.oDDj.JAR5T4Ds(iMap0).WrapToArray(Me.oDDj.IdxMaxRounded(iMap0))
                    End Select
                Next
                ' Set once after all maps are wrapped, rather than per map as in BEngCNJopenTENdo.
                Me.oDDj.run = True

                ' Exit Sub inside the Try still leaves through the outer Catch without an
                ' exception, so it returns normally.
                If ServerSettings.Default.SavingPolicy = SavingPolicyEnum.DoNotSave Then Exit Sub

                ' Under Lazy, Dirty records that the disk copy is behind; a later call with
                ' ForceSaving True writes it.
                If ServerSettings.Default.SavingPolicy = SavingPolicyEnum.Lazy AndAlso Not Me.ForceSaving Then
                    Me.oDDj.Dirty = True
                    Exit Sub
                End If

                ' With shared storage nothing is written and Dirty is left unchanged, unlike the
                ' Lazy branch.
                If Me.oStm.oDtb.KLSsharedStorage Then Exit Sub

                Try
                    ' Saving stays True while the files and the catalog are written. The inner
                    ' Finally and the outer Finally both set it back to False.
                    Me.oDDj.Saving = True
                    Dim jmax As Int32 = 0
                    ' Sized MAPSnr0 + 1 so that each map index 0 to MAPSnr0 has a slot.
                    Dim jmaxs(Me.oDtb.MAPSnr0) As Integer

                    ' Each map file is rewritten before its count is added. Counts 2, 0 and 5 give
                    ' jmax 7 and jmaxs {2, 0, 5}; the map with count 0 ends with no file.
                    For iMap0 As Int16 = 0 To Me.oDtb.MAPSnr0
                        Me.BEngCNJsaveTENdo(iMap0)
                        ' Reads IdxsMax after BEngCNJsaveTENdo has run, so the sum uses the same
                        ' counts that went into the file headers.
                        jmax += Me.oDDj.IdxsMax(iMap0)
                        jmaxs(iMap0) = Me.oDDj.IdxsMax(iMap0)
                    Next

                    Try
                        ' Fetches or creates the catalog record by the entry's name. On failure,
                        ' Dirty is set and the exception is re-thrown after Saving is cleared.
                        DDj = BEng_DB.BeMaintain_DDjRec(Me.oStm, Me.oDDj.nam)
                        DDj.jarrNr = jmax
                        ' Assigns the jmaxs array object itself. The record and, a few steps
                        ' later, oDDj.IdxsMax then share one array.
                        DDj.jarrsNr = jmaxs
                        ' The catalog is written only after both counts are on the record, so the
                        ' serialized catalog has the total and the per-map counts together.
                        oStm.oDtb.BeXmlDDjSerialize()
                        Me.oDDj.IdxMax = jmax
                        ' The entry takes the same total and array as the record, so IdxMax is the
                        ' sum of IdxsMax for every map.
                        Me.oDDj.IdxsMax = jmaxs
                    Catch ex As Exception
                        ' A failed catalog update leaves the entry Dirty, so a later save retries
                        ' it even though the map files were already rewritten.
                        Me.oDDj.Dirty = True
                        Throw
                    Finally
                        Me.oDDj.Saving = False
                    End Try
                    ' Cleared only after the catalog update succeeded; a failed update keeps the
                    ' entry dirty and passes the error on.
                    Me.oDDj.Dirty = False
                Finally
                    Me.oDDj.Saving = False
                End Try

            Catch
                Throw
            End Try

        End Sub

        ''' <summary>
        ''' Rewrites one map's file: it deletes the old file first, then, if the count is nonzero,
        ''' writes the Int32 count followed by every key of every Dic5 dictionary in enumeration
        ''' order.
        ''' </summary>
        Private Sub BEngCNJsaveTENdo(iMap0 As Int16)
            ' Deleted before the count check, so a map with count 0 ends with no file, which
            ' BEngCNJopenTENdo treats as the wrap-only case.
            FileKill(Me.FileNames(iMap0))

            ' Returns with the file deleted and nothing written.
            If Me.oDDj.IdxsMax(iMap0) = 0 Then Exit Sub

            Using BR As New BinaryWriter(File.Open(Me.FileNames(iMap0), FileMode.Create, FileAccess.Write, FileShare.Read))
                ' The header is IdxsMax(iMap0), not the number of keys enumerated below, so a
                ' reader relies on the two being equal.
                BR.Write(Me.oDDj.IdxsMax(iMap0))

                Select Case Me.oDDj.EngineBit
                    Case EngineBit.DimEng1T1
                        ' Each Dic5 element is a dictionary whose keys are written directly; the
                        ' values are not written. For T1 each key is a 4-byte UInt32, and for T2
                        ' to T4 each key is an 8-byte UInt64.
                        For Each D In Me.oDDj.JAR5T1Ds(iMap0).Dic5
                            For Each Kvp As UInt32 In D.Keys
                                BR.Write(Kvp)
                            Next
                        Next
                    Case EngineBit.DimEng1T2
                        For Each D In Me.oDDj.JAR5T2Ds(iMap0).Dic5
                            For Each Kvp As UInt64 In D.Keys
                                BR.Write(Kvp)
                            Next
                        Next
                    Case EngineBit.DimEng1T3
                        For Each D In Me.oDDj.JAR5T3Ds(iMap0).Dic5
                            For Each Kvp As UInt64 In D.Keys
                                BR.Write(Kvp)
                            Next
                        Next
                    Case EngineBit.DimEng1T4
                        For Each D In Me.oDDj.JAR5T4Ds(iMap0).Dic5
                            For Each Kvp As UInt64 In D.Keys
                                BR.Write(Kvp)
                            Next
                        Next
                End Select
            End Using
        End Sub

        ''' <summary>
        ''' Single-file save under the SLK_CNJ lock. It wraps the dictionary, sets run, and applies
        ''' the same policy checks as the per-map save. It then makes up to 10 write attempts, one
        ''' second apart. A failure in the catalog update is caught inside the attempt, so it marks
        ''' Dirty without causing a retry.
        ''' </summary>
        Private Sub BEngCNJsaveSTD()
            Dim DDj As RecordDDj

            ' Holding SLK_CNJ for the whole method means two saves of the same entry cannot wrap
            ' or write the file at the same time, including the one-second waits between retries.
            SyncLock Me.oDDj.SLK_CNJ
                Try
                    Select Case Me.oDDj.EngineBit
                        Case EngineBit.DimEng32
                            Me.oDDj.JAR5128.WrapToArray(Me.oDDj.IdxMaxRounded)
                        Case EngineBit.DimEng1
                            Me.oDDj.JAR5064.WrapToArray(Me.oDDj.IdxMaxRounded)
                    End Select
                    ' Set before the policy checks, so the in-memory entry counts as wrapped even
                    ' when nothing is saved.
                    Me.oDDj.run = True

                    ' Exit Sub leaves through the empty Finally and releases the lock normally.
                    If ServerSettings.Default.SavingPolicy = SavingPolicyEnum.DoNotSave Then Exit Sub

                    If ServerSettings.Default.SavingPolicy = SavingPolicyEnum.Lazy AndAlso Not Me.ForceSaving Then
                        Me.oDDj.Dirty = True
                        Exit Sub
                    End If

                    ' Shared storage skips writing and leaves Dirty unchanged.
                    If Me.oStm.oDtb.KLSsharedStorage Then Exit Sub

                    ' Only exceptions from deleting or writing the file cause another attempt. If
                    ' the file is locked twice, the third attempt runs after about two seconds of
                    ' waiting.
                    For ii = 1 To 10
                        Try
                            Me.oDDj.Saving = True

                            ' Deleted before the IdxMax check, so an entry with IdxMax 0 ends with
                            ' no file.
                            FileKill(Me.FileName)
                            ' The Int32 is used as a condition, so any nonzero IdxMax writes the
                            ' file and 0 skips it.
                            If Me.oDDj.IdxMax Then
                                Using BR As New BinaryWriter(File.Open(Me.FileName, FileMode.Create, FileAccess.Write, FileShare.Read))
                                    BR.Write(Me.oDDj.IdxMax)

                                    Select Case Me.oDDj.EngineBit
                                        Case EngineBit.DimEng32
                                            For Each D In Me.oDDj.JAR5128.Dic5
                                                For Each Kvp As Decimal In D.Keys
                                                    BR.Write(Kvp)
                                                Next
                                            Next
                                        Case EngineBit.DimEng1
                                            For Each D In Me.oDDj.JAR5064.Dic5
                                                For Each Kvp As Double In D.Keys
                                                    BR.Write(Kvp)
                                                Next
                                            Next
                                    End Select
                                End Using
                            End If

                            Try
                                Dim NEWrec = New RecordDDj(Me.oStm.oDtb)
                                ' Fetches or creates the catalog record by name. The RecordDDj
                                ' built just before is not used by the lines that follow.
                                DDj = BEng_DB.BeMaintain_DDjRec(Me.oStm, Me.oDDj.nam)
                                ' The stored count comes from the entry at index iDDj in oDtb.DDj,
                                ' not from the oDDj field directly.
                                DDj.jarrNr = Me.oStm.oDtb.DDj(Me.oDDj.iDDj).IdxMax
                                oStm.oDtb.BeXmlDDjSerialize()
                                ' Cleared only when the record update and the XML serialization
                                ' both finish.
                                Me.oDDj.Dirty = False
                            Catch ex As Exception
                                ' A catalog failure is caught here, so it neither triggers a retry
                                ' nor reaches the caller; it only leaves the entry Dirty.
                                Me.oDDj.Dirty = True
                            Finally
                                Me.oDDj.Saving = False
                            End Try

                            ' Reached only when the file part of the attempt did not throw, so a
                            ' success ends the retries at once.
                            Exit For
                        Catch ex As Exception
                            ' Blocks this thread for one second before the next attempt. After the
                            ' tenth failure the loop ends without raising an error.
                            System.Threading.Thread.Sleep(1000)
                        End Try
                    Next
                Finally
                End Try
            End SyncLock
        End Sub

    End Class

    ''' <summary>
    ''' Builds a clsENT for one DDe index and registers it in the session. xMin and xMax are read
    ''' from DDe once, in the constructor, so later changes to that DDe entry are not seen by Ctor.
    ''' </summary>
    Public Class ENTctorClass
        Public oENT As clsENT
        Private oStm As oStmType
        Private wDDe As Short
        ''' <summary>
        ''' Lower index bound of the entity, copied to IdxMin.
        ''' </summary>
        Private xMin As Int32
        Private xMax As Int32

        ''' <summary>
        ''' Reads DDe(wDDe) straight away, so wDDe must already be a valid index of oDtb.DDe.
        ''' </summary>
        Public Sub New(_oStm As oStmType, _wDDe As Short)
            Me.oStm = _oStm
            Me.wDDe = _wDDe
            Me.xMin = Me.oStm.oDtb.DDe(wDDe).xMin
            Me.xMax = Me.oStm.oDtb.DDe(wDDe).xMax
        End Sub

        ''' <summary>
        ''' Synchronous form: Ctor gets Nothing, so no event is set, and the built entity is
        ''' returned directly.
        ''' </summary>
        Public Function GetENT() As clsENT
            Me.Ctor(Nothing)
            Return oENT
        End Function

        ''' <summary>
        ''' The Object parameter matches the signature of a thread-pool WaitCallback. When state is
        ''' an AutoResetEvent it is set on completion, including after a failure, whose exception
        ''' still propagates once the event is set.
        ''' </summary>
        Public Sub Ctor(state As Object)

            Me.oENT = New clsENT
            Me.oENT.oDtb = Me.oStm.oDtb
            Try
                With Me.oENT
                    .iDDe = Me.wDDe
                    .iSrt = Me.oStm.oDtb.DDe(Me.wDDe).srt

                    .eIdx = Me.oStm.oDtb.DDe(Me.wDDe).idx

                    ' Built with the entity's index and upper bound before EntityLoad runs, so the
                    ' loader finds it ready.
                    .XCDR = New XCDRtype(Me.wDDe, Me.xMax)
                    ' Initial capacity xMax + 1 matches an index range from 0 to xMax.
                    .EntsMoreSidxList = New Dictionary(Of Short, EntsMoreSidxType)(Me.xMax + 1)

                    .IdxMin = Me.xMin
                    .IdxMax = Me.xMax

                    ' A nonzero idxOriginal takes priority, so the entity reads the vector files
                    ' of its original index. With idx 12 and idxOriginal 7 the files are named
                    ' E_000007 and not E_000012.
                    If Me.oStm.oDtb.DDe(Me.wDDe).idxOriginal = 0 Then
                        .PD_eidx = Me.oStm.oDtb.DDe(Me.wDDe).idx
                    Else
                        .PD_eidx = Me.oStm.oDtb.DDe(Me.wDDe).idxOriginal
                    End If

                    ' Format with "000000" pads to six digits: 7 becomes "000007". The four names
                    ' differ only in their extension.
                    .FileNameEnt = Me.oStm.oDtb.pathDbNam + "Vectors\" + "E_" + Format(.PD_eidx, "000000") + ".ent"
                    .FileNameCod = Me.oStm.oDtb.pathDbNam + "Vectors\" + "E_" + Format(.PD_eidx, "000000") + ".cod"
                    .FileNameDes = Me.oStm.oDtb.pathDbNam + "Vectors\" + "E_" + Format(.PD_eidx, "000000") + ".des"
                    .FileNamePtr = Me.oStm.oDtb.pathDbNam + "Vectors\" + "E_" + Format(.PD_eidx, "000000") + ".ptr"

                End With

                ' Runs after every field above is set, including the file names it depends on.
                Me.oENT.EntityLoad(Me.oStm)

                ' In the Exploring profile mode the entity is loaded but the session's entity
                ' table is left unchanged.
                If Me.oStm.oDtb.KLSprofileOn <> ClusterModule.KLSprofileModeEnum.Exploring Then
                    SyncLock Me.oStm.SessionDTB.SLK_oEnts
                        ' Grows the array so that wDDe is a valid index. With length 3 and wDDe 5,
                        ' ReDim Preserve gives upper bound 5, so length 6, and keeps the first
                        ' three entries.
                        If Me.oStm.SessionDTB.oEnt.Length < Me.wDDe + 1 Then
                            ReDim Preserve Me.oStm.SessionDTB.oEnt(Me.wDDe)
                        End If
                        ' A slot is created only when empty, so an existing clsSessionENT keeps
                        ' all its other state and only the two fields below are reset.
                        If IsNothing(Me.oStm.SessionDTB.oEnt(Me.wDDe)) Then
                            Me.oStm.SessionDTB.oEnt(Me.wDDe) = New clsSessionENT(Me.wDDe)
                        End If
                        ' Both fields are set under SLK_oEnts, so another thread holding that lock
                        ' never sees one of them updated without the other.
                        Me.oStm.SessionDTB.oEnt(Me.wDDe).NoMatch = False
                        Me.oStm.SessionDTB.oEnt(Me.wDDe).Index = TYPES_DB.ENTindexEnum.idx
                    End SyncLock
                End If
            Finally
                ' Runs even when construction or loading throws, so a thread waiting on the event
                ' is always released.
                If Not IsNothing(state) Then DirectCast(state, AutoResetEvent).Set()
            End Try

        End Sub
    End Class

    ''' <summary>
    ''' For one relation offset offs0 of an entity, builds an inverse index from each target value
    ''' to the entity indexes that point to it, and notes the (eIdx, offs0) pair in a shared list
    ''' when the server is not fully in memory.
    ''' </summary>
    Public Class EMLXthreadClass
        Public oENT As clsENT
        ''' <summary>
        ''' Used both to read XRELS and to find the DDr relation whose offs equals offs0 + 4.
        ''' </summary>
        Public offs0 As Short
        Private oDtb As oDtbType
        ''' <summary>
        ''' A list shared with the caller and appended to in place, so its contents outlive this
        ''' object.
        ''' </summary>
        Private TMPloaded As List(Of TypedPairFast(Of Int32, Short))
        ''' <summary>
        ''' Public so the caller can read the result after the thread ends; it is Nothing after a
        ''' failure.
        ''' </summary>
        Public ret As EntsMoreSidxType

        ''' <summary>
        ''' Takes oDtb from the entity itself, so the relation tables searched belong to the
        ''' entity's own database.
        ''' </summary>
        Public Sub New(_oENT As clsENT, _offs0 As Short, _TMPloaded As List(Of TypedPairFast(Of Int32, Short)))
            Me.oENT = _oENT
            Me.offs0 = _offs0
            Me.TMPloaded = _TMPloaded
            Me.oDtb = Me.oENT.oDtb
        End Sub

        ''' <summary>
        ''' Builds the forward offsets, finds the largest target, counts the entries per target,
        ''' allocates, then fills them in a second pass. Returns Nothing when no target is above 0
        ''' or when any step throws. The event, when given, is set in every case.
        ''' </summary>
        Public Function LoadEntsMoreSidx(state As Object) As THREADS.EntsMoreSidxType
            Try
                ret = New EntsMoreSidxType
                Try
                    ' Upper bound IdxMax, so entity indexes 1 to IdxMax fit and slot 0 stays 0.
                    ReDim ret.RelOffs.rIdx(Me.oENT.IdxMax)

                    ' Only indexes present in XRELS_keys get a value; every other index keeps 0
                    ' and is skipped by the later passes.
                    For Each ik As Int32 In Me.oENT.XCDR.XRELS_keys
                        ret.RelOffs.rIdx(ik) = Me.oENT.XCDR.XRELS_Get(ik, Me.offs0)
                    Next

                    ' Largest target value found among the forward offsets; it sets the upper
                    ' bound of Itm.
                    Dim MAX As Int32 = 0
                    For ii As Int32 = 1 To Me.oENT.IdxMax
                        If MAX < ret.RelOffs.rIdx(ii) Then MAX = ret.RelOffs.rIdx(ii)
                    Next


                    Dim iDDr As Int32

                    ' Looks at the first DDr relation whose left side maps to this entity and
                    ' whose offs is offs0 + 4. If the related entity's IdxMax is larger, MAX is
                    ' raised to it. The loop ends after that first match whichever branch runs.
                    ' With a data maximum of 40 and a related IdxMax of 55, MAX becomes 55.
                    For iDDr = 1 To Me.oDtb.DDrNr
                        ' EntTbl turns the relation's idxl into an entity number, which is then
                        ' compared with this entity's iDDe.
                        Dim xENT As Int16 = Me.oDtb.EntTbl(Me.oDtb.DDr(iDDr).idxl)
                        ' The And operator evaluates both sides even when the first is False.
                        If xENT = oENT.iDDe And Me.oDtb.DDr(iDDr).offs = Me.offs0 + 4 Then
                            Dim iENT2 As Int16 = Me.oDtb.EntTbl(Me.oDtb.DDr(iDDr).idxm)

                            ' Raising MAX gives Itm a slot for every index of the related entity,
                            ' even for indexes no entity points to.
                            If MAX < Me.oDtb.ENT(iENT2).IdxMax Then
                                MAX = Me.oDtb.ENT(iENT2).IdxMax
                            Else
                                ' Both branches leave the loop, so a second matching relation is
                                ' never looked at.
                                Exit For
                            End If
                            Exit For
                        End If

                    Next

                    ' Also taken when every offset is 0. The Finally still sets the event, and the
                    ' caller gets Nothing, the same as after an exception.
                    If MAX = 0 Then Return Nothing
                    ' Two-pass grouping. First the entries per target are counted; then each more
                    ' array gets its size and the counts are filled again as write positions. With
                    ' rIdx(1)=3, rIdx(2)=0 and rIdx(3)=3, Itm(3) ends with morenr 2 and more
                    ' holding 1 and 3 at positions 1 and 2, while entity 2 appears in no list.
                    ReDim ret.Itm(MAX)
                    For ii As Int32 = 1 To Me.oENT.IdxMax
                        If ret.RelOffs.rIdx(ii) > 0 Then
                            ret.Itm(ret.RelOffs.rIdx(ii)).morenr += 1
                        End If
                    Next

                    ' Allocates every slot from 0 to MAX, including targets with no entities,
                    ' which get a one-element array with morenr 0.
                    For ii As Int32 = 0 To MAX
                        ReDim ret.Itm(ii).more(ret.Itm(ii).morenr)
                        ret.Itm(ii).morenr = 0
                    Next
                    ' Entity indexes are visited in ascending order, so each more list is sorted
                    ' ascending.
                    For ii As Int32 = 1 To Me.oENT.IdxMax
                        If ret.RelOffs.rIdx(ii) > 0 Then
                            ret.Itm(ret.RelOffs.rIdx(ii)).morenr += 1
                            ret.Itm(ret.RelOffs.rIdx(ii)).more(ret.Itm(ret.RelOffs.rIdx(ii)).morenr) = ii
                        End If
                    Next

                    ' Assigned last, so a nonzero ItmNr means both passes finished; Clear checks
                    ' ItmNr before releasing.
                    ret.ItmNr = MAX
                    ' Only when the server is not fully in memory is the pair recorded. The
                    ' Contains check keeps the same (eIdx, offs0) pair from being added twice.
                    If Not ServerSettings.Default.InMemory Then
                        Dim tp As New TypedPairFast(Of Int32, Short)(Me.oENT.eIdx, Me.offs0)
                        If Not Me.TMPloaded.Contains(tp) Then
                            Me.TMPloaded.Add(tp)
                        End If
                    End If
                Catch ex As Exception
                    ' Any failure in the build discards the partial result, so callers see only a
                    ' complete index or Nothing.
                    ret = Nothing

                End Try
            Finally
                ' Runs after both the normal path and the early Return, so a waiting thread is
                ' released in every case.
                If Not IsNothing(state) Then DirectCast(state, AutoResetEvent).Set()
            End Try

            Return ret

        End Function

    End Class

    ''' <summary>
    ''' Loads and saves one DDv's keyed records. The constructor with a Boolean serves saves that
    ''' pass WaitForJoin on to the ten-mode save, and the one with a list serves loads, which may
    ''' add to TMPloaded. HereBookingNr is BookingNR captured at construction; each save stops as
    ''' soon as BookingNR has risen above it.
    ''' </summary>
    Public Class BAR5threadClass
        Private oDDv As DDvType
        Private oDtb As oDtbType
        ''' <summary>
        ''' Compared with oDDv.BookingNR before deleting and before each record is written, so a
        ''' save stops once BookingNR has moved past this captured value.
        ''' </summary>
        Private HereBookingNr As Integer
        Private TMPloaded As List(Of TypedPairFast(Of Int32, Short))
        ''' <summary>
        ''' Set only by the first constructor. An instance made with the list constructor passes
        ''' False.
        ''' </summary>
        Private WaitForJoin As Boolean
        Private oStm As oStmType

        ''' <summary>
        ''' Leaves TMPloaded as Nothing, so this form fits the save methods, which do not touch the
        ''' list.
        ''' </summary>
        Public Sub New(_oDtb As oDtbType, _oDDv As DDvType, _WaitForJoin As Boolean)
            Me.oDtb = _oDtb
            Me.oDDv = _oDDv
            Me.HereBookingNr = Me.oDDv.BookingNR
            Me.WaitForJoin = _WaitForJoin
        End Sub

        ''' <summary>
        ''' Provides the shared list that the load methods append to when doCheckToUnload is True.
        ''' </summary>
        Public Sub New(_oDtb As oDtbType, _oDDv As DDvType, _TMPloaded As List(Of TypedPairFast(Of Int32, Short)))
            Me.oDtb = _oDtb
            Me.oDDv = _oDDv
            Me.HereBookingNr = Me.oDDv.BookingNR
            Me.TMPloaded = _TMPloaded
        End Sub

        ''' <summary>
        ''' Does nothing for a DDv hidden in a slave profile. Otherwise, under SLK_DDV, it
        ''' dispatches on EngineBit: values above 10 go to the ten-mode object, DimEng32 and DimEng1
        ''' to the readers below. Any exception is swallowed after the DDv is reinitialized.
        ''' </summary>
        Public Sub BAR5loadDo(ForceInRAM As Boolean)
            ' Checked before the lock is taken, so a hidden DDv never waits on SLK_DDV.
            If Me.oDDv.hiddenInSlaveProfile Then Exit Sub

            ' The same lock is taken by BAR5save and BAR5PeriodsSet, so a load never overlaps a
            ' save or a period scan of the same DDv.
            SyncLock Me.oDDv.SLK_DDV
                Try
                    ' Case Is > 10 is tested first, so only engine bits of 10 or less reach the
                    ' two fixed-width cases.
                    Select Case Me.oDDv.EngineBit
                        Case Is > 10
                            Me.oDDv.BAR5TEN.Load(ForceInRAM)
                        Case BoardSharedStructures.EngineBit.DimEng32
                            Me.BAR5load128(Me.oDDv, ForceInRAM)
                        Case BoardSharedStructures.EngineBit.DimEng1
                            Me.BAR5load064(Me.oDDv, ForceInRAM)
                    End Select
                Catch ex As Exception
                    ' Keeps the global HBMPlogEvents value, sets it True while InitializeBAR5
                    ' runs, and then puts the previous value back.
                    Dim Xt = TYPES_DB.DB10params.HBMPlogEvents
                    TYPES_DB.DB10params.HBMPlogEvents = True
                    Me.oDDv.InitializeBAR5(Me.oStm, True, True, False, False, -1, False)
                    TYPES_DB.DB10params.HBMPlogEvents = Xt

                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' Loads the records keyed by (Int32, Decimal). tryInRAM is True when the server is fully
        ''' in memory or the DDv is marked InRAM, and otherwise follows ForceInRAM. A DDv already
        ''' held in RAM is never reduced to keys only. A DDv already loaded in the requested mode is
        ''' left as it is. A mode change discards the dictionary and reloads it.
        ''' </summary>
        Private Sub BAR5load128(oDDv As DDvType, ForceInRAM As Boolean)

            ' Either global in-memory mode or the DDv's own InRAM flag forces a full load,
            ' whatever ForceInRAM says.
            Dim doCheckToLoad As Boolean = BoardSharedStructures.ServerSettings.Default.InMemory OrElse oDDv.InRAM
            ' Example: InMemory False and InRAM False with ForceInRAM True give True. All three
            ' False give False.
            Dim tryInRAM = If(doCheckToLoad, True, ForceInRAM)
            ' A keys-only request against data already fully in RAM returns without change, so
            ' full data is never replaced by keys alone.
            If Not tryInRAM And oDDv.InRAMok Then Exit Sub

            Dim doCheckToUnload As Boolean = False

            ' When on-demand unloading is enabled and the DDv is not pinned InRAM, the load is
            ' noted in TMPloaded below.
            If DB10params.CubesOnDemand.Unloading And Not oDDv.InRAM Then
                doCheckToUnload = True
            End If

            ' Already loaded in the same mode: nothing to do. In the other mode: the dictionary is
            ' replaced by an empty one, so the read below runs again, and the change is noted.
            If oDDv.BAR5Loaded Then
                If tryInRAM = oDDv.InRAMok Then Exit Sub

                ' An empty dictionary makes the Count = 0 check below true, which is what forces
                ' the file to be read again.
                oDDv.BAR5128 = New BAR5128type
                doCheckToUnload = True
            End If
            ' Set before the file check, so a missing file still updates InRAMok and BookingNeeded
            ' while BAR5Loaded keeps its old value.
            oDDv.InRAMok = tryInRAM
            oDDv.BookingNeeded = False

            ' Returns before BAR5Loaded is set, so a DDv without a file never counts as loaded.
            If Not FileExists(oDDv.BAR5filename) Then Exit Sub

            Dim Count As Int32
            Dim keya As Int64
            Dim skey As TypedPairFast(Of Int32, Decimal)
            Dim cX As Short
            Dim tmpBAR5 As BAR5128type

            If doCheckToUnload Then
                ' Both components are negated, so for positive indexes the pair cannot equal a
                ' positive (eIdx, offs0) pair such as the ones LoadEntsMoreSidx adds to a list of
                ' the same type.
                Dim tp As New TypedPairFast(Of Int32, Short)(-oDDv.idx, -oDDv.iDDv)
                If Not Me.TMPloaded.Contains(tp) Then
                    Me.TMPloaded.Add(tp) 'set UNvanished dtb
                End If
            End If

            ' A dictionary that already holds keys is not read again; only BAR5Loaded is set.
            If oDDv.BAR5128.Count = 0 Then

                ' Layout: an Int32 count, then for each record an Int32 key part, a 16-byte
                ' Decimal key part, an Int64 position and the flag bytes, followed by data that
                ' depends on typ. The writer stores Position + 8 as the Int64, which is the offset
                ' where that record's flag bytes start.
                Using BR As New BinaryReader(File.Open(oDDv.BAR5filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    Count = BR.ReadInt32
                    tmpBAR5 = New BAR5128type(Count)

                    '--------------DIP---------------
                    If oDDv.InRAMok Then
                        Select Case oDDv.typ
                            Case 1
                                oDDv.BAR5lstS = New BAR5lstStype(oDDv, Count)
                            Case 2
                                oDDv.BAR5lstD = New BAR5lstDtype(oDDv, Count)
                            Case 3
                                oDDv.BAR5lstI = New List(Of BAR5typeI)(Count)
                            Case 4
                                oDDv.BAR5lstC = New BAR5lstCtype(oDDv, Count)
                            Case 5
                                oDDv.BAR5lstT1 = New List(Of BAR5typeT1)(Count)
                            Case 7
                                oDDv.BAR5lstG = New List(Of BAR5typeG)(Count)
                            Case 8
                                oDDv.BAR5lstT3 = New List(Of BAR5typeT3)(Count)
                            Case 10
                                oDDv.BAR5lstBit = New List(Of BAR5typeBit)(Count)
                        End Select

                        ' isImported stays True for a DDv that is not profiled. For a profiled one
                        ' it is recomputed per record: the row's InStatus in Profile_JarrModList
                        ' must be set (or no list exists), and ProfileInstatH must accept the
                        ' Decimal key part.
                        Dim importing As Boolean = oDDv.Profiled
                        Dim isImported As Boolean = True
                        For ii = 1 To Count
                            skey = New TypedPairFast(Of Int32, Decimal)(BR.ReadInt32, BR.ReadDecimal)
                            ' InStatus is read only when the list exists, so a missing list never
                            ' causes a null lookup here.
                            If importing Then isImported = (IsNothing(oDDv.Profile_JarrModList) OrElse oDDv.Profile_JarrModList(skey.First).InStatus) AndAlso oDDv.ProfileInstatH(skey.Second)

                            Select Case oDDv.typ
                                Case 1
                                    ' Flags are read as h_FLD_UB_bytes + 1 raw bytes and kept as a
                                    ' BitArray; cX is the upper bound of the Single values that
                                    ' follow.
                                    Dim valueS As New BAR5typeS(oDDv.h_FLD_UB_bytes)
                                    Dim BitArr(oDDv.h_FLD_UB_bytes) As Byte
                                    valueS.pos = BR.ReadInt64

                                    For ii1 As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                        BitArr(ii1) = BR.ReadByte
                                    Next

                                    ' The BitArray constructor takes 8 flags from each byte, least
                                    ' significant bit first.
                                    valueS.BitArr = New System.Collections.BitArray(BitArr)

                                    ' An Int16 upper bound, so 3 means four values follow.
                                    cX = BR.ReadInt16

                                    ' A skipped record's values are still read, so the stream
                                    ' stays at the next record's start, but nothing is added to
                                    ' the list or the dictionary.
                                    If Not isImported Then
                                        For ii1 As Int16 = 0 To cX
                                            BR.ReadSingle()
                                        Next
                                        Continue For
                                    End If

                                    ' Upper bound cX, so vals has one slot per stored value.
                                    ReDim valueS.vals(cX)
                                    If importing Then
                                        Dim bArr1 = valueS.BitArr
                                        Dim nn As Int32 = -1

                                        ' Each set flag bit owns the next stored value, in order.
                                        ' A value is kept only when SelJ marks its bit, or when no
                                        ' modification list exists; the others
                                        ' are read and dropped, and their slot keeps its default.
                                        ' With bits set at 0, 2 and 5 and only bit 2 selected,
                                        ' vals(1) is filled while vals(0) and vals(2) stay empty.
                                        ' The number of set bits must equal cX + 1, or the stream
                                        ' misaligns.
                                        For ii1 As Int32 = 0 To oDDv.h_FLD_UB
                                            If bArr1(ii1) Then
                                                nn += 1
                                                If IsNothing(oDDv.Profile_JarrModList) OrElse oDDv.Profile_JarrModList(skey.First).SelJ(ii1) = 1 Then
                                                    valueS.vals(nn) = BR.ReadSingle()
                                                Else
                                                    BR.ReadSingle()
                                                End If
                                            End If
                                        Next
                                    Else
                                        For ii1 As Int16 = 0 To cX
                                            valueS.vals(ii1) = BR.ReadSingle()
                                        Next
                                    End If

                                    ' The index is the list's count before the Add, so records get
                                    ' 0, 1, 2 in read order; the third stored record maps to 2.
                                    keya = oDDv.BAR5lstS.Count
                                    tmpBAR5.Add(skey, keya)
                                    oDDv.BAR5lstS.Add(valueS)

                                Case 2
                                    ' Same layout and selection as type 1, but with 8-byte Double
                                    ' values kept in BAR5lstD.
                                    Dim valueS As New BAR5typeD(oDDv.h_FLD_UB_bytes)
                                    Dim BitArr(oDDv.h_FLD_UB_bytes) As Byte
                                    valueS.pos = BR.ReadInt64

                                    For ii1 As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                        BitArr(ii1) = BR.ReadByte
                                    Next

                                    valueS.BitArr = New System.Collections.BitArray(BitArr)

                                    cX = BR.ReadInt16

                                    If Not isImported Then
                                        For ii1 As Int16 = 0 To cX
                                            BR.ReadDouble()
                                        Next
                                        Continue For
                                    End If

                                    ' Same sizing rule as type 1: cX + 1 slots.
                                    ReDim valueS.vals(cX)
                                    If importing Then
                                        Dim bArr1 = valueS.BitArr
                                        Dim nn As Int32 = -1

                                        For ii1 As Int32 = 0 To oDDv.h_FLD_UB
                                            If bArr1(ii1) Then
                                                nn += 1
                                                If IsNothing(oDDv.Profile_JarrModList) OrElse oDDv.Profile_JarrModList(skey.First).SelJ(ii1) = 1 Then
                                                    valueS.vals(nn) = BR.ReadDouble()
                                                Else
                                                    BR.ReadDouble()
                                                End If
                                            End If
                                        Next
                                    Else
                                        For ii1 As Int16 = 0 To cX
                                            valueS.vals(ii1) = BR.ReadDouble()
                                        Next
                                    End If

                                    keya = oDDv.BAR5lstD.Count
                                    tmpBAR5.Add(skey, keya)
                                    oDDv.BAR5lstD.Add(valueS)


                                Case 3
                                    ' Type 3 keeps the flag bytes raw in bits and stores Int16
                                    ' values. A BitArray is built from the bytes only when the
                                    ' profile selection needs it.
                                    Dim valueS As New BAR5typeI(oDDv.h_FLD_UB_bytes)

                                    valueS.pos = BR.ReadInt64

                                    For ii1 As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                        ' Stored as they are, so bit tests run on a BitArray built
                                        ' from bits when needed.
                                        valueS.bits(ii1) = BR.ReadByte
                                    Next

                                    cX = BR.ReadInt16
                                    If Not isImported Then
                                        For ii1 As Int16 = 0 To cX
                                            BR.ReadInt16()
                                        Next
                                        Continue For
                                    End If

                                    ReDim valueS.vals(cX)
                                    If importing Then
                                        ' Built per record only when importing, so the unprofiled
                                        ' path does no BitArray work.
                                        Dim bArr1 As New System.Collections.BitArray(valueS.bits)
                                        Dim nn As Int32 = -1

                                        For ii1 As Int32 = 0 To oDDv.h_FLD_UB
                                            If bArr1(ii1) Then
                                                nn += 1
                                                If IsNothing(oDDv.Profile_JarrModList) OrElse oDDv.Profile_JarrModList(skey.First).SelJ(ii1) = 1 Then
                                                    valueS.vals(nn) = BR.ReadInt16()
                                                Else
                                                    BR.ReadInt16()
                                                End If
                                            End If
                                        Next
                                    Else
                                        For ii1 As Int16 = 0 To cX
                                            valueS.vals(ii1) = BR.ReadInt16()
                                        Next
                                    End If

                                    keya = oDDv.BAR5lstI.Count
                                    tmpBAR5.Add(skey, keya)
                                    oDDv.BAR5lstI.Add(valueS)


                                Case 4
                                    ' Type 4 has the same layout as type 2, with Double values
                                    ' kept in BAR5lstC.
                                    Dim valueS As New BAR5typeC(oDDv.h_FLD_UB_bytes)
                                    Dim BitArr(oDDv.h_FLD_UB_bytes) As Byte
                                    valueS.pos = BR.ReadInt64

                                    For ii1 As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                        BitArr(ii1) = BR.ReadByte
                                    Next

                                    valueS.BitArr = New System.Collections.BitArray(BitArr)

                                    cX = BR.ReadInt16
                                    If Not isImported Then
                                        For ii1 As Int16 = 0 To cX
                                            BR.ReadDouble()
                                        Next
                                        Continue For
                                    End If

                                    ReDim valueS.vals(cX)
                                    If importing Then
                                        Dim bArr1 = valueS.BitArr
                                        Dim nn As Int32 = -1

                                        For ii1 As Int32 = 0 To oDDv.h_FLD_UB
                                            If bArr1(ii1) Then
                                                nn += 1
                                                If IsNothing(oDDv.Profile_JarrModList) OrElse oDDv.Profile_JarrModList(skey.First).SelJ(ii1) = 1 Then
                                                    valueS.vals(nn) = BR.ReadDouble()
                                                Else
                                                    BR.ReadDouble()
                                                End If
                                            End If
                                        Next
                                    Else
                                        For ii1 As Int16 = 0 To cX
                                            valueS.vals(ii1) = BR.ReadDouble()
                                        Next
                                    End If

                                    keya = oDDv.BAR5lstC.Count
                                    tmpBAR5.Add(skey, keya)
                                    oDDv.BAR5lstC.Add(valueS)


                                Case 5
                                    ' Type 5 stores length-prefixed strings as
                                    ' BinaryReader.ReadString reads them, and StrLen grows to the
                                    ' longest string kept.
                                    Dim valueS As New BAR5typeT1(oDDv.h_FLD_UB_bytes)
                                    valueS.pos = BR.ReadInt64

                                    For ii1 As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                        valueS.bits(ii1) = BR.ReadByte
                                    Next

                                    cX = BR.ReadInt16
                                    If Not isImported Then
                                        For ii1 As Int16 = 0 To cX
                                            BR.ReadString()
                                        Next
                                        Continue For
                                    End If
                                    ReDim valueS.vals(cX)
                                    If importing Then
                                        Dim bArr1 As New System.Collections.BitArray(valueS.bits)
                                        Dim nn As Int32 = -1

                                        For ii1 As Int32 = 0 To oDDv.h_FLD_UB
                                            If bArr1(ii1) Then
                                                nn += 1
                                                If IsNothing(oDDv.Profile_JarrModList) OrElse oDDv.Profile_JarrModList(skey.First).SelJ(ii1) = 1 Then
                                                    valueS.vals(nn) = BR.ReadString()
                                                    ' StrLen only ever grows, and strings from skipped
                                                    ' records or unselected slots are not counted.
                                                    oDDv.StrLen = Math.Max(oDDv.StrLen, Len(valueS.vals(nn)))
                                                Else
                                                    BR.ReadString()
                                                End If
                                            End If
                                        Next
                                    Else
                                        For ii1 As Int16 = 0 To cX
                                            valueS.vals(ii1) = BR.ReadString()
                                            oDDv.StrLen = Math.Max(oDDv.StrLen, Len(valueS.vals(ii1)))
                                        Next
                                    End If

                                    ' Type 5 records get their index in BAR5lstT1 in the same way
                                    ' as the other types.
                                    keya = oDDv.BAR5lstT1.Count
                                    tmpBAR5.Add(skey, keya)
                                    oDDv.BAR5lstT1.Add(valueS)


                                Case 7
                                    ' Type 7 values are stored as OLE Automation date Doubles and
                                    ' turned into DateTime with FromOADate; the writers store them
                                    ' back with ToOADate.
                                    Dim valueS As New BAR5typeG(oDDv.h_FLD_UB_bytes)
                                    valueS.pos = BR.ReadInt64

                                    For ii1 As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                        valueS.bits(ii1) = BR.ReadByte
                                    Next

                                    cX = BR.ReadInt16
                                    If Not isImported Then
                                        For ii1 As Int16 = 0 To cX
                                            BR.ReadDouble()
                                        Next
                                        Continue For
                                    End If

                                    ReDim valueS.vals(cX)
                                    If importing Then
                                        Dim bArr1 As New System.Collections.BitArray(valueS.bits)
                                        Dim nn As Int32 = -1

                                        For ii1 As Int32 = 0 To oDDv.h_FLD_UB
                                            If bArr1(ii1) Then
                                                nn += 1
                                                If IsNothing(oDDv.Profile_JarrModList) OrElse oDDv.Profile_JarrModList(skey.First).SelJ(ii1) = 1 Then
                                                    ' Each selected slot gets the DateTime converted
                                                    ' from the stored Double, and an unselected one
                                                    ' keeps DateTime's default.
                                                    valueS.vals(nn) = DateTime.FromOADate(BR.ReadDouble())
                                                Else
                                                    BR.ReadDouble()
                                                End If
                                            End If
                                        Next
                                    Else
                                        For ii1 As Int16 = 0 To cX
                                            valueS.vals(ii1) = DateTime.FromOADate(BR.ReadDouble())
                                        Next
                                    End If

                                    keya = oDDv.BAR5lstG.Count
                                    tmpBAR5.Add(skey, keya)
                                    oDDv.BAR5lstG.Add(valueS)

                                Case 8
                                    ' Type 8 has no values, only the flag bytes and an Int32 page
                                    ' index, and its records are kept even when isImported is
                                    ' False.
                                    Dim valueS As New BAR5typeT3(oDDv.h_FLD_UB_bytes)
                                    valueS.pos = BR.ReadInt64

                                    For ii1 As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                        valueS.bits(ii1) = BR.ReadByte
                                    Next
                                    ' The page index read from the file sits right after the flag
                                    ' bytes.
                                    valueS.pagIdx = BR.ReadInt32
                                    ' BlobPagIdx ends as the highest page index among the loaded
                                    ' records, and never goes below its previous value.
                                    oDDv.BlobPagIdx = Math.Max(oDDv.BlobPagIdx, valueS.pagIdx)

                                    keya = oDDv.BAR5lstT3.Count
                                    tmpBAR5.Add(skey, keya)
                                    oDDv.BAR5lstT3.Add(valueS)

                                Case 10

                                    ' Type 10 always uses 2048 flag bytes (upper bound 2047),
                                    ' whatever h_FLD_UB_bytes says, and has no separate values.
                                    Dim valueS As New BAR5typeBit(2047)
                                    valueS.pos = BR.ReadInt64

                                    For ii1 As Int16 = 0 To 2047
                                        valueS.bits(ii1) = BR.ReadByte
                                    Next

                                    keya = oDDv.BAR5lstBit.Count
                                    tmpBAR5.Add(skey, keya)
                                    oDDv.BAR5lstBit.Add(valueS)

                            End Select

                        Next

                    ElseIf oDDv.typ = 5 Then
                        ' Keys-only reading for type 5: the dictionary maps each key to the file
                        ' position stored with it. The flag bytes are skipped with h_FLD_NR_bytes,
                        ' so the stream stays aligned only while that equals h_FLD_UB_bytes + 1.
                        ' Strings are read just to move past them.
                        For ii = 1 To Count
                            skey = New TypedPairFast(Of Int32, Decimal)(BR.ReadInt32, BR.ReadDecimal)
                            ' Here keya is the stored file offset, not a list index. For the first
                            ' record of a Decimal-keyed file it is 32: 4 bytes of count, 20 bytes
                            ' of key and 8 bytes of position.
                            keya = BR.ReadInt64

                            ' Skips the flags without keeping them; nothing else is kept apart
                            ' from the key and its offset.
                            BR.ReadBytes(oDDv.h_FLD_NR_bytes)
                            cX = BR.ReadInt16
                            For ii1 As Int16 = 0 To cX
                                BR.ReadString()
                            Next

                            tmpBAR5.Add(skey, keya)
                        Next

                    ElseIf oDDv.typ = 8 Then
                        ' Keys-only reading for type 8 skips the flags and the Int32 page index,
                        ' so BlobPagIdx is not updated in this mode.
                        For ii = 1 To Count
                            skey = New TypedPairFast(Of Int32, Decimal)(BR.ReadInt32, BR.ReadDecimal)
                            keya = BR.ReadInt64

                            BR.ReadBytes(oDDv.h_FLD_NR_bytes)
                            BR.ReadInt32()

                            tmpBAR5.Add(skey, keya)
                        Next

                    ElseIf oDDv.typ = 10 Then
                        ' Type 10 skips a fixed 2048 bytes, matching the full path.
                        For ii = 1 To Count
                            skey = New TypedPairFast(Of Int32, Decimal)(BR.ReadInt32, BR.ReadDecimal)
                            keya = BR.ReadInt64

                            BR.ReadBytes(2048)
                            tmpBAR5.Add(skey, keya)
                        Next

                    Else
                        ' Keys-only reading for fixed-width types skips (cX + 1) × typSize value
                        ' bytes. A stored cX of 3 with typSize 8 skips 32 bytes.
                        For ii = 1 To Count
                            skey = New TypedPairFast(Of Int32, Decimal)(BR.ReadInt32, BR.ReadDecimal)

                            keya = BR.ReadInt64

                            BR.ReadBytes(oDDv.h_FLD_NR_bytes)
                            ' The stored value is an upper bound, so adding 1 gives the value
                            ' count.
                            cX = BR.ReadInt16 + 1
                            ' Works only while every value of this type takes exactly typSize
                            ' bytes in the file.
                            BR.ReadBytes(cX * oDDv.typSize)

                            tmpBAR5.Add(skey, keya)
                        Next
                    End If

                End Using

                ' Called once all keys are added, so tpKeys is rebuilt from the complete set.
                tmpBAR5.tpKeysReset()
                ' The DDv receives the dictionary only after the whole file has been read. If
                ' reading throws, the previous dictionary stays, although the per-type list may
                ' already have been replaced.
                oDDv.BAR5128 = tmpBAR5
            End If
            ' Also set when the read was skipped because the dictionary already held keys.
            oDDv.BAR5Loaded = True

        End Sub

        ''' <summary>
        ''' Same decision logic and file layout as BAR5load128, with a (Int32, Double) key that
        ''' takes 12 bytes. It also returns early for a profiled DDv whose iBiggest flag is not set.
        ''' </summary>
        Private Sub BAR5load064(oDDv As DDvType, ForceInRAM As Boolean)
            Dim doCheckToLoad As Boolean = BoardSharedStructures.ServerSettings.Default.InMemory OrElse oDDv.InRAM
            Dim tryInRAM = If(doCheckToLoad, True, ForceInRAM)
            If Not tryInRAM And oDDv.InRAMok Then Exit Sub

            Dim doCheckToUnload As Boolean = False

            If DB10params.CubesOnDemand.Unloading And Not oDDv.InRAM Then
                doCheckToUnload = True
            End If

            If oDDv.BAR5Loaded Then
                If tryInRAM = oDDv.InRAMok Then Exit Sub

                oDDv.BAR5064 = New BAR5064type
                doCheckToUnload = True
            End If
            oDDv.InRAMok = tryInRAM
            oDDv.BookingNeeded = False

            If Not FileExists(oDDv.BAR5filename) Then Exit Sub
            ' Placed after InRAMok and BookingNeeded are set, so such a DDv takes the new flags
            ' while BAR5Loaded keeps its old value.
            If oDDv.Profiled AndAlso Not oDDv.iBiggest Then Exit Sub

            Dim Count As Int32
            Dim keya As Int64
            Dim skey As TypedPairFast(Of Int32, Double)
            Dim cX As Short
            Dim tmpBAR5 As BAR5064type

            If doCheckToUnload Then
                Dim tp As New TypedPairFast(Of Int32, Short)(-oDDv.idx, -oDDv.iDDv)
                If Not Me.TMPloaded.Contains(tp) Then
                    Me.TMPloaded.Add(tp) 'set UNvanished dtb
                End If
            End If

            ' As in the Decimal reader, a non-empty dictionary is kept and only BAR5Loaded is set.
            If oDDv.BAR5064.Count = 0 Then

                Using BR As New BinaryReader(File.Open(oDDv.BAR5filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    Count = BR.ReadInt32
                    tmpBAR5 = New BAR5064type(Count)

                    '--------------DIP---------------
                    If oDDv.InRAMok Then
                        Select Case oDDv.typ
                            Case 1
                                oDDv.BAR5lstS = New BAR5lstStype(oDDv, Count)
                            Case 2
                                oDDv.BAR5lstD = New BAR5lstDtype(oDDv, Count)
                            Case 3
                                oDDv.BAR5lstI = New List(Of BAR5typeI)(Count)
                            Case 4
                                oDDv.BAR5lstC = New BAR5lstCtype(oDDv, Count)
                            Case 5
                                oDDv.BAR5lstT1 = New List(Of BAR5typeT1)(Count)
                            Case 7
                                oDDv.BAR5lstG = New List(Of BAR5typeG)(Count)
                            Case 8
                                oDDv.BAR5lstT3 = New List(Of BAR5typeT3)(Count)
                            Case 10
                                oDDv.BAR5lstBit = New List(Of BAR5typeBit)(Count)
                        End Select

                        Dim importing As Boolean = oDDv.Profiled
                        Dim isImported As Boolean = True
                        For ii = 1 To Count
                            ' The Double key part takes 8 bytes, so the first record's stored
                            ' position in this layout is 24: 4 bytes of count, 12 bytes of key and
                            ' 8 bytes of position.
                            skey = New TypedPairFast(Of Int32, Double)(BR.ReadInt32, BR.ReadDouble)
                            ' Same selection rule as the Decimal reader, except that
                            ' ProfileInstatH receives the Double key part.
                            If importing Then isImported = (IsNothing(oDDv.Profile_JarrModList) OrElse oDDv.Profile_JarrModList(skey.First).InStatus) AndAlso oDDv.ProfileInstatH(skey.Second)

                            Select Case oDDv.typ
                                Case 1
                                    Dim valueS As New BAR5typeS(oDDv.h_FLD_UB_bytes)
                                    Dim BitArr(oDDv.h_FLD_UB_bytes) As Byte
                                    valueS.pos = BR.ReadInt64

                                    For ii1 As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                        BitArr(ii1) = BR.ReadByte
                                    Next

                                    valueS.BitArr = New System.Collections.BitArray(BitArr)

                                    cX = BR.ReadInt16

                                    If Not isImported Then
                                        For ii1 As Int16 = 0 To cX
                                            BR.ReadSingle()
                                        Next
                                        Continue For
                                    End If

                                    ReDim valueS.vals(cX)
                                    If importing Then
                                        Dim bArr1 = valueS.BitArr
                                        Dim nn As Int32 = -1

                                        For ii1 As Int32 = 0 To oDDv.h_FLD_UB
                                            If bArr1(ii1) Then
                                                nn += 1
                                                If IsNothing(oDDv.Profile_JarrModList) OrElse oDDv.Profile_JarrModList(skey.First).SelJ(ii1) = 1 Then
                                                    valueS.vals(nn) = BR.ReadSingle()
                                                Else
                                                    BR.ReadSingle()
                                                End If
                                            End If
                                        Next
                                    Else
                                        For ii1 As Int16 = 0 To cX
                                            valueS.vals(ii1) = BR.ReadSingle()
                                        Next
                                    End If

                                    keya = oDDv.BAR5lstS.Count
                                    tmpBAR5.Add(skey, keya)
                                    oDDv.BAR5lstS.Add(valueS)

                                Case 2
                                    Dim valueS As New BAR5typeD(oDDv.h_FLD_UB_bytes)
                                    Dim BitArr(oDDv.h_FLD_UB_bytes) As Byte
                                    valueS.pos = BR.ReadInt64

                                    For ii1 As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                        BitArr(ii1) = BR.ReadByte
                                    Next

                                    valueS.BitArr = New System.Collections.BitArray(BitArr)

                                    cX = BR.ReadInt16

                                    If Not isImported Then
                                        For ii1 As Int16 = 0 To cX
                                            BR.ReadDouble()
                                        Next
                                        Continue For
                                    End If

                                    ReDim valueS.vals(cX)
                                    If importing Then
                                        Dim bArr1 = valueS.BitArr
                                        Dim nn As Int32 = -1

                                        For ii1 As Int32 = 0 To oDDv.h_FLD_UB
                                            If bArr1(ii1) Then
                                                nn += 1
                                                If IsNothing(oDDv.Profile_JarrModList) OrElse oDDv.Profile_JarrModList(skey.First).SelJ(ii1) = 1 Then
                                                    valueS.vals(nn) = BR.ReadDouble()
                                                Else
                                                    BR.ReadDouble()
                                                End If
                                            End If
                                        Next
                                    Else
                                        For ii1 As Int16 = 0 To cX
                                            valueS.vals(ii1) = BR.ReadDouble()
                                        Next
                                    End If

                                    keya = oDDv.BAR5lstD.Count
                                    tmpBAR5.Add(skey, keya)
                                    oDDv.BAR5lstD.Add(valueS)


                                Case 3
                                    Dim valueS As New BAR5typeI(oDDv.h_FLD_UB_bytes)

                                    valueS.pos = BR.ReadInt64

                                    For ii1 As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                        valueS.bits(ii1) = BR.ReadByte
                                    Next

                                    cX = BR.ReadInt16
                                    If Not isImported Then
                                        For ii1 As Int16 = 0 To cX
                                            BR.ReadInt16()
                                        Next
                                        Continue For
                                    End If

                                    ReDim valueS.vals(cX)
                                    If importing Then
                                        Dim bArr1 As New System.Collections.BitArray(valueS.bits)
                                        Dim nn As Int32 = -1

                                        For ii1 As Int32 = 0 To oDDv.h_FLD_UB
                                            If bArr1(ii1) Then
                                                nn += 1
                                                If IsNothing(oDDv.Profile_JarrModList) OrElse oDDv.Profile_JarrModList(skey.First).SelJ(ii1) = 1 Then
                                                    valueS.vals(nn) = BR.ReadInt16()
                                                Else
                                                    BR.ReadInt16()
                                                End If
                                            End If
                                        Next
                                    Else
                                        For ii1 As Int16 = 0 To cX
                                            valueS.vals(ii1) = BR.ReadInt16()
                                        Next
                                    End If

                                    keya = oDDv.BAR5lstI.Count
                                    tmpBAR5.Add(skey, keya)
                                    oDDv.BAR5lstI.Add(valueS)


                                Case 4
                                    Dim valueS As New BAR5typeC(oDDv.h_FLD_UB_bytes)
                                    Dim BitArr(oDDv.h_FLD_UB_bytes) As Byte
                                    valueS.pos = BR.ReadInt64

                                    For ii1 As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                        BitArr(ii1) = BR.ReadByte
                                    Next

                                    valueS.BitArr = New System.Collections.BitArray(BitArr)

                                    cX = BR.ReadInt16
                                    If Not isImported Then
                                        For ii1 As Int16 = 0 To cX
                                            BR.ReadDouble()
                                        Next
                                        Continue For
                                    End If

                                    ReDim valueS.vals(cX)
                                    If importing Then
                                        Dim bArr1 = valueS.BitArr
                                        Dim nn As Int32 = -1

                                        For ii1 As Int32 = 0 To oDDv.h_FLD_UB
                                            If bArr1(ii1) Then
                                                nn += 1
                                                If IsNothing(oDDv.Profile_JarrModList) OrElse oDDv.Profile_JarrModList(skey.First).SelJ(ii1) = 1 Then
                                                    valueS.vals(nn) = BR.ReadDouble()
                                                Else
                                                    BR.ReadDouble()
                                                End If
                                            End If
                                        Next
                                    Else
                                        For ii1 As Int16 = 0 To cX
                                            valueS.vals(ii1) = BR.ReadDouble()
                                        Next
                                    End If

                                    keya = oDDv.BAR5lstC.Count
                                    tmpBAR5.Add(skey, keya)
                                    oDDv.BAR5lstC.Add(valueS)


                                Case 5
                                    Dim valueS As New BAR5typeT1(oDDv.h_FLD_UB_bytes)
                                    valueS.pos = BR.ReadInt64

                                    For ii1 As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                        valueS.bits(ii1) = BR.ReadByte
                                    Next

                                    cX = BR.ReadInt16
                                    If Not isImported Then
                                        For ii1 As Int16 = 0 To cX
                                            BR.ReadString()
                                        Next
                                        Continue For
                                    End If
                                    ReDim valueS.vals(cX)
                                    If importing Then
                                        Dim bArr1 As New System.Collections.BitArray(valueS.bits)
                                        Dim nn As Int32 = -1

                                        For ii1 As Int32 = 0 To oDDv.h_FLD_UB
                                            If bArr1(ii1) Then
                                                nn += 1
                                                If IsNothing(oDDv.Profile_JarrModList) OrElse oDDv.Profile_JarrModList(skey.First).SelJ(ii1) = 1 Then
                                                    valueS.vals(nn) = BR.ReadString()
                                                    oDDv.StrLen = Math.Max(oDDv.StrLen, Len(valueS.vals(nn)))
                                                Else
                                                    BR.ReadString()
                                                End If
                                            End If
                                        Next
                                    Else
                                        For ii1 As Int16 = 0 To cX
                                            valueS.vals(ii1) = BR.ReadString()
                                            oDDv.StrLen = Math.Max(oDDv.StrLen, Len(valueS.vals(ii1)))
                                        Next
                                    End If

                                    keya = oDDv.BAR5lstT1.Count
                                    tmpBAR5.Add(skey, keya)
                                    oDDv.BAR5lstT1.Add(valueS)


                                Case 7
                                    Dim valueS As New BAR5typeG(oDDv.h_FLD_UB_bytes)
                                    valueS.pos = BR.ReadInt64

                                    For ii1 As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                        valueS.bits(ii1) = BR.ReadByte
                                    Next

                                    cX = BR.ReadInt16
                                    If Not isImported Then
                                        For ii1 As Int16 = 0 To cX
                                            BR.ReadDouble()
                                        Next
                                        Continue For
                                    End If

                                    ReDim valueS.vals(cX)
                                    If importing Then
                                        Dim bArr1 As New System.Collections.BitArray(valueS.bits)
                                        Dim nn As Int32 = -1

                                        For ii1 As Int32 = 0 To oDDv.h_FLD_UB
                                            If bArr1(ii1) Then
                                                nn += 1
                                                If IsNothing(oDDv.Profile_JarrModList) OrElse oDDv.Profile_JarrModList(skey.First).SelJ(ii1) = 1 Then
                                                    valueS.vals(nn) = DateTime.FromOADate(BR.ReadDouble())
                                                Else
                                                    BR.ReadDouble()
                                                End If
                                            End If
                                        Next
                                    Else
                                        For ii1 As Int16 = 0 To cX
                                            valueS.vals(ii1) = DateTime.FromOADate(BR.ReadDouble())
                                        Next
                                    End If

                                    keya = oDDv.BAR5lstG.Count
                                    tmpBAR5.Add(skey, keya)
                                    oDDv.BAR5lstG.Add(valueS)

                                ' Type 8 here also skips the isImported test and keeps BlobPagIdx
                                ' at the highest page index seen.
                                Case 8
                                    Dim valueS As New BAR5typeT3(oDDv.h_FLD_UB_bytes)
                                    valueS.pos = BR.ReadInt64

                                    For ii1 As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                        valueS.bits(ii1) = BR.ReadByte
                                    Next
                                    valueS.pagIdx = BR.ReadInt32
                                    oDDv.BlobPagIdx = Math.Max(oDDv.BlobPagIdx, valueS.pagIdx)

                                    keya = oDDv.BAR5lstT3.Count
                                    tmpBAR5.Add(skey, keya)
                                    oDDv.BAR5lstT3.Add(valueS)

                                ' Type 10 again uses 2048 fixed flag bytes and no values.
                                Case 10

                                    Dim valueS As New BAR5typeBit(2047)
                                    valueS.pos = BR.ReadInt64

                                    For ii1 As Int16 = 0 To 2047
                                        valueS.bits(ii1) = BR.ReadByte
                                    Next

                                    keya = oDDv.BAR5lstBit.Count
                                    tmpBAR5.Add(skey, keya)
                                    oDDv.BAR5lstBit.Add(valueS)

                            End Select

                        Next

                    ElseIf oDDv.typ = 5 Then
                        ' The keys-only paths below mirror the Decimal reader, each storing the
                        ' file offset read for the record instead of a list index.
                        For ii = 1 To Count
                            skey = New TypedPairFast(Of Int32, Double)(BR.ReadInt32, BR.ReadDouble)
                            keya = BR.ReadInt64

                            BR.ReadBytes(oDDv.h_FLD_NR_bytes)
                            cX = BR.ReadInt16
                            For ii1 As Int16 = 0 To cX
                                BR.ReadString()
                            Next

                            tmpBAR5.Add(skey, keya)
                        Next

                    ElseIf oDDv.typ = 8 Then
                        For ii = 1 To Count
                            skey = New TypedPairFast(Of Int32, Double)(BR.ReadInt32, BR.ReadDouble)
                            keya = BR.ReadInt64

                            BR.ReadBytes(oDDv.h_FLD_NR_bytes)
                            BR.ReadInt32()

                            tmpBAR5.Add(skey, keya)
                        Next

                    ElseIf oDDv.typ = 10 Then
                        For ii = 1 To Count
                            skey = New TypedPairFast(Of Int32, Double)(BR.ReadInt32, BR.ReadDouble)
                            keya = BR.ReadInt64

                            BR.ReadBytes(2048)
                            tmpBAR5.Add(skey, keya)
                        Next

                    Else
                        ' The fixed-width skip uses the same (cX + 1) × typSize rule as the
                        ' Decimal reader.
                        For ii = 1 To Count
                            skey = New TypedPairFast(Of Int32, Double)(BR.ReadInt32, BR.ReadDouble)

                            keya = BR.ReadInt64

                            BR.ReadBytes(oDDv.h_FLD_NR_bytes)
                            cX = BR.ReadInt16 + 1
                            BR.ReadBytes(cX * oDDv.typSize)

                            tmpBAR5.Add(skey, keya)
                        Next
                    End If

                End Using

                ' The dictionary is replaced in one assignment after a complete read, as in the
                ' Decimal reader.
                tmpBAR5.tpKeysReset()
                oDDv.BAR5064 = tmpBAR5
            End If
            oDDv.BAR5Loaded = True

        End Sub


        ''' <summary>
        ''' Writes the DDv under SLK_DDV, dispatching on EngineBit as BAR5loadDo does. On failure
        ''' the DDv's tpID is added to the booked set under SLK_BAR5BookedSaving (once only), and
        ''' BAR5saver is stopped and started again. The instance's references are then cleared, so
        ''' each object serves one save.
        ''' </summary>
        Public Sub BAR5save(state As Object)


            ' The lock object is taken from oDDv when the block is entered, so clearing Me.oDDv in
            ' the Finally does not affect releasing the lock.
            SyncLock Me.oDDv.SLK_DDV
                Try
                    Select Case Me.oDDv.EngineBit
                        Case Is > 10
                            Me.BAR5saveTEN(Me.oDDv)
                        Case BoardSharedStructures.EngineBit.DimEng32
                            Me.BAR5save128(Me.oDDv)
                        Case BoardSharedStructures.EngineBit.DimEng1
                            Me.BAR5save064(Me.oDDv)
                    End Select
                Catch e As System.Exception
                    ' The Contains check means a DDv that fails again while still booked is not
                    ' added a second time.
                    SyncLock Me.oDtb.SLK_BAR5BookedSaving
                        If Not Me.oDtb.BAR5bookedDTB.Contains(Me.oDDv.tpID) Then
                            Me.oDtb.BAR5bookedDTB.Add(Me.oDDv.tpID)
                            Me.oDtb.PendingChangesAdd(Me.oDDv.tpID.First)
                            ' Stop followed by Start is applied only when the DDv is newly booked.
                            Me.oDtb.BAR5saver.Stop()
                            Me.oDtb.BAR5saver.Start()
                        End If
                    End SyncLock
                Finally
                    ' Cleared even after a successful save, so calling BAR5save again on the same
                    ' instance would find oDDv set to Nothing.
                    Me.oDDv = Nothing
                    Me.oDtb = Nothing
                    Me.TMPloaded = Nothing
                    ' Runs after the references are cleared, so a thread woken by the event sees
                    ' this instance already emptied.
                    If Not IsNothing(state) Then DirectCast(state, AutoResetEvent).Set()
                End Try
            End SyncLock

        End Sub

        Private Sub BAR5save128(oDDv As DDvType)
            ' A BookingNR already above the captured value means this instance has been overtaken;
            ' it leaves the file untouched.
            If oDDv.BookingNR > Me.HereBookingNr Then Exit Sub
            Try
                ' Errors from deleting the file are ignored. File.Open with FileMode.Create below
                ' truncates any file that is still there.
                FileKill(oDDv.BAR5filename)
            Catch ex As Exception
            End Try

            Dim dicBAR As BAR5128type = oDDv.BAR5128
            ' An empty dictionary leaves no file, which BAR5load128 treats as nothing to load.
            If dicBAR.Count = 0 Then Exit Sub
            Using BR As New BinaryWriter(File.Open(oDDv.BAR5filename, FileMode.Create, FileAccess.Write, FileShare.Read))
                Try
                    BR.Write(dicBAR.Count)
                    Dim skey As TypedPairFast(Of Int32, Decimal)
                    For iX = 0 To dicBAR.Count - 1
                        skey = CType(dicBAR.tpKeys(iX), TypedPairFast(Of Int32, Decimal))
                        ' Checked before each record, so a save overtaken part-way stops at once.
                        ' The Finally then closes the file with the records written so far.
                        If oDDv.BookingNR > Me.HereBookingNr Then Exit Sub

                        BR.Write(skey.First)
                        BR.Write(skey.Second)
                        ' After the Int32 and Decimal key parts, Position is where this Int64
                        ' goes; adding 8 gives the offset of the flag bytes that follow it. In the
                        ' first record that is 24 + 8 = 32.
                        BR.Write(BR.BaseStream.Position + 8)

                        Dim cX As Short

                        Select Case oDDv.typ
                            Case 1
                                Dim BitArr(oDDv.h_FLD_UB_bytes) As Byte
                                ' CopyTo packs 8 flags per byte, least significant bit first, into
                                ' a buffer sized h_FLD_UB_bytes + 1, which is the byte count the
                                ' reader expects.
                                oDDv.BAR5lstS(dicBAR(skey)).BitArr.CopyTo(BitArr, 0)
                                For ii As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                    BR.Write(BitArr(ii))
                                Next
                                ' Stored as an upper bound in an Int16, matching the reader's
                                ' ReadInt16 and its loop from 0 to cX.
                                cX = oDDv.BAR5lstS(dicBAR(skey)).vals.Length - 1
                                BR.Write(cX)
                                For ii As Int16 = 0 To cX
                                    BR.Write(oDDv.BAR5lstS(dicBAR(skey)).vals(ii))
                                Next
                            Case 2
                                Dim BitArr(oDDv.h_FLD_UB_bytes) As Byte
                                oDDv.BAR5lstD(dicBAR(skey)).BitArr.CopyTo(BitArr, 0)
                                For ii As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                    BR.Write(BitArr(ii))
                                Next
                                cX = oDDv.BAR5lstD(dicBAR(skey)).vals.Length - 1
                                BR.Write(cX)
                                For ii As Int16 = 0 To cX
                                    BR.Write(oDDv.BAR5lstD(dicBAR(skey)).vals(ii))
                                Next
                            Case 3
                                For ii As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                    BR.Write(oDDv.BAR5lstI(dicBAR(skey)).bits(ii))
                                Next
                                cX = oDDv.BAR5lstI(dicBAR(skey)).vals.Length - 1
                                BR.Write(cX)
                                For ii As Int16 = 0 To cX
                                    BR.Write(oDDv.BAR5lstI(dicBAR(skey)).vals(ii))
                                Next
                            Case 4
                                Dim BitArr(oDDv.h_FLD_UB_bytes) As Byte
                                oDDv.BAR5lstC(dicBAR(skey)).BitArr.CopyTo(BitArr, 0)
                                For ii As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                    BR.Write(BitArr(ii))
                                Next
                                cX = oDDv.BAR5lstC(dicBAR(skey)).vals.Length - 1
                                BR.Write(cX)
                                For ii As Int16 = 0 To cX
                                    BR.Write(oDDv.BAR5lstC(dicBAR(skey)).vals(ii))
                                Next
                            Case 5
                                For ii As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                    BR.Write(oDDv.BAR5lstT1(dicBAR(skey)).bits(ii))
                                Next
                                cX = oDDv.BAR5lstT1(dicBAR(skey)).vals.Length - 1
                                BR.Write(cX)
                                For ii As Int16 = 0 To cX
                                    ' StrLen is also raised while saving, so it covers strings
                                    ' added since the last load.
                                    oDDv.StrLen = Math.Max(oDDv.StrLen, Len(oDDv.BAR5lstT1(dicBAR(skey)).vals(ii)))
                                    BR.Write(oDDv.BAR5lstT1(dicBAR(skey)).vals(ii))
                                Next
                            Case 7
                                For ii As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                    BR.Write(oDDv.BAR5lstG(dicBAR(skey)).bits(ii))
                                Next
                                cX = oDDv.BAR5lstG(dicBAR(skey)).vals.Length - 1
                                BR.Write(cX)
                                For ii As Int16 = 0 To cX
                                    ' Written as an OLE Automation date Double, which the reader
                                    ' turns back with FromOADate.
                                    BR.Write(oDDv.BAR5lstG(dicBAR(skey)).vals(ii).ToOADate)
                                Next
                            Case 8
                                For ii As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                    BR.Write(oDDv.BAR5lstT3(dicBAR(skey)).bits(ii))
                                Next
                                ' Type 8 writes only its flags and page index, matching the
                                ' reader's layout for that type.
                                BR.Write(oDDv.BAR5lstT3(dicBAR(skey)).pagIdx)
                            Case 10
                                ' Type 10 writes exactly 2048 bytes, matching the fixed count the
                                ' readers consume and skip.
                                For ii As Int16 = 0 To 2047
                                    BR.Write(oDDv.BAR5lstBit(dicBAR(skey)).bits(ii))
                                Next
                        End Select


                    Next
                Finally
                    BR.Close()
                End Try
            End Using

        End Sub


        ''' <summary>
        ''' Same as BAR5save128 with the (Int32, Double) key, so each record's header is 8 bytes
        ''' shorter.
        ''' </summary>
        Private Sub BAR5save064(oDDv As DDvType)
            ' Same check against the captured booking number as in the Decimal writer.
            If oDDv.BookingNR > Me.HereBookingNr Then Exit Sub
            Try
                FileKill(oDDv.BAR5filename)
            Catch ex As Exception
            End Try

            Dim dicBAR As BAR5064type = oDDv.BAR5064
            If dicBAR.Count = 0 Then Exit Sub
            Using BR As New BinaryWriter(File.Open(oDDv.BAR5filename, FileMode.Create, FileAccess.Write, FileShare.Read))
                Try
                    BR.Write(dicBAR.Count)
                    Dim skey As TypedPairFast(Of Int32, Double)
                    ' tpKeys gives the write order. After a load it follows the file's order,
                    ' because tpKeysReset runs after all keys are added.
                    For iX = 0 To dicBAR.Count - 1
                        skey = CType(dicBAR.tpKeys(iX), TypedPairFast(Of Int32, Double))
                        If oDDv.BookingNR > Me.HereBookingNr Then Exit Sub

                        BR.Write(skey.First)
                        BR.Write(skey.Second)
                        ' With a 12-byte key, the first record's stored position is 16 + 8 = 24,
                        ' the offset the keys-only readers later keep.
                        BR.Write(BR.BaseStream.Position + 8)

                        Dim cX As Short

                        Select Case oDDv.typ
                            Case 1
                                Dim BitArr(oDDv.h_FLD_UB_bytes) As Byte
                                oDDv.BAR5lstS(dicBAR(skey)).BitArr.CopyTo(BitArr, 0)
                                For ii As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                    BR.Write(BitArr(ii))
                                Next
                                cX = oDDv.BAR5lstS(dicBAR(skey)).vals.Length - 1
                                BR.Write(cX)
                                For ii As Int16 = 0 To cX
                                    BR.Write(oDDv.BAR5lstS(dicBAR(skey)).vals(ii))
                                Next
                            Case 2
                                Dim BitArr(oDDv.h_FLD_UB_bytes) As Byte
                                oDDv.BAR5lstD(dicBAR(skey)).BitArr.CopyTo(BitArr, 0)
                                For ii As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                    BR.Write(BitArr(ii))
                                Next
                                cX = oDDv.BAR5lstD(dicBAR(skey)).vals.Length - 1
                                BR.Write(cX)
                                For ii As Int16 = 0 To cX
                                    BR.Write(oDDv.BAR5lstD(dicBAR(skey)).vals(ii))
                                Next
                            Case 3
                                For ii As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                    BR.Write(oDDv.BAR5lstI(dicBAR(skey)).bits(ii))
                                Next
                                cX = oDDv.BAR5lstI(dicBAR(skey)).vals.Length - 1
                                BR.Write(cX)
                                For ii As Int16 = 0 To cX
                                    BR.Write(oDDv.BAR5lstI(dicBAR(skey)).vals(ii))
                                Next
                            Case 4
                                Dim BitArr(oDDv.h_FLD_UB_bytes) As Byte
                                oDDv.BAR5lstC(dicBAR(skey)).BitArr.CopyTo(BitArr, 0)
                                For ii As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                    BR.Write(BitArr(ii))
                                Next
                                cX = oDDv.BAR5lstC(dicBAR(skey)).vals.Length - 1
                                BR.Write(cX)
                                For ii As Int16 = 0 To cX
                                    BR.Write(oDDv.BAR5lstC(dicBAR(skey)).vals(ii))
                                Next
                            Case 5
                                For ii As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                    BR.Write(oDDv.BAR5lstT1(dicBAR(skey)).bits(ii))
                                Next
                                cX = oDDv.BAR5lstT1(dicBAR(skey)).vals.Length - 1
                                BR.Write(cX)
                                For ii As Int16 = 0 To cX
                                    oDDv.StrLen = Math.Max(oDDv.StrLen, Len(oDDv.BAR5lstT1(dicBAR(skey)).vals(ii)))
                                    BR.Write(oDDv.BAR5lstT1(dicBAR(skey)).vals(ii))
                                Next
                            Case 7
                                For ii As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                    BR.Write(oDDv.BAR5lstG(dicBAR(skey)).bits(ii))
                                Next
                                cX = oDDv.BAR5lstG(dicBAR(skey)).vals.Length - 1
                                BR.Write(cX)
                                For ii As Int16 = 0 To cX
                                    BR.Write(oDDv.BAR5lstG(dicBAR(skey)).vals(ii).ToOADate)
                                Next
                            Case 8
                                For ii As Int16 = 0 To oDDv.h_FLD_UB_bytes
                                    BR.Write(oDDv.BAR5lstT3(dicBAR(skey)).bits(ii))
                                Next
                                BR.Write(oDDv.BAR5lstT3(dicBAR(skey)).pagIdx)
                            Case 10
                                For ii As Int16 = 0 To 2047
                                    BR.Write(oDDv.BAR5lstBit(dicBAR(skey)).bits(ii))
                                Next
                        End Select


                    Next
                Finally
                    BR.Close()
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Ten-mode save: returns if overtaken, deletes every map's D file and, when InRAMok is
        ''' set, the H files too (ignoring errors), then asks BAR5TEN to save unless the DDv is
        ''' empty.
        ''' </summary>
        Private Sub BAR5saveTEN(ByVal oDDv As DDvType)
            ' The same booking check as the other writers; nothing is deleted when it fails.
            If oDDv.BookingNR > Me.HereBookingNr Then Exit Sub

            Try
                ' One failed delete ends the loop early because the Catch is outside it, so the
                ' remaining maps' files are not deleted here.
                For iMap0 As Int16 = 0 To oDDv.oDtb.MAPSnr0
                    FileKill(oDDv.MAPSfilenameD(iMap0))
                    If oDDv.InRAMok Then
                        FileKill(oDDv.MAPSfilenameH(iMap0))
                    End If
                Next
            Catch ex As Exception
            End Try

            ' An empty DDv ends with its map files deleted and nothing written. WaitForJoin is
            ' passed on and is False for instances made with the list constructor.
            If Not oDDv.IsEmpty(False) Then oDDv.BAR5TEN.Save(Me.WaitForJoin)
        End Sub


    End Class

    ''' <summary>
    ''' Finds the lowest and highest period number among one DDv's loaded keys and records them,
    ''' together with the DDv's identity and version, in the database's loaded-period table.
    ''' </summary>
    Public Class BAR5PeriodsThreadClass
        Private oDtb As oDtbType
        Private oDDv As DDvType

        Public Sub New(_oDtb As oDtbType, _oDDvBiggest As DDvType)
            Me.oDtb = _oDtb
            Me.oDDv = _oDDvBiggest
        End Sub

        ''' <summary>
        ''' Returns (min, max). Both are 0 when time is 0, prot is nonzero or no keys are loaded. If
        ''' an exception is caught, it falls off the end and returns the result type's default. The
        ''' event is set in every case.
        ''' </summary>
        Public Function BAR5PeriodsSet(state As Object) As TypedPairFast(Of Int32, Int32)
            Try

                SyncLock Me.oDDv.SLK_DDV
                    Try

                        Dim xtime As Int32
                        Dim XzTMax As Int32
                        Dim xzTMin As Int32
                        Dim Time As Int32
                        Dim ret As TypedPairFast(Of Int32, Int32)
                        Dim UnitSize As Decimal

                        Time = Me.oDDv.time
                        ' prot is used as a condition, so any nonzero value gives (0, 0) without
                        ' scanning keys.
                        If Time = 0 OrElse Me.oDDv.prot Then
                            xzTMin = 0
                            XzTMax = 0
                        Else
                            xzTMin = Int32.MaxValue
                            XzTMax = 0
                            ' Size of one period in key units. In the fixed-width engines a key
                            ' part s falls in period Truncate(s / UnitSize) + 1.
                            UnitSize = Me.oDDv.Dims.dmk(Me.oDDv.Dims.nrd)

                            ' Ten-mode DDvs read the period directly from the first element of
                            ' each key array, map by map.
                            If Me.oDDv.tenMode > 0 Then
                                If Me.oDDv.IsEmpty(False) Then
                                    xzTMin = 0
                                    XzTMax = 0
                                Else
                                    For ii1 As Int16 = 0 To Me.oDtb.MAPSnr0
                                        ' Scans every map's dictionary, so the result covers all
                                        ' maps together.
                                        For Each k As UInt32() In Me.oDDv.BAR5TEN.tenDICS(ii1).Keys
                                            ' CInt of a UInt32 above Int32.MaxValue throws; the
                                            ' exception is caught below and the default result is
                                            ' returned.
                                            xtime = CInt(k(0))
                                            xzTMin = Math.Min(xzTMin, xtime)
                                            XzTMax = Math.Max(XzTMax, xtime)
                                        Next
                                    Next
                                End If

                            Else
                                ' For engine bits other than DimEng32 and DimEng1, xzTMin stays
                                ' Int32.MaxValue and XzTMax stays 0.
                                Select Case Me.oDDv.EngineBit
                                    Case EngineBit.DimEng32

                                        If IsNothing(Me.oDDv.BAR5128) OrElse Me.oDDv.BAR5128.Count = 0 Then
                                            xzTMin = 0
                                            XzTMax = 0
                                        Else
                                            For ii1 As Int32 = 0 To Me.oDDv.BAR5128.Count - 1
                                                Dim kvp = Me.oDDv.BAR5128.tpKeys(ii1)
                                                ' With UnitSize 100, key parts 0, 99, 100 and 250
                                                ' fall in periods 1, 1, 2 and 3. The division is
                                                ' done in Decimal before the result is truncated.
                                                xtime = CInt(Math.Truncate(kvp.Second / UnitSize) + 1)
                                                xzTMin = Math.Min(xzTMin, xtime)
                                                XzTMax = Math.Max(XzTMax, xtime)
                                            Next
                                        End If

                                    Case EngineBit.DimEng1
                                        If IsNothing(Me.oDDv.BAR5064) OrElse Me.oDDv.BAR5064.Count = 0 Then
                                            xzTMin = 0
                                            XzTMax = 0
                                        Else
                                            For ii1 As Int32 = 0 To Me.oDDv.BAR5064.Count - 1
                                                Dim kvp = Me.oDDv.BAR5064.tpKeys(ii1)
                                                ' Same formula as the Decimal case, with UnitSize
                                                ' converted to Double and the division done in
                                                ' floating point.
                                                xtime = CInt(System.Math.Truncate(kvp.Second / CDbl(UnitSize)) + 1)
                                                xzTMin = Math.Min(xzTMin, xtime)
                                                XzTMax = Math.Max(XzTMax, xtime)
                                            Next
                                        End If
                                End Select
                            End If


                        End If

                        ' Built before the oDtb check, so the result is returned even when no
                        ' database is attached.
                        ret = New TypedPairFast(Of Int32, Int32)(xzTMin, XzTMax)

                        ' Without a database nothing is recorded; the caller still gets the
                        ' computed pair.
                        If IsNothing(Me.oDtb) Then
                            Return ret
                        End If

                        ' The table entry is keyed by the DDv's idx and replaced as a whole under
                        ' SLK_HDDv while SLK_DDV is still held.
                        SyncLock Me.oDtb.SLK_HDDv
                            Me.oDtb.HDDVLoadedPeriods(Me.oDDv.idx) = New BoardSharedStructures.CubesLoadedPeriodsType(Me.oDDv.iDDv, Me.oDDv.ver, Time, xzTMin, XzTMax)
                        End SyncLock

                        Return ret

                    Catch ex As Exception

                    End Try
                End SyncLock

            Finally
                ' Also runs after the early returns and after a swallowed exception, so a waiting
                ' thread is always released.
                If Not IsNothing(state) Then DirectCast(state, AutoResetEvent).Set()
            End Try

        End Function

    End Class

End Module
