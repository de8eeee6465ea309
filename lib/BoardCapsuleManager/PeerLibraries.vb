Imports System.Reflection

Namespace Global.BoardCapsuleManager

    ''' <summary>
    ''' The two shared members of sibling libraries that the capsule store needs: the configured
    ''' board folder (ServerSettings.Default.BoardPath) and the folder tree builder
    ''' (FullTreeBuilder.BuildTree). They are looked up by name so that this library does not
    ''' depend on the order in which those are written.
    ''' </summary>
    Friend NotInheritable Class PeerLibraries

        Private Sub New()
        End Sub

        Private Shared Function SharedValue(ByVal Owner As Type, ByVal Name As String) As Object
            Dim flags As BindingFlags = BindingFlags.Public Or BindingFlags.Static Or BindingFlags.FlattenHierarchy
            Dim p As PropertyInfo = Owner.GetProperty(Name, flags)
            If p IsNot Nothing Then Return p.GetValue(Nothing, Nothing)
            Dim f As FieldInfo = Owner.GetField(Name, flags)
            If f IsNot Nothing Then Return f.GetValue(Nothing)
            Throw New MissingMemberException(Owner.FullName, Name)
        End Function

        ''' <summary>ServerSettings.Default.BoardPath, as configured (may be empty).</summary>
        Friend Shared Function ConfiguredBoardPath() As String
            Dim settings As Object = SharedValue(GetType(Global.BoardSharedStructures.ServerSettings), "Default")
            If settings Is Nothing Then Return String.Empty
            Dim value As Object = settings.BoardPath
            Return If(value Is Nothing, String.Empty, CStr(value))
        End Function

        Friend Shared Function BuildTree(ByVal Folder As IO.DirectoryInfo) As Global.BoardUtilities.FullSelectableDirectory
            Dim m As MethodInfo = GetType(Global.BoardUtilities.FullTreeBuilder).GetMethod("BuildTree", BindingFlags.Public Or BindingFlags.Static)
            If m Is Nothing Then Throw New MissingMethodException(GetType(Global.BoardUtilities.FullTreeBuilder).FullName, "BuildTree")
            Return CType(m.Invoke(Nothing, New Object() {Folder}), Global.BoardUtilities.FullSelectableDirectory)
        End Function

    End Class

End Namespace
