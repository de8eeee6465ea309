Imports BoardSharedStructures
Imports BoardUtilities

Public Module TYPES_Layout

    ''' <summary>
    ''' Marks a filter bound that has not been set; FilterType starts MinValue and MaxValue at it. A
    ''' real bound equal to this exact value cannot be told apart from an unset one.
    ''' </summary>
    Public Const K_NULL_CND As Double = -7452985.3

#Region "JTYPE"
    <Serializable()> _
    Public Structure ODEntType
        Public idx As Integer
        Public Des As String
    End Structure
#End Region

#Region "STYPES"

    ''' <summary>Describe a row or a column</summary>
    ''' <remarks></remarks>
    Public Structure ValuesROWtype
        Public sIdx, rife, Vrow As Integer 'rife=RIga Fisica Effettiva (table-row in qdr system)
        Public RowOk As Byte '1=not allowed due to N1row; 4: when calculating QDR (from Ndwn/acr +) it was included in N1row,N1ac2...
        Public SSrow As Integer 'spread row
    End Structure

    <Serializable()> _
    Public Structure ValuesCOLtype
        Public blk As Short
        Public hdn As String
        '-------------- nothing when (second) standard column/row --------------
        Public DDe As Short 'to keep selection between multi row, but now removed from the column property
        Public eidx As Integer 'used apart from ent1/2, just to show the identifier/label
        Public edes As String 'used apart from ent1/2, just to show the identifier/label
        Public Epos As Short 'concatenated position of selected elements in applied selectors
        Public LTVG As String
        '-----------------------------------------------------------------------
        Public SScol As Integer 'Used ONLY to hold the spreadsheet column (i.e.)
    End Structure


    ''' <summary>
    ''' Paged cell store for one layout. Each block has its own pages. A row gets a slot in its
    ''' block only when a value is first written, and _RowPtr(block, row) holds that slot, with 0
    ''' meaning the row has nothing in that block. Slot s lives on page s \ K_PAGES at row s Mod
    ''' K_PAGES. With K_PAGES = 100, slot 99 is page 0 row 99 and slot 100 opens page 1 at row 0.
    ''' Slot 0 is never handed out, so row 0 of page 0 stays unused.
    ''' </summary>
    Public Class ValuesJtype
        Private K_PAGES As Integer

        Private _ValuesJobj() As Dictionary(Of Integer, Object(,)) 'ka into blocks
        Private _ValuesJdbl() As Dictionary(Of Integer, Double(,)) 'ka into blocks

        Public _Rows As Integer
        Public _Cols As Integer

        Private _BLkNr0 As Short
        Private _BlkCol() As Short
        Private _BlkIsDbl() As Boolean
        Private _ColBlk()() As Integer
        Private _ColNrBlk() As Integer
        Private _Pointer() As Integer
        Private _RowPtr(,) As Integer
        Private _IgnoreRowsLimit As Boolean
        Private _NexelMultiSheetAsk As Boolean
        Private _HereLay As LayoutType

        Public Sub New(Rows As Integer, Cols As Integer, ByRef HereLay As LayoutType, Optional IgnoreRowsLimit As Boolean = True)

            ' Page height is Rows clamped to 100..5000. For example, 40 rows give 100-row pages
            ' and 12000 rows give 5000-row pages.
            K_PAGES = Math.Min(Math.Max(Rows, 100), 5000)
            _HereLay = HereLay

            _Rows = Rows : _Cols = Cols
            _BLkNr0 = HereLay.Block.Count - 1
            ReDim _Pointer(_BLkNr0), _BlkIsDbl(_BLkNr0), _RowPtr(_BLkNr0, _Rows), _BlkCol(Cols)
            ReDim _ValuesJobj(_BLkNr0), _ValuesJdbl(_BLkNr0)
            ReDim _ColBlk(_BLkNr0), _ColNrBlk(_BLkNr0)
            _IgnoreRowsLimit = IgnoreRowsLimit
            _NexelMultiSheetAsk = _HereLay.NexelON

            ' Blocks are numbered from 1; index 0 gets no storage, map or page.
            For b As Short = 1 To _BLkNr0
                ' Numeric blocks keep Double pages and all others keep Object pages; a tipo not
                ' listed here is stored as Object. Every accessor picks the dictionary from
                ' _BlkIsDbl, so this choice decides which accessors work for the block.
                Select Case HereLay.Block(b).tipo
                    Case 1, 5, 6
                        Select Case HereLay.Block(b).typ
                            Case 1 To 4, 10 : _BlkIsDbl(b) = True
                            Case Else : _BlkIsDbl(b) = False
                        End Select
                    Case 2
                        Select Case HereLay.Block(b).AlgTyp
                            Case 0 : _BlkIsDbl(b) = True
                            Case Else : _BlkIsDbl(b) = False
                        End Select
                    Case 3, 4 : _BlkIsDbl(b) = True
                End Select
                ' Written back into the layout's block array so the rest of the code sees the same
                ' storage kind.
                HereLay.Block(b).AsDbl = _BlkIsDbl(b)
                _ColNrBlk(b) = HereLay.Block(b).Bend - HereLay.Block(b).Bini

                ReDim _ColBlk(b)(Cols)
                For c As Integer = HereLay.Block(b).Bini + 1 To HereLay.Block(b).Bend
                    ' Block-local column = layout column - Bini. With Bini = 3 and Bend = 7,
                    ' columns 4..7 map to 1..4 and ColNrBlk = 4; page column 0 stays unused.
                    _BlkCol(c) = b : _ColBlk(b)(c) = c - HereLay.Block(b).Bini
                Next

                If _BlkIsDbl(b) Then
                    _ValuesJdbl(b) = New Dictionary(Of Integer, Double(,))
                    ' Page 0 is created up front. Later pages are added only when a slot number
                    ' reaches a multiple of K_PAGES.
                    _ValuesJdbl(b).Add(0, Nothing)
                    ReDim _ValuesJdbl(b)(0)(K_PAGES - 1, _ColNrBlk(b))
                Else
                    _ValuesJobj(b) = New Dictionary(Of Integer, Object(,))
                    _ValuesJobj(b).Add(0, Nothing)
                    ReDim _ValuesJobj(b)(0)(K_PAGES - 1, _ColNrBlk(b))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Copy of SL.ValuesN that holds data only for the blocks in bList, or for every block with
        ''' AllowEntry when bList is Nothing. Row pointers and slot counters are copied for all
        ''' blocks, but column maps and pages exist only for listed blocks. _HereLay stays Nothing,
        ''' and the ALL setter never reaches it because _NexelMultiSheetAsk stays False.
        ''' </summary>
        Public Sub New(SL As LayoutType, bList As List(Of Short))

            With SL.ValuesN
                K_PAGES = .K_PAGES
                _BLkNr0 = ._BLkNr0
                _IgnoreRowsLimit = True
                ReDim _Pointer(_BLkNr0), _BlkIsDbl(_BLkNr0), _RowPtr(_BLkNr0, _Rows), _BlkCol(._BlkCol.Length - 1)
                ReDim _ColBlk(_BLkNr0), _ColNrBlk(_BLkNr0)
                ' Sized again from the source, since _Rows is still 0 at the ReDim above.
                ReDim _RowPtr(._RowPtr.GetLength(0) - 1, ._RowPtr.GetLength(1) - 1)
                Array.Copy(._BlkCol, _BlkCol, ._BlkCol.Length)
                Array.Copy(._BlkIsDbl, _BlkIsDbl, ._BlkIsDbl.Length)
                Array.Copy(._ColNrBlk, _ColNrBlk, ._ColNrBlk.Length)
                Array.Copy(._Pointer, _Pointer, ._Pointer.Length)
                Array.Copy(._RowPtr, _RowPtr, ._RowPtr.Length)
                If IsNothing(bList) Then
                    bList = New List(Of Short)
                    For b As Short = 1 To SL.BlockNr
                        If SL.Block(b).AllowEntry Then
                            bList.Add(b)
                        End If
                    Next
                End If
                For Each b As Short In bList
                    ReDim _ColBlk(b)(._ColBlk(b).Length - 1)
                    Array.Copy(._ColBlk(b), _ColBlk(b), ._ColBlk(b).Length)
                Next
                For Each b As Short In bList
                    If _BlkIsDbl(b) Then
                        ' Allocated only when a listed block needs it, so a copy with no numeric
                        ' listed block keeps _ValuesJdbl as Nothing.
                        If IsNothing(_ValuesJdbl) Then
                            ReDim _ValuesJdbl(_BLkNr0)
                        End If
                        _ValuesJdbl(b) = New Dictionary(Of Integer, Double(,))
                        _ValuesJdbl(b).Add(0, Nothing)
                        For Each p In ._ValuesJdbl(b).Keys
                            ReDim _ValuesJdbl(b)(p)(._ValuesJdbl(b)(p).GetLength(0) - 1, ._ValuesJdbl(b)(p).GetLength(1) - 1)
                            Array.Copy(._ValuesJdbl(b)(p), _ValuesJdbl(b)(p), ._ValuesJdbl(b)(p).Length)
                        Next
                    Else
                        If IsNothing(_ValuesJobj) Then
                            ReDim _ValuesJobj(_BLkNr0)
                        End If
                        _ValuesJobj(b) = New Dictionary(Of Integer, Object(,))
                        _ValuesJobj(b).Add(0, Nothing)
                        For Each p In ._ValuesJobj(b).Keys
                            ' Object pages copy references, so the cell objects themselves are
                            ' shared with the source.
                            ReDim _ValuesJobj(b)(p)(._ValuesJobj(b)(p).GetLength(0) - 1, ._ValuesJobj(b)(p).GetLength(1) - 1)
                            Array.Copy(._ValuesJobj(b)(p), _ValuesJobj(b)(p), ._ValuesJobj(b)(p).Length)
                        Next
                    End If
                Next
            End With

        End Sub

        Default Public Property [ALL](Row As Integer, Col As Integer) As Object
            Get
                Dim blk As Short = _BlkCol(Col) : Dim fpos As Integer = _RowPtr(blk, Row)
                If fpos = 0 Then Return Nothing Else Col = _ColBlk(blk)(Col)
                If _BlkIsDbl(blk) Then Return _ValuesJdbl(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col)
                Return _ValuesJobj(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col)
            End Get
            Set(value As Object)
                Dim blk As Short = _BlkCol(Col) : Col = _ColBlk(blk)(Col)
                Dim fpos As Integer = _RowPtr(blk, Row)
                If fpos = 0 Then
                    ' Writing Nothing to a row with no slot allocates nothing, so clearing an
                    ' empty cell costs no slot.
                    If IsNothing(value) Then Exit Property
                    _Pointer(blk) += 1 : _RowPtr(blk, Row) = _Pointer(blk)
                    fpos = _Pointer(blk)
                    ' A new page is needed only when the slot number is an exact multiple of
                    ' K_PAGES. RowsLimit is checked only here, so up to K_PAGES - 1 slots past it
                    ' are allocated before the exception. With K_PAGES = 100 and a limit of 150,
                    ' slots 101..199 pass and slot 200 throws.
                    If fpos Mod K_PAGES = 0 Then
                        If fpos > RowsLimit Then
                            If Not _IgnoreRowsLimit Then
                                _Pointer(blk) -= 1 : _RowPtr(blk, Row) = 0
                                Throw New BoardServerException(BoardErrorCodes.DBSizeWillOverPass)
                            End If
                        End If
                        If _BlkIsDbl(blk) Then
                            _ValuesJdbl(blk).Add(fpos \ K_PAGES, Nothing)
                            ReDim _ValuesJdbl(blk)(fpos \ K_PAGES)(K_PAGES - 1, _ColNrBlk(blk))
                        Else
                            _ValuesJobj(blk).Add(fpos \ K_PAGES, Nothing)
                            ReDim _ValuesJobj(blk)(fpos \ K_PAGES)(K_PAGES - 1, _ColNrBlk(blk))
                        End If
                    End If
                End If
                ' On a numeric block an Object value is converted to Double, so Nothing stored
                ' into an existing slot becomes 0.
                If _BlkIsDbl(blk) Then
                    _ValuesJdbl(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col) = value
                Else
                    ' Sticky flag. The text scan runs only while Nexel is on and the flag is still
                    ' False. The first text holding both "#" and "[" sets it, and later writes
                    ' skip the scan.
                    If _NexelMultiSheetAsk AndAlso Not _HereLay.NexelMultiSheetNeeded AndAlso Not IsNothing(value) Then
                        Try
                            If value.ToString.Contains("#") AndAlso value.ToString.Contains("[") Then
                                _HereLay.NexelMultiSheetNeeded = True
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                    _ValuesJobj(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Only for columns of numeric blocks, since Object blocks have no Double pages. A row
        ''' without a slot reads as 0.
        ''' </summary>
        Public Property DBL(Row As Integer, Col As Integer) As Double
            Get
                Dim blk As Short = _BlkCol(Col) : Dim fpos As Integer = _RowPtr(blk, Row)
                If fpos = 0 Then Return 0
                Col = _ColBlk(blk)(Col)
                Return _ValuesJdbl(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col)
            End Get
            Set(value As Double)
                Dim blk As Short = _BlkCol(Col) : Col = _ColBlk(blk)(Col)
                Dim fpos As Integer = _RowPtr(blk, Row)
                ' Any write, 0 included, allocates a slot for a row that has none.
                If fpos = 0 Then
                    If IsNothing(value) Then Exit Property
                    _Pointer(blk) += 1 : _RowPtr(blk, Row) = _Pointer(blk)
                    fpos = _Pointer(blk)
                    If fpos Mod K_PAGES = 0 Then
                        If fpos > RowsLimit Then
                            If Not _IgnoreRowsLimit Then _Pointer(blk) -= 1 : _RowPtr(blk, Row) = 0 : Throw New BoardServerException(BoardErrorCodes.DBSizeWillOverPass)
                        End If
                        _ValuesJdbl(blk).Add(fpos \ K_PAGES, Nothing)
                        ReDim _ValuesJdbl(blk)(fpos \ K_PAGES)(K_PAGES - 1, _ColNrBlk(blk))
                    End If
                End If
                _ValuesJdbl(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col) = value
            End Set
        End Property

        ''' <summary>
        ''' A missing row and a stored 0 are treated alike, and zeroShow chooses between 0 and
        ''' Nothing. The 0 comes back boxed as Integer, other values as Double.
        ''' </summary>
        Public Function DBL_or_Nothing_As_Object(Row As Integer, Col As Integer, zeroShow As Boolean) As Object
            Dim blk As Short = _BlkCol(Col) : Dim fpos As Integer = _RowPtr(blk, Row)
            If fpos = 0 Then
                If zeroShow Then Return 0 Else Return Nothing
            End If
            Col = _ColBlk(blk)(Col)
            Dim w As Double = _ValuesJdbl(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col)
            If w = 0 Then
                If zeroShow Then Return 0 Else Return Nothing
            Else
                Return w
            End If
        End Function

        Public Sub Add(Row As Integer, Col As Integer, value As Double)
            ' Adding 0 returns before any slot is allocated.
            If value = 0 Then Exit Sub
            Dim blk As Short = _BlkCol(Col) : Col = _ColBlk(blk)(Col)
            Dim fpos As Integer = _RowPtr(blk, Row)
            If fpos = 0 Then
                _Pointer(blk) += 1 : _RowPtr(blk, Row) = _Pointer(blk)
                fpos = _Pointer(blk)
                If fpos Mod K_PAGES = 0 Then
                    If fpos > RowsLimit Then
                        If Not _IgnoreRowsLimit Then _Pointer(blk) -= 1 : _RowPtr(blk, Row) = 0 : Throw New BoardServerException(BoardErrorCodes.DBSizeWillOverPass)
                    End If
                    _ValuesJdbl(blk).Add(fpos \ K_PAGES, Nothing)
                    ReDim _ValuesJdbl(blk)(fpos \ K_PAGES)(K_PAGES - 1, _ColNrBlk(blk))
                End If
            End If
            _ValuesJdbl(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col) += value
        End Sub

        ''' <summary>
        ''' Adds the value at (Row2, Col2) into (Row1, Col1); the two columns may belong to
        ''' different blocks. A missing or zero source leaves the target untouched and allocates
        ''' nothing.
        ''' </summary>
        Public Sub AddRowCol(Row1 As Integer, Col1 As Integer, Row2 As Integer, Col2 As Integer)
            Dim blk As Short = _BlkCol(Col2) : Dim fpos As Integer = _RowPtr(blk, Row2) : If fpos = 0 Then Exit Sub
            Col2 = _ColBlk(blk)(Col2) : Dim v As Double = _ValuesJdbl(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col2) : If v = 0 Then Exit Sub
            blk = _BlkCol(Col1) : fpos = _RowPtr(blk, Row1) : Col1 = _ColBlk(blk)(Col1)
            If fpos = 0 Then
                _Pointer(blk) += 1 : _RowPtr(blk, Row1) = _Pointer(blk)
                fpos = _Pointer(blk)
                If fpos Mod K_PAGES = 0 Then
                    If fpos > RowsLimit Then
                        If Not _IgnoreRowsLimit Then _Pointer(blk) -= 1 : _RowPtr(blk, Row1) = 0 : Throw New BoardServerException(BoardErrorCodes.DBSizeWillOverPass)
                    End If
                    _ValuesJdbl(blk).Add(fpos \ K_PAGES, Nothing)
                    ReDim _ValuesJdbl(blk)(fpos \ K_PAGES)(K_PAGES - 1, _ColNrBlk(blk))
                End If
            End If
            _ValuesJdbl(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col1) += v
        End Sub

        ''' <summary>
        ''' Copies (Row2, Col2) over (Row1, Col1), both numeric. A zero or missing source clears the
        ''' target only if it already has a slot, and never allocates one for 0.
        ''' </summary>
        Public Sub CopyToRC1fromRC2AsDBL(Row1 As Integer, Col1 As Integer, Row2 As Integer, Col2 As Integer)
            Dim blk As Short = _BlkCol(Col2) : Dim fpos As Integer = _RowPtr(blk, Row2)
            Dim v As Double
            If fpos = 0 Then
                v = 0.0
            Else
                Col2 = _ColBlk(blk)(Col2)
                v = _ValuesJdbl(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col2)
            End If
            blk = _BlkCol(Col1) : fpos = _RowPtr(blk, Row1)
            If v = 0 Then
                Col1 = _ColBlk(blk)(Col1)
                If fpos = 0 Then Exit Sub 'nothing to do...
                _ValuesJdbl(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col1) = 0
            Else
                Col1 = _ColBlk(blk)(Col1)
                If fpos = 0 Then
                    _Pointer(blk) += 1 : _RowPtr(blk, Row1) = _Pointer(blk)
                    fpos = _Pointer(blk)
                    If fpos Mod K_PAGES = 0 Then
                        If fpos > RowsLimit Then
                            If Not _IgnoreRowsLimit Then _Pointer(blk) -= 1 : _RowPtr(blk, Row1) = 0 : Throw New BoardServerException(BoardErrorCodes.DBSizeWillOverPass)
                        End If
                        _ValuesJdbl(blk).Add(fpos \ K_PAGES, Nothing)
                        ReDim _ValuesJdbl(blk)(fpos \ K_PAGES)(K_PAGES - 1, _ColNrBlk(blk))
                    End If
                End If
                _ValuesJdbl(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col1) = v
            End If
        End Sub

        Public Function GetIsNothingALL(Row As Integer, Col As Integer) As Boolean
            Dim blk As Short = _BlkCol(Col)
            ' Numeric blocks always report False here, even for rows without a slot.
            If _BlkIsDbl(blk) Then Return 0
            If _RowPtr(blk, Row) > 0 Then
                Dim fpos As Integer = _RowPtr(blk, Row)
                Col = _ColBlk(blk)(Col)
                Return IsNothing(_ValuesJobj(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col))
            End If
            Return True
        End Function


        ''' <summary>
        ''' True when the row has no slot or the stored value is 0.
        ''' </summary>
        Public Function GetIsNothingDBL(Row As Integer, Col As Integer) As Boolean
            Dim blk As Short = _BlkCol(Col)
            If _RowPtr(blk, Row) > 0 Then
                Dim fpos As Integer = _RowPtr(blk, Row)
                Col = _ColBlk(blk)(Col)
                Return (_ValuesJdbl(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col) = 0)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Clears the value but keeps the slot. Slots are never released, so _Pointer only grows.
        ''' </summary>
        Public Sub SetToNothingALL(Row As Integer, Col As Integer)
            Dim blk As Short = _BlkCol(Col)
            If _RowPtr(blk, Row) > 0 Then
                Dim fpos As Integer = _RowPtr(blk, Row)
                Col = _ColBlk(blk)(Col)
                If _BlkIsDbl(blk) Then
                    _ValuesJdbl(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col) = 0
                    Exit Sub
                End If
                _ValuesJobj(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col) = Nothing
            End If
        End Sub

        Public Sub SetToNothingDBL(Row As Integer, Col As Integer)
            Dim blk As Short = _BlkCol(Col)
            If _RowPtr(blk, Row) > 0 Then
                Dim fpos As Integer = _RowPtr(blk, Row)
                Col = _ColBlk(blk)(Col)
                _ValuesJdbl(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col) = 0
            End If
        End Sub

        ''' <summary>
        ''' Rows without a slot are left alone. Dividing by 0 follows Double rules and yields
        ''' Infinity or NaN rather than an exception.
        ''' </summary>
        Public Sub DevideBy(Row As Integer, Col As Integer, value As Double)
            Dim blk As Short = _BlkCol(Col)
            If _RowPtr(blk, Row) > 0 Then
                Dim fpos As Integer = _RowPtr(blk, Row)
                Col = _ColBlk(blk)(Col)
                _ValuesJdbl(blk)(fpos \ K_PAGES)(fpos Mod K_PAGES, Col) /= value
            End If
        End Sub

    End Class


    <Serializable()> _
    Public Structure BLOCKtype
        Public CoreBlockID As Guid
        Public DDv, DDe As Short
        Public UseIt As Short
        Public Bini, Bend As Integer
        Public AcrDDe As Short
        Public IsRollUpCube As Boolean
        Public QDRdirtyTree, QDRdifferentTrees, QDRsameTreeDownAndAcross As Boolean
        Public TotalBy As Boolean
        Public TotalByLst As String
        <Microsoft.VisualBasic.VBFixedArray(32)> Public FisDDe() As Short
        <Microsoft.VisualBasic.VBFixedArray(32)> Public FisPos() As Short
        <Microsoft.VisualBasic.VBFixedArray(32)> Public Rofs() As Short
        <Microsoft.VisualBasic.VBFixedArray(32)> Public modo() As Short '0/1/2: nop/asinqu/dwndow  --- 2020/03/18: "modo" assumes the values TYP_KNOWN_ORIGIN/TYP_KNOWN/TYP_QUERY/TYP_QUERY_WITHROWS defined in BeamForecasting2.ENUM_BLOCK_MODO enumerator
        <Microsoft.VisualBasic.VBFixedArray(32)> Public TotalByDDe() As Short
        Public tipo As Short '1=table/details, 2 = table with variables, 5=
        Public typ As Short '0: hide, 1: INT, 2: FLOAT, 3: LONG, 4: CURRENCY, 5: TEXT
        Public AlgTyp As Short '1: hide, 2: FORMULA
        Public AsDbl As Boolean
        Public nam, est As String
        Public alg, algNX, algNXtot As String
        Public rev1, rev2, rev3 As String
        Public hdn As String
        Public dec As Short 'decimals
        Public pyear As Short
        Public factor As Double '10^6 in case of k€ ecc
        Public CCmode As Short
        Public red, green As Single
        Public tot As Short : Public TotMode As Short
        Public RowTot As Boolean : Public ColHide As Short
        Public zeroShow As Short
        Public AllowEntry As Boolean
        Public VarianceMode As VarianceModeEnum
        Public DirtyValues As Boolean
        Public EntryFis As Boolean
        '------------------------------------------------------------------------
        '2013/11/27 business challenge projects
        '------------------------------------------------------------------------
        Public BlockFunction As Short '0: raw values, 1: SUM, 2. AVERAGE, 3: STDEV, 4: MAX, 5: MIN
        '------------------------------------------------------------------------
        Public SummaryFunction As Short '----------------> Added 2014/01/09

        Public BlockFunctionAnalytical As BlockStatisticalFunctionProperties 'MUST BE SERIALIZABLE
        Public XlsStats As FarPoint.Win.Spread.Model.DefaultSheetDataModel

        ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''' WHAT HAS TO CONSTITUTE A NEW BLOCKTYPE STRUCTURE? => all modifications that need to be applied when saving layout or document are stored in the block within the LayoutType
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''' WHAT HAS TO CONSTITUTE A NEW BLOCKTYPE STRUCTURE? => all modifications that need to be applied DYNAMICALLY and for good when saving  layout or document are stored in the LayProps
        '------------------------------------------------------------------------
        Public RuleIdx As Short '2020/02/22: notare che "RuleIdx" rimane costante (finché la regola non viene modificata), a differenza di "oLay.RuleDDe" (o "Block[bLIdx].RuleDDe") che di continuo cambia delle variabili DDE "r" creata AD HOC in ogni tipo di DDV.
        ''' <summary>
        ''' Left out of binary serialization, so a deserialized block has oRul = Nothing.
        ''' </summary>
        <NonSerialized()>
        Public oRul As RULES_00.oRulType

        Public RulesOnTotals As Boolean
        Public ReferTo As List(Of UserSelection)

        Public IsRefTo, IsRefQdr As Short
        Public grblockYN As String
        Public ColW, ColWtot As Single
        Public offset, Cycle As Short
        Public Special As Byte
        Public Validation As Byte
        Public ChkBox As Byte
        Public Button As Byte
        Public FiscalYear As Byte
        Public NoCurPer As Byte
        Public EntryValuesLockedBy As Short
        Public EntryTotalsLockedBy As Short
        Public EntryTotalsLockedByRow As Boolean
        Public EntrySuggestBy As Short
        Public IsExpression As Boolean
        Public ExpressionBlockPosOffset As Short
        Public ExpressionBlockPosAsc As Short
        '2012/03/23: introduzione riferimento NEXL-FORMULA a cui  questo BLOCCO fa riferimento
        Public NexelFormulaBlkID As Guid
        Public NexelBlkTarget As Short
        Public NexelMode As Lay_Nexel.NexelBlockModesEnum
        Public NexelFormulas As BoardUtilities.DeepestEntityHashtable  'Contains all the NexelDbProcedures available (without "=" sign and "()" brackets)
        Public BeamBlock As BeamBlock

        '2012/10/04: introdotto concetto di block TwinQDR, usato in 8-22-24
        'il ljock TwinQDR ha due blocchhi figli (cioè quelli che poi verranno effetivamente clonati nel Lancio)
        'il blocco padre è quello invece che rappresenta il valore, ma non ne deriva un vero move
        Public IsTwinQDR As Boolean
        Public IsTwinQDRcandidate As Boolean
        Public QDRonAxisNotRequired As Boolean
        '-------------------------------------------------------------------------------------------
        Public Job_QDR_Needed As Boolean
        Public Job_RFT_TBY As Boolean
        Public oDDv As DDvType

        Public ThisValuePre As Double
        Public ThisValueTypedPre_DBL As Double
        Public ThisValueTypedPre_GT1 As BAR5dataType
        Public ThisValuePreTEN() As Double
        Public ThisValueTypedPreTEN() As JOB_02.BAR5dataType
        Public vSidxPre() As Integer
        Public vSidxPreTEN()() As Integer
        Public vSidxTgtPre() As Integer
        Public vSidxTgtPreTEN()() As Integer
        Public Job_ReferTo As Dictionary(Of Short, TypedPair(Of Short, Integer)) 'DDe, <elemForced, eidx>
        Public Job_TotalBy As Dictionary(Of Short, Short) 'DDeQDR, CrossDDeCalc
        Public IsVirtual As Boolean
        Public IsVirtualTime As Boolean
        Public CalendarSamePeriodDDe As Short

        Public JoinTable() As JoinTableType

        ''' <summary>
        ''' VBFixedArray does not allocate a structure's arrays, so this gives FisDDe, FisPos, Rofs,
        ''' modo and TotalByDDe 33 entries (0..32). Before Initialize those arrays are Nothing,
        ''' factor is 0 and tot is 0.
        ''' </summary>
        Public Sub Initialize()
            ReDim FisDDe(32), FisPos(32), Rofs(32), modo(32), TotalByDDe(32)
            factor = 1.0
            RowTot = True
            tot = -1
            nam = String.Empty
            hdn = String.Empty
            TotMode = 0
        End Sub
    End Structure

    <Serializable()> _
    Public Structure JoinTableType
        Public iBlk As Short
        Public ARRs As List(Of Integer())
        Public VALs As List(Of Double)
    End Structure

