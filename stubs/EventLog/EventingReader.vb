' Stand-in for System.Diagnostics.Eventing.Reader (the Windows event log reader), which Mono lacks.
' Compiled into BlogRT's root namespace only where the OS is not Windows, so these names are found
' before the imported framework namespace. Only the members BlogRT calls are here.
' A log is a folder of event files in Windows' event XML form (<Event> elements, one or more per
' file): <EventLogSession.LogRoot>\<log name with "/" written as "%4">\*.xml. EventLogReader reads
' the events in a folder (a file not yet whole is skipped, logged in Reg.log); EventLogWatcher
' raises the events of each file that appears after it is enabled. FormatDescription,
' LevelDisplayName and TaskDisplayName come from RenderingInfo.
Imports System.IO
Imports System.Security.Principal
Imports System.Text.RegularExpressions
Imports System.Threading

Public Enum PathType
    LogName = 1
    FilePath = 2
End Enum

Public Class EventLogSession
    Implements IDisposable

    ''' <summary>Folder holding one folder per log; BLOGRT_EVENTLOG overrides it.</summary>
    Public Shared Property LogRoot As String = If(Environment.GetEnvironmentVariable("BLOGRT_EVENTLOG"),
                                                   Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "eventlog"))

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The computer name is ignored, and every query reads the local event folders, whereas on
    ''' Windows this constructor opens a session to that remote computer.
    ''' </summary>
    Public Sub New(computerName As String)
    End Sub

    Friend Shared Function Files(logPath As String, type As PathType) As String()
        If type = PathType.FilePath Then Return If(File.Exists(logPath), {logPath}, New String() {})
        Dim dir As String = Path.Combine(LogRoot, logPath.Replace("/", "%4"))
        ' A log with no folder reads as empty, with no error, whereas Windows throws
        ' EventLogNotFoundException when the named log does not exist.
        If Not Directory.Exists(dir) Then Return New String() {}
        Dim list As String() = Directory.GetFiles(dir, "*.xml")
        Array.Sort(list, StringComparer.Ordinal)
        Return list
    End Function

    Friend Shared Function ReadFile(file As String, logPath As String) As List(Of EventLogRecord)
        Dim doc As XDocument = XDocument.Load(file)
        Return doc.Descendants().Where(Function(x) x.Name.LocalName = "Event").
            Select(Function(x) New EventLogRecord(x, logPath)).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class EventLogQuery
    Public Sub New(path As String, pathType As PathType)
        Me.New(path, pathType, Nothing)
    End Sub

    Public Sub New(path As String, pathType As PathType, query As String)
        Me.Path = path
        Me.ThePathType = pathType
        Me.Query = query
    End Sub

    Friend ReadOnly Path As String
    Friend ReadOnly ThePathType As PathType
    Friend ReadOnly Query As String
    ''' <summary>
    ''' TolerateQueryErrors and Session are stored, but nothing here reads them, so a Session naming
    ''' a remote computer still reads local files.
    ''' </summary>
    Public Property TolerateQueryErrors As Boolean
    Public Property Session As EventLogSession

    ''' <summary>Only the TimeCreated[@SystemTime&gt;'...'] condition is understood.</summary>
    Friend Function Matches(r As EventRecord) As Boolean
        If String.IsNullOrEmpty(Query) Then Return True
        Dim m As Match = Regex.Match(Query, "@SystemTime\s*>\s*'([^']+)'")
        ' A query without that SystemTime condition matches every event, so any other XPath filter
        ' is ignored instead of being applied as Windows would apply it.
        If Not m.Success Then Return True
        Dim limit As DateTime = DateTime.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture,
                                               Globalization.DateTimeStyles.AdjustToUniversal)
        Return r.TimeCreated.HasValue AndAlso r.TimeCreated.Value.ToUniversalTime() > limit
    End Function
End Class

Public Class EventLogReader
    Implements IDisposable
    Private ReadOnly pending As Queue(Of EventLogRecord)

    Public Sub New(eventQuery As EventLogQuery)
        ' All matching events are read and sorted here, in the constructor, and ReadEvent only
        ' dequeues them, whereas Windows fetches events in batches as ReadEvent is called.
        Dim all As New List(Of EventLogRecord)
        For Each f As String In EventLogSession.Files(eventQuery.Path, eventQuery.ThePathType)
            Try
                all.AddRange(EventLogSession.ReadFile(f, eventQuery.Path).Where(Function(r) eventQuery.Matches(r)))
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is Xml.XmlException
                Globals.ScriviTxt("WARN| EventLogReader skips " & f & ": " & ex.Message, "Reg")
            End Try
        Next
        pending = New Queue(Of EventLogRecord)(all.OrderBy(Function(r) r.TimeCreated).ThenBy(Function(r) r.RecordId))
    End Sub

    Public Function ReadEvent() As EventRecord
        Return If(pending.Count > 0, pending.Dequeue(), Nothing)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class EventRecordWrittenEventArgs
    Inherits EventArgs
    Friend Sub New(record As EventRecord)
        EventRecord = record
    End Sub
    Public ReadOnly Property EventRecord As EventRecord
    ''' <summary>
    ''' EventException is always Nothing here, while on Windows it carries the error, with
    ''' EventRecord then Nothing, when an event could not be read.
    ''' </summary>
    Public ReadOnly Property EventException As Exception
