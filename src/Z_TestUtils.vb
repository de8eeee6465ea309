''' <summary>
''' Test helpers: a stopwatch that builds a text report of lap times and counters read from Z_Test,
''' a fuzzy word-in-phrase matcher, and comparers for UInt32 array keys. TestStart clears the report
''' and stores a start tick. Each TestSetResult call then turns the ticks since that start into
''' seconds. A partial call restarts the timer, so each lap line covers only its own interval. The
''' matcher cleans the phrase, tries exact whole-word hits, and falls back to LevenshteinEXdo on
''' phrase tokens of similar length. Each equality comparer compares and hashes a fixed leading
''' slice of the array, set by tenNrd.
''' </summary>
Public Module Z_TestUtils
    ''' <summary>
    ''' Holds the last start tick while timing. For a moment it holds the elapsed milliseconds, just
    ''' before the report line is written.
    ''' </summary>
    Public CronoL As Integer    'ms
    Public CronoResult As String
    ''' <summary>
    ''' Must run before the first TestSetResult; otherwise CronoL still holds a tick from an earlier
    ''' run and the report keeps its old text.
    ''' </summary>
    Public Sub TestStart()
        CronoResult = String.Empty
        CronoL = GetTickCount()
    End Sub
    Public Sub TestSetResult(Optional Comment As String = "", Optional JustPartial As Boolean = False, Optional oFrx_nrrec As Integer = 0)
        ' A partial call appends one lap line. A final call appends the elapsed time and a block
        ' of Z_Test counters.
        If JustPartial Then
            CronoL = GetTickCount() - CronoL

            ' An elapsed value of 1234 is written as "[1.234]", since the tick difference is
            ' divided by 1000 and formatted to three decimals. Without a comment the label is
            ' "Partial".
            If Not String.IsNullOrEmpty(Comment) Then CronoResult &= Comment & " [" & (CronoL / 1000).ToString("0.000") & "]" & vbCrLf _
            Else CronoResult &= "Partial" & " [" & (CronoL / 1000).ToString("0.000") & "]" & vbCrLf

            ' Restarting the timer here means the next lap, or the final result, measures only the
            ' time since this partial call.
            CronoL = GetTickCount() 'razzera per risovrascriverlo
        Else
            CronoL = GetTickCount() - CronoL

            ' Any caller text goes on its own line above "Completed".
            If Comment <> String.Empty Then Comment &= vbCrLf
            Comment &= "Completed" & " [" & (CronoL / 1000).ToString("0.000") & "]" & vbCrLf
            Comment &= vbCrLf
            Comment &= "RecsNr=" & Z_Test.tenRECS_Count.ToString("#,##0") & vbCrLf
            Comment &= "oFrx_recnr=" & oFrx_nrrec.ToString("#,##0") & vbCrLf
            Comment &= vbCrLf
            Comment &= "tmpDicNr=" & Z_Test.tmpDIC_Count.ToString("#,##0") & vbCrLf
            Comment &= "tmpDIC_Count_EachMAX=" & Z_Test.tmpDIC_Count_EachMAX.ToString("#,##0") & vbCrLf
            Comment &= "tenDIC_CapacityEachChunk=" & Z_Test.tenDIC_CapacityEachChunk.ToString("#,##0") & vbCrLf
            Comment &= vbCrLf
            Comment &= "JarrIdxMax_Overall=" & Z_Test.JarrIdxMax_Overall.ToString("#,##0") & vbCrLf
            Comment &= "JarrIdxMax_Min=" & Z_Test.JarrIdxMax_Min.ToString("#,##0") & vbCrLf
            Comment &= "JarrIdxMax_Max=" & Z_Test.JarrIdxMax_Max.ToString("#,##0") & vbCrLf
            Comment &= vbCrLf
            Comment &= "tenCursorCollisions=" & Z_Test.tenCursorCollisions.ToString("#,##0") & vbCrLf
            Comment &= vbCrLf
            Comment &= "TotalREAD=" & Z_Test.tenTotalREAD.ToString("#,##0.0") & vbCrLf
            Comment &= "TotalHBMP=" & Z_Test.tenTotalHBMP.ToString("#,##0.0") & vbCrLf
            Comment &= vbCrLf
            Comment &= "tenPagesKVmin=" & Z_Test.tenPagesKVmin.ToString("#,##0") & vbCrLf
            Comment &= "tenPagesKVmax=" & Z_Test.tenPagesKVmax.ToString("#,##0") & vbCrLf
            Comment &= vbCrLf 'spaziatura inter-test

            CronoResult &= Comment
        End If
    End Sub
    ''' <summary>
    ''' Returns 0 for an exact match, 1000 when nothing qualifies, or otherwise the smallest edit
    ''' distance found. Words are separated by spaces.
    ''' </summary>
    Public Function LevenshteinEX(ByVal words As String, ByVal phrase As String, ByVal DistanceRequired As Integer) As Integer
        Try
            Dim BestScoreFound As Integer = 1000
            ' Punctuation, tabs and line breaks become spaces so that splitting gives bare tokens.
            ' Replace("  ", " ") runs only once, so three spaces still leave two, and a split then
            ' gives empty tokens. An empty token never starts with a word's first character, so it
            ' is never scored.
            phrase = phrase.Replace("-", " ").Replace(":", " ").Replace(";", " ").Replace(".", " ") _
                           .Replace("(", " ").Replace(")", " ").Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace("  ", " ")
            ' Only the first "+" is handled. In "c+d" the phrase text "c d" becomes "c+d", so the
            ' joined token can match. A "+" at either end of words indexes outside the string, and
            ' the Catch then returns 1000.
            If words.Contains("+") Then
                Dim cpre As Char = words(words.IndexOf("+") - 1)
                Dim cpos As Char = words(words.IndexOf("+") + 1)
                phrase = phrase.Replace(cpre & " " & cpos, cpre & "+" & cpos)
            End If
            Dim psplits As String() = phrase.Split(" ")
            For Each w As String In words.Split(" ")
                Dim wLEN As Integer = w.Length
                If wLEN = 0 Then Continue For
                ' Words longer than three characters may match anywhere as whole space-bounded
                ' words. Shorter words match only through the token loop below.
                If wLEN > 3 Then
                    If phrase = w OrElse phrase.StartsWith(w & " ") OrElse phrase.Contains(" " & w & " ") OrElse phrase.EndsWith(" " & w) Then Return 0
                End If
                ' With DistanceRequired zero, no fuzzy scoring is done, so the result is 0 or
                ' 1000.
                If DistanceRequired = 0 Then Continue For 'pass

                Dim c As Char = w(0)
                For Each p As String In psplits
                    ' Only tokens with the same first character, and a length within one of the
                    ' word, are scored. This keeps the number of matrix computations small.
                    If p.StartsWith(c) Then
                        If w = p Then Return 0

                        Dim pLEN As Integer = p.Length
                        If Math.Abs(pLEN - wLEN) <= 1 Then BestScoreFound = Math.Min(BestScoreFound, LevenshteinEXdo(w, wLEN, p, pLEN))
                    End If
                Next
            Next

            Return BestScoreFound
        Catch ex As Exception

        End Try
        Return 1000
    End Function
    ''' <summary>
    ''' Builds an edit-distance matrix of (wordLength+1) by (pSplitLength+1). Each cell holds the
    ''' cheapest number of deletions, insertions and substitutions between the two prefixes. The
    ''' extra row and column are never used.
    ''' </summary>
    Public Function LevenshteinEXdo(ByVal word As String, ByVal wordLength As Integer, ByVal pSplit As String, ByVal pSplitLength As Integer) As Integer
        Dim matrix(0 To wordLength + 1, 0 To pSplitLength + 1) As Integer
        Dim i, j, cost, last As Integer
        For i = 0 To wordLength
            matrix(i, 0) = i
        Next i

        For j = 0 To pSplitLength
            matrix(0, j) = j
        Next j

        For i = 1 To wordLength
            For j = 1 To pSplitLength
                cost = If(word.Chars(i - 1) = pSplit.Chars(j - 1), 0, 1)

                'TRASPOSIZIONE
                If j = i AndAlso cost = 1 AndAlso i <> wordLength AndAlso j <> pSplitLength Then
                    cost = If(word.Chars(i) = pSplit.Chars(j - 1) AndAlso word.Chars(i - 1) = pSplit.Chars(j), 0, 1)
                End If

                matrix(i, j) = Math.Min(Math.Min(matrix(i - 1, j) + 1, matrix(i, j - 1) + 1), matrix(i - 1, j - 1) + cost)
            Next j
        Next i

        Return matrix(wordLength, pSplitLength)
    End Function
    ''' <summary>
    ''' Key equality over elements 0 to tenNrd-2, so the last of tenNrd elements is ignored. With
    ''' tenNrd=5, indexes 0 to 3 decide.
    ''' </summary>
    Class BoxEqualityComparerJ1
        Implements System.Collections.Generic.IEqualityComparer(Of UInt32())

        Private tenNrd As Short

        Public Sub New(ByVal _tenNrd As Short)
            tenNrd = _tenNrd
        End Sub
        Public Overloads Function Equals(ByVal x As UInteger(), ByVal y As UInteger()) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of System.UInt32()).Equals
            'COME lo scopre visto che non è una classe di sorting?
            For nrd As Short = 0 To tenNrd - 2
                If x(nrd) <> y(nrd) Then Return False
            Next
            Return True
        End Function
        Public Overloads Function GetHashCode(ByVal bx As UInteger()) As Integer Implements System.Collections.Generic.IEqualityComparer(Of System.UInt32()).GetHashCode
            Dim val As Integer = bx(0)
            ' The hash XORs exactly the elements that Equals compares, so keys that are equal
            ' under Equals always get the same hash.
            For nrd As Short = 1 To tenNrd - 2
                val = val Xor bx(nrd)
            Next
            Return (val.GetHashCode)
        End Function
    End Class
    ''' <summary>
    ''' Same as J1, but it stops at tenNrd-3, so the last two elements are ignored.
    ''' </summary>
    Class BoxEqualityComparerJ2
        Implements System.Collections.Generic.IEqualityComparer(Of UInt32())

        Private tenNrd As Short

        Public Sub New(ByVal _tenNrd As Short)
            tenNrd = _tenNrd
        End Sub
        Public Overloads Function Equals(ByVal x As UInteger(), ByVal y As UInteger()) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of System.UInt32()).Equals
            'COME lo scopre visto che non è una classe di sorting?
            For nrd As Short = 0 To tenNrd - 3
                If x(nrd) <> y(nrd) Then Return False
            Next
            Return True
        End Function
        Public Overloads Function GetHashCode(ByVal bx As UInteger()) As Integer Implements System.Collections.Generic.IEqualityComparer(Of System.UInt32()).GetHashCode
            Dim val As Integer = bx(0)
            For nrd As Short = 1 To tenNrd - 3
                val = val Xor bx(nrd)
            Next
            Return (val.GetHashCode)
        End Function
    End Class
    ''' <summary>
    ''' Ignores the last three of tenNrd elements. The hash covers the same range.
    ''' </summary>
    Class BoxEqualityComparerJ3
        Implements System.Collections.Generic.IEqualityComparer(Of UInt32())

        Private tenNrd As Short

        Public Sub New(ByVal _tenNrd As Short)
            tenNrd = _tenNrd
        End Sub
        Public Overloads Function Equals(ByVal x As UInteger(), ByVal y As UInteger()) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of System.UInt32()).Equals
            'COME lo scopre visto che non è una classe di sorting?
            For nrd As Short = 0 To tenNrd - 4
                If x(nrd) <> y(nrd) Then Return False
            Next
            Return True
        End Function
        Public Overloads Function GetHashCode(ByVal bx As UInteger()) As Integer Implements System.Collections.Generic.IEqualityComparer(Of System.UInt32()).GetHashCode
            Dim val As Integer = bx(0)
            For nrd As Short = 1 To tenNrd - 4
                val = val Xor bx(nrd)
            Next
            Return (val.GetHashCode)
        End Function
    End Class
    ''' <summary>
    ''' Ignores the last four of tenNrd elements. The hash covers the same range.
    ''' </summary>
    Class BoxEqualityComparerJ4
        Implements System.Collections.Generic.IEqualityComparer(Of UInt32())

        Private tenNrd As Short

        Public Sub New(ByVal _tenNrd As Short)
            tenNrd = _tenNrd
        End Sub
        Public Overloads Function Equals(ByVal x As UInteger(), ByVal y As UInteger()) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of System.UInt32()).Equals
            'COME lo scopre visto che non è una classe di sorting?
            For nrd As Short = 0 To tenNrd - 5
                If x(nrd) <> y(nrd) Then Return False
            Next
            Return True
        End Function
        Public Overloads Function GetHashCode(ByVal bx As UInteger()) As Integer Implements System.Collections.Generic.IEqualityComparer(Of System.UInt32()).GetHashCode
            Dim val As Integer = bx(0)
            For nrd As Short = 1 To tenNrd - 5
                val = val Xor bx(nrd)
            Next
            Return (val.GetHashCode)
        End Function
    End Class
    ''' <summary>
    ''' Compares and hashes all tenNrd elements.
    ''' </summary>
    Class BoxEqualityComparerARRAY
        Implements System.Collections.Generic.IEqualityComparer(Of UInt32())

        Private tenNrd As Short

        Public Sub New(ByVal _tenNrd As Short)
            tenNrd = _tenNrd
        End Sub
        Public Overloads Function Equals(ByVal x As UInteger(), ByVal y As UInteger()) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of System.UInt32()).Equals
            'COME lo scopre visto che non è una classe di sorting?
            For nrd As Short = 0 To tenNrd - 1
                If x(nrd) <> y(nrd) Then Return False
            Next
            Return True
        End Function
        Public Overloads Function GetHashCode(ByVal bx As UInteger()) As Integer Implements System.Collections.Generic.IEqualityComparer(Of System.UInt32()).GetHashCode
            Dim val As Integer = bx(0)
            For nrd As Short = 1 To tenNrd - 1
                val = val Xor bx(nrd)
            Next
            Return (val.GetHashCode)
        End Function
    End Class
    Class ArrayComparerV0
        Implements IComparer(Of UInt32())

        Private tenNrd As Short

        ''' <summary>
        ''' Orders arrays element by element over indexes 0 to tenNrd-3. The first difference
        ''' decides the result, and equal prefixes give 0.
        ''' </summary>
        Public Function Compare(ByVal x() As UInteger, ByVal y() As UInteger) As Integer Implements IComparer(Of UInt32()).Compare
            Dim i As Integer = 0
            For nrd As Short = 0 To tenNrd - 3
                i = x(nrd).CompareTo(y(nrd))
                If i <> 0 Then Return i
            Next
            Return 0
        End Function
    End Class
    Class JaggedComparer
        Implements System.Collections.IComparer

        Private tenNrd As Short

        ''' <summary>
        ''' Non-generic version of the same prefix ordering. Both arguments are treated as UInteger
        ''' arrays, and the result is -1, 1 or 0.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim xx As UInteger() = x
            Dim yy As UInteger() = y
            For nrd As Short = 0 To tenNrd - 3
                If xx(nrd) < yy(nrd) Then Return (-1)
                If xx(nrd) > yy(nrd) Then Return 1
            Next
            Return 0
        End Function
    End Class
End Module
