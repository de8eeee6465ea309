' Builds and maintains the time entities of a database (Month, Bimonth, Quarter, Year, Day, Week,
' FiscalYear, held as entity numbers 1 to 10) from the time properties stored in the database
' header. TimePropertiesGetFromDTB reads the header properties back from what the entities
' actually contain. ExFrmTime takes new properties, compares them with the stored ones, validates
' the year range and then either clears every time entity or runs TimeTranslate and SetTimeEnts
' and saves the header. SetTimeEnts walks every day serial of the range, deriving codes and labels
' per entity through GetWeekNRextended and GetFiscalYearNR, merging records and linking them by
' relation. The module field PreTime must be captured by ExFrmTime before SetTimeEnts runs,
' because SetTimeEnts compares against it; the outcome is reported through DtbStr as "OK" or "KO".
Imports KeyFileSupporter
Imports BEng.BEng_DD
Imports BEng.BEng_DB
Imports BEng.TYPES_DB
Imports BoardSharedStructures
Imports COMMON_GEN
Imports COMMON_TYPES_NET

Module BEng_Time
    ''' <summary>
    ''' Header time properties captured at the start of ExFrmTime; SetTimeEnts compares NewTime
    ''' against it to decide which entities to clear and which start year the day loop begins from.
    ''' </summary>
    Private PreTime As New DtbTimePropertiesClass
    ''' <summary>
    ''' True when both new years are zero; it skips the no-change early exit in ExFrmTime so a clear
    ''' request always proceeds.
    ''' </summary>
    Private Clearing As Boolean

    ''' <summary>
    ''' Refreshes the header's TimeProperties from the entity contents: year range from the first
    ''' and last Year codes, active flags from item counts, and default masks where a mask is blank.
    ''' </summary>
    Sub TimePropertiesGetFromDTB(ByVal oStm As oStmType)

        Dim t As DtbTimePropertiesClass = oStm.oDtb.BeXmlHDR.TimeProperties

        Dim i As Int32

        ' Entity numbers 1 to 10 are treated as the time entities throughout this module.
        For i = 1 To 10
            ENTindex(oStm, CShort(i))
        Next

        ' Switches Year to its code index so MoveFirst and MoveLast below read the lowest and
        ' highest year codes, e.g. years 2015 to 2022 give YearFrom 2015 and YearTo 2022.
        oStm.SessionDTB.oEnt(TimeEnts.Year).Index = ENTindexEnum.cod

        ' An empty Year entity leaves the range at 0 and 0, the same pair ExFrmTime treats as a
        ' request to clear all time data.
        t.YearFrom = 0
        t.YearTo = 0
        If oStm.oDtb.ENT(TimeEnts.Year).GetItemNr <> 0 Then
            oStm.oDtb.ENT(TimeEnts.Year).MoveFirst(oStm)
            t.YearFrom = oStm.oDtb.ENT(TimeEnts.Year).B_CodeGet(oStm)
            oStm.oDtb.ENT(TimeEnts.Year).MoveLast(oStm)
            t.YearTo = oStm.oDtb.ENT(TimeEnts.Year).B_CodeGet(oStm)
        End If

        t.TimeLanguage = WinLanguage
        ' Flags come only from item counts, so an enabled entity that holds no items reads back as
        ' inactive.
        t.ActiveBimonth = (oStm.oDtb.ENT(TimeEnts.Bimonth).GetItemNr > 0)
        t.ActiveQuarter = (oStm.oDtb.ENT(TimeEnts.Quarter).GetItemNr > 0)
        t.ActiveDay = (oStm.oDtb.ENT(TimeEnts.Day).GetItemNr > 0)
        t.ActiveDay = (oStm.oDtb.ENT(TimeEnts.Day).GetItemNr > 0)
        t.ActiveWeek = (oStm.oDtb.ENT(TimeEnts.Week).GetItemNr > 0)

        t.FiscalYearAllowed = False
        t.ActiveFiscalYear = False
        ' Fiscal years are permitted only when the FiscalYear entity's wco field is 4 and the
        ' header's first version number is at least 201; otherwise both fiscal flags stay False
        ' whatever the entity holds.
        If oStm.oDtb.DDe(TimeEnts.FiscalYear).wco = 4 And oStm.oDtb.BeXmlHDR.DtbFirstVer >= 201 Then
            t.FiscalYearAllowed = True
            t.ActiveFiscalYear = (oStm.oDtb.ENT(TimeEnts.FiscalYear).GetItemNr > 0)
        End If

        If Trim(t.WeekMask) = String.Empty Then
            t.WeekMask = "Week NN-YYYY"
        End If

        If Trim(t.QuarterMask) = String.Empty Then
            t.QuarterMask = "[default]"
        End If

        ' A fiscal mask without "YY" in any case is replaced; in SetTimeEnts lowercase yy becomes
        ' the fiscal start year and uppercase YY the end year, so the default "yy-YY" gives labels
        ' such as "20-21".
        If Trim(t.FiscalYearMask) = String.Empty Or InStr(UCase(t.FiscalYearMask), "YY") = 0 Then
            t.FiscalYearMask = "yy-YY"
        End If
        t.FiscalYearMask = Trim(t.FiscalYearMask)
    End Sub


    ''' <summary>
    ''' Applies new time properties: detects whether anything relevant changed, normalises masks,
    ''' returns early when nothing changed, clears everything on a 0/0 range, or validates the range
    ''' and rebuilds. DtbCreate only selects the argument passed to DtbVerSet after a rebuild.
    ''' Callers read the result from DtbStr, "OK" plus any warning text on success.
    ''' </summary>
    Public Sub ExFrmTime(ByVal oStm As oStmType, ByVal DtbCreate As Boolean, ByVal NewTime As DtbTimePropertiesClass)
        Dim WrnMsg As String
        Dim i As Int32
        ' r1error nonzero blocks the rebuild block; lswY0 becomes 1 as soon as any compared
        ' property differs.
        Dim r1error, lswY0 As Int16
        PreTime = oStm.oDtb.BeXmlHDR.TimeProperties

        ' Errors never stop this routine; DtbStr starts as "KO" so every early Exit Sub reports
        ' failure, and success is read from Err.Number at the end.
        On Error Resume Next
        DtbStr = "KO"
        Clearing = False
        If NewTime.YearFrom = 0 And NewTime.YearTo = 0 Then
            Clearing = True
        End If
        ' Each comparison below only raises lswY0, so the order of the checks does not matter.
        If PreTime.YearFrom <> NewTime.YearFrom Then
            lswY0 = 1
        End If
        If PreTime.YearTo <> NewTime.YearTo Then
            lswY0 = 1
        End If
        If PreTime.ActiveBimonth <> NewTime.ActiveBimonth Then
            lswY0 = 1
        End If
        If PreTime.ActiveQuarter <> NewTime.ActiveQuarter Then
            lswY0 = 1
        End If
        If PreTime.ActiveDay <> NewTime.ActiveDay Then
            lswY0 = 1
        End If
        If PreTime.ActiveWeek <> NewTime.ActiveWeek Then
            lswY0 = 1
        End If
        If PreTime.ActiveFiscalYear <> NewTime.ActiveFiscalYear Then
            lswY0 = 1
        End If

        ' Masks are trimmed before the mask comparisons below, so surrounding spaces in NewTime
        ' alone do not count as a change.
        NewTime.FiscalYearMask = Trim(NewTime.FiscalYearMask)

        ' In SetTimeEnts uppercase Y in a fiscal-linked quarter mask stands for the fiscal end
        ' year; folding it to lowercase when quarters are not tied to an active fiscal year leaves
        ' only one kind of year token.
        If Not NewTime.ActiveFiscalYear OrElse Not NewTime.QuarterReferredToFiscalYear Then
            NewTime.QuarterMask = Replace(Trim(NewTime.QuarterMask), "Y", "y")
        End If

        ' The week mask always holds lowercase year tokens; SetTimeEnts accepts either case when
        ' filling it.
        NewTime.WeekMask = Replace(Trim(NewTime.WeekMask), "Y", "y")

        ' Bimonth, week, fiscal and quarter sub-settings count as changes only while their own
        ' entity is active.
        If NewTime.ActiveBimonth Then
            If PreTime.BimonthBeginOnMonth <> NewTime.BimonthBeginOnMonth Then
                lswY0 = 1
            End If
        End If
        If NewTime.ActiveWeek Then
            If PreTime.WeekFirstDay <> NewTime.WeekFirstDay Then
                lswY0 = 1
            End If
            If PreTime.WeekFirstOfTheYear <> NewTime.WeekFirstOfTheYear Then
                lswY0 = 1
            End If
            ' WeekFirstOfTheYear 0 builds week labels from the description style, any other value
            ' from WeekMask, so only the setting actually used is compared.
            If NewTime.WeekFirstOfTheYear = 0 Then
                If PreTime.WeekBoardPreviousVersionDescription <> NewTime.WeekBoardPreviousVersionDescription Then
                    lswY0 = 1
                End If
            Else
                If PreTime.WeekMask <> NewTime.WeekMask Then
                    lswY0 = 1
                End If
            End If

        End If

        If NewTime.ActiveFiscalYear Then
            If PreTime.FiscalYearBeginOnMonth <> NewTime.FiscalYearBeginOnMonth Then
                lswY0 = 1
            End If
            If PreTime.FiscalYearMask <> NewTime.FiscalYearMask Then
                lswY0 = 1
            End If
        End If

        If NewTime.ActiveQuarter Then
            If PreTime.QuarterMask <> NewTime.QuarterMask Then
                lswY0 = 1
            End If
            If NewTime.ActiveFiscalYear Then
                If PreTime.QuarterReferredToFiscalYear <> NewTime.QuarterReferredToFiscalYear Then
                    lswY0 = 1
                End If
            End If
        End If

        If PreTime.TimeLanguage <> NewTime.TimeLanguage Then
            lswY0 = 1
        End If

        ' Warnings are produced only when the entity already holds data whose definition changed;
        ' with no change at all the routine returns "OK" without touching the database.
        If Clearing = False Then
            If lswY0 = 1 Then
                If oStm.oDtb.ENT(TimeEnts.Bimonth).GetItemNr > 0 And PreTime.BimonthBeginOnMonth <> NewTime.BimonthBeginOnMonth Then
                    ' Each warning is put in front of earlier text, so a week warning ends up
                    ' above a bimonth warning.
                    WrnMsg = "Warning!:" & vbLf & "Bimonth Definition has been changed" & vbLf & "Data loaded by Bimonth will be lost" & vbLf & vbLf & WrnMsg
                End If
                If oStm.oDtb.ENT(TimeEnts.Week).GetItemNr > 0 And PreTime.WeekFirstDay <> NewTime.WeekFirstDay Then
                    WrnMsg = "Warning!:" & vbLf & "Week Definition has been changed" & vbLf & "Data loaded by Week will be lost" & vbLf & vbLf & WrnMsg
                End If
            End If
            If lswY0 <> 1 Then
                DtbStr = "OK"
                Exit Sub
            End If
        End If

        ' Clear path: r1error = -1 keeps the rebuild block from running, Err.Clear lets only
        ' errors from this block turn DtbStr back to "KO", and only the quarter and day flags of
        ' NewTime are carried into the header.
        If NewTime.YearFrom = 0 And NewTime.YearTo = 0 Then
            r1error = -1
            Err.Clear()
            ClearTime(oStm)
            DtbStr = "OK"

            oStm.oDtb.DtbVerSet(0, True)
            oStm.oDtb.BeXmlHDR.TimeProperties.YearFrom = 0
            oStm.oDtb.BeXmlHDR.TimeProperties.YearTo = 0
            oStm.oDtb.BeXmlHDR.TimeProperties.ActiveQuarter = NewTime.ActiveQuarter
            oStm.oDtb.BeXmlHDR.TimeProperties.ActiveDay = NewTime.ActiveDay
            oStm.oDtb.BeDDheaderSerialize()
            If Err.Number <> 0 Then DtbStr = "KO"

        Else
            '*** CONTROLS ***
            If (NewTime.YearFrom < 1900 Or NewTime.YearFrom > 2100) Then
                ' A year outside 1900 to 2100 leaves DtbStr at "KO".
                Exit Sub
            End If
            If (NewTime.YearTo < 1900 Or NewTime.YearTo > 2100) Then
                Exit Sub
            End If

            ' The start may not move earlier and the end may not move earlier than the stored
            ' range; e.g. stored 2010 to 2020 with new 2008 to 2020 resets YearFrom to 2010 and
            ' exits with "KO", while 2012 to 2022 passes. With a stored 0/0 range any valid years
            ' pass.
            If NewTime.YearFrom < PreTime.YearFrom Then
                NewTime.YearFrom = PreTime.YearFrom
                r1error = -1
            End If
            If NewTime.YearTo < PreTime.YearTo Then
                NewTime.YearTo = PreTime.YearTo
                r1error = -1
            End If
            ' r1error is -1 here, which VB treats as True.
            If r1error Then
                Exit Sub
            End If
            ' Reached with start after end only when no range was stored yet; e.g. 2025 and 2020
            ' are swapped to 2020 to 2025.
            If NewTime.YearFrom > NewTime.YearTo Then
                i = NewTime.YearFrom
                NewTime.YearFrom = NewTime.YearTo
                NewTime.YearTo = i
            End If
        End If

        '*** UPDATING ENTITIES ***
        On Error Resume Next

        ' Entity names are translated before SetTimeEnts, which reloads the definitions at its
        ' end.
        TimeTranslate(oStm, NewTime)

        ' Stored in WinLanguage so TimePropertiesGetFromDTB reports the same language later.
        WinLanguage = NewTime.TimeLanguage
        If r1error = 0 Then
            ' When both ends move and both ranges are set, a first pass runs with the old start:
            ' its deletion bound is the old start year, so nothing is removed while the end is
            ' extended. The second pass with the real start then deletes the leading days, e.g.
            ' 2010 to 2020 becoming 2012 to 2022 first builds 2010 to 2022, then removes
            ' everything before 2012.
            If PreTime.YearTo > 0 And PreTime.YearFrom > 0 And NewTime.YearTo > 0 And NewTime.YearFrom > 0 Then
                If NewTime.YearFrom <> PreTime.YearFrom And NewTime.YearTo <> PreTime.YearTo Then
                    i = NewTime.YearFrom
                    NewTime.YearFrom = PreTime.YearFrom
                    SetTimeEnts(oStm, NewTime)
                    NewTime.YearFrom = i
                End If
            End If
            SetTimeEnts(oStm, NewTime)

            ' The header takes NewTime only after the entities are rebuilt, and is then
            ' serialized.
            oStm.oDtb.BeXmlHDR.TimeProperties = NewTime
            oStm.oDtb.BeDDheaderSerialize()

            If DtbCreate Then
                oStm.oDtb.DtbVerSet(-1, True)
            Else
                oStm.oDtb.DtbVerSet(0, True)
            End If
            ' "OK" is set only if no error was raised after the second On Error Resume Next, which
            ' resets Err.
            If Err.Number = 0 Then DtbStr = "OK" & WrnMsg

        End If
    End Sub

    ''' <summary>
    ''' Empties each of the ten time entities that holds items, through GENclrENT.
    ''' </summary>
    Private Sub ClearTime(ByVal oStm As oStmType)
        Dim t As Int16

        For t = 1 To 10
            If oStm.oDtb.ENT(t).GetItemNr > 0 Then
                GENclrENT(oStm, t, False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the time entities for NewTime. It clears entities whose definition changed or that
    ''' were switched off, reads relation offsets between time entities, builds language name
    ''' tables, then iterates every day serial from 1 January of the earlier start year to 31
    ''' December of the end year. Days before the new start year are deleted; later days are merged
    ''' into each active entity with a code and label and linked to one another. The active entities
    ''' are saved and the definitions reloaded.
    ''' </summary>
    Private Sub SetTimeEnts(ByVal oStm As oStmType, ByVal NewTime As DtbTimePropertiesClass)
        ' Arrays are indexed by entity number 1 to 10; index 0 is not used.
        Dim ActiveEnt(10) As Boolean
        Dim icodtbl(10) As Int32
        Dim NewString(10) As String
        Dim month1, month2, month0, newinfo As String
        Dim datr, datrbgn, datrend, datai As Int32
        Dim jsh, jd, j, Nd, dfh, ddl, ddm, ddd As Int16
        Dim ddf0 As String
        Dim WklastDay, PreWkbegin, LastYear As Int32
        Dim NewInfoDate, WeekChanged, WeekYearChanged, SetTimeEntsLoop As Boolean
        Dim bfd As Int16
        Dim db As String
        Dim ssaveidx(10) As Int32
        Dim sDay As String
        Dim SaveRelations As Boolean
        Dim NN, YY, YYYY As String
        Dim FyBeginYY, FyBeginYYYY, FyEndYY, FyEndYYYY As String


        SetTimeEntsLoop = False
        ' With first version number 740 or higher Bimonth is never built or named and Week records
        ' get no relations.
        Dim IsVer740 As Boolean = oStm.oDtb.BeXmlHDR.DtbFirstVer >= 740

        ActiveEnt(TimeEnts.Month) = True
        ActiveEnt(TimeEnts.Bimonth) = NewTime.ActiveBimonth
        If IsVer740 Then ActiveEnt(TimeEnts.Bimonth) = False

        ActiveEnt(TimeEnts.Quarter) = NewTime.ActiveQuarter
        ActiveEnt(TimeEnts.Year) = True
        ActiveEnt(TimeEnts.Day) = NewTime.ActiveDay
        ActiveEnt(TimeEnts.Week) = NewTime.ActiveWeek
        ActiveEnt(TimeEnts.FiscalYear) = NewTime.ActiveFiscalYear

        ' OLE Automation serial 1 is a Sunday and 2 a Monday, so (serial - WklastDay) \ 7 groups
        ' days into weeks starting Sunday when WeekFirstDay is 0 and starting Monday for any other
        ' value.
        If NewTime.WeekFirstDay = 0 Then
            WklastDay = 1
        Else
            WklastDay = 2
        End If

        WeekChanged = False

        ' Existing weeks are cleared when the numbering rule changes so that codes built under the
        ' old rule do not remain; WeekChanged is then reset, so BCodMerge always receives False.
        If (oStm.oDtb.ENT(TimeEnts.Week).GetItemNr > 0) Then
            If PreTime.WeekFirstOfTheYear <> NewTime.WeekFirstOfTheYear Then
                WeekChanged = True
            End If
            If NewTime.WeekFirstOfTheYear >= 0 Then
                If PreTime.WeekFirstDay <> NewTime.WeekFirstDay Then
                    WeekChanged = True
                End If
            End If
            If NewTime.WeekFirstOfTheYear > 0 Then
                If PreTime.WeekMask <> NewTime.WeekMask Then
                    WeekChanged = True
                End If
            End If
            If WeekChanged Then
                GENclrENT(oStm, TimeEnts.Week, False)
            End If
            WeekChanged = False
        End If

        If Not IsVer740 Then
            If PreTime.BimonthBeginOnMonth <> NewTime.BimonthBeginOnMonth Then
                If oStm.oDtb.ENT(TimeEnts.Bimonth).GetItemNr > 0 Then
                    GENclrENT(oStm, TimeEnts.Bimonth, False)
                End If
            End If
        End If


        ' Fiscal year codes and labels depend on the begin month and mask, so existing fiscal
        ' records are cleared when either changes.
        If NewTime.ActiveFiscalYear Then
            If (PreTime.FiscalYearBeginOnMonth <> NewTime.FiscalYearBeginOnMonth) OrElse (PreTime.FiscalYearMask <> NewTime.FiscalYearMask) Then
                If NewTime.FiscalYearAllowed Then
                    If oStm.oDtb.ENT(TimeEnts.FiscalYear).GetItemNr > 0 Then
                        GENclrENT(oStm, TimeEnts.FiscalYear, False)
                    End If
                End If
            End If
        End If
        ' Quarter labels depend on the mask and, when linked to the fiscal year, on the fiscal
        ' begin month, so any of those changes clears existing quarters.
        If NewTime.ActiveQuarter Then
            If PreTime.QuarterMask <> NewTime.QuarterMask OrElse PreTime.QuarterReferredToFiscalYear <> NewTime.QuarterReferredToFiscalYear Then
                If oStm.oDtb.ENT(TimeEnts.Quarter).GetItemNr > 0 Then
                    GENclrENT(oStm, TimeEnts.Quarter, False)
                End If
            ElseIf NewTime.QuarterReferredToFiscalYear AndAlso Not PreTime.FiscalYearBeginOnMonth = NewTime.FiscalYearBeginOnMonth Then
                If oStm.oDtb.ENT(TimeEnts.Quarter).GetItemNr > 0 Then
                    GENclrENT(oStm, TimeEnts.Quarter, False)
                End If
            End If
        End If

        ' Entities switched off are emptied; a Bimonth entity at first version 740 or higher is
        ' left as is.
        If Not NewTime.ActiveBimonth Then
            If oStm.oDtb.ENT(TimeEnts.Bimonth).GetItemNr > 0 Then
                If Not IsVer740 Then
                    GENclrENT(oStm, TimeEnts.Bimonth, False)
                End If
            End If
        End If

        If Not NewTime.ActiveQuarter Then
            If oStm.oDtb.ENT(TimeEnts.Quarter).GetItemNr > 0 Then
                GENclrENT(oStm, TimeEnts.Quarter, False)
            End If
        End If
        If Not NewTime.ActiveDay Then
            If oStm.oDtb.ENT(TimeEnts.Day).GetItemNr > 0 Then
                GENclrENT(oStm, TimeEnts.Day, False)
            End If
        End If
        If Not NewTime.ActiveWeek Then
            If oStm.oDtb.ENT(TimeEnts.Week).GetItemNr > 0 Then
                GENclrENT(oStm, TimeEnts.Week, False)
            End If
        End If

        If (Not NewTime.ActiveFiscalYear) And NewTime.FiscalYearAllowed Then
            If oStm.oDtb.ENT(TimeEnts.FiscalYear).GetItemNr > 0 Then
                GENclrENT(oStm, TimeEnts.FiscalYear, False)
            End If
        End If


        ' ivRel(Nd, jd) receives the relation offset from entity Nd to entity jd by scanning every
        ' DDr record whose idxl and idxm map through EntTbl to that pair; 0 means no relation, and
        ' when several records match the last one wins.
        Dim ivRel(10, 10) As Int16
        For Nd = 1 To 10
            For jd = 1 To 10
                jsh = oStm.oDtb.DDrNr
                For dfh = 1 To jsh
                    If oStm.oDtb.EntTbl(oStm.oDtb.DDr(dfh).idxl) = Nd And oStm.oDtb.EntTbl(oStm.oDtb.DDr(dfh).idxm) = jd Then
                        ivRel(Nd, jd) = CShort(oStm.oDtb.DDr(dfh).offs)
                    End If
                Next
            Next
        Next

        Dim Month(12) As String, Bimonth(6) As String, Quarter(4) As String
        ' Language -1 is treated as English here and in TimeTranslate.
        If NewTime.TimeLanguage = -1 Then NewTime.TimeLanguage = 0

        ' A fiscal-linked quarter with a blank or "[default]" mask gets "Q.N-YY", which yields
        ' labels such as "Q.2-21".
        If NewTime.ActiveFiscalYear Then
            If NewTime.ActiveQuarter Then
                If NewTime.QuarterReferredToFiscalYear Then
                    If String.IsNullOrEmpty(NewTime.QuarterMask) OrElse NewTime.QuarterMask.ToLower.Contains("default") Then
                        'Default mask = Q.N-YY
                        NewTime.QuarterMask = "Q.N-YY"
                    End If
                End If
            End If
        End If
        ' db is the prefix of week labels; a language value outside 0 to 6 leaves db and the name
        ' tables empty.
        Select Case NewTime.TimeLanguage
            Case 0  'english
                db = "W."
                Month(1) = "Jan" : Month(2) = "Feb" : Month(3) = "Mar" : Month(4) = "Apr" : Month(5) = "May" : Month(6) = "Jun" : Month(7) = "Jul" : Month(8) = "Aug" : Month(9) = "Sep" : Month(10) = "Oct" : Month(11) = "Nov" : Month(12) = "Dec"
                Quarter(1) = "Q.1/" : Quarter(2) = "Q.2/" : Quarter(3) = "Q.3/" : Quarter(4) = "Q.4/"
            Case 1  'french
                db = "S."
                Month(1) = "Jan" : Month(2) = "Fév" : Month(3) = "Mar" : Month(4) = "Avr" : Month(5) = "Mai" : Month(6) = "Jun" : Month(7) = "Jul" : Month(8) = "Aoû" : Month(9) = "Sep" : Month(10) = "Oct" : Month(11) = "Nov" : Month(12) = "Déc"
                Quarter(1) = "T.1/" : Quarter(2) = "T.2/" : Quarter(3) = "T.3/" : Quarter(4) = "T.4/"
            Case 2  'german
                db = "W."
                Month(1) = "Jan" : Month(2) = "Feb" : Month(3) = "Mär" : Month(4) = "Apr" : Month(5) = "Mai" : Month(6) = "Jun" : Month(7) = "Jul" : Month(8) = "Aug" : Month(9) = "Sep" : Month(10) = "Okt" : Month(11) = "Nov" : Month(12) = "Dez"
                Quarter(1) = "T.1/" : Quarter(2) = "T.2/" : Quarter(3) = "T.3/" : Quarter(4) = "T.4/"
            Case 3  'italian
                db = "S."
                Month(1) = "Gen" : Month(2) = "Feb" : Month(3) = "Mar" : Month(4) = "Apr" : Month(5) = "Mag" : Month(6) = "Giu" : Month(7) = "Lug" : Month(8) = "Ago" : Month(9) = "Set" : Month(10) = "Ott" : Month(11) = "Nov" : Month(12) = "Dic"
                Quarter(1) = "1°T." : Quarter(2) = "2°T." : Quarter(3) = "3°T." : Quarter(4) = "4°T."
            Case 4  'portugese
                db = "S."
                Month(1) = "Jan" : Month(2) = "Fev" : Month(3) = "Mar" : Month(4) = "Abr" : Month(5) = "Mai" : Month(6) = "Jun" : Month(7) = "Jul" : Month(8) = "Ago" : Month(9) = "Set" : Month(10) = "Out" : Month(11) = "Nov" : Month(12) = "Dez"
                Quarter(1) = "T.1/" : Quarter(2) = "T.2/" : Quarter(3) = "T.3/" : Quarter(4) = "T.4/"
            Case 5  'spanish
                db = "S."
                Month(1) = "Ene" : Month(2) = "Feb" : Month(3) = "Mar" : Month(4) = "Abr" : Month(5) = "May" : Month(6) = "Jun" : Month(7) = "Jul" : Month(8) = "Ago" : Month(9) = "Sep" : Month(10) = "Oct" : Month(11) = "Nov" : Month(12) = "Dic"
                Quarter(1) = "T.1/" : Quarter(2) = "T.2/" : Quarter(3) = "T.3/" : Quarter(4) = "T.4/"
            Case 6  'swedish
                db = "V."
                Month(1) = "Jan" : Month(2) = "Feb" : Month(3) = "Mar" : Month(4) = "Apr" : Month(5) = "Maj" : Month(6) = "Jun" : Month(7) = "Jul" : Month(8) = "Aug" : Month(9) = "Sep" : Month(10) = "Okt" : Month(11) = "Nov" : Month(12) = "Dec"
                Quarter(1) = "K.1/" : Quarter(2) = "K.2/" : Quarter(3) = "K.3/" : Quarter(4) = "K.4/"
        End Select

        ' Bimonth names join the first letters of two month names. With BimonthBeginOnMonth 0 the
        ' pairs are Jan-Feb "JF" up to Nov-Dec "ND"; otherwise slot 1 is Dec-Jan "DJ" and slots 2
        ' to 6 run Feb-Mar "FM" up to Oct-Nov "ON".
        If Not IsVer740 Then
            If NewTime.BimonthBeginOnMonth = 0 Then
                j = 2
                Do
                    'XE "Bimonthly" 
                    Bimonth(j \ 2) = Left(Month(j - 1), 1) + Left(Month(j), 1)
                    j = j + 2
                Loop Until j > 12
            Else
                Bimonth(1) = Left(Month(12), 1) + Left(Month(1), 1)
                j = 4
                Do
                    Bimonth(j \ 2) = Left(Month(j - 2), 1) + Left(Month(j - 1), 1)
                    j = j + 2
                Loop Until j > 12
            End If
        End If

        ' ddl is where the loop starts (the stored start when one exists), ddm the new start below
        ' which days are deleted, ddd the end year; e.g. stored 2010 and new 2012 to 2022 loop
        ' over 2010 to 2022 and delete 2010 and 2011.
        If PreTime.YearFrom = 0 Then
            ddl = NewTime.YearFrom 'year from
        Else
            ddl = PreTime.YearFrom 'year from
        End If
        ddm = NewTime.YearFrom 'year from
        ddd = NewTime.YearTo 'year to
        ' WinDataFormat sets WinData before LeggiData turns these day-month-year strings into the
        ' day serials the loop uses.
        WinDataFormat()
        month1 = "0101" + Format(ddl, "0000")
        month0 = "0101" + Format(ddm, "0000")
        month2 = "3112" + Format(ddd, "0000")
        ddf0 = "78a"
        datrbgn = LeggiData(month1, ddf0, -1, 7)
        datr = LeggiData(month0, ddf0, 7, -1)
        datrend = LeggiData(month2, ddf0, -1, 7)
        'XE "Year From - Year To" 

        For jd = 1 To 10
            ' Active entities are switched to their code index before the seeks and merges below.
            If ActiveEnt(jd) Then
                oStm.SessionDTB.oEnt(jd).Index = ENTindexEnum.cod
            End If
        Next

        For datai = datrbgn To datrend
            ' Progress is reported on every 30th serial while the percentage is below 100.
            If (datai Mod 30) = 0 AndAlso CShort((datai - datrbgn) * 100 / (datrend - datrbgn)) < 100 Then
                ProgressDataRead(oStm, CShort((datai - datrbgn) * 100 / (datrend - datrbgn)), "")
            End If

            ' Day code is yyyymmdd, month code yyyymm and year code yyyy; e.g. a day in March 2021
            ' gives month code 202103 and label "Mar.21", the last two characters coming from
            ' positions 3 and 4 of "202103".
            icodtbl(TimeEnts.Day) = CInt(Format(DateTime.FromOADate(datai), "yyyyMMdd"))
            NewString(TimeEnts.Day) = CStr(DateTime.FromOADate(datai))
            icodtbl(TimeEnts.Month) = icodtbl(TimeEnts.Day) \ 100
            NewString(TimeEnts.Month) = Month(icodtbl(TimeEnts.Month) Mod 100) + "." + Mid(Trim(icodtbl(TimeEnts.Month)), 3, 2)

            icodtbl(TimeEnts.Year) = icodtbl(TimeEnts.Day) \ 10000
            NewString(TimeEnts.Year) = Format(icodtbl(TimeEnts.Year), "0000")

            ' On the first day and whenever the year changes, bfd records the 7-day block of that
            ' day so week numbers restart at 1 each year.
            NewInfoDate = ((datai = datrbgn) Or (LastYear <> icodtbl(TimeEnts.Year)))
            LastYear = icodtbl(TimeEnts.Year)
            If NewInfoDate Then
                bfd = (datai - WklastDay) \ 7
            End If

            If Not IsVer740 Then
                If NewTime.BimonthBeginOnMonth = 0 Then
                    ' Calendar bimonths: month m goes to slot (m + 1) \ 2, e.g. May gives code
                    ' 202103 and label "MJ21" in English.
                    icodtbl(TimeEnts.Bimonth) = icodtbl(TimeEnts.Year) * 100 + (icodtbl(TimeEnts.Month) Mod 100 + 1) \ 2
                    NewString(TimeEnts.Bimonth) = Bimonth((icodtbl(TimeEnts.Month) Mod 100 + 1) \ 2) + Mid(Trim(icodtbl(TimeEnts.Month)), 3, 2)
                Else
                    ' Shifted bimonths: January is slot 1 of its year, December is slot 1 of the
                    ' next year (December 2021 gives 202201 and "DJ22"), and other months go to (m
                    ' + 2) \ 2, so February and March share slot 2.
                    j = icodtbl(TimeEnts.Month) Mod 100
                    If j = 1 Then
                        j = 1
                        icodtbl(TimeEnts.Bimonth) = icodtbl(TimeEnts.Year) * 100 + j
                        NewString(TimeEnts.Bimonth) = Bimonth(j) + Right(Trim(icodtbl(TimeEnts.Year)), 2)
                    ElseIf j = 12 Then
                        j = 1
                        icodtbl(TimeEnts.Bimonth) = (icodtbl(TimeEnts.Year) + 1) * 100 + j
                        NewString(TimeEnts.Bimonth) = Bimonth(j) + Right(Trim(icodtbl(TimeEnts.Year) + 1), 2)
                    Else
                        j = (j + 2) \ 2
                        icodtbl(TimeEnts.Bimonth) = icodtbl(TimeEnts.Year) * 100 + j
                        NewString(TimeEnts.Bimonth) = Bimonth(j) + Right(Trim(icodtbl(TimeEnts.Year)), 2)
                    End If
                End If
            End If

            WeekYearChanged = False
            If NewTime.WeekFirstOfTheYear = 0 Then
                ' PreWkbegin is the last serial of the 7-day block that contains datai; when that
                ' day falls in the next year, the whole block is coded as week 1 of the next year,
                ' otherwise the week is the block count since the year's first block plus 1.
                PreWkbegin = ((datai - WklastDay) \ 7) * 7 + (6 + WklastDay)

                'WEEK
                'Handle the case where the first day of the week falls after the first week of the year: the first week of the year becomes the following week
                'e.g. 29/06/2003  (sunday week)
                If Right(Format(DateTime.FromOADate(PreWkbegin), "MM-yy"), 2) <> Right(icodtbl(TimeEnts.Year), 2) Then
                    icodtbl(TimeEnts.Week) = (icodtbl(TimeEnts.Year) + 1) * 100 + 1
                Else
                    icodtbl(TimeEnts.Week) = icodtbl(TimeEnts.Year) * 100 + ((datai - WklastDay) \ 7) - bfd + 1
                End If

                ' Style 0 gives prefix, number and year, e.g. "W.05/21"; style 1 the short date of
                ' PreWkbegin; style 2 "[W05] " followed by that date.
                Select Case NewTime.WeekBoardPreviousVersionDescription
                    Case 0
                        'xe "ISO 8601"
                        'xe "weeks number"
                        NewString(TimeEnts.Week) = db + Format((icodtbl(TimeEnts.Week) Mod 100), "00") + "/" + Mid(Trim(icodtbl(TimeEnts.Week)), 3, 2)
                    Case 1
                        NewString(TimeEnts.Week) = Format(DateTime.FromOADate(PreWkbegin), "Short Date")
                    Case 2
                        NewString(TimeEnts.Week) = "[" + Left(db, 1) + Format((icodtbl(TimeEnts.Week) Mod 100), "00") + "] "
                        NewString(TimeEnts.Week) = NewString(TimeEnts.Week) + Format(DateTime.FromOADate(PreWkbegin), "Short Date")
                End Select
            Else
                ' Rule-based week codes are yyyyww; when their year part differs from the calendar
                ' year, as when early January belongs to a week of the previous year,
                ' WeekYearChanged stops the Week-to-Year link for that day.
                icodtbl(TimeEnts.Week) = GetWeekNRextended(NewTime, datai, NN, YY, YYYY)
                If Left(icodtbl(TimeEnts.Week), 4) <> CStr(icodtbl(TimeEnts.Year)) Then
                    WeekYearChanged = True
                End If

                ' Without NN the fixed prefix style is used; otherwise the number is filled first
                ' and then a four-digit token before a two-digit one, e.g. "Week NN-yyyy" becomes
                ' "Week 05-2021".
                If InStr(UCase(NewTime.WeekMask), "NN") = 0 Then
                    NewString(TimeEnts.Week) = db + Format((icodtbl(TimeEnts.Week) Mod 100), "00") + "/" + Mid(Trim(icodtbl(TimeEnts.Week)), 3, 2)
                Else
                    newinfo = String.Empty
                    If InStr(NewTime.WeekMask, "NN") > 0 Then
                        newinfo = ReplaceNoCase(NewTime.WeekMask, "NN", NN, False)
                    ElseIf InStr(NewTime.WeekMask, "nn") > 0 Then
                        newinfo = ReplaceNoCase(NewTime.WeekMask, "nn", NN, False)
                    End If

                    'xe "Mask"
                    If InStr(newinfo, "YYYY") > 0 Then
                        newinfo = ReplaceNoCase(newinfo, "YYYY", YYYY, False)
                    ElseIf InStr(newinfo, "yyyy") > 0 Then
                        newinfo = ReplaceNoCase(newinfo, "yyyy", YYYY, False)
                    ElseIf InStr(newinfo, "YY") > 0 Then
                        newinfo = ReplaceNoCase(newinfo, "YY", YY, False)
                    ElseIf InStr(newinfo, "yy") > 0 Then
                        newinfo = ReplaceNoCase(newinfo, "yy", YY, False)
                    End If
                    NewString(TimeEnts.Week) = Trim(newinfo)
                End If
            End If

            If NewTime.ActiveFiscalYear Then
                ' Lowercase yyyy or yy is replaced by the fiscal start year and then uppercase
                ' YYYY or YY by the end year, both case-sensitive; e.g. a fiscal begin month value
                ' of 3 and a day in February 2021 give code 2021 and "yy-YY" becomes "20-21". An
                ' empty result falls back to the numeric code.
                icodtbl(TimeEnts.FiscalYear) = GetFiscalYearNR(datai, NewTime, FyBeginYY, FyBeginYYYY, FyEndYY, FyEndYYYY)
                newinfo = String.Empty
                If InStr(NewTime.FiscalYearMask, "yyyy") > 0 Then
                    newinfo = ReplaceCase(NewTime.FiscalYearMask, "yyyy", FyBeginYYYY)
                ElseIf InStr(NewTime.FiscalYearMask, "yy") > 0 Then
                    newinfo = ReplaceCase(NewTime.FiscalYearMask, "yy", FyBeginYY)
                End If
                If newinfo = String.Empty Then
                    newinfo = NewTime.FiscalYearMask
                End If
                If InStr(newinfo, "YYYY") > 0 Then
                    newinfo = ReplaceCase(newinfo, "YYYY", FyEndYYYY)
                ElseIf InStr(newinfo, "YY") > 0 Then
                    newinfo = ReplaceCase(newinfo, "YY", FyEndYY)
                End If
                If newinfo = String.Empty Then
                    newinfo = CStr(icodtbl(TimeEnts.FiscalYear))
                End If
                NewString(TimeEnts.FiscalYear) = Trim(newinfo)
            End If

            ' Quarter code is year * 100 + (m + 2) \ 3, e.g. August gives 202103; with no year
            ' token in the mask the label is the language prefix plus two-digit year, e.g.
            ' "Q.3/21".
            icodtbl(TimeEnts.Quarter) = icodtbl(TimeEnts.Year) * 100 + (icodtbl(TimeEnts.Month) Mod 100 + 2) \ 3
            If InStr(UCase(NewTime.QuarterMask), "YY") = 0 Then
                NewString(TimeEnts.Quarter) = Quarter((icodtbl(TimeEnts.Month) Mod 100 + 2) \ 3) + Right(Trim(icodtbl(TimeEnts.Year)), 2)
            Else
                ' Quarter + Year
                If Not NewTime.ActiveFiscalYear Then
                    ' Fiscal year parts are computed even with the FiscalYear entity inactive,
                    ' because a fiscal-linked quarter mask still uses them.
                    icodtbl(TimeEnts.FiscalYear) = GetFiscalYearNR(datai, NewTime, FyBeginYY, FyBeginYYYY, FyEndYY, FyEndYYYY)
                End If

                newinfo = String.Empty
                NN = Format((icodtbl(TimeEnts.Month) Mod 100 + 2) \ 3, "0")
                ' For fiscal begin month values that are multiples of 3 the quarter number is
                ' shifted; with value 3, August (calendar Q3) becomes 2 and February (Q1) becomes
                ' 0 + 4 = 4. Other begin months keep calendar quarter numbers.
                If NewTime.QuarterReferredToFiscalYear AndAlso NewTime.ActiveFiscalYear Then
                    If NewTime.FiscalYearBeginOnMonth Mod 3 = 0 Then
                        'FiscalYear start on Jan, Apr, Jul, Oct
                        NN = CDbl(NN) - NewTime.FiscalYearBeginOnMonth / 3
                        If CDbl(NN) < 1 Then
                            NN = CDbl(NN) + 4
                        End If
                    End If
                End If

                ' "NN" is replaced before a single "N", so "Q.N-YY" becomes "Q.2-YY" before the
                ' year step.
                If InStr(UCase(NewTime.QuarterMask), "NN") > 0 Then
                    'xe "Mask"
                    'xe "Quarter"
                    newinfo = ReplaceNoCase(NewTime.QuarterMask, "NN", NN, False)
                ElseIf InStr(UCase(NewTime.QuarterMask), "N") > 0 Then
                    newinfo = ReplaceNoCase(NewTime.QuarterMask, "N", NN, False)
                End If
                If newinfo = String.Empty Then
                    newinfo = NewTime.QuarterMask
                End If
                ' Calendar quarters fill any-case year tokens from the calendar year;
                ' fiscal-linked quarters use lowercase for the start year and uppercase for the
                ' end year, so "Q.2-YY" for August 2020 with begin value 3 becomes "Q.2-21".
                If Not NewTime.QuarterReferredToFiscalYear Then
                    If InStr(UCase(newinfo), "YYYY") > 0 Then
                        newinfo = ReplaceNoCase(newinfo, "YYYY", Trim(NewString(TimeEnts.Year)), False)
                    ElseIf InStr(UCase(newinfo), "YY") > 0 Then
                        newinfo = ReplaceNoCase(newinfo, "YY", Right(Trim(NewString(TimeEnts.Year)), 2), False)
                    End If
                Else

                    If InStr(newinfo, "yyyy") > 0 Then
                        newinfo = ReplaceCase(newinfo, "yyyy", FyBeginYYYY)
                    ElseIf InStr(newinfo, "yy") > 0 Then
                        newinfo = ReplaceCase(newinfo, "yy", FyBeginYY)
                    End If

                    If InStr(newinfo, "YYYY") > 0 Then
                        newinfo = ReplaceCase(newinfo, "YYYY", FyEndYYYY)
                    ElseIf InStr(newinfo, "YY") > 0 Then
                        newinfo = ReplaceCase(newinfo, "YY", FyEndYY)
                    End If


                End If

                If newinfo = String.Empty Then
                    newinfo = CStr(icodtbl(TimeEnts.Quarter))
                End If
                NewString(TimeEnts.Quarter) = Trim(newinfo)
            End If

            ' Days before the new start year remove this day's record from each active entity,
            ' except a week within seven days of the new start and a fiscal year whose code is at
            ' or after the new start year, since those still cover kept days.
            If datai < datr Then

                'xe "Eliminate period"
                For Nd = 1 To 10
                    If ActiveEnt(Nd) AndAlso Not (Nd = TimeEnts.Week And datai + 7 > datr) AndAlso Not (Nd = TimeEnts.FiscalYear And Val(CStr(icodtbl(TimeEnts.FiscalYear))) >= ddm) Then
                        ' Deletion happens only when the seek by code finds the record.
                        oStm.oDtb.ENT(Nd).BCodSeekIdx(oStm, icodtbl(Nd), 0)
                        If oStm.SessionDTB.oEnt(Nd).NoMatch = False Then
                            oStm.oDtb.ENT(Nd).BDelete(oStm)
                        End If
                    End If
                Next

            Else
                ' -------- Bcodmerge   ---------
                ' Entities definition
                For Nd = 1 To 10
                    ' Day records are merged with the serial as text, other entities with their
                    ' label; each entity's Sidx is kept so the relation pass can point at the
                    ' record just merged.
                    If ActiveEnt(Nd) Then
                        If Nd = TimeEnts.Day Then
                            sDay = CStr(datai)
                        Else
                            sDay = NewString(Nd)
                        End If
                        oStm.oDtb.ENT(Nd).BCodMerge(oStm, icodtbl(Nd), True, WeekChanged, sDay, False, True, False, SetTimeEntsLoop, SaveRelations, False, False, False, 0)
                        ssaveidx(Nd) = oStm.SessionDTB.oEnt(Nd).Sidx
                    End If
                Next

                'RECORD HOLDING THE TIME RELATIONS
                For Nd = 1 To 10
                    ' Each active entity gets, for every active related entity with a nonzero
                    ' offset, a link to that entity's record for the same day.
                    If Not IsVer740 OrElse Nd <> TimeEnts.Week Then
                        If ActiveEnt(Nd) Then
                            For jd = 1 To 10
                                If Not (Nd = TimeEnts.Week And jd = TimeEnts.Year And WeekYearChanged) Then
                                    If ActiveEnt(jd) AndAlso ivRel(Nd, jd) > 0 Then
                                        oStm.oDtb.ENT(Nd).B_RelMoreSet(oStm, ivRel(Nd, jd), ssaveidx(jd))
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Next

        ' Saves each active entity, then reloads definitions, refreshes the display and resets, in
        ' that order.
        For Nd = 1 To 10
            If ActiveEnt(Nd) Then
                oStm.oDtb.ENT(Nd).FileEntSave(True, False, False)
            End If
        Next

        Call BeDD_Load(oStm, False, Nothing)
        DspEntSet(oStm)
        Call DD_Reset(oStm, False, False, False, False, False, Nothing)
    End Sub

    ''' <summary>
    ''' Returns the fiscal end year as the code and fills the start and end years as four- and
    ''' two-digit strings. A begin month value m means months 1 to m belong to the fiscal year
    ''' ending in the current year, so value 3 puts January to March in the year that started the
    ''' previous calendar year. Value 0 makes start and end both the calendar year.
    ''' </summary>
    Private Function GetFiscalYearNR(ByRef g As Int32, ByVal NewTime As DtbTimePropertiesClass, ByRef ayy As String, ByRef ayyyy As String, ByRef pYY As String, ByRef pYYYY As String) As Int32
        Dim FiscalYear, y, mon, nextFiscalYear As Int16

        y = CShort(Format(DateTime.FromOADate(g), "yyyy"))
        mon = CShort(Format(DateTime.FromOADate(g), "MM"))

        If NewTime.FiscalYearBeginOnMonth = 0 Then
            'XE  "Fiscal Year"
            FiscalYear = y
            nextFiscalYear = y
        Else
            If mon < NewTime.FiscalYearBeginOnMonth + 1 Then
                FiscalYear = (y - 1)
                nextFiscalYear = y
            Else
                FiscalYear = y
                nextFiscalYear = (y + 1)
            End If
        End If


        ' Formatting then Val returns nextFiscalYear unchanged as a number.
        GetFiscalYearNR = Val(Format(nextFiscalYear, "0000"))

        ayyyy = Format(FiscalYear, "0000")
        ayy = Right(ayyyy, 2)

        pYYYY = Format(nextFiscalYear, "0000")
        pYY = Right(pYYYY, 2)
    End Function

    ''' <summary>
    ''' Computes the week number with DatePart, WeekFirstDay + 1 giving FirstDayOfWeek (1 Sunday, 2
    ''' Monday) and WeekFirstOfTheYear giving FirstWeekOfYear (1 Jan1, 2 FirstFourDays, 3
    ''' FirstFullWeek). For Monday with FirstFourDays a week above 52 becomes 1 when the date a week
    ''' later is week 2. Returns yyyyww and fills the number and year strings.
    ''' </summary>
    Private Function GetWeekNRextended(ByVal NewTime As DtbTimePropertiesClass, ByRef g As Int32, ByRef wNN As String, ByRef wYY As String, ByRef wYYYY As String) As Int32
        Dim w, y, mon As Int16

        If (NewTime.WeekFirstDay + 1) = 2 And NewTime.WeekFirstOfTheYear = 2 Then
            ' condition added so that week 53 is not reported as started
            w = DateAndTime.DatePart(DateInterval.WeekOfYear, DateTime.FromOADate(g), FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFourDays)
            If w > 52 Then
                If DateAndTime.DatePart(DateInterval.WeekOfYear, DateTime.FromOADate(g + 7), FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFourDays) = 2 Then
                    w = 1
                End If
            End If
        Else
            w = DateAndTime.DatePart(DateInterval.WeekOfYear, DateTime.FromOADate(g), CType(NewTime.WeekFirstDay + 1, FirstDayOfWeek), CType(NewTime.WeekFirstOfTheYear, FirstWeekOfYear))
        End If

        y = CShort(Format(DateTime.FromOADate(g), "yyyy"))
        mon = CShort(Format(DateTime.FromOADate(g), "MM"))

        ' Week and calendar year disagree at year ends: a week above 40 in January or February
        ' belongs to the previous year, a week below 3 in November or December to the next; e.g. a
        ' late-December day reported as week 1 gives code (year + 1) * 100 + 1.
        If w > 40 And mon < 3 Then
            y = y - 1
        Else
            If w < 3 And mon > 10 Then
                y = y + 1
            End If
        End If


        GetWeekNRextended = Val(Format(y, "0000") + Format(w, "00"))
        wNN = Format(w, "00")

        wYYYY = Format(y, "0000")
        wYY = Right(wYYYY, 2)
    End Function

    ''' <summary>
    ''' Returns only the week number for a day serial under the stored header's week rule, with the
    ''' same week-53 handling and no year adjustment.
    ''' </summary>
    Public Function GetWeekNRpure(ByVal oStm As oStmType, ByRef g As Int32) As Int32
        Dim w As Int16
        Dim NewTime As DtbTimePropertiesClass

        NewTime = oStm.oDtb.BeXmlHDR.TimeProperties
        If (NewTime.WeekFirstDay + 1) = 2 And NewTime.WeekFirstOfTheYear = 2 Then
            ' condition added so that week 53 is not reported as started
            w = DateAndTime.DatePart(DateInterval.WeekOfYear, DateTime.FromOADate(g), FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFourDays)
            If w > 52 Then
                If DateAndTime.DatePart(DateInterval.WeekOfYear, DateTime.FromOADate(g + 7), FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFourDays) = 2 Then
                    w = 1
                End If
            End If
        Else
            w = DateAndTime.DatePart(DateInterval.WeekOfYear, DateTime.FromOADate(g), CType(NewTime.WeekFirstDay + 1, FirstDayOfWeek), CType(NewTime.WeekFirstOfTheYear, FirstWeekOfYear))
        End If

        GetWeekNRpure = w
    End Function


    ''' <summary>
    ''' Writes language-specific names into the est field of entity slots 1, 2, 3, 6, 7 and 8; slot
    ''' 2 is named only below first version 740, and slots left empty are skipped. The Week slot
    ''' also gets wco 6 and a nonzero wde, and each renamed slot is stored through BeMaintain_DDe.
    ''' </summary>
    Private Sub TimeTranslate(ByVal oStm As oStmType, ByVal NewTime As DtbTimePropertiesClass)
        Dim VetTemp(10) As String
        Dim TimeEnt As Int16

        If NewTime.TimeLanguage = -1 Then
            NewTime.TimeLanguage = 0
        End If
        Select Case NewTime.TimeLanguage
            Case 0  'english
                VetTemp(1) = "Month"
                If (oStm.oDtb.BeXmlHDR.DtbFirstVer < 740) Then VetTemp(2) = "Bimonth"
                VetTemp(3) = "Quarter" : VetTemp(6) = "Year" : VetTemp(7) = "Day" : VetTemp(8) = "Week"
            Case 1  'french
                VetTemp(1) = "Mois"
                If (oStm.oDtb.BeXmlHDR.DtbFirstVer < 740) Then VetTemp(2) = "Bimestre"
                VetTemp(3) = "Trimestre" : VetTemp(6) = "Année" : VetTemp(7) = "Jour" : VetTemp(8) = "Sémaine"
            Case 2  'german
                VetTemp(1) = "Monat"
                If (oStm.oDtb.BeXmlHDR.DtbFirstVer < 740) Then VetTemp(2) = "ZweiMonate"
                VetTemp(3) = "Quartal" : VetTemp(6) = "Jahr" : VetTemp(7) = "Tag" : VetTemp(8) = "Woche"
            Case 3  'italian
                VetTemp(1) = "Mese"
                If (oStm.oDtb.BeXmlHDR.DtbFirstVer < 740) Then VetTemp(2) = "Bimestre"
                VetTemp(3) = "Trimestre" : VetTemp(6) = "Anno" : VetTemp(7) = "Giorno" : VetTemp(8) = "Settimana"
            Case 4  'portugese
                VetTemp(1) = "Mês"
                If (oStm.oDtb.BeXmlHDR.DtbFirstVer < 740) Then VetTemp(2) = "Bimestre"
                VetTemp(3) = "Trimestre" : VetTemp(6) = "Ano" : VetTemp(7) = "Dia" : VetTemp(8) = "Semana"
            Case 5  'spanish
                VetTemp(1) = "Mes"
                If (oStm.oDtb.BeXmlHDR.DtbFirstVer < 740) Then VetTemp(2) = "Bimestre"
                VetTemp(3) = "Trimestre" : VetTemp(6) = "Año" : VetTemp(7) = "Día" : VetTemp(8) = "Semana"
            Case 6  'swedish
                VetTemp(1) = "Månad"
                If (oStm.oDtb.BeXmlHDR.DtbFirstVer < 740) Then VetTemp(2) = "Tvåmonader"
                VetTemp(3) = "Kvartal" : VetTemp(6) = "År" : VetTemp(7) = "Dag" : VetTemp(8) = "Vecka"
        End Select

        For TimeEnt = 1 To 10
            If Trim(VetTemp(TimeEnt)) <> "" Then
                oStm.oDtb.DDe(TimeEnt).est = VetTemp(TimeEnt)
                If TimeEnt = TimeEnts.Week Then
                    oStm.oDtb.DDe(TimeEnt).wco = 6
                    If oStm.oDtb.DDe(TimeEnt).wde = 0 Then
                        oStm.oDtb.DDe(TimeEnt).wde = 32
                    End If
                End If
                BeMaintain_DDe(oStm, "edit", TimeEnt, 0)
            End If
        Next
    End Sub

    ' TIME SERIES MANAGEMENT
    Private Sub WinDataFormat()
        ' Determines the system date order by parsing the same date written three ways; a day
        ' value of 13 cannot be a month, so only an order that reads the first field as day
        ' accepts "13-01-1994".
        Dim Ns As String
        Dim Nk As Int32

        ' Day-month-year is tried first; a failed parse resumes at the month-day-year attempt, and
        ' a second failure at year-month-day.
        On Error GoTo L0
        Nk = CInt(DateValue("13-01-1994").ToOADate())
        Ns = "DMY"
        GoTo L4
L0:
        Resume L1
L1:
        On Error GoTo L2

        Nk = CInt(DateValue("01-13-1994").ToOADate())
        Ns = "MDY"
        GoTo L4
L2:
        Resume L3
L3:
        Nk = CInt(DateValue("1994-01-13").ToOADate())
        Ns = "YMD"

L4:
        ' WinData receives the three-letter order, e.g. "DMY", for later date parsing.
        WinData = Left(UCase(Trim(Ns)), 3)
    End Sub


End Module
