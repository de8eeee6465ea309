Imports System.ComponentModel.Composition
Imports BoardSharedStructures
Imports BoardUtilities
Imports BoardAdapters


#If _fd = 0 Then

Partial Public Class BeamInterface

End Class
#End If
