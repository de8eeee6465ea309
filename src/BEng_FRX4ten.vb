' Buffers rows read from an input file for one variable and one map, then files them into per-page
' lists of (position, value) pairs in a background task. AddCurRow copies the current row's member
' codes and value into chunk arrays. When a chunk is full, it starts ReadGo4EseguiCUBESdo on a
' Task and keeps filling the same arrays behind it. CURSOR (writer position) and CURSOR2 (reader
' position minus two) keep the writer from overtaking rows not yet read. FinalizeBuffer must be
' called after the last row so the partial chunk is filed too. The page lists are shared through
' ThisOnly_oDDv.BAR5TEN at index iMap0.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices.Marshal
Imports System.MarshalByRefObject
Imports System.Threading
Imports System.Threading.Thread

Imports System.IO
Imports System.IO.Directory
Imports System.IO.Stream
Imports System.IO.File
Imports System.IO.DriveInfo

Imports System.Windows
Imports System.Windows.Forms
Imports FarPoint.Win.Spread
Imports FarPoint.Win.Spread.Model
Imports CalcEngine

Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO

Imports Microsoft.VisualBasic.DateInterval
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic.FileIO.SearchOption

Imports System.Data.OleDb
Imports System.Data.SqlClient

Imports System.Web


Imports System.IO.Compression

Imports System.ServiceModel

Imports COMMON_TYPES_NET

Imports BoardSharedStructures


Imports Extreme.Mathematics
Imports Extreme.Numerics
Imports Extreme.Mathematics.Optimization
Imports ProtoBuf

Imports Z_Test

Imports System.Threading.Tasks
Imports System.Linq.Expressions

Imports SyncSort.Collections

Module BEng_FRX4ten


#Region "FRX READ NEW"


#Region "TENSORIALE"


    Public Class TenDataReadChunkBySidxClass


#Region "Inizializzazioni"

        Public oStm As COMMON_TYPES_NET.oStmType
        Dim oFrx As oFrxType
        Dim ThisOnly_oDDv As TYPES_DB.DDvType
        Dim valn As Int16

        Public iMap0 As Int16
        Public MAPSnr As Int16
        Public FileName As String
        Public prot As Int16
        Public errSTOP As Int16
        Public doLog As Int16

        ''' <summary>
        ''' Last index of a full chunk (chunk size minus one); CHUNK_SIZE0cur is the last index of
        ''' the chunk now being filled, which is smaller for the first chunk when maps are scaled.
        ''' </summary>
        Private CHUNK_SIZE0 As Int32
        Private CHUNK_SIZE0cur As Int32
        ''' <summary>
        ''' CURSOR is the last row written by AddCurRow, -1 when the chunk is empty. CURSOR2 is the
        ''' bound the writer must stay below: MaxValue before any task runs, -2 while a task is
        ''' starting, row minus 2 while it files, and CHUNK_SIZE0 + 1 once it ends.
        ''' </summary>
        Private CURSOR As Int32
        Private CURSOR2 As Int32

        ''' <summary>
        ''' Set by the filing task as it starts; AddCurRow waits on it before carrying on.
        ''' </summary>
        Private AsyncState As AutoResetEvent

        ''' <summary>
        ''' Chunk buffers indexed (column, row): Code holds member codes, and the value goes to
        ''' VBUFtxt for type 5, VBUFdate for type 7, or VBUF for any other type.
        ''' </summary>
        Private Code(,) As String
        Private VBUF(,) As Double
        Private VBUFtxt(,) As String
        Private VBUFdate(,) As Date
        '---------- GLOBALS ----------    

        Private tenSidx As Int32()

        ''' <summary>
        ''' The outer index is the page number stored as the value in tenDICS(iMap0), and each inner
        ''' list collects (position, value) pairs for that page; only the list matching the
        ''' variable's type is created.
        ''' </summary>
        Private tmpREAD_Si As List(Of List(Of tenKeyValPair(Of Single)))
        Private tmpREAD_Di As List(Of List(Of tenKeyValPair(Of Double)))
        Private tmpREAD_Ii As List(Of List(Of tenKeyValPair(Of Int16)))
        Private tmpREAD_T1i As List(Of List(Of tenKeyValPair(Of String)))
        Private tmpREAD_Gi As List(Of List(Of tenKeyValPair(Of DateTime)))

        Private errLevel As Int16
        Private wshow As Int32
        Dim wformat As String = ""
        Private chef As Int16
        Private wVar As String
        Private wLng As Int32
        Private wBEngCode As String
        Private wBEngAdded As Boolean
        Private hCon As COMMON_TYPES_D.oConType
        Private ReorderDescIdxPtr As Boolean
        ''' <summary>
        ''' True when the decimal separator character wbDecChar is a comma.
        ''' </summary>
        Private CommaAsDecSep As Boolean = wbDecChar = Asc(",")
        Private oDtb As COMMON_TYPES_D.oDtbType
        ''' <summary>
        ''' Maps a dimension position of the variable, from 1 to nrd, to the column of oFrx.Rents
        ''' and Code holding that dimension's member code.
        ''' </summary>
        Private tenDDvRentsDDePos As Dictionary(Of Int16, Int16)
        Private CurTask As Task

