' Turns live Windows event log records into XML output files. Security-log records are parsed into
' LogEventData, filtered and written in batches, while system-log records are filtered and written
' as one file per event. SecurityLog_OnEventRecordWritten reads each field through SafeGet, so an
' unreadable property costs a default value rather than the whole record, then asks FiltraEvento
' whether to keep it. Kept events go into the shared bufferEventi under bufferLock, and
' FlushBuffer drains it when 100 events pile up or when OnEventBatchTimeout fires. FlushBuffer
' writes tracking events (4688, 4689) and other events to separate files and moves both into the
' out folder under the application base directory.
Imports System.Diagnostics.Eventing.Reader
Imports System.Globalization
Imports System.IO
Imports System.Security.Principal
Imports Blog.Localizer
Imports BlogEvents.TransEvents

Partial Public Class Main
    ''' <summary>
    ''' Reassigned from RicreaNomeFile at the start of every flush; holds the name of the file that
    ''' receives the non-tracking events of the current batch.
    ''' </summary>
    Private Shared currentFilename As String
    ''' <summary>
    ''' Reassigned from RicreaNomeFileTrack at the start of every flush; holds the name of the file
    ''' that receives the 4688 and 4689 events of the current batch.
    ''' </summary>
    Private Shared currentTrackFilename As String
    ''' <summary>
    ''' Substrings matched case-insensitively against the file path of file-access events in
    ''' FiltraEvento. An empty list keeps every path. It must be assigned before the first security
    ''' event arrives, because FiltraEvento reads its Count directly.
    ''' </summary>
    Private Shared cartelleList As List(Of String)
    ''' <summary>
    ''' Substrings looked for in the lower-cased process file name, and any match drops the event.
    ''' The entries themselves are not lowered, so only lower-case entries can ever match.
    ''' </summary>
    Private Shared processiList As List(Of String)

    ''' <summary>
    ''' Runs once for each new security-log record. Most field reads go through SafeGet, so a
    ''' failing accessor is logged and replaced by a default instead of losing the record. Any other
    ''' exception is caught at the end and logged together with whatever record IDs can still be
    ''' read.
    ''' </summary>
    Private Shared Sub SecurityLog_OnEventRecordWritten(sender As Object, e As EventRecordWrittenEventArgs)
        Try
            If e.EventRecord Is Nothing Then
                Return
            End If

            Dim record As EventRecord = e.EventRecord

            ' The ID is kept as a string, and FiltraEvento and FlushBuffer compare it against
            ' string literals such as "4625".
            Dim IdEvento As String = SafeGet(Function() CStr(record.Id), "0", "IdEvento")
            Dim timeCreated As DateTime = SafeGet(Function() record.TimeCreated, DateTime.MinValue, "TimeCreated")
            Dim machineName As String = SafeGet(Function() record.MachineName, "", "MachineName")
            ' TryGetDescription never returns Nothing, which matters because FiltraEvento calls
            ' Replace on Message without a check.
            Dim Messaggio As String = TryGetDescription(record)
            ' An unmapped SID makes Translate throw, giving an empty user with an error logged. A
            ' record with no UserId gives an empty user too.
            Dim Utente As String = SafeGet(Function() If(record.UserId?.Translate(GetType(NTAccount)).ToString(), ""), "", "UserLog")
            Dim ltype As String = SafeGet(Function() record.LevelDisplayName, "", "LevelDisplayName")
            Dim ccat As String = SafeGet(Function() record.TaskDisplayName, "", "CategoriaAttivita")
            ' A record with no ActivityId gives Nothing here, not "N/A". The default applies only
            ' when the getter throws, and FlushBuffer maps Nothing to "N/A" later.
            Dim correlationId As String = SafeGet(Function() record.ActivityId?.ToString(), "N/A", "ActivityId")
            ' The logon type is property 10 of a 4625 and is read as property 8 for every other event ID.
            ' When it is missing or not numeric, CInt throws and SafeGet logs an error and yields 0.
            Dim p As Integer = If(record.Id = 4625, 10, 8)
            ' Example: a 4625 with 12 properties gives p = 10, and since 12 > 10 property 10 is
            ' converted. A 4625 with only 9 properties gives 0 without any exception.
            Dim logonType As Integer = SafeGet(Function() If(record.Properties.Count > p, CInt(record.Properties(p).Value), 0), 0, "LogonType")

            Dim isTracking As Boolean = record.Id = 4688 Or record.Id = 4689
            If isTracking = True Then
                ' With tracking disabled, 4688 and 4689 records leave here before any further
                ' parsing, so they are never filtered, buffered or written.
                If m_AbilitaTracking = False Then Return
            End If

            Dim Origine As String = SafeGet(Function() record.ProviderName, "-", "ProviderName")
            ' A failure leaves NomeLog empty. For file-access IDs FiltraEvento overwrites it
            ' anyway.
            Dim nomeLog As String = SafeGet(Function() GetEventDescription(record), "", "GetEventDescription")
            Dim RecordId As String = SafeGet(Function() CStr(record.RecordId), "0", "RecordId")

            ' Every extracted field starts as an empty string, so events outside tracking carry ""
            ' rather than Nothing into LogEventData.
            Dim originedominio As String = String.Empty
            Dim origineAccount As String = String.Empty
            Dim origineId As String = String.Empty
            Dim destaccont As String = String.Empty
            Dim destdominio As String = String.Empty
            Dim destid As String = String.Empty
            Dim processoid As String = String.Empty
            Dim processofile As String = String.Empty
            Dim destutente As String = String.Empty
            Dim commandline As String = String.Empty
            Dim CreazioneId As String = String.Empty
            Dim CreazioneNome As String = String.Empty
            Dim Token As String = String.Empty
            Dim IdAccesso As String = String.Empty

            If isTracking = True Then
                ' The indexes are positions in a 4688 record's Properties. Nothing checks the
                ' layout, so changing an index silently moves a different value into that field.
                If record.Id = 4688 Then
                    origineId = GetPropertySafe(record.Properties, 0, IdEvento)
                    origineAccount = GetPropertySafe(record.Properties, 1, IdEvento)
                    originedominio = GetPropertySafe(record.Properties, 2, IdEvento)
                    IdAccesso = GetPropertySafe(record.Properties, 4, IdEvento)
                    processofile = GetPropertySafe(record.Properties, 5, IdEvento) 'processo path
                    processoid = GetPropertySafe(record.Properties, 7, IdEvento) 'id processo
                    commandline = GetPropertySafe(record.Properties, 8, IdEvento)
                    Token = GetPropertySafe(record.Properties, 6, IdEvento)

                    destaccont = GetPropertySafe(record.Properties, 9, IdEvento)
                    destutente = GetPropertySafe(record.Properties, 10, IdEvento)
                    destdominio = GetPropertySafe(record.Properties, 11, IdEvento)
                    destid = GetPropertySafe(record.Properties, 12, IdEvento)
                    CreazioneId = GetPropertySafe(record.Properties, 13, IdEvento)
                    CreazioneNome = GetPropertySafe(record.Properties, 14, IdEvento)
                ElseIf record.Id = 4689 Then
                    origineId = GetPropertySafe(record.Properties, 0, IdEvento)
                    origineAccount = GetPropertySafe(record.Properties, 1, IdEvento)
                    originedominio = GetPropertySafe(record.Properties, 2, IdEvento)
                    processoid = GetPropertySafe(record.Properties, 5, IdEvento) 'id processo
                    processofile = GetPropertySafe(record.Properties, 6, IdEvento) 'processo path

                    destaccont = String.Empty
                    destdominio = String.Empty
                    destid = String.Empty
                    commandline = String.Empty
                    destutente = String.Empty
                    CreazioneId = String.Empty
                    CreazioneNome = String.Empty
                    Token = String.Empty
                End If
            End If

            ' EventRecord is left Nothing, so the buffered object holds only the values copied
            ' above. ProcessoNome and ProcessoEseguibile both start as the process path, but
            ' FiltraEvento may later replace ProcessoNome alone. Filename stays empty because
            ' FlushBuffer picks the target file itself.
            Dim evento As New LogEventData() With {
                .EventRecord = Nothing,
                .IdEvento = IdEvento,
                .DataOra = timeCreated,
                .PC = machineName,
                .Message = Messaggio,
                .UserLog = Utente,
                .Tipo = ltype,
                .ccat = ccat,
                .CorrelationId = correlationId,
                .LogonType = logonType,
                .IsTracking = isTracking,
                .Origine = Origine,
                .NomeLog = nomeLog,
                .OrigineDominio = originedominio,
                .OrigineAccount = origineAccount,
                .OrigineID = origineId,
                .IdAccesso = IdAccesso,
                .ProcessoId = processoid, 'processo
                .ProcessoNome = processofile,
                .ProcessoEseguibile = processofile,
                .CreazioneId = CreazioneId,
                .CreazioneNome = CreazioneNome,
                .Token = Token,
                .CommandLine = commandline,
                .TargetUtente = destutente,
                .TargetDominio = destdominio,
                .TargetAccount = destaccont,
                .TargetID = destid,
                .RecordId = RecordId,
                .Filename = ""
        }

            ' The check comes after parsing and before filtering. A cancelled run drops this
            ' record and clears m_run, and events already buffered are left untouched.
            If Globals.cts.Token.IsCancellationRequested Then
                Globals.ScriviTxt("WARN| IsCancellationRequested", "RegSecurity")
                m_run = False
                Return
            End If
            ' FiltraEvento also rewrites fields of evento in place (Origine, ccat, NomeLog,
            ' ProcessoNome, Tipo, UserLog). The buffered object therefore carries those changes,
            ' even for file-access events it reclassifies.
            Dim eventoValido As Boolean = FiltraEvento(evento, record)

            ' Aggiungi l'evento al buffer solo se valido
            SyncLock bufferLock
                If eventoValido Then
                    bufferEventi.Add(evento)
                    ' When the 100th event arrives, the batch is flushed at once while the lock is
                    ' still held. ResetFlushTimer runs after every kept event, including right
                    ' after a size-triggered flush.
                    If bufferEventi.Count >= 100 Then
                        FlushBuffer()
                    End If
                    ResetFlushTimer()
                End If
            End SyncLock

        Catch ex As Exception
            ' The inner Try keeps a failure in this diagnostic step from escaping the event
            ' callback, so only the combined message is logged.
            Dim errDett As String = $"SecurityLog - Error: {ex.Message} | Stack: {ex.StackTrace}"
            Try
                errDett &= $" | EventID: {SafeGet(Function() e.EventRecord.Id.ToString(), "??")} | RecordID: {SafeGet(Function() e.EventRecord.RecordId.ToString(), "??")}"
            Catch
                ' silenzio: errore aggiuntivo ignorato intenzionalmente
            End Try
            Globals.ScriviTxt("ERR| On SecurityLog_OnEventRecordWritten: " & errDett, "RegSecurity")
        End Try
    End Sub
    ''' <summary>
    ''' Decides whether a parsed security event is kept by applying successive overrides to one
    ''' flag. IsLoginEvent sets the starting value, CercaEccezioni may change it, and each later
    ''' rule wins over earlier ones. The re-enable rule for 4719, 4659, 4740 and 4647 therefore
    ''' beats the drop rules above it, but the file-access, device and process rules below can still
    ''' drop those events.
    ''' </summary>
    Private Shared Function FiltraEvento(evento As LogEventData, record As EventRecord) As Boolean
        Dim tieniEvento As Boolean = False
        ' Spaces and tabs are removed and the text lower-cased; this normalised copy is only
        ' handed to CercaEccezioni, while the 86400 check below uses the original Message.
        Dim message As String = LCase(evento.Message.Replace(" ", "").Replace(vbTab, ""))
        ' For 4625 and 4624, Origine is replaced by property 19 or 18 respectively. The Count
        ' guard lets a shorter record keep the provider name set by the handler.
        If evento.IdEvento = "4625" AndAlso record.Properties.Count > 19 Then
            evento.Origine = SafeGet(Function() record.Properties(19).Value.ToString(), "")
        ElseIf evento.IdEvento = "4624" AndAlso record.Properties.Count > 18 Then
            evento.Origine = SafeGet(Function() record.Properties(18).Value.ToString(), "")
        End If

        tieniEvento = IsLoginEvent(evento.IdEvento)
        ' Example: a 4624 with LogonType 3 is set False here whatever IsLoginEvent returned,
        ' before CercaEccezioni sees the flag.
        If evento.IdEvento = "4624" Or evento.IdEvento = "4634" Then If {3, 4, 5, 6, 8}.Contains(evento.LogonType) Then tieniEvento = False

        ' CercaEccezioni receives the current flag and returns the new one, so it can flip the
        ' decision either way.
        tieniEvento = CercaEccezioni(evento.IdEvento, evento.UserLog, 0, evento.ccat, message, tieniEvento)

        'if computer accede ad una risorsa lasciamo questo evento
        If evento.IdEvento = "4634" And evento.LogonType = 3 Then tieniEvento = False 'era lasciato
        'LOGIN FALLITO - moto di accesso errato
        If evento.IdEvento = "4625" AndAlso evento.Message.Contains("86400") Then tieniEvento = False
        'evento di non rilevanza per noi
        If evento.IdEvento = "1102" And evento.UserLog = "%2" Then tieniEvento = False 'log clearing - information - rumore 

        'riabilita questi eventi
        If evento.IdEvento = "4719" Or evento.IdEvento = "4659" Or
            evento.IdEvento = "4740" Or evento.IdEvento = "4647" Then tieniEvento = True

        ' For these IDs, category and log name are forced and the folder list alone decides the
        ' flag, discarding every earlier decision, including the re-enable of 4659.
        If {"4663", "4656", "4670", "4659"}.Contains(evento.IdEvento) Then
            evento.ccat = "File System"
            evento.NomeLog = "Login: File Access"
            Dim filePath As String = GetPropertySafe(record.Properties, 6, evento.IdEvento)
            ' A 4656 holds its access list at 9 and its process at 15.
            Dim processPath As String = GetPropertySafe(record.Properties, If(evento.IdEvento = "4656", 15, 11), evento.IdEvento)
            Dim accessmask As String = GetPropertySafe(record.Properties, If(evento.IdEvento = "4656", 9, 8), evento.IdEvento)
            If filePath <> "" Then evento.Origine = filePath
            If processPath <> "" Then evento.ProcessoNome = processPath
            ' Paths under \Device\HarddiskVolume are relabelled as removable access, and that
            ' label is exactly what the m_AbilitaUsb check below tests.
            If filePath.Contains("\Device\HarddiskVolume") Then
                evento.ccat = "Removable Storage"
                evento.NomeLog = "Login: Removable Access"
            End If
            If cartelleList.Count > 0 Then  'verifica lista aree interesse enumerate in files.ini
                ' Example: with the list containing "C:\Dati", the path "c:\dati\a.txt" matches
                ' because both sides are lower-cased.
                tieniEvento = cartelleList.Any(Function(c) filePath.ToLower.Contains(c.ToLower))
            Else
                tieniEvento = True 'allora le legge tutte
            End If

            ' Returns False at once, so none of the later rules can bring a removable access back
            ' while m_AbilitaUsb is off.
            If evento.NomeLog = "Login: Removable Access" And m_AbilitaUsb = False Then
                Return False
            End If

            '****** eccezioni
            If evento.IdEvento = "4663" AndAlso accessmask = "%%1538" AndAlso processPath.ToLower.Contains("explorer.exe") Then tieniEvento = False 'Readdata / listdirectory 
            If evento.IdEvento = "4663" AndAlso accessmask = "%%4416" AndAlso processPath.ToLower.Contains("explorer.exe") Then tieniEvento = False 'readattributes
            If evento.IdEvento = "4656" AndAlso accessmask = "%%1538" AndAlso processPath.ToLower.Contains("explorer.exe") Then tieniEvento = False 'Readdata / listdirectory 

            ' Machine accounts ending in $ and SYSTEM are dropped only inside this file-access
            ' branch; other event IDs from those accounts are not affected by this rule.
            If evento.UserLog.EndsWith("$") Or evento.UserLog.ToUpper = "SYSTEM" Then tieniEvento = False 'rumore, non Useridevento = account computer 
        End If

        ' For 6416 the device class at index 7 alone decides. The three listed classes are kept
        ' with Tipo set to the class and Origine cut to the first 50 characters of property 5; a
        ' 70-character value keeps 50. Any other class is dropped.
        If evento.IdEvento = "6416" Then
            Dim dev As String = GetPropertySafe(record.Properties, 7, evento.IdEvento)
            If {"USB", "DiskDrive", "SmartCardReader"}.Contains(dev) Then
                evento.Tipo = dev
                evento.Origine = New String(GetPropertySafe(record.Properties, 5, evento.IdEvento).Take(50).ToArray())
                tieniEvento = True
            Else
                tieniEvento = False
            End If
        End If

        ' Applies to every event. ProcessoNome is empty outside tracking and file access, which
        ' gives an empty procName. GetFileName strips the folder, so "C:\Windows\X.EXE" becomes
        ' "x.exe".
        Dim procName As String = System.IO.Path.GetFileName(evento.ProcessoNome).ToLower
        If {"dfsrs.exe", "dfsr.exe", "winreupdateinstaller.exe"}.Contains(procName) Then tieniEvento = False
        ' Substring match: an entry "upd" would drop "winupdate.exe" as well.
        If processiList.Any(Function(x) procName.Contains(x)) Then tieniEvento = False


        'non ha senso tracciare utenze di sistema come dwm 
        If evento.UserLog <> String.Empty AndAlso (evento.UserLog.ToLower().Contains("dwm") _
            Or evento.UserLog.ToLower().Contains("umfd")) Then
            ' dwm or umfd anywhere in the lower-cased user name both blanks the user and drops the
            ' event.
            evento.UserLog = ""
            tieniEvento = False
        End If

        Return tieniEvento
    End Function
    ''' <summary>
    ''' Returns what getter returns, or logs the exception under contesto and returns defaultValue.
    ''' A getter that yields Nothing without throwing returns Nothing, not the default, which is why
    ''' several callers wrap their getter in If(...).
    ''' </summary>
    Private Shared Function SafeGet(Of T)(getter As Func(Of T), defaultValue As T, Optional contesto As String = "") As T
        Try
            Return getter()
        Catch ex As Exception
            Globals.ScriviTxt($"ERR| SafeGet ({contesto}): {ex.Message}", "RegSecurity")
            Return defaultValue
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty string when formatting throws or finds no description, so one unformattable
    ''' record does not abort the handler.
    ''' </summary>
    Private Shared Function TryGetDescription(record As EventRecord) As String
        Try
            Return If(record.FormatDescription(), "")
        Catch ex As Exception
            ' Reading Id can itself fail on a damaged record, so it goes through SafeGet as well.
            Dim eventId As String = SafeGet(Function() record.Id.ToString(), "??", "TryGetDescription")
            Globals.ScriviTxt($"ERR| FormatDescription fallita (EventID={eventId}): {ex.Message}", "RegSecurity")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Takes bufferLock, the same lock the security handler holds while adding, so a timed flush
    ''' never overlaps an add or a size-triggered flush.
    ''' </summary>
    Private Shared Sub OnEventBatchTimeout(source As Object, e As Timers.ElapsedEventArgs)
        SyncLock bufferLock
            If bufferEventi.Count > 0 Then
                FlushBuffer()
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' The caller must hold bufferLock, since the buffer is read and cleared here without locking.
    ''' One failing event is logged and skipped. An exception outside the per-event Try skips the
    ''' Clear, so the whole batch stays buffered and is written again on the next flush.
    ''' </summary>
    Private Shared Sub FlushBuffer()
        ' === FLUSH XML BATCH ===
        If bufferEventi.Count = 0 Then Exit Sub
        Try
            ' Names are recomputed on every flush. IniziaXml runs only when the file does not
            ' exist yet, so an existing file with the same name is reused.
            currentFilename = RicreaNomeFile()
            currentTrackFilename = RicreaNomeFileTrack()
            Dim fileXmllog As String = currentFilename
            Dim fileXmlTrack As String = currentTrackFilename
            Dim eseguiMove As Boolean = False
            Dim eseguiMoveTrack As Boolean = False
            ' The normal file is created even for a batch of only tracking events, and in that
            ' case it is not moved afterwards. The tracking file is created only when the first
            ' tracking event is met.
            If IO.File.Exists(fileXmllog) = False Then IniziaXml(fileXmllog)

            For Each evento In bufferEventi
                Try
                    Dim mese As Integer = 0
                    Dim mYear As Integer = 0
                    Dim Week As Integer = 0
                    Dim Day As Integer = 0
                    Dim d As DateTime = evento.DataOra
                    Try
                        mese = d.Month
                        mYear = d.Year
                        ' Weeks start on Monday, and week 1 begins on the first day of the year.
                        ' If the year starts on a Wednesday, days 1 to 5 form week 1 and day 6, a
                        ' Monday, starts week 2.
                        Week = CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(d, CalendarWeekRule.FirstDay, DayOfWeek.Monday)
                        Day = d.Day
                    Catch ex As Exception
                        'niente
                    End Try

                    Dim istracking As Boolean = False
                    Try
                        ' Recomputed from IdEvento using the same two IDs as the handler's
                        ' IsTracking flag.
                        If evento IsNot Nothing AndAlso evento.IdEvento IsNot Nothing Then
                            istracking = (evento.IdEvento = "4688" OrElse evento.IdEvento = "4689")
                        End If
                    Catch ex As Exception
                        istracking = False
                    End Try

                    If istracking Then
                        ' Every field passes through IfNull so ScriviTRack never receives Nothing.
                        ' The time goes in as a DateTime, while VaieCripta below receives it as
                        ' formatted text.
                        If Not IO.File.Exists(fileXmlTrack) Then IniziaXml(fileXmlTrack)
                        ' === Logica specifica per Tracking (4688, 4689) ===
                        ScriviTRack(evento.IdEvento, IfNull(evento.ccat, ""), IfNull(evento.PC, ""), IfNull(evento.UserLog, ""),
                            IfNull(evento.OrigineDominio, ""), IfNull(evento.OrigineAccount, ""), IfNull(evento.OrigineID, ""),
                            IfNull(evento.ProcessoId, ""), IfNull(evento.ProcessoNome, ""), IfNull(evento.ProcessoEseguibile, ""),
                            IfNull(evento.CreazioneId, ""), IfNull(evento.CreazioneNome, ""), IfNull(evento.TargetUtente, ""),
                            IfNull(evento.TargetDominio, ""), IfNull(evento.TargetAccount, ""), IfNull(evento.TargetID, ""),
                            IfNull(evento.Token, ""), d, IfNull(evento.Message, ""), IfNull(evento.NomeLog, ""),
                            IfNull(evento.CommandLine, ""), fileXmlTrack)
                        eseguiMoveTrack = True
                    Else
                        ' === Logica normale (altri eventi) ===
                        Try
                            Dim logType As Integer = 0
                            If Not Integer.TryParse(evento.LogonType.ToString(), logType) Then
                                evento.LogonType = 0
                                Continue For
                            End If
                        Catch ex As Exception
                            evento.LogonType = 0
                        End Try

                        ' The time is passed as text in year-month-day hour:minute:second order
                        ' alongside the calendar parts computed above. The "1", "0" and ""
                        ' arguments are the same for every normal event.
                        VaieCripta(evento.IdEvento, evento.ccat, evento.Tipo, evento.Origine,
                                        evento.PC, evento.UserLog, d.ToString("yyyy-MM-dd HH:mm:ss"),
                                        evento.Message, evento.NomeLog, "1", "0", "",
                                        IfNull(evento.IdAccesso, ""), mese, mYear, Week, Day, evento.RecordId, IfNull(evento.CorrelationId, "N/A"), evento.LogonType, fileXmllog)
                        eseguiMove = True
                    End If

                Catch ex As Exception
                    Globals.ScriviTxt($"ERR| On IdEvento={evento.IdEvento} - Categoria={evento.ccat} Tipo={evento.Tipo} Origine={evento.Origine} PC={evento.PC} User={evento.UserLog} NomeLog={evento.NomeLog} IdAccesso={evento.IdAccesso} RecordId={evento.RecordId} CorrelationId={evento.CorrelationId} Tipo={evento.LogonType}", "RegSecurity")
                End Try
            Next

            Dim currentPath As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
            If Not IO.Directory.Exists(currentPath) Then IO.Directory.CreateDirectory(currentPath)

            ' Only files that received at least one event are moved. File.Move throws when the
            ' destination exists, so an existing file in out is overwritten by copy and the source
            ' deleted with retries instead.
            If eseguiMove Then
                Dim fileXmllogsMove As String = currentPath & Path.GetFileName(fileXmllog)
                If IO.File.Exists(fileXmllogsMove) Then
                    File.Copy(fileXmllog, fileXmllogsMove, overwrite:=True) ' overwrite già presente
                    DeleteFileWithRetry(fileXmllog, 3, 500)
                Else
                    IO.File.Move(fileXmllog, fileXmllogsMove)
                End If
            End If
            If eseguiMoveTrack Then
                Dim fileXmlTrackMove As String = currentPath & Path.GetFileName(fileXmlTrack)
                If IO.File.Exists(fileXmlTrackMove) Then
                    File.Copy(fileXmlTrack, fileXmlTrackMove, overwrite:=True) ' overwrite già presente
                    DeleteFileWithRetry(fileXmlTrack, 3, 500)
                Else
                    IO.File.Move(fileXmlTrack, fileXmlTrackMove)
                End If
            End If

            ' Runs only after both moves succeed; from here on the events exist only in the output
            ' files.
            bufferEventi.Clear()
        Catch ex As Exception
            Globals.ScriviTxt("ERR| FlushBuffer XML batch: " & ex.Message, "RegSecurity")
        End Try
    End Sub
    ''' <summary>
    ''' Handles system-log records one at a time without buffering. A record is written only when
    ''' IsLoginEvent and the Select Case rules keep it, each to a freshly named file in tmp that is
    ''' then moved into out, so the file appears in out only once ScriviXml has returned. The Using
    ''' block disposes the record when the call ends, and each cancellation check clears m_run and
    ''' leaves.
    ''' </summary>
    Public Shared Sub SystemLog_OnEventRecordWritten(sender As Object, e As EventRecordWrittenEventArgs)
        If e.EventRecord IsNot Nothing Then


            Try
                Using (e.EventRecord)

                    If Globals.cts.IsCancellationRequested Then
                        Globals.ScriviTxt("WARN| IsCancellationRequested", "RegSystem")
                        m_run = False
                        Return
                    End If


                    Dim Messaggio As String = ""
                    Try
                        Messaggio = e.EventRecord.FormatDescription
                    Catch ex As Exception
                        ' A failed description still yields text: the translated no-description
                        ' message followed by the exception message.
                        Messaggio = Traduzioni.Traduci("system.nodescription", Globals.m_LinguaAttiva) & ex.Message
                    End Try

                    Dim Utente As String = LogEventData.GetUserLogFromEvent(e.EventRecord)
                    Dim Categoria As String = e.EventRecord.Task
                    Dim ltype As String = "" '  nothing = 0 = essentialy informmation
                    If e.EventRecord.LevelDisplayName IsNot Nothing Then
                        ltype = e.EventRecord.LevelDisplayName
                    Else
                        ltype = "N/D"
                    End If
                    Dim Origine As String = If(e.EventRecord.ProviderName, "N/D")
                    Dim eventId As String = CStr(e.EventRecord.Id)
                    ' A record with no creation time gets DateTime.MinValue, so the millisecond
                    ' field becomes "0".
                    Dim timeCreated As DateTime = If(e.EventRecord.TimeCreated, DateTime.MinValue)
                    Dim machineName As String = If(e.EventRecord.MachineName, "N/D")
                    Dim level As Integer = CInt(e.EventRecord.Level)
                    Dim millisecondi As String = timeCreated.Millisecond.ToString
                    Dim computerName As String = My.Computer.Name
                    Dim tmpPath As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
                    If Not Directory.Exists(tmpPath) Then Directory.CreateDirectory(tmpPath)
                    Dim workingPath As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
                    If Not Directory.Exists(workingPath) Then Directory.CreateDirectory(workingPath)
                    ' A new name is built per event, and the file is first written under tmp with
                    ' that name.
                    Dim fileName As String = CreaNomeFile(computerName, "RT--", "Y")
                    Dim fileInTmp As String = tmpPath & fileName

                    If Globals.cts.Token.IsCancellationRequested Then
                        Globals.ScriviTxt("WARN| IsCancellationRequested", "RegSystem")
                        m_run = False
                        Exit Sub
                    End If
                    Dim tutto As String = ltype
                    ' tutto starts as the level name and is passed to OttieniCategoriaAttivita.
                    ' For a crash it is later replaced by "System".
                    Dim ccat As String = OttieniCategoriaAttivita(Categoria, tutto)
                    Dim parteDiAccesso As Boolean = IsLoginEvent(eventId)
                    Dim nomeLog As String = GetEventDescription(eventId)
                    ' The cases override IsLoginEvent for specific IDs. The listed policy IDs are
                    ' always dropped, 19 and 20 are kept only at Level 2, and 1001 is kept only at
                    ' level 2, where it is rewritten as a crash report.
                    Select Case eventId
                        Case "94", "98", "110", "111", "112" 'policy change
                            parteDiAccesso = False
                        Case "19", "20" 'installazione
                            parteDiAccesso = e.EventRecord.Level = 2
                        Case "1001"
                            If level = 2 Then
                                ' Starts as an empty list, so if reading the properties fails the
                                ' values below fall back to "N/D".
                                Dim param As IList(Of Object) = New List(Of Object)()
                                Try
                                    param = e.EventRecord.Properties.Select(Function(p) p.Value).ToList()
                                Catch ex As Exception
                                    Globals.ScriviTxt("Errore lettura parametri evento 1001: " & ex.Message, "RegSystem")
                                End Try

                                ' Example: with only two properties, crashGuid is "N/D". A
                                ' property that exists but holds Nothing gives Nothing through ?.
                                ' rather than "N/D".
                                Dim bugcheckCode As String = If(param.Count > 0, param(0)?.ToString(), "N/D")
                                Dim dumpFile As String = If(param.Count > 1, param(1)?.ToString(), "N/D")
                                Dim crashGuid As String = If(param.Count > 2, param(2)?.ToString(), "N/D")
                                Dim descriptiveMessage As String = Globals.InterpretaBugcheck(bugcheckCode)

                                Messaggio = $"BSOD - {descriptiveMessage}{Environment.NewLine}Dump file: {dumpFile}" &
                                             $"{Environment.NewLine}Crash GUID: {crashGuid}{Environment.NewLine}{Environment.NewLine}Msg = {Messaggio}"
                                ccat = "Windows Error Reporting"
                                nomeLog = Traduzioni.Traduci("bsod.wincrash.nomelog", Globals.m_LinguaAttiva)
                                tutto = "System"
                                ' The written ID becomes "BS1001", while IsLoginEvent and
                                ' GetEventDescription have already run with the original "1001".
                                eventId = "BS1001"
                                parteDiAccesso = True
                            Else
                                parteDiAccesso = False
                            End If
                    End Select

                    If parteDiAccesso = True Then
                        ' ToString followed by CDate round-trips the time through the current
                        ' culture and drops the milliseconds, which are passed separately as
                        ' millisecondi. Inside this branch If(parteDiAccesso, 1, 0) always gives
                        ' 1.
                        ScriviXml(eventId, ccat, tutto, Origine, machineName, Utente, CDate(timeCreated.ToString()), Messaggio,
                                  nomeLog, If(parteDiAccesso, 1, 0), 0, "", "", millisecondi, "", -1, fileInTmp)

                        ' The move runs only if ScriviXml left a file in tmp. When the name
                        ' already exists in out, the file is overwritten by copy and the temp file
                        ' deleted with retries, because File.Move cannot replace an existing file.
                        If File.Exists(fileInTmp) Then
                            If Not File.Exists(workingPath & fileName) Then
                                File.Move(fileInTmp, workingPath & fileName)
                            Else
                                File.Copy(fileInTmp, workingPath & fileName, overwrite:=True) ' overwrite già presente
                                DeleteFileWithRetry(fileInTmp, 3, 500)
                            End If
                        End If
                    End If

                    If Globals.cts.IsCancellationRequested Then
                        Globals.ScriviTxt("WARN| IsCancellationRequested", "RegSystem")
                        m_run = False
                        Exit Sub
                    End If
                End Using

            Catch ex As Exception
                Dim errDett As String = $"INFO| SystemLog - Error: {ex.Message} | Stack: {ex.StackTrace}"
                Try
                    errDett &= $" | EventID: {SafeGet(Function() e.EventRecord.Id.ToString(), "??")} | RecordID: {SafeGet(Function() e.EventRecord.RecordId.ToString(), "??")}"
                Catch
                    ' Ignora errori nel recupero diagnostico
                End Try
                Globals.ScriviTxt("ERR| On SystemLog_OnEventRecordWritten: " & errDett, "RegSystem")
            End Try
        End If
    End Sub

End Class
