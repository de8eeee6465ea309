' Serializable data holders describing a board database: a header with its time settings, per-type
' catalogues of entity, relation, cube, jarr and rule records, and forecast smoothing defaults.
' Each catalogue class pairs a Records list with, for entities, cubes and rules, a Groups list
' whose items are Integer values. All members are public fields with no validation, so any
' consistency between lists is up to the code that fills them. Only the header and the jarr record
' run constructor logic, setting default field counts and sizing an array.
Imports BoardSharedStructures
Imports BoardSharedStructures.Constants
Imports System.Collections.Generic

<Serializable()> Public NotInheritable Class DtbTimePropertiesClass

#Region "public members"

	Public YearFrom As Short
	Public YearTo As Short
	Public ActiveBimonth As Boolean
	Public ActiveQuarter As Boolean
	Public ActiveWeek As Boolean
	Public ActiveDay As Boolean
	Public ActiveFiscalYear As Boolean
	''' <summary>
	''' Starts True while every other Boolean here starts False, so fiscal years count as allowed
	''' until a value of False is assigned or loaded.
	''' </summary>
	Public FiscalYearAllowed As Boolean = True
	Public BimonthBeginOnMonth As Short
	Public WeekBoardPreviousVersionDescription As Short
	Public TimeLanguage As Integer
	Public WeekFirstDay As Integer
	Public WeekFirstOfTheYear As Short
	Public FiscalYearBeginOnMonth As Short
	Public FiscalYearMask As String
	Public QuarterMask As String
	Public WeekMask As String
	Public QuarterReferredToFiscalYear As Boolean

#End Region

End Class

<Serializable()> Public NotInheritable Class bm1Header

#Region "public members"

	Public BoardLogo As String
	Public DtbFirstVer As Integer
	Public DtbFirstDateLng As Integer
	Public DtbLastVer As Integer
	Public DtbLastUpdate As Short
	Public IdxDDe As Integer
	Public IdxDDj As Integer
	Public IdxDDv As Integer
	Public IdxDDvv As Integer
	Public IdxDDr As Integer
	Public IdxRead As Integer
	Public IdxRead1 As Integer
	Public IdxExpression As Integer
	Public EntCutOff As Integer
	Public ChkDate As Double
	Public ChkDigit As Double
	Public State As Integer
	Public StateDesc As String
	Public DtbLocale As Integer
	Public RelsStatus As Byte
	Public SCTdate As String
	Public h_FLD_NR As Integer
	Public h_FLD_NR_DAY As Integer
	Public EntitiesBooster As Boolean
	''' <summary>
	''' Every header creates its own time-properties object, so TimeProperties is not Nothing unless
	''' something replaces it.
	''' </summary>
	Public TimeProperties As New DtbTimePropertiesClass()
	Public BUniqueAnteTag As String
	Public MAPSnr As Short

#End Region

	''' <summary>
	''' Both fields are still 0 when a new header is built, so these defaults always apply here. A
	''' loader that calls this constructor and then assigns stored values keeps the stored ones, and
	''' a stored zero overwrites the default.
	''' </summary>
	Sub New()
		If Me.h_FLD_NR = 0 Then
			Me.h_FLD_NR = 2400
		End If
		If Me.h_FLD_NR_DAY = 0 Then
			Me.h_FLD_NR_DAY = 24
		End If
	End Sub
End Class

<Serializable()> Public NotInheritable Class ForecastParams

#Region "public members"

	''' <summary>
	''' Defaults that stay in place until a caller or loader assigns other values.
	''' </summary>
	Public winters_alpha As Single = 0.05
	Public winters_betha As Single = 0.2
	Public winters_gamma As Single = 0.8
	Public arima_gamma As Single = 0.8

#End Region

End Class

<Serializable()> Public NotInheritable Class DDeXmlList

#Region "public members"

	''' <summary>
	''' A new Object is created for every list instance, so two lists never share this value.
	''' </summary>
	Public SLK_DDE_XML As Object = New Object
	''' <summary>
	''' Group items are plain integers; nothing here ties them to entries in Records.
	''' </summary>
	Public Groups As New List(Of DD_Group(Of Integer))
	Public Records As New List(Of RecordDDe)

#End Region

End Class

