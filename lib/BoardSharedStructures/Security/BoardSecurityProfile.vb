Imports System.Globalization
Imports BoardUtilities

Namespace Global.BoardSharedStructures.Security

    ''' <summary>A user profile: licence, rights, capsule folders, language and database profiles.</summary>
    <Serializable()>
    Public Class BoardSecurityProfile
        Public ProfileName As String
        Public IsAdmin As Boolean
        Public License As LicenseType
        Public LicenseAssignMode As LicenseMode = LicenseMode.AdminSide
        Public IsMSOfficeEnabled As Boolean
        Public IsMobileEnabled As Boolean
        ''' <summary>Seconds a client waits for a call.</summary>
        Public OperationTimeout As Integer
        Public DenyLayoutDesigner As Boolean
        Public DenySelect As Boolean
        Public DenyExportAndPrint As Boolean
        Public DenyProcedureEditing As Boolean
        Public AllowCorporateIdentityDesign As Boolean
        Public AllowValet As Boolean
        ''' <summary>Two-letter language of the capsules shown to the user; empty for the server's.</summary>
        Public CapsuleLanguage As String = String.Empty
        ''' <summary>Base DN used to authenticate the profile's users against the directory.</summary>
        Public CustomBaseDN As String
        ''' <summary>Database profile used on a database that DatabaseProfiles does not name.</summary>
        Public DatabaseDefaultProfile As String
        ''' <summary>Database name to database profile name.</summary>
        Public DatabaseProfiles As New GenericSerializableHashtable(Of String, String)
        ''' <summary>Folder profiles assigned to the user.</summary>
        Public FolderProfiles As New List(Of Guid)
        Public AllowCapsulesMainFolder As Boolean = True
        Public AllowCapsulesFolders As CapsulesAccessMode = CapsulesAccessMode.Deny
        ''' <summary>Capsule folders allowed or denied (per AllowCapsulesFolders); empty: no restriction.</summary>
        Public CapsulesFolders As New List(Of String)

        Public ReadOnly Property CapsuleLanguageCulture As CultureInfo
            Get
                If String.IsNullOrEmpty(CapsuleLanguage) Then Return CultureInfo.CurrentCulture
                Try
                    Return CultureInfo.GetCultureInfo(CapsuleLanguage)
                Catch ex As CultureNotFoundException
                    Return CultureInfo.CurrentCulture
                End Try
            End Get
        End Property

        ''' <summary>DatabaseProfiles as (database, profile) pairs.</summary>
        Public ReadOnly Property DatabaseProfilesList As List(Of TypedPair(Of String, String))
            Get
                Dim ret As New List(Of TypedPair(Of String, String))
                If DatabaseProfiles Is Nothing Then Return ret
                For Each key As String In DatabaseProfiles.Keys
                    ret.Add(New TypedPair(Of String, String)(key, DatabaseProfiles(key)))
                Next
                Return ret
            End Get
        End Property

        ''' <summary>
        ''' Rights per capsule folder from the user's folder profiles; where two profiles name the
        ''' same folder the larger access wins.
        ''' </summary>
        Public Function GetFolderRights() As Dictionary(Of String, TSECURITYACCESS)
            Dim ret As New Dictionary(Of String, TSECURITYACCESS)(StringComparer.OrdinalIgnoreCase)
            If FolderProfiles Is Nothing OrElse FolderProfiles.Count = 0 Then Return ret
            For Each profile In FolderProfileManager.LoadList()
                If Not FolderProfiles.Contains(profile.Id) OrElse profile.FolderRights Is Nothing Then Continue For
                For Each folderRight In profile.FolderRights
                    Dim current As TSECURITYACCESS
                    If Not ret.TryGetValue(folderRight.Key, current) OrElse folderRight.Value > current Then ret(folderRight.Key) = folderRight.Value
                Next
            Next
            Return ret
        End Function
    End Class

    ''' <summary>A user's rights on one database: access, cubes, selections and profile management.</summary>
    <Serializable()>
    Public Class BoardDbProfile
        Public ProfileName As String
        Public DbAccessMode As DatabaseAccessMode
        Public IsProfileManager As Boolean
        Public CustomSelectionScript As String
        ''' <summary>Cube name (upper case) to access.</summary>
        Public CubesProfiles As GenericSerializableHashtable(Of String, CubeAccessMode)
        Public UserSelection As List(Of UserSelection)
    End Class

    ''' <summary>A named set of rights on capsule folders.</summary>
    <Serializable()>
    Public Class FolderProfile
        Public Id As Guid = Guid.NewGuid()
        Public Name As String
        ''' <summary>Capsule folder to access.</summary>
        Public FolderRights As New Dictionary(Of String, TSECURITYACCESS)(StringComparer.OrdinalIgnoreCase)
    End Class

    ''' <summary>Keeps the folder profiles in Users\FolderProfiles.dat under the Board folder, keyed by Id.</summary>
    Public Class FolderProfileManager
        Private Shared ReadOnly _lock As New Object

        Private Shared Function FileName() As String
            Return DataFiles.BoardFile("Users", "FolderProfiles.dat")
        End Function

        Friend Shared Function LoadList() As List(Of FolderProfile)
            SyncLock _lock
                Dim list = DataFiles.ReadObject(Of List(Of FolderProfile))(FileName())
                If list Is Nothing Then list = New List(Of FolderProfile)
                Return list
            End SyncLock
        End Function

        Public Shared Function Load() As GenericSerializableHashtableFast(Of String, FolderProfile)
            Dim ret As New GenericSerializableHashtableFast(Of String, FolderProfile)
            For Each p In LoadList()
                ret.Add(p.Id.ToString, p)
            Next
            Return ret
        End Function

        Public Shared Sub Save(ByVal Profiles As GenericSerializableHashtableFast(Of String, FolderProfile))
            Dim list As New List(Of FolderProfile)
            If Profiles IsNot Nothing Then
                For Each p As FolderProfile In Profiles.Values
                    If p IsNot Nothing Then list.Add(p)
                Next
            End If
            SyncLock _lock
                ModelFiles.Save(list, FileName())
            End SyncLock
        End Sub
    End Class

    ''' <summary>Checks a user's right on a capsule, given by its path under the Capsules folder.</summary>
    Public Class CapsulesSecurity
        ''' <summary>Throws BoardSecurityException when the profile may not see the capsule.</summary>
        Public Shared Sub RequestPermission(ByVal CapsulePath As String, ByVal Profile As BoardSecurityProfile, ByVal Permission As CapsulePermissionType)
            If Profile Is Nothing Then Throw New BoardSecurityException(BoardErrorCodes.UserNotFound)
            If Profile.IsAdmin Then Return
            Dim folder As String = IO.Path.GetDirectoryName(If(CapsulePath, String.Empty).Replace("/"c, "\"c).TrimStart("\"c).Replace("\"c, IO.Path.DirectorySeparatorChar))
            If String.IsNullOrEmpty(folder) Then
                If Not Profile.AllowCapsulesMainFolder Then Deny(CapsulePath)
                Return
            End If
            If Profile.CapsulesFolders Is Nothing OrElse Profile.CapsulesFolders.Count = 0 Then Return
            Dim screenPath As String = "\" & folder.Replace(IO.Path.DirectorySeparatorChar, "\"c) & "|"
            Dim found As Boolean = Profile.CapsulesFolders.Any(Function(f)
                                                                   Dim idx = screenPath.IndexOf(f & "|", StringComparison.OrdinalIgnoreCase)
                                                                   Return idx >= 0 AndAlso idx <= 2
                                                               End Function)
            If found Xor Profile.AllowCapsulesFolders = CapsulesAccessMode.Allow Then Deny(CapsulePath)
        End Sub

        Private Shared Sub Deny(ByVal CapsulePath As String)
            Throw New BoardSecurityException("No access to capsule " & CapsulePath, BoardErrorCodes.CLIENT_USER_PERMISSION_DENIED)
        End Sub
    End Class

End Namespace
