' Helpers of JLayClass that turn a linear cell position (hash) or a stored join cell into
' one-based member indices per dimension, by dividing by the per-dimension multipliers dmk, and
' then test each index against its entity's xMin..xMax range and its selection. SetDDeSelA or
' MxDynS must run first, since they fill DDeSelA, the per-entity 0/1 selection arrays that
' InstatH, InstatHAlign and the InstatJ/InstatN helpers look up. The InstatJ and InstatN helpers
' scan h_FLD_UB + 1 slots from Sparini and mark fully selected slots in SelJ. The Align forms also
' record the indices in BigX or TgtToBigIdx.
Partial Public Module JOB_02
    Partial Public NotInheritable Class JLayClass

#Region "Private Classes and Properties ************************************************************************************************************************************"

        ' Chiediamo com La Definizione di Puntamento al Target

        ' Definizione di Target

        ' Definizione di Sorgente

        ' Base Sparsa - Per Indice iniziale di lettura

        ' Proprietà per funzione specializzata a supportare Pattern per Motori con Fill Mancante

#End Region


#Region "MxDyn Methods"

        ' Parametri per joined

#End Region

#Region "J-Methods"

        ''' <summary>
        ''' Decodes hpag into a member index for each dimension of view wDDv from nrd down to 2,
        ''' skipping dimensions flagged isj and leaving dimension 1 alone, and writes each index
        ''' into wSidx(w). Returns False at the first index that is outside xMin..xMax, whose SelA
        ''' flag differs from its tree's SelFlag, or for which BIdxSeek finds no record. On failure
        ''' wSidx may be partly filled.
        ''' </summary>
        Private Function JoinBlockTableInstatH_STD(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef wDDv As Short, ByRef hpag As Decimal, ByRef wEnts As Short(), ByRef wSidx As Integer()) As Boolean
            Dim Ret As Boolean = False
            Dim Cdim As Decimal
            Dim w As Short
            Dim Csid As Decimal = hpag
            Dim wMdk As Decimal

            ' Pass Thru (Filling Up) on all the Dimensions, hence for all the Instant Cells
            For w = oStm.oDtb.DDv(wDDv).Dims.nrd To 2 Step -1
                If oStm.oDtb.DDv(wDDv).Dims.isj(w) Then Continue For
                Dim wEnt As Short = wEnts(w)
                ' wMdk is 0 only before the first decoded dimension, which divides the whole
                ' position by its multiplier. Later dimensions first take the remainder by the
                ' previous multiplier, and skipped isj dimensions do not update wMdk. Example with
                ' dmk 20 then 4 and hpag 47: 47/20 gives 2, so index 3; 47 - 40 = 7, 7/4 gives 1,
                ' so index 2.
                If wMdk = 0 Then
                    Cdim = Int(Csid / oStm.oDtb.DDv(wDDv).Dims.dmk(w)) + 1
                    wMdk = oStm.oDtb.DDv(wDDv).Dims.dmk(w)
                Else
                    Cdim = Int(Csid / wMdk)
                    Cdim = Csid - (Cdim * wMdk)
                    wMdk = oStm.oDtb.DDv(wDDv).Dims.dmk(w)
                    Cdim = Int(Cdim / wMdk) + 1
                End If
                Cdim = Math.Truncate(Cdim)
                ' Indices outside xMin..xMax are rejected before they address SelA. There a
                ' member's flag sits at SelIni - xMin + 1 + index: for SelIni 100, xMin 1 and
                ' index 5 that is slot 105, and its value must equal SelFlag of the entity's Tree.
                If Cdim < oStm.oDtb.DDe(wEnt).xMin Or Cdim > oStm.oDtb.DDe(wEnt).xMax Then Return Ret

                ' Add Check of Select Base Activity
                If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wEnt).SelIni - oStm.oDtb.DDe(wEnt).xMin + 1 + Cdim) <> oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(wEnt).Tree) Then Return Ret
                ' BIdxSeek positions the entity on the member and the session entity's NoMatch
                ' flag is then read; a miss rejects the cell just as an unselected member does.
                oStm.oDtb.ENT(wEnt).BIdxSeek(oStm, CInt(Cdim))
                If oStm.SessionDTB.oEnt(wEnt).NoMatch Then Return Ret
                wSidx(w) = CInt(Cdim)
            Next

            Ret = True
            Return Ret
        End Function

        ''' <summary>
        ''' Rebuilds the member indices of the joined cell at position f + Jini + 1 and appends them
        ''' to retARRs as a new zero-based array of nrd entries taken from wSidx(1..nrd). wVal is
        ''' added to retVALs at the same time, so the two lists stay aligned by position. Entries of
        ''' wSidx that are not written here are copied as the caller left them;
        ''' JoinBlockTableInstatH_STD writes the non-isj dimensions 2..nrd.
        ''' </summary>
        Private Function JoinBlockTableAddRow_STD(ByVal oStm As COMMON_TYPES_NET.oStmType, ByRef oDDv As TYPES_DB.DDvType, ByVal retARRs As List(Of Integer()), ByVal retVALs As List(Of Double), ByVal JarrEngine128 As Boolean, ByRef j As Short, ByRef f As Short, ByRef Jini As Integer, ByRef wEnts As Short(), ByVal wSidx As Integer(), ByRef wNrd As Short, ByRef wNrj As Short, ByRef wVal As Double) As String
            Dim Ret As String
            Dim w As Short
            Dim Cdim As Decimal
            Dim Csid As Decimal
            Dim Ccel As Decimal
            Dim wMdk As Decimal
            ' With j = 0 there is no join, and the stored value at the position is used directly
            ' as the index of dimension 1. The arrays are paged, so a position splits into page
            ' position \ K_JARR and slot position Mod K_JARR; with K_JARR 1000, position 2503 is
            ' page 2, slot 503.
            If j = 0 Then
                Csid = oStm.oLay.LayProps.jarr064((f + Jini + 1) \ COMMON_GEN.K_JARR)(CInt((f + Jini + 1) Mod COMMON_GEN.K_JARR))

                Dim wEnt As Short = wEnts(1)
                wSidx(1) = CInt(Csid)
            Else
                ' Otherwise the stored value is a packed cell of join j, read from the 128 or 64
                ' table according to JarrEngine128. It is decoded into wSidx(wNrj..1) with the
                ' multipliers of DDj(j) by the same divide-and-remainder steps used elsewhere,
                ' without any range or selection check.
                If JarrEngine128 Then
                    Ccel = oStm.oLay.LayProps.jarr128((f + Jini + 1) \ COMMON_GEN.K_JARR)(CInt((f + Jini + 1) Mod COMMON_GEN.K_JARR))
                Else
                    Ccel = oStm.oLay.LayProps.jarr064((f + Jini + 1) \ COMMON_GEN.K_JARR)(CInt((f + Jini + 1) Mod COMMON_GEN.K_JARR))
                End If
                wMdk = 0
                For w = wNrj To 1 Step -1
                    Dim wEnt As Short = wEnts(w)
                    If wMdk = 0 Then
                        Csid = Math.Truncate(Ccel / oStm.oDtb.DDj(j).Dims.dmk(w)) + 1
                        wMdk = oStm.oDtb.DDj(j).Dims.dmk(w)
                    Else
                        Csid = Math.Truncate(Ccel / wMdk)
                        Csid = Ccel - (Csid * wMdk)
                        wMdk = oStm.oDtb.DDj(j).Dims.dmk(w)
                        Csid = Math.Truncate(Csid / wMdk) + 1
                    End If
                    Csid = Math.Truncate(Csid)
                    wSidx(w) = CInt(Csid)
                Next
            End If
            ' jsrc is a fresh array for each row, so later changes to wSidx for the next row do
            ' not alter rows already added to retARRs.
            Dim jsrc(oDDv.Dims.nrd - 1) As Integer
            Array.Copy(wSidx, 1, jsrc, 0, oDDv.Dims.nrd)
            retARRs.Add(jsrc)
            retVALs.Add(wVal)

            Return Ret
        End Function

        ''' <summary>
        ''' Decodes hash over the target layout, dimensions nrdTgt down to nrjTgt + 1 with
        ''' multipliers dmkTgt, and writes each one-based index into vVidx(w). Only the xMin..xMax
        ''' range of entity DDeTgt(w) is checked, not selection. The first out-of-range index
        ''' returns False, leaving vVidx partly written.
        ''' </summary>
        Public Function MxDynH(ByVal hash As Double, ByRef vVidx() As Integer) As Boolean
            Dim Ret As Boolean
            Dim w As Integer
            Dim Csid As Long

            For w = nrdTgt To nrjTgt + 1 Step -1
                ' The outermost dimension divides the whole hash. Each inner one takes the
                ' remainder of hash by dmkTgt(w + 1), divides it by dmkTgt(w) and adds 1 for a
                ' one-based index. With dmkTgt 20 and 4 and hash 47: 47/20 gives 2, index 3; 47 -
                ' 40 = 7, 7/4 gives 1, index 2.
                If w = nrdTgt Then
                    Csid = Math.Truncate(hash / dmkTgt(w)) + 1
                Else
                    Csid = Math.Truncate((hash - (Math.Truncate(hash / dmkTgt(w + 1)) * dmkTgt(w + 1))) / dmkTgt(w)) + 1
                End If
                If Csid > oDtb.DDe(DDeTgt(w)).xMax OrElse Csid < oDtb.DDe(DDeTgt(w)).xMin Then Return Ret
                vVidx(w) = CInt(Csid)
            Next
            Ret = True
            Return Ret
        End Function

        ''' <summary>
        ''' Gives each entity of DDeCur(1..nrdCur) a DDeSelA array sized xMax + 1 with every member
        ''' from xMin to xMax marked 1. Later checks therefore pass any in-range member regardless
        ''' of the session selection. Unlike SetDDeSelA, it does not look for an existing entry
        ''' before adding.
        ''' </summary>
        Public Sub MxDynS(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal nrdCur As Short, ByVal DDeCur() As Short)
            Dim SelA As Byte() = oStm.SessionDTB.oSel.SelA
            Dim SelFlag As Byte() = oStm.SessionDTB.oSel.SelFlag
            For i As Short = 1 To nrdCur
                Dim iENT As Short = DDeCur(i)
                Dim oDDe As TYPES_DB.DDeType = oDtb.DDe(iENT)
                Dim arrSel(oDDe.xMax) As Byte
                For k = oDDe.xMin To oDDe.xMax
                    arrSel(k) = 1
                Next
                DDeSelA.Add(iENT, arrSel)
            Next
        End Sub

        ''' <summary>
        ''' Builds DDeSelA entries from the session selection for each entity of DDeCur(1..nrdCur)
        ''' that is not already present, so an earlier entry, for example one from MxDynS, is kept.
        ''' The array is indexed directly by member index, and slots below xMin stay 0.
        ''' </summary>
        Public Sub SetDDeSelA(ByVal oStm As COMMON_TYPES_NET.oStmType, ByVal nrdCur As Short, ByVal DDeCur() As Short)
            Dim SelA As Byte() = oStm.SessionDTB.oSel.SelA
            Dim SelFlag As Byte() = oStm.SessionDTB.oSel.SelFlag
            For i As Short = 1 To nrdCur
                Dim iENT As Short = DDeCur(i)
                If DDeSelA.ContainsKey(iENT) Then Continue For
                Dim oDDe As TYPES_DB.DDeType = oDtb.DDe(iENT)
                Dim arrSel(oDDe.xMax) As Byte
                For k = oDDe.xMin To oDDe.xMax
                    ' In VB, True converts to -1, so the negated comparison yields 1 for a member
                    ' whose SelA flag equals its tree's SelFlag and 0 otherwise.
                    arrSel(k) = CByte(-(SelA(oStm.oDtb.DDe(iENT).SelIni - oStm.oDtb.DDe(iENT).xMin + 1 + k) = SelFlag(oStm.oDtb.DDe(iENT).Tree)))
                Next
                DDeSelA.Add(iENT, arrSel)
            Next
        End Sub

        ''' <summary>
        ''' Returns True when the cell at linear position hash has, in each target dimension from
        ''' nrdTgt down to nrjTgt + 1, an index within xMin..xMax that is marked in DDeSelA. The
        ''' decoded indices are not kept. Decimal arithmetic keeps the division exact for positions
        ''' larger than a Double holds exactly.
        ''' </summary>
        Public Function InstatH(ByVal hash As Decimal) As Boolean
            Dim Ret As Boolean = False

            Dim Csid As Decimal
            Dim w As Integer
            For w = nrdTgt To nrjTgt + 1 Step -1
                If w = nrdTgt Then
                    Csid = Math.Truncate(hash / dmkTgt(w)) + 1
                Else
                    Csid = Math.Truncate((hash - (Math.Truncate(hash / dmkTgt(w + 1)) * dmkTgt(w + 1))) / dmkTgt(w)) + 1
                End If
                ' OrElse stops before the DDeSelA lookup, so an index outside xMin..xMax is never
                ' used to address the selection array.
                If Csid > oDtb.DDe(DDeTgt(w)).xMax OrElse Csid < oDtb.DDe(DDeTgt(w)).xMin OrElse DDeSelA(DDeTgt(w))(CInt(Csid)) = 0 Then Return Ret
            Next
            Ret = True
            Return Ret
        End Function
        ''' <summary>
        ''' Same test as the Decimal overload using Double arithmetic, with the index truncated into
        ''' a Long.
        ''' </summary>
        Public Function InstatH(ByVal hash As Double) As Boolean
            Dim Ret As Boolean = False

            Dim Csid As Long
            Dim w As Integer
            For w = nrdTgt To nrjTgt + 1 Step -1
                If w = nrdTgt Then
                    Csid = Math.Truncate(hash / dmkTgt(w)) + 1
                Else
                    Csid = Math.Truncate((hash - (Math.Truncate(hash / dmkTgt(w + 1)) * dmkTgt(w + 1))) / dmkTgt(w)) + 1
                End If
                If Csid > oDtb.DDe(DDeTgt(w)).xMax OrElse Csid < oDtb.DDe(DDeTgt(w)).xMin OrElse DDeSelA(DDeTgt(w))(CInt(Csid)) = 0 Then Return Ret
            Next
            Ret = True
            Return Ret
        End Function
        ''' <summary>
        ''' Form for cells whose indices are already known. arr3 holds them zero-based, arr3(w - 1)
        ''' for dimension w, for dimensions 1..nrd_H of oDDvDims, and each is checked against its
        ''' entity's range and DDeSelA.
        ''' </summary>
        Private Function InstatH(ByVal oDDvDims As TYPES_DB.DDvTypeDims, ByVal arr3() As UInt32) As Boolean
            Dim Ret As Boolean = False
            Dim w As Short
            Dim wEnt As Short
            Dim wSid As Integer

            For w = 1 To oDDvDims.nrd_H
                wEnt = oDDvDims.DDe(w)
                wSid = CInt(arr3(w - 1))
                If wSid > oDtb.DDe(wEnt).xMax OrElse wSid < oDtb.DDe(wEnt).xMin OrElse DDeSelA(wEnt)(wSid) = 0 Then Return Ret
            Next

            Ret = True
            Return Ret
        End Function

        ''' <summary>
        ''' Pattern form: the first index, arr3(0), must be in PatternTimeHorizon and is not range
        ''' or selection checked. Dimensions 2..nrd_H then get the same checks as InstatH. A first
        ''' index outside the pattern returns False at once.
        ''' </summary>
        Private Function InstatHpattern(ByVal oDDvDims As TYPES_DB.DDvTypeDims, ByVal arr3() As UInt32) As Boolean
            Dim Ret As Boolean = False
            If PatternTimeHorizon.Contains(CInt(arr3(0))) Then
                Dim w As Short
                Dim wEnt As Short
                Dim wSid As Integer

                For w = 2 To oDDvDims.nrd_H
                    wEnt = oDDvDims.DDe(w)
                    wSid = CInt(arr3(w - 1))
                    If wSid > oDtb.DDe(wEnt).xMax OrElse wSid < oDtb.DDe(wEnt).xMin OrElse DDeSelA(wEnt)(wSid) = 0 Then Return Ret
                Next
                Ret = True
            End If
            Return Ret
        End Function

        ''' <summary>
        ''' Decodes hash over the big layout (nrdBig down to nrjBig + 1, dmkBig, DDeBig) and
        ''' requires each index to be in range and selected. Each index is then mapped onto target
        ''' dimensions through TgtToBigPos and TgtToBigOff, with results written into the
        ''' TgtToBigIdx field. ListRelatedNr restarts at 0 on each call, so ListRelated only counts
        ''' entries gathered for this hash.
        ''' </summary>
        Public Function InstatHAlign(ByVal hash As Decimal, ByRef ListRelated() As Integer, ByRef ListRelatedNr As Integer) As Boolean
            Dim Ret As Boolean = False
            ListRelatedNr = 0
            Dim Csid As Decimal
            Dim w As Integer
            For w = nrdBig To nrjBig + 1 Step -1
                If w = nrdBig Then
                    Csid = Math.Truncate(hash / dmkBig(w)) + 1
                Else
                    Csid = Math.Truncate((hash - (Math.Truncate(hash / dmkBig(w + 1)) * dmkBig(w + 1))) / dmkBig(w)) + 1
                End If
                If Csid > oDtb.DDe(DDeBig(w)).xMax OrElse Csid < oDtb.DDe(DDeBig(w)).xMin OrElse DDeSelA(DDeBig(w))(CInt(Csid)) = 0 Then Return Ret

                ' Check Compat Dims
                For z = 1 To nrdTgt
                    ' A target dimension whose TgtToBigPos equals w aligns on this big dimension.
                    ' Offset -1 copies the index unchanged, and an offset of 0 or more replaces it
                    ' with the related index XRELS_Get returns for that offset. Other negative
                    ' offsets leave TgtToBigIdx(z) as it was.
                    If TgtToBigPos(z) = w Then

                        If TgtToBigOff(z) = -1 Then
                            TgtToBigIdx(z) = CInt(Csid)
                        ElseIf TgtToBigOff(z) >= 0 Then
                            TgtToBigIdx(z) = oDtb.ENT(DDeBig(w)).XCDR.XRELS_Get(CInt(Csid), TgtToBigOff(z))

                            ' Subrel
                        End If

                    ElseIf -TgtToBigPos(z) = w Then ' Allineamento su Subrel

                        ' A negative TgtToBigPos aligns through a sub-relation of big dimension
                        ' -TgtToBigPos. Offset -1 still copies the index, while an offset of 0 or
                        ' more asks the target entity for its related members, passing the offset
                        ' plus 4, and appends them to ListRelated, counting in ListRelatedNr.
                        If TgtToBigOff(z) = -1 Then ' Subrel
                            TgtToBigIdx(z) = CInt(Csid)

                        ElseIf TgtToBigOff(z) >= 0 Then
                            oDtb.ENT(DDeTgt(z)).GetListRelated(oStm, CShort(TgtToBigOff(z) + 4), Csid, ListRelated, ListRelatedNr)

                        End If
                    End If
                Next
            Next
            Ret = True
            Return Ret
        End Function
        ''' <summary>
        ''' Double counterpart of the Decimal overload, with the same checks and the same writes to
        ''' TgtToBigIdx and ListRelated.
        ''' </summary>
        Public Function InstatHAlign(ByVal hash As Double, ByRef ListRelated() As Integer, ByRef ListRelatedNr As Integer) As Boolean
            Dim Ret As Boolean = False
            ListRelatedNr = 0
            Dim Csid As Long
            Dim w As Integer
            For w = nrdBig To nrjBig + 1 Step -1
                If w = nrdBig Then
                    Csid = Math.Truncate(hash / dmkBig(w)) + 1
                Else
                    Csid = Math.Truncate((hash - (Math.Truncate(hash / dmkBig(w + 1)) * dmkBig(w + 1))) / dmkBig(w)) + 1
                End If
                If Csid > oDtb.DDe(DDeBig(w)).xMax OrElse Csid < oDtb.DDe(DDeBig(w)).xMin OrElse DDeSelA(DDeBig(w))(CInt(Csid)) = 0 Then Return Ret

                ' Check Compat Dims
                For z = 1 To nrdTgt
                    If TgtToBigPos(z) = w Then

                        If TgtToBigOff(z) = -1 Then
                            TgtToBigIdx(z) = CInt(Csid)
                        ElseIf TgtToBigOff(z) >= 0 Then
                            TgtToBigIdx(z) = oDtb.ENT(DDeBig(w)).XCDR.XRELS_Get(CInt(Csid), TgtToBigOff(z))

                            ' Subrel
                        End If

                    ElseIf -TgtToBigPos(z) = w Then ' Allineamento su Subrel

                        If TgtToBigOff(z) = -1 Then ' Subrel
                            TgtToBigIdx(z) = CInt(Csid)

                        ElseIf TgtToBigOff(z) >= 0 Then
                            oDtb.ENT(DDeTgt(z)).GetListRelated(oStm, CShort(TgtToBigOff(z) + 4), Csid, ListRelated, ListRelatedNr)
                        End If
                    End If
                Next
            Next
            Ret = True
            Return Ret
        End Function
        ''' <summary>
        ''' Index-based form: the big-layout indices come from arr3 (arr3(w - 1) for dimension w,
        ''' 1..nrd_H) instead of a hash, and the first one is shifted down by Delta before any
        ''' check. The TgtToBigIdx parameter hides the field of that name, so aligned indices go
        ''' into the caller's array. Example: arr3(0) = 12 with Delta 2 is checked and aligned as
        ''' index 10.
        ''' </summary>
        Private Function InstatHAlign(ByVal oDDvDims As TYPES_DB.DDvTypeDims, ByVal arr3() As UInt32, ByVal Delta As Integer, ByVal TgtToBigIdx As Integer(), ByRef ListRelated() As Integer, ByRef ListRelatedNr As Integer) As Boolean
            Dim Ret As Boolean = False
            ListRelatedNr = 0
            Dim Csid As Integer
            Dim w As Short
            For w = 1 To oDDvDims.nrd_H
                Csid = CInt(arr3(w - 1))
                If w = 1 Then
                    Csid -= Delta
                End If
                If Csid > oDtb.DDe(oDDvDims.DDe(w)).xMax OrElse Csid < oDtb.DDe(oDDvDims.DDe(w)).xMin OrElse DDeSelA(oDDvDims.DDe(w))(Csid) = 0 Then Return Ret

                ' Check Compat Dims
                For z = 1 To nrdTgt
                    If TgtToBigPos(z) = w Then

                        If TgtToBigOff(z) = -1 Then
                            TgtToBigIdx(z) = Csid
                        ElseIf TgtToBigOff(z) >= 0 Then
                            TgtToBigIdx(z) = oDtb.ENT(DDeBig(w)).XCDR.XRELS_Get(Csid, TgtToBigOff(z))

                            ' Subrel
                        End If

                    ElseIf -TgtToBigPos(z) = w Then ' Allineamento su Subrel

                        If TgtToBigOff(z) = -1 Then ' Subrel
                            TgtToBigIdx(z) = Csid

                        ElseIf TgtToBigOff(z) >= 0 Then
                            oDtb.ENT(DDeTgt(z)).GetListRelated(oStm, CShort(TgtToBigOff(z) + 4), Csid, ListRelated, ListRelatedNr)

                        End If
                    End If
                Next
            Next

            Ret = True
            Return Ret
        End Function

        ''' <summary>
        ''' Decodes hash over oDDvTgt from nrd down to nrj + 1. For each selected member that
        ''' BIdxSeek finds, it stores the index and the code in weidx and wEcod at zero-based
        ''' position w - 1. An out-of-range index or a seek miss ends the function with its default
        ''' value, False. Unlike JoinBlockTableInstatH_STD, an unselected member does not reject the
        ''' cell; it is skipped and its slots keep their previous contents.
        ''' </summary>
        Private Function InstatHcalcEX(ByRef hash As Decimal, ByRef wEnts As Short(), ByRef weidx As Integer(), ByRef wEcod As String()) As Boolean
            Dim Ret As Boolean = False
            Dim Csid As Decimal
            Dim w As Short
            Dim wMdk As Decimal

            For w = oDDvTgt.Dims.nrd To oDDvTgt.Dims.nrj + 1 Step -1
                Dim wEnt As Short = wEnts(w - 1)
                If wMdk = 0 Then
                    Csid = Int(hash / oDDvTgt.Dims.dmk(w)) + 1
                    wMdk = oDDvTgt.Dims.dmk(w)
                Else
                    Csid = Int(hash / wMdk)
                    Csid = hash - (Csid * wMdk)
                    wMdk = oDDvTgt.Dims.dmk(w)
                    Csid = Int(Csid / wMdk) + 1
                End If
                Csid = Math.Truncate(Csid)
                If Csid < oStm.oDtb.DDe(wEnt).xMin Or Csid > oStm.oDtb.DDe(wEnt).xMax Then Exit Function
                If oStm.SessionDTB.oSel.SelA(oStm.oDtb.DDe(wEnt).SelIni - oStm.oDtb.DDe(wEnt).xMin + 1 + Csid) = oStm.SessionDTB.oSel.SelFlag(oStm.oDtb.DDe(wEnt).Tree) Then
                    oStm.oDtb.ENT(wEnt).BIdxSeek(oStm, CInt(Csid))
                    If oStm.SessionDTB.oEnt(wEnt).NoMatch Then Exit Function
                    weidx(w - 1) = CInt(Csid)
                    wEcod(w - 1) = oStm.oDtb.ENT(wEnt).B_CodeGet(oStm)
                End If

            Next

            Ret = True
            Return Ret
        End Function

#Region "Helper per J con Base Jarr-128"
        ''' <summary>
        ''' Marks in JM.SelJ each slot h of the current view whose packed join cell, read from
        ''' JOBjarr128 starting at position Sparini, decodes to in-range, selected members in all
        ''' nrjCur dimensions. JM.InStatus is set when any slot is marked. Slots holding -1 are
        ''' empty and skipped. Failing slots leave SelJ untouched, so SelJ only gains marks.
        ''' </summary>
        Private Sub InstatJ128(ByVal JM As JarrModType, ByVal oDDvCur As TYPES_DB.DDvType, ByVal nrjCur As Short, ByVal dmkCur() As Decimal, ByVal DDeCur() As Short)
            Dim Csid As Decimal
            Dim Ccel As Decimal
            Dim wMdk As Decimal
            Dim Cord As Short
            Dim Cdim As Short
            Dim isSelected As Short

            ' Cj starts one below Sparini because it is incremented before each read, so slot h
            ' reads position Sparini + h.
            Dim Cj As Integer = Sparini - 1
            Dim h As Short
            For h = 0 To oDDvCur.h_FLD_UB
                Cj += 1
                Ccel = JOBjarr128(Cj \ COMMON_GEN.K_JARR)(Cj Mod COMMON_GEN.K_JARR)
                If Ccel = -1 Then Continue For
                wMdk = 0
                isSelected = 0
                ' isSelected adds the 0/1 DDeSelA flag of each decoded index, so it reaches nrjCur
                ' only when every dimension was decoded and selected; an out-of-range index leaves
                ' the loop early with a smaller count. Example: nrjCur 3 with flags 1, 1, 0 sums
                ' to 2, and the slot is not marked.
                For Cdim = nrjCur To 1 Step -1
                    If wMdk = 0 Then
                        Csid = Math.Truncate(Ccel / dmkCur(Cdim)) + 1
                        wMdk = dmkCur(Cdim)
                    Else
                        Csid = Math.Truncate(Ccel / wMdk)
                        Csid = Ccel - (Csid * wMdk)
                        wMdk = dmkCur(Cdim)
                        Csid = Math.Truncate(Csid / wMdk) + 1
                    End If
                    If Csid > oDtb.DDe(DDeCur(Cdim)).xMax OrElse Csid < oDtb.DDe(DDeCur(Cdim)).xMin Then Exit For
                    isSelected += DDeSelA(DDeCur(Cdim))(CInt(Csid))
                Next
                If isSelected = nrjCur Then
                    JM.SelJ(h) = 1
                    JM.InStatus = True
                End If
            Next
        End Sub
#End Region

#Region "Helper per J con Base Jarr-64"
        ''' <summary>
        ''' Same scan as InstatJ128 over JOBjarr064, using Double cells and a Long index instead of
        ''' Decimal, with -1 again marking an empty slot.
        ''' </summary>
        Private Sub InstatJ064(ByVal JM As JarrModType, ByVal oDDvCur As TYPES_DB.DDvType, ByVal nrjCur As Short, ByVal dmkCur() As Decimal, ByVal DDeCur() As Short)
            Dim Csid As Long
            Dim Ccel As Double
            Dim wMdk As Double
            Dim Cord As Short
            Dim Cdim As Short
            Dim isSelected As Short

            Dim Cj As Integer = Sparini - 1
            Dim h As Short
            For h = 0 To oDDvCur.h_FLD_UB
                Cj += 1
                Ccel = JOBjarr064(Cj \ COMMON_GEN.K_JARR)(Cj Mod COMMON_GEN.K_JARR)
                If Ccel = -1 Then Continue For
                wMdk = 0
                isSelected = 0
                For Cdim = nrjCur To 1 Step -1
                    If wMdk = 0 Then
                        Csid = Math.Truncate(Ccel / dmkCur(Cdim)) + 1
                        wMdk = dmkCur(Cdim)
                    Else
                        Csid = Math.Truncate(Ccel / wMdk)
                        Csid = Ccel - (Csid * wMdk)
                        wMdk = dmkCur(Cdim)
                        Csid = Math.Truncate(Csid / wMdk) + 1
                    End If
                    If Csid > oDtb.DDe(DDeCur(Cdim)).xMax OrElse Csid < oDtb.DDe(DDeCur(Cdim)).xMin Then Exit For
                    isSelected += DDeSelA(DDeCur(Cdim))(CInt(Csid))
                Next
                If isSelected = nrjCur Then
                    JM.SelJ(h) = 1
                    JM.InStatus = True
                End If
            Next
        End Sub
#End Region

#Region "Helper per J con Base Jarr-TEN"
        ''' <summary>
        ''' Same marking as InstatJ128, but table iMap0 of JOBjarrTEN_LNG stores keys, with 0
        ''' meaning empty. A key's member indices come from SidxsOf on the join's lookup structure
        ''' chosen by EngineBit, not from division. The 32-bit structure receives the key converted
        ''' to UInteger.
        ''' </summary>
        Private Sub InstatJTEN(ByVal iMap0 As Short, ByVal JM As JarrModType, ByVal oDDvCur As TYPES_DB.DDvType, ByVal oCnjCur As TYPES_DB.DDjType, ByVal nrjCur As Short, ByVal dmkCur() As Decimal, ByVal DDeCur() As Short)
            Dim Csid As Integer
            Dim Ccel As ULong
            Dim wMdk As Decimal
            Dim Cord As Short
            Dim HasDel As Boolean
            Dim Cj As Integer = Sparini - 1
            Dim cnt As Short
            Dim ListSid() As Integer
            Dim wis As Short
            For cnt = 0 To oDDvCur.h_FLD_UB
                Cj += 1
                Ccel = JOBjarrTEN_LNG(iMap0)(Cj \ COMMON_GEN.K_JARR)(Cj Mod COMMON_GEN.K_JARR)
                If Ccel = 0 Then Continue For

                Select Case oCnjCur.EngineBit
                    Case BoardSharedStructures.EngineBit.eBit32
                        ListSid = oCnjCur.JAR5T1Ds(iMap0).SidxsOf(CUInt(Ccel))
                    Case BoardSharedStructures.EngineBit.eBit64
                        ListSid = oCnjCur.JAR5T2Ds(iMap0).SidxsOf(Ccel)
                    Case BoardSharedStructures.EngineBit.eBit128
                        ListSid = oCnjCur.JAR5T3Ds(iMap0).SidxsOf(Ccel)
                    Case BoardSharedStructures.EngineBit.eBit256
                        ListSid = oCnjCur.JAR5T4Ds(iMap0).SidxsOf(Ccel)
                End Select

                Dim isSelected As Short = 0
                ' ListSid is zero-based while the join's entity list Dims.DDe is one-based, hence
                ' wis + 1 for the entity and wis for the index.
                For wis = 0 To nrjCur - 1
                    Dim Cdim As Short = oCnjCur.Dims.DDe(wis + 1)
                    Csid = ListSid(wis)
                    If Csid > oDtb.DDe(Cdim).xMax OrElse Csid < oDtb.DDe(Cdim).xMin Then Exit For
                    isSelected += DDeSelA(Cdim)(Csid)
                Next
                If isSelected = nrjCur Then
                    JM.SelJ(cnt) = 1
                    JM.InStatus = True
                End If
            Next
        End Sub
#End Region

#Region "Helper per J-Align con Base Jarr-128"
        ''' <summary>
        ''' Align form of InstatJ128: besides marking SelJ and InStatus, it stores each decoded
        ''' index in JM.BigX(Cdim, h). An index is stored as soon as it is in range, selected or
        ''' not, so BigX can hold values for slots left unmarked. An out-of-range index stops
        ''' storing for that slot.
        ''' </summary>
        Private Sub InstatJ128Align(ByVal JM As JarrModAlignType, ByVal oDDvCur As TYPES_DB.DDvType, ByVal nrjCur As Short, ByVal dmkCur() As Decimal, ByVal DDeCur() As Short)
            Dim Csid As Decimal
            Dim Ccel As Decimal
            Dim wMdk As Decimal
            Dim Cord As Short
            Dim Cdim As Short
            Dim isSelected As Short

            Dim Cj As Integer = Sparini - 1
            Dim h As Short
            For h = 0 To oDDvCur.h_FLD_UB
                Cj += 1
                Ccel = JOBjarr128(Cj \ COMMON_GEN.K_JARR)(Cj Mod COMMON_GEN.K_JARR)
                If Ccel = -1 Then Continue For
                wMdk = 0
                isSelected = 0
                For Cdim = nrjCur To 1 Step -1
                    If wMdk = 0 Then
                        Csid = Math.Truncate(Ccel / dmkCur(Cdim)) + 1
                        wMdk = dmkCur(Cdim)
                    Else
                        Csid = Math.Truncate(Ccel / wMdk)
                        Csid = Ccel - (Csid * wMdk)
                        wMdk = dmkCur(Cdim)
                        Csid = Math.Truncate(Csid / wMdk) + 1
                    End If
                    If Csid > oDtb.DDe(DDeCur(Cdim)).xMax OrElse Csid < oDtb.DDe(DDeCur(Cdim)).xMin Then Exit For
                    Dim Cidx As Integer = CInt(Csid)
                    isSelected += DDeSelA(DDeCur(Cdim))(Cidx)
                    JM.BigX(Cdim, h) = Cidx
                Next
                If isSelected = nrjCur Then
                    JM.SelJ(h) = 1
                    JM.InStatus = True
                End If
            Next
        End Sub
#End Region

#Region "Helper per J-Align con Base Jarr-64"
        ''' <summary>
        ''' Double and Long counterpart of InstatJ128Align over JOBjarr064, with the same BigX and
        ''' SelJ writes.
        ''' </summary>
        Private Sub InstatJ064Align(ByVal JM As JarrModAlignType, ByVal oDDvCur As TYPES_DB.DDvType, ByVal nrjCur As Short, ByVal dmkCur() As Decimal, ByVal DDeCur() As Short)
            Dim Csid As Long
            Dim Ccel As Double
            Dim wMdk As Double
            Dim Cord As Short
            Dim Cdim As Short
            Dim isSelected As Short

            Dim Cj As Integer = Sparini - 1
            Dim h As Short
            For h = 0 To oDDvCur.h_FLD_UB
                Cj += 1
                Ccel = JOBjarr064(Cj \ COMMON_GEN.K_JARR)(Cj Mod COMMON_GEN.K_JARR)
                If Ccel = -1 Then Continue For
                wMdk = 0
                isSelected = 0
                For Cdim = nrjCur To 1 Step -1
                    If wMdk = 0 Then
                        Csid = Math.Truncate(Ccel / dmkCur(Cdim)) + 1
                        wMdk = dmkCur(Cdim)
                    Else
                        Csid = Math.Truncate(Ccel / wMdk)
                        Csid = Ccel - (Csid * wMdk)
                        wMdk = dmkCur(Cdim)
                        Csid = Math.Truncate(Csid / wMdk) + 1
                    End If
                    If Csid > oDtb.DDe(DDeCur(Cdim)).xMax OrElse Csid < oDtb.DDe(DDeCur(Cdim)).xMin Then Exit For
                    Dim Cidx As Integer = CInt(Csid)
                    isSelected += DDeSelA(DDeCur(Cdim))(Cidx)
                    JM.BigX(Cdim, h) = Cidx
                Next
                If isSelected = nrjCur Then
                    JM.SelJ(h) = 1
                    JM.InStatus = True
                End If
            Next
        End Sub
#End Region

#Region "Helper per J-Align con Base Jarr-TEN"
        ''' <summary>
        ''' Align form of InstatJTEN, which also writes each in-range index returned by SidxsOf into
        ''' JM.BigX for slot cnt.
        ''' </summary>
        Private Sub InstatJTENAlign(ByVal iMap0 As Short, ByVal JM As JarrModAlignType, ByVal oDDvCur As TYPES_DB.DDvType, ByVal oCnjCur As TYPES_DB.DDjType, ByVal nrjCur As Short, ByVal dmkCur() As Decimal, ByVal DDeCur() As Short)
            Dim Csid As Integer
            Dim Ccel As ULong
            Dim wMdk As Decimal
            Dim Cord As Short
            Dim HasDel As Boolean
            Dim Cj As Integer = Sparini - 1
            Dim cnt As Short
            Dim ListSid() As Integer
            Dim wis As Short
            For cnt = 0 To oDDvCur.h_FLD_UB
                Cj += 1
                Ccel = JOBjarrTEN_LNG(iMap0)(Cj \ COMMON_GEN.K_JARR)(Cj Mod COMMON_GEN.K_JARR)
                If Ccel = 0 Then Continue For

                Select Case oCnjCur.EngineBit
                    Case BoardSharedStructures.EngineBit.eBit32
                        ListSid = oCnjCur.JAR5T1Ds(iMap0).SidxsOf(CUInt(Ccel))
                    Case BoardSharedStructures.EngineBit.eBit64
                        ListSid = oCnjCur.JAR5T2Ds(iMap0).SidxsOf(Ccel)
                    Case BoardSharedStructures.EngineBit.eBit128
                        ListSid = oCnjCur.JAR5T3Ds(iMap0).SidxsOf(Ccel)
                    Case BoardSharedStructures.EngineBit.eBit256
                        ListSid = oCnjCur.JAR5T4Ds(iMap0).SidxsOf(Ccel)
                End Select

                Dim isSelected As Short = 0
                For wis = 0 To nrjCur - 1
                    Dim Cdim As Short = oCnjCur.Dims.DDe(wis + 1)
                    Csid = ListSid(wis)
                    If Csid > oDtb.DDe(Cdim).xMax OrElse Csid < oDtb.DDe(Cdim).xMin Then Exit For
                    isSelected += DDeSelA(Cdim)(Csid)
                    ' BigX is indexed here by wis + 1, starting at 1, as the 128 and 64 variants
                    ' use Cdim starting at 1.
                    JM.BigX(wis + 1, cnt) = Csid
                Next
                If isSelected = nrjCur Then
                    JM.SelJ(cnt) = 1
                    JM.InStatus = True
                End If
            Next
        End Sub
#End Region


#Region "Helper per N-ALIGN"
        ''' <summary>
        ''' Single-dimension scan with no table, where the member index is the slot position itself.
        ''' Cj starts at Sparini and is incremented first, so slot h tests index Sparini + h + 1;
        ''' with Sparini 0, slot 0 is member 1. Only xMax is checked. A slot is marked, with its
        ''' index stored in BigX(1, h), when the DDeSelA flag is exactly 1.
        ''' </summary>
        Private Sub InstatNAlign(ByVal JM As JarrModAlignType, ByVal oDDvCur As TYPES_DB.DDvType, ByVal oDDeCur As TYPES_DB.DDeType)
            Dim Csid As Long
            Dim Cj As Integer = Sparini
            For h As Short = 0 To oDDvCur.h_FLD_UB
                Cj += 1
                Csid = Cj
                If Csid <= oDDeCur.xMax Then
                    If DDeSelA(oDDeCur.iDDe)(CInt(Csid)) = 1 Then
                        JM.SelJ(h) = 1
                        JM.InStatus = True
                        JM.BigX(1, h) = CInt(Csid)
                    End If
                End If
            Next
        End Sub
#End Region

#Region "Helper per N"
        ''' <summary>
        ''' Same scan as InstatNAlign without writing BigX: slot h tests index Sparini + h + 1
        ''' against xMax and DDeSelA.
        ''' </summary>
        Private Sub InstatN(ByVal JM As JarrModType, ByVal oDDvCur As TYPES_DB.DDvType, ByVal oDDeCur As TYPES_DB.DDeType)
            Dim Csid As Long
            Dim Cj As Integer = Sparini
            For h As Short = 0 To oDDvCur.h_FLD_UB
                Cj += 1
                Csid = Cj
                If Csid <= oDDeCur.xMax Then
                    If DDeSelA(oDDeCur.iDDe)(CInt(Csid)) = 1 Then
                        JM.SelJ(h) = 1
                        JM.InStatus = True
                    End If
                End If
            Next
        End Sub
#End Region


#End Region

    End Class
End Module
