' Flattens a sequence of dictionaries into one lazy sequence of their keys or values, dictionary
' by dictionary in each dictionary's own enumeration order. The base class builds the LINQ query
' once in its constructor, and the two subclasses only choose whether keys or values are
' projected. Nothing is read until enumeration, so each new pass sees the dictionaries as they are
' then.
Namespace Global.BoardSharedStructures

    ''' <summary>The items (keys or values) of a list of dictionaries, dictionary by dictionary, read lazily.</summary>
    Public MustInherit Class ListOfDictionariesEnumerable(Of TKey, TValue, TItem)
        Implements IEnumerable(Of TItem)

        Private ReadOnly _items As IEnumerable(Of TItem)

        Protected Sub New(Dictionaries As IEnumerable(Of Dictionary(Of TKey, TValue)), Items As Func(Of Dictionary(Of TKey, TValue), IEnumerable(Of TItem)))
            ' A Nothing sequence yields no items, and Nothing dictionaries inside it are skipped,
            ' so neither throws.
            _items = If(Dictionaries, Enumerable.Empty(Of Dictionary(Of TKey, TValue))).Where(Function(d) d IsNot Nothing).SelectMany(Items)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of TItem) Implements IEnumerable(Of TItem).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

    Public Class ListOfDictionariesKeysEnumerable(Of TKey, TValue)
        Inherits ListOfDictionariesEnumerable(Of TKey, TValue, TKey)

        Public Sub New(Dictionaries As IEnumerable(Of Dictionary(Of TKey, TValue)))
            MyBase.New(Dictionaries, Function(d) d.Keys)
        End Sub

    End Class

    Public Class ListOfDictionariesValuesEnumerable(Of TKey, TValue)
        Inherits ListOfDictionariesEnumerable(Of TKey, TValue, TValue)

        Public Sub New(Dictionaries As IEnumerable(Of Dictionary(Of TKey, TValue)))
            MyBase.New(Dictionaries, Function(d) d.Values)
        End Sub

    End Class

End Namespace
