' Maps an external source's structure into the application's dictionary and reports table or cube
' metadata to callers. MdxSCHEMA opens a connection through RdbCONNECT_NCON and hands off to
' MdxSCHEMAfromAS. That routine walks a cube's dimensions, hierarchies and levels over ADOMD and
' ranks the levels to pick a base per dimension. It then creates or updates entities and
' relationships, builds read protocols, can load and roll up members, and defines measure cubes
' through MdxSCHEMAfromASmeasure. RdbSCHEMA answers table-drop, table-list and column-description
' requests encoded in the shared DtbStr string, using GetRdbTableParams or GetRdbCubeParams, and
' SqlCreateTable emits DDL for one cube version. The connection objects live on
' oStm.SessionDTB.oCon and are shared by these routines, so callers open through RdbCONNECT_NCON
' or RdbXCONNopen and release through RdbXCONNclose in a Finally block.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports BoardSharedStructures
Imports BoardDBConnection
Imports BoardSQLComposers
Imports NetDatabase.TYPES_DB
Imports COMMON_TYPES_D
Imports COMMON_TYPES_NET
Imports COMMON_GEN
Imports COMMON_DTB
Imports BEng_DB
Imports BEng_DD
Imports BEng.VISIBLE_CLASSES
Imports System.ComponentModel
Imports System.Reflection
Imports System.Security.Principal
Imports System.Threading
Imports BoardUtilities
Imports BoardAdapters
Imports Microsoft.AnalysisServices
Imports Microsoft.AnalysisServices.AdomdClient

Public Module SKE_Main

#Region " Declare "
    ''' <summary>
    ''' GetShortCOD returns TagSharp when stripping leaves an empty code; the "~" it writes between
    ''' composite key parts is the same character as TagTilde.
    ''' </summary>
    Public Const TagSharp As Char = "#"c
    Public Const TagTilde As Char = "~"c

    Private Const RDB_MORE_ID As String = "ID"
    Private Const RDB_MORE_USER As String = "User_ID"
    Private Const RDB_MORE_DCRE As String = "Date_Created"
    Private Const RDB_MORE_DMOD As String = "Date_Modified"

    Public Structure EWhereLstType
        Public Lst() As String
    End Structure

    ''' <summary>
    ''' Describes one source column for schema replies. GetRdbTableParams fills name, type and
    ''' sizes, and GetRdbCubeParams fills FldName alone. The "t" branch of RdbSCHEMA writes FldName,
    ''' a pipe, SizeDef, SizeAct and RdbTypInt as five-digit numbers, then the 20-character
    ''' RdbTypEst and FldValue.
    ''' </summary>
    Public Structure RdbFieldType
        Public FldName As String
        Public RdbTypInt As Integer
        Public RdbTypEst As Char()
        Public SizeAct As Integer
        Public SizeDef As Integer
        Public FldValue As String
    End Structure

#End Region

