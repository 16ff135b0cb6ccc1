''' <summary>
''' Shown once the trial is over. The caller sets ProdName, ProdURL, RegLoc and Hive before it is
''' shown.
''' </summary>
Public Class frmNoTrial
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set by the caller before Load runs; ProdName and ProdURL fill the title and the message.
    ''' </summary>
    Friend ProdName As String
    Friend ProdURL As String
    ''' <summary>
    ''' Not used by this form; cmdRegister_Click passes RegLoc and Hive on to frmRegister, which
    ''' stores the codes under that key.
    ''' </summary>
    Friend RegLoc As String
    Friend Hive As Microsoft.Win32.RegistryHive

    Private Sub frmNoTrial_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Text = ProdName
        Me.PictureBox1.Image = My.Resources.logo
        lblMessage.Text = "The trial of " & ProdName & " is over, and " & ProdName & " no longer functions.  If you would like to purchase " & ProdName & " then please go to " & ProdURL & ".  If you have already purchased it, click Register.  If you have any questions, please contact service@softwarevendor.example."
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub cmdRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRegister.Click
        Dim frmReg As New frmRegister
        frmReg.RegLoc = RegLoc
        frmReg.ProdName = ProdName
        frmReg.Hive = Hive
        ' The dialog is modal, so this form waits until it closes and then stays open whatever the
        ' result.
        frmReg.ShowDialog()
    End Sub

End Class
