Imports System.IO
Imports System.Threading
Imports System.Diagnostics.Eventing.Reader

''' <summary>
''' The start of BlogRT: sets up the shared state, reads the Security log from DataRiferimento,
''' starts one thread per event-log watcher and one for the inventory, starts the update check, and reads
''' the remote-access logs every TempoCiclo minutes
''' until stopped (Ctrl+C, cancellation, or an error that clears m_run).
''' </summary>
Partial Public Class Main

    ''' <summary>Buffered Security events are written once none has arrived for this long.</summary>
    Private Const AttesaFlushMs As Integer = 2000
    Private Shared Aggiornamento As UpdateManager

    Shared Sub New()
        ' PowerShell ContextInfo labels (English and Italian) and the field each one fills.
        ContextKeyMap = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Host Name", "HostName"}, {"Nome host", "HostName"}, {"User", "User"}, {"Utente", "User"},
            {"Connected User", "ConnectedUser"}, {"Utente connesso", "ConnectedUser"},
            {"Command Type", "CommandType"}, {"Tipo comando", "CommandType"},
            {"Command Name", "CommandName"}, {"Nome comando", "CommandName"},
            {"Sequence Number", "SequenceNumber"}, {"Numero di sequenza", "SequenceNumber"},
            {"Host Version", "HostVersion"}, {"Host ID", "HostId"}, {"Host Application", "HostApplication"},
            {"Engine Version", "EngineVersion"}, {"Runspace ID", "RunspaceId"}, {"Pipeline ID", "PipelineId"},
            {"Script Name", "ScriptName"}, {"Command Path", "CommandPath"}, {"Shell ID", "ShellId"}}
        ContextRegex = BuildContextRegex()
    End Sub

    Public Shared Sub Main()
        AddHandler Console.CancelKeyPress, Sub(s, e)
                                               e.Cancel = True
                                               cts.Cancel()
                                           End Sub
        Dim lettori As List(Of Thread) = Avvia()
        Do
            PrendiSplashTopClient()
            PrendiSplashTopServer()
            PrendiIperius()
            PrendiTeamViewerServer()
            Dim prossimo As Date = Now.AddMinutes(Math.Max(1, TempoCiclo))
            While m_run AndAlso Now < prossimo
                If cts.Token.WaitHandle.WaitOne(500) Then m_run = False
            End While
        Loop While m_run
        ' The watcher threads see m_run cleared; LogSecurity writes what is still buffered.
        For Each t As Thread In lettori
            t.Join(5000)
        Next
        ScriviTxt("INFO| Stop BlogRT", "Reg")
    End Sub

    Private Shared Function Avvia() As List(Of Thread)
        m_run = True
        bufferEventi = New List(Of LogEventData)
        bufferLock = New Object
        EventTimer = New Timers.Timer(AttesaFlushMs) With {.AutoReset = False}
        AddHandler EventTimer.Elapsed, AddressOf OnEventBatchTimeout
        cartelleList = LeggiElenco("files.ini")
        processiList = LeggiElenco("processi.ini").Select(Function(x) x.ToLower()).ToList()
        MacchinaSelezionata = Environment.MachineName
        DataRiferimento = IfNull(New BLogServiceRT.ConfigManager(FileConfigurazione, True).LeggiValoreConfig("DataRiferimento"), Date.Today.ToString())
        Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\tmp\")
        Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\out\")
        ScriviTxt("INFO| Start BlogRT " & Application.ProductVersion & " - " & m_PC, "Reg")

        ' Catch-up of the Security log since DataRiferimento, then the live watchers.
        PrendiMacchina()
        Dim lettori As New List(Of Thread)
        For Each lavoro As ThreadStart In New ThreadStart() {AddressOf LogSecurity, AddressOf LogSystem, AddressOf LogApplication,
                                                             AddressOf LogPrint_Watcher, AddressOf LogPowerShell_Watcher, AddressOf LogDefenderLocal_Watcher}
            Dim t As New Thread(lavoro) With {.IsBackground = True}
            t.Start()
            lettori.Add(t)
        Next
        ' Inventory once at start, beside the watchers: a cancellation during it clears m_run.
        Dim inventario As New Thread(Sub()
                                         PrendiVersioneClient()
                                         PrendiInfoMacchina()
                                         PrendiUpdates(m_PC)
                                         PrendiProgrammi(m_PC)
                                         PrendiHardware(m_PC)
                                     End Sub) With {.IsBackground = True}
        inventario.Start()
        lettori.Add(inventario)
        ' Self-update through 001: the check runs in the background, its outcome goes to RegLannoRex.
        Try
            Aggiornamento = New UpdateManager()
            Aggiornamento.CheckForUpdates()
        Catch ex As Exception
            ScriviTxt("ERR| UpdateManager: " & ex.Message, "RegLannoRex")
        End Try
        Return lettori
    End Function

    ''' <summary>
    ''' The non-empty lines of a list file beside the program (files.ini: folders of interest;
    ''' processi.ini: executables to leave out). No file gives an empty list.
    ''' </summary>
    Private Shared Function LeggiElenco(nomeFile As String) As List(Of String)
        Dim percorso As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, nomeFile)
        If Not File.Exists(percorso) Then Return New List(Of String)
        Return File.ReadAllLines(percorso).Select(Function(x) x.Trim()).Where(Function(x) x <> "").ToList()
    End Function

    ''' <summary>Restarts the pause after which the buffered events are flushed.</summary>
    Private Shared Sub ResetFlushTimer()
        EventTimer.Stop()
        EventTimer.Start()
    End Sub

    ''' <summary>
    ''' Application log: the events of the kept table (application errors and hangs, installs and
    ''' removals) are written one per RT--A file and moved to out.
    ''' </summary>
    Private Shared Sub ApplicationLog_OnEventRecordWritten(sender As Object, e As EventRecordWrittenEventArgs)
        If e.EventRecord Is Nothing Then Return
        Try
            Using record As EventRecord = e.EventRecord
                Dim eventId As String = CStr(record.Id)
                If Not IsLoginEvent(eventId) Then Return
                Dim ltype As String = If(record.LevelDisplayName, "N/D")
                Dim timeCreated As DateTime = If(record.TimeCreated, DateTime.MinValue)
                Dim tmpPath As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
                Dim outPath As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
                If Not Directory.Exists(tmpPath) Then Directory.CreateDirectory(tmpPath)
                If Not Directory.Exists(outPath) Then Directory.CreateDirectory(outPath)
                Dim fileName As String = CreaNomeFile(My.Computer.Name, "RT--", "A")

                ScriviXml(eventId, OttieniCategoriaAttivita(IfNull(record.Task, ""), ltype), ltype, If(record.ProviderName, "N/D"),
                          If(record.MachineName, m_PC), LogEventData.GetUserLogFromEvent(record), timeCreated, TryGetDescription(record),
                          GetEventDescription(eventId), 1, 0, "", "", timeCreated.Millisecond.ToString, "", -1, tmpPath & fileName)

                If File.Exists(tmpPath & fileName) Then
                    If File.Exists(outPath & fileName) Then
                        File.Copy(tmpPath & fileName, outPath & fileName, overwrite:=True)
                        DeleteFileWithRetry(tmpPath & fileName, 3, 500)
                    Else
                        File.Move(tmpPath & fileName, outPath & fileName)
                    End If
                End If
            End Using
        Catch ex As Exception
            ScriviTxt("ERR| ApplicationLog_OnEventRecordWritten: " & ex.Message, "RegApplication")
        End Try
    End Sub

    ''' <summary>
    ''' Starts a new, empty Defender file (an existing one is replaced), with the same root as
    ''' IniziaXml.
    ''' </summary>
    Private Shared Sub IniziaXmlDefender(filename As String)
        IniziaXml(filename)
    End Sub

    ''' <summary>
    ''' Appends one encrypted LogItem for a Defender event, with the same IOException retry as
    ''' VaieCripta. Other errors are logged to RegDefender.
    ''' </summary>
    Private Shared Sub VaieCriptaDefender(filename As String, xID As String, xNome As String, xMsg As String, xData As DateTime, xPC As String,
                                          xRecord As String, xUtente As String, xOrigine As String, xMinaccia As String, xPercorso As String,
                                          xGravita As String, xCategoria As String, xFirme As String, xMotore As String, xProcesso As String,
                                          xErrore As String)
        Dim retryCount As Integer = 3
        Dim delay As Integer = 1000
        Dim currentRetry As Integer = 0
        Do
            Try
                If System.IO.File.Exists(filename) = False Then
                    IniziaXmlDefender(filename)
                End If
                Dim xmldoc As New Xml.XmlDocument
                xmldoc.Load(filename)
                Dim XMLNameSpace As String = xmldoc.DocumentElement.NamespaceURI
                Dim newnode As Xml.XmlElement = xmldoc.CreateElement("LogItem", XMLNameSpace)
                Dim campi As String(,) = {
                    {"IDEvent", xID}, {"Name", xNome}, {"Message", xMsg}, {"Date", Format(xData, "yyyy-MM-dd HH:mm:ss").Replace(".", ":")},
                    {"Host", xPC}, {"RecordId", xRecord}, {"User", xUtente}, {"Source", xOrigine}, {"ThreatName", xMinaccia},
                    {"Path", xPercorso}, {"Severity", xGravita}, {"Category", xCategoria}, {"SignatureVersion", xFirme},
                    {"EngineVersion", xMotore}, {"ProcessName", xProcesso}, {"ErrorDescription", xErrore},
                    {"Month", xData.Month}, {"Year", xData.Year}, {"Week", CInt(xData.DayOfYear / 7) + 1}, {"Day", xData.Day}}
                For i As Integer = 0 To campi.GetLength(0) - 1
                    Dim campo As Xml.XmlElement = xmldoc.CreateElement(campi(i, 0), XMLNameSpace)
                    campo.InnerText = CryXml.EncryptData(IfNull(campi(i, 1), ""))
                    newnode.AppendChild(campo)
                Next
                xmldoc.DocumentElement.AppendChild(newnode)
                xmldoc.PreserveWhitespace = True
                Using xmltext As New Xml.XmlTextWriter(filename, System.Text.Encoding.Unicode)
                    xmldoc.WriteTo(xmltext)
                End Using
            Catch ioEx As System.IO.IOException When currentRetry < retryCount - 1
                currentRetry += 1
                Threading.Thread.Sleep(delay)
                Continue Do
            Catch ex As Exception
                ScriviTxt("ERR| VaieCriptaDefender: " & ex.Message, "RegDefender")
            End Try
            Exit Do
        Loop While currentRetry < retryCount
    End Sub

End Class
