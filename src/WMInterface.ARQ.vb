' The ARQ link (connect, answer, data with ACK and repeat, disconnect) and the FEC broadcast,
' driven by the window's timer (ARQPoll) and by the frames the receive path hands on (ARQRcvdFrame)
Partial Public Class WMInterface

    Private Const intLinkTimeout As Integer = 60        ' s without a frame of the session before it ends
    Private Const intTurnaround As Integer = 1000       ' ms the far receive path and ours take to hear a frame and answer
    Private Const intDisconnectTries As Integer = 5
    Private lstOBQueue As New List(Of Byte)             ' bytes from the host not yet put in a packet or FEC frame
    Private bytCarPacket(7)() As Byte                   ' ISS: the packet on each carrier until it is acknowledged
    ' Carriers of the session: 2 at 500 Hz, 8 at 1600
    Private ReadOnly Property intCarriers As Integer
        Get
            Return If(stcConnectedCall.intSessionBW = 500, 2, 8)
        End Get
    End Property
    Private intNextPSN As Integer = 1
    Private intARQTries As Integer
    Private blnAwaitAnswer As Boolean                   ' a frame went out (or is due from the ISS) and its answer is awaited
    Private intAnswerSymbols As Integer                 ' symbols per carrier of the frame awaited
    Private blnTurnPending As Boolean                   ' BREAK or OVER asked: the BREAK code (170) goes out at my next chance
    Private blnTurnSent As Boolean                      ' it went out: its ACK swaps ISS and IRS
    Private dttLastHeard As Date
    Private strRemoteCall As String
    Private queConfirmed As New Queue(Of KeyValuePair(Of Date, Integer))
    Private objRS8Link As New WMReedSoloman8
    ' Data modes: 0 4FSK, 1 4PSK or 8QAM, 2 8PSK or 16QAM, 3 16PSK or 32QAM, 4 the 2-carrier short frame
    Private ReadOnly intModeRoom() As Integer = {22, 34, 72, 108, 6}        ' payload bytes a packet
    Private ReadOnly intModeT() As Integer = {10, 4, 8, 13, 2}              ' RS of the data block
    Private ReadOnly intModeParityT() As Integer = {23, 23, 46, 69, 0}      ' RS of the parity block
    Private ReadOnly intModeBlock() As Integer = {48, 48, 94, 141, 16}      ' bytes a carrier
    Private intMode As Integer                          ' ISS: the mode climbed or fallen to
    Private intFrameMode As Integer                     ' of the last data frame and its packets
    Private blnFrameQAM As Boolean
    Private intFrameCarriers As Integer = 2
    Private intCarSends(7) As Integer                   ' times each carrier's packet went out: odd sends carry its parity block

    ' CONNECT: starts the connect requests, sent by ARQPoll
    Public Function Connect(ByVal strCall As String) As Boolean
        If Not Codec() Or enmWINMORState <> ConnectionState.Disconnected Or WMCB.Bandwidth = 0 Then Return False
        If WMCB.BusyLock And intBusy > 0 Then Return False
        strRemoteCall = strCall.Trim.ToUpper
        StartSession()
        NewState(ConnectionState.Connecting)
        Return True
    End Function

    ' DISCONNECT: the ISS sends the DISCONNECT code after the answer it awaits; the IRS in place of
    ' its next ACK (or when the ISS stays silent for a data frame's time)
    Public Sub Disconnect()
        Select Case enmWINMORState
            Case ConnectionState.Offline, ConnectionState.Disconnected, ConnectionState.Disconnecting
            Case ConnectionState.ISS, ConnectionState.IRS
                If enmWINMORState = ConnectionState.IRS Then blnAwaitAnswer = True : intAnswerSymbols = 192
                intARQTries = 0
                blnTurnPending = False
                blnTurnSent = False
                NewState(ConnectionState.Disconnecting)
            Case Else
                EndSession()
        End Select
    End Sub

    ' BREAK: the IRS asks for the turn with the BREAK code in place of its next ACK
    Public Function Break() As Boolean
        If enmWINMORState <> ConnectionState.IRS Then Return False
        blnTurnPending = True
        Return True
    End Function

    ' OVER: the ISS (after the answer it awaits) or the IRS sends the BREAK code, and the turn changes
    Public Function Over() As Boolean
        If enmWINMORState <> ConnectionState.ISS And enmWINMORState <> ConnectionState.IRS Then Return False
        blnTurnPending = True
        Return True
    End Function

    Public Sub DirtyDisconnect()
        If enmWINMORState <> ConnectionState.Offline And enmWINMORState <> ConnectionState.Disconnected Then EndSession()
    End Sub

    ' Bytes from the host's data port
    Public Sub DataToSend(ByVal bytData() As Byte)
        lstOBQueue.AddRange(bytData)
        stcConnectedCall.intOBBytesToConfirm += bytData.Length
    End Sub

    ' OUTQUEUED 0: drops what is not yet in a frame
    Public Sub ClearOBQueue()
        stcConnectedCall.intOBBytesToConfirm -= lstOBQueue.Count
        lstOBQueue.Clear()
    End Sub

    Public Function OneMinuteThroughput() As Integer
        While queConfirmed.Count > 0 AndAlso queConfirmed.Peek.Key < Now.AddMinutes(-1)
            queConfirmed.Dequeue()
        End While
        Return queConfirmed.Sum(Function(kvpItem) kvpItem.Value)
    End Function

    Public Function FECSEND(ByRef strFault As String, ByVal strParameter As String) As Boolean
        If strParameter <> "500" And strParameter <> "1600" Then strFault = "Parameter not recognized (FECSEND " & strParameter & ")" : Return False
        If enmWINMORState <> ConnectionState.Disconnected Then strFault = "FECSEND not from state " & enmWINMORState.ToString : Return False
        NewState(If(strParameter = "500", ConnectionState.FEC500, ConnectionState.FEC1600))
        Return True
    End Function

    ' Called by the window's timer after PollSoundCard: sends what the state calls for once the
    ' answer to the last frame is in or overdue
    Private Sub ARQPoll()
        If Not Codec() Or blnTransmitting Then Exit Sub
        If blnAwaitAnswer Then
            ' An answer takes its frame's time plus the far side's delay in answering
            If (Now - dttPTTRelease).TotalMilliseconds < FrameMs(intAnswerSymbols) + WMCB.ResponseDelay + intTurnaround Then Exit Sub
            blnAwaitAnswer = False      ' no answer: the state's next step repeats, data one mode lower
            If enmWINMORState = ConnectionState.ISS And intFrameMode < 4 And bytCarPacket.Any(Function(bytPacket) Not IsNothing(bytPacket)) Then intMode = Math.Max(0, intMode - 1)
        End If
        Select Case enmWINMORState
            Case ConnectionState.Connecting
                If intARQTries >= WMCB.MaxReqCon Then NewState(ConnectionState.Disconnected) : Exit Sub
                intARQTries += 1
                If objEncode.Make2CarCR4FSK(strWaveFile, WMCB.MyCallsign, strRemoteCall) Then SendAndWait("ConReq " & strRemoteCall)
            Case ConnectionState.ISS
                If blnTurnPending Then SendTurn() Else SendDataFrame()
            Case ConnectionState.IRS
                ' With AUTOBREAK an IRS with data to send breaks by itself; a BREAK that had no ACK
                ' and after which the ISS went silent was taken
                If WMCB.AutoBreak And lstOBQueue.Count > 0 Then blnTurnPending = True
                If blnTurnSent Then SwapTurn()
            Case ConnectionState.Disconnecting
                If intARQTries >= intDisconnectTries Then EndSession() : Exit Sub
                intARQTries += 1
                If objEncode.Make2Car4FSKCodedControl(strWaveFile, 255) Then SendAndWait("DISCONNECT")
            Case ConnectionState.FEC500, ConnectionState.FEC1600
                SendFECFrame()
        End Select
        Select Case enmWINMORState
            Case ConnectionState.ConnectPending, ConnectionState.ISS, ConnectionState.IRS
                If Now > dttLastHeard.AddSeconds(intLinkTimeout) Then EndSession()
        End Select
    End Sub

    ' What the link does with a frame the receive path decoded: intResult is the ACK mask, control
    ' code or data ACK mask (-1 failed or not of this session), 1 for a connect request for me
    Private Sub ARQRcvdFrame(ByVal intFrameType As Integer, ByVal intResult As Integer)
        Dim enmState As ConnectionState = enmWINMORState
        If intFrameType = 0 Then
            ' A connect request for me: answer it, also when my answer was missed
            If intResult <> 1 Then Exit Sub
            If enmState = ConnectionState.ConnectPending And intLastRcvdSessionID <> stcConnectedCall.intSessionID Then Exit Sub
            If enmState <> ConnectionState.Disconnected And enmState <> ConnectionState.ConnectPending Then Exit Sub
            StartSession()
            stcConnectedCall.strCallsign = strLastRcvdCall
            stcConnectedCall.intSessionID = intLastRcvdSessionID
            If enmState = ConnectionState.Disconnected Then NewState(ConnectionState.ConnectPending)
            ' The ACK mask tells the caller my session bandwidth in 100 Hz
            SendACK(stcConnectedCall.intSessionBW \ 100)
            Exit Sub
        End If
        If intResult < 0 Or intFrameType > 12 Then Exit Sub
        Select Case enmState
            Case ConnectionState.Connecting, ConnectionState.ConnectPending, ConnectionState.ISS, ConnectionState.IRS, ConnectionState.Disconnecting
            Case Else
                Exit Sub
        End Select
        dttLastHeard = Now
        If intFrameType = 2 Then
            If enmState = ConnectionState.Connecting Then
                ' The called side answered: the session starts, I send
                blnAwaitAnswer = False
                stcConnectedCall.strCallsign = strRemoteCall
                stcConnectedCall.intSessionBW = If(intResult = 5, 500, WMCB.Bandwidth)
                NewState(ConnectionState.ISS)
                objWMPort.SendCommand("CONNECTED " & strRemoteCall & " " & stcConnectedCall.intSessionBW.ToString)
            ElseIf blnTurnSent Then
                SwapTurn()      ' my BREAK was acknowledged
            ElseIf enmState = ConnectionState.ISS Then
                blnAwaitAnswer = False
                ConfirmCarriers(intResult)
            ElseIf enmState = ConnectionState.Disconnecting Then
                blnAwaitAnswer = False
                If intARQTries > 0 Then EndSession() Else ConfirmCarriers(intResult) ' my last data's ACK: the DISCONNECT goes out next
            End If
        ElseIf intFrameType = 1 And intResult = 255 Then
            ' The other side ends the session
            If enmState = ConnectionState.Connecting Then Exit Sub
            SendACK(0)
            EndSession()
        ElseIf intFrameType = 1 And intResult = 170 Then
            ' The other side takes or hands over the turn
            If enmState <> ConnectionState.ISS And enmState <> ConnectionState.IRS Then Exit Sub
            SwapTurn()
            SendACK(0)
        ElseIf enmState = ConnectionState.Disconnecting Then
            blnAwaitAnswer = False      ' the ISS sent: my DISCONNECT goes out now
        ElseIf enmState = ConnectionState.IRS And blnTurnPending Then
            SendTurn()                  ' my BREAK in place of the ACK
        Else
            ' A frame of the ISS: the first one of the session makes me IRS, one heard as ISS
            ' means my OVER was taken; each gets an ACK. 2-carrier data frames (types 4 to 7) go
            ' out only in a 500 Hz session: the called station learns its caller's bandwidth so
            If intFrameType >= 4 And intFrameType <= 7 Then stcConnectedCall.intSessionBW = 500
            If enmState = ConnectionState.ConnectPending Then
                NewState(ConnectionState.IRS)
                objWMPort.SendCommand("CONNECTED " & stcConnectedCall.strCallsign & " " & stcConnectedCall.intSessionBW.ToString)
            ElseIf enmState = ConnectionState.ISS Then
                SwapTurn()
            ElseIf enmState <> ConnectionState.IRS Then
                Exit Sub
            End If
            SendACK(If(intFrameType = 1, 0, intResult))
        End If
    End Sub

    ' Counts the acknowledged carriers as confirmed and frees them for new packets
    Private Sub ConfirmCarriers(ByVal intMask As Integer)
        Dim blnRepeats As Boolean = intCarSends.Take(intFrameCarriers).Any(Function(intSends) intSends > 1)
        For intCar As Integer = 0 To intFrameCarriers - 1
            If (intMask And CarrierBit(intCar)) = 0 OrElse IsNothing(bytCarPacket(intCar)) Then Continue For
            Dim intCount As Integer = bytCarPacket(intCar)(3)
            stcConnectedCall.intBytesConfirmed += intCount
            stcConnectedCall.intOBBytesToConfirm -= intCount
            queConfirmed.Enqueue(New KeyValuePair(Of Date, Integer)(Now, intCount))
            bytCarPacket(intCar) = Nothing
        Next
        ' A data frame of new packets fully acknowledged: one mode up; one with a carrier missed: one down
        If intFrameMode = 4 Then Exit Sub
        If bytCarPacket.Any(Function(bytPacket) Not IsNothing(bytPacket)) Then
            intMode = Math.Max(0, intMode - 1)
        ElseIf Not blnRepeats Then
            intMode = Math.Min(3, intMode + 1)
        End If
    End Sub

    ' The ACK bit of a carrier: 2^(7-c) with 8 carriers, the middle two bits with 2
    Private Function CarrierBit(ByVal intCar As Integer) As Integer
        Return 1 << (7 - intCar - If(intFrameCarriers = 2, 3, 0))
    End Function

    ' ISS: unacknowledged packets stay on their carriers in their mode, data and parity block in
    ' turn; free carriers take new packets from the queue (PSNs kept within 10 per carrier of the
    ' oldest one out); an IDLE when there is nothing
    Private Sub SendDataFrame()
        If bytCarPacket.All(Function(bytPacket) IsNothing(bytPacket)) And lstOBQueue.Count > 0 Then
            ' A new mode may start: the short frame for a small queue, 4FSK with ROBUST, QAM while
            ' the ACKs score well
            If WMCB.Robust Then intMode = 0
            intFrameMode = If(lstOBQueue.Count <= 12, 4, intMode)
            intFrameCarriers = If(intFrameMode = 4, 2, intCarriers)
            blnFrameQAM = intAvg4FSKScore >= 90
        End If
        Dim intRoom As Integer = intModeRoom(intFrameMode)
        For intCar As Integer = 0 To intFrameCarriers - 1
            If Not IsNothing(bytCarPacket(intCar)) Or lstOBQueue.Count = 0 Or PSNSpan() >= 10 * intFrameCarriers - 1 Then Continue For
            Dim intCount As Integer = Math.Min(intRoom, lstOBQueue.Count)
            bytCarPacket(intCar) = MakePacket(intNextPSN, lstOBQueue.GetRange(0, intCount).ToArray, intRoom)
            intCarSends(intCar) = 0
            lstOBQueue.RemoveRange(0, intCount)
            intNextPSN = If(intNextPSN = 255, 1, intNextPSN + 1)
        Next
        If bytCarPacket.All(Function(bytPacket) IsNothing(bytPacket)) Then
            If objEncode.Make2Car4FSKCodedControl(strWaveFile, 0) Then SendAndWait("IDLE")
            Exit Sub
        End If
        Dim intBlock As Integer = intModeBlock(intFrameMode)
        Dim bytData(intBlock * intFrameCarriers - 1) As Byte
        For intCar As Integer = 0 To intFrameCarriers - 1
            ' An unused carrier carries a filler: PSN 0, count 0
            Dim bytPacket() As Byte = If(bytCarPacket(intCar), MakePacket(0, New Byte() {}, intRoom))
            If IsNothing(bytCarPacket(intCar)) Then intCarSends(intCar) = 0
            Dim blnParity As Boolean = intCarSends(intCar) Mod 2 = 1 And intFrameMode <> 4
            intCarSends(intCar) += 1
            objRS8Link.MaxCorrections = If(blnParity, intModeParityT(intFrameMode), intModeT(intFrameMode))
            Dim bytCode() As Byte = objRS8Link.RSEncode(bytPacket)
            If blnParity Then
                ' The parity block: 2 bytes far from the session ID, then the parity
                bytData(intBlock * intCar) = CByte((stcConnectedCall.intSessionID >> 8) Xor &HFF)
                bytData(intBlock * intCar + 1) = CByte((stcConnectedCall.intSessionID And &HFF) Xor &HFF)
                Array.Copy(bytCode, bytPacket.Length, bytData, intBlock * intCar + 2, bytCode.Length - bytPacket.Length)
            Else
                Array.Copy(bytCode, 0, bytData, intBlock * intCar, bytCode.Length)
            End If
        Next
        Dim blnMade As Boolean
        Select Case intFrameMode
            Case 0 : blnMade = objEncode.MakeNCar4FSKData(strWaveFile, bytData, intFrameCarriers)
            Case 1 : blnMade = If(blnFrameQAM, objEncode.MakeNCar8QAMData(strWaveFile, bytData, intFrameCarriers), objEncode.MakeNCar4PSKData(strWaveFile, bytData, intFrameCarriers))
            Case 2 : blnMade = If(blnFrameQAM, objEncode.MakeNCar16QAMData(strWaveFile, bytData, intFrameCarriers), objEncode.MakeNCar8PSKData(strWaveFile, bytData, intFrameCarriers))
            Case 3 : blnMade = If(blnFrameQAM, objEncode.MakeNCar32QAMData(strWaveFile, bytData, intFrameCarriers), objEncode.MakeNCar16PSKData(strWaveFile, bytData, intFrameCarriers))
            Case 4 : blnMade = objEncode.Make2Car4FSKDataShort(strWaveFile, bytData)
        End Select
        If blnMade Then SendAndWait(GetDataMode() & " Data")
    End Sub

    ' MODE: the mode of the last data frame
    Public Function GetDataMode() As String
        If intFrameMode = 4 Then Return "2 Car 4FSK Short"
        Dim strModes() As String = If(blnFrameQAM, {"4FSK", "8QAM", "16QAM", "32QAM"}, {"4FSK", "4PSK", "8PSK", "16PSK"})
        Return intFrameCarriers.ToString & " Car " & strModes(intFrameMode)
    End Function

    ' PSNs from the oldest unacknowledged packet to the next one (PSNs run 1 to 255)
    Private Function PSNSpan() As Integer
        Dim intSpan As Integer = 0
        For Each bytPacket As Byte() In bytCarPacket
            If Not IsNothing(bytPacket) Then intSpan = Math.Max(intSpan, (intNextPSN - bytPacket(2) + 255) Mod 255)
        Next
        Return intSpan
    End Function

    ' [sid hi, sid lo, PSN, count, payload zero-padded to the room, CRC16]
    Private Function MakePacket(ByVal intPSN As Integer, ByVal bytPayload() As Byte, ByVal intRoom As Integer) As Byte()
        Dim bytPacket(intRoom + 3) As Byte
        bytPacket(0) = CByte(stcConnectedCall.intSessionID >> 8)
        bytPacket(1) = CByte(stcConnectedCall.intSessionID And &HFF)
        bytPacket(2) = CByte(intPSN)
        bytPacket(3) = CByte(bytPayload.Length)
        Array.Copy(bytPayload, 0, bytPacket, 4, bytPayload.Length)
        GenCRC16(bytPacket)
        Return bytPacket
    End Function

    ' FEC: per carrier 16 payload bytes (zero-padded) + CRC16 + RS parity (t=4) = 26 bytes
    Private Sub SendFECFrame()
        If lstOBQueue.Count = 0 Then NewState(ConnectionState.Disconnected) : Exit Sub
        Dim intCar As Integer = If(enmWINMORState = ConnectionState.FEC500, 2, 8)
        Dim bytData(26 * intCar - 1) As Byte
        objRS8Link.MaxCorrections = 4
        For intIndex As Integer = 0 To intCar - 1
            Dim bytBlock(15) As Byte
            Dim intCount As Integer = Math.Min(16, lstOBQueue.Count)
            lstOBQueue.CopyTo(0, bytBlock, 0, intCount)
            lstOBQueue.RemoveRange(0, intCount)
            stcConnectedCall.intOBBytesToConfirm -= intCount
            GenCRC16(bytBlock)
            Array.Copy(objRS8Link.RSEncode(bytBlock), 0, bytData, 26 * intIndex, 26)
        Next
        If objEncode.MakeNCarVFSKData(strWaveFile, bytData, intCar) Then SendWaveFile(intCar.ToString & " Car V4FSK FEC Data")
    End Sub

    Private Sub SendAndWait(ByVal strFrame As String)
        SendWaveFile(strFrame)
        blnAwaitAnswer = True
        intAnswerSymbols = 12       ' an ACK or control frame
    End Sub

    ' The BREAK code: its answer is awaited as long as the ISS may take to repeat a data frame
    Private Sub SendTurn()
        If Not objEncode.Make2Car4FSKCodedControl(strWaveFile, 170) Then Exit Sub
        SendAndWait("BREAK")
        blnTurnSent = True
        If enmWINMORState = ConnectionState.IRS Then intAnswerSymbols = 400
    End Sub

    ' ISS and IRS change places; the old ISS keeps its unacknowledged packets for its next turn
    Private Sub SwapTurn()
        blnTurnPending = False
        blnTurnSent = False
        blnAwaitAnswer = False
        NewState(If(enmWINMORState = ConnectionState.ISS, ConnectionState.IRS, ConnectionState.ISS))
    End Sub

    Private Sub SendACK(ByVal intMask As Integer)
        If objEncode.Make2CarACK4FSKFEC(strWaveFile, CByte(intMask And &HFF)) Then SendWaveFile("ACK " & Hex(intMask))
    End Sub

    ' Length of a 4FSK frame: leader, sync, frame type and 256 samples a symbol at 12000 samples/s
    Private Function FrameMs(ByVal intSymbols As Integer) As Integer
        Return (128 * (intLeaderLength + WMCB.LeaderExtension) + 128 + 1024 + 256 * intSymbols) \ 12
    End Function

    Private Sub StartSession()
        With stcConnectedCall
            .intLastPSNPassed = 0
            .intBytesConfirmed = 0
            .intBytesSequenced = 0
            .intIBBytesQueued = 0
        End With
        ReDim bytCarPacket(7)
        intNextPSN = 1
        intMode = 0
        intARQTries = 0
        blnAwaitAnswer = False
        blnTurnPending = False
        blnTurnSent = False
        dttLastHeard = Now
        objDecode.InitializeIBPacketsInProcess()
        objDecode.ClearCollections()
    End Sub

    ' Both ends of a session: Disconnected, the host told, the unsent data dropped, the ID sent
    Private Sub EndSession()
        blnAwaitAnswer = False
        blnTurnPending = False
        blnTurnSent = False
        ReDim bytCarPacket(7)
        lstOBQueue.Clear()
        stcConnectedCall.intOBBytesToConfirm = 0
        NewState(ConnectionState.Disconnected)
        objWMPort.SendCommand("DISCONNECTED")
        If WMCB.CWId Then dttIDDue = Now
    End Sub

End Class
