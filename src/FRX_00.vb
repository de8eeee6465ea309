' Runs a data read for a session. ReadDo checks the source, decodes a three-character option
' string and hands off to ReadGo, which drives the read in phases. ReadGo rebuilds the session's
' oFrx read state, then runs setup, a replace step, a record count and an execute step. The
' replace and execute variants are picked by whether any cube version has a tenMode, whether setup
' asked for BEng128, or whether the read is a bit read. The phases share the ReadGoing flag on the
' ReadFinalizeType held in oFrx: setup or an error can clear it, and the remaining phases are then
' skipped, while the closing steps log a failed read and finalize only one still going.
#Region "Imports"

Imports BoardSharedStructures
Imports COMMON_OPERATION
Imports COMMON_TYPES_D
Imports COMMON_TYPES_NET
Imports BEng.DB
Imports BoardAdapters
Imports Z_Utils

#End Region

Partial Public Module FRX_00

#Region "Read Execute (Procedure Common to OLE/ODBC/711/HHS)"

    ''' <summary>
    ''' Launches the ReadGo.
    ''' We use it in reader code.
    ''' </summary>
    Public Function ReadDo(ByVal oStm As oStmType,
                           ByVal HereFReadProt As Short, ByRef Here3Chars As String,
                           ByRef HereFReadFile As String, ByVal HereRelNormalize As Boolean,
                           UseFilters As Boolean,
                           Optional ByVal SampleTopRecs As Integer = 0) As Boolean
        Dim bRes As Boolean = True

        ' Capsuling is forced on for the whole read, and the caller's value is put back in
        ' Finally, also on the early return for a missing file.
        Dim WasCapsuling As Boolean
        Try
            WasCapsuling = oStm.SessionDTB.Capsuling
            oStm.SessionDTB.Capsuling = True

            ' Here3Chars is ByRef, so a blank option string also comes back to the caller as the
            ' default "100".
            If Trim(Here3Chars) = String.Empty Then Here3Chars = "100"
            ' Only protocol numbers below 10000 get the existence check, and HTTP addresses are
            ' not checked; 10000 and above skip it.
            If HereFReadProt < 10000 Then
                If IsHTTPaddress(HereFReadFile) = False Then
                    If FileExists(HereFReadFile) = False Then
                        Call DtbLogSet(oStm, "FR", "FileRead ERROR: File Missing", True, Trim(HereFReadFile), "", 0.0, 0, 0, 0, "", "")
                        Return False
                    End If
                End If
            End If

            ' Protocols above 10000 pass the fixed name "ODBC" to ReadGo in place of a file name;
            ' all others, 10000 included, pass the file.
            Select Case HereFReadProt
                Case Is > 10000

                    Dim LogON As Boolean
                    Dim ExecON As Boolean
                    Dim STOP_ON_ERR As Boolean

                    STOP_ON_ERR = True
                    ExecON = False

                    ' Each character of Here3Chars is one switch: a first character "0" or "2"
                    ' sets stop on error, and a "1" in the second or third place turns on the
                    ' other two flags, so the default "100" leaves all three off.
                    STOP_ON_ERR = (Mid(Here3Chars, 1, 1) = "0" Or Mid(Here3Chars, 1, 1) = "2")
                    ExecON = (Mid(Here3Chars, 2, 1) = "1")
                    LogON = (Mid(Here3Chars, 3, 1) = "1")
                    ReadGo(oStm, "ODBC", HereFReadProt, STOP_ON_ERR, ExecON, LogON, HereRelNormalize, Nothing, UseFilters, True, SampleTopRecs, False)

                Case Else

                    Dim LogON As Boolean
                    Dim ExecON As Boolean
                    Dim STOP_ON_ERR As Boolean

                    STOP_ON_ERR = True
                    ExecON = False

                    STOP_ON_ERR = (Mid(Here3Chars, 1, 1) = "0" Or Mid(Here3Chars, 1, 1) = "2")
                    ExecON = (Mid(Here3Chars, 2, 1) = "1")
                    LogON = (Mid(Here3Chars, 3, 1) = "1")
                    ReadGo(oStm, HereFReadFile, HereFReadProt, STOP_ON_ERR, ExecON, LogON, HereRelNormalize, Nothing, UseFilters, True, SampleTopRecs, False)

            End Select

            ' True only says the read was launched: ReadGo handles and logs its own errors and
            ' does not raise them here.
            Return True
        Catch ex As Exception
            bRes = False
            ' Board errors pass through unchanged; any other exception is wrapped with code 9009,
            ' so callers see one exception type.
            If TypeOf ex Is BoardServerException Then Throw ex
            Throw New BoardServerException(CType(9009, BoardErrorCodes), ex)
        Finally
            Err.Clear()
            oStm.SessionDTB.Capsuling = WasCapsuling
        End Try
        Return bRes
    End Function

    ''' <summary>
    ''' Read Go (at last...)
    ''' </summary>
    Public Sub ReadGo(ByVal oStm As oStmType,
                      ByVal FileName As String, ByRef prot As Short,
                      ByRef errSTOP As Boolean, ByRef doLog As Boolean, ByRef Execute As Boolean,
                      Optional ByVal HereRelNormalize As Boolean = False,
                      Optional ByVal ThisProtocol As DReadProtocol = Nothing,
                      Optional UseFilters As Boolean = False,
                      Optional DifferentThread As Boolean = False,
                      Optional SampleTopRecs As Integer = 0,
                      Optional ByVal EachOneVersion As Boolean = False)
        ' Runtime errors in this routine do not reach the caller. Each phase below runs only while
        ' ReadGoing is still True, so a phase stops the rest by clearing it, and an error here
        ' clears it too (ReadGoE).
        On Error GoTo ReadGoE
        ' HasTen becomes True once any cube version being read has a tenMode, and it then selects
        ' the TEN replace and execute paths.
        Dim HasTen As Boolean = False
        ' Setup di tutto
        oStm.oFrx = New oFrxType()
        ' A new oFrxType per call means no buffer or counter from an earlier read carries over.
        If SampleTopRecs > 0 Then
            oStm.oFrx.SampleTopRecs = SampleTopRecs
        End If
        ' A positive ExitAfterRecord replaces the caller's SampleTopRecs.
        If DB10params.ExitAfterRecord > 0 Then
            oStm.oFrx.SampleTopRecs = DB10params.ExitAfterRecord
        End If
        ' A ReadFinalizeType created here gets DoFinalize True, which the closing step needs
        ' before it calls ReadFinalize.
        If IsNothing(oStm.oFrx.oReadFinalize) Then
            oStm.oFrx.oReadFinalize = New ReadFinalizeType()
            oStm.oFrx.oReadFinalize.DoFinalize = True
        End If
        With oStm.oFrx.oReadFinalize.Stats
            .prot = prot
            .Execute = Execute
            .DoLogFile = doLog
            .OnErrStop = errSTOP
            .SelectedFile = FileName
        End With
        ' The local alias lets the error handler and the closing steps reach the same object.
        Dim TheReadFinalize As ReadFinalizeType = oStm.oFrx.oReadFinalize
        TheReadFinalize.ReadGoing = True

        ' Filters are kept only when the session has at least one selection set; with SelSetNr 0
        ' the caller's UseFilters is ignored.
        oStm.oFrx.UseFilters = (UseFilters AndAlso oStm.SessionDTB.oSel.SelSetNr > 0)
        TheReadFinalize.DifferentThread = DifferentThread
        If SampleTopRecs > 0 Then
            oStm.oFrx.SampleTopRecs = SampleTopRecs
        End If
        If DB10params.ExitAfterRecord > 0 Then
            oStm.oFrx.SampleTopRecs = DB10params.ExitAfterRecord
        End If
        TheReadFinalize.RelNormalize = HereRelNormalize
        oStm.oFrx.LockDtb = False
        ' The appending flag starts at 0; it goes to 1 only in the execute step when setup has set
        ' LockDtb, and the error handler sets it back to 0.
        oStm.oDtb.DataReadAppendingSet(0, oStm.oUsr.UserName)

        ' on off dayofweek variables 
        If oStm.oDtb.DDe(8).ItemNr > 0 AndAlso oStm.oDtb.DDe(7).ItemNr > 0 Then
            ' The offset of the first relation from item 7 to item 8 is kept and later matches are
            ' ignored; with no match DayWeekRelOffs keeps the value the new oFrxType gave it.
            For i As Short = 1 To oStm.oDtb.DDrNr
                If oStm.oDtb.DDr(i).idxl = 7 AndAlso oStm.oDtb.DDr(i).idxm = 8 Then
                    oStm.oFrx.DayWeekRelOffs = oStm.oDtb.DDr(i).offs
                    Exit For
                End If
            Next
        End If

        ' Buffers and counters are cleared before setup runs.
        oStm.oFrx.Rents = Nothing
        oStm.oFrx.Rels = Nothing
        oStm.oFrx.RVars = Nothing
        oStm.oFrx.Vals = Nothing
        oStm.oFrx.ValAcr = Nothing
        ' setup accumuli e subtotali di gruppo 
        oStm.oFrx.PghAcr064 = Nothing
        oStm.oFrx.PghAcr128 = Nothing
        oStm.oFrx.oldREnts = Nothing
        oStm.oFrx.Pbuf128 = Nothing
        oStm.oFrx.etsub = Nothing
        oStm.oFrx.etvar = Nothing
        TheReadFinalize.CNJresetWBS = Nothing

        oStm.oFrx.Eax = Nothing
        oStm.oFrx.BEng128required = False
        oStm.oFrx.ReaderFieldNr = 0
        oStm.oFrx.eacr = 0
        oStm.oFrx.iacr = 0
        oStm.oFrx.EaMax = 0
        oStm.oFrx.frI = 0
        oStm.oFrx.frE = 0
        oStm.oFrx.frEI = 0
        oStm.oFrx.frR = 0
        oStm.oFrx.frCubeVer = 0
        oStm.oFrx.frCube = 0
        oStm.oFrx.wmaxlen = 0
        ' Incremental is only a default; setup may switch it, and Replace changes what the replace
        ' step does below.
        oStm.oFrx.DataReadMode = DataReadModeEnum.Incremental
        oStm.oFrx.nrrec = 0
        oStm.oFrx.et = 0
        oStm.oFrx.ets = 0
        oStm.oFrx.etw = 0
        oStm.oFrx.etnr = 0
        oStm.oFrx.etcodl = "0"
        oStm.oFrx.etcodl1 = CStr(0)
        oStm.oFrx.etiType = 0
        oStm.oFrx.etidx = 0
        oStm.oFrx.wE = 0
        oStm.oFrx.etcod = String.Empty
        oStm.oFrx.etcod1 = String.Empty
        oStm.oFrx.inizio = 0.0
        oStm.oFrx.tparz = 0.0
        TheReadFinalize.OutMem = False
        TheReadFinalize.KLSentityLocked = False
        oStm.oFrx.MaxBuf = MaxBufBase
        oStm.oFrx.RecBuf = 1000

        ' Setup can clear ReadGoing, and then no replace, count or execute step runs.
        Call ReadGo1Setup(oStm, FileName, prot, errSTOP, ThisProtocol, EachOneVersion)
        If TheReadFinalize.ReadGoing Then
            ' The sizes and arrays setup built are copied to TheReadFinalize, with frV taking the
            ' cube version count.
            TheReadFinalize.frE = oStm.oFrx.frE
            TheReadFinalize.frEI = oStm.oFrx.frEI
            TheReadFinalize.frR = oStm.oFrx.frR
            TheReadFinalize.frV = oStm.oFrx.frCubeVer
            TheReadFinalize.Rents = oStm.oFrx.Rents
            TheReadFinalize.Rels = oStm.oFrx.Rels
            TheReadFinalize.RVars = oStm.oFrx.RVars

            ' RVars(j).DDv indexes the cube in oDtb.DDv. Any tenMode marks the read as TEN, and a
            ' cube at ver 1 gets its temporary variances initialized, with Delta zeroed when it is
            ' in its variance list.
            For j = 1 To CShort(oStm.oFrx.frCubeVer)
                Dim ddvj As DDvType = oStm.oDtb.DDv(oStm.oFrx.RVars(j).DDv)
                If ddvj.tenMode > 0 Then
                    HasTen = True
                    If ddvj.ver = 1 Then
                        ddvj.BAR5TEN.InitializeVariancesTMP()
                        If ddvj.tenVarianceList.Contains(VarianceModeEnum.Delta) Then
                            ddvj.BAR5TEN.VarZerator(VarianceModeEnum.Delta)
                        End If
                    End If
                End If
            Next

            oStm.oFrx.ETLon = False
            ' With ETL formulas present the ETL sheet is sized to 8 columns and ReaderFieldNr + 2
            ' rows, e.g. 22 rows for 20 reader fields, before each formula is placed at its row
            ' and column.
            If Not IsNothing(oStm.oFrx.ReaderProt.ETLformulas) Then
                If oStm.oFrx.ReaderProt.ETLformulas.Count > 0 Then
                    oStm.oFrx.ETLon = True
                    oStm.oFrx.EngEtl.SF_SetMaxCols(8)
                    oStm.oFrx.EngEtl.SF_SetMaxRows(oStm.oFrx.ReaderFieldNr + 2)

                    For Each etl1 In oStm.oFrx.ReaderProt.ETLformulas
                        oStm.oFrx.EngEtl.SF_SetFormulaRC(etl1.Row, etl1.Col, etl1.Formula)
                    Next
                End If
            End If

            ' A Replace read with active filters clears just the selected range of each cube
            ' version, fetching layout 2400 first, and none of the ReadGo2 replace routines run.
            If oStm.oFrx.DataReadMode = DataReadModeEnum.Replace AndAlso oStm.oFrx.UseFilters Then
                For i As Short = 1 To CShort(oStm.oFrx.frCubeVer)
                    Dim ddvi As DDvType = oStm.oDtb.DDv(oStm.oFrx.RVars(i).DDv)

                    oStm.oLay = NetInterface.GetMyLayout(oStm, 2400)
                    JOB_00.VRBclearSelectedRange(oStm, ddvi, True)
                Next
            Else
                ' The TEN path is checked first, so a read with any tenMode cube does not use the
                ' 128 or 064 routines even when BEng128required is set.
                If HasTen Then
                    Call ReadGo2ReplaceTEN(oStm, FileName, prot)
                Else
                    If oStm.oFrx.BEng128required Then
                        Call ReadGo2Replace128(oStm, FileName, prot)
                    Else
                        Call ReadGo2Replace064(oStm, FileName, prot)
                    End If
                End If
            End If
        End If
        ' calcola i totali 
        If TheReadFinalize.ReadGoing Then Call ReadGo3Nrrec(oStm, FileName, prot)
        ' This runs even after a failure, so TheReadFinalize.nrrec holds the oFrx count when the
        ' count step left it at 0.
        If TheReadFinalize.nrrec = 0 Then TheReadFinalize.nrrec = oStm.oFrx.nrrec
        If TheReadFinalize.ReadGoing Then ' to empty skip 
            oStm.oFrx.nrrec = TheReadFinalize.nrrec
            ' Bit reads take their own execute step and skip the appending lock and the TEN
            ' handling.
            If oStm.oFrx.IsBit Then
                Call ReadGo4EseguiBit(oStm, FileName, prot, errSTOP, doLog)
            Else
                If oStm.oFrx.LockDtb Then oStm.oDtb.DataReadAppendingSet(1, oStm.oUsr.UserName)
                ' Where there is no desktop the message pump fails, and the read goes on without it.
                On Error Resume Next
                System.Windows.Forms.Application.DoEvents()
                On Error GoTo ReadGoE
                If HasTen Then
                    Z_TestUtils.TestStart()
                    ' Trees are built only when setup reports AnyAppend.
                    If oStm.oFrx.AnyAppend Then Call ReadGo4EseguiTREES(oStm, FileName, prot, errSTOP, doLog)
                    Z_TestUtils.TestSetResult("InitReading", True, 0)


                    ' For each ver 1 cube whose head entry in HDDv has a tenMode and dims not
                    ' already in order, each dimension's E2 is reset and the cube index reset; the
                    ' conjoint reset runs only if the flag passed to DDtenResetCubeIdx comes back
                    ' True.
                    If oStm.oFrx.frCubeVer > 0 Then
                        For j = 1 To CShort(oStm.oFrx.frCubeVer)
                            Dim ddv As DDvType = oStm.oDtb.DDv(oStm.oFrx.RVars(j).DDv)
                            If ddv.ver = 1 Then
                                Dim idx As Integer = ddv.idx
                                Dim ddvt1 As DDvType = oStm.oDtb.HDDv(idx)(0)
                                If ddvt1.tenMode > 0 AndAlso Not ddvt1.tenDimsAlreadyInOrder Then
                                    For k = 1 To ddv.Dims.nrd
                                        BEng_DD.DD_ResetE2(oStm, ddv.Dims.DDe(k))
                                    Next
                                    Dim bDoConJoint As Boolean = False
                                    Z_Test.DDtenResetCubeIdx(oStm.oDtb, idx, bDoConJoint, True)
                                    If bDoConJoint Then
                                        BEng_DB.ResetConjoint(oStm)
                                    End If

                                End If
                            End If
                        Next
                    End If

                    Call ReadGo4EseguiCUBES(oStm, FileName, prot, errSTOP, doLog)

                    Z_TestUtils.TestSetResult("DoneReading", True, 0)
                    ' After the cube step each cube version is converted to HBMP in the current
                    ' read mode and aligned; a nonzero repl makes the alignment write all of it.
                    For i As Short = 1 To CShort(oStm.oFrx.frCubeVer)
                        Dim ddv As DDvType = oStm.oDtb.DDv(oStm.oFrx.RVars(i).DDv)
                        ddv.BAR5TEN.ConvertToHBMP(oStm, oStm.oFrx.DataReadMode)
                        Dim writeAllHMB As Boolean = oStm.oFrx.RVars(i).repl <> 0
                        Z_Test.tenAlignHDDv(oStm, ddv.idx, writeAllHMB)
                    Next

                Else
                    If oStm.oFrx.BEng128required Then
                        Call ReadGo4Esegui128(oStm, FileName, prot, errSTOP, doLog)
                    Else
                        Call ReadGo4Esegui064(oStm, FileName, prot, errSTOP, doLog)
                    End If
                End If
            End If
        End If

            ' These closing steps run on success and failure alike, including after the error
            ' handler resumes.
            oStm.oFrx.LockDtb = False
            If Not TheReadFinalize.ReadGoing Then
                Dim s1 As String = String.Empty
                ' A protocol titled Sales gives "ERROR: Failed <Sales>", with the ODBC error added
                ' in brackets only for protocols above 10000.
                s1 = "ERROR: Failed <" & Trim(oStm.oFrx.ReaderProt.TITLE) & ">"
                If prot > 10000 AndAlso Trim(oStm.oFrx.ODBCerror) <> "" Then
                    s1 = s1 & " [" & Trim(oStm.oFrx.ODBCerror) & "]"
                End If
                Call DtbLogSet(oStm, "FR", "FileRead", False, s1, "", 0.0, 0, 0, 0, "", "")
            End If
            ' The session's NDST reader is closed whether the read worked or not, but only when it
            ' exists and is still open.
            If Not IsNothing(oStm.SessionDTB.oCon) Then
                If Not IsNothing(oStm.SessionDTB.oCon.NDST) Then
                    If Not oStm.SessionDTB.oCon.NDST.IsClosed Then
                        oStm.SessionDTB.oCon.NDST.Close()
                    End If
                End If
            End If
            ' Finalizing needs both DoFinalize and a read still going; a failed read is only
            ' logged.
            If TheReadFinalize.DoFinalize AndAlso TheReadFinalize.ReadGoing Then TheReadFinalize.ReadFinalize(oStm)
            ' Exit Sub keeps the normal path from falling into the handler.
            Exit Sub
' A failed read goes on to the closing steps and is logged there as any other. ReadFinalize, which
' would release the appending flag, no longer runs, so it is released here.
ReadGoE:
        Err.Clear()
        TheReadFinalize.ReadGoing = False
        oStm.oDtb.DataReadAppendingSet(0, oStm.oUsr.UserName)
        ' Resume Next continues after the statement that failed, so the rest of a phase already
        ' entered still runs; only the later ReadGoing checks stop the following phases.
        Resume Next
    End Sub
#End Region

End Module
