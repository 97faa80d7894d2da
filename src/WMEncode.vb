Option Strict Off
Option Explicit On
Public Class WMEncode
	'************************************************************************************
	'   Class encodes data into multi-carrier modulated data files
	'
	'************************************************************************************
	
	Private objRS8Encode As WMReedSoloman8
    Private objRS4Encode As WMReedSoloman4
    Private objVBViterbi As Viterbi
	
	' Creates 4FSK data file from the local and remote calls and sets the session ID
	Public Function Make2CarCR4FSK(ByVal Filename As String, ByVal strLocalCall As String, ByVal strRemoteCall As String) As Boolean
        Try
            'Generate CRC bytes and assign to session ID for ACKs and Nacks
            Dim Sum() As Byte = GetBytes(strLocalCall.Trim.ToUpper & strRemoteCall.Trim.ToUpper)
            GenCRC16(Sum)
            ' The session ID is the last two bytes of Sum after GenCRC16, high byte first, so 12
            ' 34 gives 4660. Trim and ToUpper make calls that differ only in case or surrounding
            ' spaces give the same ID.
            stcConnectedCall.intSessionID = Sum(Sum.Length - 2) * 256 + Sum(Sum.Length - 1)

            ' The transmitted call bytes are built from the calls as given, not from the
            ' uppercased text used for the session ID.
            Dim bytCallDat() As Byte = FormatCallsToByte(strLocalCall, strRemoteCall)

            ' Take call bytes and use only the first 12 bytes, add 2 bytes of CRC
            Dim Data(11) As Byte
            ' FormatCallsToByte always returns 12 bytes, so this copies its whole output.
            Array.Copy(bytCallDat, 0, Data, 0, 12)
            WMGlobals.GenCRC16(Data)
            'Then encode these bytes of data with the reed soloman encoder
            If objRS8Encode.MaxCorrections <> 7 Then objRS8Encode.MaxCorrections = 7
            Data = objRS8Encode.RSEncode(Data)
            ' Next convert the byte stream to 4 tone numbers (2 bit binary representation of bytes sent as symbols representing the tone numbers)
            Dim bytIDWave(4 * Data.Length - 1) As Byte
            Dim intSymValue, intNum As Integer
            Dim bytSymMask As Byte
            For intSymValue = 0 To bytIDWave.Length - 1
                ' Symbol i takes its bits from byte i \ 4, with the MSB pair first: intNum runs
                ' 64,16,4,1 and the mask runs 192,48,12,3. Byte B4 = 10 11 01 00 gives tones
                ' 2,3,1,0.
                intNum = CInt((4 ^ (3 - (intSymValue Mod 4))))
                bytSymMask = CByte(3 * intNum)
                bytIDWave(intSymValue) = CByte((Data(intSymValue \ 4) And bytSymMask) \ intNum)
            Next
            'Finally modulate the symbols and make an output file
            Return objModulate.ModNCar4FSK(Filename, bytIDWave, 0, 2)
        Catch ex As Exception
            Exception("[Make2CarCR4FSK] " & "Filename: " & Filename & "  LocalCall: " & strLocalCall & "   RemoteCall: " & strRemoteCall & vbCrLf & ex.ToString)
        End Try
	End Function
	
	' Creates ID 4FSK data file
	Public Function Make2CarID4FSK(ByVal Filename As String, ByVal strLocalCall As String, ByVal strGridSquare As String) As Boolean
        Try
            ' The grid square takes the remote-call path, so it gets the same padding to 7
            ' characters and the same "-" suffix handling. Unlike Make2CarCR4FSK, this leaves the
            ' session ID untouched.
            Dim bytCallDat() As Byte = FormatCallsToByte(strLocalCall, strGridSquare)

            ' Take call bytes and use only the first 12 bytes, add 2 bytes of CRC
            Dim Data(11) As Byte
            Array.Copy(bytCallDat, 0, Data, 0, 12)
            WMGlobals.GenCRC16(Data)
            'Then encode these bytes of data with the reed soloman encoder
            If objRS8Encode.MaxCorrections <> 7 Then objRS8Encode.MaxCorrections = 7
            Data = objRS8Encode.RSEncode(Data)
            ' Next convert the byte stream to 4 tone numbers (2 bit binary representation of bytes sent as symbols representing the tone numbers)
            Dim bytIDWave(4 * Data.Length - 1) As Byte
            Dim intSymValue, intNum As Integer
            Dim bytSymMask As Byte
            For intSymValue = 0 To bytIDWave.Length - 1
                intNum = CInt((4 ^ (3 - (intSymValue Mod 4))))
                bytSymMask = CByte(3 * intNum)
                bytIDWave(intSymValue) = CByte((Data(intSymValue \ 4) And bytSymMask) \ intNum)
            Next
            'Finally modulate the symbols and make an output file
            Return objModulate.ModNCar4FSK(Filename, bytIDWave, 15, 2)
        Catch ex As Exception
            Exception("[Make2CarID4FSK] " & "Filename: " & Filename & "  LocalCall: " & strLocalCall & "   Gridsquare: " & strGridSquare & vbCrLf & ex.ToString)
        End Try
	End Function

    ' Creates 4FSK data file with an FEC byte size of size conducive to a 24 byte frame size
    Public Function MakeNCar4FSKData(ByVal Filename As String, ByRef Data() As Byte, ByVal intNumCar As Integer) As Boolean
        If Data.Length \ intNumCar <> 48 Then Return False 'Number of bytes per carrier must be equal to 2 * 24 byte frame size

        Dim bytSymbolNum, bytSymMask As Byte

        Dim Stat As WMGlobals.Status
        Stat.ControlName = "lblXmtFrame"
        ' Only 2 and 8 carriers are mapped; any other count passes a bytSymbolNum of 0.
        Select Case intNumCar
            Case 2 : bytSymbolNum = 4
            Case 8 : bytSymbolNum = 8
        End Select
        Stat.Text = intNumCar.ToString & " Car 4FSK FEC Data"
        Stat.BackColor = Color.Khaki
        queTNCStatus.Enqueue(Stat)

        'Convert the byte stream to the specified number of tone numbers (2 bit binary representation of bytes sent as symbols representing the tone numbers)
        Dim bytFSKData(4 * Data.Length - 1) As Byte
        Dim intSymValue As Integer
        Dim intNum As Integer
        ' Symbols follow byte order, and the stream is not split per carrier here. For example, 2
        ' carriers of 48 bytes give 384 symbols.
        For intSymValue = 0 To bytFSKData.Length - 1
            intNum = CInt((4 ^ (3 - (intSymValue Mod 4))))
            bytSymMask = CByte(3 * intNum)
            bytFSKData(intSymValue) = CByte((Data(intSymValue \ 4) And bytSymMask) \ intNum)
        Next
        'Finally modulate the symbols and make an output file
        Return objModulate.ModNCar4FSK(Filename, bytFSKData, bytSymbolNum, intNumCar)
    End Function

    ' Creates VFSK data file with an FEC byte size of size conducive to a 24 byte frame size
    Public Function MakeNCarVFSKData(ByVal Filename As String, ByRef Data() As Byte, ByVal intNumCar As Integer) As Boolean
        If Data.Length \ intNumCar <> 26 Then Return False 'Number of bytes per carrier must be 26

        Dim bytSymbolNum As Byte

        Dim Stat As WMGlobals.Status
        Stat.ControlName = "lblXmtFrame"
        Select Case intNumCar
            Case 2 : bytSymbolNum = 13
            Case 8 : bytSymbolNum = 14
        End Select
        Stat.Text = intNumCar.ToString & " Car V4FSK FEC Data"
        Stat.BackColor = Color.Violet
        queTNCStatus.Enqueue(Stat)

        'Convert the byte stream to tone numbers using convolutional encoding
        Dim bytBitStream(8 * (Data.Length + intNumCar) - 1) As Byte
        Dim bytData() As Byte
        ' bytData is one byte longer than each carrier's share (26 + 1). That last byte is never
        ' copied into, so it stays 0 for every carrier.
        ReDim bytData(Data.Length \ intNumCar)
        Dim bytEncoded() As Byte
        Dim intCarNum, intBitNum As Integer
        For intCarNum = 0 To intNumCar - 1
            Array.Copy(Data, intCarNum * (bytData.Length - 1), bytData, 0, bytData.Length - 1)
            ' Resetting for each carrier keeps the encoder state of one carrier out of the next.
            objVBViterbi.ResetEncoder()
            bytEncoded = objVBViterbi.EncodeBytesToSymbolBits(bytData, False)
            For intBitNum = 0 To bytEncoded.Length - 1
                ' Even-index encoded bits add 2 and odd-index bits add 1, so each pair of bits
                ' forms one symbol 0 to 3 inside this carrier's slot.
                If bytEncoded(intBitNum) = 1 Then bytBitStream(intCarNum * (bytBitStream.Length \ intNumCar) + intBitNum \ 2) = CByte(bytBitStream(intCarNum * (bytBitStream.Length \ intNumCar) + intBitNum \ 2) + 2 - (intBitNum Mod 2))
            Next
        Next
        'Finally modulate the symbols and make an output file
        Return objModulate.ModNCarV4FSK(Filename, bytBitStream, bytSymbolNum, intNumCar)
    End Function

    ' Creates 4FSK data file with an FEC byte size of 32 bytes to be send in a half frame header
    Public Function Make2Car4FSKDataShort(ByVal Filename As String, ByRef Data() As Byte) As Boolean
        ' Exactly 32 bytes are accepted, which gives 128 symbols on 2 carriers.
        If Data.Length <> 32 Then Return False 'Number of bytes must be 32

        Dim Stat As WMGlobals.Status
        Stat.ControlName = "lblXmtFrame"
        Dim bytSymbolNum As Byte = 3
        Stat.Text = "2Car 4FSK FEC Data Short"
        Stat.BackColor = Color.Khaki
        queTNCStatus.Enqueue(Stat)

        'Convert the byte stream to the specified number of tone numbers (2 bit binary representation of bytes sent as symbols representing the tone numbers)
        Dim bytFSKData(4 * Data.Length - 1) As Byte
        Dim intSymValue As Integer
        Dim intNum As Integer
        Dim bytSymMask As Byte
        For intSymValue = 0 To bytFSKData.Length - 1
            intNum = CInt((4 ^ (3 - (intSymValue Mod 4))))
            bytSymMask = CByte(3 * intNum)
            bytFSKData(intSymValue) = CByte((Data(intSymValue \ 4) And bytSymMask) \ intNum)
        Next
        'Finally modulate the symbols and make an output file
        Return objModulate.ModNCar4FSK(Filename, bytFSKData, bytSymbolNum, 2)
    End Function

    ' Creates 8PSK data file for sending with an FEC byte size of size conducive to a 24 byte frame size
    Public Function MakeNCar8PSKData(ByVal Filename As String, ByRef Data() As Byte, ByVal intNumCar As Integer) As Boolean
        If Data.Length \ intNumCar <> 94 Then Return False 'Number of bytes per carrier must be 94

        ' Convert the byte stream to the specified number of tone numbers
        Dim bytPhase As Byte
        Dim Stat As WMGlobals.Status
        Stat.ControlName = "lblXmtFrame"
        Select Case intNumCar
            Case 2 : bytPhase = 6
            Case 8 : bytPhase = 10
        End Select
        Stat.Text = intNumCar.ToString & " Car V8PSK FEC Data"
        Stat.BackColor = Color.Khaki
        queTNCStatus.Enqueue(Stat)

        Dim bytPhaseSymStream(4 * (Data.Length + 2 * intNumCar) - 1) As Byte 'Array to hold phase encoded output: each data byte gives 4 symbols
        Dim intMask, intMask2 As Byte 'Mask used to extract data from each byte of data, mask with successive 2 bit pairs
        Dim bytEncodeData() As Byte 'Byte array to hold bytes to encode
        Dim bytCodeData() As Byte 'Byte array to hold bytes for V27 code

        Dim bytCarNum, bytPhaseSymNum, bytBitNum As Integer
        Dim bytDataByte As Byte
        ' Per carrier this holds 94 data bytes plus 2 bytes that stay zero, 96 bytes in all, which
        ' gives 384 symbols and 48 code bytes (384 bits).
        ReDim bytEncodeData(Data.Length \ intNumCar + 1)
        For bytCarNum = 0 To intNumCar - 1 ' get a separate sequence for each carrier
            Array.Copy(Data, bytCarNum * (bytEncodeData.Length - 2), bytEncodeData, 0, bytEncodeData.Length - 2)
            ReDim bytCodeData(bytEncodeData.Length \ 2 - 1)
            For bytPhaseSymNum = 0 To 4 * bytEncodeData.Length - 1 ' Split each bit pair into the symbol stream and the code data
                ' intMask walks the high bit of each 2-bit pair (128, 32, 8, 2) and intMask2 walks
                ' the low bit (64, 16, 4, 1). The high bit becomes the 4 bit of the symbol, and
                ' the low bit is packed MSB first into bytCodeData, one bit per symbol. For
                ' example, byte D8 = 11 01 10 00 gives symbol bases 4,0,4,0 and code bits 1,1,0,0.
                intMask = CByte(2 ^ (7 - ((bytPhaseSymNum Mod 4) * 2)))
                intMask2 = CByte(intMask \ 2)
                bytDataByte = bytEncodeData(bytPhaseSymNum \ 4)
                If (intMask And bytDataByte) <> 0 Then bytPhaseSymStream(bytCarNum * 4 * bytEncodeData.Length + bytPhaseSymNum) = 4
                If (intMask2 And bytDataByte) <> 0 Then bytCodeData(bytPhaseSymNum \ 8) = CByte(bytCodeData(bytPhaseSymNum \ 8) + 2 ^ (7 - (bytPhaseSymNum Mod 8)))
            Next

            ' V.27 ter Encode this byte stream
            objVBViterbi.ResetEncoder()
            Dim bytEncodedData() As Byte = objVBViterbi.EncodeBytesToSymbolBits(bytCodeData, False)
            For bytBitNum = 0 To bytEncodedData.Length - 1 'The final loop adds these encoded bits to the byte stream of symbols
                ' VB evaluates * before \, so the carrier offset is (bytCarNum *
                ' bytEncodedData.Length) \ 2. It must equal the 4 * bytEncodeData.Length = 384
                ' used above, which holds only if the encoder returns two bits per code bit.
                ' Even-index bits add 2 and odd-index bits add 1, giving symbols 0 to 7.
                If bytEncodedData(bytBitNum) = 1 Then bytPhaseSymStream(bytCarNum * bytEncodedData.Length \ 2 + bytBitNum \ 2) = CByte(bytPhaseSymStream(bytCarNum * bytEncodedData.Length \ 2 + bytBitNum \ 2) + 2 - (bytBitNum Mod 2))
            Next
        Next

        'Finally modulate the symbols and make an output file
        Return objModulate.ModNCar8PSKTCMIFFT(Filename, bytPhaseSymStream, bytPhase, intNumCar)
    End Function

    ' Creates 16 QAM data file for sending with an FEC byte size of size conducive to a 24 byte frame size
    Public Function MakeNCar16QAMData(ByVal Filename As String, ByRef Data() As Byte, ByVal intNumCar As Integer) As Boolean
        If Data.Length \ intNumCar <> 94 Then Return False 'Number of bytes per carrier must be 94

        ' Convert the byte stream to the specified number of tone numbers
        Dim bytPhase As Byte
        Dim Stat As WMGlobals.Status
        Stat.ControlName = "lblXmtFrame"
        Select Case intNumCar
            Case 2 : bytPhase = 6
            Case 8 : bytPhase = 10
        End Select
        Stat.Text = intNumCar.ToString & " Car V16QAM FEC Data"
        Stat.BackColor = Color.Khaki
        queTNCStatus.Enqueue(Stat)

        Dim bytPhaseSymStream(4 * (Data.Length + 2 * intNumCar) - 1) As Byte 'Array to hold phase encoded output: each data byte gives 4 symbols
        Dim intMask, intMask2 As Byte 'Mask used to extract data from each byte of data, mask with successive 2 bit pairs
        Dim bytEncodeData() As Byte 'Byte array to hold bytes to encode
        Dim bytCodeData() As Byte 'Byte array to hold bytes for V27 code

        Dim bytCarNum, bytPhaseSymNum, bytBitNum As Integer
        Dim bytDataByte, bytBitMask As Byte
        ReDim bytEncodeData(Data.Length \ intNumCar + 1)
        For bytCarNum = 0 To intNumCar - 1 ' get a separate sequence for each carrier
            Array.Copy(Data, bytCarNum * (bytEncodeData.Length - 2), bytEncodeData, 0, bytEncodeData.Length - 2)
            ReDim bytCodeData(bytEncodeData.Length \ 2 - 1)
            For bytPhaseSymNum = 0 To 4 * bytEncodeData.Length - 1 ' Split each bit pair into the symbol stream and the code data
                intMask = CByte(2 ^ (7 - ((bytPhaseSymNum Mod 4) * 2)))
                intMask2 = CByte(intMask \ 2)
                bytDataByte = bytEncodeData(bytPhaseSymNum \ 4)
                If (intMask And bytDataByte) <> 0 Then bytPhaseSymStream(bytCarNum * 4 * bytEncodeData.Length + bytPhaseSymNum) = CByte(4)
                If (intMask2 And bytDataByte) <> 0 Then bytCodeData(bytPhaseSymNum \ 8) = CByte(bytCodeData(bytPhaseSymNum \ 8) + 2 ^ (7 - (bytPhaseSymNum Mod 8)))
            Next

            ' RS8 Encode the code data to supply an extra bit of each symbol
            Try
                ' MaxCorrections (48 \ 2 = 24 here) stays set on the shared encoder. This is why
                ' the call-sign frames reset it to 7 before their own use.
                objRS8Encode.MaxCorrections = bytCodeData.Length \ 2
                Dim bytRSEncode() As Byte = objRS8Encode.RSEncode(bytCodeData)

                bytBitMask = 128
                ' This adds the 8 bit of each symbol, reading RS output bits MSB first from its
                ' midpoint. 384 symbols need 48 bytes from there, so the RS output must be at
                ' least 96 bytes long.
                For bytBitNum = 0 To CInt(bytPhaseSymStream.Length \ intNumCar) - 1 'This loop assigns the 8 bit of each symbol from the RS Encoded stream
                    If (bytRSEncode(bytRSEncode.Length \ 2 + bytBitNum \ 8) And bytBitMask) > 0 Then bytPhaseSymStream(bytBitNum + bytCarNum * bytPhaseSymStream.Length \ intNumCar) = CByte(bytPhaseSymStream(bytBitNum + bytCarNum * bytPhaseSymStream.Length \ intNumCar) + 8)
                    If bytBitMask > 1 Then bytBitMask = CByte(bytBitMask \ 2) Else bytBitMask = 128
                Next
            Catch Err As Exception
                ' If RS encoding throws, the error is only logged: this carrier keeps whatever 8
                ' bits were already added, and the frame is still encoded and modulated.
                Exception("[MakeNCar16QAMData] " & "Err: " & Err.ToString)
            End Try
            ' V.27 ter Encode this byte stream
            objVBViterbi.ResetEncoder()
            Dim bytEncodedData() As Byte = objVBViterbi.EncodeBytesToSymbolBits(bytCodeData, False)
            For bytBitNum = 0 To bytEncodedData.Length - 1 'The final loop adds these encoded bits to the byte stream of symbols
                If bytEncodedData(bytBitNum) = 1 Then bytPhaseSymStream(bytCarNum * bytEncodedData.Length \ 2 + bytBitNum \ 2) = CByte(bytPhaseSymStream(bytCarNum * bytEncodedData.Length \ 2 + bytBitNum \ 2) + 2 - (bytBitNum Mod 2))
            Next
        Next

        'Finally modulate the symbols and make an output file
        Return objModulate.ModNCar16QAMTCMIFFT(Filename, bytPhaseSymStream, bytPhase, intNumCar)
    End Function

    ' Creates 4PSK data file with an FEC byte size of size conducive to a 24 byte frame size
    Public Function MakeNCar4PSKData(ByVal Filename As String, ByRef Data() As Byte, ByVal intNumCar As Integer) As Boolean
        If Data.Length \ intNumCar <> 48 Then Return False 'Number of bytes per carrier must be 48 bytes 
        Dim bytPhase As Byte
        Dim Stat As WMGlobals.Status
        Stat.ControlName = "lblXmtFrame"
        Select Case intNumCar
            Case 2 : bytPhase = 5
            Case 8 : bytPhase = 9
        End Select
        Stat.Text = intNumCar.ToString & " Car V4PSK FEC Data"
        Stat.BackColor = Color.Khaki
        queTNCStatus.Enqueue(Stat)

        'Convert the byte stream to tone numbers using convolutional encoding
        Dim bytPhaseSymStream(8 * (Data.Length + intNumCar) - 1) As Byte 'Array to hold phase encoded output symbols
        Dim bytData() As Byte
        ' This is the same layout as MakeNCarVFSKData: 48 data bytes plus one zero byte per
        ' carrier, in a slot of 8 * 49 = 392 symbols.
        ReDim bytData(Data.Length \ intNumCar)
        Dim bytEncoded() As Byte
        Dim intCarNum, intBitNum As Integer
        For intCarNum = 0 To intNumCar - 1
            Array.Copy(Data, intCarNum * (bytData.Length - 1), bytData, 0, bytData.Length - 1)
            objVBViterbi.ResetEncoder()
            bytEncoded = objVBViterbi.EncodeBytesToSymbolBits(bytData, False)
            For intBitNum = 0 To bytEncoded.Length - 1
                If bytEncoded(intBitNum) = 1 Then bytPhaseSymStream(intCarNum * (bytPhaseSymStream.Length \ intNumCar) + intBitNum \ 2) = CByte(bytPhaseSymStream(intCarNum * (bytPhaseSymStream.Length \ intNumCar) + intBitNum \ 2) + 2 - (intBitNum Mod 2))
            Next
        Next

        'Finally modulate the symbols and make an output file
        Return objModulate.ModNCar4PSKTCMIFFT(Filename, bytPhaseSymStream, bytPhase, intNumCar)
    End Function

    ' Creates 8QAM data file with an FEC byte size of size conducive to a 24 byte frame size
    Public Function MakeNCar8QAMData(ByVal Filename As String, ByRef Data() As Byte, ByVal intNumCar As Integer) As Boolean
        If Data.Length \ intNumCar <> 48 Then Return False 'Number of bytes per carrier must be 48 bytes 
        Dim bytPhase As Byte
        Dim Stat As WMGlobals.Status
        Stat.ControlName = "lblXmtFrame"
        Select Case intNumCar
            Case 2 : bytPhase = 5
            Case 8 : bytPhase = 9
        End Select
        Stat.Text = intNumCar.ToString & " Car V8QAM FEC Data"
        Stat.BackColor = Color.Khaki
        queTNCStatus.Enqueue(Stat)

        'Convert the byte stream to tone numbers using convolutional and RS encoding
        Dim bytPhaseSymStream(8 * (Data.Length + intNumCar) - 1) As Byte 'Array to hold phase encoded output symbols
        Dim bytData() As Byte
        ReDim bytData(Data.Length \ intNumCar)
        Dim bytEncoded() As Byte
        Dim intCarNum, intBitNum As Integer
        Dim bytRS8Code() As Byte
        Dim bytBitMask As Byte = 128
        For intCarNum = 0 To intNumCar - 1
            Array.Copy(Data, intCarNum * (bytData.Length - 1), bytData, 0, bytData.Length - 1)
            objVBViterbi.ResetEncoder()
            bytEncoded = objVBViterbi.EncodeBytesToSymbolBits(bytData, False)
            ' The RS encoder is shared, so 49 \ 2 = 24 stays set on it after this call.
            objRS8Encode.MaxCorrections = bytData.Length \ 2
            bytRS8Code = objRS8Encode.RSEncode(bytData)

            For intBitNum = 0 To bytEncoded.Length - 1
                If bytEncoded(intBitNum) = 1 Then bytPhaseSymStream(intCarNum * (bytPhaseSymStream.Length \ intNumCar) + intBitNum \ 2) = CByte(bytPhaseSymStream(intCarNum * (bytPhaseSymStream.Length \ intNumCar) + intBitNum \ 2) + 2 - (intBitNum Mod 2))
            Next
            For intBitNum = 0 To bytPhaseSymStream.Length \ intNumCar - 1
                If (bytRS8Code(bytRS8Code.Length \ 2 + intBitNum \ 8) And bytBitMask) > 0 Then bytPhaseSymStream(intBitNum + intCarNum * bytPhaseSymStream.Length \ intNumCar) = CByte(bytPhaseSymStream(intBitNum + intCarNum * bytPhaseSymStream.Length \ intNumCar) + 4)
                If bytBitMask > 1 Then
                    bytBitMask = CByte(bytBitMask \ 2)
                Else : bytBitMask = 128
                End If
            Next

        Next

        'Finally modulate the symbols and make an output file
        Return objModulate.ModNCar8QAMTCMIFFT(Filename, bytPhaseSymStream, bytPhase, intNumCar)
    End Function


    ' Creates 16PSK data file for sending with an FEC byte size of size conducive to a 24 byte frame size
    Public Function MakeNCar16PSKData(ByVal Filename As String, ByRef Data() As Byte, ByVal intNumCar As Integer) As Boolean
        If Data.Length \ intNumCar <> 141 Then Return False 'Number of bytes per carrier must be 141
        Dim bytPhase As Byte
        Dim Stat As WMGlobals.Status
        Stat.ControlName = "lblXmtFrame"

        Select Case intNumCar
            Case 2 : bytPhase = 7
            Case 8 : bytPhase = 11
        End Select
        Stat.Text = intNumCar.ToString & " Car V16PSK FEC Data"
        Stat.BackColor = Color.Khaki
        queTNCStatus.Enqueue(Stat)

        Dim bytPhaseSymStream(8 * (Data.Length + 3 * intNumCar) \ 3 - 1) As Byte 'Array to hold phase encoded output: 8 symbols for each 3 bytes of data
        Dim bytChar8PSKCarByteNum As Integer  ' Count of symbols built so far for the current carrier
        Dim bytEncodeData() As Byte 'Byte array to hold byte data to encode 
        Dim bytCodeData() As Byte  'Byte array to hold bytes for V27 code
        Dim bytWork() As Byte    'Work byte array for the symbols of one carrier
        Dim bytCarNum, bytByteNum, bytBitNum, bytSymbolNum2 As Integer
        Dim intDataFour As Integer ' value of 3 bytes of data to be converted into 8 symbols
        Dim intMask As Integer 'Data Mask to assist with determining which bits of data are 1..and should be turned on in the output byte stream
        Dim intMaskCount As Integer ' Count down value to start the mask with a 1 bit in each byte to be used by the loop that builds the final output
        ' The three bytes past each carrier's 141 are never copied into, so every carrier ends in
        ' three zero bytes.
        ReDim bytEncodeData(Data.Length \ intNumCar + 2)
        For bytCarNum = 0 To intNumCar - 1 ' get a separate build of codeData for each carrier and copy data to symbol byte stream
            bytChar8PSKCarByteNum = 0 ' Start symbol count at 0
            ReDim bytWork(bytPhaseSymStream.Length \ intNumCar - 1) ' redim work array to array size per carrier
            ReDim bytCodeData(bytEncodeData.Length \ 3 - 1)
            Array.Copy(Data, bytCarNum * (bytEncodeData.Length - 3), bytEncodeData, 0, bytEncodeData.Length - 3)
            ' Every 3 input bytes give 8 symbols and exactly 8 code bits, so each group fills one
            ' whole bytCodeData byte. This is why bytEncodeData is a multiple of 3 (141 + 3 = 144
            ' bytes) and bytCodeData has 144 \ 3 = 48 bytes for 384 symbols per carrier.
            For bytByteNum = 0 To bytEncodeData.Length - 1 ' Convert each 3 bytes into 8 symbols of 3 bit data - must be numerically converted first then parsed into 3 bits per symbol
                Select Case bytByteNum Mod 3 'First convert each 3 bytes into an integer to hold the 24 bit string to take three bit snapshots of
                    Case 0 : intDataFour = CInt(bytEncodeData(bytByteNum) * 65536)
                    Case 1 : intDataFour += CInt(bytEncodeData(bytByteNum) * 256)
                    Case 2 : intDataFour += bytEncodeData(bytByteNum)
                        intMask = &HE00000 'Then set our search mask to the top 3 bits of the 24 bit value
                        intMaskCount = 128 'Finally we set our overall mask for the code data byte to 1000 0000
                        For bytBitNum = 0 To 7 'Then we loop eight times to cycle through the 3 bit groups of the 24 bit value
                            ' Each 3-bit group is shifted so its bits land on the symbol values 8,
                            ' 4 and 2. Groups 0 to 6 are divided by 2^(20-3k), and the last group
                            ' (mask 7) is doubled instead. For the bytes FF 00 00 the groups are
                            ' 7,7,6,0,0,0,0,0, which give 14,14,12,0,0,0,0,0.
                            If bytBitNum <> 7 Then bytWork(bytChar8PSKCarByteNum) = CByte((intMask And intDataFour) \ CInt(2 ^ (20 - (3 * bytBitNum)))) _
                            Else bytWork(bytChar8PSKCarByteNum) = CByte((intMask And intDataFour) * 2)
                            ' The lowest bit of the group (value 2) is moved out of the symbol
                            ' into bytCodeData, MSB first. The symbol keeps only its 8 and 4 bits,
                            ' and the Viterbi loop later fills the 2 and 1 bits. In the example
                            ' above, 14 becomes 12 with code bit 1, while 12 stays 12 with code
                            ' bit 0.
                            If (bytWork(bytChar8PSKCarByteNum) And 2) <> 0 Then
                                bytWork(bytChar8PSKCarByteNum) = CByte(bytWork(bytChar8PSKCarByteNum) And 12)
                                bytCodeData(bytChar8PSKCarByteNum \ 8) = CByte(bytCodeData(bytChar8PSKCarByteNum \ 8) + intMaskCount)
                            End If
                            bytChar8PSKCarByteNum += 1
                            intMask \= 8
                            intMaskCount = CByte(intMaskCount \ 2)
                        Next
                End Select
            Next

            objVBViterbi.ResetEncoder()
            Dim bytEncodedData() As Byte = objVBViterbi.EncodeBytesToSymbolBits(bytCodeData, False)
            For bytByteNum = 0 To bytEncodedData.Length - 1
                bytSymbolNum2 = bytByteNum \ 2
                If bytEncodedData(bytByteNum) = 1 Then bytWork(bytSymbolNum2) = CByte(bytWork(bytSymbolNum2) + 2 - (bytByteNum Mod 2)) 'Then adds the v27 coding to the second bit of each symbol
                ' A symbol reaches bytPhaseSymStream only here, on an odd encoded bit, so the
                ' encoder output must supply two bits for each of the 384 symbols per carrier.
                ' bytWork is rebuilt for every carrier, so no symbol carries over.
                If bytByteNum Mod 2 = 1 Then bytPhaseSymStream(bytCarNum * bytWork.Length + bytSymbolNum2) = bytWork(bytSymbolNum2) 'Finally if it is the second bit of the pair, save the symbol to the output stream
            Next
        Next
        'Finally modulate the symbols and make an output file
        Return objModulate.ModNCar16PSKTCMIFFT(Filename, bytPhaseSymStream, bytPhase, intNumCar)
    End Function

    ' Creates 32QAM data file for sending with an FEC byte size of size conducive to a 24 byte frame size
    Public Function MakeNCar32QAMData(ByVal Filename As String, ByRef Data() As Byte, ByVal intNumCar As Integer) As Boolean
        If Data.Length \ intNumCar <> 141 Then Return False 'Number of bytes per carrier must be 141
        Dim bytPhase As Byte
        Dim Stat As WMGlobals.Status
        Stat.ControlName = "lblXmtFrame"

        Select Case intNumCar
            Case 2 : bytPhase = 7
            Case 8 : bytPhase = 11
        End Select
        Stat.Text = intNumCar.ToString & " Car V32QAM FEC Data"
        Stat.BackColor = Color.Khaki
        queTNCStatus.Enqueue(Stat)

        Dim bytPhaseSymStream(8 * (Data.Length + 3 * intNumCar) \ 3 - 1) As Byte 'Array to hold phase encoded output: 8 symbols for each 3 bytes of data
        Dim bytChar8PSKCarByteNum As Integer  ' Count of symbols built so far for the current carrier
        Dim bytEncodeData() As Byte 'Byte array to hold byte data to encode 
        Dim bytCodeData() As Byte  'Byte array to hold bytes for V27 code
        Dim bytWork() As Byte    'Work byte array for the symbols of one carrier
        Dim bytCarNum, bytByteNum, bytBitNum, bytSymbolNum2 As Integer
        Dim bytBitMask As Byte ' bit mask used to extract the RS encoded bit for each symbol
        Dim intDataFour As Integer ' value of 3 bytes of data to be converted into 8 symbols
        Dim intMask As Integer 'Data Mask to assist with determining which bits of data are 1..and should be turned on in the output byte stream
        Dim intMaskCount As Integer ' Count down value to start the mask with a 1 bit in each byte to be used by the loop that builds the final output
        ReDim bytEncodeData(Data.Length \ intNumCar + 2)
        For bytCarNum = 0 To intNumCar - 1 ' get a separate build of codeData for each carrier and copy data to symbol byte stream
            bytChar8PSKCarByteNum = 0
            ReDim bytWork(bytPhaseSymStream.Length \ intNumCar - 1)
            ReDim bytCodeData(bytEncodeData.Length \ 3 - 1)
            Array.Copy(Data, bytCarNum * (bytEncodeData.Length - 3), bytEncodeData, 0, bytEncodeData.Length - 3)
            For bytByteNum = 0 To bytEncodeData.Length - 1 ' Convert each 3 bytes into 8 symbols of 3 bit data - must be numerically converted first then parsed into 3 bits per symbol
                Select Case bytByteNum Mod 3 'First convert each 3 bytes into an integer to hold the 24 bit string to take three bit snapshots of
                    Case 0 : intDataFour = CInt(bytEncodeData(bytByteNum) * 65536)
                    Case 1 : intDataFour += CInt(bytEncodeData(bytByteNum) * 256)
                    Case 2 : intDataFour += bytEncodeData(bytByteNum)
                        intMask = &HE00000 'Then set our search mask to the top 3 bits of the 24 bit value
                        intMaskCount = 128 'Finally we set our overall mask for the code data byte to 1000 0000
                        For bytBitNum = 0 To 7 'Then we loop eight times to cycle through the 3 bit groups of the 24 bit value
                            ' This uses the same 3-bit split as MakeNCar16PSKData: 3 bytes give 8
                            ' symbols carrying the bits 8, 4 and 2, and the 2 bit moves into
                            ' bytCodeData.
                            If bytBitNum <> 7 Then bytWork(bytChar8PSKCarByteNum) = CByte((intMask And intDataFour) \ CInt(2 ^ (20 - (3 * bytBitNum)))) _
                            Else bytWork(bytChar8PSKCarByteNum) = CByte((intMask And intDataFour) * 2)
                            If (bytWork(bytChar8PSKCarByteNum) And 2) <> 0 Then
                                bytWork(bytChar8PSKCarByteNum) = CByte(bytWork(bytChar8PSKCarByteNum) And 12)
                                bytCodeData(bytChar8PSKCarByteNum \ 8) = CByte(bytCodeData(bytChar8PSKCarByteNum \ 8) + intMaskCount)
                            End If
                            bytChar8PSKCarByteNum += 1
                            intMask \= 8
                            intMaskCount = CByte(intMaskCount \ 2)
                        Next
                End Select
            Next

            ' RS8 Encode the code data to supply an extra bit of each symbol
            Try
                objRS8Encode.MaxCorrections = bytCodeData.Length \ 2
                Dim bytRSEncode() As Byte = objRS8Encode.RSEncode(bytCodeData)

                bytBitMask = 128
                ' This adds the 16 bit of each symbol before the Viterbi bits, reading the RS
                ' output MSB first from its midpoint. The 384 symbols need 48 bytes from there, so
                ' the RS output must be at least 96 bytes long.
                For bytBitNum = 0 To bytWork.Length - 1 'This loop assigns the 16 bit of each symbol from the RS Encoded stream
                    If (bytRSEncode(bytRSEncode.Length \ 2 + bytBitNum \ 8) And bytBitMask) > 0 Then bytWork(bytBitNum) = CByte(bytWork(bytBitNum) + 16)
                    If bytBitMask > 1 Then bytBitMask = CByte(bytBitMask \ 2) Else bytBitMask = 128
                Next
            Catch Err As Exception
                ' If RS encoding throws, it is only logged, and this carrier goes out with
                ' whatever 16 bits were already set.
                Exception("[MakeNCar32QAMData] " & "Err: " & Err.ToString)
            End Try
            objVBViterbi.ResetEncoder()
            Dim bytEncodedData() As Byte = objVBViterbi.EncodeBytesToSymbolBits(bytCodeData, False)
            For bytByteNum = 0 To bytEncodedData.Length - 1
                bytSymbolNum2 = bytByteNum \ 2
                If bytEncodedData(bytByteNum) = 1 Then bytWork(bytSymbolNum2) = CByte(bytWork(bytSymbolNum2) + 2 - (bytByteNum Mod 2)) 'Then adds the v27 coding to the second bit of each symbol
                ' A symbol is stored only on the odd encoded bit, after the RS and Viterbi bits
                ' are both in place, giving values 0 to 31.
                If bytByteNum Mod 2 = 1 Then bytPhaseSymStream(bytCarNum * bytWork.Length + bytSymbolNum2) = bytWork(bytSymbolNum2) 'Finally if it is the second bit of the pair, save the symbol to the output stream
            Next
        Next
        'Finally modulate the symbols and make an output file
        Return objModulate.ModNCar32QAMTCMIFFT(Filename, bytPhaseSymStream, bytPhase, intNumCar)
    End Function

    ' Creates 4FSK coded control data file
    Public Function Make2Car4FSKCodedControl(ByVal Filename As String, ByVal Code As Byte) As Boolean
        ' Combine the code with the session ID
        Dim Data(2) As Byte
        Data(0) = Code
        Data(1) = CByte((stcConnectedCall.intSessionID And &HFF00) \ 256)
        Data(2) = CByte(stcConnectedCall.intSessionID And &HFF)
        WMGlobals.GenCRC8(Data)
        ' Index 3 is read here, so GenCRC8 must leave Data with at least four elements. That byte
        ' replaces the session-ID high byte, and ReDim Preserve then keeps only the code and that
        ' byte. The session ID itself is never sent; it reaches the frame only through this byte.
        Data(1) = Data(3)

        ReDim Preserve Data(1)
        'Then encode these 16 bits of data with the reed soloman RSC-4 encoder
        If objRS4Encode.MaxCorrections <> 4 Then objRS4Encode.MaxCorrections = 4
        Dim bytBytes() As Byte = WMGlobals.GetChar4(Data)
        bytBytes = objRS4Encode.RSEncode(bytBytes)
        ' Next convert the byte stream to 2 tone numbers per byte (2 bit binary representation of bytes sent as symbols representing the tone numbers)
        Dim bytIDWave(2 * bytBytes.Length - 1) As Byte
        Dim intSymNum, intNum As Integer
        Dim bytSymMask As Byte
        For intSymNum = 0 To bytIDWave.Length - 1
            If intSymNum Mod 2 = 0 Then
                intNum = 4
                bytSymMask = 12
            Else
                intNum = 1
                bytSymMask = 3
            End If
            ' Only the low four bits of each RS4 output byte are sent, as two 2-bit symbols (mask
            ' 12, then mask 3), so 0B gives tones 2,3. Any higher bits are dropped.
            bytIDWave(intSymNum) = CByte((bytBytes(intSymNum \ 2) And bytSymMask) \ intNum)
        Next
        'Finally modulate the symbols and make an output file

        Return objModulate.ModNCar4FSK(Filename, bytIDWave, 1, 2)
    End Function

    ' Creates 4FSK ACK data file
    Public Function Make2CarACK4FSKFEC(ByVal Filename As String, ByVal bytACK As Byte) As Boolean
        ' Combine the ACK with the session ID
        Dim Data(2) As Byte
        Data(0) = bytACK
        Data(1) = CByte((stcConnectedCall.intSessionID And &HFF00) \ 256)
        Data(2) = CByte(stcConnectedCall.intSessionID And &HFF)
        WMGlobals.GenCRC8(Data)
        ' This is the same layout as Make2Car4FSKCodedControl. Only the third ModNCar4FSK argument
        ' (2 instead of 1) tells the two frames apart.
        Data(1) = Data(3)

        ReDim Preserve Data(1)
        'Then encode these 16 bits of data with the reed soloman RSC-4 encoder
        If objRS4Encode.MaxCorrections <> 4 Then objRS4Encode.MaxCorrections = 4
        Dim bytBytes() As Byte = WMGlobals.GetChar4(Data)
        bytBytes = objRS4Encode.RSEncode(bytBytes)
        ' Next convert the byte stream to 2 tone numbers per byte (2 bit binary representation of bytes sent as symbols representing the tone numbers)
        Dim bytIDWave(2 * bytBytes.Length - 1) As Byte
        Dim intSymNum, intNum As Integer
        Dim bytSymMask As Byte
        For intSymNum = 0 To bytIDWave.Length - 1
            If intSymNum Mod 2 = 0 Then
                intNum = 4
                bytSymMask = 12
            Else
                intNum = 1
                bytSymMask = 3
            End If
            bytIDWave(intSymNum) = CByte((bytBytes(intSymNum \ 2) And bytSymMask) \ intNum)
        Next
        'Finally modulate the symbols and make an output file

        Return objModulate.ModNCar4FSK(Filename, bytIDWave, 2, 2)
    End Function

    '   Converts a local and remote call into 12 bytes
    Public Function FormatCallsToByte(ByVal strLocalCall As String, ByVal strRemoteCall As String) As Byte()
        'This function formats call data to the six bit format used for the ID Calls and the turnaround data.
        Dim strTempLocalCall, strTempRemoteCall As String
        Dim intTemp As Integer
        ' Get 2 6 byte call representations from the local call and the remote call
        If strLocalCall.IndexOf("-") <> -1 Then
            ' Six bytes are 48 bits, which is 8 characters at 6 bits each. PadRight does not
            ' truncate, so a base longer than 7 characters makes the string longer than 8.
            strTempLocalCall = strLocalCall.Substring(0, strLocalCall.IndexOf("-")).PadRight(7)
            Try
                ' A numeric suffix from 0 to 15 becomes one hex digit, so "W1AW-12" turns into
                ' "W1AW   C". A suffix that does not parse, or is outside that range, makes CType
                ' or Substring throw, and the catch then uses the first character after "-",
                ' uppercased.
                intTemp = CType(strLocalCall.Substring(1 + strLocalCall.IndexOf("-")).Trim, Integer)
                strTempLocalCall += "0123456789ABCDEF".Substring(intTemp, 1)
            Catch

                ' With nothing after "-", this Substring also throws, and the exception leaves the
                ' function.
                Dim strTemp As String = strLocalCall.Substring(1 + strLocalCall.IndexOf("-"), 1).Trim.ToUpper

                strTempLocalCall += strTemp
            End Try
        Else
            ' Without a suffix the call ends in "0", so "W1AW" and "W1AW-0" give the same bytes.
            strTempLocalCall = strLocalCall.PadRight(7) + "0"
        End If
        If strRemoteCall.IndexOf("-") <> -1 Then
            strTempRemoteCall = strRemoteCall.Substring(0, strRemoteCall.IndexOf("-")).PadRight(7)
            Try
                intTemp = CType(strRemoteCall.Substring(1 + strRemoteCall.IndexOf("-")).Trim, Integer)
                strTempRemoteCall += "0123456789ABCDEF".Substring(intTemp, 1)
            Catch

                Dim strTemp As String = strRemoteCall.Substring(1 + strRemoteCall.IndexOf("-"), 1).Trim.ToUpper

                strTempRemoteCall += strTemp
            End Try
        Else
            strTempRemoteCall = strRemoteCall.PadRight(7) + "0"
        End If
        ' Only the fallback suffix is uppercased; the base call is converted as given.
        Dim bytCallData() As Byte = ASCIIto6Bit(GetBytes(strTempLocalCall))


        ' Create 12 byte call data output
        Dim Data(11) As Byte
        'Put the first 6 bytes of data in the output byte string
        Array.Copy(bytCallData, 0, Data, 0, 6)
        'Convert the remote call to 6 bit format then build the remaining 6 bytes of the call string
        bytCallData = ASCIIto6Bit(GetBytes(strTempRemoteCall))
        Array.Copy(bytCallData, 0, Data, 6, 6)
        Return Data
    End Function

    Public Sub New()
        objRS8Encode = New WMReedSoloman8
        objRS4Encode = New WMReedSoloman4
        objVBViterbi = New Viterbi
        ' Metrics are generated once here. Every builder shares this one encoder and resets it
        ' before each carrier.
        objVBViterbi.GenerateMetrics(100, 5, 0, 4)
    End Sub
End Class
