Option Compare Text

Imports nsoftware.IPWorks
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.ComponentModel
Imports System.Threading

''' <summary>
''' Serves the control and data TCP ports for one host application. It parses text commands on the
''' control port and passes payload bytes between the data port and WMInterface.
''' </summary>
Public Class WMPort

    Private WithEvents objTCPControl As New Ipdaemon
    Private WithEvents objTCPData As New Ipdaemon
    Private strTCPControlConnectionID As String = ""
    Private strTCPDataConnectionID As String = ""
    Private objVirtualTNC As WMInterface

    Private intRand As Integer
    Private blnLoginComplete As Boolean = False

    ''' <summary>
    ''' Linger is turned off before Shutdown on each daemon so closing does not wait on pending
    ''' sends.
    ''' </summary>
    Public Sub Close()
        If Not IsNothing(dlgReg) Then dlgReg.Close()

        If Not IsNothing(objTCPControl) Then
            objTCPControl.Linger = False
            objTCPControl.Listening = False
            objTCPControl.Shutdown()
            objTCPControl.Dispose()
        End If

        If Not IsNothing(objTCPData) Then
            objTCPData.Linger = False
            objTCPData.Listening = False
            objTCPData.Shutdown()
            objTCPData.Dispose()
        End If

    End Sub

    Public Sub New(ByVal objInterface As WMInterface, ByRef blnPortOpen As Boolean)
        Try
            'set the global pointer to the TNC
            objVirtualTNC = objInterface

            'NOTE: There are two TCP listen creators here for incoming connections
            'One at tcp control port (PORT)
            'Second at tcp control port +1 (Data Port) which accepts connections only if the first is active
            objTCPControl.LocalPort = WMCB.TCPControlPort
            ' Lines on the control port end with CR. OnDataIn fires once per CR-terminated line,
            ' and SendLine appends CR to each reply.
            objTCPControl.DefaultEOL = vbCr

            ' "default" or an empty address leaves LocalHost unset.
            If Not (WMCB.TCPAddress.ToLower = "default" Or WMCB.TCPAddress = "") Then
                objTCPControl.LocalHost = WMCB.TCPAddress
            End If

            ' Each port serves a single client. TcpNoDelay keeps short command lines from being
            ' held back by Nagle batching.
            objTCPControl.Config("MaxConnections=1")
            objTCPControl.Config("TcpNoDelay=True")
            objTCPData.Config("MaxConnections=1")
            objTCPData.Config("TcpNoDelay=True")

            objTCPControl.KeepAlive = True
            objTCPData.KeepAlive = True
            objTCPControl.Linger = True
            objTCPData.Linger = True

            'setup the data port always +1 of the control port
            objTCPData.LocalPort = WMCB.TCPControlPort + 1
            objTCPData.KeepAlive = True

            If Not (WMCB.TCPAddress.ToLower = "default" Or WMCB.TCPAddress = "") Then
                objTCPData.LocalHost = WMCB.TCPAddress
            End If

            'open the ports for connection
            objTCPControl.Listening = True
            ' This is reported True only after the control port is listening. Any exception during
            ' setup reports False and is logged.
            blnPortOpen = True
        Catch ex As Exception
            WMLogs.Exception("[WMPort.New]" & " Err opening Control port " & _
            WMCB.TCPControlPort & " TCPAddress = " & WMCB.TCPAddress & ": " & ex.ToString)
            blnPortOpen = False
        End Try

    End Sub

    'TCP Control comes first and we only allow one to win;  Disconnect the competition
    Private Sub objTCPControl_OnConnected(ByVal sender As Object, ByVal e As IpdaemonConnectedEventArgs) Handles objTCPControl.OnConnected
        Try

            ' A new control client takes over. Any data connection left from an earlier client is
            ' dropped, so the data port pairs only with the current controller.
            If Not strTCPDataConnectionID = "" Then objTCPData.Disconnect(strTCPDataConnectionID)
            strTCPControlConnectionID = e.ConnectionId

            blnLoginComplete = True
            ' The data port starts listening only after the control port has a client. Until then,
            ' connection attempts on the data port go unanswered.
            objTCPData.Listening = True
            ' The daemon processes the listen change before the banner is sent.
            objTCPData.DoEvents()

            'Send the banner and tell UI that the link is connected
            SendCommand("CMD")

            ' The status item is queued so the UI turns the TCP label green.
            Dim itmNew As New Status
            itmNew.BackColor = Color.LightGreen
            itmNew.ControlName = "lblTCP"
            queTNCStatus.Enqueue(itmNew)

        Catch ex As Exception
            WMLogs.Exception("[WMPort.objTCPControl_OnConnected] Data Port = " & _
                objTCPData.LocalPort.ToString & " Err: " & ex.ToString)
        End Try
    End Sub

    Private Sub objTCPControl_OnDataIn(ByVal sender As Object, ByVal e As IpdaemonDataInEventArgs) Handles objTCPControl.OnDataIn
        ' A sender that ends lines with CRLF leaves the LF at the start of the next line, because
        ' only CR is the end-of-line marker here.
        ParseInboundCommand(e.Text.Replace(vbLf, "").Trim)    'Don't let a LF get into the parsing
    End Sub

    Private Sub objTCPControl_OnDisconnected(ByVal sender As Object, ByVal e As IpdaemonDisconnectedEventArgs) Handles objTCPControl.OnDisconnected
        ' With the ID cleared, SendCommand logs replies instead of sending them.
        strTCPControlConnectionID = "" 'Flag that port can be halted
        ' Linger is turned off first so Shutdown drops the data port without waiting to flush
        ' unsent payload.
        objTCPData.Linger = False
        objTCPData.Shutdown()
        ' This stops the data port from accepting new clients until a control client connects
        ' again.
        blnLoginComplete = False

        Dim itmNew As New Status
        itmNew.BackColor = Color.LightSalmon
        itmNew.ControlName = "lblTCP"
        queTNCStatus.Enqueue(itmNew)
    End Sub

    Private Sub objTCPControl_OnError(ByVal sender As Object, ByVal e As IpdaemonErrorEventArgs) Handles objTCPControl.OnError
        WMLogs.Exception("[objTCPControl_OnError] Err: " & e.ErrorCode.ToString & "/" & e.Description)
    End Sub

    Private Sub objTCPData_OnConnected(ByVal sender As Object, ByVal e As IpdaemonConnectedEventArgs) Handles objTCPData.OnConnected
        If Not strTCPDataConnectionID = "" Then objTCPData.Disconnect(strTCPDataConnectionID)
        strTCPDataConnectionID = e.ConnectionId
        ' The prompt goes out on the control connection.
        SendCommand("CMD")
        Dim itmNew As New Status
    End Sub

    Private Sub objTCPData_OnConnectionRequest(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpdaemonConnectionRequestEventArgs) Handles objTCPData.OnConnectionRequest
        ' The data port accepts a client only while a control client is connected.
        ' blnLoginComplete is set when the control port connects and cleared when it disconnects,
        ' so the data stream never runs without a controller.
        e.Accept = blnLoginComplete
    End Sub

    Private Sub objTCPData_OnDataIn(ByVal sender As Object, ByVal e As IpdaemonDataInEventArgs) Handles objTCPData.OnDataIn
        ' The data daemon has no end-of-line set, so each event carries the raw bytes as they
        ' arrived, not lines.
        WMInterface.DataToSend(e.TextB)
    End Sub

    Private Sub objTCPData_OnDisconnected(ByVal sender As Object, ByVal e As IpdaemonDisconnectedEventArgs) Handles objTCPData.OnDisconnected
        strTCPDataConnectionID = ""
    End Sub
    Private Sub objTCPData_OnError(ByVal sender As Object, ByVal e As IpdaemonErrorEventArgs) Handles objTCPData.OnError
        WMLogs.Exception("[objTCPData_OnError] Err: " & e.ErrorCode.ToString & "/" & e.Description)
    End Sub

    ''' <summary>
    ''' Parses one control line into a command and at most one parameter, runs it, and replies.
    ''' Setting commands reply only on fault, while an empty parameter queries the current value.
    ''' </summary>
    Private Sub ParseInboundCommand(ByVal strTCPCommandIn As String)
        Dim intParamStart As Integer
        Dim strCommand As String
        Dim strParameter As String = ""
        Dim strTempCommand As String
        Dim strFault As String = ""

        If WMCB.CommandTrace Then WMLogs.WriteDebug("Command Received: " & strTCPCommandIn)

        'Remove trailing comment preceded by a semicolon
        intParamStart = strTCPCommandIn.IndexOf(";")
        If intParamStart >= 0 Then
            strTCPCommandIn = strTCPCommandIn.Substring(0, intParamStart)
        End If

        ' The whole line is uppercased. All parameter comparisons below are therefore against
        ' uppercase text, and stored values such as device names and grid squares are kept in
        ' uppercase.
        strTempCommand = strTCPCommandIn.Trim.ToUpper

        'Parse the command string into command and up to one parameter
        intParamStart = strTempCommand.Trim.IndexOf(" ")

        If intParamStart = -1 Then
            'No space to separate parameter from the command
            strCommand = strTempCommand
        Else
            'See if there is a parameter
            strCommand = strTempCommand.Substring(0, intParamStart)
            ' Only the first space separates command from parameter. The rest, including inner
            ' spaces, stays as one parameter. For example, "CAPTURE USB AUDIO" gives the parameter
            ' "USB AUDIO".
            strParameter = strTempCommand.Substring(intParamStart).Trim
        End If

        ' Option Compare Text makes these matches case-insensitive, and the command is also
        ' uppercased before the match.
        Select Case strCommand
            Case "AUTOBREAK"
                'Turn on or off autobreak detection
                If strParameter = "TRUE" Then
                    WMCB.AutoBREAK = True
                ElseIf strParameter = "FALSE" Then
                    WMCB.AutoBREAK = False
                ElseIf strParameter = "" Then
                    SendCommand(strCommand & " " & WMCB.AutoBREAK.ToString)
                Else : SendCommand("FAULT Parameter not recognized (" & strTempCommand & ")")
                End If

            Case "AUXBW"
                'Set the bandwidth for Auxiliary Calls
                If Not strParameter = "" Then
                    Dim arrParams() As String = strParameter.Split(",")      'Get the params into the array
                    ' ReDim without Preserve sets all ten entries to 0. Entries not supplied, or
                    ' not exactly 0, 500 or 1600, stay 0. For example, "AUXBW 500,,1600" gives
                    ' 500,0,1600,0,0,0,0,0,0,0.
                    ReDim AuxBW(9)   'Clear out the old values and start by resetting the values
                    ' At most ten values are used. Entries past the tenth are ignored.
                    For intIndex As Integer = 0 To Math.Min(9, arrParams.Length - 1)
                        If IsNumeric(arrParams(intIndex).Trim) Then
                            If CInt(arrParams(intIndex).Trim) = 0 Or CInt(arrParams(intIndex).Trim) = 500 Or CInt(arrParams(intIndex).Trim) = 1600 Then
                                AuxBW(intIndex) = CInt(arrParams(intIndex).Trim)
                            End If
                        End If
                    Next
                Else
                    'Return the current Auxiliary bandwidths as a CSV string
                    Dim strBWList As String = ""
                    ' The query always returns ten values, zeros included.
                    For intIndex As Integer = 0 To 9
                        strBWList = strBWList & AuxBW(intIndex).ToString & ","
                    Next
                    If strBWList.EndsWith(",") Then strBWList = strBWList.Substring(0, strBWList.Length - 1)
                    SendCommand(strCommand & " " & strBWList)
                End If

            Case "BREAK"
                'Now handled by Interface object
                If objVirtualTNC.Break Then
                    SendCommand(strCommand & " - Break initiated")
                Else
                    SendCommand(strCommand & " - Not in IRS state, break request ignored")
                End If

            Case "BUFFERS"
                'Returns Buffer status and the one minute throughput
                SendCommand(strCommand & " " & WMGlobals.stcConnectedCall.intIBBytesQueued.ToString & " " & WMGlobals.stcConnectedCall.intBytesConfirmed.ToString & " " & _
                WMGlobals.stcConnectedCall.intOBBytesToConfirm.ToString & " " & WMGlobals.stcConnectedCall.intBytesConfirmed.ToString & " " & objVirtualTNC.OneMinuteThroughput.ToString)

            Case "BUSY"
                'Returns value that detects if TNC is receiving on any carrier freq (doesn't consider bandwidth)
                SendCommand(strCommand & " " & (intBusy > 0).ToString)

            Case "BUSYLOCK"
                'Enable/disable Busy detection logic.  When set true, if TNC is Busy then CONNECT commands fail
                If strParameter = "TRUE" Then
                    WMCB.BusyLock = True
                ElseIf strParameter = "FALSE" Then
                    WMCB.BusyLock = False
                ElseIf strParameter = "" Then
                    SendCommand(strCommand & " " & WMCB.BusyLock.ToString)
                Else : SendCommand("FAULT Parameter not recognized (" & strTempCommand & ")")
                End If

            Case "BW"
                'Set the bandwidth for this session
                If Not strParameter = "" Then
                    ' Only the exact strings 0, 500 and 1600 are accepted. Unlike AUXBW, no
                    ' numeric conversion is done here, so "0500" is a fault.
                    If strParameter = "0" Or strParameter = "500" Or strParameter = "1600" Then
                        WMCB.Bandwidth = CInt(strParameter)
                        'Also set all of the Aux calls to the same bandwidth
                        For intIndex As Integer = 0 To 9
                            AuxBW(intIndex) = CInt(strParameter)
                        Next
                    Else
                        SendCommand("FAULT Parameter not recognized (" & strTempCommand & ")")
                    End If
                Else : SendCommand(strTempCommand & " " & stcConnectedCall.intSessionBW.ToString)    'Send back the parameter requested
                End If

            Case "CAPTURE"                  'selects the capture device
                If Not strParameter = "" Then
                    WMCB.CaptureDevice = strParameter.Trim
                Else : SendCommand(strCommand & " " & WMCB.CaptureDevice)
                End If

            Case "CAPTUREDEVICES"           'Returns a string of capture devices available for use by winmor
                SendCommand(strCommand & " " & objVirtualTNC.CaptureDevices)

            Case "CLOSE" 'Disconnect connection to an external app if in a Connected state
                Dim itmNew As New Status
                itmNew.ControlName = "WINMOR_TNC.CLOSE"
                SendCommand("CMD")
                queTNCStatus.Enqueue(itmNew)

                ' Leaving here skips the final CMD. The prompt has already gone out before the
                ' close request was queued for the UI.
                Exit Sub

            Case "CODEC"
                'Turns on and off the Codec
                If strParameter = "TRUE" Then
                    If Not objVirtualTNC.StartCodec(strFault) Then
                        SendCommand("FAULT " & strFault)
                    End If
                ElseIf strParameter = "FALSE" Then
                    If Not objVirtualTNC.StopCodec(strFault) Then
                        SendCommand("FAULT " & strFault)
                    End If
                Else
                    SendCommand(strCommand & " " & objVirtualTNC.Codec.ToString)
                End If

            Case "CONNECT"
                ' The parameter is already uppercase from the parse above.
                If IsValidRadioCallsign(strParameter) Then     'verify that the callsign is valid
                    If objVirtualTNC.Connect(strParameter) Then
                        SendCommand("CONNECT IN PROCESS")
                    Else
                        SendCommand("FAULT Connect Failure")
                    End If
                Else : SendCommand("FAULT  Not a valid radio callsign (" & strTempCommand & ")")
                End If
            Case "CWID"
                'Turn on or off the automatic sign off ID
                If strParameter = "TRUE" Then
                    WMCB.CWId = True
                ElseIf strParameter = "FALSE" Then
                    WMCB.CWId = False
                ElseIf strParameter = "" Then
                    SendCommand(strCommand & " " & WMCB.CWId)
                End If
            Case "DEBUGLOG"
                'Turns on and off Winmor_TNC debug logging
                If strParameter = "TRUE" Then
                    WMCB.WMDebugLog = True
                ElseIf strParameter = "FALSE" Then
                    WMCB.WMDebugLog = False
                ElseIf strParameter = "" Then
                    SendCommand(strCommand & " " & WMCB.WMDebugLog.ToString)
                End If

            Case "DIRTYDISCONNECT"
                ' No reply other than the closing CMD prompt.
                objVirtualTNC.DirtyDisconnect()
                ' Dont send a confirmation message

            Case "DISCONNECT"
                ' The confirmation goes out before the disconnect is started.
                SendCommand(strCommand)     'Send conf that the command was received
                objVirtualTNC.Disconnect()

            Case "DRIVELEVEL"
                'Sets the transmit drive level
                'Parameters are integers from 0 to 100
                If Not strParameter = "" Then
                    ' AndAlso skips CInt when the text is not numeric, so input like "ABC" gives a
                    ' FAULT reply instead of an exception. The range 0 to 100 includes both ends.
                    If IsNumeric(strParameter) AndAlso (0 <= CInt(strParameter) And CInt(strParameter) <= 100) Then
                        WMCB.DriveLevel = CInt(strParameter)
                    Else : SendCommand("FAULT Invalid parameter (" & strTempCommand & ")")
                    End If
                Else
                    SendCommand(strCommand & " " & WMCB.DriveLevel.ToString)
                End If

            Case "FECRCV"
                'Turns FEC receive on or off
                If strParameter = "TRUE" Then
                    WMCB.FECRcv = True
                ElseIf strParameter = "FALSE" Then
                    WMCB.FECRcv = False
                ElseIf strParameter = "" Then
                    SendCommand(strCommand & " " & WMCB.FECRcv.ToString)
                Else : SendCommand("FAULT illegal parameter (" & strTempCommand & ")")
                End If

            Case "FECSEND"
                'Forces TNC to send FEC data
                If strParameter = "" Then
                    'Reports the current Send status
                    If enmWINMORState = ConnectionState.FEC500 Then
                        SendCommand("FECSEND 500")
                    ElseIf enmWINMORState = ConnectionState.FEC1600 Then
                        SendCommand("FECSEND 1600")
                    Else : SendCommand("FECSEND OFF")
                    End If
                ElseIf Not objVirtualTNC.FECSEND(strFault, strParameter) Then
                    SendCommand("FAULT " & strFault)
                End If

            Case "GRIDSQUARE"
                'Define my location when requesting send of info
                If Not strParameter = "" Then
                    WMCB.MyGridsquare = strParameter.Trim
                Else : SendCommand(strCommand & " " & WMCB.MyGridsquare)
                End If

            Case "ISREGISTERED"
                Dim objReg As New RegistrationHelper

                SendCommand("ISREGISTERED " & objReg.IsValidRegistrationKey(WMCB.MyCallsign, WMCB.Registration, True).ToString)

                objReg = Nothing

            Case "LEADEREXT"
                'Set up length of the audio leader
                '0 to 24 range
                If Not strParameter = "" Then
                    If IsNumeric(strParameter) AndAlso (0 <= CInt(strParameter) And CInt(strParameter) <= 24) Then
                        WMCB.LeaderExtension = CInt(strParameter)
                    Else : SendCommand("FAULT Invalid parameter (" & strTempCommand & ")")
                    End If
                Else
                    SendCommand(strCommand & " " & WMCB.LeaderExtension.ToString)
                End If

            Case "LISTEN"
                'Turns on and off the ability to accept connections from other Stations
                'We can always disconnect from a connection regardless of the state of LISTEN

                If strParameter = "TRUE" Then
                    WMCB.Listen = True
                ElseIf strParameter = "FALSE" Then
                    WMCB.Listen = False
                ElseIf strParameter = "" Then
                    SendCommand(strCommand & " " & WMCB.Listen.ToString)
                Else : SendCommand("FAULT illegal parameter (" & strTempCommand & ")")
                End If

            Case "MAXCONREQ"
                'Sets or returns the maximum connect request value, range 3 to 15
                If Not strParameter = "" Then
                    If IsNumeric(strParameter) Then
                        Dim strDummy As String = ""
                        ' The range 3 to 15 includes both ends. For example, 3 is accepted and 16
                        ' is rejected.
                        If CInt(strParameter) < 3 Or 15 < CInt(strParameter) Then
                            SendCommand("FAULT parameter out of range") 'reject an out of range request
                        Else : WMCB.MaxReqCon = CInt(strParameter)
                        End If
                    Else : SendCommand("FAULT Invalid parameter (" & strTempCommand & ")")
                    End If

                Else
                    SendCommand(strCommand & " " & WMCB.MaxReqCon.ToString)  'Return config param value
                End If

            Case "MODE"
                SendCommand(strCommand & " " & objVirtualTNC.GetDataMode.ToString)

            Case "MYAUX"
                'Define up to ten aux callsigns which winmor will monitor
                'A new list replaces the old one
                'MYAUX returns the monitored call list separated by commas
                If Not strParameter = "" Then
                    Dim arrParams() As String = strParameter.Split(",")      'Get the params into the array
                    ' ReDim leaves all ten callsigns as Nothing. Entries that fail validation keep
                    ' their slot empty, so positions match the order given. For example, "MYAUX
                    ' A1AA,,B2BB" leaves slot 1 empty.
                    ReDim AuxCalls(9)   'Clear out the old values and start by resetting the values
                    For intIndex As Integer = 0 To Math.Min(9, arrParams.Length - 1)    'Process all prams up to 10
                        If IsValidRadioCallsign(arrParams(intIndex).Trim.ToUpper) Then          'skip over empty params (like ,, or ,)
                            AuxCalls(intIndex) = arrParams(intIndex).Trim.ToUpper
                            ' Each accepted aux call gets the main bandwidth. This replaces any
                            ' earlier AUXBW value for that slot, so AUXBW must be sent after MYAUX
                            ' to take effect.
                            AuxBW(intIndex) = WMCB.Bandwidth
                        End If
                    Next

                Else
                    'Return the current Auxiliary callsigns as a CSV string
                    Dim strCallList As String = ""
                    For intIndex As Integer = 0 To 9
                        ' Empty slots hold Nothing. VB treats Nothing = "" as True, so they are
                        ' skipped and the list has no blank entries.
                        If Not AuxCalls(intIndex) = "" Then strCallList = strCallList & AuxCalls(intIndex) & ","
                    Next

                    If strCallList.EndsWith(",") Then strCallList = strCallList.Substring(0, strCallList.Length - 1)
                    SendCommand(strCommand & " " & strCallList)
                End If

            Case "MYC"
                'Defines my callsign
                If Not strParameter = "" Then   'Its a change my call command
                    ' Changing the callsign while a link or FEC state is active is allowed. The
                    ' new call is saved, and the TNC is forced back to Disconnected.
                    If Not (enmWINMORState = ConnectionState.Disconnected Or enmWINMORState = ConnectionState.Offline) Then
                        If IsValidRadioCallsign(strParameter.Trim.ToUpper) Then
                            WMLogs.Exception("MYC command received while in state " & enmWINMORState.ToString & "  Force to disconnected state.")
                            WMCB.MyCallsign = strParameter.Trim.ToUpper
                            ' The callsign is saved to the INI file so it survives a restart.
                            objINIFile.WriteString("WINMOR TNC Form", "MyCallsign", WMCB.MyCallsign)
                            NewState(ConnectionState.Disconnected)
                            SendCommand("CMD")
                            ' The prompt has already been sent after forcing the disconnected
                            ' state, so this exit avoids a second CMD.
                            Exit Sub
                        Else : SendCommand("FAULT Invalid radio callsign (" & strTempCommand & ")")
                        End If
                    ElseIf IsValidRadioCallsign(strParameter.Trim.ToUpper) Then
                        WMCB.MyCallsign = strParameter.Trim.ToUpper
                        objINIFile.WriteString("WINMOR TNC Form", "MyCallsign", WMCB.MyCallsign)
                    Else : SendCommand("FAULT Invalid radio callsign (" & strTempCommand & ")")
                    End If
                Else : SendCommand(strCommand & " " & WMCB.MyCallsign)
                End If


            Case "OUTQUEUED"
                'Returns characters Queued for Transmit
                If Not strParameter = "" Then
                    ' Only "0" is accepted. It clears the outbound queue, and any other value is a
                    ' fault.
                    If strParameter = "0" Then
                        objVirtualTNC.ClearOBQueue()
                    Else
                        SendCommand("FAULT Parameter must be 0 to Clear Outbound Queue")
                    End If
                Else
                    SendCommand(strCommand & " " & WMGlobals.stcConnectedCall.intOBBytesToConfirm.ToString)
                End If

            Case "OVER"
                If objVirtualTNC.Over Then
                    SendCommand(strCommand & " OVER initiated")
                Else
                    SendCommand(strCommand & " Not in IRS or ISS state, Over request ignored")
                End If

            Case "PLAYBACK"   'Selects the playback device

                If Not strParameter = "" Then
                    WMCB.PlaybackDevice = strParameter.ToUpper.Trim
                Else : SendCommand(strCommand & " " & WMCB.PlaybackDevice)
                End If

            Case "PLAYBACKDEVICES"
                SendCommand(strCommand & " " & objVirtualTNC.PlaybackDevices)

                'Return the available comm ports on the CPU as a CSV string
            Case "PORTS"       'Lists the Comm ports available on the PC
                Dim arrPorts() As String = System.IO.Ports.SerialPort.GetPortNames 'Ports on this machine
                Dim strPortList As String = ""
                ' GetPortNames can return an empty array. UBound is then -1 and the loop does not
                ' run.
                For intIndex As Integer = 0 To UBound(arrPorts)
                    strPortList = strPortList & CleanSerialPort(arrPorts(intIndex)) & ","
                Next
                ' The length check keeps Substring from getting -1 when no ports exist. The reply
                ' is then "PORTS " with nothing after it.
                If strPortList.Length > 0 Then strPortList = strPortList.Substring(0, strPortList.Length - 1)   'remove last ","
                SendCommand("PORTS" & " " & strPortList)    'Return the port name(s)

                'Returns the process ID of self which opens the port
            Case "PROCESSID"
                Dim objMe As System.Diagnostics.Process = System.Diagnostics.Process.GetCurrentProcess
                SendCommand("PROCESSID " & objMe.Id.ToString)

            Case "RESPONSEDLY"
                'Set the maximum ARQ reply delay
                '300 to 2000 int milliseconds
                If Not strParameter = "" Then
                    If IsNumeric(strParameter) AndAlso (300 <= CInt(strParameter) And CInt(strParameter) <= 2000) Then
                        WMCB.ResponseDelay = CInt(strParameter)
                    Else : SendCommand("FAULT Invalid parameter (" & strTempCommand & ")")
                    End If
                Else
                    SendCommand(strCommand & " " & WMCB.ResponseDelay.ToString)
                End If

            Case "ROBUST"
                ' Boolean states for enabling or disabling the use of Robust mode

                If strParameter = "TRUE" Then
                    objVirtualTNC.UpdateRobust(True)
                ElseIf strParameter = "FALSE" Then
                    objVirtualTNC.UpdateRobust(False)
                ElseIf strParameter = "" Then
                    SendCommand(strCommand & " " & WMCB.Robust.ToString)
                Else : SendCommand("FAULT illegal parameter (" & strTempCommand & ")")
                End If

            Case "SAVEREGISTRATION"
                'Saves the registration information after verifying that the ID is correct for this callsign
                If Not strParameter = "" Then
                    If WMCB.WMDebugLog Then WMLogs.WriteDebug("[ParseInboundCommand] SAVEREGISTRATION received")
                    If Not objVirtualTNC.SaveRegistration(strParameter) Then SendCommand("FAULT Registration key does not match My call sign")
                Else : SendCommand("FAULT  No registration key supplied")
                End If

                'Send ID to tell the remote how to contact the system
            Case "SENDID"
                If Not strParameter = "" Then
                    If IsNumeric(strParameter) Then
                        Dim strDummy As String = ""
                        If Not enmWINMORState = ConnectionState.Disconnected Then
                            SendCommand("FAULT not in DISCONNECTED state")
                        ElseIf Not objVirtualTNC.SendDisconnectedID(strDummy, CInt(strParameter)) Then
                            SendCommand("FAULT " & strDummy)
                        End If
                    Else
                        SendCommand("FAULT Invalid parameter (" & strTempCommand & ")")
                    End If
                Else
                    SendCommand("FAULT delay parameter 0-15 required.")
                End If

            Case "SHOW"
                'enable disable the ability to see any the TNC window
                If strParameter = "TRUE" Then
                    blnVisible = True
                ElseIf strParameter = "FALSE" Then
                    blnVisible = False
                ElseIf strParameter = "" Then
                    SendCommand(strCommand & " " & objVirtualTNC.Visible.ToString)
                Else : SendCommand("FAULT illegal parameter (" & strTempCommand & ")")
                End If

            Case "SPEEDTEST"   'Measures the rate of transfer to the TNC to help performance analysis
                SendCommand(strCommand & " " & objVirtualTNC.SpeedTest().ToString)

                'Sets the Squelch level for the modem which are integer values from 1 to 10
            Case "SQUELCH"
                If Not strParameter = "" Then
                    If IsNumeric(strParameter) AndAlso (1 <= CInt(strParameter) And CInt(strParameter) <= 10) Then
                        ' The squelch value is passed through the status queue rather than written
                        ' to WMCB here. A query reads WMCB.Squelch.
                        Dim itmStatus As New Status
                        itmStatus.ControlName = "Squelch"
                        itmStatus.Value = CInt(strParameter)
                        queTNCStatus.Enqueue(itmStatus)
                    Else
                        SendCommand("FAULT illegal parameter (" & strTempCommand & ")")
                    End If
                Else : SendCommand(strCommand & " " & WMCB.Squelch.ToString)
                End If

            Case "STATE"
                SendCommand(strCommand & " " & enmWINMORState.ToString)

            Case "SUFFIX"
                'Add a suffix to my callsign in the ID frames
                If Not strParameter = "" Then
                    If Not (enmWINMORState = ConnectionState.Disconnected Or enmWINMORState = ConnectionState.Offline) Then
                        SendCommand("FAULT SUFFIX Cmd Not from state " & enmWINMORState.ToString)
                    Else
                        ' Slashes are stripped, so "/P" is stored as "P".
                        strParameter = strParameter.Replace("/", "")
                        WMCB.Suffix = strParameter.Trim.ToUpper
                    End If
                Else : SendCommand(strCommand & " " & WMCB.Suffix)
                End If

            Case "TWOTONETEST"   'Runs the two tone test
                SendCommand(strCommand & " " & objVirtualTNC.TwoToneTest.ToString)

                'Reports the current version number of WINMOR
            Case "VERSION"
                SendCommand(strCommand & " " & strProductVersion)

            Case "VOX"
                'Turn on/off the VOX in the modem
                If strParameter = "TRUE" Then
                    WMCB.VOX = True
                ElseIf strParameter = "FALSE" Then
                    WMCB.VOX = False
                ElseIf strParameter = "" Then
                    SendCommand(strCommand & " " & WMCB.VOX.ToString)
                Else : SendCommand("FAULT illegal parameter (" & strTempCommand & ")")
                End If


            ' An empty or whitespace-only line gets an empty reply line followed by the usual CMD.
            Case ""     'In case there is a garbage line or whitespace sent
                SendCommand("")
            Case Else
                SendCommand("FAULT Command not recognized (" & strTempCommand & ")")

        End Select

        ' Every command ends with a CMD prompt. CLOSE, and MYC while a link is up, exit early
        ' after sending their own CMD, so the prompt is never sent twice.
        SendCommand("CMD")

    End Sub

    Public Sub SendCommand(ByVal strText As String)
        ' Once a forced close is flagged, nothing more is sent.
        If WMGlobals.blnForceClose Then Exit Sub

        ' intSendRetries counts the would-block retries of one reply; a send that goes through
        ' clears it. Reaching 10 sets blnForceClose, after which every send is dropped.
        Static intSendRetries As Integer

        On Error GoTo TrySendAgain
        'Send to the other UI or WINMOR app on the local CPU
        If Not strTCPControlConnectionID = "" Then
            objTCPControl.SendLine(strTCPControlConnectionID, strText)
            intSendRetries = 0
            If WMCB.CommandTrace Then WMLogs.WriteDebug("Send Reply: " & strText)
            Exit Sub

        Else
            'No tcp connection
            GoTo NoControlConnection
        End If

        Exit Sub

