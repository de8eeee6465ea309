' Wraps BCverr with the fixed code ERR-19-v and this method's tag: it returns True for an empty
' ErrMsg and otherwise logs the message and returns False.
Option Strict Off
Imports BoardSharedStructures
Imports BoardUtilities
Imports BoardAdapters
Imports System.Windows.Forms

Partial Module ImportBudget2013

    Friend Function BCverr19V_ValidityCheck(ByVal ErrMsg As String, ByVal WithSharedUtilities As Boolean, ByVal CodeLine As Integer) As Boolean
        Const _methodTag As String = "BCverr19V_ValidityCheck"

        Return BCverr("ERR-19-v", _methodTag, ErrMsg, WithSharedUtilities, CodeLine)

    End Function

End Module
