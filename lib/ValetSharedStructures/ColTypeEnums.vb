Namespace Global.ValetSharedStructures.TYPES_VLT

    ''' <summary>
    ''' Role of a source column. ColCube marks the time column and ColSet a cube (measure) column;
    ''' ColNeutral is the state before detection decides.
    ''' </summary>
    Public Enum ColTypeEnum
        ColNeutral = 0
        ColEnt = 1
        ColDesc = 2
        ColCube = 3
        ColSet = 4
    End Enum

    ''' <summary>
    ''' Kind of time held by a time column. 0 means no time kind (the engine resets it to 0).
    ''' </summary>
    Public Enum ColTypeTimeEnum
        ColTypeTimeYEAR = 1
        ColTypeTimeMONTH = 2
        ColTypeTimeDATE = 3
    End Enum

End Namespace
