' Keeps the XML definition stores for tables (DDv), arrays (DDj) and entities (DDe) in step with
' the loaded arrays on oStm.oDtb. Each entry point takes a text action that selects one
' maintenance case. Every case that changes an XML record writes its store back through the
' matching Serialize call. Any new index comes from a counter in BeXmlHDR, which is incremented
' and saved with BeDDheaderSerialize before it is used. Table changes also reach the physical
' tables and files through DTBdfnVRB, DTBdltVRB, RemoveProtocol and FileKill. Option Compare Text
' makes every = and <> string test below ignore case, but String.Contains stays case-sensitive.
Option Compare Text

Imports BEng.Z_Common
Imports BEng.Z_Users
Imports BEng.ctxt
Imports BEng.Z_Test
Imports BEng.DReadProtocols
Imports System.IO
Imports BEng.TYPES_DB
Imports BoardSharedStructures

Partial Public Module BEng_DB


    ''' <summary>
    ''' Applies one action (secondafase, merge, delete, remove_nam or kill_files, matched
    ''' case-insensitively) for the table record BeRecDDv. The function returns the XML index only
    ''' when merge creates or replaces a record; every other path, including the early exit, returns
    ''' 0. Only that same merge path sets wResetDD to True, so callers can tell a structural change
    ''' from a property-only update. BuildingNewRubberCube is not read here.
    ''' </summary>
    Public Function BeMaintain_DDv(ByVal oStm As oStmType, ByVal wAction As String, ByVal BeRecDDv As RecordDDv, Optional ByRef wResetDD As Boolean = False, Optional ByVal BuildingNewRubberCube As Boolean = False) As Integer
        Dim idx As Integer
        Dim Nam As String
        Dim i As Short
        Dim d As Short
        Dim t As Short
        Dim DfnIdx As Short
        Dim NumDims As Short
        Dim NumHeadDims As Short
        Dim SameDims As Boolean
        Dim Err As Boolean
        Dim Element As Short
        Dim Member As Short
        Dim wTbl As String
        Dim Rename As Boolean
        Dim x As Short
        Dim NumDDvDims As Short
        ' Slot 0 is unused. Slots 1 to 32 hold the record's dims with zero padding after NrD, so
        ' NrD 2 with dms {5, 7} gives wDms(1)=5, wDms(2)=7 and zeros from slot 3 on.
        Dim wDms(32) As Short
        Dim HereDDv As RecordDDv = New RecordDDv
        Dim HereDDvXML As RecordDDv

        ' When the DDe store is not loaded, nothing is done: a message is shown and the function
        ' returns 0.
        If IsNothing(oStm.oDtb.BeXmlDDe) Then
            M_box("Action " & wAction & " DDvXML not loaded")
            Exit Function
        End If

        SameDims = False          ' id NOT same
        Select Case LCase$(wAction)

            ' Checks each XML record with this name against the loaded table of the same name and
            ' version. It creates the physical table when it is missing and recreates it when its
            ' structure differs.
            Case "secondafase"
                DfnIdx = 0
                For Each HereDDv In oStm.oDtb.BeXmlDDv.Records
                    Nam = HereDDv.Nam
                    If Trim$(Nam) = Trim$(BeRecDDv.Nam) Then
                        ' A table name is the record name plus a four-digit version, e.g. Nam
                        ' Sales and Ver 3 give Sales0003. The loaded DDv array is matched on this
                        ' exact form.
                        wTbl = HereDDv.Nam & Format(HereDDv.Ver, "0000")
                        NumHeadDims = CShort(HereDDv.Typ)
                        NumDDvDims = CShort(HereDDv.NrD)

                        For t = 1 To 32        ' Dims in recordDDv are always zero
                            If t > NumDDvDims Then
                                wDms(t) = 0
                            Else
                                wDms(t) = HereDDv.dms(t - 1)
                            End If
                        Next t              ' From DTB2dms

                        ' Has the DDv table changed?
                        d = 0               ' Set so no DDv to compare with DDv
                        ' d stays 0 when no loaded table has this table name, which leads straight
                        ' to defining a new table.
                        For i = 1 To oStm.oDtb.DDvNr
                            If oStm.oDtb.DDv(i).tbl = wTbl Then
                                d = -1         ' Set so a DDv to compare with DDv
                                Exit For
                            End If
                        Next

                        Rename = False
                        If d <> 0 Then

                            For i = 1 To oStm.oDtb.DDvNr
                                If oStm.oDtb.DDv(i).tbl = wTbl Then
                                    ' Seek the table in DDvs

                                    Rename = False
                                    ' A change of type or tenMode forces a rebuild. Leaving the
                                    ' loop here keeps i pointing at the matched table for the
                                    ' count check below.
                                    If HereDDv.Typ <> oStm.oDtb.DDv(i).Typ OrElse HereDDv.tenMode <> oStm.oDtb.DDv(i).tenMode Then
                                        Rename = True
                                        Exit For
                                    End If

                                    ' This is a membership test, not a positional one: each of the
                                    ' 32 loaded dims must occur somewhere in wDms, so the same
                                    ' dims in a new order count as unchanged. Zero entries match
                                    ' the zero padding in wDms whenever the record has fewer than
                                    ' 32 dims.
                                    For t = 1 To 32
                                        ' In Table is array of DDv Dims
                                        ' Dims in BeRecordDDv array of BeSlideText

                                        SameDims = False       ' Assume NOT same
                                        For x = 1 To 32
                                            If oStm.oDtb.DDv(i).Dims.dms(t) = wDms(x) Then
                                                SameDims = True
                                                Exit For
                                            End If
                                        Next x

                                        If SameDims = False Then
                                            Rename = True
                                            Exit For
                                        End If
                                    Next t
                                    Exit For
                                End If
                            Next i

                            ' Membership alone misses an added dim, e.g. loaded {5} against new
                            ' {5, 7}, so the nonzero counts on both sides are compared too. Here i
                            ' still indexes the table matched above.
                            If Rename = False Then
                                NumDims = 0
                                NumHeadDims = 0
                                For t = 1 To 32
                                    If oStm.oDtb.DDv(i).Dims.dms(t) <> 0 Then NumHeadDims = NumHeadDims + 1
                                    If wDms(t) <> 0 Then NumDims = NumDims + 1
                                Next
                                If NumHeadDims <> NumDims Then Rename = True
                            End If

                        End If

                        ' An unchanged table falls through both branches and is left as it is. A
                        ' changed table is dropped and then defined again under the same name.
                        If d = 0 Then
                            ' Table is new
                            DTBdfnVRB(DfnIdx, wTbl)
                        ElseIf Rename Then
                            ' Table Renamed
                            DTBdltVRB(oStm, wTbl)   ' Tabel in any case is deleted
                            DTBdfnVRB(DfnIdx, wTbl)
                        End If

                    End If
                Next

            ' Reconciles BeRecDDv with the XML store. The scan records the index of every name
            ' match but stops only on a name-and-version match, so HereDDvXML is set only when
            ' that exact version exists.
            Case "merge"
                idx = 0
                Rename = False
                ' Seek the table in DDvsXml
                For Each HereDDv In oStm.oDtb.BeXmlDDv.Records
                    If Trim$(BeRecDDv.Nam) = Trim$(HereDDv.Nam) Then
                        idx = HereDDv.idx
                        If BeRecDDv.Ver = HereDDv.Ver Then
                            HereDDvXML = HereDDv
                            Exit For
                        End If
                    End If
                Next

                ' No record has this name, so a fresh index is taken from the header counter. The
                ' header is saved at once so the number is not handed out again.
                If idx = 0 Then
                    ' Table is NOT there
                    Rename = True                                         ' Must put Renamed True
                    oStm.oDtb.BeXmlHDR.IdxDDv = oStm.oDtb.BeXmlHDR.IdxDDv + 1
                    idx = oStm.oDtb.BeXmlHDR.IdxDDv
                    oStm.oDtb.BeDDheaderSerialize()

                ElseIf IsNothing(HereDDvXML) Then
                    ' Reached when the name exists only under other versions. idx holds the index
                    ' of the last such record scanned, and the new version is stored under it.
                    Rename = True

                ElseIf BeRecDDv.NrD <> HereDDvXML.NrD Then
                    ' Number of HEADER dims has changed so Let's do a rename.;
                        Rename = True

                ElseIf BeRecDDv.Typ <> HereDDvXML.Typ OrElse (HereDDvXML.Typ = 8 And BeRecDDv.typBLOB <> HereDDvXML.typBLOB) Then
                    ' Reached when the type differs or, for Typ 8 only, when the BLOB subtype
                    ' differs. typBLOB is ignored for other types.
                    Rename = True

                ElseIf BeRecDDv.tenMode <> HereDDvXML.tenMode Then
                    Rename = True

                ElseIf BeRecDDv.tenRuledEidx <> HereDDvXML.tenRuledEidx Then
                    Rename = True

                Else
                    ' Let's check if Dimensions have changed
                    For Element = 0 To BeRecDDv.NrD - 1
                        ' Is the DDe in the Table Heading
                        SameDims = False
                        ' Both loops run to BeRecDDv.NrD because the NrD test above already made
                        ' the two counts equal. Each XML dim must appear somewhere among the
                        ' incoming dims, in any order.
                        For Member = 0 To BeRecDDv.NrD - 1
                            If HereDDvXML.dms(Element) = BeRecDDv.dms(Member) Then
                                SameDims = True
                                Exit For
                            End If

                        Next Member

                        If SameDims = False Then
                            Rename = True
                            Exit For
                        End If
                    Next Element

                End If

                ' A structural change replaces the XML record outright: the old record is removed,
                ' the incoming one takes the index with tRec 3 and is appended, and the store is
                ' saved. The physical table is not dropped in this branch.
                If Rename Then
                    ' Table Renamed
                    wResetDD = True
                    oStm.oDtb.BeXmlDDv.Records.Remove(HereDDvXML)
                    BeRecDDv.idx = idx
                    BeRecDDv.tRec = 3
                    BeMaintain_DDv = idx
                    oStm.oDtb.BeXmlDDv.Records.Add(BeRecDDv)
                    oStm.oDtb.BeXmlDDvSerialize()

                ElseIf BeRecDDv.est <> HereDDvXML.est _
                  OrElse BeRecDDv.Group <> HereDDvXML.Group _
                  OrElse BeRecDDv.hidden <> HereDDvXML.hidden _
                  OrElse BeRecDDv.InRAM <> HereDDvXML.InRAM _
                  OrElse BeRecDDv.prot <> HereDDvXML.prot _
                  OrElse BeRecDDv.tenVariances <> HereDDvXML.tenVariances Then
                    ' Table Checked - Est has changed.
                    Dim firstInRam As Boolean = False
                    ' Only descriptive properties changed, so the XML record is updated in place.
                    ' firstInRam must be taken before the copies below, which make the two InRAM
                    ' values equal.
                    If BeRecDDv.InRAM <> HereDDvXML.InRAM Then firstInRam = True

                    HereDDvXML.est = BeRecDDv.est
                    HereDDvXML.Group = BeRecDDv.Group
                    HereDDvXML.hidden = BeRecDDv.hidden
                    HereDDvXML.InRAM = BeRecDDv.InRAM
                    HereDDvXML.prot = BeRecDDv.prot
                    HereDDvXML.tenVariances = BeRecDDv.tenVariances

                    oStm.oDtb.BeXmlDDvSerialize()

                    ' Loaded tables are matched by name alone, so est and hidden reach every
                    ' version. InRAM, Group, prot and the variance settings reach only the version
                    ' being merged.
                    For i = 1 To oStm.oDtb.DDvNr

                        If oStm.oDtb.DDv(i).Nam = HereDDvXML.Nam Then
                            oStm.oDtb.DDv(i).est = Trim$(BeRecDDv.est)
                            oStm.oDtb.DDv(i).hidden = BeRecDDv.hidden
                            If oStm.oDtb.DDv(i).Ver = BeRecDDv.Ver Then
                                'InRAM, Group and prot to current DDv
                                oStm.oDtb.DDv(i).InRAM = BeRecDDv.InRAM
                                oStm.oDtb.DDv(i).Group = BeRecDDv.Group
                                oStm.oDtb.DDv(i).prot = CShort(BeRecDDv.prot)

                                Dim tmpTenVariances As String = BeRecDDv.tenVariances
                                If String.IsNullOrEmpty(tmpTenVariances) Then tmpTenVariances = String.Empty
                                ' Variances apply only to version 1 of a table with nonzero
                                ' tenMode. A mode counts as selected when the first character of
                                ' its name occurs anywhere in tenVariances, so modes sharing a
                                ' first letter are selected together. The test uses
                                ' String.Contains and is therefore case-sensitive despite Option
                                ' Compare Text.
                                If BeRecDDv.tenMode > 0 AndAlso BeRecDDv.Ver = 1 Then
                                    'Variable variances
                                    '  add variances modes that are not yet in the list
                                    If Not String.IsNullOrEmpty(tmpTenVariances) Then
                                        ' Complete is never added from the string.
                                        For Each itVM As VarianceModeEnum In VarianceModeEnumList
                                            If itVM = VarianceModeEnum.Complete Then Continue For
                                            If tmpTenVariances.Contains(itVM.ToString.Substring(0, 1)) AndAlso Not oStm.oDtb.DDv(i).tenVarianceList.Contains(itVM) Then
                                                oStm.oDtb.DDv(i).tenVarianceList.Add(itVM)
                                            End If
                                        Next
                                    End If


                                    '  remove variances modes that are nolonger used
                                    If Not IsNothing(oStm.oDtb.DDv(i).tenVarianceList) AndAlso oStm.oDtb.DDv(i).tenVarianceList.Count > 0 Then

                                        ' Dropping a mode zeros its data, takes it off the list
                                        ' and clears its dictionary entries for maps 0 to MAPSnr0.
                                        ' Typ 1 also clears the single bitmap dictionaries, and
                                        ' Typ 2 and 4 clear the double ones. An exception for one
                                        ' map is swallowed, so a missing entry does not stop the
                                        ' remaining maps.
                                        For Each itVM As VarianceModeEnum In VarianceModeEnumList
                                            If oStm.oDtb.DDv(i).tenVarianceList.Contains(itVM) AndAlso Not tmpTenVariances.Contains(itVM.ToString.Substring(0, 1)) Then
                                                oStm.oDtb.DDv(i).BAR5TEN.VarZerator(itVM)
                                                oStm.oDtb.DDv(i).tenVarianceList.Remove(itVM)

                                                For VcN As Int16 = 0 To oStm.oDtb.MAPSnr0
                                                    Try
                                                        '   DICs
                                                        oStm.oDtb.DDv(i).BAR5TEN.tenDICS_VAR(VcN)(itVM) = Nothing
                                                        oStm.oDtb.DDv(i).BAR5TEN.tenDICS_VAR(VcN).Remove(itVM)

                                                        Select Case oStm.oDtb.DDv(i).Typ
                                                            Case 1
                                                                '   BMPs single
                                                                oStm.oDtb.DDv(i).BAR5TEN.tenHBMP_S_VAR(VcN)(itVM) = Nothing
                                                                oStm.oDtb.DDv(i).BAR5TEN.tenHBMP_S_VAR(VcN).Remove(itVM)
                                                            Case 2, 4
                                                                '     BMPs double
                                                                oStm.oDtb.DDv(i).BAR5TEN.tenHBMP_D_VAR(VcN)(itVM) = Nothing
                                                                oStm.oDtb.DDv(i).BAR5TEN.tenHBMP_D_VAR(VcN).Remove(itVM)
                                                        End Select
                                                    Catch ex As Exception
                                                        ' we don't care 
                                                    End Try

                                                Next
                                            End If
                                        Next
                                    End If


                                    ' Variance structures and their timer are rebuilt only while
                                    ' at least one mode remains.
                                    If oStm.oDtb.DDv(i).tenVarianceList.Count > 0 Then
                                        ' initialize variances
                                        oStm.oDtb.DDv(i).BAR5TEN.InitializeVariances()
                                        oStm.oDtb.TimerVariancesReset(oStm.oDtb.DDv(i))
                                    End If
                                End If

                                ' A change in InRAM, captured before the XML record was
                                ' overwritten, triggers BAR5Load for this table.
                                If firstInRam Then oStm.oDtb.DDv(i).BAR5Load(oStm, False)

                            End If

                        End If
                    Next

                End If

            ' Removes one name-and-version record, its protocol when prot is below 10000, and its
            ' physical table. Exit For is required because the collection is changed inside For
            ' Each. The store is saved even when nothing matched.
            Case "delete"
                Nam = BeRecDDv.Nam
                wTbl = BeRecDDv.Nam & Format(BeRecDDv.Ver, "0000")
                For Each HereDDv In oStm.oDtb.BeXmlDDv.Records
                    If Trim$(Nam) = Trim$(HereDDv.Nam) And BeRecDDv.Ver = HereDDv.Ver Then
                        If HereDDv.prot < 10000 Then
                            RemoveProtocol(oStm, CType(HereDDv.prot, Short))
                        End If
                        oStm.oDtb.BeXmlDDv.Records.Remove(HereDDv)
                        DTBdltVRB(oStm, wTbl)
                        Exit For
                    End If
                Next
                oStm.oDtb.BeXmlDDvSerialize()

            Case "remove_nam"
                'Remove on rubber cube build
                For Each HereDDv In New System.Collections.Generic.List(Of RecordDDv)(oStm.oDtb.BeXmlDDv.Records)
                    If Trim$(BeRecDDv.Nam) = Trim$(HereDDv.Nam) Then
                        If HereDDv.prot < 10000 Then
                            RemoveProtocol(oStm, CType(HereDDv.prot, Short))
                        End If
                        oStm.oDtb.BeXmlDDv.Records.Remove(HereDDv)
                        wTbl = HereDDv.Nam & Format(HereDDv.Ver, "0000")
                        DTBdltVRB(oStm, wTbl)
                    End If
                Next
                oStm.oDtb.BeXmlDDvSerialize()

            ' Deletes the files of loaded tables with this name. dlv is indexed like DDv from 1
            ' and marks loaded tables whose name and version still have an XML record; those
            ' tables keep their files.
            Case "kill_files"

                Dim dlv(0 To oStm.oDtb.DDvNr) As Boolean

                Nam = Trim$(BeRecDDv.Nam)

                ' Can we find a DDv with this name also with differnet version
                Err = False
                For Each HereDDv In oStm.oDtb.BeXmlDDv.Records
                    If Trim(HereDDv.Nam) = Trim(Nam) Then
                        Err = True
                        For i = 1 To oStm.oDtb.DDvNr
                            If Trim(oStm.oDtb.DDv(i).Nam) = Trim(Nam) And oStm.oDtb.DDv(i).Ver = HereDDv.Ver Then dlv(i) = True
                        Next i
                    End If
                Next

                ' Err here only means that some XML record has the name. In that case only loaded
                ' versions missing from the XML store lose their files: with versions 1 and 2
                ' loaded and only version 2 in XML, version 1's files are deleted.
                If Err Then
                    For i = 1 To oStm.oDtb.DDvNr
                        If Trim(oStm.oDtb.DDv(i).Nam) = Trim(Nam) And Not dlv(i) Then
                            FileKill(oStm.oDtb.pathDbNam & oStm.oDtb.DDv(i).tbl & BLOBext)
                            FileKill(oStm.oDtb.pathDbNam & oStm.oDtb.DDv(i).tbl & ".bm5")
                            Try
                                ' Delete .bmD and .bmH in all Map folders
                                If oStm.oDtb.DDv(i).tenMode > 0 AndAlso oStm.oDtb.DDv(i).Ver = 1 Then
                                    For VcN As Int16 = 0 To oStm.oDtb.MAPSnr0
                                        FileKill(Path.Combine(oStm.oDtb.pathDbNam, "Map" & VcN.ToString("00000"), Nam & "*.bmD"))
                                        FileKill(Path.Combine(oStm.oDtb.pathDbNam, "Map" & VcN.ToString("00000"), Nam & "*.bmH"))
                                    Next VcN
                                End If
                            Catch ex As Exception
                                ' we don't care 
                            End Try
                        End If
                    Next i
                Else
                    ' No XML record has the name, so files starting with the name are targeted by
                    ' wildcard across all versions. The Map folders are cleared whatever the
                    ' tenMode.
                    FileKill(oStm.oDtb.pathDbNam & Nam & "*" & BLOBext)
                    FileKill(oStm.oDtb.pathDbNam & Nam & "*.bm5")
                    Try
                        ' Delete .bmD and .bmH in all Map folders
                        For VcN As Int16 = 0 To oStm.oDtb.MAPSnr0
                            FileKill(Path.Combine(oStm.oDtb.pathDbNam, "Map" & VcN.ToString("00000"), Nam & "*.bmD"))
                            FileKill(Path.Combine(oStm.oDtb.pathDbNam, "Map" & VcN.ToString("00000"), Nam & "*.bmH"))
                        Next VcN
                    Catch ex As Exception
                        ' we don't care 
                    End Try
                End If


            ' An unknown action only shows a message and returns 0.
            Case Else
                M_box("Action " & wAction & " Does Not Exist")
        End Select

    End Function

    ''' <summary>
    ''' Maintains array (DDj) records in BeXmlDDj, found by name through BeMaintain_DDjRec. wIdx
    ''' returns the record's index. The Nothing defaults on the ByRef numeric parameters mean 0,
    ''' which merge treats as keeping the current Huge settings.
    ''' </summary>
    Public Sub BeMaintain_DDj(ByVal oStm As oStmType, ByRef wAction As String, Optional ByRef wNam As String = "", Optional ByRef wIdx As Integer = Nothing, Optional ByRef HereMode As Short = Nothing, Optional ByRef HereSize As Integer = Nothing, Optional ByVal tenMode As Short = 0)

        Dim i As Short
        Dim HereDDj As RecordDDj = New RecordDDj(oStm.oDtb)

        Select Case LCase$(wAction)

            ' Refreshes jarrNr from the loaded array's IdxMax. The store is saved only when a
            ' loaded array with the same index exists; otherwise the zeroed jarrNr stays in memory
            ' without being written.
            Case "jarrnr"
                HereDDj = BeMaintain_DDjRec(oStm, wNam)
                If Not IsNothing(HereDDj) Then
                    HereDDj.jarrNr = 0
                    wIdx = HereDDj.idx
                    For i = 1 To oStm.oDtb.DDjNr
                        If oStm.oDtb.DDj(i).idx = wIdx Then
                            HereDDj.jarrNr = oStm.oDtb.DDj(i).IdxMax
                            oStm.oDtb.BeXmlDDjSerialize()
                            Exit Sub
                        End If
                    Next
                End If


            ' Overwrites HugeMode and HugeSize unconditionally, so passing zeros clears them,
            ' unlike merge.
            Case "edit"
                HereDDj = BeMaintain_DDjRec(oStm, wNam)
                If Not IsNothing(HereDDj) Then
                    HereDDj.HugeMode = HereMode
                    HereDDj.HugeSize = HereSize
                    oStm.oDtb.BeXmlDDjSerialize()
                End If

            ' When the name is unknown, creates the record with an index from the header counter,
            ' saving the header first. Otherwise syncs jarrNr with the loaded array's IdxMax. ten
            ' is True for any nonzero tenMode.
            Case "merge"
                HereDDj = BeMaintain_DDjRec(oStm, wNam)
                If IsNothing(HereDDj) Then
                    oStm.oDtb.BeXmlHDR.IdxDDj = oStm.oDtb.BeXmlHDR.IdxDDj + 1
                    wIdx = oStm.oDtb.BeXmlHDR.IdxDDj
                    oStm.oDtb.BeDDheaderSerialize()
                    HereDDj = New RecordDDj(oStm.oDtb)
                    HereDDj.idx = wIdx
                    HereDDj.Nam = wNam
                    HereDDj.ten = (tenMode <> 0)
                    HereDDj.jarrNr = 0
                    oStm.oDtb.BeXmlDDj.Records.Add(HereDDj)
                Else
                    wIdx = HereDDj.idx
                    For i = 1 To oStm.oDtb.DDjNr
                        If oStm.oDtb.DDj(i).idx = wIdx Then
                            HereDDj.jarrNr = oStm.oDtb.DDj(i).IdxMax
                            Exit For
                        End If
                    Next
                End If
                ' The Huge settings change only when at least one of them is nonzero.
                If HereMode <> 0 OrElse HereSize <> 0 Then
                    HereDDj.HugeMode = HereMode
                    HereDDj.HugeSize = HereSize
                End If
                oStm.oDtb.BeXmlDDjSerialize()

            ' An unknown name is ignored and nothing is saved.
            Case "delete"
                HereDDj = BeMaintain_DDjRec(oStm, wNam)
                If Not IsNothing(HereDDj) Then
                    oStm.oDtb.BeXmlDDj.Records.Remove(HereDDj)
                    oStm.oDtb.BeXmlDDjSerialize()
                End If

            Case Else
                M_box("Action " & wAction & " Does Not Exist")
        End Select

    End Sub
    ''' <summary>
    ''' Maintains entity (DDe) records in BeXmlDDe from the loaded entry DDe(wDDe), matching on idx.
    ''' Only define sets the return value and wIdx, to the index given to the new record; the other
    ''' actions return 0.
    ''' </summary>
    Public Function BeMaintain_DDe(ByVal oStm As oStmType, ByRef wAction As String, Optional ByRef wDDe As Short = Nothing, Optional ByRef wIdx As Integer = Nothing) As Integer
        Dim idx As Integer
        Dim i As Integer

        Dim HereDDe As RecordDDe = New RecordDDe

        If IsNothing(oStm.oDtb.BeXmlDDe) Then
            M_box("Action " & wAction & " DDeXML not loaded")
            Exit Function
        End If


        Select Case LCase$(wAction)

            ' Only the first record with this idx is removed, and leaving the loop is required
            ' because the collection changed. The store is saved either way.
            Case "delete"
                For Each HereDDe In oStm.oDtb.BeXmlDDe.Records
                    If HereDDe.idx = oStm.oDtb.DDe(wDDe).idx Then
                        oStm.oDtb.BeXmlDDe.Records.Remove(HereDDe)
                        Exit For
                    End If
                Next
                oStm.oDtb.BeXmlDDeSerialize()

            ' Entries 1 to 10 use their position as their index. Higher entries get one past the
            ' largest index in use, which is the maximum of the header counter and every loaded
            ' idx.
            Case "define"
                If wDDe > 0 Then
                    With oStm.oDtb.DDe(wDDe)
                        If wDDe <= 10 Then
                            HereDDe.idx = wDDe
                        Else
                            For i = 1 To oStm.oDtb.DDeNr
                                If oStm.oDtb.DDe(i).idx > oStm.oDtb.BeXmlHDR.IdxDDe Then
                                    oStm.oDtb.BeXmlHDR.IdxDDe = oStm.oDtb.DDe(i).idx
                                End If
                            Next
                            ' When DtbFirstVer is below 702, the numeric part of names from entry
                            ' 11 on also raises the maximum, e.g. Val(Mid("A015", 2)) reads 15. A
                            ' new index therefore never repeats a number already used in such a
                            ' name.
                            If oStm.oDtb.BeXmlHDR.DtbFirstVer < 702 Then
                                For i = 11 To oStm.oDtb.DDeNr
                                    If Val(Mid(oStm.oDtb.DDe(i).nam, 2)) > oStm.oDtb.BeXmlHDR.IdxDDe Then
                                        oStm.oDtb.BeXmlHDR.IdxDDe = CInt(Val(Mid(oStm.oDtb.DDe(i).nam, 2)))
                                    End If
                                Next
                            End If
                            ' The counter is saved before use so that the same index is not handed
                            ' out twice.
                            oStm.oDtb.BeXmlHDR.IdxDDe = oStm.oDtb.BeXmlHDR.IdxDDe + 1
                            oStm.oDtb.BeDDheaderSerialize()
                            HereDDe.idx = oStm.oDtb.BeXmlHDR.IdxDDe
                            ' With idx up to 10 the name is A plus three digits, e.g. 7 gives
                            ' A007; otherwise GetFirstFreeEntityName picks it. Both branches write
                            ' into the loaded entry, which is then copied into the record.
                            If HereDDe.idx <= 10 Then
                                .nam = "A" & Format(HereDDe.idx, "000")
                            Else
                                .nam = GetFirstFreeEntityName(oStm.oDtb)
                            End If
                        End If
                        wIdx = HereDDe.idx
                        HereDDe.nam = .nam
                        HereDDe.dmx = .dmx
                        HereDDe.Dirty = .Dirty
                        HereDDe.dsp = .dsp
                        HereDDe.srt = .srt
                        HereDDe.est = .est
                        HereDDe.wco = .wco
                        HereDDe.wde = .wde
                        HereDDe.mode = .AllowUserView
                        HereDDe.IsRollUp = .IsRollUp
                        ' The new XML record starts its range and item counters at zero instead of
                        ' copying the loaded values.
                        HereDDe.xMin = 0
                        HereDDe.xMax = 0
                        HereDDe.ItemNr = 0
                        HereDDe.vposM = .vposM
                        HereDDe.hposM = .hposM
                        HereDDe.BUniqueName = .BUniqueName
                        HereDDe.defaultRowFormatter = .defaultRowFormatter
                        HereDDe.group = .group
                    End With

                    idx = wIdx

                    oStm.oDtb.BeXmlDDe.Records.Add(HereDDe)
                    oStm.oDtb.BeXmlDDeSerialize()
                End If

            ' Copies the loaded entry onto the first XML record with its idx.
            Case "edit"
                Dim re_sort As Boolean = False
                For Each HereDDe In oStm.oDtb.BeXmlDDe.Records
                    With HereDDe
                        If .idx = oStm.oDtb.DDe(wDDe).idx Then
                            .nam = oStm.oDtb.DDe(wDDe).nam
                            ' A dmx change clears EngineBit on every loaded table that uses this
                            ' entity as a dim. Abs lets a negative dim entry match too, and Exit
                            ' For stops after the first hit in each table.
                            If .dmx <> oStm.oDtb.DDe(wDDe).dmx Then
                                Dim nrD As Integer
                                For i = 1 To oStm.oDtb.DDvNr
                                    nrD = oStm.oDtb.DDv(i).Dims.nrd
                                    For j As Integer = 1 To nrD
                                        If System.Math.Abs(oStm.oDtb.DDv(i).Dims.dms(j)) = .idx Then
                                            oStm.oDtb.DDv(i).EngineBit = CType(0, EngineBit)
                                            Exit For
                                        End If
                                    Next
                                Next
                            End If
                            .dmx = oStm.oDtb.DDe(wDDe).dmx
                            .Dirty = oStm.oDtb.DDe(wDDe).Dirty
                            .dsp = oStm.oDtb.DDe(wDDe).dsp
                            ' A sort change is noted so that, once the XML store is written, the
                            ' entity's sort is set and its book is saved.
                            If .srt <> oStm.oDtb.DDe(wDDe).srt Then
                                re_sort = True
                            End If
                            .srt = oStm.oDtb.DDe(wDDe).srt
                            .est = oStm.oDtb.DDe(wDDe).est
                            .wco = oStm.oDtb.DDe(wDDe).wco
                            .wde = oStm.oDtb.DDe(wDDe).wde
                            .xMin = oStm.oDtb.DDe(wDDe).xMin
                            .xMax = oStm.oDtb.DDe(wDDe).xMax
                            .ItemNr = oStm.oDtb.DDe(wDDe).ItemNr
                            .mode = oStm.oDtb.DDe(wDDe).AllowUserView
                            .IsRollUp = oStm.oDtb.DDe(wDDe).IsRollUp
                            .hposM = oStm.oDtb.DDe(wDDe).hposM
                            .vposM = oStm.oDtb.DDe(wDDe).vposM
                            .BUniqueName = oStm.oDtb.DDe(wDDe).BUniqueName
                            .defaultRowFormatter = oStm.oDtb.DDe(wDDe).defaultRowFormatter
                            .group = oStm.oDtb.DDe(wDDe).group
                            Exit For
                        End If
                    End With

                Next
                oStm.oDtb.BeXmlDDeSerialize()
                If re_sort Then
                    oStm.oDtb.ENT(wDDe).iSrt = oStm.oDtb.DDe(wDDe).srt
                    oStm.oDtb.ENT(wDDe).ENT5saveBook(oStm, True)
                End If

            ' Resets range, item count and Dirty on every record with this idx. There is no early
            ' exit, so duplicate records are all cleared.
            Case "clear"
                For Each HereDDe In oStm.oDtb.BeXmlDDe.Records
                    With HereDDe
                        If .idx = oStm.oDtb.DDe(wDDe).idx Then
                            .xMin = 0
                            .xMax = 0
                            .ItemNr = 0
                            .Dirty = False
                        End If
                    End With
                Next

                oStm.oDtb.BeXmlDDeSerialize()

            Case Else
                M_box("Action " & wAction & " Does Not Exist")

        End Select
        Return idx
    End Function

    ''' <summary>
    ''' Reorders a loaded array after a database load: DDE sorts entities by idx and DDV sorts
    ''' tables by tbl, both matched case-insensitively. An empty array, whose count equals Nothing
    ''' (0 for a number), is left alone, and any other value does nothing.
    ''' </summary>
    Public Sub BeDD_LoadSort(ByVal oStm As oStmType, ByRef what As String)
        '****************************************************
        '*   Purpose: Sort the Database after Load Database *
        '* Called by: LoadDatabase                       *
        '*           Load Database                        *
        '****************************************************

        Select Case UCase(what)

            Case "DDE"
                If oStm.oDtb.DDeNr <> Nothing Then
                    oStm.oDtb.DDeSortByIdx()
                End If

            Case "DDV"
                If oStm.oDtb.DDvNr <> Nothing Then
                    oStm.oDtb.DDvSortByTbl()
                End If

        End Select

    End Sub


End Module
