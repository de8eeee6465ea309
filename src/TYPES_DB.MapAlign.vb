' Rebuilds per-page breakdowns for a list of target versions from the map pages of one source
' version, the member oDDv. AlignDo reads each selected source page and sums its chapter values
' into a page total. For set bits it decodes the packed coordinates held in the source DDj's JAR
' array, re-indexes each value into a target's own JAR through IdxOfSet, and hands it to that
' target's working page with EvoAdd. The source engine (BUDGET, WFP_ACT or WFP_PLAN) picks which
' JAR array is decoded and which targets are served, and the source map type picks the page
' flavour (S, D or I). Page totals go to the optional oDDvJ00, and rebuilt pages go to each
' target's tenHBMP list, either appended or replacing slot i. Last, each target's JAR array is
' wrapped again and its DDj is marked as run.
Imports System.Collections.Concurrent
Imports BoardSharedStructures

Partial Public Module TYPES_DB
Partial Public Class BAR5TENtypeMAP
    ''' <summary>
    ''' HDDv holds the targets that receive rebuilt pages, and oDDvJ00 receives one total per
    ''' processed page. ForceAllPages rebuilds every page after clearing earlier values; otherwise
    ''' only pages whose key is found in PagesToAlign are processed. PagesToAlign is only read here,
    ''' through ContainsKey. Each iDDv must appear once in HDDv, because the per-target page
    ''' dictionaries are filled with Add, which throws on a repeated key.
    ''' </summary>
    Private Sub AlignDo(ByVal HDDv As List(Of DDvType), ByVal oDDvJ00 As DDvType, ByVal ForceAllPages As Boolean, _
                        ByVal PagesToAlign As ConcurrentDictionary(Of ULong, Byte))

        ' Inside this block every member written with a leading dot belongs to the source oDDv:
        ' its type, page lists, field count and iDDv.
        With oDDv

            ' Source DDj, looked up by the source's CNJ. Its JAR arrays supply the packed row
            ' values decoded below. Targets re-index through their own tenDDj, not through this
            ' one.
            Dim oDDj As DDjType = oDDv.oDtb.DDj(.CNJ)

            ' Index of the last page each target held before any page loop runs. It is captured
            ' once, so pages appended during this call do not move it. Example: a target with 5
            ' stored pages gets 4, so page i = 3 overwrites slot 3 while i = 5 is appended.
            Dim LastPag As New Dictionary(Of Short, Integer)

            ' With no targets the page loops still compute and store each page total, but they
            ' skip the bit walk because there is no target to receive a share.
            Dim fEmptyHDDv As Boolean = HDDv.Count = 0

            ' The source array for the source's engine is built only when Arr5 is still Nothing,
            ' because the page loops index Arr5 directly by chunk and offset. An existing array is
            ' reused as it is.
            Select Case .EngineBit
                Case EngineBit.COSTS
                    'come mai memorizziamo COS_NR anche in possibile Mappa1D?!?!
                    If IsNothing(oDDj.JAR5T1Ds(iMap0).Arr5) Then
                        oDDj.JAR5T1Ds(iMap0).WrapToArray(oDDj.IdxMaxRounded(iMap0))
                    End If
                Case EngineBit.BUDGET
                    If IsNothing(oDDj.JAR5T2Ds(iMap0).Arr5) Then
                        oDDj.JAR5T2Ds(iMap0).WrapToArray(oDDj.IdxMaxRounded(iMap0))
                    End If
                Case EngineBit.WFP_ACT
                    If IsNothing(oDDj.JAR5T3Ds(iMap0).Arr5) Then
                        oDDj.JAR5T3Ds(iMap0).WrapToArray(oDDj.IdxMaxRounded(iMap0))
                    End If
                Case EngineBit.WFP_PLAN
                    If IsNothing(oDDj.JAR5T4Ds(iMap0).Arr5) Then
                        oDDj.JAR5T4Ds(iMap0).WrapToArray(oDDj.IdxMaxRounded(iMap0))
                    End If
            End Select

            ' Forced mode calls ClearVersionValues on every target and on oDDvJ00 before any page
            ' is rebuilt. Forced mode later appends each page and total instead of writing slot i,
            ' so this clear must run before the page loops.
            If ForceAllPages Then
                For Each oDDvi In HDDv
                    oDDvi.BAR5TEN.MAPSlist(iMap0).ClearVersionValues()
                Next
                ' oDDvJ00 is optional at this step. The BUDGET branch below checks it again, but
                ' the WFP branches read it with no check.
                If Not IsNothing(oDDvJ00) Then

                    'qui potrà capitare che oDDvJ00 non sia vuoto anche se non rappresenta in realtà nessun DDv e permette quindi, senza compromettere nulla
                    'di distinguere i casi particolari!

                    oDDvJ00.BAR5TEN.MAPSlist(iMap0).ClearVersionValues()
                End If
            End If
            Select Case oDDj.EngineBit
                Case EngineBit.BUDGET

                    Select Case .typ
                        ' 2D5TEN1, 2D5TEN2 and 3Ds have empty cases, so no page is rebuilt for
                        ' them. The final loop still re-wraps the targets' arrays and sets run.
                        Case BAR5TEN.TMap._2D5TEN1
                        Case BAR5TEN.TMap._2D5TEN2
                        Case BAR5TEN.TMap._3Ds

                        ' 3D5TEN sources are rebuilt as BAR5TENpageTypeS pages, whose chapter
                        ' values are passed on as Single.
                        Case BAR5TEN.TMap._3D5TEN

                            ' One working page per target, keyed by iDDv and sized by the source's
                            ' h_FLD_NR. Add throws if two targets share an iDDv.
                            Dim d_p3Ds As New Dictionary(Of Short, BAR5TENpageTypeS)(HDDv.Count)
                            For Each oDDvi In HDDv
                                d_p3Ds.Add(oDDvi.iDDv, New BAR5TENpageTypeS(.h_FLD_NR))
                                ' Count - 1 gives -1 for a target with no pages yet, so every page
                                ' processed for that target is appended.
                                LastPag(oDDvi.iDDv) = oDDvi.BAR5TEN.tenHBMP_S(iMap0).Count - 1
                            Next

                            ' The page indices run over the source's tenDICS entries for iMap0.
                            ' With zero entries nothing is rebuilt, and only the final wrap loop
                            ' has any effect.
                            For i As Integer = 0 To .BAR5TEN.tenDICS(iMap0).Count - 1

                                'GUARDARE a destra se iMap1, dove diciam 1d su oDDvJ00!

                                Dim sKEY As ULong = i * 10000.0 + .iDDv

                                ' The page key is i * 10000 + iDDv, computed in Double and
                                ' converted to ULong; for example, page 3 of version 7 gives
                                ' 30007. It must match the way PagesToAlign was filled, and it
                                ' stays unambiguous only while iDDv is below 10000. A page that is
                                ' neither forced nor requested keeps its stored pages and total
                                ' untouched.
                                If ForceAllPages OrElse (PagesToAlign.ContainsKey(sKEY)) Then
                                Else
                                    Continue For
                                End If

                                Dim p3D As BAR5TENpageTypeS
                                ' Source page i, read with VarianceModeEnum.USINGAlone. Its
                                ' chapters are keyed by _BAR, which also fixes the chapter's block
                                ' of rows in the JAR array.
                                p3D = .BAR5TEN.PageGet_S(iMap0, i, VarianceModeEnum.USINGAlone)
                                ' The page total adds up every chapter value on the page, whether
                                ' or not any target takes a share of it.
                                Dim DenTot As Double = 0
                                For Each oDDvi In HDDv
                                    ' Working pages are replaced for each page index, so each
                                    ' rebuilt page starts with nothing accumulated. Without this,
                                    ' values from page i-1 would carry into page i.
                                    d_p3Ds(oDDvi.iDDv) = New BAR5TENpageTypeS(.h_FLD_NR)
                                Next
                                For Each _BAR As Integer In p3D.cptr.Keys
                                    Dim Chap As BAR5TENchapterTypeS = p3D.cptr(_BAR)
                                    'non è più vero, ma non serve neanche l'ordinamento: occorre solo attivare le colonne corrette in bExporting!
                                    DenTot += Chap.vals.Sum
                                    ' The bit walk runs only when there are targets. The total
                                    ' above is computed either way.
                                    If Not fEmptyHDDv Then
                                        Dim X As BitArray = Chap.bits
                                        Dim iBit As Short = -1
                                        ' Bits 0 to h_FLD_UB mark which fields of chapter _BAR
                                        ' carry a value. Unset fields are skipped without
                                        ' advancing iBit.
                                        For j As Short = 0 To .h_FLD_UB

                                            If X(j) = False Then
                                                Continue For
                                            End If

                                            ' Flat row of field j in chapter _BAR: for example,
                                            ' with h_FLD_NR = 8, _BAR = 3 and j = 5 the row is 29.
                                            ' The JAR array is stored in chunks of K_JARR, so the
                                            ' row is split into chunk iRow \ K_JARR and offset
                                            ' iRow Mod K_JARR. If K_JARR were 16, row 29 would be
                                            ' chunk 1, offset 13.
                                            Dim iRow As Integer = _BAR * oDDv.h_FLD_NR + j

                                            ' BUDGET sources read the packed value from JAR5T2Ds,
                                            ' the array built at the top of the method when it was
                                            ' missing.
                                            Dim oDataJAR As ULong = oDDj.JAR5T2Ds(iMap0).Arr5(iRow \ K_JARR)(iRow Mod K_JARR)


                                            ' SidxsOf turns the packed value into its coordinate
                                            ' indices. The target's ver decides which of them is
                                            ' used.
                                            Dim Coo As Integer() = oDDj.JAR5T2Ds(iMap0).SidxsOf(oDataJAR)

                                            'UN SOLO BIT IN ACCENSIONE PER OGNI USCITA DI
                                            iBit += 1
                                            ' vals holds one value per set bit, in bit order, so
                                            ' iBit counts the set bits seen so far. With bits 1, 4
                                            ' and 6 set, field 4 reads vals(1).
                                            Dim R As Single = Chap.vals(iBit)

                                            ' The same value R is offered to each target, and each
                                            ' target re-indexes it into its own JAR.
                                            For Each oDDvi In HDDv
                                                Dim DDj As DDjType = oDDvi.BAR5TEN.tenDDj

                                                ' Under a BUDGET source only COSTS targets receive
                                                ' values. Targets of any other engine still get a
                                                ' page stored, but it holds nothing.
                                                Select Case oDDvi.EngineBit
                                                    Case EngineBit.COSTS
                                                        Dim iDim As Short = oDDvi.ver
                                                        Dim _Arr As UInteger
                                                        ' COS5T1 takes coordinate 0 and COS5T1d takes
                                                        ' coordinate 1. IdxOfSet turns that coordinate into
                                                        ' a position in the target's own 1D JAR.
                                                        Select Case iDim

                                                            Case VERsDIMs.COS5T1
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(0))

                                                            Case VERsDIMs.COS5T1d
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(1))

                                                            Case Else
                                                                ' Continue For continues the loop over targets, so a
                                                                ' COSTS target with another ver gets nothing for
                                                                ' this field while the other targets are still
                                                                ' served.
                                                                Continue For
                                                        End Select

                                                        ' Hands R, at the re-indexed position _Arr, to this
                                                        ' target's working page for page i.
                                                        d_p3Ds(oDDvi.iDDv).EvoAdd(_Arr, R)
                                                End Select

                                            Next

                                        Next
                                    End If
                                Next
                                ' When oDDvJ00 is given, the page total is appended if i lies past
                                ' the end of its tenVals_S list or if pages are forced; otherwise
                                ' it is stored in slot i. Example: with 3 stored totals, i = 3 is
                                ' appended and i = 1 overwrites slot 1.
                                If Not IsNothing(oDDvJ00) Then
                                    'SERVE PER FERMARSI QUI Che VENGONO POI PASSATI SU QUELLI
                                    If ForceAllPages OrElse (i > oDDvJ00.BAR5TEN.tenVals_S(iMap0).Count - 1) Then
                                        oDDvJ00.BAR5TEN.tenVals_S(iMap0).Add(DenTot)
                                    Else
                                        oDDvJ00.BAR5TEN.tenVals_S(iMap0)(i) = DenTot
                                    End If

                                End If
                                ' Each target's working page is compacted with EvoCompact before
                                ' it is stored.
                                For Each oDDvi In HDDv
                                    Dim p3Ds As BAR5TENpageTypeS = d_p3Ds(oDDvi.iDDv)
                                    p3Ds.EvoCompact()
                                    ' Indices beyond the pages that existed before the loop are
                                    ' appended, and earlier ones replace slot i; forced mode
                                    ' always appends. This relies on the processed indices that
                                    ' exceed LastPag arriving in order, right after the existing
                                    ' pages.
                                    If ForceAllPages OrElse (i > LastPag(oDDvi.iDDv)) Then
                                        oDDvi.BAR5TEN.tenHBMP_S(iMap0).Add(d_p3Ds(oDDvi.iDDv))
                                    Else
                                        oDDvi.BAR5TEN.tenHBMP_S(iMap0)(i) = d_p3Ds(oDDvi.iDDv)
                                    End If
                                Next

                            Next


                        ' 2D5TEN1d and 3D5TEN1 sources share one path that produces
                        ' BAR5TENpageTypeD pages, whose values are Double.
                        Case BAR5TEN.TMap._2D5TEN1d, BAR5TEN.TMap._3D5TEN1
                            Dim d_p2D As New Dictionary(Of Short, BAR5TENpageTypeD)(HDDv.Count)
                            For Each oDDvi In HDDv
                                d_p2D.Add(oDDvi.iDDv, New BAR5TENpageTypeD(.h_FLD_NR))
                                LastPag(oDDvi.iDDv) = oDDvi.BAR5TEN.tenHBMP_D(iMap0).Count - 1
                            Next

                            For i As Integer = 0 To .BAR5TEN.tenDICS(iMap0).Count - 1

                                ' Same key rule as the S-page path, so a page selected there by i
                                ' and iDDv is selected here by the same key.
                                Dim sKEY As ULong = i * 10000.0 + .iDDv

                                If ForceAllPages OrElse (PagesToAlign.ContainsKey(sKEY)) Then
                                Else
                                    Continue For
                                End If

                                Dim p2D As BAR5TENpageTypeD
                                ' PageGet_D reads the source page with the same
                                ' VarianceModeEnum.USINGAlone mode as the S pages.
                                p2D = .BAR5TEN.PageGet_D(iMap0, i, VarianceModeEnum.USINGAlone)
                                Dim DenTot As Double = 0
                                For Each oDDvi In HDDv
                                    d_p2D(oDDvi.iDDv) = New BAR5TENpageTypeD(.h_FLD_NR)
                                Next
                                For Each _BAR As Integer In p2D.cptr.Keys
                                    Dim Chap As BAR5TENchapterTypeD = p2D.cptr(_BAR)
                                    ' Chapter values here are Double, so Sum adds them straight
                                    ' into the Double total.
                                    DenTot += Chap.vals.Sum
                                    If Not fEmptyHDDv Then
                                        Dim X As BitArray = Chap.bits
                                        Dim iBit As Short = -1
                                        For j As Short = 0 To .h_FLD_UB

                                            If X(j) = False Then
                                                Continue For
                                            End If

                                            ' Same row layout as before: chapter _BAR times
                                            ' h_FLD_NR plus field j, all taken from the source
                                            ' oDDv.
                                            Dim iRow As Integer = _BAR * oDDv.h_FLD_NR + j

                                            Dim oDataJAR As ULong = oDDj.JAR5T2Ds(iMap0).Arr5(iRow \ K_JARR)(iRow Mod K_JARR)


                                            Dim Coo As Integer() = oDDj.JAR5T2Ds(iMap0).SidxsOf(oDataJAR)

                                            'UN SOLO BIT IN ACCENSIONE PER OGNI USCITA DI
                                            iBit += 1
                                            Dim R As Double = Chap.vals(iBit)

                                            For Each oDDvi In HDDv
                                                Dim DDj As DDjType = oDDvi.BAR5TEN.tenDDj

                                                Select Case oDDvi.EngineBit
                                                    Case EngineBit.COSTS
                                                        Dim iDim As Short = oDDvi.ver
                                                        Dim _Arr As UInteger
                                                        Select Case iDim

                                                            ' The same coordinate choice as for S pages: index 0
                                                            ' for COS5T1, index 1 for COS5T1d.
                                                            Case VERsDIMs.COS5T1
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(0))

                                                            Case VERsDIMs.COS5T1d
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(1))

                                                            Case Else
                                                                Continue For
                                                        End Select

                                                        d_p2D(oDDvi.iDDv).EvoAdd(_Arr, R)
                                                End Select

                                            Next

                                        Next
                                    End If
                                Next
                                ' The D-page total goes to tenVals_D under the same
                                ' append-or-overwrite rule.
                                If Not IsNothing(oDDvJ00) Then
                                    'SERVE PER FERMARSI QUI Che VENGONO POI PASSATI SU QUELLI
                                    If ForceAllPages OrElse (i > oDDvJ00.BAR5TEN.tenVals_D(iMap0).Count - 1) Then
                                        oDDvJ00.BAR5TEN.tenVals_D(iMap0).Add(DenTot)
                                    Else
                                        oDDvJ00.BAR5TEN.tenVals_D(iMap0)(i) = DenTot
                                    End If
                                End If


                                For Each oDDvi In HDDv
                                    Dim p2Ds As BAR5TENpageTypeD = d_p2D(oDDvi.iDDv)
                                    p2Ds.EvoCompact()
                                    If ForceAllPages OrElse (i > LastPag(oDDvi.iDDv)) Then
                                        ' Pages are stored in tenHBMP_D, and LastPag for this path
                                        ' was read from that same list.
                                        oDDvi.BAR5TEN.tenHBMP_D(iMap0).Add(d_p2D(oDDvi.iDDv))
                                    Else
                                        oDDvi.BAR5TEN.tenHBMP_D(iMap0)(i) = d_p2D(oDDvi.iDDv)
                                    End If
                                Next
                            Next

                        ' 1D5TEN sources produce BAR5TENpageTypeI pages, whose chapter values are
                        ' Short.
                        Case BAR5TEN.TMap._1D5TEN
                            Dim d_p1D As New Dictionary(Of Short, BAR5TENpageTypeI)(HDDv.Count)
                            For Each oDDvi In HDDv
                                d_p1D.Add(oDDvi.iDDv, New BAR5TENpageTypeI(.h_FLD_NR))
                                LastPag(oDDvi.iDDv) = oDDvi.BAR5TEN.tenHBMP_I(iMap0).Count - 1
                            Next

                            For i As Integer = 0 To .BAR5TEN.tenDICS(iMap0).Count - 1

                                'GUARDARE a destra se iMap1, dove diciam 1d su oDDvJ00!

                                Dim sKEY As ULong = i * 10000.0 + .iDDv

                                If ForceAllPages OrElse (PagesToAlign.ContainsKey(sKEY)) Then
                                Else
                                    Continue For
                                End If
                                Dim p1D As BAR5TENpageTypeI
                                ' PageGet_I takes no variance mode, unlike PageGet_S and
                                ' PageGet_D.
                                p1D = .BAR5TEN.PageGet_I(iMap0, i)
                                Dim DenTot As Double = 0
                                For Each oDDvi In HDDv
                                    d_p1D(oDDvi.iDDv) = New BAR5TENpageTypeI(.h_FLD_NR)
                                Next
                                For Each _BAR As Integer In p1D.cptr.Keys
                                    Dim Chap As BAR5TENchapterTypeI = p1D.cptr(_BAR)
                                    ' Short values are added one at a time to the Double total, so
                                    ' the total is not bound to the Short range.
                                    For Each ibitX16 As Short In Chap.vals
                                        'non è più vero, ma non serve neanche l'ordinamento: occorre solo attivare le colonne corrette in bExporting!
                                        DenTot += ibitX16
                                    Next


                                    If Not fEmptyHDDv Then
                                        Dim X As BitArray = Chap.bits
                                        Dim iBit As Short = -1
                                        For j As Short = 0 To .h_FLD_UB
                                            If X(j) = False Then
                                                Continue For
                                            End If

                                            Dim iRow As Integer = _BAR * oDDv.h_FLD_NR + j

                                            Dim oDataJAR As ULong = oDDj.JAR5T2Ds(iMap0).Arr5(iRow \ K_JARR)(iRow Mod K_JARR)


                                            Dim Coo As Integer() = oDDj.JAR5T2Ds(iMap0).SidxsOf(oDataJAR)

                                            'UN SOLO BIT IN ACCENSIONE PER OGNI USCITA DI
                                            iBit += 1
                                            ' The Short value is widened to Single before it is
                                            ' handed to the target pages.
                                            Dim R As Single = Chap.vals(iBit)

                                            For Each oDDvi In HDDv
                                                Dim DDj As DDjType = oDDvi.BAR5TEN.tenDDj

                                                Select Case oDDvi.EngineBit
                                                    Case EngineBit.COSTS
                                                        Dim iDim As Short = oDDvi.ver
                                                        Dim _Arr As UInteger
                                                        Select Case iDim

                                                            Case VERsDIMs.COS5T1
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(0))

                                                            Case VERsDIMs.COS5T1d
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(1))

                                                            Case Else
                                                                Continue For
                                                        End Select

                                                        d_p1D(oDDvi.iDDv).EvoAdd(_Arr, R)
                                                End Select

                                            Next

                                        Next
                                    End If
                                Next
                                ' The I-page total goes to tenVals_I under the same rule: append
                                ' past the end or in forced mode, otherwise overwrite slot i.
                                If Not IsNothing(oDDvJ00) Then
                                    'SERVE PER FERMARSI QUI Che VENGONO POI PASSATI SU QUELLI
                                    If ForceAllPages OrElse (i > oDDvJ00.BAR5TEN.tenVals_I(iMap0).Count - 1) Then
                                        oDDvJ00.BAR5TEN.tenVals_I(iMap0).Add(DenTot)
                                    Else
                                        oDDvJ00.BAR5TEN.tenVals_I(iMap0)(i) = DenTot
                                    End If
                                End If
                                For Each oDDvi In HDDv
                                    Dim p1Ds As BAR5TENpageTypeI = d_p1D(oDDvi.iDDv)
                                    p1Ds.EvoCompact()
                                    If ForceAllPages OrElse (i > LastPag(oDDvi.iDDv)) Then
                                        oDDvi.BAR5TEN.tenHBMP_I(iMap0).Add(d_p1D(oDDvi.iDDv))
                                    Else
                                        oDDvi.BAR5TEN.tenHBMP_I(iMap0)(i) = d_p1D(oDDvi.iDDv)
                                    End If
                                Next

                            Next

                    End Select

                ' Under a WFP_ACT source, coordinates come from JAR5T3Ds, and both COSTS and
                ' BUDGET targets are served. In this branch and in WFP_PLAN, oDDvJ00 is read with
                ' no Nothing check, so it has to be supplied whenever the source engine is one of
                ' these two.
                Case EngineBit.WFP_ACT
                    'qui bisogna scegliere qualunque delle DIMS per trovare i PICCHI di oGGni asse, senno si potrebbe chiedere direttamente nella HDD anzichè
                    'passare al model...
                    Select Case .typ
                        ' No page is rebuilt for 2D5TEN1, 2D5TEN2 or 3Ds under WFP_ACT.
                        Case BAR5TEN.TMap._2D5TEN1
                        Case BAR5TEN.TMap._2D5TEN2
                        Case BAR5TEN.TMap._3Ds

                            'SONO SOLO SINGOLO ASSE PIU FASCE TEMPORALI

                        Case BAR5TEN.TMap._3D5TEN

                            ' S-page working set for WFP_ACT. It is built the same way as under
                            ' BUDGET, one entry per target iDDv.
                            Dim d_p3Ds As New Dictionary(Of Short, BAR5TENpageTypeS)(HDDv.Count)
                            For Each oDDvi In HDDv
                                d_p3Ds.Add(oDDvi.iDDv, New BAR5TENpageTypeS(.h_FLD_NR))
                                LastPag(oDDvi.iDDv) = oDDvi.BAR5TEN.tenHBMP_S(iMap0).Count - 1
                            Next

                            ' Each index is filtered by ForceAllPages or by its i * 10000 + iDDv
                            ' key before any work is done.
                            For i As Integer = 0 To .BAR5TEN.tenDICS(iMap0).Count - 1

                                'GUARDARE a destra se iMap1, dove diciam 1d su oDDvJ00!

                                Dim sKEY As ULong = i * 10000.0 + .iDDv

                                If ForceAllPages OrElse (PagesToAlign.ContainsKey(sKEY)) Then
                                Else
                                    Continue For
                                End If

                                Dim p3D As BAR5TENpageTypeS
                                ' Source page i of the 3D5TEN map, read with USINGAlone.
                                p3D = .BAR5TEN.PageGet_S(iMap0, i, VarianceModeEnum.USINGAlone)
                                Dim DenTot As Double = 0
                                For Each oDDvi In HDDv
                                    d_p3Ds(oDDvi.iDDv) = New BAR5TENpageTypeS(.h_FLD_NR)
                                Next
                                For Each _BAR As Integer In p3D.cptr.Keys
                                    Dim Chap As BAR5TENchapterTypeS = p3D.cptr(_BAR)
                                    'non è più vero, ma non serve neanche l'ordinamento: occorre solo attivare le colonne corrette in bExporting!
                                    DenTot += Chap.vals.Sum
                                    ' Targets share in the values only when the list is not empty.
                                    ' The total is kept either way.
                                    If Not fEmptyHDDv Then
                                        Dim X As BitArray = Chap.bits
                                        Dim iBit As Short = -1
                                        For j As Short = 0 To .h_FLD_UB

                                            If X(j) = False Then
                                                Continue For
                                            End If

                                            Dim iRow As Integer = _BAR * oDDv.h_FLD_NR + j

                                            ' WFP_ACT sources decode rows from JAR5T3Ds, the array
                                            ' built at the top of the method when it was missing.
                                            Dim oDataJAR As ULong = oDDj.JAR5T3Ds(iMap0).Arr5(iRow \ K_JARR)(iRow Mod K_JARR)


                                            ' Here the decoded coordinates must number at least
                                            ' three, because COSTS targets may take index 2 and
                                            ' BUDGET targets take pairs up to index 2.
                                            Dim Coo As Integer() = oDDj.JAR5T3Ds(iMap0).SidxsOf(oDataJAR)

                                            'UN SOLO BIT IN ACCENSIONE PER OGNI USCITA DI
                                            iBit += 1
                                            Dim R As Single = Chap.vals(iBit)

                                            For Each oDDvi In HDDv
                                                Dim DDj As DDjType = oDDvi.BAR5TEN.tenDDj

                                                ' Unlike the BUDGET source, this source feeds two
                                                ' kinds of target: COSTS targets by a single
                                                ' coordinate and BUDGET targets by a pair.
                                                Select Case oDDvi.EngineBit
                                                    Case EngineBit.COSTS
                                                        Dim iDim As Short = oDDvi.ver
                                                        Dim _Arr As UInteger
                                                        Select Case iDim

                                                            ' COSTS targets pick one coordinate by ver:
                                                            ' WFP5TBMlcf takes index 0, WFP5TBBp index 1 and
                                                            ' WFP5TBSp index 2, each mapped into the target's 1D
                                                            ' JAR.
                                                            Case VERsDIMs.WFP5TBMlcf
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(0))

                                                            Case VERsDIMs.WFP5TBBp
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(1))

                                                            Case VERsDIMs.WFP5TBSp
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(2))
                                                            Case Else
                                                                Continue For
                                                        End Select

                                                        d_p3Ds(oDDvi.iDDv).EvoAdd(_Arr, R)

                                                    ' BUDGET targets map a pair of coordinates into
                                                    ' their 2D JAR: COS5T1 uses (0, 1), COS5T1d uses (0,
                                                    ' 2) and COS5T1bp uses (1, 2). Example: coordinates
                                                    ' {4, 9, 2} under COS5T1d become IdxOfSet(4, 2).
                                                    Case EngineBit.BUDGET
                                                        Dim iDim As Short = oDDvi.ver
                                                        Dim _Arr As UInteger
                                                        Select Case iDim

                                                            Case VERsDIMs.COS5T1
                                                                _Arr = DDj.JAR5T2Ds(iMap0).IdxOfSet(Coo(0), Coo(1))

                                                            Case VERsDIMs.COS5T1d
                                                                _Arr = DDj.JAR5T2Ds(iMap0).IdxOfSet(Coo(0), Coo(2))

                                                            Case VERsDIMs.COS5T1bp
                                                                _Arr = DDj.JAR5T2Ds(iMap0).IdxOfSet(Coo(1), Coo(2))
                                                        End Select

                                                        ' The pair-based position and the value go to this
                                                        ' BUDGET target's working page.
                                                        d_p3Ds(oDDvi.iDDv).EvoAdd(_Arr, R)
                                                End Select

                                            Next

                                        Next
                                    End If
                                Next
                                'SERVE PER FERMARSI QUI Che VENGONO POI PASSATI SU QUELLI
                                If ForceAllPages OrElse (i > oDDvJ00.BAR5TEN.tenVals_S(iMap0).Count - 1) Then
                                    ' Past the end of tenVals_S, or when forced, the total is
                                    ' appended; otherwise the else branch writes slot i.
                                    oDDvJ00.BAR5TEN.tenVals_S(iMap0).Add(DenTot)
                                Else
                                    oDDvJ00.BAR5TEN.tenVals_S(iMap0)(i) = DenTot
                                End If

                                For Each oDDvi In HDDv
                                    Dim p3Ds As BAR5TENpageTypeS = d_p3Ds(oDDvi.iDDv)
                                    p3Ds.EvoCompact()
                                    If ForceAllPages OrElse (i > LastPag(oDDvi.iDDv)) Then
                                        ' Compacted S pages are appended past LastPag or in forced
                                        ' mode, and otherwise replace slot i.
                                        oDDvi.BAR5TEN.tenHBMP_S(iMap0).Add(d_p3Ds(oDDvi.iDDv))
                                    Else
                                        oDDvi.BAR5TEN.tenHBMP_S(iMap0)(i) = d_p3Ds(oDDvi.iDDv)
                                    End If
                                Next

                            Next

                        ' D-page path under WFP_ACT, shared by the 2D5TEN1d and 3D5TEN1 map types.
                        Case BAR5TEN.TMap._2D5TEN1d, BAR5TEN.TMap._3D5TEN1
                            Dim d_p2D As New Dictionary(Of Short, BAR5TENpageTypeD)(HDDv.Count)
                            For Each oDDvi In HDDv
                                d_p2D.Add(oDDvi.iDDv, New BAR5TENpageTypeD(.h_FLD_NR))
                                LastPag(oDDvi.iDDv) = oDDvi.BAR5TEN.tenHBMP_D(iMap0).Count - 1
                            Next

                            For i As Integer = 0 To .BAR5TEN.tenDICS(iMap0).Count - 1

                                Dim sKEY As ULong = i * 10000.0 + .iDDv

                                If ForceAllPages OrElse (PagesToAlign.ContainsKey(sKEY)) Then
                                Else
                                    Continue For
                                End If

                                Dim p2D As BAR5TENpageTypeD
                                ' Source D page for index i, read with USINGAlone.
                                p2D = .BAR5TEN.PageGet_D(iMap0, i, VarianceModeEnum.USINGAlone)
                                Dim DenTot As Double = 0
                                For Each oDDvi In HDDv
                                    d_p2D(oDDvi.iDDv) = New BAR5TENpageTypeD(.h_FLD_NR)
                                Next
                                For Each _BAR As Integer In p2D.cptr.Keys
                                    Dim Chap As BAR5TENchapterTypeD = p2D.cptr(_BAR)
                                    ' The Double chapter values are summed directly into the page
                                    ' total.
                                    DenTot += Chap.vals.Sum
                                    If Not fEmptyHDDv Then
                                        Dim X As BitArray = Chap.bits
                                        Dim iBit As Short = -1
                                        For j As Short = 0 To .h_FLD_UB

                                            If X(j) = False Then
                                                Continue For
                                            End If

                                            Dim iRow As Integer = _BAR * oDDv.h_FLD_NR + j

                                            ' Rows are decoded from JAR5T3Ds, as in the WFP_ACT
                                            ' S-page path.
                                            Dim oDataJAR As ULong = oDDj.JAR5T3Ds(iMap0).Arr5(iRow \ K_JARR)(iRow Mod K_JARR)


                                            Dim Coo As Integer() = oDDj.JAR5T3Ds(iMap0).SidxsOf(oDataJAR)

                                            'UN SOLO BIT IN ACCENSIONE PER OGNI USCITA DI
                                            iBit += 1
                                            ' D pages carry R as a Double into both COSTS and
                                            ' BUDGET targets.
                                            Dim R As Double = Chap.vals(iBit)

                                            For Each oDDvi In HDDv
                                                Dim DDj As DDjType = oDDvi.BAR5TEN.tenDDj

                                                Select Case oDDvi.EngineBit
                                                    Case EngineBit.COSTS
                                                        Dim iDim As Short = oDDvi.ver
                                                        Dim _Arr As UInteger
                                                        Select Case iDim

                                                            ' COSTS targets use one coordinate: index 0, 1 or 2
                                                            ' for WFP5TBMlcf, WFP5TBBp and WFP5TBSp.
                                                            Case VERsDIMs.WFP5TBMlcf
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(0))

                                                            Case VERsDIMs.WFP5TBBp
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(1))

                                                            Case VERsDIMs.WFP5TBSp
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(2))
                                                            Case Else
                                                                Continue For
                                                        End Select
                                                        d_p2D(oDDvi.iDDv).EvoAdd(_Arr, R)

                                                    ' BUDGET targets use the same coordinate pairs as
                                                    ' the S-page path: (0, 1), (0, 2) or (1, 2).
                                                    Case EngineBit.BUDGET
                                                        Dim iDim As Short = oDDvi.ver
                                                        Dim _Arr As UInteger
                                                        Select Case iDim

                                                            Case VERsDIMs.COS5T1
                                                                _Arr = DDj.JAR5T2Ds(iMap0).IdxOfSet(Coo(0), Coo(1))

                                                            Case VERsDIMs.COS5T1d
                                                                _Arr = DDj.JAR5T2Ds(iMap0).IdxOfSet(Coo(0), Coo(2))

                                                            Case VERsDIMs.COS5T1bp
                                                                _Arr = DDj.JAR5T2Ds(iMap0).IdxOfSet(Coo(1), Coo(2))
                                                        End Select
                                                        d_p2D(oDDvi.iDDv).EvoAdd(_Arr, R)
                                                End Select

                                            Next

                                        Next
                                    End If
                                Next
                                'SERVE PER FERMARSI QUI Che VENGONO POI PASSATI SU QUELLI
                                If ForceAllPages OrElse (i > oDDvJ00.BAR5TEN.tenVals_D(iMap0).Count - 1) Then
                                    ' The total goes to tenVals_D of oDDvJ00, which must not be
                                    ' Nothing here.
                                    oDDvJ00.BAR5TEN.tenVals_D(iMap0).Add(DenTot)
                                Else
                                    oDDvJ00.BAR5TEN.tenVals_D(iMap0)(i) = DenTot
                                End If


                                For Each oDDvi In HDDv
                                    Dim p2Ds As BAR5TENpageTypeD = d_p2D(oDDvi.iDDv)
                                    p2Ds.EvoCompact()
                                    If ForceAllPages OrElse (i > LastPag(oDDvi.iDDv)) Then
                                        ' Rebuilt D pages are stored in tenHBMP_D by the same
                                        ' LastPag rule.
                                        oDDvi.BAR5TEN.tenHBMP_D(iMap0).Add(d_p2D(oDDvi.iDDv))
                                    Else
                                        oDDvi.BAR5TEN.tenHBMP_D(iMap0)(i) = d_p2D(oDDvi.iDDv)
                                    End If
                                Next
                            Next

                        ' I-page path under WFP_ACT for 1D5TEN sources.
                        Case BAR5TEN.TMap._1D5TEN
                            Dim d_p1D As New Dictionary(Of Short, BAR5TENpageTypeI)(HDDv.Count)
                            For Each oDDvi In HDDv
                                d_p1D.Add(oDDvi.iDDv, New BAR5TENpageTypeI(.h_FLD_NR))
                                LastPag(oDDvi.iDDv) = oDDvi.BAR5TEN.tenHBMP_I(iMap0).Count - 1
                            Next

                            For i As Integer = 0 To .BAR5TEN.tenDICS(iMap0).Count - 1

                                'GUARDARE a destra se iMap1, dove diciam 1d su oDDvJ00!

                                Dim sKEY As ULong = i * 10000.0 + .iDDv

                                If ForceAllPages OrElse (PagesToAlign.ContainsKey(sKEY)) Then
                                Else
                                    Continue For
                                End If
                                Dim p1D As BAR5TENpageTypeI
                                ' PageGet_I again takes no variance mode.
                                p1D = .BAR5TEN.PageGet_I(iMap0, i)
                                Dim DenTot As Double = 0
                                For Each oDDvi In HDDv
                                    d_p1D(oDDvi.iDDv) = New BAR5TENpageTypeI(.h_FLD_NR)
                                Next
                                For Each _BAR As Integer In p1D.cptr.Keys
                                    Dim Chap As BAR5TENchapterTypeI = p1D.cptr(_BAR)
                                    ' The Short chapter values are accumulated one by one into the
                                    ' Double total.
                                    For Each ibitX16 As Short In Chap.vals
                                        'non è più vero, ma non serve neanche l'ordinamento: occorre solo attivare le colonne corrette in bExporting!
                                        DenTot += ibitX16
                                    Next


                                    If Not fEmptyHDDv Then
                                        Dim X As BitArray = Chap.bits
                                        Dim iBit As Short = -1
                                        For j As Short = 0 To .h_FLD_UB
                                            If X(j) = False Then
                                                Continue For
                                            End If

                                            Dim iRow As Integer = _BAR * oDDv.h_FLD_NR + j

                                            ' The packed value for the row is read from JAR5T3Ds
                                            ' and decoded below.
                                            Dim oDataJAR As ULong = oDDj.JAR5T3Ds(iMap0).Arr5(iRow \ K_JARR)(iRow Mod K_JARR)


                                            Dim Coo As Integer() = oDDj.JAR5T3Ds(iMap0).SidxsOf(oDataJAR)

                                            'UN SOLO BIT IN ACCENSIONE PER OGNI USCITA DI
                                            iBit += 1
                                            ' The Short value for this set bit, widened to Single.
                                            Dim R As Single = Chap.vals(iBit)

                                            For Each oDDvi In HDDv
                                                Dim DDj As DDjType = oDDvi.BAR5TEN.tenDDj

                                                ' Both COSTS and BUDGET targets are served, using
                                                ' the same coordinate choices as the other WFP_ACT
                                                ' paths.
                                                Select Case oDDvi.EngineBit
                                                    Case EngineBit.COSTS
                                                        Dim iDim As Short = oDDvi.ver
                                                        Dim _Arr As UInteger
                                                        Select Case iDim

                                                            Case VERsDIMs.WFP5TBMlcf
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(0))

                                                            Case VERsDIMs.WFP5TBBp
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(1))

                                                            Case VERsDIMs.WFP5TBSp
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(2))
                                                            Case Else
                                                                Continue For
                                                        End Select

                                                        d_p1D(oDDvi.iDDv).EvoAdd(_Arr, R)

                                                    ' The pair choice by ver feeds the BUDGET target's
                                                    ' 2D JAR.
                                                    Case EngineBit.BUDGET
                                                        Dim iDim As Short = oDDvi.ver
                                                        Dim _Arr As UInteger
                                                        Select Case iDim

                                                            Case VERsDIMs.COS5T1
                                                                _Arr = DDj.JAR5T2Ds(iMap0).IdxOfSet(Coo(0), Coo(1))

                                                            Case VERsDIMs.COS5T1d
                                                                _Arr = DDj.JAR5T2Ds(iMap0).IdxOfSet(Coo(0), Coo(2))

                                                            Case VERsDIMs.COS5T1bp
                                                                _Arr = DDj.JAR5T2Ds(iMap0).IdxOfSet(Coo(1), Coo(2))
                                                        End Select

                                                        d_p1D(oDDvi.iDDv).EvoAdd(_Arr, R)
                                                End Select

                                            Next

                                        Next
                                    End If
                                Next
                                'SERVE PER FERMARSI QUI Che VENGONO POI PASSATI SU QUELLI
                                If ForceAllPages OrElse (i > oDDvJ00.BAR5TEN.tenVals_I(iMap0).Count - 1) Then
                                    ' The I-page total goes to tenVals_I of oDDvJ00 under the
                                    ' usual append-or-overwrite rule.
                                    oDDvJ00.BAR5TEN.tenVals_I(iMap0).Add(DenTot)
                                Else
                                    oDDvJ00.BAR5TEN.tenVals_I(iMap0)(i) = DenTot
                                End If
                                For Each oDDvi In HDDv
                                    Dim p1Ds As BAR5TENpageTypeI = d_p1D(oDDvi.iDDv)
                                    p1Ds.EvoCompact()
                                    If ForceAllPages OrElse (i > LastPag(oDDvi.iDDv)) Then
                                        oDDvi.BAR5TEN.tenHBMP_I(iMap0).Add(d_p1D(oDDvi.iDDv))
                                    Else
                                        oDDvi.BAR5TEN.tenHBMP_I(iMap0)(i) = d_p1D(oDDvi.iDDv)
                                    End If
                                Next
                            Next

                    End Select


                ' Under a WFP_PLAN source, coordinates come from JAR5T4Ds and only COSTS targets
                ' are served, with a choice among four coordinates. oDDvJ00 must be supplied, as
                ' under WFP_ACT.
                Case EngineBit.WFP_PLAN
                    'qui bisogna scegliere qualunque delle DIMS per trovare i PICCHI di oGGni asse, senno si potrebbe chiedere direttamente nella HDD anzichè
                    'passare al model...
                    Select Case .typ
                        ' No page is rebuilt for 2D5TEN1, 2D5TEN2 or 3Ds under WFP_PLAN.
                        Case BAR5TEN.TMap._2D5TEN1
                        Case BAR5TEN.TMap._2D5TEN2
                        Case BAR5TEN.TMap._3Ds

                            'SONO SOLO SINGOLO ASSE PIU FASCE TEMPORALI

                        Case BAR5TEN.TMap._3D5TEN

                            Dim d_p3Ds As New Dictionary(Of Short, BAR5TENpageTypeS)(HDDv.Count)
                            For Each oDDvi In HDDv
                                d_p3Ds.Add(oDDvi.iDDv, New BAR5TENpageTypeS(.h_FLD_NR))
                                LastPag(oDDvi.iDDv) = oDDvi.BAR5TEN.tenHBMP_S(iMap0).Count - 1
                            Next

                            For i As Integer = 0 To .BAR5TEN.tenDICS(iMap0).Count - 1

                                'GUARDARE a destra se iMap1, dove diciam 1d su oDDvJ00!

                                Dim sKEY As ULong = i * 10000.0 + .iDDv

                                If ForceAllPages OrElse (PagesToAlign.ContainsKey(sKEY)) Then
                                Else
                                    Continue For
                                End If

                                Dim p3D As BAR5TENpageTypeS
                                ' Source S page for index i, read with USINGAlone.
                                p3D = .BAR5TEN.PageGet_S(iMap0, i, VarianceModeEnum.USINGAlone)
                                Dim DenTot As Double = 0
                                For Each oDDvi In HDDv
                                    d_p3Ds(oDDvi.iDDv) = New BAR5TENpageTypeS(.h_FLD_NR)
                                Next
                                For Each _BAR As Integer In p3D.cptr.Keys
                                    Dim Chap As BAR5TENchapterTypeS = p3D.cptr(_BAR)
                                    'non è più vero, ma non serve neanche l'ordinamento: occorre solo attivare le colonne corrette in bExporting!
                                    DenTot += Chap.vals.Sum
                                    ' When tenMode is 4 the bit walk is skipped even if there are
                                    ' targets. The page total is still computed and stored, and
                                    ' each target receives an empty compacted page.
                                    If Not fEmptyHDDv AndAlso .tenMode <> 4 Then
                                        Dim X As BitArray = Chap.bits
                                        Dim iBit As Short = -1
                                        For j As Short = 0 To .h_FLD_UB

                                            If X(j) = False Then
                                                Continue For
                                            End If

                                            Dim iRow As Integer = _BAR * oDDv.h_FLD_NR + j

                                            ' WFP_PLAN sources decode rows from JAR5T4Ds, the
                                            ' array built at the top of the method when it was
                                            ' missing.
                                            Dim oDataJAR As ULong = oDDj.JAR5T4Ds(iMap0).Arr5(iRow \ K_JARR)(iRow Mod K_JARR)


                                            ' The decoded coordinates must number at least four
                                            ' here, since COS5T1ap takes index 3.
                                            Dim Coo As Integer() = oDDj.JAR5T4Ds(iMap0).SidxsOf(oDataJAR)

                                            'UN SOLO BIT IN ACCENSIONE PER OGNI USCITA DI
                                            iBit += 1
                                            Dim R As Single = Chap.vals(iBit)

                                            For Each oDDvi In HDDv
                                                Dim DDj As DDjType = oDDvi.BAR5TEN.tenDDj

                                                Select Case oDDvi.EngineBit
                                                    Case EngineBit.COSTS
                                                        Dim iDim As Short = oDDvi.ver
                                                        Dim _Arr As UInteger
                                                        ' COSTS targets choose a coordinate by ver: COS5T1
                                                        ' takes 0, COS5T1d 1, COS5T1bp 2 and COS5T1ap 3,
                                                        ' each mapped into the target's 1D JAR. Any other
                                                        ' ver skips that target.
                                                        Select Case iDim

                                                            Case VERsDIMs.COS5T1
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(0))

                                                            Case VERsDIMs.COS5T1d
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(1))

                                                            Case VERsDIMs.COS5T1bp
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(2))

                                                            Case VERsDIMs.COS5T1ap
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(3))

                                                            Case Else
                                                                Continue For
                                                        End Select

                                                        ' The DirectCast names the type the dictionary
                                                        ' already holds, so it does not change the call.
                                                        DirectCast(d_p3Ds(oDDvi.iDDv), BAR5TENpageTypeS).EvoAdd(_Arr, R)
                                                End Select

                                            Next

                                        Next
                                    End If
                                Next
                                'SERVE PER FERMARSI QUI Che VENGONO POI PASSATI SU QUELLI
                                If ForceAllPages OrElse (i > oDDvJ00.BAR5TEN.tenVals_S(iMap0).Count - 1) Then
                                    ' The total goes to tenVals_S, appended past its end or when
                                    ' forced, and otherwise written to slot i.
                                    oDDvJ00.BAR5TEN.tenVals_S(iMap0).Add(DenTot)
                                Else
                                    oDDvJ00.BAR5TEN.tenVals_S(iMap0)(i) = DenTot
                                End If

                                For Each oDDvi In HDDv
                                    Dim p3Ds As BAR5TENpageTypeS = d_p3Ds(oDDvi.iDDv)
                                    p3Ds.EvoCompact()
                                    If ForceAllPages OrElse (i > LastPag(oDDvi.iDDv)) Then
                                        ' Rebuilt S pages are appended or replace slot i according
                                        ' to LastPag.
                                        oDDvi.BAR5TEN.tenHBMP_S(iMap0).Add(d_p3Ds(oDDvi.iDDv))
                                    Else
                                        oDDvi.BAR5TEN.tenHBMP_S(iMap0)(i) = d_p3Ds(oDDvi.iDDv)
                                    End If
                                Next

                            Next

                        ' D-page path under WFP_PLAN, shared by 2D5TEN1d and 3D5TEN1.
                        Case BAR5TEN.TMap._2D5TEN1d, BAR5TEN.TMap._3D5TEN1
                            Dim d_p2D As New Dictionary(Of Short, BAR5TENpageTypeD)(HDDv.Count)
                            For Each oDDvi In HDDv
                                d_p2D.Add(oDDvi.iDDv, New BAR5TENpageTypeD(.h_FLD_NR))
                                LastPag(oDDvi.iDDv) = oDDvi.BAR5TEN.tenHBMP_D(iMap0).Count - 1
                            Next
                            For i As Integer = 0 To .BAR5TEN.tenDICS(iMap0).Count - 1

                                Dim sKEY As ULong = i * 10000.0 + .iDDv

                                If ForceAllPages OrElse (PagesToAlign.ContainsKey(sKEY)) Then
                                Else
                                    Continue For
                                End If

                                Dim p2D As BAR5TENpageTypeD
                                ' Source D page for index i, read with USINGAlone.
                                p2D = .BAR5TEN.PageGet_D(iMap0, i, VarianceModeEnum.USINGAlone)
                                Dim DenTot As Double = 0
                                For Each oDDvi In HDDv
                                    d_p2D(oDDvi.iDDv) = New BAR5TENpageTypeD(.h_FLD_NR)
                                Next
                                For Each _BAR As Integer In p2D.cptr.Keys
                                    Dim Chap As BAR5TENchapterTypeD = p2D.cptr(_BAR)
                                    DenTot += Chap.vals.Sum
                                    ' The same tenMode 4 gate as the S-page path: with mode 4 only
                                    ' the total is produced.
                                    If Not fEmptyHDDv AndAlso .tenMode <> 4 Then
                                        Dim X As BitArray = Chap.bits
                                        Dim iBit As Short = -1
                                        For j As Short = 0 To .h_FLD_UB

                                            If X(j) = False Then
                                                Continue For
                                            End If

                                            Dim iRow As Integer = _BAR * oDDv.h_FLD_NR + j

                                            ' Rows are decoded from JAR5T4Ds, as in the other
                                            ' WFP_PLAN paths.
                                            Dim oDataJAR As ULong = oDDj.JAR5T4Ds(iMap0).Arr5(iRow \ K_JARR)(iRow Mod K_JARR)


                                            Dim Coo As Integer() = oDDj.JAR5T4Ds(iMap0).SidxsOf(oDataJAR)

                                            'UN SOLO BIT IN ACCENSIONE PER OGNI USCITA DI

                                            iBit += 1
                                            ' R stays Double for D pages.
                                            Dim R As Double = Chap.vals(iBit)

                                            For Each oDDvi In HDDv
                                                Dim DDj As DDjType = oDDvi.BAR5TEN.tenDDj

                                                Select Case oDDvi.EngineBit
                                                    Case EngineBit.COSTS
                                                        Dim iDim As Short = oDDvi.ver
                                                        Dim _Arr As UInteger
                                                        ' The same four-way coordinate choice: indices 0 to
                                                        ' 3 for COS5T1, COS5T1d, COS5T1bp and COS5T1ap.
                                                        Select Case iDim

                                                            Case VERsDIMs.COS5T1
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(0))

                                                            Case VERsDIMs.COS5T1d
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(1))

                                                            Case VERsDIMs.COS5T1bp
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(2))

                                                            Case VERsDIMs.COS5T1ap
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(3))

                                                            Case Else
                                                                Continue For
                                                        End Select

                                                        ' The DirectCast is a plain cast to the dictionary's
                                                        ' own value type.
                                                        DirectCast(d_p2D(oDDvi.iDDv), BAR5TENpageTypeD).EvoAdd(_Arr, R)
                                                End Select

                                            Next

                                        Next
                                    End If
                                Next
                                'SERVE PER FERMARSI QUI Che VENGONO POI PASSATI SU QUELLI
                                If ForceAllPages OrElse (i > oDDvJ00.BAR5TEN.tenVals_D(iMap0).Count - 1) Then
                                    ' The D-page total goes to tenVals_D of oDDvJ00 under the same
                                    ' append-or-overwrite rule.
                                    oDDvJ00.BAR5TEN.tenVals_D(iMap0).Add(DenTot)
                                Else
                                    oDDvJ00.BAR5TEN.tenVals_D(iMap0)(i) = DenTot
                                End If


                                For Each oDDvi In HDDv
                                    Dim p2Ds As BAR5TENpageTypeD = d_p2D(oDDvi.iDDv)
                                    p2Ds.EvoCompact()
                                    If ForceAllPages OrElse (i > LastPag(oDDvi.iDDv)) Then
                                        ' D pages are stored in tenHBMP_D by the LastPag rule.
                                        oDDvi.BAR5TEN.tenHBMP_D(iMap0).Add(d_p2D(oDDvi.iDDv))
                                    Else
                                        oDDvi.BAR5TEN.tenHBMP_D(iMap0)(i) = d_p2D(oDDvi.iDDv)
                                    End If
                                Next

                            Next

                        ' I-page path under WFP_PLAN for 1D5TEN sources.
                        Case BAR5TEN.TMap._1D5TEN
                            Dim d_p1D As New Dictionary(Of Short, BAR5TENpageTypeI)(HDDv.Count)
                            For Each oDDvi In HDDv
                                d_p1D.Add(oDDvi.iDDv, New BAR5TENpageTypeI(.h_FLD_NR))
                                LastPag(oDDvi.iDDv) = oDDvi.BAR5TEN.tenHBMP_I(iMap0).Count - 1
                            Next

                            For i As Integer = 0 To .BAR5TEN.tenDICS(iMap0).Count - 1

                                'GUARDARE a destra se iMap1, dove diciam 1d su oDDvJ00!

                                Dim sKEY As ULong = i * 10000.0 + .iDDv

                                If ForceAllPages OrElse (PagesToAlign.ContainsKey(sKEY)) Then
                                Else
                                    Continue For
                                End If
                                Dim p1D As BAR5TENpageTypeI
                                ' PageGet_I takes no variance mode.
                                p1D = .BAR5TEN.PageGet_I(iMap0, i)
                                Dim DenTot As Double = 0
                                For Each oDDvi In HDDv
                                    d_p1D(oDDvi.iDDv) = New BAR5TENpageTypeI(.h_FLD_NR)
                                Next
                                For Each _BAR As Integer In p1D.cptr.Keys
                                    Dim Chap As BAR5TENchapterTypeI = p1D.cptr(_BAR)
                                    ' The Short values are summed into the Double total one at a
                                    ' time.
                                    For Each ibitX16 As Short In Chap.vals
                                        'non è più vero, ma non serve neanche l'ordinamento: occorre solo attivare le colonne corrette in bExporting!
                                        DenTot += ibitX16
                                    Next


                                    ' With tenMode 4 or no targets, the fields are not
                                    ' redistributed.
                                    If Not fEmptyHDDv AndAlso .tenMode <> 4 Then
                                        Dim X As BitArray = Chap.bits
                                        Dim iBit As Short = -1
                                        For j As Short = 0 To .h_FLD_UB
                                            If X(j) = False Then
                                                Continue For
                                            End If

                                            Dim iRow As Integer = _BAR * oDDv.h_FLD_NR + j

                                            ' The packed row value comes from JAR5T4Ds.
                                            Dim oDataJAR As ULong = oDDj.JAR5T4Ds(iMap0).Arr5(iRow \ K_JARR)(iRow Mod K_JARR)


                                            Dim Coo As Integer() = oDDj.JAR5T4Ds(iMap0).SidxsOf(oDataJAR)

                                            'UN SOLO BIT IN ACCENSIONE PER OGNI USCITA DI

                                            iBit += 1
                                            ' The Short field value, widened to Single.
                                            Dim R As Single = Chap.vals(iBit)

                                            For Each oDDvi In HDDv
                                                Dim DDj As DDjType = oDDvi.BAR5TEN.tenDDj

                                                Select Case oDDvi.EngineBit
                                                    Case EngineBit.COSTS
                                                        Dim _Arr As UInteger
                                                        ' The switch is on oDDvi.ver directly, with the same
                                                        ' mapping of four values to coordinates 0 to 3.
                                                        Select Case oDDvi.ver

                                                            Case VERsDIMs.COS5T1
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(0))

                                                            Case VERsDIMs.COS5T1d
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(1))

                                                            Case VERsDIMs.COS5T1bp
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(2))

                                                            Case VERsDIMs.COS5T1ap
                                                                _Arr = DDj.JAR5T1Ds(iMap0).IdxOfSet(Coo(3))

                                                            Case Else
                                                                Continue For
                                                        End Select

                                                        DirectCast(d_p1D(oDDvi.iDDv), BAR5TENpageTypeI).EvoAdd(_Arr, R)
                                                End Select

                                            Next

                                        Next
                                    End If
                                Next
                                'SERVE PER FERMARSI QUI Che VENGONO POI PASSATI SU QUELLI
                                If ForceAllPages OrElse (i > oDDvJ00.BAR5TEN.tenVals_I(iMap0).Count - 1) Then
                                    ' The I-page total goes to tenVals_I of oDDvJ00, appended past
                                    ' the end or when forced.
                                    oDDvJ00.BAR5TEN.tenVals_I(iMap0).Add(DenTot)
                                Else
                                    oDDvJ00.BAR5TEN.tenVals_I(iMap0)(i) = DenTot
                                End If
                                For Each oDDvi In HDDv
                                    Dim p1Ds As BAR5TENpageTypeI = d_p1D(oDDvi.iDDv)
                                    p1Ds.EvoCompact()
                                    If ForceAllPages OrElse (i > LastPag(oDDvi.iDDv)) Then
                                        oDDvi.BAR5TEN.tenHBMP_I(iMap0).Add(d_p1D(oDDvi.iDDv))
                                    Else
                                        oDDvi.BAR5TEN.tenHBMP_I(iMap0)(i) = d_p1D(oDDvi.iDDv)
                                    End If
                                Next
                            Next

                    End Select
            End Select

            ' After every page loop has called IdxOfSet on the targets' JAR arrays, each target's
            ' array for its own engine is wrapped again with its IdxMaxRounded value, and its DDj
            ' is flagged as run. This also happens when no page was selected or when the map type
            ' had an empty case.
            For Each oDDvi In HDDv
                Dim DDj As DDjType = oDDvi.BAR5TEN.tenDDj

                Select Case oDDvi.EngineBit
                    ' COSTS targets re-wrap JAR5T1Ds, the array the single-coordinate IdxOfSet
                    ' calls above worked on.
                    Case EngineBit.COSTS
                        DDj.JAR5T1Ds(iMap0).WrapToArray(DDj.IdxMaxRounded(iMap0))
                        ' run is set only after the wrap, and only for the three engines listed in
                        ' this Select.
                        DDj.run = True
                    ' BUDGET targets re-wrap JAR5T2Ds, the array used by the two-coordinate
                    ' IdxOfSet calls.
                    Case EngineBit.BUDGET
                        DDj.JAR5T2Ds(iMap0).WrapToArray(DDj.IdxMaxRounded(iMap0))
                        DDj.run = True
                    ' WFP_ACT targets re-wrap JAR5T3Ds. A target of any other engine, WFP_PLAN
                    ' included, matches no case, so its array is not re-wrapped and its run flag
                    ' is left as it was.
                    Case EngineBit.WFP_ACT
                        DDj.JAR5T3Ds(iMap0).WrapToArray(DDj.IdxMaxRounded(iMap0))
                        DDj.run = True
                End Select
            Next
        End With

    End Sub

End Class

End Module
