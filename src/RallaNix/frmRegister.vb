Imports System.IO

''' <summary>
''' Registration dialog. The caller sets RegLoc, ProdName and Hive (and RegFilePath where the
''' License.dat file lives) before it is shown or before RegisterProduct is called.
''' </summary>
Public Class frmRegister
    Inherits System.Windows.Forms.Form

    Friend RegLoc As String
    Friend ProdName As String
    Friend Hive As Microsoft.Win32.RegistryHive
    Friend RegFilePath As String = ""
    Friend objProduct As Registration.ProductEnum

    Private Sub frmRegister_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Text = "Register " & ProdName
        Me.PictureBox1.Image = My.Resources.logo
        Dim objStored As Registration = StoredCodes()
        Me.txtSerial.Text = objStored.GetSerial()
        Me.txtMachineCode.Text = GetMachineCode()
        Me.txtActivationCode.Text = objStored.GetActivationCode()
    End Sub

    ''' <summary>
    ''' The codes stored for this product, read as the product reads them.
    ''' </summary>
    Private Function StoredCodes() As Registration
        Dim objHive As Registration.RegistryHive = Registration.RegistryHive.LocalMachine
        If Hive = Microsoft.Win32.RegistryHive.CurrentUser Then objHive = Registration.RegistryHive.CurrentUser
        Return New Registration(RegLoc, ProdName, "", objHive, objProduct)
    End Function

    ''' <summary>
    ''' The composite code of this machine's name, which Registration.IsRegistered checks against.
    ''' </summary>
    Friend Function GetMachineCode() As String
        Return General.PutDashes(Registration.GetCompositeCode(Environment.MachineName, "WK2XM5UIFS9M6LJK7SKL", False))
    End Function

    ''' <summary>
    ''' The activation code stored for this product; blank when none is.
    ''' </summary>
    Friend Function GetActivationCode() As String
        Return StoredCodes().GetActivationCode()
    End Function

    ''' <summary>
    ''' Checks the activation code against the serial and this machine as IsRegistered does. When it
    ''' fits, the codes are stored and lblStatus turns DarkGreen; otherwise lblStatus gives the reason.
    ''' </summary>
    Friend Sub RegisterProduct()
        Dim strSerial As String = General.NoDashes(txtSerial.Text).Trim.ToUpper
        Dim strMachineCode As String = GetMachineCode()
        Dim strActivation As String = General.NoDashes(txtActivationCode.Text).Trim.ToUpper
        lblStatus.ForeColor = Color.White
        lblStatus.BackColor = Color.DarkRed
        If strSerial.Length <> 20 Then
            lblStatus.Text = "Please enter the 20-character serial number of " & ProdName & "."
        ElseIf strActivation.Length = 0 Then
            lblStatus.Text = "Please enter the activation code that was issued for this serial number and machine code."
        ElseIf strActivation <> General.NoDashes(Registration.GetCompositeCode(strSerial, strMachineCode, False)) Then
            lblStatus.Text = "The activation code does not match this serial number and machine code."
        Else
            StoreCode("Serial", General.PutDashes(strSerial))
            StoreCode("MachineCode", strMachineCode)
            StoreCode("Activation", General.PutDashes(strActivation))
            StoreCode("ActivationCode", General.PutDashes(strActivation))
            If GStr(RegFilePath).Trim.Length > 0 Then
                Dim tmpTable As New DataTable("Data")
                tmpTable.Columns.Add("Name", GetType(String))
                tmpTable.Columns.Add("Value", GetType(String))
                tmpTable.Rows.Add("Serial", General.PutDashes(strSerial))
                tmpTable.Rows.Add("MachineCode", strMachineCode)
                tmpTable.Rows.Add("ActivationCode", General.PutDashes(strActivation))
                Dim tmpSet As New DataSet("Registration")
                tmpSet.Tables.Add(tmpTable)
                Dim sw As New StringWriter
                tmpSet.WriteXml(sw)
                File.WriteAllText(RegFilePath, Encryption.Encrypt(sw.ToString, False))
            End If
            lblStatus.BackColor = Color.DarkGreen
            lblStatus.Text = "Thank you for registering " & ProdName & "."
        End If
    End Sub

    ''' <summary>
    ''' Stores a code encrypted under RegLoc in Hive, or in CurrentUser when Hive can't be written.
    ''' </summary>
    Private Sub StoreCode(ByVal ValueName As String, ByVal Value As String)
        If Not General.WriteRegStr(Hive, RegLoc, ValueName, Encryption.Encrypt(Value, True), True) Then
            General.WriteRegStr(Microsoft.Win32.RegistryHive.CurrentUser, RegLoc, ValueName, Encryption.Encrypt(Value, True), True)
        End If
    End Sub

    Private Sub cmdRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRegister.Click
        RegisterProduct()
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

End Class
