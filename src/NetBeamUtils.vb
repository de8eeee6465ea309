' Makes each output cube of a beam scenario that differs from the target cube carry the same
' variable structure as the target. Every target variable is checked against each such cube: first
' the variable count, then, for same-version pairs, time, dimension count, and per-dimension dmh
' and isj. A cube that differs has its records and variables dropped and receives clones of the
' target's records under its own index. The record set is then serialized, and any mismatch or
' exception ends in a DD_Reset.
Imports System.Collections.Generic
Imports BoardUtilities
Imports BoardAdapters
Imports BoardSharedStructures

Public Module NetBeamUtils

    Public Sub BeamOutputsSetSameStructures(oStm As COMMON_TYPES_NET.oStmType, BeamScenario As BoardSharedStructures.BeamScenarioModel)

        Dim IsException As Boolean = False
        Const iVer As Integer = 0
        Dim idxCube0 As Integer = BeamScenario.TargetCubeIdx

        ' Only output cubes other than the target are checked; with none, nothing is changed or
        ' reset.
        Dim sourceCubeIdxs As New Generic.List(Of Integer)
        For Each BeamOutput In BeamScenario.Outputs
            If BeamOutput.OutputCubeIdx <> idxCube0 Then
                sourceCubeIdxs.Add(BeamOutput.OutputCubeIdx)
            End If
        Next


        If sourceCubeIdxs.Count = 0 Then Exit Sub

        Try
            Dim RecAddLst As New Generic.List(Of RecordDDv)
            Dim idxCubeChanged As New Generic.List(Of Integer)

            For Each DDv0 In oStm.oDtb.HDDv(idxCube0)
                For Each idxCube In sourceCubeIdxs
                    Dim errorDDv As Boolean = False
                    ' A differing variable count marks the cube at once. Otherwise variables are
                    ' paired by position i, and pairs whose ver differs from DDv0's are skipped.
                    If oStm.oDtb.HDDv(idxCube).Count <> oStm.oDtb.HDDv(idxCube0).Count Then
                        errorDDv = True
                    Else
                        For i = 0 To oStm.oDtb.HDDv(idxCube0).Count - 1
                            Dim DDv1 As TYPES_DB.DDvType = oStm.oDtb.HDDv(idxCube)(i)

                            If DDv1.ver <> DDv0.ver Then
                                Continue For
                            End If
                            If DDv1.time <> DDv0.time Then
                                errorDDv = True
                                Exit For
                            End If
                            If DDv1.Dims.nrd <> DDv0.Dims.nrd Then
                                errorDDv = True

                                Exit For
                            End If
                            ' The Exit For inside this loop leaves only the dimension loop; the
                            ' check after the loop then stops the variable loop.
                            For k = 1 To DDv1.Dims.nrd
                                If DDv1.Dims.dmh(k) <> DDv0.Dims.dmh(k) Then
                                    errorDDv = True

                                    Exit For
                                End If
                                If DDv1.Dims.isj(k) <> DDv0.Dims.isj(k) Then
                                    errorDDv = True

                                    Exit For
                                End If
                            Next
                            If errorDDv Then Exit For
                        Next

                    End If
                    ' A mismatch sets IsException, so the Finally block resets the database even
                    ' though nothing was thrown.
                    If errorDDv Then
                        IsException = True
                        ' Cleanup runs once per cube. Its records are gathered first and removed
                        ' afterwards, so Records is not changed while it is enumerated. Then each
                        ' of its variables is removed from DDv, with DDvNr lowered to match.
                        If Not idxCubeChanged.Contains(idxCube) Then
                            idxCubeChanged.Add(idxCube)

                            Dim listRecordRemove As New List(Of RecordDDv)
                            For Each tmpRecordDDv In oStm.oDtb.BeXmlDDv.Records
                                If tmpRecordDDv.idx = idxCube Then listRecordRemove.Add(tmpRecordDDv)
                            Next
                            For Each record In listRecordRemove
                                oStm.oDtb.BeXmlDDv.Records.Remove(record)
                            Next

                            '' remove
                            For Each DDv In oStm.oDtb.HDDv(idxCube)
                                oStm.oDtb.DDv.Remove(DDv)
                                oStm.oDtb.DDvNr -= 1
                            Next

                        End If
                        ' For each target variable, the target record with the same idx and ver is
                        ' cloned under the cube's index. The clone takes nam, typ, est and Group
                        ' from the cube's variable at position iVer (0).
                        Dim ddv2 As TYPES_DB.DDvType = oStm.oDtb.HDDv(idxCube)(iVer)
                        Dim record0 As RecordDDv
                        For Each tmpRecordDDv In oStm.oDtb.BeXmlDDv.Records
                            If (tmpRecordDDv.idx = DDv0.idx AndAlso tmpRecordDDv.ver = DDv0.ver) Then
                                record0 = tmpRecordDDv
                                Exit For
                            End If
                        Next
                        Dim NewRecord = BoardUtilities.Cloner.Clone(record0)
                        NewRecord.idx = idxCube
                        NewRecord.nam = ddv2.nam
                        NewRecord.typ = ddv2.typ
                        NewRecord.est = ddv2.est
                        NewRecord.Group = ddv2.Group
                        RecAddLst.Add(NewRecord)
                        oStm.oDtb.BeXmlDDv.Records.Add(NewRecord)
                    End If
                Next
            Next

            ' Serialization happens only when the loops finish; an exception skips it, is
            ' swallowed, and leads to the reset.
            oStm.oDtb.BeXmlDDvSerialize()
        Catch ex As Exception
            IsException = True
        Finally
            If IsException Then

                DD_Reset(oStm, False, False, True, False, False, Nothing)
            End If
        End Try


    End Sub


End Module
