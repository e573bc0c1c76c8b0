' Collects inventory data about the local machine and watches its Application event log. The data
' covers the OS, processor, network, BIOS, domain role, disk space, client version, installed
' updates, hardware and NTFS permissions. Each collector writes an XML file under the base
' directory's tmp folder, either directly or through a Scrivi* helper. The file is named by
' CreaNomeFile with a prefix such as VER--, INF--, UPD-- or HWD--, and is then moved into the out
' folder, replacing any file of the same name there. WMI queries go through EseguiWmiQuery, which
' hands each result object to a lambda that fills a shared accumulator: a clsInfos, a permissions
' dictionary or an update list. Errors are logged through Globals.ScriviTxt and swallowed, and the
' shared m_run flag, cleared on cancellation or failure, ends LogApplication's wait loop.
Imports System.Diagnostics.Eventing.Reader
Imports System.Threading
Imports System.Xml
Imports Microsoft.Win32

Partial Public Class Main
#Region "Dichiarazioni"
    ''' <summary>
    ''' Shared Application-log watcher: LogApplication creates it only while this field is Nothing,
    ''' and disposes it and resets it to Nothing when it exits, so a later call builds a fresh one.
    ''' </summary>
    Shared watcherApplication As EventLogWatcher
#End Region

#Region "Funzioni NTFS"
    ''' <summary>
    ''' Returns each identity's rights on sharePath as one string, with keys compared
    ''' case-insensitively. Values are first gathered into a list per key so that AddPermissionValue
    ''' can drop repeats before they are joined; a key holding "Modifica" and "Lettura" becomes
    ''' "Modifica | Lettura".
    ''' </summary>
    Private Shared Function GetNtfsPermissions(scope As System.Management.ManagementScope, sharePath As String) As Dictionary(Of String, String)
        Dim permissions As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase) ' domain\account -> list of values

        Try
            ' A blank path returns an empty map without running any query.
            If String.IsNullOrWhiteSpace(sharePath) Then Return New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' The path is placed inside a single-quoted WQL literal, so it is escaped first; for
            ' example, C:\Data becomes C:\\Data in the query text.
            Dim query As New System.Management.ObjectQuery($"SELECT * FROM Win32_LogicalFileSecuritySetting WHERE Path='{EscapeWmiStringValue(sharePath)}'")
            ' Each security-setting object the query yields is passed to the lambda, which adds
            ' entries to the permissions dictionary captured by the closure.
            EseguiWmiQuery(scope, query, $"Win32_LogicalFileSecuritySetting({sharePath})",
                Sub(fileSetting)
                    FillNtfsPermissionsFromSecuritySetting(scope, fileSetting, permissions)
                End Sub, 30)
        Catch ex As Exception
            ' After logging, execution continues to the conversion below, so the caller gets
            ' whatever was gathered before the failure (possibly nothing) instead of an exception.
            Globals.ScriviTxt("ERR| GetNtfsPermissions: " & ex.Message & " path: " & sharePath, "Reg")
        End Try

        ' The result keeps the case-insensitive comparer, so lookups in GetPermissionForIdentity
        ' ignore case in domain and account names.
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each item In permissions
            result(item.Key) = String.Join(" | ", item.Value)
        Next

        Return result

    End Function

    ''' <summary>
    ''' Creates the key's list on first use and appends the value only if that exact
    ''' (case-sensitive) string is not already present, keeping first-seen order. A blank key or
    ''' value is ignored.
    ''' </summary>
    Private Shared Sub AddPermissionValue(permissions As Dictionary(Of String, List(Of String)), permissionKey As String, permissionValue As String)
        If String.IsNullOrWhiteSpace(permissionKey) OrElse String.IsNullOrWhiteSpace(permissionValue) Then Exit Sub
        If Not permissions.ContainsKey(permissionKey) Then
            permissions(permissionKey) = New List(Of String)()
        End If
        If Not permissions(permissionKey).Contains(permissionValue) Then
            permissions(permissionKey).Add(permissionValue)
        End If
    End Sub

    ''' <summary>
    ''' Tries the qualified key first, then the bare account, and returns an empty string when
    ''' neither is present. For example, domain "BUILTIN" with account "Administrators" tries
    ''' "BUILTIN\Administrators", then "Administrators".
    ''' </summary>
    Private Shared Function GetPermissionForIdentity(permissions As Dictionary(Of String, String), domain As String, account As String) As String
        Dim key As String = BuildPermissionKey(domain, account)

        If permissions.ContainsKey(key) Then
            Return permissions(key)
        End If

        If permissions.ContainsKey(account) Then
            Return permissions(account)
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' A blank domain or the literal "UNKNOWN" yields just the account (an empty string if account
    ''' is Nothing); any other domain yields "DOMAIN\account".
    ''' </summary>
    Private Shared Function BuildPermissionKey(domain As String, account As String) As String
        If String.IsNullOrWhiteSpace(domain) OrElse domain = "UNKNOWN" Then
            Return If(account, String.Empty)
        End If

        Return domain & "\" & account
    End Function

    ''' <summary>
    ''' Backslashes are doubled before quotes are escaped; the reverse order would double the
    ''' backslashes added for the quotes. Example: C:\it's becomes C:\\it\'s. Nothing becomes an
    ''' empty string.
    ''' </summary>
    Private Shared Function EscapeWmiStringValue(value As String) As String
        If value Is Nothing Then
            Return String.Empty
        End If

        Return value.Replace("\", "\\").Replace("'", "\'")
    End Function

    ''' <summary>
    ''' Converts a boxed WMI numeric value with the invariant culture; Nothing becomes 0, which
    ''' TraduciPermessiNtfs reports as "Sconosciuto (0)".
    ''' </summary>
    Private Shared Function GetAccessMaskValue(value As Object) As UInt32
        If value Is Nothing Then
            Return 0UI
        End If

        Return Convert.ToUInt32(value, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Turns an access mask into Italian labels. Each test requires every bit of a composite
    ''' FileSystemRights value, and a full-control match returns immediately without the other
    ''' labels.
    ''' </summary>
    Private Shared Function TraduciPermessiNtfs(accessMask As UInt32) As String
        Dim permessi As New List(Of String)
        ' FileSystemRights is Int32-based, so the UInt32 bits are reinterpreted through a byte
        ' copy; a direct conversion would overflow for masks with the top bit set.
        Dim maschera = CType(BitConverter.ToInt32(BitConverter.GetBytes(accessMask), 0), System.Security.AccessControl.FileSystemRights)

        ' Controllo permessi comuni (esempi)
        If ((maschera And System.Security.AccessControl.FileSystemRights.FullControl) = System.Security.AccessControl.FileSystemRights.FullControl) Then
            Return "Controllo completo"
        End If
        ' Composite rights overlap, so one mask can match several tests. A Modify mask (0x301BF)
        ' also contains the ReadAndExecute, ReadData, Read, Write and Delete bits, so it yields
        ' all six labels after "Modifica". A mask of 1 (ReadData) matches only ListDirectory and
        ' yields "Elenco cartella".
        If ((maschera And System.Security.AccessControl.FileSystemRights.Modify) = System.Security.AccessControl.FileSystemRights.Modify) Then
            permessi.Add("Modifica")
        End If
        If ((maschera And System.Security.AccessControl.FileSystemRights.ReadAndExecute) = System.Security.AccessControl.FileSystemRights.ReadAndExecute) Then
            permessi.Add("Lettura/Esecuzione")
        End If
        If ((maschera And System.Security.AccessControl.FileSystemRights.ListDirectory) = System.Security.AccessControl.FileSystemRights.ListDirectory) Then
            permessi.Add("Elenco cartella")
        End If
        If ((maschera And System.Security.AccessControl.FileSystemRights.Read) = System.Security.AccessControl.FileSystemRights.Read) Then
            permessi.Add("Lettura")
        End If
        If ((maschera And System.Security.AccessControl.FileSystemRights.Write) = System.Security.AccessControl.FileSystemRights.Write) Then
            permessi.Add("Scrittura")
        End If
        If ((maschera And System.Security.AccessControl.FileSystemRights.Delete) = System.Security.AccessControl.FileSystemRights.Delete) Then
            permessi.Add("Eliminazione")
        End If

        ' Nothing matched: the raw mask is shown in decimal; a mask of 0 gives "Sconosciuto (0)".
        If permessi.Count = 0 Then
            Return "Sconosciuto (" & accessMask.ToString() & ")"
        End If

        Return String.Join(", ", permessi.Distinct().ToArray())
    End Function

