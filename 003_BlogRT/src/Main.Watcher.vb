Imports System.Threading
Imports BlogEvents
Imports Blog.Localizer
Imports System.Diagnostics
Imports System.Diagnostics.Eventing.Reader
Imports System.IO
Imports System.Text.RegularExpressions

Partial Public Class Main

    ' Flag di controllo chiusura Blog
    Private Shared watcherSecurity As EventLogWatcher
    ''' <summary>
    ''' A non-Nothing value is what stops the System, Print, PowerShell and Defender loops from
    ''' creating a second watcher. Each field is set back to Nothing only in the Finally block of
    ''' the method that created it.
    ''' </summary>
    Private Shared watcherSystem As EventLogWatcher
    Private Shared watcherPrint As EventLogWatcher     ' stampe
    Private Shared watcherPowerShell As EventLogWatcher
    Private Shared watcherDefender As EventLogWatcher

    ' Proprietà timer
    Private Shared WithEvents EventTimer As Timers.Timer
    ' === opzionale: buffer e flush ===
    Private Shared bufferEventi As List(Of LogEventData)
    ''' <summary>
    ''' Lock object for bufferEventi. LogSecurity takes it before checking the count and calling
    ''' FlushBuffer, so the check and the flush happen as one step.
    ''' </summary>
    Private Shared bufferLock As Object

    ''' <summary>
    ''' Supervising loop for the Security log, and the only one here that rebuilds its watcher.
    ''' Every 500 ms it checks whether the watcher is missing or disabled and, if so, creates a
    ''' fresh one. Any other exception is logged; the watcher is then torn down and the loop waits 2
    ''' s, after which the next pass recreates it. The Finally block runs on every exit path,
    ''' including ThreadAbortException.
    ''' </summary>
    Private Shared Sub LogSecurity()
        Try
            'Log security .
#Region "SECURITY LOG "
            ' m_run is read once per pass, so after it turns False the loop ends within about one
            ' sleep interval (500 ms, or 2 s after an error).
            While m_run
                Try
                    ' Riassegna se non esiste o è disabilitato
                    If watcherSecurity Is Nothing OrElse watcherSecurity.Enabled = False Then
                        ' Se esiste e non è abilitato, dispose
                        If watcherSecurity IsNot Nothing Then
                            ' The handler is detached before Dispose, so the discarded instance
                            ' can no longer call SecurityLog_OnEventRecordWritten. The empty Catch
                            ' keeps a failing Dispose from stopping the re-creation below.
                            Try
                                RemoveHandler watcherSecurity.EventRecordWritten, AddressOf SecurityLog_OnEventRecordWritten
                                watcherSecurity.Dispose()
                            Catch
                            End Try
                            ' Clearing the field even if Dispose threw guarantees the next block
                            ' builds a new watcher instead of reusing a broken one.
                            watcherSecurity = Nothing
                        End If

                        ' Ricrea da zero
                        Dim querySecurity As New EventLogQuery("Security", PathType.LogName)
                        watcherSecurity = New EventLogWatcher(querySecurity)
                        AddHandler watcherSecurity.EventRecordWritten, AddressOf SecurityLog_OnEventRecordWritten
                        ' The handler is attached before Enabled is set to True, so no record
                        ' delivered at start-up arrives without a subscriber.
                        watcherSecurity.Enabled = True
                        ScriviTxt("INFO| Start Security EventLogWatcher", "RegSecurity")
                    End If
                    Thread.Sleep(500)
                Catch e As ThreadAbortException
                    ' Returning here still runs the outer Finally, so cleanup, flush and timer
                    ' stop happen on abort as well.
                    Return
                Catch ex As Exception
                    ' Example: if opening the Security log throws, the message is logged with a
                    ' "retry watcher" note. The watcher is discarded, and after a 2 s pause the
                    ' next iteration finds it Nothing and tries again.
                    ScriviTxt("ERR| LogSecurity: " & ex.Message & " - retry watcher", "RegSecurity")

                    ' Pulizia e reset dopo errore
                    Try
                        If watcherSecurity IsNot Nothing Then
                            RemoveHandler watcherSecurity.EventRecordWritten, AddressOf SecurityLog_OnEventRecordWritten
                            watcherSecurity.Enabled = False
                            watcherSecurity.Dispose()
                            watcherSecurity = Nothing
                        End If
                    Catch
                    End Try

                    ' Attesa before retry
                    If m_run Then Thread.Sleep(2000)
                End Try
              End While
