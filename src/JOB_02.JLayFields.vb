' Supplies the join-job entry points of the JOB_02 module, two private helpers, and part of the
' JLayClass that carries out the joins. JOB02join_TEN and JOB02join_STD each build a JLayClass in
' JOIN mode for the session and may first clear its target. They then run the tensor or the
' standard join while holding the target's SLK_DDV2 lock and its reading and writing wait handles,
' and the standard path also saves the book inside that lock. GetPeriodDelta measures an index
' distance by looking up an entry's code, shifting it and looking it up again. GloFormuleFFexp
' checks a formula against a list of function names and renumbers its column letters.
Imports BoardSharedStructures
Imports TYPES_DB
Imports COMMON_TYPES_NET
Imports COMMON_TYPES_D
Imports TYPES_Layout
Imports BeamClustering.ClusterFunctions

Partial Public Module JOB_02
    ''' <summary>
    ''' Returns how far, in entry index units, the entry reached by shifting weidx's code back by
    ''' wPY lies from weidx; the result is 0 when either lookup fails.
    ''' </summary>
    Private Function GetPeriodDelta(oStm As oStmType, ByRef wDDeTime As Short, weidx As Integer, ByRef wPY As Short) As Integer
        ' The entry table must be switched to its index ordering before BIdxSeek, because the seek
        ' looks weidx up by index.
        oStm.SessionDTB.oEnt(wDDeTime).Index = ENTindexEnum.idx
        Dim delta As Integer = 0
        oStm.oDtb.ENT(wDDeTime).BIdxSeek(oStm, weidx)
        ' NoMatch on the session copy of the entry table tells whether the seek just made found
        ' weidx.
        If Not oStm.SessionDTB.oEnt(wDDeTime).NoMatch Then
            Dim s As String = Trim(oStm.oDtb.ENT(wDDeTime).B_CodeGet(oStm))
            ' Only the first four characters are treated as a number and shifted; the rest of the
            ' code is kept from character 5 on. For example, code "1005X" with wPY = 2 becomes
            ' "1003X".
            s = Format(CShort(CDbl(Left(s, 4)) - wPY), "0000") & Mid(s, 5)
            ' The table is switched to code ordering so the shifted code can be looked up in the
            ' next step.
            oStm.SessionDTB.oEnt(wDDeTime).Index = ENTindexEnum.cod
            oStm.oDtb.ENT(wDDeTime).BCodSeekIdx(oStm, s)
            If Not oStm.SessionDTB.oEnt(wDDeTime).NoMatch Then
                ' Sidx is the index of the entry the code seek landed on. If "1003X" sits at index
                ' 40 and weidx is 64, the delta is -24.
                delta = oStm.SessionDTB.oEnt(wDDeTime).Sidx - weidx
            End If
        End If
        Return delta
    End Function

    ''' <summary>
    ''' Scans the trimmed, upper-cased formula from left to right. It returns False if any function
    ''' name from the disallowed set appears, and otherwise rewrites each column letter for block b
    ''' and writes the result back into algo. Because the parameter is ByRef, algo is trimmed even
    ''' when the result is False.
    ''' </summary>
    Private Function GloFormuleFFexp(oLay As LayoutType, ByRef algo As String, b As Short) As Boolean
        Dim formulaOK As Boolean = True
        algo = Trim(algo)
        Dim algoB As String
        Dim algoU As String = UCase(algo)
        ' algoB starts as a copy of the upper-cased text. Every later replacement removes one
        ' character and inserts one, so positions in algoB stay aligned with positions p in algoU.
        algoB = algoU
        If algo <> "" Then
            Dim p As Short
            Dim lalgo As Short = Len(algo)
            Dim step_out As Short
            Dim position_new As Short
            ' A recognised name is consumed whole by advancing p past it. This stops its letters
            ' from being renumbered as column references and stops a shorter name inside it from
            ' being matched separately.
            For p = 1 To lalgo
                position_new = 0
                step_out = 0
                ' Names are tried from longest to shortest, so "MINUTE" and "STDEVP" are matched
                ' before "MIN" and "STDEV" could claim their first letters.
                Select Case Mid(algoU, p, 11)
                    Case "CONCATENATE"
                        formulaOK = False
                        step_out = 11
                        p += step_out - 1 : Continue For
                    Case Else
                        Select Case Mid(algoU, p, 7)
                            Case "AVERAGE", "CEILING", "TODAY()"
                                formulaOK = False
                                step_out = 7
                                p += step_out - 1 : Continue For
                            Case Else
                                Select Case Mid(algoU, p, 6)
                                    Case "MINUTE", "STDEVP"
                                        formulaOK = False
                                        step_out = 6
                                        p += step_out - 1 : Continue For
                                    Case Else
                                        Select Case Mid(algoU, p, 5)
                                            Case "FLOOR", "LOG10", "ROUND", "TRUNC"
                                                formulaOK = False
                                                step_out = 5
                                                p += step_out - 1 : Continue For
                                            Case "STDEV", "RIGHT"
                                                formulaOK = False
                                                step_out = 5
                                                p += step_out - 1 : Continue For
                                            Case Else
                                                Select Case Mid(algoU, p, 4)
                                                    Case "EVEN", "RAND", "SIGN", "SQRT", "HOUR", "IPMT", "NPER", "PPMT", "RATE", "VARP", "LEFT"
                                                        formulaOK = False
                                                        step_out = 4
                                                        p += step_out - 1 : Continue For
                                                    Case Else
                                                        Select Case Mid(algoU, p, 3)
                                                            ' AND, ABS and NOT are the three-letter names that
                                                            ' are skipped without failing the formula.
                                                            Case "AND", "ABS", "NOT"
                                                                step_out = 3
                                                                p += step_out - 1 : Continue For
                                                            Case "MAX", "MIN", "DDB", "EXP", "LOG", "MOD", "INT", "IRR", "NPV", "ODD", "PMT", "SLN", "SYD", "VAR", "MID"
                                                                formulaOK = False
                                                                step_out = 3
                                                                p += step_out - 1 : Continue For
                                                            Case Else
                                                                Select Case Mid(algoU, p, 2)
                                                                    ' IF and OR are skipped and keep the formula valid.
                                                                    ' LN, PV and FV in the next case mark it invalid.
                                                                    Case "IF", "OR"
                                                                        step_out = 2
                                                                        p += step_out - 1 : Continue For
                                                                    Case "LN", "PV", "FV"
                                                                        formulaOK = False
                                                                        step_out = 2
                                                                        p += step_out - 1 : Continue For
                                                                    Case Else
                                                                        ' Two-letter column references are only looked for
                                                                        ' when the layout has more than 26 blocks.
                                                                        If oLay.BlockNr > 26 Then
                                                                            Dim m As Short
                                                                            For m = 1 To 26
                                                                                Dim i As Short
                                                                                For i = 1 To 26
                                                                                    ' For the pair Chr(64+m) & Chr(64+i), position_new =
                                                                                    ' m*26 + i. For example, "AB" gives 1*26 + 2 = 28.
                                                                                    If Mid(algoU, p, 2) = Chr(64 + m) & Chr(64 + i) Then
                                                                                        step_out = 2
                                                                                        position_new = (m * 26) + i
                                                                                    End If
                                                                                    If position_new > 0 Then
                                                                                        If oLay.Block(b).IsExpression AndAlso Asc(Mid(algoU, p, 1)) > (oLay.Block(b).ExpressionBlockPosAsc) Then
                                                                                            position_new -= 1
                                                                                        End If
                                                                                        ' Only the first character of the pair is replaced
                                                                                        ' in algoB.
                                                                                        algoB = algoB.Remove(p - 1, 1)
                                                                                        algoB = algoB.Insert(p - 1, Chr(64 + position_new))
                                                                                        Exit For
                                                                                    End If
                                                                                Next
                                                                                ' The outer loop over first letters stops once m*26
                                                                                ' + 26 exceeds BlockNr, so only first letters that
                                                                                ' the block count can reach are tried.
                                                                                If oLay.BlockNr >= (26 + (m * 26)) Then
                                                                                Else
                                                                                    Exit For
                                                                                End If
                                                                            Next
                                                                        End If
                                                                        ' Any character from A to Z that did not start a
                                                                        ' recognised name is treated as a column letter and
                                                                        ' shifted by the block's ExpressionBlockPosOffset.
                                                                        Dim ascChar As Integer = Asc(Mid(algoU, p, 1))
                                                                        If ascChar >= 65 AndAlso ascChar <= 90 Then
                                                                            step_out = 1
                                                                            ' Example: "C" (65 + 2) with an offset of 2 gives 3
                                                                            ' + 2 = 5, which becomes "E".
                                                                            position_new = (Asc(Mid(algoU, p, 1)) - 64) + oLay.Block(b).ExpressionBlockPosOffset
                                                                            ' In an expression block, letters whose code is
                                                                            ' above ExpressionBlockPosAsc move down by one more.
                                                                            ' With ExpressionBlockPosAsc = 66, "C" (67) would
                                                                            ' give 4, which becomes "D".
                                                                            If oLay.Block(b).IsExpression AndAlso Asc(Mid(algoU, p, 1)) > (oLay.Block(b).ExpressionBlockPosAsc) Then
                                                                                position_new -= 1
                                                                            End If
                                                                            algoB = algoB.Remove(p - 1, 1)
                                                                            algoB = algoB.Insert(p - 1, Chr(64 + position_new))
                                                                        End If
                                                                End Select
                                                        End Select
                                                End Select
                                        End Select
                                End Select
                        End Select
                End Select
            Next p
        End If
        ' The rewritten text replaces algo only when no disallowed function was found; otherwise
        ' algo keeps its trimmed original form.
        If formulaOK Then
            algo = algoB
        End If
        Return formulaOK
    End Function

    ''' <summary>
    ''' Runs a tensor join for the session. The True argument selects the tensor setup of JLayClass.
    ''' The function returns the join's own result, or False if there is no target DDv or if any
    ''' step throws.
    ''' </summary>
    Public Function JOB02join_TEN(ByVal oStm As oStmType) As Boolean
        Dim ok As Boolean = True
        Try
            Dim oJLay As JLayClass
            oJLay = New JLayClass(oStm, JOB_00.FLWmodeEnum.JOIN.ToString(), True)
            If IsNothing(oJLay.oDDvTgt) Then
                Return False
            End If
            ' With JoinClear set, the target is cleared in its own locked section before the join
            ' starts.
            If oStm.SessionDTB.oJob.JoinClear Then
                SyncLock oJLay.oDDvTgt.SLK_DDV2
                    Try
                        ' SLK_WRITING is reset for the whole write and set again in Finally, so
                        ' anything waiting on it stays blocked until the write ends, even if the
                        ' write fails. WaitOne on SLK_READING holds the writer until that handle
                        ' is signalled.
                        oJLay.oDDvTgt.SLK_WRITING.Reset()
                        oJLay.oDDvTgt.SLK_READING.WaitOne()
                        oJLay.Clear()
                    Catch ex As Exception
                        ' Rethrowing here still runs the Finally block. The outer Catch then turns
                        ' the exception into a False result.
                        Throw ex
                    Finally
                        oJLay.oDDvTgt.SLK_WRITING.Set()
                    End Try
                End SyncLock
            End If
            SyncLock oJLay.oDDvTgt.SLK_DDV2
                Try
                    oJLay.oDDvTgt.SLK_WRITING.Reset()
                    oJLay.oDDvTgt.SLK_READING.WaitOne()
                    ' The tensor join takes DDeSelA, which the JLayClass fills during
                    ' construction.
                    ok = oJLay.JoinExecTEN(oJLay.DDeSelA)
                Catch ex As Exception
                    Throw ex
                Finally
                    oJLay.oDDvTgt.SLK_WRITING.Set()
                End Try
            End SyncLock
            Return ok
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same sequence as JOB02join_TEN but builds JLayClass with False, runs
    ''' JoinExecSTD, and then saves the book.
    ''' </summary>
    Public Function JOB02join_STD(ByVal oStm As oStmType) As Boolean
        Dim ok As Boolean = True
        Try
            Dim oJLay As JLayClass
            oJLay = New JLayClass(oStm, JOB_00.FLWmodeEnum.JOIN.ToString(), False)
            If IsNothing(oJLay.oDDvTgt) Then
                Return False
            End If
            If oStm.SessionDTB.oJob.JoinClear Then
                SyncLock oJLay.oDDvTgt.SLK_DDV2
                    Try
                        oJLay.oDDvTgt.SLK_WRITING.Reset()
                        oJLay.oDDvTgt.SLK_READING.WaitOne()
                        oJLay.Clear()
                    Catch ex As Exception
                        Throw ex
                    Finally
                        oJLay.oDDvTgt.SLK_WRITING.Set()
                    End Try
                End SyncLock
            End If
            SyncLock oJLay.oDDvTgt.SLK_DDV2
                Try
                    oJLay.oDDvTgt.SLK_WRITING.Reset()
                    oJLay.oDDvTgt.SLK_READING.WaitOne()
                    ok = oJLay.JoinExecSTD()
                    ' The book is saved inside the same lock and before SLK_WRITING is set again,
                    ' so waiters are released only after the save has finished.
                    oJLay.oDDvTgt.BAR5saveBook(oStm, True, False, False)
                Catch ex As Exception
                    Throw ex
                Finally
                    oJLay.oDDvTgt.SLK_WRITING.Set()
                End Try
            End SyncLock
            Return ok
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Holds a list of indexes and two positions.
    ''' </summary>
    Public NotInheritable Class PropagType
        Public ListOfIdx As List(Of Integer)
        Public VidxPos As Short
        Public xPos As Integer

        Public Sub New()
            ListOfIdx = New List(Of Integer)
            VidxPos = 0
            xPos = 0
        End Sub

        ''' <summary>
        ''' The copy constructor gets its own List, so later changes to the copy's ListOfIdx do not
        ''' affect the source. VidxPos is copied, but xPos starts again at 0.
        ''' </summary>
        Public Sub New(ByVal Propag As PropagType)
            ListOfIdx = New List(Of Integer)(Propag.ListOfIdx)
            VidxPos = Propag.VidxPos
            xPos = 0
        End Sub
    End Class

    <Serializable>
    Public NotInheritable Class BAR5dataType
        Public TypeD As Double
        Public TypeG As Date
        Public TypeT1 As String
    End Class

