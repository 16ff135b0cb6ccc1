' Stand-ins for the Windows DLL calls GetComputerName (kernel32) and InternetGetConnectedState
' (wininet), which Mono lacks. Each does the same work from what .NET sees of this machine.
Imports System.Net.NetworkInformation

Public Module NativeMethods
    ''' <summary>
    ''' Puts the machine's NetBIOS name (at most 15 characters) at the start of lpBuffer and sets
    ''' nSize to its length; returns nonzero. When nSize leaves no room for the name and its
    ''' terminator, it returns 0 and sets nSize to the size needed.
    ''' </summary>
    Public Function GetComputerName(ByRef lpBuffer As String, ByRef nSize As Integer) As Integer
        Dim strName As String = Environment.MachineName
        If strName.Length > 15 Then strName = strName.Substring(0, 15)
        If nSize < strName.Length + 1 Then nSize = strName.Length + 1 : Return 0
        lpBuffer = strName & Mid(lpBuffer, strName.Length + 1)
        nSize = strName.Length
        Return 1
    End Function

    Public Const INTERNET_CONNECTION_MODEM As Integer = 1
    Public Const INTERNET_CONNECTION_LAN As Integer = 2

    ''' <summary>
    ''' True when a network interface other than loopback is up; lpdwFlags tells whether that is a
    ''' LAN or a dial-up (PPP) connection.
    ''' </summary>
    Public Function InternetGetConnectedState(ByRef lpdwFlags As Integer, ByVal dwReserved As Integer) As Boolean
        lpdwFlags = 0
        For Each objInterface As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces
            If objInterface.OperationalStatus <> OperationalStatus.Up Then Continue For
            Select Case objInterface.NetworkInterfaceType
                Case NetworkInterfaceType.Loopback
                Case NetworkInterfaceType.Ppp
                    lpdwFlags = lpdwFlags Or INTERNET_CONNECTION_MODEM
                Case Else
                    lpdwFlags = lpdwFlags Or INTERNET_CONNECTION_LAN
            End Select
        Next
        Return lpdwFlags <> 0
    End Function
End Module

''' <summary>
''' Stand-in for the Windows Script Host's WshNetwork COM class; no member of it is called.
''' </summary>
Public Class WshNetwork
End Class
