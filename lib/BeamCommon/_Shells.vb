' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BeamCommon
    Public Class LabelingTS
    End Class
End Namespace
