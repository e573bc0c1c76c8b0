Imports System.Threading
Imports BlogRT
Imports E = BlogRT.Tests.Avvio

' Each test here starts BlogRT's Main on its own, so no two run at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A run of the real Main in a culture whose time separator is a dot: the Security catch-up still reads, and
''' remote-access lines whose date does not convert are each logged and skipped.
''' </summary>
Public Class ErroreTests

    ''' <summary>
    ''' Every folder cleared here is rebuilt by this run, so no output or temp file left by an
    ''' earlier start can satisfy the lookups below; out is then recreated empty for Main to write
    ''' into.
    ''' </summary>
    <Fact>
    Public Sub With_a_dot_time_separator_the_catch_up_reads_and_lines_whose_date_does_not_convert_are_skipped()
        For Each d In {"out", "tmp", "eventlog"}
            If Directory.Exists(Path.Combine(E.Base, d)) Then Directory.Delete(Path.Combine(E.Base, d), True)
        Next
        Directory.CreateDirectory(Path.Combine(E.Base, "out"))
        Dim ip As String = Path.Combine(E.Remoto, "ip")
        Dim tv As String = Path.Combine(E.Remoto, "users/dora/appdata/roaming/teamviewer")
        Directory.CreateDirectory(ip)
        Directory.CreateDirectory(tv)
        ' The middle line's stamp 01/13/2026 25:99:00 cannot convert (hour 25, minute 99), so the
        ' lines before and after it must still be written while it alone is logged and skipped.
        File.WriteAllText(Path.Combine(ip, "conn_z.log"), "2026-03-07 09:00:00;INFO;[Session] Connection logged in from PC-BEFORE" & vbLf &
                          "01/13/2026 25:99:00;INFO;[Session] Connection logged in from PC-BAD" & vbLf &
                          "2026-03-07 10:00:00;INFO;[Session] Connection logged in from PC-AFTER" & vbLf)
        ' Each of the twelve values is padded to 32 characters and a line feed follows index 5, so
        ' indices 0 to 5 form one record whose time "25:99" does not convert and indices 6 to 11
        ' form a second, valid record with id 222.
        File.WriteAllText(Path.Combine(tv, "Connections.txt"), String.Concat(
            {"PC-BAD", "25:99", "", "dora", "Remote Support", "111", "PC-GOOD", "2026-03-07 11:00:00", "", "dora", "Remote Support", "222"}.Select(
            Function(x, i) x.PadRight(32) & If(i = 5, vbLf, ""))) & vbLf)
        ' The update location is a loopback address, so the start's update check does not leave
        ' the machine.
        E.ScriviConfig("<UpdateLocation valore=""http://127.0.0.1:9/""/>")
        ' A lockout stamped one minute ago is recent enough for the catch-up; record id 888 is
        ' what the first assert looks for.
        E.Scrivi("Security", E.Evento(4740, {"luigi", "PC01", "S-1-5-21-1-1002", "S-1-5-18", "PC01$", "WORKGROUP", "0x3e7"}, "A user account was locked out.",
            rid:="888", quando:=Date.UtcNow.AddMinutes(-1), task:=13824))
        ' Main runs until this token is cancelled in Finally; a new source is made first so a
        ' token already cancelled by another test cannot stop it at once.
        Globals.cts = New CancellationTokenSource()
        ' fi-FI uses a dot as time separator, and the culture is set on Main's own thread so every
        ' date Main parses or formats sees it; as a background thread it cannot keep the test host
        ' alive.
        Dim principale As New Thread(AddressOf Main.Main) With {.IsBackground = True, .CurrentCulture = New Globalization.CultureInfo("fi-FI")}
        principale.Start()
        Try
            Assert.NotNull(E.Trova("RT--S-", "RecordId", "888"))
            Assert.NotNull(E.Trova("RT--I", "Message", "Connection logged in from PC-AFTER"))
            ' By the time the later line PC-AFTER is found the file has been read, so a one-unit
            ' wait is enough for the earlier line.
            Assert.NotNull(E.Trova("RT--I", "Message", "Connection logged in from PC-BEFORE", attesa:=1))
            Assert.NotNull(E.Trova("RT--TS", "IdAccesso", "222"))
            ' The log with the bad line is still removed after reading, and the connections file
            ' is still archived under a Connections.txt_ name.
            Assert.False(File.Exists(Path.Combine(ip, "conn_z.log")))
            Assert.Single(Directory.GetFiles(tv, "Connections.txt_*"))
        Finally
            Globals.cts.Cancel()
            ' The join proves Main ends on cancellation within 60 s; the fresh token source and
            ' removed remote folder leave nothing for the next test.
            Assert.True(principale.Join(60000))
            Globals.cts = New CancellationTokenSource()
            Directory.Delete(E.Remoto, True)
        End Try
    End Sub
End Class
