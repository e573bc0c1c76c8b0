Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Xml.Linq
Imports Blog.Localizer
Imports RTConfig

''' <summary>
''' Runs the Config form in process and RTConfig.exe as a child process; Saved reads config.xml
''' beside the test binaries, which is where Save is expected to write.
''' </summary>
Public Class ConfigFormTests
    Private Shared ReadOnly ConfigFile As String = Path.Combine(AppContext.BaseDirectory, "config.xml")

    ''' <summary>
    ''' Find searches nested containers too, and indexing the first match throws when the name is
    ''' missing, so a renamed control fails the test.
    ''' </summary>
    Private Shared Function Ctl(Of T As Control)(ByVal f As Form, ByVal name As String) As T
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>
    ''' Each setting is an element named by its key, holding its value in the valore attribute.
    ''' </summary>
    Private Shared Function Saved(ByVal key As String) As String
        Return XDocument.Load(ConfigFile).Root.Element(key).Attribute("valore").Value
    End Function

    ''' <summary>Clicks the button through its Click event and returns the text of the message box it shows.</summary>
    Private Shared Function ClickAndReadMessage(ByVal btn As Button) As String
        ' The message box is modal, so the click blocks until it closes; a 50 ms timer ticking
        ' inside the box's message loop finds its form by type name, reads its private text field
        ' and closes it. Text stays Nothing if no box appears.
        Dim text As String = Nothing
        Dim tmr As New Timer With {.Interval = 50}
        AddHandler tmr.Tick, Sub()
                                 For Each f As Form In Application.OpenForms
                                     If f.GetType().Name = "MessageBoxForm" Then
                                         text = CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                                         f.Close()
                                         Exit For
                                     End If
                                 Next
                             End Sub
        tmr.Start()
        ' Calling OnClick through reflection raises Click on a form never shown, which
        ' PerformClick would not do.
        GetType(Button).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(btn, {EventArgs.Empty})
        tmr.Dispose()
        Return text
    End Function

    <Fact>
    Public Sub OpensWithLabelsInConfiguredLanguageAndFieldsFromConfig()
        ' The form reads these globals when it is built, so they are set first.
        Globals.LinguaAttiva = "en"
        Globals.IPserver = "127.0.0.1"
        Globals.PortaServer = "4321"
        Using f As New Config()
            Assert.Equal(Traduzioni.Traduci("config.titolo", "en"), f.Text)
            Assert.Equal(Traduzioni.Traduci("config.porta", "en"), Ctl(Of Label)(f, "lblPorta").Text)
            Assert.NotEqual("", f.Text)
            Assert.Equal("127.0.0.1", Ctl(Of TextBox)(f, "ConfigIP").Text)
            Assert.Equal("4321", Ctl(Of NumericUpDown)(f, "ConfigPorta").Text)
        End Using
    End Sub

    <Fact>
    Public Sub TestButtonSaysOkWithCollectorAndKoOnClosedPort()
        ' Port 0 lets the system pick a free port; the probe takes another and stops at once, so
        ' nothing listens on it.
        Dim server As TcpListener = CollectorServer.Server.Start(0)
        Dim open As Integer = CType(server.LocalEndpoint, IPEndPoint).Port
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim closed As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Try
            Using f As New Config()
                Ctl(Of TextBox)(f, "ConfigIP").Text = "127.0.0.1"
                Ctl(Of NumericUpDown)(f, "ConfigPorta").Text = open.ToString()
                Assert.Equal(Traduzioni.Traduci("config.ok", Globals.LinguaAttiva), ClickAndReadMessage(Ctl(Of Button)(f, "BtnTest")))
                ' After a successful test the client must not be left running.
                Assert.False(Config.client.isClientRunning)
                Ctl(Of NumericUpDown)(f, "ConfigPorta").Text = closed.ToString()
                Assert.Equal(Traduzioni.Traduci("config.ko", Globals.LinguaAttiva), ClickAndReadMessage(Ctl(Of Button)(f, "BtnTest")))
            End Using
        Finally
            server.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SaveWritesSettingsAndClosesAndKeepsAHighPort()
        ' Starting with WizFinito False shows the True saved below comes from Save.
        Globals.WizFinito = False
        Dim f As New Config()
        Ctl(Of TextBox)(f, "ConfigIP").Text = "127.0.0.1"
        Dim porta As NumericUpDown = Ctl(Of NumericUpDown)(f, "ConfigPorta")
        ' Typed as a user does (a user edit), then the field is left: the control checks it against its Maximum.
        f.Show()
        porta.Focus()
        porta.Text = "60000"
        GetType(UpDownBase).GetProperty("UserEdit", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(porta, True)
        Ctl(Of TextBox)(f, "ConfigIP").Focus()
        Application.DoEvents()
        ' Only the energy flag is asserted; the script box is cleared so both boxes hold set
        ' values.
        Ctl(Of CheckBox)(f, "ckScript").Checked = False
        Ctl(Of CheckBox)(f, "ckEnergy").Checked = True
        GetType(Button).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Ctl(Of Button)(f, "BtnSalva"), {EventArgs.Empty})
        ' A successful save closes and disposes the form.
        Assert.True(f.IsDisposed)
        Assert.Equal("127.0.0.1", Saved("IPserver"))
        ' 60000 surviving the leave check shows the control's Maximum admits it.
        Assert.Equal("60000", Saved("PortaServer"))
        Assert.Equal("True", Saved("AbilitaEnergy"))
        Assert.Equal("True", Saved("WizFinito"))
    End Sub

    <Fact>
    Public Sub SaveWithEmptyIpKeepsWindowOpen()
        Using f As New Config()
            ' With an empty IP the save is refused and the form stays open.
            Ctl(Of TextBox)(f, "ConfigIP").Text = ""
            GetType(Button).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Ctl(Of Button)(f, "BtnSalva"), {EventArgs.Empty})
            Assert.False(f.IsDisposed)
        End Using
    End Sub

    <Fact>
    Public Sub SilentSetupSavesAndExits()
        ' A unique temp folder gets copies of the exe and its libraries, so the config.xml read
        ' afterwards can only come from this run.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "rtconfig-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        For Each name As String In {"RTConfig.exe", "BLogServiceRT.exe", "Blog.Localizer.dll", "TcpComm.dll"}
            File.Copy(Path.Combine(AppContext.BaseDirectory, name), Path.Combine(dir, name))
        Next
        ' MONO_IOMAP=all makes Mono map paths without regard to case or slash style.
        Dim psi As New ProcessStartInfo("mono", "RTConfig.exe /ip=127.0.0.1 /port=2345 /energy=true /script=false") With {.WorkingDirectory = dir, .UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            ' The silent setup must exit within 30 s with code 0, and WizFinito is True even
            ' though no window was used.
            Assert.True(p.WaitForExit(30000))
            Assert.Equal(0, p.ExitCode)
        End Using
        Dim doc As XElement = XDocument.Load(Path.Combine(dir, "config.xml")).Root
        Assert.Equal("127.0.0.1", doc.Element("IPserver").Attribute("valore").Value)
        Assert.Equal("2345", doc.Element("PortaServer").Attribute("valore").Value)
        Assert.Equal("True", doc.Element("AbilitaEnergy").Attribute("valore").Value)
        Assert.Equal("True", doc.Element("WizFinito").Attribute("valore").Value)
        Directory.Delete(dir, True)
    End Sub
End Class
