' Manages the record storage of one DDvType: it resets the in-memory containers and backing files,
' reads single records either from RAM lists or from a file at a byte offset, and answers
' emptiness and record-count queries. InitializeBAR5 builds either a tensor-mode container
' (BAR5TEN) or an index dictionary (BAR5128 or BAR5064, picked by EngineBit) plus one typed record
' list picked by typ. The BAR5lst*get readers branch on InRAMok; the file path needs a reader such
' as the one GetBR opens, and GetBR opens one only outside tensor mode, when data is not in RAM
' and the cube is not empty. ProfileInstatH decodes a hash into coordinates to test it against the
' database profile, which InitializeBAR5 uses when it flags cluster delta cubes.
' GetTPbyValue128/064 map a stored position back to its key.
Option Explicit On

Imports System.IO
Imports BoardSharedStructures
Imports BoardUtilities
Imports BeamTSL.BeamTrans
Imports LogicsConstants
Imports OlapToMaps
Imports OlapModule

Partial Public Module TYPES_DB

    Partial Public Class DDvType

#Region "AppliedBARS"

        'Dichiarazione tipi evolute

        'Dichiarazione tipi legacy

#End Region

#Region "MultiMap"
#End Region

        ''' <summary>
        ''' Clear forces new containers; without it they are rebuilt only when the ones this cube's
        ''' mode needs are missing. KillBar5File deletes the backing files under the storage-policy
        ''' conditions below. Clear or KillBar5File then also resets loaded periods and the cluster
        ''' delta cubes. KLM_Downloading or KLM_Summarizing skips the delta-cube step. KeepVariances
        ''' moves the variance members of the old BAR5TEN to the new one, so an existing BAR5TEN is
        ''' needed when it is set in tensor mode.
        ''' </summary>
        Public Sub InitializeBAR5(oStm As oStmType, Clear As Boolean, KillBar5File As Boolean, Optional KLM_Downloading As Boolean = False, Optional KLM_Summarizing As Boolean = False, Optional this_iMap0 As Short = -1, Optional KeepVariances As Boolean = False)

            ' Holds the previous tensor container only long enough to copy its variance members
            ' into the replacement.
            Dim tmpBAR5TEN As BAR5TENtype = Nothing
            Dim BARrecreate As Boolean = False
            ' Without Clear, a missing container triggers the rebuild; in tensor mode an empty
            ' tenDICS counts as missing too.
            If Not Clear Then
                If tenMode > 0 Then
                    If IsNothing(BAR5TEN) OrElse IsNothing(BAR5TEN.tenDICS) OrElse BAR5TEN.tenDICS.Count = 0 Then
                        BARrecreate = True
                    End If
                Else
                    ' Outside tensor mode the index dictionary is checked first, so a missing
                    ' dictionary forces a rebuild even when the typed list exists.
                    If EngineBit = EngineBit.HUGE Then
                        If IsNothing(BAR5128) Then BARrecreate = True
                    Else
                        If IsNothing(BAR5064) Then BARrecreate = True
                    End If
                    ' typ picks the record list: 5 and 6 share the T1 list, and any typ not listed
                    ' adds no list check.
                    Select Case typ
                        Case 1 : If IsNothing(BAR5lstS) Then BARrecreate = True
                        Case 2 : If IsNothing(BAR5lstD) Then BARrecreate = True
                        Case 3 : If IsNothing(BAR5lstI) Then BARrecreate = True
                        Case 4 : If IsNothing(BAR5lstC) Then BARrecreate = True
                        Case 5, 6 : If IsNothing(BAR5lstT1) Then BARrecreate = True
                        Case 7 : If IsNothing(BAR5lstG) Then BARrecreate = True
                        Case 8 : If IsNothing(BAR5lstT3) Then BARrecreate = True
                        Case 10 : If IsNothing(BAR5lstBit) Then BARrecreate = True
                    End Select
                End If
            End If

            If Clear OrElse BARrecreate Then


                ' Tensor mode replaces the whole BAR5TEN; the old reference is captured first
                ' because the assignment on the next lines drops it.
                If tenMode > 0 Then
                    If KeepVariances Then
                        tmpBAR5TEN = BAR5TEN
                    End If
                    BAR5TEN = New BAR5TENtype(Me)
                    ' The three variance members move across before InitializePhase1 runs, so the
                    ' new container starts with the old variance data.
                    If KeepVariances Then
                        BAR5TEN.tenDICS_VAR = tmpBAR5TEN.tenDICS_VAR
                        BAR5TEN.tenHBMP_S_VAR = tmpBAR5TEN.tenHBMP_S_VAR
                        BAR5TEN.tenHBMP_D_VAR = tmpBAR5TEN.tenHBMP_D_VAR
                        tmpBAR5TEN = Nothing
                    End If
                    BAR5TEN.InitializePhase1()
                    ' Fresh variance structures are built only when they were not carried over,
                    ' for ver 1 non-virtual cubes with more than one dimension and at least one
                    ' variance mode listed.
                    If ver = 1 AndAlso Not IsVirtual AndAlso Dims.nrd > 1 AndAlso Not KeepVariances AndAlso tenVarianceList.Count > 0 Then
                        BAR5TEN.InitializeVariances()
                    End If
                Else
                    ' Both the dictionary and the typed list are replaced, so any existing records
                    ' are discarded.
                    If EngineBit = EngineBit.HUGE Then
                        BAR5128 = New BAR5128type()
                    Else
                        BAR5064 = New BAR5064type()
                    End If
                    Select Case typ
                        Case 1 : BAR5lstS = New BAR5lstStype(Me)
                        Case 2 : BAR5lstD = New BAR5lstDtype(Me)
                        Case 3 : BAR5lstI = New List(Of BAR5typeI)
                        Case 4 : BAR5lstC = New BAR5lstCtype(Me)
                        Case 5, 6 : BAR5lstT1 = New List(Of BAR5typeT1)
                        Case 7 : BAR5lstG = New List(Of BAR5typeG)
                        ' The T3 list is reset together with BlobPagIdx, which goes back to -1.
                        Case 8 : BAR5lstT3 = New List(Of BAR5typeT3) : BlobPagIdx = -1
                        Case 10 : BAR5lstBit = New List(Of BAR5typeBit)
                    End Select
                End If

            End If


            ' Files are deleted only for non-profiled cubes or the biggest one, never with shared
            ' storage, and never when the saving policy is DBsOnDisk or KLSonRAM.
            If Not Profiled OrElse iBiggest Then
                If Not oDtb.KLSsharedStorage Then
                    If KillBar5File AndAlso Not oDtb.KLSsharedStorage AndAlso
                       ServerSettings.Default.SavingPolicy <> SavingPolicyEnum.DBsOnDisk AndAlso ServerSettings.Default.SavingPolicy <> SavingPolicyEnum.KLSonRAM Then
                        ' Tensor mode deletes the D and H map files for every map index from 0 to
                        ' MAPSnr0; otherwise only BAR5filename goes. Delete errors are swallowed
                        ' so initialization still finishes.
                        Try
                            If tenMode > 0 Then
                                For i As Short = 0 To oStm.oDtb.MAPSnr0
                                    FileKill(MAPSfilenameD(i))
                                    FileKill(MAPSfilenameH(i))
                                Next
                            Else
                                FileKill(BAR5filename)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If

            ' After a clear or a file kill, unprotected biggest cubes with a time dimension get
            ' their loaded period range set back to 0 and 0; a failed lookup by idx is ignored.
            If Clear OrElse KillBar5File Then
                If prot = 0 AndAlso iBiggest Then
                    If time > 0 Then
                        Try
                            With oDtb.HDDVLoadedPeriods(idx)
                                .FirstLoadedPeriod = 0
                                .LastLoadedPeriod = 0
                            End With
                        Catch ex As Exception
                        End Try
                    End If

                    'Clustered Variances
                    If oDtb.iSlave AndAlso CLST_VISIBLE_CommonTypes.iSlaveData.DataProvider AndAlso iBiggest AndAlso Not tmpLocalCube AndAlso
                        Not KLM_Downloading AndAlso Not KLM_Summarizing Then
                        ' Profiled cubes keep their delta dictionaries and only flag entries. Each
                        ' key in the index dictionary is looked up, and it is flagged when there
                        ' is no profile modification list, when its entry is InStatus, or when its
                        ' hash falls outside the profile.
                        If Profiled Then
                            If EngineBit = EngineBit.HUGE Then
                                For i As Integer = 0 To BAR5128.Count - 1
                                    Dim TP As TypedPairFast(Of Integer, Decimal) = BAR5128.tpKeys(i)
                                    Dim b As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me, TP, Nothing)
                                    If IsNothing(Profile_JarrModList) OrElse Profile_JarrModList(TP.First).InStatus OrElse Not ProfileInstatH(TP.Second) Then
                                        ' Only the fields selected by SelJ are flagged, or every
                                        ' field when there is no list; e.g. with h_FLD_UB = 3 and
                                        ' SelJ = {1,0,1,0}, fields 0 and 2 get Bits set and their
                                        ' wrecX value cleared.
                                        For fld As Integer = 0 To h_FLD_UB
                                            If IsNothing(Profile_JarrModList) OrElse Profile_JarrModList(TP.First).SelJ(fld) = 1 Then
                                                b.Bits(fld) = True
                                                b.wrecX(fld) = Nothing
                                            End If
                                        Next
                                    End If
                                Next
                            Else
                                ' Same flagging as the HUGE branch, with Double-hashed keys from
                                ' BAR5064.
                                For i As Integer = 0 To BAR5064.Count - 1
                                    Dim TP As TypedPairFast(Of Integer, Double) = BAR5064.tpKeys(i)
                                    Dim b As WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType = ClusterModule.GetMyBitsAndValues(oStm, Me, TP, Nothing)
                                    If IsNothing(Profile_JarrModList) OrElse Profile_JarrModList(TP.First).InStatus OrElse Not ProfileInstatH(TP.Second) Then
                                        For fld As Integer = 0 To h_FLD_UB
                                            If IsNothing(Profile_JarrModList) OrElse Profile_JarrModList(TP.First).SelJ(fld) = 1 Then
                                                b.Bits(fld) = True
                                                b.wrecX(fld) = Nothing
                                            End If
                                        Next
                                    End If
                                Next
                            End If
                        Else
                            ' Non-profiled cubes replace their delta dictionary outright, under
                            ' SLK_KLS so other users of the shared delta cubes do not see a
                            ' half-built dictionary.
                            SyncLock oDtb.SLK_KLS
                                Dim tmpCubes As WCF_ServiceObjectTypes.KLSdeltaCubesType
                                ' AntiCamera picks the stream's own delta cubes instead of the
                                ' database-level ones.
                                If oStm.AntiCamera Then
                                    tmpCubes = oStm.KLSdeltaCubes
                                Else
                                    tmpCubes = oDtb.KLSdeltaCubes
                                End If

                                If EngineBit = EngineBit.HUGE Then
                                    ' The new dictionary holds one sentinel entry keyed (-1, -1),
                                    ' built with h_FLD_UB and True.
                                    tmpCubes.iDDv128(iDDv) = New Dictionary(Of TypedPairFast(Of Integer, Decimal), WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType)
                                    Dim tp As New TypedPairFast(Of Integer, Decimal)(-1I, -1D)
                                    tmpCubes.iDDv128(iDDv).Add(tp, New WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType(h_FLD_UB, True))
                                ElseIf EngineBit = EngineBit.Large64 Then
                                    tmpCubes.iDDv064(iDDv) = New Dictionary(Of TypedPairFast(Of Integer, Double), WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType)
                                    Dim tp As New TypedPairFast(Of Integer, Double)(-1I, -1R)
                                    tmpCubes.iDDv064(iDDv).Add(tp, New WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType(h_FLD_UB, True))
                                Else
                                    ' In tensor mode each map index gets a dictionary whose single
                                    ' key is an empty UInt32 array mapped to an empty inner
                                    ' dictionary.
                                    If tenMode > 0 Then
                                        Dim eIDs As UInt32() = {}
                                        For iMap0 As Short = 0 To oDtb.MAPSnr0
                                            tmpCubes.iDDvTEN(iMap0)(iDDv) = New Dictionary(Of UInt32(), Dictionary(Of Integer, WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType))
                                            tmpCubes.iDDvTEN(iMap0)(iDDv).Add(eIDs, New Dictionary(Of Integer, WCF_ServiceObjectTypes.DeltaCubeBitsAndValuesType))
                                        Next
                                    End If
                                End If
                            End SyncLock
                        End If
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' With InRAMok, b5pos is an index into the list and BR is not touched, so it may be
        ''' Nothing; otherwise b5pos is a byte offset. The file record is h_FLD_UB_bytes+1 flag
        ''' bytes, an Int16 upper bound, then that many plus one Singles. E.g. h_FLD_UB_bytes = 1
        ''' gives 2 bytes (a 16-bit BitArray), and a bound of 2 gives 3 Singles, so the record is 16
        ''' bytes. A bound of -1 gives an empty vals array.
        ''' </summary>
        Public Function BAR5lstSget(b5pos As Long, BR As BinaryReader) As BAR5typeS
            If InRAMok Then
                Return BAR5lstS(b5pos)
            Else
                Dim retVal As New BAR5typeS(CShort(h_FLD_UB_bytes))
                Dim mBytes() As Byte = New [Byte](h_FLD_UB_bytes) {}
                BR.BaseStream.Position = b5pos
                For i As Short = 0 To CShort(h_FLD_UB_bytes)
                    mBytes(i) = BR.ReadByte()
                Next
                retVal.BitArr = New BitArray(mBytes)
                ' The stored value is an upper bound, not a count, so ReDim and the loop both run
                ' to it inclusively.
                Dim vals_Ubound As Short = BR.ReadInt16

                ReDim retVal.vals(vals_Ubound)
                For i As Short = 0 To vals_Ubound
                    retVal.vals(i) = BR.ReadSingle
                Next
                Return retVal
            End If
        End Function

        ''' <summary>
        ''' Same layout as the Single reader, but with 8-byte Doubles, so records with the same
        ''' bound are twice as long in their value part.
        ''' </summary>
        Public Function BAR5lstDget(b5pos As Long, BR As BinaryReader) As BAR5typeD
            If InRAMok Then
                Return BAR5lstD(b5pos)
            Else
                Dim retVal As New BAR5typeD(CShort(h_FLD_UB_bytes))
                Dim mBytes() As Byte = New [Byte](h_FLD_UB_bytes) {}
                BR.BaseStream.Position = b5pos
                For i As Short = 0 To CShort(h_FLD_UB_bytes)
                    mBytes(i) = BR.ReadByte()
                Next
                retVal.BitArr = New BitArray(mBytes)
                Dim vals_Ubound As Short = BR.ReadInt16

                ReDim retVal.vals(vals_Ubound)
                For i As Short = 0 To vals_Ubound
                    retVal.vals(i) = BR.ReadDouble
                Next
                Return retVal
            End If
        End Function

        ''' <summary>
        ''' The flag bytes are copied raw into bits instead of being wrapped in a BitArray, and the
        ''' values are Int16. The RAM path narrows b5pos to Integer for the List index.
        ''' </summary>
        Public Function BAR5lstIget(b5pos As Long, BR As BinaryReader) As BAR5typeI
            If InRAMok Then
                Return BAR5lstI(CInt(b5pos))
            Else
                Dim retVal As New BAR5typeI(CShort(h_FLD_UB_bytes))
                BR.BaseStream.Position = b5pos
                For i As Short = 0 To CShort(h_FLD_UB_bytes)
                    retVal.bits(i) = BR.ReadByte()
                Next
                Dim vals_Ubound As Short = BR.ReadInt16

                ReDim retVal.vals(vals_Ubound)
                For i As Short = 0 To vals_Ubound
                    retVal.vals(i) = BR.ReadInt16
                Next
                Return retVal
            End If
        End Function

        ''' <summary>
        ''' Same layout and Double values as the D reader, but the result goes into a BAR5typeC.
        ''' </summary>
        Public Function BAR5lstCget(b5pos As Long, BR As BinaryReader) As BAR5typeC
            If InRAMok Then
                Return BAR5lstC(b5pos)
            Else
                Dim retVal As New BAR5typeC(CShort(h_FLD_UB_bytes))
                Dim mBytes() As Byte = New [Byte](h_FLD_UB_bytes) {}
                BR.BaseStream.Position = b5pos
                For i As Short = 0 To CShort(h_FLD_UB_bytes)
                    mBytes(i) = BR.ReadByte()
                Next
                retVal.BitArr = New BitArray(mBytes)
                Dim vals_Ubound As Short = BR.ReadInt16

                ReDim retVal.vals(vals_Ubound)
                For i As Short = 0 To vals_Ubound
                    retVal.vals(i) = BR.ReadDouble
                Next
                Return retVal
            End If
        End Function

        ''' <summary>
        ''' Values are BinaryReader length-prefixed strings, so records vary in size and can only be
        ''' reached by their stored offset.
        ''' </summary>
        Public Function BAR5lstT1get(b5pos As Long, BR As BinaryReader) As BAR5typeT1
            If InRAMok Then
                Return BAR5lstT1(CInt(b5pos))
            Else
                Dim retVal As New BAR5typeT1(CShort(h_FLD_UB_bytes))
                BR.BaseStream.Position = b5pos
                For i As Short = 0 To CShort(h_FLD_UB_bytes)
                    retVal.bits(i) = BR.ReadByte()
                Next
                Dim vals_Ubound As Short = BR.ReadInt16

                ReDim retVal.vals(vals_Ubound)
                For i As Short = 0 To vals_Ubound
                    retVal.vals(i) = BR.ReadString
                Next
                Return retVal
            End If
        End Function

        ''' <summary>
        ''' Dates are stored as OLE Automation Doubles and turned back into DateTime with
        ''' FromOADate.
        ''' </summary>
        Public Function BAR5lstGget(b5pos As Long, BR As BinaryReader) As BAR5typeG
            If InRAMok Then
                Return BAR5lstG(CInt(b5pos))
            Else
                Dim retVal As New BAR5typeG(CShort(h_FLD_UB_bytes))
                BR.BaseStream.Position = b5pos
                For i As Short = 0 To CShort(h_FLD_UB_bytes)
                    retVal.bits(i) = BR.ReadByte()
                Next
                Dim vals_Ubound As Short = BR.ReadInt16

                ReDim retVal.vals(vals_Ubound)
                For i As Short = 0 To vals_Ubound
                    retVal.vals(i) = DateTime.FromOADate(BR.ReadDouble)
                Next
                Return retVal
            End If
        End Function

        ''' <summary>
        ''' T3 records have no value array: after the flag bytes comes one Int32 page index.
        ''' </summary>
        Public Function BAR5lstT3get(b5pos As Long, BR As BinaryReader) As BAR5typeT3
            If InRAMok Then
                Return BAR5lstT3(CInt(b5pos))
            Else
                Dim retVal As New BAR5typeT3(CShort(h_FLD_UB_bytes))
                BR.BaseStream.Position = b5pos
                For i As Short = 0 To CShort(h_FLD_UB_bytes)
                    retVal.bits(i) = BR.ReadByte()
                Next
                retVal.pagIdx = BR.ReadInt32()
                Return retVal
            End If
        End Function

        ''' <summary>
        ''' Bit records hold only flag bytes. In RAM, MxDynRunning switches to the MxDyn list, so
        ''' the same index can give different records.
        ''' </summary>
        Public Function BAR5lstBitget(b5pos As Long, BR As BinaryReader) As BAR5typeBit
            If InRAMok Then
                If MxDynRunning Then
                    Return BAR5lstBitMxDyn(CInt(b5pos))
                Else
                    Return BAR5lstBit(CInt(b5pos))
                End If
            Else
                Dim retVal As New BAR5typeBit(CShort(h_FLD_UB_bytes))
                BR.BaseStream.Position = b5pos
                For i As Short = 0 To CShort(h_FLD_UB_bytes)
                    retVal.bits(i) = BR.ReadByte()
                Next
                Return retVal
            End If
        End Function

        ''' <summary>
        ''' Walks the dimensions from nrd down to nrj+1, decoding only those whose DDe entry exceeds
        ''' K_MAX_ITEMS_NOT_SPARSE. The top dimension's 1-based coordinate is trunc(hash / dmk(n)) +
        ''' 1; lower ones first remove the part above dmk(n+1). E.g. dmk(n) = 10, dmk(n+1) = 100,
        ''' hash = 1234: 1234 − 12·100 = 34, trunc(34/10) = 3, coordinate 4.
        ''' </summary>
        Public Function ProfileInstatH(hash As Decimal) As Boolean
            Dim DDeCoordinate As Decimal

            For n As Integer = Dims.nrd To Dims.nrj + 1 Step -1
                If Dims.DDe(n) > K_MAX_ITEMS_NOT_SPARSE Then
                    If n = Dims.nrd Then
                        DDeCoordinate = Math.Truncate(hash / Dims.dmk(n)) + 1
                    Else
                        DDeCoordinate = Math.Truncate((hash - Math.Truncate(hash / Dims.dmk(n + 1)) * Dims.dmk(n + 1)) / Dims.dmk(n)) + 1
                    End If
                    ' A coordinate outside xMin..xMax, or whose profile bit is off, rejects the
                    ' hash; Return Nothing in a Boolean function yields False.
                    If DDeCoordinate > oDtb.DDe(Dims.DDe(n)).xMax OrElse
                    DDeCoordinate < oDtb.DDe(Dims.DDe(n)).xMin OrElse
                    Not oDtb.Profile(Dims.DDe(n)).DDeBitArray(CInt(DDeCoordinate)) Then

                        Return Nothing
                    End If
                End If
            Next
            ' True when every decoded coordinate passes, and also when no dimension qualifies for
            ' decoding.
            Return True
        End Function

        ''' <summary>
        ''' Same decoding for Double hashes, with the coordinate held as Long after CLng.
        ''' </summary>
        Public Function ProfileInstatH(hash As Double) As Boolean
            Dim DDeCoordinate As Long

            For n As Integer = Dims.nrd To Dims.nrj + 1 Step -1
                If Dims.DDe(n) > K_MAX_ITEMS_NOT_SPARSE Then
                    If n = Dims.nrd Then
                        DDeCoordinate = CLng((Math.Truncate(hash / CDbl(Dims.dmk(n))) + 1))
                    Else
                        DDeCoordinate = CLng((Math.Truncate((hash - Math.Truncate(hash / CDbl(Dims.dmk(n + 1))) * CDbl(Dims.dmk(n + 1))) / CDbl(Dims.dmk(n))) + 1))
                    End If
                    If DDeCoordinate > oDtb.DDe(Dims.DDe(n)).xMax OrElse
                    DDeCoordinate < oDtb.DDe(Dims.DDe(n)).xMin OrElse
                    Not oDtb.Profile(Dims.DDe(n)).DDeBitArray(CInt(DDeCoordinate)) Then
                        Return Nothing
                    End If
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Protected cubes (prot &lt;&gt; 0) always count as non-empty, and any exception counts as
        ''' empty. CheckJustFiles skips the record count and the in-memory dictionaries, so only
        ''' files on disk decide.
        ''' </summary>
        Public Function IsEmpty(Optional CheckJustFiles As Boolean = False) As Boolean

            Try
                If prot = 0 Then
                    If Not CheckJustFiles AndAlso GetNrRec(0) > 0 Then Return False
                    ' Tensor mode is non-empty if any map's D file exists, if any variance file (D
                    ' file name plus the mode's identifier) exists, or if any baseline or variance
                    ' dictionary has entries.
                    If tenMode > 0 Then
                        For i As Short = 0 To oDtb.MAPSnr0
                            If FileExists(MAPSfilenameD(i)) Then Return False
                        Next
                        If tenVarianceList.Count > 0 Then
                            For i As Short = 0 To oDtb.MAPSnr0
                                For Each vm As VarianceModeEnum In tenVarianceList
                                    If FileExists(MAPSfilenameD(i) & VarianceFileIdentifier(vm)) Then Return False
                                Next
                            Next
                        End If
                        If Not CheckJustFiles Then
                            ' Reached only after the file checks, so a missing or empty BAR5TEN
                            ' means empty only when no files were found.
                            If IsNothing(BAR5TEN) OrElse IsNothing(BAR5TEN.tenDICS) OrElse (BAR5TEN.tenDICS.Count = 0 AndAlso tenVarianceList.Count = 0) Then Return True
                            For i As Short = 0 To oDtb.MAPSnr0
                                If Not IsNothing(BAR5TEN.tenDICS(i)) Then
                                    If BAR5TEN.tenDICS(i).Count > 0 Then Return False
                                End If
                            Next
                            If tenVarianceList.Count > 0 Then
                                For i As Short = 0 To oDtb.MAPSnr0
                                    For Each vm As VarianceModeEnum In tenVarianceList
                                        If Not IsNothing(BAR5TEN.tenDICS_VAR(i)) Then
                                            If BAR5TEN.tenDICS_VAR(i)(vm).Count > 0 Then Return False
                                        End If
                                    Next
                                Next
                            End If
                        End If
                        Return True
                    Else
                        ' Outside tensor mode an existing BAR5filename is enough; the record count
                        ' was already checked at the top.
                        If FileExists(BAR5filename) Then Return False
                    End If
                Else
                    Return False
                End If
                Return True
            Catch
                Return True
            End Try

        End Function

        ''' <summary>
        ''' BaseLine goes to the general check; other modes look only at that mode's in-memory
        ''' variance dictionaries, and a missing BAR5TEN raises and so returns True.
        ''' </summary>
        Public Function IsEmpty(VarMode As VarianceModeEnum) As Boolean
            If VarMode = VarianceModeEnum.BaseLine Then Return IsEmpty()
            Try
                If prot = 0 Then
                    For i As Short = 0 To oDtb.MAPSnr0
                        If Not IsNothing(BAR5TEN.tenDICS_VAR(i)) Then
                            If BAR5TEN.tenDICS_VAR(i)(VarMode).Count > 0 Then Return False
                        End If
                    Next
                Else
                    Return False
                End If
                Return True
            Catch ex As Exception
                Return True
            End Try
        End Function


        ''' <summary>
        ''' Returns Nothing in tensor mode, when data is in RAM, when the cube is empty or
        ''' protected, and on any open failure, so the file paths of the readers need a non-Nothing
        ''' result. The three arguments go straight to File.Open, and the caller owns the reader and
        ''' its stream.
        ''' </summary>
        Public Function GetBR(FileMode, FileAccess, FileShare) As BinaryReader
            If tenMode > 0 Then Return Nothing
            Dim CODc As Boolean = False
            Try
                If Not InRAMok AndAlso Not IsEmpty() Then
                    If prot = 0 Then
                        ' When cubes-on-demand loading is active the file may not have arrived
                        ' yet, so its existence is checked; otherwise a non-empty cube is assumed
                        ' to have its file.
                        If Not DB10params.CubesOnDemand.Loading Then
                            CODc = True
                        Else
                            CODc = FileExists(BAR5filename)
                        End If
                    End If
                End If
                If CODc Then
                    Return New BinaryReader(File.Open(BAR5filename, FileMode, FileAccess, FileShare))
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The loops reuse iMap0, so the count always covers maps 0 to MAPSnr0 whatever the
        ''' argument. Baseline counts come from the database-level HtenDICS for this idx, variance
        ''' counts from BAR5TEN.tenDICS_VAR. An EngineBit value matching no case, or any exception,
        ''' gives 0.
        ''' </summary>
        Public Function GetNrRec(Optional iMap0 As Short = 0, Optional VarMode As VarianceModeEnum = VarianceModeEnum.BaseLine) As Integer
            Dim retVal As Integer = 0
            Try
                Select Case EngineBit
                    Case Is >= K_MAX_ITEMS_NOT_SPARSE
                        If VarMode = VarianceModeEnum.BaseLine Then
                            If IsNothing(oDtb.HtenDICS(idx)) OrElse oDtb.HtenDICS(idx).Count = 0 OrElse IsNothing(oDtb.HtenDICS(idx)(0)) Then Return 0
                            retVal = 0
                            For iMap0 = 0 To oDtb.MAPSnr0
                                retVal += oDtb.HtenDICS(idx)(iMap0).Count
                            Next
                        Else
                            retVal = 0
                            For iMap0 = 0 To oDtb.MAPSnr0
                                If Not IsNothing(BAR5TEN.tenDICS_VAR(iMap0)(VarMode)) Then
                                    If BAR5TEN.tenDICS_VAR(iMap0)(VarMode).Count <> 0 Then retVal += BAR5TEN.tenDICS_VAR(iMap0)(VarMode).Count
                                End If
                            Next
                        End If
                    ' HUGE and Large64 count the keys of the single index dictionary; VarMode
                    ' plays no part here.
                    Case EngineBit.HUGE
                        retVal = BAR5128.Count
                    Case EngineBit.Large64
                        retVal = BAR5064.Count
                End Select
            Catch ex As Exception
                retVal = 0
            End Try

            Return retVal
        End Function

        ''' <summary>
        ''' Linear scan of the keys; MxDynRunning compares against the MxDyn dictionary but still
        ''' takes its keys from BAR5128. With no match, the function ends without Return and gives
        ''' the default value of TypedPairFast.
        ''' </summary>
        Public Function GetTPbyValue128(pos As Long) As TypedPairFast(Of Integer, Decimal)
            If MxDynRunning Then
                For i As Integer = 0 To BAR5128.Count - 1
                    Dim TP As TypedPairFast(Of Integer, Decimal) = BAR5128.tpKeys(i)
                    If BAR5128MxDyn(TP) = pos Then Return TP
                Next
            Else
                For i As Integer = 0 To BAR5128.Count - 1
                    Dim TP As TypedPairFast(Of Integer, Decimal) = BAR5128.tpKeys(i)
                    If BAR5128(TP) = pos Then Return TP
                Next
            End If
        End Function

        ''' <summary>
        ''' Same reverse lookup for Double-hashed keys, with the same default result when nothing
        ''' matches.
        ''' </summary>
        Public Function GetTPbyValue064(pos As Long) As TypedPairFast(Of Integer, Double)
            If MxDynRunning Then
                For i As Integer = 0 To BAR5064.Count - 1
                    Dim TP As TypedPairFast(Of Integer, Double) = BAR5064.tpKeys(i)
                    If BAR5064MxDyn(TP) = pos Then Return TP
                Next
            Else
                For i As Integer = 0 To BAR5064.Count - 1
                    Dim TP As TypedPairFast(Of Integer, Double) = BAR5064.tpKeys(i)
                    If BAR5064(TP) = pos Then Return TP
                Next
            End If
        End Function

    End Class

End Module
