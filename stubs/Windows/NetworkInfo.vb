' Stand-in for NetworkInfo's call of SendARP (iphlpapi), which Mono lacks: the MAC address of an
' IPv4 address from this machine's neighbour table, or from the interface that holds the address.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices

Public Class NetworkInfo
    ''' <summary>
    ''' DestIP holds the address's four bytes in address order. With Buffer IntPtr.Zero only
    ''' Length is set; otherwise Length bytes of the MAC address are copied into Buffer. Returns 0
    ''' when the address was found.
    ''' </summary>
    Public Function GetMacAddress(ByVal DestIP As Integer, ByRef Length As Integer, ByVal Buffer As IntPtr, ByVal Index As Integer) As Integer
        Dim bytMac() As Byte = FindMac(New IPAddress(BitConverter.GetBytes(DestIP)))
        If bytMac Is Nothing Then
            Length = 0
            Return 1
        End If
        If Buffer = IntPtr.Zero Then
            Length = bytMac.Length
        Else
            Marshal.Copy(bytMac, 0, Buffer, Math.Min(Length, bytMac.Length))
        End If
        Return 0
    End Function

    Private Function FindMac(ByVal Address As IPAddress) As Byte()
        If IO.File.Exists("/proc/net/arp") Then
            For Each strLine As String In IO.File.ReadAllLines("/proc/net/arp")
                Dim colParts() As String = strLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If colParts.Length > 3 AndAlso colParts(0) = Address.ToString Then
                    Return PhysicalAddress.Parse(colParts(3).Replace(":", "-").ToUpper).GetAddressBytes
                End If
            Next
        End If
        For Each objInterface As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
            For Each objAddress As UnicastIPAddressInformation In objInterface.GetIPProperties.UnicastAddresses
                If objAddress.Address.Equals(Address) Then Return objInterface.GetPhysicalAddress.GetAddressBytes
            Next
        Next
        Return Nothing
    End Function
End Class
