Imports System.IO
Imports System.Runtime.Serialization

Namespace Global.BoardUtilities

    ''' <summary>
    ''' A folder of a tree sent to the client (the capsules tree): its name, its path, its files and
    ''' sub-folders, and whether the user may select it.
    ''' </summary>
    <Serializable()>
    <DataContract()>
    Public Class FullSelectableDirectory
        <DataMember()>
        Public Property Name As String
        <DataMember()>
        Public Property FullPath As String
        <DataMember()>
        Public Property IsSelectable As Boolean = True
        <DataMember()>
        Public Property LastWriteTime As Date
        <DataMember()>
        Public Property Files As New List(Of String)
        <DataMember()>
        Public Property Directories As New List(Of FullSelectableDirectory)
    End Class

    ''' <summary>Builds the whole tree of a folder, every level selectable.</summary>
    Public NotInheritable Class FullTreeBuilder

        Private Sub New()
        End Sub

        Public Shared Function BuildTree(ByVal root As DirectoryInfo) As FullSelectableDirectory
            Dim node As New FullSelectableDirectory With {
                .Name = root.Name,
                .FullPath = root.FullName,
                .IsSelectable = True}
            If Not root.Exists Then Return node
            node.LastWriteTime = root.LastWriteTime
            For Each f As FileInfo In root.GetFiles().OrderBy(Function(x) x.Name, StringComparer.OrdinalIgnoreCase)
                node.Files.Add(f.Name)
            Next
            For Each d As DirectoryInfo In root.GetDirectories().OrderBy(Function(x) x.Name, StringComparer.OrdinalIgnoreCase)
                node.Directories.Add(BuildTree(d))
            Next
            Return node
        End Function

    End Class

End Namespace
