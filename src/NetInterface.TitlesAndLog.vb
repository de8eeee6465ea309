' Builds display text for titles and logs. GetSelectionDDeCellBased turns a dimension's current
' selection into a readable list. ParseTitle expands @ placeholders (date, time, user, database,
' selection and dimension names) in title strings, and ParseTitleIsReservedKeyword uses it to test
' whether a string holds such a placeholder. CpsLogSet appends one tab-delimited row per
' cube-bearing layout block to a monthly log file, writing a header row first when the file is
' new. CheckFilePath confines a file name to the Dataset folder under BEng_DB.pathBASE.
Option Strict Off
Option Explicit On

Imports System.ServiceModel
Imports System.Text

Imports BoardSharedStructures
Imports ValetSharedStructures

Partial Module NetInterface
#Region "Methods for wCLN values"

#Region "Dtb"


#End Region

#Region "DDe"


#End Region

#Region "DDv"


#End Region

#End Region

#Region "Methods for ENT values"

#Region "DDe"
    ''' <summary>
    ''' Builds the selection text for one dimension, or for the spread dimensions when wDDe is 0.
    ''' Because wDDe is ByRef, in the zero case it is overwritten with the last dimension found in
    ''' the selection set, and the caller sees that value. A runtime error jumps to ERR_RTN and
    ''' returns "", since the result is only assigned at the end.
    ''' </summary>
    Public Function GetSelectionDDeCellBased(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wDDe As Short) As String
        On Error GoTo ERR_RTN
        GetSelectionDDeCellBased = "" : Dim wStr As String = "", SaveStr As String, wDsp, wSel As Integer
        Dim FoundSelection As Boolean
        ' With no starting dimension, every spread-dimension element is checked against the
        ' selection set, giving one output line per dimension that has matches.
        If wDDe = 0 Then
            ' An empty selection set leaves nothing to report, so "" is returned.
            If oStm.SessionDTB.oSel.SelSetNr = 0 Then Exit Function
            'User didn't select starting element in Spread dimension 
            With oStm.oDtb
                For wDsp = 1 To .DspEntNr 'try all element in spread dimension
                    FoundSelection = False
                    For wSel = 1 To oStm.SessionDTB.oSel.SelSetNr 'check if selected element belongs to this dimension
                        If .DspEnt(wDsp).DDe = oStm.SessionDTB.oSel.SelSet(wSel).ENT Then 'Found 
                            wDDe = oStm.SessionDTB.oSel.SelSet(wSel).ENT
                            ' The entity's index is saved as text and written back after the seek,
                            ' so the seek by idx does not leave the entity on a different index.
                            SaveStr = CStr(oStm.SessionDTB.oEnt(wDDe).Index)
                            oStm.SessionDTB.oEnt(wDDe).Index = TYPES_DB.ENTindexEnum.idx
                            oStm.oDtb.ENT(wDDe).BIdxSeek(oStm, oStm.SessionDTB.oSel.SelSet(wSel).idx)
                            If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then
                                ' The dimension name and ": " are written only before the first
                                ' matched value, giving lines like "Region: North, South".
                                If Not FoundSelection Then
                                    wStr = wStr & Trim(.DDe(wDDe).est) & ": "
                                    FoundSelection = True
                                End If
                                wStr = wStr & RGB_00.NE0Display(oStm, wDDe) & ", "
                            End If
                            oStm.SessionDTB.oEnt(wDDe).Index = SaveStr
                        End If
                    Next
                    ' Drops the trailing ", " (Len - 2) and ends the line, e.g. "Region: North, "
                    ' becomes "Region: North" followed by CrLf.
                    If FoundSelection Then wStr = Left(wStr, Len(wStr) - 2) & vbCrLf
                Next
            End With
        Else
            oStm.SessionDTB.oEnt(wDDe).Index = TYPES_DB.ENTindexEnum.idx
            If wDDe = 0 Then Exit Function
            With oStm.oDtb
                ' When Instat reaches ItemNr, everything is selected, so "" is returned instead of
                ' listing every item; e.g. ItemNr 12 and Instat 12 give "".
                If oStm.SessionDTB.oEnt(wDDe).Instat >= .DDe(wDDe).ItemNr Then 'there are too many elem selected
                    wStr = ""
                ElseIf oStm.SessionDTB.oEnt(wDDe).Instat = 0 Then 'spread range is empty => Nothing selected
                    wStr = ""
                ElseIf oStm.SessionDTB.oEnt(wDDe).Instat > K_MAX_STATUS_LIST Then
                    wStr = oStm.SessionDTB.oEnt(wDDe).Instat & "/" & .DDe(wDDe).ItemNr
                Else 'the number of selected elements is feasible
                    FoundSelection = False
                    ' Positions SelIni+1 to SelEnd are absolute; subtracting SelIni gives the
                    ' 1-based item number passed to SelStatusQuery and BIdxSeek.
                    For wSel = .DDe(wDDe).SelIni + 1 To .DDe(wDDe).SelEnd
                        If SelectModule.SelStatusQuery(oStm, wDDe, wSel - .DDe(wDDe).SelIni) Then
                            .ENT(wDDe).BIdxSeek(oStm, wSel - .DDe(wDDe).SelIni)
                            If Not oStm.SessionDTB.oEnt(wDDe).NoMatch Then
                                FoundSelection = True
                                wStr = wStr & RGB_00.NE0DisplayRC(oStm, wDDe, 1) & ", "
                            End If

                        End If
                    Next
                    ' Removes the final ", " separator; unlike the spread case, no line break is
                    ' added.
                    If FoundSelection Then wStr = Left(wStr, Len(wStr) - 2)
                End If
                ' Called on every path of this branch after the Instat checks, following the
                ' switch to the idx index above.
                BEng_DD.ENTindex(oStm, wDDe)
            End With
        End If
        GetSelectionDDeCellBased = wStr
