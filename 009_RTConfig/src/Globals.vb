Imports BLogServiceRT

''' <summary>
''' RTConfig's settings. They live in the service's config.xml through 007's ConfigManager, one key
''' per setting, saved on every set.
''' </summary>
Public Module Globals

    Private CR As ConfigManager = New ConfigManager(BLogServiceRT.Globals.FileConfigurazione, True)

    Public IsClosing As Boolean
    Public lat As TcpComm.Utilities.LargeArrayTransferHelper

    ''' <summary>The same "Lingua" key that BlogEvents reads.</summary>
    Public Property LinguaAttiva As String
        Get
            Return BLogServiceRT.Globals.IfNull(CR.LeggiValoreConfig("Lingua"))
        End Get
        Set(value As String)
            CR.SalvaConfig("Lingua", value)
        End Set
    End Property

    Public Property IPserver As String
        Get
            Return BLogServiceRT.Globals.IfNull(CR.LeggiValoreConfig("IPserver"))
        End Get
        Set(value As String)
            CR.SalvaConfig("IPserver", value)
        End Set
    End Property

    Public Property PortaServer As String
        Get
            Return BLogServiceRT.Globals.IfNull(CR.LeggiValoreConfig("PortaServer"))
        End Get
        Set(value As String)
            CR.SalvaConfig("PortaServer", value)
        End Set
    End Property

    Public Property AbilitaEnergy As Boolean
        Get
            Return BLogServiceRT.Globals.IfNull(CR.LeggiValoreConfig("AbilitaEnergy"), False)
        End Get
        Set(value As Boolean)
            CR.SalvaConfig("AbilitaEnergy", value)
        End Set
    End Property

    ''' <summary>Same key as the service's Globals.WizFinito, written through this one ConfigManager.</summary>
    Public Property WizFinito As Boolean
        Get
            Return BLogServiceRT.Globals.IfNull(CR.LeggiValoreConfig("WizFinito"), False)
        End Get
        Set(value As Boolean)
            CR.SalvaConfig("WizFinito", value)
        End Set
    End Property

    ''' <summary>Data the collector sends; the connection test does not use it.</summary>
    Public Sub UpdateUI(ByVal bytes As Byte(), ByVal dataChannel As Byte)
    End Sub

    ''' <summary>Turns on the audit policy (logon/logoff, account logon, object access, detailed tracking, account management, policy change) whose events BlogRT reads.</summary>
    Public Sub RunPowerShellScript()
        Try
            Dim procInfo As New ProcessStartInfo With {.UseShellExecute = False, .CreateNoWindow = True, .FileName = "powershell.exe",
                .Arguments = "-NoProfile -ExecutionPolicy Bypass -Command ""auditpol /set /category:'Logon/Logoff','Account Logon','Object Access','Detailed Tracking','Account Management','Policy Change' /success:enable /failure:enable"""}
            Process.Start(procInfo).WaitForExit()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

End Module
