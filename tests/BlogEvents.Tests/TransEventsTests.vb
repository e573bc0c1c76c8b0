Imports BlogEvents

''' <summary>
''' Every test that touches TransEvents stays in this class: TransEvents reads "Lingua" from
''' config.xml beside the assembly once, on first use, so the file is written before that.
''' Texts are given as 003 hands them over: lowercase, spaces and tabs removed, lines ending in vbCrLf.
''' </summary>
Public Class TransEventsTests
    Shared Sub New()
        File.WriteAllText(Path.Combine(AppContext.BaseDirectory, "config.xml"), "<configuration><Lingua valore=""en""/></configuration>")
    End Sub

    Private Shared Function Testo(ParamArray righe() As String) As String
        Return String.Join(vbCrLf, righe) & vbCrLf
    End Function

    <Fact>
    Public Sub CercaUserLog_TakesTheNewLogonAccountAndSkipsSystemAndDash()
        Dim logon4624 As String = Testo("anaccountwassuccessfullyloggedon.", "subject:", "securityid:s-1-5-18", "accountname:pc01$",
                                        "newlogon:", "securityid:s-1-5-21-1", "accountname:bob", "accountdomain:corp")
        Assert.Equal("bob", TransEvents.CercaUserLog("", logon4624))
        Assert.Equal("mario", TransEvents.CercaUserLog(Nothing, Testo("nuovoaccesso:", "idsicurezza:s-1-5-21-1", "nomeaccount:mario")))
        ' A user given by the caller is kept; SYSTEM and "-" send the search on to the next key.
        Assert.Equal("corp\anna", TransEvents.CercaUserLog("corp\anna", logon4624))
        Assert.Equal("carla", TransEvents.CercaUserLog("SYSTEM", Testo("accountname:-", "nomeutente:carla")))
        Assert.Equal("", TransEvents.CercaUserLog("", Testo("accountname:-")))
    End Sub

    <Fact>
    Public Sub StatusAndFailureReason_AreReadAndTranslatedInTheConfiguredLanguage()
        Dim log As String = Testo("status:0xc000006d", "secondarystatus:0xc000006a")
        Assert.Equal("Bad user name or authentication information", TransEvents.CercaStatus(log, "stato"))
        Assert.Equal("Wrong password", TransEvents.CercaStatus(log, "statosecondario"))
        ' Codes outside the lowercase list come back as captured; an unknown field gives "".
        Assert.Equal("0xC0000001", TransEvents.CercaStatus("status: 0xC0000001", "stato"))
        Assert.Equal("", TransEvents.CercaStatus(log, "Stato"))

        ' The failure reason labels keep their spaces.
        Dim reason As String = "Status: 0xc000006d" & vbCrLf & "Reason for failure: %%2313"
        Assert.Equal("%%2313", TransEvents.CercaMotivoErrore(reason))
        Assert.Equal("", TransEvents.CercaMotivoErrore(log))
        Assert.Equal("Unknown user name or bad password", TransEvents.TraduciErrore(TransEvents.CercaMotivoErrore(reason), "Logon"))
        Assert.Equal("Logon", TransEvents.TraduciErrore("2313", "Logon"))
    End Sub

    <Fact>
    Public Sub CercaNomeLog_NamesLogonsLogoffsAndFailures()
        Assert.Equal("Login: Remote", TransEvents.CercaNomeLog("", "Security", 0, "4624", 10))
        Assert.Equal("Logoff: Remote", TransEvents.CercaNomeLog("", "Security", 0, "4634", 10))
        Assert.Equal("True", TransEvents.CercaNomeLog("", "Security", 1, "4624", 10))
        Assert.Equal("False", TransEvents.CercaNomeLog("", "Security", 1, "4624", 3))
        Assert.Equal("Event F606", TransEvents.CercaNomeLog("", "Security", 0, "F606"))
        ' Nothing known: the log's own name, or the file name of a log read from a file.
        Assert.Equal("Security", TransEvents.CercaNomeLog("", "Security", 0, "1"))
        Assert.Equal("Log imported from file: old.evtx", TransEvents.CercaNomeLog("", "C:\logs\old.evtx", 0, "1"))

        ' 4625: the sub-status wins over the status, and the logon type is added.
        Dim fail As String = Testo("status:0xc000006d", "substatus:0xc000006a")
        Assert.Equal("Logon failed: wrong password (Network)", TransEvents.CercaNomeLog(fail, "Security", 0, "4625", 3))
        Assert.Equal("Logon failed: unknown user", TransEvents.CercaNomeLog(Testo("status:0xc000006d"), "Security", 0, "4625", 0))
        ' 4776: error code text, or "Login: Ticket" when the code is 0x0.
        Assert.Equal("Failed login: user locked out", TransEvents.CercaNomeLog(Testo("errorcode:0xc0000234"), "Security", 0, "4776"))
        Assert.Equal("Login: Ticket", TransEvents.CercaNomeLog(Testo("errorcode:0x0"), "Security", 0, "4776"))
        ' 4648: port 445 wins over explorer.exe; the program's own tools are not counted.
        Dim explicit As String = Testo("processname:c:\windows\explorer.exe", "port:445")
        Assert.Equal("Shared folder (SMB) access with explicit credentials", TransEvents.CercaNomeLog(explicit, "Security", 0, "4648"))
        Assert.Equal("True", TransEvents.CercaNomeLog(explicit, "Security", 1, "4648"))
        Assert.Equal("False", TransEvents.CercaNomeLog(Testo("processname:c:\blog\blogengine.exe"), "Security", 1, "4648"))
    End Sub

    <Fact>
    Public Sub SystemAccountsAndLogonType_AreRecognised()
        Assert.Equal("LocalSystem", TransEvents.CercaNomeAccountSistema("S-1-5-18"))
        Assert.Null(TransEvents.CercaNomeAccountSistema("S-1-5-21-1-1000"))
        Assert.Null(TransEvents.CercaNomeAccountSistema(" "))

        Assert.Equal(3, TransEvents.EstraiTipoDiAccesso("Logon Information:" & vbCrLf & vbTab & "Logon Type:" & vbTab & vbTab & "3"))
        Assert.Equal(10, TransEvents.EstraiTipoDiAccesso("Tipo di accesso:  10"))
        ' The labels need the original text: the normalised form is not recognised.
        Assert.Equal(0, TransEvents.EstraiTipoDiAccesso("logontype:3"))
    End Sub

    <Fact>
    Public Sub CercaEccezioni_DropsAndKeepsEventsByRule()
        ' Kerberos failures and computer accounts are dropped; 4625 keeps computer accounts.
        Assert.False(TransEvents.CercaEccezioni("4625", "bob", 0, "Logon", Testo("authenticationpackage:kerberos"), True))
        Assert.False(TransEvents.CercaEccezioni("4624", "pc01$", 0, "Logon", "", True))
        Assert.True(TransEvents.CercaEccezioni("4625", "pc01$", 0, "Logon", "", True))
        ' Account management is always kept, except 642 from the Application category.
        Assert.True(TransEvents.CercaEccezioni("4720", "bob", 0, "UserAccountManagement", "", False))
        Assert.False(TransEvents.CercaEccezioni("642", "bob", 0, "Application", "", True))
        ' 4776 is kept only with a real error code.
        Assert.True(TransEvents.CercaEccezioni("4776", "bob", 0, "CredentialValidation", Testo("errorcode:0xc000006a"), False))
        Assert.False(TransEvents.CercaEccezioni("4776", "bob", 0, "CredentialValidation", Testo("errorcode:0x0"), False))
        ' A missing category throws inside; the value reached before it is returned.
        Assert.False(TransEvents.CercaEccezioni("4720", "bob", 0, Nothing, "", False))
    End Sub
End Class
