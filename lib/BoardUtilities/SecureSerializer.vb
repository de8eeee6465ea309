' Stores an object as an encrypted, authenticated file and reads it back. WriteSecureFile
' serializes and deflates the object through SerializationHelper and draws a fresh salt and IV. It
' derives an encryption key and a MAC key from the passphrase and salt, encrypts, and appends an
' HMAC over everything before it. The file is then swapped in through a .tmp and .bak rotation.
' ReadSecureFile reverses this in Decrypt, checking header and HMAC before decrypting, and turns
' to the .bak copy when the current file is missing or fails a cryptographic check; FileLock
' serializes these file steps within one application domain.
Imports System.Configuration
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.BoardUtilities

    ''' <summary>
    ''' Encrypted object files (users, profiles, database security, connections). The object is
    ''' written by the binary formatter, deflated, encrypted with AES-256-CBC and sealed with an
    ''' HMAC-SHA256. Keys are derived (PBKDF2) from the passphrase in the appSetting
    ''' "SecureSerializerPassphrase" or, without one, the built-in passphrase, with a random salt
    ''' per file. The previous file is kept as .bak and read when the current one is unreadable.
    ''' File layout: "BSF1", salt (16), IV (16), cipher text, HMAC (32).
    ''' </summary>
    Public NotInheritable Class SecureSerializer

        ''' <summary>
        ''' Marker at the start of every file; Decrypt rejects data whose first four bytes differ.
        ''' </summary>
        Private Shared ReadOnly Magic As Byte() = Encoding.ASCII.GetBytes("BSF1")
        Private Const SaltSize As Integer = 16
        Private Const IvSize As Integer = 16
        Private Const MacSize As Integer = 32
        ''' <summary>
        ''' Changing this, the passphrase or the salt size gives different keys, so existing files
        ''' then fail the HMAC check.
        ''' </summary>
        Private Const Iterations As Integer = 10000
        Private Const DefaultPassphrase As String = "BEng secure object store"
        ''' <summary>
        ''' Shared by writer and reader, so a reader in this domain never runs between the two moves
        ''' of a write.
        ''' </summary>
        Private Shared ReadOnly FileLock As New Object

        Private Sub New()
        End Sub

        Public Shared Sub WriteSecureFile(Of T)(ByVal obj As T, ByVal path As String)
            Dim plain As Byte() = SerializationHelper.SerializeToBytes(obj, True)
            ' A new salt and IV on each write give each file its own keys, so writing the same
            ' object twice gives different bytes.
            Dim salt(SaltSize - 1) As Byte, iv(IvSize - 1) As Byte
            Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                rng.GetBytes(salt) : rng.GetBytes(iv)
            End Using
            Dim encKey As Byte() = Nothing, macKey As Byte() = Nothing
            DeriveKeys(salt, encKey, macKey)

            Dim body As Byte()
            Using ms As New MemoryStream()
                ms.Write(Magic, 0, Magic.Length)
                ms.Write(salt, 0, salt.Length)
                ms.Write(iv, 0, iv.Length)
                Using aes As Aes = Aes.Create()
                    aes.Key = encKey : aes.IV = iv : aes.Mode = CipherMode.CBC : aes.Padding = PaddingMode.PKCS7
                    Using enc As ICryptoTransform = aes.CreateEncryptor()
                        ' PKCS7 padding rounds the cipher text up to whole 16-byte blocks: a
                        ' 20-byte plaintext gives 32 bytes.
                        Dim cipher As Byte() = enc.TransformFinalBlock(plain, 0, plain.Length)
                        ms.Write(cipher, 0, cipher.Length)
                    End Using
                End Using
                body = ms.ToArray()
            End Using
            Dim mac As Byte()
            ' The MAC covers magic, salt, IV and cipher text, so a change to any header byte is
            ' caught too.
            Using h As New HMACSHA256(macKey)
                mac = h.ComputeHash(body)
            End Using

            SyncLock FileLock
                FileUtil.EnsureFolder(path)
                ' The new content is complete in .tmp before anything moves. The current file then
                ' becomes .bak, replacing the older one, and .tmp takes its name.
                Dim tmp As String = path & ".tmp"
                Using fs As New FileStream(tmp, FileMode.Create, FileAccess.Write, FileShare.None)
                    fs.Write(body, 0, body.Length)
                    fs.Write(mac, 0, mac.Length)
                End Using
                Dim bak As String = path & ".bak"
                If File.Exists(path) Then
                    If File.Exists(bak) Then File.Delete(bak)
                    File.Move(path, bak)
                End If
                File.Move(tmp, path)
            End SyncLock
        End Sub

        Public Shared Function ReadSecureFile(Of T)(ByVal path As String) As T
            Dim data As Byte()
            SyncLock FileLock
                ' A missing current file beside a .bak means a write stopped between its two
                ' moves, or the file was removed. With neither file present, ReadAllBytes throws
                ' FileNotFoundException.
                If Not File.Exists(path) AndAlso File.Exists(path & ".bak") Then
                    data = File.ReadAllBytes(path & ".bak")
                Else
                    data = File.ReadAllBytes(path)
                End If
            End SyncLock
            Try
                Return CType(Decrypt(data), T)
            Catch ex As CryptographicException
                ' Only cryptographic failures fall back to .bak; a failed cast or deserialization
                ' error is raised as is, and a .bak that also fails its check propagates that
                ' exception.
                If File.Exists(path & ".bak") Then Return CType(Decrypt(File.ReadAllBytes(path & ".bak")), T)
                Throw
            End Try
        End Function

        Private Shared Function Decrypt(ByVal data As Byte()) As Object
            Dim headerSize As Integer = Magic.Length + SaltSize + IvSize
            ' Smallest valid file: 4 + 16 + 16 header bytes, one 16-byte cipher block and 32 MAC
            ' bytes, 84 bytes in all.
            If data.Length < headerSize + MacSize + 16 Then Throw New CryptographicException("Not a secure file")
            For i As Integer = 0 To Magic.Length - 1
                If data(i) <> Magic(i) Then Throw New CryptographicException("Not a secure file")
            Next
            Dim salt(SaltSize - 1) As Byte, iv(IvSize - 1) As Byte
            Buffer.BlockCopy(data, Magic.Length, salt, 0, SaltSize)
            Buffer.BlockCopy(data, Magic.Length + SaltSize, iv, 0, IvSize)
            Dim encKey As Byte() = Nothing, macKey As Byte() = Nothing
            DeriveKeys(salt, encKey, macKey)

            Dim bodyLength As Integer = data.Length - MacSize
            Dim expected As Byte()
            Using h As New HMACSHA256(macKey)
                expected = h.ComputeHash(data, 0, bodyLength)
            End Using
            ' Every byte is compared and the differences ORed, so the loop time does not depend on
            ' where a mismatch lies; any nonzero result rejects the file before decryption.
            Dim diff As Integer = 0
            For i As Integer = 0 To MacSize - 1
                diff = diff Or (expected(i) Xor data(bodyLength + i))
            Next
            If diff <> 0 Then Throw New CryptographicException("Secure file altered or wrong passphrase")

            Dim plain As Byte()
            Using aes As Aes = Aes.Create()
                aes.Key = encKey : aes.IV = iv : aes.Mode = CipherMode.CBC : aes.Padding = PaddingMode.PKCS7
                Using dec As ICryptoTransform = aes.CreateDecryptor()
                    ' The cipher text is what lies between the header and the MAC.
                    plain = dec.TransformFinalBlock(data, headerSize, bodyLength - headerSize)
                End Using
            End Using
            ' The plaintext was deflated on writing, so the compressed flag must be True here.
            Return SerializationHelper.DeserializeFromBytes(plain, True)
        End Function

        Private Shared Sub DeriveKeys(ByVal salt As Byte(), ByRef encKey As Byte(), ByRef macKey As Byte())
            Using kdf As New Rfc2898DeriveBytes(Passphrase(), salt, Iterations)
                ' Successive GetBytes calls continue one PBKDF2 output, so the keys are two
                ' different 32-byte slices; reading them in the other order would swap them.
                encKey = kdf.GetBytes(32)
                macKey = kdf.GetBytes(32)
            End Using
        End Sub

        Private Shared Function Passphrase() As String
            Dim configured As String = Nothing
            Try
                configured = ConfigurationManager.AppSettings("SecureSerializerPassphrase")
            Catch ex As ConfigurationErrorsException
            End Try
            ' An unreadable config section or an empty setting falls back to DefaultPassphrase;
            ' files written under one passphrase cannot be read under another.
            Return If(String.IsNullOrEmpty(configured), DefaultPassphrase, configured)
        End Function

    End Class

End Namespace
