Namespace Global.BoardSharedStructures.Security

    ''' <summary>
    ''' Licence kinds, the lower the more rights: LicenseLevelCheck refuses a profile whose licence
    ''' is greater than the level a call requires. Several names stand for one kind: the seat names
    ''' (Full, User, Lite, Litp, Office), the client names (Base, Crystal, Spreadsheet, Web, Mobile),
    ''' the counter names (FullPack, LimitedEdition, LitePlan) and the levels calls require
    ''' (Advanced, NewDbTool, Standard, Work). Mobile (4) cannot write data.
    ''' </summary>
    Public Enum LicenseType
        Full = 0
        FullPack = 0
        Base = 0
        User = 1
        Crystal = 1
        Advanced = 1
        NewDbTool = 1
        Lite = 2
        LimitedEdition = 2
        Spreadsheet = 2
        Standard = 2
        Litp = 3
        LitePlan = 3
        Web = 3
        Work = 3
        Mobile = 4
        Office = 4
    End Enum

    ''' <summary>
    ''' How a profile gets its licence seat: Disabled never takes one, ClientSide takes the one the
    ''' client brings, AdminSide (also named Automatic and ReadWrite) takes one assigned on the server.
    ''' </summary>
    Public Enum LicenseMode
        Disabled = 0
        ClientSide = 1
        AdminSide = 2
        Automatic = 2
        ReadWrite = 2
    End Enum

    ''' <summary>Access to one cube in a database profile.</summary>
    Public Enum CubeAccessMode
        NoAccess = 0
        Read = 1
        Write = 2
    End Enum

    ''' <summary>Access to a whole database; the engine casts its profile level (0, 1) to it.</summary>
    Public Enum DatabaseAccessMode
        GrantRead = 0
        GrantWrite = 1
    End Enum

    ''' <summary>Security of a service binding.</summary>
    Public Enum BindingSecurityMode
        [Default] = 0
    End Enum

    ''' <summary>What a capsule permission request asks for: Filtered is the right to see it listed.</summary>
    Public Enum CapsulePermissionType
        Filtered = 0
    End Enum

End Namespace
