' Round trips: each WMEncode frame goes through WMModulate's wave file and comes back through
' WMInterface.ProcessNewSamples, WMDemodulate and WMDecode.
Public Class ModemTests

    ''' <summary>
    ''' The interface under test: every round trip feeds its samples, and the tests read its
    ''' encoder, decoder and last-received fields. xUnit builds a new instance for each test, so
    ''' each test gets a fresh one.
    ''' </summary>
    Private ReadOnly frm As WMInterface
    ''' <summary>
    ''' Each payload that objDecode raises through WMReceivedData, in arrival order. DataFrames
    ''' compares it with the payloads it packed.
    ''' </summary>
    Private ReadOnly lstPayloads As New List(Of Byte())

    Public Sub New()
        ' The modem reads this module-level state directly, so each test resets it first:
        ' Disconnected, FEC receive and listen on, 1600 Hz bandwidth, and a connected call whose
        ' session ID and callsign later tests expect back.
        enmWINMORState = ConnectionState.Disconnected
        WMCB = New ControlBlock With {.DriveLevel = 90, .Squelch = 5, .FECRcv = True, .Listen = True, .MyCallsign = "W2XYZ", .Bandwidth = 1600}
        stcConnectedCall = New ConnectedCall With {.intSessionID = &H1234, .strCallsign = "W1ABC"}
        queTNCStatus.Clear()
        objModulate = New WMModulate
        objDemodulate = New WMDemodulate
        frm = New WMInterface
        ' The port takes the interface, so it is built after frm. The handler needs frm.objDecode,
        ' so it is added last.
        objWMPort = New WMPort(frm, False)
        AddHandler frm.objDecode.WMReceivedData, Sub(bytData) lstPayloads.Add(bytData)
    End Sub

    ' Writes a frame with funMake, feeds its samples after intLeadIn samples of silence and
    ' before 0.5 s more, 100 ms at a time, and returns the frame type received
    Private Function RoundTrip(ByVal funMake As Func(Of String, Boolean), ByVal intLeadIn As Integer) As Integer
        ' funMake writes the frame's wave here. The Finally deletes the file even when an
        ' assertion in between fails.
        Dim strFile As String = IO.Path.GetTempFileName
        Try
            Assert.True(funMake(strFile))
            Dim bytWave() As Byte = New WMWaveTools().ReadWave(strFile)
            ' Samples are two bytes each. The buffer holds intLeadIn silent samples, then the
            ' wave, then 6000 more zeros (0.5 s at 12000 samples a second). For example, intLeadIn
            ' 1000 and a 20000-byte wave make 2 × 7000 + 20000 = 34000 bytes.
            Dim bytStream(2 * (intLeadIn + 6000) + bytWave.Length - 1) As Byte
            Array.Copy(bytWave, 0, bytStream, 2 * intLeadIn, bytWave.Length)
            ' 2400 bytes is 1200 samples, or 100 ms. The last slice may be shorter. The lead-in
            ' shifts where the frame falls against these slice boundaries.
            For intPtr As Integer = 0 To bytStream.Length - 1 Step 2400
                frm.ProcessNewSamples(bytStream.Skip(intPtr).Take(2400).ToArray)
            Next
        Finally
            IO.File.Delete(strFile)
        End Try
        Return frm.intLastRcvdFrameType
    End Function

    <Fact>
    Public Sub ConnectRequestAndID()
        ' The connect request must come back as frame type 0 with result 1, carrying the caller's
        ' callsign and the session ID set in the constructor. The ID frame must come back as type
        ' 15.
        Assert.Equal(0, RoundTrip(Function(f) frm.objEncode.Make2CarCR4FSK(f, "W1ABC", "W2XYZ"), 1000))
        Assert.Equal(1, frm.intLastRcvdFrameResult)
        Assert.Equal("W1ABC", frm.strLastRcvdCall)
        Assert.Equal(stcConnectedCall.intSessionID, frm.intLastRcvdSessionID)
        Assert.Equal(15, RoundTrip(Function(f) frm.objEncode.Make2CarID4FSK(f, "W1ABC", "FN42"), 1700))
        Assert.Equal(1, frm.intLastRcvdFrameResult)
    End Sub

    <Theory>
    <InlineData(1, 0)>
    <InlineData(1, 255)>
    <InlineData(1, &HAA)>
    <InlineData(2, &H18)>
    <InlineData(2, &HFF)>
    Public Sub ControlAndACK(ByVal intType As Integer, ByVal intValue As Integer)
        ' Type 1 is the coded control byte and type 2 the ACK. The lead-in grows with the value,
        ' from 300 samples for 0 to 555 for 255, so each case starts at a different point in the
        ' slices.
        Assert.Equal(intType, RoundTrip(Function(f) If(intType = 1, frm.objEncode.Make2Car4FSKCodedControl(f, CByte(intValue)), _
            frm.objEncode.Make2CarACK4FSKFEC(f, CByte(intValue))), 300 + intValue))
        Assert.Equal(intValue, frm.intLastRcvdFrameResult)
    End Sub

    ' Packets as the link builds them: session ID, PSN, count, payload, CRC16, then RS parity
    ' (intT corrections), each in a block of intBlock bytes for its carrier
    <Theory>
    <InlineData("4FSKShort", 2, 3, 12, 2, 16)>
    <InlineData("4FSK", 2, 4, 28, 10, 48)>
    <InlineData("4FSK", 8, 8, 28, 10, 48)>
    <InlineData("4PSK", 2, 5, 40, 4, 48)>
    <InlineData("4PSK", 8, 9, 40, 4, 48)>
    <InlineData("8QAM", 2, 5, 40, 4, 48)>
    <InlineData("8QAM", 8, 9, 40, 4, 48)>
    <InlineData("8PSK", 2, 6, 78, 8, 94)>
    <InlineData("8PSK", 8, 10, 78, 8, 94)>
    <InlineData("16QAM", 2, 6, 78, 8, 94)>
    <InlineData("16QAM", 8, 10, 78, 8, 94)>
    <InlineData("16PSK", 2, 7, 114, 13, 141)>
    <InlineData("16PSK", 8, 11, 114, 13, 141)>
    <InlineData("32QAM", 2, 7, 114, 13, 141)>
    <InlineData("32QAM", 8, 11, 114, 13, 141)>
    Public Sub DataFrames(ByVal strMode As String, ByVal intNumCar As Integer, ByVal intType As Integer, ByVal intPacket As Integer, ByVal intT As Integer, ByVal intBlock As Integer)
        ' Each carrier gets a block of intBlock bytes: a 4-byte header, intPacket - 6 payload
        ' bytes and a 2-byte CRC make intPacket, and RS then adds 2 × intT parity. For 4FSK that
        ' is 28 + 20 = 48. For 16PSK it is 114 + 26 = 140, so the 141st byte stays zero.
        Dim bytData(intNumCar * intBlock - 1) As Byte
        Dim lstSent As New List(Of Byte())
        Dim objRS As New WMReedSoloman8 With {.MaxCorrections = intT}
        For intCar As Integer = 0 To intNumCar - 1
            ' The header is session ID &H1234 (as set in the constructor), a packet number of
            ' carrier + 1, and the payload length.
            Dim bytPacket() As Byte = {&H12, &H34, CByte(intCar + 1), CByte(intPacket - 6)}
            ' The payload starts at 11 × carrier + frame type, so each carrier's bytes differ. A
            ' packet delivered on the wrong carrier, or mixed with another, fails the later
            ' comparison.
            lstSent.Add(Enumerable.Range(11 * intCar + intType, intPacket - 6).Select(Function(i) CByte(37 * i And 255)).ToArray)
            bytPacket = bytPacket.Concat(lstSent(intCar)).ToArray
            GenCRC16(bytPacket)
            bytPacket = objRS.RSEncode(bytPacket)
            Array.Copy(bytPacket, 0, bytData, intCar * intBlock, bytPacket.Length)
        Next
        ' Type 3 has its own maker. The others are called by name as MakeNCar<mode>Data with the
        ' carrier count. The lead-in is 211 × type + 5 × carriers, for example 1728 for
        ' eight-carrier 4FSK.
        Assert.Equal(intType, RoundTrip(Function(f) If(intType = 3, frm.objEncode.Make2Car4FSKDataShort(f, bytData), _
            CallByName(frm.objEncode, "MakeNCar" & strMode & "Data", CallType.Method, f, bytData, intNumCar)), 211 * intType + 5 * intNumCar))
        Assert.Equal(If(intNumCar = 2, &H18, &HFF), frm.intLastRcvdFrameResult)
        ' The decoder must pass up only the payloads, with header, CRC and parity removed, one per
        ' carrier in carrier order.
        Assert.Equal(lstSent, lstPayloads)
        ' For the PSK and QAM modes, blnQAMDetect must be True exactly when the mode is a QAM one.
        If Not strMode.Contains("FSK") Then Assert.Equal(strMode.EndsWith("QAM"), blnQAMDetect)
    End Sub

    <Theory>
    <InlineData(2, 13)>
    <InlineData(8, 14)>
    Public Sub FECFrames(ByVal intNumCar As Integer, ByVal intType As Integer)
        Dim bytData() As Byte = {}
        Dim objRS As New WMReedSoloman8 With {.MaxCorrections = 4}
        For intCar As Integer = 0 To intNumCar - 1
            ' Each FEC block is 16 bytes plus a 2-byte CRC, followed by 8 parity bytes from 4
            ' corrections.
            Dim bytBlock() As Byte = Enumerable.Range(intCar, 16).Select(Function(i) CByte(7 * i And 255)).ToArray
            GenCRC16(bytBlock)
            bytData = bytData.Concat(objRS.RSEncode(bytBlock)).ToArray
        Next
        Assert.Equal(intType, RoundTrip(Function(f) frm.objEncode.MakeNCarVFSKData(f, bytData, intNumCar), 777))
        Assert.Equal(1, frm.intLastRcvdFrameResult)
        ' With FEC receive off the frame type is still recognised, but the result drops from 1 to
        ' 0.
        WMCB.FECRcv = False
        Assert.Equal(intType, RoundTrip(Function(f) frm.objEncode.MakeNCarVFSKData(f, bytData, intNumCar), 100))
        Assert.Equal(0, frm.intLastRcvdFrameResult)
    End Sub

    <Fact>
    Public Sub QualityScores()
        Dim intScore As Integer
        ' The phases 0, π/2 and −3π/4 lie on points spaced π/4 apart and score 100. Phases of ±π/8
        ' lie midway between such points and score 0.
        frm.UpdatePhaseConstellation({0, Math.PI / 2, -3 * Math.PI / 4}, {1, 1, 0.5}, 8, intScore, False)
        Assert.Equal(100, intScore)
        frm.UpdatePhaseConstellation({Math.PI / 8, -Math.PI / 8}, {1, 1}, 8, intScore, True)
        Assert.Equal(0, intScore)
        frm.UpdateFrequencyConstellation({0, 3, 0, 0, 2, 2, 0, 0}, intScore)
        Assert.Equal(75, intScore)
        Assert.NotNull(frm.picConstellation.Image)
    End Sub

    ' Noise, a steady tone and silence find no leader
    <Fact>
    Public Sub NoFalseLeader()
        ' Three seconds at 12000 samples a second: 1 s of Gaussian noise (Box–Muller, σ 3000), 1 s
        ' of a 1480 Hz tone, then 1 s of silence. 1 − NextDouble keeps the log's argument above
        ' zero.
        Dim objRandom As New Random(7)
        Dim bytNoise(2 * 36000 - 1) As Byte
        For intN As Integer = 0 To 35999
            Dim dblSample As Double = If(intN < 12000, 3000 * Math.Sqrt(-2 * Math.Log(1 - objRandom.NextDouble)) * Math.Cos(2 * Math.PI * objRandom.NextDouble), _
                If(intN < 24000, 10000 * Math.Cos(2 * Math.PI * 1480 * intN / 12000), 0))
            BitConverter.GetBytes(CShort(dblSample)).CopyTo(bytNoise, 2 * intN)
        Next
        ' All three seconds go in one call, not in 100 ms slices.
        frm.ProcessNewSamples(bytNoise)
        Assert.Equal(-1, frm.intLastRcvdFrameType)
        Assert.DoesNotContain(queTNCStatus, Function(stcStatus) stcStatus.ControlName = "lblRcvFrame")
    End Sub

End Class
