Public Class StuCfg

    'class variables
    Private mstrCase As String
    Private mstrComputerName As String
    Private mwsh As New WshNetwork
    Private mstrLogo As String
    Private mstrSchoolName As String
    Dim mstrSchoolInitials As String
    Dim mstrCommand As String
    Public MsgLog As ArrayList
    Public Time As DateTime


    ''' <summary>
    ''' "COPY" is matched case-sensitively. It copies logs only when General.Synchronous is False
    ''' and returns 1 either way.
    ''' </summary>
    Public Function ExecuteCommand(ByVal strCommand As String) As Integer
        Dim strDirectory As String
        Dim lngCnt As Long

        'Checking if command is to copy files for the archive - new
        If strCommand.Equals("COPY") Then
            If General.Synchronous = False Then
                CopyLogFile()
            End If
            ExecuteCommand = 1
            Exit Function
        End If

        ' Any other command makes sure the logs folder that COPY copies into is there.
        strDirectory = General.UNCPath(General.TempLocation & "logs")
        'don’t want this to become a recursive call
        lngCnt = Len(Dir(strDirectory, vbDirectory))

        'sanity check for the if statements
        Dim intcount As Integer
        intcount = 0

        ' intcount makes these two checks exclusive, so at most one of them acts.
        If (lngCnt = 0 And intcount = 0) Then IO.Directory.CreateDirectory(strDirectory) : intcount = 1
        If (lngCnt <> 0 And intcount = 0) Then intcount = 1
        Return 0

    End Function

    ''' <summary>
    ''' For each flag, logfile1 and logfile2, that reads exactly "true", the same source log is
    ''' copied over the destination and the flag is set to "false".
    ''' </summary>
    Private Sub CopyLogFile()
        'Checks to see if the log file exists before copying

        Dim strSourcePath As String = Configuration.Settings.SettingDirectoryLocations.Temp & "\" & General.CredentialsID & "\" & General.CredentialsID & "_log.txt"
        Dim strDestinationPath As String = General.UNCPath(General.TempLocation & "logs\" & General.CredentialsID & "_log.txt")
        Dim strRegKey As String
        Dim strSubKeys() As String = {"logfile1", "logfile2"}
        Dim I As Integer
        Dim path As String = System.IO.Path.GetDirectoryName(strDestinationPath)

        'Determine how many log files to copy (multiple installations are supported)
        For I = 0 To strSubKeys.Length - 1
            strRegKey = strSubKeys(I)

            If RegKey("LOCAL_MACHINE", "Software\Northwind Labs\EVLEVAN_Registration", strRegKey, "") = "true" Then
                'Check path length for my sanity
                If path.Length > 2 Then
                    'Make sure the directory is present & destined for congfiguration files
                    If System.IO.Directory.Exists(path) Then
                        ' The flag is cleared here, before the copy, so it reads "false" even if
                        ' the copy below throws.
                        SetRegKey("LOCAL_MACHINE", "Software\Northwind Labs\EVLEVAN_Registration", strRegKey, "false")
                    Else
                        ' If the destination directory is missing, the flag stays "true" and the
                        ' copy is tried again on a later run.
                        Continue For
                    End If
                End If

                If Not System.IO.File.Exists(strSourcePath) Then
                    'Clear registry key that indicates log file exists
                    SetRegKey("LOCAL_MACHINE", "Software\Northwind Labs\EVLEVAN_Registration", strRegKey, "false")
                    Continue For
                End If

                ' A path of two characters or fewer, such as "C:", is copied without checking the
                ' directory.
                If path.Length > 2 Then
                    If System.IO.Directory.Exists(path) Then
                        System.IO.File.Copy(strSourcePath, strDestinationPath, True)
                    End If
                Else
                    System.IO.File.Copy(strSourcePath, strDestinationPath, True)
                End If

                'Clear registry key that indicates log file exists
                SetRegKey("LOCAL_MACHINE", "Software\Northwind Labs\EVLEVAN_Registration", strRegKey, "false")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads a registry string under the hive named as in "LOCAL_MACHINE" or "CURRENT_USER";
    ''' Default when it is missing.
    ''' </summary>
    Private Function RegKey(ByVal Hive As String, ByVal Key As String, ByVal ValueName As String, ByVal [Default] As String) As String
        Dim strValue As String = General.ReadRegStr(HiveFromName(Hive), Key, ValueName)
        Return If(strValue = "", [Default], strValue)
    End Function

    Private Sub SetRegKey(ByVal Hive As String, ByVal Key As String, ByVal ValueName As String, ByVal Value As String)
        General.WriteRegStr(HiveFromName(Hive), Key, ValueName, Value, True)
    End Sub

    Private Function HiveFromName(ByVal Hive As String) As Microsoft.Win32.RegistryHive
        Return [Enum].Parse(GetType(Microsoft.Win32.RegistryHive), Hive.Replace("HKEY_", "").Replace("_", ""), True)
    End Function

End Class

Namespace Configuration.Settings
    Public Class SettingDirectoryLocations
        ''' <summary>
        ''' The local temporary folder, without a trailing separator.
        ''' </summary>
        Public Shared ReadOnly Property Temp() As String
            Get
                Return IO.Path.GetTempPath.TrimEnd(IO.Path.DirectorySeparatorChar)
            End Get
        End Property
    End Class
End Namespace
