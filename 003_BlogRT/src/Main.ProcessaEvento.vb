' Reads Security log records created after a stored reference time on the local machine, filters
' each one through a chain of rules, and queues the kept ones as LogEventData for a batched flush.
' PrendiMacchina builds an XPath query from DataRiferimento, streams the records through an
' EventLogReader and hands each one to ProcessaEvento. When the run ends it moves DataRiferimento
' to the current time, so the next run starts from there, and it clears IsLoading. ProcessaEvento
' reads fields from record properties first and falls back to searching the lowercased, space-free
' message text. It then sets PrendiLog through a series of ID-specific rules before adding the
' record to bufferEventi under bufferLock. ScriviXml, ScriviPrt and ScriviTRack derive month,
' year, week and day from a date and pass everything on to the matching writer.
Imports System.IO
Imports System.Diagnostics.Eventing.Reader
Imports Blog.Localizer
Imports BlogEvents

Partial Public Class Main


#Region "Richieste"
    ''' <summary>
    ''' Lower time bound for the next query, kept as text. It is written with Now.ToString() in the
    ''' current culture and read back by ConvertiData, which parses with that same culture. An empty
    ''' or unparseable value becomes DateTime.MinValue, so the query then covers the whole log.
    ''' </summary>
    Private Shared DataRiferimento As String
    ''' <summary>
    ''' Cleared at the end of every PrendiMacchina run, whether the run succeeds or fails.
    ''' </summary>
    Private Shared IsLoading As Boolean

    ''' <summary>
    ''' Runs one incremental pass over the Security log. Each record is processed in the order the
    ''' reader returns it, and the reference time is advanced in Finally, so the next pass asks only
    ''' for records created after this pass ended.
    ''' </summary>
    Private Shared Sub PrendiMacchina()
        Dim MacchinaCorrente As String = Environment.MachineName
        Try
            Dim startDate As Date = Now()
            ' SystemTime in the query is UTC, so the local reference time is converted with
            ' ToUniversalTime and marked with a trailing "Z". InvariantCulture keeps ':' and '.'
            ' as separators on any regional setting.
            Dim date1 As Date = ConvertiData(DataRiferimento)
            Dim dataiso As String = date1.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) & "Z"

            Dim queryid As String = "0"
            Dim queryname As String = "Security"

            ' The strict '>' comparison means a record stamped exactly at the reference instant is
            ' not returned again by the next pass.
            Dim queryString As String = "<QueryList>" &
    "<Query Id=""" & queryid & """ Path=""" & queryname & """>" &
    "<Select Path=""" & queryname & """>*[System[TimeCreated[@SystemTime>'" & dataiso & "']]]</Select>" &
    "</Query></QueryList>"


            ' Crea oggetto di log Accessi per dalla data specifica
            Dim logQuery As New EventLogQuery(queryname, PathType.LogName, queryString) With {
        .TolerateQueryErrors = True
            }

            ' The Using blocks dispose the reader before the session it depends on. Assigning
            ' Session before the reader is created makes the query run against the named machine.
            Using elsession As New EventLogSession(MacchinaCorrente)
                logQuery.Session = elsession
                Using eventReader As New EventLogReader(logQuery)

                    Dim eventInstance As EventRecord
                    ' ReadEvent returns Nothing once the result set is exhausted, which ends the
                    ' loop. ProcessaEvento catches its own exceptions, so one bad record does not
                    ' stop the remaining ones.
                    eventInstance = eventReader.ReadEvent()

                    While (eventInstance IsNot Nothing)
                        ProcessaEvento(eventInstance, queryname)
                        eventInstance = eventReader.ReadEvent()
                    End While

                End Using
            End Using
            ' This completion line is written only when no exception escaped the query or the read
            ' loop.
            ScriviTxt(Traduzioni.Traduci("taskmachine.finetask", m_LinguaAttiva) & MacchinaCorrente, "Reg")
        Catch ex As Exception
            ' A failure while opening the session or reading ends the whole pass here. Records not
            ' yet read in this window are not retried, because Finally still advances
            ' DataRiferimento.
            ScriviTxt("ERR| " & Traduzioni.Traduci("taskmachine.errorda", m_LinguaAttiva) & MacchinaCorrente & ": " & ex.Message, "Reg")
            IsLoading = False
        Finally
            ' Now is taken after reading has finished, so the next query starts from the moment
            ' this pass closed rather than from when it began.
            DataRiferimento = Now.ToString()
            ScriviTxt("INFO| " & Traduzioni.Traduci("taskmachine.chisuratask", m_LinguaAttiva) & MacchinaCorrente, "Reg")
            IsLoading = False
        End Try
    End Sub

    ''' <summary>
    ''' Turns one EventRecord into a LogEventData when the filtering rules keep it. Identifiers,
    ''' user, logon type, network origin and process details are taken from record properties where
    ''' the indices are known, and otherwise from the normalised message. Any exception is logged
    ''' and drops only this record.
    ''' </summary>
    Private Shared Sub ProcessaEvento(eventInstance As EventRecord, nomeLog As String)
        Try
            ' Only EventLogRecord instances are handled; any other EventRecord subtype passes
            ' through silently.
            Dim eventLogRecord As EventLogRecord = TryCast(eventInstance, EventLogRecord)
            If eventLogRecord IsNot Nothing Then
                Dim IDLong As Long = 0

                Dim MacchinaCorrente As String = ""

                Dim messaggioevento As String = String.Empty


                Dim IDstringa As String
                'registra Id univoco evento x EventRecord
                Try
                    ' RecordId is a nullable Long. Zero marks "unknown" here and is replaced later
                    ' with the millisecond of TimeCreated if neither read succeeds.
                    IDLong = CLng(IfNull(eventInstance.RecordId, 0))
                Catch
                    IDLong = 0
                End Try


                If IDLong = 0 Then
                    Try
                        IDLong = CLng(IfNull(eventLogRecord.RecordId, 0))
                    Catch
                        IDLong = 0
                    End Try
                End If

                IDstringa = IfNull(eventInstance.Id, "")
                MacchinaCorrente = IfNull(eventLogRecord.MachineName, "")

                'Messaggio evento senza formattazione
                Try
                    ' FormatDescription can return Nothing or throw when message resources are
                    ' unavailable. The text falls back first to the cast record and then to the
                    ' first property value, so a record with no formatted text can still be
                    ' matched.
                    messaggioevento = IfNull(eventInstance.FormatDescription(), "")
                Catch
                    messaggioevento = ""
                End Try

                If String.IsNullOrEmpty(messaggioevento) Then
                    Try
                        messaggioevento = IfNull(eventLogRecord.FormatDescription(), "")
                    Catch
                        messaggioevento = ""
                    End Try
                End If


                'Alternativo x prendere il messaggio evento
                If String.IsNullOrEmpty(messaggioevento) Then
                    Try
                        messaggioevento = IfNull(eventLogRecord.Properties(0).Value.ToString, "")
                    Catch
                    End Try
                End If

                Dim Messaggio As String = ""
                Try
                    If Not String.IsNullOrEmpty(messaggioevento) Then
                        ' Removing spaces and tabs and lowercasing turns "Account Domain:\tX" into
                        ' "accountdomain:x". Every later keyword search therefore uses lowercase,
                        ' space-free keys such as "logonid:".
                        Messaggio = LCase(messaggioevento.Replace(" ", "").Replace(vbTab, ""))
                    End If
                Catch
                End Try

                ' Records that yield no message text at all are dropped without being logged.
                If Not String.IsNullOrEmpty(Messaggio) Then
                    Dim userlog As String
                    Dim EventId As String = IfNull(eventLogRecord.Id.ToString, "")

                    'Prende lo userlog dal messaggio dell'evento
                    userlog = LogEventData.GetUserLogFromEvent(eventInstance)

                    Dim LogonType As Integer = -1
                    ' Per the code's own note, the logon type of these two IDs comes from a fixed
                    ' property index, and the Count check keeps the index in range. If the value
                    ' does not parse, TryParse writes 0, so the message-based fallback below is
                    ' skipped.
                    If EventId = "4625" Or EventId = "4624" Then
                        ' The logon type is property 8 of a 4624 and property 10 of a 4625.
                        Dim p As Integer = If(EventId = "4625", 10, 8)
                        If eventInstance.Properties.Count > p AndAlso eventInstance.Properties(p).Value IsNot Nothing Then
                            Integer.TryParse(eventInstance.Properties(p).Value.ToString(), LogonType)
                        End If
                    End If
                    ' Other events take it from the message as written: the normalised text handed to
                    ' CercaNomeLog no longer holds "Logon Type:   3", so it would always read 0 there.
                    If LogonType = -1 Then LogonType = TransEvents.EstraiTipoDiAccesso(messaggioevento)

                    If String.IsNullOrEmpty(userlog) Then
                        ' Used only when LogEventData found no user; the search runs on the
                        ' normalised message.
                        userlog = TransEvents.CercaUserLog(userlog, Messaggio)
                    End If

                    ' A userlog that starts with this label text is treated as no user.
                    If userlog.StartsWith("idsicurezza:s") Then userlog = ""

                    Dim nome As String = String.Empty
                    Dim IsLogin As Boolean = False
                    Dim OkLogin As Byte = 0
                    Dim tipo_log As String = String.Empty
                    ' The category comes from Globals first; when it is empty, the record's level
                    ' display name is used instead.
                    Dim catfiltro As String = Globals.OttieniCategoriaAttivita(eventLogRecord)
                    If String.IsNullOrEmpty(catfiltro) Then catfiltro = eventLogRecord.LevelDisplayName

                    Dim IDAccesso As String = String.Empty
                    Dim GuidAccesso As String = String.Empty

                    Try

                        ' ThreadId is nullable, so .Value throws when it has no value. The empty
                        ' Catch leaves GuidAccesso empty, and it is then searched in the message
                        ' further down.
                        GuidAccesso = IfNull(eventLogRecord.ThreadId.Value.ToString, "")

                    Catch

                    End Try

                    Try

                        ' Property 3 may be missing or Nothing; the Catch leaves IDAccesso empty
                        ' for the message search below.
                        IDAccesso = IfNull(eventLogRecord.Properties(3).Value.ToString, "")

                    Catch

                    End Try

                    Dim OrigineNetwork As String = String.Empty
                    Dim PrendiLog As Boolean = False

                    ' In CercaNomeLog, mode 0 returns a display name and mode 1 returns text that
                    ' CBool turns into the login flag. Both modes receive the logon type resolved
                    ' above.
                    Try
                        'Prende il log che ha registrato l'evento
                        If InStr(Messaggio, "Login", CompareMethod.Binary) < 1 Then
                            nome = TransEvents.CercaNomeLog(Messaggio, eventLogRecord.ContainerLog, 0, EventId, LogonType)
                        End If
                        If String.IsNullOrEmpty(nome) And InStr(Messaggio, "Logoff", CompareMethod.Binary) < 1 Then
                            nome = TransEvents.CercaNomeLog(Messaggio, eventLogRecord.ContainerLog, 0, EventId, LogonType)
                        End If

                        'ricerca se set  login e logoff
                        IsLogin = CBool(TransEvents.CercaNomeLog(Messaggio, eventLogRecord.ContainerLog, 1, EventId, LogonType))

                        If userlog Is Nothing Then
                            userlog = String.Empty
                        End If
                    Catch ex As Exception
                        ' A failure here only logs the error; nome and IsLogin keep whatever was
                        ' found so far, and processing continues.
                        ScriviTxt("CercaNome " & ex.Message, "Reg")
                    End Try


                    If EventId = "4625" Then
                        ' These fixed indices have no Count check. A record with fewer properties
                        ' throws here, and the outer Catch logs it and drops the record.
                        OrigineNetwork = eventInstance.Properties(19).Value.ToString
                    ElseIf EventId = "4624" Then
                        OrigineNetwork = eventInstance.Properties(18).Value.ToString
                    End If

                    ' Each field tries the Italian label first and then the English one, matching
                    ' the language the message was rendered in. Only empty results move on to the
                    ' next key.
                    If String.IsNullOrEmpty(IDAccesso) Then IDAccesso = CercaInMessaggio(Messaggio, "idaccesso:", ":")
                    If String.IsNullOrEmpty(IDAccesso) Then IDAccesso = CercaInMessaggio(Messaggio, "logonid:", ":")
                    If String.IsNullOrEmpty(GuidAccesso) Then GuidAccesso = CercaInMessaggio(Messaggio, "guidaccesso:", ":")
                    If String.IsNullOrEmpty(GuidAccesso) Then GuidAccesso = CercaInMessaggio(Messaggio, "logonguid:", ":")

                    'NomePC
                    If String.IsNullOrEmpty(OrigineNetwork) Then OrigineNetwork = CercaInMessaggio(Messaggio, "workstationname:", ":").TrimEnd
                    If String.IsNullOrEmpty(OrigineNetwork) Then OrigineNetwork = CercaInMessaggio(Messaggio, "nomeworkstation:", ":").TrimEnd
                    ' "-" is a placeholder value and is cleared so that the network-address
                    ' searches below still run.
                    If OrigineNetwork = "-" Then OrigineNetwork = ""


                    ' The network address is used only when no workstation name was found, so a
                    ' name takes priority over an address.
                    If String.IsNullOrEmpty(OrigineNetwork) Then OrigineNetwork = CercaInMessaggio(Messaggio, "sourcenetworkaddress:", ":")
                    If String.IsNullOrEmpty(OrigineNetwork) Then OrigineNetwork = CercaInMessaggio(Messaggio, "sourcenetwork:", ":")
                    If String.IsNullOrEmpty(OrigineNetwork) Then OrigineNetwork = CercaInMessaggio(Messaggio, "indirizzoretediorigine:", ":")
                    If String.IsNullOrEmpty(OrigineNetwork) Then OrigineNetwork = CercaInMessaggio(Messaggio, "indirizzodirete:", ":")

                    OkLogin = 0
                    tipo_log = String.Empty

                    ' A positive login flag from CercaNomeLog is the starting point for the keep
                    ' decision.
                    If IsLogin Then PrendiLog = True

                    ' For the Security log, every ID except 4624 has its keep decision replaced by
                    ' IsLoginEvent, discarding the flag set just above.
                    If nomeLog.ToLower = "security" Then
                        'Sistema con Login e logoff

                        If EventId <> "4624" Then
                            PrendiLog = IsLoginEvent(EventId)

                            If nomeLog.ToLower <> "security" Then
                                IsLogin = True
                            End If
                        End If
                    End If

                    ' When no display name was found, the ID's stock description is used instead.
                    If String.IsNullOrEmpty(nome) Then nome = GetEventDescription(EventId)

                    ' CercaEccezioni receives the current decision and returns the new one; the
                    ' rules below can still override it.
                    PrendiLog = TransEvents.CercaEccezioni(EventId, IfNull(userlog, ""), OkLogin, IfNull(catfiltro, ""), Messaggio, PrendiLog)

                    ' For this ID the record is dropped when the process id equals "0x4" or the
                    ' account name contains "$". Both values are looked up in Italian first, then
                    ' in English.
                    If EventId = "4648" Then
                        Dim idprocesso As String = CercaInMessaggio(Messaggio, "idprocesso:", ":")
                        If String.IsNullOrEmpty(idprocesso) Then idprocesso = CercaInMessaggio(Messaggio, "processid:", ":")

                        Dim accountLogon As String = CercaInMessaggio(Messaggio, "nomeaccount:", ":")
                        If String.IsNullOrEmpty(accountLogon) Then accountLogon = CercaInMessaggio(Messaggio, "accountname:", ":")

                        If idprocesso = "0x4" OrElse accountLogon.ToLower.Contains("$") Then
                            PrendiLog = False
                        End If
                    End If

                    ' ActivityId is a nullable Guid; both a missing value and Guid.Empty become
                    ' "N/A".
                    Dim CorrelationId As String = If(eventInstance.ActivityId IsNot Nothing AndAlso eventInstance.ActivityId <> Guid.Empty, eventInstance.ActivityId.ToString(), "N/A")

                    Dim IsTracking As Boolean = False

                    Dim ProcessoEseguibile As String = String.Empty
                    Dim OrigineDominio As String = String.Empty
                    Dim OrigineAccount As String = String.Empty
                    Dim idLogon As String = String.Empty

                    Dim targetuser As String = String.Empty
                    Dim targetdomain As String = String.Empty
                    Dim targetaccount As String = String.Empty
                    Dim TargetID As String = String.Empty
                    Dim ProcessoId As String = String.Empty
                    Dim Processoname As String = String.Empty
                    Dim ProcessoNomeCompleto As String = String.Empty
                    Dim processocreatore As String = String.Empty
                    Dim nomeProcessoCreatore As String = String.Empty

                    ' Process creation and exit records are marked as tracking. The origin and
                    ' target fields are looked up with the same keys, so each pair receives the
                    ' same value from the message.
                    If EventId = "4688" OrElse EventId = "4689" Then
                        IsTracking = True

                        'idaccount
                        Dim idaccount As String = CercaInMessaggio(Messaggio, "idsicurezza:", ":")
                        If String.IsNullOrEmpty(idaccount) Then idaccount = CercaInMessaggio(Messaggio, "securityid:", ":")

                        OrigineDominio = CercaInMessaggio(Messaggio, "dominioaccount:", ":")
                        If String.IsNullOrEmpty(OrigineDominio) Then OrigineDominio = CercaInMessaggio(Messaggio, "accountdomain:", ":")

                        OrigineAccount = CercaInMessaggio(Messaggio, "nomeaccount:", ":")
                        If String.IsNullOrEmpty(OrigineAccount) Then OrigineAccount = CercaInMessaggio(Messaggio, "accountname:", ":")

                        'logonid
                        Dim logonid As String = CercaInMessaggio(Messaggio, "idaccesso:", ":")
                        If String.IsNullOrEmpty(logonid) Then logonid = CercaInMessaggio(Messaggio, "logonid:", ":")

                        TargetID = CercaInMessaggio(Messaggio, "idsicurezza:", ":")
                        If String.IsNullOrEmpty(TargetID) Then TargetID = CercaInMessaggio(Messaggio, "securityid:", ":")

                        targetdomain = CercaInMessaggio(Messaggio, "dominioaccount:", ":")
                        If String.IsNullOrEmpty(targetdomain) Then targetdomain = CercaInMessaggio(Messaggio, "accountdomain:", ":")

                        targetaccount = CercaInMessaggio(Messaggio, "nomeaccount:", ":")
                        If String.IsNullOrEmpty(targetaccount) Then targetaccount = CercaInMessaggio(Messaggio, "accountname:", ":")

                        idLogon = CercaInMessaggio(Messaggio, "idaccesso:", ":")
                        If String.IsNullOrEmpty(idLogon) Then idLogon = CercaInMessaggio(Messaggio, "logonid:", ":")


                        ProcessoId = CercaInMessaggio(Messaggio, "idnuovoprocesso:", ":")
                        If String.IsNullOrEmpty(ProcessoId) Then ProcessoId = CercaInMessaggio(Messaggio, "newprocessid:", ":")
                        If String.IsNullOrEmpty(ProcessoId) Then ProcessoId = CercaInMessaggio(Messaggio, "idprocesso:", ":")
                        If String.IsNullOrEmpty(ProcessoId) Then ProcessoId = CercaInMessaggio(Messaggio, "processid:", ":")


                        ProcessoNomeCompleto = CercaInMessaggio(Messaggio, "nomenuovoprocesso:", ":")

                        If String.IsNullOrEmpty(ProcessoNomeCompleto) Then
                            ' For the English and generic labels the search ends at "e:" or "o:"
                            ' rather than ':', and Replace strips any label text left at the front
                            ' of the result.
                            ProcessoNomeCompleto = CercaInMessaggio(Messaggio, "newprocessname:", "e:").Replace("newprocessname:", "")
                        End If

                        If String.IsNullOrEmpty(ProcessoNomeCompleto) Then
                            ProcessoNomeCompleto = CercaInMessaggio(Messaggio, "nomeprocesso:", "o:").Replace("nomeprocesso:", "")
                        End If

                        If String.IsNullOrEmpty(ProcessoNomeCompleto) Then
                            ProcessoNomeCompleto = CercaInMessaggio(Messaggio, "processname:", "e:").Replace("processname:", "")
                        End If

                        If Not String.IsNullOrEmpty(ProcessoNomeCompleto) Then Processoname = GetStringaLeft(ProcessoNomeCompleto, "\")


                        processocreatore = CercaInMessaggio(Messaggio, "idprocessocreatore:", ":")
                        If String.IsNullOrEmpty(processocreatore) Then processocreatore = CercaInMessaggio(Messaggio, "creatorprocessid:", ":")

                        nomeProcessoCreatore = CercaInMessaggio(Messaggio, "nomeprocessocreatore:", ":")
                        If String.IsNullOrEmpty(nomeProcessoCreatore) Then nomeProcessoCreatore = CercaInMessaggio(Messaggio, "creatorprocessname:", ":")

                        If Not String.IsNullOrEmpty(nomeProcessoCreatore) Then
                            Dim pathcreatore As String = GetStringaLeft(ProcessoNomeCompleto, "\")
                        End If

                        Dim TipoElevazione As String = CercaInMessaggio(Messaggio, "tipoelevazionetoken:", ":")
                        If String.IsNullOrEmpty(TipoElevazione) Then TipoElevazione = CercaInMessaggio(Messaggio, "tokenelevationtype:", ":")

                        ' This branch replaces PrendiLog outright, discarding every earlier
                        ' decision. It keeps the record unless the user contains "$" or is the
                        ' local service account, then lets CercaExeSistema decide on the process
                        ' name.
                        If userlog.Contains("$") Then
                            PrendiLog = False
                        Else
                            PrendiLog = True
                        End If

                        If userlog = "serviziolocale" OrElse userlog = "localservice" Then PrendiLog = False

                        PrendiLog = CercaExeSistema(Processoname, PrendiLog)
                        'comparare nomeprocesso mappa di ricerca .exe


                    End If

                    ' The timestamp goes through its current-culture string and back to Date,
                    ' which drops sub-second precision.
                    Dim mydate As Date = IfNull(eventLogRecord.TimeCreated.ToString, "")

                    ' These rules run in order after all the earlier ones, so each one overrides
                    ' what came before. The forced keeps for 4719, 4659 and 4740 can still be
                    ' cleared by the process and folder filters further down.
                    If EventId = "4634" AndAlso (nome = "Logoff: Rete" Or nome = "Logoff: Network") Then
                        PrendiLog = False
                    End If

                    If EventId = "4625" AndAlso InStr(Messaggio, "86400", CompareMethod.Binary) > 0 Then
                        PrendiLog = False
                    End If

                    If EventId = "4719" Then
                        'Audit
                        PrendiLog = True
                    End If

                    If EventId = "4659" OrElse EventId = "4740" Then
                        PrendiLog = True
                    End If

                    'filtro processi errati
                    Dim nomeEseguibile As String = ProcessoNomeCompleto

                    ' Only the lowercased file name is compared, so "C:\Windows\System32\cmd.exe"
                    ' is matched as "cmd.exe" against the fixed names and processiList.
                    If Not String.IsNullOrWhiteSpace(nomeEseguibile) Then
                        nomeEseguibile = Path.GetFileName(nomeEseguibile).ToLower()
                    End If

                    Dim nomeeseg As String

                    If nomeEseguibile <> "" Then
                        nomeeseg = EstraiNomeEseguibile(Messaggio).ToLower()
                    End If

                    If nomeEseguibile = "dfsrs.exe" OrElse nomeEseguibile = "dfsr.exe" OrElse nomeEseguibile = "winreupdateinstaller.exe" Then PrendiLog = False
                    ' processiList entries must equal the lowercased file name exactly; no
                    ' wildcard matching is done here.
                    If processiList.Any(Function(x) x = nomeEseguibile) Then
                        PrendiLog = False
                    End If

                    ' When no record id was available, the millisecond of TimeCreated (0 to 999)
                    ' stands in for it. Such ids are not unique.
                    If IDLong = 0 Then
                        IDLong = eventLogRecord.TimeCreated.Value.Millisecond
                    End If

                    ' File access IDs get their category and name overwritten. The folder and
                    ' target are read from property indices that depend on the ID, and a missing
                    ' property logs the error and leaves Folder empty.
                    If {"4663", "4656", "4670", "4659"}.Contains(EventId) Then
                        Dim Folder As String
                        catfiltro = "File System"
                        nome = "Login: File Access"
                        Folder = ""


                        Dim TipoTarget As String = ""
                        Dim nometarget As String = ""

                        Try
                            Folder = eventLogRecord.Properties(6).Value.ToString()
                            ' A 4656 holds its access list at 9 and its process at 15.
                            TipoTarget = eventLogRecord.Properties(If(EventId = "4656", 15, 11)).Value.ToString()
                            nometarget = eventLogRecord.Properties(If(EventId = "4656", 9, 8)).Value.ToString.TrimEnd
                        Catch ex As Exception
                            Folder = ""
                            ScriviTxt("Error Properties(6): " & ex.Message, "Reg")
                        End Try

                        ' Paths that contain the device-volume prefix are recategorised as
                        ' removable storage.
                        If Folder.Contains("\Device\HarddiskVolume") Then
                            catfiltro = "Removable Storage"
                            nome = "Login: Removable Access"
                        End If


                        'VERIFICA FILTRO ACCESSI FILE O CARTELLE
                        If cartelleList.Count > 0 Then
                            ' With a folder list configured, a record is kept only if Folder
                            ' matches one of the VB Like patterns, where *, ? and # are wildcards.
                            ' With an empty list every file access is kept. Either way, the
                            ' earlier decision for these IDs is replaced.
                            PrendiLog = cartelleList.Any(Function(x) Folder Like x)
                        Else
                            PrendiLog = True
                        End If

                        ' For file access the Origine and ProcessoNome fields are reused to carry
                        ' the folder and the target value.
                        If Folder <> "" Then
                            OrigineNetwork = Folder
                        End If

                        If TipoTarget <> "" Then
                            ProcessoNomeCompleto = TipoTarget
                        End If


                        ' Accesses through explorer.exe carrying these specific access codes are
                        ' dropped; the comparison lowercases the target so case does not matter.
                        If EventId = "4663" AndAlso Not String.IsNullOrEmpty(Folder) AndAlso nometarget = "%%1538" AndAlso InStr(TipoTarget.ToLower, "explorer.exe") > 0 Then
                            PrendiLog = False
                        End If

                        If EventId = "4663" AndAlso Not String.IsNullOrEmpty(Folder) AndAlso nometarget = "%%4416" AndAlso InStr(TipoTarget.ToLower, "explorer.exe") > 0 Then
                            PrendiLog = False
                        End If

                        If EventId = "4656" AndAlso Not String.IsNullOrEmpty(Folder) AndAlso nometarget = "%%1538" AndAlso InStr(TipoTarget.ToLower, "explorer.exe") > 0 Then
                            PrendiLog = False
                        End If


                        ' User names ending in "$" are excluded from file access logging.
                        If Right(userlog, 1) = "$" Then PrendiLog = False
                    End If

                    ' Users whose name contains these substrings are cleared and the record is
                    ' dropped, whatever was decided before.
                    If userlog <> String.Empty Then
                        If InStr(userlog, "dwm", CompareMethod.Binary) > 0 Then
                            IsLogin = False
                            PrendiLog = False
                            userlog = String.Empty
                        End If

                        If InStr(userlog, "umfd", CompareMethod.Binary) > 0 Then
                            IsLogin = False
                            PrendiLog = False
                            userlog = String.Empty
                        End If
                    End If

                    ' Field mapping is not one-to-one: Tipo holds the normalised message,
                    ' TargetUtente holds the security id, and TargetID holds the logon id. Message
                    ' keeps the original, unnormalised text.
                    If PrendiLog Then
                        Dim logData As New LogEventData With {
                            .EventRecord = eventInstance,
                            .IdEvento = EventId,
                            .DataOra = mydate,
                            .PC = MacchinaCorrente,
                            .Message = messaggioevento,
                            .UserLog = userlog,
                            .Tipo = Messaggio,
                            .ccat = catfiltro,
                            .CorrelationId = CorrelationId,
                            .LogonType = LogonType,
                            .IsTracking = IsTracking,
                            .Origine = OrigineNetwork,
                            .NomeLog = nome,
                            .OrigineDominio = OrigineDominio,
                            .OrigineAccount = OrigineAccount,
                            .IdAccesso = IDAccesso,
                            .ProcessoId = ProcessoId,
                            .ProcessoNome = ProcessoNomeCompleto,
                            .TargetUtente = TargetID,
                            .TargetDominio = targetdomain,
                            .TargetAccount = targetaccount,
                            .TargetID = idLogon,
                            .RecordId = IDLong.ToString,
                            .Filename = ""
                        }

                        ' bufferLock serialises access to bufferEventi. Reaching 200 entries
                        ' flushes the buffer inside the lock, and the flush timer is reset after
                        ' every add.
                        SyncLock bufferLock
                            If PrendiLog Then
                                bufferEventi.Add(logData)
                                If bufferEventi.Count >= 200 Then
                                    FlushBuffer()
                                End If
                                ResetFlushTimer()
                            End If
                        End SyncLock
                    End If


                End If
            End If
        Catch ex As Exception
            ' Only this record is lost; PrendiMacchina's read loop goes on with the next one.
            ScriviTxt("ERR| ProcessaEvento: " & ex.Message, "Reg")
        End Try
    End Sub

    ''' <summary>
    ''' Parses with the current culture, which matches how PrendiMacchina stores the value. A failed
    ''' parse returns MinValue, so the query then asks for every record in the log.
    ''' </summary>
    Private Shared Function ConvertiData(ByVal dataStr As String) As DateTime

        Dim dataConvertita As DateTime
        If DateTime.TryParse(dataStr, dataConvertita) Then
            ' Conversione riuscita
            Return dataConvertita
        Else
            ' Gestisci l'errore di conversione, ad esempio assegnando un valore predefinito
            Return DateTime.MinValue
        End If

    End Function

    ''' <summary>
    ''' Format's ':' is the culture's time separator, so on cultures that use '.' the Replace
    ''' restores ':'. The week is CInt(DayOfYear / 7) + 1 with banker's rounding: day 3 gives 0.43,
    ''' which rounds to 0, so week 1; day 4 gives 0.57, which rounds to 1, so week 2. The origin is
    ''' cut to its first 50 characters.
    ''' </summary>
    Public Shared Sub ScriviXml(id As String, cat As String, tipo As String, orig As String, pc As String, utente As String, d As Date, mess As String, nome As String, IsLogin As Byte, IsAdmin As Byte, NomeAdmin As String, idaccesso As String, EventRecord As String, cID As String, lType As Integer, fname As String)
        Dim dat As String = Format(d, "yyyy-MM-dd HH:mm:ss").Replace(".", ":")
        Dim mese As Integer = d.Month
        Dim anno As Integer = d.Year
        Dim settimana As Integer = CInt(d.DayOfYear / 7) + 1
        Dim giono As Integer = d.Day

        VaieCripta(id, cat, tipo, Left(orig, 50), pc, utente, dat, mess, nome, CStr(IsLogin), CStr(IsAdmin), NomeAdmin, idaccesso, mese, anno, settimana, giono, EventRecord, cID, lType, fname)

    End Sub

    ''' <summary>
    ''' Builds the same date parts and the same 50-character origin as ScriviXml, and also passes
    ''' the destination and page count on to the print writer.
    ''' </summary>
    Public Shared Sub ScriviPrt(id As String, cat As String, tipo As String, orig As String, pc As String, utente As String, d As Date, mess As String, nome As String, IsLogin As Byte, IsAdmin As Byte, NomeAdmin As String, idaccesso As String, EventRecord As Integer, Destinazione As String, Pagine As Integer, fname As String)
        Dim dat As String = Format(d, "yyyy-MM-dd HH:mm:ss").Replace(".", ":")
        Dim mese As Integer = d.Month
        Dim anno As Integer = d.Year
        Dim settimana As Integer = CInt(d.DayOfYear / 7) + 1
        Dim giono As Integer = d.Day

        VaieCriptaPrt(id, cat, tipo, Left(orig, 50), pc, utente, dat, mess, nome, CStr(IsLogin), CStr(IsAdmin), NomeAdmin, idaccesso, mese, anno, settimana, giono, EventRecord, Destinazione, Pagine, fname)

    End Sub

    ''' <summary>
    ''' Passes the Date itself rather than a formatted string, together with the same month, year,
    ''' week and day parts computed as in ScriviXml.
    ''' </summary>
    Public Shared Sub ScriviTRack(id As String, cat As String, pc As String, OrigineUtente As String, OrigineDominio As String, OrigineAccount As String, OrigineID As String, ProcessoId As String, ProcessoNome As String, ProcessoEseguibile As String, CreazioneId As String, CreazioneNome As String, TargetUtente As String, TargetDominio As String, TargetAccount As String, TargetID As String, etoken As String, d As Date, mess As String, NomeLog As String, CommandLine As String, fname As String)

        Dim mese As Integer = d.Month
        Dim anno As Integer = d.Year
        Dim settimana As Integer = CInt(d.DayOfYear / 7) + 1
        Dim giono As Integer = d.Day

        CriptaTrack(id, cat, pc, OrigineUtente, OrigineDominio, OrigineAccount, OrigineID, ProcessoId, ProcessoNome, ProcessoEseguibile, CreazioneId, CreazioneNome, TargetUtente, TargetDominio, TargetAccount, TargetID, etoken, d, mess, NomeLog, CommandLine, mese, anno, settimana, giono, fname)
    End Sub


#End Region


End Class
