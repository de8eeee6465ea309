' Stand-in for the licence key library (enums read by the engine); the key itself always refuses.
Namespace Global.KeyFileController

    Public Enum BoardApplicationEnum
        [Board]
    End Enum

    ''' <summary>The licence a client declares. None (0) is the value of a request that declares none.</summary>
    Public Enum LicenseEnum
        [None] = 0
        [Authoring]
        [Base]
        [Crystal]
        [Pro]
        [Spreadsheet]
        [Web]
        [Worker]
    End Enum

    ''' <summary>How the key hands out seats. None (0): no key was read, so no mode applies.</summary>
    Public Enum LicenseModeEnum
        [None] = 0
        [CapsuleManager]
        [KeyPerCore]
        [Master]
        [MasterGrace]
        [OnLine]
    End Enum

End Namespace
