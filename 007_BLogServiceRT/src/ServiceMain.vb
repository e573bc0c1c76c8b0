Imports System.ServiceProcess

''' <summary>
''' Entry module hosting the single Blog service.
''' </summary>
Public Module ServiceMain
    Public Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' All'interno di uno stesso processo è possibile eseguire più servizi di Windows NT.
        ' Per aggiungere un servizio al processo, modificare la riga che segue in modo
        ' da creare un secondo oggetto servizio. Ad esempio,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Blog()}

        ' Run does not return until the service in the array has stopped.
        ServiceBase.Run(ServicesToRun)

    End Sub
End Module