#Region "JLayClass"
    Partial Public NotInheritable Class JLayClass
        Private oStm As oStmType
        Private oDtb As oDtbType
        Private oLay As LayoutType
        Private EngAlg As ComputeClass
        Public oDDvTgt As DDvType
        Public oDDvBig As DDvType
        Private nrdTgt As Short
        Private nrjTgt As Short
        Private nrdBig As Short
        Private nrjBig As Short
        Private nrhBig As Short
        Public bTgt As Short
        Public bTgt0 As Short
        Private Sparini As Integer
        Private nrcnj As Integer
        Private JarrModNr As Integer
        Private DDE_PropagThroughRelRunning As Boolean

        ''' <summary>
        ''' Its name says whether all dimensions were found or forced, which leaves sparsity open.
        ''' </summary>
        Private DDJ_AllDimsFound_Or_Forced_LetOpenSparsity As Boolean

        Public PatternTimeHorizon As HashSet(Of Integer)
        Public PatternTimeReplace As HashSet(Of Integer)

#Region "Mirror Variables and Constants"

        Private ConstantValue As Double
        Private dmkTgt() As Decimal
        Private dmkBig() As Decimal
        Private oCnjTgt As DDjType
        Private oCnjBig As DDjType
        Private oDDeTgt As DDeType
        Private oDDeBig As DDeType
        Private DDeTgt() As Short
        Private DDeBig() As Short

        ''' <summary>
        ''' These four arrays are indexed by target position and hold, for each one, the matching
        ''' position, DDe, offset and index on the Big side.
        ''' </summary>
        Private TgtToBigPos() As Short
        Private TgtToBigDDe() As Short
        Private TgtToBigOff() As Short
        Private TgtToBigIdx() As Integer

        ''' <summary>
        ''' One typed slot for each BAR5dataType kind (Double, Date, String).
        ''' </summary>
        Private TgtInBigValD As Double
        Private TgtInBigValG As Date
        Private TgtInBigValT1 As String

        ''' <summary>
        ''' Maps a DDe number to a selection byte array; SetDDeSelA fills it in the constructor, and
        ''' JOB02join_TEN passes it to JoinExecTEN.
        ''' </summary>
        Public DDeSelA As New Dictionary(Of Short, Byte())


        Private JOBjarr128 As List(Of Decimal())
        Private JOBjarr064 As List(Of Double())
        Private JOBjarrTEN_LNG As List(Of UInt64())()

        Private SelFlag() As Byte

        Public JarrModListTgt As New List(Of JarrModType)
        Public JarrModListBig As New List(Of JarrModAlignType)

