' Holds module-wide engine state and helpers: the global parameter object with its XML-persisted
' defaults, the list of variance modes and a two-letter file identifier for each, timers that mark
' idle users inactive and flush pending changes, and binary load/save routines for paged value
' storage. Each PageLoad_X reads exactly the layout its PageSave_X writes: a chapter count, then
' for each chapter its key, value count, a fixed-size bitmap and the typed values. IdxOfSetKLS
' hands out the next index for a new sparsity item, using a booking flag on the dimension to
' coordinate master and slave nodes before recording the hash/index pair in the delta structure
' for the node's role.
Imports System.IO
Imports BoardCommon.CLST_VISIBLE_CommonTypes
Imports BoardCommon.CLST_VISIBLE_Shared
Imports BoardCommon.CLST_VISIBLE_SharedTypes
Imports COMMON_TYPES_D
Imports COMMON_DB
Imports BoardCommon
Imports BoardSharedStructures

Partial Module TYPES_DB

#Region "Variance Charting - taglia, the relevant server variance mode source code is in TYPES_DB"

    ''' <summary>
    ''' Declared without New, so it is Nothing until something assigns it; the constructor of
    ''' DB10paramsType below shows the values a fresh instance starts with.
    ''' </summary>
    Public DB10params As DB10paramsType

    ''' <summary>
    ''' Distinct collapses enum members that share one underlying value, so if two names both equal
    ''' 3, GetValues returns two entries but this list keeps one.
    ''' </summary>
    Public VarianceModeEnumList As Array = [Enum].GetValues(GetType(VarianceModeEnum)).Cast(Of VarianceModeEnum)().Distinct().ToArray()
    ''' <summary>
    ''' Has no initializer and stays Nothing until filled.
    ''' </summary>
    Public VarianceModeEnumListTimedReversed As List(Of VarianceModeEnum)


    ''' <summary>
    ''' Builds the identifier from the first and last characters of the mode's name, lowercased: a
    ''' member named AbC gives "ac", and a one-letter name X gives "xx". Two modes whose names share
    ''' the same first and last letters get the same identifier. An undefined numeric value turns
    ''' into its digits through ToString, so 12 gives "12".
    ''' </summary>
    Public Function VarianceFileIdentifier(VarMode As VarianceModeEnum) As String

        Dim strVarMode As String

        strVarMode = VarMode.ToString()

        Dim StartChar As String = strVarMode.Substring(0, 1)
        Dim EndChar As String = strVarMode.Substring(strVarMode.Length - 1, 1)

        VarianceFileIdentifier = String.Concat(StartChar, EndChar).ToLower
    End Function

#End Region

#Region "Variance Charting - investigate & taglia"


    Public WithEvents TimerUsersActive As Timers.Timer
    ''' <summary>
    ''' On each tick, walks the user list and marks active users inactive once they have been idle
    ''' for more than five minutes and own no board task. The enumeration stops at the first entry
    ''' whose Current is Nothing, and any exception ends the tick with no further action.
    ''' </summary>
    Private Sub TimerUsersActive_tick() Handles TimerUsersActive.Elapsed

        Try
            Dim usrEnum As IEnumerator(Of KeyValuePair(Of String, COMMON_TYPES_NET.oUsrType)) = NetTask.oUsrList.GetEnumerator
            While usrEnum.MoveNext AndAlso Not IsNothing(usrEnum.Current)
                Dim oUsr As COMMON_TYPES_NET.oUsrType = usrEnum.Current.Value
                If Not oUsr.IsActive Then Continue While

                ' OADate values count days, so the limit is 300000 ms divided by 86400000 ms per
                ' day, about 0.003472 days, which is five minutes.
                If (Now.ToOADate - oUsr.LastActivityTime.ToOADate) > (5 * 60 * 1000 / (24 * 60 * 60 * 1000)) Then
                    Dim HasTNE As Boolean = False
                    ' A user who still owns any board task stays active however long they have
                    ' been idle.
                    For Each task As BoardTaskInfo In NetTask.BoardTaskList.Values
                        If task.UserName = oUsr.UserName Then
                            HasTNE = True
                            Exit For
                        End If
                    Next

                    If HasTNE = False Then
                        oUsr.IsActive = False
                    End If
                End If
            End While

        Catch ex As Exception

        End Try

    End Sub

    Public WithEvents TimerBoardIdle As Timers.Timer
    Private Sub TimerBoardIdle_tick() Handles TimerBoardIdle.Elapsed
        ' Flushes pending changes each time the idle timer elapses.
        Net_Interface.NET_SavePendingChanges(False)
    End Sub

    Public WithEvents TimerSaveAtMidnigh As Timers.Timer
    Private Sub TimerSaveAtMidnigh_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles TimerSaveAtMidnigh.Elapsed

        ' A shorter starting interval, for example one set to reach the next midnight, is replaced
        ' after the first tick by 86,400,000 ms (24 hours), so later ticks come a day apart. The
        ' threshold sits just under a full day so that an interval already at a day is left alone.
        If TimerSaveAtMidnigh.Interval < 8.639999E+07 Then
            TimerSaveAtMidnigh.Interval = 8.64E+07
        End If

        Net_Interface.NET_SavePendingChanges(False)

    End Sub


    Public WithEvents TimerSaveEvery_N_Minutes As Timers.Timer
    Private Sub TimerSaveEvery_N_Minutes_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles TimerSaveEvery_N_Minutes.Elapsed
        ' Periodic flush of pending changes.
        Net_Interface.NET_SavePendingChanges(False)
    End Sub