#End Region

    ''' <summary>
    ''' Appends one LogItem with the machine name and application version, each encrypted by CryXml,
    ''' to the VER-- file and then publishes that file to out.
    ''' </summary>
    Public Shared Sub PrendiVersioneClient()
        Try
            Dim m_PC As String = Environment.MachineName
            ' tmp and out are created on demand. The file is built in tmp, so it appears in out
            ' only after it has been fully written and closed.
            Dim PathTmp As String = System.AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
            If Not System.IO.Directory.Exists(PathTmp) Then
                System.IO.Directory.CreateDirectory(PathTmp)
            End If
            Dim PathOut As String = System.AppDomain.CurrentDomain.BaseDirectory & "\out\"
            If Not System.IO.Directory.Exists(PathOut) Then
                System.IO.Directory.CreateDirectory(PathOut)
            End If

            Dim NomeFile As String = CreaNomeFile(m_PC, "VER--", "")
            Dim temppathxml As String = PathTmp & NomeFile
            ' IniziaXml runs only when the tmp file is missing, so a tmp file left by an earlier
            ' run that never reached the move is loaded again and receives an additional LogItem.
            If Not System.IO.File.Exists(temppathxml) Then
                Call IniziaXml(temppathxml)
            End If

            Dim myDoc As New Xml.XmlDocument
            myDoc.Load(temppathxml)
            Dim myNameSpace As String
            ' New elements are created in the root's namespace so that they share the document
            ' element's namespace.
            myNameSpace = myDoc.DocumentElement.NamespaceURI

            Dim ChildElement As Xml.XmlElement = myDoc.CreateElement("LogItem", myNameSpace)

            Dim NomeElement As Xml.XmlElement = myDoc.CreateElement("Nome", myNameSpace)
            Dim VersioneClientElement As Xml.XmlElement = myDoc.CreateElement("VersioneClient", myNameSpace)

            ' IfNull turns Nothing into an empty string before encryption.
            NomeElement.InnerText = Globals.CryXml.EncryptData(Globals.IfNull(m_PC, ""))
            VersioneClientElement.InnerText = Globals.CryXml.EncryptData(Globals.IfNull(Windows.Forms.Application.ProductVersion, ""))

            ChildElement.AppendChild(NomeElement)
            ChildElement.AppendChild(VersioneClientElement)

            myDoc.DocumentElement.AppendChild(ChildElement)

            myDoc.PreserveWhitespace = True
            ' The document overwrites the same tmp file as UTF-16; the Using block closes the
            ' handle before the file is moved below.
            Using writer As New Xml.XmlTextWriter(temppathxml, System.Text.Encoding.Unicode)
                myDoc.WriteTo(writer)
            End Using
            ' File.Move throws when the target already exists, so an existing out file is
            ' overwritten with Copy and the tmp file is then deleted.
            If System.IO.File.Exists(temppathxml) Then
                Dim resultPath As String = PathOut & NomeFile
                If Not System.IO.File.Exists(resultPath) Then
                    System.IO.File.Move(temppathxml, resultPath)
                Else
                    System.IO.File.Copy(temppathxml, resultPath, True)
                    System.IO.File.Delete(temppathxml)
                End If
            End If
        Catch ex As Exception
            ' Any failure is only logged to RegInfo; no partial cleanup of tmp is attempted.
            Globals.ScriviTxt("ERR| PrendiVersioneClient: " & ex.Message, "RegInfo")
        End Try
    End Sub

    ''' <summary>
    ''' Fills a clsInfos through four WMI queries, adds the domain role, free disk space and agent
    ''' version, writes everything through ScriviInfoWindows into the INF-- tmp file, and moves that
    ''' file to out.
    ''' </summary>
    Private Shared Sub PrendiInfoMacchina()
        Try
            Dim WInfos As New clsInfos
            Globals.ScriviTxt("INFO| Start WMI: " & Environment.MachineName, "RegInfo")
            Dim m_PC As String = Environment.MachineName
            Dim PathTmp As String = System.AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
            If Not System.IO.Directory.Exists(PathTmp) Then
                System.IO.Directory.CreateDirectory(PathTmp)
            End If
            Dim PathOut As String = System.AppDomain.CurrentDomain.BaseDirectory & "\out\"
            If Not System.IO.Directory.Exists(PathOut) Then
                System.IO.Directory.CreateDirectory(PathOut)
            End If

            Dim NomeFile As String = CreaNomeFile(m_PC, "INF--", "")
            Dim temppathxml As String = PathTmp & NomeFile

            ' These fields start empty so that, if WMI fails before the Fill helpers run,
            ' ScriviInfoWindows receives empty strings for them.
            WInfos.SO = String.Empty
            WInfos.SP = String.Empty
            WInfos.IPS = String.Empty
            WInfos.MAC = String.Empty
            WInfos.BIOS_Version = String.Empty

            Dim WMITipoMacchina As String
            Dim spazioLiberoGB As Long
            Dim versAgent As String
            Try
                'WMI
                Dim startConfig = Stopwatch.StartNew()
                Dim options As New System.Management.ConnectionOptions()
                ' The connection allows up to 30 seconds and enables privileges on the local cimv2
                ' namespace; the elapsed connect time is logged.
                options.Timeout = TimeSpan.FromSeconds(30) ' Cambia il tempo necessario
                options.EnablePrivileges = True ' Assicurati che i privilegi siano abilitati
                Dim scope As New System.Management.ManagementScope("\\.\root\cimv2", options)
                Globals.ScriviTxt("INFO| PrendiWMI: connect start on \\.\root\cimv2", "RegInfo")
                scope.Connect()
                startConfig.Stop()
                Globals.ScriviTxt("INFO| PrendiWMI: connect ok in " & startConfig.ElapsedMilliseconds & " ms", "RegInfo")

                ' Query 1: Win32_OperatingSystem
                Dim querySearch As New System.Management.ObjectQuery("SELECT * FROM Win32_OperatingSystem")
                ' All four queries share one Try, so an exception in one skips the queries after
                ' it. The steps after the Try still run with whatever WInfos already holds. Every
                ' Fill helper writes into the same WInfos instance.
                EseguiWmiQuery(scope, querySearch, "Win32_OperatingSystem",
                    Sub(mObj)
                        FillInfoFromOperatingSystem(mObj, WInfos)
                    End Sub, 30)

                ' Query 2: Win32_Processor
                Dim queryProc As New System.Management.ObjectQuery("SELECT * FROM Win32_Processor")
                EseguiWmiQuery(scope, queryProc, "Win32_Processor",
                    Sub(mObjProc)
                        FillInfoFromProcessor(mObjProc, WInfos)
                    End Sub, 30)

                ' Query 3: Win32_NetworkAdapterConfiguration
                Dim queryRete As New System.Management.ObjectQuery("SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = True")
                ' Only IP-enabled adapters are returned; when there are several, each is handed to
                ' FillInfoFromNetworkAdapter in turn.
                EseguiWmiQuery(scope, queryRete, "Win32_NetworkAdapterConfiguration",
                    Sub(mObjRete)
                        FillInfoFromNetworkAdapter(mObjRete, WInfos)
                    End Sub, 30)

                ' Query 4: Win32_BIOS
                Dim querybios As New System.Management.ObjectQuery("SELECT * FROM Win32_BIOS")
                EseguiWmiQuery(scope, querybios, "Win32_BIOS",
                    Sub(mObjbios)
                        FillInfoFromBios(mObjbios, WInfos)
                    End Sub, 30)
            Catch mex As System.Management.ManagementException
                Globals.ScriviTxt("ERR| PrendiWMI ManagementException: " & mex.ErrorCode.ToString() & " - " & mex.Message, "RegInfo")
            Catch uaex As UnauthorizedAccessException
                Globals.ScriviTxt("ERR| PrendiWMI UnauthorizedAccessException: " & uaex.Message, "RegInfo")
            Catch ex As Exception
                Globals.ScriviTxt("ERR| PrendiWMI Exception: " & ex.Message, "RegInfo")
            End Try

            'Variabili WMI
            WMITipoMacchina = String.Empty
            ' Defaults are set before the Try, so a failure leaves empty or zero values. The calls
            ' run in order, so an exception in CaricaInfoDisco also leaves versAgent empty.
            spazioLiberoGB = 0
            versAgent = String.Empty
            Try
                'Prendo il Tipo Macchina
                WMITipoMacchina = PrendiTipoMacchina(m_PC)
                'Prendo lo spazio libero su disco
                spazioLiberoGB = CaricaInfoDisco(m_PC, "", "")
                'Prendo la versione dell'Agent
                versAgent = Application.ProductVersion
            Catch ex As Exception
                Globals.ScriviTxt("ERR| PrendiVariabiliWmi: " & ex.Message, "RegInfo")
            End Try
            ' This runs even when every WMI step failed, producing a file with default values.
            ScriviInfoWindows(m_PC, WInfos.SO, WInfos.SP, WInfos.CPU, WInfos.MAC, WInfos.BIOS_Version,
                              WMITipoMacchina, spazioLiberoGB, versAgent, temppathxml)
            Globals.ScriviTxt("INFO| Client:" & versAgent & " - " & m_PC, "RegInfo")

            ' Same publish step as in PrendiVersioneClient: Move when out has no such file,
            ' otherwise Copy with overwrite and then Delete.
            If System.IO.File.Exists(temppathxml) Then
                Dim resultPath As String = PathOut & NomeFile
                If Not System.IO.File.Exists(resultPath) Then
                    System.IO.File.Move(temppathxml, resultPath)
                Else
                    System.IO.File.Copy(temppathxml, resultPath, True)
                    System.IO.File.Delete(temppathxml)
                End If
            End If
        Catch ex As Exception
            Globals.ScriviTxt("ERR| PrendiInfoLocale: " & ex.Message, "RegInfo")
        End Try
    End Sub

    ''' <summary>
    ''' Maps Win32_ComputerSystem.DomainRole 0 to 5 to a label, from standalone workstation up to
    ''' primary domain controller. An unlisted role or any error leaves "ND". If several objects are
    ''' returned, the last one wins. m_pc is used only in the error log; the query always targets
    ''' the local machine.
    ''' </summary>
    Private Shared Function PrendiTipoMacchina(m_pc As String) As String
        Dim TipoMacchina = "ND"
        Try
            'WMI Query
            'Connect to WMI Namespace
            Dim [scope] As New System.Management.ManagementScope("\\.\root\CIMV2")
            Dim queryS As New System.Management.ObjectQuery("SELECT * FROM Win32_ComputerSystem")
            Dim querySearch As New System.Management.ManagementObjectSearcher([scope], queryS)
            Dim pcRole As System.Management.ManagementObjectCollection = querySearch.Get()

            For Each mObj As System.Management.ManagementObject In pcRole
                ' The comparison works on the integer role code; for example, a domain-joined
                ' workstation reports 1 and gets "Workstation: Domain".
                Select Case Convert.ToInt32(mObj("DomainRole"))
                    Case 0
                        TipoMacchina = "Workstation: StandAlone"
                        Exit Select
                    Case 1
                        TipoMacchina = "Workstation: Domain"
                        Exit Select
                    Case 2
                        TipoMacchina = "Server: StandAlone"
                        Exit Select
                    Case 3
                        TipoMacchina = "Server: Domain"
                        Exit Select
                    Case 4
                        TipoMacchina = "Backup DC"
                        Exit Select
                    Case 5
                        TipoMacchina = "Domain Controller"
                        Exit Select
                End Select
            Next
        Catch ex As Exception
            Globals.ScriviTxt("ERR| PrendiTipoMacchine: " & ex.Message & " pc: " & m_pc, "RegInfo")
        End Try
        Return TipoMacchina
    End Function

    ''' <summary>
    ''' Writes installed updates into the UPD-- file, first the Win32_QuickFixEngineering hotfixes
    ''' and then the package entries read from the registry; y counts the entries from both sources.
    ''' </summary>
    Private Shared Sub PrendiUpdates(m_pc As String)
        Try
            Dim Updates = New List(Of WindowsUpdateInfo)
            'PC
            Dim NomePC As String = m_pc
            Dim PathTmp As String = System.AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
            If Not System.IO.Directory.Exists(PathTmp) Then
                System.IO.Directory.CreateDirectory(PathTmp)
            End If
            Dim PathOut As String = System.AppDomain.CurrentDomain.BaseDirectory & "\out\"
            If Not System.IO.Directory.Exists(PathOut) Then
                System.IO.Directory.CreateDirectory(PathOut)
            End If
            Dim NomeFile As String = CreaNomeFile(NomePC, "UPD--", "")
            Dim temppathxml As String = PathTmp & NomeFile
            'Info Update OS
            Dim scope As New System.Management.ManagementScope("\\.\root\CIMV2")
            scope.Connect()

            Dim queryS As New System.Management.ObjectQuery("SELECT * FROM Win32_QuickFixEngineering")
            Dim y = 0
            Updates = New List(Of WindowsUpdateInfo)()
            ' Results are collected into Updates first and written only after the query finishes.
            ' Title and Description both come from the Description property. The stored SupportUrl
            ' and Severity are not what gets written: ScriviUpdateXml receives GetUpdateSupportUrl
            ' and GetUpdateSeverity computed from the HotFixID.
            EseguiWmiQuery(scope, queryS, "Win32_QuickFixEngineering",
                Sub(mObjU)
                    Dim updateInfo As New WindowsUpdateInfo() With {
                        .Title = Globals.IfNull(mObjU("Description"), ""),
                        .Description = Globals.IfNull(mObjU("Description"), "N/A"),
                        .SupportUrl = Globals.IfNull(mObjU("InstalledOn"), ""),
                        .InstallDate = Globals.IfNull(mObjU("InstalledOn"), ""),
                        .Severity = "",
                        .IsInstalled = "True",
                        .IsDownloaded = "True",
                        .UpdateId = Globals.IfNull(mObjU("HotFixID"), "")
                        }
                    Updates.Add(updateInfo)
                End Sub, 30)

            For Each update As WindowsUpdateInfo In Updates
                'Scrivo xml
                Call ScriviUpdateXml(Globals.m_PC, update.Title, update.Description, GetUpdateSupportUrl(update.UpdateId), update.InstallDate, GetUpdateSeverity(update.UpdateId), update.IsInstalled, update.IsDownloaded, update.UpdateId, temppathxml)
                y += 1
                ' Cancellation stops the hotfix loop and clears the shared m_run, which also ends
                ' LogApplication's wait loop. The registry entries below are still written and the
                ' file is still moved.
                If Globals.cts.Token.IsCancellationRequested = True Then
                    Globals.ScriviTxt("WARN| IsCancellationRequested", "RegInfo")
                    m_run = False
                    Exit For
                End If
            Next
            'Updates from Registry
            Try
                ' Registry reading has its own Try, so a failure there still lets the WMI results
                ' be published.
                Dim registryUpdates As List(Of WindowsUpdateInfo) = GetUpdatesFromRegistry()
                For Each update As WindowsUpdateInfo In registryUpdates
                    'Scrivo xml
                    Call ScriviUpdateXml(Globals.m_PC, update.Title, update.Description, GetUpdateSupportUrl(update.UpdateId), update.InstallDate, GetUpdateSeverity(update.UpdateId), update.IsInstalled, update.IsDownloaded, update.UpdateId, temppathxml)
                    y += 1
                Next
            Catch ex As Exception
                Globals.ScriviTxt("ERR| Error reading Registry updates: " & ex.Message, "RegInfo")
            End Try
            Globals.ScriviTxt("INFO| UPD: Count " & y & " - " & m_pc, "RegInfo")

            If System.IO.File.Exists(temppathxml) Then
                Dim resultPath As String = PathOut & NomeFile
                If Not System.IO.File.Exists(resultPath) Then
                    System.IO.File.Move(temppathxml, resultPath)
                Else
                    System.IO.File.Copy(temppathxml, resultPath, True)
                    System.IO.File.Delete(temppathxml)
                End If
            End If
        Catch ex As Exception
            Globals.ScriviTxt("ERR| PrendiUpdates: " & ex.Message & " pc: " & m_pc, "RegInfo")
        End Try
    End Sub

    ''' <summary>
    ''' Looks through the Component Based Servicing package names for the KB number without its "KB"
    ''' prefix; "KB1234567" matches any name containing "1234567". The first matching package that
    ''' has MoreInfoURL supplies the result. Otherwise, or on any error (including a Nothing kbId),
    ''' the fixed support-site address is returned.
    ''' </summary>
    Private Shared Function GetUpdateSupportUrl(ByVal kbId As String) As String
        Try
            Dim packagesKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Component Based Servicing\Packages"
            Using key = Registry.LocalMachine.OpenSubKey(packagesKey)
                If key IsNot Nothing Then
                    For Each packageName In key.GetSubKeyNames()
                        ' An empty kbId strips to an empty string, which every name contains, so
                        ' the first package with MoreInfoURL is returned.
                        If packageName.Contains(kbId.Replace("KB", "")) Then
                            Using subKey = key.OpenSubKey(packageName)
                                Dim supportUrl = subKey?.GetValue("MoreInfoURL")
                                If supportUrl IsNot Nothing Then
                                    Return supportUrl.ToString()
                                End If
                            End Using
                        End If
                    Next
                End If
            End Using
        Catch
            ' Silently fail
        End Try
        Return "https://support.microsoft.com"
    End Function

    ''' <summary>
    ''' Severity depends only on the ID prefix, and only when the Results\Install key opens.
    ''' "KB5..." gives "Important" and "KB4..." gives "Critical". Any other ID, a missing key or an
    ''' error gives "Moderate".
    ''' </summary>
    Private Shared Function GetUpdateSeverity(ByVal kbId As String) As String
        Try
            Dim resultsKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update\Results\Install"
            Using key = Registry.LocalMachine.OpenSubKey(resultsKey)
                If key IsNot Nothing Then
                    Dim lastSuccessTime = key.GetValue("LastSuccessTime")
                    ' StartsWith is case-sensitive here, so "kb5..." falls through to "Moderate".
                    If kbId.StartsWith("KB5") Then Return "Important"
                    If kbId.StartsWith("KB4") Then Return "Critical"
                End If
            End Using
        Catch
            ' Silently fail
        End Try
        Return "Moderate" ' Default severity
    End Function

    ''' <summary>
    ''' Scans both registry locations, reading at most the first 100 subkeys of each, and keeps the
    ''' subkeys whose PackageName value contains "KB". The package name fills Title, Description and
    ''' UpdateId. InstallDate is the time of this scan, not the update's install time.
    ''' </summary>
    Private Shared Function GetUpdatesFromRegistry() As List(Of WindowsUpdateInfo)
        Dim registryUpdates As New List(Of WindowsUpdateInfo)

        Try
            ' Define all registry paths for updates
            Dim updatePaths() As String = {
                "SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update\Results\Install",
                "SOFTWARE\Microsoft\Windows\CurrentVersion\Component Based Servicing\Packages"
            }

            For Each path In updatePaths
                Try
                    ' Each path and each subkey has its own Catch, so an unreadable key is skipped
                    ' without dropping the entries already collected.
                    Using key = Registry.LocalMachine.OpenSubKey(path)
                        If key IsNot Nothing Then
                            ' Take up to 100 subkeys
                            For Each subKeyName In key.GetSubKeyNames().Take(100)
                                Try
                                    Using subKey = key.OpenSubKey(subKeyName)
                                        If subKey IsNot Nothing Then
                                            ' ?. yields Nothing when the value is absent, and that
                                            ' case is filtered out by the IsNullOrEmpty test
                                            ' below.
                                            Dim packageName As String = subKey.GetValue("PackageName")?.ToString()

                                            If Not String.IsNullOrEmpty(packageName) AndAlso packageName.Contains("KB") Then
                                                Dim updateInfo As New WindowsUpdateInfo() With {
                                                .Title = packageName,
                                                .Description = packageName,
                                                .SupportUrl = "https://support.microsoft.com",
                                                .InstallDate = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"),
                                                .Severity = "Moderate",
                                                .IsInstalled = "True",
                                                .IsDownloaded = "True",
                                                .UpdateId = packageName
                                            }
                                                registryUpdates.Add(updateInfo)
                                            End If
                                        End If
                                    End Using
                                Catch
                                    ' Skip this subkey if we can't read it
                                    Continue For
                                End Try
                            Next
                        End If
                    End Using
                Catch
                    ' Skip this path if we can't access it
                    Continue For
                End Try
            Next
        Catch ex As Exception
            Globals.ScriviTxt("ERR| GetUpdatesFromRegistry error: " & ex.Message, "RegInfo")
        End Try

        Return registryUpdates
    End Function

    ''' <summary>
    ''' Fetches the program list through InstalledProgram and hands it to CaricaProgrammi. Failures
    ''' are logged with a localized message followed by the machine name.
    ''' </summary>
    Private Shared Sub PrendiProgrammi(m_pc As String)
        Try
            Dim InstalledPrograms As List(Of InstalledProgram) =
                    InstalledProgram.GetInstalledPrograms(m_pc, True)
            CaricaProgrammi(InstalledPrograms)
        Catch ex As Exception
            Globals.ScriviTxt("ERR| " & Blog.Localizer.Traduzioni.Traduci("taskmachine.autolog.scanfallito", Globals.m_LinguaAttiva) & m_pc & " - " & ex.Message, "RegInfo")
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for hardware: the list returned by GetHardware holds hardware entries despite
    ''' the variable's name, and CaricaHardware writes it out.
    ''' </summary>
    Private Shared Sub PrendiHardware(m_pc As String)
        Try
            Dim InstalledPrograms As List(Of InstalledProgram) =
                    InstalledProgram.GetHardware(m_pc)
            CaricaHardware(InstalledPrograms)
        Catch ex As Exception
            Globals.ScriviTxt("ERR| " & Blog.Localizer.Traduzioni.Traduci("taskmachine.autolog.scanhardwarefallito", Globals.m_LinguaAttiva) & m_pc & " - " & ex.Message, "RegInfo")
        End Try
    End Sub

    ''' <summary>
    ''' Writes each entry through ScriviProgrammaXml into the HWD-- file and then publishes the file
    ''' to out. A Nothing list writes no file.
    ''' </summary>
    Private Shared Sub CaricaHardware(InstalledPrograms As List(Of InstalledProgram))
        Try
            If Not InstalledPrograms Is Nothing Then
                'PC
                Dim m_PC As String = MacchinaSelezionata.TrimEnd()
                Dim PathTmp As String = System.AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
                If Not System.IO.Directory.Exists(PathTmp) Then
                    System.IO.Directory.CreateDirectory(PathTmp)
                End If
                Dim PathOut As String = System.AppDomain.CurrentDomain.BaseDirectory & "\out\"
                If Not System.IO.Directory.Exists(PathOut) Then
                    System.IO.Directory.CreateDirectory(PathOut)
                End If
                Dim NomeFile As String = CreaNomeFile(m_PC, "HWD--", "")
                Dim temppathxml As String = PathTmp & NomeFile

                For i = 0 To InstalledPrograms.Count - 1
                    Dim DisplayName As String = PreparaStringaDB(InstalledPrograms(i).DisplayName)
                    Dim Version As String = InstalledPrograms(i).Version
                    Dim Update As String = InstalledPrograms(i).IsUpdate
                    Dim Gruppo As String = InstalledPrograms(i).Group
                    'Data ultimo Aggiornamento
                    Dim LastChange As String = InstalledPrograms(i).Installed
                    Dim ThisDay As Date = System.DateTime.Now.Date
                    ' A non-empty install date goes through FormattaData and then CDate. A value
                    ' CDate cannot parse throws, and the outer Catch logs it, so the loop stops
                    ' and the tmp file is not moved to out.
                    If LastChange <> "" Then
                        LastChange = FormattaData(LastChange)
                        ThisDay = CDate(LastChange)
                    End If
                    Dim Produttore As String = InstalledPrograms(i).Vendor
                    ' Every record is tagged TipoPC "C". TipoRecord is "S" for the group
                    ' "Services" or "Servizi" and "H" for all other groups.
                    Dim TipoPC As String = "C"
                    Dim TipoRecord As String = "H"
                    If Gruppo = "Services" Or Gruppo = "Servizi" Then TipoRecord = "S"

                    Call ScriviProgrammaXml(Globals.m_PC, DisplayName, Version, Gruppo,
                                            LastChange, TipoPC, temppathxml, TipoRecord, Produttore, "")
                    ' Cancellation clears m_run and stops the loop; the entries written so far are
                    ' still published below.
                    If Globals.cts.Token.IsCancellationRequested = True Then
                        Globals.ScriviTxt("WARN| IsCancellationRequested", "RegInfo")
                        m_run = False
                        Exit For
                    End If
                Next
                Globals.ScriviTxt("INFO| HWD: Count " & InstalledPrograms.Count & " - " & m_PC, "RegInfo")

                If System.IO.File.Exists(temppathxml) Then
                    Dim resultPath As String = PathOut & NomeFile
                    If Not System.IO.File.Exists(resultPath) Then
                        System.IO.File.Move(temppathxml, resultPath)
                    Else
                        System.IO.File.Copy(temppathxml, resultPath, True)
                        System.IO.File.Delete(temppathxml)
                    End If
                End If
            End If
        Catch ex As Exception
            Globals.ScriviTxt("ERR| " & Blog.Localizer.Traduzioni.Traduci("taskextra.autolog.impcaricareinfohardware", Globals.m_LinguaAttiva) & MacchinaSelezionata & " - " & ex.Message.ToString, "RegInfo")
        End Try
    End Sub

    ''' <summary>
    ''' Tries File.Delete up to retryCount times, sleeping delay milliseconds after each IOException
    ''' except the last. With the defaults that means 3 attempts and at most 1000 ms of waiting.
    ''' Other exception types are not caught and propagate. A retryCount below 1 makes no attempt at
    ''' all.
    ''' </summary>
    Private Shared Sub DeleteFileWithRetry(ByVal filePath As String, Optional ByVal retryCount As Integer = 3, Optional ByVal delay As Integer = 500)
        For i As Integer = 1 To retryCount
            Try
                System.IO.File.Delete(filePath)
                ' A successful delete ends the loop; a missing file also lands here, because
                ' File.Delete does not treat it as an error.
                Exit For
            Catch ex As System.IO.IOException
                ' On the last failed attempt the error is logged and Globals.IsTransfer is
                ' cleared; nothing is thrown to the caller.
                If i = retryCount Then
                    Globals.ScriviTxt("ERR| On deleting file after retries: " & ex.Message, "Reg")
                    Globals.IsTransfer = False
                Else
                    Thread.Sleep(delay)
                End If
            End Try
        Next
    End Sub

#Region "LOG"

    ''' <summary>
    ''' Creates the Application-log watcher if none exists, routing new records to
    ''' ApplicationLog_OnEventRecordWritten, then holds the calling thread, checking m_run every 500
    ''' ms. Whenever it leaves (m_run False, thread abort or error), the Finally block detaches the
    ''' handler, disables and disposes the watcher, and clears the shared field.
    ''' </summary>
    Private Shared Sub LogApplication()
        Try
            ' If a watcher already exists it is reused without subscribing again, but it is still
            ' disposed when this call exits.
            If watcherApplication Is Nothing Then
                Dim query As EventLogQuery
                query = New EventLogQuery("Application", PathType.LogName)
                watcherApplication = New EventLogWatcher(query)
                AddHandler watcherApplication.EventRecordWritten,
                    New EventHandler(Of EventRecordWrittenEventArgs)(AddressOf ApplicationLog_OnEventRecordWritten)
                watcherApplication.Enabled = True
                Globals.ScriviTxt("INFO| Start Application EventLogWatcher", "RegApplication")
            End If
            ' The loop only waits; events arrive on the watcher's own callbacks while this thread
            ' sleeps.
            While m_run
                Thread.Sleep(500) ' Breve pausa per evitare un ciclo infinito
            End While
        Catch ex As ThreadAbortException
            Return
        Catch ex As Exception
            ' Any other error clears m_run as well, so the other loops that check the flag also
            ' stop.
            m_run = False
            Globals.ScriviTxt("ERR| LogApplication: " & ex.Message, "RegApplication")
            Return
        Finally
            ' Cleanup errors are swallowed so that the Finally block itself never throws.
            Try
                If watcherApplication IsNot Nothing Then
                    RemoveHandler watcherApplication.EventRecordWritten, AddressOf ApplicationLog_OnEventRecordWritten
                    watcherApplication.Enabled = False
                    watcherApplication.Dispose()
                    watcherApplication = Nothing
                End If
            Catch
            End Try
        End Try
    End Sub

#End Region

End Class
