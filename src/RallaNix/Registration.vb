Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Loads a product's serial, machine code and activation code from the registry or an encrypted
''' license file, and decides whether the product is registered or still inside its trial. It also
''' shows the registration, nag and no-trial forms and builds serials and upload requests. Each
''' instance caches the three codes when it is constructed; IsRegistered and IsWithinTime re-read
''' storage on every call.
''' </summary>
Public Class Registration
    ''' <summary>
    ''' Registry key path under the chosen hive; every registry read and write in this class uses
    ''' this same subkey.
    ''' </summary>
    Private strRegistryLocation As String
    Private strProductName As String
    Private strURL As String
    Private objHive As Microsoft.Win32.RegistryHive
    Private strSerial As String
    Private strInstallCode As String
    Private strActivationCode As String
    ''' <summary>
    ''' Holds a ProductEnum value as a plain Integer. SelfRegister hands it to the registration
    ''' form.
    ''' </summary>
    Private objProductEnum As Integer
    ''' <summary>
    ''' Minimum acceptable serial version. IsRegistered treats a serial whose decoded version is
    ''' above zero but below this value as unregistered; the first constructor leaves it at 0, which
    ''' turns that check off.
    ''' </summary>
    Private dblVersion As Double
    ''' <summary>
    ''' Full path of License.dat in the first folder that passed the write test, or empty if neither
    ''' folder passed. With an empty path, File.Exists fails, so the license-file lookups are
    ''' skipped.
    ''' </summary>
    Private strRegFilePath As String = ""
    Private boolDisableConsultantReg As Boolean = False
    ''' <summary>
    ''' Maps an upper-cased Windows domain name to the product names that count as registered for
    ''' any user of that domain.
    ''' </summary>
    Private dictAutoRegister As Dictionary(Of String, String()) = New Dictionary(Of String, String())

    ''' <summary>
    ''' When True, the registration form hides its consultant checkbox, and the nag form receives
    ''' the same flag.
    ''' </summary>
    Public Property DisableConsultantReg() As Boolean
        Get
            Return boolDisableConsultantReg
        End Get
        Set(ByVal value As Boolean)
            boolDisableConsultantReg = value
        End Set
    End Property

    ''' <summary>
    ''' Fills the domain table. Dictionary.Add throws ArgumentException on a key that is already
    ''' present, so this must run only once per dictionary; IsRegistered calls it only when the
    ''' field is Nothing.
    ''' </summary>
    Private Sub InitAutoRegister()
        If dictAutoRegister Is Nothing Then dictAutoRegister = New Dictionary(Of String, String())
        dictAutoRegister.Add("IXVIVEX", New String() {"Outlook IntegrateR1"})
        dictAutoRegister.Add("DULUTH", New String() {"Outlook IntegrateR1"})
    End Sub

    ''' <summary>
    ''' Builds the instance with no minimum version, so dblVersion stays 0. Any failure in the body
    ''' is shown in a message box, and the instance is left only partly filled.
    ''' </summary>
    Public Sub New(ByVal RegistryLocation As String, ByVal ProductName As String, ByVal PurchaseURL As String, ByVal Hive As RegistryHive, ByVal Product As ProductEnum)
        InitAutoRegister()
        Try
            Dim MyVersion As Double = 0
            'Set the default Global Values
            strRegistryLocation = RegistryLocation
            strProductName = ProductName
            strURL = PurchaseURL
            objProductEnum = Product

            ' Translates the nested two-value RegistryHive enum into the framework hive. A value
            ' outside those two leaves objHive at its default.
            If Hive = RegistryHive.CurrentUser Then
                objHive = Microsoft.Win32.RegistryHive.CurrentUser
            ElseIf Hive = RegistryHive.LocalMachine Then
                objHive = Microsoft.Win32.RegistryHive.LocalMachine
            End If

            ' Hive2 is the hive that holds the codes and install date. It moves to CurrentUser
            ' only when the serial is missing under LocalMachine but present under CurrentUser, so
            ' the machine code and activation are read from the same place as the serial.
            Dim Hive2 As Microsoft.Win32.RegistryHive = objHive

            strSerial = General.ReadRegStr(objHive, strRegistryLocation, "Serial")
            If strSerial.Trim.Length = 0 And objHive = Microsoft.Win32.RegistryHive.LocalMachine Then
                strSerial = General.ReadRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strRegistryLocation, "Serial")
                If strSerial.Trim.Length > 0 Then Hive2 = Microsoft.Win32.RegistryHive.CurrentUser
            End If
            ' These raw registry reads are not decrypted here. Values longer than 24 characters
            ' are decrypted further down, after the fallbacks have run.
            strInstallCode = General.ReadRegStr(Hive2, strRegistryLocation, "MachineCode")
            strActivationCode = General.ReadRegStr(Hive2, strRegistryLocation, "ActivationCode")
            Dim strDate As String = General.ReadRegStr(Hive2, strRegistryLocation, "InstallDate")
            ' The first construction with no install date stamps the current time, encrypted, as
            ' the start of the trial. If writing to Hive2 throws, for example when LocalMachine
            ' cannot be written, the date goes to CurrentUser, where GetInstallDate and
            ' IsWithinTime also look.
            If strDate = "" Then
                'We should write the current install date
                strDate = Encryption.Encrypt(Now.ToString("yyyy-MM-dd h:mm:ss tt"), False)
                Try
                    Call General.WriteRegStr(Hive2, strRegistryLocation, "InstallDate", Encryption.Encrypt(Now.ToString("yyyy-MM-dd h:mm:ss tt"), True), True)
                Catch ex As Exception
                    General.WriteRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strRegistryLocation, "InstallDate", Encryption.Encrypt(Now.ToString("yyyy-MM-dd h:mm:ss tt"), True), True)
                End Try

            End If
            'Set the registration file location
            Dim strInstallPath As String = ""
            ' The install path is tried under LocalMachine first and then under CurrentUser. A
            ' read that throws is treated the same as an empty value.
            Try
                strInstallPath = General.ReadRegStr(Microsoft.Win32.RegistryHive.LocalMachine, strRegistryLocation, "InstallPath")
            Catch ex As Exception

            End Try
            If strInstallPath.Trim.Length = 0 Then
                Try
                    strInstallPath = General.ReadRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strRegistryLocation, "InstallPath")
                Catch ex As Exception

                End Try
            End If
            ' Creates the folder if needed, then writes and deletes test.dat to prove the folder
            ' is writable before the license file path is set. The loop polls every 100 ms until
            ' the new file is visible.
            If strInstallPath.Trim.Length > 0 Then
                'Make sure we can write to the directory 
                Dim boolPassed As Boolean = False
                Try
                    If Not System.IO.Directory.Exists(General.SafePath(strInstallPath)) Then System.IO.Directory.CreateDirectory(General.SafePath(strInstallPath))
                    Dim f As FileStream = File.Create(General.SafePath(strInstallPath & "\test.dat"))
                    f.Close()
                    While Not File.Exists(General.SafePath(strInstallPath & "\test.dat"))
                        System.Threading.Thread.Sleep(100)
                    End While
                    File.Delete(General.SafePath(strInstallPath & "\test.dat"))
                    boolPassed = True
                Catch ex As Exception
                    ' A folder that fails the test is logged to the event log, and boolPassed
                    ' stays False, so the fallback location is tried next.
                    General.CreateEventLog("RallaNix", "Error testing if we can create the license in " & General.SafePath(strInstallPath) & ".  Error returned was " & ex.Message, EventLogEntryType.Error)
                End Try
                If boolPassed = True Then strRegFilePath = General.SafePath(strInstallPath & "\License.dat")
            End If

            ' Fallback license folder: a subfolder of the roaming application data folder, named
            ' after the product. Backslashes in the product name become underscores, so a name
            ' such as "A\B" gives one folder "A_B" rather than nested folders.
            If strRegFilePath.Trim.Length = 0 Then
                Dim boolPassed As Boolean = False
                Try
                    If Not System.IO.Directory.Exists(General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Keystroke\" & ProductName.Replace("\", "_"))) Then System.IO.Directory.CreateDirectory(General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Keystroke\" & ProductName.Replace("\", "_")))
                    Dim f As FileStream = File.Create(General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Keystroke\" & ProductName.Replace("\", "_") & "\test.dat"))
                    f.Close()
                    While Not File.Exists(General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Keystroke\" & ProductName.Replace("\", "_") & "\test.dat"))
                        System.Threading.Thread.Sleep(100)
                    End While
                    File.Delete(General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Keystroke\" & ProductName.Replace("\", "_") & "\test.dat"))
                    boolPassed = True
                Catch ex As Exception
                    General.CreateEventLog("RallaNix", "Error testing if we can create the license in " & General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Keystroke\" & ProductName.Replace("\", "_") & "\") & ".  Error returned was " & ex.Message, EventLogEntryType.Error)
                End Try
                If boolPassed = True Then strRegFilePath = General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Keystroke\" & ProductName.Replace("\", "_") & "\License.dat")
            End If

            'Get the install code if we don't have it
            If strSerial Is Nothing Then
                'Get the serial and install code
                strSerial = GetSerial(strRegistryLocation)
            ElseIf strSerial.Trim.Length = 0 Then
                strSerial = GetSerial(strRegistryLocation)
            End If
            If strInstallCode Is Nothing Then
                strInstallCode = GetMachineCode(strRegistryLocation)
            ElseIf strInstallCode.Trim.Length = 0 Then
                strInstallCode = GetMachineCode(strRegistryLocation)
            End If
            If strActivationCode Is Nothing Then
                strActivationCode = GetActivation(strRegistryLocation)
            ElseIf strActivationCode.Trim.Length = 0 Then
                strActivationCode = GetActivation(strRegistryLocation)
            End If

            ' A value longer than 24 characters is taken to be still encrypted and is decrypted. A
            ' failed decrypt keeps the stored text, so a short plain serial, or one the getters
            ' already decrypted, passes through unchanged.
            If strSerial IsNot Nothing Then
                If Len(strSerial) > 24 Then
                    Try
                        strSerial = Encryption.Decrypt(strSerial, True)
                    Catch ex As Exception
                        'Don't worry out the serial
                    End Try
                End If
            End If
            If strInstallCode IsNot Nothing Then
                If Len(strInstallCode) > 24 Then
                    Try
                        strInstallCode = Encryption.Decrypt(strInstallCode, True)
                    Catch ex As Exception
                        'Don't worry out the serial
                    End Try
                End If
            End If
            If strActivationCode IsNot Nothing Then
                If Len(strActivationCode) > 24 Then
                    Try
                        strActivationCode = Encryption.Decrypt(strActivationCode, True)
                    Catch ex As Exception
                        'Don't worry out the serial
                    End Try
                End If
            End If
            Try
                dblVersion = MyVersion
            Catch ex As Exception

            End Try
        Catch ex As Exception
            MsgBox("Error creating RallaNix.  Error returned was " & ex.Message & vbCrLf & ex.StackTrace)
            'Do Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the decrypted serial from LocalMachine, else CurrentUser, else the single "Serial"
    ''' row of the license file, else "". Registry values are decrypted with flag True, and the
    ''' license file text with flag False.
    ''' </summary>
    Private Function GetSerial(ByVal RegistryLocation As String) As String
        'Check out the local machine location first
        GetSerial = ""
        Try
            GetSerial = Encryption.Decrypt(General.ReadRegStr(Microsoft.Win32.RegistryHive.LocalMachine, RegistryLocation, "Serial"), True)
        Catch ex As Exception

        End Try
        If GetSerial.Trim.Length = 0 Then
            Try
                GetSerial = Encryption.Decrypt(General.ReadRegStr(Microsoft.Win32.RegistryHive.CurrentUser, RegistryLocation, "Serial"), True)
            Catch ex As Exception

            End Try
        End If
        If GetSerial.Trim.Length = 0 Then
            'Try to get it from the file
            Try
                If File.Exists(strRegFilePath) Then
                    Dim tmpSet As New DataSet("Registration")
                    ' The license file is encrypted XML for a DataSet whose "Data" table holds
                    ' Name/Value rows. Zero matching rows, or more than one, leave the result
                    ' empty.
                    tmpSet.ReadXml(General.StringToStream(Encryption.Decrypt(File.ReadAllText(strRegFilePath), False)))
                    Dim tmpTable As DataTable = tmpSet.Tables("Data")
                    Dim rows() As DataRow = tmpTable.Select("Name = 'Serial'")
                    If rows IsNot Nothing Then
                        If rows.Length = 1 Then
                            Dim row As DataRow = rows(0)
                            GetSerial = row("Value")
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
    End Function

    ''' <summary>
    ''' Same lookup order as GetSerial, but the registry value here is named "Activation", while the
    ''' license file row and the constructor's direct read use "ActivationCode".
    ''' </summary>
    Private Function GetActivation(ByVal RegistryLocation As String) As String
        'Check out the local machine location first
        GetActivation = ""
        Try
            GetActivation = Encryption.Decrypt(General.ReadRegStr(Microsoft.Win32.RegistryHive.LocalMachine, RegistryLocation, "Activation"), True)
        Catch ex As Exception

        End Try
        If GetActivation.Trim.Length = 0 Then
            Try
                GetActivation = Encryption.Decrypt(General.ReadRegStr(Microsoft.Win32.RegistryHive.CurrentUser, RegistryLocation, "Activation"), True)
            Catch ex As Exception

            End Try
        End If
        If GetActivation.Trim.Length = 0 Then
            'Try to get it from the file
            Try
                If File.Exists(strRegFilePath) Then
                    Dim tmpSet As New DataSet("Registration")
                    tmpSet.ReadXml(General.StringToStream(Encryption.Decrypt(File.ReadAllText(strRegFilePath), False)))
                    Dim tmpTable As DataTable = tmpSet.Tables("Data")
                    Dim rows() As DataRow = tmpTable.Select("Name = 'ActivationCode'")
                    If rows IsNot Nothing Then
                        If rows.Length = 1 Then
                            Dim row As DataRow = rows(0)
                            GetActivation = row("Value")
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
    End Function

    ''' <summary>
    ''' Same LocalMachine, CurrentUser, license-file lookup as GetSerial, for the "MachineCode"
    ''' value.
    ''' </summary>
    Private Function GetMachineCode(ByVal RegistryLocation As String) As String
        'Check out the local machine location first
        GetMachineCode = ""
        Try
            GetMachineCode = Encryption.Decrypt(General.ReadRegStr(Microsoft.Win32.RegistryHive.LocalMachine, RegistryLocation, "MachineCode"), True)
        Catch ex As Exception

        End Try
        If GetMachineCode.Trim.Length = 0 Then
            Try
                GetMachineCode = Encryption.Decrypt(General.ReadRegStr(Microsoft.Win32.RegistryHive.CurrentUser, RegistryLocation, "MachineCode"), True)
            Catch ex As Exception

            End Try
        End If
        If GetMachineCode.Trim.Length = 0 Then
            'Try to get it from the file
            Try
                If File.Exists(strRegFilePath) Then
                    Dim tmpSet As New DataSet("Registration")
                    tmpSet.ReadXml(General.StringToStream(Encryption.Decrypt(File.ReadAllText(strRegFilePath), False)))
                    Dim tmpTable As DataTable = tmpSet.Tables("Data")
                    Dim rows() As DataRow = tmpTable.Select("Name = 'MachineCode'")
                    If rows IsNot Nothing Then
                        If rows.Length = 1 Then
                            Dim row As DataRow = rows(0)
                            GetMachineCode = row("Value")
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns True as soon as any source says True. The sources are tried in order: "IsMoneymaker"
    ''' in LocalMachine, CurrentUser and the license file, then "IsSnapInTool" in LocalMachine and
    ''' CurrentUser. A source that is missing, unreadable or False just passes control to the next
    ''' one.
    ''' </summary>
    Private Function GetIsMoneymaker(ByVal RegistryLocation As String) As Boolean
        'Check out the local machine location first
        GetIsMoneymaker = False
        Try
            GetIsMoneymaker = General.GBool(General.ReadRegStr(Microsoft.Win32.RegistryHive.LocalMachine, RegistryLocation, "IsMoneymaker"))
        Catch ex As Exception

        End Try
        If GetIsMoneymaker = False Then
            Try
                GetIsMoneymaker = General.GBool(General.ReadRegStr(Microsoft.Win32.RegistryHive.CurrentUser, RegistryLocation, "IsMoneymaker"))
            Catch ex As Exception

            End Try
        End If
        If GetIsMoneymaker = False Then
            'Try to get it from the file
            Try
                If File.Exists(strRegFilePath) Then
                    Dim tmpSet As New DataSet("Registration")
                    tmpSet.ReadXml(General.StringToStream(Encryption.Decrypt(File.ReadAllText(strRegFilePath), False)))
                    Dim tmpTable As DataTable = tmpSet.Tables("Data")
                    Dim rows() As DataRow = tmpTable.Select("Name = 'IsMoneymaker'")
                    If rows IsNot Nothing Then
                        If rows.Length = 1 Then
                            Dim row As DataRow = rows(0)
                            GetIsMoneymaker = General.GBool(row("Value"))
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
        ' Unlike the sources above, "IsSnapInTool" is checked only in the registry, never in the
        ' license file.
        If GetIsMoneymaker = False Then
            'The value won't show up in the registry, so we need to get it on each reading
            Try
                GetIsMoneymaker = General.GBool(General.ReadRegStr(Microsoft.Win32.RegistryHive.LocalMachine, RegistryLocation, "IsSnapInTool"))
            Catch ex As Exception

            End Try
        End If
        If GetIsMoneymaker = False Then
            Try
                GetIsMoneymaker = General.GBool(General.ReadRegStr(Microsoft.Win32.RegistryHive.CurrentUser, RegistryLocation, "IsSnapInTool"))
            Catch ex As Exception

            End Try
        End If
    End Function

    ''' <summary>
    ''' Same steps as the first constructor, with three differences: it stores Version as the
    ''' minimum serial version, it maps any other hive value to LocalMachine, and it retries the
    ''' install-date write under CurrentUser when the first write returns False as well as when it
    ''' throws.
    ''' </summary>
    Public Sub New(ByVal RegistryLocation As String, ByVal ProductName As String, ByVal PurchaseURL As String, ByVal Hive As RegistryHive, ByVal Product As ProductEnum, ByVal Version As Double)
        Try
            InitAutoRegister()
        Catch ex As Exception

        End Try
        Try
            'Set the default Global Values
            strRegistryLocation = RegistryLocation
            strProductName = ProductName
            strURL = PurchaseURL
            objProductEnum = Product

            If Hive = RegistryHive.CurrentUser Then
                objHive = Microsoft.Win32.RegistryHive.CurrentUser
            ElseIf Hive = RegistryHive.LocalMachine Then
                objHive = Microsoft.Win32.RegistryHive.LocalMachine
            Else
                objHive = Microsoft.Win32.RegistryHive.LocalMachine
            End If

            Dim Hive2 As Microsoft.Win32.RegistryHive = objHive

            strSerial = General.ReadRegStr(objHive, strRegistryLocation, "Serial")
            If strSerial.Trim.Length = 0 And objHive = Microsoft.Win32.RegistryHive.LocalMachine Then
                strSerial = General.ReadRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strRegistryLocation, "Serial")
                If strSerial.Trim.Length > 0 Then Hive2 = Microsoft.Win32.RegistryHive.CurrentUser
            End If
            strInstallCode = General.ReadRegStr(Hive2, strRegistryLocation, "MachineCode")
            strActivationCode = General.ReadRegStr(Hive2, strRegistryLocation, "ActivationCode")
            Dim strDate As String = General.ReadRegStr(Hive2, strRegistryLocation, "InstallDate")
            If strDate = "" Then
                'We should write the current install date
                strDate = Encryption.Encrypt(Now.ToString("yyyy-MM-dd h:mm:ss tt"), False)
                Try
                    ' WriteRegStr reports failure through its Boolean result, so a False return
                    ' also triggers the CurrentUser retry.
                    If General.WriteRegStr(Hive2, strRegistryLocation, "InstallDate", Encryption.Encrypt(Now.ToString("yyyy-MM-dd h:mm:ss tt"), True), True) = False Then
                        General.WriteRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strRegistryLocation, "InstallDate", Encryption.Encrypt(Now.ToString("yyyy-MM-dd h:mm:ss tt"), True), True)
                    End If
                Catch ex As Exception
                    General.WriteRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strRegistryLocation, "InstallDate", Encryption.Encrypt(Now.ToString("yyyy-MM-dd h:mm:ss tt"), True), True)
                End Try
            End If
            'Set the registration file location
            Dim strInstallPath As String = ""
            Try
                strInstallPath = General.ReadRegStr(Microsoft.Win32.RegistryHive.LocalMachine, strRegistryLocation, "InstallPath")
            Catch ex As Exception

            End Try
            If strInstallPath.Trim.Length = 0 Then
                Try
                    strInstallPath = General.ReadRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strRegistryLocation, "InstallPath")
                Catch ex As Exception

                End Try
            End If
            If strInstallPath.Trim.Length > 0 Then
                'Make sure we can write to the directory 
                Dim boolPassed As Boolean = False
                Try
                    If Not System.IO.Directory.Exists(General.SafePath(strInstallPath)) Then System.IO.Directory.CreateDirectory(General.SafePath(strInstallPath))
                    Dim f As FileStream = File.Create(General.SafePath(strInstallPath & "\test.dat"))
                    f.Close()
                    While Not File.Exists(General.SafePath(strInstallPath & "\test.dat"))
                        System.Threading.Thread.Sleep(100)
                    End While
                    File.Delete(General.SafePath(strInstallPath & "\test.dat"))
                    boolPassed = True
                Catch ex As Exception
                    General.CreateEventLog("RallaNix", "Error testing if we can create the license in " & General.SafePath(strInstallPath) & ".  Error returned was " & ex.Message, EventLogEntryType.Error)
                End Try
                If boolPassed = True Then strRegFilePath = General.SafePath(strInstallPath & "\License.dat")
            End If
            If strRegFilePath.Trim.Length = 0 Then
                Dim boolPassed As Boolean = False
                Try
                    If Not System.IO.Directory.Exists(General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Keystroke\" & ProductName.Replace("\", "_"))) Then System.IO.Directory.CreateDirectory(General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Keystroke\" & ProductName.Replace("\", "_")))
                    Dim f As FileStream = File.Create(General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Keystroke\" & ProductName.Replace("\", "_") & "\test.dat"))
                    f.Close()
                    While Not File.Exists(General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Keystroke\" & ProductName.Replace("\", "_") & "\test.dat"))
                        System.Threading.Thread.Sleep(100)
                    End While
                    File.Delete(General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Keystroke\" & ProductName.Replace("\", "_") & "\test.dat"))
                    boolPassed = True
                Catch ex As Exception
                    General.CreateEventLog("RallaNix", "Error testing if we can create the license in " & General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Keystroke\" & ProductName.Replace("\", "_") & "\") & ".  Error returned was " & ex.Message, EventLogEntryType.Error)
                End Try
                If boolPassed = True Then strRegFilePath = General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Keystroke\" & ProductName.Replace("\", "_") & "\License.dat")
            End If

            'Get the install code if we don't have it
            If strSerial Is Nothing Then
                'Get the serial and install code
                strSerial = GetSerial(strRegistryLocation)
            ElseIf strSerial.Trim.Length = 0 Then
                strSerial = GetSerial(strRegistryLocation)
            End If
            If strInstallCode Is Nothing Then
                strInstallCode = GetMachineCode(strRegistryLocation)
            ElseIf strInstallCode.Trim.Length = 0 Then
                strInstallCode = GetMachineCode(strRegistryLocation)
            End If
            If strActivationCode Is Nothing Then
                strActivationCode = GetActivation(strRegistryLocation)
            ElseIf strActivationCode.Trim.Length = 0 Then
                strActivationCode = GetActivation(strRegistryLocation)
            End If

            ' These decrypts have no inner Try. A value longer than 24 characters that fails to
            ' decrypt jumps to the outer handler and skips the assignment of dblVersion.
            If strSerial IsNot Nothing Then
                If Len(strSerial) > 24 Then strSerial = Encryption.Decrypt(strSerial, True)
            End If
            If strInstallCode IsNot Nothing Then
                If Len(strInstallCode) > 24 Then strInstallCode = Encryption.Decrypt(strInstallCode, True)
            End If
            If strActivationCode IsNot Nothing Then
                If Len(strActivationCode) > 24 Then strActivationCode = Encryption.Decrypt(strActivationCode, True)
            End If
            Try
                dblVersion = Version
            Catch ex As Exception

            End Try
        Catch ex As Exception
            MsgBox("Error creating RallaNix.  Error returned was " & ex.Message & vbCrLf & ex.StackTrace)
            'Do Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Shows the registration form modally. The form gets the registry path, hive and license file
    ''' path, so it can store what it registers where this class will look for it.
    ''' </summary>
    Public Sub ShowRegisterForm()
        Dim MyReg As New frmRegister
        MyReg.RegLoc = strRegistryLocation
        MyReg.ProdName = strProductName
        MyReg.Hive = objHive
        MyReg.RegFilePath = strRegFilePath
        If boolDisableConsultantReg Then MyReg.chkSnapInToolsRegistration.Visible = False
        MyReg.ShowDialog()
    End Sub

    ''' <summary>
    ''' Shows the nag form with the current result of IsRegistered. That call re-reads the registry
    ''' and license file every time.
    ''' </summary>
    Public Sub ShowDR1NagScreen()
        Dim MyNag As New frmNag
        MyNag.RegLoc = strRegistryLocation
        MyNag.ProdName = strProductName
        MyNag.ProdURL = strURL
        MyNag.Hive = objHive
        MyNag.IsRegistered = IsRegistered()
        MyNag.DisableConsultantReg = boolDisableConsultantReg
        'If the admins don't distribute the software correctly, then the icon will break.  Check for the existance of
        'any file or reg string in the normal working directory
        Dim strIconStatusPath As String = General.GStr(General.ReadRegStr(objHive, strRegistryLocation, "InstallPath"))
        If strIconStatusPath.Length = 0 Then
            strIconStatusPath = General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Keystroke")
        End If
        If strIconStatusPath IsNot Nothing Then
            If strIconStatusPath.Length >= 4 Then
                Try
                    MyNag.ShowDialog()
                Catch ex As Exception

                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same as ShowDR1NagScreen, but it does not pass a registration state, and it falls back to
    ''' the running application's folder.
    ''' </summary>
    Public Sub ShowDR1NoTrialScreen()
        Dim MyNoTrial As New frmNoTrial
        MyNoTrial.RegLoc = strRegistryLocation
        MyNoTrial.ProdName = strProductName
        MyNoTrial.ProdURL = strURL
        MyNoTrial.Hive = objHive
        'If the admins don't distribute the software correctly, then the icon will break.  Check for the existance of
        'any file or reg string in the normal working directory
        Dim strIconStatusPath As String = General.ReadRegStr(objHive, strRegistryLocation, "InstallPath")
        If General.GStr(strIconStatusPath).Trim.Length = 0 Then strIconStatusPath = My.Application.Info.DirectoryPath
        If strIconStatusPath IsNot Nothing Then
            If strIconStatusPath.Length >= 4 Then
                Try
                    MyNoTrial.ShowDialog()
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the install date from the chosen hive, falling back to CurrentUser only when that hive
    ''' is LocalMachine. Stored text of 5 characters or fewer yields 1900-01-01 midnight; longer
    ''' text is decrypted and parsed with CDate, which throws on an unparsable value.
    ''' </summary>
    Public Function GetInstallDate() As Date
        Dim strDate As String = General.ReadRegStr(objHive, strRegistryLocation, "InstallDate")
        If strDate.Trim.Length = 0 And objHive = Microsoft.Win32.RegistryHive.LocalMachine Then
            strDate = General.ReadRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strRegistryLocation, "InstallDate")
        End If
        GetInstallDate = "1900-01-01 12:00:00 AM"
        If Len(strDate) > 5 Then
            strDate = Encryption.Decrypt(strDate, True)
            GetInstallDate = CDate(strDate)
        End If
    End Function

    ''' <summary>
    ''' Returns the serial cached at construction only if it has at least 20 characters; a shorter
    ''' or missing value gives "". The private overload with a parameter re-reads storage instead.
    ''' </summary>
    Public Function GetSerial() As String
        If strSerial IsNot Nothing Then
            If Len(strSerial) > 19 Then
                GetSerial = strSerial
            Else
                GetSerial = ""
            End If
        Else
            GetSerial = ""
        End If
    End Function

    ''' <summary>
    ''' Same length rule as GetSerial, applied to the cached machine code.
    ''' </summary>
    Public Function GetInstallCode() As String
        If strInstallCode IsNot Nothing Then
            If Len(strInstallCode) > 19 Then
                GetInstallCode = strInstallCode
            Else
                GetInstallCode = ""
            End If
        Else
            GetInstallCode = ""
        End If
    End Function

    ''' <summary>
    ''' Same length rule as GetSerial, applied to the cached activation code.
    ''' </summary>
    Public Function GetActivationCode() As String
        If strActivationCode IsNot Nothing Then
            If Len(strActivationCode) > 19 Then
                GetActivationCode = strActivationCode
            Else
                GetActivationCode = ""
            End If
        Else
            GetActivationCode = ""
        End If
    End Function

    ''' <summary>
    ''' GetLocation gives the 1-based start of the two-character version field in the serial with
    ''' its dashes removed. Those two characters become a number whose first two digits are joined
    ''' with a dot, so the field value 12 becomes "1.2". Without a usable serial the result is
    ''' "0.0".
    ''' </summary>
    Public Function GetVersion() As String
        If strSerial IsNot Nothing Then
            If Len(strSerial) > 19 Then
                GetVersion = General.StrToNum(Mid(General.NoDashes(strSerial), GetLocation(strSerial, LocationType.Version), 2))
                GetVersion = Mid(GetVersion, 1, 1) & "." & Mid(GetVersion, 2, 1)
            Else
                GetVersion = "0.0"
            End If
        Else
            GetVersion = "0.0"
        End If
    End Function

    ''' <summary>
    ''' Decodes the two-character product field the same way as GetVersion. Without a serial of at
    ''' least 20 characters the result is Unknown.
    ''' </summary>
    Public Function GetProduct() As ProductEnum
        If strSerial IsNot Nothing Then
            If Len(strSerial) > 19 Then
                GetProduct = General.StrToNum(Mid(General.NoDashes(strSerial), GetLocation(strSerial, LocationType.Product), 2))
            Else
                GetProduct = ProductEnum.Unknown
            End If
        Else
            GetProduct = ProductEnum.Unknown
        End If
    End Function

    ''' <summary>
    ''' Decodes the two-character class field the same way. Without a serial of at least 20
    ''' characters the result is Standard.
    ''' </summary>
    Public Function GetClass() As ProductClass
        If strSerial IsNot Nothing Then
            If Len(strSerial) > 19 Then
                GetClass = General.StrToNum(Mid(General.NoDashes(strSerial), GetLocation(strSerial, LocationType.ProductClass), 2))
            Else
                GetClass = ProductClass.Standard
            End If
        Else
            GetClass = ProductClass.Standard
        End If
    End Function

    ''' <summary>
    ''' Decodes the two-character license-count field the same way. Without a serial of at least 20
    ''' characters the result is 0.
    ''' </summary>
    Public Function GetLicenses() As Integer
        If strSerial IsNot Nothing Then
            If Len(strSerial) > 19 Then
                GetLicenses = General.StrToNum(Mid(General.NoDashes(strSerial), GetLocation(strSerial, LocationType.LicenseCount), 2))
            Else
                GetLicenses = 0
            End If
        Else
            GetLicenses = 0
        End If
    End Function

    ''' <summary>
    ''' The checks run in a fixed order, and later ones override earlier ones: serial and activation
    ''' match, then the "IsMoneymaker" flag, then the minimum-version check (which can clear both),
    ''' then the domain table (which wins over all). Moving a step changes the result.
    ''' </summary>
    Public Function IsRegistered() As Boolean
        'Check the serially programmed registration first
        If General.IsDR1Machine() = True Then Return True

        ' Uses the private overloads, so storage is read fresh instead of using the cached fields.
        Dim SerialRegistered As String = GetSerial(strRegistryLocation)
        Dim Activated As String = GetActivation(strRegistryLocation)
        IsRegistered = False
        Try
            If SerialRegistered IsNot Nothing Then
                ' A serial of 10 characters or fewer is not checked at all, so the result stays
                ' False at this step.
                If SerialRegistered.Length > 10 Then
                    ' The expected activation code is a two-stage composite. The machine name is
                    ' first combined with the default base string, and the serial is then combined
                    ' with that result. An activation code therefore matches only for this machine
                    ' name and this serial, with dashes ignored on both sides.
                    Dim StrBase As String = GetCompositeCode(Environment.MachineName, "WK2XM5UIFS9M6LJK7SKL", False)
                    Dim CheckActivation As String = GetCompositeCode(SerialRegistered, StrBase, False)
                    If General.NoDashes(CheckActivation) = General.NoDashes(Activated) Then
                        IsRegistered = True 'They match, so they are a valid registration.
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

        Try
            If GetIsMoneymaker(strRegistryLocation) = True Then IsRegistered = True

        Catch ex As Exception

        End Try

        ' The serial version is compared only when it decodes to more than 0. For example, a
        ' serial version of "1.2" with a dblVersion of 2.0 gives 1.2 < 2.0, so the result becomes
        ' False even if the flag check set it True.
        If General.GVal(GetVersion()) > 0 Then
            If General.GVal(GetVersion()) < dblVersion Then IsRegistered = False
        End If

        'Now, check for auto registration
        Try
            If dictAutoRegister Is Nothing Then InitAutoRegister()
        Catch ex As Exception

        End Try
        Try
            If dictAutoRegister IsNot Nothing Then
                ' The current domain name is upper-cased to match the table keys. Registration is
                ' granted when this instance's product name appears in that domain's array, with a
                ' case-sensitive match.
                If dictAutoRegister.ContainsKey(Environment.UserDomainName.ToUpper) Then
                    If Array.IndexOf(dictAutoRegister(Environment.UserDomainName.ToUpper), strProductName) > -1 Then
                        IsRegistered = True
                    End If
                End If
            End If
        Catch ex As Exception
            'Just use the serial-based registration
        End Try
    End Function

    ''' <summary>
    ''' Any registered product counts as within time. Otherwise it allows a 30-day trial counted
    ''' from the encrypted install date; a missing date, a failed decrypt or an unparsable date
    ''' gives False.
    ''' </summary>
    Public Function IsWithinTime() As Boolean
        If IsRegistered() = True Then Return True


        'Get the current installation date and see how many days into their 30 days this is
        Try
            Dim strInstall As String = General.ReadRegStr(objHive, strRegistryLocation, "InstallDate")
            If strInstall.Trim.Length = 0 And objHive = Microsoft.Win32.RegistryHive.LocalMachine Then
                strInstall = General.ReadRegStr(Microsoft.Win32.RegistryHive.CurrentUser, strRegistryLocation, "InstallDate")
            End If
            If strInstall.Trim.Length > 0 Then
                Dim dateInstall As DateTime = CDate(Encryption.Decrypt(strInstall, True))
                ' Only whole elapsed days count. Installed 10 days and 5 hours ago gives
                ' dayDiff.Days = 10, so 30 - 10 = 20 days left and the result is True; at 30 or
                ' more days the value is clamped to 0 and the result is False.
                Dim dayDiff As TimeSpan = TimeSpan.FromTicks(Now.Ticks - dateInstall.Ticks)
                Dim TrialDaysLeft As Integer = 30 - dayDiff.Days
                If TrialDaysLeft < 0 Then
                    TrialDaysLeft = 0
                End If
                If TrialDaysLeft > 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Result of SelfRegister: whether the registration form ended in its success state, plus the
    ''' form's status text.
    ''' </summary>
    Public Structure RegisterResult
        Private strResult As String
        Private boolSuccessful As Boolean
        Public Sub New(ByVal Successful As Boolean, ByVal Result As String)
            strResult = Result
            boolSuccessful = Successful
        End Sub
        Public Property Successful() As Boolean
            Get
                Return boolSuccessful
            End Get
            Set(ByVal value As Boolean)
                boolSuccessful = value
            End Set
        End Property
        Public Property Result() As String
            Get
                Return strResult
            End Get
            Set(ByVal value As String)
                strResult = value
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' Drives the registration form in code without showing it: fills in the serial, asks the form
    ''' for the machine and activation codes, and runs its registration routine. strStep records the
    ''' current step, so a failure message names it.
    ''' </summary>
    Public Function SelfRegister(ByVal Serial As String) As RegisterResult
        Dim strStep As String
        Try
            Dim MyReg As New frmRegister
            strStep = "Setting MyReg.RegLoc"
            MyReg.RegLoc = strRegistryLocation
            strStep = "Setting MyReg.ProdName"
            MyReg.ProdName = strProductName
            strStep = "MyReg.Hive"
            MyReg.Hive = objHive
            strStep = "MyReg.txtSerial.Text"
            MyReg.txtSerial.Text = Serial
            strStep = "MyReg.GetMachineCode()"
            MyReg.txtMachineCode.Text = MyReg.GetMachineCode()
            strStep = "MyReg.GetActivationCode()"
            MyReg.txtActivationCode.Text = MyReg.GetActivationCode()
            MyReg.objProduct = objProductEnum
            strStep = "MyReg.RegisterProduct"
            MyReg.RegisterProduct()
            strStep = "Reading MyReg.lblStatus.BackColor.ToString"
            Dim MyResult As RegisterResult
            ' Success is read from the form's status label colour. Only DarkGreen counts as
            ' success, so that colour is part of the contract with frmRegister.
            If MyReg.lblStatus.BackColor.ToString = Color.DarkGreen.ToString Then
                strStep = "Creating MyResult - Success"
                MyResult = New RegisterResult(True, MyReg.lblStatus.Text)
            Else
                strStep = "Creating MyResul - Failure"
                MyResult = New RegisterResult(False, MyReg.lblStatus.Text)
            End If
            strStep = "MyReg.Close and MyReg.Dispose"
            MyReg.Close()
            MyReg.Dispose()
            SelfRegister = MyResult
        Catch ex As Exception
            ' After an exception the function returns a default RegisterResult: Successful is
            ' False and Result is Nothing.
            MsgBox("Error self-registering product.  Error occurred while " & strStep & "." & vbCrLf & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Packs the supplied contact and machine details into a one-row DataTable named "RegInfo" with
    ''' only string columns. Integer and Long values are converted to text when they are assigned to
    ''' the row. It then sends the encrypted XML to the web service's RegisterSnapInTool call.
    ''' </summary>
    Public Function RegisterSIT(ByVal FirstName As String, ByVal LastName As String, ByVal Company As String, ByVal Address1 As String, ByVal Address2 As String, ByVal City As String, ByVal State As String, ByVal Zip As String, ByVal Country As String, ByVal Phone As String, ByVal Email As String, ByVal ACTVersion As String, ByVal OutlookVersion As String, ByVal WindowsVersion As String, ByVal WindowsPID As String, ByVal MachineName As String, ByVal ProcSpeed As Integer, ByVal RAM As Integer, ByVal FreeHD As Long, ByVal TotalHD As Long, ByVal ProductID As Integer, ByVal ProductName As String)
        Dim objKQCWS As New RallaNixService.registration
        'Setup the dataset
        Dim tmpTable As New DataTable("RegInfo")
        Dim tmpColumn As DataColumn
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "first_name"
            .ColumnName = "first_name"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "last_name"
            .ColumnName = "last_name"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "company"
            .ColumnName = "company"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "address1"
            .ColumnName = "address1"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "address2"
            .ColumnName = "address2"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "city"
            .ColumnName = "city"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "state"
            .ColumnName = "state"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "zip"
            .ColumnName = "zip"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "country"
            .ColumnName = "country"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "phone"
            .ColumnName = "phone"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "email"
            .ColumnName = "email"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "act_version"
            .ColumnName = "act_version"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "outlook_version"
            .ColumnName = "outlook_version"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "windows_version"
            .ColumnName = "windows_version"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "windows_pid"
            .ColumnName = "windows_pid"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "machine_name"
            .ColumnName = "machine_name"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "proc_speed"
            .ColumnName = "proc_speed"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "system_ram"
            .ColumnName = "system_ram"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "free_hd"
            .ColumnName = "free_hd"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "total_hd"
            .ColumnName = "total_hd"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "productid"
            .ColumnName = "productid"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        tmpColumn = New DataColumn
        With tmpColumn
            .Caption = "productname"
            .ColumnName = "productname"
            .DataType = Type.GetType("System.String")
        End With
        tmpTable.Columns.Add(tmpColumn)
        'Create the Row
        Dim RegRow As DataRow = tmpTable.NewRow
        RegRow.Item("first_name") = FirstName
        RegRow.Item("last_name") = LastName
        RegRow.Item("company") = Company
        RegRow.Item("address1") = Address1
        RegRow.Item("address2") = Address2
        RegRow.Item("city") = City
        RegRow.Item("state") = State
        RegRow.Item("zip") = Zip
        RegRow.Item("country") = Country
        RegRow.Item("phone") = Phone
        RegRow.Item("email") = Email
        RegRow.Item("act_version") = ACTVersion
        RegRow.Item("outlook_version") = OutlookVersion
        RegRow.Item("windows_version") = WindowsVersion
        RegRow.Item("windows_pid") = WindowsPID
        RegRow.Item("machine_name") = MachineName
        RegRow.Item("proc_speed") = ProcSpeed
        RegRow.Item("system_ram") = RAM
        RegRow.Item("free_hd") = FreeHD
        RegRow.Item("total_hd") = TotalHD
        RegRow.Item("productid") = ProductID
        RegRow.Item("productname") = ProductName
        tmpTable.Rows.Add(RegRow)
        ' WriteXml with WriteSchema embeds the schema, so the receiver can rebuild the column
        ' layout. An XML declaration is prepended before the whole text is encrypted with flag
        ' True.
        Dim tmpSet As New DataSet("RegInfoDS")
        tmpSet.Tables.Add(tmpTable)
        Dim tmpStream As New MemoryStream
        tmpSet.WriteXml(tmpStream, XmlWriteMode.WriteSchema)
        Dim objResult As Object
        Dim strRequest As String = Encryption.Encrypt("<?xml version=""1.0""?>" & vbCrLf & General.StreamToString(tmpStream), True)
        objKQCWS.RegisterSnapInTool(strRequest)
        objKQCWS.Dispose()
        Return objResult
    End Function

    ''' <summary>
    ''' Fields that GetLocation can locate inside a serial.
    ''' </summary>
    Private Enum LocationType
        Version
        ProductClass
        Product
        LicenseCount
    End Enum

    ''' <summary>
    ''' Serial class codes. The numbering is implicit, from 0 for Standard to 4 for Premium.
    ''' </summary>
    Public Enum ProductClass
        Standard
        UpgradePro
        Professional
        UpgradePremium
        Premium
    End Enum

    ''' <summary>
    ''' Product codes. The names up to CompanyLookupContacts take implicit values 0 to 32, and the
    ''' rest are explicit. Two pairs share a value, 43 and 44, so converting those numbers back to a
    ''' name gives only one name of each pair.
    ''' </summary>
    Public Enum ProductEnum
        OutlookExtensions
        SwissArmyKnife
        LinkTab
        AutomatoR1
        SecuR1
        OutlookIntegrateR1
        AlarmsFixeR1
        SwissArmyKnife2
        ZipR1
        LinkeR1
        ExchangeSync
        DR1Importer
        JustLogin
        ActivityPrint
        CompanyDeleter
        CompanyLimitedAccess
        ContactLookupCompanies
        LoginComandLine
        SecondaryContactExporter
        MultiQuote
        ACT7Util
        RestoreWithoutUserName
        TerritoryRealigner
        UserInventory
        CompanyCreator
        Administrator
        DependentDropDown
        GroupCreator
        QuoteR1
        PasswordResetteR1
        ContactListFieldSets
        CompanyContactUpdater
        CompanyLookupContacts
        Word2010 = 33
        Word2013 = 38
        SecondaryPromoteR1 = 34
        SandlerPlugin = 35
        ConnectR1 = 36
        GeoCoder = 37
        CallMonitor = 39
        Word2016 = 40
        EasyDedupe = 41
        DR1Exporter = 42
        ActToAct = 43
        Migrator4Act = 43
        NukeEntities = 44
        EntityNuker = 44
        AmazonListingManager = 700
        Misato = 998
        Unknown = 999

    End Enum

    ''' <summary>
    ''' Shadows Microsoft.Win32.RegistryHive inside this class, so constructor callers can pick only
    ''' these two hives. The constructors translate the choice to the framework enum.
    ''' </summary>
    Public Enum RegistryHive
        CurrentUser
        LocalMachine
    End Enum

    ''' <summary>
    ''' Four fixed positions of the 20-character serial hold one-character indexes: license count at
    ''' 3, product at 8, class at 13, version at 18. Each index gives the 1-based start of that
    ''' field's two characters, so if position 8 decodes to 14, the product is read from positions
    ''' 14 and 15.
    ''' </summary>
    Private Function GetLocation(ByVal Serial As String, ByVal DataType As LocationType) As Integer
        ' A serial longer than 20 characters is stripped of dashes first. If it is still longer
        ' than 20, it is taken to be encrypted and is decrypted before the index characters are
        ' read.
        If Len(Serial) > 20 Then Serial = General.NoDashes(Serial)
        If Len(Serial) > 20 Then Serial = Encryption.Decrypt(Serial, True)
        Select Case DataType
            Case LocationType.LicenseCount
                Return General.StrToNum(Mid(General.NoDashes(Serial), 3, 1))
            Case LocationType.Product
                Return General.StrToNum(Mid(General.NoDashes(Serial), 8, 1))
            Case LocationType.ProductClass
                Return General.StrToNum(Mid(General.NoDashes(Serial), 13, 1))
            Case LocationType.Version
                Return General.StrToNum(Mid(General.NoDashes(Serial), 18, 1))
        End Select
    End Function

    ''' <summary>
    ''' Combines each character of Base with a character of Seed, which repeats cyclically, to build
    ''' an output as long as Base without its dashes. The function is Shared and depends only on its
    ''' inputs, so the same seed and base always give the same code. IsRegistered relies on this to
    ''' recompute activation codes.
    ''' </summary>
    Public Shared Function GetCompositeCode(ByVal Seed As String, Optional ByVal Base As String = "WK2XM5UIFS9M6LJK7SKL", Optional ByVal Encrypted As Boolean = False) As String
        Base = General.NoDashes(Base)
        Seed = General.NoDashes(Seed)
        Dim intBaseCharacter As Integer
        Dim strBaseCharacter As Char
        Dim intModifierValue As Integer
        Dim intBaseModLoc As Integer
        Dim i As Integer
        Dim intOffset As Integer
        Dim intAddValue As Integer
        Dim strAddValue As Char
        Dim strOutput As String
        For i = 1 To Base.Length
            intBaseModLoc = i
            ' Wraps the seed index, so Base position i uses Seed character ((i-1) mod
            ' Seed.Length)+1. With a 3-character seed, position 5 uses seed character 2.
            Do While intBaseModLoc > Seed.Length
                intBaseModLoc = intBaseModLoc - Seed.Length
            Loop
            strBaseCharacter = Mid(Base, i, 1)
            intBaseCharacter = Asc(Mid(Base, i, 1))
            strAddValue = Mid(Seed, intBaseModLoc, 1)
            intModifierValue = Asc(Mid(Seed, intBaseModLoc, 1))
            ' A '0' on either side passes the other character through unchanged, so '0' in the
            ' base copies the seed character, and the reverse.
            If strBaseCharacter = "0" Then
                strOutput = strOutput & strAddValue
            ElseIf strAddValue = "0" Then
                strOutput = strOutput & strBaseCharacter
            Else
                ' The offsets turn each character into a small number: digits lose 50 and letters
                ' lose 65. For example 'D' (68) plus 'E' (69) minus 130 gives 7.
                If Char.IsDigit(strBaseCharacter) Then
                    intOffset = 50
                Else
                    intOffset = 65
                End If
                If Char.IsDigit(strAddValue) Then
                    intOffset = intOffset + 50
                Else
                    intOffset = intOffset + 65
                End If
                intAddValue = intBaseCharacter + intModifierValue - intOffset
                Dim intPosition As Integer = i
                Do While intPosition > 4
                    intPosition = intPosition - 4
                Loop
                ' Every fourth output position, and third positions whose seed character is a
                ' digit, become digits: the value is reduced by 7 until it is at most 7, then 50
                ' is added. The 7 from 'D' and 'E' gives Chr(57), which is '9'.
                If intPosition = 4 Or (intPosition = 3 And Char.IsDigit(strAddValue) = True) Then
                    Do While intAddValue > 7
                        intAddValue = intAddValue - 7
                    Loop
                    intAddValue = intAddValue + 50
                Else
                    ' Other positions become letters: the value is reduced by 25 until it is at
                    ' most 25, then 65 is added. Values 8 and 14 are bumped to 9 and 15, so this
                    ' branch never produces 'I' or 'O'. For example 'A' with 'B' gives 1, which
                    ' becomes 'B'.
                    Do While intAddValue > 25
                        intAddValue = intAddValue - 25
                    Loop
                    If intAddValue = 8 Or intAddValue = 14 Then intAddValue = intAddValue + 1
                    intAddValue = intAddValue + 65
                End If
                strOutput = strOutput & Chr(intAddValue)
            End If
        Next
        If Encrypted Then strOutput = Encryption.Encrypt(strOutput, True)
        Return strOutput
    End Function

    ''' <summary>
    ''' Builds a 20-character serial whose product field always holds the code 998. The license,
    ''' product, version and class fields are each given a random two-character slot from eight
    ''' slots, and the four index positions 3, 8, 13 and 18 record where those slots are.
    ''' </summary>
    Public Function GenerateMisatoSerial(ByVal Licenses As Integer, ByVal Version As Double, ByVal [Class] As Integer) As String
        ' The eight slot starts cover positions 1-2, 4-5, 6-7, 9-10, 11-12, 14-15, 16-17 and
        ' 19-20. Together with the index positions 3, 8, 13 and 18 they fill all 20 characters
        ' exactly.
        Dim MyLocations As New ArrayList
        MyLocations.Add(1)
        MyLocations.Add(4)
        MyLocations.Add(6)
        MyLocations.Add(9)
        MyLocations.Add(11)
        MyLocations.Add(14)
        MyLocations.Add(16)
        MyLocations.Add(19)

        'Generate random lcoations for everything
        Dim LocCount As Integer
        Dim LicStr As String = General.NumToStr(Licenses)
        Dim ProdStr As String = General.NumToStr(998) 'Misato
        Dim RandLoc As Integer
        Dim LicLoc As Integer
        Dim ProdLoc As Integer
        Dim VersLoc As Integer
        Dim ClassLoc As Integer
        Dim VersStr As String = General.NumToStr(CInt(Version))
        Dim ClassStr As String = General.NumToStr([Class])
        ' Each field value is padded to two characters, so it exactly fills one two-character slot
        ' without overlapping the next.
        If Len(LicStr) = 1 Then LicStr = "0" & LicStr
        If Len(ProdStr) = 1 Then ProdStr = "0" & ProdStr
        If Len(VersStr) = 1 Then VersStr = "0" & VersStr
        If Len(ClassStr) = 1 Then ClassStr = "0" & ClassStr
        Dim RandVal As Integer
        'Get a random license location 
        Randomize()
        ' Each pick removes its slot from the list, so no two fields share a slot. The multiplier
        ' shrinks by one with each pick, from 7 to 4, as the list gets shorter.
        RandVal = CInt((Rnd(Now.Ticks) * 7))
        LicLoc = MyLocations.Item(RandVal)
        MyLocations.RemoveAt(RandVal)
        'Get a random product location
        Randomize()
        RandVal = CInt((Rnd(Now.Ticks) * 6))
        ProdLoc = MyLocations.Item(RandVal)
        MyLocations.RemoveAt(RandVal)
        'Get a random version location
        Randomize()
        RandVal = CInt((Rnd(Now.Ticks) * 5))
        VersLoc = MyLocations.Item(RandVal)
        MyLocations.RemoveAt(RandVal)
        'Get a random class location
        Randomize()
        RandVal = CInt((Rnd(Now.Ticks) * 4))
        ClassLoc = MyLocations.Item(RandVal)
        MyLocations.RemoveAt(RandVal)
        'Now, build the serial
        Dim MySerial As String = "XXXXXXXXXXXXXXXXXXXX"
        ' The four slots still in the list are filled with random characters, so unused slots are
        ' not left as 'X'.
        For LocCount = 0 To 3
            MySerial = ReplaceInStr(MySerial, GetRandVal(), MyLocations.Item(LocCount))
        Next
        MySerial = ReplaceInStr(MySerial, LicStr, LicLoc)
        MySerial = ReplaceInStr(MySerial, ProdStr, ProdLoc)
        ' The version text goes into ClassLoc, and position 18 holds ClassLoc. GetLocation reads
        ' the version index from position 18, so it finds the version text; the class field is
        ' swapped the same way, so the two swaps cancel.
        MySerial = ReplaceInStr(MySerial, VersStr, ClassLoc)
        MySerial = ReplaceInStr(MySerial, ClassStr, VersLoc)
        MySerial = ReplaceInStr(MySerial, General.NumToStr(LicLoc), 3)
        MySerial = ReplaceInStr(MySerial, General.NumToStr(ProdLoc), 8)
        MySerial = ReplaceInStr(MySerial, General.NumToStr(ClassLoc), 18)
        MySerial = ReplaceInStr(MySerial, General.NumToStr(VersLoc), 13)
        ' The dashes are added last. GetLocation and the getters remove them again before reading
        ' positions.
        Return General.PutDashes(MySerial)
    End Function


    ''' <summary>
    ''' Sends a serial and its attributes to the web service's AddSerial call, together with a
    ''' time-based pass code. The NFR flag is sent as "1" or "0". The result is the text "True" on
    ''' success, or the exception message and stack trace on failure.
    ''' </summary>
    Public Function UploadSerial(ByVal Serial As String, ByVal ProductName As String, ByVal ProductID As String, ByVal ActivationsAllowed As Integer, ByVal [Class] As Integer, ByVal Version As Double, ByVal CustomerID As String, ByVal Comment As String, ByVal IsNFR As Boolean) As String
        Try
            Dim objSIT As New RallaNixService.registration
            Dim strIsNFR As Integer
            If IsNFR = True Then
                strIsNFR = 1
            Else
                strIsNFR = 0
            End If
            With objSIT
                .AddSerial(Serial, ProductName, ProductID, 0, ActivationsAllowed, [Class], Version, CustomerID, "", "", Comment, CStr(strIsNFR), CStr(0), "", GetPassCode())
            End With
            Return CStr(True)
        Catch ex As Exception
            Return ex.Message & vbCrLf & vbCrLf & ex.StackTrace
        End Try

    End Function
    ''' <summary>
    ''' Drops the seconds and minutes from the current local time, converts it to UTC, formats it,
    ''' hashes it with MD5, and returns the "MISATO_"-prefixed result as Base64. Calls within the
    ''' same local hour therefore get the same value; for example 14:37:52 and 14:05:10 both use
    ''' 14:00:00 before conversion.
    ''' </summary>
    Private Function GetPassCode() As String
        Dim testDate As DateTime = Now.AddSeconds(-Now.Second).AddMinutes(-Now.Minute).ToUniversalTime
        Return Convert.ToBase64String(General.StringToByteArray("MISATO_" & General.MD5(testDate.ToString("M/d/yyyy h:mm:ss tt"))))
    End Function
    ''' <summary>
    ''' Returns two random characters for filler slots. Values 0 to 32 map to '0', 'A'-'H', 'J'-'N',
    ''' 'P'-'Z' or '2'-'9', skipping 'I', 'O' and '1'. For example 9 gives Chr(74), which is 'J',
    ''' and 14 gives Chr(80), which is 'P'.
    ''' </summary>
    Private Function GetRandVal() As String
        Dim lng1 As Integer
        Dim strResult As String
        For lng1 = 0 To 1
            ' Reseeds before each character from General.GRand.
            Randomize(General.GRand(0, 99999))
            Dim sngRandom As Integer = CInt(Rnd(Now.Ticks) * 32)
            If sngRandom >= 9 And sngRandom <= 13 Then
                strResult = strResult & Chr(64 + sngRandom + 1)
            ElseIf sngRandom >= 14 And sngRandom <= 24 Then
                strResult = strResult & Chr(64 + sngRandom + 2)
            ElseIf sngRandom >= 25 Then
                strResult = strResult & Chr(49 + (sngRandom - 24))
            ElseIf sngRandom >= 1 And sngRandom <= 8 Then
                strResult = strResult & Chr(64 + sngRandom)
            ElseIf sngRandom = 0 Then
                strResult = strResult & "0"
            End If
        Next
        Return strResult
    End Function

    ''' <summary>
    ''' Overwrites characters starting at the 1-based StartAt instead of inserting. "XXXXX" with
    ''' "ab" at 2 becomes "X" &amp; "ab" &amp; "XX", which is "XabXX", so a replacement that fits
    ''' leaves the length unchanged.
    ''' </summary>
    Private Function ReplaceInStr(ByVal MainString As String, ByVal Replacement As String, ByVal StartAt As Integer) As String
        Dim StrPartB As String = Mid(MainString, 1, StartAt - 1)
        Dim StrPartD As String = Mid(MainString, StartAt + Len(Replacement), Len(MainString))
        Return StrPartB & Replacement & StrPartD
    End Function
End Class
