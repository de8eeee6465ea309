' Fills the forecast part of each layout value series by extrapolating a data block's history. It
' also builds a text summary of the master records related to one entity item. Frcst_Do works out
' whether time runs down the rows or across the columns, stores that in oStm.oLay.WintOn, and
' collects each qualifying block's value positions into an index list. It then finds the first
' position to forecast and hands each series to the Arima, Winters or IdsiARX routine, plus
' Frcst_Do_TSeries when oStm.BtsL is set. Those routines write results straight back into
' oStm.oLay.ValuesN or, for per-map runs, into oStm.SessionDTB.oJob.BERs, whose column index is
' the layout column minus 2. Frcst_Values_Clear relies on the WintOn value left by Frcst_Do and
' afterwards zeroes values of items that fail the selection status query.
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports System.Math
Imports System
Imports TB = System.Text.Encoding
Imports System.Text
Imports BoardSharedStructures
Imports BoardAdapters.XML_DataAdapter
Imports FarPoint.Win.Spread


Imports System.Runtime.InteropServices.Marshal

Imports Microsoft.AnalysisServices.AdomdClient


Imports FarPoint.Win.Spread.Model


Imports ValetSharedStructures

Imports System.Xml.Linq
Imports System.Linq

Module Lay_Fct

    '	$Revision: 48 $
    '	$Date: 7-10-09 19:56 $
    '	$Modtime: 2-10-09 18:18 $

    Public Function GetCurPeriodIdx(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal wDDe As Short) As Integer
        ' Returns the position that SelectModule.XelPeriods yields for time entity wDDe: the
        ' function's own return variable is passed as the last argument, and any error is ignored,
        ' so the result stays 0 when the call fails.
        On Error Resume Next


        GetCurPeriodIdx = 0

        ' The selector string is a minus sign, wDDe as two digits and a trailing 1; for wDDe = 3
        ' it is "-031". Whatever the last argument holds after the call becomes the result.
        Call SelectModule.XelPeriods(oStm, "-" & wDDe.ToString("00") & "1", True, GetCurPeriodIdx)


    End Function

    ''' <summary>
    ''' Acts only when oStm.oLay.WintOn is 1 or 2, as set by Frcst_Do. With wFase = 2 it only flags
    ''' rows (RowOk = 0); with any other wFase it zeroes ValuesN cells. The test is
    ''' SelectModule.SelStatusQuery returning False for an entity type and item index, and True
    ''' leaves the cells as they are. wFase is ByRef but is only read.
    ''' </summary>
    Public Sub Frcst_Values_Clear(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wFase As Short)

        Dim iCol As Integer
        Dim iRow As Integer
        Dim i As Short
        Dim wDDe As Short
        Dim pRow As Integer
        Dim wRows As Integer

        ' With no entities down only value row 2 is scanned (wRows = 3 and the loops run 2 to
        ' wRows - 1); otherwise rows 2 to ValuesRN - 1 are scanned.
        If oStm.oLay.EntsDwnNr = 0 Then
            wRows = 3
        Else
            wRows = oStm.oLay.ValuesRN
        End If


        ' Phase 2 works only on the row layout (WintOn = 1) and marks rows instead of clearing
        ' values.
        If wFase = 2 Then
            If oStm.oLay.WintOn = 1 Then
                For iRow = 2 To wRows - 1
                    ' wDDe is reset for each row, so a row with Vrow <= 0 or rife = 0 is skipped.
                    wDDe = 0
                    pRow = oStm.oLay.ValuesROW(iRow).Vrow
                    If pRow > 0 Then
                        i = Abs(oStm.oLay.ValuesROW(iRow).rife)
                        ' A negative rife packs two indexes. With i = |rife|, the entity position
                        ' is (i Mod 1000) \ 10 and the NED index is i \ 1000; for rife = -12345
                        ' this gives entity 34 and NED slot 12.
                        If oStm.oLay.ValuesROW(iRow).rife < 0 Then
                            wDDe = i Mod 1000
                            wDDe = wDDe \ 10
                            i = i \ 1000
                        Else
                            ' A positive rife is used directly as the NED index and is paired with
                            ' the innermost down entity.
                            If oStm.oLay.ValuesROW(iRow).rife > 0 Then
                                'Inside case of entities down
                                wDDe = oStm.oLay.EntsDwnNr
                            End If
                        End If
                    End If
                    If wDDe > 0 Then
                        ' The entity's DDe and the absolute NED idx form the query key; a zero on
                        ' either side skips the query and leaves RowOk untouched.
                        Dim oDDe As Short = oStm.oLay.Ents(wDDe).DDe
                        Dim oIdx As Short = Abs(oStm.oLay.NED(i).idx)
                        ''optimization fast check for null values
                        If oDDe > 0 And oIdx > 0 Then
                            If SelectModule.SelStatusQuery(oStm, oDDe, oIdx) = False Then
                                oStm.oLay.ValuesROW(iRow).RowOk = 0
                            End If
                        End If
                    End If
                Next iRow
            End If
        Else
            ' Other phases, rows layout: the entity type is taken once from the innermost down
            ' entity. A row whose item fails the query has every value column from 2 to ValuesCN
            ' set to 0.
            If oStm.oLay.WintOn = 1 Then
                wDDe = oStm.oLay.EntsDwnNr
                Dim oDDe As Short = oStm.oLay.Ents(wDDe).DDe
                For iRow = 2 To wRows - 1
                    ' Only rows with a positive rife are items of that entity; rows with a
                    ' negative or zero rife are left alone here.
                    If oStm.oLay.ValuesROW(iRow).rife > 0 Then
                        pRow = oStm.oLay.ValuesROW(iRow).Vrow
                        If pRow > 0 Then
                            i = Abs(oStm.oLay.ValuesROW(iRow).rife)
                            ' Two lookups: rife gives the NED slot, and that slot's absolute idx
                            ' is the item index passed to the query.
                            i = Abs(oStm.oLay.NED(i).idx)
                            If SelectModule.SelStatusQuery(oStm, oDDe, i) = False Then
                                For iCol = 2 To oStm.oLay.ValuesCN
                                    oStm.oLay.ValuesN(pRow, iCol) = 0.0
                                Next iCol
                            End If
                        End If
                    End If
                Next iRow
            Else
                ' Columns layout: only blocks of tipo 1 are checked, one V column at a time, using
                ' the DDe and eidx stored on the column. A failing column is zeroed down all value
                ' rows 2 to wRows - 1 that map to a Vrow.
                If oStm.oLay.WintOn = 2 Then
                    For i = 1 To oStm.oLay.BlockNr
                        If oStm.oLay.Block(i).tipo = 1 Then
                            For iCol = oStm.oLay.Block(i).Bini + 1 To oStm.oLay.Block(i).Bend
                                If oStm.oLay.ValuesCOL(iCol).LTVG = "V" Then
                                    Dim oDDe As Short = oStm.oLay.ValuesCOL(iCol).DDe
                                    Dim oIdx As Short = oStm.oLay.ValuesCOL(iCol).eidx
                                    ''optimization turbo check for null values
                                    If oDDe > 0 And oIdx > 0 Then
                                        If SelectModule.SelStatusQuery(oStm, oDDe, oIdx) = False Then
                                            For iRow = 2 To wRows - 1
                                                pRow = oStm.oLay.ValuesROW(iRow).Vrow
                                                If pRow > 0 Then
                                                    oStm.oLay.ValuesN(pRow, iCol) = 0.0
                                                End If
                                            Next iRow
                                        End If
                                    End If
                                End If
                            Next iCol
                        End If
                    Next i
                End If
            End If
        End If


    End Sub

    ''' <summary>
    ''' Entry point for forecasting the blocks whose tipo equals wTipo. tenMode switches to a
    ''' per-map loop over 0 to oStm.oDtb.MAPSnr0, and the job flags in oStm.SessionDTB.oJob decide
    ''' where history is searched. Nothing is computed when wTipo is 0, when no time entity is
    ''' found, or when that entity has no EntTbl entry.
    ''' </summary>
    Public Sub Frcst_Do(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wTipo As Short, ByVal tenMode As Boolean)

        ' Reset first, so WintOn stays 0 unless a time entity is found below; Frcst_Values_Clear
        ' does nothing while it is 0.
        oStm.oLay.WintOn = 0

        Dim FCtOtime As Integer = 0
        Dim FCtype As Short = 0
        ' A time entity is one whose idx is from 1 to 10. The innermost down entity is tried first
        ' (FCtype 1, time on rows); failing that, the last across entity is tried (FCtype 2, time
        ' on columns).
        If oStm.oLay.EntsDwnNr > 0 Then
            FCtOtime = oStm.oLay.Ents(oStm.oLay.EntsDwnNr).idx
        End If
        If FCtOtime > 0 And FCtOtime <= 10 Then
            FCtype = 1
        ElseIf oStm.oLay.EntsDwnNr + oStm.oLay.EntsAcrNr > 0 Then
            FCtOtime = oStm.oLay.Ents(oStm.oLay.EntsDwnNr + oStm.oLay.EntsAcrNr).idx
            If FCtOtime > 0 And FCtOtime <= 10 Then
                FCtype = 2
            End If
        End If

        Dim NOperandi As Integer
        Dim iCol As Integer
        Dim iRow As Integer
        Dim pRow As Integer
        Dim j As Integer

        ' pentUnoZero is the database entity slot of the time entity, and it stays 0 when no time
        ' entity is found.
        Dim pentUnoZero As Integer = 0


        ' FCtOtime is mapped through EntTbl to the database entity slot. Its nrPyear becomes
        ' NOperandi, which every model below uses as the season length.
        If FCtOtime > 0 Then
            If oStm.oDtb.EntTbl(FCtOtime) = 0 Then
                Exit Sub
            End If
            NOperandi = oStm.oDtb.DDe(oStm.oDtb.EntTbl(FCtOtime)).nrPyear
            pentUnoZero = oStm.oDtb.EntTbl(FCtOtime)
        Else
            'ATTENTION added to avoid crash when no values entity 1 exists 20100908
            'Handle the possibility that entity structure do not exist
            'When creating new application 99
        End If

        If FCtype > 0 Then

            ' Published for Frcst_Values_Clear, which branches on 1 (rows) or 2 (columns).
            oStm.oLay.WintOn = FCtype

            ' wTipo is a Short, so comparing it with Nothing tests for 0.
            If wTipo <> Nothing Then
                Dim pPos As Integer = Nothing
                ' Holds the positions left out of the series because their code matches
                ' SingularPeriodMask; Frcst_Do_Winters, on its -1 map path, later fills them with
                ' the mean of their neighbours. For FCtype 1 they are Vrow values, and for FCtype
                ' 2 they are column indexes.
                Dim wSkippedPeriodsHSet As New HashSet(Of Integer)

                'removed from here to see if allocates and deallocates resources on server side.
                Dim dati() As Integer
                With oStm.oLay
                    For iBlock = 1 To .BlockNr
                        ' An error anywhere in a block jumps to NextBlock_Error, which resumes at
                        ' NextBlock. The failing block is abandoned and the loop goes on with the
                        ' next one.
                        On Error GoTo NextBlock_Error
                        ' Only blocks whose tipo matches and whose BlockFunction is 8, 9 or 200
                        ' are forecast.
                        If .Block(iBlock).tipo = wTipo AndAlso (.Block(iBlock).BlockFunction = 8 OrElse .Block(iBlock).BlockFunction = 9 OrElse .Block(iBlock).BlockFunction = 200) Then 'se il tipo coincide
                            ' pPos ends up as the 1-based position in dati of the first value to
                            ' forecast; it stays 0 when no non-zero history is found.
                            pPos = 0
                            ' Cleared for each block because the skipped periods are gathered
                            ' again per block.
                            wSkippedPeriodsHSet.Clear()
                            ' wVals counts the positions stored in dati, starting from 0 for each
                            ' block.
                            Dim wVals As Integer = Nothing
                            If pPos = 0 Then
                                Select Case FCtype

                                    Case 1 'indica_time x entity down (winters)

                                        ' dati maps a 1-based series position to the Vrow holding
                                        ' that period. It is sized for every row and trimmed to
                                        ' wVals afterwards.
                                        ReDim dati(.ValuesRN)
                                        ' When the time entity has a Compliant CustomTimeEntity,
                                        ' each row's code is fetched by setting the session Sidx
                                        ' and calling B_CodeGet. The YearLength characters
                                        ' starting at YearStart0 are replaced by "^^^^", and rows
                                        ' whose masked code equals SingularPeriodMask are left out
                                        ' of dati. With YearStart0 0, YearLength 4 and code
                                        ' "2021X13", the masked code is "^^^^X13".
                                        If oStm.oDtb.DDe(pentUnoZero).CustomTimeEntity.Compliant Then
                                            Dim tYearStart0 As Short = oStm.oDtb.DDe(pentUnoZero).CustomTimeEntity.YearStart0
                                            Dim tYearLength As Short = oStm.oDtb.DDe(pentUnoZero).CustomTimeEntity.YearLength

                                            For iCol = 2 To .ValuesRN
                                                ''START Caso speciale sto
                                                If .ValuesROW(iCol).rife > 0 Then
                                                    oStm.SessionDTB.oEnt(pentUnoZero).Sidx = oStm.oLay.ValuesROW(iCol).sIdx
                                                    Dim auxCstm As String = oStm.oDtb.ENT(pentUnoZero).B_CodeGet(oStm)
                                                    If auxCstm.Substring(0, tYearStart0) & "^^^^" & auxCstm.Substring(tYearStart0 + tYearLength) = oStm.oDtb.DDe(pentUnoZero).CustomTimeEntity.SingularPeriodMask Then
                                                        wSkippedPeriodsHSet.Add(.ValuesROW(iCol).Vrow)
                                                    Else
                                                        wVals = wVals + 1
                                                        dati(wVals) = .ValuesROW(iCol).Vrow
                                                    End If
                                                    ''END Caso speciale sto
                                                End If
                                            Next iCol
                                        Else
                                            ' Without a compliant custom time entity, every row
                                            ' with a positive rife enters dati in row order.
                                            For iCol = 2 To .ValuesRN
                                                If .ValuesROW(iCol).rife > 0 Then
                                                    wVals = wVals + 1
                                                    dati(wVals) = .ValuesROW(iCol).Vrow
                                                End If
                                            Next iCol
                                        End If


                                        ' Trims dati to the positions actually found; when none
                                        ' were found, dati keeps only element 0.
                                        ReDim Preserve dati(wVals)

                                        ' Except for BlockFunction 200, pPos is the position just
                                        ' after the last row (searched bottom up) that has a
                                        ' non-zero value in any V column of the block. For dati =
                                        ' {10, 11, 12, 13} with the last non-zero value on Vrow
                                        ' 12, pPos = 4. If that row was removed by the mask it is
                                        ' absent from dati, and pPos stays 0.
                                        If .Block(iBlock).BlockFunction <> 200 Then  'Caso speciale ARX

                                            'PUNTO A
                                            For iCol = .ValuesRN To 2 Step -1
                                                If .ValuesROW(iCol).rife > 0 Then
                                                    pRow = .ValuesROW(iCol).Vrow
                                                    If pRow > 0 Then
                                                        For iOcc = .Block(iBlock).Bini + 1 To .Block(iBlock).Bend
                                                            If .ValuesCOL(iOcc).LTVG = "V" Then
                                                                If .ValuesN(pRow, iOcc) <> 0.0 Then
                                                                    For k = 1 To wVals
                                                                        If dati(k) = pRow Then
                                                                            pPos = k + 1
                                                                        End If
                                                                    Next
                                                                    ' Only the bottom-most non-zero row counts; the jump
                                                                    ' leaves all the loops at once.
                                                                    GoTo OK_posizione
                                                                End If 'If .ValuesN(pRow, iOcc) <> 0.0 if Then
                                                            End If 'If .ValuesCOL(iOcc).LTVG = "V" Then
                                                        Next iOcc
                                                    End If
                                                End If
                                            Next iCol

                                        End If 'If .Block(iBlock).BlockFunction <> 200 Then 'Caso speciale ARX

                                    Case 2 'indica_time x entity across and time across on top (holt winters)
                                        'Extraction of fixed times to avoid from HW Gamma trend
                                        ReDim dati(.Block(iBlock).Bend - .Block(iBlock).Bini)
                                        ' Here dati maps a series position to a layout column of
                                        ' the block. With a compliant custom time entity, wOo
                                        ' steps past the first column when its code does not end
                                        ' in "01", then checks the column it now points to the
                                        ' same way. The series therefore starts at most two
                                        ' columns after Bini + 1.
                                        Dim wOo As Integer = .Block(iBlock).Bini + 1

                                        If oStm.oDtb.DDe(pentUnoZero).CustomTimeEntity.Compliant Then
                                            Dim tYearStart0 As Short = oStm.oDtb.DDe(pentUnoZero).CustomTimeEntity.YearStart0
                                            Dim tYearLength As Short = oStm.oDtb.DDe(pentUnoZero).CustomTimeEntity.YearLength
                                            oStm.SessionDTB.oEnt(pentUnoZero).Sidx = oStm.oLay.ValuesCOL(wOo).eidx
                                            Dim auxCstm As String = oStm.oDtb.ENT(pentUnoZero).B_CodeGet(oStm)
                                            ' Each code is read by first setting the session Sidx
                                            ' to the column's eidx and then calling B_CodeGet.
                                            If Not auxCstm.EndsWith("01") Then
                                                wOo += 1
                                            End If
                                            oStm.SessionDTB.oEnt(pentUnoZero).Sidx = oStm.oLay.ValuesCOL(wOo).eidx
                                            auxCstm = oStm.oDtb.ENT(pentUnoZero).B_CodeGet(oStm)

                                            If Not auxCstm.EndsWith("01") Then
                                                wOo += 1
                                            End If

                                            ' Columns before wOo, non-V columns and mask-matching
                                            ' columns are left out; the others enter dati in
                                            ' column order.
                                            For kk = wOo To .Block(iBlock).Bend
                                                If .ValuesCOL(kk).LTVG = "V" Then
                                                    oStm.SessionDTB.oEnt(pentUnoZero).Sidx = .ValuesCOL(kk).eidx
                                                    auxCstm = oStm.oDtb.ENT(pentUnoZero).B_CodeGet(oStm)

                                                    If auxCstm.Substring(0, tYearStart0) & "^^^^" & auxCstm.Substring(tYearStart0 + tYearLength) = oStm.oDtb.DDe(pentUnoZero).CustomTimeEntity.SingularPeriodMask Then
                                                        wSkippedPeriodsHSet.Add(kk)
                                                    Else
                                                        wVals = wVals + 1
                                                        dati(wVals) = kk

                                                    End If

                                                End If

                                            Next

                                        Else
                                            ' Without the custom time entity, all V columns from
                                            ' Bini + 1 enter dati and wOo stays at Bini + 1.
                                            For kk = .Block(iBlock).Bini + 1 To .Block(iBlock).Bend
                                                If .ValuesCOL(kk).LTVG = "V" Then
                                                    wVals = wVals + 1
                                                    dati(wVals) = kk
                                                End If
                                            Next kk
                                        End If


                                        'Added case of Idsi Arima


                                        ReDim Preserve dati(wVals)

                                        ' For BlockFunction 200 with no skipped period, pPos stays
                                        ' 0, and Frcst_Do_IdsiARX then works from its own period
                                        ' window.
                                        If .Block(iBlock).BlockFunction = 200 AndAlso wSkippedPeriodsHSet.Count = 0 Then
                                            'for Idsi Arimax default search of 1 Period
                                        ElseIf oStm.SessionDTB.oJob.JOBrunning And oStm.SessionDTB.oJob.JOBcnj > 0 And Not tenMode Then
                                            ' Job running with JOBcnj > 0, not tenMode: columns
                                            ' are scanned right to left down raw rows 1 to
                                            ' ValuesRN of ValuesN, not through Vrow. The first
                                            ' non-zero cell sets pPos to its column's position
                                            ' plus 1.
                                            For iCol = .Block(iBlock).Bend To wOo Step -1

                                                For iRow = 1 To .ValuesRN
                                                    If oStm.oLay.ValuesN(iRow, iCol) <> 0.0 Then
                                                        For k = 1 To wVals
                                                            If dati(k) = iCol Then
                                                                pPos = k + 1
                                                            End If
                                                        Next
                                                        GoTo OK_posizione
                                                    End If
                                                Next iRow
                                            Next iCol
                                        ElseIf oStm.SessionDTB.oJob.JOBrunning And oStm.SessionDTB.oJob.JOBcnj > 0 Then
                                            ' Job running in tenMode: a cell counts when any map 0
                                            ' to MAPSnr0 has a non-zero BERs value at (row, column
                                            ' - 2). pPos is reset to Integer.MaxValue for each row
                                            ' and stays there if the column is not in dati. If no
                                            ' cell qualifies, it is still Integer.MaxValue when
                                            ' the loops end.
                                            For iCol = .Block(iBlock).Bend To wOo Step -1
                                                For iRow = 1 To .ValuesRN
                                                    pPos = Integer.MaxValue
                                                    For iMap As Short = 0 To oStm.oDtb.MAPSnr0 Step 1
                                                        If oStm.SessionDTB.oJob.BERs(iMap)(iRow, iCol - 2) <> 0.0 Then
                                                            For k = 1 To wVals
                                                                If dati(k) = iCol Then
                                                                    pPos = Min(pPos, k + 1)
                                                                End If
                                                            Next
                                                        End If
                                                    Next

                                                    ' A found cell ends the search; Integer.MaxValue
                                                    ' means this row gave no usable position.
                                                    If pPos <> Integer.MaxValue Then
                                                        GoTo OK_posizione
                                                    End If
                                                Next iRow
                                            Next iCol
                                        Else


                                            ' Not in a job, or JOBcnj = 0: V columns are scanned
                                            ' right to left, skipping mask-matched ones, through
                                            ' value rows 2 to ValuesRN with rife >= 0 and their
                                            ' Vrow. The first non-zero cell fixes pPos.
                                            For iCol = .Block(iBlock).Bend To wOo Step -1
                                                If .ValuesCOL(iCol).LTVG = "V" Then
                                                    'Skip Periods
                                                    If Not wSkippedPeriodsHSet.Contains(iCol) Then
                                                        For iRow = 2 To .ValuesRN
                                                            If .ValuesROW(iRow).rife >= 0 Then
                                                                pRow = .ValuesROW(iRow).Vrow
                                                                If pRow > 0 Then
                                                                    If oStm.oLay.ValuesN(pRow, iCol) <> 0.0 Then
                                                                        For k = 1 To wVals
                                                                            If dati(k) = iCol Then
                                                                                pPos = k + 1
                                                                            End If
                                                                        Next
                                                                        GoTo OK_posizione
                                                                    End If
                                                                End If
                                                            End If
                                                        Next iRow
                                                    End If

                                                End If 'If .ValuesCOL(iCol).LTVG = "V" Then
                                            Next iCol
                                        End If


                                    Case 3 'indica_time su time across (?????)

                                End Select 'End of level 1 of code merging

