Imports Microsoft.Win32

''' <summary>
''' Arrange must run first in each test because it sets the shared General fields that
''' ExecuteCommand reads.
''' </summary>
Public Class StuCfgTests
    Private Const FlagKey As String = "Software\Northwind Labs\EVLEVAN_Registration"
    Private strLogs As String

    ''' <summary>
    ''' Points the settings at a folder of this test's and writes the source log and both flags.
    ''' </summary>
    Private Function Arrange(ByVal WithSource As Boolean) As String
        ' A fresh CredentialsID makes the temp folder, the source folder and the log name unique
        ' to this test.
        General.CredentialsID = "t" & Guid.NewGuid.ToString("N")
        General.TempLocation = IO.Path.Combine(IO.Path.GetTempPath, General.CredentialsID) & IO.Path.DirectorySeparatorChar
        strLogs = IO.Path.Combine(General.TempLocation, "logs")
        IO.Directory.CreateDirectory(strLogs)
        ' The source log sits under the configured temp folder in a subfolder named after the ID,
        ' and the copy goes into the logs folder under TempLocation.
        Dim strSource As String = IO.Path.Combine(Configuration.Settings.SettingDirectoryLocations.Temp, General.CredentialsID)
        IO.Directory.CreateDirectory(strSource)
        If WithSource Then IO.File.WriteAllText(IO.Path.Combine(strSource, General.CredentialsID & "_log.txt"), "log")
        ' Both flags start as "true" so the tests can see COPY reset them to "false".
        Registry.LocalMachine.CreateSubKey(FlagKey).SetValue("logfile1", "true")
        Registry.LocalMachine.CreateSubKey(FlagKey).SetValue("logfile2", "true")
        Return IO.Path.Combine(strLogs, General.CredentialsID & "_log.txt")
    End Function

    Private Function Flag(ByVal Name As String) As String
        Return Registry.LocalMachine.OpenSubKey(FlagKey).GetValue(Name)
    End Function

    <Fact>
    Public Sub CopyCopiesTheLogAndClearsTheFlags()
        Dim strDest As String = Arrange(True)
        ' COPY returns 1 and copies the log's content unchanged.
        Assert.Equal(1, New StuCfg().ExecuteCommand("COPY"))
        Assert.Equal("log", IO.File.ReadAllText(strDest))
        Assert.Equal("false", Flag("logfile1"))
        Assert.Equal("false", Flag("logfile2"))
    End Sub

    <Fact>
    Public Sub CopyWithoutASourceStillClearsTheFlags()
        Dim strDest As String = Arrange(False)
        ' Even with no source log, COPY returns 1, creates no file and still clears the flags.
        Assert.Equal(1, New StuCfg().ExecuteCommand("COPY"))
        Assert.False(IO.File.Exists(strDest))
        Assert.Equal("false", Flag("logfile1"))
    End Sub

    <Fact>
    Public Sub AnyOtherCommandMakesTheLogsFolder()
        Arrange(False)
        ' The logs folder is deleted first so the test can show that a command other than COPY
        ' recreates it and returns 0.
        IO.Directory.Delete(strLogs)
        Assert.Equal(0, New StuCfg().ExecuteCommand("SYNC"))
        Assert.True(IO.Directory.Exists(strLogs))
    End Sub

    <Fact>
    Public Sub CopyInSynchronousModeCopiesNothing()
        Dim strDest As String = Arrange(True)
        ' Synchronous is shared, so Finally resets it for later tests; in this mode COPY still
        ' returns 1 but copies nothing and leaves the flags "true".
        General.Synchronous = True
        Try
            Assert.Equal(1, New StuCfg().ExecuteCommand("COPY"))
        Finally
            General.Synchronous = False
        End Try
        Assert.False(IO.File.Exists(strDest))
        Assert.Equal("true", Flag("logfile1"))
    End Sub
End Class
