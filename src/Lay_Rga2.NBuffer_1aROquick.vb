' Copies one packed record of field values into the sheet's value grid `SL.ValuesN`, with
' read-only and write variants. The read-only variants come in Decimal and Double versions of the
' cell map. For the record at b5pos, `oDDv` is asked for a typed list whose bit array marks which
' of the `LP.h_FLD_NR` fields are present, and whose `vals` holds only those present values,
' packed in order. A shared cursor, `SparCur`, walks the `JarrMIX` map one slot per field, so
' successive calls continue where the previous one stopped. The write variant also multiplies each
' value by a per-cell ratio from `SL.ValRat`, marks `oDDv` as needing booking, and can record
' changed fields for a cluster delta.
Imports BoardSharedStructures.COMMON_TYPES_NET
Imports Microsoft.VisualBasic.FileIO
Imports System.Windows.Forms
Imports BoardSharedStructures
Imports System.IO

Partial Module Lay_Rga2




    Partial Public Class RGT


        ''' <summary>
        ''' Reads one record without changing it and places each present field into `SL.ValuesN`, by
        ''' the row and column encoded in `JarrMIX`. `SparCur` is ByRef and is incremented before
        ''' each use, so on entry it must point one slot before this record's first field. On return
        ''' it has advanced by exactly `LP.h_FLD_NR`, whatever bits are set.
        ''' </summary>
        Private Sub NBuffer_1aROquick(ByRef JarrMIX As List(Of Decimal()), ByRef SparCur As Int32, ByVal b5pos As Long)
            ' TYPES HANDLED CAN be read .... oDDv.typ = DB_Simple
            Dim iRw, iCol As Int32, FldIdx As Int16 = -1
            ' The value type of `oDDv` picks which typed list to fetch and how its values reach
            ' the grid. The numeric types use `Add` on `ValuesN`; the text and date types assign
            ' the cell directly. `DB_ColorTxt` and any type not listed write nothing, and they
            ' also leave `SparCur` where it was.
            Select Case oDDv.typ
                Case DB_Simple
                    ' `Me.BR` is passed with the position so that `oDDv` can read the record at
                    ' b5pos. The returned list pairs a presence bit array with the packed values.
                    Dim BAR5lst As TYPES_DB.BAR5typeS = oDDv.BAR5lstSget(b5pos, Me.BR)
                    Dim REAL01_arr As BitArray = BAR5lst.BitArr
                    ' The loop covers every field slot, not just the present ones, so that
                    ' `SparCur` stays aligned with the `JarrMIX` map across records.
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        ' Advanced even for absent fields: each field owns one slot in `JarrMIX`,
                        ' present or not.
                        SparCur += 1
                        ' Only a set bit consumes a packed value. For example, bits 1,0,1 give
                        ' field 0 `vals(0)` and field 2 `vals(1)`.
                        If REAL01_arr.Item(i) Then
                            FldIdx += 1
                            ' `JarrMIX` is split into chunks of `K_JARR` entries: the quotient
                            ' picks the chunk and the remainder the entry. Taking `K_JARR`=1000
                            ' and `SparCur`=2345 as an example, that is chunk 2, entry 345. A
                            ' value of -1 or below means the field has no cell, so its packed
                            ' value is skipped while `FldIdx` still advances.
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                Dim myX As Decimal = LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)
                                ' The integer part of `DHpar` plus the map value is the row, and
                                ' the fraction times 100000 is the column. For example, with
                                ' `DHpar` 10 and map value 2.00035, `myX` is 12.00035, giving row
                                ' 12 and column 35. `CInt` rounds, so the column fraction must use
                                ' no more than five decimal places.
                                iRw = CInt(Math.Truncate(myX)) : iCol = CInt((myX - iRw) * 100000D)
                                ' The numeric value is handed to `ValuesN.Add` at the decoded
                                ' cell.
                                SL.ValuesN.Add(iRw, iCol, BAR5lst.vals(FldIdx))
                            End If
                        End If
                    Next
                Case DB_Double
                    Dim BAR5lst As TYPES_DB.BAR5typeD = oDDv.BAR5lstDget(b5pos, Me.BR)
                    Dim REAL8_arr As BitArray = BAR5lst.BitArr
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If REAL8_arr.Item(i) Then
                            FldIdx += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                Dim myX As Decimal = LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)
                                iRw = CInt(Math.Truncate(myX)) : iCol = CInt((myX - iRw) * 100000D)
                                SL.ValuesN.Add(iRw, iCol, BAR5lst.vals(FldIdx))
                            End If
                        End If
                    Next
                Case DB_Integer
                    Dim BAR5lst As TYPES_DB.BAR5typeI = oDDv.BAR5lstIget(b5pos, Me.BR)
                    Dim BITS_arr As New BitArray(BAR5lst.bits)
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If BITS_arr.Item(i) Then
                            FldIdx += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                Dim myX As Decimal = LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)
                                iRw = CInt(Math.Truncate(myX)) : iCol = CInt((myX - iRw) * 100000D)
                                SL.ValuesN.Add(iRw, iCol, BAR5lst.vals(FldIdx))
                            End If
                        End If
                    Next
                ' Coefficients are stored scaled by 10000, so they are divided on the way into the
                ' grid: a stored 25000 becomes 2.5.
                Case DB_Coeffs100
                    Dim BAR5lst As TYPES_DB.BAR5typeC = oDDv.BAR5lstCget(b5pos, Me.BR)
                    Dim COEF_arr As BitArray = BAR5lst.BitArr
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If COEF_arr.Item(i) Then
                            FldIdx += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                Dim myX As Decimal = LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)
                                iRw = CInt(Math.Truncate(myX)) : iCol = CInt((myX - iRw) * 100000D)
                                SL.ValuesN.Add(iRw, iCol, BAR5lst.vals(FldIdx) / 10000)
                            End If
                        End If
                    Next
                Case DB_T1
                    Dim BAR5lst As TYPES_DB.BAR5typeT1 = oDDv.BAR5lstT1get(b5pos, Me.BR)
                    Dim CHAR_arr As New BitArray(BAR5lst.bits)
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If CHAR_arr.Item(i) Then
                            FldIdx += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                Dim myX As Decimal = LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)
                                iRw = CInt(Math.Truncate(myX)) : iCol = CInt((myX - iRw) * 100000D)
                                ' `DB_T1` text overwrites the cell instead of going through `Add`.
                                SL.ValuesN(iRw, iCol) = BAR5lst.vals(FldIdx)

                            End If
                        End If
                    Next
                Case DB_datetime
                    Dim BAR5lst As TYPES_DB.BAR5typeG = oDDv.BAR5lstGget(b5pos, Me.BR)
                    Dim DAT_arr As New BitArray(BAR5lst.bits)
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If DAT_arr.Item(i) Then
                            FldIdx += 1
                            ' VB's `And` evaluates both sides. A value equal to `Nothing` is the
                            ' default Date (midnight, 1 January of year 1), so empty dates leave
                            ' the cell untouched.
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 And BAR5lst.vals(FldIdx) <> Nothing Then
                                Dim myX As Decimal = LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)
                                iRw = CInt(Math.Truncate(myX)) : iCol = CInt((myX - iRw) * 100000D)
                                ' The cell holds the date before the `UseIt` branch below, so
                                ' `SetValueDate` receives a cell that already contains it.
                                SL.ValuesN(iRw, iCol) = BAR5lst.vals(FldIdx)
                                ' When `LayBlk.UseIt` is 2, `SetValueDate` is handed the cell
                                ' together with the date. Any other setting assigns the date to
                                ' the cell again.
                                If LayBlk.UseIt = 2 Then
                                    SetValueDate(SL.ValuesN(iRw, iCol), BAR5lst.vals(FldIdx))
                                Else
                                    SL.ValuesN(iRw, iCol) = BAR5lst.vals(FldIdx)
                                End If
                            End If
                        End If
                    Next
                ' No handling exists for color text, so neither values nor cursor move for this
                ' type.
                Case DB_ColorTxt

                ' `DB_char` cells get the result of `RTrimT3`, which receives the stream, the
                ' cell's current content, the record position, the page index from the list, the
                ' field number `i`, the cursor and `LP`. The packed `vals` entry is not read here;
                ' only its presence bit counts.
                Case DB_char
                    Dim BAR5lst As TYPES_DB.BAR5typeT3 = oDDv.BAR5lstT3get(b5pos, Me.BR)
                    Dim CHAR_arr As New BitArray(BAR5lst.bits)
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If CHAR_arr.Item(i) Then
                            FldIdx += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                Dim myX As Decimal = LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)
                                iRw = CInt(Math.Truncate(myX)) : iCol = CInt((myX - iRw) * 100000D)
                                SL.ValuesN(iRw, iCol) = RTrimT3(oStm, SL.ValuesN(iRw, iCol), oDDv, b5pos, BAR5lst.pagIdx, i, SparCur, LP)
                            End If
                        End If

                    Next
            End Select

        End Sub
        ''' <summary>
        ''' Same walk as the Decimal overload, for a `JarrMIX` built of Double chunks. The same
        ''' cursor rules apply: `SparCur` enters one slot before the record and leaves advanced by
        ''' `LP.h_FLD_NR` for every handled type.
        ''' </summary>
        Private Sub NBuffer_1aROquick(ByRef JarrMIX As List(Of Double()), ByRef SparCur As Int32, ByVal b5pos As Long)
            ' TYPES HANDLED CAN be read .... oDDv.typ = DB_Simple
            Dim iRw, iCol As Int32, FldIdx As Int16 = -1
            Select Case oDDv.typ
                Case DB_Simple
                    Dim BAR5lst As TYPES_DB.BAR5typeS = oDDv.BAR5lstSget(b5pos, Me.BR)
                    Dim REAL01_arr As BitArray = BAR5lst.BitArr
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If REAL01_arr.Item(i) Then
                            FldIdx += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                Dim myX As Double = LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)
                                ' With Double arithmetic the fraction times 100000.0 may land just
                                ' off an integer, such as 34.9999999. `CInt` rounds it to the
                                ' nearest value, 35, so the column still decodes correctly.
                                iRw = CInt(Math.Truncate(myX)) : iCol = CInt((myX - iRw) * 100000.0)
                                SL.ValuesN.Add(iRw, iCol, BAR5lst.vals(FldIdx))
                            End If
                        End If
                    Next
                Case DB_Double
                    Dim BAR5lst As TYPES_DB.BAR5typeD = oDDv.BAR5lstDget(b5pos, Me.BR)
                    Dim REAL8_arr As BitArray = BAR5lst.BitArr
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If REAL8_arr.Item(i) Then
                            FldIdx += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                Dim myX As Double = LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)
                                iRw = CInt(Math.Truncate(myX)) : iCol = CInt((myX - iRw) * 100000.0)
                                SL.ValuesN.Add(iRw, iCol, BAR5lst.vals(FldIdx))
                            End If
                        End If
                    Next
                Case DB_Integer
                    Dim BAR5lst As TYPES_DB.BAR5typeI = oDDv.BAR5lstIget(b5pos, Me.BR)
                    Dim BITS_arr As New BitArray(BAR5lst.bits)
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If BITS_arr.Item(i) Then
                            FldIdx += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                Dim myX As Double = LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)
                                iRw = CInt(Math.Truncate(myX)) : iCol = CInt((myX - iRw) * 100000.0)
                                SL.ValuesN.Add(iRw, iCol, BAR5lst.vals(FldIdx))
                            End If
                        End If
                    Next

                Case DB_Coeffs100
                    Dim BAR5lst As TYPES_DB.BAR5typeC = oDDv.BAR5lstCget(b5pos, Me.BR)
                    Dim COEF_arr As BitArray = BAR5lst.BitArr
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If COEF_arr.Item(i) Then
                            FldIdx += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                Dim myX As Double = LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)
                                iRw = CInt(Math.Truncate(myX)) : iCol = CInt((myX - iRw) * 100000.0)
                                ' As in the Decimal overload, stored coefficients are divided by
                                ' 10000 before they are added.
                                SL.ValuesN.Add(iRw, iCol, BAR5lst.vals(FldIdx) / 10000)
                            End If
                        End If
                    Next
                Case DB_T1
                    Dim BAR5lst As TYPES_DB.BAR5typeT1 = oDDv.BAR5lstT1get(b5pos, Me.BR)
                    Dim CHAR_arr As New BitArray(BAR5lst.bits)
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If CHAR_arr.Item(i) Then
                            FldIdx += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                Dim myX As Double = LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)
                                iRw = CInt(Math.Truncate(myX)) : iCol = CInt((myX - iRw) * 100000.0)
                                SL.ValuesN(iRw, iCol) = BAR5lst.vals(FldIdx)

                            End If
                        End If
                    Next

                Case DB_datetime
                    Dim BAR5lst As TYPES_DB.BAR5typeG = oDDv.BAR5lstGget(b5pos, Me.BR)
                    Dim DAT_arr As New BitArray(BAR5lst.bits)
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If DAT_arr.Item(i) Then
                            FldIdx += 1
                            ' Rows with an unmapped slot or a default Date are skipped, but
                            ' `FldIdx` has already advanced past their packed entry.
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 And BAR5lst.vals(FldIdx) <> Nothing Then
                                Dim myX As Double = LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)
                                iRw = CInt(Math.Truncate(myX)) : iCol = CInt((myX - iRw) * 100000.0)
                                SL.ValuesN(iRw, iCol) = BAR5lst.vals(FldIdx)
                                ' Same `UseIt` rule as the Decimal overload: 2 routes the date
                                ' through `SetValueDate`, while any other setting reassigns it.
                                If LayBlk.UseIt = 2 Then
                                    SetValueDate(SL.ValuesN(iRw, iCol), BAR5lst.vals(FldIdx))
                                Else
                                    SL.ValuesN(iRw, iCol) = BAR5lst.vals(FldIdx)
                                End If

                            End If
                        End If
                    Next
                ' No handling exists for color text here either.
                Case DB_ColorTxt

                Case DB_char
                    Dim BAR5lst As TYPES_DB.BAR5typeT3 = oDDv.BAR5lstT3get(b5pos, Me.BR)
                    Dim CHAR_arr As New BitArray(BAR5lst.bits)
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If CHAR_arr.Item(i) Then
                            FldIdx += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                Dim myX As Double = LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR)
                                iRw = CInt(Math.Truncate(myX)) : iCol = CInt((myX - iRw) * 100000.0)
                                ' Text cells take their content from `RTrimT3`, fed with the field
                                ' number and current cursor, exactly as in the Decimal overload.
                                SL.ValuesN(iRw, iCol) = RTrimT3(oStm, SL.ValuesN(iRw, iCol), oDDv, b5pos, BAR5lst.pagIdx, i, SparCur, LP)
                            End If
                        End If

                    Next
            End Select

        End Sub
        ''' <summary>
        ''' The write pass walks the record like the read-only walk. Before a value is placed, it is
        ''' scaled by the ratio `SL.ValRat` holds for its target cell. The scaled value is stored
        ''' back into the typed list's `vals`, in place. `tp` is used only to locate the cluster
        ''' delta entry. `SparCur` follows the same ByRef cursor rule as the read-only versions.
        ''' </summary>
        Private Sub NBuffer_1aWrite(ByRef JarrMIX As List(Of Decimal()), ByRef SparCur As Int32, ByVal b5pos As Long, ByVal tp As BoardUtilities.TypedPairFast(Of Integer, Decimal))

            Dim myX As Decimal, iCol As Int32
            Dim bModif As Boolean
            Dim bDeltaCube As Boolean = False
            ' Delta recording is on only when all four hold: the database is a slave, the slave
            ' data is a provider, `oDDv` is flagged as biggest, and the cube is not a temporary
            ' local one.
            If oStm.oDtb.iSlave AndAlso iSlaveData.DataProvider AndAlso oDDv.iBiggest AndAlso (Not oDDv.tmpLocalCube) Then
                bDeltaCube = True
            End If

            ' `FldIdx` indexes the packed `vals`. It starts at -1 and advances once per set bit.
            Dim FldIdx As Int16 = -1
            Select Case oDDv.typ
                Case DB_Simple
                    bModif = False
                    Dim BAR5lst As TYPES_DB.BAR5typeS = oDDv.BAR5lstSget(b5pos, Me.BR)
                    Dim REAL01_arr As BitArray = BAR5lst.BitArr
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If REAL01_arr.Item(i) Then
                            FldIdx += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                ' The row is first decoded into `myX`. `iCol` repeats the sum
                                ' rather than reuse `myX`, because `myX` is about to be replaced.
                                myX = Math.Truncate(LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR))
                                iCol = CInt((LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) - myX) * 100000D)
                                ' The decoded row is translated through `SL.ValuesROW` to its
                                ' `Vrow`. That translated row is the one used for both the ratio
                                ' lookup and the grid.
                                myX = SL.ValuesROW(CInt(myX)).Vrow
                                ' Zero values and ratio-1 cells are left as they are and do not
                                ' count as modifications. For example, a value of 40 with ratio
                                ' 1.25 becomes 50 and sets `bModif`.
                                If BAR5lst.vals(FldIdx) <> 0 And SL.ValRat.DBL(CInt(myX), iCol) <> 1 Then
                                    ' The scaled value replaces the packed entry, so the record's
                                    ' list now holds the scaled figure that is also placed in the
                                    ' grid.
                                    BAR5lst.vals(FldIdx) = BAR5lst.vals(FldIdx) * SL.ValRat.DBL(CInt(myX), iCol)
                                    bModif = True
                                    If bDeltaCube Then
                                        ' For a delta cube, the entry for `tp` is fetched from
                                        ' `ClusterModule`. Field `i` is then flagged and its new
                                        ' value recorded. It is indexed by field position `i`, not
                                        ' by the packed `FldIdx`.
                                        Dim FNs = ClusterModule.GetMyBitsAndValues(oStm, oDDv, tp, Nothing)
                                        FNs.Bits(i) = True
                                        FNs.wrecX(i) = BAR5lst.vals(FldIdx)
                                    End If

                                End If
                                ' Every mapped present field reaches the grid, scaled or not, at
                                ' the translated row.
                                SL.ValuesN.Add(CInt(myX), iCol, BAR5lst.vals(FldIdx))

                            End If
                        End If
                    Next
                    ' `BookingNeeded` is raised once per record, and only if at least one field
                    ' was scaled.
                    If bModif Then oDDv.BookingNeeded = True
                Case DB_Double
                    bModif = False
                    Dim BAR5lst As TYPES_DB.BAR5typeD = oDDv.BAR5lstDget(b5pos, Me.BR)
                    Dim REAL8_arr As BitArray = BAR5lst.BitArr
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If REAL8_arr.Item(i) Then
                            FldIdx += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                myX = Math.Truncate(LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR))
                                iCol = CInt((LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) - myX) * 100000D)
                                myX = SL.ValuesROW(CInt(myX)).Vrow
                                If BAR5lst.vals(FldIdx) <> 0 And SL.ValRat.DBL(CInt(myX), iCol) <> 1 Then
                                    BAR5lst.vals(FldIdx) = BAR5lst.vals(FldIdx) * SL.ValRat.DBL(CInt(myX), iCol)
                                    bModif = True
                                    If bDeltaCube Then
                                        Dim FNs = ClusterModule.GetMyBitsAndValues(oStm, oDDv, tp, Nothing)
                                        FNs.Bits(i) = True
                                        FNs.wrecX(i) = BAR5lst.vals(FldIdx)
                                    End If

                                End If
                                SL.ValuesN.Add(CInt(myX), iCol, BAR5lst.vals(FldIdx))
                            End If
                        End If
                    Next
                    If bModif Then oDDv.BookingNeeded = True
                Case DB_Integer
                    bModif = False
                    Dim BAR5lst As TYPES_DB.BAR5typeI = oDDv.BAR5lstIget(b5pos, Me.BR)
                    Dim BITS_arr As New BitArray(BAR5lst.bits)
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If BITS_arr.Item(i) Then
                            FldIdx += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                myX = Math.Truncate(LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR))
                                iCol = CInt((LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) - myX) * 100000D)
                                myX = SL.ValuesROW(CInt(myX)).Vrow

                                If BAR5lst.vals(FldIdx) <> 0 And SL.ValRat.DBL(CInt(myX), iCol) <> 1 Then
                                    ' Integer values are converted back with `CShort`, which
                                    ' rounds half to even. A value of 5 with ratio 1.5 gives 7.5
                                    ' and stores 8, while 3 with ratio 1.5 gives 4.5 and stores 4.
                                    BAR5lst.vals(FldIdx) = CShort(BAR5lst.vals(FldIdx) * SL.ValRat.DBL(CInt(myX), iCol))
                                    bModif = True
                                    If bDeltaCube Then
                                        Dim FNs = ClusterModule.GetMyBitsAndValues(oStm, oDDv, tp, Nothing)
                                        FNs.Bits(i) = True
                                        FNs.wrecX(i) = BAR5lst.vals(FldIdx)
                                    End If

                                End If
                                SL.ValuesN.Add(CInt(myX), iCol, BAR5lst.vals(FldIdx))
                            End If
                        End If
                    Next
                    If bModif Then oDDv.BookingNeeded = True
                Case DB_Coeffs100
                    bModif = False
                    Dim BAR5lst As TYPES_DB.BAR5typeC = oDDv.BAR5lstCget(b5pos, Me.BR)
                    Dim COEF_arr As BitArray = BAR5lst.BitArr
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If COEF_arr.Item(i) Then
                            FldIdx += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                myX = Math.Truncate(LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR))
                                iCol = CInt((LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) - myX) * 100000D)
                                myX = SL.ValuesROW(CInt(myX)).Vrow
                                If BAR5lst.vals(FldIdx) <> 0 And SL.ValRat.DBL(CInt(myX), iCol) <> 1 Then
                                    BAR5lst.vals(FldIdx) = BAR5lst.vals(FldIdx) * SL.ValRat.DBL(CInt(myX), iCol)
                                    bModif = True
                                    If bDeltaCube Then
                                        Dim FNs = ClusterModule.GetMyBitsAndValues(oStm, oDDv, tp, Nothing)
                                        FNs.Bits(i) = True
                                        FNs.wrecX(i) = BAR5lst.vals(FldIdx)
                                    End If

                                End If
                                ' The scaled raw coefficient stays in `vals` at the 10000 scale.
                                ' Only the grid receives it divided: a raw 20000 with ratio 1.5
                                ' becomes 30000 and shows as 3.
                                SL.ValuesN.Add(CInt(myX), iCol, BAR5lst.vals(FldIdx) / 10000)
                            End If
                        End If
                    Next
                    If bModif Then oDDv.BookingNeeded = True
                ' `DB_T1` text takes no ratio and is not written in this pass, so `SparCur` does
                ' not advance for it.
                Case DB_T1

                Case DB_datetime
                    bModif = False
                    Dim BAR5lst As TYPES_DB.BAR5typeG = oDDv.BAR5lstGget(b5pos, Me.BR)
                    Dim DAT_arr As New BitArray(BAR5lst.bits)
                    For i As Int16 = 0 To LP.h_FLD_NR - 1
                        SparCur += 1
                        If DAT_arr.Item(i) Then
                            FldIdx += 1
                            If JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) > -1 Then
                                myX = Math.Truncate(LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR))
                                iCol = CInt((LP.DHpar + JarrMIX(SparCur \ K_JARR)(SparCur Mod K_JARR) - myX) * 100000D)
                                myX = SL.ValuesROW(CInt(myX)).Vrow
                                ' Dates read the ratio through `ValRat`'s default indexer instead
                                ' of `DBL`. A default-valued Date counts as empty and is not
                                ' scaled.
                                If BAR5lst.vals(FldIdx) <> Nothing And SL.ValRat(CInt(myX), iCol) <> 1 Then
                                    ' The date is scaled through its OLE Automation day count:
                                    ' converted to days, multiplied by the ratio, then converted
                                    ' back. A ratio of 1.1 applied to day 40000 gives day 44000.
                                    BAR5lst.vals(FldIdx) = Date.FromOADate(BAR5lst.vals(FldIdx).ToOADate * SL.ValRat(CInt(myX), iCol))
                                    bModif = True
                                    If bDeltaCube Then
                                        Dim FNs = ClusterModule.GetMyBitsAndValues(oStm, oDDv, tp, Nothing)
                                        FNs.Bits(i) = True
                                        FNs.wrecX(i) = BAR5lst.vals(FldIdx)
                                    End If

                                End If
                                ' The date is assigned to the cell, replacing whatever it
                                ' already holds.
                                SL.ValuesN(CInt(myX), iCol) = BAR5lst.vals(FldIdx)
                            End If
                        End If
                    Next
                    ' As with the numeric types, the booking flag is set only when some date was
                    ' scaled.
                    If bModif Then
                        oDDv.BookingNeeded = True
                    End If
                ' Color text gets no write handling, and the cursor stays where it was.
                Case DB_ColorTxt

            End Select

        End Sub

    End Class

End Module
