Imports BlogRT
Imports Blog.Localizer
Imports E = BlogRT.Tests.Avvio

''' <summary>
''' The jobs of BlogRT run from its real Main: event files in, encrypted XML in out\.
''' </summary>
Public Class LavoriTests
    Implements IClassFixture(Of Avvio)

    ''' <summary>
    ''' Encrypts expected plain text with the same Globals.CryXml the program uses, so each assert
    ''' compares encrypted field values directly.
    ''' </summary>
    Private Shared Function Cry(testo As String) As String
        Return Globals.CryXml.EncryptData(testo)
    End Function

    ''' <summary>
    ''' Twenty insert strings of a 4624: index 8 is the logon type ("2", interactive) and index 18
    ''' the IpAddress that FiltraEvento takes as Source.
    ''' </summary>
    Private Shared ReadOnly Logon4624 As String() = {"S-1-5-18", "PC01$", "WORKGROUP", "0x3e7", "S-1-5-21-1-1001", "mario", "PC01", "0x1a2b3c", "2",
        "User32", "Negotiate", "PC01", "{00000000-0000-0000-0000-000000000000}", "-", "-", "0", "0x2b8", "C:\Windows\System32\winlogon.exe", "127.0.0.1", "0"}

    <Fact>
    Public Sub Security_live_logon_is_buffered_and_written_to_RT_S_network_logon_is_filtered()
        ' ToArray copies the shared array, so setting index 8 to "3" (network logon) leaves
        ' Logon4624 unchanged for other tests.
        Dim rete As String() = Logon4624.ToArray()
        rete(8) = "3"
        E.Scrivi("Security", E.Evento(4624, Logon4624, "An account was successfully logged on.", rid:="501", task:=12544),
                             E.Evento(4624, rete, "An account was successfully logged on.", rid:="502", task:=12544))
        Dim item = E.Trova("RT--S-", "RecordId", "501")
        Assert.NotNull(item)
        Assert.Equal(Cry("4624"), E.Campo(item, "IDEvent"))
        Assert.Equal(Cry("127.0.0.1"), E.Campo(item, "Source"))   ' FiltraEvento: IpAddress of a 4624
        Assert.Equal(Cry("2"), E.Campo(item, "LogonType"))
        ' Both records were written together and 501 is already out, so a one-unit wait is enough
        ' to show 502 was filtered.
        Assert.Null(E.Trova("RT--S-", "RecordId", "502", attesa:=1))
    End Sub

    <Fact>
    Public Sub Security_live_process_start_goes_to_TRK_T()
        ' In these 4688 inserts index 5 is the new process, 8 its command line and 13 the creator
        ' process, the three fields asserted below.
        E.Scrivi("Security", E.Evento(4688, {"S-1-5-21-1-1001", "mario", "PC01", "0x1a2b3c", "0x1f4", "C:\Windows\System32\notepad.exe", "%%1936",
            "0x2b8", "notepad.exe C:\a.txt", "S-1-0-0", "-", "-", "0x0", "C:\Windows\explorer.exe", "S-1-16-8192"}, "A new process has been created.", rid:="601", task:=13312))
        Dim item = E.Trova("TRK--T", "CommandLine", "notepad.exe C:\a.txt")
        Assert.NotNull(item)
        Assert.Equal(Cry("4688"), E.Campo(item, "IDEvent"))
        Assert.Equal(Cry("C:\Windows\System32\notepad.exe"), E.Campo(item, "ProcessName"))
        Assert.Equal(Cry("C:\Windows\explorer.exe"), E.Campo(item, "CreatorID"))
    End Sub

    <Fact>
    Public Sub Security_catch_up_reads_from_DataRiferimento_with_the_logon_type_of_the_message()
        ' Records 300 and 301 are not written by this test; they are looked up as output of the
        ' catch-up Main ran at start.
        Dim item = E.Trova("RT--S-", "RecordId", "301")
        Assert.NotNull(item)
        Assert.Equal(Cry("4634"), E.Campo(item, "IDEvent"))
        ' Logon type 10 is read from the message text, so the logoff gets the remote name.
        Assert.Equal(Cry(Traduzioni.Traduci("main.logoff.acremoto", "en")), E.Campo(item, "Name"))
        Assert.Equal(Cry("10"), E.Campo(item, "LogonType"))
        Assert.Null(E.Trova("RT--S-", "RecordId", "300", attesa:=1))
    End Sub

    <Fact>
    Public Sub Security_catch_up_failed_logon_gets_its_type_an_empty_file_is_skipped_and_logged()
        ' Record 302 is a failed logon whose type 3 comes through the catch-up.
        Assert.Equal(Cry("3"), E.Campo(E.Trova("RT--S-", "RecordId", "302"), "LogonType"))
        ' The empty file is named E.Nome & ".xml", and its name must appear in Reg.log.
        Assert.Contains(E.Nome & ".xml", File.ReadAllText(Path.Combine(E.Base, "Reg.log")))
    End Sub

    <Fact>
    Public Sub Security_catch_up_account_lockout_names_the_locked_out_user()
        ' The user expected is the locked-out account, not the account that reported the lockout.
        Assert.Equal(Cry("luigi"), E.Campo(E.Trova("RT--S-", "RecordId", "303"), "User"))
    End Sub

    <Fact>
    Public Sub Security_live_file_access_without_UserId_or_description_in_a_files_ini_folder_is_written()
        ' Index 6 of this 4663 is the object name that becomes Source.
        E.Scrivi("Security", E.Evento(4663, {"S-1-5-21-1-1001", "mario", "PC01", "0x1a2b3c", "Security", "File", "C:\Dati\conti.xlsx", "0x1f4",
            "%%4417", "0x2", "0x2b8", "C:\Windows\notepad.exe", "S:AI"}, "An attempt was made to access an object.", rid:="521", task:=12800))
        Dim item = E.Trova("RT--S-", "RecordId", "521")
        Assert.Equal(Cry("Login: File Access"), E.Campo(item, "Name"))
        Assert.Equal(Cry("C:\Dati\conti.xlsx"), E.Campo(item, "Source"))
        Assert.Equal(Cry("File System"), E.Campo(item, "Category"))
        ' A 4656 has its access list at 9 and its process at 15: explorer's list-directory request is dropped.
        Dim richiesta = Function(rid As String, processo As String) E.Evento(4656, {"S-1-5-21-1-1001", "mario", "PC01", "0x1a2b3c", "Security", "File",
            "C:\Dati", "0x0", "{00000000-0000-0000-0000-000000000000}", "%%1538", "-", "0x1", "-", "0", "0x2b8", processo},
            "A handle to an object was requested.", rid:=rid, task:=12800)
        ' A record with no description is still written.
        Dim senza = E.Evento(4663, {"S-1-5-21-1-1001", "mario", "PC01", "0x1a2b3c", "Security", "File", "C:\Dati\senza.txt", "0x1f4",
            "%%4417", "0x2", "0x2b8", "C:\Windows\notepad.exe", "S:AI"}, "", rid:="524", task:=12800)
        ' Removing senza's last child element is what makes it a record with no description rather
        ' than one with empty text.
        senza.Elements().Last().Remove()
        ' Records 522 and 523 ask for the same folder with the same access list and differ only in
        ' process, so dropping 522 is down to explorer alone.
        E.Scrivi("Security", richiesta("522", "C:\Windows\explorer.exe"), richiesta("523", "C:\Windows\notepad.exe"), senza)
        Assert.NotNull(E.Trova("RT--S-", "RecordId", "523"))
        Assert.Equal(Cry("C:\Dati\senza.txt"), E.Campo(E.Trova("RT--S-", "RecordId", "524"), "Source"))
        ' 523 and 524 from the same write are already out, so a one-unit wait is enough to show
        ' 522 was dropped.
        Assert.Null(E.Trova("RT--S-", "RecordId", "522", attesa:=1))
    End Sub

    <Fact>
    Public Sub Security_live_failed_logon_gets_its_type_and_the_name_in_the_language_of_Lingua()
        ' The start's own texts (update check) are written in en first; then the language is it for this event.
        Threading.SpinWait.SpinUntil(Function() File.Exists(Path.Combine(E.Base, "RegLannoRex.log")), 15000)
        ' The language is set directly on Globals and restored in Finally, since every other test
        ' expects English names.
        Globals.m_LinguaAttiva = "it"
        Try
            E.Scrivi("Security", E.Evento(4625, E.Fallito4625, "An account failed to log on.", rid:="511", task:=12544))
            Dim item = E.Trova("RT--S-", "RecordId", "511")
            Assert.Equal(Cry("Accesso fallito"), E.Campo(item, "Name"))
            Assert.Equal(Cry("3"), E.Campo(item, "LogonType"))
        Finally
            Globals.m_LinguaAttiva = "en"
        End Try
    End Sub

    <Fact>
    Public Sub System_log_bugcheck_1001_becomes_BS1001_other_1001_dropped()
        ' Only the 1001 from the WER provider at level 2 becomes BS1001; the plain 1001 at level 4
        ' is dropped, and 6008 is kept as a login-type record.
        E.Scrivi("System", E.Evento(1001, {"0x0000001a (0x41792, 0xffff, 0x0, 0x0)", "C:\Windows\MEMORY.DMP", "c0ffee"}, "The computer has rebooted from a bugcheck.",
                                    rid:="701", level:=2, provider:="Microsoft-Windows-WER-SystemErrorReporting"),
                           E.Evento(1001, {"x"}, "Fault bucket.", rid:="702", level:=4),
                           E.Evento(6008, {}, "The previous system shutdown was unexpected.", rid:="703", level:=2, provider:="EventLog"))
        Dim bsod = E.Trova("RT--Y", "IDEvent", "BS1001")
        Assert.NotNull(bsod)
        Assert.Equal(Cry("Windows Error Reporting"), E.Campo(bsod, "Category"))
        Dim item = E.Trova("RT--Y", "IDEvent", "6008")
        Assert.NotNull(item)
        Assert.Equal(Cry("1"), E.Campo(item, "IsLogin"))
        ' The bugcheck is renamed BS1001, so any record with IDEvent 1001 would mean record 702
        ' got through.
        Assert.Null(E.Trova("RT--Y", "IDEvent", "1001", attesa:=1))
    End Sub

    <Fact>
    Public Sub Application_log_error_goes_to_RT_A()
        ' The 1000 at level 2 is kept with Type "Error"; 9999 is not a kept id.
        E.Scrivi("Application", E.Evento(1000, {"app.exe", "1.0"}, "Faulting application name: app.exe", rid:="801", level:=2, provider:="Application Error"),
                                E.Evento(9999, {}, "Not kept.", rid:="802"))
        Dim item = E.Trova("RT--A", "Message", "Faulting application name: app.exe")
        Assert.NotNull(item)
        Assert.Equal(Cry("Error"), E.Campo(item, "Type"))
        Assert.Null(E.Trova("RT--A", "IDEvent", "9999", attesa:=1))
    End Sub

    <Fact>
    Public Sub Print_307_goes_to_PRT_with_pages_and_printer()
        ' In these 307 inserts index 2 is the owner, 4 the printer and 7 the page count.
        E.Scrivi("Microsoft-Windows-PrintService/Operational", E.Evento(307, {"12", "Report.pdf", "mario", "\\PC01", "HP LaserJet", "USB001", "20480", "3"},
            "Document 12, Report.pdf owned by mario was printed.", rid:="901", provider:="Microsoft-Windows-PrintService"))
        Dim item = E.Trova("PRT", "Stampante", "HP LaserJet")
        Assert.NotNull(item)
        Assert.Equal(Cry("3"), E.Campo(item, "Pagine"))
        Assert.Equal(Cry("mario"), E.Campo(item, "User"))
        ' Name is the English text for ideventi.307, not the event's message.
        Assert.Equal(Cry(Traduzioni.Traduci("ideventi.307", "en")), E.Campo(item, "Name"))
    End Sub

    <Fact>
    Public Sub PowerShell_4103_goes_to_PWS_with_command_and_user_from_ContextInfo()
        ' ContextInfo is multi-line "key = value" text: Command Name gives CorrelationId, Host
        ' Name gives Source and User gives User.
        Dim ctx As String = "        Severity = Informational" & vbLf & "        Host Name = ConsoleHost" & vbLf & "        Host Application = powershell.exe" & vbLf &
            "        Command Name = Get-Process" & vbLf & "        Command Type = Cmdlet" & vbLf & "        Sequence Number = 17" & vbLf &
            "        User = PC01\mario" & vbLf & "        Connected User = " & vbLf & "        Shell ID = Microsoft.PowerShell" & vbLf
        ' nomi names the three data elements, so ContextInfo is found by name rather than by
        ' position.
        E.Scrivi("Microsoft-Windows-PowerShell/Operational", E.Evento(4103, {ctx, "", "CommandInvocation(Get-Process): ""Get-Process"""},
            "CommandInvocation(Get-Process)", rid:="1001", level:=4, provider:="Microsoft-Windows-PowerShell", nomi:={"ContextInfo", "UserData", "Payload"}))
        Dim item = E.Trova("PWS", "CorrelationId", "Get-Process")
        Assert.NotNull(item)
        Assert.Equal(Cry("PC01\mario"), E.Campo(item, "User"))
        Assert.Equal(Cry("ConsoleHost"), E.Campo(item, "Source"))
    End Sub

    <Fact>
    Public Sub Defender_threat_goes_to_DEF_untranslated_id_is_dropped()
        ' Path loses its "file:_" prefix, the id gains "AV", and an id with no translation such as
        ' 1150 is dropped.
        E.Scrivi("Microsoft-Windows-Windows Defender/Operational",
            E.Evento(1116, {"Trojan:Win32/Test", "Severe", "Tool", "file:_C:\Users\mario\evil.exe", "PC01\mario", "1.403.1", "1.1.24"},
                     "Microsoft Defender Antivirus has detected malware.", rid:="1101", level:=3, provider:="Microsoft-Windows-Windows Defender",
                     nomi:={"Threat Name", "Severity Name", "Category Name", "Path", "Detection User", "Security intelligence Version", "Engine Version"}),
            E.Evento(1150, {}, "Not translated.", rid:="1102"))
        Dim item = E.Trova("DEF", "ThreatName", "Trojan:Win32/Test")
        Assert.NotNull(item)
        Assert.Equal(Cry("AV1116"), E.Campo(item, "IDEvent"))
        Assert.Equal(Cry("C:\Users\mario\evil.exe"), E.Campo(item, "Path"))
        Assert.Equal(Cry("1.403.1"), E.Campo(item, "SignatureVersion"))
        Assert.Equal(Cry("1101"), E.Campo(item, "RecordId"))
        Assert.Null(E.Trova("DEF", "IDEvent", "AV1150", attesa:=1))
    End Sub

    <Fact>
    Public Sub Remote_access_logs_are_written_and_archived()
        ' These sources are not written here; they come from the remote-access folders under
        ' E.Remoto that Main reads at start.
        Dim st = E.Trova("RT--ST", "Message", "starting auth for mario")
        Assert.NotNull(st)
        Assert.Equal(Cry("ST1"), E.Campo(st, "IDEvent"))
        ' Date keeps the log's text form unchanged.
        Assert.Equal(Cry("2026-03-05 09:05:03"), E.Campo(st, "Date"))
        Assert.Equal(Cry("ST2"), E.Campo(E.Trova("RT--ST", "Message", "Stop Begin"), "IDEvent"))
        ' Source is the machine name taken from the "client connect" line.
        Assert.Equal(Cry("PC-REMOTE"), E.Campo(E.Trova("RT--ST", "Message", "client connect PC-REMOTE 0x1"), "Source"))
        Dim ip = E.Trova("RT--I", "Message", "Connection logged in from PC-REMOTE")
        Assert.Equal(Cry("I1"), E.Campo(ip, "IDEvent"))
        Assert.Equal(Cry("mario"), E.Campo(ip, "User"))
        Assert.NotNull(E.Trova("RT--I", "Message", "Connection logged in from PC-SECOND"))   ' every Iperius file
        Dim tv = E.Trova("RT--TS", "IdAccesso", "123456789")
        Assert.Equal(Cry("2026-03-05 09:05:03"), E.Campo(tv, "Date"))
        Assert.Equal(Cry("TV"), E.Campo(E.Trova("RT--TS", "IdAccesso", "987654321"), "IDEvent"))   ' every profile
        ' Each source is archived and removed.
        Assert.False(File.Exists(Path.Combine(E.Remoto, "stc/log/client_log.txt")))
        ' Each source is moved into its Archivio folder: one file each for the two log folders and
        ' two for ip, since ip had two files.
        Assert.Single(Directory.GetFiles(Path.Combine(E.Remoto, "stc/log/Archivio")))
        Assert.Single(Directory.GetFiles(Path.Combine(E.Remoto, "sts/log/Archivio")))
        Assert.Equal(2, Directory.GetFiles(Path.Combine(E.Remoto, "ip/Archivio")).Length)
        ' Each profile's Connections.txt is renamed in place with a "Connections.txt_" prefix
        ' rather than moved.
        Assert.Single(Directory.GetFiles(Path.Combine(E.Remoto, "users/bob/appdata/roaming/teamviewer"), "Connections.txt_*"))
        Assert.Single(Directory.GetFiles(Path.Combine(E.Remoto, "users/carla/appdata/roaming/teamviewer"), "Connections.txt_*"))
    End Sub
End Class
