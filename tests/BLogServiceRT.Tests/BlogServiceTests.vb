Imports System.Reflection
Imports System.Threading
Imports BLogServiceRT

' Reaches the service's protected OnStart/OnStop, as the service host does.
Public Class BlogDiProva
    Inherits Blog
    ''' <summary>
    ''' Avvia calls OnStart with an empty argument array, so the start path runs with no
    ''' command-line arguments.
    ''' </summary>
    Public Sub Avvia()
        OnStart(New String() {})
    End Sub
    Public Sub Ferma()
        OnStop()
    End Sub
End Class

' The service jobs, with the BlogRTStandIn program copied in as BlogRT.exe beside the service.
Public Class BlogServiceTests
    Private ReadOnly Cartella As String = AppContext.BaseDirectory
    Private ReadOnly Log As String = Path.Combine(AppContext.BaseDirectory, "regService.log")
    Private ReadOnly ModuloRT As String = Path.Combine(AppContext.BaseDirectory, "BlogRT.exe")

    Public Sub New()
        ' Overwrite is True, so each new test instance replaces the copy left by an earlier test,
        ' and ProcessiRT matches on this exact path.
        IO.File.Copy(Path.Combine(Cartella, "BlogRTStandIn.exe"), ModuloRT, True)
        ' The log is emptied for every test, so the Contains and Single checks below see only the
        ' lines this test produced.
        IO.File.Delete(Log)
        ' A config file of its own, so Globals' config.xml, read by other tests, is left alone.
        Blog.FileConfigurazione = Path.Combine(Cartella, "servizio.xml")
        ' A configuration element with no keys: the first test expects the service to start BlogRT
        ' from it and to log the programs it cannot find.
        IO.File.WriteAllText(Blog.FileConfigurazione, "<?xml version=""1.0"" encoding=""utf-8""?><configuration />")
    End Sub

    ' Ids of the running BlogRT.exe of this folder, read from the command lines.
    Private Function ProcessiRT() As List(Of Integer)
        Dim ids As New List(Of Integer)
        For Each p In Process.GetProcesses()
            Try
                ' Each process's /proc/<id>/cmdline is read, and only those containing the full
                ' ModuloRT path are counted; processes that end meanwhile or cannot be read throw,
                ' and the empty Catch skips them.
                If IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains(ModuloRT) Then ids.Add(p.Id)
            Catch ex As Exception
            End Try
        Next
        Return ids
    End Function

    Private Function Attendi(condizione As Func(Of Boolean)) As Boolean
        ' The condition is polled up to 100 times, 100 ms apart, so it has about 10 seconds before
        ' False is returned.
        For i = 1 To 100
            If condizione() Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

    Private Function TestoLog() As String
        ' A missing log reads as "", so a Contains check fails instead of throwing before the
        ' service has written anything.
        Return If(IO.File.Exists(Log), IO.File.ReadAllText(Log), "")
    End Function

    <Fact>
    Public Sub StartWithConfigStartsBlogRTAndLogsTheMissingPrograms()
        Dim servizio As New BlogDiProva()
        Try
            servizio.Avvia()
            Assert.True(Attendi(Function() TestoLog().Contains("No file BlogTransfer.exe")))
            Assert.Contains("RT Service Start", TestoLog())
            Assert.Single(ProcessiRT())
        Finally
            servizio.Ferma()
        End Try
    End Sub

    <Fact>
    Public Sub StartWithoutConfigLogsNoConfigAndStartsNothing()
        ' A file that is never written, so the service starts with no configuration to read.
        Blog.FileConfigurazione = Path.Combine(Cartella, "assente.xml")
        Dim servizio As New BlogDiProva()
        Try
            servizio.Avvia()
            Assert.True(Attendi(Function() TestoLog().Contains("No Config")))
            Assert.Empty(ProcessiRT())
        Finally
            servizio.Ferma()
        End Try
    End Sub

    <Fact>
    Public Sub WatchdogCheckStartsAnEndedBlogRTOnceAndLeavesARunningOneAlone()
        ' The minute's check of the service loop, called as the loop calls it.
        Dim controllo = GetType(Blog).GetMethod("StartProcessIfNotRunning", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim servizio As New BlogDiProva()
        Try
            servizio.Avvia()
            Assert.True(Attendi(Function() ProcessiRT().Count = 1))
            Dim primo = ProcessiRT()(0)
            Process.GetProcessById(primo).Kill()
            Assert.True(Attendi(Function() ProcessiRT().Count = 0))

            ' Nothing is passed as the target because the method is Shared; the arguments are the
            ' folder, the program name and the label written to the log.
            controllo.Invoke(Nothing, New Object() {Cartella, "BlogRT.exe", "RT AutoStart"})
            Assert.True(Attendi(Function() ProcessiRT().Count = 1))
            ' the next minute's check finds it running (the loop's checks are a minute apart)
            controllo.Invoke(Nothing, New Object() {Cartella, "BlogRT.exe", "RT AutoStart"})
            ' This half-second pause gives a second process time to appear, if the second check
            ' were to start one.
            Threading.Thread.Sleep(500)
            Assert.Single(ProcessiRT())
            ' A different id shows that the running process is the restarted one, not the one
            ' killed above.
            Assert.NotEqual(primo, ProcessiRT()(0))
            ' Splitting on the label and skipping the first piece leaves one piece per occurrence:
            ' "x RT AutoStart y" gives two pieces and one after Skip(1), so Single means the label
            ' was logged exactly once.
            Assert.Single(TestoLog().Split(New String() {"RT AutoStart"}, StringSplitOptions.None).Skip(1))
        Finally
            servizio.Ferma()
        End Try
    End Sub

    <Fact>
    Public Sub StopEndsTheLoopAndTheBlogRTItStarted()
        Dim servizio As New BlogDiProva()
        servizio.Avvia()
        Assert.True(Attendi(Function() ProcessiRT().Count = 1))
        servizio.Ferma()

        Assert.True(Attendi(Function() ProcessiRT().Count = 0))
        Assert.Contains("RT Stop by Service", TestoLog())
        Assert.DoesNotContain("il thread non ha terminato", TestoLog())
    End Sub
End Class
