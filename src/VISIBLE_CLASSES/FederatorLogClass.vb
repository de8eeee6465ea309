' Records the settings, warnings, elapsed time and jobs of a federator run and writes them to an
' XML log file; Close must be called before SaveLog so that Elapsed is filled.
Namespace VISIBLE_CLASSES


    <Serializable()> Public NotInheritable Class FederatorLogClass

#Region "Fields and Variables"

        Public DbName As String
        Public CubeName As String
        Public ODBOsource As String
        Public Elapsed As String
        Public EntitiesMembersMerge As Boolean
        Public EntitiesDefsMerge As Boolean
        Public CubesDefsMerge As Boolean
        Public RollUpHierarchies As Boolean
        Public JoinHierarchies As Boolean
        Public UseMembersCount As Boolean
        Public CubeDimensions As New List(Of String)
        Public Warnings As String = ""

        ''' <summary>
        ''' Not written to XML; the run time reaches the file only as the Elapsed text.
        ''' </summary>
        <Xml.Serialization.XmlIgnore> Public TimeIni As DateTime
        <Xml.Serialization.XmlIgnore> Public TimeEnd As DateTime

        Public Jobs As New List(Of FederatorJobClass)

#End Region

#Region "Procedures"

        Sub New()
            TimeIni = Now
        End Sub

        Sub Close()
            TimeEnd = Now
            Dim ts As TimeSpan = TimeEnd - TimeIni
            ' Hours are not wrapped at 24: 26 h 5 min 3 s gives "26:05:03".
            Elapsed = Math.Floor(ts.TotalHours).ToString & ":" & ts.Minutes.ToString("00") & ":" & ts.Seconds.ToString("00")
        End Sub

        Sub SaveLog(ByVal oDtb As COMMON_TYPES_D.oDtbType)
            Dim fs As System.IO.FileStream
            ' One file per save under pathBASE\Dataset\Log, named with the trimmed database name
            ' and a timestamp to the second; any file with that name is removed first.
            Dim pathFilename As String = BEng_DB.pathBASE & "\Dataset\Log\" & "HBMP_" & Trim(oDtb.DbNam) & "_Federator_" & Format(Now, "yyyyMMddHHmmss") & ".xml"
            Dim xs As New Xml.Serialization.XmlSerializer(GetType(FederatorLogClass))
            Z_Users.FileKill(pathFilename)
            fs = New System.IO.FileStream(pathFilename, IO.FileMode.Create)
            xs.Serialize(fs, Me)
            fs.Close()
        End Sub

#End Region


    End Class

End Namespace
