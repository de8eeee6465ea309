' Loads, saves and clears the in-memory maps of one BAR5TEN map slot, indexed by iMap0, along with
' its pair of files on disk. The D file holds a marker char, the entry count, the page start
' offsets and each key with its page number, and the H file holds the page data in page order.
' Load, Save and Align wrap private workers in thread-pool tasks, and LoadDo and SaveDo also
' handle each variance mode in tenVarianceList through suffixed file names. DskPagPos is shared
' state: SaveDo fills it while writing the H file and stores it in the D file, and LoadDo rebuilds
' it from the D file. None of these methods take a lock, so the order of tasks on one slot is left
' to the caller.
Imports BoardAdapters

Partial Public Module TYPES_DB

#Region "ultra-lean (binary) DB-types: BAR5TEN"

    Partial Public Class BAR5TENtypeMAP

        ''' <summary>
        ''' Empties this slot's data in place without touching disk. It clears the flat tenVals_*
        ''' list when EngineBit equals K_MAX_ITEMS_NOT_SPARSE cast to an engine bit, or the paged
        ''' tenHBMP_* list for JR1 to JR4, chosen by oDDv.typ. Select Case takes the first matching
        ''' arm, so the tenVals_* arm wins if that constant coincides with a JR value.
        ''' </summary>
        Public Sub ClearVersionValues()
            'clears input

            Select Case oDDv.EngineBit
                ' Only JR1 and JR2 have a tenDDj entry, and IdxsMax for the same slot bounds what
                ' is cleared.
                Case BoardSharedStructures.EngineBit.JR1
                    oDDv.BAR5TEN.tenDDj.JAR5T1Ds(iMap0).Clear(oDDv.BAR5TEN.tenDDj.IdxsMax(iMap0))
                Case BoardSharedStructures.EngineBit.JR2
                    oDDv.BAR5TEN.tenDDj.JAR5T2Ds(iMap0).Clear(oDDv.BAR5TEN.tenDDj.IdxsMax(iMap0))
            End Select

            Select Case oDDv.EngineBit
                ' An engine bit or typ matching none of the arms leaves every list untouched.
                Case CType(K_MAX_ITEMS_NOT_SPARSE, BoardSharedStructures.EngineBit)
                    'physical RAM resides here
                    Select Case oDDv.typ
                        ' D1 and D2 share the D list everywhere in this file.
                        Case DDvType.ntyp_S
                            oDDv.BAR5TEN.tenVals_S(iMap0).Clear()
                        Case DDvType.ntyp_D1, DDvType.ntyp_D2
                            oDDv.BAR5TEN.tenVals_D(iMap0).Clear()
                        Case DDvType.ntyp_I
                            oDDv.BAR5TEN.tenVals_I(iMap0).Clear()
                        Case DDvType.ntyp_T1
                            oDDv.BAR5TEN.tenVals_T1(iMap0).Clear()
                        Case DDvType.ntyp_G
                            oDDv.BAR5TEN.tenVals_G(iMap0).Clear()
                    End Select
                Case BoardSharedStructures.EngineBit.JR1, BoardSharedStructures.EngineBit.JR2, BoardSharedStructures.EngineBit.JR3, BoardSharedStructures.EngineBit.JR4
                    Select Case oDDv.typ
                        Case DDvType.ntyp_S
                            oDDv.BAR5TEN.tenHBMP_S(iMap0).Clear()
                        Case DDvType.ntyp_D1, DDvType.ntyp_D2
                            oDDv.BAR5TEN.tenHBMP_D(iMap0).Clear()
                        Case DDvType.ntyp_I
                            oDDv.BAR5TEN.tenHBMP_I(iMap0).Clear()
                        Case DDvType.ntyp_T1
                            oDDv.BAR5TEN.tenHBMP_T1(iMap0).Clear()
                        Case DDvType.ntyp_G
                            oDDv.BAR5TEN.tenHBMP_G(iMap0).Clear()
                    End Select
            End Select
        End Sub

        ''' <summary>
        ''' Runs LoadDo on the thread pool and returns at once, so any exception from LoadDo
        ''' surfaces through the returned task. InRAMok decides whether page data is read from the H
        ''' file or only the index is loaded.
        ''' </summary>
        Public Function Load(ByVal InRAMok As Boolean) As Threading.Tasks.Task
            Return Threading.Tasks.Task.Factory.StartNew(
                Sub()
                    LoadDo(InRAMok)
                End Sub)
        End Function


        ''' <summary>
        ''' Rebuilds this slot from disk only when its dictionary is missing or empty, so a slot
        ''' that is already loaded is never overwritten, and then loads each variance mode the same
        ''' way. When InRAMok is False the page lists are still created with the entry count as
        ''' capacity and stored, but they stay empty, and only DskPagPos records where each page
        ''' starts in the H file.
        ''' </summary>
        Private Sub LoadDo(ByVal InRAMok As Boolean)
            'property must already be assigned before start of this task
            Dim tmpNrd_H As Int16 = oDDv.Dims.nrd_H - 1

            'loads out from disk to RAM
            Dim tmpDICcount As Int32
            Dim tmpDICitm0 As UInt32 = 0 'was break idx =-1
            Dim tmpDIC As Dictionary(Of UInt32(), UInt32)

            Dim Vals_S As List(Of Z_Test.BAR5TENpageTypeS)
            Dim Vals_D As List(Of Z_Test.BAR5TENpageTypeD)
            Dim Vals_I As List(Of Z_Test.BAR5TENpageTypeI)
            Dim Vals_T1 As List(Of Z_Test.BAR5TENpageTypeT1)
            Dim Vals_G As List(Of Z_Test.BAR5TENpageTypeG)

            Dim tmpMax As Int32

            ' If the D file is absent nothing is loaded for the main map, but the variance files
            ' below are still checked.
            If Z_Users.FileExists(MAPSfilenameD_i) Then

                If IsNothing(oDDv.BAR5TEN.tenDICS(iMap0)) OrElse oDDv.BAR5TEN.tenDICS(iMap0).Count = 0 Then

                    tmpMax = 0

                    Using tmpFsDics As New System.IO.BinaryReader(System.IO.File.Open(MAPSfilenameD_i, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
                        ' On a marker mismatch the whole sub exits, which also skips the variance
                        ' loading at the end.
                        If tmpFsDics.ReadChar() <> "A"c Then
                            'corrupt file or not clean-version file
                            Exit Sub
                        End If
                        ' The entry count serves as capacity for the dictionary and lists, and as
                        ' the number of key records and pages to read.
                        tmpDICcount = tmpFsDics.ReadInt32()

                        ' Arrays compare by reference by default, so the key comparer passed here,
                        ' chosen per engine bit, decides how UInt32() keys match on lookup.
                        Select Case oDDv.EngineBit
                            Case BoardSharedStructures.EngineBit.JR1
                                tmpDIC = New Dictionary(Of UInt32(), UInt32)(tmpDICcount, tmpDICeqJ1)
                            Case BoardSharedStructures.EngineBit.JR2
                                tmpDIC = New Dictionary(Of UInt32(), UInt32)(tmpDICcount, tmpDICeqJ2)
                            Case BoardSharedStructures.EngineBit.JR3
                                tmpDIC = New Dictionary(Of UInt32(), UInt32)(tmpDICcount, tmpDICeqJ3)
                            Case BoardSharedStructures.EngineBit.JR4
                                tmpDIC = New Dictionary(Of UInt32(), UInt32)(tmpDICcount, tmpDICeqJ4)
                        End Select

                        ' Only the list for the current typ is created; the others stay Nothing
                        ' and are not touched below.
                        Select Case oDDv.typ
                            Case BEng.DDvType.ntyp_S
                                Vals_S = New List(Of Z_Test.BAR5TENpageTypeS)(tmpDICcount)
                            Case BEng.DDvType.ntyp_D1, BEng.DDvType.ntyp_D2
                                Vals_D = New List(Of Z_Test.BAR5TENpageTypeD)(tmpDICcount)
                            Case BEng.DDvType.ntyp_I
                                Vals_I = New List(Of Z_Test.BAR5TENpageTypeI)(tmpDICcount)
                            Case BEng.DDvType.ntyp_T1
                                Vals_T1 = New List(Of Z_Test.BAR5TENpageTypeT1)(tmpDICcount)
                            Case BEng.DDvType.ntyp_G
                                Vals_G = New List(Of Z_Test.BAR5TENpageTypeG)(tmpDICcount)
                        End Select

                        'next read the page positions in the *_H file
                        DskPagPos = New Dictionary(Of Integer, Long)(tmpDICcount)
                        ' Reads count + 1 offsets, indexes 0 through tmpDICcount inclusive: one
                        ' start offset per page plus the end-of-data sentinel that SaveDo appends.
                        ' With 3 entries this reads 4 Int64 values, and they must be consumed
                        ' before the key records because they sit between the count and the keys.
                        For i = 0 To tmpDICcount
                            DskPagPos.Add(i, tmpFsDics.ReadInt64)
                        Next

                        For i = 0 To tmpDICcount - 1
                            ' VB array bounds are upper indexes, so each key has Math.Max(0, nrd_H
                            ' - 1) + 1 columns: nrd_H = 3 gives 3 columns, while nrd_H of 0 or 1
                            ' still gives 1. This must match the column count SaveDo wrote, or
                            ' every later record is misread.
                            Dim tmpKey(Math.Max(0, tmpNrd_H)) As UInt32
                            For n = 0 To Math.Max(0, tmpNrd_H)
                                tmpKey(n) = tmpFsDics.ReadUInt32
                            Next
                            'reserve pagenumber
                            tmpDICitm0 = tmpFsDics.ReadUInt32()
                            ' Dictionary.Add throws on a duplicate key, which ends the task as
                            ' faulted.
                            tmpDIC.Add(tmpKey, tmpDICitm0)
                        Next
                    End Using

                    If InRAMok Then 'we can read *_H to RAM
                        Using fs As New System.IO.BinaryReader(System.IO.File.Open(MAPSfilenameH_i, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
                            Dim tmpPAGcapacity As Integer
                            ' Pages are read back to back from the start of the H file, so list
                            ' position j is the j-th page written by SaveDo. PageLoad_* also
                            ' reports each page's capacity by reference, and the largest is kept.
                            For j = 0 To tmpDICcount - 1
                                Select Case oDDv.typ
                                    Case BEng.DDvType.ntyp_S
                                        Vals_S.Add(PageLoad_S(oDDv, fs, tmpPAGcapacity))
                                    Case BEng.DDvType.ntyp_D1, BEng.DDvType.ntyp_D2
                                        Vals_D.Add(PageLoad_D(oDDv, fs, tmpPAGcapacity))
                                    Case BEng.DDvType.ntyp_I
                                        Vals_I.Add(PageLoad_I(oDDv, fs, tmpPAGcapacity))
                                    Case BEng.DDvType.ntyp_T1
                                        Vals_T1.Add(PageLoad_T1(oDDv, fs, tmpPAGcapacity))
                                    Case BEng.DDvType.ntyp_G
                                        Vals_G.Add(PageLoad_G(oDDv, fs, tmpPAGcapacity))
                                End Select
                                tmpMax = Math.Max(tmpMax, tmpPAGcapacity)
                            Next
                        End Using
                    End If

                    ' The dictionary and list are stored only after the files are fully read, so
                    ' an early exit or exception leaves the slot as it was.
                    oDDv.BAR5TEN.tenDICS(iMap0) = tmpDIC

                    Select Case oDDv.typ
                        Case DDvType.ntyp_S
                            oDDv.BAR5TEN.tenHBMP_S(iMap0) = Vals_S
                        Case DDvType.ntyp_D1, DDvType.ntyp_D2
                            oDDv.BAR5TEN.tenHBMP_D(iMap0) = Vals_D
                        Case DDvType.ntyp_I
                            oDDv.BAR5TEN.tenHBMP_I(iMap0) = Vals_I
                        Case DDvType.ntyp_T1
                            oDDv.BAR5TEN.tenHBMP_T1(iMap0) = Vals_T1
                        Case DDvType.ntyp_G
                            oDDv.BAR5TEN.tenHBMP_G(iMap0) = Vals_G
                    End Select

                    ' Capacities only grow: a stored 64 with pages up to 48 stays 64. When InRAMok
                    ' is False, tmpMax is 0 and both stay unchanged.
                    oDDv.BAR5TEN.tmpPAGcapacity = Math.Max(oDDv.BAR5TEN.tmpPAGcapacity, tmpMax)
                    oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk = Math.Max(oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk, tmpMax)

                End If
            End If

            ' Each variance mode uses the D and H file names with VarianceFileIdentifier appended,
            ' and loads only if that mode's dictionary is missing or empty.
            If oDDv.tenVarianceList.Count > 0 Then
                For Each tmpVM As BoardSharedStructures.VarianceModeEnum In oDDv.tenVarianceList
                    If Z_Users.FileExists(MAPSfilenameD_i & VarianceFileIdentifier(tmpVM)) Then
                        If IsNothing(oDDv.BAR5TEN.tenDICS_VAR(iMap0)(tmpVM)) OrElse oDDv.BAR5TEN.tenDICS_VAR(iMap0)(tmpVM).Count = 0 Then
                            LoadDoVar(tmpVM)
                        End If
                    End If
                Next tmpVM
            End If

        End Sub


        ''' <summary>
        ''' Reads the same layout as LoadDo, except that the D file has no page offsets between the
        ''' count and the keys, matching what SaveDo writes for variance files, and the H file is
        ''' always read into RAM. Only S and D1/D2 typs get a page list; other typs still store the
        ''' dictionary. The results replace this mode's entries, and the page capacity fields are
        ''' not updated.
        ''' </summary>
        Private Sub LoadDoVar(ByVal VarMode As BoardSharedStructures.VarianceModeEnum)
            'property must already be assigned before start of this task
            Dim tmpNrd_H As Int16 = oDDv.Dims.nrd_H - 1

            'loads out from disk to RAM
            Dim tmpDICcount As Int32
            Dim tmpDICitm0 As UInt32 = 0 'was break idx =-1
            Dim tmpDIC As Dictionary(Of UInt32(), UInt32)

            Dim Vals_S As List(Of Z_Test.BAR5TENpageTypeS)
            Dim Vals_D As List(Of Z_Test.BAR5TENpageTypeD)

            Dim tmpMax As Int32

            tmpMax = 0

            Using tmpFsDics As New System.IO.BinaryReader(System.IO.File.Open(MAPSfilenameD_i & VarianceFileIdentifier(VarMode), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
                If tmpFsDics.ReadChar() <> "A"c Then
                    'corrupt file or not clean-version file
                    Exit Sub
                End If
                tmpDICcount = tmpFsDics.ReadInt32()

                Select Case oDDv.EngineBit
                    Case BoardSharedStructures.EngineBit.JR1
                        tmpDIC = New Dictionary(Of UInt32(), UInt32)(tmpDICcount, tmpDICeqJ1)
                    Case BoardSharedStructures.EngineBit.JR2
                        tmpDIC = New Dictionary(Of UInt32(), UInt32)(tmpDICcount, tmpDICeqJ2)
                    Case BoardSharedStructures.EngineBit.JR3
                        tmpDIC = New Dictionary(Of UInt32(), UInt32)(tmpDICcount, tmpDICeqJ3)
                    Case BoardSharedStructures.EngineBit.JR4
                        tmpDIC = New Dictionary(Of UInt32(), UInt32)(tmpDICcount, tmpDICeqJ4)
                End Select

                Select Case oDDv.typ
                    Case BEng.DDvType.ntyp_S
                        Vals_S = New List(Of Z_Test.BAR5TENpageTypeS)(tmpDICcount)
                    Case BEng.DDvType.ntyp_D1, BEng.DDvType.ntyp_D2
                        Vals_D = New List(Of Z_Test.BAR5TENpageTypeD)(tmpDICcount)
                End Select

                ' Keys follow the count directly and use the same column rule as LoadDo.
                For i = 0 To tmpDICcount - 1
                    Dim tmpKey(Math.Max(0, tmpNrd_H)) As UInt32
                    For n = 0 To Math.Max(0, tmpNrd_H)
                        tmpKey(n) = tmpFsDics.ReadUInt32
                    Next
                    'reserve pagenumber
                    tmpDICitm0 = tmpFsDics.ReadUInt32()
                    tmpDIC.Add(tmpKey, tmpDICitm0)
                Next
            End Using

            'load all pages into RAM
            Using fs As New System.IO.BinaryReader(System.IO.File.Open(MAPSfilenameH_i & VarianceFileIdentifier(VarMode), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
                Dim tmpPAGcapacity As Integer
                For j = 0 To tmpDICcount - 1
                    Select Case oDDv.typ
                        Case BEng.DDvType.ntyp_S
                            Vals_S.Add(PageLoad_S(oDDv, fs, tmpPAGcapacity))
                        Case BEng.DDvType.ntyp_D1, BEng.DDvType.ntyp_D2
                            Vals_D.Add(PageLoad_D(oDDv, fs, tmpPAGcapacity))
                    End Select
                    tmpMax = Math.Max(tmpMax, tmpPAGcapacity)
                Next
            End Using

            ' Indexes into the per-mode collection for iMap0, so that collection must already
            ' exist.
            oDDv.BAR5TEN.tenDICS_VAR(iMap0)(VarMode) = tmpDIC

            Select Case oDDv.typ
                Case DDvType.ntyp_S
                    oDDv.BAR5TEN.tenHBMP_S_VAR(iMap0)(VarMode) = Vals_S
                Case DDvType.ntyp_D1, DDvType.ntyp_D2
                    oDDv.BAR5TEN.tenHBMP_D_VAR(iMap0)(VarMode) = Vals_D
            End Select
        End Sub

        ''' <summary>
        ''' Runs SaveDo on the thread pool; exceptions surface through the returned task.
        ''' </summary>
        Public Function Save() As Threading.Tasks.Task
            Return Threading.Tasks.Task.Factory.StartNew(
                Sub()
                    SaveDo()
                End Sub)
        End Function
        ''' <summary>
        ''' Writes the main map only when its dictionary is non-empty, then each variance mode with
        ''' a non-empty dictionary, so empty maps leave their existing files as they are. The main H
        ''' file is rewritten only when oDDv.InRAMok is set. Otherwise the D file is written with
        ''' whatever offsets DskPagPos already holds, such as those read by LoadDo.
        ''' </summary>
        Private Sub SaveDo()
            Dim tmpNrd_H As Int16 = oDDv.Dims.nrd_H - 1

            'stores RAM to disk
            Dim Vals_S As List(Of Z_Test.BAR5TENpageTypeS)
            Dim Vals_D As List(Of Z_Test.BAR5TENpageTypeD)
            Dim Vals_I As List(Of Z_Test.BAR5TENpageTypeI)
            Dim Vals_T1 As List(Of Z_Test.BAR5TENpageTypeT1)
            Dim Vals_G As List(Of Z_Test.BAR5TENpageTypeG)
            Dim tmpDIC As Dictionary(Of UInt32(), UInt32)
            tmpDIC = oDDv.BAR5TEN.tenDICS(iMap0)

            If Not IsNothing(tmpDIC) AndAlso tmpDIC.Count <> 0 Then

                Select Case oDDv.typ
                    Case DDvType.ntyp_S
                        Vals_S = oDDv.BAR5TEN.tenHBMP_S(iMap0)
                    Case DDvType.ntyp_D1, DDvType.ntyp_D2 'same for both
                        Vals_D = oDDv.BAR5TEN.tenHBMP_D(iMap0)
                    Case DDvType.ntyp_I
                        Vals_I = oDDv.BAR5TEN.tenHBMP_I(iMap0)
                    Case DDvType.ntyp_T1
                        Vals_T1 = oDDv.BAR5TEN.tenHBMP_T1(iMap0)
                    Case DDvType.ntyp_G
                        Vals_G = oDDv.BAR5TEN.tenHBMP_G(iMap0)
                End Select

                ' Rebuilds DskPagPos from scratch: each page's offset is the stream position just
                ' before PageSave_* writes it, counting from 0 in list order.
                If oDDv.InRAMok Then

                    'idx=-1; figure out start of page by sequentially reading in the _H file
                    DskPagPos = New Dictionary(Of Integer, Long)

                    'v.0.8.0
                    Dim i As Int32 = -1
                    ' FileMode.Create truncates any existing H file, and the D file is written
                    ' only after this block completes.
                    Using sw As New System.IO.BinaryWriter(System.IO.File.Open(MAPSfilenameH_i, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite))
                        Try
                            Select Case oDDv.typ
                                Case DDvType.ntyp_S
                                    ' Example: pages of 100 and 80 bytes give offsets 0 and 100,
                                    ' and the sentinel after the loop adds 180, so DskPagPos holds
                                    ' one more entry than there are pages. LoadDo reads exactly
                                    ' count + 1 offsets, which relies on the page list count
                                    ' equalling the dictionary count.
                                    For Each Val As Z_Test.BAR5TENpageTypeS In Vals_S
                                        'store the start of page idx
                                        i += 1
                                        DskPagPos(i) = sw.BaseStream.Position
                                        PageSave_S(oDDv, sw, Val)
                                    Next
                                Case DDvType.ntyp_D1, DDvType.ntyp_D2
                                    For Each Val As Z_Test.BAR5TENpageTypeD In Vals_D
                                        'store the start of page idx
                                        i += 1
                                        DskPagPos(i) = sw.BaseStream.Position
                                        PageSave_D(oDDv, sw, Val)
                                    Next
                                Case DDvType.ntyp_I
                                    For Each Val As Z_Test.BAR5TENpageTypeI In Vals_I
                                        'store the start of page idx
                                        i += 1
                                        DskPagPos(i) = sw.BaseStream.Position
                                        PageSave_I(oDDv, sw, Val)
                                    Next
                                Case DDvType.ntyp_T1
                                    For Each Val As Z_Test.BAR5TENpageTypeT1 In Vals_T1
                                        'store the start of page idx
                                        i += 1
                                        DskPagPos(i) = sw.BaseStream.Position
                                        PageSave_T1(oDDv, sw, Val)
                                    Next
                                Case DDvType.ntyp_G
                                    For Each Val As Z_Test.BAR5TENpageTypeG In Vals_G
                                        'store the start of page idx
                                        i += 1
                                        DskPagPos(i) = sw.BaseStream.Position
                                        PageSave_G(oDDv, sw, Val)
                                    Next
                            End Select
                            'add sentinel page to keep track on the size of all pages in file in bytes
                            DskPagPos(i + 1) = sw.BaseStream.Position 'this one might stay not in sync with the count(DskPagPos)=n

                        Finally
                            sw.Close()
                        End Try
                    End Using
                End If

                ' The D file layout is the marker char, the Int32 entry count, every DskPagPos
                ' offset as Int64 from key 0 upward, then for each key its UInt32 columns followed
                ' by its UInt32 page number. LoadDo reads the same fields in this order.
                Using sw As New System.IO.BinaryWriter(System.IO.File.Open(MAPSfilenameD_i, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite))
                    Try
                        sw.Write("A"c)
                        sw.Write(tmpDIC.Count)

                        For i As UInt32 = 0 To DskPagPos.Count - 1
                            sw.Write(DskPagPos(i))
                        Next

                        ' Keys are written in dictionary enumeration order; the page number stored
                        ' with each key, not its position in the file, ties it to a page.
                        For Each tmpDICkey In tmpDIC.Keys
                            'number of columns
                            For n As UInt16 = 0 To Math.Max(0, tmpNrd_H)
                                ' Writes as many columns as LoadDo expects per key; a key array
                                ' shorter than that throws IndexOutOfRangeException.
                                sw.Write(tmpDICkey(n))
                            Next

                            'index (safe as Int32)
                            sw.Write(tmpDIC.Item(tmpDICkey))
                        Next

                    Finally
                        sw.Close()
                    End Try
                End Using
            End If

            ' Variance maps use a local DskPagPos that shadows the field, so the main map's
            ' offsets stay as they are. The variance D file carries no offset block, matching what
            ' LoadDoVar reads.
            If oDDv.tenVarianceList.Count <> 0 Then

                For Each tmpVM As BoardSharedStructures.VarianceModeEnum In oDDv.tenVarianceList
                    tmpDIC = oDDv.BAR5TEN.tenDICS_VAR(iMap0)(tmpVM)

                    If Not IsNothing(tmpDIC) AndAlso tmpDIC.Count <> 0 Then

                        Select Case oDDv.typ
                            Case DDvType.ntyp_S
                                Vals_S = oDDv.BAR5TEN.tenHBMP_S_VAR(iMap0)(tmpVM)
                            Case DDvType.ntyp_D1, DDvType.ntyp_D2 'same for both
                                Vals_D = oDDv.BAR5TEN.tenHBMP_D_VAR(iMap0)(tmpVM)
                        End Select

                        'idx=-1; figure our start of page by sequentially reading in the _H file
                        Dim DskPagPos As New Dictionary(Of Integer, Long)

                        'v.0.8.9
                        Dim i As Int32 = -1
                        ' Unlike the main map, the variance H file is rewritten regardless of
                        ' InRAMok. Only S and D1/D2 pages are written, so for other typs the file
                        ' is created empty.
                        Using sw As New System.IO.BinaryWriter(System.IO.File.Open(MAPSfilenameH_i & VarianceFileIdentifier(tmpVM), IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.ReadWrite))
                            Try
                                Select Case oDDv.typ
                                    Case DDvType.ntyp_S
                                        For Each Val As Z_Test.BAR5TENpageTypeS In Vals_S
                                            'store the start of page idx
                                            i += 1
                                            DskPagPos(i) = sw.BaseStream.Position
                                            PageSave_S(oDDv, sw, Val)
                                        Next
                                    Case DDvType.ntyp_D1, DDvType.ntyp_D2
                                        For Each Val As Z_Test.BAR5TENpageTypeD In Vals_D
                                            'store the start of page idx
                                            i += 1
                                            DskPagPos(i) = sw.BaseStream.Position
                                            PageSave_D(oDDv, sw, Val)
                                        Next
                                End Select
                                'add sentinel page to keep track on the size of all pages in file in bytes
                                DskPagPos(i + 1) = sw.BaseStream.Position

                            Finally
                                sw.Close()
                            End Try
                        End Using

                        ' Writes the marker, the count and then the key records directly, the
                        ' layout LoadDoVar reads.
                        Using sw As New System.IO.BinaryWriter(System.IO.File.Open(MAPSfilenameD_i & VarianceFileIdentifier(tmpVM), IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.ReadWrite))
                            Try
                                sw.Write("A"c)
                                sw.Write(tmpDIC.Count)

                                For Each tmpDICkey In tmpDIC.Keys
                                    'number of columns
                                    For n As UInt16 = 0 To Math.Max(0, tmpNrd_H)
                                        sw.Write(tmpDICkey(n))
                                    Next

                                    'index (safe as Int32)
                                    sw.Write(tmpDIC.Item(tmpDICkey))
                                Next

                            Finally
                                sw.Close()
                            End Try
                        End Using

                    End If
                Next tmpVM
            End If

            'minimallic DB disk files are finished at this
        End Sub

        ''' <summary>
        ''' Resets one variance mode: if the mode is configured and its dictionary has entries, it
        ''' clears the dictionary and, for S or D typs, its page list, then deletes both variance
        ''' files. When the dictionary is already empty, nothing is cleared and the files on disk
        ''' are kept. Unlike Load and Save, this runs on the caller's thread.
        ''' </summary>
        Public Sub VarZeratorDo(ByVal VarMode As BoardSharedStructures.VarianceModeEnum)
            If oDDv.tenVarianceList.Contains(VarMode) Then
                If Not IsNothing(oDDv.BAR5TEN.tenDICS_VAR(iMap0)(VarMode)) AndAlso oDDv.BAR5TEN.tenDICS_VAR(iMap0)(VarMode).Count <> 0 Then
                    'zeroe/blank variance databases
                    oDDv.BAR5TEN.tenDICS_VAR(iMap0)(VarMode).Clear()

                    Select Case oDDv.typ
                        Case DDvType.ntyp_S
                            oDDv.BAR5TEN.tenHBMP_S_VAR(iMap0)(VarMode).Clear()
                        Case DDvType.ntyp_D1, DDvType.ntyp_D2
                            oDDv.BAR5TEN.tenHBMP_D_VAR(iMap0)(VarMode).Clear()
                    End Select

                    Z_Users.FileKill(MAPSfilenameD_i & VarianceFileIdentifier(VarMode))
                    Z_Users.FileKill(MAPSfilenameH_i & VarianceFileIdentifier(VarMode))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Starts AlignDo on the thread pool with the arguments passed through unchanged and
        ''' returns its task, through which exceptions surface.
        ''' </summary>
        Public Function Align(ByVal HDDv As List(Of DDvType), ByVal oDDvJ00 As DDvType, ByVal ForceAllPages As Boolean, ByVal PagesToAlign As Concurrent.ConcurrentDictionary(Of UInt64, Byte)) As Threading.Tasks.Task
            Return Threading.Tasks.Task.Factory.StartNew(
               Sub()
                   AlignDo(HDDv, oDDvJ00, ForceAllPages, PagesToAlign)
               End Sub)
        End Function

    End Class

#End Region

End Module
