' Reorders the dimension descriptors of a cube's first version by member count, copies that order
' into the cube's other versions according to engine and mode, and stores sparse values in page
' structures for Single, Double, Int16, String and Date. Each page splits a running position _Jinc
' into a chapter key (_Jinc \ oDDv_h_FLD_NR) and an offset (_Jinc Mod oDDv_h_FLD_NR). Each chapter
' keeps a BitArray of occupied offsets plus a packed array with one value per set bit in offset
' order, so a value's slot equals the number of set bits before its offset. Pages are filled
' either densely with EvoAdd and then packed by EvoCompact, or incrementally with Add and AddLast
' on the packed form. MergeUpdateHBMP folds a second page into the first. DDtenResetCubeIdx
' settles the first version's order by calling DDtenResetCubeVer1OrderChanged before it copies
' dimensions into the other versions.
Imports System.Linq.Expressions

Imports BoardSharedStructures
Imports COMMON_TYPES_D
Imports COMMON_TYPES_NET
Imports TYPES_DB

Public Module Z_Test

  ''' <summary>
  ''' The UL suffix on every factor keeps these products in unsigned 64-bit arithmetic at compile
  ''' time; for example 2500000000 × 1000000 gives 2.5 × 10^15, well inside ULong's range.
  ''' </summary>
  Public Const ten_H4J_MIDH As ULong = 2500000000UL * 1000000UL
  Public Const ten_H4J_MIDL As ULong = 250000000UL * 1000UL
  Public Const ten_H4J_BASE As ULong = 2500000UL
  Public Const ten_H3J_MIDL As ULong = 100000000UL * 1000000UL
  Public Const ten_H3J_BASE As ULong = 100000000UL
  Public Const ten_H2J_BASE As ULong = 2000000000UL

  Public Const ten_MAPSnr_DEF As Short = 8
  Public Const ten_MAPSsize_DEF As Integer = 250000

  Public Const ten_CURSOR_GAP As Integer = 2
  ''' <summary>
  ''' Pairs an unsigned 32-bit key with a value of any type; the constructor only copies its two
  ''' arguments into the fields.
  ''' </summary>
  Public Structure tenKeyValPair(Of T)
    Dim Key As UInteger
    Dim Value As T
    Public Sub New(_Key As UInteger, _Value As T)
      Key = _Key
      Value = _Value
    End Sub
  End Structure

  Public tmpDIC_Count As Integer
  Public tmpDIC_Count_EachMAX As Integer

  Public JarrIdxMax_Overall As Integer
  Public JarrIdxMax_Min As Integer
  Public JarrIdxMax_Max As Integer
  Public tenRECS_Count As Integer = 0
  Public tenTotalREAD As Double = 0
  Public tenTotalHBMP As Double = 0
  Public tenPagesKVmin As Integer = Integer.MaxValue
  Public tenPagesKVmax As Integer = 0
  Public tenDIC_CapacityEachChunk As UInteger = 0
  Public tenCursorCollisions As UInteger = 0

  ''' <summary>
  ''' Builds an expression tree that adds two values of T with T's own addition operator and
  ''' compiles it into a delegate. The compile happens on every call, so a caller that adds
  ''' repeatedly should keep the returned delegate. Expression.Add throws InvalidOperationException
  ''' while the tree is built when T defines no addition operator.
  ''' </summary>
  Private Function AddFunctionGeneric(Of T)() As Func(Of T, T, T)
    Dim xp = Expression.Parameter(GetType(T))
    Dim yp = Expression.Parameter(GetType(T))
    Return Expression.Lambda(Of Func(Of T, T, T))(Expression.Add(xp, yp), New ParameterExpression() {xp, yp}).Compile()
  End Function 'AddFunctionGeneric

  ''' <summary>
  ''' The result is chosen from a fixed table. Any typ above 4 gives 1. Otherwise tenMode decides,
  ''' and in modes 1 and 3 nrd decides as well. A tenMode outside 1 to 6 matches no case and reaches
  ''' End Function, so the Short default 0 is returned. Example: typ 2, tenMode 3, nrd 5 skips the
  ''' cases 1, 2, 3 and 4, fails Is &lt; 4, and returns 8 from Case Else.
  ''' </summary>
  Public Function DDtenGetEngineParams_VerNr(typ As Integer, tenMode As Short, nrd As Short) As Short
    If typ > 4 Then
      Return 1
    End If
    Select Case tenMode
      Case 1
        Select Case nrd
          Case 1, 2
            Return 1
        End Select
        Return 2
      Case 2
        Return 4
      Case 6
        Return 2
      Case 3
        ' In mode 3, nrd 1 or 2 gives 1, 3 gives 3, 4 gives 4, and 5 or more gives 8. An nrd below
        ' 1 is caught by Is < 4, which has no body, so execution leaves both Select blocks and the
        ' function returns 0.
        Select Case nrd
          Case 1, 2
            Return 1
          Case 3
            Return 3
          Case 4
            Return 4
          Case Is < 4
          Case Else
            Return 8
        End Select
      Case 4
        Return 2
      Case 5
        Return 6
    End Select
  End Function '== DDtenGetEngineParams_VerNr ==

  ''' <summary>
  ''' Sorts the dimensions of version oDDvVer1 so that entities numbered 10 or less come first, the
  ''' ruled entity comes next, and the rest follow by ascending member count. It writes the new
  ''' order into Dims and into the matching XML record. It returns True only when the stored
  ''' record's order changed and BeXmlDDvSerialize was called. Each return path leaves
  ''' tenDimsAlreadyInOrder matching what happened: True when the order was kept or rebuilt, False
  ''' when a member count is unknown.
  ''' </summary>
  Public Function DDtenResetCubeVer1OrderChanged(oDtb As oDtbType, oDDvVer1 As DDvType, _
                                                 Optional tenDDeIdxItemNr As Dictionary(Of Integer, Integer) = Nothing, _
                                                 Optional ForceEvenIfFilesExist As Boolean = False) As Boolean
    ' The engine is set and the in-order flag cleared before any early exit, so each exit path
    ' starts from the same state.
    oDDvVer1.tenSetDDvEngine(oDDvVer1)
    oDDvVer1.tenDimsAlreadyInOrder = False

    ' Unless forced, a cube that is not empty keeps its current order. The flag is set to True,
    ' nothing is rewritten, and the result is False.
    If (Not ForceEvenIfFilesExist) AndAlso (Not oDDvVer1.IsEmpty(True)) Then
      oDDvVer1.tenDimsAlreadyInOrder = True
      Return False
    End If

    With oDDvVer1.Dims
      Dim Edg_nrd As Dictionary(Of Short, Integer) = New Dictionary(Of Short, Integer)
      Dim thisEidxPresent As Boolean = False

      ' Each dimension is mapped to its entity ex through EntTbl using the absolute value of dms,
      ' because joint dimensions are stored negated. Its member count comes from DDe(ex).ItemNr.
      ' When that is 0, the count is looked up in tenDDeIdxItemNr by DDe(ex).idx, and if that is
      ' also 0 it falls back to xMax.
      For i As Short = 1 To .nrd
        Dim ex As Short = oDtb.EntTbl(Math.Abs(.dms(i)))
        Dim MembrsCount As Integer = oDtb.DDe(ex).ItemNr
        If MembrsCount = 0 AndAlso Not IsNothing(tenDDeIdxItemNr) AndAlso tenDDeIdxItemNr.ContainsKey(oDtb.DDe(ex).idx) Then
          MembrsCount = tenDDeIdxItemNr(oDtb.DDe(ex).idx)
        End If
        If MembrsCount = 0 Then
          MembrsCount = oDtb.DDe(ex).xMax
        End If
        ' If every source still gives 0, the loop stops, the flag stays False and the function
        ' returns False without touching Dims or the XML record.
        If MembrsCount = 0 Then
          thisEidxPresent = True
          Exit For
        End If
        ' Entities numbered 10 or less get -1 so they sort ahead of every counted dimension. Each
        ' ex may appear only once, because Dictionary.Add throws ArgumentException on a duplicate
        ' key.
        If ex <= 10 Then
          Edg_nrd.Add(ex, -1)
        Else
          Edg_nrd.Add(ex, MembrsCount)
        End If
      Next i
      If thisEidxPresent Then
        oDDvVer1.tenDimsAlreadyInOrder = False
        Return False
      End If

      oDDvVer1.tenDimsAlreadyInOrder = True
      ' The ruled entity's weight is forced to 0. It then sorts after the -1 entries but before
      ' any dimension with a positive member count.
      If oDDvVer1.tenRuledEidx > 0 Then
        Dim tmpEx As Short = oDtb.EntTbl(oDDvVer1.tenRuledEidx)
        If Edg_nrd.ContainsKey(tmpEx) Then
          Edg_nrd.Item(tmpEx) = 0
        End If
      End If

      ' LINQ Order By is a stable sort, so equal weights keep the order in which the dimensions
      ' were listed. Example: ex 3, 15 (500 members) and 20 (40 members) get weights -1, 500 and
      ' 40 and sort as 3, 20, 15. If 15 is the ruled entity, its weight becomes 0 and the order
      ' becomes 3, 15, 20.
      Dim srtDs As IOrderedEnumerable(Of KeyValuePair(Of Short, Integer)) = From tPair In Edg_nrd Order By tPair.Value
      Dim srtIdx As List(Of Short) = (From tPair In srtDs Select tPair.Key).ToList()

      Dim srtTemp(.nrd - 1) As Short
      srtTemp = srtIdx.ToArray

      ' srtTemp is zero-based while Dims arrays start at 1, so position i reads srtTemp(i - 1).
      ' Each position gets the entity, its idx as dmh, and a signed idx as dms.
      For i As Short = 1 To .nrd
        .DDe(i) = srtTemp(i - 1)
        .dmh(i) = oDtb.DDe(srtTemp(i - 1)).idx
        ' Positions after nrd_H are flagged as joint and stored with a negated idx. Example: nrd 4
        ' and nrd_H 2 give isj False, False, True, True, and dms idx1, idx2, -idx3, -idx4.
        .isj(i) = (i > .nrd_H)
        If .isj(i) Then
          .dms(i) = -oDtb.DDe(srtTemp(i - 1)).idx
        Else
          .dms(i) = oDtb.DDe(srtTemp(i - 1)).idx
        End If
      Next
    End With

    Dim toberezed As Boolean = False
    Dim tmpDDv As RecordDDv
    ' Takes the first record whose trimmed name and ver both match this version.
    For Each Rec In oDtb.BeXmlDDv.Records
      If Trim(Rec.nam) = Trim(oDDvVer1.nam) AndAlso
         Rec.ver = oDDvVer1.ver Then
        tmpDDv = Rec
        Exit For
      End If
    Next
    ' The record's dms is zero-based and Dims.dms is one-based, hence the i + 1 offset. Every
    ' entry is overwritten, and toberezed notes whether any entry differed.
    For i As Short = 0 To tmpDDv.nrd - 1
      If tmpDDv.dms(i) <> oDDvVer1.Dims.dms(i + 1) Then
        toberezed = True
      End If
      tmpDDv.dms(i) = oDDvVer1.Dims.dms(i + 1)
    Next
    ' The XML is serialized only when the stored order actually changed. In that case the function
    ' returns True, which callers receive as the signal that dependent data must be reset.
    If toberezed Then
      oDtb.BeXmlDDvSerialize()
      Return True
    End If
    Return toberezed
  End Function

  ''' <summary>
  ''' Reorders version 1 of the cube at Idx, reporting through HereResetConjointDo whether its
  ''' stored order changed. It then rebuilds the dimension lists of every other version of that
  ''' cube. Each later version copies version 1's first nrd_H dimensions unchanged and has all
  ''' further positions cleared. Depending on version 1's EngineBit and tenMode, selected joint
  ''' dimensions of version 1 are then copied after the head dimensions and marked as joint.
  ''' </summary>
  Public Sub DDtenResetCubeIdx(oDtb As oDtbType, Idx As Integer, ByRef HereResetConjointDo As Boolean, _
                               ForceEvenIfFilesExist As Boolean)
    Dim oDDvVer1 As DDvType = oDtb.HDDv(Idx)(0)
    HereResetConjointDo = DDtenResetCubeVer1OrderChanged(oDtb, oDDvVer1, , ForceEvenIfFilesExist)

    ' Two-dimension cubes stop after version 1 is reordered; their other versions are left as they
    ' were.
    If oDDvVer1.Dims.nrd = 2 Then
      Return
    End If

    With oDDvVer1
      For j As Short = 1 To (oDtb.HDDv(Idx).Count - 1)
        ' HDDv(Idx)(j).iDDv is an index into oDtb.DDv; j starts at 1 because entry 0 is version 1
        ' itself.
        Dim oDDvVerN As DDvType = oDtb.DDv(oDtb.HDDv(Idx)(j).iDDv)
        oDDvVerN.tenSetDDvEngine(oDDvVer1)
        ' The loop bound .Dims.nrd_H is read under the outer With, so it is version 1's head
        ' count. Inside the inner With, .dmh and the other fields refer to the later version.
        For i As Short = 1 To .Dims.nrd_H
          With oDDvVerN.Dims
            .dmh(i) = oDDvVer1.Dims.dmh(i)
            ' Head dimensions are stored with dms equal to dmh, positive, matching isj False.
            .dms(i) = oDDvVer1.Dims.dmh(i)
            .DDe(i) = oDtb.EntTbl(oDDvVerN.Dims.dmh(i))
            .isj(i) = False
          End With
        Next
        ' Every position from nrd_H + 1 up to 32 is zeroed, so the Dims arrays must reach index
        ' 32. Positions that the engine cases below do not fill stay at 0.
        For ii As Short = (.Dims.nrd_H + 1) To 32
          With oDDvVerN.Dims
            .dmh(ii) = 0
            .dms(ii) = 0
            .isj(ii) = False
            .DDe(ii) = 0
          End With
        Next
      Next

      ' EngineBit and tenMode come from version 1 through the outer With. Engines 10 and 11, and
      ' the listed early-exit modes, leave the later versions with head dimensions only.
      Select Case .EngineBit
        Case CType(10, EngineBit), CType(11, EngineBit)
          Exit Sub

        Case CType(12, EngineBit)
          Select Case .tenMode
            Case 1, 4, 5, 6
              Exit Sub

            ' Engine 12, modes 2 and 3: version 2 takes version 1's first joint dimension (nrd_H +
            ' 1) and version 3 takes its second (nrd_H + 2). Version 4 gets none, so its slot
            ' keeps the 0 written above.
            Case 2, 3
              For j As Short = 1 To (oDtb.HDDv(Idx).Count - 1)
                With oDtb.DDv(oDtb.HDDv(Idx)(j).iDDv)
                  Select Case .ver
                    Case 2
                      .Dims.dmh(.Dims.nrd_H + 1) = oDDvVer1.Dims.dmh(oDDvVer1.Dims.nrd_H + 1)
                    Case 3
                      .Dims.dmh(.Dims.nrd_H + 1) = oDDvVer1.Dims.dmh(oDDvVer1.Dims.nrd_H + 2)
                    Case 4
                  End Select
                  ' Every joint position of this version, up to its own nrd, is rebuilt from dmh:
                  ' dms becomes the negated idx, DDe is looked up through EntTbl and isj is set.
                  ' Example: nrd_H 2 and dmh(3) = 7 give dms(3) = -7 and DDe(3) = EntTbl(7).
                  For Pos As Short = (.Dims.nrd_H + 1) To .Dims.nrd
                    .Dims.dms(Pos) = (-.Dims.dmh(Pos))
                    .Dims.DDe(Pos) = oDtb.EntTbl(.Dims.dmh(Pos))
                    .Dims.isj(Pos) = True
                  Next
                End With
              Next
          End Select

        Case CType(13, EngineBit)
          Select Case .tenMode
            Case 1, 2
              Exit Sub

            ' Engine 13, mode 3: versions 2 to 4 each take two of version 1's joint dimensions,
            ' for example version 3 takes nrd_H + 1 and nrd_H + 3. Versions 5 to 7 take a single
            ' one, and version 8 takes none.
            Case 3
              For j As Short = 1 To (oDtb.HDDv(Idx).Count - 1)
                With oDtb.DDv(oDtb.HDDv(Idx)(j).iDDv)
                  Select Case .ver
                    Case 2
                      .Dims.dmh(.Dims.nrd_H + 1) = oDDvVer1.Dims.dmh(oDDvVer1.Dims.nrd_H + 1)
                      .Dims.dmh(.Dims.nrd_H + 2) = oDDvVer1.Dims.dmh(oDDvVer1.Dims.nrd_H + 2)
                    Case 3
                      .Dims.dmh(.Dims.nrd_H + 1) = oDDvVer1.Dims.dmh(oDDvVer1.Dims.nrd_H + 1)
                      .Dims.dmh(.Dims.nrd_H + 2) = oDDvVer1.Dims.dmh(oDDvVer1.Dims.nrd_H + 3)
                    Case 4
                      .Dims.dmh(.Dims.nrd_H + 1) = oDDvVer1.Dims.dmh(oDDvVer1.Dims.nrd_H + 2)
                      .Dims.dmh(.Dims.nrd_H + 2) = oDDvVer1.Dims.dmh(oDDvVer1.Dims.nrd_H + 3)
                    Case 5
                      .Dims.dmh(.Dims.nrd_H + 1) = oDDvVer1.Dims.dmh(oDDvVer1.Dims.nrd_H + 1)
                    Case 6
                      .Dims.dmh(.Dims.nrd_H + 1) = oDDvVer1.Dims.dmh(oDDvVer1.Dims.nrd_H + 2)
                    Case 7
                      .Dims.dmh(.Dims.nrd_H + 1) = oDDvVer1.Dims.dmh(oDDvVer1.Dims.nrd_H + 3)
                    Case 8
                  End Select
                  For Pos As Short = (.Dims.nrd_H + 1) To .Dims.nrd
                    .Dims.dms(Pos) = (-.Dims.dmh(Pos))
                    .Dims.DDe(Pos) = oDtb.EntTbl(.Dims.dmh(Pos))
                    .Dims.isj(Pos) = True
                  Next
                End With
              Next
          End Select

        Case CType(14, EngineBit)
          Select Case .tenMode
            ' Engine 14, mode 4 copies no joint dimension into any version. The loop only marks
            ' the version's joint positions, built from the dmh values already held there.
            Case 4
              For j As Short = 1 To (oDtb.HDDv(Idx).Count - 1)
                With oDtb.DDv(oDtb.HDDv(Idx)(j).iDDv)
                  Select Case .ver
                  End Select
                  For Pos As Short = (.Dims.nrd_H + 1) To .Dims.nrd
                    .Dims.dms(Pos) = (-.Dims.dmh(Pos))
                    .Dims.DDe(Pos) = oDtb.EntTbl(.Dims.dmh(Pos))
                    .Dims.isj(Pos) = True
                  Next
                End With
              Next
            ' Engine 14, mode 5: version k from 2 to 5 takes version 1's dimension at nrd_H + k -
            ' 1, for example version 4 takes nrd_H + 3. Version 6 takes none.
            Case 5
              For j As Short = 1 To (oDtb.HDDv(Idx).Count - 1)
                With oDtb.DDv(oDtb.HDDv(Idx)(j).iDDv)
                  Select Case .ver
                    Case 2
                      .Dims.dmh(.Dims.nrd_H + 1) = oDDvVer1.Dims.dmh(oDDvVer1.Dims.nrd_H + 1)
                    Case 3
                      .Dims.dmh(.Dims.nrd_H + 1) = oDDvVer1.Dims.dmh(oDDvVer1.Dims.nrd_H + 2)
                    Case 4
                      .Dims.dmh(.Dims.nrd_H + 1) = oDDvVer1.Dims.dmh(oDDvVer1.Dims.nrd_H + 3)
                    Case 5
                      .Dims.dmh(.Dims.nrd_H + 1) = oDDvVer1.Dims.dmh(oDDvVer1.Dims.nrd_H + 4)
                    Case 6
                  End Select
                  For Pos As Short = (.Dims.nrd_H + 1) To .Dims.nrd
                    .Dims.dms(Pos) = (-.Dims.dmh(Pos))
                    .Dims.DDe(Pos) = oDtb.EntTbl(.Dims.dmh(Pos))
                    .Dims.isj(Pos) = True
                  Next
                End With
              Next
          End Select
      End Select
    End With
  End Sub

  '================================================================
  '==========90 TEN ENGINE ROUTINES [P A G E S] ===================
  '================================================================

  Public Sub tenAlignHDDv(oStm As oStmType, DDvIdx As Integer, ForceAllPages As Boolean)
    ' Aligns the pages of every version of cube DDvIdx except version 1, and only does so when the
    ' cube has more than one entry. The descriptor with EngineBit 10 is passed to Align on its own
    ' and the rest are passed as a list; if several have engine 10, the last one seen is used.
    ' Afterwards, if the first entry holds data, every non-version-1 descriptor is marked as
    ' loaded in memory.
    Dim HDDv_iDDv1 As DDvType
    If oStm.oDtb.HDDv(DDvIdx).Count() > 1 Then
      Dim oDDvLstExclMode1 As List(Of DDvType) = New List(Of DDvType)
      For Each oDDvVer1 As DDvType In oStm.oDtb.HDDv(DDvIdx)
        If oDDvVer1.ver = 1 Then
          Continue For
        End If
        If oDDvVer1.EngineBit = CType(10, EngineBit) Then
          HDDv_iDDv1 = oDDvVer1
        Else
          oDDvLstExclMode1.Add(oDDvVer1)
        End If
      Next oDDvVer1
      ' Without a session list of pages to align, all pages are aligned. ForceAllPages is ByVal,
      ' so the caller's value is unchanged.
      If IsNothing(oStm.SessionDTB.tenPagesToAlign) Then
        ForceAllPages = True
      End If
      ' Alignment is driven by the BAR5TEN object of the cube's first HDDv entry, whatever its
      ' engine.
      oStm.oDtb.HDDv(DDvIdx)(0).BAR5TEN.Align(oDDvLstExclMode1, HDDv_iDDv1, ForceAllPages, oStm.SessionDTB.tenPagesToAlign)
      If Not oStm.oDtb.HDDv(DDvIdx)(0).IsEmpty(False) Then
        For Each oDDvVer1 As DDvType In oStm.oDtb.HDDv(DDvIdx)
          If oDDvVer1.ver = 1 Then
            Continue For
          End If
          oDDvVer1.InRAMok = True
        Next oDDvVer1
      End If
    End If
  End Sub 'tenAlignHDDv

  '==========90 TEN ENGINE BAR_Page_Type_Stat_KeyVal chapter types ===================
  Public Class BAR5TENchapterTypeS
    ''' <summary>
    ''' A chapter's bits mark which offsets hold a value. vals holds those values in offset order,
    ''' one per set bit, except while EvoAdd is filling it densely with one slot per offset before
    ''' EvoCompact packs it.
    ''' </summary>
    Public bits As BitArray
    Public vals() As Single
    Public Sub New(_bits As BitArray, _vals As Single())
      bits = _bits
      vals = _vals
    End Sub
  End Class

  Public Class BAR5TENchapterTypeD
    ''' <summary>
    ''' Same layout as the Single chapter, holding Double values.
    ''' </summary>
    Public bits As BitArray
    Public vals() As Double
    Public Sub New(_bits As BitArray, _vals As Double())
      bits = _bits
      vals = _vals
    End Sub
  End Class

  Public Class BAR5TENchapterTypeI
    ''' <summary>
    ''' Same layout as the Single chapter, holding Int16 values.
    ''' </summary>
    Public bits As BitArray
    Public vals() As Int16
    Public Sub New(_bits As BitArray, _vals As Int16())
      bits = _bits
      vals = _vals
    End Sub
  End Class

  Public Class BAR5TENchapterTypeT1
    ''' <summary>
    ''' Same layout as the Single chapter, holding strings; a null or empty string counts as absent.
    ''' </summary>
    Public bits As BitArray
    Public vals() As String
    Public Sub New(_bits As BitArray, _vals As String())
      bits = _bits
      vals = _vals
    End Sub
  End Class

  Public Class BAR5TENchapterTypeG
    ''' <summary>
    ''' Same layout as the Single chapter, holding dates; DateTime.MinValue counts as absent.
    ''' </summary>
    Public bits As BitArray
    Public vals() As Date
    Public Sub New(_bits As BitArray, _vals As Date())
      bits = _bits
      vals = _vals
    End Sub
  End Class


  '==========90 TEN ENGINE BAR_Page_Type_Stat_KeyVal Single ===================
  Public Structure BAR5TENpageTypeS
    ''' <summary>
    ''' Maps chapter number (_Jinc \ oDDv_h_FLD_NR) to its chapter. Because the page is a Structure,
    ''' copying it copies only the dictionary references, so both copies see and change the same
    ''' chapters.
    ''' </summary>
    Public cptr As Dictionary(Of Integer, BAR5TENchapterTypeS)
    ''' <summary>
    ''' Highest offset added through Add for each chapter. Chapters created by EvoAdd, AddLast or a
    ''' merge have no entry here, so Add relies on the caller's AddedLast flag for them.
    ''' </summary>
    Private LastOff As Dictionary(Of Integer, Integer) '< put by Add()
    ''' <summary>
    ''' Chapter width, that is the number of offsets and bits per chapter; oDDv_h_FLD_UB is the last
    ''' offset, width minus 1.
    ''' </summary>
    Private oDDv_h_FLD_NR As Integer
    Private oDDv_h_FLD_UB As Integer

    Public Sub New(_oDDv_h_FLD_NR As Integer)
      cptr = New Dictionary(Of Integer, BAR5TENchapterTypeS)
      LastOff = New Dictionary(Of Integer, Integer)
      oDDv_h_FLD_NR = _oDDv_h_FLD_NR
      oDDv_h_FLD_UB = _oDDv_h_FLD_NR - 1
    End Sub

    ''' <summary>
    ''' The capacity only presizes the chapter dictionary; LastOff grows on demand.
    ''' </summary>
    Public Sub New(_oDDv_h_FLD_NR As Integer, _Capacity As Integer)
      cptr = New Dictionary(Of Integer, BAR5TENchapterTypeS)(_Capacity)
      LastOff = New Dictionary(Of Integer, Integer)
      oDDv_h_FLD_NR = _oDDv_h_FLD_NR
      oDDv_h_FLD_UB = _oDDv_h_FLD_NR - 1
    End Sub

    ''' <summary>
    ''' Dense accumulation: the chapter's vals has one slot per offset and repeated positions are
    ''' summed. Bits are not set here; EvoCompact derives them from the non-zero slots. Example:
    ''' width 64 and _Jinc 130 add into chapter 2, offset 2.
    ''' </summary>
    Public Sub EvoAdd(_Jinc As UInteger, _Value As Single)
      Dim idx0 As Integer = _Jinc \ oDDv_h_FLD_NR
      Dim hoCurtNo As UInteger = _Jinc Mod oDDv_h_FLD_NR
      If Not cptr.ContainsKey(idx0) Then
        Dim bits As BitArray = New BitArray(oDDv_h_FLD_NR)
        Dim vals(oDDv_h_FLD_UB) As Single
        cptr(idx0) = New BAR5TENchapterTypeS(bits, vals)
      End If
      cptr(idx0).vals(hoCurtNo) += _Value
    End Sub

    ''' <summary>
    ''' Packs each dense chapter in place: every non-zero slot sets its bit and moves to the next
    ''' free packed slot. The write index never passes the read index, so no value is overwritten
    ''' before it is read. Example: slots [0, 5, 0, 7] become bits at offsets 1 and 3 with vals [5,
    ''' 7]. A chapter of all zeros stays in cptr with an empty array.
    ''' </summary>
    Public Sub EvoCompact()
      For Each idx0 As Integer In cptr.Keys
        Dim HBMPchapter As BAR5TENchapterTypeS = cptr(idx0)
        Dim tenCurtElem As Short = -1
        ' pos and tenCurtElem are Short, so the chapter width has to stay within the Short range.
        For pos As Short = 0 To oDDv_h_FLD_UB
          If HBMPchapter.vals(pos) <> 0.0 Then
            HBMPchapter.bits(pos) = True
            tenCurtElem += 1
            HBMPchapter.vals(tenCurtElem) = HBMPchapter.vals(pos)
          End If
        Next pos
        Array.Resize(HBMPchapter.vals, tenCurtElem + 1)
        ' Array.Resize produces a new array, so it is stored back on the chapter object. This
        ' changes the object, not the dictionary, so the enumeration over Keys remains valid.
        cptr(idx0).vals = HBMPchapter.vals
      Next idx0

    End Sub

    ''' <summary>
    ''' Like EvoCompact, but it scans the chapter's current vals length instead of the full width.
    ''' It also drops chapters with no non-zero value, and returns True while at least one chapter
    ''' remains.
    ''' </summary>
    Public Function EvoCompactExistingVals() As Boolean
      Dim HBMPtoRemove As List(Of Integer) = New List(Of Integer)
      For Each idx0 As Integer In cptr.Keys
        Dim HBMPchapter As BAR5TENchapterTypeS = cptr(idx0)
        Dim tenCurtElem As Short = -1
        For pos As Short = 0 To HBMPchapter.vals.Count - 1
          If HBMPchapter.vals(pos) <> 0.0 Then
            HBMPchapter.bits(pos) = True
            tenCurtElem += 1
            HBMPchapter.vals(tenCurtElem) = HBMPchapter.vals(pos)
          End If
        Next pos
        If tenCurtElem = -1 Then
          HBMPtoRemove.Add(idx0)
          Continue For
        End If
        Array.Resize(HBMPchapter.vals, tenCurtElem + 1)
        cptr(idx0).vals = HBMPchapter.vals
      Next idx0
      ' Removal waits until after the scan, because removing keys from a Dictionary while
      ' enumerating its Keys throws InvalidOperationException.
      For Each idx0 As Integer In HBMPtoRemove
        cptr.Remove(idx0)
      Next idx0
      Return (cptr.Count <> 0)
    End Function

    ''' <summary>
    ''' Writes one value into the packed form. A new chapter, or an offset beyond the chapter's
    ''' recorded LastOff, is treated as an append. Otherwise the value's slot is found by counting
    ''' set bits before its offset. Replace overwrites and plain mode adds. GtZero False deletes an
    ''' existing entry regardless of _Value, while GtZero True allows a missing entry to be
    ''' inserted. RemoveThisPage is set when deleting the last value of the last chapter.
    ''' </summary>
    Public Sub Add(_Jinc As UInteger, _Value As Single, AddedLast As Boolean, Replace As Boolean, GtZero As Boolean, ByRef RemoveThisPage As Boolean)
      Dim idx0 As Integer = _Jinc \ oDDv_h_FLD_NR
      Dim hoCurtNo As UInteger = _Jinc Mod oDDv_h_FLD_NR
      If Not cptr.ContainsKey(idx0) Then
        Dim _bits As BitArray = New BitArray(oDDv_h_FLD_NR)
        Dim _vals() As Single = New Single() {}
        cptr(idx0) = New BAR5TENchapterTypeS(_bits, _vals)
        LastOff(idx0) = hoCurtNo
        AddedLast = True
      ElseIf LastOff.ContainsKey(idx0) AndAlso hoCurtNo > LastOff(idx0) Then
        LastOff(idx0) = hoCurtNo
        AddedLast = True
      End If
      ' An append requires the offset to be at or after every set bit, so its value belongs at the
      ' end of vals. If the offset is already set, it must be the last element, and the value is
      ' added to it.
      If AddedLast Then
        If cptr(idx0).bits(hoCurtNo) Then
          cptr(idx0).vals(cptr(idx0).vals.Length - 1) += _Value
        Else
          Dim new_vals() As Single = cptr(idx0).vals
          Array.Resize(new_vals, new_vals.Length + 1)
          new_vals(new_vals.Length - 1) = _Value
          cptr(idx0).bits(hoCurtNo) = True
          ' The grown array is stored in a new chapter object that shares the same BitArray, whose
          ' bit was just set.
          cptr(idx0) = New BAR5TENchapterTypeS(cptr(idx0).bits, new_vals)
        End If
      Else
        ' The slot index is the number of set bits before the offset; this costs one bit test per
        ' lower offset.
        Dim hoCurtElem As Integer = 0
        For pos As Integer = 0 To (hoCurtNo - 1)
          If cptr(idx0).bits(pos) Then
            hoCurtElem += 1
          End If
        Next pos
        If cptr(idx0).bits(hoCurtNo) Then
          If Replace Then
            cptr(idx0).vals(hoCurtElem) = _Value
            ' With GtZero False, an existing entry is deleted after being written: a chapter
            ' holding only this value is removed whole, otherwise the bit is cleared and later
            ' values shift down.
            If Not GtZero Then
              If cptr(idx0).vals.Length = 1 Then
                cptr.Remove(idx0)
                If cptr.Count = 0 Then
                  RemoveThisPage = True
                  Exit Sub
                End If
              Else
                cptr(idx0).bits(hoCurtNo) = False
                Dim new_vals() As Single = cptr(idx0).vals
                ' Array.Copy handles the overlap within one array correctly. Example: vals [a, b,
                ' c] with slot 1 removed become [a, c, c] after the copy and [a, c] after the
                ' resize.
                Array.Copy(new_vals, hoCurtElem + 1, new_vals, hoCurtElem, new_vals.Length - hoCurtElem - 1)
                Array.Resize(new_vals, new_vals.Length - 1)
                cptr(idx0) = New BAR5TENchapterTypeS(cptr(idx0).bits, new_vals)
              End If
            End If
          Else
            cptr(idx0).vals(hoCurtElem) += _Value
          End If
        ElseIf GtZero Then
          ' Insertion grows the array first, then shifts the tail right by one. Example: bits at
          ' offsets 2, 5, 9 with vals [a, b, c] and a new offset 7 give slot 2 and vals [a, b,
          ' new, c].
          Dim new_vals() As Single = cptr(idx0).vals
          Array.Resize(new_vals, new_vals.Length + 1)
          Array.Copy(new_vals, hoCurtElem, new_vals, hoCurtElem + 1, new_vals.Length - hoCurtElem - 1)
          new_vals(hoCurtElem) = _Value
          cptr(idx0).bits(hoCurtNo) = True
          cptr(idx0) = New BAR5TENchapterTypeS(cptr(idx0).bits, new_vals)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Appends without tracking LastOff. The caller must supply offsets in rising order within each
    ''' chapter, because the value always goes to or onto the last element. When the offset is
    ''' already set, MergeMode overwrites the last value and otherwise adds to it.
    ''' </summary>
    Public Sub AddLast(_Jinc As UInteger, _Value As Single, MergeMode As Boolean)
      Dim idx0 As Integer = _Jinc \ oDDv_h_FLD_NR
      Dim hoCurtNo As UInteger = _Jinc Mod oDDv_h_FLD_NR
      If Not cptr.ContainsKey(idx0) Then
        Dim bits As BitArray = New BitArray(oDDv_h_FLD_NR)
        Dim vals() As Single = New Single() {}
        cptr(idx0) = New BAR5TENchapterTypeS(bits, vals)
      End If
      If cptr(idx0).bits(hoCurtNo) Then
        If MergeMode Then
          cptr(idx0).vals(cptr(idx0).vals.Length - 1) = _Value
        Else
          cptr(idx0).vals(cptr(idx0).vals.Length - 1) += _Value
        End If
      Else
        Dim new_vals() As Single = cptr(idx0).vals
        Array.Resize(new_vals, new_vals.Length + 1)
        new_vals(new_vals.Length - 1) = _Value
        cptr(idx0).bits(hoCurtNo) = True
        cptr(idx0) = New BAR5TENchapterTypeS(cptr(idx0).bits, new_vals)
      End If
      cptr(idx0).bits(hoCurtNo) = True
    End Sub

    ''' <summary>
    ''' Merges a newer page into this one. For chapters present in both, it walks every offset once
    ''' with three running slot counters: one in the old values, one in the new values and one in
    ''' the merged result. The new value wins where both are set, and a new zero deletes the entry.
    ''' Values present only in the new page are added and values present only in the old page are
    ''' kept. Example: old bits {1, 4} with [10, 40] merged with new bits {4, 6} with [0, 60] give
    ''' bits {1, 6} with [10, 60].
    ''' </summary>
    Public Sub MergeUpdateHBMP(hbmpNEW As BAR5TENpageTypeS)
      ' The keys are copied first, because assigning cptr(idx0) inside the loop changes the
      ' dictionary, and that would invalidate an enumerator over Keys.
      Dim idx0s() As Integer = cptr.Keys.ToArray
      For idx = 0 To idx0s.Length - 1
        Dim idx0 As Integer = idx0s(idx)
        If hbmpNEW.cptr.ContainsKey(idx0) Then
          Dim cptrX As BAR5TENchapterTypeS = cptr(idx0)
          Dim oChpN As BAR5TENchapterTypeS = hbmpNEW.cptr(idx0)
          Dim tenCurtElem1 As Short = -1
          Dim tenCurtElem2 As Short = -1
          Dim tenCurtElem As Short = -1
          ' oBitsX is the old chapter's own BitArray and is changed in place, so the old chapter
          ' object sees the new bits immediately.
          Dim oBitsX As BitArray = cptrX.bits
          Dim oBitsN As BitArray = oChpN.bits
          ' Sized for the worst case of no shared offsets, then trimmed to the values actually
          ' written.
          Dim cptrMERGED(cptrX.vals.Count() + oChpN.vals.Count() - 1) As Single
          For pos As Int16 = 0 To oDDv_h_FLD_UB
            If oBitsX(pos) Then
              tenCurtElem1 += 1
            End If
            If oBitsN(pos) Then
              tenCurtElem2 += 1
            End If
            If oBitsX(pos) And oBitsN(pos) Then
              If oChpN.vals(tenCurtElem2) = 0 Then
                oBitsX(pos) = False
              Else
                tenCurtElem += 1
                cptrMERGED(tenCurtElem) = oChpN.vals(tenCurtElem2)
              End If
            Else
              If oBitsN(pos) Then
                tenCurtElem += 1
                oBitsX(pos) = True
                cptrMERGED(tenCurtElem) = oChpN.vals(tenCurtElem2)
              Else
                If oBitsX(pos) Then
                  tenCurtElem += 1
                  cptrMERGED(tenCurtElem) = cptrX.vals(tenCurtElem1)
                End If
              End If
            End If
          Next pos
          ' When no value survives, the chapter object is not replaced.
          If tenCurtElem = -1 Then
            Continue For
          End If
          ReDim Preserve cptrMERGED(tenCurtElem)
          cptr(idx0) = New BAR5TENchapterTypeS(oBitsX, cptrMERGED)
        End If
      Next idx
      ' Chapters found only in the new page are added by reference, so both pages then share those
      ' chapter objects.
      For Each idx0 As Integer In hbmpNEW.cptr.Keys
        If Not cptr.ContainsKey(idx0) Then
          cptr.Add(idx0, hbmpNEW.cptr(idx0))
        End If
      Next idx0
    End Sub
  End Structure

  '==========90 TEN ENGINE BAR_Page_Type_Stat_KeyVal Double ===================
  Public Structure BAR5TENpageTypeD
    ''' <summary>
    ''' Same layout and algorithms as the Single page, holding Double values.
    ''' </summary>
    Public cptr As Dictionary(Of Integer, BAR5TENchapterTypeD)
    Private LastOff As Dictionary(Of Integer, Integer) '< put by Add()
    Private oDDv_h_FLD_NR As Integer
    Private oDDv_h_FLD_UB As Integer

    Public Sub New(_oDDv_h_FLD_NR As Integer)
      cptr = New Dictionary(Of Integer, BAR5TENchapterTypeD)
      LastOff = New Dictionary(Of Integer, Integer)
      oDDv_h_FLD_NR = _oDDv_h_FLD_NR
      oDDv_h_FLD_UB = _oDDv_h_FLD_NR - 1
    End Sub

    Public Sub New(_oDDv_h_FLD_NR As Integer, _Capacity As Integer)
      cptr = New Dictionary(Of Integer, BAR5TENchapterTypeD)(_Capacity)
      LastOff = New Dictionary(Of Integer, Integer)
      oDDv_h_FLD_NR = _oDDv_h_FLD_NR
      oDDv_h_FLD_UB = _oDDv_h_FLD_NR - 1
    End Sub

    ''' <summary>
    ''' Sums Double values into the dense slot for the offset; EvoCompact later sets the bits.
    ''' </summary>
    Public Sub EvoAdd(_Jinc As UInteger, _Value As Double)
      Dim idx0 As Integer = _Jinc \ oDDv_h_FLD_NR
      Dim hoCurtNo As UInteger = _Jinc Mod oDDv_h_FLD_NR
      If Not cptr.ContainsKey(idx0) Then
        Dim bits As BitArray = New BitArray(oDDv_h_FLD_NR)
        Dim vals(oDDv_h_FLD_UB) As Double
        cptr(idx0) = New BAR5TENchapterTypeD(bits, vals)
      End If
      cptr(idx0).vals(hoCurtNo) += _Value
    End Sub

    Public Sub EvoCompact()
      For Each idx0 As Integer In cptr.Keys
        Dim HBMPchapter As BAR5TENchapterTypeD = cptr(idx0)
        Dim tenCurtElem As Short = -1
        For pos As Short = 0 To oDDv_h_FLD_UB
          If HBMPchapter.vals(pos) <> 0.0 Then
            HBMPchapter.bits(pos) = True
            tenCurtElem += 1
            HBMPchapter.vals(tenCurtElem) = HBMPchapter.vals(pos)
          End If
        Next pos
        Array.Resize(HBMPchapter.vals, tenCurtElem + 1)
        cptr(idx0).vals = HBMPchapter.vals
      Next idx0

    End Sub

    ''' <summary>
    ''' Packs non-zero values, drops empty chapters after the scan, and returns True while chapters
    ''' remain.
    ''' </summary>
    Public Function EvoCompactExistingVals() As Boolean
      Dim HBMPtoRemove As List(Of Integer) = New List(Of Integer)
      For Each idx0 As Integer In cptr.Keys
        Dim HBMPchapter As BAR5TENchapterTypeD = cptr(idx0)
        Dim tenCurtElem As Short = -1
        For pos As Short = 0 To HBMPchapter.vals.Count - 1
          If HBMPchapter.vals(pos) <> 0.0 Then
            HBMPchapter.bits(pos) = True
            tenCurtElem += 1
            HBMPchapter.vals(tenCurtElem) = HBMPchapter.vals(pos)
          End If
        Next pos
        If tenCurtElem = -1 Then
          HBMPtoRemove.Add(idx0)
          Continue For
        End If
        Array.Resize(HBMPchapter.vals, tenCurtElem + 1)
        cptr(idx0).vals = HBMPchapter.vals
      Next idx0
      For Each idx0 As Integer In HBMPtoRemove
        cptr.Remove(idx0)
      Next idx0
      Return (cptr.Count <> 0)
    End Function

    ''' <summary>
    ''' Same append, replace, accumulate, delete and insert rules as the Single page's Add.
    ''' </summary>
    Public Sub Add(_Jinc As UInteger, _Value As Double, AddedLast As Boolean, Replace As Boolean, GtZero As Boolean, ByRef RemoveThisPage As Boolean)
      Dim idx0 As Integer = _Jinc \ oDDv_h_FLD_NR
      Dim hoCurtNo As UInteger = _Jinc Mod oDDv_h_FLD_NR
      If Not cptr.ContainsKey(idx0) Then
        Dim _bits As BitArray = New BitArray(oDDv_h_FLD_NR)
        Dim _vals() As Double = New Double() {}
        cptr(idx0) = New BAR5TENchapterTypeD(_bits, _vals)
        LastOff(idx0) = hoCurtNo
        AddedLast = True
      ElseIf LastOff.ContainsKey(idx0) AndAlso hoCurtNo > LastOff(idx0) Then
        LastOff(idx0) = hoCurtNo
        AddedLast = True
      End If
      If AddedLast Then
        If cptr(idx0).bits(hoCurtNo) Then
          cptr(idx0).vals(cptr(idx0).vals.Length - 1) += _Value
        Else
          Dim new_vals() As Double = cptr(idx0).vals
          Array.Resize(new_vals, new_vals.Length + 1)
          new_vals(new_vals.Length - 1) = _Value
          cptr(idx0).bits(hoCurtNo) = True
          cptr(idx0) = New BAR5TENchapterTypeD(cptr(idx0).bits, new_vals)
        End If
      Else
        Dim hoCurtElem As Integer = 0
        For pos As Integer = 0 To (hoCurtNo - 1)
          If cptr(idx0).bits(pos) Then
            hoCurtElem += 1
          End If
        Next pos
        If cptr(idx0).bits(hoCurtNo) Then
          If Replace Then
            cptr(idx0).vals(hoCurtElem) = _Value
            If Not GtZero Then
              If cptr(idx0).vals.Length = 1 Then
                cptr.Remove(idx0)
                If cptr.Count = 0 Then
                  RemoveThisPage = True
                  Exit Sub
                End If
              Else
                cptr(idx0).bits(hoCurtNo) = False
                Dim new_vals() As Double = cptr(idx0).vals
                Array.Copy(new_vals, hoCurtElem + 1, new_vals, hoCurtElem, new_vals.Length - hoCurtElem - 1)
                Array.Resize(new_vals, new_vals.Length - 1)
                cptr(idx0) = New BAR5TENchapterTypeD(cptr(idx0).bits, new_vals)
              End If
            End If
          Else
            cptr(idx0).vals(hoCurtElem) += _Value
          End If
        ElseIf GtZero Then
          Dim new_vals() As Double = cptr(idx0).vals
          Array.Resize(new_vals, new_vals.Length + 1)
          Array.Copy(new_vals, hoCurtElem, new_vals, hoCurtElem + 1, new_vals.Length - hoCurtElem - 1)
          new_vals(hoCurtElem) = _Value
          cptr(idx0).bits(hoCurtNo) = True
          cptr(idx0) = New BAR5TENchapterTypeD(cptr(idx0).bits, new_vals)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Rising offsets within each chapter are required; MergeMode overwrites an already set last
    ''' value and otherwise adds to it.
    ''' </summary>
    Public Sub AddLast(_Jinc As UInteger, _Value As Double, MergeMode As Boolean)
      Dim idx0 As Integer = _Jinc \ oDDv_h_FLD_NR
      Dim hoCurtNo As UInteger = _Jinc Mod oDDv_h_FLD_NR
      If Not cptr.ContainsKey(idx0) Then
        Dim bits As BitArray = New BitArray(oDDv_h_FLD_NR)
        Dim vals() As Double = New Double() {}
        cptr(idx0) = New BAR5TENchapterTypeD(bits, vals)
      End If
      If cptr(idx0).bits(hoCurtNo) Then
        If MergeMode Then
          cptr(idx0).vals(cptr(idx0).vals.Length - 1) = _Value
        Else
          cptr(idx0).vals(cptr(idx0).vals.Length - 1) += _Value
        End If
      Else
        Dim new_vals() As Double = cptr(idx0).vals
        Array.Resize(new_vals, new_vals.Length + 1)
        new_vals(new_vals.Length - 1) = _Value
        cptr(idx0).bits(hoCurtNo) = True
        cptr(idx0) = New BAR5TENchapterTypeD(cptr(idx0).bits, new_vals)
      End If
      cptr(idx0).bits(hoCurtNo) = True
    End Sub

    ''' <summary>
    ''' A new value of 0 at an offset set in both pages deletes that entry; otherwise the new page's
    ''' values win.
    ''' </summary>
    Public Sub MergeUpdateHBMP(hbmpNEW As BAR5TENpageTypeD)
      Dim idx0s() As Integer = cptr.Keys.ToArray
      For idx = 0 To idx0s.Length - 1
        Dim idx0 As Integer = idx0s(idx)
        If hbmpNEW.cptr.ContainsKey(idx0) Then
          Dim cptrX As BAR5TENchapterTypeD = cptr(idx0)
          Dim oChpN As BAR5TENchapterTypeD = hbmpNEW.cptr(idx0)
          Dim tenCurtElem1 As Short = -1
          Dim tenCurtElem2 As Short = -1
          Dim tenCurtElem As Short = -1
          Dim oBitsX As BitArray = cptrX.bits
          Dim oBitsN As BitArray = oChpN.bits
          Dim cptrMERGED(cptrX.vals.Count() + oChpN.vals.Count() - 1) As Double
          For pos As Int16 = 0 To oDDv_h_FLD_UB
            If oBitsX(pos) Then
              tenCurtElem1 += 1
            End If
            If oBitsN(pos) Then
              tenCurtElem2 += 1
            End If
            If oBitsX(pos) And oBitsN(pos) Then
              If oChpN.vals(tenCurtElem2) = 0 Then
                oBitsX(pos) = False
              Else
                tenCurtElem += 1
                cptrMERGED(tenCurtElem) = oChpN.vals(tenCurtElem2)
              End If
            Else
              If oBitsN(pos) Then
                tenCurtElem += 1
                oBitsX(pos) = True
                cptrMERGED(tenCurtElem) = oChpN.vals(tenCurtElem2)
              Else
                If oBitsX(pos) Then
                  tenCurtElem += 1
                  cptrMERGED(tenCurtElem) = cptrX.vals(tenCurtElem1)
                End If
              End If
            End If
          Next pos
          If tenCurtElem = -1 Then
            Continue For
          End If
          ReDim Preserve cptrMERGED(tenCurtElem)
          cptr(idx0) = New BAR5TENchapterTypeD(oBitsX, cptrMERGED)
        End If
      Next idx
      For Each idx0 As Integer In hbmpNEW.cptr.Keys
        If Not cptr.ContainsKey(idx0) Then
          cptr.Add(idx0, hbmpNEW.cptr(idx0))
        End If
      Next idx0
    End Sub
  End Structure

  '==========90 TEN ENGINE BAR_Page_Type_Stat_KeyVal Short(Int16) ===================
  Public Structure BAR5TENpageTypeI
    ''' <summary>
    ''' Same layout and algorithms as the Single page, holding Int16 values.
    ''' </summary>
    Public cptr As Dictionary(Of Integer, BAR5TENchapterTypeI)
    Private LastOff As Dictionary(Of Integer, Integer) '< put by Add()
    Private oDDv_h_FLD_NR As Integer
    Private oDDv_h_FLD_UB As Integer

    Public Sub New(_oDDv_h_FLD_NR As Integer)
      cptr = New Dictionary(Of Integer, BAR5TENchapterTypeI)
      LastOff = New Dictionary(Of Integer, Integer)
      oDDv_h_FLD_NR = _oDDv_h_FLD_NR
      oDDv_h_FLD_UB = _oDDv_h_FLD_NR - 1
    End Sub

    Public Sub New(_oDDv_h_FLD_NR As Integer, _Capacity As Integer)
      cptr = New Dictionary(Of Integer, BAR5TENchapterTypeI)(_Capacity)
      LastOff = New Dictionary(Of Integer, Integer)
      oDDv_h_FLD_NR = _oDDv_h_FLD_NR
      oDDv_h_FLD_UB = _oDDv_h_FLD_NR - 1
    End Sub

    Public Sub EvoAdd(_Jinc As UInteger, _Value As Int16)
      Dim idx0 As Integer = _Jinc \ oDDv_h_FLD_NR
      Dim hoCurtNo As UInteger = _Jinc Mod oDDv_h_FLD_NR
      If Not cptr.ContainsKey(idx0) Then
        Dim bits As BitArray = New BitArray(oDDv_h_FLD_NR)
        Dim vals(oDDv_h_FLD_UB) As Int16
        cptr(idx0) = New BAR5TENchapterTypeI(bits, vals)
      End If
      cptr(idx0).vals(hoCurtNo) += _Value
    End Sub

    Public Sub EvoCompact()
      For Each idx0 As Integer In cptr.Keys
        Dim HBMPchapter As BAR5TENchapterTypeI = cptr(idx0)
        Dim tenCurtElem As Short = -1
        For pos As Short = 0 To oDDv_h_FLD_UB
          ' For Int16, zero is the absent marker, so a real stored zero is dropped when packing.
          If HBMPchapter.vals(pos) <> 0 Then
            HBMPchapter.bits(pos) = True
            tenCurtElem += 1
            HBMPchapter.vals(tenCurtElem) = HBMPchapter.vals(pos)
          End If
        Next pos
        Array.Resize(HBMPchapter.vals, tenCurtElem + 1)
        cptr(idx0).vals = HBMPchapter.vals
      Next idx0

    End Sub

    Public Function EvoCompactExistingVals() As Boolean
      Dim HBMPtoRemove As List(Of Integer) = New List(Of Integer)
      For Each idx0 As Integer In cptr.Keys
        Dim HBMPchapter As BAR5TENchapterTypeI = cptr(idx0)
        Dim tenCurtElem As Short = -1
        For pos As Short = 0 To HBMPchapter.vals.Count - 1
          If HBMPchapter.vals(pos) <> 0 Then
            HBMPchapter.bits(pos) = True
            tenCurtElem += 1
            HBMPchapter.vals(tenCurtElem) = HBMPchapter.vals(pos)
          End If
        Next pos
        If tenCurtElem = -1 Then
          HBMPtoRemove.Add(idx0)
          Continue For
        End If
        Array.Resize(HBMPchapter.vals, tenCurtElem + 1)
        cptr(idx0).vals = HBMPchapter.vals
      Next idx0
      For Each idx0 As Integer In HBMPtoRemove
        cptr.Remove(idx0)
      Next idx0
      Return (cptr.Count <> 0)
    End Function

    ''' <summary>
    ''' Same rules as the Single page's Add, with Int16 arithmetic for accumulation.
    ''' </summary>
    Public Sub Add(_Jinc As UInteger, _Value As Int16, AddedLast As Boolean, Replace As Boolean, GtZero As Boolean, ByRef RemoveThisPage As Boolean)
      Dim idx0 As Integer = _Jinc \ oDDv_h_FLD_NR
      Dim hoCurtNo As UInteger = _Jinc Mod oDDv_h_FLD_NR
      If Not cptr.ContainsKey(idx0) Then
        Dim _bits As BitArray = New BitArray(oDDv_h_FLD_NR)
        Dim _vals() As Int16 = New Int16() {}
        cptr(idx0) = New BAR5TENchapterTypeI(_bits, _vals)
        LastOff(idx0) = hoCurtNo
        AddedLast = True
      ElseIf LastOff.ContainsKey(idx0) AndAlso hoCurtNo > LastOff(idx0) Then
        LastOff(idx0) = hoCurtNo
        AddedLast = True
      End If
      If AddedLast Then
        If cptr(idx0).bits(hoCurtNo) Then
          cptr(idx0).vals(cptr(idx0).vals.Length - 1) += _Value
        Else
          Dim new_vals() As Int16 = cptr(idx0).vals
          Array.Resize(new_vals, new_vals.Length + 1)
          new_vals(new_vals.Length - 1) = _Value
          cptr(idx0).bits(hoCurtNo) = True
          cptr(idx0) = New BAR5TENchapterTypeI(cptr(idx0).bits, new_vals)
        End If
      Else
        Dim hoCurtElem As Integer = 0
        For pos As Integer = 0 To (hoCurtNo - 1)
          If cptr(idx0).bits(pos) Then
            hoCurtElem += 1
          End If
        Next pos
        If cptr(idx0).bits(hoCurtNo) Then
          If Replace Then
            cptr(idx0).vals(hoCurtElem) = _Value
            If Not GtZero Then
              If cptr(idx0).vals.Length = 1 Then
                cptr.Remove(idx0)
                If cptr.Count = 0 Then
                  RemoveThisPage = True
                  Exit Sub
                End If
              Else
                cptr(idx0).bits(hoCurtNo) = False
                Dim new_vals() As Int16 = cptr(idx0).vals
                Array.Copy(new_vals, hoCurtElem + 1, new_vals, hoCurtElem, new_vals.Length - hoCurtElem - 1)
                Array.Resize(new_vals, new_vals.Length - 1)
                cptr(idx0) = New BAR5TENchapterTypeI(cptr(idx0).bits, new_vals)
              End If
            End If
          Else
            cptr(idx0).vals(hoCurtElem) += _Value
          End If
        ElseIf GtZero Then
          Dim new_vals() As Int16 = cptr(idx0).vals
          Array.Resize(new_vals, new_vals.Length + 1)
          Array.Copy(new_vals, hoCurtElem, new_vals, hoCurtElem + 1, new_vals.Length - hoCurtElem - 1)
          new_vals(hoCurtElem) = _Value
          cptr(idx0).bits(hoCurtNo) = True
          cptr(idx0) = New BAR5TENchapterTypeI(cptr(idx0).bits, new_vals)
        End If
      End If
    End Sub

    Public Sub AddLast(_Jinc As UInteger, _Value As Int16, MergeMode As Boolean)
      Dim idx0 As Integer = _Jinc \ oDDv_h_FLD_NR
      Dim hoCurtNo As UInteger = _Jinc Mod oDDv_h_FLD_NR
      If Not cptr.ContainsKey(idx0) Then
        Dim bits As BitArray = New BitArray(oDDv_h_FLD_NR)
        Dim vals() As Int16 = New Int16() {}
        cptr(idx0) = New BAR5TENchapterTypeI(bits, vals)
      End If
      If cptr(idx0).bits(hoCurtNo) Then
        If MergeMode Then
          cptr(idx0).vals(cptr(idx0).vals.Length - 1) = _Value
        Else
          cptr(idx0).vals(cptr(idx0).vals.Length - 1) += _Value
        End If
      Else
        Dim new_vals() As Int16 = cptr(idx0).vals
        Array.Resize(new_vals, new_vals.Length + 1)
        new_vals(new_vals.Length - 1) = _Value
        cptr(idx0).bits(hoCurtNo) = True
        cptr(idx0) = New BAR5TENchapterTypeI(cptr(idx0).bits, new_vals)
      End If
      cptr(idx0).bits(hoCurtNo) = True
    End Sub

    ''' <summary>
    ''' A new value of 0 at an offset set in both pages deletes that entry.
    ''' </summary>
    Public Sub MergeUpdateHBMP(hbmpNEW As BAR5TENpageTypeI)
      Dim idx0s() As Integer = cptr.Keys.ToArray
      For idx = 0 To idx0s.Length - 1
        Dim idx0 As Integer = idx0s(idx)
        If hbmpNEW.cptr.ContainsKey(idx0) Then
          Dim cptrX As BAR5TENchapterTypeI = cptr(idx0)
          Dim oChpN As BAR5TENchapterTypeI = hbmpNEW.cptr(idx0)
          Dim tenCurtElem1 As Short = -1
          Dim tenCurtElem2 As Short = -1
          Dim tenCurtElem As Short = -1
          Dim oBitsX As BitArray = cptrX.bits
          Dim oBitsN As BitArray = oChpN.bits
          Dim cptrMERGED(cptrX.vals.Count() + oChpN.vals.Count() - 1) As Int16
          For pos As Int16 = 0 To oDDv_h_FLD_UB
            If oBitsX(pos) Then
              tenCurtElem1 += 1
            End If
            If oBitsN(pos) Then
              tenCurtElem2 += 1
            End If
            If oBitsX(pos) And oBitsN(pos) Then
              If oChpN.vals(tenCurtElem2) = 0 Then
                oBitsX(pos) = False
              Else
                tenCurtElem += 1
                cptrMERGED(tenCurtElem) = oChpN.vals(tenCurtElem2)
              End If
            Else
              If oBitsN(pos) Then
                tenCurtElem += 1
                oBitsX(pos) = True
                cptrMERGED(tenCurtElem) = oChpN.vals(tenCurtElem2)
              Else
                If oBitsX(pos) Then
                  tenCurtElem += 1
                  cptrMERGED(tenCurtElem) = cptrX.vals(tenCurtElem1)
                End If
              End If
            End If
          Next pos
          If tenCurtElem = -1 Then
            Continue For
          End If
          ReDim Preserve cptrMERGED(tenCurtElem)
          cptr(idx0) = New BAR5TENchapterTypeI(oBitsX, cptrMERGED)
        End If
      Next idx
      For Each idx0 As Integer In hbmpNEW.cptr.Keys
        If Not cptr.ContainsKey(idx0) Then
          cptr.Add(idx0, hbmpNEW.cptr(idx0))
        End If
      Next idx0
    End Sub
  End Structure

  '==========90 TEN ENGINE BAR_Page_Type_Stat_KeyVal String ===================
  Public Structure BAR5TENpageTypeT1

    ''' <summary>
    ''' Same layout as the Single page, holding strings. There is no EvoCompactExistingVals, and Add
    ''' and AddLast always overwrite instead of accumulating.
    ''' </summary>
    Public cptr As Dictionary(Of Integer, BAR5TENchapterTypeT1)
    Private LastOff As Dictionary(Of Integer, Integer) '< put by Add()
    Private oDDv_h_FLD_NR As Integer
    Private oDDv_h_FLD_UB As Integer

    Public Sub New(_oDDv_h_FLD_NR As Integer)
      cptr = New Dictionary(Of Integer, BAR5TENchapterTypeT1)
      LastOff = New Dictionary(Of Integer, Integer)
      oDDv_h_FLD_NR = _oDDv_h_FLD_NR
      oDDv_h_FLD_UB = _oDDv_h_FLD_NR - 1
    End Sub

    Public Sub New(_oDDv_h_FLD_NR As Integer, _Capacity As Integer)
      cptr = New Dictionary(Of Integer, BAR5TENchapterTypeT1)(_Capacity)
      LastOff = New Dictionary(Of Integer, Integer)
      oDDv_h_FLD_NR = _oDDv_h_FLD_NR
      oDDv_h_FLD_UB = _oDDv_h_FLD_NR - 1
    End Sub

    ''' <summary>
    ''' The dense slots start as Nothing, and + on strings concatenates with Nothing treated as
    ''' empty, so repeated positions join their texts in call order.
    ''' </summary>
    Public Sub EvoAdd(_Jinc As UInteger, _Value As String)
      Dim idx0 As Integer = _Jinc \ oDDv_h_FLD_NR
      Dim hoCurtNo As UInteger = _Jinc Mod oDDv_h_FLD_NR
      If Not cptr.ContainsKey(idx0) Then
        Dim bits As BitArray = New BitArray(oDDv_h_FLD_NR)
        Dim vals(oDDv_h_FLD_UB) As String
        cptr(idx0) = New BAR5TENchapterTypeT1(bits, vals)
      End If
      cptr(idx0).vals(hoCurtNo) += _Value
    End Sub

    Public Sub EvoCompact()
      For Each idx0 As Integer In cptr.Keys
        Dim HBMPchapter As BAR5TENchapterTypeT1 = cptr(idx0)
        Dim tenCurtElem As Short = -1
        For pos As Short = 0 To oDDv_h_FLD_UB
          ' A null or empty string is treated as absent and dropped when packing.
          If Not String.IsNullOrEmpty(HBMPchapter.vals(pos)) Then
            HBMPchapter.bits(pos) = True
            tenCurtElem += 1
            HBMPchapter.vals(tenCurtElem) = HBMPchapter.vals(pos)
          End If
        Next pos
        Array.Resize(HBMPchapter.vals, tenCurtElem + 1)
        cptr(idx0).vals = HBMPchapter.vals
      Next idx0

    End Sub

    ''' <summary>
    ''' Has no Replace flag: an existing entry is always overwritten, and with GtZero False it is
    ''' then deleted as in the numeric pages.
    ''' </summary>
    Public Sub Add(_Jinc As UInteger, _Value As String, AddedLast As Boolean, GtZero As Boolean, ByRef RemoveThisPage As Boolean)
      Dim idx0 As Integer = _Jinc \ oDDv_h_FLD_NR
      Dim hoCurtNo As UInteger = _Jinc Mod oDDv_h_FLD_NR
      If Not cptr.ContainsKey(idx0) Then
        Dim _bits As BitArray = New BitArray(oDDv_h_FLD_NR)
        Dim _vals() As String = New String() {}
        cptr(idx0) = New BAR5TENchapterTypeT1(_bits, _vals)
        LastOff(idx0) = hoCurtNo
        AddedLast = True
      ElseIf LastOff.ContainsKey(idx0) AndAlso hoCurtNo > LastOff(idx0) Then
        LastOff(idx0) = hoCurtNo
        AddedLast = True
      End If
      If AddedLast Then
        If cptr(idx0).bits(hoCurtNo) Then
          ' An append onto an offset that is already set overwrites the last string instead of
          ' joining it.
          cptr(idx0).vals(cptr(idx0).vals.Length - 1) = _Value
        Else
          Dim new_vals() As String = cptr(idx0).vals
          Array.Resize(new_vals, new_vals.Length + 1)
          new_vals(new_vals.Length - 1) = _Value
          cptr(idx0).bits(hoCurtNo) = True
          cptr(idx0) = New BAR5TENchapterTypeT1(cptr(idx0).bits, new_vals)
        End If
      Else
        Dim hoCurtElem As Integer = 0
        For pos As Integer = 0 To (hoCurtNo - 1)
          If cptr(idx0).bits(pos) Then
            hoCurtElem += 1
          End If
        Next pos
        If cptr(idx0).bits(hoCurtNo) Then
          cptr(idx0).vals(hoCurtElem) = _Value
          If Not GtZero Then
            If cptr(idx0).vals.Length = 1 Then
              cptr.Remove(idx0)
              If cptr.Count = 0 Then
                RemoveThisPage = True
                Exit Sub
              End If
            Else
              cptr(idx0).bits(hoCurtNo) = False
              Dim new_vals() As String = cptr(idx0).vals
              Array.Copy(new_vals, hoCurtElem + 1, new_vals, hoCurtElem, new_vals.Length - hoCurtElem - 1)
              Array.Resize(new_vals, new_vals.Length - 1)
              cptr(idx0) = New BAR5TENchapterTypeT1(cptr(idx0).bits, new_vals)
            End If
          End If
        ElseIf GtZero Then
          Dim new_vals() As String = cptr(idx0).vals
          Array.Resize(new_vals, new_vals.Length + 1)
          Array.Copy(new_vals, hoCurtElem, new_vals, hoCurtElem + 1, new_vals.Length - hoCurtElem - 1)
          new_vals(hoCurtElem) = _Value
          cptr(idx0).bits(hoCurtNo) = True
          cptr(idx0) = New BAR5TENchapterTypeT1(cptr(idx0).bits, new_vals)
        End If
      End If
    End Sub

    ''' <summary>
    ''' The caller must supply offsets in rising order within each chapter; an already set last
    ''' offset has its string overwritten.
    ''' </summary>
    Public Sub AddLast(_Jinc As UInteger, _Value As String)
      Dim idx0 As Integer = _Jinc \ oDDv_h_FLD_NR
      Dim hoCurtNo As UInteger = _Jinc Mod oDDv_h_FLD_NR
      If Not cptr.ContainsKey(idx0) Then
        Dim bits As BitArray = New BitArray(oDDv_h_FLD_NR)
        Dim vals() As String = New String() {}
        cptr(idx0) = New BAR5TENchapterTypeT1(bits, vals)
      End If
      If cptr(idx0).bits(hoCurtNo) Then
        cptr(idx0).vals(cptr(idx0).vals.Length - 1) = _Value
      Else
        Dim new_vals() As String = cptr(idx0).vals
        Array.Resize(new_vals, new_vals.Length + 1)
        new_vals(new_vals.Length - 1) = _Value
        cptr(idx0).bits(hoCurtNo) = True
        cptr(idx0) = New BAR5TENchapterTypeT1(cptr(idx0).bits, new_vals)
      End If
      cptr(idx0).bits(hoCurtNo) = True
    End Sub

    Public Sub MergeUpdateHBMP(hbmpNEW As BAR5TENpageTypeT1)
      Dim idx0s() As Integer = cptr.Keys.ToArray
      For idx = 0 To idx0s.Length - 1
        Dim idx0 As Integer = idx0s(idx)
        If hbmpNEW.cptr.ContainsKey(idx0) Then
          Dim cptrX As BAR5TENchapterTypeT1 = cptr(idx0)
          Dim oChpN As BAR5TENchapterTypeT1 = hbmpNEW.cptr(idx0)
          Dim tenCurtElem1 As Short = -1
          Dim tenCurtElem2 As Short = -1
          Dim tenCurtElem As Short = -1
          Dim oBitsX As BitArray = cptrX.bits
          Dim oBitsN As BitArray = oChpN.bits
          Dim cptrMERGED(cptrX.vals.Count() + oChpN.vals.Count() - 1) As String
          For pos As Int16 = 0 To oDDv_h_FLD_UB
            If oBitsX(pos) Then
              tenCurtElem1 += 1
            End If
            If oBitsN(pos) Then
              tenCurtElem2 += 1
            End If
            If oBitsX(pos) And oBitsN(pos) Then
              ' A null or empty new string at an offset set in both pages deletes the entry.
              If String.IsNullOrEmpty(oChpN.vals(tenCurtElem2)) Then
                oBitsX(pos) = False
              Else
                tenCurtElem += 1
                cptrMERGED(tenCurtElem) = oChpN.vals(tenCurtElem2)
              End If
            Else
              If oBitsN(pos) Then
                tenCurtElem += 1
                oBitsX(pos) = True
                cptrMERGED(tenCurtElem) = oChpN.vals(tenCurtElem2)
              Else
                If oBitsX(pos) Then
                  tenCurtElem += 1
                  cptrMERGED(tenCurtElem) = cptrX.vals(tenCurtElem1)
                End If
              End If
            End If
          Next pos
          If tenCurtElem = -1 Then
            Continue For
          End If
          ReDim Preserve cptrMERGED(tenCurtElem)
          cptr(idx0) = New BAR5TENchapterTypeT1(oBitsX, cptrMERGED)
        End If
      Next idx
      For Each idx0 As Integer In hbmpNEW.cptr.Keys
        If Not cptr.ContainsKey(idx0) Then
          cptr.Add(idx0, hbmpNEW.cptr(idx0))
        End If
      Next idx0
    End Sub
  End Structure

  '==========90 TEN ENGINE BAR_Page_Type_Stat_KeyVal Date ===================
  Public Structure BAR5TENpageTypeG
    ''' <summary>
    ''' Same layout as the Single page, holding dates. DateTime.MinValue, the default of a Date
    ''' slot, marks an absent value.
    ''' </summary>
    Public cptr As Dictionary(Of Integer, BAR5TENchapterTypeG)
    Private LastOff As Dictionary(Of Integer, Integer) '< put by Add()
    Private oDDv_h_FLD_NR As Integer
    Private oDDv_h_FLD_UB As Integer

    Public Sub New(_oDDv_h_FLD_NR As Integer)
      cptr = New Dictionary(Of Integer, BAR5TENchapterTypeG)
      LastOff = New Dictionary(Of Integer, Integer)
      oDDv_h_FLD_NR = _oDDv_h_FLD_NR
      oDDv_h_FLD_UB = _oDDv_h_FLD_NR - 1
    End Sub

    Public Sub New(_oDDv_h_FLD_NR As Integer, _Capacity As Integer)
      cptr = New Dictionary(Of Integer, BAR5TENchapterTypeG)(_Capacity)
      LastOff = New Dictionary(Of Integer, Integer)
      oDDv_h_FLD_NR = _oDDv_h_FLD_NR
      oDDv_h_FLD_UB = _oDDv_h_FLD_NR - 1
    End Sub

    Public Sub EvoAdd(_Jinc As UInteger, _Value As Date)
      Dim idx0 As Integer = _Jinc \ oDDv_h_FLD_NR
      Dim hoCurtNo As UInteger = _Jinc Mod oDDv_h_FLD_NR
      If Not cptr.ContainsKey(idx0) Then
        Dim bits As BitArray = New BitArray(oDDv_h_FLD_NR)
        Dim vals(oDDv_h_FLD_UB) As Date
        cptr(idx0) = New BAR5TENchapterTypeG(bits, vals)
      End If
      ' Dates are assigned, not summed, so the last write to a position wins.
      cptr(idx0).vals(hoCurtNo) = _Value
    End Sub

    Public Sub EvoCompact()
      For Each idx0 As Integer In cptr.Keys
        Dim HBMPchapter As BAR5TENchapterTypeG = cptr(idx0)
        Dim tenCurtElem As Short = -1
        For pos As Short = 0 To oDDv_h_FLD_UB
          ' Unfilled dense slots hold DateTime.MinValue and are dropped, so a real date equal to
          ' MinValue cannot be stored this way.
          If HBMPchapter.vals(pos) <> DateTime.MinValue Then
            HBMPchapter.bits(pos) = True
            tenCurtElem += 1
            HBMPchapter.vals(tenCurtElem) = HBMPchapter.vals(pos)
          End If
        Next pos
        Array.Resize(HBMPchapter.vals, tenCurtElem + 1)
        cptr(idx0).vals = HBMPchapter.vals
      Next idx0

    End Sub

    ''' <summary>
    ''' Has no Replace flag: an existing date is always overwritten, then deleted when GtZero is
    ''' False.
    ''' </summary>
    Public Sub Add(_Jinc As UInteger, _Value As Date, AddedLast As Boolean, GtZero As Boolean, ByRef RemoveThisPage As Boolean)
      Dim idx0 As Integer = _Jinc \ oDDv_h_FLD_NR
      Dim hoCurtNo As UInteger = _Jinc Mod oDDv_h_FLD_NR
      If Not cptr.ContainsKey(idx0) Then
        Dim _bits As BitArray = New BitArray(oDDv_h_FLD_NR)
        Dim _vals() As Date = New Date() {}
        cptr(idx0) = New BAR5TENchapterTypeG(_bits, _vals)
        LastOff(idx0) = hoCurtNo
        AddedLast = True
      ElseIf LastOff.ContainsKey(idx0) AndAlso hoCurtNo > LastOff(idx0) Then
        LastOff(idx0) = hoCurtNo
        AddedLast = True
      End If
      If AddedLast Then
        If cptr(idx0).bits(hoCurtNo) Then
          cptr(idx0).vals(cptr(idx0).vals.Length - 1) = _Value
        Else
          Dim new_vals() As Date = cptr(idx0).vals
          Array.Resize(new_vals, new_vals.Length + 1)
          new_vals(new_vals.Length - 1) = _Value
          cptr(idx0).bits(hoCurtNo) = True
          cptr(idx0) = New BAR5TENchapterTypeG(cptr(idx0).bits, new_vals)
        End If
      Else
        Dim hoCurtElem As Integer = 0
        For pos As Integer = 0 To (hoCurtNo - 1)
          If cptr(idx0).bits(pos) Then
            hoCurtElem += 1
          End If
        Next pos
        If cptr(idx0).bits(hoCurtNo) Then
          cptr(idx0).vals(hoCurtElem) = _Value
          If Not GtZero Then
            If cptr(idx0).vals.Length = 1 Then
              cptr.Remove(idx0)
              If cptr.Count = 0 Then
                RemoveThisPage = True
                Exit Sub
              End If
            Else
              cptr(idx0).bits(hoCurtNo) = False
              Dim new_vals() As Date = cptr(idx0).vals
              Array.Copy(new_vals, hoCurtElem + 1, new_vals, hoCurtElem, new_vals.Length - hoCurtElem - 1)
              Array.Resize(new_vals, new_vals.Length - 1)
              cptr(idx0) = New BAR5TENchapterTypeG(cptr(idx0).bits, new_vals)
            End If
          End If
        ElseIf GtZero Then
          Dim new_vals() As Date = cptr(idx0).vals
          Array.Resize(new_vals, new_vals.Length + 1)
          Array.Copy(new_vals, hoCurtElem, new_vals, hoCurtElem + 1, new_vals.Length - hoCurtElem - 1)
          new_vals(hoCurtElem) = _Value
          cptr(idx0).bits(hoCurtNo) = True
          cptr(idx0) = New BAR5TENchapterTypeG(cptr(idx0).bits, new_vals)
        End If
      End If
    End Sub

    ''' <summary>
    ''' The caller must supply offsets in rising order within each chapter; an already set last
    ''' offset has its date overwritten.
    ''' </summary>
    Public Sub AddLast(_Jinc As UInteger, _Value As Date)
      Dim idx0 As Integer = _Jinc \ oDDv_h_FLD_NR
      Dim hoCurtNo As UInteger = _Jinc Mod oDDv_h_FLD_NR
      If Not cptr.ContainsKey(idx0) Then
        Dim bits As BitArray = New BitArray(oDDv_h_FLD_NR)
        Dim vals() As Date = New Date() {}
        cptr(idx0) = New BAR5TENchapterTypeG(bits, vals)
      End If
      If cptr(idx0).bits(hoCurtNo) Then
        cptr(idx0).vals(cptr(idx0).vals.Length - 1) = _Value
      Else
        Dim new_vals() As Date = cptr(idx0).vals
        Array.Resize(new_vals, new_vals.Length + 1)
        new_vals(new_vals.Length - 1) = _Value
        cptr(idx0).bits(hoCurtNo) = True
        cptr(idx0) = New BAR5TENchapterTypeG(cptr(idx0).bits, new_vals)
      End If
      cptr(idx0).bits(hoCurtNo) = True
    End Sub

    Public Sub MergeUpdateHBMP(hbmpNEW As BAR5TENpageTypeG)
      Dim idx0s() As Integer = cptr.Keys.ToArray
      For idx = 0 To idx0s.Length - 1
        Dim idx0 As Integer = idx0s(idx)
        If hbmpNEW.cptr.ContainsKey(idx0) Then
          Dim cptrX As BAR5TENchapterTypeG = cptr(idx0)
          Dim oChpN As BAR5TENchapterTypeG = hbmpNEW.cptr(idx0)
          Dim tenCurtElem1 As Short = -1
          Dim tenCurtElem2 As Short = -1
          Dim tenCurtElem As Short = -1
          Dim oBitsX As BitArray = cptrX.bits
          Dim oBitsN As BitArray = oChpN.bits
          Dim cptrMERGED(cptrX.vals.Count() + oChpN.vals.Count() - 1) As Date
          For pos As Int16 = 0 To oDDv_h_FLD_UB
            If oBitsX(pos) Then
              tenCurtElem1 += 1
            End If
            If oBitsN(pos) Then
              tenCurtElem2 += 1
            End If
            If oBitsX(pos) And oBitsN(pos) Then
              ' A new DateTime.MinValue at an offset set in both pages deletes the entry.
              If oChpN.vals(tenCurtElem2) = DateTime.MinValue Then
                oBitsX(pos) = False
              Else
                tenCurtElem += 1
                cptrMERGED(tenCurtElem) = oChpN.vals(tenCurtElem2)
              End If
            Else
              If oBitsN(pos) Then
                tenCurtElem += 1
                oBitsX(pos) = True
                cptrMERGED(tenCurtElem) = oChpN.vals(tenCurtElem2)
              Else
                If oBitsX(pos) Then
                  tenCurtElem += 1
                  cptrMERGED(tenCurtElem) = cptrX.vals(tenCurtElem1)
                End If
              End If
            End If
          Next pos
          If tenCurtElem = -1 Then
            Continue For
          End If
          ReDim Preserve cptrMERGED(tenCurtElem)
          cptr(idx0) = New BAR5TENchapterTypeG(oBitsX, cptrMERGED)
        End If
      Next idx
      ' New-only date chapters are shared by reference with hbmpNEW.
      For Each idx0 As Integer In hbmpNEW.cptr.Keys
        If Not cptr.ContainsKey(idx0) Then
          cptr.Add(idx0, hbmpNEW.cptr(idx0))
        End If
      Next idx0
    End Sub
  End Structure

End Module
