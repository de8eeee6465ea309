Imports BoardUtilities
Imports BoardSharedStructures
Imports BoardSharedStructures.BoardErrorCodes
Imports BEng.COMMON_TYPES_NET
Imports BEng.BEng_Security
Imports System.IO
Imports System.Threading
Imports System.Text

Partial Module NetInterface

    Private cn As Integer
    Private CpsLogLock As Object = New Object


#Region "ThisCellGetCubeMembers"

    ''' <summary>
    ''' Individuazione della combinazione DDe,idx di tutti gli elementi a intestazione dello spread di una cella (righe esplose, colonne e
    ''' individuazione dell'orientamento righe / colonne del blocco che contiene la cella.
    ''' Da DuplicateCell quando un blocco ha la DDv ripetuta. Altrimenti: BC1percntDDv, DuplicateOne, AggiornaSheetTime, BlkCellvalueSet, AggForEachSheet, ModalDinamic 
    ''' RULES_005.vb: IterativeBoxShow / Calc / evaluate
    ''' </summary>
    ''' <remarks>
    ''' la funzione bypassa il motore di Lancio per maggiore velocità: itera i valori ricavando le combinazioni
    ''' tramite i filtri presenti sul layout e senza scrivere in TPn. 
    ''' Non può essere usata durante il lancio c.s.. 
    ''' Tiene conto delle indentature verso destra (cioè eventuali lookup NED).
    ''' </remarks>
    Public Function ThisCellGetCubeMembersUsingValuesAndNED(ByVal oStm As oStmType,
                                                  ByVal Vrow As Integer,
                                                  ByVal Vcol As Integer,
                                                  Optional ByVal ThisCellChanged As SpreadCellChangedClass = Nothing,
                                                  Optional ByRef blkCell As Short = 0,
                                                  Optional ByRef oDDv As TYPES_DB.DDvType = Nothing,
                                                  Optional ByVal r2 As Integer = 0,
                                                  Optional ByVal BasedOn As Boolean = False) As Dictionary(Of Short, Integer)

        Dim _dic As New Dictionary(Of Short, Integer)

        Dim oLay As LayoutType = oStm.oLay
        Dim rowChangeCase As Boolean = False
        Try
            Dim r1 As Integer
            ' When ThisCellChanged is given, the Vrow and Vcol passed in are ignored and
            ' recomputed from the spread cell. Otherwise the r2 argument is ignored and takes
            ' Vrow.
            If Not IsNothing(ThisCellChanged) Then
                'in questo caso il metodo è chiamato solo in caso di modifica Row -> Vrow  e Col -> Vcol 
                rowChangeCase = True
                Dim row As Integer = ThisCellChanged.Row
                Dim col As Integer = ThisCellChanged.Col
                Vrow = oLay.SpreadRatLng(8, row) 'riga "nominale"
                Vcol = oLay.SpreadCat(col) 'colonna
            Else
                r2 = Vrow
            End If

            blkCell = oLay.ValuesCOL(Vcol).blk
            oDDv = oStm.oDtb.DDv(oLay.Block(blkCell).DDv)
            ' For a block with UseIt = 2, SelKeep is applied to every member found. Otherwise
            ' dimensions of the block's own DDv are returned in the dictionary but not written to
            ' the selection.
            Dim Riga As Boolean = oLay.Block(blkCell).UseIt = 2

            'prepara la lista delle dimensioni del blocco che contiene la cella
            Dim dim1 As New List(Of Short)
            For d As Short = 1 To oDDv.Dims.nrd
                dim1.Add(oDDv.Dims.DDe(d))
            Next d

            With oLay
                For e As Short = CShort(.EntsDwnNr + .EntsAcrNr + 1) To .EntsNr
                    If .Ents(e).Grp = 3 AndAlso .Ents(e).CurIdx > 0 Then
                        'attenzione: per I filtri utente legge le combinazioni su .oSel
                        If Not dim1.Contains(.Ents(e).DDe) OrElse Riga Then
                            SelectModule.SelKeep(oStm, .Ents(e).DDe, .Ents(e).CurIdx)
                        End If
                        ' The first entry for a DDe wins. Filters are added before column and row
                        ' members, so when a DDe appears in both, the filter member is the one
                        ' returned.
                        If Not _dic.ContainsKey(.Ents(e).DDe) Then
                            _dic.Add(.Ents(e).DDe, .Ents(e).CurIdx)
                        End If
                    End If
                Next e

                'colonne e righe esplose
                If .EntsAcrNr > 0 Then
                    'outline colonne: legge la colonna accanto
                    If Not dim1.Contains(.ValuesCOL(Vcol).DDe) OrElse Riga Then
                        SelectModule.SelKeep(oStm, .ValuesCOL(Vcol).DDe, .ValuesCOL(Vcol).eidx)
                    End If
                    If Not _dic.ContainsKey(.ValuesCOL(Vcol).DDe) Then
                        _dic.Add(.ValuesCOL(Vcol).DDe, .ValuesCOL(Vcol).eidx)
                    End If

                    ' Walks leftward through the block, never reaching its first column Bini. It
                    ' stops at the column whose Epos equals EntsDwnNr + 1.
                    For r1 = Vcol - 1 To .Block(blkCell).Bini + 1 Step -1
                        If .ValuesCOL(r1).LTVG = TYPES_Layout.lettTV.L AndAlso .ValuesCOL(r1).DDe > 0 AndAlso _
                            .ValuesCOL(r1).eidx > 0 Then
                            'Epos: eventuale driver sx su esplosa
                            If .ValuesCOL(r1).Epos = .EntsDwnNr + 1 Then Exit For
                            If Not dim1.Contains(.ValuesCOL(r1).DDe) OrElse Riga Then
                                SelectModule.SelKeep(oStm, .ValuesCOL(r1).DDe, .ValuesCOL(r1).eidx)
                            End If
                            If Not _dic.ContainsKey(.ValuesCOL(r1).DDe) Then
                                _dic.Add(.ValuesCOL(r1).DDe, .ValuesCOL(r1).eidx)
                            End If

                        End If
                    Next r1

                End If

                If .EntsDwnNr > 0 Then
                    'mette sulla dimension della colonna visibile 
                    'attraversa i commenti: segna all'indietro con le stanghette finchè trova riferimenti non indentati

                    If rowChangeCase Then
                        ' In the changed-cell case the row index comes from the r2 argument
                        ' shifted by EntsDwnNr, not from Vrow.
                        r1 = .ValuesROW(r2 + oLay.EntsDwnNr).rife  'ricerca indice in TPn
                        ' With BasedOn and Row <= 1, the caller's ThisCellChanged.Row is
                        ' overwritten with the negated index. For example, r2 = 3 and EntsDwnNr =
                        ' 2 give -5.
                        If BasedOn AndAlso ThisCellChanged.Row <= 1 Then
                            ThisCellChanged.Row = -(r2 + oLay.EntsDwnNr)
                        End If
                    Else
                        r1 = .ValuesROW(r2).rife  'ricerca indice in TPn
                    End If


                    'condizione di fine ricerca: indice <= oLay.EntsDwnNr
                    Dim k As Integer, j As Integer
                    k = r1
                    ' k keeps the NED index. r1 now points at the innermost down entity.
                    r1 = .EntsDwnNr
                    Dim ddeCell As Short = .Ents(r1).DDe
                    ' NED idx can be stored negative; only its magnitude is used as the member
                    ' index.
                    Dim idxcell As Integer = Math.Abs(.NED(k).idx)
                    ' If the cell row carries no member, no row dimension is added at all.
                    If idxcell > 0 Then
                        If Not dim1.Contains(ddeCell) OrElse Riga Then
                            SelectModule.SelKeep(oStm, ddeCell, idxcell)
                        End If
                        If Not _dic.ContainsKey(ddeCell) Then _dic.Add(ddeCell, idxcell)

                        'attraversa elementi precedenti
                        For r2 = Vrow - 1 To 2 Step -1
                            If .ValuesROW(r2).rife < 0 Then
                                r1 = Math.Abs(.ValuesROW(r2).rife)
                                ' A negative rife packs three numbers: its absolute value is j *
                                ' 1000 + entity * K_MAX_STATUS_LIST + a last digit that is
                                ' dropped. For rife = -5023, j = 5 (the NED index), 23 Mod 1000 =
                                ' 23 and 23 \ 10 = 2 (the position in Ents). Entity positions
                                ' therefore fit in 0..99.
                                j = r1 \ 1000
                                r1 = r1 Mod 1000
                                r1 \= K_MAX_STATUS_LIST
                                If Not dim1.Contains(.Ents(r1).DDe) OrElse Riga Then
                                    SelectModule.SelKeep(oStm, .Ents(r1).DDe, Math.Abs(.NED(j).idx))
                                End If
                                If Not _dic.ContainsKey(.Ents(r1).DDe) Then
                                    _dic.Add(.Ents(r1).DDe, Math.Abs(.NED(j).idx))
                                End If

                                ' Position 1 is the outermost down entity, so no row further up
                                ' can add another dimension.
                                If r1 = 1 Then Exit For

                            End If
                        Next r2
                    End If

                End If


            End With
            ThisCellGetCubeMembersUsingValuesAndNED = _dic

        Catch ex As Exception
            ' Any failure, including a missing key or an index out of range, surfaces only as
            ' BizFunctionCodeOnError; the original exception is not kept.
            Throw New BoardServerException(BizFunctionCodeOnError)
        End Try

    End Function

    ''' <summary>
    ''' funzione analoga a ThisCellGetCubeMembersUsingValuesAndNED, tuttavia usando solo la scrittura sullo spread.
    ''' Attualmente chiamata SOLO dall'engine di servizio per calcoli in backend, non dal rules parser.
    ''' </summary>
    ''' <param name="_dic">combinazioni in .oSel (state based)</param>
    ''' <param name="oStm"></param>
    ''' <param name="ThisCellChanged"></param>
    ''' <param name="oDDv"></param>
    ''' <returns>combinazioni risultanti in "oSelPark (indipendete dallo state)"</returns>
    ''' <remarks></remarks>
    Public Function ThisCellGetCubeMembersUsingSpread(ByVal oStm As oStmType,
                                                      ByVal oDDv As TYPES_DB.DDvType,
                                                      ByVal ThisCellChanged As SpreadCellChangedClass,
                                                      ByVal _dic As Dictionary(Of Short, Integer)) As Integer()


        Try
            Dim Vcol As Integer
            Dim row As Integer = ThisCellChanged.Row
            Dim col As Integer = ThisCellChanged.Col
            Vcol = oStm.oLay.SpreadCat(col)
            Dim blkCell As Short = oStm.oLay.ValuesCOL(Vcol).blk
            ' The size is nrd + 1: slot 0 stays 0 and dimension d goes to slot d, matching the
            ' 1-based Dims.DDe.
            Dim Result As Integer() = New Integer(oDDv.Dims.nrd) {}
            ' Works on a copy, so the caller's _dic is left unchanged.
            Dim _dic4Park As New Dictionary(Of Short, Integer)
            For Each key As Short In _dic.Keys
                _dic4Park(key) = _dic(key)
            Next

            'prepara la lista delle dimensioni del blocco che contiene la cella
            Dim dim1 As New List(Of Short)
            For d As Short = 1 To oDDv.Dims.nrd
                dim1.Add(oDDv.Dims.DDe(d))
            Next d

            With oStm.oLay

                'attraversa i filtri sulla sx del vert.inazione
                For e As Short = CShort(.EntsDwnNr + .EntsAcrNr + 1) To .EntsNr
                    If .Ents(e).Grp = 3 AndAlso .Ents(e).CurIdx > 0 Then
                        'attenzione: per I filtri utente legge le combinazioni su .oSel
                        If dim1.Contains(.Ents(e).DDe) Then
                            _dic4Park(.Ents(e).DDe) = .Ents(e).CurIdx
                        End If
                    End If
                Next e

                'colonne e righe esplose
                If .EntsAcrNr > 0 OrElse .Block(blkCell).AcrDDe > 0 Then
                    'outline colonne: legge la colonna accanto
                    If dim1.Contains(.ValuesCOL(Vcol).DDe) Then
                        _dic4Park(.ValuesCOL(Vcol).DDe) = .ValuesCOL(Vcol).eidx
                    End If

                    For r1 As Integer = Vcol - 1 To .Block(blkCell).Bini + 1 Step -1
                        If .ValuesCOL(r1).LTVG = TYPES_Layout.lettTV.L AndAlso .ValuesCOL(r1).DDe > 0 AndAlso _
                            .ValuesCOL(r1).eidx > 0 Then
                            'Epos: eventuale driver sx su righe esplose
                            If .ValuesCOL(r1).Epos = .EntsDwnNr + 1 Then Exit For
                            If dim1.Contains(.ValuesCOL(r1).DDe) Then
                                _dic4Park(.ValuesCOL(r1).DDe) = .ValuesCOL(r1).eidx
                            End If
                        End If
                    Next r1

                End If

                If .EntsDwnNr > 0 Then
                    'attraversa quanto basta solo se righe esplose

                    Dim ddeCell As Short = CShort(.SpreadRatLng(2, row))
                    Dim idxCell As Integer = .SpreadRatLng(1, row)

                    ' The innermost row member is added without the dim1 check, and only when the
                    ' caller's _dic did not already hold that DDe, so the caller's value wins.
                    If Not _dic4Park.ContainsKey(ddeCell) Then
                        _dic4Park.Add(ddeCell, idxCell)
                    End If

                    If .EntsDwnNr > 1 Then
                        For r1 As Integer = row - 1 To 2 Step -1
                            ' Only rows with SpreadRatLng(3, r1) = 0 contribute a member, and only
                            ' for DDe of oDDv.
                            If .SpreadRatLng(3, r1) = 0 Then
                                ddeCell = CShort(.SpreadRatLng(2, r1))
                                If dim1.Contains(ddeCell) Then
                                    If Not _dic4Park.ContainsKey(ddeCell) Then
                                        idxCell = .SpreadRatLng(1, r1)
                                        _dic4Park.Add(ddeCell, idxCell)
                                        If dim1.TrueForAll(Function(x) _dic4Park.ContainsKey(x)) Then Exit For
                                    End If

                                End If
                            End If
                        Next r1
                    End If

                End If


            End With

            'riempie il risultato sull'Ddv specifico della cella
            Dim min_ddv As Short = 0
            For d As Short = 1 To oDDv.Dims.nrd
                min_ddv += 1S
                ' Every DDe of oDDv must be present by now, either from the caller's _dic or from
                ' the layout. A missing one makes this lookup throw, and the catch turns it into
                ' BoardServerException.
                Result(min_ddv) = _dic4Park(oDDv.Dims.DDe(d))
            Next d

            ThisCellGetCubeMembersUsingSpread = Result

        Catch ex As Exception
            Throw New BoardServerException(BizFunctionCodeOnError)
        End Try

    End Function


#End Region


#Region " Layout Processing "


    '#########################################################################
    'ogni sub potrebbe lavorare sul default o su un "park" particolare
    'che alla fine sostituisce l'default; in genere si parkano anteL 
    'e postL, che potrebbero essere invocati su "default" se si elimina il problema delle reiterazioni su default
    'in quest'ottica questi moduli dovrebbero essere figli della bEng
    '#########################################################################
    ''' <summary>
    ''' Esegue tutte le fasi di calcolo del layout standard: Lancio, SpreadSheet, Vertical.
    ''' </summary>
    ''' <param name="cliLay">quello della richiesta (pulito)</param>
    ''' <remarks>IsThefirst: utente che visualizza solo il suo MDI per la prima volta.
    ''' questa routine può essere chiamata per creare il layout Virtual "BC1percnt!" in ApriDB</remarks>
    Public Function ExecLayoutAnteLancio(ByVal oStm As oStmType,
                                ByVal Request As ClientRequestWithFilters,
                                ByVal cliLay As CoreLayout,
                                ByVal cliLayGuid As Guid,
                                Optional ByVal IsTheFirst As Boolean = True,
                                Optional ByRef oSelPark As TYPES_DB.clsSelPark = Nothing,
                                Optional ByVal IsPinBoard As Boolean = False,
                                Optional ByVal PivotTable As Boolean = False,
                                Optional ByVal IsTheFirstIndeed As Boolean = True,
                                Optional ByVal ExecLayoutFromSync As Boolean = False,
                                Optional ByRef ExecLayoutBoth As Boolean = True) As LayoutResponse


        '##############################################################################################
        'fase AnteLancio
        '##############################################################################################
        Dim result As New LayoutResponse

        ' The layout is rebuilt from cliLay on a repeat call, or when there is no layout or it has
        ' no blocks. A first call on an existing layout with blocks keeps oStm.oLay as it is.
        If Not IsTheFirstIndeed OrElse IsNothing(oStm.oLay) OrElse oStm.oLay.BlockNr = 0 Then
            'caso standard (alcune fasi sono sospese nel caso multi BC1percmt!) 

            oStm.SessionDTB.oScr.Initialize()

            '
            ' (v4.2.f) Porta Layout al numero 1 
            '
            oStm.oLay = GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)

            ' ####################################################
            ' Aggiusta layout in funzione dei Livelli di Sintesi
            ' ####################################################
            ' Adatta Layout agli eventuali filtri dello Slice & Dice
            ' (assegna ai Filtri su colonna il valore del Filtro provenienti dal Client
            RULES_00.ConsolidationDRILL(oStm, Request, cliLay)

            TranslateLayout(oStm, cliLay)
        End If

        ' With Pinboard, AnswerSel runs without a response object. On the first display, AnswerSel
        ' fills result. Later calls restore the parked selection instead. Push and Pop happen only
        ' when LayMax > 1.
        If IsPinBoard Then
            AnswerSel(oStm, Request, Nothing, Nothing, True, 0)  'SI bypassa solo sotto Pinboard
            If oStm.LayMax > 1 Then SelPark(oStm, oSelPark, "Push", False)
        ElseIf IsTheFirst Then

            AnswerSel(oStm, Request, result, Nothing, IsTheFirst, 0)
            If oStm.LayMax > 1 Then SelPark(oStm, oSelPark, "Push", False)
        ElseIf oStm.LayMax > 1 Then
            SelPark(oStm, oSelPark, "Pop", True)
        End If

        If Not IsNothing(oStm.oLay.LaySelect) AndAlso oStm.oLay.LaySelect.Count > 0 Then

            Dim oUserSelection As UserSelection
            For Each oUserSelection In oStm.oLay.LaySelect
                'workaround per gestire i cambiamenti di Dict su oltrepassati
                If oStm.oDtb.EntTbl(oUserSelection.EntityIdx) > 0 Then
                    oStm.SessionDTB.oSel.SelEnt = oStm.oDtb.EntTbl(oUserSelection.EntityIdx)
                    CheckSelSet(oStm, 8, 0)
                    If oStm.oLay.DrillCur = 0 Then
                        SelKeepList(oStm, oUserSelection, oUserSelection.Mode)
                    Else
                        'INHERITED if not user selection
                        SelKeepList(oStm, oUserSelection, If(oUserSelection.Mode = UserSelectionMode.Single, UserSelectionMode.Single, UserSelectionMode.Inherited))
                    End If

                    ' The selection is pushed after each user selection is applied.
                    SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)
                End If
            Next

            ' Security is applied once, after all user selections. On the first display the result
            ' is pushed again.
            If ApplySecurityLater(oStm) Then
                'invocazione unica Gobal
                SctSelKeepAll(oStm)
                If IsTheFirst Then
                    SelPush(oStm, "Push", False, Nothing, Nothing, Nothing, Nothing)
                End If
            End If

        End If


        ' ##############################################################################################
        ' Selezione
        ' ##############################################################################################

        If oStm.oLay.DataDwn AndAlso oStm.oLay.LayProps.DataDwnByRowDDe > 0 Then
            oStm.oLay.RowsShowAll = True  ' in ogni caso è BC0 o quello usato su richiesta di lancio
        Else


            ' ##############################################################################################
            ' (v4.2.n) (50529) Call LogCheck!
            ' ##############################################################################################

            Lancio(oStm, oStm.oLay.OBJtype, 1, True, False, Nothing, Not ExecLayoutFromSync, False, False, False, False)


            ' A launch that produces no rows or no columns aborts the request.
            If oStm.oLay.ValuesCN = 0 Or oStm.oLay.ValuesRN = 0 Then Throw New BoardServerException(LayOutResponseZeroRowsOrCols)
        End If

        ' ExecLayoutBoth goes back to the caller ByRef. It is False only for a sync call on a
        ' NexelON layout. In that case the post-launch phase is skipped and the caller gets just
        ' the AnswerSel result, so it has to run ExecLayoutPostLancio itself.
        ExecLayoutBoth = Not ExecLayoutFromSync OrElse Not oStm.oLay.NexelON
        If ExecLayoutBoth Then
            'tutta la parte successiva al lancio in AnteLancio
            ExecLayoutAnteLancio = ExecLayoutPostLancio(oStm, Request, result, cliLay, cliLayGuid, IsTheFirst, oSelPark, IsPinBoard, PivotTable, IsTheFirstIndeed)
        Else
            ExecLayoutAnteLancio = result
        End If

    End Function

    ''' <summary>
    ''' Esegue tutte le fasi di calcolo del layout standard: Lancio, SpreadSheet, Vertical.
    ''' </summary>
    ''' <param name="Request">richiesta originale del client</param>
    ''' <param name="cliLay">quello della richiesta (pulito)</param>
    ''' <remarks>IsThefirst: utente che visualizza solo il suo MDI per la prima volta.
    ''' questa routine può essere chiamata per creare il layout Virtual "BC1percnt!" in ApriDB</remarks>
    Public Function ExecLayoutPostLancio(ByVal oStm As oStmType,
                                         ByVal Request As ClientRequestWithFilters,
                                         ByVal Response As LayoutResponse,
                                         ByVal cliLay As CoreLayout,
                                         ByVal cliLayGuid As Guid,
                                         Optional ByVal IsTheFirst As Boolean = True,
                                         Optional ByRef oSelPark As TYPES_DB.clsSelPark = Nothing,
                                         Optional ByVal IsPinBoard As Boolean = False,
                                         Optional ByVal PivotTable As Boolean = False,
                                         Optional ByVal IsTheFirstIndeed As Boolean = True) As LayoutResponse

        ' LancioRunning and LancioBreak are set here and reset to 0 only at the end of the method.
        oStm.oLay.LancioRunning = -1
        oStm.oLay.LancioBreak = 0 ' (6608)

        ' Passing Nothing makes ExecLayoutTrace take the sync branch.
        If oStm.oDtb.TraceOn Then

            ExecLayoutTrace(oStm, Nothing)

        End If

        ' Spreadsheet getValues
        ' (v4.2.f 20110604)
        If oStm.oLay.DataDwn Then
            SpreadGetVertical(Response, oStm)
        Else
            ' Cell info collected while the values are read is turned into CellsInfo.
            Dim _dic As New Dictionary(Of TypedPairFast(Of Integer, Integer), CellInfo)
            Response.Values = SpreadGetHorizontal(oStm, _dic)
            BuildCellsInfo(_dic, Response.CellsInfo)
            Response.SpreadColAttributes = SpreadAttColGet(oStm)
            Response.SpreadRowAttributes = SpreadAttRowGet(oStm)
        End If

        ' The values have now been read, so every block is marked clean.
        For t2 As Short = 1 To oStm.oLay.BlockNr
            oStm.oLay.Block(t2).DirtyValues = False
        Next t2

        'caching dei layout  
        If DB10params.UserLayoutCache AndAlso DB10params.UserSelectCache AndAlso oStm.oLay.AllowEntry Then
            If IsTheFirst Then oStm.oUsr.oLaysAvoidSavingDone = False
            'Preconditions : previsionali must not be :
            '    'passivo : lock sull'entry: si controlla una Ddv su due.
            '    'logici : lock sull'entry: essendo un formato unico non si può distinguere la Ddv scrivibile singolarmente, 

            If Not IsNothing(cliLayGuid) AndAlso oStm.oLay.AllowEntry Then
                '(la call è obbligatoria da ImpactTest Bulk !!) 08/04/13 ricombinata invertendo il test e buttando fuori le Logic (purtroppo !) Perchè nel caso di lavora In Progress si perde la coerenza fra le Ddv
                oStm.oLay.DDvEntryTwice = False
                oStm.oLay.DDvEntryTwiceFis = False
                oStm.oLay.AllowLogicEntry = 0

                ' Scans the writable blocks. Any block with UseIt > 1 sets AllowLogicEntry. A DDv
                ' shared by two blocks sets DDvEntryTwice, and also DDvEntryTwiceFis when the
                ' writable block has UseIt = 1.
                For b As Short = 1 To oStm.oLay.BlockNr
                    'discriminazione dei previsionali non cachabili
                    If oStm.oLay.Block(b).DDv > 0 AndAlso oStm.oLay.Block(b).AllowEntry Then

                        If oStm.oLay.Block(b).UseIt > 1 Then oStm.oLay.AllowLogicEntry = CShort(True) 'Discriminazione sui logici

                        For c As Short = 1 To oStm.oLay.BlockNr
                            If c <> b AndAlso oStm.oLay.Block(c).DDv = oStm.oLay.Block(b).DDv Then
                                oStm.oLay.DDvEntryTwice = True
                                If oStm.oLay.Block(b).UseIt = 1 Then oStm.oLay.DDvEntryTwiceFis = True
                            End If

                        Next
                    End If
                Next

                ' AllowLogicEntry holds 0 or CShort(True) = -1, so the bitwise Not gives -1 or 0
                ' and CBool reads it correctly. The layout is cached only when no writable block
                ' has UseIt > 1 and no writable block with UseIt = 1 shares its DDv with another
                ' block. AvoidSavingEnabled overrides both conditions.
                If (CBool(Not oStm.oLay.AllowLogicEntry) AndAlso Not oStm.oLay.DDvEntryTwiceFis) OrElse DB10params.AvoidSavingEnabled Then

                    ' Expression blocks with tipo 2 are set back to tipo 1 before the layout is
                    ' cached; this changes oStm.oLay itself.
                    If oStm.oLay.HasExpressions Then
                        For b As Short = 1 To oStm.oLay.BlockNr
                            If oStm.oLay.Block(b).IsExpression AndAlso oStm.oLay.Block(b).tipo = 2 Then
                                'restore dell'originale
                                oStm.oLay.Block(b).tipo = 1
                            End If
                        Next
                    End If

                    ' oLays belongs to the user and is guarded by SLK_oLays. The entry for
                    ' cliLayGuid under ServerCacheID is replaced on every store.
                    SyncLock oStm.oUsr.SLK_oLays
                        If Not oStm.oUsr.oLays.ContainsKey(Request.ServerCacheID) Then
                            oStm.oUsr.oLays.Add(Request.ServerCacheID, New Dictionary(Of Guid, LayoutType))
                        End If
                        oStm.oUsr.oLays.Item(Request.ServerCacheID).Item(cliLayGuid) = oStm.oLay
                    End SyncLock
                End If
            End If
        End If

        If PivotTable Then
            ' Pivot output requires at least one down entity; otherwise the request fails.
            If oStm.oLay.EntsDwnNr = 0 Then Throw New BoardServerException(PvtLayoutNoVertItems)
            Dim values As Object(,) = Response.Values
            SpreadAddForPivotTable(values, oStm.oLay, Response.SpreadRowAttributes)
            Response.Values = values
        End If

        'mempolling BoardOLAP
        Z_Users.SetServerResponseCrawlerStatus(Response)

        'spostato all'interno perchè establish come un peso
        If DB10params.LayoutLogEvents Then
            CpsLogSet(Request, oStm, False)
        End If


        oStm.oLay.LancioRunning = 0
        oStm.oLay.LancioBreak = 0 ' (6608)

        Return Response

    End Function

    Private Sub ExecLayoutTrace(ByVal oStm As oStmType, ByVal sqlSelect As String)

        Try
            'check if trace activated goes here
            Dim doTrace As Boolean = False
            Dim texecSel As Boolean = Not String.IsNullOrEmpty(sqlSelect)
            Dim ddeEnt As Short = 0
            Dim idxEnt As Integer = 0

            If texecSel Then
                'from ExecLayoutSel
                doTrace = True

            Else
                'from ExecLayoutSync
                'check the dimension with trace activated
                For i As Short = 1 To CShort(oStm.oLay.EntsNr)
                    If oStm.oDtb.DDe(oStm.oLay.Ents(i).DDe).Trace Then
                        If oStm.oLay.Ents(i).Grp = 3 Then
                            If oStm.oLay.Ents(i).CurIdx > 0 Then
                                doTrace = True
                                'scrape ent informations for the klog
                                ddeEnt = oStm.oLay.Ents(i).DDe
                                idxEnt = oStm.oLay.Ents(i).CurIdx
                            End If
                        Else
                            doTrace = True
                            ddeEnt = oStm.oLay.Ents(i).DDe
                        End If
                        Exit For
                    End If
                Next
            End If

            If Not doTrace Then Return

            'scrape Db, ddl and ent informations for the klog
            Dim lay As LayoutType = oStm.oLay
            Dim db As COMMON_TYPES_D.oDtbType = oStm.oDtb
            ' One log file per calendar day, in the database's Common folder, shared by all users.
            Dim fileName As String = Path.Combine(Path.Combine(db.pathDbNam, "Common"), "DbTrace_" & Strings.Format(Now(), "yyyyMMdd") & ".log")
            Dim sb As New StringBuilder

            'user information
            Dim info As String = DateTime.Now.ToString("yyyy.MM.dd HH:mm:ss") & vbTab & oStm.oUsr.UserName
            ' "%" marks a select trace and "#" a sync trace.
            If texecSel Then
                'from ExecLayoutSel
                'type
                TabDelimitedStringBuilder(sb, info & vbTab & "%")

                'userInput
                Dim sqlSelectReplaced As String = sqlSelect
                Try
                    sqlSelectReplaced = sqlSelect.Replace(vbCr, " ").Replace(vbLf, " ")
                Catch ex As Exception
                    'In caso di argomenti null
                    sqlSelectReplaced = FileNameGetValidChars(sqlSelect)
                End Try
                TabDelimitedStringBuilder(sb, sqlSelectReplaced)
            Else
                'from ExecLayoutSync
                'type
                TabDelimitedStringBuilder(sb, info & vbTab & "#")

                'ddv
                Dim hsetDdv As New HashSet(Of Short)
                For j As Short = 1 To CShort(lay.BlockNr)
                    ' Each DDv is logged once; "!" marks a DDv written by a writable block.
                    If lay.Block(j).DDv > 0 AndAlso Not hsetDdv.Contains(lay.Block(j).DDv) Then
                        hsetDdv.Add(lay.Block(j).DDv)
                        If lay.Block(j).AllowEntry Then
                            'entry date on DDv
                            TabDelimitedStringBuilder(sb, "!" & db.DDv(lay.Block(j).DDv).est)
                        Else
                            'online reporting
                            TabDelimitedStringBuilder(sb, db.DDv(lay.Block(j).DDv).est)
                        End If
                    End If
                Next
                ' "@" separates the DDv list from the member codes.
                TabDelimitedStringBuilder(sb, "@")

                'ent/idx
                If idxEnt > 0 Then
                    'from laySet alla luce di voci singole
                    db.ENT(ddeEnt).BIdxSeek(oStm, idxEnt)   'posiziona l'entità 
                    If Not oStm.SessionDTB.oEnt(ddeEnt).NoMatch Then
                        Dim codice As String = db.ENT(ddeEnt).B_CodeGet(oStm)
                        TabDelimitedStringBuilder(sb, codice)
                    End If
                Else
                    'from laySel
                    Dim instats As New List(Of Integer)(oStm.SessionDTB.oEnt(ddeEnt).Instat)
                    Dim treeEnt As Short = db.DDe(ddeEnt).Tree
                    Dim flagSel As Byte = oStm.SessionDTB.oSel.SelFlag(treeEnt)
                    For idxEnt = db.DDe(ddeEnt).xMin To db.DDe(ddeEnt).xMax
                        ' The SelA slot is SelIni - xMin + 1 + idx, so xMin maps to SelIni + 1.
                        ' For example, SelIni 100, xMin 5 and idx 7 give slot 103.
                        If oStm.SessionDTB.oSel.SelA(db.DDe(ddeEnt).SelIni - db.DDe(ddeEnt).xMin + 1 + idxEnt) = flagSel AndAlso ExistsThisItem(oStm, db.DDe(ddeEnt).idx, idxEnt) Then
                            instats.Add(idxEnt)
                        End If
                    Next

                    For i As Integer = 0 To instats.Count - 1
                        db.ENT(ddeEnt).BIdxSeek(oStm, instats(i))
                        ' Members the seek cannot find are left out of the log.
                        If Not oStm.SessionDTB.oEnt(ddeEnt).NoMatch Then
                            Dim codice As String = db.ENT(ddeEnt).B_CodeGet(oStm)
                            TabDelimitedStringBuilder(sb, codice)
                        End If
                    Next

                End If
            End If

            'accodamento
            BoardAsyncLogger.Log(fileName, sb.ToString, False)

        Catch ex As Exception
            'accodamento fallito indipendentemente dalla ragione
        End Try

    End Sub

    ''' <summary>
    ''' Restituisce gli attributi delle colonne dello spreadsheet
    ''' </summary>
    ''' <remarks>se ClpsMode=2 (Spread BU su Editing mode) limita lo span della colonna alle righe esplose</remarks>
    Public Function SpreadAttColGet(ByVal oStm As oStmType) As SpreadColAttribute()


        Dim oLay As LayoutType = oStm.oLay
        Dim iOr As Integer = 0
        Dim nrR As Integer = 0
        ' With no down entities and more than one block, iOr = -1 shifts every column one slot
        ' left, so column 1 lands at index 0. Otherwise index 0 stays Nothing.
        If oLay.EntsDwnNr = 0 And oLay.BlockNr > 1 Then
            iOr = -1
            nrR = 0
        End If

        ' When ClpsMode = 2, the Values column is offset by EntsDwnNr - 1.
        If oLay.ClpsMode = 2 Then nrR = oLay.EntsDwnNr - 1


        Dim colAttributes(oLay.SpreadCN + iOr) As SpreadColAttribute
        For c As Integer = 1 To oLay.SpreadCN
            Dim Vcol As Integer = oLay.SpreadCat(c) + nrR
            colAttributes(c + iOr) = New SpreadColAttribute
            With colAttributes(c + iOr)
                .BlockID = oLay.Block(oLay.ValuesCOL(Vcol).blk).CoreBlockID
                .BlockPosition = oLay.ValuesCOL(Vcol).blk 'blocchi renumber su oLay
                .BlockDDv = oLay.Block(oLay.ValuesCOL(Vcol).blk).DDv
                .ColHeading = oLay.ValuesCOL(Vcol).hdn
                .EntityDDe = oLay.ValuesCOL(Vcol).DDe
                .EntityIdx = oStm.oDtb.DDe(.EntityDDe).idx
                .ElementIdx = oLay.ValuesCOL(Vcol).eidx
                .ElementDescription = oLay.ValuesCOL(Vcol).edes
                .EntityOrdinalPosition = oLay.ValuesCOL(Vcol).Epos

                Select Case oLay.ValuesCOL(Vcol).LTVG
                    Case lettTV.L
                        .LTVGtype = LTVGenum.L
                    Case lettTV.T
                        .LTVGtype = LTVGenum.T
                    Case lettTV.V
                        .LTVGtype = LTVGenum.V
                    Case lettTV.G
                        .LTVGtype = LTVGenum.G
                    ' Case Nothing matches the enum's zero value. A column without LTVG is
                    ' reported as V only in a tipo 2 block past column 1; otherwise LTVGtype keeps
                    ' its default.
                    Case Nothing
                        If Vcol > 1 AndAlso oLay.Block(oLay.ValuesCOL(Vcol).blk).tipo = 2 Then
                            .LTVGtype = LTVGenum.V
                        End If
                End Select


                .SpreadCol = oLay.ValuesCOL(Vcol).SScol
                ' ColInValues keeps the Values index including the nrR offset, not the spread
                ' column.
                .ColInValues = Vcol

            End With
        Next
        Return colAttributes

    End Function

#End Region


End Module
