' Appends records to XML files, one LogItem element per call, for tracked events, logon-style
' events, print events, installed programs and updates. Each writer follows the same steps. It
' creates the file with IniziaXml when it is missing, loads the whole document, and builds a
' LogItem whose child elements hold values passed through CryXml.EncryptData. It then appends that
' item under the root and rewrites the file. VaieCripta and VaieCriptaPrt retry when the file is
' busy, while the other writers log a failure through ScriviTxt and return. CaricaProgrammi feeds
' a machine's program list to ScriviProgrammaXml, building the file in a tmp folder and then
' moving it to an out folder.
Imports Blog.Localizer

Partial Public Class Main
    ''' <summary>
    ''' Shared machine name read by CaricaProgrammi for the output file name and for its error
    ''' message. It must be set before CaricaProgrammi runs, because TrimEnd on Nothing throws; the
    ''' Catch there then logs the error and no file is written.
    ''' </summary>
    Private Shared MacchinaSelezionata As String

    ''' <summary>
    ''' Appends one tracked-event record with 25 child elements. Month, Year, Week and Day come from
    ''' their own arguments and are not derived from xData, so the caller must keep them consistent
    ''' with the date. Any failure, such as a missing folder or an unreadable file, is logged once
    ''' under RegInfo and the record is lost, because this writer has no retry loop.
    ''' </summary>
    Private Shared Sub CriptaTrack(ByVal id As String, ByVal cat As String, ByVal pc As String, ByVal OrigineUtente As String, ByVal OrigineDominio As String, ByVal OrigineAccount As String, ByVal OrigineID As String, ByVal ProcessoId As String, ByVal ProcessoNome As String, ByVal ProcessoEseguibile As String, ByVal CreazioneId As String, ByVal CreazioneNome As String, ByVal TargetUtente As String, ByVal TargetDominio As String, ByVal xTargetAccount As String, ByVal xTargetID As String, ByVal etoken As String, ByVal xData As Date, ByVal mess As String, ByVal NomeLog As String, ByVal CLine As String, xMese As Integer, xAnno As Integer, xWeek As Integer, xGiorno As Integer, filename As String)
        'ora crea file xml
        Try
            ' The skeleton is written only for a missing file, because IniziaXml overwrites
            ' whatever is at that path.
            If System.IO.File.Exists(filename) = False Then
                IniziaXml(filename)
            End If

            Dim xmldoc As New Xml.XmlDocument
            xmldoc.Load(filename)

            ' New elements take the root's namespace so that the writer emits no xmlns="" on them
            ' when a file's root has a default namespace. For a file made by IniziaXml this value
            ' is empty, because that root declares only prefixed namespaces.
            Dim XMLNameSpace As String = xmldoc.DocumentElement.NamespaceURI

            Dim newnode As Xml.XmlElement = xmldoc.CreateElement("LogItem", XMLNameSpace)
            Dim nIDEvent As Xml.XmlElement = xmldoc.CreateElement("IDEvent", XMLNameSpace)
            Dim nCategory As Xml.XmlElement = xmldoc.CreateElement("Category", XMLNameSpace)
            Dim Host As Xml.XmlElement = xmldoc.CreateElement("Host", XMLNameSpace)
            Dim xOriginalUser As Xml.XmlElement = xmldoc.CreateElement("OriginalUser", XMLNameSpace)
            Dim xOriginalDomain As Xml.XmlElement = xmldoc.CreateElement("OriginalDomain", XMLNameSpace)
            Dim xOriginalAccount As Xml.XmlElement = xmldoc.CreateElement("OriginalAccount", XMLNameSpace)
            Dim xOriginalID As Xml.XmlElement = xmldoc.CreateElement("OriginalID", XMLNameSpace)
            Dim xTargetUser As Xml.XmlElement = xmldoc.CreateElement("TargetUser", XMLNameSpace)
            Dim xTargetDomain As Xml.XmlElement = xmldoc.CreateElement("TargetDomain", XMLNameSpace)
            Dim nTargetAccount As Xml.XmlElement = xmldoc.CreateElement("TargetAccount", XMLNameSpace)
            Dim nTargetID As Xml.XmlElement = xmldoc.CreateElement("TargetID", XMLNameSpace)
            Dim xProcId As Xml.XmlElement = xmldoc.CreateElement("ProcessID", XMLNameSpace)
            Dim xProcName As Xml.XmlElement = xmldoc.CreateElement("ProcessName", XMLNameSpace)
            Dim xProcExe As Xml.XmlElement = xmldoc.CreateElement("ProcessExe", XMLNameSpace)
            Dim xCreaId As Xml.XmlElement = xmldoc.CreateElement("CreatorID", XMLNameSpace)
            Dim xCreaName As Xml.XmlElement = xmldoc.CreateElement("CreatorName", XMLNameSpace)

            Dim token As Xml.XmlElement = xmldoc.CreateElement("Token", XMLNameSpace)
            Dim Message As Xml.XmlElement = xmldoc.CreateElement("Message", XMLNameSpace)
            Dim Name As Xml.XmlElement = xmldoc.CreateElement("Name", XMLNameSpace)
            Dim CommandLine As Xml.XmlElement = xmldoc.CreateElement("CommandLine", XMLNameSpace)

            Dim qdt As String
            ' The date becomes sortable text, and every colon then becomes a period, so a time of
            ' 14:05:09 is stored as 14.05.09. The "yyyy-MM-dd" part keeps its hyphens.
            qdt = Format(xData, "yyyy-MM-dd HH:mm:ss")
            qdt = qdt.Replace(":", ".")
            Dim Data As Xml.XmlElement = xmldoc.CreateElement("Date", XMLNameSpace)
            Dim cMonth As Xml.XmlElement = xmldoc.CreateElement("Month", XMLNameSpace)
            Dim cYear As Xml.XmlElement = xmldoc.CreateElement("Year", XMLNameSpace)
            Dim cWeek As Xml.XmlElement = xmldoc.CreateElement("Week", XMLNameSpace)
            Dim cDay As Xml.XmlElement = xmldoc.CreateElement("Day", XMLNameSpace)

            ' Each element's text is the result of EncryptData, not the raw value. Numbers are
            ' turned into strings with ToString before the call, so code reading this file gets
            ' strings back.
            nIDEvent.InnerText = CryXml.EncryptData(id)
            nCategory.InnerText = CryXml.EncryptData(cat)
            Host.InnerText = CryXml.EncryptData(pc)
            xOriginalUser.InnerText = CryXml.EncryptData(OrigineUtente)
            xOriginalDomain.InnerText = CryXml.EncryptData(OrigineDominio)
            xOriginalAccount.InnerText = CryXml.EncryptData(OrigineAccount)
            xOriginalID.InnerText = CryXml.EncryptData(OrigineID)
            xTargetUser.InnerText = CryXml.EncryptData(TargetUtente)
            xTargetDomain.InnerText = CryXml.EncryptData(TargetDominio)
            nTargetAccount.InnerText = CryXml.EncryptData(xTargetAccount)
            nTargetID.InnerText = CryXml.EncryptData(xTargetID)
            xProcId.InnerText = CryXml.EncryptData(ProcessoId)
            xProcName.InnerText = CryXml.EncryptData(ProcessoNome)
            xProcExe.InnerText = CryXml.EncryptData(ProcessoEseguibile)
            xCreaId.InnerText = CryXml.EncryptData(CreazioneId)
            xCreaName.InnerText = CryXml.EncryptData(CreazioneNome)

            token.InnerText = CryXml.EncryptData(etoken)
            Message.InnerText = CryXml.EncryptData(mess)
            Name.InnerText = CryXml.EncryptData(NomeLog)
            CommandLine.InnerText = CryXml.EncryptData(CLine)
            Data.InnerText = CryXml.EncryptData(qdt)
            cMonth.InnerText = CryXml.EncryptData(xMese.ToString)
            cYear.InnerText = CryXml.EncryptData(xAnno.ToString)
            cWeek.InnerText = CryXml.EncryptData(xWeek.ToString)
            cDay.InnerText = CryXml.EncryptData(xGiorno.ToString)

            ' The append order here is the order of the children in the file. Adding a new field
            ' at the end leaves the positions of the existing children unchanged.
            newnode.AppendChild(nIDEvent)
            newnode.AppendChild(nCategory)
            newnode.AppendChild(Host)
            newnode.AppendChild(xOriginalUser)
            newnode.AppendChild(xOriginalDomain)
            newnode.AppendChild(xOriginalAccount)
            newnode.AppendChild(xOriginalID)
            newnode.AppendChild(xTargetUser)
            newnode.AppendChild(xTargetDomain)
            newnode.AppendChild(nTargetAccount)
            newnode.AppendChild(nTargetID)
            newnode.AppendChild(xProcId)
            newnode.AppendChild(xProcName)
            newnode.AppendChild(xProcExe)
            newnode.AppendChild(xCreaId)
            newnode.AppendChild(xCreaName)
            newnode.AppendChild(token)
            newnode.AppendChild(Message)
            newnode.AppendChild(Name)
            newnode.AppendChild(CommandLine)
            newnode.AppendChild(Data)
            newnode.AppendChild(cMonth)
            newnode.AppendChild(cYear)
            newnode.AppendChild(cWeek)
            newnode.AppendChild(cDay)

            ' The new item goes after every existing item under the root, so the file keeps items
            ' in the order of the calls.
            xmldoc.DocumentElement.AppendChild(newnode)

            ' Save rewrites the whole file with the loaded items plus the new one, so the cost of
            ' each call grows with the file. The other writers here write through an XmlTextWriter
            ' in UTF-16 instead.
            xmldoc.Save(filename)
        Catch ex As Exception
            ScriviTxt("ERR| CriptaTrack (TaskMachine): " & ex.Message, "RegInfo")
        End Try

    End Sub

    ''' <summary>
    ''' Appends one event record with login and admin flags, access id, record id, correlation id
    ''' and logon type. Unlike CriptaTrack, xData arrives as a string and is stored as given, with
    ''' no reformatting. The Do loop retries only on an IOException. Any other error is logged under
    ''' RegInfo and the record is dropped.
    ''' </summary>
    Private Shared Sub VaieCripta(xID As String, xCat As String, xTipo As String, xOrigine As String, xPC As String, xUtente As String, xData As String, xMsg As String, xNome As String, xlogin As String, xadmin As String, xnomeadmin As String, xidaccesso As String, xMese As Integer, xAnno As Integer, xWeek As Integer, xGiorno As Integer, xRecord As String, xCid As String, xTypeLogon As Integer, filename As String)
        Dim retryCount As Integer = 3 ' Numero di tentativi possibili in caso di errore
        Dim delay As Integer = 1000 ' Tempo di attesa tra un tentativo e l'altro in millisecondi
        ' Counts only the IOExceptions that were retried. Both the When filter and the Loop While
        ' test read it.
        Dim currentRetry As Integer = 0
        Do
            Try
                ' Each pass starts from here, so a retry reloads the file from disk and rebuilds
                ' the node from scratch. It therefore sees any item another call added in the
                ' meantime.
                If System.IO.File.Exists(filename) = False Then
                    IniziaXml(filename)
                End If

                Dim xmldoc As New Xml.XmlDocument
                xmldoc.Load(filename)
                Dim xmlnode As Xml.XmlNode
                Dim XMLNameSpace As String = xmldoc.DocumentElement.NamespaceURI
                xmlnode = xmldoc.CreateElement("LogItem")

                Dim newnode As Xml.XmlElement = xmldoc.CreateElement("LogItem", XMLNameSpace)
                Dim nIDEvent As Xml.XmlElement = xmldoc.CreateElement("IDEvent", XMLNameSpace)
                Dim nCategory As Xml.XmlElement = xmldoc.CreateElement("Category", XMLNameSpace)
                Dim nType As Xml.XmlElement = xmldoc.CreateElement("Type", XMLNameSpace)
                Dim Source As Xml.XmlElement = xmldoc.CreateElement("Source", XMLNameSpace)
                Dim Host As Xml.XmlElement = xmldoc.CreateElement("Host", XMLNameSpace)
                Dim User As Xml.XmlElement = xmldoc.CreateElement("User", XMLNameSpace)
                Dim Message As Xml.XmlElement = xmldoc.CreateElement("Message", XMLNameSpace)
                Dim Name As Xml.XmlElement = xmldoc.CreateElement("Name", XMLNameSpace)
                Dim Data As Xml.XmlElement = xmldoc.CreateElement("Date", XMLNameSpace)
                Dim IsLogin As Xml.XmlElement = xmldoc.CreateElement("IsLogin", XMLNameSpace)
                Dim IsAdmin As Xml.XmlElement = xmldoc.CreateElement("IsAdmin", XMLNameSpace)
                Dim NomeAdmin As Xml.XmlElement = xmldoc.CreateElement("NomeAdmin", XMLNameSpace)
                Dim IdAccesso As Xml.XmlElement = xmldoc.CreateElement("IdAccesso", XMLNameSpace)
                Dim cMonth As Xml.XmlElement = xmldoc.CreateElement("Month", XMLNameSpace)
                Dim cYear As Xml.XmlElement = xmldoc.CreateElement("Year", XMLNameSpace)
                Dim cWeek As Xml.XmlElement = xmldoc.CreateElement("Week", XMLNameSpace)
                Dim cDay As Xml.XmlElement = xmldoc.CreateElement("Day", XMLNameSpace)
                Dim cRecord As Xml.XmlElement = xmldoc.CreateElement("RecordId", XMLNameSpace)
                Dim cCid As Xml.XmlElement = xmldoc.CreateElement("CorrelationId", XMLNameSpace)
                Dim cTypeLogon As Xml.XmlElement = xmldoc.CreateElement("LogonType", XMLNameSpace)
                nIDEvent.InnerText = CryXml.EncryptData(xID)
                nCategory.InnerText = CryXml.EncryptData(xCat)
                nType.InnerText = CryXml.EncryptData(xTipo)
                Source.InnerText = CryXml.EncryptData(xOrigine)
                Host.InnerText = CryXml.EncryptData(xPC)
                User.InnerText = CryXml.EncryptData(xUtente)
                Message.InnerText = CryXml.EncryptData(xMsg)
                Name.InnerText = CryXml.EncryptData(xNome)
                Data.InnerText = CryXml.EncryptData(xData)
                IsLogin.InnerText = CryXml.EncryptData(xlogin)
                IsAdmin.InnerText = CryXml.EncryptData(xadmin)
                NomeAdmin.InnerText = CryXml.EncryptData(xnomeadmin)
                ' IdAccesso, CorrelationId and LogonType go through IfNull with a fallback: an
                ' empty string for the two strings and 0 for the logon type.
                IdAccesso.InnerText = CryXml.EncryptData(IfNull(xidaccesso, ""))
                cMonth.InnerText = CryXml.EncryptData(xMese)
                cYear.InnerText = CryXml.EncryptData(xAnno)
                cWeek.InnerText = CryXml.EncryptData(xWeek)
                cDay.InnerText = CryXml.EncryptData(xGiorno)
                cRecord.InnerText = CryXml.EncryptData(xRecord)
                cCid.InnerText = CryXml.EncryptData(IfNull(xCid, ""))
                cTypeLogon.InnerText = CryXml.EncryptData(IfNull(xTypeLogon, 0))
                newnode.AppendChild(nIDEvent)
                newnode.AppendChild(nCategory)
                newnode.AppendChild(nType)
                newnode.AppendChild(Source)
                newnode.AppendChild(Host)
                newnode.AppendChild(User)
                newnode.AppendChild(Message)
                newnode.AppendChild(Name)
                newnode.AppendChild(Data)
                newnode.AppendChild(IsLogin)
                newnode.AppendChild(IsAdmin)
                newnode.AppendChild(NomeAdmin)
                newnode.AppendChild(IdAccesso)
                newnode.AppendChild(cMonth)
                newnode.AppendChild(cYear)
                newnode.AppendChild(cWeek)
                newnode.AppendChild(cDay)
                newnode.AppendChild(cRecord)
                newnode.AppendChild(cCid)
                newnode.AppendChild(cTypeLogon)
                ' The item is appended last under the root, in the same way as CriptaTrack, so
                ' items stay in call order.
                xmldoc.DocumentElement.AppendChild(newnode)

                xmldoc.PreserveWhitespace = True

                ' This constructor creates or truncates the file and writes it as UTF-16
                ' (Encoding.Unicode). Using closes it when writing ends, which releases the file
                ' for the next Load. While a handle stays open, another writer gets the
                ' IOException that the retry branch waits on.
                Using xmltext As New Xml.XmlTextWriter(filename, System.Text.Encoding.Unicode)
                    xmldoc.WriteTo(xmltext)
                End Using

            Catch ioEx As System.IO.IOException When currentRetry < retryCount - 1 ' Gestione specifica per l'IOException
                ' A busy file gets at most three attempts in all, one second apart, so the caller
                ' can wait about two seconds. Continue Do jumps to the Loop While test, and the
                ' third IOException is not caught here, so the handler below logs it.
                currentRetry += 1
                Threading.Thread.Sleep(delay)
                Continue Do
            Catch ex As Exception
                ScriviTxt("ERR| VaieCripta: " & ex.Message, "RegInfo")
            End Try
            ' This line is reached after a successful write or after the general Catch, so only
            ' the Continue Do in the IOException branch runs another pass.
            Exit Do
        Loop While currentRetry < retryCount
    End Sub
    ''' <summary>
    ''' The print-event variant of VaieCripta. It has no IdAccesso, CorrelationId or LogonType
    ''' elements, adds Destinazione, Pagine and Stampante, and takes xRecord as an Integer. The
    ''' retry rules are the same, but failures are logged under RegPrint instead of RegInfo.
    ''' </summary>
    Private Shared Sub VaieCriptaPrt(xID As String, xCat As String, xTipo As String, xOrigine As String, xPC As String, xUtente As String, xData As String, xMsg As String, xNome As String, xlogin As String, xadmin As String, xnomeadmin As String, xidaccesso As String, xMese As Integer, xAnno As Integer, xWeek As Integer, xGiorno As Integer, xRecord As Integer, xDestinazione As String, xPagine As Integer, filename As String)
        Dim retryCount As Integer = 3 ' Numero di tentativi possibili in caso di errore
        Dim delay As Integer = 1000 ' Tempo di attesa tra un tentativo e l'altro in millisecondi
        Dim currentRetry As Integer = 0
        Do
            Try

                ' Each retry pass reloads the file here, as in VaieCripta.
                If System.IO.File.Exists(filename) = False Then
                    IniziaXml(filename)
                End If

                Dim xmldoc As New Xml.XmlDocument
                xmldoc.Load(filename)
                Dim xmlnode As Xml.XmlNode
                Dim XMLNameSpace As String = xmldoc.DocumentElement.NamespaceURI
                xmlnode = xmldoc.CreateElement("LogItem")

                Dim newnode As Xml.XmlElement = xmldoc.CreateElement("LogItem", XMLNameSpace)
                Dim nIDEvent As Xml.XmlElement = xmldoc.CreateElement("IDEvent", XMLNameSpace)
                Dim nCategory As Xml.XmlElement = xmldoc.CreateElement("Category", XMLNameSpace)
                Dim nType As Xml.XmlElement = xmldoc.CreateElement("Type", XMLNameSpace)
                Dim Source As Xml.XmlElement = xmldoc.CreateElement("Source", XMLNameSpace)
                Dim Host As Xml.XmlElement = xmldoc.CreateElement("Host", XMLNameSpace)
                Dim User As Xml.XmlElement = xmldoc.CreateElement("User", XMLNameSpace)
                Dim Message As Xml.XmlElement = xmldoc.CreateElement("Message", XMLNameSpace)
                Dim Name As Xml.XmlElement = xmldoc.CreateElement("Name", XMLNameSpace)
                Dim Data As Xml.XmlElement = xmldoc.CreateElement("Date", XMLNameSpace)
                Dim IsLogin As Xml.XmlElement = xmldoc.CreateElement("IsLogin", XMLNameSpace)
                Dim IsAdmin As Xml.XmlElement = xmldoc.CreateElement("IsAdmin", XMLNameSpace)
                Dim NomeAdmin As Xml.XmlElement = xmldoc.CreateElement("NomeAdmin", XMLNameSpace)
                Dim cMonth As Xml.XmlElement = xmldoc.CreateElement("Month", XMLNameSpace)
                Dim cYear As Xml.XmlElement = xmldoc.CreateElement("Year", XMLNameSpace)
                Dim cWeek As Xml.XmlElement = xmldoc.CreateElement("Week", XMLNameSpace)
                Dim cDay As Xml.XmlElement = xmldoc.CreateElement("Day", XMLNameSpace)
                Dim cRecord As Xml.XmlElement = xmldoc.CreateElement("RecordId", XMLNameSpace)
                Dim cDest As Xml.XmlElement = xmldoc.CreateElement("Destinazione", XMLNameSpace)
                Dim cPagine As Xml.XmlElement = xmldoc.CreateElement("Pagine", XMLNameSpace)
                Dim cStampante As Xml.XmlElement = xmldoc.CreateElement("Stampante", XMLNameSpace)

                nIDEvent.InnerText = CryXml.EncryptData(xID)
                nCategory.InnerText = CryXml.EncryptData(xCat)
                nType.InnerText = CryXml.EncryptData(xTipo)
                Source.InnerText = CryXml.EncryptData(xOrigine)
                Host.InnerText = CryXml.EncryptData(xPC)
                User.InnerText = CryXml.EncryptData(xUtente)
                Message.InnerText = CryXml.EncryptData(xMsg)
                Name.InnerText = CryXml.EncryptData(xNome)
                Data.InnerText = CryXml.EncryptData(xData)
                IsLogin.InnerText = CryXml.EncryptData(xlogin)
                IsAdmin.InnerText = CryXml.EncryptData(xadmin)
                NomeAdmin.InnerText = CryXml.EncryptData(xnomeadmin)
                cMonth.InnerText = CryXml.EncryptData(xMese)
                cYear.InnerText = CryXml.EncryptData(xAnno)
                cWeek.InnerText = CryXml.EncryptData(xWeek)
                cDay.InnerText = CryXml.EncryptData(xGiorno)
                cRecord.InnerText = CryXml.EncryptData(xRecord)
                cDest.InnerText = CryXml.EncryptData(xDestinazione)
                cPagine.InnerText = CryXml.EncryptData(xPagine)
                ' The Stampante element is filled from the xidaccesso argument. This record has no
                ' IdAccesso element of its own.
                cStampante.InnerText = CryXml.EncryptData(xidaccesso)


                newnode.AppendChild(nIDEvent)
                newnode.AppendChild(nCategory)
                newnode.AppendChild(nType)
                newnode.AppendChild(Source)
                newnode.AppendChild(Host)
                newnode.AppendChild(User)
                newnode.AppendChild(Message)
                newnode.AppendChild(Name)
                newnode.AppendChild(Data)
                newnode.AppendChild(IsLogin)
                newnode.AppendChild(IsAdmin)
                newnode.AppendChild(NomeAdmin)
                newnode.AppendChild(cMonth)
                newnode.AppendChild(cYear)
                newnode.AppendChild(cWeek)
                newnode.AppendChild(cDay)
                newnode.AppendChild(cRecord)
                newnode.AppendChild(cDest)
                newnode.AppendChild(cPagine)
                newnode.AppendChild(cStampante)

                ' The item is appended after all existing items, so print records stay in call
                ' order.
                xmldoc.DocumentElement.AppendChild(newnode)

                xmldoc.PreserveWhitespace = True
                ' As in VaieCripta, the file is truncated and rewritten in UTF-16, and closing the
                ' writer releases it for the next call.
                Using xmltext As New Xml.XmlTextWriter(filename, System.Text.Encoding.Unicode)
                    xmldoc.WriteTo(xmltext)
                End Using
            Catch ioEx As System.IO.IOException When currentRetry < retryCount - 1 ' Gestione specifica per l'IOException
                ' Same limit as VaieCripta: three attempts in all, one second apart, and the third
                ' IOException is logged below.
                currentRetry += 1
                Threading.Thread.Sleep(delay)
                Continue Do
            Catch ex As Exception
                ' Any non-retried failure drops this print record and leaves one line in RegPrint.
                ScriviTxt("ERR| VaieCripta: " & ex.Message, "RegPrint")
            End Try
            Exit Do
        Loop While currentRetry < retryCount
    End Sub

    ''' <summary>
    ''' Creates filename, or overwrites it, with an XML declaration and an empty table root that
    ''' declares only the xsi and xsd prefixes. Because CreateText truncates an existing file, every
    ''' writer here calls this only after File.Exists returns False; calling it on a filled file
    ''' would drop all items. The folder must already exist, or CreateText throws to the caller's
    ''' Catch.
    ''' </summary>
    Public Shared Sub IniziaXml(filename As String)
        Dim objWriter As System.IO.StreamWriter
        objWriter = System.IO.File.CreateText(String.Format(filename))
        ' The root carries no default namespace, which is why the writers read an empty
        ' NamespaceURI from files created here.
        objWriter.WriteLine("<?xml version=""1.0""" & "?><table xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">")
        objWriter.WriteLine("</table>")
        objWriter.Flush()
        ' The writer is closed before returning because the caller's Load runs right after and
        ' must open the same file.
        objWriter.Close()

    End Sub

    ''' <summary>
    ''' Writes one ScriviProgrammaXml record per installed program into a tmp file, then moves the
    ''' finished file to the out folder. A Nothing list does nothing at all. With an empty list, the
    ''' folders are created, "Count 0" is logged, File.Exists is False because no record was
    ''' written, and nothing is moved. Failures here, including a Nothing MacchinaSelezionata, are
    ''' logged under RegInfo with a translated message.
    ''' </summary>
    Private Shared Sub CaricaProgrammi(InstalledPrograms As List(Of InstalledProgram))
        Try
            If InstalledPrograms IsNot Nothing Then
                Dim nomeMacchina As String
                nomeMacchina = MacchinaSelezionata.TrimEnd
                ' Both folders sit under the application base directory and are created on demand.
                ' The file is built in tmp and reaches out only after the loop ends, so an
                ' exception in the middle leaves the partial file in tmp.
                Dim Rwork As String = AppDomain.CurrentDomain.BaseDirectory & "\tmp\"
                If Not (System.IO.Directory.Exists(Rwork)) Then System.IO.Directory.CreateDirectory(Rwork)
                Dim rout As String = AppDomain.CurrentDomain.BaseDirectory & "\out\"
                If Not (System.IO.Directory.Exists(rout)) Then System.IO.Directory.CreateDirectory(rout)
                Dim NF As String
                ' CreaNomeFile builds the name from the trimmed machine name and the "PRG--"
                ' prefix. The same name is used in tmp and out, so a later run for the same
                ' machine and name replaces the earlier out file.
                NF = CreaNomeFile(nomeMacchina, "PRG--", "")
                Dim filename As String = Rwork & NF
                For iNames As Integer = 0 To InstalledPrograms.Count - 1
                    Dim programma As String = PreparaStringaDB(InstalledPrograms(iNames).DisplayName)
                    Dim versione As String = InstalledPrograms(iNames).Version
                    Dim isupdate As Boolean = InstalledPrograms(iNames).IsUpdate
                    Dim gruppi As String = InstalledPrograms(iNames).Group
                    Dim installed As String = InstalledPrograms(iNames).Installed
                    Dim nowDate As Date
                    nowDate = System.DateTime.Now.Date
                    ' An empty Installed value is stored empty. A non-empty value is reformatted
                    ' by FormattaData and must then convert to a Date.
                    If installed <> "" Then
                        installed = FormattaData(installed)
                        Dim tmpdate As Date
                        ' If the reformatted value cannot convert to a Date, the assignment
                        ' throws. That ends the whole run at the outer Catch before the file is
                        ' moved.
                        tmpdate = installed
                    End If
                    Dim vendor As String = InstalledPrograms(iNames).Vendor
                    Dim InstallLocation As String = InstalledPrograms(iNames).InstallLocation
                    Dim controlsession As String = "C"
                    Dim tipo As String = "P"
                    ' The Nome element gets m_PC, not nomeMacchina. Controllo is always "C" and
                    ' Tipo is always "P" for every program. Each call reloads and rewrites the
                    ' whole file, so n programs mean n full rewrites.
                    ScriviProgrammaXml(m_PC, programma, versione, gruppi, installed, controlsession, filename, tipo, vendor, InstallLocation)
                    ' Cancellation is checked after each write, so the program just written stays
                    ' in the file. The loop exits, m_run becomes False, and the partial file is
                    ' still moved to out below.
                    If cts.Token.IsCancellationRequested Then
                        ScriviTxt("WARN| IsCancellationRequested", "RegInfo")
                        m_run = False
                        Exit For
                    End If
                Next
                ' The count is the size of the list, not the number written, so it stays the same
                ' after a cancellation.
                ScriviTxt("INFO| PRG: Count " & InstalledPrograms.Count & " - " & nomeMacchina, "RegInfo")
                If System.IO.File.Exists(filename) Then
                    ' File.Move throws when the destination exists, so an existing out file is
                    ' replaced by a Copy with overwrite True, followed by deleting the tmp file.
                    If System.IO.File.Exists(rout & NF) = False Then
                        System.IO.File.Move(filename, rout & NF)
                    Else
                        System.IO.File.Copy(filename, rout & NF, True)
                        System.IO.File.Delete(filename)
                    End If
                End If
            End If
        Catch ex As Exception
            ScriviTxt("ERR| " & Traduzioni.Traduci("taskextra.autolog.impcaricareinfomacchine", m_LinguaAttiva) & MacchinaSelezionata & " - " & ex.Message.ToString, "RegInfo")
        End Try
    End Sub

    ''' <summary>
    ''' Appends one installed-program record to any file named by the caller. Its own Catch logs a
    ''' failure under RegInfo and returns, so one failed program does not stop CaricaProgrammi's
    ''' loop; the loop moves on to the next entry.
    ''' </summary>
    Public Shared Sub ScriviProgrammaXml(ByVal nome As String, ByVal Programma As String, ByVal Versione As String, ByVal Gruppi As String, ByVal Inserimento As String, ByVal Controllo As String, ByVal filename As String, tipo As String, ByVal Vendor As String, ByVal InstallLocation As String)
        Try

            ' The same missing-file rule applies here, so the first program in a run creates the
            ' tmp file.
            If System.IO.File.Exists(filename) = False Then
                IniziaXml(filename)
            End If

            Dim xmldoc As New Xml.XmlDocument
            xmldoc.Load(filename)

            Dim xmlnode As Xml.XmlNode
            Dim XMLNameSpace As String = xmldoc.DocumentElement.NamespaceURI
            xmlnode = xmldoc.CreateElement("LogItem")

            Dim newnode As Xml.XmlElement = xmldoc.CreateElement("LogItem", XMLNameSpace)
            Dim NName As Xml.XmlElement = xmldoc.CreateElement("Nome", XMLNameSpace)
            Dim CProgramma As Xml.XmlElement = xmldoc.CreateElement("Programma", XMLNameSpace)
            Dim CVersione As Xml.XmlElement = xmldoc.CreateElement("Versione", XMLNameSpace)
            Dim CGruppi As Xml.XmlElement = xmldoc.CreateElement("Gruppi", XMLNameSpace)
            Dim CInserimento As Xml.XmlElement = xmldoc.CreateElement("Inserimento", XMLNameSpace)
            Dim CControllo As Xml.XmlElement = xmldoc.CreateElement("Controllo", XMLNameSpace)
            Dim cTipo As Xml.XmlElement = xmldoc.CreateElement("Tipo", XMLNameSpace)
            Dim cVendor As Xml.XmlElement = xmldoc.CreateElement("Vendor", XMLNameSpace)
            Dim cInstallLocation As Xml.XmlElement = xmldoc.CreateElement("InstallLocation", XMLNameSpace)
            NName.InnerText = CryXml.EncryptData(nome)
            CProgramma.InnerText = CryXml.EncryptData(Programma)
            CVersione.InnerText = CryXml.EncryptData(Versione)
            CGruppi.InnerText = CryXml.EncryptData(Gruppi)
            CInserimento.InnerText = CryXml.EncryptData(Inserimento)
            CControllo.InnerText = CryXml.EncryptData(Controllo)
            cTipo.InnerText = CryXml.EncryptData(tipo)
            ' Only Vendor and InstallLocation are coalesced to empty strings before EncryptData.
            ' The other arguments are passed exactly as received.
            cVendor.InnerText = CryXml.EncryptData(If(Vendor, String.Empty))
            cInstallLocation.InnerText = CryXml.EncryptData(If(InstallLocation, String.Empty))
            newnode.AppendChild(NName)
            newnode.AppendChild(CProgramma)
            newnode.AppendChild(CVersione)
            newnode.AppendChild(CGruppi)
            newnode.AppendChild(CInserimento)
            newnode.AppendChild(CControllo)
            newnode.AppendChild(cTipo)
            newnode.AppendChild(cVendor)
            newnode.AppendChild(cInstallLocation)

            ' Programs appear in the file in the order CaricaProgrammi walks its list.
            xmldoc.DocumentElement.AppendChild(newnode)

            xmldoc.PreserveWhitespace = True

            ' As in VaieCripta, the file is truncated and rewritten in UTF-16, and the Using block
            ' closes it before the next call's Load.
            Using xmltext As New Xml.XmlTextWriter(filename, System.Text.Encoding.Unicode)

                xmldoc.WriteTo(xmltext)

            End Using

        Catch ex As Exception
            ScriviTxt("ERR| ScriviProgrammaXML: " & ex.Message, "RegInfo")
        End Try
    End Sub
    ''' <summary>
    ''' Appends one update record with nine child elements. Every field except nome goes through
    ''' IfNull with an empty-string fallback, and LastDate is stored as the given string with no
    ''' date formatting. A failure is logged once under RegInfo and the record is dropped; there is
    ''' no retry.
    ''' </summary>
    Public Shared Sub ScriviUpdateXml(ByVal nome As String, ByVal Titolo As String, Descrizione As String, SupportUrl As String, LastDate As String, Severity As String, Installed As String, Downloaded As String, Identity As String, ByVal filename As String)
        Try

            If System.IO.File.Exists(filename) = False Then
                IniziaXml(filename)
            End If

            Dim xmldoc As New Xml.XmlDocument
            xmldoc.Load(filename)

            Dim xmlnode As Xml.XmlNode
            Dim XMLNameSpace As String = xmldoc.DocumentElement.NamespaceURI
            xmlnode = xmldoc.CreateElement("LogItem")

            Dim newnode As Xml.XmlElement = xmldoc.CreateElement("LogItem", XMLNameSpace)
            Dim NName As Xml.XmlElement = xmldoc.CreateElement("Nome", XMLNameSpace)
            Dim CTitolo As Xml.XmlElement = xmldoc.CreateElement("Titolo", XMLNameSpace)
            Dim CDescrizione As Xml.XmlElement = xmldoc.CreateElement("Descrizione", XMLNameSpace)
            Dim CSupportUrl As Xml.XmlElement = xmldoc.CreateElement("SupportUrl", XMLNameSpace)
            Dim CLastDate As Xml.XmlElement = xmldoc.CreateElement("LastDate", XMLNameSpace)
            Dim CSeverity As Xml.XmlElement = xmldoc.CreateElement("Severity", XMLNameSpace)
            Dim CInstalled As Xml.XmlElement = xmldoc.CreateElement("Installed", XMLNameSpace)
            Dim CDownloaded As Xml.XmlElement = xmldoc.CreateElement("Downloaded", XMLNameSpace)
            Dim CIdentity As Xml.XmlElement = xmldoc.CreateElement("Identity", XMLNameSpace)

            ' nome is the only value passed to EncryptData without an IfNull fallback.
            NName.InnerText = CryXml.EncryptData(nome)
            CTitolo.InnerText = CryXml.EncryptData(IfNull(Titolo, ""))
            CDescrizione.InnerText = CryXml.EncryptData(IfNull(Descrizione, ""))
            CSupportUrl.InnerText = CryXml.EncryptData(IfNull(SupportUrl, ""))
            CLastDate.InnerText = CryXml.EncryptData(IfNull(LastDate, ""))
            CSeverity.InnerText = CryXml.EncryptData(IfNull(Severity, ""))
            CInstalled.InnerText = CryXml.EncryptData(IfNull(Installed, ""))
            CDownloaded.InnerText = CryXml.EncryptData(IfNull(Downloaded, ""))
            CIdentity.InnerText = CryXml.EncryptData(IfNull(Identity, ""))

            newnode.AppendChild(NName)
            newnode.AppendChild(CTitolo)
            newnode.AppendChild(CDescrizione)
            newnode.AppendChild(CSupportUrl)
            newnode.AppendChild(CLastDate)
            newnode.AppendChild(CSeverity)
            newnode.AppendChild(CInstalled)
            newnode.AppendChild(CDownloaded)
            newnode.AppendChild(CIdentity)

            ' As with the other writers, the item is appended last, and the file is then rewritten
            ' whole.
            xmldoc.DocumentElement.AppendChild(newnode)

            xmldoc.PreserveWhitespace = True

            Using xmltext As New Xml.XmlTextWriter(filename, System.Text.Encoding.Unicode)

                xmldoc.WriteTo(xmltext)

            End Using

        Catch ex As Exception
            ScriviTxt("ERR| ScriviUpdateXML: " & ex.Message, "RegInfo")
        End Try
    End Sub

End Class
