' Loads rule definitions into memory and applies them to a layout's numbers through a spreadsheet
' engine owned by each rule copy. A rule is a set of per-item formulas over the codes of one
' entity. The module also sums roll-up hierarchies and replays reverse rules after data entry.
' RULinRam fills oStm.oDtb.Rules with two prepared copies of every rule: one under its index and
' one under the negated index for job runs, with each code reference translated into an engine
' cell such as A3 or B3. ExecRules attaches a copy to every rule block of oStm.oLay, loads its
' formulas with DoRulesSF and runs DoRulesCalc, which feeds layout values into the engine,
' recalculates and writes the computed rows or columns back. A rule run leaves RuleDDe, RuleOn and
' possibly oLay.oRul on the layout, and Rules_Values_Clear and DoRulesReverse expect that state
' from an earlier run.
#Region " Imports "

Imports BoardSharedStructures
Imports BoardUtilities

#End Region

''' <summary>
''' The module keeps no fields of its own; every routine reads and writes the session object oStm
''' that it is handed.
''' </summary>
Public Module RULES_00
    ''' <summary>
    ''' One rule prepared for one entity: row k of every per-row array belongs to the k-th element
    ''' of that entity. Index 0 of those arrays is not a rule row.
    ''' </summary>
    Public Class oRulType
        Public RulIdx As Short
        Public RulDDe As Short
        Public RulTitle As String

        ''' <summary>
        ''' A field initializer runs in every constructor, so each instance gets its own engine,
        ''' copies made by either copy constructor included, and formulas loaded into one copy never
        ''' reach another.
        ''' </summary>
        Public EngRul As New ComputeClass
        ''' <summary>
        ''' Index 0 holds the item count as text. Entries 1 to SSmaxRows hold each element code
        ''' trimmed, uppercased and wrapped in OPN/CLO, for example "[CO4]". DoRulesFormula matches
        ''' these strings exactly.
        ''' </summary>
        Public Codes() As String
        ''' <summary>
        ''' Per-row formula text. RULinRamDo turns it into engine text with the codes replaced by
        ''' cell references, and the reverse path refills it with a single raw formula before
        ''' translating again.
        ''' </summary>
        Public RuleText() As String
        ''' <summary>
        ''' Text after the first "|" of a row formula. It may hold several "CODE = formula" pieces,
        ''' themselves separated by "|", which the reverse routines split apart.
        ''' </summary>
        Public ReverseText() As String
        Public IsRowReverse() As Boolean
        Public IsReverseFound As Boolean = False
        ''' <summary>
        ''' True when the row's formula is computed by the engine. False rows are inputs whose value
        ''' is copied from the layout into engine column 1.
        ''' </summary>
        Public IsCalc() As Boolean
        ''' <summary>
        ''' Highest count of leading dots seen in a code reference. A lag of n reads engine column
        ''' n+1, so the engine needs LagMax+1 columns.
        ''' </summary>
        Public LagMax As Short
        ''' <summary>
        ''' The bracket pair used around codes: "[" and "]" when any formula of the rule contains
        ''' "[", otherwise "(" and ")".
        ''' </summary>
        Public OPN As String
        Public CLO As String
        ''' <summary>
        ''' Number of elements of the rule entity, capped at 65536 by RULinRamDo; every per-row
        ''' array is sized 0 to this value.
        ''' </summary>
        Public SSmaxRows As Integer
        ''' <summary>
        ''' Rows whose formula contains "@[". Their value is fetched through JOB_02.JOB02DataPicker
        ''' using IsPkrText instead of being calculated by the engine.
        ''' </summary>
        Public IsPkr() As Boolean
        Public IsPkrText() As String
        Public IsPkrFound As Boolean = False

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copy used to keep a rule for reverse editing. Codes, ReverseText and IsRowReverse are
        ''' array references shared with the source. RuleText, IsCalc, IsPkr and IsPkrText are new
        ''' empty arrays, so the reverse routines can clear and refill them without touching the
        ''' rule held in oStm.oDtb.Rules.
        ''' </summary>
        Public Sub New(ByVal oDtbRul As oRulType)
            With oDtbRul
                Me.RulIdx = .RulIdx
                Me.RulDDe = .RulDDe
                Me.RulTitle = .RulTitle
                Me.LagMax = .LagMax
                Me.OPN = .OPN
                Me.CLO = .CLO

                Me.SSmaxRows = .SSmaxRows
                Me.Codes = .Codes
                ' ReDim allocates fresh arrays of SSmaxRows+1 entries, all Nothing or False,
                ' instead of pointing at the source's arrays.
                ReDim Me.RuleText(Me.SSmaxRows)
                Me.ReverseText = .ReverseText
                Me.IsRowReverse = .IsRowReverse
                Me.IsReverseFound = .IsReverseFound
                ReDim Me.IsCalc(Me.SSmaxRows)
                ReDim Me.IsPkr(Me.SSmaxRows)
                ReDim Me.IsPkrText(Me.SSmaxRows)
                Me.IsPkrFound = .IsPkrFound
            End With
        End Sub

        ''' <summary>
        ''' Copy attached to a layout block. Every array is the same reference as in the source
        ''' rule, so only the scalars, such as LagMax, and the engine belong to the copy.
        ''' </summary>
        Public Sub New(ByVal oDtbRul As oRulType, ByVal JobRunning As Boolean)
            With oDtbRul
                Me.RulIdx = .RulIdx
                Me.RulDDe = .RulDDe
                Me.RulTitle = .RulTitle
                Me.LagMax = .LagMax
                Me.OPN = .OPN
                Me.CLO = .CLO

                Me.SSmaxRows = .SSmaxRows
                Me.Codes = .Codes
                Me.RuleText = .RuleText
                Me.ReverseText = .ReverseText
                Me.IsRowReverse = .IsRowReverse
                Me.IsReverseFound = .IsReverseFound
                Me.IsCalc = .IsCalc
                Me.IsPkr = .IsPkr
                Me.IsPkrText = .IsPkrText
                Me.IsPkrFound = .IsPkrFound
            End With
        End Sub
    End Class

    ''' <summary>
    ''' In phase 2 of a by-row rule run (RuleOn = 1), sets RowOk to 0 on data rows whose element of
    ''' the rule entity is not selected according to SelectModule.SelStatusQuery. Rows of other
    ''' entities are left alone.
    ''' </summary>
    Public Sub Rules_Values_Clear(ByVal oStm As oStmType, ByRef wFase As Short)
        Dim i As Integer
        Dim LastRow As Integer
        Dim r As Integer
        Dim DDe As Short = Nothing
        Dim CurDDe As Short

        ' With no down entity there is a single data row, so LastRow 3 makes the loop visit only
        ' row 2. Otherwise the last values row is excluded by the To LastRow - 1 bound.
        If oStm.oLay.EntsDwnNr = 0 Then
            LastRow = 3
        Else
            LastRow = oStm.oLay.ValuesRN
        End If

        Dim idx As Integer

        If wFase = 2 Then
            If oStm.oLay.RuleOn = 1 Then
                ' DDe and idx are declared outside the loop and keep their values across rows, so
                ' a row with Vrow of 0 or less is tested with the values decoded for the last
                ' earlier row (0 before any).
                For r = 2 To LastRow - 1
                    If oStm.oLay.ValuesROW(r).Vrow > 0 Then
                        ' A negative rife packs a NED index and an entity position. For example,
                        ' rife = -12034 gives idx = 12034 \ 1000 = 12 and DDe = (12034 Mod 1000) \
                        ' 10 = 3. A positive rife is itself the NED index and belongs to the
                        ' innermost down entity.
                        idx = Math.Abs(oStm.oLay.ValuesROW(r).rife)
                        If oStm.oLay.ValuesROW(r).rife < 0 Then
                            DDe = CShort(idx Mod 1000)
                            DDe = DDe \ 10
                            idx = idx \ 1000
                        ElseIf oStm.oLay.ValuesROW(r).rife > 0 Then
                            DDe = oStm.oLay.EntsDwnNr
                        End If
                    End If
                    ' DDe here is a position in oLay.Ents and CurDDe is the entity number found
                    ' there; only rows of the entity that owns the running rule go on to the
                    ' selection test.
                    CurDDe = oStm.oLay.Ents(DDe).DDe
                    If CurDDe = oStm.oLay.RuleDDe Then
                        i = Math.Abs(oStm.oLay.NED(idx).idx)
                        If CurDDe > 0 And i > 0 Then
                            If Not SelectModule.SelStatusQuery(oStm, CurDDe, i) Then
                                ' NO alla colonna di regola ma non alle altre righe
                                oStm.oLay.ValuesROW(r).RowOk = 0
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the entity of a rule from oStm.oDtb.Rules, or 0 when the key is absent or the lookup
    ''' throws. A negative index reaches the job copy stored by RULinRam.
    ''' </summary>
    Public Function GetRulesDDe(ByVal oStm As oStmType, ByRef HereRuleIdx As Short) As Short
        Try
            If Not oStm.oDtb.Rules.ContainsKey(HereRuleIdx) Then
                GetRulesDDe = 0
            Else
                GetRulesDDe = oStm.oDtb.Rules(HereRuleIdx).RulDDe
            End If
        Catch Ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Applies the rule of every layout block that has one, optionally only blocks of type wTipo.
    ''' It attaches a rule copy to a block the first time it is seen and reuses it afterwards. On
    ''' Error Resume Next makes a failing statement fall through to the next one instead of ending
    ''' the run.
    ''' </summary>
    Public Sub ExecRules(ByVal oStm As oStmType, ByRef wTipo As Short, Optional ByVal LTVG As String = "V", Optional ByVal AvoidRulesCalc As Boolean = False)
        On Error Resume Next
        Dim ConsolidationFound As Boolean = False


        For blk As Short = 1 To oStm.oLay.BlockNr ' IMPORTANT: start from 1
            With oStm

                If .oLay.Block(blk).RuleIdx = 0 Then Continue For
                ' A wTipo of 0 means every block type is processed.
                If wTipo <> 0 AndAlso .oLay.Block(blk).tipo <> wTipo Then Continue For
                ' The attached copy shares its arrays with the dictionary entry. During a job run
                ' the copy comes from the negative key that RULinRamDo prepared with JOBmode set;
                ' a block whose rule is missing is skipped.
                If IsNothing(.oLay.Block(blk).oRul) Then
                    If .SessionDTB.oJob.JOBrunning Then
                        If .oDtb.Rules.ContainsKey(-.oLay.Block(blk).RuleIdx) Then
                            .oLay.Block(blk).oRul = New oRulType(.oDtb.Rules(-.oLay.Block(blk).RuleIdx), True)
                        Else
                            Continue For
                        End If
                    Else
                        If .oDtb.Rules.ContainsKey(.oLay.Block(blk).RuleIdx) Then
                            .oLay.Block(blk).oRul = New oRulType(.oDtb.Rules(.oLay.Block(blk).RuleIdx), False)
                        Else
                            Continue For
                        End If
                    End If
                End If

                If IsNothing(.oLay.Block(blk).oRul) Then Continue For

                With .oLay.Block(blk).oRul
                    ' ConsolidationFound is declared outside the loop and never reset, so once a
                    ' title ending in "/C" (any case) is met, every later block in this call is
                    ' also flagged.
                    If Right(UCase(.RulTitle), 2) = "/C" Then
                        ConsolidationFound = True
                    End If

                    ' RuleDDe is layout-wide state: ExecRulesDo, DoRulesCalc, Rules_Values_Clear
                    ' and the reverse routines read it to know which entity the current rule
                    ' belongs to.
                    oStm.oLay.RuleDDe = .RulDDe

                    ExecRulesDo(oStm, oStm.oLay.Block(blk).oRul, blk, wTipo, LTVG, AvoidRulesCalc, ConsolidationFound)

                    If oStm.oLay.RuleDDe > 0 Then SelectModule.A_Sel_Rules_Do_A(oStm, 2)
                End With
            End With
        Next
    End Sub

    ''' <summary>
    ''' Works out whether the rule entity is the innermost down entity (DDx True, rule items are
    ''' rows) or the innermost across entity (DDx False, rule items are columns). When Capsuling is
    ''' on and either is true, it loads the formulas, optionally consolidates and runs or skips the
    ''' calculation.
    ''' </summary>
    Private Sub ExecRulesDo(ByVal oStm As oStmType _
                            , ByVal oRul As oRulType _
                            , ByVal blk As Short _
                            , ByRef wTipo As Short _
                            , ByVal LTVG As String _
                            , ByVal AvoidRulesCalc As Boolean _
                            , ByVal ConsolidationFound As Boolean _
                            )
        On Error Resume Next
        Dim IsByRow As Boolean = False
        Dim oDDp = Nothing
        Dim DDx As Boolean = Nothing

        ' IsByRow here only means the rule entity lies on one of the two axes. DDx is what tells
        ' rows from columns, and it is passed on to DoRulesCalc as that routine's IsByRow.
        If oStm.oLay.RuleDDe > 0 And oRul.RulIdx > 0 Then

            oDDp = oStm.oDtb.DDe(oStm.oLay.RuleDDe)
            If oStm.oLay.EntsDwnNr > 0 Then
                If CBool(oStm.oLay.RuleDDe = oStm.oLay.Ents(oStm.oLay.EntsDwnNr).DDe) Then
                    DDx = True
                    IsByRow = True
                End If
            End If

            If Not DDx And oStm.oLay.EntsAcrNr > 0 Then
                ' The innermost across entity sits at position EntsDwnNr + EntsAcrNr of oLay.Ents,
                ' right after all down entities.
                If CBool(oStm.oLay.RuleDDe = oStm.oLay.Ents(oStm.oLay.EntsDwnNr + oStm.oLay.EntsAcrNr).DDe) Then
                    DDx = False
                    IsByRow = True
                End If
            End If
        End If

        If oStm.SessionDTB.Capsuling And IsByRow Then
            ' Only the first reverse-capable rule is kept in oLay.oRul. The copy constructor gives
            ' it its own RuleText and IsCalc, which DoRulesReverseAnte and DoRulesReversePost
            ' later overwrite.
            If oRul.IsReverseFound AndAlso IsNothing(oStm.oLay.oRul) Then
                'preserve original when reverse is found
                oStm.oLay.oRul = CType(New oRulType(oRul), oRulType)
            End If
            ' Formulas must be in the engine before DoRulesCalc feeds values and recalculates.
            DoRulesSF(oStm, oRul, False)

            If DDx Then
                If ConsolidationFound Then
                    ConsolidationRule(oStm, oRul, blk)
                End If
            End If

            ' With AvoidRulesCalc set, RuleOn is still set to the value DoRulesCalc would have set
            ' (1 by row, 2 by column), so code that reads RuleOn behaves as if the rule had run.
            If AvoidRulesCalc Then
                If DDx Then
                    oStm.oLay.RuleOn = 1
                Else
                    oStm.oLay.RuleOn = 2
                End If
            Else
                DoRulesCalc(oStm, oRul, blk, wTipo, DDx, LTVG)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Builds oStm.oDtb.Rules from the rule records. Reset or ChkCodes empties the rule and code
    ''' dictionaries first; otherwise entries are overwritten key by key. With ChkCodes an invalid
    ''' code raises BoardServerException to the caller, while other failures only skip the record or
    ''' the load.
    ''' </summary>
    Public Sub RULinRam(ByVal oStm As oStmType, ByVal Reset As Boolean, ByVal ChkCodes As Boolean)
        Dim eDDe As Short
        Dim CodesList As String = ""
        Dim RulIdx As Integer
        Dim eidx As Integer

        Try
            If Reset OrElse ChkCodes Then
                oStm.oDtb.Rules.Clear()
                oStm.oDtb.RulesCodesDics.Clear()
            End If

            If IsNothing(oStm.oDtb.BeXmlRules) Then Exit Sub

            ' The inner Try lets a single bad record be skipped without stopping the loop. Its
            ' filter lets the ChkCodes error escape to the outer handler, which rethrows it.
            For Each IR As RecordRul In oStm.oDtb.BeXmlRules.Records
              Try
                RulIdx = IR.RulIdx
                'VERY strange: sometimes a same rulidx gets loaded twice
                'so this snippet trap this cases and avoid it
                If InStr(CodesList, "P" & Format(RulIdx, "00000")) = 0 Then
                    ' CodesList accumulates markers such as "P00042" for RulIdx 42, and InStr
                    ' against it detects a rule index that was already loaded.
                    CodesList = CodesList & "P" & Format(RulIdx, "00000")
                    eidx = IR.EntityIdx
                    If eidx <> 0 Then
                        eDDe = oStm.oDtb.EntTbl(eidx)

                        Dim txt As String
                        If Trim(IR.Title) = String.Empty Then
                            txt = Means("(untitled)")
                        Else
                            txt = Trim(IR.Title)
                        End If

                        ' The plain copy is built without JOBmode and stored under the positive
                        ' index; ExecRules uses it outside job runs.
                        Dim oRul As New oRulType
                        oRul.RulTitle = txt
                        oRul.RulDDe = eDDe
                        oRul.RulIdx = IR.RulIdx
                        RULinRamDo(oStm, oRul, IR.EntityIdx, False, ChkCodes)
                        oStm.oDtb.Rules(oRul.RulIdx) = oRul

                        ' The job copy is built a second time with JOBmode set, so it walks the
                        ' entity under the idx index, and it is stored under the negated index.
                        Dim oRulx As New oRulType
                        oRulx.RulTitle = txt
                        oRulx.RulDDe = eDDe
                        oRulx.RulIdx = IR.RulIdx
                        RULinRamDo(oStm, oRulx, IR.EntityIdx, True, ChkCodes)

                        oStm.oDtb.Rules(-oRulx.RulIdx) = oRulx
                    End If
                End If
              Catch recEx As Exception When Not (ChkCodes AndAlso TypeOf recEx Is BoardServerException)
                ' A failing record is skipped and the later records are still loaded.
              End Try
            Next
        Catch ex As Exception
            ' Failures outside the record loop are swallowed.
            ' When ChkCodes is set, an invalid-code error reaches the caller.
            If ChkCodes AndAlso TypeOf ex Is BoardServerException Then
                Throw ex
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Fills one rule: it walks the entity to number its elements 1..ItmNr, copies each formula to
    ''' the row of its element, picks the bracket style, and then splits reverse text, flags picker
    ''' rows and translates every other formula into engine references. With ChkCodes it rejects
    ''' formulas that still contain unknown codes.
    ''' </summary>
    Private Sub RULinRamDo(ByVal oStm As oStmType _
                            , ByRef oRul As oRulType _
                            , ByVal eidx As Integer _
                            , ByVal JOBmode As Boolean _
                            , ByVal ChkCodes As Boolean _
                            )
        Dim nocodes As Boolean = True
        Dim Dimx As Integer = 65536
        Dim eDDe As Short = oStm.oDtb.EntTbl(eidx)
        Dim ItmNr As Integer = oStm.oDtb.ENT(eDDe).GetItemNr
        ' An entity with no items leaves all per-row arrays unset and SSmaxRows at 0.
        If ItmNr = 0 Then Exit Sub
        Dim k As Integer
        If ItmNr > Dimx Then ItmNr = Dimx
        oRul.SSmaxRows = ItmNr
        ' IdxDDr maps an element index (Sidx) to the rule row given to it by the walk below;
        ' indexes never reached stay 0.
        Dim IdxDDr(oStm.oDtb.ENT(eDDe).IdxMax) As Integer
        ReDim oRul.Codes(ItmNr)
        ReDim oRul.RuleText(ItmNr)
        ReDim oRul.ReverseText(ItmNr)
        ReDim oRul.IsRowReverse(ItmNr)
        ReDim oRul.IsCalc(ItmNr)
        ReDim oRul.IsPkr(ItmNr)
        ReDim oRul.IsPkrText(ItmNr)

        ' Codes(0) stores the count as text. Code loops start at 1, but the Codes(0) entry is part
        ' of UBound(Codes).
        oRul.Codes(0) = CStr(ItmNr)

        ' The walking order decides which row each code gets, so the chosen index must be the same
        ' one used when the layout rows are laid out for this copy.
        If JOBmode Then
            oStm.SessionDTB.oEnt(eDDe).Index = TYPES_DB.ENTindexEnum.idx
        Else
            ENTindex(oStm, eDDe)
        End If

        Dim kidx As Integer
        Dim Idx As Integer
        Dim c As String     'code value
        oStm.oDtb.ENT(eDDe).MoveFirst(oStm)
        ' The walk stops at the end of the entity (Sidx 0) or after ItmNr elements, whichever
        ' comes first.
        While oStm.SessionDTB.oEnt(eDDe).Sidx <> 0
            kidx += 1
            If kidx > ItmNr Then Exit While
            c = Trim(oStm.oDtb.ENT(eDDe).B_CodeGet(oStm))
            oRul.Codes(kidx) = UCase(c)
            Idx = oStm.SessionDTB.oEnt(eDDe).Sidx
            IdxDDr(Idx) = kidx
            oStm.oDtb.ENT(eDDe).MoveNext(oStm)
            If oStm.SessionDTB.oEnt(eDDe).Sidx = 0 Then Exit While
        End While

        If IsNothing(oStm.oDtb.BeXmlRules) Then
            Exit Sub
        End If

        nocodes = False

        Dim fIdx As Integer   'formula idx
        Dim ColDim As Integer
        Dim rDDr As Integer   'riga
        Dim nomeregola As String = "Untitled"
        Dim IR As RecordRul

        For Each IR In oStm.oDtb.BeXmlRules.Records
            If IR.RulIdx = oRul.RulIdx Then
                nomeregola = IR.Title

                ' Only the first record with this RulIdx is used. Each element's formula lands on
                ' the row IdxDDr gives for its element index, and an index beyond the array is
                ' ignored.
                ColDim = UBound(IR.RulElement, 1)         'riga
                For k = 0 To ColDim
                    fIdx = IR.RulElement(k).ElementIdx
                    If fIdx <= IdxDDr.Length - 1 Then
                        ' An element not reached by the walk maps to 0, so its formula goes to
                        ' RuleText(0), which the row loops never read.
                        kidx = IdxDDr(fIdx)                  'kidx
                        c = RTrim(IR.RulElement(k).Formula)        'code formula
                        oRul.RuleText(kidx) = c

                        ' nocodes actually marks the new bracket style: any "[" in any row
                        ' switches the whole rule to "[" "]".
                        If Not nocodes AndAlso InStr(oRul.RuleText(kidx), "[") > 0 Then
                            nocodes = True
                        End If
                        If InStr(oRul.RuleText(kidx), "|") > 0 Then
                            oRul.IsReverseFound = True
                        End If
                    End If

                Next
                Exit For
            End If
        Next

        'This denotes a Ver 7.4 Rules Management
        'if not, the rules can contain only CODES updated to actual Rules_EL version (Ver 7.3)
        If nocodes Then
            oRul.OPN = "["
            oRul.CLO = "]"
        Else
            oRul.OPN = "("
            oRul.CLO = ")"
        End If

        Dim l As Integer
        ' Every code gets the same brackets as the formulas, so "CO4" becomes "[CO4]" or "(CO4)"
        ' and can be matched as a whole string.
        For l = 1 To UBound(oRul.Codes)
            oRul.Codes(l) = oRul.OPN & oRul.Codes(l) & oRul.CLO
        Next

        ' The code-to-row map is shared per entity and rebuilt only when missing or when its count
        ' differs from ItmNr. It ignores case and is keyed by the bracketed code, for example
        ' "[CO4]" to 3.
        If oRul.IsReverseFound AndAlso (Not oStm.oDtb.RulesCodesDics.ContainsKey(eDDe) OrElse oStm.oDtb.RulesCodesDics(eDDe).Count <> ItmNr) Then
            oStm.oDtb.RulesCodesDics(eDDe) = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
            For l = 1 To ItmNr
                oStm.oDtb.RulesCodesDics(eDDe)(oRul.Codes(l)) = l
            Next
        End If

        'Prepare the true formulas content
        Dim S As String
        Dim wcalc As Boolean

        ' Works on the raw text copied above. Reverse parts are cut off first, so pickers and
        ' translation only see the forward formula.
        For k = 1 To oRul.SSmaxRows
            S = Trim(oRul.RuleText(k))
            If Len(Trim(S)) > 0 Then

                ' For "[A]+[B] | [A]=[C]-[B]", Mid starts one character after the "|" (IndexOf is
                ' 0-based, Mid is 1-based), so ReverseText becomes "[A]=[C]-[B]" and the row keeps
                ' "[A]+[B]".
                If S.Contains("|") Then
                    'retain reverse text - per ora solo formule semplici bidirezionali senza istruz di calc speciali
                    oRul.ReverseText(k) = Trim(Mid(S, S.IndexOf("|") + 2))
                    oRul.IsRowReverse(k) = True
                    S = RTrim(S.Remove(S.IndexOf("|")))
                    oRul.RuleText(k) = S
                End If
                ' Picker rows skip translation and keep IsCalc False. Their text is kept with "@["
                ' turned into "[" for JOB_02.JOB02DataPicker.
                If S.ToUpper.Contains("@[") Then
                    oRul.IsPkrFound = True
                    oRul.IsPkr(k) = True
                    oRul.IsPkrText(k) = oRul.RuleText(k).Replace("@[", "[")
                ElseIf Len(Trim(S)) > 0 Then

                    'aggiunto per gestire il caso : [1A01]=@[CO4]
                    'il nuovo formato di salvataggio presso regola in BE60 NEW mantiene l'uguale
                    If Left(S, 1) = "=" Then
                        S = Mid(S, 2)
                    End If

                    ' After translation "[CO4]*2" becomes, for example, "A3*2" when CO4 is row 3.
                    S = DoRulesFormula(oRul, S)
                    oRul.RuleText(k) = S
                    ' Translated text starting with "#" is treated as not computed, unless it
                    ' starts with "#DIV".
                    wcalc = (Left(S, 1) <> "#") Or (Left(S, 4) = "#DIV")
                    oRul.IsCalc(k) = wcalc
                End If
            End If

        Next

        ' Only bracket-style rules are checked. Rows that are pickers (spaces ignored) or contain
        ' wildcard braces are exempt.
        If ChkCodes Then
            If nocodes Then
                For rDDr = 1 To UBound(oRul.Codes)
                    If String.IsNullOrEmpty(oRul.RuleText(rDDr)) = False AndAlso oRul.RuleText(rDDr).Contains(oRul.OPN) AndAlso oRul.RuleText(rDDr).Replace(" ", String.Empty).Contains("@[") = False AndAlso oRul.RuleText(rDDr).Contains("{") = False Then
                        Dim TempText As String = oRul.RuleText(rDDr).Replace(".", String.Empty).ToUpper
                        For kidx = 1 To UBound(oRul.Codes)
                            ' Dots are removed first so lagged references such as "[.CO4]" compare
                            ' equal to the plain code. Any bracketed code left after replacing
                            ' every known code with "<-->" is unknown and raises the error.
                            TempText = TempText.Replace(oRul.Codes(kidx), "<-->")
                        Next
                        If TempText.Contains(oRul.OPN) Then
                            Throw New BoardServerException(CStr(nomeregola) & ": Row #" & rDDr.ToString & " " &
                                                            oRul.Codes(rDDr) & "   Invalid Code:" & vbCrLf & TempText,
                                                            BoardErrorCodes.BE_InvalidCodeInRules)
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the rule's formulas into its engine, one per rule row in column 1. With
    ''' ReverseRuleCalling the raw formulas written by DoRulesReversePost are translated here and
    ''' marked computed first; otherwise IsCalc from RULinRamDo decides. Picker rows and empty rows
    ''' are not touched.
    ''' </summary>
    Private Sub DoRulesSF(ByVal oStm As oStmType, ByVal oRul As oRulType, ByVal ReverseRuleCalling As Boolean)
        Dim S As String

        ' Column 1 holds the current value and columns 2 to LagMax+1 hold lagged values, matching
        ' the letters A, B, ... produced by DoRulesFormula.
        oRul.EngRul.SF_Resize(oRul.SSmaxRows, oRul.LagMax + 1)

        For i As Integer = 1 To oRul.SSmaxRows
            If Not oRul.IsPkr(i) Then
                S = Trim(oRul.RuleText(i))

                If Len(Trim(S)) > 0 Then
                    ' In reverse mode RuleText holds one untranslated formula, so the translation
                    ' RULinRamDo normally does is repeated here.
                    If ReverseRuleCalling Then
                        'aggiunto per gestire il caso : [1A01]=@[CO4]
                        'il nuovo formato di salvataggio presso regola in BE60 NEW mantiene l'uguale
                        If Left(S, 1) = "=" Then
                            S = Mid(S, 2)
                        End If
                        S = DoRulesFormula(oRul, S)
                        oRul.IsCalc(i) = True
                    End If

                    ' Input rows get an empty formula and text so the value DoRulesCalc writes is
                    ' not overwritten by a formula left from an earlier load.
                    If oRul.IsCalc(i) Then
                        oRul.EngRul.SF_SetFormulaRC(i, 1, S)
                    Else
                        oRul.EngRul.SF_SetFormulaRC(i, 1, String.Empty)
                        oRul.EngRul.SF_SetTextRC(i, 1, "")
                    End If
                End If
            End If
        Next

    End Sub

#Region " Rules Consolidation "

    ''' <summary>
    ''' For a drill on a roll-up page entity, swaps that page entity for a selection of its leaf
    ''' elements in the request filters of this database.
    ''' </summary>
    Public Sub ConsolidationDRILL(ByVal oStm As oStmType, ByVal Request As ClientRequestWithFilters, ByVal cliLay As CoreLayout)
        Dim us As UserSelection = ConsolidationArrayElementsDRILL(oStm, cliLay)

        If Not IsNothing(us) Then
            Request.ClientFilters.Pages(oStm.oDtb.DbNam).Add(us)
        End If
    End Sub

    Private Function ConsolidationArrayElementsDRILL(ByVal oStm As oStmType, ByVal cliLay As CoreLayout) As UserSelection
        If Not IsNothing(cliLay.Entities) Then
            Dim useLeaf As UserSelection = Nothing
            For Each ent As LayoutEntity In cliLay.Entities
                ' Only a drill-by page entity whose entity is marked IsRollUp = 1 qualifies. The
                ' first such entity that yields leaves is used, and it is removed from cliLay.
                If ent.Group = EntityGroup.ByPage AndAlso CType(ent, LayoutEntityByPage).IsDrillBy AndAlso oStm.oDtb.DDe(oStm.oDtb.EntTbl(ent.EntityIdx)).IsRollUp = 1 Then
                    Dim DDe As Short = oStm.oDtb.EntTbl(ent.EntityIdx)
                    Dim EntIdx As Integer = CType(ent, LayoutEntityByPage).CurrentElementIdx
                    useLeaf = ConsolidationArrayElementsPAGE(oStm, DDe, EntIdx)

                    If Not IsNothing(useLeaf) Then
                        cliLay.RemoveEntityByPage(ent.EntityIdx)
                        Exit For
                    End If
                End If
            Next
            Return useLeaf
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the leaf descendants of element FatherIdx as a page selection, where a descendant is
    ''' any other element whose code starts with the father's code. Returns Nothing when the father
    ''' is missing, when fewer than two leaves exist, or on any error.
    ''' </summary>
    Public Function ConsolidationArrayElementsPAGE(ByVal oStm As oStmType, wDDe As Short, FatherIdx As Integer) As UserSelection
        Dim SonIdx As Integer
        Dim Code As String
        Dim FatherCode As String

        Try
            oStm.SessionDTB.oEnt(wDDe).Index = TYPES_DB.ENTindexEnum.idx         'non indispensabile
            oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, FatherIdx)
            ' Exit Function leaves the result at Nothing.
            If oStm.SessionDTB.oEnt(wDDe).NoMatch Then Exit Function
            Dim usleafPages As New UserSelection
            Dim dic As New Dictionary(Of String, Integer)
            usleafPages.EntityIdx = oStm.oDtb.DDe(wDDe).idx
            usleafPages.ElementsList = New List(Of UserSelectionElement)()

            FatherCode = UCase(Trim(oStm.oDtb.ENT(wDDe).B_CodeGet(oStm)))
            oStm.SessionDTB.oEnt(wDDe).Index = TYPES_DB.ENTindexEnum.cod         'non indispensabile
            ' All elements are walked in code order. A repeated code would make dic.Add throw, and
            ' the Catch turns that into Nothing.
            oStm.oDtb.ENT(wDDe).MoveFirst(oStm)
            While oStm.SessionDTB.oEnt(wDDe).Sidx <> 0
                SonIdx = oStm.SessionDTB.oEnt(wDDe).Sidx
                If SonIdx <> FatherIdx Then
                    Code = UCase(Trim(oStm.oDtb.ENT(wDDe).B_CodeGet(oStm)))
                    If InStr(Code, FatherCode) = 1 Then
                        ' comincia col codice cod padre
                        dic.Add(Code, SonIdx)
                    End If
                End If
                oStm.oDtb.ENT(wDDe).MoveNext(oStm)
                If oStm.SessionDTB.oEnt(wDDe).Sidx = 0 Then Exit While
            End While
            ' Restores the entity's index after it was switched to code order above.
            ENTindex(oStm, wDDe)

            ' Removes every code that prefixes another code, leaving only leaves. With "A1",
            ' "A11", "A12" and "A2", "A1" goes and "A11", "A12", "A2" remain.
            Dim repeat As Boolean = True
            While repeat
                repeat = False
                For Each s1 As String In dic.Keys
                    For Each s2 As String In dic.Keys
                        If Not s1 = s2 AndAlso InStr(s1, s2) = 1 Then
                            ' comincia col codice cod padre
                            dic.Remove(s2)
                            repeat = True
                            ' Both loops are left right after Remove and the scan restarts,
                            ' because the key collection cannot be enumerated further after a
                            ' change.
                            Exit For
                        End If
                    Next
                    If repeat Then Exit For
                Next
            End While
            ' A single leaf is not returned; a single leaf or none gives Nothing.
            If dic.Count > 1 Then
                'all in
                For Each index As Integer In dic.Values
                    Dim us As New UserSelectionElement
                    us.ElementIdx = index
                    usleafPages.ElementsList.Add(us)
                Next
                Return usleafPages
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Consolidation rule newversion
    ''' </summary>
    ''' <param name="oStm"></param>
    ''' <param name="oRul"></param>
    ''' <param name="blk"></param>
    Private Sub ConsolidationRule(ByVal oStm As oStmType, ByVal oRul As oRulType, ByVal blk As Short)
        Dim wDDe As Short
        Dim c1 As Integer
        Dim c2 As Integer 'Son
        Dim Code As String
        Dim FatherCode As String
        Dim rulTitle As String

        Try
            ' Rolls up the values of a "/C" rule block along code prefixes of the down entity:
            ' rows whose code prefixes another row's code are treated as parents, zeroed and
            ' rebuilt as the sum of the leaf rows below them. Errors end the routine silently.
            If oStm.oLay.Block(blk).RuleIdx = 0 Then Exit Sub
            If oStm.oDtb.Rules.ContainsKey(oStm.oLay.Block(blk).RuleIdx) Then
                rulTitle = oStm.oDtb.Rules(oStm.oLay.Block(blk).RuleIdx).RulTitle
            End If
            If Right(UCase(rulTitle), 2) <> "/C" Then Exit Sub


            ' FatherIdx holds the element code of each values row, not an index; toClean ends as 1
            ' for leaf rows and 0 for parent rows.
            Dim FatherIdx(oStm.oLay.ValuesRN) As String
            Dim toClean(oStm.oLay.ValuesRN) As Byte

            wDDe = oStm.oLay.Ents(oStm.oLay.EntsDwnNr).DDe
            With oStm.oLay
                ' Rows whose element cannot be found keep no code and toClean 0.
                For c2 = 2 To .ValuesRN
                    oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, .ValuesROW(c2).sIdx)
                    If oStm.SessionDTB.oEnt(wDDe).NoMatch Then Continue For

                    FatherIdx(c2) = oStm.oDtb.ENT(wDDe).B_CodeGet(oStm)
                    toClean(c2) = 1
                Next

                For c2 = 2 To .ValuesRN
                    If FatherIdx(c2) <> "" Then
                        FatherCode = FatherIdx(c2)
                        For c1 = 2 To .ValuesRN
                            If (Not c1 = c2) And FatherIdx(c1) <> "" Then
                                Code = FatherIdx(c1)
                                ' When the code of c1 prefixes the code of c2, c1 is an ancestor:
                                ' it is marked RowOk = 1 and excluded from the leaves.
                                If InStr(FatherCode, Code) = 1 Then
                                    ' comincia col codice cod padre
                                    .ValuesROW(c1).RowOk = 1
                                    toClean(c1) = 0
                                End If
                            End If
                        Next
                    End If
                Next

            End With

            With oStm.oLay
                ' Only value columns of this block are consolidated, from Bini+1 to Bend.
                For idx As Integer = .Block(blk).Bini + 1 To .Block(blk).Bend
                    If oStm.oLay.ValuesCOL(idx).LTVG = "V" Then
                        For c2 = 2 To .ValuesRN
                            If toClean(c2) = 0 Then
                                ' Parents are zeroed before summing, so an earlier total is
                                ' replaced rather than added to.
                                oStm.oLay.ValuesN.DBL(c2, idx) = 0
                            End If
                        Next

                        For c2 = 2 To .ValuesRN
                            If toClean(c2) = 1 Then
                                FatherCode = FatherIdx(c2)
                                For c1 = 2 To .ValuesRN
                                    If Not c1 = c2 And toClean(c1) = 0 Then
                                        Code = FatherIdx(c1)
                                        ' Only leaves add into ancestors, which avoids double
                                        ' counting. With rows "A", "A1", "A11" where A11 = 5, both
                                        ' A1 and A end as 5; with leaves "A1" = 5 and "A2" = 7
                                        ' under "A", A ends as 12.
                                        If InStr(FatherCode, Code) = 1 Then
                                            ' comincia col codice cod padre
                                            oStm.oLay.ValuesN.DBL(c1, idx) = oStm.oLay.ValuesN.DBL(c1, idx) + oStm.oLay.ValuesN.DBL(c2, idx)
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        c1 = 1
                    End If
                Next

            End With

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same roll-up as ConsolidationRule, but triggered by the layout's innermost down entity being
    ''' a roll-up entity, and applied to every block flagged IsRollUpCube.
    ''' </summary>
    Public Sub ConsolidationCube(ByVal oStm As oStmType)
        ' Any error jumps to L0 and abandons the rest of the consolidation, keeping whatever was
        ' already summed.
        On Error GoTo L0
        Dim wDDe As Short
        Dim blk As Short
        Dim idx As Integer
        Dim c1 As Integer
        Dim c2 As Integer 'Son
        Dim Code As String
        Dim FatherCode As String

        If oStm.oLay.EntsDwnNr = 0 Then Exit Sub

        wDDe = oStm.oLay.Ents(oStm.oLay.EntsDwnNr).DDe
        If wDDe = 0 Then Exit Sub
        ' Only an entity marked IsRollUp = 1 is consolidated.
        If oStm.oDtb.DDe(wDDe).IsRollUp <> 1 Then Exit Sub

        Dim FatherIdx(oStm.oLay.ValuesRN) As String
        Dim toClean(oStm.oLay.ValuesRN) As Byte


        With oStm.oLay
            For c2 = 2 To .ValuesRN
                oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, .ValuesROW(c2).sIdx)
                If oStm.SessionDTB.oEnt(wDDe).NoMatch Then Continue For

                FatherIdx(c2) = oStm.oDtb.ENT(wDDe).B_CodeGet(oStm)
                toClean(c2) = 1
            Next

            For c2 = 2 To .ValuesRN
                If FatherIdx(c2) <> "" Then
                    FatherCode = FatherIdx(c2)
                    For c1 = 2 To .ValuesRN
                        If (Not c1 = c2) And FatherIdx(c1) <> "" Then
                            Code = FatherIdx(c1)
                            If InStr(FatherCode, Code) = 1 Then
                                ' comincia col codice cod padre
                                .ValuesROW(c1).RowOk = 1
                                toClean(c1) = 0
                            End If
                        End If
                    Next
                End If
            Next

        End With

        ' Parent and leaf marks are computed once above and reused for every roll-up block.
        For blk = 1 To oStm.oLay.BlockNr
            If oStm.oLay.Block(blk).IsRollUpCube Then


                With oStm.oLay
                    For idx = .Block(blk).Bini + 1 To .Block(blk).Bend
                        If oStm.oLay.ValuesCOL(idx).LTVG = "V" Then
                            For c2 = 2 To .ValuesRN
                                If toClean(c2) = 0 Then
                                    oStm.oLay.ValuesN.DBL(c2, idx) = 0
                                End If
                            Next

                            For c2 = 2 To .ValuesRN
                                If toClean(c2) = 1 Then
                                    FatherCode = FatherIdx(c2)
                                    For c1 = 2 To .ValuesRN
                                        If Not c1 = c2 And toClean(c1) = 0 Then
                                            Code = FatherIdx(c1)
                                            If InStr(FatherCode, Code) = 1 Then
                                                ' comincia col codice cod padre
                                                oStm.oLay.ValuesN.DBL(c1, idx) = oStm.oLay.ValuesN.DBL(c1, idx) + oStm.oLay.ValuesN.DBL(c2, idx)
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                            c1 = 1
                        End If
                    Next
                End With
            End If
        Next

L0:
        Err.Clear()
    End Sub
#End Region


#Region " Rules for ER "
    'ricalcolo delle formule inverse per rigenerare motore col valore di partenza

    Public Function DoRulesReverse(ByVal oStm As oStmType,
                                   CellChanged() As SpreadCellChangedClass,
                                   ByVal AvoidSaving As Boolean,
                                   ByRef RevCellsChanged As List(Of SpreadCellChangedClass)) As Boolean
        ' Applies reverse formulas for a batch of edited cells and returns True when any cell led
        ' to a reverse write or recalculation. Nothing as CellChanged returns False. The job state
        ' is replaced in Finally whatever the outcome, because DoRulesReversePost may switch job
        ' running on.
        Dim ret As Boolean = False
        If Not IsNothing(CellChanged) Then
            Try
                Dim OldValues = New Dictionary(Of TypedPairFast(Of Integer, Integer), Double)
                Dim NeedsNewCalculation As Boolean = False

                ' When saving, the old values of every reverse target are captured before any cell
                ' is written. Cells on rows without a reverse formula get a negated Col in this
                ' phase.
                If Not AvoidSaving Then
                    For Each qCell As SpreadCellChangedClass In CellChanged
                        If qCell.Row <> 0 Then
                            DoRulesReverseAnte(oStm, qCell, OldValues)
                        End If
                    Next
                End If

                For Each qCell As SpreadCellChangedClass In CellChanged
                    If qCell.Row <> 0 AndAlso qCell.Col > 0 Then
                        ' Or evaluates both operands, so every remaining cell is processed even
                        ' after ret is already True; cells negated in the first phase fail the Col
                        ' > 0 test.
                        ret = ret Or DoRulesReversePost(oStm, qCell, OldValues, AvoidSaving, RevCellsChanged)
                    End If

                    ' Col is made positive again, so callers get the cells back as they sent them.
                    qCell.Col = Math.Abs(qCell.Col)
                Next

                Return ret
            Catch
                Return False
            Finally
                oStm.SessionDTB.oJob = New COMMON_TYPES_D.oJobType
            End Try
        End If

    End Function

    ''' <summary>
    '''    Ricerca (eventuale) regola inversa
    ''' </summary>
    ''' <param name="oStm">Sessione corrente</param>
    ''' <param name="Cell">Cella modificata</param>
    ''' <remarks></remarks>
    Private Sub DoRulesReverseAnte(ByVal oStm As oStmType, ByRef Cell As SpreadCellChangedClass, ByRef OldValues As Dictionary(Of TypedPairFast(Of Integer, Integer), Double))
        ' For one edited cell: writes the new value into ValuesN, then records in OldValues the
        ' current value of every cell its row's reverse formulas will change. Cells on a row
        ' without a reverse formula are marked by negating Col. Works on oLay.oRul, and any error,
        ' such as an unknown code, is swallowed.
        Dim rulCol As Integer
        Try
            Dim oRul = oStm.oLay.oRul
            Dim tenr As Integer = oRul.SSmaxRows
            Dim rulRow As Integer
            Dim rulsDdr As Integer
            Dim CurDDr As Integer
            Dim CurCol As Integer

            With oStm

                CurDDr = Cell.Row
                CurCol = Cell.Col
                If CurDDr < 0 Then Exit Sub

                ' SpreadRatLng row 8 turns a spread row into a values row; SpreadCat turns a
                ' spread column into a values column.
                rulRow = .oLay.SpreadRatLng(8, CurDDr)
                rulCol = .oLay.SpreadCat(CurCol)

                Dim blk As Short = .oLay.ValuesCOL(rulCol).blk

                ' Only cells in the block whose rule is the one kept in oLay.oRul are handled.
                If .oLay.Block(blk).RuleIdx <> oRul.RulIdx Then Exit Sub

                .oLay.ValuesN.DBL(rulRow, rulCol) = CDbl(Cell.NewValue)

                '-----------------
                If oRul.IsRowReverse(rulRow - 1) Then
                    ' Reverse flags are indexed by rulRow - 1.
                    Dim lines As String = Trim(oRul.ReverseText(rulRow - 1))
                    ' rulsDdr ends as the values row of rule item 1 in the changed cell's group,
                    ' so the item on rule row n sits at rulsDdr + n - 1.
                    rulsDdr = CurDDr - .oLay.SpreadRatLng(6, CurDDr)
                    rulsDdr = .oLay.SpreadRatLng(8, rulsDdr) + 1

                    ' Each "|" piece is one "CODE = formula" equation; pieces without "=" are
                    ' ignored.
                    Dim s() As String = lines.Split(CChar("|"))
                    For i As Short = 0 To CShort(s.Count - 1)
                        If s(i).Contains("=") Then
                            Dim curCode As String = Trim(Left(s(i), s(i).IndexOf("=")))
                            ' For "[B]=[C]-[A]" the target code "[B]" is looked up in the entity's
                            ' code map, and its rule row is shifted into the changed cell's group.
                            rulRow = oStm.oDtb.RulesCodesDics(CShort(.oLay.RuleDDe))(curCode.ToUpper) + rulsDdr - 1
                            Dim tVal As TypedPairFast(Of Integer, Integer) = New TypedPairFast(Of Integer, Integer)(rulRow, rulCol)

                            ' A value kept by an earlier no-save pass takes priority, so the old
                            ' value recorded is the one before the first unsaved edit.
                            If Not IsNothing(oStm.oLay.LayProps.OldValues) AndAlso oStm.oLay.LayProps.OldValues.ContainsKey(tVal) Then
                                OldValues(tVal) = oStm.oLay.LayProps.OldValues(tVal)
                            Else
                                OldValues(tVal) = oStm.oLay.ValuesN.DBL(rulRow, rulCol)
                            End If
                        End If
                    Next
                Else
                    Cell.Col = -Cell.Col
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Ricalcoli ed aggiornamento delle eventuali regole inverse
    ''' </summary>
    ''' <param name="oStm">Sessione corrente</param>
    ''' <param name="Cell">Cella modificata</param>
    ''' <param name="AvoidSaving">Se Set: non salva; serve per ER</param>
    ''' <returns>True: e' stata applicata una regola inversa</returns>
    ''' <remarks></remarks>
    Private Function DoRulesReversePost(ByVal oStm As oStmType,
                                        ByVal Cell As SpreadCellChangedClass,
                                        ByVal OldValues As Dictionary(Of TypedPairFast(Of Integer, Integer), Double),
                                        ByVal AvoidSaving As Boolean,
                                        ByRef RevCellsChanged As List(Of SpreadCellChangedClass)) As Boolean

        ' For one edited cell: rewrites the values row, then, for each reverse equation of its
        ' row, loads that single formula into the kept rule's engine and recalculates the target.
        ' Without AvoidSaving it then sends the change out as a reported cell, a proportional job
        ' spread (UseIt 2) or a direct cube write (UseIt 1). Returns True when any of those
        ' happened.
        Dim rulCol As Integer
        Dim Ritorno As Boolean = DirectCast(False, Boolean)
        Dim oRul = oStm.oLay.oRul
        Try
            ' The engine is reset to one column with no lag; DoRulesFormula in DoRulesSF raises
            ' LagMax and the column count again if the reverse formula uses lags.
            oRul.LagMax = 0

            Dim tenr As Integer = oRul.SSmaxRows
            oRul.EngRul.SF_SetMaxCols(1)
            oRul.EngRul.SF_ClearRangeAll(DirectCast(True, Boolean))
            oRul.EngRul.SF_Resize(oRul.SSmaxRows, 1)

            Dim rulRow As Integer
            Dim rulCod As Integer
            Dim rulsDdr As Integer
            Dim CurDDr As Integer
            Dim CurCol As Integer

            CurDDr = Cell.Row
            CurCol = Cell.Col

            With oStm
                rulRow = .oLay.SpreadRatLng(8, CurDDr)
                rulCol = .oLay.SpreadCat(CurCol)

                Dim blk As Short = .oLay.ValuesCOL(rulCol).blk
                ' Exit Try skips straight to Return with False and leaves DirtyValues untouched.
                If .oLay.Block(blk).RuleIdx <> oRul.RulIdx Then Exit Try

                Dim tLayScn As TYPES_DB.DDvType = .oDtb.DDv(.oLay.Block(blk).DDv)

                .oLay.ValuesN.DBL(rulRow, rulCol) = CDbl(Cell.NewValue)

                '-----------------

                If oRul.IsRowReverse(rulRow - 1) Then
                    Dim lines As String = Trim(oRul.ReverseText(rulRow - 1))
                    rulsDdr = CurDDr - .oLay.SpreadRatLng(6, CurDDr)
                    rulsDdr = .oLay.SpreadRatLng(8, rulsDdr) + 1

                    Dim s() As String = lines.Split(CChar("|"))
                    Dim DB1save As Boolean = False

                    For i As Short = 0 To CShort(s.Count - 1)
                        If s(i).Contains("=") Then
                            Dim curCode As String = Trim(Left(s(i), s(i).IndexOf("=")))
                            ' The code map ignores case, so the target code matches however it is
                            ' written.
                            rulCod = oStm.oDtb.RulesCodesDics(CShort(.oLay.RuleDDe))(curCode)
                            Dim curFormula As String = Trim(s(i).Substring((s(i).IndexOf("=") + 1)))
                            ' Clearing all rows leaves only the target formula computed; every
                            ' other row becomes an input fed from the layout by DoRulesCalc. These
                            ' arrays are the copy's own, not those of the stored rule.
                            Array.Clear(oRul.RuleText, 0, oRul.RuleText.Length)
                            Array.Clear(oRul.IsCalc, 0, oRul.IsCalc.Length)
                            oRul.RuleText(rulCod) = curFormula
                            rulRow = rulCod + rulsDdr - 1

                            Dim lastCol As Integer
                            Dim rec As SpreadCellChangedClass

                            SelectModule.A_Sel_Rules_Do_A(oStm, 1)
                            ' With ReverseRuleSingleColumn only the edited column is recalculated;
                            ' -1 makes DoRulesCalc use the whole block.
                            If TYPES_DB.DB10params.ReverseRuleSingleColumn Then lastCol = rulCol Else lastCol = -1
                            ' The no-save path only recalculates the layout and records, once per
                            ' cell, the value the target had before the first unsaved edit.
                            If AvoidSaving Then
                                ' Non salva

                                If IsNothing(oStm.oLay.LayProps.OldValues) Then
                                    oStm.oLay.LayProps.OldValues = New Dictionary(Of TypedPairFast(Of Integer, Integer), Double)
                                End If

                                Dim vl As TypedPairFast(Of Integer, Integer) = New TypedPairFast(Of Integer, Integer)(rulRow, rulCol)

                                If Not oStm.oLay.LayProps.OldValues.ContainsKey(vl) Then
                                    oStm.oLay.LayProps.OldValues(vl) = oStm.oLay.ValuesN.DBL(rulRow, rulCol)
                                End If

                                DoRulesSF(oStm, oRul, True)
                                ' IsByRow True sends the recalculation through the by-row branch
                                ' with no lag offset (wTipo 0).
                                DoRulesCalc(oStm, oRul, blk, 0, True, "V", lastCol)
                            Else
                                rec = New SpreadCellChangedClass(CurDDr, CurCol, Nothing, Nothing)

                                ' The old value comes from DoRulesReverseAnte; if none was
                                ' captured the lookup throws and the handler ends this call.
                                rec.OldValue = OldValues(New TypedPairFast(Of Integer, Integer)(rulRow, rulCol))

                                Dim abc As New TypedPairFast(Of Integer, Integer)(rulRow, rulCol)

                                ' While an entry is being committed, a target already recalculated
                                ' by an earlier no-save pass is not recalculated again.
                                If Not oStm.EntryCommitting OrElse IsNothing(oStm.oLay.LayProps.OldValues) OrElse Not oStm.oLay.LayProps.OldValues.ContainsKey(abc) Then
                                    DoRulesSF(oStm, oRul, True)
                                    DoRulesCalc(oStm, oRul, blk, 0, True, "V", lastCol)
                                End If

                                rec.NewValue = oStm.oLay.ValuesN.DBL(rulRow, rulCol)
                                rec.Col = Cell.Col
                                ' The reported cell is the target's spread row in the edited
                                ' column, not the edited cell itself.
                                rec.Row = oStm.oLay.ValuesROW(rulRow).SSrow
                                rec.BasedOnCubeName = Cell.BasedOnCubeName
                                rec.BasedOnPreviousYear = Cell.BasedOnPreviousYear

                                Dim basedonCube As Boolean = Not String.IsNullOrEmpty(rec.BasedOnCubeName)

                                ' Cube-based changes are always reported; others only when the
                                ' target's spread row is above 1.
                                If Not basedonCube AndAlso rec.Row > 1 Then
                                    RevCellsChanged.Add(rec)
                                ElseIf basedonCube Then
                                    RevCellsChanged.Add(rec)
                                End If

                                Dim tInv As Dictionary(Of Short, Integer) = NetInterface.ThisCellGetCubeMembersUsingValuesAndNED(oStm, 0, 0, rec, blk, tLayScn, rulCod, basedonCube)


                                ' For a cube-based cell the change is only reported and nothing is
                                ' written here.
                                If basedonCube Then
                                    Ritorno = True
                                Else
                                    ' A proportional spread needs a non-zero old value, because
                                    ' the factor is new divided by old.
                                    If oStm.oLay.Block(blk).UseIt = 2 AndAlso rec.OldValue <> 0 Then
                                        ' The layout is swapped for a one-block job layout, and
                                        ' the Finally below puts the saved one back and clears
                                        ' JOBrunning even when the job fails.
                                        Dim saveoLay As TYPES_Layout.LayoutType = oStm.oLay

                                        Try
                                            oStm.SessionDTB.oJob.JOBrunning = True

                                            oStm.oLay = NetInterface.GetMyLayout(oStm, oStm.oDtb.h_FLD_NR)
                                            oStm.oLay.BlockNr = 1
                                            ReDim oStm.oLay.Block(1)
                                            oStm.oLay.Block(1).Initialize()

                                            ' For an old value of 200 and a new one of 250 the
                                            ' factor is 1.25 and the block formula becomes
                                            ' "a*1.25".
                                            Dim dFactor As Double = CDbl(rec.NewValue / rec.OldValue)

                                            If dFactor <> 1 Then
                                                oStm.oLay.Block(1).alg = "a" & "*" & dFactor.ToString
                                                ' When ToString gives exponent form, such as 1E-05,
                                                ' the factor is rewritten with 20 fixed decimals so
                                                ' the formula stays a plain number.
                                                If oStm.oLay.Block(1).alg.Contains("E") Then oStm.oLay.Block(1).alg = "a" & "*" & String.Format("{0:F20}", dFactor)
                                                ' Character code 44 is a comma; on such systems the
                                                ' decimal comma is turned into a dot for the
                                                ' formula.
                                                If COMMON_GEN.wbDecChar = 44 Then oStm.oLay.Block(1).alg = oStm.oLay.Block(1).alg.Replace(",", ".")
                                                oStm.oLay.Block(1).nam = tLayScn.nam
                                                oStm.oLay.Block(1).tipo = 1

                                                oStm.EngAlg.GloFormuleFF(oStm, True, False)

                                                Dim fu As Boolean = tLayScn.tenMode = 0

                                                tLayScn.BAR5Load(oStm, fu)
                                                oStm.oLay.IsJOB = True
                                                JOB_00.JOBentsSet(oStm, 0, True, False, Nothing)
                                                oStm.SessionDTB.oJob.JOBtargetDDv = tLayScn.iDDv
                                                oStm.SessionDTB.oJob.JOBbiggestDDv = oStm.SessionDTB.oJob.JOBtargetDDv

                                                ' The job flow runs only when the target cube holds
                                                ' data.
                                                If Not oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBbiggestDDv).IsEmpty(False) Then
                                                    JOB_02.JOB02flow(oStm, True, False, False, False, True, False)
                                                    Ritorno = True
                                                End If
                                            Else
                                                ' A factor of exactly 1 changes nothing, yet the
                                                ' cell still counts as handled.
                                                Ritorno = True
                                            End If
                                        Catch ex As Exception
                                        Finally
                                            oStm.oLay = saveoLay
                                            oStm.SessionDTB.oJob.JOBrunning = False

                                        End Try
                                    ElseIf oStm.oLay.Block(blk).UseIt = 1 Then
                                        ' One element index per cube dimension, positions 1 to
                                        ' nrd, taken from the target cell's members or else from
                                        ' an entity with a single selected element.
                                        Dim idxs(32) As Integer
                                        Dim counter As Short = 0

                                        For d As Short = 1 To tLayScn.Dims.nrd
                                            Dim DDi As Short = tLayScn.Dims.DDe(d)
                                            If tInv.ContainsKey(DDi) Then
                                                counter += 1
                                                idxs(d) = tInv(DDi)
                                            ElseIf oStm.SessionDTB.oEnt(DDi).Instat = 1 AndAlso oStm.SessionDTB.DDeSingIdx(DDi) > 0 Then
                                                counter += 1
                                                idxs(d) = oStm.SessionDTB.DDeSingIdx(DDi)

                                            End If
                                        Next


                                        ' The value is written only when every dimension of the
                                        ' cube is resolved.
                                        If counter = tLayScn.Dims.nrd Then
                                            ' The counter and event mark the cube as being
                                            ' written; the event is reset on entry and set again
                                            ' only when the last concurrent writer leaves.
                                            SyncLock tLayScn.SLK_DDV_COUNTERS
                                                tLayScn.SLK_WRITING.Reset()
                                                tLayScn.SLK_WRITING_COUNTER += 1
                                            End SyncLock

                                            Try
                                                RGA_01.DoEntrySaveDoFis(oStm, tLayScn, idxs, rec.NewValue, False, DB1save, False)
                                            Finally
                                                SyncLock tLayScn.SLK_DDV_COUNTERS
                                                    ' The counter cannot drop below 0, and the Finally
                                                    ' releases the mark even if the write throws.
                                                    tLayScn.SLK_WRITING_COUNTER = Math.Max(0, tLayScn.SLK_WRITING_COUNTER - 1)

                                                    If tLayScn.SLK_WRITING_COUNTER = 0 Then tLayScn.SLK_WRITING.Set()
                                                End SyncLock
                                            End Try

                                            Ritorno = True
                                        End If
                                    End If
                                End If

                                ' Called only on the saving path, once per equation.
                                SelectModule.SelPush(oStm, "Pop", False, Nothing, Nothing, Nothing, Nothing)
                            End If
                        End If
                    Next

                    ' DoEntrySaveDoFis sets DB1save through its ByRef argument. The CNJ save then
                    ' runs once after all equations instead of once per write.
                    If DB1save Then
                        Dim p As New THREADS.CNJthreadClass(oStm, oStm.oDtb.DDj(tLayScn.CNJ), False)
                        p.BEngCNJsave()
                    End If
                End If

                rulCol = .oLay.SpreadCat(Cell.Col)
                blk = .oLay.ValuesCOL(rulCol).blk

                ' The edited cell's block is marked clean only after its reverse work is done.
                .oLay.Block(blk).DirtyValues = False
            End With

        Catch ex As Exception
        End Try
        Return Ritorno
    End Function


    ''' <summary>
    ''' Translates formula text into engine references. Wildcards are expanded first, then each
    ''' bracketed code in turn has its lag dots counted by GetLag and is replaced with the lag's
    ''' column letter and the code's row. "[CO4]*2+[.CO4]" with CO4 on row 3 becomes "A3*2+B3" and
    ''' LagMax becomes at least 1.
    ''' </summary>
    Private Function DoRulesFormula(oRul As oRulType, ByVal ws1 As String) As String
        Dim lag As Short
        Dim ws2A As String
        Dim ws2B As String
        Dim isP1 As Short
        Dim isP2 As Short
        Dim cod As String
        Dim m As Integer
        Dim TenR As Integer = oRul.SSmaxRows

        If Not String.IsNullOrEmpty(ws1) AndAlso ws1.Contains("{") Then
            ws1 = DoRulesFormulaWild(oRul, ws1)
        End If

        ' Stops when no bracket pair is left or when the first bracketed code is not known. Unknown
        ' codes stay bracketed, and the ChkCodes check relies on this.
        Do While Len(Trim(ws1)) > 1 And InStr(ws1, oRul.OPN) > 0 And InStr(ws1, oRul.CLO) > 0
            ' The first opening and first closing bracket bound the code handled in this pass.
            isP1 = CShort(InStr(ws1, oRul.OPN))
            isP2 = CShort(InStr(ws1, oRul.CLO))
            ws2A = Left(ws1, isP1 - 1)
            ws2B = ""
            If isP2 < Len(ws1) Then
                ws2B = Mid(ws1, isP2 + 1)
            End If
            cod = ""
            cod = Mid(ws1, isP1, isP2 - isP1 + 1)

            lag = 0
            ' GetLag rewrites cod in place without its leading dots, so the code can be compared
            ' with Codes.
            lag = GetLag(oRul, cod)
            If lag > oRul.LagMax Then
                oRul.LagMax = lag
            End If

            ' The engine gains columns as soon as a deeper lag is seen, ahead of the resize in
            ' DoRulesSF.
            If oRul.EngRul.SF_GetMaxCols() < lag + 1 Then
                oRul.EngRul.SF_SetMaxCols(lag + 1)
            End If

            ' The normalized code is put back at the same position, so isP1 still points at its
            ' opening bracket.
            ws1 = ws2A & cod & ws2B


            'change code in cell with reference in rules table
            Dim CellCodes As String = UCase(ws1)
            Dim c As String

            ' The first bracketed code is matched against the codes, and one replacement is made
            ' per pass of the outer loop.
            For m = 1 To TenR
                Dim pos As Integer = 0
                ' Codes are stored uppercase and the rest of the text is taken from CellCodes, so
                ' the whole formula ends up uppercase after the first replacement.
                If UCase(cod) = oRul.Codes(m) Then pos = isP1
                If pos > 0 Then
                    ws2A = Left(CellCodes, pos - 1)
                    c = Mid(CellCodes, pos + Len(oRul.Codes(m)))
                    ' Column letter A stands for lag 0, B for lag 1 and so on, followed by the
                    ' rule row number.
                    ws1 = ws2A & (Chr(65 + lag) & CStr(m)) & c
                    Continue Do
                End If
            Next
            Exit Do
        Loop
        Return ws1
    End Function

    ''' <summary>
    ''' Expands each "{pattern}" into the sum of every code matching it with the Like operator,
    ''' ignoring case. With codes [CO1], [CO2] and [XX1], "{CO*}*2" becomes "([CO1]+[CO2])*2". A
    ''' pattern with no match is left as written, and any error returns the input.
    ''' </summary>
    Private Function DoRulesFormulaWild(ByVal oRul As oRulType, ByVal ws1 As String) As String
        Try
            If Not String.IsNullOrEmpty(ws1) AndAlso ws1.Contains("{") Then
                ' Inserting "|" around braces and splitting isolates each wildcard as its own
                ' piece; the pieces are joined again without the "|".
                Dim wldCard() As String = ws1.Replace("{", "|{").Replace("}", "}|").Split(CChar("|"))
                Dim ReplaceWildCard As String = String.Empty

                For Each s1 As String In wldCard
                    If s1.StartsWith("{") AndAlso s1.EndsWith("}") Then
                        Dim wldCode As String = s1.Replace("{", String.Empty).Replace("}", String.Empty).ToUpper
                        Dim builtList As String = String.Empty

                        For i As Integer = 1 To oRul.SSmaxRows
                            ' Only "[" and "]" are stripped before matching, and the matched codes
                            ' are added back with their brackets so DoRulesFormula can translate
                            ' them.
                            If oRul.Codes(i).Replace("[", String.Empty).Replace("]", String.Empty).ToUpper Like wldCode Then builtList &= oRul.Codes(i) & "+"
                        Next

                        If Not String.IsNullOrEmpty(builtList) Then s1 = "(" & builtList.Remove(builtList.Length - 1, 1) & ")"
                    End If

                    ReplaceWildCard &= s1
                Next

                Return ReplaceWildCard
            End If

            Return ws1
        Catch ex As Exception
            Return ws1
        End Try
    End Function

    ''' <summary>
    ''' Runs a rule over the layout values. In the by-row branch each group of rulTenR consecutive
    ''' rows holds the rule's items, and in the by-column branch each column of the block is a rule
    ''' row. Input values go into the engine, the engine recalculates, and computed rows are written
    ''' back. With Vcol the work is limited to one column. Errors end the calculation silently.
    ''' </summary>
    Private Sub DoRulesCalc(ByVal oStm As oStmType,
                            ByVal oRul As oRulType,
                            ByVal blk As Short,
                            ByRef wTipo As Short,
                            ByRef IsByRow As Boolean,
                            ByVal LTVG As String,
                            Optional ByVal Vcol As Integer = -1)   'Add in ER RULES

        Dim pippo As Boolean = True
        Dim rCol As Integer
        Dim rRow As Integer

        Dim j As Integer
        Dim lag As Integer
        Dim r As Integer
        Dim x As Integer
        Dim K As Integer
        Dim idx As Integer

        With oRul.EngRul
            ' RulTenc is the block width; a lag of n reads the column n block widths to the left.
            Dim RulTenc As Integer = oStm.oLay.Block(blk).Bend - oStm.oLay.Block(blk).Bini

            Dim lagx As Integer
            ' For type-4 blocks after the first, the current input is read from the previous
            ' block's column (lagx = block width).
            If wTipo = 4 And blk > 1 Then lagx = RulTenc Else lagx = 0

            Dim rulTenR As Integer = DirectCast(oRul.SSmaxRows, Integer)
            Dim f0 As Integer
            Dim f1 As Integer

            ' For Vcol = 12 the loops run from column 12 to 12 only.
            If Vcol = -1 Then
                f0 = oStm.oLay.Block(blk).Bini
                f1 = oStm.oLay.Block(blk).Bend
            Else
                f0 = Vcol - 1
                f1 = Vcol
            End If

            Try
                With oStm.oLay
                    ' RuleOn is cleared first, so if an error stops the work it stays 0 unless a
                    ' branch below has already set it.
                    .RuleOn = 0

                    'regole per ER non by column
                    Select Case IsByRow
                        Case True
                            If IsByRow = pippo Then
                                .RuleOn = 1

                                Dim CO_UniquePKR As Dictionary(Of Short, Integer) = Nothing
                                Dim pkr As Dictionary(Of Short, Integer) = Nothing
                                Dim CO_PKRs As Dictionary(Of Short, Integer) = Nothing

                                ' Picker lookups need the element path of each cell: the down
                                ' entities' elements from header rows, the across entities'
                                ' elements from label columns, and the cell's own column.
                                If oRul.IsPkrFound Then
                                    CO_UniquePKR = New Dictionary(Of Short, Integer)
                                    CO_PKRs = New Dictionary(Of Short, Integer)
                                    pkr = New Dictionary(Of Short, Integer)

                                End If

                                For rCol = f0 + 1 To f1
                                    ' Label columns carry the across elements. A column on the
                                    ' first across position starts a new path, so the earlier
                                    ' entries are dropped.
                                    If oRul.IsPkrFound AndAlso .EntsAcrNr > 0 AndAlso .ValuesCOL(rCol).LTVG = "L" _
                                        AndAlso .ValuesCOL(rCol).DDe > 0 AndAlso .ValuesCOL(rCol).eidx > 0 Then

                                        If .ValuesCOL(rCol).Epos = .EntsDwnNr + 1 Then CO_PKRs.Clear()

                                        If Not CO_PKRs.ContainsKey(.ValuesCOL(rCol).DDe) Then
                                            CO_PKRs.Add(.ValuesCOL(rCol).DDe, .ValuesCOL(rCol).eidx)
                                        Else
                                            CO_PKRs(.ValuesCOL(rCol).DDe) = .ValuesCOL(rCol).eidx
                                        End If
                                    End If

                                    ' LTVG lists the column types to process; the default "V"
                                    ' limits the work to value columns.
                                    If InStr(LTVG, .ValuesCOL(rCol).LTVG) > 0 Then
                                        rRow = 1
                                        ' rRow starts at 2 after the first increment. The test
                                        ' keeps a whole group of rulTenR rows inside ValuesRN.
                                        Do While rRow <= .ValuesRN - rulTenR
                                            rRow = rRow + 1

                                            ' Header rows of down entities carry a negative rife
                                            ' coded as index*1000 + position*10. Position 1, the
                                            ' outermost entity, starts a new row path.
                                            If oRul.IsPkrFound AndAlso .EntsDwnNr > 0 AndAlso .ValuesROW(rRow).rife < 0 Then
                                                K = Math.Abs(.ValuesROW(rRow).rife)
                                                idx = CInt(K \ 1000)
                                                K = CInt(K Mod 1000)
                                                K = CInt(K \ 10)

                                                If K = 1 Then
                                                    CO_UniquePKR.Clear()
                                                End If

                                                Dim DDeF As Short = .Ents(K).DDe
                                                Dim eidxF As Integer = Math.Abs(.NED(idx).idx)

                                                If Not CO_UniquePKR.ContainsKey(DDeF) Then
                                                    CO_UniquePKR.Add(DDeF, eidxF)
                                                Else
                                                    CO_UniquePKR(DDeF) = eidxF
                                                End If
                                            End If

                                            ' The code treats a row with positive rife as the
                                            ' first of rulTenR rows holding rule items 1..rulTenR,
                                            ' so layout row j maps to rule row j + 1 - rRow.
                                            If .ValuesROW(rRow).rife > 0 Then
                                                For j = rRow To rRow + rulTenR - 1
                                                    If oRul.IsPkr(j + 1 - rRow) Then

                                                        ' Here the positive rife is the NED index of the
                                                        ' row's element of the innermost down entity.
                                                        K = CInt(.ValuesROW(rRow).rife)
                                                        idx = K

                                                        K = .EntsDwnNr
                                                        Dim DDeROW As Short = .Ents(K).DDe
                                                        Dim eidxROW As Integer = Math.Abs(.NED(idx).idx)

                                                        If Not CO_UniquePKR.ContainsKey(DDeROW) Then
                                                            CO_UniquePKR.Add(DDeROW, eidxROW)
                                                        Else
                                                            CO_UniquePKR(DDeROW) = eidxROW
                                                        End If

                                                        Dim ColPKR As New Dictionary(Of Short, Integer)

                                                        If .ValuesCOL(rCol).DDe > 0 AndAlso .ValuesCOL(rCol).eidx > 0 Then
                                                            If Not ColPKR.ContainsKey(.ValuesCOL(rCol).DDe) Then
                                                                ColPKR.Add(.ValuesCOL(rCol).DDe, .ValuesCOL(rCol).eidx)
                                                            Else
                                                                ColPKR(.ValuesCOL(rCol).DDe) = .ValuesCOL(rCol).eidx
                                                            End If
                                                        End If

                                                        pkr.Clear()

                                                        ' Merging order sets priority: row path first, then
                                                        ' across path, then the column's own element; later
                                                        ' sources only add entities not already present.
                                                        For Each k1 As Short In CO_UniquePKR.Keys
                                                            If Not pkr.ContainsKey(k1) Then
                                                                pkr.Add(k1, CO_UniquePKR(k1))
                                                            End If
                                                        Next

                                                        For Each k2 As Short In CO_PKRs.Keys
                                                            If Not pkr.ContainsKey(k2) Then
                                                                pkr.Add(k2, CO_PKRs(k2))
                                                            End If
                                                        Next

                                                        For Each k3 As Short In ColPKR.Keys
                                                            If Not pkr.ContainsKey(k3) Then
                                                                pkr.Add(k3, ColPKR(k3))
                                                            End If
                                                        Next

                                                        ' In a job run the page entities' current elements
                                                        ' are added and, unlike the sources above, override
                                                        ' existing entries.
                                                        If oStm.SessionDTB.oJob.JOBrunning Then

                                                            Dim DA As Short = CShort(oStm.oLay.EntsDwnNr + oStm.oLay.EntsAcrNr) + 1
                                                            For w As Short = DA To oStm.oLay.EntsNr
                                                                If oStm.oLay.Ents(w).DDe > 0 AndAlso oStm.oLay.Ents(w).CurIdx > 0 Then
                                                                    If Not pkr.ContainsKey(oStm.oLay.Ents(w).DDe) Then
                                                                        pkr.Add(oStm.oLay.Ents(w).DDe, oStm.oLay.Ents(w).CurIdx)
                                                                    Else
                                                                        pkr(oStm.oLay.Ents(w).DDe) = oStm.oLay.Ents(w).CurIdx
                                                                    End If
                                                                End If
                                                            Next
                                                        End If

                                                        ' The fetched value is written into the current
                                                        ' column and every lag column, so the engine below
                                                        ' reads it like any other input.
                                                        Dim IsPkrValue As Double = JOB_02.JOB02DataPicker(oStm _
                                                                            , oRul.IsPkrText(j + 1 - rRow) _
                                                                            , pkr _
                                                                            , True)

                                                        For lag = 2 To oRul.LagMax + 1
                                                            'rRow x Lag-time
                                                            .ValuesN.DBL(j, rCol - RulTenc * (lag - 1)) = IsPkrValue
                                                        Next

                                                        'rRow x Acop T=0
                                                        .ValuesN.DBL(j, rCol - lagx) = IsPkrValue
                                                    End If
                                                    ' Lagged inputs are loaded for every row, computed
                                                    ' rows included, since a formula may refer to any
                                                    ' row's past values.
                                                    For lag = 2 To oRul.LagMax + 1
                                                        'rRow x Lag-time

                                                        oRul.EngRul.SF_SetNumberRC(j + 1 - rRow, lag, .ValuesN.DBL(j, rCol - RulTenc * (lag - 1)))
                                                    Next
                                                    'rRow x Acop T=0
                                                    If Not oRul.IsCalc(j + 1 - rRow) Then

                                                        ' Computed rows keep their formula in column 1; only
                                                        ' input rows receive a value there.
                                                        oRul.EngRul.SF_SetNumberRC(j + 1 - rRow, 1, .ValuesN.DBL(j, rCol - lagx))

                                                    End If

                                                Next

                                                ' One recalculation per group and column, after all
                                                ' its inputs are loaded.
                                                oRul.EngRul.SF_Recalculate()
                                                For j = rRow To rRow + rulTenR - 1
                                                    If oRul.IsCalc(j + 1 - rRow) Then
                                                        .ValuesN.DBL(j, rCol) = oRul.EngRul.SF_GetNumberRC(j + 1 - rRow, 1)
                                                    Else
                                                        ' For type-4 blocks an input row is carried over
                                                        ' from the previous block's column.
                                                        If wTipo = 4 Then .ValuesN.DBL(j, rCol) = .ValuesN.DBL(j, rCol - RulTenc)
                                                    End If
                                                Next

                                                ' Moves rRow past the group just processed.
                                                rRow += rulTenR
                                            End If
                                        Loop
                                    End If
                                Next
                            End If
                        ' By-column mode: the position of a column within the block (x - f0) is
                        ' the rule row it feeds.
                        Case False
                            .RuleOn = 2
                            If oStm.SessionDTB.oJob.JOBrunning Then

                                Dim JOBtenMode As Short = oStm.oDtb.DDv(oStm.SessionDTB.oJob.JOBtargetDDv).tenMode

                                ' tenMode 0 works on the layout values; otherwise the job's BERs
                                ' arrays are recalculated for every map from 0 to MAPSnr0.
                                If JOBtenMode = 0 Then
                                    'JOB by one tenant
                                    For r = 1 To oStm.oLay.ValuesRN
                                        For x = f0 + 1 To f1

                                            If oStm.oLay.ValuesCOL(x).LTVG = "V" Then
                                                rCol = x - f0
                                                If Not oRul.IsCalc(rCol) Then
                                                    oRul.EngRul.SF_SetNumberRC(rCol, 1, oStm.oLay.ValuesN.DBL(r, x))
                                                End If
                                            End If
                                        Next
                                        oRul.EngRul.SF_Recalculate()
                                        For x = f0 + 1 To f1

                                            If oStm.oLay.ValuesCOL(x).LTVG = "V" Then
                                                rCol = x - f0
                                                If oRul.IsCalc(rCol) Then
                                                    oStm.oLay.ValuesN.DBL(r, x) = oRul.EngRul.SF_GetNumberRC(rCol, 1)
                                                End If
                                            End If
                                        Next
                                    Next
                                Else
                                    'ricalcolo su multi scen con bucle fra MAPS
                                    For u As Short = 0 To oStm.oDtb.MAPSnr0
                                        For r = 1 To oStm.oLay.ValuesRN
                                            For x = f0 + 1 To f1 - 1

                                                If oStm.oLay.ValuesCOL(x).LTVG = "V" Then
                                                    rCol = x - f0
                                                    If Not oRul.IsCalc(rCol) Then
                                                        ' The BERs arrays are addressed at column x - 2 and
                                                        ' the block's last column is left out.
                                                        oRul.EngRul.SF_SetNumberRC(rCol, 1, oStm.SessionDTB.oJob.BERs(u)(r, x - 2))
                                                    End If
                                                End If
                                            Next
                                            oRul.EngRul.SF_Recalculate()

                                            For x = f0 + 1 To f1 - 1

                                                If oStm.oLay.ValuesCOL(x).LTVG = "V" Then
                                                    rCol = x - f0

                                                    If oRul.IsCalc(rCol) Then
                                                        oStm.SessionDTB.oJob.BERs(u)(r, x - 2) = oRul.EngRul.SF_GetNumberRC(rCol, 1)
                                                    End If
                                                End If
                                            Next
                                        Next
                                    Next
                                End If
                            Else
                                ' "TG" recalculates header and total rows (rife <= 0) across every
                                ' column of the block but the last, whatever the column type.
                                ' Other values of LTVG recalculate data rows on the listed column
                                ' types.
                                Select Case LTVG
                                    Case "TG"
                                        For r = 2 To oStm.oLay.ValuesRN
                                            If oStm.oLay.ValuesROW(r).rife <= 0 Then
                                                For x = f0 + 1 To f1 - 1

                                                    rCol = x - f0

                                                    If Not oRul.IsCalc(rCol) Then
                                                        oRul.EngRul.SF_SetNumberRC(rCol, 1, oStm.oLay.ValuesN.DBL(r, x))
                                                    End If
                                                Next
                                                oRul.EngRul.SF_Recalculate()
                                                For x = f0 + 1 To f1 - 1

                                                    rCol = x - f0
                                                    If oRul.IsCalc(rCol) Then
                                                        ' Results on these rows are divided by the block's
                                                        ' factor before being stored.
                                                        oStm.oLay.ValuesN.DBL(r, x) = oRul.EngRul.SF_GetNumberRC(rCol, 1) / oStm.oLay.Block(blk).factor
                                                    End If
                                                Next
                                            End If
                                        Next
                                    Case Else
                                        For r = 2 To oStm.oLay.ValuesRN
                                            If oStm.oLay.ValuesROW(r).rife > 0 Then

                                                For x = f0 + 1 To f1

                                                    If InStr(LTVG, oStm.oLay.ValuesCOL(x).LTVG) > 0 Then
                                                        rCol = x - f0

                                                        If Not oRul.IsCalc(rCol) Then
                                                            oRul.EngRul.SF_SetNumberRC(rCol, 1, oStm.oLay.ValuesN.DBL(r, x))
                                                        End If
                                                    End If
                                                Next
                                                oRul.EngRul.SF_Recalculate()
                                                For x = f0 + 1 To f1

                                                    If InStr(LTVG, oStm.oLay.ValuesCOL(x).LTVG) > 0 Then
                                                        rCol = x - f0
                                                        If oRul.IsCalc(rCol) Then
                                                            oStm.oLay.ValuesN.DBL(r, x) = oRul.EngRul.SF_GetNumberRC(rCol, 1)
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        Next
                                End Select
                            End If
                    End Select
                End With
            Catch ex As Exception
            End Try

        End With

    End Sub

    ''' <summary>
    ''' Counts the dots that lead a bracketed code and returns that count as the lag; ws1 is
    ''' rewritten in place with the rule's brackets and without the dots. For "[..CO4]" it returns 2
    ''' and leaves "[CO4]".
    ''' </summary>
    Private Function GetLag(ByVal oRul As oRulType, ByRef ws1 As String) As Short
        On Error Resume Next
        Dim ws2 As String = String.Empty
        Dim firstpoint As Boolean
        Dim wslen As Short

        ws1 = Trim(ws1)
        wslen = CShort(Len(ws1))
        firstpoint = True
        GetLag = 0
        ' The first and last characters are taken to be the brackets and are not scanned.
        For i As Short = 2 To wslen - 1
            Select Case Mid(ws1, i, 1)
                ' Only dots before the first other character add to the lag; a later dot is
                ' dropped without being counted.
                Case "."
                    If firstpoint Then
                        GetLag += CShort(1)
                    End If
                ' Spaces before the code are dropped, while spaces after its first character are
                ' kept.
                Case " "
                    If Not firstpoint Then
                        ws2 += Mid$(ws1, i, 1)
                    End If
                Case Else
                    firstpoint = False
                    ws2 += Mid$(ws1, i, 1)
            End Select
        Next

        ws1 = oRul.OPN & ws2 & oRul.CLO
    End Function


#End Region


End Module
