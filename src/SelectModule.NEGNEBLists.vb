' Builds lists of selected items from the session selection state. NetChkSelSet prunes the
' caller's filter selections in place by zeroing EntityIdx on entries to drop, then removing them.
' SelNEGList fills oStm.oLay.NEG with the selected item indexes of every visible screen entity and
' records each entity's slice. The three SelNEBList routines set flags in a caller's wNEB array at
' wNEBini plus an item index. The routines share oStm.SessionDTB.oSel (SelA, SelFlag, SelSet), and
' each BIdxSeek is followed by a read of the entity's NoMatch to learn whether the seek found the
' item.
Imports BoardSharedStructures
Imports COMMON_TYPES_NET
Imports TYPES_DB

Partial Module SelectModule
#Region "function slctn"
    ''' <summary>
    ''' Returns the upper bound of the first dimension of SelRelSet. It returns 0 when oSel or
    ''' SelRelSet is Nothing or when reading it throws, so callers cannot tell those cases from a
    ''' real upper bound of 0.
    ''' </summary>
    Public Function GetUbRelSet(oStm As oStmType) As Integer
        GetUbRelSet = 0
        Try
            If Not IsNothing(oStm.SessionDTB.oSel) AndAlso Not IsNothing(oStm.SessionDTB.oSel.SelRelSet) Then
                GetUbRelSet = UBound(oStm.SessionDTB.oSel.SelRelSet, 1)
            End If
        Catch ex As Exception
            GetUbRelSet = 0
        End Try
    End Function
    ''' <summary>
    ''' Changes the caller's list in place. It returns Nothing for a Nothing or empty list, and also
    ''' when no entry was dropped, because the return value is only set inside the checkagain block.
    ''' Otherwise it returns the surviving entries, plus the SelectTo result when SelectToDDe is
    ''' nonzero.
    ''' </summary>
    Public Function NetChkSelSet(oStm As oStmType, ByRef HereClientFiltersSelection As List(Of UserSelection), Optional ByVal ResetTreeIdx As Short = 0, Optional ByVal SelectToDDe As Short = 0,
                                 Optional ByVal DynTime As Boolean = False) As List(Of UserSelection)
        Dim i, j, z, y, R As Integer, checkagain As Boolean
        Dim listKO As List(Of UserSelection), Listeliminate As List(Of UserSelection)

        If IsNothing(HereClientFiltersSelection) OrElse HereClientFiltersSelection.Count = 0 Then Return Nothing
        checkagain = False
        'du fondo verso iniziio
        For j = HereClientFiltersSelection.Count - 1 To 0 Step -1
            ' An EntityIdx of 0 marks an entry as dropped, so entries zeroed earlier in this walk
            ' are skipped here and removed later.
            i = HereClientFiltersSelection(j).EntityIdx

            If i = 0 Then Continue For 'se ent= 0 non cè bisogno di fare nulla

            ' In DynTime mode, non-dynamic selections on entity indexes up to 10 are dropped.
            If DynTime And i <= 10 And Not TypeOf HereClientFiltersSelection(j) Is DynamicUserSelection Then
                HereClientFiltersSelection(j).EntityIdx = 0
                checkagain = True
            ElseIf oStm.oDtb.DDe(oStm.oDtb.EntTbl(i)).ItemNr = 0 Then
                HereClientFiltersSelection(j).EntityIdx = 0
                checkagain = True
            ElseIf ResetTreeIdx <> 0 And oStm.oDtb.DDe(oStm.oDtb.EntTbl(i)).Tree = ResetTreeIdx Then
                HereClientFiltersSelection(j).EntityIdx = 0
                checkagain = True
            ElseIf SelectToDDe <> 0 And oStm.oDtb.DDe(oStm.oDtb.EntTbl(i)).Tree = oStm.oDtb.DDe(SelectToDDe).Tree Then
                HereClientFiltersSelection(j).EntityIdx = 0
                checkagain = True
            Else
                ' Because the walk runs backward, SelEnt ends up holding the entity of the
                ' lowest-index entry that reaches this branch.
                If SelectToDDe = 0 Then oStm.SessionDTB.oSel.SelEnt = oStm.oDtb.EntTbl(i)
                If DB10params.Dummy(0) <> -7 Then 'se ENT nello stesso tree trovo che già selezionata entità padre, azzero selezione sulla figlia
                    ' Only earlier entries are checked, so the later entry always wins. For
                    ' example, with [A, B] and a DDr row where idxl = B and idxm = A, the pass for
                    ' B zeroes A.
                    For z = j - 1 To 0 Step -1
                        If HereClientFiltersSelection(z).EntityIdx > 0 Then
                            y = HereClientFiltersSelection(z).EntityIdx
                            If i = y Then
                                HereClientFiltersSelection(z).EntityIdx = 0
                                checkagain = True
                            Else
                                For R = 1 To oStm.oDtb.DDrNr
                                    If oStm.oDtb.DDr(R).idxl = i And oStm.oDtb.DDr(R).idxm = y Then
                                        HereClientFiltersSelection(z).EntityIdx = 0
                                        checkagain = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    Next
                Else
                    ' In this mode every other entry is checked. A duplicate is dropped only if it
                    ' is earlier. On a relation match, the Clicked value of the other entry
                    ' decides which side is dropped. Since i was captured before the loop, checks
                    ' on later z continue even after entry j has been zeroed.
                    For z = HereClientFiltersSelection.Count - 1 To 0 Step -1
                        If z <> j Then
                            If HereClientFiltersSelection(z).EntityIdx > 0 Then
                                y = HereClientFiltersSelection(z).EntityIdx
                                If i = y AndAlso z < j Then
                                    HereClientFiltersSelection(z).EntityIdx = 0
                                    checkagain = True
                                Else
                                    For R = 1 To oStm.oDtb.DDrNr
                                        If oStm.oDtb.DDr(R).idxl = i And oStm.oDtb.DDr(R).idxm = y Then
                                            If HereClientFiltersSelection(z).Clicked <> 0 Then
                                                HereClientFiltersSelection(j).EntityIdx = 0
                                                checkagain = True
                                                Exit For
                                            Else
                                                HereClientFiltersSelection(z).EntityIdx = 0
                                                checkagain = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Next

        listKO = New List(Of UserSelection)
        Listeliminate = New List(Of UserSelection)
        If checkagain Then
            For Each User In HereClientFiltersSelection
                ' The Integer EntityIdx is used as a Boolean: any nonzero value, including a
                ' negative one, keeps the entry, and 0 sends it to removal.
                If User.EntityIdx Then listKO.Add(User) Else Listeliminate.Add(User)
            Next

            For Each User In Listeliminate
                HereClientFiltersSelection.Remove(User)
                ' Dynamic selections are also kept in SelDynEntities, so removed ones must leave
                ' that list too.
                If TypeOf User Is DynamicUserSelection AndAlso oStm.SessionDTB.oSel.SelDynEntities.Contains(User) Then
                    oStm.SessionDTB.oSel.SelDynEntities.Remove(User)
                End If
            Next

            If SelectToDDe Then
                checkagain = True
                oStm.SessionDTB.oSel.SelEnt = SelectToDDe
                ' SelectTo reads the SelEnt set just above, so the assignment must come first.
                Dim tmp As UserSelection = SelectTo(oStm)
                listKO.Add(tmp)
            End If
            NetChkSelSet = listKO
        End If
        ' Whatever the path, a nonzero SelectToDDe leaves SelEnt pointing at the target.
        If SelectToDDe Then oStm.SessionDTB.oSel.SelEnt = SelectToDDe
    End Function
    Public Sub SelNEGList(oStm As oStmType, ByRef ModoAsk As Short, Optional ByRef ApiCalling As Boolean = False)
        'NEG lists selected obs ids according to modo
        Dim k, ENTk, TreeK, TotOb, FirstT, LastT, LastL, Ibak As Integer, Modo, ANYk As Short, SelIDu As Byte
        Dim aSELected As Boolean, NoDirty As Boolean, Is2Db As Short
        TotOb = 0
        ' First pass: totals Instat over the visible screen entities (EntsNr minus DrillCur) to
        ' size NEG as an upper bound.
        For ANYk = 1 To oStm.SessionDTB.oScr.EntsNr - oStm.oLay.DrillCur
            If oStm.SessionDTB.oScr.Ents(ANYk).idx <> 0 Then
                ENTk = oStm.oDtb.EntTbl(oStm.SessionDTB.oScr.Ents(ANYk).idx)
                TotOb = TotOb + oStm.SessionDTB.oEnt(ENTk).Instat
            End If
        Next
        ' With no instances, NEG and the entities' LstIni/LstEnd keep their previous values.
        If TotOb <> 0 Then
            ReDim oStm.oLay.NEG(TotOb)
            ' Ibak is incremented before each write, so NEG(0) is never filled and entries start
            ' at 1.
            Ibak = 0
            TotOb = 0
            For ANYk = 1 To oStm.SessionDTB.oScr.EntsNr - oStm.oLay.DrillCur
                If oStm.SessionDTB.oScr.Ents(ANYk).idx <> 0 Then
                    ENTk = oStm.oDtb.EntTbl(oStm.SessionDTB.oScr.Ents(ANYk).idx) 'riporta dati struct e istanza,configura il manager dei layout con akun dati di struct e istanza e TAG := puntatori a dove allocare dati di istanza
                    ' LstIni is the NEG index just before this entity's first entry, equal to the
                    ' previous entity's LstEnd. For example, entities with 3 and 2 selected items
                    ' get (0,3) and (3,5).
                    oStm.SessionDTB.oScr.Ents(ANYk).LstIni = Ibak
                    TreeK = oStm.oDtb.DDe(ENTk).Tree
                    ' The tree's current flag value is what marks an item as selected in SelA.
                    SelIDu = oStm.SessionDTB.oSel.SelFlag(TreeK)
                    NoDirty = (oStm.oDtb.DDe(ENTk).srt > 0 Or ENTk <= 10) AndAlso Not oStm.SessionDTB.oJob.JOBrunning AndAlso oStm.SessionDTB.oEnt(ENTk).Instat > 1
                    aSELected = False
                    ' aSELected can become True only when NoDirty held and SelSet has a
                    ' positive-idx entry for this entity; it then limits the list to SelSet items.
                    If NoDirty AndAlso oStm.SessionDTB.oSel.SelSetNr > 0 Then
                        LastT = oStm.SessionDTB.oSel.SelSetNr
                        For LastL = 1 To LastT
                            If oStm.SessionDTB.oSel.SelSet(LastL).ENT = ENTk And oStm.SessionDTB.oSel.SelSet(LastL).idx > 0 Then
                                NoDirty = False
                                aSELected = True
                            End If
                        Next
                    End If

                    Is2Db = 0

                    NoDirty = False

                    FirstT = Ibak
                    ' The length of the entity's full description is stored as MaxChars at the end
                    ' of this pass.
                    k = Len(RetDesAll(oStm, ANYk, False, "selbk"))
                    ' A positive ModoAsk forces the mode. Otherwise mode 2 is picked for a large,
                    ' sparsely loaded entity. For example, with ItemNr 5000 and Instat 300, 2500 >
                    ' 1800 picks mode 2; with Instat 500, 2500 > 3000 fails and mode 1 stays.
                    If ModoAsk > 0 Then
                        Modo = ModoAsk
                    Else
                        Modo = 1

                        If ENTk > 10 And oStm.oDtb.DDe(ENTk).ItemNr > 3000 AndAlso oStm.SessionDTB.oEnt(ENTk).Instat < 2000 And oStm.oDtb.DDe(ENTk).ItemNr * 0.5 > oStm.SessionDTB.oEnt(ENTk).Instat * 6 Then
                            Modo = 2 'nella q compare solo quanto letto (vedi AlternativeQ)
                        End If
                    End If
                    If aSELected Then 'solo selezione senza filtri
                        oStm.SessionDTB.oEnt(ENTk).Index = ENTindexEnum.idx

                        For LastL = 1 To oStm.SessionDTB.oSel.SelSetNr
                            ' SelA is indexed at SelIni - xMin + 1 + idx, so item xMin maps to
                            ' slot SelIni + 1. For example, with xMin 5 and SelIni 100, item 5
                            ' reads SelA(101).
                            If oStm.SessionDTB.oSel.SelSet(LastL).ENT = ENTk AndAlso oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(ENTk).SelIni - oStm.oDtb.DDe(ENTk).xMin + 1 + oStm.SessionDTB.oSel.SelSet(LastL).IDX) = SelIDu Then
                                ' Only items the entity can seek are listed; flagged items that
                                ' give NoMatch are skipped.
                                oStm.oDtb.ENT(ENTk).BIdxSeek(oStm, oStm.SessionDTB.oSel.SelSet(LastL).IDX)
                                If Not oStm.SessionDTB.oEnt(ENTk).NoMatch Then
                                    Ibak += 1
                                    oStm.oLay.NEG(Ibak).Idx = oStm.SessionDTB.oSel.SelSet(LastL).IDX
                                End If
                            End If
                        Next
                    Else 'dirty potenzialmente con filtri
                        ' Mode 1 walks the entity's own cursor until Sidx becomes 0, so every item
                        ' it reaches exists and needs no seek.
                        If Modo = 1 Then
                            ENTindex(oStm, ENTk)
                            oStm.oDtb.ENT(ENTk).MoveFirst(oStm)

                            While (oStm.SessionDTB.oEnt(ENTk).Sidx <> 0)
                                LastL = oStm.SessionDTB.oEnt(ENTk).Sidx
                                If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(ENTk).SelIni - oStm.oDtb.DDe(ENTk).xMin + 1 + LastL) = SelIDu Then
                                    Ibak += 1
                                    oStm.oLay.NEG(Ibak).Idx = LastL
                                End If
                                oStm.oDtb.ENT(ENTk).MoveNext(oStm)
                            End While
                            Is2Db = 0

                        Else
                            oStm.SessionDTB.oEnt(ENTk).Index = ENTindexEnum.idx
                            ' Mode 2 scans the whole xMin..xMax range and seeks each flagged item
                            ' to confirm it exists.
                            For LastL = oStm.oDtb.DDe(ENTk).xMin To oStm.oDtb.DDe(ENTk).xMax
                                If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(ENTk).SelIni - oStm.oDtb.DDe(ENTk).xMin + 1 + LastL) = SelIDu Then
                                    oStm.oDtb.ENT(ENTk).BIdxSeek(oStm, LastL)
                                    If Not oStm.SessionDTB.oEnt(ENTk).NoMatch Then
                                        Ibak += 1
                                        oStm.oLay.NEG(Ibak).Idx = LastL
                                    End If
                                End If
                            Next
                        End If
                    End If
                    oStm.SessionDTB.oScr.Ents(ANYk).MaxChars = k
                    TotOb = Ibak
                    oStm.SessionDTB.oScr.Ents(ANYk).LstEnd = TotOb
                    FirstT = TotOb
                End If
            Next
            If oStm.SessionDTB.oScr.EntsNr - oStm.oLay.DrillCur > 0 Then
                ' Trims NEG down to the count actually written, since the first pass sized it from
                ' Instat.
                If TotOb <> UBound(oStm.oLay.NEG) Then ReDim Preserve oStm.oLay.NEG(TotOb)
                FirstT = LBound(oStm.oLay.NEG)
                TotOb = UBound(oStm.oLay.NEG, 1)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Seeks punta in VisDDe. If found, it takes punta itself, or the related pointer given by
    ''' B_RelMoreGet for a nonzero Rofs. It then flags every item that FisDDe's GetListRelated
    ''' returns for that pointer through RofsTby. Assigning True to a Double element stores -1.
    ''' </summary>
    Public Sub SelNEBList6log(oStm As oStmType, ByRef wNEB() As Double, ByRef wNEBini As Integer, ByRef FisDDe As Short, ByRef VisDDe As Short, ByRef TbyDDe As Short, ByRef punta As Integer, ByRef Rofs As Short, ByRef RofsTby As Short)
        Dim ListRelated() As Integer
        Dim ListRelatedNr As Integer
        oStm.oDtb.ENT(VisDDe).BIdxSeek(oStm, punta)
        If Not oStm.SessionDTB.oEnt(VisDDe).NoMatch Then
            Dim p As Integer
            If Rofs = 0 Then
                p = punta
            Else
                p = oStm.oDtb.ENT(VisDDe).B_RelMoreGet(oStm, Rofs)
            End If
            oStm.oDtb.ENT(FisDDe).GetListRelated(oStm, RofsTby, p, ListRelated, ListRelatedNr)


            ' ListRelatedNr is read as the number of entries in ListRelated, starting from index 1.
            For ii As Integer = 1 To ListRelatedNr
                wNEB(wNEBini + ListRelated(ii)) = True
            Next
        End If
    End Sub

    ''' <summary>
    ''' Works like the log variant but seeks, follows relations and lists related items all on
    ''' FisDDe. A zero Rofs flags only punta, and nothing is flagged when the seek fails.
    ''' </summary>
    Public Sub SelNEBList6fis(oStm As oStmType, ByRef wNEB() As Double, ByRef wNEBini As Integer, ByRef FisDDe As Short, ByRef punta As Integer, ByRef Rofs As Short)
        Dim ListRelated() As Integer
        Dim ListRelatedNr As Integer
        oStm.oDtb.ENT(FisDDe).BIdxSeek(oStm, punta)
        If Not oStm.SessionDTB.oEnt(FisDDe).NoMatch Then
            If Rofs = 0 Then
                wNEB(wNEBini + punta) = True
            Else
                Dim p As Integer = oStm.oDtb.ENT(FisDDe).B_RelMoreGet(oStm, Rofs)
                oStm.oDtb.ENT(FisDDe).GetListRelated(oStm, Rofs, p, ListRelated, ListRelatedNr)

                For ii As Integer = 1 To ListRelatedNr
                    wNEB(wNEBini + ListRelated(ii)) = True
                Next
            End If

        End If
    End Sub

    Public Sub SelNEBList3(oStm As oStmType, ByRef wNEB() As Double, ByRef wNEBini As Integer, ByRef FisDDe As Short, ByRef punta As Integer)
        Dim CurEnt, wSelA, ii As Integer, SelIDu As Byte
        ' A positive punta flags just that item and skips the selection scan.
        If punta > 0 Then
            wNEB(wNEBini + punta) = True
            Exit Sub
        End If
        ' Entities whose SelEnd is not positive have no SelA slice, so nothing is flagged.
        If oStm.oDtb.DDe(FisDDe).SelEnd > 0 Then
            SelIDu = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(FisDDe).Tree)
            wSelA = oStm.oDtb.DDe(FisDDe).SelIni - oStm.oDtb.DDe(FisDDe).xMin + 1
            ' For a dirty entity with no tree or a zero flag, each matching item is seeked before
            ' it is flagged. With a zero flag, matching means SelA entries equal to 0.
            If (oStm.oDtb.DDe(FisDDe).Tree = 0 Or SelIDu = 0) And oStm.oDtb.DDe(FisDDe).Dirty Then
                oStm.SessionDTB.oEnt(FisDDe).Index = ENTindexEnum.idx 'riporta dati struct e istanza,configura il manager dei layout con akun dati di struct e istanza e TAG := puntatori a dove allocare dati di istanza
                For CurEnt = oStm.oDtb.DDe(FisDDe).xMin To oStm.oDtb.DDe(FisDDe).xMax
                    ii = wSelA + CurEnt
                    If oStm.SessionDTB.oSel.SelA(ii) = SelIDu Then
                        oStm.oDtb.ENT(FisDDe).BIdxSeek(oStm, CurEnt)
                        If Not oStm.SessionDTB.oEnt(FisDDe).NoMatch Then wNEB(wNEBini + CurEnt) = True
                    End If
                Next
            Else
                ' Otherwise every item whose SelA entry equals the tree flag is flagged without a
                ' seek.
                For CurEnt = oStm.oDtb.DDe(FisDDe).xMin To oStm.oDtb.DDe(FisDDe).xMax
                    ii = wSelA + CurEnt
                    If oStm.SessionDTB.oSel.SelA(ii) = SelIDu Then wNEB(wNEBini + CurEnt) = True
                Next
            End If
        End If
    End Sub

#End Region
End Module
