Imports System.ServiceProcess
Imports System.Threading
Imports System.IO
Imports System.Runtime.InteropServices

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Blog
    Inherits System.ServiceProcess.ServiceBase


    ''' <summary>
    ''' The layout matches the native SERVICE_STATUS structure, so field order and Integer sizes
    ''' must stay as declared.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
        Public Structure SERVICE_STATUS
        Dim dwServiceType As Integer
        Dim dwCurrentState As Integer
        Dim dwControlsAccepted As Integer
        Dim dwWin32ExitCode As Integer
        Dim dwServiceSpecificExitCode As Integer
        Dim dwCheckPoint As Integer
        Dim dwWaitHint As Integer
    End Structure

    Public Const SERVICE_STOPPED As Integer = &H1
    Public Const SERVICE_START_PENDING As Integer = &H2
    Public Const SERVICE_STOP_PENDING As Integer = &H3
    Public Const SERVICE_RUNNING As Integer = &H4

    Public Const SERVICE_ACCEPT_STOP As Integer = &H1

    <DllImport("advapi32.dll", SetLastError:=True)> _
    Public Shared Function SetServiceStatus(ByVal handle As IntPtr, _
    ByRef serviceStatus As SERVICE_STATUS) As Boolean
    End Function

    Private serviceStopEvent As New ManualResetEvent(False)
    Private serviceThread As Thread
    Public Shared FileConfigurazione As String = Path.Combine(AppContext.BaseDirectory, "config.xml")
    ''' <summary>
    ''' Counts one-minute waits between updater checks and resets on reaching 60.
    ''' </summary>
    Public Shared iCiclo As Integer = 0

    Public Sub New()
        MyBase.New()

        Me.ServiceName = "BlogServiceRT"
        Me.CanStop = True
        Me.AutoLog = True
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)

        Try
            Dim ss As New SERVICE_STATUS()
            ss.dwCurrentState = SERVICE_RUNNING
            ss.dwControlsAccepted = SERVICE_ACCEPT_STOP
            ss.dwWaitHint = 0

            ' advapi32 exists only on Windows; elsewhere the service host reports the state.
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then SetServiceStatus(Me.ServiceHandle, ss)

            serviceStopEvent.Reset()
            serviceThread = New Thread(New ThreadStart(AddressOf ServiceLoop))
            ' The process cannot exit while this foreground thread runs, which is why OnStop
            ' signals and joins it.
            serviceThread.IsBackground = False
            serviceThread.Start()
        Catch ex As System.Exception
            Globals.ScriviTxt("OnStart: " & ex.Message)
        End Try
    End Sub

    Private Sub ServiceLoop()
        Try
            ' This runs once immediately; the first periodic check comes only after the first
            ' 60-second wait.
            InitializeServiceTasks()

            ' WaitOne returns True as soon as OnStop sets the event, which ends the loop.
            ' Otherwise it times out after 60 s and a check runs.
            While Not serviceStopEvent.WaitOne(60000) 'aspetta un minuto
              Try
                Dim AppDirectory As String = AppContext.BaseDirectory

                StartProcessIfNotRunning(AppDirectory, "BlogRT.exe", "RT AutoStart")
                StartProcessIfNotRunning(AppDirectory, "BlogTransfer.exe", "RT Transfer AutoStart")

                iCiclo += 1

                ' 60 iterations of a 60-second wait is about one hour between updater checks, plus
                ' the time the checks take.
                If iCiclo >= 60 Then
                    StartProcessIfNotRunning(AppDirectory, "RTUpdater.exe", "RT Updater Start")
                    iCiclo = 0
                End If
              Catch ex As System.Exception
                Globals.ScriviTxt("ServiceLoop: " & ex.Message)
              End Try
            End While
        Catch ex As System.Exception
            ' Exceptions inside the While are logged per iteration; only one from the initial
            ' tasks reaches this Catch.
            Globals.ScriviTxt("ServiceLoop: " & ex.Message)
        End Try
    End Sub

    Private Sub InitializeServiceTasks()
        ' Without config.xml nothing is started here, but the loop still starts BlogRT and
        ' BlogTransfer every minute.
        If File.Exists(FileConfigurazione) Then

            Dim AppDirectory As String = AppContext.BaseDirectory
            Dim ModuloUpdater As String = Path.Combine(AppDirectory, "RTUpdater.exe")

            If ControllaAltreIstanze("RTUpdater.exe") = False AndAlso File.Exists(ModuloUpdater) Then
                Process.Start(ModuloUpdater)
                Globals.ScriviTxt("RT Updater Start")
            End If

            Dim ModuloRT As String = Path.Combine(AppDirectory, "BlogRT.exe")
            If Not File.Exists(ModuloRT) Then
                Globals.ScriviTxt("No file BlogRT.exe")
            Else
                If ControllaAltreIstanze("BlogRT.exe") = False Then
                    Process.Start(ModuloRT)
                    Globals.ScriviTxt("RT Service Start")
                End If
            End If

            Dim ModuloTransfer As String = Path.Combine(AppDirectory, "BlogTransfer.exe")
            If Not File.Exists(ModuloTransfer) Then
                Globals.ScriviTxt("No file BlogTransfer.exe")
                ' A missing BlogTransfer.exe skips only this last step; the updater and BlogRT
                ' were already handled.
                Exit Sub
            End If

            If ControllaAltreIstanze("BlogTransfer.exe") = False Then
                Process.Start(ModuloTransfer)
                Globals.ScriviTxt("RT Transfer Start")
            End If

        Else
            Globals.ScriviTxt("No Config")
        End If
    End Sub

    Private Shared Sub StartProcessIfNotRunning(ByVal appDir As String, ByVal processName As String, ByVal logMessage As String)
        ' Matching is by process name only, so any process with that name on the machine counts as
        ' running.
        Dim processKey As String = processName.ToLowerInvariant()
        Dim modulePath As String = Path.Combine(appDir, processName)

        If ControllaAltreIstanze(processKey) Then
            Exit Sub
        End If

        If Not File.Exists(modulePath) Then
            ' A missing executable is skipped without a log line, so this path writes nothing
            ' every minute.
            Exit Sub
        End If

        Process.Start(modulePath)
        Globals.ScriviTxt(logMessage)
    End Sub

    Protected Overrides Sub OnStop()
        Try
            ' The loop is signalled before the kills so that an iteration cannot restart the
            ' programs just closed. Join waits at most 5 s.
            serviceStopEvent.Set()

            If serviceThread IsNot Nothing AndAlso serviceThread.IsAlive Then
                If Not serviceThread.Join(5000) Then
                    Globals.ScriviTxt("OnStop: il thread non ha terminato in tempo")
                End If
            End If

            ' Only BlogRT and BlogTransfer are closed; a running RTUpdater is left alone.
            KillaIstanza("BlogRT.exe")
            Globals.ScriviTxt("RT Stop by Service")

            KillaIstanza("BlogTransfer.exe")
            Globals.ScriviTxt("Transfer Stop by Service")

        Catch ex As System.Exception
            Globals.ScriviTxt("OnStop: " & ex.Message)
        End Try
    End Sub

    Private Shared Sub KillaIstanza(ByVal NomeModulo As String)

        Try
            ' ProcessiModulo takes the name with or without ".exe". Kill does not wait for the
            ' process to exit.
            Dim rProc() As Process = ProcessiModulo(NomeModulo)
            Dim p As Process
            For Each p In rProc
                ' Each Kill has its own Try, so a process that cannot be ended does not stop the
                ' rest.
                Try
                    p.Kill()
                Catch ex As System.Exception
                    Globals.ScriviTxt("KillaIstanza: " & ex.Message)
                End Try
            Next
        Catch ex As System.Exception
            Globals.ScriviTxt("KillaIstanza: " & ex.Message)
        End Try
    End Sub

    Private Shared Function ControllaAltreIstanze(ByVal modulo As String) As Boolean
        'Controllo che non ci sia già un'altra istanza
        Dim rProc() As Process = ProcessiModulo(modulo)
        ' Returns True when at least one process of that name exists in any session.
        Return rProc.Length > 0
    End Function

    Private Shared Function ProcessiModulo(ByVal modulo As String) As Process()
        Dim nome As String = LCase(Path.GetFileNameWithoutExtension(LCase(modulo)))
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then Return Process.GetProcessesByName(nome)
        ' Under Mono a started .exe runs as a mono process: the program is the first .exe of its command line.
        Dim trovati As New List(Of Process)
        For Each p As Process In Process.GetProcesses()
            Try
                Dim argomenti() As String = File.ReadAllText("/proc/" & p.Id & "/cmdline").Split(Chr(0))
                Dim exe As String = argomenti.FirstOrDefault(Function(a) LCase(a).EndsWith(".exe"))
                If Path.GetFileName(argomenti(0)).StartsWith("mono") AndAlso exe IsNot Nothing AndAlso LCase(Path.GetFileNameWithoutExtension(exe)) = nome Then trovati.Add(p)
            Catch ex As System.Exception
                ' The process ended while the list was read.
            End Try
        Next
        Return trovati.ToArray()
    End Function

    'UserService esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Il punto di ingresso principale del processo
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' All'interno di uno stesso processo è possibile eseguire più servizi di Windows NT.
        ' Per aggiungere un servizio al processo, modificare la riga che segue in modo
        ' da creare un secondo oggetto servizio. Ad esempio,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Blog}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Richiesto da Progettazione componenti
    Private components As System.ComponentModel.IContainer

    ' NOTA: la procedura che segue è richiesta da Progettazione componenti
    ' Può essere modificata nella finestra di progettazione componenti.
    ' Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'BlogService
        '
        Me.ServiceName = "BlogService"
    End Sub

End Class
