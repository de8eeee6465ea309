' Holds per-block state for one layout pass and filters candidate slots against the block's NEB
' tables. New or ReNew binds a data view, its DDj source, a layout block and its NEB tables, and
' sizes the result grid BER or BERtxt to that block. The Exec methods run the buffer steps as
' thread-pool tasks. jarrTENredim builds the chunked slot list jarrTENi. InstatH checks the H
' members in arr3, and InstatJ or InstatJcnj pick a variant by oDDv.EngineBit that turns each slot
' into a score or UInt64.MaxValue. Those variants start at LPdyn.Sparini, so jarrTENi must be
' filled and Sparini set before they run.
Imports System.IO.MemoryMappedFiles
Imports System.Runtime.InteropServices
Imports BEng.ModEngine

Partial Public Module Lay_Rga5ten


#Region "Class tenRGA"
    Partial Public Class tenRGA

        Private LayBlk As TYPES_Layout.BLOCKtype
        ''' <summary>
        ''' iMap0 selects which JAR5T*Ds map of oDDj the Instat variants use to decode a slot into
        ''' its member indices.
        ''' </summary>
        Private iMap0, blkProgress, blkProgressNr As Short
        Public arr3() As UInteger
        Private oDDj As TYPES_DB.DDjType
        ''' <summary>
        ''' Set to True when oDDv.time is 7, recomputed in both New and ReNew.
        ''' </summary>
        Private IsByDay As Boolean
        ''' <summary>
        ''' NEB tables of this block: for dimension d, NEBini(d)..NEBend(d) is the valid range in
        ''' NEB and NEJ_Ten, and a negative NEB value marks a member as rejected.
        ''' </summary>
        Public BlkNEB As Lay_Rga3.NEBtype
        Private BR As IO.BinaryReader
        ''' <summary>
        ''' Result grid with one row per value (0..SL.ValuesRN) and one column per block column;
        ''' only one of BER and BERtxt is allocated, chosen by oDDv.typ.
        ''' </summary>
        Public BER(,) As Double
        Public BERtxt(,) As String
        Public VPeriods As Generic.Dictionary(Of BoardUtilities.TypedPairFast(Of Integer, Integer), Double())
        Public NrCycle As Integer
        Public NrCycleLogic As Integer
        Public wLastLogic As Integer
        Public wOffset As Integer
        Public TimeDDeLogic As Short

        ''' <summary>
        ''' Binds the view, block and NEB tables, starts a fresh LPdyn and allocates the empty
        ''' result grid; the Instat functions read every field set here.
        ''' </summary>
        Public Sub New(
                      ByVal _oStm As COMMON_TYPES_NET.oStmType,
                      ByVal _oDDv As TYPES_DB.DDvType,
                      ByVal _iMap0 As Short,
                      ByVal _wBlk As Short,
                      ByVal _BlkNEB As Lay_Rga3.NEBtype,
                      ByVal _SL As TYPES_Layout.LayoutType,
                      ByVal _blkProgress As Short,
                      ByVal _blkProgressNr As Short,
                      ByVal _LP As TYPES_Layout.LayPropsType
                      )

            oStm = _oStm
            oDDv = _oDDv
            IsByDay = (oDDv.time = 7)
            ' With ver 1 the DDj comes from the database entry at oDDv.CNJ, otherwise from the
            ' view's own BAR5TEN object; iMap0 later indexes the maps inside it.
            If oDDv.ver = 1 Then
                oDDj = oStm.oDtb.DDj(oDDv.CNJ)
            Else
                oDDj = oDDv.BAR5TEN.tenDDj
            End If
            iMap0 = _iMap0
            blkProgress = _blkProgress
            blkProgressNr = _blkProgressNr
            LP = _LP
            ' Only New creates LPdyn; ReNew keeps the existing one, so its values carry over into
            ' the next use.
            LPdyn = New LayPropsDynType
            BlkNEB = _BlkNEB
            wBlk = _wBlk
            SL = _SL
            LayBlk = SL.Block(wBlk)

            ' Type 5 stores text results in BERtxt, every other type stores numbers in BER.
            Select Case oDDv.typ
                Case 5
                    ' ReDim takes upper bounds, so for Bini = 3 and Bend = 7 there are 4 columns
                    ' (0..3) matching sheet columns 4..7, which is why BERColIni is Bini + 1.
                    ReDim BERtxt(SL.ValuesRN, SL.Block(wBlk).Bend - SL.Block(wBlk).Bini - 1)
                Case Else
                    ReDim BER(SL.ValuesRN, SL.Block(wBlk).Bend - SL.Block(wBlk).Bini - 1)
            End Select

            BERColIni = SL.Block(wBlk).Bini + 1 'daca nu sunt 2 campuri tot a 3a coloana i se alipesc valori pt CNJ iar Lay_Exl afiseaza formule

        End Sub

        ''' <summary>
        ''' Rebinds the instance to a new view or block without creating a new one; with ResetBER
        ''' False the grid is kept, contents included, when its size already fits.
        ''' </summary>
        Public Sub ReNew(
                      ByVal _oStm As COMMON_TYPES_NET.oStmType,
                      ByVal _oDDv As TYPES_DB.DDvType,
                      ByVal _iMap0 As Short,
                      ByVal _wBlk As Short,
                      ByVal _BlkNEB As Lay_Rga3.NEBtype,
                      ByVal _SL As TYPES_Layout.LayoutType,
                      ByVal _blkProgress As Short,
                      ByVal _blkProgressNr As Short,
                      ByVal _LP As TYPES_Layout.LayPropsType,
                      ByVal ResetBER As Boolean
                      )

            oStm = _oStm
            oDDv = _oDDv
            IsByDay = (oDDv.time = 7)
            If oDDv.ver = 1 Then
                oDDj = oStm.oDtb.DDj(oDDv.CNJ)
            Else
                oDDj = oDDv.BAR5TEN.tenDDj
            End If
            iMap0 = _iMap0
            blkProgress = _blkProgress
            blkProgressNr = _blkProgressNr
            LP = _LP
            BlkNEB = _BlkNEB
            wBlk = _wBlk
            SL = _SL
            LayBlk = SL.Block(wBlk)

            ' Same bounds as in New: rows 0..ValuesRN and Bend - Bini columns.
            Dim NewDimR = SL.ValuesRN, NewDimC = SL.Block(wBlk).Bend - SL.Block(wBlk).Bini - 1
            ' ResetBER forces a new zeroed grid even when the size is unchanged.
            If ResetBER Then
                Select Case oDDv.typ
                    Case 5
                        ReDim BERtxt(NewDimR, NewDimC)
                    Case Else
                        ReDim BER(NewDimR, NewDimC)
                End Select
            Else
                Select Case oDDv.typ
                    Case 5
                        ' The array is replaced only if either upper bound differs; matching
                        ' bounds keep the previous values in place.
                        If BERtxt.GetUpperBound(0) <> NewDimR OrElse BERtxt.GetUpperBound(1) <> NewDimC Then
                            ReDim BERtxt(NewDimR, NewDimC)
                        End If
                    Case Else
                        If BER.GetUpperBound(0) <> NewDimR OrElse BER.GetUpperBound(1) <> NewDimC Then
                            ReDim BER(NewDimR, NewDimC)
                        End If
                End Select
            End If

            BERColIni = SL.Block(wBlk).Bini + 1 'daca nu sunt 2 campuri tot a 3a coloana i se alipesc valori pt CNJ iar Lay_Exl afiseaza formule

        End Sub

        ''' <summary>
        ''' Each Exec method returns a task already started on the default scheduler; the NBuf step
        ''' runs on a pool thread and reads the fields bound by New or ReNew.
        ''' </summary>
        Public Function ExecJOB() As Task
            Return Task.Factory.StartNew(Sub()
                                             NBuf_JOB_TEN()
                                         End Sub)
        End Function
        Public Function ExecJWR() As Task
            Return Task.Factory.StartNew(Sub()
                                             NBuf_JWR_TEN()
                                         End Sub)
        End Function
        Public Function ExecLAY() As Task
            Return Task.Factory.StartNew(Sub()
                                             NBuf_LAY_TEN()
                                         End Sub)
        End Function

        ''' <summary>
        ''' Builds jarrTENi as chunks of K_JARR slots so index jI lives at chunk jI \ K_JARR, offset
        ''' jI Mod K_JARR; total capacity is nrcnjRounded + 1.
        ''' </summary>
        Private Sub jarrTENredim(nrcnjRounded As Integer)
            jarrTENi = New Generic.List(Of ULong())
            ' With K_JARR = 1000 and nrcnjRounded = 2500, i runs 0..2: chunks 0 and 1 get 1000
            ' slots, chunk 2 gets 501, so indices 0..2500 are addressable. The chunk count must
            ' fit in Short.
            For i As Short = 0 To nrcnjRounded \ COMMON_GEN.K_JARR
                ' The last chunk holds only the remainder plus one, since ULong(n) {} has n + 1
                ' elements.
                If i = nrcnjRounded \ COMMON_GEN.K_JARR Then
                    jarrTENi.Add(New ULong(nrcnjRounded Mod COMMON_GEN.K_JARR) {})
                Else
                    jarrTENi.Add(New ULong(COMMON_GEN.K_JARR - 1) {})
                End If
            Next
        End Sub
        ''' <summary>
        ''' Checks the H members of one candidate and sums their NEB values into LPdyn.DHpar, scaled
        ''' by 100000; in ROWmode 3 it also sums NEJ_Ten into LPdyn.DHcnj. The arr3 parameter hides
        ''' the field of the same name.
        ''' </summary>
        Private Function InstatH(ByVal oDDvDims As TYPES_DB.DDvTypeDims, arr3() As UInteger) As Boolean
            ' Both sums restart at zero; on a False return they hold only the dimensions that
            ' passed before the failure.
            LPdyn.DHpar = 0
            LPdyn.DHcnj = 0
            InstatH = False

            ' H dimension wDims (1-based) takes its member index from arr3(wDims - 1); nrd_H of 0
            ' skips the loop and returns True.
            For wDims As Short = 1 To oDDvDims.nrd_H
                Dim iel As UInteger
                iel = arr3(wDims - 1)
                ' Fails when the member lies past NEBend or its NEB value is negative; the first
                ' failing dimension ends the check.
                If BlkNEB.NEBini(wDims) + iel > BlkNEB.NEBend(wDims) OrElse BlkNEB.NEB(BlkNEB.NEBini(wDims) + iel) < 0 Then 'optimal se face in lay dupa ce a adus datele
                    Exit Function
                Else
                    ' Example: NEBini(1) = 10, arr3(0) = 3 and NEB(13) = 0.5 add 50000 to DHpar.
                    LPdyn.DHpar = LPdyn.DHpar + BlkNEB.NEB(BlkNEB.NEBini(wDims) + iel) * 100000
                    If LP.ROWmode(wBlk) = 3 Then LPdyn.DHcnj = LPdyn.DHcnj + BlkNEB.NEJ_Ten(BlkNEB.NEBini(wDims) + iel)
                End If
            Next

            InstatH = True

        End Function
        ''' <summary>
        ''' Picks the variant for the engine; an EngineBit outside T1D..T4D leaves jarrTENi
        ''' untouched and returns 0.
        ''' </summary>
        Private Function InstatJ(ByVal oDDvDims As TYPES_DB.DDvTypeDims) As Short

            Select Case oDDv.EngineBit
                Case BoardSharedStructures.EngineBit.T1D
                    InstatJ = InstatJ_T1D(oDDvDims)
                Case BoardSharedStructures.EngineBit.T2D
                    InstatJ = InstatJ_T2D(oDDvDims)
                Case BoardSharedStructures.EngineBit.T3D
                    InstatJ = InstatJ_T3D(oDDvDims)
                Case BoardSharedStructures.EngineBit.T4D
                    InstatJ = InstatJ_T4D(oDDvDims)
            End Select

        End Function
        ''' <summary>
        ''' Scans oDDv.h_FLD_NR slots from LPdyn.Sparini; a nonzero slot holds the member index
        ''' itself, with no map decode. Returns -1 if any slot got a score, else -2.
        ''' </summary>
        Private Function InstatJ_T1D(ByVal oDDvDims As TYPES_DB.DDvTypeDims) As Short
            Dim wJwr As ULong, sumNEB As Double, cnt As Short
            InstatJ_T1D = -2
            ' Starts one below Sparini because jI is increased at the top of each pass.
            Dim jI As Integer = LPdyn.Sparini - 1
            For wJcnt As Short = 1 To oDDv.h_FLD_NR
                jI += 1
                ' After this pass every scanned slot holds either UInt64.MaxValue or a score.
                If jarrTENi(jI \ K_JARR)(jI Mod K_JARR) > 0 Then
                    sumNEB = 0
                    cnt = 0
                    Dim x As UInt64
                    x = jarrTENi(jI \ K_JARR)(jI Mod K_JARR)
                    ' The slot is marked used before any check. A slot that fails stays
                    ' UInt64.MaxValue and is never read as a member index again.
                    jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = UInt64.MaxValue 'orice instat nu-l mai folosesc
                    wJwr = x

                    If BlkNEB.NEBini(oDDvDims.nrd_H + 1) + wJwr > BlkNEB.NEBend(oDDvDims.nrd_H + 1) Then
                        ' This skips only this slot, which stays UInt64.MaxValue; the scan goes
                        ' on with the next slot.
                        Continue For 'terminat de verificat ce e mai optim
                    Else
                        If BlkNEB.NEB(BlkNEB.NEBini(oDDvDims.nrd_H + 1) + wJwr) >= 0 Then 'am atatea elem ca sa nu mai parcurgem celelalte
                            cnt += 1
                            sumNEB += BlkNEB.NEB(BlkNEB.NEBini(oDDvDims.nrd_H + 1) + wJwr)
                        End If
                    End If

                    ' cnt is at most 1 here, so a slot is scored only when LP.mNRJ equals the
                    ' number of members that passed.
                    If cnt = LP.mNRJ Then
                        InstatJ_T1D = -1 'instat pe J
                        ' The score is the NEB sum times 100000, rounded to a whole number; a sum
                        ' of 0.25 gives 25000.
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = CType(sumNEB * 100000, UInt64)
                    End If
                Else
                    ' Empty slots become UInt64.MaxValue too, so zero never survives a scan.
                    jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = ULong.MaxValue
                End If
            Next

        End Function
        ''' <summary>
        ''' Like InstatJ_T1D, but each slot holds a key that JAR5T2Ds(iMap0).SidxsOf turns into
        ''' nrd_J member indices, one per J dimension.
        ''' </summary>
        Private Function InstatJ_T2D(ByVal oDDvDims As TYPES_DB.DDvTypeDims) As Short
            Dim wJwr As ULong, sumNEB As Double, cnt As Short, wDims As Short
            InstatJ_T2D = -2
            Dim jI As Integer = LPdyn.Sparini - 1
            For wJcnt As Short = 1 To oDDv.h_FLD_NR
                jI += 1
                If jarrTENi(jI \ K_JARR)(jI Mod K_JARR) > 0 Then 'daca sunt 2 fielduri , al doilea e 0, vezi verif la input sa nu fie 0 la cnj sau prop
                    sumNEB = 0
                    cnt = 0
                    Dim x As UInt64
                    x = jarrTENi(jI \ K_JARR)(jI Mod K_JARR)
                    ' The key is copied to x before the slot is overwritten, so the decode still
                    ' sees the original value.
                    Dim arr0() As Integer = oDDj.JAR5T2Ds(iMap0).SidxsOf(x)
                    jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = UInt64.MaxValue 'orice instat nu-l mai folosesc

                    ' J dimension wDims sits at NEB dimension wDims + nrd_H + 1, after the 1-based
                    ' H dimensions.
                    For wDims = 0 To oDDvDims.nrd_J - 1 'valid for wCol
                        wJwr = arr0(wDims)
                        ' Written as Not (>= 0), so a NaN value also fails; the first failing
                        ' member stops the count.
                        If BlkNEB.NEBini(wDims + oDDvDims.nrd_H + 1) + wJwr > BlkNEB.NEBend(wDims + oDDvDims.nrd_H + 1) OrElse Not (BlkNEB.NEB(BlkNEB.NEBini(wDims + oDDvDims.nrd_H + 1) + wJwr) >= 0) Then 'optimal se face in lay dupa ce a adus datele
                            Exit For
                        Else
                            cnt += 1
                            sumNEB += BlkNEB.NEB(BlkNEB.NEBini(wDims + oDDvDims.nrd_H + 1) + wJwr)
                        End If
                    Next
                    ' cnt counts only the leading members that passed, so with LP.mNRJ = nrd_J
                    ' every member must pass. Example: nrd_J = 2 with values 0.3 and 0.2 gives cnt
                    ' 2 and score 50000.
                    If cnt = LP.mNRJ Then
                        InstatJ_T2D = -1
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = CType(sumNEB * 100000, UInt64)
                    End If
                Else
                    jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = UInt64.MaxValue
                End If
            Next

        End Function
        ''' <summary>
        ''' Same steps as InstatJ_T2D, decoding keys with the JAR5T3Ds map.
        ''' </summary>
        Private Function InstatJ_T3D(ByVal oDDvDims As TYPES_DB.DDvTypeDims) As Short
            Dim wJwr As ULong, sumNEB As Double, cnt As Short, wDims As Short
            InstatJ_T3D = -2
            Dim jI As Integer = LPdyn.Sparini - 1
            For wJcnt As Short = 1 To oDDv.h_FLD_NR
                jI += 1
                If jarrTENi(jI \ K_JARR)(jI Mod K_JARR) > 0 Then 'daca sunt 2 fielduri , al doilea e 0, vezi verif la input sa nu fie 0 la cnj sau prop
                    sumNEB = 0
                    cnt = 0
                    Dim x As UInt64
                    x = jarrTENi(jI \ K_JARR)(jI Mod K_JARR)
                    Dim arr0() As Integer = oDDj.JAR5T3Ds(iMap0).SidxsOf(x)
                    jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = UInt64.MaxValue 'orice instat nu-l mai folosesc

                    For wDims = 0 To oDDvDims.nrd_J - 1 'valid for wCol
                        wJwr = arr0(wDims)
                        If BlkNEB.NEBini(wDims + oDDvDims.nrd_H + 1) + wJwr > BlkNEB.NEBend(wDims + oDDvDims.nrd_H + 1) OrElse Not (BlkNEB.NEB(BlkNEB.NEBini(wDims + oDDvDims.nrd_H + 1) + wJwr) >= 0) Then 'optimal se face in lay dupa ce a adus datele
                            Exit For
                        Else
                            cnt += 1
                            sumNEB += BlkNEB.NEB(BlkNEB.NEBini(wDims + oDDvDims.nrd_H + 1) + wJwr)
                        End If
                    Next
                    If cnt = LP.mNRJ Then
                        InstatJ_T3D = -1
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = CType(sumNEB * 100000, UInt64)
                    End If
                Else
                    jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = UInt64.MaxValue
                End If
            Next

        End Function
        ''' <summary>
        ''' Same steps as InstatJ_T2D, decoding keys with the JAR5T4Ds map.
        ''' </summary>
        Private Function InstatJ_T4D(ByVal oDDvDims As TYPES_DB.DDvTypeDims) As Short
            Dim wJwr As ULong, sumNEB As Double, cnt As Short, wDims As Short
            InstatJ_T4D = -2
            Dim jI As Integer = LPdyn.Sparini - 1
            For wJcnt As Short = 1 To oDDv.h_FLD_NR
                jI += 1
                If jarrTENi(jI \ K_JARR)(jI Mod K_JARR) > 0 Then 'daca sunt 2 fielduri , al doilea e 0, vezi verif la input sa nu fie 0 la cnj sau prop
                    sumNEB = 0
                    cnt = 0
                    Dim x As UInt64
                    x = jarrTENi(jI \ K_JARR)(jI Mod K_JARR)
                    Dim arr0() As Integer = oDDj.JAR5T4Ds(iMap0).SidxsOf(x)
                    jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = UInt64.MaxValue 'orice instat nu-l mai folosesc

                    For wDims = 0 To oDDvDims.nrd_J - 1 'valid for wCol
                        wJwr = arr0(wDims)
                        If BlkNEB.NEBini(wDims + oDDvDims.nrd_H + 1) + wJwr > BlkNEB.NEBend(wDims + oDDvDims.nrd_H + 1) OrElse Not (BlkNEB.NEB(BlkNEB.NEBini(wDims + oDDvDims.nrd_H + 1) + wJwr) >= 0) Then 'optimal se face in lay dupa ce a adus datele
                            Exit For
                        Else
                            cnt += 1
                            sumNEB += BlkNEB.NEB(BlkNEB.NEBini(wDims + oDDvDims.nrd_H + 1) + wJwr)
                        End If
                    Next
                    If cnt = LP.mNRJ Then
                        InstatJ_T4D = -1
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = CType(sumNEB * 100000, UInt64)
                    End If
                Else
                    jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = UInt64.MaxValue
                End If
            Next

        End Function
        ''' <summary>
        ''' Picks the cnj variant for the engine; an EngineBit outside T1D..T4D leaves jarrTENi
        ''' untouched and returns 0.
        ''' </summary>
        Private Function InstatJcnj(ByVal oDDvDims As TYPES_DB.DDvTypeDims) As Short

            Select Case oDDv.EngineBit
                Case BoardSharedStructures.EngineBit.T1D
                    InstatJcnj = InstatJ_T1Dcnj(oDDvDims)
                Case BoardSharedStructures.EngineBit.T2D
                    InstatJcnj = InstatJ_T2Dcnj(oDDvDims)
                Case BoardSharedStructures.EngineBit.T3D
                    InstatJcnj = InstatJ_T3Dcnj(oDDvDims)
                Case BoardSharedStructures.EngineBit.T4D
                    InstatJcnj = InstatJ_T4Dcnj(oDDvDims)
            End Select

        End Function
        ''' <summary>
        ''' Like InstatJ_T1D, but the score is a plain sum without the 100000 scale, every member
        ''' must pass, and empty slots stay 0. A ROWmode other than 0 or 3 returns -2 and changes
        ''' nothing.
        ''' </summary>
        Private Function InstatJ_T1Dcnj(ByVal oDDvDims As TYPES_DB.DDvTypeDims) As Short
            InstatJ_T1Dcnj = -2
            Dim DJpar As ULong
            Dim Jwm1 As Integer, CNJx As UInt64
            Dim jI As Integer = LPdyn.Sparini - 1

            ' ROWmode 0 sums NEB values and counts slots with oDDv.h_FLD_NR; ROWmode 3 sums
            ' NEJ_Ten values and counts with LP.h_FLD_NR.
            If LP.ROWmode(wBlk) = 0 Then
                For wJcnt = 1 To oDDv.h_FLD_NR

                    jI += 1
                    If jarrTENi(jI \ K_JARR)(jI Mod K_JARR) > 0 Then 'daca sunt 2 fielduri , al doilea e 0, vezi verif la input sa nu fie 0 la cnj sau prop

                        CNJx = jarrTENi(jI \ K_JARR)(jI Mod K_JARR)
                        ' Even in the 1D case the key goes through the JAR5T1Ds map, unlike
                        ' InstatJ_T1D, which uses the slot value directly.
                        Dim arr0() As Integer = oDDj.JAR5T1Ds(iMap0).SidxsOf(CNJx)
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = UInt64.MaxValue

                        For wDims As Short = 0 To oDDvDims.nrd_J - 1
                            Jwm1 = arr0(wDims)
                            Dim pDims As Short = wDims + oDDvDims.nrd_H + 1
                            ' A failing member skips only this slot, which stays UInt64.MaxValue;
                            ' the scan goes on with the next slot, as with the bounds check in
                            ' InstatJ_T1D.
                            If BlkNEB.NEBini(pDims) + Jwm1 > BlkNEB.NEBend(pDims) OrElse BlkNEB.NEB(BlkNEB.NEBini(pDims) + Jwm1) < 0 Then GoTo SkipJ0
                            ' DJpar is a ULong, so each step stores the running sum as a whole
                            ' number.
                            DJpar = DJpar + BlkNEB.NEB(BlkNEB.NEBini(pDims) + Jwm1)
                        Next
                        ' Reached only when no member jumped to SkipJ0, so a scored slot always
                        ' had all nrd_J members within range and not negative.
                        InstatJ_T1Dcnj = -1
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = DJpar
                    End If
' The jump lands here, so DJpar is cleared before the next slot whether or not this one was
' scored; the first slot relies on the default 0.
SkipJ0:
                DJpar = 0
                Next
            ElseIf LP.ROWmode(wBlk) = 3 Then
                For wJcnt = 1 To LP.h_FLD_NR
                    jI += 1
                    If jarrTENi(jI \ K_JARR)(jI Mod K_JARR) > 0 Then 'daca sunt 2 fielduri , al doilea e 0, vezi verif la input sa nu fie 0 la cnj sau prop

                        CNJx = jarrTENi(jI \ K_JARR)(jI Mod K_JARR)
                        Dim arr0() As Integer = oDDj.JAR5T1Ds(iMap0).SidxsOf(CNJx)
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = UInt64.MaxValue

                        For wDims As Short = 0 To oDDvDims.nrd_J - 1
                            Jwm1 = arr0(wDims)
                            Dim pDims As Short = wDims + oDDvDims.nrd_H + 1
                            If BlkNEB.NEBini(pDims) + Jwm1 > BlkNEB.NEBend(pDims) OrElse BlkNEB.NEB(BlkNEB.NEBini(pDims) + Jwm1) < 0 Then GoTo SkipJ3
                            ' Same range and sign check on NEB as in ROWmode 0, but the value
                            ' summed is NEJ_Ten.
                            DJpar = DJpar + BlkNEB.NEJ_Ten(BlkNEB.NEBini(pDims) + Jwm1)
                        Next
                        InstatJ_T1Dcnj = -1
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = DJpar
                    End If
SkipJ3:
                DJpar = 0
                Next
            End If

        End Function
        ''' <summary>
        ''' Same steps as InstatJ_T1Dcnj, decoding keys with the JAR5T2Ds map; unlike the other
        ''' variants it is Public.
        ''' </summary>
        Public Function InstatJ_T2Dcnj(ByVal oDDvDims As TYPES_DB.DDvTypeDims) As Short
            InstatJ_T2Dcnj = -2
            Dim DJpar As ULong
            Dim Jwm1 As Integer, CNJx As UInt64
            Dim jI As Integer = LPdyn.Sparini - 1

            If LP.ROWmode(wBlk) = 0 Then
                For wJcnt = 1 To oDDv.h_FLD_NR

                    jI += 1
                    If jarrTENi(jI \ K_JARR)(jI Mod K_JARR) > 0 Then 'daca sunt 2 fielduri , al doilea e 0, vezi verif la input sa nu fie 0 la cnj sau prop

                        CNJx = jarrTENi(jI \ K_JARR)(jI Mod K_JARR)
                        Dim arr0() As Integer = oDDj.JAR5T2Ds(iMap0).SidxsOf(CNJx)
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = UInt64.MaxValue

                        For wDims As Short = 0 To oDDvDims.nrd_J - 1
                            Jwm1 = arr0(wDims)
                            Dim pDims As Short = wDims + oDDvDims.nrd_H + 1
                            If BlkNEB.NEBini(pDims) + Jwm1 > BlkNEB.NEBend(pDims) OrElse BlkNEB.NEB(BlkNEB.NEBini(pDims) + Jwm1) < 0 Then GoTo SkipJ0
                            DJpar = DJpar + BlkNEB.NEB(BlkNEB.NEBini(pDims) + Jwm1)
                        Next
                        InstatJ_T2Dcnj = -1
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = DJpar
                    End If
SkipJ0:
                DJpar = 0
                Next
            ElseIf LP.ROWmode(wBlk) = 3 Then
                For wJcnt = 1 To LP.h_FLD_NR
                    jI += 1
                    If jarrTENi(jI \ K_JARR)(jI Mod K_JARR) > 0 Then 'daca sunt 2 fielduri , al doilea e 0, vezi verif la input sa nu fie 0 la cnj sau prop

                        CNJx = jarrTENi(jI \ K_JARR)(jI Mod K_JARR)
                        Dim arr0() As Integer = oDDj.JAR5T2Ds(iMap0).SidxsOf(CNJx)
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = UInt64.MaxValue

                        For wDims As Short = 0 To oDDvDims.nrd_J - 1
                            Jwm1 = arr0(wDims)
                            Dim pDims As Short = wDims + oDDvDims.nrd_H + 1
                            If BlkNEB.NEBini(pDims) + Jwm1 > BlkNEB.NEBend(pDims) OrElse BlkNEB.NEB(BlkNEB.NEBini(pDims) + Jwm1) < 0 Then GoTo SkipJ3
                            DJpar = DJpar + BlkNEB.NEJ_Ten(BlkNEB.NEBini(pDims) + Jwm1)
                        Next
                        InstatJ_T2Dcnj = -1
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = DJpar
                    End If
SkipJ3:
                DJpar = 0
                Next
            End If

        End Function
        ''' <summary>
        ''' Same steps as InstatJ_T1Dcnj, decoding keys with the JAR5T3Ds map.
        ''' </summary>
        Private Function InstatJ_T3Dcnj(ByVal oDDvDims As TYPES_DB.DDvTypeDims) As Short
            InstatJ_T3Dcnj = -2
            Dim DJpar As ULong
            Dim Jwm1 As Integer, CNJx As UInt64
            Dim jI As Integer = LPdyn.Sparini - 1

            If LP.ROWmode(wBlk) = 0 Then
                For wJcnt = 1 To oDDv.h_FLD_NR

                    jI += 1
                    If jarrTENi(jI \ K_JARR)(jI Mod K_JARR) > 0 Then 'daca sunt 2 fielduri , al doilea e 0, vezi verif la input sa nu fie 0 la cnj sau prop

                        CNJx = jarrTENi(jI \ K_JARR)(jI Mod K_JARR)
                        Dim arr0() As Integer = oDDj.JAR5T3Ds(iMap0).SidxsOf(CNJx)
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = UInt64.MaxValue

                        For wDims As Short = 0 To oDDvDims.nrd_J - 1
                            Jwm1 = arr0(wDims)
                            Dim pDims As Short = wDims + oDDvDims.nrd_H + 1
                            If BlkNEB.NEBini(pDims) + Jwm1 > BlkNEB.NEBend(pDims) OrElse BlkNEB.NEB(BlkNEB.NEBini(pDims) + Jwm1) < 0 Then GoTo SkipJ0
                            DJpar = DJpar + BlkNEB.NEB(BlkNEB.NEBini(pDims) + Jwm1)
                        Next
                        InstatJ_T3Dcnj = -1
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = DJpar
                    End If
