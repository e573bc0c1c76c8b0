Imports System.Management
Imports Microsoft.Win32

''' <summary>
''' Machine values PrendiInfoMacchina gathers from WMI for ScriviInfoWindows.
''' </summary>
Public Class clsInfos
    Public SO As String
    ''' <summary>
    ''' Version and CSDVersion are joined by a space and trimmed, so an empty CSDVersion leaves just
    ''' the version, for example "10.0.19045".
    ''' </summary>
    Public SP As String
    Public CPU As String
    ''' <summary>
    ''' Accumulates over every adapter passed to FillInfoFromNetworkAdapter, entries joined by "; ".
    ''' It starts as Nothing, which VB compares equal to "", so the filter there drops it.
    ''' </summary>
    Public IPS As String
    Public MAC As String
    ''' <summary>
    ''' Filled from SMBIOSBIOSVersion, or from Version when that is missing.
    ''' </summary>
    Public BIOS_Version As String
End Class

''' <summary>
''' One line of the inventory: an installed program or update (Uninstall registry keys), or a
''' service or device (Services and Enum keys of the machine's registry).
''' </summary>
Public Class InstalledProgram
    Public Property DisplayName As String
    Public Property Version As String
    ''' <summary>
    ''' Only GetInstalledPrograms can set this; GetHardware entries always keep False.
    ''' </summary>
    Public Property IsUpdate As Boolean
    ''' <summary>
    ''' Holds the parent's name for an update and is empty for an ordinary program. For hardware it
    ''' holds "Services", or the device Class, or the bus name.
    ''' </summary>
    Public Property Group As String
    ''' <summary>
    ''' Raw InstallDate text from the registry, unformatted; always empty for hardware.
    ''' </summary>
    Public Property Installed As String
    Public Property Vendor As String
    Public Property InstallLocation As String

    ''' <summary>
    ''' Both the native and the 32-bit views are read and nothing is deduplicated, so a program
    ''' registered in both appears twice.
    ''' </summary>
    Private Shared ReadOnly ChiaviUninstall As String() = {"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall",
                                                           "SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall"}

    ''' <summary>The HKLM hive of machine m: the local one for this machine, else the remote registry.</summary>
    Private Shared Function Radice(m As String) As RegistryKey
        ' A blank name or this machine's own name, in any case, uses the local hive with no remote
        ' connection.
        If String.IsNullOrWhiteSpace(m) OrElse String.Equals(m.Trim(), Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then Return Registry.LocalMachine
        Return RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, m.Trim())
    End Function

    ''' <summary>
    ''' Each Uninstall entry with a DisplayName; an entry with a parent (ParentKeyName) or a
    ''' ReleaseType of update/hotfix is an update, listed only with includeUpdates, its group the
    ''' parent's name.
    ''' </summary>
    Public Shared Function GetInstalledPrograms(m As String, includeUpdates As Boolean) As List(Of InstalledProgram)
        Dim lista As New List(Of InstalledProgram)
        For Each percorso In ChiaviUninstall
            ' OpenSubKey returns Nothing for a path that does not exist, so a missing view such as
            ' WOW6432Node on 32-bit Windows is skipped.
            Using chiave = Radice(m).OpenSubKey(percorso)
                If chiave Is Nothing Then Continue For
                For Each nome In chiave.GetSubKeyNames()
                    Using sk = chiave.OpenSubKey(nome)
                        ' The ?. covers a subkey that cannot be opened. A Nothing key gives an
                        ' empty display, and OrElse then skips the entry before sk is dereferenced
                        ' on the next line.
                        Dim display As String = IfNull(sk?.GetValue("DisplayName"), "")
                        If display = "" OrElse IfNull(sk.GetValue("SystemComponent"), "0") = "1" Then Continue For
                        Dim tipo As String = IfNull(sk.GetValue("ReleaseType"), "")
                        ' ParentDisplayName is preferred, and ParentKeyName is used only when it
                        ' is absent.
                        Dim parent As String = IfNull(sk.GetValue("ParentDisplayName"), IfNull(sk.GetValue("ParentKeyName"), ""))
                        ' The match is case-sensitive. A ReleaseType of "Security Update" counts
                        ' as an update through Contains, while "Hotfix" must match exactly.
                        Dim isUpd As Boolean = parent <> "" OrElse tipo.Contains("Update") OrElse tipo = "Hotfix"
                        If isUpd AndAlso Not includeUpdates Then Continue For
                        lista.Add(New InstalledProgram With {.DisplayName = display, .Version = IfNull(sk.GetValue("DisplayVersion"), ""),
                            .IsUpdate = isUpd, .Group = parent, .Installed = IfNull(sk.GetValue("InstallDate"), ""),
                            .Vendor = IfNull(sk.GetValue("Publisher"), ""), .InstallLocation = IfNull(sk.GetValue("InstallLocation"), "")})
                    End Using
                Next
            End Using
        Next
        ' The order follows the native view, then the 32-bit view, each in registry subkey order.
        Return lista
    End Function

    ''' <summary>
    ''' Services (Services keys of type own/shared process, group "Services") and devices (Enum
    ''' instances with a description, group their Class, version from their driver's key).
    ''' </summary>
    Public Shared Function GetHardware(m As String) As List(Of InstalledProgram)
        Dim lista As New List(Of InstalledProgram)
        Dim hklm As RegistryKey = Radice(m)
        Using servizi = hklm.OpenSubKey("SYSTEM\CurrentControlSet\Services")
            ' A missing Services key yields an empty name list instead of a null dereference.
            For Each nome In If(servizi?.GetSubKeyNames(), New String() {})
                Using sk = servizi.OpenSubKey(nome)
                    ' Type 16 (own process) or 32 (shared process) survives the mask 0x30. Drivers
                    ' such as Type 1 give 0 and are skipped, and so does a service with no Type
                    ' value.
                    If sk Is Nothing OrElse (CInt(IfNull(sk.GetValue("Type"), "0")) And &H30) = 0 Then Continue For
                    ' Falls back to the subkey name when DisplayName is missing or empty.
                    lista.Add(New InstalledProgram With {.DisplayName = Testo(sk.GetValue("DisplayName"), nome), .Version = "",
                        .Group = "Services", .Installed = "", .Vendor = "", .InstallLocation = IfNull(sk.GetValue("ImagePath"), "")})
                End Using
            Next
        End Using
        ' Enum is walked three levels deep: bus, then device, then instance.
        Using enumKey = hklm.OpenSubKey("SYSTEM\CurrentControlSet\Enum")
            For Each bus In If(enumKey?.GetSubKeyNames(), New String() {})
                Using busKey = enumKey.OpenSubKey(bus)
                    For Each dev In busKey.GetSubKeyNames()
                        Using devKey = busKey.OpenSubKey(dev)
                            For Each ist In devKey.GetSubKeyNames()
                                Using sk = devKey.OpenSubKey(ist)
                                    ' FriendlyName wins over DeviceDesc, and an instance with
                                    ' neither is not listed.
                                    Dim desc As String = Testo(sk.GetValue("FriendlyName"), Testo(sk.GetValue("DeviceDesc"), ""))
                                    If desc = "" Then Continue For
                                    ' Driver holds a path relative to Control\Class, and the
                                    ' driver's version is read from that key.
                                    Dim driver As String = IfNull(sk.GetValue("Driver"), "")
                                    Dim versione As String = ""
                                    If driver <> "" Then
                                        Using dk = hklm.OpenSubKey("SYSTEM\CurrentControlSet\Control\Class\" & driver)
                                            ' A missing class key or DriverVersion leaves the
                                            ' version empty.
                                            versione = IfNull(dk?.GetValue("DriverVersion"), "")
                                        End Using
                                    End If
                                    ' Without a Class value the bus name, for example "USB",
                                    ' becomes the group.
                                    lista.Add(New InstalledProgram With {.DisplayName = desc, .Version = versione, .Group = IfNull(sk.GetValue("Class"), bus),
                                        .Installed = "", .Vendor = Testo(sk.GetValue("Mfg"), ""), .InstallLocation = ""})
                                End Using
                            Next
                        End Using
                    Next
                End Using
            Next
        End Using
        Return lista
    End Function

    ''' <summary>A registry text, without the "@file.inf,%name%;" resource prefix Windows puts before it.</summary>
    Private Shared Function Testo(valore As Object, predefinito As String) As String
        Dim s As String = IfNull(valore, "")
        If s = "" Then Return predefinito
        ' With no ";" LastIndexOf gives -1, so +1 keeps the whole text. "@x.inf,%d%;Audio" gives
        ' "Audio". Text that itself contains ";" keeps only what follows the last one.
        Return s.Substring(s.LastIndexOf(";"c) + 1)
    End Function
End Class

Partial Public Class Main
    Private Shared Sub FillInfoFromOperatingSystem(mObj As ManagementObject, info As clsInfos)
        info.SO = IfNull(mObj("Caption"), "").Trim()
        ' The Trim removes the trailing space left when CSDVersion is empty.
        info.SP = (IfNull(mObj("Version"), "") & " " & IfNull(mObj("CSDVersion"), "")).Trim()
    End Sub

    Private Shared Sub FillInfoFromProcessor(mObj As ManagementObject, info As clsInfos)
        info.CPU = IfNull(mObj("Name"), "").Trim()
    End Sub

    ''' <summary>Each IP-enabled adapter adds its addresses and MAC, separated by "; ".</summary>
    Private Shared Sub FillInfoFromNetworkAdapter(mObj As ManagementObject, info As clsInfos)
        ' TryCast gives Nothing when IPAddress is null or not a string array. IPS then stays as it
        ' was.
        Dim ips = TryCast(mObj("IPAddress"), String())
        If ips IsNot Nothing Then info.IPS = String.Join("; ", {info.IPS}.Concat(ips).Where(Function(x) x <> ""))
        ' The MAC is appended even for an adapter without addresses, while an empty MAC leaves the
        ' field unchanged.
        info.MAC = String.Join("; ", {info.MAC, IfNull(mObj("MACAddress"), "")}.Where(Function(x) x <> ""))
    End Sub

    Private Shared Sub FillInfoFromBios(mObj As ManagementObject, info As clsInfos)
        info.BIOS_Version = IfNull(mObj("SMBIOSBIOSVersion"), IfNull(mObj("Version"), "")).Trim()
    End Sub

    ''' <summary>
    ''' The allow entries of the file's DACL (GetSecurityDescriptor): trustee domain\name and the
    ''' rights of its access mask.
    ''' </summary>
    Private Shared Sub FillNtfsPermissionsFromSecuritySetting(scope As ManagementScope, fileSetting As ManagementObject, permissions As Dictionary(Of String, List(Of String)))
        ' The chain of null-conditional casts below turns any missing output, descriptor or DACL
        ' into an early exit.
        Dim outParams As ManagementBaseObject = fileSetting.InvokeMethod("GetSecurityDescriptor", Nothing, Nothing)
        Dim descriptor = TryCast(outParams?("Descriptor"), ManagementBaseObject)
        Dim dacl = TryCast(descriptor?("DACL"), ManagementBaseObject())
        If dacl Is Nothing Then Exit Sub
        For Each ace As ManagementBaseObject In dacl
            ' AceType 0 is access-allowed. Deny and audit entries are ignored, so the result lists
            ' granted rights only.
            If Convert.ToInt32(ace("AceType")) <> 0 Then Continue For
            Dim trustee = TryCast(ace("Trustee"), ManagementBaseObject)
            If trustee Is Nothing Then Continue For
            ' A missing Domain or Name becomes an empty string. The access mask is normalised by
            ' GetAccessMaskValue before being turned into right names.
            AddPermissionValue(permissions, BuildPermissionKey(IfNull(trustee("Domain"), ""), IfNull(trustee("Name"), "")),
                               TraduciPermessiNtfs(GetAccessMaskValue(ace("AccessMask"))))
        Next
    End Sub
End Class