#Region " Common "
    ''' <summary>
    ''' Reduces a member unique name to the short code kept in the dictionary. It finds the last
    ''' occurrence of oDtb.BUniqueAnteTag, drops the final character of the whole string, and keeps
    ''' the text from 1-based position uTag + BUniqueAnteTagLen. Example: with the tag found at
    ''' index 3 and BUniqueAnteTagLen 4, "ABC.&amp;[K]" becomes "ABC.&amp;[K" and Mid from position
    ''' 7 yields "K". A tag that is missing or sits at index 0 returns the input unchanged.
    ''' </summary>
    Public Function GetShortCOD(ByVal oDtb As oDtbType, ByVal Cod As String) As String
        Dim uTag As Short = Cod.LastIndexOf(oDtb.BUniqueAnteTag)
        If uTag <= 0 Then Return Cod
        Cod = Mid(Cod.Remove(Len(Cod) - 1), uTag + oDtb.BUniqueAnteTagLen)
        ' Composite keys such as "A]&[B" are joined with "~", so a multi-part member key becomes
        ' "A~B". The rollup loader seeks entity codes with these short forms, so the result has to
        ' match the way codes were written when members were loaded.
        If InStr(Cod, "]&[") > 0 Then Cod = Replace(Cod, "]&[", "~")
        ' An empty remainder returns "#" instead of an empty code.
        If Cod = String.Empty Then
            Return TagSharp
        Else
            Return Cod
        End If
    End Function

    ''' <summary>
    ''' Upper bound on the MDX chunk size, read from the server settings at every call rather than
    ''' cached.
    ''' </summary>
    Public Function MAX_CHUNK_SIZE() As Integer
        Return ServerSettings.Default.MDXMaxChunkSize
    End Function

#End Region

#Region "             -------------------------------------------"
#Region " MdxSCHEMAfromAS "
    ''' <summary>
    ''' Parsed form of a measure specification "dimension.hierarchy.level". D defaults to "Measures"
    ''' and H and L to empty. MdxSCHEMAfromAS compares these upper-cased parts with the names of the
    ''' cube's Measures dimension, hierarchies and levels to choose which members become measures.
    ''' </summary>
    Private NotInheritable Class DHLmeasureType
        Public D As String
        Public H As String
        Public L As String
        Public Sub New()
            Me.D = "Measures"
            Me.H = String.Empty
            Me.L = String.Empty
        End Sub
        Public Sub New(ByVal DHLmeasure As String)
            Me.D = "Measures"
            Me.H = String.Empty
            Me.L = String.Empty
            If Not String.IsNullOrEmpty(DHLmeasure) Then
                ' A specification containing both "[" and "]" is treated as bracketed MDX, so its
                ' later parts must become cumulative unique names rather than bare names.
                Dim MDXmeasure As Boolean = (InStr(DHLmeasure, "[") > 0 And InStr(DHLmeasure, "]") > 0)
                ' Padding with "..." guarantees the split yields at least three parts, so indexes
                ' 0 to 2 exist even for "Measures" alone.
                DHLmeasure = DHLmeasure & "..."
                Dim sfDHL As String() = DHLmeasure.Split("."c)
                If Not String.IsNullOrEmpty(sfDHL(0)) Then Me.D = sfDHL(0).ToUpper
                If Not String.IsNullOrEmpty(sfDHL(1)) Then Me.H = sfDHL(1).ToUpper
                If Not String.IsNullOrEmpty(sfDHL(2)) Then Me.L = sfDHL(2).ToUpper
                ' Example: "[Measures].[Sales]" splits into "[Measures]", "[Sales]" and empties,
                ' giving D "[MEASURES]", H "[MEASURES].[SALES]" and L "[MEASURES].[SALES].". The
                ' plain "Measures.Sales" keeps D "MEASURES", H "SALES" and L empty.
                If MDXmeasure Then
                    Me.H = Me.D & "." & Me.H
                    Me.L = Me.H & "." & Me.L
                End If
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Holds the parsed measure specifications, of which MdxSCHEMAfromAS reads entry 0. A missing
    ''' or empty list yields a single default entry, while list entries that are empty strings are
    ''' skipped.
    ''' </summary>
    Private NotInheritable Class DHLmeasuresType
        Public DHLs As List(Of SKE_Main.DHLmeasureType)
        Public Sub New()
            Me.DHLs = New List(Of SKE_Main.DHLmeasureType)
            Me.DHLs.Add(New DHLmeasureType)
        End Sub
        Public Sub New(ByVal DHLmeasures As List(Of String))
            Me.DHLs = New List(Of SKE_Main.DHLmeasureType)
            If IsNothing(DHLmeasures) OrElse DHLmeasures.Count = 0 Then
                Me.DHLs.Add(New DHLmeasureType)
            Else
                For i As Short = 0 To DHLmeasures.Count - 1
                    If String.IsNullOrEmpty(DHLmeasures(i)) Then Continue For
                    Dim sDHL As New DHLmeasureType(DHLmeasures(i))
                    Me.DHLs.Add(sDHL)
                Next
            End If
        End Sub
    End Class
    ''' <summary>
    ''' Per dimension, the unique name of the granularity level chosen across measure groups and its
    ''' member count. The count -7 given at creation is what makes the measure-group scan query the
    ''' real count the first time a rival level shows up.
    ''' </summary>
    Private NotInheritable Class GranularityType
        Public DHL As String
        Public MembersCount As Integer
    End Class
    ''' <summary>
    ''' For one measure group, maps a dimension unique name to the unique name of the lowest level
    ''' of its granularity attribute. IsWriteEnabled comes from the MDSCHEMA_MEASUREGROUPS rowset
    ''' and stays False when that read fails.
    ''' </summary>
    Private NotInheritable Class MeasureGroupType
        Public Granularity As Dictionary(Of String, String)
        Public IsWriteEnabled As Boolean
        Public Sub New()
            Me.Granularity = New Dictionary(Of String, String)
        End Sub
    End Class
    ''' <summary>
    ''' One member of the Measures dimension: the caption with line breaks flattened, the unique
    ''' name used in MDX, and the measure group, which is filled only when octScope is set.
    ''' </summary>
    Private NotInheritable Class MeasureType
        Public Caption As String
        Public UniqueName As String
        Public MeasureGroup As String
    End Class
    ''' <summary>
    ''' Collects the analysed levels of one cube dimension. DimLevels holds the kept levels sorted
    ''' by MembersCount2 from highest to lowest, and DimLevBase is the first of them with a positive
    ''' member count. HLs indexes the same level objects per hierarchy unique name by level number
    ''' in ascending order, which the rollup passes walk pairwise.
    ''' </summary>
    Public NotInheritable Class PlatoType
        Implements IComparable(Of PlatoType)
        Public DimName As String
        Public DimLevels As List(Of PlatoDimType)
        Public DimLevBase As PlatoDimType
        Public DimsLevBase As List(Of Integer)
        Public HLs As Dictionary(Of String, SortedDictionary(Of Short, PlatoDimType))
        Public Sub New()
            Me.DimLevels = New List(Of PlatoDimType)
            Me.DimLevBase = New PlatoDimType
            Me.DimsLevBase = New List(Of Integer)
            Me.HLs = New Dictionary(Of String, SortedDictionary(Of Short, PlatoDimType))
        End Sub
        ''' <summary>
        ''' Orders by the base level's member count. An instance without a base compares as smaller,
        ''' and otherwise the result is the plain difference of the two counts.
        ''' </summary>
        Public Function CompareTo(ByVal obj As PlatoType) As Integer Implements IComparable(Of PlatoType).CompareTo
            If IsNothing(Me.DimLevBase) Then
                Return -1
            ElseIf IsNothing(obj.DimLevBase) Then
                Return 1
            Else
                Return Me.DimLevBase.MembersCount - obj.DimLevBase.MembersCount
            End If
        End Function
    End Class
    ''' <summary>
    ''' One hierarchy level as seen in the cube. MembersCount is the real member count, and
    ''' MembersCount2 is a ranking key in which forced and bottom levels get large offsets.
    ''' TwoFields tells that LevMDXcmd cross-joins the base level with this one, so the level member
    ''' sits at index 1 of each row. CodeWidth and DescWidth size the entity columns.
    ''' </summary>
    Public NotInheritable Class PlatoDimType
        Implements IComparable(Of PlatoDimType)

        Public DimName As String
        Public DimUniqueName As String
        Public HierarchyName As String
        Public Level As Short
        Public IsBottomLevel As Boolean
        Public Failed As Boolean
        Public Caption As String
        Public UniqueName As String
        Public EntityDes As String
        Public EntityNam As String
        Public EntityIdx As Integer
        Public TwoFields As Boolean
        Public LevMDXcmd As String
        Public MembersCount As Integer
        Public MembersCount2 As Long
        Public MembersCountOK As Boolean
        Public CodeWidth As Short
        Public DescWidth As Short

        Public Sub New()
            Me.TwoFields = False
        End Sub

        ''' <summary>
        ''' Compares MembersCount2 with explicit tests rather than subtraction, because the Long
        ''' ranking keys reach 10^15 and their difference would not fit the Integer result.
        ''' </summary>
        Public Function CompareTo(ByVal obj As PlatoDimType) As Integer Implements IComparable(Of PlatoDimType).CompareTo
            If Me.MembersCount2 > obj.MembersCount2 Then
                Return 1
            ElseIf Me.MembersCount2 = obj.MembersCount2 Then
                Return 0
            Else
                Return -1
            End If
        End Function
    End Class
    Public Structure pMaxType
        Dim p As Integer
        Dim pMax As Integer
    End Structure

    ''' <summary>
    ''' Maps one cube into the dictionary when any of the three merge flags is set, and returns True
    ''' when that path completes. The steps run in order: measure-group granularity, level analysis
    ''' and entity merge per dimension, then base-to-level and rollup relationships and
    ''' dimension-tree read protocols. After that come optional member loading with rollup
    ''' normalization, and finally the measure cubes. Failed MDX queries and skipped levels are
    ''' gathered in gt and reported at the end rather than stopping the run.
    ''' </summary>
    Private Function MdxSCHEMAfromAS(ByVal oStm As oStmType, ByVal ASRparams As ASRparamsClass) As Boolean
        Dim bRes As Boolean = False

        Dim CubeName As String = ASRparams.CubeName
        Dim IsBW As Boolean = ASRparams.IsBW
        Dim JoinHierarchies As Boolean = ASRparams.JoinHierarchies
        Dim UseMembersCount As Boolean = ASRparams.UseMembersCount
        Dim RollUpHierarchies As Boolean = ASRparams.RollUpHierarchies
        Dim CodeDescWidth As Short = ASRparams.CodeDescWidth
        Dim CodeDescWidthIncrement As Short = ASRparams.CodeDescIncrement
        Dim CheckConsistency As Boolean = ASRparams.CheckConsistency
        Dim MembersToSample As Integer = ASRparams.MembersToSample

        Dim slog As New FederatorLogClass
        Dim sJob As FederatorJobClass
        Dim sAct As FederatorActionClass
        Dim sDHLmeasures As New DHLmeasuresType(ASRparams.ForcedMeasures)

        Dim gt As String
        Dim DD_uref_unv_changed As Boolean
        Dim EntitiesDelta As Boolean
        Dim DD_cube_database_changed As Boolean
        Dim NewItem As Short
        Dim XProtocols As DReadProtocols

        CubeName = Trim(CubeName)
        Dim ThisCubeDef As AdomdClient.CubeDef = oStm.SessionDTB.oCon.NCAT.Cubes(CubeName)

        If ASRparams.EntitiesDefsMerge Or ASRparams.EntitiesMembersMerge Or ASRparams.CubesDefsMerge Then
            With slog
                .CubeName = ASRparams.CubeName
                If ASRparams.IsBW Then
                    .ODBOsource = "SAP BW"
                Else
                    .ODBOsource = "MS AnalysisServices"
                End If
                .DbName = oStm.oDtb.DbNam
                .EntitiesDefsMerge = ASRparams.EntitiesDefsMerge
                .EntitiesMembersMerge = ASRparams.EntitiesMembersMerge
                .CubesDefsMerge = ASRparams.CubesDefsMerge
                .JoinHierarchies = ASRparams.JoinHierarchies
                .RollUpHierarchies = ASRparams.RollUpHierarchies
                .UseMembersCount = ASRparams.UseMembersCount
            End With

            ' Case-insensitive lookups over the existing entities: DD_DICcod maps the description
            ' to its idx, DD_DICuni the stored cube unique name to its idx, and DD_DICwco that
            ' unique name to the entity width. Dictionary.Add throws on a repeated key, so
            ' duplicate descriptions or unique names among the entities stop the mapping here.
            Dim DD_DICcod As New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            Dim DD_DICuni As New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            Dim DD_DICwco As New Dictionary(Of String, Short)(StringComparer.InvariantCultureIgnoreCase)
            For i As Integer = 1 To oStm.oDtb.DDeNr
                DD_DICcod.Add(Trim(oStm.oDtb.DDe(i).est), oStm.oDtb.DDe(i).idx)
                If Not String.IsNullOrEmpty(oStm.oDtb.DDe(i).BUniqueName) Then
                    DD_DICuni.Add(Trim(oStm.oDtb.DDe(i).BUniqueName), oStm.oDtb.DDe(i).idx)
                    DD_DICwco.Add(Trim(oStm.oDtb.DDe(i).BUniqueName), oStm.oDtb.DDe(i).wco)
                End If
            Next i

            ' Measure lookups by description (DD_DICvrb) and by cube measure unique name
            ' (DD_DICvru). The ContainsKey guards keep the first idx when several rows share a
            ' name, so later matching resolves to the earliest row in DDv order.
            Dim DD_DICvrb As New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            Dim DD_DICvru As New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            For i As Integer = 1 To oStm.oDtb.DDvNr
                If Not (DD_DICvrb.ContainsKey(Trim(oStm.oDtb.DDv(i).est))) Then DD_DICvrb.Add(Trim(oStm.oDtb.DDv(i).est), oStm.oDtb.DDv(i).idx)
                If Not String.IsNullOrEmpty(oStm.oDtb.DDv(i).BMeasureName) Then
                    If Not (DD_DICvru.ContainsKey(Trim(oStm.oDtb.DDv(i).BMeasureName))) Then DD_DICvru.Add(Trim(oStm.oDtb.DDv(i).BMeasureName), oStm.oDtb.DDv(i).idx)
                End If
            Next i

            '  Measures Group
            '
            Dim mGroups As New Dictionary(Of String, MeasureGroupType)
            ' octScope selects per-measure-group handling. It starts True for non-BW cubes and is
            ' cleared when the granularity rowset cannot be read. When it is False, measures go
            ' into a single cube-wide group and use the unlinked levels as their dimensions.
            Dim octScope As Boolean = Not IsBW

            '  Level Granularity 
            '
            Dim mDHLlevel As New Dictionary(Of String, GranularityType)
            Dim mDHLlevels As New List(Of String)

            ' Granularity discovery runs one MDX query per measure group and dimension to find the
            ' lowest level of the granularity attribute. For each dimension, mDHLlevel keeps the
            ' level with the most members across groups.
            If Not IsBW Then

                Dim DSCHEMA_MEASUREGROUP_DIMENSIONS As DataSet
                Dim DRESTRICTIONS As New AdomdRestrictionCollection
                DRESTRICTIONS.Add("CUBE_NAME", CubeName)

                Try
                    DSCHEMA_MEASUREGROUP_DIMENSIONS = oStm.SessionDTB.oCon.NCAT.GetSchemaDataSet("MDSCHEMA_MEASUREGROUP_DIMENSIONS", DRESTRICTIONS, False)
                    Dim cmd As New AdomdCommand
                    cmd = oStm.SessionDTB.oCon.NCAT.CreateCommand
                    cmd.Connection = oStm.SessionDTB.oCon.NCAT

                    '  MeasureGroups / d.Granularities
                    '
                    For Each r As DataRow In DSCHEMA_MEASUREGROUP_DIMENSIONS.Tables(0).Rows
                        ' The inner loop rescans the whole rowset for rows of this group, and the
                        ' ContainsKey guard makes later rows of an already collected group do
                        ' nothing.
                        Dim mGroup As String = r("MEASUREGROUP_NAME")
                        If Not mGroups.ContainsKey(mGroup) Then
                            Dim sMG As New MeasureGroupType
                            For Each rG As DataRow In DSCHEMA_MEASUREGROUP_DIMENSIONS.Tables(0).Rows
                                If rG("MEASUREGROUP_NAME") = mGroup Then
                                    Dim dhl As String = rG("DIMENSION_UNIQUE_NAME")
                                    Dim gra As String = rG("DIMENSION_GRANULARITY")

                                    '  get Lowest-Level Member exact DHL
                                    '   
                                    Dim lowestDHL As String = String.Empty
                                    ' The calculated member returns the unique name of the deepest
                                    ' level of the granularity hierarchy; LEVELS.COUNT - 1 is the
                                    ' zero-based index of that last level.
                                    Dim MDXcmd As String = "with member measures.showlowest as " & vbCrLf &
                                        gra & ".LEVELS(" & gra & ".LEVELS.COUNT - 1).UNIQUENAME" & vbCrLf &
                                        "select {measures.showlowest} on 0" & vbCrLf &
                                        "from [" & CubeName & "]" & vbCrLf
                                    cmd.CommandText = MDXcmd
                                    Dim Ccell As CellSet
                                    Ccell = cmd.ExecuteCellSet
                                    lowestDHL = Ccell.Cells(0).Value

                                    sMG.Granularity.Add(dhl, lowestDHL)

                                    ' When another group already stored a level for this dimension
                                    ' and the stored name does not contain the new one (a
                                    ' substring test), the level with more members wins. Example:
                                    ' the first group stores level A with count -7, and a second
                                    ' group reports level B. A is then counted (say 120 members),
                                    ' B returns 500 rows, and mDHLlevel ends with B and 500.
                                    If mDHLlevel.ContainsKey(dhl) Then
                                        If Not mDHLlevel(dhl).DHL.Contains(lowestDHL) Then
                                            If mDHLlevel(dhl).MembersCount = -7 Then
                                                cmd.CommandText = "Select {} on 0, " & mDHLlevel(dhl).DHL & ".Members On 1 From [" & CubeName & "]"
                                                Ccell = cmd.ExecuteCellSet
                                                mDHLlevel(dhl).MembersCount = Ccell.Axes(1).Positions.Count
                                            End If
                                            cmd.CommandText = "Select {} on 0, " & lowestDHL & ".Members On 1 From [" & CubeName & "]"
                                            Ccell = cmd.ExecuteCellSet
                                            If Ccell.Axes(1).Positions.Count > mDHLlevel(dhl).MembersCount Then
                                                mDHLlevel(dhl).DHL = lowestDHL
                                                mDHLlevel(dhl).MembersCount = Ccell.Axes(1).Positions.Count
                                            End If
                                        End If
                                    Else
                                        Dim mDHLl As New GranularityType
                                        mDHLl.DHL = lowestDHL
                                        mDHLl.MembersCount = -7
                                        mDHLlevel.Add(dhl, mDHLl)
                                    End If

                                End If
                            Next
                            mGroups.Add(mGroup, sMG)
                        End If
                    Next

                    ' The winning levels are listed in mDHLlevels, which later gives those levels
                    ' a high ranking when JoinHierarchies is set.
                    For Each mDHLl As GranularityType In mDHLlevel.Values
                        mDHLlevels.Add(mDHLl.DHL)
                    Next

                Catch ex As Exception
                    octScope = False
                End Try

                ' Write-enable flags are read for groups already collected; a failure is ignored
                ' and leaves those flags False.
                If octScope Then

                    Dim DSCHEMA_MEASUREGROUPS As DataSet
                    Try
                        DSCHEMA_MEASUREGROUPS = oStm.SessionDTB.oCon.NCAT.GetSchemaDataSet("MDSCHEMA_MEASUREGROUPS", DRESTRICTIONS, False)
                        For Each r As DataRow In DSCHEMA_MEASUREGROUPS.Tables(0).Rows
                            Dim mGroup As String = r("MEASUREGROUP_NAME")
                            If mGroups.ContainsKey(mGroup) Then
                                mGroups(mGroup).IsWriteEnabled = r("IS_WRITE_ENABLED")
                            End If
                        Next

                    Catch ex As Exception
                    End Try

                End If

            End If

            '  Load Cube Dimensions
            '
            Dim PlatoLst As New SortedDictionary(Of String, PlatoType)
            ' Progress percentage for the dimension phase. With member loading it climbs by 1 per
            ' dimension up to 20, and otherwise by 3 up to 70. This leaves room for the later
            ' phases, which jump to fixed values.
            Dim PercProgress As Single = 1
            If Not IsMyComputer Then ProgressGeneric(oStm, PercProgress, "Analyzing Cube Dimensions")
            For Each cDim As AdomdClient.Dimension In ThisCubeDef.Dimensions

                '  Measure ?
                '
                If cDim.Name.ToUpper = sDHLmeasures.DHLs(0).D.ToUpper Or cDim.UniqueName.ToUpper = sDHLmeasures.DHLs(0).D.ToUpper Then
                    sDHLmeasures.DHLs(0).D = cDim.Name
                    Continue For
                End If

                ' When IncludedDimensions is non-empty, analysis is limited to its keys, which are
                ' dimension names. Each value lists hierarchy captions and is checked per level
                ' further down.
                If Not IsNothing(ASRparams.IncludedDimensions) AndAlso ASRparams.IncludedDimensions.Count > 0 Then
                    If Not ASRparams.IncludedDimensions.ContainsKey(cDim.Name) Then Continue For
                End If

                If ASRparams.EntitiesMembersMerge Then
                    If PercProgress < 20 Then PercProgress += 1
                Else
                    If PercProgress < 70 Then PercProgress += 3
                End If

                If Not IsMyComputer Then ProgressGeneric(oStm, PercProgress, "Analyzing Dimension {" & cDim.Caption & "}")

                slog.CubeDimensions.Add(cDim.Caption)

                ' The dimension is registered in PlatoLst before its levels are checked. A
                ' dimension later dropped by the cut-off therefore stays in the list with levels
                ' whose EntityIdx is 0, which the relationship and protocol loops skip.
                Dim sCuedim As New PlatoType
                PlatoLst.Add(cDim.Name, sCuedim)

                sCuedim.DimLevels.Clear()
                sCuedim.DimName = cDim.Name

                Dim dquCubeDimension As DD_Group(Of Integer)
                ' With EntitiesDefsMerge, the entity group named like the dimension is reused
                ' (matched case-insensitively) or a new one is prepared. A new group joins
                ' BeXmlDDe.Groups when the first entity is created in it.
                If ASRparams.EntitiesDefsMerge Then
                    Dim dquFound As Boolean = False
                    For Each dqu As DD_Group(Of Integer) In oStm.oDtb.BeXmlDDe.Groups
                        If dqu.Description.ToUpper = cDim.Name.ToUpper Then
                            dquCubeDimension = dqu
                            dquFound = True
                            Exit For
                        End If
                    Next
                    If Not dquFound Then
                        dquCubeDimension = New DD_Group(Of Integer)
                        dquCubeDimension.Description = cDim.Name
                    End If
                End If

                '  Load Cube Hierarchies
                '
                Dim cubeNumberOfHierarchies As Integer = cDim.Hierarchies.Count
                ' Hierarchies are visited by zero-based index. HLs gets a per-hierarchy map keyed
                ' by level number, filled as levels pass the filters below.
                For h As Integer = 1 To cubeNumberOfHierarchies
                    If Not IsMyComputer Then ProgressGeneric(oStm, PercProgress, "Analyzing Dimension {" & cDim.Caption & "} h[" & cDim.Hierarchies(h - 1).UniqueName & "]")
                    sCuedim.HLs.Add(cDim.Hierarchies(h - 1).UniqueName, New SortedDictionary(Of Short, PlatoDimType))
                    Dim j2 As Short = cDim.Hierarchies(h - 1).Levels.Count
                    Dim j1 As Short
                    ' With more than one level, scanning starts at the second level and the first
                    ' is skipped. A single-level hierarchy keeps its one level, which the
                    ' LevelType test below still drops if it is of type All.
                    If j2 = 1 Then
                        j1 = 1
                    Else
                        j1 = 2
                    End If
                    '  Load Dimension Level (order DESC)
                    '
                    For i As Integer = j1 To j2

                        '  Discard System Level
                        '
                        If cDim.Hierarchies(h - 1).Levels(i - 1).LevelType = LevelTypeEnum.All Then Continue For

                        If Not IsMyComputer Then ProgressGeneric(oStm, PercProgress, "Analyzing Level [" & cDim.Hierarchies(h - 1).Levels(i - 1).UniqueName & "]")

                        '  discard not included dimension levels
                        '
                        If Not IsNothing(ASRparams.IncludedDimensions) AndAlso ASRparams.IncludedDimensions.Count > 0 Then
                            If ASRparams.IncludedDimensions.ContainsKey(cDim.Name) Then
                                If Not IsNothing(ASRparams.IncludedDimensions(cDim.Name)) AndAlso ASRparams.IncludedDimensions(cDim.Name).Count > 0 Then
                                    If Not ASRparams.IncludedDimensions(cDim.Name).Contains(cDim.Hierarchies(h - 1).Caption) Then Continue For
                                End If
                            End If
                        End If

                        ' Member count resolution: with UseMembersCount, an MDX Count(...,
                        ' IncludeEmpty) query is tried first, then GetMembers().Count, and
                        ' fUseMembersNR marks the count as exact. The metadata MemberCount is the
                        ' last resort and leaves the flag False, so the count is replaced by the
                        ' row count of the level query whenever that query runs.
                        Dim fUseMembersNR As Boolean = False
                        Dim levmNR As Integer
                        If UseMembersCount Then
                            '  SAP peformance check
                            '
                            Try
                                Dim command As String = "With Member [Measures].[membersNR] as 'count(" & cDim.Hierarchies(h - 1).Levels(i - 1).UniqueName & _
                                    ".members, IncludeEmpty )' Select { [Measures].[membersNR] } on 0 from [" & CubeName & "]"
                                Dim cmd As New AdomdCommand
                                cmd = oStm.SessionDTB.oCon.NCAT.CreateCommand
                                cmd.Connection = oStm.SessionDTB.oCon.NCAT
                                cmd.CommandText = command
                                Dim cs As CellSet
                                cs = cmd.ExecuteCellSet
                                levmNR = cs.Cells(0).Value
                                fUseMembersNR = True
                            Catch ex As Exception
                                If UseMembersCount Then
                                    Try
                                        levmNR = cDim.Hierarchies(h - 1).Levels(i - 1).GetMembers.Count
                                        fUseMembersNR = True
                                    Catch ex2 As Exception
                                        levmNR = cDim.Hierarchies(h - 1).Levels(i - 1).MemberCount
                                    End Try
                                Else
                                    levmNR = cDim.Hierarchies(h - 1).Levels(i - 1).MemberCount
                                End If
                            End Try
                        Else
                            levmNR = cDim.Hierarchies(h - 1).Levels(i - 1).MemberCount
                        End If

                        ' Levels reporting zero or fewer members are dropped here and do not
                        ' become entities.
                        If levmNR > 0 Then
                            Dim sCuelInv As New PlatoDimType
                            With sCuelInv
                                .DimName = cDim.Name
                                .DimUniqueName = cDim.UniqueName
                                .HierarchyName = cDim.Hierarchies(h - 1).Name
                                .Level = i
                                .IsBottomLevel = (i = j2)
                                .Caption = cDim.Hierarchies(h - 1).Levels(i - 1).Caption
                                .UniqueName = cDim.Hierarchies(h - 1).Levels(i - 1).UniqueName
                                .MembersCount = levmNR
                                .MembersCountOK = fUseMembersNR

                                Dim xForcedbase As Boolean = False
                                ' An existing entity matched by unique name counts as forced when
                                ' its dictionary row has vpos 1.
                                If DD_DICuni.ContainsKey(.UniqueName) Then
                                    If oStm.oDtb.DDe(oStm.oDtb.EntTbl(DD_DICuni(.UniqueName))).vpos = 1 Then
                                        xForcedbase = True
                                    End If
                                End If

                                ' MembersCount2 sets the ranking used by the sort below. An
                                ' existing entity with vpos 1 gets 10^15, and a level named in
                                ' ForcedBaseEntities (by upper-cased unique name or
                                ' DIM.HIERARCHY.CAPTION) gets 999999999999900. A granularity level
                                ' under JoinHierarchies gets 10^14, a bottom level gets its count
                                ' plus 10^10, and other levels keep their count. Example: a bottom
                                ' level with 300 members scores 10000000300 and outranks a middle
                                ' level with 5000.
                                If xForcedbase Then
                                    .MembersCount2 = 1000000000000000
                                ElseIf ASRparams.ForcedBaseEntities.Contains(.UniqueName.ToUpper) Then
                                    .MembersCount2 = 999999999999900
                                ElseIf ASRparams.ForcedBaseEntities.Contains((.DimName & "." & .HierarchyName & "." & .Caption).ToUpper) Then
                                    .MembersCount2 = 999999999999900
                                ElseIf JoinHierarchies AndAlso octScope <> Nothing AndAlso Not IsNothing(mDHLlevels) AndAlso mDHLlevels.Contains(.UniqueName) Then
                                    .MembersCount2 = 100000000000000
                                ElseIf i = j2 Then
                                    .MembersCount2 = levmNR + 10000000000
                                Else
                                    .MembersCount2 = levmNR
                                End If
                            End With
                            ' The same level object goes into the flat list and the per-hierarchy
                            ' map, so EntityIdx, Failed and LevMDXcmd set later are visible
                            ' through both.
                            sCuedim.DimLevels.Add(sCuelInv)
                            sCuedim.HLs(cDim.Hierarchies(h - 1).UniqueName).Add(i, sCuelInv)
                        End If

                    Next i
                Next

                ' Sort ascends on MembersCount2 and Reverse turns it into descending order, so the
                ' highest-ranked level comes first.
                sCuedim.DimLevels.Sort()
                sCuedim.DimLevels.Reverse()

                '  discarded not base-level dimensions
                '
                Dim mNr As Integer
                ' The base is the first level with members after the sort. Without
                ' JoinHierarchies, the bottom levels of the dimension's hierarchies are also
                ' listed in DimsLevBase, and mNr becomes the largest bottom-level count, which the
                ' cut-off test uses.
                sCuedim.DimLevBase = Nothing
                For Each p As PlatoDimType In sCuedim.DimLevels
                    If p.MembersCount > 0 Then
                        sCuedim.DimLevBase = p
                        mNr = p.MembersCount
                        If Not JoinHierarchies Then
                            Exit For
                        End If
                        sCuedim.DimsLevBase.Add(p.EntityIdx)
                        Exit For
                    End If
                Next
                If Not JoinHierarchies Then
                    For Each p As PlatoDimType In sCuedim.DimLevels
                        If p.IsBottomLevel Then
                            sCuedim.DimsLevBase.Add(p.EntityIdx)
                            mNr = Math.Max(mNr, p.MembersCount)
                        End If
                    Next
                End If

                If IsNothing(sCuedim.DimLevBase) Then Continue For
                ' A positive CutOffMembers drops the whole dimension when its reference count
                ' exceeds it; a cut-off of 100000 against a base with 250000 members skips the
                ' dimension.
                If ASRparams.CutOffMembers > 0 AndAlso mNr > ASRparams.CutOffMembers Then Continue For

                Dim MDXcmd As String = "Select {} on 0, " & sCuedim.DimLevBase.UniqueName & ".Members On 1 From [" & CubeName & "]"
                Dim cmd1 As New AdomdCommand
                cmd1 = oStm.SessionDTB.oCon.NCAT.CreateCommand
                cmd1.Connection = oStm.SessionDTB.oCon.NCAT

                For Each p As PlatoDimType In sCuedim.DimLevels

                    ' The same cut-off is also applied to each level on its own.
                    If p.MembersCount <= 0 Then Continue For
                    If ASRparams.CutOffMembers > 0 AndAlso p.MembersCount > ASRparams.CutOffMembers Then Continue For

                    If Not IsMyComputer Then ProgressGeneric(oStm, PercProgress, "Analyzing Dimension {" & cDim.Caption & "} / [Members=" & p.MembersCount.ToString & "]")
                    ' Column width: an existing entity's stored width comes first, then a fixed
                    ' CodeDescWidth. Otherwise both widths stay 0 and are measured from sampled
                    ' members below.
                    If DD_DICwco.ContainsKey(p.UniqueName) Then
                        p.CodeWidth = DD_DICwco(p.UniqueName)
                        p.DescWidth = DD_DICwco(p.UniqueName)
                    ElseIf CodeDescWidth > 0 Then
                        p.CodeWidth = CodeDescWidth
                        p.DescWidth = CodeDescWidth
                    End If

                    ' A level is read on its own when it is the base, shares the base's hierarchy,
                    ' or hierarchies are not joined. GoTo then skips the cross-join attempt and
                    ' goes straight to naming the entity.
                    If p Is sCuedim.DimLevBase Or p.HierarchyName = sCuedim.DimLevBase.HierarchyName Or Not JoinHierarchies Then
                        Try
                            p.LevMDXcmd = "Select {} on 0, " & p.UniqueName & ".Members On 1 From [" & CubeName & "]"
                            p.TwoFields = False
                            ' The member query runs only for a consistency check or when widths
                            ' must be measured; otherwise LevMDXcmd is just stored for the read
                            ' protocol. A count that is not exact is replaced by the row count of
                            ' the result.
                            If CheckConsistency Or p.CodeWidth = 0 Then
                                cmd1.CommandText = p.LevMDXcmd
                                Dim levcell As CellSet
                                levcell = cmd1.ExecuteCellSet
                                If Not p.MembersCountOK Then p.MembersCount = levcell.Axes(1).Positions.Count
                                If p.CodeWidth = 0 Then
                                    SetColDesWidth(p, levcell, MembersToSample, CodeDescWidthIncrement, 0)
                                End If
                            End If
                        Catch ex As Exception
                            gt &= sCuedim.DimName & "." & p.HierarchyName & "." & p.Caption & vbCrLf &
                                "---> " & p.LevMDXcmd & vbCrLf & vbCrLf
                            p.Failed = True
                            Continue For
                        End Try
                        GoTo NormalizeEntity
                    End If

                    Try
                        ' Other levels are read cross-joined with the base level, so each row
                        ' pairs a base member with a level member. TwoFields makes SetColDesWidth
                        ' measure member index 1, and makes the read protocol put the base code
                        ' and description first.
                        p.LevMDXcmd = "Select {} on 0, " & sCuedim.DimLevBase.UniqueName & ".Members * " & p.UniqueName & ".Members On 1 From [" & CubeName & "]"
                        p.TwoFields = True
                        If CheckConsistency Or p.CodeWidth = 0 Then
                            cmd1.CommandText = p.LevMDXcmd
                            Dim levcell As CellSet
                            levcell = cmd1.ExecuteCellSet
                            If Not p.MembersCountOK Then p.MembersCount = levcell.Axes(1).Positions.Count
                            If p.CodeWidth = 0 Then
                                SetColDesWidth(p, levcell, MembersToSample, CodeDescWidthIncrement, 1)
                            End If
                        End If
                    Catch ex As Exception
                        ' When the cross-join fails, the level falls back to a standalone query,
                        ' which is still reported in gt when it runs. If that query fails too, the
                        ' level is marked Failed and skips entity matching.
                        Try
                            p.LevMDXcmd = "Select {} on 0, " & p.UniqueName & ".Members On 1 From [" & CubeName & "]"
                            p.TwoFields = False
                            If CheckConsistency Or p.CodeWidth = 0 Then
                                cmd1.CommandText = p.LevMDXcmd
                                Dim levcell As CellSet
                                levcell = cmd1.ExecuteCellSet
                                If Not p.MembersCountOK Then p.MembersCount = levcell.Axes(1).Positions.Count
                                If p.CodeWidth = 0 Then
                                    SetColDesWidth(p, levcell, MembersToSample, CodeDescWidthIncrement, 0)
                                End If
                                gt &= sCuedim.DimName & "." & p.HierarchyName & "." & p.Caption & vbCrLf &
                                    "---> " & p.LevMDXcmd & vbCrLf & vbCrLf
                            End If
                        Catch ex1 As Exception
                            gt &= sCuedim.DimName & "." & p.HierarchyName & "." & p.Caption & vbCrLf &
                                "---> " & p.LevMDXcmd & vbCrLf & vbCrLf
                            p.Failed = True
                            Continue For
                        End Try
                    End Try

' The entity description is built from the names. Dimension, hierarchy and level all "Product"
' give "Product", and hierarchy and level "Color" give "Product.Color". Hierarchy "Category" with
' level "Brand" gives "Product.Category.Brand".
NormalizeEntity:
                    If p.HierarchyName = p.DimName And p.HierarchyName = p.Caption Then
                        p.EntityDes = p.Caption
                    ElseIf p.HierarchyName = p.Caption Then
                        p.EntityDes = sCuedim.DimName & "." & p.Caption
                    Else
                        p.EntityDes = sCuedim.DimName & "." & p.HierarchyName & "." & p.Caption
                    End If

                    ' An existing entity is matched by stored unique name first and by description
                    ' second; EntityIdx stays 0 when neither matches.
                    If DD_DICuni.ContainsKey(p.UniqueName) Then
                        p.EntityIdx = DD_DICuni(p.UniqueName)
                    ElseIf DD_DICcod.ContainsKey(p.EntityDes) Then
                        p.EntityIdx = DD_DICcod(p.EntityDes)
                    End If

                    ' For a matched entity under member loading, a capacity (dmx) below the member
                    ' count is raised to ten times the count and the entity row is rewritten.
                    ' Example: 1200 members against a dmx of 1000 gives 12000.
                    If p.EntityIdx <> 0 And ASRparams.EntitiesMembersMerge Then
                        Dim ent As Short = oStm.oDtb.EntTbl(p.EntityIdx)
                        If oStm.oDtb.DDe(ent).dmx < p.MembersCount Then
                            oStm.oDtb.DDe(ent).dmx = p.MembersCount * 10
                            BeMaintain_DDe(oStm, "edit", ent, 0)
                            DD_uref_unv_changed = True
                        End If

                    ElseIf ASRparams.EntitiesDefsMerge And p.EntityIdx = 0 Then
                        Dim mDD As TYPES_DB.DDeType
                        mDD.est = p.EntityDes
                        If CodeDescWidth = 0 Then
                            mDD.wco = Math.Max(p.CodeWidth, p.DescWidth) + 30
                        Else
                            If Math.Max(p.CodeWidth, p.DescWidth) > CodeDescWidth Then
                                mDD.wco = Math.Max(p.CodeWidth, p.DescWidth) + 40
                            Else
                                mDD.wco = Math.Max(p.CodeWidth, p.DescWidth)
                            End If
                        End If
                        mDD.wde = mDD.wco
                        mDD.dsp = 1
                        mDD.dmx = p.MembersCount * 10
                        mDD.srt = 2
                        mDD.BUniqueName = p.UniqueName
                        mDD.AllowUserView = 1
                        ' The new idx is also added to DD_DICcod, so a later level with the same
                        ' description matches it instead of creating the entity twice. The
                        ' dimension group is appended to BeXmlDDe.Groups on its first new entity.
                        p.EntityIdx = NetDatabase.DTBaddEntity(oStm, mDD)
                        DD_DICcod.Add(Trim(p.EntityDes), p.EntityIdx)
                        If Not oStm.oDtb.BeXmlDDe.Groups.Contains(dquCubeDimension) Then oStm.oDtb.BeXmlDDe.Groups.Add(dquCubeDimension)
                        dquCubeDimension.Items.Add(p.EntityIdx)
                        EntitiesDelta = True
                        DD_uref_unv_changed = True
                    End If
                Next
            Next

            ' Entity and group changes are written out once, after the dimension loop has
            ' finished.
            If DD_uref_unv_changed Then
                oStm.oDtb.BeXmlDDeSerialize()
            End If

            PercProgress += 2
            If Not IsMyComputer Then ProgressGeneric(oStm, PercProgress, "Loading Relationships")
            Dim Relationships_Delta As Boolean = False
            ' Relationships are created only when new entities appeared. A mapped level gets a
            ' "merge" relationship with the base as left side (idxl) and the level as member side
            ' (idxm). Skipped are levels outside the base hierarchy when hierarchies are not
            ' joined, and pairs already present in DDr.
            If EntitiesDelta Then
                '
                '   new entities' creation Log
                '
                sJob = New FederatorJobClass("Relationships Created")
                For Each pKey As PlatoType In PlatoLst.Values
                    For Each p As PlatoDimType In pKey.DimLevels
                        If p.Failed Then Continue For
                        If Not JoinHierarchies And p.HierarchyName <> pKey.DimLevBase.HierarchyName Then Continue For
                        If p Is pKey.DimLevBase Or p.EntityIdx <= 0 Then Continue For
                        '   parseRedo parameter (false = No Auto Create DD if unexistent)
                        Dim esiste As Boolean = False
                        For j As Integer = 1 To oStm.oDtb.DDrNr
                            If oStm.oDtb.DDr(j).idxl <> pKey.DimLevBase.EntityIdx Then Continue For
                            If oStm.oDtb.DDr(j).idxm <> p.EntityIdx Then Continue For
                            esiste = True
                            Exit For
                        Next
                        If Not esiste Then
                            sAct = New FederatorActionClass(oStm.oDtb.DDe(oStm.oDtb.EntTbl(pKey.DimLevBase.EntityIdx)).est & "*" & oStm.oDtb.DDe(oStm.oDtb.EntTbl(p.EntityIdx)).est)
                            BeMaintain_DDr(oStm, "merge", pKey.DimLevBase.EntityIdx, p.EntityIdx, 0, 0, False)
                            sAct.Close()
                            sJob.Actions.Add(sAct)
                            Relationships_Delta = True
                        End If
                    Next
                Next
                If sJob.Actions.Count > 0 Then
                    sJob.Close()
                    slog.Jobs.Add(sJob)
                End If

                '   norm-rollup new entities' creation Log
                '
                sJob = New FederatorJobClass("RollUp Relationships Created")
                For Each pKey As PlatoType In PlatoLst.Values
                    For Each HPK As String In pKey.HLs.Keys
                        For Each i As Integer In pKey.HLs(HPK).Keys
                            If Not pKey.HLs(HPK).Keys.Contains(i + 1) Then Exit For
                            Dim DimLevBase As PlatoDimType = pKey.HLs(HPK).Item(i)
                            If DimLevBase.Failed Then Continue For
                            Dim fFound As Boolean = False
                            Dim iii As Short = i
                            ' The While loop searches forward past failed levels, and Exit For
                            ' inside it leaves the level loop once the hierarchy runs out of
                            ' levels.
                            While Not fFound
                                iii += 1
                                If Not pKey.HLs(HPK).Keys.Contains(iii) Then Exit For
                                If Not pKey.HLs(HPK).Item(iii).Failed Then fFound = True
                            End While
                            If Not fFound Then Exit For
                            Dim DimLev As PlatoDimType = pKey.HLs(HPK).Item(iii)

                            '   parseRedo parameter (false = No Auto Create DD if unexistent)
                            Dim esiste As Boolean = False
                            If Not (DimLevBase.Failed Or DimLev.Failed) Then
                                For j As Integer = 1 To oStm.oDtb.DDrNr
                                    If oStm.oDtb.DDr(j).idxl <> DimLev.EntityIdx Then Continue For
                                    If oStm.oDtb.DDr(j).idxm <> DimLevBase.EntityIdx Then Continue For
                                    esiste = True
                                    Exit For
                                Next
                                If Not esiste Then
                                    sAct = New FederatorActionClass(oStm.oDtb.DDe(oStm.oDtb.EntTbl(DimLev.EntityIdx)).est & "*" & oStm.oDtb.DDe(oStm.oDtb.EntTbl(DimLevBase.EntityIdx)).est)
                                    ' Relationship Base (DimLevBase - DimLevBase.HierarchyName.<<Root>>) to RollUp (DimLev - DimLev.HierarchyName.<<CurrentParent>>)
                                    BeMaintain_DDr(oStm, "merge", DimLev.EntityIdx, DimLevBase.EntityIdx, 0, 0, False)
                                    sAct.Close()
                                    sJob.Actions.Add(sAct)
                                    Relationships_Delta = True
                                End If
                            End If
                        Next
                    Next
                Next
                If sJob.Actions.Count > 0 Then
                    sJob.Close()
                    slog.Jobs.Add(sJob)
                End If

                ' Relationship changes are serialized once, after both passes.
                If Relationships_Delta Then
                    oStm.oDtb.BeXmlDDrSerialize()
                End If
            End If

            PercProgress += 2
            If Not IsMyComputer Then ProgressGeneric(oStm, PercProgress, "Updating Dimension Trees")

            ' New read protocols are grouped under "Dimension Trees"; on runs that create nothing
            ' new, the same description is used to find that group again.
            Dim dquDimension_Trees As New DD_Group(Of Integer)
            dquDimension_Trees.Description = "Dimension Trees"
            Dim XProtocolIdxs As New List(Of Integer)

            '   Automap Dimension-levels as new ReadProtocol
            '
            If EntitiesDelta Or Relationships_Delta Then

                '   define new ReadProtocol and append to DQU 
                '
                For Each pKey As PlatoType In PlatoLst.Values
                    If Not IsNothing(pKey.DimLevBase) Then
                        For Each p As PlatoDimType In pKey.DimLevels
                            If p.EntityIdx <= 0 Then Continue For
                            Dim Pro As New ODBCDataReadProtocol
                            Pro.Title = p.EntityDes
                            Pro.Idx = 0
                            Pro.SqlManual = 0
                            Pro.SqlSelect = p.LevMDXcmd
                            Pro.SqlDateFormat = "YYYYMMDD"
                            Pro.ProtocolConnection.ConName = ASRparams.ConnectionName
                            If p.TwoFields Then
                                Dim RdF1 As New ODBCDataReadField
                                Pro.Fields.Add(RdF1)
                                RdF1.EntityIdx = pKey.DimLevBase.EntityIdx
                                RdF1.Type = DBManagerDataReaderFieldTypeEnum.Code
                                RdF1.Mode = DBManagerReadTypeEnum.Constant
                                RdF1.Sqlfield = pKey.DimLevBase.UniqueName
                                RdF1.SqlexpB = pKey.DimLevBase.UniqueName
                                RdF1.Sqltable = CubeName
                                RdF1.RdbTblLeft = 5
                                RdF1.RdbTblTop = 5

                                Dim RdF2 As New ODBCDataReadField
                                Pro.Fields.Add(RdF2)
                                RdF2.EntityIdx = pKey.DimLevBase.EntityIdx
                                RdF2.Type = DBManagerDataReaderFieldTypeEnum.Des
                                RdF2.Mode = DBManagerReadTypeEnum.Expression
                                RdF2.Sqlfield = pKey.DimLevBase.UniqueName
                                RdF2.SqlexpB = pKey.DimLevBase.UniqueName
                                RdF2.Sqltable = CubeName
                                RdF2.RdbTblLeft = 5
                                RdF2.RdbTblTop = 5
                            End If

                            Dim RdF As New ODBCDataReadField
                            Pro.Fields.Add(RdF)

                            RdF.EntityIdx = p.EntityIdx
                            RdF.Type = DBManagerDataReaderFieldTypeEnum.Code
                            RdF.Mode = DBManagerReadTypeEnum.Constant
                            RdF.Sqlfield = p.UniqueName
                            RdF.SqlexpB = p.UniqueName
                            RdF.Sqltable = CubeName
                            RdF.RdbTblLeft = 5
                            RdF.RdbTblTop = 5

                            Dim RdFd As New ODBCDataReadField
                            Pro.Fields.Add(RdFd)

                            RdFd.EntityIdx = p.EntityIdx
                            RdFd.Type = DBManagerDataReaderFieldTypeEnum.Des
                            RdFd.Mode = DBManagerReadTypeEnum.Expression
                            RdFd.Sqlfield = p.UniqueName
                            RdFd.SqlexpB = p.UniqueName
                            RdFd.Sqltable = CubeName
                            RdFd.RdbTblLeft = 5
                            RdFd.RdbTblTop = 5

                            Dim dEnt As Short = oStm.oDtb.EntTbl(p.EntityIdx)
                            If dEnt > 0 And oStm.oDtb.DDe(dEnt).AllowUserView Then
                                XProtocolIdxs.Add(DataReadParams.SetOdbcProtocol(oStm, Pro, Nothing, XProtocols, dquDimension_Trees))
                            End If
                        Next
                    End If
                Next
            Else

                ' Without new entities or relationships, member loading reuses the indexes already
                ' stored in the "Dimension Trees" group of the saved protocols.
                If ASRparams.EntitiesMembersMerge Then

                    If IsNothing(XProtocols) Then
                        XProtocols = DReadProtocols.LoadProtocols(oStm)
                    End If
                    For Each dqu As DD_Group(Of Integer) In XProtocols.GroupsOLEDB
                        If dqu.Description = dquDimension_Trees.Description Then
                            For Each idx As Integer In dqu.Items
                                XProtocolIdxs.Add(idx)
                            Next
                            Exit For
                        End If
                    Next
                End If
            End If

            '   before reading dimension members, save new dictionary items 
            '
            If EntitiesDelta Or Relationships_Delta Then
                ' The dictionary is reset and entities reopened before members are read, so the
                ' entities and relationships created above exist for the reader.
                BEng_DD.DD_Reset(oStm, False, False, True, False, False, Nothing)
                BDB_SessionOpenENT(oStm)
            End If

            If ASRparams.EntitiesMembersMerge Then
                PercProgress = 25
                If Not IsMyComputer Then ProgressGeneric(oStm, PercProgress, "Reading Dimension Members")
            Else
                PercProgress = 75
                If Not IsMyComputer Then ProgressGeneric(oStm, PercProgress, "Dimensions Analysis Completed")
            End If

            ' Member loading spreads progress from 25 to 70 across the protocols. iProtNr is
            ' declared inside the loop without an initializer, and VB keeps such a local across
            ' iterations, so it counts 1, 2, 3. With 4 protocols, the third reports 25 + 45 × 0.75
            ' = 58.75.
            Dim XProtocolsNr As Short = XProtocolIdxs.Count
            If ASRparams.EntitiesMembersMerge Then
                sJob = New FederatorJobClass("Dimension Members Loaded")
                For Each XProtocolIdx As Integer In XProtocolIdxs
                    Dim iProtNr As Short
                    iProtNr += 1
                    PercProgress = 25 + (45 * (iProtNr / XProtocolsNr))
                    Dim sAct1 As FederatorActionClass = Nothing
                    For Each Record As DReadProtocol In XProtocols.Records
                        ' Saved protocol records carry the returned index plus 10000 in prot, so
                        ' the match adds that offset. A protocol with no record is skipped without
                        ' logging.
                        If Record.prot = XProtocolIdx + 10000 Then
                            If Not IsMyComputer Then ProgressGeneric(oStm, PercProgress, "Reading Dimension Members {" & Record.TITLE & "}")
                            sAct1 = New FederatorActionClass(Record.TITLE)
                            Exit For
                        End If
                    Next
                    If IsNothing(sAct1) Then Continue For
                    Try
                        ' ReadDo receives the same offset index. A read error is added to gt, and
                        ' the action is still closed and logged, so one failing level does not
                        ' stop the others.
                        FRX_00.ReadDo(oStm, XProtocolIdx + 10000, "100", "", False, False, 0)
                    Catch ex As Exception
                        gt &= "Error While Reading Dimension Members {" & sAct1.Action & "}" & vbCrLf & "  " & ex.Message & vbCrLf
                    End Try
                    sAct1.Close()
                    sJob.Actions.Add(sAct1)
                Next
                If sJob.Actions.Count > 0 Then
                    sJob.Close()
                    slog.Jobs.Add(sJob)
                End If

                '   NewMember Boolean Column : N.A.
                '   Set new code in dictionary : N.A.
                '   WRITE code in dictionary : N.A.

                '  _______________________________
                '       A t t e n z i o n e !                       
                '   vuol dire che sotto i dati sono stati modificati !!!
                '
                If oStm.SessionDTB.oCon.NCAT.State = ConnectionState.Closed Then
                    ' The cube connection is reopened when it is found closed after the member
                    ' reads, because the rollup queries below run on it.
                    RdbCONNECT_NCON(oStm, ASRparams.ConnectionName)
                End If

                '
                '   rollup normalization
                '
                If RollUpHierarchies Then
                    ' Rollup normalization reads parent links from the cube. It looks at
                    ' consecutive levels i and i+1 that have a relationship with i+1 as left side
                    ' and i as member side. The child level's command is run, and each child's
                    ' parent code is written into that relationship slot. The walk stops at the
                    ' first gap in level numbers and handles the first matching relationship per
                    ' pair.
                    sJob = New FederatorJobClass("RollUp Members Loaded")
                    Dim cmd As New AdomdCommand
                    cmd = oStm.SessionDTB.oCon.NCAT.CreateCommand
                    cmd.Connection = oStm.SessionDTB.oCon.NCAT
                    Dim E_RModel As New Dictionary(Of Integer, Integer)
                    PercProgress = 70
                    For Each pKey As PlatoType In PlatoLst.Values
                        For Each HPK As String In pKey.HLs.Keys
                            For Each i As Integer In pKey.HLs(HPK).Keys
                                If Not pKey.HLs(HPK).Keys.Contains(i + 1) Then Exit For
                                Dim HKey As PlatoDimType = pKey.HLs(HPK)(i)
                                Dim HKey1 As PlatoDimType = pKey.HLs(HPK)(i + 1)
                                For j As Integer = 1 To oStm.oDtb.DDrNr
                                    If oStm.oDtb.DDr(j).idxl <> HKey1.EntityIdx Then Continue For
                                    If oStm.oDtb.DDr(j).idxm <> HKey.EntityIdx Then Continue For
                                    Dim XEntXTbl1 As Short = oStm.oDtb.EntTbl(HKey1.EntityIdx)
                                    Dim XEntXTbl2 As Short = oStm.oDtb.EntTbl(HKey.EntityIdx)
                                    ' Both entity tables are switched to code order so BCodSeekIdx
                                    ' can find members by code; ENTindex is called on both after
                                    ' the scan.
                                    oStm.SessionDTB.oEnt(XEntXTbl1).Index = TYPES_DB.ENTindexEnum.cod
                                    oStm.SessionDTB.oEnt(XEntXTbl2).Index = TYPES_DB.ENTindexEnum.cod
                                    cmd.CommandText = HKey1.LevMDXcmd
                                    ' CShort(True) is -1 in VB, so levchild is 1 for cross-joined
                                    ' rows, where the level member follows the base member, and 0
                                    ' for standalone rows.
                                    Dim levchild As Short = -CShort(HKey1.TwoFields)
                                    If PercProgress < 80 Then PercProgress += 1
                                    If Not IsMyComputer Then ProgressGeneric(oStm, PercProgress, "RollUp Members {" & oStm.oDtb.DDe(XEntXTbl1).est & " * " & oStm.oDtb.DDe(XEntXTbl2).est & "}")
                                    Dim Ccell As CellSet
                                    Ccell = cmd.ExecuteCellSet
                                    sAct = New FederatorActionClass(oStm.oDtb.DDe(XEntXTbl1).est & " * " & oStm.oDtb.DDe(XEntXTbl2).est)
                                    sJob.Actions.Add(sAct)

                                    ' E_RModel records child entity to parent entity for the
                                    ' normalization passes below.
                                    E_RModel.Add(HKey1.EntityIdx, HKey.EntityIdx)

                                    For Each pos As Position In Ccell.Axes(1).Positions
                                        ' Each row's child and parent unique names are shortened
                                        ' with GetShortCOD and sought. The relation value is
                                        ' written only when both codes exist and the stored value
                                        ' differs, so unchanged links cause no writes.
                                        oStm.oDtb.ENT(XEntXTbl1).BCodSeekIdx(oStm, GetShortCOD(oStm.oDtb, pos.Members(levchild).UniqueName), 0)
                                        If Not oStm.SessionDTB.oEnt(XEntXTbl1).NoMatch Then
                                            Dim XEntIdx1 As Integer = oStm.SessionDTB.oEnt(XEntXTbl1).Sidx
                                            oStm.oDtb.ENT(XEntXTbl2).BCodSeekIdx(oStm, GetShortCOD(oStm.oDtb, pos.Members(levchild).Parent.UniqueName), 0)
                                            If Not oStm.SessionDTB.oEnt(XEntXTbl2).NoMatch Then
                                                Dim XEntIdx2 As Integer = oStm.SessionDTB.oEnt(XEntXTbl2).Sidx
                                                If XEntIdx2 <> oStm.oDtb.ENT(XEntXTbl1).B_RelMoreGet(oStm, oStm.oDtb.DDr(j).offs) Then
                                                    oStm.oDtb.ENT(XEntXTbl1).B_RelMoreSet(oStm, oStm.oDtb.DDr(j).offs, XEntIdx2)
                                                End If
                                            End If
                                        End If
                                    Next
                                    sAct.Close()
                                    ENTindex(oStm, XEntXTbl1)
                                    ENTindex(oStm, XEntXTbl2)
                                    Exit For
                                Next
                            Next
                        Next
                    Next
                    If sJob.Actions.Count > 0 Then
                        sJob.Close()
                        slog.Jobs.Add(sJob)
                    End If

                    ' Normalization runs two passes over the E_RModel pairs, handing table
                    ' positions (EntTbl) rather than idx values to BDB_RelNorDo. The first pass
                    ' pairs relationships whose member side is the child entity with another
                    ' relationship from child to parent. The second pairs the child-to-parent
                    ' relationship with other relationships whose left side is the parent.
                    If E_RModel.Count > 0 Then
                        sJob = New FederatorJobClass("E/R Normalize")

                        '   Create E/R Model (from Rollup-Member to Child-Member) --> Dictionary (1 to 1 Normalize)
                        '
                        For Each iei1 As Integer In E_RModel.Keys
                            Dim iei2 As Integer = E_RModel.Item(iei1)
                            Dim p_RollUp As Short = oStm.oDtb.DDrNr
                            For pArt As Short = 1 To p_RollUp
                                If oStm.oDtb.DDr(pArt).idxm <> iei1 Then Continue For

                                '   Found RollUp Table (from Rollup-Member to Child-Member)
                                '

                                '   Norm pART and art2 tables
                                '
                                Dim p_RollUpNr As Short = oStm.oDtb.DDrNr
                                For pArt2 As Short = 1 To p_RollUpNr
                                    If pArt = pArt2 Then Continue For
                                    If oStm.oDtb.DDr(pArt2).idxl <> iei1 Then Continue For
                                    If oStm.oDtb.DDr(pArt2).idxm <> iei2 Then Continue For
                                    Dim XEntDLidx As Integer = oStm.oDtb.EntTbl(oStm.oDtb.DDr(pArt).idxl)
                                    Dim XEntRMidx As Integer = oStm.oDtb.EntTbl(iei2)
                                    Dim XEnt1Midx As Integer = oStm.oDtb.EntTbl(iei1)
                                    sAct = New FederatorActionClass(oStm.oDtb.DDe(XEntDLidx).est & " / " & oStm.oDtb.DDe(XEntRMidx).est)
                                    BDB_RelNorDo(oStm, XEntDLidx, XEntRMidx, XEnt1Midx)
                                    sAct.Close()
                                    sJob.Actions.Add(sAct)
                                Next
                            Next

                        Next

                        '   Create E/R Model (from Rollup-Member to Child-Member) --> Dictionary (1D to 3 Child Norm.)
                        '
                        For Each iei1 As Integer In E_RModel.Keys
                            Dim iei2 As Integer = E_RModel.Item(iei1)
                            For m As Short = 1 To oStm.oDtb.DDrNr
                                If oStm.oDtb.DDr(m).idxl <> iei1 Then Continue For
                                If oStm.oDtb.DDr(m).idxm <> iei2 Then Continue For
                                For m2 As Short = 1 To oStm.oDtb.DDrNr
                                    If m = m2 Then Continue For
                                    If oStm.oDtb.DDr(m2).idxl <> iei2 Then Continue For
                                    Dim XEntDLidx As Integer = oStm.oDtb.EntTbl(iei1)
                                    Dim XEntRMidx As Integer = oStm.oDtb.EntTbl(oStm.oDtb.DDr(m2).idxl)
                                    Dim XEnt1Midx As Integer = oStm.oDtb.EntTbl(iei2)
                                    sAct = New FederatorActionClass(oStm.oDtb.DDe(XEntDLidx).est & " / " & oStm.oDtb.DDe(XEntRMidx).est)
                                    BDB_RelNorDo(oStm, XEntDLidx, XEntRMidx, XEnt1Midx)
                                    sAct.Close()
                                    sJob.Actions.Add(sAct)
                                Next
                            Next
                        Next
                        If sJob.Actions.Count > 0 Then
                            sJob.Close()
                            slog.Jobs.Add(sJob)
                        End If
                    End If
                End If

                ' Entity changes booked during loading are flushed at database and session level
                ' before measures are analysed.
                If oStm.oDtb.ENT5bookedDTB.Count > 0 Then oStm.oDtb.ENT5bookedSaveDTB(True)
                If oStm.ENT5bookedSTM.Count > 0 Then oStm.ENT5bookedSaveSTM(oStm, True)
            End If

            PercProgress = 80
            If Not IsMyComputer Then ProgressGeneric(oStm, 80, "Analyzing Measures")

            '  MeasureFilters in MDX Format
            '  get Measures
            '
            If oStm.SessionDTB.oCon.NCAT.State = ConnectionState.Closed Then
                ' The cube connection is checked again because the measure queries below need it
                ' open.
                RdbCONNECT_NCON(oStm, ASRparams.ConnectionName)
            End If

            If ASRparams.CubesDefsMerge Then

                Dim cMeasures As New List(Of PlatoDimType)
                Dim DelImeasures As New List(Of Integer)

                '   add all unlinked entity dimensions and remove linked
                '
                Dim oil As Integer = oStm.oDtb.DDrNr
                ' cMeasures collects mapped levels that are not the member side of any
                ' relationship in DDr; these stand in as measure dimensions when no granularity
                ' level matches.
                For DeI As Integer = 1 To oil
                    DelImeasures.Add(oStm.oDtb.DDr(DeI).idxm)
                Next

                For Each DDsKey As PlatoType In PlatoLst.Values
                    For Each p As PlatoDimType In DDsKey.DimLevels
                        If p.EntityIdx > 0 And Not DelImeasures.Contains(p.EntityIdx) Then
                            cMeasures.Add(p)
                        End If
                    Next
                Next

                Dim cMembers As New List(Of MeasureType)
                If ASRparams.CubesDefsMerge Then
                    Dim cDim As AdomdClient.Dimension = ThisCubeDef.Dimensions(sDHLmeasures.DHLs(0).D)
                    Dim cubeNumberOfHierarchies As Integer = cDim.Hierarchies.Count
                    For h As Integer = 1 To cubeNumberOfHierarchies

                        ' An empty H accepts the hierarchies of the Measures dimension without
                        ' filtering; otherwise a hierarchy is kept when its upper-cased name or
                        ' unique name equals H. Levels are filtered the same way by L below.
                        If String.IsNullOrEmpty(sDHLmeasures.DHLs(0).H) OrElse Not (cDim.Hierarchies.Item(h - 1).Name.ToUpper <> sDHLmeasures.DHLs(0).H And cDim.Hierarchies.Item(h - 1).UniqueName.ToUpper <> sDHLmeasures.DHLs(0).H) Then

                            Dim LevelsCount As Short = cDim.Hierarchies(h - 1).Levels.Count
                            Dim j1 As Short
                            If LevelsCount = 1 Then
                                j1 = 1
                            Else
                                j1 = 2
                            End If
                            For i As Integer = j1 To LevelsCount

                                If cDim.Hierarchies(h - 1).Levels(i - 1).LevelType = LevelTypeEnum.All Then Continue For

                                If String.IsNullOrEmpty(sDHLmeasures.DHLs(0).L) OrElse Not (cDim.Hierarchies.Item(h - 1).Levels(i - 1).Name.ToUpper <> sDHLmeasures.DHLs(0).L And cDim.Hierarchies.Item(h - 1).Levels(i - 1).UniqueName.ToUpper <> sDHLmeasures.DHLs(0).L) Then

                                    ' Members are fetched one at a time with GetMembers(index, 1),
                                    ' twice per member (caption, then unique name). CR and LF are
                                    ' replaced by spaces so captions stay on one line.
                                    Dim levNR As Short = cDim.Hierarchies(h - 1).Levels(i - 1).GetMembers.Count

                                    For L As Integer = 1 To levNR
                                        Dim sMis As New MeasureType
                                        Dim sName As String = cDim.Hierarchies(h - 1).Levels(i - 1).GetMembers(L - 1, 1)(0).Caption
                                        sName = Replace(sName, vbCrLf, " ")
                                        sName = Replace(sName, vbCr, " ")
                                        sName = Replace(sName, vbLf, " ")
                                        sMis.Caption = sName
                                        sMis.UniqueName = cDim.Hierarchies(h - 1).Levels(i - 1).GetMembers(L - 1, 1)(0).UniqueName
                                        If octScope Then
                                            ' The measure group is read from the MEASUREGROUP_NAME
                                            ' property of the CubeDef measure named by the
                                            ' caption.
                                            sMis.MeasureGroup = ThisCubeDef.Measures(sMis.Caption).Properties("MEASUREGROUP_NAME").Value
                                        End If
                                        cMembers.Add(sMis)
                                    Next

                                End If
                            Next

                        End If
                    Next
                End If

                Dim XrmSetMEAS As DD_Group(Of Integer)
                Dim XrmSetMEASidx As Short
                ' Without octScope, one group named "<cube> Measures" holds the new measure cubes.
                ' An existing group with that description is reused and its index remembered.
                If Not octScope Then

                    '   define new Cube (GrOuP) and append to Measures
                    '
                    Dim XrmSetName As String = CubeName & " Measures"
                    For iu As Integer = 0 To oStm.oDtb.BeXmlDDv.Groups.Count - 1
                        If oStm.oDtb.BeXmlDDv.Groups.Item(iu).Description = XrmSetName Then
                            XrmSetMEAS = oStm.oDtb.BeXmlDDv.Groups(iu)
                            XrmSetMEASidx = iu
                            Exit For
                        End If
                    Next
                    If IsNothing(XrmSetMEAS) Then
                        XrmSetMEAS = New DD_Group(Of Integer)
                        XrmSetMEAS.Description = XrmSetName
                        oStm.oDtb.BeXmlDDv.Groups.Add(XrmSetMEAS)
                        XrmSetMEASidx = oStm.oDtb.BeXmlDDv.Groups.IndexOf(XrmSetMEAS)
                    End If
                End If

                '   Define new Cube (Table) and append to GrOuP
                '
                Dim tbl As Integer = oStm.oDtb.BeXmlHDR.IdxDDv
                sJob = New FederatorJobClass("Measures")
                For Each met As MeasureType In cMembers
                    If PercProgress < 100 Then
                        PercProgress += 0.5
                    End If
                    If Not IsMyComputer Then ProgressGeneric(oStm, PercProgress, "Analyzing Measure {" & met.Caption & "}")
                    sAct = New FederatorActionClass(met.Caption)
                    sJob.Actions.Add(sAct)

                    NewItem += 1
                    Dim rmIdx As Integer = 0
                    Dim ThisCube As Cube
                    ' An existing measure is recognised by its cube unique name first and by
                    ' caption second; rmIdx 0 means a new cube is needed.
                    If DD_DICvru.ContainsKey(met.UniqueName) Then
                        rmIdx = DD_DICvru(met.UniqueName)
                    ElseIf DD_DICvrb.ContainsKey(met.Caption) Then
                        rmIdx = DD_DICvrb(met.Caption)
                    End If

                    ' New measure cubes start as numeric templates. Under octScope they go into a
                    ' group named "<cube> <measure group>", created on first use; otherwise they
                    ' join the cube-wide group.
                    If ASRparams.CubesDefsMerge And rmIdx = 0 Then

                        '   Create Template Cube_Table

                        tbl += 1
                        ThisCube = New Cube
                        With ThisCube
                            .Extended = met.Caption
                            .Idx = tbl
                            .DataType = DataTypeEnum.Num
                        End With

                        If octScope Then
                            Dim XrmSet_MEAS As DD_Group(Of Integer) = Nothing
                            Dim XrmSetName As String = CubeName & " " & met.MeasureGroup
                            For iu As Integer = 0 To oStm.oDtb.BeXmlDDv.Groups.Count - 1
                                If oStm.oDtb.BeXmlDDv.Groups.Item(iu).Description = XrmSetName Then
                                    XrmSet_MEAS = oStm.oDtb.BeXmlDDv.Groups(iu)
                                    Exit For
                                End If
                            Next
                            If IsNothing(XrmSet_MEAS) Then
                                XrmSet_MEAS = New DD_Group(Of Integer)
                                XrmSet_MEAS.Description = XrmSetName
                                oStm.oDtb.BeXmlDDv.Groups.Add(XrmSet_MEAS)
                            End If
                            If Not XrmSet_MEAS.Items.Contains(ThisCube.Idx) Then XrmSet_MEAS.Items.Add(ThisCube.Idx)

                        Else
                            If Not oStm.oDtb.BeXmlDDv.Groups.Item(XrmSetMEASidx).Items.Contains(ThisCube.Idx) Then oStm.oDtb.BeXmlDDv.Groups.Item(XrmSetMEASidx).Items.Add(ThisCube.Idx)
                        End If

                    ElseIf ASRparams.CubesDefsMerge Then

                        ' Measure Already Defined : retrieve from XML
                        '
                        For Each c As Cube In oStm.oDtb.DD.Cubes
                            ' For an existing measure, the cube object is taken from
                            ' oStm.oDtb.DD.Cubes by idx, and the GoTo just leaves the search loop.
                            If c.Idx = rmIdx Then
                                ThisCube = c
                                GoTo XMLCubeTableReady
                            End If
                        Next

                    End If

XMLCubeTableReady:

                    ' Dimensions are picked per granularity dimension of the measure's group:
                    ' mapped levels whose unique name equals the lowest granularity level are
                    ' taken. MGrKey is the bracketed dimension unique name and is compared with
                    ' "[" & DimName & "]". Example: key "[Date]" with granularity
                    ' "[Date].[Calendar].[Day]" takes the level with that unique name.
                    Dim EntsList2 As New List(Of PlatoDimType)

                    If octScope Then

                        Dim MGroup As String = met.MeasureGroup
                        For Each MGrKey As String In mGroups(MGroup).Granularity.Keys

                            '  Mesure - DHL
                            '
                            Dim DHL As String = mGroups(MGroup).Granularity(MGrKey)
                            Dim OctResult As Boolean = False

                            For Each DDsKey As PlatoType In PlatoLst.Values

                                '  Mesure - Dimension
                                '
                                If "[" & DDsKey.DimName & "]" = MGrKey Then
                                    For Each p As PlatoDimType In DDsKey.DimLevels
                                        If p.EntityIdx > 0 AndAlso p.UniqueName = DHL Then
                                            OctResult = True
                                            EntsList2.Add(p)
                                        End If
                                    Next
                                End If
                            Next

                            ' When no level matched, or hierarchies are not joined, the unlinked
                            ' levels of that dimension from cMeasures are added, without
                            ' duplicates.
                            If Not OctResult Or Not JoinHierarchies Then
                                For Each cMe As PlatoDimType In cMeasures
                                    If MGrKey = cMe.DimUniqueName Then
                                        If Not EntsList2.Contains(cMe) Then EntsList2.Add(cMe)
                                    End If
                                Next
                            End If
                        Next

                        If EntsList2.Count > 0 Then
                            ' MdxSCHEMAfromASmeasure returns True when it added a new version,
                            ' which is then defined with BDB_VrbDfn and the measure group's write
                            ' flag; an unnamed cube gets Idx -1 first. When an existing version
                            ' with the same dimensions makes it return False, the cube is
                            ' redefined only if its group is write-enabled and the cube lacks
                            ' write enabling.
                            If MdxSCHEMAfromASmeasure(oStm, ThisCube, met, ASRparams, EntsList2, XProtocols, rmIdx > 0) Then
                                If ThisCube.Name = String.Empty Then ThisCube.Idx = -1
                                ThisCube.Idx = BDB_VrbDfn(oStm, ThisCube, Nothing, True, mGroups(met.MeasureGroup).IsWriteEnabled, met.UniqueName, CubeName, True, 0, "", 0)
                                DD_cube_database_changed = True
                            Else
                                If mGroups(met.MeasureGroup).IsWriteEnabled AndAlso DD_DICvru.ContainsKey(met.UniqueName) AndAlso ThisCube.Name <> String.Empty And ThisCube.Idx > 0 Then
                                    If Not ThisCube.IsRubberCubeWriteEnabled Then
                                        ThisCube.Idx = BDB_VrbDfn(oStm, ThisCube, Nothing, True, mGroups(met.MeasureGroup).IsWriteEnabled, met.UniqueName, CubeName, True, 0, "", 0)
                                        DD_cube_database_changed = True
                                    End If
                                End If
                            End If
                        End If
                    Else

                        ' add all unlinked entity dimensions
                        '
                        For Each cMe As PlatoDimType In cMeasures
                            ' Without measure groups, the unlinked levels become the measure's
                            ' dimensions, and write enabling is passed as False.
                            EntsList2.Add(cMe)
                        Next

                        '   add all base DHL
                        '
                        If EntsList2.Count > 0 Then
                            If MdxSCHEMAfromASmeasure(oStm, ThisCube, met, ASRparams, EntsList2, XProtocols, rmIdx > 0) Then
                                If ThisCube.Name = String.Empty Then ThisCube.Idx = -1
                                ThisCube.Idx = BDB_VrbDfn(oStm, ThisCube, Nothing, True, False, met.UniqueName, CubeName, True, 0, "", 0)
                                DD_cube_database_changed = True
                            End If
                        End If
                    End If
                    sAct.Close()
                Next
                If sJob.Actions.Count > 0 Then
                    sJob.Close()
                    slog.Jobs.Add(sJob)
                End If

            End If

            ' The dictionary is reset once if entities, relationships or cubes changed.
            If DD_uref_unv_changed Or DD_cube_database_changed Then BEng_DD.DD_Reset(oStm, True, False, False, True, True, Nothing)
            PercProgress = 100
            If Not IsMyComputer Then ProgressGeneric(oStm, PercProgress, "Cube Successfully Mapped")
            ' The collected warnings go to the user message queue and into the federator log,
            ' which is then closed and saved.
            If Not String.IsNullOrEmpty(gt) Then
                oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, "WARNING! discarded Entities / Failed MDX queries:" & vbCrLf & vbCrLf & gt & "----------------")
                slog.Warnings = "Discarded Entities / Failed MDX queries:" & vbCrLf & gt
            End If
            slog.Close()
            slog.SaveLog(oStm.oDtb)
            bRes = True
        End If
        Return bRes

    End Function

    ''' <summary>
    ''' Adds a version to a measure cube unless an existing version already has the same dimensions.
    ''' A DDv row with the cube's idx matches when its dimension count equals the list size capped
    ''' at 32 and the listed entities are found among its dimensions; a match returns False and
    ''' changes nothing. Otherwise the method builds a protocol whose MDX puts one dimension level
    ''' on each axis and the measure on the last. It registers that protocol and adds version 1 to
    ''' the cube, clearing earlier versions first when AlreadyDefined is set.
    ''' </summary>
    Private Function MdxSCHEMAfromASmeasure(ByVal oStm As oStmType _
        , ByRef ThisCube As Cube _
        , ByVal ThisMeasure As MeasureType _
        , ByVal ASRparams As ASRparamsClass _
        , ByVal EntsList2 As List(Of PlatoDimType) _
        , ByRef ReadXML As DReadProtocols _
        , ByVal AlreadyDefined As Boolean _
        ) As Boolean

        Dim bRes As Boolean = True
        Dim CubeName As String = ASRparams.CubeName
        Dim iVers As Integer = 0
        Dim iProtXml As Integer
        For i As Integer = 1 To oStm.oDtb.DDvNr
            If oStm.oDtb.DDv(i).idx <> ThisCube.Idx Then Continue For
            iProtXml = oStm.oDtb.DDv(i).prot
            If oStm.oDtb.DDv(i).Dims.nrd <> Math.Min(32, EntsList2.Count) Then Continue For
            Dim CntOK As Short = 0
            '   Check Vers-Dims against EntsList2
            '
            For Each p As PlatoDimType In EntsList2
                For j As Integer = 1 To oStm.oDtb.DDv(i).Dims.nrd
                    If oStm.oDtb.DDv(i).Dims.dms(j) = p.EntityIdx Then
                        CntOK += 1
                        Exit For
                    End If
                Next
            Next
            ' Example: a list of 3 levels matches a row with nrd 3 only when CntOK reaches 3, one
            ' hit per list entry.
            If CntOK <> Math.Min(32, EntsList2.Count) Then Continue For
            iVers = oStm.oDtb.DDv(i).ver
            Exit For
        Next
        If iVers = 0 Then
            iVers = 1
        Else
            bRes = False
            GoTo XMLCubeTableReady
        End If

        Dim CubeVers As New CubeVersion
        Dim XFatherProto As New ROLAPDataReadProtocol
        With XFatherProto
            .Title = ThisCube.Extended
            ' A cube that already had a protocol passes its number as -iProtXml - 10000, so
            ' protocol 7 gives -10007; a new cube passes 0.
            If iProtXml = 0 Then
                .Idx = 0
            Else
                .Idx = -iProtXml - 10000
            End If

            .SqlManual = 0
            .SqlDateFormat = "YYYYMMDD"
            .ProtocolConnection.ConName = ASRparams.ConnectionName
        End With

        '   measures work only with DHL
        '
        Dim SqlCommand As String = "SELECT Non Empty "
        ' Example: two levels and measure X produce "SELECT Non Empty [A].[L].Members On 0,
        ' [B].[M].Members On 1,  {[Measures].[X]} On 2 FROM [Cube]"; the trailing ", " is cut
        ' before FROM is appended.
        Dim nFields As Short
        For Each cDim As PlatoDimType In EntsList2
            Dim iDim As New BoardSharedStructures.Dimension
            iDim.EntityIdx = cDim.EntityIdx
            nFields += 1
            iDim.IsSparse = False
            CubeVers.VersionNumber = iVers
            CubeVers.Dimensions.Add(iDim)
            ' The axis number is the zero-based position in EntsList2, so the protocol fields and
            ' the query axes stay in the same order.
            SqlCommand &= cDim.UniqueName & ".Members On " & (nFields - 1).ToString & ", "
            Dim field1 As New ROLAPDataReadField
            XFatherProto.Fields.Add(field1)
            field1.EntityIdx = cDim.EntityIdx
            field1.Type = DBManagerDataReaderFieldTypeEnum.Code
            field1.Mode = DBManagerReadTypeEnum.Table
            field1.Sqlfield = cDim.UniqueName
            field1.SqlexpB = cDim.UniqueName
            field1.Sqltable = CubeName
            field1.RdbTblLeft = 5
            field1.RdbTblTop = 5
        Next

        Dim RdF As New ROLAPDataReadField
        XFatherProto.Fields.Add(RdF)
        RdF.HyperCubeIdx = ThisCube.Idx
        RdF.Type = DBManagerDataReaderFieldTypeEnum.Val
        RdF.Mode = DBManagerReadTypeEnum.Table
        RdF.Sqlfield = ThisMeasure.UniqueName
        RdF.SqlexpB = ThisMeasure.UniqueName
        RdF.Sqltable = CubeName
        RdF.RdbTblLeft = 5
        RdF.RdbTblTop = 5

        SqlCommand &= " {" & ThisMeasure.UniqueName & "} On " & nFields.ToString & ", "
        SqlCommand = Left(SqlCommand, Len(SqlCommand) - 2) & " FROM [" & CubeName & "]"
        XFatherProto.SqlSelect = SqlCommand

        ' The protocol index returned by SetOdbcProtocol ties the new version to its reader.
        CubeVers.ProtocolIdx = DataReadParams.SetOdbcProtocol(oStm, XFatherProto, Nothing, ReadXML, Nothing)

        If AlreadyDefined Then ThisCube.Version.Clear()
        ThisCube.Version.Add(CubeVers)
XMLCubeTableReady:

        Return bRes
    End Function

#End Region

    ''' <summary>
    ''' Entry point for cube mapping: it clears the shared DtbStr, opens the named connection and
    ''' runs MdxSCHEMAfromAS. A failed connect sets DtbStr to a value starting with "KO", stores a
    ''' fixed code and the connection message on oStm, and returns False. Other errors are rethrown
    ''' as BoardServerException. The Finally block releases reader state without committing.
    ''' </summary>
    Public Function MdxSCHEMA(ByVal oStm As oStmType, ByVal ASRparams As ASRparamsClass) As Boolean

        Dim bRes As Boolean = False

        '   Set WHERE clausole extented field names
        Dim f(32) As String
        Dim CampolStd As New List(Of String)
        '

        Try
            Dim cDB As String = String.Empty
            Dim cN As String = String.Empty

            cDB = RTrim(Mid(DtbStr, 2))
            DtbStr = String.Empty

            '   ODBC CONNECT
            '
            Dim wConnect As String
            Dim conMessage As String

            Select Case RdbCONNECT_NCON(oStm, ASRparams.ConnectionName, wConnect, conMessage)
                Case True
                Case Else
                    DtbStr = "KO" & cN
                    oStm.dummy = 4595

                    oStm.dummyStr = conMessage
                    Exit Try
            End Select

            MdxSCHEMAfromAS(oStm, ASRparams)

            ' bRes reports that the connection opened and the mapping ran without an exception;
            ' the Boolean returned by MdxSCHEMAfromAS is not consulted.
            bRes = True

        Catch ex As Exception
            Throw New BoardServerException(ex)

        Finally

            '   Connection Close
            '
            Call RdbXCONNclose(oStm, False)

        End Try

        Return bRes

    End Function

    ''' <summary>
    ''' Builds and runs DDL for one version of a cube and returns the created table's name,
    ''' schema-qualified when the catalog shows a schema. When no DDv row has the cube's name and
    ''' version, nothing runs and an empty string is returned. An existing table is dropped first.
    ''' The new table gets one CHAR column per dimension, the measure column, and optional ID, user
    ''' and date columns, plus per-dimension indexes when there are several dimensions.
    ''' </summary>
    Public Function SqlCreateTable(ByVal oStm As oStmType _
                                       , ByVal CubeRdb As Cube _
                                       , ByVal CubeVersion As Short _
                                       , ByVal ConName As String _
                                       , ByVal Key_ID As Boolean _
                                       , ByVal User_ID As Boolean _
                                       , ByVal Date_Created As Boolean _
                                       , ByVal Date_Modified As Boolean _
                                       , ByVal Date_Custom As Boolean _
                                       , ByVal Date_Custom_Format As String _
                                       ) As String

        Dim xRes As String = String.Empty

        Dim fRdbTabNam As String = ""
        Dim filRDB As Integer
        Dim ctnRDB As Short
        Dim RdbFields() As RdbFieldType

        Dim i, j As Short

        Dim aliasTableName, aliasTableset, result, tmpres, TargetSqlType As String

        Dim CampoCopy(32) As String
        SqlCreateTable = String.Empty
        Dim uEntity As Integer

        '   link whith new rubber-cube
        '   associated whit a rubbercube Db
        '
        aliasTableName = String.Empty
        aliasTableset = String.Empty


        ' Finds the DDv row for the cube name and version; uEntity is that row number, and its
        ' StrLen sizes string measures.
        For filRDB = 1 To oStm.oDtb.DDvNr
            If oStm.oDtb.DDv(filRDB).nam <> CubeRdb.Name Then Continue For
            If oStm.oDtb.DDv(filRDB).ver <> CubeVersion Then Continue For
            uEntity = filRDB
            Exit For
        Next
        If uEntity <> 0 Then

            Try

                '   ODBC CONNECT
                '
                Dim wConnect As String
                Dim conMessage As String

                Select Case RdbCONNECT_NCON(oStm, ConName, conMessage, wConnect)
                    Case True
                        ' The command is bound to the open connection and to NTRA, so the DDL
                        ' joins the transaction held there, if any, which RdbXCONNclose commits in
                        ' the Finally block.
                        Dim xCMD As System.Data.Common.DbCommand = oStm.SessionDTB.oCon.NFCT.Command
                        xCMD.Connection = oStm.SessionDTB.oCon.NCON
                        xCMD.CommandType = System.Data.CommandType.Text
                        xCMD.Transaction = oStm.SessionDTB.oCon.NTRA

                        Dim TargetDataType As Short = CubeRdb.DataType
                        Dim CubeDimsNr As Short = CubeRdb.Version(CubeVersion - 1).Dimensions.Count
                        Dim CubeExtended As String = Trim(CubeRdb.Extended)
                        ' The raw name is "<database>_<extended>_v<version>", so version 3 gives
                        ' the suffix "_v003"; it passes through COMMON_GEN.ExpClear to produce the
                        ' table name.
                        conMessage = oStm.oDtb.DbNam & "_" & CubeExtended & "_v" & Format(CubeVersion, "000")
                        wConnect = True.ToString
                        Dim dTableSuffix As String = ""

                        '   Must work an AliasTableName for SchemaTable
                        '
                        fRdbTabNam = COMMON_GEN.ExpClear(conMessage, wConnect, dTableSuffix)

                        Dim RdbTabSql As String

                        '   drop / create new table
                        '
                        If GetRdbTableParams(oStm, fRdbTabNam, aliasTableset, aliasTableName, ctnRDB, RdbFields, False) Then
                            RdbTabSql = "DROP " & aliasTableName & " " & COMMON_GEN.ExpQuadre(oStm, fRdbTabNam, False)
                            oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, RdbTabSql)
                            xCMD.CommandText = RdbTabSql
                            xCMD.ExecuteNonQuery()
                        Else
                            aliasTableset = String.Empty
                        End If

                        RdbTabSql = "CREATE TABLE " & COMMON_GEN.ExpQuadre(oStm, fRdbTabNam, False) & "(" & vbCrLf

                        Dim cie As String
                        ' The measure column type follows the cube data type. 1 gives FLOAT, 3 and
                        ' 10 INTEGER, 5 a CHAR of the row's StrLen, and 8 CHAR(1024). 7 gives DATE
                        ' or DATETIME by RDBMStype, and 2 or 4 give FLOAT for RDBMStype 1 or 4 and
                        ' DOUBLE elsewhere. Any other value leaves TargetSqlType unset.
                        Select Case TargetDataType
                            Case 1
                                TargetSqlType = "FLOAT"
                            Case 2
                                ' No chars for SAP/HANA: Double precision ranges from -1.7E-308 to 1.7E+308, and Real from -3.4E-38 to 3.4E-38
                                If oStm.SessionDTB.oCon.RDBMStype = 1 Or oStm.SessionDTB.oCon.RDBMStype = 4 Then
                                    TargetSqlType = "FLOAT"
                                Else
                                    TargetSqlType = "DOUBLE"
                                End If
                            Case 3
                                TargetSqlType = "INTEGER"
                            Case 4
                                If oStm.SessionDTB.oCon.RDBMStype = 1 Or oStm.SessionDTB.oCon.RDBMStype = 4 Then
                                    TargetSqlType = "FLOAT"
                                Else
                                    TargetSqlType = "DOUBLE"
                                End If
                            Case 5
                                TargetSqlType = "CHAR(" & oStm.oDtb.DDv(uEntity).StrLen.ToString & ")"
                            Case 7
                                Select Case oStm.SessionDTB.oCon.RDBMStype
                                    Case 3, 4
                                        TargetSqlType = "DATE"
                                    Case Else
                                        TargetSqlType = "DATETIME"
                                End Select
                            Case 10
                                TargetSqlType = "INTEGER"
                            Case 8
                                TargetSqlType = "CHAR(1024)"
                        End Select

                        Dim nEnt As Integer

                        cie = "("
                        ' For each cube dimension, the matching entity row yields a CHAR column
                        ' sized by its width wco. It also yields an index statement "CREATE INDEX
                        ' <table>_001 ON <table> (<column>)", numbered by dimension position.
                        For i = 1 To CubeDimsNr
                            '   Basedim(6|= Database Dimension Index
                            nEnt = CubeRdb.Version(CubeVersion - 1).Dimensions.Item(i - 1).EntityIdx
                            CampoCopy(i) = "CREATE INDEX " & fRdbTabNam & "_" & Format(i, "000") & " ON " & fRdbTabNam
                            '
                            For j = 1 To oStm.oDtb.DDeNr
                                If oStm.oDtb.DDe(j).idx <> nEnt Then Continue For
                                result = COMMON_GEN.ExpClear(oStm.oDtb.DDe(j).est, "", "")
                                tmpres = LCase(result)
                                ' Column names day, month and year are prefixed with "b" whatever
                                ' their case, so "Month" becomes "bMonth".
                                If tmpres = "day" OrElse tmpres = "month" OrElse tmpres = "year" Then result = "b" & result
                                ' The seventh entity row of the dictionary is written as a date
                                ' column, or as a CHAR as wide as Date_Custom_Format when
                                ' Date_Custom is set. The test is on the row number j, not on the
                                ' dimension's position.
                                If j = 7 Then
                                    '
                                    '   ID insert process point
                                    '
                                    If Not Date_Custom Then
                                        Select Case oStm.SessionDTB.oCon.RDBMStype
                                            Case 3, 4
                                                RdbTabSql &= "  " & result & " DATE NOT NULL," & vbCrLf
                                            Case 6
                                                RdbTabSql &= "  " & result & " DATE," & vbCrLf
                                            Case Else
                                                RdbTabSql &= "  " & result & " DATETIME NOT NULL," & vbCrLf
                                        End Select
                                    Else
                                        RdbTabSql &= "  " & result & " CHAR(" & CStr(Len(Date_Custom_Format)) & ") NOT NULL," & vbCrLf
                                    End If
                                Else
                                    ' RDBMStype 6 gets nullable columns and, further down, no
                                    ' primary key and no indexes; other types get NOT NULL.
                                    Select Case oStm.SessionDTB.oCon.RDBMStype
                                        Case 6
                                            RdbTabSql &= "  " & result & " CHAR(" & CStr(oStm.oDtb.DDe(j).wco) & ")," & vbCrLf
                                        Case Else
                                            RdbTabSql &= "  " & result & " CHAR(" & CStr(oStm.oDtb.DDe(j).wco) & ") NOT NULL," & vbCrLf
                                    End Select
                                End If
                                cie &= result & ","
                                CampoCopy(i) = CampoCopy(i) & " (" & result & ")"
                                Exit For
                            Next
                        Next

                        ' Without Key_ID the dimension columns form the primary key; with Key_ID
                        ' an ID column is the key instead.
                        If Not Key_ID Then
                            cie = Left(cie, Len(cie) - 1) & ")"
                            If oStm.SessionDTB.oCon.RDBMStype <> 6 Then RdbTabSql &= "  PRIMARY KEY" & cie & "," & vbCrLf
                        End If

                        '   measure column
                        '
                        If oStm.SessionDTB.oCon.RDBMStype = 6 Then
                            RdbTabSql = RdbTabSql & "  " & COMMON_GEN.ExpQuadre(oStm, CubeExtended, True) & " " & TargetSqlType & "," & vbCrLf
                        Else
                            RdbTabSql = RdbTabSql & "  " & COMMON_GEN.ExpQuadre(oStm, CubeExtended, True) & " " & TargetSqlType & " NOT NULL," & vbCrLf
                        End If
                        If Key_ID Then RdbTabSql &= "  ID INTEGER NOT NULL PRIMARY KEY," & vbCrLf

                        '   save device
                        '
                        If User_ID Then RdbTabSql &= "  User_ID CHAR(32)," & vbCrLf
                        '   create date
                        '
                        If Date_Created Then
                            Select Case oStm.SessionDTB.oCon.RDBMStype
                                Case 3, 4
                                    RdbTabSql &= "  Date_Created DATE," & vbCrLf
                                Case Else
                                    RdbTabSql &= "  Date_Created DATETIME," & vbCrLf
                            End Select
                        End If
                        '   last modified date
                        '
                        If Date_Modified Then
                            Select Case oStm.SessionDTB.oCon.RDBMStype
                                Case 3, 4
                                    RdbTabSql &= "  Date_Modified DATE," & vbCrLf
                                Case Else
                                    RdbTabSql &= "  Date_Modified DATETIME," & vbCrLf
                            End Select
                        End If

                        ' Each column line ends with "," and CR LF, so cutting three characters
                        ' removes the last separator before ")" closes the list. Example: "  Val
                        ' FLOAT NOT NULL," plus CR LF becomes "  Val FLOAT NOT NULL)".
                        RdbTabSql = Left(RdbTabSql, Len(RdbTabSql) - 3) & ")"
                        ' RDBMStype 4 gets the whole statement upper-cased.
                        If oStm.SessionDTB.oCon.RDBMStype = 4 Then RdbTabSql = UCase(RdbTabSql)

                        xRes = Replace(xRes, "[", "")
                        xRes = Replace(xRes, "]", "")
                        xRes = Replace(xRes, Chr(34), "")
                        xRes = Replace(xRes, "`", "")

                        oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, RdbTabSql)

                        xCMD.CommandText = RdbTabSql
                        xCMD.ExecuteNonQuery()

                        ' Per-dimension indexes are created only when RDBMStype is not 6 and the
                        ' cube has more than one dimension.
                        If oStm.SessionDTB.oCon.RDBMStype <> 6 Then
                            If CubeDimsNr <> 1 Then
                                For i = 1 To CubeDimsNr
                                    oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, CampoCopy(i))

                                    xCMD.CommandText = CampoCopy(i)
                                    xCMD.ExecuteNonQuery()
                                Next
                            End If
                        End If

                        ' For a newly created table, the catalog (tables plus views) is searched
                        ' case-insensitively for its name to learn the schema prefix; the schema
                        ' column is detected from the first row.
                        Dim dSchema As DataTable = oStm.SessionDTB.oCon.NCON.GetSchema("Tables")

                        '   not standard TABLE_SCHEMA
                        '
                        SkemaAddViews(oStm, dSchema)
                        Dim xSchemaName As String = "_"
                        For Each xRow As DataRow In dSchema.Rows
                            If xSchemaName = "_" Then
                                xSchemaName = GetTableSchemaName(xRow)
                            End If
                            If IsDBNull(xRow("TABLE_TYPE")) Then Continue For
                            If xRow("TABLE_TYPE") <> "TABLE" AndAlso xRow("TABLE_TYPE") <> "BASE TABLE" AndAlso xRow("TABLE_TYPE") <> "VIEW" Then Continue For
                            Dim g As String
                            If Not String.IsNullOrEmpty(xSchemaName) AndAlso Not IsDBNull(xRow.Item(xSchemaName)) Then
                                g = xRow.Item(xSchemaName) + "." + xRow.Item("TABLE_NAME")
                            Else
                                g = xRow.Item("TABLE_NAME")
                            End If
                            If aliasTableset = String.Empty AndAlso UCase(Trim(fRdbTabNam)) = UCase(Trim(xRow.Item("TABLE_NAME"))) Then
                                If Not String.IsNullOrEmpty(xSchemaName) AndAlso xRow.Item(xSchemaName).ToString <> "" Then
                                    aliasTableset = xRow.Item(xSchemaName) + "."
                                End If
                                xRes = g
                                Exit For
                            End If
                        Next

                        ' The result is the prefix plus the name, so "dbo." and "DB_Sales_v001"
                        ' give "dbo.DB_Sales_v001".
                        If aliasTableset = String.Empty Then
                            xRes = fRdbTabNam
                        Else
                            xRes = aliasTableset & fRdbTabNam
                        End If

                    Case Else

                End Select

            Catch ex As Exception
                ' On error, the transaction is rolled back if one is held and the error is
                ' rethrown. The Finally block still runs RdbXCONNclose with commit requested and
                ' sets the function result.
                oStm.SessionDTB.oCon.NTRA?.Rollback()
                Throw New BoardServerException(ex)

            Finally
                Call RdbXCONNclose(oStm, True)
                SqlCreateTable = xRes
            End Try
        End If
    End Function

