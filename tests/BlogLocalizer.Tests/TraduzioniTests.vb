Imports System.Text.RegularExpressions
Imports Blog.Localizer

Public Class TraduzioniTests
    <Fact>
    Public Sub Traduci_GivesItalianEnglishFallbackAndEmptyForUnknown()
        Assert.Equal("Password errata", Traduzioni.Traduci("events.0xc000006a", "it"))
        ' Key and language are compared after trimming and case folding: " EVENTS.0xC000006A "
        ' with "EN" finds the same entry as the lowercase key.
        Assert.Equal("Wrong password", Traduzioni.Traduci(" EVENTS.0xC000006A ", "EN"))
        ' No Spanish text in the table: English is given instead.
        Assert.Equal("Wrong password", Traduzioni.Traduci("events.0xc000006a", "es"))
        Assert.Equal("", Traduzioni.Traduci("chiave.inesistente", "it"))
        Assert.Equal("", Traduzioni.Traduci(Nothing, "it"))
    End Sub

    ''' <summary>Every literal key that 003, 006 and 009 ask for has a text.</summary>
    <Fact>
    Public Sub EveryKeyCalledByTheProgramsIsInTheTable()
        ' Four folders up from the test output folder is taken as the root that holds the program
        ' folders scanned below.
        Dim root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
        Dim missing As New List(Of String)
        For Each part In {"003_BlogRT", "006_BlogEvents", "009_RTConfig"}
            For Each f In Directory.GetFiles(Path.Combine(root, part), "*.vb", SearchOption.AllDirectories)
                ' Only literal keys with no quote or space in them are captured, so keys built at
                ' run time are not checked by this scan.
                For Each m As Match In Regex.Matches(File.ReadAllText(f), "Traduci\(""([^"" ]+)""")
                    Dim key As String = m.Groups(1).Value
                    If Traduzioni.Traduci(key, "it") = "" Then missing.Add(key)
                Next
            Next
        Next
        Assert.Empty(missing)
        ' These keys are built as "log.AV" plus an id, so the literal scan above cannot find them;
        ' each one needs an English text.
        For Each id In {"1001", "1005", "1006", "1009", "1116", "1117", "2002"}
            Assert.NotEqual("", Traduzioni.Traduci("log.AV" & id, "en"))
        Next
    End Sub
End Class
