' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BEng
    Public Enum jtb_Data
        [JTV_TB_DATA_N]
        [jtv_TB_DATA_D]
        [jtv_TB_DATA_I]
        [jtv_TB_DATA_S]
    End Enum
End Namespace