#End Region

#Region "Page Load / Save making constant & validating page size and searching next idx in bitmap"


    ''' <summary>
    ''' Reads one page of Single values. The chapter count also goes back to the caller through
    ''' chaptersNR, and the chapters are keyed by the number stored ahead of each one.
    ''' </summary>
    Private Function PageLoad_S(ByVal oDDv As DDvType, ByRef BR_H As BinaryReader, ByRef chaptersNR As Int32) As BAR5TENpageTypeS


        chaptersNR = BR_H.ReadInt32

        Dim pagebar As New BAR5TENpageTypeS(oDDv.h_FLD_NR, chaptersNR)
        Dim chapterNrIni As Integer
        pagebar.cptr = New Dictionary(Of Integer, BAR5TENchapterTypeS)
        ' A chapter count of zero skips the loop and returns a page with an empty dictionary.
        For kc As Integer = 1 To chaptersNR

            '-begin------ all value buffer
            chapterNrIni = BR_H.ReadInt32
            Dim cptr_vals_NR As Int32 = BR_H.ReadInt32

            ' The buffer runs from 0 to h_FLD_UB_bytes but only h_FLD_NR_bytes are read. With the
            ' default 300 and 299 the two sizes are equal, and the 300 bytes become a BitArray of
            ' 2400 bits, matching h_FLD_NR_DEF.
            Dim stateProgBYTES(0 To oDDv.h_FLD_UB_bytes) As Byte
            BR_H.Read(stateProgBYTES, 0, oDDv.h_FLD_NR_bytes)
            Dim bits As Object = New BitArray(stateProgBYTES)

            ' A value count of zero declares the array 0 To -1, which is empty, and the read loop
            ' then does not run.
            Dim cptr_vals(0 To cptr_vals_NR - 1) As Single
            For ke As Int16 = 0 To cptr_vals_NR - 1
                cptr_vals(ke) = BR_H.ReadSingle
            Next

            Dim currentBarChapter = New BAR5TENchapterTypeS(bits, cptr_vals)

            ' Dictionary.Add throws ArgumentException if the stream repeats a chapter key.
            pagebar.cptr.Add(chapterNrIni, currentBarChapter)
        Next
        Return pagebar
    End Function
    ''' <summary>
    ''' Same layout as PageLoad_S, but each value is an 8-byte Double.
    ''' </summary>
    Private Function PageLoad_D(ByVal oDDv As DDvType, ByRef BR_H As BinaryReader, ByRef chaptersNR As Int32) As BAR5TENpageTypeD


        chaptersNR = BR_H.ReadInt32

        Dim pagebar As New BAR5TENpageTypeD(oDDv.h_FLD_NR, chaptersNR)
        Dim chapterNrIni As Integer
        pagebar.cptr = New Dictionary(Of Integer, BAR5TENchapterTypeD)
        For kc As Integer = 1 To chaptersNR

            '-begin------ all value buffer
            chapterNrIni = BR_H.ReadInt32
            Dim cptr_vals_NR As Int32 = BR_H.ReadInt32

            Dim stateProgBYTES(0 To oDDv.h_FLD_UB_bytes) As Byte
            BR_H.Read(stateProgBYTES, 0, oDDv.h_FLD_NR_bytes)
            Dim bits As Object = New BitArray(stateProgBYTES)

            Dim cptr_vals(0 To cptr_vals_NR - 1) As Double
            For ke As Int16 = 0 To cptr_vals_NR - 1
                cptr_vals(ke) = BR_H.ReadDouble
            Next

            Dim currentBarChapter = New BAR5TENchapterTypeD(bits, cptr_vals)

            pagebar.cptr.Add(chapterNrIni, currentBarChapter)
        Next
        Return pagebar
    End Function
    ''' <summary>
    ''' Same layout as PageLoad_S, but each value is a 2-byte Int16.
    ''' </summary>
    Private Function PageLoad_I(ByVal oDDv As DDvType, ByRef BR_H As BinaryReader, ByRef chaptersNR As Int32) As BAR5TENpageTypeI


        chaptersNR = BR_H.ReadInt32

        Dim pagebar As New BAR5TENpageTypeI(oDDv.h_FLD_NR, chaptersNR)
        Dim chapterNrIni As Integer
        pagebar.cptr = New Dictionary(Of Integer, BAR5TENchapterTypeI)
        For kc As Integer = 1 To chaptersNR

            '-begin------ all value buffer
            chapterNrIni = BR_H.ReadInt32
            Dim cptr_vals_NR As Int32 = BR_H.ReadInt32

            Dim stateProgBYTES(0 To oDDv.h_FLD_UB_bytes) As Byte
            BR_H.Read(stateProgBYTES, 0, oDDv.h_FLD_NR_bytes)
            Dim bits As Object = New BitArray(stateProgBYTES)

            Dim cptr_vals(0 To cptr_vals_NR - 1) As Int16
            For ke As Int16 = 0 To cptr_vals_NR - 1
                cptr_vals(ke) = BR_H.ReadInt16
            Next

            Dim currentBarChapter = New BAR5TENchapterTypeI(bits, cptr_vals)

            pagebar.cptr.Add(chapterNrIni, currentBarChapter)
        Next
        Return pagebar
    End Function
    ''' <summary>
    ''' Same layout as PageLoad_S, but each value is a BinaryReader string, which carries its own
    ''' length prefix.
    ''' </summary>
    Private Function PageLoad_T1(ByVal oDDv As DDvType, ByRef BR_H As BinaryReader, ByRef chaptersNR As Int32) As BAR5TENpageTypeT1


        chaptersNR = BR_H.ReadInt32

        Dim pagebar As New BAR5TENpageTypeT1(oDDv.h_FLD_NR, chaptersNR)
        Dim chapterNrIni As Integer
        pagebar.cptr = New Dictionary(Of Integer, BAR5TENchapterTypeT1)
        For kc As Integer = 1 To chaptersNR

            '-begin------ all value buffer
            chapterNrIni = BR_H.ReadInt32
            Dim cptr_vals_NR As Int32 = BR_H.ReadInt32

            Dim stateProgBYTES(0 To oDDv.h_FLD_UB_bytes) As Byte
            BR_H.Read(stateProgBYTES, 0, oDDv.h_FLD_NR_bytes)
            Dim bits As Object = New BitArray(stateProgBYTES)

            Dim cptr_vals(0 To cptr_vals_NR - 1) As String
            For ke As Int16 = 0 To cptr_vals_NR - 1
                cptr_vals(ke) = BR_H.ReadString
            Next

            Dim currentBarChapter = New BAR5TENchapterTypeT1(bits, cptr_vals)

            pagebar.cptr.Add(chapterNrIni, currentBarChapter)
        Next
        Return pagebar
    End Function
    ''' <summary>
    ''' Same layout as PageLoad_S, but each date is stored as an OLE Automation double, matching the
    ''' ToOADate write in PageSave_G.
    ''' </summary>
    Private Function PageLoad_G(ByVal oDDv As DDvType, ByRef BR_H As BinaryReader, ByRef chaptersNR As Int32) As BAR5TENpageTypeG


        chaptersNR = BR_H.ReadInt32

        Dim pagebar As New BAR5TENpageTypeG(oDDv.h_FLD_NR, chaptersNR)
        Dim chapterNrIni As Integer
        pagebar.cptr = New Dictionary(Of Integer, BAR5TENchapterTypeG)
        For kc As Integer = 1 To chaptersNR

            '-begin------ all value buffer
            chapterNrIni = BR_H.ReadInt32
            Dim cptr_vals_NR As Int32 = BR_H.ReadInt32

            Dim stateProgBYTES(0 To oDDv.h_FLD_UB_bytes) As Byte
            BR_H.Read(stateProgBYTES, 0, oDDv.h_FLD_NR_bytes)
            Dim bits As Object = New BitArray(stateProgBYTES)

            Dim cptr_vals(0 To cptr_vals_NR - 1) As Date
            For ke As Int16 = 0 To cptr_vals_NR - 1
                cptr_vals(ke) = Date.FromOADate(BR_H.ReadDouble)
            Next

            Dim currentBarChapter = New BAR5TENchapterTypeG(bits, cptr_vals)

            pagebar.cptr.Add(chapterNrIni, currentBarChapter)
        Next
        Return pagebar
    End Function
    ''' <summary>
    ''' Writes a page in the layout PageLoad_S reads. Chapters with no values are left out
    ''' completely, so they do not come back after a reload.
    ''' </summary>
    Private Sub PageSave_S(ByVal oDDv As DDvType, ByRef BW_H As BinaryWriter, ByVal hbmp As BAR5TENpageTypeS)


        ' The count has to be written before the chapters, so it is computed first with the same
        ' test used in the loop. Five chapters, two of them empty, write a count of 3.
        Dim chaptersNR As Int32 = Enumerable.Count(hbmp.cptr, Function(c) c.Value.vals.Count > 0)
        BW_H.Write(chaptersNR)

        For Each kp As KeyValuePair(Of Integer, BAR5TENchapterTypeS) In hbmp.cptr
            If kp.Value.vals.Count > 0 Then

                BW_H.Write(kp.Key)
                BW_H.Write(kp.Value.vals.Count)
                ' The array is zero-filled, so any bytes that the bitmap does not cover are
                ' written as zeros.
                Dim stateProgBYTES(0 To oDDv.h_FLD_UB_bytes) As Byte

                ' BitArray.CopyTo packs 8 bits into each byte and throws if the bitmap needs more
                ' bytes than the buffer holds.
                kp.Value.bits.CopyTo(stateProgBYTES, 0)

                ' The whole buffer of h_FLD_UB_bytes + 1 bytes is written, so the reader must read
                ' that same number of bytes for the values that follow to line up.
                BW_H.Write(stateProgBYTES)

                For ke As Integer = 0 To kp.Value.vals.Count - 1
                    ' The Single overload writes 4 bytes per value.
                    BW_H.Write(kp.Value.vals(ke))
                Next
            End If
        Next


    End Sub
    ''' <summary>
    ''' Same layout as PageSave_S, with 8-byte Double values.
    ''' </summary>
    Private Sub PageSave_D(ByVal oDDv As DDvType, ByRef BW_H As BinaryWriter, ByVal hbmp As BAR5TENpageTypeD)


        Dim chaptersNR As Int32 = Enumerable.Count(hbmp.cptr, Function(c) c.Value.vals.Count > 0)
        BW_H.Write(chaptersNR)

        For Each kp As KeyValuePair(Of Integer, BAR5TENchapterTypeD) In hbmp.cptr
            If kp.Value.vals.Count > 0 Then

                BW_H.Write(kp.Key)
                BW_H.Write(kp.Value.vals.Count)
                Dim stateProgBYTES(0 To oDDv.h_FLD_UB_bytes) As Byte

                kp.Value.bits.CopyTo(stateProgBYTES, 0)

                BW_H.Write(stateProgBYTES)

                For ke As Integer = 0 To kp.Value.vals.Count - 1
                    BW_H.Write(kp.Value.vals(ke))
                Next
            End If
        Next


    End Sub
    ''' <summary>
    ''' Same layout as PageSave_S, with 2-byte Int16 values.
    ''' </summary>
    Private Sub PageSave_I(ByVal oDDv As DDvType, ByRef BW_H As BinaryWriter, ByVal hbmp As BAR5TENpageTypeI)


        Dim chaptersNR As Int32 = Enumerable.Count(hbmp.cptr, Function(c) c.Value.vals.Count > 0)
        BW_H.Write(chaptersNR)

        For Each kp As KeyValuePair(Of Integer, BAR5TENchapterTypeI) In hbmp.cptr
            If kp.Value.vals.Count > 0 Then

                BW_H.Write(kp.Key)
                BW_H.Write(kp.Value.vals.Count)
                Dim stateProgBYTES(0 To oDDv.h_FLD_UB_bytes) As Byte

                kp.Value.bits.CopyTo(stateProgBYTES, 0)

                BW_H.Write(stateProgBYTES)

                For ke As Integer = 0 To kp.Value.vals.Count - 1
                    BW_H.Write(kp.Value.vals(ke))
                Next
            End If
        Next


    End Sub
    ''' <summary>
    ''' Same layout as PageSave_S. BinaryWriter.Write(String) adds a length prefix, and ReadString
    ''' in PageLoad_T1 expects that prefix.
    ''' </summary>
    Private Sub PageSave_T1(ByVal oDDv As DDvType, ByRef BW_H As BinaryWriter, ByVal hbmp As BAR5TENpageTypeT1)


        Dim chaptersNR As Int32 = Enumerable.Count(hbmp.cptr, Function(c) c.Value.vals.Count > 0)
        BW_H.Write(chaptersNR)

        For Each kp As KeyValuePair(Of Integer, BAR5TENchapterTypeT1) In hbmp.cptr
            If kp.Value.vals.Count > 0 Then

                BW_H.Write(kp.Key)
                BW_H.Write(kp.Value.vals.Count)
                Dim stateProgBYTES(0 To oDDv.h_FLD_UB_bytes) As Byte

                kp.Value.bits.CopyTo(stateProgBYTES, 0)

                BW_H.Write(stateProgBYTES)

                For ke As Integer = 0 To kp.Value.vals.Count - 1
                    BW_H.Write(kp.Value.vals(ke))
                Next
            End If
        Next


    End Sub
    ''' <summary>
    ''' Same layout as PageSave_S, with dates converted to doubles.
    ''' </summary>
    Private Sub PageSave_G(ByVal oDDv As DDvType, ByRef BW_H As BinaryWriter, ByVal hbmp As BAR5TENpageTypeG)


        Dim chaptersNR As Int32 = Enumerable.Count(hbmp.cptr, Function(c) c.Value.vals.Count > 0)
        BW_H.Write(chaptersNR)

        For Each kp As KeyValuePair(Of Integer, BAR5TENchapterTypeG) In hbmp.cptr
            If kp.Value.vals.Count > 0 Then

                BW_H.Write(kp.Key)
                BW_H.Write(kp.Value.vals.Count)
                Dim stateProgBYTES(0 To oDDv.h_FLD_UB_bytes) As Byte

                kp.Value.bits.CopyTo(stateProgBYTES, 0)

                BW_H.Write(stateProgBYTES)

                For ke As Integer = 0 To kp.Value.vals.Count - 1
                    BW_H.Write(kp.Value.vals(ke).ToOADate)
                Next
            End If
        Next


    End Sub


    ''' <param name="oDtb">the current logial/physical d0/d1 db</param>
    ''' <param name="oDDj">The current logical/physical d0/d1 database dimension</param>
    ''' <param name="iMap0">The level 0 position </param>
    ''' <param name="HshJ">the current item Hash </param>
    ''' <returns>-1 when the sparsity is already booked, otherwise Nothing</returns>
    Private Function IdxOfSetKLS(ByVal oDtb As oDtbType, ByVal oDDj As DDjType, ByVal iMap0 As Short, ByVal HshJ As UInt64, ByVal KLMcalling As Boolean, ByVal IsDataEntryPhisical As Boolean) As Object

        ' When the database has iSlave set, the counter is advanced according to the node's role
        ' and the dimension's booking flags. Otherwise the counter is simply incremented at the
        ' end of the If.
        If oDtb.iSlave Then
            If CLST_VISIBLE_CommonTypes.IamMaster Then
                ' If a booking is held by someone other than this slave, the code polls six times,
                ' one second apart (about six seconds at most). It throws MissingSparsity if the
                ' booking is still held after that.
                If oDDj.KLS_Booked AndAlso oDDj.KLS_BookedByThisSlave = False Then
                    For kw As Int16 = 0 To 5
                        If Not oDDj.KLS_Booked Then
                            Exit For
                        End If
                        System.Threading.Thread.Sleep(1000)
                    Next
                    If oDDj.KLS_Booked Then
                        Throw New BoardServerException(BoardErrorCodes.MissingSparsity, "Unable to manage sparsity - try later")
                    End If
                End If

                ' Advances the index counter for this level 0 position. The counter's new value is
                ' the index that gets merged below.
                oDDj.IdxsMax(iMap0) += 1

                ' The booking is taken here only for a non-KLM call that is not physical data
                ' entry.
                If KLMcalling = False AndAlso IsDataEntryPhisical = False Then
                    oDDj.KLS_Booked = True
                    oDDj.KLS_BookedByThisSlave = True
                End If
            Else
                ' While this node holds the booking, it numbers items locally. Without the
                ' booking, it asks ClusterModule for the next index and treats -1 as a refusal.
                If oDDj.KLS_BookedByThisSlave Then
                    oDDj.IdxsMax(iMap0) += 1
                Else
                    Dim IdxMax As Int32 = ClusterModule.KLS_GetNewCnjIdx(oDtb.DbNam, oDDj.iDDj, HshJ, IsDataEntryPhisical, iMap0).IdxMax
                    If IdxMax = -1 Then
                        Throw New BoardServerException(BoardErrorCodes.MissingSparsity, "Unable to manage sparsity - try later")
                    End If
                    ' The index from ClusterModule replaces the local counter instead of adding to
                    ' it.
                    oDDj.IdxsMax(iMap0) = IdxMax
                    If IsDataEntryPhisical = False Then
                        oDDj.KLS_BookedByThisSlave = True
                    End If
                End If
            End If
        Else
            ' The database has iSlave unset, so the counter is incremented locally with no
            ' booking.
            oDDj.IdxsMax(iMap0) += 1
        End If

        ' A KLM call on the master gets -1 while a booking is held. This happens after the counter
        ' has already moved, and the return comes before the merge, so no pair is recorded in
        ' KLMdeltaJarrs. Without a booking, the master books the sparsity for itself unless the
        ' call is physical data entry.
        If CLST_VISIBLE_CommonTypes.IamMaster Then
            If KLMcalling Then
                If oDDj.KLS_Booked Then
                    Return -1
                Else
                    If IsDataEntryPhisical = False Then
                        oDDj.KLS_Booked = True
                        oDDj.KLS_BookedByThisSlave = False
                    End If
                End If
            End If
        End If

        ' The master records the pair in KLMdeltaJarrs and a slave records it in KLSdeltaJarrs. A
        ' node that is neither master nor slave of this database merges nothing.
        If CLST_VISIBLE_CommonTypes.IamMaster Then
            oDtb.KLMdeltaJarrs.MergeJarrTEN(iMap0, oDDj.iDDj, HshJ, oDDj.IdxsMax(iMap0))
        Else
            If oDtb.iSlave Then
                oDtb.KLSdeltaJarrs.MergeJarrTEN(iMap0, oDDj.iDDj, HshJ, oDDj.IdxsMax(iMap0))
            End If
        End If

        Return Nothing

    End Function