#Region " GetFieldType "
    ''' <summary>
    ''' Maps a .NET column type to a numeric class and a 20-character label. The namespace up to the
    ''' first "." is dropped, and the first three upper-case letters choose the class: Boolean 0,
    ''' numeric types 1, String, Char and Object 2, DateTime and TimeSpan 3. Example: System.Int32
    ''' gives "Int32" and 1, while an unmatched type such as System.Guid gives "Unknown" and 0.
    ''' </summary>
    Public Function GetFieldType(ByVal HereType As System.Type, ByRef RdbTypInt As Integer) As Char()
        Dim RdbTypEst As Char() = "Unknown"
        RdbTypInt = 0
        RdbTypEst = HereType.ToString
        RdbTypEst = Mid(CStr(RdbTypEst), InStr(CStr(RdbTypEst), ".") + 1)
        '   fldq3 TYPE integer


        Select Case Left(UCase(CStr(RdbTypEst)), 3)
            Case "BOO"
                GoTo fromBOO

            Case "INT", "SHO", "CUR", "LON", "DOU", "SIN", "FLO", "BYT", "DEC", "NUM", "UNS"
                GoTo fromNumeric

            Case "STR", "CHA"
                GoTo fromChar

            Case "OBJ", "VAR"
                GoTo fromCurrency

            Case "DAT", "TIM"
                GoTo fromDate

            Case Else
                RdbTypEst = "Unknown"
        End Select
        GoTo ExitFunction
        '
