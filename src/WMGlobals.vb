''' <summary>
''' Globals shared by the TNC's parts: the control block read from the ini file, the link state,
''' the status queue the window applies, and the small coding helpers the encoders and decoders use.
''' </summary>
Public Module WMGlobals

    ' The control block: settings from the ini file and the host's commands
    Public Structure ControlBlock
        Public TCPControlPort As Integer
        Public TCPAddress As String
        Public MyCallsign As String
        Public MyGridsquare As String
        Public Registration As String
        Public Suffix As String
        Public CaptureDevice As String
        Public PlaybackDevice As String
        Public StartMinimized As Boolean
        Public WMDebugLog As Boolean
        Public CommandTrace As Boolean
        Public AutoBREAK As Boolean
        Public BusyLock As Boolean
        Public CWId As Boolean
        Public FECRcv As Boolean
        Public Listen As Boolean
        Public Robust As Boolean
        Public VOX As Boolean
        Public Bandwidth As Integer         ' 0, 500 or 1600 Hz
        Public DriveLevel As Integer        ' 0 to 100
        Public LeaderExtension As Integer   ' 0 to 24 extra 128 sample symbols
        Public MaxReqCon As Integer         ' 3 to 15 connect request tries
        Public ResponseDelay As Integer     ' 300 to 2000 ms
        Public Squelch As Integer           ' 1 to 10
    End Structure
    Public WMCB As ControlBlock

    Public Enum ConnectionState
        Offline
        Disconnected
        Connecting
        ConnectPending
        ISS
        IRS
        Disconnecting
        FEC500
        FEC1600
    End Enum
    Public enmWINMORState As ConnectionState = ConnectionState.Offline

    ' A change for one control of the window, applied by its timer
    Public Structure Status
        Public ControlName As String
        Public Text As String
        Public BackColor As System.Drawing.Color
        Public Value As Integer
    End Structure
    Public queTNCStatus As New Queue(Of Status)

    Public Structure ConnectedCall
        Public strCallsign As String            ' the remote station
        Public strTargetCallsign As String      ' the call the remote station asked for
        Public intSessionID As Integer
        Public intSessionBW As Integer
        Public intLastPSNPassed As Integer
        Public intIBBytesQueued As Integer
        Public intBytesSequenced As Integer
        Public intBytesConfirmed As Integer
        Public intOBBytesToConfirm As Integer
        Public intTotalSymbols As Integer
        Public intTotalTrackOffset As Integer
    End Structure
    Public stcConnectedCall As ConnectedCall

    Public Structure SessionStats
        Public intDecodeAttempts As Integer
        Public intWeakRSDecodes As Integer
        Public intStrongRSDecodes As Integer
        Public intSymbolsCorrectedByQAM As Integer
    End Structure
    Public stcSessionStats As SessionStats

    Public Structure TuningStats
        Public intGoodFrameDecode As Integer
        Public intFrameSyncs As Integer
        Public intGoodFrameTypes As Integer
        Public intBadFrameTypes As Integer
    End Structure
    Public stcTuningStats As TuningStats

    Public AuxCalls(9) As String
    Public AuxBW(9) As Integer

    Public objINIFile As INIFile
    Public objWMPort As WMPort
    Public objModulate As WMModulate
    Public objDemodulate As WMDemodulate
    Public dlgReg As frmRegistration
    Public blnForceClose As Boolean
    Public blnVisible As Boolean = True
    Public strProductVersion As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

    ' Demodulator and decoder state
    Public intCaptureRange As Integer = 200         ' Hz either side of 1500 Hz searched for the leader
    Public intLeaderLength As Integer = 20          ' 128 sample symbols of leader
    Public dblNCOFreq As Double = 375               ' leader centre less 1125 Hz
    Public intLastGoodDecodeBinNumber As Integer
    Public dttLastGoodDecode As Date
    Public dblRefMag() As Double
    Public dblQAMRatio As Double = 0.5              ' QAM inner ring over outer ring amplitude
    Public blnQAMDetect As Boolean
    Public dblDecodeDistance As Double
    Public intAvg4FSKScore, intAvg4PSKScore, intAvg8PSKScore, intAvg16PSKScore As Integer
    Public intBusy As Integer
    Public intTquiet As Integer = 1000              ' ms of quiet before busy clears
    Public dttLastBusy, dttLastClear, dttPTTRelease As Date

    ' Sets the state and tells the host
    Public Sub NewState(ByVal enmNewState As ConnectionState)
        enmWINMORState = enmNewState
        If Not IsNothing(objWMPort) Then objWMPort.SendCommand("NEWSTATE " & enmNewState.ToString)
    End Sub

    ' Appends a CRC-16 (CCITT, x^16 + x^12 + x^5 + 1) over all bytes, high byte first
    Public Sub GenCRC16(ByRef Data() As Byte)
        Dim intCRC As Integer = &HFFFF
        For Each bytData As Byte In Data
            intCRC = intCRC Xor (CInt(bytData) << 8)
            For intBit As Integer = 0 To 7
                If (intCRC And &H8000) <> 0 Then intCRC = ((intCRC << 1) Xor &H1021) And &HFFFF Else intCRC = (intCRC << 1) And &HFFFF
            Next
        Next
        ReDim Preserve Data(Data.Length + 1)
        Data(Data.Length - 2) = CByte(intCRC >> 8)
        Data(Data.Length - 1) = CByte(intCRC And &HFF)
    End Sub

    ' Appends a CRC-8 (x^8 + x^2 + x + 1) over all bytes
    Public Sub GenCRC8(ByRef Data() As Byte)
        Dim intCRC As Integer = 0
        For Each bytData As Byte In Data
            intCRC = intCRC Xor bytData
            For intBit As Integer = 0 To 7
                If (intCRC And &H80) <> 0 Then intCRC = ((intCRC << 1) Xor &H7) And &HFF Else intCRC = (intCRC << 1) And &HFF
            Next
        Next
        ReDim Preserve Data(Data.Length)
        Data(Data.Length - 1) = CByte(intCRC)
    End Sub

    ' Each byte becomes two nibbles, high nibble first
    Public Function GetChar4(ByVal bytData() As Byte) As Byte()
        Dim bytNibbles(2 * bytData.Length - 1) As Byte
        For intIndex As Integer = 0 To bytData.Length - 1
            bytNibbles(2 * intIndex) = CByte(bytData(intIndex) >> 4)
            bytNibbles(2 * intIndex + 1) = CByte(bytData(intIndex) And &HF)
        Next
        Return bytNibbles
    End Function

    ' Two nibbles, high first, become one byte
    Public Function GetByte8(ByVal bytNibbles() As Byte) As Byte()
        Dim bytData(bytNibbles.Length \ 2 - 1) As Byte
        For intIndex As Integer = 0 To bytData.Length - 1
            bytData(intIndex) = CByte(((bytNibbles(2 * intIndex) And &HF) << 4) Or (bytNibbles(2 * intIndex + 1) And &HF))
        Next
        Return bytData
    End Function

    ' One byte per character
    Public Function GetBytes(ByVal strText As String) As Byte()
        Dim bytData(strText.Length - 1) As Byte
        For intIndex As Integer = 0 To strText.Length - 1
            bytData(intIndex) = CByte(AscW(strText(intIndex)) And &HFF)
        Next
        Return bytData
    End Function

    Public Function GetString(ByVal bytData() As Byte) As String
        Dim sbdText As New System.Text.StringBuilder(bytData.Length)
        For Each bytChar As Byte In bytData
            sbdText.Append(ChrW(bytChar))
        Next
        Return sbdText.ToString
    End Function

    ' 8 characters (ASCII 32 to 95) packed as 6 bit codes (ASCII - 32), MSB first, into 6 bytes
    Public Function ASCIIto6Bit(ByVal bytASCII() As Byte) As Byte()
        Dim bytPacked(5) As Byte
        For intChar As Integer = 0 To 7
            Dim intCode As Integer = (bytASCII(intChar) - 32) And &H3F
            For intBit As Integer = 0 To 5
                If (intCode And (32 >> intBit)) <> 0 Then
                    Dim intPos As Integer = 6 * intChar + intBit
                    bytPacked(intPos \ 8) = CByte(bytPacked(intPos \ 8) Or (128 >> (intPos Mod 8)))
                End If
            Next
        Next
        Return bytPacked
    End Function

    ' The inverse of ASCIIto6Bit: 6 packed bytes give 8 ASCII bytes
    Public Function Bit6ToASCII(ByVal bytPacked() As Byte) As Byte()
        Dim bytASCII(7) As Byte
        For intChar As Integer = 0 To 7
            Dim intCode As Integer = 0
            For intBit As Integer = 0 To 5
                Dim intPos As Integer = 6 * intChar + intBit
                intCode = (intCode << 1) Or If((bytPacked(intPos \ 8) And (128 >> (intPos Mod 8))) <> 0, 1, 0)
            Next
            bytASCII(intChar) = CByte(intCode + 32)
        Next
        Return bytASCII
    End Function

    ' Extended Hamming (8,4) code word of a frame type 0 to 15: the type in the top four bits,
    ' three Hamming parity bits and an overall parity bit below
    Public Function ExHammEncode(ByVal intType As Integer) As Byte
        Dim d0 As Integer = intType And 1, d1 As Integer = (intType >> 1) And 1
        Dim d2 As Integer = (intType >> 2) And 1, d3 As Integer = (intType >> 3) And 1
        Dim p1 As Integer = d0 Xor d1 Xor d3, p2 As Integer = d0 Xor d2 Xor d3, p3 As Integer = d1 Xor d2 Xor d3
        Dim p4 As Integer = d0 Xor d1 Xor d2 Xor d3 Xor p1 Xor p2 Xor p3
        Return CByte((intType << 4) Or (p1 << 3) Or (p2 << 2) Or (p3 << 1) Or p4)
    End Function

    ' Running average of decode quality scores
    Public Sub UpdateAvgScore(ByRef intAvg As Integer, ByVal intScore As Integer)
        intAvg = (3 * intAvg + intScore) \ 4
    End Sub

    ' A radio call sign: 3 to 7 letters and digits with at least one of each, and an optional
    ' suffix "-" with one or two letters or digits (SSID)
    Public Function IsValidRadioCallsign(ByVal strCallsign As String) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(strCallsign.Trim.ToUpper, "^(?=[A-Z0-9]*[0-9])(?=[A-Z0-9]*[A-Z])[A-Z0-9]{3,7}(-[A-Z0-9]{1,2})?$")
    End Function

    Public Function FormatNetworkDate(ByVal dttDate As Date) As String
        Return dttDate.ToString("yyyy/MM/dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

End Module
