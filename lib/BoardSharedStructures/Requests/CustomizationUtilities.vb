Imports System.IO
Imports System.Text

Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' The server-wide customisations that a designer saves from the client: the corporate colours
    ''' and the customised toolbox. Each is kept as the client sent it, in a file of its own in the
    ''' folder given (the engine's &lt;base&gt;\Dataset\), and goes back to every client in the
    ''' answer to its sign-in.
    ''' </summary>
    Public NotInheritable Class CustomizationUtilities

        Public Const CorporateColorsFile As String = "CorporateColors.dat"
        Public Const CustomizedToolboxFile As String = "CustomizedToolbox.dat"

        Private Shared ReadOnly FilesLock As New Object

        Private Sub New()
        End Sub

        Private Shared Function FileIn(ByVal Folder As String, ByVal FileName As String) As String
            Return Path.Combine(If(Folder, String.Empty).Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar), FileName)
        End Function

        ''' <summary>
        ''' Writes Text as the customisation file; an empty Text drops the file, so the client's
        ''' default applies again. False when the file cannot be written.
        ''' </summary>
        Private Shared Function WriteCustomization(ByVal Folder As String, ByVal FileName As String, ByVal Text As String) As Boolean
            Dim file As String = FileIn(Folder, FileName)
            Try
                SyncLock FilesLock
                    If String.IsNullOrEmpty(Text) Then
                        If IO.File.Exists(file) Then IO.File.Delete(file)
                    Else
                        Directory.CreateDirectory(Path.GetDirectoryName(file))
                        IO.File.WriteAllText(file, Text, Encoding.UTF8)
                    End If
                End SyncLock
                Return True
            Catch ex As IOException
                Return False
            Catch ex As UnauthorizedAccessException
                Return False
            End Try
        End Function

        ''' <summary>The customisation file's text, or Nothing when there is none or it cannot be read.</summary>
        Private Shared Function ReadCustomization(ByVal Folder As String, ByVal FileName As String) As String
            Dim file As String = FileIn(Folder, FileName)
            Try
                SyncLock FilesLock
                    If Not IO.File.Exists(file) Then Return Nothing
                    Return IO.File.ReadAllText(file, Encoding.UTF8)
                End SyncLock
            Catch ex As IOException
                Return Nothing
            Catch ex As UnauthorizedAccessException
                Return Nothing
            End Try
        End Function

        Public Shared Function WriteCorporateColors(ByVal Folder As String, ByVal CorporateColors As String) As Boolean
            Return WriteCustomization(Folder, CorporateColorsFile, CorporateColors)
        End Function

        Public Shared Function WriteCustomizedToolbox(ByVal Folder As String, ByVal Toolbox As String) As Boolean
            Return WriteCustomization(Folder, CustomizedToolboxFile, Toolbox)
        End Function

        ''' <summary>Puts the saved customisations into a sign-in answer (Nothing for each one not saved).</summary>
        Public Shared Sub ReadCustomizations(ByVal Folder As String, ByVal Response As ConnectResponse)
            If Response Is Nothing Then Exit Sub
            Response.CorporateColors = ReadCustomization(Folder, CorporateColorsFile)
            Response.CustomizedToolbox = ReadCustomization(Folder, CustomizedToolboxFile)
        End Sub

    End Class

    ''' <summary>The saved customisations carried by the answer to a sign-in.</summary>
    Partial Public Class ConnectResponse
        Public CorporateColors As String
        Public CustomizedToolbox As String
    End Class

End Namespace
