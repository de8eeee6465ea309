' Reads and writes single pages of each map's data, either from in-memory page lists or straight
' from the map's page file on disk, depending on oDDv.InRAMok. Load sets that mode and fills the
' maps with one task per map, and Save writes them back the same way. InitializeVariancesTMP
' builds an empty per-map, per-variance dictionary set. The PageGet_* methods fetch one page by
' map index and page number. PageSet_S and PageSet_D store one back, either into the list or into
' the page's byte slot in the file, keeping the DskPagPos offset table in step, while
' PageSet_S_VAR keeps per-variance pages in memory.
Imports System.Runtime.CompilerServices
Imports System.Threading.Tasks

Imports BoardSharedStructures
Imports BoardSharedStructures.FLD_TYPE_ENUM

Imports BoardAdapters.DataModel
Imports BoardAdapters.DataModel.DBadapter
Imports BoardAdapters.DataModel.cmpADP
Imports BoardAdapters.cmpXMLADP
Imports BoardAdapters.DataModel.DEVadapter
Imports System
Imports Microsoft.VisualBasic
Imports System.IO

Imports Z_Test
Imports Z_TestUtils

Partial Public Module TYPES_DB
  Partial Public NotInheritable Class BAR5TENtype


    ''' <summary>
    ''' Allocates one slot per map (indexes 0 to MAPSnr0, so MAPSnr0 = 2 gives three slots) and, in
    ''' each slot, one empty dictionary per mode in tenVarianceList. typ 1 builds BAR5TENpageTypeS
    ''' dictionaries, typ 2 and 4 build BAR5TENpageTypeD ones, and any other typ leaves both arrays
    ''' untouched. The key comparer is picked by Dims.nrd_J and built with Dims.nrd, so UInt32()
    ''' keys are matched by that comparer rather than by array reference.
    ''' </summary>
    Public Sub InitializeVariancesTMP()
      With oDDv
        Select Case .typ
          Case 1
            .BAR5TEN.tenDICS_VAR_TMP_S = New Dictionary(Of VarianceModeEnum, Dictionary(Of UInt32(), BAR5TENpageTypeS))(MAPSnr0) {}
            For iMap0 As Int16 = 0 To Me.MAPSnr0
              .BAR5TEN.tenDICS_VAR_TMP_S(iMap0) = New Dictionary(Of VarianceModeEnum, Dictionary(Of UInt32(), BAR5TENpageTypeS))
              ' An nrd_J outside 1 to 4 leaves this map's mode dictionary with no entries at all.
              Select Case .Dims.nrd_J
                Case 1
                  For Each VarianceMode As VarianceModeEnum In .tenVarianceList
                    .BAR5TEN.tenDICS_VAR_TMP_S(iMap0).Add(VarianceMode, New Dictionary(Of UInt32(), BAR5TENpageTypeS)(New BoxEqualityComparerJ1(.Dims.nrd)))
                  Next VarianceMode
                Case 2
                  For Each VarianceMode As VarianceModeEnum In .tenVarianceList
                    .BAR5TEN.tenDICS_VAR_TMP_S(iMap0).Add(VarianceMode, New Dictionary(Of UInt32(), BAR5TENpageTypeS)(New BoxEqualityComparerJ2(.Dims.nrd)))
                  Next VarianceMode
                Case 3
                  For Each VarianceMode As VarianceModeEnum In .tenVarianceList
                    .BAR5TEN.tenDICS_VAR_TMP_S(iMap0).Add(VarianceMode, New Dictionary(Of UInt32(), BAR5TENpageTypeS)(New BoxEqualityComparerJ3(.Dims.nrd)))
                  Next VarianceMode
                Case 4
                  For Each VarianceMode As VarianceModeEnum In .tenVarianceList
                    .BAR5TEN.tenDICS_VAR_TMP_S(iMap0).Add(VarianceMode, New Dictionary(Of UInt32(), BAR5TENpageTypeS)(New BoxEqualityComparerJ4(.Dims.nrd)))
                  Next VarianceMode
              End Select
            Next
          Case 2, 4
            .BAR5TEN.tenDICS_VAR_TMP_D = New Dictionary(Of VarianceModeEnum, Dictionary(Of UInt32(), BAR5TENpageTypeD))(MAPSnr0) {}
            For iMap0 As Int16 = 0 To Me.MAPSnr0
              .BAR5TEN.tenDICS_VAR_TMP_D(iMap0) = New Dictionary(Of VarianceModeEnum, Dictionary(Of UInt32(), BAR5TENpageTypeD))
              Select Case .Dims.nrd_J
                Case 1
                  For Each VarianceMode As VarianceModeEnum In .tenVarianceList
                    .BAR5TEN.tenDICS_VAR_TMP_D(iMap0).Add(VarianceMode, New Dictionary(Of UInt32(), BAR5TENpageTypeD)(New BoxEqualityComparerJ1(.Dims.nrd)))
                  Next VarianceMode
                Case 2
                  For Each VarianceMode As VarianceModeEnum In .tenVarianceList
                    .BAR5TEN.tenDICS_VAR_TMP_D(iMap0).Add(VarianceMode, New Dictionary(Of UInt32(), BAR5TENpageTypeD)(New BoxEqualityComparerJ2(.Dims.nrd)))
                  Next VarianceMode
                Case 3
                  For Each VarianceMode As VarianceModeEnum In .tenVarianceList
                    .BAR5TEN.tenDICS_VAR_TMP_D(iMap0).Add(VarianceMode, New Dictionary(Of UInt32(), BAR5TENpageTypeD)(New BoxEqualityComparerJ3(.Dims.nrd)))
                  Next VarianceMode
                Case 4
                  For Each VarianceMode As VarianceModeEnum In .tenVarianceList
                    .BAR5TEN.tenDICS_VAR_TMP_D(iMap0).Add(VarianceMode, New Dictionary(Of UInt32(), BAR5TENpageTypeD)(New BoxEqualityComparerJ4(.Dims.nrd)))
                  Next VarianceMode
              End Select
            Next
        End Select
      End With
    End Sub

    ''' <summary>
    ''' Mode 0 selects the map's base key-to-page-index dictionary; any other mode selects the
    ''' dictionary kept for that mode in tenDICS_VAR.
    ''' </summary>
    Public Function tenDICS_ASK(ByVal iMap0 As Int16,
                       Optional ByVal VarianceMode As VarianceModeEnum = 0) As Dictionary(Of UInt32(), UInt32)
      Dim ret As Dictionary(Of UInt32(), UInt32)

      Select Case VarianceMode
        Case 0
          ret = Me.tenDICS(iMap0)
        Case Else
          ret = Me.tenDICS_VAR(iMap0)(VarianceMode)
      End Select

      Return ret
    End Function

    ''' <summary>
    ''' Same selection as tenDICS_ASK, returning the page list that PageGet_S indexes by page number
    ''' when data is in RAM.
    ''' </summary>
    Public Function tenHBMP_S_ASK(ByVal iMap0 As Int16,
                       Optional ByVal VarianceMode As VarianceModeEnum = 0) As List(Of BAR5TENpageTypeS)
      Dim ret As List(Of BAR5TENpageTypeS)

      Select Case VarianceMode
        Case 0
          ret = Me.tenHBMP_S(iMap0)
        Case Else
          ret = Me.tenHBMP_S_VAR(iMap0)(VarianceMode)
      End Select

      Return ret
    End Function


    ''' <summary>
    ''' D-page counterpart of tenHBMP_S_ASK, used by PageGet_D.
    ''' </summary>
    Public Function tenHBMP_D_ASK(ByVal iMap0 As Int16,
                       Optional ByVal VarianceMode As VarianceModeEnum = 0) As List(Of BAR5TENpageTypeD)
      Dim ret As List(Of BAR5TENpageTypeD)

      Select Case VarianceMode
        Case 0
          ret = Me.tenHBMP_D(iMap0)
        Case Else
          ret = Me.tenHBMP_D_VAR(iMap0)(VarianceMode)
      End Select

      Return ret
    End Function

    ''' <summary>
    ''' newInRAM starts True when InRAM is set and otherwise takes ForceInRAM. It is then forced
    ''' False when the server InMemory setting is off and ForceInRAM is not set: e.g. InRAM = True,
    ''' InMemory = False, ForceInRAM = False gives False.
    ''' </summary>
    Public Sub Load(ByVal ForceInRAM As Boolean)
      With Me.oDDv
        Dim newInRAM As Boolean = If(.InRAM, True, ForceInRAM)
        If Not ServerSettings.Default.InMemory AndAlso Not ForceInRAM Then newInRAM = False

        ' A request for disk mode never downgrades data already held in RAM; the method returns
        ' leaving everything as it is.
        If newInRAM = False AndAlso .InRAMok = True Then Return

        Dim LoadOnDemand As Boolean = DB10params.CubesOnDemand.Unloading And Not .InRAM

        ' Work is done only on a first load or when the RAM/disk mode has to change.
        If Not .BAR5Loaded OrElse Not newInRAM = .InRAMok Then
          ' A mode change on loaded data discards the current BAR5TEN and builds a fresh one,
          ' running InitializeVariances only for ver 1, non-virtual data with Dims.nrd above 1 and
          ' at least one variance mode. It then clears BAR5Loaded and recurses into the new
          ' instance's Load, which takes the first-load path below.
          If .BAR5Loaded = True Then
            .BAR5TEN = New BAR5TENtype(Me.oDDv)
            .BAR5TEN.InitializePhase1()
            If .ver = 1 AndAlso Not .IsVirtual AndAlso .Dims.nrd > 1 AndAlso .tenVarianceList.Count > 0 Then .BAR5TEN.InitializeVariances()
            .BAR5Loaded = False
            .BAR5TEN.Load(ForceInRAM)
            Exit Sub
          End If


          ' InRAMok must be set before the map tasks start, because each task receives its value
          ' and every PageGet/PageSet call branches on it.
          .InRAMok = newInRAM
          .BookingNeeded = False

          ' Empty data returns with InRAMok set but BAR5Loaded still False, so the next call
          ' enters this block again.
          If Me.oDDv.IsEmpty(True) = True Then Exit Sub

          ' One task per map. With ThreadsOneByOne each task is awaited as soon as it starts;
          ' otherwise WaitAll joins them. A failing task surfaces through Wait or WaitAll and
          ' leaves BAR5Loaded False.
          Dim tLOD(.oDtb.MAPSnr0) As Task

          For iMap0 As Int16 = 0 To .oDtb.MAPSnr0
            tLOD(iMap0) = MAPSlist(iMap0).Load(.InRAMok)
            If ThreadsOneByOne Then tLOD(iMap0).Wait()
          Next iMap0
          If Not ThreadsOneByOne Then Task.WaitAll(tLOD)


          .BAR5Loaded = True

          If IsMyComputer Then tenTotalHBMP = oDDv.BAR5TEN.GetTotalHBMP()
        End If
      End With
    End Sub

    ''' <summary>
    ''' Starts one save task per map. In ThreadsOneByOne mode each task is awaited before the next
    ''' one starts. Otherwise the tasks are joined only when WaitForJoin or IsMyComputer is true; in
    ''' any other case the method returns while the saves may still be running.
    ''' </summary>
    Public Sub Save(WaitForJoin As Boolean)
      ' Save dei Files
      Dim tSAV(oDDv.oDtb.MAPSnr0) As Task

      For iMap0 As Int16 = 0 To oDDv.oDtb.MAPSnr0
        tSAV(iMap0) = MAPSlist(iMap0).Save()
        If ThreadsOneByOne Then tSAV(iMap0).Wait()
      Next
      If WaitForJoin OrElse IsMyComputer Then
        If Not ThreadsOneByOne Then Task.WaitAll(tSAV)
      End If

    End Sub

    ''' <summary>
    ''' Reads page pagf of map iMap0, either from the in-memory list for the mode or from the map's
    ''' file at byte offset DskPagPos(pagf). A non-zero VarianceMode counts as True in the If test
    ''' and appends the first character of the mode's enum name to the file name, so each mode reads
    ''' its own file.
    ''' </summary>
    Public Function PageGet_S(ByVal iMap0 As Int16, ByVal pagf As UInt32,
                        Optional ByVal VarianceMode As VarianceModeEnum = 0) As BAR5TENpageTypeS
      With Me.oDDv
        If .InRAMok Then
          Return Me.tenHBMP_S_ASK(iMap0, VarianceMode)(pagf)
        Else
          Dim fn As String = MAPSlist(iMap0).MAPSfilenameH_i
          If VarianceMode Then fn &= VarianceMode.ToString.Substring(0, 1)
          ' FileShare.ReadWrite lets this read open the file while other readers or the PageSet
          ' writers also hold it open.
          Using brZ As New BinaryReader(File.Open(fn, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            brZ.BaseStream.Position = MAPSlist(iMap0).DskPagPos(pagf)
            Dim i As Int32
            Return PageLoad_S(oDDv, brZ, i)
          End Using
        End If
      End With
    End Function

    ''' <summary>
    ''' Same path as PageGet_S for BAR5TENpageTypeD pages, deserialized with PageLoad_D.
    ''' </summary>
    Public Function PageGet_D(ByVal iMap0 As Int16, ByVal pagf As UInt32,
                        Optional ByVal VarianceMode As VarianceModeEnum = 0) As BAR5TENpageTypeD
      Dim fn As String

      With Me.oDDv
        If .InRAMok Then
          Return Me.tenHBMP_D_ASK(iMap0, VarianceMode)(pagf)
        Else
          fn = MAPSlist(iMap0).MAPSfilenameH_i
          If VarianceMode Then fn &= VarianceMode.ToString.Substring(0, 1)
          Using brZ As New BinaryReader(File.Open(fn, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            brZ.BaseStream.Position = MAPSlist(iMap0).DskPagPos(pagf)
            Dim i As Int32
            Return PageLoad_D(oDDv, brZ, i)
          End Using
        End If
      End With
    End Function

    Public Function PageGet_I(ByVal iMap0 As Int16, ByVal pagf As UInt32) As BAR5TENpageTypeI
      With Me.oDDv
        If .InRAMok Then
          Return tenHBMP_I(iMap0)(pagf)
        Else
          Using brZ As New BinaryReader(File.Open(MAPSlist(iMap0).MAPSfilenameH_i, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            brZ.BaseStream.Position = MAPSlist(iMap0).DskPagPos(pagf)
            Dim i As Int32
            Return PageLoad_I(oDDv, brZ, i)
          End Using
        End If
      End With
    End Function

    ''' <summary>
    ''' Same list-or-file read as PageGet_I, for T1 pages through PageLoad_T1.
    ''' </summary>
    Public Function PageGet_T1(ByVal iMap0 As Int16, ByVal pagf As UInt32) As BAR5TENpageTypeT1
      With Me.oDDv
        If .InRAMok Then
          Return tenHBMP_T1(iMap0)(pagf)
        Else
          Using brZ As New BinaryReader(File.Open(MAPSlist(iMap0).MAPSfilenameH_i, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            brZ.BaseStream.Position = MAPSlist(iMap0).DskPagPos(pagf)
            Dim i As Int32
            Return PageLoad_T1(oDDv, brZ, i)
          End Using
        End If
      End With
    End Function

    ''' <summary>
    ''' Same list-or-file read as PageGet_I, for G pages through PageLoad_G.
    ''' </summary>
    Public Function PageGet_G(ByVal iMap0 As Int16, ByVal pagf As UInt32) As BAR5TENpageTypeG
      With Me.oDDv
        If .InRAMok Then
          Return tenHBMP_G(iMap0)(pagf)
        Else
          Using brZ As New BinaryReader(File.Open(MAPSlist(iMap0).MAPSfilenameH_i, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            brZ.BaseStream.Position = MAPSlist(iMap0).DskPagPos(pagf)
            Dim i As Int32
            Return PageLoad_G(oDDv, brZ, i)
          End Using
        End If
      End With
    End Function

    ''' <summary>
    ''' Returns True when the page was appended or the file was rebuilt, and False when an existing
    ''' page was replaced in place. In RAM, any pagf past the last index is appended at the end of
    ''' the list whatever its value, so callers pass the next free number; a lower pagf overwrites
    ''' that list entry.
    ''' </summary>
    Public Function PageSet_S(ByVal iMap0 As Int16, ByVal pagf As UInt32, ByVal hbmp As BAR5TENpageTypeS,
                           Optional ByVal SamePageSize As Boolean = False) As Boolean
      With Me.oDDv
        If .InRAMok Then
          Dim maxHBMPsnr As Int32

          maxHBMPsnr = .BAR5TEN.tenHBMP_S(iMap0).Count - 1
          ' With an empty list maxHBMPsnr is -1, so any pagf appends.
          If pagf > maxHBMPsnr Then
            .BAR5TEN.tenHBMP_S(iMap0).Add(hbmp)
            Return True
          Else
            .BAR5TEN.tenHBMP_S(iMap0)(pagf) = hbmp
          End If
          Return False
        Else
          Dim maxHBMPsnr As Int32

          Dim hbmpOLDsize, hbmpNEWsize As Int32

          ' DskPagPos holds one more entry than there are pages: page i spans DskPagPos(i) up to
          ' DskPagPos(i + 1), so Count - 2 is the last existing page. E.g. offsets 0, 40, 90
          ' describe pages 0 and 1, and a pagf of 2 is a new page.
          maxHBMPsnr = .BAR5TEN.MAPSlist(iMap0).DskPagPos.Count - 2
          ' Only chapters that hold at least one value add header bytes to the size estimate
          ' below.
          Dim nrCptr As Int32 = Enumerable.Count(hbmp.cptr, Function(c) c.Value.vals.Count > 0)
          If pagf > maxHBMPsnr Then
            ' A new page goes at the end of the file, and its start and end positions become the
            ' offsets for pagf and pagf + 1.
            Using bwZ As New BinaryWriter(File.Open(.MAPSfilenameH(iMap0), FileMode.Append, FileAccess.Write, FileShare.ReadWrite))

              .BAR5TEN.MAPSlist(iMap0).DskPagPos.Item(pagf) = bwZ.BaseStream.Position

              PageSave_S(oDDv, bwZ, hbmp)

              .BAR5TEN.MAPSlist(iMap0).DskPagPos.Item(pagf + 1) = bwZ.BaseStream.Position
            End Using

            Return True
          Else
            ' The old slot size comes from the offset table, e.g. 90 - 40 = 50 bytes for page 1.
            hbmpOLDsize = CInt(.BAR5TEN.MAPSlist(iMap0).DskPagPos.Item(pagf + 1) - .BAR5TEN.MAPSlist(iMap0).DskPagPos.Item(pagf))

            ' SamePageSize skips the estimate and always takes the in-place write.
            If SamePageSize Then
              hbmpNEWsize = hbmpOLDsize
            Else
              ' The estimated serialized size is (8 + h_FLD_NR_bytes) per non-empty chapter, plus
              ' 4, plus 4 bytes per value. E.g. h_FLD_NR_bytes = 2, 3 non-empty chapters and 10
              ' values give (8 + 2) * 3 + 4 + 40 = 74 bytes, which exceeds a 50-byte slot and
              ' forces a rebuild.
              hbmpNEWsize = 8 + .h_FLD_NR_bytes
              hbmpNEWsize *= nrCptr
              hbmpNEWsize += 4

              For Each kvp As KeyValuePair(Of Int32, BAR5TENchapterTypeS) In hbmp.cptr
                hbmpNEWsize += kvp.Value.vals.Count * 4
              Next
            End If

            ' A page that fits overwrites its slot and the offsets stay as they are, so any unused
            ' tail keeps its old bytes and still counts as part of the page.
            If hbmpNEWsize <= hbmpOLDsize Then
              Using bwZ As New BinaryWriter(File.Open(.MAPSfilenameH(iMap0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite))
                bwZ.BaseStream.Position = .BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf)
                PageSave_S(oDDv, bwZ, hbmp)
              End Using
              Return False
            End If


            ' Every later offset moves by this growth, which is positive here. It is correct only
            ' if hbmpNEWsize equals the number of bytes PageSave_S actually writes.
            Dim shiftEndOfFile As UInt64 = CULng(hbmpNEWsize - hbmpOLDsize)

            'Drop dello 'slot' della pagina - e shift di tutto ciò che va dopo
            Dim tmpPath As String = Path.Combine(.oDtb.pathDbNam, "Map" & iMap0.ToString("00000"), Path.GetRandomFileName())

            ' The file is rebuilt in a randomly named temporary file inside the map's own folder.
            ' Pages before pagf are copied as they are, then the new page is written, then the
            ' pages after the old slot are copied.
            Using fbrZ As New BinaryReader(File.Open(.MAPSfilenameH(iMap0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
              Using fbwZ As New BinaryWriter(File.Open(tmpPath, FileMode.Create, FileAccess.Write, FileShare.None))
                Dim iPag As Int32

                ' Reading starts at position 0 and runs sequentially, relying on pages lying back
                ' to back from the start of the file. For pagf = 0, pagf - 1 evaluates as a Long
                ' of -1, so this loop runs zero times.
                For iPag = 0 To CInt(pagf - 1)
                  Dim len As Int32 = CInt(.BAR5TEN.MAPSlist(iMap0).DskPagPos(iPag + 1) - .BAR5TEN.MAPSlist(iMap0).DskPagPos(iPag))
                  Dim buffer(len - 1) As Byte

                  fbrZ.Read(buffer, 0, len)
                  fbwZ.Write(buffer)
                Next

                PageSave_S(oDDv, fbwZ, hbmp)

                ' Seeking past the old slot drops the page's old bytes; the next loop copies pages
                ' pagf + 1 through the last one.
                fbrZ.BaseStream.Position = .BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf + 1)
                For iPag = CInt(pagf + 1) To CInt(.BAR5TEN.MAPSlist(iMap0).DskPagPos.Count - 2)
                  Dim len As Int32 = CInt(.BAR5TEN.MAPSlist(iMap0).DskPagPos(iPag + 1) - .BAR5TEN.MAPSlist(iMap0).DskPagPos(iPag))
                  Dim buffer(len - 1) As Byte

                  fbrZ.Read(buffer, 0, len)
                  fbwZ.Write(buffer)
                Next

                ' Offsets from pagf + 1 through the final end-of-file entry move by the growth;
                ' e.g. a growth of 74 - 50 = 24 turns 90 into 114. DskPagPos(pagf) keeps its value
                ' because the page still starts there.
                For iPag = CInt(pagf + 1) To CInt(.BAR5TEN.MAPSlist(iMap0).DskPagPos.Count - 1)
                  .BAR5TEN.MAPSlist(iMap0).DskPagPos(iPag) += shiftEndOfFile
                Next

              End Using
            End Using

            'Re-Name tmpPath to MAPSfilenameH(iMap0)
            FileKill(.MAPSfilenameH(iMap0))
            ' File.Move does not replace an existing file, so the original is deleted first. Both
            ' streams are already closed by their Using blocks.
            File.Move(tmpPath, .MAPSfilenameH(iMap0))
          End If
          Return True
        End If
      End With
    End Function


    ''' <summary>
    ''' Works only in RAM with a non-empty variance list and a non-Nothing arr3, and returns False
    ''' in every case. For each mode, if arr3 is a base-dictionary key, the difference between
    ''' hbmpOLD and hbmpNEW is merged into the mode's existing entry or added as a new one. If arr3
    ''' is only in the mode's dictionary, that entry receives VarGetClone_hbmp_S of hbmpNEW; if it
    ''' is in neither, that result is added.
    ''' </summary>
    Public Function PageSet_S_VAR(ByVal iMap0 As Int16, ByVal hbmpOLD As BAR5TENpageTypeS, ByVal hbmpNEW As BAR5TENpageTypeS,
                           ByVal arr3() As UInt32) As Boolean
      With Me.oDDv
        If Not .InRAMok Then Return False

        If Not .tenVarianceList.Count > 0 OrElse IsNothing(arr3) Then Return False

        For Each VarianceMode As VarianceModeEnum In .tenVarianceList
          ' The base-dictionary test does not depend on the mode, so only the mode's own
          ' dictionary decides between merging and adding.
          Dim hasRTVchanged As Boolean = .BAR5TEN.tenDICS(iMap0).ContainsKey(arr3)
          Dim deltaHasRTVchanged As Boolean = .BAR5TEN.tenDICS_VAR(iMap0)(VarianceMode).ContainsKey(arr3)

          If hasRTVchanged Then
            Dim hbmpDELTA As BAR5TENpageTypeS = .BAR5TEN.MAPSlist(iMap0).VarGetDelta_hbmp_S(hbmpOLD, hbmpNEW)
            If deltaHasRTVchanged Then
              Dim idxDelta As Int32 = .BAR5TEN.tenDICS_VAR(iMap0)(VarianceMode)(arr3)
              Dim hbmpPREVIOUS As BAR5TENpageTypeS = .BAR5TEN.tenHBMP_S_VAR(iMap0)(VarianceMode)(idxDelta)
              Dim hbmpMerged As BAR5TENpageTypeS = .BAR5TEN.MAPSlist(iMap0).VarGetMerge_hbmp_S(hbmpPREVIOUS, hbmpDELTA)
              .BAR5TEN.tenHBMP_S_VAR(iMap0)(VarianceMode)(idxDelta) = hbmpMerged
            Else
              ' A new key gets the dictionary's current Count as its index, and its page is
              ' appended in the same step. This keeps every index pointing at its list element:
              ' with 3 entries, the new key maps to 3, the fourth element.
              Dim maxHBMPsnrDELTA As UInt32 = CUInt(.BAR5TEN.tenDICS_VAR(iMap0)(VarianceMode).Count)
              .BAR5TEN.tenDICS_VAR(iMap0)(VarianceMode).Add(arr3, maxHBMPsnrDELTA)
              .BAR5TEN.tenHBMP_S_VAR(iMap0)(VarianceMode).Add(hbmpDELTA)
            End If
          ElseIf deltaHasRTVchanged Then
            .BAR5TEN.tenHBMP_S_VAR(iMap0)(VarianceMode)(CInt(.BAR5TEN.tenDICS_VAR(iMap0)(VarianceMode)(arr3))) = .BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_S(hbmpNEW)
          Else
            ' Same Count-as-index append as above, keeping dictionary size and list length equal.
            Dim maxHBMPsnrDELTA As UInt32 = CUInt(.BAR5TEN.tenDICS_VAR(iMap0)(VarianceMode).Count)
            .BAR5TEN.tenDICS_VAR(iMap0)(VarianceMode).Add(arr3, maxHBMPsnrDELTA)
            .BAR5TEN.tenHBMP_S_VAR(iMap0)(VarianceMode).Add(.BAR5TEN.MAPSlist(iMap0).VarGetClone_hbmp_S(hbmpNEW))
          End If
        Next

        Return False
      End With
    End Function


    ''' <summary>
    ''' Mirrors PageSet_S for BAR5TENpageTypeD pages, with the same return values, offset table
    ''' rules and rebuild path; only the size estimate differs.
    ''' </summary>
    Public Function PageSet_D(ByVal iMap0 As Int16, ByVal pagf As UInt32, ByVal hbmp As BAR5TENpageTypeD,
                           Optional ByVal SamePageSize As Boolean = False) As Boolean
      With Me.oDDv
        If .InRAMok Then
          Dim maxHBMPsnr As Int32
          maxHBMPsnr = .BAR5TEN.tenHBMP_D(iMap0).Count - 1
          ' As in PageSet_S, any pagf past the end appends, including every pagf when the list is
          ' empty.
          If pagf > maxHBMPsnr Then
            .BAR5TEN.tenHBMP_D(iMap0).Add(hbmp)
            Return True
          Else
            .BAR5TEN.tenHBMP_D(iMap0)(pagf) = hbmp
          End If
          Return False
        Else
          Dim maxHBMPsnr As Int32
          Dim hbmpOLDsize, hbmpNEWsize As Int32

          maxHBMPsnr = .BAR5TEN.MAPSlist(iMap0).DskPagPos.Count - 2
          Dim nrCptr As Int32 = Enumerable.Count(hbmp.cptr, Function(c) c.Value.vals.Count > 0)
          If pagf > maxHBMPsnr Then
            Using bwZ As New BinaryWriter(File.Open(.MAPSfilenameH(iMap0), FileMode.Append, FileAccess.Write, FileShare.ReadWrite))

              .BAR5TEN.MAPSlist(iMap0).DskPagPos.Item(pagf) = bwZ.BaseStream.Position

              PageSave_D(oDDv, bwZ, hbmp)

              .BAR5TEN.MAPSlist(iMap0).DskPagPos.Item(pagf + 1) = bwZ.BaseStream.Position
            End Using

            Return True
          Else
            hbmpOLDsize = CInt(.BAR5TEN.MAPSlist(iMap0).DskPagPos.Item(pagf + 1) - .BAR5TEN.MAPSlist(iMap0).DskPagPos.Item(pagf))

            If SamePageSize Then
              hbmpNEWsize = hbmpOLDsize
            Else
              ' Same estimate as PageSet_S but with 8 bytes per value: h_FLD_NR_bytes = 2, 3
              ' non-empty chapters and 10 values give (8 + 2) * 3 + 4 + 80 = 114 bytes.
              hbmpNEWsize = 8 + .h_FLD_NR_bytes
              hbmpNEWsize *= nrCptr
              hbmpNEWsize += 4

              For Each kvp As KeyValuePair(Of Int32, BAR5TENchapterTypeD) In hbmp.cptr
                hbmpNEWsize += kvp.Value.vals.Count * 8
              Next
            End If

            ' A fitting page is overwritten in place and DskPagPos is left unchanged.
            If hbmpNEWsize <= hbmpOLDsize Then
              Using bwZ As New BinaryWriter(File.Open(.MAPSfilenameH(iMap0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite))
                bwZ.BaseStream.Position = .BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf)
                PageSave_D(oDDv, bwZ, hbmp)
              End Using
              Return False
            End If

            Dim shiftEndOfFile As UInt64 = CULng(hbmpNEWsize - hbmpOLDsize)

            'Drop dello 'slot' della pagina - e shift di tutto ciò che va dopo
            Dim tmpPath As String = Path.Combine(.oDtb.pathDbNam, "Map" & iMap0.ToString("00000"), Path.GetRandomFileName())

            ' Rebuild into a temporary file: earlier pages are copied, the new page is written,
            ' the old slot is skipped and the later pages are copied.
            Using fbrZ As New BinaryReader(File.Open(.MAPSfilenameH(iMap0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
              Using fbwZ As New BinaryWriter(File.Open(tmpPath, FileMode.Create, FileAccess.Write, FileShare.None))
                Dim iPag As Int32

                For iPag = 0 To CInt(pagf - 1)
                  Dim len As Int32 = CInt(.BAR5TEN.MAPSlist(iMap0).DskPagPos(iPag + 1) - .BAR5TEN.MAPSlist(iMap0).DskPagPos(iPag))
                  Dim buffer(len - 1) As Byte

                  fbrZ.Read(buffer, 0, len)
                  fbwZ.Write(buffer)
                Next

                PageSave_D(oDDv, fbwZ, hbmp)

                fbrZ.BaseStream.Position = .BAR5TEN.MAPSlist(iMap0).DskPagPos(pagf + 1)
                For iPag = CInt(pagf + 1) To CInt(.BAR5TEN.MAPSlist(iMap0).DskPagPos.Count - 2)
                  Dim len As Int32 = CInt(.BAR5TEN.MAPSlist(iMap0).DskPagPos(iPag + 1) - .BAR5TEN.MAPSlist(iMap0).DskPagPos(iPag))
                  Dim buffer(len - 1) As Byte

                  fbrZ.Read(buffer, 0, len)
                  fbwZ.Write(buffer)
                Next

                ' Later offsets and the end-of-file entry shift by the growth, which must match
                ' what PageSave_D wrote.
                For iPag = CInt(pagf + 1) To CInt(.BAR5TEN.MAPSlist(iMap0).DskPagPos.Count - 1)
                  .BAR5TEN.MAPSlist(iMap0).DskPagPos(iPag) += shiftEndOfFile
                Next

              End Using
            End Using

            'Re-Name tmpPath to MAPSfilenameH(iMap0)
            FileKill(.MAPSfilenameH(iMap0))
            ' The original is deleted first because File.Move does not overwrite an existing
            ' destination.
            File.Move(tmpPath, .MAPSfilenameH(iMap0))
          End If
          Return True
        End If
      End With
    End Function


  End Class

End Module
