' Writes the per-key result rows held in BAR5128_DBL and BAR5064_DBL into the target dataview
' oDDvTgt, whose cells are kept in sparse records. A dictionary (BAR5128 or BAR5064) maps each key
' to a position in one of four record lists, and oDDvTgt.typ picks the list. Each record pairs a
' bit array that marks which fields hold a value with a packed vals array ordered by bit rank.
' Only the row at slot bTgt0 of each key is read, only keys accepted by InstatH and JarrModListTgt
' are written, and only fields whose SelJ byte is non-zero are touched. When AddUP holds, each
' written cell is also copied into the key's record from GetMyBitsAndValues.
Option Explicit On
Imports BoardSAMLUtils
Imports System.Environment
Imports BoardAdapters
Imports BoardAdapters.My.Resources
Imports System.Windows.Forms
Imports BoardSharedStructures.Base_GENERIC
Imports BoardSharedStructures.Base_PROVIDER_CLIENT
Imports BoardSharedStructures.Base_SUBSCRIBER_CLIENT
Imports BoardSharedStructures
Imports BoardSharedStructures.LOADING_MODULES
Imports BoardSharedStructures.LoadingDB_Module
Imports BoardSharedStructures.BAR56mod
Imports BoardSharedStructures.SETS
Imports BoardSharedStructures.WhereSelected
Imports BoardSharedStructures.TblFrmPeriphDefaults
Imports CalcEXLogics
Imports BoardSilverlightSharedStructures.GlobalConst
Imports BoardSharedStructures.COMMON_MODULES
Imports BoardSharedStructures.CUSTOMERS_CODES
Imports BoardSharedStructures.CDL
Imports BoardSharedStructures.FORMULE_V8
Imports BoardSharedStructures.LOADING_DB
Imports BoardSharedStructures.LinksForVBA
Imports BoardSharedStructures.GLOBAL_SAVINGS
Imports BoardSharedStructures.USER_PREFERENCES
Imports BoardSharedStructures.SORTING
Imports BoardCMP
Imports BoardCMP.MyDataSource
Imports BoardSharedStructures.CALCULATION_CONSTANTS
Imports BoardSharedStructures.CALCULATION_KEYS
Imports BoardUtilities
Imports BEng.WCF_ServiceObjectTypes

