''' <summary>
''' Serializable data holders with only public fields; both profile classes keep arrays of
''' BEngCpsType_Select, each pairing an entity index with an element index.
''' </summary>
<Serializable()>
Public NotInheritable Class oSctType
	Public Profile As String
	Public PassOn As Short
	Public PassSelError As Boolean
	Public PassInfos As String
	Public PassDbLevel As Short
	Public PassRangeOn As Boolean
	Public PassRangeSel() As BEngCpsType_Select
	Public Coordinates As String()
End Class

<Serializable()>
Public NotInheritable Class SctDtbProfileType
	Public ProfileManager As Boolean
	Public DtbAccessMode As Short
	Public Info() As String
	Public Sel() As BEngCpsType_Select
	''' <summary>
	''' Starts empty rather than Nothing, unlike the other strings and arrays here.
	''' </summary>
	Public SelScript As String = String.Empty
End Class

<Serializable()>
Public NotInheritable Class BEngCpsType_Select
	Public EntityIdx As Integer
	Public ElementIdx As Integer
End Class