#End Region

#Region "Constant definition - parts not depending on Engine Database enhancements"
    ''' <summary>
    ''' The ^ operator produces a Double, which is converted to the Integer constant: 2^11 is 2048
    ''' and 2^14 is 16384. Each UB constant is its NR constant minus one.
    ''' </summary>
    Public Const h_FLD_NR_LNG As Integer = 2 ^ 11
    Public Const h_FLD_NR_BIT As Integer = 2 ^ 14
    Public Const h_FLD_UB_LNG As Integer = 2 ^ 11 - 1
    Public Const h_FLD_UB_BIT As Integer = 2 ^ 14 - 1
    Public Const h_FLD_NR_DEF As Integer = 2400
    Public Const h_FLD_UB_DEF As Integer = 2399
    ''' <summary>
    ''' 300 bytes hold 2400 bits, one bit for each of the h_FLD_NR_DEF entries.
    ''' </summary>
    Public Const h_FLD_NR_DEF_bytes As Integer = 300
    Public Const h_FLD_UB_DEF_bytes As Integer = 299
    Public Const h_FLD_NR_DAY_DEF As Integer = 24
    ''' <summary>
    ''' These three are variables rather than constants, so their values can be changed at run time.
    ''' </summary>
    Public h_FLD_NR_DAY_SMALL As Integer = 24
    Public h_FLD_NR_DAY_MEDIUM As Integer = 600
    Public h_FLD_NR_DAY_LARGE As Integer = 2400
    Public Const h_MAX_DIM As Short = 32
    Public Const K_MAX_ITEMS_NOT_SPARSE As Integer = 10
