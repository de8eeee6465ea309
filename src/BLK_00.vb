Imports BoardSharedStructures
Imports BoardUtilities
Imports COMMON_TYPES_NET
Imports COMMON_TYPES_D
Imports TYPES_DB
Imports TYPES_Layout

Module BLK_00

  ''' <summary>
  ''' Replaces picker formulas in value cells with looked-up numbers, and does nothing in design
  ''' mode. Only data blocks (tipo 1) bound to a cube whose typ is 5 and whose est starts with "@"
  ''' are processed. In those blocks, every leaf-row cell is examined in each column whose LTVG
  ''' letter occurs in the LTVG argument (default "V"; passing "VT" would also take total columns).
  ''' An exception inside one block is swallowed, and the loop moves on to the next block.
  ''' </summary>
  Private Sub DoPicker(oStm As oStmType, Optional LTVG As String = "V")
    ' #################################################################
    Dim r, RowRif, c As Integer
    Dim d1 As Short

    Dim oLayLocal As LayoutType
    Dim rifeIdx As Integer
    Dim RowRife, RowLevel As Integer
    Dim DDeOnBlockRowLevel As Short
    ' Entity-to-element maps keyed by entity DDe: NE_XLdwn holds the element of each down entity
    ' taken from the total rows above the current row, NE_XLacr holds the element of each across
    ' entity taken from label columns left of the current column, and ENTdone is the merged map
    ' handed to JOB02DataPicker.
    Dim NE_XLdwn, NE_XLacr, ENTdone As Dictionary(Of Short, Integer)
    Dim NE_Xssc As Dictionary(Of Short, Integer)
    Dim PickedValue As Double
    ' #################################################################

    If oStm.IsDesignMode Then
      Exit Sub
    End If

    Dim rowsNr As Integer = oStm.oLay.ValuesRN

    For d1 = 1 To oStm.oLay.BlockNr
      Try

        If oStm.oLay.Block(d1).tipo = 1 AndAlso oStm.oLay.Block(d1).DDv <> 0 Then

          ' The empty Then branch paired with Continue For in the Else means that any block whose
          ' cube is not typ 5, or whose est does not begin with "@", is skipped entirely.
          If oStm.oDtb.DDv(oStm.oLay.Block(d1).DDv).typ = 5 AndAlso oStm.oDtb.DDv(oStm.oLay.Block(d1).DDv).est.StartsWith("@") Then
          Else
            Continue For
          End If

          oLayLocal = oStm.oLay

          NE_XLdwn = New Dictionary(Of Short, Integer)
          NE_XLacr = New Dictionary(Of Short, Integer)
          ENTdone = New Dictionary(Of Short, Integer)

          ' Columns are walked left to right so that the across context built from label (L)
          ' columns is already current when a value column to their right is reached.
          For c = oLayLocal.Block(d1).Bini + 1 To oLayLocal.Block(d1).Bend
            If oLayLocal.EntsAcrNr > 0 AndAlso
               oLayLocal.ValuesCOL(c).LTVG = "L" AndAlso
               oLayLocal.ValuesCOL(c).DDe > 0 AndAlso
               oLayLocal.ValuesCOL(c).eidx > 0 Then
              ' A label of the outermost across entity (Epos right after the down entities) starts
              ' a new across group, so the deeper across elements remembered from the previous
              ' group are forgotten.
              If oLayLocal.ValuesCOL(c).Epos = oLayLocal.EntsDwnNr + 1 Then
                NE_XLacr.Clear()
              End If
              If Not NE_XLacr.ContainsKey(oLayLocal.ValuesCOL(c).DDe) Then
                NE_XLacr.Add(oLayLocal.ValuesCOL(c).DDe, oLayLocal.ValuesCOL(c).eidx)
              Else
                NE_XLacr(oLayLocal.ValuesCOL(c).DDe) = oLayLocal.ValuesCOL(c).eidx
              End If
            End If
            If InStr(LTVG, oLayLocal.ValuesCOL(c).LTVG) > 0 Then

              ' Rows are walked top-down from row 2; opening and closing total rows (negative
              ' rife) update the down context before the leaf rows beneath them are handled.
              For r = 2 To oLayLocal.ValuesRN
                If oLayLocal.EntsDwnNr > 0 AndAlso oLayLocal.ValuesROW(r).rife < 0 Then
                  ' A total row's rife is −(NED index × 1000 + entity position × 10 + level); for
                  ' example −7021 gives NED index 7032 \ 1000 = 7, then 7021 Mod 1000 = 21 and 21
                  ' \ 10 = entity position 2, while the level digit is dropped.
                  rifeIdx = Math.Abs(oLayLocal.ValuesROW(r).rife)
                  RowRife = rifeIdx \ 1000
                  rifeIdx = rifeIdx Mod 1000
                  rifeIdx = rifeIdx \ 10

                  ' Entity position 1 is the outermost down entity, so its total row starts a
                  ' fresh path of down elements.
                  If rifeIdx = 1 Then
                    NE_XLdwn.Clear()
                  End If

                  DDeOnBlockRowLevel = oLayLocal.Ents(rifeIdx).DDe
                  RowLevel = Math.Abs(oLayLocal.NED(RowRife).idx)
                  If Not NE_XLdwn.ContainsKey(DDeOnBlockRowLevel) Then
                    NE_XLdwn.Add(DDeOnBlockRowLevel, RowLevel)
                  Else
                    NE_XLdwn(DDeOnBlockRowLevel) = RowLevel
                  End If
                End If

                ' Leaf rows carry their NED index in rife; Vrow is the ValuesN row holding their
                ' data, and 0 means the row has no storage, so such rows are skipped.
                If oLayLocal.ValuesROW(r).rife > 0 Then
                  RowRif = oLayLocal.ValuesROW(r).Vrow
                  If RowRif > 0 AndAlso Not oLayLocal.ValuesN.GetIsNothingALL(RowRif, c) Then

                    ' AndAlso binds tighter than OrElse: the cell qualifies when it starts with
                    ' "@[", or when it starts with "@" and contains "[" anywhere in the text.
                    If oLayLocal.ValuesN(RowRif, c).ToString.StartsWith("@[") OrElse oLayLocal.ValuesN(RowRif, c).ToString.StartsWith("@") AndAlso oLayLocal.ValuesN(RowRif, c).ToString.Contains("[") Then
                    Else
                      Continue For
                    End If

                    rifeIdx = oLayLocal.ValuesROW(r).rife
                    RowRife = rifeIdx
                    ' For a leaf row the element belongs to the innermost down entity, whose
                    ' layout position is EntsDwnNr, and its element index is the NED idx made
                    ' positive.
                    rifeIdx = oLayLocal.EntsDwnNr
                    DDeOnBlockRowLevel = oLayLocal.Ents(rifeIdx).DDe
                    RowLevel = Math.Abs(oLayLocal.NED(RowRife).idx)
                    If Not NE_XLdwn.ContainsKey(DDeOnBlockRowLevel) Then
                      NE_XLdwn.Add(DDeOnBlockRowLevel, RowLevel)
                    Else
                      NE_XLdwn(DDeOnBlockRowLevel) = RowLevel
                    End If

                    ' NE_Xssc is rebuilt for every cell and holds only the current column's own
                    ' entity and element, when the column has both set.
                    NE_Xssc = New Dictionary(Of Short, Integer)
                    If oLayLocal.ValuesCOL(c).DDe > 0 AndAlso oLayLocal.ValuesCOL(c).eidx > 0 Then
                      If Not NE_Xssc.ContainsKey(oLayLocal.ValuesCOL(c).DDe) Then
                        NE_Xssc.Add(oLayLocal.ValuesCOL(c).DDe, oLayLocal.ValuesCOL(c).eidx)
                      Else
                        NE_Xssc(oLayLocal.ValuesCOL(c).DDe) = oLayLocal.ValuesCOL(c).eidx
                      End If
                    End If

                    ' The merge order sets precedence: ContainsKey skips later duplicates, so a
                    ' down element wins over an across element, which in turn wins over the
                    ' column's own entity.
                    ENTdone.Clear()
                    For Each kvp In NE_XLdwn.Keys
                      If Not ENTdone.ContainsKey(kvp) Then
                        ENTdone.Add(kvp, NE_XLdwn(kvp))
                      End If
                    Next
                    For Each kvp In NE_XLacr.Keys
                      If Not ENTdone.ContainsKey(kvp) Then
                        ENTdone.Add(kvp, NE_XLacr(kvp))
                      End If
                    Next
                    For Each kvp In NE_Xssc.Keys
                      If Not ENTdone.ContainsKey(kvp) Then
                        ENTdone.Add(kvp, NE_Xssc(kvp))
                      End If
                    Next

                    ' While a job runs, page entities (positions after the down and across ones)
                    ' that have a current index are added last and, unlike the maps merged above,
                    ' overwrite any element already present for the same entity.
                    If oStm.SessionDTB.oJob.JOBrunning Then
                      For d3 As Short = oStm.oLay.EntsDwnNr + oStm.oLay.EntsAcrNr + 1 To oStm.oLay.EntsNr
                        If oStm.oLay.Ents(d3).DDe > 0 AndAlso oStm.oLay.Ents(d3).CurIdx > 0 Then
                          If Not ENTdone.ContainsKey(oStm.oLay.Ents(d3).DDe) Then
                            ENTdone.Add(oStm.oLay.Ents(d3).DDe, oStm.oLay.Ents(d3).CurIdx)
                          Else
                            ENTdone(oStm.oLay.Ents(d3).DDe) = oStm.oLay.Ents(d3).CurIdx
                          End If
                        End If
                      Next
                    End If

                    ' Remove(0, 1) drops the leading "@", so "@[x]" is passed as "[x]"; the
                    ' returned Double replaces the text in the same cell.
                    PickedValue = JOB02DataPicker(oStm, oLayLocal.ValuesN(RowRif, c).ToString.Remove(0, 1), ENTdone, True)
                    oLayLocal.ValuesN(RowRif, c) = PickedValue

                  End If
                End If

              Next

            End If

          Next

          oLayLocal = Nothing

        End If

      Catch ex As Exception

      End Try

    Next

  End Sub


  ''' <summary>
  ''' Riporta valori 'originali' per preparazione all'analisi
  ''' </summary>
  ''' <param name="oStm"></param>
  ''' <param name="DDvPark"></param>
  Public Sub RubberCubeResetToOriginal(oStm As oStmType, DDvPark As Dictionary(Of Short, DDvTypeDims))

    ' ##############################################################
    Dim d2 As Short
    ' ##############################################################

    If Not IsNothing(DDvPark) Then

      ' Writes back nrd, dmh and DDe from the saved copy for each cube key; a Nothing dictionary
      ' leaves every cube unchanged.
      For Each kvp In DDvPark.Keys

        With oStm.oDtb.DDv(kvp)
          .Dims.nrd = DDvPark(kvp).nrd
          ' At least 32 slots are copied even when nrd is smaller, so the tail slots that
          ' RubberCubeDo zeroes are also put back.
          For d2 = 1 To Math.Max(32S, .Dims.nrd)
            .Dims.dmh(d2) = DDvPark(kvp).dmh(d2)
            .Dims.DDe(d2) = DDvPark(kvp).DDe(d2)
          Next
        End With

      Next

    End If

  End Sub

  ''' <summary>
  ''' Swaps cube dimensions to the entities the layout requests, and returns for each changed cube a
  ''' clone of its Dims taken before the swap, so Lancio can restore it with
  ''' RubberCubeResetToOriginal. A cube is considered when a data block (tipo 1) carries its name
  ''' and the cube is PD_Trasposable. A dimension entity found in PD_DDe is replaced by its mapped
  ''' entity; otherwise, if its Tree is above 1 and listed in PD_Tree, it is replaced by its
  ''' replicated entity, failing that its original one. A replacement is skipped when the target is
  ''' already a dimension; cubes with no replacement are not returned.
  ''' </summary>
  Public Function PD_Traspose(oStm As oStmType) As Dictionary(Of Short, DDvTypeDims)

    ' #############################################################################################################################################
    Dim retVal As New Dictionary(Of Short, DDvTypeDims)

    Dim ddv, ddeIdx, ddeNewIdx As Short
    Dim bolIn As Boolean
    ' #############################################################################################################################################


    For blk As Short = 1 To oStm.oLay.BlockNr
      If oStm.oLay.Block(blk).tipo = 1 Then
        For ddv = 1 To oStm.oDtb.DDvNr
          If oStm.oLay.Block(blk).nam = oStm.oDtb.DDv(ddv).nam AndAlso oStm.oDtb.DDv(ddv).PD_Trasposable Then
            ' verifichiamo se trasponibile sul layout attuale
            With oStm.oDtb.DDv(ddv)

              ' facciamo verifica di appartenenza a foglia sul layout corrente
              Dim DDeOnLay As New HashSet(Of Short)
              ' DDeOnLay is filled from the dimensions before any swap, so each duplicate check
              ' compares against the original set, not against entities swapped in earlier in this
              ' same loop.
              For d1 As Short = 1 To .Dims.nrd
                DDeOnLay.Add(.Dims.DDe(d1))
              Next

              bolIn = False
              ' The clone must be taken before the loop edits .Dims, because it is the copy used
              ' to undo the swap later.
              Dim dims As DDvTypeDims = Cloner.Clone(.Dims)

              For d1 As Short = 1 To .Dims.nrd

                ddeIdx = .Dims.DDe(d1)

                If oStm.oLay.PD_DDe.ContainsKey(ddeIdx) Then

                  ddeNewIdx = oStm.oLay.PD_DDe(ddeIdx)
                  If Not DDeOnLay.Contains(ddeNewIdx) Then
                    .Dims.DDe(d1) = ddeNewIdx
                    ' dmh is kept in step with DDe by storing the new entity's idx, so both arrays
                    ' describe the same dimension.
                    .Dims.dmh(d1) = oStm.oDtb.DDe(ddeNewIdx).idx
                    bolIn = True
                  End If

                ElseIf oStm.oDtb.DDe(ddeIdx).Tree > 1 _
                AndAlso oStm.oLay.PD_Tree.ContainsKey(oStm.oDtb.DDe(ddeIdx).Tree) Then
                  ' verifichiamo se trasponibile a parità di Tree
                  ddeNewIdx = 0
                  ' idxReplicated and idxOriginal are idx values that EntTbl turns into DDe
                  ' indices; the replicated one is preferred when both are set, and 0 in both
                  ' leaves ddeNewIdx at 0 so the dimension stays unchanged.
                  If oStm.oDtb.DDe(ddeIdx).idxReplicated > 0 Then
                    ddeNewIdx = oStm.oDtb.EntTbl(oStm.oDtb.DDe(ddeIdx).idxReplicated)
                  ElseIf oStm.oDtb.DDe(ddeIdx).idxOriginal > 0 Then
                    ddeNewIdx = oStm.oDtb.EntTbl(oStm.oDtb.DDe(ddeIdx).idxOriginal)
                  End If
                  If ddeNewIdx > 0 AndAlso Not DDeOnLay.Contains(ddeNewIdx) Then
                    .Dims.DDe(d1) = ddeNewIdx
                    .Dims.dmh(d1) = oStm.oDtb.DDe(ddeNewIdx).idx
                    bolIn = True
                  End If
                End If
              Next
              If bolIn Then retVal.Add(ddv, dims)
            End With
          End If
        Next
      End If
    Next

    Return retVal

  End Function

  ''' <summary>
  ''' Narrows the dimensions of each rubber-cube cube used by a data block to the entities currently
  ''' in play, and returns a clone of each such cube's Dims from before the change so the caller can
  ''' restore it. The entities in play are collected as idx values in RTDDeSel. Any failure restores
  ''' the cubes already changed and rethrows as BoardServerException.
  ''' </summary>
  Public Function RubberCubeDo(oStm As oStmType, Optional UseBaseEntity As Boolean = False) As Dictionary(Of Short, DDvTypeDims)

    ' #############################################################################################################
    Dim retVal As New Dictionary(Of Short, DDvTypeDims)

    Dim utilizzo As New List(Of Short)
    Dim RTDDeSel As New List(Of Integer)

    Dim d1, d2, d3 As Short
    Dim dmh As Integer
    Dim DDeCur As Short
    Dim minORD, RLcurORD As Short
    ' #############################################################################################################


    Try

      For d1 = 1 To oStm.oLay.EntsNr
        If oStm.oLay.Ents(d1).prim Then
          ' Primary layout entities count when Grp is at most 2 (row entities are Grp 1 and column
          ' entities Grp 2 elsewhere in this module) or when they have a current index; page
          ' entities (Grp 3) count only while a job runs.
          If oStm.oLay.Ents(d1).Grp <= 2 Or oStm.oLay.Ents(d1).CurIdx <> 0 Then
            If Not RTDDeSel.Contains(oStm.oLay.Ents(d1).idx) Then RTDDeSel.Add(oStm.oLay.Ents(d1).idx)
          Else
            If oStm.oLay.Ents(d1).Grp = 3 And oStm.SessionDTB.oJob.JOBrunning Then
              If Not RTDDeSel.Contains(oStm.oLay.Ents(d1).idx) Then
                RTDDeSel.Add(oStm.oLay.Ents(d1).idx)
              End If
            End If
          End If
        End If
      Next

      ' Every entity of the session selection set is added as well, converted from DDe index to
      ' idx.
      For d1 = 1 To oStm.SessionDTB.oSel.SelSetNr
        DDeCur = oStm.SessionDTB.oSel.SelSet(d1).ENT
        dmh = oStm.oDtb.DDe(DDeCur).idx
        If Not RTDDeSel.Contains(dmh) Then RTDDeSel.Add(dmh)
      Next

      For d1 = 1 To oStm.oLay.BlockNr
        If oStm.oLay.Block(d1).tipo = 1 AndAlso Not String.IsNullOrEmpty(oStm.oLay.Block(d1).nam) Then
          For d2 = 1 To oStm.oDtb.DDvNr
            If oStm.oDtb.DDv(d2).nam = oStm.oLay.Block(d1).nam Then

              ' Only the first cube whose name matches the block is examined; if that cube is not
              ' a rubber cube the block contributes nothing further.
              If Not oStm.oDtb.DDv(d2).IsRubberCube Then Exit For

              If Not utilizzo.Contains(d2) Then utilizzo.Add(d2)

              ' 27-11-2016
              ' ULTIMA ISTANZA si limitano alla prima a TOTBY!!!!
              ' prendiamo questo con differenze di valori sui singoli disaggregati!!!!
              ' ********************
              If oStm.oLay.Block(d1).IsRefTo Then
                ' Only the first referenced element of each referred entity is checked with
                ' ExistsThisItem; if it exists, the whole entity counts as in play.
                For Each u In oStm.oLay.Block(d1).ReferTo
                  DDeCur = oStm.oDtb.EntTbl(u.EntityIdx)
                  dmh = u.ElementsList(0).ElementIdx
                  If BEng_DB.ExistsThisItem(oStm, oStm.oDtb.DDe(DDeCur).idx, dmh) AndAlso
                  Not RTDDeSel.Contains(oStm.oDtb.DDe(DDeCur).idx) Then
                    RTDDeSel.Add(oStm.oDtb.DDe(DDeCur).idx)
                  End If
                Next
              End If


              If Not oStm.oLay.Block(d1).TotalBy Then Exit For

              ' Only the first entity position with a TotalByDDe is used: both branches leave the
              ' loop, adding that entity when it is missing.
              For d3 = 1 To oStm.oLay.EntsNr
                If oStm.oLay.Block(d1).TotalByDDe(d3) > 0 Then
                  DDeCur = oStm.oLay.Block(d1).TotalByDDe(d3)
                  If RTDDeSel.Contains(oStm.oDtb.DDe(DDeCur).idx) Then
                    Exit For
                  Else
                    RTDDeSel.Add(oStm.oDtb.DDe(DDeCur).idx)
                    Exit For
                  End If
                End If
              Next

              Exit For
            End If
          Next
        End If
      Next

      ' Entities lacking a BUniqueName are swapped for a related one that has it: the first DDr
      ' whose idxm is the entity and whose idxl has a BUniqueName supplies idxl, taken when minORD
      ' is still 0 or the vpos difference is smaller than minORD.
      For x As Integer = 0 To RTDDeSel.Count - 1
        If String.IsNullOrEmpty(oStm.oDtb.DDe(oStm.oDtb.EntTbl(RTDDeSel.Item(x))).BUniqueName) Then
          For d1 = 1 To oStm.oDtb.DDrNr
            If oStm.oDtb.DDr(d1).idxm = RTDDeSel.Item(x) And Not String.IsNullOrEmpty(oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDr(d1).idxl)).BUniqueName) Then
              RLcurORD = oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDr(d1).idxm)).vpos - oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDr(d1).idxl)).vpos
              If minORD = 0 Or RLcurORD < minORD Then
                minORD = RLcurORD
                RTDDeSel.Item(x) = oStm.oDtb.DDr(d1).idxl
              End If
              Exit For
            End If
          Next
        End If
      Next


      ' ############################
      ' costruzione analisi rubber cube
      ' ############################

      For Each d2 In utilizzo

        ' inseriamo il dims originale in dictionary <retval>
        ' modifichiamo il dims originale della dimensione
        ' applicando la selezione a livello della dimensione
        ' e inserendo le altre propagazioni, determinate
        ' dalla selezione effettuata

        ' 20-11-2017

        Dim dimsORIG As DDvTypeDims = Cloner.Clone(oStm.oDtb.DDv(d2).Dims)
        ' retVal receives the untouched clone before any edit, so the catch block can restore this
        ' cube even if the compaction below fails part way.
        retVal.Add(d2, dimsORIG)

        Dim DDvC As DDvType = oStm.oDtb.DDv(d2)
        Dim d2c As Short = 0
        ' Dimensions are compacted toward slot 1 at d2c. Example: with dims Customer, Product,
        ' Month and with Product and Year (a DDr parent of Month) in play, Customer is dropped,
        ' Product moves to slot 1, and Month becomes Year in slot 2 (or stays Month with
        ' UseBaseEntity), so nrd becomes 2.
        For dd As Short = 1 To DDvC.Dims.nrd
          DDeCur = oStm.oDtb.EntTbl(DDvC.Dims.dmh(dd))
          If RTDDeSel.Contains(DDvC.Dims.dmh(dd)) Then
            ' entità è fra quelle selezionate
            d2c += 1
            DDvC.Dims.dmh(d2c) = DDvC.Dims.dmh(dd)
            DDvC.Dims.DDe(d2c) = DDeCur
          Else
            ' verifichiamo se selezionate le entità superiori
            If oStm.oDtb.DDe(DDeCur).Tree <> 0 Then
              For d1 = 1 To oStm.oDtb.DDrNr
                ' Each DDr linking this entity (idxl) to an in-play parent (idxm) adds one slot;
                ' with UseBaseEntity the base entity fills that slot, otherwise the parent takes
                ' its place.
                If oStm.oDtb.DDr(d1).idxl = oStm.oDtb.DDe(DDeCur).idx And RTDDeSel.Contains(oStm.oDtb.DDr(d1).idxm) Then
                  d2c += 1
                  If UseBaseEntity Then
                    ' non cambiamo l'entità base (quella del campo DDe)
                    DDvC.Dims.dmh(d2c) = DDvC.Dims.dmh(dd)
                    DDvC.Dims.DDe(d2c) = DDeCur
                  Else
                    DDvC.Dims.dmh(d2c) = oStm.oDtb.DDr(d1).idxm
                    DDvC.Dims.DDe(d2c) = oStm.oDtb.EntTbl(DDvC.Dims.dmh(d2c))
                  End If
                End If
              Next
            End If
          End If
        Next

        DDvC.Dims.nrd = d2c
        ' More than 32 slots after compaction raises error code 3010, which the catch below turns
        ' into a restore followed by a rethrow.
        If DDvC.Dims.nrd > 32 Then
          Throw New BoardServerException(CType(3010, BoardErrorCodes))
        End If

        ' Slots past the new nrd are zeroed so that no entity from the original dimensions lingers
        ' beyond the compacted list.
        For ep As Short = DDvC.Dims.nrd + 1 To 32
          DDvC.Dims.dmh(ep) = 0
          DDvC.Dims.DDe(ep) = 0
        Next

        DDvC = Nothing
      Next

    Catch ex As Exception

      ' Restores each cube whose original was saved before the failure; cubes not yet reached were
      ' never edited.
      If Not IsNothing(retVal) Then

        For Each d2 In retVal.Keys

          With oStm.oDtb.DDv(d2)
            .Dims.nrd = retVal(d2).nrd
            For d1 = 1 To Math.Max(32S, .Dims.nrd)
              .Dims.dmh(d1) = retVal(d2).dmh(d1)
              .Dims.DDe(d1) = retVal(d2).DDe(d1)
            Next
          End With

        Next

      End If

      ' A BoardServerException is rethrown as is; any other error is wrapped with the generic
      ' server error code.
      If TypeOf ex Is BoardServerException Then
        Throw ex
      Else
        Throw New BoardServerException(BoardErrorCodes.BeamSharedGenericServerError, ex)
      End If

    End Try

    Return retVal

  End Function

  ''' <summary>
  ''' Fills cumulative (tipo 3) blocks for one group of leaf rows that LancioCatRat has just placed
  ''' in the spread. numEls is the number of leaf rows, r1 is the spread position of the first, and
  ''' rTot is the ValuesN row of the total closing the group. Each leaf's ValuesN row comes from
  ''' spread slot 8. A tipo 3 block reads from the nearest data or formula block (tipo 1 or 2) to
  ''' its left and writes by BlockFunction. rxModif becomes True as soon as any tipo 3 block exists,
  ''' and an exception stops the remaining blocks without being reported.
  ''' </summary>
  Private Sub ArrayFunction(oStm As oStmType, ByRef rxModif As Boolean, numEls As Integer, r1 As Integer, r2 As Integer, rTot As Integer)
    ' ###################################################################################################
    Dim DataColumnNr As Integer
    Dim r, el, shift As Integer
    Dim line, TotFixed, perc As Double
    Dim d1, d2, dblk As Short
    '   ###################################################################################################

    Try

      rxModif = False
      With oStm.oLay

        For d1 = 1 To .BlockNr
          If .Block(d1).tipo <> 3 Then Continue For
          rxModif = True
          dblk = 0
          ' The search walks backward for the source block; dblk stays 0 when none exists, and the
          ' functions that need source values then skip this block.
          For d2 = d1 - 1 To 1 Step -1
            If .Block(d2).tipo = 1 Or .Block(d2).tipo = 2 Then
              dblk = d2
              Exit For
            End If
          Next
          shift = 0
          ' shift maps each column of this block to the source column at the same distance from
          ' the block end; for example a source Bend of 10 and this Bend of 14 give shift 4, so
          ' column 12 reads column 8.
          If dblk > 0 Then shift = .Block(d1).Bend - .Block(dblk).Bend
          Select Case .Block(d1).BlockFunction
            Case 1
              If dblk <= 0 Then Continue For

              ' Case 1 is percent of total: each leaf value is divided by the group sum and
              ' multiplied by 100, so 1 and 3 give 25 and 75. With KeepTop set, only the first
              ' KeepTop rows are summed and written, matching the rows ArraySort keeps; a zero sum
              ' leaves the column untouched.
              Dim ColLimit As Integer = numEls
              If .KeepTop > 0 Then ColLimit = Math.Min(ColLimit, .KeepTop)
              For c = .Block(d1).Bini + 1 To .Block(d1).Bend
                r = c - shift
                TotFixed = 0.0#
                For el = 1 To ColLimit
                  DataColumnNr = .SpreadRatLng(8, r1 - 1 + el)
                  TotFixed = TotFixed + CDbl(.ValuesN(DataColumnNr, r))
                Next
                If TotFixed = 0.0# Then Continue For
                For el = 1 To ColLimit
                  DataColumnNr = .SpreadRatLng(8, r1 - 1 + el)
                  .ValuesN(DataColumnNr, c) = .ValuesN(DataColumnNr, r) / TotFixed * 100
                Next
                If .Block(d1).tot Then
                  .ValuesN(rTot, c) = 100
                End If

              Next

            ' Case 2 is cumulative percent: it is the running sum of each row's share, so values 1
            ' and 3 give 25 and then 100, and a zero group sum skips the column.
            Case 2
              If dblk <= 0 Then Continue For
              For c = .Block(d1).Bini + 1 To .Block(d1).Bend
                r = c - shift
                TotFixed = 0.0#
                For el = 1 To numEls
                  DataColumnNr = .SpreadRatLng(8, r1 - 1 + el)
                  TotFixed = TotFixed + CDbl(.ValuesN(DataColumnNr, r))
                Next
                If TotFixed = 0.0# Then Continue For
                line = 0.0# : perc = 0.0#
                For el = 1 To numEls
                  DataColumnNr = .SpreadRatLng(8, r1 - 1 + el)
                  perc = CDbl(.ValuesN(DataColumnNr, r)) / TotFixed * 100
                  .ValuesN(DataColumnNr, c) = line + perc
                  line += perc
                Next
                If .Block(d1).tot Then
                  .ValuesN(rTot, c) = 100
                End If
              Next
            ' Case 3 is rank: each leaf gets its position 1..numEls and the total gets numEls; no
            ' source block is needed, so dblk is not checked.
            Case 3
              For c = .Block(d1).Bini + 1 To .Block(d1).Bend
                r = c - shift
                For el = 1 To numEls
                  DataColumnNr = .SpreadRatLng(8, r1 - 1 + el)
                  .ValuesN(DataColumnNr, c) = el
                Next
                If .Block(d1).tot Then
                  .ValuesN(rTot, c) = numEls
                End If
              Next

            ' Case 4 is position as a percentage, el / numEls × 100, so four rows give 25, 50, 75
            ' and 100 and the total gets 100.
            Case 4
              For c = .Block(d1).Bini + 1 To .Block(d1).Bend
                r = c - shift
                TotFixed = CDbl(numEls)
                If TotFixed = 0.0# Then Continue For
                For el = 1 To numEls
                  DataColumnNr = .SpreadRatLng(8, r1 - 1 + el)
                  .ValuesN(DataColumnNr, c) = CDbl(el) / TotFixed * 100
                Next
                If .Block(d1).tot Then
                  .ValuesN(rTot, c) = 100
                End If
              Next
            ' Case 5 is a running sum of source values divided by the source block factor, e.g.
            ' values 2, 3 with factor 1 give 2 and 5.
            Case 5
              If dblk <= 0 Then Continue For
              For c = .Block(d1).Bini + 1 To .Block(d1).Bend
                r = c - shift
                line = 0.0# : perc = 0.0#
                For el = 1 To numEls
                  DataColumnNr = .SpreadRatLng(8, r1 - 1 + el)
                  perc = CDbl(.ValuesN(DataColumnNr, r)) / .Block(dblk).factor
                  .ValuesN(DataColumnNr, c) = line + perc
                  line += perc
                Next
                ' The total row receives the last running value, because DataColumnNr still holds
                ' the last leaf's row after the loop.
                If .Block(d1).tot Then
                  .ValuesN(rTot, c) = .ValuesN(DataColumnNr, c)
                End If
              Next
            ' Case 6 classifies by cumulative share, only when a sort column is active: rows while
            ' the running share stays at or under 80 get 1, those up to 95 get 2, and the rest get
            ' 3. Shares 70, 20, 10 give 1 (70), 2 (90) and 3 (100). The test includes the row's
            ' own share, so a first row of 85 gets 2.
            Case 6
              '*** comparto max 80-95-100
              If dblk <= 0 Or .SortCol <= 0 Then Continue For
              For c = .Block(d1).Bini + 1 To .Block(d1).Bend
                r = c - shift
                TotFixed = 0.0#
                For el = 1 To numEls
                  DataColumnNr = .SpreadRatLng(8, r1 - 1 + el)
                  TotFixed = TotFixed + CDbl(.ValuesN(DataColumnNr, r))
                Next
                If TotFixed = 0.0# Then Continue For
                line = 0.0# : perc = 0.0#
                For el = 1 To numEls
                  DataColumnNr = .SpreadRatLng(8, r1 - 1 + el)
                  perc = CDbl(.ValuesN(DataColumnNr, r)) / TotFixed * 100
                  If line + perc <= 80 Then
                    .ValuesN(DataColumnNr, c) = 1
                  ElseIf line + perc <= 95 Then
                    .ValuesN(DataColumnNr, c) = 2
                  Else
                    .ValuesN(DataColumnNr, c) = 3
                  End If
                  line += perc
                Next

              Next

            ' Case 100 computes the same running sum divided by the source factor as case 5,
            ' including the total row taking the last running value.
            Case 100
              If dblk <= 0 Then Continue For
              For c = .Block(d1).Bini + 1 To .Block(d1).Bend
                r = c - shift
                line = 0.0# : perc = 0.0#
                For el = 1 To numEls
                  DataColumnNr = .SpreadRatLng(8, r1 - 1 + el)
                  perc = CDbl(.ValuesN(DataColumnNr, r)) / .Block(dblk).factor
                  .ValuesN(DataColumnNr, c) = line + perc
                  line += perc
                Next
                If .Block(d1).tot Then
                  .ValuesN(rTot, c) = .ValuesN(DataColumnNr, c)
                End If
              Next

          End Select
        Next
      End With
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Computes summary functions on blocks of tipo BlockTipo whose absolute SummaryFunction is above
  ''' 20 and at most 40 and whose typ is at most 4. The codes are 21 min, 22 max, 23 sum, 24 mean,
  ''' 25 count and 26 sample standard deviation, each applied to values divided by the block factor.
  ''' With down entities, the first pass runs down each column into the total row closing each group
  ''' of leaf rows. For blocks on an across axis with RowTot, the second pass runs along each leaf
  ''' row into the T or G column closing each group of V columns. A negative code also copies the
  ''' result over the group's own cells.
  ''' </summary>
  Private Sub SummaryFunction(ByVal oStm As oStmType, ByVal BlockTipo As Short)
    ' ###################################################################################################
    Dim DataColumnNr As Integer
    Dim r As Integer
    Dim wVal, sumVal As Double
    Dim wValMin, wValMax As Double
    Dim d1 As Short
    Dim d2, d3, d4 As Integer
    Dim posRowIni As Integer
    '   ###################################################################################################

    ' se DwnTot true, va cambiato
    If oStm.oLay.EntsDwnNr = 0 Then
      ' Without down entities posRowIni is 3, so the row-wise pass below covers rows 1 and 2; with
      ' down entities it is ValuesRN, the final total row, and reaching it closes the last group
      ' even without a negative rife.
      posRowIni = 3
    Else
      posRowIni = oStm.oLay.ValuesRN
    End If

    If oStm.oLay.EntsDwnNr > 0 Then

      With oStm.oLay
        Try

          For d1 = 1 To .BlockNr

            If .Block(d1).SummaryFunction = 0 Then Continue For
            If .Block(d1).tipo <> BlockTipo Then Continue For
            ' Blocks with typ above 4 are left to other routines; only codes 21 to 26 have a Case
            ' below, so other values in range do nothing.
            If .Block(d1).typ > 4 Then Continue For

            If Math.Abs(.Block(d1).SummaryFunction) <= 20 OrElse Math.Abs(.Block(d1).SummaryFunction) > 40 Then
              Continue For
            End If

            Dim sFunctionAlgo As Short = Math.Abs(.Block(d1).SummaryFunction)
            Dim bolMulti As Boolean = (.Block(d1).SummaryFunction < 0)
            Select Case sFunctionAlgo
              Case 21, 22
                ' MIN o MAX
                For d2 = .Block(d1).Bini + 1 To .Block(d1).Bend
                  wVal = 0
                  d3 = 0
                  wValMin = Double.MaxValue
                  wValMax = Double.MinValue

                  ' A leaf row feeds the accumulators; zero values are ignored, so they affect
                  ' neither min, max nor the count d3.
                  For r = 2 To posRowIni
                    If .ValuesROW(r).rife > 0 Then
                      ' 6-11-2017
                      DataColumnNr = .ValuesROW(r).Vrow
                      wVal = .ValuesN.DBL(DataColumnNr, d2) / .Block(d1).factor
                      If wVal <> 0.0# Then
                        wValMin = Math.Min(wValMin, wVal)
                        wValMax = Math.Max(wValMax, wVal)
                        d3 += 1
                      End If

                    ElseIf d3 > 0 Then
                      ' At a total row, or at the last row, the group result is written only if at
                      ' least one nonzero value was seen; otherwise the total row is left as it
                      ' was.
                      If .ValuesROW(r).rife < 0 OrElse r = posRowIni Then
                        DataColumnNr = .ValuesROW(r).Vrow

                        If sFunctionAlgo = 21 Then
                          .ValuesN.DBL(DataColumnNr, d2) = wValMin
                        Else
                          .ValuesN.DBL(DataColumnNr, d2) = wValMax
                        End If

                        ' The copy-back for a negative code runs only when no across axis applies;
                        ' it walks up from the total row over consecutive leaf rows and stops at
                        ' the first row with rife 0 or below, the group's opening row.
                        If bolMulti AndAlso .EntsAcrNr = 0 AndAlso .Block(d1).AcrDDe = 0 Then
                          For d4 = r - 1 To 1 Step -1
                            If .ValuesROW(d4).rife <= 0 Then Exit For
                            DataColumnNr = .ValuesROW(d4).Vrow
                            If sFunctionAlgo = 21 Then
                              .ValuesN.DBL(DataColumnNr, d2) = wValMin
                            Else
                              .ValuesN.DBL(DataColumnNr, d2) = wValMax
                            End If
                          Next
                        End If

                        wValMin = Double.MaxValue
                        wValMax = Double.MinValue
                        d3 = 0
                      End If
                    End If
                  Next
                Next

              Case 23, 24
                ' SOMMA o MEDIA
                For d2 = .Block(d1).Bini + 1 To .Block(d1).Bend
                  sumVal = 0
                  wVal = 0.0#
                  d3 = 0
                  For r = 2 To posRowIni
                    If .ValuesROW(r).rife > 0 Then
                      DataColumnNr = .ValuesROW(r).Vrow
                      ' 6-11-2017
                      wVal = .ValuesN.DBL(DataColumnNr, d2) / .Block(d1).factor
                      ' sumVal includes zeros while d3 counts only nonzero values, so the mean
                      ' ignores zero cells: values 4, 0, 8 give sum 12 and mean 12 / 2 = 6.
                      sumVal += wVal
                      If wVal <> 0.0# Then d3 += 1
                    ElseIf d3 > 0 Then
                      If .ValuesROW(r).rife < 0 OrElse r = posRowIni Then

                        DataColumnNr = .ValuesROW(r).Vrow
                        If sFunctionAlgo = 23 Then
                          .ValuesN.DBL(DataColumnNr, d2) = sumVal
                        Else
                          .ValuesN.DBL(DataColumnNr, d2) = sumVal / d3
                        End If

                        If bolMulti AndAlso .EntsAcrNr = 0 AndAlso .Block(d1).AcrDDe = 0 Then
                          For d4 = r - 1 To 1 Step -1
                            If .ValuesROW(d4).rife <= 0 Then Exit For
                            DataColumnNr = .ValuesROW(d4).Vrow
                            If sFunctionAlgo = 23 Then
                              .ValuesN.DBL(DataColumnNr, d2) = sumVal
                            Else
                              .ValuesN.DBL(DataColumnNr, d2) = sumVal / d3
                            End If
                          Next
                        End If

                        sumVal = 0
                        d3 = 0
                      End If
                    End If
                  Next
                Next

              Case 25
                ' CONTA
                For d2 = .Block(d1).Bini + 1 To .Block(d1).Bend
                  d3 = 0
                  For r = 2 To posRowIni
                    If .ValuesROW(r).rife > 0 Then
                      DataColumnNr = .ValuesROW(r).Vrow
                      ' 6-11-2017
                      wVal = .ValuesN.DBL(DataColumnNr, d2) / .Block(d1).factor
                      If wVal <> 0.0# Then d3 += 1
                    ' Count writes at every total row, even when it is 0, unlike min, max, sum and
                    ' mean, which need a nonzero value first.
                    ElseIf .ValuesROW(r).rife < 0 OrElse r = posRowIni Then

                      DataColumnNr = .ValuesROW(r).Vrow
                      .ValuesN.DBL(DataColumnNr, d2) = d3

                      If bolMulti AndAlso .EntsAcrNr = 0 AndAlso .Block(d1).AcrDDe = 0 Then
                        For d4 = r - 1 To 1 Step -1
                          If .ValuesROW(d4).rife <= 0 Then Exit For
                          DataColumnNr = .ValuesROW(d4).Vrow
                          .ValuesN.DBL(DataColumnNr, d2) = d3
                        Next
                      End If

                      d3 = 0
                    End If
                  Next
                Next

              Case 26
                ' DEV STD
                For d2 = .Block(d1).Bini + 1 To .Block(d1).Bend
                  Dim dsList As New List(Of Double)
                  For r = 2 To posRowIni
                    If .ValuesROW(r).rife > 0 Then

                      DataColumnNr = .ValuesROW(r).Vrow
                      ' 6-11-2017
                      dsList.Add(.ValuesN.DBL(DataColumnNr, d2) / .Block(d1).factor)

                    ElseIf (.ValuesROW(r).rife < 0 OrElse r = posRowIni) AndAlso dsList.Count > 0 Then
                      Dim dsArr As Double() = dsList.ToArray
                      Dim mediaX As Double = dsArr.Average
                      ' This is the sample deviation dividing by n − 1: values 2, 4, 6 have mean
                      ' 4, squared deviations 4 + 0 + 4 = 8, 8 / 2 = 4, root 2. Zeros are included
                      ' here, unlike min, max and mean.
                      Dim stDev As Double = Math.Sqrt(dsArr.Select(Function(val) (val - mediaX) * (val - mediaX)).Sum / (dsArr.Length - 1))
                      DataColumnNr = .ValuesROW(r).Vrow
                      .ValuesN.DBL(DataColumnNr, d2) = stDev

                      If bolMulti AndAlso .EntsAcrNr = 0 AndAlso .Block(d1).AcrDDe = 0 Then
                        For d4 = r - 1 To 1 Step -1
                          If .ValuesROW(d4).rife <= 0 Then Exit For
                          DataColumnNr = .ValuesROW(d4).Vrow
                          .ValuesN.DBL(DataColumnNr, d2) = stDev
                        Next
                      End If

                      dsList = New List(Of Double)
                    End If
                  Next
                Next
            End Select


          Next
        Catch ex As Exception

        End Try
      End With

    End If


    With oStm.oLay
      Try

        For d1 = 1 To .BlockNr

          ' Row-wise summaries apply only when the layout has across entities or the block has its
          ' own across entity, and only for blocks with RowTot set.
          If .EntsAcrNr = 0 AndAlso .Block(d1).AcrDDe = 0 Then Continue For

          If .Block(d1).SummaryFunction = 0 Then Continue For
          If .Block(d1).tipo <> BlockTipo Then Continue For
          If .Block(d1).typ > 4 Then Continue For

          If Math.Abs(.Block(d1).SummaryFunction) <= 20 OrElse Math.Abs(.Block(d1).SummaryFunction) > 40 OrElse
            Not .Block(d1).RowTot Then
            Continue For
          End If

          Dim sFunctionAlgo As Short = Math.Abs(.Block(d1).SummaryFunction)
          Dim bolMulti As Boolean = (.Block(d1).SummaryFunction < 0)
          Select Case sFunctionAlgo
            Case 21, 22
              ' MIN o MAX
              For r = 1 To posRowIni - 1
                ' Only leaf rows (rife above 0) get row-wise results; total rows keep whatever the
                ' first pass wrote into them.
                If .ValuesROW(r).rife > 0 Then
                  DataColumnNr = .ValuesROW(r).Vrow
                  sumVal = 0.0# : wVal = 0.0# : wValMin = Double.MaxValue : wValMax = Double.MinValue

                  For d2 = .Block(d1).Bini + 1 To .Block(d1).Bend
                    If .ValuesCOL(d2).LTVG = "V" Then
                      wVal = .ValuesN.DBL(DataColumnNr, d2) / .Block(d1).factor
                      If wVal <> 0.0# Then
                        wValMin = Math.Min(wValMin, wVal)
                        wValMax = Math.Max(wValMax, wVal)
                      End If
                    ' A T or G column, or the block's last column, closes the group of V columns
                    ' to its left and receives the result; the accumulators restart after it.
                    ElseIf .ValuesCOL(d2).LTVG = "T" OrElse .ValuesCOL(d2).LTVG = "G" OrElse d2 = .Block(d1).Bend Then
                      If sFunctionAlgo = 21 Then
                        .ValuesN.DBL(DataColumnNr, d2) = wValMin
                      Else
                        .ValuesN.DBL(DataColumnNr, d2) = wValMax
                      End If
                      If bolMulti Then
                        ' The copy-back walks left over the group's V columns and stops at the
                        ' first column that is not V, so neighbouring groups are untouched.
                        For d0 = d2 - 1 To 1 Step -1
                          If .ValuesCOL(d0).LTVG <> "V" Then Exit For
                          If sFunctionAlgo = 21 Then
                            .ValuesN.DBL(DataColumnNr, d0) = wValMin
                          Else
                            .ValuesN.DBL(DataColumnNr, d0) = wValMax
                          End If
                        Next

                      End If

                      wValMin = Double.MaxValue : wValMax = Double.MinValue
                    End If
                  Next
                End If
              Next
            Case 23, 24
              ' SOMMA o MEDIA
              For r = 1 To posRowIni - 1
                If .ValuesROW(r).rife > 0 Then
                  DataColumnNr = .ValuesROW(r).Vrow
                  sumVal = 0.0# : wVal = 0.0# : d3 = 0
                  For d2 = .Block(d1).Bini + 1 To .Block(d1).Bend
                    If .ValuesCOL(d2).LTVG = "V" Then
                      wVal = .ValuesN.DBL(DataColumnNr, d2) / .Block(d1).factor
                      sumVal += wVal
                      If wVal <> 0.0# Then d3 += 1
                    ElseIf d3 > 0 Then
                      ' Sum and mean are written only when the group had a nonzero value; the mean
                      ' divides by that nonzero count, as in the column pass.
                      If .ValuesCOL(d2).LTVG = "T" OrElse .ValuesCOL(d2).LTVG = "G" OrElse d2 = .Block(d1).Bend Then
                        If sFunctionAlgo = 23 Then
                          .ValuesN.DBL(DataColumnNr, d2) = sumVal
                        Else
                          .ValuesN.DBL(DataColumnNr, d2) = sumVal / d3
                        End If

                        If bolMulti Then
                          For d0 = d2 - 1 To 1 Step -1
                            If .ValuesCOL(d0).LTVG <> "V" Then Exit For
                            If sFunctionAlgo = 23 Then
                              .ValuesN.DBL(DataColumnNr, d0) = sumVal
                            Else
                              .ValuesN.DBL(DataColumnNr, d0) = sumVal / d3
                            End If
                          Next
                        End If

                        sumVal = 0.0# : d3 = 0
                      End If
                    End If
                  Next
                End If
              Next
            Case 25
              ' CONTA
              For r = 1 To posRowIni - 1
                If .ValuesROW(r).rife > 0 Then
                  DataColumnNr = .ValuesROW(r).Vrow
                  d3 = 0
                  For d2 = .Block(d1).Bini + 1 To .Block(d1).Bend
                    If .ValuesCOL(d2).LTVG = "V" Then
                      wVal = .ValuesN.DBL(DataColumnNr, d2) / .Block(d1).factor
                      If wVal <> 0.0# Then d3 += 1
                    ElseIf .ValuesCOL(d2).LTVG = "T" OrElse .ValuesCOL(d2).LTVG = "G" OrElse d2 = .Block(d1).Bend Then
                      ' The row-wise count is written at each closing column even when it is 0.
                      .ValuesN.DBL(DataColumnNr, d2) = d3
                      If bolMulti Then
                        For d0 = d2 - 1 To 1 Step -1
                          If .ValuesCOL(d0).LTVG <> "V" Then Exit For
                          .ValuesN.DBL(DataColumnNr, d0) = d3
                        Next
                      End If
                      d3 = 0
                    End If
                  Next
                End If
              Next
            Case 26
              ' DEV STD

              For r = 1 To posRowIni - 1
                If .ValuesROW(r).rife > 0 Then
                  DataColumnNr = .ValuesROW(r).Vrow
                  Dim dsList As New List(Of Double)
                  For d2 = .Block(d1).Bini + 1 To .Block(d1).Bend
                    If .ValuesCOL(d2).LTVG = "V" Then
                      dsList.Add(.ValuesN.DBL(DataColumnNr, d2) / .Block(d1).factor)

                    ElseIf .ValuesCOL(d2).LTVG = "T" OrElse .ValuesCOL(d2).LTVG = "G" OrElse d2 = .Block(d1).Bend Then
                      Dim dsArr As Double() = dsList.ToArray
                      Dim mediaX As Double = dsArr.Average
                      Dim stDev As Double = Math.Sqrt(dsArr.Select(Function(val) (val - mediaX) * (val - mediaX)).Sum / (dsArr.Length - 1))
                      DataColumnNr = .ValuesROW(r).Vrow
                      ' The row-wise deviation uses the same n − 1 formula on all values of the
                      ' group, zeros included.
                      .ValuesN.DBL(DataColumnNr, d2) = stDev
                      If bolMulti Then
                        For d0 = d2 - 1 To 1 Step -1
                          If .ValuesCOL(d0).LTVG <> "V" Then Exit For
                          .ValuesN.DBL(DataColumnNr, d0) = stDev
                        Next
                      End If
                      sumVal = 0.0# : d3 = 0
                      dsList = New List(Of Double)
                    End If
                  Next
                End If
              Next
          End Select
        Next

      Catch ex As Exception

      End Try
    End With

  End Sub

  ''' <summary>
  ''' Sorts one group of leaf rows in the spread by the value in column SortCol and rewrites their
  ''' spread slots in sorted order. The numEls rows from spread position r1 are keyed and ordered by
  ''' NdxSortDoDbl or NdxSortDoStr into arrayNewDataPointer, 1-based positions in the original
  ''' order. Rows are then copied back from saved copies so that no move overwrites a row not yet
  ''' read. Fewer than two rows leave everything as is.
  ''' </summary>
  Private Sub ArraySort(oStm As oStmType, ByRef rx As Integer, ByRef rxModif As Boolean, numEls As Integer, r1 As Integer, r2 As Integer)
    ' ###################################################################################################
    Dim arrayNewDataPointer As Integer()
    Dim srcH, dstH As Integer
    Dim c, d1 As Integer
    Dim col As Short
    Dim bolDbl, bolDta, bolAsDbl As Boolean
    Dim SortBlkHDRasString As Boolean
    '   ###################################################################################################

    Dim arrdblX() As NdxSortDblClass : Dim arrstrX() As NdxSortStrClass

    rxModif = False
    If numEls >= 2 Then
      Dim colConvertH(8, r2) As Integer
      Dim rowConvert(r2) As String
      arrayNewDataPointer = New Integer(numEls) {}

      ' The key type comes from the sort block. AsDbl forces numeric keys read through
      ' ValuesN.DBL. Otherwise the first non-empty cell decides: a Date sorts by its OLE
      ' Automation date number, a String sorts as text, and anything else sorts as a Double.
      bolDbl = True
      bolAsDbl = oStm.oLay.Block(oStm.oLay.SortBlk).AsDbl
      SortBlkHDRasString = False

      ' verifichiamo se HDR ha o meno varia come trimmato e maiuscolo/minuscolo
      If bolAsDbl Then
        bolDbl = True
        SortBlkHDRasString = False
      Else

        bolDta = False
        For c = 1 To numEls
          d1 = oStm.oLay.SpreadRatLng(8, r1 - 1 + c)
          If Not IsNothing(oStm.oLay.ValuesN(d1, oStm.oLay.SortCol)) Then
            If TypeOf oStm.oLay.ValuesN(d1, oStm.oLay.SortCol) Is Date Then
              bolDta = True : SortBlkHDRasString = True
              Exit For
            ElseIf TypeOf oStm.oLay.ValuesN(d1, oStm.oLay.SortCol) Is String Then
              bolDta = True : bolDbl = False
              Exit For
            Else
              bolDta = True
              Exit For
            End If
          End If
        Next

        ' When every cell of the column is empty the group keeps its order, rxModif stays False
        ' and the spread is untouched.
        If Not bolDta Then
          ' se tutti valori sono NULL
          Exit Sub
        End If

      End If

      If bolDbl Then
        ReDim arrdblX(numEls - 1)
      Else
        ReDim arrstrX(numEls - 1)
      End If

      If bolAsDbl Then
        For c = 1 To numEls
          arrayNewDataPointer(c) = c
          d1 = oStm.oLay.SpreadRatLng(8, r1 - 1 + c)
          arrdblX(c - 1) = New NdxSortDblClass(oStm.oLay.ValuesN.DBL(d1, oStm.oLay.SortCol), c)
          For col = 0 To 8
            colConvertH(col, r1 - 1 + c) = oStm.oLay.SpreadRatLng(col, r1 - 1 + c)
          Next
          rowConvert(r1 - 1 + c) = oStm.oLay.SpreadRatStr(r1 - 1 + c)
        Next
      Else
        For c = 1 To numEls
          arrayNewDataPointer(c) = c
          d1 = oStm.oLay.SpreadRatLng(8, r1 - 1 + c)
          ' Empty cells get key 0 or an empty string, depending on the key type, so they sort
          ' together at one end.
          If IsNothing(oStm.oLay.ValuesN(d1, oStm.oLay.SortCol)) Then
            If bolDbl Then
              arrdblX(c - 1) = New NdxSortDblClass(0.0#, c)
            Else
              arrstrX(c - 1) = New NdxSortStrClass(String.Empty, c)
            End If
          Else
            If bolDbl Then
              If SortBlkHDRasString Then
                arrdblX(c - 1) = New NdxSortDblClass(CDbl(oStm.oLay.ValuesN(d1, oStm.oLay.SortCol).ToOADate), c)
              Else
                arrdblX(c - 1) = New NdxSortDblClass(CDbl(oStm.oLay.ValuesN(d1, oStm.oLay.SortCol)), c)
              End If
            Else
              arrstrX(c - 1) = New NdxSortStrClass(oStm.oLay.ValuesN(d1, oStm.oLay.SortCol).ToString, c)
            End If
          End If

          For col = 0 To 8
            colConvertH(col, r1 - 1 + c) = oStm.oLay.SpreadRatLng(col, r1 - 1 + c)
          Next
          rowConvert(r1 - 1 + c) = oStm.oLay.SpreadRatStr(r1 - 1 + c)
        Next
      End If

      If bolDbl Then
        ' Not SortAscend is passed as the descending flag, so SortAscend False yields a descending
        ' order.
        NdxSortDoDbl(arrdblX, arrayNewDataPointer, numEls, Not oStm.oLay.SortAscend)
      Else
        NdxSortDoStr(arrstrX, arrayNewDataPointer, numEls, Not oStm.oLay.SortAscend)
      End If

      Dim rowInizioRowTot As Integer = oStm.oLay.KeepTop
      ' With KeepTop set and smaller than numEls, only the top KeepTop rows are written back.
      ' Example: 10 leaf rows with KeepTop 3 write back 3 rows and reduce rx by 7, so the caller's
      ' next spread slot follows the third kept row.
      If rowInizioRowTot > 0 And numEls > rowInizioRowTot Then
        rxModif = True
        rx = rx - (numEls - oStm.oLay.KeepTop)
      Else
        rowInizioRowTot = numEls
      End If

      For c = 1 To rowInizioRowTot
        dstH = r1 - 1 + c : srcH = r1 - 1 + arrayNewDataPointer(c)
        ' Slots 0 to 5, 7 and 8 move with the row; slot 6 is not copied and keeps the value
        ' already held at the destination position.
        For col = 0 To 5
          oStm.oLay.SpreadRatLng(col, dstH) = colConvertH(col, srcH)
        Next

        oStm.oLay.SpreadRatStr(dstH) = rowConvert(srcH)

        Dim rifeX As Integer = colConvertH(8, srcH)
        Dim rifeY As Integer = colConvertH(7, srcH)
        oStm.oLay.SpreadRatLng(8, dstH) = rifeX
        oStm.oLay.SpreadRatLng(7, dstH) = rifeY
        ' The SSrow of the ValuesROW entry named in slot 7 is set to the row's new spread
        ' position, so lookups from values rows to spread rows stay consistent.
        oStm.oLay.ValuesROW(rifeY).SSrow = dstH
      Next

      ' With KeepTotals the cut rows are blanked in the spread and detached from it (Vrow, RowOk
      ' and SSrow 0), so later total passes, which need Vrow above 0, skip them.
      If rxModif = True And oStm.oLay.KeepTotals = True Then
        For c = rowInizioRowTot + 1 To numEls
          dstH = r1 - 1 + c : srcH = r1 - 1 + arrayNewDataPointer(c)
          Dim rifeY As Integer = colConvertH(7, srcH)
          For col = 0 To 8
            oStm.oLay.SpreadRatLng(col, dstH) = 0
          Next
          oStm.oLay.SpreadRatStr(dstH) = String.Empty
          oStm.oLay.ValuesROW(rifeY).Vrow = 0
          oStm.oLay.ValuesROW(rifeY).RowOk = 0
          oStm.oLay.ValuesROW(rifeY).SSrow = 0
        Next
      End If

    End If
  End Sub

  ''' <summary>
  ''' Fills V columns of twin blocks (IsTwinQDR) by asking Lay_Rga4.GetValueFromSidxes for each leaf
  ''' row, with NE_X mapping each entity DDe to the element that row and column stand for. Rows are
  ''' walked top-down, so the element recorded from each total row stays in NE_X for the leaf rows
  ''' beneath it. On Error Resume Next makes any failing statement be skipped and execution continue
  ''' with the next one.
  ''' </summary>
  Public Sub LancioTwinQDR(oStm As oStmType)

    ' ###########################################
    With oStm.oLay
      ' ###########################################
      On Error Resume Next

      Dim NE_X As New Dictionary(Of Short, Integer)


      For blk As Short = 1 To .BlockNr
        If .Block(blk).IsTwinQDR Then
          For c = .Block(blk).Bini + 1 To .Block(blk).Bend
            If .ValuesCOL(c).LTVG = "V" Then

              If .EntsAcrNr > 0 Then
                Dim ordXcol As Integer = .ValuesCOL(c).eidx
                ' Only the innermost across entity is taken from the column's eidx; outer across
                ' levels are not set in NE_X here.
                NE_X(.Ents(.EntsDwnNr + .EntsAcrNr).DDe) = ordXcol
              End If

              For r = 2 To .ValuesRN - 1

                Dim RowRif As Integer = .ValuesROW(r).Vrow

                If .ValuesROW(r).rife < 0 Then

                  ' For a total row, rife \ 1000 is the NED index that gives the element, and
                  ' (rife Mod 1000) \ 10 is the entity position; for example −7021 maps position 2
                  ' to the element of NED 7.
                  Dim rifeIdx As Integer = Math.Abs(.ValuesROW(r).rife)
                  Dim RowRife As Integer = rifeIdx \ 1000
                  Dim RowLevel As Integer = Math.Abs(.NED(RowRife).idx)
                  rifeIdx = rifeIdx Mod 1000
                  rifeIdx = rifeIdx \ 10
                  ' modifica 11/06/2016
                  NE_X(.Ents(rifeIdx).DDe) = RowLevel

                ElseIf .ValuesROW(r).rife > 0 Then

                  Dim rifeIdx As Integer = Math.Abs(.ValuesROW(r).rife)
                  ' For a leaf row, the element of the innermost down entity is its NED idx made
                  ' positive.
                  rifeIdx = Math.Abs(.NED(rifeIdx).idx)
                  NE_X(.Ents(.EntsDwnNr).DDe) = rifeIdx

                  Dim DDv As DDvType = oStm.oDtb.DDv(.Block(blk).DDv)
                  .ValuesN.DBL(RowRif, c) = Lay_Rga4.GetValueFromSidxes(oStm, DDv, 0, 0, NE_X, .Block(blk))

                End If

              Next

            End If

          Next

        End If

      Next

    End With

  End Sub

  ''' <summary>
  ''' Reports whether the layout has any tipo 6 block and, if so, presets the typ of each tipo 6
  ''' block that has an entity. The typ is 5 when that entity is on a row or column axis, or when a
  ''' DDr relationship links a row or column entity (idxl) to it (idxm); otherwise it is 1. It
  ''' returns False only when there is no tipo 6 block, and Lancio then skips LancioTipo6.
  ''' </summary>
  Public Function LancioTipo6ask(oStm As oStmType) As Boolean

    ' ###########################################
    Dim retVal As Boolean
    With oStm.oLay
      ' ###########################################
      On Error Resume Next

      Dim rfa As Integer
      Dim d2 As Short
      Dim TYP6 As Boolean = False

      For d2 = 1 To .BlockNr
        If .Block(d2).tipo = 6 Then TYP6 = True
      Next

      If Not TYP6 Then Return False

      retVal = True

      For d2 = 1 To .BlockNr
        If .Block(d2).tipo = 6 And .Block(d2).DDe > 0 Then
          Dim ddeSEL As Short = .Block(d2).DDe
          If ddeSEL = 0 Then
            For d1 = 1 To oStm.oDtb.DDeNr
              If UCase(Trim(oStm.oDtb.DDe(d1).est)) = UCase(Trim(.Block(d2).est)) Then
                ddeSEL = d1
                Exit For
              End If
            Next
          End If
          Dim typeSEL As Short = 1

          ' Every row and column entity is checked; either the entity itself or a DDr link from it
          ' makes the block typ 5.
          If ddeSEL <> 0 Then
            For d1 = 1 To .EntsDwnNr + .EntsAcrNr
              If .Ents(d1).DDe = ddeSEL Then
                typeSEL = 5
                Exit For
              Else
                For rfa = 1 To oStm.oDtb.DDrNr
                  If oStm.oDtb.DDr(rfa).idxl = .Ents(d1).idx And oStm.oDtb.DDr(rfa).idxm = oStm.oDtb.DDe(ddeSEL).idx Then
                    typeSEL = 5
                    Exit For
                  End If
                Next
              End If
            Next
          End If
          .Block(d2).typ = typeSEL


        End If
      Next

      Return retVal
    End With
  End Function


  ''' <summary>
  ''' Fills tipo 6 blocks with the element that a chosen entity takes in each cell, as display text
  ''' or, while Beam runs, as an index. It switches every entity to idx indexing, runs LancioCatRat
  ''' without filters to build the spread it reads rows from, and calls SelPush. For each tipo 6
  ''' block it resolves the entity, decides whether the entity follows rows, columns, both or
  ''' neither, and writes values through LancioTipo6Do or LancioTipo6Beam. At the end SelPush runs
  ''' again and ENTindex restores each entity's index. The function returns False when there is no
  ''' tipo 6 block.
  ''' </summary>
  Public Function LancioTipo6(oStm As oStmType,
                              Optional ByRef CatRatDone As Boolean = False,
                              Optional ByRef TotRedo As Boolean = False) As Boolean
    ' ###########################################
    ' false  se pagina vuota
    ' true se esito ok
    Dim retVal As Boolean

    Dim rfa, r, c, col, d3 As Integer
    Dim d1, d2, lev As Short
    Dim MoreSidx() As Integer
    Dim ENT_done(32) As Short
    Dim NED_done(32) As Integer
    Dim typ6 As Boolean
    Dim ddeSEL, algTyp6, typeSEL, rowX, rowY, colX, colY As Short
    Dim entIsAboveR, entIsAboveC As Boolean
    Dim wValue As String
    Dim moreCur, parRifSidx, beamValue As Integer

    With oStm.oLay
      ' ###########################################
      On Error Resume Next


      CatRatDone = False
      typ6 = False

      For d2 = 1 To .BlockNr
        If .Block(d2).tipo = 6 Then typ6 = True
      Next
      If Not typ6 Then Return False


      retVal = True

      For d3 = 1 To oStm.oDtb.DDeNr
        oStm.SessionDTB.oEnt(d3).Index = ENTindexEnum.idx
      Next

      LancioCatRat(oStm, TotRedo, False)

      ' Without filters or sorting, the spread built here is final, unless formula blocks
      ' follow: Lancio builds it again once they have values.
      If Not .CndOn And .SortBlk = 0 And .SortCol = 0 Then
        CatRatDone = True
      Else
        CatRatDone = False
      End If

      SelPush(oStm, "Push")

      For d2 = 1 To .BlockNr

        If .Block(d2).tipo = 6 And .Block(d2).DDe > 0 Then

          MoreSidx = Nothing

          ' 27-1-2016
          ' recupero entità di riferimento
          ddeSEL = .Block(d2).DDe
          ' est is compared trimmed and upper-cased with the block's est; the first matching
          ' entity replaces the block's DDe as the entity to show.
          For d1 = 1 To oStm.oDtb.DDeNr
            If UCase(Trim(oStm.oDtb.DDe(d1).est)) = UCase(Trim(.Block(d2).est)) Then
              ddeSEL = d1
              Exit For
            End If
          Next

          algTyp6 = .Block(d2).AlgTyp

          entIsAboveR = False
          entIsAboveC = False
          typeSEL = 1

          ' prima passata DATE => calcolo EIDX
          ' per by R oppure BY C

          If ddeSEL <> 0 Then
            ' entIsAboveR or entIsAboveC becomes True when the entity shares a non-zero Tree with
            ' a row (Grp 1) or column (Grp 2) entity, or, for an entity outside any tree, when it
            ' is that very entity.
            For d1 = 1 To .EntsDwnNr + .EntsAcrNr
              If oStm.oDtb.DDe(ddeSEL).Tree <> 0 And oStm.oDtb.DDe(ddeSEL).Tree = oStm.oDtb.DDe(.Ents(d1).DDe).Tree Then
                If .Ents(d1).Grp = 1 Then
                  entIsAboveR = True
                End If
                If .Ents(d1).Grp = 2 Then
                  entIsAboveC = True
                End If
              ElseIf oStm.oDtb.DDe(ddeSEL).Tree = 0 And ddeSEL = .Ents(d1).DDe Then
                If .Ents(d1).Grp = 1 Then
                  entIsAboveR = True
                End If
                If .Ents(d1).Grp = 2 Then
                  entIsAboveC = True
                End If
              End If

              ' When the entity itself is on an axis, typ is 5 and there is no relationship to
              ' follow, so the relationship fields are cleared and the search stops.
              If .Ents(d1).DDe = ddeSEL Then
                typeSEL = 5
                rowX = 0 : rowY = 0 : colX = 0 : colY = 0
                Exit For
              End If
              For rfa = 1 To oStm.oDtb.DDrNr
                ' For a relationship from a down entity, the DDr index (rowX), its offs (rowY),
                ' the entity position (colX) and its DDe (colY) are remembered for MoreSidx; a
                ' relationship from an across entity only sets typ 5.
                If oStm.oDtb.DDr(rfa).idxl = .Ents(d1).idx And oStm.oDtb.DDr(rfa).idxm = oStm.oDtb.DDe(ddeSEL).idx Then
                  typeSEL = 5
                  If d1 <= .EntsDwnNr Then
                    rowX = rfa : rowY = oStm.oDtb.DDr(rfa).offs : colX = d1 : colY = .Ents(d1).DDe
                  Else
                    Exit For
                  End If
                  Exit For
                End If
              Next
            Next
          End If
          .Block(d2).typ = typeSEL
          If typeSEL = 5 Then

            ' MoreSidx holds, per spread row, the related element read with B_RelMoreGet from the
            ' row's element of the linked down entity; LancioTipo6Do then only has to seek it.
            If entIsAboveR AndAlso colY > 0 AndAlso colX > 0 AndAlso rowX > 0 Then
              ReDim MoreSidx(.SpreadRN)

              ' If the linked entity is the innermost down entity, only its own rows get a value.
              ' For an outer entity, the value is read at its opening rows (slot 3 equals 0) and
              ' carried into every following row until the next opening row. Rows before the first
              ' opening row keep 0.
              If colX = .EntsDwnNr Then
                For r = 2 To .SpreadRN
                  If .SpreadRatLng(5, r) = colX Then
                    oStm.oDtb.ENT(colY).BIdxSeek(oStm, .SpreadRatLng(1, r))
                    If Not oStm.SessionDTB.oEnt(colY).NoMatch Then
                      MoreSidx(r) = oStm.oDtb.ENT(colY).B_RelMoreGet(oStm, rowY)
                    End If
                  End If
                Next
              Else
                For r = 2 To .SpreadRN
                  If .SpreadRatLng(5, r) = colX AndAlso .SpreadRatLng(3, r) = 0 Then
                    parRifSidx = .SpreadRatLng(1, r)
                    oStm.oDtb.ENT(colY).BIdxSeek(oStm, parRifSidx)
                    If Not oStm.SessionDTB.oEnt(colY).NoMatch Then
                      moreCur = oStm.oDtb.ENT(colY).B_RelMoreGet(oStm, rowY)
                    End If
                  End If
                  MoreSidx(r) = moreCur
                Next
              End If

            End If
          End If

          If oStm.BeamRunning Then
            ' Slot 5 is the entity position, while slots 2 and 1 are its DDe and element, so
            ' ENT_done and NED_done hold the path of elements from the outermost level down to the
            ' current row; the upper row bound depends on the block's tot.
            For r = 2 To .SpreadRN - (1 + .Block(d2).tot)
              lev = .SpreadRatLng(5, r)
              ENT_done(lev) = .SpreadRatLng(2, r)
              NED_done(lev) = .SpreadRatLng(1, r)
              ' Opening rows (level 0) get no value; closing, leaf and total rows do. In Beam mode
              ' only the block's first column is filled.
              If .SpreadRatLng(3, r) > 0 Then
                c = .SpreadRatLng(8, r)
                col = .Block(d2).Bini + 1
                If LancioTipo6Beam(oStm, beamValue, ddeSEL, algTyp6, r, col, lev, ENT_done, NED_done, entIsAboveR, entIsAboveC) Then
                  c = .SpreadRatLng(8, r)
                  .ValuesN(c, col) = beamValue
                End If
              End If
            Next

          Else

            ' When the entity follows both axes, each cell is resolved separately from its row and
            ' its column.
            If entIsAboveR And entIsAboveC Then
              For r = 2 To .SpreadRN - (1 + .Block(d2).tot)
                lev = .SpreadRatLng(5, r)
                ENT_done(lev) = .SpreadRatLng(2, r)
                NED_done(lev) = .SpreadRatLng(1, r)
                If .SpreadRatLng(3, r) > 0 Then
                  For col = .Block(d2).Bini + 1 To .Block(d2).Bend
                    If LancioTipo6Do(oStm, wValue, ddeSEL, algTyp6, r, col, lev, ENT_done, NED_done, entIsAboveR, entIsAboveC, Nothing) Then
                      c = .SpreadRatLng(8, r)
                      .ValuesN(c, col) = wValue
                    End If
                  Next
                End If
              Next
            ElseIf entIsAboveR Then
              ' When the entity follows rows only, one value is resolved per row and copied into
              ' every column of the block.
              For r = 2 To .SpreadRN - (1 + .Block(d2).tot)
                lev = .SpreadRatLng(5, r)
                ENT_done(lev) = .SpreadRatLng(2, r)
                NED_done(lev) = .SpreadRatLng(1, r)
                If .SpreadRatLng(3, r) > 0 Then
                  If LancioTipo6Do(oStm, wValue, ddeSEL, algTyp6, r, col, lev, ENT_done, NED_done, entIsAboveR, entIsAboveC, MoreSidx) Then
                    c = .SpreadRatLng(8, r)
                    For col = .Block(d2).Bini + 1 To .Block(d2).Bend
                      .ValuesN(c, col) = wValue
                    Next
                  End If
                End If
              Next
            ElseIf entIsAboveC Then
              ' When the entity follows columns only, one value is resolved per column and written
              ' into every row except opening rows.
              For col = .Block(d2).Bini + 1 To .Block(d2).Bend
                If LancioTipo6Do(oStm, wValue, ddeSEL, algTyp6, r, col, lev, ENT_done, NED_done, entIsAboveR, entIsAboveC, Nothing) Then
                  For r = 2 To .SpreadRN
                    If .SpreadRatLng(3, r) > 0 Then
                      c = .SpreadRatLng(8, r)
                      .ValuesN(c, col) = wValue
                    End If
                  Next
                End If
              Next
            Else
              ' When the entity follows neither axis, a single value fills the whole block.
              If LancioTipo6Do(oStm, wValue, ddeSEL, algTyp6, r, col, lev, ENT_done, NED_done, entIsAboveR, entIsAboveC, MoreSidx) Then
                For col = .Block(d2).Bini + 1 To .Block(d2).Bend
                  For r = 2 To .SpreadRN
                    If .SpreadRatLng(3, r) > 0 Then
                      c = .SpreadRatLng(8, r)
                      .ValuesN(c, col) = wValue
                    End If
                  Next
                Next
              End If
            End If
          End If

        End If
      Next

      SelPush(oStm, "Push")

      ' ENTindex runs for each entity, undoing the idx indexing mode set at the start of this
      ' function.
      For d3 = 1 To oStm.oDtb.DDeNr
        ENTindex(oStm, d3)
      Next
      Return retVal

    End With

  End Function

  ''' <summary>
  ''' Finds the element of entity wDDe for spread row r and column c, and returns its display text
  ''' in wValue; True means a value was found. It tries, in order: the row's own element, the
  ''' column's element, the precomputed MoreSidx, a DDr link from the group's opening row, a link
  ''' from the row entity (wx) or column entity (wy), and finally Instat, after narrowing the
  ''' selection for tree entities. wAlgTyp picks the display: 0 uses the entity's dsp, while 1, 2
  ''' and 3 pass 3, 1 and 2 to NE0DisplayRC.
  ''' </summary>
  Private Function LancioTipo6Do(oStm As oStmType, ByRef wValue As String,
                                 ByRef wDDe As Short, ByRef wAlgTyp As Short, ByRef r As Integer, ByRef c As Integer,
                                 ByRef LevCur As Short, ByRef LevE() As Short, ByRef LevX() As Integer,
                                 ByRef IsByR As Boolean, ByRef IsByC As Boolean, ByVal MoreSidx() As Integer) As Boolean

    ' ###########################################
    Dim retVal As Boolean ' = false
    With oStm.oLay
      ' ###########################################
      On Error Resume Next


      Dim d2 As Short

      Dim ENT_By_Row As Short
      Dim ENT_By_Col As Short
      Dim rifx, rify, lev As Integer
      Dim wx, wy As Short

      wValue = String.Empty

      ENT_By_Row = 0
      ENT_By_Col = 0

      ' The row entity is read from spread slot 2 and the column entity from ValuesCOL, each only
      ' for the axes the entity follows; 0 means that axis is not used.
      If IsByR Then
        ENT_By_Row = .SpreadRatLng(2, r)
      End If

      If IsByC Then
        ENT_By_Col = .ValuesCOL(c).DDe
      End If

      ' stesso campo delle righe
      If wDDe = ENT_By_Row Then
        oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, .SpreadRatLng(1, r))
        If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then

          Select Case wAlgTyp
            Case 0
              wValue = NE0DisplayRC(oStm, wDDe, oStm.oDtb.DDe(wDDe).dsp)
            Case 1
              wValue = NE0DisplayRC(oStm, wDDe, 3)
            Case 2
              wValue = NE0DisplayRC(oStm, wDDe, 1)
            Case 3
              wValue = NE0DisplayRC(oStm, wDDe, 2)
          End Select
          Return True
        End If
      Else
        ' stesso campo delle colonne
        If wDDe = ENT_By_Col Then
          oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, .ValuesCOL(c).eidx)
          If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then

            Select Case wAlgTyp
              Case 0
                wValue = NE0DisplayRC(oStm, wDDe, oStm.oDtb.DDe(wDDe).dsp)
              Case 1
                wValue = NE0DisplayRC(oStm, wDDe, 3)
              Case 2
                wValue = NE0DisplayRC(oStm, wDDe, 1)
              Case 3
                wValue = NE0DisplayRC(oStm, wDDe, 2)
            End Select
            Return True
          End If
        Else

          If Not IsNothing(MoreSidx) Then
            oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, MoreSidx(r))
            If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then

              Select Case wAlgTyp
                Case 0
                  wValue = NE0DisplayRC(oStm, wDDe, oStm.oDtb.DDe(wDDe).dsp)
                Case 1
                  wValue = NE0DisplayRC(oStm, wDDe, 3)
                Case 2
                  wValue = NE0DisplayRC(oStm, wDDe, 1)
                Case 3
                  wValue = NE0DisplayRC(oStm, wDDe, 2)
              End Select
              Return True
            End If

          Else
            wx = 0 : wy = 0
            For d2 = 1 To oStm.oDtb.DDrNr
              ' Both offsets are found in one pass over DDr; when several relationships match, the
              ' last one wins.
              If ENT_By_Row <> 0 Then
                If oStm.oDtb.DDr(d2).idxl = oStm.oDtb.DDe(ENT_By_Row).idx And oStm.oDtb.DDr(d2).idxm = oStm.oDtb.DDe(wDDe).idx Then
                  wx = oStm.oDtb.DDr(d2).offs
                End If
              End If
              If ENT_By_Col <> 0 Then
                If oStm.oDtb.DDr(d2).idxl = oStm.oDtb.DDe(ENT_By_Col).idx And oStm.oDtb.DDr(d2).idxm = oStm.oDtb.DDe(wDDe).idx Then
                  wy = oStm.oDtb.DDr(d2).offs
                End If
              End If
            Next


            ' A row with no direct relationship looks at its group's opening row, r minus slot 6.
            ' Example: an opening row at slot 10 with leaves at 11, 12 and 13 (slot 6 = 1, 2, 3)
            ' gives 13 − 3 = 10 for the last leaf.
            If IsByR AndAlso wx = 0 AndAlso wy = 0 AndAlso ENT_By_Row > 0 AndAlso .SpreadRatLng(6, r) > 0 Then

              rifx = r - .SpreadRatLng(6, r)
              rify = .SpreadRatLng(2, rifx)

              If wDDe = rify Then
                lev = .SpreadRatLng(1, rifx)
                oStm.oDtb.ENT(rify).BIdxSeek(oStm, lev)
                If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then

                  Select Case wAlgTyp
                    Case 0
                      wValue = NE0DisplayRC(oStm, wDDe, oStm.oDtb.DDe(wDDe).dsp)
                    Case 1
                      wValue = NE0DisplayRC(oStm, wDDe, 3)
                    Case 2
                      wValue = NE0DisplayRC(oStm, wDDe, 1)
                    Case 3
                      wValue = NE0DisplayRC(oStm, wDDe, 2)
                  End Select

                  Return True
                End If
              Else

                For d2 = 1 To oStm.oDtb.DDrNr
                  If oStm.oDtb.DDr(d2).idxl = oStm.oDtb.DDe(rify).idx And oStm.oDtb.DDr(d2).idxm = oStm.oDtb.DDe(wDDe).idx Then
                    wx = oStm.oDtb.DDr(d2).offs
                  End If
                Next
                If wx > 0 Then
                  lev = .SpreadRatLng(1, rifx)
                  oStm.oDtb.ENT(rify).BIdxSeek(oStm, lev)
                  If Not oStm.SessionDTB.oEnt(rify).NoMatch Then
                    lev = oStm.oDtb.ENT(rify).B_RelMoreGet(wx, lev)
                    If lev <> 0 Then
                      oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, lev)
                      If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then

                        Select Case wAlgTyp
                          Case 0
                            wValue = NE0DisplayRC(oStm, wDDe, oStm.oDtb.DDe(wDDe).dsp)
                          Case 1
                            wValue = NE0DisplayRC(oStm, wDDe, 3)
                          Case 2
                            wValue = NE0DisplayRC(oStm, wDDe, 1)
                          Case 3
                            wValue = NE0DisplayRC(oStm, wDDe, 2)
                        End Select
                        Return True
                      End If
                    End If
                  End If
                End If
              End If

              ' wx is reset so that, when this opening-row attempt fails, the code below skips the
              ' row relationship and goes on to wy or to the selection.
              wx = 0

            End If

            ' With a row relationship, the row's element is sought and B_RelMoreGet with offset wx
            ' gives the related element, which must be non-zero and found to be shown.
            If wx > 0 Then

              lev = .SpreadRatLng(1, r)
              oStm.oDtb.ENT(ENT_By_Row).BIdxSeek(oStm, lev)
              If Not oStm.SessionDTB.oEnt(ENT_By_Row).NoMatch Then
                lev = oStm.oDtb.ENT(ENT_By_Row).B_RelMoreGet(wx, lev)
                If lev <> 0 Then
                  oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, lev)
                  If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then

                    Select Case wAlgTyp
                      Case 0
                        wValue = NE0DisplayRC(oStm, wDDe, oStm.oDtb.DDe(wDDe).dsp)
                      Case 1
                        wValue = NE0DisplayRC(oStm, wDDe, 3)
                      Case 2
                        wValue = NE0DisplayRC(oStm, wDDe, 1)
                      Case 3
                        wValue = NE0DisplayRC(oStm, wDDe, 2)
                    End Select
                    Return True
                  End If
                End If
              End If
            Else
              If wy > 0 Then
                lev = .ValuesCOL(c).eidx
                oStm.oDtb.ENT(ENT_By_Col).BIdxSeek(oStm, lev)
                If Not oStm.SessionDTB.oEnt(ENT_By_Col).NoMatch Then
                  lev = oStm.oDtb.ENT(ENT_By_Col).B_RelMoreGet(wy, lev)
                  If lev <> 0 Then
                    oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, lev)
                    If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then

                      Select Case wAlgTyp
                        Case 0
                          wValue = NE0DisplayRC(oStm, wDDe, oStm.oDtb.DDe(wDDe).dsp)
                        Case 1
                          wValue = NE0DisplayRC(oStm, wDDe, 3)
                        Case 2
                          wValue = NE0DisplayRC(oStm, wDDe, 1)
                        Case 3
                          wValue = NE0DisplayRC(oStm, wDDe, 2)
                      End Select
                      Return True
                    End If
                  End If
                End If
              Else

                ' For an entity outside any tree, Instat is returned as is, without narrowing the
                ' selection.
                If oStm.oDtb.DDe(wDDe).Tree = 0 Then
                  wValue = oStm.SessionDTB.oEnt(wDDe).Instat
                  Return True
                End If

                ' The selection is pushed and then narrowed with SelKeep to each row level's
                ' element for levels 1 to LevCur, and to the column's element, but only for
                ' entities in the same tree as wDDe; Instat then reflects that narrowed selection.
                SelPush(oStm, "Push")

                If ENT_By_Row > 0 Then
                  For d1 = 1 To LevCur
                    If oStm.oDtb.DDe(wDDe).Tree = oStm.oDtb.DDe(ENT_By_Row).Tree Then
                      SelKeep(oStm, LevE(d1), LevX(d1))
                    End If
                  Next
                End If

                If ENT_By_Col > 0 Then
                  If oStm.oDtb.DDe(wDDe).Tree = oStm.oDtb.DDe(ENT_By_Col).Tree Then
                    SelKeep(oStm, ENT_By_Col, .ValuesCOL(c).eidx)
                  End If
                End If
                wValue = oStm.SessionDTB.oEnt(wDDe).Instat
                Return True

              End If
            End If
          End If
        End If
      End If

      Return retVal
    End With
  End Function

  ''' <summary>
  ''' Beam variant of LancioTipo6Do, returning the element's index from B_SidxGet instead of text.
  ''' It resolves the row's own element, a DDr link from the row entity, a single selected element,
  ''' or the Instat of a narrowed selection. An entity on the columns yields False, and wValue stays
  ''' 0 when nothing is found.
  ''' </summary>
  Private Function LancioTipo6Beam(oStm As oStmType, ByRef wValue As Integer, ByRef wDDe As Short, ByRef wAlgTyp As Short, ByRef r As Integer, ByRef c As Integer, ByRef LevCur As Short, ByRef LevE() As Short, ByRef LevX() As Integer, ByRef IsByR As Boolean, ByRef IsByC As Boolean) As Boolean
    ' ###########################################
    Dim retVal As Boolean ' = false
    With oStm.oLay
      ' ###########################################
      On Error Resume Next


      Dim d2 As Short

      Dim ENT_By_Row As Short
      Dim ENT_By_Col As Short

      wValue = 0

      ENT_By_Row = 0 : ENT_By_Col = 0

      If IsByR Then
        ENT_By_Row = .SpreadRatLng(2, r)
      End If

      If IsByC Then
        ENT_By_Col = .ValuesCOL(c).DDe
      End If

      ' stesso campo delle righe
      If wDDe = ENT_By_Row Then
        oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, .SpreadRatLng(1, r))
        If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then
          wValue = oStm.oDtb.ENT(wDDe).B_SidxGet(oStm)
          Return True
        End If
      Else
        ' stesso campo delle colonne
        If wDDe = ENT_By_Col Then
          Return False
        Else
          Dim wx As Short = 0
          Dim wy As Short = 0
          Dim lev As Integer
          For d2 = 1 To oStm.oDtb.DDrNr
            If ENT_By_Row <> 0 Then
              If oStm.oDtb.DDr(d2).idxl = oStm.oDtb.DDe(ENT_By_Row).idx And oStm.oDtb.DDr(d2).idxm = oStm.oDtb.DDe(wDDe).idx Then
                wx = oStm.oDtb.DDr(d2).offs
              End If
            End If
          Next

          If wx > 0 Then
            lev = .SpreadRatLng(1, r)
            oStm.oDtb.ENT(ENT_By_Row).BIdxSeek(oStm, lev)
            If Not oStm.SessionDTB.oEnt(ENT_By_Row).NoMatch Then
              lev = oStm.oDtb.ENT(ENT_By_Row).B_RelMoreGet(wx, lev)
              If lev > 0 Then
                oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, lev)
                If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then
                  wValue = oStm.oDtb.ENT(wDDe).B_SidxGet(oStm)
                  Return True
                End If
              End If
            End If
          Else
            If wy > 0 Then
              Return False
            Else
              ' With Instat 1 the single selected element, from SelSingIdx, is sought and its
              ' index returned; an index of 0 or a failed seek returns False.
              If oStm.SessionDTB.oEnt(wDDe).Instat = 1 Then
                lev = oStm.SessionDTB.oSel.SelSingIdx(wDDe)
                If lev > 0 Then
                  oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, lev)
                  If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then
                    wValue = oStm.oDtb.ENT(wDDe).B_SidxGet(oStm)
                    Return True
                  End If
                End If
              Else
                If oStm.oDtb.DDe(wDDe).Tree = 0 Then
                  wValue = oStm.SessionDTB.oEnt(wDDe).Instat
                  Return True
                Else
                  SelPush(oStm, "Push")

                  If ENT_By_Row > 0 Then
                    For d1 = 1 To LevCur
                      If oStm.oDtb.DDe(wDDe).Tree = oStm.oDtb.DDe(ENT_By_Row).Tree Then
                        SelKeep(oStm, LevE(d1), LevX(d1))
                      End If
                    Next
                  End If
                  If ENT_By_Col > 0 Then
                    If oStm.oDtb.DDe(wDDe).Tree = oStm.oDtb.DDe(ENT_By_Col).Tree Then
                      SelKeep(oStm, ENT_By_Col, .ValuesCOL(c).eidx)
                    End If
                  End If
                  wValue = oStm.SessionDTB.oEnt(wDDe).Instat
                  Return True
                End If
              End If
            End If
          End If
        End If
      End If

      Return retVal
    End With
  End Function

  Private Sub LancioHdnBlockSelection(oStm As oStmType)
    ' ###########################################
    Dim d2 As Short
    Dim hdnText As String
    Dim maxItems As Integer
    Dim addNewLine As Boolean
    Dim countText As String
    Dim onp As String
    Dim onp_SEL As String
    Dim d2IdxSel As Short
    Dim oSel As List(Of UserSelection)
    Dim blk As BLOCKtype

    With oStm.oLay

      For d2 = 1 To .BlockNr
        blk = .Block(d2)
        If Not IsNothing(blk.ReferTo) AndAlso Not String.IsNullOrEmpty(blk.hdn) AndAlso blk.hdn.ToLower.Contains("@selection") Then

          onp = blk.hdn

          Try

            hdnText = BoardUtilities.Utils.ReplaceString(blk.hdn, "@selection", "@S@", StringComparison.CurrentCultureIgnoreCase)
            maxItems = 10
            ' A placeholder at the end of the text (plain, or with a trailing s) gets no trailing
            ' line break; "@selections" is then reduced to the same token as "@selection".
            addNewLine = Not (hdnText.Trim.EndsWith("@S@") OrElse hdnText.Trim.EndsWith("@S@s"))
            If hdnText.Contains("@S@s") Then hdnText = BoardUtilities.Utils.ReplaceString(hdnText, "@S@s", "@S@", StringComparison.CurrentCultureIgnoreCase)
            If hdnText.Contains("@S@(") Then
              Try
                addNewLine = Not hdnText.Trim.EndsWith(")")
                ' The text between "@S@(" and the next ")" gives maxItems, and the parenthesised
                ' count is removed along with one following space. "@selection(3) Sales" lists up
                ' to 3 elements and keeps the trailing line break. A non-numeric count yields 0
                ' through Val, so every entity with elements then shows as a count.
                countText = hdnText.Substring(hdnText.IndexOf("@S@(") + 4)
                countText = countText.Substring(0, countText.IndexOf(")"))
                hdnText = hdnText.Replace("(" & countText & ") ", String.Empty)
                hdnText = hdnText.Replace("(" & countText & ")", String.Empty)
                maxItems = CInt(Val(countText))
              Catch ex As Exception
                maxItems = 10
              End Try

            End If

            onp_SEL = String.Empty

            oSel = blk.ReferTo

            For Each sel In oSel
              d2IdxSel = oStm.oDtb.EntTbl(sel.EntityIdx)
              ' Example: with maxItems 3 and 5 referenced elements of one entity, the entity
              ' contributes a single line made of its est and "(5)".
              If sel.ElementsList.Count > maxItems Then
                onp_SEL = onp_SEL & vbLf & oStm.oDtb.DDe(d2IdxSel).est.Trim & "(" & sel.ElementsList.Count.ToString & ")"
              Else
                ' 8 7 2019
                For Each elem In sel.ElementsList
                  ' Elements that BIdxSeek does not find are left out of the list.
                  oStm.oDtb.ENT(d2IdxSel).BIdxSeek(oStm, elem.ElementIdx)
                  If Not oStm.SessionDTB.oEnt(d2IdxSel).NoMatch Then
                    onp_SEL = onp_SEL & vbLf & NE0Display(oStm, d2IdxSel)
                  End If
                Next
              End If
            Next


            If addNewLine Then
              onp_SEL = onp_SEL & vbLf
            End If

            hdnText = BoardUtilities.Utils.ReplaceString(hdnText, "@S@", onp_SEL, StringComparison.CurrentCultureIgnoreCase)

            .Block(d2).hdn = hdnText

          Catch ex As Exception
            ' On any failure the header reverts to the text saved before replacement, so a partly
            ' built list never stays in hdn.
            .Block(d2).hdn = onp
          End Try

        End If
      Next
    End With

  End Sub

  ''' <summary>
  ''' Always returns True, so the row-limit check in Lancio never raises error 3002.
  ''' </summary>
  Public Function VerifyRowsLimit(oStm As oStmType) As Boolean

    Return True

  End Function

  ''' <summary>
  ''' Tests the values row Vrow against the layout filters and returns the combined result: with
  ''' CndOr any passing filter passes the row, otherwise all must pass. Each filter reads the last
  ''' column of its block and fails when the value is below MinValue or above MaxValue. Vrow 0
  ''' returns False; with no filters, the row passes in AND mode and fails in OR mode.
  ''' </summary>
  Public Function CndCheck(oStm As oStmType, ByRef Vrow As Integer, ByRef bolTipo3 As Boolean) As Boolean
    ' bolTipo3 = Fatto da totali
    '##############################################################################################
    Dim wVal As Double
    Dim ResIN As Boolean
    '##############################################################################################
    If Vrow <> 0 Then
      ' The start value is the neutral element of the combination: False for OR, True for AND.
      ' Example in AND mode: filters with minimum 10 on block A and maximum 50 on block B, with
      ' values 12 and 60, give True And False = False.
      If oStm.oLay.CndOr Then
        CndCheck = False
      Else
        CndCheck = True
      End If

      If Not IsNothing(oStm.oLay.Cnd) Then
        With oStm.oLay
          For Each f As FilterType In .Cnd
            ' 21/6/2021
            ResIN = True
            ' When bolTipo3 is True only filters on cumulative (tipo 3) blocks are applied, and
            ' when it is False only the others; the rest do not affect the result.
            If f.CndBlk > 0 AndAlso
               ((.Block(f.CndBlk).tipo = 3 And bolTipo3) Or (Not .Block(f.CndBlk).tipo = 3 And Not bolTipo3)) Then
              wVal = .ValuesN(Vrow, .Block(f.CndBlk).Bend)
              ' A bound equal to -7452985.3 is not tested, so a filter can check just one side.
              If wVal < f.MinValue And Not f.MinValue = -7452985.3! Then ResIN = False
              If wVal > f.MaxValue And Not f.MaxValue = -7452985.3! Then ResIN = False
              If .CndOr Then
                CndCheck = CndCheck Or ResIN
              Else
                CndCheck = CndCheck And ResIN
              End If
            End If
          Next
        End With
      End If
    End If


  End Function

  ''' <summary>
  ''' Accumulates leaf-row values into subtotal and final total rows, and into across total columns,
  ''' for the blocks that wFase selects, and marks rows with data as shown (RowOk). wFase 0 takes
  ''' data blocks (tipo 1) and divides every value by the block factor first when
  ''' IsTheFirstIndeed_DoDivide is True. Phase 1 takes formula blocks (tipo 2), phase 2 tipo 4
  ''' blocks, and phase 3 NexelBlkList blocks without algNXtot. Rows are scanned bottom-up, and On
  ''' Error Resume Next makes a failing statement be skipped.
  ''' </summary>
  Public Sub DoDwnTotals(oStm As oStmType, wFase As Short, IsTheFirstIndeed_DoDivide As Boolean)
    ' wFase= 0 entra solo se toglie dei totali e non bolDiv
    ' wFase= 1 entra solo se toglie dei totali e dopo bolDiv imposta totali ad 1
    ' ###########################################
    Dim b1 As Boolean

    Dim wRw, wRwTot, c, r As Integer
    Dim Vbk, rIni As Short
    Dim d2, d4, d5 As Short
    Dim ritmp As Short
    Dim i As Short
    Dim p As Short
    Dim rCntl As Short

    Dim bolTotali() As Boolean
    Dim bolNumeri() As Boolean

    Dim wDummy As Double
    Dim RifeX(32) As Integer

    Dim DwnPos(32) As Integer
    Dim NexTOT As Short
    Dim wPOS As Short
    Dim bolNotMatchTOT As Boolean

    Dim wValue As Object()
    Dim rOLD As Integer

    Dim ValuesJ As ValuesJtype

    With oStm.oLay
      ValuesJ = .ValuesN

      ReDim bolNumeri(.BlockNr)
      ReDim bolTotali(.BlockNr)
      ReDim wValue(.BlockNr)
      Dim bolFIRSTexist(.BlockNr) As Byte

      ' 25-1-2016
      On Error Resume Next

      Dim rifeNexTOT As List(Of Short)

      ' bolFIRSTexist is 1 when the block is not QDRdirtyTree and has UseIt below 4, or UseIt 4
      ' with TotMode 0; only then does a leaf row with data in that block become shown.
      For d4 = 1 To .BlockNr
        bolFIRSTexist(d4) = 0
        If .Block(d4).QDRdirtyTree Then Continue For
        If .Block(d4).UseIt < 4 Then
          bolFIRSTexist(d4) = 1
        ElseIf .Block(d4).UseIt = 4 Then
          If .Block(d4).TotMode = 0 Then bolFIRSTexist(d4) = 1
        End If
      Next

      Select Case wFase
        Case 0
          ' ****************************************************
          ' controllo presenza gruppi ALL e TOTBY in BASE A FASE
          ' ****************************************************
          For d4 = 1 To .BlockNr
            bolNumeri(d4) = .Block(d4).tipo = 1
            ' Values are summed into totals only for numeric or date types (typ below 5, or 7) in
            ' blocks without a summary function; SummaryFunction fills the totals of those blocks
            ' afterwards.
            bolTotali(d4) = -(bolNumeri(d4)) And .Block(d4).tot And (.Block(d4).typ < 5 Or .Block(d4).typ = 7) And (.Block(d4).SummaryFunction = 0)
            If bolNumeri(d4) Then b1 = True
          Next


          ' ****************************************************
          ' elaborazione totali
          ' ****************************************************
          For d4 = 1 To .BlockNr
            ' wValue holds each block's empty value by typ (0, Date.MinValue or an empty string);
            ' only cells that differ from it count as data.
            Select Case .Block(d4).typ
              Case 1, 2, 3, 4, 10
                wValue(d4) = 0
              Case 7
                wValue(d4) = Date.MinValue
              Case Else
                wValue(d4) = String.Empty
            End Select

            If .Block(d4).tipo <> 1 Then Continue For

            If .Block(d4).typ < 5 Then

              ' The factor division is applied once, on the first call, before any totals are
              ' summed; later calls add the already divided values.
              If IsTheFirstIndeed_DoDivide AndAlso Not .Block(d4).factor = 1 Then
                ' raggruppamento DivideBy
                For c = .Block(d4).Bini + 1 To .Block(d4).Bend
                  For r = 2 To .ValuesRN
                    wRw = .ValuesROW(r).Vrow
                    If wRw > 0 Then
                      ValuesJ.DevideBy(wRw, c, .Block(d4).factor)
                    End If
                  Next
                Next
              End If

            End If

          Next

        Case 1 ' finalising secondary ALGOTOT
          ' ****************************************************
          ' controllo presenza gruppi medie in BASE A FASE
          ' ****************************************************
          For d4 = 1 To .BlockNr
            ' Phases 1 and 2 take formula blocks (tipo 2) or tipo 4 blocks with tot set and AlgTyp
            ' 0 or 2; these are both marked and summed.
            bolNumeri(d4) = -(.Block(d4).tipo = 2) And .Block(d4).tot And (.Block(d4).AlgTyp = 0 Or .Block(d4).AlgTyp = 2)
            bolTotali(d4) = bolNumeri(d4)
            If bolNumeri(d4) Then b1 = True
          Next

        Case 2 ' finalising secondary ALGOTOT
          ' ****************************************************
          ' controllo presenza gruppi medie in BASE A FASE
          ' ****************************************************
          For d4 = 1 To .BlockNr
            bolNumeri(d4) = -(.Block(d4).tipo = 4) And .Block(d4).tot And (.Block(d4).AlgTyp = 0 Or .Block(d4).AlgTyp = 2)
            bolTotali(d4) = bolNumeri(d4)
            If bolNumeri(d4) Then b1 = True
          Next

        Case 3 'TOTBY COMPLEMENTARI
          ' SELEZIONO BLOCCHI TOTBY COMPLEMENTARI DA TOTALIZZARE IN SECONDA FASE
          For Each d4 In .NexelBlkList.Values

            ' Phase 3 looks only at NexelBlkList blocks with typ 0 and tot set.
            bolNumeri(d4) = .Block(d4).typ = 0 AndAlso .Block(d4).tot
            bolTotali(d4) = -(bolNumeri(d4)) And .Block(d4).tot _
            And (.Block(d4).typ < 5 Or .Block(d4).typ = 7)
            If bolNumeri(d4) Then b1 = True

          Next

      End Select

      If b1 = False Then
        ' totale vuoto
        Exit Sub
      End If

      Vbk = 1
      ' rIni and NexTOT bound the across levels whose total columns a value feeds. d2 is the
      ' innermost down position, or −1 without down entities, in which case the down level loop
      ' below runs no iterations.
      rIni = .EntsDwnNr + 1
      If .EntsDwnNr = 0 Then
        rOLD = 3
        d2 = -1
      Else
        rOLD = .ValuesRN
        d2 = .EntsDwnNr
      End If

      If .EntsAcrNr = 0 Then
        d5 = -1
      Else
        wDummy = .ValuesCN
        d5 = .EntsDwnNr + .EntsAcrNr
      End If


      ' RifeX(d2) starts at the final total row ValuesRN, so every leaf row also feeds the final
      ' total through the innermost level.
      If d2 > 0 Then
        RifeX(d2) = .ValuesRN
      End If

      rifeNexTOT = New List(Of Short)

      ' Phase 3 works only on NexelBlkList blocks without algNXtot and ends at once when there are
      ' none; other phases consider every block.
      If wFase = 3 Then
        For Each q_second In .NexelBlkList.Values
          If String.IsNullOrEmpty(.Block(q_second).algNXtot) Then
            rifeNexTOT.Add(q_second)
          End If
        Next
        If rifeNexTOT.Count = 0 Then Return
      Else
        For q_second As Short = 1 To .BlockNr
          rifeNexTOT.Add(q_second)
        Next
      End If


      If wFase = 0 OrElse wFase = 3 Then

        ' ********* riga primo tot
        If Not IsTheFirstIndeed_DoDivide Then
          ' On later calls old totals must be removed before summing again. The final total row is
          ' cleared: all non-cumulative columns, or in phase 3 only the selected blocks' columns.
          If .EntsDwnNr > 0 Then
            wRw = .ValuesROW(.ValuesRN).Vrow
            If wFase = 3 Then
              For Each q_second In rifeNexTOT
                For c = .Block(q_second).Bini + 1 To .Block(q_second).Bend
                  ValuesJ.SetToNothingDBL(wRw, c)
                Next
              Next
            Else
              For c = 2 To .ValuesCN
                If .Block(.ValuesCOL(c).blk).tipo <> 3 Then ValuesJ.SetToNothingALL(wRw, c)
              Next
            End If

          End If

          For Each q_second As Short In rifeNexTOT
            ' The last column of each block of at least two columns is also cleared in every row,
            ' except cumulative (tipo 3) and typ 8 blocks and rows with SSrow 1, the ones
            ' LancioCatRat cut by the filter.
            If .Block(q_second).tipo <> 3 AndAlso .Block(q_second).typ <> 8 Then
              If .Block(q_second).Bend - .Block(q_second).Bini > 1 Then
                c = .Block(q_second).Bend
                ' possibile problema
                If .Block(q_second).AsDbl Then
                  For r = 2 To .ValuesRN
                    wRw = .ValuesROW(r).Vrow
                    If wRw > 0 Then
                      If .ValuesROW(r).SSrow <> 1 Then ValuesJ.SetToNothingDBL(wRw, c)
                    End If
                  Next
                Else
                  For r = 2 To .ValuesRN
                    wRw = .ValuesROW(r).Vrow
                    If wRw > 0 Then
                      If .ValuesROW(r).SSrow <> 1 Then ValuesJ.SetToNothingALL(wRw, c)
                    End If
                  Next
                End If

              End If
            End If
          Next
        End If
      End If

      NexTOT = d5

      For Each q_third As Short In rifeNexTOT

        If bolNumeri(q_third) Then

          NexTOT = d5

          ' A block with its own across entity totals only up to position EntsDwnNr + 1; otherwise
          ' all across levels up to d5 are fed, and DwnPos(NexTOT) starts at the block's last
          ' column.
          If .Block(q_third).AcrDDe > 0 Then NexTOT = .EntsDwnNr + 1

          If NexTOT > 0 Then DwnPos(NexTOT) = .Block(q_third).Bend

          ' The scan goes bottom-up from the row above rOLD to row 2, so each closing total row is
          ' met and cleared before the leaf rows that feed it; rows without a ValuesN row, or with
          ' SSrow 1, are skipped.
          For r = rOLD - 1 To 2 Step -1

            wRw = .ValuesROW(r).Vrow

            If wRw > 0 AndAlso .ValuesROW(r).SSrow <> 1 Then
              If .ValuesROW(r).rife < 0 Then

                ' riga TOT
                ' trova il prossimo TOT con stessa grp
                ritmp = (Math.Abs(.ValuesROW(r).rife) Mod 1000) \ 10

                ' ritmp is the entity position, (|rife| Mod 1000) \ 10, and the last digit of rife
                ' tells closing (−1) from opening (0) rows; e.g. −7021 gives position 2 and digit
                ' −1.
                Select Case .ValuesROW(r).rife Mod 10 ' attenzione aggiungo anche i subtotali di varie pagine
                  ' A closing row becomes the target for its level in RifeX and has its block
                  ' values cleared before the leaf rows above add into it.
                  Case -1
                    RifeX(ritmp) = r

                    If .Block(q_third).AsDbl Then
                      For c = .Block(q_third).Bini + 1 To .Block(q_third).Bend
                        ValuesJ.SetToNothingDBL(wRw, c)
                      Next
                    Else
                      For c = .Block(q_third).Bini + 1 To .Block(q_third).Bend
                        ValuesJ.SetToNothingALL(wRw, c)
                      Next
                    End If

                  ' An opening row is reached after its closing row in this upward scan, and takes
                  ' the closing row's RowOk so that both show or hide together.
                  Case 0
                    ' riga di totale se non e' '-1' ma e' '0'
                    .ValuesROW(r).RowOk = .ValuesROW(RifeX(ritmp)).RowOk

                End Select
              Else

                'ENTITA
                For c = .Block(q_third).Bend - 1 To .Block(q_third).Bini + 1 Step -1

                  ' Right to left over the block, except its last column: a non-V column records
                  ' its position in DwnPos for its across level, and V columns to its left add
                  ' into it. With columns L, V, V, T, the T column is met first, so both V values
                  ' add into T.
                  If .ValuesCOL(c).LTVG = "V" Then
                    'valore

                    If bolTotali(q_third) Then
                      'se totale

                      bolNotMatchTOT = False

                      Select Case .Block(q_third).typ

                        Case 1, 2, 3, 4, 10
                          ' A value is added only when the cell differs from the empty value, into
                          ' every across level that has a recorded column (DwnPos above 1).
                          bolNotMatchTOT = Not ValuesJ.DBL(wRw, c) = wValue(q_third)

                          If bolNotMatchTOT Then
                            For rCntl = rIni To NexTOT
                              If DwnPos(rCntl) > 1 Then
                                ValuesJ.AddRowCol(wRw, DwnPos(rCntl), wRw, c)
                              End If
                            Next
                          End If

                        Case 7
                          If Not ValuesJ.GetIsNothingALL(wRw, c) Then

                            If TypeOf ValuesJ(wRw, c) Is Date Then
                              bolNotMatchTOT = Not ValuesJ(wRw, c) = wValue(q_third)
                            ElseIf TypeOf ValuesJ(wRw, c) Is BoardIntervalTime Then
                              bolNotMatchTOT = True
                            End If

                            If bolNotMatchTOT Then
                              For rCntl = rIni To NexTOT
                                If DwnPos(rCntl) > 1 Then
                                  RGA_01.SetValueDate(ValuesJ(wRw, DwnPos(rCntl)), ValuesJ(wRw, c))
                                End If
                              Next
                            End If
                          End If

                        Case Else
                          If Not ValuesJ.GetIsNothingALL(wRw, c) Then
                            bolNotMatchTOT = Not ValuesJ(wRw, c) = wValue(q_third)

                            If bolNotMatchTOT Then
                              For rCntl = rIni To NexTOT
                                If DwnPos(rCntl) > 1 Then
                                  ValuesJ.AddRowCol(wRw, DwnPos(rCntl), wRw, c)
                                End If
                              Next
                            End If
                          End If
                      End Select

                    End If

                  Else
                    ' In phase 0 each non-V column is cleared when first met, so it holds only the
                    ' sum of the V columns to its left.
                    p = .ValuesCOL(c).Epos
                    DwnPos(p) = c
                    If wFase = 0 Then
                      If .Block(q_third).AsDbl Then
                        ValuesJ.SetToNothingDBL(wRw, c)
                      Else
                        ValuesJ.SetToNothingALL(wRw, c)
                      End If
                    End If
                  End If

                Next


                ' The second sweep covers all block columns, totals included. A non-empty cell
                ' marks the leaf row shown (when bolFIRSTexist is 1), and also marks every closing
                ' row from level Vbk to d2 as shown, adding the cell into it when bolTotali.
                For c = .Block(q_third).Bini + 1 To .Block(q_third).Bend

                  bolNotMatchTOT = False
                  wPOS = -1
                  If Not ValuesJ.GetIsNothingALL(wRw, c) Then

                    If .Block(q_third).tipo = 1 Then
                      Select Case .Block(q_third).typ
                        Case 1, 2, 3, 4, 10
                          wPOS = 0
                        Case 7
                          wPOS = 2
                        Case Else
                          wPOS = 1
                      End Select
                    Else
                      ' For non-data blocks the comparison mode comes from AlgTyp: 0 numeric, 1
                      ' text, 2 date, and anything else a plain object comparison.
                      wPOS = .Block(q_third).AlgTyp
                    End If

                    Select Case wPOS

                      Case 0 'numeric

                        ' ********  valori dati
                        bolNotMatchTOT = Not ValuesJ.DBL(wRw, c) = wValue(q_third)

                        If bolNotMatchTOT Then

                          If bolFIRSTexist(q_third) = 1 Then .ValuesROW(r).RowOk = 1

                          For i = Vbk To d2
                            .ValuesROW(RifeX(i)).RowOk = 1
                            wRwTot = .ValuesROW(RifeX(i)).Vrow
                            If bolTotali(q_third) Then
                              ValuesJ.AddRowCol(wRwTot, c, wRw, c)
                            End If
                          Next

                        End If

                      Case 1   '<>"string"

                        ' x sicurezza inserito .tostring
                        bolNotMatchTOT = Not (ValuesJ(wRw, c).ToString = wValue(q_third).ToString)

                        If bolNotMatchTOT Then

                          If bolFIRSTexist(q_third) = 1 Then .ValuesROW(r).RowOk = 1

                          For i = Vbk To d2
                            .ValuesROW(RifeX(i)).RowOk = 1
                            wRwTot = .ValuesROW(RifeX(i)).Vrow
                            If bolTotali(q_third) Then
                              ValuesJ.AddRowCol(wRwTot, c, wRw, c)
                            End If
                          Next

                        End If


                      Case 2
                        ' ********* date e tempo
                        If TypeOf ValuesJ(wRw, c) Is Date OrElse oStm.oDtb.DDv(.Block(q_third).DDv).prot <> 0 Then

                          ' Date cells, or any cell of a cube with prot set, are compared against
                          ' the empty value; a BoardIntervalTime always counts as data and is
                          ' merged into the total with RGA_01.SetValueDate.
                          bolNotMatchTOT = Not ValuesJ(wRw, c) = wValue(q_third)

                        ElseIf TypeOf ValuesJ(wRw, c) Is BoardIntervalTime Then

                          bolNotMatchTOT = True

                        End If

                        If bolNotMatchTOT Then

                          If bolFIRSTexist(q_third) = 1 Then .ValuesROW(r).RowOk = 1

                          For i = Vbk To d2

                            .ValuesROW(RifeX(i)).RowOk = 1

                            wRwTot = .ValuesROW(RifeX(i)).Vrow

                            If bolTotali(q_third) Then
                              RGA_01.SetValueDate(ValuesJ(wRwTot, c), ValuesJ(wRw, c))
                            End If
                          Next

                        End If

                      Case Else

                        bolNotMatchTOT = Not ValuesJ(wRw, c) = wValue(q_third)

                        If bolNotMatchTOT Then

                          If bolFIRSTexist(q_third) = 1 Then .ValuesROW(r).RowOk = 1

                          For i = Vbk To d2
                            .ValuesROW(RifeX(i)).RowOk = 1
                            wRwTot = .ValuesROW(RifeX(i)).Vrow
                            If bolTotali(q_third) Then
                              ValuesJ.AddRowCol(wRwTot, c, wRw, c)
                            End If
                          Next

                        End If

                    End Select

                  End If
                Next

              End If
            End If
          Next

        End If

      Next

    End With

  End Sub

  ''' <summary>
  ''' Finds the block that a formula block refers to. It scans the upper-cased alg for the first
  ''' capital letter standing alone (no letter A–Z directly before or after it) whose three
  ''' preceding characters do not occur in "RT(GT(". A maps to 1, B to 2 and so on, plus
  ''' ExpressionBlockPosOffset. Without such a letter, a block with Button, ChkBox or AlgTyp 1
  ''' refers to the block before it; otherwise the result is 0. For example "A*1.1" gives 1, while
  ''' "MAX" has no standalone letter.
  ''' </summary>
  Private Function AlgBlockLike(oStm As oStmType, ByRef b As Short) As Short

    ' ###########################################
    Dim retVal As Short = 0
    With oStm.oLay
      ' ###########################################
      On Error Resume Next

      Dim alg As String
      Dim algLen As Short
      Dim c As Short
      Dim c2, c3 As Short
      Dim vlunPost As Short
      Dim SeMaiuscola, PreMaiuscola, PostMaiuscola As Boolean

      Dim d2 As Short

      alg = .Block(b).alg.Trim.ToUpper

      algLen = Len(alg)

      If Not alg = String.Empty Then
        For c = 1 To algLen
          c2 = Asc(Mid(alg, c, 1))
          ' Character codes 65 to 90 are A to Z; 0 stands for the start or end of the text, so a
          ' letter at either edge counts as standing alone on that side.
          SeMaiuscola = (c2 > 64 And c2 < 91)
          If SeMaiuscola Then
            If c = 1 Then
              c3 = 0
            Else
              c3 = Asc(Mid(alg, c - 1, 1))
            End If

            If c = algLen Then
              vlunPost = 0
            Else
              vlunPost = Asc(Mid(alg, c + 1, 1))
            End If
            PreMaiuscola = c3 < 65 Or c3 > 90
            PostMaiuscola = vlunPost < 65 Or vlunPost > 90
            If PreMaiuscola And PostMaiuscola Then
              If c < 4 OrElse InStr("RT(GT(", Mid(alg, c - 3, 3)) = 0 Then
                ' 24 11 2016
                d2 = c2 - 64 + .Block(b).ExpressionBlockPosOffset
                ' Inside an expression, letters past the main block's position lose 1 because the
                ' main block is not appended. Example: 5 original blocks and a 3-block expression
                ' whose main block is the 2nd (Asc 66): "A" gives 1 + 5 = 6, and "C" gives 3 + 5 =
                ' 8, reduced to 7 since 67 > 66.
                If .Block(b).IsExpression AndAlso Asc(Mid(alg, c, 1)) > .Block(b).ExpressionBlockPosAsc Then
                  d2 -= 1
                End If
                retVal = d2
                Return retVal
              End If
            End If
          End If
        Next
      End If

      ' The fallback to the previous block needs b above 1, so block 1 without a letter yields 0.
      If retVal = 0 And b > 1 And (.Block(b).Button = 1 Or .Block(b).ChkBox = 1 Or .Block(b).AlgTyp = 1) Then
        retVal = b - 1
      End If

      Return retVal
    End With
  End Function


  ''' <summary>
  ''' Projects the values grid into the spread: SpreadCat lists the ValuesCOL index of each visible
  ''' column, with column 1 always first, and SpreadRatLng and SpreadRatStr hold one slot per
  ''' visible row. Rows with RowOk 1 are taken in order. At each subtotal row the leaf rows gathered
  ''' since the previous one are sorted (ArraySort, when SortCol is set) and get their cumulative
  ''' blocks filled (ArrayFunction). With ApplyCnd and CndOn, each leaf row is also tested with
  ''' CndCheck. TotRedo is raised when these steps change what the totals must cover.
  ''' </summary>
  Public Sub LancioCatRat(oStm As oStmType, ByRef TotRedo As Boolean, ByRef ApplyCnd As Boolean)

    ' ###########################################
    Dim RowRif, rifeIdx As Integer
    Dim Iniz, RowLevel As Short
    Dim SumM(32) As Short
    Dim MonomialAsk As String

    Dim track_c, r, d1 As Integer
    Dim wrk, rife As Integer
    Dim w_DDe, c2 As Short
    Dim cnd, cndTot, rowCut, sortModif As Boolean
    Dim ValuesRefCol, ValuesRN, SpreadTmp, SpreadEnd As Integer
    Dim SpreadColCat, SpreadRowCat, SpreadResetRecord, TrackSpread As Integer
    Dim RowRife As Integer
    Dim addingCol As Integer
    ' ###########################################


    With oStm.oLay

      ValuesRefCol = .ValuesCN
      ValuesRN = .ValuesRN

      Dim bb As Short
      Dim CumulativeYYYY As Boolean

      ' Any cumulative block (tipo 3) turns on the ArrayFunction checkpoints at each subtotal row.
      For bb = 1 To .BlockNr
        If .Block(bb).tipo = 3 Then CumulativeYYYY = True
      Next

      ReDim .SpreadCat(ValuesRefCol)

      SpreadColCat = 1
      .SpreadCat(1) = 1

      Dim blkCursor, blkCursor2, lastBlk, trackH As Short
      Dim ValueCheckBefore As String
      Dim Tpresente, LoutTenut As Boolean

      blkCursor = 1
      ' Blocks are taken in runs: unless DataDwn is set, following blocks of the same width whose
      ' first column has the same edes join the run, and a formula block with its own across
      ' entity ends it. Columns of a run are interleaved by offset, so two 2-column blocks give
      ' block 1 col 1, block 2 col 1, block 1 col 2, block 2 col 2.
      While blkCursor <= .BlockNr

        trackH = .Block(blkCursor).Bini + 1
        ValueCheckBefore = .ValuesCOL(trackH).edes
        lastBlk = blkCursor
        trackH = .Block(blkCursor).Bend - .Block(blkCursor).Bini

        If Not .DataDwn Then

          For blkCursor2 = blkCursor + 1 To .BlockNr
            ' 26-7-2018
            If (.Block(blkCursor2).Bend - .Block(blkCursor2).Bini <> trackH) OrElse
               (.Block(blkCursor2).tipo = 2 AndAlso .Block(blkCursor2).AcrDDe > 0) OrElse
               Not .ValuesCOL(.Block(blkCursor2).Bini + 1).edes = ValueCheckBefore Then
              Exit For
            End If
            lastBlk = blkCursor2
            If lastBlk = blkCursor Then Exit For

          Next
        End If

        For d1 = 1 To trackH

          ' Label (L) columns never reach the spread. A T column shows only for blocks with
          ' RowTot, and a block's last column only when the block is one column wide or has
          ' RowTot; ColHide hides the whole block.
          If .ValuesCOL(.Block(blkCursor).Bini + d1).LTVG <> "L" Then
            Tpresente = .ValuesCOL(.Block(blkCursor).Bini + d1).LTVG = "T"
            LoutTenut = trackH = 1 Or d1 < trackH
            For bb = blkCursor To lastBlk

              If Not (Tpresente And Not .Block(bb).RowTot) Then

                If .Block(bb).ColHide = 0 Then

                  If LoutTenut Or .Block(bb).RowTot Then

                    ' With forecast or rules in mode 2, columns other than the last show only when
                    ' their element is selected (SelStatusQuery). A formula block lacking entity
                    ' data borrows it from the same offset of an earlier data block of equal
                    ' width; the loop runs down to block 1, so the lowest-numbered match wins.
                    If (.WintOn = 2 Or .RuleOn = 2) And d1 < trackH Then

                      w_DDe = .ValuesCOL(.Block(bb).Bini + d1).DDe
                      rife = .ValuesCOL(.Block(bb).Bini + d1).eidx
                      If bb > 1 And (w_DDe = 0 Or rife = 0) And .Block(bb).tipo = 2 Then
                        For c2 = bb - 1 To 1 Step -1
                          If .Block(c2).tipo = 1 And (.Block(bb).Bend - .Block(bb).Bini = .Block(c2).Bend - .Block(c2).Bini) Then
                            w_DDe = .ValuesCOL(.Block(c2).Bini + d1).DDe
                            rife = .ValuesCOL(.Block(c2).Bini + d1).eidx
                          End If
                        Next
                      End If

                      If w_DDe > 0 And rife > 0 AndAlso SelStatusQuery(oStm, w_DDe, rife) Then
                        SpreadColCat += 1
                        TrackSpread = .Block(bb).Bini + d1
                        .SpreadCat(SpreadColCat) = TrackSpread
                        .ValuesCOL(TrackSpread).SScol = SpreadColCat
                      End If

                    Else

                      TrackSpread = .Block(bb).Bini + d1
                      ' Otherwise a column shows when ColsShowAll, DataDwn or a block tipo above 2
                      ' says so, or when some row holds a value in it: nonzero for AsDbl blocks,
                      ' and for others any non-empty text or a nonzero number.
                      If .ColsShowAll Or .Block(bb).tipo > 2 Or .DataDwn Then
                        cnd = True
                      ElseIf .Block(bb).AsDbl Then
                        cnd = False
                        For r = 2 To .ValuesRN
                          wrk = .ValuesROW(r).Vrow
                          If wrk > 0 AndAlso Not .ValuesN.DBL(wrk, TrackSpread) = 0 Then
                            cnd = True
                            Exit For
                          End If
                        Next
                      Else
                        cnd = False
                        For r = 2 To .ValuesRN
                          wrk = .ValuesROW(r).Vrow
                          If wrk > 0 AndAlso Not .ValuesN.GetIsNothingALL(wrk, TrackSpread) AndAlso Not String.IsNullOrEmpty(.ValuesN(wrk, TrackSpread).ToString) Then
                            If IsNumeric(.ValuesN(wrk, TrackSpread)) Then
                              If Not .ValuesN(wrk, TrackSpread) = 0 Then
                                cnd = True
                                Exit For
                              End If
                            Else
                              cnd = True
                              Exit For
                            End If
                          End If
                        Next
                      End If

                      If cnd Then
                        SpreadColCat += 1
                        .SpreadCat(SpreadColCat) = TrackSpread
                        .ValuesCOL(TrackSpread).SScol = SpreadColCat
                      End If

                    End If

                  End If
                End If
              End If
            Next
          End If
        Next

        blkCursor = lastBlk + 1
      End While

      .SpreadCN = SpreadColCat

      ' SpreadCat was sized for every values column; it is trimmed to the columns actually kept.
      If SpreadColCat < ValuesRefCol Then ReDim Preserve .SpreadCat(SpreadColCat)

      addingCol = 1

      ' With neither down nor across entities and a single block, no header row slot is reserved,
      ' so spread rows start at 1 instead of 2.
      If (.EntsDwnNr + .EntsAcrNr) = 0 And .BlockNr = 1 Then
        addingCol = 0
      End If

      SpreadRowCat = addingCol

      ' The final row shows when down totals are on or there are no down entities; RowsShowAll
      ' then forces every row to show.
      If .DwnTot Or .EntsDwnNr = 0 Then
        .ValuesROW(.ValuesRN).RowOk = 1
      Else
        .ValuesROW(.ValuesRN).RowOk = 0
      End If

      If .RowsShowAll Then
        For r = 2 To .ValuesRN
          .ValuesROW(r).RowOk = 1
        Next
      End If

      ' cancelliamo tutto se da ricalcolare
      If .WintOn = 1 Then Frcst_Values_Clear(oStm, 2)

      ' cancelliamo tutto se da ricalcolare
      If .RuleOn = 1 Then Rules_Values_Clear(oStm, 2)

      ' Counting shown rows first sizes the spread arrays; filtering and KeepTop below can only
      ' lower the final count, and the arrays are trimmed afterwards.
      For r = 2 To .ValuesRN
        If .ValuesROW(r).RowOk > 0 Then SpreadRowCat += 1
      Next

      .SpreadRN = SpreadRowCat

      SpreadTmp = SpreadRowCat

      ReDim .SpreadRatLng(8, SpreadRowCat)
      ReDim .SpreadRatStr(SpreadRowCat)

      SpreadRowCat = addingCol
      SpreadResetRecord = 0

      For r = 2 To .ValuesRN - 1

        If .ValuesROW(r).RowOk = 1 Then

          SpreadRowCat += 1

          rowCut = False

          RowRife = Math.Abs(.ValuesROW(r).rife)

          If .ValuesROW(r).rife < 0 Then

            ' (sub)totali
            ' x tripla passata per
            ' ordinamento gerarchie

            RowRif = SpreadRowCat

            ' This is the sort checkpoint for the group just closed. Its SpreadResetRecord leaf
            ' rows sit in the slots right before the current one, which is reserved for this total
            ' row, and KeepTop may lower SpreadRowCat through rx.
            If .SortCol > 0 And SpreadResetRecord > 0 Then
              ' ### Sort checkpoint
              ArraySort(oStm, SpreadRowCat, sortModif, SpreadResetRecord, SpreadRowCat - SpreadResetRecord, SpreadRowCat - 1)
              TotRedo = TotRedo Or sortModif
            End If

            ' ArrayFunction covers the same leaf rows and writes group totals into this total
            ' row's ValuesN row.
            If CumulativeYYYY And SpreadResetRecord > 0 Then
              ' ### Function checkpoint
              ArrayFunction(oStm, sortModif, SpreadResetRecord, RowRif - SpreadResetRecord, RowRif - 1, .ValuesROW(r).Vrow)
              TotRedo = TotRedo Or sortModif
            End If

            rifeIdx = RowRife \ 1000
            RowRife = RowRife Mod 1000

            RowLevel = RowRife Mod 10
            RowRife = RowRife \ 10

            ' SumM records, per entity position, the order in which its first total row appeared;
            ' Iniz is the latest order number handed out.
            If SumM(RowRife) = 0 Then
              Iniz += 1 : SumM(RowRife) = Iniz
            End If

            ' The row label comes from the NED description; for XParent entities its first 4
            ' characters are dropped, and closing rows (level 1) get the partial-total text in
            ' front.
            MonomialAsk = RTrim(.NED(rifeIdx).Des)

            ' aggiustamento x sottototali delle pagine
            If .Ents(RowRife).XParent Then
              MonomialAsk = Trim(Mid(MonomialAsk, 5))
            End If

            If RowLevel = 1 Then
              MonomialAsk = MeansTotalPartial(oStm.oLay, RowRife) & " " & MonomialAsk
            End If

            ' For filtering on totals, an opening row (level 0) is remembered in track_c. A
            ' closing row whose entity position equals Iniz, and which has no surviving leaf rows,
            ' is hidden together with that opening row, and two slots are given back.
            If .CndOn And ApplyCnd Then
              If RowLevel = 0 Then
                track_c = r : cndTot = False

              ElseIf RowLevel = 1 And RowRife = Iniz AndAlso SpreadResetRecord = 0 Then
                ' i (sotto)totali vengono cancellati se non c'e' il totale intermedio
                .ValuesROW(r).Vrow = 0
                .ValuesROW(r).RowOk = 0
                .ValuesROW(r).SSrow = 0
                .ValuesROW(track_c).Vrow = 0
                .ValuesROW(track_c).RowOk = 0
                .ValuesROW(track_c).SSrow = 0
                cndTot = True
              End If
            End If

            SpreadResetRecord = 0

          Else

            If .CndOn And ApplyCnd Then
              wrk = .ValuesROW(r).Vrow
              ' A leaf row failing the filter is hidden and gets SSrow 1; the decrement here and
              ' the increment below leave SpreadResetRecord unchanged, so cut rows do not count in
              ' the group.
              If Not CndCheck(oStm, wrk, False) Then
                rowCut = True
                .ValuesROW(r).RowOk = 0
                .ValuesROW(r).SSrow = 1
                SpreadResetRecord -= 1
              End If
            End If

            rifeIdx = RowRife
            MonomialAsk = RTrim(.NED(rifeIdx).Des)

            RowLevel = 2
            RowRife = .EntsDwnNr
            SpreadResetRecord += 1

          End If

          ' Slots are given back: two for a removed opening and closing pair, and one for a hidden
          ' closing row (DwnTot off) or a cut leaf row; otherwise the slot is written.
          If cndTot Then
            SpreadRowCat -= 2
            cndTot = False
          ElseIf RowLevel = 1 And SpreadResetRecord = 0 And .CndOn And ApplyCnd And .SpreadRatLng(5, SpreadRowCat - 1) = RowRife And RowRife > 0 And
                 .SpreadRatLng(3, SpreadRowCat) = 0 And .EntsDwnNr > 1 Then
            SpreadRowCat -= 2
          ElseIf (Not .DwnTot And RowLevel = 1) Or rowCut Then
            SpreadRowCat -= 1
          Else

            ' Slot layout per spread row: 8 is the ValuesN row, 7 the ValuesROW index, 6 the
            ' position within the current leaf group (0 for total rows), 5 the entity position, 4
            ' the depth from the innermost down entity (innermost is 1), 3 the level (0 opening, 1
            ' closing, 2 leaf), 2 the entity DDe and 1 the element.
            .ValuesROW(r).SSrow = SpreadRowCat
            .SpreadRatLng(8, SpreadRowCat) = .ValuesROW(r).Vrow
            .SpreadRatLng(7, SpreadRowCat) = r
            .SpreadRatLng(6, SpreadRowCat) = SpreadResetRecord
            .SpreadRatLng(5, SpreadRowCat) = RowRife
            .SpreadRatLng(4, SpreadRowCat) = .EntsDwnNr - RowRife + 1
            .SpreadRatLng(3, SpreadRowCat) = RowLevel
            .SpreadRatLng(2, SpreadRowCat) = .Ents(RowRife).DDe
            .SpreadRatLng(1, SpreadRowCat) = Math.Abs(.NED(rifeIdx).idx)
            .SpreadRatStr(SpreadRowCat) = MonomialAsk

          End If

        End If
      Next

      RowRif = SpreadRowCat

      ' The final checkpoint covers leaf rows after the last total row; no total row occupies the
      ' current slot, so the ranges are one slot later than at the in-loop checkpoints.
      If .SortCol > 0 And SpreadResetRecord > 0 Then
        ArraySort(oStm, SpreadRowCat, sortModif, SpreadResetRecord, SpreadRowCat - SpreadResetRecord + 1, SpreadRowCat - 1 + 1)
        TotRedo = TotRedo Or sortModif
      End If

      If CumulativeYYYY And SpreadResetRecord > 0 Then
        ArrayFunction(oStm, sortModif, SpreadResetRecord, RowRif - SpreadResetRecord + 1, RowRif - 1 + 1, .ValuesROW(.ValuesRN).Vrow)
        TotRedo = TotRedo Or sortModif
      End If

      ' Controllo per totale sotto
      If .DwnTot Or .EntsDwnNr = 0 Then
        SpreadEnd = SpreadRowCat + 1
      Else
        SpreadEnd = SpreadRowCat
      End If

      ' Fewer rows used than counted means rows were dropped, so the arrays are trimmed and
      ' TotRedo asks the caller to recompute totals.
      If SpreadEnd < SpreadTmp Then

        TotRedo = True

        .SpreadRN = SpreadEnd

        ReDim Preserve .SpreadRatLng(8, SpreadEnd)
        ReDim Preserve .SpreadRatStr(SpreadEnd)
      End If

      ' Spread row 1 is the header row and points at ValuesROW 1.
      .SpreadRatLng(7, 1) = 1
      .SpreadRatLng(8, 1) = .ValuesROW(1).Vrow

      ' x caricamento diretto dei valori
      '   aggiornamento formattazione tot

      If .EntsDwnNr = 0 Then

        ' The final row gets level 2 and no label when there are no down entities, or level 3 with
        ' the final-total label when DwnTot is on.
        .ValuesROW(ValuesRN).SSrow = SpreadEnd
        .SpreadRatLng(8, SpreadEnd) = .ValuesROW(ValuesRN).Vrow
        .SpreadRatLng(7, SpreadEnd) = ValuesRN
        .SpreadRatLng(3, SpreadEnd) = 2
        .SpreadRatStr(SpreadEnd) = String.Empty

      ElseIf .DwnTot Then
        .ValuesROW(ValuesRN).SSrow = SpreadEnd
        .SpreadRatLng(8, SpreadEnd) = .ValuesROW(ValuesRN).Vrow
        .SpreadRatLng(7, SpreadEnd) = ValuesRN
        .SpreadRatLng(3, SpreadEnd) = 3
        .SpreadRatStr(SpreadEnd) = MeansTotalFinal(oStm.oLay)
      End If

    End With

  End Sub


  ''' <summary>
  ''' Lays out the columns of the current block, LayProps.blk, in two passes. With wExec False it
  ''' only reserves the range Bini..Bend and advances ValuesCN; with wExec True it fills ValuesCOL
  ''' (block, header text, entity, element and LTVG kind) within that range. Without across entities
  ''' each block takes one column. With across entities, a formula block copies the layout of the
  ''' block AlgBlockLike names, and other blocks get the nested across layout from HdnCOLdoLoop plus
  ''' a final G column.
  ''' </summary>
  Public Sub HdnCOLdo(oStm As oStmType, ByRef wExec As Boolean)
    ' ### format intestazioni colonna ###########################
    Dim c As Integer
    Dim d6 As Short
    Dim OnlyByR As Short
    Dim CntCol As Short

    Dim Col_Ini(32) As Integer
    Dim Col_End(32) As Integer
    Dim CoupleEpos(32) As Short

    With oStm
      With .oLay
        ' 17_02_2016
        ' ### SOLO BY COL

        If .EntsAcrNr = 0 Then
          If wExec = False Then

            ' Block 1 restarts the count at 1, so column 1 stays outside every block and block 1's
            ' only column here is 2.
            If .LayProps.blk = 1 Then .ValuesCN = 1
            .Block(.LayProps.blk).Bini = .ValuesCN
            .ValuesCN += 1
            .Block(.LayProps.blk).Bend = .ValuesCN

          Else
            ' Each column of the block is marked as V and takes the block's trimmed header text.
            For c = .Block(.LayProps.blk).Bini + 1 To .Block(.LayProps.blk).Bend

              .ValuesCOL(c).blk = .LayProps.blk
              .ValuesCOL(c).hdn = Trim(.Block(.LayProps.blk).hdn)
              .ValuesCOL(c).LTVG = "V"

            Next

            ' verifichiamo cosa copiare

            'se per caso blocco utile uguale a ranges e non a solo 3 righe TOT
            If .Block(.LayProps.blk).AcrDDe > 0 AndAlso _
               .Block(.LayProps.blk).tipo = 2 AndAlso _
               Not .Block(.LayProps.blk).Bini + 1 = .Block(.LayProps.blk).Bend Then

              ' AlgBlockLike may name a block at or after this one; it is capped to the previous
              ' block, whose columns are already laid out.
              d6 = AlgBlockLike(oStm, .LayProps.blk)
              If d6 > .LayProps.blk Then d6 = .LayProps.blk - 1

              For c = 1 To .Block(.LayProps.blk).Bend - .Block(.LayProps.blk).Bini

                .ValuesCOL(.Block(.LayProps.blk).Bini + c).edes = .ValuesCOL(.Block(d6).Bini + c).edes

              Next

            End If

          End If

        Else
          ' ### SOLO BY ROW, RANGE COL-ROW

          ' cambio di range o prima riga
          Dim sameClem As Boolean = .LayProps.blk = 1 AndAlso .Block(1).IsExpression
          ' sameClem sends a formula block to the full across layout instead of copying one: this
          ' happens when block 1 is an expression, or when the block's AcrDDe differs from the
          ' previous block's.
          If Not sameClem AndAlso
             .LayProps.blk > 1 AndAlso .Block(.LayProps.blk).tipo = 2 AndAlso
             .Block(.LayProps.blk).AcrDDe <> .Block(.LayProps.blk - 1).AcrDDe Then
            sameClem = True
          End If

          If .Block(.LayProps.blk).tipo = 2 AndAlso Not sameClem Then

            d6 = AlgBlockLike(oStm, .LayProps.blk)
            If d6 > .LayProps.blk Then d6 = .LayProps.blk - 1

            If wExec = False Then

              If .LayProps.blk = 1 Then .ValuesCN = 1
              .Block(.LayProps.blk).Bini = .ValuesCN
              If d6 = 0 Then
                .ValuesCN += 1
              Else
                ' The width is copied from the referenced block, or is a single column when there
                ' is none.
                .ValuesCN += .Block(d6).Bend - .Block(d6).Bini
              End If
              .Block(.LayProps.blk).Bend = .ValuesCN

            Else

              'se un algo
              If .Block(.LayProps.blk).Bini + 1 = .Block(.LayProps.blk).Bend Then
                ' A one-column formula block gets only block and header; a wider one copies label,
                ' element and LTVG kind from the referenced block at the same offset.
                c = .Block(.LayProps.blk).Bend
                .ValuesCOL(c).blk = .LayProps.blk
                .ValuesCOL(c).hdn = Trim(.Block(.LayProps.blk).hdn)
              Else
                For c = 1 To .Block(.LayProps.blk).Bend - .Block(.LayProps.blk).Bini
                  .ValuesCOL(.Block(.LayProps.blk).Bini + c).blk = .LayProps.blk
                  .ValuesCOL(.Block(.LayProps.blk).Bini + c).hdn = Trim(.Block(.LayProps.blk).hdn)
                  .ValuesCOL(.Block(.LayProps.blk).Bini + c).edes = .ValuesCOL(.Block(d6).Bini + c).edes
                  .ValuesCOL(.Block(.LayProps.blk).Bini + c).eidx = .ValuesCOL(.Block(d6).Bini + c).eidx
                  .ValuesCOL(.Block(.LayProps.blk).Bini + c).LTVG = .ValuesCOL(.Block(d6).Bini + c).LTVG
                Next
              End If
            End If

          Else
            ' ---------------------------------------
            ' 31-7-2015
            ' loop di scarico di colonne in testata singola
            For OnlyByR = .EntsNr To 1 Step -1
              ' Across entities are collected from last to first, so index 1 is the innermost and
              ' CntCol the outermost; HdnCOLdoLoop starts from CntCol.
              If .Ents(OnlyByR).Grp = 2 And Not .Ents(OnlyByR).XParent Then CntCol += 1 : Col_Ini(CntCol) = .Ents(OnlyByR).LstIni + 1 : Col_End(CntCol) = .Ents(OnlyByR).LstEnd : CoupleEpos(CntCol) = OnlyByR
            Next

            If wExec = False Then
              .Block(.LayProps.blk).Bini = .ValuesCN
              'se primo blocco
              If .LayProps.blk = 1 Then .Block(.LayProps.blk).Bini = 1
              c = .Block(.LayProps.blk).Bini
              HdnCOLdoLoop(oStm, CntCol, c, Col_Ini, Col_End, CoupleEpos, False)
              ' c returns from the loop at the last nested column; one more column is reserved for
              ' the G grand total.
              .ValuesCN = c + 1
              .Block(.LayProps.blk).Bend = .ValuesCN

            Else
              c = .Block(.LayProps.blk).Bini
              HdnCOLdoLoop(oStm, CntCol, c, Col_Ini, Col_End, CoupleEpos, True)
              c += 1
              .ValuesCOL(c).blk = .LayProps.blk
              .ValuesCOL(c).hdn = Trim(.Block(.LayProps.blk).hdn)
              .ValuesCOL(c).DDe = 0
              .ValuesCOL(c).edes = MeansTotalTOTAL()
              .ValuesCOL(c).eidx = 0
              .ValuesCOL(c).LTVG = "G"

            End If

          End If
        End If
      End With
    End With

  End Sub

  ''' <summary>
  ''' Walks the across entity levels recursively from the outermost (ep = CntCol) to the innermost
  ''' (ep = 1), counting columns when wExec is False and filling ValuesCOL when it is True. At the
  ''' innermost level each element is a V column. At outer levels an element gets an L column, the
  ''' whole next-level list, then a T column; an element with a negative idx gets only its L column.
  ''' With 2 outer and 3 inner elements, each outer element takes 1 + 3 + 1 = 5 columns, 10 in all.
  ''' </summary>
  Private Sub HdnCOLdoLoop(oStm As oStmType, ep As Short, ByRef Col As Integer, ByRef pIni() As Integer, ByRef pEnd() As Integer, ByRef Epos() As Short, ByRef wExec As Boolean)
    ' ### format intestazioni colonna ###########################
    Dim x As Integer

    With oStm
      With .oLay

        If wExec = False Then

          If ep = 1 Then

            For x = pIni(ep) To pEnd(ep)
              Col += 1
            Next

          Else
            For x = pIni(ep) To pEnd(ep)
              Col += 1
              ' The counting pass mirrors the filling pass: one column per element, plus the
              ' nested list and its closing column for elements with a positive idx.
              If .NEA(x).idx > 0 Then HdnCOLdoLoop(oStm, ep - 1, Col, pIni, pEnd, Epos, wExec) : Col += 1
            Next
          End If

        Else
          If ep = 1 Then

            For x = pIni(ep) To pEnd(ep)
              Col += 1
              .ValuesCOL(Col).blk = .LayProps.blk
              .ValuesCOL(Col).hdn = Trim(.Block(.LayProps.blk).hdn)
              .ValuesCOL(Col).DDe = .Ents(Epos(ep)).DDe


              If .NEA(x).idx < 0 Then
                ' A negative idx carries its layout in Des: character 1 is the LTVG kind,
                ' characters 2 to 4 the entity position, and the label starts at character 5.
                .ValuesCOL(Col).edes = RTrim(Mid$(.NEA(x).Des, 5))
                .ValuesCOL(Col).eidx = -.NEA(x).idx
                .ValuesCOL(Col).LTVG = Left$(.NEA(x).Des, 1)
                .ValuesCOL(Col).Epos = CInt(Mid$(.NEA(x).Des, 2, 3))
                .ValuesCOL(Col).DDe = .Ents(.ValuesCOL(Col).Epos).DDe
              Else
                .ValuesCOL(Col).edes = RTrim(.NEA(x).Des)
                .ValuesCOL(Col).eidx = .NEA(x).idx
                .ValuesCOL(Col).LTVG = "V"
              End If

            Next
          Else
            For x = pIni(ep) To pEnd(ep)

              Col += 1
              .ValuesCOL(Col).blk = .LayProps.blk
              .ValuesCOL(Col).hdn = Trim(.Block(.LayProps.blk).hdn)
              .ValuesCOL(Col).DDe = .Ents(Epos(ep)).DDe

              If .NEA(x).idx < 0 Then
                .ValuesCOL(Col).edes = RTrim(Mid$(.NEA(x).Des, 5))
                .ValuesCOL(Col).eidx = -.NEA(x).idx
                .ValuesCOL(Col).LTVG = "L"
                .ValuesCOL(Col).Epos = Epos(ep)

              Else
                .ValuesCOL(Col).edes = RTrim(.NEA(x).Des)
                .ValuesCOL(Col).eidx = .NEA(x).idx
                .ValuesCOL(Col).LTVG = "L"
                .ValuesCOL(Col).Epos = Epos(ep)

                ' colle entità SINGOLE
                HdnCOLdoLoop(oStm, ep - 1, Col, pIni, pEnd, Epos, wExec)

                ' The column after the nested list is the T total of this element, with the same
                ' label, element and position as its L column.
                Col += 1

                .ValuesCOL(Col).blk = .LayProps.blk
                .ValuesCOL(Col).hdn = Trim(.Block(.LayProps.blk).hdn)
                .ValuesCOL(Col).DDe = .Ents(Epos(ep)).DDe

                .ValuesCOL(Col).edes = RTrim(.NEA(x).Des)
                .ValuesCOL(Col).eidx = .NEA(x).idx
                .ValuesCOL(Col).LTVG = "T"
                .ValuesCOL(Col).Epos = Epos(ep)

              End If

            Next

          End If

        End If

      End With

    End With

  End Sub

  ''' <summary>
  ''' Builds the row header grid ValuesROW: row 1 is the header, row rTot the final total, and the
  ''' rows between come from HdnROWdoLoop over the down entities. With wExec False it returns the
  ''' row count without allocating when there are down entities; with True it allocates ValuesROW
  ''' and writes rife and sIdx. Without down entities there are only rows 1 and 2.
  ''' </summary>
  Public Function HdnROWdo(oStm As oStmType, ByRef wExec As Boolean) As Integer
    ' ### format intestazioni righe ###########################
    '   numero riga max nel caso di wExec = false
    Dim ep As Short
    Dim CntRow As Short
    Dim r As Integer
    Dim rTot As Integer

    Dim sompyRow As Boolean
    Dim Row_Ini(32) As Integer
    Dim Row_End(32) As Integer
    Dim CoupleEpos(32) As Short

    With oStm
      With .oLay

        If .EntsDwnNr = 0 Then
          .ValuesRN = 2
          rTot = 2
        Else
          ' loop di scarico di righe
          For ep = .EntsNr To 1 Step -1
            If .Ents(ep).Grp = 1 And Not .Ents(ep).XParent Then
              sompyRow = True
              CntRow += 1
              Row_Ini(CntRow) = .Ents(ep).LstIni + 1
              Row_End(CntRow) = .Ents(ep).LstEnd
              CoupleEpos(CntRow) = ep
            End If
          Next

          ' Counting starts at 1 for the header row; the loop adds the entity rows and one more
          ' row is added for the final total.
          r = 1

          If sompyRow Then HdnROWdoLoop(oStm.oLay, CntRow, r, Row_Ini, Row_End, CoupleEpos, False)
          ' Valuer + 1

          rTot = r + 1

          If wExec = False Then
            Return rTot
          End If
          .ValuesRN = rTot
        End If

        ' Allocation clears every row; rows 1 and rTot are also set explicitly to rife 0, which
        ' the other routines treat as neither leaf nor subtotal.
        ReDim .ValuesROW(rTot)
        .ValuesROW(1).sIdx = 0
        .ValuesROW(1).rife = 0
        .ValuesROW(rTot).sIdx = 0
        .ValuesROW(rTot).rife = 0

        If sompyRow Then
          r = 1
          HdnROWdoLoop(oStm.oLay, CntRow, r, Row_Ini, Row_End, CoupleEpos, True)
        End If

        If Not wExec Then Return rTot

      End With
    End With

  End Function

  ''' <summary>
  ''' Recursive row counterpart of HdnCOLdoLoop. At the innermost level each element is one leaf row
  ''' with rife = NED index and sIdx = its idx. At outer levels each element gets an opening row,
  ''' the whole next-level list, and a closing row.
  ''' </summary>
  Public Sub HdnROWdoLoop(SL As LayoutType, ep As Short, ByRef Row As Integer, ByRef pIni() As Integer, ByRef pEnd() As Integer, ByRef Epos() As Short, ByRef wExec As Boolean)
    ' ### format intestazioni riga ###########################
    Dim v As Integer

    With SL
      If wExec = False Then

        If ep = 1 Then
          For v = pIni(ep) To pEnd(ep)
            Row += 1
          Next
        Else
          For v = pIni(ep) To pEnd(ep)
            Row += 1
            If .NED(v).idx > 0 Then HdnROWdoLoop(SL, ep - 1, Row, pIni, pEnd, Epos, wExec) : Row += 1 ' totale sottostante
          Next
        End If

      Else
        If ep = 1 Then
          For v = pIni(ep) To pEnd(ep)

            Row += 1
            If .NED(v).idx < 0 Then
              ' An element with a negative idx becomes a total row whose position comes from
              ' characters 2 to 4 of Des, with level 1 when Des starts with "T".
              .ValuesROW(Row).rife = -(v * 1000 + CInt(Mid$(.NED(v).Des, 2, 3)) * 10)
              If Left$(.NED(v).Des, 1) = "T" Then .ValuesROW(Row).rife -= 1
            Else
              .ValuesROW(Row).rife = v
              .ValuesROW(Row).sIdx = .NED(v).idx

            End If

          Next
        Else
          For v = pIni(ep) To pEnd(ep)
            Row += 1

            If .NED(v).idx < 0 Then
              .ValuesROW(Row).rife = -(v * 1000 + CInt(Mid$(.NED(v).Des, 2, 3)) * 10)
              If Left$(.NED(v).Des, 1) = "T" Then .ValuesROW(Row).rife -= 1

            Else
              ' Totals are coded as −(NED index × 1000 + entity position × 10 + level), with level
              ' 1 for the closing row; element 7 at position 2 gives opening −7020 and closing
              ' −7021.
              .ValuesROW(Row).rife = -(v * 1000 + Epos(ep) * 10)
              HdnROWdoLoop(SL, ep - 1, Row, pIni, pEnd, Epos, wExec)
              Row += 1
              .ValuesROW(Row).rife = -(v * 1000 + Epos(ep) * 10 + 1)
            End If
          Next

        End If

      End If
    End With

  End Sub

  ''' <summary>
  ''' Sparse version of HdnROWdo: a leaf row is kept only when VRowDic has an entry for its position
  ''' in the full grid, and that entry is its ValuesN row. The count pass (wExec False) counts
  ''' structural rows in VRowRifeNr, creates an empty VRowDic sized from the full row count, and
  ''' returns that count. The fill pass uses whatever entries VRowDic holds by then, allocates
  ''' VRowRifeNr + VRowDic.Count + 2 rows, and returns −1 if the allocation fails.
  ''' </summary>
  Public Function HdnROWdoMay(oStm As oStmType, ByRef wExec As Boolean) As Integer
    ' ### format intestazioni righe ###########################
    '   numero riga max nel caso di wExec = false
    '   -1 se la matrice righe non puo' essere allocata
    Dim ep As Short
    Dim CntRow As Short
    Dim rTot As Integer
    Dim RowALL As Integer

    Dim sompyRow As Boolean
    Dim Row_Ini(32) As Integer
    Dim Row_End(32) As Integer
    Dim CoupleEpos(32) As Short

    With oStm.oLay

      ' loop di scarico di righe
      For ep = .EntsNr To 1 Step -1
        If .Ents(ep).Grp = 1 And Not .Ents(ep).XParent Then
          sompyRow = True
          CntRow += 1
          Row_Ini(CntRow) = .Ents(ep).LstIni + 1
          Row_End(CntRow) = .Ents(ep).LstEnd
          CoupleEpos(CntRow) = ep
        End If
      Next

      If wExec = False Then
        ' VRowRifeNr restarts at 0 so the count covers only this layout's structural rows.
        .VRowRifeNr = 0

        Dim RowCount As Integer = 1
        If sompyRow Then HdnROWdoMayLoop(oStm.oLay, CntRow, RowCount, RowALL, Row_Ini, Row_End, CoupleEpos, False)
        ' Valuer + 1
        rTot = RowCount + 1
        ' Capacity is one eightieth of the full row count, capped at 100000, so 8000 rows give
        ' 100; the concurrency level is MAPSnr.
        Dim dicSubDim As Integer = CInt(Math.Min(100000, rTot / 80))
        .VRowDic = New System.Collections.Concurrent.ConcurrentDictionary(Of Integer, Integer)(oStm.oDtb.MAPSnr, dicSubDim)

        .ThisRow = 0
        Return rTot
      Else

        ' The 2 extra rows are the header row and the final total row.
        rTot = .VRowRifeNr + .VRowDic.Count + 2

        .ValuesRN = rTot

        Try
          ReDim .ValuesROW(rTot)
        Catch ex As Exception
          Return -1
        End Try
        .ValuesROW(1).sIdx = 0
        .ValuesROW(1).rife = 0
        .ValuesROW(rTot).sIdx = 0
        .ValuesROW(rTot).rife = 0

        If sompyRow Then

          Dim RowCount As Integer = 1
          RowALL = 1
          ' ThisRow starts after the rows already numbered through VRowDic, so each structural
          ' row, and finally the total row, gets the next free ValuesN row.
          .ThisRow = .VRowDic.Count
          HdnROWdoMayLoop(oStm.oLay, CntRow, RowCount, RowALL, Row_Ini, Row_End, CoupleEpos, True)
          .ThisRow = .ThisRow + 1
          .ValuesROW(rTot).Vrow = .ThisRow
        End If

      End If
    End With
  End Function

  Public Sub HdnROWdoMayLoop(SL As LayoutType,
                           ep As Short, ByRef Row As Integer, ByRef RowALL As Integer, ByRef pIni() As Integer, ByRef pEnd() As Integer, ByRef Epos() As Short, ByRef wExec As Boolean)
    ' ### format intestazioni righe ###########################
    Dim v As Integer

    With SL
      If wExec = False Then

        If ep = 1 Then
          For v = pIni(ep) To pEnd(ep)
            ' At the innermost level, only elements with a negative idx are structural rows;
            ' positive ones are leaf rows that may come from VRowDic.
            If .NED(v).idx < 0 Then .VRowRifeNr += 1
            Row += 1
          Next
        Else
          For v = pIni(ep) To pEnd(ep)
            Row += 1
            .VRowRifeNr += 1
            ' An outer element with a positive idx adds an opening row, its nested rows and a
            ' closing row, two of them structural.
            If .NED(v).idx > 0 Then HdnROWdoMayLoop(SL, ep - 1, Row, RowALL, pIni, pEnd, Epos, wExec) : Row += 1 : .VRowRifeNr += 1 ' totale sottostante
          Next
        End If

      Else
        If ep = 1 Then
          For v = pIni(ep) To pEnd(ep)

            RowALL += 1

            If .NED(v).idx < 0 Then

              Row += 1
              .ThisRow = .ThisRow + 1
              .ValuesROW(Row).Vrow = .ThisRow
              .ValuesROW(Row).rife = -(v * 1000 + CInt(Mid$(.NED(v).Des, 2, 3)) * 10)

              If Left$(.NED(v).Des, 1) = "T" Then
                .ValuesROW(Row).rife -= 1

              End If

            Else

              ' RowALL is the position in the full, unfiltered grid; leaf rows missing from
              ' VRowDic get no row.
              If .VRowDic.ContainsKey(RowALL) Then

                Row += 1
                .ValuesROW(Row).Vrow = .VRowDic(RowALL)
                .ValuesROW(Row).rife = v
                .ValuesROW(Row).sIdx = .NED(v).idx
              End If

            End If

          Next
        Else
          For v = pIni(ep) To pEnd(ep)
            RowALL += 1
            If .NED(v).idx < 0 Then
              Row += 1
              .ThisRow = .ThisRow + 1
              .ValuesROW(Row).Vrow = .ThisRow
              .ValuesROW(Row).rife = -(v * 1000 + CInt(Mid$(.NED(v).Des, 2, 3)) * 10)
              If Left$(.NED(v).Des, 1) = "T" Then .ValuesROW(Row).rife -= 1

            Else
              Row += 1
              .ThisRow = .ThisRow + 1
              .ValuesROW(Row).Vrow = .ThisRow
              .ValuesROW(Row).rife = -(v * 1000 + Epos(ep) * 10)
              HdnROWdoMayLoop(SL, ep - 1, Row, RowALL, pIni, pEnd, Epos, wExec)
              Row += 1
              RowALL += 1

              .ThisRow = .ThisRow + 1
              .ValuesROW(Row).Vrow = .ThisRow
              .ValuesROW(Row).rife = -(v * 1000 + Epos(ep) * 10 + 1)

            End If

          Next

        End If

      End If
    End With

  End Sub


  ''' <summary>
  ''' Expands each expression data block into the blocks of its expression. The block itself takes
  ''' the type, algorithm and total settings of the expression's main block (BlockExpPos). The
  ''' expression's other blocks are appended at the end of oLay.Block with the block's AcrDDe, and
  ''' nested expression blocks among them are expanded in a later round. ExpressionBlockPosOffset
  ''' and ExpressionBlockPosAsc let AlgBlockLike map the letters in expression formulas to the
  ''' appended block numbers.
  ''' </summary>
  Public Sub ExpressionsAdjustBlocks(oStm As oStmType, ByRef oLay As LayoutType)

    '  ####################################
    Dim ExpressionBlockPosOffset As Short = oLay.BlockNrAnteExpressions
    ' 23 11 2016
    Dim LoopBlocks As New List(Of Short)
    ' Only the blocks that existed before any expansion are queued at first; appended blocks join
    ' the queue only if they are themselves expression data blocks.
    For e = 1 To oLay.BlockNrAnteExpressions
      LoopBlocks.Add(e)
    Next
    Do While LoopBlocks.Count > 0
      ' Iterating a copy lets LoopBlocks change inside the loop; blocks appended here are
      ' processed in the next round of the Do loop.
      Dim withoutExpressions As New List(Of Short)(LoopBlocks)
      For Each actualBlk In withoutExpressions
        LoopBlocks.Remove(actualBlk)
        If oLay.Block(actualBlk).IsExpression AndAlso
           oLay.Block(actualBlk).tipo = 1 Then

          Dim ExpBlock As ExpType = BoardUtilities.Cloner.Clone(oStm.oDtb.ExpressionsList(oLay.Block(actualBlk).nam))

          ' The header falls back in turn to the block's est, the main expression block's hdn, and
          ' the expression's est, each used only while hdn is still Nothing.
          If IsNothing(oLay.Block(actualBlk).hdn) Then oLay.Block(actualBlk).hdn = oLay.Block(actualBlk).est
          If IsNothing(oLay.Block(actualBlk).hdn) Then oLay.Block(actualBlk).hdn = ExpBlock.Block(ExpBlock.BlockExpPos).hdn
          If IsNothing(oLay.Block(actualBlk).hdn) Then oLay.Block(actualBlk).hdn = ExpBlock.est

          oLay.Block(actualBlk).tipo = ExpBlock.Block(ExpBlock.BlockExpPos).tipo
          oLay.Block(actualBlk).typ = ExpBlock.Block(ExpBlock.BlockExpPos).typ
          oLay.Block(actualBlk).AlgTyp = ExpBlock.Block(ExpBlock.BlockExpPos).AlgTyp
          oLay.Block(actualBlk).alg = ExpBlock.Block(ExpBlock.BlockExpPos).alg
          ' The expanded block gets no totals (tot 0) and TotMode 1.
          oLay.Block(actualBlk).tot = 0
          oLay.Block(actualBlk).TotMode = 1
          oLay.Block(actualBlk).ExpressionBlockPosOffset = ExpressionBlockPosOffset
          ' 64 + position is the character code of that position's letter (65 is A), the form
          ' AlgBlockLike compares characters against.
          oLay.Block(actualBlk).ExpressionBlockPosAsc = 64 + ExpBlock.BlockExpPos

          ' This makes room for BlockNr − 1 new blocks, since the main expression block reuses the
          ' existing slot.
          ReDim Preserve oLay.Block(oLay.BlockNr + ExpBlock.BlockNr - 1)
          For e = 1 To ExpBlock.BlockNr
            If Not e = ExpBlock.BlockExpPos Then
              ' aggiunta blocco
              oLay.BlockNr += 1
              oLay.Block(oLay.BlockNr).Initialize()
              oLay.Block(oLay.BlockNr) = ExpBlock.Block(e)
              oLay.Block(oLay.BlockNr).ExpressionBlockPosOffset = ExpressionBlockPosOffset
              ' Appended blocks take the expanding block's AcrDDe, so they sit on the same across
              ' entity.
              oLay.Block(oLay.BlockNr).AcrDDe = oLay.Block(actualBlk).AcrDDe
              If oLay.Block(oLay.BlockNr).IsExpression AndAlso oLay.Block(oLay.BlockNr).tipo = 1 Then
                LoopBlocks.Add(oLay.BlockNr)
              End If

            End If
          Next
          ' The next expansion's letters are offset past all blocks appended so far.
          ExpressionBlockPosOffset = oLay.BlockNr

        End If

      Next

    Loop

  End Sub

  ''' <summary>
  ''' Runs a layout from start to end. After the early exits, it expands expressions, narrows or
  ''' transposes cube dimensions when asked, checks the layout, sets block flags and loads values
  ''' with NBlocchi. It then runs DoPicker, forecast, ConsolidationCube, data rules, the first down
  ''' totals, summaries, tipo 6 blocks, formulas with their rules and totals, sort set-up,
  ''' LancioCatRat with filters, total recalculation, expression clean-up, string rules, rules
  ''' selection, Nexel and final summaries. The Finally block undoes dimension changes and clears
  ''' dirty flags.
  ''' </summary>
  Public Sub Lancio(oStm As oStmType, ByRef Onam As String, ByRef Oindex As Short, ByRef NewRep As Boolean,
                    Optional AvoidRulesCalc As Boolean = False,
                    Optional BlkList As List(Of Short) = Nothing, Optional AllowNexelDo As Boolean = True, Optional NexelLiteMode As Boolean = False,
                    Optional BeamCalling As Boolean = False,
                    Optional BeamFirstStep As Boolean = False,
                    Optional IsSplitSplatBasedOn As Boolean = False)
    ' ### ESECUZIONE LAYOUT #####################
    Dim d2 As Short
    Dim ArrayRedo As Boolean
    Dim rubberCube As Boolean
    Dim LTotRedo, StringSortOfBlk As Boolean
    Dim Formule, AnyAlgYES, AnyDecYES, CUMUnonRIF, CatRatDone As Boolean

    Dim OriginalParksSdd As Dictionary(Of Short, DDvTypeDims)
    Dim OriginalParksPD As Dictionary(Of Short, DDvTypeDims)

    ' A layout in the user cache run for a list of blocks only loads those blocks' values and then
    ' frees memory.
    Dim BlkSplitSplatSave As Boolean = oStm.oLay.IsInUserCache AndAlso Not IsNothing(BlkList)

    Try


      If oStm.oLay.IsJOB Then Exit Sub

      If oStm.SessionDTB.oSct.PassSelError Then
        Exit Sub
      End If

      ' dummyStr "NoLancio" suppresses exactly one run and is consumed.
      If oStm.dummyStr = "NoLancio" Then
        oStm.dummyStr = String.Empty
        Exit Sub
      End If

      CUMUnonRIF = False

      ' The block count before expansion is stored once; it is used at the end to drop the
      ' appended expression blocks.
      If oStm.oLay.BlockNrAnteExpressions = 0 Then oStm.oLay.BlockNrAnteExpressions = oStm.oLay.BlockNr
      If oStm.oLay.HasExpressions Then ExpressionsAdjustBlocks(oStm, oStm.oLay)

      ' The result decides whether RubberCubeDo runs here and whether its restore runs in Finally.
      rubberCube = NGetLayRubberAndTrasposable(oStm)
      oStm.oLay.LancioRunning = -1
      oStm.oLay.LancioBreak = 0

      If Not NexelLiteMode Then

        NSetEntsAll(oStm.oDtb, oStm.oLay, oStm.SessionDTB)

        If rubberCube Then
          ' Rubber-cube narrowing runs before PD transposition; Finally undoes them in reverse
          ' order, so the rubber-cube copy is written last.
          OriginalParksSdd = RubberCubeDo(oStm, False)
          ' qui 30062016
        End If

        If oStm.oLay.PD_TrasposeIn Then
          OriginalParksPD = PD_Traspose(oStm)
        End If

        ' The check passes in every case because VerifyRowsLimit returns True; otherwise the run
        ' would break with code 3002.
        If Not VerifyRowsLimit(oStm) Then
          oStm.oLay.LancioBreak = -1
          Throw New BoardServerException(CType(3002, BoardErrorCodes))
        End If

        For d2 = 1 To oStm.oDtb.DDeNr
          oStm.SessionDTB.oEnt(d2).Index = ENTindexEnum.idx
        Next


        ChiudiVRB(oStm)

        Dim bolControlloPrimoCategOK As Boolean = False

        ' Semaforo below 2 stops Beam runs silently; other runs fail with code 3001 unless the
        ' check reported the first category as valid.
        NChkLay(oStm.oDtb, oStm.oLay, oStm.SessionDTB, True, bolControlloPrimoCategOK, False, BeamCalling)
        If oStm.oLay.Semaforo < 2 Then
          If BeamCalling Then
            Return
          Else
            If Not bolControlloPrimoCategOK Then Throw New BoardServerException(CType(3001, BoardErrorCodes))
          End If
        End If

        ' # 11-1-2016
        If Not BeamCalling OrElse BeamFirstStep Then

          ' The innermost down entity is recorded for Nexel.
          If oStm.oLay.EntsDwnNr > 0 Then
            oStm.oLay.NexelByRowDDe = oStm.oLay.Ents(oStm.oLay.EntsDwnNr).DDe
            oStm.oLay.NexelByRowEidx = oStm.oLay.Ents(oStm.oLay.EntsDwnNr).idx
          End If


          ' Collapse mode needs at least two down entities; otherwise it is switched off.
          If oStm.oLay.ClpsMode > 0 AndAlso oStm.oLay.EntsDwnNr <= 1 Then
            oStm.oLay.ClpsMode = 0
          End If

          ArrayRedo = LancioTipo6ask(oStm)

          Formule = False : AnyAlgYES = False : AnyDecYES = False

          oStm.oLay.RuleDat = False
          oStm.oLay.RuleAlg = False
          oStm.oLay.RuleLag = False
          oStm.oLay.AllowEntry = False
          oStm.oLay.CCon = False
          oStm.oLay.WintOn = 0
          oStm.oLay.RuleDDe = 0
          Dim HdnSelBlk As Boolean = False

          For d2 = 1 To oStm.oLay.BlockNr

            If oStm.oLay.Block(d2).IsTwinQDR Then oStm.oLay.ContainsTwinQDR = True

            If Not HdnSelBlk AndAlso
             Not IsNothing(oStm.oLay.Block(d2).ReferTo) AndAlso
             Not String.IsNullOrEmpty(oStm.oLay.Block(d2).hdn) AndAlso
             oStm.oLay.Block(d2).hdn.ToLower.Contains("@selection") Then

              HdnSelBlk = True

            End If

            If IsNothing(BlkList) OrElse
               BlkList.Contains(d2) Then

              oStm.oLay.Block(d2).Special = 0

              ' Data blocks with a formula in oSTO layouts, except those starting with "choose",
              ' are marked Special 1 and treated as formula blocks below.
              If oStm.oLay.OBJtype = "oSTO" AndAlso
                oStm.oLay.Block(d2).tipo = 1 AndAlso
                oStm.oLay.Block(d2).alg <> "" AndAlso
                Left(Trim(LCase(oStm.oLay.Block(d2).alg)), 6) <> "choose" Then

                oStm.oLay.Block(d2).Special = 1
              End If

              ' The rules DDe comes from the first block with a RuleIdx; later blocks set RuleDat,
              ' RuleAlg or RuleLag only when their rules resolve to that same DDe.
              If oStm.oLay.Block(d2).RuleIdx <> 0 And oStm.oLay.RuleDDe = 0 Then
                'numero blocco regole
                oStm.oLay.RuleDDe = GetRulesDDe(oStm, oStm.oLay.Block(d2).RuleIdx)
              End If

              If oStm.oLay.Block(d2).RuleIdx Then
                If oStm.oLay.Block(d2).RulesOnTotals Then StringSortOfBlk = True

                If GetRulesDDe(oStm, oStm.oLay.Block(d2).RuleIdx) = oStm.oLay.RuleDDe Then
                  Select Case oStm.oLay.Block(d2).tipo
                    Case 1 : oStm.oLay.RuleDat = True
                    Case 2 : oStm.oLay.RuleAlg = True
                    Case 4 : If d2 > 1 Then oStm.oLay.RuleLag = True
                  End Select
                End If
              End If

              ' BlockFunction 8, 9 or 200 turns forecast mode 7 on for data blocks, and is cleared
              ' on any other block.
              If oStm.oLay.Block(d2).BlockFunction = 8 _
              OrElse oStm.oLay.Block(d2).BlockFunction = 9 _
              OrElse oStm.oLay.Block(d2).BlockFunction = 200 Then
                If oStm.oLay.Block(d2).tipo = 1 Then
                  oStm.oLay.WintOn = 7
                Else
                  oStm.oLay.Block(d2).BlockFunction = 0
                End If
              End If

              Dim Passinside As Boolean = False
              ' PassOn with PassDbLevel below 1 makes every listed block read-only.
              If oStm.SessionDTB.oSct.PassOn > 0 And oStm.SessionDTB.oSct.PassDbLevel < 1 Then Passinside = True

              ' A cube name found in lower case in PassInfos makes the block read-only; found in
              ' upper case, it also detaches the block by setting DDv and tipo to 0.
              If oStm.SessionDTB.oSct.PassOn > 0 _
                  And Not oStm.SessionDTB.oSct.PassInfos = String.Empty _
                  And oStm.oLay.Block(d2).DDv > 0 Then
                If InStr(oStm.SessionDTB.oSct.PassInfos, oStm.oDtb.DDv(oStm.oLay.Block(d2).DDv).nam.ToLower) > 0 Then
                  Passinside = True
                Else
                  If InStr(oStm.SessionDTB.oSct.PassInfos, oStm.oDtb.DDv(oStm.oLay.Block(d2).DDv).nam.ToUpper) > 0 Then
                    oStm.oLay.Block(d2).DDv = 0
                    oStm.oLay.Block(d2).tipo = 0
                    Passinside = True
                  End If
                End If
              End If

              If Passinside Then oStm.oLay.Block(d2).AllowEntry = False
              If oStm.oLay.Block(d2).CCmode > 0 Then
                oStm.oLay.CCon = True
              End If

              ' AnyAlgYES and AnyDecYES record formula blocks with TotMode 0 and 1; when both
              ' occur, ValuesCalcFFrec runs near the end.
              If oStm.oLay.Block(d2).tipo = 2 Or oStm.oLay.Block(d2).Special = 1 Then
                Formule = True
                If oStm.oLay.Block(d2).TotMode = 0 Then AnyAlgYES = True
                If oStm.oLay.Block(d2).TotMode = 1 Then AnyDecYES = True
              End If

              ' 9_12_2016
              If oStm.oLay.Block(d2).tipo = 3 Then
                ' Cumulative blocks are forced to typ 2, and CUMUnonRIF keeps totals from being
                ' skipped after a sort.
                oStm.oLay.Block(d2).typ = 2
                CUMUnonRIF = True
              End If

              ' oCOC layouts take data entry from AllowLogicEntry unless the pass rules made the
              ' block read-only.
              If Onam = "oCOC" And Not Passinside Then oStm.oLay.Block(d2).AllowEntry = oStm.oLay.AllowLogicEntry

              ' con questi profili nessuno puo' scrivere
              If oStm.oUsr.ChiaveHL >= 200 And
              oStm.oUsr.ChiaveHL <> 210 And
              oStm.oUsr.ChiaveHL <> 310 Then
                ' ChiaveHL 200 and above, except 210 and 310, removes data entry from every block.
                oStm.oLay.Block(d2).AllowEntry = False
              End If

              If oStm.oLay.Block(d2).AllowEntry Then oStm.oLay.AllowEntry = True


            End If


          Next

          ' Logic entry stays on only if some block allows entry and there are down entities.
          If oStm.oLay.AllowLogicEntry Then
            If Not oStm.oLay.AllowEntry Then oStm.oLay.AllowLogicEntry = 0
            If oStm.oLay.EntsDwnNr = 0 Then oStm.oLay.AllowLogicEntry = 0
          End If

          If HdnSelBlk Then LancioHdnBlockSelection(oStm)

        End If
      End If


      If oStm.oLay.WintOn > 0 Then Frcst_Do(oStm, 0, False)

      If DB10params.ShowElapsedTime Then
        oStm.oLay.LayTitle = String.Empty
        MemoryStatusLog(oStm, "Layout", 3)
      End If

      ' Values are loaded by NBlocchi, with ApriVRB called before it and ChiudiVRB after it.
      ApriVRB(oStm, True)
      NBlocchi(oStm, BlkList, False)
      ChiudiVRB(oStm)

      If oStm.oLay.ContainsTwinQDR Then LancioTwinQDR(oStm)

      ' A cached block-list run stops here after freeing memory, before picker, totals and spread
      ' are built.
      If BlkSplitSplatSave AndAlso Not oStm.oLay.DDvEntryTwiceFis Then
        Try
          NLiberaRam(oStm, False, False, IsSplitSplatBasedOn)
          NLiberaJarr(oStm)
        Catch ex As Exception

        End Try
        Exit Sub
      End If

      If oStm.oLay.LancioBreak Then
        Throw New BoardServerException(BoardErrorCodes.BeamSharedGenericServerError)
      End If

      ' DoPicker runs on freshly loaded values before any totals, so picked numbers are summed
      ' like any other value.
      DoPicker(oStm)

      If oStm.oLay.WintOn > 0 Then Frcst_Do(oStm, 1, False)

      ' Oindex −7 skips this first consolidation pass.
      If Oindex <> -7 Then
        ' ### COREPOINT NUMERO 1
        ConsolidationCube(oStm)

      End If

      If oStm.oLay.RuleDDe > 0 And oStm.oLay.RuleDat Then
        ' regole su basi solo
        ExecRules(oStm, 1, , AvoidRulesCalc)
      End If

      ' This first totals call divides by the block factors and then sums; a LancioBreak raised
      ' during it ends the run.
      DoDwnTotals(oStm, 0, True)
      If oStm.oLay.LancioBreak Then Exit Sub

      ' Summaries on data blocks run after totals so they overwrite the total rows they handle.
      If oStm.oLay.SummaryFunctionNeeded Then SummaryFunction(oStm, 1)

      LTotRedo = False
      ' ArrayRedo is LancioTipo6ask's result, meaning that tipo 6 blocks exist.
      If ArrayRedo Then
        LancioTipo6(oStm, CatRatDone, LTotRedo)
        If oStm.oLay.SummaryFunctionNeeded Then SummaryFunction(oStm, 6)


      End If

      ' GloFormuleFF runs only for a new report; ValuesCalcFF below computes formula values every
      ' time formula blocks exist.
      If NewRep Then
        If Formule Then oStm.EngAlg.GloFormuleFF(oStm, False, False)
      End If


      If Formule Then
        oStm.EngAlg.ValuesCalcFF(oStm)

        ConsolidationCube(oStm)

        If oStm.oLay.RuleDDe > 0 And oStm.oLay.RuleAlg Then
          ExecRules(oStm, 2, , AvoidRulesCalc)
        End If

        ' 30/7/2021
        DoDwnTotals(oStm, 1, False)
      End If

      ' formulazione di fase due per le string
      If oStm.oLay.RuleDDe > 0 And oStm.oLay.RuleLag Then
        ExecRules(oStm, 4, , AvoidRulesCalc)
        DoDwnTotals(oStm, 2, False)
      End If

      oStm.oLay.SortCol = 0
      ' A pending sort request in dummyStr ("Ascending" or "Descending") with a column in dummy is
      ' used once and cleared. Otherwise the sort block's last column is used, and an invalid
      ' SortBlk resets every sort and KeepTop setting.
      If InStr(oStm.dummyStr, "scending") > 0 And oStm.dummy > 0 Then
        oStm.oLay.SortAscend = InStr(oStm.dummyStr, "Ascending") > 0
        oStm.oLay.SortCol = oStm.dummy : oStm.dummyStr = String.Empty : oStm.dummy = 0
      Else
        If oStm.oLay.SortBlk > 0 And oStm.oLay.SortBlk <= oStm.oLay.BlockNr Then
          oStm.oLay.SortCol = oStm.oLay.Block(oStm.oLay.SortBlk).Bend
        Else
          oStm.oLay.SortBlk = 0 : oStm.oLay.SortAscend = False
          oStm.oLay.KeepTop = 0 : oStm.oLay.KeepTotals = False
        End If
      End If

      ' ### CATRAT CHECKPOINT
      If Not CatRatDone Or Formule Then LancioCatRat(oStm, LTotRedo, True)
      ' After sorting without filters or cumulative blocks, totals are recomputed only when
      ' KeepTotals is set.
      If oStm.oLay.SortCol > 0 And Not oStm.oLay.CndOn And Not CUMUnonRIF Then
        LTotRedo = LTotRedo And oStm.oLay.KeepTotals
      End If

      If LTotRedo Then

        ' Recalculation calls DoDwnTotals without division, since factors were applied on the
        ' first call; DataDwn layouts skip the phase 0 totals.
        If Not oStm.oLay.DataDwn Then DoDwnTotals(oStm, 0, False)
        If Formule Then
          oStm.EngAlg.ValuesCalcFF(oStm)

          DoDwnTotals(oStm, 1, False)
        End If

      End If

      ' Formula blocks of both total modes need the recursive formula pass once totals are final.
      If AnyAlgYES And AnyDecYES Then oStm.EngAlg.ValuesCalcFFrec(oStm.oLay)

      If oStm.oLay.HasExpressions Then

        ' Appended expression blocks are removed and the spread is rebuilt, so only the layout's
        ' own blocks remain in it.
        If oStm.oLay.BlockNr > oStm.oLay.BlockNrAnteExpressions Then
          ReDim Preserve oStm.oLay.Block(oStm.oLay.BlockNrAnteExpressions)
        End If
        oStm.oLay.BlockNr = oStm.oLay.BlockNrAnteExpressions
        LancioCatRat(oStm, LTotRedo, True)
      End If

      ' Rules on totals of string blocks run once, after the spread is final.
      If StringSortOfBlk Then ExecRules(oStm, 0, "TG", AvoidRulesCalc)

      If oStm.oLay.RuleDDe > 0 Then
        'gestione rules
        A_Sel_Rules_Do_A(oStm, 2)
        If Not oStm.SessionDTB.oJob.JOBrunning Then
          Rules_Values_Clear(oStm, 1)
        End If
      End If

      ' Nexel runs only when allowed by the caller and enabled in the layout.
      If AllowNexelDo AndAlso oStm.oLay.NexelON Then NexelDo(oStm, False, False)

      If oStm.oLay.SummaryFunctionNeeded Then

        If Formule Then SummaryFunction(oStm, 2)


      End If

      oStm.oLay.DirtyValues = False


      For d1 As Short = 1 To oStm.oLay.BlockNr
        oStm.oLay.Block(d1).DirtyValues = False
      Next

      If NexelLiteMode Then
        Exit Sub
      End If

      If DB10params.ShowElapsedTime Then
        MemoryStatusLog(oStm, "Layout", 4)
      End If

      ' 12-07-2020
      NLiberaRam(oStm, False, False, If(AllowNexelDo, IsSplitSplatBasedOn, True))
      NLiberaJarr(oStm)


    Catch ex As Exception
      ' Err.Number 7 is the Visual Basic out-of-memory error; such failures, or a break recorded
      ' with that number, are logged as a layout event before the rethrow.
      If Err.Number = 7 OrElse
                (oStm.oLay.LancioBreak <> 0 AndAlso oStm.oLay.LancioBreakErrNr = 7) Then
        oStm.oDtb.BeXmlHDRstory.AddNewEvent(oStm, True, "30100", "Layout Out of Memory", "Launch", "Layout", Trim(oStm.oLay.LayTitle))
      End If


      If TypeOf ex Is BoardServerException Then
        Throw ex
      Else
        Throw New BoardServerException(BoardErrorCodes.BeamSharedGenericServerError, ex)
      End If

    Finally

      ' Dimension restores run even on failure; a copy still Nothing leaves cubes unchanged.
      If oStm.oLay.PD_TrasposeIn Then RubberCubeResetToOriginal(oStm, OriginalParksPD)
      If rubberCube Then RubberCubeResetToOriginal(oStm, OriginalParksSdd)

      If Not IsNothing(oStm.oLay) Then
        oStm.oLay.DirtyValues = False

        If oStm.oLay.BlockNr >= 1 Then

          For d1 As Short = 1 To oStm.oLay.BlockNr
            oStm.oLay.Block(d1).DirtyValues = False
          Next

        End If
      End If

      ' The running markers are reset so that a later run does not see this one as still in
      ' progress.
      oStm.oLay.LayProps.MyStrada = 0
      oStm.oLay.LancioRunning = 0

    End Try

  End Sub


End Module
