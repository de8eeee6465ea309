' Holds per-session entity lookup state and a chunked in-memory store for entities. The store
' keeps relation arrays, code and description strings, and case-insensitive maps from code or
' description to index, split into pieces of at most 45,000,000 entries. XCDRtype sends every
' access through helper methods that find or compute the right piece. Relations sit in
' dictionaries keyed by Sidx. Code and description lists are addressed by position from a 1-based
' Sidx, and the two string maps grow by appending a new dictionary when the last one is full.
' ChunkNR0, raised by XRELS_Add and reset by XRELS_Clear, picks between a single-dictionary fast
' path and a scan over all pieces.
Imports BEng.TYPES_DB

''' <summary>
''' Serializable holder of per-session state. The constructor sets only iDDe, so every other field
''' keeps its default (0, False, Nothing) until a caller assigns it.
''' </summary>
<Serializable()> _
Public NotInheritable Class clsSessionENT
    Public iDDe As Short

    'Variabili Session per check/collapse (globale o per DDe ?)
    Public Sidx As Integer
    Public CurPtr As Integer
    Public Instat As Integer

    Public Index As ENTindexEnum
    Public NoMatch As Boolean    'in RetrieveENT serve per sapere se non c'è corrispondenza codice

    Public DescChecked As Boolean


    'variabili di sessione objects per valore='piramid'
    Public KLS_BookedByThisSlave As Boolean

    Public IdxPtrByIdx() As Integer
    Public Sub New(CurDDe As Short)
        iDDe = CurDDe
    End Sub
End Class

