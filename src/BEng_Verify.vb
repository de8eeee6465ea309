' Verifies a database's data dictionary and, on request, optimizes it, then turns the outcome into
' a text report. DtbVerify calls DtbVerifyDo, which first runs the checks in DtbVerifyDoDo
' (relations, sparsity groups, cubes). When optimizing, it then processes cubes one by one and
' rebuilds entity indexes, deletes cubes with a zero dimension, closes the dictionary and builds a
' report. That report's first line is a two-character status code, and each later line starts with
' a one-character marker that DtbVerify turns into a section heading. Module fields such as
' FullVrb, FullErr and jarrOk carry state between DtbVerifyDo and the helpers it calls during the
' cube pass.
Option Compare Text
Option Strict Off
Option Explicit On

Imports COMMON_TYPES_NET
Imports COMMON_TYPES_NET.Z_Common

Module BEng_Verify

    ' ***********************************************************************
    ' *** Check/Optimize DB
    ' ***********************************************************************
    Private FULLrunning As Short
    ''' <summary>
    ''' Read after each cube is optimized; any nonzero value sends DtbVerifyDo to its "process not
    ''' completed" report and skips the rest of the pass.
    ''' </summary>
    Private FullErr As Short
    ''' <summary>
    ''' Sized in DtbVerifyDo to the cube count and indexed from 1; an entry is set True as the cube
    ''' loop passes it, so a cube already marked is not optimized again.
    ''' </summary>
    Private FullVrb() As Short
    ''' <summary>
    ''' Handed to aFullJarrSetNor for each optimized cube and released once the entity indexes have
    ''' been rebuilt.
    ''' </summary>
    Private jarrOk() As Byte
    Private eidx As Integer
    Private iDDe As Short
    Private Sidx As Integer

    Private ListCodPtr() As Integer
    Private ListDesPtr() As Integer
    Private IdxMax As Integer
    Private IdxMin As Integer
    Private ItemNo As Integer
    Private RecByte() As Byte
    Private FileNameCod As String
    Private FileNumCod As Short
    Private FileNameDes As String
    Private FileNumDes As Short
    Private FileNameStt As String
    Private FileNumStt As Short
    Private FileNameXc As String
    Private FileNameXd As String

    ''' <summary>
    ''' Returns the display report: nothing when the database name is blank, a fallback message when
    ''' DtbVerifyDo returns an empty string, and otherwise the marked report lines grouped under
    ''' headings.
    ''' </summary>
    Public Function DtbVerify(ByVal oStm As oStmType, ByVal DoOptimize As Boolean) As String

        On Error Resume Next

        Dim wStr As String = String.Empty
        Dim strArr() As String
        Dim n As Long

        If Trim(oStm.oDtb.DbNam) = String.Empty Then
            Exit Function
        End If

        ProgressGeneric(oStm, 1, "DbVerify Started <" & oStm.oDtb.DbNam & ">")

        ' One flag per marker, so each heading is written once even when many lines carry the same
        ' marker.
        Dim I As Boolean, C As Boolean, R As Boolean, M As Boolean, S As Boolean, P As Boolean

        Dim wRet As String = DtbVerifyDo(oStm, DoOptimize)
        ProgressGeneric(oStm, 100, "DbVerify Completed <" & oStm.oDtb.DbNam & ">")

        ' An empty result comes back when DtbVerifyDo produced no report.
        If wRet <> String.Empty Then
            ' The loop below starts at index 2, so entries before it, including the status code
            ' line, are not listed.
            ParseCommands(strArr, wRet, True, False)

            If UBound(strArr) > 1 Then

                For n = 2 To UBound(strArr)
                    ' Only the "@" heading is written without a leading line break, so a report
                    ' whose first marked line uses another marker starts with an empty line.
                    If Left(Trim(strArr(n)), 1) = "@" And Not I Then
                        wStr &= "....Repaired Entities"
                        I = True
                    End If
                    If Left(Trim(strArr(n)), 1) = "#" And Not C Then
                        wStr &= vbCrLf & "....Optimized Info"
                        C = True
                    End If
                    If Left(Trim(strArr(n)), 1) = "^" And Not R Then
                        wStr &= vbCrLf & "....WARNING! Corrupted Relations Found"
                        R = True
                    End If
                    ' "^" and "$" each have their own flag, so each adds its own heading.
                    If Left(Trim(strArr(n)), 1) = "$" And Not P Then
                        wStr &= vbCrLf & "....Repaired Relations"
                        P = True
                    End If
                    If Left(Trim(strArr(n)), 1) = "%" And Not M Then
                        wStr &= vbCrLf & "....Repaired InfoCubes"
                        M = True
                    End If
                    If Left(Trim(strArr(n)), 1) = "*" And Not S Then
                        wStr &= vbCrLf & "....WARNING! Corrupted Sparse Structures"
                        S = True
                    End If
                    ' Every line is added with its marker removed: "$Cust / Region" becomes "Cust
                    ' / Region" under "....Repaired Relations".
                    wStr &= vbCrLf & Mid(Trim(strArr(n)), 2)
                Next n
            Else
                If Trim(wStr) <> String.Empty Then wStr &= wStr
            End If
        Else
            wStr &= Means(" Unable to optimize DB ") & " < " & oStm.oDtb.DbNam & " > "
        End If

        DtbVerify = wStr

    End Function

    ''' <summary>
    ''' Returns the report whose first line is a status code: "KO" on failure, "__" when neither
    ''' checks nor optimization produced text, "M_" for check messages only, "D_" for optimization
    ''' text only and "DM" for both.
    ''' </summary>
    Private Function DtbVerifyDo(ByVal oStm As oStmType, ByVal DoOptimize As Boolean) As String
        ' ***********************************************************************
        ' *** Check/Optimize DB
        ' ***********************************************************************

        On Error Resume Next

        Dim wErr As String
        ' wErr collects the check messages and is extended below with any cubes this function
        ' deletes.
        Dim wRet As Boolean = DtbVerifyDoDo(oStm, wErr, DoOptimize)

        Dim wDDv As Short
        Dim wDDe As Short

        ' On failure the work is skipped and the corrupted-database report is built and logged;
        ' the dictionary is not reset, ExitSub closes it.
        If Not wRet Then GoTo ReportSub

        ' Cleared here so the report step can tell whether the cube pass appended any text.
        DtbVerifyDo = String.Empty

        If DoOptimize Then

            ProgressGeneric(oStm, 40, "DbOptimize Sparsity <" & oStm.oDtb.DbNam & ">")

            ' Under Option Strict Off, True is stored as -1 in this Short; ExitSub sets it back to
            ' 0.
            FULLrunning = True

            ' The cubes are counted by whether they belong to a sparsity group (CNJ not 0), and
            ' the no-group count decides whether the per-cube loop runs.
            Dim DDvNrCNJ As Short = 0
            Dim DDvNrNOCNJ As Short = 0

            For wDDv = 1 To oStm.oDtb.DDvNr
                If oStm.oDtb.DDv(wDDv).CNJ = 0 Then
                    DDvNrNOCNJ += 1
                Else
                    DDvNrCNJ += 1
                End If
            Next wDDv

            ' Dir$ is checked first because Kill raises an error when no file matches the pattern;
            ' leftover .__2 and .__3 files are removed before the cube pass and again after it.
            If Trim(Dir$(oStm.oDtb.pathDbNam & "*.__2")) <> String.Empty Then Kill(oStm.oDtb.pathDbNam & "*.__2")
            If Trim(Dir$(oStm.oDtb.pathDbNam & "*.__3")) <> String.Empty Then Kill(oStm.oDtb.pathDbNam & "*.__3")

            ' ReDim gives indices 0 to DDvNr, all False, before aFullEnts runs.
            ReDim FullVrb(oStm.oDtb.DDvNr)
            aFullEnts(oStm)

            ProgressGeneric(oStm, 60, "DbOptimize Cubes <" & oStm.oDtb.DbNam & ">")

            If DDvNrNOCNJ > 0 Then

                For wDDv = 1 To oStm.oDtb.DDvNr
                    ' Only cubes outside any sparsity group, not yet marked in FullVrb and with
                    ' typ below 10 are optimized; FullVrb is a Short, so Not gives a true value
                    ' only for 0.
                    If oStm.oDtb.DDv(wDDv).CNJ = 0 And Not FullVrb(wDDv) And oStm.oDtb.DDv(wDDv).typ < 10 Then
                        ' Progress climbs a quarter point per cube from 60 and is capped at 96:
                        ' cube 5 gives 61.25, which CByte rounds to 61, and cube 200 gives 110,
                        ' which is capped at 96.
                        ProgressGeneric(oStm, CByte(Math.Min(96, 60 + wDDv / 4)), "DbOptimize Cubes <" & oStm.oDtb.DDv(wDDv).est & ">")
                        aFullJarrSetNor(oStm, wDDv, jarrOk)
                        DtbVerifyDo &= DtbVerifyFullVrb(oStm, wDDv)
                        If FullErr <> 0 Then GoTo Error_Renamed
                    End If
                    ' Set for every cube the loop passes, whether or not it was optimized.
                    FullVrb(wDDv) = True
                Next wDDv

            End If

            If Trim(Dir$(oStm.oDtb.pathDbNam & "*.__2")) <> String.Empty Then Kill(oStm.oDtb.pathDbNam & "*.__2")
            If Trim(Dir$(oStm.oDtb.pathDbNam & "*.__3")) <> String.Empty Then Kill(oStm.oDtb.pathDbNam & "*.__3")

            ' Entity indexes are rebuilt only after the cube pass and the file cleanup.
            For wDDe = 1 To oStm.oDtb.DDeNr
                ENTindex(oStm, wDDe)
            Next wDDe

            jarrOk = Nothing

            ResetDDeDirty(oStm, 0)

        End If

        ' Runs whether or not optimization was requested, and deletes any cube whose dimension
        ' list holds a 0; Exit For deletes each cube at most once and records it with a "%" line
        ' in wErr.
        For wDDv = 1 To oStm.oDtb.DDvNr

            For wDDe = 1 To oStm.oDtb.DDv(wDDv).Dims.nrd
                If Math.Abs(oStm.oDtb.DDv(wDDv).Dims.dms(wDDe)) = 0 Then
                    Dim w_DDr As New RecordDDv
                    w_DDr.nam = oStm.oDtb.DDv(wDDv).nam
                    w_DDr.ver = oStm.oDtb.DDv(wDDv).ver

                    BeMaintain_DDv(oStm, "delete", w_DDr, False, False)

                    wErr &= "%Deleted InfoCube: " & Trim(oStm.oDtb.DDv(wDDv).est) & " [Ver." & oStm.oDtb.DDv(wDDv).ver & "]" & vbCrLf

                    Exit For
                End If
            Next wDDe

        Next wDDv

        ' The same closes repeat at ExitSub, so the failure paths also close the dictionary;
        ' errors from closing twice are ignored under On Error Resume Next.
        DD_Reset(oStm, False, True, False, False, False, Nothing)
        DD_Close(oStm, False, True)

        oStm.oDtb.BeXmlDDClose(True)

