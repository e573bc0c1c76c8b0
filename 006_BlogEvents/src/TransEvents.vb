' Turns event-log message text into display values: a user name, status and failure-reason codes,
' a logon-type number, a localized description of the event and a True/False decision for it.
' Values are read in two ways. CercaInMessaggio, helped by GetStringa and GetStringaLeft, cuts a
' value out of the line holding a label written without spaces, while the regular-expression
' methods match labels in several languages. CercaNomeLog gets the logon type from
' EstraiTipoDiAccesso unless the caller passes one, and CercaMotivoErrore returns "%%" codes in
' the form TraduciErrore maps. Every translated text comes from Traduzioni.Traduci with the
' language in m_LinguaAttiva, which is read once from config.xml when the class is first used and
' then kept for the life of the process.
Imports System.Text.RegularExpressions
Imports BLogServiceRT
Imports Blog.Localizer

Public Class TransEvents
    ''' <summary>
    ''' Built from AppContext.BaseDirectory, so the file is looked up in the application's base
    ''' folder whatever the current working directory is; CR on the next line is created from this
    ''' path.
    ''' </summary>
    Public Shared ReadOnly FileConfigurazione As String = System.IO.Path.Combine(AppContext.BaseDirectory, "config.xml")
    ''' <summary>
    ''' Shared field initializers run in declaration order, so CR exists before m_LinguaAttiva reads
    ''' it. If this line moved below m_LinguaAttiva, LinguaAttiva would call into a Nothing CR, its
    ''' Catch would swallow the exception, and the language would quietly become "it".
    ''' </summary>
    Private Shared CR As New ConfigManager(FileConfigurazione, True)
    ''' <summary>
    ''' Captured once, when the class is initialized, and passed to every Traduzioni.Traduci call
    ''' here, so all translations in a process use one language even if config.xml is edited later.
    ''' </summary>
    Private Shared m_LinguaAttiva As String = LinguaAttiva

    ''' <summary>
    ''' Returns the value on the line where voce first appears. Both texts are lowercased, the
    ''' message is taken from the label to its end, cut at the first carriage return, and then only
    ''' what follows the last chiave character is kept. Example: for "x", CR, "accountname:bob", CR,
    ''' "domain:y" with voce "accountname:" and chiave ":", the line is "accountname:bob" and the
    ''' result is "bob". The result is always lowercase, and whitespace after the colon stays in it.
    ''' </summary>
    Private Shared Function CercaInMessaggio(ByVal messaggio As String, ByVal voce As String, ByVal chiave As String) As String
        ' A Nothing message or label gives an empty string instead of an exception, which lets
        ' callers feed one call's output straight into the next.
        If messaggio Is Nothing Then Return String.Empty
        If voce Is Nothing Then Return String.Empty

        Dim result As String = String.Empty
        ' Lowercasing both sides makes the label match ignore case, but every other character must
        ' match exactly.
        Dim textLower As String = messaggio.ToLower()
        Dim voceLower As String = voce.ToLower()

        If textLower.Contains(voceLower) Then
            Dim index As Integer = textLower.IndexOf(voceLower)
            If index >= 0 Then
                ' From here on, the text is the lowercased message starting at the label, so the
                ' label opens the line that GetStringa cuts.
                Dim substring As String = textLower.Substring(index)
                ' GetStringa stops at the first vbCr, so only the line that holds the label is
                ' read; text separated only by line feeds counts as a single line.
                Dim str As String = GetStringa(substring, vbCr)
                str = If(str Is Nothing, String.Empty, str)
                ' With a one-character chiave this keeps the text after its last occurrence; with
                ' a longer chiave no single character can equal it, so the whole line comes back
                ' unchanged.
                result = GetStringaLeft(str, chiave)

                ' An empty result means the label line ends with chiave, as a section header such
                ' as "newlogon:" does. The rest of the message from the label on is then returned,
                ' so that a second call can look for a field inside that section; CercaUserLog's
                ' paired searches depend on this.
                If String.IsNullOrEmpty(result) Then
                    result = substring
                End If
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Nothing, DBNull.Value and any value whose ToString is empty all return valorenull;
    ''' LinguaAttiva uses this to get its default language.
    ''' </summary>
    Private Shared Function IfNull(ByVal valore As Object, Optional ByVal valorenull As String = "") As String
        If valore Is Nothing OrElse valore Is DBNull.Value OrElse valore.ToString = String.Empty Then
            Return valorenull
        Else
            Return valore.ToString()
        End If
    End Function
    ''' <summary>
    ''' Copies characters from the start of testo up to, but not including, the first one equal to
    ''' FinoA, or the whole text when FinoA never appears. FinoA is compared with one character at a
    ''' time, so only a one-character FinoA can stop the scan. Example: "ab", CR, "cd" with vbCr
    ''' gives "ab"; a text that begins with FinoA gives an empty string.
    ''' </summary>
    Private Shared Function GetStringa(ByVal testo As String, ByVal FinoA As String) As String
        ' VB treats Nothing as equal to "", so a Nothing text or delimiter also returns an empty
        ' string here without scanning.
        If testo = "" Then Return ""
        If FinoA = "" Then Return ""


        Dim i As Integer
        Dim l As Integer
        Dim r As String
        Dim t As String
        i = 1
        l = Len(testo)
        r = ""
        t = Mid(testo, i, 1)
        ' t still holds the character read on the previous pass, so once FinoA is read the loop
        ' tests it, exits, and never appends the delimiter.
        While i <= l And t <> FinoA
            t = Mid(testo, i, 1)
            If t <> FinoA Then
                r = r & t
            End If
            i = i + 1
        End While
        Return r

    End Function
    ''' <summary>
    ''' Mirror of GetStringa that works from the right: it prepends characters from the end until it
    ''' meets FinoA, so it returns what follows the last FinoA. Example: "c:\dir\file.ps1" with "\"
    ''' gives "file.ps1". When FinoA is absent or longer than one character, the whole text is
    ''' returned; a text ending in FinoA gives an empty string.
    ''' </summary>
    Private Shared Function GetStringaLeft(ByVal testo As String, ByVal FinoA As String) As String
        If testo = "" Then Return ""
        If FinoA = "" Then Return ""


        Dim i As Integer
        Dim l As Integer
        Dim r As String
        Dim t As String
        i = 1
        l = Len(testo)
        r = ""
        ' Seeded with the last character so that a text ending in FinoA skips the loop and returns
        ' an empty string at once.
        t = Mid(testo, l, 1)
        While l >= i And t <> FinoA
            t = Mid(testo, l, 1)
            If t <> FinoA Then
                r = t & r
            End If
            l = l - 1
        End While
        Return r

    End Function

    ''' <summary>
    ''' Reads the Lingua entry each time it is accessed, but in this class it is read only once, to
    ''' initialize m_LinguaAttiva. An empty value, a DBNull or any exception from the configuration
    ''' reader gives "it".
    ''' </summary>
    Private Shared ReadOnly Property LinguaAttiva As String     'es. it / en
        Get
            Try
                Return IfNull(CR.LeggiValoreConfig("Lingua"), "it")
            Catch ex As Exception
                Return "it"
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Tries the keys in a fixed order and stops at the first non-empty result, so more specific
    ''' keys must come first. The CercaInMessaggio keys contain no spaces, so they only match text
    ''' with its spaces removed. A non-empty userlog skips the search but still goes through the "-"
    ''' and SYSTEM check at the end. messaggio must not be Nothing once the regex fallback is reached.
    ''' </summary>
    Public Shared Function CercaUserLog(ByVal userlog As String, ByVal messaggio As String) As String
        Dim status As String = String.Empty

        ' Each later search runs only while userlog is still empty, so the first search that finds
        ' a value wins.
        If String.IsNullOrEmpty(userlog) Then
            ' The first call returns the message from the "newlogon:" section on, and the second
            ' reads the account name inside that section. The name under the new-logon section is
            ' therefore preferred over an account name that appears earlier in the message. If the
            ' first call finds nothing, the second gets an empty string and also returns empty.
            userlog = CercaInMessaggio(messaggio, "newlogon:", ":")
            userlog = CercaInMessaggio(userlog, "accountname:", ":")
        End If

        If String.IsNullOrEmpty(userlog) Then
            ' This first label has no colon. A whole section is passed on only when its line
            ' happens to end in a colon; otherwise the second call searches just that one line.
            userlog = CercaInMessaggio(messaggio, "anaccountwasloggedoff", ":")
            userlog = CercaInMessaggio(userlog, "accountname:", ":")
        End If

        ' From here on, single-label searches read the first line that holds the label anywhere in
        ' the message, with no section narrowing.
        If String.IsNullOrEmpty(userlog) Then userlog = CercaInMessaggio(messaggio, "nombredecuenta:", ":")
        If String.IsNullOrEmpty(userlog) Then userlog = CercaInMessaggio(messaggio, "kontoname:", ":")  'Tedesco

        If String.IsNullOrEmpty(userlog) Then userlog = CercaInMessaggio(messaggio, "clientusername:", ":")
        If String.IsNullOrEmpty(userlog) Then userlog = CercaInMessaggio(messaggio, "username:", ":")
        If String.IsNullOrEmpty(userlog) Then userlog = CercaInMessaggio(messaggio, "accountname:", ":")
        If String.IsNullOrEmpty(userlog) Then
            userlog = CercaInMessaggio(messaggio, "nuovoaccesso:", ":")
            userlog = CercaInMessaggio(userlog, "nomeaccount:", ":")
        End If

        ' These pairs read the account from a section about used credentials. The field label
        ' differs between pairs, and each pair runs only if the result is still empty.
        If String.IsNullOrEmpty(userlog) Then
            userlog = CercaInMessaggio(messaggio, "accountdicuisonostateutilizzatelecredenziali:", ":")
            userlog = CercaInMessaggio(userlog, "nomeaccount:", ":")
        End If

        If String.IsNullOrEmpty(userlog) Then
            userlog = CercaInMessaggio(messaggio, "userwhosecredentialswereused:", ":")
            userlog = CercaInMessaggio(userlog, "targetusername:", ":")
        End If

        If String.IsNullOrEmpty(userlog) Then
            userlog = CercaInMessaggio(messaggio, "accountwhosecredentialswereused:", ":")
            userlog = CercaInMessaggio(userlog, "accountname:", ":")
        End If

        If String.IsNullOrEmpty(userlog) Then userlog = CercaInMessaggio(messaggio, "nomeaccount:", ":")
        If String.IsNullOrEmpty(userlog) Then userlog = CercaInMessaggio(messaggio, "nomeutente:", ":")
        ' CercaInMessaggio results are lowercase, so an uppercase "N/D" can only come from the
        ' caller's userlog. When "userid:" is absent this replaces it with an empty string, which
        ' then sends control on to the regex fallback.
        If String.IsNullOrEmpty(userlog) OrElse userlog = "N/D" Then
            userlog = CercaInMessaggio(messaggio, "userid:", ":")
        End If

        'Correzione dovuta ai nuovi eventlog per macchine non join nel domino
        'usare delle regular expression per catturare tutti i casi rimasti:
        If String.IsNullOrEmpty(userlog) Then


            ' Whitespace after the colon is optional and the value stops at the first whitespace,
            ' so "AccountName:  bob" gives "bob". Because IgnoreCase only affects matching, the
            ' captured value keeps its case from the message, unlike the lowercase results above.
            Dim pattern() As String = {
               "nomeaccount:\s*(\S+)",
               "accountname:\s*(\S+)",
               "nombredecuenta:\s*(\S+)",
               "kontoname:\s*(\S+)",
               "nomeutente:\s*(\S+)",
               "accountname:\s*(\S+)",
               "targetusername:\s*(\S+)"
            }

            ' Patterns are tried in array order, and each one sees only its first occurrence in
            ' the message. So the first pattern that matches anywhere decides, not the label that
            ' comes first in the text.
            For Each regexPattern As String In pattern
                Dim corrispondenza As Match = Regex.Match(messaggio, regexPattern, RegexOptions.IgnoreCase)

                If corrispondenza.Success Then
                    userlog = corrispondenza.Groups(1).Value
                    Exit For
                End If
            Next
        End If
        ' Trim lets a padded placeholder count too. The value is then cleared and the message is
        ' searched again, so if no other name turns up the method returns an empty string instead
        ' of the placeholder.
        If userlog.Trim = "-" OrElse userlog.Trim.Equals("SYSTEM", StringComparison.OrdinalIgnoreCase) OrElse String.IsNullOrEmpty(userlog) Then
            userlog = String.Empty
            ' Each pattern yields only its first match. When the first "accountname:" value is
            ' "-", the loop moves on to the next pattern rather than to a later "accountname:"
            ' field.
            Dim pattern() As String = {
            "nomeaccount:\s*(\S+)",
            "accountname:\s*(\S+)",
            "nombredecuenta:\s*(\S+)",
            "kontoname:\s*(\S+)",
            "nomeutente:\s*(\S+)"
        }

            For Each regexPattern As String In pattern
                Dim corrispondenza As Match = Regex.Match(messaggio, regexPattern, RegexOptions.IgnoreCase)

                If corrispondenza.Success Then
                    Dim foundValue As String = corrispondenza.Groups(1).Value

                    ' Verifica che il valore trovato non sia "-" o "SYSTEM"
                    If foundValue <> "-" AndAlso Not foundValue.Equals("SYSTEM", StringComparison.OrdinalIgnoreCase) Then
                        userlog = foundValue
                        Exit For
                    End If
                End If
            Next
        End If

        Return userlog
    End Function

    ''' <summary>
    ''' Returns the code found under the campo label, translated when it is one of the listed codes.
    ''' campo must be exactly "statosecondario" or "stato"; any other value returns an empty string
    ''' without reading log. The first pattern with a match decides, using its leftmost occurrence,
    ''' and log must not be Nothing because Regex.Match rejects a null input.
    ''' </summary>
    Public Shared Function CercaStatus(ByVal log As String,
                                      ByVal campo As String) As String
        Dim status As String = String.Empty
        Dim regexConstraints As String()

        If campo = "statosecondario" Then
            ' The capture accepts hex digits and x, so a code such as "0xC000006A" is taken whole
            ' and stops at the first other character, such as a space or a line break.
            regexConstraints = {
                "statosecondario:\s*([0-9a-fA-Fx]+)",
                "secondarystatus:\s*([0-9a-fA-Fx]+)",
                "estadosecundario:\s*([0-9a-fA-Fx]+)",
                "sekundärerstatus:\s*([0-9a-fA-Fx]+)"
            }
        ElseIf campo = "stato" Then
            ' These patterns are not anchored, so "status:" also matches the end of any longer
            ' label that ends in "status:"; the earliest such occurrence in log is the one used.
            regexConstraints = {
                "stato:\s*([0-9a-fA-Fx]+)",
                "status:\s*([0-9a-fA-Fx]+)",
                "estado:\s*([0-9a-fA-Fx]+)",
                "status:\s*([0-9a-fA-Fx]+)"
            }
        Else
            Return String.Empty ' o gestione errori per campo non riconosciuto
        End If

        For Each regexPattern In regexConstraints
            Dim rgx As New Regex(regexPattern, RegexOptions.IgnoreCase)
            Dim corrispondenza = rgx.Match(log)
            ' The pattern and the full log text are written to the console on every attempt, so
            ' one call can print the message up to four times.
            Console.WriteLine("Pattern: " & regexPattern)
            Console.WriteLine("Log: " & log)
            If corrispondenza.Success AndAlso corrispondenza.Groups.Count > 1 Then
                status = corrispondenza.Groups(1).Value
                Console.WriteLine("Match trovato: " & status)
                Exit For
            Else
                Console.WriteLine("Nessun match trovato")
            End If
        Next

        ' A value is translated, with key "events." plus the code, only when it equals one of
        ' these literals. Any other value, including the empty string left when nothing matched,
        ' is returned as captured.
        Select Case status
            Case "0xc0000064"
                status = Traduzioni.Traduci("events.0xc0000064", m_LinguaAttiva)
            Case "0xc000006a"
                status = Traduzioni.Traduci("events.0xc000006a", m_LinguaAttiva)
            Case "0xc000006d"
                status = Traduzioni.Traduci("events.0xc000006d", m_LinguaAttiva)
            Case "0xc000006e"
                status = Traduzioni.Traduci("events.0xc000006e", m_LinguaAttiva)
            Case "0xc000006f"
                status = Traduzioni.Traduci("events.0xc000006f", m_LinguaAttiva)
            Case "0xc000015b"
                status = Traduzioni.Traduci("events.0xc000015b", m_LinguaAttiva)
            Case "0xc000018c"
                status = Traduzioni.Traduci("events.0xc000018c", m_LinguaAttiva)
            Case "0xc0000070"
                status = Traduzioni.Traduci("events.0xc0000070", m_LinguaAttiva)
            Case "0xc0000071"
                status = Traduzioni.Traduci("events.0xc0000071", m_LinguaAttiva)
            Case "0xc0000072"
                status = Traduzioni.Traduci("events.0xc0000072", m_LinguaAttiva)
            Case "0xc0000133"
                status = Traduzioni.Traduci("events.0xc0000133", m_LinguaAttiva)
            Case "0xc0000192"
                status = Traduzioni.Traduci("events.0xc0000192", m_LinguaAttiva)
            Case "0xc0000193"
                status = Traduzioni.Traduci("events.0xc0000193", m_LinguaAttiva)
            Case "0xc0000224"
                status = Traduzioni.Traduci("events.0xc0000224", m_LinguaAttiva)
            Case "0xc0000234"
                status = Traduzioni.Traduci("events.0xc0000234", m_LinguaAttiva)
            Case "0xc0000380"
                status = Traduzioni.Traduci("events.0xc0000380", m_LinguaAttiva)
            Case "0xc0000413"
                status = Traduzioni.Traduci("events.0xc0000413", m_LinguaAttiva)
        End Select
        Return status
    End Function
    ''' <summary>
    ''' Maps a "%%" failure-reason code, in the form CercaMotivoErrore returns, to the key
    ''' "motivo.errore." plus its digits. Any code not listed, including an empty one, returns cat
    ''' unchanged, so cat is the fallback text. Example: "%%2313" gives the motivo.errore.2313 text,
    ''' while "%%2315" gives cat.
    ''' </summary>
    Public Shared Function TraduciErrore(codice As String, cat As String) As String
        Dim x As String = cat
        Select Case codice
            Case "%%2307"
                x = Traduzioni.Traduci("motivo.errore.2307", m_LinguaAttiva)
            Case "%%2313"
                x = Traduzioni.Traduci("motivo.errore.2313", m_LinguaAttiva)
            Case "%%2312"
                x = Traduzioni.Traduci("motivo.errore.2312", m_LinguaAttiva)
            Case "%%2314"
                x = Traduzioni.Traduci("motivo.errore.2314", m_LinguaAttiva)
            Case "%%2316"
                x = Traduzioni.Traduci("motivo.errore.2316", m_LinguaAttiva)
            Case "%%2317"
                x = Traduzioni.Traduci("motivo.errore.2317", m_LinguaAttiva)
            Case "%%2318"
                x = Traduzioni.Traduci("motivo.errore.2318", m_LinguaAttiva)
            Case "%%2319"
                x = Traduzioni.Traduci("motivo.errore.2319", m_LinguaAttiva)
            Case "%%2320"
                x = Traduzioni.Traduci("motivo.errore.2320", m_LinguaAttiva)
            Case "%%2321"
                x = Traduzioni.Traduci("motivo.errore.2321", m_LinguaAttiva)
            Case Else
                Return cat
        End Select
        Return x
    End Function

    ''' <summary>
    ''' Captures the first "%%" code that follows a failure-reason label, trying the labels in array
    ''' order, and returns an empty string when none matches. Labels must appear with their spaces
    ''' and apostrophe as written, case ignored; whitespace after the colon is optional. Example:
    ''' "Reason for failure: %%2313" gives "%%2313". log must not be Nothing.
    ''' </summary>
    Public Shared Function CercaMotivoErrore(ByVal log As String) As String
        Dim strStato As String = String.Empty
        Dim regexConstraints2 As String() = {
                                "motivo dell'errore:\s*(%%\d+)",
                                "reason for failure:\s*(%%\d+)",
                                "motivo del error:\s*(%%\d+)",
                                "fehlermeldung:\s*(%%\d+)"
                            }

        For Each regexPattern In regexConstraints2
            Dim regex2 As New Regex(regexPattern, RegexOptions.IgnoreCase)
            Dim corrispondenza = regex2.Match(log)
            Console.WriteLine("Pattern: " & regexPattern)
            Console.WriteLine("Log: " & log)
            If corrispondenza.Success AndAlso corrispondenza.Groups.Count > 1 Then
                strStato = corrispondenza.Groups(1).Value
                Console.WriteLine("Match trovato: " & strStato)
                Exit For
            Else
                Console.WriteLine("Nessun match trovato")
            End If
        Next
        Return strStato
    End Function

    ''' <summary>
    ''' With tipo 0 it returns the localized description; any other tipo returns cercaanonimi as
    ''' "True" or "False". The logon-type branch sets a first name, then every event-ID block below
    ''' can overwrite it, so the last matching block decides. istanceId must not be Nothing, since
    ''' ToString is called on it. messaggio must not be Nothing when xlogon is -1, or for IDs whose
    ''' blocks read it.
    ''' </summary>
    Public Shared Function CercaNomeLog(ByVal messaggio As String,
                                        ByVal display As String,
                                        ByVal tipo As Byte,
                                        ByVal istanceId As String,
                                        Optional xlogon As Integer = -1) As String
        Dim name As String = String.Empty
        Dim cercaanonimi As Boolean = False
        ' -1 marks "not supplied", and any other value passed by the caller is used without
        ' parsing. EstraiTipoDiAccesso returns 0 when no logon-type label is found, and 0 matches
        ' none of the logon-type branches below.
        Dim tipoAccesso As Integer = xlogon
        If tipoAccesso = -1 Then
            tipoAccesso = EstraiTipoDiAccesso(messaggio)
        End If
        ' This chain tests the logon type first, so an event with a type from 2 to 13 never
        ' reaches the 4800 to 4803 or display branches of the same chain.
        If tipoAccesso = 2 Then
            If istanceId = "4634" Then
                name = Traduzioni.Traduci("main.logoff.acutente", m_LinguaAttiva)
            Else
                name = Traduzioni.Traduci("main.nomel.acutente.bl", m_LinguaAttiva)
            End If
            cercaanonimi = True
        ElseIf tipoAccesso = 3 Then
            If istanceId = "4634" Then
                name = Traduzioni.Traduci("main.logoff.rete", m_LinguaAttiva)
            Else
                name = Traduzioni.Traduci("main.nomel.rete.bl", m_LinguaAttiva)
            End If
            cercaanonimi = False
        ElseIf tipoAccesso = 4 Then
            name = "Login: Batch"
            cercaanonimi = False
        ElseIf tipoAccesso = 5 Then
            name = Traduzioni.Traduci("glo.nomel.logservizio.bl", m_LinguaAttiva)
            cercaanonimi = False
        ElseIf tipoAccesso = 6 Then
            name = "Login: Proxy"
            cercaanonimi = False
        ElseIf tipoAccesso = 7 Then
            If istanceId = "4634" Then
                name = Traduzioni.Traduci("main.logoff.unlock", m_LinguaAttiva)
            Else
                name = Traduzioni.Traduci("glo.nomel.sblocutente.bl", m_LinguaAttiva)
            End If
            cercaanonimi = True
        ElseIf tipoAccesso = 8 Then
            name = Traduzioni.Traduci("glo.nomel.accanonimo.bl", m_LinguaAttiva)
            cercaanonimi = False
        ElseIf tipoAccesso = 9 Then
            name = Traduzioni.Traduci("glo.nomel.avveseguib.bl", m_LinguaAttiva)
            cercaanonimi = False
        ElseIf tipoAccesso = 10 Then
            If istanceId = "4634" Then
                name = Traduzioni.Traduci("main.logoff.acremoto", m_LinguaAttiva)
            Else
                name = Traduzioni.Traduci("main.nomel.acremoto.bl", m_LinguaAttiva)
            End If
            cercaanonimi = True
        ElseIf tipoAccesso = 11 Then
            cercaanonimi = True
            name = Traduzioni.Traduci("taskmachine.acccache", m_LinguaAttiva)
        ElseIf tipoAccesso = 12 Then
            cercaanonimi = True
            name = "Login: Cached Remote"
        ElseIf tipoAccesso = 13 Then
            cercaanonimi = True
            name = "Login: Cached Unlock"
        ElseIf istanceId = "4800" Then
            name = Traduzioni.Traduci("glo.nomel.blocutente.bl", m_LinguaAttiva)
            cercaanonimi = True
        ElseIf istanceId = "4801" Then
            name = Traduzioni.Traduci("glo.nomel.sblocutente.bl", m_LinguaAttiva)
            cercaanonimi = True
        ElseIf istanceId = "4802" Then
            name = Traduzioni.Traduci("glo.nomel.blocscreens.bl", m_LinguaAttiva)
            cercaanonimi = True
        ElseIf istanceId = "4803" Then
            name = Traduzioni.Traduci("glo.nomel.sblocscreens.bl", m_LinguaAttiva)
            cercaanonimi = True
        ElseIf InStr(display, "\") > 1 Then
            'Cerca percorso e nome del File su Farm powershell
            name = Traduzioni.Traduci("glo.nomel.fileimport.bl", m_LinguaAttiva) & GetStringaLeft(display, "\")
        Else
            ' The branch above needs a backslash at position 2 or later and appends the text after
            ' the last backslash to the translated prefix; display "c:\scripts\run.ps1" appends
            ' "run.ps1". Otherwise display itself, possibly empty, becomes the name.
            name = display
        End If


        ' String.Replace is case-sensitive, so only a lowercase "login" in name is changed and the
        ' fixed "Login: ..." texts keep their wording.
        If istanceId = "4634" Then name = name.Replace("login", "logoff")

        ' For 4776 the "Login: Ticket" name set here stays unless the error-code block further
        ' down finds a listed non-zero code.
        If istanceId = "672" Or istanceId = "4768" Or istanceId = "4776" Then
            name = "Login: Ticket"
            cercaanonimi = False
        End If

        If istanceId = "5140" Or istanceId = "5145" Then
            name = Traduzioni.Traduci("main.nomel.logcondiv.bl", m_LinguaAttiva)
            cercaanonimi = True
        End If

        ' For 4625 and 529 this name is replaced again by the status-code block further down, so
        ' only 18456 keeps it.
        If istanceId.ToString = "4625" Or istanceId.ToString = "18456" Or istanceId.ToString = "529" Then
            name = Traduzioni.Traduci("glo.nomel.logaccfall.bl", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4647" Or istanceId.ToString = "551" Then
            name = Traduzioni.Traduci("glo.logoff.disconess.bl", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "111" Then
            name = Traduzioni.Traduci("glo.dameware.accrem.bl", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "112" Then
            name = Traduzioni.Traduci("glo.damaware.discon.bl", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "110" Then
            name = Traduzioni.Traduci("glo.damaware.accfallito.bl", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4663" Or istanceId.ToString = "4656" Then
            name = Traduzioni.Traduci("glo.damaware.accfile.bl", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "257" Or istanceId.ToString = "258" Then
            name = Traduzioni.Traduci("main.nomel.vncaccesso.bl", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "6273" Or istanceId.ToString = "6274" Or istanceId.ToString = "6275" Or istanceId.ToString = "6276" Or istanceId.ToString = "6279" Then
            name = Traduzioni.Traduci("glo.log.networpolfall", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4720" Or istanceId.ToString = "624" Then
            name = Traduzioni.Traduci("glo.login.utentecreato", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4722" Or istanceId.ToString = "626" Then
            name = Traduzioni.Traduci("glo.login.utenteabilitato", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4723" Or istanceId.ToString = "627" Then
            name = Traduzioni.Traduci("glo.login.tentativopw", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4724" Or istanceId.ToString = "628" Then
            name = Traduzioni.Traduci("glo.login.resetpw", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4725" Or istanceId.ToString = "629" Then
            name = Traduzioni.Traduci("glo.login.utentedisabilitato", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4726" Or istanceId.ToString = "630" Then
            name = Traduzioni.Traduci("glo.login.utenteeliminato", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4738" Or istanceId.ToString = "642" Then
            name = Traduzioni.Traduci("glo.login.cambpw", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4740" Or istanceId.ToString = "644" Then
            name = Traduzioni.Traduci("glo.login.utbloc", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4767" Or istanceId.ToString = "671" Then
            name = Traduzioni.Traduci("glo.login.utsbloc", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4780" Or istanceId.ToString = "684" Then
            name = Traduzioni.Traduci("glo.login.aclabilitato", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4781" Or istanceId.ToString = "685" Then
            name = Traduzioni.Traduci("glo.login.utentemodificato", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4794" Then
            name = Traduzioni.Traduci("glo.login.dsrm", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "5376" Then
            name = Traduzioni.Traduci("glo.login.backup", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "5377" Then
            name = Traduzioni.Traduci("glo.login.restore", m_LinguaAttiva)
            cercaanonimi = True
        End If

        ' cercaanonimi becomes True here even when no error code is found.
        If istanceId.ToString = "4776" Then
            cercaanonimi = True
            ' x is the text after the last colon on the first line holding the label, or the rest
            ' of the message when that line ends in a colon. An empty x, exactly "0x0" or a code
            ' not listed below leaves name as set above.
            Dim x As String = CercaInMessaggio(messaggio.ToLower, "errorcode:", ":")
            If x = "" Then x = CercaInMessaggio(messaggio, "codicedierrore:", ":")
            If x = "" Then x = CercaInMessaggio(messaggio, "códigodeerror:", ":")
            x = x.ToLower
            If x <> "" And x <> "0x0" Then
                '0x6 = Account sconosciuto
                If x = "0xc0000064" Then 'utente sconosciuto
                    name = Traduzioni.Traduci("glo.utsconosc.bl", m_LinguaAttiva)
                ElseIf x = "0xc000006a" Then 'password errata
                    name = Traduzioni.Traduci("glo.passwerr.bl", m_LinguaAttiva)
                ElseIf x = "0xc0000234" Then 'account bloccato
                    name = Traduzioni.Traduci("glo.utentblocc.bl", m_LinguaAttiva)
                ElseIf x = "0xc0000072" Then 'account disabilitato
                    name = Traduzioni.Traduci("glo.utendisabil.bl", m_LinguaAttiva)
                ElseIf x = "0xc000002f" Then 'account fuori orario
                    name = Traduzioni.Traduci("glo.fuoritempoper.bl", m_LinguaAttiva)
                ElseIf x = "0xc0000070" Then 'accesso negato per via della restrizione alla workstation
                    name = Traduzioni.Traduci("glo.restrizworkst.bl", m_LinguaAttiva)
                ElseIf x = "0xc0000193" Then 'credenziali scadute
                    name = Traduzioni.Traduci("glo.accscad.bl", m_LinguaAttiva)
                ElseIf x = "0xc0000071" Then 'password scaduta
                    name = Traduzioni.Traduci("glo.pwscad.bl", m_LinguaAttiva)
                ElseIf x = "0xc0000224" Then ' Richiedere il cambio della password al prossimo accesso
                    name = Traduzioni.Traduci("glo.logf.bl", m_LinguaAttiva)
                ElseIf x = "0xc0000225" Then 'errore del programmatore
                    name = Traduzioni.Traduci("glo.bugwind.bl", m_LinguaAttiva)
                End If
            End If
        End If

        ' Replaces any earlier name for these two IDs, refines it from the status code, then
        ' appends the logon type in brackets.
        If istanceId.ToString = "4625" Or istanceId.ToString = "529" Then
            name = Traduzioni.Traduci("glo.acfallito.bl", m_LinguaAttiva)
            cercaanonimi = True

            ' Passing the label itself as chiave makes the inner GetStringaLeft return the whole
            ' line, because a multi-character delimiter never equals one character; the
            ' GetStringaLeft call below then keeps what follows the last colon. Example:
            ' "substatus:0xc000006a" becomes "0xc000006a". The secondary labels are tried first
            ' because "status:" also occurs inside "substatus:".
            Dim x As String = CercaInMessaggio(messaggio.ToLower, "substatus:", "substatus:")
            If x = "" Then x = CercaInMessaggio(messaggio.ToLower, "statosecondario:", "statosecondario:")
            If x = "" Then x = CercaInMessaggio(messaggio.ToLower, "status:", "status:")
            If x = "" Then x = CercaInMessaggio(messaggio.ToLower, "stato:", "stato:")
            If x = "" Then x = CercaInMessaggio(messaggio.ToLower, "estado:", "estado:")
            x = GetStringaLeft(x, ":")

            ' An unlisted code, or an empty x when no label was found, keeps the generic name set
            ' just above.
            Select Case x
                Case "0xc0000064"
                    name = Traduzioni.Traduci("glo.af.utscon.bl", m_LinguaAttiva)
                Case "0xc000006a"
                    name = Traduzioni.Traduci("glo.af.pwer.bl", m_LinguaAttiva)
                Case "0xc000006d"
                    name = Traduzioni.Traduci("glo.af.utscon.bl", m_LinguaAttiva)
                Case "0xc0000234"
                    name = Traduzioni.Traduci("glo.af.utbloc.bl", m_LinguaAttiva)
                Case "0xc0000072"
                    name = Traduzioni.Traduci("glo.af.accfall.bl", m_LinguaAttiva)
                Case "0xc000006f"
                    name = Traduzioni.Traduci("glo.af.fuorior.bl", m_LinguaAttiva)
                Case "0xc0000070"
                    name = Traduzioni.Traduci("glo.af.pcnonaut.bl", m_LinguaAttiva)
                Case "0xc0000193"
                    name = Traduzioni.Traduci("glo.af.utentscadut.bl", m_LinguaAttiva)
                Case "0xc0000071"
                    name = Traduzioni.Traduci("glo.af.pwscad.bl", m_LinguaAttiva)
                Case "0xc0000133"
                    name = Traduzioni.Traduci("glo.af.ornonsicr.bl", m_LinguaAttiva)
                Case "0xc0000224"
                    name = Traduzioni.Traduci("glo.af.campwrich.bl", m_LinguaAttiva)
                Case "0xc000015b"
                    name = Traduzioni.Traduci("glo.af.utnonaut.bl", m_LinguaAttiva)
                Case "0xc000005e"
                    name = Traduzioni.Traduci("glo.af.nologonsession.bl", m_LinguaAttiva)
                Case "0xc000006e"
                    name = Traduzioni.Traduci("glo.af.invalidhour.bl", m_LinguaAttiva)
                Case "0xc0000073"
                    name = Traduzioni.Traduci("glo.af.accountexpired.bl", m_LinguaAttiva)
                Case "0xc0000074"
                    name = Traduzioni.Traduci("glo.af.invalidlogon.bl", m_LinguaAttiva)
            End Select

            ' Only the logon types listed here add a suffix, keyed "proc.fail." plus the number.
            ' Example: type 3 gives name, " (", the proc.fail.3 text and ")". Types 0, 6, 12, 13
            ' and any other value leave the name without brackets.
            If tipoAccesso = 2 Then name = name & " (" & Traduzioni.Traduci("proc.fail.2", m_LinguaAttiva) & ")"
            If tipoAccesso = 3 Then name = name & " (" & Traduzioni.Traduci("proc.fail.3", m_LinguaAttiva) & ")"
            If tipoAccesso = 4 Then name = name & " (" & Traduzioni.Traduci("proc.fail.4", m_LinguaAttiva) & ")"
            If tipoAccesso = 5 Then name = name & " (" & Traduzioni.Traduci("proc.fail.5", m_LinguaAttiva) & ")"
            If tipoAccesso = 7 Then name = name & " (" & Traduzioni.Traduci("proc.fail.7", m_LinguaAttiva) & ")"
            If tipoAccesso = 8 Then name = name & " (" & Traduzioni.Traduci("proc.fail.8", m_LinguaAttiva) & ")"
            If tipoAccesso = 9 Then name = name & " (" & Traduzioni.Traduci("proc.fail.9", m_LinguaAttiva) & ")"
            If tipoAccesso = 10 Then name = name & " (" & Traduzioni.Traduci("proc.fail.10", m_LinguaAttiva) & ")"
            If tipoAccesso = 11 Then name = name & " (" & Traduzioni.Traduci("proc.fail.11", m_LinguaAttiva) & ")"
        End If

        ' These three fixed names leave cercaanonimi as earlier blocks set it.
        If istanceId.ToString = "730" Then name = "FileMaker: Accesso Falito"
        If istanceId.ToString = "94" Then name = "FileMaker: Accesso Eseguito"
        If istanceId.ToString = "98" Then name = "FileMaker: Accesso Terminato"

        ' Each block from here maps its ID to the key "events." plus the ID and sets cercaanonimi
        ' to True; IDs are compared as text, so istanceId must hold the plain digits.
        If istanceId.ToString = "4727" Then
            name = Traduzioni.Traduci("events.4727", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4728" Then
            name = Traduzioni.Traduci("events.4728", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4729" Then
            name = Traduzioni.Traduci("events.4729", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4730" Then
            name = Traduzioni.Traduci("events.4730", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4731" Then
            name = Traduzioni.Traduci("events.4731", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4732" Then
            name = Traduzioni.Traduci("events.4732", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4733" Then
            name = Traduzioni.Traduci("events.4733", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4734" Then
            name = Traduzioni.Traduci("events.4734", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4735" Then
            name = Traduzioni.Traduci("events.4735", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4737" Then
            name = Traduzioni.Traduci("events.4737", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4754" Then
            name = Traduzioni.Traduci("events.4754", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4755" Then
            name = Traduzioni.Traduci("events.4755", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4756" Then
            name = Traduzioni.Traduci("events.4756", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4757" Then
            name = Traduzioni.Traduci("events.4757", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4758" Then
            name = Traduzioni.Traduci("events.4758", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4764" Then
            name = Traduzioni.Traduci("events.4764", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4744" Then
            name = Traduzioni.Traduci("events.4744", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4745" Then
            name = Traduzioni.Traduci("events.4745", m_LinguaAttiva)
            cercaanonimi = True
        End If


        If istanceId.ToString = "4746" Then
            name = Traduzioni.Traduci("events.4746", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4747" Then
            name = Traduzioni.Traduci("events.4747", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4748" Then
            name = Traduzioni.Traduci("events.4748", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4749" Then
            name = Traduzioni.Traduci("events.4749", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4750" Then
            name = Traduzioni.Traduci("events.4750", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4751" Then
            name = Traduzioni.Traduci("events.4751", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4752" Then
            name = Traduzioni.Traduci("events.4752", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4753" Then
            name = Traduzioni.Traduci("events.4753", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4759" Then
            name = Traduzioni.Traduci("events.4759", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4760" Then
            name = Traduzioni.Traduci("events.4760", m_LinguaAttiva)
            cercaanonimi = True
        End If


        If istanceId.ToString = "4761" Then
            name = Traduzioni.Traduci("events.4761", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4762" Then
            name = Traduzioni.Traduci("events.4762", m_LinguaAttiva)
            cercaanonimi = True
        End If


        If istanceId.ToString = "4763" Then
            name = Traduzioni.Traduci("events.4763", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4739" Then
            name = Traduzioni.Traduci("events.4739", m_LinguaAttiva)
            cercaanonimi = True
        End If

        If istanceId.ToString = "4797" Then
            name = Traduzioni.Traduci("events.4797", m_LinguaAttiva)
            cercaanonimi = True
        End If

        ' Starts from the generic 4648 text, and each later Contains check overrides the earlier
        ' ones. A message naming both lsass.exe and "port:445" therefore ends with the smb text.
        ' The port markers match only when there is no space before 445.
        If istanceId.ToString = "4648" Then
            name = Traduzioni.Traduci("events.4648", m_LinguaAttiva)
            If messaggio.ToLower.Contains("lsass.exe") Then
                name = Traduzioni.Traduci("events.4648.remote", m_LinguaAttiva)
            End If
            If messaggio.ToLower.Contains("explorer.exe") Then
                name = Traduzioni.Traduci("events.4648.explorer", m_LinguaAttiva)
            End If
            If messaggio.ToLower.Contains("porta:445") Then
                name = Traduzioni.Traduci("events.4648.smb", m_LinguaAttiva)
            End If
            If messaggio.ToLower.Contains("port:445") Then
                name = Traduzioni.Traduci("events.4648.smb", m_LinguaAttiva)
            End If
            ' cercaanonimi stays True unless one of the three listed executable names appears
            ' anywhere in the lowercased message; any one of them makes it False.
            cercaanonimi = True
            If messaggio.ToLower.Contains("blogengine.exe") Then cercaanonimi = False
            If messaggio.ToLower.Contains("bloginventory.exe") Then cercaanonimi = False
            If messaggio.ToLower.Contains("blogviewer.exe") Then cercaanonimi = False
        End If
        '' Gestione degli eventi del log "Security"
        If istanceId.ToString = "4608" Then
            ' Keys in this group are "log." plus the ID; the order of the two assignments does not
            ' matter, since neither value is read here.
            cercaanonimi = True
            name = Traduzioni.Traduci("log.4608", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4609" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.4609", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4616" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.4616", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4697" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.4697", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4946" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.4946", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4947" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.4947", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4948" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.4948", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4949" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.4949", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4950" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.4950", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4954" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.4954", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4956" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.4956", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4957" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.4957", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4958" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.4958", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4825" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.4825", m_LinguaAttiva)
        End If
        ' Letter-prefixed IDs are compared as text, just like the numeric ones, and each maps to
        ' "log." plus the same ID.
        If istanceId.ToString = "A601" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A601", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A602" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A602", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A603" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A603", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A604" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A604", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A605" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A605", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A606" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A606", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A607" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A607", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A608" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A608", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A609" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A609", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A610" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A610", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A611" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A611", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A612" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A612", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A613" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A613", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A614" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A614", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A615" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A615", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A616" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A616", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A618" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A618", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A619" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A619", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A000" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.A000", m_LinguaAttiva)
        End If

        If istanceId.ToString = "F601" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F601", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F602" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F602", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F603" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F603", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F604" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F604", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F605" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F605", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F606" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F606", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F607" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F607", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F608" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F608", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F609" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F609", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F610" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F610", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F611" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F611", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F612" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F612", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F613" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F613", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F614" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F614", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F615" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F615", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F616" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F616", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F618" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F618", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F619" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F619", m_LinguaAttiva)
        End If
        If istanceId.ToString = "F000" Then
            cercaanonimi = True
            name = Traduzioni.Traduci("log.F000", m_LinguaAttiva)
        End If


        ' The whole chain runs for either tipo, so a caller that wants both the name and the flag
        ' does all the work twice.
        If tipo = 0 Then
            Return name
        Else
            Return CStr(cercaanonimi)
        End If
    End Function

    ''' <summary>
    ''' Maps a few fixed SID strings to account names, lowercasing first so "S-1-5-18" and
    ''' "s-1-5-18" both give LocalSystem. Blank input and any SID not in the table both return
    ''' Nothing, so callers cannot tell the two apart. The text must equal a key exactly, with no
    ''' surrounding spaces.
    ''' </summary>
    Public Shared Function CercaNomeAccountSistema(ByVal sid As String) As String
        ' Gestisci il caso in cui la stringa sia vuota o nulla
        If String.IsNullOrWhiteSpace(sid) Then
            Return Nothing  ' Non è un SID valido
        End If

        ' Ora verifica se la stringa è uno degli SID noti
        Dim sidLower As String = sid.ToLower()

        ' The dictionary is rebuilt on every call and uses the default ordinal comparer, so the
        ' lookup ignores case only because of the lowercasing above.
        Dim knownSids As New Dictionary(Of String, String) From {
            {"s-1-5-18", "LocalSystem"},
            {"s-1-5-19", "LocalService"},
            {"s-1-5-20", "NetworkService"},
            {"s-1-0-0", "Nobody"},
            {"s-1-5-7", "AnonymousLogon"},
            {"s-1-5-90-0", "SystemManagedAccount"}
        }
        If knownSids.ContainsKey(sidLower) Then
            Return knownSids(sidLower)
        Else
            Return Nothing  ' Non è un SID valido o non è un account di sistema noto
        End If
    End Function
    ''' <summary>
    ''' Returns the logon-type number from the first pattern, in list order, that matches, or 0 when
    ''' none does. The patterns are case-sensitive and need at least one whitespace character after
    ''' the colon. "Logon Type:" followed by a tab and 3 gives 3, while "logon type: 3" or "Logon
    ''' Type:3" give 0.
    ''' </summary>
    Public Shared Function EstraiTipoDiAccesso(ByVal logTesto As String) As Integer
        Dim tipoDiAccesso As Integer = 0
        Dim patterns() As String = {
                                "Tipo di accesso:\s+(\d+)",
                                "Logon Type:\s+(\d+)",
                                "Type de connexion:\s+(\d+)",
                                "Tipo de inicio de sesión:\s+(\d+)",
                                "Anmeldetyp:\s+(\d+)"
                                }
        For Each pattern As String In patterns
            Dim corrispondenza As Match = Regex.Match(logTesto, pattern)
            If corrispondenza.Success Then
                ' A digit run too long for Integer makes Convert.ToInt32 throw OverflowException,
                ' which this method does not catch. A Nothing logTesto makes Regex.Match throw
                ' ArgumentNullException.
                tipoDiAccesso = Convert.ToInt32(corrispondenza.Groups(1).Value)
                Exit For
            End If
        Next
        Return tipoDiAccesso
    End Function


    ''' <summary>
    ''' Starts from isLogin and applies the rules one after another. Each rule only assigns the
    ''' result, so the last rule that applies decides. Any exception is swallowed and the value
    ''' reached so far is returned.
    ''' </summary>
    Public Shared Function CercaEccezioni(ByVal EventID As String, ByVal UserLog As String,
                            ByVal IsAdmin As Byte, ByVal Cat As String, ByVal messaggio As String, ByVal isLogin As Boolean) As Boolean
        Dim trovato As Boolean = isLogin
        Try
            ' Only an IsAdmin of exactly 0 turns these two IDs off; any other value leaves them as
            ' isLogin set them.
            If (EventID = "18453" Or EventID = "18454") And IsAdmin = 0 Then
                trovato = False
            End If
            '#Cerca Ultim'ora eventi 4625 di servizi
            If EventID = "4625" And UserLog = "86400" Then
                trovato = False
            End If
            If EventID = "5156" And UserLog = "5152" Then
                trovato = False
            End If
            ' AndAlso keeps messaggio.ToLower from running for other IDs, so a Nothing messaggio can only
            ' throw for 4625.
            If EventID = "4625" AndAlso InStr(messaggio.ToLower, "kerberos") > 0 Then
                trovato = False
            End If
            If EventID = "258" And Cat = "0" Then
                trovato = False
            End If
            ' And evaluates both sides, so Cat.ToLower runs for every event whatever its ID. A
            ' Nothing Cat throws here, and the Catch returns trovato as set by the rules above.
            If EventID = "257" And Cat.ToLower = "error" Then
                trovato = False
            End If
            If EventID = "257" And Cat.ToLower = "errore" Then
                trovato = False
            End If
            ' InStr > 1 needs a dollar sign after the first character, so a UserLog that starts
            ' with "$" is not excluded by this rule.
            If EventID = "5140" And InStr(UserLog, "$") > 1 Then
                trovato = False
            End If
            If trovato And (CInt(EventID = "4648") And InStr(UserLog, "$")) = 0 Then
                trovato = True
            End If
            ' The forced-True lists from here override every exclusion above. The exclusions
            ' further down, such as dollar-sign users, anonymous names and 642 from Application,
            ' still apply after them.
            If EventID = "6272" Or EventID = "6273" Or EventID = "6274" Or EventID = "6275" Or EventID = "6276" Or EventID = "6277" Or EventID = "6279" Or EventID = "6280" Then
                trovato = True
            End If
            If EventID = "4723" Or EventID = "4724" Or EventID = "627" Or EventID = "628" Or EventID = "4738" Or EventID = "642" _
            Or EventID = "4740" Or EventID = "644" Or EventID = "4767" Or EventID = "671" Then
                trovato = True
            End If
            If EventID = "4727" Or EventID = "4730" Or EventID = "4728" Or EventID = "4729" Or EventID = "4731" _
            Or EventID = "4733" Or EventID = "4734" Or EventID = "4737" Or EventID = "4754" Or EventID = "4755" _
            Or EventID = "4756" Or EventID = "4757" Or EventID = "4758" Or EventID = "4764" Or EventID = "4744" _
            Or EventID = "4745" Or EventID = "4746" Or EventID = "4747" Or EventID = "4748" Or EventID = "4749" _
            Or EventID = "4750" Or EventID = "4751" Or EventID = "4752" Or EventID = "4753" Or EventID = "4759" _
            Or EventID = "4760" Or EventID = "4761" Or EventID = "4762" Or EventID = "4763" _
            Or EventID = "4739" Or EventID = "4797" Then
                trovato = True
            End If
            If EventID = "4720" Or EventID = "4722" Or EventID = "4781" Then
                trovato = True
            End If
            'id evento 4778 aggiunto per contare sessioni mai chiuse da fermo macchina
            If EventID = "4778" Then
                trovato = True
            End If
            ' Runs after the forced-True lists, so 258 with Cat "Information" ends False even if
            ' an earlier rule set True.
            If EventID = "258" And Cat = "Information" Then
                trovato = False
            End If
            If EventID = "257" And Cat.ToLower = "error" Then
                trovato = False
            End If

            If EventID = "307" And Cat = "Information" Then
                trovato = True
            End If

            ' Comes after all forced-True lists, so a user with a dollar sign after the first
            ' character ends False even for listed IDs, unless the ID is 4625 or 4663. Example:
            ' EventID "4720" with UserLog "pc01$" is set True by the list above and False here.
            If InStr(UserLog, "$") > 1 And (EventID <> "4625" And EventID <> "4663") Then
                trovato = False
            End If
            ' Only these two exact lowercase spellings are excluded.
            If UserLog = "accessoanonimo" Then
                trovato = False
            ElseIf UserLog = "anonymouslogin" Then
                trovato = False
            End If
            ' Read for every event although only 4776 uses it; a Nothing messaggio gives an empty
            ' string here instead of an exception.
            Dim x As String = CercaInMessaggio(messaggio, "errorcode:", ":")
            If x = "" Then x = CercaInMessaggio(messaggio, "codicedierrore:", ":")
            If x = "" Then x = CercaInMessaggio(messaggio, "códigodeerror:", ":")
            ' Placed after the dollar-sign and anonymous-name rules, so a 4776 carrying a
            ' non-empty code other than "0x0" ends True whatever the user name is.
            If EventID = "4776" And (x <> "" And x <> "0x0") Then
                trovato = True
            End If
            If EventID = "6416" Then
                trovato = True
            End If
            ' Last rule, so it overrides the forced True that the list above gave to 642, but only
            ' when Cat is exactly "Application".
            If EventID = "642" And Cat = "Application" Then
                trovato = False
            End If
        Catch ex As Exception

        End Try
        ' Also reached after a swallowed exception, carrying the value set by the rules before the
        ' line that failed.
        Return trovato

    End Function
End Class
