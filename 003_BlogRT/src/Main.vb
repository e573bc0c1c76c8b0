' Collects remote-access events from the logs of several remote-control tools on this machine and
' turns them into XML event records. Each routine finds its source (one log file, a folder of
' logs, or one connection file per user profile), reads it line by line and passes the lines it
' keeps to ScriviXml, together with a temporary XML path under tmp named from the routine's prefix
' and the clock. When reading ends, that XML is moved to out, and the source file is copied under
' a timestamped name and then deleted, so the next run does not read it again. The shared
' cancellation token is checked after each line that parses; when it is set, reading stops,
' archiving is skipped and m_run is cleared, which an unexpected error also does. Errors go
' through ScriviTxt to the RegRemote log, with their prefix text localized by Traduci.
Imports System.IO
Imports Blog.Localizer.Traduzioni

Partial Public Class Main

    ''' <summary>
    ''' Shared run flag. Each routine here sets it to False when cancellation stops its read loop or
    ''' when an error reaches the routine's outer Catch; nothing in these routines sets it back to
    ''' True.
    ''' </summary>
    Private Shared m_run As Boolean

    ''' <summary>
    ''' Gestione SplashTop Client
    ''' </summary>
    Private Shared Sub PrendiSplashTopClient()
        ' Reads the single SplashTop client log whose path VerificaPathSplashTopClient returns for
        ' this machine. An empty path or a missing file ends the routine with nothing written or
        ' archived.
        Try
            Dim m_pathSplashTopRemote As String = VerificaPathSplashTopClient(System.Environment.MachineName)
            Dim m_cntSplash As Integer = 0
            Dim m_user As String = ""
            Dim m_pcStream As String = ""
            ' The time parts are not zero-padded, so at 9:05:07.042 the name is RT--ST95742.xml.
            ' Different times can produce the same name, and the server routine uses the same
            ' RT--ST prefix; the move at the end then replaces the older file in out.
            Dim NomeNewXml As String = "RT--ST" + Date.Now.Hour.ToString + Date.Now.Minute.ToString + Date.Now.Second.ToString + Date.Now.Millisecond.ToString + ".xml"
            Dim pathtmp As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
            Dim pathout As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
            If Not Directory.Exists(pathout) Then
                Directory.CreateDirectory(pathout)
            End If
            Dim tempxml = pathtmp & NomeNewXml

            If m_pathSplashTopRemote <> "" Then
                Dim percorsoLog As String = m_pathSplashTopRemote
                If File.Exists(m_pathSplashTopRemote) Then
                    ' ReadLine returns each raw line whatever the field type, so no field widths
                    ' are set. All splitting is done afterwards with GetStringa and
                    ' GetStringaLeft.
                    Using parser As New FileIO.TextFieldParser(percorsoLog)
                        parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.FixedWidth
                        Do Until parser.EndOfData

                            Try
                                Dim MyCurrentLine As String = parser.ReadLine()
                                ' pData is the timestamp text cut out of the line. The month, day
                                ' and time pieces below are all taken from it by position and
                                ' separator.
                                Dim pData As String = GetStringaLeft(GetStringa(MyCurrentLine, "[").TrimEnd, ">")
                                ' The year comes from the log file's last write time, not from the
                                ' line, so every line of one file gets the same year.
                                Dim yr As String = (IO.File.GetLastWriteTime(m_pathSplashTopRemote)).Year
                                Dim mm As String = GetStringa(pData, " ")
                                mm = ConvertiMese(mm)
                                ' The day comes from the first 7 characters of pData and the time
                                ' from its last 12 characters, split at the dot. This ties the
                                ' parsing to one fixed timestamp layout; the server routine uses
                                ' different offsets.
                                Dim ddd As String = Left(pData, 7).TrimEnd
                                ddd = GetStringaLeft(ddd, " ")
                                Dim hhmm As String = Microsoft.VisualBasic.Right(pData, 12)
                                hhmm = GetStringa(hhmm, ".")
                                ' Only lines that match a marker are converted with CType. A line
                                ' whose text is not a valid date is logged and skipped, as a
                                ' malformed line is.
                                Dim pDataPrec As String = yr & "-" & mm & "-" & ddd & " " & hhmm

                                ' NewLine is the message text. It is searched for the markers
                                ' below and stored as the event text.
                                Dim NewLine As String = GetStringaLeft(MyCurrentLine, ">").TrimStart
                                Dim bWrite As Boolean = False
                                Dim Action As Byte = 0

                                ' The checks run in order and each match overwrites Action. A line
                                ' holding both a connect marker and a close marker is therefore
                                ' recorded with Action 2.
                                If InStr(NewLine, "starting auth") > 0 Then
                                    bWrite = True
                                    Action = 1
                                End If
                                If InStr(NewLine, "Session connected") > 0 Then
                                    bWrite = True
                                    Action = 1
                                End If
                                If InStr(NewLine, "can connect") > 0 Then
                                    bWrite = True
                                    Action = 1
                                End If
                                If InStr(NewLine, "Session UI closed") > 0 Then
                                    bWrite = True
                                    Action = 2
                                End If
                                If InStr(NewLine, "CLIENT_DISCONNECT_CLOSE") > 0 Then
                                    bWrite = True
                                    Action = 2
                                End If

                                ' Taken from the clock when the line is processed, not from the
                                ' log, and passed to ScriviXml alongside the parsed date.
                                Dim millisecondi As String = Date.Now.Millisecond.ToString
                                If bWrite = True Then
                                    If Action = 0 Then
                                        ' No marker in this routine assigns m_user or m_pcStream,
                                        ' so they are passed as empty strings. The record code is
                                        ' ST followed by the Action value.
                                        ScriviXml("ST0", "SplashTop", "8", m_pcStream, m_PC, m_user, CType(pDataPrec, Date), NewLine, "Login: SplashTop Client", 1, 0, "", m_user, millisecondi, "", -1, tempxml)
                                    Else
                                        If Action = 1 Then
                                            ScriviXml("ST1", "SplashTop", "8", m_pcStream, m_PC, m_user, CType(pDataPrec, Date), NewLine, "Login: SplashTop Client", 1, 0, "", m_user, millisecondi, "", -1, tempxml)
                                        Else
                                            If Action = 2 Then
                                                ScriviXml("ST2", "SplashTop", "8", m_pcStream, m_PC, m_user, CType(pDataPrec, Date), NewLine, "Logoff: SplashTop Client", 1, 0, "", m_user, millisecondi, "", -1, tempxml)
                                            End If
                                        End If
                                    End If
                                End If
                                m_cntSplash = m_cntSplash + 1
                                ' Cancelling leaves the read loop. Events already written are
                                ' still moved to out, and the log is kept (not archived below), so
                                ' its unread entries are read on the next run.
                                If cts.Token.IsCancellationRequested Then
                                    ScriviTxt("IsCancellationRequested", "RegRemote")
                                    m_run = False
                                    Exit Do
                                End If
                            Catch ex As Exception When TypeOf ex Is FileIO.MalformedLineException OrElse TypeOf ex Is InvalidCastException
                                ScriviTxt("ERR| SplashTop: " & ex.Message, "RegRemote")
                            End Try
                        Loop
                        parser.Close()
                        ' Nothing is moved if no XML exists in tmp. If a file of the same name is
                        ' already in out, it is replaced by copying with overwrite and then
                        ' deleting the tmp file, because the two-argument File.Move does not
                        ' replace an existing destination.
                        If File.Exists(tempxml) Then
                            If Not File.Exists(pathout & NomeNewXml) Then
                                File.Move(tempxml, pathout & NomeNewXml)
                            Else
                                File.Copy(tempxml, pathout & NomeNewXml, True)
                                File.Delete(tempxml)
                            End If
                        End If
                    End Using

                    ' Runs after the Using block, so the parser no longer holds the log open when
                    ' it is copied and deleted.
                    Try
                        If cts.Token.IsCancellationRequested Then Exit Try
                        ' The parts are concatenated without padding, so day 1 of month 12 and day
                        ' 11 of month 2 both start with 112. Because this Copy passes True, a copy
                        ' with the same name is overwritten.
                        Dim datefile As String = Date.Now.Day & Date.Now.Month & Date.Now.Year & Date.Now.Hour & Date.Now.Minute & Date.Now.Second
                        ' The archive folder is derived from the log path: the last 10 characters
                        ' of the GetStringa result are dropped and Archivio\ is appended.
                        Dim dirarchivio As String = GetStringa(m_pathSplashTopRemote, ".")
                        dirarchivio = Left(dirarchivio, dirarchivio.Length - 10) & "Archivio\"
                        If Not Directory.Exists(dirarchivio) Then
                            Directory.CreateDirectory(dirarchivio)
                        End If
                        ' The copy is named nomefile, then an underscore, then datefile, with no
                        ' extension added.
                        Dim nomefile As String = GetStringaLeft(percorsoLog, "\")
                        File.Copy(percorsoLog, dirarchivio & "\" & nomefile & "_" & datefile, True)
                        ' The log is deleted only after its copy is found in the archive. A failed
                        ' copy leaves the log in place, and on the next run it is read again from
                        ' its first line.
                        If File.Exists(dirarchivio & "\" & nomefile & "_" & datefile) Then
                            File.Delete(percorsoLog)
                        End If
                    Catch ex As Exception
                        ScriviTxt("ERR| " & Traduci("tasktv.scrivilogex.errore", m_LinguaAttiva) & ex.Message, "RegRemote")
                    End Try
                End If
            End If
        Catch ex As Exception
            ' Errors from the path lookup, folder creation, opening the log or the XML move end
            ' here. They are logged and m_run is cleared, and the log is neither archived nor
            ' deleted.
            ScriviTxt("ERR| " & Traduci("tasktv.scrivilogex.errore", m_LinguaAttiva) & ex.Message, "RegRemote")
            m_run = False
        End Try
    End Sub

    ''' <summary>
    ''' Gestione SplashTop Stream
    ''' </summary>
    Private Shared Sub PrendiSplashTopServer()
        ' Same flow as the client routine, applied to the log from VerificaPathSplashTopServer. It
        ' uses other timestamp offsets and marker texts, and two of its markers capture a user
        ' name and a connecting PC.
        Try
            Dim m_pathSplashTopRemote As String = VerificaPathSplashTopServer(System.Environment.MachineName)
            Dim m_cntSplash As Integer = 0
            Dim m_user As String = ""
            Dim m_pcStream As String = ""
            Dim NomeNewXml As String = "RT--ST" + Date.Now.Hour.ToString + Date.Now.Minute.ToString + Date.Now.Second.ToString + Date.Now.Millisecond.ToString + ".xml"
            Dim pathtmp As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
            Dim pathout As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
            If Not Directory.Exists(pathout) Then
                Directory.CreateDirectory(pathout)
            End If
            Dim tempxml = pathtmp & NomeNewXml

            If m_pathSplashTopRemote <> "" Then
                Dim percorsoLog As String = m_pathSplashTopRemote
                If File.Exists(m_pathSplashTopRemote) Then
                    Using parser As New FileIO.TextFieldParser(percorsoLog)
                        parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.FixedWidth
                        Do Until parser.EndOfData

                            Try
                                Dim MyCurrentLine As String = parser.ReadLine()
                                Dim pData As String = GetStringaLeft(GetStringa(MyCurrentLine, "[").TrimEnd, ">")
                                Dim yr As String = (IO.File.GetLastWriteTime(m_pathSplashTopRemote)).Year
                                Dim mm As String = GetStringa(pData, " ")
                                mm = ConvertiMese(mm)
                                ' Here the day comes from the last 11 characters of pData and the
                                ' time is its last 8 characters, used as they are. The client
                                ' routine instead splits its time at a dot.
                                Dim ddd As String = Microsoft.VisualBasic.Right(pData, 11)
                                ddd = GetStringa(ddd, " ")
                                Dim hhmm As String = Microsoft.VisualBasic.Right(pData, 8)
                                Dim pDataPrec As String = yr & "-" & mm & "-" & ddd & " " & hhmm

                                Dim NewLine As String = GetStringaLeft(MyCurrentLine, ">").TrimStart
                                Dim bWrite As Boolean = False
                                Dim Action As Byte = 0

                                ' m_user and m_pcStream are declared outside the loop. A value
                                ' captured here stays on every later event of this file until
                                ' another such line replaces it; events before the first such line
                                ' carry empty strings.
                                If InStr(NewLine, "disp name") > 0 Then
                                    m_user = GetStringaLeft(NewLine, " ").TrimStart
                                    bWrite = True
                                    Action = 1
                                End If

                                If InStr(NewLine, "client connect") > 0 Then
                                    ' Left drops the last 4 characters of the message before
                                    ' GetStringaLeft cuts the PC name from it. The marker alone is
                                    ' 14 characters long, so the length is never below 4 here.
                                    m_pcStream = Left(NewLine, NewLine.Length - 4)
                                    m_pcStream = GetStringaLeft(m_pcStream, " ")
                                    bWrite = True
                                    Action = 1
                                End If
                                If InStr(NewLine, "can connect") > 0 Then
                                    bWrite = True
                                    Action = 1
                                End If
                                ' The stop markers come after the connect checks, so they win when
                                ' a line matches both. A name-capturing line still updates m_user
                                ' or m_pcStream even if a later check changes Action.
                                If InStr(NewLine, "Stop Begin") > 0 Then
                                    bWrite = True
                                    Action = 2
                                End If
                                If InStr(NewLine, "ManagerStart Out") > 0 Then
                                    bWrite = True
                                    Action = 2
                                End If

                                Dim millisecondi As String = Date.Now.Millisecond.ToString
                                If bWrite = True Then
                                    If Action = 0 Then
                                        ScriviXml("ST0", "SplashTop", "8", m_pcStream, m_PC, m_user, CType(pDataPrec, Date), NewLine, "Login: SplashTop", 1, 0, "", m_user, millisecondi, "", -1, tempxml)
                                    Else
                                        If Action = 1 Then
                                            ScriviXml("ST1", "SplashTop", "8", m_pcStream, m_PC, m_user, CType(pDataPrec, Date), NewLine, "Login: SplashTop", 1, 0, "", m_user, millisecondi, "", -1, tempxml)
                                        Else
                                            If Action = 2 Then
                                                ScriviXml("ST2", "SplashTop", "8", m_pcStream, m_PC, m_user, CType(pDataPrec, Date), NewLine, "Logoff: SplashTop", 1, 0, "", m_user, millisecondi, "", -1, tempxml)
                                            End If
                                        End If
                                    End If
                                End If
                                m_cntSplash = m_cntSplash + 1
                                ' The check follows ScriviXml, so the line read when cancellation
                                ' is noticed has already been written.
                                If cts.Token.IsCancellationRequested Then
                                    ScriviTxt("WARN| IsCancellationRequested", "RegRemote")
                                    m_run = False
                                    Exit Do
                                End If
                            Catch ex As Exception When TypeOf ex Is FileIO.MalformedLineException OrElse TypeOf ex Is InvalidCastException
                                ScriviTxt("ERR| SplashTop: " & ex.Message, "RegRemote")
                            End Try
                        Loop
                        parser.Close()
                        If File.Exists(tempxml) Then
                            If Not File.Exists(pathout & NomeNewXml) Then
                                File.Move(tempxml, pathout & NomeNewXml)
                            Else
                                File.Copy(tempxml, pathout & NomeNewXml, True)
                                File.Delete(tempxml)
                            End If
                        End If
                    End Using

                    Try
                        If cts.Token.IsCancellationRequested Then Exit Try
                        Dim datefile As String = Date.Now.Day & Date.Now.Month & Date.Now.Year & Date.Now.Hour & Date.Now.Minute & Date.Now.Second
                        Dim dirarchivio As String = GetStringa(m_pathSplashTopRemote, ".")
                        ' Same archive scheme as the client routine, except that only 5 characters
                        ' are dropped before Archivio\ is appended.
                        dirarchivio = Left(dirarchivio, dirarchivio.Length - 5) & "Archivio\"
                        If Not Directory.Exists(dirarchivio) Then
                            Directory.CreateDirectory(dirarchivio)
                        End If
                        Dim nomefile As String = GetStringaLeft(percorsoLog, "\")
                        File.Copy(percorsoLog, dirarchivio & "\" & nomefile & "_" & datefile, True)
                        If File.Exists(dirarchivio & "\" & nomefile & "_" & datefile) Then
                            File.Delete(percorsoLog)
                        End If
                    Catch ex As Exception
                        ScriviTxt("ERR| " & Traduci("tasktv.scrivilogex.errore", m_LinguaAttiva) & ex.Message, "RegRemote")
                    End Try
                End If
            End If
        Catch ex As Exception
            m_run = False
            ScriviTxt("ERR| " & Traduci("tasktv.scrivilogex.errore", m_LinguaAttiva) & ex.Message, "RegRemote")
        End Try
    End Sub


    ''' <summary>
    ''' Gestione Iperius
    ''' </summary>
    Private Shared Sub PrendiIperius()
        ' The name and paths are computed before the Try so that the Finally below can still move
        ' the XML to out when an error ends the routine early.
        Dim NomeNewXml As String = "RT--I" + Date.Now.Hour.ToString + Date.Now.Minute.ToString + Date.Now.Second.ToString + Date.Now.Millisecond.ToString + ".xml"
        Dim pathtmp As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
        Dim pathout As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
        Dim tempxml = pathtmp & NomeNewXml
        Try
            ' This path is a folder, and every file directly inside it is read. Directory.GetFiles
            ' does not descend into subfolders, so copies placed in the Archivio subfolder are not
            ' read again.
            Dim m_pathIperiusRemote As String = VerificaPathIperius(System.Environment.MachineName)
            Dim m_cntIp As Integer = 0
            Dim m_user As String = ""
            If Not Directory.Exists(pathout) Then
                Directory.CreateDirectory(pathout)
            End If

            If m_pathIperiusRemote <> "" Then
                If Directory.Exists(m_pathIperiusRemote) Then
                    Dim files As String() = System.IO.Directory.GetFiles(m_pathIperiusRemote)
                    For Each s As String In files
                        Dim myi As New IO.FileInfo(s)
                        Using fIp As New FileIO.TextFieldParser(s)
                            fIp.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.FixedWidth
                            Do Until fIp.EndOfData
                                Try
                                    Dim FileLines As String = fIp.ReadLine
                                    ' The date is whatever GetStringa returns for ';', converted
                                    ' straight to Date. Unlike SplashTop, no year or month is
                                    ' rebuilt.
                                    Dim pDataPrec As String = GetStringa(FileLines, ";")
                                    Dim NewLine As String = GetStringaLeft(FileLines, "]").TrimStart
                                    Dim millisecondi As String = Date.Now.Millisecond.ToString
                                    Dim bWrite As Boolean = False
                                    Dim Action As Byte = 0
                                    ' Later matches overwrite Action. 'Username:' and 'Process'
                                    ' only set bWrite and leave Action at 0 (record I0), while
                                    ' 'logged in', 'logged out' and 'Remote user' set 1, 2 and 3.
                                    ' A line holding both 'Username:' and 'logged in' is written
                                    ' as I1 with the user just captured.
                                    If InStr(NewLine, "Username:") > 0 Then
                                        ' m_user keeps its value across lines and across files
                                        ' within one run. It therefore tags every later event
                                        ' until the next Username: line.
                                        m_user = GetStringaLeft(NewLine, ":").TrimStart
                                        bWrite = True
                                    End If
                                    If InStr(NewLine, "Process") > 0 Then
                                        bWrite = True
                                    End If
                                    If InStr(NewLine, "logged in") > 0 Then
                                        bWrite = True
                                        Action = 1
                                    End If
                                    If InStr(NewLine, "logged out") > 0 Then
                                        bWrite = True
                                        Action = 2
                                    End If
                                    If InStr(NewLine, "Remote user") > 0 Then
                                        bWrite = True
                                        Action = 3
                                    End If
                                    If bWrite Then
                                        If Action = 0 Then
                                            ScriviXml("I0", "IperiusRemote", "8", m_PC, m_PC, m_user, CType(pDataPrec, Date), NewLine, "Process: Iperius", 1, 0, "", m_user, millisecondi, "", -1, tempxml)
                                        Else
                                            If Action = 1 Then
                                                ScriviXml("I1", "IperiusRemote", "8", m_PC, m_PC, m_user, CType(pDataPrec, Date), NewLine, "Login: Iperius", 1, 0, "", m_user, millisecondi, "", -1, tempxml)
                                            Else
                                                If Action = 2 Then
                                                    ScriviXml("I2", "IperiusRemote", "8", m_PC, m_PC, m_user, CType(pDataPrec, Date), NewLine, "Logoff: Iperius", 1, 0, "", m_user, millisecondi, "", -1, tempxml)
                                                Else
                                                    If Action = 3 Then
                                                        ScriviXml("I3", "IperiusRemote", "8", m_PC, m_PC, m_user, CType(pDataPrec, Date), NewLine, "Remote: Iperius", 1, 0, "", m_user, millisecondi, "", -1, tempxml)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                    m_cntIp = m_cntIp + 1
                                    ' Exit Do leaves only the current file's loop, and archiving
                                    ' of that file is then skipped. The For Each still goes on to
                                    ' the next file, whose first line is read and may be written
                                    ' before this check stops it again.
                                    If cts.Token.IsCancellationRequested Then
                                        ScriviTxt("WARN| IsCancellationRequested", "RegRemote")
                                        m_run = False
                                        Exit Do
                                    End If
                                Catch ex As Exception When TypeOf ex Is FileIO.MalformedLineException OrElse TypeOf ex Is InvalidCastException
                                    ScriviTxt("ERR| Iperius: " & ex.Message, "RegRemote")
                                End Try
                            Loop
                        End Using

                        Try
                            If cts.Token.IsCancellationRequested Then Exit Try
                            Dim datefile As String = Date.Now.Day & Date.Now.Month & Date.Now.Year & Date.Now.Hour & Date.Now.Minute & Date.Now.Second
                            ' The archive is a fixed Archivio subfolder of the Iperius folder
                            ' itself.
                            Dim dirarchivio As String = m_pathIperiusRemote & "\Archivio\"
                            If Not Directory.Exists(dirarchivio) Then
                                Directory.CreateDirectory(dirarchivio)
                            End If
                            Dim nomefile As String = GetStringaLeft(s, "\")
                            ' This Copy has no overwrite flag. If the archive name already exists
                            ' it throws, the error is logged below, and the source file is kept
                            ' and read again in full on the next run.
                            File.Copy(s, dirarchivio & "\" & nomefile & "_" & datefile)
                            If File.Exists(dirarchivio & "\" & nomefile & "_" & datefile) Then
                                File.Delete(s)
                            End If
                        Catch ex As Exception
                            ScriviTxt("ERR| " & Traduci("tasktv.scrivilogex.errore", m_LinguaAttiva) & ex.Message, "RegRemote")
                        End Try

                    Next
                End If
            End If
        Catch ex As Exception
            m_run = False
            ScriviTxt("ERR| " & Traduci("tasktv.scrivilogex.errore", m_LinguaAttiva) & ex.Message, "RegRemote")
        Finally
            ' Runs on success, cancellation and error alike, so events already written reach out
            ' even after the outer Catch ran. An exception thrown here is not caught inside this
            ' routine.
            If File.Exists(tempxml) Then
                If Not File.Exists(pathout & NomeNewXml) Then
                    File.Move(tempxml, pathout & NomeNewXml)
                Else
                    File.Copy(tempxml, pathout & NomeNewXml, True)
                    File.Delete(tempxml)
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads TeamViewer's Connections.txt from each profile folder under PathUtenti. Every line
    ''' that parses and converts is written as a TV event, with no marker filter.
    ''' </summary>
    Private Shared Sub PrendiTeamViewerServer()
        Dim nomePc As String = System.Environment.MachineName
        Dim NomeNewXml As String = "RT--TS" + Date.Now.Hour.ToString + Date.Now.Minute.ToString + Date.Now.Second.ToString + Date.Now.Millisecond.ToString + ".xml"
        Dim pathtmp As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
        Dim pathout As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
        Dim tempxml = pathtmp & NomeNewXml
        Try
            Dim pathUsers As String = PathUtenti
            If Not Directory.Exists(pathout) Then
                Directory.CreateDirectory(pathout)
            End If

            If Directory.Exists(pathUsers) Then
                Dim users As String() = Directory.GetDirectories(pathUsers)
                For Each mu As String In users
                    ' A fixed relative path is appended to each profile folder; folders without
                    ' that file are skipped.
                    Dim pathfile As String = mu & "\appdata\roaming\teamviewer\Connections.txt"
                    If File.Exists(pathfile) Then
                        Using parser As New FileIO.TextFieldParser(pathfile)
                            parser.TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.FixedWidth
                            ' Six columns of 32 characters each, so a line is split at offsets 0,
                            ' 32, 64, 96, 128 and 160. TextFieldParser trims field whitespace by
                            ' default, so a blank column becomes an empty string.
                            parser.SetFieldWidths(32, 32, 32, 32, 32, 32)

                            Do Until parser.EndOfData
                                Try
                                    Dim MyCurrentLine As String() = parser.ReadFields()
                                    ' Column use: 0 is pc, 1 and 2 are the start and end text, 3
                                    ' is the user, 4 is utenteRemoto and 5 is the value held in
                                    ' password.
                                    Dim pc As String = MyCurrentLine(0)
                                    Dim user As String = MyCurrentLine(3)
                                    Dim flag As Byte = 1
                                    Dim utenteRemoto As String = MyCurrentLine(4)
                                    Dim pDataIn As String = MyCurrentLine(1)
                                    Dim pDataOut As String = MyCurrentLine(2)
                                    Dim password As String = MyCurrentLine(5)
                                    ' testo joins localized labels with the raw column values.
                                    ' Only the start column is converted to Date; the end column
                                    ' stays as text inside testo.
                                    Dim testo As String = Traduci("tasktv.teamviewer.server", m_LinguaAttiva) & pc & Traduci("tasktv.teamviewer.utente", m_LinguaAttiva) & user & Traduci("tasktv.dalle", m_LinguaAttiva) & pDataIn & Traduci("tasktv.alle", m_LinguaAttiva) & pDataOut & " " & Traduci("tasktv.sessioneunivoca", m_LinguaAttiva) & " " & password
                                    ' flag is passed to ScriviXml as 0 when the user column is
                                    ' blank and 1 otherwise.
                                    If user = "" Then
                                        flag = 0
                                    End If
                                    Dim millisecondi As String = Date.Now.Millisecond.ToString
                                    ' A start value that does not convert to Date is logged and
                                    ' the line skipped, as a malformed line is.
                                    ScriviXml("TV", utenteRemoto, "8", pc, m_PC, user, CType(pDataIn, Date), testo, "Login: TeamViewer Remote", 1, flag, user, password, millisecondi, "", -1, tempxml)
                                    If cts.Token.IsCancellationRequested Then
                                        ScriviTxt("WARN| IsCancellationRequested", "RegRemote")
                                        m_run = False
                                        Exit Do
                                    End If
                                Catch ex As Exception When TypeOf ex Is FileIO.MalformedLineException OrElse TypeOf ex Is InvalidCastException
                                    ScriviTxt("ERR| TeamViewer Remote: " & ex.Message, "RegRemote")
                                End Try
                            Loop
                            ' Closed here because the copy and delete below run inside the Using
                            ' block, where the parser would otherwise still hold the file open.
                            parser.Close()
                            Try
                                If cts.Token.IsCancellationRequested Then Exit Try
                                Dim datefile As String = Date.Now.Day & Date.Now.Month & Date.Now.Year & Date.Now.Hour & Date.Now.Minute & Date.Now.Second
                                ' The copy is placed beside the original, named Connections.txt
                                ' followed by an underscore and the unpadded timestamp, with no
                                ' overwrite. If that name already exists, Copy throws, the error
                                ' is logged, and the original stays to be read in full on the next
                                ' run.
                                File.Copy(pathfile, pathfile & "_" & datefile)
                                If File.Exists(pathfile & "_" & datefile) Then
                                    File.Delete(pathfile)
                                End If
                            Catch ex As Exception
                                ScriviTxt("ERR| " & Traduci("Err TeamViewer Remote", m_LinguaAttiva) & ex.Message, "RegRemote")
                            End Try
                        End Using


                    End If
                Next
            End If
        Catch ex As Exception
            ' An error outside the per-line filter, such as failing to open one profile's file,
            ' also ends the loop over all remaining profiles.
            m_run = False
            ScriviTxt("ERR| " & Traduci("tasktv.scrivilogex.errore", m_LinguaAttiva) & ex.Message, "RegRemote")
        Finally
            If File.Exists(tempxml) Then
                If Not File.Exists(pathout & NomeNewXml) Then
                    File.Move(tempxml, pathout & NomeNewXml)
                Else
                    File.Copy(tempxml, pathout & NomeNewXml, True)
                    File.Delete(tempxml)
                End If
            End If
        End Try
    End Sub

End Class
