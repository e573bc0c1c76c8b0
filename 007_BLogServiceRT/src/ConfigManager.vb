Imports System.IO
Imports System.Xml

''' <summary>
''' The wrapper class to read or write any value in a config file
''' he config file is an XML file who respect the following syntax
''' <![CDATA[
''' <configuration>
''' <ChiaveConfigurazione valore="ValoreConfigurazione"/>
''' </configuration>
''' ]]>
''' </summary>
Public Class ConfigManager

    ''' <summary>
    ''' The whole document is kept in memory; changes reach disk only when SalvaConfig saves.
    ''' </summary>
    Private m_FileName As String
    Private xmldoc As XmlDocument
    Private m_CreaBackup As Boolean

    Private Const ConfigSectionName As String = "configuration"
    Private Const ValueAttributeName As String = "valore"

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    ''' <param name="FileName">The name (and path) of the configfile</param>
    ''' <param name="CreaBackup">Specify if a backup file (.bak) have to be created before every save</param>
    ''' <remarks>If the file does not exists, the class automatically create it</remarks>
    Sub New(ByVal FileName As String, ByVal CreaBackup As Boolean)
        m_FileName = FileName
        m_CreaBackup = CreaBackup
        xmldoc = New XmlDocument

        'If the file does not exists than create a new one
        Dim ff As New FileInfo(FileName)
        ' A new file gets a declaration and an empty configuration root, so later lookups find the
        ' root element.
        If Not ff.Exists Then
            If Not ff.Directory.Exists Then
                ff.Directory.Create()
            End If

            xmldoc.AppendChild(xmldoc.CreateXmlDeclaration("1.0", "utf-8", ""))
            xmldoc.AppendChild(xmldoc.CreateElement(ConfigSectionName))
            xmldoc.Save(m_FileName)
        Else
            ' Load throws on a malformed file, so construction fails instead of starting empty.
            xmldoc.Load(m_FileName)
        End If
    End Sub

    ''' <summary>
    ''' Read the value for the specified key
    ''' </summary>
    ''' <param name="Chiave">The key to check for its value</param>
    ''' <returns>The value of the key</returns>
    ''' <remarks>If the key is not present, return empty string</remarks>
    Public Function LeggiValoreConfig(ByVal Chiave As String) As String
        Dim valore As String = String.Empty
        Dim elm = TrovaNodo(ConfigSectionName, xmldoc)
        Dim elm2 = TrovaNodo(Chiave, elm)

        If elm2 IsNot Nothing Then
            ' Only the first direct child with that exact name is read. It must carry the valore
            ' attribute, because Attributes returns Nothing otherwise and reading Value throws.
            valore = elm2.Attributes(ValueAttributeName).Value
        End If

        Return valore
    End Function

    ''' <summary>
    ''' Wirte the key with his value in the configuration file
    ''' </summary>
    ''' <param name="Chiave">The key to save with his value</param>
    ''' <param name="Valore">The value to save</param>
    Public Sub SalvaConfig(ByVal Chiave As String, ByVal Valore As String)
        Dim elm = TrovaNodo(ConfigSectionName, xmldoc)
        Dim elm2 = TrovaNodo(Chiave, elm)

        If elm2 Is Nothing Then
            ' Chiave becomes an element name, so it must be a valid XML name or CreateElement
            ' throws.
            elm2 = xmldoc.CreateElement(Chiave)
            elm2.SetAttribute(ValueAttributeName, Valore)
            elm.AppendChild(elm2)
        Else
            elm2.Attributes(ValueAttributeName).Value = Valore
        End If

        If m_CreaBackup Then
            ' The backup is taken before saving, so the .bak keeps the previous contents.
            CreaBackup()
        End If

        xmldoc.Save(m_FileName)
    End Sub

    'Create the backup of the current config file
    Private Sub CreaBackup()
        Try
            Dim FileNameBackup As String = m_FileName & ".bak"
            ' File.Copy does not overwrite, so the old backup is deleted first. Any backup error
            ' is swallowed and the save still runs.
            File.Delete(FileNameBackup)
            File.Copy(m_FileName, FileNameBackup)
        Catch ex As Exception

        End Try
    End Sub

    'Internal function to get childElement
    Private Function TrovaNodo(ByVal NomeNodo As String, ByVal nd As XmlNode) As XmlElement
        Dim xmlnd As XmlNode = Nothing
        For Each n As XmlNode In nd.ChildNodes
            ' The comparison is case-sensitive and covers direct children only; Nothing is
            ' returned when no child matches.
            If n.Name = NomeNodo Then
                xmlnd = n
                Exit For
            End If
        Next

        Return xmlnd
    End Function


End Class
