Namespace Global.BoardSharedStructures

    ''' <summary>Outcome of the sign-in step that opens each request.</summary>
    Public Enum InnedModeEnum
        NoValue = 0
        Authorized = 1
        Failed = 2
    End Enum

    ''' <summary>How a request opens its database.</summary>
    Public Enum DbModeEnum
        READ_ONLY = 0
        READ_WRITE_SLOW = 1
        READ_WRITE_FAST = 2
        DATA_ENTRY = 3
        DATA_FLOW = 4
        WRITE_BACK = 5
        DD_RESETTABLE = 6
        EXCLUSIVE = 7
    End Enum

    ''' <summary>Whether a profile's capsule folder list allows or denies the folders it names.</summary>
    Public Enum CapsulesAccessMode
        Allow = 0
        Deny = 1
    End Enum

    ''' <summary>Result of BoardUser.CheckPassword.</summary>
    Public Enum CheckPasswordResult
        Correct = 0
        ''' <summary>Right password, kept in an older form: the user object has been updated and must be saved.</summary>
        OldPassword = 1
        WrongPassword = 2
    End Enum

    ''' <summary>Kinds of object the crawler indexes; iterated as Byte values.</summary>
    Public Enum CrawlerSourceEnum As Byte
        Cube = 0
        SrcDDe = 1
        SrcDDv = 2
        SrcScr = 3
        ThisCapsule = 4
    End Enum

    Public Enum CrawlerStatusEnum
        Disabled = 0
        StartingUp = 1
        Ready = 2
    End Enum

    Public Enum CrwPropsScreenInfoNatureEnum
        ScreenDescriptionOrTitle = 0
        CubeDescription = 1
    End Enum

    Public Enum CrwPropsScreenInfoSourceEnum
        CapsuleScreen = 0
        CoreLayoutTitle = 1
        CubeMember = 2
        CapsuleScreenAnnotation = 3
        Entity = 4
        EntityShortName = 5
        EntityShortNameByCol = 6
        Algorithm = 7
        ThisCapsuleFileName = 8
    End Enum

    ''' <summary>Kind of database object an impact-analysis entry refers to.</summary>
    Public Enum DBItemTypeEnum
        Entity = 0
        InfoCube = 1
        Selector = 2
    End Enum

    Public Enum DbManagerLockType
        Undefined = 0
    End Enum

    ''' <summary>Language of a database's time entity names (the engine keeps it as a Short).</summary>
    Public Enum LanguageEnum
        GBR = 0
        FRA = 1
        DEU = 2
        ITA = 3
        BRA = 4
        ESP = 5
        SWE = 6
    End Enum

    ''' <summary>Layout collapse mode (stored as a Short); No is the default, 0.</summary>
    Public Enum CloseBehaviour
        No = 0
    End Enum

    Public Class BoardDEFs
        ''' <summary>
        ''' Values of a cube's tenMode (a Short): 0 is an ordinary cube, 1 a cube whose first flow
        ''' reads the ten as 0.
        ''' </summary>
        Public Enum en_tenMode
            None = 0
            GetTenAs0AtFirstFlow = 1
        End Enum
    End Class

    ''' <summary>User name and password carried by a transporter request.</summary>
    <Serializable()>
    Public Class Credentials
        Public Username As String
        Public Password As String

        ''' <summary>The credentials of a message, or Nothing when it carries none.</summary>
        Friend Shared Function FromPair(ByVal Username As String, ByVal Password As String) As Credentials
            If Username Is Nothing AndAlso Password Is Nothing Then Return Nothing
            Return New Credentials With {.Username = Username, .Password = Password}
        End Function
    End Class

End Namespace
