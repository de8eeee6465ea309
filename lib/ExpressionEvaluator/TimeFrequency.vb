Namespace Global.ExpressionEvaluator.BEng_calc

    ''' <summary>Time slots of a cube's time dimension (DDvType.time); 7 is the day.</summary>
    Public Enum TimeFrequency As Short
        Day = 7
    End Enum

End Namespace
