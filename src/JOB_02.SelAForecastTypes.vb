' Selects which stored cells of a source data view feed a job's target key set, forecasts observed
' time series, and decides which layout blocks take part in pattern checking. SelADo4TENiMapDo
' walks the pages stored under one source key, decodes the trailing indices of each set cell, and
' filters them through DDeSelA. It passes each surviving cell to SelADo4TENiMapDoDo, which maps it
' onto the target dimensions and registers the resulting key in BAR5TEN. The two BoardWinters
' functions choose ARIMA or Winters by series length; BoardWinters first drops singular-period
' columns when the custom time entity is compliant. JOBtpLstClass runs one of two Check overloads
' in its constructor, and Checked becomes True only when a check has actually run.
Option Strict Off
Imports BoardSharedStructures
Imports BoardSharedStructures.enums
Imports COMMON_TYPES_NET
Imports TYPES_DB
Imports TYPES_Layout
Imports COMMON_TYPES_D
Imports COMMON_GEN
Imports BeamTSL.BtsLearning
Partial Public Module JOB_02
    Partial Public NotInheritable Class JLayClass
        ''' <summary>
        ''' Expands one source key (arr3) into every selected cell stored under it in map iMap0, and
        ''' sends each qualifying cell's full index vector on to SelADo4TENiMapDoDo. The three
        ''' handled view types differ only in which page getter they call.
        ''' </summary>
        Private Sub SelADo4TENiMapDo(iMap0 As Short, oStm As oStmType, arr3 As UInteger(), iBlkPointer As Short, oDDv As DDvType,
                              DDeTgt As Short(),
                              _CurToTgtBol As Boolean(),
                              _CurToTgtPos As Short(),
                              _CurToTgtRel As Short(),
                              _CurInTgtDDe As Short(),
                              _CurToTgtRelOff As Short(),
                              ReferToBlk As Integer())
            ' SidxsCur is indexed by dimension number from 1, so slot 0 stays unused. Slots
            ' 1..nrd_H come from arr3, shifted by one. The trailing slots are overwritten for
            ' every cell, so a single array is reused across all calls to SelADo4TENiMapDoDo.
            Dim SidxsCur (oDDv.Dims.nrd) As Integer, _Exit As Boolean

            For i As Short = 1 To oDDv.Dims.nrd_H
                SidxsCur (i) = arr3(i-1)
            Next
            ' Looks up the stored key for arr3 in this map's dictionary; the page getters below
            ' use it to find the pages of that key.
            Dim referredKey = oDDv.BAR5TEN.tenDICS (iMap0) (arr3)

            Select oDDv.typ
                ' Variable views read the baseline page through PageGet_S.
                Case TYPE_.JVAR_
                    Dim tenDDj = oDDv.BAR5TEN.tenDDj
                    Dim page = oDDv.BAR5TEN.PageGet_S(iMap0, referredKey, VarianceModeEnum.BaseLine)
                    For Each pageKey In page.cptr.Keys
                        ' A whole page is skipped unless its entry in JarrModListTgtTEN is
                        ' InStatus.
                        If JarrModListTgtTEN(iMap0) (pageKey).InStatus Then
                            Dim pageCbits = page.cptr (pageKey).bits
                            For lCtgr As Short = 0 To oDDv.h_FLD_UB
                                If pageCbits (lCtgr) = False Then Continue For
                                ' Flat cell position, page by page. For example, with h_FLD_NR 8,
                                ' page 3 and field 5 give 29. If K_JARR were 16, that value would
                                ' sit in chunk 1 at offset 13 of Arr5.
                                Dim tenPos = pageKey * oDDv.h_FLD_NR + lCtgr
                                Dim Sidxs0 () As Integer
                                ' EngineBit picks which packed store holds the cell. The 16-bit
                                ' store is read as UInteger and the others as ULong, and each
                                ' store's SidxsOf decodes the value into the trailing dimension
                                ' indices.
                                Select Case tenDDj.EngineBit
                                    Case boardSharedStructures.EngineBit.Engine16bit
                                        Dim sparseVal16bit As UInteger = tenDDj.JAR5T1Ds(iMap0).Arr5(tenPos \ K_JARR)(tenPos Mod K_JARR)
                                        Sidxs0 = tenDDj.JAR5T1Ds(iMap0).SidxsOf(sparseVal16bit)
                                    Case boardSharedStructures.EngineBit.Engine32bit
                                        Dim SidxsCur64bit As ULong = tenDDj.JAR5T2Ds(iMap0).Arr5(tenPos \ K_JARR)(tenPos Mod K_JARR)
                                        Sidxs0 = tenDDj.JAR5T2Ds(iMap0).SidxsOf(SidxsCur64bit)
                                    Case boardSharedStructures.EngineBit.Engine48bit
                                        Dim SidxsCur64bit As ULong = tenDDj.JAR5T3Ds(iMap0).Arr5(tenPos \ K_JARR)(tenPos Mod K_JARR)
                                        Sidxs0 = tenDDj.JAR5T3Ds(iMap0).SidxsOf(SidxsCur64bit)
                                    Case boardSharedStructures.EngineBit.Engine64bit
                                        Dim SidxsCur64bit As ULong = tenDDj.JAR5T4Ds(iMap0).Arr5(tenPos \ K_JARR)(tenPos Mod K_JARR)
                                        Sidxs0 = tenDDj.JAR5T4Ds(iMap0).SidxsOf(SidxsCur64bit)
                                    Case boardSharedStructures.EngineBit.Engine_Empty
                                        ' not occurring anyhow
                                End Select
                                ' The decoded indices fill SidxsCur from slot nrd_H+1, so their
                                ' count must reach slot nrd.
                                array.Copy(Sidxs0, 0, SidxsCur, oDDv.Dims.nrd_H + 1, Sidxs0.Length)
                                _Exit = False
                                ' Every trailing index must have selection byte 1 in DDeSelA for
                                ' its entity. The first index that does not drops the cell.
                                For i2 As Short = oDDv.Dims.nrd_H + 1 To oDDv.Dims.nrd
                                    If DDeSelA (oDDv.Dims.DDe(i2)) (SidxsCur (i2)) <> 1 Then
                                        _Exit = True
                                        Exit For
                                    End If
                                Next
                                If _Exit Then
                                    Continue For
                                End If
                                ' The block pointer is passed on one higher than received.
                                SelADo4TENiMapDoDo(iMap0, oStm, iBlkPointer + 1, oDDv, DDeTgt, SidxsCur, _CurToTgtBol, _CurToTgtPos, _CurToTgtRel, _CurInTgtDDe, _CurToTgtRelOff, ReferToBlk)
                            Next
                        End If
                    Next
                ' Grid and filter views read the baseline page through PageGet_D; the cell
                ' handling matches the variable case.
                Case TYPE_.JGRID_, TYPE_.JFILt_
                    Dim tenDDj = oDDv.BAR5TEN.tenDDj
                    Dim page = oDDv.BAR5TEN.PageGet_D(iMap0, referredKey, VarianceModeEnum.BaseLine)
                    For Each pageKey In page.cptr.Keys
                        If JarrModListTgtTEN(iMap0) (pageKey).InStatus Then
                            Dim pageCbits = page.cptr (pageKey).bits
                            For lCtgr As Short = 0 To oDDv.h_FLD_UB
                                If pageCbits (lCtgr) = False Then Continue For
                                Dim tenPos = pageKey * oDDv.h_FLD_NR + lCtgr
                                Dim SidxsCur2() As Integer
                                Select Case tenDDj.EngineBit
                                    Case boardSharedStructures.EngineBit.Engine16bit
                                        Dim sparseVal16bit As UInteger = tenDDj.JAR5T1Ds(iMap0).Arr5(tenPos \ K_JARR)(tenPos Mod K_JARR)
                                        SidxsCur2 = tenDDj.JAR5T1Ds(iMap0).SidxsOf(sparseVal16bit)
                                    Case boardSharedStructures.EngineBit.Engine32bit
                                        Dim sparseVal64bit As ULong = tenDDj.JAR5T2Ds(iMap0).Arr5(tenPos \ K_JARR)(tenPos Mod K_JARR)
                                        SidxsCur2 = tenDDj.JAR5T2Ds(iMap0).SidxsOf(sparseVal64bit)
                                    Case boardSharedStructures.EngineBit.Engine48bit
                                        Dim sparseVal64bit As ULong = tenDDj.JAR5T3Ds(iMap0).Arr5(tenPos \ K_JARR)(tenPos Mod K_JARR)
                                        SidxsCur2 = tenDDj.JAR5T3Ds(iMap0).SidxsOf(sparseVal64bit)
                                    Case boardSharedStructures.EngineBit.Engine64bit
                                        Dim sparseVal64bit As ULong = tenDDj.JAR5T4Ds(iMap0).Arr5(tenPos \ K_JARR)(tenPos Mod K_JARR)
                                        SidxsCur2 = tenDDj.JAR5T4Ds(iMap0).SidxsOf(sparseVal64bit)
                                    Case boardSharedStructures.EngineBit.Engine_Empty
                                        ' not occurring anyhow
                                End Select
                                array.Copy(SidxsCur2, 0, SidxsCur, oDDv.Dims.nrd_H + 1, SidxsCur2.Length)
                                _Exit = False
                                For i2 As Short = oDDv.Dims.nrd_H + 1 To oDDv.Dims.nrd
                                    If DDeSelA (oDDv.Dims.DDe(i2)) (SidxsCur (i2)) <> 1 Then
                                        _Exit = True
                                        Exit For
                                    End If
                                Next
                                If _Exit Then
                                    Continue For
                                End If
                                SelADo4TENiMapDoDo(iMap0, oStm, iBlkPointer + 1, oDDv, DDeTgt, SidxsCur, _CurToTgtBol, _CurToTgtPos, _CurToTgtRel, _CurInTgtDDe, _CurToTgtRelOff, ReferToBlk)
                            Next
                        End If
                    Next
                ' Input views read their page through PageGet_I, with no variance mode; the cell
                ' handling is otherwise the same.
                Case TYPE_.JINPT_
                    Dim tenDDj = oDDv.BAR5TEN.tenDDj
                    Dim page = oDDv.BAR5TEN.PageGet_I(iMap0, referredKey)
                    For Each pageKey In page.cptr.Keys
                        If JarrModListTgtTEN(iMap0) (pageKey).InStatus Then
                            Dim pageCbits = page.cptr (pageKey).bits
                            For lCtgr As Short = 0 To oDDv.h_FLD_UB
                                If pageCbits (lCtgr) = False Then Continue For
                                Dim tenPos = pageKey * oDDv.h_FLD_NR + lCtgr
                                Dim SidxsCur2() As Integer
                                Select Case tenDDj.EngineBit
                                    Case boardSharedStructures.EngineBit.Engine16bit
                                        Dim sparseVal16bit As UInteger = tenDDj.JAR5T1Ds(iMap0).Arr5(tenPos \ K_JARR)(tenPos Mod K_JARR)
                                        SidxsCur2 = tenDDj.JAR5T1Ds(iMap0).SidxsOf(sparseVal16bit)
                                    Case boardSharedStructures.EngineBit.Engine32bit
                                        Dim sparseVal64bit As ULong = tenDDj.JAR5T2Ds(iMap0).Arr5(tenPos \ K_JARR)(tenPos Mod K_JARR)
                                        SidxsCur2 = tenDDj.JAR5T2Ds(iMap0).SidxsOf(sparseVal64bit)
                                    Case boardSharedStructures.EngineBit.Engine48bit
                                        Dim sparseVal64bit As ULong = tenDDj.JAR5T3Ds(iMap0).Arr5(tenPos \ K_JARR)(tenPos Mod K_JARR)
                                        SidxsCur2 = tenDDj.JAR5T3Ds(iMap0).SidxsOf(sparseVal64bit)
                                    Case boardSharedStructures.EngineBit.Engine64bit
                                        Dim sparseVal64bit As ULong = tenDDj.JAR5T4Ds(iMap0).Arr5(tenPos \ K_JARR)(tenPos Mod K_JARR)
                                        SidxsCur2 = tenDDj.JAR5T4Ds(iMap0).SidxsOf(sparseVal64bit)
                                    Case boardSharedStructures.EngineBit.Engine_Empty
                                        ' not occurring anyhow
                                End Select
                                array.Copy(SidxsCur2, 0, SidxsCur, oDDv.Dims.nrd_H + 1, SidxsCur2.Length)
                                _Exit = False
                                For i2 As Short = oDDv.Dims.nrd_H + 1 To oDDv.Dims.nrd
                                    If DDeSelA (oDDv.Dims.DDe(i2)) (SidxsCur (i2)) <> 1 Then
                                        _Exit = True
                                        Exit For
                                    End If
                                Next
                                If _Exit Then
                                    Continue For
                                End If
                                SelADo4TENiMapDoDo(iMap0, oStm, iBlkPointer + 1, oDDv, DDeTgt, SidxsCur, _CurToTgtBol, _CurToTgtPos, _CurToTgtRel, _CurInTgtDDe, _CurToTgtRelOff, ReferToBlk)
                            Next
                        End If
                    Next
                ' These view types contribute no cells.
                Case TYPE_.JSPAR_, TYPE_.JFORM_, TYPE_.JGRAF_
                Case Else
            End Select
        End Sub
        ''' <summary>
        ''' Turns one source cell's index vector into a key of the target view and adds it to
        ''' BAR5TEN(iMap0) when absent, with an empty dictionary as its value. The _CurToTgt arrays,
        ''' indexed by source dimension, describe how each source dimension maps onto the target.
        ''' </summary>
        Private Sub SelADo4TENiMapDoDo(iMap0 As Short, oStm As oStmType, iBlk As Short, oDDv As DDvType, DDeTgt As Short(),
                                       SidxsCur() As Integer,
                              _CurToTgtBol As Boolean(),
                              _CurToTgtPos As Short(),
                              _CurToTgtRel As Short(),
                              _CurInTgtDDe As Short(),
                              _CurToTgtRelOff As Short(),
                              ReferToBlk As Integer())
            ' A fresh array on every call, so it can be stored directly as a dictionary key.
            Dim Sidxs() As UInteger = New UInteger(oDDvTgt.Dims.nrd_H - 1) {}
            Dim _Exit = false
            ' Compile referred KEy
            For i As Short = 1 To oDDv.Dims.nrd
                ' Source dimensions with a False flag have no target counterpart. _CurToTgtPos is
                ' 1-based, hence the minus one.
                If Not _CurToTgtBol (i) Then continue for
                Dim DDeIdxTgt As Short = _CurToTgtPos (i) - 1
                ' A zero relation copies the index unchanged. Otherwise B_RelMoreGet, called with
                ' the relation offset, translates it. A result of 0 means no related element, and
                ' the whole key is abandoned once the loop ends.
                If _CurToTgtRel (i) = 0 Then
                    Sidxs (DDeIdxTgt) = SidxsCur (i)
                Else
                    Dim SidxV As Integer = SidxsCur (i)
                    Sidxs (DDeIdxTgt) = oDtb.ENT (oDDv.Dims.DDe(i)).B_RelMoreGet (_CurToTgtRelOff (i), SidxV)
                    If Sidxs (DDeIdxTgt) = 0 Then _Exit = true
                End If
            Next
            If _Exit Then Return
            ' A view without time adds its key once. An existing key keeps its stored dictionary.
            If oDDv.time = 0 Then
                If Not BAR5TEN(iMap0).ContainsKey(Sidxs) Then BAR5TEN(iMap0).add(Sidxs, new dictionary (of integer,list (of double())))
            Else
                ' Views with time add one key per PatternTimeReplace entry, with slot 0 replaced
                ' by it. For example, key {7,3,12} with entries {101,102} yields {101,3,12} and
                ' {102,3,12}.
                For each t In PatternTimeReplace
                    Dim SidxsAdd() As UInteger = New UInteger(oDDvTgt.Dims.nrd_H - 1) {}
                    array.Copy(Sidxs, SidxsAdd, oDDvTgt.Dims.nrd_H)
                    SidxsAdd (0) = t
                    If Not BAR5TEN(iMap0).ContainsKey(SidxsAdd) Then BAR5TEN(iMap0).add(SidxsAdd, new dictionary (of integer,list (of double())))
                Next
            End If
        End Sub
        ''' <summary>
        ''' Forecasts PeriodsNrForecast periods from the loaded observations, without filtering out
        ''' any time columns.
        ''' </summary>
        Private Function BoardWinters_(oStm As oStmType, ts As TsCls, BtsL As BtsLearningCls) As Double()
            Dim Bini = BtsL.LastLoadedPeriod + BtsL.PeriodsNrForecast
            Dim _lastLoaded = BtsL.LastLoadedPeriod + 1
            Dim _firstLoaded = BtsL.FirstLoadedPeriod
            Dim iPF = BtsL.PeriodsNrForecast
            Dim iPAYr = oStm.oDtb.DDe (BtsL.OBStime).nrPyear
            ' Yt and Ft are indexed 0..Bini, so each observation sits at its own period number.
            ' _lastLoaded - _firstLoaded values are copied, starting at _firstLoaded.
            Dim Yt (Bini) As Double, Ft (Bini) As Double
            Array.Copy (ts.ObservedValues, 0, Yt, _firstLoaded, _lastLoaded - _firstLoaded)
            ' The span checked is one more than the number of copied values. With FirstLoaded 1
            ' and 12 periods per year, LastLoaded 23 gives 24 <= 24 and uses ARIMA, while
            ' LastLoaded 24 gives 25 and uses Winters.
            If (_lastLoaded - _firstLoaded + 1 <= iPAYr * 2) Then
                Frcst_Do_ArimaDo (oStm, Yt, Ft, _lastLoaded, iPAYr, Bini, 0.0F, false, true)
            Else
                Frcst_Do_WintersDo (oStm, Yt, Ft, _lastLoaded, iPAYr, Bini, 0.0F, 0.0F, 0.0F)
            End If
            Dim Output (iPF - 1) As Double
            ' The forecast begins at _lastLoaded, the first period after the data, and runs for
            ' iPF periods.
            Array.Copy (Ft, _lastLoaded, Output, 0, iPF)
            Return Output
        End Function
        ''' <summary>
        ''' Same forecast as BoardWinters_, except that for a compliant custom time entity it first
        ''' drops observed columns whose code matches the singular-period mask, then repacks the
        ''' remaining values.
        ''' </summary>
        Private Function BoardWinters(oStm As oStmType, ts As TsCls, BtsL As BtsLearningCls) As Double()
            Dim Bini = BtsL.LastLoadedPeriod + BtsL.PeriodsNrForecast
            Dim _lastLoaded = BtsL.LastLoadedPeriod + 1
            Dim _firstLoaded = BtsL.FirstLoadedPeriod
            Dim iPF = BtsL.PeriodsNrForecast
            Dim iPAYr = oStm.oDtb.DDe (BtsL.OBStime).nrPyear
            ' Makes a copy since ts.ObservedValues catch values for any Custom combination age
            Dim Yt (Bini) As Double, Ft (Bini) As Double

            ' A non-compliant time entity follows exactly the BoardWinters_ path.
            If Not oStm.oDtb.DDe (BtsL.OBStime).CustomTimeEntity.Compliant Then
                Array.Copy (ts.ObservedValues, 0, Yt, _firstLoaded, _lastLoaded - _firstLoaded)
                If (_lastLoaded - _firstLoaded + 1 <= iPAYr * 2) Then
                    Frcst_Do_ArimaDo (oStm, Yt, Ft, _lastLoaded, iPAYr, Bini, 0.0F, false, true)
                Else
                    Frcst_Do_WintersDo (oStm, Yt, Ft, _lastLoaded, iPAYr, Bini, 0.0F, 0.0F, 0.0F)
                End If
                Dim Output (iPF - 1) As Double
                Array.Copy (Ft, _lastLoaded, Output, 0, iPF)
                Return Output
            End If
            Dim OBSblk = BtsL.OBSblk
            Dim ToKillVV As New HashSet (Of Integer)
            ' Observed values start in the column just after the observation block's Bini.
            Dim ValuesInputStart0 As Integer = oStm.oLay.Block (OBSblk).Bini + 1
            Dim YearStart As Short
            Dim YearLength As Short
            YearStart = oStm.oDtb.DDe (BtsL.OBStime).CustomTimeEntity.YearStart0
            YearLength = oStm.oDtb.DDe (BtsL.OBStime).CustomTimeEntity.YearLength
            Dim _code As String
            Dim iBase = 0
            ' The code is read only after the session entity points at that column's element. A
            ' start whose code does not end in "01" is moved one column on.
            oStm.SessionDTB.oEnt (BtsL.OBStime).Sidx = oStm.oLay.ValuesCOL (ValuesInputStart0).eidx
            _code = oStm.oDtb.ENT (BtsL.OBStime).B_CodeGet (oStm)
            If Not _code.EndsWith ("01") Then
                ValuesInputStart0 += 1
            End If
            ' Handle last years yearly values
            oStm.SessionDTB.oEnt (BtsL.OBStime).Sidx = oStm.oLay.ValuesCOL (ValuesInputStart0).eidx
            _code = oStm.oDtb.ENT (BtsL.OBStime).B_CodeGet (oStm)
            If Not _code.EndsWith ("01") Then
                ValuesInputStart0 += 1
            End If
            Dim YtBig (BtsL.PeriodsNrObserved - 1 + BtsL.PeriodsNrForecast) As Double
            _firstLoaded = 0
            ' Only columns marked "V" are considered. The session entity is repointed for each
            ' column so that B_CodeGet returns that column's code.
            For j As Integer = oStm.oLay.Block (OBSblk).Bini + 1 To oStm.oLay.Block (OBSblk).Bini + BtsL.PeriodsNrObserved
                If oStm.oLay.ValuesCOL (j).LTVG = "V" Then
                    oStm.SessionDTB.oEnt (BtsL.OBStime).Sidx = oStm.oLay.ValuesCOL (j).eidx
                    _code = oStm.oDtb.ENT (BtsL.OBStime).B_CodeGet (oStm)
                    ' The year part (YearLength characters from YearStart) is replaced by four
                    ' carets. For example, "2021-00" with YearStart 0 and YearLength 4 becomes
                    ' "^^^^-00", and that column is dropped if this equals SingularPeriodMask.
                    If _code.Substring (0, YearStart) & "^^^^" & _code.Substring (YearStart + YearLength) =
                       oStm.oDtb.DDe (BtsL.OBStime).CustomTimeEntity.SingularPeriodMask Then
                        ToKillVV.Add (j)
                    Else
                        iBase += 1
                        If _firstLoaded = 0 Then _firstLoaded = iBase
                        ' Kept values are packed from index 1, so the gaps left by dropped columns
                        ' close up. _firstLoaded becomes 1 at the first kept value.
                        YtBig (iBase) = ts.ObservedValues (j - 2)
                    End If
                End If
            Next
            ' Bounds are recomputed from the kept count. For example, 26 columns with 2 dropped
            ' give iBase 24, a forecast of 6 gives Bini 30, and the span 25 > 24 uses Winters.
            Bini = iBase + BtsL.PeriodsNrForecast
            _lastLoaded = iBase + 1
            ' ReDim Preserve keeps the packed values and trims or extends the array to Bini. Ft is
            ' recreated zero-filled at the new size.
            ReDim Preserve YtBig (Bini)
            ReDim Ft (Bini)
            If (_lastLoaded - _firstLoaded + 1 <= iPAYr * 2) Then
                Frcst_Do_ArimaDo (oStm, YtBig, Ft, _lastLoaded, iPAYr, Bini, 0.0F, false, true)
            Else
                Frcst_Do_WintersDo (oStm, YtBig, Ft, _lastLoaded, iPAYr, Bini, 0.0F, 0.0F, 0.0F)
            End If

            Dim Output1 (iPF - 1) As Double
            Array.Copy (Ft, _lastLoaded, Output1, 0, iPF)
            Return Output1
        End Function
    End Class
    ''' <summary>
    ''' Per-page state: InStatus gates the whole page in SelADo4TENiMapDo, and SelJ holds one byte
    ''' per field 0..FLD_UB.
    ''' </summary>
    Public NotInheritable Class JarrModType
        Public InStatus As Boolean
        Public SelJ() As Byte
        Public Sub New(FLD_UB As Integer)
            SelJ = New Byte(FLD_UB) {}
        End Sub
    End Class
    ''' <summary>
    ''' Same as JarrModType, plus BigX, an (nrj+1) by (FLD_UB+1) integer grid.
    ''' </summary>
    Public NotInheritable Class JarrModAlignType
        Public InStatus As Boolean
        Public SelJ() As Byte
        Public BigX(,) As Integer
        Public Sub New(FLD_UB As Integer, nrj As Short)
            SelJ = New Byte(FLD_UB) {}
            BigX = New Integer(nrj, FLD_UB) {}
        End Sub
    End Class
    ''' <summary>
    ''' Holds parallel object and flag buffers, one slot per field of the view.
    ''' </summary>
    Public NotInheritable Class JOBAlignBufClass
        Public wrecX() As Object
        Public boolX() As Boolean
        Public Sub New(oDDv As DDvType)
            ' For a running MxDyn view of type 10, both buffers get a fixed 16385 slots instead of
            ' one per field.
            If oDDv.MxDynRunning AndAlso oDDv.typ = 10 Then
                wrecX = New Object(16384) {}
                boolX = New Boolean(16384) {}
                Return
            End If
            wrecX = New Object(oDDv.h_FLD_NR - 1) {}
            boolX = New Boolean(oDDv.h_FLD_NR - 1) {}
        End Sub
    End Class
    Partial Public NotInheritable Class JOBtpLstClass
        ''' <summary>
        ''' oDDvTgt is the job's target view. DDeSelA maps an entity to selection bytes indexed by
        ''' element, where 1 means selected.
        ''' </summary>
        Private oDDvTgt As DDvType
        Private DDeSelA As Dictionary(Of Short, Byte()) = new Dictionary (of Short, Byte())
        Private tpLst As New List(Of Decimal)

        ''' <summary>
        ''' Gathers layout and target-view context, then fills BlkChecked with the blocks eligible
        ''' for pattern handling.
        ''' </summary>
        Public Sub New(_oStm As oStmType, tpEntsList As List(Of Integer))
            oStm = _oStm
            oDtb = oStm.oDtb : oLay = oStm.oLay
            oDDvTgt = oStm.oDtb.DDv (oStm.SessionDTB.oJob.JOBtargetDDv)
            Checked = False
            ' Summarizing jobs, active rules, or fewer than two pattern entities leave Checked
            ' False and BlkChecked unassigned. Or evaluates all three conditions, so tpEntsList
            ' must not be Nothing.
            If oStm.SessionDTB.oJob.JOBsummarizing = True Or oStm.oLay.RuleOn > 0 Or tpEntsList.Count < 2 Then Exit Sub
            If oStm.SessionDTB.oJob.JOBdisablePatternAdvancedMode Then
                BlkChecked = Check()
            Else
                BlkChecked = Check(tpEntsList, oStm.SessionDTB.oJob.JOBtargetBlk)
            End If
            Checked = True
        End Sub
        ''' <summary>
        ''' Returns every block number 1..BlockNr when all qualifying views share the same trailing
        ''' dimensions, and an empty list otherwise.
        ''' </summary>
        Private Function Check() As List(Of short)
            Dim BlkChecked As New List (of short )
            Dim _match as Boolean = false
            Try
                Dim DDvHistG_Types As New List (of DDvType)
                For _block As short = 1 To oLay.BlockNr
                    ' Blocks are added before any filter, so a success returns all blocks, not
                    ' only the matching ones.
                    BlkChecked.Add(_block)
                    If oLay.Block (_block).DDv <= 0 Then Continue For
                    Dim tmpDDv = oDtb.DDv (oLay.Block (_block).DDv)
                    If DDvHistG_Types.Contains (tmpDDv) Then continue for
                    If tmpDDv.prot <> 0 Then Continue For
                    ' A view qualifies only if it is unprotected, not already collected, and has
                    ' as many non-leading dimensions (nrd - nrj) as the target.
                    If tmpDDv.Dims.nrd - tmpDDv.Dims.nrj <> oDDvTgt.Dims.nrd - oDDvTgt.Dims.nrj Then continue  for
                    DDvHistG_Types.Add (tmpDDv)
                Next
                If DDvHistG_Types.Count = 0 Then
                    Return New List(of Short)
                End If
                ' _match starts False and is set only inside a pair comparison. With a single
                ' qualifying view no pair exists, so the result is empty; at least two distinct
                ' views are needed.
                For _DDv1 As Short = 0 To DDvHistG_Types.Count - 1
                    For _DDv2 As Short = _DDv1 + 1 To DDvHistG_Types.Count - 1
                        If DDvHistG_Types (_DDv1).Dims.nrd - DDvHistG_Types (_DDv1).Dims.nrj = DDvHistG_Types (_DDv2).Dims.nrd - DDvHistG_Types (_DDv2).Dims.nrj Then
                            _match = True
                            For iDD_Tgt As Short = DDvHistG_Types (_DDv1).Dims.nrj + 1 To DDvHistG_Types (_DDv1).Dims.nrd
                                ' The trailing dimensions are aligned at their ends. With nrj 2
                                ' against nrj 1, dimensions 3, 4 and 5 are compared with 2, 3 and
                                ' 4.
                                Dim iDD_tmp As Short = iDD_Tgt - (DDvHistG_Types (_DDv1).Dims.nrj - DDvHistG_Types (_DDv2).Dims.nrj)
                                If DDvHistG_Types (_DDv1).Dims.DDe (iDD_Tgt) <> DDvHistG_Types (_DDv2).Dims.DDe (iDD_tmp) Then
                                    _match = False
                                    Exit For
                                End If
                            Next
                        End If
                        If Not _match Then
                            Exit For
                        End If
                    Next
                    If Not _match Then Exit For
                Next
                If _match Then
                    Return BlkChecked
                Else
                    Return New List(of Short)
                End If
            Catch ex As Exception
                ' Any exception yields an empty list, the same as a failed match.
                Return New List(of Short)
            End Try
        End Function
        ''' <summary>
        ''' Returns the data blocks whose non-leading dimensions are exactly as many as the pattern
        ''' entities, each found in tpEntsList. JOBtargetBlk plays no part.
        ''' </summary>
        Private Function Check(tpEntsList As List(Of Integer), JOBtargetBlk As Short) As List(Of Short)
            Dim _match = New Boolean
            Dim BlkChecked As New List (of short )
            Dim DDvTime = false, DDvNotTime = False
            Try
                If tpEntsList.Count <= 1 Then Return new List(of short)
                For iBlock As Short = 1 To oLay.BlockNr
                    If oLay.Block (iBlock).DDv <= 0 Then Continue For
                    Dim tmpDDv = oDtb.DDv (oLay.Block (iBlock).DDv)
                    ' The time flags are set before the protection filter, so non-data blocks
                    ' count toward them too. RecursionCase sets DDvTime, and any other positive
                    ' time sets DDvNotTime.
                    If tmpDDv.time = TimeYesCls.RecursionCase Then
                        DDvTime = True
                    ElseIf tmpDDv.time > 0 Then
                        DDvNotTime = True
                    End If
                    If tmpDDv.prot <> TYPE_DBtblType.Data_ Then Continue For
                    _match = True
                    ' Membership is checked one way only. Dimensions {5,5} therefore pass against
                    ' list {5,7}, since the count matches and each dimension is present.
                    If tmpDDv.Dims.nrd - tmpDDv.Dims.nrj <> tpEntsList.Count Then
                        _match = False
                    Else
                        For iDD_Pattern As short = tmpDDv.Dims.nrj + 1 To tmpDDv.Dims.nrd
                            If Not tpEntsList.Contains (tmpDDv.Dims.DDe (iDD_Pattern)) Then
                                _match = False
                                Exit For
                            End If
                        Next
                    End If
                    If _match Then
                        BlkChecked.Add (iBlock)
                    End If
                Next
                ' When both time flags are set, no block qualifies.
                If DDvTime And DDvNotTime Then Return New List(of Short)
                Return BlkChecked
            Catch ex As Exception
                Return New List(of Short)
            End Try
        End Function

    End Class
End Module
