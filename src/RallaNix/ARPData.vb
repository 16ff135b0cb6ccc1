Imports Microsoft.Win32
Imports System.Net.NetworkInformation

''' <summary>
''' Filled on construction from the registry and the ARP cache. MacAddresses stays Nothing until
''' GetMacAddresses is called.
''' </summary>
Public Class ARPData
    Public ActiveComputers As ArrayList
    Private mintCount As Integer
    Public MacAddresses As ArrayList

    'class constructor
    Sub New(ByVal lngListOnlyType As Integer)
        ActiveComputers = New ArrayList
        RunARPcache(lngListOnlyType)
    End Sub
    Private Sub RunARPcache(ByVal lngListOnlyType As Integer)
        Dim Key As String
        Dim Parts() As String
        Dim HostIP As String, TheIP As System.Net.IPAddress
        Dim ID As Guid
        Dim TempHost As Host
        Dim R As RegistryKey
        Select Case lngListOnlyType
            Case 0 'all
                Key = "SYSTEM\CurrentControlSet\Services\VxD\RTL8029\Parameters"
            Case 1  'students only
                Key = "SYSTEM\CurrentControlSet\Services\VxD\AFD2940\Parameters"
                Parts = Split(GetSetting("EVLEVANBroadcast", "Settings", "NIC", "02004100"), "|")
            Case 2  'faculty/staff only
                Key = "SYSTEM\CurrentControlSet\Services\VxD\AFD2940x\Parameters"
                Parts = Split(GetSetting("EVLEVANBroadcast", "Settings", "NIC", "02004100"), "|")
        End Select
        R = Registry.LocalMachine.OpenSubKey(Key)
        If R Is Nothing Then
            'string value not found
        Else
            Dim ARPCache As String = R.GetValue("ARPCache", "No ARP Cache key")
            R.Close()
            ' Without a cached interface GUID there is no network to list.
            If ARPCache.IndexOf("{") < 0 Then Exit Sub
            Dim strGUID As String
            ' This takes the 36 characters after the first "{". That is a GUID in hyphenated form
            ' without braces: 8-4-4-4-12 gives 32 hex digits plus 4 hyphens.
            strGUID = ARPCache.Substring((ARPCache.IndexOf("{") + 1), 36)
            ID = New Guid(strGUID)
            ' The braces are added back so the string matches the interface subkey name.
            Key = "SYSTEM\CurrentControlSet\Services\Tcpip\Parameters\Interfaces\{" & ID.ToString & "}"
            R = Registry.LocalMachine.OpenSubKey(Key)
            If R Is Nothing Then Exit Sub
            HostIP = R.GetValue("IPAddress", "No registered IP information")
            R.Close()
            TheIP = System.Net.IPAddress.Parse(HostIP)
            ' A new list is created so results from an earlier run are not kept.
            HostResults = New ArrayList
            InitializePartialNetwork(TheIP)
            GetARPCache(ActiveComputers, mintCount)
        End If
    End Sub
    ''' <summary>
    ''' This adds one MAC string per HostResults entry, in the same order. If HostResults is Nothing
    ''' or empty, MacAddresses is left empty.
    ''' </summary>
    Public Sub GetMacAddresses()
        MacAddresses = New ArrayList
        Dim I As Integer
        If RallaNix.General.HostResults Is Nothing Then
        Else
            If RallaNix.General.HostResults.Count = 0 Then
                'no active computers have been defined
            Else
                For I = 0 To RallaNix.General.HostResults.Count - 1
                    Dim ip As System.Net.IPAddress = System.Net.IPAddress.Parse(CType(RallaNix.General.HostResults(I), Host).IP)
                    ' Only the first four address bytes are read, so this suits IPv4. They are
                    ' kept in the same byte order as the address.
                    Dim intAddress As Int32 = System.BitConverter.ToInt32(ip.GetAddressBytes, 0)
                    Dim intLength As System.Int32 = 0
                    Dim objNetworkInfo As New NetworkInfo
                    Dim st As New System.Text.StringBuilder
                    'Gets the length of the buffer by passing a 0 as intAddress
                    objNetworkInfo.GetMacAddress(intAddress, intLength, IntPtr.Zero, MacAddresses.Count)
                    'Creates the buffer
                    Dim buff As IntPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(intLength)
                    'Gets the mac address
                    objNetworkInfo.GetMacAddress(intAddress, intLength, buff, MacAddresses.Count)
                    'allocates an array of the proper length
                    Dim abytInfo(intLength) As Byte
                    'Marshals the buffer to the array
                    System.Runtime.InteropServices.Marshal.Copy(buff, abytInfo, 0, intLength)
                    System.Runtime.InteropServices.Marshal.FreeCoTaskMem(buff)
                    'appends the values to the stringbuilder and returns a string value
                    For X As Integer = 0 To intLength - 1
                        ' Two hex digits each, so 0x0A becomes "0a".
                        st.AppendFormat("{0:x2}-", abytInfo(X))
                    Next
                    ' This drops the trailing hyphen, so "00-1a-" becomes "00-1a".
                    If st.Length > 0 Then st.Remove((st.Length - 1), 1)
                    MacAddresses.Add(st.ToString)
                Next I
            End If
        End If
    End Sub

End Class
