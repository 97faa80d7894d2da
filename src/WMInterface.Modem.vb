' Placeholders for the modem members of WMInterface that later issues write.
Partial Public Class WMInterface
    Private objEncode As WMEncode
    Private WithEvents objDecode As WMDecode
    Public Sub UpdateFrequencyConstellation(ByRef dblFreq() As Double, ByRef intScore As Integer)
        Throw New NotImplementedException
    End Sub
    Public Sub UpdatePhaseConstellation(ByRef dblPhases() As Double, ByRef dblMag() As Double, ByVal intOrder As Integer, ByRef intScore As Integer, ByVal blnPSK As Boolean)
        Throw New NotImplementedException
    End Sub
    Public Function Break() As Boolean
        Throw New NotImplementedException
    End Function
    Public Function Over() As Boolean
        Throw New NotImplementedException
    End Function
    Public Function GetDataMode() As String
        Throw New NotImplementedException
    End Function
    Private objWaveTools As New WMWaveTools
    Friend Sub ProcessNewSamples(ByVal bytSamples() As Byte)
    End Sub
    Private strLastRcvdCall As String
    Private intLastRcvdSessionID As Integer
    Private Sub ProcessRcvdFrame(ByVal intFrameType As Integer, ByVal intResult As Integer)
        ARQRcvdFrame(intFrameType, intResult)
    End Sub
End Class
Public Class WMModulate
    Public Function ModNCar4FSK(ByVal Filename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer) As Boolean
        Throw New NotImplementedException
    End Function
    Public Function ModNCarV4FSK(ByVal Filename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer) As Boolean
        Throw New NotImplementedException
    End Function
    Public Function ModNCar4PSKTCMIFFT(ByVal Filename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer) As Boolean
        Throw New NotImplementedException
    End Function
    Public Function ModNCar8PSKTCMIFFT(ByVal Filename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer) As Boolean
        Throw New NotImplementedException
    End Function
    Public Function ModNCar16PSKTCMIFFT(ByVal Filename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer) As Boolean
        Throw New NotImplementedException
    End Function
    Public Function ModNCar8QAMTCMIFFT(ByVal Filename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer) As Boolean
        Throw New NotImplementedException
    End Function
    Public Function ModNCar16QAMTCMIFFT(ByVal Filename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer) As Boolean
        Throw New NotImplementedException
    End Function
    Public Function ModNCar32QAMTCMIFFT(ByVal Filename As String, ByVal bytSymbols() As Byte, ByVal intFrameType As Integer, ByVal intNumCar As Integer) As Boolean
        Throw New NotImplementedException
    End Function
End Class
Public Class WMWaveTools
    Public Function ReadWave(ByVal strFile As String) As Byte()
        Throw New NotImplementedException
    End Function
End Class
