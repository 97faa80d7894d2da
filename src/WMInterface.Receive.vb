''' <summary>
''' The receive path: captured samples go through the leader search, symbol framing and frame
''' type to the decoder for the frame, whose result goes to ProcessRcvdFrame; and the quality
''' figures and constellation the decoders ask for.
''' </summary>
Partial Public Class WMInterface

    Friend WithEvents objDecode As New WMDecode(Me)

    ' The last frame received (type -1: none yet), read by the link
    Friend intLastRcvdFrameType As Integer = -1
    Friend intLastRcvdFrameResult As Integer    ' the decoder's return; connect request, ID, FEC: 1 good, 0 not
    Friend dttLastRcvdFrame As Date
    Friend strLastRcvdCall As String            ' connect request: the caller
    Friend intLastRcvdSessionID As Integer      ' connect request: its session ID, when accepted

    ' SearchForLeaderTone4 score above which a leader is taken as found. White noise scored at most
    ' 123 in 20000 windows; a whole window of leader scores about 80 x (amplitude / noise sigma)^2,
    ' some 300 at 3 dB signal to noise in 3 kHz, and a clean one far more.
    Private Const dblLEADERTHRESHOLD As Double = 200
    ' Data symbols a carrier, and names, by frame type (type 12 is not used)
    Private ReadOnly intRcvSymbols() As Integer = {56, 12, 12, 64, 192, 392, 384, 384, 192, 392, 384, 384, 0, 216, 216, 56}
    Private ReadOnly strRcvFrameNames() As String = {"Con Req", "Control", "ACK", "2 Car 4FSK Data Short", "2 Car 4FSK Data", _
        "2 Car 4PSK/8QAM Data", "2 Car 8PSK/16QAM Data", "2 Car 16PSK/32QAM Data", "8 Car 4FSK Data", "8 Car 4PSK/8QAM Data", _
        "8 Car 8PSK/16QAM Data", "8 Car 16PSK/32QAM Data", "", "2 Car V4FSK FEC", "8 Car V4FSK FEC", "ID"}

    Private bytRcvFrames() As Byte = {}     ' I/Q frames (Q = 0) not yet searched, or from the start of the frame in hand
    Private dblRcvI() As Double = {}        ' the frame in hand after the NCO
    Private dblRcvQ() As Double = {}
    Private intRcvPtr As Integer            ' sample pointer into dblRcvI
    Private intRcvState As Integer          ' 0 leader search, 1 symbol framing, 2 frame type, 3 frame data
    Private intRcvType As Integer
    Private dblRcvPilotBin As Double        ' 1024-point bin of the leader centre

    ' Takes captured 16 bit mono samples, any number at a time, and decodes each frame they complete
    Friend Sub ProcessNewSamples(ByVal bytSamples() As Byte)
        Dim intOld As Integer = bytRcvFrames.Length
        ReDim Preserve bytRcvFrames(intOld + 4 * (bytSamples.Length \ 2) - 1)
        For intI As Integer = 0 To bytSamples.Length \ 2 - 1
            bytRcvFrames(intOld + 4 * intI) = bytSamples(2 * intI)
            bytRcvFrames(intOld + 4 * intI + 1) = bytSamples(2 * intI + 1)
        Next
        Try
            Do
                Select Case intRcvState
                    Case 0      ' leader search on 1024 samples, every 512
                        If bytRcvFrames.Length < 4096 Then Exit Do
                        If objDemodulate.SearchForLeaderTone4(bytRcvFrames, 0, dblRcvPilotBin) > dblLEADERTHRESHOLD Then
                            dblNCOFreq = dblRcvPilotBin * 12000 / 1024 - 1125
                            intRcvState = 1
                        End If
                        ' A clean leader scores above the threshold once about 640 of the 1024
                        ' samples are leader, a weak one within its first three windows: either
                        ' way the 1024 samples from 512 on are leader, and the frame starts there.
                        DropFrames(512)
                    Case 1      ' symbol timing and NCO correction on the first 1024 samples
                        MixFrames(1024)
                        If dblRcvI.Length < 1024 Then Exit Do
                        Dim dblCorrection As Double
                        If objDemodulate.AcquireSymbolFraming(intRcvPtr, dblRcvI, dblRcvQ, dblCorrection) Then
                            dblNCOFreq += dblCorrection
                            dblRcvI = New Double() {}       ' mixed again at the corrected frequency
                            dblRcvQ = New Double() {}
                            intRcvState = 2
                        Else
                            EndFrame(1024)
                        End If
                    Case 2
                        MixFrames(bytRcvFrames.Length \ 4)
                        intRcvType = objDemodulate.AcquireFrameType4FSK(intRcvPtr, dblRcvI, dblRcvQ, 12)
                        If intRcvType = -3 Then Exit Do
                        If intRcvType >= 0 And intRcvType <> 12 Then
                            intRcvState = 3
                        Else
                            ShowRcvFrame("Frame type fail", False)
                            EndFrame(Math.Max(intRcvPtr, 1024))
                        End If
                    Case 3      ' the data, with a symbol to spare for the PSK timing tracking
                        MixFrames(bytRcvFrames.Length \ 4)
                        Dim blnPSK As Boolean = intRcvType Mod 4 <> 0 And intRcvType >= 5 And intRcvType <= 11
                        If dblRcvI.Length < intRcvPtr + If(blnPSK, 128 * (intRcvSymbols(intRcvType) + 2), 256 * intRcvSymbols(intRcvType)) Then Exit Do
                        DecodeFrame()
                        EndFrame(intRcvPtr)
                End Select
            Loop
        Catch ex As Exception
            Exception("[ProcessNewSamples] State: " & intRcvState.ToString & " Err: " & ex.ToString)
            ResetReceive()
        End Try
    End Sub

    ' Drops what was received so far: for the start of capture and the end of our own transmission
    Friend Sub ResetReceive()
        EndFrame(bytRcvFrames.Length \ 4)
    End Sub

    ' Hands the frame to its decoder, then its type and the result to ProcessRcvdFrame
    Private Sub DecodeFrame()
        Dim intNumCar As Integer = If((intRcvType >= 8 And intRcvType <= 11) Or intRcvType = 14, 8, 2)
        Dim intSymbols As Integer = intRcvSymbols(intRcvType)
        Dim intResult, intScore As Integer
        Select Case intRcvType
            Case 0
                intResult = If(objDecode.DecodeConReq4FSK(intRcvPtr, dblRcvI, dblRcvQ, strLastRcvdCall, intLastRcvdSessionID), 1, 0)
            Case 1
                intResult = objDecode.Decode2Car4FSKControl(intRcvPtr, dblRcvI, dblRcvQ, intScore)
            Case 2
                intResult = objDecode.DecodeACK4FSKFEC(intRcvPtr, dblRcvI, dblRcvQ, intScore)
                UpdateAvgScore(intAvg4FSKScore, intScore)       ' the ISS's measure of the channel
            Case 3
                intResult = objDecode.Decode4FSKDataShort(intRcvPtr, dblRcvI, dblRcvQ, intSymbols, intNumCar)
            Case 4, 8
                intResult = objDecode.Decode4FSKData2(intRcvPtr, dblRcvI, dblRcvQ, intSymbols, intNumCar)
            Case 5, 9
                intResult = objDecode.DecodeV4PSK8QAMData(intRcvPtr, dblRcvI, dblRcvQ, intSymbols, intNumCar)
            Case 6, 10
                intResult = objDecode.DecodeV8PSK16QAMData(intRcvPtr, dblRcvI, dblRcvQ, intSymbols, intNumCar)
            Case 7, 11
                intResult = objDecode.DecodeV16PSK32QAMData(intRcvPtr, dblRcvI, dblRcvQ, intSymbols, intNumCar)
            Case 13, 14     ' FEC data goes to the host only while FEC receive is on
                If WMCB.FECRcv Then
                    objDecode.DecodeV4FSKFECData(intRcvPtr, dblRcvI, dblRcvQ, intSymbols, intNumCar)
                    intResult = 1
                Else
                    intRcvPtr += 256 * intSymbols
                End If
            Case 15
                intResult = If(objDecode.DecodeID4FSK(intRcvPtr, dblRcvI, dblRcvQ), 1, 0)
        End Select
        ' Control and ACK frames are good from 0 up; the others (data: the ACK mask) from 1 up
        Dim blnGood As Boolean = intResult > If(intRcvType = 1 Or intRcvType = 2, -1, 0)
        If blnGood Then
            If intRcvType <> 0 Then stcTuningStats.intGoodFrameDecode += 1     ' DecodeConReq4FSK counts its own
            intLastGoodDecodeBinNumber = CInt(Math.Round(dblRcvPilotBin))
            dttLastGoodDecode = Now
        End If
        ShowRcvFrame(strRcvFrameNames(intRcvType) & If(blnGood, " OK (", " failed (") & intResult.ToString & ")", blnGood)
        ProcessRcvdFrame(intRcvType, intResult)
    End Sub

    ' Where each received frame goes: recorded, and handed to the link
    Private Sub ProcessRcvdFrame(ByVal intFrameType As Integer, ByVal intResult As Integer)
        intLastRcvdFrameType = intFrameType
        intLastRcvdFrameResult = intResult
        dttLastRcvdFrame = Now
        ARQRcvdFrame(intFrameType, intResult)
    End Sub

    Private Sub objDecode_WMReceivedData(ByVal bytData() As Byte) Handles objDecode.WMReceivedData
        If Not IsNothing(objWMPort) Then objWMPort.SendData(bytData)
    End Sub

    Private Sub ShowRcvFrame(ByVal strText As String, ByVal blnGood As Boolean)
        Dim stcStatus As Status
        stcStatus.ControlName = "lblRcvFrame"
        stcStatus.Text = strText
        stcStatus.BackColor = If(blnGood, Color.LightGreen, Color.LightSalmon)
        queTNCStatus.Enqueue(stcStatus)
    End Sub

    ' Mixes the received samples from the end of dblRcvI up to sample intEnd
    Private Sub MixFrames(ByVal intEnd As Integer)
        Dim bytNew(4 * (Math.Min(intEnd, bytRcvFrames.Length \ 4) - dblRcvI.Length) - 1) As Byte
        If bytNew.Length = 0 Then Exit Sub
        Array.Copy(bytRcvFrames, 4 * dblRcvI.Length, bytNew, 0, bytNew.Length)
        Dim intPeak As Integer
        objDemodulate.NCOMixIQ(dblRcvI, dblRcvQ, intPeak, bytNew, dblNCOFreq, 12000)
    End Sub

    ' Back to the leader search from sample intSample of the frame in hand
    Private Sub EndFrame(ByVal intSample As Integer)
        DropFrames(intSample)
        dblRcvI = New Double() {}
        dblRcvQ = New Double() {}
        intRcvPtr = 0
        intRcvState = 0
    End Sub

    Private Sub DropFrames(ByVal intSamples As Integer)
        Dim bytRest(bytRcvFrames.Length - 4 * intSamples - 1) As Byte
        Array.Copy(bytRcvFrames, 4 * intSamples, bytRest, 0, bytRest.Length)
        bytRcvFrames = bytRest
    End Sub

    ' Score: the mean share of each symbol's energy in its strongest tone (4 magnitudes a symbol
    ' and carrier); the plot puts that tone's share on its axis.
    Public Sub UpdateFrequencyConstellation(ByRef dblFreq() As Double, ByRef intScore As Integer)
        Dim dblShare(dblFreq.Length \ 4 - 1) As Double
        Dim dblAngle(dblShare.Length - 1) As Double
        For intSym As Integer = 0 To dblShare.Length - 1
            Dim intMax As Integer = 0
            Dim dblEnergy As Double = 0
            For intTone As Integer = 0 To 3
                dblEnergy += dblFreq(4 * intSym + intTone) ^ 2
                If dblFreq(4 * intSym + intTone) > dblFreq(4 * intSym + intMax) Then intMax = intTone
            Next
            If dblEnergy > 0 Then dblShare(intSym) = dblFreq(4 * intSym + intMax) ^ 2 / dblEnergy
            dblAngle(intSym) = intMax * Math.PI / 2
        Next
        intScore = CInt(100 * dblShare.Sum / Math.Max(1, dblShare.Length))
        DrawConstellation(dblShare, dblAngle)
    End Sub

    ' Score: 100 less 400 x the mean distance of the phases from the nearest of intOrder ideal
    ' points over the spacing of the points, so random phases give 0. QAM is plotted with the
    ' magnitudes, PSK on the unit circle.
    Public Sub UpdatePhaseConstellation(ByRef dblPhases() As Double, ByRef dblMag() As Double, ByVal intOrder As Integer, ByRef intScore As Integer, ByVal blnPSK As Boolean)
        Dim dblSpacing As Double = 2 * Math.PI / intOrder
        Dim dblMax As Double = If(dblMag.Length > 0, dblMag.Max, 0)
        Dim dblRadius(dblPhases.Length - 1) As Double
        Dim dblErrors As Double = 0
        For intI As Integer = 0 To dblPhases.Length - 1
            dblErrors += Math.Abs(dblPhases(intI) - dblSpacing * Math.Round(dblPhases(intI) / dblSpacing))
            dblRadius(intI) = If(blnPSK Or dblMax = 0, 1, dblMag(intI) / dblMax)
        Next
        intScore = CInt(Math.Max(0, 100 - 400 * dblErrors / (dblSpacing * Math.Max(1, dblPhases.Length))))
        DrawConstellation(dblRadius, dblPhases)
    End Sub

    ' Plots points (radius 0 to 1, angle) on picConstellation
    Private Sub DrawConstellation(ByVal dblRadius() As Double, ByVal dblAngle() As Double)
        Try
            Dim intSize As Integer = Math.Min(picConstellation.Width, picConstellation.Height)
            Dim bmpPlot As New Bitmap(intSize, intSize)
            Using grpPlot As Graphics = Graphics.FromImage(bmpPlot)
                grpPlot.Clear(Color.Black)
                grpPlot.DrawLine(Pens.DimGray, 0, intSize \ 2, intSize, intSize \ 2)
                grpPlot.DrawLine(Pens.DimGray, intSize \ 2, 0, intSize \ 2, intSize)
                For intI As Integer = 0 To dblRadius.Length - 1
                    Dim dblR As Double = 0.45 * intSize * Math.Min(1, dblRadius(intI))
                    grpPlot.FillRectangle(Brushes.Lime, CSng(intSize / 2 + dblR * Math.Cos(dblAngle(intI)) - 1), CSng(intSize / 2 - dblR * Math.Sin(dblAngle(intI)) - 1), 2, 2)
                Next
            End Using
            Dim imgOld As Image = picConstellation.Image
            picConstellation.Image = bmpPlot
            If Not IsNothing(imgOld) Then imgOld.Dispose()
        Catch ex As Exception
            Exception("[DrawConstellation] Err: " & ex.ToString)
        End Try
    End Sub

End Class