End Class

Public Class EventLogWatcher
    Implements IDisposable
    Private ReadOnly query As EventLogQuery
    Private ReadOnly seen As New HashSet(Of String)(StringComparer.Ordinal)
    Private timer As Timer
    Private ReadOnly busy As New Object
    Private m_enabled As Boolean

    Public Event EventRecordWritten As EventHandler(Of EventRecordWrittenEventArgs)

    Public Sub New(eventQuery As EventLogQuery)
        query = eventQuery
    End Sub

    Public Property Enabled As Boolean
        Get
            Return m_enabled
        End Get
        Set(value As Boolean)
            If value = m_enabled Then Return
            m_enabled = value
            If value Then
                ' Like Windows without a bookmark: only events written after enabling are raised.
                seen.UnionWith(EventLogSession.Files(query.Path, query.ThePathType))
                ' The watcher polls the folder every 200 ms instead of subscribing, so events
                ' arrive up to about 200 ms late, on a timer thread, with all of a file's events
                ' in one burst.
                timer = New Timer(AddressOf Poll, Nothing, 200, 200)
            Else
                timer?.Dispose()
                timer = Nothing
            End If
        End Set
    End Property

    Private Sub Poll(state As Object)
        If Not Monitor.TryEnter(busy) Then Return
        Try
            For Each f As String In EventLogSession.Files(query.Path, query.ThePathType)
                If Not m_enabled Then Exit For
                If seen.Contains(f) Then Continue For
                Dim records As List(Of EventLogRecord)
                Try
                    records = EventLogSession.ReadFile(f, query.Path)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is Xml.XmlException
                    Continue For ' still being written: read it on the next poll
                End Try
                seen.Add(f)
                For Each r As EventLogRecord In records
                    RaiseEvent EventRecordWritten(Me, New EventRecordWrittenEventArgs(r))
                Next
            Next
        Finally
            Monitor.Exit(busy)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Enabled = False
    End Sub
End Class

Public Class EventProperty
    Friend Sub New(value As Object)
        Me.Value = value
    End Sub
    Public ReadOnly Property Value As Object
End Class