ReportSub:
        ' For example, a check message with optimization requested and no cube-pass text gives
        ' "M_", the message lines, then "#[None]".
        If Not wRet Then
            DtbVerifyDo = "KO" & vbCrLf _
                        & "WARNING! Database Corrupted" & vbCrLf _
                        & "Database Backup Copy must be Restored" & vbCrLf
        Else
            If DtbVerifyDo = String.Empty Then
                If Trim(wErr) = String.Empty Then
                    DtbVerifyDo = "__" & vbCrLf & "@[None]" & vbCrLf
                    If DoOptimize Then DtbVerifyDo &= "#[None]" & vbCrLf
                Else
                    DtbVerifyDo = "M_" & vbCrLf & wErr
                    If DoOptimize Then DtbVerifyDo &= "#[None]" & vbCrLf
                End If
            Else
                If Trim(wErr) = String.Empty Then
                    DtbVerifyDo = "D_" & vbCrLf & "@[None]" & vbCrLf & DtbVerifyDo
                Else
                    DtbVerifyDo = "DM" & vbCrLf & wErr & DtbVerifyDo
                End If
            End If
        End If
        ' Reached only through ReportSub, so the FullErr path that goes to Error_Renamed writes no
        ' log entry.
        DtbLogSet(oStm, "DB", "DB Check/Optimize" & wErr, Not wRet, "", "", 0, 0, 0, 0, "", "")

        GoTo ExitSub