OK_posizione:
                                ' All searches land here, by jump or by falling out of the Select.
                                ' For BlockFunction 200 the only adjustment is IgnoreLastPeriod,
                                ' which moves pPos back one position.
                                If .Block(iBlock).BlockFunction = 200 Then 'Caso speciale ARX
                                    If .Block(iBlock).BlockFunctionAnalytical.IgnoreLastPeriod Then
                                        pPos = pPos - 1
                                    End If
                                Else
                                    ' For other blocks with NoCurPer = 1, or during any job run, a
                                    ' pPos one past the index returned by GetCurPeriodIdx is moved
                                    ' back by one. The block is then skipped when pPos is below
                                    ' NOperandi; with NOperandi = 12, a series whose pPos is 10 is
                                    ' not forecast.
                                    If ((.Block(iBlock).NoCurPer = 1) Or oStm.SessionDTB.oJob.JOBrunning) Then
                                        'Added 20101029 avoids to extend data until the current period rounded to year
                                        'as specified at block configuration
                                        If pPos = GetCurPeriodIdx(oStm, pentUnoZero) + 1 Then
                                            pPos = pPos - 1
                                        End If
                                        If pPos < NOperandi Then
                                            GoTo NextBlock
                                        End If
                                    End If

                                End If 'If .Block(iBlock).BlockFunction = 200 Then 'Caso speciale ARX 


                            End If 'If pPos = 0 Then

                            ' wSerie is indexed like dati, from 1 to wVals; element 0 is not
                            ' filled by the loops below.
                            Dim wSerie(wVals) As Double
                            Select Case FCtype
                                Case 1

                                    ' Rows layout, standard mode: each V column of the block is
                                    ' one series, read through dati's Vrows. j is the position of
                                    ' the first non-zero value, or 0 when the series is all zero.
                                    If ((Not tenMode)) Then
                                        'Standard BeamData+UserData+Formula data mode
                                        For iOcc = .Block(iBlock).Bini + 1 To .Block(iBlock).Bend

                                            If .ValuesCOL(iOcc).LTVG = "V" Then
                                                ''Caso ARX questa if era fuori
                                                j = 0
                                                ' A non-positive dati entry leaves that wSerie slot
                                                ' with its earlier value.
                                                For iRow = 1 To wVals
                                                    If dati(iRow) > 0 Then
                                                        wSerie(iRow) = .ValuesN(dati(iRow), iOcc)
                                                        If j = 0 AndAlso wSerie(iRow) <> 0.0 Then
                                                            j = iRow
                                                        End If
                                                    End If
                                                Next iRow


                                                ' BlockFunction 8 asks the models for the trend
                                                ' only.
                                                Dim wNoHans As Boolean = .Block(iBlock).BlockFunction = 8

                                                ' Model choice when oStm.BtsL is Nothing:
                                                ' BlockFunction 200 goes to Frcst_Do_IdsiARX, and
                                                ' BlockFunction 8 or a span pPos - j + 1 of at most
                                                ' two seasons goes to Frcst_Do_Arima. Longer spans
                                                ' go to Frcst_Do_Winters. With NOperandi = 12 and j
                                                ' = 5, pPos = 28 gives 24 and Arima, while pPos = 30
                                                ' gives 26 and Winters. An all-zero series has j =
                                                ' 0, so the span is pPos + 1.
                                                If oStm.BtsL Is Nothing Then
                                                    'In normal calculation mode we skip IDSI ARX calc
                                                    If .Block(iBlock).BlockFunction = 200 Then
                                                        ' Itime is the time entity of the block's DDv and is
                                                        ' passed to IdsiARX as the observation time; when it
                                                        ' is 0, IdsiARX looks for one among the layout's
                                                        ' entities.
                                                        Dim Itime As Integer = oStm.oDtb.DDv(oStm.oLay.Block(iBlock).DDv).time
                                                        Frcst_Do_IdsiARX(oStm, iBlock, Itime, wSerie, dati, FCtype, iOcc, iBlock, NOperandi, wVals, pPos)
                                                    ElseIf (.Block(iBlock).BlockFunction = 8 OrElse pPos - j + 1 <= NOperandi * 2) Then
                                                        'In case of homoarch vectors arima
                                                        'In case of too adherent signals arima
                                                        Frcst_Do_Arima(oStm, -1, wSerie, dati, FCtype, iOcc, iBlock, pPos, NOperandi, wVals, wNoHans, oStm.BtsL IsNot Nothing)
                                                    Else 'Extrapolate with Winters NO arima
                                                        Frcst_Do_Winters(oStm, -1, wSerie, dati, FCtype, iOcc, iBlock, pPos, NOperandi, wVals, wSkippedPeriodsHSet)
                                                    End If
                                                Else
                                                    'Calcolo con BeamContributions
                                                    If pPos - j + 1 <= NOperandi * 2 Then
                                                        'In case of too adherent signals arima
                                                        Frcst_Do_Arima(oStm, -1, wSerie, dati, FCtype, iOcc, iBlock, pPos, NOperandi, wVals, wNoHans, oStm.BtsL IsNot Nothing)
                                                    Else 'Extrapolate with Winters NO arima
                                                        Frcst_Do_Winters(oStm, -1, wSerie, dati, FCtype, iOcc, iBlock, pPos, NOperandi, wVals, wSkippedPeriodsHSet)
                                                    End If

                                                    ' With oStm.BtsL set, BlockFunction 200 and 8 are
                                                    ' not special-cased and only the span picks Arima or
                                                    ' Winters. Their result goes to ValuesN first, and
                                                    ' Frcst_Do_TSeries then reads it back from ValuesN
                                                    ' as its forecast input. That is why TSeries must
                                                    ' run after them.
                                                    Frcst_Do_TSeries(oStm, wSerie, wVals, j, pPos, NOperandi, .Block(iBlock).BlockFunction = 8, FCtype, dati, iOcc)

                                                End If

                                            End If
                                        Next

                                    Else
                                        'TenMode
                                        For iXcodeFormula As Short = 0 To oStm.oDtb.MAPSnr0

                                            ' tenMode, rows layout: the whole block is processed
                                            ' once per map 0 to MAPSnr0, with wSerie cleared
                                            ' first. The series is still read from ValuesN. The
                                            ' map index is passed on only when BtsL is Nothing,
                                            ' and even then Arima and Winters write to ValuesN
                                            ' because FCtype is 1.
                                            For Xi As Integer = 0 To wSerie.Length - 1
                                                wSerie(Xi) = 0
                                            Next


                                            For iOcc = .Block(iBlock).Bini + 1 To .Block(iBlock).Bend
                                                If .ValuesCOL(iOcc).LTVG = "V" Then
                                                    ''Caso ARX questa if era fuori
                                                    j = 0
                                                    For iRow = 1 To wVals
                                                        If dati(iRow) > 0 Then
                                                            wSerie(iRow) = .ValuesN(dati(iRow), iOcc)
                                                            If j = 0 AndAlso wSerie(iRow) <> 0.0 Then
                                                                j = iRow
                                                            End If
                                                        End If
                                                    Next iRow


                                                    Dim wNoHans As Boolean = .Block(iBlock).BlockFunction = 8

                                                    ' Same model choice as the standard mode, but with
                                                    ' BtsL set the map index is not used and results
                                                    ' reach ValuesN before Frcst_Do_TSeries runs.
                                                    If Not oStm.BtsL Is Nothing Then
                                                        If pPos - j + 1 <= NOperandi * 2 Then
                                                            'In case of homoarch vectors arima
                                                            'In case of too adherent signals arima
                                                            Frcst_Do_Arima(oStm, -1, wSerie, dati, FCtype, iOcc, iBlock, pPos, NOperandi, wVals, wNoHans, oStm.BtsL IsNot Nothing)
                                                        Else 'Extrapolate with Winters NO arima
                                                            Frcst_Do_Winters(oStm, -1, wSerie, dati, FCtype, iOcc, iBlock, pPos, NOperandi, wVals, wSkippedPeriodsHSet)
                                                        End If
                                                        'Calcolo con BeamContributions
                                                        Frcst_Do_TSeries(oStm, wSerie, wVals, j, pPos, NOperandi, .Block(iBlock).BlockFunction = 8, FCtype, dati, iOcc)
                                                    Else
                                                        'Normal MAPsMode then..pRow is different!
                                                        If .Block(iBlock).BlockFunction = 200 Then
                                                            Dim Itime As Integer = oStm.oDtb.DDv(oStm.oLay.Block(iBlock).DDv).time
                                                            Frcst_Do_IdsiARX(oStm, iBlock, Itime, wSerie, dati, FCtype, iOcc, iBlock, NOperandi, wVals, pPos)
                                                        ElseIf .Block(iBlock).BlockFunction = 8 OrElse pPos - j + 1 <= NOperandi * 2 Then
                                                            'In case of Homoarch vectors arima
                                                            'In case of too adherent signals arima
                                                            Frcst_Do_Arima(oStm, iXcodeFormula, wSerie, dati, FCtype, iOcc, iBlock, pPos, NOperandi, wVals, wNoHans, oStm.BtsL IsNot Nothing)

                                                        Else 'Extrapolate with Winters NO arima
                                                            Frcst_Do_Winters(oStm, iXcodeFormula, wSerie, dati, FCtype, iOcc, iBlock, pPos, NOperandi, wVals, wSkippedPeriodsHSet)
                                                        End If
                                                    End If
                                                End If
                                            Next 'For iOcc = .Block(iBlock).Bini + 1 To .Block(iBlock).Bend
                                        Next 'For iXcodeFormula as Short = 0 To oStm.oDtb.MAPSnr0

                                    End If
                                Case 2
                                    ' Columns layout during a job with JOBcnj > 0: every raw row 1
                                    ' to ValuesRN is a series, read across the dati columns. iOcc
                                    ' is a raw row here, not a Vrow.
                                    If oStm.SessionDTB.oJob.JOBrunning And oStm.SessionDTB.oJob.JOBcnj > 0 Then
                                        If Not tenMode Then


                                            'Standard BeamData+UserData+Formula data mode
                                            For iOcc = 1 To .ValuesRN
                                                j = 0
                                                For iRow = 1 To wVals
                                                    If dati(iRow) > 0 Then
                                                        ' ValuesN is indexed (row, column), with dati
                                                        ' supplying the column.
                                                        wSerie(iRow) = .ValuesN(iOcc, dati(iRow))
                                                        If j = 0 AndAlso wSerie(iRow) <> 0.0 Then
                                                            j = iRow
                                                        End If
                                                    End If
                                                Next iRow

                                                Dim wNoHans As Boolean = .Block(iBlock).BlockFunction = 8

                                                ' Same model choice as for FCtype 1. Arima and
                                                ' Winters write back to ValuesN(row, column) because
                                                ' FCtype is 2 and the map index is -1.
                                                If oStm.BtsL Is Nothing Then
                                                    'Normal calc mode Skip idsi ARX cals
                                                    If .Block(iBlock).BlockFunction = 200 Then
                                                        Dim Itime As Integer = oStm.oDtb.DDv(oStm.oLay.Block(iBlock).DDv).time
                                                        Frcst_Do_IdsiARX(oStm, iBlock, Itime, wSerie, dati, FCtype, iOcc, iBlock, NOperandi, wVals, pPos)
                                                    ElseIf (.Block(iBlock).BlockFunction = 8 OrElse pPos - j + 1 <= NOperandi * 2) Then
                                                        'In case of Homoarch vectors arima
                                                        'In case of too adherent signals arima
                                                        Frcst_Do_Arima(oStm, -1, wSerie, dati, FCtype, iOcc, iBlock, pPos, NOperandi, wVals, wNoHans, oStm.BtsL IsNot Nothing)
                                                    Else 'Extrapolate with Winters NO arima
                                                        Frcst_Do_Winters(oStm, -1, wSerie, dati, FCtype, iOcc, iBlock, pPos, NOperandi, wVals, wSkippedPeriodsHSet)
                                                    End If
                                                Else
                                                    'Calcolo con BeamContributions
                                                    If pPos - j + 1 <= NOperandi * 2 Then
                                                        'In case of too adherent signals arima
                                                        Frcst_Do_Arima(oStm, -1, wSerie, dati, FCtype, iOcc, iBlock, pPos, NOperandi, wVals, wNoHans, oStm.BtsL IsNot Nothing)
                                                    Else 'Extrapolate with Winters NO arima
                                                        Frcst_Do_Winters(oStm, -1, wSerie, dati, FCtype, iOcc, iBlock, pPos, NOperandi, wVals, wSkippedPeriodsHSet)
                                                    End If
                                                    Frcst_Do_TSeries(oStm, wSerie, wVals, j, pPos, NOperandi, .Block(iBlock).BlockFunction = 8, FCtype, dati, iOcc)
                                                End If


                                            Next
                                        Else
                                            'TenMode
                                            For iXcodeFormula As Short = 0 To oStm.oDtb.MAPSnr0


                                                ' tenMode in a job: for each map, each raw row's
                                                ' series comes from BERs(map)(row, column - 2). With
                                                ' BtsL Nothing the map index is passed on, so Arima
                                                ' and Winters write into that map's BERs; with BtsL
                                                ' set, -1 is passed and results go to ValuesN.
                                                For Xi As Integer = 0 To wSerie.Length - 1
                                                    wSerie(Xi) = 0
                                                Next

                                                'Standard BeamData+UserData+Formula data mode
                                                For iOcc = 1 To .ValuesRN
                                                    j = 0
                                                    For iRow = 1 To wVals
                                                        If dati(iRow) > 0 Then
                                                            ' BERs columns are offset by 2 from layout columns,
                                                            ' hence dati(iRow) - 2.
                                                            wSerie(iRow) = oStm.SessionDTB.oJob.BERs(iXcodeFormula)(iOcc, dati(iRow) - 2)
                                                            If j = 0 AndAlso wSerie(iRow) <> 0.0 Then
                                                                j = iRow
                                                            End If
                                                        End If
                                                    Next iRow

                                                    Dim wNoHans As Boolean = .Block(iBlock).BlockFunction = 8

                                                    If Not oStm.BtsL Is Nothing Then
                                                        If pPos - j + 1 <= NOperandi * 2 Then
                                                            'In case of Homoarch vectors arima
                                                            'In case of too adherent signals arima
                                                            Frcst_Do_Arima(oStm, -1, wSerie, dati, FCtype, iOcc, iBlock, pPos, NOperandi, wVals, wNoHans, oStm.BtsL IsNot Nothing)
                                                        Else 'Extrapolate with Winters NO arima
                                                            Frcst_Do_Winters(oStm, -1, wSerie, dati, FCtype, iOcc, iBlock, pPos, NOperandi, wVals, wSkippedPeriodsHSet)
                                                        End If
                                                        'Calcolo con BeamContributions
                                                        Frcst_Do_TSeries(oStm, wSerie, wVals, j, pPos, NOperandi, .Block(iBlock).BlockFunction = 8, FCtype, dati, iOcc)
                                                    Else

                                                        If .Block(iBlock).BlockFunction = 200 Then
                                                            Dim Itime As Integer = oStm.oDtb.DDv(oStm.oLay.Block(iBlock).DDv).time
                                                            Frcst_Do_IdsiARX(oStm, iBlock, Itime, wSerie, dati, FCtype, iOcc, iBlock, NOperandi, wVals, pPos)
                                                        ElseIf .Block(iBlock).BlockFunction = 8 OrElse pPos - j + 1 <= NOperandi * 2 Then
                                                            Frcst_Do_Arima(oStm, iXcodeFormula, wSerie, dati, FCtype, iOcc, iBlock, pPos, NOperandi, wVals, wNoHans, oStm.BtsL IsNot Nothing)
                                                        Else 'Extrapolate with Winters NO arima
                                                            Frcst_Do_Winters(oStm, iXcodeFormula, wSerie, dati, FCtype, iOcc, iBlock, pPos, NOperandi, wVals, wSkippedPeriodsHSet)
                                                        End If

                                                    End If 'If Not oStm.BtsL Is Nothing Then


                                                Next 'For iOcc = 1 To .ValuesRN


                                            Next 'For iXcodeFormula as Short = 0 To oStm.oDtb.MAPSnr0
                                        End If
                                    Else
                                        ''calc in tempi non running
                                        For iOcc = 2 To .ValuesRN
                                            ' Outside a job only value rows 2 to ValuesRN are
                                            ' used, through their Vrow. A row qualifies when its
                                            ' rife is positive or when EntsDwnNr equals Nothing,
                                            ' which is 0 for a number.
                                            If .ValuesROW(iOcc).rife > 0 OrElse .EntsDwnNr = Nothing Then
                                                pRow = .ValuesROW(iOcc).Vrow
                                                If pRow > 0 Then
                                                    j = 0
                                                    For iCol = 1 To wVals
                                                        If dati(iCol) > 0 Then
                                                            wSerie(iCol) = oStm.oLay.ValuesN(pRow, dati(iCol))
                                                            If j = 0 AndAlso wSerie(iCol) <> 0.0 Then
                                                                j = iCol
                                                            End If
                                                        End If
                                                    Next iCol

                                                    'HERE CLASS SELECTION BRANCH FOR STANDARD VERSUS BEAMCONTRIBUTIONS
                                                    'check for active BeamContributions Framework
                                                    Dim wNoHans As Boolean = .Block(iBlock).BlockFunction = 8

                                                    ' Here pRow, the Vrow, is what the models receive as
                                                    ' Occ, so results land in ValuesN(pRow, column).
                                                    If oStm.BtsL Is Nothing Then
                                                        'Extrapolation via Arima
                                                        If .Block(iBlock).BlockFunction = 200 Then
                                                            Dim Itime As Integer = oStm.oDtb.DDv(oStm.oLay.Block(iBlock).DDv).time
                                                            ' IdsiARX also gets pRow, so its column-layout
                                                            ' covariates are read along this same Vrow.
                                                            Frcst_Do_IdsiARX(oStm, iBlock, Itime, wSerie, dati, FCtype, pRow, iBlock, NOperandi, wVals, pPos)
                                                        ElseIf (.Block(iBlock).BlockFunction = 8 OrElse pPos - j + 1 <= NOperandi * 2) Then
                                                            'To cope in case of homoarch vectors
                                                            'In case of too adherent signals
                                                            Frcst_Do_Arima(oStm, -1, wSerie, dati, FCtype, pRow, iBlock, pPos, NOperandi, wVals, wNoHans, oStm.BtsL IsNot Nothing)
                                                        Else
                                                            'Extrapolation with Winters
                                                            Frcst_Do_Winters(oStm, -1, wSerie, dati, FCtype, pRow, iBlock, pPos, NOperandi, wVals, wSkippedPeriodsHSet)
                                                        End If
                                                    Else
                                                        'Extrapolation via BeamContribution
                                                        If pPos - j + 1 <= NOperandi * 2 Then
                                                            'In case of too adherent signals
                                                            Frcst_Do_Arima(oStm, -1, wSerie, dati, FCtype, pRow, iBlock, pPos, NOperandi, wVals, wNoHans, oStm.BtsL IsNot Nothing)
                                                        Else
                                                            'Extrapolation with Winters
                                                            Frcst_Do_Winters(oStm, -1, wSerie, dati, FCtype, pRow, iBlock, pPos, NOperandi, wVals, wSkippedPeriodsHSet)
                                                        End If
                                                        Frcst_Do_TSeries(oStm, wSerie, wVals, j, pPos, NOperandi, .Block(iBlock).BlockFunction = 8, FCtype, dati, pRow)

                                                    End If
                                                End If
                                            End If
                                        Next iOcc

                                    End If


                                Case 3
                                    'From rows to rows --> untouched

                            End Select

                        End If
                        ' The normal path jumps over the error handler to the next block.
                        GoTo NextBlock
