Imports System.Management

' Compile-level declarations only, so that BlogRT builds before the inventory work (issue 13)
' lands: that work replaces these with the real WMI and registry reads. Nothing started by
' Sub Main calls them.

Public Class clsInfos
    Public SO As String
    Public SP As String
    Public IPS As String
    Public MAC As String
    Public BIOS_Version As String
End Class

Public Class InstalledProgram
    Public Property DisplayName As String
    Public Property Version As String
    Public Property IsUpdate As Boolean
    Public Property Group As String
    Public Property Installed As String
    Public Property Vendor As String
    Public Property InstallLocation As String

    Public Shared Function GetInstalledPrograms(m As String, includeUpdates As Boolean) As List(Of InstalledProgram)
        Throw New NotImplementedException("issue 13")
    End Function

    Public Shared Function GetHardware(m As String) As List(Of InstalledProgram)
        Throw New NotImplementedException("issue 13")
    End Function
End Class

Partial Public Class Main
    Private Shared Sub EseguiWmiQuery(scope As ManagementScope, query As ObjectQuery, nome As String, azione As Action(Of ManagementObject), timeoutSecondi As Integer)
        Throw New NotImplementedException("issue 13")
    End Sub

    Private Shared Sub FillInfoFromOperatingSystem(mObj As ManagementObject, info As clsInfos)
        Throw New NotImplementedException("issue 13")
    End Sub

    Private Shared Sub FillInfoFromProcessor(mObj As ManagementObject, info As clsInfos)
        Throw New NotImplementedException("issue 13")
    End Sub

    Private Shared Sub FillInfoFromNetworkAdapter(mObj As ManagementObject, info As clsInfos)
        Throw New NotImplementedException("issue 13")
    End Sub

    Private Shared Sub FillInfoFromBios(mObj As ManagementObject, info As clsInfos)
        Throw New NotImplementedException("issue 13")
    End Sub

    Private Shared Sub FillNtfsPermissionsFromSecuritySetting(scope As ManagementScope, fileSetting As ManagementObject, permissions As Dictionary(Of String, List(Of String)))
        Throw New NotImplementedException("issue 13")
    End Sub

    Private Shared Function CaricaInfoDisco(m As String) As Long
        Return CaricaInfoDisco(m, "", "")
    End Function
End Class
