Imports System.Security.Cryptography
Imports System.Text

Namespace Global.BoardSharedStructures.Security

    ''' <summary>An entry of the server's user list: a user or a Windows group, with its common profile.</summary>
    <Serializable()>
    Public MustInherit Class BoardAuthenticationObject
        Public Name As String
        ''' <summary>Name of the BoardSecurityProfile that applies.</summary>
        Public CommonProfile As String
        ''' <summary>Selections applied to every session of this user or group, per database name.</summary>
        Public UserSelections As BoardUtilities.GenericSerializableHashtable(Of String, List(Of UserSelection))

        ''' <summary>SHA-256 of the UTF-8 password, as Base64; the empty string for no password.</summary>
        Public Shared Function ComputePasswordHash(ByVal Password As String) As String
            If String.IsNullOrEmpty(Password) Then Return String.Empty
            Using sha As SHA256 = SHA256.Create()
                Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(Password)))
            End Using
        End Function
    End Class

    ''' <summary>A Windows group: every member signs in with the group's profile and selections.</summary>
    <Serializable()>
    Public Class WinGroup
        Inherits BoardAuthenticationObject

        Public Sub New()
        End Sub

        Public Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub
    End Class

    ''' <summary>
    ''' A named user. A user with PasswordEnabled signs in with a password checked here; the others
    ''' are checked by Windows, SAML or the directory. Failed sign-ins are counted and lock the user
    ''' out after MaxFailedLogins (0: never).
    ''' </summary>
    <Serializable()>
    Public Class BoardUser
        Inherits BoardAuthenticationObject

        Public PasswordEnabled As Boolean
        ''' <summary>Windows group through which the user was found, if any.</summary>
        Public WindowsGroup As String
        ''' <summary>The user must choose a new password at the next sign-in.</summary>
        Public ForceOnNextLogin As Boolean
        ''' <summary>Hashes of the passwords used before, newest first.</summary>
        Public LastPasswords As New List(Of String)
        Public PasswordChangedTime As Date = Date.Now
        ''' <summary>Days a password stays valid; 0: forever.</summary>
        Public PasswordExpirationDays As Integer
        Public MaxFailedLogins As Integer
        Public FailedLogins As Integer
        Public LastLoginTime As Date

        Private _passwordHash As String = String.Empty

        Public Sub New()
        End Sub

        Public Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub

        ''' <summary>Hash of the current password. Setting a new one keeps the old in LastPasswords.</summary>
        Public Property PasswordHash As String
            Get
                Return _passwordHash
            End Get
            Set(value As String)
                If value Is Nothing Then value = String.Empty
                If value = _passwordHash Then Return
                If Not String.IsNullOrEmpty(_passwordHash) Then LastPasswords.Insert(0, _passwordHash)
                _passwordHash = value
                PasswordChangedTime = Date.Now
                ForceOnNextLogin = False
            End Set
        End Property

        Public ReadOnly Property IsPasswordExpired As Boolean
            Get
                Return PasswordExpirationDays > 0 AndAlso Date.Now > PasswordChangedTime.AddDays(PasswordExpirationDays)
            End Get
        End Property

        ''' <summary>
        ''' Checks a password given in clear. A stored value equal to the clear password (kept
        ''' before passwords were hashed) is accepted once and replaced by its hash: the result is
        ''' then OldPassword and the user list must be saved.
        ''' </summary>
        Public Function CheckPassword(ByVal Password As String) As CheckPasswordResult
            If Password Is Nothing Then Password = String.Empty
            If ComputePasswordHash(Password) = _passwordHash Then Return CheckPasswordResult.Correct
            If Password.Length > 0 AndAlso Password = _passwordHash Then
                _passwordHash = ComputePasswordHash(Password)
                Return CheckPasswordResult.OldPassword
            End If
            Return CheckPasswordResult.WrongPassword
        End Function

        Public Sub LoginFailed()
            FailedLogins += 1
        End Sub

        Public Sub LoginSucceeded()
            FailedLogins = 0
            LastLoginTime = Date.Now
        End Sub

        ''' <summary>Refuses a user locked out by too many failed sign-ins.</summary>
        Public Sub CheckConditionsAndThrowIfNecessary()
            If MaxFailedLogins > 0 AndAlso FailedLogins >= MaxFailedLogins Then
                Dim ex As New BoardSecurityException("Too many failed sign-ins", BoardErrorCodes.LoginNotAuthorized)
                ex.Username = Name
                Throw ex
            End If
        End Sub
    End Class

End Namespace