#End Region


        ''' <summary>
        ''' Sizes the buffers and picks the first chunk's length. It also creates one empty page
        ''' list per key already in tenDICS(iMap0) and stores the outer list in BAR5TEN, so pages
        ''' added later by the filing task land in this same list.
        ''' </summary>
        Sub New(ByVal _oStm As COMMON_TYPES_NET.oStmType, ByVal _oDDv As TYPES_DB.DDvType, ByVal _valn As Int16, ByVal _iMap0 As Int16, ByVal _MAPSnr As Int16, _DDvRentsDDePos As Dictionary(Of Int16, Int16), ByRef _FileName As String, ByRef _prot As Int16, ByRef _errSTOP As Int16, ByRef _doLog As Int16, ByVal _CHUNK_SIZE As Int32)

            oStm = _oStm 'COMMON_TYPES_NET.oStmType     _________ spediti
            oFrx = oStm.oFrx
            ThisOnly_oDDv = _oDDv 'TYPES_DB.DDvType      _______ native su file
            valn = _valn 'Int16                          _______ native su file

            iMap0 = _iMap0
            tenDDvRentsDDePos = _DDvRentsDDePos
            FileName = _FileName 'ByRef String           _______ native su file
            prot = _prot 'ByRef Int16                    _______ spedito
            errSTOP = _errSTOP 'ByRef Int16              _______ native su file
            doLog = _doLog 'ByRef Int16                  _______ native su file

            CHUNK_SIZE0 = _CHUNK_SIZE - 1
            ' With SCALED, map iMap0 of MAPSnr flushes its first chunk earlier: chunk 1000 with 4
            ' maps gives last indexes 249, 499, 749 and 999 for maps 0 to 3, and later chunks all
            ' use CHUNK_SIZE0.
            If DB10params.MAPS.SCALED Then
                CHUNK_SIZE0cur = CInt(_CHUNK_SIZE / _MAPSnr * (_iMap0 + 1) - 1)
            Else
                CHUNK_SIZE0cur = _CHUNK_SIZE - 1
            End If

            ReDim Code(oFrx.frE, CHUNK_SIZE0)
            Select Case ThisOnly_oDDv.typ
                Case Is = 5
                    ReDim VBUFtxt(oFrx.frCube, CHUNK_SIZE0)
                Case Is = 7
                    ReDim VBUFdate(oFrx.frCube, CHUNK_SIZE0)
                Case Else
                    ReDim VBUF(oFrx.frCube, CHUNK_SIZE0)
            End Select

            ' Index 0 is not used; positions from 1 hold the looked-up index for each dimension of
            ' the row being filed.
            ReDim tenSidx(0 To oFrx.frE)

            ' Empty buffer and no reader yet, so AddCurRow never waits before the first chunk is
            ' handed off.
            CURSOR = -1
            CURSOR2 = Int32.MaxValue

            AsyncState = New AutoResetEvent(False)

            hCon = oStm.SessionDTB.oCon
            oDtb = oStm.oDtb


            ' Capacities come from BAR5TEN: tmpPAGcapacityPreEachChunk for the number of pages and
            ' tmpPAGcapacity for each page's length.
            Select Case ThisOnly_oDDv.typ
                Case 1 : tmpREAD_Si = New List(Of List(Of tenKeyValPair(Of Single)))(CInt(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk))
                    For j = 0 To ThisOnly_oDDv.BAR5TEN.tenDICS(iMap0).Count - 1
                        tmpREAD_Si.Add(New List(Of tenKeyValPair(Of Single))(CInt(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity)))
                    Next
                    ThisOnly_oDDv.BAR5TEN.tmpREAD_S(iMap0) = tmpREAD_Si
                Case 2, 4 : tmpREAD_Di = New List(Of List(Of tenKeyValPair(Of Double)))(CInt(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk))
                    For j = 0 To ThisOnly_oDDv.BAR5TEN.tenDICS(iMap0).Count - 1
                        tmpREAD_Di.Add(New List(Of tenKeyValPair(Of Double))(CInt(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity)))
                    Next
                    ThisOnly_oDDv.BAR5TEN.tmpREAD_D(iMap0) = tmpREAD_Di
                Case 3 : tmpREAD_Ii = New List(Of List(Of tenKeyValPair(Of Int16)))(CInt(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk))
                    For j = 0 To ThisOnly_oDDv.BAR5TEN.tenDICS(iMap0).Count - 1
                        tmpREAD_Ii.Add(New List(Of tenKeyValPair(Of Int16))(CInt(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity)))
                    Next
                    ThisOnly_oDDv.BAR5TEN.tmpREAD_I(iMap0) = tmpREAD_Ii
                Case 5 : tmpREAD_T1i = New List(Of List(Of tenKeyValPair(Of String)))(CInt(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk))
                    For j = 0 To ThisOnly_oDDv.BAR5TEN.tenDICS(iMap0).Count - 1
                        tmpREAD_T1i.Add(New List(Of tenKeyValPair(Of String))(CInt(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity)))
                    Next
                    ThisOnly_oDDv.BAR5TEN.tmpREAD_T1(iMap0) = tmpREAD_T1i
                Case 7 : tmpREAD_Gi = New List(Of List(Of tenKeyValPair(Of Date)))(CInt(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacityPreEachChunk))
                    For j = 0 To ThisOnly_oDDv.BAR5TEN.tenDICS(iMap0).Count - 1
                        tmpREAD_Gi.Add(New List(Of tenKeyValPair(Of Date))(CInt(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity)))
                    Next
                    ThisOnly_oDDv.BAR5TEN.tmpREAD_G(iMap0) = tmpREAD_Gi
            End Select


            ' Width of a zero-padded record-count format: 10 digits when counting is disabled,
            ' otherwise the length of Str(nrrec), which includes Str's leading space for positive
            ' numbers (nrrec 12345 gives 6).
            If oStm.SessionDTB.oCon.conDisableCounting Then
                wformat = New String("0"c, 10)
            Else
                wformat = New String("0"c, Len(Str(oFrx.oReadFinalize.nrrec)))
            End If

            MemoryStatusGet(oStm)

            ' nrrec \ 25 clamped to 500..20000: 5000 records give 500, 100000 give 4000 and
            ' 1000000 give 20000.
            wshow = oFrx.oReadFinalize.nrrec \ 25
            If wshow = 0 Then wshow = 1
            If wshow < 500 Then wshow = 500
            If wshow > 20000 Then wshow = 20000

            '--- inizio lettura 
            oFrx.inizio = DateAndTime.Timer
            oFrx.tparz = 0.0R

            Dim dummy As String = String.Empty

        End Sub

        ''' <summary>
        ''' Called from one thread, once per row, after oFrx.Rents and oFrx.Vals hold that row.
        ''' </summary>
        Public Sub AddCurRow()

            CURSOR += 1

            ' Blocks while the filing task still needs this slot; tenCursorCollisions counts each
            ' 200 ms wait.
            If CURSOR >= CURSOR2 Then
                Do While CURSOR >= CURSOR2
                    Thread.Sleep(200)
                    tenCursorCollisions += 1
                Loop
            End If

            Dim c As Int16
            For c = 1 To oFrx.frE
                Code(c, CURSOR) = oFrx.Rents(c).code
            Next

            If oFrx.RVars(valn).oDDv.typ = 5 Then
                VBUFtxt(valn, CURSOR) = oFrx.Vals(valn).VarVal
            ElseIf oFrx.RVars(valn).oDDv.typ = 7 Then
                Dim tmp As Date
                ' Dates that fail to parse are stored as Nothing, the default Date.
                If DateTime.TryParse(oFrx.Vals(valn).VarVal, tmp) Then
                    VBUFdate(valn, CURSOR) = tmp
                Else
                    VBUFdate(valn, CURSOR) = Nothing
                End If
            Else
                VBUF(valn, CURSOR) = oFrx.Vals(valn).VarDbl
            End If

            ' Chunk full: hand rows 0..CHUNK_SIZE0cur to a new task and restart writing at row 0.
            ' Setting CURSOR2 to -2 makes the next AddCurRow wait until the task reaches row 3.
            If CURSOR = CHUNK_SIZE0cur Then
                CURSOR = -1
                ' Local copy for the lambda, because CHUNK_SIZE0cur is set to the full size below,
                ' possibly before the task reads it.
                Dim CHUNK_SIZE0cur_ = CHUNK_SIZE0cur
                ' Waits for the previous filing task. Any error it threw is raised once this
                ' chunk has been handed to the next task.
                Dim PrevTask As Task = CurTask
                If Not IsNothing(PrevTask) Then Task.WaitAny(PrevTask)
                CURSOR2 = -2
                CurTask = Task.Factory.StartNew(Sub() ReadGo4EseguiCUBESdo(CHUNK_SIZE0cur_))
                ' Returns once the task has added its rows to tenRECS_Count and signalled that it
                ' started.
                Me.AsyncState.WaitOne()
                Thread.Sleep(10)
                CHUNK_SIZE0cur = CHUNK_SIZE0
                If Not IsNothing(PrevTask) Then PrevTask.Wait()

            End If

        End Sub

        ''' <summary>
        ''' Waits for a running task, then files rows 0..CURSOR left in the partial chunk; the
        ''' caller must wait on the returned task. With CURSOR at -1 that task ends at once.
        ''' </summary>
        Public Function FinalizeBuffer() As System.Threading.Tasks.Task

            If Not IsNothing(CurTask) AndAlso CurTask.Status = TaskStatus.Running Then CurTask.Wait()

            Return System.Threading.Tasks.Task.Factory.StartNew(Sub() ReadGo4EseguiCUBESdo(CURSOR))

        End Function

        ''' <summary>
        ''' Files rows 0..LastRow of the buffers; LastRow -1 means an empty chunk.
        ''' </summary>
        Sub ReadGo4EseguiCUBESdo(ByVal LastRow As Int32)

            If LastRow = -1 Then Return

            Dim LastValDI As UInt64 = 0
            tenRECS_Count += LastRow + 1

            '-------------------------------------------------------------------------------------------------------------------------------------------------------------
            Me.AsyncState.Set()
            Try
            For row_X As Int32 = 0 To LastRow
                ' Publishes progress: the writer may reuse slots below row_X - 2, which leaves a
                ' two-row margin behind the row being read.
                CURSOR2 = row_X - 2

                ' Looks up each dimension's member code in its entity's dictionary to get that
                ' dimension's index in tenSidx(w).
                For w As Int16 = 1 To ThisOnly_oDDv.Dims.nrd
                    Dim r As Int16 = tenDDvRentsDDePos(w)
                    tenSidx(w) = oDtb.ENT(oFrx.Rents(r).TABL).XCDR.dicCX_Get(Code(r, row_X))
                Next

                Dim tmpDim As Int16 = ThisOnly_oDDv.Dims.nrd
                Dim tmpDim_Base1 As Int16 = ThisOnly_oDDv.Dims.nrd_H - 1

                Dim Struc As TYPES_DB.DDjType = oStm.oDtb.DDj(ThisOnly_oDDv.CNJ)
                ' The first nrd_H dimension indexes form the page key Arg; for example, indexes
                ' (4, 7, 2) with nrd_H 2 give key {4, 7}.
                Dim Arg(0 To tmpDim_Base1) As UInt32

                For w As Int16 = 0 To tmpDim_Base1
                    Arg(w) = tenSidx(w + 1)
                Next

                Dim tenSidxAbs As UInt32
                ' A new key gets the next page number (the current Count) and a new empty page
                ' list, so page numbers run 0, 1, 2 in order of first appearance and match the
                ' outer list's index.
                If ThisOnly_oDDv.BAR5TEN.tenDICS(iMap0).ContainsKey(Arg) Then

                    tenSidxAbs = ThisOnly_oDDv.BAR5TEN.tenDICS(iMap0)(Arg)

                Else
                    tenSidxAbs = ThisOnly_oDDv.BAR5TEN.tenDICS(iMap0).Count
                    ThisOnly_oDDv.BAR5TEN.tenDICS(iMap0).Add(Arg, tenSidxAbs)
                    Select Case ThisOnly_oDDv.typ
                        Case 1 : ThisOnly_oDDv.BAR5TEN.tmpREAD_S(iMap0).Add(New List(Of tenKeyValPair(Of Single))(CInt(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity)))
                        Case 2, 4 : ThisOnly_oDDv.BAR5TEN.tmpREAD_D(iMap0).Add(New List(Of tenKeyValPair(Of Double))(CInt(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity)))
                        Case 3 : ThisOnly_oDDv.BAR5TEN.tmpREAD_I(iMap0).Add(New List(Of tenKeyValPair(Of Int16))(CInt(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity)))
                        Case 5 : ThisOnly_oDDv.BAR5TEN.tmpREAD_T1(iMap0).Add(New List(Of tenKeyValPair(Of String))(CInt(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity)))
                        Case 7 : ThisOnly_oDDv.BAR5TEN.tmpREAD_G(iMap0).Add(New List(Of tenKeyValPair(Of Date))(CInt(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity)))
                    End Select
                End If

                ' Page key: page 3 of variable iDDv 12 gives 30012. Consecutive rows on the same
                ' page register it only once.
                Dim ComputeHashCode As UInt64 = (CDbl(tenSidxAbs) * 10000.0R) + ThisOnly_oDDv.iDDv
                If ComputeHashCode <> LastValDI Then
                    oStm.SessionDTB.tenPagesToAlign(iMap0).TryAdd(ComputeHashCode, 0)
                    LastValDI = ComputeHashCode
                End If

                ' Position inside the page, taken from the last 1 to 4 dimension indexes for
                ' EngineBit 11 to 14; any other EngineBit leaves xIdx at 0.
                Dim xIdx As UInt32
                Select Case ThisOnly_oDDv.EngineBit
                    Case CType(11, BoardSharedStructures.EngineBit) : xIdx = Struc.JAR5T1Ds(iMap0).IdxOfSet(tenSidx(tmpDim), False, False, False, False)
                    Case CType(12, BoardSharedStructures.EngineBit) : xIdx = Struc.JAR5T2Ds(iMap0).IdxOfSet(tenSidx(tmpDim - 1), tenSidx(tmpDim), False, False, False, False)
                    Case CType(13, BoardSharedStructures.EngineBit) : xIdx = Struc.JAR5T3Ds(iMap0).IdxOfSet(tenSidx(tmpDim - 2), tenSidx(tmpDim - 1), tenSidx(tmpDim), False, False, False, False)
                    Case CType(14, BoardSharedStructures.EngineBit) : xIdx = Struc.JAR5T4Ds(iMap0).IdxOfSet(tenSidx(tmpDim - 3), tenSidx(tmpDim - 2), tenSidx(tmpDim - 1), tenSidx(tmpDim), False, False, False, False)
                End Select

                ' Appends (position, value) to the page's list. Type 1 narrows the value to
                ' Single, 3 to Int16, and 4 stores it times 10000 (1.2345 becomes 12345).
                ' tmpPAGcapacity tracks the longest page so later pages are preallocated to that
                ' length.
                Select Case ThisOnly_oDDv.typ
                    Case 1 : tmpREAD_Si(tenSidxAbs).Add(New tenKeyValPair(Of Single)(xIdx, CSng(VBUF(valn, row_X)))) : ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity = Math.Max(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity, ThisOnly_oDDv.BAR5TEN.tmpREAD_S(iMap0)(tenSidxAbs).Count)
                    Case 2 : tmpREAD_Di(tenSidxAbs).Add(New tenKeyValPair(Of Double)(xIdx, VBUF(valn, row_X))) : ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity = Math.Max(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity, ThisOnly_oDDv.BAR5TEN.tmpREAD_D(iMap0)(tenSidxAbs).Count)
                    Case 3 : tmpREAD_Ii(tenSidxAbs).Add(New tenKeyValPair(Of Int16)(xIdx, CShort(VBUF(valn, row_X)))) : ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity = Math.Max(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity, ThisOnly_oDDv.BAR5TEN.tmpREAD_I(iMap0)(tenSidxAbs).Count)
                    Case 4 : tmpREAD_Di(tenSidxAbs).Add(New tenKeyValPair(Of Double)(xIdx, VBUF(valn, row_X) * 10000.0R)) : ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity = Math.Max(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity, ThisOnly_oDDv.BAR5TEN.tmpREAD_D(iMap0)(tenSidxAbs).Count)
                    Case 5 : tmpREAD_T1i(tenSidxAbs).Add(New tenKeyValPair(Of String)(xIdx, VBUFtxt(valn, row_X))) : ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity = Math.Max(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity, ThisOnly_oDDv.BAR5TEN.tmpREAD_T1(iMap0)(tenSidxAbs).Count)
                    Case 7 : tmpREAD_Gi(tenSidxAbs).Add(New tenKeyValPair(Of DateTime)(xIdx, VBUFdate(valn, row_X))) : ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity = Math.Max(ThisOnly_oDDv.BAR5TEN.tmpPAGcapacity, ThisOnly_oDDv.BAR5TEN.tmpREAD_G(iMap0)(tenSidxAbs).Count)
                End Select

            Next
            Finally
            ' Runs even on error, so the writer waiting on CURSOR2 can fill the whole buffer
            ' instead of waiting forever.
            CURSOR2 = CHUNK_SIZE0 + 1
            End Try

        End Sub

    End Class

#End Region


#End Region


End Module
