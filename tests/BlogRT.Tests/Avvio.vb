Imports System.Threading
Imports BlogRT

''' <summary>
''' Starts the real BlogRT Main once for all the job tests: config.xml, remote-access logs, inventory
''' registry keys, the 001 update feed, older Security events and an empty event file are in place
''' first; the tests then drop event files into the watched logs and look for the encrypted items in out\.
''' </summary>
Public Class Avvio
    Implements IDisposable

    ''' <summary>
    ''' config.xml, files.ini, the Reg*.log files and the out, tmp and eventlog folders are all kept
    ''' under this folder.
    ''' </summary>
    Public Shared ReadOnly Base As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>Remote-access logs: a folder with no dot in its path, as the archive step needs.</summary>
    Public Shared ReadOnly Remoto As String = Path.Combine(Path.GetTempPath(), "blogrt" & Guid.NewGuid().ToString("N"))
    Private ReadOnly principale As Thread
    ''' <summary>
    ''' This counter gives the event file names: Interlocked.Increment in Scrivi keeps them unique
    ''' across threads, starting from e1001.
    ''' </summary>
    Private Shared numero As Integer = 1000

    Public Sub New()
        ' Output from earlier runs is removed, so Trova cannot match an item that an older run
        ' wrote.
        For Each d In {"out", "tmp", "eventlog"}
            If Directory.Exists(Path.Combine(Base, d)) Then Directory.Delete(Path.Combine(Base, d), True)
        Next
        ' These folders match the paths that ScriviConfig writes into config.xml, under
        ' PathSplashTopClient, PathSplashTopServer, PathIperius and PathUtenti.
        Directory.CreateDirectory(Path.Combine(Remoto, "stc/log"))
        Directory.CreateDirectory(Path.Combine(Remoto, "sts/log"))
        Directory.CreateDirectory(Path.Combine(Remoto, "ip"))
        Directory.CreateDirectory(Path.Combine(Remoto, "users/bob/appdata/roaming/teamviewer"))
        Directory.CreateDirectory(Path.Combine(Remoto, "users/carla/appdata/roaming/teamviewer"))
        File.WriteAllText(Path.Combine(Remoto, "stc/log/client_log.txt"),
            "Mar 05 09:05:03.007 [12] >starting auth for mario" & vbLf & "Mar 05 09:07:00.500 [12] >Session UI closed" & vbLf)
        File.WriteAllText(Path.Combine(Remoto, "sts/log/SRLog.txt"),
            "Mar 05 09:05:03 [77] >client connect PC-REMOTE 0x1" & vbLf & "Mar 05 09:09:03 [77] >Stop Begin" & vbLf)
        File.WriteAllText(Path.Combine(Remoto, "ip/session1.log"),
            "2026-03-05 09:05:03;INFO;[Session] Username: mario" & vbLf & "2026-03-05 09:05:04;INFO;[Session] Connection logged in from PC-REMOTE" & vbLf)
        File.WriteAllText(Path.Combine(Remoto, "ip/session2.log"), "2026-03-06 10:00:00;INFO;[Session] Connection logged in from PC-SECOND" & vbLf)
        ' Each field is padded to 32 characters, so the line is made of fixed-width columns.
        File.WriteAllText(Path.Combine(Remoto, "users/bob/appdata/roaming/teamviewer/Connections.txt"),
            String.Concat({"PC-REMOTE", "2026-03-05 09:05:03", "2026-03-05 09:45:00", "mario", "Remote Support", "123456789"}.Select(Function(x) x.PadRight(32))) & vbLf)
        File.WriteAllText(Path.Combine(Remoto, "users/carla/appdata/roaming/teamviewer/Connections.txt"),
            String.Concat({"PC-SECOND", "2026-03-06 10:00:00", "2026-03-06 10:30:00", "carla", "Remote Support", "987654321"}.Select(Function(x) x.PadRight(32))) & vbLf)
        Semina()
        ' DataRiferimento is set to 30 minutes ago. AvviaFeed runs inside this expression before
        ' chiavePubblica is read, because the left operand of & is evaluated first; if the two
        ' parts were swapped, the key would still be Nothing.
        ScriviConfig($"<DataRiferimento valore=""{Date.Now.AddMinutes(-30)}""/><UpdateLocation valore=""{AvviaFeed()}""/>" &
            $"<UpdateApplicationId valore=""{AppId}""/><UpdatePublicKeyToken valore=""{Security.SecurityElement.Escape(chiavePubblica)}""/>")
        File.WriteAllText(Path.Combine(Base, "files.ini"), "C:\Dati" & vbLf)

        ' Catch-up: only the events after DataRiferimento are read.
        Logoff("300", Date.UtcNow.AddMinutes(-60))
        Logoff("301", Date.UtcNow.AddMinutes(-10))
        Scrivi("Security", Evento(4625, Fallito4625, "An account failed to log on.", rid:="302", quando:=Date.UtcNow.AddMinutes(-5), task:=12544))
        Scrivi("Security", Evento(4740, {"luigi", "PC01", "S-1-5-21-1-1002", "S-1-5-18", "PC01$", "WORKGROUP", "0x3e7"}, "A user account was locked out.",
            rid:="303", quando:=Date.UtcNow.AddMinutes(-5), task:=13824))
        ' An empty event file named after this run is placed in the Security folder before Main
        ' starts.
        File.WriteAllText(Path.Combine(Base, "eventlog", "Security", Nome & ".xml"), "")

        ' A background thread, so the test host can end even if Main never returns.
        principale = New Thread(AddressOf Main.Main) With {.IsBackground = True}
        principale.Start()
        ' The watchers raise only files written after they start.
        Dim fino As Date = Now.AddSeconds(20)
        ' Waits up to 20 seconds for all six Reg*.log files to exist and contain "Start", because
        ' the watchers only pick up files written after they start.
        While Now < fino AndAlso Not {"RegSecurity", "RegSystem", "RegApplication", "RegPrint", "RegPS", "RegDef"}.All(
            Function(n) File.Exists(Path.Combine(Base, n & ".log")) AndAlso File.ReadAllText(Path.Combine(Base, n & ".log")).Contains("Start"))
            Thread.Sleep(100)
        End While
        Thread.Sleep(500)
    End Sub

    ''' <summary>config.xml: the keys BlogRT's Globals read once per process (language, tracking, remote-access paths), then the given ones.</summary>
    Public Shared Sub ScriviConfig(altre As String)
        ' The temp path may contain "/"; it is turned into "\" to match the Windows-style paths
        ' written into config.xml.
        Dim r As String = Remoto.Replace("/", "\")
        File.WriteAllText(Path.Combine(Base, "config.xml"),
            "<?xml version=""1.0"" encoding=""utf-8""?><configuration><Lingua valore=""en""/><AbilitaTracking valore=""True""/>" &
            $"<PathSplashTopClient valore=""{r}\stc\log\client_log.txt""/><PathSplashTopServer valore=""{r}\sts\log\SRLog.txt""/>" &
            $"<PathIperius valore=""{r}\ip""/><PathUtenti valore=""{r}\users\""/>" & altre & "</configuration>")
    End Sub

    ''' <summary>Inventory sources in Mono's registry (build.sh gives the run its own: MONO_REGISTRY_PATH), under names of this run (removed at the end).</summary>
    Public Shared ReadOnly Nome As String = "BlogRTTest" & Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' Semina reaches these keys by position, so their order must match the indexes it uses;
    ''' Dispose removes every one of them.
    ''' </summary>
    Private Shared ReadOnly ChiaviSeminate As String() = {"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & Nome,
        "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & Nome & "KB", "SYSTEM\CurrentControlSet\Services\" & Nome,
        "SYSTEM\CurrentControlSet\Enum\" & Nome, "SYSTEM\CurrentControlSet\Control\Class\{" & Nome & "}",
        "SOFTWARE\Microsoft\Windows\CurrentVersion\Component Based Servicing\Packages\Package_for_KB" & Nome}

    Private Shared Sub Semina()
        Dim hklm = Microsoft.Win32.Registry.LocalMachine
        Using k = hklm.CreateSubKey(ChiaviSeminate(0))
            k.SetValue("DisplayName", Nome & " App") : k.SetValue("DisplayVersion", "2.1") : k.SetValue("Publisher", "Test Srl")
            k.SetValue("InstallDate", "20240105") : k.SetValue("InstallLocation", "C:\TestApp")
        End Using
        Using k = hklm.CreateSubKey(ChiaviSeminate(1))
            k.SetValue("DisplayName", Nome & " Update") : k.SetValue("ParentDisplayName", Nome & " App") : k.SetValue("ReleaseType", "Update")
        End Using
        Using k = hklm.CreateSubKey(ChiaviSeminate(2))
            k.SetValue("DisplayName", Nome & " Service") : k.SetValue("Type", 16, Microsoft.Win32.RegistryValueKind.DWord)
        End Using
        ' The device's Driver value "{Nome}\0001" points to the Class subkey created below, where
        ' DriverVersion is stored.
        Using k = hklm.CreateSubKey(ChiaviSeminate(3) & "\DEV_1\1")
            k.SetValue("DeviceDesc", "@net.inf,%nic%;" & Nome & " NIC") : k.SetValue("Mfg", "@net.inf,%m%;Test Corp")
            k.SetValue("Class", "Net") : k.SetValue("Driver", "{" & Nome & "}\0001")
        End Using
        Using k = hklm.CreateSubKey(ChiaviSeminate(4) & "\0001")
            k.SetValue("DriverVersion", "1.2.3.4")
        End Using
        Using k = hklm.CreateSubKey(ChiaviSeminate(5))
            k.SetValue("PackageName", "Package_for_KB" & Nome)
        End Using
    End Sub

    ''' <summary>The 001 update server: version 9.0.0.0 published by the stand-in, served on 127.0.0.1; paths asked are kept.</summary>
    Public Shared ReadOnly AppId As Guid = Guid.NewGuid()
    ''' <summary>A failed network logon (logon type 3 at property 10).</summary>
    Public Shared ReadOnly Fallito4625 As String() = {"S-1-0-0", "-", "-", "0x0", "S-1-0-0", "mario", "PC01", "0xc000006d", "%%2313", "0xc000006a", "3",
        "NtLmSsp", "NTLM", "PC-REMOTE", "-", "-", "0", "0x0", "-", "127.0.0.1", "51234"}
    Public Shared ReadOnly Richieste As New Concurrent.ConcurrentQueue(Of String)
    Private Shared chiavePubblica As String
    Private feed As Net.HttpListener

    Private Function AvviaFeed() As String
        Dim cartella As String = Path.Combine(Remoto, "feed")
        Directory.CreateDirectory(Path.Combine(cartella, "src"))
        File.WriteAllText(Path.Combine(cartella, "src", "BlogRT.txt"), "9.0.0.0")
        ' The public half goes into config.xml as UpdatePublicKeyToken, and the private half signs
        ' what Publish writes to the feed folder.
        Using rsa As New Security.Cryptography.RSACryptoServiceProvider(1024)
            chiavePubblica = rsa.ToXmlString(False)
            LannoRexPublisher.Publisher.Publish(Path.Combine(cartella, "src"), rsa.ToXmlString(True), Path.Combine(cartella, "blogrt"), AppId, New Version(9, 0, 0, 0), "notes", Date.UtcNow.AddDays(-1))
        End Using
        ' Port 0 lets the system choose a free port; the TcpListener is stopped only to free that
        ' port for the HttpListener on the same address.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim url As String = $"http://127.0.0.1:{CType(l.LocalEndpoint, Net.IPEndPoint).Port}/"
        l.Stop()
        feed = New Net.HttpListener()
        feed.Prefixes.Add(url)
        feed.Start()
        Dim servi As New Thread(Sub()
                                    While feed.IsListening
                                        Try
                                            ' GetContext blocks until a request arrives; once
                                            ' Dispose stops the listener it throws, the empty
                                            ' Catch swallows that, and the While ends because
                                            ' IsListening is then False.
                                            Dim c = feed.GetContext()
                                            ' Every requested path is queued, so tests can check
                                            ' which files the updater asked for.
                                            Richieste.Enqueue(c.Request.Url.AbsolutePath)
                                            ' The URL path is mapped to a file under the feed
                                            ' folder: the slashes at both ends are trimmed and
                                            ' "//" is reduced to "/".
                                            Dim f As String = Path.Combine(cartella, c.Request.Url.AbsolutePath.Trim("/"c).Replace("//", "/"))
                                            c.Response.StatusCode = If(File.Exists(f), 200, 404)
                                            ' Existing files answer 200 and others 404, but a body
                                            ' is written only for GET, so other methods get just
                                            ' the status.
                                            If File.Exists(f) AndAlso c.Request.HttpMethod = "GET" Then c.Response.OutputStream.Write(File.ReadAllBytes(f), 0, CInt(New FileInfo(f).Length))
                                            c.Response.Close()
                                        Catch
                                        End Try
                                    End While
                                End Sub) With {.IsBackground = True}
        servi.Start()
        ' The update location is the "blogrt" folder that Publish wrote into under the feed
        ' folder.
        Return url & "blogrt/"
    End Function

    Private Shared Sub Logoff(rid As String, quando As Date)
        Scrivi("Security", Evento(4634, {"S-1-5-21-1-1001", "mario", "PC01", "0x1a2b3c", "10"},
            "An account was logged off." & vbLf & vbLf & "Subject:" & vbLf & vbTab & "Account Name:" & vbTab & "mario" & vbLf &
            vbTab & "Logon ID:" & vbTab & "0x1A2B3C" & vbLf & vbLf & "Logon Type:" & vbTab & vbTab & vbTab & "10", rid:=rid, quando:=quando, task:=12545))
    End Sub

    ''' <summary>An event in Windows' event XML form.</summary>
    Public Shared Function Evento(id As Integer, dati As String(), messaggio As String, Optional rid As String = "1", Optional quando As Date? = Nothing,
                                  Optional level As Integer = 0, Optional task As Integer = 0, Optional provider As String = "Microsoft-Windows-Security-Auditing",
                                  Optional nomi As String() = Nothing) As XElement
        Dim ns As XNamespace = "http://schemas.microsoft.com/win/2004/08/events/event"
        ' Without nomi, the Data elements are named p0, p1 and so on by their position; without
        ' quando, the event gets the current UTC time, written in the format with Z.
        Return New XElement(ns + "Event",
            New XElement(ns + "System",
                New XElement(ns + "Provider", New XAttribute("Name", provider)),
                New XElement(ns + "EventID", id), New XElement(ns + "Level", level), New XElement(ns + "Task", task),
                New XElement(ns + "TimeCreated", New XAttribute("SystemTime", If(quando, Date.UtcNow).ToString("yyyy-MM-ddTHH:mm:ss.fffZ"))),
                New XElement(ns + "EventRecordID", rid), New XElement(ns + "Computer", "PC01")),
            New XElement(ns + "EventData", dati.Select(Function(d, i) New XElement(ns + "Data", New XAttribute("Name", If(nomi?(i), "p" & i)), d))),
            New XElement(ns + "RenderingInfo", New XElement(ns + "Message", messaggio)))
    End Function

    ''' <summary>Writes the event file into the log's folder in one step.</summary>
    Public Shared Sub Scrivi(logName As String, ParamArray eventi As XElement())
        ' "/" cannot appear in a folder name, so it is replaced in log names before the folder is
        ' created.
        Dim cartella As String = Path.Combine(Base, "eventlog", logName.Replace("/", "%4"))
        Directory.CreateDirectory(cartella)
        Dim nome As String = Path.Combine(cartella, "e" & Interlocked.Increment(numero) & ".xml")
        ' Saving under .part and then renaming means that a watcher for *.xml only sees the file
        ' once it is complete.
        Call New XElement("Events", eventi).Save(nome & ".part")
        File.Move(nome & ".part", nome)
    End Sub

    ''' <summary>The LogItem of an out\prefix* file whose field holds the value, waiting up to 15 s.</summary>
    Public Shared Function Trova(prefisso As String, campo As String, valore As String, Optional attesa As Integer = 15) As XElement
        ' Values in the out files are encrypted, so the search value is encrypted in the same way
        ' and compared as encrypted text; a match needs equal inputs to encrypt to equal text.
        Dim cercato As String = Globals.CryXml.EncryptData(valore)
        Dim fino As Date = Now.AddSeconds(attesa)
        Do
            For Each f In Directory.GetFiles(Path.Combine(Base, "out"), prefisso & "*")
                Try
                    ' A file still being written may fail to load; IO and XML errors are skipped,
                    ' and the file is tried again on the next pass.
                    Dim item = XDocument.Load(f).Root.Elements("LogItem").FirstOrDefault(Function(x) x.Element(campo)?.Value = cercato)
                    If item IsNot Nothing Then Return item
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is Xml.XmlException
                End Try
            Next
            Thread.Sleep(100)
        Loop While Now < fino
        ' Nothing after the wait ends, so callers can assert on a null result.
        Return Nothing
    End Function

    Public Shared Function Campo(item As XElement, nome As String) As String
        Return item.Element(nome).Value
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Cancelling the shared token is what asks Main to end; Join waits for it for at most 10
        ' seconds.
        Globals.cts.Cancel()
        principale.Join(10000)
        feed.Stop()
        For Each k In ChiaviSeminate
            ' With False, a key that is already gone raises no error.
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(k, False)
        Next
        ' This also removes the feed folder, which AvviaFeed created inside Remoto.
        Directory.Delete(Remoto, True)
    End Sub
End Class
