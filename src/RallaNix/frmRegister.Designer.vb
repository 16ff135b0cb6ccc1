<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRegister
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblSerial As System.Windows.Forms.Label
    Friend WithEvents txtSerial As System.Windows.Forms.TextBox
    Friend WithEvents lblMachineCode As System.Windows.Forms.Label
    Friend WithEvents txtMachineCode As System.Windows.Forms.TextBox
    Friend WithEvents lblActivationCode As System.Windows.Forms.Label
    Friend WithEvents txtActivationCode As System.Windows.Forms.TextBox
    Friend WithEvents chkSnapInToolsRegistration As System.Windows.Forms.CheckBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents cmdRegister As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.lblSerial = New System.Windows.Forms.Label
        Me.txtSerial = New System.Windows.Forms.TextBox
        Me.lblMachineCode = New System.Windows.Forms.Label
        Me.txtMachineCode = New System.Windows.Forms.TextBox
        Me.lblActivationCode = New System.Windows.Forms.Label
        Me.txtActivationCode = New System.Windows.Forms.TextBox
        Me.chkSnapInToolsRegistration = New System.Windows.Forms.CheckBox
        Me.lblStatus = New System.Windows.Forms.Label
        Me.cmdRegister = New System.Windows.Forms.Button
        Me.cmdClose = New System.Windows.Forms.Button
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(520, 88)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.PictureBox1.TabStop = False
        '
        'lblSerial
        '
        Me.lblSerial.Location = New System.Drawing.Point(8, 100)
        Me.lblSerial.Name = "lblSerial"
        Me.lblSerial.Size = New System.Drawing.Size(120, 20)
        Me.lblSerial.Text = "&Serial number:"
        '
        'txtSerial
        '
        Me.txtSerial.Location = New System.Drawing.Point(136, 98)
        Me.txtSerial.Name = "txtSerial"
        Me.txtSerial.Size = New System.Drawing.Size(376, 20)
        Me.txtSerial.TabIndex = 0
        '
        'lblMachineCode
        '
        Me.lblMachineCode.Location = New System.Drawing.Point(8, 128)
        Me.lblMachineCode.Name = "lblMachineCode"
        Me.lblMachineCode.Size = New System.Drawing.Size(120, 20)
        Me.lblMachineCode.Text = "Machine code:"
        '
        'txtMachineCode
        '
        Me.txtMachineCode.Location = New System.Drawing.Point(136, 126)
        Me.txtMachineCode.Name = "txtMachineCode"
        Me.txtMachineCode.ReadOnly = True
        Me.txtMachineCode.Size = New System.Drawing.Size(376, 20)
        Me.txtMachineCode.TabIndex = 1
        '
        'lblActivationCode
        '
        Me.lblActivationCode.Location = New System.Drawing.Point(8, 156)
        Me.lblActivationCode.Name = "lblActivationCode"
        Me.lblActivationCode.Size = New System.Drawing.Size(120, 20)
        Me.lblActivationCode.Text = "&Activation code:"
        '
        'txtActivationCode
        '
        Me.txtActivationCode.Location = New System.Drawing.Point(136, 154)
        Me.txtActivationCode.Name = "txtActivationCode"
        Me.txtActivationCode.Size = New System.Drawing.Size(376, 20)
        Me.txtActivationCode.TabIndex = 2
        '
        'chkSnapInToolsRegistration
        '
        Me.chkSnapInToolsRegistration.Location = New System.Drawing.Point(136, 180)
        Me.chkSnapInToolsRegistration.Name = "chkSnapInToolsRegistration"
        Me.chkSnapInToolsRegistration.Size = New System.Drawing.Size(376, 20)
        Me.chkSnapInToolsRegistration.TabIndex = 3
        Me.chkSnapInToolsRegistration.Text = "This is a Snap-In Tools consultant registration"
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(8, 208)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(504, 40)
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdRegister
        '
        Me.cmdRegister.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdRegister.Location = New System.Drawing.Point(8, 256)
        Me.cmdRegister.Name = "cmdRegister"
        Me.cmdRegister.Size = New System.Drawing.Size(80, 24)
        Me.cmdRegister.TabIndex = 4
        Me.cmdRegister.Text = "&Register"
        '
        'cmdClose
        '
        Me.cmdClose.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cmdClose.Location = New System.Drawing.Point(432, 256)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(80, 24)
        Me.cmdClose.TabIndex = 5
        Me.cmdClose.Text = "&Close"
        '
        'frmRegister
        '
        Me.AcceptButton = Me.cmdRegister
        Me.CancelButton = Me.cmdClose
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(520, 288)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.cmdRegister)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.chkSnapInToolsRegistration)
        Me.Controls.Add(Me.txtActivationCode)
        Me.Controls.Add(Me.lblActivationCode)
        Me.Controls.Add(Me.txtMachineCode)
        Me.Controls.Add(Me.lblMachineCode)
        Me.Controls.Add(Me.txtSerial)
        Me.Controls.Add(Me.lblSerial)
        Me.Controls.Add(Me.PictureBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmRegister"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
