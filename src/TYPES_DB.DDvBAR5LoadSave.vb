' Merges field changes into delta cube records, and loads, reloads, unloads and books for saving
' the BAR5 data of a DDvType. Both merge methods fetch a bits-and-values record through
' GetMyBitsAndValues, then set a flag and a value per changed field. BAR5Load either opens the
' data on demand and tracks its index in a shared list, or runs a BAR5threadClass load. BAR5Reload
' chains unload, garbage collection and an optional load. BAR5saveBook, under SLK_DDV, uses the
' configured saving policy to choose between saving at once, booking the record for a later batch
' save, or counting changes up to a threshold.
Option Explicit On
Option Strict On
Imports BoardSharedStructures
Imports BoardUtilities

Partial Public Module TYPES_DB

    Partial Public Class DDvType

        ''' <summary>
        ''' The record is fetched with tp128 (Decimal values) when EngineBit is TwoEngine and with
        ''' tp064 (Double values) otherwise. Field J, from 0 to h_FLD_UB, is flagged and given a
        ''' value only when boolX(J) is True and wrecX(J) is not Nothing. Other fields are left as
        ''' the record already holds them. Both arrays need at least h_FLD_UB + 1 elements.
        ''' </summary>
        Public Sub KLSdeltaCubeMergeTP(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal tp064 As TypedPairFast(Of Integer, Double), ByVal tp128 As TypedPairFast(Of Integer, Decimal), boolX() As Boolean, wrecX() As Object)
            Dim oDeltaCubeBitsAndValues_Klusters_MX As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType
            With Me
                If .EngineBit = EngineBit.TwoEngine Then
                    oDeltaCubeBitsAndValues_Klusters_MX = GetMyBitsAndValues(oStm, Me, tp128, Nothing)
                    For J = 0 To .h_FLD_UB
                        If boolX(J) AndAlso Not IsNothing(wrecX(J)) Then
                            oDeltaCubeBitsAndValues_Klusters_MX.Bits(J) = True
                            oDeltaCubeBitsAndValues_Klusters_MX.wrecX(J) = wrecX(J)
                        End If
                    Next
                Else
                    oDeltaCubeBitsAndValues_Klusters_MX = GetMyBitsAndValues(oStm, Me, tp064, Nothing)
                    For J = 0 To .h_FLD_UB
                        If boolX(J) AndAlso Not IsNothing(wrecX(J)) Then
                            oDeltaCubeBitsAndValues_Klusters_MX.Bits(J) = True
                            oDeltaCubeBitsAndValues_Klusters_MX.wrecX(J) = wrecX(J)
                        End If
                    Next
                End If
            End With
        End Sub
        ''' <summary>
        ''' Flags and sets exactly one field, at position off, in the record located by iMap0, arr3
        ''' and cptr. CInt(off) raises an OverflowException if off exceeds Int32.MaxValue.
        ''' </summary>
        Public Sub KLSdeltaCubeMergeTEN(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal iMap0 As Short, ByVal arr3() As UInt32, cptr As Integer, off As UInt32, NewVal As Object)
            Dim oDeltaCubeBitsAndValues_Klusters_MX As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType
            With Me
                oDeltaCubeBitsAndValues_Klusters_MX = GetMyBitsAndValues(oStm, Me, iMap0, arr3, cptr, Nothing)
                oDeltaCubeBitsAndValues_Klusters_MX.Bits(CInt(off)) = True
                oDeltaCubeBitsAndValues_Klusters_MX.wrecX(CInt(off)) = NewVal
            End With
        End Sub

        ''' <summary>
        ''' Does nothing while hiddenInSlaveProfile is set. In on-demand mode the data is opened
        ''' only if not yet loaded. Its idx is then moved to the end of HDDvLoadedOnDemand, so the
        ''' list holds it once, with the most recently requested entries last.
        ''' </summary>
        Public Sub BAR5Load(ByVal oStm As COMMON_TYPES_NET.oStmType, ForceInRAM As Boolean)
            If Not hiddenInSlaveProfile Then
                If DB10params.CubesOnDemand.Loading Then
                    If Not BAR5Loaded Then
                        Dim xList As New List(Of Integer)
                        Dim xErrorStr As String = String.Empty
                        BEng_DD.DD_OpenThisHDDv(oStm, idx, True, xList, xErrorStr, Nothing)
                    End If
                    ' The lock keeps the Contains, Remove and Add steps atomic against other
                    ' threads updating the same shared list.
                    SyncLock oDtb.SLK_HDDv_ON_DEMAND
                        If oDtb.HDDvLoadedOnDemand.Contains(idx) Then oDtb.HDDvLoadedOnDemand.Remove(idx)
                        oDtb.HDDvLoadedOnDemand.Add(idx)
                    End SyncLock
                Else
                    Dim oBar5Load As New THREADS.BAR5threadClass(oStm.oDtb, Me, oStm.SessionDTB.TMPloaded)
                    oBar5Load.BAR5loadDo(ForceInRAM)
                End If
            End If
        End Sub
        ''' <summary>
        ''' The steps run in order: unload first, then force a collection so the released memory can
        ''' be reclaimed before a new load, then reset InRAMok. With AvoidReloading set to True, the
        ''' data stays unloaded.
        ''' </summary>
        Public Sub BAR5Reload(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal AvoidReloading As Boolean)
            BAR5Unload(oStm)
            GC.Collect()
            InRAMok = False
            If Not AvoidReloading Then BAR5Load(oStm, False)
        End Sub
        Public Sub BAR5Unload(ByVal oStm As COMMON_TYPES_NET.oStmType)
            ' BAR5Loaded is cleared under SLK_DDV, the same lock BAR5saveBook holds, so unloading
            ' and booking cannot interleave.
            SyncLock SLK_DDV
                BAR5Loaded = False
                InitializeBAR5(oStm, True, False, False, False, -1, False)
            End SyncLock
        End Sub
        Public Sub BAR5saveBook(ByVal oStm As COMMON_TYPES_NET.oStmType, IsDataFlow As Boolean, IsDataEntry As Boolean, Optional ByVal IsDataEntryAsync As Boolean = False)

            ' The flag is cleared before the lock is taken, so it is cleared even when an early
            ' Exit Sub below skips all saving.
            BookingNeeded = False
            SyncLock SLK_DDV
                ' DDramV5 runs only when iBiggest is set, time is positive, prot is 0 and
                ' asynchronous data entry mode is off.
                If iBiggest AndAlso time > 0 AndAlso prot = 0 AndAlso (Not DB10params.DataEntryAsyncMode) Then
                    BEng_DD.DDramV5(oStm.oDtb, idx, False)
                End If
                ' With shared storage, the method returns before any saving policy applies;
                ' leaving the SyncLock releases SLK_DDV.
                If oStm.oDtb.KLSsharedStorage Then Exit Sub 'jic

                Select Case ServerSettings.Default.SavingPolicy
                    Case SavingPolicyEnum.Never
                        Exit Sub

                    Case SavingPolicyEnum.Hourly
                        ' Under the Hourly policy, the data is saved at once and its index is
                        ' removed from the pending changes.
                        Dim oBar5Save As New THREADS.BAR5threadClass(oStm.oDtb, Me, False)
                        oBar5Save.BAR5save(Nothing)
                        oStm.oDtb.PendingChangesRemove(Me.idx)
                    Case SavingPolicyEnum.MultiChanges

                        ' Each tpID is booked only once per database. Later calls add nothing
                        ' until a batch save runs.
                        SyncLock oStm.oDtb.SLK_BAR5BookedSaving
                            If Not oStm.oDtb.BAR5bookedDTB.Contains(tpID) Then
                                oStm.oDtb.BAR5bookedDTB.Add(tpID)
                                oStm.oDtb.PendingChangesAdd(tpID.First)
                            End If
                        End SyncLock
                        ' The counter wraps modulo SavingPolicyChangesNR. For example, with a
                        ' limit of 5 it reaches 0 on every fifth call, which triggers the batch
                        ' save of both the BAR5 and ENT5 bookings.
                        oStm.oDtb.ChangesNr += 1
                        oStm.oDtb.ChangesNr = oStm.oDtb.ChangesNr Mod ServerSettings.Default.SavingPolicyChangesNR
                        If oStm.oDtb.ChangesNr = 0 Then

                            oStm.oDtb.BAR5bookedSaveDTB(False)
                            oStm.oDtb.ENT5bookedSaveDTB(False)
                            Exit Sub
                        End If

                    Case SavingPolicyEnum.EachHour, SavingPolicyEnum.EachIteration
                        If oStm.oDtb.KLSsharedStorage Then Exit Sub 'jic

                        ' EachIteration leaves the Select without booking anything, so only
                        ' EachHour books here.
                        If ServerSettings.Default.SavingPolicy = SavingPolicyEnum.EachIteration Then Exit Select
                        SyncLock oStm.oDtb.SLK_BAR5BookedSaving
                            If Not oStm.oDtb.BAR5bookedDTB.Contains(tpID) Then
                                oStm.oDtb.BAR5bookedDTB.Add(tpID)
                                oStm.oDtb.PendingChangesAdd(tpID.First)

                            End If
                        End SyncLock

                    ' Asynchronous data entry always books at database level. Delayed data flow or
                    ' data entry books the record and restarts the BAR5saver timer, so saving
                    ' waits for a pause in changes. Every other call books into the session's own
                    ' list.
                    Case SavingPolicyEnum.OnDataEntryFinish
                        If IsDataEntryAsync Then
                            SyncLock oStm.oDtb.SLK_BAR5BookedSaving
                                If Not oStm.oDtb.BAR5bookedDTB.Contains(tpID) Then
                                    oStm.oDtb.BAR5bookedDTB.Add(tpID)
                                    oStm.oDtb.PendingChangesAdd(tpID.First)
                                End If
                            End SyncLock
                        Else
                            If (DB10params.DataFlowSaveDelay And IsDataFlow) OrElse (DB10params.DataEntrySaveDelay And IsDataEntry) Then
                                SyncLock oStm.oDtb.SLK_BAR5BookedSaving
                                    If Not oStm.oDtb.BAR5bookedDTB.Contains(tpID) Then
                                        oStm.oDtb.BAR5bookedDTB.Add(tpID)
                                        oStm.oDtb.PendingChangesAdd(tpID.First)
                                        oStm.oDtb.BAR5saver.Stop()
                                        oStm.oDtb.BAR5saver.Start()

                                    End If
                                End SyncLock
                            Else
                                ' This session-level list is updated without the booking lock.
                                If Not oStm.BAR5bookedSTM.Contains(tpID) Then
                                    oStm.BAR5bookedSTM.Add(tpID)
                                    oStm.oDtb.PendingChangesAdd(tpID.First)
                                End If
                            End If
                        End If
                End Select

            End SyncLock

        End Sub
    End Class

End Module