Error_Renamed:
        ' Reached only when FullErr is nonzero after a cube is optimized.
        DtbVerifyDo = "KO" & vbCrLf _
                      & "Process has NOT been Completed Properly" & vbCrLf _
                      & "Database Backup Copy must be Restored" & vbCrLf

ExitSub:
        On Error Resume Next
        DD_Close(oStm, False, True)
        oStm.oDtb.BeXmlDDClose(True)

        ' Cleared on every path, because both the report and the error branches reach ExitSub.
        FULLrunning = 0

        BDB_Close(oStm)

        oStm.dummyStr = String.Empty

    End Function

    ''' <summary>
    ''' Checks the database part by part: entities, relations, sparsities, sparsity groups and
    ''' cubes. Each finding is appended to wErr as a line with its section marker. Returns False
    ''' when a check fails or cannot be completed.
    ''' </summary>
    Private Function DtbVerifyDoDo(ByVal oStm As oStmType, ByRef wErr As String, ByVal DoOptimize As Boolean) As Boolean
        ' Each check can clear CheckIfOK through ByRef, and the next check runs only while it
        ' stays True.
        Dim CheckIfOK As Boolean = True
        Dim DoVer As Boolean = False
        Try
            For wDDe As Short = 1 To oStm.oDtb.DDeNr
                Verify_DDe(oStm, wDDe)
            Next wDDe
            ' Appends "^" lines for conflicting relations and "$" lines for repaired ones to wErr.
            Verify_DDr(oStm, wErr)
            ' Verify_DDr leaves its lines without the last line break.
            If wErr <> String.Empty AndAlso Not wErr.EndsWith(vbCrLf) Then wErr &= vbCrLf
            Verify_DDj(oStm, CheckIfOK, wErr)
            If Not CheckIfOK Then Return False
            Verify_DDvSparsity(oStm, CheckIfOK, wErr, DoVer)
            If Not CheckIfOK Then Return False
            Verify_DDv(oStm, CheckIfOK, wErr, DoVer)
            Return CheckIfOK
        Catch ex As Exception
            ' Any exception counts as a failed check, so DtbVerifyDo writes the corrupted-database
            ' report.
            Return False
        End Try
    End Function

    Private Function DtbVerifyFullVrb(ByVal oStm As oStmType, ByRef wDDv As Short) As String

    End Function

    ''' <summary>
    ''' Scans relations twice: first for pairs that conflict, then for relations that BMaintainRel
    ''' repairs. Afterwards it sets the header's relation status to 1 once.
    ''' </summary>
    Private Sub Verify_DDr(ByVal oStm As oStmType, Optional ByRef MntMessage As String = "")

        Dim n As String

        On Error GoTo ErrorHandler

        Dim I As Integer
        Dim j As Integer
        Dim wDDr As Short
        Dim wDDrr As Short
        Dim wDDe_le As Short
        Dim wDDe_ri As Short
        Dim wDDri As Short
        Dim wcheck As Boolean

        ' Each relation is compared only with later ones: relations 3 and 7 with the same idxl and
        ' offs but different idxm produce one "^" line, which names relation 7's two entities
        ' through EntTbl.
        For wDDr = 1 To oStm.oDtb.DDrNr - 1
            I = oStm.oDtb.DDr(wDDr).idxl
            j = oStm.oDtb.DDr(wDDr).idxm
            wDDri = oStm.oDtb.DDr(wDDr).offs
            If I > 0 And j > 0 And wDDri > 0 Then
                For wDDrr = wDDr + 1 To oStm.oDtb.DDrNr
                    If oStm.oDtb.DDr(wDDrr).idxl = I And oStm.oDtb.DDr(wDDrr).idxm <> j And oStm.oDtb.DDr(wDDrr).offs = wDDri Then
                        wDDe_le = oStm.oDtb.EntTbl(oStm.oDtb.DDr(wDDrr).idxl)
                        wDDe_ri = oStm.oDtb.EntTbl(oStm.oDtb.DDr(wDDrr).idxm)
                        n &= "^" & Trim(oStm.oDtb.DDe(wDDe_le).est) & " / " & Trim(oStm.oDtb.DDe(wDDe_ri).est) & vbCrLf
                    End If
                Next wDDrr
            End If
        Next wDDr

        For wDDr = 1 To oStm.oDtb.DDrNr
            wDDe_le = oStm.oDtb.EntTbl(oStm.oDtb.DDr(wDDr).idxl)
            wDDe_ri = oStm.oDtb.EntTbl(oStm.oDtb.DDr(wDDr).idxm)
            wDDri = oStm.oDtb.DDr(wDDr).offs
            ' Relations whose mapped entities or offset are not positive are skipped.
            If wDDe_le > 0 And wDDe_ri > 0 And wDDri > 0 Then
                wcheck = False
                ' BMaintainRel sets wcheck when it changed the relation, and only then is a "$"
                ' line recorded.
                oStm.oDtb.ENT(wDDe_le).BMaintainRel(oStm, wDDri, wDDe_ri, wcheck)
                If wcheck Then
                    n &= "$" & Trim(oStm.oDtb.DDe(wDDe_le).est) & " / " & Trim(oStm.oDtb.DDe(wDDe_ri).est) & vbCrLf
                End If
            End If
        Next wDDr

        If Trim(n) <> String.Empty Then MntMessage &= Trim(n)

        ' BDB_SwitchRW comes before the status change so the serialized header can be written.
        If oStm.oDtb.BeXmlHDR.RelsStatus = 0 Then
            BDB_SwitchRW(oStm)
            oStm.oDtb.BeXmlHDR.RelsStatus = 1
            oStm.oDtb.BeDDheaderSerialize()
        End If

        Exit Sub

' An error logs event 30014 and ends the scan; lines gathered before the error are lost when it
' happens before they are appended.
ErrorHandler:
        oStm.oDtb.BeXmlHDRstory.AddNewEvent(oStm, True, "30014", "RelationshipsMaintain", "Mnt_DDr", "DataDictionary", "Generic Error")

    End Sub

    Private Sub Verify_DDj(ByVal oStm As oStmType, ByRef CheckIfOK As Boolean, ByRef MntMessage As String)

    End Sub

    ''' <summary>
    ''' For each cube with tenMode at most 0 and at least one loaded record, runs up to three checks
    ''' in turn: file length, a zero entry in the record order and duplicate keys. Once one check
    ''' fails, it deletes the cube's .bm? files, reports "%" and skips the later checks.
    ''' </summary>
    Private Sub Verify_DDv(ByVal oStm As oStmType, ByRef CheckIfOK As Boolean, ByRef MntMessage As String, ByRef DoVer As Boolean)

        Dim wDDv As Short
        Dim I As Integer
        Dim k As Integer
        Dim IdxMax As Integer
        Dim wCheckOrder As Boolean
        Dim wCheckNUM As Boolean
        Dim wDDi As String
        Dim Cstp() As Integer
        Dim Csth() As Decimal
        Dim Cstn() As Double
        Dim Crdo() As Integer

        CheckIfOK = True

        For wDDv = 1 To oStm.oDtb.DDvNr

            wCheckOrder = False
            If oStm.oDtb.DDv(wDDv).tenMode <= 0 Then

                If oStm.oDtb.DDv(wDDv).EngineBit = BoardSharedStructures.EngineBit.NUMdouble Then
                    wCheckNUM = True
                Else
                    wCheckNUM = False
                End If

                oStm.oDtb.DDv(wDDv).BAR5Load(oStm, False)

                IdxMax = oStm.oDtb.DDv(wDDv).GetNrRec(0, 0)

                If IdxMax > 0 Then

                    ' k is the per-record length from h_REC_LEN that the .bm5 size is measured
                    ' against.
                    k = oStm.oDtb.h_REC_LEN(wDDv)

                    ' Each record of the .bm5 holds a page bitmap of k bytes besides its key and
                    ' values, so the file must be at least the record count times k long: 490
                    ' bytes at 40 per record for 13 records fails.
                    If FileLen(oStm.oDtb.pathDbNam & oStm.oDtb.DDv(wDDv).tbl & ".bm5") < CLng(IdxMax) * k Then
                        wCheckOrder = True
                        ' The "?" wildcard matches every cube file with a three-letter extension
                        ' starting with "bm", so all of them are deleted together; when none
                        ' exist, nothing is reported.
                        wDDi = oStm.oDtb.pathDbNam & oStm.oDtb.DDv(wDDv).tbl & ".bm?"
                        If Dir$(wDDi) <> String.Empty Then
                            Kill(wDDi)
                            DoVer = True
                            MntMessage &= "%" & Trim(oStm.oDtb.DDv(wDDv).est) & " / ver." & oStm.oDtb.DDv(wDDv).ver & " [Cleared]" & vbCrLf
                        End If
                    End If

                    If Not wCheckOrder Then
                        ' The loaded records' keys, from 1: the page in Cstp, the cell key in Csth
                        ' for NUMdouble cubes and in Cstn otherwise. Crdo lists the records in key order.
                        ReDim Cstp(IdxMax), Csth(IdxMax), Cstn(IdxMax)
                        For I = 1 To IdxMax
                            If wCheckNUM Then
                                Cstp(I) = oStm.oDtb.DDv(wDDv).BAR5128.Keys()(I - 1).First
                                Csth(I) = oStm.oDtb.DDv(wDDv).BAR5128.Keys()(I - 1).Second
                            Else
                                Cstp(I) = oStm.oDtb.DDv(wDDv).BAR5064.Keys()(I - 1).First
                                Cstn(I) = oStm.oDtb.DDv(wDDv).BAR5064.Keys()(I - 1).Second
                            End If
                        Next I
                        Crdo = {0}.Concat(Enumerable.Range(1, IdxMax).OrderBy(Function(r) Cstp(r)).ThenBy(Function(r) Csth(r)).ThenBy(Function(r) Cstn(r))).ToArray
                        For I = 1 To IdxMax
                            If Crdo(I) = 0 Then
                                wCheckOrder = True
                                wDDi = oStm.oDtb.pathDbNam & oStm.oDtb.DDv(wDDv).tbl & ".bm?"
                                If Dir$(wDDi) = String.Empty Then Exit For
                                Kill(wDDi)
                                DoVer = True
                                MntMessage &= "%" & Trim(oStm.oDtb.DDv(wDDv).est) & " / ver." & oStm.oDtb.DDv(wDDv).ver & " [Cleared]" & vbCrLf
                                Exit For
                            End If
                        Next I
                    End If

                    If Not wCheckOrder Then
                        ' Since Crdo is sorted ascending, this test fails only for two records
                        ' with equal page and equal key: pages 3 and 3 with keys 10 and 10 clear
                        ' the cube, while keys 10 and 11 pass.
                        For I = 2 To IdxMax
                            If Cstp(Crdo(I)) <= Cstp(Crdo(I - 1)) Then
                                If wCheckNUM Then
                                    If Cstp(Crdo(I)) = Cstp(Crdo(I - 1)) And Csth(Crdo(I)) > Csth(Crdo(I - 1)) Then Continue For
                                Else
                                    If Cstp(Crdo(I)) = Cstp(Crdo(I - 1)) And Cstn(Crdo(I)) > Cstn(Crdo(I - 1)) Then Continue For
                                End If
                                wCheckOrder = True
                                wDDi = oStm.oDtb.pathDbNam & oStm.oDtb.DDv(wDDv).tbl & ".bm?"
                                If Dir$(wDDi) = String.Empty Then Exit For
                                Kill(wDDi)
                                DoVer = True
                                MntMessage &= "%" & Trim(oStm.oDtb.DDv(wDDv).est) & " / ver." & oStm.oDtb.DDv(wDDv).ver & " [Cleared]" & vbCrLf
                                Exit For
                            End If
                        Next I
                    End If

                End If

                If Not CheckIfOK Then Exit Sub

            End If

        Next wDDv

    End Sub

    ''' <summary>
    ''' Any sparsity group whose cubes do not share the same sparse dimensions is cleared. Each
    ''' member cube loses all its versions' files and is merged back with its dimensions reordered,
    ''' and the group itself is deleted.
    ''' </summary>
    Private Sub Verify_DDvSparsity(ByVal oStm As oStmType, ByRef CheckIfOK As Boolean, ByRef MntMessage As String, ByRef DoVer As Boolean)

        Dim wDDj As Short
        Dim wDDv As Short
        Dim wDDvrX As Short
        Dim i As Short
        Dim wHOLDdms As String
        Dim wDMSdms As String
        Dim wDDriX As Short
        Dim wCheckSpars As Boolean
        Dim wDDvsparse As New RecordDDv
        Dim wDDi As String
        Dim wDmsNr As Short

        CheckIfOK = True

        For wDDj = 1 To oStm.oDtb.DDjNr

            wCheckSpars = False

            For wDDv = 1 To oStm.oDtb.DDvNr

                If oStm.oDtb.DDv(wDDv).CNJ = wDDj Then

                    wHOLDdms = String.Empty
                    ' The signature lists each sparse dimension's dmh as five digits in slot
                    ' order, so sparse dimensions 12 and 7 give "0001200007".
                    For i = 1 To 32
                        If oStm.oDtb.DDv(wDDv).Dims.isj(i) Then
                            wHOLDdms &= Format(oStm.oDtb.DDv(wDDv).Dims.dmh(i), "00000")
                        End If
                    Next i

                    ' Each later cube of the group is compared with the first member's signature;
                    ' one mismatch marks the group for clearing.
                    For wDDvrX = wDDv + 1 To oStm.oDtb.DDvNr

                        If oStm.oDtb.DDv(wDDvrX).CNJ = wDDj Then

                            wDMSdms = String.Empty
                            For i = 1 To 32
                                If oStm.oDtb.DDv(wDDvrX).Dims.isj(i) Then
                                    wDMSdms &= Format(oStm.oDtb.DDv(wDDvrX).Dims.dmh(i), "00000")
                                End If
                            Next i

                            If wDMSdms <> wHOLDdms Then wCheckSpars = True

                        End If

                        If wCheckSpars Then Exit For

                    Next wDDvrX

                    ' Only the first member of the group builds the signature that the others are
                    ' compared with.
                    Exit For

                End If

                If wCheckSpars Then Exit For

            Next wDDv

            If wCheckSpars Then

                For wDDv = 1 To oStm.oDtb.DDvNr
                    If oStm.oDtb.DDv(wDDv).CNJ = wDDj Then

                        ' The name pattern with "*" deletes the files of every version of the
                        ' cube.
                        wDDi = oStm.oDtb.pathDbNam & oStm.oDtb.DDv(wDDv).nam & "*.bm?"

                        If Dir$(wDDi) <> String.Empty Then
                            Kill(wDDi)
                            DoVer = True
                            MntMessage &= "%" & Trim(oStm.oDtb.DDv(wDDv).est) & " [All Versions Cleared]" & vbCrLf
                        End If

                        With wDDvsparse
                            .nam = oStm.oDtb.DDv(wDDv).nam
                            .ver = oStm.oDtb.DDv(wDDv).ver
                            .typ = oStm.oDtb.DDv(wDDv).typ
                            .nrd = oStm.oDtb.DDv(wDDv).Dims.nrd
                            .MXC = oStm.oDtb.DDv(wDDv).MXC
                            .hidden = oStm.oDtb.DDv(wDDv).hidden
                            .StrLen = oStm.oDtb.DDv(wDDv).StrLen
                            ' wDDvsparse is reused for each cube, so dms is cleared here while
                            ' every other field is overwritten.
                            Array.Clear(.dms, 0, .dms.Length)
                            wDmsNr = 0
                            ' Dimensions are placed in DspEnt order with their signs kept: with
                            ' DspEnt idx order 4, 9, 2 and dimensions (2, -9), dms becomes (-9,
                            ' 2). A dimension missing from DspEnt is left out of dms, while nrd
                            ' keeps the original count.
                            For wDDvrX = 1 To oStm.oDtb.DspEntNr
                                For wDDriX = 1 To .nrd
                                    If Math.Abs(oStm.oDtb.DDv(wDDv).Dims.dms(wDDriX)) = oStm.oDtb.DspEnt(wDDvrX).idx Then
                                        wDmsNr += 1
                                        If oStm.oDtb.DDv(wDDv).Dims.dms(wDDriX) > 0 Then
                                            .dms(wDmsNr - 1) = oStm.oDtb.DspEnt(wDDvrX).idx
                                        Else
                                            .dms(wDmsNr - 1) = -oStm.oDtb.DspEnt(wDDvrX).idx
                                        End If
                                    End If
                                Next wDDriX
                            Next wDDvrX
                            .prot = oStm.oDtb.DDv(wDDv).prot
                            .est = Trim(oStm.oDtb.DDv(wDDv).est)
                            .Group = oStm.oDtb.DDv(wDDv).Group
                        End With

                        BeMaintain_DDv(oStm, "merge", wDDvsparse, False, False)
                    End If
                Next wDDv

                ' The group is deleted only after all its cubes have been merged without it.
                DTBdltCNJ(oStm, oStm.oDtb.DDj(wDDj).idx, oStm.oDtb.DDj(wDDj).nam, 0)

                DoVer = True
                ' The group index is padded to three digits, so index 5 reports "S005".
                MntMessage &= "*Sparsity [S" & Format$(oStm.oDtb.DDj(wDDj).idx, "000") & "] Cleared" & vbCrLf

            End If

        Next wDDj

    End Sub

    Private Sub Verify_DDe(ByVal oStm As oStmType, ByRef wDDe As Short)
    End Sub

End Module
