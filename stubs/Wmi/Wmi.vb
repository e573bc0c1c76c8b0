' Stand-in for Windows Management Instrumentation (the framework's System.Management, which throws
' NotImplementedException under Mono): the members BlogRT calls. Each query is answered from this
' machine when it runs; only "SELECT * FROM class [WHERE property = value]" is understood.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Linq
Imports System.Net.NetworkInformation
Imports System.Text.RegularExpressions

Namespace Global.System.Management

    Public Enum AuthenticationLevel
        PacketPrivacy = 6
    End Enum

    Public Enum ImpersonationLevel
        Impersonate = 3
    End Enum

    Public Enum ManagementStatus
        NotFound = &H80041002
        NotSupported = &H8004100C
        InvalidNamespace = &H8004100E
        InvalidClass = &H80041010
        InvalidQuery = &H80041017
    End Enum

    Public Class ManagementException
        Inherits Exception

        Friend Sub New(errorCode As ManagementStatus, detail As String)
            MyBase.New(errorCode.ToString() & ": " & detail)
            Me.ErrorCode = errorCode
        End Sub

        Public ReadOnly Property ErrorCode As ManagementStatus
    End Class

    Public Class ConnectionOptions
        Public Property Timeout As TimeSpan
        Public Property EnablePrivileges As Boolean
        Public Property Username As String
        Public Property Password As String
        Public Property Authentication As AuthenticationLevel
        Public Property Impersonation As ImpersonationLevel
    End Class

    ''' <summary>A WMI namespace: only root\cimv2 of this machine is served.</summary>
    Public Class ManagementScope
        Private ReadOnly percorso As String

        Public Sub New(path As String, Optional options As ConnectionOptions = Nothing)
            percorso = path
            Me.Options = If(options, New ConnectionOptions())
        End Sub

        Public ReadOnly Property Options As ConnectionOptions

        Public Sub Connect()
            ' Only the local root\cimv2 namespace is accepted, bare or under \\. or this machine's
            ' name, and the connection options are never used, so any other computer throws
            ' InvalidNamespace.
            If Not Regex.IsMatch(percorso, "^(\\\\(\.|" & Regex.Escape(Environment.MachineName) & ")\\)?root\\cimv2$", RegexOptions.IgnoreCase) Then
                Throw New ManagementException(ManagementStatus.InvalidNamespace, percorso)
            End If
        End Sub
    End Class

    Public Class ObjectQuery
        Friend ReadOnly QueryString As String

        Public Sub New(query As String)
            QueryString = query
        End Sub
    End Class

    Public Class SelectQuery
        Inherits ObjectQuery

        Public Sub New(query As String)
            MyBase.New(query)
        End Sub
    End Class

    ''' <summary>Kept as given: the answers are read from this machine at once.</summary>
    Public Class EnumerationOptions
        Public Property Timeout As TimeSpan
        Public Property ReturnImmediately As Boolean
    End Class

    Public Class ManagementBaseObject
        Friend ReadOnly Proprieta As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                If Not Proprieta.ContainsKey(propertyName) Then Throw New ManagementException(ManagementStatus.NotFound, propertyName)
                Return Proprieta(propertyName)
            End Get
        End Property
    End Class

    Public Class ManagementObject
        Inherits ManagementBaseObject

        ''' <summary>The classes served here have no methods.</summary>
        Public Function InvokeMethod(methodName As String, inParameters As ManagementBaseObject, options As Object) As ManagementBaseObject
            Throw New ManagementException(ManagementStatus.NotSupported, methodName)
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits ReadOnlyCollection(Of ManagementObject)

        Friend Sub New(oggetti As IList(Of ManagementObject))
            MyBase.New(oggetti)
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Implements IDisposable

        Private ReadOnly scope As ManagementScope
        Private ReadOnly query As ObjectQuery

        Public Sub New(scope As ManagementScope, query As ObjectQuery, Optional options As EnumerationOptions = Nothing)
            Me.scope = scope
            Me.query = query
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            scope.Connect()
            Dim m = Regex.Match(query.QueryString, "^\s*SELECT\s+\*\s+FROM\s+(\w+)(\s+WHERE\s+(\w+)\s*=\s*('([^']*)'|(\w+)))?\s*$", RegexOptions.IgnoreCase)
            If Not m.Success Then Throw New ManagementException(ManagementStatus.InvalidQuery, query.QueryString)
            Dim oggetti As IEnumerable(Of ManagementObject) = Istanze(m.Groups(1).Value)
            If m.Groups(2).Success Then
                oggetti = oggetti.Where(Function(o) String.Equals(Convert.ToString(o(m.Groups(3).Value)), m.Groups(5).Value & m.Groups(6).Value, StringComparison.OrdinalIgnoreCase))
            End If
            Return New ManagementObjectCollection(oggetti.ToList())
        End Function

        Private Shared Function Istanze(classe As String) As IEnumerable(Of ManagementObject)
            Select Case classe.ToLowerInvariant()
                Case "win32_operatingsystem"
                    Dim rilascio = If(File.Exists("/etc/os-release"), File.ReadLines("/etc/os-release").FirstOrDefault(Function(r) r.StartsWith("PRETTY_NAME=")), Nothing)
                    ' Each Win32_OperatingSystem object here has only Caption, Version and
                    ' CSDVersion, so reading any other property throws NotFound, although the
                    ' Windows class defines many more.
                    Return {Oggetto("Caption", If(rilascio?.Substring(12).Trim(""""c), Environment.OSVersion.VersionString),
                                    "Version", Environment.OSVersion.Version.ToString(), "CSDVersion", Nothing)}
                Case "win32_processor"
                    Return File.ReadLines("/proc/cpuinfo").Where(Function(r) r.StartsWith("model name")).Select(Function(r) r.Substring(r.IndexOf(":"c) + 1).Trim()).
                        Distinct().Select(Function(n) Oggetto("Name", n))
                Case "win32_networkadapterconfiguration"
                    Return NetworkInterface.GetAllNetworkInterfaces().Where(Function(n) n.NetworkInterfaceType <> NetworkInterfaceType.Loopback).Select(
                        Function(n)
                            Dim ip = n.GetIPProperties().UnicastAddresses.Select(Function(a) a.Address.ToString()).ToArray()
                            Dim mac = String.Join(":", n.GetPhysicalAddress().GetAddressBytes().Select(Function(b) b.ToString("X2")))
                            Return Oggetto("IPEnabled", ip.Length > 0, "IPAddress", If(ip.Length > 0, ip, Nothing), "MACAddress", If(mac = "", Nothing, mac))
                        End Function)
                Case "win32_bios"
                    Dim versione = Dmi("bios_version")
                    Return {Oggetto("SMBIOSBIOSVersion", versione, "Version", versione)}
                Case "win32_computersystem"
                    ' A machine in no domain sees its own name as the user's domain: a standalone workstation (0).
                    Return {Oggetto("DomainRole", If(String.Equals(Environment.UserDomainName, Environment.MachineName, StringComparison.OrdinalIgnoreCase), 0, 1))}
                Case "win32_logicaldisk"
                    ' Paths of C:\ reach "/" here (MONO_IOMAP), so the root file system is C:.
                    Return DriveInfo.GetDrives().Where(Function(d) d.IsReady).Select(
                        Function(d) Oggetto("DeviceID", If(d.Name = "/", "C:", d.Name), "FreeSpace", CULng(d.TotalFreeSpace)))
                Case "win32_quickfixengineering"
                    ' Windows hotfixes: none on this machine.
                    Return {}
            End Select
            Throw New ManagementException(ManagementStatus.InvalidClass, classe)
        End Function

        Private Shared Function Oggetto(ParamArray nomiValori As Object()) As ManagementObject
            Dim o As New ManagementObject()
            For i = 0 To nomiValori.Length - 1 Step 2
                o.Proprieta(CStr(nomiValori(i))) = nomiValori(i + 1)
            Next
            Return o
        End Function

        ''' <summary>A firmware value the kernel exposes, "" where it does not or it cannot be read.</summary>
        Private Shared Function Dmi(nome As String) As String
            Try
                Return File.ReadAllText("/sys/class/dmi/id/" & nome).Trim()
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Return ""
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