NextBlock_Error:
                        ' Clears the error state and continues with the next block; cells this
                        ' block already wrote keep their new values.
                        Resume NextBlock
NextBlock:
                    Next iBlock 'For iBlock = 1 To .BlockNr
                End With 'With oStm.oLay
                ' Outside a job, the cleanup runs once after all blocks. Frcst_Values_Clear with
                ' phase 1 zeroes the values of items or columns that fail the selection status
                ' query, using the WintOn set above.
                If Not oStm.SessionDTB.oJob.JOBrunning Then
                    Call Frcst_Values_Clear(oStm, 1)
                End If
            End If
        End If
    End Sub 'end sub Frcstdo

    ''' <summary>
    ''' Feeds one series to BeamTSL.BtsForecast. It re-reads the whole series from ValuesN through
    ''' wpos (Winters = 1: row wpos(i), column Occ; otherwise row Occ, column wpos(i)), so it must
    ''' run after Arima or Winters have written their forecast there. Serie is passed ByVal, but an
    ''' array is a reference, so the caller's wSerie is overwritten too.
    ''' </summary>
    Public Sub Frcst_Do_TSeries(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal Serie() As Double, ByVal PeriodsNR As Integer, ByVal firstACT As Integer, ByVal firstFCT As Integer, ByVal OneYearPeriodsNR As Integer, ByVal TrendOnly As Boolean, ByVal Winters As Short, ByVal wpos() As Integer, ByVal Occ As Integer)
        Dim OldH() As Double
        Dim fData() As Double
        Dim TSeries As BeamTSL.BtsForecast

        Dim i As Integer
        ' Positions whose wpos is not positive keep their previous value in Serie.
        For i = 1 To PeriodsNR
            If (Winters = 1) Then
                If wpos(i) > 0 Then
                    Serie(i) = oStm.oLay.ValuesN(wpos(i), Occ)
                End If
            Else
                If wpos(i) > 0 Then
                    Serie(i) = oStm.oLay.ValuesN(Occ, wpos(i))
                End If
            End If
        Next i

        ' OldH is the 0-based history, Serie(1) to Serie(firstFCT - 1); for firstFCT = 1 it is
        ' empty.
        ReDim OldH(firstFCT - 2)
        Array.Copy(Serie, 1, OldH, 0, firstFCT - 1)

        ' fData holds PeriodsNR - firstFCT + 1 values: the forecast just written for positions
        ' firstFCT to PeriodsNR.
        ReDim fData(PeriodsNR - firstFCT)
        For i = firstFCT To PeriodsNR
            If (Winters = 1) Then
                fData(i - firstFCT) = oStm.oLay.ValuesN(wpos(i), Occ)
            Else
                fData(i - firstFCT) = oStm.oLay.ValuesN(Occ, wpos(i))
            End If
        Next i

        TSeries = New BeamTSL.BtsForecast(OldH, fData, OneYearPeriodsNR, 95)
        TSeries.Exec(TrendOnly)

        'Beware forcing deltas here the item output range from firstFCT, not from firstACT...
        If TrendOnly Then
            ' Trend-only mode: history positions are zeroed and forecast positions get
            ' ForecastDelta, indexed from 0 at firstFCT; ForecastValues is not written in this
            ' mode.
            For i = 1 To firstFCT - 1
                If (Winters = 1) Then
                    oStm.oLay.ValuesN(wpos(i), Occ) = 0 'Beam contributions are made from transform ...printed
                Else
                    oStm.oLay.ValuesN(Occ, wpos(i)) = 0 'Beam contributions are made from transform ...printed
                End If
            Next
            For i = firstFCT To PeriodsNR
                If (Winters = 1) Then
                    oStm.oLay.ValuesN(wpos(i), Occ) = TSeries.ForecastDelta(i - firstFCT)  'Beam contributions are made from transform ...printed
                Else
                    oStm.oLay.ValuesN(Occ, wpos(i)) = TSeries.ForecastDelta(i - firstFCT)  'Beam contributions are made from transform ...printed
                End If
            Next
            Exit Sub
        End If

        ' Otherwise only forecast positions are replaced, by ForecastValues, and history cells
        ' stay untouched.
        For i = firstFCT To PeriodsNR
            If (Winters = 1) Then
                oStm.oLay.ValuesN(wpos(i), Occ) = TSeries.ForecastValues(i - firstFCT)
            Else
                oStm.oLay.ValuesN(Occ, wpos(i)) = TSeries.ForecastValues(i - firstFCT)
            End If
        Next


    End Sub

    ''' <summary>
    ''' Runs Frcst_Do_ArimaDo on wSerie and writes all pernr result positions back through wpos,
    ''' history included. With iMap0 = -1, or with Winters = 1, results go to ValuesN; otherwise
    ''' they go to BERs(iMap0)(Occ, wpos(i) - 2). arima_gamma from BeXmlForecast is the smoothing
    ''' weight, which ArimaDo may replace with BtsL.HW_gamma.
    ''' </summary>
    Public Sub Frcst_Do_Arima(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal iMap0 As Short, ByRef wSerie() As Double, ByRef wpos() As Integer, ByRef Winters As Short, ByRef Occ As Integer, ByRef wblo As Short, ByRef primo As Integer,
                                  ByRef perty As Integer, ByRef pernr As Integer, ByVal TrendOnly As Boolean, ByVal BeamFctRunning As Boolean)
        Dim wResultPeriods() As Double
        Frcst_Do_ArimaDo(oStm, wSerie, wResultPeriods, primo, perty, pernr, oStm.oDtb.BeXmlForecast.arima_gamma, TrendOnly, BeamFctRunning)
        ' An error while writing back, such as a position outside ValuesN, skips that single
        ' assignment and the loop goes on.
        On Error Resume Next
        Dim i As Integer
        If iMap0 = -1 Then
            For i = 1 To pernr
                If Winters = 1 Then
                    oStm.oLay.ValuesN(wpos(i), Occ) = wResultPeriods(i)
                Else
                    oStm.oLay.ValuesN(Occ, wpos(i)) = wResultPeriods(i)
                End If
            Next
        Else
            For i = 1 To pernr
                If Winters = 1 Then
                    oStm.oLay.ValuesN(wpos(i), Occ) = wResultPeriods(i)
                Else
                    oStm.SessionDTB.oJob.BERs(iMap0)(Occ, wpos(i) - 2) = wResultPeriods(i)
                End If
            Next
        End If

    End Sub
    'Routine modificata aggiungendo IMPORTANTISSIMO funzione arima interna senza bisogno di Simulate console 20110702
    Public Sub Frcst_Do_ArimaDo(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal ObservedValues() As Double, ByRef ForecastValues() As Double,
                                ByRef primo As Integer, ByRef perty As Integer, ByRef pernr As Integer, ByVal gamma As Single, ByVal TrendOnly As Boolean, ByVal BeamFctRunning As Boolean
                                )
        'Objective
        'Fill the vector PROV with at least four years of man season and then determine the product for each seasonal period
        'Give a size to the product vectors for all years of history, data and forecast
        'Then calculate the structural component by using the proportional method and identify the product structural component by performing the average between the values 'n' and 'n +
        ' 1 'from the second half of the first season until the end of the history
        'Calculate the trend component fit the line to be determined starting from the average of the first seasonal relating to the first half of the first i # seasonal until the average of the
        'first period corresponding to the second half of the last season
        'Determine the differential of the slope from the product trend component of the structural component (figures are calculated estimates of data and history for all 'n')
        'Determine the values of the trend starting cutting the differential of the product trend component for the values calculated above in the first first seasonal at the end of the first season .. 'rt determine the values of the differential for later periods above cutting the difference each time the quantity just determined above .. (e.g. determined the value of the trend for all n ')
        'Determine the time series for the history period (again extrapolated 'for all n ')
        'Determine the initial differential of the stationary component (determined as the ratio between the time series data and forecast), we determined the differential of the next stationary components)
        'Determine all deficits by "deflating" the effect of trend component and stationary component of the time series


        Dim PROV() As Single
        ' PROV holds one seasonal value per slot 1 to perty: an additive offset in method 2, a
        ' ratio in method 3. prstart counts how many history positions fall in each slot.
        Dim prstart() As Short
        ' VARIABLE rows by position 1 to pernr: 0 the result, 1 the season slot, 2 the observed
        ' value, 3 the mean over one season, 4 the centred average of two adjacent means, 5 the
        ' straight trend line.
        Dim VARIABLE(,) As Double


        ' Set to -1 when any observed value is negative; while it stays 0, negative results are
        ' clamped to 0.
        Dim wNegatives As Integer

        'Added security management of unmanaged exceptions
        On Error GoTo Manage_Error_exit

        ' A positive HW_gamma on oStm.BtsL overrides the gamma argument; a gamma still 0
        ' afterwards falls back to 0.8.
        If Not IsNothing(oStm.BtsL) Then
            If oStm.BtsL.HW_gamma > 0 Then
                gamma = oStm.BtsL.HW_gamma
            End If
        End If

        ReDim PROV(perty)
        ReDim prstart(perty)
        ReDim VARIABLE(6, pernr)

        Dim j, Arimapuchoiceq, nranno, IDXcorrente As Integer

        ' Arimapuchoiceq picks the method: 1 is the trend line only (TrendOnly without
        ' BeamFctRunning), and 3 is trend times seasonal ratios (all other calls). Method 3 is
        ' lowered to 2, trend plus seasonal offsets, when history is short.
        If TrendOnly Then
            If BeamFctRunning Then
                Arimapuchoiceq = 3
            Else
                Arimapuchoiceq = 1
            End If
        Else
            Arimapuchoiceq = 3
        End If

        'If beam is running use only time series approach

        If gamma = 0 Then gamma = 0.8

        ' At least one full season of history is required (primo - 1 >= perty). Otherwise only the
        ' history positions are copied to row 0 and every forecast position is returned as 0.
        If primo < perty + 1 Then
            For j = 1 To Min(primo - 1, pernr)
                VARIABLE(0, j) = ObservedValues(j)
            Next
        End If
        If primo >= perty + 1 Then
            ' With fewer than two full seasons of history, method 3 drops to method 2; for perty
            ' 12 and primo 20, 19 < 24 gives method 2.
            If primo - 1 < perty * 2 And Arimapuchoiceq > 2 Then
                Arimapuchoiceq = 2
            End If

            If primo - 1 >= perty Then
                Dim Qbis, i As Integer
                Qbis = 0
                ' Fills slots and observed values over all pernr positions, while prstart counts
                ' only history positions. With perty = 4 the slots read 1, 2, 3, 4, 1, 2 and so
                ' on. Qbis becomes -1 if any value, in history or forecast positions, is non-zero.
                For i = 1 To pernr
                    VARIABLE(1, i) = (i - 1) Mod perty + 1
                    If i < primo Then
                        prstart(VARIABLE(1, i)) = prstart(VARIABLE(1, i)) + 1
                    End If
                    VARIABLE(2, i) = ObservedValues(i)
                    If VARIABLE(2, i) < 0 Then wNegatives = -1
                    If Not VARIABLE(2, i) = 0 Then Qbis = -1
                Next
                ' An all-zero series leaves row 0 at zero, so every result is 0.
                If Not Qbis = 0 Then
                    ' If the last season of history (primo - perty to primo - 1) is all zero, the
                    ' history is copied and every forecast is 0.
                    Qbis = 0
                    For i = primo - perty To primo - 1
                        If VARIABLE(2, i) <> 0 Then Qbis = -1
                    Next
                    If Qbis = 0 Then
                        For i = 1 To primo - 1
                            VARIABLE(0, i) = VARIABLE(2, i)
                        Next
                    Else
                        ' If only the last season has data (the season before it, from max(primo -
                        ' 2 * perty, 1), is all zero), no model is fitted. Forecasts repeat the
                        ' last history value or, when that is 0, the row-2 value one season
                        ' earlier.
                        Qbis = 0
                        j = Math.Max(primo - perty * 2, 1)
                        For i = j To primo - perty - 1
                            If VARIABLE(2, i) <> 0 Then Qbis = -1
                        Next
                        If Qbis = 0 Then
                            If Not VARIABLE(2, primo - 1) = 0 Then
                                For i = 1 To pernr
                                    If i < primo Then
                                        VARIABLE(0, i) = VARIABLE(2, i)
                                    Else
                                        VARIABLE(0, i) = VARIABLE(2, primo - 1)
                                    End If
                                Next
                            Else
                                For i = 1 To pernr
                                    If i < primo Then
                                        VARIABLE(0, i) = VARIABLE(2, i)
                                    Else
                                        ' For the first forecast season, i - perty falls in the
                                        ' last history season.
                                        VARIABLE(0, i) = VARIABLE(2, i - perty)
                                    End If
                                Next
                            End If
                        Else
                            ' Full decomposition. Row 3 is the mean of perty values starting perty
                            ' / 2 before i, and row 4 averages adjacent means to centre them. For
                            ' perty = 12 and primo = 37, row 3 covers i = 7 to 31 (the last mean
                            ' ends at position 36) and row 4 covers i = 7 to 30.
                            For i = perty / 2 + 1 To primo - perty / 2
                                For IDXcorrente = 1 To perty
                                    VARIABLE(3, i) = VARIABLE(3, i) + VARIABLE(2, i - perty / 2 + IDXcorrente - 1)
                                Next
                                VARIABLE(3, i) = VARIABLE(3, i) / perty
                            Next
                            For i = perty / 2 + 1 To primo - perty / 2 - 1
                                VARIABLE(4, i) = (VARIABLE(3, i) + VARIABLE(3, i + 1)) / 2
                            Next
                            Dim diff8 As Single
                            ' The slope diff8 is the last step of the centred average. The trend
                            ' line passes through the last centred value and extends with this
                            ' slope backward to position 1 and forward to pernr. With last centred
                            ' values 100 and 102 the slope is 2, so the following positions read
                            ' 104, 106 and so on.
                            diff8 = VARIABLE(4, primo - perty / 2 - 1) - VARIABLE(4, primo - perty / 2 - 2)
                            VARIABLE(5, primo - perty / 2 - 1) = VARIABLE(4, primo - perty / 2 - 1)
                            For i = primo - perty / 2 - 2 To 1 Step -1
                                VARIABLE(5, i) = VARIABLE(5, i + 1) - diff8
                            Next
                            For i = primo - perty / 2 To pernr
                                VARIABLE(5, i) = VARIABLE(5, i - 1) + diff8
                            Next
                            ' Method 1: every position, history included, becomes the trend line
                            ' value.
                            If Arimapuchoiceq = 1 Then
                                For i = 1 To pernr
                                    VARIABLE(0, i) = VARIABLE(5, i)
                                    If wNegatives = 0 And VARIABLE(0, i) < 0 Then
                                        'Defended against model making mistakes
                                        VARIABLE(0, i) = 0
                                    End If
                                Next
                            Else
                                ' Method 2: each slot's offset is the average gap between observed
                                ' value and trend over the history positions in that slot. Gaps 3
                                ' and 5 in a slot with prstart 2 give an offset of 4. Forecasts
                                ' are trend plus offset, and history keeps the observed values.
                                If Arimapuchoiceq = 2 Then  'Quando rimane
                                    Dim ofd As Single
                                    For i = 1 To primo - 1
                                        ofd = VARIABLE(2, i) - VARIABLE(5, i)   'Valuta e posi
                                        PROV(VARIABLE(1, i)) = PROV(VARIABLE(1, i)) + ofd / prstart(VARIABLE(1, i))
                                    Next
                                    For i = 1 To pernr
                                        If i < primo Then
                                            VARIABLE(0, i) = VARIABLE(2, i)
                                        Else
                                            VARIABLE(0, i) = VARIABLE(5, i) + PROV(VARIABLE(1, i))
                                        End If
                                        If wNegatives = 0 And VARIABLE(0, i) < 0 Then
                                            'Defended against model making mistakes
                                            VARIABLE(0, i) = 0
                                        End If
                                    Next
                                Else
                                    ' Method 3: ratios start at 1. In the second season each slot
                                    ' takes observed / trend, and later seasons blend the new
                                    ' ratio with weight gamma: gamma 0.8, old 1.1 and new 1.2 give
                                    ' 1.18. The first season never sets a ratio. Forecasts are
                                    ' trend times ratio.
                                    If Arimapuchoiceq = 3 Then
                                        For i = 1 To perty
                                            PROV(i) = 1
                                        Next
                                        For i = perty + 1 To primo - 1
                                            If i <= perty * 2 Then
                                                PROV(VARIABLE(1, i)) = VARIABLE(2, i) / VARIABLE(5, i)
                                            Else
                                                PROV(VARIABLE(1, i)) = gamma * (VARIABLE(2, i) / VARIABLE(5, i)) + (1 - gamma) * (PROV(VARIABLE(1, i)))
                                            End If
                                        Next
                                        For i = 1 To pernr
                                            If i < primo Then
                                                VARIABLE(0, i) = VARIABLE(2, i)
                                            Else
                                                VARIABLE(0, i) = VARIABLE(5, i) * PROV(VARIABLE(1, i))
                                            End If
                                            If wNegatives = 0 And VARIABLE(0, i) < 0 Then
                                                'Defended against model making mistakes
                                                VARIABLE(0, i) = 0
                                            End If
                                        Next
                                    Else
                                        If Arimapuchoiceq = 4 Then
                                            For i = 1 To perty
                                                PROV(i) = 1
                                            Next
                                            For i = perty + 1 To primo - 1
                                                If i <= perty * 2 Then
                                                    PROV(VARIABLE(1, i)) = VARIABLE(2, i) / VARIABLE(5, i)
                                                Else
                                                    PROV(VARIABLE(1, i)) = gamma * (VARIABLE(2, i) / VARIABLE(5, i)) + (1 - gamma) * (PROV(VARIABLE(1, i)))
                                                End If
                                            Next
                                            For i = 1 To pernr
                                                If i < primo Then
                                                    VARIABLE(0, i) = VARIABLE(2, i)
                                                Else
                                                    VARIABLE(0, i) = VARIABLE(5, i) * PROV(VARIABLE(1, i))
                                                End If
                                                If wNegatives = 0 And VARIABLE(0, i) < 0 Then
                                                    'Defended against model making mistakes(don't allow a model to output negative values if the ames series is always in the positive range)
                                                    VARIABLE(0, i) = 0
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If


