Imports RallaNix

' Uses RallaNix as a product does at its start: reads the licence state, then shows the nag screen.
Module Program
    Sub Main()
        Dim objRegistration As New Registration("Software\SoftwareVendor\RallaNix Example", "RallaNix Example", "https://softwarevendor.example/buy", Registration.RegistryHive.CurrentUser, Registration.ProductEnum.Misato)
        Console.WriteLine("Installed:     " & objRegistration.GetInstallDate().ToString("yyyy-MM-dd HH:mm:ss"))
        Console.WriteLine("Registered:    " & objRegistration.IsRegistered())
        Console.WriteLine("Within trial:  " & objRegistration.IsWithinTime())
        objRegistration.ShowDR1NagScreen()
    End Sub
End Module
