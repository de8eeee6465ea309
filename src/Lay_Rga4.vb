' Reads cell values of a stored variable from one index per dimension. GetValueFromSidxes resolves
' each dimension of the variable to one index or to a list of candidate indices. These come from
' the caller's entity-to-index map, from tree relations to an entity in that map, or from the
' entity's current selection. It then reads a single cell or sums every combination of candidates.
' Single cells are read by GetValueFromSidxesSTD_DBL for the standard store or by
' GetValueFromSidxesTEN for the tensor store, and GetValueFromSidxesSTD_GT1 repeats the standard
' read but returns a typed record. Each reader finds a packed chapter, then ranks a presence bit
' to locate the value, and yields an empty result when the cell is absent.
Imports System.Collections.Generic
Imports BoardUtilities
Imports BoardAdapters

Module Lay_Rga4

#Const _SCALARProcs = 1
#If _SCALARProcs = 1 Then

    ''' <summary>
    ''' Returns the value of oDDv at the cell picked by the indices. When any dimension resolves to
    ''' several indices, the values of all combinations are added together. When a needed reverse
    ''' relation finds no match, the result is 0. CurBLK only decides whether low-numbered entity
    ''' dimensions are shifted by nrPyear.
    ''' </summary>
    Function GetValueFromSidxes(oStm As COMMON_TYPES_NET.oStmType, _
                                oDDv As TYPES_DB.DDvType, _
                                sIdxRow As Integer, _
                                sIdxCol As Integer, _
                                ByVal TestDic01 As Dictionary(Of Short, Integer), _
                                ByVal CurBLK As TYPES_Layout.BLOCKtype) As Double

        Dim oDtb = oStm.oDtb
        Dim retVal As Double = 0

        ' Without a caller map, the entity at EntsDwnNr is bound to sIdxRow. When the layout has
        ' across entities and sIdxCol is positive, the entity at EntsDwnNr + EntsAcrNr is also
        ' bound, to sIdxCol. TestDic01 is passed ByVal, so the new map stays local to this call.
        If IsNothing(TestDic01) Then
            TestDic01 = New Dictionary(Of Short, Integer)

            TestDic01.Add(oStm.oLay.Ents(oStm.oLay.EntsDwnNr).DDe, sIdxRow)
            If oStm.oLay.EntsAcrNr > 0 AndAlso sIdxCol > 0 Then _
                TestDic01.Add(oStm.oLay.Ents(oStm.oLay.EntsDwnNr + oStm.oLay.EntsAcrNr).DDe, sIdxCol)
        End If
        ' dicRels holds the candidate indices to enumerate for each 1-based dimension, and sIdxes
        ' holds the index used for the current read. ifound counts the dimensions fixed to exactly
        ' one index, either from the map or from a reverse relation.
        Dim dicRels As New Dictionary(Of Short, List(Of Integer))
        Dim sIdxes(oDDv.Dims.nrd) As Integer
        Dim dmhLst As New List(Of Integer)
        Dim ifound As Short = 0
        Dim sIdxList() As Integer
        Dim nrRelSx As Integer

        For iD = 1 To oDDv.Dims.nrd

            dmhLst.Add(oDDv.Dims.dmh(iD))

            Dim bFoundEntPos As Boolean = False
            ' A dimension whose entity is a key of the map is fixed to the mapped index and counts
            ' as found.
            If TestDic01.ContainsKey(oDDv.Dims.DDe(iD)) Then
                bFoundEntPos = True
                ifound += 1
                sIdxes(iD) = TestDic01(oDDv.Dims.DDe(iD))
                dicRels(iD) = New List(Of Integer)(1)
                dicRels(iD).Add(TestDic01(oDDv.Dims.DDe(iD)))
            ElseIf oDtb.DDe(oDDv.Dims.DDe(iD)).Tree > 0 Then

                ' Otherwise, for a dimension whose entity lies in a tree, the first map key (in
                ' key order) from the same tree becomes the anchor. The Exit For at the end of
                ' this block stops the search after that anchor, whether or not a relation is
                ' found.
                For Each iRow In TestDic01.Keys
                    If oDtb.DDe(oDDv.Dims.DDe(iD)).Tree = oDtb.DDe(iRow).Tree Then

                        ' First direction: a relation from the dimension (idxl) to the anchor
                        ' (idxm) yields a list of related indices, kept only where SelStatusQuery
                        ' is true. ifound is not raised, so the list is enumerated below. That
                        ' enumeration always runs here and overwrites the negative -iRow stored in
                        ' sIdxes.
                        For iR = 1 To oDtb.DDrNr
                            If oDtb.DDr(iR).idxl = oDDv.Dims.dmh(iD) AndAlso _
                               oDtb.DDr(iR).idxm = oDtb.DDe(iRow).idx Then
                                bFoundEntPos = True


                                oDtb.ENT(oDDv.Dims.DDe(iD)).GetListRelated(oStm, oDtb.DDr(iR).offs, TestDic01(iRow), sIdxList, nrRelSx)

                                dicRels(iD) = New List(Of Integer)(nrRelSx)

                                For Each i In sIdxList
                                    sIdxRow = i
                                    If SelectModule.SelStatusQuery(oStm, oDDv.Dims.DDe(iD), sIdxRow) Then
                                        dicRels(iD).Add(sIdxRow)
                                    End If
                                Next

                                sIdxes(iD) = -iRow
                                Exit For
                            End If
                        Next
                        If bFoundEntPos Then Exit For

                        ' Reverse direction: a relation from the anchor to the dimension yields
                        ' one index. The anchor entity is positioned at its mapped index and
                        ' B_RelMoreGet reads the related index at the relation offset. If the
                        ' anchor has no match, the whole result is 0.
                        For iR = 1 To oDtb.DDrNr
                            If oDtb.DDr(iR).idxl = oDtb.DDe(iRow).idx AndAlso _
                               oDtb.DDr(iR).idxm = oDDv.Dims.dmh(iD) Then
                                bFoundEntPos = True
                                ifound += 1

                                oDtb.ENT(iRow).BIdxSeek(oStm, TestDic01(iRow))
                                If oStm.SessionDTB.oEnt(iRow).NoMatch Then

                                    retVal = 0
                                    GoTo LBL_FUNCTION_RET
                                End If
                                sIdxes(iD) = oDtb.ENT(oDtb.DDe(iRow).iDDe).B_RelMoreGet(oStm, oDtb.DDr(iR).offs)
                                dicRels(iD) = New List(Of Integer)(1)
                                dicRels(iD).Add(sIdxes(iD))

                                Exit For
                            End If
                        Next
                        Exit For
                    End If
                Next

            End If

            ' An unresolved dimension takes the entity's current selection. After SelListSet,
            ' Instat entries of SelList are copied in, starting at position 1. An empty selection
            ' leaves the list empty, which later makes the result 0.
            If Not bFoundEntPos Then
                oStm.SessionDTB.oSel.SelEnt = oDDv.Dims.DDe(iD)
                SelListSet(oStm, oDDv.Dims.DDe(iD))

                Dim iSize = oStm.SessionDTB.oEnt(oStm.SessionDTB.oSel.SelEnt).Instat
                dicRels(iD) = New List(Of Integer)(iSize)
                Dim tmpArr(iSize - 1) As Integer
                MyCopyMemory(tmpArr, 0, oStm.SessionDTB.oSel.SelList, 1, iSize)
                dicRels(iD).AddRange(tmpArr)
            End If
        Next
        ' For a block with a nonzero pyear or an EventImpact function, dimensions whose entity
        ' number is 10 or less are shifted down by that entity's nrPyear. Both the list entries
        ' and the fixed index are shifted; for example, nrPyear 12 turns index 15 into 3.
        If CurBLK.pyear <> 0 OrElse CurBLK.BlockFunction = FUN_CODE.EventImpact Then
            For iD = 1 To oDDv.Dims.nrd
                If oDDv.Dims.DDe(iD) <= 10 Then
                    Dim tmpList As New List(Of Integer)(dicRels(iD).Count)
                    For i = 0 To dicRels(iD).Count - 1
                        tmpList.Add(dicRels(iD)(i) - oDtb.DDe(oDDv.Dims.DDe(iD)).nrPyear)
                    Next
                    dicRels(iD) = tmpList
                    sIdxes(iD) -= oDtb.DDe(oDDv.Dims.DDe(iD)).nrPyear
                End If
            Next
        End If

        ' When every dimension is fixed, a single cell is read, and this path always uses the
        ' standard reader whatever tenMode is.
        If ifound = oDDv.Dims.nrd Then
            retVal = GetValueFromSidxesSTD_DBL(oDtb, oDDv, sIdxes)
        Else
            Dim nrD As Short = dmhLst.Count
            Dim maxD As Short = nrD - 1
            If maxD < 0 Then GoTo LBL_SCALARFINISH_END_CASE

            Dim s As Integer
            Dim curS(nrD - 1) As Integer
            Dim sMin(nrD - 1) As Integer
            Dim sMax(nrD - 1) As Integer
            Dim iD_low As Short
            iD_low = -1

            ' Each odometer position runs from 0 up to the last index of its dimension's list. An
            ' empty list means no combination exists, so the function returns 0 at once.
            For iD = 0 To maxD
                s = dmhLst(iD)
                With oStm.oDtb.EntTbl(s)
                    sMax(iD) = dicRels(iD + 1).Count - 1
                    If sMax(iD) < 0 Then GoTo LBL_FUNCTION_RET
                    sMin(iD) = 0
                    iD_low += 1
                End With
            Next

            If iD_low < maxD Then GoTo LBL_FUNCTION_RET