''' <summary>
''' A description plus an item list created with the group, so Items starts empty rather than
''' Nothing.
''' </summary>
<Serializable()> Public NotInheritable Class DD_Group(Of T)

#Region "public members"

	Public Description As String
	Public Items As New List(Of T)

#End Region

End Class

<Serializable()> Public NotInheritable Class RecordDDe

#Region "public members"

	Public tRec As Integer
	Public idx As Integer
	Public nam As String
	Public est As String
	Public wco As Integer
	Public wde As Integer
	Public dmx As Integer
	Public srt As Integer
	Public dsp As Integer
	Public xMin As Integer
	Public xMax As Integer
	Public Dirty As Boolean
	Public ItemNr As Integer
	Public mode As Byte
	Public IsRollUp As Byte
	Public vposM As Double
	Public hposM As Double
	Public BUniqueName As String
	Public idxOriginal As Integer                   ' this is the edoId when module is used with a repository
	Public idxReplicated As Integer                 ' this is the edoId when module is used with a repository
	Public defaultRowFormatter As String
	Public group As String

#End Region

End Class

<Serializable()> Public NotInheritable Class DDrXmlList

#Region "public members"

	Public Records As New List(Of RecordDDr)

#End Region

End Class

<Serializable()> Public NotInheritable Class RecordDDr

#Region "public members"

	Public tRec As Integer
	Public lessidx As Integer
	Public moreidx As Integer
	Public offs As Integer
	Public impl As Integer
	Public exec As Boolean

#End Region

End Class

<Serializable()> Public NotInheritable Class DDvXmlList

#Region "public members"

	Public Groups As New List(Of DD_Group(Of Integer))
	Public Records As New List(Of RecordDDv)

#End Region

End Class

<Serializable()> Public NotInheritable Class RecordDDv

#Region "public members"

	Public tRec As Integer
	Public nam As String
	Public idx As Integer
	Public ver As Integer
	Public est As String
	Public typ As Integer
	Public typBLOB As Integer
	Public nrd As Integer
	Public MXC As Integer
	''' <summary>
	''' Declared without a size, so it stays Nothing until some caller allocates it.
	''' </summary>
	Public dms() As Integer
	Public prot As Integer
	Public hidden As Boolean
	Public EngineBit As EngineBit
	Public InRAM As Boolean
	Public IsRubberCube As Boolean
	Public IsRubberCubeWriteEnabled As Boolean
	Public BMeasureName As String
	Public BCubeName As String
	Public BLOBExtension As String
	Public Group As String
	Public StrLen As Integer
	Public tenMode As Short
	Public tenVariances As String
	Public tenRuledEidx As Integer

#End Region

End Class

<Serializable()> Public NotInheritable Class DDjXmlList

#Region "public members"

	Public Records As New List(Of RecordDDj)

#End Region

End Class

<Serializable()> Public NotInheritable Class RecordDDj

#Region "public members"

	Public tRec As Integer
	Public idx As Integer
	Public nam As String
	Public jarrNr As Integer
	Public HugeSize As Integer
	Public HugeMode As Integer ' clsDTB.h_Huge_Mode_0, clsDTB.h_Huge_Mode_I or clsDTB.h_Huge_Mode_II
	Public EngineBit As EngineBit
	Public ten As Boolean
	Public jarrsNr() As Integer

	''' <summary>
	''' ReDim takes an upper bound, so jarrsNr gets MAPSnr0 + 1 slots, indexed 0 through MAPSnr0.
	''' This is the only constructor, so every record needs an oDtbType to be built.
	''' </summary>
	Public Sub New(oDtb As COMMON_TYPES_D.oDtbType)
		ReDim jarrsNr(oDtb.MAPSnr0)
	End Sub

#End Region

End Class

<Serializable()> Public NotInheritable Class RulXmlList

#Region "public members"

	Public Groups As New List(Of DD_Group(Of Integer))
	Public Records As New List(Of RecordRul)

#End Region

End Class

<Serializable()> Public NotInheritable Class RecordRul

#Region "public members"

	Public Title As String
	Public RulIdx As Integer
	Public EntityIdx As Integer
	''' <summary>
	''' Unallocated until assigned; a new record has no rule elements.
	''' </summary>
	Public RulElement() As RulElementType
	Public IsUserCreated As Boolean

#End Region

End Class
