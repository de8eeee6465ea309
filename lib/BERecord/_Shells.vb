' Placeholder declarations: replaced one by one by the real types of this namespace.
Namespace Global.BERecord
End Namespace
