' Helpers for recording Windows machine information and for normalising the text that comes with
' it. ScriviInfoWindows appends one machine-description entry, with every value encrypted, to an
' XML log file. CaricaInfoDisco reads the free space on drive C: through WMI, and CreaNomeFile
' builds time-stamped names for the XML files. GetFirstDataValue and GetDataValue pull named
' fields out of event log records. ParseContextInfo splits "key = value" text using ContextRegex,
' which BuildContextRegex derives from ContextKeyMap, so the map must be filled before the pattern
' is built.
Imports System.Collections.Concurrent
Imports System.Diagnostics.Eventing.Reader
Imports System.Globalization
Imports System.IO
Imports System.Management
Imports System.Runtime.CompilerServices
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Partial Public Class Main
    ''' <summary>
    ''' Maps each key spelling accepted in context text to the canonical key that ParseContextInfo
    ''' stores; its keys are also the alternatives of the context pattern.
    ''' </summary>
    Private Shared ReadOnly ContextKeyMap As Dictionary(Of String, String)
    ''' <summary>
    ''' Shared pattern walked by ParseContextInfo; because BuildContextRegex builds it from
    ''' ContextKeyMap's keys, only keys present in that map are recognised.
    ''' </summary>
    Private Shared ReadOnly ContextRegex As Regex
    ''' <summary>
    ''' Every field is held as a string, including the date and the installed and downloaded flags.
    ''' </summary>
    Private Class WindowsUpdateInfo
        Public Property Title As String
        Public Property Description As String
        Public Property SupportUrl As String
        Public Property InstallDate As String
        Public Property Severity As String
        Public Property IsInstalled As String
        Public Property IsDownloaded As String
        Public Property UpdateId As String
    End Class
    ''' <summary>
    ''' Creates the file through IniziaXml when it is missing, then reloads it so the new entry
    ''' lands under the existing root. The entry is written out as UTF-16. Any failure is only
    ''' logged to RegInfo, so the caller cannot tell whether the entry was saved.
    ''' </summary>
    Public Shared Sub ScriviInfoWindows(ByVal nome As String, ByVal so As String, ByVal versione As String, ByVal cpu As String, ByVal mac As String, ByVal seriale As String, ByVal Tipo As String, ByVal spazio As Long, ByVal vclient As String, ByVal filename As String)
        Try
            If Not IO.File.Exists(filename) Then IniziaXml(filename)
            'prepara documento
            Dim doc As XmlDocument = New XmlDocument()
            doc.Load(filename)
            ' Children are created in the root's namespace; without it, appended elements would
            ' carry an empty namespace declaration and would not match existing entries.
            Dim xmlns As String = doc.DocumentElement.NamespaceURI

            Dim n As XmlElement = doc.CreateElement("LogItem"), nodoInfo As XmlElement = doc.CreateElement("LogItem", xmlns)
            Dim tnome As XmlElement = doc.CreateElement("Nome", xmlns)
            Dim tso As XmlElement = doc.CreateElement("SistemaOperativo", xmlns)
            Dim tversione As XmlElement = doc.CreateElement("VersioneSistema", xmlns)
            Dim tcpu As XmlElement = doc.CreateElement("Cpu", xmlns)
            Dim tmac As XmlElement = doc.CreateElement("MacAddress", xmlns)
            Dim tseriale As XmlElement = doc.CreateElement("Seriale", xmlns)
            Dim ttipo As XmlElement = doc.CreateElement("Tipo", xmlns)
            Dim tspazio As XmlElement = doc.CreateElement("Spazio", xmlns)
            Dim tvclient As XmlElement = doc.CreateElement("VersioneClient", xmlns)

            tnome.InnerText = CryXml.EncryptData(nome)
            ' Every value except nome goes through IfNull with an empty-string fallback before
            ' encryption.
            tso.InnerText = CryXml.EncryptData(IfNull(so, ""))
            tversione.InnerText = CryXml.EncryptData(IfNull(versione, ""))
            tcpu.InnerText = CryXml.EncryptData(IfNull(cpu, ""))
            tmac.InnerText = CryXml.EncryptData(IfNull(mac, ""))
            tseriale.InnerText = CryXml.EncryptData(IfNull(seriale, ""))
            ttipo.InnerText = CryXml.EncryptData(IfNull(Tipo, ""))
            tspazio.InnerText = CryXml.EncryptData(IfNull(spazio, ""))
            tvclient.InnerText = CryXml.EncryptData(IfNull(vclient, ""))
            nodoInfo.AppendChild(tnome)
            nodoInfo.AppendChild(tso)
            nodoInfo.AppendChild(tversione)
            nodoInfo.AppendChild(tcpu)
            nodoInfo.AppendChild(tmac)
            nodoInfo.AppendChild(tseriale)
            nodoInfo.AppendChild(ttipo)
            nodoInfo.AppendChild(tspazio)
            nodoInfo.AppendChild(tvclient)

            doc.DocumentElement.AppendChild(nodoInfo)
            doc.PreserveWhitespace = True

            ' Rewrites the whole file, not just the new entry, so earlier entries survive only
            ' because they were loaded above.
            Using Fl As XmlTextWriter = New XmlTextWriter(filename, System.Text.Encoding.Unicode)
                doc.WriteTo(Fl)
            End Using
            ScriviTxt("INFO| WriteInfoWindows: " & nome & " - " & so & " - > " & filename, "RegInfo")
        Catch ex As Exception
            ScriviTxt("ERR| ScriviInfoWindows: " & ex.Message, "RegInfo")
        End Try
    End Sub

    ''' <summary>
    ''' Returns whole gigabytes of free space on C:, or 0 if the query fails or finds no such drive.
    ''' </summary>
    Private Shared Function CaricaInfoDisco(m As String, u As String, p As String) As Long
        Dim spazioD As Long = 0
        Dim spazioF As Long = 0
        Dim c As String = "C:"
        Try
            Dim connection As New ConnectionOptions
            ' Credentials are applied only when both user and password are non-empty; otherwise
            ' the current identity is used.
            If u <> "" And p <> "" Then
                connection.Username = u
                connection.Password = p
            End If


            ' The scope path names the local machine, so the query always runs against this
            ' computer.
            Dim scope As New ManagementScope("\\.\root\cimv2", connection)
            scope.Options.Authentication = AuthenticationLevel.PacketPrivacy
            scope.Options.Impersonation = ImpersonationLevel.Impersonate

            scope.Connect()
            Dim query As New SelectQuery(String.Format("SELECT * FROM Win32_LogicalDisk WHERE DeviceID='{0}'", c))
            Dim searcher As New ManagementObjectSearcher(scope, query)
            'access each drive's properties in the collection
            For Each queryObj As ManagementObject In searcher.Get

                'access free space and convert to Gigabytes

                spazioF = Math.Round(CLng(queryObj("FreeSpace")) / 1024 / 1024 / 1024)

            Next
            spazioD = spazioF

            'il client è sul server quindi ho tutto locale

        Catch e As Exception
            ScriviTxt("ERR| CaricaInfoDisco: " & e.Message, "RegInfo")
            Return spazioD
        End Try

        Return spazioD
    End Function

    ''' <summary>
    ''' Doubles single quotes, turns commas into periods and trims, so "O'Brien, 3,5 " becomes
    ''' "O''Brien. 3.5". A Nothing input throws.
    ''' </summary>
    Public Shared Function PreparaStringaDB(ByVal inp As String) As String
        Return inp.Replace("'", "''").Replace(",", ".").Trim()
    End Function

    ''' <summary>
    ''' Result: prefix, optional "taskCode-", m, then unpadded hour, minute, second and millisecond,
    ''' a random 100–998, and "-RT.xml". For example, "INV", no task code, "PC01", 9:05:07.042 and
    ''' 517 give "INVPC0195742517-RT.xml".
    ''' </summary>
    Public Shared Function CreaNomeFile(m As String, prefisso As String, Optional taskCode As String = "") As String
        Dim totFiles As String = String.Empty, taskCodeSeg As String
        Dim rnd As New Random
        Dim textRnd As Integer = rnd.Next(100, 999)

        taskCodeSeg = If(String.IsNullOrWhiteSpace(taskCode), String.Empty, taskCode & "-")
        Return prefisso & taskCodeSeg & m &
            DateTime.Now.Hour & DateTime.Now.Minute & DateTime.Now.Second &
            DateTime.Now.Millisecond & textRnd & "-RT.xml"
    End Function

    ''' <summary>
    ''' Tries the names in the order given and returns the first one with a non-empty value, or an
    ''' empty string when none has one.
    ''' </summary>
    Private Shared Function GetFirstDataValue(r As EventRecord, ParamArray names() As String) As String
        For i As Integer = 0 To names.Length - 1
            Dim value As String = GetDataValue(r, names(i))
            If value IsNot Nothing AndAlso value <> String.Empty Then
                Return value
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Selects the EventData Data element whose Name attribute matches. Any exception, including a
    ''' record that is not an EventLogRecord, is swallowed and yields an empty string.
    ''' </summary>
    Private Shared Function GetDataValue(r As EventRecord, dataName As String) As String
        Try
            Dim selectors As New List(Of String)()
            selectors.Add("Event/EventData/Data[@Name='" & dataName & "']")
            Dim propertySelector As New EventLogPropertySelector(selectors)
            Dim values As IList(Of Object) = CType(r, EventLogRecord).GetPropertyValues(propertySelector)
            If values IsNot Nothing AndAlso values.Count > 0 AndAlso values(0) IsNot Nothing Then
                Return values(0).ToString()
            End If
        Catch
            ' Il dato non è disponibile per questo campo di questo evento.
        End Try
        Return String.Empty
    End Function

    Private Shared Function BuildContextRegex() As Regex
        Dim keys As New List(Of String)(ContextKeyMap.Keys)
        For i As Integer = 0 To keys.Count - 1
            keys(i) = Regex.Escape(keys(i))
        Next
        Dim alternatives As String = String.Join("|", keys.ToArray())
        ' Each match captures a key, then the shortest value up to the next key followed by "=",
        ' or to the end of the text. Singleline lets values span line breaks; for example, "User =
        ' bob Host = pc1" yields bob and pc1.
        Dim pattern As String = "(" & alternatives & ")\s*=\s*(.*?)\s*(?=(" & alternatives & ")\s*=|$)"
        Return New Regex(pattern, RegexOptions.Singleline)
    End Function

    ''' <summary>
    ''' Lookups into the result ignore case. When several raw keys map to the same canonical key,
    ''' only the first occurrence in the text is kept.
    ''' </summary>
    Private Shared Function ParseContextInfo(contextInfo As String) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrEmpty(contextInfo) Then
            Return values
        End If
        Dim m As Match = ContextRegex.Match(contextInfo)
        While m.Success
            Dim rawKey As String = m.Groups(1).Value.Trim()
            Dim rawValue As String = m.Groups(2).Value.Trim()
            Dim canonicalKey As String = Nothing
            If ContextKeyMap.TryGetValue(rawKey, canonicalKey) Then
                If Not values.ContainsKey(canonicalKey) Then
                    values(canonicalKey) = rawValue
                End If
            End If
            m = m.NextMatch()
        End While
        Return values
    End Function

    ''' <summary>
    ''' Turns compact yyyyMMdd text into dd/MM/yyyy. Input that is blank, already contains "/" or
    ''' "-", or cannot be parsed is returned unchanged.
    ''' </summary>
    Private Shared Function FormattaData(s As String) As String
        Dim risultato As String = s
        If String.IsNullOrWhiteSpace(s) OrElse s.Contains("/") OrElse s.Contains("-") Then
            Return risultato
        End If

        Dim data As DateTime
        ' An exact yyyyMMdd parse needs two month digits, so 7-character text always fails here
        ' and falls through to the 7-character branch below.
        If s.Length >= 7 AndAlso s.Length <= 8 AndAlso DateTime.TryParseExact(s, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, data) Then
            risultato = data.ToString("dd/MM/yyyy")
        ElseIf s.Length = 6 Then
            ' Caso yyyyM0M se manca lo zero iniziale per il mese
            Dim year As String = s.Substring(0, 4)
            Dim month As String = s.Substring(4, 1)
            Dim day As String = s.Substring(5, 1)
            ' For example, "202435" becomes "20240305", which gives "05/03/2024".
            Dim fixedDate As String = year & "0" & month & "0" & day
            If DateTime.TryParseExact(fixedDate, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, data) Then
                risultato = data.ToString("dd/MM/yyyy")
            End If
        ElseIf s.Length = 7 Then
            ' Caso yyyyM0MD se manca lo zero iniziale per il mese
            Dim year As String = s.Substring(0, 4)
            Dim month As String = s.Substring(4, 1)
            ' The single digit is always read as the month, so "2024123" becomes 23/01/2024, not 3
            ' December.
            Dim day As String = s.Substring(5, 2)
            Dim fixedDate As String = year & "0" & month & day
            If DateTime.TryParseExact(fixedDate, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, data) Then
                risultato = data.ToString("dd/MM/yyyy")
            End If
        End If

        Return risultato
    End Function


    Private Structure Args
        Public ComputerName As String
        Public IncludeUpdates As Boolean
    End Structure


End Class
