' Stands in for BlogRT.exe (003_BlogRT) in the 007 BLogServiceRT tests: the service starts,
' watches and ends it by its file name; it only sleeps (at most ten minutes).
Module Program
    Sub Main()
        Threading.Thread.Sleep(TimeSpan.FromMinutes(10))
    End Sub
End Module