fromBOO:
        RdbTypInt = 0
        GoTo ExitFunction
fromNumeric:
        RdbTypInt = 1
        GoTo ExitFunction
fromChar:
        RdbTypInt = 2
        GoTo ExitFunction
fromCurrency:
        RdbTypInt = 2
        GoTo ExitFunction
fromDate:
        RdbTypInt = 3

ExitFunction:
        ' The label is padded with spaces and cut to 20 characters by ReDim Preserve to upper
        ' bound 19, the fixed width that the "t" reply of RdbSCHEMA is laid out with.
        RdbTypEst = CStr(RdbTypEst) & "                                                                 "
        ReDim Preserve RdbTypEst(19)
        Return RdbTypEst

    End Function
#End Region

    ''' <summary>
    ''' Opens or reuses the connection named by ConName and records its settings on
    ''' oStm.SessionDTB.oCon. An already open connection is reused: the ADOMD catalog (NCAT) when
    ''' RDBMStype is above 50, and NCON otherwise. When NCONclose is passed or FtkMoreConnections is
    ''' set, an open NCON is disposed first so it is not reused. Errors are caught, the message goes
    ''' to wMessage and the user queue, and False is returned.
    ''' </summary>
    Public Function RdbCONNECT_NCON(ByVal oStm As oStmType, ByVal ConName As String, Optional ByRef wConnect As String = "", Optional ByRef wMessage As String = "", Optional ByVal NCONclose As Boolean = False) As Boolean
        '   Connessione all 'archivio NTBS
        '   ConName: DSN Name
        '   wConnect: esito DSN 
        Dim ConnectResult As Boolean
        Try
            '   start connect
            '
            ConnectResult = False

            If oStm.FtkMoreConnections Then NCONclose = True

            '   close main connection
            '
            If NCONclose AndAlso Not IsNothing(oStm.SessionDTB.oCon.NCON) Then
                If oStm.SessionDTB.oCon.NCON.State <> ConnectionState.Closed Then
                    oStm.SessionDTB.oCon.NCON.Dispose()
                End If
            End If

            If Not IsNothing(oStm.SessionDTB.oCon) Then
                If oStm.SessionDTB.oCon.RDBMStype > 50 Then
                    If Not IsNothing(oStm.SessionDTB.oCon.NCAT) AndAlso oStm.SessionDTB.oCon.NCAT.State = ConnectionState.Open Then
                        ConnectResult = True
                        Exit Try
                    End If
                Else
                    If Not IsNothing(oStm.SessionDTB.oCon.NCON) AndAlso oStm.SessionDTB.oCon.NCON.State = ConnectionState.Open Then
                        ConnectResult = True
                        Exit Try
                    End If
                End If
            End If

            Dim DSN As String = ConName

            Dim dbConnection As DReadConnection
            ' Loading the saved connection definition is serialised on SLK_CON; a missing
            ' definition raises an error that the Catch turns into a False result.
            SyncLock oStm.SessionDTB.oCon.SLK_CON
                dbConnection = DReadConnections.LoadConnection(ConName)
            End SyncLock

            If IsNothing(dbConnection) Then Throw New BoardServerException(BoardErrorCodes.ServerISConnectionEXPd3009)

            Dim Ric As String = String.Empty

            ' RDBMStype is reset before the name check, so a blank ConName leaves it 0 and returns
            ' False.
            oStm.SessionDTB.oCon.RDBMStype = 0

            If Trim(DSN) = String.Empty Then Exit Try

            '   ODBC Connect
            '
            wConnect = dbConnection.conConnectionString
            Dim ODBCconnect As String = wConnect
            Ric = String.Empty
            Dim ODBCuser As String = String.Empty
            Dim ODBCpswd As String = String.Empty

            oStm.SessionDTB.oCon.RDBMStype = dbConnection.conRDBMStype
            oStm.SessionDTB.oCon.conDisableCounting = dbConnection.conDisableCounting
            oStm.SessionDTB.oCon.conDisableSampling = dbConnection.conDisableSampling
            oStm.SessionDTB.oCon.UseTransactionalPager = dbConnection.UseTransactionalPager
            ODBCuser = dbConnection.conUserName
            ODBCpswd = dbConnection.conPassword
            wMessage = ODBCconnect

            If Trim(wConnect) = String.Empty Then wConnect = "EMPTY"

            ' Timeout: 0 becomes 60 and -1 becomes 0; other values pass through unchanged.
            Dim TimeOut As Integer = dbConnection.conTimeOut
            If TimeOut = 0 Then TimeOut = 60
            If TimeOut = -1 Then TimeOut = 0

            ' An empty stored connection string falls back to "DSN=" plus the connection name for
            ' the relational factory.
            If Trim(ODBCconnect) = String.Empty Then ODBCconnect = "DSN=" & DSN

            ' Types above 50 open an AdomdConnection from the stored connection string; others
            ' build a BoardDBConnectionFactory with user, password and timeout and open its
            ' connection. A connection with the literal name "NSXOLEDB.1" opens nothing here.
            If DSN <> "NSXOLEDB.1" Then
                If oStm.SessionDTB.oCon.RDBMStype > 50 Then
                    oStm.SessionDTB.oCon.NCAT = New AdomdClient.AdomdConnection
                    oStm.SessionDTB.oCon.NCAT.ConnectionString = dbConnection.conConnectionString
                    oStm.SessionDTB.oCon.NCAT.Open()

                Else
                    If ODBCuser <> "" AndAlso ODBCuser = New String(Chr(Len(ODBCuser)), CShort("0")) Then
                        ODBCuser = String.Empty
                        ODBCpswd = String.Empty
                    End If

                    oStm.SessionDTB.oCon.NFCT = New BoardDBConnectionFactory(ODBCconnect, ODBCuser, ODBCpswd, TimeOut)

                    oStm.SessionDTB.oCon.NCON = oStm.SessionDTB.oCon.NFCT.Connection

                    oStm.SessionDTB.oCon.NCON.Open()
                End If
            End If

            ' An empty connection string after opening raises error 5017, which the Catch reports
            ' as a failed connect; on success wMessage holds the connection string in use.
            If oStm.SessionDTB.oCon.RDBMStype > 50 Then
                If oStm.SessionDTB.oCon.NCAT.ConnectionString = String.Empty Then Throw New BoardServerException(5017)
                wMessage = oStm.SessionDTB.oCon.NCAT.ConnectionString
            End If

            If oStm.SessionDTB.oCon.RDBMStype < 50 Then
                If oStm.SessionDTB.oCon.NCON.ConnectionString = String.Empty Then Throw New BoardServerException(5017)
                wMessage = oStm.SessionDTB.oCon.NCON.ConnectionString
            End If

            ConnectResult = True

            oStm.SessionDTB.oCon.RDBMSname = DSN
            oStm.SessionDTB.oCon.conUserName = ODBCuser
            oStm.SessionDTB.oCon.conPassword = ODBCpswd

        Catch ex As Exception
            wMessage = ex.Message
            oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, wMessage)
            ConnectResult = False
            Err.Clear()
        End Try

        Return ConnectResult
    End Function

#End Region

    ''' <summary>
    ''' Serves schema requests encoded in the shared DtbStr, where the first character picks the
    ''' action and replies go back into DtbStr. "d" drops the listed tables, "r" lists tables or
    ''' cubes and also returns that list, and "t" describes the columns of the listed tables or
    ''' cubes. The connection is released in Finally without committing.
    ''' </summary>
    Public Function RdbSCHEMA(ByVal oStm As oStmType, ByVal Protocol As DReadProtocol) As List(Of String)

        '   Set WHERE clausole extented field names
        Dim InsertFlds(32) As String

        Dim Ric As String = String.Empty
        Dim cDB As String = String.Empty
        Dim cN As String = String.Empty
        Dim tDB As String
        Dim fldNr As Short
        Dim RdbFields() As RdbFieldType

        Dim affRS As New List(Of String)

        Dim i, j As Integer

        Try

            Dim RdbTipTab As String = Left(DtbStr, 1)
            Select Case RdbTipTab
                Case "d"

                    Dim NomiTabelle() As String

                    '   tabelle / viste
                    '
                    Call ParseCommands(NomiTabelle, DtbStr, True, False)
                    DtbStr = String.Empty

                    cDB = String.Empty
                    cN = Mid(NomiTabelle(1), 2)

                    '   ODBC CONNECT
                    '
                    Select Case RdbCONNECT_NCON(oStm, Protocol.conName)
                        Case True
                            DtbStr = "OK"
                        Case Else
                            DtbStr = "KO"
                            GoTo ExitFunction
                    End Select

                    For i = 2 To UBound(NomiTabelle)
                        cN = Trim(NomiTabelle(i))
                        ' A name that cannot be resolved makes the reply "KO" and stops the
                        ' remaining drops; drops already executed stay done.
                        If Not GetRdbTableParams(oStm, cN, cDB, tDB, fldNr, RdbFields, False) Then
                            DtbStr = "KO"
                            GoTo ExitFunction
                        End If

                        '   Drop Table
                        '
                        Dim RdbTabSql As String

                        ' The object type found by GetRdbTableParams follows DROP, so a view is
                        ' dropped as a view and a table as a table.
                        RdbTabSql = "DROP " & tDB & " " & COMMON_GEN.ExpQuadre(oStm, cN, False)
                        '
                        oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, RdbTabSql)
                        '
                        Dim xCmd As DbCommand = oStm.SessionDTB.oCon.NFCT.Command
                        xCmd.Connection = oStm.SessionDTB.oCon.NCON
                        xCmd.CommandType = CommandType.Text
                        xCmd.CommandText = RdbTabSql
                        xCmd.ExecuteNonQuery()

                    Next

                Case "r"
                    '
                    '   Lettura Protocollo: COMMAND di ** SELECT ***
                    '   -------------------------------
                    '
                    Dim FiltriMAX As Short = -1
                    Dim SampleNr As Integer = 300000
                    cN = RTrim(Mid(DtbStr, 2))
                    DtbStr = String.Empty

                    Dim fConnect As String
                    Dim fMessage As String
                    ' 
                    '   ODBC CONNECT
                    '
                    Select Case RdbCONNECT_NCON(oStm, Protocol.conName, fConnect, fMessage)
                        Case True

                            Dim FiltriARR() As String
                            Dim FiltriLEN() As Short
                            Dim fFilterOK As Boolean
                            Dim SolMax As Integer
                            ' A table filter lowers the sample cap from 300000 to 1000 and becomes
                            ' a set of prefixes. "SALES,FIN" is upper-cased, gets a trailing
                            ' comma, has commas turned into line breaks and is split by
                            ' ParseCommands. A table is then listed when its upper-cased
                            ' "schema.table" starts with a prefix, so "DBO.SALES" matches
                            ' "dbo.Sales2020".
                            If Protocol.TblFilter.ToString <> String.Empty Then

                                SampleNr = 1000

                                Dim Filtri As String = UCase(Trim(Protocol.TblFilter.ToString))
                                If Right(Filtri, 1) <> "," Then Filtri += ","

                                '   Table Name Filters adding ODBC Pfx
                                '
                                Filtri = Replace(Filtri, ",", vbCrLf)

                                Call ParseCommands(FiltriARR, Filtri, False, False)

                                FiltriMAX = UBound(FiltriARR)

                                ReDim FiltriLEN(FiltriMAX)

                                For i = 1 To FiltriMAX
                                    FiltriLEN(i) = Len(FiltriARR(i))
                                Next

                            End If

                            oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, fConnect)

                            Select Case oStm.SessionDTB.oCon.RDBMStype
                                Case Is < 50
                                    '
                                    Dim sdt As DataTable = oStm.SessionDTB.oCon.NCON.GetSchema("Tables")

                                    '   not standard TABLE_SCHEMA
                                    '
                                    SkemaAddViews(oStm, sdt)

                                    Dim xSchemaName As String = "_"
                                    For Each xRow As DataRow In sdt.Rows
                                        If xSchemaName = "_" Then
                                            xSchemaName = GetTableSchemaName(xRow)
                                        End If
                                        If IsDBNull(xRow("TABLE_TYPE")) Then Continue For
                                        If xRow("TABLE_TYPE") <> "TABLE" AndAlso xRow("TABLE_TYPE") <> "BASE TABLE" AndAlso xRow("TABLE_TYPE") <> "VIEW" Then Continue For
                                        Dim g As String
                                        If Not String.IsNullOrEmpty(xSchemaName) AndAlso Not IsDBNull(xRow.Item(xSchemaName)) Then
                                            g = xRow.Item(xSchemaName) + "." + xRow.Item("TABLE_NAME")
                                        Else
                                            g = xRow.Item("TABLE_NAME")
                                        End If
                                        If FiltriMAX <= 0 Then
                                            fFilterOK = True
                                        Else
                                            fFilterOK = False
                                            For j = 1 To FiltriMAX
                                                If Left(UCase(g), FiltriLEN(j)) = FiltriARR(j) Then
                                                    fFilterOK = True
                                                    Exit For
                                                End If
                                            Next
                                        End If
                                        If fFilterOK Then
                                            SolMax += 1
                                            affRS.Add(g)
                                        End If
                                        ' Listing stops once SolMax reaches the cap.
                                        If SolMax = SampleNr Then Exit For
                                    Next
                                Case Else

                                    ' For cube sources the catalog's cubes are listed. Names
                                    ' starting with "$" are hidden except for RDBMStype 51, and
                                    ' RDBMStype 52 lists none.
                                    For i = 1 To oStm.SessionDTB.oCon.NCAT.Cubes.Count
                                        ' Cube Name
                                        Dim CubeNam As String = oStm.SessionDTB.oCon.NCAT.Cubes(i - 1).Name

                                        If (Left(CubeNam, 1) <> "$" Or oStm.SessionDTB.oCon.RDBMStype = 51) AndAlso oStm.SessionDTB.oCon.RDBMStype <> 52 Then
                                            affRS.Add(CubeNam)
                                        End If

                                    Next

                            End Select

                            RdbSCHEMA = affRS

                        Case Else
                            DtbStr = "KO" & Ric
                            oStm.dummy = 4595

                            oStm.dummyStr = fMessage
                    End Select

                Case "t"
                    '
                    '   Lettura DI una tabella/vista
                    '   ------- Read Schema Table
                    '
                    Dim NomiTabelle() As String

                    Call ParseCommands(NomiTabelle, DtbStr, True, False)
                    DtbStr = String.Empty

                    cN = Mid(NomiTabelle(1), 2)

                    '   ODBC CONNECT
                    '
                    Dim RdbTabNam As String
                    Select Case RdbCONNECT_NCON(oStm, Protocol.conName)
                        Case True

                            ' Entries from index 2 carry the object name from their third
                            ' character on. Blank names are skipped, and an entry itself is echoed
                            ' into the reply before its columns.
                            Dim Dimensioni As Integer = UBound(NomiTabelle, 1)
                            For i = 2 To Dimensioni
                                RdbTabNam = RTrim(Mid(NomiTabelle(i), 3))
                                If Trim(RdbTabNam) = "" Then Continue For

                                DtbStr &= NomiTabelle(i) & vbCrLf

                                Dim fGetR As Boolean = False
                                If oStm.SessionDTB.oCon.RDBMStype < 50 Then
                                    BoardDiagnostic.TraceEnter(RdbTabNam)
                                    fGetR = GetRdbTableParams(oStm, RdbTabNam, cDB, tDB, fldNr, RdbFields, True)
                                Else
                                    fGetR = GetRdbCubeParams(oStm, RdbTabNam, cDB, tDB, fldNr, RdbFields, True)
                                End If

                                ' A missing object replaces the whole reply with a "KO" message,
                                ' discarding lines already written.
                                If Not fGetR Then
                                    Ric = "Table Not Found - [RdbError 9568] "
                                    DtbStr = "KO" & Ric
                                Else
                                    ' Each column becomes one line. Example: "Qty" with SizeDef 0,
                                    ' SizeAct 2, class 1, label "Int32" and value "42" gives
                                    ' "Qty|000000000200001Int32" followed by 15 spaces and "42".
                                    For k As Integer = 0 To fldNr - 1
                                        DtbStr = DtbStr & Trim(RdbFields(k).FldName) _
                                            & "|" & Format(RdbFields(k).SizeDef, "00000") _
                                            & Format(RdbFields(k).SizeAct, "00000") _
                                            & Format(RdbFields(k).RdbTypInt, "00000") _
                                            & New String(RdbFields(k).RdbTypEst) _
                                            & RTrim(RdbFields(k).FldValue) & vbCrLf

                                    Next
                                End If

                            Next

                            ' Bracket quoting is removed only for relational sources, because MDX
                            ' unique names are written with brackets; double quotes and backticks
                            ' are removed for both kinds.
                            If oStm.SessionDTB.oCon.RDBMStype < 50 Then
                                DtbStr = Replace(DtbStr, "[", "")
                                DtbStr = Replace(DtbStr, "]", "")
                            End If
                            DtbStr = Replace(DtbStr, Chr(34), "")
                            DtbStr = Replace(DtbStr, "`", "")

                        Case Else
                            DtbStr = "KO" & Ric
                    End Select

            End Select
            GoTo ExitFunction
            '
        Catch ex As Exception
            Throw New BoardServerException(ex)

        Finally
            Call RdbXCONNclose(oStm, False)
        End Try

ExitFunction:

        Return RdbSCHEMA

    End Function

#Region "  cube discover connection (excluded Standard Pxies for multi-connection habit)"

    ''' <summary>
    ''' Lists the fields of a cube for the "t" reply. First comes the unique name of each non-All
    ''' level from the second level of every hierarchy, then each member of the first level of every
    ''' Measures hierarchy. Only FldName is filled. On Error Resume Next keeps going past failures,
    ''' and the result is False when an error is pending at the end, even though HFLDnr is already
    ''' set.
    ''' </summary>
    Private Function GetRdbCubeParams(ByVal oStm As oStmType, ByRef HTableName As String, ByRef HLib As String, ByRef HClass As String, ByRef HFLDnr As Short, ByRef HFLD() As RdbFieldType, ByRef GetHFLD As Boolean) As Boolean

        On Error Resume Next
        GetRdbCubeParams = False

        HTableName = Trim(HTableName)
        HClass = ""
        HLib = ""

        Dim CubeMeasures As AdomdClient.Dimension
        Dim CubeDimension As AdomdClient.Dimension

        '   Cube name
        '
        Dim MeaDim As String = ""
        Dim cHierarchy As Integer
        Dim cLevv As Integer
        Dim cDim As Integer

        '  get the cube structure
        '
        Dim ThisCube As AdomdClient.CubeDef
        ThisCube = oStm.SessionDTB.oCon.NCAT.Cubes.Item(HTableName)
        Dim fldNR As Integer = -1

        '   analyzing dimensions
        '
        For Each CubeDimension In ThisCube.Dimensions
            '   analyzing hierarchy from the first
            '
            Dim NrPositions As Integer = CubeDimension.Hierarchies.Count
            For cHierarchy = 1 To NrPositions

                '   analyzing Dimension Levels (starting from second level)
                '
                Dim NrPositions2 As Integer = CubeDimension.Hierarchies.Item(cHierarchy - 1).Levels.Count

                ' The level loop starts at the second level, so a single-level hierarchy
                ' contributes no field.
                For cLevv = 2 To NrPositions2

                    If CubeDimension.Hierarchies.Item(cHierarchy - 1).Levels.Item(cLevv - 1).LevelType = LevelTypeEnum.All Then Continue For

                    fldNR += 1
                    ' ReDim Preserve grows the array by one slot per field, so HFLD ends with
                    ' exactly HFLDnr entries.
                    ReDim Preserve HFLD(fldNR)
                    HFLD(fldNR).FldName = CubeDimension.Hierarchies.Item(cHierarchy - 1).Levels.Item(cLevv - 1).UniqueName


                Next
            Next
        Next

        '   analyzing measures
        '
        MeaDim = "Measures"
        CubeMeasures = ThisCube.Dimensions(MeaDim)
        '   analyzing hierarchy from the first
        '
        Dim NrPositions3 As Integer = CubeMeasures.Hierarchies.Count
        For cHierarchy = 1 To NrPositions3

            '   analyzing measures from the first
            '
            For cLevv = 1 To 1
                Dim NrPositions4 As Integer = CubeMeasures.Hierarchies.Item(cHierarchy - 1).Levels.Item(cLevv - 1).GetMembers.Count

                For cDim = 1 To NrPositions4

                    fldNR += 1
                    ReDim Preserve HFLD(fldNR)
                    HFLD(fldNR).FldName = CubeMeasures.Hierarchies.Item(cHierarchy - 1).Levels.Item(cLevv - 1).GetMembers(cDim - 1, 1).Item(0).UniqueName
                Next

            Next
        Next

        HFLDnr = fldNR + 1
        If Err.Number <> 0 Then Exit Function
        GetRdbCubeParams = True
    End Function
