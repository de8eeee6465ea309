' Decodes one data variable's compact, bit-masked value records into dense per-field arrays.
' GT1_FillValsD unpacks a single record into BAR5dataType slots and returns them. The three fill
' routines each run on a background task, walk every position key of one map, and write one double
' array per target map and layout block into the shared BAR5TEN nested dictionary (position, then
' target map, then per-block list). TEN_FillDo1 writes at the position itself, TEN_FillDo2 moves
' the first coordinate back by a per-value time lag, and TEN_FillDo3 moves it back by a fixed
' Delta, while TEN_FillDo4 only forwards its arguments to a task. In every decoder, a set bit i
' means field i takes the next packed value, so results appear in BAR5TEN only once the returned
' task has run.
Imports System.Collections.Generic
Imports BoardSharedStructures
Imports BoardUtilities
Imports COMMON_TYPES_NET
Imports TYPES_DB
Imports TYPES_Layout
Imports Z_Test

''' <summary>
''' Apart from GT1_FillValsD, the members below return nothing useful and instead update BAR5TEN,
''' reading JarrModListTgtTEN, TimeLag, DDeSelA and oLay, all declared outside these methods.
''' </summary>
Public Module JOB_02

    Partial Public NotInheritable Class JLayClass

#Region "TEN"

        ''' <summary>
        ''' Returns one BAR5dataType per field index 0..h_FLD_UB, filled from the record at b5pos in
        ''' the list that matches oDDv.typ. Values are packed: only fields whose bit is set have a
        ''' value, in field order. Example: bits 1,0,1 with vals {4,8} give field 0 = 4, field 1
        ''' untouched, field 2 = 8.
        ''' </summary>
        Private Function GT1_FillValsD(oDDv As DDvType, b5pos As Long) As BAR5dataType()
            '''################################################################################################################
            '''GATHER date for GRAPH TYPE 1 (Curve)
            '''Oltre a prendere il BAR5 sullo specifico DDv prende anche fattori D che devono essere gatherati (come selettore parallelo)
            '''################################################################################################################  
            Dim old_VALS() As BAR5dataType = New BAR5dataType(oDDv.h_FLD_UB) {}

            Dim dFi As Int16
            ' Counts packed values consumed, not fields; starting at -1 makes the first set bit
            ' read vals(0).
            Dim Nvals As Int16 = -1
            ' Every slot gets a new instance before decoding, so fields with a clear bit, and all
            ' fields when typ matches no Case (for example 6), come back as fresh default entries.
            For dFi = 0 To oDDv.h_FLD_UB
                old_VALS(dFi) = New BAR5dataType()
            Next

            ' Picks the record list and target slot: typ 1 and 2 copy into TypeD as they are, 3
            ' converts integers to Double, 4 divides by 10000, 5 fills TypeT1, 7 fills TypeG; any
            ' other typ returns the defaulted array.
            Select Case oDDv.typ
                Case 1
                    Dim b5st As BAR5typeS = oDDv.BAR5lstS(b5pos)
                    Dim BarrAbs As BitArray = b5st.BitArr
                    ' Bits are read only for the first h_FLD_NR fields, so any slot from h_FLD_NR
                    ' up to h_FLD_UB keeps its default.
                    For dFi = 0 To CInt(oDDv.h_FLD_NR - 1)
                        If BarrAbs(dFi) Then
                            Nvals += 1
                            old_VALS(dFi).TypeD = b5st.vals(Nvals)
                        End If
                    Next
                Case 2
                    Dim b5dt As BAR5typeD = oDDv.BAR5lstD(b5pos)
                    Dim BarrAbs As BitArray = b5dt.BitArr
                    For dFi = 0 To CInt(oDDv.h_FLD_NR - 1)
                        If BarrAbs(dFi) Then
                            Nvals += 1
                            old_VALS(dFi).TypeD = b5dt.vals(Nvals)
                        End If
                    Next
                Case 3
                    Dim b5it As BAR5typeI = oDDv.BAR5lstI(CInt(b5pos))
                    ' Types 3, 5 and 7 build a new BitArray from the record's bits, while types 1,
                    ' 2 and 4 index the record's stored BitArr directly.
                    Dim BarrAbs As New BitArray(b5it.bits) 'NON riutilizza il valore in memoria della posizione
                    For dFi = 0 To CInt(oDDv.h_FLD_NR - 1)
                        If BarrAbs(dFi) Then
                            Nvals += 1
                            old_VALS(dFi).TypeD = CDbl(b5it.vals(Nvals))  'Double -> uso VALS
                        End If
                    Next
                Case 4
                    Dim b5cn As BAR5typeC = oDDv.BAR5lstC(b5pos)
                    Dim BarrAbs As BitArray = b5cn.BitArr
                    For dFi = 0 To CInt(oDDv.h_FLD_NR - 1)
                        If BarrAbs(dFi) Then
                            Nvals += 1
                            ' Scales the stored number down by 10000, e.g. a stored 123456 becomes
                            ' 12.3456.
                            old_VALS(dFi).TypeD = b5cn.vals(Nvals) / 10000   'Decimal len 8
                        End If
                    Next
                Case 5
                    Dim b5t1 As BAR5typeT1 = oDDv.BAR5lstT1(CInt(b5pos))
                    Dim BarrAbs As New BitArray(b5t1.bits) 'NON riutilizza il valore in memorie della posizione
                    For dFi = 0 To CInt(oDDv.h_FLD_NR - 1)
                        If BarrAbs(dFi) Then
                            Nvals += 1
                            ' TypeT1 receives the packed value with no numeric conversion, unlike
                            ' the TypeD cases.
                            old_VALS(dFi).TypeT1 = b5t1.vals(Nvals)
                        End If
                    Next
                Case 7
                    Dim b5ag As BAR5typeG = oDDv.BAR5lstG(CInt(b5pos))
                    Dim BarrAbs As New BitArray(b5ag.bits) 'NON riutilizza il valore in memoria della posizione
                    For dFi = 0 To CInt(oDDv.h_FLD_NR - 1)
                        If BarrAbs(dFi) Then
                            Nvals += 1
                            ' TypeG likewise keeps the record's own value type.
                            old_VALS(dFi).TypeG = b5ag.vals(Nvals)
                        End If
                    Next
            End Select


            Return old_VALS

        End Function


