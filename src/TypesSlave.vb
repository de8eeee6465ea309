' Helpers for a node running as a slave: building a fresh session over a database, rebasing file
' paths onto the local base path, and releasing sparsity bookings. On a slave, releasing a booking
' also detaches each accumulated per-table delta dictionary and hands it to KLS_SetNewCnjIdx.
Imports COMMON_TYPES_D

Friend Module TypesSlave
    ''' <summary>
    ''' An iDDe of -1 leaves the session without an entity part. A value of 0 opens an entity
    ''' session with TreeNr + 1 cleared selection flags. A positive value sizes oEnt to iDDe and
    ''' fills only that slot.
    ''' </summary>
    Public Function KLS_GetNewoStm(ByVal oDtb As oDtbType,
                                   ByVal iDDe As Short) As COMMON_TYPES_NET.oStmType

        Dim tmp001 As New COMMON_TYPES_NET.oStmType
        With tmp001
            '
            .oDtb = oDtb
            '
            .SessionDTB = New TYPES_DB.clsSessionDTB
            .SessionDTB.DbNam = oDtb.DbNam
            '
            .DifferentThread = True
            '
            If iDDe <> -1 Then
                If iDDe = 0 Then
                    BEng_DB.BDB_SessionOpenENT(tmp001)
                    .SessionDTB.oScr.Initialize()

                    ReDim .SessionDTB.oSel.SelFlag(oDtb.TreeNr)
                    .SessionDTB.oSel.SelEnt = 0

                Else
                    ReDim tmp001.SessionDTB.oEnt(iDDe)
                    tmp001.SessionDTB.oEnt(iDDe) = New clsSessionENT(iDDe)
                    '
                    tmp001.SessionDTB.oEnt(iDDe).NoMatch = False
                    '
                End If
            End If
        End With
        '
        Return tmp001
        '
    End Function
    Public Function KLS_WrapFilePath(ByVal oDtb As oDtbType,
                                     ByVal path As String) As String

        Dim posizione As Short

        ' Paths are left unchanged on the master or when the database is not a slave.
        If IamMaster OrElse (oDtb.iSlave = False) Then

            Return path

        Else
            ' cambia radice del path in modo da preservarne solo database + file + estensione 
            posizione = CType(path.ToLower.IndexOf("\dataset"), Short)

            If posizione = -1 Then
                Return path
            Else
                Return (BEng_DB.pathBASE & path.Substring(posizione))
            End If
            '
        End If

    End Function
    Public Sub KLS_WrapProtocols(ByVal oDtb As oDtbType, ByRef ReadXML As DReadProtocols)

        If IamMaster OrElse (oDtb.iSlave = False) Then Exit Sub
        '
        ' cambia radice dei path in modo da preservare database + file + estensione 
        '
        For Each rec In ReadXML.Records

            ' Only protocol numbers from 1 to 10000 that have a non-empty path are rebased.
            If (rec.prot > 0) AndAlso (rec.prot <= 10000) Then

                If String.IsNullOrEmpty(rec.path) = False Then
                    rec.path = KLS_WrapFilePath(oDtb, rec.path)
                End If

            End If

        Next rec

    End Sub
    ''' <summary>
    ''' Each DDj with a nonzero idx that this node booked is released under its SLK_CNJ lock. The
    ''' master clears KLS_Booked directly. A slave swaps each non-empty delta dictionary for a new
    ''' empty one and passes the detached ones to KLS_SetNewCnjIdx, with Nothing for kinds that have
    ''' no delta.
    ''' </summary>
    Public Sub KLS_FreeSparsities(ByVal oDtb As oDtbType)

        For Each j As TYPES_DB.DDjType In oDtb.DDj

            If IsNothing(j) = False AndAlso (j.idx <> 0) Then

                ' Holding the lock across the read and the swap means code that takes the same
                ' lock cannot add to a dictionary between those two steps.
                SyncLock (j.SLK_CNJ)

                    If j.KLS_BookedByThisSlave Then

                        j.KLS_BookedByThisSlave = False

                        If IamMaster Then
                            j.KLS_Booked = False
                        Else
                            ' in teoria potrebbe non essere l'unica volta, ma si presume che una volta aperto blocco coerente, Slave predisposto per ricezione comando
                            ' in ogni caso verifica è fatta sulla totale separatezza degli array delle sparsità 
                            Dim delta128 As Generic.Dictionary(Of Decimal, Integer) = Nothing
                            If (IsNothing(oDtb.KLSdeltaJarrs.Jarr128) = False) AndAlso oDtb.KLSdeltaJarrs.Jarr128.ContainsKey(j.iDDj) AndAlso IsNothing(oDtb.KLSdeltaJarrs.Jarr128(j.iDDj)) = False AndAlso oDtb.KLSdeltaJarrs.Jarr128(j.iDDj).Count > 0 Then
                                delta128 = oDtb.KLSdeltaJarrs.Jarr128(j.iDDj)
                                ' KLSlastUploadJarrsCount ends up with the count of the last
                                ' non-empty dictionary, checked in the order 128, 064, then each
                                ' map.
                                oDtb.DDj(j.iDDj).KLSlastUploadJarrsCount = delta128.Count
                                oDtb.KLSdeltaJarrs.Jarr128(j.iDDj) = New Generic.Dictionary(Of Decimal, Integer)
                            End If
                            '
                            Dim delta064 As Generic.Dictionary(Of Double, Integer) = Nothing
                            If (IsNothing(oDtb.KLSdeltaJarrs.Jarr064) = False) AndAlso oDtb.KLSdeltaJarrs.Jarr064.ContainsKey(j.iDDj) AndAlso IsNothing(oDtb.KLSdeltaJarrs.Jarr064(j.iDDj)) = False AndAlso oDtb.KLSdeltaJarrs.Jarr064(j.iDDj).Count > 0 Then
                                delta064 = oDtb.KLSdeltaJarrs.Jarr064(j.iDDj)
                                oDtb.DDj(j.iDDj).KLSlastUploadJarrsCount = delta064.Count
                                oDtb.KLSdeltaJarrs.Jarr064(j.iDDj) = New Generic.Dictionary(Of Double, Integer)
                            End If
                            '
                            Dim deltaTEN(oDtb.MAPSnr0) As Generic.Dictionary(Of ULong, Integer)
                            For i As Short = 0 To oDtb.MAPSnr0
                                If (IsNothing(oDtb.KLSdeltaJarrs.JarrTEN(i)) = False) AndAlso oDtb.KLSdeltaJarrs.JarrTEN(i).ContainsKey(j.iDDj) AndAlso IsNothing(oDtb.KLSdeltaJarrs.JarrTEN(i)(j.iDDj)) = False AndAlso oDtb.KLSdeltaJarrs.JarrTEN(i)(j.iDDj).Count > 0 Then
                                    deltaTEN(i) = oDtb.KLSdeltaJarrs.JarrTEN(i)(j.iDDj)
                                    oDtb.DDj(j.iDDj).KLSlastUploadJarrsCount = deltaTEN(i).Count
                                    oDtb.KLSdeltaJarrs.JarrTEN(i)(j.iDDj) = New Generic.Dictionary(Of ULong, Integer)
                                End If
                            Next
                            '
                            KLS_SetNewCnjIdx(oDtb.DbNam, j.iDDj, j.IdxMax, delta128, delta064, deltaTEN)
                            '
                        End If

                    End If

                End SyncLock

            End If

        Next j

    End Sub
End Module
