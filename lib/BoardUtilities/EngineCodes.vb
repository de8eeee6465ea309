Namespace Global.BoardUtilities

    ' Codes of the engine's own structures that the engine reads under these names. Values follow
    ' the numbers that the engine uses elsewhere for the same things.

    ''' <summary>Names of the cube data types (DDvType.typ) for the page lists.</summary>
    Public NotInheritable Class Declarations
        Private Sub New()
        End Sub

        Public Enum e_LASTpageBAR5type As Short
            STRtype = 1
            DBLtype = 2
            INTtype = 3
            CURtype = 4
            T1type = 5
            DTtype = 7
            T3type = 8
            BITtype = 10
        End Enum
    End Class

    ''' <summary>The cube data types (DDvType.typ) by their field types.</summary>
    Public Enum TypeOfFieldEnum As Short
        AAAA_stringvalue = 1
        CHECK_doublevalue = 2
        UBYT_integervalue = 3
        CURR_doublevalue = 4
        DESC_stringvalue = 5
        DATEtime_datetimevalue = 7
        BLOB_stringvalue = 8
    End Enum

    ''' <summary>The cube data types (DDvType.typ) by their page types.</summary>
    Public Enum FisDataTypeEnum As Short
        tipS = 1
        tipD = 2
        tipI = 3
        tipC = 4
        tipT1 = 5
        tipG = 7
        tipB = 8
    End Enum

    ''' <summary>
    ''' Layout block data types (block typ): 1 to 4 numeric, 5 text, 7 date, as in the engine's
    ''' own tests of block typ.
    ''' </summary>
    Public Enum DTYPE As Short
        NUMBER = 1
        [DECIMAL] = 2
        PERC = 3
        CURRENCY = 4
        ALFA = 5
        DATA = 7
    End Enum

    ''' <summary>Data reader field operations; 1 replaces the stored value.</summary>
    Public Enum DREAD As Short
        Replace = 1
    End Enum

    ''' <summary>The time slot (DDvType.time) that the year calculations load, slot 7.</summary>
    Public Enum DimTimeDef As Short
        year = 7
    End Enum

    ''' <summary>Relative block functions (BlockFunction) that shift the time offset.</summary>
    Public Enum LayoutBlockType As Short
        RelativeTimeBlock = 10
        RelativeDataBlock = 11
    End Enum

    ''' <summary>Profile state of a join row (JarrModType.SelJ); 1 is in the model.</summary>
    Public Enum ProfileActions As Short
        Inmodel = 1
    End Enum

End Namespace
