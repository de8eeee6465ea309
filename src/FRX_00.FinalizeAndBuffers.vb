' Finishes a data read and manages the page buffers that the read fills for each cube.
' ReadFinalizeType collects state while the read runs: counters, per-entity reload flags, the
' relation entities to save and the error outcome. Its ReadFinalize, called once at the end, then
' saves the changed joins, cubes and entities, writes the read statistics, bumps the database
' version and may normalize relations. ReadSUBacrbufDo moves the buffered across values into cube
' page buffers, flushing a full buffer first. ReadTypeNotNull and ReadType decide whether a raw
' value counts and turn it into text. ResetMaxBuf rebuilds the current cube's buffers at base
' size.
Imports System.Threading
Imports COMMON_TYPES_D
Imports COMMON_TYPES_NET
Imports TYPES_DREAD

Partial Public Module FRX_00

    ''' <summary>
    ''' State gathered while the read runs and consumed by ReadFinalize. Its arrays are 1-based and
    ''' sized outside this class. frE, frEI, frR and frV bound the loops over Rents, Rels and RVars.
    ''' </summary>
    Class ReadFinalizeType
        ''' <summary>
        ''' Indexed by join from 1 to DDjNr. A True entry makes ReadFinalize save that join's book.
        ''' </summary>
        Public CNJresetWBS() As Boolean
        ''' <summary>
        ''' Handed to every EMLX thread object that ReloadEMXdo creates.
        ''' </summary>
        Public TMPloaded As New List(Of BoardUtilities.TypedPairFast(Of Integer, Int16))
        ''' <summary>
        ''' When set, ReadFinalize skips the cube saves and ReadSUBacrbufDo returns right after a
        ''' flush.
        ''' </summary>
        Public OutMem As Boolean
        Public DifferentThread As Boolean
        Public RelNormalize As Boolean
        Public KLSentityLocked As Boolean
        Public NormalizeTree As Int16
        ''' <summary>
        ''' badrec and nrrec give the statistics: with nrrec 1000 and badrec 12, RecordsRead is 988
        ''' and RecordsDiscarded is 12.
        ''' </summary>
        Public badrec As Integer
        Public nrrec As Integer
        ''' <summary>
        ''' Holds the same entity ids as RelsUpdated. The set answers membership quickly and the
        ''' list fixes the order of the final relation saves, so an id must be removed from both
        ''' together.
        ''' </summary>
        Public RelsHashSet As New System.Collections.Generic.HashSet(Of Int16)
        Public RelsUpdated As New List(Of Int16)
        Public ReloadEMX As Boolean
        ''' <summary>
        ''' A value of 2 makes the read not Done and blocks normalization. A value of 3 skips every
        ''' cube save.
        ''' </summary>
        Public errResponse As Int16
        ''' <summary>
        ''' Keeps only the first save error's description, because NoteSaveError writes it only
        ''' while the text is still empty.
        ''' </summary>
        Public errMsg As String = ""
        Public frI As Int16
        Public frE As Int16
        Public frEI As Int16
        Public frR As Int16
        Public frV As Int16
        Public frVV As Int16
        Public Rents() As readEtype
        Public Rels() As readRtype
        Public RVars() As readCubeVerType
        Public inizio As Double
        ''' <summary>
        ''' Cleared on a break request, on errResponse 2, by ResetMaxBuf on error and always at the
        ''' end of ReadFinalize. Normalization runs only while it is still True.
        ''' </summary>
        Public ReadGoing As Boolean
        Public DoFinalize As Boolean
        Public Stats As New DReadStatistics
        Public Sub New()
            ' Start time in seconds from DateAndTime.Timer. ReadFinalize subtracts it from a
            ' second Timer reading to get ElapsedTimeDbl.
            Me.inizio = DateAndTime.Timer
        End Sub
        ''' <summary>
        ''' The order is fixed: rebuild entity indexes, save joins, save cubes, save entities, save
        ''' the remaining relation entities, then write statistics, bump the version and normalize.
        ''' The version bump depends on the flags collected by the saves.
        ''' </summary>
        Public Sub ReadFinalize(ByVal oStm As oStmType)
            With oStm.oDtb
                ' A failing call does not stop finalization. Each save is followed by
                ' NoteSaveError, which turns a pending Err into saveFailed.
                On Error Resume Next
                Dim v As Int16
                Dim saveUserProp As Boolean
                Dim saveFailed As Boolean
                ' Every entity from 1 to DDeNr is re-indexed before any book is saved.
                For v = 1 To .DDeNr
                    BEng_DD.ENTindex(oStm, v)
                Next
                For v = 1 To .DDjNr
                    If CNJresetWBS(v) = True Then
                        Dim thdCNJ As New THREADS.CNJthreadClass(oStm, .DDj(v), False)
                        thdCNJ.BEngCNJsave()
                        NoteSaveError(saveFailed)
                    End If
                Next
                ' The cube books are saved only when the read had cubes and did not run out of
                ' memory. DDramV3 runs once, after all the cube saves.
                If Me.frV > 0 AndAlso Not Me.OutMem Then
                    For v = 1 To Me.frV
                        ' Cubes marked "XESCLUDI" are never saved, and errResponse 3 suppresses
                        ' the whole cube save.
                        If Me.RVars(v).tbl <> "XESCLUDI" AndAlso Not Me.errResponse = 3 Then
                            With .DDv(Me.RVars(v).DDv)
                                .BAR5saveBook(oStm, False, False, False)
                                NoteSaveError(saveFailed)
                            End With
                        End If
                    Next
                    BEng_DD.DDramV3(oStm.oDtb)
                End If
                Z_TestUtils.TestSetResult("DoneSave", True, 0)
                Z_TestUtils.TestSetResult("", False, oStm.oFrx.nrrec)
                For v = 1 To Me.frE
                    ' A reloaded entity is saved with True and then taken off the relation list so
                    ' the loop below does not save it twice. Its maximum is reset and its
                    ' code/description widths are recomputed.
                    If Me.Rents(v).reload Then
                        saveUserProp = True
                        .ENT(Me.Rents(v).TABL).ENT5saveBook(oStm, True)
                        NoteSaveError(saveFailed)
                        If Me.RelsHashSet.Contains(Me.Rents(v).TABL) Then
                            Me.RelsUpdated.Remove(Me.Rents(v).TABL)
                            Me.RelsHashSet.Remove(Me.Rents(v).TABL)
                        End If
                        BEng_DD.SetDDeXmax(oStm, Me.Rents(v).TABL, False)
                        .ENT(Me.Rents(v).TABL).ResetCodeDescWidth(oStm.oDtb, False)
                    Else
                        ' An entity that was not reloaded is saved only when wde is positive and
                        ' its descriptions were replaced.
                        If .ENT(Me.Rents(v).TABL).wde > 0 Then
                            If Me.Rents(v).descrepl Then
                                saveUserProp = True
                                .ENT(Me.Rents(v).TABL).ENT5saveBook(oStm, True)
                                NoteSaveError(saveFailed)
                                .ENT(Me.Rents(v).TABL).ResetCodeDescWidth(oStm.oDtb, False)
                                If Me.RelsHashSet.Contains(Me.Rents(v).TABL) Then
                                    Me.RelsUpdated.Remove(Me.Rents(v).TABL) 'update it from EndsRead not RelIdx
                                    Me.RelsHashSet.Remove(Me.Rents(v).TABL)
                                End If
                            End If
                        End If
                    End If
                Next
                ' The entities left here had only relation changes, and they are saved with False
                ' instead of True.
                For Each Item As Int16 In RelsUpdated
                    .ENT(Item).ENT5saveBook(oStm, False)
                    NoteSaveError(saveFailed)
                Next
                For v = 1 To Me.frE 'ENTITIES: clear old less table reference for destroying CX Last Modified
                    .ENT(Me.Rents(v).TABL).ClearDicCX()
                Next
                Dim w As Int16
                ' Rents entries from frE+1 to frEI are reached through EntTbl(eidx), not TABL.
                ' They only get their maximum reset, with no save, yet they still count toward the
                ' version bump.
                If Me.frEI > Me.frE Then
                    For w = (Me.frE + 1) To Me.frEI
                        If Me.Rents(w).reload = True Then
                            saveUserProp = True
                            BEng_DD.SetDDeXmax(oStm, .EntTbl(Me.Rents(w).eidx), False)
                        End If
                    Next
                End If
                ' Relation lists are reloaded only when the server keeps data in memory.
                If Me.ReloadEMX AndAlso BoardSharedStructures.ServerSettings.Default.InMemory Then
                    Me.ReloadEMXdo(oStm)
                End If

                Dim fine As Double = DateAndTime.Timer

                ' Done is False when a break was requested, errResponse is 2, or a save failed.
                Stats.Done = Not (NetTask.IsBreakASAP(DifferentThread)) AndAlso errResponse <> 2 AndAlso Not saveFailed
                ' The short date format comes from the current culture.
                Stats.LastDate = Format(Now, "Short Date")
                Stats.ElapsedTimeDbl = fine - inizio
                Stats.RecordsRead = nrrec - badrec
                Stats.RecordsDiscarded = badrec
                Stats.ErrorMessage = errMsg

                ' The statistics are written before the version bump and before normalization, so
                ' they do not reflect either step.
                oStm.oDtb.oCommon.CommonXmlSave_DReadProt(oStm, Stats)

                ' The database version is bumped only when some entity was reloaded, had
                ' descriptions replaced, or had its maximum reset, and no save failed.
                If saveUserProp AndAlso Not saveFailed Then
                    oStm.oDtb.DtbVerSet(0, True)
                End If
                '----------------------------------------------------- 
                'ORA MEMO.DATA LETIONE
                If NetTask.IsBreakASAP(DifferentThread) OrElse errResponse = 2 Then
                    'ANCHE SE 2 = ERR_TOLERATE ALLO STOP NON SI VA AVANTI
                    Me.ReadGoing = False
                End If

                If errResponse = 2 Then
                    Me.ReadGoing = False
                End If

                ' Normalization needs both a read still going and RelNormalize. NormalizeTree is
                ' passed through unchanged.
                If Me.ReadGoing Then
                    If Me.RelNormalize Then
                        BEng_DB.RELNor_EseguiImplicit(oStm, Me.NormalizeTree)
                    End If
                End If
                ' ReadGoing is cleared on every path, and the appending marker is reset under the
                ' current user name as the last step.
                Me.ReadGoing = False
                oStm.oDtb.DataReadAppendingSet(0, oStm.oUsr.UserName)
            End With
        End Sub

        ''' <summary>
        ''' Reads the VB Err object left by the caller's On Error Resume Next. Once set, failed
        ''' never goes back to False. Err is cleared so the next check sees only a new error.
        ''' </summary>
        Private Sub NoteSaveError(ByRef failed As Boolean)
            If Err.Number <> 0 Then
                failed = True
                If String.IsNullOrEmpty(Me.errMsg) Then Me.errMsg = Err.Description
                Err.Clear()
            End If
        End Sub

        ''' <summary>
        ''' Runs synchronously, one relation at a time from 1 to frR. The slot is offs minus 4, so
        ''' offs 6 selects slot 2 of the less entity's EntsMoreSidxList. The loaded list replaces
        ''' whatever that slot held.
        ''' </summary>
        Private Sub ReloadEMXdo(ByVal oStm As oStmType)
            For v As Int16 = 1 To Me.frR
                Dim tab2 As Int16 = Me.Rels(v).offs - 4
                Dim thEmlx As New THREADS.EMLXthreadClass(oStm.oDtb.ENT(Me.Rels(v).less), tab2, Me.TMPloaded)
                oStm.oDtb.ENT(Me.Rels(v).less).EntsMoreSidxList(tab2) = thEmlx.LoadEntsMoreSidx(Nothing)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Resolves the entity through EntTbl(Rents(u).eidx) and works only on entities above 10. When
    ''' BCodMerge reports changes, Rents(u).reload is set so ReadFinalize saves that entity. The
    ''' entity's session index is stored in tidx and then set as the relation target on the entity
    ''' of Rents(frI), with wCod as Short.
    ''' </summary>
    Sub BEngReadSUBrelNa(ByVal oStm As oStmType, ByVal u As Integer, ByVal frI As Integer)
        'general sub!!!
        Dim sRis As String = String.Empty
        Dim ChangesMade, reuseTabs As Boolean
        oStm.oFrx.wE = oStm.oDtb.EntTbl(oStm.oFrx.Rents(u).eidx)
        If oStm.oFrx.wE > 10 Then 'exclude ENT codes in descrizioni
            ' When the entity has a positive wde, the NotAvail text is passed to BCodMerge through
            ' sRis.
            If oStm.oDtb.DDe(oStm.oFrx.wE).wde > 0 Then
                sRis = NotAvail()
            End If
            oStm.oDtb.ENT(oStm.oFrx.wE).BCodMerge(oStm, "_", True, ChangesMade, sRis, False, True, False, (False), reuseTabs, False, False, False, 0)
            If ChangesMade Then
                oStm.oFrx.Rents(u).reload = True
            End If
            oStm.oFrx.Rents(u).tidx = oStm.SessionDTB.oEnt(oStm.oFrx.wE).Sidx
            oStm.oDtb.ENT(oStm.oFrx.Rents(frI).TABL).B_RelMoreSet(oStm, CShort(oStm.oFrx.Rents(u).wCod), oStm.oFrx.Rents(u).tidx)
        End If
    End Sub
    ''' <summary>
    ''' Writes the across (EX) values gathered in ValAcr for rows 1 to iacr into the page buffers
    ''' of their cubes, one column d per across member Eax(d), at the coordinates kept in PghAcr064
    ''' with the across dimension added. The buffer then starts again: its slots are emptied and the
    ''' row being read is kept at slot 1.
    ''' </summary>
    Public Sub ReadSUBacrbuf2064(ByVal oStm As oStmType, ByVal oFrx As oFrxType)
        ReadSUBacrbufDo(oStm, oFrx, False)
    End Sub

    ''' <summary>
    ''' As ReadSUBacrbuf2064, for the 128 read, whose coordinates are kept in PghAcr128.
    ''' </summary>
    Public Sub ReadSUBacrbuf2128(ByVal oStm As oStmType, ByVal oFrx As oFrxType)
        ReadSUBacrbufDo(oStm, oFrx, True)
    End Sub

    ''' <summary>
    ''' Is128 chooses the coordinate array (PghAcr128 or PghAcr064), the page-offset array (Pbuf128
    ''' as Decimal, Pbuf064 as Double) and the flush routine. Work runs row by row, then cube by
    ''' cube, then column by column.
    ''' </summary>
    Private Sub ReadSUBacrbufDo(ByVal oStm As oStmType, ByVal oFrx As oFrxType, ByVal Is128 As Boolean)
        Dim oDtb As oDtbType = oStm.oDtb
        Dim RV As readCubeVerType
        Dim DDv As DDvType
        Dim oBuf As THREADS.oBufType
        Dim keyBase, offBase, keyVal, off1, acrPos As Decimal
        Dim idxBase, idx1, off, idx2, v As Integer
        Dim found As Boolean
        Dim wVal As Object
        Dim bitv As String

        ' If any piece is missing, nothing is loaded, but the clearing at the end still runs.
        If oFrx.eacr > 0 AndAlso oFrx.iacr > 0 AndAlso oFrx.frCubeVer > 0 AndAlso Not IsNothing(oFrx.ValAcr) AndAlso
           ((Is128 AndAlso Not IsNothing(oFrx.PghAcr128)) OrElse (Not Is128 AndAlso Not IsNothing(oFrx.PghAcr064))) Then

            For i As Integer = 1 To oFrx.iacr
                For r As Short = 1 To oFrx.frCubeVer
                    RV = oFrx.RVars(r)
                    ' Cubes marked "XESCLUDI" and cubes with no across dimension (acr 0) are
                    ' skipped.
                    If RV.tbl = "XESCLUDI" OrElse RV.acr = 0 Then Continue For
                    DDv = oDtb.DDv(RV.DDv)
                    oBuf = RV.oBuf
                    ' A read that keeps no page buffers for the cube (the tensor read) loads no
                    ' across values here.
                    If IsNothing(oBuf) OrElse IsNothing(oBuf.Jbuf) Then Continue For
                    If Is128 Then
                        ' The first index of PghAcr selects the key (0), the page offset (1) or
                        ' the index (2) stored for row i and cube r.
                        keyBase = oFrx.PghAcr128(0, i, r)
                        offBase = oFrx.PghAcr128(1, i, r)
                        idxBase = CInt(oFrx.PghAcr128(2, i, r))
                    Else
                        keyBase = CDec(oFrx.PghAcr064(0, i, r))
                        offBase = CDec(oFrx.PghAcr064(1, i, r))
                        idxBase = CInt(oFrx.PghAcr064(2, i, r))
                    End If

                    For d As Integer = 1 To oFrx.EaMax
                        ' A column whose across member is unknown, or whose value is empty (or 0
                        ' for a number), is not loaded.
                        If oFrx.Eax(d) <= 0 Then Continue For
                        wVal = oFrx.ValAcr(i, d, RV.valn)
                        If Not ReadTypeNotNull(oStm, RV.DDv, wVal) Then Continue For

                        ' The across member takes the place of the across dimension's coordinate.
                        acrPos = oFrx.Eax(d) - 1
                        keyVal = keyBase
                        off1 = offBase
                        idx1 = idxBase
                        ' Without a join, an across dimension at position 1 is the index itself;
                        ' otherwise it moves the page offset. For example, kpag(2) 50 with Eax(d)
                        ' 4 gives acrPos 3 and adds 150. In a join whose across dimension belongs
                        ' to the join, it extends the key, which is then looked up.
                        If RV.CNJ = 0 Then
                            If RV.acr = 1 Then
                                idx1 = CInt(acrPos)
                            Else
                                off1 += RV.kpag(RV.acr) * acrPos
                            End If
                        ElseIf RV.isj(RV.acr) Then
                            ' The join's index can only be found now that its key is complete.
                            keyVal += RV.kpag(RV.acr) * acrPos
                            ' The 128-bit lookup is used only when both the read and the join are
                            ' 128-bit. Otherwise the key is narrowed to Double.
                            If Is128 AndAlso oDtb.DDj(RV.CNJ).EngineBit = BoardSharedStructures.EngineBit.ENG128 Then
                                idx1 = oDtb.DDj(RV.CNJ).JAR5128.IdxOf(keyVal, oDtb.DDj(RV.CNJ).IdxMax, False, False, False)
                            Else
                                idx1 = oDtb.DDj(RV.CNJ).JAR5064.IdxOf(CDbl(keyVal), oDtb.DDj(RV.CNJ).IdxMax, False, False, False)
                            End If
                        Else
                            off1 += RV.kpag(RV.acr) * acrPos
                        End If

                        ' Page and slot of the cell, as for the other values of the read.
                        off = CInt(Int(idx1 / DDv.h_FLD_NR))
                        idx2 = idx1 - off * DDv.h_FLD_NR
                        found = False
                        ' Slots are searched newest first. A slot matches only when both its page
                        ' number and its page offset are equal.
                        For v = oBuf.PageVRB To 1 Step -1
                            If oBuf.Jbuf(v) = off AndAlso ((Is128 AndAlso oBuf.Pbuf128(v) = off1) OrElse (Not Is128 AndAlso oBuf.Pbuf064(v) = CDbl(off1))) Then
                                found = True
                                Exit For
                            End If
                        Next
                        If Not found Then
                            ' A full buffer is flushed by the routine that matches the read and
                            ' cube width. If memory ran out, the method stops at once. Otherwise
                            ' counting restarts, so the new page takes slot 1.
                            If oBuf.PageVRB = oFrx.MaxBuf Then
                                If Not Is128 Then
                                    ReadGo4Esegui064BUF_H(oStm, r, DDv, oBuf)
                                ElseIf DDv.EngineBit = BoardSharedStructures.EngineBit.ENG128 Then
                                    ReadGo4Esegui128BUF_H(oStm, r, DDv, oBuf)
                                Else
                                    ReadGo4Esegui064128BUF_H(oStm, r, DDv, oBuf)
                                End If
                                If oFrx.oReadFinalize.OutMem Then Exit Sub
                                oBuf.PageVRB = 0
                            End If
                            oBuf.PageVRB += 1
                            v = oBuf.PageVRB
                            oBuf.Jbuf(v) = off
                            If Is128 Then
                                oBuf.Pbuf128(v) = off1
                            Else
                                oBuf.Pbuf064(v) = CDbl(off1)
                            End If
                            ' A newly taken slot is emptied so that values from an earlier page
                            ' are not added into it. Types not listed here are neither emptied nor
                            ' loaded below.
                            Select Case DDv.typ
                                Case 1 : Array.Clear(oBuf.FbufS(v).f, 0, oBuf.FbufS(v).f.Length)
                                Case 2 : Array.Clear(oBuf.FbufD(v).f, 0, oBuf.FbufD(v).f.Length)
                                Case 3 : Array.Clear(oBuf.FbufI(v).f, 0, oBuf.FbufI(v).f.Length)
                                Case 4 : Array.Clear(oBuf.FbufC(v).f, 0, oBuf.FbufC(v).f.Length)
                                Case 5 : Array.Clear(oBuf.FbufT1(v).f, 0, oBuf.FbufT1(v).f.Length)
                                Case 7 : Array.Clear(oBuf.FbufG(v).f, 0, oBuf.FbufG(v).f.Length)
                                Case 8
                                    Array.Clear(oBuf.FbufT3(v).f, 0, oBuf.FbufT3(v).f.Length)
                                    Array.Clear(oBuf.FbufB(v).f, 0, oBuf.FbufB(v).f.Length)
                            End Select
                        End If

                        ' Numbers add up in the cell; text, dates and files replace it.
                        Select Case DDv.typ
                            ' Each number is divided by its value's divi before it is added: "250"
                            ' with divi 100 adds 2.5.
                            Case 1 : oBuf.FbufS(v).f(idx2) += Val(wVal) / oFrx.Vals(RV.valn).divi
                            Case 2 : oBuf.FbufD(v).f(idx2) += Val(wVal) / oFrx.Vals(RV.valn).divi
                            Case 3 : oBuf.FbufI(v).f(idx2) += Val(wVal) / oFrx.Vals(RV.valn).divi
                            Case 4 : oBuf.FbufC(v).f(idx2) += Val(wVal) / oFrx.Vals(RV.valn).divi
                            Case 5 : oBuf.FbufT1(v).f(idx2) = ReadType(oStm, RV.DDv, wVal)
                            Case 7 : oBuf.FbufG(v).f(idx2) = CDate(wVal)
                            Case 8
                                bitv = ReadType(oStm, RV.DDv, wVal)
                                ' A file value is kept only when it names an existing file. The
                                ' flag goes into FbufT3 and the path into FbufB.
                                If Not String.IsNullOrEmpty(bitv) AndAlso Z_Users.FileExists(bitv) Then
                                    oBuf.FbufT3(v).f(idx2) = 1
                                    oBuf.FbufB(v).f(idx2) = bitv
                                Else
                                    oBuf.FbufT3(v).f(idx2) = 0
                                    oBuf.FbufB(v).f(idx2) = String.Empty
                                End If
                        End Select
                    Next d
                Next r
            Next i
        End If

        ' This runs whether or not anything was loaded, so the across rows never carry over into
        ' the next buffer.
        If Not IsNothing(oFrx.ValAcr) Then Array.Clear(oFrx.ValAcr, 0, oFrx.ValAcr.Length)
        If Not IsNothing(oFrx.PghAcr064) Then Array.Clear(oFrx.PghAcr064, 0, oFrx.PghAcr064.Length)
        If Not IsNothing(oFrx.PghAcr128) Then Array.Clear(oFrx.PghAcr128, 0, oFrx.PghAcr128.Length)
        If oFrx.iacr > 0 Then oFrx.iacr = 1
    End Sub

    ''' <summary>
    ''' Returns False for DBNull, Nothing, empty text or an unknown type, and for anything that
    ''' throws. Numbers count only when Val gives a non-zero value, so non-numeric text is rejected.
    ''' Types 5, 6 and 8 need non-blank text. wVal is ByRef: for dates the caller gets back the
    ''' trimmed, possibly reformatted text.
    ''' </summary>
    Function ReadTypeNotNull(ByVal oStm As oStmType, ByRef wDDv As Int16, ByRef wVal As Object) As Boolean
        Try
            If Not IsDBNull(wVal) Then
                If Not IsNothing(wVal) Then
                    If Not String.IsNullOrEmpty(wVal.ToString) Then
                        Select Case oStm.oDtb.DDv(wDDv).typ
                            Case 1, 2, 3, 4
                                ReadTypeNotNull = Not (Val(wVal) = 0)
                            Case 5, 6, 8
                                ReadTypeNotNull = Not (String.IsNullOrEmpty(Trim(CStr(wVal))))
                            Case 7
                                Try
                                    Dim d As DateTime
                                    ReadTypeNotNull = False
                                    wVal = Trim(CStr(wVal))
                                    If DateTime.TryParse(CStr(wVal), d) Then
                                        ReadTypeNotNull = CLng(d.ToOADate) <> 0
                                    ElseIf wVal.Length = 8 Then
                                        wVal = Left(CStr(wVal), 4) & "/" & Mid(CStr(wVal), 5, 2) & "/" & Right(CStr(wVal), 2)
                                        If DateTime.TryParse(CStr(wVal), d) Then
                                            ReadTypeNotNull = CLng(d.ToOADate) <> 0
                                        End If
                                    End If
                                Catch ex As Exception
                                    ReadTypeNotNull = False
                                End Try
                            Case Else
                                ReadTypeNotNull = False
                        End Select
                    End If
                End If
            End If
        Catch ex As Exception
            ReadTypeNotNull = False
        End Try
    End Function
    ''' <summary>
    ''' Numeric types are divided by the divi of RVars(frI). Type 1 is rounded through Single, and
    ''' type 3 goes through Short, so a result outside the Int16 range raises an error. Dates use
    ''' the current culture's text form.
    ''' </summary>
    Function ReadType(ByVal oStm As oStmType, ByRef wDDv As Int16, ByRef wVal As Object) As String
        Dim errMsg As String
        Select Case oStm.oDtb.DDv(wDDv).typ
            Case 1
                ReadType = CStr(CSng(Val(wVal) / (oStm.oFrx.RVars(oStm.oFrx.frI).divi)))
            Case 2
                ReadType = CStr(Val(wVal) / (oStm.oFrx.RVars(oStm.oFrx.frI).divi))
            Case 3
                ReadType = CStr(CInt(CShort(Val(wVal) / (oStm.oFrx.RVars(oStm.oFrx.frI).divi))))
            Case 4
                ReadType = CStr(Val(wVal) / (oStm.oFrx.RVars(oStm.oFrx.frI).divi))
            Case 5
                If String.IsNullOrEmpty(wVal.ToString) Then
                    ReadType = String.Empty
                Else
                    ReadType = RTrim(wVal.ToString)
                End If
            Case 7
                ReadType = CStr((CDate(wVal)))
            Case 8
                Try
                    If Not IsNothing(wVal) Then
                        ' A file path is kept only when it ends with the cube's BLOBExtension,
                        ' compared without case. With ".pdf", "a.PDF " gives "a.PDF".
                        If Right(RTrim(CStr(wVal)), Len(oStm.oDtb.DDv(wDDv).BLOBExtension)).ToUpper = oStm.oDtb.DDv(wDDv).BLOBExtension.ToUpper Then
                            ReadType = RTrim(CStr(wVal))
                        Else
                            ReadType = String.Empty
                        End If
                    Else
                        ReadType = String.Empty
                    End If
                Catch ex As Exception
                    ReadType = String.Empty
                End Try
            Case Else
                ' Any other type shows the FR02 message box and yields empty text.
                errMsg = "FR02: DataType Error" : M_box(errMsg)
                ReadType = String.Empty
        End Select

    End Function
    ''' <summary>
    ''' Drops MaxBuf back to MaxBufBase and re-creates, for the cube at RVars(frI), the page arrays
    ''' and the value arrays of its type. ReDim discards every buffered page. The arrays run from 0
    ''' to MaxBuf, while slots 1 to MaxBuf hold pages. The initialization pass repeats v times, so
    ''' with v 0 the slots are left at their defaults.
    ''' </summary>
    Sub ResetMaxBuf(ByVal oStm As oStmType, ByRef v As Int16)
        'THE SINGLE CUBE BUFFERS AIMS AT PREVENTING OUT OF MEMORY : PROGRESSIVE DEALLOCATION WILL GIVE THE TIME 
        '   TO THE GARBADGE COLLECTOR TO DO ITS NORMAL JOB 
        'BUT THE {IT HAS TO PRESERVE IN THE SAME POSITION AT LEAST for the BASE WRITER : V855} 
        'ZERO RECORD {V866}
        Dim v2 As Integer, v1 As Integer
        ' Any error jumps to the handler, which clears Err and stops the read by clearing
        ' ReadGoing.
        On Error GoTo Err_Renamed
        oStm.oFrx.MaxBuf = COMMON_GEN.MaxBufBase
        ReDim oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.Jbuf(oStm.oFrx.MaxBuf)
        If oStm.oFrx.BEng128required Then
            ReDim oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.Pbuf128(oStm.oFrx.MaxBuf)
        Else
            ReDim oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.Pbuf064(oStm.oFrx.MaxBuf)
        End If
        Select Case oStm.oDtb.DDv(oStm.oFrx.RVars(oStm.oFrx.frI).DDv).typ
            Case 1
                ReDim oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufS(oStm.oFrx.MaxBuf)
                For v2 = 1 To v
                    For v1 = 1 To oStm.oFrx.MaxBuf
                        oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufS(v1).InitializeFbuf(oStm, oStm.oFrx.RVars(oStm.oFrx.frI).DDv)
                    Next
                Next
            Case 2
                ReDim oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufD(oStm.oFrx.MaxBuf)
                For v2 = 1 To v
                    For v1 = 1 To oStm.oFrx.MaxBuf
                        oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufD(v1).InitializeFbuf(oStm, oStm.oFrx.RVars(oStm.oFrx.frI).DDv)
                    Next
                Next
            Case 3
                ReDim oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufI(oStm.oFrx.MaxBuf)
                For v2 = 1 To v
                    For v1 = 1 To oStm.oFrx.MaxBuf
                        oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufI(v1).InitializeFbuf(oStm, oStm.oFrx.RVars(oStm.oFrx.frI).DDv)
                    Next
                Next
            Case 4
                ReDim oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufC(oStm.oFrx.MaxBuf)
                For v2 = 1 To v
                    For v1 = 1 To oStm.oFrx.MaxBuf
                        oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufC(v1).InitializeFbuf(oStm, oStm.oFrx.RVars(oStm.oFrx.frI).DDv)
                    Next
                Next
            Case 5
                ReDim oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufT1(oStm.oFrx.MaxBuf)
                For v2 = 1 To v
                    For v1 = 1 To oStm.oFrx.MaxBuf
                        oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufT1(v1).InitializeFbuf(oStm, oStm.oFrx.RVars(oStm.oFrx.frI).DDv)
                    Next
                Next
            Case 7
                ReDim oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufG(oStm.oFrx.MaxBuf)
                For v2 = 1 To v
                    For v1 = 1 To oStm.oFrx.MaxBuf
                        oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufG(v1).InitializeFbuf(oStm, oStm.oFrx.RVars(oStm.oFrx.frI).DDv)
                    Next
                Next
            ' Bit cubes only get their array re-created, with no per-slot initialization.
            Case 10 'r965
                ReDim oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufBit(oStm.oFrx.MaxBuf)
            Case 8
                'LIVELLO BLOB
                ReDim oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufT3(oStm.oFrx.MaxBuf)
                For v2 = 1 To v
                    For v1 = 1 To oStm.oFrx.MaxBuf
                        oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufT3(v1).InitializeFbuf(oStm, oStm.oFrx.RVars(oStm.oFrx.frI).DDv)
                    Next
                Next
                'LIVELLO PERCORSO DEL FILE
                ReDim oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufB(oStm.oFrx.MaxBuf)
                For v2 = 1 To v
                    For v1 = 1 To oStm.oFrx.MaxBuf
                        oStm.oFrx.RVars(oStm.oFrx.frI).oBuf.FbufB(v1).InitializeFbuf(oStm, oStm.oFrx.RVars(oStm.oFrx.frI).DDv)
                    Next
                Next
        End Select
        Exit Sub
Err_Renamed:
        Err.Clear()

        oStm.oFrx.oReadFinalize.ReadGoing = False

    End Sub

End Module
