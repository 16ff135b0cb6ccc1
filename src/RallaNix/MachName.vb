Public Class MachName
    ' CONVERTED FROM LoadComputerName SUB from V7
    '
    ' "GetComputerName is a Kernel32 Win32 API function
    ' This funciton allows you to find the computer name.
    '
    ' READ MORE ABOUT GetComputerName in MSDN library
    Public Function ReadName() As String
        Dim strBuffer As String = Space(2000)
        Dim lngNameLen As Integer = Len(strBuffer)
        ' The length passed is 16: the NetBIOS name limit of 15 and the terminator. The value left
        ' after the call decides how much of the buffer is returned; a failed call gives "".
        lngNameLen = 16
        Dim lngResult As Integer = GetComputerName(strBuffer, lngNameLen)
        If lngResult = 0 Then Return ""
        Return strBuffer.Substring(0, lngNameLen)
    End Function
    Public Sub New()
        ReadName()
    End Sub
End Class