#End Region

#Region "CTYPES"

    Public Structure LayPropsIsNexelParamsType
        Public VrowIni As Integer
        Public VrowEnd As Integer
    End Structure


    Public Structure ODEntsType
        Public idx As Integer 'head entity index looking at <dtbENTI> array
        Public SPA As Short 'SPACE = total absolute lenght for all entity/element fields
        Public est As String
        Public Grp As Short 'area to look at to collect values (B1I2)
        Public prim As Boolean 'if manual-ignore or due-to-layout-limit-ignore

        '--------- form screen editing and dragging ------------------
        Public DDe As Short, CurIdx As Integer, CurDes As String
        Public MaxChars As Short 'Allow automeasure based on highest length of elements related to this Entity... use memorized value for performance reasons
        Public MaxWidth As Single
        Public LstIni, LstEnd As Integer
        Public Xper As Decimal
        Public XParent, XChild As Boolean 'hierarchy managed from outside: parent and child determines hierarchy - red: 2 childs below parents
        Public XChildOffs As Short
        Public G3noAll As Boolean
        Public G3period As Short
        '------------------------------------------------------------------
    End Structure


    Public Class LayDrillBWtype
        Public EntityIdx, EntityLessIdx, ElementIdx As Integer
        '-------------------------------------------------------------
        'EntityLessIdx = if More or Equal, then consider P.ElementIdx...
        '-------------------------------------------------------------
        Public UniqueName As String
        Public Sub New()
            UniqueName = String.Empty
        End Sub
    End Class

