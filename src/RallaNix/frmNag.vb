''' <summary>
''' Shows a trial or thank-you message for a product, with its logo and a countdown of trial days,
''' and lets the user open a registration dialog. The caller sets ProdName, ProdURL, RegLoc, Hive
''' and IsRegistered before the form loads, and the Load handler reads everything else from the
''' registry under Hive and RegLoc: install path, serial and an encrypted install date. Load picks a
''' logo from disk or an embedded resource, sizes the form to the message text and fills the
''' days-left bar. When the embedded logo is used, a transparent label over it is painted with the
''' product name at a size FontWizard fits to the label. The Register button opens frmRegister with
''' the same registry settings, then re-reads the serial to switch between trial and purchased text.
''' </summary>
Public Class frmNag
    Inherits System.Windows.Forms.Form

    Friend ProdName As String
    Friend ProdURL As String
    Friend RegLoc As String
    Friend Hive As Microsoft.Win32.RegistryHive
    ''' <summary>
    ''' Decides at load time whether the purchased layout is shown; Load does not inspect the
    ''' serial's content to decide this.
    ''' </summary>
    Friend IsRegistered As Boolean = False
    ''' <summary>
    ''' Only read by the Register button, which hides the consultant registration checkbox on the
    ''' dialog when this is True.
    ''' </summary>
    Friend Property DisableConsultantReg() As Boolean
        Get
            Return boolDisableConsultantReg
        End Get
        Set(ByVal Value As Boolean)
            boolDisableConsultantReg = Value
        End Set
    End Property
    Private boolDisableConsultantReg As Boolean = False

    Private Sub frmNag_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strInstallLoc As String
        Dim strImagePath As String
        Dim bExists As Boolean = False
        Dim boolUsingEVLEVANLogo As Boolean = False

        ' The install path is joined to "logo.png" with no separator, so a logo is found here only
        ' when the stored value ends with one.
        strInstallLoc = General.ReadRegStr(Hive, RegLoc, "InstallPath")

        ' get the logo from the folder where the program has been installed
        strImagePath = strInstallLoc & "logo.png"

        bExists = False
        Try
            bExists = System.IO.File.Exists(strImagePath)
        Catch

        End Try

        ' If the logo is missing, try and find the logo in the roaming application data folder as a last resort before using the default EVLEVAN logo
        If bExists = False Then
            ' Fallback location is a vendor folder named after ProdName under the roaming
            ' application data folder; strImagePath is replaced only if a file exists there.
            If System.IO.File.Exists(General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\SoftwareVendor\" & ProdName & "\logo.png")) Then
                strImagePath = General.SafePath(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\SoftwareVendor\" & ProdName & "\logo.png")
            End If
        End If

        Try
            Try
                If System.IO.File.Exists(strImagePath) Then
                    Dim objImage As Image
                    ' The file is read into memory, so it is not kept open while the image is shown.
                    objImage = Image.FromStream(New IO.MemoryStream(IO.File.ReadAllBytes(strImagePath)))
                    Me.PictureBox1.Image = objImage
                Else
                    ' Using the embedded logo sets the flag that later overlays a title label,
                    ' because that image carries no product name.
                    Me.PictureBox1.Image = My.Resources.logo
                    boolUsingEVLEVANLogo = True
                End If
            Catch ex As Exception
                Me.PictureBox1.Image = My.Resources.logo
                boolUsingEVLEVANLogo = True
            End Try

            Me.Text = ProdName

            ' If the program has just been installed, it will be a trial.
            Dim strSerial As String

            strSerial = General.ReadRegStr(Hive, RegLoc, "Serial")
            ' A missing Serial value always yields trial text; a present serial yields purchased
            ' text only if the caller set IsRegistered.
            If strSerial Is Nothing Then
                rtbMessage.Text = "Thank you for trying out " & ProdName & ".  You are currently running in trial mode.  " & ProdName & " will function for 30 days and then cease functioning.  If you would like to purchase " & ProdName & " then please go to " & ProdURL & ".  If you have any questions, please contact service@softwarevendor.example."
            ElseIf IsRegistered = True Then
                rtbMessage.Text = "Thank you for purchasing " & ProdName & "!" & Chr(13) & Chr(10) & "If you ever have any trouble, please contact service@softwarevendor.example."
                rtbMessage.SelectionStart = 0
                rtbMessage.SelectionLength = rtbMessage.TextLength
                rtbMessage.SelectionAlignment = HorizontalAlignment.Center
                rtbMessage.SelectionFont = New Font("Arial", 8, FontStyle.Bold)
                Me.cmdRegister.Visible = False
                Me.ProgressBar1.Visible = False
                Me.lblDaysLeft.Visible = False
            Else
                rtbMessage.Text = "Thank you for trying out " & ProdName & ".  You are currently running in trial mode.  " & ProdName & " will function for 30 days and then cease functioning.  If you would like to purchase " & ProdName & " then please go to " & ProdURL & ".  If you have any questions, please contact service@softwarevendor.example."
            End If

            Dim ptLastChar As Point
            Dim astrText() As String
            Dim i As Integer
            Dim intShift As Integer
            Dim strText As String
            Dim objFont As Font

            ' Y is the top of the last character, so the character's height is added below to
            ' reach the text's bottom edge.
            ptLastChar = Me.rtbMessage.GetPositionFromCharIndex(rtbMessage.TextLength - 1)

            ' Format the last line correctly in order to calculate the height correctly
            ' Reverse the array because we want the line from the last paragraph.  Shifting the string to the left
            ' doesn't work on lines that are more than one paragraph.
            astrText = rtbMessage.Lines
            Array.Reverse(astrText)
            objFont = Nothing

            If Not astrText Is Nothing AndAlso astrText.Length > 0 Then
                strText = astrText(0)

                ' Determine the intShift needed to see the last char
                strText = Me.rtbMessage.Text
                ' The last line carries no trailing line break, so its start index is total length
                ' minus its length, e.g. "ab\ncd" gives 5 - 2 = 3, and the loop visits indices 3
                ' and 4.
                intShift = strText.Length - astrText(0).Length
                For i = 0 To astrText(0).Length - 1
                    ' Shift to the next char
                    rtbMessage.SelectionStart = intShift + i
                    rtbMessage.SelectionLength = 1
                    If objFont Is Nothing Then
                        objFont = rtbMessage.SelectionFont
                    Else
                        ' Keeps the largest font found on the last line, so the measured height
                        ' covers its tallest character.
                        If rtbMessage.SelectionFont.Size > objFont.Size Then objFont = rtbMessage.SelectionFont
                    End If
                Next
            End If

            Dim g As Graphics
            Dim s As SizeF
            Dim intLastCharHeight As Integer = 0
            Try
                g = Me.rtbMessage.CreateGraphics()
                ' If no font was found, MeasureString throws, the catch swallows it and
                ' intLastCharHeight stays 0.
                s = g.MeasureString("A", objFont)
                intLastCharHeight = CInt(s.Height)
                g.Dispose()
            Catch ex As Exception
            End Try

            Me.rtbMessage.SelectionStart = 0
            Me.rtbMessage.SelectionLength = 0

            ' Picture, gap, text bottom, gap and 64 pixels for the controls below, e.g. 100 + 8 +
            ' (60 + 14) + 8 + 64 = 254.
            Me.Height = Me.PictureBox1.Height + 8 + (ptLastChar.Y + intLastCharHeight) + 8 + 64

            Dim intDaysLeft As Integer
            Dim dtInstallDate As Date
            Dim strInstallDate As String

            ' A missing or undecryptable install date leaves 1900, so the days-left count falls
            ' far below zero and is clamped to 0.
            dtInstallDate = CDate("1900-01-01")
            Try
                strInstallDate = General.ReadRegStr(Hive, RegLoc, "InstallDate")
                dtInstallDate = CDate(Encryption.Decrypt(strInstallDate, True))
            Catch ex As Exception
                Try
                    ' Retries the same key path under CurrentUser when the configured hive has no
                    ' readable date.
                    strInstallDate = General.ReadRegStr(Microsoft.Win32.RegistryHive.CurrentUser, RegLoc, "InstallDate")
                    dtInstallDate = CDate(Encryption.Decrypt(strInstallDate, True))
                Catch
                End Try
            End Try

            ' Days counts whole elapsed days, truncated, e.g. an install 10.7 days ago gives 30 -
            ' 10 = 20 days left.
            intDaysLeft = 30 - System.TimeSpan.FromTicks(Now.Ticks - dtInstallDate.Ticks).Days

            If intDaysLeft < 0 Then intDaysLeft = 0
            ' Maximum matches the 30-day trial used in the message and the subtraction above.
            Me.ProgressBar1.Maximum = 30
            Me.ProgressBar1.Value = intDaysLeft

            lblDaysLeft.Text = CStr(intDaysLeft) & " days left"
        Catch ex As Exception
        End Try

        If boolUsingEVLEVANLogo Then
            ' Place the text on top of the image because no bitmap has been found.  The image is transparent so we have to overlay the picture with the text.
            ' There is unfortunately no safe way to read the text of the title bar, so we make the assumption that it is the product name.
            ' http://msdn.microsoft.com/en-us/library/ms997566.aspx
            Dim lblImageTitle As New Label()
            ' Label takes 80% of the picture's height and two-thirds of its width, e.g. a 100x300
            ' picture gives an 80x200 label placed 10 pixels from the top.
            lblImageTitle.Height = CInt(Me.PictureBox1.Height * 0.8)
            lblImageTitle.Width = CInt(Me.PictureBox1.Width * (2 / 3))
            lblImageTitle.Top = CInt(Me.PictureBox1.Height * 0.1)
            lblImageTitle.Left = CInt(Me.PictureBox1.Height * 0.1)
            ' Parenting to the picture box makes the transparent background show the logo rather
            ' than the form.
            lblImageTitle.Parent = Me.PictureBox1
            lblImageTitle.BackColor = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Transparent)
            lblImageTitle.ForeColor = Color.Black
            ' The label's own text is never set; this handler draws ProdName scaled to fit
            ' instead.
            AddHandler lblImageTitle.Paint, AddressOf TransparentLabelPaintHandler

            'Add the label to the PictureBox control's Controls collection.
            Me.PictureBox1.Controls.Add(lblImageTitle)
        End If

    End Sub

    Private Sub TransparentLabelPaintHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The cast holds because Paint always raises PaintEventArgs even though the handler
        ' declares EventArgs.
        FontWizard.OnPaint(sender, CType(e, PaintEventArgs), ProdName)
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub cmdRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRegister.Click
        Dim strSerial As String

        Dim frmReg As New frmRegister
        frmReg.RegLoc = RegLoc
        frmReg.ProdName = ProdName
        frmReg.Hive = Hive
        If Me.boolDisableConsultantReg Then
            frmReg.chkSnapInToolsRegistration.Visible = False
        End If
        ' The dialog is modal, so the serial read below sees whatever the registration stored
        ' before it closed.
        frmReg.ShowDialog()

        strSerial = General.ReadRegStr(Hive, RegLoc, "Serial")
        If strSerial Is Nothing Then
            rtbMessage.Text = "Thank you for trying out " & ProdName & ".  You are currently running in trial mode.  " & ProdName & " will function for 30 days and then cease functioning.  If you would like to purchase " & ProdName & " then please go to " & ProdURL & ".  If you have any questions, please contact service@softwarevendor.example."
        ElseIf strSerial.Length > 3 Then        ' If the program has been registered
            rtbMessage.Text = "Thank you for purchasing " & ProdName & "!" & Chr(13) & Chr(10) & "If you ever have any trouble, please contact service@softwarevendor.example."
            rtbMessage.SelectionStart = 0
            rtbMessage.SelectionLength = rtbMessage.TextLength
            rtbMessage.SelectionAlignment = HorizontalAlignment.Center
            rtbMessage.SelectionFont = New Font("Arial", 8, FontStyle.Bold)
            Me.cmdRegister.Visible = False
            Me.ProgressBar1.Visible = False
            Me.lblDaysLeft.Visible = False
            ' Clears the whole-text selection used for centring and bolding so nothing is left
            ' highlighted.
            rtbMessage.SelectionStart = 0
            rtbMessage.SelectionLength = 0
        Else
            rtbMessage.Text = "Thank you for trying out " & ProdName & ".  You are currently running in trial mode.  " & ProdName & " will function for 30 days and then cease functioning.  If you would like to purchase " & ProdName & " then please go to " & ProdURL & ".  If you have any questions, please contact service@softwarevendor.example."
        End If

    End Sub

    ''' <summary>
    ''' Fits a string to a rectangle by scaling a font, and paints a control's text centred at that
    ''' size.
    ''' </summary>
    Friend Class FontWizard
        ' http://www.dreamincode.net/code/snippet959.htm
        Public Shared Function FlexFont(ByVal g As Graphics, ByVal minFontSize As Single, ByVal maxFontSize As Single, ByVal layoutSize As Size, ByVal s As String, ByVal f As Font, ByRef extent As SizeF) As Font
            ' With equal bounds the font is forced to that size and returned unscaled at the next
            ' check; with max below min the incoming font is returned as is.
            If maxFontSize = minFontSize Then
                f = New Font(f.FontFamily, minFontSize, f.Style)
            End If
            extent = g.MeasureString(s, f)
            If maxFontSize <= minFontSize Then
                Return f
            End If
            Dim hRatio As Single = layoutSize.Height / extent.Height
            Dim wRatio As Single = layoutSize.Width / extent.Width
            ' The smaller ratio keeps the text within both dimensions, e.g. layout 300x40 and
            ' extent 200x20 at size 10 give ratios 2 and 1.5, so size 15.
            Dim ratio As Single = If(hRatio < wRatio, hRatio, wRatio)
            Dim newSize As Single = f.Size * ratio
            ' The clamp can still leave text larger than the layout when minFontSize is reached.
            If newSize < minFontSize Then
                newSize = minFontSize
            ElseIf newSize > maxFontSize Then
                newSize = maxFontSize
            End If
            f = New Font(f.FontFamily, newSize, f.Style)
            ' Re-measures at the final size so the caller's ByRef extent matches the returned
            ' font.
            extent = g.MeasureString(s, f)
            Return f
        End Function
        Public Shared Sub OnPaint(ByVal sender As Object, ByVal e As PaintEventArgs, ByVal text As String)
            Dim ctrl As Object = TryCast(sender, Control)
            If ctrl Is Nothing Then
                Return
            End If

            ctrl.Text = String.Empty   ' Avoid double-text.
            Dim r As Object = ctrl.ClientRectangle
            Dim extent As SizeF

            ' The clone is disposed here instead of the control's own Font. The scaled font and the
            ' brush are disposed with it.
            Using f As Font = CType(CType(ctrl, Control).Font.Clone(), Font), af As Font = FlexFont(e.Graphics, 5, 50, r.Size, text, f, extent), b As New SolidBrush(ctrl.ForeColor)
                ' Centres the measured extent, e.g. a 200-wide box and 150-wide text start at x =
                ' 25.
                Dim p As New PointF((r.Width - extent.Width) / 2, (r.Height - extent.Height) / 2)
                e.Graphics.DrawString(text, af, b, p)
            End Using
        End Sub

    End Class

End Class
