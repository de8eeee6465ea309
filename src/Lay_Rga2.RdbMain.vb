' Loads the rows of a relational query into the layout's value grid, or blanks or totals their
' value column, and routes each load to a SQL or MDX loader by database type. RdbMainSQLwrite
' looks up each row's key columns in their entities, adds the block offsets into a cell address,
' and writes, adds or rescales the value there. RdbMain and RdbMain_3for choose the loader from
' oCon.RDBMStype and pass it the class's oStm, wDDv, SQLclear and VrbTotal. RdbMain also signals
' the AutoResetEvent it receives as state.
Imports COMMON_TYPES_NET
Imports TYPES_Layout
Imports TYPES
Imports TYPES_Address
Imports TYPES_DB
Partial Module Lay_Rga2
Partial Public Class RGT

    ''' <summary>
    ''' Runs HEREquery in one of four modes: direct execution, blanking the value column, summing it
    ''' into VrbTotal, or mapping it into oLay.ValuesN. Column mNRD holds the value, and columns
    ''' Edrs(1..mNRD) hold the keys for entities EDDe(1..mNRD). The result is True only after the
    ''' mapping mode finishes.
    ''' </summary>
    Private Function RdbMainSQLwrite(oStm As COMMON_TYPES_NET.oStmType, ByRef wDDv As Short, ByRef wVrbOnly As Boolean, ByRef VrbTotal As Double, ByRef EDDe() As Short, ByRef Edrs() As Short, ByRef HSEL As BoardDBConnection.TransactionalDataSetPager, ByRef wWrite As Boolean, ByRef HEREquery As String, ByRef SQLclear As Boolean, ByRef FeedMode As Byte, ByRef eti As Short, ByRef Is_3_For As Boolean, ByRef wLast As Integer, mNRD As Short) As Boolean
        Dim m As Integer
        Dim i As Integer
        Dim NEBini(32) As Integer
        ' StrEDRold keeps the previous row's key for each dimension, and NEBini and valCond keep
        ' that key's position and outcome, so a repeated key skips the entity seek; all three must
        ' outlive each row.
        Dim StrEDD(32) As String, StrEDRold(32) As String
        Dim valCond(32) As Boolean
        Dim wQuery As String
        Dim wQueryString As String

        RdbMainSQLwrite = False
        oStm.oUsr.AddQueryMessage(oStm.SessionDTB.oSct, HEREquery)
        ' The query is logged before line breaks are turned into spaces.
        HEREquery = Replace(HEREquery, vbCrLf, " ")
        HEREquery = Replace(HEREquery, vbCr, " ")
        HEREquery = Replace(HEREquery, vbLf, " ")

        ' In feed mode 1, a clear query runs as a statement inside the open transaction, and no
        ' rows are read back.
        If SQLclear And FeedMode = 1 Then
            With oStm.SessionDTB.oCon.NFCT.Command
                .Connection = oStm.SessionDTB.oCon.NCON
                .CommandType = CommandType.Text
                .Transaction = oStm.SessionDTB.oCon.NTRA
                .CommandText = HEREquery
                .ExecuteNonQuery()
            End With
        Else

            HSEL = New BoardDBConnection.TransactionalDataSetPager(oStm.SessionDTB.oCon.NCON, oStm.SessionDTB.oCon.NTRA, HEREquery, oStm.SessionDTB.oCon.RDBMStype, oStm.SessionDTB.oCon.conUserName, oStm.SessionDTB.oCon.conPassword)
            Dim wRecNum As Integer = 0
            HSEL.ResetCursor()

            Dim rowDR As DataRow = HSEL.MoveNext()

            LP.DHpar = 0
            LP.DHcnj = 0
            LP.mNRJ = 1
            ' Each entity is set to its code index and rewound before the BCodSeekIdx lookups
            ' below.
            For m = 1 To mNRD
                oStm.SessionDTB.oEnt(EDDe(m)).Index = ENTindexEnum.cod
                oStm.oDtb.ENT(EDDe(m)).MoveFirst(oStm)
            Next m
            If SQLclear Then
                While Not IsNothing(rowDR)
                    rowDR.BeginEdit()
                    wRecNum += 1
                    Select Case oStm.oDtb.DDv(wDDv).typ
                        Case eBoardDataType.CHAR, eBoardDataType.MEMO, eBoardDataType.CPWD
                            ' The value is blanked in the fetched row itself: text types get an
                            ' empty string and all other types get 0.
                            rowDR(mNRD) = String.Empty
                        Case Else
                            rowDR(mNRD) = CInt(0)
                    End Select
                    rowDR.EndEdit()
                    rowDR = HSEL.MoveNext()

                End While

            ElseIf wVrbOnly Then
                VrbTotal = 0
                While Not IsNothing(rowDR)

                    ' Null values add nothing to the total and are not counted in wRecNum.
                    If Not IsDBNull(rowDR(mNRD)) Then
                        wRecNum += 1
                        VrbTotal += CDbl(rowDR(mNRD))
                    End If
                    rowDR = HSEL.MoveNext()

                End While
            Else
                Dim wTypCOL As Integer = 0
                If eti > 0 Then
                    ' The column type comes from the first row only; a wTypCOL of 3 later makes
                    ' the eti key format as yyyyMMdd.
                    If EDDe(eti) = 7 AndAlso Not IsNothing(rowDR) Then
                        GetFieldType(rowDR(Edrs(eti)).GetType, wTypCOL)
                    End If
                End If
                While Not IsNothing(rowDR)
                    wRecNum += 1
                    valCond(0) = Not IsDBNull(rowDR(mNRD))
                    If valCond(0) Then
                        For i = 1 To mNRD
                            If IsDBNull(rowDR.Item(Edrs(i))) Then
                                wQueryString = Nothing
                            Else
                                wQueryString = CStr(rowDR.Item(Edrs(i)))
                            End If
                            ' Null and blank keys both become "_", so they can still be compared
                            ' and sought.
                            If IsNothing(wQueryString) Then
                                wQueryString = "_"
                            Else
                                wQueryString = RTrim(wQueryString)
                                If wQueryString = String.Empty Then wQueryString = "_"
                            End If
                            StrEDD(i) = wQueryString

                            ' A key equal to the previous row's key reuses NEBini(i); if that key
                            ' failed before, the row is dropped without a second seek.
                            If StrEDRold(i) = StrEDD(i) Then
                                If Not valCond(i) Then
                                    valCond(0) = False
                                    Exit For
                                End If
                            Else
                                StrEDRold(i) = StrEDD(i)
                                valCond(i) = True

                                If eti = i Then
                                    If wTypCOL = 3 Then
                                        If Not IsDBNull(rowDR(Edrs(i))) Then StrEDD(i) = Format(rowDR(Edrs(i)), "yyyyMMdd")
                                    Else
                                        ' When RdbTime returns the key unchanged, eti is set to 0,
                                        ' so later rows skip the conversion.
                                        wQuery = RdbTime(oStm, EDDe(i), StrEDD(i))
                                        If StrEDD(i) = wQuery Then eti = 0
                                    End If
                                End If

                                oStm.oDtb.ENT(EDDe(i)).BCodSeekIdx(oStm, StrEDD(i), 0)
                                ' A code that is not found drops the row and marks the dimension
                                ' failed, so later rows with the same key are dropped too.
                                If Not oStm.SessionDTB.oEnt(EDDe(i)).NoMatch Then
                                    NEBini(i) = oStm.SessionDTB.oEnt(EDDe(i)).Sidx
                                Else
                                    valCond(0) = False
                                    valCond(i) = False
                                    Exit For
                                End If

                            End If
                        Next i
                    End If


                    If valCond(0) Then
                        LP.DHpar = 0
                        LP.DHcnj = 0

                        For i = 1 To mNRD
                            ' The address is the sum of BlkNEB.NEB entries at each dimension's
                            ' block start plus its key position; for example, block start 10 with
                            ' position 3 reads NEB(13). With Is_3_For, the last dimension reads
                            ' wLast + 1 instead of its key position.
                            If Is_3_For And i = mNRD Then
                                LP.DHpar += BlkNEB.NEB(BlkNEB.NEBini(i) + wLast + 1)
                            Else
                                ' An index past the end of NEB, or a negative entry, rejects the
                                ' row.
                                If BlkNEB.NEBini(i) + NEBini(i) > UBound(BlkNEB.NEB, 1) Then
                                    valCond(0) = False
                                    valCond(i) = False
                                    Exit For
                                Else
                                    If BlkNEB.NEB(BlkNEB.NEBini(i) + NEBini(i)) < 0 Then
                                        valCond(0) = False
                                        valCond(i) = False
                                        Exit For
                                    End If
                                    LP.DHpar += BlkNEB.NEB(BlkNEB.NEBini(i) + NEBini(i))
                                End If
                            End If
                        Next i
                    End If
                    Dim Sval As Double, NumRat As Integer
                    If valCond(0) Then
                        Sval = Int(LP.DHpar)
                        ' The integer part picks the row and five decimal places pick the column:
                        ' a DHpar of 12.00003 gives Sval 12 and NumRat 3.
                        NumRat = ((LP.DHpar) - Sval) * 100000

                        If Is_3_For Then
                            ' With Is_3_For, the row number is mapped through ValuesROW before
                            ' use.
                            Sval = oStm.oLay.ValuesROW(Sval).Vrow
                        End If
                        ' With wWrite and a ratio other than 1, the value is rescaled in the row,
                        ' and fields mNRD+1 through ReadCampNr-1 whose MoreOpt is 2 or 4 receive
                        ' the user name or the current time.
                        If wWrite AndAlso oStm.oLay.ValRat(Sval, NumRat) <> 1 Then
                            rowDR(mNRD) = rowDR(mNRD) * oStm.oLay.ValRat(Sval, NumRat)
                            For m = mNRD + 2 To oStm.SessionDTB.oCon.ReadCampNr
                                Select Case oStm.SessionDTB.oCon.ReadProt.Field(m - 1).MoreOpt
                                    Case 2
                                        rowDR(m - 1) = Trim(oStm.oUsr.UserName)
                                    Case 4
                                        rowDR(m - 1) = Now()
                                End Select
                            Next m
                        End If
                        Dim wVal As String
                        ' In text values, "|" becomes a line break, and dates overwrite the cell.
                        ' Numbers are added, so several rows that map to one cell are summed.
                        Select Case oStm.oDtb.DDv(wDDv).typ
                            Case eBoardDataType.MEMO, eBoardDataType.CHAR, eBoardDataType.CPWD
                                wVal = String.Empty
                                wVal = RTrim(rowDR(mNRD))
                                oStm.oLay.ValuesN(CInt(Sval), NumRat) = Replace(wVal, "|", vbCrLf)
                            Case eBoardDataType.DATE_
                                oStm.oLay.ValuesN(CInt(Sval), NumRat) = rowDR(mNRD)
                            Case Else
                                oStm.oLay.ValuesN(CInt(Sval), NumRat) += CDbl(rowDR(mNRD))
                        End Select
                    End If
                    rowDR = HSEL.MoveNext()
                End While
                ' The pager is closed only on the mapping path.
                If Not IsNothing(HSEL) Then
                    HSEL.Close()
                    HSEL = Nothing
                End If

                RdbMainSQLwrite = True

            End If
        End If

    End Function

    ''' <summary>
    ''' The state argument must be Nothing or an AutoResetEvent, because DirectCast throws on any
    ''' other type. The Finally block sets the event even when loading throws, so a waiting thread
    ''' still resumes.
    ''' </summary>
    Public Sub RdbMain(state As Object)

        Try
            ' An RDBMStype of 0 means the type is not yet known, and GetRDBMStype fills it in;
            ' types above 50 go to the MDX loader.
            If oStm.SessionDTB.oCon.RDBMStype = 0 Then GetRDBMStype(oStm, wDDv)
            If oStm.SessionDTB.oCon.RDBMStype > 50 Then
                RdbMainMDX(oStm, wDDv, SQLclear, VrbTotal)
            Else
                RdbMainSQL(oStm, wDDv, SQLclear, VrbTotal)
            End If

        Finally
            If Not IsNothing(state) Then
                DirectCast(state, System.Threading.AutoResetEvent).Set()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same dispatch with no event to signal, and passes Is_3_For, wFirst and wLast on to
    ''' the loader.
    ''' </summary>
    Public Sub RdbMain_3for(Optional ByRef Is_3_For As Boolean = False, Optional ByRef wFirst As Integer = 0, Optional ByRef wLast As Integer = 0)

        If oStm.SessionDTB.oCon.RDBMStype = 0 Then GetRDBMStype(oStm, wDDv)
        If oStm.SessionDTB.oCon.RDBMStype > 50 Then
            RdbMainMDX(oStm, wDDv, SQLclear, VrbTotal, Is_3_For, wFirst, wLast)
        Else
            RdbMainSQL(oStm, wDDv, SQLclear, VrbTotal, Is_3_For, wFirst, wLast)
        End If

    End Sub
End Class
End Module
