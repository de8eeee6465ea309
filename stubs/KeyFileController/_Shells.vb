' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.KeyFileController
    Public Enum BoardApplicationEnum
        [Board]
    End Enum
    Public Class KeyController
    End Class
    Public Enum LicenseEnum
        [Authoring]
        [Base]
        [Crystal]
        [None]
        [Pro]
        [Spreadsheet]
        [Web]
        [Worker]
    End Enum
    Public Enum LicenseModeEnum
        [CapsuleManager]
        [KeyPerCore]
        [Master]
        [MasterGrace]
        [OnLine]
    End Enum
End Namespace
