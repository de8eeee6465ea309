' Keeps two kinds of capsule properties. Per user, a dictionary maps each relative capsule path to
' its CapsuleUserPropertiesShared and is serialized with DataContractSerializer into one XML file
' per user. Every change loads the whole file, edits it and writes it back inside PropertiesLock,
' so concurrent calls in this process cannot overwrite each other's changes. Per capsule, the tile
' properties are serialized into the TileProperties.xml entry of the capsule file.
Imports System.IO
Imports System.Runtime.Serialization
Imports BoardSharedStructures.Security

Namespace Global.BoardCapsuleManager

    ' Capsule properties: what each user keeps about capsules (a file per user under
    ' <base>\Users\CapsulesProperties) and the tile of each capsule (an entry of its file).
    Partial Public NotInheritable Class BoardCapsuleManager

        Friend Const TilePropertiesEntry As String = "TileProperties.xml"

        ''' <summary>
        ''' A single lock covers the property files of every user.
        ''' </summary>
        Private Shared ReadOnly PropertiesLock As New Object

        ''' <summary>A name made fit for a file name.</summary>
        Friend Shared Function SafeFileName(ByVal Name As String) As String
            ' Nothing or empty is refused, so there is never a file named only ".xml".
            If String.IsNullOrEmpty(Name) Then Throw New ArgumentException("No name given.")
            Dim chars As Char() = Name.ToCharArray
            For i As Integer = 0 To chars.Length - 1
                If "\/:*?""<>|".IndexOf(chars(i)) >= 0 OrElse Char.IsControl(chars(i)) Then chars(i) = "_"c
            Next
            Return New String(chars)
        End Function

        Private Shared Function UserPropertiesFile(ByVal UserName As String) As String
            Return Path.Combine(NativePath(BasePath & "\Users\CapsulesProperties"), SafeFileName(UserName) & ".xml")
        End Function

        Private Shared Function PropertiesSerializer() As DataContractSerializer
            Return New DataContractSerializer(GetType(Dictionary(Of String, CapsuleUserPropertiesShared)))
        End Function

        Private Shared Function LoadUserProperties(ByVal UserName As String) As Dictionary(Of String, CapsuleUserPropertiesShared)
            Dim file As String = UserPropertiesFile(UserName)
            Dim result As Dictionary(Of String, CapsuleUserPropertiesShared) = Nothing
            If IO.File.Exists(file) Then
                Using st As Stream = IO.File.OpenRead(file)
                    ' When the file does not exist, result stays Nothing and an empty dictionary
                    ' is returned.
                    result = CType(PropertiesSerializer.ReadObject(st), Dictionary(Of String, CapsuleUserPropertiesShared))
                End Using
            End If
            If result Is Nothing Then Return New Dictionary(Of String, CapsuleUserPropertiesShared)(StringComparer.OrdinalIgnoreCase)
            ' The copy uses a case-insensitive comparer, so lookups by RelativePath keys ignore
            ' case the same way the locks do.
            Return New Dictionary(Of String, CapsuleUserPropertiesShared)(result, StringComparer.OrdinalIgnoreCase)
        End Function

        Private Shared Sub StoreUserProperties(ByVal UserName As String, ByVal Properties As Dictionary(Of String, CapsuleUserPropertiesShared))
            Dim file As String = UserPropertiesFile(UserName)
            ' Creates the CapsulesProperties folder on the first save.
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            ' File.Create truncates an existing file, so the whole dictionary is rewritten each
            ' time.
            Using st As Stream = IO.File.Create(file)
                PropertiesSerializer.WriteObject(st, New Dictionary(Of String, CapsuleUserPropertiesShared)(Properties))
            End Using
        End Sub

        ''' <summary>The user's properties of each capsule, by capsule path (relative to Capsules).</summary>
        Public Shared Function GetCapsulesProperties(ByVal UserName As String) As IDictionary(Of String, CapsuleUserPropertiesShared)
            SyncLock PropertiesLock
                ' The caller gets a fresh copy; changes made to it are not stored until
                ' SaveCapsulesProperties is called.
                Return LoadUserProperties(UserName)
            End SyncLock
        End Function

        Public Shared Sub SaveCapsulesProperties(ByVal capsulePath As String, ByVal properties As CapsuleUserPropertiesShared, ByVal UserName As String)
            ' RelativePath refuses paths that leave Capsules before the lock is taken, and it
            ' makes full and relative paths share one key.
            Dim key As String = RelativePath(capsulePath)
            SyncLock PropertiesLock
                Dim all As Dictionary(Of String, CapsuleUserPropertiesShared) = LoadUserProperties(UserName)
                If properties Is Nothing Then
                    ' Saving Nothing forgets the capsule for this user.
                    all.Remove(key)
                Else
                    all(key) = properties
                End If
                StoreUserProperties(UserName, all)
            End SyncLock
        End Sub

        ''' <summary>Records that the user opened the capsule now.</summary>
        Public Shared Sub SaveOpenedTime(ByVal capsulePath As String, ByVal UserName As String)
            Dim key As String = RelativePath(capsulePath)
            SyncLock PropertiesLock
                Dim all As Dictionary(Of String, CapsuleUserPropertiesShared) = LoadUserProperties(UserName)
                Dim props As CapsuleUserPropertiesShared = Nothing
                ' An entry that is present but holds Nothing is replaced by new properties.
                If Not all.TryGetValue(key, props) OrElse props Is Nothing Then
                    props = New CapsuleUserPropertiesShared
                    all(key) = props
                End If
                ' The time is local, taken from the server's clock.
                props.LastOpenedTime = DateTime.Now
                StoreUserProperties(UserName, all)
            End SyncLock
        End Sub

        ''' <summary>The capsule's tile; an empty one when none was saved.</summary>
        Public Shared Function GetCapsuleTileProperties(ByVal Path As String, ByVal SecProfile As BoardSecurityProfile) As CapsuleTileProperties
            Dim full As String = ExistingCapsuleFile(Path, SecProfile)
            ' A capsule without a saved tile gets default tile properties instead of an error.
            If Not Zipper.FileExistsInZip(full, TilePropertiesEntry, False) Then Return New CapsuleTileProperties
            Using st As Stream = Zipper.ReadFromZip(full, TilePropertiesEntry)
                Return CType(New DataContractSerializer(GetType(CapsuleTileProperties)).ReadObject(st), CapsuleTileProperties)
            End Using
        End Function

        Public Shared Sub SaveCapsuleTileProperties(ByVal capsulePath As String, ByVal properties As CapsuleTileProperties, ByVal SecProfile As BoardSecurityProfile)
            Dim full As String = ExistingCapsuleFile(capsulePath, SecProfile)
            Using ms As New MemoryStream
                Dim serializer As New DataContractSerializer(GetType(CapsuleTileProperties))
                ' Saving Nothing stores an empty tile, so a later Get always deserializes an
                ' object.
                serializer.WriteObject(ms, If(properties, New CapsuleTileProperties))
                ' The stream is rewound so Zipper reads the serialized XML from its start.
                ms.Position = 0
                Zipper.WriteInZip(ms, full, TilePropertiesEntry, True)
            End Using
        End Sub

    End Class

End Namespace