LBL_SCALARONCE:
            ' Each pass copies the current combination into sIdxes, with dimension iD reading
            ' position curS(iD - 1), and adds that cell's value to retVal.
            For iD = 1 To oDDv.Dims.nrd
                sIdxes(iD) = dicRels(iD)(curS(iD - 1))
            Next


            ' The tensor store picks its map from the last dimension's index modulo MAPSnr; for
            ' example, index 7 with MAPSnr 4 uses map 3.
            If oDDv.tenMode = 0 Then
                retVal += GetValueFromSidxesSTD_DBL(oDtb, oDDv, sIdxes)
            Else
                Dim iMap0 As Short = sIdxes(oDDv.Dims.nrd) Mod oDtb.MAPSnr
                retVal += GetValueFromSidxesTEN(oDtb, oDDv, iMap0, sIdxes)
            End If

            ' Advances like an odometer with dimension 1 fastest. A position at its maximum resets
            ' to 0 and carries to the next dimension; otherwise it is incremented, and iD_low
            ' records that a next combination exists. With lists of sizes 2 and 3, the passes
            ' visit (0,0), (1,0), (0,1), (1,1), (0,2), (1,2). After that every position wraps,
            ' iD_low stays -1, and the loop ends.
            iD_low = -1
            If dmhLst.Count > 0 Then

                For iD = 0 To maxD
                    If curS(iD) = sMax(iD) Then
                        curS(iD) = sMin(iD)
                    Else
                        curS(iD) += 1
                        While curS(iD) <= sMax(iD)
                            iD_low = iD
                            Exit While
                        End While
                    End If

                    If curS(iD) > sMax(iD) Then
                        curS(iD) = sMin(iD)
                    End If
                    If iD_low >= 0 Then Exit For
                Next

            End If
