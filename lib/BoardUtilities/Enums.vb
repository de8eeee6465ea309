Namespace Global.BoardUtilities

    ''' <summary>Where a layout puts its data relative to its row headers.</summary>
    Public Enum AlignDirection
        Left = 0
        DataDown = 1
    End Enum

    ''' <summary>How a layout's filters combine.</summary>
    Public Enum AndOr
        [Or] = 1
    End Enum

    ''' <summary>Sort direction of a layout.</summary>
    Public Enum AscDesc
        Ascending = 0
    End Enum

    ''' <summary>What the row and column headers of a layout show.</summary>
    Public Enum CodeDesc
        DescriptionOnly = 0
        Code = 1
        Both = 2
        NoDescNoCode = 3
    End Enum

    ''' <summary>The kind of a data reader protocol, as the client names it.</summary>
    Public Enum DataReadProtocolType
        Text = 0
        ODBC = 1
        ROLAP = 2
        DrillThrough = 3
        Sap = 4
        SAPconnector = 5
        ''' <summary>A drill-through from a file: NET_DrillThrough passes it and GetProtocolIdxServerSide (src/BEng_V_DB.vb) maps it in the drill-through numbering.</summary>
        File = DrillThrough
        DataImport = 7
        Beam = 8
        Entities = 9
        EntityDependents = 10
        Services = 11
    End Enum

    ''' <summary>What a client asks to do with an item it sends back.</summary>
    Public Enum DBActionEnum
        NoAction = 0
        Add = 1
        Insert = 2
        Edit = 3
        Update = 4
        Modified = 5
        Delete = 6
        Remove = 7
        Clear = 8
    End Enum

    ''' <summary>How an entity's members are shown.</summary>
    Public Enum DisplayEnum
        Both = 0
    End Enum

    ''' <summary>
    ''' The relative periods of a dynamic time selection, with the codes of the period tag that
    ''' SelectModule.XelPeriods reads: the current period, the previous one, the year up to the
    ''' current one and the year up to the previous one.
    ''' </summary>
    Public Enum DynabarPeriodOptionsEnum
        CurrentPeriod = 1
        PreviousPeriod = 2
        YearToDate = 3
        YearToPreviousPeriod = 4
    End Enum

    ''' <summary>Where a layout entity stands, by the engine's group codes (1 down, 2 across, 3 page); a page entity is a LayoutEntityByPage.</summary>
    Public Enum EntityGroup
        Row = 1
        Column = 2
        Page = 3
        ByPage = 3
    End Enum

    ''' <summary>Alignment of a layout's totals.</summary>
    Public Enum HorizontalAlign
        Left = 0
    End Enum

    ''' <summary>Page sizes of a database.</summary>
    Public Enum PageSize
        Small = 0
        Medium = 1
        Large = 2
    End Enum

    ''' <summary>How much memory a cube alignment may use to go faster.</summary>
    Public Enum RamBoosterLevel
        WithoutRamboosting = 0
        RamboostSmallMatrix = 1
        RamboostLargeMatrix = 2
    End Enum

    ''' <summary>When and how the server writes data to disk.</summary>
    Public Enum SavingPolicyEnum
        Immediate = 0
        Lazy = 1
        Punctual = 2
        Threaded = 3
        ByNumber = 4
        ByTimer = 5
        OnExternEvent = 6
        StmEnd = 7
        DoNotSave = 8
        Never = 9
        Hourly = Immediate
        EachHour = 11
        EachIteration = 12
        MultiChanges = ByNumber
        OnDataEntryFinish = 14
        ''' <summary>As StmEnd: entities are booked on the session and saved when its read ends.</summary>
        FaultTolerant = StmEnd
        ''' <summary>As Hourly: FLWdataMartCreateDo (src/NetProcedure.vb) reloads a mart under it, and BAR5saveBook (src/TYPES_DB.DDvBAR5LoadSave.vb) keeps the data only in the save-at-once branch.</summary>
        FullInMemory = Immediate
        DBsOnDisk = 17
        KLSonRAM = 18
        ''' <summary>As StmEnd: entities are booked on the session and saved when its read ends; cubes stay in memory.</summary>
        DetachFacts = StmEnd
        NoData = 20
        ePrevalent = 21
    End Enum

    ''' <summary>Sort order of an entity's members.</summary>
    Public Enum SortByEnum
        DefinitionASC = 0
    End Enum

    ''' <summary>How sparsity of a cube structure is held.</summary>
    Public Enum SparseModeEnum
        Undefined = 0
    End Enum

    ''' <summary>
    ''' The search modes of a member search. They sit in a module so that the name yields to
    ''' System.IO.SearchOption in files that import both namespaces, while BoardUtilities.SearchOption
    ''' and files importing only BoardUtilities still find it.
    ''' </summary>
    Public Module SearchOptions
        Public Enum SearchOption
            Contains = 0
            NoEmptyBoth = 1
            NoEmptySearch = 2
            NoEmptyCode = 3
        End Enum
    End Module

End Namespace
