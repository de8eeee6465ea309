' Builds an MDX SELECT for one data view of the database and runs it page by page through
' RdbMainMDXcube or RdbMainMDXread. RdbMainMDX first decides whether this run clears values
' (SQLclear) and opens the connection. It then composes one axis per dimension, taken either from
' entity unique names plus the layout's drill settings or from the read protocol's Code fields.
' Next it maps each dimension to its axis, picks a preferred paging dimension when the member
' counts are too large, and fills LP.EWhereLst with page-sized member lists. An odometer over
' those pages substitutes each combination into the query. The IsErr1 label is both the normal
' exit and the error target: it resets entity indexes and closes the connection, except that with
' Is_3_For only the pager is closed.
Option Strict Off
Option Explicit On
Imports BoardDBConnection
Partial Module Lay_Rga2


    Partial Class RGT

        ''' <summary>
        ''' SQLclear and VrbTotal are ByRef, so the values settled in the first block below are seen
        ''' by the caller. wFirst and wLast bound the member range of the last dimension, and they
        ''' are only used when Is_3_For is True.
        ''' </summary>
        Private Sub RdbMainMDX(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wDDv As Int16, Optional ByRef SQLclear As Boolean = False, Optional ByRef VrbTotal As Double = 0, Optional ByRef Is_3_For As Boolean = False, Optional ByRef wFirst As Int32 = 0, Optional ByRef wLast As Int32 = 0)

            ' Read from the connection's read protocol after opening. Value 1 together with
            ' SQLclear selects the DELETE text, and a SAS connection forces it to 0.
            Dim bFeedMode As Byte
            ' When 1, date members are written as quoted dates formatted with DateFormat instead
            ' of raw descriptions.
            Dim bDateMode As Byte
            Dim bOpen As Boolean
            Dim bUpdEntryLock As Boolean
            ' Per-dimension arrays are indexed from 1 to the dimension count (wDay). Their size of
            ' 32 gives indices 0..32. cDims holds the entity table index of each dimension.
            Dim cDims(32) As Short
            ' ccV holds the dimension code matched for each dimension. It stays 0 when no axis
            ' matches, and that aborts the read.
            Dim ccV(32) As Int32
            ' Current page number per dimension for the odometer loop. All pages start at 0
            ' because the array is new on each call.
            Dim wNSqEv(32) As Int32
            ' Dimension code placed on each axis position, filled either while building the cube
            ' axes or from the read protocol field names.
            Dim cpD(32) As Int16
            ' XDx2 maps a dimension to its 0-based axis (read protocol field index), and XDx2C is
            ' the inverse, from axis position to dimension.
            Dim XDx2(32) As Int16
            Dim XDx2C(32) As Int16
            ' Member count per dimension taken from the session entity's Instat. It drives the
            ' paging choice.
            Dim ccIdx(32) As Int32
            ' For each dimension, the product of the other dimensions' counts.
            Dim exNrC(32) As Int32
            ' True for dimensions whose member list is substituted into the query in each page.
            Dim DontWrite(32) As Boolean
            Dim EWhereStr(32) As String
            Dim f As Int32
            Dim Dxx As Int16
            Dim ixs As Int16
            Dim wD1 As Int16
            Dim wDs As Int16
            Dim XDx As Int16
            Dim ixl As Int32
            Dim wDay As Int16, wYear As Int16
            Dim DateFormat As String
            Dim eStr1 As String
            Dim EzStr1 As String
            Dim LooksGo As Boolean
            Dim DoThis As Boolean
            Dim SqlCaller As SKE_MDX_FRX
            Dim DontCallRdb As Boolean
            Dim SQLizzaQuery As String
            Dim SqlWhereExtra As String
            Dim IsRubberCube As Boolean
            ' Indexed by entity table index, not by dimension. It marks entities that may be
            ' filtered with a member list.
            Dim bEntryLock() As Boolean

            '------------------------------------------------------
            ' PROVE DI PAGINAZIONE READ SU DATABASE
            '------------------------------------------------------
            Dim DataSetPagerInstance As TransactionalDataSetPager
            '------------------------------------------------------
            '------------------------------------------------------
            ReDim bEntryLock(oStm.oDtb.DDeNr)

            ' VrbTotal = 0 derives SQLclear from the layout. A caller that passes a nonzero
            ' VrbTotal keeps its own SQLclear, and the branches below decide bUpdEntryLock.
            If VrbTotal = 0 Then
                ' Clearing is requested only when entry saving is on, both the layout and the
                ' current block have dirty values, the block allows entry and it saves to file.
                SQLclear = oStm.oLay.EntrySaving And oStm.oLay.DirtyValues And oStm.oLay.Block(LP.blk).AllowEntry And (oStm.oLay.Block(LP.blk).UseIt = Layout_XwXSaveFlags.SaveOnFile)
                SQLclear = SQLclear And oStm.oLay.Block(LP.blk).DirtyValues
                bUpdEntryLock = False
            Else
                If SQLclear And bFeedMode = 0 Then
                    SQLclear = True
                    VrbTotal = 0
                    bUpdEntryLock = True
                ElseIf VrbTotal = -7 Then
                    VrbTotal = 0
                    bUpdEntryLock = True
                Else
                    bUpdEntryLock = False
                End If
            End If

            bOpen = RdbXCONNopen(oStm, SQLclear, wDDv)

            ' With Is_3_For the work goes on even if opening failed. The caller then owns the
            ' connection, and the cleanup at the end does not close it.
            If bOpen Or Is_3_For = True Then
                ' Page size: member lists are cut into pages of LP.InBuf entries each.
                LP.InBuf = oStm.SessionDTB.oCon.ReadProt.sqlBuffer

                bFeedMode = oStm.SessionDTB.oCon.ReadProt.sqlFeedMode

                ' 2015-03-12
                ' With AS book set to SQL, do not use MDX as if it were SQL
                If oStm.SessionDTB.oCon.RDBMStype = COMMON_TYPES_NET.DBMS_Type.SAS Then
                    bFeedMode = 0
                End If
                bDateMode = oStm.SessionDTB.oCon.ReadProt.sqlDateMode

                ' 2015-03-09
                ' It appears date format is uninitialized when the user has
                ' not set it explicitly after having created the book
                ' thus we need to protect this case
                ' ------------------------------------------------------------
                If (Trim(oStm.SessionDTB.oCon.ReadProt.sqlDateFormat) = String.Empty) Or (InStr(oStm.SessionDTB.oCon.ReadProt.sqlDateFormat, vbNullChar) <> 0) Then
                    DateFormat = "yyyyMMdd"
                Else
                    DateFormat = Trim(oStm.SessionDTB.oCon.ReadProt.sqlDateFormat)
                End If

                ' Upper-case Y and D are not .NET date specifiers, so the common upper-case
                ' spelling is rewritten to the .NET pattern.
                If DateFormat.ToUpper = "YYYYMMDD" Then
                    DateFormat = "yyyyMMdd"
                End If
                ' ------------------------------------------------------------

                On Error GoTo IsErr1
                SqlCaller = New SKE_MDX_FRX
                ' Collects the field kinds in axis order, for example "CodeCodeCube" for two Code
                ' fields followed by the data column.
                SqlCaller.Fields = String.Empty
                '-----------------------------------------------------------------------------------------------------------------------
                ' 2012-04-09
                ' In case of FSE write back with AS using DELETE before INSERT, the DELETE is done as usual 
                ' to erase values from fact table as SAS stored procedure will be still containing old data
                ' until data and elementnames come back to board
                ' Added DirtyValues as it is set even when no data is to be written back
                If SQLclear And bFeedMode = 1 Then
                    ' InStr finds the space before FROM, so Mid$ keeps it. For example "SELECT a
                    ' FROM t WHERE x" becomes "DELETE FROM t WHERE x".
                    SQLizzaQuery = "DELETE" & Mid$(oStm.SessionDTB.oCon.ODBCquery, InStr(UCase(oStm.SessionDTB.oCon.ODBCquery), " FROM ") + 0)
                Else
                    SQLizzaQuery = oStm.SessionDTB.oCon.ODBCquery
                End If


                DontCallRdb = False

                ' SELECT Statement will be built here
                If DontCallRdb = False Then

                    IsRubberCube = oStm.oDtb.DDv(wDDv).IsRubberCube
                    ' Each dimension becomes axis Dxx-1 and the measure or data column takes the
                    ' last axis. With two dimensions this gives "Select Non Empty A On 0, B On 1,
                    ' {M} On 2 From ...".
                    SQLizzaQuery = "Select Non Empty "
                    If IsRubberCube = True Then
                        ' Cube path: the axes come from entity level unique names. Every dimension
                        ' is marked as filterable in bEntryLock.
                        For Dxx = 1 To oStm.oDtb.DDv(wDDv).Dims.nrd
                            ixs = oStm.oDtb.EntTbl(oStm.oDtb.DDv(wDDv).Dims.dmh(Dxx))
                            cpD(Dxx) = oStm.oDtb.DDv(wDDv).Dims.dmh(Dxx)
                            bEntryLock(ixs) = True
                            Dim fl_limit_dim_level As Boolean = False
                            Dim SqlCaller_further As String = String.Empty
                            ' A layout drill entry whose EntityLessIdx equals this dimension's
                            ' code replaces the full member set with the descendants of the
                            ' drilled element at this dimension's level.
                            If (Not IsNothing(oStm.oLay.LayDrillBW)) AndAlso oStm.oLay.LayDrillBW.Count > 0 Then
                                For Each drill_further As TYPES_Layout.LayDrillBWtype In oStm.oLay.LayDrillBW
                                    If drill_further.EntityLessIdx = cpD(Dxx) Then
                                        fl_limit_dim_level = True
                                        Dim local_enti_idx As Int16
                                        local_enti_idx = oStm.oDtb.EntTbl(drill_further.EntityIdx)
                                        ' We need to be sure that bidx is sync and is used into SQL field expression
                                        oStm.oDtb.ENT(local_enti_idx).BIdxSeek(oStm, drill_further.ElementIdx)
                                        SqlCaller_further = oStm.oDtb.ENT(local_enti_idx).B_CodeGetWithTag(oStm)
                                        SqlCaller_further = "{" & SqlCaller_further & ".Children}"
                                        ' as per MDX syntax
                                        SqlCaller_further = "Descendants(" & SqlCaller_further & ", " & oStm.oDtb.DDe(ixs).BUniqueName & ")"
                                        ixs = 0
                                        local_enti_idx = 0
                                        Exit For
                                    End If
                                Next
                            End If

                            If Not fl_limit_dim_level Then
                                ' Without a drill, the axis is every member of the level. Page
                                ' substitution later looks for exactly this "uniqueName.Members"
                                ' text.
                                SqlCaller_further = oStm.oDtb.DDe(ixs).BUniqueName & ".Members"
                            End If

                            SQLizzaQuery = SQLizzaQuery & SqlCaller_further & " On " & (Dxx - 1).ToString & ", "
                        Next
                        ' The measure goes on axis nrd. Axes are numbered from 0, so it follows
                        ' the last dimension axis.
                        SQLizzaQuery = SQLizzaQuery & "{" & oStm.oDtb.DDv(wDDv).BMeasureName & "} On " & oStm.oDtb.DDv(wDDv).Dims.nrd.ToString & " From [" & oStm.oDtb.DDv(wDDv).BCubeName & "]" ' after from we directly have the cube name without "Database."
                    Else
                        ' DRILL HANDLING NEW VERSION
                        ' Take Sql Field Expression Instead of uniquenames
                        Dim FieldBox As New Dictionary(Of Short, DReadField)
                        ' Table path: for each dimension, the Code field named "D" plus the
                        ' three-digit dimension code (for example D007) supplies the axis
                        ' expression. The first match wins.
                        For Dxx = 1 To oStm.oDtb.DDv(wDDv).Dims.nrd
                            For ixs = 0 To oStm.SessionDTB.oCon.ReadProt.Field.Count - 1
                                Dim FldSface As String = Trim(oStm.SessionDTB.oCon.ReadProt.Field(ixs).tipo)
                                If FldSface = "Code" AndAlso _
                                 oStm.SessionDTB.oCon.ReadProt.Field(ixs).name = "D" & Format(oStm.oDtb.DDv(wDDv).Dims.dmh(Dxx), "000") Then

                                    ' DRILL HANDLING NEW VERSION
                                    ' Fill the Box of DataFields
                                    ' Here we suppose the DataFields align the way Member functions " On " row align them in SQL  
                                    FieldBox.Add(Dxx - 1, Clone(oStm.SessionDTB.oCon.ReadProt.Field(ixs)))
                                    ' If no Code field matches a dimension, it gets no axis and no
                                    ' FieldBox entry. FieldBox.Item then throws further down and
                                    ' control goes to IsErr1.
                                    SQLizzaQuery = SQLizzaQuery & oStm.SessionDTB.oCon.ReadProt.Field(ixs).sqlexpB & ".Members On " & (Dxx - 1).ToString & ", "
                                    Exit For
                                End If
                            Next
                        Next
                        ' HANDLING DATA COLUMN IN BOARD/DB READ BOOKS
                        For ixs = 0 To oStm.SessionDTB.oCon.ReadProt.Field.Count - 1
                            Dim FldSface As String = Trim(oStm.SessionDTB.oCon.ReadProt.Field(ixs).tipo)
                            If FldSface = String.Empty Then
                                ' DRILL HANDLING NEW VERSION
                                ' Fill the Box of DataFields
                                ' Here we suppose the DataFields align the way Member functions " On " row align them in SQL  
                                FieldBox.Add(oStm.oDtb.DDv(wDDv).Dims.nrd, oStm.SessionDTB.oCon.ReadProt.Field(ixs)) 'No clone, better use a reference
                                SQLizzaQuery = SQLizzaQuery & "{" & oStm.SessionDTB.oCon.ReadProt.Field(ixs).sqlexpB & "} On " & oStm.oDtb.DDv(wDDv).Dims.nrd.ToString
                                SQLizzaQuery = SQLizzaQuery & Mid$(oStm.SessionDTB.oCon.ODBCquery, InStr(oStm.SessionDTB.oCon.ODBCquery.ToUpper(), " FROM "))
                                Exit For
                            End If
                        Next
                        ' Sync the Box and the DataFields for cube filters function
                        ReDim oStm.SessionDTB.oCon.ReadProt.Field(oStm.oDtb.DDv(wDDv).Dims.nrd)
                        For ixs = 1 To oStm.oDtb.DDv(wDDv).Dims.nrd + 1
                            oStm.SessionDTB.oCon.ReadProt.Field(ixs - 1) = FieldBox.Item(ixs - 1)
                        Next
                    End If
                End If

                SqlWhereExtra = String.Empty
                ' An empty field kind is recorded as "Cube".
                For wD1 = 0 To oStm.SessionDTB.oCon.ReadProt.Field.Count - 1
                    Dim FldSface As String = Trim(oStm.SessionDTB.oCon.ReadProt.Field(wD1).tipo)
                    If FldSface = String.Empty Then
                        FldSface = "Cube"
                    End If
                    SqlCaller.Fields += FldSface
                Next

                ' A trailing GROUP BY clause is moved into SqlWhereExtra, with two leading spaces.
                ' Only the unpaged run at the end appends it back.
                If InStr(UCase(SQLizzaQuery), "GROUP BY") > 0 Then
                    SqlWhereExtra = "  " & Trim(Mid$(SQLizzaQuery, InStr(UCase(SQLizzaQuery), "GROUP BY")))
                    SQLizzaQuery = Trim(Left$(SQLizzaQuery, InStr(UCase(SQLizzaQuery), "GROUP BY") - 1))
                End If

                wYear = 0
                ' wDay is the number of dimensions of the data view and bounds every per-dimension
                ' loop below.
                wDay = oStm.oDtb.DDv(wDDv).Dims.nrd
                If Not IsRubberCube Then
                    For wD1 = 1 To wDay
                        ' skip time dimension
                        For wDs = 1 To oStm.oDtb.DDeNr
                            ' The axis field's name is matched against each database entity name
                            ' to find the dimension code on axis wD1-1. A field flagged with
                            ' FlagNoWhere makes that entity not filterable.
                            If oStm.oDtb.DDe(wDs).nam = oStm.SessionDTB.oCon.ReadProt.Field(wD1 - 1).name Then
                                cpD(wD1) = oStm.oDtb.DDe(wDs).idx
                                bEntryLock(wDs) = (oStm.SessionDTB.oCon.ReadProt.Field(wD1 - 1).FlagNoWhere = 0)
                                ' wYear keeps the last axis whose matching entity sits at position
                                ' 10 or below.
                                If wDs > 10 Then
                                    Exit For
                                Else
                                    wYear = wD1
                                End If
                                Exit For
                            End If
                        Next
                        ' An axis with no matching entity makes the read impossible. No entity
                        ' index has been switched yet, so closing the connection is the only
                        ' cleanup needed.
                        If cpD(wD1) = 0 Then
                            If Not Is_3_For Then RdbXCONNclose(oStm, SQLclear, DataSetPagerInstance, Nothing)
                            Exit Sub
                        End If
                    Next
                End If

                For wD1 = 1 To wDay
                    For ixs = 1 To wDay
                        ' Finds the axis position whose code equals this dimension, then records
                        ' the axis and inverse mappings and the dimension's entity index.
                        If oStm.oDtb.DDv(wDDv).Dims.dmh(wD1) = cpD(ixs) Then
                            ccV(wD1) = oStm.oDtb.DDv(wDDv).Dims.dmh(wD1)
                            XDx2(wD1) = ixs - 1
                            XDx2C(ixs) = wD1
                            cDims(wD1) = oStm.oDtb.EntTbl(ccV(wD1))
                            ' The entity found through EntTbl must be the one the data view lists
                            ' for this dimension, or the read stops.
                            If cDims(wD1) <> oStm.oDtb.DDv(wDDv).Dims.DDe(wD1) Then
                                If Not Is_3_For Then RdbXCONNclose(oStm, SQLclear, DataSetPagerInstance, Nothing)
                                Exit Sub
                            End If
                            ' wYear is overwritten here with the dimension position whenever its
                            ' code is 10 or lower.
                            If ccV(wD1) <= 10 Then wYear = wD1
                            '-------------------------------------------------------------
                            ccIdx(wD1) = oStm.SessionDTB.oEnt(cDims(wD1)).Instat
                            '-------------------------------------------------------------
                        End If
                    Next
                    ' No axis carries this dimension, so the read stops with only a connection
                    ' close.
                    If ccV(wD1) = 0 Then
                        If Not Is_3_For Then RdbXCONNclose(oStm, SQLclear, DataSetPagerInstance, Nothing)
                        Exit Sub
                    End If
                Next

                '------------------------------------------------------------------
                ' NEW VERSION 2007  -  PAGINATION
                ' LP.pBuf = Int(t / InBuf)  
                '------------------------------------------------------------------
                wD1 = 0
                ' wD1 now holds the chosen paging dimension, where 0 means none. Cube reads never
                ' choose one.
                If Not IsRubberCube Then

                    Dim px As Int32 = 1
                    For f = 1 To wDay
                        px = px * ccIdx(f)
                    Next
                    ' Paging matters only when the full cross product of member counts exceeds
                    ' MAX_CHUNK_SIZE().
                    If px > MAX_CHUNK_SIZE() Then
                        '------------------------------------------------------------------
                        ' NEW VERSION 2008 valid only for pagination 
                        ' Divide the loops of each dimension for the cardinality 
                        ' and choose the fastest loop aka having the greatest num of loops
                        '------------------------------------------------------------------
                        For f = 1 To wDay
                            exNrC(f) = 1
                            For ixs = 1 To wDay
                                If ixs <> f Then exNrC(f) *= ccIdx(ixs)
                            Next
                        Next

                        For f = 1 To wDay
                            ' When one dimension alone exceeds the limit, the chosen dimension is
                            ' the other one with the largest exNrC, which is the one with the
                            ' fewest members. With counts 5, 2000, 10 and a limit of 1000, exNrC
                            ' is 20000, 50, 10000, so dimension 1 is chosen.
                            If ccIdx(f) > MAX_CHUNK_SIZE() Then
                                For ixs = 1 To wDay
                                    If ixs <> f Then
                                        If wD1 = 0 OrElse exNrC(ixs) > exNrC(wD1) Then wD1 = ixs
                                    End If
                                Next
                                Exit For
                            End If
                        Next

                        ' When the loop above ends without a hit, f is wDay+1 and ccIdx there is
                        ' 0, so this branch runs. It picks the dimension with the largest exNrC
                        ' that still fits. With counts 20, 30, 40 and a limit of 1000, exNrC is
                        ' 1200, 800, 600, so dimension 2 is chosen.
                        If wD1 = 0 AndAlso ccIdx(f) <= MAX_CHUNK_SIZE() Then
                            For f = 1 To wDay
                                If exNrC(f) <= MAX_CHUNK_SIZE() Then
                                    If wD1 = 0 OrElse exNrC(f) > exNrC(wD1) Then wD1 = f
                                End If
                            Next
                        End If
                    End If

                End If

                LooksGo = False
                ' CShort(True) is -1, so with Is_3_For the last dimension is left out here and
                ' filled from the wFirst..wLast range further down.
                For XDx = 1 To wDay + CShort(Is_3_For)

                    ' Here bEntryLock() must be used because oEnt(ix).Lock is set in
                    ' OutReg.vb and is not suited for LayOut
                    ixs = cDims(XDx)      'Get the entity index
                    ixl = -1
                    ' A dimension is substituted only if its entity is filterable and GetEWhereDo,
                    ' given the paging dimension wD1, also returns True.
                    DontWrite(XDx) = bEntryLock(ixs)

                    If DontWrite(XDx) Then
                        DontWrite(XDx) = GetEWhereDo(oStm, XDx, ixs, wD1, True)
                    End If

                    If DontWrite(XDx) Then

                        LooksGo = True

                        ' And we set the index to IDX in order to use Link...
                        oStm.SessionDTB.oEnt(ixs).Index = TYPES_DB.ENTindexEnum.idx

                        If SQLclear = False Then
                            ' Not clearing: the members are the non-negative entries of this
                            ' dimension's slice of BlkNEB. Each is seeked by its offset from
                            ' NEBini, so the first entry is offset 1.
                            For f = BlkNEB.NEBini(XDx) + 1 To BlkNEB.NEBend(XDx)
                                If BlkNEB.NEB(f) < 0 Then
                                Else
                                    ixl += 1
                                    ' ixl counts the members written, and Int of the division
                                    ' gives the page. With InBuf 100, members 0..99 go to page 0
                                    ' and member 100 starts page 1.
                                    LP.pBuf = Int(ixl / LP.InBuf)
                                    oStm.oDtb.ENT(ixs).BIdxSeek(oStm, f - BlkNEB.NEBini(XDx))
                                    ' Entity index 7 is written from its description followed by a
                                    ' bare comma. Every other entity is written from its tagged
                                    ' code followed by comma and space.
                                    If ixs = 7 Then
                                        'senza la virgoletta la query  spara la cantonata
                                        eStr1 = oStm.oDtb.ENT(ixs).B_DescGet(oStm, False)
                                        If bDateMode = 1 Then
                                            ' The description is read as an OLE Automation date
                                            ' number, so it must convert to Double for the date
                                            ' path.
                                            eStr1 = "'" & Format(DateTime.FromOADate(CDbl(oStm.oDtb.ENT(ixs).B_DescGet(oStm, False))), DateFormat) & "'"
                                        End If
                                        LP.EWhereLst(XDx).Lst(LP.pBuf) = LP.EWhereLst(XDx).Lst(LP.pBuf) & eStr1 & ","
                                    Else
                                        eStr1 = Trim(oStm.oDtb.ENT(ixs).B_CodeGetWithTag(oStm))
                                        LP.EWhereLst(XDx).Lst(LP.pBuf) = LP.EWhereLst(XDx).Lst(LP.pBuf) & eStr1 & ", "
                                    End If
                                End If

                                ' For the dimension chosen as wD1, the trailing separator is
                                ' stripped after the last member of each full page, so its
                                ' page strings never end with a separator.
                                If XDx = wD1 AndAlso BlkNEB.NEB(f) >= 0 AndAlso (ixl + 1) Mod LP.InBuf = 0 Then
                                    If Right(LP.EWhereLst(XDx).Lst(LP.pBuf), 2) = ", " Then
                                        LP.EWhereLst(XDx).Lst(LP.pBuf) = Trim(Left$(LP.EWhereLst(XDx).Lst(LP.pBuf), Len(LP.EWhereLst(XDx).Lst(LP.pBuf)) - 2))
                                    ElseIf Right(LP.EWhereLst(XDx).Lst(LP.pBuf), 1) = "," Then
                                        LP.EWhereLst(XDx).Lst(LP.pBuf) = Trim(Left$(LP.EWhereLst(XDx).Lst(LP.pBuf), Len(LP.EWhereLst(XDx).Lst(LP.pBuf)) - 1))
                                    End If
                                End If
                            Next
                            ' Only the last page is trimmed here, and only a ", " ending. A bare
                            ' "," is removed later, just before the list is wrapped in braces.
                            If Right(LP.EWhereLst(XDx).Lst(LP.pBuf), 2) = ", " Then
                                LP.EWhereLst(XDx).Lst(LP.pBuf) = Trim(Left$(LP.EWhereLst(XDx).Lst(LP.pBuf), Len(LP.EWhereLst(XDx).Lst(LP.pBuf)) - 2))
                            End If
                        Else
                            ' Clearing: the members are the selected elements between xMin and
                            ' xMax, and only when the entity has a selection (SelEnd > 0).
                            If oStm.oDtb.DDe(ixs).SelEnd > 0 Then
                                For f = oStm.oDtb.DDe(ixs).xMin To oStm.oDtb.DDe(ixs).xMax                              ' X apex
                                    If SelectModule.SelStatusQuery(oStm, ixs, f) Then
                                        ixl += 1
                                        LP.pBuf = Int(ixl / LP.InBuf)
                                        oStm.oDtb.ENT(ixs).BIdxSeek(oStm, f)
                                        If ixs = 7 Then ' V7.4.23 questo e TIME
                                            eStr1 = oStm.oDtb.ENT(ixs).B_DescGet(oStm, False)
                                            If bDateMode = 1 Then
                                                eStr1 = "'" & Format(DateTime.FromOADate(CDbl(oStm.oDtb.ENT(ixs).B_DescGet(oStm, False))), DateFormat) & "'"
                                            End If
                                            LP.EWhereLst(XDx).Lst(LP.pBuf) = LP.EWhereLst(XDx).Lst(LP.pBuf) & eStr1 & ","
                                        Else
                                            eStr1 = "'" & oStm.oDtb.ENT(ixs).B_CodeGetWithTag(oStm) & "',"
                                            ' A code of "_" also adds an empty string to the list,
                                            ' so "'_'," becomes "'_','',".
                                            If eStr1 = "'_'," Then eStr1 = "'_','',"
                                            LP.EWhereLst(XDx).Lst(LP.pBuf) = LP.EWhereLst(XDx).Lst(LP.pBuf) & eStr1
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If

                Next

                ' The last dimension is always substituted in this mode. Its members run from
                ' wFirst to wLast, and each is seeked at f+1, one above the loop value.
                If Is_3_For Then
                    XDx = wDay
                    ixs = cDims(XDx)
                    ixl = -1
                    DontWrite(XDx) = GetEWhereDo(oStm, XDx, ixs, 0, False)
                    LooksGo = True

                    ' And we set the index to IDX in order to use Link...
                    oStm.SessionDTB.oEnt(ixs).Index = TYPES_DB.ENTindexEnum.idx

                    For f = wFirst To wLast
                        ixl += 1
                        LP.pBuf = Int(ixl / LP.InBuf)
                        oStm.oDtb.ENT(ixs).BIdxSeek(oStm, f + 1)
                        eStr1 = "'" & oStm.oDtb.ENT(ixs).B_CodeGetWithTag(oStm) & "',"
                        If eStr1 = "'_'," Then eStr1 = "'_','',"
                        LP.EWhereLst(XDx).Lst(LP.pBuf) = LP.EWhereLst(XDx).Lst(LP.pBuf) & eStr1
                    Next
                End If

                ' Without any substituted dimension the query runs once at the bottom. Otherwise
                ' each page combination runs in turn.
                If LooksGo Then
                    DoThis = True
                    Do While DoThis
                        ' Each pass starts again from the unfiltered query text, so the previous
                        ' substitution never stays in the query.
                        EzStr1 = SQLizzaQuery
                        For XDx = 1 To wDay
                            EWhereStr(XDx) = String.Empty
                            If DontWrite(XDx) Then
                                ' A page can still end with ", " or ","; it is stripped before the
                                ' list is wrapped in braces.
                                If Right(LP.EWhereLst(XDx).Lst(wNSqEv(XDx)), 2) = ", " Then
                                    LP.EWhereLst(XDx).Lst(wNSqEv(XDx)) = Trim(Left$(LP.EWhereLst(XDx).Lst(wNSqEv(XDx)), Len(LP.EWhereLst(XDx).Lst(wNSqEv(XDx))) - 2))
                                ElseIf Right(LP.EWhereLst(XDx).Lst(wNSqEv(XDx)), 1) = "," Then
                                    LP.EWhereLst(XDx).Lst(wNSqEv(XDx)) = Trim(Left$(LP.EWhereLst(XDx).Lst(wNSqEv(XDx)), Len(LP.EWhereLst(XDx).Lst(wNSqEv(XDx))) - 1))
                                End If
                                ' A page becomes an MDX set in braces, for example "{a, b}". It
                                ' replaces the dimension's ".Members" text in this pass's query.
                                EWhereStr(XDx) = EWhereStr(XDx) & "{" & LP.EWhereLst(XDx).Lst(wNSqEv(XDx)) & "}"

                                If IsRubberCube Then
                                    ' DRILL HANDLING NEW VERSION
                                    EzStr1 = ReplaceNoCase(EzStr1, oStm.oDtb.DDe(cDims(XDx)).BUniqueName & ".Members", EWhereStr(XDx), False)
                                Else
                                    ' DRILL HANDLING NEW VERSION
                                    ' call with filtering level of dim
                                    EzStr1 = ReplaceNoCase(EzStr1, oStm.SessionDTB.oCon.ReadProt.Field(XDx2(XDx)).sqlexpB & ".Members", EWhereStr(XDx), False)
                                End If

                            End If
                        Next
                        If IsRubberCube = True Then
                            DoThis = RdbMainMDXcube(oStm, SqlCaller, wDDv, bUpdEntryLock, VrbTotal, cDims, XDx2, XDx2C, DataSetPagerInstance, EzStr1, wYear, Is_3_For, wLast, wDay)
                        Else
                            DoThis = RdbMainMDXread(oStm, SqlCaller, wDDv, bUpdEntryLock, VrbTotal, cDims, XDx2, DataSetPagerInstance, EzStr1, wYear, Is_3_For, wLast, wDay)
                        End If
                        ' A False result from the runner stops all remaining pages.
                        If DoThis = False Then Exit Do

                        'Evoluzione
                        DoThis = False
                        ' Pages advance like an odometer. The first dimension that can still
                        ' advance does so, and every dimension before it wraps to 0. With pNr 1
                        ' and 2 this runs (0,0), (1,0), (0,1), (1,1), (0,2), (1,2), then every
                        ' dimension wraps and the loop ends.
                        For XDx = 1 To wDay
                            ' DRILL HANDLING NEW VERSION
                            If wNSqEv(XDx) = LP.pNr(XDx) Then
                                wNSqEv(XDx) = 0
                            Else
                                wNSqEv(XDx) += 1
                                If wNSqEv(XDx) <= LP.pNr(XDx) Then DoThis = True
                            End If
                            If wNSqEv(XDx) > LP.pNr(XDx) Then wNSqEv(XDx) = 0
                            If DoThis Then Exit For
                        Next
                    Loop
                Else
                    ' No dimension is filtered, so the whole query runs once with the GROUP BY
                    ' text restored. The runner's result is ignored.
                    EzStr1 = SQLizzaQuery & SqlWhereExtra
                    If IsRubberCube Then
                        RdbMainMDXcube(oStm, SqlCaller, wDDv, bUpdEntryLock, VrbTotal, cDims, XDx2, XDx2C, DataSetPagerInstance, EzStr1, wYear, Is_3_For, wLast, wDay)
                    Else
                        RdbMainMDXread(oStm, SqlCaller, wDDv, bUpdEntryLock, VrbTotal, cDims, XDx2, DataSetPagerInstance, EzStr1, wYear, Is_3_For, wLast, wDay)
                    End If
                End If

                'CLOSINGCONNECTION
IsErr1:
                ' Reached on normal completion and on any error. ENTindex is called for every
                ' dimension entity, including those switched to idx above.
                For wD1 = 1 To wDay
                    BEng_DD.ENTindex(oStm, cDims(wD1))
                Next wD1

                ' Without Is_3_For the full connection close runs. Otherwise only the pager is
                ' closed and cleared, and the connection is left open for the caller.
                If Not Is_3_For Then
                    RdbXCONNclose(oStm, SQLclear, DataSetPagerInstance, Nothing)
                ElseIf DataSetPagerInstance IsNot Nothing Then
                    DataSetPagerInstance.Close()
                    DataSetPagerInstance = Nothing
                End If

            End If

            Exit Sub

        End Sub


    End Class

End Module
