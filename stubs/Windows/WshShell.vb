' Stand-in for the Windows Script Host's WScript.Shell COM class, which Mono lacks: shortcuts and
' environment strings.
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")>
Public Class WshShell
    Public Function CreateShortcut(ByVal PathLink As String) As WshShortcut
        Return New WshShortcut With {.FullName = PathLink}
    End Function

    ''' <summary>
    ''' Text with each %NAME% replaced by that environment variable.
    ''' </summary>
    Public Function ExpandEnvironmentStrings(ByVal Text As String) As String
        Return Environment.ExpandEnvironmentVariables(Text)
    End Function
End Class

''' <summary>
''' A shortcut to a file; Save writes it where FullName says, as text lines of its settings.
''' </summary>
Public Class WshShortcut
    Public Property FullName As String
    Public Property TargetPath As String = ""
    Public Property WorkingDirectory As String = ""
    Public Property WindowStyle As Integer = 1

    Public Sub Save()
        IO.File.WriteAllLines(FullName, {"[Shortcut]", "TargetPath=" & TargetPath, "WorkingDirectory=" & WorkingDirectory, "WindowStyle=" & WindowStyle})
    End Sub
End Class
