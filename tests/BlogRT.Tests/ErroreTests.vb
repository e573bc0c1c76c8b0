Imports System.Threading
Imports BlogRT
Imports E = BlogRT.Tests.Avvio

' Each test here starts BlogRT's Main on its own, so no two run at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A run of the real Main that an Iperius line stops (its date does not convert): the outer Catch ends the run.
''' </summary>
Public Class ErroreTests

    <Fact>
    Public Sub Iperius_items_written_before_a_date_that_does_not_convert_reach_out()
        For Each d In {"out", "tmp"}
            If Directory.Exists(Path.Combine(E.Base, d)) Then Directory.Delete(Path.Combine(E.Base, d), True)
        Next
        Dim ip As String = Path.Combine(E.Remoto, "ip")
        Directory.CreateDirectory(ip)
        File.WriteAllText(Path.Combine(ip, "conn_a.log"), "2026-03-07 08:00:00;INFO;[Session] Connection logged in from PC-GOOD" & vbLf)
        File.WriteAllText(Path.Combine(ip, "conn_z.log"), "2026-03-07 09:00:00;INFO;[Session] Connection logged in from PC-BEFORE" & vbLf &
                          "01/13/2026 25:99:00;INFO;[Session] Connection logged in from PC-BAD" & vbLf)
        E.ScriviConfig("<UpdateLocation valore=""http://127.0.0.1:9/""/>")
        Globals.cts = New CancellationTokenSource()
        Dim principale As New Thread(AddressOf Main.Main) With {.IsBackground = True}
        principale.Start()
        Try
            Assert.True(principale.Join(60000))   ' the error ends the run by itself
            ' The folder's order decides whether conn_a is read (and archived) before conn_z throws.
            If Not File.Exists(Path.Combine(ip, "conn_a.log")) Then Assert.NotNull(E.Trova("RT--I", "Message", "Connection logged in from PC-GOOD", attesa:=1))
            Assert.NotNull(E.Trova("RT--I", "Message", "Connection logged in from PC-BEFORE", attesa:=1))
            Assert.Empty(Directory.GetFiles(Path.Combine(E.Base, "tmp"), "RT--I*"))
        Finally
            Directory.Delete(E.Remoto, True)
        End Try
    End Sub
End Class
