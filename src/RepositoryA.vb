' Turns the result of an MDX query, run through ADOMD.NET into the CellSet HereCELL, into flat
' records, one per call, written into FieldValue. Initialize reads the four-character codes in
' Fields into FieldType and places the position cursor; then FlatRow, FlatRowReversed or FlatCube
' is called until it returns -2. SetChunks can split the query by the members of one dimension,
' and GetNextChunk runs each piece, skipping pieces with an empty axis. FlatCube walks the key
' axes with the pPtr counters that ResetMDcounters builds for each CellSet. Each Flat function
' returns the running record count, or -1 when every value in the record is empty.
Imports BEng
Namespace Global.BEng
 
 Public NotInheritable Class SKE_MDX_FRX

    ''' <summary>
    ''' c is the position cursor set to -1 by Initialize and advanced by FlatRow and
    ''' FlatRowReversed; cX and rx are the last position indexes of axis 1 and axis 0; nrrec counts
    ''' the records produced by all Flat functions.
    ''' </summary>
    Private c, r, nrrec, cX, rx As Long
    ''' <summary>
    ''' Holds the current record, one slot per field, sized to FieldNr by Initialize.
    ''' </summary>
    Public FieldValue() As Object

    ''' <summary>
    ''' Day_ stores a member name as an OLE date number, Code keeps the member name, Desc takes the
    ''' caption of the last code member, Cube and CubeNum keep the raw cell value, and CubeTxt turns
    ''' the cell into a string.
    ''' </summary>
    Public Enum MDXfldTypeEnum As Byte
        Day_ = 0
        [Code] = 1
        Desc = 2
        Cube = 3
        CubeNum = 4
        CubeTxt = 5
    End Enum
    Public FieldType() As MDXfldTypeEnum
    Public FieldNr As Integer
    ''' <summary>
    ''' Concatenated four-character field codes; FieldNr is Len \ 4, so "Day_CodeCube" gives three
    ''' fields.
    ''' </summary>
    Public Fields As String
    ''' <summary>
    ''' Indexed from 1 and read up to the first value &lt;= 0; each entry selects an oDtb.DDe item
    ''' whose ItemNr is a member count.
    ''' </summary>
    Public FieldDDe() As Short
    Public FieldSqlExpB() As String
    ''' <summary>
    ''' Set expression replaced in each chunk's query, together with the ENT index whose member
    ''' codes replace it.
    ''' </summary>
    Private SqlExpB_toReplace As String
    Private SqlExpB_DDe As Short
    Public HereCELL As Microsoft.AnalysisServices.AdomdClient.CellSet
    Public BASEquery As String

    ''' <summary>
    ''' CHUNKcur is the last chunk run (0 before any); CHUNKnr is the chunk total, where 1 means the
    ''' query runs unchanged.
    ''' </summary>
    Public CHUNKcur As Integer
    Public CHUNKnr As Integer
    Public MembersNr As Integer

    'Manage Members' tree
    Private aPtr() As Short
    Private aCur, aMax As Short
    ''' <summary>
    ''' One counter per axis, with p as the current position and pMax as the last; ArrayPtr is the
    ''' full coordinate passed to HereCELL.Item.
    ''' </summary>
    Private pPtr() As SKE_Main.pMaxType
    Private ArrayPtr() As Integer

    ''' <summary>
    ''' Runs the next chunk's query into HereCELL and returns True, or returns False once CHUNKcur
    ''' has reached CHUNKnr.
    ''' </summary>
    Public Function GetNextChunk(ByVal oStm As COMMON_TYPES_NET.oStmType) As Boolean

        If CHUNKcur = CHUNKnr Then GetNextChunk = False : Exit Function
        Dim Repeat As Boolean = True
        While Repeat
            CHUNKcur += 1
            Repeat = False
            If CHUNKcur > CHUNKnr Then GetNextChunk = False : Exit Function

            Dim QUERY As New Microsoft.AnalysisServices.AdomdClient.AdomdCommand
            QUERY = oStm.SessionDTB.oCon.NCAT.CreateCommand
            ' With several chunks, the ".Members" set is replaced by one braced member code, the
            ' one at position CHUNKcur, so each chunk covers one member.
            If CHUNKnr = 1 Then
                QUERY.CommandText = oStm.SessionDTB.oCon.ODBCquery
            Else
                QUERY.CommandText = COMMON_GEN.ReplaceNoCase(oStm.SessionDTB.oCon.ODBCquery, SqlExpB_toReplace, "{" & oStm.oDtb.ENT(SqlExpB_DDe).XCDR.lstCOD_Get(CHUNKcur) & "}", False)
            End If
            QUERY.Connection = oStm.SessionDTB.oCon.NCAT

            HereCELL = QUERY.ExecuteCellSet

            Dim A As Microsoft.AnalysisServices.AdomdClient.Axis
            Dim Akk As Microsoft.AnalysisServices.AdomdClient.AxisCollection.Enumerator = HereCELL.Axes.GetEnumerator
            ' If any axis came back with no positions, the chunk has no cells, so the loop moves
            ' to the next chunk; past the last one it returns False.
            While Akk.MoveNext
                A = Akk.Current
                If A.Positions.Count = 0 Then Repeat = True : Exit While
            End While
        End While
        GetNextChunk = True
    End Function

    ''' <summary>
    ''' Chooses the dimension to split by when the product of member counts exceeds MAX_CHUNK_SIZE,
    ''' and sets CHUNKnr to that dimension's member count.
    ''' </summary>
    Public Sub SetChunks(ByVal oDtb As COMMON_TYPES_D.oDtbType)
        Dim A(32) As Integer
        Dim b(32) As Integer


        'Tota campi
        FieldNr = Len(Me.Fields) \ 4

        'calcola dei parametri da cui capisce se e come dividere
        Dim z, y, mySizeVctY As Short

        For z = 1 To FieldNr
            If FieldDDe(z) <= 0 Then Exit For
            A(z) = oDtb.DDe(FieldDDe(z)).ItemNr
            mySizeVctY = z
        Next
        Dim SizeVctXProduct As Short = 0
        Dim SizeXY As Integer = 1
        For z = 1 To mySizeVctY
            SizeXY *= A(z)
        Next

        CHUNKnr = 1
        SqlExpB_toReplace = String.Empty
        SqlExpB_DDe = 0
        If SizeXY > SKE_Main.MAX_CHUNK_SIZE Then
            ' b(z) is the product of every other dimension's count; for counts 10, 2000 and 50, b
            ' is 100000, 500 and 20000.
            For z = 1 To mySizeVctY
                b(z) = 1
                For y = 1 To mySizeVctY
                    If y <> z Then
                        b(z) *= A(y)
                    End If
                Next
            Next

            ' When one dimension alone is over the limit, the other dimension with the largest b
            ' is chosen; if 2000 were over it, dimension 1 (b 100000) gives ten chunks.
            For z = 1 To mySizeVctY
                If A(z) > SKE_Main.MAX_CHUNK_SIZE Then
                    For y = 1 To mySizeVctY
                        If y <> z Then
                            If SizeVctXProduct = 0 OrElse b(y) > b(SizeVctXProduct) Then SizeVctXProduct = y
                        End If
                    Next
                    Exit For
                End If
            Next

            ' If the loop ran to the end, z is one past the last dimension, whose A and b slots
            ' are still zero, so this test passes and the dimension with the largest b, the one
            ' with the fewest members, is chosen.
            If SizeVctXProduct = 0 AndAlso A(z) <= SKE_Main.MAX_CHUNK_SIZE AndAlso b(z) <= SKE_Main.MAX_CHUNK_SIZE Then
                For z = 1 To mySizeVctY
                    If SizeVctXProduct = 0 OrElse b(z) > b(SizeVctXProduct) Then SizeVctXProduct = z
                Next
            End If
            Me.SqlExpB_toReplace = Me.FieldSqlExpB(SizeVctXProduct) & ".Members"
            Me.SqlExpB_DDe = Me.FieldDDe(SizeVctXProduct)
            CHUNKnr = A(SizeVctXProduct)
        End If
        CHUNKcur = 0

    End Sub

    ''' <summary>
    ''' Returns the next record by stepping through the key axes 0 to aMax-1 like an odometer and
    ''' reading the value fields along the last axis.
    ''' </summary>
    Public Function FlatCube(ByVal oStm As COMMON_TYPES_NET.oStmType) As Long
        Dim f, j As Integer
        Dim OUtstr As String
        Dim bAtLeastOneNotNULL As Boolean = False

Restart:
        FlatCube = -2
        Dim bEndOfVoid As Boolean = False
        ' The last key axis moves fastest, and an overflowing axis resets to 0 and carries to the
        ' one before it; when axis 0 overflows, this either ends the data or loads the next chunk,
        ' rebuilds the counters and starts again.
        For j = aMax - 1 To 0 Step -1
            pPtr(j).p += 1
            If pPtr(j).p <= pPtr(j).pMax Then
                Exit For
            End If
            pPtr(j).p = 0
            If j = 0 Then
                If CHUNKcur >= CHUNKnr Then bEndOfVoid = True : Exit For
                GetNextChunk(oStm)
                ResetMDcounters()
                GoTo Restart
            End If
        Next

        'Load A record
        If bEndOfVoid = False Then
            ' The first aMax fields get the unique name of the first member at the current
            ' position of each key axis.
            For j = 0 To aMax - 1
                f = CShort(j + 1)
                ArrayPtr(j) = pPtr(j).p
                FieldValue(f - 1) = Trim(HereCELL.Axes(j).Positions(pPtr(j).p).Members(0).UniqueName)
            Next

            bAtLeastOneNotNULL = False
            ' Value fields take successive positions of the last axis, starting at 0, so field
            ' aMax reads position 0 and field aMax+1 reads position 1.
            pPtr(aMax).p = -1
            For f = aMax To FieldNr - 1
                pPtr(aMax).p += 1
                ArrayPtr(aMax) = pPtr(aMax).p
                If IsNothing(HereCELL.Item(ArrayPtr).Value) Then
                    OUtstr = String.Empty
                Else
                    OUtstr = HereCELL.Item(ArrayPtr).Value.ToString
                    If String.IsNullOrEmpty(OUtstr) = False Then bAtLeastOneNotNULL = True
                End If
                FieldValue(f) = OUtstr
            Next

            ' nrrec also counts all-empty records; -1 tells the caller that the record is empty.
            nrrec += 1
            If bAtLeastOneNotNULL = False Then
                FlatCube = -1
            Else
                FlatCube = nrrec
            End If

        End If

    End Function
    ''' <summary>
    ''' Reads row position c of axis 1: tuple members fill the Day_ and Code fields in order, and
    ''' cells come from column 0 or, with one axis, from index c.
    ''' </summary>
    Public Function FlatRow() As Long
        Dim OUtstr As String
        Dim v, n, j As Integer
        Dim bAtLeastOneNotNULL As Boolean = False
        FlatRow = -2

        c += 1
        If c > cX Then Exit Function

        nrrec += 1
        j = -1

        For v = 0 To Me.FieldNr - 1
            Select Case Me.FieldType(v)
                Case MDXfldTypeEnum.Day_, MDXfldTypeEnum.Code
                    j += 1
                    OUtstr = Trim(HereCELL.Axes(1).Positions(CInt(c)).Members(j).UniqueName)
                    If Me.FieldType(v) = MDXfldTypeEnum.Day_ Then
                        ' Keeps the text after the last "[" and before the next "]", so
                        ' "[A].[B].[x]" gives "x", which CDate then parses into a date stored as
                        ' its OLE serial number.
                        n = InStr(OUtstr, "[")
                        Do While n > 0
                            OUtstr = Mid(OUtstr, n + 1)
                            n = InStr(OUtstr, "[")
                        Loop
                        n = InStr(OUtstr, "]")
                        If n > 0 Then OUtstr = Left(OUtstr, n - 1)
                        Me.FieldValue(v) = CLng(CDate(OUtstr).ToOADate)
                    Else
                        Me.FieldValue(v) = Trim(OUtstr)
                    End If
                Case MDXfldTypeEnum.Desc
                    ' Uses member j, the one last taken by a Day_ or Code field, so a Desc field
                    ' is expected after the field it describes.
                    Me.FieldValue(v) = Trim(HereCELL.Axes(1).Positions(CInt(c)).Members(j).Caption)
                Case MDXfldTypeEnum.Cube, MDXfldTypeEnum.CubeNum
                    Select Case HereCELL.Axes.Count
                        Case 1
                            Me.FieldValue(v) = HereCELL.Item(CInt(c)).Value
                        Case 2
                            Me.FieldValue(v) = HereCELL.Item(0, CInt(c)).Value
                    End Select
                Case MDXfldTypeEnum.CubeTxt
                    Select Case HereCELL.Axes.Count
                        Case 1
                            Me.FieldValue(v) = Convert.ToString(HereCELL.Item(CInt(c)).Value)
                        Case 2
                            Me.FieldValue(v) = Convert.ToString(HereCELL.Item(0, CInt(c)).Value)
                    End Select
            End Select

            If String.IsNullOrEmpty(Convert.ToString(Me.FieldValue(v))) = False Then bAtLeastOneNotNULL = True

        Next v

        If bAtLeastOneNotNULL = False Then
            FlatRow = -1
        Else
            FlatRow = nrrec
        End If

    End Function
    ''' <summary>
    ''' Same as FlatRow, but rows come from axis 0 of the CellSet passed in, up to rx, cells are
    ''' read at (c, 0), and Code values are also cut down to their last bracketed name.
    ''' </summary>
    Public Function FlatRowReversed(ByVal HereCELL As Microsoft.AnalysisServices.AdomdClient.CellSet) As Long
        Dim OUtstr As String
        Dim v, n, j As Integer
        Dim bAtLeastOneNotNULL As Boolean = False
        FlatRowReversed = -2

        c += 1
        If c > rx Then Exit Function

        nrrec += 1
        j = -1
        For v = 0 To Me.FieldNr - 1
            Select Case Me.FieldType(v)
                Case MDXfldTypeEnum.Day_, MDXfldTypeEnum.Code
                    j += 1
                    OUtstr = Trim(HereCELL.Axes(0).Positions(CInt(c)).Members(j).UniqueName)
                    n = InStr(OUtstr, "[")
                    Do While n > 0
                        OUtstr = Mid(OUtstr, n + 1)
                        n = InStr(OUtstr, "[")
                    Loop
                    n = InStr(OUtstr, "]")
                    If n > 0 Then OUtstr = Left(OUtstr, n - 1)
                    If Me.FieldType(v) = MDXfldTypeEnum.Day_ Then
                        Me.FieldValue(v) = CLng(CDate(OUtstr).ToOADate)
                    Else
                        Me.FieldValue(v) = OUtstr
                    End If
                Case MDXfldTypeEnum.Desc
                    Me.FieldValue(v) = Trim(HereCELL.Axes(0).Positions(CInt(c)).Members(j).Caption)
                Case MDXfldTypeEnum.Cube, MDXfldTypeEnum.CubeNum
                    Select Case HereCELL.Axes.Count
                        Case 1
                            Me.FieldValue(v) = HereCELL.Item(CInt(c)).Value
                        Case 2
                            Me.FieldValue(v) = HereCELL.Item(CInt(c), 0).Value
                    End Select
                Case MDXfldTypeEnum.CubeTxt
                    Select Case HereCELL.Axes.Count
                        Case 1
                            Me.FieldValue(v) = Convert.ToString(HereCELL.Item(CInt(c)).Value)
                        Case 2
                            Me.FieldValue(v) = Convert.ToString(HereCELL.Item(CInt(c), 0).Value)
                    End Select
            End Select

            If String.IsNullOrEmpty(Convert.ToString(Me.FieldValue(v))) = False Then bAtLeastOneNotNULL = True

        Next v

        If bAtLeastOneNotNULL = False Then
            FlatRowReversed = -1
        Else
            FlatRowReversed = nrrec
        End If
    End Function

    Public Function Initialize(ByVal SetFields As String) As Boolean
        Fields = SetFields
        Initialize = Initialize()
    End Function
    ''' <summary>
    ''' Returns False when no CellSet is loaded; otherwise it resets the counters and the cursor and
    ''' parses Fields.
    ''' </summary>
    Public Function Initialize() As Boolean
        If IsNothing(HereCELL) Then Exit Function

        Me.ResetMDcounters()

        c = -1
        r = 0
        cX = 0
        rx = 0
        cX = HereCELL.Axes(1).Positions.Count - 1
        If HereCELL.Axes.Count > 1 Then
            rx = HereCELL.Axes(0).Positions.Count - 1
        End If

        nrrec = 0
        FieldNr = Len(Fields) \ 4

        ReDim Me.FieldValue(FieldNr - 1)

        ReDim Me.FieldType(FieldNr - 1)

        ' A code not in this list leaves the slot at its default of 0, which is Day_.
        For v As Integer = 0 To FieldNr - 1
            Select Case Mid(Fields, v * 4 + 1, 4)
                Case "Day_"
                    FieldType(v) = MDXfldTypeEnum.Day_
                Case "Code"
                    FieldType(v) = MDXfldTypeEnum.Code
                Case "Desc"
                    FieldType(v) = MDXfldTypeEnum.Desc
                Case "Cube"
                    FieldType(v) = MDXfldTypeEnum.Cube
                Case "CNum"
                    FieldType(v) = MDXfldTypeEnum.CubeNum
                Case "CTxt"
                    FieldType(v) = MDXfldTypeEnum.CubeTxt
            End Select
        Next v

        Initialize = True

    End Function

    ''' <summary>
    ''' Sizes one counter per axis of HereCELL, and sets the last key axis to -1 so that the first
    ''' FlatCube step moves it to position 0.
    ''' </summary>
    Public Sub ResetMDcounters()
        If IsNothing(HereCELL) Then Exit Sub

        aMax = CShort(HereCELL.Axes.Count - 1)

        ReDim aPtr(aMax)
        ReDim pPtr(aMax)

        ReDim ArrayPtr(aMax)

        For i As Integer = 0 To aMax
            pPtr(i) = Nothing
            pPtr(i).pMax = HereCELL.Axes(i).Positions.Count - 1
        Next

        aCur = aMax - 1
        pPtr(aCur).p = -1
    End Sub

    ''' <summary>
    ''' Product of member counts over the FieldDDe entries, the same product that SetChunks compares
    ''' with MAX_CHUNK_SIZE; for counts 10, 2000 and 50 it is 1000000.
    ''' </summary>
    Public Function GetTotalNrRec(ByVal oDtb As COMMON_TYPES_D.oDtbType) As Integer
        GetTotalNrRec = 1

        Dim j As Short
        For j = 1 To CShort(Len(Me.Fields) \ 4)
            If Me.FieldDDe(j) <= 0 Then Exit For
            GetTotalNrRec *= oDtb.DDe(Me.FieldDDe(j)).ItemNr
        Next j

    End Function

End Class

''' <summary>
''' Holds the options for one cube connection as public fields only, with no behavior of its own.
''' </summary>
Public NotInheritable Class ASRparamsClass
    Public ConnectionName As String
    Public CubeName As String

    Public EntitiesDefsMerge As Boolean
    Public EntitiesMembersMerge As Boolean
    Public CubesDefsMerge As Boolean

    Public ForcedBaseEntities As New System.Collections.Generic.List(Of String)
    Public ForcedMeasures As New System.Collections.Generic.List(Of String)
    Public CutOffMembers As Integer

    ''' <summary>
    ''' Maps a string key to a list of strings.
    ''' </summary>
    Public IncludedDimensions As New System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.List(Of String))

    Public IsBW As Boolean
    Public UseMembersCount As Boolean

    Public RollUpHierarchies As Boolean
    Public JoinHierarchies As Boolean

    Public CodeDescWidth As Short
    Public CodeDescIncrement As Short

    Public CheckConsistency As Boolean

    Public MembersToSample As Integer

End Class

End Namespace
