Imports System.Threading
Imports BlogRT
Imports E = BlogRT.Tests.Avvio

''' <summary>
''' The inventory BlogRT's start runs once (registry seeded by Avvio; WMI throws under Mono, so its
''' fields stay empty as the code's error path gives) and the self-update check against the 001 feed.
''' </summary>
Partial Public Class LavoriTests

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
        Assert.NotNull(E.Trova("VER--", "Nome", Environment.MachineName))
    End Sub

    <Fact>
    Public Sub Machine_info_goes_to_INF_with_the_WMI_fields_empty_here()
        Dim item = E.Trova("INF--", "Nome", Environment.MachineName)
        Assert.NotNull(item)
        Assert.Equal(Cry(""), E.Campo(item, "SistemaOperativo"))
        Assert.Equal(Cry("ND"), E.Campo(item, "Tipo"))   ' PrendiTipoMacchina's value when WMI fails
        Assert.Equal(Cry("0"), E.Campo(item, "Spazio"))  ' CaricaInfoDisco's value when WMI fails
        Assert.NotNull(Log("RegInfo", "ERR| PrendiWMI Exception"))
    End Sub

    <Fact>
    Public Sub Updates_stop_at_WMI_here_so_the_registry_pass_is_not_reached()
        Assert.NotNull(Log("RegInfo", "ERR| PrendiUpdates"))
        Assert.Empty(Directory.GetFiles(Path.Combine(E.Base, "out"), "UPD--*"))
        ' The registry reader PrendiUpdates runs after WMI finds the seeded package.
        Dim lettore = GetType(Main).GetMethod("GetUpdatesFromRegistry", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim trovati = CType(lettore.Invoke(Nothing, Nothing), IEnumerable).Cast(Of Object)().Select(Function(u) CStr(CallByName(u, "UpdateId", CallType.Get)))
        Assert.Contains("Package_for_KB" & E.Nome, trovati)
    End Sub

    <Fact>
    Public Sub Programs_go_to_PRG_and_services_and_devices_to_HWD()
        Dim app = E.Trova("PRG--", "Programma", E.Nome & " App")
        Assert.NotNull(app)
        Assert.Equal(Cry("2.1"), E.Campo(app, "Versione"))
        Assert.Equal(Cry("05/01/2024"), E.Campo(app, "Inserimento"))
        Assert.Equal(Cry("Test Srl"), E.Campo(app, "Vendor"))
        Assert.Equal(Cry(E.Nome & " App"), E.Campo(E.Trova("PRG--", "Programma", E.Nome & " Update"), "Gruppi"))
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
        Assert.Contains(E.Richieste, Function(p) p.EndsWith("/blogrt//s63066") OrElse p.EndsWith("/blogrt/s63066"))
    End Sub
End Class
