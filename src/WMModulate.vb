''' <summary>
''' Turns the encoders' symbols into wave files (12000 samples/s, 16 bit mono) in the form
''' WMDemodulate reads: leader, sync symbol, frame type, then the data symbols. Carrier c sends
''' the c-th equal share of the symbol array.
''' </summary>
Public Class WMModulate

    Private Const dblCENTER As Double = 1500        ' leader centre, Hz (256-point bin 24 after the NCO)
    Private objWave As New WMWaveTools

    Public Function ModNCar4FSK(ByVal Filename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer) As Boolean
        Return ModFSK(Filename, bytSymbols, intFrameType, intNumCar, False)
    End Function

    ' The Viterbi-coded 4FSK: code bit pair v goes out on Gray tone v Xor (v >> 1)
    Public Function ModNCarV4FSK(ByVal Filename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer) As Boolean
        Return ModFSK(Filename, bytSymbols, intFrameType, intNumCar, True)
    End Function

    Public Function ModNCar4PSKTCMIFFT(ByVal Filename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer) As Boolean
        Return ModPSK(Filename, bytSymbols, intFrameType, intNumCar, 4, 0)
    End Function

    Public Function ModNCar8PSKTCMIFFT(ByVal Filename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer) As Boolean
        Return ModPSK(Filename, bytSymbols, intFrameType, intNumCar, 8, 0)
    End Function

    Public Function ModNCar16PSKTCMIFFT(ByVal Filename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer) As Boolean
        Return ModPSK(Filename, bytSymbols, intFrameType, intNumCar, 16, 0)
    End Function

    Public Function ModNCar8QAMTCMIFFT(ByVal Filename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer) As Boolean
        Return ModPSK(Filename, bytSymbols, intFrameType, intNumCar, 4, 4)
    End Function

    Public Function ModNCar16QAMTCMIFFT(ByVal Filename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer) As Boolean
        Return ModPSK(Filename, bytSymbols, intFrameType, intNumCar, 8, 8)
    End Function

    Public Function ModNCar32QAMTCMIFFT(ByVal Filename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer) As Boolean
        Return ModPSK(Filename, bytSymbols, intFrameType, intNumCar, 16, 16)
    End Function

    ' 4FSK, 256 samples (46.875 baud) a symbol: tone t of carrier c at 256-point bin
    ' 24 - 4 * (intNumCar \ 2) + 4c + t, one bin higher from the upper half on (bin 24 unused)
    Private Function ModFSK(ByVal strFilename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer, ByVal blnGray As Boolean) As Boolean
        Dim intSymPerCar As Integer = bytSymbols.Length \ intNumCar
        Dim intStart As Integer
        Dim dblWave() As Double = StartFrame(intFrameType, 256 * intSymPerCar, intStart)
        For intCar As Integer = 0 To intNumCar - 1
            For intSym As Integer = 0 To intSymPerCar - 1
                Dim intTone As Integer = bytSymbols(intCar * intSymPerCar + intSym) And 3
                If blnGray Then intTone = intTone Xor (intTone >> 1)
                Dim dblStep As Double = 2 * Math.PI * (dblCENTER + 46.875 * (4 * (intCar - intNumCar \ 2) + intTone + If(2 * intCar >= intNumCar, 1, 0))) / 12000
                For intN As Integer = intStart + 256 * intSym To intStart + 256 * intSym + 255
                    dblWave(intN) += Math.Cos(dblStep * intN) / intNumCar
                Next
            Next
        Next
        Return WriteFrame(strFilename, dblWave)
    End Function

    ' PSK and QAM, 128 samples (93.75 baud) a symbol on 128-point bins 13 - intNumCar + 2c. A
    ' reference symbol at the outer amplitude comes first; each symbol then turns the carrier
    ' phase by k * 2 pi / intPhases, where k is the Gray value of the two low bits plus 4 times
    ' the next bits. With intRingBit set the symbol is at the outer amplitude, otherwise at
    ' dblQAMRatio of it.
    Private Function ModPSK(ByVal strFilename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer, ByVal intPhases As Integer, ByVal intRingBit As Integer) As Boolean
        Dim intSymPerCar As Integer = bytSymbols.Length \ intNumCar
        Dim intStart As Integer
        Dim dblWave() As Double = StartFrame(intFrameType, 128 * (intSymPerCar + 1), intStart)
        For intCar As Integer = 0 To intNumCar - 1
            Dim dblStep As Double = 2 * Math.PI * (dblCENTER + 93.75 * (1 - intNumCar + 2 * intCar)) / 12000
            Dim dblPhase As Double = 0
            Dim dblAmp As Double = 1
            For intSym As Integer = -1 To intSymPerCar - 1
                If intSym >= 0 Then
                    Dim intValue As Integer = bytSymbols(intCar * intSymPerCar + intSym)
                    Dim intLow As Integer = intValue And 3
                    dblPhase += 2 * Math.PI * (4 * ((intValue \ 4) And (intPhases \ 4 - 1)) + (intLow Xor (intLow >> 1))) / intPhases
                    dblAmp = If(intRingBit = 0 OrElse (intValue And intRingBit) <> 0, 1, dblQAMRatio)
                End If
                For intN As Integer = intStart + 128 * (intSym + 1) To intStart + 128 * (intSym + 1) + 127
                    dblWave(intN) += dblAmp * Math.Cos(dblStep * intN + dblPhase) / intNumCar
                Next
            Next
        Next
        Return WriteFrame(strFilename, dblWave)
    End Function

    ' Returns the frame's samples with the leader, sync symbol and frame type in place and room for
    ' intDataSamples more, which start at intDataStart. The leader is a carrier at dblCENTER whose
    ' phase reverses every 128 samples under a half-sine envelope (two tones 93.75 Hz apart); the
    ' sync symbol repeats the last leader symbol without the reversal. The frame type follows as
    ' four 256-sample tones, tone t at dblCENTER + (t - 1) * 46.875 Hz, from ExHammEncode's bit
    ' pairs, high pair first.
    Private Function StartFrame(ByVal intFrameType As Integer, ByVal intDataSamples As Integer, ByRef intDataStart As Integer) As Double()
        Dim intLeader As Integer = 128 * (intLeaderLength + WMCB.LeaderExtension)
        intDataStart = intLeader + 128 + 1024
        Dim dblWave(intDataStart + intDataSamples - 1) As Double
        Dim dblStep As Double = 2 * Math.PI * dblCENTER / 12000
        For intN As Integer = 0 To intLeader + 127
            dblWave(intN) = Math.Sin(Math.PI * If(intN < intLeader, intN, intN - 128) / 128) * Math.Cos(dblStep * intN)
        Next
        Dim intCode As Integer = ExHammEncode(intFrameType)
        For intN As Integer = intLeader + 128 To intDataStart - 1
            Dim intTone As Integer = (intCode >> (6 - 2 * ((intN - intLeader - 128) \ 256))) And 3
            dblWave(intN) = Math.Cos(2 * Math.PI * (dblCENTER + 46.875 * (intTone - 1)) * intN / 12000)
        Next
        Return dblWave
    End Function

    ' Scales the samples (peak 1) by WMCB.DriveLevel and writes the wave file
    Private Function WriteFrame(ByVal strFilename As String, ByVal dblWave() As Double) As Boolean
        Dim intSamples(dblWave.Length - 1) As Short
        For intN As Integer = 0 To dblWave.Length - 1
            intSamples(intN) = CShort(Math.Round(dblWave(intN) * 327.67 * WMCB.DriveLevel))
        Next
        Return objWave.WriteWave(strFilename, intSamples)
    End Function

End Class
