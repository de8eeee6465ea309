' Rescales the field values of one buffered record and copies them into a value grid, and decides
' whether a position is the last logic period. NBuffer_1aWrite reads a record of the current type
' from oDDv and steps through every field slot. For each slot it moves the caller's cursor into
' JarrMIX forward, and that array maps the slot to a row and a column in SL. A value that is
' non-zero and whose ratio is not 1 gets multiplied by the ratio, marks the data as needing
' booking and, on a slave, is also copied into the cluster data. NBuffer_3_IsTheLastLogicPeriod
' answers only from the indexes it is given and from the B_RelMoreGet values.
Imports BEng.ConstSession
Imports COMM = BEng.COMMON_GEN
Imports BEng.Tutility
Imports System.ServiceModel

Partial Module Lay_Rga2
    Partial Public NotInheritable Class RGT
        ''' <summary>
        ''' SparCur is shared with the caller and moves forward by exactly LP.h_FLD_NR on each call,
        ''' even when nothing is written, so successive records read successive runs of JarrMIX. The
        ''' cursor is raised before it is used, so the caller must leave it one slot before the
        ''' record's first slot. mIdx counts only the fields that are present, so it indexes the
        ''' compact vals array and not the field number.
        ''' </summary>
        Private Sub NBuffer_1aWrite(ByRef JarrMIX As List(Of Double()),
                          ByRef SparCur As Integer,
                          ByVal b5pos As Long, tp As BoardUtilities.TypedPairFast(Of Integer, Double))
            Dim b As Double
            Dim RofsR As Decimal
            Dim RofsC As Integer
            Dim bToWrite As Boolean
            Dim fld As Short
            Dim mIdx As Short
            ' Worked out once per call. Values are pushed into the cluster bits only when every
            ' part of this condition holds.
            Dim amIsSlave As Boolean = oStm.oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider AndAlso oDDv.iBiggest AndAlso Not oDDv.tmpLocalCube
            mIdx = -1

            ' Each type branch repeats the same loop. They differ only in the record accessor, the
            ' test for an empty value, how the ratio is applied, and how the value goes into
            ' SL.ValuesN.
            Select Case oDDv.typ
                Case FFsT.alfa
                    bToWrite = False
                    ' BR is not a parameter here, so it comes from the enclosing class, just as
                    ' oStm, oDDv, LP and SL do.
                    Dim itmBAR As TYPES_DB.BAR5typeS = oDDv.BAR5lstSget(b5pos, BR)
                    With itmBAR
                        Dim itmSTS As System.Collections.BitArray = .BitArr
                        For fld = 0 To LP.h_FLD_NR - 1
                            SparCur += 1
                            If itmSTS(fld) = True Then
                                mIdx += 1
                                ' JarrMIX is split into chunks of COMM.K_JARR entries. For
                                ' example, if K_JARR is 1000, slot 2345 is chunk 2 at offset 345.
                                ' A negative entry means the slot has no target cell and is
                                ' skipped, but the cursor still moves.
                                If JarrMIX(SparCur \ COMM.K_JARR)(SparCur Mod COMM.K_JARR) > -1 Then
                                    b = LP.DHpar + JarrMIX(SparCur \ COMM.K_JARR)(SparCur Mod COMM.K_JARR)
                                    ' The whole part of b is the row and the first five decimal
                                    ' places are the column. For example, b = 12.00345 gives row
                                    ' 12 and column 345. The Integer assignment rounds the product
                                    ' to the nearest whole number, so a result such as 344.9999
                                    ' still gives 345.
                                    RofsR = Math.Truncate(b)
                                    RofsC = (b - RofsR) * 100000
                                    ' The decoded row is a key into ValuesROW, and the grid row
                                    ' that is used is that entry's Vrow.
                                    RofsR = SL.ValuesROW(RofsR).Vrow
                                    ' Zero values and a ratio of exactly 1 leave the record
                                    ' unchanged and do not count as a write.
                                    If .vals(mIdx) <> 0 And SL.ValRat.DBL(RofsR, RofsC) <> 1 Then
                                        .vals(mIdx) *= SL.ValRat.DBL(RofsR, RofsC)
                                        bToWrite = True
                                        If amIsSlave Then
                                            ' On a slave, the rescaled value is also stored by
                                            ' field number, not by mIdx, in the bits and values
                                            ' returned for this oDDv and tp.
                                            Dim myDT = ClusterModule.GetMyBitsAndValues(oStm, oDDv, tp, Nothing)
                                            myDT.Bits(fld) = True
                                            myDT.wrecX(fld) = .vals(mIdx)
                                        End If
                                    End If
                                    ' The value goes into the grid even when it was not rescaled,
                                    ' so every mapped field that is present is copied.
                                    SL.ValuesN.Add(RofsR, RofsC, .vals(mIdx))
                                End If
                            End If
                        Next
                        ' When no value changed, the method returns without setting BookingNeeded.
                        ' The branch has already run all its fields before this point.
                        If Not bToWrite Then Exit Sub

                    End With
                    oDDv.BookingNeeded = True

                Case FFsT.Number
                    bToWrite = False
                    ' The same steps as the alfa branch, applied to the records read by
                    ' BAR5lstDget.
                    Dim itmBAR As TYPES_DB.BAR5typeD = oDDv.BAR5lstDget(b5pos, BR)
                    With itmBAR
                        Dim itmSTS As System.Collections.BitArray = .BitArr
                        For fld = 0 To LP.h_FLD_NR - 1
                            SparCur += 1
                            If itmSTS(fld) = True Then
                                mIdx += 1
                                If JarrMIX(SparCur \ COMM.K_JARR)(SparCur Mod COMM.K_JARR) > -1 Then
                                    b = LP.DHpar + JarrMIX(SparCur \ COMM.K_JARR)(SparCur Mod COMM.K_JARR)
                                    RofsR = Math.Truncate(b)
                                    RofsC = (b - RofsR) * 100000
                                    RofsR = SL.ValuesROW(RofsR).Vrow
                                    If .vals(mIdx) <> 0 And SL.ValRat.DBL(RofsR, RofsC) <> 1 Then
                                        .vals(mIdx) *= SL.ValRat.DBL(RofsR, RofsC)
                                        bToWrite = True
                                        If amIsSlave Then
                                            Dim myDT = ClusterModule.GetMyBitsAndValues(oStm, oDDv, tp, Nothing)
                                            myDT.Bits(fld) = True
                                            myDT.wrecX(fld) = .vals(mIdx)
                                        End If
                                    End If
                                    SL.ValuesN.Add(RofsR, RofsC, .vals(mIdx))
                                End If
                            End If
                        Next
                        If Not bToWrite Then Exit Sub

                    End With
                    oDDv.BookingNeeded = True

                Case FFsT.Integer
                    bToWrite = False
                    Dim itmBAR As TYPES_DB.BAR5typeI = oDDv.BAR5lstIget(b5pos, BR)
                    With itmBAR
                        ' This branch builds a new BitArray from the record's bits member instead
                        ' of reading a BitArr property.
                        Dim itmSTS As New System.Collections.BitArray(.bits)
                        For fld = 0 To LP.h_FLD_NR - 1
                            SparCur += 1
                            If itmSTS(fld) = True Then
                                mIdx += 1
                                If JarrMIX(SparCur \ COMM.K_JARR)(SparCur Mod COMM.K_JARR) > -1 Then
                                    b = LP.DHpar + JarrMIX(SparCur \ COMM.K_JARR)(SparCur Mod COMM.K_JARR)
                                    RofsR = Math.Truncate(b)
                                    RofsC = (b - RofsR) * 100000

                                    RofsR = SL.ValuesROW(RofsR).Vrow
                                    If .vals(mIdx) <> 0 And SL.ValRat.DBL(RofsR, RofsC) <> 1 Then
                                        .vals(mIdx) = .vals(mIdx) * SL.ValRat.DBL(RofsR, RofsC)
                                        bToWrite = True
                                        If amIsSlave Then
                                            Dim myDT = ClusterModule.GetMyBitsAndValues(oStm, oDDv, tp, Nothing)
                                            myDT.Bits(fld) = True
                                            myDT.wrecX(fld) = .vals(mIdx)
                                        End If
                                    End If
                                    SL.ValuesN.Add(RofsR, RofsC, .vals(mIdx))
                                End If
                            End If
                        Next
                        If Not bToWrite Then Exit Sub

                    End With
                    oDDv.BookingNeeded = True

                Case FFsT.valuta
                    bToWrite = False
                    Dim itmBAR As TYPES_DB.BAR5typeC = oDDv.BAR5lstCget(b5pos, BR)
                    With itmBAR
                        Dim itmSTS As System.Collections.BitArray = .BitArr
                        For fld = 0 To LP.h_FLD_NR - 1
                            SparCur += 1
                            If itmSTS(fld) = True Then
                                mIdx += 1
                                If JarrMIX(SparCur \ COMM.K_JARR)(SparCur Mod COMM.K_JARR) > -1 Then
                                    b = LP.DHpar + JarrMIX(SparCur \ COMM.K_JARR)(SparCur Mod COMM.K_JARR)
                                    RofsR = Math.Truncate(b)
                                    RofsC = (b - RofsR) * 100000
                                    RofsR = SL.ValuesROW(RofsR).Vrow
                                    If .vals(mIdx) <> 0 And SL.ValRat.DBL(RofsR, RofsC) <> 1 Then
                                        .vals(mIdx) *= SL.ValRat.DBL(RofsR, RofsC)
                                        bToWrite = True
                                        If amIsSlave Then
                                            Dim myDT = ClusterModule.GetMyBitsAndValues(oStm, oDDv, tp, Nothing)
                                            myDT.Bits(fld) = True
                                            myDT.wrecX(fld) = .vals(mIdx)
                                        End If
                                    End If
                                    ' Only this branch divides by 10000 when it adds to the grid.
                                    ' The stored vals and the cluster copy keep the undivided,
                                    ' rescaled value.
                                    SL.ValuesN.Add(RofsR, RofsC, .vals(mIdx) / 10000)
                                End If
                            End If
                        Next
                        If Not bToWrite Then Exit Sub

                    End With
                    oDDv.BookingNeeded = True

                Case FFsT.Date
                    bToWrite = False
                    Dim itmBAR As TYPES_DB.BAR5typeG = oDDv.BAR5lstGget(b5pos, BR)

                    With itmBAR
                        Dim itmSTS As New System.Collections.BitArray(.bits)
                        For fld = 0 To LP.h_FLD_NR - 1
                            SparCur += 1
                            If itmSTS(fld) = True Then
                                mIdx += 1
                                If JarrMIX(SparCur \ COMM.K_JARR)(SparCur Mod COMM.K_JARR) > -1 Then
                                    b = LP.DHpar + JarrMIX(SparCur \ COMM.K_JARR)(SparCur Mod COMM.K_JARR)
                                    RofsR = Math.Truncate(b)
                                    RofsC = (b - RofsR) * 100000
                                    RofsR = SL.ValuesROW(RofsR).Vrow

                                    ' Date.MinValue stands for an empty date here. The ratio is
                                    ' read from SL.ValRat directly and not from its DBL member.
                                    If .vals(mIdx) <> Date.MinValue And Not SL.ValRat(RofsR, RofsC) = 1 Then
                                        ' The date is scaled as an OLE Automation day number. For
                                        ' example, a ratio of 2 doubles the count of days since 30
                                        ' December 1899.
                                        .vals(mIdx) = Date.FromOADate(.vals(mIdx).ToOADate * SL.ValRat(RofsR, RofsC))
                                        bToWrite = True
                                        If amIsSlave Then
                                            Dim myDT = ClusterModule.GetMyBitsAndValues(oStm, oDDv, tp, Nothing)
                                            myDT.Bits(fld) = True
                                            myDT.wrecX(fld) = .vals(mIdx)
                                        End If
                                    End If
                                    ' Dates are assigned to the cell, while the other branches
                                    ' call Add.
                                    SL.ValuesN(RofsR, RofsC) = .vals(mIdx)
                                End If
                            End If
                        Next
                        ' This branch does not return early. It sets BookingNeeded only when
                        ' something was rescaled.
                        If bToWrite Then oDDv.BookingNeeded = True
                    End With

            End Select
        End Sub

        ''' <summary>
        ''' Returns True when position sIdx ends its logic period. The checks run in a fixed order,
        ''' so a match on an earlier index decides the answer before the relation values are read.
        ''' This method takes oStm as a parameter, unlike NBuffer_1aWrite.
        ''' </summary>
        Private Function NBuffer_3_IsTheLastLogicPeriod(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal FisDDe As Short,
                                                    ByVal TimeLogicRofs As Short, ByVal sIdx As Integer,
                                                        ByVal sIdxLastInStatus As Integer, ByVal sIdxLastLoaded As Integer,
                                                        ByVal sIdxLastExisting As Integer) As Boolean
            Try
                If sIdx = sIdxLastExisting Then Return True
                ' At the last position covered by status, the answer is True only when more
                ' positions were loaded after it.
                If sIdx = sIdxLastInStatus Then Return sIdxLastLoaded > sIdxLastInStatus
                If sIdx = sIdxLastLoaded Then Return True
                ' A relation value of 0 at the next position also counts as the end of the period.
                If oStm.oDtb.ENT(FisDDe).B_RelMoreGet(TimeLogicRofs, sIdx + 1) = 0 Then Return True
                Dim gd_n1 As Integer = oStm.oDtb.ENT(FisDDe).B_RelMoreGet(TimeLogicRofs, sIdx + 1)
                Dim gd_0 As Integer = oStm.oDtb.ENT(FisDDe).B_RelMoreGet(TimeLogicRofs, sIdx) + 1
                Dim gd_ll As Integer = oStm.oDtb.ENT(FisDDe).B_RelMoreGet(TimeLogicRofs, sIdxLastLoaded) + 1
                ' For example, if the relation value is 4 at sIdx, 5 at sIdx+1 and 7 at the last
                ' loaded position, then gd_n1 = 5 = gd_0 and gd_ll = 8, so the result is True. If
                ' the last loaded value were 4, then gd_ll = 5 and the result would be False.
                Return gd_n1 = gd_0 AndAlso gd_n1 <> gd_ll

            Catch ex As Exception
                ' Any exception, such as an index out of range, gives the answer False.
                Return False
            End Try
        End Function

    End Class


End Module
