Namespace Global.BoardSharedStructures

    ''' <summary>The keys of a list of dictionaries, dictionary by dictionary, read lazily.</summary>
    Public Class ListOfDictionariesKeysEnumerable(Of TKey, TValue)
        Implements IEnumerable(Of TKey)

        Private ReadOnly _dics As IEnumerable(Of Dictionary(Of TKey, TValue))

        Public Sub New(Dictionaries As IEnumerable(Of Dictionary(Of TKey, TValue)))
            _dics = Dictionaries
        End Sub

        Public Iterator Function GetEnumerator() As IEnumerator(Of TKey) Implements IEnumerable(Of TKey).GetEnumerator
            If _dics Is Nothing Then Return
            For Each d As Dictionary(Of TKey, TValue) In _dics
                If d Is Nothing Then Continue For
                For Each k As TKey In d.Keys
                    Yield k
                Next
            Next
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

    ''' <summary>The values of a list of dictionaries, dictionary by dictionary, read lazily.</summary>
    Public Class ListOfDictionariesValuesEnumerable(Of TKey, TValue)
        Implements IEnumerable(Of TValue)

        Private ReadOnly _dics As IEnumerable(Of Dictionary(Of TKey, TValue))

        Public Sub New(Dictionaries As IEnumerable(Of Dictionary(Of TKey, TValue)))
            _dics = Dictionaries
        End Sub

        Public Iterator Function GetEnumerator() As IEnumerator(Of TValue) Implements IEnumerable(Of TValue).GetEnumerator
            If _dics Is Nothing Then Return
            For Each d As Dictionary(Of TKey, TValue) In _dics
                If d Is Nothing Then Continue For
                For Each v As TValue In d.Values
                    Yield v
                Next
            Next
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
