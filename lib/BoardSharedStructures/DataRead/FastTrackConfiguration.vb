Imports System.IO
Imports System.Xml.Serialization
Imports BoardSharedStructures.Z_Users.FOREIGN_QUERY

Namespace Global.BoardSharedStructures.FastTrack

    ''' <summary>
    ''' A fast-track set-up: the queries from which a database's entities, cubes and read protocols
    ''' are built. Kept as an XML file (.ftk).
    ''' </summary>
    <Serializable()>
    Public Class FastTrackConfiguration
        Public Const FileExtension As String = ".ftk"

        Public Queries As New List(Of Query)

        ''' <summary>Writes the set-up to FilePath, replacing the file.</summary>
        Public Sub SaveToXML(ByVal FilePath As String)
            Dim Folder As String = Path.GetDirectoryName(FilePath)
            If Not String.IsNullOrEmpty(Folder) AndAlso Not Directory.Exists(Folder) Then Directory.CreateDirectory(Folder)
            Dim Serializer As New XmlSerializer(GetType(FastTrackConfiguration))
            Using fs As New FileStream(FilePath, FileMode.Create, FileAccess.Write)
                Serializer.Serialize(fs, Me)
            End Using
        End Sub

        ''' <summary>Reads a set-up written by SaveToXML.</summary>
        Public Shared Function LoadFromXML(ByVal FilePath As String) As FastTrackConfiguration
            Dim Serializer As New XmlSerializer(GetType(FastTrackConfiguration))
            Using fs As New FileStream(FilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Return CType(Serializer.Deserialize(fs), FastTrackConfiguration)
            End Using
        End Function

        ''' <summary>
        ''' The names (without extension) of the set-ups saved in Folder; empty when the folder
        ''' does not exist.
        ''' </summary>
        Public Shared Function LoadFileList(ByVal Folder As String) As List(Of String)
            Dim Names As New List(Of String)
            If Directory.Exists(Folder) Then
                For Each FilePath As String In Directory.GetFiles(Folder, "*" & FileExtension)
                    Names.Add(Path.GetFileNameWithoutExtension(FilePath))
                Next
                Names.Sort(StringComparer.OrdinalIgnoreCase)
            End If
            Return Names
        End Function
    End Class

End Namespace