#End Region

#Region "  table discover connection "

    ''' <summary>
    ''' Resolves a table name to its schema prefix (HLib, with a trailing "."), its real name and
    ''' its object type (HClass), then can sample the table to describe its columns. RDBMStype 5
    ''' takes the name as a table without lookup. A dotted name (except for RDBMStype 8) is split at
    ''' the first dot, so "dbo.Sales" gives "dbo." and "Sales". Otherwise quoting characters are
    ''' removed and the catalog is searched case-insensitively. Errors are swallowed by On Error
    ''' Resume Next.
    ''' </summary>
    Private Function GetRdbTableParams(ByVal oStm As oStmType, ByRef HTableName As String, ByRef HLib As String, ByRef HClass As String, ByRef HFLDnr As Short, ByRef HFLD() As RdbFieldType, ByRef GetHFLD As Boolean) As Boolean

        On Error Resume Next
        GetRdbTableParams = False

        HTableName = Trim(HTableName)
        HClass = String.Empty
        HLib = String.Empty

        '   Cerca Nome Libreria nel Nome Tabella
        '
        Dim j As Integer

        Dim RdbTabNam_Suffix As Short = 0
        RdbTabNam_Suffix = InStr(HTableName, ".")

        If oStm.SessionDTB.oCon.RDBMStype = 5 Then
            HClass = "TABLE"
            HLib = String.Empty
        ElseIf RdbTabNam_Suffix > 0 And oStm.SessionDTB.oCon.RDBMStype <> 8 Then
            HLib = Left(HTableName, RdbTabNam_Suffix)
            HTableName = Mid(HTableName, RdbTabNam_Suffix + 1)
            '   Tipo Prefissato
            '
            HClass = "TABLE"
        Else
            HTableName = Replace(HTableName, "[", "")
            HTableName = Replace(HTableName, "]", "")
            HTableName = Replace(HTableName, Chr(34), "")
            HTableName = Replace(HTableName, "`", "")

            '   Cerca nella DatabseTables prevista  
            '
            Dim sdt As DataTable = oStm.SessionDTB.oCon.NCON.GetSchema("Tables")

            '   not standard TABLE_SCHEMA
            '
            SkemaAddViews(oStm, sdt)

            Dim fInUserTables As Boolean = False
            Dim xSchemaName As String = "_"

            For Each xRow As DataRow In sdt.Rows
                If xSchemaName = "_" Then
                    xSchemaName = GetTableSchemaName(xRow)
                End If
                If IsDBNull(xRow("TABLE_TYPE")) Then Continue For
                If xRow("TABLE_TYPE") <> "TABLE" AndAlso xRow("TABLE_TYPE") <> "BASE TABLE" AndAlso xRow("TABLE_TYPE") <> "VIEW" Then Continue For
                ' HLib is rebuilt from each row before the name test, so on a match it holds that
                ' row's schema; trimming handles schema names padded with spaces.
                HLib = String.Empty
                If Not String.IsNullOrEmpty(xSchemaName) AndAlso Not IsDBNull(xRow.Item(xSchemaName)) Then
                    '   oracle padding spaces
                    '
                    If Trim(xRow.Item(xSchemaName).ToString) <> String.Empty Then HLib = Trim(xRow.Item(xSchemaName)) & "."
                End If
                If UCase(Trim(HTableName)) = UCase(Trim(xRow.Item("TABLE_NAME"))) Then
                    '   found valid table name combinations
                    '
                    fInUserTables = True
                    HTableName = Trim(xRow.Item("TABLE_NAME"))
                    HClass = UCase(Trim(xRow.Item("TABLE_TYPE")))
                    Exit For
                End If
            Next

            '   not found in User/Table with no Suffix
            '
            If Not fInUserTables Then
                Exit Function
            End If
        End If

        ' Callers that need only the name and type stop here with True.
        If Not GetHFLD Then
            GetRdbTableParams = True
            Exit Function
        End If

        Dim dNR As Integer
        Dim dTime As Integer
        '   Set Sample dimension

        dNR = Int(10 + (10 * Rnd()))
        dTime = COMMON_GEN.GetTickCount()

        Dim RdbTabSql As String
        ' The FROM target depends on RDBMStype: 2 and 6 use the quoted name without schema, 5 and
        ' 8 the bare name, and other types the schema prefix plus the quoted name.
        Select Case oStm.SessionDTB.oCon.RDBMStype
            Case 2, 6
                '   FOX
                RdbTabSql = COMMON_GEN.ExpQuadre(oStm, HTableName, False)
            Case 5
                '   Sap-HANA
                RdbTabSql = HTableName
            Case 8
                '   Oracle !!!
                RdbTabSql = HTableName
            Case Else
                RdbTabSql = HLib & COMMON_GEN.ExpQuadre(oStm, HTableName, False)
        End Select

        '   type inference
        ' 
        Dim dTable As New DataTable
        Err.Clear()

        ' With sampling disabled, a "where 1=0" query reads column metadata without rows; when it
        ' yields no columns, the code falls back to a normal sample.
        If oStm.SessionDTB.oCon.conDisableSampling Then
            HFLDnr = 0
            dTable = BoardDBConnection.FactoryRDBMS.GetFirstNRows(oStm.SessionDTB.oCon.NFCT, oStm.SessionDTB.oCon.NCON, "SELECT * FROM " & RdbTabSql & " where 1=0", oStm.SessionDTB.oCon.RDBMStype, 0)
            HFLDnr = dTable.Columns.Count
            If HFLDnr = 0 Then dTable = BoardDBConnection.FactoryRDBMS.GetFirstNRows(oStm.SessionDTB.oCon.NFCT, oStm.SessionDTB.oCon.NCON, "SELECT * FROM " & RdbTabSql, oStm.SessionDTB.oCon.RDBMStype, dNR)
        Else
            dTable = BoardDBConnection.FactoryRDBMS.GetFirstNRows(oStm.SessionDTB.oCon.NFCT, oStm.SessionDTB.oCon.NCON, "SELECT * FROM " & RdbTabSql, oStm.SessionDTB.oCon.RDBMStype, dNR)
        End If
        If Err.Number <> 0 AndAlso dTable.Columns.Count = 0 Then Exit Function

        HFLDnr = dTable.Columns.Count
        ' ReDim with upper bound HFLDnr leaves one spare slot after the last column.
        ReDim HFLD(HFLDnr)

        '   Fld Structure array ready
        Dim fNamVal As String
        Dim tidx As Integer

        ' For RDBMStype 5, name, type and size are taken, with sizes above 99999 capped and
        ' negative sizes set to 0; no sample value is stored.
        If oStm.SessionDTB.oCon.RDBMStype = 5 Then

            '   Sap-HANA
            '
            For j = 0 To HFLDnr - 1

                HFLD(j).FldName = dTable.Columns.Item(j).ColumnName
                fNamVal = CStr(GetFieldType(dTable.Columns.Item(j).DataType, tidx))
                HFLD(j).RdbTypInt = tidx
                HFLD(j).RdbTypEst = fNamVal
                HFLD(j).SizeDef = dTable.Columns.Item(j).MaxLength
                If HFLD(j).SizeDef > 99999 Then
                    HFLD(j).SizeDef = 99999
                    HFLD(j).SizeAct = 0
                    HFLD(j).FldValue = String.Empty
                ElseIf HFLD(j).SizeDef < 0 Then
                    HFLD(j).SizeDef = 0
                    HFLD(j).SizeAct = 0
                    HFLD(j).FldValue = String.Empty
                End If

            Next

        Else

            j = 0
            For Each xColumn As DataColumn In dTable.Columns
                HFLD(j).FldName = xColumn.ColumnName
                fNamVal = CStr(GetFieldType(xColumn.DataType, tidx))
                HFLD(j).RdbTypInt = tidx
                HFLD(j).RdbTypEst = fNamVal
                HFLD(j).SizeDef = xColumn.MaxLength
                ' Other sources cap only the upper size. When it is not null and shorter than 256
                ' characters, the last sampled row's value becomes FldValue, and SizeAct is its
                ' length.
                If HFLD(j).SizeDef > 99999 Then
                    HFLD(j).SizeDef = 99999
                    HFLD(j).SizeAct = 0
                    HFLD(j).FldValue = String.Empty
                ElseIf dTable.Rows.Count > 0 Then
                    If Not IsDBNull(dTable.Rows(dTable.Rows.Count - 1)(xColumn)) And Len(dTable.Rows(dTable.Rows.Count - 1)(xColumn).ToString) < 256 Then
                        HFLD(j).FldValue = dTable.Rows(dTable.Rows.Count - 1)(xColumn).ToString
                        HFLD(j).SizeAct = Len(dTable.Rows(dTable.Rows.Count - 1)(xColumn).ToString)
                    End If
                End If
                j += 1
            Next

            '	Fld Value assignments
            '
            If dNR <> 0 And dTable.Rows.Count > 0 Then
                '
                '	dNR = 0: no sampling
                '
                Dim xRow As DataRow = dTable.Rows(dTable.Rows.Count - 1)
                For j = 0 To dTable.Columns.Count - 1
                    If Not IsDBNull(xRow(j)) And Len(xRow(j).ToString) < 256 Then
                        HFLD(j).FldValue = xRow(j).ToString
                        HFLD(j).SizeAct = Len(xRow(j).ToString)
                    End If
                Next

            End If

        End If

        ' Elapsed time in milliseconds from GetTickCount is reported with the table name and the
        ' sample size.
        dTime = COMMON_GEN.GetTickCount() - dTime
        oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, "Table:" & HTableName & ", Sampled Record:" & dNR & ", Elapsed:" & dTime & " [ms]")

        GetRdbTableParams = True
        Exit Function


    End Function