#End Region
        Finally
            Try
                ' Final teardown mirrors the error path, so the watcher is left Nothing whichever
                ' way the loop ended.
                If watcherSecurity IsNot Nothing Then
                    RemoveHandler watcherSecurity.EventRecordWritten, AddressOf SecurityLog_OnEventRecordWritten
                    watcherSecurity.Enabled = False
                    watcherSecurity.Dispose()
                    watcherSecurity = Nothing
                End If
            Catch
            End Try

            ' Flush finale buffer
            Try
                ' FlushBuffer is called only when at least one buffered event exists. A failure
                ' here is logged and does not prevent the timer from being stopped.
                SyncLock bufferLock
                    If bufferEventi.Count > 0 Then
                        FlushBuffer()
                    End If
                End SyncLock
            Catch ex As Exception
                ScriviTxt("ERR| Flush finale LogSecurity: " & ex.Message, "RegSecurity")
            End Try

            ' EventTimer is stopped last, after the flush, so its lifetime is tied to this loop
            ' and not to the other watchers.
            EventTimer.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Creates the System watcher once and then just keeps the thread alive. Unlike LogSecurity, it
    ''' does not recreate the watcher if it becomes disabled.
    ''' </summary>
    Private Shared Sub LogSystem()
        ' Log System .
#Region "SYSTEM LOG "
        Try
            ' Crea il watcher solo la prima volta
            If watcherSystem Is Nothing Then
                Dim querySystem As New EventLogQuery("System", PathType.LogName)
                watcherSystem = New EventLogWatcher(querySystem)
                AddHandler watcherSystem.EventRecordWritten, AddressOf SystemLog_OnEventRecordWritten
                watcherSystem.Enabled = True
                ScriviTxt("INFO| Start System EventLogWatcher", "RegSystem")
            End If
            ' Mantieni viva ma attiva il thread senza aggiungere nuovi watcher
            While m_run
                Thread.Sleep(500)
            End While
        Catch e As ThreadAbortException
        Catch ex As Exception
            ' An error here clears the shared m_run flag, which ends every other loop in this file
            ' that polls it, not just this one.
            m_run = False
            ScriviTxt("ERR| LogSystem: " & ex.Message, "RegSystem")
        Finally
            Try
                If watcherSystem IsNot Nothing Then
                    RemoveHandler watcherSystem.EventRecordWritten, AddressOf SystemLog_OnEventRecordWritten
                    watcherSystem.Enabled = False
                    watcherSystem.Dispose()
                    watcherSystem = Nothing
                End If
            Catch
            End Try
        End Try
#End Region
    End Sub

    ''' <summary>
    ''' Same one-shot pattern as LogSystem for the PrintService operational log. An error is only
    ''' logged and leaves m_run untouched, so only this thread ends.
    ''' </summary>
    Private Shared Sub LogPrint_Watcher()
        Try
            ' Crea il watcher solo la prima volta
            If watcherPrint Is Nothing Then
                Dim queryPrint As New EventLogQuery("Microsoft-Windows-PrintService/Operational", PathType.LogName)
                watcherPrint = New EventLogWatcher(queryPrint)
                AddHandler watcherPrint.EventRecordWritten, AddressOf PrintLog_OnEventRecordWritten
                watcherPrint.Enabled = True
                ScriviTxt("INFO| Start PrintService EventLogWatcher", "RegPrint")
            End If
            ' Mantieni viva ma attiva il thread senza aggiungere nuovi watcher
            While m_run
                Thread.Sleep(500)
            End While
        Catch e As ThreadAbortException
        Catch ex As Exception
            ScriviTxt("ERR| on LogPrint_Watcher: " & ex.Message, "RegPrint")
        Finally
            Try
                If watcherPrint IsNot Nothing Then
                    RemoveHandler watcherPrint.EventRecordWritten, AddressOf PrintLog_OnEventRecordWritten
                    watcherPrint.Enabled = False
                    watcherPrint.Dispose()
                    watcherPrint = Nothing
                End If
            Catch
            End Try
        End Try
    End Sub


    ' Monitor powershell.
