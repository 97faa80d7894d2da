Imports Microsoft.DirectX.DirectSound

' The sound card: device lists and choice, capturing into the receive path, playing frames
Partial Public Class WMInterface

    Private objCapture As Capture
    Private objCaptureBuffer As CaptureBuffer
    Private objPlayDevice As Device
    Private objPlayBuffer As SecondaryBuffer
    ''' <summary>
    ''' Byte offset in the circular capture buffer up to which samples have already been read;
    ''' PollSoundCard advances it on each pass.
    ''' </summary>
    Private intCaptureReadPos As Integer
    ''' <summary>
    ''' Set by PlayWave and cleared by PollSoundCard or StopCodec; while set, captured samples are
    ''' read but thrown away.
    ''' </summary>
    Private blnTransmitting As Boolean
    ''' <summary>
    ''' Date.MaxValue means no ID is pending; SendDisconnectedID sets a time and PollSoundCard sends
    ''' the ID once it is reached.
    ''' </summary>
    Private dttIDDue As Date = Date.MaxValue
    Private objWaveTools As New WMWaveTools
    ''' <summary>
    ''' The name includes the process ID, so each running process writes its own wave file.
    ''' </summary>
    Private strWaveFile As String = IO.Path.Combine(IO.Path.GetTempPath, "TNC" & Process.GetCurrentProcess.Id.ToString & ".wav")

    ''' <summary>
    ''' 16 bit mono at 12000 samples a second is 2 bytes a sample and 24000 bytes a second; capture
    ''' and playback both use it, matching the 12000 Hz of the receive path.
    ''' </summary>
    Private Shared Function SoundFormat() As WaveFormat
        Dim stcFormat As New WaveFormat
        stcFormat.FormatTag = WaveFormatTag.Pcm
        stcFormat.SamplesPerSecond = 12000
        stcFormat.BitsPerSample = 16
        stcFormat.Channels = 1
        stcFormat.BlockAlign = 2
        stcFormat.AverageBytesPerSecond = 24000
        Return stcFormat
    End Function

    ' A device as BasicSetup lists it: the description and the last two characters of the driver GUID
    Private Shared Function DeviceName(ByVal objInfo As DeviceInformation) As String
        ' For example, a description "Line In " whose GUID ends in "3f" gives "Line In-3f".
        Dim strGuid As String = objInfo.DriverGuid.ToString
        Return objInfo.Description.Trim & "-" & strGuid.Substring(strGuid.Length - 2)
    End Function

    Public Function CaptureDevices() As String
        ' Comma-separated names built by DeviceName, so a name from this list can be set in
        ' WMCB.CaptureDevice and matched again by FindDevice.
        Return String.Join(",", (From objInfo In New CaptureDevicesCollection Select DeviceName(objInfo)).ToArray)
    End Function

    Public Function PlaybackDevices() As String
        Return String.Join(",", (From objInfo In New DevicesCollection Select DeviceName(objInfo)).ToArray)
    End Function

    Private Shared Function FindDevice(ByVal objDevices As IEnumerable(Of DeviceInformation), ByVal strName As String) As DeviceInformation
        ' Matches names ignoring case and returns Nothing when none match, which StartCodec
        ' reports as a fault.
        Return objDevices.FirstOrDefault(Function(objInfo) String.Equals(DeviceName(objInfo), strName, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function Codec() As Boolean
        Return Not IsNothing(objCaptureBuffer)
    End Function

    Public Function StartCodec(ByRef strFault As String) As Boolean
        If Codec() Then strFault = "Codec already started" : Return False
        Dim objCaptureInfo As DeviceInformation = FindDevice(New CaptureDevicesCollection, WMCB.CaptureDevice)
        Dim objPlayInfo As DeviceInformation = FindDevice(New DevicesCollection, WMCB.PlaybackDevice)
        If IsNothing(objCaptureInfo) Then strFault = "Capture device not found: " & WMCB.CaptureDevice : Return False
        If IsNothing(objPlayInfo) Then strFault = "Playback device not found: " & WMCB.PlaybackDevice : Return False
        Try
            objPlayDevice = New Device(objPlayInfo.DriverGuid)
            objPlayDevice.SetCooperativeLevel(Me, CooperativeLevel.Priority)
            objCapture = New Capture(objCaptureInfo.DriverGuid)
            Dim objDescription As New CaptureBufferDescription
            objDescription.Format = SoundFormat()
            ' 48000 bytes is 24000 samples, or 2 seconds. PollSoundCard must read more often than
            ' that, or the capture position laps the read position and the modular count in
            ' PollSoundCard undercounts.
            objDescription.BufferBytes = 48000      ' 2 seconds
            objCaptureBuffer = New CaptureBuffer(objDescription, objCapture)
            objCaptureBuffer.Start(True)
            Dim intReadPos As Integer
            ' Reading starts from the current capture position, so only sound captured from now on
            ' reaches the receive path.
            objCaptureBuffer.GetCurrentPosition(intCaptureReadPos, intReadPos)
            ResetReceive()
        Catch ex As Exception
            strFault = "Codec start failed: " & ex.Message
            ' Releases whatever was created before the failure, so a later StartCodec can try
            ' again.
            StopCodec("")
            Return False
        End Try
        NewState(ConnectionState.Disconnected)
        Return True
    End Function

    Public Function StopCodec(ByRef strFault As String) As Boolean
        ' Reports a fault only when both the capture buffer and the play device are already gone.
        If Not Codec() And IsNothing(objPlayDevice) Then strFault = "Codec already stopped" : Return False
        If Not IsNothing(objPlayBuffer) Then objPlayBuffer.Dispose() : objPlayBuffer = Nothing
        If Not IsNothing(objCaptureBuffer) Then objCaptureBuffer.Dispose() : objCaptureBuffer = Nothing
        If Not IsNothing(objCapture) Then objCapture.Dispose() : objCapture = Nothing
        If Not IsNothing(objPlayDevice) Then objPlayDevice.Dispose() : objPlayDevice = Nothing
        blnTransmitting = False
        NewState(ConnectionState.Offline)
        Return True
    End Function

    ' Plays the samples of a wave file; the receive path hears nothing of its own sound
    Private Function PlayWave(ByVal bytSamples() As Byte, ByVal strFrame As String) As Boolean
        If IsNothing(objPlayDevice) Then Return False
        ' Only one frame plays at a time; the previous buffer is released before a new one is
        ' made.
        If Not IsNothing(objPlayBuffer) Then objPlayBuffer.Dispose()
        Dim objDescription As New BufferDescription(SoundFormat)
        objDescription.BufferBytes = bytSamples.Length
        objDescription.GlobalFocus = True
        objPlayBuffer = New SecondaryBuffer(objDescription, objPlayDevice)
        objPlayBuffer.Write(0, bytSamples, LockFlag.EntireBuffer)
        objPlayBuffer.Play(0, BufferPlayFlags.Default)
        ' From here until the buffer stops, PollSoundCard discards captured samples.
        blnTransmitting = True
        Dim stcStatus As Status
        stcStatus.ControlName = "lblXmtFrame"
        stcStatus.Text = strFrame
        stcStatus.BackColor = Color.Khaki
        queTNCStatus.Enqueue(stcStatus)
        Return True
    End Function

    ' Plays the frame that an encoder of objEncode wrote to strWaveFile
    Private Function SendWaveFile(ByVal strFrame As String) As Boolean
        Return PlayWave(objWaveTools.ReadWave(strWaveFile), strFrame)
    End Function

    ' Called by the window's timer: ends a transmission, sends a due ID, feeds captured samples
    Private Sub PollSoundCard()
        If Not Codec() Then Exit Sub
        ' Playback has ended: the receive state is cleared so the leader search starts on fresh
        ' sound after our own transmission.
        If blnTransmitting AndAlso Not objPlayBuffer.Status.Playing Then
            blnTransmitting = False
            dttPTTRelease = Now
            ResetReceive()
            Dim stcStatus As Status
            stcStatus.ControlName = "lblXmtFrame"
            stcStatus.Text = ""
            stcStatus.BackColor = SystemColors.Control
            queTNCStatus.Enqueue(stcStatus)
        End If
        ' The ID waits for any transmission to end, and dttIDDue is reset before encoding, so it
        ' is attempted once even if encoding fails.
        If Not blnTransmitting And Now >= dttIDDue Then
            dttIDDue = Date.MaxValue
            ' For example, callsign "X" with suffix "2" gives "X-2"; an empty suffix adds nothing.
            Dim strCall As String = WMCB.MyCallsign & If(WMCB.Suffix = "", "", "-" & WMCB.Suffix)
            If objEncode.Make2CarID4FSK(strWaveFile, strCall, WMCB.MyGridsquare) Then SendWaveFile("ID " & strCall)
        End If

        Dim intCapturePos, intReadPos As Integer
        objCaptureBuffer.GetCurrentPosition(intCapturePos, intReadPos)
        ' Allows for wrap in the 48000-byte buffer: capture at 1000 and read at 47000 gives (1000
        ' - 47000 + 48000) Mod 48000 = 2000 bytes. Equal positions give 0, meaning nothing new.
        Dim intBytes As Integer = (intCapturePos - intCaptureReadPos + 48000) Mod 48000
        If intBytes = 0 Then Exit Sub
        Dim bytSamples() As Byte = CType(objCaptureBuffer.Read(intCaptureReadPos, GetType(Byte), LockFlag.None, intBytes), Byte())
        intCaptureReadPos = intCapturePos
        ' The read position moves on even while transmitting, so our own sound is skipped rather
        ' than kept for later.
        If Not blnTransmitting Then ProcessNewSamples(bytSamples)
    End Sub

    Public Function SendDisconnectedID(ByRef strFault As String, ByVal intDelay As Integer) As Boolean
        If Not Codec() Then strFault = "Codec not started" : Return False
        If enmWINMORState <> ConnectionState.Disconnected Then strFault = "not in DISCONNECTED state" : Return False
        ' intDelay is in seconds; PollSoundCard sends the ID when it falls due.
        dttIDDue = Now.AddSeconds(intDelay)
        Return True
    End Function

    ' Plays the two leader tones (1500 Hz +/- 46.875 Hz) for 5 seconds
    Public Function TwoToneTest() As Boolean
        If Not Codec() Or blnTransmitting Or enmWINMORState <> ConnectionState.Disconnected Then Return False
        ' 60000 samples at 12000 a second is 5 seconds, 2 bytes each.
        Dim bytSamples(2 * 60000 - 1) As Byte
        For intSample As Integer = 0 To 59999
            ' Each tone peaks at 150 x DriveLevel, so the sum peaks at 300 x DriveLevel; a
            ' DriveLevel of 100 gives a peak of 30000.
            Dim intValue As Integer = CInt(WMCB.DriveLevel * 150 * (Math.Cos(2 * Math.PI * 1453.125 * intSample / 12000) + Math.Cos(2 * Math.PI * 1546.875 * intSample / 12000)))
            ' Little-endian: low byte first. Masking with &HFF yields the two's complement bytes
            ' of negative values.
            bytSamples(2 * intSample) = CByte(intValue And &HFF)
            bytSamples(2 * intSample + 1) = CByte((intValue >> 8) And &HFF)
        Next
        Return PlayWave(bytSamples, "Two Tone Test")
    End Function

    ' Times modulating an ID frame and demodulating its symbols: how many times faster than real
    ' time this machine does the TNC's work
    Public Function SpeedTest() As Integer
        Dim objTimer As Stopwatch = Stopwatch.StartNew
        If Not objEncode.Make2CarID4FSK(strWaveFile, "TEST", "") Then Return 0
        Dim bytSamples() As Byte = objWaveTools.ReadWave(strWaveFile)
        Dim bytIQ(2 * bytSamples.Length - 1) As Byte
        For intSample As Integer = 0 To bytSamples.Length \ 2 - 1
            bytIQ(4 * intSample) = bytSamples(2 * intSample)
            bytIQ(4 * intSample + 1) = bytSamples(2 * intSample + 1)
        Next
        ' Empty arrays, so NCOMixIQ fills them from the first sample.
        Dim dblI(-1), dblQ(-1), dblFreqs() As Double
        Dim intPeak, intPtr As Integer
        Dim objTestDemodulate As New WMDemodulate
        objTestDemodulate.NCOMixIQ(dblI, dblQ, intPeak, bytIQ, dblNCOFreq, 12000)
        ' 256 samples a 4FSK symbol, as in the receive path's data state.
        objTestDemodulate.DemodNCar4FSKSymbols(intPtr, dblI, dblQ, dblI.Length \ 256, dblFreqs, 2)
        ' At 24000 bytes a second, Length / 24 is the audio length in milliseconds: 48000 bytes is
        ' 2000 ms, and finishing in 100 ms gives 20. Math.Max avoids dividing by zero.
        Return CInt(bytSamples.Length / 24 / Math.Max(1, objTimer.ElapsedMilliseconds))
    End Function

End Class
