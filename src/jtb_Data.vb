''' <summary>
''' Cube kinds (DDvType.typ) as the job's clearing code sees them: S (Single), D (Double), I
''' (Integer) and N (values scaled by 10000, kept on the Double pages).
''' </summary>
Public Enum jtb_Data As Short
    JTV_TB_DATA_S = 1
    JTV_TB_DATA_D = 2
    JTV_TB_DATA_I = 3
    JTV_TB_DATA_N = 4
End Enum