SkipJ0:
                DJpar = 0
                Next
            ElseIf LP.ROWmode(wBlk) = 3 Then
                For wJcnt = 1 To LP.h_FLD_NR
                    jI += 1
                    If jarrTENi(jI \ K_JARR)(jI Mod K_JARR) > 0 Then 'daca sunt 2 fielduri , al doilea e 0, vezi verif la input sa nu fie 0 la cnj sau prop

                        CNJx = jarrTENi(jI \ K_JARR)(jI Mod K_JARR)
                        Dim arr0() As Integer = oDDj.JAR5T3Ds(iMap0).SidxsOf(CNJx)
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = UInt64.MaxValue

                        For wDims As Short = 0 To oDDvDims.nrd_J - 1
                            Jwm1 = arr0(wDims)
                            Dim pDims As Short = wDims + oDDvDims.nrd_H + 1
                            If BlkNEB.NEBini(pDims) + Jwm1 > BlkNEB.NEBend(pDims) OrElse BlkNEB.NEB(BlkNEB.NEBini(pDims) + Jwm1) < 0 Then GoTo SkipJ3
                            DJpar = DJpar + BlkNEB.NEJ_Ten(BlkNEB.NEBini(pDims) + Jwm1)
                        Next
                        InstatJ_T3Dcnj = -1
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = DJpar
                    End If