#End Region

#Region "WTYPES"
    Public Class FilterType
        Public CndBlk As Short
        Public MinValue, MaxValue As Double

        Public Sub New()
            MinValue = K_NULL_CND : MaxValue = K_NULL_CND
            CndBlk = 0
        End Sub
    End Class

#End Region

#Region "LTYPES"
    <Serializable()> _
    Public Structure EWhereLstType
        Public Lst() As String '1 string for each Edim (DDv) of plB
    End Structure
#End Region

#Region "BTYPES"
    Public Class LayoutType
        Public NexelON As Boolean
        Public NexelMultiSheetNeeded As Boolean
        Public NexelToExcelCheckFileMake As Boolean
        Public NexelSummaryInsteadTotal As Boolean
        Public NexelBlkList As Dictionary(Of Short, Short)
        Public NexelVrow() As LayPropsIsNexelParamsType, NexelVcol() As LayPropsIsNexelParamsType
        Public NexelFFlst As New List(Of Lay_Nexel.NexelCellClass)
        Public NexelDbProceduresHashSet As HashSet(Of String)
        Public NexelByRowDDe As Short
        Public NexelByRowEidx As Integer

        Public LayProps As New LayPropsType

        Public MasterGUID As Guid = Guid.Empty 'if layout is not "MASTER" (but LIGHT), it serves as bidirectional-pointer, because is always one-and-only-one MASTER layout associated with LIGHT ones


        Public DrillCur As Short

        Public SortCol As Integer
        Public EntrySaving As Boolean 'avoid recursive double call of EntrySave    
        Public LancioRunning, LancioBreak As Short, LancioBreakErrNr As Integer 'LancioBreak’: when job is running, it was aksed to stop (False: job is running smoothly / True: job is required to stop)
        Public Semaforo As Short 'RFT analysis
        Public LayChange As Short '-1 only refresh: no header member-value rebuilding / 0 check all / 1 force all

        Public NEG() As ODEntType 'global
        Public NEA() As ODEntType 'actual layout
        Public NED() As ODEntType 'detail
        Public NEDjIni() As Integer, NEDjMax As Integer 'actual layout
        Public NEDjIni_Ten()() As Integer, NEDjMax_Ten() As Integer 'actual layout

        Public ValuesCOL() As ValuesCOLtype 'columns headers

        Public IsJOB As Boolean
        Public OBJtype As String, OBJindex As Short
        Public LayTitle As String
        Public Busy As Boolean

        ''''''''''''''''''''''
        'CAMBIO FONDAMENTALE
        ''''''''''''''''''''''
        ' 2012/02/05:
        'in ogni layout possiamo avere fino ad 33 elementi trattati in PARALLELO
        'NON + SOLO ROWS e SOLO COLS, ma ENTITIES / ELEMENTS QUALUNQUE poi VERRANNO ROUTATI SU ROWS E/O SU COLS A SECONDA DELLA PROPRIETà "LAYPAGEOUT" DI CIASCUN ELEMENTO IN GESTIONE
        <Microsoft.VisualBasic.VBFixedArray(32)> Public Ents() As ODEntsType 'Master: ELEMENTS . . . . . SPAZIO per memorizzare i vari ELEMENTS SELEZIONATI
        <Microsoft.VisualBasic.VBFixedArray(32)> Public EntsPark() As ODEntsType 'Master: ELEMENTS . . . . . Identico alla struttura precedente dove un elemento viene però salvato al POSto prestabilto" (inizialmente dai valori di default, ma poi sovrascritti da FLD-NC)... 
        'ENTITIES IN QUESTO LAYOUT SPECIFICO
        Public EntsNr, EntsNrPrim, EntsAcrNr, EntsDwnNr As Short '# ELEMENTS IN QUESTO LAYOUT SPECIFICO (totals on rows/cols)

        Public Block() As BLOCKtype
        Public BlockNr As Short
        Public RowsShowAll, ColsShowAll As Boolean '0 only qdr, 1: show all data
        Public DwnTot As Short '0: total only is on top also on qdr
        <Microsoft.VisualBasic.VBFixedArray(1)> Public RowDisplay() As Short
        Public ColDisplay As Short '0: total only is on top also on qdr
        Public CurColWidth1, CurColWidth2, CurColWidthN, CurColWidthT As Single
        Public CurRowHeight1, CurRowHeightN As Single
        Public DataDwn As Boolean 'True: standard DwnRow QDR (nested tree)     False: Dwn = Cnj1 and Acr = Can

        Public SpreadRN, SpreadCN As Integer
        Public SpreadCat() As Integer
        Public SpreadRatLng(,) As Integer
        Public SpreadRatStr() As String

        'global memo: when creating a copy of the document it is set to FALSE
        Public AllowEntry As Boolean
        'local memo: any entry fis check is done
        Public AllowLogicEntry As Short
        Public DirtyValues As Boolean
        Public DDvEntryTwiceFis As Boolean
        Public DDvEntryTwice As Boolean

        Public ValuesN As ValuesJtype
        Public ValNew As ValuesJtype 'To maintain running sum
        Public ValRat As ValuesJtype 'To manage Entry Rat/Lag (RULES) 
        Public VRowRifeNr As Integer
        Public VRowDic As Concurrent.ConcurrentDictionary(Of Integer, Integer) 'VROW,RIFE
        Public ValuesROW() As ValuesROWtype 'rows data
        Public ThisRow As Integer
        Public ValuesRN, ValuesCN As Integer

        Public LayDrill As Short
        Public LayDrillIdx As Integer
        Public PrintAttr, Maps, Graph As String

        Public SortBlk As Short
        Public SortAscend As Boolean
        Public KeepTop As Integer
        Public KeepTotals As Boolean
        Public CCon As Boolean
        Public CndOr As Boolean 'False <AND> True <OR>
        Public Cnd As List(Of FilterType)
        Public ReadOnly Property CndOn As Boolean
            Get
                ' False both for a Nothing list and for an empty one, so callers need not check
                ' Cnd themselves.
                Return Not IsNothing(Me.Cnd) AndAlso Me.Cnd.Count <> 0
            End Get
        End Property
        Public ClpsMode As Short 'per visualizzare multilev ristretto

        Public TraslaBlk As Integer
        Public WintOn As Short
        Public RuleDDe As Integer
        Public RuleOn As Short
        Public RuleAlg, RuleDat, RuleLag As Boolean
        '''''''''''''''''''''''''''''''''''''''''FINE
        Public LockFmt As Boolean
        Public TotPos As Byte '1 = in alto va SOLO il totale (poi tutto cio' che è qdr) / 0 = la serie degli aggregati viene messa in caes a tutto cio' che è qdr (tipico disegno DOW con group springs with consumption...)
        Public DrillSpecial As String
        Public HTop As Byte ' Not 0 = stabilisce un limite massimo alle rige visibili (QDR non compromessi comunque)
        Public CocStyle As Byte '0: ORIG 1: RIGHE CHIARE/SCURE 2: COL CHIARE/SCURE
        Public RubberByte() As Byte

        Public LaySelect As List(Of UserSelection)

        Public LayDrillBW As List(Of LayDrillBWtype) 'BandWagon management

        'PARALLEL DIMENSION  (IT ATTACHS DOCUMENT L_Doc <> PLANB M_Ver - the pair!)
        Public PD_TrasposeIn As Boolean
        Public PD_Tree As New Dictionary(Of Short, Short) 'Strada,Element
        Public PD_DDe As New Dictionary(Of Short, Short) 'DDe,Strada

        'Object implementing Expression entrance
        Public oRul As RULES_00.oRulType
        Public HasExpressions As Boolean 'Override mode for Rules: values and row mapping
        Public IsInUserCache As Boolean 'IsInUserCache=True means Layout Managed on User Cache
        Public BlockNrAnteExpressions As Short 'It costs quite a lot of time, so IT CAN BE USED WHEN CONSTANT
        Public ContainsTwinQDR As Boolean '----------------> Added 2013/11/08   True if LayoutType " Me " contains at least one block that is a twinQDR
        Public SummaryFunctionNeeded As Boolean '----------------> Added 2014/01/09   True if LayoutType " Me " contains at least one block that has a statistical function and the term "STATISTICS" is written in the head cell
        Public CalendarSamePerioAnyBlock As Boolean

        ''' <summary>
        ''' Resets the per-layout arrays to 33 entries (0..32) and replaces Cnd with an empty list,
        ''' dropping any filters. NEDjIni_Ten is rebuilt with MAPSnr0 + 1 entries only when
        ''' JobRunning_Ten is True; otherwise it keeps its previous value.
        ''' </summary>
        Public Sub Initialize(_h_FLD_NR As Integer, MAPSnr0 As Short, JobRunning_Ten As Boolean)
            LayProps.h_FLD_NR = _h_FLD_NR
            Me.DrillCur = 0
            ReDim NEDjIni(32)
            If JobRunning_Ten Then
                ReDim NEDjIni_Ten(MAPSnr0)
                For id As Short = 0 To MAPSnr0
                    ReDim NEDjIni_Ten(id)(32)
                Next
            End If
            ReDim Ents(32), EntsPark(32), RowDisplay(1)
            Cnd = New List(Of FilterType)
        End Sub

        ''' <summary>
        ''' Maps a spread cell to its block through SpreadCat and ValuesCOL. With no down entities
        ''' and more than one block, the spread column is shifted by one first, so cell.Col = 3
        ''' looks up SpreadCat(4).
        ''' </summary>
        Public Function GetBlockFromSpreadCell(cell As SpreadCellChangedClass) As Short
            Dim col As Integer = cell.Col
            If Me.EntsDwnNr = 0 AndAlso Me.BlockNr > 1 Then
                col += 1
            End If
            Dim cat As Integer = Me.SpreadCat(col)
            Return Me.ValuesCOL(cat).blk
        End Function
    End Class

    Public Class ScreenPropsType
        Public Ents() As ODEntsType 'mette a disposizione delle varie procdure diverse finestre di lavoro.. quante sono le ENTITY?
        Public EntsNr, EntsNrPrim, EntsClicked As Short 'quante sono le when displayed?
        Public G3noAll As Boolean 'valido SOLO per rows che hanno attivata la modalità G3per seq, no total

        ''' <summary>
        ''' Ents gets 33 fresh entries and the counts go back to 0; EntsClicked is not reset.
        ''' </summary>
        Public Sub Initialize()
            ReDim Ents(32)
            EntsNr = 0 : EntsNrPrim = 0
            G3noAll = False
        End Sub

    End Class
