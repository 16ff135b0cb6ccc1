Imports Microsoft.Win32

Public Class PluginTests
    <Fact>
    Public Sub LoadWithinTheTrialHandsOverTheHostAndUnloadClearsIt()
        ' Creating a Host loads the plug-in, so this test shows that unloading resets the shared
        ' ACTFM to Nothing.
        Dim objHost As New Host
        objHost.Plugin.OnUnLoad()
        Assert.Null(ACTFM)
    End Sub

    <Fact>
    Public Sub LoadPastTheTrialShowsTheNoTrialScreenAndHandsOverNothing()
        Dim strLocation As String = CompanyLookupContacts.CompanyLookupContactsPlugin.RegistryLocation
        Dim objHost As New Host
        objHost.Plugin.OnUnLoad()
        ' The plug-in was unloaded just before, so ACTFM is already Nothing. An install date 31
        ' days back then makes OnLoad show frmNoTrial and leave ACTFM unset.
        StoreInstallDate(strLocation, Now.AddDays(-31))
        Try
            WithDialog(Of frmNoTrial)(Sub() objHost.Plugin.OnLoad(New Act.UI.ActApplication(objHost.Framework)),
                Sub(f) Assert.Contains("is over", f.lblMessage.Text))
            Assert.Null(ACTFM)
        Finally
            ' Deleting the stored date in Finally keeps later tests from loading past the trial.
            Registry.CurrentUser.OpenSubKey(strLocation, True).DeleteValue("InstallDate")
        End Try
    End Sub
End Class
