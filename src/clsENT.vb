' Holds one entity's data in memory and persists it as four binary files. The data is a list of
' codes, a list of descriptions, one relation row per Sidx and a sorted pointer list. The
' constructor builds the file paths from PD_eidx and loads them through EntityLoad, FileEntLoad,
' FileEntLoadCod and FileEntLoadDes. Edits go through BCodMerge/AddNewIdx, the rename and setter
' methods and BDelete, and ENT5saveBook then either writes at once through FileEntSave or books
' the entity for a later save, depending on the saving policy. Seek and Move methods write the
' current Sidx, NoMatch and CurPtr into the session cursor oStm.SessionDTB.oEnt(iDDe). SLK_ENT
' serializes load, save and merge, while SLK_TMP guards lazily built lookup caches.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Collections.Generic
Imports System.Linq
Imports System.IO
Imports BoardSharedStructures
Imports BoardUtilities
Imports BeamForecasting2
Imports ValetSharedStructures
Imports BEng.THREADS
Public NotInheritable Class clsENT
    ''' <summary>
    ''' Held around loading, saving, unloading and (when concurrent data reads are enabled) merging;
    ''' BCodMerge and BCodMergeKLSallow take it before SLK_TMP, so any new code that needs both
    ''' should use the same order.
    ''' </summary>
    Public SLK_ENT As New Object
    ''' <summary>
    ''' Guards the lazy build of the code/description dictionaries and of the EntsMoreSidxList
    ''' entries, each checked again inside the lock so two threads do not build the same cache
    ''' twice.
    ''' </summary>
    Public SLK_TMP As New Object
    ''' <summary>
    ''' The four file paths are set once in the constructor from PD_eidx padded to six digits, e.g.
    ''' PD_eidx 42 gives "...Vectors\E_000042.ent"; FileEntSaveDo and FileEntSaveSelect rebuild the
    ''' same pattern for deletion or for another path.
    ''' </summary>
    Public FileNameEnt As String
    Public FileNameCod As String
    Public FileNameDes As String
    Public FileNamePtr As String
    Public oDtb As oDtbType
    Public XCDR As XCDRtype
    Private Const H_REDIM As Integer = 10000
    Public iDDe As Short
    Public eIdx As Integer
    ''' <summary>
    ''' Takes idxOriginal when it is nonzero, so a replicated entity points at the original's files
    ''' instead of its own.
    ''' </summary>
    Public PD_eidx As Integer 'EIDX number for PartDimensions
    Public iSrt As Short
    ''' <summary>
    ''' Widest code and description lengths: grown on every add, recomputed from scratch when the
    ''' .cod/.des files are read or written, and fed into ResetCodeDescWidth.
    ''' </summary>
    Public wco As Short
    Public wde As Short
    Public HereBookingNr As Integer
    'Rettangolo
    Public IdxMin As Integer 'minimum id
    ''' <summary>
    ''' Smallest and largest Sidx present, 0/0 when empty; BIdxSeek rejects values outside this
    ''' range and the .cod/.des files hold exactly IdxMax strings after their placeholder.
    ''' </summary>
    Public IdxMax As Integer 'Maximum id
    '20150421  Non-blocking read of entity, while re-structuring the entity.
    Public EntsMoreSidxList As Dictionary(Of Short, EntsMoreSidxType)
    ''' <summary>
    ''' Highest relation slot index stored per row; -1 means rows carry no relation values. It is
    ''' read from the .ent header on load, set to Rmax on save and raised by RelAdd.
    ''' </summary>
    Public RelsOffMaxInFile As Short = -1 'Max relation number in RelsOffInFile
    ''' <summary>
    ''' FileEntSaveDo writes files only while BookingNR is not greater than HereBookingNr, checked
    ''' again before each file.
    ''' </summary>
    Public BookingNR As Integer 'number of users trying to write/change the entity

    '20150924  check if the actual entity is being used by Knowledge


    Public KLM_Booked As Boolean
    ''' <summary>
    ''' Set and cleared by BCodMergeKLSallow: the slave currently holding the booking, reset when
    ''' that slave is reported disconnected.
    ''' </summary>
    Public KLM_BookedBySlaveName As String

    Public KLSlastUploadJarrsCount As Integer = 0

    ''' <summary>
    ''' Leaves XCDR, the file names and EntsMoreSidxList unset, so these must be assigned before any
    ''' other member is used.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies sort, idx and widths from the DDe entry, sizes the relation cache and XCDR from xMax,
    ''' builds file paths, loads from disk and, when SEToEnt is set, prepares the session cursor for
    ''' this entity.
    ''' </summary>
    Public Sub New(oStm As oStmType, ByRef wDDe As Short, ByRef xMin As Integer, ByRef xMax As Integer, SEToEnt As Boolean)
        oDtb = oStm.oDtb
        iDDe = wDDe
        iSrt = oDtb.DDe(iDDe).srt
        eIdx = oDtb.DDe(iDDe).idx
        wco = oDtb.DDe(iDDe).wco
        wde = oDtb.DDe(iDDe).wde
        EntsMoreSidxList = New Dictionary(Of Short, EntsMoreSidxType)(xMax + 1)
        XCDR = New XCDRtype(wDDe, xMax)

        IdxMin = xMin
        IdxMax = xMax
        ' A nonzero idxOriginal marks a replica: it reads the original entity's files, and
        ' EntityLoad skips loading for it.
        If oDtb.DDe(iDDe).idxOriginal = 0 Then
            PD_eidx = oDtb.DDe(iDDe).idx
        Else
            PD_eidx = oDtb.DDe(iDDe).idxOriginal
        End If

        FileNameEnt = oDtb.pathDbNam & "Vectors\E_" & Strings.Format(PD_eidx, "000000") & ".ent"
        FileNameCod = oDtb.pathDbNam & "Vectors\E_" & Strings.Format(PD_eidx, "000000") & ".cod"
        FileNameDes = oDtb.pathDbNam & "Vectors\E_" & Strings.Format(PD_eidx, "000000") & ".des"
        FileNamePtr = oDtb.pathDbNam & "Vectors\E_" & Strings.Format(PD_eidx, "000000") & ".ptr"

        ' Must follow the file-name assignments because EntityLoad tests FileNameEnt.
        EntityLoad(oStm)
        If SEToEnt Then
            ' Grows the session cursor array so index iDDe is valid, keeping existing cursors;
            ' e.g. Length 5 and iDDe 7 gives ReDim(7), a length of 8.
            If oStm.SessionDTB.oEnt.Length < iDDe + 1 Then
                ReDim Preserve oStm.SessionDTB.oEnt(iDDe)
            End If
            If IsNothing(oStm.SessionDTB.oEnt(iDDe)) Then oStm.SessionDTB.oEnt(iDDe) = New clsSessionENT(iDDe)
            oStm.SessionDTB.oEnt(iDDe).NoMatch = False
            ' A fresh or reused cursor starts positioned in idx order with NoMatch cleared.
            oStm.SessionDTB.oEnt(iDDe).Index = ENTindexEnum.idx
        End If
    End Sub


    Public Sub ClearDicCX()
        XCDR.dicCX_Clear()
    End Sub
    Public Sub ClearDicDX()
        XCDR.dicDX_Clear()
    End Sub
    ''' <summary>
    ''' Replaces the cache with a new empty dictionary pre-sized to IdxMax + 1, so the next relation
    ''' lookup rebuilds its slot entry.
    ''' </summary>
    Public Sub ClearEntsMoreSidxList()
        EntsMoreSidxList = New Dictionary(Of Short, EntsMoreSidxType)(IdxMax + 1)
    End Sub
    ''' <summary>
    ''' Pads the description list with codes until it is as long as the code list; e.g. 3
    ''' descriptions and 5 codes copies codes 4 and 5 in as descriptions. BCodMergeDo calls it once
    ''' per cursor by checking the DescChecked flag it sets.
    ''' </summary>
    Public Sub DescCheck(ByRef DescChecked As Boolean)
        If XCDR.lstDES_Count < XCDR.lstCOD_Count Then
            For T = XCDR.lstDES_Count + 1 To XCDR.lstCOD_Count
                XCDR.lstDES_Add(XCDR.lstCOD_Get(T))
                wde = Math.Max(wde, Len(XCDR.lstCOD_Get(T)))
            Next
        End If
        DescChecked = True
    End Sub
    ''' <summary>
    ''' Appends the code and description with lstCOD_Add/lstDES_Add, adds a zeroed relation row
    ''' keyed by Sidx and, when ReorderIdxPtr is set, places Sidx in IdxPtrStd and books a save.
    ''' </summary>
    Public Sub AddNewIdx(oStm As oStmType, Sidx As Integer, Cod As String, Des As String, Adding As Boolean, RelOffsMax As Short, ReorderIdxPtr As Boolean)
        ' Once descriptions are in use (some exist, Des is given, or the entity sorts by
        ' description), missing descriptions are back-filled with codes before the new one is
        ' appended, keeping both lists the same length.
        If XCDR.lstDES_Count > 0 OrElse Des <> String.Empty OrElse iSrt = TYPES_DB.EntSortEnum.Des Then
            If XCDR.lstDES_Count < XCDR.lstCOD_Count Then
                For T = XCDR.lstDES_Count + 1 To XCDR.lstCOD_Count
                    XCDR.lstDES_Add(XCDR.lstCOD_Get(T))
                    wde = Math.Max(wde, Len(XCDR.lstCOD_Get(T)))
                Next
            End If

        End If

        ' An empty Des falls back to the code while descriptions are in use; otherwise nothing is
        ' appended and the description list stays empty.
        If Des <> String.Empty Then
            XCDR.lstDES_Add(Des)
            wde = Math.Max(wde, Len(Des))
        Else
            If XCDR.lstDES_Count > 0 OrElse iSrt = TYPES_DB.EntSortEnum.Des Then
                XCDR.lstDES_Add(Cod)
                wde = Math.Max(wde, Len(Cod))
            End If
        End If

        XCDR.lstCOD_Add(Cod)
        wco = Math.Max(wco, Len(Cod))

        ' Relation row size: RelOffsMax 0 gives one slot, otherwise RelOffsMax - 4 + 1 slots, e.g.
        ' RelOffsMax 6 gives R(2) with slots 0 to 2.
        Dim R() As Integer
        If RelOffsMax = 0 Then
            ReDim R(0)
        Else
            ReDim R(RelOffsMax - 4)
        End If
        XCDR.XRELS_Add(Sidx, R, oStm.oDtb.DDe(iDDe).srt)
        ' Keeps IdxPtrStd ordered without a full BOrderBy. With idx sort the new Sidx is appended,
        ' and only when ChunkNR0 is 0.
        If ReorderIdxPtr Then
            If iSrt = TYPES_DB.EntSortEnum.Idx Then 'INDEX: IDX
                If XCDR.ChunkNR0 = 0 Then
                    XCDR.IdxPtrStd.Add(Sidx)
                End If
            Else 'INDEX: COD e DES
                ' Linear scan for the first pointer whose key is greater than the new one; the new
                ' Sidx is inserted before it, or appended when V stays -1. Equal keys go after
                ' existing ones, and comparison follows Option Compare Text. E.g. codes
                ' "A","C","D" and new "B" gives V = 1.
                Dim V As Integer = -1
                Select Case iSrt
                    Case TYPES_DB.EntSortEnum.Cod
                        For T = 0 To XCDR.IdxPtrStd.Count - 1
                            If XCDR.lstCOD_Get(XCDR.IdxPtrStd(T)) > Cod Then
                                V = T
                                Exit For
                            End If
                        Next T
                    Case TYPES_DB.EntSortEnum.Des
                        For T = 0 To XCDR.IdxPtrStd.Count - 1
                            If XCDR.lstDES_Get(XCDR.IdxPtrStd(T)) > Des Then
                                V = T
                                Exit For
                            End If
                        Next T
                End Select
                If V = -1 Then
                    XCDR.IdxPtrStd.Add(Sidx)
                Else
                    XCDR.IdxPtrStd.Insert(V, Sidx)
                End If
            End If
            ' Each reordered add goes through the saving policy, so Immediate mode rewrites all
            ' files on every add.
            If Not IsNothing(oStm) Then
                ENT5saveBook(oStm, False)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Number of relation rows; any exception while reading the count yields 0.
    ''' </summary>
    Public Function GetItemNr() As Integer

        Dim Inum As Integer
        Try
            Inum = XCDR.XRELS_Count
        Catch ex As Exception
            Inum = 0
        End Try
        Return Inum
    End Function


    ''' <summary>
    ''' Service Function of PartDimensions drilldowns
    ''' </summary>
    ''' <param name="oDtb"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ResetCodeDescWidth(oDtb As oDtbType, serializeNow As Boolean) As Boolean

        ' Widens the DDe code and description widths to cover the measured ENT widths, rounded up
        ' to a multiple of 10, and never narrows them; e.g. ENT wco 23 against DDe wco 20 gives
        ' Ceiling(2.3)*10 = 30. Only for iDDe above 10; it returns True when either width changed.
        Dim rst As Boolean = False
        If iDDe > 10 Then
            If oDtb.ENT(iDDe).wco > 0 And oDtb.ENT(iDDe).wco > oDtb.DDe(iDDe).wco Then
                oDtb.DDe(iDDe).wco = Math.Ceiling((CShort(oDtb.ENT(iDDe).wco + 0)) / 10) * 10
                rst = True
            End If
            If oDtb.ENT(iDDe).wde > 0 And oDtb.ENT(iDDe).wde > oDtb.DDe(iDDe).wde Then
                oDtb.DDe(iDDe).wde = Math.Ceiling((CShort(oDtb.ENT(iDDe).wde + 0)) / 10) * 10
                rst = True
            End If

            ' Mirrors the new widths into the first BeXmlDDe record with the same idx.
            ' FileEntSaveDo serializes at once, while BCodMergeList passes False.
            If rst Then
                For Each r As RecordDDe In oDtb.BeXmlDDe.Records
                    If r.idx = oDtb.DDe(iDDe).idx Then
                        r.wco = oDtb.DDe(iDDe).wco
                        r.wde = oDtb.DDe(iDDe).wde
                        Exit For
                    End If
                Next
                If serializeNow Then
                    oDtb.BeXmlDDeSerialize()
                End If
            End If

        End If
        Return rst
    End Function

    ''' <summary>
    ''' Under SLK_ENT, optionally rebuilds the sorted pointers, then applies the configured saving
    ''' policy unless storage is shared. Pending changes are keyed by -eIdx.
    ''' </summary>
    Public Sub ENT5saveBook(oStm As oStmType, ResetOrderBy As Boolean)


        SyncLock SLK_ENT
            If ResetOrderBy Then BOrderBy() 'refresh sorted pointers
            'SAVING POLICY
            If Not oStm.oDtb.KLSsharedStorage Then
                Select Case ServerSettings.Default.SavingPolicy
                    ' Immediate: writes all files now and withdraws any pending entry.
                    Case SavingPolicyEnum.Immediate
                        FileEntSave(Nothing)
                        oStm.oDtb.PendingChangesRemove(-eIdx)
                    ' ByNumber: books the entity once, then flushes every booked BAR5 and ENT5
                    ' item each SavingPolicyChangesNR changes. E.g. with 10, the tenth change
                    ' wraps ChangesNr to 0 and triggers both saves.
                    Case SavingPolicyEnum.ByNumber
                        If Not oStm.oDtb.ENT5bookedDTB.Contains(eIdx) Then
                            oStm.oDtb.ENT5bookedDTB.Add(eIdx)
                            oStm.oDtb.PendingChangesAdd(-eIdx)
                        End If
                        oStm.oDtb.ChangesNr += 1
                        oStm.oDtb.ChangesNr = oStm.oDtb.ChangesNr Mod ServerSettings.Default.SavingPolicyChangesNR
                        If oStm.oDtb.ChangesNr = 0 Then
                            oStm.oDtb.BAR5bookedSaveDTB(False)
                            oStm.oDtb.ENT5bookedSaveDTB(False)
                        End If
                    ' ByTimer: books only when a midnight save or a periodic save is configured; a
                    ' later timed save writes it.
                    Case SavingPolicyEnum.ByTimer
                        If (ServerSettings.Default.SaveAtMidnight OrElse TYPES_DB.DB10params.SavePendingChangesEvery_N_Minutes) AndAlso Not oStm.oDtb.ENT5bookedDTB.Contains(eIdx) Then
                            oStm.oDtb.ENT5bookedDTB.Add(eIdx)
                            oStm.oDtb.PendingChangesAdd(-eIdx)
                        End If
                    ' StmEnd books on the statement's own list rather than the database list.
                    Case SavingPolicyEnum.StmEnd
                        If Not oStm.ENT5bookedSTM.Contains(eIdx) Then
                            oStm.ENT5bookedSTM.Add(eIdx)
                            oStm.oDtb.PendingChangesAdd(-eIdx)
                        End If
                    Case SavingPolicyEnum.OnExternEvent
                        If oStm.oDtb.KLSsharedStorage = False AndAlso Not oStm.oDtb.ENT5bookedDTB.Contains(eIdx) Then
                            oStm.oDtb.ENT5bookedDTB.Add(eIdx)
                            oStm.oDtb.PendingChangesAdd(-eIdx)
                        End If
                End Select
            End If
            '20150206 REPLICATION PARTDIM
            If oStm.oDtb.HasReplication Then
                ' After a reorder of an entity that has a replica, the replica is realigned to
                ' this entity's data.
                If ResetOrderBy AndAlso oStm.oDtb.DDe(iDDe).idxReplicated Then
                    oStm.oDtb.ENT(oStm.oDtb.EntTbl(oStm.oDtb.DDe(iDDe).idxReplicated)).ReplicatedAlignToOriginal(oStm, iDDe)
                End If
            End If
            '20150206 REPLICATION PARTDIM

        End SyncLock

    End Sub

    ''' <summary>
    ''' Callback form: the AutoResetEvent passed as state is signalled in Finally, so a waiter is
    ''' released even if the save throws. state must be Nothing or an AutoResetEvent.
    ''' </summary>
    Public Sub FileEntSave(state As Object)

        Try
            FileEntSave(False, False, False)
        Finally
            If Not IsNothing(state) Then
                DirectCast(state, System.Threading.AutoResetEvent).Set()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' On success the entity leaves both the booked list and pending changes. On failure it is
    ''' booked again and the ENT5saver timer is restarted so the save is retried.
    ''' </summary>
    Public Sub FileEntSave(ResetOrderBy As Boolean, OrderByOnly As Boolean, ForceUseLstCodDes As Boolean)
        SyncLock SLK_ENT
            Try
                FileEntSaveDo(ResetOrderBy, OrderByOnly, ForceUseLstCodDes)
                If oDtb.ENT5bookedDTB.Contains(eIdx) Then oDtb.ENT5bookedDTB.Remove(eIdx)
                oDtb.PendingChangesRemove(-eIdx)
            Catch ex As Exception
                SyncLock oDtb.SLK_ENT5BookedSaving
                    If Not oDtb.ENT5bookedDTB.Contains(eIdx) Then
                        oDtb.ENT5bookedDTB.Add(eIdx)
                        oDtb.PendingChangesAdd(-eIdx)
                        oDtb.ENT5saver.Stop()
                        oDtb.ENT5saver.Start()
                    End If
                End SyncLock
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Deletes every E_&lt;PD_eidx&gt;.* file first and rewrites only when relation rows exist. An
    ''' entity with no rows therefore ends with no files on disk, which is how a cleared entity is
    ''' persisted.
    ''' </summary>
    Public Sub FileEntSaveDo(ResetOrderBy As Boolean, OrderByOnly As Boolean, ForceUseLstCodDes As Boolean)

        If BookingNR <= HereBookingNr Then
            Try
                Z_Users.FileKill(oDtb.pathDbNam & "Vectors\E_" & Strings.Format(PD_eidx, "000000") & ".*")
            Catch ex As Exception
                'nop
            End Try

            ' .ent layout: Int32 row count, Int16 Rmax, then for each Sidx an Int32 Sidx followed
            ' by Rmax + 1 Int32 relation values. E.g. Rmax 2 gives 16 bytes per row.
            If XCDR.XRELS_Count <> 0 Then
                If ResetOrderBy Then BOrderBy() 'refresh sorted pointers

                If Not OrderByOnly Then
                    'Standard entities
                    '---------------------
                    Dim stremm2 As Stream
                    stremm2 = File.Open(FileNameEnt, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
                    Using binWriter As New BinaryWriter(stremm2)
                        binWriter.BaseStream.Position = 0
                        binWriter.Write(XCDR.XRELS_Keys_Count)
                        Dim Rmax As Short = -1
                        Try
                            ' Rmax is the last relation slot, RelOffsMax - 4, or -1 when
                            ' RelOffsMax is below 4 or cannot be read; -1 writes Sidx values only.
                            If oDtb.DDe(iDDe).RelOffsMax >= 4 Then
                                Rmax = oDtb.DDe(iDDe).RelOffsMax - 4
                            Else
                                Rmax = -1
                            End If
                        Catch ex As Exception
                            Rmax = -1
                        End Try
                        ' Remembered so RelAdd knows how many slots rows already have.
                        RelsOffMaxInFile = Rmax
                        binWriter.Write(Rmax)
                        For Each item As Integer In XCDR.XRELS_Keys()
                            binWriter.Write(item)
                            If Not Rmax = -1 Then
                                With XCDR
                                    For W As Short = 0 To CShort(Rmax)
                                        binWriter.Write(.XRELS_Get(item, W))
                                    Next W
                                End With
                            End If
                        Next
                        binWriter.Flush() 'very important!!
                    End Using

                End If

                '---------------------



                If BookingNR <= HereBookingNr Then

                    'Pointers Standard entities
                    '-------------------------
                    If XCDR.ChunkNR0 = 0 AndAlso XCDR.IdxPtrStd.Count > 0 Then
                        ' .ptr layout: Int32 count then one Int32 Sidx per pointer in IdxPtrStd
                        ' order, written only when ChunkNR0 is 0 and pointers exist.
                        Dim strempe As Stream

                        strempe = File.Open(FileNamePtr, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)

                        Using binWriter As New BinaryWriter(strempe)
                            binWriter.BaseStream.Position = 0
                            binWriter.Write(XCDR.IdxPtrStd.Count)

                            For Each item As Integer In XCDR.IdxPtrStd
                                binWriter.Write(item)
                            Next

                            binWriter.Flush() 'very important!!
                        End Using
                    End If


                    'Code vector
                    '---------------------
                    If Not OrderByOnly AndAlso BookingNR <= HereBookingNr Then
                        ' .cod layout: one empty placeholder string, then one length-prefixed
                        ' string for each position 1 to IdxMax. FileEntLoadCod skips the
                        ' placeholder and reads IdxMax strings, so IdxMax must match at load. wco
                        ' is remeasured here.
                        wco = 0
                        Using binWriter As New BinaryWriter(File.Open(FileNameCod, FileMode.Create, FileAccess.Write, FileShare.ReadWrite))
                            binWriter.BaseStream.Position = 0
                            'Write serialized object into file
                            binWriter.Write(String.Empty)
                            For T = 1 To IdxMax
                                Me.wco = Math.Max(wco, Len(XCDR.lstCOD_Get(T)))
                                binWriter.Write(XCDR.lstCOD_Get(T))

                            Next
                            binWriter.Flush()
                        End Using

                        'Description vector
                        '---------------------
                        If BookingNR <= HereBookingNr Then
                            Me.wde = 0
                            ' .des is written only when descriptions exist; otherwise it stays
                            ' deleted and the next load leaves the description list empty.
                            If XCDR.lstDES_Count <> 0 Then
                                Using binWriter As New BinaryWriter(File.Open(FileNameDes, FileMode.Create, FileAccess.Write, FileShare.ReadWrite))
                                    binWriter.BaseStream.Position = 0
                                    'Write serialized object into file
                                    binWriter.Write(String.Empty)

                                    For T = 1 To IdxMax
                                        Me.wde = Math.Max(wde, Len(XCDR.lstDES_Get(T)))
                                        binWriter.Write(XCDR.lstDES_Get(T))
                                    Next

                                    binWriter.Flush() 'very important!!
                                End Using



                            End If

                            ' Widths measured during this write are pushed into the DDe entry and
                            ' serialized at once.
                            ResetCodeDescWidth(oDtb, True)

                        End If
                    End If

                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes this entity's files under HerePathDbNam. When everything counts as selected (iDDe up
    ''' to 10, or ItemNr equal to the cursor's Instat), the existing files are copied; otherwise the
    ''' selected rows are filtered out of memory.
    ''' </summary>
    Public Sub FileEntSaveSelect(oStm As oStmType, HerePathDbNam As String)

        Dim HereFileNameEnt As String = HerePathDbNam & "Vectors\E_" & Strings.Format(PD_eidx, "000000") & ".ent"
        Dim HereFileNameCod As String = HerePathDbNam & "Vectors\E_" & Strings.Format(PD_eidx, "000000") & ".cod"
        Dim HereFileNameDes As String = HerePathDbNam & "Vectors\E_" & Strings.Format(PD_eidx, "000000") & ".des"
        Dim HereFileNamePtr As String = HerePathDbNam & "Vectors\E_" & Strings.Format(PD_eidx, "000000") & ".ptr"

        Try
            Z_Users.FileKill(HerePathDbNam & "Vectors\E_" & Strings.Format(eIdx, "000000") & ".*")
        Catch ex As Exception
            'nop
        End Try


        If iDDe <= 10 Or oDtb.DDe(iDDe).ItemNr = oStm.SessionDTB.oEnt(iDDe).Instat Then
            If Z_Users.FileExists(FileNameEnt) Then FileSystem.FileCopy(FileNameEnt, HereFileNameEnt)
            If Z_Users.FileExists(FileNameCod) Then FileSystem.FileCopy(FileNameCod, HereFileNameCod)
            If Z_Users.FileExists(FileNameDes) Then FileSystem.FileCopy(FileNameDes, HereFileNameDes)
            If Z_Users.FileExists(FileNamePtr) Then FileSystem.FileCopy(FileNamePtr, HereFileNamePtr)
        Else
            If XCDR.XRELS_Count <> 0 Then

                Dim ItemNr As Integer

                With oStm.oDtb.DDe(iDDe)
                    ' T2MskVect(T) is 1 when the selection byte for T matches this tree's SelFlag.
                    ' Bytes start at SelIni with xMin mapped to SelIni + 1, e.g. xMin 1, SelIni
                    ' 100, T 1 reads SelA(101).
                    Dim SelA() As Byte = oStm.SessionDTB.oSel.SelA
                    Dim SelFlag() As Byte = oStm.SessionDTB.oSel.SelFlag


                    Dim T2MskVect() As Byte
                    ReDim T2MskVect(.xMax)
                    For T = .xMin To .xMax
                        ' With Option Strict Off, -CShort(True) is 1 and -CShort(False) is 0, so
                        ' ItemNr ends as the count of selected positions.
                        T2MskVect(T) = -CShort(SelA(.SelIni - .xMin + 1 + T) = SelFlag(.Tree))
                        ItemNr += T2MskVect(T)
                    Next T

                    Dim stremm2 As Stream

                    ' Same .ent layout as FileEntSaveDo, but the header count is the selected
                    ' count and only masked rows are written.
                    stremm2 = File.Open(HereFileNameEnt, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)

                    Using binWriter As New BinaryWriter(stremm2)
                        binWriter.BaseStream.Position = 0
                        binWriter.Write(ItemNr)
                        Dim Rmax As Short = -1
                        Try
                            If oDtb.DDe(iDDe).RelOffsMax >= 4 Then
                                Rmax = oDtb.DDe(iDDe).RelOffsMax - 4
                            Else
                                Rmax = -1
                            End If
                        Catch ex As Exception
                            Rmax = -1
                        End Try
                        binWriter.Write(Rmax)
                        For Each item As Integer In XCDR.XRELS_Keys()
                            If T2MskVect(item) = 1 Then
                                binWriter.Write(item)
                                If Not Rmax = -1 Then
                                    With XCDR
                                        For W1 As Short = 0 To CShort(Rmax)
                                            binWriter.Write(.XRELS_Get(item, W1))
                                        Next W1
                                    End With
                                End If
                            End If
                        Next
                        binWriter.Flush() 'very important!!
                    End Using


                    ' Every position 1 to IdxMax is still written, with empty strings for
                    ' unselected ones, so file positions stay aligned with Sidx. wco is measured
                    ' over all codes, not only the selected ones.
                    wco = 0

                    Using binWriter As New BinaryWriter(File.Open(HereFileNameCod, FileMode.Create, FileAccess.Write, FileShare.ReadWrite))
                        binWriter.BaseStream.Position = 0
                        'Write serialized object into file
                        binWriter.Write(String.Empty)
                        For T = 1 To IdxMax
                            Me.wco = Math.Max(wco, Len(XCDR.lstCOD_Get(T)))
                            If T2MskVect(T) = 1 Then binWriter.Write(XCDR.lstCOD_Get(T)) Else binWriter.Write(String.Empty)
                        Next
                        binWriter.Flush()
                    End Using

                    If BookingNR <= HereBookingNr Then

                        wde = 0
                        If XCDR.lstDES_Count <> 0 Then
                            Using binWriter As New BinaryWriter(File.Open(HereFileNameDes, FileMode.Create, FileAccess.Write, FileShare.ReadWrite))
                                binWriter.BaseStream.Position = 0
                                'Write serialized object into file
                                binWriter.Write(String.Empty)

                                For T = 1 To IdxMax
                                    wde = Math.Max(wde, Len(XCDR.lstDES_Get(T)))
                                    If T2MskVect(T) = 1 Then
                                        binWriter.Write(XCDR.lstDES_Get(T))
                                    Else
                                        binWriter.Write(String.Empty)
                                    End If
                                Next

                                binWriter.Flush() 'very important!!
                            End Using



                        End If

                        ' Builds the pointer file for the selected rows: key order for idx sort,
                        ' otherwise pairs of text and Sidx sorted by text.
                        Dim RelList As New List(Of Integer)(ItemNr)
                        Dim tpsList As New List(Of TypedPairFast(Of String, Integer))

                        Select Case iSrt
                            Case TYPES_DB.EntSortEnum.Idx
                                ' For index sort the .ptr file is written only when the pointer list is kept.
                                If XCDR.ChunkNR0 <> 0 Then Exit Sub
                                For Each T As Integer In XCDR.XRELS_Keys
                                    If T2MskVect(T) = 1 Then RelList.Add(T)
                                Next
                            Case TYPES_DB.EntSortEnum.Cod
                                For Each T As Integer In XCDR.XRELS_Keys
                                    If T2MskVect(T) = 1 Then tpsList.Add(New TypedPairFast(Of String, Integer)(XCDR.lstCOD_Get(T), T))
                                Next
                            Case TYPES_DB.EntSortEnum.Des
                                For Each T As Integer In XCDR.XRELS_Keys
                                    If T2MskVect(T) = 1 Then tpsList.Add(New TypedPairFast(Of String, Integer)(XCDR.lstDES_Get(T), T))
                                Next
                        End Select

                        ' OrderBy is stable and uses the default string comparer, so equal texts
                        ' keep XRELS_Keys order; e.g. "B"→1, "A"→2, "B"→3 gives 2, 1, 3.
                        If iSrt <> TYPES_DB.EntSortEnum.Idx Then RelList = tpsList.OrderBy(Function(e) e.First).Select(Function(x) x.Second).ToList

                        Dim strempe As Stream

                        strempe = File.Open(HereFileNamePtr, FileMode.Create, FileAccess.Write, FileShare.ReadWrite)

                        Using binWriter As New BinaryWriter(strempe)
                            binWriter.BaseStream.Position = 0
                            binWriter.Write(RelList.Count)

                            For Each item As Integer In RelList
                                binWriter.Write(item)
                            Next

                            binWriter.Flush() 'very important!!
                        End Using
                    End If
                End With

            End If
        End If
    End Sub


    ''' <summary>
    ''' Resets the replica through DD_ResetE2, then under SLK_ENT takes the original's XCDR and
    ''' copies its item count, bounds and widths into this DDe, ENT and session cursor. Exceptions
    ''' are swallowed, leaving whatever was copied so far.
    ''' </summary>
    Public Sub ReplicatedAlignToOriginal(oStm As oStmType, OriginalDDe As Short)



        BEng_DD.DD_ResetE2(oStm, OriginalDDe)

        SyncLock SLK_ENT
            Try
                XCDR = oDtb.ENT(OriginalDDe).XCDR
                oDtb.DDe(iDDe).ItemNr = oDtb.DDe(OriginalDDe).ItemNr
                oStm.SessionDTB.oEnt(iDDe).Instat = oDtb.DDe(OriginalDDe).ItemNr
                oDtb.DDe(iDDe).xMin = oDtb.DDe(OriginalDDe).xMin
                oDtb.DDe(iDDe).xMax = oDtb.DDe(OriginalDDe).xMax
                oDtb.ENT(iDDe).IdxMin = oDtb.ENT(OriginalDDe).IdxMin
                oDtb.ENT(iDDe).IdxMax = oDtb.ENT(OriginalDDe).IdxMax

                oDtb.DDe(iDDe).wco = oDtb.DDe(OriginalDDe).wco
                oDtb.DDe(iDDe).wde = oDtb.DDe(OriginalDDe).wde
            Catch ex As Exception
            End Try
        End SyncLock

    End Sub


    ''' <summary>
    ''' Rebuilds rows and pointers from the .ent and .ptr files, then always reloads codes and
    ''' descriptions; a missing .ent leaves rows empty.
    ''' </summary>
    Public Sub FileEntLoad(oStm As oStmType)

        SyncLock SLK_ENT
            Try
                XCDR.XRELS_Clear()
                XCDR.IdxPtrStd.Clear()

                Dim ItemNr As Integer
                Dim Sidx As Integer
                Dim RelOffsMaxInFile2, W2 As Short
                Dim R() As Integer

                Dim binReader As BinaryReader
                Dim ProfileBitArray As BitArray
                ' In Selecting profile mode only Sidx values that pass SelStatusQuery are loaded,
                ' and pointer Sidx values are also marked in the profile bit array.
                If oStm.oDtb.KLSprofileOn = ClusterModule.KLSprofileModeEnum.Selecting Then
                    ProfileBitArray = oDtb.Profile(iDDe).DDeBitArray
                End If

                If Z_Users.FileExists(FileNameEnt) Then
                    binReader = New BinaryReader(File.Open(FileNameEnt, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    Using binReader
                        binReader.BaseStream.Seek(0, IO.SeekOrigin.Begin)
                        ItemNr = binReader.ReadInt32 'nr of relations in this File
                        RelsOffMaxInFile = binReader.ReadInt16

                        ' Rows are sized to the larger of the file's slot count and the current
                        ' RelOffsMax - 4, so slots added since the last save start at 0. E.g. file
                        ' Rmax 1 and RelOffsMax 7 gives R(3) with slots 2 and 3 zero.
                        RelOffsMaxInFile2 = Math.Max(RelsOffMaxInFile, CShort(oStm.oDtb.DDe(iDDe).RelOffsMax - 4))
                        For T = 1 To ItemNr
                            Sidx = binReader.ReadInt32 'Sidx

                            If RelsOffMaxInFile > -1 Then
                                ' ReDim allocates a new array per row, so rows never share
                                ' storage. When the file has no relation columns, R stays Nothing.
                                ReDim R(RelOffsMaxInFile2)
                                For W2 = 0 To RelsOffMaxInFile
                                    R(W2) = binReader.ReadInt32
                                Next W2
                            End If
                            If oStm.oDtb.KLSprofileOn = ClusterModule.KLSprofileModeEnum.Selecting Then
                                If SelectModule.SelStatusQuery(oStm, iDDe, Sidx) Then
                                    XCDR.XRELS_Add(Sidx, R, oStm.oDtb.DDe(iDDe).srt)
                                End If
                            Else
                                XCDR.XRELS_Add(Sidx, R, oStm.oDtb.DDe(iDDe).srt)
                            End If
                        Next
                    End Using
                    ' The .ptr file is opened only when ChunkNR0 is 0; if it is absent the open
                    ' throws, the catch runs and IdxPtrStd stays empty.
                    If XCDR.ChunkNR0 = 0 Then
                        Using binReaderPtr = New BinaryReader(File.Open(FileNamePtr, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                            binReaderPtr.BaseStream.Seek(0, IO.SeekOrigin.Begin)
                            Dim x = binReaderPtr.ReadInt32
                            For T = 1 To x
                                Sidx = binReaderPtr.ReadInt32 'Sidx
                                If oStm.oDtb.KLSprofileOn = ClusterModule.KLSprofileModeEnum.Selecting Then
                                    If SelectModule.SelStatusQuery(oStm, iDDe, Sidx) Then
                                        XCDR.IdxPtrStd.Add(Sidx)
                                        ProfileBitArray.Set(Sidx, True)
                                    End If
                                Else
                                    XCDR.IdxPtrStd.Add(Sidx)
                                End If

                            Next
                        End Using
                    End If
                End If
            Catch ex As Exception

                ' Err.Number 7 is the Visual Basic out-of-memory error; it sets the shared
                ' OutOfMemRaised flag instead of rethrowing.
                If Err.Number = 7 Then
                    OutOfMemRaised = True
                End If
            Finally
                ' Bounds are recomputed from the loaded keys except in Selecting mode, where the
                ' constructor's values stay. This must run before the code/description loads,
                ' which read IdxMax entries.
                If oStm.oDtb.KLSprofileOn <> ClusterModule.KLSprofileModeEnum.Selecting Then ResetIdxMinMax(True, False)
            End Try
            ' Both run after the Finally so they use the final IdxMax.
            FileEntLoadCod()
            FileEntLoadDes()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Skips the placeholder string and reads IdxMax codes; a shorter file throws and the catch
    ''' keeps what was read. wco is reset only when the file exists.
    ''' </summary>
    Private Sub FileEntLoadCod()
        SyncLock SLK_ENT
            Try
                XCDR.lstCOD_Clear()
                If Z_Users.FileExists(FileNameCod) Then
                    wco = 0
                    Using binReader2 = New BinaryReader(File.Open(FileNameCod, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                        binReader2.BaseStream.Position = 0
                        binReader2.ReadString()
                        For T = 1 To IdxMax
                            XCDR.lstCOD_Add(binReader2.ReadString)
                            wco = Math.Max(wco, Len(XCDR.lstCOD_Get(T)))
                        Next
                    End Using
                End If
            Catch ex As Exception

                If Err.Number = 7 Then
                    OutOfMemRaised = True
                End If
            End Try
        End SyncLock
    End Sub
    ''' <summary>
    ''' Mirror of FileEntLoadCod for descriptions; without a .des file the list stays empty, which
    ''' other methods treat as "descriptions not in use".
    ''' </summary>
    Private Sub FileEntLoadDes()
        SyncLock SLK_ENT
            Try
                XCDR.lstDES_Clear()
                If Z_Users.FileExists(FileNameDes) Then
                    wde = 0

                    Using binReader = New BinaryReader(File.Open(FileNameDes, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                        binReader.BaseStream.Position = 0
                        binReader.ReadString()
                        For T = 1 To IdxMax
                            XCDR.lstDES_Add(binReader.ReadString)
                            wde = Math.Max(wde, Len(XCDR.lstDES_Get(T)))
                        Next
                    End Using
                End If

            Catch ex As Exception

                If Err.Number = 7 Then
                    OutOfMemRaised = True
                End If
            End Try
        End SyncLock

    End Sub


    ''' <summary>
    ''' Builds the code-to-Sidx dictionary once, with a case-insensitive invariant comparer. Session
    ''' entities with IdxMax 0 get an empty dictionary.
    ''' </summary>
    Public Sub BLoadCodeDic(oStm As oStmType)

        If XCDR.dicCX_Count = 0 Then
            SyncLock SLK_TMP
                ' Second check inside the lock; under Option Strict Off a nonzero count converts
                ' to True, so a dictionary built meanwhile by another thread is reused.
                If XCDR.dicCX_Count Then Return

                XCDR.dicCX = New List(Of Dictionary(Of String, Integer))
                XCDR.dicCX.Add(New Dictionary(Of String, Integer)(IdxMax + 1, StringComparer.InvariantCultureIgnoreCase))
                'ignoring Session entities
                If IdxMax > 0 Then
                    For Each wIdx In XCDR.XRELS_Keys
                        XCDR.dicCX_Add(XCDR.lstCOD_Get(wIdx), wIdx)
                    Next
                    'ONLY IF NOT CALLED BY SECURITY
                    'ONLY IF IN DISK MODE
                    If Not ServerSettings.Default.InMemory AndAlso Not oStm.SecurityRunning Then
                        ' List.Add does not ADD duplicate values in a List
                        Dim EntCodIdx As New TypedPairFast(Of Integer, Short)(eIdx, -1)
                        ' In disk mode outside security runs, the pair (eIdx, -1) is recorded in
                        ' TMPloaded once, marking that this code dictionary was loaded for the
                        ' session.
                        If Not oStm.SessionDTB.TMPloaded.Contains(EntCodIdx) Then
                            oStm.SessionDTB.TMPloaded.Add(EntCodIdx)
                        End If
                    End If
                End If

            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Same lazy build for descriptions. Only the first Sidx with a given description is kept, and
    ''' the session marker uses -2.
    ''' </summary>
    Public Sub BLoadDescDic(oStm As oStmType)
        If XCDR.dicDX_Count = 0 Then
            SyncLock SLK_TMP
                If XCDR.dicDX_Count Then Return
                XCDR.dicDX = New List(Of Dictionary(Of String, Integer))
                XCDR.dicDX.Add(New Dictionary(Of String, Integer)(IdxMax + 1, StringComparer.InvariantCultureIgnoreCase))
                'ignoring Session entities
                If XCDR.lstDES_Count > 0 AndAlso IdxMax > 0 Then
                    For Each wIdx In XCDR.XRELS_Keys
                        If Not XCDR.dicDX_ContainsKey(XCDR.lstDES_Get(wIdx)) Then XCDR.dicDX_Add(XCDR.lstDES_Get(wIdx), wIdx)
                    Next
                    'ONLY IF NOT CALLED BY SECURITY
                    'ONLY IF IN DISK MODE
                    If Not ServerSettings.Default.InMemory AndAlso Not oStm.SecurityRunning Then
                        ' List.Add does not ADD duplicate values in a List
                        Dim EntDesIdx As New TypedPairFast(Of Integer, Short)(eIdx, -2)
                        If Not oStm.SessionDTB.TMPloaded.Contains(EntDesIdx) Then
                            oStm.SessionDTB.TMPloaded.Add(EntDesIdx)
                        End If
                    End If
                End If

            End SyncLock
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds IdxPtrStd for the sort kind: idx copies key order (only when ChunkNR0 is 0), code
    ''' sorts by code, and description sorts by description unless fewer than two exist, in which
    ''' case key order is used. E.g. codes 1→"B", 2→"A", 3→"C" give 2, 1, 3.
    ''' </summary>
    Public Sub BOrderBy()

        XCDR.IdxPtrStd.Clear()

        If IdxMax = 0 Then
            Exit Sub
        End If
        Dim RelList As New List(Of TypedPairFast(Of String, Integer))

        Select Case iSrt
            Case TYPES_DB.EntSortEnum.Idx
                If XCDR.ChunkNR0 = 0 Then XCDR.IdxPtrStd.AddRange(XCDR.XRELS_Keys)
                Exit Sub
            Case TYPES_DB.EntSortEnum.Cod
                For Each sidx As Integer In XCDR.XRELS_Keys
                    RelList.Add(New TypedPairFast(Of String, Integer)(XCDR.lstCOD_Get(sidx), sidx))
                Next
            Case TYPES_DB.EntSortEnum.Des
                If XCDR.lstDES_Count < 2 Then
                    XCDR.IdxPtrStd.AddRange(XCDR.XRELS_Keys)
                    Return
                End If
                For Each sidx As Integer In XCDR.XRELS_Keys
                    RelList.Add(New TypedPairFast(Of String, Integer)(XCDR.lstDES_Get(sidx), sidx))
                Next
        End Select

        With XCDR
            ' Assigns a new list rather than refilling the old one.
            .IdxPtrStd = RelList.OrderBy(Function(e) e.First).Select(Function(x) x.Second).ToList
        End With

    End Sub

    ''' <summary>
    ''' Replicas (nonzero idxOriginal) skip loading; their data comes from
    ''' ReplicatedAlignToOriginal. Without an .ent file the bounds are recomputed from empty rows,
    ''' giving 0/0.
    ''' </summary>
    Public Sub EntityLoad(oStm As oStmType)
        If Z_Users.FileExists(FileNameEnt) Then
            If oStm.oDtb.DDe(iDDe).idxOriginal = 0 Then '20150206 REPLICATION PARTDIM
                FileEntLoad(oStm)
            End If
        Else
            ResetIdxMinMax ( True, false)
        End If
    End Sub


    ''' <summary>
    ''' Replaces the code at HereSidx, trims trailing spaces from both codes, positions the cursor
    ''' and moves the dicCX key from Cod1 to Cod2 when the dictionary is built.
    ''' </summary>
    Public Sub BRenameCod(oStm As oStmType, HereSidx As Integer, Cod1 As String, Cod2 As String)
        'Inserisco Cod2 e cancello Cod 1
        If IdxMax = 0 Then Exit Sub 'ignoring Session entities
        Cod1 = Strings.RTrim(Cod1)
        Cod2 = Strings.RTrim(Cod2)

        oStm.SessionDTB.oEnt(iDDe).Sidx = HereSidx
        XCDR.lstCOD_Set(HereSidx, Cod2)
        If XCDR.dicCX_Count > 0 Then
            XCDR.dicCX_Remove(Cod1)
            XCDR.dicCX_Add(Cod2, HereSidx)
        End If
    End Sub

    ''' <summary>
    ''' First back-fills missing descriptions as DescCheck does, also indexing each one into dicDX.
    ''' Des1 is then re-read from the list because the caller's old value may not match the
    ''' just-filled text.
    ''' </summary>
    Public Sub BRenameDes(oStm As oStmType, HereSidx As Integer, Des1 As String, Des2 As String)
        'Inserisco Des2 e cancello Des 1
        If IdxMax = 0 Then Exit Sub 'ignoring Session entities
        If XCDR.lstDES_Count < XCDR.lstCOD_Count Then
            For T = XCDR.lstDES_Count + 1 To XCDR.lstCOD_Count
                XCDR.lstDES_Add(XCDR.lstCOD_Get(T))
                If Not XCDR.dicDX_ContainsKey(XCDR.lstDES_Get(T)) Then XCDR.dicDX_Add(XCDR.lstDES_Get(T), T)
                Me.wde = Math.Max(wde, Len(XCDR.lstDES_Get(T)))
            Next
            ' Des1 now holds the stored text, so the dicDX removal below finds the right key.
            Des1 = XCDR.lstDES_Get(HereSidx)
        End If

        Des1 = Strings.RTrim(Des1)
        Des2 = Strings.RTrim(Des2)

        oStm.SessionDTB.oEnt(iDDe).Sidx = HereSidx
        XCDR.lstDES_Set(HereSidx, Des2)
        If XCDR.dicDX_Count > 0 Then
            If XCDR.dicDX_ContainsKey(Des1) Then XCDR.dicDX_Remove(Des1)
            If Not XCDR.dicDX_ContainsKey(Des2) Then Me.XCDR.dicDX_Add(Des2, HereSidx)
        End If
    End Sub
    ''' <summary>
    ''' These setters write at the cursor Sidx and do not touch dicCX/dicDX; BRenameCod/BRenameDes
    ''' keep the dictionaries in step.
    ''' </summary>
    Public Sub B_CodeSet(oStm As oStmType, TxtField As String)
        XCDR.lstCOD_Set(oStm.SessionDTB.oEnt(iDDe).Sidx, Strings.RTrim(TxtField))
    End Sub
    Public Sub B_DescSet(oStm As oStmType, TxtField As String)
        XCDR.lstDES_Set(oStm.SessionDTB.oEnt(iDDe).Sidx, Strings.RTrim(TxtField))
    End Sub
    Public Function B_CodeGet(oStm As oStmType) As String
        Return XCDR.lstCOD_Get(oStm.SessionDTB.oEnt(iDDe).Sidx)
    End Function

    ''' <summary>Function integrating lagnuage tranlation into B_DescGet</summary>
    ''' <param name="oStm"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function B_DescGet(oStm As oStmType, NoLang As Boolean) As String

        ' Returns the translation Lang(LangIDX, Sidx) when NoLang is off, LangIDX is above 0,
        ' LangOn is set, the array covers Sidx and the entry is non-empty; Exit Try then skips the
        ' plain read. Otherwise, or on any exception, it returns the description. With no
        ' descriptions it returns Nothing.
        Dim res As String

        If XCDR.lstDES_Count > 0 Then
            Try
                If Not NoLang AndAlso oStm.SessionDTB.LangIDX > 0 Then
                    If oStm.oDtb.DDe(iDDe).LangOn Then
                        If oStm.oDtb.DDe(iDDe).Lang.GetLength(1) > oStm.SessionDTB.oEnt(iDDe).Sidx Then
                            If Not String.IsNullOrEmpty(oStm.oDtb.DDe(iDDe).Lang(oStm.SessionDTB.LangIDX, oStm.SessionDTB.oEnt(iDDe).Sidx)) Then
                                res = oStm.oDtb.DDe(iDDe).Lang(oStm.SessionDTB.LangIDX, oStm.SessionDTB.oEnt(iDDe).Sidx)
                                Exit Try
                            End If
                        End If
                    End If
                End If
                res = XCDR.lstDES_Get(oStm.SessionDTB.oEnt(iDDe).Sidx)
            Catch ex As Exception
                res = XCDR.lstDES_Get(oStm.SessionDTB.oEnt(iDDe).Sidx)
            End Try
        End If
        Return res
    End Function

    ''' <summary>
    ''' Stores moreSidx in slot offs - 4 of the cursor row (offs 4 is slot 0), then records the
    ''' change in the cluster delta: the master delta when this node is master, otherwise the slave
    ''' delta.
    ''' </summary>
    Public Sub B_RelMoreSet(oStm As oStmType, ByRef offs As Short, moreSidx As Integer)
        Dim Sidx As Integer = oStm.SessionDTB.oEnt(iDDe).Sidx
        XCDR.XRELS_Set(Sidx, offs - 4, moreSidx)

        '20150908 - Knowledge Link  delta-moreSidx.
        If CLST_VISIBLE_CommonTypes.IamMaster AndAlso Not IsNothing(oStm.oDtb.KLMdeltaEnts) Then
            oStm.oDtb.KLMdeltaEnts.MergeRels(iDDe, Sidx, offs, moreSidx)
        Else
            If oStm.oDtb.iSlave Then oStm.oDtb.KLSdeltaEnts.MergeRels(iDDe, Sidx, offs, moreSidx)
        End If

        '20150908 - Knowledge Link  delta-moreSidx. END

    End Sub
    Public Function B_SidxGet(oStm As oStmType) As Integer
        Return oStm.SessionDTB.oEnt(iDDe).Sidx
    End Function
    ''' <summary>
    ''' Returns 0 when Sidx has no row; otherwise the value in slot offs - 4.
    ''' </summary>
    Public Function B_RelMoreGet(offs As Short, Sidx As Integer) As Integer
        If XCDR.XRELS_ContainsKey(Sidx) Then
            Return XCDR.XRELS_Get(Sidx, offs - 4)
        Else
            Return 0
        End If
    End Function
    Public Function B_RelMoreGet(oStm As oStmType, offs As Short) As Integer
        If XCDR.XRELS_ContainsKey(oStm.SessionDTB.oEnt(iDDe).Sidx) Then
            Return XCDR.XRELS_Get(oStm.SessionDTB.oEnt(iDDe).Sidx, offs - 4)
        Else
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Ensures the slot's related-item cache exists, built once under SLK_TMP by EMLXthreadClass,
    ''' then reads it outside the lock. When Sidx is out of range or has no related items,
    ''' ListRelated is left untouched and ListRelatedNr is 0.
    ''' </summary>
    Public Sub GetListRelated(oStm As oStmType, ByRef offs As Short, ByRef Sidx As Integer, ByRef ListRelated() As Integer, ByRef ListRelatedNr As Integer)
        ListRelatedNr = 0
        Dim Ionda As Short = offs - 4
        SyncLock SLK_TMP
            If Not EntsMoreSidxList.ContainsKey(Ionda) Then
                Dim n As New EMLXthreadClass(Me, Ionda, oStm.SessionDTB.TMPloaded)
                EntsMoreSidxList.Add(Ionda, n.LoadEntsMoreSidx(Nothing))
            End If
        End SyncLock
        If EntsMoreSidxList(Ionda).Itm.Length > Sidx Then
            ListRelatedNr = EntsMoreSidxList(Ionda).Itm(Sidx).morenr
            If Not ListRelatedNr = 0 Then
                ListRelated = EntsMoreSidxList(Ionda).Itm(Sidx).more
            End If
        End If
    End Sub

    Public Function GetListRelatedAny(oStm As oStmType, ByRef offs As Short, ByRef Sidx As Integer) As Boolean
        Dim Ionda As Short = offs - 4
        SyncLock SLK_TMP
            If Not EntsMoreSidxList.ContainsKey(Ionda) Then
                Dim n As New EMLXthreadClass(Me, Ionda, oStm.SessionDTB.TMPloaded)
                EntsMoreSidxList.Add(Ionda, n.LoadEntsMoreSidx(Nothing))
            End If
        End SyncLock
        ' When Sidx lies outside the cache, execution reaches End Function and the Boolean result
        ' is False.
        If EntsMoreSidxList(Ionda).Itm.Length > Sidx Then
            Return EntsMoreSidxList(Ionda).Itm(Sidx).morenr > 0
        End If
    End Function


    ''' <summary>
    ''' Sets slot offs - 4 to 0 in every row that points at wIdx; nothing is booked for saving here.
    ''' </summary>
    Public Sub BMaintainClearRelIdx(ByRef offs As Short, ByRef wIdx As Integer)
        For Each Sidx In XCDR.XRELS_Keys
            If XCDR.XRELS_Get(Sidx, offs - 4) = wIdx Then
                XCDR.XRELS_Set(Sidx, offs - 4, 0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' For every row and slot, seeks the stored value in the DDeMore entity and zeroes any slot
    ''' that seek reports as NoMatch, then books a save if anything changed. wChanged is only ever
    ''' set to True, so the caller must start it False.
    ''' </summary>
    Public Sub BMaintainRel(oStm As oStmType, ByRef offs As Short, ByRef DDeMore As Short, ByRef wChanged As Boolean)

        If oStm.oDtb.DDe(iDDe).RelOffsMax = 0 Then Exit Sub

        Dim RelOffsMaxMinus4 As Short = oStm.oDtb.DDe(iDDe).RelOffsMax - 4
        For Each Sidx In XCDR.XRELS_Keys
            For T1 As Short = 0 To RelOffsMaxMinus4
                ' BIdxSeek reports NoMatch for a value of 0 as well, so slots that are already
                ' empty also set wChanged.
                oDtb.ENT(DDeMore).BIdxSeek(oStm, XCDR.XRELS_Get(Sidx, T1)) 'IF IT the idx of a DELETED ENT RECORD, SIDX GOES NOMATCH

                If oStm.SessionDTB.oEnt(DDeMore).NoMatch Then
                    wChanged = True
                    XCDR.XRELS_Set(Sidx, T1, 0)
                End If
            Next
        Next

        If wChanged Then
            ENT5saveBook(oStm, False)
        End If

    End Sub


    ''' <summary>
    ''' Clears slot offs - 4 in every row and books a save.
    ''' </summary>
    Public Sub BMaintainClearRel(oStm As oStmType, ByRef offs As Short)


        For Each Sidx In XCDR.XRELS_Keys
            XCDR.XRELS_Set(Sidx, offs - 4, 0)
        Next

        ENT5saveBook(oStm, False)
    End Sub


    ''' <summary>
    ''' Empties this entity (and its replica, if any) in memory, deletes the four files, zeroes
    ''' bounds and books a save. Under On Error Resume Next a failing step is skipped and the rest
    ''' still run.
    ''' </summary>
    Public Sub BMaintainClearEnt(oStm As oStmType)
        On Error Resume Next

        If IdxMax = 0 Then Exit Sub
        BUnloadFileEnt(oStm)
        Dim ReplicaDDE As Short

        wco = 0
        wde = 0

        'PartDim    clear-record replication
        If oStm.oDtb.HasReplication Then
            ' The replica is found through EntTbl from idxReplicated; its memory is unloaded now
            ' and its bounds and DDe counters are zeroed after the files are gone.
            If oStm.oDtb.DDe(iDDe).idxReplicated > 0 Then
                ReplicaDDE = oStm.oDtb.EntTbl(oStm.oDtb.DDe(iDDe).idxReplicated)
                oStm.oDtb.ENT(ReplicaDDE).BUnloadFileEnt(oStm)
            Else
                ReplicaDDE = 0
            End If

        Else
            ReplicaDDE = 0
        End If
        'PartDim  END clear-record replication


        Windows.Forms.Application.DoEvents()
        ' Only this entity's files are deleted here; the replica's counters are reset below.
        Z_Users.FileKill(FileNameEnt)
        Z_Users.FileKill(FileNameCod)
        Z_Users.FileKill(FileNameDes)
        Z_Users.FileKill(FileNamePtr)
        IdxMin = 0
        IdxMax = 0
        If ReplicaDDE > 0 Then
            With oStm.oDtb.ENT(ReplicaDDE) 'REPLICA OF PARTDIM ENT  CLEAR-RECORD
                .IdxMax = 0
                .IdxMin = 0
            End With
            With oStm.oDtb.DDe(ReplicaDDE) 'REPLICA OF PARTDIM ENT  CLEAR-RECORD
                .Dirty = False
                .xMin = 0
                .xMax = 0
                .ItemNr = 0
            End With
        End If
        ENT5saveBook(oStm, False)
    End Sub
    ''' <summary>
    ''' Empties rows, pointers, both lists and both dictionaries under SLK_ENT; IdxMin and IdxMax
    ''' are left as they are.
    ''' </summary>
    Public Sub BUnloadFileEnt(oStm As oStmType)
        SyncLock SLK_ENT
            XCDR.IdxPtrStd.Clear()
            XCDR.XRELS_Clear()
            XCDR.lstCOD_Clear()
            XCDR.lstDES_Clear()
            ClearDicCX()
            ClearDicDX()

        End SyncLock

    End Sub
    ''' <summary>
    ''' Positions the cursor on sekVal and returns it, or returns 0 with NoMatch set. E.g. IdxMin 3
    ''' and IdxMax 9 with a seek of 10 gives NoMatch and 0.
    ''' </summary>
    Public Function BIdxSeek(oStm As oStmType, ByRef sekVal As Integer) As Integer
        On Error Resume Next
        ' Fast path when the cursor already sits on sekVal: only NoMatch is cleared and the return
        ' value stays 0, so callers read NoMatch.
        If sekVal > 0 AndAlso sekVal = oStm.SessionDTB.oEnt(iDDe).Sidx Then
            oStm.SessionDTB.oEnt(iDDe).NoMatch = False
        Else
            oStm.SessionDTB.oEnt(iDDe).NoMatch = True
            oStm.SessionDTB.oEnt(iDDe).Sidx = 0

            BIdxSeek = 0

            ' Range and zero checks run before the row lookup; a missing key keeps NoMatch and
            ' Sidx 0.
            If sekVal < IdxMin Then Exit Function
            If sekVal > IdxMax Then Exit Function
            If sekVal = 0 Then Exit Function

            If Not XCDR.XRELS_ContainsKey(sekVal) Then Exit Function

            oStm.SessionDTB.oEnt(iDDe).Sidx = sekVal
            oStm.SessionDTB.oEnt(iDDe).NoMatch = False
            BIdxSeek = oStm.SessionDTB.oEnt(iDDe).Sidx
        End If
    End Function

    ''' <summary>
    ''' With ChunkNR0 at 0, traversal follows IdxPtrStd. Otherwise it follows XRELS position order.
    ''' CurPtr starts at 0 either way.
    ''' </summary>
    Public Sub MoveFirst(oStm As oStmType)

        If XCDR.ChunkNR0 = 0 Then
            If XCDR.IdxPtrStd.Count = 0 Then
                oStm.SessionDTB.oEnt(iDDe).NoMatch = True
                oStm.SessionDTB.oEnt(iDDe).Sidx = 0
            Else
                Select Case oStm.SessionDTB.oEnt(iDDe).Index
                    Case ENTindexEnum.idx ' idx 'use sorted idx
                        ' In idx index mode a sorted copy is kept in the cursor's IdxPtrByIdx, so
                        ' traversal runs in ascending Sidx whatever order IdxPtrStd has. MoveNext
                        ' reads this copy, so MoveFirst must come first.
                        oStm.SessionDTB.oEnt(iDDe).IdxPtrByIdx = XCDR.IdxPtrStd.ToArray
                        Array.Sort(oStm.SessionDTB.oEnt(iDDe).IdxPtrByIdx)
                        oStm.SessionDTB.oEnt(iDDe).Sidx = oStm.SessionDTB.oEnt(iDDe).IdxPtrByIdx(0)
                        oStm.SessionDTB.oEnt(iDDe).NoMatch = False
                    Case Else ' ENTindexEnum.cod, ENTindexEnum.des
                        oStm.SessionDTB.oEnt(iDDe).Sidx = XCDR.IdxPtrStd(0)
                        oStm.SessionDTB.oEnt(iDDe).NoMatch = False
                End Select
            End If
        Else
            If XCDR.XRELS_Count = 0 Then
                oStm.SessionDTB.oEnt(iDDe).NoMatch = True
                oStm.SessionDTB.oEnt(iDDe).Sidx = 0
            Else
                oStm.SessionDTB.oEnt(iDDe).NoMatch = False
                oStm.SessionDTB.oEnt(iDDe).Sidx = XCDR.XRELS_GetSidxByPosition(0)
            End If
        End If
        oStm.SessionDTB.oEnt(iDDe).CurPtr = 0
    End Sub
    ''' <summary>
    ''' Advances CurPtr and reads the next pointer. Past the end it sets NoMatch, Sidx 0 and CurPtr
    ''' 0. E.g. with 3 pointers, CurPtr goes 1, 2, then 3 ends the walk.
    ''' </summary>
    Public Sub MoveNext(oStm As oStmType)

        oStm.SessionDTB.oEnt(iDDe).CurPtr += 1

        If XCDR.ChunkNR0 = 0 Then
            ' Uses the count of IdxPtrStd also in idx mode, where IdxPtrByIdx, a copy of IdxPtrStd
            ' from MoveFirst, is the array read.
            If XCDR.IdxPtrStd.Count <= oStm.SessionDTB.oEnt(iDDe).CurPtr Then
                oStm.SessionDTB.oEnt(iDDe).NoMatch = True
                oStm.SessionDTB.oEnt(iDDe).Sidx = 0
                oStm.SessionDTB.oEnt(iDDe).CurPtr = 0
            Else
                Select Case oStm.SessionDTB.oEnt(iDDe).Index
                    Case ENTindexEnum.idx
                        oStm.SessionDTB.oEnt(iDDe).Sidx = oStm.SessionDTB.oEnt(iDDe).IdxPtrByIdx(oStm.SessionDTB.oEnt(iDDe).CurPtr)
                        oStm.SessionDTB.oEnt(iDDe).NoMatch = False
                    Case Else
                        oStm.SessionDTB.oEnt(iDDe).Sidx = XCDR.IdxPtrStd(oStm.SessionDTB.oEnt(iDDe).CurPtr)
                        oStm.SessionDTB.oEnt(iDDe).NoMatch = False
                End Select
            End If
        Else
            If XCDR.XRELS_Count <= oStm.SessionDTB.oEnt(iDDe).CurPtr Then
                oStm.SessionDTB.oEnt(iDDe).NoMatch = True
                oStm.SessionDTB.oEnt(iDDe).Sidx = 0
                oStm.SessionDTB.oEnt(iDDe).CurPtr = 0
            Else
                oStm.SessionDTB.oEnt(iDDe).Sidx = XCDR.XRELS_GetSidxByPosition(oStm.SessionDTB.oEnt(iDDe).CurPtr)
                oStm.SessionDTB.oEnt(iDDe).NoMatch = False
            End If
        End If

    End Sub


    ''' <summary>
    ''' Takes the last entry of IdxPtrStd in either index mode, or the last XRELS position when
    ''' ChunkNR0 is nonzero.
    ''' </summary>
    Public Sub MoveLast(oStm As oStmType)
        If XCDR.ChunkNR0 = 0 Then
            If XCDR.IdxPtrStd.Count = 0 Then
                oStm.SessionDTB.oEnt(iDDe).NoMatch = True
                oStm.SessionDTB.oEnt(iDDe).Sidx = 0
            Else
                oStm.SessionDTB.oEnt(iDDe).Sidx = XCDR.IdxPtrStd(XCDR.IdxPtrStd.Count - 1)
                oStm.SessionDTB.oEnt(iDDe).NoMatch = False
            End If
        Else
            If XCDR.XRELS_Count = 0 Then
                oStm.SessionDTB.oEnt(iDDe).NoMatch = True
                oStm.SessionDTB.oEnt(iDDe).Sidx = 0
            Else
                oStm.SessionDTB.oEnt(iDDe).Sidx = XCDR.XRELS_GetSidxByPosition(XCDR.XRELS_Count - 1)
                oStm.SessionDTB.oEnt(iDDe).NoMatch = False
            End If
        End If
        ' CurPtr is set to 0 here as in MoveFirst.
        oStm.SessionDTB.oEnt(iDDe).CurPtr = 0
    End Sub


    ''' <summary>
    ''' Removes the cursor's row and its code key from dicCX, then leaves the cursor on NoMatch.
    ''' Code and description entries stay in their lists, so file positions remain aligned with
    ''' Sidx.
    ''' </summary>
    Public Sub BDelete(oStm As oStmType)

        Dim HereSidx As Integer = oStm.SessionDTB.oEnt(iDDe).Sidx

        If GetItemNr() = 0 Then Exit Sub
        If HereSidx = 0 Then Exit Sub

        ' Removal happens before the dictionary update; a failing dicCX removal is ignored.
        XCDR.XRELS_Remove(HereSidx)
        Try
            If Not IsNothing(XCDR.dicCX) AndAlso XCDR.dicCX_Count > 0 Then XCDR.dicCX_Remove(XCDR.lstCOD_Get(HereSidx))
        Catch ex As Exception
            'nop
        End Try
        ' The bounds are rescanned from the remaining keys only when the deleted Sidx was IdxMin.
        If HereSidx = IdxMin Then
            ResetIdxMinMax ( False, True)
        End If

        oStm.SessionDTB.oEnt(iDDe).NoMatch = True
        oStm.SessionDTB.oEnt(iDDe).Sidx = 0

    End Sub


    ''' <summary>
    ''' Grants a slave the right to merge into this entity; non-slaves are always allowed. A booking
    ''' whose slave is reported disconnected is dropped first.
    ''' </summary>
    Public Function BCodMergeKLSallow(IsDataReader As Boolean, SlaveName As String) As Boolean

        If Not oDtb.iSlave Then Return True
        SyncLock SLK_ENT
            SyncLock SLK_TMP

                If KLM_Booked AndAlso Not String.IsNullOrEmpty(KLM_BookedBySlaveName) AndAlso ClusterModule.KLMslavesStatus(KLM_BookedBySlaveName).Disconnected Then
                    KLM_Booked = False
                    KLM_BookedBySlaveName = String.Empty
                End If
                ' When another slave holds the booking, KLM_Booked is polled six times at 1 s
                ' intervals (z 0 to 5), and False is returned if it is still booked.
                If KLM_Booked AndAlso Not KLM_BookedBySlaveName = SlaveName Then
                    Dim z As Short = 0
                    While KLM_Booked AndAlso z <= 5
                        Threading.Thread.Sleep(1000)
                        z += 1
                    End While
                    If KLM_Booked Then
                        Return False
                    End If
                End If

                ' A data-reader caller takes the booking; any other allowed caller releases it.
                If IsDataReader Then
                    KLM_Booked = True
                    KLM_BookedBySlaveName = SlaveName
                Else
                    KLM_Booked = False
                    KLM_BookedBySlaveName = String.Empty
                End If
                Return True

            End SyncLock
        End SyncLock

    End Function

    ''' <summary>
    ''' With concurrent data reads enabled, the whole merge runs under SLK_ENT then SLK_TMP;
    ''' otherwise it runs with no lock here.
    ''' </summary>
    Public Sub BCodMerge(oStm As oStmType, Cod As String, ByRef Append As Boolean, ByRef Added As Boolean, Des As String, descrepl As Boolean, dicCXreload As Boolean, ReorderIdxPtr As Boolean, ByRef OutOfMem As Boolean, ByRef ReorderDescIdxPtr As Boolean, Optional IsDataReader As Boolean = False, Optional ByRef KLSentityLocked As Boolean = False, Optional KLMcalling As Boolean = False, Optional Sidx As Integer = 0)

        If TYPES_DB.DB10params.Concurrency.DataReadEnabled Then
            SyncLock SLK_ENT
                SyncLock SLK_TMP
                    BCodMergeDo(oStm, Cod, Append, Added, Des, descrepl, dicCXreload, ReorderIdxPtr, OutOfMem, ReorderDescIdxPtr, IsDataReader, KLSentityLocked, KLMcalling, Sidx)
                End SyncLock
            End SyncLock
        Else
            BCodMergeDo(oStm, Cod, Append, Added, Des, descrepl, dicCXreload, ReorderIdxPtr, OutOfMem, ReorderDescIdxPtr, IsDataReader, KLSentityLocked, KLMcalling, Sidx)
        End If
    End Sub

    ''' <summary>
    ''' Finds Cod in dicCX or adds it. Append False only reports a missing code through Added and
    ''' NoMatch. Append True assigns a Sidx and adds the code. Errors mark the database corrupted
    ''' rather than propagating.
    ''' </summary>
    Private Sub BCodMergeDo(oStm As oStmType, Cod As String, ByRef Append As Boolean, ByRef Added As Boolean, Des As String, descrepl As Boolean, dicCXreload As Boolean, ReorderIdxPtr As Boolean, ByRef OutOfMem As Boolean, ByRef ReorderDescIdxPtr As Boolean, IsDataReader As Boolean, ByRef KLSentityLocked As Boolean, KLMcalling As Boolean, Sidx As Integer)

        Try

            ' The cursor is reset first, so any early return or exception leaves NoMatch set and
            ' Sidx 0.
            oStm.SessionDTB.oEnt(iDDe).NoMatch = True
            oStm.SessionDTB.oEnt(iDDe).Sidx = 0


            Cod = Cod.TrimEnd()
            Des = Des.TrimEnd()

            If dicCXreload Then BLoadCodeDic(oStm)

            If XCDR.dicCX_ContainsKey(Cod) Then
                Added = False
                oStm.SessionDTB.oEnt(iDDe).NoMatch = False
                oStm.SessionDTB.oEnt(iDDe).Sidx = XCDR.dicCX_Get(Cod)

                'BAD: posizionamento su ID
                If descrepl Then

                    ' Description replacement: descriptions are padded first, an empty Des becomes
                    ' the code, and the stored text is overwritten only when it differs.
                    ' Description-sorted entities raise ReorderDescIdxPtr for the caller.
                    If Not oStm.SessionDTB.oEnt(iDDe).DescChecked Then DescCheck(oStm.SessionDTB.oEnt(iDDe).DescChecked)
                    If XCDR.lstDES_Count > 0 OrElse iSrt = TYPES_DB.EntSortEnum.Des Then
                        If Des = String.Empty Then Des = Cod
                        If Not B_DescGet(oStm, True) = Des Then
                            B_DescSet(oStm, Des)
                            If iSrt = TYPES_DB.EntSortEnum.Des Then ReorderDescIdxPtr = True
                        End If
                    End If
                End If

            Else

                ' Not appending: Added = True with NoMatch means "would be added", and nothing
                ' changes.
                If Not Append Then
                    Added = True
                    oStm.SessionDTB.oEnt(iDDe).NoMatch = True
                Else

                    ' When the master calls (KLMcalling), the Sidx argument is used as given.
                    If Not KLMcalling Then
                        'Knowledge Link   ======================================================================
                        Dim mustGetNewSidx As Boolean = False

                        ' A slave that is not master and has not yet booked asks the cluster for a
                        ' new Sidx. A result of 0 or below sets KLSentityLocked and adds nothing.
                        If oStm.oDtb.iSlave AndAlso Not CLST_VISIBLE_CommonTypes.IamMaster AndAlso Not oStm.SessionDTB.oEnt(iDDe).KLS_BookedByThisSlave Then

                            Sidx = ClusterModule.KLS_GetNewEntitySidx(oDtb.DbNam, iDDe, Cod, Des, IsDataReader).sIdx
                            If Sidx <= 0 Then
                                KLSentityLocked = True
                                Return
                            End If

                            oStm.SessionDTB.oEnt(iDDe).KLS_BookedByThisSlave = True

                        Else
                            ' Local numbering: the next Sidx after the current maximum, e.g.
                            ' IdxMax 57 gives 58.
                            Sidx = IdxMax + 1
                        End If
                    End If


                    ' On an empty entity (IdxMin 0) the first Sidx sets both bounds; e.g. adding
                    ' Sidx 1 gives IdxMin 1 and IdxMax 1.
                    IdxMax = Math.Max(IdxMax, Sidx)
                    If IdxMin = 0 Then IdxMin = IdxMax

                    IdxMin = Math.Min(IdxMin, Sidx)

                    oStm.SessionDTB.oEnt(iDDe).Sidx = Sidx
                    ' AddNewIdx appends the code, description and relation row; the code is added
                    ' to dicCX after it.
                    AddNewIdx(oStm, CInt(Sidx), Cod, Des, True, oStm.oDtb.DDe(iDDe).RelOffsMax, ReorderIdxPtr)

                    XCDR.dicCX_Add(Cod, Sidx)


                    Added = True

                    '20150908 - Knowledge Link  delta-ent
                    If Not KLMcalling Then
                        ' Adds by the master itself (KLMcalling) are not recorded as delta.
                        ' Otherwise the master delta or the slave delta receives the new element.
                        If CLST_VISIBLE_CommonTypes.IamMaster AndAlso Not IsNothing(oDtb.KLMdeltaEnts) Then
                            oDtb.KLMdeltaEnts.MergeElement(iDDe, Sidx, Cod, Des)
                        ElseIf oStm.oDtb.iSlave Then
                            oDtb.KLSdeltaEnts.MergeElement(iDDe, Sidx, Cod, Des)
                        End If
                    End If
                    '20150908 - Knowledge Link  delta-ent

                End If
            End If

        Catch ex As Exception
            ' Any exception marks the database corrupted and logs event 30051 for out of memory
            ' (Err 7) or 30052 otherwise.
            oStm.oDtb.DTBcorrupted = True
            If Err.Number = 7 Then
                OutOfMem = True
                oStm.oDtb.BeXmlHDRstory.AddNewEvent(oStm, True, CInt("30051"), "CodePointers Out of Memory", "CodMerge", "Entity", Strings.Trim(oStm.oDtb.DDe(iDDe).est))
            Else
                oStm.oDtb.BeXmlHDRstory.AddNewEvent(oStm, True, CInt("30052"), "CodePointersError", "CodMerge", "Entity", Strings.Trim(oStm.oDtb.DDe(iDDe).est))
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Recomputes both bounds from the current keys, e.g. keys 4, 9, 2 give IdxMin 2 and IdxMax 9;
    ''' with no keys both become 0.
    ''' </summary>
    Public Sub ResetIdxMinMax(ByRef RefreshRecByte As Boolean, ByRef ResetIdxMax As Boolean)

        If XCDR.XRELS_Keys_Count = 0 Then
            IdxMin = 0
            IdxMax = 0
            Exit Sub
        End If

        IdxMin = Int32.MaxValue
        IdxMax = 0
        For Each idx As Integer In XCDR.XRELS_Keys
            IdxMin = Math.Min(IdxMin, idx)
            IdxMax = Math.Max(IdxMax, idx)
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds the profile's day-based and full modification lists, each only if it already exists
    ''' for this entity.
    ''' </summary>
    Public Sub ResetJarrModList()
        'Reset of  oDtb.Profile(iDDe).JarrModList
        If Not IsNothing(oDtb.Profile) AndAlso oDtb.Profile.ContainsKey(iDDe) Then
            If Not IsNothing(oDtb.Profile(iDDe).JarrModList_Day) Then
                oDtb.Profile(iDDe).SetJarrModList(oDtb, True)
            End If
            If Not IsNothing(oDtb.Profile(iDDe).JarrModList) Then
                oDtb.Profile(iDDe).SetJarrModList(oDtb, False)
            End If
        End If
        'Reset of  oDtb.Profile(iDDe).JarrModList
    End Sub

    ''' <summary>
    ''' An empty entity gives NoMatch without building the dictionary. Otherwise the lookup goes
    ''' through the lazily built case-insensitive code dictionary.
    ''' </summary>
    Public Sub BCodSeekIdx(oStm As oStmType, sekVal As String, Optional ByRef wAdd As Short = 0)

        If GetItemNr() = 0 Then
            BSetNoMatch(oStm)
            Exit Sub
        End If

        ' Trailing spaces are removed to match the trimmed codes stored by merge and rename;
        ' upper-casing does not change the match because the dictionary ignores case.
        sekVal = UCase(Strings.RTrim(sekVal))

        BLoadCodeDic(oStm)
        If XCDR.dicCX_ContainsKey(sekVal) Then
            oStm.SessionDTB.oEnt(iDDe).NoMatch = False
            oStm.SessionDTB.oEnt(iDDe).Sidx = XCDR.dicCX_Get(sekVal)
        Else
            BSetNoMatch(oStm)
        End If

    End Sub


    ''' <summary>
    ''' Same lookup against the description dictionary; duplicate descriptions resolve to the first
    ''' Sidx indexed.
    ''' </summary>
    Public Sub BDesSeekIdx(oStm As oStmType, sekVal As String, Optional ByRef wAdd As Short = 0)
        If GetItemNr() = 0 Then
            BSetNoMatch(oStm)
            Exit Sub
        End If

        sekVal = UCase(Strings.RTrim(sekVal))
        BLoadDescDic(oStm)
        If XCDR.dicDX_ContainsKey(sekVal) Then
            oStm.SessionDTB.oEnt(iDDe).NoMatch = False
            oStm.SessionDTB.oEnt(iDDe).Sidx = XCDR.dicDX_Get(sekVal)
        Else
            BSetNoMatch(oStm)
        End If
    End Sub
    Public Sub BSetNoMatch(oStm As oStmType)

        oStm.SessionDTB.oEnt(iDDe).NoMatch = True
        oStm.SessionDTB.oEnt(iDDe).Sidx = 0
    End Sub


    ''' <summary>
    ''' Converts the offset to a slot (offs 7 gives slot 3) and, when rows are shorter, asks XCDR to
    ''' extend them before raising RelsOffMaxInFile.
    ''' </summary>
    Public Sub RelAdd(wOffs As Short) 'CODICE FUTURO X BCodMerge
        'wOffs deve essere > di 4 e quindi RelOffsMax ha minimo valore ZERO
        wOffs -= 4
        If RelsOffMaxInFile < wOffs Then
            XCDR.XRELS_RelAdd(wOffs, RelsOffMaxInFile)
            RelsOffMaxInFile = wOffs
        End If
    End Sub
    ''' <summary>
    ''' Builds a tagged code: "~" becomes "]&amp;[", a lone "#" becomes empty, and the result is
    ''' wrapped as BUniqueAnteTag &amp; code &amp; "]". E.g. "A~B" gives BUniqueAnteTag &amp;
    ''' "A]&amp;[B]".
    ''' </summary>
    Public Function B_CodeGetWithTag(oStm As oStmType) As String

        B_CodeGetWithTag = XCDR.lstCOD_Get(oStm.SessionDTB.oEnt(iDDe).Sidx)
        If Strings.InStr(B_CodeGetWithTag, "~", CompareMethod.Text) > 0 Then
            B_CodeGetWithTag = Replace(B_CodeGetWithTag, "~", "]&[")
        End If
        If B_CodeGetWithTag = "#" Then
            B_CodeGetWithTag = String.Empty
        End If
        B_CodeGetWithTag = oStm.oDtb.DDe(iDDe).BUniqueAnteTag & B_CodeGetWithTag & "]"

    End Function
    ''' <summary>
    ''' Pairs each code with an empty description and delegates, so new codes get their code as
    ''' description when descriptions are in use.
    ''' </summary>
    Public Function BCodMergeList(oStm As oStmType, ThisList As List(Of String), SaveImmediately As Boolean) As Boolean
        Dim tplist As New List(Of TypedPairFast(Of String, String))
        For Each it As String In ThisList
            tplist.Add(New TypedPairFast(Of String, String)(it, String.Empty))
        Next
        Return BCodMergeList(oStm, tplist, SaveImmediately)

    End Function

    ''' <summary>
    ''' Merges a batch with Append on. When anything was added it recomputes xMax and widths, saves
    ''' (at once with a fresh order, or booked with reorder) and bumps the database version. It
    ''' returns False only when an exception escapes this method.
    ''' </summary>
    Public Function BCodMergeList(oStm As oStmType, ThisTpList As List(Of TypedPairFast(Of String, String)), SaveImmediately As Boolean, Optional descrepl As Boolean = True, Optional ReorderDesc As Boolean = False) As Boolean
        Try

            ' The code dictionary is rebuilt fresh before the batch, so the dicCXreload inside
            ' each merge finds it already built.
            ClearDicCX()
            BLoadCodeDic(oStm)

            Dim DoReCalcIteraWidth As Boolean
            Dim added As Boolean
            Dim OutOfMem As Boolean
            For Each Item As TypedPairFast(Of String, String) In ThisTpList
                BCodMerge(oStm, Item.First, True, added, Item.Second, descrepl, True, True, OutOfMem, ReorderDesc)
                If added Then DoReCalcIteraWidth = True
            Next


            ' Nothing is saved or versioned when every code already existed, even if descriptions
            ' were replaced.
            If DoReCalcIteraWidth Then
                BEng_DD.SetDDeXmax(oStm, iDDe, False)
                ResetCodeDescWidth(oStm.oDtb, False)

                If SaveImmediately Then
                    BOrderBy()
                    FileEntSave(Nothing)
                Else
                    ENT5saveBook(oStm, True)
                End If

                oDtb.DtbVerSet(0, True)

            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>Serch Function to be used updating CodePitOnDesc and CodPitBWDesc</summary>
    ''' <param name="oStm"></param>
    ''' <param name="OnDescription"></param>
    ''' <param name="Word"></param>
    ''' <param name="Distance"></param>
    ''' <param name="dicHSet"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SelectCutIron(oStm As oStmType, OnDescription As Boolean, Word As String, Distance As Integer, dicHSet As HashSet(Of Integer)) As Boolean

        ' Session entities return Nothing, which is False as a Boolean.
        If IdxMax = 0 Then Return Nothing 'ignoring Session entities

        Word = Word.ToUpper
        ' Entities whose DDe has no description width are searched by code.
        If oStm.oDtb.DDe(iDDe).wde = 0 Then OnDescription = False

        Dim SearchedValue As String = String.Empty
        For Each I As Integer In XCDR.XRELS_Keys
            If SelectModule.SelStatusQuery(oStm, iDDe, I) Then
                If OnDescription Then
                    SearchedValue = Me.XCDR.lstDES_Get(I)
                Else
                    SearchedValue = Me.XCDR.lstCOD_Get(I)
                End If


                ' Adds every selected Sidx whose upper-cased text is within Distance edits of the
                ' upper-cased Word, as measured by LevenshteinEX.
                If Z_TestUtils.LevenshteinEX(Word, SearchedValue.ToUpper, Distance) <= Distance Then
                    dicHSet.Add(I)
                End If
            End If
        Next

        ' dicHSet is not cleared, so entries it already held also make the result True.
        Return dicHSet.Count > 0
    End Function

End Class