Public Class EventLogPropertySelector
    Implements IDisposable
    Friend ReadOnly Paths As List(Of String)
    Public Sub New(propertyQueries As IEnumerable(Of String))
        Paths = propertyQueries.ToList()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public MustInherit Class EventRecord
    Implements IDisposable
    Protected ReadOnly Xml As XElement

    Protected Sub New(xml As XElement)
        Me.Xml = xml
    End Sub

    Private Function Sys(name As String) As XElement
        Dim s As XElement = Xml.Elements().FirstOrDefault(Function(x) x.Name.LocalName = "System")
        Return s?.Elements().FirstOrDefault(Function(x) x.Name.LocalName = name)
    End Function

    Private Function SysAttr(name As String, attr As String) As String
        Return Sys(name)?.Attribute(attr)?.Value
    End Function

    Private Function Rendering(name As String) As String
        Dim r As XElement = Xml.Elements().FirstOrDefault(Function(x) x.Name.LocalName = "RenderingInfo")
        Return r?.Elements().FirstOrDefault(Function(x) x.Name.LocalName = name)?.Value
    End Function

    Private Shared Function Num(text As String) As Long?
        Dim v As Long
        If text IsNot Nothing AndAlso Long.TryParse(text.Trim(), v) Then Return v
        Return Nothing
    End Function

    Private Shared Function GuidOf(text As String) As Guid?
        Dim g As Guid
        If text IsNot Nothing AndAlso Guid.TryParse(text, g) Then Return g
        Return Nothing
    End Function

    Public ReadOnly Property Id As Integer
        Get
            Return CInt(If(Num(Sys("EventID")?.Value), 0))
        End Get
    End Property

    Public ReadOnly Property Level As Byte?
        Get
            Dim v = Num(Sys("Level")?.Value)
            Return If(v.HasValue, CByte(v.Value), New Byte?())
        End Get
    End Property

    Public ReadOnly Property Task As Integer?
        Get
            Dim v = Num(Sys("Task")?.Value)
            Return If(v.HasValue, CInt(v.Value), New Integer?())
        End Get
    End Property

    Public ReadOnly Property RecordId As Long?
        Get
            Return Num(Sys("EventRecordID")?.Value)
        End Get
    End Property

    Public ReadOnly Property ThreadId As Integer?
        Get
            Dim v = Num(SysAttr("Execution", "ThreadID"))
            Return If(v.HasValue, CInt(v.Value), New Integer?())
        End Get
    End Property

    Public ReadOnly Property TimeCreated As DateTime?
        Get
            Dim t As String = SysAttr("TimeCreated", "SystemTime")
            If t Is Nothing Then Return Nothing
            Return DateTime.Parse(t, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal).ToLocalTime()
        End Get
    End Property

    Public ReadOnly Property ActivityId As Guid?
        Get
            Return GuidOf(SysAttr("Correlation", "ActivityID"))
        End Get
    End Property

    Public ReadOnly Property ProviderName As String
        Get
            Return SysAttr("Provider", "Name")
        End Get
    End Property

    Public ReadOnly Property ProviderId As Guid?
        Get
            Return GuidOf(SysAttr("Provider", "Guid"))
        End Get
    End Property

    Public ReadOnly Property MachineName As String
        Get
            Return Sys("Computer")?.Value
        End Get
    End Property

    Public ReadOnly Property LogName As String
        Get
            Return Sys("Channel")?.Value
        End Get
    End Property

    Public ReadOnly Property UserId As SecurityIdentifier
        Get
            Dim sid As String = SysAttr("Security", "UserID")
            Return If(String.IsNullOrEmpty(sid), Nothing, New SecurityIdentifier(sid))
        End Get
    End Property

    Public ReadOnly Property LevelDisplayName As String
        Get
            Dim r As String = Rendering("Level")
            If r IsNot Nothing Then Return r
            Select Case Level.GetValueOrDefault()
                Case 1 : Return "Critical"
                Case 2 : Return "Error"
                Case 3 : Return "Warning"
                Case 5 : Return "Verbose"
                Case Else : Return "Information"
            End Select
        End Get
    End Property

    Public ReadOnly Property TaskDisplayName As String
        Get
            Return Rendering("Task")
        End Get
    End Property

    ''' <summary>EventData/Data values in order, or the fields under UserData.</summary>
    Public ReadOnly Property Properties As IList(Of EventProperty)
        Get
            Dim data As XElement = Xml.Elements().FirstOrDefault(Function(x) x.Name.LocalName = "EventData")
            Dim items As IEnumerable(Of XElement)
            If data IsNot Nothing Then
                items = data.Elements().Where(Function(x) x.Name.LocalName = "Data")
            Else
                Dim u As XElement = Xml.Elements().FirstOrDefault(Function(x) x.Name.LocalName = "UserData")
                items = If(u?.Elements().FirstOrDefault()?.Elements(), Enumerable.Empty(Of XElement)())
            End If
            Return items.Select(Function(x) New EventProperty(x.Value)).ToList()
        End Get
    End Property

    ''' <summary>The rendered message, with Windows line ends.</summary>
    Public Function FormatDescription() As String
        Dim m As String = Rendering("Message")
        Return m?.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
    End Function

    Public Function ToXml() As String
        Return Xml.ToString(SaveOptions.DisableFormatting)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class EventLogRecord
    Inherits EventRecord

    Friend Sub New(xml As XElement, containerLog As String)
        MyBase.New(xml)
        Me.ContainerLog = containerLog
    End Sub

    Public ReadOnly Property ContainerLog As String

    ''' <summary>Each query is a path like Event/EventData/Data[@Name='X']; a missing one gives Nothing.</summary>
    Public Function GetPropertyValues(propertySelector As EventLogPropertySelector) As IList(Of Object)
        Dim values As New List(Of Object)
        For Each p As String In propertySelector.Paths
            Dim current As IEnumerable(Of XElement) = {Xml}
            Dim steps As String() = p.Split("/"c)
            For i As Integer = 1 To steps.Length - 1
                ' Each step after the first may carry at most one [@attr='value'] test, and a step
                ' this pattern cannot parse leaves the name empty, so that query gives Nothing,
                ' unlike Windows, which evaluates full XPath in the selector.
                Dim m As Match = Regex.Match(steps(i), "^([^\[]+)(?:\[@(\w+)='([^']*)'\])?$")
                Dim name As String = m.Groups(1).Value, attr As String = m.Groups(2).Value, val As String = m.Groups(3).Value
                current = current.Elements().Where(Function(x) x.Name.LocalName = name AndAlso
                    (attr = "" OrElse x.Attribute(attr)?.Value = val)).ToList()
            Next
            values.Add(current.FirstOrDefault()?.Value)
        Next
        Return values
    End Function
End Class