#Region "POWERSHELL "

    ' Funzione per Monitorare tutti gli accessi a MS Powershell prompt.
    Private Shared Sub LogPowerShell_Watcher()
        ' Subscribes to the PowerShell operational log with the one-shot pattern. Events other
        ' than 4103 and 4104 are dropped by the handler, not by the query.
        Try
            ' Crea il watcher solo la prima volta
            If watcherPowerShell Is Nothing Then
                Dim queryPowerShell As New EventLogQuery("Microsoft-Windows-PowerShell/Operational", PathType.LogName)
                watcherPowerShell = New EventLogWatcher(queryPowerShell)
                AddHandler watcherPowerShell.EventRecordWritten, AddressOf PowerShellLog_OnEventRecordWritten
                watcherPowerShell.Enabled = True
                ScriviTxt("INFO| Start LogPowerShell_Watcher EventLogWatcher", "RegPS")
            End If
            While m_run
                Thread.Sleep(500)
            End While
        Catch e As ThreadAbortException
        Catch ex As Exception
            ScriviTxt("ERR| On LogPowerShell_Watcher: " & ex.Message, "RegPS")
        Finally
            Try
                If watcherPowerShell IsNot Nothing Then
                    RemoveHandler watcherPowerShell.EventRecordWritten, AddressOf PowerShellLog_OnEventRecordWritten
                    watcherPowerShell.Enabled = False
                    watcherPowerShell.Dispose()
                    watcherPowerShell = Nothing
                End If
            Catch
            End Try
        End Try
    End Sub