#Region "Fill"
        ''' <summary>
        ''' Schedules TEN_FillDo1iMap with Task.Factory.StartNew and returns at once; the lambda
        ''' captures the three arguments, and BAR5TEN changes only as that task runs, so a caller
        ''' waits on the task before reading it.
        ''' </summary>
        Public Function TEN_FillDo1(ByVal iMap0 As Int16, ByVal oDDv As DDvType, ByVal iBlkPointer As Int16) As System.Threading.Tasks.Task
            Return Task.Factory.StartNew(Sub() TEN_FillDo1iMap(iMap0, oDDv, iBlkPointer))
        End Function
        ''' <summary>
        ''' For each position of map iMap0 that InstatH accepts, decodes every chapter of its page
        ''' into a double array and stores it in BAR5TEN(iMap0)(position)(target map) at list index
        ''' iBlkPointer. Missing position and target-map entries are created on demand with
        ''' per-block defaults, so repeated calls with different iBlkPointer values fill different
        ''' blocks of the same list.
        ''' </summary>
        Private Sub TEN_FillDo1iMap(ByVal iMap0 As Int16, ByVal oDDv As DDvType, ByVal iBlkPointer As Int16)


            ' The keys are copied into a list first, so the loop walks a snapshot instead of
            ' enumerating the dictionary returned by tenDICS_ASK.
            Dim l_dic = New List(Of UInt32())
            l_dic.AddRange(oDDv.BAR5TEN.tenDICS_ASK(iMap0, VarianceModeEnum.normal).Keys)
            For Each wrkPOS As UInt32() In l_dic

                ' Positions rejected by InstatH against oDDv.Dims are skipped entirely and get no
                ' BAR5TEN entry from this call.
                If InstatH(oDDv.Dims, wrkPOS) Then

                    ' The key taken from tenDICS_ASK is expected to exist in tenDICS(iMap0) as
                    ' well; its value selects which page to read.
                    Dim b5pos As UInt32 = oDDv.BAR5TEN.tenDICS(iMap0)(wrkPOS)
                    Select Case oDDv.typ
                        Case Is = 1
                            '###############################################################################              
                            Dim oPage As BAR5TENpageTypeS = oDDv.BAR5TEN.PageGet_S(iMap0, b5pos, VarianceModeEnum.normal)
                            '##############################################################################
                            For Each wrkMap2 As Integer In oPage.cptr.Keys
                                ' Chapters for target maps whose JarrModListTgtTEN entry is not
                                ' InStatus are ignored, so those maps never get a slot under this
                                ' position.
                                If Not JarrModListTgtTEN(iMap0)(wrkMap2).InStatus Then Continue For
                                ' The position entry is created lazily, only when at least one
                                ' in-status chapter exists for it.
                                If Not BAR5TEN(iMap0).ContainsKey(wrkPOS) Then
                                    BAR5TEN(iMap0).Add(wrkPOS, New Dictionary(Of Integer, List(Of Double())))
                                End If
                                If Not BAR5TEN(iMap0)(wrkPOS).ContainsKey(wrkMap2) Then
                                    BAR5TEN(iMap0)(wrkPOS)(wrkMap2) = New List(Of Double())
                                    ' Default list holds one entry per block 1..BlockNr in that
                                    ' order, so block k sits at index k-1: Nothing where the
                                    ' block's DDv is 0, otherwise a zero array of h_FLD_UB+1
                                    ' doubles. Example: BlockNr 3 with block 2 at DDv 0 gives
                                    ' {zeros, Nothing, zeros}.
                                    Dim lstDoublesDefault As New List(Of Double())
                                    For iBlock As Int16 = 1 To oLay.BlockNr
                                        If oLay.Block(iBlock).DDv = 0 Then
                                            lstDoublesDefault.Add(Nothing)
                                        Else
                                            Dim arrDoubleDefault() As Double = New Double(oDDv.h_FLD_UB) {}
                                            lstDoublesDefault.Add(arrDoubleDefault)
                                        End If
                                    Next
                                    BAR5TEN(iMap0)(wrkPOS)(wrkMap2) = lstDoublesDefault
                                End If

                                ' A fresh array per chapter; fields with a clear bit stay 0.0, so
                                ' an absent field reads the same as a stored zero.
                                Dim arrDoubleRecord() As Double = New Double(oDDv.h_FLD_UB) {}
                                Dim myBAR5TEN As BAR5TENchapterTypeS = oPage.cptr(wrkMap2)
                                Dim bitArr As BitArray = myBAR5TEN.bits
                                Dim NVals As Int16 = -1

                                ' Walks all h_FLD_UB+1 fields. Example: bits 0,1,1,0 with vals
                                ' {7,9} give {0,7,9,0}.
                                For dFi As Int16 = 0 To CInt(oDDv.h_FLD_UB)
                                    If bitArr(dFi) Then
                                        NVals += 1
                                        arrDoubleRecord(dFi) = myBAR5TEN.vals(NVals)
                                    End If
                                Next
                                ' Replaces only this block's slot, leaving slots written by calls
                                ' with other iBlkPointer values. iBlkPointer must be within
                                ' 0..BlockNr-1 or the list indexer throws.
                                BAR5TEN(iMap0)(wrkPOS)(wrkMap2)(iBlkPointer) = arrDoubleRecord

                            Next

                            '#################################################################################################################################
                        Case 2, 4
                            '###############################################################################
                            Dim oPage As BAR5TENpageTypeD = oDDv.BAR5TEN.PageGet_D(iMap0, b5pos, VarianceModeEnum.normal)
                            '##############################################################################
                            For Each wrkMap2 As Integer In oPage.cptr.Keys
                                ' The D page serves both typ 2 and typ 4; values are copied
                                ' unscaled here, without the division by 10000 that GT1_FillValsD
                                ' applies to typ 4.
                                If Not JarrModListTgtTEN(iMap0)(wrkMap2).InStatus Then Continue For
                                If Not BAR5TEN(iMap0).ContainsKey(wrkPOS) Then
                                    BAR5TEN(iMap0).Add(wrkPOS, New Dictionary(Of Integer, List(Of Double())))
                                End If
                                ' Same default layout as the S case: one entry per layout block,
                                ' Nothing for blocks with DDv 0.
                                If Not BAR5TEN(iMap0)(wrkPOS).ContainsKey(wrkMap2) Then
                                    BAR5TEN(iMap0)(wrkPOS)(wrkMap2) = New List(Of Double())
                                    Dim lstDoublesDefault As New List(Of Double())
                                    For iBlock As Int16 = 1 To oLay.BlockNr
                                        If oLay.Block(iBlock).DDv = 0 Then
                                            lstDoublesDefault.Add(Nothing)
                                        Else
                                            Dim arrDoubleDefault() As Double = New Double(oDDv.h_FLD_UB) {}
                                            lstDoublesDefault.Add(arrDoubleDefault)
                                        End If
                                    Next
                                    BAR5TEN(iMap0)(wrkPOS)(wrkMap2) = lstDoublesDefault
                                End If

                                Dim arrDoubleRecord() As Double = New Double(oDDv.h_FLD_UB) {}
                                Dim myBAR5TEN As BAR5TENchapterTypeD = oPage.cptr(wrkMap2)
                                Dim bitArr As BitArray = myBAR5TEN.bits
                                Dim NVals As Int16 = -1
                                For dFi As Int16 = 0 To CInt(oDDv.h_FLD_UB)
                                    If bitArr(dFi) Then
                                        NVals += 1
                                        arrDoubleRecord(dFi) = myBAR5TEN.vals(NVals)
                                    End If
                                Next
                                ' The decoded D record goes into the same per-block slot as in the
                                ' S case.
                                BAR5TEN(iMap0)(wrkPOS)(wrkMap2)(iBlkPointer) = arrDoubleRecord

                            Next
                            '#################################################################################################################################
                        Case 3
                            '###############################################################################
                            Dim oPage As BAR5TENpageTypeI = oDDv.BAR5TEN.PageGet_I(iMap0, b5pos)
                            '##############################################################################
                            For Each wrkMap2 As Integer In oPage.cptr.Keys
                                If Not JarrModListTgtTEN(iMap0)(wrkMap2).InStatus Then Continue For
                                If Not BAR5TEN(iMap0).ContainsKey(wrkPOS) Then
                                    BAR5TEN(iMap0).Add(wrkPOS, New Dictionary(Of Integer, List(Of Double())))
                                End If
                                ' Default per-block list, created only the first time this
                                ' position and target map meet.
                                If Not BAR5TEN(iMap0)(wrkPOS).ContainsKey(wrkMap2) Then
                                    BAR5TEN(iMap0)(wrkPOS)(wrkMap2) = New List(Of Double())
                                    Dim lstDoublesDefault As New List(Of Double())
                                    For iBlock As Int16 = 1 To oLay.BlockNr
                                        If oLay.Block(iBlock).DDv = 0 Then
                                            lstDoublesDefault.Add(Nothing)
                                        Else
                                            Dim arrDoubleDefault() As Double = New Double(oDDv.h_FLD_UB) {}
                                            lstDoublesDefault.Add(arrDoubleDefault)
                                        End If
                                    Next
                                    BAR5TEN(iMap0)(wrkPOS)(wrkMap2) = lstDoublesDefault
                                End If

                                Dim arrDoubleRecord() As Double = New Double(oDDv.h_FLD_UB) {}
                                Dim myBAR5TEN As BAR5TENchapterTypeI = oPage.cptr(wrkMap2)
                                Dim bitArr As BitArray = myBAR5TEN.bits
                                Dim NVals As Int16 = -1
                                For dFi As Int16 = 0 To CInt(oDDv.h_FLD_UB)
                                    If bitArr(dFi) Then
                                        NVals += 1
                                        arrDoubleRecord(dFi) = CDbl(myBAR5TEN.vals(NVals))  'conversione Int to Double
                                    End If
                                Next
                                ' Integer values land in the list as Doubles, so consumers see a
                                ' single element type whatever oDDv.typ is.
                                BAR5TEN(iMap0)(wrkPOS)(wrkMap2)(iBlkPointer) = arrDoubleRecord
                            Next
                            '#################################################################################################################################
                    End Select
                End If

            Next
        End Sub

        ''' <summary>
        ''' Runs TEN_FillDo2iMap on a new task and returns that task without waiting for it.
        ''' </summary>
        Public Function TEN_FillDo2(ByVal iMap0 As Int16, ByVal oDDv As DDvType, ByVal iBlkPointer As Int16) As System.Threading.Tasks.Task
            Return Task.Factory.StartNew(Sub() TEN_FillDo2iMap(iMap0, oDDv, iBlkPointer))
        End Function
        ''' <summary>
        ''' Like TEN_FillDo1iMap, but each decoded page is written under a shifted key: the first
        ''' coordinate moves back by TimeLag for that coordinate. Positions with no lag entry, a
        ''' zero lag, a zero DDeSelA flag at the lagged index, or a shifted coordinate below 1 are
        ''' skipped. The page is still read from the original, unshifted position.
        ''' </summary>
        Private Sub TEN_FillDo2iMap(ByVal iMap0 As Int16, ByVal oDDv As DDvType, ByVal iBlkPointer As Int16)

            Dim l_dic = New List(Of UInt32())
            l_dic.AddRange(oDDv.BAR5TEN.tenDICS_ASK(iMap0, VarianceModeEnum.normal).Keys)
            ' The shifted key is built in this copy rather than in wrkPOS, whose original value is
            ' still needed below as the tenDICS key.
            Dim l_dic2 As List(Of UInt32()) = Cloner.Clone(l_dic)

            ' Running index that pairs each wrkPOS with the entry at the same index of l_dic2.
            Dim wrkPosIncrement As Integer = -1
            For Each wrkPOS As UInt32() In l_dic
                wrkPosIncrement += 1

                Dim wrkPosDim As Integer = CInt(wrkPOS(0))

                Dim intLag As Integer
                ' Only first coordinates listed in TimeLag take part; any other position is
                ' skipped.
                If TimeLag.ContainsKey(wrkPosDim) Then
                    intLag = TimeLag(wrkPosDim)
                Else
                    Continue For
                End If
                ' A zero lag would target the position itself, which this routine does not write.
                If intLag = 0 Then Continue For
                ' Reads the DDeSelA row for oDDv.time at wrkPosDim + intLag and skips when it is
                ' 0. Example: wrkPOS(0) = 5 and lag 2 check index 7.
                If DDeSelA(oDDv.time)(wrkPosDim + intLag) = 0 Then Continue For
                ' UInt32 minus Integer is evaluated as Long here, so a lag larger than the
                ' coordinate yields a negative number that this test rejects rather than wrapping
                ' around.
                If wrkPOS(0) - intLag < 1 Then Continue For

                Dim wrkDidxTmp As UInt32() = l_dic2(wrkPosIncrement)
                ' Because of the check above, the value stored back into UInt32 is at least 1.
                ' Example: {5,2} with lag 2 becomes {3,2}.
                wrkDidxTmp(0) = wrkDidxTmp(0) - intLag

                Dim wrkDidx As UInt32() = wrkDidxTmp
                ' Membership is tested on the shifted key, because that is where the data will be
                ' stored.
                If InstatH(oDDv.Dims, wrkDidx) Then

                    ' The page comes from the unshifted position, so data from {5,2} ends up under
                    ' {3,2}.
                    Dim b5pos As UInt32 = oDDv.BAR5TEN.tenDICS(iMap0)(wrkPOS)
                    Select Case oDDv.typ
                        Case Is = 1
                            '###############################################################################              
                            Dim oPage As BAR5TENpageTypeS = oDDv.BAR5TEN.PageGet_S(iMap0, b5pos, VarianceModeEnum.normal)
                            '##############################################################################
                            For Each wrkMap2 As Integer In oPage.cptr.Keys
                                If Not JarrModListTgtTEN(iMap0)(wrkMap2).InStatus Then Continue For
                                ' Entries are created under the shifted key, which may or may not
                                ' already hold data from TEN_FillDo1.
                                If Not BAR5TEN(iMap0).ContainsKey(wrkDidx) Then

                                    BAR5TEN(iMap0).Add(wrkDidx, New Dictionary(Of Integer, List(Of Double())))
                                End If
                                ' Builds the per-block default list directly; blocks with DDv 0
                                ' get Nothing.
                                If Not BAR5TEN(iMap0)(wrkDidx).ContainsKey(wrkMap2) Then
                                    Dim lstDoublesDefault As New List(Of Double())
                                    For iBlock As Int16 = 1 To oLay.BlockNr
                                        If oLay.Block(iBlock).DDv = 0 Then
                                            lstDoublesDefault.Add(Nothing)
                                        Else
                                            Dim arrDoubleDefault() As Double = New Double(oDDv.h_FLD_UB) {}
                                            lstDoublesDefault.Add(arrDoubleDefault)
                                        End If
                                    Next
                                    BAR5TEN(iMap0)(wrkDidx)(wrkMap2) = lstDoublesDefault
                                End If

                                Dim arrDoubleRecord() As Double = New Double(oDDv.h_FLD_UB) {}
                                Dim myBAR5TEN As BAR5TENchapterTypeS = oPage.cptr(wrkMap2)
                                Dim bitArr As BitArray = myBAR5TEN.bits
                                Dim NVals As Int16 = -1

                                For dFi As Int16 = 0 To CInt(oDDv.h_FLD_UB)
                                    If bitArr(dFi) Then
                                        NVals += 1
                                        arrDoubleRecord(dFi) = myBAR5TEN.vals(NVals)
                                    End If
                                Next
                                ' Overwrites this block's slot under the shifted key; other
                                ' blocks' slots stay as they were.
                                BAR5TEN(iMap0)(wrkDidx)(wrkMap2)(iBlkPointer) = arrDoubleRecord

                            Next

                            '#################################################################################################################################
                        Case 2, 4
                            '###############################################################################
                            Dim oPage As BAR5TENpageTypeD = oDDv.BAR5TEN.PageGet_D(iMap0, b5pos, VarianceModeEnum.normal)
                            '##############################################################################
                            For Each wrkMap2 As Integer In oPage.cptr.Keys
                                ' Same skip rule for target maps that are not InStatus.
                                If Not JarrModListTgtTEN(iMap0)(wrkMap2).InStatus Then Continue For
                                If Not BAR5TEN(iMap0).ContainsKey(wrkDidx) Then
                                    BAR5TEN(iMap0).Add(wrkDidx, New Dictionary(Of Integer, List(Of Double())))
                                End If
                                ' Default list for a target map first seen under this shifted key.
                                If Not BAR5TEN(iMap0)(wrkDidx).ContainsKey(wrkMap2) Then
                                    Dim lstDoublesDefault As New List(Of Double())
                                    For iBlock As Int16 = 1 To oLay.BlockNr
                                        If oLay.Block(iBlock).DDv = 0 Then
                                            lstDoublesDefault.Add(Nothing)
                                        Else
                                            Dim arrDoubleDefault() As Double = New Double(oDDv.h_FLD_UB) {}
                                            lstDoublesDefault.Add(arrDoubleDefault)
                                        End If
                                    Next
                                    BAR5TEN(iMap0)(wrkDidx)(wrkMap2) = lstDoublesDefault
                                End If

                                Dim arrDoubleRecord() As Double = New Double(oDDv.h_FLD_UB) {}
                                Dim myBAR5TEN As BAR5TENchapterTypeD = oPage.cptr(wrkMap2)
                                Dim bitArr As BitArray = myBAR5TEN.bits
                                Dim NVals As Int16 = -1
                                For dFi As Int16 = 0 To CInt(oDDv.h_FLD_UB)
                                    If bitArr(dFi) Then
                                        NVals += 1
                                        arrDoubleRecord(dFi) = myBAR5TEN.vals(NVals)
                                    End If
                                Next
                                ' Stores the unscaled D values in the lagged slot.
                                BAR5TEN(iMap0)(wrkDidx)(wrkMap2)(iBlkPointer) = arrDoubleRecord

                            Next
                            '#################################################################################################################################
                        Case 3
                            '###############################################################################
                            Dim oPage As BAR5TENpageTypeI = oDDv.BAR5TEN.PageGet_I(iMap0, b5pos)
                            '##############################################################################
                            For Each wrkMap2 As Integer In oPage.cptr.Keys
                                If Not JarrModListTgtTEN(iMap0)(wrkMap2).InStatus Then Continue For
                                If Not BAR5TEN(iMap0).ContainsKey(wrkDidx) Then
                                    BAR5TEN(iMap0).Add(wrkDidx, New Dictionary(Of Integer, List(Of Double())))
                                End If
                                If Not BAR5TEN(iMap0)(wrkDidx).ContainsKey(wrkMap2) Then
                                    Dim lstDoublesDefault As New List(Of Double())
                                    For iBlock As Int16 = 1 To oLay.BlockNr
                                        If oLay.Block(iBlock).DDv = 0 Then
                                            lstDoublesDefault.Add(Nothing)
                                        Else
                                            Dim arrDoubleDefault() As Double = New Double(oDDv.h_FLD_UB) {}
                                            lstDoublesDefault.Add(arrDoubleDefault)
                                        End If
                                    Next
                                    BAR5TEN(iMap0)(wrkDidx)(wrkMap2) = lstDoublesDefault
                                End If

                                Dim arrDoubleRecord() As Double = New Double(oDDv.h_FLD_UB) {}
                                Dim myBAR5TEN As BAR5TENchapterTypeI = oPage.cptr(wrkMap2)
                                Dim bitArr As BitArray = myBAR5TEN.bits
                                Dim NVals As Int16 = -1
                                For dFi As Int16 = 0 To CInt(oDDv.h_FLD_UB)
                                    If bitArr(dFi) Then
                                        NVals += 1
                                        arrDoubleRecord(dFi) = CDbl(myBAR5TEN.vals(NVals))  'conversione Int to Double
                                    End If
                                Next
                                ' The last write for this chapter; a later chapter for another
                                ' target map writes a separate list.
                                BAR5TEN(iMap0)(wrkDidx)(wrkMap2)(iBlkPointer) = arrDoubleRecord
                            Next
                            '#################################################################################################################################
                    End Select

                End If

            Next
        End Sub

#End Region

        ''' <summary>
        ''' Runs TEN_FillDo3iMap on a new task and returns that task; Delta is captured along with
        ''' the other arguments.
        ''' </summary>
        Public Function TEN_FillDo3(ByVal iMap0 As Int16, ByVal oDDv As DDvType, ByVal iBlkPointer As Int16, ByVal Delta As Integer) As System.Threading.Tasks.Task
            Return Task.Factory.StartNew(Sub() TEN_FillDo3iMap(iMap0, oDDv, iBlkPointer, Delta))
        End Function
        ''' <summary>
        ''' Like TEN_FillDo2iMap, but every position uses the same backward shift Delta, with no
        ''' TimeLag or DDeSelA checks. Example: Delta 4 moves {6,1} to {2,1}, and {3,1} is skipped
        ''' because 3 - 4 is below 1.
        ''' </summary>
        Private Sub TEN_FillDo3iMap(ByVal iMap0 As Int16, ByVal oDDv As DDvType, ByVal iBlkPointer As Int16, ByVal Delta As Integer)
            '###########################################################################################################
            'BBBBBBBBBBBBB
            'possibilità 1 il blocco e shiftato indietro
            'possibilità 2 il blocco è shiftato avanti
            'Caso 1 (0.1,0,0)---->(0.1,1,0)---->(0.1,2,0)---->(0.1,3,0)---->(0.1,ARR,0)-----(0.1,4,0)...........
            'CC=(0.1,0.1,null)----(1.1,0.1,null)-----(2.1,0.1,null)-----(3.1,0.1,null)-----(ARR.1,0.1,null)
            '      |<----------------------------Delta-------------------------------------->|
            '                                                                              Corsia che le contiene
            '###########################################################################################################################################################################################################
            Dim l_dic = New List(Of UInt32())
            ' Snapshot of the key collection, taken before any key is shifted.
            l_dic.AddRange(oDDv.BAR5TEN.tenDICS_ASK(iMap0, VarianceModeEnum.normal).Keys)
            ' Shifts go into this copy so that wrkPOS keeps its original first coordinate for the
            ' page lookup.
            Dim l_dic2 As List(Of UInt32()) = Cloner.Clone(l_dic)

            Dim wrkPosIncrement As Integer = -1
            For Each wrkPOS As UInt32() In l_dic
                wrkPosIncrement += 1
                ' Long arithmetic here keeps a Delta larger than the coordinate from wrapping
                ' around; such positions are dropped.
                If wrkPOS(0) - Delta < 1 Then Continue For

                Dim wrkDidxTmp As UInt32() = l_dic2(wrkPosIncrement)
                ' Only the first coordinate moves; the other coordinates of the key stay the same.
                wrkDidxTmp(0) = wrkDidxTmp(0) - Delta

                Dim wrkDidx As UInt32() = wrkDidxTmp
                ' The shifted key must satisfy InstatH, otherwise nothing is written for this
                ' position.
                If InstatH(oDDv.Dims, wrkDidx) Then

                    ' The source page is still located through the unshifted key.
                    Dim b5pos As UInt32 = oDDv.BAR5TEN.tenDICS(iMap0)(wrkPOS)
                    Select Case oDDv.typ
                        Case Is = 1
                            '###############################################################################              
                            Dim oPage As BAR5TENpageTypeS = oDDv.BAR5TEN.PageGet_S(iMap0, b5pos, VarianceModeEnum.normal)
                            '##############################################################################
                            For Each wrkMap2 As Integer In oPage.cptr.Keys
                                ' Target maps that are not InStatus are skipped before any entry
                                ' is created.
                                If Not JarrModListTgtTEN(iMap0)(wrkMap2).InStatus Then Continue For
                                If Not BAR5TEN(iMap0).ContainsKey(wrkDidx) Then

                                    BAR5TEN(iMap0).Add(wrkDidx, New Dictionary(Of Integer, List(Of Double())))
                                End If
                                ' The target list is created only if this shifted position has no
                                ' slot yet for wrkMap2.
                                If Not BAR5TEN(iMap0)(wrkDidx).ContainsKey(wrkMap2) Then
                                    BAR5TEN(iMap0)(wrkDidx)(wrkMap2) = New List(Of Double())
                                    Dim lstDoublesDefault As New List(Of Double())
                                    For iBlock As Int16 = 1 To oLay.BlockNr
                                        If oLay.Block(iBlock).DDv = 0 Then
                                            lstDoublesDefault.Add(Nothing)
                                        Else
                                            Dim arrDoubleDefault() As Double = New Double(oDDv.h_FLD_UB) {}
                                            lstDoublesDefault.Add(arrDoubleDefault)
                                        End If
                                    Next
                                    BAR5TEN(iMap0)(wrkDidx)(wrkMap2) = lstDoublesDefault
                                End If

                                Dim arrDoubleRecord() As Double = New Double(oDDv.h_FLD_UB) {}
                                Dim myBAR5TEN As BAR5TENchapterTypeS = oPage.cptr(wrkMap2)
                                Dim bitArr As BitArray = myBAR5TEN.bits
                                Dim NVals As Int16 = -1

                                For dFi As Int16 = 0 To CInt(oDDv.h_FLD_UB)
                                    If bitArr(dFi) Then
                                        NVals += 1
                                        arrDoubleRecord(dFi) = myBAR5TEN.vals(NVals)
                                    End If
                                Next
                                ' Writes the S record into block iBlkPointer under the shifted
                                ' key.
                                BAR5TEN(iMap0)(wrkDidx)(wrkMap2)(iBlkPointer) = arrDoubleRecord

                            Next

                            '#################################################################################################################################
                        Case 2, 4
                            '###############################################################################
                            Dim oPage As BAR5TENpageTypeD = oDDv.BAR5TEN.PageGet_D(iMap0, b5pos, VarianceModeEnum.normal)
                            '##############################################################################
                            For Each wrkMap2 As Integer In oPage.cptr.Keys
                                ' D pages again cover typ 2 and typ 4 together.
                                If Not JarrModListTgtTEN(iMap0)(wrkMap2).InStatus Then Continue For
                                If Not BAR5TEN(iMap0).ContainsKey(wrkDidx) Then
                                    BAR5TEN(iMap0).Add(wrkDidx, New Dictionary(Of Integer, List(Of Double())))
                                End If
                                ' The default list's length equals oLay.BlockNr, which bounds the
                                ' valid iBlkPointer values.
                                If Not BAR5TEN(iMap0)(wrkDidx).ContainsKey(wrkMap2) Then
                                    BAR5TEN(iMap0)(wrkDidx)(wrkMap2) = New List(Of Double())
                                    Dim lstDoublesDefault As New List(Of Double())
                                    For iBlock As Int16 = 1 To oLay.BlockNr
                                        If oLay.Block(iBlock).DDv = 0 Then
                                            lstDoublesDefault.Add(Nothing)
                                        Else
                                            Dim arrDoubleDefault() As Double = New Double(oDDv.h_FLD_UB) {}
                                            lstDoublesDefault.Add(arrDoubleDefault)
                                        End If
                                    Next
                                    BAR5TEN(iMap0)(wrkDidx)(wrkMap2) = lstDoublesDefault
                                End If

                                Dim arrDoubleRecord() As Double = New Double(oDDv.h_FLD_UB) {}
                                Dim myBAR5TEN As BAR5TENchapterTypeD = oPage.cptr(wrkMap2)
                                Dim bitArr As BitArray = myBAR5TEN.bits
                                Dim NVals As Int16 = -1
                                For dFi As Int16 = 0 To CInt(oDDv.h_FLD_UB)
                                    If bitArr(dFi) Then
                                        NVals += 1
                                        arrDoubleRecord(dFi) = myBAR5TEN.vals(NVals)
                                    End If
                                Next
                                ' Stores the D record in the shifted slot.
                                BAR5TEN(iMap0)(wrkDidx)(wrkMap2)(iBlkPointer) = arrDoubleRecord

                            Next
                            '#################################################################################################################################
                        Case 3
                            '###############################################################################
                            Dim oPage As BAR5TENpageTypeI = oDDv.BAR5TEN.PageGet_I(iMap0, b5pos)
                            '##############################################################################
                            For Each wrkMap2 As Integer In oPage.cptr.Keys
                                If Not JarrModListTgtTEN(iMap0)(wrkMap2).InStatus Then Continue For
                                If Not BAR5TEN(iMap0).ContainsKey(wrkDidx) Then
                                    BAR5TEN(iMap0).Add(wrkDidx, New Dictionary(Of Integer, List(Of Double())))
                                End If
                                ' Builds a new per-block default list on first use.
                                If Not BAR5TEN(iMap0)(wrkDidx).ContainsKey(wrkMap2) Then
                                    BAR5TEN(iMap0)(wrkDidx)(wrkMap2) = New List(Of Double())
                                    Dim lstDoublesDefault As New List(Of Double())
                                    For iBlock As Int16 = 1 To oLay.BlockNr
                                        If oLay.Block(iBlock).DDv = 0 Then
                                            lstDoublesDefault.Add(Nothing)
                                        Else
                                            Dim arrDoubleDefault() As Double = New Double(oDDv.h_FLD_UB) {}
                                            lstDoublesDefault.Add(arrDoubleDefault)
                                        End If
                                    Next
                                    BAR5TEN(iMap0)(wrkDidx)(wrkMap2) = lstDoublesDefault
                                End If

                                Dim arrDoubleRecord() As Double = New Double(oDDv.h_FLD_UB) {}
                                Dim myBAR5TEN As BAR5TENchapterTypeI = oPage.cptr(wrkMap2)
                                Dim bitArr As BitArray = myBAR5TEN.bits
                                Dim NVals As Int16 = -1
                                For dFi As Int16 = 0 To CInt(oDDv.h_FLD_UB)
                                    If bitArr(dFi) Then
                                        NVals += 1
                                        arrDoubleRecord(dFi) = CDbl(myBAR5TEN.vals(NVals))  'conversione Int to Double
                                    End If
                                Next
                                ' The Int record, converted to Double, replaces the slot for this
                                ' block.
                                BAR5TEN(iMap0)(wrkDidx)(wrkMap2)(iBlkPointer) = arrDoubleRecord
                            Next
                            '#################################################################################################################################
                    End Select

                End If

            Next
        End Sub

        ''' <summary>
        ''' Passes every argument unchanged to TEN_FillDo4iMap on a new task and returns that task.
        ''' </summary>
        Public Function TEN_FillDo4(ByVal iMap0 As Int16, ByVal oStm As oStmType, ByVal iBlkPointer As Int16, ByVal oDDv As DDvType, ByVal DDeTgt() As Int16, ByVal vSidxTgt() As Integer _
                                    , ByVal DimTgtNeeded() As Boolean, ByVal RelsToTgtBol() As Boolean, ByVal RelsToTgtPtr() As Int16, ByVal RelsToTgtRel() As Int16, ByVal RelsToTgtDDe() As Int16, ByVal RelsToTgtOff() As Int16 _
                                    , ByVal ReferToBlk() As Integer, ByVal HsLag As Decimal, ByVal TimeLagUse As Boolean) As System.Threading.Tasks.Task

            Return Task.Factory.StartNew(Sub() TEN_FillDo4iMap(iMap0, oStm, iBlkPointer, oDDv, DDeTgt, vSidxTgt, DimTgtNeeded, RelsToTgtBol, RelsToTgtPtr, RelsToTgtRel, RelsToTgtDDe, RelsToTgtOff, ReferToBlk, HsLag, TimeLagUse))
        End Function

#End Region
    End Class


End Module
