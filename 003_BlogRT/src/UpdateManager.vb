Imports LannoRex.Api
Imports Blog.Localizer.Traduzioni

''' <summary>
''' Checks, downloads and applies updates through a single UpdateController, logging each step to
''' "RegLannoRex".
''' </summary>
Public Class UpdateManager
    Private WithEvents controller As UpdateController

    Public Sub New()
        ' config.xml (UpdatePublicKeyToken, UpdateApplicationId, UpdateLocation) overrides these defaults.
        Dim config As New BLogServiceRT.ConfigManager(FileConfigurazione, True)
        Dim publicKeyToken As String = IfNull(config.LeggiValoreConfig("UpdatePublicKeyToken"), "<RSAKeyValue><Modulus>YOUR_PUBLIC_KEY_MODULUS</Modulus><Exponent>YOUR_PUBLIC_KEY_EXPONENT</Exponent></RSAKeyValue>")
        Dim appId As String = IfNull(config.LeggiValoreConfig("UpdateApplicationId"), "00000000-0000-0000-0000-000000000000")
        Dim updateUrl As String = IfNull(config.LeggiValoreConfig("UpdateLocation"), "https://www.vendor.example/update/blogrt")

        controller = New UpdateController
        ' New Guid throws on a malformed id, and the constructor has no Try, so that exception
        ' reaches the caller.
        controller.ApplicationId = New Guid(appId)
        controller.PublicKeyToken = publicKeyToken
        controller.UpdateLocation = updateUrl
        controller.UseHostAssemblyVersion = True
        controller.BypassProxyOnLocal = True
        controller.EnableOfflineUpdates = False

        ' Crea una directory temporanea personalizzata e aggiorna le variabili TEMP
        Dim tempPath As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "LannoRexUpdate")
        If Not System.IO.Directory.Exists(tempPath) Then
            System.IO.Directory.CreateDirectory(tempPath)
        End If

        ' Aggiorna le variabili d'ambiente anche qui (backup)
        System.Environment.SetEnvironmentVariable("TEMP", tempPath)
        ' Both TEMP and TMP are set, but only for this process and the processes it starts
        ' afterward, such as the restart cmd.exe.
        System.Environment.SetEnvironmentVariable("TMP", tempPath)
    End Sub

    Public Sub CheckForUpdates()
        Try
            ' Any earlier subscription is removed first, so the completion handler runs once per
            ' completion.
            RemoveHandler controller.CheckForUpdateCompleted, AddressOf Controller_CheckForUpdateCompleted
            AddHandler controller.CheckForUpdateCompleted, AddressOf Controller_CheckForUpdateCompleted
            controller.CheckForUpdateAsync()

        Catch ex As Exception
            ' Failures of the check itself arrive in e.Error in the handler; this catch only sees
            ' exceptions thrown while starting it.
            ScriviTxt("ERR| " + Traduci("rt.errore.update", m_LinguaAttiva) + ex.Message, "RegLannoRex")
        End Try
    End Sub

    Private Sub Controller_CheckForUpdateCompleted(sender As Object, e As CheckForUpdateCompletedEventArgs)
        Try
            If e.Error IsNot Nothing Then
                ScriviTxt("ERR| " + Traduci("rt.errore.update", m_LinguaAttiva) + e.Error.Message, "RegLannoRex")
                Return
            End If

            ' A False result and a missing CurrentUpdate log the same warning.
            If e.Result Then
                Dim update_controller As UpdateController = CType(sender, UpdateController)
                If update_controller.CurrentUpdate IsNot Nothing Then
                    ScriviTxt("INFO| " + Traduci("rt.update.versione", m_LinguaAttiva) + update_controller.CurrentUpdate.Version.ToString(), "RegLannoRex")
                    RemoveHandler update_controller.DownloadUpdateCompleted, AddressOf Controller_DownloadUpdateCompleted
                    AddHandler update_controller.DownloadUpdateCompleted, AddressOf Controller_DownloadUpdateCompleted
                    update_controller.DownloadUpdateAsync()

                Else
                    ScriviTxt("WARN| " + Traduci("rt.update.no", m_LinguaAttiva), "RegLannoRex")
                End If
            Else
                ScriviTxt("WARN| " + Traduci("rt.update.no", m_LinguaAttiva), "RegLannoRex")
            End If

        Catch ex As Exception
            ScriviTxt("ERR| " + Traduci("rt.errore.update", m_LinguaAttiva) + ex.Message, "RegLannoRex")
        End Try
    End Sub

    ''' <summary>
    ''' A Return inside the Try still runs Finally, but the service is restarted there only after a
    ''' successful download whose external restart could not be scheduled.
    ''' </summary>
    Private Sub Controller_DownloadUpdateCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim downloaded As Boolean = False
        Dim restartScheduled As Boolean = False
        Try
            ' 1. Verifica errori durante il download
            If e.Error IsNot Nothing Then
                ScriviTxt("ERR| " + Traduci("rt.errore.download", m_LinguaAttiva) + e.Error.Message, "RegLannoRex")
                Return
            End If
            downloaded = True

            ' The restart is scheduled before ApplyUpdate, so it is launched even if applying
            ' throws.
            ScriviTxt("INFO| " + Traduci("rt.update.download", m_LinguaAttiva), "RegLannoRex")

            ' 2. Esegui l'aggiornamento
            Dim update_controller As UpdateController = CType(sender, UpdateController)

            ' 3. Pianifica il riavvio del servizio (principale soluzione)
            restartScheduled = ScheduleBlogServiceRestart()

            ' 4. Applica l'aggiornamento
            update_controller.ApplyUpdate()

        Catch ex As Exception
            ScriviTxt("ERR| " + Traduci("rt.errore.apply", m_LinguaAttiva) + ex.Message, "RegLannoRex")

        Finally
            ' 5. Riavvia il servizio
            If downloaded AndAlso Not restartScheduled Then
                RestartBlogService()
            End If
        End Try
    End Sub

    ' Pianifica il riavvio del servizio esternamente
    Private Function ScheduleBlogServiceRestart() As Boolean
        Try
            Dim systemDir As String = Environment.GetFolderPath(Environment.SpecialFolder.System)
            Dim cmdPath As String = System.IO.Path.Combine(systemDir, "cmd.exe")
            ' cmd waits 10 seconds, then stops and starts BlogServiceRT, calling sc.exe by its
            ' full system path.
            Dim scPath As String = System.IO.Path.Combine(systemDir, "sc.exe")

            ' Utilizziamo timeout per assicurarci che l'aggiornamento sia completato prima del riavvio
            Dim command As String = $"/c timeout /t 10 /nobreak >nul & ""{scPath}"" stop BlogServiceRT >nul & ""{scPath}"" start BlogServiceRT >nul"

            ' Avvia un processo nascosto che esegue il comando dopo un ritardo
            Dim proc As New ProcessStartInfo(cmdPath, command) With {
            .CreateNoWindow = True,
            .UseShellExecute = False,
            .WindowStyle = ProcessWindowStyle.Hidden
        }

            ' Start does not wait for cmd, so ApplyUpdate runs during the 10-second delay.
            Process.Start(proc)
            Return True

        Catch ex As Exception
            ScriviTxt("ERR| BlogServiceRT scheduled restart error: " + ex.Message, "RegLannoRex")
            Return False
        End Try
    End Function

    ' Riavvia il servizio
    Private Sub RestartBlogService()
        Try
            Using sc As New System.ServiceProcess.ServiceController("BlogServiceRT")
                ' The 30 seconds apply separately to the stop wait and the start wait, so a
                ' restart can block for up to a minute.
                Dim timeout As TimeSpan = TimeSpan.FromSeconds(30)

                ' Prima prova a fermare il servizio
                Try
                    If sc.Status <> System.ServiceProcess.ServiceControllerStatus.Stopped AndAlso
                   sc.Status <> System.ServiceProcess.ServiceControllerStatus.StopPending Then
                        sc.Stop()
                    End If

                    ' This condition reduces to "not Stopped"; a timeout here is logged and the
                    ' start is still attempted.
                    If sc.Status = System.ServiceProcess.ServiceControllerStatus.StopPending OrElse
                    sc.Status <> System.ServiceProcess.ServiceControllerStatus.Stopped Then
                        sc.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Stopped, timeout)
                    End If
                Catch ex As Exception
                    ScriviTxt("ERR| BlogServiceRT stop error: " + ex.Message, "RegLannoRex")
                End Try

                ' Poi prova a riavviarlo
                Try
                    ' Starting a service that is already running throws, and it is logged like any
                    ' other start failure.
                    sc.Start()
                    sc.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Running, timeout)
                Catch ex As Exception
                    ScriviTxt("ERR| BlogServiceRT start error: " + ex.Message, "RegLannoRex")
                End Try
            End Using

        Catch ex As Exception
            ScriviTxt("ERR| BlogServiceRT restart error: " + ex.Message, "RegLannoRex")
        End Try
    End Sub
End Class