TrySendAgain:
        ' On a would-block error the code waits 300 ms and lets the daemon process events. Resume
        ' then runs SendLine again. Any other error is ignored and the reply is lost.
        If Err.Description.IndexOf("Operation would block") <> -1 Then
            Thread.Sleep(300)
            objTCPControl.DoEvents()
            'payload was not sent so try again later
            intSendRetries += 1
            If intSendRetries < 10 Then Resume
            WMLogs.Exception("[WMPort.SendCommand] Retry limit exceeded. Fatal error WINMOR TNC must close.")
            WMGlobals.blnForceClose = True
        Else        'otherwise ignore error, most likely a dropped connection
        End If
        Exit Sub

NoControlConnection:
        WMLogs.Exception("[WMPort.SendCommand] No Connection ID.  Command: " & strText)

    End Sub
    Public Sub SendData(ByVal bytData As Byte())
        If WMGlobals.blnForceClose Then Exit Sub
        Static intSendRetries As Integer

        ' With no data client connected, the payload is logged by length and discarded.
        If Not strTCPDataConnectionID = "" Then     'Send it to the TCP demon

            On Error GoTo TrySendAgain
            objTCPData.Send(strTCPDataConnectionID, bytData)
            intSendRetries = 0
            Exit Sub

TrySendAgain:
            ' This follows the same rule as SendCommand: 300 ms wait, event pump, and at most ten
            ' counted tries of one send before blnForceClose is set.
            If Err.Description.IndexOf("Operation would block") <> -1 Then
                Thread.Sleep(300)
                objTCPData.DoEvents()   'payload was not sent so try again later
                intSendRetries += 1
                WMLogs.Exception("[WMPort.SendData] Would block, intTries = " & intSendRetries.ToString)
                If intSendRetries < 10 Then Resume
                WMLogs.Exception("[WMPort.SendData] Retry limit exceeded. Fatal error WINMOR TNC must close.")
                WMGlobals.blnForceClose = True
            Else                    'otherwise ignore, probably dropped connection
            End If
            Exit Sub
        Else
            WMLogs.Exception("[WMPort.SendData] No Connection ID. Data Length: " & bytData.Length.ToString)
        End If
    End Sub


    ''' <summary>
    ''' Trims trailing non-digit characters after the port number. For example, "COM12x" becomes
    ''' "COM12", while a name ending in a digit, or with no digit after its first character, is
    ''' returned unchanged.
    ''' </summary>
    Public Function CleanSerialPort(ByVal strPortName As String) As String
        'Remove any trailing non-digit characters after the port number
        Dim index As Integer
        ' Character 0 is never checked. If no digit is found, index ends at 0 and the name is kept
        ' as it is.
        For index = strPortName.Length - 1 To 1 Step -1
            If Char.IsDigit(strPortName(index)) Then Exit For
        Next

        If index > 0 And index + 1 < strPortName.Length Then
            Return strPortName.Substring(0, index + 1)
        End If
        Return strPortName
    End Function

End Class
