Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports BoardUtilities

Namespace Global.BoardSharedStructures

    ''' <summary>
    ''' The engine's settings. Each property is read from the appSettings section of the host
    ''' program's .config file (key = property name); a missing or unreadable key keeps the default.
    ''' Save writes every property back into that section.
    ''' </summary>
    Public Class ServerSettings

        Private Shared ReadOnly _lock As New Object
        Private Shared _default As ServerSettings

        ''' <summary>The settings of this process, read on first use.</summary>
        Public Shared ReadOnly Property [Default] As ServerSettings
            Get
                SyncLock _lock
                    If _default Is Nothing Then
                        _default = New ServerSettings
                        _default.Load()
                    End If
                    Return _default
                End SyncLock
            End Get
        End Property

        ''' <summary>Folder that holds (or ends in) the Board folder; by default under the user's local application data.</summary>
        Public Property BoardPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData, Environment.SpecialFolderOption.Create), "BEng")
        Public Property BackupDirectory As String = String.Empty
        ''' <summary>Backups older than this many days are removed; 0 keeps them all.</summary>
        Public Property BackupExpirationDays As Integer = 0
        ''' <summary>First of the ports the engine listens on (the cluster service uses BasePort + 5).</summary>
        Public Property BasePort As Integer = 9700
        ''' <summary>Databases opened at start-up, separated by ';' in the .config file.</summary>
        Public Property DBToPreload As New List(Of String)
        ''' <summary>Databases the crawler and impact analysis skip, separated by ';'.</summary>
        Public Property AvoidIndexingDBs As String = Nothing
        Public Property AzureSAS As String = String.Empty
        Public Property EnableLoggingEncryption As Boolean = False
        Public Property LogEncryptionPassword As String = String.Empty
        Public Property IsSecurityFolderProfileEnabled As Boolean = False
        Public Property KeepAlive As Boolean = False
        Public Property ManagePassword As Boolean = True
        Public Property MDXMaxChunkSize As Integer = 100000
        ''' <summary>Most databases kept loaded at once.</summary>
        Public Property MaxDbInMemoryNr As Integer = 50
        Public Property MaxItemNrSaturationPct As Double = 0
        Public Property MaxItemNrYearsRange As Integer = 10
        ''' <summary>Row limit of a layout: 0 keeps the engine's own, below 0 removes it.</summary>
        Public Property MaxRowsUpperLimit As Integer = 0
        Public Property InMemory As Boolean = True
        Public Property MultiCore As Boolean = True
        Public Property MultiCoreOnLoadingCubes As Boolean = False
        Public Property SaveAtMidnight As Boolean = False
        Public Property SaveOnBoardIdle As Boolean = False
        Public Property SavingPolicy As SavingPolicyEnum = SavingPolicyEnum.Immediate
        ''' <summary>Booked changes after which the cubes are saved; at least 1.</summary>
        Public Property SavingPolicyChangesNR As Integer = 1
        ''' <summary>Passes of 250 ms a writer waits for a database lock.</summary>
        Public Property WriteTimeout As Integer = 40

        Private Shared Function SettingProperties() As IEnumerable(Of PropertyInfo)
            Return GetType(ServerSettings).GetProperties(BindingFlags.Public Or BindingFlags.Instance).Where(Function(p) p.CanRead AndAlso p.CanWrite)
        End Function

        ''' <summary>Reads every property present in appSettings.</summary>
        Private Sub Load()
            Dim values As Specialized.NameValueCollection
            Try
                values = ConfigurationManager.AppSettings
            Catch ex As ConfigurationErrorsException
                Return
            End Try
            If values Is Nothing Then Return
            For Each p In SettingProperties()
                Dim text As String = values(p.Name)
                If text Is Nothing Then Continue For
                Try
                    p.SetValue(Me, FromText(text, p.PropertyType))
                Catch ex As Exception
                    Trace.TraceWarning("Setting {0}: '{1}' is not valid, the default is kept ({2})", p.Name, text, ex.Message)
                End Try
            Next
            If SavingPolicyChangesNR < 1 Then SavingPolicyChangesNR = 1
            If MaxDbInMemoryNr < 1 Then MaxDbInMemoryNr = 1
        End Sub

        Private Shared Function FromText(ByVal text As String, ByVal type As Type) As Object
            text = text.Trim
            If type Is GetType(String) Then Return text
            If type Is GetType(List(Of String)) Then
                Return text.Split(";"c, ","c).Select(Function(s) s.Trim).Where(Function(s) s.Length > 0).ToList()
            End If
            If type.IsEnum Then Return [Enum].Parse(type, text, True)
            Return Convert.ChangeType(text, type, System.Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Function ToText(ByVal value As Object) As String
            If value Is Nothing Then Return String.Empty
            If TypeOf value Is List(Of String) Then Return String.Join(";", DirectCast(value, List(Of String)))
            Return Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Writes every setting into the appSettings of the host program's .config file. With
        ''' Synchronous False the file is written on the thread pool and the call returns at once.
        ''' </summary>
        Public Sub Save(ByVal Synchronous As Boolean)
            Dim pairs = SettingProperties().Select(Function(p) New KeyValuePair(Of String, String)(p.Name, ToText(p.GetValue(Me)))).ToList()
            If Synchronous Then
                WriteConfig(pairs)
            Else
                Task.Run(Sub()
                             Try
                                 WriteConfig(pairs)
                             Catch ex As Exception
                                 Trace.TraceError("Settings not saved: " & ex.Message)
                             End Try
                         End Sub)
            End If
        End Sub

        Private Shared Sub WriteConfig(ByVal pairs As List(Of KeyValuePair(Of String, String)))
            SyncLock _lock
                Dim config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
                Dim section = config.AppSettings.Settings
                For Each pair In pairs
                    If section(pair.Key) Is Nothing Then
                        section.Add(pair.Key, pair.Value)
                    Else
                        section(pair.Key).Value = pair.Value
                    End If
                Next
                config.Save(ConfigurationSaveMode.Modified)
                ConfigurationManager.RefreshSection("appSettings")
            End SyncLock
        End Sub

        ''' <summary>The Board folder under BoardPath (BoardPath itself when it already ends in Board).</summary>
        Friend Function BoardFolder() As String
            Dim root As String = BoardPath
            If String.IsNullOrEmpty(root) Then root = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "BEng")
            root = root.TrimEnd("\"c, "/"c)
            If Path.GetFileName(root.Replace("\"c, Path.DirectorySeparatorChar)).Equals("Board", StringComparison.OrdinalIgnoreCase) Then Return root
            Return Path.Combine(root, "Board")
        End Function

    End Class

End Namespace