#End Region

    <Serializable()>
    Partial Public NotInheritable Class DB10paramsType

        ''' <summary>
        ''' Dummy(4) declares five elements, indices 0 through 4, and the constructor clears all of
        ''' them to zero.
        ''' </summary>
        Public Dummy(4) As Integer
        Public SaveBinaryQueries As Boolean
        Public DisableExpressionCompiler As Boolean
        Public DisableDataFlowHbmpMode As Boolean
        Public DisablePatternAdvancedMode As Boolean
        Public DisablePatternMatrixMode As Boolean
        Public AssumeNullEqZero As Boolean
        Public Concurrency As DB10paramsConcurrencyType
        Public DataReadAppendExclusive As Boolean
        Public ModeJ As Short
        Public ModeH As Short
        Public ExitAfterRecord As Integer
        Public TestCellBased As Boolean = False
        Public ShowElapsedTime As Boolean
        Public DataFlowSaveDelay As Boolean
        Public DataEntrySaveDelay As Boolean
        Public DbExclusiveOnEmptyQueues As Boolean
        Public DataFlowMultiCore As Boolean
        Public HBMPlogEvents As Boolean
        Public CPSXlogEvents As Boolean
        Public LayoutLogEvents As Boolean
        Public ProceduresLogEvents As Boolean
        Public DataFlowLogEvents As Boolean
        Public DataReadLogEvents As Boolean
        Public MORElogEvents As Boolean
        Public DataEntryLogEvents As Boolean
        Public CpsModificationLogEvents As Boolean
        Public ProcedureModificationLogEvents As Boolean
        Public CubesOnDemand As DB10paramsOnDemandType
        Public PtrSizeCubes As Integer
        Public PtrSizeSparsities As Integer
        Public UserSelectCache As Boolean
        Public UserSecurityCache As Boolean
        Public UserLayoutCache As Boolean
        Public ReverseRuleSingleColumn As Boolean
        Public AvoidSavingEnabled As Boolean
        Public DataEntryAsyncMode As Boolean
        Public SavePendingChangesEvery_N_Minutes As Boolean
        Public IntervalMinutes As Short
        Public ThreadPoolMinThreads As Integer
        Public ThreadPoolMinThreadsIO As Integer
        Public ThreadPoolMaxThreads As Integer
        Public ThreadPoolMaxThreadsIO As Integer
        Public DailyCubesPageSizeSmall As Short
        Public DailyCubesPageSizeMedium As Short
        Public DailyCubesPageSizeLarge As Short
        Public MultiThreadingUsersNrUpperLimit As Integer
        Public ReverseRulesRecursionEnabled As Boolean
        Public ExtendedMode As String
        Public FastDbLoad_Test As Boolean
        Public MAPS As DB10paramsMapsType
        Public LicenseLevelCheck As LicenseLevelCheckEnum

        Public Const STR_LEN As Short = 80
        ''' <summary>
        ''' Save writes this file into the directory of the executing assembly.
        ''' </summary>
        Private Const FileName As String = "AdulaParams.xml"

        ''' <summary>
        ''' Sets the defaults for a new parameter set. COMMON_GEN.LocalEngine selects between two
        ''' profiles: a local engine gets synchronous data entry, no data-flow save delay and a
        ''' 1-minute interval; otherwise data entry is asynchronous, data-flow saves are delayed and
        ''' the interval is 60 minutes.
        ''' </summary>
        Public Sub New()
            Array.Clear(Dummy, 0, Dummy.Length)
            ExitAfterRecord = 0
            DisableExpressionCompiler = False
            DisableDataFlowHbmpMode = False
            DisablePatternAdvancedMode = True
            DisablePatternMatrixMode = False
            AssumeNullEqZero = True
            SaveBinaryQueries = False
            ' Concurrency defaults: data entry, data flow, cube clear and cube align are enabled,
            ' while data read and ATO are disabled.
            With Concurrency
                .DataEntryEnabled = True
                .DataReadEnabled = False
                .DataFlowEnabled = True
                .CubeClearEnabled = True
                .CubeAlignEnabled = True
                .ATO_Enabled = False
            End With
            DataReadAppendExclusive = False
            ShowElapsedTime = False
            ModeJ = 0
            ModeH = 0
            If COMMON_GEN.LocalEngine Then
                DataFlowSaveDelay = False
                DataEntrySaveDelay = False
            Else
                DataFlowSaveDelay = True
                DataEntrySaveDelay = False
            End If
            DbExclusiveOnEmptyQueues = False
            DataFlowMultiCore = True
            HBMPlogEvents = True
            CPSXlogEvents = False
            LayoutLogEvents = False
            ProceduresLogEvents = False
            DataFlowLogEvents = False
            DataReadLogEvents = False
            MORElogEvents = False
            DataEntryLogEvents = False
            ' Cubes-on-demand loading, unloading and the memory collector are all off by default;
            ' the low-memory boundary is 10 GB.
            With CubesOnDemand
                .Loading = False
                .Unloading = False
                .MemoryCollectorEnabled = False
                .MemoryLowBoundary_GB = 10
            End With
            PtrSizeCubes = 0
            PtrSizeSparsities = 0
            UserSelectCache = True
            UserSecurityCache = True
            UserLayoutCache = True
            ReverseRuleSingleColumn = True
            AvoidSavingEnabled = True
            SavePendingChangesEvery_N_Minutes = False
            If COMMON_GEN.LocalEngine Then
                DataEntryAsyncMode = False
                IntervalMinutes = 1
            Else
                DataEntryAsyncMode = True
                IntervalMinutes = 60
            End If
            ThreadPoolMinThreads = 0
            ThreadPoolMinThreadsIO = 0
            ThreadPoolMaxThreads = 0
            ThreadPoolMaxThreadsIO = 0
            DailyCubesPageSizeSmall = 0
            DailyCubesPageSizeMedium = 0
            DailyCubesPageSizeLarge = 0
            MultiThreadingUsersNrUpperLimit = 10
            ReverseRulesRecursionEnabled = False
            ExtendedMode = "NXdf"
            ' Depends on COMMON_GEN.IsMyComputer, so this default changes with the machine the
            ' code runs on.
            FastDbLoad_Test = COMMON_GEN.IsMyComputer
            With MAPS
                ' MAPS defaults to 8 maps of size 250000.
                .MAPS_NR = 8
                .MAPS_SIZE = 250000
            End With
            LicenseLevelCheck = LicenseLevelCheckEnum.Standard
        End Sub

        Public Sub Save()
            Try
                ' A node that is a slave but not the master, and has a shared storage path
                ' configured, returns without writing anything.
                If CLST_VISIBLE_CommonTypes.IamSlaveAny AndAlso Not CLST_VISIBLE_CommonTypes.IamMaster AndAlso Not String.IsNullOrEmpty(CLST_VISIBLE_CommonTypes.iSlaveData.DbSharedStoragePath) Then
                    Exit Sub
                End If
                ' The path is built with a literal backslash separator. Any failure while
                ' serializing is caught and ignored, so Save never throws to its caller.
                BoardUtilities.SerializationHelper.SerializeToXmlFile(Of DB10paramsType)(Me, Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\" & FileName)
            Catch ex As Exception

            End Try
        End Sub

    End Class

End Module
