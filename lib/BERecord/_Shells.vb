' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BERecord
    Public Class RecordDDv
    End Class
End Namespace
