' Moves key/value pairs from temporary per-page read buffers into the paged stores for double,
' integer, text and date data, and also totals the paged and flat values and routes period
' clearing by data type. Each conversion walks the read buffer by page index. It reuses a stored
' page when the index already exists and builds a new one otherwise, appends the pairs in key
' order, stores the page and then drops the buffer. When the four historic-delta conditions hold,
' each written value is also marked in a bits-and-values container fetched per page and block.
' Only the double path keeps variance pages in step with the main page. All methods read shared
' state through oDDv and iMap0, and each conversion sets its read buffer to Nothing, so a second
' call needs a refilled buffer.
Imports BEng
Imports BoardSharedStructures

Namespace Global.BEng
Partial Public Module TYPES_DB
    Partial Public Class BAR5TENtypeMAP

#Region "ConvertToHBMPdo"

        Private Sub ConvertToHBMPdo_D(ByVal oStm As oStmType, ByVal DataReadMode As DataReadModeEnum)
            ' Outer list index is the page number; each inner list holds the pairs read for that
            ' page, possibly empty.
            Dim iMapReadContainerTMP As List(Of List(Of Z_Test.tenKeyValPair(Of Double))) = oDDv.BAR5TEN.tmpREAD_D(iMap0)
            Dim wrecPage As List(Of Z_Test.BAR5TENpageTypeD) = oDDv.BAR5TEN.tenHBMP_D(iMap0)
            ' Page indices above this one have no stored page yet; with three stored pages
            ' iLastPage is 2, so buffer index 3 gets a new page.
            Dim iLastPage As Integer = oDDv.BAR5TEN.tenHBMP_D(iMap0).Count - 1
            Dim wrecPageClone As Z_Test.BAR5TENpageTypeD
            Dim wrecTmpPage As Z_Test.BAR5TENpageTypeD
            Dim iMap32Nr As UInt32()
            Dim wrecVarARR32 As Dictionary(Of UInt32, UInt32())
            Dim typContainer As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType
            ' Historic deltas are written only when all four conditions are true; AndAlso stops at
            ' the first false one.
            Dim bAddToHistoricDelta As Boolean = oStm.oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider AndAlso oDDv.iBiggest AndAlso oDDv.tmpLocalCube = False
            ' Both trackers start at -1 so the first written pair always fetches a container.
            Dim iPreviousPage As Integer = -1
            Dim iPreviousBlock As Integer = -1
            ' AddLast is told to merge only in Merge mode; every other mode passes False.
            Dim iMergeFlag As Boolean = (DataReadMode = DataReadModeEnum.Merge)
            Dim bVariancesExist As Boolean = (oDDv.tenVarianceList.Count > 0)

            ' The page-to-key lookup is fetched once and is needed both for delta containers and
            ' for variance keys; it is indexed only under these same conditions.
            If bAddToHistoricDelta OrElse bVariancesExist Then
                wrecVarARR32 = VARtenDICSreversedGet()
            End If

            For iFldN As Integer = 0 To iMapReadContainerTMP.Count - 1
                ' A nonzero Count converts to True, so pages with no read pairs are skipped
                ' entirely and keep their stored state.
                If iMapReadContainerTMP(iFldN).Count Then
                    Dim bVarianceMergeNeeded As Boolean = False
                    If iFldN > iLastPage Then
                        'new page
                        bVarianceMergeNeeded = False
                        wrecTmpPage = New Z_Test.BAR5TENpageTypeD(oDDv.h_FLD_NR)
                    Else
                        'existing page
                        bVarianceMergeNeeded = True
                        ' Existing page is fetched without variance mode so the main values are
                        ' what get extended.
                        wrecTmpPage = oDDv.BAR5TEN.PageGet_D(iMap0, iFldN, VarianceModeEnum.None)
                        If DataReadMode <> DataReadModeEnum.Replace Then
                            ' The clone is taken before any new pair is added, so it holds the
                            ' page as it was before this read; it is made only for existing pages
                            ' outside Replace mode.
                            If bVariancesExist Then wrecPageClone = VarGetClone_hbmp_D(wrecTmpPage)
                        End If
                    End If
                    Dim wrecPageType As List(Of Z_Test.tenKeyValPair(Of Double)) = iMapReadContainerTMP(iFldN)
                    ' Pairs are sorted by ascending key before being handed to AddLast one by one.
                    wrecPageType.Sort(Function(x, y) x.Key.CompareTo(y.Key))
                    For Each KvP_In In wrecPageType
                        wrecTmpPage.AddLast(KvP_In.Key, KvP_In.Value, iMergeFlag)
                        If bAddToHistoricDelta Then
                            ' A container is reused while consecutive keys stay on the same page
                            ' and in the same block (key \ h_FLD_NR). With h_FLD_NR = 100, keys 5
                            ' and 42 share block 0, and key 130 starts block 1 and fetches a new
                            ' container.
                            If iFldN <> iPreviousPage OrElse KvP_In.Key \ oDDv.h_FLD_NR <> iPreviousBlock Then
                                typContainer = ClusterModule.GetMyBitsAndValues(oStm, oDDv, iMap0, wrecVarARR32(iFldN), KvP_In.Key \ oDDv.h_FLD_NR, Nothing)
                            End If
                            ' Slot inside the block is the remainder; key 130 with h_FLD_NR = 100
                            ' sets slot 30.
                            typContainer.Bits(KvP_In.Key Mod oDDv.h_FLD_NR) = True
                            typContainer.wrecX(KvP_In.Key Mod oDDv.h_FLD_NR) = KvP_In.Value
                            iPreviousPage = iFldN
                            iPreviousBlock = KvP_In.Key \ oDDv.h_FLD_NR
                        End If
                    Next

                    'set new/merged
                    iMapReadContainerTMP(iFldN) = Nothing
                    ' The read slot is released before the page is stored, and the variance step
                    ' below then works from the stored, updated page.
                    oDDv.BAR5TEN.PageSet_D(iMap0, iFldN, wrecTmpPage, False)
                    '///

                    'POPULATE VARIANCES
                    If bVariancesExist Then
                        ' Key array of this page, used to look up its entries in every variance
                        ' dictionary.
                        iMap32Nr = wrecVarARR32(iFldN)
                        For Each typVar As VarianceModeEnum In oDDv.tenVarianceList
                            Dim bDoTheMerge As Boolean = False
                            Dim wrecTmpVar As Z_Test.BAR5TENpageTypeD

                            ' In Replace mode the base for the delta is the temporary variance
                            ' page for this key, if one exists; otherwise the page is handled as a
                            ' new variance entry.
                            If DataReadMode = DataReadModeEnum.Replace Then
                                If oDDv.BAR5TEN.tenDICS_VAR_TMP_D(iMap0)(typVar).ContainsKey(iMap32Nr) Then
                                    bDoTheMerge = True
                                    wrecTmpVar = oDDv.BAR5TEN.tenDICS_VAR_TMP_D(iMap0)(typVar)(iMap32Nr)
                                End If
                            Else
                                ' Outside Replace mode only pages that existed before this read
                                ' have a base, namely the clone of their earlier state.
                                If bVarianceMergeNeeded Then
                                    bDoTheMerge = True
                                    wrecTmpVar = wrecPageClone
                                End If
                            End If

                            If bDoTheMerge Then
                                Dim wrecPageDelta As Z_Test.BAR5TENpageTypeD = wrecTmpPage

                                ' The delta is computed from the base and the updated page.
                                wrecPageDelta = VarGetDelta_hbmp_D(wrecTmpVar, wrecPageDelta)

                                ' A missing delta or one with no chapters means nothing changed,
                                ' so no variance entry is touched.
                                If IsNothing(wrecPageDelta) OrElse IsNothing(wrecPageDelta.cptr) OrElse wrecPageDelta.cptr.Count = 0 Then

                                Else
                                    'MERGE VAR
                                    Dim iMapVar32NR As UInt32
                                    ' An existing mapping keeps its variance page index; otherwise
                                    ' the next index is the current mapping count, so with 4
                                    ' mappings the new page gets index 4.
                                    If oDDv.BAR5TEN.tenDICS_VAR(iMap0)(typVar).ContainsKey(iMap32Nr) Then
                                        iMapVar32NR = oDDv.BAR5TEN.tenDICS_VAR(iMap0)(typVar)(iMap32Nr)
                                    Else
                                        iMapVar32NR = oDDv.BAR5TEN.tenDICS_VAR(iMap0)(typVar).Count
                                    End If

                                    oDDv.BAR5TEN.tenDICS_VAR(iMap0)(typVar)(iMap32Nr) = iMapVar32NR
                                    ' An index inside the list updates that page; an index past
                                    ' the end means the page is appended below.
                                    If oDDv.BAR5TEN.tenHBMP_D_VAR(iMap0)(typVar).Count - 1 >= iMapVar32NR Then

                                        ' For the Delta variance the stored page is replaced by
                                        ' the newest delta, while other variances combine the
                                        ' stored page with the delta through VarGetMerge_hbmp_D.
                                        If typVar = VarianceModeEnum.Delta Then
                                            '///
                                            oDDv.BAR5TEN.tenHBMP_D_VAR(iMap0)(typVar)(iMapVar32NR) = wrecPageDelta
                                        Else
                                            oDDv.BAR5TEN.tenHBMP_D_VAR(iMap0)(typVar)(iMapVar32NR) = VarGetMerge_hbmp_D(oDDv.BAR5TEN.tenHBMP_D_VAR(iMap0)(typVar)(iMapVar32NR), wrecPageDelta)
                                        End If

                                    Else
                                        ' The appended page lands at iMapVar32NR only while this
                                        ' list and the mapping dictionary for the variance have
                                        ' the same length.
                                        oDDv.BAR5TEN.tenHBMP_D_VAR(iMap0)(typVar).Add(wrecPageDelta)
                                    End If
                                End If
                            Else
                                'ADD VAR
                                Dim iMapVar32NR As UInt32 = oDDv.BAR5TEN.tenDICS_VAR(iMap0)(typVar).Count
                                ' With no base, a new mapping is created at the next index, and
                                ' Dictionary.Add throws if the key already has one; the page list
                                ' receives a clone of the updated page.
                                oDDv.BAR5TEN.tenDICS_VAR(iMap0)(typVar).Add(iMap32Nr, iMapVar32NR)
                                oDDv.BAR5TEN.tenHBMP_D_VAR(iMap0)(typVar).Add(VarGetClone_hbmp_D(wrecTmpPage))
                            End If
                        Next
                    End If

                End If
            Next

            '///
            oDDv.BAR5TEN.tmpREAD_D(iMap0) = Nothing
        End Sub

        ''' <summary>
        ''' Follows the double conversion step for step but keeps no variance pages, so the reverse
        ''' lookup is fetched only for historic deltas.
        ''' </summary>
        Private Sub ConvertToHBMPdo_I(ByVal oStm As oStmType, ByVal DataReadMode As DataReadModeEnum)
            Dim iMapReadContainerTMP As List(Of List(Of Z_Test.tenKeyValPair(Of Int16))) = oDDv.BAR5TEN.tmpREAD_I(iMap0)
            Dim wrecPage As List(Of Z_Test.BAR5TENpageTypeI) = oDDv.BAR5TEN.tenHBMP_I(iMap0)
            Dim iLastPage As Integer = oDDv.BAR5TEN.tenHBMP_I(iMap0).Count - 1
            Dim wrecTmpPage As Z_Test.BAR5TENpageTypeI
            Dim wrecVarARR32 As Dictionary(Of UInt32, UInt32())
            Dim typContainer As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType
            Dim bAddToHistoricDelta As Boolean = (oStm.oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider AndAlso oDDv.iBiggest AndAlso oDDv.tmpLocalCube = False)
            Dim iPreviousPage As Integer = -1
            Dim iPreviousBlock As Integer = -1
            ' As in the double path, AddLast merges only in Merge mode.
            Dim iMergeFlag As Boolean = (DataReadMode = DataReadModeEnum.Merge)

            If bAddToHistoricDelta Then
                wrecVarARR32 = VARtenDICSreversedGet()
            End If

            For iFldN As Integer = 0 To iMapReadContainerTMP.Count - 1
                If iMapReadContainerTMP(iFldN).Count Then
                    If iFldN > iLastPage Then
                        wrecTmpPage = New Z_Test.BAR5TENpageTypeI(oDDv.h_FLD_NR)
                    Else
                        ' Integer pages are fetched without a variance mode argument.
                        wrecTmpPage = oDDv.BAR5TEN.PageGet_I(iMap0, iFldN)
                    End If
                    Dim wrecPageType As List(Of Z_Test.tenKeyValPair(Of Int16)) = iMapReadContainerTMP(iFldN)
                    wrecPageType.Sort(Function(x, y) x.Key.CompareTo(y.Key))
                    For Each KvP_In In wrecPageType
                        wrecTmpPage.AddLast(KvP_In.Key, KvP_In.Value, iMergeFlag)
                        If bAddToHistoricDelta Then
                            ' Same page-and-block caching as the double path: a container is
                            ' fetched only when the page or the key \ h_FLD_NR block changes.
                            If iFldN <> iPreviousPage OrElse KvP_In.Key \ oDDv.h_FLD_NR <> iPreviousBlock Then
                                typContainer = ClusterModule.GetMyBitsAndValues(oStm, oDDv, iMap0, wrecVarARR32(iFldN), KvP_In.Key \ oDDv.h_FLD_NR, Nothing)
                            End If
                            typContainer.Bits(KvP_In.Key Mod oDDv.h_FLD_NR) = True
                            typContainer.wrecX(KvP_In.Key Mod oDDv.h_FLD_NR) = KvP_In.Value
                            iPreviousPage = iFldN
                            iPreviousBlock = KvP_In.Key \ oDDv.h_FLD_NR
                        End If
                    Next

                    'set new/merged
                    iMapReadContainerTMP(iFldN) = Nothing
                    ' The page is stored after its read slot is released, whether it is new or
                    ' extended.
                    oDDv.BAR5TEN.PageSet_I(iMap0, iFldN, wrecTmpPage, False)
                    '///
                End If
            Next
            '///
            oDDv.BAR5TEN.tmpREAD_I(iMap0) = Nothing
        End Sub

        ''' <summary>
        ''' Text version of the conversion: AddLast takes no merge flag, so there is no read mode,
        ''' and there is no variance handling.
        ''' </summary>
        Private Sub ConvertToHBMPdo_T1(ByVal oStm As oStmType)
            Dim iMapReadContainerTMP As List(Of List(Of Z_Test.tenKeyValPair(Of String))) = oDDv.BAR5TEN.tmpREAD_T1(iMap0)
            Dim wrecPage As List(Of Z_Test.BAR5TENpageTypeT1) = oDDv.BAR5TEN.tenHBMP_T1(iMap0)
            Dim iLastPage As Integer = oDDv.BAR5TEN.tenHBMP_T1(iMap0).Count - 1
            Dim wrecTmpPage As Z_Test.BAR5TENpageTypeT1
            Dim wrecVarARR32 As Dictionary(Of UInt32, UInt32())
            Dim typContainer As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType
            Dim bAddToHistoricDelta As Boolean = oStm.oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider AndAlso oDDv.iBiggest AndAlso oDDv.tmpLocalCube = False
            Dim iPreviousPage As Integer = -1
            Dim iPreviousBlock As Integer = -1

            If bAddToHistoricDelta Then
                wrecVarARR32 = VARtenDICSreversedGet()
            End If

            For iFldN As Integer = 0 To iMapReadContainerTMP.Count - 1
                If iMapReadContainerTMP(iFldN).Count Then
                    If iFldN > iLastPage Then
                        wrecTmpPage = New Z_Test.BAR5TENpageTypeT1(oDDv.h_FLD_NR)
                    Else
                        wrecTmpPage = oDDv.BAR5TEN.PageGet_T1(iMap0, iFldN)
                    End If
                    Dim wrecPageType As List(Of Z_Test.tenKeyValPair(Of String)) = iMapReadContainerTMP(iFldN)
                    wrecPageType.Sort(Function(x, y) x.Key.CompareTo(y.Key))
                    For Each KvP_In In wrecPageType
                        wrecTmpPage.AddLast(KvP_In.Key, KvP_In.Value)
                        If bAddToHistoricDelta Then
                            ' Container is refetched only when the page or block changes; the slot
                            ' is key Mod h_FLD_NR.
                            If iFldN <> iPreviousPage OrElse KvP_In.Key \ oDDv.h_FLD_NR <> iPreviousBlock Then
                                typContainer = ClusterModule.GetMyBitsAndValues(oStm, oDDv, iMap0, wrecVarARR32(iFldN), KvP_In.Key \ oDDv.h_FLD_NR, Nothing)
                            End If
                            typContainer.Bits(KvP_In.Key Mod oDDv.h_FLD_NR) = True
                            typContainer.wrecX(KvP_In.Key Mod oDDv.h_FLD_NR) = KvP_In.Value
                            iPreviousPage = iFldN
                            iPreviousBlock = KvP_In.Key \ oDDv.h_FLD_NR
                        End If
                    Next
                    'set new/merged
                    iMapReadContainerTMP(iFldN) = Nothing
                    ' PageSet_T1 takes no flag argument, unlike the double and integer stores.
                    oDDv.BAR5TEN.PageSet_T1(iMap0, iFldN, wrecTmpPage)
                    '///
                End If
            Next
            '///
            oDDv.BAR5TEN.tmpREAD_T1(iMap0) = Nothing
        End Sub

        ''' <summary>
        ''' Date version of the conversion, with the same structure as the text one: sorted append
        ''' with no merge flag, optional historic delta marks, store and release.
        ''' </summary>
        Private Sub ConvertToHBMPdo_G(ByVal oStm As oStmType)
            Dim iMapReadContainerTMP As List(Of List(Of Z_Test.tenKeyValPair(Of Date))) = oDDv.BAR5TEN.tmpREAD_G(iMap0)
            Dim wrecPage As List(Of Z_Test.BAR5TENpageTypeG) = oDDv.BAR5TEN.tenHBMP_G(iMap0)
            Dim iLastPage As Integer = oDDv.BAR5TEN.tenHBMP_G(iMap0).Count - 1
            Dim wrecTmpPage As Z_Test.BAR5TENpageTypeG
            Dim wrecVarARR32 As Dictionary(Of UInt32, UInt32())
            Dim typContainer As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType
            Dim bAddToHistoricDelta As Boolean = oStm.oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider AndAlso oDDv.iBiggest AndAlso oDDv.tmpLocalCube = False
            Dim iPreviousPage As Integer = -1
            Dim iPreviousBlock As Integer = -1

            If bAddToHistoricDelta Then
                wrecVarARR32 = VARtenDICSreversedGet()
            End If

            For iFldN As Integer = 0 To iMapReadContainerTMP.Count - 1
                If iMapReadContainerTMP(iFldN).Count Then
                    If iFldN > iLastPage Then
                        wrecTmpPage = New Z_Test.BAR5TENpageTypeG(oDDv.h_FLD_NR)
                    Else
                        wrecTmpPage = oDDv.BAR5TEN.PageGet_G(iMap0, iFldN)
                    End If
                    Dim wrecPageType As List(Of Z_Test.tenKeyValPair(Of Date)) = iMapReadContainerTMP(iFldN)
                    wrecPageType.Sort(Function(x, y) x.Key.CompareTo(y.Key))
                    For Each KvP_In In wrecPageType
                        wrecTmpPage.AddLast(KvP_In.Key, KvP_In.Value)
                        If bAddToHistoricDelta Then
                            ' Same page-and-block caching as the other conversions, so each block
                            ' container is fetched once per run of keys.
                            If iFldN <> iPreviousPage OrElse KvP_In.Key \ oDDv.h_FLD_NR <> iPreviousBlock Then
                                typContainer = ClusterModule.GetMyBitsAndValues(oStm, oDDv, iMap0, wrecVarARR32(iFldN), KvP_In.Key \ oDDv.h_FLD_NR, Nothing)
                            End If
                            typContainer.Bits(KvP_In.Key Mod oDDv.h_FLD_NR) = True
                            typContainer.wrecX(KvP_In.Key Mod oDDv.h_FLD_NR) = KvP_In.Value
                            iPreviousPage = iFldN
                            iPreviousBlock = KvP_In.Key \ oDDv.h_FLD_NR
                        End If
                    Next
                    'set new/merged
                    iMapReadContainerTMP(iFldN) = Nothing
                    oDDv.BAR5TEN.PageSet_G(iMap0, iFldN, wrecTmpPage)
                    '///
                End If
            Next
            '///
            oDDv.BAR5TEN.tmpREAD_G(iMap0) = Nothing
        End Sub