' Normal completion also falls through this label; Err.Clear only resets the error state.
ERR_RTN:
        Err.Clear()
    End Function

#End Region

#End Region

#Region "Parse Titles"

    ''' <summary>
    ''' Tells whether wStr contains a placeholder ParseTitle recognizes, by expanding a copy and
    ''' comparing it case-insensitively with the original; the caller's wStr is not changed. Any
    ''' exception yields False.
    ''' </summary>
    Function ParseTitleIsReservedKeyword(oStm As COMMON_TYPES_NET.oStmType, ByRef wStr As String, Optional ByRef LineFeed As Boolean = False, Optional AddCommas As Boolean = False) As Boolean

        Try
            Dim wStr2 As String = wStr
            ' Expanded without line breaks and with AddCommas True; the copy is passed ByRef so
            ' ParseTitle's in-place edits stay off wStr.
            wStr2 = ParseTitle(oStm, wStr2, False, True) 'Parsed string cannot be returned!
            'has replaced the string
            Return wStr2.ToLower <> wStr.ToLower 'Replacement made the strings different
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Expands @ placeholders in wStr both in place (wStr is ByRef) and as the return value. Each
    ''' pass replaces the fixed tokens, then at most one dimension token, repeating until no "@"
    ''' remains or a pass changes nothing. On error the original text is returned, though wStr may
    ''' already be partly replaced.
    ''' </summary>
    Function ParseTitle(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wStr As String, Optional ByRef LineFeed As Boolean = False, Optional AddCommas As Boolean = False) As String

        On Error GoTo ERR_RTN

        ParseTitle = wStr
        Dim wDDe As Short, Nr As Short, ln As Short, wStr2 As String, OldStr As String
        OldStr = wStr

        ' Strings without "@" are returned untouched, skipping all lookups.
        If InStr(wStr, "@") = 0 Then Exit Function

        Dim EndOfLine As String
        ' With LineFeed set, every replaced value is followed by CrLf, so stacked placeholders
        ' land on separate lines.
        If LineFeed Then
            EndOfLine = vbCrLf
        Else
            EndOfLine = ""
        End If

        Do While InStr(wStr, "@") <> 0
            Dim OldWstr = wStr

            ' Longer tokens are replaced before their prefixes: if @Date ran first, "@DateTime"
            ' would become the date followed by "Time". @UserName precedes @User for the same
            ' reason.
            wStr = COMMON_GEN.ReplaceNoCase(wStr, "@DateTime", Format(Now(), "General Date") & EndOfLine, AddCommas)

            wStr = COMMON_GEN.ReplaceNoCase(wStr, "@Date", Format(Now(), "Short Date") & EndOfLine, AddCommas)

            wStr = COMMON_GEN.ReplaceNoCase(wStr, "@Time", Format(Now(), "Medium Time") & EndOfLine, AddCommas)

            Dim wUsrStr As String = Trim(oStm.oUsr.UserName)
            If InStr(wUsrStr, "\") Then
                wUsrStr = Trim(Mid(wUsrStr, InStr(wUsrStr, "\") + 1))
            End If
            If InStr(wUsrStr, "/") Then
                wUsrStr = Trim(Mid(wUsrStr, InStr(wUsrStr, "/") + 1))
            End If
            wStr = COMMON_GEN.ReplaceNoCase(wStr, "@UserName", Trim(wUsrStr) & EndOfLine, AddCommas)
            wStr = COMMON_GEN.ReplaceNoCase(wStr, "@User", Trim(wUsrStr) & EndOfLine, AddCommas)

            wStr = COMMON_GEN.ReplaceNoCase(wStr, "@Database", Trim(oStm.oDtb.DbNam) & EndOfLine, AddCommas)
            wStr = COMMON_GEN.ReplaceNoCase(wStr, "@DTB", Trim(oStm.oDtb.DbNam) & EndOfLine, AddCommas)

            ' GetSelectionAll is only called when the token is present.
            If InStr(LCase(wStr), "@selection") > 0 Then
                wStr2 = GetSelectionAll(oStm, "All")
                wStr = COMMON_GEN.ReplaceNoCase(wStr, "@Selection", Trim(wStr2) & EndOfLine, AddCommas)
            End If
            ' Controllo se uno dei parametri standard
            If InStr(wStr, "@") <> 0 Then
                ' Cerco la dimensione che ha il titolo piu' lungo (PER EVITARE GLI EQUIVOCI TRA DIMENSIONI)
                wDDe = 0 : ln = 0
                ' Several dimension names can match when one is a prefix of another; the longest
                ' wins, e.g. with "Year" and "YearMonth" both found in "@YearMonth", wDDe becomes
                ' YearMonth so "@Year" does not consume part of it.
                For Nr = 1 To oStm.oDtb.DDeNr
                    If InStr(UCase(wStr), "@" & UCase(Trim(oStm.oDtb.DDe(Nr).est))) > 0 Then
                        If Len(Trim(oStm.oDtb.DDe(Nr).est)) > ln Then
                            ln = Len(Trim(oStm.oDtb.DDe(Nr).est))
                            wDDe = Nr
                        End If
                    End If
                Next
                If wDDe > 0 Then
                    If InStr(UCase(wStr), "@" & UCase(Trim(oStm.oDtb.DDe(wDDe).est))) > 0 Then
                        ' Only the chosen dimension is replaced in this pass; other dimension
                        ' tokens are handled by later iterations.
                        wStr2 = GetSelectionDDe(oStm, wDDe) & EndOfLine
                        wStr = COMMON_GEN.ReplaceNoCase(wStr, "@" & UCase(Trim(oStm.oDtb.DDe(wDDe).est)), wStr2, AddCommas)
                    End If
                End If
            End If
            ' Stops on a pass that changes nothing, such as an unknown "@Foo" or a literal "@",
            ' which would otherwise loop forever.
            If OldWstr = wStr Then Exit Do
        Loop

        Return wStr

ERR_RTN:
        ' Reached only through an error, since the normal path returns above.
        ParseTitle = OldStr

        Err.Clear()
    End Function

#End Region

#Region "Log"


#Region "CpsLogSet"
    ''' <summary>
    ''' Each call increments cn once, so all rows written by one call share the same NR value.
    ''' Exceptions inside the Try are swallowed, so logging problems do not reach the caller.
    ''' </summary>
    Sub CpsLogSet(Request As BoardSharedStructures.ClientRequest, oStm As COMMON_TYPES_NET.oStmType, EntrySubmitted As Boolean)
        Dim ll As Short, StmLayoutBlock As Short
        Dim AntStmNormalCube As Boolean
        Dim LogFileName As String
        Dim LogStrActivity As String
        Dim LogString As New StringBuilder()
        Dim LogFirstRow As New StringBuilder()


        ' Nothing is logged when the feature is off, when there is no layout, or when it has no
        ' blocks.
        If Not TYPES_DB.DB10params.CPSXlogEvents Then Exit Sub 'Log events Disabled

        If IsNothing(oStm.oLay) OrElse oStm.oLay.BlockNr = 0 Then Exit Sub 'NoLayout
        Try
            LogStrActivity = String.Empty
            ' Activity label priority: procedure name, layout title, header of a single-block
            ' layout, then "Untitled"; the [P] or [L] prefix tells procedure from layout.
            If Not String.IsNullOrEmpty(oStm.ProcedureName) Then
                LogStrActivity = "[P]-" & Trim(oStm.ProcedureName)
            ElseIf Not String.IsNullOrEmpty(oStm.oLay.LayTitle) Then
                LogStrActivity = "[L]-" & oStm.oLay.LayTitle
            ElseIf oStm.oLay.BlockNr = 1 AndAlso Not String.IsNullOrEmpty(oStm.oLay.Block(1).hdn) Then
                LogStrActivity = "[L]-" & Trim(oStm.oLay.Block(1).hdn)
            Else
                LogStrActivity = "[L]-" & "Untitled"
            End If

            ' One file per month: "Cpsx_" followed by the year and month in yyyyMM form.
            LogFileName = BEng_DB.pathBASE + "\Dataset\Log\" + "Cpsx_" & Format(Now(), "yyyyMM") & ".log"
            cn += 1
            ' These nine fields form a prefix shared by every block row; the header below lists
            ' the same nine, followed by the six block fields.
            Z_Common.TabDelimitedStringBuilder(LogString, Format(cn, "0000000000"))
            Z_Common.TabDelimitedStringBuilder(LogString, Trim(oStm.oUsr.UserName))
            Z_Common.TabDelimitedStringBuilder(LogString, Trim(oStm.oDtb.DbNam))
            Z_Common.TabDelimitedStringBuilder(LogString, Format(Today, "yyyyMMdd"))
            Z_Common.TabDelimitedStringBuilder(LogString, Format(TimeOfDay, "HHmmss"))
            Z_Common.TabDelimitedStringBuilder(LogString, Trim(oStm.oUsr.LastOperation))
            Z_Common.TabDelimitedStringBuilder(LogString, Trim(Request.CapsulePath))
            Z_Common.TabDelimitedStringBuilder(LogString, Trim(Request.ScreenTitle))
            Z_Common.TabDelimitedStringBuilder(LogString, LogStrActivity) '"[L]=Layout/[P]=Procedure"

            ' A new month's file first gets a column header row, flushed immediately before any
            ' data rows are queued.
            If Not BoardUtilities.BoardAsyncLogger.LogFileExists(LogFileName, False) Then
                Z_Common.TabDelimitedStringBuilder(LogFirstRow, "NR")
                Z_Common.TabDelimitedStringBuilder(LogFirstRow, "UserName")
                Z_Common.TabDelimitedStringBuilder(LogFirstRow, "DbName")
                Z_Common.TabDelimitedStringBuilder(LogFirstRow, "Date")
                Z_Common.TabDelimitedStringBuilder(LogFirstRow, "Time")
                Z_Common.TabDelimitedStringBuilder(LogFirstRow, "Operation")
                Z_Common.TabDelimitedStringBuilder(LogFirstRow, "CapsulePath")
                Z_Common.TabDelimitedStringBuilder(LogFirstRow, "ScreenTitle")
                Z_Common.TabDelimitedStringBuilder(LogFirstRow, "[L]=Layout/[P]=Procedure")
                Z_Common.TabDelimitedStringBuilder(LogFirstRow, "CubeName")
                Z_Common.TabDelimitedStringBuilder(LogFirstRow, "CubeVersion")
                Z_Common.TabDelimitedStringBuilder(LogFirstRow, "[L]=Logical/[P]=Physical View")
                Z_Common.TabDelimitedStringBuilder(LogFirstRow, "[N]=Normal / [E]=DataEntry / [S]=Submitted")
                Z_Common.TabDelimitedStringBuilder(LogFirstRow, "ElapsedTime (FirstBlockOnly)")
                Z_Common.TabDelimitedStringBuilder(LogFirstRow, "1=LayoutFirstBlock / 0=MoreLayoutBlocks")
                BoardUtilities.BoardAsyncLogger.Log(LogFileName, LogFirstRow.ToString, False)
                BoardUtilities.BoardAsyncLogger.FlushLog(LogFileName, False)
            End If

            AntStmNormalCube = False

            ' Blocks with DDv 0 carry no cube and are skipped; they do not count as the first
            ' block.
            For ll = 1 To oStm.oLay.BlockNr
                If oStm.oLay.Block(ll).DDv > 0 Then
                    StmLayoutBlock = oStm.oLay.Block(ll).DDv
                    Dim LogRowStr As New StringBuilder()

                    Z_Common.TabDelimitedStringBuilder(LogRowStr, Trim(oStm.oDtb.DDv(StmLayoutBlock).est))
                    ' Version is padded to three digits, e.g. 7 gives "v007".
                    Z_Common.TabDelimitedStringBuilder(LogRowStr, "v" & Format(oStm.oDtb.DDv(StmLayoutBlock).ver, "000"))

                    If oStm.oLay.Block(ll).UseIt <> TYPES_DB.ViewModeCode.VmPhysRC Then 'SQL
                        Z_Common.TabDelimitedStringBuilder(LogRowStr, "[L]")
                    Else    'Physical
                        Z_Common.TabDelimitedStringBuilder(LogRowStr, "[P]")
                    End If

                    ' Entry mode needs both the layout and the block to allow entry;
                    ' EntrySubmitted then picks [S] over [E].
                    If oStm.oLay.AllowEntry And oStm.oLay.Block(ll).AllowEntry Then
                        If EntrySubmitted Then
                            Z_Common.TabDelimitedStringBuilder(LogRowStr, "[S]")
                        Else
                            Z_Common.TabDelimitedStringBuilder(LogRowStr, "[E]")
                        End If
                    Else
                        Z_Common.TabDelimitedStringBuilder(LogRowStr, "[N]") 'Normal
                    End If

                    ' AntStmNormalCube turns True after the first logged row, so only that row
                    ' carries the elapsed time since oStm.TimerBegin and the flag 1; later rows
                    ' get an empty time and 0.
                    If AntStmNormalCube Then
                        Z_Common.TabDelimitedStringBuilder(LogRowStr, String.Empty)
                    Else
                        Z_Common.TabDelimitedStringBuilder(LogRowStr, Z_Common.TimeToStringFromBegin(oStm.TimerBegin))
                    End If

                    If AntStmNormalCube Then
                        Z_Common.TabDelimitedStringBuilder(LogRowStr, "0")
                    Else
                        Z_Common.TabDelimitedStringBuilder(LogRowStr, "1")
                    End If
                    AntStmNormalCube = True

                    ' Each row is the shared prefix plus this block's fields.
                    BoardUtilities.BoardAsyncLogger.Log(LogFileName, LogString.ToString & LogRowStr.ToString, False)
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Rejects any file name whose resolved folder is not exactly the Dataset folder under
    ''' pathBASE: "a.csv" passes, while "sub\a.csv" or "..\a.csv" resolve elsewhere and throw
    ''' BoardServerException. Exceptions from FileInfo itself, e.g. for invalid path characters,
    ''' also reach the caller.
    ''' </summary>
    Sub CheckFilePath(fileName As String)
        Try
            Dim fi As New System.IO.FileInfo(BEng_DB.pathBASE + "\Dataset\" + fileName)
            ' Both sides are full paths, so ".." segments are resolved before the comparison.
            If fi.DirectoryName <> New System.IO.DirectoryInfo(BEng_DB.pathBASE + "\Dataset").FullName Then
                Throw New BoardServerException("The path is not valid, files can be uploaded only in the Dataset directory")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

End Module
