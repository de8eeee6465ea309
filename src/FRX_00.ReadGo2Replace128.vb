' Clears the stored data that a replace-mode read is about to overwrite, limited where possible to
' the entity codes actually present in the incoming source. A first pass over Rents picks the key
' entity column. The source is then scanned once: an ADOMD cellset, a database reader, a local
' text file or an HTTP stream. The distinct entity indexes found are collected into oFrx.etsub,
' and each replaceable cube in RVars is cleared either for just those indexes through a temporary
' selection or entirely. State flows through oFrx and oStm fields, and
' oFrx.oReadFinalize.ReadGoing is set to False on a break or error so the caller stops.
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports BEng.SDUF
Imports BEng.SEL.Core
Imports BEng.TASK
Imports BEng.TYPES_DB
Imports BoardAdapters.Utils
Imports BoardSharedStructures.Extensions
Imports COMMON_TYPES_D = BeamSharedStructures.COMMON_TYPES_D
Imports COMMON_TYPES_NET = BeamSharedStructures.COMMON_TYPES_NET
Imports TYPES_DREAD = BEng.ReadCallbacks

Partial Module FRX_00

    ''' <summary>
    ''' Scans the source and clears cubes before the actual load. It returns through L1 when the
    ''' read may go on and through L5 when it must stop. FileName is the path or URL used when not
    ''' in ODBC mode.
    ''' </summary>
    Public Sub ReadGo2Replace128(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef FileName As String, ByRef prot As Short)

        Dim i As Integer
        Dim iVar As Short
        Dim k1 As Short
        ' k counts the distinct entity indexes stored in oFrx.etsub(1..k); it stays zero when no
        ' source code matched, which skips all selective clearing.
        Dim k As Integer
        Dim key As String
        Dim j As Integer
        Dim bReloadCodes As Boolean
        Dim bCLSTupdate As Boolean
        Dim conti As Boolean

        Dim oDtb As COMMON_TYPES_D.oDtbType
        Dim oFrx As oFrxType

        oDtb = oStm.oDtb
        oFrx = oStm.oFrx

        ' On Error GoTo L3
        oFrx.ODBCerror = String.Empty
        ' Entries with eidx 1, 2, 3, 6, 7 or 8 take priority, and the first one found sets the key
        ' column (et, etidx, ets, etw). k1 keeps its position for the ETL lookup through
        ' ReaderFieldID(k1). For example, if Rents(2).eidx is 5 and Rents(3).eidx is 1, Rents(3)
        ' is chosen.
        For oFrx.frI = 1 To oFrx.frE
            Select Case oFrx.Rents(oFrx.frI).eidx
                Case 1, 2, 3, 6, 7, 8
                    oFrx.et = oFrx.Rents(oFrx.frI).TABL
                    oFrx.etidx = oFrx.Rents(oFrx.frI).eidx
                    oFrx.ets = oFrx.Rents(oFrx.frI).scod
                    oFrx.etw = oFrx.Rents(oFrx.frI).wCod
                    k1 = oFrx.frI
                    Exit For
            'quale campo prm -scelgo SUB se c e' altrimenti Measure
            End Select
        Next
        ' Only when no priority entry set et is the first entry with eidx 4, 5, 9 or 10 used
        ' instead.
        If oFrx.et = 0 Then
            For oFrx.frI = 1 To oFrx.frE
                Select Case oFrx.Rents(oFrx.frI).eidx
                    Case 4, 5, 9, 10
                        oFrx.et = oFrx.Rents(oFrx.frI).TABL
                        oFrx.etidx = oFrx.Rents(oFrx.frI).eidx
                        oFrx.ets = oFrx.Rents(oFrx.frI).scod
                        oFrx.etw = oFrx.Rents(oFrx.frI).wCod
                        k1 = oFrx.frI
                        Exit For
                End Select
            Next
        End If

        bReloadCodes = False
        bCLSTupdate = False
        ' Outside Replace mode nothing is cleared. Inside it with et 0 the source scan is skipped,
        ' but the cube loop below still runs and can clear whole cubes.
        If oFrx.DataReadMode = DataReadModeEnum.Replace Then
            If oFrx.et > 0 Then
                Select Case oFrx.ODBCmode
                    Case True
                        Dim rgoName As String = "", rgoPass As String = ""
                        ' A failed connection ends the read through L5.
                        If Not RDBCONNECT_NCON(oStm, oFrx.ReaderProt.conName, rgoName,
                                               rgoPass, False) Then GoTo L5
                        ' RDBMStype above 50 selects the multidimensional path where rows come
                        ' from oFrx.FlatMDX; otherwise a DbDataReader from the connection's
                        ' factory command is used.
                        If oStm.SessionDTB.oCon.RDBMStype > 50 Then
                            If oFrx.IsMeasureMD Then
                                oFrx.FlatMDX.GetNextChunk(oStm)
                            Else
                                Dim oCmd As New Microsoft.AnalysisServices.AdomdClient.AdomdCommand
                                oCmd = oStm.SessionDTB.oCon.NCAT.CreateCommand()
                                oCmd.CommandText = oStm.SessionDTB.oCon.ODBCquery
                                oCmd.Connection = oStm.SessionDTB.oCon.NCAT
                                oFrx.FlatMDX.HereCELL = oCmd.ExecuteCellSet()
                                ' A failed Initialize with no error text already set records a
                                ' message and leaves through L3, which ends the read.
                                If Not oFrx.FlatMDX.Initialize Then
                                    If oFrx.ODBCerror = "" Then
                                        oFrx.ODBCerror = "Unable to open requested Cellset"
                                        GoTo L3
                                    End If
                                End If
                            End If
                            ' FlatCube or FlatRow returning -2 means no further row, so conti is
                            ' False at once when the cellset is empty.
                            If oFrx.IsMeasureMD Then
                                conti = Not (oFrx.FlatMDX.FlatCube(oStm) = -2)
                            Else
                                conti = Not (oFrx.FlatMDX.FlatRow = -2)
                            End If
                            If Not oFrx.ETLon Then
                                ' Outside ETL mode ets is a 1-based column number, shifted here to
                                ' the 0-based ordinal used by FieldValue and GetValue: ets 3 reads
                                ' column index 2.
                                oFrx.etw = oFrx.ets - 1
                                ' Only when et is 7 is the key type sampled from the current row:
                                ' numeric gives etiType 1, date 3, anything else 2. Type 3 later
                                ' switches the key to a yyyyMMdd format.
                                If oFrx.et = 7 Then
                                    If IsNumeric(oFrx.FlatMDX.FieldValue(oFrx.etw)) Then
                                        oFrx.etiType = 1
                                    ElseIf IsDate(oFrx.FlatMDX.FieldValue(oFrx.etw)) Then
                                        oFrx.etiType = 3
                                    Else
                                        oFrx.etiType = 2
                                    End If
                                End If
                            End If
                        Else
                            Dim oCmd As DbCommand
                            oCmd = oStm.SessionDTB.oCon.NFCT.Command
                            oCmd.CommandText = oStm.SessionDTB.oCon.ODBCquery
                            oCmd.Connection = oStm.SessionDTB.oCon.NCON
                            oStm.SessionDTB.oCon.NDST = oCmd.ExecuteReader
                            If Not oFrx.ETLon Then
                                oFrx.etw = oFrx.ets - 1
                                If oFrx.et = 7 Then
                                    ' GetFieldType derives etiType from the column's declared
                                    ' type, so no row needs to be read first.
                                    GetFieldType(oStm.SessionDTB.oCon.NDST.GetFieldType(oFrx.etw), oFrx.etiType)
                                End If
                            End If
                            conti = oStm.SessionDTB.oCon.NDST.Read
                        End If
                        ' Each row yields a key code. Blank codes are ignored; others are
                        ' converted, looked up, and each distinct matching index is appended to
                        ' etsub.
                        Do While conti
                            If oFrx.ETLon Then
                                If ReadETL(oStm, key, True) Then
                                    oFrx.etcod = oFrx.Rents(oFrx.ReaderFieldID(k1)).code
                                Else
                                    oFrx.etcod = String.Empty
                                End If
                            Else
                                If oStm.SessionDTB.oCon.RDBMStype > 50 Then
                                    oFrx.etcod = RTrim(Convert.ToString(oFrx.FlatMDX.FieldValue(oFrx.etw)))
                                Else
                                    oFrx.etcod = RTrim(oStm.SessionDTB.oCon.NDST.GetValue(oFrx.etw).ToString)
                                End If
                            End If
                            If Trim(oFrx.etcod) <> "" Then

                                ' Date-typed keys are formatted as an eight-digit year-month-day
                                ' string straight from the raw value; all other keys go through
                                ' RdbTime with entity table et.
                                If oFrx.etiType = 3 Then
                                    If oStm.SessionDTB.oCon.RDBMStype > 50 Then
                                        oFrx.etcodl = Format(CDate(oFrx.FlatMDX.FieldValue(oFrx.etw)), "yyyyMMdd")
                                    Else
                                        oFrx.etcodl = Format(oStm.SessionDTB.oCon.NDST.GetValue(oFrx.etw), "yyyyMMdd")
                                    End If
                                Else
                                    oFrx.etcodl = RdbTime(oStm, oFrx.et, oFrx.etcod)
                                End If

                                oFrx.nrrec = oFrx.nrrec + 1
                                ' Every 50000 counted records a break request is checked. On a
                                ' break the loop ends, the reader is closed and the read ends at
                                ' L5, so no cube is cleared.
                                If oFrx.nrrec Mod 50000 = 0 Then
                                    If NetTask.IsBreakASAP(oFrx.oReadFinalize.DifferentThread) Then
                                        oFrx.oReadFinalize.ReadGoing = False
                                        Exit Do
                                    End If
                                End If
                                ' The seek is skipped while the converted code equals the previous
                                ' one, so runs of the same code cost one lookup. Repeats that are
                                ' not consecutive are caught by the linear scan below.
                                If oFrx.etcodl <> oFrx.etcodl1 Then
                                    oFrx.etcodl1 = oFrx.etcodl
                                    oDtb.ENT(oFrx.et).BCodSeekIdx(oStm, oFrx.etcodl, 0)
                                    If Not oStm.SessionDTB.oEnt(oFrx.et).NoMatch Then
                                        i = oStm.SessionDTB.oEnt(oFrx.et).Sidx
                                        ' A linear search of etsub, where an index already present
                                        ' is replaced by -77 so the append is skipped. For
                                        ' example, with etsub(1..2) = 4, 9 and Sidx 9, nothing is
                                        ' added and k stays 2.
                                        If k > 0 Then
                                            For j = 1 To k
                                                If oFrx.etsub(j) = i Then
                                                    i = -77
                                                    Exit For
                                                End If
                                            Next j
                                        End If
                                        If i > 0 Then '' se <0 non cerco piu'
                                            k = k + 1
                                            ' etsub is kept 1-based with slot 0 unused, so after k
                                            ' additions its upper bound is k.
                                            ReDim Preserve oFrx.etsub(k)
                                            oFrx.etsub(k) = i
                                        End If
                                    End If
                                End If
                            End If
                            If oStm.SessionDTB.oCon.RDBMStype > 50 Then
                                If oFrx.IsMeasureMD Then
                                    conti = Not (oFrx.FlatMDX.FlatCube(oStm) = -2)
                                Else
                                    conti = Not (oFrx.FlatMDX.FlatRow = -2)
                                End If
                            Else
                                conti = oStm.SessionDTB.oCon.NDST.Read
                            End If
                        Loop
                        ' The reader is closed on every way out of the loop, including a break.
                        If Not IsNothing(oStm.SessionDTB.oCon) AndAlso
                            Not IsNothing(oStm.SessionDTB.oCon.NDST) AndAlso
                            Not oStm.SessionDTB.oCon.NDST.IsClosed Then
                            oStm.SessionDTB.oCon.NDST.Close()
                        End If
                        ' A break cleared ReadGoing inside the loop, so control goes to L5 without
                        ' touching any cube. With no matched index the method exits at L1 and
                        ' leaves cubes as they are.
                        If Not oFrx.oReadFinalize.ReadGoing Then GoTo L5
                        If k = 0 Then GoTo L1
                    Case False
                        Dim DTreader As BoardConnectorStreamReader
                        Dim bGoOn As Boolean = True
                        If oFrx.HTTPmode Then
                            ' Timeout is set to Integer.MaxValue milliseconds so a long download
                            ' is not cut off by the request.
                            Dim req As BoardWebRequest = BoardWebRequest.Create(FileName, oStm.oDtb.DbNam, TYPES_DREAD.CreateCallback(oStm))
                            req.Timeout = Integer.MaxValue
                            DTreader = req.GetResponseStreamReader
                        Else
                            DTreader = New BoardConnectorStreamReader(FileName, oFrx.Encoding)
                        End If
                        ' The header line is read and discarded before the loop.
                        If oFrx.HasHeaders Then key = DTreader.ReadLine
                        Do While bGoOn
                            key = DTreader.ReadLine
                            ' EndOfStream is tested after ReadLine, so the last line is still
                            ' processed in this pass before the loop ends.
                            If DTreader.EndOfStream Then bGoOn = False
                            If Trim(key) <> "" Then
                                If oFrx.CSVmode Then
                                    ' A line that fails to split is skipped if it still contains
                                    ' the separator character. A line without any separator ends
                                    ' the scan.
                                    If Not oFrx.SetRigaSplitted(key, False) Then
                                        If key.Contains(CStr(oFrx.CSVchar)) Then
                                            Continue Do
                                        Else
                                            Exit Do
                                        End If
                                    End If
                                End If
                                If oFrx.ETLon Then
                                    If ReadETL(oStm, key, True) Then
                                        oFrx.etcod = oFrx.Rents(oFrx.ReaderFieldID(k1)).code
                                    Else
                                        oFrx.etcod = String.Empty
                                    End If
                                ElseIf oFrx.CSVmode Then
                                    ' In CSV mode ets is a 1-based field number. In fixed-width
                                    ' mode ets is the start column and etw the width, so ets 5 and
                                    ' etw 3 take characters 5 to 7.
                                    oFrx.etcod = RTrim(oFrx.rigaSplit(oFrx.ets - 1))
                                Else
                                    oFrx.etcod = RTrim(Mid(key, CInt(oFrx.ets), CInt(oFrx.etw)))
                                End If

                                oFrx.etcodl = RdbTime(oStm, oFrx.et, oFrx.etcod)

                                oFrx.nrrec = oFrx.nrrec + 1
                                ' A break here closes the stream and jumps straight to L5, so no
                                ' cube is cleared.
                                If oFrx.nrrec Mod 50000 = 0 Then
                                    If NetTask.IsBreakASAP(oFrx.oReadFinalize.DifferentThread) Then
                                        DTreader.Close()
                                        GoTo L5
                                    End If
                                End If
                                If oFrx.etcodl <> oFrx.etcodl1 Then
                                    oFrx.etcodl1 = oFrx.etcodl
                                    oDtb.ENT(oFrx.et).BCodSeekIdx(oStm, oFrx.etcodl, 0)
                                    If Not oStm.SessionDTB.oEnt(oFrx.et).NoMatch Then
                                        i = oStm.SessionDTB.oEnt(oFrx.et).Sidx
                                        If k > 0 Then
                                            For j = 1 To k
                                                If oFrx.etsub(j) = i Then
                                                    i = -77
                                                    Exit For
                                                End If
                                            Next j
                                        End If
                                        If i > 0 Then '' se <0 non cerco piu'
                                            k = k + 1
                                            ReDim Preserve oFrx.etsub(k)
                                            oFrx.etsub(k) = i
                                        End If
                                    End If
                                End If
                            End If
                            ' With SampleTopRecs set, the scan stops once that many non-blank
                            ' records have been counted.
                            If oFrx.SampleTopRecs > 0 Then
                                If oFrx.nrrec >= oFrx.SampleTopRecs Then
                                    Exit Do
                                Else
                                    Continue Do
                                End If
                            End If
                        Loop
                        DTreader.Close()
                        If k = 0 Then GoTo L1
                End Select
            End If

            ' Only variables with repl -1 are cleared. Those with tbl XESCLUDI and cubes holding
            ' no records are skipped, since there is nothing to clear.
            For oFrx.frI = 1 To oFrx.frCubeVer
                j = oFrx.RVars(oFrx.frI).DDv
                Dim d As TYPES_DB.DDvType = oDtb.DDv(j)
                If oFrx.RVars(oFrx.frI).tbl = "XESCLUDI" Then Continue For
                If oFrx.RVars(oFrx.frI).repl = -1 Then
                    If d.GetNrRec(0, 0) = 0 Then
                        Continue For
                    End If
                    ' In IamSlaveAny mode each cube cleared here is also recorded in
                    ' KLSdeltaCubes, whichever clearing path follows.
                    If CLST_VISIBLE_CommonTypes.IamSlaveAny Then
                        oStm.KLSdeltaCubes.CubeIdxsToClear.Add(d.idx)
                    End If
                    ' k1 is reused from here as a flag: -1 marks a cube cleared entirely, 0 a cube
                    ' cleared by selection.
                    k1 = 0
                    oFrx.wE = oFrx.RVars(oFrx.frI).enti(oFrx.RVars(oFrx.frI).nrd)
                    oFrx.etvar = Nothing
                    ' With no key entity but eacr between 1 and 10, the indexes come from oFrx.Eax
                    ' instead of the scan. They are copied from slot 1 on, keeping the same
                    ' 1-based layout.
                    If oFrx.eacr > 0 AndAlso oFrx.eacr <= 10 AndAlso oFrx.et = 0 Then
                        ReDim oFrx.etvar(UBound(oFrx.Eax))
                        For iVar = 1 To UBound(oFrx.Eax)
                            oFrx.etvar(iVar) = oFrx.Eax(iVar)
                        Next iVar
                        k1 = 0
                        'aggiunto il caso EQ (cella esaminata su un cubo differente, con dimensione data)
                        'dovuto al fatto che, ex-post il cubo, non è sempre possibiole valorizare entità-manuali e quindi 
                        'processare i soli deltacodes
                    ElseIf oFrx.et = 0 OrElse oFrx.Rents(oFrx.wE).eidx > 10 Then
                        VRBclearEntirely(oStm, d.nam, False, False)
                        bReloadCodes = True
                        k1 = -1
                    Else
                        ReDim oFrx.etvar(UBound(oFrx.etsub))
                        For iVar = 1 To UBound(oFrx.etsub)
                            oFrx.etvar(iVar) = oFrx.etsub(iVar)
                        Next iVar
                        k1 = 0
                    End If
                    If k1 <> -1 Then
                        If oFrx.etvar.Length > 0 Then
                            SelResetAll(oStm, True)
                            ' One selection entry is built per collected index, all on entity
                            ' etidx with mode 1, and SelSetNr ends equal to the count. For
                            ' example, etvar(1..3) builds SelSet(1..3).
                            For j = 1 To oFrx.etvar.Length - 1
                                ReDim Preserve oStm.SessionDTB.oSel.SelSet(j)
                                oStm.SessionDTB.oSel.SelSet(j).SelNr = 1
                                oStm.SessionDTB.oSel.SelSet(j).ENT = oFrx.etidx
                                oStm.SessionDTB.oSel.SelSet(j).idx = oFrx.etvar(j)
                                oStm.SessionDTB.oSel.SelSet(j).mode = 1 'equ > eqf eqt ok
                                oStm.SessionDTB.oSel.SelSetNr = j
                                oStm.SessionDTB.oSel.SelSetCur = 1
                            Next j
                            oStm.SessionDTB.oSel.SelMode = 1
                            ' The selection is ordered, run and applied before
                            ' VRBclearBasedOnTPkey clears cube d. It is then reset so it does not
                            ' affect later work.
                            SelSetOrder(oStm)
                            SelLancio(oStm, False)
                            SelRicalaAll(oStm)
                            SelEntDoneDo(oStm)
                            VRBclearBasedOnTPkey(oStm, d, False, -1, Nothing)
                            SelResetAll(oStm, True)
                            ' Only the first cube cleared by selection records the entity table
                            ' and index list for the delta; bCLSTupdate keeps later cubes from
                            ' replacing it. The list copies etvar including its unused slot 0.
                            If CLST_VISIBLE_CommonTypes.IamSlaveAny AndAlso Not bCLSTupdate Then
                                oStm.KLSdeltaCubes.TimeIdxsToClear = New KeyValuePair(Of Short, List(Of Integer))(oFrx.et, New List(Of Integer)(oFrx.etvar))
                                bCLSTupdate = True
                            End If
                        End If
                    End If
                End If
            Next oFrx.frI
        End If

        ' After any full clear, every entity in Rents reloads its code dictionary.
        If bReloadCodes Then
            For oFrx.frI = 1 To oFrx.frE
                oDtb.ENT(oFrx.Rents(oFrx.frI).TABL).BLoadCodeDic(oStm)
            Next
        End If

' Normal exit, where ReadGoing is left unchanged so the load can continue.
L1:
        On Error Resume Next
        Exit Sub
' Reached from the cellset failure. An error text already set is kept; otherwise the current Err
' description is used.
L3:
        If oFrx.ODBCmode AndAlso oFrx.ODBCerror = String.Empty Then
            Dim ans = oStm.SessionDTB.oCon.NCON
        End If
        If oFrx.ODBCerror = String.Empty Then
            oFrx.ODBCerror = Err.Description
        End If
        GoTo L5
' Every stopping path ends here, clearing any pending error and setting ReadGoing to False so the
' caller stops the read.
L5:
        On Error Resume Next
        Err.Clear()
        oFrx.oReadFinalize.ReadGoing = False
    End Sub

End Module