#End Region


    ''' <summary>
    ''' Creation is done under SyncLock on the Main type, so if this method runs on more than one
    ''' thread only one Defender watcher is built. The wait loop sits outside the lock so it does
    ''' not block other code locking on the same type.
    ''' </summary>
    Private Shared Sub LogDefenderLocal_Watcher()
        Try
            SyncLock GetType(Main)
                ' Crea il watcher solo la prima volta
                If watcherDefender Is Nothing Then
                    Dim queryDefender As New EventLogQuery("Microsoft-Windows-Windows Defender/Operational", PathType.LogName)
                    watcherDefender = New EventLogWatcher(queryDefender)
                    AddHandler watcherDefender.EventRecordWritten, AddressOf Defender_OnEventRecordWritten
                    watcherDefender.Enabled = True
                    ScriviTxt("INFO| Start Defender con EventLogWatcher", "RegDef")
                End If
            End SyncLock
            ' Adesso dopo il sync.lock si aspetta il comando exit per terminare
            While m_run
                Thread.Sleep(500)
            End While
        Catch e As ThreadAbortException
        Catch ex As Exception
            ScriviTxt("ERR| On LogDefenderLocal_Watcher: " & ex.Message, "RegDef")
        Finally
            Try
                If watcherDefender IsNot Nothing Then
                    RemoveHandler watcherDefender.EventRecordWritten, AddressOf Defender_OnEventRecordWritten
                    watcherDefender.Enabled = False
                    watcherDefender.Dispose()
                    watcherDefender = Nothing
                End If
            Catch
            End Try
        End Try
    End Sub


#Region "VERIFCHE TUTTI I PRINT"

    ''' <summary>
    ''' Handles PrintService records. The field positions read from record.Properties depend on the
    ''' event ID. A file is then written through ScriviPrt into tmp and moved into out.
    ''' </summary>
    Private Shared Sub PrintLog_OnEventRecordWritten(sender As Object, e As EventRecordWrittenEventArgs)
        Try
            ' The record is taken inside a Using block, so the handler owns it and disposes it
            ' once the file has been produced.
            If e.EventRecord Is Nothing Then Return

            Using record As EventRecord = e.EventRecord
                ' === Variabili di supporto ===
                Dim idEvento As String = record.Id.ToString()
                Dim user As String = String.Empty
                Dim hostname As String = String.Empty
                Dim CodeProvider As String = String.Empty
                Dim EventInfo As String = String.Empty
                Dim EventType As Integer = 1    ' LogPrintFinegrazione esito stampa
                Dim EsitoStampa As Integer = 0
                Dim ChiaveEsito As String = String.Empty
                Dim Code As Byte = 0 ' Esito--> Sucess


                ' There is no Case Else, so an ID other than 307, 310 or 305 still produces a
                ' file, with user, host and the other fields left at their empty or zero defaults.
                Select Case idEvento


                    Case "307" ' Stampa completata: utente, host, stampante, driver, pagine stampate, documento
                        ChiaveEsito = Traduzioni.Traduci("ideventi.307", m_LinguaAttiva)
                        ' Properties are read by position. A record with fewer properties throws
                        ' IndexOutOfRange, which lands in the outer Catch, and no file is written
                        ' for it.
                        EsitoStampa = IfNull(record.Properties(0).Value.ToString(), "")  ' Codice stampante
                        user = IfNull(record.Properties(2).Value.ToString(), "")                  ' utente
                        hostname = IfNull(record.Properties(1).Value.ToString(), "")                 ' hostname
                        EventInfo = IfNull(record.Properties(5).Value.ToString(), "")
                        EventType = IfNull(record.Properties(7).Value.ToString(), "")
                        CodeProvider = IfNull(record.Properties(4).Value.ToString(), "")
                    Case "310" '  Documento stampato: codice, host, utente, stampante
                        ChiaveEsito = Traduzioni.Traduci("ideventi.310", m_LinguaAttiva)
                        EsitoStampa = IfNull(record.Properties(0).Value.ToString(), "")  ' Codice stampante
                        user = IfNull(record.Properties(2).Value.ToString(), "")                  ' utente
                        hostname = IfNull(record.Properties(1).Value.ToString(), "")                 ' hostname
                        CodeProvider = IfNull(record.Properties(3).Value.ToString(), "")
                    Case "305"
                        ChiaveEsito = Traduzioni.Traduci("ideventi.305", m_LinguaAttiva)
                        user = ""
                        ' For 305 the fields go through GetPropertySafe, which receives the event
                        ' ID along with the index, instead of indexing Properties directly as the
                        ' other cases do.
                        hostname = GetPropertySafe(record.Properties, 1, idEvento)
                        EventInfo = GetPropertySafe(record.Properties, 3, idEvento)
                End Select

                ' === Creazione XML ===
                Dim thisPC As String = My.Computer.Name
                ' Files are built in tmp first and only moved to out once complete, so out should
                ' receive only finished files.
                Dim baseFolderPrint As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
                If Not Directory.Exists(baseFolderPrint) Then
                    Directory.CreateDirectory(baseFolderPrint)
                End If

                ' The "PRT--" prefix separates print files from the "PWS--", "DEF--", "RT--" and
                ' "TRK--" files. The same name is reused for the destination in out.
                Dim filePrint As String = CreaNomeFile(thisPC, "PRT--", "")
                Dim FullPath_file As String = baseFolderPrint & filePrint

                ' IniziaXml runs only for a new path; an existing tmp file of the same name is
                ' passed to ScriviPrt without being re-initialized.
                If Not File.Exists(FullPath_file) Then
                    IniziaXml(FullPath_file)
                End If

                ' record.TimeCreated.Value throws when the record has no timestamp. That exception
                ' is caught below and the file is then left in tmp.
                ScriviPrt(record.Id, record.TaskDisplayName, record.LevelDisplayName, hostname, m_PC, user, record.TimeCreated.Value, record.FormatDescription(), ChiaveEsito, Code, 0, "", CodeProvider, EsitoStampa, EventInfo, EventType, FullPath_file)

                ' === Copia nella cartella "ToCollector\out" ===
                Dim FullPath_fileCopy As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
                If Not Directory.Exists(FullPath_fileCopy) Then
                    Directory.CreateDirectory(FullPath_fileCopy)
                End If

                ' File.Move throws when the destination already exists, hence the branch. In that
                ' case the tmp file overwrites the out file via Copy and is then deleted.
                Dim destPath As String = FullPath_fileCopy & filePrint
                If File.Exists(destPath) Then
                    File.Copy(FullPath_file, destPath, overwrite:=True)
                    File.Delete(FullPath_file)
                Else
                    File.Move(FullPath_file, destPath)

                End If
            End Using

        Catch ex As Exception
            ScriviTxt("ERR| PrintLog_OnEventRecordWritten: " & ex.Message, "RegPrint")
        End Try
    End Sub

#End Region

#Region "POWERSHELL EVENTI"


    ''' <summary>
    ''' Handles PowerShell events 4103 and 4104 only. Values are pulled by named data fields
    ''' (GetDataValue) and from the ContextInfo text. The first 50 characters of the command or
    ''' script text go into the EventType field. The file uses the "PWS--" prefix and the same
    ''' tmp-to-out move as the print handler.
    ''' </summary>
    Private Shared Sub PowerShellLog_OnEventRecordWritten(sender As Object, e As EventRecordWrittenEventArgs)
        Try
            If e.EventRecord Is Nothing Then Return
            Using record As EventRecord = e.EventRecord
                ' === Variabili di supporto ===
                Dim idEvento As String = record.Id.ToString()
                Dim formatted As String = record.FormatDescription()
                Dim user As String = String.Empty
                Dim hostName As String = String.Empty
                Dim commandType As String = String.Empty
                Dim commandName As String = String.Empty
                Dim providerId As String = String.Empty
                Dim sequenceNumber As String = String.Empty
                Dim EventInfo As String = String.Empty
                Dim EventType As String = String.Empty
                Dim Code As Byte = 0 ' Esito--> Sucess

                ' For 4103 the host, user and command come from parsed ContextInfo entries, not
                ' from the formatted description.
                If idEvento = "4103" Then
                    ' SequenceNumber indica il numero della riga di comando eseguita nella console
                    ' Nella descrizione mette il comando eseguito
                    ' Per il "true description" non possiamo usare record.FormatDescription().
                    ' Per PowerShell bisogna parsare manualmente le proprietà ScriptBlockText, ContextInfo, UserData
                    ' 1. Recupera ContextInfo
                    Dim contextInfo As String = GetDataValue(record, "ContextInfo")

                    ' 2. Estrai informazioni principali da ContextInfo
                    Dim contextValues As Dictionary(Of String, String) = ParseContextInfo(contextInfo)
                    ' Each key missing from the parsed dictionary yields an empty string, so
                    ' absent ContextInfo entries never raise KeyNotFoundException.
                    hostName = If(contextValues.ContainsKey("HostName"), contextValues("HostName"), String.Empty)
                    user = If(contextValues.ContainsKey("User"), contextValues("User"), String.Empty)
                    commandType = If(contextValues.ContainsKey("CommandType"), contextValues("CommandType"), String.Empty)
                    commandName = If(contextValues.ContainsKey("CommandName"), contextValues("CommandName"), String.Empty)
                    sequenceNumber = If(contextValues.ContainsKey("SequenceNumber"), contextValues("SequenceNumber"), String.Empty)

                    ' 3. Ricava il comando eseguito dalla section CommandInvocation
                    If commandName = String.Empty AndAlso contextInfo IsNot Nothing Then
                        Dim invocationMatch = Regex.Match(contextInfo, "CommandInvocation\((.+?)\):", RegexOptions.Singleline)
                        If invocationMatch.Success Then
                            commandName = invocationMatch.Groups(1).Value
                        End If
                    End If

                    ' Nel descrive mette il comando eseguito--> mentre l'host va all'inizio 
                    EventInfo = "PowerShell: " & hostName
                    ' Left keeps at most 50 characters. A 12-character name passes through
                    ' unchanged, while a 200-character pipeline is cut to its first 50.
                    EventType = Left(commandName, 50)

                ElseIf idEvento = "4104" Then
                    ' Progressive n° di righe eseguite    ' ScriptBlock Text    ' ha come ID il GUID
                    ' modo per analizzare un file eseguito su MS prompt di comando

                    ' Recupera la section ContextInfo
                    Dim contextInfo As String = GetDataValue(record, "ContextInfo")

                    ' Recupera il testo dello script eseguito
                    Dim scriptBlockText As String = GetDataValue(record, "ScriptBlockText")

                    ' Recupera tutte le info visibili come event log: ID traccia, path e altri dati descrittivi
                    Dim scriptBlockId As String = GetDataValue(record, "ScriptBlockId")
                    ' Il "4104" scrive su piu righe e qui va messo quante righe vengono scritte
                    Dim messageNumber As String = GetDataValue(record, "MessageNumber")
                    ' For 4104, CommandPath is tried before Path through GetFirstDataValue, since
                    ' either name may carry the script location.
                    Dim messageTotal As String = GetDataValue(record, "MessageTotal")
                    Dim commandPath As String = GetFirstDataValue(record, {"CommandPath", "Path"})

                    ' Parsing struttura del file
                    Dim contextValues As Dictionary(Of String, String) = ParseContextInfo(contextInfo)
                    hostName = If(contextValues.ContainsKey("HostName"), contextValues("HostName"), String.Empty)
                    user = If(contextValues.ContainsKey("User"), contextValues("User"), String.Empty)

                    ' Nel descrive mette il comando eseguito--> mentre l'host va all'inizio 
                    EventInfo = "PowerShell: " & hostName
                    ' The If(…, String.Empty) guard keeps Left from receiving Nothing when a 4104
                    ' record has no ScriptBlockText.
                    EventType = Left(If(scriptBlockText, String.Empty), 50)
                Else
                    ' Any other PowerShell event ID exits before a file name is created, so no
                    ' empty file is left in tmp.
                    Return 'Exit Sub
                End If

                ' === Creazione XML ===
                Dim thisPC As String = My.Computer.Name
                Dim basePathPS As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
                If Not Directory.Exists(basePathPS) Then
                    Directory.CreateDirectory(basePathPS)
                End If

                Dim fileNamePS As String = CreaNomeFile(thisPC, "PWS--", "")
                Dim fullCreaPS As String = basePathPS & fileNamePS
                If Not File.Exists(fullCreaPS) Then
                    IniziaXml(fullCreaPS)
                End If

                ' RecordId is nullable; a missing value is written as "0" instead of throwing on
                ' .Value.
                Dim recordIdText As String = If(record.RecordId.HasValue, record.RecordId.Value.ToString(), "0")

                ' A PowerShell file is written through ScriviXml, not ScriviPrt. The provider GUID
                ' and record id are passed as text, and -1 is passed in the slot where the print
                ' path passes its integer EventType.
                ScriviXml(record.Id, record.TaskDisplayName, record.LevelDisplayName, hostName, m_PC, user, record.TimeCreated.Value, record.FormatDescription(), EventInfo, Code, 0, "", record.ProviderId.ToString, recordIdText, EventType, -1, fullCreaPS)

                ' === Copia nella cartella "ToCollector\out" ===
                Dim fullCopyPS As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
                If Not Directory.Exists(fullCopyPS) Then
                    Directory.CreateDirectory(fullCopyPS)
                End If

                Dim destPs As String = fullCopyPS & fileNamePS
                If File.Exists(destPs) Then
                    File.Copy(fullCreaPS, destPs, overwrite:=True)
                    File.Delete(fullCreaPS)
                Else
                    File.Move(fullCreaPS, destPs)

                End If
            End Using

        Catch ex As Exception
            ScriviTxt("ERR| PowerShellLog_OnEventRecordWritten: " & ex.Message, "RegPS")
        End Try
    End Sub

#End Region

#Region "Function Eventi Defender"

    ' Funzione che legge l'evento di Defender per classificare gli XML tipo Windows
    ' Event IDs:, 1001 = Scansione completata 1116 = Minaccia rilevata 1117 = Azione su minaccia 1005 = Errore durante scansione 1009 = Scansione fallita
    ' 1006 = Estensione malware, virus spyware rilevato (possibile malware rilevato) 2002= Sig fallita da aggiornamento definizioni
    Private Shared Sub Defender_OnEventRecordWritten(sender As Object, e As EventRecordWrittenEventArgs)
        ' Handles Defender records, keeping only those whose ID has a translation. Fields are read
        ' by name from the record's XML, with alternate names tried in order. A new "DEF--" file
        ' is built in tmp, filled, and moved into out.
        Try
            If e Is Nothing OrElse e.EventRecord Is Nothing Then
                Exit Sub
            End If

            Dim record As EventRecord = e.EventRecord

            ' Example: record ID 1116 gives "AV1116" and the translation key "log.AV1116". If
            ' Traduci returns empty for that key, the event is skipped entirely.
            Dim EsitoDefender As String = "AV" & record.Id
            Dim Descrizione As String = Traduzioni.Traduci($"log.{EsitoDefender}", m_LinguaAttiva)
            ' Non aggiungo gli eventi che non trovo in lingua .
            If String.IsNullOrEmpty(Descrizione) Then  ' Evento non tradotto o non gestito
                Exit Sub
            End If

            ' Parsing XML evento
            Dim docdefender As XDocument = XDocument.Parse(record.ToXml())
            Dim ns As XNamespace = docdefender.Root.Name.Namespace
            Dim s As XElement = docdefender.Root.Element(ns + "System")

            ' Fallbacks used when the System element or its children are missing: the current UTC
            ' time, the local machine name and sequence id "0".
            Dim dtGenerato As DateTime = DateTime.UtcNow
            Dim sourceHostEnglish As String = System.Environment.MachineName
            Dim LogSeqID As String = "0"

            If s IsNot Nothing Then
                Dim tc As XElement = s.Element(ns + "TimeCreated")
                If tc IsNot Nothing AndAlso tc.Attribute("SystemTime") IsNot Nothing Then
                    ' Only when TimeCreated carries a SystemTime attribute does its parsed value
                    ' replace the UtcNow default.
                    dtGenerato = DateTime.Parse(tc.Attribute("SystemTime").Value)
                End If
                Dim cp As XElement = s.Element(ns + "Computer")
                If cp IsNot Nothing Then
                    sourceHostEnglish = cp.Value
                End If
                Dim er As XElement = s.Element(ns + "EventRecordID")
                If er IsNot Nothing Then
                    LogSeqID = er.Value
                End If
            End If

            ' Prendiamo tutti gli elementi Data come lista di XElement
            Dim props As List(Of XElement) = New List(Of XElement)
            Dim ed As XElement = docdefender.Root.Element(ns + "EventData")
            If ed IsNot Nothing Then
                ' Without an EventData element, props stays an empty list, so every later lookup
                ' returns an empty string.
                props = ed.Elements(ns + "Data").ToList()
            End If

            ' Estrai solo le proprietà che usiamo effettivamente
            Dim threatName = GetProp(props, "Threat Name")
            Dim pathThreat = GetProp(props, "Path")
            If pathThreat IsNot Nothing AndAlso pathThreat <> String.Empty Then
                ' Replace removes every occurrence of "file:_", not only a leading one.
                pathThreat = pathThreat.Replace("file:_", String.Empty)  'file:_D:\fault-injection.exe
            End If

            Dim severity = GetProp(props, "Severity Name")
            Dim categoryName = GetProp(props, "Category Name")
            ' Different Defender events and versions name the same value differently. The first
            ' alias with a non-empty value wins.
            Dim signatureVersion = FirstProp(props, {"Security intelligence Version", "Current security intelligence Version", "Current Threat Definition Version"})
            Dim engineVersion = FirstProp(props, {"Engine Version", "Current Engine Version", "AM Engine Version"})
            Dim detectionUser = FirstProp(props, {"Detection User", "User"})
            Dim processName = GetProp(props, "Process Name")

            Dim errorDescription = GetProp(props, "Error Description")

            ' Percorsi .
            Dim thisPC As String = System.Environment.MachineName
            Dim baseAppPath As String = AppDomain.CurrentDomain.BaseDirectory
            ' Path locale per salvataggio prima dell'invio
            Dim basePathDef As String = Path.Combine(baseAppPath, "tmp")

            ' Path da inviare al server
            Dim fullOutDef As String = Path.Combine(baseAppPath, "out")

            ' Creazione cartelle necessarie
            If Not Directory.Exists(basePathDef) Then Directory.CreateDirectory(basePathDef)
            If Not Directory.Exists(fullOutDef) Then Directory.CreateDirectory(fullOutDef)

            ' Creazione files XML
            Dim fileNameDef As String = CreaNomeFile(thisPC, "DEF--", "")
            ' The Defender paths are built with Path.Combine, while the other handlers concatenate
            ' strings with "\tmp\".
            Dim fullPathDef As String = Path.Combine(basePathDef, fileNameDef)

            ' Inizializza XML
            IniziaXmlDefender(fullPathDef) ' File vuoto nuovo

            ' Scrivi evento in fullCreaPath del nuovo XML
            VaieCriptaDefender(fullPathDef, EsitoDefender, Descrizione, record.FormatDescription, dtGenerato, sourceHostEnglish, LogSeqID, detectionUser, "MS Defender",
                               threatName, pathThreat, severity, categoryName, signatureVersion, engineVersion, processName, errorDescription)

            ' Copia nella cartella out e cancella originale
            Dim destFile As String = Path.Combine(fullOutDef, fileNameDef)
            ' Same overwrite-or-move rule as the print handler. SafeDelete is used so a failed
            ' delete of the tmp copy does not turn a completed transfer into a logged error.
            If File.Exists(destFile) Then
                File.Copy(fullPathDef, destFile, overwrite:=True)
                SafeDelete(fullPathDef)
            Else
                File.Move(fullPathDef, destFile)
            End If
        Catch ex As Exception
            ScriviTxt("ERR| Defender_OnEventRecordWritten error: " & ex.Message, "RegDefender")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the value of the first Data element whose Name attribute equals key exactly
    ''' (case-sensitive). It returns String.Empty when the list is Nothing or no element matches, so
    ''' callers never receive Nothing.
    ''' </summary>
    Private Shared Function GetProp(ByVal props As List(Of XElement), ByVal key As String) As String
        If props Is Nothing Then Return String.Empty
        Dim el = props.FirstOrDefault(Function(x) x IsNot Nothing AndAlso x.Attribute("Name") IsNot Nothing AndAlso x.Attribute("Name").Value = key)
        If el Is Nothing Then Return String.Empty
        Return el.Value
    End Function

    ' Restituisce la prima proprietà non vuota tra più chiavi possibili.
    Private Shared Function FirstProp(ByVal props As List(Of XElement), ByVal keys() As String) As String
        ' Example: with keys {"Engine Version", "Current Engine Version"}, if the first is absent
        ' or empty, the second is returned. If neither has a value, the result is String.Empty.
        If props Is Nothing Then Return String.Empty
        Dim val As String = String.Empty
        For i As Integer = 0 To keys.Length - 1
            val = GetProp(props, keys(i))
            If val IsNot Nothing AndAlso val <> String.Empty Then Return val
        Next
        Return String.Empty
    End Function

    ' Cancella il file se esiste, ignorando gli errori.
    Private Shared Sub SafeDelete(ByVal path As String)
        Try
            If File.Exists(path) Then File.Delete(path)
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "NOME FILE"
    ''' <summary>
    ''' Builds a full tmp path for an "RT--" file, passing "S" as the third argument to
    ''' CreaNomeFile. The tmp folder is created first, so the caller can write to the path straight
    ''' away.
    ''' </summary>
    Private Shared Function RicreaNomeFile() As String
        Try
            Dim thisPC As String = My.Computer.Name
            'la cartella dove scrivere gli xml prima di copiarli in out
            Dim basePath As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"

            If Not Directory.Exists(basePath) Then
                Directory.CreateDirectory(basePath)
            End If

            Return basePath & CreaNomeFile(thisPC, "RT--", "S")
        Catch ex As Exception
            ScriviTxt("ERR| RicreaNomeFile: " & ex.Message, "Reg")
        End Try
    End Function


    ''' <summary>
    ''' Same as RicreaNomeFile but with the "TRK--" prefix and "T". On an exception it logs and
    ''' returns String.Empty, so callers can test for an empty result.
    ''' </summary>
    Private Shared Function RicreaNomeFileTrack() As String
        Try
            Dim thisPC As String = My.Computer.Name
            ' la cartella dove scrivere gli xml prima di copiarli in out
            Dim basePath As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"

            If Not Directory.Exists(basePath) Then
                Directory.CreateDirectory(basePath)
            End If

            Return basePath & CreaNomeFile(thisPC, "TRK--", "T")
        Catch ex As Exception
            ScriviTxt("ERR| RicreaNomeFileTrack: " & ex.Message, "Reg")
            Return String.Empty
        End Try
    End Function

#End Region


End Class
