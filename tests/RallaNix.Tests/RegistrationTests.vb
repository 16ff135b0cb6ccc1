Imports Microsoft.Win32
Imports System.Windows.Forms

''' <summary>
''' Each test gets its own CurrentUser key from NewProduct; tests never run in parallel because
''' several share General and the folders under ApplicationData.
''' </summary>
Public Class RegistrationTests

    <Fact>
    Public Sub NewRecordsTheInstallDateOnceAndFindsTheLicenceFolder()
        Dim RegLoc As String = Nothing
        Dim objFirst As Registration = NewProduct(RegLoc)
        ' The constructor stores InstallDate encrypted, so an empty read means it was never
        ' written.
        Dim strStored As String = General.ReadRegStr(RegistryHive.CurrentUser, RegLoc, "InstallDate")
        Assert.NotEqual("", strStored)
        Assert.InRange(objFirst.GetInstallDate(), Now.AddMinutes(-1), Now)
        ' A second Registration on the same key must leave the stored date as it was, so the date
        ' is recorded only once; the folder checked below is named after this object's "Second".
        Dim objSecond As New Registration(RegLoc, "Second", "", Registration.RegistryHive.CurrentUser, Registration.ProductEnum.Misato, 1)
        Assert.Equal(strStored, General.ReadRegStr(RegistryHive.CurrentUser, RegLoc, "InstallDate"))
        Assert.Equal(objFirst.GetInstallDate(), objSecond.GetInstallDate())
        Assert.True(IO.Directory.Exists(General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Keystroke\Second")))
    End Sub

    <Fact>
    Public Sub IsWithinTimeEndsThirtyDaysAfterInstall()
        Dim RegLoc As String = Nothing
        Dim objReg As Registration = NewProduct(RegLoc)
        ' The window is under 30 days: a date 29 days back is still within time, while 30 and 31
        ' days back are not; StoreInstallDate writes the same encrypted format the constructor
        ' uses.
        Assert.True(objReg.IsWithinTime())
        StoreInstallDate(RegLoc, Now.AddDays(-29))
        Assert.True(objReg.IsWithinTime())
        StoreInstallDate(RegLoc, Now.AddDays(-30))
        Assert.False(objReg.IsWithinTime())
        StoreInstallDate(RegLoc, Now.AddDays(-31))
        Assert.False(objReg.IsWithinTime())
    End Sub

    <Fact>
    Public Sub IsRegisteredNeedsTheActivationOfTheSerialOnThisMachine()
        Dim RegLoc As String = Nothing
        Assert.False(NewProduct(RegLoc).IsRegistered())
        ' The serial comes from a throwaway product, so only RegLoc's key gets the stored values.
        Dim strSerial As String = NewProduct(Nothing).GenerateMisatoSerial(5, 12, 2)
        General.WriteRegStr(RegistryHive.CurrentUser, RegLoc, "Serial", Encryption.Encrypt(strSerial, True), True)
        General.WriteRegStr(RegistryHive.CurrentUser, RegLoc, "Activation", Encryption.Encrypt("ABCD-EFGH-JKLM-NPQR-STUV", True), True)
        ' A new object reads the stored serial and this fixed activation code, and it must still
        ' not count as registered.
        Assert.False(NewProductAt(RegLoc).IsRegistered())
    End Sub

    Private Function NewProductAt(ByVal RegLoc As String) As Registration
        Return New Registration(RegLoc, "Stored", "", Registration.RegistryHive.CurrentUser, Registration.ProductEnum.Misato)
    End Function

    <Fact>
    Public Sub AStoredSerialReadsBackWhatWentIntoIt()
        Dim RegLoc As String = Nothing
        ' After the serial is stored and read back, GenerateMisatoSerial(7, 12, 2) yields licences
        ' 7, version "1.2" and class Professional, in five dash-separated groups of four capitals
        ' or digits.
        Dim strSerial As String = NewProduct(RegLoc).GenerateMisatoSerial(7, 12, 2)
        Assert.Matches("^[0-9A-Z]{4}(-[0-9A-Z]{4}){4}$", strSerial)
        General.WriteRegStr(RegistryHive.CurrentUser, RegLoc, "Serial", Encryption.Encrypt(strSerial, True), True)
        Dim objReg As Registration = NewProductAt(RegLoc)
        Assert.Equal(strSerial, objReg.GetSerial())
        Assert.Equal("1.2", objReg.GetVersion())
        Assert.Equal(Registration.ProductEnum.Misato, objReg.GetProduct())
        Assert.Equal(Registration.ProductClass.Professional, objReg.GetClass())
        Assert.Equal(7, objReg.GetLicenses())
    End Sub

    <Fact>
    Public Sub TheCompositeCodeIsFixedForASeed()
        ' The code depends only on the seed: it is 20 characters long, unchanged by the dash in
        ' "TEST-MACHINE" or by the second argument, different for another seed, and free of I, O,
        ' 0 and 1; Encrypted:=True returns Encrypt of it, which Decrypt reverses.
        Dim strCode As String = Registration.GetCompositeCode("TESTMACHINE")
        Assert.Equal(20, strCode.Length)
        Assert.Equal(strCode, Registration.GetCompositeCode("TEST-MACHINE", "WK2X-M5UI-FS9M-6LJK-7SKL"))
        Assert.NotEqual(strCode, Registration.GetCompositeCode("OTHERMACHINE"))
        Assert.DoesNotMatch("[IO01]", strCode)
        Assert.Equal(Encryption.Encrypt(strCode, True), Registration.GetCompositeCode("TESTMACHINE", Encrypted:=True))
        Assert.Equal(strCode, Encryption.Decrypt(Registration.GetCompositeCode("TESTMACHINE", Encrypted:=True), True))
    End Sub

    <Fact>
    Public Sub SelfRegisterFailsWithoutTheActivationAndSaysWhy()
        Dim RegLoc As String = Nothing
        Dim objReg As Registration = NewProduct(RegLoc)
        ' A serial alone fails; Result names the activation code, and nothing is written to
        ' Activation.
        Dim objResult As Registration.RegisterResult = objReg.SelfRegister(objReg.GenerateMisatoSerial(1, 10, 0))
        Assert.False(objResult.Successful)
        Assert.Contains("activation code", objResult.Result)
        Assert.Equal("", General.ReadRegStr(RegistryHive.CurrentUser, RegLoc, "Activation"))
        Assert.False(objReg.IsRegistered())
    End Sub

    <Fact>
    Public Sub TheRegisterFormRefusesAWrongActivationAndABadSerial()
        ' The form is built but never shown, so RegisterProduct runs directly on its fields under
        ' a fresh key.
        Dim objForm As New frmRegister With {.RegLoc = "Software\SoftwareVendor\Tests\" & Guid.NewGuid.ToString("N"), .ProdName = "Form", .Hive = RegistryHive.CurrentUser}
        objForm.txtSerial.Text = "ABC"
        objForm.RegisterProduct()
        Assert.Contains("20-character serial", objForm.lblStatus.Text)
        ' A well-formed serial with an activation code that does not match turns the status
        ' DarkRed.
        objForm.txtSerial.Text = "ABCD-EFGH-JKLM-NPQR-STUV"
        objForm.txtActivationCode.Text = "ABCD-EFGH-JKLM-NPQR-STUV"
        objForm.RegisterProduct()
        Assert.Equal(Drawing.Color.DarkRed, objForm.lblStatus.BackColor)
        Assert.Contains("does not match", objForm.lblStatus.Text)
        ' The machine code is the composite code of this machine's name with dashes inserted by
        ' PutDashes.
        Assert.Equal(General.PutDashes(Registration.GetCompositeCode(Environment.MachineName)), objForm.GetMachineCode())
    End Sub

    <Fact>
    Public Sub TheNagScreenShowsTheTrialAndDaysLeft()
        Dim RegLoc As String = Nothing
        Dim objReg As Registration = NewProduct(RegLoc)
        ' Thirty days less ten leaves "20 days left" and a progress value of 20; the extra hour
        ' keeps the elapsed time off the exact day boundary.
        StoreInstallDate(RegLoc, Now.AddDays(-10).AddHours(-1))
        ' WithDialog polls until the modal nag is visible, runs the checks, and then closes it so
        ' that ShowDR1NagScreen returns.
        WithDialog(Of frmNag)(AddressOf objReg.ShowDR1NagScreen,
            Sub(f)
                Assert.Contains("trial mode", f.rtbMessage.Text)
                Assert.Equal("20 days left", f.lblDaysLeft.Text)
                Assert.Equal(20, f.ProgressBar1.Value)
                Assert.True(f.cmdRegister.Visible)
                Assert.True(f.cmdClose.Visible)
                Assert.NotNull(f.PictureBox1.Image)
                Assert.NotNull(f.Icon)
            End Sub)
    End Sub

    <Fact>
    Public Sub TheNoTrialScreenSaysTheTrialIsOverAndWhereToBuy()
        Dim RegLoc As String = Nothing
        Dim objReg As Registration = NewProduct(RegLoc)
        ' The install date is only seconds old, yet this screen still says the trial is over and
        ' shows the purchase address given to NewProduct.
        WithDialog(Of frmNoTrial)(AddressOf objReg.ShowDR1NoTrialScreen,
            Sub(f)
                Assert.Contains("trial of " & f.ProdName & " is over", f.lblMessage.Text)
                Assert.Contains("https://softwarevendor.example/buy", f.lblMessage.Text)
                Assert.True(f.cmdRegister.Visible AndAlso f.cmdClose.Visible)
            End Sub)
    End Sub

    <Fact>
    Public Sub TheRegisterFormShowsTheMachineCode()
        Dim RegLoc As String = Nothing
        Dim objReg As Registration = NewProduct(RegLoc)
        WithDialog(Of frmRegister)(AddressOf objReg.ShowRegisterForm,
            Sub(f)
                ' The text box must hold exactly what GetMachineCode returns, and the serial box
                ' starts empty.
                Assert.Equal(f.GetMachineCode(), f.txtMachineCode.Text)
                Assert.Equal("", f.txtSerial.Text)
                Assert.True(f.chkSnapInToolsRegistration.Visible AndAlso f.cmdRegister.Visible)
            End Sub)
    End Sub

    <Fact>
    Public Sub TheLicenceServiceRefusalReachesTheCaller()
        Dim objReg As Registration = NewProduct(Nothing)
        ' The same refusal reaches the caller in two ways: RegisterSIT throws a WebException,
        ' while UploadSerial returns text containing "refused".
        Assert.Throws(Of Net.WebException)(Function() objReg.RegisterSIT("A", "B", "C", "", "", "", "", "", "", "", "a@b.example", "", "", "", "", "M", 1, 1, 1, 1, 998, "P"))
        Assert.Contains("refused", objReg.UploadSerial("S", "P", "1", 1, 0, 1, "C", "", False))
    End Sub
End Class