Fill_Forecast:
        ' Reached normally or through the error handler, so a run that fails midway still returns
        ' the row-0 values computed so far.
        ReDim ForecastValues(pernr)
        On Error Resume Next
        For nranno = 1 To pernr
            ' Non-finite results, such as a division by a zero trend value, are reported as 0.
            If Double.IsNaN(VARIABLE(0, nranno)) Or Double.IsPositiveInfinity(VARIABLE(0, nranno)) Or Double.IsNegativeInfinity(VARIABLE(0, nranno)) Then
                VARIABLE(0, nranno) = 0

            End If
            ForecastValues(nranno) = VARIABLE(0, nranno)

        Next
        Exit Sub


Manage_Error_exit:
        ' Clears the error and jumps to Fill_Forecast, where On Error Resume Next then applies.
        Resume Fill_Forecast
    End Sub 'Frcst_Do_Arima


    ''' <summary>
    ''' Runs Frcst_Do_WintersDo with alpha, betha and gamma from BeXmlForecast and writes all pernr
    ''' result positions back through wpos, like Frcst_Do_Arima. WintersDo may return without
    ''' assigning a result (all-zero series, too little history or an exception). Each write then
    ''' raises an error that On Error Resume Next skips, so the layout keeps its values.
    ''' </summary>
    Public Sub Frcst_Do_Winters(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal iMap0 As Short, ByRef wSerie() As Double, ByRef wpos() As Integer, ByRef Winters As Short, ByRef Occ As Integer,
                                    ByRef wblo As Short, ByRef primo As Integer, ByRef perty As Integer, ByRef pernr As Integer, ByVal JumpPeriodsHSet As HashSet(Of Integer))
        'Primo is calculated without skipping Nan
        '--------------------------------------------------------------------------------
        Dim wResultPeriods() As Double
        Frcst_Do_WintersDo(oStm, wSerie, wResultPeriods, primo, perty, pernr, oStm.oDtb.BeXmlForecast.winters_alpha,
                           oStm.oDtb.BeXmlForecast.winters_betha, oStm.oDtb.BeXmlForecast.arima_gamma)
        '--------------------------------------------------------------------------------   
        On Error Resume Next
        Dim i As Integer
        If iMap0 = -1 Then
            For i = 1 To pernr
                If Winters = 1 Then
                    oStm.oLay.ValuesN(wpos(i), Occ) = wResultPeriods(i)
                Else
                    oStm.oLay.ValuesN(Occ, wpos(i)) = wResultPeriods(i)
                End If
            Next

            'Computing of intermediate periods values
            If JumpPeriodsHSet.Count > 0 Then
                For Each iperiod As Integer In JumpPeriodsHSet
                    If Winters = 1 Then
                        oStm.oLay.ValuesN(iperiod, Occ) = (oStm.oLay.ValuesN(iperiod - 1, Occ) + oStm.oLay.ValuesN(iperiod + 1, Occ)) / 2
                    Else
                        oStm.oLay.ValuesN(Occ, iperiod) = (oStm.oLay.ValuesN(Occ, iperiod - 1) + oStm.oLay.ValuesN(Occ, iperiod + 1)) / 2
                    End If
                Next
            End If
        Else
            For i = 1 To pernr
                If Winters = 1 Then
                    oStm.oLay.ValuesN(wpos(i), Occ) = wResultPeriods(i)
                Else
                    oStm.SessionDTB.oJob.BERs(iMap0)(Occ, wpos(i) - 2) = wResultPeriods(i)
                End If
            Next

        End If

    End Sub
    ''' <summary>
    ''' Multiplicative Holt-Winters over ObservedValues(1 to pernr), with season length perty;
    ''' positions before primoFCT are history and the rest are forecast. Positive HW_alpha, HW_beta
    ''' and HW_gamma on oStm.BtsL override the arguments, and arguments still 0 become 0.05, 0.2 and
    ''' 0.8. Any exception is swallowed and leaves ForecastValues unassigned.
    ''' </summary>
    Public Sub Frcst_Do_WintersDo(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal ObservedValues() As Double, ByRef ForecastValues() As Double,
                                ByRef primoFCT As Integer, ByRef perty As Integer, ByRef pernr As Integer,
                                   ByVal alpha As Single, ByVal betha As Single, ByVal gamma As Single
                                )
        'Previously primo was already computed without counting the first Nans...
        Dim iPeriod, wFirstNonNull As Integer
        ' wHw rows by position: 0 the result, 1 the season slot, 2 the data, 3 the level, 4 the
        ' trend, 5 the seasonal index, 6 the raw forecast.
        Dim wHw(,) As Double
        Try
            If Not IsNothing(oStm.BtsL) Then
                If oStm.BtsL.HW_alpha > 0 Then
                    alpha = oStm.BtsL.HW_alpha
                End If
                If oStm.BtsL.HW_beta > 0 Then
                    betha = oStm.BtsL.HW_beta
                End If
                If oStm.BtsL.HW_gamma > 0 Then
                    gamma = oStm.BtsL.HW_gamma
                End If

            End If

            If alpha = 0 Then alpha = 5 / 100        'default
            If betha = 0 Then betha = 2 / 10         'default
            If gamma = 0 Then gamma = 8 / 10         'default


            ReDim wHw(6, pernr)


            With oStm


                ' wFirstNonNull is the first non-zero data position; leading zeros are treated as
                ' missing, and smoothing starts from there.
                wFirstNonNull = 0
                For iPeriod = 1 To pernr
                    'Relative period index
                    wHw(1, iPeriod) = (iPeriod - 1) Mod perty + 1
                    'Data
                    wHw(2, iPeriod) = ObservedValues(iPeriod)
                    'First non zero value
                    If wFirstNonNull = 0 And wHw(2, iPeriod) <> 0 Then
                        wFirstNonNull = iPeriod
                    End If
                Next

                If wFirstNonNull = 0 Then Exit Sub

                ' At least two seasons must lie from wFirstNonNull to primoFCT. With perty = 12
                ' and wFirstNonNull = 3, primoFCT = 26 gives 24 and proceeds, while primoFCT = 25
                ' returns.
                If CInt(primoFCT - wFirstNonNull + 1) < perty * 2 Then Exit Sub

                'Initial guess for level L
                For iPeriod = wFirstNonNull To wFirstNonNull + perty - 1
                    ' The first season from wFirstNonNull seeds level = data, trend 0 and seasonal
                    ' index 1, so the smoothing has a value one season back for every slot.
                    wHw(3, iPeriod) = wHw(2, iPeriod)
                    wHw(4, iPeriod) = 0
                    wHw(5, iPeriod) = 1
                Next

                'Smooth with Holt-Winters
                For iPeriod = wFirstNonNull + perty To primoFCT - 1
                    ' The usual multiplicative updates: level from deseasonalised data, trend from
                    ' the change in level, seasonal index from data over level. A zero level or
                    ' index yields non-finite values that are later reported as 0.
                    wHw(3, iPeriod) = alpha * wHw(2, iPeriod) / wHw(5, iPeriod - perty) _
                                      + (1 - alpha) * (wHw(3, iPeriod - 1) + wHw(4, iPeriod - 1))
                    wHw(4, iPeriod) = betha * (wHw(3, iPeriod) - wHw(3, iPeriod - 1)) _
                                      + (1 - betha) * wHw(4, iPeriod - 1)
                    wHw(5, iPeriod) = gamma * wHw(2, iPeriod) / wHw(3, iPeriod) _
                                      + (1 - gamma) * wHw(5, iPeriod - perty)

                Next iPeriod


                'Forecasting
                'Use first difference if present in the original data when applicable
                'Else use last calculated difference

                'Extrapolate first value of the forecast period
                For iPeriod = primoFCT To pernr

                    ' Each forecast is (previous level + trend at primoFCT - 1) times the seasonal
                    ' index one season back, so the trend added per step stays the one from the
                    ' last history period. The forecast is fed back as data to roll level and
                    ' season forward. Level 100, trend 2 and index 0.9 give 91.8.
                    wHw(6, iPeriod) = (wHw(3, iPeriod - 1) + wHw(4, primoFCT - 1)) * wHw(5, iPeriod - perty)
                    wHw(2, iPeriod) = wHw(6, iPeriod)

                    'Smooth whit extrapolated values
                    wHw(3, iPeriod) = alpha * wHw(2, iPeriod) / wHw(5, iPeriod - perty) _
                                      + (1 - alpha) * (wHw(3, iPeriod - 1) + wHw(4, iPeriod - 1))
                    wHw(4, iPeriod) = betha * (wHw(3, iPeriod) - wHw(3, iPeriod - 1)) _
                                      + (1 - betha) * wHw(4, iPeriod - 1)
                    wHw(5, iPeriod) = gamma * wHw(2, iPeriod) / wHw(3, iPeriod) _
                                      + (1 - gamma) * wHw(5, iPeriod - perty)

                Next

                'Reconstruct Vals matrix from original vals and forecasted ones
                For iPeriod = 1 To pernr
                    ' History positions keep the data, and forecast positions take row 6.
                    If iPeriod < primoFCT Then
                        wHw(0, iPeriod) = wHw(2, iPeriod)
                    Else
                        wHw(0, iPeriod) = wHw(6, iPeriod)
                    End If
                Next iPeriod

                ReDim ForecastValues(pernr)
                For iPeriod = 1 To pernr
                    ' Non-finite values are reported as 0 before copying to the 1-based
                    ' ForecastValues.
                    If Double.IsNaN(wHw(0, iPeriod)) Or Double.IsPositiveInfinity(wHw(0, iPeriod)) Or Double.IsNegativeInfinity(wHw(0, iPeriod)) Then
                        wHw(0, iPeriod) = 0
                    End If
                    ForecastValues(iPeriod) = wHw(0, iPeriod)

                Next
                Exit Sub


            End With

        Catch ex As Exception

        End Try

    End Sub 'Frcst_Do_WintersDo

    ''' <summary>
    ''' Forecasts one series of a BlockFunction 200 block through the Z_Stats routine chosen by
    ''' BlockStatisticalFunctionID: StatsARXgetForecast for 15000, 15100, 15200 and 15300, and
    ''' StatsHoltWinters for 15150. Known history is a window of wSerie derived from the block's
    ''' FirstPeriodIdx and LastPeriodIdx. Forecasts are written through dat into ValuesN, by rows
    ''' for Winters = 1 and by columns otherwise. Other IDs write nothing.
    ''' </summary>
    Private Sub Frcst_Do_IdsiARX(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal blk As Short, ByVal OBStime As Integer, ByVal wSerie() As Double, ByVal dat() As Integer, ByVal Winters As Short, ByVal Occ As Integer, ByVal wblo As Short, ByVal perty As Integer, ByVal pernr As Integer, ByVal HWprimoFCT As Integer)
        '--------------------------------------------------------------------------------
        'Bellezza: facendo cosi' attivo blocco c'e' un controllo interno 
        'Update layout_type values
        Dim wBsfp As BoardSharedStructures.BlockStatisticalFunctionProperties
        Dim wiBlk As TYPES_Layout.BLOCKtype
        Dim iDDv As TYPES_DB.DDvType
        Dim wResultPeriods() As Double

        With oStm.oLay


            ' Only BlockFunction 200 blocks are handled; any other block returns at once.
            If Not .Block(blk).BlockFunction = 200 Then
                Exit Sub
            End If

            ' With no observation time from the caller, the last layout entity whose DDe is at
            ' most 10 is used. If that still gives 0, nothing is forecast.
            If OBStime = Nothing Then

                For Ay As Short = 1 To .EntsDwnNr + .EntsAcrNr
                    If .Ents(Ay).DDe <= 10 Then OBStime = .Ents(Ay).DDe
                Next

                If OBStime = Nothing Then
                    Exit Sub
                End If
            End If

            'Set Observation time so as to extract coeffs
            wBsfp = .Block(blk).BlockFunctionAnalytical
            ' TimeEntityIdx is set on wBsfp, the properties object handed to the Z_Stats calls
            ' below.
            wBsfp.TimeEntityIdx = OBStime
            wiBlk = .Block(blk)
            Dim covElementsList As New List(Of Z_Stats.CovariatesParamsType)
            'Set covariance data  (in Arima extrapolation only)
            Select Case .Block(blk).BlockFunctionAnalytical.BlockStatisticalFunctionID

                ' Covariates for 15000 and 15300: each related core block of the matching type
                ' (TABLEBlock for 15000, ITEMS_TABLE for 15300) is located in the layout by
                ' CoreBlockID. The first layout block that matches supplies one covariate series.
                Case 15000, 15300

                    If Not IsNothing(wiBlk.BlockFunctionAnalytical.RelatedCoreBlockIDs) AndAlso wiBlk.BlockFunctionAnalytical.RelatedCoreBlockIDs.Count > 0 Then
                        For Each ixblock As BoardSharedStructures.BeamBlock In wiBlk.BlockFunctionAnalytical.RelatedCoreBlockIDs
                            Select Case wiBlk.BlockFunctionAnalytical.BlockStatisticalFunctionID
                                Case 15000
                                    If ixblock.BlockType <> BoardSharedStructures.BeamBlockType.TABLEBlock Then
                                        Continue For
                                    End If
                                Case 15300
                                    If ixblock.BlockType <> BoardSharedStructures.BeamBlockType.ITEMS_TABLE Then
                                        Continue For
                                    End If

                            End Select
                            For ixbkxk As Short = 1 To .BlockNr
                                If .Block(ixbkxk).CoreBlockID = ixblock.BlockId Then
                                    Dim p1 As New Z_Stats.CovariatesParamsType
                                    'Standard case
                                    Dim wTimeAdjust As Integer = 0
                                    ' wTimeAdjust drops leading values when the block starts at an
                                    ' explicit FirstPeriodIdx; with FirstPeriodIdx 105 and xMin
                                    ' 100, the first 5 values are skipped.
                                    If wiBlk.BlockFunctionAnalytical.FirstPeriodIdx > 0 Then
                                        wTimeAdjust = wiBlk.BlockFunctionAnalytical.FirstPeriodIdx - oStm.oDtb.DDe(OBStime).xMin
                                    End If
                                    'NormA or PosOn0 working direction
                                    Select Case Winters
                                        Case 1
                                            With oStm.oLay
                                                Dim pikk0 As Integer = -1
                                                ReDim p1.dat(.ValuesRN - wTimeAdjust)
                                                ' Rows layout: the covariate column is Occ shifted
                                                ' by the block distance times the related block's
                                                ' width. Occ 12, related block 3, this block 1 and
                                                ' width 10 give column 32. Values come from rows
                                                ' with a positive rife and a Vrow.
                                                Dim i As Integer = Occ + (ixbkxk - blk) * (.Block(ixbkxk).Bend - .Block(ixbkxk).Bini)
                                                For kixb As Integer = 2 To .ValuesRN
                                                    If .ValuesROW(kixb).rife > 0 Then
                                                        Dim iRowOrDdeIdx As Integer = .ValuesROW(kixb).Vrow
                                                        If iRowOrDdeIdx > 0 Then
                                                            If .ValuesCOL(i).LTVG = "V" Then
                                                                pikk0 += 1
                                                                If pikk0 >= wTimeAdjust Then
                                                                    p1.dat(pikk0 - wTimeAdjust) = .ValuesN(iRowOrDdeIdx, i)
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Next kixb
                                                ' Trims dat to the values actually stored; pikk0 is
                                                ' the 0-based index of the last V cell seen.
                                                ReDim Preserve p1.dat(pikk0 - wTimeAdjust)
                                            End With
                                        Case 2
                                            With oStm.oLay
                                                Dim pikk0 As Integer = -1
                                                ReDim p1.dat(.Block(ixbkxk).Bend - .Block(ixbkxk).Bini - wTimeAdjust)
                                                Dim i As Integer = Occ
                                                ' In case 2, Occ is the value row the forecast is
                                                ' written to; it is read across the related
                                                ' block's V columns.
                                                Dim iRowOrDdeIdx As Integer = i
                                                For kixb As Integer = .Block(ixbkxk).Bini + 1 To .Block(ixbkxk).Bend
                                                    If .ValuesCOL(kixb).LTVG = "V" Then
                                                        pikk0 += 1
                                                        If pikk0 >= wTimeAdjust Then
                                                            p1.dat(pikk0 - wTimeAdjust) = .ValuesN(iRowOrDdeIdx, kixb)
                                                        End If
                                                    End If
                                                Next kixb
                                                ReDim Preserve p1.dat(pikk0 - wTimeAdjust)
                                            End With

                                    End Select
                                    p1.BeamBlock = ixblock
                                    covElementsList.Add(p1)
                                    ' Only the first layout block with that CoreBlockID is used
                                    ' for each related block.
                                    Exit For

                                End If
                            Next ixbkxk
                        Next
                    End If

            End Select

            iDDv = oStm.oDtb.DDv(.Block(blk).DDv)
            Dim firstFCT_Index As Integer
            Dim wdataStartPointer As Integer
            Dim lastFCT_index As Integer
            Select Case wBsfp.FirstPeriodIdx
                Case -1
                    ' All indexes here are 1-based period positions, period - xMin + 1, so period
                    ' 103 with xMin 100 is position 4; they index wSerie and dat directly.
                    ' FirstPeriodIdx -1 starts at the DDv's first loaded period, 0 at the first
                    ' period in status, and any other value at that period.
                    firstFCT_Index = oStm.oDtb.HDDVLoadedPeriods(iDDv.idx).FirstLoadedPeriod - oStm.oDtb.DDe(iDDv.time).xMin + 1
                Case 0
                    firstFCT_Index = SelectModule.GetFirstPeriodIdxInstatus(oStm, iDDv.time) - oStm.oDtb.DDe(iDDv.time).xMin + 1
                Case Else
                    firstFCT_Index = wBsfp.FirstPeriodIdx - oStm.oDtb.DDe(iDDv.time).xMin + 1
            End Select
            ' wdataStartPointer is the position of the last period in status and is the end of the
            ' forecast horizon.
            wdataStartPointer = SelectModule.GetLastPeriodIdxInstatus(oStm, iDDv.time) - oStm.oDtb.DDe(iDDv.time).xMin + 1
            'Check if we have a new current year not aggregated till we have an ames forecast
            Select Case wBsfp.LastPeriodIdx
                ' For -1 and 0, known history ends at the last loaded period but never beyond
                ' wdataStartPointer. An explicit LastPeriodIdx is also capped by
                ' wdataStartPointer, and for the listed function IDs by the last loaded period
                ' too.
                Case -1 'Entirely filled horizon
                    lastFCT_index = Min(oStm.oDtb.HDDVLoadedPeriods(iDDv.idx).LastLoadedPeriod - oStm.oDtb.DDe(iDDv.time).xMin + 1, wdataStartPointer)
                Case 0 'Dynamic horizon
                    lastFCT_index = Min(oStm.oDtb.HDDVLoadedPeriods(iDDv.idx).LastLoadedPeriod - oStm.oDtb.DDe(iDDv.time).xMin + 1, wdataStartPointer)
                Case Else 'Dynamic horizon
                    lastFCT_index = wBsfp.LastPeriodIdx - oStm.oDtb.DDe(iDDv.time).xMin + 1
                    lastFCT_index = Min(wdataStartPointer, lastFCT_index)
                    'hp mode dependent horizons...
                    Select Case .Block(blk).BlockFunctionAnalytical.BlockStatisticalFunctionID
                        Case 15000, 15100, 15150, 15200, 17000, 17100, 17200
                            lastFCT_index = Min(oStm.oDtb.HDDVLoadedPeriods(iDDv.idx).LastLoadedPeriod - oStm.oDtb.DDe(iDDv.time).xMin + 1, lastFCT_index)
                    End Select
            End Select
            'Take a shortcut
            Dim auxFirstKnown As Integer = firstFCT_Index
            Dim auxLastKnown As Integer = lastFCT_index
            ' The forecast runs from the position after the last known one to wdataStartPointer,
            ' cut to dat's upper bound. If it would start past dat, the routine returns without
            ' writing.
            Dim startFCT As Integer = lastFCT_index + 1
            Dim finishFCT As Integer = wdataStartPointer
            If startFCT > dat.Length - 1 Then Exit Sub
            finishFCT = Min(finishFCT, dat.Length - 1)

            ' valsel is a 0-based copy of wSerie(auxFirstKnown to auxLastKnown), auxLastKnown -
            ' auxFirstKnown + 1 values.
            Dim valsel(auxLastKnown - auxFirstKnown) As Double
            Z_Common.MyCopyMemory(valsel, 0, wSerie, auxFirstKnown, auxLastKnown - auxFirstKnown + 1)
            Select Case .Block(blk).BlockFunctionAnalytical.BlockStatisticalFunctionID
                Case 15000
                    ' For the ARX IDs the horizon pernr is finishFCT - auxLastKnown, and the
                    ' Boolean flag passed is True only for 15100. A last known position of 30 and
                    ' a finish of 36 ask for 6 values.
                    Dim p1 As Boolean = False
                    'Misalligned by one (1) period onli in recorded vals. 20100122 unnecessary +1
                    pernr = finishFCT - auxLastKnown
                    '-------------------------------------------------------------------------- 
                    'This call includes the new code if num.of.obs. <= xyx (e.g.10) invokes HWinters method...
                    wResultPeriods = Z_Stats.StatsARXgetForecast(valsel, wBsfp, pernr, p1, covElementsList)
                    '-------------------------------------------------------------------------- 
                Case 15100
                    Dim p1 As Boolean = True
                    'Misalligned by one (1) period onli in recorded vals. 20100122 unnecessary +1
                    pernr = finishFCT - auxLastKnown
                    '-------------------------------------------------------------------------- 
                    'This call includes the new code if num.of.obs. <= 10 invokes HWinters method...
                    wResultPeriods = Z_Stats.StatsARXgetForecast(valsel, wBsfp, pernr, p1, covElementsList)
                    '--------------------------------------------------------------------------
                Case 15150
                    ' 15150 passes the whole wSerie with index bounds instead of valsel. When the
                    ' caller found a pPos, that position becomes the first forecast and history
                    ' starts at position 1.
                    If HWprimoFCT > 0 Then
                        startFCT = HWprimoFCT
                        firstFCT_Index = 1
                    End If
                    wResultPeriods = Z_Stats.StatsHoltWinters(oStm, wSerie, firstFCT_Index, auxLastKnown, startFCT, finishFCT, OBStime)


                Case 15200
                    'Misalligned by one (1) period onli in recorded vals. 20100122 unnecessary +1
                    Dim p1 As Boolean = False
                    pernr = finishFCT - auxLastKnown
                    '-------------------------------------------------------------------------- 
                    'This call includes the new code if num.of.obs. <= 10 invokes HWinters method...
                    wResultPeriods = Z_Stats.StatsARXgetForecast(valsel, wBsfp, pernr, p1, covElementsList)

                    '--------------------------------------------------------------------------
                Case 15300
                    Dim p1 As Boolean = False
                    'Misalligned by one (1) period onli in recorded vals. 20100122 unnecessary +1
                    pernr = finishFCT - auxLastKnown
                    '-------------------------------------------------------------------------- 
                    'This call includes the new code if num.of.obs. <= 10 invokes HWinters method...
                    wResultPeriods = Z_Stats.StatsARXgetForecast(valsel, wBsfp, pernr, p1, covElementsList)
                    '--------------------------------------------------------------------------

            End Select
            ' The result is indexed from 0 at startFCT, and writes outside the returned array or
            ' ValuesN are skipped by On Error Resume Next. An ID outside the cases leaves
            ' wResultPeriods Nothing, so nothing is written.
            On Error Resume Next   '20121008
            For iFromDat As Integer = startFCT To finishFCT
                If iFromDat > dat.Length - 1 Then Exit Sub
                If Not IsNothing(wResultPeriods) Then
                    If Winters = 1 Then
                        'wResultPeriods is only for forecasting in season
                        .ValuesN(dat(iFromDat), Occ) = wResultPeriods(iFromDat - startFCT)
                    Else
                        .ValuesN(Occ, dat(iFromDat)) = wResultPeriods(iFromDat - startFCT)
                    End If
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Builds wInfo with one line per relation in oStm.oDtb.DDr whose idxl equals the idx of entity
    ''' wDDe. Item wIdx is sought in that entity, and B_RelMoreGet gives the related master index
    ''' for the relation's offs. The master entity is then sought on that index, and when found the
    ''' line reads the master DDe's trimmed est, a colon and its description. Lines are joined with
    ''' vbLf, and wInfo stays empty when nothing matches.
    ''' </summary>
    Public Sub EseguiAllAbout(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal wDDe As Short, ByVal wIdx As Integer, ByRef wInfo As String)
        On Error Resume Next
        wInfo = String.Empty
        Dim wTmp As String
        Dim i, k As Integer
        Dim w As Short
        Dim wDdeReal As Integer

        ' Both wDDe and wIdx must be non-zero; Nothing equals 0 for these types.
        If wDDe = Nothing Or wIdx = Nothing Then
            Exit Sub
        End If

        ''Only searches outside entity level idx in files having entity as slave

        oStm.SessionDTB.oEnt(wDDe).Index = TYPES_DB.ENTindexEnum.idx
        For i = 1 To oStm.oDtb.DDrNr
            If oStm.oDtb.DDr(i).idxl = oStm.oDtb.DDe(wDDe).idx Then
                oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, wIdx)
                If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then
                    ' A k of 0 or less means no related master item for this relation, and no line
                    ' is added.
                    k = oStm.oDtb.ENT(wDDe).B_RelMoreGet(oStm.oDtb.DDr(i).offs, wIdx)
                    If k > 0 Then
                        wDdeReal = k
                        ' The master entity slot comes from EntTbl(idxm), and its index is set to
                        ' idx before BIdxSeek, as for wDDe above.
                        oStm.SessionDTB.oEnt(oStm.oDtb.EntTbl(oStm.oDtb.DDr(i).idxm)).Index = TYPES_DB.ENTindexEnum.idx
                        oStm.oDtb.ENT(oStm.oDtb.EntTbl(oStm.oDtb.DDr(i).idxm)).BIdxSeek(oStm, wDdeReal)
                        If Not oStm.SessionDTB.oEnt(oStm.oDtb.EntTbl(oStm.oDtb.DDr(i).idxm)).NoMatch Then
                            ' The label is the est of the first DDe whose idx equals idxm.
                            For w = 1 To oStm.oDtb.DDeNr
                                If oStm.oDtb.DDe(w).idx = oStm.oDtb.DDr(i).idxm Then
                                    wTmp = Trim(oStm.oDtb.DDe(w).est)
                                    Exit For
                                End If
                            Next w
                            Dim wDesc As String = oStm.oDtb.ENT(oStm.oDtb.EntTbl(oStm.oDtb.DDr(i).idxm)).B_DescGet(oStm, False)
                            wInfo = wInfo & vbLf & wTmp & ": " & wDesc
                        End If
                    End If
                End If
            End If
        Next i
        ' Drops the leading vbLf: vbLf & "A: x" & vbLf & "B: y" becomes "A: x" & vbLf & "B: y".
        If Len(wInfo) > 1 Then wInfo = Mid(wInfo, 2)


    End Sub
End Module
