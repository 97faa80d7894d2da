Public Class WMDemodulate

    Dim dblWelshWindow(127) As Double

    Public Sub New()
        Dim intI As Integer

        For intI = 0 To 127
            ' Welch window. For example w(0) = w(127) is about 0.031, and the middle is close to
            ' 1.
            dblWelshWindow(intI) = 1 - ((intI - 63.5) / 64.5) ^ 2
        Next
    End Sub

    Public Sub SoftPSKDecode(ByRef dblI() As Double, ByRef dblQ() As Double, _
            ByVal intSampPerSym As Integer, ByVal intSamplePtr As Integer, _
            ByVal intStartBin As Integer, ByVal intStopBin As Integer, _
            ByRef dblCurrentPhase() As Double, ByRef dblCurMag() As Double)

        'Return magnitude and phase of each carrier
        'Assume that frequency correction (NCO freq) is complete and windowing has been applied

        '!!!!!!!!!!!!!!!!!!!!!!!!!!!
        'Data packing changed to sequential from interleaved
        '!!!!!!!!!!!!!!!!!!!!!!!!!!!

        Dim FFT As New WMFFT

        Dim intI As Integer
        Dim dblISym() As Double
        Dim dblQSym() As Double
        Dim dblRF() As Double
        Dim dblIF() As Double

        ReDim dblISym(intSampPerSym - 1)
        ReDim dblQSym(intSampPerSym - 1)
        ReDim dblRF(intSampPerSym - 1)
        ReDim dblIF(intSampPerSym - 1)
        ' One entry per carrier on every second bin from intStartBin to intStopBin. Example: bins
        ' 5 to 19 give 8 entries.
        ReDim dblCurrentPhase((intStopBin - intStartBin) \ 2)
        ReDim dblCurMag((intStopBin - intStartBin) \ 2)


        Array.Copy(dblI, intSamplePtr, dblISym, 0, intSampPerSym)
        Array.Copy(dblQ, intSamplePtr, dblQSym, 0, intSampPerSym)

        ' Counts every call, including pilot, framing and tracking calls, not only data symbols.
        stcConnectedCall.intTotalSymbols += 1

        For intI = 0 To dblISym.Length - 1
            ' The window has 128 entries, so intSampPerSym must not exceed 128.
            dblISym(intI) = dblISym(intI) * dblWelshWindow(intI)
            dblQSym(intI) = dblQSym(intI) * dblWelshWindow(intI)
        Next

        FFT.FourierTransform(intSampPerSym, dblISym, dblQSym, dblRF, dblIF, False)

        For intI = 0 To (intStopBin - intStartBin) \ 2

            ' Both parts zero yields -PI/2 here, where Atan2 would give 0.
            If dblRF(2 * intI + intStartBin) = 0 Then
                If dblIF(2 * intI + intStartBin) > 0 Then
                    dblCurrentPhase(intI) = Math.PI / 2
                Else
                    dblCurrentPhase(intI) = -Math.PI / 2
                End If
            Else
                dblCurrentPhase(intI) = Math.Atan2(dblIF(2 * intI + intStartBin), dblRF(2 * intI + intStartBin))
            End If

            dblCurMag(intI) = Math.Sqrt(dblIF(2 * intI + intStartBin) ^ 2 + dblRF(2 * intI + intStartBin) ^ 2)

        Next

    End Sub

	Public Sub NCOMixIQ(ByRef aryI() As Double, ByRef aryQ() As Double, ByRef intOutPeak As Integer, ByRef aryIQSamples() As Byte, ByVal dblNCOFreq As Double, ByVal intSampleRate As Integer)


		' A Static local in an instance method is kept per instance across calls, so the NCO phase
		' is continuous between buffers.
		Static dblNCOphase As Double = 0.0      ' This variable must retain its value across multiple calls to this routine.

		Dim dblAngStep, dblAngLimit As Double
		Dim intI As Integer
		Dim dblISample, dblQSample As Double
		Dim dblCos, dblSin As Double
		Dim intOldLen As Integer

		dblAngStep = 2.0 * Math.PI * dblNCOFreq / intSampleRate     ' Amount to increment NCO angle each sample

		dblAngLimit = 2.0 * Math.PI      ' 2 pi, used to limit angle 0 to 2 pi

		intOldLen = aryI.Length

		' An empty output array restarts the NCO at phase 0.
		If aryI.Length = 0 Then dblNCOphase = 0.0

		ReDim Preserve aryI(aryI.Length + aryIQSamples.Length \ 4 - 1)       ' Adjust output array sizes
		ReDim Preserve aryQ(aryQ.Length + aryIQSamples.Length \ 4 - 1)       ' Adjust output array sizes

		For intI = 0 To (aryIQSamples.Length \ 4) - 1

			dblISample = BitConverter.ToInt16(aryIQSamples, 4 * intI)       ' Get I and Q from Integer buffer
			dblQSample = BitConverter.ToInt16(aryIQSamples, 4 * intI + 2)

			dblSin = Math.Sin(dblNCOphase)                  ' Get NCO Sin and Cos for current angle
			dblCos = Math.Cos(dblNCOphase)

			' Rotate sample vector by NCO angle and put into output array
			aryI(intOldLen + intI) = dblCos * dblISample + dblSin * dblQSample
			aryQ(intOldLen + intI) = dblSin * dblISample - dblCos * dblQSample

			dblNCOphase = dblNCOphase + dblAngStep          ' Update NCO phase

			' Wrapped once per sample, which holds while dblAngStep is below 2*PI, that is while
			' the NCO frequency is below the sample rate.
			If dblNCOphase > dblAngLimit Then   ' Keep angle from 0 to 2 pi
				dblNCOphase = dblNCOphase - dblAngLimit
			End If

		Next

		' High-water mark; it only grows.
		If aryI.Length > intOutPeak Then intOutPeak = aryI.Length    ' For debug/trace

	End Sub

	Public Function SearchForLeaderTone4(ByRef arySamples() As Byte, ByVal intPtr As Integer, ByRef dblPilotBin As Double) As Double

		Dim dblMag As Double
		Dim dblMagTemp As Double
		Dim intMagPointer As Integer
		Dim dblHannMag As Double
		Dim dblSideMag1 As Double
		Dim dblSideMag2 As Double
		Dim intI As Integer
		' Starts 10 s in the past so the first FFT pass runs BusyDetect immediately.
		Static dttLastStateCheck As Date = DateAndTime.Now.AddSeconds(-10)
		Static dblLastLeaderMag As Double
		Dim intBin As Integer
		' Capture range in Hz converted to 11.72 Hz bins around bin 128 (1500 Hz). Example: 200 Hz
		' gives bins 111 to 145.
		Dim intBinLow As Integer = CInt(Math.Round(128 - intCaptureRange * 1024 / 12000))
		Dim intBinHigh As Integer = CInt(Math.Round(128 + intCaptureRange * 1024 / 12000))
		' Reads 1024 I/Q pairs (4096 bytes) from intPtr, so arySamples must hold intPtr + 4096
		' bytes.
		Dim ary(1023) As Double
		Dim aryQ(1023) As Double
		Dim aryFFTOutI(1023) As Double
		Dim aryFFTOutQ(1023) As Double
		Dim aryMag(1023) As Double

		Dim dblPrevBinGain As Double       ' Rel gain at lower bin
		Dim dblNextBinGain As Double       ' Rel gain at next higher bin
		Dim dblDenom As Double             ' Product of gains at lower and higher bins
		Dim dblDenomLow As Double          ' Gain measure used to find most center of three bins
		Dim dblDenomHigh As Double         ' Gain measure used to find most center of three bins

		Static FFT As New WMFFT
		Dim Wave As New WMWaveTools

		If enmWINMORState = ConnectionState.Offline Then
			SearchForLeaderTone4 = 0
			Exit Function
		End If

		Try

			For intI = 0 To ary.Length - 1
				ary(intI) = BitConverter.ToInt16(arySamples, intPtr + 4 * intI)
				aryQ(intI) = BitConverter.ToInt16(arySamples, intPtr + (4 * intI + 2))
			Next


			' A full FFT search runs when not connected, when the last good decode bin is outside
			' the capture range, or when it is older than 30 s. Otherwise only the known NCO
			' frequency is checked.
			If enmWINMORState = ConnectionState.Disconnected Or enmWINMORState = ConnectionState.Connecting Or _
			intLastGoodDecodeBinNumber < intBinLow Or intLastGoodDecodeBinNumber > intBinHigh Or _
			DateAndTime.Now.Subtract(dttLastGoodDecode).TotalSeconds > 30 Then

				FFT.FourierTransform(ary.Length, ary, aryQ, aryFFTOutI, aryFFTOutQ, False)

				' Busy detection runs at most once per 50 ms, and only on the FFT path.
				If DateAndTime.Now.Subtract(dttLastStateCheck).TotalMilliseconds > 50 Then
					BusyDetect(aryFFTOutI, aryFFTOutQ)
					dttLastStateCheck = DateAndTime.Now
				End If

				' To make bin searching more efficient, only calc mag at bins we look at below
				For intI = intBinLow - 7 To intBinHigh + 7
					aryMag(intI) = Math.Sqrt(aryFFTOutI(intI) ^ 2 + aryFFTOutQ(intI) ^ 2)
				Next

				For intBin = intBinLow To intBinHigh

					'"Bottom" detect
					dblMagTemp = (aryMag(intBin - 4) * aryMag(intBin + 4))

					' A strict greater-than keeps the lowest bin on ties. If no product exceeds 0,
					' intMagPointer stays 0, and the indexes below go negative and throw. The
					' Catch then returns 0.
					If dblMagTemp > dblMag Then
						intMagPointer = intBin
						dblMag = dblMagTemp     ' Improve our position
					End If

				Next

				' Now compute interpolated Bin Number of peak energy
				dblPrevBinGain = aryMag(intMagPointer - 4)
				dblNextBinGain = aryMag(intMagPointer + 4)

				' Tone balance factor, at most 1, with equal tones giving 1. A higher Squelch
				' punishes imbalance more: tones 2:1 with Squelch 5 give 0.5^0.5 = 0.707.
				dblHannMag = (Math.Min((dblPrevBinGain / dblNextBinGain), (dblNextBinGain / dblPrevBinGain))) ^ (WMCB.Squelch / 10)

				dblDenom = dblPrevBinGain * dblNextBinGain

				dblSideMag1 = aryMag(intMagPointer - 5) * aryMag(intMagPointer + 3)
				dblSideMag2 = aryMag(intMagPointer - 3) * aryMag(intMagPointer + 5)

				' Measure slope of each side of curve by ratio of center bin to quarter bin
				' Side with lower slope is closer to peak
				' Subtract contribution (magnitude of slope) of higher side from center
				' To interpolate.
				dblDenomHigh = dblDenom / dblSideMag2
				dblDenomLow = dblDenom / dblSideMag1
				dblPilotBin = intMagPointer + 0.5 * (1 / dblDenomHigh - 1 / dblDenomLow)    ' Return fractional bin number

				' Noise reference is the mean of bins 1 and 7 either side of the midpoint, between
				' and just outside the two tones.
				dblMagTemp = 0.25 * (aryMag(intMagPointer - 1) + aryMag(intMagPointer + 1) + aryMag(intMagPointer - 7) + aryMag(intMagPointer + 7))

				' Squared so it matches the product of two tone magnitudes. The score is
				' dimensionless.
				SearchForLeaderTone4 = dblMag * dblHannMag / dblMagTemp ^ 2

				dblLastLeaderMag = SearchForLeaderTone4

				Return SearchForLeaderTone4

			Else

				' Use Goertzel alg to get more resolution in dblNCOFreq

				Dim dblBinFreq As Double
				Dim dblUpperMag As Double
				Dim dblLowerMag As Double
				Dim dblAccurateBin As Double

				' Fractional bin of the tone midpoint in a 1024-point transform at 12000
				' samples/s. Example: dblNCOFreq 375 gives 1500 Hz, which is bin 128.
				dblBinFreq = 1024 / 12000 * (WMGlobals.dblNCOFreq + 1125)              ' Gives the center bin of our NCO freq

				' Same offsets as the FFT branch so both branches give comparable scores. Each
				' call costs 1024 iterations.
				dblLowerMag = GoertzelToneDecoder(ary, aryQ, 0, 1024, dblBinFreq - 4)
				dblUpperMag = GoertzelToneDecoder(ary, aryQ, 0, 1024, dblBinFreq + 4)
				dblMag = dblLowerMag * dblUpperMag

				dblHannMag = (Math.Min((dblLowerMag / dblUpperMag), (dblUpperMag / dblLowerMag))) ^ (WMCB.Squelch / 10)

				dblDenom = dblLowerMag * dblUpperMag

				dblSideMag1 = GoertzelToneDecoder(ary, aryQ, 0, 1024, dblBinFreq - 5) * GoertzelToneDecoder(ary, aryQ, 0, 1024, dblBinFreq + 3)
				dblSideMag2 = GoertzelToneDecoder(ary, aryQ, 0, 1024, dblBinFreq - 3) * GoertzelToneDecoder(ary, aryQ, 0, 1024, dblBinFreq + 5)

				' Measure slope of each side of curve by ratio of center bin to quarter bin
				' Side with lower slope is closer to peak
				' Subtract contribution (magnitude of slope) of higher side from center
				' To interpolate.
				dblDenomHigh = dblDenom / dblSideMag2
				dblDenomLow = dblDenom / dblSideMag1
				dblAccurateBin = dblBinFreq + 0.5 * (1 / dblDenomHigh - 1 / dblDenomLow)    ' Return fractional bin number

				dblPilotBin = dblAccurateBin


				dblMagTemp = 0.25 * (GoertzelToneDecoder(ary, aryQ, 0, 1024, dblBinFreq - 1) + GoertzelToneDecoder(ary, aryQ, 0, 1024, dblBinFreq - 7) + _
				GoertzelToneDecoder(ary, aryQ, 0, 1024, dblBinFreq + 1) + GoertzelToneDecoder(ary, aryQ, 0, 1024, dblBinFreq + 7))

				SearchForLeaderTone4 = dblMag * dblHannMag / dblMagTemp ^ 2

				dblLastLeaderMag = SearchForLeaderTone4

			End If


		Catch ex As Exception
			Call Exception("[SearchForLeaderTone3] Err: " & ex.ToString)
			SearchForLeaderTone4 = 0
		End Try

	End Function

	Public Sub DemodNCarPSKSymbols(ByRef intDataPtr As Integer, ByRef dblI() As Double, _
				ByRef dblQ() As Double, ByVal intNumOfSymbols As Integer, _
				ByRef dblDecodedData() As Double, ByRef dblMag() As Double, ByVal intNumCar As Integer)
		Dim intI As Integer
		Dim intJ As Integer
		Dim dblPrevPhase(intNumCar - 1) As Double
		Dim dblPresentPhase() As Double
		Const math2PI As Double = 2 * Math.PI
		Dim intStopCarBin As Integer
		Dim GuardBandCorrection As Integer
		Dim strTest As String
		Dim dblAdjPhase() As Double         ' Adjusted phase difference between this freq and ref freq
		Dim intCarBinCorrection As Integer  ' Range of search if tracking carrier
		Dim CurrentMagnitude() As Double
		Dim dblPhaseStep() As Double        ' Phase shift per sample of correction for each carrier

		ReDim dblPresentPhase(intNumCar - 1)
		ReDim CurrentMagnitude(intNumCar - 1)
		ReDim dblAdjPhase(intNumCar - 1)
		ReDim dblPhaseStep(intNumCar - 1)

		' Centres the carriers on bin 12. Two carriers use bins 11 and 13; eight carriers use bins
		' 5, 7, ... 19.
		GuardBandCorrection = 13 - intNumCar        ' Resolve actual demod to center bin on guard band

		intStopCarBin = GuardBandCorrection + 2 * (intNumCar - 1)

		strTest = ""

		intCarBinCorrection = 0     ' Start with no phase correction

		ReDim dblDecodedData(intNumCar * intNumOfSymbols - 1)
		ReDim dblMag(intNumCar * intNumOfSymbols - 1)

		For intI = 0 To intNumCar - 1
			' Phase a carrier of this bin advances per sample in a 128-point symbol
			' (2*PI*bin/128). A one-sample timing shift rotates that carrier by this amount.
			dblPhaseStep(intI) = (GuardBandCorrection + 2 * intI) * Math.PI / 64
		Next

		' The first symbol is only a phase reference. intNumOfSymbols + 1 symbols of 128 samples
		' are consumed, plus up to one sample per tracking step.
		SoftPSKDecode(dblI, dblQ, 128, intDataPtr, GuardBandCorrection, intStopCarBin, dblPrevPhase, CurrentMagnitude)

		' Initialize reference magnitudes for first symbol


		ReDim dblRefMag(CurrentMagnitude.Length - 1)
		Array.Copy(CurrentMagnitude, dblRefMag, CurrentMagnitude.Length)

		intDataPtr += 128

		For intJ = 0 To intNumOfSymbols - 1

			SoftPSKDecode(dblI, dblQ, 128, intDataPtr, GuardBandCorrection, intStopCarBin, dblPresentPhase, CurrentMagnitude)

			' Subtract phase of previous symbol and the tracking correction

			For intI = 0 To intNumCar - 1
				' Differential phase (previous minus present) with the timing shift removed. It is
				' wrapped once into -PI to PI.
				dblAdjPhase(intI) = dblPrevPhase(intI) - dblPresentPhase(intI) - intCarBinCorrection * dblPhaseStep(intI)
				If dblAdjPhase(intI) < -Math.PI Then
					dblAdjPhase(intI) += math2PI
				ElseIf dblAdjPhase(intI) > Math.PI Then
					dblAdjPhase(intI) -= math2PI
				End If
				' Put decoded data in output array
				dblDecodedData(intNumCar * intJ + intI) = dblAdjPhase(intI)
				dblMag(intNumCar * intJ + intI) = CurrentMagnitude(intI)
			Next

			' Sharing the array is intended. SoftPSKDecode ReDims its phase output on every call,
			' so the next call gets a new array and dblPrevPhase keeps this symbol's phases.
			dblPrevPhase = dblPresentPhase

			' No tracking after the last symbol. The shift found here (-1, 0 or +1) moves
			' intDataPtr and is removed from the next symbol's phase difference.
			If intJ <> intNumOfSymbols - 1 Then

				intCarBinCorrection = TrackSymbolCorrAllCar(intDataPtr, dblI, dblQ, 128, _
						dblPresentPhase, GuardBandCorrection, intNumCar)

				stcConnectedCall.intTotalTrackOffset += intCarBinCorrection

			End If

			intDataPtr += 128

		Next

	End Sub

	Public Sub DemodNCar4FSKSymbols(ByRef intDataPtr As Integer, ByRef dblI() As Double, _
			ByRef dblQ() As Double, ByVal intNumOfSymbols As Integer, _
			ByRef dblDecodedFreq() As Double, ByVal intNumCar As Integer)
		Dim intI As Integer
		Dim aryI(255) As Double
		Dim aryQ(255) As Double
		Dim aryMagRF(255) As Double
		Dim aryMagIF(255) As Double
		Dim intFirstFreq As Integer

		' For even intNumCar, bin 24 is skipped. Example: two carriers read bins 20 to 23 and 25
		' to 28. Each symbol yields 4 * intNumCar magnitudes.
		intFirstFreq = 24 - 4 * (intNumCar \ 2)    ' Start at 400 Hz below Center of first data bin

		Dim FFT As New WMFFT

		ReDim dblDecodedFreq(4 * intNumCar * intNumOfSymbols - 1)

		For intI = 0 To intNumOfSymbols - 1
			' Needs intDataPtr + 256 * intNumOfSymbols samples.
			Array.Copy(dblI, intDataPtr, aryI, 0, 256)
			Array.Copy(dblQ, intDataPtr, aryQ, 0, 256)

			FFT.FourierTransform(256, aryI, aryQ, aryMagRF, aryMagIF, False)

			For intJ As Integer = 0 To 4 * intNumCar - 1

				If intJ < 2 * intNumCar Then
					dblDecodedFreq(4 * intNumCar * intI + intJ) = Math.Sqrt(aryMagRF(intFirstFreq + intJ) ^ 2 + aryMagIF(intFirstFreq + intJ) ^ 2)
				Else
					dblDecodedFreq(4 * intNumCar * intI + intJ) = Math.Sqrt(aryMagRF(intFirstFreq + 1 + intJ) ^ 2 + aryMagIF(intFirstFreq + 1 + intJ) ^ 2)
				End If

			Next

			intDataPtr += 256

		Next

	End Sub

	Public Sub DemodPilot4FSKSymbols(ByRef intDataPtr As Integer, ByRef dblI() As Double, _
		ByRef dblQ() As Double, ByVal intNumOfSymbols As Integer, _
		ByRef dblDecodedFreq() As Double)

		Dim intI As Integer
		Dim aryI(255) As Double
		Dim aryQ(255) As Double
		Dim aryMagRF(255) As Double
		Dim aryMagIF(255) As Double
		Dim intFirstFreq As Integer

		intFirstFreq = 23

		Dim FFT As New WMFFT

		ReDim dblDecodedFreq(4 * intNumOfSymbols - 1)

		For intI = 0 To intNumOfSymbols - 1
			Array.Copy(dblI, intDataPtr, aryI, 0, 256)
			Array.Copy(dblQ, intDataPtr, aryQ, 0, 256)

			FFT.FourierTransform(256, aryI, aryQ, aryMagRF, aryMagIF, False)

			For intJ As Integer = 0 To 3

				' Four tone magnitudes (bins 23 to 26) per 256-sample symbol. Four symbols give
				' the 16 values SoftExHammDecode2 reads.
				dblDecodedFreq(4 * intI + intJ) = Math.Sqrt(aryMagRF(intFirstFreq + intJ) ^ 2 + aryMagIF(intFirstFreq + intJ) ^ 2)

			Next

			intDataPtr += 256

		Next

	End Sub

	Public Function TrackSymbolCorr1Car(ByRef intPtr As Integer, ByRef dblI() As Double, _
			ByRef dblQ() As Double, ByRef intSampPerSym As Integer, _
			ByVal intCarBin As Integer) As Integer

		' Search for best phase shift to apply to half S band offset carrier for best sample alignment

		Dim dblPhaseStep As Double
		Dim intNumCar As Integer
		Dim dblTemp2(0) As Double
		Dim dblCurMag(0) As Double
		Dim dblMag As Double
		Dim dblMaxMag As Double
		Dim dblPhase As Double
		Dim intMaxMag As Integer


		dblPhaseStep = intCarBin * Math.PI / 64     ' Needed due to frequency

		Try

			' The symbol's measured phase seeds the reference sinusoid that is correlated at
			' shifts of -1, 0 and +1 samples.
			SoftPSKDecode(dblI, dblQ, 128, intPtr, intCarBin, intCarBin, dblTemp2, dblCurMag)

			dblMaxMag = 0.0
			For intNumCar = -1 To 1
				dblMag = 0
				dblPhase = dblTemp2(0)
				For i As Integer = 0 To 127

					' Reads dblI from intPtr - 1 to intPtr + 128, so one sample is needed on each
					' side.
					dblMag = dblMag + Math.Sin(dblPhase) * dblI(i + intPtr + intNumCar) _
							+ Math.Cos(dblPhase) * dblQ(i + intPtr + intNumCar)
					dblPhase += dblPhaseStep
					If dblPhase > Math.PI * 2 Then
						dblPhase -= Math.PI * 2
					End If

				Next
				If Math.Abs(dblMag) > dblMaxMag Then
					dblMaxMag = Math.Abs(dblMag)
					intMaxMag = intNumCar
				End If
			Next

			' intPtr moves only on success; on an exception it is unchanged and 0 is returned.
			intPtr = intPtr + intMaxMag

			' Adds to the running total itself. TrackSymbolCorrAllCar leaves that to its caller.
			stcConnectedCall.intTotalTrackOffset += intMaxMag

			Return intMaxMag

		Catch
			Return 0
		End Try
	End Function

	Public Function TrackSymbolCorrAllCar(ByRef intPtr As Integer, ByRef dblI() As Double, _
			ByRef dblQ() As Double, ByRef intSampPerSym As Integer, _
			ByVal dblPhase() As Double, ByVal intStartCarBin As Integer, _
			ByVal intNumOfCar As Integer) As Integer

		' Search for best phase shift to apply to all data carriers for best sample alignment
		' Except current implementation does not allow fractional samples!

		Dim intNumCar As Integer
		Dim dblMag As Double
		Dim dblMaxMag As Double
		Dim intMaxMag As Integer
		Dim dblCosTable(127) As Double
		Dim dblSinTable(127) As Double
		Dim dblCosUI(127) As Double
		Dim dblSinUI(127) As Double

		' To reestablish proper output phase for sample clock, we transmit
		' Symbol i phase Corr(i-1)-Corr(i-2)

		For intNumCar = 0 To intNumOfCar - 1
			' A unit phasor at each carrier's bin with that carrier's measured phase; every other
			' bin stays 0. The transform gives a 128-sample template of the expected symbol.
			dblCosTable(intStartCarBin + 2 * intNumCar) = Math.Cos(dblPhase(intNumCar))
			dblSinTable(intStartCarBin + 2 * intNumCar) = Math.Sin(dblPhase(intNumCar))
		Next

		Dim FFT As New WMFFT

		FFT.FourierTransform(128, dblCosTable, dblSinTable, dblCosUI, dblSinUI, True)

		dblMaxMag = 0.0
		' Correlates the template at shifts -1, 0 and +1. Ties keep the earlier shift, and intPtr
		' moves by the winner.
		For n As Integer = -1 To 1
			dblMag = 0
			For i As Integer = 0 To 127
				dblMag += dblCosUI(i) * dblI(i + intPtr + n)
				dblMag += dblSinUI(i) * dblQ(i + intPtr + n)
			Next
			If Math.Abs(dblMag) > dblMaxMag Then
				dblMaxMag = Math.Abs(dblMag)
				intMaxMag = n
			End If
		Next

		intPtr = intPtr + intMaxMag
		Return intMaxMag

	End Function

	Public Function GoertzelTDReal(ByRef dblRealIn() As Double, ByVal intPtr As Integer, ByVal N As Integer, ByVal m As Double) As Double

		' Goertzel in time-domain for single bin

		' Returns magnitude of the Nth order DFT result
		' Assumes Real Data
		' m is the Nth order bin to decode
		' v(n) = x(n) + 2cos(2PIm/N)v(n-1) - v(n-2)

		Dim dblCoeff As Double
		Dim v As Double
		Dim vminus1, vminus2 As Double
		Dim i As Integer

		dblCoeff = 2 * Math.Cos(Math.PI * 2 * m / N)

		For i = 0 To N - 1
			' Goertzel is recursive, so result is stored for next iteration
			v = dblRealIn(intPtr) + vminus1 * dblCoeff - vminus2

			vminus2 = vminus1   ' shift new result into old data
			vminus1 = v         ' shift new result into old data

			intPtr += 1         ' Next input sample
			' Wraps like a ring buffer, so N may exceed the samples left after intPtr.
			If intPtr >= dblRealIn.Length Then intPtr -= dblRealIn.Length
		Next

		Return Math.Sqrt((vminus1 ^ 2) + (vminus2 ^ 2) - vminus1 * vminus2 * dblCoeff)

	End Function

	Public Function AcquireSymbolFraming(ByRef intPtr As Integer, ByRef dblI() As Double, _
		ByRef dblQ() As Double, ByRef dblNCOCorrection As Double) As Boolean


		' Returns True if Symbol Timing acquired
		' Exits with intptr pointing at best symbol boundary

		Dim dblMag As Double
		Dim dblMagTemp As Double
		Dim intI As Integer

		Dim Wave As New WMWaveTools
		Dim dblAlpha As Double

		Dim aryI(1023) As Double
		Dim aryQ(1023) As Double
		Dim aryIFine() As Double
		Dim aryQFine() As Double

		Dim dblAlphaN, dblAlphaSq As Double
		Dim dblPrevResI, dblPrevResI2 As Double
		Dim dblPrevResQ, dblPrevResQ2 As Double
		Dim dblCoeff As Double
		Dim dblVI, dblVQ As Double
		Dim dblVIminus1, dblVQminus1 As Double
		Dim dblVIminus2, dblVQminus2 As Double
		Dim dblVI2, dblVQ2 As Double
		Dim dblVI2minus1, dblVI2minus2 As Double
		Dim dblFilterPrev1, dblFilterPrev2 As Double
		Dim dblResultI, dblResultQ As Double
		Dim dblResultMag() As Double
		Dim dblGoertzelTDMag() As Double
		Dim intFrameStartPtr As Integer
		Dim intBinToDecode As Integer
		Dim intNumOfSamples As Integer

		Array.Copy(dblI, intPtr, aryI, 0, 1024)
		Array.Copy(dblQ, intPtr, aryQ, 0, 1024)

		' Setup cascaded filters
		' Filter 1
		dblAlpha = 0.9999
		intNumOfSamples = 128
		dblAlphaN = Math.Pow(dblAlpha, intNumOfSamples)
		dblAlphaSq = dblAlpha ^ 2
		' 24*PI/128 = 2*PI*12/128, so this resonator sits on bin 12 of a 128-sample symbol. That
		' is the same bin ComputeAvgPhaseErrorPilot2 decodes.
		dblCoeff = 2 * dblAlpha * Math.Cos(24 * Math.PI / intNumOfSamples)

		ReDim aryIFine(1023)
		ReDim aryQFine(1023)
		ReDim dblGoertzelTDMag(1023)
		ReDim dblResultMag(1023)

		For intI = 0 To 1023

			If (intI < intNumOfSamples) Then
				' Less than n samples in arrays yet
				dblVI = aryI(intI)
				dblVQ = aryQ(intI)
			Else
				' more than n samples available in array: subtract earlier sample
				dblVI = aryI(intI) - dblAlphaN * aryI(intI - intNumOfSamples)
				dblVQ = aryQ(intI) - dblAlphaN * aryQ(intI - intNumOfSamples)
			End If

			dblVI2 = dblVI - dblVIminus2 * dblAlphaSq        ' remove contribution from 2 samples ago
			dblVIminus2 = dblVIminus1                        ' store contribution off by one sample for next time
			dblVIminus1 = dblVI

			dblVQ2 = dblVQ - dblVQminus2 * dblAlphaSq        ' remove contribution from 2 samples ago
			dblVQminus2 = dblVQminus1                        ' store contribution off by one sample for next time
			dblVQminus1 = dblVQ

			'Goertzel demod of main FFT bin frequency

			dblResultI = dblVI2 + dblCoeff * dblPrevResI - dblAlphaSq * dblPrevResI2
			dblPrevResI2 = dblPrevResI
			dblPrevResI = dblResultI

			dblResultQ = dblVQ2 + dblCoeff * dblPrevResQ - dblAlphaSq * dblPrevResQ2
			dblPrevResQ2 = dblPrevResQ
			dblPrevResQ = dblResultQ

			aryIFine(intI) = dblResultI
			aryQFine(intI) = dblResultQ
			dblResultMag(intI) = Math.Sqrt(dblResultI ^ 2 + dblResultQ ^ 2)

		Next

		' cascade filter 2
		dblAlpha = 0.999
		intNumOfSamples = 1024

		dblAlphaN = Math.Pow(dblAlpha, intNumOfSamples)
		dblAlphaSq = dblAlpha ^ 2

		' 16*PI/1024 = 2*PI*8/1024, one cycle per 128 samples. This stage rings at the symbol rate
		' on the magnitude from filter 1, so its peak marks a symbol boundary.
		dblCoeff = 2 * dblAlpha * Math.Cos(16 * Math.PI / intNumOfSamples)

		For intI = 0 To 1023

			' Goertzel comp of adjacent lower bin

			dblResultI = dblResultMag(intI)
			dblVI2 = dblResultI - dblVI2minus2 * dblAlphaSq        ' remove contribution from 2 samples ago
			dblVI2minus2 = dblVI2minus1
			dblVI2minus1 = dblResultI

			dblVI = dblVI2 + dblCoeff * dblFilterPrev1 - dblAlphaSq * dblFilterPrev2
			dblFilterPrev2 = dblFilterPrev1
			dblFilterPrev1 = dblVI

			'Keep track of where max is pointing (and throw out our initial high mag)

			dblGoertzelTDMag(intI) = dblVI

			' The first 256 outputs are skipped while the filters settle. intBinToDecode records
			' the latest maximum that has been followed by a drop.
			If intI >= 256 And dblGoertzelTDMag(intI) > dblMagTemp Then
				dblMagTemp = dblGoertzelTDMag(intI)
				intFrameStartPtr = intI
			End If

			If dblGoertzelTDMag(intI) < dblMagTemp Then
				dblMag = dblMagTemp
				intBinToDecode = intFrameStartPtr
			End If

		Next

		' Reuses intFrameStartPtr as the smallest multiple of 128 (at least 128) that brings
		' intPtr + intBinToDecode back to 640 or less. Example: intPtr 0 and peak 900 give 384, so
		' intPtr advances by 516.
		intFrameStartPtr = 128
		Do While (intPtr + intBinToDecode - intFrameStartPtr > 640)
			intFrameStartPtr += 128
		Loop

		' False when no peak was recorded (intBinToDecode stays 0), or when the pull-back would
		' move the pointer behind the incoming intPtr.
		If intBinToDecode - intFrameStartPtr < 0 Then Return False
		intPtr += (intBinToDecode - intFrameStartPtr)

		Try
			' A failure leaves dblNCOCorrection unchanged and still returns True.
			dblNCOCorrection = 14.92 * ComputeAvgPhaseErrorPilot2(intPtr, dblI, dblQ)
		Catch ex As Exception
			Call Exception("[AcquireSymbolFraming] Err:" & ex.ToString)
		End Try

		Return True

	End Function

	''' <summary>
	''' Returns frame type 0 to 15. Otherwise -1 means detected but not correctable, -2 means no
	''' pilot found in time or an exception, and -3 means more samples are needed.
	''' </summary>
	Public Function AcquireFrameType4FSK(ByRef intPtr As Integer, ByRef dblI() As Double, _
			ByRef dblQ() As Double, ByVal intPilot As Integer) As Integer
		Dim dblFreqs(15) As Double
		Dim intNCOCorrection As Integer
		Dim dblPhase() As Double
		Dim dblCurMag() As Double
		Dim dblRefPhase As Double
		Dim dblphasediff As Double
		Dim intOrigPtr As Integer
		intOrigPtr = intPtr
		ReDim dblPhase(0)
		ReDim dblCurMag(0)
		Dim dblPhasestep As Double
		dblPhasestep = intPilot * Math.PI _
			/ 64

		Try

			If intPtr + 128 > dblI.Length Then Return -3

			SoftPSKDecode(dblI, dblQ, 128, intOrigPtr, intPilot, intPilot, dblPhase, dblCurMag)
			dblRefPhase = dblPhase(0)

			' Moves intOrigPtr by -1 to +1 samples for the next symbol.
			intNCOCorrection = TrackSymbolCorr1Car(intOrigPtr, dblI, dblQ, 128, intPilot)
			intOrigPtr += 128

			Do
				If intOrigPtr + 129 > dblI.Length Then Return -3       ' Need to get next symbol

				SoftPSKDecode(dblI, dblQ, 128, intOrigPtr, intPilot, intPilot, dblPhase, dblCurMag)
				dblphasediff = dblRefPhase - dblPhase(0) - intNCOCorrection * dblPhasestep
				dblRefPhase = dblPhase(0)

				' This algorithm assumes a steady NCOCorrection so that phase advance is fairly
				' constant from symbol to symbol.  If timing has slipped, then we can have
				' a phase jump which will hose this algorithm.  This means this algorithm should
				' only be used when carrier is standing by for a while for synch - that's probably ok
				' for now with the purely IP implementation.  When we integrate with a real modem,
				' we need a pilot on digital leader or an NCOCorrection at the pilot before sending the
				' digital frame.

				intNCOCorrection = TrackSymbolCorr1Car(intOrigPtr, dblI, dblQ, 128, intPilot)
				intOrigPtr += 128

				If dblphasediff < -Math.PI Then
					dblphasediff += 2 * Math.PI
				ElseIf dblphasediff > Math.PI Then
					dblphasediff -= 2 * Math.PI
				End If

				' rotation happens every 256 samples to correspond with one of four carriers
				If (dblphasediff < Math.PI / 2 And dblphasediff > -Math.PI / 2) Then

					' The frame type occupies 4 symbols of 256 samples.
					If intOrigPtr + 1024 > dblI.Length Then Return -3

					' Counts frame syncs only after pilot found so it is still possible
					' to get a good pilot on early syncs here
					stcTuningStats.intFrameSyncs += 1

					DemodPilot4FSKSymbols(intOrigPtr, dblI, dblQ, 4, dblFreqs)

					' DemodPilot4FSKSymbols has already advanced intOrigPtr by 1024, so intPtr
					' lands after the type symbols.
					intPtr = intOrigPtr

					Dim intFrameType As Integer             ' Frame type in 4 bits returned here

					' Demod Exhaustive Search Hamming code to get frame type

					intFrameType = SoftExHammDecode2(dblFreqs, dblDecodeDistance)

					' Distance ranges from 0 (perfect) to 4, since each of the 4 symbols
					' contributes at most 1.
					If dblDecodeDistance < 2.5 Then

						If WMCB.WMDebugLog Then _
							Call WriteDebug("[AcquireFrameType4FSK] Good frame type decode: " & intFrameType.ToString & " @ " & _
							intPtr.ToString & " distance= " & Format(dblDecodeDistance, "0.00"))

						' Only frame type 0 increments intGoodFrameTypes.
						If intFrameType = 0 Then stcTuningStats.intGoodFrameTypes += 1

						Return intFrameType

					Else
						stcTuningStats.intBadFrameTypes += 1
						Return -1        ' Detected, but could not correct

					End If


				ElseIf intOrigPtr > 128 * (intLeaderLength + WMCB.LeaderExtension + 20) Then
					' This would indicate we are not actually receiving a leader properly; 
					' more than LeaderLength symbols have passed without finding pilot tone
					Return -2

				End If
			Loop

		Catch ex As Exception
			Call Exception("[AcquireFrameType4FSK] Return -2, Err: " & ex.ToString)
			Return -2
		End Try

	End Function

	Public Function ComputeAvgPhaseErrorPilot2(ByRef intPtr As Integer, ByRef dblI() As Double, _
				ByRef dblQ() As Double) As Double

		' Use this code to determine phase skew in the NCO;
		' We sum the phase differences between successive symbols
		' and average this vs. the number of symbol pairs summed.

		' All we want is to get the NCO frequency right, and let the
		' sample tracking code do the first-order control of the
		' NCO phase in real time.

		Dim dblPhase() As Double
		Dim dblCurMag() As Double
		Dim dblSumErrors As Double
		Dim dblThisPas2() As Double
		Dim dblPh As Double
		Dim dblDiff As Double
		Dim intSymbToAvg As Integer
		Dim intLocalPtr As Integer
		Dim intAvgCount As Integer
		Dim intI As Integer
		Dim dblTurnAngle As Double

		' Whole 128-sample symbols left after intPtr. With none, 0 is returned.
		intSymbToAvg = CInt(Math.Floor((dblI.Length - intPtr) / 128))
		dblSumErrors = 0
		intLocalPtr = intPtr
		ReDim dblThisPas2(0)
		ReDim dblCurMag(0)
		ReDim dblPhase(0)

		dblTurnAngle = Math.PI

		If intSymbToAvg < 1 Then Return 0

		For intI = 0 To intSymbToAvg - 1
			If intI = 0 Then
				SoftPSKDecode(dblI, dblQ, 128, intLocalPtr, 12, 12, dblPhase, dblCurMag)
			Else
				Try
					SoftPSKDecode(dblI, dblQ, 128, intLocalPtr, 12, 12, dblThisPas2, dblCurMag)
				Catch ex As Exception
					Call Exception("[ComputeAvgPhaseErrorPilot2] Err: " & ex.ToString)
					Call Exception("[ComputeAvgPhaseErrorPilot2] intLocalPtr: " & intLocalPtr.ToString & _
					"SymbToAvg: " & intSymbToAvg.ToString & " Ilength: " & dblI.Length.ToString)
				End Try

				dblDiff = dblPhase(0) - dblThisPas2(0)
				dblPhase(0) = dblThisPas2(0)

				If dblDiff > Math.PI Then
					dblDiff -= 2 * Math.PI
				ElseIf dblDiff < -Math.PI Then
					dblDiff += 2 * Math.PI
				End If

				' Keep axis centered on 0 for average by eliminating errors
				dblPh = dblDiff - Math.Round(dblDiff / dblTurnAngle) * dblTurnAngle

				' Eliminate large errors while getting started
				If Math.Abs(dblPh) < 0.25 * dblTurnAngle Then
					dblSumErrors = dblSumErrors + dblPh
					intAvgCount += 1
				End If

			End If
			intLocalPtr += 128
		Next

		If intAvgCount > 0 Then
			ComputeAvgPhaseErrorPilot2 = dblSumErrors / intAvgCount
			If Math.Abs(ComputeAvgPhaseErrorPilot2) > 0.25 * dblTurnAngle Then
				ComputeAvgPhaseErrorPilot2 = 0
			End If
		Else
			ComputeAvgPhaseErrorPilot2 = 0
		End If

	End Function

	Private Sub BusyDetect(ByRef dblRF() As Double, ByRef dblIF() As Double)
		' Measures energy in entire band to detect busy conditions
		' Designed to be called with every demod of the leader tone search.
		' Normally when a squelch value is given, the ratio of S+N/N is measured or an equivalent
		' that involves discreetely tuning on a carrier.  That method is bandwidth limited
		' because it relies on the rapid response of a carrier measurement and cannot average
		' for any significant time (unless a strong signal is present).  Therefore I created a new
		' measure which makes an ongoing measure of the RF energy across the entire band (sort
		' of like a heterodyne RF detector but missing some frequencies near each end.) 
		' Then an attack/decay calculation is applied to keep a smoothly moving average.  We
		' slow down the averaging when we detect the energy has peaked in order to catch
		' signals that may be between steps on our grid.  If we measure total energy for a 
		' given BER this algorithm will tell us the number of dB the signal is above that BER/TER

		Static dblMeanPeak As Double = 0
		Static dblMeanMean As Double = 0
		Static dblMagPeak As Double = 0
		Static intTcount As Integer = 0

		Dim dblMeanTotal As Double
		Dim dblMagTemp As Double
		Dim intPtr As Integer
		Dim intCenterBin As Integer
		Dim intBinLow As Integer
		Dim intBinHigh As Integer
		Dim dblAttack As Double = 0.05          ' Smaller side of the average
		Dim dblThisPeak As Double 


		Dim udtStatus As Status

		udtStatus.ControlName = "lblBusy"

		' Busy is measured only while Disconnected. Otherwise a neutral status is posted and
		' intBusy is set to -1.
		If enmWINMORState <> ConnectionState.Disconnected Then
			udtStatus.BackColor = System.Drawing.SystemColors.Control
			queTNCStatus.Enqueue(udtStatus)
			intBusy = -1    ' No detect, but not disconnected
			Exit Sub
		End If

		' Bins of a 1024-point transform centred on bin 128. 500 gives 47 bins (about 551 Hz) and
		' 1600 gives 141 bins. Any other bandwidth leaves both at 0, and the exit below is taken.
		Select Case WMCB.Bandwidth
			Case 500
				intBinLow = 105         ' Compute energy between these two bins
				intBinHigh = 151
			Case 1600
				intBinLow = 58         ' Compute energy between these two bins
				intBinHigh = 198
		End Select

		' This portion assumes no prior knowledge of carrier freq
		' Use this for pre-tuning to determine band busy status

		For intPtr = intBinLow To intBinHigh

			dblMagTemp = (dblRF(intPtr) ^ 2 + dblIF(intPtr) ^ 2)
			If dblMagTemp > dblThisPeak Then
				dblThisPeak = dblMagTemp
				intCenterBin = intPtr
			End If
			dblMeanTotal += Math.Sqrt(dblMagTemp)

		Next

		' Also taken when every bin is zero, since only a magnitude above 0 sets intCenterBin.
		If intCenterBin = 0 Then Exit Sub       ' We get repeated 0's wierdly when tuner fails

		dblThisPeak = Math.Sqrt(dblThisPeak)
		' Peak is the sum of the 5 bin magnitudes around the strongest bin.
		dblThisPeak += Math.Sqrt(dblRF(intCenterBin - 2) ^ 2 + dblIF(intCenterBin - 2) ^ 2)
		dblThisPeak += Math.Sqrt(dblRF(intCenterBin - 1) ^ 2 + dblIF(intCenterBin - 1) ^ 2)
		dblThisPeak += Math.Sqrt(dblRF(intCenterBin + 1) ^ 2 + dblIF(intCenterBin + 1) ^ 2)
		dblThisPeak += Math.Sqrt(dblRF(intCenterBin + 2) ^ 2 + dblIF(intCenterBin + 2) ^ 2)

		' Per-bin mean of the remaining bins, floored at 1000 so quiet input neither inflates the
		' ratio nor divides by zero.
		dblMeanTotal = Math.Max(1000, (dblMeanTotal - dblThisPeak) / (intBinHigh - intBinLow - 5))

		' The first call seeds both averages with its mean, so their ratio starts at 1.
		If dblMeanMean = 0 Then dblMeanMean = dblMeanTotal : dblMagPeak = dblMeanTotal

		' Exponential average with weight 0.05; it tracks the peak-to-mean ratio.
		dblMeanPeak = (1 - dblAttack) * dblMeanPeak + dblAttack * dblThisPeak / dblMeanTotal
		dblMeanMean = 0.95 * dblMeanMean + 0.05 * dblMeanTotal
		dblMagPeak = 0.5 * (dblMeanTotal + dblMagPeak)      ' Moving average across tquiet  creates or breaks busy

		' Two consecutive qualifying calls are needed, and none count within 300 ms of PTT
		' release. intTcount resets only on clear, so busy then repeats on every qualifying call.
		If dblMeanPeak > 6 + WMCB.Squelch And DateAndTime.Now.Subtract(dttPTTRelease).TotalMilliseconds > 300 Then
			intTcount += 1
			If intTcount > 1 Then
				intBusy = 1
				dttLastBusy = DateAndTime.Now
			End If
		ElseIf (dblMagPeak / dblMeanMean > (1 + WMCB.Squelch / 5) Or dblMagPeak / dblMeanMean < 1 / (1 + WMCB.Squelch / 5)) And _
				DateAndTime.Now.Subtract(dttPTTRelease).TotalMilliseconds > 300 Then
			intTcount += 1
			If intTcount > 1 Then
				intBusy = 2
				dttLastBusy = DateAndTime.Now
			End If
		ElseIf DateAndTime.Now.Subtract(dttLastBusy).TotalMilliseconds > intTquiet Then
			intBusy = 0
			dttLastClear = DateAndTime.Now
			intTcount = 0
		End If

	End Sub

	Private Function GoertzelToneDecoder(ByRef dblI() As Double, ByRef dblQ() As Double, ByVal intPtr As Integer, _
	ByVal N As Integer, ByVal m As Double) As Double

		' Goertzel implentation which handles complex input waveforms.
		' Files out both I and Q for the input and Mag for output.
		' Does not return the normal Goertzel result which has phase info buried (deal with that later)
		' This is just used for energy detection.

		Dim dblCoeff As Double
		Dim dblViI As Double
		Dim dblViIminus1, dblViIminus2 As Double
		Dim dblViQ As Double
		Dim dblViQminus1, dblViQminus2 As Double
		Dim i As Integer
		Dim dblMagI As Double
		Dim dblMagQ As Double

		dblCoeff = 2 * Math.Cos(Math.PI * 2 * m / N)

		If dblI.Length < intPtr + N - 1 Then Return -1

		For i = 0 To N - 1
			' Goertzel is recursive, so result is stored for next iteration
			dblViI = dblI(intPtr + i) + dblCoeff * dblViIminus1 - dblViIminus2
			dblViQ = dblQ(intPtr + i) + dblCoeff * dblViQminus1 - dblViQminus2

			dblViIminus2 = dblViIminus1   ' shift new result into old data
			dblViQminus2 = dblViQminus1
			dblViIminus1 = dblViI         ' shift new result into old data
			dblViQminus1 = dblViQ
		Next

		dblMagI = dblViIminus1 ^ 2 + dblViIminus2 ^ 2 - dblViIminus1 * dblViIminus2 * dblCoeff
		dblMagQ = dblViQminus1 ^ 2 + dblViQminus2 ^ 2 - dblViQminus1 * dblViQminus2 * dblCoeff

		Return Math.Sqrt(dblMagI + dblMagQ)

	End Function

	Private Function SoftExHammDecode2(ByVal dblFreq() As Double, Optional ByRef Distance As Double = 0) As Integer
		Dim intI As Integer
		Dim bytCode As Byte
		Dim dblDistance As Double
		Dim dblMinDistance As Double = 10 ^ 10      ' Some big number
		Dim dblCarrierEnergy As Double
		Dim intFinalDistance As Integer = 0
		Dim dblEnergy(3) As Double
		Dim intFreqNum As Integer

		' First, calculate normalization factor for all carriers

		For intFreqNum = 0 To 3
			For intI = 0 To 3
				dblEnergy(intFreqNum) += dblFreq(intI + 4 * intFreqNum) ^ 2
			Next
		Next

		' Step thru each code word, calculating distance.
		For intI = 0 To 15

			bytCode = ExHammEncode(intI)
			dblDistance = 0

			For intFreqNum = 0 To 3
				Dim intX As Integer
				Dim bytBits As Byte
				Dim intCarrier As Integer


				' For each successive carrier:
				' Get the excluded carrier From the code (for that symbol only)
				intX = CInt(Math.Pow(4, (3 - intFreqNum)))         ' 64, 16, 4, 1
				bytBits = CByte(3 * intX)             ' Bits to test to get carrier #s
				intCarrier = (bytBits And bytCode) \ intX      ' Two bits giving which ex carrier we have

				'Now get energy in non-selected carriers

				dblCarrierEnergy = 0
				For intFreqNum2 As Integer = 0 To 3
					If intFreqNum2 <> intCarrier Then dblCarrierEnergy += (dblFreq(intFreqNum2 + 4 * intFreqNum) ^ 2)
				Next

				' Square root of the fraction of this symbol's energy that lies outside the
				' selected tone.
				dblDistance += Math.Sqrt(dblCarrierEnergy / dblEnergy(intFreqNum))
			Next

			' A strict less-than keeps the lowest code on ties.
			If dblDistance < dblMinDistance Then
				dblMinDistance = dblDistance
				intFinalDistance = intI
			End If
		Next

		Distance = dblMinDistance

		Return intFinalDistance

	End Function

	Public Sub GoertzelRealImag(ByRef dblRealIn() As Double, ByVal intPtr As Integer, ByVal N As Integer, ByVal m As Double, ByRef dblReal As Double, ByRef dblImag As Double)

		' Goertzel in time-domain for single bin
		' Returns real and imaginary components of the Nth order DFT result
		' Assumes Real Data
		' m is the Nth order bin to decode  (input can be fractional for interp)
		' Leverages the IP implementation to avoid symbol clocks and use fractional bin #s
		' v(n) = x(n) + 2cos(2PIm/N)v(n-1) - v(n-2)

		Dim dblCoeff As Double
		Dim v As Double
		Dim vminus1, vminus2 As Double
		Dim i As Integer

		' Invalid arguments give 0 for both outputs instead of throwing.
		If intPtr < 0 Or intPtr >= dblRealIn.Length Or dblRealIn.Length < N Then
			dblReal = 0
			dblImag = 0
			Exit Sub
		End If

		dblCoeff = 2 * Math.Cos(Math.PI * 2 * m / N)

		' One extra pass with zero input (i = N) so the real and imaginary parts come out aligned
		' to the bin.
		For i = 0 To N

			If i = N Then
				v = vminus1 * dblCoeff - vminus2
			Else
				' Goertzel is recursive, so result is stored for next iteration
				v = dblRealIn(intPtr) + vminus1 * dblCoeff - vminus2
			End If

			vminus2 = vminus1   ' shift new result into old data
			vminus1 = v         ' shift new result into old data

			intPtr += 1         ' Next input sample
			If intPtr >= dblRealIn.Length Then intPtr -= dblRealIn.Length
		Next

		dblReal = v - Math.Cos(Math.PI * 2 * m / N) * vminus2
		dblImag = -Math.Sin(Math.PI * 2 * m / N) * vminus2

	End Sub

	Public Sub FSRcvFilterNCar(ByVal intPtr As Integer, ByRef dblSamples() As Double, ByRef dblFilSamples(,) As Double, ByVal intNumCar As Integer)

		' dblSamples: real samples to process
		' dblFilSamples: Output 2D array of filtered samples
		' intNumCar: Number of carriers to process

		ReDim dblFilSamples(dblSamples.Length - intPtr - 1, intNumCar - 1)

		Dim dblAlpha As Double = 0.9999      ' Decay factor setup for cascaded filter
		Dim dblPrevResI As Double
		Dim dblPrevResI2 As Double
		Dim dblCoeff() As Double
		Dim intNumOfSamples As Integer = 128
		Dim dblVI As Double
		Dim dblVIminus1, dblVIminus2 As Double
		Dim intI As Integer
		Dim intSample As Integer
		Dim dblResult1(), dblVIminus01(), dblVIminus11() As Double     ' Carrier pairs filters
		Dim stage As Integer
		Dim dblIOld As Double
		Dim intDebug As Integer

		' First, subtract out low-freq signals to compute amp of DC+. signal.
		' Assume sinewaves will cancel from period to period,
		' going through a sum of zero and allowing highpass filter.

		' We want tone amp to decay with 0.56 dB/symbol so it is reduced to .707 of original
		' val in one symbol.

		' S/N with a simple 1-symbol averaging over about 1.9 Hz should be from -12 dB to -30dB
		' commensurate with the BW reduction

		dblPrevResI = Math.Pow(dblAlpha, intNumOfSamples)
		dblPrevResI2 = dblAlpha ^ 2

		ReDim dblCoeff(20)

		For intI = 4 To 20
			dblCoeff(intI) = 2 * dblAlpha * Math.Cos(Math.PI * 2 * intI / intNumOfSamples)
		Next

		ReDim dblResult1(40)
		ReDim dblVIminus01(40)
		ReDim dblVIminus11(40)

		Try

			' Outputs lag 64 samples. The extra 64 passes feed zeros so the filters empty into the
			' last rows.
			For intSample = 0 To dblSamples.Length - intPtr - 1 + intNumOfSamples \ 2   ' Need to adjust loop count for filter phase 

				intDebug = 1

				If intSample < intNumOfSamples Then    ' Cannot subtract off earlier (nonreal) samp.

					' less than n samples in arrays yet, so no subtraction for the zero term
					' This is deemed acceptable because data interval is not yet used (and not on
					' subsquent intervals unless in sync and found long before.

					intDebug = 2

					dblVI = dblSamples(intSample + intPtr)

				ElseIf intSample < dblSamples.Length - intPtr Then

					intDebug = 3

					' more than n samples available in array: subtract earlier sample
					dblVI = dblSamples(intSample + intPtr) - dblPrevResI * dblSamples(intSample + intPtr - intNumOfSamples)

				Else
					intDebug = 4

					'This keeps us pumping energy into the filters after data stops so they spit out their
					' Remaining energy in the data interval portion of the frame.
					dblVI = 0 - dblPrevResI * dblSamples(intSample + intPtr - intNumOfSamples)

				End If

				dblIOld = dblVI - dblVIminus2 * dblPrevResI2        ' remove contribution from 2 samples ago
				dblVIminus2 = dblVIminus1                           ' store contribution off by one sample for next time
				dblVIminus1 = dblVI

				'Strategy for carrier filters:  Filter each DC and .5S carrier together, 2nd filter
				' carrier pairs (bands) together, 3rd filter bands together if needed.  This gives
				' DC, 2, 4, 8, and 16 band filters.  For 13 carriers, we can have an ideal situation.
				' Q ^ 2 + I ^ 2 give bin magnitude for each band filter, and 1 double carrier separates
				' the carriers in each band.  This allows every carrier except DC and .5S to have an individual
				' exponentially filtered magnitude.

				Select Case intNumCar

					Case 2

						intDebug = 20
						For stage = 10 To 14             ' outputs doubler outputs on odd calls
							' Stage 1 is really just band passes (d that signifies doubler)
							dblResult1(stage) = dblIOld + dblCoeff(stage) * dblVIminus01(stage) - dblVIminus11(stage) * dblAlpha ^ 2
							dblVIminus11(stage) = dblVIminus01(stage)
							dblVIminus01(stage) = dblResult1(stage)

							intDebug = 21
							' Compute double output for even calls
							If intSample >= intNumOfSamples \ 2 AndAlso stage Mod 2 = 1 Then
								dblFilSamples(intSample - intNumOfSamples \ 2, (stage - 11) \ 2) = -dblResult1(stage)
								dblFilSamples(intSample - intNumOfSamples \ 2, (stage - 11) \ 2) += 0.389 * _
								dblResult1(stage - 1)
								dblFilSamples(intSample - intNumOfSamples \ 2, (stage - 11) \ 2) += 0.389 * _
								dblResult1(stage + 1)
								intDebug = 23
							End If

						Next

					Case 8

						intDebug = 80
						For stage = 4 To 20                 ' outputs doubler outputs on odd calls
							' Stage 1 is really just band passes (d that signifies doubler)
							dblResult1(stage) = dblIOld + dblCoeff(stage) * dblVIminus01(stage) - dblVIminus11(stage) * dblAlpha ^ 2
							dblVIminus11(stage) = dblVIminus01(stage)
							dblVIminus01(stage) = dblResult1(stage)

							intDebug = 81
							' Compute double output for even calls
							If intSample >= intNumOfSamples \ 2 AndAlso stage Mod 2 = 1 Then
								intDebug = 82
								dblFilSamples(intSample - intNumOfSamples \ 2, (stage - 5) \ 2) = -dblResult1(stage)
								dblFilSamples(intSample - intNumOfSamples \ 2, (stage - 5) \ 2) += 0.389 * _
								dblResult1(stage - 1)
								dblFilSamples(intSample - intNumOfSamples \ 2, (stage - 5) \ 2) += 0.389 * _
								dblResult1(stage + 1)
								intDebug = 83

							End If

						Next

				End Select

			Next

		Catch ex As Exception
			' On error the output keeps whatever rows were filled. intDebug marks the step
			' reached.
			Call Exception("[FSRcvFilterNCar] intPtr=" & intPtr.ToString & " Samples.Len=" & dblSamples.Length.ToString & _
			" FilSamples.Len=" & dblFilSamples.Length.ToString & " Trace=" & intDebug.ToString & " Err: " & ex.ToString)
		End Try

	End Sub


End Class
