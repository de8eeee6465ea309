' Removes rows from a daughter data view's in-RAM storage and keeps the maps that give each
' distinct key a dense index. The DDvType removal methods reset or null a row's slot in the typed
' list, drop its key from BAR5128 or BAR5064, and, on a data-providing slave, mark the row's cells
' in the delta record from GetMyBitsAndValues. The JAR5T*Dtype structures share one design. Dic5
' is a list of dictionaries, each holding at most K_JARR entries. IdxOfHshJ finds a key or hands
' out the next index under the SLK_DIC5 lock, and WrapToArray later inverts the dictionaries into
' Arr5 so HshOf can turn an index back into its key. They differ in how many key parts are packed
' into one number, from a single UInt32 up to four parts folded into a UInt64.
Option Strict Off
Option Explicit On

Imports BoardUtilities
Imports BoardSharedStructures
Imports BoardSharedStructures.FarPoint

Partial Public Module TYPES_DB

    'PERSIST
    Partial Public Class DDvType 'structure of data of ONE DaughterDataView (DDv)

        'THE MEGA-ARRAY BUFFER:

        Public Sub BAR5removeTP128(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                               ByVal tp As BoardUtilities.TypedPairFast(Of Integer, Decimal), Optional ByVal KLMdownloading As Boolean = False)
            ' The list slot is reset only when the view is held in RAM, but the key is dropped
            ' from BAR5128 either way. tp must already be mapped in BAR5128 here, since its mapped
            ' value lKey picks the list slot.
            If Me.InRAMok Then
                Dim lKey As Int64 = Me.BAR5128.Item(tp)
                Select Case Me.typ
                    ' Only the list matching typ is touched, and the row is overwritten with a
                    ' fresh record sized by h_FLD_UB_bytes rather than removed, so the positions
                    ' of all other rows in that list stay valid.
                    Case DDvBAR.TS : BAR5lstS(lKey) = New BAR5typeS(Me.h_FLD_UB_bytes)
                    Case DDvBAR.TD : BAR5lstD(lKey) = New BAR5typeD(Me.h_FLD_UB_bytes)
                    Case DDvBAR.TI : BAR5lstI(lKey) = New BAR5typeI(Me.h_FLD_UB_bytes)
                    Case DDvBAR.TC : BAR5lstC(lKey) = New BAR5typeC(Me.h_FLD_UB_bytes)
                    Case DDvBAR.T1 : BAR5lstT1(lKey) = New BAR5typeT1(Me.h_FLD_UB_bytes)
                    Case DDvBAR.T3 : BAR5lstT3(lKey) = New BAR5typeT3(Me.h_FLD_UB_bytes)
                    Case DDvBAR.G : BAR5lstG(lKey) = New BAR5typeG(Me.h_FLD_UB_bytes)
                    Case DDvBAR.Bits : BAR5lstBit(lKey) = New BAR5typeBit(Me.h_FLD_UB_bytes)
                End Select
            End If

            ' Dropping the key is what makes the row unreachable; its list slot stays where it is.
            Me.BAR5128.Remove(tp)

            ' Delta marks are produced only on a slave acting as data provider, and only for the
            ' biggest view that is not a temporary local cube, outside a download.
            If Me.oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider Then
                If Me.iBiggest AndAlso Not Me.tmpLocalCube AndAlso Not KLMdownloading Then
                    ' Setting Bits(h) to True with wrecX(h) cleared marks column h of this row as
                    ' changed with no value left; this is how the removal enters the delta record.
                    Dim oDeltaCubeData As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, Me, tp, Nothing)
                    If Me.Profiled Then
                        ' In a profiled view, only columns whose SelJ is never get marked, or every
                        ' column when there is no profile list. This
                        ' happens only when the row is in status or its second key part fails
                        ' ProfileInstatH; other profiled rows produce no marks.
                        If IsNothing(Me.Profile_JarrModList) OrElse Me.Profile_JarrModList(tp.First).InStatus OrElse Not ProfileInstatH(tp.Second) Then
                            Dim h As Integer
                            For h = 0 To Me.h_FLD_UB
                                If IsNothing(Me.Profile_JarrModList) OrElse Me.Profile_JarrModList(tp.First).SelJ(h) = DdvsS.never Then
                                    oDeltaCubeData.Bits(h) = True : oDeltaCubeData.wrecX(h) = Nothing
                                End If
                            Next
                        End If
                    Else
                        ' An unprofiled view marks every column from 0 to h_FLD_UB, so h_FLD_UB =
                        ' 3 sets four bits.
                        Dim h As Integer
                        For h = 0 To Me.h_FLD_UB
                            oDeltaCubeData.Bits(h) = True : oDeltaCubeData.wrecX(h) = Nothing
                        Next
                    End If

                End If
            End If
        End Sub
        ''' <summary>
        ''' Same flow as BAR5removeTP128 for Double-keyed pairs held in BAR5064. Here the list slot
        ''' is set to Nothing instead of a fresh empty record, so code reading these lists
        ''' afterwards must allow for a null slot.
        ''' </summary>
        Public Sub BAR5removeTP064(ByVal oStm As COMMON_TYPES_NET.oStmType, _
                               ByVal tp As BoardUtilities.TypedPairFast(Of Integer, Double), Optional ByVal KLMdownloading As Boolean = False)
            If Me.InRAMok Then
                Dim lKey As Int64 = Me.BAR5064.Item(tp)
                Select Case Me.typ
                    Case DDvBAR.TS : BAR5lstS(lKey) = Nothing
                    Case DDvBAR.TD : BAR5lstD(lKey) = Nothing
                    Case DDvBAR.TI : BAR5lstI(lKey) = Nothing
                    Case DDvBAR.TC : BAR5lstC(lKey) = Nothing
                    Case DDvBAR.T1 : BAR5lstT1(lKey) = Nothing
                    Case DDvBAR.T3 : BAR5lstT3(lKey) = Nothing
                    Case DDvBAR.G : BAR5lstG(lKey) = Nothing
                    Case DDvBAR.Bits : BAR5lstBit(lKey) = Nothing
                End Select
            End If

            Me.BAR5064.Remove(tp)

            If Me.oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider Then
                If Me.iBiggest AndAlso Not Me.tmpLocalCube AndAlso Not KLMdownloading Then
                    Dim oDeltaCubeData As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, Me, tp, Nothing)
                    If Me.Profiled Then
                        ' Profiled rows are marked only when there is no profile list, the row is
                        ' in status, or ProfileInstatH rejects the second key part; within such a
                        ' row only columns whose SelJ is never get a mark.
                        If IsNothing(Me.Profile_JarrModList) OrElse Me.Profile_JarrModList(tp.First).InStatus OrElse Not ProfileInstatH(tp.Second) Then
                            Dim h As Integer
                            For h = 0 To Me.h_FLD_UB
                                If IsNothing(Me.Profile_JarrModList) OrElse Me.Profile_JarrModList(tp.First).SelJ(h) = DdvsS.never Then
                                    oDeltaCubeData.Bits(h) = True : oDeltaCubeData.wrecX(h) = Nothing
                                End If
                            Next
                        End If
                    Else
                        Dim h As Integer
                        For h = 0 To Me.h_FLD_UB
                            oDeltaCubeData.Bits(h) = True : oDeltaCubeData.wrecX(h) = Nothing
                        Next
                    End If

                End If
            End If
        End Sub
        ''' <summary>
        ''' Drops the row arr3 from map iMap0 of the tensor storage: its key leaves tenDICS, so the
        ''' row is no longer found. The page or value it pointed to stays where it is, so that the
        ''' positions kept for the other rows do not move. The caller marks the delta cells.
        ''' </summary>
        Public Sub BAR5removeTEN(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal iMap0 As Int16, ByVal arr3() As UInt32)
            ' Each guard exits quietly: no tensor storage, no map list, or an iMap0 beyond its
            ' upper bound means there is nothing to remove.
            If IsNothing(Me.BAR5TEN) OrElse IsNothing(Me.BAR5TEN.tenDICS) OrElse iMap0 > UBound(Me.BAR5TEN.tenDICS) Then Exit Sub
            If IsNothing(Me.BAR5TEN.tenDICS(iMap0)) Then Exit Sub
            Me.BAR5TEN.tenDICS(iMap0).Remove(arr3)
        End Sub
        Public Sub BAR5removeTENcptr(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal iMap0 As Int16, ByVal arr3() As UInt32, ByVal cptrI As Integer, Optional ByVal KLMdownloading As Boolean = False)
        End Sub

    End Class


    ''' <summary>
    ''' Maps single-part UInt32 keys to dense UInt32 indices for map iMap0 of oDDj, and back again
    ''' once WrapToArray has built Arr5. As a structure, lstCur lives in the value itself while Dic5
    ''' and Arr5 are shared lists. Methods that grow it must therefore run on the stored instance,
    ''' not on a copy, or lstCur falls behind Dic5.
    ''' </summary>
    Public Structure JAR5T1Dtype
        '=InRAM0APR7=
        Dim SLK_DIC5 As Object

        ''' <summary>
        ''' Position in Dic5 of the dictionary now receiving new keys; every dictionary before it is
        ''' full at K_JARR entries.
        ''' </summary>
        Dim lstCur As Integer
        Dim iMap0 As Int16
        ''' <summary>
        ''' Key-to-index dictionaries, each capped at K_JARR entries; every lookup scans them from 0
        ''' to lstCur.
        ''' </summary>
        Dim Dic5 As List(Of Dictionary(Of UInt32, UInt32))
        ''' <summary>
        ''' Index-to-key pages built by WrapToArray: page p holds the keys for indices p*K_JARR up
        ''' to p*K_JARR+K_JARR-1.
        ''' </summary>
        Dim Arr5 As List(Of ULong())
        ''' <summary>
        ''' Holds IdxsMax(iMap0), the highest index handed out so far for this map.
        ''' </summary>
        Dim oDDj As DDjType
        Dim oDtb As oDtbType

        ''' <summary>
        ''' A one-part key is its own part. The UInt32 is converted to Integer, so a value above
        ''' 2147483647 raises an overflow error.
        ''' </summary>
        Public Function SidxsOf(ByVal HshJ As UInt32) As Integer()
            Return New Integer() {HshJ}
        End Function

        ''' <summary>
        ''' Opens a new dictionary once the current one holds K_JARR entries. Dictionary.Add throws
        ''' on a key already in the current dictionary, so callers first scan all dictionaries, as
        ''' IdxOfHshJ and IdxMerge do.
        ''' </summary>
        Sub Add(ByVal HshJ As UInt32, ByVal i As UInt32)
            If Dic5(lstCur).Count = K_JARR Then
                lstCur += 1
                Dic5.Add(New Dictionary(Of UInt32, UInt32))
            End If
            Dic5(lstCur).Add(HshJ, i)
        End Sub

        ''' <summary>
        ''' Read-only lookup, taken without the lock. When no dictionary has the key, the function
        ''' ends without Return and yields 0, the index Clear gives key 0, so a miss looks the same
        ''' as the undefined entry.
        ''' </summary>
        Function IdxOfGet(ByVal _SidxBase As UInt32) As UInt32

            Dim HShJ As UInt32 = _SidxBase

            Dim i As UInt32
            For jj As Int16 = 0 To Me.lstCur
                If Me.Dic5(jj).TryGetValue(HShJ, i) Then
                    Return i
                End If
            Next

        End Function

        ''' <summary>
        ''' Returns the index of HshJ, creating one when absent, and reports through Added which
        ''' case happened. The whole find-or-create runs under SLK_DIC5, which must be set before
        ''' the first call, so two threads asking for the same new key get one index.
        ''' </summary>
        Function IdxOfHshJ(ByVal HshJ As UInt32, Optional ByRef Added As Boolean = False, Optional ByVal KLMcalling As Boolean = False, Optional ByVal IsDataEntryPhisical As Boolean = False, Optional ByVal Aligning As Boolean = False) As UInt32

            'for all situations
            SyncLock Me.SLK_DIC5
                Added = False

                '=InRAM0APR7=
                Dim i As UInt32
                For jj As Int16 = 0 To Me.lstCur
                    If Me.Dic5(jj).TryGetValue(HshJ, i) Then
                        Return i
                    End If
                Next

                'For Kls slave at Download to Deltas is needed the consistent 'Idx'
                'even if 'Added' to 'Dic5' in RAM H is always the same -1 if new must be consistent for Kls and must be got from DiskFile
                'so do ALWAYS GetNewIdxFromKls to obtain 'Idx' from disk
                ' GetNewIdx --> GetNewIdxFromKLS
                If CLST_VISIBLE_CommonTypes.IamSlaveAny AndAlso Not Aligning Then 'GetNewIdxFromKLS
                    ' On a slave that is not aligning, IdxOfSetKLS is relied on to leave the new
                    ' index in oDDj.IdxsMax(iMap0), which the following lines read. On the other
                    ' path the counter is simply raised by one, so after Clear the first new key
                    ' gets index 1.
                    IdxOfSetKLS(Me.oDtb, Me.oDDj, Me.iMap0, HshJ, KLMcalling, IsDataEntryPhisical)
                Else
                    ' GetNewIdx --> +1
                    Me.oDDj.IdxsMax(Me.iMap0) += 1
                End If
                ' The counter is read again here for both the stored and the returned value: a
                ' counter at 41 becomes 42, the key is stored with 42, and 42 is returned. Added
                ' turns True only after Add succeeds.
                Me.Add(HshJ, Me.oDDj.IdxsMax(Me.iMap0))
                Added = True
                Return Me.oDDj.IdxsMax(Me.iMap0)
            End SyncLock

        End Function

        ''' <summary>
        ''' A one-part packed key is the part itself, so this only forwards to IdxOfHshJ.
        ''' </summary>
        Function IdxOfSet(ByVal _SidxBase As UInt32, Optional ByRef Added As Boolean = False, Optional ByVal KLMcalling As Boolean = False, Optional ByVal IsDataEntryPhisical As Boolean = False, Optional ByVal Aligning As Boolean = False) As UInt32

            Dim HshJ As UInt32 = _SidxBase

            '=InRAM0APR7=
            Return Me.IdxOfHshJ(HshJ, Added, KLMcalling, IsDataEntryPhisical, Aligning)

        End Function

        ''' <summary>
        ''' Inserts a key with an index chosen elsewhere. An existing key wins: False is returned
        ''' and neither Dic5 nor the counter changes. Otherwise the counter is raised to Idx when
        ''' Idx is larger, so later new keys are numbered after it. Idx is not changed, despite
        ''' being ByRef.
        ''' </summary>
        Function IdxMerge(ByVal HshJ As UInt32, ByRef Idx As UInt32) As Boolean

            For jj As Int16 = 0 To Me.lstCur
                If Me.Dic5(jj).ContainsKey(HshJ) Then
                    Return False
                End If
            Next

            Me.Add(HshJ, Idx)
            Me.oDDj.IdxsMax(Me.iMap0) = Math.Max(Me.oDDj.IdxsMax(Me.iMap0), Idx)
            Return True

        End Function

        ''' <summary>
        ''' Inverts Dic5 into Arr5, one page per dictionary, and places each key at its index minus
        ''' the dictionary's base s = ii*K_JARR. This relies on the consecutive numbering from
        ''' IdxOfHshJ. Dictionary ii must hold only indices from s to s+K_JARR-1, or the subtraction
        ''' or the array index fails.
        ''' </summary>
        Sub WrapToArray(ByVal nrcnjRounded As UInt32)
            Me.Arr5 = New List(Of ULong())
            Dim s As UInt32 = 0
            For ii As Int16 = 0 To Me.lstCur
                s = ii * K_JARR
                Dim arr As ULong()
                If ii = Me.lstCur Then
                    ' The last page gets (nrcnjRounded Mod K_JARR)+1 slots. With K_JARR at 1000
                    ' and nrcnjRounded at 2503, it would have 504 slots for indices 2000 to 2503,
                    ' so nrcnjRounded must reach the highest index in that page.
                    ReDim arr(nrcnjRounded Mod K_JARR)
                    For Each rowH As UInt32 In Me.Dic5(ii).Keys
                        arr(Me.Dic5(ii)(rowH) - s) = rowH
                    Next
                    ' Slots from the dictionary's entry count to the end are written with 0, the
                    ' value ReDim already gives, so unused tail slots read back as key 0.
                    For ii32 As UInt32 = Me.Dic5(ii).Count To nrcnjRounded Mod K_JARR
                        arr(ii32) = 0
                    Next
                Else
                    ' A full page always has exactly K_JARR slots.
                    ReDim arr(K_JARR - 1)
                    For Each rowH As UInt32 In Me.Dic5(ii).Keys
                        arr(Me.Dic5(ii)(rowH) - s) = rowH
                    Next
                End If
                ' Pages are appended in dictionary order, so page ii of Arr5 matches dictionary ii
                ' of Dic5.
                Me.Arr5.Add(arr)
            Next
        End Sub

        ''' <summary>
        ''' Copies every page element by element into a new list, so the caller can change
        ''' TargetArray without touching Arr5. Arr5 must already be built by WrapToArray, since the
        ''' loop cannot run over Nothing.
        ''' </summary>
        Sub CloneArray(ByRef TargetArray As List(Of ULong()))
            TargetArray = New List(Of ULong())
            For Each jNlyArr In Me.Arr5
                Dim ArrDIn2() As ULong
                ReDim ArrDIn2(jNlyArr.Length - 1)
                Array.Copy(jNlyArr, ArrDIn2, jNlyArr.Length)
                TargetArray.Add(ArrDIn2)
            Next
        End Sub

        ''' <summary>
        ''' Reverse lookup from index to key through Arr5: page i \ K_JARR, slot i Mod K_JARR. It
        ''' holds only for indices present when WrapToArray last ran; keys added later are not in
        ''' Arr5.
        ''' </summary>
        Function HshOf(ByVal i As UInt32) As UInt32
            Return Me.Arr5(i \ K_JARR)(i Mod K_JARR)
        End Function

        ''' <summary>
        ''' Sets the ByRef IdxsMax to 0 and cuts Dic5 back to one dictionary holding key 0 at index
        ''' 0, so index 0 stays reserved and the next new key gets 1. A Dic5 that is Nothing is not
        ''' created, and Arr5 is emptied but not rebuilt.
        ''' </summary>
        Sub Clear(ByRef IdxsMax As Integer)
            IdxsMax = 0
            If Not IsNothing(Me.Dic5) Then
                Me.Dic5.Clear() : Me.Dic5.Add(New Dictionary(Of UInt32, UInt32))
                Me.lstCur = 0
                Me.Dic5(0).Add(0, 0) 'added to set 0 as 'undefined' (and added to set 0 as in Build)
            End If
            If Not IsNothing(Me.Arr5) Then Me.Arr5.Clear()
        End Sub

    End Structure
    ''' <summary>
    ''' Same index map as JAR5T1Dtype for two-part keys, packed into one UInt64 as high*2000000000 +
    ''' base.
    ''' </summary>
    Public Structure JAR5T2Dtype

        '=InRAM0APR7=
        Dim SLK_DIC5 As Object

        Dim lstCur As Integer
        Dim iMap0 As Int16

        Dim Dic5 As List(Of Dictionary(Of UInt64, UInt32))
        Dim Arr5 As List(Of ULong())
        Dim oDDj As DDjType
        Dim oDtb As oDtbType

        ''' <summary>
        ''' Splits a packed key into high and base: 6000000017 gives 3 and 17. The split only
        ''' reverses the packing while base stays below 2000000000.
        ''' </summary>
        Public Function SidxsOf(ByVal HshJ As UInt64) As Integer()
            Dim a(1) As Integer
            a(0) = Math.Truncate(HshJ / 2000000000)
            a(1) = HshJ - a(0) * CDec(2000000000)
            Return a
        End Function

        Sub Add(ByVal HshJ As UInt64, ByVal i As UInt32)
            If Dic5(lstCur).Count = K_JARR Then
                lstCur += 1
                Dic5.Add(New Dictionary(Of UInt64, UInt32))
            End If
            Dic5(lstCur).Add(HshJ, i)
        End Sub

        Function IdxOfGet(ByVal _SidxHigh As UInt32, ByVal _SidxBase As UInt32) As UInt32

            ' The multiply is done in ULong so the high part cannot overflow UInt32: high 3 and
            ' base 17 give 6000000017.
            Dim HShJ As UInt64 = _SidxHigh * CULng(2000000000) + _SidxBase

            Dim i As UInt32
            For jj As Int16 = 0 To Me.lstCur  'retrieve most recent version
                If Me.Dic5(jj).TryGetValue(HShJ, i) Then
                    Return i
                End If
            Next

        End Function

        ''' <summary>
        ''' Same find-or-create under SLK_DIC5 as the one-part version, keyed on the packed UInt64.
        ''' </summary>
        Function IdxOfHshJ(ByVal HshJ As UInt64, Optional ByRef Added As Boolean = False, Optional ByVal KLMcalling As Boolean = False, Optional ByVal IsDataEntryPhisical As Boolean = False, Optional ByVal Aligning As Boolean = False) As UInt32

            'for all situations
            SyncLock Me.SLK_DIC5
                Added = False

                '=InRAM0APR7=
                Dim i As UInt32
                For jj As Int16 = 0 To Me.lstCur
                    If Me.Dic5(jj).TryGetValue(HshJ, i) Then
                        Return i
                    End If
                Next

                'For Kls slave at Download to Deltas is needed the consistent 'Idx'
                'even if 'Added' to 'Dic5' in RAM H is always the same -1 if new must be consistent for Kls and must be got from DiskFile
                'so do ALWAYS GetNewIdxFromKls to obtain 'Idx' from disk
                ' GetNewIdx --> GetNewIdxFromKLS
                If CLST_VISIBLE_CommonTypes.IamSlaveAny AndAlso Not Aligning Then 'GetNewIdxFromKLS
                    IdxOfSetKLS(Me.oDtb, Me.oDDj, Me.iMap0, HshJ, KLMcalling, IsDataEntryPhisical)
                Else
                    ' GetNewIdx --> +1
                    Me.oDDj.IdxsMax(Me.iMap0) += 1
                End If
                Me.Add(HshJ, Me.oDDj.IdxsMax(Me.iMap0))
                Added = True
                Return Me.oDDj.IdxsMax(Me.iMap0)
            End SyncLock

        End Function

        Function IdxOfSet(ByVal _SidxHigh As UInt32, ByVal _SidxBase As UInt32, Optional ByRef Added As Boolean = False, Optional ByVal KLMcalling As Boolean = False, Optional ByVal IsDataEntryPhisical As Boolean = False, Optional ByVal Aligning As Boolean = False) As UInt32

            Dim HshJ As UInt64 = _SidxHigh * CULng(2000000000) + _SidxBase

            '=InRAM0APR7=
            Return Me.IdxOfHshJ(HshJ, Added, KLMcalling, IsDataEntryPhisical, Aligning)

        End Function

        ''' <summary>
        ''' Same merge rule as the one-part version: an existing packed key wins and returns False.
        ''' </summary>
        Function IdxMerge(ByVal HshJ As UInt64, ByRef Idx As UInt32) As Boolean

            For jj As Int16 = 0 To Me.lstCur
                If Me.Dic5(jj).ContainsKey(HshJ) Then
                    Return False
                End If
            Next

            Me.Add(HshJ, Idx)
            Me.oDDj.IdxsMax(Me.iMap0) = Math.Max(Me.oDDj.IdxsMax(Me.iMap0), Idx)
            Return True

        End Function

        ''' <summary>
        ''' Same paging as the one-part version; packed keys are stored whole as ULong.
        ''' </summary>
        Sub WrapToArray(ByVal nrcnjRounded As UInt32)
            Me.Arr5 = New List(Of ULong())
            Dim s As UInt32 = 0
            For ii As Int16 = 0 To Me.lstCur
                s = ii * K_JARR
                Dim arr As ULong()
                If ii = Me.lstCur Then
                    ReDim arr(nrcnjRounded Mod K_JARR)
                    For Each rowH As UInt64 In Me.Dic5(ii).Keys
                        arr(Me.Dic5(ii)(rowH) - s) = rowH
                    Next
                    For ii32 As UInt32 = Me.Dic5(ii).Count To nrcnjRounded Mod K_JARR
                        arr(ii32) = 0
                    Next

                Else
                    ReDim arr(K_JARR - 1)

                    For Each rowH As UInt64 In Me.Dic5(ii).Keys
                        arr(Me.Dic5(ii)(rowH) - s) = rowH
                    Next
                End If
                Me.Arr5.Add(arr)
            Next
        End Sub

        Sub CloneArray(ByRef TargetArray As List(Of ULong()))
            TargetArray = New List(Of ULong())
            For Each jNlyArr In Me.Arr5
                Dim ArrDIn2() As ULong
                ReDim ArrDIn2(jNlyArr.Length - 1)
                Array.Copy(jNlyArr, ArrDIn2, jNlyArr.Length)
                TargetArray.Add(ArrDIn2)
            Next
        End Sub

        ''' <summary>
        ''' Returns the packed key; SidxsOf turns it back into its two parts.
        ''' </summary>
        Function HshOf(ByVal i As UInt32) As UInt64
            Return Me.Arr5(i \ K_JARR)(i Mod K_JARR)
        End Function

        ''' <summary>
        ''' Same reset as the one-part version, seeding packed key 0 at index 0.
        ''' </summary>
        Sub Clear(ByRef IdxsMax As Integer)
            IdxsMax = 0
            If Not IsNothing(Me.Dic5) Then
                Me.Dic5.Clear() : Me.Dic5.Add(New Dictionary(Of UInt64, UInt32))
                Me.lstCur = 0
                Me.Dic5(0).Add(0UL, 0)
            End If

            If Not IsNothing(Me.Arr5) Then Me.Arr5.Clear()
        End Sub

    End Structure
    ''' <summary>
    ''' Three-part keys, packed as high*100000000000000 + middle*100000000 + base. The packing is
    ''' reversible only while middle stays below 1000000 and base below 100000000.
    ''' </summary>
    Public Structure JAR5T3Dtype

        '=InRAM0APR7=
        Dim SLK_DIC5 As Object

        Dim lstCur As Integer
        Dim iMap0 As Int16
        Dim Dic5 As List(Of Dictionary(Of UInt64, UInt32))
        Dim Arr5 As List(Of ULong())
        Dim oDDj As DDjType
        Dim oDtb As oDtbType

        ''' <summary>
        ''' Example: 200000500000007 gives high 2, and the remainder 500000007 then gives middle 5
        ''' and base 7.
        ''' </summary>
        Public Function SidxsOf(ByVal HshJ As UInt64) As Integer()
            Dim a(2) As Integer
            a(0) = Math.Truncate(HshJ / 100000000000000)
            HshJ -= a(0) * CDec(100000000000000)

            a(1) = Math.Truncate(HshJ / 100000000)
            a(2) = HshJ - a(1) * CDec(100000000)

            Return a
        End Function

        Sub Add(ByVal HshJ As UInt64, ByVal i As UInt32)
            If Dic5(lstCur).Count = K_JARR Then
                lstCur += 1
                Dic5.Add(New Dictionary(Of UInt64, UInt32))
            End If
            Dic5(lstCur).Add(HshJ, i)
        End Sub

        Function IdxOfGet(ByVal _SidxHigh As UInt32, ByVal _SidxMidl As UInt32, ByVal _SidxBase As UInt32) As UInt32

            ' A high part above 184467 pushes the ULong product past its range and throws.
            Dim HShJ As UInt64 = _SidxHigh * CULng(100000000000000) + _SidxMidl * CULng(100000000) + _SidxBase

            Dim i As UInt32
            For jj As Int16 = 0 To Me.lstCur  'retrieve most recent version
                If Me.Dic5(jj).TryGetValue(HShJ, i) Then
                    Return i
                End If
            Next

        End Function

        ''' <summary>
        ''' Same find-or-create under SLK_DIC5 as the other key widths.
        ''' </summary>
        Function IdxOfHshJ(ByVal HshJ As UInt64, Optional ByRef Added As Boolean = False, Optional ByVal KLMcalling As Boolean = False, Optional ByVal IsDataEntryPhisical As Boolean = False, Optional ByVal Aligning As Boolean = False) As UInt32

            'for all situations
            SyncLock Me.SLK_DIC5
                Added = False

                '=InRAM0APR7=
                Dim i As UInt32
                For jj As Int16 = 0 To Me.lstCur
                    If Me.Dic5(jj).TryGetValue(HshJ, i) Then
                        Return i
                    End If
                Next

                'For Kls slave at Download to Deltas is needed the consistent 'Idx'
                'even if 'Added' to 'Dic5' in RAM H is always the same -1 if new must be consistent for Kls and must be got from DiskFile
                'so do ALWAYS GetNewIdxFromKls to obtain 'Idx' from disk
                ' GetNewIdx --> GetNewIdxFromKLS
                If CLST_VISIBLE_CommonTypes.IamSlaveAny AndAlso Not Aligning Then 'GetNewIdxFromKLS
                    IdxOfSetKLS(Me.oDtb, Me.oDDj, Me.iMap0, HshJ, KLMcalling, IsDataEntryPhisical)
                Else
                    ' GetNewIdx --> +1
                    Me.oDDj.IdxsMax(Me.iMap0) += 1
                End If
                Me.Add(HshJ, Me.oDDj.IdxsMax(Me.iMap0))
                Added = True
                Return Me.oDDj.IdxsMax(Me.iMap0)
            End SyncLock

        End Function

        Function IdxOfSet(ByVal _SidxHigh As UInt32, ByVal _SidxMidl As UInt32, ByVal _SidxBase As UInt32, Optional ByRef Added As Boolean = False, Optional ByVal KLMcalling As Boolean = False, Optional ByVal IsDataEntryPhisical As Boolean = False, Optional ByVal Aligning As Boolean = False) As UInt32

            Dim HshJ As UInt64 = _SidxHigh * CULng(100000000000000) + _SidxMidl * CULng(100000000) + _SidxBase

            '=InRAM0APR7=
            Return Me.IdxOfHshJ(HshJ, Added, KLMcalling, IsDataEntryPhisical, Aligning)

        End Function

        ''' <summary>
        ''' An existing packed key wins here too: False is returned and nothing changes.
        ''' </summary>
        Function IdxMerge(ByVal HshJ As UInt64, ByRef Idx As UInt32) As Boolean

            For jj As Int16 = 0 To Me.lstCur
                If Me.Dic5(jj).ContainsKey(HshJ) Then
                    Return False
                End If
            Next

            Me.Add(HshJ, Idx)
            Me.oDDj.IdxsMax(Me.iMap0) = Math.Max(Me.oDDj.IdxsMax(Me.iMap0), Idx)
            Return True

        End Function

        Sub WrapToArray(ByVal nrcnjRounded As UInt32)
            Me.Arr5 = New List(Of ULong())
            Dim s As UInt32 = 0
            For ii As Int16 = 0 To Me.lstCur
                s = ii * K_JARR
                Dim arr As ULong()
                If ii = Me.lstCur Then
                    ReDim arr(nrcnjRounded Mod K_JARR)
                    For Each rowH As UInt64 In Me.Dic5(ii).Keys
                        arr(Me.Dic5(ii)(rowH) - s) = rowH
                    Next
                    For ii32 As UInt32 = Me.Dic5(ii).Count To nrcnjRounded Mod K_JARR
                        arr(ii32) = 0
                    Next

                Else
                    ReDim arr(K_JARR - 1)

                    For Each rowH As UInt64 In Me.Dic5(ii).Keys
                        arr(Me.Dic5(ii)(rowH) - s) = rowH
                    Next
                End If
                Me.Arr5.Add(arr)
            Next
        End Sub

        Sub CloneArray(ByRef TargetArray As List(Of ULong()))
            TargetArray = New List(Of ULong())
            For Each jNlyArr In Me.Arr5
                Dim ArrDIn2() As ULong
                ReDim ArrDIn2(jNlyArr.Length - 1)
                Array.Copy(jNlyArr, ArrDIn2, jNlyArr.Length)
                TargetArray.Add(ArrDIn2)
            Next
        End Sub

        ''' <summary>
        ''' Returns the packed three-part key for index i; SidxsOf splits it.
        ''' </summary>
        Function HshOf(ByVal i As UInt32) As UInt64
            Return Me.Arr5(i \ K_JARR)(i Mod K_JARR)
        End Function

        ''' <summary>
        ''' Same reset as the other key widths, seeding packed key 0 at index 0.
        ''' </summary>
        Sub Clear(ByRef IdxsMax As Integer)
            IdxsMax = 0
            If Not IsNothing(Me.Dic5) Then
                Me.Dic5.Clear() : Me.Dic5.Add(New Dictionary(Of UInt64, UInt32))
                Me.lstCur = 0
                Me.Dic5(0).Add(0UL, 0)
            End If
            If Not IsNothing(Me.Arr5) Then Me.Arr5.Clear()
        End Sub

    End Structure
    Partial Public Structure JAR5T4Dtype

        '=InRAM0APR7=
        Dim SLK_DIC5 As Object

        Dim lstCur As Integer
        Dim iMap0 As Int16
        Dim Dic5 As List(Of Dictionary(Of UInt64, UInt32))
        Dim Arr5 As List(Of ULong())
        Dim oDDj As DDjType
        Dim oDtb As oDtbType

        ''' <summary>
        ''' Reverses the four-part packing by peeling off the high, middle-high and middle-low parts
        ''' in turn. Example: 2500500007500004 gives high 1, then remainder 500007500004 gives 2,
        ''' then 7500004 gives 3, leaving base 4.
        ''' </summary>
        Public Function SidxsOf(ByVal HshJ As UInt64) As Integer()
            Dim a(3) As Integer
            a(0) = Math.Truncate(HshJ / 2500000000000000)
            HshJ -= a(0) * CDec(2500000000000000)
            '=a(1)=lSidxMidH     * 250000000000  + a(2)=lSidxMidL    * 2500000  	 + lSidxBase
            '=lSidxRemain = HshJ

            a(1) = Math.Truncate(HshJ / 250000000000)
            ' The remainder now holds only midL*2500000 + base.
            HshJ -= a(1) * CDec(250000000000)
            '=a(2)=lSidxMidL    * 2500000  	 + lSidxBase
            '=lSidxRemain = HshJ

            a(2) = Math.Truncate(HshJ / 2500000)
            ' The base is what is left below 2500000.
            a(3) = HshJ - a(2) * CDec(2500000)

            Return a
        End Function

        Sub Add(ByVal HshJ As UInt64, ByVal i As UInt32)
            If Dic5(lstCur).Count = K_JARR Then
                lstCur += 1
                Dic5.Add(New Dictionary(Of UInt64, UInt32))
            End If
            Dic5(lstCur).Add(HshJ, i)
        End Sub

        Function IdxOfGet(ByVal _SidxHigh As UInt32, ByVal _SidxMidH As UInt32, ByVal _SidxMidL As UInt32, ByVal _SidxBase As UInt32) As UInt32

            ' Four parts: high*2500000000000000 + midH*250000000000 + midL*2500000 + base. The
            ' packing is reversible only while base stays below 2500000, midL below 100000 and
            ' midH below 10000. For example, 1, 2, 3, 4 pack to 2500500007500004.
            Dim HShJ As UInt64 = _SidxHigh * CULng(2500000000000000) + _SidxMidH * CULng(250000000000) + _SidxMidL * CULng(2500000) + _SidxBase

            Dim i As UInt32
            For jj As Int16 = 0 To Me.lstCur  'retrieve most recent version
                If Me.Dic5(jj).TryGetValue(HShJ, i) Then
                    Return i
                End If
            Next

        End Function

        ''' <summary>
        ''' Same find-or-create under SLK_DIC5 as the other key widths.
        ''' </summary>
        Function IdxOfHshJ(ByVal HshJ As UInt64, Optional ByRef Added As Boolean = False, Optional ByVal KLMcalling As Boolean = False, Optional ByVal IsDataEntryPhisical As Boolean = False, Optional ByVal Aligning As Boolean = False) As UInt32

            'for all situations
            SyncLock Me.SLK_DIC5
                Added = False

                '=InRAM0APR7=
                Dim i As UInt32
                For jj As Int16 = 0 To Me.lstCur
                    If Me.Dic5(jj).TryGetValue(HshJ, i) Then
                        Return i
                    End If
                Next

                'For Kls slave at Download to Deltas is needed the consistent 'Idx'
                'even if 'Added' to 'Dic5' in RAM H is always the same -1 if new must be consistent for Kls and must be got from DiskFile
                'so do ALWAYS GetNewIdxFromKls to obtain 'Idx' from disk
                ' GetNewIdx --> GetNewIdxFromKLS
                If CLST_VISIBLE_CommonTypes.IamSlaveAny AndAlso Not Aligning Then 'GetNewIdxFromKLS
                    IdxOfSetKLS(Me.oDtb, Me.oDDj, Me.iMap0, HshJ, KLMcalling, IsDataEntryPhisical)
                Else
                    ' GetNewIdx --> +1
                    Me.oDDj.IdxsMax(Me.iMap0) += 1
                End If
                Me.Add(HshJ, Me.oDDj.IdxsMax(Me.iMap0))
                Added = True
                Return Me.oDDj.IdxsMax(Me.iMap0)
            End SyncLock

        End Function

        Function IdxOfSet(ByVal _SidxHigh As UInt32, ByVal _SidxMidH As UInt32, ByVal _SidxMidL As UInt32, ByVal _SidxBase As UInt32, Optional ByRef Added As Boolean = False, Optional ByVal KLMcalling As Boolean = False, Optional ByVal IsDataEntryPhisical As Boolean = False, Optional ByVal Aligning As Boolean = False) As UInt32

            Dim HshJ As UInt64 = _SidxHigh * CULng(2500000000000000) + _SidxMidH * CULng(250000000000) + _SidxMidL * CULng(2500000) + _SidxBase

            '=InRAM0APR7=
            Return Me.IdxOfHshJ(HshJ, Added, KLMcalling, IsDataEntryPhisical, Aligning)

        End Function

        ''' <summary>
        ''' Same merge rule as the other key widths: an existing key wins, otherwise the counter is
        ''' raised to Idx.
        ''' </summary>
        Function IdxMerge(ByVal HshJ As UInt64, ByRef Idx As UInt32) As Boolean

            For jj As Int16 = 0 To Me.lstCur
                If Me.Dic5(jj).ContainsKey(HshJ) Then
                    Return False
                End If
            Next

            Me.Add(HshJ, Idx)
            Me.oDDj.IdxsMax(Me.iMap0) = Math.Max(Me.oDDj.IdxsMax(Me.iMap0), Idx)
            Return True

        End Function

    End Structure

End Module
