Imports System.Runtime.Serialization

Namespace Global.BoardUtilities

    ''' <summary>A Hashtable that survives the binary formatter and deep copies.</summary>
    <Serializable()>
    Public Class SerializableHashtable
        Inherits Hashtable

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

    ''' <summary>
    ''' The formulas of a layout block in deepest-entity mode: keyed by entity index, each value a
    ''' SerializableHashtable of the formula strings for that entity's members.
    ''' </summary>
    <Serializable()>
    Public Class DeepestEntityHashtable
        Inherits SerializableHashtable

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

End Namespace