#End Region

        ''' <summary>
        ''' Adds the sum of the flat value arrays for numeric types to the caller's running Total.
        ''' Text and last-entry-wins set Total to zero instead of adding, and list types leave it
        ''' unchanged. With Total = 10 and double values summing to 5, Total becomes 15.
        ''' </summary>
        Public Sub TotalGetJ00(ByRef Total As Double)

            Select Case oDDv.typ

                Case BAR5TEN.DataTypeEnum.iSingle
                    Dim MyTotal As Double = oDDv.BAR5TEN.tenVals_S(iMap0).Sum
                    Total += MyTotal

                Case BAR5TEN.DataTypeEnum.iDouble, BAR5TEN.DataTypeEnum.dDuration
                    Dim MyTotal As Double = oDDv.BAR5TEN.tenVals_D(iMap0).Sum
                    Total += MyTotal

                Case BAR5TEN.DataTypeEnum.iInteger
                    Dim MyTotal As Double = oDDv.BAR5TEN.tenVals_I(iMap0).Sum
                    Total += MyTotal

                ' Text and last-entry-wins discard any running total here, unlike TotalGetHBMP,
                ' which leaves it unchanged for these types.
                Case BAR5TEN.DataTypeEnum.iText, BAR5TEN.DataTypeEnum.iLastEntryWins
                    'do nothing
                    Total = 0.0#
                Case BAR5TEN.DataTypeEnum.iList

                    'for do nothing
            End Select

        End Sub

        ''' <summary>
        ''' Routes to the paged total for numeric types; Double and Duration share the double pages,
        ''' and text, list and last-entry-wins leave Total unchanged.
        ''' </summary>
        Public Sub TotalGetHBMP(ByRef Total As Double)

            '///
            Select Case oDDv.typ

                Case BAR5TEN.DataTypeEnum.iSingle
                    TotalGetHBMP_S(Total)

                Case BAR5TEN.DataTypeEnum.iDouble, BAR5TEN.DataTypeEnum.dDuration
                    TotalGetHBMP_D(Total)

                Case BAR5TEN.DataTypeEnum.iInteger
                    TotalGetHBMP_I(Total)

                Case BAR5TEN.DataTypeEnum.iText, BAR5TEN.DataTypeEnum.iList
                    'do nothing


                Case BAR5TEN.DataTypeEnum.iLastEntryWins

                    'for do nothing
            End Select

        End Sub

        ''' <summary>
        ''' Walks page indices from 0 to the mapping count minus one, so each mapped page is assumed
        ''' to sit at an index below that count. For each page it widens the shared chapter-count
        ''' range and adds the sums of all chapter value arrays, then adds the result to Total once.
        ''' </summary>
        Private Sub TotalGetHBMP_S(ByRef Total As Double)

            Dim wrecMap0 As Dictionary(Of UInt32(), UInt32) = oDDv.BAR5TEN.tenDICS(iMap0)
            Dim dblTOT As Double = 0

            For iDsiInMap0 As Integer = 0 To wrecMap0.Count - 1
                '///
                Dim wrecPage As Z_Test.BAR5TENpageTypeS = oDDv.BAR5TEN.PageGet_S(iMap0, iDsiInMap0, VarianceModeEnum.None)

                ' These shared bounds are only widened here, never reset, so they accumulate
                ' across every page and every call.
                Z_Test.tenPagesKVmin = Math.Min(Z_Test.tenPagesKVmin, wrecPage.cptr.Count)
                Z_Test.tenPagesKVmax = Math.Max(Z_Test.tenPagesKVmax, wrecPage.cptr.Count)

                '///
                For Each KvP_FLDitem As KeyValuePair(Of Int32, Z_Test.BAR5TENchapterTypeS) In wrecPage.cptr
                    dblTOT = dblTOT + KvP_FLDitem.Value.vals.Sum
                Next
                '///
            Next

            ' The running total is added to, not replaced, so callers can chain several cubes into
            ' one Total.
            Total += dblTOT

        End Sub

        ''' <summary>
        ''' Double counterpart of the single-precision paged total; it also serves Duration data.
        ''' </summary>
        Private Sub TotalGetHBMP_D(ByRef Total As Double)

            Dim wrecMap0 As Dictionary(Of UInt32(), UInt32) = oDDv.BAR5TEN.tenDICS(iMap0)
            Dim dblTOT As Double = 0
            For iDsiInMap0 As Integer = 0 To wrecMap0.Count - 1
                '///
                Dim wrecPage As Z_Test.BAR5TENpageTypeD = oDDv.BAR5TEN.PageGet_D(iMap0, iDsiInMap0, VarianceModeEnum.None)

                ' Updates the same shared chapter-count range as the other paged totals.
                Z_Test.tenPagesKVmin = Math.Min(Z_Test.tenPagesKVmin, wrecPage.cptr.Count)
                Z_Test.tenPagesKVmax = Math.Max(Z_Test.tenPagesKVmax, wrecPage.cptr.Count)

                '///
                For Each KvP_FLDitem As KeyValuePair(Of Int32, Z_Test.BAR5TENchapterTypeD) In wrecPage.cptr
                    dblTOT = dblTOT + KvP_FLDitem.Value.vals.Sum
                Next
                '///
            Next
            Total += dblTOT
        End Sub

        ''' <summary>
        ''' Integer counterpart of the paged total, but each Int16 is added into a Double one at a
        ''' time, so the running sum cannot overflow Int16.
        ''' </summary>
        Private Sub TotalGetHBMP_I(ByRef Total As Double)

            Dim wrecMap0 As Dictionary(Of UInt32(), UInt32) = oDDv.BAR5TEN.tenDICS(iMap0)
            Dim dblTOT As Double = 0
            For iDsiInMap0 As Integer = 0 To wrecMap0.Count - 1
                '///
                Dim wrecPage As Z_Test.BAR5TENpageTypeI = oDDv.BAR5TEN.PageGet_I(iMap0, iDsiInMap0)

                Z_Test.tenPagesKVmin = Math.Min(Z_Test.tenPagesKVmin, wrecPage.cptr.Count)
                Z_Test.tenPagesKVmax = Math.Max(Z_Test.tenPagesKVmax, wrecPage.cptr.Count)

                '///
                For Each KvP_FLDitem As KeyValuePair(Of Int32, Z_Test.BAR5TENchapterTypeI) In wrecPage.cptr
                    For Each iValue As Int16 In KvP_FLDitem.Value.vals
                        dblTOT = dblTOT + iValue
                    Next
                Next
                '///
            Next
            ' As in the other paged totals, the page sum is added to the caller's running value.
            Total += dblTOT
        End Sub

        ''' <summary>
        ''' Routes period clearing by data type: Double and Duration share the double routine, list
        ''' types are left alone, and last-entry-wins uses the date routine.
        ''' </summary>
        Public Sub ClearSelectedPeriodsDo(ByVal oStm As oStmType, ByVal KLM_Downloading As Boolean, ByVal KLM_TimePeriodsToClear As KeyValuePair(Of Int16, List(Of Integer)))
            Select Case oDDv.typ
                Case BAR5TEN.DataTypeEnum.iSingle
                    ClearSelectedPeriodsDo_S(oStm, KLM_Downloading, KLM_TimePeriodsToClear)
                Case BAR5TEN.DataTypeEnum.iDouble, BAR5TEN.DataTypeEnum.dDuration
                    ClearSelectedPeriodsDo_D(oStm, KLM_Downloading, KLM_TimePeriodsToClear)
                Case BAR5TEN.DataTypeEnum.iInteger
                    ClearSelectedPeriodsDo_I(oStm, KLM_Downloading, KLM_TimePeriodsToClear)
                Case BAR5TEN.DataTypeEnum.iText
                    ClearSelectedPeriodsDo_T1(oStm, KLM_Downloading, KLM_TimePeriodsToClear)
                Case BAR5TEN.DataTypeEnum.iList
                    'do nothing
                Case BAR5TEN.DataTypeEnum.iLastEntryWins
                    ClearSelectedPeriodsDo_G(oStm, KLM_Downloading, KLM_TimePeriodsToClear)
            End Select
        End Sub

    End Class
End Module
End Namespace