#End Region

        ''' <summary>
        ''' Used for Tensorial 
        ''' </summary>
        ''' <remarks></remarks>
        Public JarrModListTgtTEN() As List(Of JarrModType)

        Public JarrModListBigTEN() As List(Of JarrModAlignType)

        ''' <summary>
        ''' These dictionaries are keyed by an integer paired with either a Decimal or a Double key,
        ''' and each holds lists of value arrays. The 128 and 064 names match the Decimal and Double
        ''' key types, and the DBL and GT1 names match Double rows and BAR5dataType rows.
        ''' </summary>
        Public BAR5128_DBL As Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Decimal), List(Of Double()))
        Public BAR5064_DBL As Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Double), List(Of Double()))
        Public BAR5128_GT1 As Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Decimal), List(Of BAR5dataType()))
        Public BAR5064_GT1 As Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Double), List(Of BAR5dataType()))


        ''' <summary>
        ''' Holds one lock object per map.
        ''' </summary>
        Private SLK_TEN_MAP_TGT() As Object
        Private TimeLag As Dictionary(Of Integer, Integer)

        Private Const BUF_LEN As Integer = 100

        ''' <summary>
        ''' Builds a JLayClass directly on a given target DDv. The Big-side dimension masks are
        ''' taken from the same target dimensions, and bTgt is fixed at 1 with bTgt0 one below it.
        ''' </summary>
        Public Sub New(ByVal _oStm As oStmType, ByVal oDDv As DDvType, ByVal _ConstantValue As Double)
            oStm = _oStm
            oDtb = oStm.oDtb
            oDDvTgt = oDDv
            oCnjTgt = oStm.oDtb.DDj(oDDvTgt.CNJ)
            nrdTgt = oDDvTgt.Dims.nrd
            nrjTgt = oDDvTgt.Dims.nrj

            dmkTgt = oDDvTgt.Dims.dmkMxDyn
            dmkBig = oDDvTgt.Dims.dmkMxDyn
            DDeTgt = oDDvTgt.Dims.DDe

            bTgt = 1
            bTgt0 = bTgt - 1

            ConstantValue = _ConstantValue


            ' Creates one dictionary per map index from 0 to MAPSnr0. Its key comparer is chosen
            ' from the target's EngineBit and built with the dimension count. An engine bit not
            ' listed here leaves that entry Nothing.
            ReDim BAR5TEN(oDtb.MAPSnr0)

            For t As Short = 0 To oDtb.MAPSnr0

                Select Case oDDvTgt.EngineBit
                    Case EngineBit.c960
                        BAR5TEN(t) = New Dictionary(Of UInt32(), Dictionary(Of Integer, List(Of Double()))) _
                           (New Z_TestUtils.BoxEqualityComparerJ1(oDDvTgt.Dims.nrd))
                    Case EngineBit.c1024
                        BAR5TEN(t) = New Dictionary(Of UInt32(), Dictionary(Of Integer, List(Of Double()))) _
                           (New Z_TestUtils.BoxEqualityComparerJ2(oDDvTgt.Dims.nrd))
                    Case EngineBit.c2048
                        BAR5TEN(t) = New Dictionary(Of UInt32(), Dictionary(Of Integer, List(Of Double()))) _
                           (New Z_TestUtils.BoxEqualityComparerJ3(oDDvTgt.Dims.nrd))
                    Case EngineBit.c4096
                        BAR5TEN(t) = New Dictionary(Of UInt32(), Dictionary(Of Integer, List(Of Double()))) _
                           (New Z_TestUtils.BoxEqualityComparerJ4(oDDvTgt.Dims.nrd))
                End Select

            Next

            ReDim JarrModListTgtTEN(oDtb.MAPSnr0)

            ' Called after the target's dimension count and DDe array are set, because it receives
            ' both as arguments.
            SetDDeSelA(oStm, nrdTgt, DDeTgt)

            ReDim JarrModListTgtTEN(oStm.oDtb.MAPSnr0)
            ReDim JOBjarrTEN_LNG(oStm.oDtb.MAPSnr0)
            ' For each map, the packed array matching the conjunction's EngineBit is picked up,
            ' and the map's index range is cut into JarrMod blocks of h_FLD_NR entries.
            For t As Short = 0 To oDDvTgt.BAR5TEN.MAPSnr0
                JarrModListTgtTEN(t) = New List(Of JarrModType)
                Select Case oCnjTgt.EngineBit
                    Case EngineBit.c960
                        JOBjarrTEN_LNG(t) = oCnjTgt.JAR5T1Ds(t).Arr5
                    Case EngineBit.c1024
                        JOBjarrTEN_LNG(t) = oCnjTgt.JAR5T2Ds(t).Arr5
                    Case EngineBit.c2048
                        JOBjarrTEN_LNG(t) = oCnjTgt.JAR5T3Ds(t).Arr5
                    Case EngineBit.c4096
                        JOBjarrTEN_LNG(t) = oCnjTgt.JAR5T4Ds(t).Arr5
                End Select

                ' nrcnj and JarrModNr are fields that are overwritten for each map, so after the
                ' loop they hold the values of the last map.
                nrcnj = oCnjTgt.IdxMaxRounded(t)
                ' Example: if IdxMaxRounded is 1023 and h_FLD_NR is 256, then 1024 / 256 - 1 = 3,
                ' giving blocks 0 to 3. CType rounds to the nearest integer when the division is
                ' not exact.
                JarrModNr = CType((oCnjTgt.IdxMaxRounded(t) + 1) / oDDvTgt.h_FLD_NR - 1, Int32)

                For i As Integer = 0 To JarrModNr
                    Dim JarrMod As New JarrModType(oDDvTgt.h_FLD_UB)
                    ' Sparini is not passed to InstatJTEN. It is written to the field just before
                    ' the call, so block i is built while Sparini = i * h_FLD_NR (0, 256, 512, 768
                    ' in the example above).
                    Sparini = i * oDDvTgt.h_FLD_NR
                    InstatJTEN(t, JarrMod, oDDvTgt, oCnjTgt, nrjTgt, dmkTgt, DDeTgt)
                    JarrModListTgtTEN(t).Add(JarrMod)
                Next i
            Next t
        End Sub

    End Class
#End Region

End Module
