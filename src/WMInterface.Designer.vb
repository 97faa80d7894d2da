<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WMInterface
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblTCP = New System.Windows.Forms.Label()
        Me.lblBusy = New System.Windows.Forms.Label()
        Me.lblCarriers = New System.Windows.Forms.Label()
        Me.lblXmtFrame = New System.Windows.Forms.Label()
        Me.lblRcvFrame = New System.Windows.Forms.Label()
        Me.picConstellation = New System.Windows.Forms.PictureBox()
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.mnuMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSetup})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(300, 24)
        '
        'mnuSetup
        '
        Me.mnuSetup.Name = "mnuSetup"
        Me.mnuSetup.Size = New System.Drawing.Size(80, 20)
        Me.mnuSetup.Text = "Basic Setup"
        '
        'lblTCP
        '
        Me.lblTCP.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblTCP.Location = New System.Drawing.Point(8, 32)
        Me.lblTCP.Name = "lblTCP"
        Me.lblTCP.Size = New System.Drawing.Size(60, 20)
        Me.lblTCP.Text = "TCP"
        Me.lblTCP.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblBusy
        '
        Me.lblBusy.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblBusy.Location = New System.Drawing.Point(76, 32)
        Me.lblBusy.Name = "lblBusy"
        Me.lblBusy.Size = New System.Drawing.Size(60, 20)
        Me.lblBusy.Text = "Busy"
        Me.lblBusy.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCarriers
        '
        Me.lblCarriers.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblCarriers.Location = New System.Drawing.Point(144, 32)
        Me.lblCarriers.Name = "lblCarriers"
        Me.lblCarriers.Size = New System.Drawing.Size(148, 20)
        Me.lblCarriers.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblXmtFrame
        '
        Me.lblXmtFrame.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblXmtFrame.Location = New System.Drawing.Point(8, 60)
        Me.lblXmtFrame.Name = "lblXmtFrame"
        Me.lblXmtFrame.Size = New System.Drawing.Size(284, 20)
        Me.lblXmtFrame.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblRcvFrame
        '
        Me.lblRcvFrame.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblRcvFrame.Location = New System.Drawing.Point(8, 88)
        Me.lblRcvFrame.Name = "lblRcvFrame"
        Me.lblRcvFrame.Size = New System.Drawing.Size(284, 20)
        Me.lblRcvFrame.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'picConstellation
        '
        Me.picConstellation.BackColor = System.Drawing.Color.Black
        Me.picConstellation.Location = New System.Drawing.Point(80, 116)
        Me.picConstellation.Name = "picConstellation"
        Me.picConstellation.Size = New System.Drawing.Size(140, 140)
        '
        'tmrPoll
        '
        Me.tmrPoll.Interval = 50
        '
        'WMInterface
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(300, 264)
        Me.Controls.Add(Me.picConstellation)
        Me.Controls.Add(Me.lblRcvFrame)
        Me.Controls.Add(Me.lblXmtFrame)
        Me.Controls.Add(Me.lblCarriers)
        Me.Controls.Add(Me.lblBusy)
        Me.Controls.Add(Me.lblTCP)
        Me.Controls.Add(Me.mnuMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MainMenuStrip = Me.mnuMain
        Me.MaximizeBox = False
        Me.Name = "WMInterface"
        Me.Text = "TNC"
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblTCP As System.Windows.Forms.Label
    Friend WithEvents lblBusy As System.Windows.Forms.Label
    Friend WithEvents lblCarriers As System.Windows.Forms.Label
    Friend WithEvents lblXmtFrame As System.Windows.Forms.Label
    Friend WithEvents lblRcvFrame As System.Windows.Forms.Label
    Friend WithEvents picConstellation As System.Windows.Forms.PictureBox
    Friend WithEvents tmrPoll As System.Windows.Forms.Timer
End Class