Partial Public Module JOB_02

    Partial Public Class JLayClass

        ''' <summary>
        ''' Merges the Decimal-keyed results in BAR5128_DBL into the store of oDDvTgt. For a new
        ''' key, a record is built from the selected non-zero fields only. For an existing key, the
        ''' selected fields are overwritten and new non-zero fields are inserted in bit order.
        ''' Fields not selected in SelB are never touched. dv and SelB must each cover h_FLD_UB + 1
        ''' entries.
        ''' </summary>
        Private Sub DBL_Save128()
            ' iTarg has two jobs in each branch. First it counts the set bits and ends one below
            ' their number, then it is reset and used as the running slot in vals. bT is an Int16,
            ' so h_FLD_UB must stay below 32767, because the loop counter steps one past its
            ' bound.
            Dim iTarg As Integer, bT As Int16, dv() As Double
            Dim LB_B As Int32 = oDDvTgt.h_FLD_UB_bytes
            Dim SelB() As Byte
            ' Changes are recorded for delta synchronisation only when this engine is a slave data
            ' provider, the target is iBiggest and it is not tmpLocalCube.
            Dim AddUP As Boolean = oStm.oDtb.iSlave AndAlso iSlaveData.DataProvider AndAlso oDDvTgt.iBiggest AndAlso Not oDDvTgt.tmpLocalCube
            ' This sub only reads BAR5128_DBL and never writes to it. Every write goes to
            ' oDDvTgt's dictionary and lists, so the enumerated key set does not change while the
            ' loop runs.
            For Each JBIJ In BAR5128_DBL.Keys
                ' Keys rejected by InstatH, or whose JarrModListTgt entry is not InStatus, are
                ' skipped entirely, and their stored cells stay unchanged.
                If Not (InstatH(JBIJ.Second) AndAlso JarrModListTgt(JBIJ.First).InStatus) Then Continue For
                ' dv holds one Double per field and is indexed by the same bT as the bit arrays.
                ' Rows that belong to other block slots of the same key are not saved here.
                dv = BAR5128_DBL(JBIJ)(bTgt0)
                ' SelJ is looked up by the First part of the key only, so every key with the same
                ' First value uses the same field selection.
                SelB = JarrModListTgt(JBIJ.First).SelJ
                ' A key the target lacks gets a freshly built record. A key it already has is
                ' merged into its existing record further down.
                If Not oDDvTgt.BAR5128.ContainsKey(JBIJ) Then
                    ' One bit per field. A set bit means the field has a value in vals at the slot
                    ' given by the bit's rank among the set bits.
                    Dim lstBits As New BitArray(oDDvTgt.h_FLD_NR)
                    iTarg = -1
                    ' Only the four listed record kinds are handled. For any other typ nothing is
                    ' built, and the Continue For after the Select moves on to the next key, so
                    ' that key stays absent from the target.
                    Select Case oDDvTgt.typ
                        Case DDC_TypeS.PD_TypeS
                            Dim newD2 As New TYPES_DB.BAR5typeS(LB_B)
                            For bT = 0 To oDDvTgt.h_FLD_UB
                                ' SelB holds one byte per field, and a non-zero byte marks the
                                ' field as selected. Unselected fields and zero values never get a
                                ' bit.
                                lstBits(bT) = SelB(bT) AndAlso dv(bT) <> 0.0
                                ' CInt(True) is -1 in VB, so subtracting it counts the set bits,
                                ' and iTarg ends as the upper bound of the packed array. Three
                                ' selected non-zero cells give iTarg = 2 and vals(0 To 2).
                                iTarg -= CInt(lstBits(bT))
                            Next
                            ' When no cell is both selected and non-zero, no record is created, so
                            ' the store never holds an empty entry for the key.
                            If iTarg = -1 Then Continue For
                            ' lstBits is created anew for each key, so the record keeps a bit
                            ' array of its own. ReDim vals(iTarg) gives exactly one slot per set
                            ' bit.
                            newD2.BitArr = lstBits : ReDim newD2.vals(iTarg)
                            ' The reset lets the second pass reuse iTarg as the slot index: the
                            ' Nth set bit in field order lands in vals(N-1).
                            iTarg = -1
                            For bT = 0 To oDDvTgt.h_FLD_UB
                                If Not lstBits(bT) Then Continue For
                                iTarg += 1
                                newD2.vals(iTarg) = dv(bT)
                                If AddUP Then
                                    ' The delta record for the same key is fetched once per
                                    ' written cell. Each stored value is marked with its bit and
                                    ' value, so the delta carries exactly the cells written here.
                                    Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                    wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD2.vals(iTarg)
                                End If
                            Next
                            ' pos is read before Add, so it equals the new record's index in the
                            ' list, and the dictionary maps the key to that index.
                            newD2.pos = oDDvTgt.BAR5lstS.Count
                            ' The merge branch depends on this pairing, because it reads the
                            ' position back from BAR5128 and indexes the list with it.
                            oDDvTgt.BAR5lstS.Add(newD2) : oDDvTgt.BAR5128.Add(JBIJ, newD2.pos)
                        ' This follows the same two-pass build as the PD_TypeS case, storing into
                        ' BAR5lstD.
                        Case DDC_TypeS.PD_TypeD
                            Dim newD4 As New TYPES_DB.BAR5typeD(LB_B)
                            For bT = 0 To oDDvTgt.h_FLD_UB
                                lstBits(bT) = SelB(bT) AndAlso dv(bT) <> 0.0
                                iTarg -= CInt(lstBits(bT))
                            Next
                            If iTarg = -1 Then Continue For
                            newD4.BitArr = lstBits : ReDim newD4.vals(iTarg)
                            iTarg = -1
                            For bT = 0 To oDDvTgt.h_FLD_UB
                                If Not lstBits(bT) Then Continue For
                                iTarg += 1
                                newD4.vals(iTarg) = dv(bT)
                                If AddUP Then
                                    Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                    wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD4.vals(iTarg)
                                End If
                            Next
                            newD4.pos = oDDvTgt.BAR5lstD.Count
                            oDDvTgt.BAR5lstD.Add(newD4) : oDDvTgt.BAR5128.Add(JBIJ, newD4.pos)
                        Case DDC_TypeS.PD_TypeI
                            Dim newD6 As New TYPES_DB.BAR5typeI(LB_B)
                            For bT = 0 To oDDvTgt.h_FLD_UB
                                lstBits(bT) = SelB(bT) AndAlso dv(bT) <> 0.0
                                iTarg -= CInt(lstBits(bT))
                            Next
                            If iTarg = -1 Then Continue For
                            ' The PD_TypeI record keeps its bits in a plain array rather than a
                            ' BitArray, so they are copied out of lstBits. The merge branch builds
                            ' a new BitArray from that array to read them.
                            lstBits.CopyTo(newD6.bits, 0) : ReDim newD6.vals(iTarg)
                            iTarg = -1
                            For bT = 0 To oDDvTgt.h_FLD_UB
                                If Not lstBits(bT) Then Continue For
                                iTarg += 1
                                ' Assigning a Double to the Int16 slot converts as CShort does:
                                ' half rounds to even, and values outside the Int16 range throw.
                                newD6.vals(iTarg) = dv(bT)
                                If AddUP Then
                                    Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                    wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD6.vals(iTarg)
                                End If
                            Next
                            newD6.pos = oDDvTgt.BAR5lstI.Count
                            oDDvTgt.BAR5lstI.Add(newD6) : oDDvTgt.BAR5128.Add(JBIJ, newD6.pos)
                        Case DDC_TypeS.PD_TypeC
                            Dim newD7 As New TYPES_DB.BAR5typeC(LB_B)
                            For bT = 0 To oDDvTgt.h_FLD_UB
                                lstBits(bT) = SelB(bT) AndAlso dv(bT) <> 0.0
                                iTarg -= CInt(lstBits(bT))
                            Next
                            If iTarg = -1 Then Continue For
                            newD7.BitArr = lstBits : ReDim newD7.vals(iTarg)
                            iTarg = -1
                            For bT = 0 To oDDvTgt.h_FLD_UB
                                If Not lstBits(bT) Then Continue For
                                iTarg += 1
                                newD7.vals(iTarg) = dv(bT)
                                If AddUP Then
                                    Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                    wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD7.vals(iTarg)
                                End If
                            Next
                            newD7.pos = oDDvTgt.BAR5lstC.Count
                            oDDvTgt.BAR5lstC.Add(newD7) : oDDvTgt.BAR5128.Add(JBIJ, newD7.pos)
                    End Select
                    ' Without this Continue For, the new record would fall into the merge code
                    ' below, and each value and its delta entry would be written a second time.
                    Continue For
                End If
                ' Existing record: walk every field in order, tracking the slot in vals that
                ' belongs to each set bit.
                iTarg = -1
                Select Case oDDvTgt.typ
                    Case DDC_TypeS.PD_TypeS
                        ' posID is the position this key maps to in BAR5128. For records created
                        ' by this sub, that position is the list Count at the moment of the Add.
                        Dim posID As Int64 = oDDvTgt.BAR5128(JBIJ)
                        Dim newD2 As TYPES_DB.BAR5typeS = oDDvTgt.BAR5lstS(posID)
                        Dim lstBits As BitArray = newD2.BitArr
                        For bT = 0 To oDDvTgt.h_FLD_UB
                            If lstBits(bT) Then
                                ' iTarg is the rank of bT among the set bits, which is its slot in
                                ' vals. It must advance for every set bit, selected or not, or
                                ' later writes land in the wrong slot.
                                iTarg += 1
                                If SelB(bT) Then
                                    ' A selected cell that already has a value is overwritten even
                                    ' when the new value is zero, and its bit stays set.
                                    newD2.vals(iTarg) = dv(bT)
                                    If AddUP Then
                                        Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                        wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD2.vals(iTarg)
                                    End If
                                End If
                            ElseIf SelB(bT) AndAlso dv(bT) <> 0.0 Then
                                ' The bit is set and iTarg advanced before the shift, so every
                                ' later set bit still maps to its rank in vals.
                                lstBits(bT) = True : iTarg += 1
                                ' ReDim Preserve to the old Length adds exactly one slot. With
                                ' vals = {a,b,c} and the new cell at rank 1, the copy moves 2
                                ' elements to give {a,b,b,c}, then slot 1 takes the new value:
                                ' {a,x,b,c}.
                                ReDim Preserve newD2.vals(newD2.vals.Length)
                                Array.Copy(newD2.vals, iTarg, newD2.vals, iTarg + 1, newD2.vals.Length - iTarg - 1)
                                newD2.vals(iTarg) = dv(bT)
                                If AddUP Then
                                    Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                    wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD2.vals(iTarg)
                                End If
                            End If
                        Next
                        newD2.BitArr = lstBits
                        ' ReDim Preserve above gives vals a new array, and storing the record back
                        ' keeps the list's entry pointing at it.
                        oDDvTgt.BAR5lstS(posID) = newD2
                    Case DDC_TypeS.PD_TypeD
                        Dim posID As Int64 = oDDvTgt.BAR5128(JBIJ)
                        Dim newD4 As TYPES_DB.BAR5typeD = oDDvTgt.BAR5lstD(posID)
                        Dim lstBits As BitArray = newD4.BitArr
                        For bT = 0 To oDDvTgt.h_FLD_UB
                            If lstBits(bT) Then
                                iTarg += 1
                                If SelB(bT) Then
                                    newD4.vals(iTarg) = dv(bT)
                                    If AddUP Then
                                        Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                        wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD4.vals(iTarg)
                                    End If
                                End If
                            ElseIf SelB(bT) AndAlso dv(bT) <> 0.0 Then
                                lstBits(bT) = True : iTarg += 1
                                ReDim Preserve newD4.vals(newD4.vals.Length)
                                Array.Copy(newD4.vals, iTarg, newD4.vals, iTarg + 1, newD4.vals.Length - iTarg - 1)
                                newD4.vals(iTarg) = dv(bT)
                                If AddUP Then
                                    Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                    wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD4.vals(iTarg)
                                End If
                            End If
                        Next
                        newD4.BitArr = lstBits
                        oDDvTgt.BAR5lstD(posID) = newD4
                    Case DDC_TypeS.PD_TypeI
                        Dim posID As Int64 = oDDvTgt.BAR5128(JBIJ)
                        Dim newD6 As TYPES_DB.BAR5typeI = oDDvTgt.BAR5lstI(CInt(posID))
                        Dim lstBits As New BitArray(newD6.bits)
                        For bT = 0 To oDDvTgt.h_FLD_UB
                            If lstBits(bT) Then
                                iTarg += 1
                                If SelB(bT) Then
                                    ' CShort rounds half to even, so 2.5 becomes 2, and it throws
                                    ' OverflowException outside -32768 to 32767.
                                    newD6.vals(iTarg) = CShort(dv(bT))
                                    If AddUP Then
                                        Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                        ' The delta receives the stored value, so for this type it
                                        ' carries the rounded Int16 rather than the original
                                        ' double.
                                        wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD6.vals(iTarg)
                                    End If
                                End If
                            ElseIf SelB(bT) AndAlso dv(bT) <> 0.0 Then
                                lstBits(bT) = True : iTarg += 1
                                ReDim Preserve newD6.vals(newD6.vals.Length)
                                Array.Copy(newD6.vals, iTarg, newD6.vals, iTarg + 1, newD6.vals.Length - iTarg - 1)
                                newD6.vals(iTarg) = CShort(dv(bT))
                                If AddUP Then
                                    Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                    wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD6.vals(iTarg)
                                End If
                            End If
                        Next
                        ' lstBits is a separate copy, so the updated bits reach the record only
                        ' through this CopyTo.
                        lstBits.CopyTo(newD6.bits, 0)
                        oDDvTgt.BAR5lstI(CInt(posID)) = newD6
                    Case DDC_TypeS.PD_TypeC
                        Dim posID As Int64 = oDDvTgt.BAR5128(JBIJ)
                        Dim newD7 As TYPES_DB.BAR5typeC = oDDvTgt.BAR5lstC(posID)
                        Dim lstBits As BitArray = newD7.BitArr
                        For bT = 0 To oDDvTgt.h_FLD_UB
                            If lstBits(bT) Then
                                iTarg += 1
                                If SelB(bT) Then
                                    newD7.vals(iTarg) = dv(bT)
                                    If AddUP Then
                                        Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                        wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD7.vals(iTarg)
                                    End If
                                End If
                            ElseIf SelB(bT) AndAlso dv(bT) <> 0.0 Then
                                lstBits(bT) = True : iTarg += 1
                                ReDim Preserve newD7.vals(newD7.vals.Length)
                                Array.Copy(newD7.vals, iTarg, newD7.vals, iTarg + 1, newD7.vals.Length - iTarg - 1)
                                newD7.vals(iTarg) = dv(bT)
                                If AddUP Then
                                    Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                    wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD7.vals(iTarg)
                                End If
                            End If
                        Next
                        newD7.BitArr = lstBits
                        oDDvTgt.BAR5lstC(posID) = newD7
                End Select
            Next
        End Sub


        ''' <summary>
        ''' Works the same way as DBL_Save128, but for the Double-keyed BAR5064_DBL and the target's
        ''' BAR5064 index. Keep the two in step when changing either.
        ''' </summary>
        Private Sub DBL_Save064()
            Dim iTarg As Integer, bT As Int16, dv() As Double
            Dim LB_B As Int32 = oDDvTgt.h_FLD_UB_bytes
            Dim SelB() As Byte
            ' AddUP is fixed for the whole call, so either every written cell of every key is
            ' copied into a delta record or none is.
            Dim AddUP As Boolean = oStm.oDtb.iSlave AndAlso iSlaveData.DataProvider AndAlso oDDvTgt.iBiggest AndAlso Not oDDvTgt.tmpLocalCube
            ' JBIJ is used directly as a key of oDDvTgt.BAR5064, so the result store and the
            ' target index share one key format.
            For Each JBIJ In BAR5064_DBL.Keys
                ' A rejected key is neither created nor merged, even when its row holds non-zero
                ' values.
                If Not (InstatH(JBIJ.Second) AndAlso JarrModListTgt(JBIJ.First).InStatus) Then Continue For
                dv = BAR5064_DBL(JBIJ)(bTgt0)
                SelB = JarrModListTgt(JBIJ.First).SelJ
                If Not oDDvTgt.BAR5064.ContainsKey(JBIJ) Then
                    ' The loops run to h_FLD_UB, so it must be below h_FLD_NR, or lstBits(bT)
                    ' throws ArgumentOutOfRangeException.
                    Dim lstBits As New BitArray(oDDvTgt.h_FLD_NR)
                    iTarg = -1
                    Select Case oDDvTgt.typ
                        Case DDC_TypeS.PD_TypeS
                            Dim newD2 As New TYPES_DB.BAR5typeS(LB_B)
                            ' Example with four fields, SelB = {1,0,1,1} and dv = {5,7,0,2}: field
                            ' 1 is unselected and field 2 is zero, so the bits become {T,F,F,T},
                            ' iTarg ends at 1 and vals gets two slots.
                            For bT = 0 To oDDvTgt.h_FLD_UB
                                lstBits(bT) = SelB(bT) AndAlso dv(bT) <> 0.0
                                iTarg -= CInt(lstBits(bT))
                            Next
                            ' Skipping here also writes nothing to the delta record, because the
                            ' delta lookup happens only inside the packing loop that follows.
                            If iTarg = -1 Then Continue For
                            newD2.BitArr = lstBits : ReDim newD2.vals(iTarg)
                            iTarg = -1
                            ' Continuing the example, this pass gives vals = {5,2}, with field 0
                            ' in slot 0 and field 3 in slot 1.
                            For bT = 0 To oDDvTgt.h_FLD_UB
                                If Not lstBits(bT) Then Continue For
                                iTarg += 1
                                newD2.vals(iTarg) = dv(bT)
                                If AddUP Then
                                    Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                    wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD2.vals(iTarg)
                                End If
                            Next
                            ' pos is stored both on the record and in BAR5064. The merge branch
                            ' uses the BAR5064 value to find the record again.
                            newD2.pos = oDDvTgt.BAR5lstS.Count
                            oDDvTgt.BAR5lstS.Add(newD2) : oDDvTgt.BAR5064.Add(JBIJ, newD2.pos)
                        ' PD_TypeD, PD_TypeI and PD_TypeC repeat the same count-then-pack steps.
                        ' Only the record class, the target list and, for PD_TypeI, the way the
                        ' bits are stored differ.
                        Case DDC_TypeS.PD_TypeD
                            Dim newD4 As New TYPES_DB.BAR5typeD(LB_B)
                            For bT = 0 To oDDvTgt.h_FLD_UB
                                lstBits(bT) = SelB(bT) AndAlso dv(bT) <> 0.0
                                iTarg -= CInt(lstBits(bT))
                            Next
                            If iTarg = -1 Then Continue For
                            newD4.BitArr = lstBits : ReDim newD4.vals(iTarg)
                            iTarg = -1
                            For bT = 0 To oDDvTgt.h_FLD_UB
                                If Not lstBits(bT) Then Continue For
                                iTarg += 1
                                newD4.vals(iTarg) = dv(bT)
                                If AddUP Then
                                    Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                    wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD4.vals(iTarg)
                                End If
                            Next
                            newD4.pos = oDDvTgt.BAR5lstD.Count
                            oDDvTgt.BAR5lstD.Add(newD4) : oDDvTgt.BAR5064.Add(JBIJ, newD4.pos)
                        Case DDC_TypeS.PD_TypeI
                            Dim newD6 As New TYPES_DB.BAR5typeI(LB_B)
                            For bT = 0 To oDDvTgt.h_FLD_UB
                                lstBits(bT) = SelB(bT) AndAlso dv(bT) <> 0.0
                                iTarg -= CInt(lstBits(bT))
                            Next
                            If iTarg = -1 Then Continue For
                            ' CopyTo puts the bits into the record's own array, so the record does
                            ' not share lstBits.
                            lstBits.CopyTo(newD6.bits, 0) : ReDim newD6.vals(iTarg)
                            iTarg = -1
                            For bT = 0 To oDDvTgt.h_FLD_UB
                                If Not lstBits(bT) Then Continue For
                                iTarg += 1
                                newD6.vals(iTarg) = dv(bT)
                                If AddUP Then
                                    Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                    wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD6.vals(iTarg)
                                End If
                            Next
                            newD6.pos = oDDvTgt.BAR5lstI.Count
                            oDDvTgt.BAR5lstI.Add(newD6) : oDDvTgt.BAR5064.Add(JBIJ, newD6.pos)
                        Case DDC_TypeS.PD_TypeC
                            Dim newD7 As New TYPES_DB.BAR5typeC(LB_B)
                            For bT = 0 To oDDvTgt.h_FLD_UB
                                lstBits(bT) = SelB(bT) AndAlso dv(bT) <> 0.0
                                iTarg -= CInt(lstBits(bT))
                            Next
                            If iTarg = -1 Then Continue For
                            newD7.BitArr = lstBits : ReDim newD7.vals(iTarg)
                            iTarg = -1
                            For bT = 0 To oDDvTgt.h_FLD_UB
                                If Not lstBits(bT) Then Continue For
                                iTarg += 1
                                newD7.vals(iTarg) = dv(bT)
                                If AddUP Then
                                    Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                    wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD7.vals(iTarg)
                                End If
                            Next
                            newD7.pos = oDDvTgt.BAR5lstC.Count
                            oDDvTgt.BAR5lstC.Add(newD7) : oDDvTgt.BAR5064.Add(JBIJ, newD7.pos)
                    End Select
                    Continue For
                End If
                iTarg = -1
                Select Case oDDvTgt.typ
                    Case DDC_TypeS.PD_TypeS
                        Dim posID As Int64 = oDDvTgt.BAR5064(JBIJ)
                        Dim newD2 As TYPES_DB.BAR5typeS = oDDvTgt.BAR5lstS(posID)
                        Dim lstBits As BitArray = newD2.BitArr
                        ' Example: stored bits {T,F,T,F} with vals {a,c}, every field selected and
                        ' dv = {x,y,0,z}. Field 0 overwrites slot 0. Field 1 inserts y at rank 1,
                        ' giving {x,y,c}. Field 2, now at rank 2, is overwritten with 0 and keeps
                        ' its bit. Field 3 inserts z at rank 3. The result is all bits set and
                        ' vals = {x,y,0,z}.
                        For bT = 0 To oDDvTgt.h_FLD_UB
                            If lstBits(bT) Then
                                iTarg += 1
                                ' An existing cell that is not selected has already advanced
                                ' iTarg. It keeps its old value and gets no delta entry.
                                If SelB(bT) Then
                                    newD2.vals(iTarg) = dv(bT)
                                    ' A selected cell that is overwritten with 0 still reaches the
                                    ' delta with value 0, because every overwritten cell is
                                    ' recorded, not only non-zero ones.
                                    If AddUP Then
                                        Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                        wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD2.vals(iTarg)
                                    End If
                                End If
                            ElseIf SelB(bT) AndAlso dv(bT) <> 0.0 Then
                                ' This line is reached only for a selected non-zero value on an
                                ' empty cell. A selected zero there leaves the bits and vals
                                ' unchanged.
                                lstBits(bT) = True : iTarg += 1
                                ReDim Preserve newD2.vals(newD2.vals.Length)
                                ' The shift length Length - iTarg - 1 counts the old elements from
                                ' rank iTarg to the old end. When the new cell ranks after every
                                ' stored value, that length is 0 and nothing moves.
                                Array.Copy(newD2.vals, iTarg, newD2.vals, iTarg + 1, newD2.vals.Length - iTarg - 1)
                                newD2.vals(iTarg) = dv(bT)
                                If AddUP Then
                                    Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                    wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD2.vals(iTarg)
                                End If
                            End If
                        Next
                        newD2.BitArr = lstBits
                        oDDvTgt.BAR5lstS(posID) = newD2
                    ' The PD_TypeD and PD_TypeC merges match the PD_TypeS merge step for step.
                    Case DDC_TypeS.PD_TypeD
                        Dim posID As Int64 = oDDvTgt.BAR5064(JBIJ)
                        Dim newD4 As TYPES_DB.BAR5typeD = oDDvTgt.BAR5lstD(posID)
                        Dim lstBits As BitArray = newD4.BitArr
                        For bT = 0 To oDDvTgt.h_FLD_UB
                            If lstBits(bT) Then
                                iTarg += 1
                                If SelB(bT) Then
                                    newD4.vals(iTarg) = dv(bT)
                                    If AddUP Then
                                        Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                        wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD4.vals(iTarg)
                                    End If
                                End If
                            ElseIf SelB(bT) AndAlso dv(bT) <> 0.0 Then
                                lstBits(bT) = True : iTarg += 1
                                ReDim Preserve newD4.vals(newD4.vals.Length)
                                Array.Copy(newD4.vals, iTarg, newD4.vals, iTarg + 1, newD4.vals.Length - iTarg - 1)
                                newD4.vals(iTarg) = dv(bT)
                                If AddUP Then
                                    Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                    wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD4.vals(iTarg)
                                End If
                            End If
                        Next
                        newD4.BitArr = lstBits
                        oDDvTgt.BAR5lstD(posID) = newD4
                    Case DDC_TypeS.PD_TypeI
                        Dim posID As Int64 = oDDvTgt.BAR5064(JBIJ)
                        Dim newD6 As TYPES_DB.BAR5typeI = oDDvTgt.BAR5lstI(CInt(posID))
                        Dim lstBits As New BitArray(newD6.bits)
                        For bT = 0 To oDDvTgt.h_FLD_UB
                            If lstBits(bT) Then
                                iTarg += 1
                                If SelB(bT) Then
                                    ' An out-of-range value throws OverflowException here and
                                    ' stops the whole save. Keys handled before it remain written
                                    ' in the target.
                                    newD6.vals(iTarg) = CShort(dv(bT))
                                    If AddUP Then
                                        Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                        wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD6.vals(iTarg)
                                    End If
                                End If
                            ElseIf SelB(bT) AndAlso dv(bT) <> 0.0 Then
                                lstBits(bT) = True : iTarg += 1
                                ReDim Preserve newD6.vals(newD6.vals.Length)
                                Array.Copy(newD6.vals, iTarg, newD6.vals, iTarg + 1, newD6.vals.Length - iTarg - 1)
                                newD6.vals(iTarg) = CShort(dv(bT))
                                If AddUP Then
                                    Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                    wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD6.vals(iTarg)
                                End If
                            End If
                        Next
                        lstBits.CopyTo(newD6.bits, 0)
                        oDDvTgt.BAR5lstI(CInt(posID)) = newD6
                    Case DDC_TypeS.PD_TypeC
                        Dim posID As Int64 = oDDvTgt.BAR5064(JBIJ)
                        Dim newD7 As TYPES_DB.BAR5typeC = oDDvTgt.BAR5lstC(posID)
                        Dim lstBits As BitArray = newD7.BitArr
                        For bT = 0 To oDDvTgt.h_FLD_UB
                            If lstBits(bT) Then
                                iTarg += 1
                                If SelB(bT) Then
                                    newD7.vals(iTarg) = dv(bT)
                                    If AddUP Then
                                        Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                        wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD7.vals(iTarg)
                                    End If
                                End If
                            ElseIf SelB(bT) AndAlso dv(bT) <> 0.0 Then
                                lstBits(bT) = True : iTarg += 1
                                ReDim Preserve newD7.vals(newD7.vals.Length)
                                Array.Copy(newD7.vals, iTarg, newD7.vals, iTarg + 1, newD7.vals.Length - iTarg - 1)
                                newD7.vals(iTarg) = dv(bT)
                                If AddUP Then
                                    Dim wrecsD As DeltaCubeBitsAndValuesType = GetMyBitsAndValues(oStm, oDDvTgt, JBIJ, Nothing)
                                    wrecsD.Bits(bT) = True : wrecsD.wrecX(bT) = newD7.vals(iTarg)
                                End If
                            End If
                        Next
                        newD7.BitArr = lstBits
                        ' BAR5064 is not touched in the merge branch, because the record keeps its
                        ' list position.
                        oDDvTgt.BAR5lstC(posID) = newD7
                End Select
            Next
        End Sub

    End Class

End Module
