' Prepares the reader state in oStm.oFrx before a data read. It picks a read protocol, maps each
' protocol field onto an entity code, an entity description or a version variable, and builds the
' arrays the read works from (Rents, Vals, RVars, Rels, ReaderFieldID and ReaderFieldTipo). Fields
' are handled in protocol order, and the counters frE, frCube and frCubeVer grow as matches are
' found. Those counts then drive later passes that load variable storage, reset buffers, derive
' relations and add entities that variables need but no field reads. Failure is reported by
' setting oReadFinalize.ReadGoing to False rather than by raising, and oFrx.frI is the shared loop
' index that each pass overwrites.
Imports BoardSharedStructures

Partial Public Module FRX_00

#Region "SetupZero"


    ''' <summary>
    ''' prot selects the protocol source: a negative value means ThisProtocol is used as given, a
    ''' value above 10000 switches to ODBC mode, and any other value is loaded by number. FileName
    ''' is ByRef because ODBC mode replaces it with the protocol's connection name.
    ''' </summary>
    Private Sub ReadGo1Setup(ByVal oStm As COMMON_TYPES_NET.oStmType,
                             ByRef FileName As String,
                             ByRef prot As Short,
                             ByRef errSTOP As Short,
                             ByVal ThisProtocol As DReadProtocol,
                             ByVal EachOneVersion As Boolean)

        ' Set to -1 (CShort of True) when entity 2 is the "Bimonth" entity and a field maps onto
        ' it; a nonzero value later triggers building BimList.
        Dim numSec As Short
        ' Only raised in the across pass, when a variable's dimensions lack the across entity and
        ' errSTOP is nonzero.
        Dim rtblNotDetermined As Boolean
        ' Becomes -1 once any "Desc" field matches an entity; it gates copying description
        ' positions into Rents after the field loop.
        Dim descOn As Short
        ' In ODBC mode this holds the 1-based field number, which stands in for a column position
        ' whenever a field's start is 0.
        Dim odbcField As Integer
        ' deResetted first holds the single version to read (0 means all versions). Later passes
        ' reuse it as a found/not-found flag (-1 or 0).
        Dim c, d, e, f, deResetted As Short
        Dim dv, vv As Short
        Dim nidx As Integer
        Dim n As String
        Dim m As String

        ' Any runtime error before the final Exit Sub jumps to vaSetupE, which stops the read by
        ' clearing ReadGoing.
        On Error GoTo vaSetupE

        '###################################
        '###################################

        oStm.oFrx.bmdWrite = False
        oStm.oFrx.IsBit = False

        oStm.oFrx.IsMeasureMD = False

        '###################################
        '###################################

        Dim vaNames As String = "z_z_"
        ' vaNames lists field names to skip as version variables. It defaults to "z_z_" and is
        ' replaced by the upper-cased PassInfos only when passing is on and the text is not blank.
        If oStm.SessionDTB.oSct.PassOn > 0 Then
            If Trim(oStm.SessionDTB.oSct.PassInfos) <> "" Then
                vaNames = UCase(Trim(oStm.SessionDTB.oSct.PassInfos))
            End If
        End If

        '###################################
        '###################################

        With oStm.oFrx
            ' Each entity's index mode is reset to cod and its booked flag cleared before the
            ' read; DDeNr bounds the loop, so entity slot 0 is untouched.
            For .frI = 1 To oStm.oDtb.DDeNr
                oStm.SessionDTB.oEnt(.frI).Index = TYPES_DB.ENTindexEnum.cod
                '###################################                     20140909
                oStm.SessionDTB.oEnt(.frI).KLS_BookedByThisSlave = False
            Next

            ' ReDim without Preserve yields a fresh all-False array with one flag per DDj. The
            ' flags are used further down so that each DDj is reset and opened at most once per
            ' setup.
            ReDim .oReadFinalize.CNJresetWBS(oStm.oDtb.DDjNr)
        End With

        '###################################
        '###################################

        deResetted = 0

        'deResetted = 0 -> read all
        ' ==>0 -> read just this deResetted version

        With oStm.oFrx

            ' With a negative prot and EachOneVersion, the magnitude is taken as a version number.
            ' For example, prot = -3 gives deResetted = 3, and the version loop then skips every
            ' variable version other than 3.
            If prot < 0 Then
                '##############
                ' a)
                '##############
                .ReaderProt = ThisProtocol

                'the DEresetting is treated
                ' differently -- see setup details

                If EachOneVersion Then
                    deResetted = -prot
                End If

            Else
                '##############
                ' b)
                '##############
                '20101116
                .ReaderProt = DReadProtocols.LoadProtocol(oStm, prot)

            End If

            ' The field count is taken from the protocol's Field array, which is 0-based, while
            ' the loops below use 1-based field numbers f and read Field(f - 1).
            .ReaderFieldNr = .ReaderProt.Field.Length

            ' A protocol with no fields ends setup at once with ReadGoing cleared, so later code
            ' can rely on ReaderFieldNr being at least 1.
            If .ReaderFieldNr = 0 Then
                .oReadFinalize.ReadGoing = False
                Exit Sub
            End If

            ' Sized ReaderFieldNr + 1 so that index f from 1 to ReaderFieldNr fits; slot 0 is
            ' unused.
            ReDim .ReaderFieldID(.ReaderFieldNr)
            ReDim .ReaderFieldTipo(.ReaderFieldNr)

        End With

        'ReaderFieldNr cannot be = 0

        '20060802
        'set eacr
        'fieldsMax() now can be reset

        'this can be done just now only cause the
        ' tableccodes are set

        On Error Resume Next
        ' Errors in the across setup are ignored instead of aborting, so a protocol without across
        ' data simply leaves eacr and EaMax at whatever the block reached.
        With oStm.oFrx

            ' AcrossEidx is an entity idx; EntTbl turns it into a DDe position, and the bounds
            ' check keeps the lookup inside the table.
            .frI = .ReaderProt.AcrossEidx
            If .frI > 0 AndAlso .frI <= UBound(oStm.oDtb.EntTbl) Then

                .eacr = oStm.oDtb.EntTbl(.frI)
                If .eacr > 0 Then

                    ' EaMax ends one past the last nonzero AcrossSidx slot. For example,
                    ' AcrossSidx = {5, 0, 7, 0} gives EaMax = 3 and Eax(1..3) = {5, 0, 7}, so zero
                    ' gaps before the last nonzero slot are kept.
                    For .frI = 0 To UBound(.ReaderProt.AcrossSidx)
                        If .ReaderProt.AcrossSidx(.frI) <> 0 Then .EaMax = .frI + 1
                    Next

                    If .EaMax > 0 Then
                        ReDim .Eax(.EaMax)
                        For .frI = 1 To .EaMax
                            .Eax(.frI) = .ReaderProt.AcrossSidx(.frI - 1)
                        Next
                    Else
                        ' A protocol with no nonzero across slot turns across handling off even
                        ' though the across entity exists.
                        .eacr = 0
                    End If

                End If
            End If

        End With
        On Error GoTo vaSetupE

        '###################################
        '###################################

        With oStm.oFrx
            ' ODBC mode is chosen purely by the protocol number; values above 10000 denote
            ' query-based protocols whose connection and SQL come from the protocol.
            .ODBCmode = (prot > 10000)

            If (.ODBCmode) Then
                FileName = Trim(.ReaderProt.conName)
                oStm.SessionDTB.oCon.ODBCquery = Trim(.ReaderProt.sqlSelect)

                'get rid of newlines
                oStm.SessionDTB.oCon.ODBCquery = ReplaceNoCase(oStm.SessionDTB.oCon.ODBCquery, vbCrLf, " ")

                ' Mid$(query, 8) drops the first seven characters, so the query is expected to
                ' begin with "select ". For example, "select a from t" with SampleTopRecs = 100
                ' becomes "select top 100 a from t". SampleTopRecs is cleared so the limit applies
                ' to this setup only.
                If .SampleTopRecs > 0 Then
                    oStm.SessionDTB.oCon.ODBCquery =
                        "select top " & .SampleTopRecs & " " & Mid$(oStm.SessionDTB.oCon.ODBCquery, 8)
                    .nrrec = .SampleTopRecs
                    .SampleTopRecs = 0
                End If

                '#####################################
                If InStr(oStm.SessionDTB.oCon.ODBCquery.ToLower(), "measure") > 30 Then
                    '#####################################

                    .IsMeasureMD = True

                    ' The query is kept as the base that SetChunks works from at the end of setup;
                    ' the per-field arrays are sized like ReaderFieldID so field number f indexes
                    ' them directly.
                    .FlatMDX.BASEquery = oStm.SessionDTB.oCon.ODBCquery

                    ReDim .FlatMDX.FieldDDe(.ReaderFieldNr)
                    ReDim .FlatMDX.FieldSqlExpB(.ReaderFieldNr)

                End If
                '#####################################

            End If
        End With

        '###################################

        Dim sDD(), wDD(), mDD() As Short

        ' Local per-entity scratch arrays (start, width, replace flag) for description fields,
        ' indexed by DDe position so that several fields can target one entity.
        ReDim sDD(oStm.oDtb.DDeNr)
        ReDim wDD(oStm.oDtb.DDeNr)
        ReDim mDD(oStm.oDtb.DDeNr)

        ' Fields is rebuilt below as one four-character tag per protocol field.
        oStm.oFrx.FlatMDX.Fields = String.Empty

        oStm.oFrx.HTTPmode = oStm.oFrx.ReaderProt.HTTPmode
        oStm.oFrx.Encoding = oStm.oFrx.ReaderProt.Encoding

        ' CSV settings are copied only outside ODBC mode; in ODBC mode CSVmode keeps its earlier
        ' value.
        If Not oStm.oFrx.ODBCmode AndAlso
           oStm.oFrx.ReaderProt.CSVmode Then

            oStm.oFrx.CSVmode = True
            oStm.oFrx.CSVchar = oStm.oFrx.ReaderProt.CSVchar
            oStm.oFrx.HasHeaders = oStm.oFrx.ReaderProt.HasHeaders

        End If


        ' Main pass: each protocol field is classified by its tipo string and mapped to an entity
        ' code, an entity description or a version variable.
        For f = 1 To oStm.oFrx.ReaderFieldNr
            With oStm.oFrx.ReaderProt.Field(f - 1)
                m = .tipo
                n = .name
                nidx = .nidx

                ' In ODBC mode every width is forced to 1, which the wmaxlen arithmetic below
                ' treats as a one-unit column.
                If oStm.oFrx.ODBCmode Then
                    odbcField = f
                    .width = 1
                End If

                ' Each field adds a four-character tag: "Code" and "Desc" add themselves, "Date"
                ' adds "Day_" and any other type adds "Cube". For example, fields Code, Date,
                ' Value give "CodeDay_Cube".
                Select Case m

                    Case "Code", "Desc"

                        oStm.oFrx.FlatMDX.Fields += m

                    Case "Date"

                        oStm.oFrx.FlatMDX.Fields += "Day_"

                    Case Else

                        oStm.oFrx.FlatMDX.Fields += "Cube"
                End Select

                ' "Code" and "Date" fields become Rents entries; only the first entity whose name
                ' equals the field name is used, and a field naming no entity adds nothing.
                Select Case m
                        '######################
                    Case "Code", "Date"
                        '######################
                        With oStm.oFrx

                            For .frI = 1 To oStm.oDtb.DDeNr
                                If oStm.oDtb.DDe(.frI).nam = n Then

                                    If .IsMeasureMD Then
                                        .FlatMDX.FieldDDe(f) = .frI
                                        .FlatMDX.FieldSqlExpB(f) = .ReaderProt.Field(f - 1).sqlexpB
                                    End If

                                    ' Entity 2 is checked against "Bimonth" when a field maps onto
                                    ' it; numSec becomes -1 or 0.
                                    If .frI = 2 Then
                                        numSec = CShort(oStm.oDtb.DDe(2).est = "Bimonth")
                                    End If

                                    ' frE counts code-mapped entities, and Rents is grown one slot
                                    ' at a time with Preserve so that earlier entries survive.
                                    .frE = .frE + 1

                                    ReDim Preserve .Rents(.frE)


                                    .Rents(.frE).TABL = .frI
                                    .Rents(.frE).name = .ReaderProt.Field(f - 1).name
                                    .Rents(.frE).eidx = oStm.oDtb.DDe(.frI).idx

                                    ' A start of 0 in ODBC mode means the field is located by its
                                    ' ordinal f instead of a column start.
                                    If .ODBCmode AndAlso
                                       .ReaderProt.Field(f - 1).start = 0 Then
                                        .Rents(.frE).scod = odbcField
                                    Else
                                        .Rents(.frE).scod = .ReaderProt.Field(f - 1).start
                                    End If

                                    .Rents(.frE).wCod = .ReaderProt.Field(f - 1).width

                                    'the mapping variable is the pointer to the
                                    'etype posn cause one same Entity can be
                                    'mapped from different source field
                                    '(couples)
                                    .ReaderFieldID(f) = .frE
                                    ' Tipo 1 marks a code field, 2 a description, 3 a
                                    ' version-variable value and 4 a numeric version-variable
                                    ' value.
                                    .ReaderFieldTipo(f) = 1

                                    ' wmaxlen tracks the last column any field reaches, as start +
                                    ' width - 1. For example, start 10 and width 5 give 14.
                                    If .wmaxlen < .Rents(.frE).scod + .Rents(.frE).wCod - 1 Then
                                        .wmaxlen = .Rents(.frE).scod + .Rents(.frE).wCod - 1
                                    End If

                                    ' An "Append" field marks the entity for appending; it also
                                    ' forces a write, locks the database state and records that
                                    ' some append exists.
                                    If Trim(.ReaderProt.Field(f - 1).mode) = "Append" Then
                                        .Rents(.frE).appn = -1
                                        .bmdWrite = True
                                        .LockDtb = True
                                        .AnyAppend = True
                                    End If

                                    '###########################################

                                    Exit For

                                End If
                            Next
                        End With
                        '#############################
                    Case "Desc"
                        '#############################
                        With oStm.oFrx

                            ' Description fields match entities by name just like codes, except
                            ' for entity position 7, which this loop skips.
                            For .frI = 1 To oStm.oDtb.DDeNr

                                If .frI <> 7 Then 'exclude material

                                    If oStm.oDtb.DDe(.frI).nam = n Then
                                        descOn = -1

                                        If .ODBCmode AndAlso
                                           .ReaderProt.Field(f - 1).start = 0 Then
                                            ' Positions are stored per entity in the local arrays
                                            ' and copied into the matching Rents entries after all
                                            ' fields are read.
                                            sDD(.frI) = odbcField
                                        Else
                                            sDD(.frI) = .ReaderProt.Field(f - 1).start
                                        End If

                                        wDD(.frI) = .ReaderProt.Field(f - 1).width

                                        If .wmaxlen < sDD(.frI) + wDD(.frI) - 1 Then
                                            .wmaxlen = sDD(.frI) + wDD(.frI) - 1
                                        End If

                                        ' A "Replace" description field is flagged -1 for its
                                        ' entity and forces a write.
                                        If Trim(.ReaderProt.Field(f - 1).mode) = "Replace" Then
                                            mDD(.frI) = -1
                                            .bmdWrite = True
                                        End If

                                        'the mapping variable is the array posn
                                        ' cause desc Cube base arrays are shared
                                        ' by different source fields (couples)
                                        .ReaderFieldID(f) = .frE
                                        .ReaderFieldTipo(f) = 2

                                        Exit For

                                    End If

                                End If

                            Next
                        End With

                        '#############################
                    Case Else
                        '#############################

                        ' Version Variables

                        If InStr(vaNames, n) = 0 Then

                            Dim isV As Boolean = False

                            With oStm.oDtb

                                ' A field counts as a version variable only when some DDv has the
                                ' same name and prot 0; the first such DDv ends the search.
                                For vv = 1 To .DDvNr

                                    If .DDv(vv).nam = n Then
                                        '###################################                     20121023
                                        If .DDv(vv).prot = 0 Then
                                            isV = True
                                            Exit For
                                        End If
                                        '###################################                     20121023
                                    End If

                                Next
                            End With

                            If isV Then
                                ' an actual Version Variable

                                With oStm.oFrx
                                    ' frCube counts value fields; each gets one Vals slot even
                                    ' when several variable versions later read from it.
                                    .frCube = .frCube + 1
                                    ReDim Preserve .Vals(.frCube)
                                    If .ODBCmode AndAlso
                                       .ReaderProt.Field(f - 1).start = 0 Then
                                        .Vals(.frCube).sVal = odbcField
                                    Else
                                        .Vals(.frCube).sVal = .ReaderProt.Field(f - 1).start
                                    End If

                                    .Vals(.frCube).wVal = .ReaderProt.Field(f - 1).width

                                    If .wmaxlen < .Vals(.frCube).sVal + .Vals(.frCube).wVal - 1 Then
                                        .wmaxlen = .Vals(.frCube).sVal + .Vals(.frCube).wVal - 1
                                    End If

                                    ' Val returns 0 for empty or non-numeric text, so the divisor
                                    ' is 1 unless ope holds a nonzero number. For example, "100"
                                    ' gives 100 and "" gives 1.
                                    .Vals(.frCube).divi = Val(.ReaderProt.Field(f - 1).ope)
                                    If .Vals(.frCube).divi = 0 Then
                                        .Vals(.frCube).divi = 1
                                    End If

                                    'the mapping variable is the pointer to the
                                    'indexing array (ReaderVal) posn to the
                                    'variable value array
                                    'cause e.g. number variables are stored in
                                    '5 different arrays -- tho there is one
                                    '(and just one) Cube Base Array
                                    .ReaderFieldID(f) = .frCube
                                    .ReaderFieldTipo(f) = 3

                                    ' isEmpty becomes -1 at the first matching version. Once it is
                                    ' set, the first later DDv whose idx differs ends the scan, so
                                    ' only a contiguous run of matches after the first one is
                                    ' taken.
                                    Dim isEmpty As Short = 0

                                    With oStm.oDtb
                                        ' Each DDv with prot 0 and matching idx that passes the
                                        ' tenMode/ver test gets its own RVars entry. All of them
                                        ' share the same Vals slot through valn.
                                        For dv = 1 To .DDvNr
                                            ' adopted READER/CNTR
                                            If .DDv(dv).prot = 0 Then
                                                ' control see setup details

                                                If .DDv(dv).tenMode <= 0 OrElse Not .DDv(dv).ver > 1 Then
                                                    ' Matches on nidx, the field's variable idx, not on
                                                    ' the name, so each version of one variable matches
                                                    ' here.
                                                    If .DDv(dv).idx = nidx Then
                                                        '################################### voodoo hack
                                                        If IamSlaveAny AndAlso Not IsNothing(oStm.oDtb.KLSdatareadingCubeIdxs) Then
                                                            ' The idx is added once per matching version, so the
                                                            ' list can hold the same idx several times.
                                                            oStm.oDtb.KLSdatareadingCubeIdxs.Add(nidx)
                                                        End If
                                                        '################################### voodoo hack

                                                        If .DDv(dv).EngineBit = EngineBit.Bmd64_128 Then oStm.oFrx.BEng128required = True

                                                        ' When one version was requested, other versions are
                                                        ' skipped before any RVars entry is made, although
                                                        ' the engine-width check above still sees them.
                                                        If deResetted > 0 AndAlso
                                                           .DDv(dv).ver <> deResetted Then
                                                            Continue For
                                                        End If

                                                        ' Variable types below 5 upgrade this field's tipo
                                                        ' from 3 to 4.
                                                        If .DDv(dv).typ < 5 Then oStm.oFrx.ReaderFieldTipo(f) = 4

                                                        oStm.oFrx.frCubeVer = oStm.oFrx.frCubeVer + 1
                                                        isEmpty = -1
                                                        ReDim Preserve oStm.oFrx.RVars(oStm.oFrx.frCubeVer)

                                                        oStm.oFrx.RVars(oStm.oFrx.frCubeVer).Initialize()

                                                        Dim wbsIdx As Short


                                                        '#######################                                            ELEM
                                                        ' the parent Elements
                                                        ' will be filled
                                                        wbsIdx = .DDv(dv).CNJ
                                                        ' wbsIdx is the variable's CNJ. Its flag in
                                                        ' CNJresetWBS makes this block run only once per
                                                        ' DDj, forcing a write and opening the DDj through a
                                                        ' CNJthreadClass when it is not already running.
                                                        If wbsIdx > 0 AndAlso Not oStm.oFrx.oReadFinalize.CNJresetWBS(wbsIdx) Then
                                                            If oStm.oDtb.DDj(wbsIdx).EngineBit = EngineBit.Bmd64_128 Then oStm.oFrx.BEng128required = True

                                                            oStm.oFrx.bmdWrite = True
                                                            oStm.oFrx.oReadFinalize.CNJresetWBS(wbsIdx) = True

                                                            If oStm.oDtb.DDj(wbsIdx).run = False Then

                                                                With New THREADS.CNJthreadClass(oStm, oStm.oDtb.DDj(wbsIdx))
                                                                    .BEngCNJopen()
                                                                End With
                                                            End If
                                                        End If
                                                        '#######################

                                                        oStm.oFrx.RVars(oStm.oFrx.frCubeVer).tbl =
                                                            .DDv(dv).nam & Format$(.DDv(dv).ver, "0000")

                                                        oStm.oFrx.RVars(oStm.oFrx.frCubeVer).DDv = dv
                                                        ' TABL is simply the entry's own position in RVars,
                                                        ' while DDv keeps the source variable and valn the
                                                        ' shared Vals slot.
                                                        oStm.oFrx.RVars(oStm.oFrx.frCubeVer).TABL = oStm.oFrx.frCubeVer

                                                        oStm.oFrx.RVars(oStm.oFrx.frCubeVer).valn = oStm.oFrx.frCube
                                                        oStm.oFrx.RVars(oStm.oFrx.frCubeVer).divi = oStm.oFrx.Vals(oStm.oFrx.frCube).divi
                                                        '20050112
                                                        oStm.oFrx.RVars(oStm.oFrx.frCubeVer).nrd = .DDv(dv).Dims.nrd

                                                        '20050607
                                                        oStm.oFrx.RVars(oStm.oFrx.frCubeVer).CNJ = .DDv(dv).CNJ

                                                        'VaType
                                                        Select Case .DDv(oStm.oFrx.RVars(oStm.oFrx.frCubeVer).DDv).typ

                                                            ' Types 1 to 4 read as numbers, 5, 6 and 8 as
                                                            ' strings, and 7 as booleans; any other type leaves
                                                            ' VarValType unchanged.
                                                            Case 1 To 4

                                                                oStm.oFrx.Vals(oStm.oFrx.frCube).VarValType =
                                                                    VarValTypeENUM.numVal

                                                            Case 5, 6, 8

                                                                oStm.oFrx.Vals(oStm.oFrx.frCube).VarValType =
                                                                    VarValTypeENUM.strVal

                                                            Case 7

                                                                oStm.oFrx.Vals(oStm.oFrx.frCube).VarValType =
                                                                    VarValTypeENUM.boolVal

                                                        End Select

                                                        '20130405 bit
                                                        If Trim(oStm.oFrx.ReaderProt.Field(f - 1).mode) = "Replace" Then
                                                            ' The field mode sets repl for this entry.
                                                            ' DataReadMode changes only when the target variable
                                                            ' already holds data, and a later field overwrites
                                                            ' an earlier field's choice.
                                                            oStm.oFrx.RVars(oStm.oFrx.frCubeVer).repl = -1
                                                            If Not .DDv(dv).IsEmpty() Then oStm.oFrx.DataReadMode = DataReadModeEnum.Replace
                                                        ElseIf Trim(oStm.oFrx.ReaderProt.Field(f - 1).mode) = "Merge" Then
                                                            oStm.oFrx.RVars(oStm.oFrx.frCubeVer).repl = 0
                                                            If Not .DDv(dv).IsEmpty() Then oStm.oFrx.DataReadMode = DataReadModeEnum.Merge
                                                        End If

                                                        ' All 32 dimension slots are copied, including the
                                                        ' unused trailing zeros, which the entity pass below
                                                        ' treats as the end of the list.
                                                        For c = 1 To 32
                                                            '###################################                         elem
                                                            oStm.oFrx.RVars(oStm.oFrx.frCubeVer).enti(c) = .DDv(dv).Dims.dmh(c)
                                                            oStm.oFrx.RVars(oStm.oFrx.frCubeVer).kpag(c) = .DDv(dv).Dims.dmk(c)
                                                            oStm.oFrx.RVars(oStm.oFrx.frCubeVer).isj(c) = .DDv(dv).Dims.isj(c)
                                                            '###################################                         elem
                                                        Next

                                                        '###################################
                                                        ' acros
                                                        If oStm.oFrx.eacr <> 0 Then
                                                            ' acr records which dimension of the variable is the
                                                            ' across entity. If that dimension has isj set, the
                                                            ' entry is marked "XESCLUDI".
                                                            For e = 1 To oStm.oFrx.RVars(oStm.oFrx.frCubeVer).nrd
                                                                If oStm.oFrx.RVars(oStm.oFrx.frCubeVer).enti(e) = oStm.oDtb.DDe(oStm.oFrx.eacr).idx Then
                                                                    oStm.oFrx.RVars(oStm.oFrx.frCubeVer).acr = e
                                                                    If oStm.oFrx.RVars(oStm.oFrx.frCubeVer).isj(e) Then
                                                                        oStm.oFrx.RVars(oStm.oFrx.frCubeVer).tbl = "XESCLUDI"
                                                                    End If
                                                                    Exit For
                                                                End If
                                                            Next
                                                            ' acr stays 0 when the across entity is not among
                                                            ' the variable's dimensions; the across pass after
                                                            ' the field loop then sets it to -1.
                                                            If oStm.oFrx.RVars(oStm.oFrx.frCubeVer).acr = 0 Then
                                                                ' not in this WBS Elem(s)
                                                                If Not errSTOP = 0 AndAlso Not rtblNotDetermined Then
                                                                    rtblNotDetermined = True
                                                                End If
                                                            End If
                                                        End If
                                                        '###################################


                                                    ElseIf isEmpty Then
                                                        Exit For
                                                    End If

                                                End If

                                            End If
                                        Next ' dv
                                    End With

                                End With

                            End If

                        End If

                        '###################################

                End Select

            End With
        Next ' f

        '###################################

        '###################################
        ' load every CUBE instance

        With oStm.oFrx
            ' Each version entry loads its variable storage; the Boolean argument is True only for
            ' variables with tenMode 0.
            For .frI = 1 To .frCubeVer
                ' 20070628 bit
                oStm.oDtb.DDv(.RVars(.frI).DDv).BAR5Load(oStm, oStm.oDtb.DDv(.RVars(.frI).DDv).tenMode = 0)
            Next
        End With
        '###################################

        With oStm.oFrx
            ' Buffers are reset per version entry, and ResetMaxBuf can stop setup by clearing
            ' ReadGoing, which is checked after each call.
            If (.frCubeVer > 0) AndAlso
               (.frCube > 0) Then
                For .frI = 1 To .frCubeVer
                    ResetMaxBuf(oStm, .frI)
                    If Not .oReadFinalize.ReadGoing Then Exit Sub
                Next
            End If

            ' Reading any variable value turns relation normalization off.
            If .frCubeVer > 0 OrElse
               .frCube > 0 Then
                .oReadFinalize.RelNormalize = False
            End If

            If .frCubeVer > 0 Then
                ' Bit mode is decided by the first version entry alone (type 10). It also clears
                ' the 128-bit engine requirement that earlier steps may have set.
                .IsBit = (oStm.oDtb.DDv(.RVars(1).DDv).typ = 10)
            End If
            If .IsBit Then
                .BEng128required = False
            End If

        End With
        '###################################

        With oStm.oFrx

            ' Each code entity takes the description start, width and replace flag that any "Desc"
            ' field stored under its DDe position; entities with no description field get zeros.
            If descOn AndAlso .frE > 0 Then
                For .frI = 1 To .frE
                    .Rents(.frI).sdes = sDD(.Rents(.frI).TABL)
                    .Rents(.frI).wDes = wDD(.Rents(.frI).TABL)
                    .Rents(.frI).descrepl = mDD(.Rents(.frI).TABL)
                Next
            End If
        End With

        ' The scratch arrays are zeroed after their contents have been copied into Rents.
        Array.Clear(sDD, 0, sDD.Length)
        Array.Clear(wDD, 0, wDD.Length)
        Array.Clear(mDD, 0, mDD.Length)

        '####################################################### acros             right codes &
        With oStm.oFrx
            If .eacr > 0 AndAlso
               .frCube > 0 Then

                '20060802
                'fieldsMax() now can be reset
                .EaMax = UBound(.Eax)

                For .frI = 1 To .frCube
                    If .wmaxlen < .Vals(.frI).sVal + .Vals(.frI).wVal * .EaMax - 1 Then
                        .wmaxlen = .Vals(.frI).sVal + .Vals(.frI).wVal * .EaMax - 1
                    End If

                    For c = 1 To .frCubeVer
                        ' Version entries on this Vals slot that lack the across entity get acr =
                        ' -1, which separates them from entries with a real dimension position.
                        If .RVars(c).acr = 0 AndAlso
                           .RVars(c).valn = .frI Then
                            .RVars(c).acr = -1
                        End If
                    Next
                Next
            End If
        End With

        'get rid of reltype in Normalized db's except if they have one common Tree
        With oStm.oFrx.oReadFinalize
            ' NormalizeTree becomes the first nonzero Tree among the read entities and falls back
            ' to 0 if another read entity has a different nonzero Tree. For example, trees 0, 4, 4
            ' give 4, while 4, 5 give 0.
            .NormalizeTree = 0
            With oStm.oFrx
                For .frI = 1 To .frE
                    If oStm.oDtb.DDe(.Rents(.frI).TABL).Tree > 0 Then
                        .oReadFinalize.NormalizeTree = oStm.oDtb.DDe(.Rents(.frI).TABL).Tree
                        Exit For
                    End If
                Next
            End With

            If .NormalizeTree > 0 Then
                With oStm.oFrx
                    For .frI = 1 To .frE
                        If oStm.oDtb.DDe(.Rents(.frI).TABL).Tree > 0 AndAlso
                           oStm.oDtb.DDe(.Rents(.frI).TABL).Tree <> .oReadFinalize.NormalizeTree Then
                            .oReadFinalize.NormalizeTree = 0
                            Exit For
                        End If
                    Next
                End With
            End If
            ' Without one common tree, relations are not normalized, which changes the filter used
            ' when Rels is built below.
            If .NormalizeTree = 0 Then
                .RelNormalize = False
            End If
        End With

        ' count relations
        Dim oldCntCod As Short
        ' Counts every ordered pair of read entities that a DDr links from less to more, before
        ' Rels is built.
        oldCntCod = 0
        With oStm.oFrx
            For .frI = 1 To .frE
                For c = 1 To .frE
                    For d = 1 To oStm.oDtb.DDrNr
                        With oStm.oFrx
                            If .Rents(.frI).name = oStm.oDtb.DDr(d).less AndAlso
                               .Rents(c).name = oStm.oDtb.DDr(d).more Then
                                oldCntCod = oldCntCod + 1
                            End If
                        End With
                    Next
                Next
            Next
        End With

        ' Rels gets one entry per matching (entity, entity, DDr) triple. Under normalization only
        ' entities whose vpos differ by exactly 1 are kept. less stores the DDe position (TABL),
        ' while more stores the Rents position c.
        oStm.oFrx.frR = 0
        With oStm.oFrx
            For .frI = 1 To .frE

                For c = 1 To .frE
                    For d = 1 To oStm.oDtb.DDrNr
                        With oStm.oFrx
                            If .Rents(.frI).name = oStm.oDtb.DDr(d).less AndAlso
                               .Rents(c).name = oStm.oDtb.DDr(d).more Then

                                If .oReadFinalize.RelNormalize Then
                                    If Math.Abs(oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDr(d).idxl)).vpos -
                                                oStm.oDtb.DDe(oStm.oDtb.EntTbl(oStm.oDtb.DDr(d).idxm)) _
                                            .vpos) _
                                            = 1 Then

                                        .frR = .frR + 1
                                        ReDim Preserve .Rels(.frR)

                                        .Rels(.frR).less = .Rents(.frI).TABL
                                        .Rels(.frR).more = c
                                        .Rels(.frR).offs = oStm.oDtb.DDr(d).offs

                                    End If

                                Else
                                    .frR = .frR + 1
                                    ReDim Preserve .Rels(.frR)
                                    .Rels(.frR).less = .Rents(.frI).TABL
                                    .Rels(.frR).more = c
                                    .Rels(.frR).offs = oStm.oDtb.DDr(d).offs
                                End If
                            End If
                        End With
                    Next

                Next

            Next
        End With

        ' and Enti instances
        oStm.oFrx.frEI = oStm.oFrx.frE
        ' Each variable dimension is rewritten from an entity idx to a Rents position; entities
        ' not read by any field are appended after frE. For example, with Rents eidx {11, 12} and
        ' dims {12, 30, 0}, the dims become {2, 3} and Rents(3).eidx = 30.
        With oStm.oFrx
            If .frCubeVer > 0 Then
                For .frI = 1 To .frCubeVer
                    For c = 1 To 32
                        ' A zero slot ends the dimension list, so any slots after it are never
                        ' mapped.
                        If .RVars(.frI).enti(c) = 0 Then Exit For
                        deResetted = 0
                        For d = 1 To .frEI
                            If .Rents(d).eidx = .RVars(.frI).enti(c) Then
                                .RVars(.frI).enti(c) = d
                                deResetted = -1
                                Exit For
                            End If
                        Next
                        If Not deResetted Then
                            .frEI = .frEI + 1
                            ReDim Preserve .Rents(.frEI)

                            .Rents(.frEI).eidx = .RVars(.frI).enti(c)

                            .RVars(.frI).enti(c) = .frEI
                        End If
                    Next

                Next
            End If
        End With


        ' oldREnts is sized to cover both the read entities and the ones appended above.
        ReDim oStm.oFrx.oldREnts(oStm.oFrx.frEI)

        '###################################

        'build missing relations
        '###################################
        With oStm.oFrx
            ' Each appended entity is linked to a read entity through a DDr where the appended one
            ' is the more side. Its scod then holds the read entity's DDe position and wCod holds
            ' the relation offset.
            If .frCubeVer > 0 AndAlso
               .frEI > .frE Then

                For .frI = .frE + 1 To .frEI

                    deResetted = 0
                    For c = 1 To .frE
                        For d = 1 To oStm.oDtb.DDrNr
                            If .Rents(.frI).eidx = oStm.oDtb.DDr(d).idxm AndAlso
                               .Rents(c).eidx = oStm.oDtb.DDr(d).idxl Then

                                .Rents(.frI).scod = .Rents(c).TABL
                                .Rents(.frI).wCod = oStm.oDtb.DDr(d).offs
                                deResetted = -1
                                Exit For
                            End If
                        Next

                        If deResetted Then Exit For

                        '#############################################
                    Next

                    ' The across entity counts as resolved even without such a relation.
                    If .eacr > 0 Then
                        If .Rents(.frI).eidx = oStm.oDtb.DDe(.eacr).idx Then
                            deResetted = -1
                        End If
                    End If

                    ' Variables that use an appended entity reachable by no relation get tbl
                    ' "XESCLUDI"; the Exit For leaves only the dimension loop of that variable.
                    If Not deResetted Then
                        For c = 1 To .frCubeVer
                            For d = 1 To 32
                                If .RVars(c).enti(d) = .frI Then
                                    .RVars(c).tbl = "XESCLUDI"
                                    Exit For
                                End If
                            Next
                        Next
                    End If
                Next
            End If
        End With
        '###################################

        'set mappable variables datasort order

        '20030415 materializzato
        If Not numSec = 0 Then
            'provv
            If oStm.oDtb.DDe(2).ItemNr > 0 Then
                oStm.oDtb.BimList = String.Empty
                oStm.oDtb.ENT(2).MoveFirst(oStm)
                oStm.oFrx.frI = 1
                ' The Do loop tests at its end, so it always runs six times once ItemNr is above
                ' 0, whatever the item count.
                Do
                    oStm.oDtb.BimList += "_" & Left$(oStm.oDtb.ENT(2).B_DescGet(oStm, False), 2)
                    oStm.oDtb.ENT(2).MoveNext(oStm)
                    oStm.oFrx.frI = oStm.oFrx.frI + 1
                Loop While oStm.oFrx.frI <= 6
                oStm.oDtb.BimList = "  " & LCase(oStm.oDtb.BimList)
            End If
        End If

        'READERProtocol
        If oStm.oFrx.IsMeasureMD Then
            ' Measure mode splits its base query using the per-field entity positions and
            ' expressions gathered above.
            oStm.oFrx.FlatMDX.SetChunks(oStm.oDtb)
        End If

        'load new entities


        '20090611 misaligned codes
        'entries may be reloaded after having been deleted at the source
        'for this cause the code dictionary is forcefully reloaded
        With oStm.oFrx
            ' Only the entities read by fields (1 to frE) reload their code dictionaries; entities
            ' appended for variables are not reloaded.
            For .frI = 1 To .frE
                oStm.oDtb.ENT(.Rents(.frI).TABL).BLoadCodeDic(oStm)
            Next
        End With

        'end of setup
        Exit Sub

' Errors are cleared and not rethrown, so a failed setup shows only as ReadGoing being False.
vaSetupE:
        Err.Clear()
        oStm.oFrx.oReadFinalize.ReadGoing = False

    End Sub


#End Region

End Module