#End Region

#Region "MTYPES (from LAYOUT CONTAINER ONLY)"
    <Serializable()> _
    Public Class LayPropsType
        Public h_FLD_NR As Integer
        Public ROWmode() As Short
        Public JarrModNr As Integer
        Public JarrTgt128 As List(Of Decimal())
        Public JarrTgt064 As List(Of Double())
        Public JarrByte() As Byte
        Public JarrByteNeeded As Boolean
        Public QdrDwn(), QdrAcr() As Integer, QdrDwnNr, QdrAcrNr As Integer, StradaH, StradaJ, SubStrada As Short, MayBeEmpty As Boolean 'fuzzy-headers(StradaH) and data for which we accept EMPTY or not (MayBeEmpty)
        Public blk As Short
        Public MyStrada As Short
        Public mNRD, mNRJ As Short 'lunghezza indirizzi entità/elementi per cubo...
        Public SparFile As String
        Public Sparini As Integer
        Public DHpar, DHcnj As Decimal
        Public jarr128 As List(Of Decimal())
        Public jarr064 As List(Of Double())
        Public JarrMod() As Short
        Public nrcnj, nrcnjBit, BaseCRONO As Integer 'quanti slot('ELEMENTS) ci sono per ogni riga?

        Public DataDwnByRowDDe As Short '0 = nessuna proprietà assegnata a livello di sotto report / other = number of tree to be shown
        '-----------------------------------------------------------
        '2015/01/16: Multiple SmartCube Layout
        '-----------------------------------------------------------        
        Public pBuf As Integer 'to manage DataRow for Multiple SmartCubes
        Public InBuf As Integer 'to manage DataRow for Multiple SmartCubes
        '-----------------------------------------------------------
        Public Overloads Function jarrTENredim(nrcnjRounded As Integer) As List(Of ULong())

            ' Splits nrcnjRounded + 1 slots into chunks of K_JARR, so index i sits in chunk i \
            ' K_JARR at position i Mod K_JARR. With K_JARR = 1000, nrcnjRounded = 2500 gives
            ' chunks of 1000, 1000 and 501, and 2000 gives a last chunk of one element. This
            ' overload returns the list and leaves the fields alone.
            Dim Ljarr As New List(Of ULong())
            For iarr As Short = 0 To nrcnjRounded \ K_JARR
                Dim arr() As ULong
                If iarr = nrcnjRounded \ K_JARR Then
                    ReDim arr(nrcnjRounded Mod K_JARR)
                Else
                    ReDim arr(K_JARR - 1)
                End If
                Ljarr.Add(arr)
            Next
            Return Ljarr

        End Function

        Public Overloads Sub jarr064redim(nrcnjRounded As Integer)
            ' Same chunking as jarrTENredim, but it replaces jarr064 and discards its previous
            ' contents.
            jarr064 = New List(Of Double())
            For iarr As Short = 0 To nrcnjRounded \ K_JARR
                Dim arr() As Double
                If iarr = nrcnjRounded \ K_JARR Then
                    ReDim arr(nrcnjRounded Mod K_JARR)
                Else
                    ReDim arr(K_JARR - 1)
                End If
                jarr064.Add(arr)
            Next
        End Sub

        Public Overloads Sub jarr128redim(nrcnjRounded As Integer)
            ' Same chunking as jarrTENredim, but it replaces jarr128 and discards its previous
            ' contents.
            jarr128 = New List(Of Decimal())
            For iarr As Short = 0 To nrcnjRounded \ K_JARR
                Dim arr() As Decimal
                If iarr = nrcnjRounded \ K_JARR Then
                    ReDim arr(nrcnjRounded Mod K_JARR)
                Else
                    ReDim arr(K_JARR - 1)
                End If
                jarr128.Add(arr)
            Next
        End Sub
        Public EWhereLst(32) As EWhereLstType 'obtained from HDDv-vecRVidx0: [Entities] [Selector]  by means of in case - break - end select
        Public pNr(32) As Integer 'obtained by Rvidx search -1
        Public STOsaveVals As Boolean
        Public BLOBtoSave As BoardSharedStructures.BLOBType
        Public CellChanged As List(Of BoardSharedStructures.SpreadCellChangedClass)
        Public OldValues As Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Integer), Double)
    End Class

