''' <summary>
''' The TNC's main window and the TNC itself: it reads the settings, opens the host ports, shows
''' the status the other parts queue, and runs the sound card, the receive path and the link.
''' </summary>
Public Class WMInterface

    ''' <summary>
    ''' Section name shared by the reads in Load and the write in SaveRegistration, so a saved key
    ''' is read back on the next start.
    ''' </summary>
    Private Const strINISection As String = "WINMOR TNC Form"
    Friend objEncode As New WMEncode

    Private Sub WMInterface_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The INI file sits beside the exe; SaveRegistration writes through this same objINIFile,
        ' so it needs Load to have run first.
        objINIFile = New INIFile(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WINMOR TNC.ini"))
        With WMCB
            .TCPControlPort = objINIFile.GetInteger(strINISection, "TCP Control Port", 8500)
            .TCPAddress = objINIFile.GetString(strINISection, "TCP Address", "127.0.0.1")
            .MyCallsign = objINIFile.GetString(strINISection, "MyCallsign", "")
            .MyGridsquare = objINIFile.GetString(strINISection, "MyGridsquare", "")
            .Registration = objINIFile.GetString(strINISection, "Registration", "")
            .StartMinimized = objINIFile.GetBoolean(strINISection, "StartMinimized", False)
            .WMDebugLog = objINIFile.GetBoolean(strINISection, "DebugLog", False)
            .CommandTrace = objINIFile.GetBoolean(strINISection, "CommandTrace", False)
            .CaptureDevice = objINIFile.GetString(strINISection, "CaptureDevice", "")
            .PlaybackDevice = objINIFile.GetString(strINISection, "PlaybackDevice", "")
            ' These values are fixed at every start, whatever the INI file holds.
            .Suffix = ""
            .Listen = True
            .Bandwidth = 1600
            .DriveLevel = 90
            .Squelch = 5
            .MaxReqCon = 10
            .ResponseDelay = 300
        End With
        ' AuxBW's ten entries all start at the fixed 1600, so this loop must stay after .Bandwidth
        ' is set.
        For intIndex As Integer = 0 To 9
            AuxBW(intIndex) = WMCB.Bandwidth
        Next

        objModulate = New WMModulate
        objDemodulate = New WMDemodulate

        Dim blnPortOpen As Boolean
        ' WMPort reports through the ByRef flag whether the host port opened; on failure only the
        ' TCP label turns red and loading goes on.
        objWMPort = New WMPort(Me, blnPortOpen)
        If Not blnPortOpen Then lblTCP.BackColor = Color.Red
        If WMCB.StartMinimized Then WindowState = FormWindowState.Minimized

        ' A key that does not match MyCallsign opens the registration dialog without blocking; the
        ' handler clears dlgReg when the dialog closes.
        If Not New RegistrationHelper().IsValidRegistrationKey(WMCB.MyCallsign, WMCB.Registration) Then
            dlgReg = New frmRegistration
            AddHandler dlgReg.FormClosed, Sub() dlgReg = Nothing
            dlgReg.Show()
        End If
        tmrPoll.Start()
    End Sub

    Private Sub WMInterface_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Stopping the poll first keeps a tick from running while the port is being closed.
        tmrPoll.Stop()
        If Not IsNothing(objWMPort) Then objWMPort.Close()
    End Sub

    Private Sub mnuSetup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSetup.Click
        Using dlgSetup As New BasicSetup
            dlgSetup.ShowDialog(Me)
        End Using
    End Sub

    ' Applies what the other parts queued for the window
    Private Sub tmrPoll_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrPoll.Tick
        ' Other parts ask for a close or a visibility change through these flags, which are
        ' applied here on the window's own thread.
        If blnForceClose Then Close() : Exit Sub
        If Visible <> blnVisible Then Visible = blnVisible
        PollSoundCard()
        ARQPoll()

        ' Drains the whole queue each tick, except that a close request leaves any later entries
        ' unread.
        While queTNCStatus.Count > 0
            Dim stcStatus As Status = queTNCStatus.Dequeue
            Select Case stcStatus.ControlName
                Case "Squelch"
                    WMCB.Squelch = stcStatus.Value
                Case "WINMOR_TNC.CLOSE"
                    Close()
                    Exit Sub
                Case Else
                    ' The search includes nested controls and uses only the first match. Unknown
                    ' names are dropped, and a Nothing Text or an empty BackColor leaves that
                    ' property as it was.
                    Dim ctlTargets() As Control = Controls.Find(stcStatus.ControlName, True)
                    If ctlTargets.Length = 0 Then Continue While
                    If Not IsNothing(stcStatus.Text) Then ctlTargets(0).Text = stcStatus.Text
                    If Not stcStatus.BackColor.IsEmpty Then ctlTargets(0).BackColor = stcStatus.BackColor
            End Select
        End While
    End Sub

    ' SAVEREGISTRATION: keeps the key only when it checks out for my call sign
    Public Function SaveRegistration(ByVal strKey As String) As Boolean
        ' A key that fails the check for the current call sign is neither stored nor written.
        If Not New RegistrationHelper().IsValidRegistrationKey(WMCB.MyCallsign, strKey) Then Return False
        WMCB.Registration = strKey
        objINIFile.WriteString(strINISection, "Registration", strKey)
        Return True
    End Function

    Public Sub UpdateRobust(ByVal blnRobust As Boolean)
        WMCB.Robust = blnRobust
    End Sub

End Class
