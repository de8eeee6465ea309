Imports System.Runtime.Serialization

' The capsule definition is read by the engine's crawler (src/CRW_01.vb), which does not import
' BoardCapsuleManager: it belongs to BoardSharedStructures.
Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' A capsule's definition, the Capsule.bcps entry of a .cpsx file: its screens (Guid to title),
    ''' its procedures (id to name) and its home screen.
    ''' </summary>
    <Serializable()>
    <DataContract()>
    Public Class Capsule
        <DataMember()>
        Public Property ScreenList As Dictionary(Of Guid, String) = New Dictionary(Of Guid, String)
        <DataMember()>
        Public Property ProceduresList As Dictionary(Of String, String) = New Dictionary(Of String, String)
        <DataMember()>
        Public Property HomeScreen As Guid
    End Class

End Namespace
