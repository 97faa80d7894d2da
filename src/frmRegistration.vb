Option Compare Text


''' <summary>
''' Dialog that shows the stored callsign and key, validates and saves a new pair, and closes itself
''' after 40 seconds.
''' </summary>
Public Class frmRegistration

    Private objRegHelper As New RegistrationHelper
    Private blnUserAction As Boolean = False
    ''' <summary>
    ''' UTC time the dialog loaded, used by the countdown tick to measure elapsed time.
    ''' </summary>
    Private dttStartTime As Date

    Private Sub dlgRegistration_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        dttStartTime = DateTime.UtcNow

        tmrCountdown.Start()

        txtCallSign.Text = WMGlobals.WMCB.MyCallsign
        txtRegKey.Text = WMGlobals.WMCB.Registration

        ' A stored key that still validates leaves only the close button active; editing either
        ' text box re-enables registering through the TextChanged handlers.
        If WMGlobals.WMCB.Registration <> "" Then
            ' Uses the default web check, so loading the dialog can wait on a network request.
            If objRegHelper.IsValidRegistrationKey(WMGlobals.WMCB.MyCallsign, WMGlobals.WMCB.Registration) Then
                txtRegKey.Text = WMGlobals.WMCB.Registration
                btnContinue.Text = "Close"
                btnRegister.Enabled = False
            End If
        End If

        TopLevel = True

    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRegister.Click

        blnUserAction = True

        ' The callsign is trimmed and upper-cased before validation and saving; the key is only
        ' trimmed here and in memory but upper-cased when written to the ini file.
        If objRegHelper.IsValidRegistrationKey(txtCallSign.Text.Trim.ToUpper, txtRegKey.Text.Trim) = True Then
            WMGlobals.WMCB.Registration = txtRegKey.Text.Trim
            WMGlobals.WMCB.MyCallsign = txtCallSign.Text.Trim.ToUpper
            WMGlobals.objINIFile.WriteString("WINMOR TNC Form", "MyCallsign", txtCallSign.Text.Trim.ToUpper)


            WMGlobals.objINIFile.WriteString("WINMOR TNC Form", "Registration", txtRegKey.Text.Trim.ToUpper)
            ' Stores the check time in UTC, formatted by FormatNetworkDate.
            WMGlobals.objINIFile.WriteString("WINMOR TNC Form", "Last Registration Check", WMGlobals.FormatNetworkDate(DateTime.UtcNow))

            WMGlobals.objINIFile.Flush()

            ' The key is masked so the debug log never contains it.
            If WMGlobals.WMCB.WMDebugLog Then WMLogs.WriteDebug("[frmRegistration] Callsign=" & WMGlobals.WMCB.MyCallsign & "; Key=***")
            MsgBox("Thank you for registering WINMOR TNC and supporting the RALSALIN Inc." & vbCr & "Your registration key and call sign have been saved in the WINMOR TNC.ini file")
            ' This path closes without setting DialogResult, unlike the cancel button and the
            ' timeout, which both set Cancel.
            Me.Close()
            Exit Sub
        Else
            MsgBox("Registration key does not match call sign " & WMGlobals.WMCB.MyCallsign, MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.MsgBoxSetForeground)
            Exit Sub
        End If

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnContinue.Click
        blnUserAction = True
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub lnkLORDEVIK_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkLORDEVIK.LinkClicked
        blnUserAction = True
        ' Passes the link label's text to Process.Start, so the label text itself is the target
        ' that opens.
        System.Diagnostics.Process.Start(lnkLORDEVIK.Text)

    End Sub

    Private Sub txtCallSign_TextChanged(sender As Object, e As EventArgs) Handles txtCallSign.TextChanged
        blnUserAction = True
        ' Same button states as txtRegKey_TextChanged, so editing either field resets the dialog
        ' to the registering state.
        btnRegister.Text = "Register and Save to ini"
        btnContinue.Text = "Remind Me Later"
        btnRegister.Enabled = True
    End Sub

    Private Sub txtRegKey_TextChanged(sender As Object, e As EventArgs) Handles txtRegKey.TextChanged
        blnUserAction = True
        btnRegister.Text = "Register and Save to ini"
        btnContinue.Text = "Remind Me Later"
        btnRegister.Enabled = True
    End Sub

    Private Sub tmrCountdown_Tick(sender As Object, e As EventArgs) Handles tmrCountdown.Tick
        ' Compares wall-clock time rather than counting ticks, so the dialog closes on the first
        ' tick at or after 40 seconds whatever the timer interval.
        If (DateTime.UtcNow - dttStartTime).TotalSeconds >= 40 Then

            Me.DialogResult = DialogResult.Cancel
            Me.Close()

            Exit Sub
        End If

    End Sub

End Class
