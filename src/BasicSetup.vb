' A settings dialog for the call sign, grid square, registration key, TCP control address and
' port, startup and logging flags, and the sound devices. On load it copies values from WMCB into
' the controls and fills the playback and capture lists from DirectSound. On OK it validates the
' input, then stores the values in WMCB and writes them to objINIFile under the "WINMOR TNC Form"
' section. Option Compare Text makes the string comparisons in this file case-insensitive.
Option Compare Text

Public Class BasicSetup

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        'Perform validations
        Dim TCPIPControlPort As UShort

        'Verify new call sign
        If Not IsValidRadioCallsign(txtMycall.Text.Trim) Then
            ' A failed check returns before anything is stored, so WMCB and the INI file keep
            ' their old values.
            MsgBox("Call sign " & txtMycall.Text.Trim & " is not a valid radio call sign!", vbExclamation Or vbMsgBoxSetForeground, "Invalid Call Sign!")
            Exit Sub
        End If

        Try
            ' Rejects non-numeric or out-of-range text such as "abc", "-1" or "70000" by catching
            ' the exception from the conversion to UShort.
            TCPIPControlPort = CType(txtTCIPControl.Text.Trim, UShort)

        Catch e4 As Exception
            MsgBox("TCPIP Control port must be an integer < 65536!", vbExclamation, "Invalid TCP Control Port number!")
            Exit Sub
        End Try

        'Verify grid square is either 0 or 6 characters long
        If Not txtGridSquare.Text.Trim.Length = 0 Then
            ' An empty grid square is accepted; otherwise only the length is checked, so "EM12ab"
            ' passes and "EM12" is rejected.
            If Not txtGridSquare.Text.Trim.Length = 6 Then
                MsgBox("Grid squares must be 6 characters!", vbExclamation, "Invalid Grid Square!")
                Exit Sub

            End If

        End If

        ' Verify registration key
        Dim Callsign As String = txtMycall.Text.Trim.ToUpper
        Dim ProgKey As String = txtRegistration.Text.Trim
        ' The key is checked only when both fields are filled in; an empty key leaves the stored
        ' registration and its check date unchanged.
        If Not Callsign = "" And Not ProgKey = "" Then

            Dim winlinkHelper As New RegistrationHelper
            If Not winlinkHelper.IsValidRegistrationKey(txtMycall.Text.Trim.ToUpper, txtRegistration.Text.Trim, True) Then
                ' This does not exit, so the remaining settings are still saved below; only the
                ' registration fields are skipped.
                MsgBox("Registration key does not match call sign.", MsgBoxStyle.OkOnly, "Invalid Registration key")
                'Don't update the ini if registration key is bad.
            Else


                WMCB.Registration = txtRegistration.Text.Trim
                objINIFile.WriteString("WINMOR TNC Form", "Registration", txtRegistration.Text.Trim)
                objINIFile.WriteString("WINMOR TNC Form", "Last Registration Check", FormatNetworkDate(System.DateTime.UtcNow))
                ' WMCB.MyCallsign is assigned further down, so this logs the call sign held before
                ' this dialog.
                If WMCB.WMDebugLog Then WMLogs.WriteDebug("[BasicSetup] Callsign=" & WMCB.MyCallsign & "; Key=" & WMCB.Registration)
            End If
        End If

        'Update global control block
        WMCB.TCPControlPort = CType(txtTCIPControl.Text, Integer)
        WMCB.TCPAddress = txtTCPAddress.Text.Trim
        WMCB.MyCallsign = txtMycall.Text.Trim.ToUpper
        WMCB.MyGridsquare = txtGridSquare.Text.Trim.ToUpper
        WMCB.StartMinimized = chkStartMinimized.Checked
        WMCB.WMDebugLog = chkDebugLog.Checked
        WMCB.CommandTrace = chkCMDTrace.Checked
        WMCB.CaptureDevice = cmbCapture.Text.Trim
        WMCB.PlaybackDevice = cmbPlayback.Text.Trim

        ' Writes the value already parsed as UShort above, not the Integer assigned to WMCB.
        objINIFile.WriteInteger("WINMOR TNC Form", "TCP Control Port", TCPIPControlPort)

        objINIFile.WriteString("WINMOR TNC Form", "MyCallsign", txtMycall.Text.Trim.ToUpper)
        objINIFile.WriteString("WINMOR TNC Form", "MyGridsquare", txtGridSquare.Text.Trim.ToUpper)
        objINIFile.WriteString("WINMOR TNC Form", "StartMinimized", chkStartMinimized.Checked.ToString)
        objINIFile.WriteString("WINMOR TNC Form", "DebugLog", chkDebugLog.Checked.ToString)
        objINIFile.WriteString("WINMOR TNC Form", "CommandTrace", chkCMDTrace.Checked.ToString)
        objINIFile.WriteString("WINMOR TNC Form", "CaptureDevice", cmbCapture.Text.Trim)
        objINIFile.WriteString("WINMOR TNC Form", "PlaybackDevice", cmbPlayback.Text.Trim)
        objINIFile.WriteString("WINMOR TNC Form", "TCP Address", txtTCPAddress.Text.Trim)

        objINIFile.Flush()

        ' Only OK sets this result; Cancel leaves WMCB and the INI file untouched.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Controls are filled from WMCB first; the device lists are built afterwards.
    ''' </summary>
    Private Sub BasicSetup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Set values from the global control block
        txtTCIPControl.Text = WMCB.TCPControlPort.ToString
        txtMycall.Text = WMCB.MyCallsign
        txtGridSquare.Text = WMCB.MyGridsquare
        txtRegistration.Text = WMCB.Registration
        chkStartMinimized.Checked = WMCB.StartMinimized
        chkDebugLog.Checked = WMCB.WMDebugLog
        chkCMDTrace.Checked = WMCB.CommandTrace
        cmbCapture.Text = WMCB.CaptureDevice
        txtTCPAddress.Text = WMCB.TCPAddress

        'Set selected playback device from global control block 
        Dim DevColl As New Microsoft.DirectX.DirectSound.DevicesCollection()
        Dim didev As Microsoft.DirectX.DirectSound.DeviceInformation = New Microsoft.DirectX.DirectSound.DeviceInformation()
        Dim devdesc As DeviceDescription
        cmbPlayback.Items.Clear()
        For Each didev In DevColl
            devdesc = New DeviceDescription(didev)
            ' Each entry is the device description, "-", and the last two characters of the driver
            ' GUID, e.g. "Speakers-3f". This separates devices that share a description. The
            ' stored device names use the same form, so setting Text can match them.
            cmbPlayback.Items.Add(devdesc.ToString.Trim & "-" & didev.DriverGuid.ToString.Substring(didev.DriverGuid.ToString.Length - 2))
        Next
        cmbPlayback.Text = WMCB.PlaybackDevice
        'End Set Selected Device from Global Control Block


        'Set selected capture device from global control block
        Dim WriterState As Microsoft.DirectX.DirectSound.CaptureDevicesCollection = New Microsoft.DirectX.DirectSound.CaptureDevicesCollection()
        WriterState = New Microsoft.DirectX.DirectSound.CaptureDevicesCollection()
        Dim devices As Microsoft.DirectX.DirectSound.CaptureDevicesCollection = WriterState

        Dim index As Integer
        cmbCapture.Items.Clear()
        For index = 0 To devices.Count - 1
            ' Capture entries use the same description-plus-GUID-suffix form as the playback list.
            cmbCapture.Items.Add(devices(index).Description.ToString.Trim & "-" & devices(index).DriverGuid.ToString.Substring(devices(index).DriverGuid.ToString.Length - 2).ToString)

        Next
        ' Applied after the list is rebuilt, so the saved name is shown against the current
        ' devices.
        cmbCapture.Text = WMCB.CaptureDevice

        'End of set capture device

    End Sub

    ''' <summary>
    ''' Wraps a DirectSound DeviceInformation so that ToString returns its Description.
    ''' </summary>
    Private Structure DeviceDescription


        Public info As Microsoft.DirectX.DirectSound.DeviceInformation
        Public Overrides Function ToString() As String
            Return info.Description
        End Function

        Public Sub New(ByVal d As Microsoft.DirectX.DirectSound.DeviceInformation)
            info = d
        End Sub
    End Structure
End Class
