Imports System.Text.RegularExpressions
Imports System.Diagnostics.Eventing.Reader
Imports Blog.Localizer

''' <summary>
''' Holds one security log record in readable form. PopolaDati fills it from an EventRecord. The
''' Shared helpers read fields straight from an EventRecord, so they can be used without an
''' instance.
''' </summary>
Public Class LogEventData
    ''' <summary>
    ''' Evento Raw letto
    ''' </summary>
    Public Property EventRecord As EventRecord

    ''' <summary>
    ''' ID dell'evento
    ''' </summary>
    Public Property IdEvento As String

    ''' <summary>
    ''' Data e ora dell'evento
    ''' </summary>
    Public Property DataOra As Date

    ''' <summary>
    ''' Nome del personal computer dove è stato generato l'evento
    ''' </summary>
    Public Property PC As String

    ''' <summary>
    ''' Dettagli dell'evento
    ''' </summary>
    Public Property Message As String

    ''' <summary>
    ''' Utente connesso al sistema
    ''' </summary>
    Public Property UserLog As String

    ''' <summary>
    ''' tipo: Errore, avviso, info
    ''' </summary>
    Public Property Tipo As String

    ''' <summary>
    ''' Categoria dell'evento
    ''' </summary>
    Public Property ccat As String

    ''' <summary>
    ''' Correlation ID per tracciare eventi collegati (e.g. 4688 -> 4689)
    ''' </summary>
    Public Property CorrelationId As String

    ''' <summary>
    ''' Tipo di accesso (Id evento 4624 e 4625)
    ''' </summary>
    Public Property LogonType As Integer

    ''' <summary>
    ''' Seganala che l'evento può essere tracciato con Correlation ID
    ''' </summary>
    Public Property IsTracking As Boolean

    ''' <summary>
    ''' Origine dell'evento
    ''' </summary>
    Public Property Origine As String

    ''' <summary>
    ''' Nome del log dell'evento
    ''' </summary>
    Public Property NomeLog As String

    ''' <summary>
    ''' Origine dominio utente collegato al sitema
    ''' </summary>
    Public Property OrigineDominio As String

    ''' <summary>
    ''' Origine account utente collegato al sitema
    ''' </summary>
    Public Property OrigineAccount As String

    ''' <summary>
    ''' Origine ID utente collegato al sitema
    ''' </summary>
    Public Property OrigineID As String

    ''' <summary>
    ''' Id dell'accesso utente
    ''' </summary>
    Public Property IdAccesso As String

    ''' <summary>
    ''' PID Processo/Servizio
    ''' </summary>
    Public Property ProcessoId As String

    ''' <summary>
    ''' Nome Processo/Servizio
    ''' </summary>
    Public Property ProcessoNome As String

    ''' <summary>
    ''' Eseguibile Processo/servizio
    ''' </summary>
    Public Property ProcessoEseguibile As String

    ''' <summary>
    ''' Creatore processo PID
    ''' </summary>
    Public Property CreazioneId As String

    ''' <summary>
    ''' Creatore processo nome
    ''' </summary>
    Public Property CreazioneNome As String

    ''' <summary>
    ''' Token id evento 4688
    ''' </summary>
    Public Property Token As String

    ''' <summary>
    ''' Riga di comando evento 4688
    ''' </summary>
    Public Property CommandLine As String

    ''' <summary>
    ''' Nome utente che si sta loggando
    ''' </summary>
    Public Property TargetUtente As String

    ''' <summary>
    ''' Dominio dell'utente che si sta loggando
    ''' </summary>
    Public Property TargetDominio As String

    ''' <summary>
    ''' Account utente che si sta loggando
    ''' </summary>
    Public Property TargetAccount As String

    ''' <summary>
    ''' ID dell'utente che si sta loggando
    ''' </summary>
    Public Property TargetID As String

    ''' <summary>
    ''' ID evento
    ''' </summary>
    Public Property RecordId As String

    ''' <summary>
    ''' Nome eseguibile
    ''' </summary>
    Public Property Filename As String

    ''' <summary>
    ''' Estrae i dati relativi ad uno specifico evento
    ''' </summary>
    ''' <param name="eventRecord"></param>
    Public Sub PopolaDati(ByVal eventRecord As EventRecord)
        'Carica il dato RAW
        Me.EventRecord = eventRecord

        'Legge l'ID dell'evento e l'associa
        IdEvento = eventRecord.Id.ToString
        'Legge la data dell'evento
        DataOra = eventRecord.TimeCreated.Value
        'Legge e arricchisce il nome del PC
        PC = eventRecord.MachineName
        'Legge il messaggio dell'evento
        Message = eventRecord.FormatDescription()
        'Legge il tipo dell'evento
        Tipo = eventRecord.LevelDisplayName
        'Legge e arricchisce la categoria dell'evento
        ccat = OttieniCategoriaAttivita(eventRecord.Task, Tipo)
        'Legge il corralationID
        CorrelationId = If(eventRecord.ActivityId <> Guid.Empty, eventRecord.ActivityId.ToString(), "N/A")
        'Legge il Provider dell'evento
        Origine = eventRecord.ProviderName
        'Legge il recordid dell'evento
        RecordId = eventRecord.RecordId.ToString
        'Normalizza l'ID e determina il nome del log
        NomeLog = GetEventDescription(IdEvento)
        'Se il dato non è presente
        If NomeLog = "" Then NomeLog = "Security"
        'Cerca l'utente associato all'evento
        UserLog = GetUserLogFromEvent(eventRecord)
        'Cerca il tipo di accesso
        If IdEvento = "4624" AndAlso eventRecord.Properties.Count > 8 Then
            ' Logon type is at index 8 for 4624. If TryParse fails it sets LogonType to 0, not -1
            ' as GetLogonTypeFromEvent returns. Any other ID leaves LogonType at its current
            ' value.
            'Prova a fare il parsing
            Integer.TryParse(eventRecord.Properties(8).Value.ToString(), LogonType)
        End If
        'Cerca il tipo di accesso
        If IdEvento = "4625" AndAlso eventRecord.Properties.Count > 10 Then
            ' For 4625 the logon type is at index 10, because the failure event has a different
            ' layout from 4624.
            'Prova a fare il parsing
            Integer.TryParse(eventRecord.Properties(10).Value.ToString(), LogonType)
        End If
        'Cerca gli eventi tracciabili con Correlation ID
        If IdEvento = "4688" Or IdEvento = "4689" Then
            ' IsTracking is only ever set to True here, never cleared. It is correct only on a
            ' fresh instance, where it starts as False.
            IsTracking = True
        End If
    End Sub

    ''' <summary>
    ''' Recupera il nome dell'utente che ha generato un evento specifico dalle Properties di EventRecord.
    ''' </summary>
    ''' <param name="eventRecord">EventRecord contenente l'evento.</param>
    ''' <returns>Nome utente associato all'evento o una stringa vuota se non trovato.</returns>
    Public Shared Function GetUserLogFromEvent(eventRecord As EventRecord) As String
        ' Any exception is logged under "RegSecurity" and then falls through to the final
        ' empty-string return, so callers never see an exception from here.
        Try
            ' Controlla che ci siano proprietà nell'evento
            If eventRecord.Properties.Count = 0 Then Return ""
            ' Determina gli indici delle proprietà in base all'ID dell'evento
            Dim eventId As String = eventRecord.Id.ToString()
            ' The ID is compared as a string here, while GetEventProperty compares the numeric Id.
            Select Case eventId
                ' Both the success and failure logon events keep the target user name at index 5.
                Case "4624", "4625"
                    ' Evento 4624 (Logon): Nome utente è alla sesta posizione
                    If eventRecord.Properties.Count > 5 Then
                        Return eventRecord.Properties(5).Value.ToString()
                    End If
                ' For these IDs the user name is at index 1. Each index is guarded by a Count
                ' check, so a short record returns "" instead of throwing.
                Case "4634", "4647", "4648", "4688", "4800", "4801", "4778", "4779"
                    ' Evento 4634 o 4647 (Logoff), 4648 (Credential Validation), 4688 (Process Creation): Nome utente è alla seconda posizione
                    If eventRecord.Properties.Count > 1 Then
                        Return eventRecord.Properties(1).Value.ToString()
                    End If
                ' Account lockout keeps the user name at index 0, unlike the other account events.
                Case "4740"
                    ' Evento 4740 (Account Locked): Nome utente è alla prima posizione
                    If eventRecord.Properties.Count > 0 Then
                        Return eventRecord.Properties(0).Value.ToString()
                    End If
                ' Same index as the group above. It is kept as its own Case for the
                ' account-management IDs.
                Case "4723", "4724", "4738", "4732"
                    ' Eventi 4723, 4724, 4738, 4732 (Gestione account): Nome utente è alla seconda posizione
                    If eventRecord.Properties.Count > 1 Then
                        Return eventRecord.Properties(1).Value.ToString()
                    End If
                ' Only IDs not listed above fall back to the message text. A listed ID with too
                ' few properties skips this and returns an empty string.
                Case Else
                    ' Fallback: Usa il messaggio dell'evento per recuperare il nome utente
                    Dim user As String = GetUserFromMessage(eventRecord.FormatDescription())
                    'Cerca il dato
                    If user <> "" Then Return user
            End Select
        Catch ex As Exception
            ' Log dell'errore (opzionale)
            ScriviTxt("ERR| " & Traduzioni.Traduci("rt.errore.utente", m_LinguaAttiva) & ex.Message, "RegSecurity")
        End Try
        ' Reached when nothing matches, when the properties are too few, or after an exception.
        Return ""
    End Function

    ''' <summary>
    ''' Recupera il nome utente dal messaggio dell'evento.
    ''' </summary>
    ''' <param name="message">Messaggio esteso dell'evento.</param>
    ''' <returns>Nome utente trovato nel messaggio o una stringa vuota se non trovato.</returns>
    Private Shared Function GetUserFromMessage(message As String) As String
        ' Patterns are tried in array order and the first match wins. (\S+) stops at the first
        ' whitespace, so "Account Name:   SYSTEM" gives "SYSTEM". Only the first occurrence in the
        ' message is used.
        Try

            ' Array di espressioni regolari multilingua
            Dim patterns As String() = {
            "Nome account:\s*(\S+)",        ' Italiano
            "Account Name:\s*(\S+)",        ' Inglese
            "Nombre de cuenta:\s*(\S+)",    ' Spagnolo
            "Nom du compte:\s*(\S+)",       ' Francese
            "Kontoname:\s*(\S+)"            ' Tedesco
        }
            ' Itera tra tutte le espressioni regolari
            For Each pattern As String In patterns
                ' If message is Nothing, Regex.Match throws. The Catch below logs it and the
                ' function returns "".
                Dim match As Match = Regex.Match(message, pattern, RegexOptions.IgnoreCase)
                If match.Success Then
                    ' Restituisce il nome utente se trovato
                    Return match.Groups(1).Value
                End If
            Next
        Catch ex As Exception
            ' Log dell'errore (opzionale)
            ScriviTxt("ERR| " & Traduzioni.Traduci("rt.errore.parsing", m_LinguaAttiva) & ex.Message, "RegSecurity")
        End Try

        ' An empty string means no pattern matched or parsing failed.
        Return "" ' Nessun nome utente trovato
    End Function
    ''' <summary>
    ''' Cerca lo tipo di accesso al sistema
    ''' </summary>
    ''' <param name="eventRecord">Evento da elaborare</param>
    ''' <returns></returns>
    Public Shared Function GetLogonTypeFromEvent(eventRecord As EventRecord) As Integer
        'Prova a cercare l'utente collegato
        Try
            ' Verifica che l'evento contenga proprietà sufficienti
            Dim tipoAccesso As Integer
            'Posizione del tipo di accesso: 8 per l'evento 4624, 10 per l'evento 4625
            Dim indice As Integer = If(eventRecord.Id = 4625, 10, 8)
            ' The index is picked before the ID is checked. For any ID other than 4624 or 4625 the
            ' condition fails and -1 is returned. AndAlso makes sure the Count check runs before
            ' the property is read.
            If (eventRecord.Id = 4624 Or eventRecord.Id = 4625) AndAlso eventRecord.Properties.Count > indice AndAlso Integer.TryParse(eventRecord.Properties(indice).Value.ToString(), tipoAccesso) Then
                Return tipoAccesso
            End If
        Catch ex As Exception
            ' Log dell'errore (opzionale)
            ScriviTxt("ERR| " & Traduzioni.Traduci("rt.errore.logontype", m_LinguaAttiva) & ex.Message, "RegSecurity")
        End Try
        ' Valore di fallback se non è possibile determinare il tipo
        Return -1
    End Function

    ''' <summary>
    ''' Recupera una proprietà dell'evento in modo dinamico.
    ''' </summary>
    Public Shared Function GetEventProperty(eventRecord As EventRecord, propertyName As String) As String
        ' Errors are logged and the function returns "". A property whose Value is Nothing comes
        ' back as Nothing through ?.ToString(), not as "".
        Try
            ' Verifica che l'evento contenga proprietà sufficienti
            If eventRecord.Properties.Count = 0 Then Return ""
            'Carica la proprietà Properties
            Dim props = eventRecord.Properties
            'Nome della proprietà richiesta in minuscolo
            Dim nomeProprieta As String = propertyName.ToLower()
            'Legge la proprietà richiesta
            Select Case eventRecord.Id
                Case 4800
                    ' propertyName was lowercased, so "AccountName" and "accountname" pick the
                    ' same branch.
                    Select Case nomeProprieta
                        Case "accountname"
                            ' Index 0 holds the SID; the user name follows at index 1.
                            If props.Count > 1 Then Return props(1).Value?.ToString()
                        Case "accountdomain"
                            If props.Count > 2 Then Return props(2).Value?.ToString()
                        Case "logonid"
                            If props.Count > 3 Then Return props(3).Value?.ToString()
                    End Select
                Case 4624
                    Select Case nomeProprieta
                        Case "accountname"
                            If props.Count > 5 Then Return props(5).Value?.ToString()
                        Case "accountdomain"
                            If props.Count > 6 Then Return props(6).Value?.ToString()
                        Case "logonid"
                            If props.Count > 7 Then Return props(7).Value?.ToString()
                    End Select
                ' 4688 and 4689 share the creator's account at 1–3; 4689 keeps its process at 5–6,
                ' and 4688 has the target's account at 9–12.
                Case 4688, 4689
                    ' Gestione proprietà per 4688 e 4689
                    Select Case nomeProprieta
                        Case "processid"
                            Dim p As Integer = If(eventRecord.Id = 4689, 5, 7)
                            If props.Count > p Then Return props(p).Value?.ToString()
                        Case "processname"
                            Dim p As Integer = If(eventRecord.Id = 4689, 6, 13)
                            If props.Count > p Then Return props(p).Value?.ToString()
                        Case "accountdomain"
                            If props.Count > 2 Then Return props(2).Value?.ToString()
                        Case "accountname"
                            If props.Count > 1 Then Return props(1).Value?.ToString()
                        Case "logonid"
                            If props.Count > 3 Then Return props(3).Value?.ToString()
                        Case "targetusername"
                            If props.Count > 10 Then Return props(10).Value?.ToString()
                        Case "targetdomainname"
                            If props.Count > 11 Then Return props(11).Value?.ToString()
                        Case "targetaccount"
                            If props.Count > 9 Then Return props(9).Value?.ToString()
                        Case "targetlogonid"
                            If props.Count > 12 Then Return props(12).Value?.ToString()
                    End Select
                ' These object-access events share one layout. Only this group passes processname
                ' through GetStringaLeft with "\". The others return the raw value.
                Case 4656, 4659, 4663, 4670
                    'Eventi con la stessa struttura dei dati
                    Select Case nomeProprieta
                        Case "accountdomain"
                            If props.Count > 2 Then Return props(2).Value?.ToString()
                        Case "accountname"
                            If props.Count > 1 Then Return props(1).Value?.ToString()
                        Case "logonid"
                            If props.Count > 3 Then Return props(3).Value?.ToString()
                        Case "processid"
                            If props.Count > 10 Then Return props(10).Value?.ToString()
                        Case "processname"
                            If props.Count > 11 Then Return GetStringaLeft(props(11).Value?.ToString(), "\")
                    End Select
                ' Only 4648 exposes network fields: ipaddress at 12 and ipport at 13.
                Case 4648
                    ' Gestione proprietà per 4648
                    Select Case nomeProprieta
                        Case "accountname"
                            If props.Count > 1 Then Return props(1).Value?.ToString()
                        Case "accountdomain"
                            If props.Count > 2 Then Return props(2).Value?.ToString()
                        Case "logonid"
                            If props.Count > 3 Then Return props(3).Value?.ToString()
                        Case "targetusername"
                            If props.Count > 5 Then Return props(5).Value?.ToString()
                        Case "targetdomainname"
                            If props.Count > 6 Then Return props(6).Value?.ToString()
                        Case "processid"
                            If props.Count > 10 Then Return props(10).Value?.ToString()
                        Case "processname"
                            If props.Count > 11 Then Return props(11).Value?.ToString()
                        Case "ipaddress"
                            If props.Count > 12 Then Return props(12).Value?.ToString()
                        Case "ipport"
                            If props.Count > 13 Then Return props(13).Value?.ToString()
                    End Select
            End Select
        Catch ex As Exception
            ' Log dell'errore (opzionale)
            ScriviTxt("ERR| " & Traduzioni.Traduci("rt.errore.recupero", m_LinguaAttiva) & ex.Message, "RegSecurity")
        End Try
        ' Returned for an unknown event ID, an unknown property name, too few properties, or after
        ' a logged exception.
        Return ""
    End Function
End Class
