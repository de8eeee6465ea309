Imports System.Runtime.Serialization

Namespace Global.BoardCapsuleManager

    ''' <summary>Thrown when an archive (capsule, procedure file) has no entry of the name asked for.</summary>
    <Serializable()>
    Public Class EntryNotFoundException
        Inherits Exception

        Public Sub New(ByVal ZipFile As String, ByVal EntryName As String)
            MyBase.New("Entry '" & EntryName & "' not found in '" & ZipFile & "'.")
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class

End Namespace
