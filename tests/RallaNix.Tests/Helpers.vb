Imports Microsoft.Win32
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Helpers
    ''' <summary>
    ''' A product of its own under CurrentUser for one test, so no test sees another's codes.
    ''' </summary>
    Friend Function NewProduct(ByRef RegLoc As String) As Registration
        RegLoc = "Software\SoftwareVendor\Tests\" & Guid.NewGuid.ToString("N")
        Return New Registration(RegLoc, "Test " & RegLoc.Substring(RegLoc.Length - 8), "https://softwarevendor.example/buy", Registration.RegistryHive.CurrentUser, Registration.ProductEnum.Misato)
    End Function

    Friend Sub StoreInstallDate(ByVal RegLoc As String, ByVal Installed As Date)
        General.WriteRegStr(RegistryHive.CurrentUser, RegLoc, "InstallDate", Encryption.Encrypt(Installed.ToString("yyyy-MM-dd h:mm:ss tt"), True), True)
    End Sub

    ''' <summary>
    ''' Runs Show, which opens a modal dialog, and hands the dialog of type T to Inspect once it is
    ''' up; then closes it.
    ''' </summary>
    Friend Sub WithDialog(Of T As Form)(ByVal Show As Action, ByVal Inspect As Action(Of T))
        Dim objFound As T = Nothing
        Dim objError As Exception = Nothing
        Dim objTimer As New Timer With {.Interval = 300}
        AddHandler objTimer.Tick, Sub()
                                      objFound = Application.OpenForms.OfType(Of T).FirstOrDefault
                                      If objFound Is Nothing OrElse Not objFound.Visible Then Return
                                      objTimer.Stop()
                                      Try
                                          Inspect(objFound)
                                      Catch ex As Exception
                                          objError = ex
                                      End Try
                                      objFound.Close()
                                  End Sub
        objTimer.Start()
        Show()
        objTimer.Dispose()
        If objError IsNot Nothing Then Throw objError
        Assert.NotNull(objFound)
    End Sub
End Module
