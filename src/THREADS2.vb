' Under a NET6_0 build everything up to the closing #End If is left out, so this module exists
' only in other builds. A DoTotalClass is built with a database owner, a DDv index, a result slot
' number and a result table, and then DoTotal runs; its signature fits a thread pool WaitCallback.
' DoTotal locks the DDv, opens a reader, sums the stored values in the way the DDv's EngineBit and
' typ require, and stores the sum in the table under the slot number. An AutoResetEvent passed as
' the state is set last in every case, so a waiting thread can block until each total is finished.
#If NET6_0 Then
#Else
Imports System.Threading

Module THREADS2

    Public NotInheritable Class DoTotalClass
        Dim oStm As COMMON_TYPES_NET.oStmType
        Dim wFile As String
        Dim wDDv As Short
        Dim i As Short
        ''' <summary>
        ''' The constructor assigns this from its argument, so it refers to the caller's table
        ''' object, and a total added here is visible to the caller.
        ''' </summary>
        Public TotLst As BoardUtilities.GenericSerializableHashtable(Of Integer, Double)
        Public Sub New(ByVal _oStm As COMMON_TYPES_NET.oStmType,
                       ByRef _wFile As String,
                       ByRef _wDDv As Short,
                       ByRef _TotLst As BoardUtilities.GenericSerializableHashtable(Of Integer, Double), _i As Short)
            oStm = _oStm
            wFile = _wFile
            wDDv = _wDDv
            TotLst = _TotLst
            i = _i
        End Sub
        Public Sub DoTotal(ByVal [state] As Object)
            Dim TotVal As Double = 0
            Dim wFldIDX As Short
            With oStm.oDtb.DDv(wDDv)
                ' For typ 4 the precomputed totals are divided by 10000, so 123456 gives 12.3456;
                ' the J128 and C64 branches do that division themselves after summing.
                Dim DIV As Double = 1.0
                If .typ = 4 Then
                    DIV = 10000.0
                End If
                Try
                    ' SLK_DDV2 is held for the whole read, so other code that locks the same
                    ' object is kept out of this DDv while its records are walked.
                    SyncLock .SLK_DDV2
                        ' If GetBR throws, rd is never assigned and the inner Try is skipped, but
                        ' the outer Finally still sets the event.
                        Dim rd As IO.BinaryReader = .GetBR(IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                        Try
                        ' An engine kind not listed here, or a typ outside 1 to 4 in the J128 and
                        ' C64 branches, leaves TotVal at 0, and that 0 is still stored.
                        Select Case .EngineBit
                            ' J00 and the four HBMP-style engines read one precomputed total from
                            ' BAR5TEN instead of walking records, and rd is not passed to them.
                            Case BoardSharedStructures.EngineBit.J00
                                TotVal = .BAR5TEN.GetTotalJ00 / DIV
                            Case BoardSharedStructures.EngineBit.BMP
                                TotVal = .BAR5TEN.GetTotalHBMP / DIV
                            Case BoardSharedStructures.EngineBit.HBMP
                                TotVal = .BAR5TEN.GetTotalHBMP / DIV
                            Case BoardSharedStructures.EngineBit.HBME
                                TotVal = .BAR5TEN.GetTotalHBMP / DIV
                            Case BoardSharedStructures.EngineBit.HBMT
                                TotVal = .BAR5TEN.GetTotalHBMP / DIV
                            ' J128 walks every record pointer in BAR5128 and reads each record
                            ' through rd with the getter that matches typ.
                            Case BoardSharedStructures.EngineBit.J128
                                Select Case .typ
                                    Case 1 'STRS
                                        For Each _BAR5pnt As Long In .BAR5128.Values
                                            Dim DRl = .BAR5lstSget(_BAR5pnt, rd)
                                            Dim wBits = DRl.BitArr
                                            ' The bit array marks which of the h_FLD_NR fields are
                                            ' present, while vals holds only the present values in
                                            ' order. k counts the set bits, so it indexes the next
                                            ' stored value: for bits 1,0,1 and vals 5,7, field 0
                                            ' adds 5, field 1 is skipped and field 2 adds 7,
                                            ' giving 12.
                                            Dim k As Short = -1
                                            For wFldIDX = 0 To .h_FLD_NR - 1
                                                If wBits(wFldIDX) Then
                                                    k += 1
                                                    TotVal += DRl.vals(k)
                                                Else
                                                End If
                                            Next wFldIDX
                                        Next _BAR5pnt
                                    Case 2 'DATEs
                                        For Each _BAR5pnt As Long In .BAR5128.Values
                                            Dim DRl = .BAR5lstDget(_BAR5pnt, rd)
                                            Dim wBits = DRl.BitArr
                                            Dim k As Short = -1
                                            For wFldIDX = 0 To .h_FLD_NR - 1
                                                If wBits(wFldIDX) Then
                                                    k += 1
                                                    TotVal += DRl.vals(k)
                                                Else
                                                End If
                                            Next wFldIDX
                                        Next _BAR5pnt
                                    Case 3 'INTs
                                        For Each _BAR5pnt As Long In .BAR5128.Values
                                            Dim DRl = .BAR5lstIget(_BAR5pnt, rd)
                                            ' Integer records keep their flags in bits, so a
                                            ' BitArray is built from them first, and the loop then
                                            ' works as in the other cases.
                                            Dim wBits = New Collections.BitArray(DRl.bits)
                                            Dim k As Short = -1
                                            For wFldIDX = 0 To .h_FLD_NR - 1
                                                If wBits(wFldIDX) Then
                                                    k += 1
                                                    TotVal += DRl.vals(k)
                                                Else
                                                End If
                                            Next wFldIDX
                                        Next _BAR5pnt
                                    Case 4 'CURRs
                                        For Each _BAR5pnt As Long In .BAR5128.Values
                                            Dim DRl = .BAR5lstCget(_BAR5pnt, rd)
                                            Dim wBits = DRl.BitArr
                                            Dim k As Short = -1
                                            For wFldIDX = 0 To .h_FLD_NR - 1
                                                If wBits(wFldIDX) Then
                                                    k += 1
                                                    TotVal += DRl.vals(k)
                                                Else
                                                End If
                                            Next wFldIDX
                                        Next _BAR5pnt
                                        ' DIV is not used on this path, so the scaling is applied
                                        ' once to the whole sum.
                                        TotVal /= 10000
                                End Select 'Case 4
                            ' C64 repeats the J128 logic but takes its record pointers from
                            ' BAR5064.
                            Case BoardSharedStructures.EngineBit.C64
                                Select Case .typ
                                    Case 1 'STRS
                                        For Each _BAR5pnt As Long In .BAR5064.Values
                                            Dim DRl = .BAR5lstSget(_BAR5pnt, rd)
                                            Dim wBits = DRl.BitArr
                                            Dim k As Short = -1
                                            For wFldIDX = 0 To .h_FLD_NR - 1
                                                If wBits(wFldIDX) Then
                                                    k += 1
                                                    TotVal += DRl.vals(k)
                                                Else
                                                End If
                                            Next wFldIDX
                                        Next _BAR5pnt
                                    Case 2 'DATEs
                                        For Each _BAR5pnt As Long In .BAR5064.Values
                                            Dim DRl = .BAR5lstDget(_BAR5pnt, rd)
                                            Dim wBits = DRl.BitArr
                                            Dim k As Short = -1
                                            For wFldIDX = 0 To .h_FLD_NR - 1
                                                If wBits(wFldIDX) Then
                                                    k += 1
                                                    TotVal += DRl.vals(k)
                                                Else
                                                End If
                                            Next wFldIDX
                                        Next _BAR5pnt
                                    Case 3 'INTs
                                        For Each _BAR5pnt As Long In .BAR5064.Values
                                            Dim DRl = .BAR5lstIget(_BAR5pnt, rd)
                                            Dim wBits = New Collections.BitArray(DRl.bits)
                                            Dim k As Short = -1
                                            For wFldIDX = 0 To .h_FLD_NR - 1
                                                If wBits(wFldIDX) Then
                                                    k += 1
                                                    TotVal += DRl.vals(k)
                                                Else
                                                End If
                                            Next wFldIDX
                                        Next _BAR5pnt
                                    Case 4 'CURRs
                                        For Each _BAR5pnt As Long In .BAR5064.Values
                                            Dim DRl = .BAR5lstCget(_BAR5pnt, rd)
                                            Dim wBits = DRl.BitArr
                                            Dim k As Short = -1
                                            For wFldIDX = 0 To .h_FLD_NR - 1
                                                If wBits(wFldIDX) Then
                                                    k += 1
                                                    TotVal += DRl.vals(k)
                                                Else
                                                End If
                                            Next wFldIDX
                                        Next _BAR5pnt
                                        TotVal /= 10000
                                End Select
                        End Select 'Activ

                        ' This line is reached only if every read above succeeded, so a failed
                        ' read leaves no entry for this slot.
                        TotLst.Add(i, TotVal)

                        Finally
                        ' The reader is disposed inside the lock, so its file handle is released
                        ' before another holder of SLK_DDV2 can get in.
                        If Not IsNothing(rd) Then
                            rd.Dispose()
                        End If
                        End Try
                    End SyncLock
                Finally
                    ' State must be an AutoResetEvent or Nothing, because any other type makes
                    ' CType throw. Because the event is set in the outer Finally, the waiter is
                    ' signalled even when the total failed, and a caller waiting on the event is
                    ' not left blocked.
                    If Not IsNothing([state]) Then
                        CType([state], AutoResetEvent).Set()
                    End If
                End Try
            End With
        End Sub
    End Class

End Module
#End If
