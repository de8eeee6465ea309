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
        Implements Xml.Serialization.IXmlSerializable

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

        Public Function GetSchema() As Xml.Schema.XmlSchema Implements Xml.Serialization.IXmlSerializable.GetSchema
            Return Nothing
        End Function

        ''' <summary>XML settings files (XmlSerializer): an item element per entry, holding key and value.</summary>
        Public Sub ReadXml(ByVal reader As Xml.XmlReader) Implements Xml.Serialization.IXmlSerializable.ReadXml
            Dim keys As New Xml.Serialization.XmlSerializer(GetType(TKey)), values As New Xml.Serialization.XmlSerializer(GetType(TValue))
            Dim isEmpty As Boolean = reader.IsEmptyElement
            reader.ReadStartElement()
            If isEmpty Then Return
            While reader.MoveToContent() = Xml.XmlNodeType.Element
                reader.ReadStartElement("item")
                reader.ReadStartElement("key")
                Dim key As TKey = CType(keys.Deserialize(reader), TKey)
                reader.ReadEndElement()
                reader.ReadStartElement("value")
                MyBase.Item(key) = CType(values.Deserialize(reader), TValue)
                reader.ReadEndElement()
                reader.ReadEndElement()
            End While
            reader.ReadEndElement()
        End Sub

        Public Sub WriteXml(ByVal writer As Xml.XmlWriter) Implements Xml.Serialization.IXmlSerializable.WriteXml
            Dim keys As New Xml.Serialization.XmlSerializer(GetType(TKey)), values As New Xml.Serialization.XmlSerializer(GetType(TValue))
            For Each kv As KeyValuePair(Of TKey, TValue) In Me
                writer.WriteStartElement("item")
                writer.WriteStartElement("key")
                keys.Serialize(writer, kv.Key)
                writer.WriteEndElement()
                writer.WriteStartElement("value")
                values.Serialize(writer, kv.Value)
                writer.WriteEndElement()
                writer.WriteEndElement()
            Next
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
