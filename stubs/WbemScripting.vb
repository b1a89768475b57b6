' Stand-in for Windows Management Instrumentation (WMI), which Mono has no COM to reach.
' Compiled in only where the build is not on Windows; serves Module1's one query,
' the network adapters that have a MAC address, from this machine's real interfaces.
Imports System.Net.NetworkInformation

Module WbemScripting
    Public Function GetObject(ByVal PathName As String) As Object
        If PathName = "winmgmts:" Then Return New SWbemServices
        Return Interaction.GetObject(PathName)
    End Function
End Module

Public Class SWbemServices
    Public Function ExecQuery(ByVal strQuery As String) As Object
        If strQuery <> "SELECT * FROM Win32_NetworkAdapter WHERE MACAddress IS NOT NULL" Then
            Throw New NotSupportedException(strQuery)
        End If
        Dim colAdapters As New List(Of Win32_NetworkAdapter)
        For Each nic In NetworkInterface.GetAllNetworkInterfaces()
            Dim bytes = nic.GetPhysicalAddress().GetAddressBytes()
            If bytes.Length > 0 Then
                colAdapters.Add(New Win32_NetworkAdapter With {
                    .MACAddress = String.Join(":", bytes.Select(Function(b) b.ToString("X2"))),
                    .Name = nic.Description})
            End If
        Next
        Return colAdapters
    End Function
End Class

Public Class Win32_NetworkAdapter
    Public Property MACAddress As String
    Public Property Name As String
End Class
