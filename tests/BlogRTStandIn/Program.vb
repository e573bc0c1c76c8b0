' Stands in for BlogRT.exe (003_BlogRT) in the 007 BLogServiceRT tests: the service starts,
' watches and ends it by its file name; it only sleeps (at most two minutes).
Module Program
    Sub Main()
        Threading.Thread.Sleep(TimeSpan.FromMinutes(2))
    End Sub
End Module