#End Region

    ''' <summary>
    ''' Prepares reading a cube's source. It loads the protocol numbered by the cube's prot and
    ''' checks that it has at least one field per dimension plus one, so 3 dimensions need 4 fields.
    ''' It then connects, recreating NCON when the connection name differs from the previous
    ''' protocol's, and begins a transaction on NCON if SetNTRA is set. A failure ends in
    ''' ConnectERR, which closes the reader NDST, clears the query and returns False.
    ''' </summary>
    Public Function RdbXCONNopen(ByVal oStm As oStmType, ByVal SetNTRA As Boolean, ByRef wDDv As Short) As Boolean

        '   Connessione all'archivio ODBC
        On Error GoTo ConnectERR

        RdbXCONNopen = False
        Dim cMsg As String
        Dim cConnect As String = String.Empty

        Dim MDXcmd As String

        '   read r Connection Open
        '
        Dim iProt As Short = oStm.oDtb.DDv(wDDv).prot
        ' A prot of 0 returns False before the connection is touched.
        If iProt = 0 Then Exit Function

        Dim lastConnection As String = String.Empty
        If Not IsNothing(oStm.SessionDTB.oCon) AndAlso Not IsNothing(oStm.SessionDTB.oCon.ReadProt) AndAlso Not String.IsNullOrEmpty(oStm.SessionDTB.oCon.ReadProt.conName) Then
            lastConnection = oStm.SessionDTB.oCon.ReadProt.conName
        End If

        oStm.SessionDTB.oCon.ReadProt = DReadProtocols.LoadProtocol(oStm, iProt)
        oStm.SessionDTB.oCon.ReadCampNr = oStm.SessionDTB.oCon.ReadProt.Field.Length
        If oStm.SessionDTB.oCon.ReadCampNr = 0 Then Exit Function
        If oStm.SessionDTB.oCon.ReadCampNr < oStm.oDtb.DDv(wDDv).Dims.nrd + 1 Then Exit Function
        Dim DSN As String = Trim(oStm.SessionDTB.oCon.ReadProt.conName)
        oStm.SessionDTB.oCon.ODBCquery = Trim(oStm.SessionDTB.oCon.ReadProt.sqlSelect)


        Select Case RdbCONNECT_NCON(oStm, oStm.SessionDTB.oCon.ReadProt.conName, cMsg, MDXcmd, (Not String.IsNullOrEmpty(lastConnection) AndAlso lastConnection <> oStm.SessionDTB.oCon.ReadProt.conName))

            Case True

                If SetNTRA Then oStm.SessionDTB.oCon.NTRA = oStm.SessionDTB.oCon.NCON.BeginTransaction

                Return True

            Case Else

        End Select

ConnectERR:

        RdbXCONNopen = False
        If cConnect = String.Empty Then
            Dim xCon As Object = oStm.SessionDTB.oCon.NCON
        End If

        If cConnect = String.Empty Then cConnect = Err.Description

        On Error Resume Next
        If Not IsNothing(oStm.SessionDTB.oCon.NDST) Then oStm.SessionDTB.oCon.NDST.Close()

        oStm.SessionDTB.oCon.NDST = Nothing
        oStm.SessionDTB.oCon.ODBCquery = String.Empty

        Exit Function

    End Function

    ''' <summary>
    ''' Ends a read: closes the optional pagers, commits NTRA when SetNTRA is True, closes the
    ''' reader NDST and clears ODBCquery. NCON and NCAT stay open, which lets RdbCONNECT_NCON reuse
    ''' them. Errors are suppressed and the result is the default False.
    ''' </summary>
    Public Function RdbXCONNclose(ByVal oStm As oStmType, ByVal SetNTRA As Boolean, Optional ByRef HRST1 As BoardDBConnection.TransactionalDataSetPager = Nothing, Optional ByRef HRST2 As BoardDBConnection.TransactionalDataSetPager = Nothing) As Boolean
        '
        '   prepare close item
        '
        On Error Resume Next
        If Not Err.Number = 0 Then
            oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, "Error:" & Err.Description)
        End If

        If HRST1 IsNot Nothing Then
            HRST1.Close()
            HRST1 = Nothing
        End If
        If HRST2 IsNot Nothing Then
            HRST2.Close()
            HRST2 = Nothing
        End If

        If SetNTRA Then
            If oStm.SessionDTB.oCon.NTRA IsNot Nothing Then
                oStm.SessionDTB.oCon.NTRA.Commit()
                oStm.SessionDTB.oCon.NTRA = Nothing
            End If
        End If

        If Not IsNothing(oStm.SessionDTB.oCon) Then
            If Not IsNothing(oStm.SessionDTB.oCon.NDST) Then
                If Not oStm.SessionDTB.oCon.NDST.IsClosed Then
                    oStm.SessionDTB.oCon.NDST.Close()
                End If
            End If
            oStm.SessionDTB.oCon.ODBCquery = String.Empty
        End If

        oStm.SessionDTB.oCon.ODBCquery = String.Empty

        Err.Clear()

    End Function

    ''' <summary>
    ''' Returns the caption of the first catalog column whose name starts with "TABLE_SCHEM", which
    ''' covers both "TABLE_SCHEMA" and "TABLE_SCHEM", or an empty string. Callers cache the result,
    ''' using "_" as a not-yet-read marker.
    ''' </summary>
    Private Function GetTableSchemaName(ByVal dr As DataRow) As String
        'TABLE_QUALIFIER TABLE_SCHEM
        GetTableSchemaName = String.Empty
        For i As Integer = 0 To dr.Table.Columns.Count - 1
            If Left(dr.Table.Columns.Item(i).Caption, 11) = "TABLE_SCHEM" Then
                GetTableSchemaName = dr.Table.Columns.Item(i).Caption
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Adds the provider's views to the tables schema so views are listed and matched like tables;
    ''' a provider that cannot return a Views collection raises an error that is ignored.
    ''' </summary>
    Public Sub SkemaAddViews(ByVal oStm As oStmType, ByRef HSKE As DataTable)
        Try
            HSKE.Merge(oStm.SessionDTB.oCon.NCON.GetSchema("Views"))
        Catch ex As Exception

        End Try

    End Sub

    '   MDX Cubes Service functions
    '
    Public Function MdxSCHEMAdims(ByVal oStm As oStmType, ByVal ConnectionName As String, ByVal CubeName As String) As Dictionary(Of String, List(Of String))
        ' Returns dimension names mapped to their hierarchy captions, the same shape as the
        ' IncludedDimensions filter read by MdxSCHEMAfromAS. When the connect fails, the function
        ' ends without a Return and yields Nothing.
        Dim TVreturn As New Dictionary(Of String, List(Of String))

        CubeName = Trim(CubeName)
        '   ODBC CONNECT
        '
        If RdbCONNECT_NCON(oStm, ConnectionName) Then

            '   Dimensions
            '
            Dim ThisCUBE As AdomdClient.CubeDef
            ThisCUBE = oStm.SessionDTB.oCon.NCAT.Cubes.Item(CubeName)

            Dim DRESTRICTIONS As New AdomdClient.AdomdRestrictionCollection
            DRESTRICTIONS.Add("CUBE_NAME", CubeName)
            Dim DSCHEMA_DIMENSIONS As DataSet = oStm.SessionDTB.oCon.NCAT.GetSchemaDataSet("MDSCHEMA_DIMENSIONS", DRESTRICTIONS, False)
            Dim DSCHEMA_HIERARCHIES As DataSet = oStm.SessionDTB.oCon.NCAT.GetSchemaDataSet("MDSCHEMA_HIERARCHIES", DRESTRICTIONS, False)

            ' On Error Resume Next skips rows that fail, such as a dimension name that was already
            ' added.
            On Error Resume Next
            For Each rDIM As DataRow In DSCHEMA_DIMENSIONS.Tables(0).Rows
                Dim DimLevs As New List(Of String)
                TVreturn.Add(rDIM("DIMENSION_NAME"), DimLevs)
                '   Levels
                For Each rLEV As DataRow In DSCHEMA_HIERARCHIES.Tables(0).Rows
                    ' Hierarchies are matched to dimensions by dimension unique name, and a null
                    ' caption is left out.
                    If rDIM("DIMENSION_UNIQUE_NAME") = rLEV("DIMENSION_UNIQUE_NAME") Then
                        If Not IsDBNull(rLEV("HIERARCHY_CAPTION")) Then
                            DimLevs.Add(rLEV("HIERARCHY_CAPTION"))
                        End If
                    End If
                Next

            Next

            Return TVreturn

        End If

    End Function

    ''' <summary>
    ''' Widens a level's code and description widths from its query rows. It takes the longest
    ''' unique name and caption of the member at index iMember over the first ScanForWidthFew rows
    ''' (0 scans them all), then adds the increment. Example: three rows with unique names of 12, 18
    ''' and 15 characters, captions of 5, 9 and 7, and an increment of 4 give widths 22 and 13 from
    ''' a start of 0.
    ''' </summary>
    Private Sub SetColDesWidth(ByRef p As PlatoDimType, ByVal HCEL As CellSet, ByVal ScanForWidthFew As Integer, ByVal CodeDescWidthIncrement As Short, ByVal iMember As Short)
        Dim PosNr As Integer
        For Each Pos As Position In HCEL.Axes(1).Positions
            PosNr += 1
            p.CodeWidth = Math.Max(p.CodeWidth, Len(Pos.Members(iMember).UniqueName))
            p.DescWidth = Math.Max(p.DescWidth, Len(Pos.Members(iMember).Caption))
            If ScanForWidthFew > 0 And PosNr >= ScanForWidthFew Then Exit For
        Next
        p.CodeWidth = p.CodeWidth + CodeDescWidthIncrement
        p.DescWidth = p.DescWidth + CodeDescWidthIncrement
    End Sub

    ''' <summary>
    ''' Static wrappers: each call creates a fresh helper and returns its repository list or query
    ''' field metadata for the given connection URL.
    ''' </summary>
    Public NotInheritable Class TheobaldSupportType
        Public Shared Function GetTheobaldQueries(ByVal ConnectionURL As String) As SAPRepositoryMetadata
            Return (New SAPUtils()).GetRepositoryMetadataList(ConnectionURL)
        End Function
        Public Shared Function GetTheobaldQueryFields(ByVal ConnectionURL As String, ByVal QueryName As String) As SAPQueryMetaData
            Return (New SAPUtils()).GetQueryMetadata(ConnectionURL, QueryName)
        End Function
    End Class

    ''' <summary>
    ''' Static wrappers: each call creates a fresh connector helper and returns its repository list
    ''' or the field metadata of the named query.
    ''' </summary>
    Public NotInheritable Class BoardConnectorSupportType
        Public Shared Function GetBoardConnectorQueries() As BoardConnectorRepositoryMetadata
            Return (New BoardAdapters.Utils.BoardConnectorUtils()).GetRepositoryMetadataList()
        End Function
        Public Shared Function GetBoardConnectorQueryFields(ByVal QueryName As String) As BoardConnectorQueryMetaData
            Return (New BoardAdapters.Utils.BoardConnectorUtils()).GetQueryMetadata(QueryName)
        End Function
    End Class

End Module