LBL_SCALARFINISH_END_CASE:
            ' Loops back for as long as the last advance found another combination.
            If iD_low >= 0 Then GoTo LBL_SCALARONCE

        End If
LBL_FUNCTION_RET:
        Return retVal

    End Function

    ''' <summary>
    ''' Reads one cell from the tensor store. The first nrd_H indices form the key into the map's
    ''' page dictionary, and a missing key gives 0. The last one to four indices, chosen by the
    ''' EngineBit of tenDDj, are turned into a position by IdxOfGet.
    ''' </summary>
    Function GetValueFromSidxesTEN(ByVal oDtb As COMMON_TYPES_D.oDtbType, ByVal oDDv As TYPES_DB.DDvType, ByVal iMap0 As Short, ByVal vSidx() As Integer) As Double

        Dim retVal As Double

        Dim sPosMap As Integer
        ' Math.Max keeps at least one element in the key array when nrd_H is 0.
        Dim sIdx_W(Math.Max(0, oDDv.Dims.nrd_H - 1)) As UInt32

        For d As Short = 1 To oDDv.Dims.nrd_H
            sIdx_W(d - 1) = vSidx(d)
        Next

        If Not oDDv.BAR5TEN.tenDICS(iMap0).ContainsKey(sIdx_W) Then Return retVal

        Dim iD As Short = oDDv.Dims.nrd

        With oDDv.BAR5TEN.tenDDj
            Select Case .EngineBit
                Case BoardSharedStructures.EngineBit.Ten1
                    sPosMap = .JAR5T1Ds(iMap0).IdxOfGet(vSidx(iD))
                Case BoardSharedStructures.EngineBit.Ten2
                    sPosMap = .JAR5T2Ds(iMap0).IdxOfGet(vSidx(iD - 1), vSidx(iD))
                Case BoardSharedStructures.EngineBit.Ten3
                    sPosMap = .JAR5T3Ds(iMap0).IdxOfGet(vSidx(iD - 2), vSidx(iD - 1), vSidx(iD))
                Case BoardSharedStructures.EngineBit.Ten4
                    sPosMap = .JAR5T4Ds(iMap0).IdxOfGet(vSidx(iD - 3), vSidx(iD - 2), vSidx(iD - 1), vSidx(iD))

            End Select
        End With

        ' The position is split into ipage and ichap: ipage is the chapter key in the page's cptr,
        ' and ichap is the bit inside that chapter. For example, h_FLD_NR 64 and position 130 give
        ' ipage 2 and ichap 2. i0Pg is the page number stored under the key.
        Dim ipage As Integer = sPosMap \ oDDv.h_FLD_NR
        Dim ichap As Integer = sPosMap Mod oDDv.h_FLD_NR

        Dim i0Pg As Integer = oDDv.BAR5TEN.tenDICS(iMap0)(sIdx_W)

        ' typ selects the page and chapter types, and in each case an absent chapter or an unset
        ' bit gives 0. Values are packed so that only set bits own a value. The value's index is
        ' therefore the rank of bit ichap among the set bits 0..ichap; for example, bits 1,0,1,1
        ' with ichap 3 give v = 2.
        Select Case oDDv.typ
            Case 1

                Dim chapS As BAR5TENchapterTypeS

                Dim pageS As BAR5TENpageTypeS = oDDv.BAR5TEN.PageGet_S(iMap0, CUInt(i0Pg))

                If Not pageS.cptr.ContainsKey(ipage) Then Return retVal
                chapS = pageS.cptr(ipage)

                If Not chapS.bits(ichap) Then Return retVal
                Dim v As Short = -1
                For k As Short = 0 To ichap
                    If chapS.bits(k) Then v += 1
                Next

                retVal = chapS.vals(v)
            Case 2, 4

                Dim chapD As BAR5TENchapterTypeD

                Dim pageD As BAR5TENpageTypeD = oDDv.BAR5TEN.PageGet_D(iMap0, CUInt(i0Pg))

                If Not pageD.cptr.ContainsKey(ipage) Then Return retVal
                chapD = pageD.cptr(ipage)

                If Not chapD.bits(ichap) Then Return retVal
                Dim v As Short = -1
                For k As Short = 0 To ichap
                    If chapD.bits(k) Then v += 1
                Next

                retVal = chapD.vals(v)

            Case 3

                Dim chapI As BAR5TENchapterTypeI


                Dim pageI As BAR5TENpageTypeI = oDDv.BAR5TEN.PageGet_I(iMap0, i0Pg)

                If Not pageI.cptr.ContainsKey(ipage) Then Return retVal
                chapI = pageI.cptr(ipage)

                If Not chapI.bits(ichap) Then Return retVal
                Dim v As Short = -1
                For k As Short = 0 To ichap
                    If chapI.bits(k) Then v += 1
                Next

                retVal = chapI.vals(v)

        End Select

        Return retVal

    End Function

#End If

    ''' <summary>
    ''' Reads one cell from the standard store by turning the dimension indices into a dense
    ''' position j0 and a sparse key part sPos. Each dimension contributes its zero-based index
    ''' times its dmk factor.
    ''' </summary>
    Function GetValueFromSidxesSTD_DBL(ByVal oDtb As COMMON_TYPES_D.oDtbType, _
                                   ByVal oDDv As TYPES_DB.DDvType, _
                                   ByVal vSidx() As Integer) As Double


        Dim retVal As Double

        Dim sPos As Decimal = 0
        Dim dPos As Decimal = 0
        Dim j0 As Integer = 0
        Dim j As Integer
        Dim pos0 As Short

        ' When CNJ is 0, dimension 1 alone gives j0 (dmk(1) = 3 and index 5 give j0 = 12), and the
        ' other dimensions add into sPos. Otherwise, isj dimensions add into dPos, which the JAR
        ' map of DDj(CNJ) turns into j0, and the remaining dimensions add into sPos.
        If oDDv.CNJ = 0 Then
            Dim fac0 As Decimal = oDDv.Dims.dmk(1)
            Dim sidx As Integer = vSidx(1)
            dPos = sidx - 1
            dPos *= fac0


            j0 = Convert.ToInt32(dPos)

            For d As Short = 2 To oDDv.Dims.nrd
                Dim fac As Decimal = oDDv.Dims.dmk(d)
                sidx = vSidx(d)
                Dim dis As Decimal = sidx - 1
                dis *= fac
                sPos += dis
            Next
        Else

            For d As Short = 1 To oDDv.Dims.nrd
                If oDDv.Dims.isj(d) = False Then
                    Dim fac As Decimal = oDDv.Dims.dmk(d)
                    Dim sidx As Integer = vSidx(d)
                    sidx -= 1
                    sPos += sidx * fac
                Else
                    Dim fac As Decimal = oDDv.Dims.dmk(d)
                    Dim sidx As Integer = vSidx(d)
                    sidx -= 1
                    dPos += sidx * fac
                End If
            Next

            With oDtb.DDj(oDDv.CNJ)
                If .EngineBit = BoardSharedStructures.EngineBit.Db5128 Then
                    j0 = .JAR5128.IdxOf(dPos)
                Else
                    j0 = .JAR5064.IdxOf(dPos)
                End If
            End With


        End If

        ' j0 is split into a block number and a bit slot; for example, h_FLD_NR 64 and j0 70 give
        ' j = 1 and pos0 = 6. The pair (j, sPos) keys the dictionary matching EngineBit, with sPos
        ' converted to Double for BAR5064. A missing key gives 0.
        j = Fix(j0 / oDDv.h_FLD_NR)
        pos0 = j0 - j * oDDv.h_FLD_NR

        Dim lng As Long
        If oDDv.EngineBit = BoardSharedStructures.EngineBit.Db5128 Then
            If Not oDDv.BAR5128.ContainsKey(New BoardUtilities.TypedPairFast(Of Integer, Decimal)(j, sPos)) Then Return retVal
            lng = oDDv.BAR5128(New BoardUtilities.TypedPairFast(Of Integer, Decimal)(j, sPos))
        Else
            If Not oDDv.BAR5064.ContainsKey(New BoardUtilities.TypedPairFast(Of Integer, Double)(j, sPos)) Then Return retVal
            lng = oDDv.BAR5064(New BoardUtilities.TypedPairFast(Of Integer, Double)(j, sPos))
        End If

        ' The stored lng locates the block read by the typ-specific getter. The value index is the
        ' rank of bit pos0 among the set bits, as in the tensor reader, and an unset bit leaves 0.
        ' Type 3 builds its BitArray from raw bits, and type 4 values are divided by 10000.
        Select Case oDDv.typ
            Case 1
                Dim chapS As TYPES_DB.BAR5typeS
                Dim br As System.IO.BinaryReader

                chapS = oDDv.BAR5lstSget(lng, br)
                With chapS
                    Dim BitArr As BitArray = .BitArr
                    If BitArr(pos0) Then
                        Dim v As Short = -1
                        For k As Short = 0 To pos0
                            If BitArr(k) Then v += 1
                        Next
                        retVal = .vals(v)
                    End If
                End With

            Case 2
                Dim chapD As TYPES_DB.BAR5typeD
                Dim br As System.IO.BinaryReader
                chapD = oDDv.BAR5lstDget(lng, br)
                With chapD
                    Dim BitArr As BitArray = .BitArr
                    If BitArr(pos0) Then
                        Dim v As Short = -1
                        For k As Short = 0 To pos0
                            If BitArr(k) Then v += 1
                        Next
                        retVal = .vals(v)
                    End If
                End With

            Case 3
                Dim chapI As TYPES_DB.BAR5typeI
                Dim br As System.IO.BinaryReader
                chapI = oDDv.BAR5lstIget(lng, br)
                With chapI
                    Dim bitArr As New BitArray(.bits)
                    If bitArr(pos0) Then
                        Dim v As Short = -1
                        For k As Short = 0 To pos0
                            If bitArr(k) Then v += 1
                        Next
                        retVal = .vals(v)
                    End If
                End With
            Case 4
                Dim chapC As TYPES_DB.BAR5typeC
                Dim br As System.IO.BinaryReader
                chapC = oDDv.BAR5lstCget(lng, br)
                With chapC
                    Dim BitArr As BitArray = .BitArr
                    If BitArr(pos0) Then
                        Dim v As Short = -1
                        For k As Short = 0 To pos0
                            If BitArr(k) Then v += 1
                        Next
                        retVal = .vals(v) / 10000
                    End If
                End With

        End Select
        Return retVal
    End Function

    ''' <summary>
    ''' Uses the same position and block lookup as GetValueFromSidxesSTD_DBL but returns a
    ''' BAR5dataType. typ 1 to 4 fill TypeD, 5 fills TypeT1 and 7 fills TypeG. A missing block key
    ''' returns Nothing, while an unset bit or any other typ returns the empty record.
    ''' </summary>
    Function GetValueFromSidxesSTD_GT1(ByVal oDtb As COMMON_TYPES_D.oDtbType, _
                                   ByVal oDDv As TYPES_DB.DDvType, _
                                   ByVal vSidx() As Integer) As JOB_02.BAR5dataType

        Dim retVal As New JOB_02.BAR5dataType

        Dim sPos As Decimal = 0
        Dim dPos As Decimal = 0
        Dim cnt2 As Integer = 0
        Dim d As Short

        If oDDv.CNJ = 0 Then
            Dim fac0 As Decimal = oDDv.Dims.dmk(1)
            Dim sidx As Integer = vSidx(1)
            dPos = sidx - 1
            dPos *= fac0

            cnt2 = Convert.ToInt32(dPos)

            For d = 2 To oDDv.Dims.nrd
                Dim fac As Decimal = oDDv.Dims.dmk(d)
                sidx = vSidx(d)
                sidx -= 1
                Dim tmp As Decimal = sidx
                tmp *= fac
                sPos += tmp
            Next
        Else


            For d = 1 To oDDv.Dims.nrd
                If oDDv.Dims.isj(d) = False Then
                    Dim fac As Decimal = oDDv.Dims.dmk(d)
                    Dim sidx As Integer = vSidx(d)
                    sidx -= 1
                    sPos += sidx * fac
                Else
                    Dim fac As Decimal = oDDv.Dims.dmk(d)
                    Dim sidx As Integer = vSidx(d)
                    sidx -= 1
                    dPos += sidx * fac
                End If
            Next

            With oDtb.DDj(oDDv.CNJ)
                If .EngineBit = BoardSharedStructures.EngineBit.Db5128 Then
                    cnt2 = .JAR5128.IdxOf(dPos)
                Else
                    cnt2 = .JAR5064.IdxOf(dPos)
                End If
            End With

        End If

        Dim j0 As Integer = cnt2
        Dim j As Integer = Fix(j0 / oDDv.h_FLD_NR)
        Dim pos0 As Short = j0 - j * oDDv.h_FLD_NR

        Dim lng As Long
        If oDDv.EngineBit = BoardSharedStructures.EngineBit.Db5128 Then
            If Not oDDv.BAR5128.ContainsKey(New BoardUtilities.TypedPairFast(Of Integer, Decimal)(j, sPos)) Then Return Nothing
            lng = oDDv.BAR5128(New BoardUtilities.TypedPairFast(Of Integer, Decimal)(j, sPos))
        Else
            If Not oDDv.BAR5064.ContainsKey(New BoardUtilities.TypedPairFast(Of Integer, Double)(j, sPos)) Then Return Nothing
            lng = oDDv.BAR5064(New BoardUtilities.TypedPairFast(Of Integer, Double)(j, sPos))
        End If

        Select Case oDDv.typ
            Case 1
                Dim chapS As TYPES_DB.BAR5typeS
                Dim br As System.IO.BinaryReader
                chapS = oDDv.BAR5lstSget(lng, br)
                With chapS
                    Dim bitArr As BitArray = .BitArr
                    If bitArr(pos0) Then
                        Dim v As Short = -1
                        For k As Short = 0 To pos0
                            If bitArr(k) Then v += 1
                        Next
                        retVal.TypeD = .vals(v)
                    End If
                End With

            Case 2
                Dim chapD As TYPES_DB.BAR5typeD
                Dim br As System.IO.BinaryReader
                chapD = oDDv.BAR5lstDget(lng, br)
                With chapD
                    Dim bitArr As BitArray = .BitArr
                    If bitArr(pos0) Then
                        Dim v As Short = -1
                        For k As Short = 0 To pos0
                            If bitArr(k) Then v += 1
                        Next
                        retVal.TypeD = .vals(v)
                    End If
                End With

            Case 3
                Dim chapI As TYPES_DB.BAR5typeI
                Dim br As System.IO.BinaryReader
                chapI = oDDv.BAR5lstIget(lng, br)
                With chapI
                    Dim bitArr As New BitArray(.bits)
                    If bitArr(pos0) Then
                        Dim v As Short = -1
                        For k As Short = 0 To pos0
                            If bitArr(k) Then v += 1
                        Next
                        retVal.TypeD = .vals(v)
                    End If
                End With
            Case 4
                Dim chapC As TYPES_DB.BAR5typeC
                Dim br As System.IO.BinaryReader
                chapC = oDDv.BAR5lstCget(lng, br)
                With chapC
                    Dim bitArr As BitArray = .BitArr
                    If bitArr(pos0) Then
                        Dim v As Short = -1
                        For k As Short = 0 To pos0
                            If bitArr(k) Then v += 1
                        Next
                        retVal.TypeD = .vals(v) / 10000
                    End If
                End With
            ' Types 5 and 7 use their own block getters and build their bit arrays from raw bits,
            ' as type 3 does.
            Case 5
                Dim chapT1 As TYPES_DB.BAR5typeT1
                Dim br As System.IO.BinaryReader
                chapT1 = oDDv.BAR5lstT1get(lng, br)
                With chapT1
                    Dim bitArr As New BitArray(.bits)
                    If bitArr(pos0) Then
                        Dim v As Short = -1
                        For k As Short = 0 To pos0
                            If bitArr(k) Then v += 1
                        Next
                        retVal.TypeT1 = .vals(v)
                    End If
                End With

            Case 7
                Dim chapG As TYPES_DB.BAR5typeG
                Dim br As System.IO.BinaryReader
                chapG = oDDv.BAR5lstGget(lng, br)
                With chapG
                    Dim bitArr As New BitArray(.bits)
                    If bitArr(pos0) Then
                        Dim v As Short = -1
                        For k As Short = 0 To pos0
                            If bitArr(k) Then v += 1
                        Next
                        retVal.TypeG = .vals(v)
                    End If
                End With

        End Select

        Return retVal
    End Function

End Module
