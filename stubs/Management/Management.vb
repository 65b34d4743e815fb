' Stand-in for System.Management: only what CheckAndRegist.getFirstNetworkAdapters calls. The
' query for Win32_NetworkAdapterConfiguration is answered from this machine's own network
' interfaces through System.Net.NetworkInformation, adapters with a MAC address only.
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Namespace System.Management

    Public Class ManagementObjectSearcher
        Private ReadOnly queryString As String

        Public Sub New(ByVal queryString As String)
            Me.queryString = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim result As New ManagementObjectCollection
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                Dim mac As Byte() = nic.GetPhysicalAddress().GetAddressBytes()
                If mac.Length = 0 Then Continue For
                Dim ips As New List(Of String), masks As New List(Of String)
                For Each ua As UnicastIPAddressInformation In nic.GetIPProperties().UnicastAddresses
                    If ua.Address.AddressFamily = AddressFamily.InterNetwork Then
                        ips.Add(ua.Address.ToString())
                        masks.Add(If(ua.IPv4Mask Is Nothing, "", ua.IPv4Mask.ToString()))
                    End If
                Next
                Dim mo As New ManagementObject
                mo.values("IPEnabled") = nic.OperationalStatus = OperationalStatus.Up AndAlso ips.Count > 0
                mo.values("IPAddress") = ips.ToArray()
                mo.values("IPSubnet") = masks.ToArray()
                mo.values("MacAddress") = BitConverter.ToString(mac).Replace("-", ":")
                result.Add(mo)
            Next
            Return result
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
    End Class

    Public Class ManagementObject
        Friend ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Return values(propertyName)
            End Get
        End Property
    End Class
End Namespace
