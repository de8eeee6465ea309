' Copies selected entities together with the relations they own and keeps the relation records of
' those copies in step with the originals. ExecReplication clones an entity and the entities its
' relations point to, links each original to its copy through idxOriginal and idxReplicated, and
' adds the copies to a per-entity replication group. It saves the entity records before calling
' ExecReplicationRels, which rebuilds the copies' relations from the originals. BeMaintain_DDr
' reads, deletes and defines single relation records, giving each new relation a free offset in
' 4..2047 within its less entity. When both ends of a defined relation are above 10,
' BeMaintain_DDrByPass propagates the new link to related entities.
Option Compare Text
Imports System.CodeDom.Compiler
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports BoardSharedStructures.CMB_BDB_SharedStructs
Imports Ics.Common.Constants
Imports BEng.CMB_BEng_SharedCode
Imports System.Xml.Serialization
Imports ValetFunctions.Workbooks
Imports Extreme.Statistics
Imports Extreme.Numerics

Partial Public Module BEng_DB




#Region "IMB Replication"
    ''' <summary>
    ''' Relations of copies are rebuilt in three stages: gather every relation now touching a copy
    ''' as a deletion candidate, map each original's relations onto the copies, then delete
    ''' candidates that nothing matched and add the new ones.
    ''' </summary>
    Public Sub ExecReplicationRels(ByVal oStm As COMMON_TYPES_NET.oStmType)
        ' Relations still in this list at the end are removed, so every relation touching a copy
        ' that the originals no longer back is deleted.
        Dim lRecDDr As New List(Of RecordDDr)
        Dim recInsert As Boolean
        Dim recUpdate As Boolean

        'identificazione destinazione delle DDe selezionate 
        For Each recDDe As RecordDDe In oStm.oDtb.BeXmlDDe.Records
            ' idxOriginal > 0 marks a record that is itself a copy.
            If recDDe.idxOriginal > 0 Then
                For Each recDDr As RecordDDr In oStm.oDtb.BeXmlDDr.Records
                    ' The Contains check stops a relation that has a copy at both ends from being
                    ' listed twice.
                    If (recDDr.lessidx = recDDe.idx Or recDDr.moreidx = recDDe.idx) AndAlso lRecDDr.Contains(recDDr) = False Then
                        lRecDDr.Add(recDDr)
                    End If
                Next
            End If
        Next
        'costruzione delle rel sulle repliche basata sulle rel delle entity originali
        Dim lRecCpyDDr As New List(Of RecordDDr)
        ' Cloned relation that gets remapped onto copies; it is kept only when both ends can be
        ' remapped.
        Dim recCopDDr As RecordDDr
        For Each recDDe As RecordDDe In oStm.oDtb.BeXmlDDe.Records
            ' Both originals (idxReplicated > 0) and copies (idxOriginal > 0) are visited, because
            ' a relation can be reached from either end.
            If recDDe.idxReplicated > 0 Or recDDe.idxOriginal > 0 Then
                ' Rielaborazione delle DDr
                For Each recDDr As RecordDDr In oStm.oDtb.BeXmlDDr.Records
                    If recDDr.lessidx = recDDe.idx Or recDDr.moreidx = recDDe.idx Then
                        '
                        ' individuazione l e m percorrendo le righe della DDe      
                        ' e applicazione della rel originale alle replicate 
                        ' eventuale modifica offset, impl, exec
                        '
                        recCopDDr = DirectCast(Z_Users.Clone(recDDr), RecordDDr)
                        ' recInsert first reports whether the less end has a copy and later
                        ' whether the more end does; a relation is carried over only when both
                        ' ends were copied.
                        recInsert = False
                        For Each recDDeCpy As RecordDDe In oStm.oDtb.BeXmlDDe.Records
                            If recDDeCpy.idxReplicated > 0 And recDDeCpy.idx = recCopDDr.lessidx Then
                                recCopDDr.lessidx = recDDeCpy.idxReplicated
                                recInsert = True
                                Exit For
                            End If
                        Next
                        ' Example: originals 12 and 15 with copies 30 and 31 and relation 12->15
                        ' at offset 5 give the clone 30->31 at offset 5; if 15 had no copy the
                        ' clone is dropped.
                        If recInsert Then
                            recInsert = False
                            For Each recDDeCpy As RecordDDe In oStm.oDtb.BeXmlDDe.Records
                                If recDDeCpy.idxReplicated > 0 And recDDeCpy.idx = recCopDDr.moreidx Then
                                    recCopDDr.moreidx = recDDeCpy.idxReplicated
                                    recInsert = True
                                    Exit For
                                End If
                            Next
                        End If
                        ' impl is remapped only when it names a copied entity; otherwise the clone
                        ' keeps the original's value, and recInsert is not changed here.
                        If recInsert Then
                            For Each recDDeCpy As RecordDDe In oStm.oDtb.BeXmlDDe.Records
                                If recDDeCpy.idxReplicated > 0 And recDDeCpy.idx = recCopDDr.impl Then
                                    recCopDDr.impl = recDDeCpy.idxReplicated
                                    Exit For
                                End If
                            Next
                        End If
                        ' recInsert is reused here to mean that the remapped pair already exists
                        ' in the stored relations or among the pending new ones.
                        If recInsert Then
                            recInsert = False
                            For Each recCpyDDr As RecordDDr In oStm.oDtb.BeXmlDDr.Records
                                ' An existing relation with the same less/more pair is kept: it
                                ' leaves the deletion list and only its impl, offs and exec are
                                ' aligned with the original's.
                                If recCpyDDr.lessidx = recCopDDr.lessidx And recCpyDDr.moreidx = recCopDDr.moreidx Then
                                    ' Removing the relation from the deletion candidates protects
                                    ' it from the cleanup loop below.
                                    lRecDDr.Remove(recCpyDDr)
                                    If recCpyDDr.impl <> recCopDDr.impl Then
                                        recCpyDDr.impl = recCopDDr.impl
                                        recUpdate = True
                                    End If
                                    If recCpyDDr.offs <> recCopDDr.offs Then
                                        recCpyDDr.offs = recCopDDr.offs
                                        recUpdate = True
                                    End If
                                    If recCpyDDr.exec <> recCopDDr.exec Then
                                        recCpyDDr.exec = recCopDDr.exec
                                        recUpdate = True
                                    End If
                                    recInsert = True
                                    Exit For
                                End If
                            Next
                            ' With no stored match, the pending list is checked so that a pair
                            ' reached from both of its ends is added only once.
                            If recInsert = False Then
                                For Each recCpyDDr As RecordDDr In lRecCpyDDr
                                    If recCpyDDr.lessidx = recCopDDr.lessidx And recCpyDDr.moreidx = recCopDDr.moreidx Then
                                        recInsert = True
                                        Exit For
                                    End If
                                Next
                                ' A new relation takes the original's offset unchanged; no
                                ' free-offset search is made here.
                                If recInsert = False Then
                                    lRecCpyDDr.Add(recCopDDr)
                                    recUpdate = True
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next
        ' cancellazione DDr inutilizzate
        For Each recDDr As RecordDDr In lRecDDr
            ' Candidates are removed only if they are still present in the stored list.
            If oStm.oDtb.BeXmlDDr.Records.Contains(recDDr) Then
                oStm.oDtb.BeXmlDDr.Records.Remove(recDDr)
                recUpdate = True
            End If
        Next
        ' Inserimento DDr nuove
        For Each recDDr As RecordDDr In lRecCpyDDr
            ' The pending list holds no duplicate pairs, and this check also skips any record
            ' already in the stored list.
            If oStm.oDtb.BeXmlDDr.Records.Contains(recDDr) = False Then
                oStm.oDtb.BeXmlDDr.Records.Add(recDDr)
            End If
        Next
        ' Saved only when a relation was changed, added or removed.
        If recUpdate Then
            ' Without this call the changes stay in memory only.
            oStm.oDtb.BeXmlDDrSerialize()
        End If
    End Sub
    ''' <summary>
    ''' Replication runs only for EntityIdx above 10; it does nothing otherwise and does nothing
    ''' when every candidate entity already has a copy.
    ''' </summary>
    Public Sub ExecReplication(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal EntityIdx As Integer)
        '
        ' rotuine che duplica una o più entità assieme alle relative relazioni (tutte) creando (quando non già esistante)
        ' un gruppo per le coppie di entiità e relative relazioni
        '
        Dim EntityNam As String
        Dim dDeTmp1 As DD_Group(Of Integer)
        Dim lIntEnt As List(Of Integer)
        Dim lRecEnt As List(Of RecordDDe)
        Dim lEntiesOriginali As Dictionary(Of Integer, Integer)

        ' The display name comes from the entity table entry for EntityIdx and is used to name the
        ' group and the history event.
        If EntityIdx > 10 Then
            EntityNam = oStm.oDtb.DDe(oStm.oDtb.EntTbl(EntityIdx)).est
            ' CREAZIONE GRUPPO
            Dim bfnd As Boolean = False
            ' The group is matched case-insensitively on "<name> Replication", so repeated runs
            ' for the same entity reuse one group.
            For Each dDeTmp0 As DD_Group(Of Integer) In oStm.oDtb.BeXmlDDe.Groups
                If dDeTmp0.Description.ToUpper = (EntityNam & " Replication").ToUpper Then
                    dDeTmp1 = dDeTmp0
                    bfnd = True
                    Exit For
                End If
            Next
            ' A new group is only prepared here; it is added to Groups when the first copy is
            ' made, so an empty group is never stored.
            If bfnd = False Then
                'Gruppo ipotetico: il gruppo non esiste ancora (non è inserito in managedgroups)
                dDeTmp1 = New DD_Group(Of Integer)
                dDeTmp1.Description = EntityNam & " Replication"
            End If
            ' lista e record delle entita originali
            lIntEnt = New List(Of Integer)
            lRecEnt = New List(Of RecordDDe)
            'dizionario per i riferimenti incrociati originale-replicato
            lEntiesOriginali = New Dictionary(Of Integer, Integer)
            ' lIntEnt gathers the entity itself and every entity its relations point to (as less),
            ' each only if no record names it as idxOriginal yet.
            bfnd = False
            ' selezione dell'entità e verifica che non sia già replicata
            For Each recDDe As RecordDDe In oStm.oDtb.BeXmlDDe.Records
                If recDDe.idx = EntityIdx Then
                    ' verifica dell'entità
                    bfnd = False
                    ' A record whose idxOriginal equals this idx means the entity already has a
                    ' copy, so it is skipped; its related entities are still checked below.
                    For Each recDDeCheck As RecordDDe In oStm.oDtb.BeXmlDDe.Records
                        If recDDeCheck.idxOriginal = recDDe.idx Then
                            bfnd = True
                            Exit For
                        End If
                    Next
                    If bfnd = False Then
                        'verifica gruppi insiemistica
                        lIntEnt.Add(recDDe.idx)
                    End If
                    'relazioni dell'entiity
                    For Each recDDr As RecordDDr In oStm.oDtb.BeXmlDDr.Records
                        ' Only relations where this entity is the less side are followed; entities
                        ' that point to it are not copied.
                        If recDDr.lessidx = recDDe.idx Then
                            ' verifica dell'entità
                            bfnd = False
                            For Each recDDeCheck As RecordDDe In oStm.oDtb.BeXmlDDe.Records
                                If recDDeCheck.idxOriginal = recDDr.moreidx Then
                                    bfnd = True
                                    Exit For
                                End If
                            Next
                            If bfnd = False Then
                                'verifica gruppi insiemistica
                                lIntEnt.Add(recDDr.moreidx)
                            End If
                        End If
                    Next
                End If
            Next
            ' Example: entity 12 with relations 12->15 and 12->18, where 18 already has a copy,
            ' gives lIntEnt = {12, 15}, so two clones are made.
            If lIntEnt.Count > 0 Then
                'duplicazione delle entity coinvolte
                For Each recDDe As RecordDDe In oStm.oDtb.BeXmlDDe.Records
                    ' Clones are taken by walking the records, so a duplicate idx in lIntEnt still
                    ' yields one clone per record.
                    If lIntEnt.Contains(recDDe.idx) Then
                        lRecEnt.Add(DirectCast(Z_Users.Clone(recDDe), RecordDDe))
                    End If
                Next
                For Each recDDe As RecordDDe In lRecEnt
                    ' Each copy draws its new idx from the header counter, e.g. a counter of 40
                    ' gives copies 41 and 42; BeDDheaderSerialize below saves the advanced
                    ' counter.
                    oStm.oDtb.BeXmlHDR.IdxDDe += 1
                    With recDDe
                        .idxOriginal = .idx
                        .idx = oStm.oDtb.BeXmlHDR.IdxDDe
                        .nam = GetFirstFreeEntityName(oStm.oDtb)
                        .est = .est & " [R]"
                        lEntiesOriginali.Add(.idxOriginal, .idx)
                        ' The group is added to Groups on the first copy only; every copy's new
                        ' idx is then added to its items.
                        If oStm.oDtb.BeXmlDDe.Groups.Contains(dDeTmp1) = False Then
                            oStm.oDtb.BeXmlDDe.Groups.Add(dDeTmp1)
                        End If
                        dDeTmp1.Items.Add(.idx)
                    End With

                    ' inserimento dell'entità replicata
                    oStm.oDtb.BeXmlDDe.Records.Add(recDDe)
                Next
                ' Originals learn their copy's idx only after all clones exist;
                ' ExecReplicationRels, called after the save, relies on idxReplicated to map
                ' relations, so this order must be kept.
                For Each recDDe As RecordDDe In oStm.oDtb.BeXmlDDe.Records
                    If lEntiesOriginali.ContainsKey(recDDe.idx) Then
                        recDDe.idxReplicated = lEntiesOriginali.Item(recDDe.idx)
                    End If
                Next
                ' serializzazione del dizionario e delle dipendenze
                oStm.oDtb.BeXmlDDeSerialize()
                'creazione/aggiornamento rel da entities replicate
                ExecReplicationRels(oStm)
                ' cntatore dddheader
                oStm.oDtb.BeDDheaderSerialize()
                'Aggiornamento date di modifica header.xml
                oStm.oDtb.BeXmlHDRstory.AddNewEvent(oStm, True, CInt("1"), "DbEntities", "ExecReplication", "Entity", EntityNam)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Given a relation less-&gt;more, links entities that already reach less to more and to the
    ''' entities more points to, and links less to those entities as well. New links get a free
    ''' offset and are registered on their less entity.
    ''' </summary>
    Private Sub BeMaintain_DDrByPass(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal MyDDrRec As RecordDDr)
        Dim ddr_work As List(Of RecordDDr)
        Dim ddr_add As New List(Of RecordDDr)
        Dim ddr_new As RecordDDr
        Dim ddr_tmp As RecordDDr
        Dim moreIdx As Integer
        Dim lessIdx As Integer
        Dim itmNr As Integer
        Dim ilessrelations As New List(Of Integer)
        Dim imorerelations As New List(Of Integer)
        Dim FlgFnd As Boolean
        Dim UseOffs As Short
        ' Offset map of 2048 slots, reset for every added relation, marking offsets already used
        ' by the less entity.
        Dim ByteMap() As Byte = New Byte(2047) {}
        Try
            ddr_work = oStm.oDtb.BeXmlDDr.Records

            moreIdx = MyDDrRec.moreidx
            ' An entity-table value of 0 for either end means the entity is not loaded, and the
            ' method returns without changes.
            Dim moreIdxSts As Short = oStm.oDtb.EntTbl(MyDDrRec.moreidx)
            lessIdx = MyDDrRec.lessidx
            Dim lessIdxSts As Short = oStm.oDtb.EntTbl(MyDDrRec.lessidx)

            If moreIdxSts = 0 Or lessIdxSts = 0 Then
                Exit Sub
            End If

            ' allineamento cardinalita entita less upl
            ' estrazione delle relazioni lless e more
            For Each ddr_tmp In ddr_work
                ' ilessrelations starts as the entities already pointing to more; imorerelations
                ' holds the entities more points to.
                If ddr_tmp.moreidx = moreIdx Then ilessrelations.Add(ddr_tmp.lessidx)
                If ddr_tmp.lessidx = moreIdx Then imorerelations.Add(ddr_tmp.moreidx)
            Next
            '' trasferimento delle relazioni lless e more al lless upper
            FlgFnd = True
            ' The loop repeats while a new upstream entity was found; each such entity is added to
            ' ilessrelations, so a later pass finds nothing new and the loop ends.
            Do While FlgFnd = True
                FlgFnd = False
                For Each ddr_tmp In ddr_work
                    ' Relations starting at less are skipped; only links into less or out of more
                    ' are propagated.
                    If ddr_tmp.lessidx = lessIdx Then Continue For
                    ' Example: for 20->30 with 12->20 and 30->40 stored, 12 gains 12->30 and
                    ' 12->40, and the relation 30->40 gives 20->40.
                    If ddr_tmp.moreidx = lessIdx Then
                        If ilessrelations.Contains(ddr_tmp.lessidx) = False Then
                            ddr_new = New RecordDDr
                            ddr_new.tRec = 2
                            ddr_new.lessidx = ddr_tmp.lessidx
                            ddr_new.moreidx = moreIdx
                            ddr_new.impl = 0
                            ddr_new.offs = 0
                            ddr_add.Add(ddr_new)
                            ilessrelations.Add(ddr_tmp.lessidx)
                            If imorerelations.Count > 0 Then
                                For Each itmNr In imorerelations
                                    ddr_new = New RecordDDr
                                    ddr_new.tRec = 2
                                    ddr_new.lessidx = ddr_tmp.lessidx
                                    ddr_new.moreidx = itmNr
                                    ddr_new.impl = 0
                                    ddr_new.offs = 0
                                    ddr_add.Add(ddr_new)
                                Next
                            End If
                            FlgFnd = True
                        End If
                    Else
                        ' This branch adds less->Y for every Y in imorerelations on each relation
                        ' leaving more, so ddr_add can hold duplicates; the existence check below
                        ' filters them.
                        If ddr_tmp.lessidx = moreIdx Then
                            If imorerelations.Count > 0 Then
                                For Each itmNr In imorerelations
                                    ddr_new = New RecordDDr
                                    ddr_new.tRec = 2
                                    ddr_new.lessidx = lessIdx
                                    ddr_new.moreidx = itmNr
                                    ddr_new.impl = 0
                                    ddr_new.offs = 0
                                    ddr_add.Add(ddr_new)
                                Next
                            End If
                        End If
                    End If

                Next
            Loop
            If ddr_add.Count > 0 Then
                For Each ddr_tmp In ddr_add
                    ' A pair already stored as a tRec 2 relation is not added again; added ones
                    ' join ddr_work, so later duplicates in ddr_add are caught too.
                    FlgFnd = False
                    For Each itmDdr As RecordDDr In ddr_work
                        If itmDdr.tRec = 2 Then
                            If itmDdr.lessidx = ddr_tmp.lessidx And itmDdr.moreidx = ddr_tmp.moreidx Then
                                FlgFnd = True
                                Exit For
                            End If
                        End If
                    Next
                    If FlgFnd = False Then
                        ' The free slot is the lowest offset from 4 upward not used by the less
                        ' entity; if 4..2047 are all used, the offset stays 0.
                        Array.Clear(ByteMap, 0, ByteMap.Length)
                        UseOffs = 0
                        For Each itmDdr As RecordDDr In ddr_work
                            If itmDdr.tRec = 2 Then
                                If itmDdr.lessidx = ddr_tmp.lessidx Then
                                    ByteMap(itmDdr.offs) = 1
                                End If
                            End If
                        Next
                        ' Offsets 0 to 3 are never handed out.
                        For itmNr = 4 To 2047
                            If ByteMap(itmNr) = 0 Then
                                UseOffs = itmNr
                                Exit For
                            End If
                        Next
                        ' Each added relation is appended before the next is processed, so the
                        ' next offset search already sees it.
                        ddr_tmp.offs = UseOffs
                        ddr_work.Add(ddr_tmp)
                        '' aggiornamento richiesta migliorative
                        Try
                            ' Failures while registering the offset or clearing the slot on the
                            ' entity are ignored, so the relation is still kept in the list.
                            Call DTBdfnRELadd(oStm, oStm.oDtb.EntTbl(ddr_tmp.lessidx), ddr_tmp.offs)
                        Catch ex As Exception
                        End Try
                        '' aggiornamento dellentita
                        Try
                            oStm.oDtb.ENT(oStm.oDtb.EntTbl(ddr_tmp.lessidx)).BMaintainClearRel(oStm, ddr_tmp.offs)
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            ' Any other failure, including a stored offset outside 0..2047 indexing the map, is
            ' raised as a BoardServerException with code 9006.
            Throw New BoardSharedStructures.BoardServerException(CType(9006, BoardSharedStructures.BoardErrorCodes), ex)

        End Try
    End Sub
    ''' <summary>
    ''' wAction picks the operation, and the ByRef parameters carry the pair in and the offset, impl
    ''' and exec in or out. PtrOffs records an offset that was deleted or newly assigned, so the
    ''' entity's slot at that offset can be cleared at the end.
    ''' </summary>
    Public Sub BeMaintain_DDr(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wAction As String,
                              Optional ByRef wless As Integer = 0, Optional ByRef wmore As Integer = 0,
                              Optional ByRef wOffs As Short = 0, Optional ByRef wImpl As Short = 0,
                              Optional ByRef wExec As Boolean = 0)
        Dim wRecord As List(Of RecordDDr)
        Dim Ddr As New RecordDDr
        Dim Nrfd As Integer
        Dim kk As Integer
        Dim MyByteMap() As Byte = New Byte(2047) {}
        Dim PtrOffs As Short

        PtrOffs = 0
        ' LCase together with Option Compare Text makes the action match case-insensitively.
        Select Case LCase(wAction)
            Case "retrieve"
                wRecord = oStm.oDtb.BeXmlDDr.Records
                For Each ADdr As RecordDDr In wRecord
                    Ddr = ADdr
                    ' The first record with the pair fills the out values; if none matches, the
                    ' caller's values are left as they were.
                    If (Ddr.lessidx = wless And Ddr.moreidx = wmore) Then
                        wOffs = Ddr.offs
                        wImpl = Ddr.impl
                        wExec = Ddr.exec
                        Exit For
                    End If
                Next

            ' Only the first matching relation is removed; the list is saved even if nothing
            ' matched.
            Case "delete"
                wRecord = oStm.oDtb.BeXmlDDr.Records
                For Each ADdr As RecordDDr In wRecord
                    Ddr = ADdr
                    If (Ddr.lessidx = wless And Ddr.moreidx = wmore) Then
                        ' The loop exits right after the removal, so the list is not enumerated
                        ' again after it changes.
                        oStm.oDtb.BeXmlDDr.Records.Remove(Ddr)
                        PtrOffs = Ddr.offs
                        Exit For
                    End If
                Next
                ' The offset kept in PtrOffs lets the final block clear that slot on the less
                ' entity.
                oStm.oDtb.BeXmlDDrSerialize()
            Case "define", "merge"
                ' A caller-supplied offset is used as is; otherwise the loaded relation array
                ' 1..DDrNr is searched, and the last matching pair wins because the loop does not
                ' exit.
                If wOffs = 0 Then
                    Nrfd = oStm.oDtb.DDrNr
                    For kk = 1 To Nrfd
                        If oStm.oDtb.DDr(kk).idxl = wless And oStm.oDtb.DDr(kk).idxm = wmore Then
                            wOffs = oStm.oDtb.DDr(kk).offs
                        End If
                    Next
                End If
                ' Only an offset still 0 triggers a free-slot search, and only that newly chosen
                ' offset sets PtrOffs for clearing.
                If wOffs = 0 Then
                    ' insertimento nuova relazione ovverro modifica valore
                    ' ricerca del primo offset libero per linseernzione della nuova relazione
                    Array.Clear(MyByteMap, 0, MyByteMap.Length)
                    wOffs = 0
                    For Each MyDDrRel In oStm.oDtb.BeXmlDDr.Records
                        If MyDDrRel.tRec = 2 Then
                            If MyDDrRel.lessidx = wless Then
                                MyByteMap(MyDDrRel.offs) = 1
                            End If
                        End If
                    Next
                    ' Example: tRec 2 relations of wless at offsets 4, 5 and 7 leave 6 as the
                    ' first free slot; with 4..2047 all used, wOffs stays 0.
                    For kk = 4 To 2047
                        If MyByteMap(kk) = 0 Then
                            wOffs = kk
                            Exit For
                        End If
                    Next
                    PtrOffs = wOffs
                End If
                Ddr.tRec = 2
                Ddr.lessidx = wless
                Ddr.moreidx = wmore
                Ddr.offs = wOffs
                Ddr.impl = wImpl
                Ddr.exec = wExec

                ' Define and merge both replace: any stored record with the same pair is removed
                ' before the new one is added.
                For Each ADdr As RecordDDr In oStm.oDtb.BeXmlDDr.Records
                    If ADdr.lessidx = wless And ADdr.moreidx = wmore Then
                        oStm.oDtb.BeXmlDDr.Records.Remove(ADdr)
                        Exit For
                    End If
                Next
                oStm.oDtb.BeXmlDDr.Records.Add(Ddr)
                '' trasferimento delle relazioni lless rispetto a more incluso more alla destinazione
                If wless > 10 And wmore > 10 Then
                    ' Propagation runs only when both ends are above 10, after the new record is
                    ' in the list so the scan includes it.
                    BeMaintain_DDrByPass(oStm, Ddr)
                End If
                oStm.oDtb.BeXmlDDrSerialize()
                If Not IsNothing(oStm.oDtb.ENT) Then
                    ' For wless up to 10 the index is passed directly; above 10 it goes through
                    ' EntTbl and only when more than 11 entities are loaded.
                    If wless <= 10 Then
                        Call DTBdfnRELadd(oStm, wless, wOffs)
                    Else
                        If oStm.oDtb.ENT.Count > 11 Then
                            Call DTBdfnRELadd(oStm, oStm.oDtb.EntTbl(wless), wOffs)
                        End If
                    End If
                End If
            ' An unknown action only shows a message; PtrOffs is still 0, so the final block does
            ' nothing.
            Case Else
                M_box("Action " & wAction & " Does Not Exist")
        End Select
        '' aggiornamento lentita
        If wless > 10 And PtrOffs > 0 Then
            ' Errors here are ignored, so a failure to clear the slot never undoes the relation
            ' change already saved.
            Try
                Dim itmX As Short = oStm.oDtb.EntTbl(wless)
                If Not IsNothing(oStm.oDtb.ENT) Then
                    ' The slot is cleared only when the entity exists in ENT and reports at least
                    ' one item.
                    If oStm.oDtb.ENT.Count > itmX AndAlso
                        IsNothing(oStm.oDtb.ENT(itmX)) = False AndAlso
                        oStm.oDtb.ENT(itmX).GetItemNr > 0 Then
                        oStm.oDtb.ENT(itmX).BMaintainClearRel(oStm, PtrOffs)
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region

End Module
