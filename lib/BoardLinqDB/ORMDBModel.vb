Namespace Global.BoardLinqDB.ORMDBModel

    ''' <summary>State of a join row in a layout read (JarrMod); 1 is changed, the mark the jobs write (src/JOB_02.JoinExecSTD.vb, RGA_01.AsciiExportStd.vb).</summary>
    Public Enum enuMod As Short
        Changed = 1
    End Enum

    ''' <summary>
    ''' The cube data types (DDvType.typ) by the cell formats they are shown with: each stands for
    ''' the storage type of the same number (1 single, 2 double, 3 integer, 4 currency, 5 and 6
    ''' text, 7 date, 8 BLOB).
    ''' </summary>
    Public Enum enuTypExcel As Short
        A04Str = 1
        A05Date = 2
        A03Int = 3
        A02Cur = 4
        A09Perc = 5
        A06Text = 6
        A12TextOption = 7
        A13Boolean = 8
    End Enum

End Namespace
