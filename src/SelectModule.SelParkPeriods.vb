' Saves and restores a session's entity selection, and builds and queries the flat selection array
' SelA. SelA is cut into one slice per entity: the slice runs from position SelIni + 1 to SelEnd,
' and item i of that entity sits at slot SelIni - xMin + 1 + i. aFullEnts lays out these slices
' and must run before anything reads SelA by slot. aFullInstatH, aFullJarrSetNor and the
' first/last period functions use the same slot formula. XelPeriods builds the current period list
' from the clock, and SelKeepThisDViewCell turns one spreadsheet cell into SelKeep calls for every
' entity behind it.
#Region "Imports"

Imports System.Linq
Imports Microsoft.AnalysisServices.AdomdClient
Imports System.Math
Imports BoardSharedStructures
Imports BeamCommon

#End Region

Partial Module SelectModule
    ''' <summary>
    ''' "Push" copies the live selection into oSelPark, and "Pop" writes it back. Pop also
    ''' recomputes the entity state through SelEntDoneDo and then disposes the park unless
    ''' AvoidDiposing is set. Any other mode does nothing.
    ''' </summary>
    Public Sub SelPark(oStm As COMMON_TYPES_NET.oStmType, ByRef oSelPark As TYPES_DB.clsSelPark, ByRef wMode As String, Optional AvoidDiposing As Boolean = False)
        Dim u As Integer
        Dim nr As Integer

        ' Both modes read or write several session selection arrays, so the user's lock keeps a
        ' save or restore whole for code that holds the same lock.
        SyncLock oStm.oUsr.SLK_SelB
            Select Case wMode
                Case "Push"
                    SelParkDo(oStm, oSelPark)
                Case "Pop"
                    oStm.SessionDTB.oSel.SelSetNr = oSelPark.SelSetNrBk
                    oStm.SessionDTB.oSel.SelSetCur = oSelPark.SelSetCurBk
                    oStm.SessionDTB.oSel.SelA = Nothing
                    oStm.SessionDTB.oSel.SelSet = Nothing
                    oStm.SessionDTB.oSel.SelFlag = Nothing
                    ' Sized from the current TreeNr and filled from SelFlagBk, so the park must
                    ' come from a Push made while the database had at least this many trees and
                    ' entities.
                    ReDim oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.TreeNr)
                    For u = 0 To oStm.oDtb.TreeNr
                        oStm.SessionDTB.oSel.SelFlag(u) = oSelPark.SelFlagBk(u)
                    Next u
                    For u = 1 To oStm.oDtb.DDeNr
                        oStm.SessionDTB.oEnt(u).Instat = oSelPark.SelDDeInstat(u)
                        oStm.SessionDTB.oSel.SelSingIdx(u) = oSelPark.SelDDeIdxSing(u)
                        oStm.SessionDTB.oSel.SelSingEst(u) = oSelPark.SelDDeEstSing(u)
                    Next u
                    ' Index 0 is not copied and stays zero after the ReDim, because copying starts
                    ' at slot 1 for nr entries.
                    nr = UBound(oSelPark.SelB)
                    ReDim oStm.SessionDTB.oSel.SelA(nr)
                    MyCopyMemory(oStm.SessionDTB.oSel.SelA, 1, oSelPark.SelB, 1, nr)
                    ' Set data is restored only when the saved set count is positive; otherwise
                    ' SelSet stays Nothing.
                    If oStm.SessionDTB.oSel.SelSetNr > 0 Then
                        ReDim oStm.SessionDTB.oSel.SelSet(oStm.SessionDTB.oSel.SelSetNr)
                        For u = 1 To UBound(oSelPark.SelSetBk)
                            oStm.SessionDTB.oSel.SelSet(u) = oSelPark.SelSetBk(u)
                        Next u
                    End If
                    ' Runs after every array is back in place, so it sees the restored selection.
                    SelEntDoneDo(oStm)
                    If Not AvoidDiposing Then
                        oSelPark.Dispose()
                    End If
                Case Else
            End Select
        End SyncLock
    End Sub

    ''' <summary>
    ''' Captures the database name, the set counters, the tree flags, each entity's status and
    ''' single-selection values, SelA, and, when sets exist, SelSet. Every array is captured with
    ''' the same bounds that Pop restores.
    ''' </summary>
    Private Sub SelParkDo(oStm As COMMON_TYPES_NET.oStmType, ByRef oSelPark As TYPES_DB.clsSelPark)
        Dim u As Integer
        Dim nr As Integer

        oSelPark.DbNam = oStm.oDtb.DbNam
        oSelPark.SelSetNrBk = oStm.SessionDTB.oSel.SelSetNr
        oSelPark.SelSetCurBk = oStm.SessionDTB.oSel.SelSetCur
        ' Earlier backups are dropped first, so a reused park never keeps arrays from an older
        ' push.
        oSelPark.SelB = Nothing
        oSelPark.SelSetBk = Nothing
        oSelPark.SelFlagBk = Nothing
        ReDim oSelPark.SelFlagBk(oStm.oDtb.TreeNr)
        For u = 0 To oStm.oDtb.TreeNr
            oSelPark.SelFlagBk(u) = oStm.SessionDTB.oSel.SelFlag(u)
        Next u
        ReDim oSelPark.SelDDeInstat(oStm.oDtb.DDeNr)
        ReDim oSelPark.SelDDeIdxSing(oStm.oDtb.DDeNr)
        ReDim oSelPark.SelDDeEstSing(oStm.oDtb.DDeNr)
        For u = 1 To oStm.oDtb.DDeNr
            oSelPark.SelDDeInstat(u) = oStm.SessionDTB.oEnt(u).Instat
            oSelPark.SelDDeIdxSing(u) = oStm.SessionDTB.oSel.SelSingIdx(u)
            oSelPark.SelDDeEstSing(u) = oStm.SessionDTB.oSel.SelSingEst(u)
        Next u
        nr = UBound(oStm.SessionDTB.oSel.SelA)
        ReDim oSelPark.SelB(nr)
        MyCopyMemory(oSelPark.SelB, 1, oStm.SessionDTB.oSel.SelA, 1, nr)
        If oStm.SessionDTB.oSel.SelSetNr > 0 Then
            ReDim oSelPark.SelSetBk(UBound(oStm.SessionDTB.oSel.SelSet))
            For u = 1 To UBound(oStm.SessionDTB.oSel.SelSet)
                oSelPark.SelSetBk(u) = oStm.SessionDTB.oSel.SelSet(u)
            Next u

        End If

    End Sub


    ''' <summary>
    ''' Sets every tree flag to 1 and rebuilds the SelA slice layout, then marks every existing item
    ''' of each laid-out entity as selected. Any exception is swallowed, which leaves SelA partly
    ''' filled.
    ''' </summary>
    Public Sub aFullEnts(oStm As COMMON_TYPES_NET.oStmType)
        Dim u As Integer
        Dim uu As Short
        Dim n As Integer
        Dim i As Integer

        Try

            For u = 0 To oStm.oDtb.TreeNr
                oStm.SessionDTB.oSel.SelFlag(u) = 1
            Next u
            For uu = 1 To oStm.oDtb.DDeNr
                ' Only entities with items and a Tree other than -9 get a slice; others keep
                ' whatever SelIni and SelEnd they had before.
                If oStm.oDtb.DDe(uu).ItemNr > 0 And oStm.oDtb.DDe(uu).Tree <> -9 Then
                    oStm.oDtb.DDe(uu).SelIni = n
                    ' Slices are packed end to end. For example, entity A with xMin 1 and xMax 12
                    ' gets SelIni 0 and SelEnd 12, then entity B with xMin 5 and xMax 7 gets
                    ' SelIni 12 and SelEnd 15.
                    n = n + oStm.oDtb.DDe(uu).xMax - oStm.oDtb.DDe(uu).xMin + 1
                    oStm.oDtb.DDe(uu).SelEnd = n
                End If
            Next uu
            ' Slots 0 through n start at zero, so items never reached by the walk below stay
            ' unselected.
            ReDim oStm.SessionDTB.oSel.SelA(n)
            For uu = 1 To oStm.oDtb.DDeNr
                If oStm.oDtb.DDe(uu).SelEnd > 0 Then
                    oStm.SessionDTB.oEnt(uu).Index = TYPES_DB.ENTindexEnum.idx
                    oStm.oDtb.ENT(uu).MoveFirst(oStm)
                    ' Walks the entity by its idx index; an Sidx of 0 marks the end, which is
                    ' checked both here and after each MoveNext.
                    Do While oStm.SessionDTB.oEnt(uu).Sidx <> 0
                        i = oStm.SessionDTB.oEnt(uu).Sidx

                        ' Continuing the example, item 6 of entity B lands at slot 12 - 5 + 1 + 6
                        ' = 14, inside B's slice of 13 to 15.
                        oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(uu).SelIni - oStm.oDtb.DDe(uu).xMin + 1 + i) = 1

                        oStm.oDtb.ENT(uu).MoveNext(oStm)
                        If oStm.SessionDTB.oEnt(uu).Sidx = 0 Then
                            Exit Do
                        End If
                    Loop
                End If
            Next uu
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Decodes the linear cell position hpag into one coordinate per dimension, from the last
    ''' dimension down to 2, skipping dimensions flagged isj. It returns False as soon as a
    ''' coordinate is outside its entity's xMin to xMax or its SelA slot is not 1. Dimension 1 is
    ''' never checked.
    ''' </summary>
    Public Function aFullInstatH(oStm As COMMON_TYPES_NET.oStmType, ByRef wDDv As Short, ByRef hpag As Decimal, ByRef wEnts() As Short) As Boolean
        Dim pos As Decimal
        Dim n As Integer
        Dim dem As Decimal


        ' full a partir de wEnts()
        ' True if OK ; False if oustide the Instat
        aFullInstatH = False
        Dim Aux As Decimal = hpag
        For n = oStm.oDtb.DDv(wDDv).Dims.nrd To 2 Step -1  ' faz ao contrário de purpose, para ser mais eficiente (pode ser que, então, nem precise de ir às últimas dimensões...
            If Not oStm.oDtb.DDv(wDDv).Dims.isj(n) Then
                Dim e As Short = wEnts(n)
                ' For the first dimension decoded, the coordinate is the quotient by that
                ' dimension's multiplier, plus one.
                If dem = 0 Then
                    pos = Int(Aux / oStm.oDtb.DDv(wDDv).Dims.dmk(n)) + 1
                    dem = oStm.oDtb.DDv(wDDv).Dims.dmk(n)
                Else
                    pos = Int(Aux / dem)
                    pos = Aux - (pos * dem)
                    dem = oStm.oDtb.DDv(wDDv).Dims.dmk(n)
                    pos = Int(pos / dem) + 1
                End If
                pos = Math.Truncate(pos)
                ' Exit Function returns the False set above.
                If pos < oStm.oDtb.DDe(e).xMin Or pos > oStm.oDtb.DDe(e).xMax Then Exit Function
                If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(e).SelIni - oStm.oDtb.DDe(e).xMin + 1 + pos) <> 1 Then Exit Function
            End If
        Next n
        aFullInstatH = True

    End Function

    ''' <summary>
    ''' Fills jarrOk with one flag per item of the entity on the cube's first dimension. It gives 2
    ''' when the item lies within xMin to xMax and its SelA slot is 1, and 1 otherwise. Slot 0 stays
    ''' 0.
    ''' </summary>
    Public Sub aFullJarrSetNor(oStm As COMMON_TYPES_NET.oStmType, ByRef v As Short, ByRef jarrOk() As Byte)
        Dim i As Integer
        Dim b As Boolean
        Dim pe As Integer

        Dim ee As Short = oStm.oDtb.EntTbl(oStm.oDtb.DDv(v).Dims.dmh(1))
        ' Rounds xMax up to a whole number of h_FLD_NR blocks. For example, with h_FLD_NR 2400 and
        ' xMax 2500, Truncate(2499 / 2400 + 1) = 2, so pe = 4800.
        pe = Truncate((oStm.oDtb.DDe(ee).xMax - 1) / (oStm.oDtb.h_FLD_NR) + 1) * oStm.oDtb.h_FLD_NR
        ReDim jarrOk(pe)
        For i = 1 To pe
            b = True
            If i < oStm.oDtb.DDe(ee).xMin Or i > oStm.oDtb.DDe(ee).xMax Then
                b = False
            Else
                If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(ee).SelIni - oStm.oDtb.DDe(ee).xMin + 1 + i) <> 1 Then
                    b = False
                End If
            End If
            ' In Visual Basic arithmetic True is -1, so a selected item gets 1 - (-1) = 2 and any
            ' other item gets 1 - 0 = 1.
            jarrOk(i) = 1 - b
        Next i

    End Sub

    ''' <summary>
    ''' Finds the current period on the entity coded in HereTag, and a range start for it. Normally
    ''' it replaces XelSet with that inclusive range, all under a new selection-set number. With
    ''' G3only it instead returns in G3Idx the item of the requested entity that matches the end
    ''' period. A failed seek exits quietly, leaving XelSet cleared when G3only is False.
    ''' </summary>
    Public Sub XelPeriods(oStm As COMMON_TYPES_NET.oStmType, ByRef HereTag As String, Optional ByRef G3only As Boolean = False, Optional ByRef G3Idx As Integer = 0)
        Dim ini As Integer
        Dim fin As Integer
        Dim dtIni As DateTime
        Dim dsIni As String
        Dim dseek As String
        Dim ent As Short
        Dim Tmas As Short
        Dim fmt_1 As String
        Dim fmt_2 As String

        Dim idxm As Object
        Dim Idx As Integer
        Dim u As Short


        ' One timestamp feeds both formats, so the start and end codes come from the same instant.
        dtIni = Now
        If G3only = False Then
            oStm.SessionDTB.XelSetNr = 0        ' now is the first selset
            oStm.SessionDTB.XelSet = Nothing
        End If
        ' Characters 2 to 3 of HereTag give the entity number and character 4 gives the range mode
        ' Tmas. idxm keeps the requested entity before the Select Case remaps it.
        ent = Val(Mid(HereTag, 2, 2))
        Tmas = Val(Mid(HereTag, 4, 1))
        idxm = ent

        ' Entity 3 is looked up on entity 1, and any entity not listed here is looked up on entity
        ' 7.
        Select Case ent
            Case 1
                ' Modes 1 and 2 start at the current period, and other modes start at the first
                ' month of the current year. For entities 6 and 10 both formats give the year
                ' alone, so every mode starts at the current year.
                If Tmas = 1 Or Tmas = 2 Then
                    fmt_1 = "yyyyMM"
                Else
                    fmt_1 = "yyyy01"
                End If
                fmt_2 = "yyyyMM"
            Case 6, 10
                fmt_1 = "yyyy"
                fmt_2 = "yyyy"
            Case 7
                If Tmas = 1 Or Tmas = 2 Then
                    fmt_1 = "yyyyMMdd"
                Else
                    fmt_1 = "yyyy0101"
                End If
                fmt_2 = "yyyyMMdd"
            Case 3
                ent = 1
                If Tmas = 1 Or Tmas = 2 Then
                    fmt_1 = "yyyyMM"
                Else
                    fmt_1 = "yyyy01"
                End If
                fmt_2 = "yyyyMM"
            Case Else
                ent = 7
                If Tmas = 1 Or Tmas = 2 Then
                    fmt_1 = "yyyyMMdd"
                Else
                    fmt_1 = "yyyy0101"
                End If
                fmt_2 = "yyyyMMdd"
        End Select

        ' Seeks below match on item codes, so the code index is selected first.
        oStm.SessionDTB.oEnt(ent).Index = TYPES_DB.ENTindexEnum.cod
        If G3only = False Then
            dsIni = Format(dtIni, fmt_1)
            oStm.oDtb.ENT(ent).BCodSeekIdx(oStm, dsIni, 0)
            If oStm.SessionDTB.oEnt(ent).NoMatch Then Exit Sub
            ini = oStm.SessionDTB.oEnt(ent).Sidx
            ' Mode 2 moves the start back one item, and together with the end shift below gives
            ' only the previous period. Mode 4 moves only the end, giving year to date up to the
            ' previous period.
            If Tmas = 2 Then ini = ini - 1
        End If
        dseek = Format(dtIni, fmt_2)
        oStm.oDtb.ENT(ent).BCodSeekIdx(oStm, dseek, 0)
        If oStm.SessionDTB.oEnt(ent).NoMatch Then Exit Sub
        fin = oStm.SessionDTB.oEnt(ent).Sidx
        If Tmas = 2 Or Tmas = 4 Then
            fin = fin - 1
        End If

        ' now, we have fin, ini (Idx of Entity ent, dates)
        ' check if there is a derived DDr by the periods and the Year
        ENTindex(oStm, ent)

        ' G3Idx is set only when the requested entity is the seek entity itself or a relation from
        ' it is found; otherwise G3Idx keeps its incoming value.
        If G3only Then       ' Last step: DDr
            If ent = idxm Then
                G3Idx = fin
                Exit Sub
            End If

            ' Looks for a relation from the seek entity to the requested one, then reads the
            ' related item at the relation's offset for the end period.
            For u = 1 To oStm.oDtb.DDrNr
                If oStm.oDtb.DDr(u).idxl = ent And oStm.oDtb.DDr(u).idxm = idxm Then
                    oStm.oDtb.ENT(ent).BIdxSeek(oStm, fin)
                    If oStm.SessionDTB.oEnt(ent).NoMatch Then Exit Sub
                    G3Idx = oStm.oDtb.ENT(ent).B_RelMoreGet(oStm, oStm.oDtb.DDr(u).offs)
                    Exit Sub
                End If
            Next
            Exit Sub

        Else                ' change view mode
            ' XelSet is indexed 1 to XelSetNr, so item Idx is stored at Idx - ini + 1.
            oStm.SessionDTB.XelSetNr = fin - ini + 1
            ReDim oStm.SessionDTB.XelSet(oStm.SessionDTB.XelSetNr)


            ' Every entry built in this call shares this newly incremented set number.
            oStm.SessionDTB.oSel.SelSetCur = oStm.SessionDTB.oSel.SelSetCur + 1     ' first selset is 1

            For Idx = ini To fin
                oStm.SessionDTB.XelSet(Idx - ini + 1).SelNr = oStm.SessionDTB.oSel.SelSetCur
                oStm.SessionDTB.XelSet(Idx - ini + 1).ENT = ent
                oStm.SessionDTB.XelSet(Idx - ini + 1).idx = Idx
                oStm.SessionDTB.XelSet(Idx - ini + 1).mode = 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Calls SelKeep for every entity behind one changed cell: page entities in group 3, then the
    ''' column's entity and the entities to its left, then the row's entity and the entities above
    ''' it. Any exception becomes a BoardServerException with code 3004.
    ''' </summary>
    Public Function SelKeepThisDViewCell(oStm As COMMON_TYPES_NET.oStmType, ByVal ThisCellChanged As BoardSharedStructures.SpreadCellChangedClass) As Boolean
        Try
            Dim v, ir, m2, col, sg As Integer
            ir = ThisCellChanged.Row
            col = ThisCellChanged.Col
            ' ir rows; col columns
            If ir >= 0 Then
                ' A negative row number marks a row taken from NED entries; its absolute value is
                ' used as the row index.
                m2 = oStm.oLay.SpreadRatLng(oSpreadlng.RowInValues, ir)      ' xDim_Col
            Else
                m2 = -ir
            End If
            v = oStm.oLay.SpreadCat(col)
            sg = oStm.oLay.ValuesCOL(v).blk
            With oStm.oLay
                Dim u As Short

                ' Entities after the down and across ones are the page entities; only those with a
                ' current item are kept.
                For u = CShort(.EntsDwnNr + .EntsAcrNr + 1) To .EntsNr
                    If .Ents(u).Grp = 3 Then
                        If .Ents(u).CurIdx > 0 Then
                            SelKeep(oStm, .Ents(u).DDe, .Ents(u).CurIdx)
                        End If
                    End If
                Next

                If .EntsAcrNr > 0 Then ' variables to the left
                    SelKeep(oStm, .ValuesCOL(v).DDe, .ValuesCOL(v).eidx)
                    ' Walks left within the column's block, stopping before the column whose Epos
                    ' is the first across entity.
                    For u = v - 1 To .Block(sg).Bini + 1 Step -1
                        If .ValuesCOL(u).LTVG = "L" Then
                            If .ValuesCOL(u).DDe > 0 AndAlso .ValuesCOL(u).eidx > 0 Then
                                If .ValuesCOL(u).Epos = .EntsDwnNr + 1 Then Exit For
                                SelKeep(oStm, .ValuesCOL(u).DDe, .ValuesCOL(u).eidx)
                            End If
                        End If
                    Next
                End If

                If .EntsDwnNr > 0 Then
                    If ir >= 0 Then
                        SelKeep(oStm, .SpreadRatLng(oSpreadlng.AcrossDDeidx, ir), .SpreadRatLng(oSpreadlng.AcrossEidx, ir))
                    Else '( NED case
                        Dim ipil, ientity As Integer
                        ipil = .ValuesROW(m2).rife
                        ientity = .EntsDwnNr
                        SelKeep(oStm, .Ents(ientity).DDe, Math.Abs(.NED(ipil).idx))
                    End If
                    ' sg is reused here as a row counter walking upward; only rows with a negative
                    ' rife carry an entity.
                    For sg = m2 - 1 To 2 Step -1
                        If .ValuesROW(sg).rife < 0 Then
                            Dim ipil, ientity, iniv As Integer
                            ipil = .ValuesROW(sg).rife
                            ipil = Math.Abs(ipil)
                            ' The absolute rife packs the NED index in thousands and the entity in
                            ' tens. For example, -3021 gives NED 3 and entity 2. The walk stops
                            ' once entity 1 is kept.
                            iniv = ipil \ 1000
                            ipil = ipil Mod 1000
                            ientity = ipil \ 10
                            SelKeep(oStm, .Ents(ientity).DDe, Math.Abs(.NED(iniv).idx))
                            If ientity = 1 Then Exit For
                        End If
                    Next sg
                End If

            End With
            Return True
        Catch ex As Exception
            Throw New BoardServerException(CType(3004, BoardErrorCodes))
        End Try
    End Function

    ''' <summary>
    ''' When every item of the entity is in status, returns xMin. Otherwise it scans the slice
    ''' forward for the first slot equal to SelFlag(1). The result is untyped and stays Nothing when
    ''' the entity has no slice or no slot matches.
    ''' </summary>
    Public Function GetFirstPeriodIdxInstatus(oStm As COMMON_TYPES_NET.oStmType, ByVal iDDe As Short)
        If oStm.SessionDTB.oEnt(iDDe).Instat = oStm.oDtb.DDe(iDDe).ItemNr Then
            GetFirstPeriodIdxInstatus = oStm.oDtb.DDe(iDDe).xMin
        Else
            If oStm.oDtb.DDe(iDDe).SelEnd > 0 Then
                For i As Integer = oStm.oDtb.DDe(iDDe).SelIni + 1 To oStm.oDtb.DDe(iDDe).SelEnd
                    If oStm.SessionDTB.oSel.SelA(i) = oStm.SessionDTB.oSel.SelFlag(1) Then
                        ' This turns a slot back into an item index, the inverse of the aFullEnts
                        ' formula. For example, with xMin 5, SelIni 12 and slot 14, the result is
                        ' 5 - 1 + 14 - 12 = 6.
                        GetFirstPeriodIdxInstatus = oStm.oDtb.DDe(iDDe).xMin - 1 + i - oStm.oDtb.DDe(iDDe).SelIni
                        Exit For
                    End If
                Next i
            End If
        End If
    End Function

    ''' <summary>
    ''' Mirrors GetFirstPeriodIdxInstatus by scanning the slice backward, so it returns xMax or the
    ''' highest matching item, or Nothing when none is found.
    ''' </summary>
    Public Function GetLastPeriodIdxInstatus(oStm As COMMON_TYPES_NET.oStmType, ByVal iDDe As Short)
        If oStm.SessionDTB.oEnt(iDDe).Instat = oStm.oDtb.DDe(iDDe).ItemNr Then
            GetLastPeriodIdxInstatus = oStm.oDtb.DDe(iDDe).xMax
        Else
            If oStm.oDtb.DDe(iDDe).SelEnd > 0 Then
                For i As Integer = oStm.oDtb.DDe(iDDe).SelEnd To oStm.oDtb.DDe(iDDe).SelIni + 1 Step -1
                    If oStm.SessionDTB.oSel.SelA(i) = oStm.SessionDTB.oSel.SelFlag(1) Then
                        GetLastPeriodIdxInstatus = oStm.oDtb.DDe(iDDe).xMin - 1 + i - oStm.oDtb.DDe(iDDe).SelIni
                        Exit For
                    End If
                Next i
            End If
        End If
    End Function

End Module
