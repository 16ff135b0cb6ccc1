''' <summary>
''' The plug-in the CRM host loads. Within the trial (or once registered) it hands the host's
''' framework to ACTFMFunctions; past the trial it shows the no-trial screen and hands over nothing.
''' </summary>
Public Class CompanyLookupContactsPlugin
    Implements Act.UI.IPlugin

    Friend Const RegistryLocation As String = "Software\SoftwareVendor\Company Lookup Contacts"

    Public Sub OnLoad(ByVal ActApplication As Act.UI.ActApplication) Implements Act.UI.IPlugin.OnLoad
        Dim objRegistration As New Registration(RegistryLocation, "Company Lookup Contacts", "https://softwarevendor.example/companylookupcontacts", Registration.RegistryHive.CurrentUser, Registration.ProductEnum.CompanyLookupContacts)
        If Not objRegistration.IsWithinTime() Then
            objRegistration.ShowDR1NoTrialScreen()
            Exit Sub
        End If
        ACTFMFunctions.ACTFM = ActApplication.ActFramework
        ACTFMFunctions.StartShell()
    End Sub

    Public Sub OnUnLoad() Implements Act.UI.IPlugin.OnUnLoad
        ACTFMFunctions.ACTFM = Nothing
        ACTFMFunctions.ForgetUsers()
    End Sub
End Class
