<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BasicSetup
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.OK_Button = New System.Windows.Forms.Button
        Me.Cancel_Button = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.txtGridSquare = New System.Windows.Forms.TextBox
        Me.txtRegistration = New System.Windows.Forms.TextBox
        Me.txtMycall = New System.Windows.Forms.TextBox
        Me.txtTCIPControl = New System.Windows.Forms.TextBox
        Me.txtTCPAddress = New System.Windows.Forms.TextBox
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cmbPlayback = New System.Windows.Forms.ComboBox
        Me.cmbCapture = New System.Windows.Forms.ComboBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.chkStartMinimized = New System.Windows.Forms.CheckBox
        Me.chkDebugLog = New System.Windows.Forms.CheckBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.chkCMDTrace = New System.Windows.Forms.CheckBox
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(13, 415)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(94, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "Update ini"
        Me.ToolTip1.SetToolTip(Me.OK_Button, "Save settings to WINMOR TNC.ini")
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(216, 415)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(91, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        Me.ToolTip1.SetToolTip(Me.Cancel_Button, "Cancel edits and close form.")
        '
        'txtGridSquare
        '
        Me.txtGridSquare.Location = New System.Drawing.Point(185, 76)
        Me.txtGridSquare.Name = "txtGridSquare"
        Me.txtGridSquare.Size = New System.Drawing.Size(77, 20)
        Me.txtGridSquare.TabIndex = 40
        Me.txtGridSquare.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtGridSquare, "Your 6 character grid square (optional)")
        '
        'txtRegistration
        '
        Me.txtRegistration.Location = New System.Drawing.Point(17, 123)
        Me.txtRegistration.Name = "txtRegistration"
        Me.txtRegistration.Size = New System.Drawing.Size(245, 20)
        Me.txtRegistration.TabIndex = 37
        Me.txtRegistration.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtRegistration, "Registration Key for My Call Sign if WINMOR TNC is registered. See Help, Registrat" & _
                "ion.")
        '
        'txtMycall
        '
        Me.txtMycall.Location = New System.Drawing.Point(17, 76)
        Me.txtMycall.Name = "txtMycall"
        Me.txtMycall.Size = New System.Drawing.Size(77, 20)
        Me.txtMycall.TabIndex = 35
        Me.txtMycall.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtMycall, "Your Amateur or MARS call sign. May include optional -SSID 1-15")
        '
        'txtTCIPControl
        '
        Me.txtTCIPControl.Location = New System.Drawing.Point(151, 31)
        Me.txtTCIPControl.Name = "txtTCIPControl"
        Me.txtTCIPControl.Size = New System.Drawing.Size(61, 20)
        Me.txtTCIPControl.TabIndex = 33
        Me.txtTCIPControl.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtTCIPControl, "The base TCPIP port # (default 8500).  This port and the next sequential port are" & _
                " used.")
        '
        'txtTCPAddress
        '
        Me.txtTCPAddress.Location = New System.Drawing.Point(85, 57)
        Me.txtTCPAddress.Name = "txtTCPAddress"
        Me.txtTCPAddress.Size = New System.Drawing.Size(209, 20)
        Me.txtTCPAddress.TabIndex = 38
        Me.txtTCPAddress.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtTCPAddress, "The address for the TCP connection (default = 127.0.0.1")
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.cmbPlayback)
        Me.GroupBox2.Controls.Add(Me.cmbCapture)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.txtGridSquare)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.txtRegistration)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.txtMycall)
        Me.GroupBox2.Location = New System.Drawing.Point(7, 172)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(300, 238)
        Me.GroupBox2.TabIndex = 36
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Extended Setup"
        '
        'cmbPlayback
        '
        Me.cmbPlayback.FormattingEnabled = True
        Me.cmbPlayback.Location = New System.Drawing.Point(6, 212)
        Me.cmbPlayback.Name = "cmbPlayback"
        Me.cmbPlayback.Size = New System.Drawing.Size(273, 21)
        Me.cmbPlayback.TabIndex = 47
        '
        'cmbCapture
        '
        Me.cmbCapture.FormattingEnabled = True
        Me.cmbCapture.Location = New System.Drawing.Point(5, 167)
        Me.cmbCapture.Name = "cmbCapture"
        Me.cmbCapture.Size = New System.Drawing.Size(274, 21)
        Me.cmbCapture.TabIndex = 46
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(13, 196)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(150, 13)
        Me.Label8.TabIndex = 45
        Me.Label8.Text = "Sound Card Playback Device:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(14, 151)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(143, 13)
        Me.Label7.TabIndex = 43
        Me.Label7.Text = "Sound Card Capture Device:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(179, 60)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(83, 13)
        Me.Label2.TabIndex = 41
        Me.Label2.Text = "My Grid Square:"
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.Red
        Me.Label5.Location = New System.Drawing.Point(29, 15)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(233, 45)
        Me.Label5.TabIndex = 39
        Me.Label5.Text = "These parameters are also stored in the WINMOR TNC ini fle but may be changed by " & _
            "the host program."
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(14, 103)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(133, 13)
        Me.Label4.TabIndex = 38
        Me.Label4.Text = "Registration Key (optional):"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 60)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(66, 13)
        Me.Label1.TabIndex = 36
        Me.Label1.Text = "My Call sign:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(48, 34)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(97, 13)
        Me.Label3.TabIndex = 34
        Me.Label3.Text = "Base TCPIP Port#:"
        '
        'chkStartMinimized
        '
        Me.chkStartMinimized.AutoSize = True
        Me.chkStartMinimized.Location = New System.Drawing.Point(58, 89)
        Me.chkStartMinimized.Name = "chkStartMinimized"
        Me.chkStartMinimized.Size = New System.Drawing.Size(172, 17)
        Me.chkStartMinimized.TabIndex = 35
        Me.chkStartMinimized.Text = "Start WINMOR TNC Minimized"
        Me.chkStartMinimized.UseVisualStyleBackColor = True
        '
        'chkDebugLog
        '
        Me.chkDebugLog.AutoSize = True
        Me.chkDebugLog.Location = New System.Drawing.Point(58, 112)
        Me.chkDebugLog.Name = "chkDebugLog"
        Me.chkDebugLog.Size = New System.Drawing.Size(177, 17)
        Me.chkDebugLog.TabIndex = 36
        Me.chkDebugLog.Text = "Enable WM TNC debug logging"
        Me.chkDebugLog.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.Color.Red
        Me.Label6.Location = New System.Drawing.Point(38, 15)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(203, 13)
        Me.Label6.TabIndex = 37
        Me.Label6.Text = "The TCPIP port number must be set here."
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(7, 60)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(72, 13)
        Me.Label9.TabIndex = 39
        Me.Label9.Text = "TCP Address:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkCMDTrace)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.txtTCPAddress)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.chkDebugLog)
        Me.GroupBox1.Controls.Add(Me.chkStartMinimized)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtTCIPControl)
        Me.GroupBox1.Location = New System.Drawing.Point(7, 6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(300, 162)
        Me.GroupBox1.TabIndex = 35
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Core Setup "
        '
        'chkCMDTrace
        '
        Me.chkCMDTrace.AutoSize = True
        Me.chkCMDTrace.Location = New System.Drawing.Point(58, 132)
        Me.chkCMDTrace.Name = "chkCMDTrace"
        Me.chkCMDTrace.Size = New System.Drawing.Size(140, 17)
        Me.chkCMDTrace.TabIndex = 40
        Me.chkCMDTrace.Text = "Enable Command Trace"
        Me.chkCMDTrace.UseVisualStyleBackColor = True
        '
        'BasicSetup
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(312, 441)
        Me.ControlBox = False
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.OK_Button)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "BasicSetup"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "WINMOR TNC BasicSetup"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtGridSquare As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtRegistration As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtMycall As System.Windows.Forms.TextBox
    Friend WithEvents cmbPlayback As System.Windows.Forms.ComboBox
    Friend WithEvents cmbCapture As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtTCIPControl As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents chkStartMinimized As System.Windows.Forms.CheckBox
    Friend WithEvents chkDebugLog As System.Windows.Forms.CheckBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtTCPAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkCMDTrace As System.Windows.Forms.CheckBox

End Class
