Imports Microsoft.Win32

Public Class NetworkTests
    Private Const AdapterKey As String = "SYSTEM\CurrentControlSet\Services\VxD\RTL8029\Parameters"

    <Fact>
    Public Sub ARPDataListsTheLiveHostsOfTheSeededNetwork()
        ' Deleting the key with False does not throw when it is already absent, so the test starts
        ' from a known state; ARPData(0) must then find no hosts, both with the key missing and
        ' with it present but without an ARPCache value.
        Registry.LocalMachine.DeleteSubKeyTree(AdapterKey, False)
        Assert.Empty(New ARPData(0).ActiveComputers)
        Registry.LocalMachine.CreateSubKey(AdapterKey).Close()
        Assert.Empty(New ARPData(0).ActiveComputers)
        Dim ID As Guid = Guid.NewGuid
        Registry.LocalMachine.CreateSubKey(AdapterKey).SetValue("ARPCache", "{" & ID.ToString & "}")
        Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\Tcpip\Parameters\Interfaces\{" & ID.ToString & "}").SetValue("IPAddress", "127.0.0.1")
        Try
            Dim objARP As New ARPData(0)
            ' Under load a single ping may time out, so no one address is required.
            Assert.NotEmpty(objARP.ActiveComputers)
            Assert.All(objARP.ActiveComputers.Cast(Of String), Sub(ip) Assert.StartsWith("127.0.0.", ip))
            ' General.HostResults is shared state that the constructor fills; 254 is one entry per
            ' host address .1 through .254 of the seeded network.
            Assert.Equal(254, General.HostResults.Count)
            objARP.GetMacAddresses()
            ' GetMacAddresses must run after the constructor has filled HostResults, and it gives
            ' one MAC entry per host result.
            Assert.Equal(General.HostResults.Count, objARP.MacAddresses.Count)
        Finally
            ' Removing the key in Finally keeps a failed assertion from leaving the seeded adapter
            ' for later runs.
            Registry.LocalMachine.DeleteSubKeyTree(AdapterKey, False)
        End Try
    End Sub

    <Fact>
    Public Sub ReadNameIsTheMachineNameCutTo15()
        Dim strName As String = Environment.MachineName
        ' Math.Min keeps names shorter than 15 characters, such as "PC1", from making Substring
        ' throw.
        Assert.Equal(strName.Substring(0, Math.Min(15, strName.Length)), New MachName().ReadName())
    End Sub

    <Fact>
    Public Sub IsOnlineAnswersFromTheInterfaces()
        ' The expected answer comes from the live interfaces, so the test holds both online and
        ' offline, and IsOnline and IsConnected must agree with it.
        Dim boolUp As Boolean = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces.Any(
            Function(n) n.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up AndAlso n.NetworkInterfaceType <> Net.NetworkInformation.NetworkInterfaceType.Loopback)
        Assert.Equal(boolUp, General.IsOnline())
        Assert.Equal(boolUp, General.IsConnected())
    End Sub
End Class
