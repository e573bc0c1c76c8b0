Imports System.Threading
Imports BlogRT
Imports E = BlogRT.Tests.Avvio

''' <summary>
''' The inventory BlogRT's start runs once (registry seeded by Avvio; WMI answered from this machine by
''' the stand-in stubs/Wmi) and the self-update check against the 001 feed.
''' </summary>
Partial Public Class LavoriTests

    ''' <summary>
    ''' Polls the named log under the base folder every 100 ms for up to 15 s and returns the first
    ''' line containing the text, or Nothing on timeout; a missing file counts as not yet written.
    ''' </summary>
    Private Shared Function Log(nome As String, testo As String) As String
        Dim percorso As String = Path.Combine(E.Base, nome & ".log")
        Dim fino As Date = Now.AddSeconds(15)
        While Now < fino
            Dim riga = If(File.Exists(percorso), File.ReadAllLines(percorso).FirstOrDefault(Function(x) x.Contains(testo)), Nothing)
            If riga IsNot Nothing Then Return riga
            Thread.Sleep(100)
        End While
        Return Nothing
    End Function

    <Fact>
    Public Sub Client_version_goes_to_VER()
        ' Expected values go through Cry, so the comparison is made against the field in its
        ' encrypted form as written in out\.
        Assert.Equal(Cry("1.0.0.0"), E.Campo(E.Trova("VER--", "Nome", Environment.MachineName), "VersioneClient"))
    End Sub

    <Fact>
    Public Sub Machine_info_goes_to_INF_from_this_machine()
        Dim item = E.Trova("INF--", "Nome", Environment.MachineName)
        Assert.NotNull(item)
        ' Takes the first line starting with the key, splits it once at the first "=" or ":" and
        ' trims spaces and quotes: PRETTY_NAME="Some OS 1" gives Some OS 1, and "model name : Some
        ' CPU" gives Some CPU.
        Dim valore = Function(f As String, chiave As String) File.ReadLines(f).First(Function(r) r.StartsWith(chiave)).Split({"="c, ":"c}, 2)(1).Trim().Trim(""""c)
        Assert.Equal(Cry(valore("/etc/os-release", "PRETTY_NAME=")), E.Campo(item, "SistemaOperativo"))
        Assert.Equal(Cry(valore("/proc/cpuinfo", "model name")), E.Campo(item, "Cpu"))
    End Sub

    <Fact>
    Public Sub Updates_go_to_UPD_from_the_registry()
        ' The update identity carries E.Nome, so it can only come from the registry entries seeded
        ' for this run.
        Assert.NotNull(E.Trova("UPD--", "Identity", "Package_for_KB" & E.Nome))
    End Sub

    <Fact>
    Public Sub Programs_go_to_PRG_and_services_and_devices_to_HWD()
        Dim app = E.Trova("PRG--", "Programma", E.Nome & " App")
        Assert.NotNull(app)
        Assert.Equal(Cry("2.1"), E.Campo(app, "Versione"))
        Assert.Equal(Cry("05/01/2024"), E.Campo(app, "Inserimento"))
        Assert.Equal(Cry("Test Srl"), E.Campo(app, "Vendor"))
        ' The update's Gruppi holds the name of the app it belongs to, not a group name.
        Assert.Equal(Cry(E.Nome & " App"), E.Campo(E.Trova("PRG--", "Programma", E.Nome & " Update"), "Gruppi"))
        ' Tipo separates services ("S") from hardware devices ("H") within HWD.
        Assert.Equal(Cry("S"), E.Campo(E.Trova("HWD--", "Programma", E.Nome & " Service"), "Tipo"))
        Dim nic = E.Trova("HWD--", "Programma", E.Nome & " NIC")
        Assert.Equal(Cry("H"), E.Campo(nic, "Tipo"))
        Assert.Equal(Cry("Net"), E.Campo(nic, "Gruppi"))
        Assert.Equal(Cry("1.2.3.4"), E.Campo(nic, "Versione"))
        Assert.Equal(Cry("Test Corp"), E.Campo(nic, "Vendor"))
    End Sub

    <Fact>
    Public Sub Self_update_check_reads_the_catalog_at_the_configured_location_then_stops_at_001s_limit()
        ' 001 cannot build the catalog (hidden XPaths, README): the check ends with its error, logged.
        Assert.NotNull(Log("RegLannoRex", "ERR| " & Blog.Localizer.Traduzioni.Traduci("rt.errore.update", "en") & New NullReferenceException().Message.TrimEnd("."c)))
        ' The expected log line is "ERR| " plus the English update-error text plus a
        ' null-reference message without its final dot; the request path may carry a doubled
        ' slash, since the configured location ends with one.
        Assert.Contains(E.Richieste, Function(p) p.EndsWith("/blogrt//s63066") OrElse p.EndsWith("/blogrt/s63066"))
    End Sub
End Class