Public NotInheritable Class XCDRtype
    ''' <summary>
    ''' Upper size of every piece. Once a piece holds this many entries, the next entry opens a new
    ''' piece, which keeps each collection below a single-object size.
    ''' </summary>
    Private Const K_ENTS_CHUNK As Integer = 45000000
    Public XRELS As List(Of Dictionary(Of Integer, Integer()))
    Public lstCOD As List(Of List(Of String))
    Public lstDES As List(Of List(Of String))
    Public dicCX As List(Of Dictionary(Of String, Integer))
    Public dicDX As List(Of Dictionary(Of String, Integer))

    Public IdxPtrStd As List(Of Integer)

    Private iDDe As Short
    Public ChunkNR0 As Integer
    ''' <summary>
    ''' Expected entity count passed to the constructor, reused to size new relation chunks and
    ''' cleared lists.
    ''' </summary>
    Private xMaxInitial As Integer
    ''' <summary>
    ''' Running count of relations, raised by XRELS_Add and lowered by XRELS_Remove. XRELS_Count
    ''' returns this value, not a sum of dictionary counts.
    ''' </summary>
    Private xMaxCurrent As Integer
    ''' <summary>
    ''' Pre-sizes chunk 0 of relations and lists to xMax+1 capped at the chunk size; the string maps
    ''' are sized to xMax+1 without the cap. With xMax 0, relations start with a default-capacity
    ''' dictionary.
    ''' </summary>
    Public Sub New(HereDDe As Short, xMax As Integer)
        iDDe = HereDDe
        xMaxInitial = xMax
        xMaxCurrent = 0
        ChunkNR0 = 0

        XRELS = New List(Of Dictionary(Of Integer, Integer()))
        If xMax = 0 Then
            XRELS.Add(New Dictionary(Of Integer, Integer()))
        Else
            XRELS.Add(New Dictionary(Of Integer, Integer())(Math.Min(xMax + 1, K_ENTS_CHUNK)))
        End If
        IdxPtrStd = New List(Of Integer)(xMax + 1)

        lstCOD = New List(Of List(Of String))
        lstCOD.Add(New List(Of String)(Math.Min(xMax + 1, K_ENTS_CHUNK)))
        lstDES = New List(Of List(Of String))
        lstDES.Add(New List(Of String)(Math.Min(xMax + 1, K_ENTS_CHUNK)))
        dicCX = New List(Of Dictionary(Of String, Integer))
        dicCX.Add(New Dictionary(Of String, Integer)(xMax + 1, StringComparer.InvariantCultureIgnoreCase))
        dicDX = New List(Of Dictionary(Of String, Integer))
        dicDX.Add(New Dictionary(Of String, Integer)(xMax + 1, StringComparer.InvariantCultureIgnoreCase))
    End Sub

    ''' <summary>
    ''' Drops every relation chunk and starts again from one empty chunk, resetting the counter and
    ''' ChunkNR0. The string lists and maps are left untouched.
    ''' </summary>
    Public Sub XRELS_Clear()
        XRELS = New List(Of Dictionary(Of Integer, Integer()))
        If xMaxInitial = 0 Then
            XRELS.Add(New Dictionary(Of Integer, Integer()))
        Else
            XRELS.Add(New Dictionary(Of Integer, Integer())(Math.Min(xMaxInitial + 1, K_ENTS_CHUNK)))
        End If
        xMaxCurrent = 0
        ChunkNR0 = 0
    End Sub

    ''' <summary>
    ''' With one chunk, a missing Sidx makes the dictionary indexer throw. With several chunks they
    ''' are searched in order, and the function returns 0 when no chunk holds Sidx.
    ''' </summary>
    Public Function XRELS_Get(Sidx As Integer, off As Short) As Integer
        If ChunkNR0 = 0 Then
            Return XRELS(0)(Sidx)(off)
        End If

        For iC = 0 To ChunkNR0
            If XRELS(iC).ContainsKey(Sidx) Then
                Return XRELS(iC)(Sidx)(off)
            End If
        Next
    End Function

    ''' <summary>
    ''' Writes slot off of the array stored for Sidx. In multi-chunk mode it writes into every chunk
    ''' holding that key.
    ''' </summary>
    Public Sub XRELS_Set(Sidx As Integer, off As Short, Ridx As Integer)
        If ChunkNR0 = 0 Then
            XRELS(0)(Sidx)(off) = Ridx
        Else
            For iC = 0 To ChunkNR0
                If XRELS(iC).ContainsKey(Sidx) Then
                    XRELS(iC)(Sidx)(off) = Ridx
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The counter decides the chunk. Example: the 45,000,001st add gives ChunkNR0 =
    ''' Floor(45,000,000 / 45,000,000) = 1, and because the count Mod chunk is 1, a new dictionary
    ''' is appended first. A Sidx already present in the target chunk makes Dictionary.Add throw.
    ''' </summary>
    Public Sub XRELS_Add(Sidx As Integer, Rels() As Integer, ByRef DDeSrt As Short)
        xMaxCurrent += 1
        If xMaxCurrent <= K_ENTS_CHUNK Then
            XRELS(ChunkNR0).Add(Sidx, Rels)
            Exit Sub
        End If
        ChunkNR0 = Math.Floor((xMaxCurrent - 1) / K_ENTS_CHUNK)
        If xMaxCurrent Mod K_ENTS_CHUNK = 1 Then
            If xMaxInitial = 0 Then
                XRELS.Add(New Dictionary(Of Integer, Integer()))
            Else
                XRELS.Add(New Dictionary(Of Integer, Integer())(Math.Min(xMaxInitial + 1, K_ENTS_CHUNK)))
            End If
            ' Crossing into a second chunk sets the caller's DDeSrt to 0 and empties IdxPtrStd.
            If DDeSrt > 0 AndAlso xMaxCurrent > K_ENTS_CHUNK Then
                DDeSrt = 0
                IdxPtrStd.Clear()
            End If
        End If
        XRELS(ChunkNR0).Add(Sidx, Rels)
    End Sub

    ''' <summary>
    ''' Lowers the counter by one whether or not Sidx was found. In multi-chunk mode this happens
    ''' once, on the last loop pass.
    ''' </summary>
    Public Sub XRELS_Remove(Sidx As Integer)
        If ChunkNR0 = 0 Then
            XRELS(0).Remove(Sidx)
            xMaxCurrent -= 1
        Else
            For iC = 0 To ChunkNR0
                If XRELS(iC).ContainsKey(Sidx) Then
                    XRELS(iC).Remove(Sidx)
                End If
                If iC = ChunkNR0 Then
                    xMaxCurrent -= 1
                End If
            Next
        End If
    End Sub

    Public Function XRELS_ContainsKey(Sidx As Integer) As Boolean
        If ChunkNR0 = 0 Then
            Return XRELS(0).ContainsKey(Sidx)
        Else
            For iC = 0 To ChunkNR0
                If XRELS(iC).ContainsKey(Sidx) Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function

    Public Function XRELS_Count() As Integer
        Return xMaxCurrent
    End Function

    Public Function XRELS_Keys_Count() As Integer
        Return xMaxCurrent
    End Function

    ''' <summary>
    ''' Keys are returned chunk by chunk, each in that dictionary's own enumeration order.
    ''' </summary>
    Public Function XRELS_Keys() As Integer()
        If ChunkNR0 = 0 Then
            Return XRELS(0).Keys.ToArray()
        End If
        Dim alKeys As New List(Of Integer)
        For iC = 0 To ChunkNR0
            alKeys.AddRange(XRELS(iC).Keys.ToArray())
        Next
        Return alKeys.ToArray()
    End Function

    Public Function XRELS_Values() As List(Of Integer())
        If ChunkNR0 = 0 Then
            Dim alValues As New List(Of Integer())(XRELS(0).Count)
            alValues.AddRange(XRELS(0).Values.ToArray)
            Return alValues
        End If
        Dim alValues2 As New List(Of Integer())(xMaxCurrent)
        For iC = 0 To ChunkNR0
            alValues2.AddRange(XRELS(iC).Values.ToArray)
        Next
        Return alValues2
    End Function

    ''' <summary>
    ''' Length of the array stored under Sidx 0 in chunk 0. It throws if that key is absent.
    ''' </summary>
    Public Function XRELS_Values_0_Length() As Short
        Return XRELS(0)(0).Length
    End Function

    ''' <summary>
    ''' Returns 0 for an empty single chunk. Otherwise it splits pos by the chunk size: pos
    ''' 45,000,002 reads position 2 of chunk 1. The key at a position follows dictionary enumeration
    ''' order, not insertion order once keys have been removed.
    ''' </summary>
    Public Function XRELS_GetSidxByPosition(pos As Integer) As Integer
        If ChunkNR0 = 0 Then
            If XRELS(0).Count = 0 Then
                Return 0
            Else
                Return XRELS(0).Keys(pos)
            End If
        End If
        Return XRELS(pos \ K_ENTS_CHUNK).Keys(pos Mod K_ENTS_CHUNK)
    End Function

    ''' <summary>
    ''' Widens every relation array to upper bound wOffs and updates the caller's maximum. Example:
    ''' max 3, wOffs 5 gives arrays of 6 elements; the first 4 are copied and slots 4 and 5 stay 0.
    ''' Nothing is arrays become all-zero arrays.
    ''' </summary>
    Public Sub XRELS_RelAdd(wOffs As Short, ByRef RelsOffMaxInFile As Short)
        If RelsOffMaxInFile >= wOffs Then
            Return
        End If
        Dim MinOffs As Short = RelsOffMaxInFile + 1
        For iC As Short = 0 To ChunkNR0
            ' Each chunk is rebuilt into a new dictionary and swapped in after the loop, so values
            ' are never replaced while its Keys are being enumerated.
            Dim Chunk As New Dictionary(Of Integer, Integer())(XRELS(iC).Count)
            For Each sIDX In XRELS(iC).Keys

                Dim Rels(wOffs) As Integer

                ' Existing arrays must hold at least MinOffs elements, or Array.Copy throws.
                If MinOffs > 0 AndAlso Not IsNothing(XRELS(iC)(sIDX)) Then
                    Array.Copy(XRELS(iC)(sIDX), Rels, MinOffs)
                End If
                Chunk.Add(sIDX, Rels)
                Chunk(sIDX) = Rels
            Next
            XRELS(iC) = Chunk
        Next
        RelsOffMaxInFile = wOffs

    End Sub

    Public Sub lstCOD_Clear()
        lstCOD = New List(Of List(Of String))
        lstCOD.Add(New List(Of String)(Math.Min(xMaxInitial + 1, K_ENTS_CHUNK)))
    End Sub

    Public Sub lstDES_Clear()
        lstDES = New List(Of List(Of String))
        lstDES.Add(New List(Of String)(Math.Min(xMaxInitial + 1, K_ENTS_CHUNK)))
    End Sub

    ''' <summary>
    ''' Appends to the last inner list and opens a new list once the last one reaches the chunk
    ''' size, so positions stay contiguous for lstCOD_Get.
    ''' </summary>
    Public Sub lstCOD_Add(s As String)
        If lstCOD(lstCOD.Count - 1).Count = K_ENTS_CHUNK Then
            lstCOD.Add(New List(Of String))
        End If
        lstCOD(lstCOD.Count - 1).Add(s)
    End Sub

    Public Sub lstDES_Add(s As String)
        If lstDES(lstDES.Count - 1).Count = K_ENTS_CHUNK Then
            lstDES.Add(New List(Of String))
        End If
        lstDES(lstDES.Count - 1).Add(s)
    End Sub

    ''' <summary>
    ''' Sidx is 1-based: Sidx 1 maps to list 0 index 0, and Sidx 45,000,001 maps to list 1 index 0.
    ''' Sidx 0 or below gives a negative index and throws.
    ''' </summary>
    Public Function lstCOD_Get(Sidx As Integer) As String
        Return lstCOD((Sidx - 1) \ K_ENTS_CHUNK)((Sidx - 1) Mod K_ENTS_CHUNK)
    End Function

    Public Function lstDES_Get(Sidx As Integer) As String
        Return lstDES((Sidx - 1) \ K_ENTS_CHUNK)((Sidx - 1) Mod K_ENTS_CHUNK)
    End Function

    Public Sub lstCOD_Set(Sidx As Integer, s As String)
        lstCOD((Sidx - 1) \ K_ENTS_CHUNK)((Sidx - 1) Mod K_ENTS_CHUNK) = s
    End Sub

    Public Sub lstDES_Set(Sidx As Integer, s As String)
        lstDES((Sidx - 1) \ K_ENTS_CHUNK)((Sidx - 1) Mod K_ENTS_CHUNK) = s
    End Sub

    ''' <summary>
    ''' Full lists times the chunk size plus the last list's count. Example: two lists with 10 items
    ''' in the last give 45,000,010.
    ''' </summary>
    Public Function lstCOD_Count() As Integer
        Return (lstCOD.Count - 1) * K_ENTS_CHUNK + lstCOD(lstCOD.Count - 1).Count
    End Function

    Public Function lstDES_Count() As Integer
        Return (lstDES.Count - 1) * K_ENTS_CHUNK + lstDES(lstDES.Count - 1).Count
    End Function

    ''' <summary>
    ''' Dictionary.Add throws on a duplicate only when it sits in the last dictionary. Earlier
    ''' dictionaries are not checked.
    ''' </summary>
    Public Sub dicCX_Add(s As String, Sidx As Integer)
        If dicCX(dicCX.Count - 1).Count = K_ENTS_CHUNK Then
            dicCX.Add(New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase))
        End If
        dicCX(dicCX.Count - 1).Add(s, Sidx)
    End Sub

    Public Sub dicDX_Add(s As String, Sidx As Integer)
        If dicDX(dicDX.Count - 1).Count = K_ENTS_CHUNK Then
            dicDX.Add(New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase))
        End If
        dicDX(dicDX.Count - 1).Add(s, Sidx)
    End Sub

    ''' <summary>
    ''' The branch follows ChunkNR0 from the relations, not the number of dictionaries here. With
    ''' ChunkNR0 0 only the first dictionary is read, and a missing code throws. Otherwise all are
    ''' scanned, and 0 is returned when none holds the code.
    ''' </summary>
    Public Function dicCX_Get(Cod As String) As Integer
        If ChunkNR0 = 0 Then
            Return dicCX(0)(Cod)
        End If

        For iC = 0 To dicCX.Count - 1
            If dicCX(iC).ContainsKey(Cod) Then
                Return dicCX(iC)(Cod)
            End If
        Next
    End Function

    Public Function dicDX_Get(Cod As String) As Integer
        If ChunkNR0 = 0 Then
            Return dicDX(0)(Cod)
        End If

        For iC = 0 To dicDX.Count - 1
            If dicDX(iC).ContainsKey(Cod) Then
                Return dicDX(iC)(Cod)
            End If
        Next
    End Function

    ''' <summary>
    ''' Same ChunkNR0 rule as dicCX_Get: while ChunkNR0 is 0, only the first dictionary is checked.
    ''' </summary>
    Public Function dicCX_ContainsKey(Cod As String) As Boolean
        If ChunkNR0 = 0 Then
            Return dicCX(0).ContainsKey(Cod)
        Else
            For iC = 0 To dicCX.Count - 1
                If dicCX(iC).ContainsKey(Cod) Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function

    Public Function dicDX_ContainsKey(Cod As String) As Boolean
        If ChunkNR0 = 0 Then
            Return dicDX(0).ContainsKey(Cod)
        Else
            For iC = 0 To dicDX.Count - 1
                If dicDX(iC).ContainsKey(Cod) Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function

    ''' <summary>
    ''' Removes the code from the first dictionary that holds it. A missing code is ignored.
    ''' </summary>
    Public Sub dicCX_Remove(Cod As String)
        If ChunkNR0 = 0 Then
            dicCX(0).Remove(Cod)
        Else
            For iC = 0 To dicCX.Count - 1
                If dicCX(iC).ContainsKey(Cod) Then
                    dicCX(iC).Remove(Cod)
                    Exit For
                End If
            Next
        End If
    End Sub

    Public Sub dicDX_Remove(Des As String)
        If ChunkNR0 = 0 Then
            dicDX(0).Remove(Des)
        Else
            For iC = 0 To dicDX.Count - 1
                If dicDX(iC).ContainsKey(Des) Then
                    dicDX(iC).Remove(Des)
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' While ChunkNR0 is 0 only the first dictionary's count is returned. Otherwise the counts of
    ''' all dictionaries are summed.
    ''' </summary>
    Public Function dicCX_Count() As Integer
        If ChunkNR0 = 0 Then
            Return dicCX(0).Count
        End If
        Dim sum As Integer
        For iC = 0 To dicCX.Count - 1
            sum += dicCX(iC).Count
        Next
        Return sum
    End Function

    Public Function dicDX_Count() As Integer
        If ChunkNR0 = 0 Then
            Return dicDX(0).Count
        End If
        Dim sum As Integer
        For iC = 0 To dicDX.Count - 1
            sum += dicDX(iC).Count
        Next
        Return sum
    End Function

    ''' <summary>
    ''' The new single dictionary is pre-sized to the entry count of the old first dictionary.
    ''' </summary>
    Public Sub dicCX_Clear()
        Dim size = dicCX(0).Count
        dicCX = New List(Of Dictionary(Of String, Integer))
        dicCX.Add(New Dictionary(Of String, Integer)(size, StringComparer.InvariantCultureIgnoreCase))
    End Sub

    Public Sub dicDX_Clear()
        Dim size = dicDX(0).Count
        dicDX = New List(Of Dictionary(Of String, Integer))
        dicDX.Add(New Dictionary(Of String, Integer)(size, StringComparer.InvariantCultureIgnoreCase))
    End Sub

End Class
