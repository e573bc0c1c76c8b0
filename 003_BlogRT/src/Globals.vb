Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports Blog.Localizer

''' <summary>
''' BlogRT's shared state and helpers. GetStringa, GetStringaLeft, CercaInMessaggio, IfNull and
''' TempoCiclo are 007's, inherited from its Globals.
''' </summary>
Public Class Globals
    Inherits BLogServiceRT.Globals

    Public Shared m_LinguaAttiva As String
    Public Shared m_PC As String = Environment.MachineName
    Public Shared cts As New CancellationTokenSource()
    Public Shared m_AbilitaUsb As Boolean
    Public Shared m_AbilitaTracking As Boolean
    Public Shared IsTransfer As Boolean
    ''' <summary>Folder of the user profiles searched for TeamViewer's Connections.txt.</summary>
    Public Shared PathUtenti As String

    Private Shared ReadOnly LogLock As New Object
    Private Shared ReadOnly CR As New BLogServiceRT.ConfigManager(FileConfigurazione, True)

    Shared Sub New()
        m_LinguaAttiva = IfNull(CR.LeggiValoreConfig("Lingua"), "it")
        m_AbilitaUsb = IfNull(CR.LeggiValoreConfig("AbilitaUsb"), False)
        m_AbilitaTracking = IfNull(CR.LeggiValoreConfig("AbilitaTracking"), False)
        PathUtenti = IfNull(CR.LeggiValoreConfig("PathUtenti"), "C:\users\")
    End Sub

    ''' <summary>
    ''' Appends a timestamped line to logName.log beside the program.
    ''' </summary>
    Public Shared Sub ScriviTxt(ByVal Testo As String, ByVal NomeLog As String)
        Try
            SyncLock LogLock
                File.AppendAllText(Path.Combine(AppContext.BaseDirectory, NomeLog & ".log"), Date.Now.ToString & " - " & Testo & vbCrLf)
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs a WMI query on scope and hands each object to azione; the query ends after timeoutSecondi.
    ''' Errors of the query reach the caller; the count and time are logged to RegInfo.
    ''' </summary>
    Public Shared Sub EseguiWmiQuery(scope As System.Management.ManagementScope, query As System.Management.ObjectQuery, nome As String,
                                     azione As Action(Of System.Management.ManagementObject), timeoutSecondi As Integer)
        Dim tempo = Stopwatch.StartNew()
        Dim n As Integer = 0
        Dim opzioni As New System.Management.EnumerationOptions() With {.Timeout = TimeSpan.FromSeconds(timeoutSecondi), .ReturnImmediately = True}
        Using searcher As New System.Management.ManagementObjectSearcher(scope, query, opzioni)
            For Each mObj As System.Management.ManagementObject In searcher.Get()
                azione(mObj)
                n += 1
            Next
        End Using
        ScriviTxt("INFO| WMI " & nome & ": " & n & " in " & tempo.ElapsedMilliseconds & " ms", "RegInfo")
    End Sub

    ''' <summary>
    ''' Encryption of every XML field: AES-256-CBC with key and IV derived from the shared passphrase,
    ''' output as Base64 text. Equal input gives equal output, so the collector can also match values.
    ''' </summary>
    Public Class CryXml
        Private Shared ReadOnly Derivata As New Rfc2898DeriveBytes("BlogRT.CryXml", Encoding.UTF8.GetBytes("BlogRT-XmlSalt"), 1000)
        Private Shared ReadOnly Chiave As Byte() = Derivata.GetBytes(32)
        Private Shared ReadOnly IV As Byte() = Derivata.GetBytes(16)

        Public Shared Function EncryptData(ByVal testo As String) As String
            Using aes As Aes = Aes.Create()
                Using enc As ICryptoTransform = aes.CreateEncryptor(Chiave, IV)
                    Dim dati As Byte() = Encoding.UTF8.GetBytes(If(testo, String.Empty))
                    Return Convert.ToBase64String(enc.TransformFinalBlock(dati, 0, dati.Length))
                End Using
            End Using
        End Function
    End Class

    ''' <summary>
    ''' The value at index as text; "" when the index is missing or the value is Nothing.
    ''' </summary>
    Public Shared Function GetPropertySafe(props As IList(Of EventProperty), index As Integer, idEvento As String) As String
        Try
            If props Is Nothing OrElse index < 0 OrElse index >= props.Count Then Return ""
            Return IfNull(props(index).Value, "")
        Catch ex As Exception
            ScriviTxt("ERR| GetPropertySafe " & idEvento & "(" & index & "): " & ex.Message, "RegSecurity")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The events BlogRT keeps; IsLoginEvent is membership in this list. Their names are 002's "log.ID".
    ''' </summary>
    Private Shared ReadOnly EventiTenuti As New HashSet(Of String) From {
        "4624", "4625", "4634", "4647", "4648", "4719", "4720", "4722", "4723", "4724", "4725", "4726", "4738", "4740",
        "4767", "4778", "4779", "4800", "4801", "4776", "1102", "4688", "4689", "4663", "4656", "4670", "4659", "6416",
        "41", "1074", "6005", "6006", "6008", "19", "20", "1001", "1000", "1002", "11707", "11724"}

    Public Shared Function IsLoginEvent(ByVal idEvento As String) As Boolean
        Return idEvento IsNot Nothing AndAlso EventiTenuti.Contains(idEvento)
    End Function

    ''' <summary>
    ''' The name of an event id in the configured language: the translation "log.ID".
    ''' </summary>
    Public Shared Function GetEventDescription(ByVal idEvento As String) As String
        Dim chiave As String = "log." & idEvento
        Return Traduzioni.Traduci(chiave, m_LinguaAttiva)
    End Function

    Public Shared Function GetEventDescription(ByVal record As EventRecord) As String
        Return GetEventDescription(CStr(record.Id))
    End Function

    Private Shared ReadOnly CategorieTask As New Dictionary(Of String, String) From {
        {"12544", "Logon"}, {"12545", "Logoff"}, {"12546", "Account Lockout"}, {"12548", "Special Logon"},
        {"12551", "Other Logon/Logoff Events"}, {"12800", "File System"}, {"12812", "Handle Manipulation"},
        {"13312", "Process Creation"}, {"13313", "Process Termination"}, {"13568", "Audit Policy Change"},
        {"13824", "User Account Management"}, {"14336", "Credential Validation"}, {"104", "Log clear"},
        {"12804", "Removable Storage"}, {"13316", "Plug and Play Events"}}

    ''' <summary>
    ''' Category of a task number; the level text when the task has none.
    ''' </summary>
    Public Shared Function OttieniCategoriaAttivita(ByVal task As String, ByVal livello As String) As String
        Dim nome As String = Nothing
        If task IsNot Nothing AndAlso CategorieTask.TryGetValue(task, nome) Then Return nome
        Return livello
    End Function

    ''' <summary>
    ''' Category of a record: its task display name, else the name of its task number, else "".
    ''' </summary>
    Public Shared Function OttieniCategoriaAttivita(ByVal record As EventLogRecord) As String
        If Not String.IsNullOrEmpty(record.TaskDisplayName) Then Return record.TaskDisplayName
        Return OttieniCategoriaAttivita(IfNull(record.Task, ""), "")
    End Function

    Private Shared ReadOnly Bugcheck As New Dictionary(Of Integer, String) From {
        {&HA, "IRQL_NOT_LESS_OR_EQUAL"}, {&H1A, "MEMORY_MANAGEMENT"}, {&H1E, "KMODE_EXCEPTION_NOT_HANDLED"},
        {&H3B, "SYSTEM_SERVICE_EXCEPTION"}, {&H50, "PAGE_FAULT_IN_NONPAGED_AREA"}, {&H7E, "SYSTEM_THREAD_EXCEPTION_NOT_HANDLED"},
        {&H7F, "UNEXPECTED_KERNEL_MODE_TRAP"}, {&H9F, "DRIVER_POWER_STATE_FAILURE"}, {&HD1, "DRIVER_IRQL_NOT_LESS_OR_EQUAL"},
        {&HEF, "CRITICAL_PROCESS_DIED"}, {&H124, "WHEA_UNCORRECTABLE_ERROR"}, {&H133, "DPC_WATCHDOG_VIOLATION"},
        {&H139, "KERNEL_SECURITY_CHECK_FAILURE"}, {&H154, "UNEXPECTED_STORE_EXCEPTION"}, {&H7B, "INACCESSIBLE_BOOT_DEVICE"}}

    ''' <summary>
    ''' Name of the bug check whose code starts the text ("0x0000001a (...)" gives MEMORY_MANAGEMENT).
    ''' </summary>
    Public Shared Function InterpretaBugcheck(ByVal codice As String) As String
        Dim m = RegularExpressions.Regex.Match(If(codice, ""), "^\s*(?:0x)?([0-9a-fA-F]+)")
        If Not m.Success Then Return "Bugcheck " & IfNull(codice, "N/D")
        Dim valore As Long = Convert.ToInt64(m.Groups(1).Value, 16)
        Dim nome As String = Nothing
        If valore <= Integer.MaxValue AndAlso Bugcheck.TryGetValue(CInt(valore), nome) Then Return nome & " (0x" & valore.ToString("X") & ")"
        Return "Bugcheck 0x" & valore.ToString("X")
    End Function

    ''' <summary>
    ''' Month number ("03") of a month name's first three letters, English or Italian; other text is
    ''' returned as it is.
    ''' </summary>
    Public Shared Function ConvertiMese(ByVal mese As String) As String
        Dim nomi As String() = {"jan|gen", "feb", "mar", "apr", "may|mag", "jun|giu", "jul|lug", "aug|ago", "sep|set", "oct|ott", "nov", "dec|dic"}
        Dim chiave As String = Left(IfNull(mese, "").Trim().ToLower(), 3)
        For i As Integer = 0 To 11
            If chiave <> "" AndAlso nomi(i).Split("|"c).Contains(chiave) Then Return (i + 1).ToString("00")
        Next
        Return mese
    End Function

    ''' <summary>
    ''' The remote-access logs: config.xml PathSplashTopClient, PathSplashTopServer, PathIperius, else
    ''' the tool's usual place. "" when it is not there. Paths use "\" as the code splits on it.
    ''' </summary>
    Public Shared Function VerificaPathSplashTopClient(ByVal m As String) As String
        Return VerificaPath("PathSplashTopClient", "C:\Program Files (x86)\Splashtop\Splashtop Remote\Client\log\client_log.txt", False)
    End Function

    Public Shared Function VerificaPathSplashTopServer(ByVal m As String) As String
        Return VerificaPath("PathSplashTopServer", "C:\Program Files (x86)\Splashtop\Splashtop Remote\Server\log\SRLog.txt", False)
    End Function

    Public Shared Function VerificaPathIperius(ByVal m As String) As String
        Return VerificaPath("PathIperius", "C:\ProgramData\IperiusRemote\Logs\", True)
    End Function

    Private Shared Function VerificaPath(chiave As String, predefinito As String, cartella As Boolean) As String
        Dim p As String = IfNull(CR.LeggiValoreConfig(chiave), predefinito).Replace("/", "\")
        If cartella Then
            If Not p.EndsWith("\") Then p &= "\"
            Return If(Directory.Exists(p), p, "")
        End If
        Return If(File.Exists(p), p, "")
    End Function

    ''' <summary>
    ''' File name of the first ".exe" path in the text, or "".
    ''' </summary>
    Public Shared Function EstraiNomeEseguibile(ByVal messaggio As String) As String
        Dim m = RegularExpressions.Regex.Match(If(messaggio, ""), "([^\\/:\s]+\.exe)\b", RegularExpressions.RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups(1).Value, "")
    End Function

    Private Shared ReadOnly EseguibiliSistema As String() = {"svchost.exe", "conhost.exe", "wmiprvse.exe", "taskhostw.exe",
        "backgroundtaskhost.exe", "runtimebroker.exe", "searchprotocolhost.exe", "searchfilterhost.exe", "dllhost.exe",
        "consent.exe", "wermgr.exe", "sppsvc.exe", "trustedinstaller.exe", "tiworker.exe", "msmpeng.exe", "smartscreen.exe",
        "audiodg.exe", "compattelrunner.exe", "mpcmdrun.exe", "wuauclt.exe"}

    ''' <summary>
    ''' False for a Windows background executable, else the decision passed in.
    ''' </summary>
    Public Shared Function CercaExeSistema(ByVal nomeProcesso As String, ByVal prendiLog As Boolean) As Boolean
        If EseguibiliSistema.Contains(IfNull(nomeProcesso, "").Trim().ToLower()) Then Return False
        Return prendiLog
    End Function

End Class
