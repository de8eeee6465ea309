' Exports one variable of a dataset to a text file, with one line per stored cell that passes a
' position filter, and then writes a .Cfg layout file naming each column with its start and width.
' The filter is the jarray held in oLay. It comes from aAsciiJarrSetNor064 when the variable has
' no CNJ entry, or from that entry's saved jarray when it has one, and JarrMod records per record
' block whether any wanted position exists. Records are walked in the key order of the 128-bit or
' 64-bit BAR5 list and decoded by value type, and aaAsciiVrbAddRow formats each kept cell. Values
' of typ 8 are attachments: each is copied to a numbered file in the dataset's BLOBs folder, and
' its path is written as the value. The Finally block closes the VRB, calls ENTindex on each
' dimension entity marked at the start and disposes the reader on every exit from the Try.
Imports BoardSAMLUtils
Imports BoardSharedStructures
Imports BoardSharedStructures.Board_Permissions
Imports BoardSharedStructures.My.Resources
Imports BoardUtilities
Imports CalcEXLogics
Imports ValetSharedStructures.Provider_Info

Partial Module RGA_01

    ''' <summary>
    ''' Runs in a fixed order: set up the jarray filter, open the VRB and load its keys, write the
    ''' data file, then write the layout file. AsciiFileName is only read here, even though it is
    ''' passed ByRef. FloatingPoint is not used in this method; it is passed to aaAsciiVrbAddRow for
    ''' every row. TabDelimited adds a header line to the data file and switches the layout file
    ''' from fixed positions to column ordinals.
    ''' </summary>
    Public Sub aaAsciiVrbStd(ByVal oStm As oStmType, ByVal oDDv As DDvType, ByRef AsciiFileName As String, ByVal FloatingPoint As Boolean, ByVal TabDelimited As Boolean)

        ' Holds the dimension entity indices of the variable, copied from oDDv.Dims.DDe. Slot 0 is
        ' unused, so indices 1..nrd match the dims one to one.
        Dim DDe() As Int16
        Dim nrd As Int16
        Dim c As Int16
        ' clu and oLbl are sized nrd+1 and filled by aAsciiInstatH for each record from its key
        ' value. They then travel to aaAsciiVrbAddRow, which builds the dimension part of each
        ' output line from them.
        Dim clu() As Integer
        Dim oLbl() As String
        Dim j As Integer, k As Integer
        ' True only for typ 10, where each record holds 16384 bit positions instead of h_FLD_NR
        ' fields. This choice sets the block width used in JarrModNr, in the JarrMod scan and in
        ' k.
        Dim Integer_Number As Boolean
        ' Count of records visited, used only for progress. It starts at -1 so that the first
        ' increment gives 0.
        Dim nrr As Long

        ' The Decimal key value of the current record. On the 64-bit path it is converted from
        ' Double. aAsciiInstatH reads it to fill the labels.
        Dim Val As Decimal

        Dim BLOBfName As String
        Dim BLOBext As String

        ' Reused, first for the tab-separated header and then for every data row returned by
        ' aaAsciiVrbAddRow.
        Dim VrbOutrec As String


        ' Holds the cell value handed to aaAsciiVrbAddRow. That is a number or string for most
        ' types, the constant 1 for typ 10, and the full path of the copied attachment file for
        ' typ 8.
        Dim RetVal As Object


        ' BLOBfi is incremented before each attachment is written, so the first saved file carries
        ' the number after the highest one already saved for this tbl, 0000000001 in an empty folder.
        Dim BLOBfi As Int32

        Dim j1 As Int16
        Dim i As Integer, l As Int16
        Dim suf1 As String
        Dim FnfA() As String
        Dim w2 As Integer
        ' wth1 accumulates the fixed-width start offset while the layout is built. wth2 is the
        ' length of an attachment path, computed once for typ 8 and used as the variable's width
        ' in the layout.
        Dim wth1 As Int16, wth2 As Int16

        ' For the no-CNJ path lfj is 1; otherwise it is the dimension count of the CNJ entry. It
        ' is passed to every aaAsciiVrbAddRow call.
        Dim lfj As Int16
        ' Never assigned in this method; it is passed as it stands to aaAsciiVrbAddRow.
        Dim buff() As Byte


        Dim oLay As LayPropsType

        ' oLay is handed to the jarray setters, to RGT and to RTrimT3, which read and fill its
        ' jarr064 or jarr128, nrcnj and JarrMod fields used by the loops below.
        oLay = oStm.oLay.LayProps
        ' The field count per record is taken from the variable. The jarray setters and the block
        ' arithmetic below both depend on it.
        oLay.h_FLD_NR = oDDv.h_FLD_NR

        ' typ 10 records are bit maps of 16384 positions, so every width below switches to 16384
        ' when this is True.
        Integer_Number = (oDDv.typ = 10)

        ' Opened once and passed to every BAR5lst...get call, so all records are read through a
        ' single reader.
        Dim br As IO.BinaryReader

        If IsNothing(oDDv) Then Exit Sub


        ' Only attachment variables need the BLOBs folder and the next free file number. Other
        ' types leave BLOBfName, BLOBext and wth2 unset.
        If oDDv.typ = 8 Then
            MkFolder(pathBASE & "\Dataset\" & oStm.oDtb.DbNam & "\BLOBs")

            BLOBfName = pathBASE & "\Dataset\" & oStm.oDtb.DbNam & "\BLOBs\"
            BLOBext = oDDv.BLOBExtension
            BLOBfi = 0
            ' Each ? in the pattern stands for one character, so only names with exactly ten
            ' characters between "tbl_" and the extension are found.
            For Each BLOBf As String In IO.Directory.GetFiles(BLOBfName, oDDv.tbl & "_??????????" & BLOBext)
                Dim BLOBn As Int32
                ' Mid is 1-based, so Len(tbl)+2 skips the table name and the underscore. With tbl
                ' "T1" and file "T1_0000000007.pdf", it reads "0000000007" and BLOBfi becomes 7 if
                ' that is the largest. Names whose ten characters do not parse as an integer are
                ' ignored.
                If Int32.TryParse(Mid(IO.Path.GetFileName(BLOBf), Len(oDDv.tbl) + 2, 10), BLOBn) AndAlso BLOBn > BLOBfi Then BLOBfi = BLOBn
            Next
            ' The number is always formatted to ten digits, so every attachment path has the same
            ' length. With a folder path of 30 characters, tbl "T1" and ".pdf", the width is
            ' 30+2+1+10+4 = 47.
            wth2 = Len(BLOBfName & oDDv.tbl & "_" & Format(BLOBfi, "0000000000") & BLOBext)
        End If

        ' Opened before the Try, so a failure here leaves the method before the Finally can
        ' dispose anything. FileShare.ReadWrite lets other handles keep writing the data file
        ' while it is read.
        br = oDDv.GetBR(IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)

        ' Every exception in this block is passed on to the caller by the Catch at its end, after
        ' the Finally has run. The export stops, possibly leaving a partial data file and no
        ' layout file. An Exit Sub inside the block still runs the Finally.
        Try

            ' Fill DDe for calc layout
            nrd = oDDv.Dims.nrd
            ' ReDim gives indices 0..nrd. With nrd 0 the loops over c do nothing and the layout
            ' holds only the variable's own line.
            ReDim DDe(nrd)
            ReDim clu(nrd)
            ReDim oLbl(nrd)
            For c = 1 To nrd
                DDe(c) = oDDv.Dims.DDe(c)
                ' Each dimension entity is switched to idx indexing for the lookups during export.
                ' The Finally block calls ENTindex on the same entities, so this pairing must be
                ' kept if dims are added or removed.
                oStm.SessionDTB.oEnt(DDe(c)).Index = ENTindexEnum.idx
            Next c


            ' carico JARRAY e contatore JARR con i numeri ClNj richiesti dall'utente
            Dim Jam128 As Boolean = False
            Dim CanJarr As Int16
            ' A CNJ of 0 means no saved jarray is tied to the variable. Any other value indexes
            ' oStm.oDtb.DDj.
            CanJarr = oDDv.CNJ
            ' On this branch Jam128 stays False, so only jarr064 is read later, even when oDDv
            ' itself uses the 128-bit engine.
            If (CanJarr = 0) Then
                ' i shifts the jarray lookup: with i 0 the position checked is j*width + l + 1,
                ' which is 1-based, while the CNJ branch uses -1, which gives j*width + l.
                i = 0
                lfj = 1

                ' Fills oLay's jarr064 and nrcnj for the whole variable. The last argument tells
                ' the setter the records are 16384-bit maps.
                aAsciiJarrSetNor064(oStm, oDDv, oLay, (oDDv.typ = 10))
                If Integer_Number Then
                    ' The block count is nrcnj over the block width, less one, because it becomes
                    ' the upper bound of JarrMod. Math.Round rounds halves to even: nrcnj 400 with
                    ' width 200 gives 1 (blocks 0..1), while nrcnj 500 gives 1.5, which rounds to
                    ' 2.
                    oLay.JarrModNr = Math.Round((oLay.nrcnj / 16384) - 1, 0)
                Else
                    oLay.JarrModNr = Math.Round((oLay.nrcnj / oLay.h_FLD_NR) - 1, 0)
                End If
                ' Bounds 0..JarrModNr match the block numbers in KeyRec.First. The CNJ branch does
                ' not size JarrMod here; it relies on RGT and the setters it calls.
                ReDim oLay.JarrMod(oLay.JarrModNr)

                ' 131023  - errore file ascii , non veniva aggiornata la posizione jarray per la Node before
            Else
                ' With i -1 each lookup uses j*width + l, one less than on the no-CNJ path. For
                ' width 200, block 1 and field 0 check position 200 instead of 201.
                i = -1
                ' The dimension count of the CNJ entry, not of the variable, is passed to the row
                ' builder as lfj.
                lfj = oStm.oDtb.DDj(CanJarr).Dims.nrd


                ' A CNJ entry whose file is missing ends the export before any output is created.
                ' The Finally block still runs.
                If Not FileExists(Trim(oStm.oDtb.DDj(CanJarr).FileName)) Then Exit Sub


                ' RGT works on the same oStm and oLay. JarrGet_AJ loads the CNJ entry's jarray
                ' into oLay before the setters below read it.
                Dim oRgt As New RGT(oStm, oLay)
                oRgt.JarrGet_AJ(CanJarr)

                ' The CNJ entry's engine, not the variable's, decides whether jarr128 or jarr064
                ' is used in every lookup that follows.
                If oStm.oDtb.DDj(CanJarr).EngineBit = EngineBit.EngineBit128 Then
                    Jam128 = True
                    aAsciiJarrSetCnj128(oStm, CanJarr, DDe, oLay)
                Else
                    aAsciiJarrSetCnj064(oStm, CanJarr, DDe, oLay)
                End If

            End If


            '--------------------------------------------------------------------
            '  determino utilita' di ogni modulo JARRAY (Visual Category)
            '--------------------------------------------------------------------


            If Jam128 Then

                ' A block is marked 1 when any position in its range holds 0 or more, otherwise
                ' -2. Records of blocks not marked 1 are skipped without being read. The jarray is
                ' chunked: position j sits in chunk j \ K_JARR at offset j Mod K_JARR. Here the
                ' block width is h_FLD_NR, or 16384 for typ 10.
                For k = 0 To oLay.JarrModNr

                    oLay.JarrMod(k) = -2

                    ' Block k covers positions k*width through (k+1)*width-1. With width 200,
                    ' block 1 is positions 200..399. The scan stops at the first position holding
                    ' 0 or more.
                    For j = k * If(Integer_Number, 16384, oLay.h_FLD_NR) To (k + 1) * If(Integer_Number, 16384, oLay.h_FLD_NR) - 1

                        If oLay.jarr128(j \ COMMON_GEN.K_JARR)(j Mod COMMON_GEN.K_JARR) > -1 Then
                            oLay.JarrMod(k) = 1
                            Exit For
                        End If

                    Next
                Next

            Else

                ' Same marking as the 128-bit loop, but over jarr064, with the 16384-wide blocks
                ' of typ 10 handled as a separate branch.
                If oDDv.typ = 10 Then

                    For k = 0 To oLay.JarrModNr
                        oLay.JarrMod(k) = -2
                        ' For typ 10, block 2 spans positions 32768..49151.
                        For j = k * 16384 To (k + 1) * 16384 - 1
                            If oLay.jarr064(j \ COMMON_GEN.K_JARR)(j Mod COMMON_GEN.K_JARR) > -1 Then
                                oLay.JarrMod(k) = 1
                                Exit For
                            End If
                        Next
                    Next

                Else

                    For k = 0 To oLay.JarrModNr
                        oLay.JarrMod(k) = -2
                        ' For other types, block 2 with h_FLD_NR 200 spans positions 400..599.
                        For j = k * oLay.h_FLD_NR To (k + 1) * oLay.h_FLD_NR - 1
                            If oLay.jarr064(j \ COMMON_GEN.K_JARR)(j Mod COMMON_GEN.K_JARR) > -1 Then
                                oLay.JarrMod(k) = 1
                                Exit For
                            End If
                        Next
                    Next
                End If
            End If

            ' An empty name still leaves the jarray and JarrMod built in oLay. The method then
            ' returns before opening the VRB or creating any file.
            If String.IsNullOrEmpty(AsciiFileName) Then Exit Sub
            ' IO.File.OpenWrite below does not truncate an existing file, so the target is cleared
            ' first; otherwise bytes of an older, longer file could remain after the new end.
            FileKill(AsciiFileName)

            ' Opens the VRB of the variable before its keys are loaded. ChiudiVRB in the Finally
            ' block closes it.
            ApriVRBone(oStm, oDDv, False)

            ' Loads the BAR5 key list, BAR5128 or BAR5064 depending on the engine, which the
            ' record loops walk.
            oDDv.BAR5Load(oStm, False)
            Dim nrTotRec As Integer
            ' With no records the method returns before the data file is created. Because the
            ' layout step checks FileExists, no .Cfg file is written either.
            nrTotRec = oDDv.GetNrRec()
            If nrTotRec = 0 Then Exit Sub


            VrbOutrec = String.Empty
            ' The header is the est of each dimension in dim order, separated by tabs, then the
            ' variable's est. For dims with est A and B and variable V it reads A, tab, B, tab, V.
            If TabDelimited Then
                For c = 1 To nrd
                    VrbOutrec = VrbOutrec & oStm.oDtb.DDe(DDe(c)).est & vbTab
                Next c

                VrbOutrec = VrbOutrec & oDDv.est
            End If


            ' creo il file sequenziale + header in inglese
            Using sw As IO.StreamWriter = New IO.StreamWriter(IO.File.OpenWrite(AsciiFileName), New Text.UTF8Encoding(False), GetBufferSize(AsciiFileName))

                ' The header is written only for tab-delimited output. Fixed-width files start
                ' directly with data.
                If TabDelimited Then sw.WriteLine(VrbOutrec)

                ' Starting at -1 makes the first record count as 0, so progress is reported at the
                ' very first record.
                nrr = -1

                ' The variable's engine chooses which key list and which map (BAR5128 or BAR5064)
                ' locate each record. The jarray engine, chosen earlier, is a separate choice.
                If oDDv.EngineBit = EngineBit.EngineBit128 Then

                    ' Records are walked by index in the key list, so the output follows the key
                    ' list's order.
                    For nj As Integer = 0 To oDDv.BAR5128.Count - 1

                        ' First is the record's block number and Second its Decimal key value. The
                        ' pair is also the lookup key into BAR5128 for the record location.
                        Dim KeyRec As TypedPairFast(Of Integer, Decimal) = oDDv.BAR5128.tpKeys(nj)

                        nrr += 1

                        ' Progress goes out every 2000 records, counting skipped ones. With
                        ' nrTotRec 10000 the percentages are 0, 20, 40, 60 and 80.
                        If nrr Mod 2000 = 0 Then ProgressGeneric(oStm, nrr / nrTotRec * 100, Trim(oDDv.est) & " <" & AsciiFileName & ">")

                        ' Blocks not marked 1 have no wanted position, so the record is skipped
                        ' before aAsciiInstatH and before its data is read.
                        If oLay.JarrMod(KeyRec.First) <> 1 Then Continue For

                        ' Val and j are taken from the key, and k is set to the first position of
                        ' this block, adjusted by i.
                        Val = KeyRec.Second
                        j = KeyRec.First
                        If Integer_Number Then
                            ' For typ 10, block 3 with i 0 gives k 49152, so field l is checked at
                            ' position 49153 + l.
                            k = j * 16384 + i
                        Else
                            k = j * oLay.h_FLD_NR + i
                        End If

                        ' aAsciiInstatH fills clu and oLbl from the key value. A False result
                        ' drops the whole record.
                        If aAsciiInstatH(oStm, oDDv, Val, DDe, clu, oLbl) = False Then Continue For

                        ' typ picks the record layout. 1, 2 and 4 keep a BitArr; 3, 5, 7 and 8
                        ' keep raw bits turned into a BitArray. Any typ not listed here writes no
                        ' rows.
                        Select Case oDDv.typ

                            Case 1
                                ' BAR5128(KeyRec) gives the record location, and the reader br
                                ' fetches the record.
                                Dim RecordS As BAR5typeS = oDDv.BAR5lstSget(oDDv.BAR5128(KeyRec), br)
                                With oStm

                                    Dim bArr As Collections.BitArray = RecordS.BitArr
                                    ' vals holds only the fields whose bit is set, packed in
                                    ' order. indx advances once per set bit, so field l maps to
                                    ' the count of set bits up to l, less one.
                                    Dim indx As Int16 = -1
                                    For l = 0 To oLay.h_FLD_NR - 1                                              '  ciclo su FLDnr (200)
                                        If bArr(l) Then                                  ' 090108 k=6 k1=3 
                                            indx += 1

                                            ' A stored zero is treated as empty and writes no row,
                                            ' even when its position passes the jarray.
                                            If RecordS.vals(indx) = 0 Then Continue For

                                            '   se il fld di mia interesse (cnj) contiene un valido VALORE (non vuoto)
                                            '-------------------------------------------------------------------------
                                            If Jam128 Then
                                                ' Position l+k+1 is split into chunk and offset. A
                                                ' value of 0 or more means the position is wanted;
                                                ' the negative values also used in block marking
                                                ' mean it is not.
                                                If oLay.jarr128((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordS.vals(indx)


                                                    ' The row builder gets the field number l and block
                                                    ' offset k along with the value and the labels of
                                                    ' the current record. The returned string is written
                                                    ' as one line.
                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                    '   END READING dello stesso ITEM
                                                    '-----------------------------
                                                End If
                                            Else
                                                If oLay.jarr064((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordS.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                End If
                                            End If
                                        End If
                                    Next l
                                End With


                            Case 2
                                ' Same decoding as typ 1, but through BAR5lstDget, and with the
                                ' same zero skip.
                                Dim RecordD As BAR5typeD = oDDv.BAR5lstDget(oDDv.BAR5128(KeyRec), br)
                                With oStm


                                    Dim bArr As Collections.BitArray = RecordD.BitArr
                                    Dim indx As Int16 = -1
                                    For l = 0 To oLay.h_FLD_NR - 1                                              '  ciclo su FLDnr (200)
                                        If bArr(l) Then                                  ' 090108 k=6 k1=3 
                                            indx += 1

                                            If RecordD.vals(indx) = 0 Then Continue For

                                            '   se il fld di mia interesse (cnj) contiene un valido VALORE (non vuoto)
                                            '-------------------------------------------------------------------------
                                            If Jam128 Then
                                                If oLay.jarr128((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordD.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                    '   END READING dello stesso ITEM
                                                    '-----------------------------
                                                End If
                                            Else
                                                If oLay.jarr064((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordD.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                End If
                                            End If
                                        End If
                                    Next l
                                End With
                            Case 3
                                ' Record bits arrive raw and are wrapped in a BitArray, so bit l
                                ' follows BitArray's order: the lowest bit of the first byte is
                                ' field 0.
                                Dim RecordI As BAR5typeI = oDDv.BAR5lstIget(oDDv.BAR5128(KeyRec), br)

                                With oStm

                                    Dim bArr As New Collections.BitArray(RecordI.bits)
                                    Dim indx As Int16 = -1
                                    For l = 0 To oLay.h_FLD_NR - 1                                              '  ciclo su FLDnr (200)
                                        If bArr(l) Then                                  ' 090108 k=6 k1=3 
                                            indx += 1

                                            If RecordI.vals(indx) = 0 Then Continue For

                                            '   se il fld di mia interesse (cnj) contiene un valido VALORE (non vuoto)
                                            '-------------------------------------------------------------------------
                                            If Jam128 Then
                                                If oLay.jarr128((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordI.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                    '   END READING dello stesso ITEM
                                                    '-----------------------------
                                                End If
                                            Else
                                                If oLay.jarr064((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordI.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                End If
                                            End If
                                        End If
                                    Next l
                                End With
                            Case 4
                                Dim RecordC As BAR5typeC = oDDv.BAR5lstCget(oDDv.BAR5128(KeyRec), br)

                                With oStm

                                    Dim bArr As Collections.BitArray = RecordC.BitArr
                                    Dim indx As Int16 = -1
                                    For l = 0 To oLay.h_FLD_NR - 1                                              '  ciclo su FLDnr (200)
                                        If bArr(l) Then                                  ' 090108 k=6 k1=3 
                                            indx += 1

                                            If RecordC.vals(indx) = 0 Then Continue For

                                            '   se il fld di mia interesse (cnj) contiene un valido VALORE (non vuoto)
                                            '-------------------------------------------------------------------------
                                            If Jam128 Then
                                                If oLay.jarr128((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    ' Stored values are scaled by 10000, so a stored
                                                    ' 12345 is exported as 1.2345. The zero check above
                                                    ' runs on the stored value, before scaling.
                                                    RetVal = RecordC.vals(indx) / 10000

                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                    '   END READING dello stesso ITEM
                                                    '-----------------------------
                                                End If
                                            Else
                                                If oLay.jarr064((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordC.vals(indx) / 10000

                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                End If
                                            End If
                                        End If
                                    Next l
                                End With


                            Case 5
                                Dim RecordT1 As BAR5typeT1 = oDDv.BAR5lstT1get(oDDv.BAR5128(KeyRec), br)

                                With oStm

                                    Dim bArr As New Collections.BitArray(RecordT1.bits)
                                    Dim indx As Int16 = -1
                                    For l = 0 To oLay.h_FLD_NR - 1                                              '  ciclo su FLDnr (200)
                                        If bArr(l) Then                                  ' 090108 k=6 k1=3 
                                            indx += 1

                                            ' Text cells are skipped only when Nothing or empty. A
                                            ' string of spaces is still exported.
                                            If String.IsNullOrEmpty(RecordT1.vals(indx)) Then Continue For

                                            '   se il fld di mia interesse (cnj) contiene un valido VALORE (non vuoto)
                                            '-------------------------------------------------------------------------
                                            If Jam128 Then
                                                If oLay.jarr128((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordT1.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                    '   END READING dello stesso ITEM
                                                    '-----------------------------
                                                End If
                                            Else
                                                If oLay.jarr064((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordT1.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                End If
                                            End If
                                        End If
                                    Next l
                                End With
                            Case 7
                                Dim RecordG As BAR5typeG = oDDv.BAR5lstGget(oDDv.BAR5128(KeyRec), br)

                                With oStm

                                    Dim bArr As New Collections.BitArray(RecordG.bits)
                                    Dim indx As Int16 = -1
                                    For l = 0 To oLay.h_FLD_NR - 1                                              '  ciclo su FLDnr (200)
                                        ' typ 7 has no empty-value check, so every set bit whose
                                        ' position passes the jarray gives a row.
                                        If bArr(l) Then                                  ' 090108 k=6 k1=3 
                                            indx += 1

                                            '   se il fld di mia interesse (cnj) contiene un valido VALORE (non vuoto)
                                            '-------------------------------------------------------------------------
                                            If Jam128 Then
                                                If oLay.jarr128((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordG.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                    '   END READING dello stesso ITEM
                                                    '-----------------------------
                                                End If
                                            Else
                                                If oLay.jarr064((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordG.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                End If
                                            End If
                                        End If
                                    Next l
                                End With
                            Case 8

                                Dim RecordT3 As BAR5typeT3 = oDDv.BAR5lstT3get(oDDv.BAR5128(KeyRec), br)

                                With oStm


                                    Dim bArr As New Collections.BitArray(RecordT3.bits)
                                    Dim indx As Int16 = -1
                                    For l = 0 To oLay.h_FLD_NR - 1                                              '  ciclo su FLDnr (200)
                                        ' Attachments also have no empty check here. A missing
                                        ' attachment shows up as a Nothing result from RTrimT3.
                                        If bArr(l) Then

                                            indx += 1

                                            '   se il fld di mia interesse (cnj) contiene un valido VALORE (non vuoto)
                                            '-------------------------------------------------------------------------
                                            If Jam128 Then
                                                If oLay.jarr128((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then
                                                    ' RTrimT3 is given the record location, page index
                                                    ' and field number. Only the first item of the
                                                    ' returned list, RExt(0), is exported.
                                                    Dim RExt As List(Of BLOBType) = RTrimT3(oStm, Nothing, oDDv, oDDv.BAR5128(KeyRec), RecordT3.pagIdx, l, 0, oLay)
                                                    If Not IsNothing(RExt) Then
                                                        Try

                                                            ' The number is taken only after GetThisBLOB
                                                            ' succeeds. If a later step fails, that number is
                                                            ' still used up and the next attachment gets the one
                                                            ' after it.
                                                            Using MemStreamEx As IO.Stream = COMMON_GEN.GetThisBLOB(oStm.oDtb.DbNam, RExt(0))

                                                                ' Numbering continues above the highest number
                                                                ' already saved for this tbl in the shared BLOBs
                                                                ' folder, so files of an earlier export are not
                                                                ' overwritten.
                                                                BLOBfi += 1

                                                                RetVal = (BLOBfName & oDDv.tbl & "_" & Format(BLOBfi, "0000000000") & BLOBext)
                                                                ' FileMode.Create replaces a file of the same name.
                                                                ' FileShare.Read lets others read the file while it
                                                                ' is being copied.
                                                                Using sw2 As IO.BinaryWriter = New IO.BinaryWriter(IO.File.Open(RetVal.ToString(), IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read))
                                                                    Dim buf(1023) As Byte
                                                                    Dim read As Integer = 1
                                                                    ' read starts at 1 so the loop is entered at least
                                                                    ' once. The copy moves 1024 bytes at a time until
                                                                    ' Read returns 0, and the last Write of zero bytes
                                                                    ' adds nothing.
                                                                    While (read > 0)
                                                                        read = MemStreamEx.Read(buf, 0, buf.Length)
                                                                        sw2.Write(buf, 0, read)
                                                                    End While
                                                                    sw2.Flush()
                                                                    sw2.Close()
                                                                End Using

                                                            End Using

                                                            ' The row carries the saved file path as its value.
                                                            ' A failure anywhere in this Try is ignored without
                                                            ' a row, but a file already created stays in the
                                                            ' BLOBs folder.
                                                            VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                            sw.WriteLine(VrbOutrec)
                                                        Catch ex As Exception
                                                        End Try
                                                        '   END READING dello stesso ITEM
                                                        '-----------------------------
                                                    End If
                                                End If
                                            Else
                                                If oLay.jarr064((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then
                                                    ' Same copy as the 128-bit lookup above. The record
                                                    ' location still comes from BAR5128, because the
                                                    ' variable uses that engine.
                                                    Dim RExt As List(Of BLOBType) = RTrimT3(oStm, Nothing, oDDv, oDDv.BAR5128(KeyRec), RecordT3.pagIdx, l, 0, oLay)
                                                    If Not IsNothing(RExt) Then
                                                        Try

                                                            Using MemStreamEx As IO.Stream = COMMON_GEN.GetThisBLOB(oStm.oDtb.DbNam, RExt(0))

                                                                BLOBfi += 1

                                                                RetVal = (BLOBfName & oDDv.tbl & "_" & Format(BLOBfi, "0000000000") & BLOBext)
                                                                Using sw2 As IO.BinaryWriter = New IO.BinaryWriter(IO.File.Open(RetVal.ToString(), IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read))
                                                                    Dim buf(1023) As Byte
                                                                    Dim read As Integer = 1
                                                                    While (read > 0)
                                                                        read = MemStreamEx.Read(buf, 0, buf.Length)
                                                                        sw2.Write(buf, 0, read)
                                                                    End While
                                                                    sw2.Flush()
                                                                    sw2.Close()
                                                                End Using

                                                            End Using

                                                            VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                            sw.WriteLine(VrbOutrec)
                                                        Catch ex As Exception
                                                        End Try
                                                        '   END READING dello stesso ITEM
                                                        '-----------------------------
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next l
                                End With

                        End Select
                    Next

                Else

                    ' The 64-bit key list is walked the same way as the 128-bit one. Keys here
                    ' hold a Double value.
                    For nj As Integer = 0 To oDDv.BAR5064.Count - 1

                        Dim KeyRec As TypedPairFast(Of Integer, Double) = oDDv.BAR5064.tpKeys(nj)

                        nrr += 1

                        If nrr Mod 2000 = 0 Then ProgressGeneric(oStm, nrr / nrTotRec * 100, Trim(oDDv.est) & " <" & AsciiFileName & ">")

                        If oLay.JarrMod(KeyRec.First) <> 1 Then Continue For

                        ' CDec turns the Double key into the Decimal that aAsciiInstatH expects.
                        Val = CDec(KeyRec.Second)
                        j = KeyRec.First
                        If Integer_Number Then
                            ' Same block start as the 128-bit path. With width 200, block 2 and i
                            ' -1 give k 399.
                            k = j * 16384 + i
                        Else
                            k = j * oLay.h_FLD_NR + i
                        End If


                        If aAsciiInstatH(oStm, oDDv, Val, DDe, clu, oLbl) = False Then Continue For


                        ' Unlike the 128-bit list above, typ 10 has a case on this path.
                        Select Case oDDv.typ
                            Case 1
                                Dim RecordS As BAR5typeS = oDDv.BAR5lstSget(oDDv.BAR5064(KeyRec), br)
                                With oStm


                                    Dim bArr As Collections.BitArray = RecordS.BitArr
                                    Dim indx As Int16 = -1
                                    For l = 0 To oLay.h_FLD_NR - 1                                              '  ciclo su FLDnr (200)
                                        If bArr(l) Then                                  ' 090108 k=6 k1=3 
                                            indx += 1

                                            If RecordS.vals(indx) = 0 Then Continue For

                                            '   se il fld di mia interesse (cnj) contiene un valido VALORE (non vuoto)
                                            '-------------------------------------------------------------------------
                                            If Jam128 Then
                                                If oLay.jarr128((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordS.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                    '   END READING dello stesso ITEM
                                                    '-----------------------------
                                                End If
                                            Else
                                                If oLay.jarr064((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordS.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                End If
                                            End If
                                        End If
                                    Next l
                                End With


                            Case 2
                                Dim RecordD As BAR5typeD = oDDv.BAR5lstDget(oDDv.BAR5064(KeyRec), br)
                                With oStm


                                    Dim bArr As Collections.BitArray = RecordD.BitArr
                                    Dim indx As Int16 = -1
                                    For l = 0 To oLay.h_FLD_NR - 1                                              '  ciclo su FLDnr (200)
                                        If bArr(l) Then                                  ' 090108 k=6 k1=3 
                                            indx += 1

                                            If RecordD.vals(indx) = 0 Then Continue For

                                            '   se il fld di mia interesse (cnj) contiene un valido VALORE (non vuoto)
                                            '-------------------------------------------------------------------------
                                            If Jam128 Then
                                                If oLay.jarr128((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordD.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                    '   END READING dello stesso ITEM
                                                    '-----------------------------
                                                End If
                                            Else
                                                If oLay.jarr064((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordD.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                End If
                                            End If
                                        End If
                                    Next l
                                End With
                            Case 3
                                Dim RecordI As BAR5typeI = oDDv.BAR5lstIget(oDDv.BAR5064(KeyRec), br)

                                With oStm

                                    Dim bArr As New Collections.BitArray(RecordI.bits)
                                    Dim indx As Int16 = -1
                                    For l = 0 To oLay.h_FLD_NR - 1                                              '  ciclo su FLDnr (200)
                                        If bArr(l) Then                                  ' 090108 k=6 k1=3 
                                            indx += 1

                                            If RecordI.vals(indx) = 0 Then Continue For

                                            '   se il fld di mia interesse (cnj) contiene un valido VALORE (non vuoto)
                                            '-------------------------------------------------------------------------
                                            If Jam128 Then
                                                If oLay.jarr128((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordI.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                    '   END READING dello stesso ITEM
                                                    '-----------------------------
                                                End If
                                            Else
                                                If oLay.jarr064((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordI.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                End If
                                            End If
                                        End If
                                    Next l
                                End With
                            Case 4
                                ' Same scaling by 10000 as the 128-bit path, so a stored 5000
                                ' becomes 0.5.
                                Dim RecordC As BAR5typeC = oDDv.BAR5lstCget(oDDv.BAR5064(KeyRec), br)

                                With oStm

                                    Dim bArr As Collections.BitArray = RecordC.BitArr
                                    Dim indx As Int16 = -1
                                    For l = 0 To oLay.h_FLD_NR - 1                                              '  ciclo su FLDnr (200)
                                        If bArr(l) Then                                  ' 090108 k=6 k1=3 
                                            indx += 1

                                            If RecordC.vals(indx) = 0 Then Continue For

                                            '   se il fld di mia interesse (cnj) contiene un valido VALORE (non vuoto)
                                            '-------------------------------------------------------------------------
                                            If Jam128 Then
                                                If oLay.jarr128((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordC.vals(indx) / 10000

                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                    '   END READING dello stesso ITEM
                                                    '-----------------------------
                                                End If
                                            Else
                                                If oLay.jarr064((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordC.vals(indx) / 10000

                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                End If
                                            End If
                                        End If
                                    Next l
                                End With


                            Case 5
                                Dim RecordT1 As BAR5typeT1 = oDDv.BAR5lstT1get(oDDv.BAR5064(KeyRec), br)

                                With oStm

                                    Dim bArr As New Collections.BitArray(RecordT1.bits)
                                    Dim indx As Int16 = -1
                                    For l = 0 To oLay.h_FLD_NR - 1                                              '  ciclo su FLDnr (200)
                                        If bArr(l) Then                                  ' 090108 k=6 k1=3 
                                            indx += 1

                                            If String.IsNullOrEmpty(RecordT1.vals(indx)) Then Continue For

                                            '   se il fld di mia interesse (cnj) contiene un valido VALORE (non vuoto)
                                            '-------------------------------------------------------------------------
                                            If Jam128 Then
                                                If oLay.jarr128((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordT1.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                    '   END READING dello stesso ITEM
                                                    '-----------------------------
                                                End If
                                            Else
                                                If oLay.jarr064((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordT1.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                End If
                                            End If
                                        End If
                                    Next l
                                End With
                            Case 7
                                Dim RecordG As BAR5typeG = oDDv.BAR5lstGget(oDDv.BAR5064(KeyRec), br)

                                With oStm

                                    Dim bArr As New Collections.BitArray(RecordG.bits)
                                    Dim indx As Int16 = -1
                                    For l = 0 To oLay.h_FLD_NR - 1                                              '  ciclo su FLDnr (200)
                                        If bArr(l) Then                                  ' 090108 k=6 k1=3 
                                            indx += 1

                                            '   se il fld di mia interesse (cnj) contiene un valido VALORE (non vuoto)
                                            '-------------------------------------------------------------------------
                                            If Jam128 Then
                                                If oLay.jarr128((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordG.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                    '   END READING dello stesso ITEM
                                                    '-----------------------------
                                                End If
                                            Else
                                                If oLay.jarr064((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    RetVal = RecordG.vals(indx)


                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                    sw.WriteLine(VrbOutrec)

                                                End If
                                            End If
                                        End If
                                    Next l
                                End With
                            Case 8

                                ' Attachment export for 64-bit records, with the location taken
                                ' from BAR5064.
                                Dim RecordT3 As BAR5typeT3 = oDDv.BAR5lstT3get(oDDv.BAR5064(KeyRec), br)

                                With oStm


                                    Dim bArr As New Collections.BitArray(RecordT3.bits)
                                    Dim indx As Int16 = -1
                                    For l = 0 To oLay.h_FLD_NR - 1                                              '  ciclo su FLDnr (200)
                                        If bArr(l) Then

                                            indx += 1

                                            '   se il fld di mia interesse (cnj) contiene un valido VALORE (non vuoto)
                                            '-------------------------------------------------------------------------
                                            If Jam128 Then
                                                If oLay.jarr128((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then
                                                    Dim RExt As List(Of BLOBType) = RTrimT3(oStm, Nothing, oDDv, oDDv.BAR5064(KeyRec), RecordT3.pagIdx, l, 0, oLay)
                                                    If Not IsNothing(RExt) Then
                                                        Try

                                                            Using MemStreamEx As IO.Stream = COMMON_GEN.GetThisBLOB(oStm.oDtb.DbNam, RExt(0))

                                                                BLOBfi += 1

                                                                RetVal = (BLOBfName & oDDv.tbl & "_" & Format(BLOBfi, "0000000000") & BLOBext)
                                                                Using sw2 As IO.BinaryWriter = New IO.BinaryWriter(IO.File.Open(RetVal.ToString(), IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read))
                                                                    Dim buf(1023) As Byte
                                                                    Dim read As Integer = 1
                                                                    While (read > 0)
                                                                        read = MemStreamEx.Read(buf, 0, buf.Length)
                                                                        sw2.Write(buf, 0, read)
                                                                    End While
                                                                    sw2.Flush()
                                                                    sw2.Close()
                                                                End Using

                                                            End Using

                                                            VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                            sw.WriteLine(VrbOutrec)
                                                        Catch ex As Exception
                                                        End Try
                                                        '   END READING dello stesso ITEM
                                                        '-----------------------------
                                                    End If
                                                End If
                                            Else
                                                If oLay.jarr064((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then
                                                    ' Same handling as the other attachment copies: only
                                                    ' RExt(0) is used, and any failure skips the row
                                                    ' silently.
                                                    Dim RExt As List(Of BLOBType) = RTrimT3(oStm, Nothing, oDDv, oDDv.BAR5064(KeyRec), RecordT3.pagIdx, l, 0, oLay)
                                                    If Not IsNothing(RExt) Then
                                                        Try
                                                            Using MemStreamEx As IO.Stream = COMMON_GEN.GetThisBLOB(oStm.oDtb.DbNam, RExt(0))

                                                                BLOBfi += 1

                                                                RetVal = (BLOBfName & oDDv.tbl & "_" & Format(BLOBfi, "0000000000") & BLOBext)
                                                                Using sw2 As IO.BinaryWriter = New IO.BinaryWriter(IO.File.Open(RetVal.ToString(), IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.Read))
                                                                    Dim buf(1023) As Byte
                                                                    Dim read As Integer = 1
                                                                    While (read > 0)
                                                                        read = MemStreamEx.Read(buf, 0, buf.Length)
                                                                        sw2.Write(buf, 0, read)
                                                                    End While
                                                                    sw2.Flush()
                                                                    sw2.Close()
                                                                End Using

                                                            End Using

                                                            VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)

                                                            sw.WriteLine(VrbOutrec)
                                                        Catch ex As Exception
                                                        End Try

                                                        '   END READING dello stesso ITEM
                                                        '-----------------------------
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next l

                                End With

                            Case 10

                                ' A typ 10 record only marks positions as set, so every exported
                                ' cell has the value 1.
                                RetVal = 1

                                Dim RecordBit As BAR5typeBit = oDDv.BAR5lstBitget(oDDv.BAR5064(KeyRec), br)
                                With oStm

                                    ' The BitArray has one bit per stored byte bit. Reading bit l
                                    ' assumes at least 16384 bits, that is 2048 bytes.
                                    Dim bArr As New Collections.BitArray(RecordBit.bits)
                                    Dim indx As Int16 = -1
                                    ' Each of the 16384 bits is a position. indx is counted but
                                    ' not used, since there is no vals array.
                                    For l = 0 To 16384 - 1
                                        If bArr(l) Then
                                            indx += 1

                                            '   se il fld di mia interesse (cnj) contiene un valido VALORE (non vuoto)
                                            '-------------------------------------------------------------------------
                                            If Jam128 Then
                                                ' With i 0, block 1 and bit 10 check position 16384
                                                ' + 10 + 1 = 16395.
                                                If oLay.jarr128((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)


                                                    sw.WriteLine(VrbOutrec)

                                                    '   END READING dello stesso ITEM
                                                    '-----------------------------
                                                End If
                                            Else
                                                If oLay.jarr064((l + k + 1) \ COMMON_GEN.K_JARR)((l + k + 1) Mod COMMON_GEN.K_JARR) >= 0 Then

                                                    VrbOutrec = aaAsciiVrbAddRow(oStm, oDDv, Jam128, buff, CanJarr, l, k, DDe, oLbl, nrd, lfj, RetVal, FloatingPoint, TabDelimited)


                                                    sw.WriteLine(VrbOutrec)

                                                End If
                                            End If
                                        End If
                                    Next
                                End With

                        End Select
                    Next

                End If

            End Using

            ' The layout file is written only after the data file's writer has been closed by the
            ' Using block.
            If FileExists(AsciiFileName) Then
                ' Aggiornamento File CFG per AsciiFile
                j1 = 0
                wth1 = 0
                ' One entry per dimension plus one for the variable. Slot 0 is unused, so j1 ends
                ' at nrd+1.
                ReDim FnfA(nrd + 1)

                For c = 1 To nrd
                    j1 = j1 + 1
                    If TabDelimited Then
                        ' Entity indices up to 10 are written with the prefix "Date", all others
                        ' with "Code".
                        If DDe(c) <= 10 Then
                            ' Tab-delimited entries store the column ordinal as start and 00000 as
                            ' width. Dim 1 with index 3 becomes "Date0000100000" followed by name
                            ' and est.
                            FnfA(j1) = "Date" & Format(j1, "00000") & "00000" & oStm.oDtb.DDe(DDe(c)).nam & oStm.oDtb.DDe(DDe(c)).est
                        Else
                            FnfA(j1) = "Code" & Format(j1, "00000") & "00000" & oStm.oDtb.DDe(DDe(c)).nam & oStm.oDtb.DDe(DDe(c)).est
                        End If
                    Else
                        If DDe(c) <= 10 Then
                            ' Fixed-width entries store the start offset, 1-based, and the wco
                            ' width. Dims of width 8 and 6 get starts 1 and 9, as in
                            ' "Date0000100008" and "Code0000900006".
                            FnfA(j1) = "Date" & Format(wth1 + 1, "00000") & Format(oStm.oDtb.DDe(DDe(c)).wco, "00000")
                        Else
                            FnfA(j1) = "Code" & Format(wth1 + 1, "00000") & Format(oStm.oDtb.DDe(DDe(c)).wco, "00000")
                        End If
                        FnfA(j1) = FnfA(j1) & oStm.oDtb.DDe(DDe(c)).nam & oStm.oDtb.DDe(DDe(c)).est
                        ' Each dimension's wco moves the next start forward, so the variable's
                        ' column starts just after the last dimension.
                        wth1 = wth1 + oStm.oDtb.DDe(DDe(c)).wco
                    End If
                Next

                ' The variable's entry takes the last slot, nrd+1.
                j1 = j1 + 1
                If TabDelimited Then
                    ' The variable's entry begins with four spaces where the dimensions have
                    ' "Date" or "Code". Its position is the ordinal after the last dimension.
                    FnfA(j1) = "    " & Format(j1, "00000") & "00000" & oDDv.nam & oDDv.est
                Else
                    ' The width depends on the type. Text uses StrLen, attachments the fixed path
                    ' length wth2, bit cells 1, and every other type 20.
                    If oDDv.typ = 5 Then
                        w2 = oDDv.StrLen
                    ElseIf oDDv.typ = 8 Then
                        w2 = wth2
                    ElseIf oDDv.typ = 10 Then
                        w2 = 1
                    Else
                        w2 = 20
                    End If
                    ' With dims of width 8 and 6, the variable starts at 15 and, for typ 1, the
                    ' entry begins "    0001500020".
                    FnfA(j1) = "    " & Format(wth1 + 1, "00000") & Format(w2, "00000")
                    FnfA(j1) = FnfA(j1) & oDDv.nam & oDDv.est
                End If

                ' The name is cut at the first dot of the file name, folder names excluded:
                ' "C:\out\sales.txt" gives "C:\out\sales.Cfg". With no dot in the file name, no
                ' layout file is written.
                If InStr(IO.Path.GetFileName(AsciiFileName), ".") > 0 Then
                    ' The directory part plus the name up to and including the dot. For
                    ' "C:\out\sales.txt": 16 - 9 + 6 = 13 characters, giving "C:\out\sales.".
                    suf1 = Left(AsciiFileName, Len(AsciiFileName) - Len(IO.Path.GetFileName(AsciiFileName)) + InStr(IO.Path.GetFileName(AsciiFileName), "."))

                    ' ASCII to CFG file
                    Dim AsciiFileNCfg As String = suf1 & "Cfg"
                    ' Cleared before OpenWrite for the same reason as the data file: OpenWrite
                    ' would not truncate a longer old layout.
                    FileKill(AsciiFileNCfg)
                    ' Written in UTF-8 without a byte order mark, like the data file.
                    Using sw As New IO.StreamWriter(IO.File.OpenWrite(AsciiFileNCfg), New Text.UTF8Encoding(False))

                        ' Lines are written from slot 1 to slot j1, dimensions first and the
                        ' variable last.
                        For c = 1 To j1
                            sw.WriteLine(FnfA(c))
                        Next c
                    End Using
                End If
            End If


        Catch
            ' Rethrows the exception unchanged, after the Finally has run.
            Throw

        Finally

            ' Runs even on the early returns, before ApriVRBone has been called. Any error from
            ' ChiudiVRB is ignored, so it cannot hide an exception already on its way out.
            Try
                ChiudiVRB(oStm)
            Catch
            End Try


            ' nrd starts at 0, so if the Try failed before nrd was set, this loop does nothing.
            For c = 1 To nrd
                ENTindex(oStm, DDe(c))
            Next

            ' br was opened before the Try, so it is disposed here on every exit from the Try,
            ' including the early returns.
            If Not IsNothing(br) Then br.Dispose()

        End Try


    End Sub

End Module
