' Converts a date code string into a numeric date string, usually yyyymm or yyyymmdd, with the
' code's layout chosen by et and the code's length. The key et*100+Len(etcod) selects one Select
' Case branch. Most branches decide which digit pair is the year by testing it against thresholds,
' then prefix 19 or 20 to a two-digit year. Month names are turned into numbers by their position
' in a list: a fixed string, or oStm.oDtb.BimList. Any runtime error in a conversion jumps to a
' handler that returns "0".
Imports COMMON_TYPES_NET


Partial Module RGA_01


    ''' <summary>
    ''' Results include a six-digit year-month, an eight-digit year-month-day, a bare year, the code
    ''' passed through unchanged, or "0" for an unknown layout or an error. Neither ByRef argument
    ''' is assigned here.
    ''' </summary>
    Public Function RdbTime(ByVal oStm As oStmType, ByRef et As Short, ByRef etcod As String) As String
        '04.09.01
        '| Rdb("date").value to CalAge date 1998xxxx
        Dim eat As Short, bp As Short, es As String
        RdbTime = "0"
        ' -7 is a sentinel meaning no conversion was done; only the pass-through branch leaves it
        ' untouched.
        Dim int_date As Integer = -7
        Dim RdbTime_Test_Number As String = "0"
        ' CInt, FromOADate or Asc failing on unexpected text (for example letters, or an empty
        ' code with et 2) ends up at hell, so such codes yield "0" rather than an exception.
        On Error GoTo hell

        ' The key packs et and the code length together; for example, et=2 with "0398" gives 204,
        ' and et=7 with "150398" gives 706.
        eat = et * 100 + Len(etcod)

        Select Case eat
            ' For these keys int_date keeps -7, so the code itself is returned unchanged.
            Case 401 To 599, 901 To 1099
                RdbTime_Test_Number = etcod

            Case 204
                If Asc(Left(UCase(etcod), 1)) > Asc("A") - 1 And Asc(Left(UCase(etcod), 1)) < Asc("Z") + 1 Then
                    ' The position of "_" plus the first two letters in BimList, integer-divided
                    ' by 3, becomes the month. A match at position 15 gives 5, which formats as
                    ' "05". No match gives 0 and the month "00".
                    bp = InStr(oStm.oDtb.BimList, "_" & LCase(Left(etcod, 2)))
                    bp = bp \ 3
                    If Val(Mid(etcod, 3, 2)) > 50 Then
                        int_date = CInt("19" & Mid(etcod, 3, 2) & Format(bp, "00"))
                    Else
                        int_date = CInt("20" & Mid(etcod, 3, 2) & Format(bp, "00"))
                    End If
                Else
                    ' The first pair is taken as the year when it exceeds 6, so "9803" gives
                    ' 199803 and "1203" gives 201203. Otherwise the second pair is tested, so
                    ' "0398" gives 199803. When both pairs are 6 or less, as in "0405", the code
                    ' is read as year-month and gives 200405.
                    If Val(Mid(etcod, 1, 2)) > 6 Then
                        If Val(Mid(etcod, 1, 2)) > 50 Then
                            int_date = CInt("19" & etcod)
                        Else
                            int_date = CInt("20" & etcod)
                        End If
                    ElseIf Val(Mid(etcod, 3, 2)) > 50 Then
                        int_date = CInt("19" & Mid(etcod, 3, 2) & Mid(etcod, 1, 2))
                    ElseIf Val(Mid(etcod, 3, 2)) > 6 Then
                        int_date = CInt("20" & Mid(etcod, 3, 2) & Mid(etcod, 1, 2))
                    Else
                        int_date = CInt("20" & Mid(etcod, 1, 2) & Mid(etcod, 3, 2))
                    End If
                End If

            Case 203
                ' A single-digit month is padded with "0". "983" gives 199803, "398" gives 199803,
                ' "317" gives 201703, and "034" gives 200304.
                If Val(Mid(etcod, 1, 2)) > 6 Then
                    If Val(Mid(etcod, 1, 2)) > 50 Then
                        int_date = CInt("19" & Left(etcod, 2) & "0" & Right(etcod, 1))
                    Else
                        int_date = CInt("20" & Left(etcod, 2) & "0" & Right(etcod, 1))
                    End If
                ElseIf Val(Mid(etcod, 2, 2)) > 50 Then
                    int_date = CInt("19" & Right(etcod, 2) & "0" & Left(etcod, 1))
                ElseIf Val(Mid(etcod, 3, 1)) > 6 Then
                    int_date = CInt("20" & Right(etcod, 2) & "0" & Left(etcod, 1))
                Else
                    int_date = CInt("20" & Left(etcod, 2) & "0" & Right(etcod, 1))
                End If

            Case 205
                If Asc(Left(UCase(etcod), 1)) > Asc("A") - 1 And Asc(Left(UCase(etcod), 1)) < Asc("Z") + 1 Then
                    bp = InStr(oStm.oDtb.BimList, "_" & LCase(Left(etcod, 2)))
                    bp = bp \ 3
                    ' Here the two-digit year sits at characters 4-5, after the two letters and
                    ' one more character.
                    If Val(Mid(etcod, 4, 2)) > 50 Then
                        int_date = CInt("19" & Mid(etcod, 4, 2) & Format(bp, "00"))
                    Else
                        int_date = CInt("20" & Mid(etcod, 4, 2) & Format(bp, "00"))
                    End If

                ElseIf Val(Mid(etcod, 2, 1)) = 1 Or Val(Mid(etcod, 2, 1)) = 2 Then
                    int_date = CInt(Right(etcod, 4) & "0" & Left(etcod, 1))
                Else
                    int_date = CInt(Left(etcod, 4) & "0" & Right(etcod, 1))
                End If

            Case 303
                ' A first digit over 4 marks characters 1-2 as the year and character 3 as the
                ' month. Failing that, a third digit over 4 marks characters 2-3 as the year and
                ' character 1 as the month. In every other case the first reading is used.
                If Val(Mid(etcod, 1, 1)) > 4 Then
                    If Val(Mid(etcod, 1, 2)) > 50 Then
                        int_date = CInt("19" & Mid(etcod, 1, 2) & Format(Mid(etcod, 3, 1), "00"))
                    Else
                        int_date = CInt("20" & Mid(etcod, 1, 2) & Format(Mid(etcod, 3, 1), "00"))
                    End If

                ElseIf Val(Mid(etcod, 3, 1)) > 4 Then
                    If Val(Mid(etcod, 2, 2)) > 50 Then
                        int_date = CInt("19" & Mid(etcod, 2, 2) & Format(Mid(etcod, 1, 1), "00"))
                    Else
                        int_date = CInt("20" & Mid(etcod, 2, 2) & Format(Mid(etcod, 1, 1), "00"))
                    End If
                Else
                    If Val(Mid(etcod, 1, 2)) > 50 Then
                        int_date = CInt("19" & Mid(etcod, 1, 2) & Format(Mid(etcod, 3, 1), "00"))
                    Else
                        int_date = CInt("20" & Mid(etcod, 1, 2) & Format(Mid(etcod, 3, 1), "00"))
                    End If
                End If

            Case 304
                ' A pair over 4 is taken as the year. "0398" gives 199803, "9803" gives 199803,
                ' and "0304" falls to the last branch, giving 200304.
                If Val(Mid(etcod, 3, 2)) > 4 Then
                    If Val(Mid(etcod, 3, 2)) > 50 Then
                        int_date = CInt("19" & Mid(etcod, 3, 2) & Mid(etcod, 1, 2))
                    Else
                        int_date = CInt("20" & Mid(etcod, 3, 2) & Mid(etcod, 1, 2))
                    End If
                ElseIf Val(Mid(etcod, 1, 2)) > 4 Then
                    If Val(Mid(etcod, 1, 2)) > 50 Then
                        int_date = CInt("19" & etcod)
                    Else
                        int_date = CInt("20" & etcod)
                    End If
                Else
                    int_date = CInt("20" & etcod)
                End If

            Case 305
                If Val(Mid(etcod, 2, 1)) = 1 Or Val(Mid(etcod, 2, 1)) = 2 Then
                    'if eint part exists is yyQmm , i.e. q in mid 2nd position
                    int_date = CInt(Right(etcod, 4) & "0" & Left(etcod, 1))
                Else
                    'if eint part exists is mmQyy i.e q in mid 3rd position
                    int_date = CInt(Left(etcod, 4) & "0" & Right(etcod, 1))
                End If

            Case 104
                ' A month can't exceed 12, so a larger pair must be the year. "0112", where
                ' neither pair exceeds 12, is read as year-month and gives 200112.
                If Val(Mid(etcod, 1, 2)) > 12 Then
                    If Val(Mid(etcod, 1, 2)) > 50 Then
                        int_date = CInt("19" & etcod)
                    Else
                        int_date = CInt("20" & etcod)
                    End If

                ElseIf Val(Mid(etcod, 3, 2)) > 50 Then
                    int_date = CInt("19" & Mid(etcod, 3, 2) & Mid(etcod, 1, 2))
                ElseIf Val(Mid(etcod, 3, 2)) > 12 Then
                    int_date = CInt("20" & Mid(etcod, 3, 2) & Mid(etcod, 1, 2))
                Else
                    int_date = CInt("20" & etcod)
                End If

            Case 105
                ' This works like the four-character case, but character 3 is skipped as a
                ' separator, and the pairs are taken from characters 1-2 and 4-5.
                If Val(Mid(etcod, 1, 2)) > 12 Then
                    If Val(Mid(etcod, 1, 2)) > 50 Then
                        int_date = CInt("19" & Mid(etcod, 1, 2) & Mid(etcod, 4, 2))
                    Else
                        int_date = CInt("20" & Mid(etcod, 1, 2) & Mid(etcod, 4, 2))
                    End If
                ElseIf Val(Mid(etcod, 4, 2)) > 50 Then
                    int_date = CInt("19" & Mid(etcod, 4, 2) & Mid(etcod, 1, 2))
                ElseIf Val(Mid(etcod, 4, 2)) > 12 Then
                    int_date = CInt("20" & Mid(etcod, 4, 2) & Mid(etcod, 1, 2))
                Else
                    int_date = CInt("20" & Mid(etcod, 1, 2) & Mid(etcod, 4, 2))
                End If

            Case 106, 206, 306
                ' "199803" is kept as it is, while "031998" is reordered to 199803.
                If Val(Mid(etcod, 1, 2)) > 12 Then
                    int_date = CInt(etcod)
                Else
                    int_date = CInt(Mid(etcod, 3, 4) & Mid(etcod, 1, 2))
                End If

            Case 108
                ' Only year and month are kept. "19980315" gives 199803, and day-first "15031998"
                ' gives 199803.
                If Val(Mid(etcod, 1, 2)) > 12 Then
                    int_date = CInt(Left(etcod, 6))
                Else
                    int_date = CInt(Mid(etcod, 5, 4) & Mid(etcod, 3, 2))
                End If

            Case 110
                ' The dashes are removed and the day is dropped, so "1998-03-15" gives 199803.
                int_date = CInt(Left(Replace(etcod, "-", ""), 6))

            Case 705
                ' The code is read as an OLE Automation day serial number; "36526" gives 20000101.
                int_date = CInt(Format(Date.FromOADate(CInt(etcod)), "yyyyMMdd"))

            Case 706
                ' A last pair over 31 or equal to 0 can't be a day, so it must be the year:
                ' "150398" gives 19980315. A first pair failing the same test makes the code
                ' year-first: "980315" gives 19980315. When both pairs could be days, as in
                ' "120315", the code is read as year-first in the 2000s, giving 20120315.
                If Val(Mid(etcod, 5, 2)) > 31 Or Val(Mid(etcod, 5, 2)) = 0 Then
                    If Val(Mid(etcod, 5, 2)) > 50 Then
                        int_date = CInt("19" & Mid(etcod, 5, 2) & Mid(etcod, 3, 2) & Mid(etcod, 1, 2))
                    Else
                        int_date = CInt("20" & Mid(etcod, 5, 2) & Mid(etcod, 3, 2) & Mid(etcod, 1, 2))
                    End If
                ElseIf Val(Mid(etcod, 1, 2)) > 31 Or Val(Mid(etcod, 1, 2)) = 0 Then
                    If Val(Mid(etcod, 1, 2)) > 50 Then
                        int_date = CInt("19" & etcod)
                    Else
                        int_date = CInt("20" & etcod)
                    End If
                Else
                    int_date = CInt("20" & etcod)
                End If

            Case 707, 807
                ' Each entry is four characters long, and three spaces pad the front, so "_jan" is
                ' found at 4 and "_dec" at 48. Integer division by 4 then gives 1 to 12. An
                ' unknown month gives 0.
                bp = InStr("   _jan_feb_mar_apr_may_jun_jul_aug_sep_oct_nov_dec", ("_" & LCase(Left(etcod, 3))))
                bp = bp \ 4

                ' The day is at characters 4-5 and the year at characters 6-7, so "mar1598" gives
                ' 19980315.
                If Val(Mid(etcod, 6, 2)) > 50 Then
                    int_date = CInt("19" & Mid(etcod, 6, 2) & Format(bp, "00") & Mid(etcod, 4, 2))
                Else
                    int_date = CInt("20" & Mid(etcod, 6, 2) & Format(bp, "00") & Mid(etcod, 4, 2))
                End If

            Case 708
                ' A last pair over 31 means a day-month-year order: "15031998" gives 19980315.
                ' Middle pairs over 12 are then tested, so "15032012" gives 20120315, while
                ' "20120315" is kept as it is.
                If Val(Mid(etcod, 7, 2)) > 31 Then
                    If Val(Mid(etcod, 7, 2)) > 50 Then
                        int_date = CInt(Mid(etcod, 5, 4) & Mid(etcod, 3, 2) & Mid(etcod, 1, 2))
                    Else
                        int_date = CInt(Mid(etcod, 5, 4) & Mid(etcod, 3, 2) & Mid(etcod, 1, 2))
                    End If
                ElseIf Val(Mid(etcod, 3, 2)) > 12 Then
                    int_date = CInt(etcod)
                ElseIf Val(Mid(etcod, 5, 2)) > 12 Then
                    If Val(Mid(etcod, 5, 2)) > 50 Then
                        int_date = CInt(Mid(etcod, 5, 4) & Mid(etcod, 3, 2) & Mid(etcod, 1, 2))
                    Else
                        int_date = CInt(Mid(etcod, 5, 4) & Mid(etcod, 3, 2) & Mid(etcod, 1, 2))
                    End If
                Else
                    int_date = CInt(etcod)
                End If

            Case 710
                ' All dashes are removed and the full date is kept: "1998-03-15" gives 19980315.
                int_date = CInt(Replace(etcod, "-", ""))

            Case 602
                ' A two-digit year alone: "98" gives 1998 and "05" gives 2005.
                If CInt(etcod) > 50 Then
                    int_date = CInt("19" & etcod)
                Else
                    int_date = CInt("20" & etcod)
                End If

            Case 604
                int_date = CInt(etcod)

            Case 610
                ' Only the year is kept, so "1998-03-15" gives 1998.
                int_date = CInt(Left(Replace(etcod, "-", ""), 4))

            Case 804
                ' These layouts use 54 as the century split instead of 50. "0398" gives 199803,
                ' "9803" gives 199803, and "0312" is read as year-month, giving 200312.
                If Val(Mid(etcod, 3, 2)) > 54 Then
                    int_date = CInt("19" & Mid(etcod, 3, 2) & Mid(etcod, 1, 2))
                ElseIf Val(Mid(etcod, 1, 2)) > 54 Then
                    int_date = CInt("19" & etcod)
                Else
                    int_date = CInt("20" & etcod)
                End If

            Case 805
                If Val(Mid(etcod, 4, 2)) > 54 Then
                    int_date = CInt("19" & Mid(etcod, 4, 2) & Mid(etcod, 1, 2))
                ElseIf Val(Mid(etcod, 1, 2)) > 54 Then
                    int_date = CInt("19" & Mid(etcod, 1, 2) & Mid(etcod, 4, 2))
                Else
                    int_date = CInt("20" & Mid(etcod, 1, 2) & Mid(etcod, 4, 2))
                End If

            Case 806
                ' A pair over 55 at characters 5-6 marks a month-then-year layout, so "031998"
                ' gives 199803.
                If Val(Mid(etcod, 5, 2)) > 55 Then
                    int_date = CInt(Mid(etcod, 3, 4) & Mid(etcod, 1, 2))
                Else
                    int_date = CInt(etcod)
                End If
            Case Else
                ' 0 passes the sentinel test below, so unknown layouts return "0".
                int_date = 0
        End Select
        ' Any converted value, including 0, is greater than -7. Only the pass-through branch
        ' returns the code itself.
        If int_date > -7 Then
            Return int_date.ToString
        Else
            Return RdbTime_Test_Number
        End If

' This is reached only through On Error, because both Return statements above leave the function
' first.
hell:
        RdbTime = "0"
        Err.Clear()
        Exit Function

    End Function




End Module
