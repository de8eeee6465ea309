Imports System.Runtime.Serialization

Namespace Global.BoardUtilities

    ''' <summary>
    ''' A dictionary that can be written with the binary formatter, sent over WCF and deep-copied.
    ''' Reading a missing key gives Nothing, as a Hashtable does. With caseSensitive False, String
    ''' keys are compared without regard to case (user names, profile names, cube names).
    ''' </summary>
    <Serializable()>
    Public Class GenericSerializableHashtable(Of TKey, TValue)
        Inherits Dictionary(Of TKey, TValue)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal caseSensitive As Boolean)
            MyBase.New(KeyComparer(caseSensitive))
        End Sub

        Public Sub New(ByVal source As IDictionary(Of TKey, TValue))
            MyBase.New(source)
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Friend Shared Function KeyComparer(ByVal caseSensitive As Boolean) As IEqualityComparer(Of TKey)
            If Not caseSensitive AndAlso GetType(TKey) Is GetType(String) Then
                Return CType(CObj(StringComparer.OrdinalIgnoreCase), IEqualityComparer(Of TKey))
            End If
            Return EqualityComparer(Of TKey).Default
        End Function

        ''' <summary>The value under key, or Nothing when the key is absent; setting adds or replaces.</summary>
        Default Public Shadows Property Item(ByVal key As TKey) As TValue
            Get
                Dim value As TValue = Nothing
                If key IsNot Nothing AndAlso TryGetValue(key, value) Then Return value
                Return Nothing
            End Get
            Set(ByVal value As TValue)
                MyBase.Item(key) = value
            End Set
        End Property

        ''' <summary>Hashtable spelling of ContainsKey.</summary>
        Public Function Contains(ByVal key As TKey) As Boolean
            Return key IsNot Nothing AndAlso ContainsKey(key)
        End Function

        Public Sub AddOrReplace(ByVal key As TKey, ByVal value As TValue)
            MyBase.Item(key) = value
        End Sub

    End Class

    ''' <summary>
    ''' The same dictionary for keys that are enums or small values, where no case rule applies.
    ''' </summary>
    <Serializable()>
    Public Class GenericSerializableHashtableFast(Of TKey, TValue)
        Inherits GenericSerializableHashtable(Of TKey, TValue)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal caseSensitive As Boolean)
            MyBase.New(caseSensitive)
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

End Namespace