#End Region

#Region "NRTYPES"
    Public Class oCelType
        Public CellSelSet() As TYPES_DB.selsetType
        Public CellSelSetNr, CellSelSetCur As Short
        Public Sub New()
            CellSelSetNr = 0 : CellSelSetCur = 0
            ReDim CellSelSet(0)
        End Sub
    End Class

#End Region

#Region "ASYNC CLASSES"
    ''' <summary>
    ''' Background alignment of cubes with more than one version. Only those cubes are kept at
    ''' construction, and _AnyMultiVersionCubeFound tells the caller whether any work is left.
    ''' </summary>
    Public Class AlignAsyncClass
        Public oStm As COMMON_TYPES_NET.oStmType
        Public UseFilters As Boolean
        Public ForceAllPages As Boolean
        Public CubeIdxs As List(Of Integer)
        Private WaitForJoin As Boolean
        Public Sub New(_oStm As COMMON_TYPES_NET.oStmType, _UseFilters As Boolean, _ForceAllPages As Boolean, _CubeIdxs As List(Of Integer), ByRef _AnyMultiVersionCubeFound As Boolean, _WaitForJoin As Boolean)
            WaitForJoin = _WaitForJoin
            ' With WaitForJoin the caller's oStm is shared, so the caller sees changes Align makes
            ' to it. Otherwise a new oStm shares only oDtb and oUsr and gets its own session.
            If WaitForJoin Then
                oStm = _oStm
            Else
                oStm = New COMMON_TYPES_NET.oStmType
                oStm.oDtb = _oStm.oDtb
                oStm.oUsr = _oStm.oUsr
                oStm.SessionDTB = New TYPES_DB.clsSessionDTB(_oStm, False)
            End If
            UseFilters = _UseFilters
            ForceAllPages = _ForceAllPages
            _AnyMultiVersionCubeFound = False
            CubeIdxs = New List(Of Integer)
            For Each cubeIdx In _CubeIdxs
                'check that CubeIdx is MULTI-VERSION... (more than one version)
                If oStm.oDtb.HDDv(cubeIdx).Count > 1 Then
                    CubeIdxs.Add(cubeIdx)
                    _AnyMultiVersionCubeFound = True
                End If
            Next
        End Sub
        Public Sub Align(state As System.Object)
            ' oStm.oLay is swapped for the layout GetMyLayout returns and put back in Finally,
            ' also when the sum throws.
            Dim savedLay As LayoutType = oStm.oLay
            Try
                oStm.oLay = NetInterface.GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)
                For Each cubeIdx In CubeIdxs
                    'check that CubeIdx is MULTI-VERSION... (more than one version)
                    If oStm.oDtb.HDDv(cubeIdx).Count > 1 Then
                        Dim toBeAligned As Boolean = False
                        Dim oDDv As DDvType = oStm.oDtb.DDv(oStm.oDtb.DDvBiggestByIdx(cubeIdx).First)
                        If Not oDDv.IsEmpty(False) Then
                            ' The script is rebuilt from scratch, and JobAcrDDe is 0 both before
                            ' and after the sum.
                            oStm.SessionDTB.oScr.Initialize() 'to make JOB script from scratch
                            oStm.SessionDTB.oJob.JobAcrDDe = 0
                            JOB_00.JOBdoSum(oStm, 0, oDDv.nam, 0, UseFilters, False, ForceAllPages)
                            toBeAligned = True
                            oStm.SessionDTB.oJob.JobAcrDDe = 0
                        End If
                        ' InRAM is forced for every version only when a sum ran and the cube has
                        ' tenMode 0.
                        If toBeAligned AndAlso oDDv.tenMode = 0 Then
                            For Each itm In oStm.oDtb.HDDv(cubeIdx)
                                itm.InRAM = True 'forced to be aligned on RAM (for ever...)
                            Next
                        End If
                    End If
                Next
            Catch ex As Exception
            Finally
                oStm.oLay = savedLay
                ' state is optional. When given, it must be an AutoResetEvent, and it is set
                ' whether or not alignment succeeded.
                If Not IsNothing(state) Then DirectCast(state, Threading.AutoResetEvent).Set()
            End Try

        End Sub
    End Class
    ''' <summary>
    ''' Saves edited cells into one target cube on a worker. Cube members for each cell are resolved
    ''' in the constructor, so later selection changes do not affect what is saved.
    ''' </summary>
    Public Class DEntryAsyncAllClass
        Public oStm As COMMON_TYPES_NET.oStmType
        Public oDDvTgt As DDvType
        Public DEntryAsyncLst As List(Of DEntryAsyncOneClass)
        Public CellChanged() As SpreadCellChangedClass
        Public Sub New(_oStm As COMMON_TYPES_NET.oStmType, _oDDv As DDvType, _CellChanged() As SpreadCellChangedClass)
            ' Own oStm and session that share oDtb and oLay with the caller and copy TMPloaded and
            ' tenPagesToAlign.
            oStm = New COMMON_TYPES_NET.oStmType
            oStm.oDtb = _oStm.oDtb : oStm.oLay = _oStm.oLay
            oStm.SessionDTB = New TYPES_DB.clsSessionDTB
            oStm.SessionDTB.TMPloaded = _oStm.SessionDTB.TMPloaded
            oStm.SessionDTB.tenPagesToAlign = _oStm.SessionDTB.tenPagesToAlign
            oDDvTgt = _oDDv
            CellChanged = _CellChanged
            DEntryAsyncLst = New List(Of DEntryAsyncOneClass)
            Dim CubeMembersClickedDic As New Dictionary(Of Short, Integer)
            Dim c As Short
            For d As Short = 1 To oDDvTgt.Dims.nrd
                c = oDDvTgt.Dims.DDe(d)
                ' A dimension is pinned to a member only when DDeInstat is 1 and a single member
                ' is set.
                If _oStm.SessionDTB.DDeInstat(c) = 1 AndAlso _oStm.SessionDTB.DDeSingIdx(c) <> 0 Then CubeMembersClickedDic(c) = _oStm.SessionDTB.DDeSingIdx(c)
            Next
            For Each cell In CellChanged
                Dim vVidx() As Integer = NetInterface.ThisCellGetCubeMembersUsingSpread(oStm, oDDvTgt, cell, CubeMembersClickedDic)
                DEntryAsyncLst.Add(New DEntryAsyncOneClass(cell.NewValue, vVidx))
            Next
        End Sub
        ''' <summary>
        ''' state must be a ManualResetEvent, and it is set in Finally whatever the outcome. Any
        ''' exception makes this return False. The session is disposed at the end, so Save runs once
        ''' per instance.
        ''' </summary>
        Public Function Save(state As System.Object) As Boolean
            Try
                'assign new value to selected cell
                oDDvTgt.SLK_READING.WaitOne() 'Wait that READING is finished
                SyncLock oDDvTgt.SLK_DDV_COUNTERS
                    oDDvTgt.SLK_WRITING.Reset() 'Reset writing to signal that writing is ON
                    oDDvTgt.SLK_WRITING_COUNTER += 1 'add one more request on writing
                End SyncLock
                For Each cl In DEntryAsyncLst
                    RGA_01.DoEntrySaveDoFis(oStm, oDDvTgt, cl.vVidx, cl.NewValDbl, True, False, True)
                Next
                Return True
            Catch ex As Exception
                Return False
            Finally
                ' This fires before SLK_WRITING is released, so a waiter on state can run while
                ' the writing signal is still reset.
                DirectCast(state, Threading.ManualResetEvent).Set() 'used also for dependent (below) cubes to know that Entry Fis End
                SyncLock oDDvTgt.SLK_DDV_COUNTERS
                    ' Clamped at 0 so the count cannot go negative when the increment above never
                    ' ran.
                    oDDvTgt.SLK_WRITING_COUNTER = Math.Max(0, oDDvTgt.SLK_WRITING_COUNTER - 1)
                    If oDDvTgt.SLK_WRITING_COUNTER = 0 Then
                        oDDvTgt.SLK_WRITING.Set() 'Set signal to stop writing
                    End If
                End SyncLock

                oStm.SessionDTB.Dispose() : oStm.SessionDTB = Nothing : oStm = Nothing
            End Try
        End Function
    End Class
    Public Class DEntryAsyncOneClass
        Public NewValDbl As Double
        Public vVidx() As Integer
        Public Sub New(_NewValDbl As Double, _vVidx() As Integer)
            NewValDbl = _NewValDbl : vVidx = _vVidx
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' Block functions (BLOCKtype.BlockFunction) set from the block's function string: Area is
    ''' none, UT (YTD) is 3, FY (YMT) is 4, the moving average 6 and the last value 100.
    ''' </summary>
    Public Enum BlkTyp As Short
        Area = 0
        PyPy = 1
        YTD = 3
        YMT = 4
        YMA = 6
        LastValue = 100
    End Enum

    ''' <summary>
    ''' Block kinds (BLOCKtype.tipo) as the compute pass sees them: numbers, the unknown solved
    ''' for, a cycling list and a constant.
    ''' </summary>
    Public Enum enBlkTipo As Short
        DatoNum = 1
        Incognita = 2
        ListaCiclante = 3
        DatoConstante = 4
    End Enum

    ''' <summary>
    ''' Block kinds (BLOCKtype.tipo): a data value block and a calculated column.
    ''' </summary>
    Public Enum enuBlockType As Short
        DTVttt = 1
        COLcal = 2
    End Enum

    ''' <summary>
    ''' Block kinds (BLOCKtype.tipo) of a procedure's layout: a cube's data block.
    ''' </summary>
    Public Enum BlockTypeEnum As Short
        Cube = 1
    End Enum

    ''' <summary>
    ''' Entry kinds of a block (BLOCKtype.UseIt) as data entry sees them: a single physical value,
    ''' the opposite (logical) entry, and the entry spread over the rows in proportion to their
    ''' previous values.
    ''' </summary>
    Public Enum STMalgEnum As Short
        SINGolo = 1
        OPPOSTO = 2
        ITFRAN = 4
    End Enum

    ''' <summary>
    ''' BLOCKtype.UseIt of a block that reads its cube through the full byte map of the join.
    ''' </summary>
    Public Enum LAY_useIt As Short
        arrByte = 4
    End Enum

    ''' <summary>
    ''' BLOCKtype.pyear of a block without a year offset.
    ''' </summary>
    Public Enum Lay_Pyear As Short
        None = 0
    End Enum

    ''' <summary>
    ''' BLOCKtype.BlockFunction of the function that reads the same period of the previous year.
    ''' </summary>
    Public Enum FUN_CODE As Short
        EventImpact = 2
    End Enum

    ''' <summary>
    ''' Columns of LayoutType.SpreadRatLng for a spread row: member index, entity, row level,
    ''' reverse and direct position of the row's entity, rows since the last break, ValuesROW
    ''' index and row in values.
    ''' </summary>
    Public Enum oSpreadlng As Short
        AcrossEidx = 1
        AcrossDDeidx = 2
        Type = 3
        EpoB = 4
        EpoA = 5
        BreakVert = 6
        ValueRowRef = 7
        RowInValues = 8
    End Enum

    ''' <summary>
    ''' Row-reading modes of a block (LayPropsType.ROWmode) during a job.
    ''' </summary>
    Public Enum ROWmode As Short
        _none = 0
        fullReadAll = 1
        forwarderFiltered = 2
        forwarder = 3
    End Enum

    ''' <summary>
    ''' Letters of ValuesCOLtype.LTVG.
    ''' </summary>
    Public NotInheritable Class lettTV
        Public Const L As String = "L"
        Public Const T As String = "T"
        Public Const V As String = "V"
        Public Const G As String = "G"
    End Class

End Module
