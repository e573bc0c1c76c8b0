' Two classes live here. TranslateManager opens or creates an XML file rooted at a "translate"
' element and reads translated text from it: each key is a child element of that root, and each
' language is an attribute on that element. Config is the setup form. It picks a language, applies
' command-line settings, fills its controls, and labels them through Traduzioni. On load it
' registers a Windows service with sc.exe. The form can test a TCP connection to the configured
' server and saves its values into shared settings (IPserver, PortaServer, AbilitaEnergy,
' WizFinito) that other code reads.
Imports System.IO
Imports System.Threading
Imports System.ServiceProcess
Imports System.Resources
Imports Blog.Localizer

Public Class TranslateManager

    Private m_CreaBackup As Boolean
    Private m_Cripta As Boolean
    Private m_FileName As String
    Private xmldoc As Xml.XmlDocument

    ''' <summary>
    ''' Name of the root element: it is written into a new file and is the first element LeggiValore
    ''' searches for.
    ''' </summary>
    Private Const ConfigSectionName As String = "translate"
    Private Const ValueAttributeName As String = "valore"

#Region " public functions "

    Public Sub New(ByVal FileName As String, ByVal CreaBackup As Boolean)
        ' controlla il nome e se è inesistente, crea un file base
        ' con il nodo root
        m_FileName = FileName
        m_CreaBackup = CreaBackup
        xmldoc = New Xml.XmlDocument()
        Dim FI As New FileInfo(FileName)
        ' A new file gets only a declaration and an empty root, so it exists and loads on later
        ' runs; the folder is created first because Save cannot write into a missing directory.
        If Not FI.Exists Then
            If FI.Directory.Exists = False Then
                FI.Directory.Create()
            End If
            ' crea un file con un nodo root
            ' per supportare xmldocument
            xmldoc.AppendChild(xmldoc.CreateXmlDeclaration("1.0", "utf-8", ""))
            xmldoc.AppendChild(xmldoc.CreateElement(ConfigSectionName))
            xmldoc.Save(m_FileName)
        Else
            ' il file esiste già, carica l'xmldocument
            xmldoc.Load(m_FileName)
        End If
    End Sub

    ''' <summary>
    ''' Finds the root element, then the first child named Chiave, and returns that child's
    ''' attribute named lang; for example Chiave "config.titolo" and lang "it" read the "it"
    ''' attribute of the config.titolo element.
    ''' </summary>
    Public Function LeggiValore(ByVal Chiave As String, ByVal lang As String) As String
        ' legge il valore di una chiave. Se la chiave non esiste
        ' o se la sezione non esiste, torna una stringa vuota
        Dim valore As String = String.Empty
        Dim parent As Xml.XmlElement = _
            TrovaNodo(ConfigSectionName, xmldoc)
        ' Only direct children of the root are searched, and if a key appears twice the first one
        ' wins.
        Dim x As Xml.XmlElement = TrovaNodo(Chiave, parent)
        If Not x Is Nothing Then
            valore = x.Attributes(lang).Value
        End If
        Return valore
    End Function

#End Region

#Region "private functions"

    ''' <summary>
    ''' The old .bak is deleted first because File.Copy without overwrite fails when the target
    ''' exists; any error is swallowed, so a failed backup goes unreported.
    ''' </summary>
    Private Sub CreaBackup()
        ' crea un backup del file ini
        Try
            Dim bakfile As String = m_FileName & ".bak"
            File.Delete(bakfile)
            File.Copy(m_FileName, bakfile)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Linear scan over the direct children of nd only (no deeper levels); returns Nothing when no
    ''' child has that name.
    ''' </summary>
    Private Function TrovaNodo(ByVal NomeNodo As String, ByVal nd As Xml.XmlNode) As Xml.XmlElement
        ' cerca l'elemento con il nome specificato
        Dim x As Xml.XmlNode = Nothing
        For Each n As Xml.XmlNode In nd.ChildNodes
            If n.Name = NomeNodo Then
                x = n
                Exit For
            End If
        Next
        Return x

    End Function

#End Region

End Class
Public Class Config
    ''' <summary>
    ''' Shared connection object; BtnTest_Click replaces it with a fresh one on each test.
    ''' </summary>
    Public Shared client As TcpComm.Client = New TcpComm.Client(AddressOf Globals.UpdateUI, True, 30)

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' When no language is set yet, the first two letters of the culture name are used, e.g.
        ' "it-IT" gives "it".
        If LinguaAttiva = "" Then LinguaAttiva = Strings.Left(System.Threading.Thread.CurrentThread.CurrentCulture.Name, 2)

        ' Add any initialization after the InitializeComponent() call.
        ParseCommandLineArgs()

        ' Controls are filled after argument parsing, so values given on the command line appear
        ' in the form.
        ConfigIP.Text = IPserver
        ConfigPorta.Text = PortaServer
        ckEnergy.Checked = AbilitaEnergy

        Me.Text = Traduzioni.Traduci("config.titolo", LinguaAttiva)
        GConfig.Text = Traduzioni.Traduci("config.gruppo", LinguaAttiva)
        lblPorta.Text = Traduzioni.Traduci("config.porta", LinguaAttiva)
        BtnSalva.Text = Traduzioni.Traduci("config.salva", LinguaAttiva)
        ckScript.Text = Traduzioni.Traduci("config.script", LinguaAttiva)
        ckEnergy.Text = Traduzioni.Traduci("config.energy", LinguaAttiva)

    End Sub
    ''' <summary>
    ''' Prefixes are matched case-insensitively but the value keeps its original case, e.g.
    ''' "/Port=8080" gives "8080"; if an option repeats, the last one wins.
    ''' </summary>
    Private Sub ParseCommandLineArgs()
        Dim ipArg As String = "/ip="
        Dim portArg As String = "/port="
        Dim scriptArg As String = "/script="
        Dim energyArg As String = "/energy="

        Dim tempIP As String = ""
        Dim tempPort As String = ""
        Dim tempScript As Boolean = False

        For Each Arg As String In My.Application.CommandLineArgs
            Dim low As String = Arg.ToLowerInvariant()
            If low.StartsWith(ipArg) Then
                tempIP = Arg.Substring(ipArg.Length)
            ElseIf low.StartsWith(portArg) Then
                tempPort = Arg.Substring(portArg.Length)
            ElseIf low.StartsWith(scriptArg) Then
                Dim tmpScriptString As String = Arg.Substring(scriptArg.Length)
                Dim tmpScript As Boolean = False
                ' TryParse leaves False for text it cannot read, so "/script=yes" counts as False.
                Boolean.TryParse(tmpScriptString, tmpScript)
                tempScript = tmpScript
            ElseIf low.StartsWith(energyArg) Then
                Dim tmpEnergyString As String = Arg.Substring(energyArg.Length)
                Dim tmpEnergy As Boolean = False
                Boolean.TryParse(tmpEnergyString, tmpEnergy)
                AbilitaEnergy = tmpEnergy
            End If
        Next
        If Not String.IsNullOrEmpty(tempIP) Then
            IPserver = tempIP
        End If
        If Not String.IsNullOrEmpty(tempPort) Then
            PortaServer = tempPort
        End If
        ' The script runs during construction, before the window is shown.
        If tempScript = True Then
            Globals.RunPowerShellScript()
        End If
        ' With both IP and port given, no user input is needed, so the wizard is marked finished
        ' and the program ends without showing the window (the settings are already saved).
        If (Not String.IsNullOrEmpty(tempIP)) AndAlso (Not String.IsNullOrEmpty(tempPort)) Then
            WizFinito = True
            Environment.Exit(0)
        End If

    End Sub
    Private Sub Config_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim bCreateService As Boolean
        Dim servicePath As String = Application.StartupPath & "\BLogServiceRT.exe"
        'controllo se il servizio esiste.
        '       se non esiste, lo creo.

        Try
            Dim sc As New ServiceController("BLogServiceRT") ' servizio
            sc.Refresh()
            Dim Status As String = sc.Status.ToString.ToLower
            bCreateService = False
        Catch
            bCreateService = True
        End Try
        Try
            If bCreateService Then
                ' The service is only created when its executable sits in the application's
                ' startup folder.
                If File.Exists(servicePath) Then
                    Dim procInfo As ProcessStartInfo = New ProcessStartInfo
                    procInfo.UseShellExecute = False
                    procInfo.FileName = "sc.exe"
                    ' sc.exe needs the space after "binPath=" and "start="; the path is quoted so
                    ' folders with spaces work.
                    procInfo.Arguments = "create BLogServiceRT binPath= """ & servicePath & """ start= auto"
                    Process.Start(procInfo)

                    ' Process.Start does not wait for sc.exe, so this pause gives the create step
                    ' time to finish before the description is set on the service.
                    Thread.Sleep(2000)
                    Dim descrizione As String = Traduzioni.Traduci("configurazione.servizio.descrizione", LinguaAttiva)
                    procInfo.UseShellExecute = False
                    procInfo.FileName = "sc.exe"
                    procInfo.Arguments = "description BLogServiceRT """ & descrizione & """"
                    Process.Start(procInfo)
                    Thread.Sleep(2000)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' The typed values are copied into the shared settings before testing, so a test changes them
    ''' even if Save is never pressed.
    ''' </summary>
    Private Sub BtnTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnTest.Click
        Try
            IPserver = ConfigIP.Text
            PortaServer = ConfigPorta.Text

            ' CDbl on non-numeric text throws, and so does Convert.ToUInt16 for a port such as
            ' "70000"; both land in the Catch and show the failure message.
            If IPserver = "" Or CDbl(PortaServer) <= 0 Then
                Exit Sub
            End If

            client = New TcpComm.Client(AddressOf Globals.UpdateUI, True, 30)
            lat = New TcpComm.Utilities.LargeArrayTransferHelper(client)
            client.Connect(IPserver, Convert.ToUInt16(PortaServer), Environment.MachineName, "")
            If client.isClientRunning Then
                MessageBox.Show(Traduzioni.Traduci("config.ok", LinguaAttiva), "Test", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
            Else
                MessageBox.Show(Traduzioni.Traduci("config.ko", LinguaAttiva), "Test", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End If
            IsClosing = True
            If client IsNot Nothing AndAlso client.isClientRunning Then
                client.Close(True)
                ' Windows messages are pumped while the client shuts down, so the form stays
                ' responsive during the wait.
                While client.isClientRunning

                    Application.DoEvents()
                End While
            End If

        Catch ex As Exception
            MessageBox.Show(Traduzioni.Traduci("config.ko", LinguaAttiva), "Test", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End Try

    End Sub
    ''' <summary>
    ''' The form closes only when both IP and port are non-empty; otherwise the click stores the
    ''' values and leaves the window open.
    ''' </summary>
    Private Sub BtnSalva_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnSalva.Click
        IPserver = ConfigIP.Text
        PortaServer = ConfigPorta.Text
        AbilitaEnergy = ckEnergy.Checked
        If IPserver <> "" And PortaServer <> "" Then
            If ckScript.Checked Then
                RunPowerShellScript()
            End If
            WizFinito = True
            Me.Close()
        End If
    End Sub
End Class
