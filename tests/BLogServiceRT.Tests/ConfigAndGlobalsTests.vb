Imports BLogServiceRT

Public Class ConfigManagerTests
    <Fact>
    Public Sub SavedKeyIsReadBackFromTheFileAndTheOldFileKeptAsBak()
        ' A new GUID-named folder under temp that does not exist yet; the ConfigManager built with
        ' True is expected to create the file in it.
        Dim dir = Path.Combine(Path.GetTempPath(), "cfg" & Guid.NewGuid().ToString("N"))
        Dim file = Path.Combine(dir, "config.xml")
        Dim cm As New ConfigManager(file, True)
        cm.SalvaConfig("Lingua", "en")
        ' This second save of the same key is what produces the .bak, which holds the file as it
        ' was after the first save ("en").
        cm.SalvaConfig("Lingua", "es")

        Assert.Equal("es", New ConfigManager(file, False).LeggiValoreConfig("Lingua"))
        Assert.Contains("valore=""en""", IO.File.ReadAllText(file & ".bak"))
        ' A key that is not in the file reads back as "", not Nothing.
        Assert.Equal("", New ConfigManager(file, False).LeggiValoreConfig("Assente"))
        Directory.Delete(dir, True)
    End Sub
End Class

Public Class GlobalsTests
    <Fact>
    Public Sub GetStringaTakesTextUpToTheFirstMark()
        Assert.Equal("ab", Globals.GetStringa("ab|cd|ef", "|"))
        Assert.Equal("abcd", Globals.GetStringa("abcd", "|"))
        Assert.Equal("", Globals.GetStringa("", "|"))
        ' An empty mark gives "", not the whole text.
        Assert.Equal("", Globals.GetStringa("abc", ""))
    End Sub

    <Fact>
    Public Sub GetStringaLeftTakesTextAfterTheLastMark()
        Assert.Equal("ef", Globals.GetStringaLeft("ab|cd|ef", "|"))
        Assert.Equal("abcd", Globals.GetStringaLeft("abcd", "|"))
        Assert.Equal("", Globals.GetStringaLeft("abc", ""))
    End Sub

    <Fact>
    Public Sub CercaInMessaggioReadsTheValueOfAnEntry()
        Dim msg = "Nome: PC1" & vbCr & "Stato=OK" & vbCr & "x"
        ' The entry name matches regardless of case, and the value comes back lowercased:
        ' "Stato=OK" asked as "stato" gives "ok".
        Assert.Equal("ok", Globals.CercaInMessaggio(msg, "stato", "="))
        Assert.Equal("", Globals.CercaInMessaggio(msg, "assente", "="))
        ' no separator on the line: everything from the entry on
        Assert.Equal("stato ok", Globals.CercaInMessaggio("Stato ok", "stato", "="))
    End Sub
End Class