SkipJ3:
                DJpar = 0
                Next
            End If

        End Function
        ''' <summary>
        ''' Same steps as InstatJ_T1Dcnj, decoding keys with the JAR5T4Ds map.
        ''' </summary>
        Private Function InstatJ_T4Dcnj(ByVal oDDvDims As TYPES_DB.DDvTypeDims) As Short
            InstatJ_T4Dcnj = -2
            Dim DJpar As ULong
            Dim Jwm1 As Integer, CNJx As UInt64
            Dim jI As Integer = LPdyn.Sparini - 1

            If LP.ROWmode(wBlk) = 0 Then
                For wJcnt = 1 To oDDv.h_FLD_NR

                    jI += 1
                    If jarrTENi(jI \ K_JARR)(jI Mod K_JARR) > 0 Then 'daca sunt 2 fielduri , al doilea e 0, vezi verif la input sa nu fie 0 la cnj sau prop

                        CNJx = jarrTENi(jI \ K_JARR)(jI Mod K_JARR)
                        Dim arr0() As Integer = oDDj.JAR5T4Ds(iMap0).SidxsOf(CNJx)
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = UInt64.MaxValue

                        For wDims As Short = 0 To oDDvDims.nrd_J - 1
                            Jwm1 = arr0(wDims)
                            Dim pDims As Short = wDims + oDDvDims.nrd_H + 1
                            If BlkNEB.NEBini(pDims) + Jwm1 > BlkNEB.NEBend(pDims) OrElse BlkNEB.NEB(BlkNEB.NEBini(pDims) + Jwm1) < 0 Then GoTo SkipJ0
                            DJpar = DJpar + BlkNEB.NEB(BlkNEB.NEBini(pDims) + Jwm1)
                        Next
                        InstatJ_T4Dcnj = -1
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = DJpar
                    End If
SkipJ0:
                DJpar = 0
                Next
            ElseIf LP.ROWmode(wBlk) = 3 Then
                For wJcnt = 1 To LP.h_FLD_NR
                    jI += 1
                    If jarrTENi(jI \ K_JARR)(jI Mod K_JARR) > 0 Then 'daca sunt 2 fielduri , al doilea e 0, vezi verif la input sa nu fie 0 la cnj sau prop

                        CNJx = jarrTENi(jI \ K_JARR)(jI Mod K_JARR)
                        Dim arr0() As Integer = oDDj.JAR5T4Ds(iMap0).SidxsOf(CNJx)
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = UInt64.MaxValue

                        For wDims As Short = 0 To oDDvDims.nrd_J - 1
                            Jwm1 = arr0(wDims)
                            Dim pDims As Short = wDims + oDDvDims.nrd_H + 1
                            If BlkNEB.NEBini(pDims) + Jwm1 > BlkNEB.NEBend(pDims) OrElse BlkNEB.NEB(BlkNEB.NEBini(pDims) + Jwm1) < 0 Then GoTo SkipJ3
                            DJpar = DJpar + BlkNEB.NEJ_Ten(BlkNEB.NEBini(pDims) + Jwm1)
                        Next
                        InstatJ_T4Dcnj = -1
                        jarrTENi(jI \ K_JARR)(jI Mod K_JARR) = DJpar
                    End If
SkipJ3:
                DJpar = 0
                Next
            End If

        End Function

    End Class
#End Region

End Module
