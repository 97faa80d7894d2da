Option Compare Text
Option Explicit On

''' <summary>
''' One instance carries all receive state between frames: the packet table, the half-frame
''' collection, the magnitude thresholds and the Reed-Solomon objects, so frames decoded one after
''' another affect each other through these fields.
''' </summary>
Public Class WMDecode

    ''' <summary>
    ''' Display target set by the constructor; every decoder hands it the demodulated values and a
    ''' score variable before decoding, and most decoders then fold that score into a running
    ''' average with UpdateAvgScore.
    ''' </summary>
    Private frmWMInterface As WMInterface

    ''' <summary>
    ''' One carrier's pending half frame. In every store one of Data and Parity is the received half
    ''' and the other is an empty array, so the decoders test the array lengths (28 for data and 48
    ''' for parity in Decode4FSKData2) to tell which half is present. The data half is stored after
    ''' the first RS pass, the parity half as received.
    ''' </summary>
    Private Structure DataParity
        Dim CN As Integer
        Dim Data() As Byte
        Dim Parity() As Byte
    End Structure

    Private Structure IBPackets
        Dim PSN As Byte
        Dim Data() As Byte
    End Structure

    ''' <summary>
    ''' Shared Viterbi decoder, prepared once by GenerateMetrics in the constructor;
    ''' DecodeFreq2BytesV4FSK and the three PSK helpers decode through it, and two of the helpers
    ''' also re-encode with it.
    ''' </summary>
    Private objVBViterbi As New Viterbi

    ''' <summary>
    ''' Raised by AppendToIBQueue with each released payload, in sequence order, without the four
    ''' header bytes or the two trailing bytes of its record.
    ''' </summary>
    Public Event WMReceivedData(ByVal bytData() As Byte)

    ''' <summary>
    ''' Per-symbol magnitude threshold for every carrier, in the same interleaved order as the
    ''' demodulated magnitudes (symbol times carrier count plus carrier). Each PSK data decoder
    ''' writes it and then calls a Viterbi helper that reads it, so the helpers depend on that fill
    ''' having happened earlier in the same call.
    ''' </summary>
    Private dblMagThreshold() As Double

    ''' <summary>
    ''' objRS8Decode does the first-pass correction and objRS8XDecode the merged data-plus-parity
    ''' retry. Their MaxCorrections differ by mode (2 to 13 for the first, 23, 46 or 69 for the
    ''' second), so each decoder sets the value before decoding rather than relying on the last
    ''' caller's setting.
    ''' </summary>
    Private objRS8Decode As New WMReedSoloman8
    Private objRS8XDecode As New WMReedSoloman8
    ''' <summary>
    ''' Used only by the two 4FSK control decoders, always with MaxCorrections 4.
    ''' </summary>
    Private objRS4Decode As New WMReedSoloman4
    Private objQAMRS8Decode As New WMReedSoloman8

    ''' <summary>
    ''' 256 records of 128 bytes, indexed by the sequence byte at offset 2 of a decoded carrier
    ''' block. A record is occupied when its offset-2 byte is nonzero; offset 3 holds the payload
    ''' count and the payload starts at offset 4. Record 0 is never filled because sequence 0 is
    ''' rejected on entry.
    ''' </summary>
    Private bytIBPacketsInProcess(32767) As Byte
    ''' <summary>
    ''' Pending half frames keyed by the carrier index as a string, so a half from carrier 3 can
    ''' only be merged with a later half from carrier 3.
    ''' </summary>
    Private cllDataParity As New Collection

    ''' <summary>
    ''' Carrier count passed to the PSK demodulator in the 8-carrier case.
    ''' </summary>
    Private Const intMAXSUMS As Integer = 8
    ''' <summary>
    ''' Minimum number of the 16 session ID bits a carrier's first two bytes must match to be taken
    ''' as a data block; 4 or fewer matching bits marks a parity block, and anything from 5 to 11 is
    ''' discarded as neither.
    ''' </summary>
    Private Const intMATCHINGIDTHRESH As Integer = 12

    ''' <summary>
    ''' ReDim without Preserve gives a fresh zeroed array, so every occupancy byte is cleared and no
    ''' earlier packet can be released or block a new one with the same sequence number.
    ''' </summary>
    Public Sub InitializeIBPacketsInProcess()

        ReDim bytIBPacketsInProcess(32767)

    End Sub     '\\ Public Sub InitializeIBPacketsInProcess

    ''' <summary>
    ''' Hard-decides 4FSK tones into bytes. dblFreq holds four tone magnitudes per carrier per
    ''' symbol at index tone + 4*carrier + 4*intNumCar*symbol; the strongest tone gives a two-bit
    ''' digit, and four consecutive symbols of one carrier make a byte, most significant digit
    ''' first. Output is grouped by carrier, all of carrier 0's bytes before carrier 1's, which is
    ''' why callers cut it into equal slices.
    ''' </summary>
    Private Sub DecodeFreq2Bytes4FSK(ByRef dblFreq() As Double, ByRef Data() As Byte, ByVal intNumCar As Integer)

        ' Each byte uses 4 symbols of 4 bins, so 16 values per byte: 2 carriers with 12 symbols
        ' each give 96 values and 6 bytes.
        ReDim Data(dblFreq.Length \ 16 - 1)

        Dim bytSymbols As Byte
        Dim bytDigit As Byte
        Dim dblPhaseValue As Double
        Dim intDetected As Integer
        Dim intData As Integer = 0
        Dim i As Integer

        For carn As Integer = 0 To intNumCar - 1
            For n As Integer = 0 To dblFreq.Length \ (4 * intNumCar) - 1
                ' Digit weight from the symbol's place in its group of four: n Mod 4 of 0, 1, 2, 3
                ' gives 64, 16, 4, 1. Detected tones 2, 0, 3, 1 build 2*64 + 0 + 3*4 + 1 = 141.
                bytDigit = CByte(4 ^ (3 - n Mod 4))
                ' Weight 64 marks the first symbol of a byte, so the accumulator restarts there;
                ' the sum never exceeds 3*(64+16+4+1) = 255, so the Byte addition cannot overflow.
                If bytDigit = 64 Then
                    bytSymbols = 0
                End If

                ' Strict greater-than keeps the lowest tone index when two bins tie.
                dblPhaseValue = 0
                For i = 0 To 3
                    Dim indx As Integer = i + 4 * carn + 4 * intNumCar * n
                    If dblFreq(indx) > dblPhaseValue Then
                        dblPhaseValue = dblFreq(indx)
                        intDetected = i
                    End If
                Next i
                bytSymbols += CByte(intDetected * bytDigit)
                ' Weight 1 is the last digit, so the byte is complete and stored.
                If bytDigit = 1 Then
                    Data(intData) = bytSymbols
                    intData += 1
                End If
            Next n
        Next carn

    End Sub     '\\DecodeFreq2Bytes4FSK

    ''' <summary>
    ''' Soft-decision version for Viterbi-coded 4FSK. For each symbol the four tone bins are folded
    ''' into two signed sums and scaled to bytes around 128, giving two soft values per symbol; each
    ''' carrier's values are decoded separately by the shared Viterbi object and the results are
    ''' laid end to end in carrier order.
    ''' </summary>
    Private Sub DecodeFreq2BytesV4FSK(ByRef dblFreq() As Double, ByRef Data() As Byte, ByVal intNumCar As Integer)

        ' Sized for symbols/8 - 1 bytes per carrier: 8 carriers of 64 symbols give 2048 values and
        ' 2048\32 - 8 = 56 bytes, 7 per carrier. The copy below writes each carrier at Car times
        ' the decoded length, so it only fits when the Viterbi output has that length.
        ReDim Data(dblFreq.Length \ 32 - intNumCar - 1)
        Dim intData As Integer = 0

        ' Two soft bytes per symbol for one carrier; every entry is overwritten for each carrier,
        ' so the buffer is reused.
        Dim btTemp(dblFreq.Length \ (2 * intNumCar) - 1) As Byte
        Dim Magnitude As Double
        Dim A As Double
        Dim B As Double
        Dim i As Integer

        Dim Car As Integer
        Dim N As Integer

        For Car = 0 To intNumCar - 1
            For N = 0 To dblFreq.Length \ (4 * intNumCar) - 1
                Magnitude = 0
                For i = 0 To 3
                    Dim indx As Integer = i + 4 * Car + 4 * intNumCar * N
                    Magnitude += dblFreq(indx) ^ 2
                    ' Each tone has its own sign pair: tone 0 alone gives A and B both negative,
                    ' tone 1 gives A negative and B positive, tone 2 both positive, tone 3 A
                    ' positive and B negative.
                    Select Case i
                        Case 0
                            A = -dblFreq(indx)
                            B = -dblFreq(indx)
                        Case 1
                            A += -dblFreq(indx)
                            B += dblFreq(indx)
                        Case 2
                            A += dblFreq(indx)
                            B += dblFreq(indx)
                        Case 3
                            A += dblFreq(indx)
                            B += -dblFreq(indx)
                    End Select
                Next i
                ' Dividing by the root of the summed squares makes the soft values independent of
                ' signal level. For non-negative bins A/Magnitude stays within about ±1.414,
                ' reached with two equal bins of the same sign in A, so the bytes stay within 28
                ' to 228; a single tone gives 128 ± 70.7, which CByte rounds to 199 or 57.
                Magnitude = Math.Sqrt(Magnitude)
                btTemp(2 * N) = CByte(128 + 70.7 * A / Magnitude)
                btTemp(2 * N + 1) = CByte(128 + 70.7 * B / Magnitude)
            Next N
            ' Each carrier is decoded as its own Viterbi stream.
            Dim btData() As Byte = objVBViterbi.DecodeFromSymbolBits(btTemp)
            Array.Copy(btData, 0, Data, Car * btData.Length, btData.Length)
        Next Car

    End Sub     '\\DecodeFreq2BytseV4FSK

    ''' <summary>
    ''' Checks a block whose two CRC bytes sit at intPtr and intPtr+1. The first intPtr bytes are
    ''' copied, GenCRC16 is run on the copy, and the two bytes it leaves at the end of the copy are
    ''' compared with the received ones. Callers pass Length - 2, so a 28-byte block is checked over
    ''' bytes 0 to 25 against bytes 26 and 27, and blocks of 2 bytes or fewer fail.
    ''' </summary>
    Private Function CRCCheck16(ByRef Data() As Byte, ByVal intPtr As Integer) As Boolean

        ' \\ CRC is two bytes at end of message at intPtr & intPtr + 1, so intPtr + 1 + 1 must be <= Data.length
        ' \\    intPrt + 2 <= Data.length,  therefore  length - intPtr >= 2
        If intPtr <= 0 Or (Data.Length - intPtr < 2) Then Return False

        ' Working on a copy leaves the caller's array untouched whatever GenCRC16 does to its
        ' argument.
        Dim tmpData(intPtr - 1) As Byte
        Array.Copy(Data, 0, tmpData, 0, tmpData.Length)
        GenCRC16(tmpData)

        Return tmpData(tmpData.Length - 2) = Data(intPtr) And tmpData(tmpData.Length - 1) = Data(intPtr + 1)

    End Function    '\\ Private Function CRCCheck16

    ''' <summary>
    ''' One-byte form of CRCCheck16: the check byte is at intPtr, so at least intPtr+1 bytes are
    ''' needed, and GenCRC8's last byte on the copy must equal it.
    ''' </summary>
    Private Function CRCCheck8(ByRef Data() As Byte, ByVal intPtr As Integer) As Boolean

        If intPtr <= 0 Or (Data.Length - intPtr < 1) Then Return False

        Dim tmpData(intPtr - 1) As Byte
        Array.Copy(Data, 0, tmpData, 0, tmpData.Length)
        GenCRC8(tmpData)

        Return tmpData(tmpData.Length - 1) = Data(intPtr)

    End Function    '\\Private Function CRCCheck8

    ''' <summary>
    ''' Reads a two-carrier 4FSK ACK frame and returns its ACK byte, or -1. Byte 1 must equal the
    ''' CRC8 of byte 0 followed by the two session ID bytes, so the check also depends on the
    ''' current session ID; on a mismatch the bytes get one pass of Reed-Solomon correction and the
    ''' check is repeated. A passing value is shown as a binary and hex status line.
    ''' </summary>
    Public Function DecodeACK4FSKFEC(ByRef intPtr As Integer, ByRef dblI() As Double, ByRef dblQ() As Double, ByRef intScore As Integer) As Integer

        Dim blnEraseMarks As Boolean
        Dim dblFreq(0) As Double

        ' dblFreq starts with one element and is read afterwards as the frame's tone bins by
        ' DecodeFreq2Bytes4FSK.
        objDemodulate.DemodNCar4FSKSymbols(intPtr, dblI, dblQ, 12, dblFreq, 2)

        frmWMInterface.UpdateFrequencyConstellation(dblFreq, intScore)

        Dim objStatus As New Status
        objStatus.ControlName = "lblRcvFrame"

        Dim bytData() As Byte = {}
        ' Bytes come out carrier by carrier, so with one byte per carrier byte 0 is from carrier 0
        ' and byte 1 from carrier 1.
        DecodeFreq2Bytes4FSK(dblFreq, bytData, 2)

        Dim bytSum(2) As Byte
        bytSum(0) = bytData(0)
        ' Session ID split into high and low byte with the mask 65280 (&HFF00) and division by
        ' 256: a session ID of &H1234 gives &H12 and &H34.
        bytSum(1) = CByte((stcConnectedCall.intSessionID And 65280) \ 256)
        bytSum(2) = CByte(stcConnectedCall.intSessionID And 255)
        GenCRC8(bytSum)

        ' GenCRC8 leaves its check byte after the three inputs, at index 3, which is compared with
        ' the received byte 1.
        If bytData(1) <> bytSum(3) Then     ' \\ bytA Sum check failed, so try the forward error correction
            ' The RS4 decoder works on GetChar4's form of the bytes, and GetByte8 turns its result
            ' back before byte 0 is checked again.
            bytData = GetChar4(bytData)
            If objRS4Decode.MaxCorrections <> 4 Then
                objRS4Decode.MaxCorrections = 4
            End If
            bytData = objRS4Decode.RSDecode(bytData, blnEraseMarks)
            bytData = GetByte8(bytData)
            ' Trimming back to three bytes drops the previous check byte, so GenCRC8 runs on the
            ' corrected byte 0 and the unchanged session ID bytes exactly as in the first check.
            ReDim Preserve bytSum(2)
            bytSum(0) = bytData(0)
            GenCRC8(bytSum)
            If bytData(1) <> bytSum(3) Then ' \\ True failure, set error status and return Nothing character
                ' The failure is only shown in states other than Disconnected; -1 is returned in
                ' either case.
                If enmWINMORState <> ConnectionState.Disconnected Then
                    objStatus.Text = "ACK: sumcheck fail"
                    objStatus.BackColor = Color.LightSalmon
                    queTNCStatus.Enqueue(objStatus)
                End If
                Return -1
            End If
        End If

        Dim strT As String = "ACK: "
        Dim intMask As Integer = 128
        ' Builds the binary digits of byte 0, highest bit first, then its hex value: &HA5 gives
        ' "ACK: 10100101  xA5".
        For i As Integer = 0 To 7
            strT &= "01".Substring((bytData(0) And intMask) \ intMask, 1)
            intMask \= 2
        Next i

        strT &= "  x" & "0123456789ABCDEF".Substring((bytData(0) \ 16), 1)
        strT &= "0123456789ABCDEF".Substring((bytData(0) And 15), 1)
        objStatus.Text = strT
        objStatus.BackColor = Color.LightGreen
        queTNCStatus.Enqueue(objStatus)

        objStatus.ControlName = "lblCarriers"
        objStatus.Text = "      | |"
        queTNCStatus.Enqueue(objStatus)

        Return bytData(0)

    End Function    '\\ Public Function DecodeACK4FSKFEC

    ''' <summary>
    ''' Drops every pending half frame, so a half left over from earlier traffic cannot be merged
    ''' with a new one; DecodeConReq4FSK calls it when a connect request is accepted while
    ''' Disconnected or ConnectPending.
    ''' </summary>
    Public Sub ClearCollections()

        cllDataParity.Clear()

    End Sub

    ''' <summary>
    ''' Same frame and check as DecodeACK4FSKFEC, but the returned byte is a control code: 0, 255,
    ''' 170 and 17 get their own status labels and any other value is still returned, labelled as
    ''' unknown. The average 4FSK score is only updated after the check passes, and -1 means both
    ''' checks failed.
    ''' </summary>
    Public Function Decode2Car4FSKControl(ByRef intPtr As Integer, ByRef dblI() As Double, ByRef dblQ() As Double, ByRef intScore As Integer) As Integer

        Dim blnEraseMarks As Boolean
        Dim dblFreq(0) As Double

        objDemodulate.DemodNCar4FSKSymbols(intPtr, dblI, dblQ, 12, dblFreq, 2)

        frmWMInterface.UpdateFrequencyConstellation(dblFreq, intScore)

        Dim bytData() As Byte = {}
        DecodeFreq2Bytes4FSK(dblFreq, bytData, 2)

        Dim bytSum(2) As Byte
        bytSum(0) = bytData(0)
        bytSum(1) = CByte((stcConnectedCall.intSessionID And 65280) \ 256)
        bytSum(2) = CByte(stcConnectedCall.intSessionID And 255)
        GenCRC8(bytSum)

        Dim objStatus As New Status
        ' Failure path mirrors DecodeACK4FSKFEC: RS4 correction on GetChar4's form, back through
        ' GetByte8, then the same CRC8 over byte 0 and the session ID.
        If bytData(1) <> bytSum(3) Then     ' \\ bytA Sum check failed, so try the forward error correction
            bytData = GetChar4(bytData)
            If objRS4Decode.MaxCorrections <> 4 Then
                objRS4Decode.MaxCorrections = 4
            End If
            bytData = objRS4Decode.RSDecode(bytData, blnEraseMarks)
            bytData = GetByte8(bytData)
            ReDim Preserve bytSum(2)
            bytSum(0) = bytData(0)
            GenCRC8(bytSum)
            If bytData(1) <> bytSum(3) Then ' \\ True failure, set error status and return Nothing character
                If enmWINMORState <> ConnectionState.Disconnected Then
                    objStatus.ControlName = "lblRcvFrame"
                    objStatus.Text = "Control: sumcheck fail"
                    objStatus.BackColor = Color.LightSalmon
                    queTNCStatus.Enqueue(objStatus)
                End If
                Return -1
            End If
        End If

        UpdateAvgScore(intAvg4FSKScore, intScore)

        objStatus.ControlName = "lblCarriers"
        objStatus.Text = ""
        queTNCStatus.Enqueue(objStatus)

        objStatus.ControlName = "lblRcvFrame"
        Dim strT As String = ""
        strT &= "0123456789ABCDEF".Substring((bytData(0) \ 16), 1)
        strT &= "0123456789ABCDEF".Substring((bytData(0) And 15), 1)

        Select Case bytData(0)
            Case 0
                objStatus.Text = "IDLE"
            Case 255
                objStatus.Text = "DISCONNECT REQ"
            Case 170
                objStatus.Text = "BREAK"
            Case 17
                objStatus.Text = "ReqLastPSN"
            Case Else
                objStatus.Text = "Unknown control"
        End Select

        If WMCB.WMDebugLog Then WriteDebug("[Decode1Car4FSKControl] " & objStatus.Text)

        objStatus.BackColor = Color.LightGreen
        queTNCStatus.Enqueue(objStatus)

        Return bytData(0)

    End Function

    ''' <summary>
    ''' Decodes a 2- or 8-carrier 4FSK frame whose carriers may hold data blocks or parity blocks.
    ''' Each 48-byte slice is classified by MatchingIDBits: a data block is corrected by
    ''' objRS8Decode to 28 bytes and stored in the packet table if its CRC holds, otherwise parked
    ''' in cllDataParity; a parity block is parked or, with a stored data half, merged and decoded
    ''' by objRS8XDecode. Returns a bit mask of carriers accepted this frame, 0 when blocks were
    ''' recognized but none passed, and -1 when no carrier was recognized or the carrier count is
    ''' unsupported.
    ''' </summary>
    Public Function Decode4FSKData2(ByRef intPtr As Integer, ByRef dblI() As Double, ByRef dblQ() As Double, ByVal IntSymbolLength As Integer, ByVal intNumCar As Integer) As Integer

        Dim blnEraseMarks As Boolean
        ' Stays an empty array for the whole call and is stored as the missing half of a
        ' DataParity entry.
        Dim bytData() As Byte = {}
        Dim bytDataOld() As Byte = Nothing
        Dim bytCarData() As Byte
        Dim dblFreq(0) As Double
        Dim intScore As Integer
        Dim intRetVal As Integer = 0
        Dim intOffset As Integer = 0
        Dim blnTestACK As Boolean = False
        Dim objStatus As New Status

        objStatus.ControlName = "lblCarriers"
        ' Both supported counts demodulate the same way; they differ in the status prefix and in
        ' intOffset, which places their bits in the returned mask. Six spaces put the two carrier
        ' marks where carriers 3 and 4 of an 8-carrier row would appear, matching intOffset 3.
        Select Case intNumCar
            Case 2
                objDemodulate.DemodNCar4FSKSymbols(intPtr, dblI, dblQ, IntSymbolLength, dblFreq, intNumCar)     ' \\ Demodulate the frequency bins from the AFC array
                objStatus.Text = "      "
                intOffset = 3
            Case 8
                objDemodulate.DemodNCar4FSKSymbols(intPtr, dblI, dblQ, IntSymbolLength, dblFreq, intNumCar)     ' \\ Demodulate the frequency bins from the AFC array
                objStatus.Text = ""
                intOffset = 0
            Case Else
                Return -1
        End Select

        frmWMInterface.UpdateFrequencyConstellation(dblFreq, intScore)
        UpdateAvgScore(intAvg4FSKScore, intScore)
        ' All carriers' bytes, carrier-major; 8 carriers of 48 bytes make 384 bytes, which needs
        ' 384*16 = 6144 bins in dblFreq.
        DecodeFreq2Bytes4FSK(dblFreq, bytDataOld, intNumCar)      ' \\ decode the frequencies back to data
        ReDim bytCarData(bytDataOld.Length \ intNumCar - 1)
        For carn As Integer = 0 To intNumCar - 1
            ' Re-dimensioned each pass because the previous carrier's RS result replaced the array
            ' with one of a different length; the copy below needs the full slice length again.
            ReDim bytCarData(bytDataOld.Length \ intNumCar - 1)
            stcSessionStats.intDecodeAttempts += 1
            ' Carrier carn's slice starts at carn times the slice length: carrier 5 of 8 in a
            ' 384-byte buffer starts at 240.
            Array.Copy(bytDataOld, (carn * bytDataOld.Length) \ intNumCar, bytCarData, 0, (bytDataOld.Length \ intNumCar))
            ' Length is tested first with AndAlso, so MatchingIDBits only sees full 48-byte
            ' blocks.
            If bytCarData.Length = 48 AndAlso MatchingIDBits(bytCarData) >= intMATCHINGIDTHRESH Then
                If objRS8Decode.MaxCorrections <> 10 Then
                    objRS8Decode.MaxCorrections = 10
                End If
                blnTestACK = True
                bytCarData = objRS8Decode.RSDecode(bytCarData, blnEraseMarks)
                ' The 48-byte block is expected to come back as 28 bytes, the last two being the
                ' CRC; any other length is logged and the carrier marked failed.
                If bytCarData.Length = 28 Then
                    If CRCCheck16(bytCarData, bytCarData.Length - 2) Then
                        ' The carrier decoded on its own, so any half frame waiting for it is
                        ' stale and removed.
                        If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                        objStatus.Text &= "| "
                        ' The status marks build one two-character cell per carrier: "| " decoded
                        ' alone, "P " decoded with a stored half, "+ " half frame stored, "- "
                        ' rejected or failed.
                        AddToIBPacketsInProcess2(bytCarData, intNumCar)
                        stcSessionStats.intWeakRSDecodes += 1
                        ' One bit per carrier, highest first: with 8 carriers carrier 0 is 128 and
                        ' carrier 7 is 1, so carriers 0 and 5 give 132; with 2 carriers the offset
                        ' 3 makes carrier 0 worth 16 and carrier 1 worth 8.
                        intRetVal = intRetVal Or CInt(Math.Pow(2, 7 - (carn + intOffset)))
                    Else
                        If cllDataParity.Contains(carn.ToString) Then
                            Dim objCIP As DataParity
                            ' Collection.Item returns a copy of the structure, so changes to
                            ' objCIP only take effect when it is removed and added again under the
                            ' same key; Add raises an error on a duplicate key, which is why each
                            ' store removes the key first.
                            objCIP = cllDataParity.Item(carn.ToString)
                            ' A stored entry without a 48-byte parity half holds an earlier data
                            ' half, which the newer one replaces.
                            If objCIP.Parity.Length <> 48 Then
                                ' \\ We've never decoded this carn before, and received Data only, store just the Data portion of collection until we receive the Parity portion
                                WriteDebug("[Decode4FSKData2] No Extended Parity in cllDataParity for carrier " & carn.ToString & " , Add Data only to collection")
                                objCIP.Data = bytCarData
                                objCIP.CN = carn
                                objCIP.Parity = bytData
                                If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                cllDataParity.Add(objCIP, carn.ToString)
                                objStatus.Text &= "+ "
                            ElseIf objCIP.Parity.Length = 48 Then
                                ' \\ We stored the Parity portion earlier, and now have the Data portion for this carn, attempt decode
                                Dim tmpCar(bytCarData.Length + objCIP.Parity.Length - 3) As Byte
                                Array.Copy(bytCarData, 0, tmpCar, 0, bytCarData.Length)
                                Array.Copy(objCIP.Parity, 2, tmpCar, bytCarData.Length, objCIP.Parity.Length - 2)
                                ' The merged block is decoded with a limit of 23 corrections,
                                ' against 10 for a data block alone.
                                If objRS8XDecode.MaxCorrections <> 23 Then
                                    objRS8XDecode.MaxCorrections = 23
                                End If
                                bytCarData = objRS8XDecode.RSDecode(tmpCar, blnEraseMarks)
                                If CRCCheck16(bytCarData, bytCarData.Length - 2) Then
                                    stcSessionStats.intStrongRSDecodes += 1     ' \\ Success Good CRC Decode with extended RS
                                    If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                    objStatus.Text &= "P "
                                    AddToIBPacketsInProcess2(bytCarData, intNumCar)
                                    intRetVal = intRetVal Or CInt(Math.Pow(2, 7 - (carn + intOffset)))
                                Else
                                    ' On a failed merge the entry is left in the collection, so
                                    ' the same parity half can be tried against the next data half
                                    ' for this carrier.
                                    objStatus.Text &= "- "
                                End If
                            Else
                                WMLogs.Exception("[Decode4FSKData2] Parity Length Error objCIP.Parity.length = " & objCIP.Parity.Length.ToString & " for carrier: " & carn.ToString)
                            End If
                        Else
                            ' \\ We've never decoded this carn before, and received Data only, store just the Data portion of collection until we receive the Parity information
                            Dim objCIP As New DataParity
                            objCIP.CN = carn
                            objCIP.Parity = bytData
                            objCIP.Data = bytCarData
                            If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                            cllDataParity.Add(objCIP, carn.ToString)
                            objStatus.Text &= "+ "
                        End If
                    End If
                Else
                    objStatus.Text &= "- "
                    WMLogs.Exception("[Decode4FSKData2]A bytCarData Length Error: Length=" & bytCarData.Length.ToString & " for carrier: " & carn.ToString)
                End If
            ElseIf bytCarData.Length = 48 AndAlso MatchingIDBits(bytCarData) <= 4 Then
                blnTestACK = True
                If cllDataParity.Contains(carn.ToString) Then    ' \\ we've got data on this carn already
                    Dim objCIP As DataParity
                    objCIP = cllDataParity.Item(carn.ToString)
                    ' The stored entry holds only parity, so the newer parity half replaces it.
                    If objCIP.Data.Length <> 28 Then    ' \\ we don't have the Data part on this carn yet, so store the Parity information
                        objCIP.Parity = bytCarData
                        objCIP.Data = bytData
                        objCIP.CN = carn
                        If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                        cllDataParity.Add(objCIP, carn.ToString)
                        objStatus.Text &= "+ "
                        WriteDebug("[Decode4FSKData2] No Data in collection for carrier " & carn.ToString & ", Add Parity to collection")
                    Else
                        ' \\ The Data portion is already in the collection, so lets marge the Eata and Parity and try to decode
                        Dim Car(bytCarData.Length + objCIP.Data.Length - 3) As Byte
                        Array.Copy(objCIP.Data, 0, Car, 0, objCIP.Data.Length)
                        Array.Copy(bytCarData, 2, Car, objCIP.Data.Length, bytCarData.Length - 2)

                        If objRS8XDecode.MaxCorrections <> 23 Then
                            objRS8XDecode.MaxCorrections = 23
                        End If
                        Dim d() As Byte = objRS8XDecode.RSDecode(Car, blnEraseMarks)
                        If CRCCheck16(d, d.Length - 2) Then
                            stcSessionStats.intStrongRSDecodes += 1
                            If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                            objStatus.Text &= "P "
                            AddToIBPacketsInProcess2(d, intNumCar)
                            intRetVal = intRetVal Or CInt(Math.Pow(2, 7 - (carn + intOffset)))
                        Else
                            ' After a failed merge only the new parity half is kept and the stored
                            ' data half is dropped, so the next data half for this carrier will be
                            ' tried against this parity.
                            objCIP.Parity = bytCarData
                            objCIP.CN = carn
                            objCIP.Data = bytData
                            If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                            cllDataParity.Add(objCIP, carn.ToString)
                            objStatus.Text &= "+ "
                            WriteDebug("[Decode4FSKData2] Failed decode of Carrier " & carn.ToString & " with Data in collection and new Parity")
                        End If
                    End If
                Else
                    ' \\ no data on this carn yet, so just stick the parity in the collection and wait for data
                    Dim objCIP As New DataParity
                    objCIP.Parity = bytCarData
                    objCIP.CN = carn
                    objCIP.Data = bytData
                    If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                    cllDataParity.Add(objCIP, carn.ToString)
                    objStatus.Text &= "+ "
                End If
            ElseIf bytCarData.Length <> 48 Then
                WMLogs.Exception("[Decod4FSKData2]B bytCarData Length Error: Length=" & bytCarData.Length.ToString)
                objStatus.Text &= "- "
            Else
                ' A full-length block matching between 5 and 11 ID bits counts as neither half and
                ' is only marked as failed.
                objStatus.Text &= "- "
            End If
        Next carn

        ' Release runs only when at least one carrier passed its CRC in this frame.
        If intRetVal > 0 Then ProcessIBPacketsInProcess2()

        queTNCStatus.Enqueue(objStatus)

        ' Debug hex of the mask; And 240 and And 15 keep both digits within the 16 characters.
        If WMCB.WMDebugLog Then
            If blnTestACK Then
                Dim strT As String = ""
                strT = "0123456789ABCDEF".Substring((intRetVal And 240) \ 16, 1)
                strT &= "0123456789ABCDEF".Substring((intRetVal And 15), 1)
                WriteDebug("[Decode4FSKData2] intACK = " & strT)
            Else
                WriteDebug("[Decode4FSKData2] intACK = -1")
            End If
        End If

        objStatus.ControlName = "lblRcvFrame"
        objStatus.Text = intNumCar.ToString & " Car 4FSK FEC Data"
        If blnTestACK Then
            objStatus.BackColor = Color.LightGreen
            queTNCStatus.Enqueue(objStatus)
            Return intRetVal
        Else
            objStatus.BackColor = Color.LightSalmon
            queTNCStatus.Enqueue(objStatus)
            Return -1
        End If

    End Function    '\\ Public Function Decode4FSKData2

    ''' <summary>
    ''' Short 4FSK data variant without parity halves: each carrier slice passing the ID test gets
    ''' one objRS8Decode pass limited to 2 corrections, and the first 12 bytes of the result are
    ''' CRC-checked and stored. The return value follows the same mask rules as Decode4FSKData2.
    ''' </summary>
    Public Function Decode4FSKDataShort(ByRef intPtr As Integer, ByRef dblI() As Double, ByRef dblQ() As Double, ByVal IntSymbolLength As Integer, ByVal intNumCar As Integer) As Integer

        Dim blnEraseMarks As Boolean
        Dim bytDataOld() As Byte = Nothing
        Dim bytCarData() As Byte
        Dim dblFreq(0) As Double
        Dim intScore As Integer
        Dim intRetVal As Integer = 0
        Dim intOffset As Integer = 0
        Dim blnTestACK As Boolean = False
        Dim objStatus As New Status

        objStatus.ControlName = "lblCarriers"
        Select Case intNumCar
            Case 2
                objDemodulate.DemodNCar4FSKSymbols(intPtr, dblI, dblQ, IntSymbolLength, dblFreq, intNumCar)     ' \\ Demodulate the frequency bins from the AFC array
                objStatus.Text = "      "
                intOffset = 3
            Case 8
                objDemodulate.DemodNCar4FSKSymbols(intPtr, dblI, dblQ, IntSymbolLength, dblFreq, intNumCar)     ' \\ Demodulate the frequency bins from the AFC array
                objStatus.Text = ""
                intOffset = 0
            Case Else
                Return -1
        End Select

        frmWMInterface.UpdateFrequencyConstellation(dblFreq, intScore)
        UpdateAvgScore(intAvg4FSKScore, intScore)
        DecodeFreq2Bytes4FSK(dblFreq, bytDataOld, intNumCar)      ' \\ decode the frequencies back to data
        If objRS8Decode.MaxCorrections <> 2 Then
            objRS8Decode.MaxCorrections = 2
        End If
        ReDim bytCarData(bytDataOld.Length \ intNumCar - 1)

        For carn As Integer = 0 To intNumCar - 1
            ReDim bytCarData(bytDataOld.Length \ intNumCar - 1)
            stcSessionStats.intDecodeAttempts += 1
            Array.Copy(bytDataOld, (carn * bytDataOld.Length) \ intNumCar, bytCarData, 0, (bytDataOld.Length \ intNumCar))
            ' No length test here, so the slice is whatever length the frame supplies;
            ' MatchingIDBits returns 0 for an empty slice, which sends it to the failure mark.
            If MatchingIDBits(bytCarData) >= intMATCHINGIDTHRESH Then
                blnTestACK = True
                bytCarData = objRS8Decode.RSDecode(bytCarData, blnEraseMarks)
                If bytCarData.Length <> 0 Then
                    ' Keeps exactly 12 bytes, padding with zeros if the result is shorter, so the
                    ' CRC covers bytes 0 to 9 against bytes 10 and 11.
                    ReDim Preserve bytCarData(11)
                    If CRCCheck16(bytCarData, bytCarData.Length - 2) Then
                        If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                        objStatus.Text &= "| "
                        AddToIBPacketsInProcess2(bytCarData, intNumCar)
                        stcSessionStats.intWeakRSDecodes += 1
                        intRetVal = intRetVal Or CInt(Math.Pow(2, 7 - (carn + intOffset)))
                    End If
                Else
                    objStatus.Text &= "- "
                    WMLogs.Exception("[Decode4FSKData] bytCarData.length = 0 for carrier: " & carn.ToString)
                End If
            Else
                objStatus.Text &= "- "
            End If
        Next carn

        If intRetVal > 0 Then ProcessIBPacketsInProcess2()

        queTNCStatus.Enqueue(objStatus)

        If WMCB.WMDebugLog Then
            If blnTestACK Then
                Dim strT As String = ""
                strT = "0123456789ABCDEF".Substring((intRetVal And 240) \ 16, 1)
                strT &= "0123456789ABCDEF".Substring((intRetVal And 15), 1)
                WriteDebug("[Decode4FSKDataShort] intACK = " & strT)
            Else
                WriteDebug("[Decode4FSKDataShort] intACK = -1")
            End If
        End If

        objStatus.ControlName = "lblRcvFrame"
        objStatus.Text = intNumCar.ToString & " Car 4FSK FEC Data Short"
        If blnTestACK Then
            objStatus.BackColor = Color.LightGreen
            queTNCStatus.Enqueue(objStatus)
            Return intRetVal
        Else
            objStatus.BackColor = Color.LightSalmon
            queTNCStatus.Enqueue(objStatus)
            Return -1
        End If

    End Function    '\\ Public Function Decode4FSKDataShort

    ''' <summary>
    ''' Decodes a Viterbi-coded 4FSK frame and hands each carrier's payload straight to the
    ''' application through objWMPort.SendData, with no sequencing, packet table or return value. A
    ''' block whose CRC holds is sent without its two CRC bytes; one that fails is still sent,
    ''' wrapped between a &amp;H02 and a &amp;H03 byte, so 20 decoded bytes become 18 payload bytes
    ''' or 20 bytes including the two markers.
    ''' </summary>
    Public Sub DecodeV4FSKFECData(ByRef intPtr As Integer, ByRef dblI() As Double, ByRef dblQ() As Double, ByVal IntSymbolLength As Integer, ByVal intNumCar As Integer)

        Dim blnEraseMarks As Boolean
        Dim bytData() As Byte
        Dim bytDataOld() As Byte = Nothing
        Dim dblFreq(0) As Double
        Dim intScore As Integer
        Dim objStatus As New Status
        Dim intOffset As Integer

        objStatus.ControlName = "lblCarriers"
        Select Case intNumCar
            Case 2
                objDemodulate.DemodNCar4FSKSymbols(intPtr, dblI, dblQ, IntSymbolLength, dblFreq, intNumCar)     ' \\ Demodulate the frequency bins from the AFC array
                objStatus.Text = "      "
                intOffset = 3
            Case 8
                objDemodulate.DemodNCar4FSKSymbols(intPtr, dblI, dblQ, IntSymbolLength, dblFreq, intNumCar)     ' \\ Demodulate the frequency bins from the AFC array
                objStatus.Text = ""
                intOffset = 0
            Case Else
                Return
        End Select

        frmWMInterface.UpdateFrequencyConstellation(dblFreq, intScore)
        UpdateAvgScore(intAvg4FSKScore, intScore)
        DecodeFreq2BytesV4FSK(dblFreq, bytDataOld, intNumCar)      ' \\ decode the frequencies back to data

        ' A limit of 4 corrections per carrier, set once before the loop since only this shared
        ' object is used here.
        If objRS8Decode.MaxCorrections <> 4 Then
            objRS8Decode.MaxCorrections = 4
        End If

        ReDim bytData(bytDataOld.Length \ intNumCar - 1)
        For carn As Integer = 0 To intNumCar - 1
            ' Re-dimensioned each pass because the RS result replaced bytData; the slice offset
            ' carn*bytData.Length relies on this fresh full-slice length.
            ReDim bytData(bytDataOld.Length \ intNumCar - 1)
            Array.Copy(bytDataOld, carn * bytData.Length, bytData, 0, bytData.Length)
            bytData = objRS8Decode.RSDecode(bytData, blnEraseMarks)
            If bytData.Length <> 0 Then
                If CRCCheck16(bytData, bytData.Length - 2) Then
                    ' Drops the two CRC bytes before delivery.
                    ReDim Preserve bytData(bytData.Length - 3)
                    If WMCB.WMDebugLog Then WriteDebug("[DecodeV4FSKFECData] " & bytData.Length.ToString & " Corrected FEC bytes to application")
                    objWMPort.SendData(bytData)
                Else    ' \\ failed, so sent to application with markers
                    ReDim Preserve bytData(bytData.Length - 3)
                    Dim bytTemp(bytData.Length + 1) As Byte
                    Array.Copy(bytData, 0, bytTemp, 1, bytData.Length)
                    bytTemp(0) = &H2
                    bytTemp(bytTemp.Length - 1) = &H3
                    If WMCB.WMDebugLog Then WriteDebug("[DecodeV4FSKFECData] " & bytTemp.Length.ToString & " FEC Bytes with marked errors to application")
                    objWMPort.SendData(bytTemp)
                End If
            Else
                objStatus.Text &= "- "
                WMLogs.Exception("[DecodeV4FSKFECData] bytCarData.length = 0 for carrier: " & carn.ToString)
            End If
        Next carn
        queTNCStatus.Enqueue(objStatus)

    End Sub     '\\ Public Sub DecodeV4FSKFECData

    ''' <summary>
    ''' Decodes a 2- or 8-carrier frame that is 4PSK or, when the magnitudes show two levels, 8QAM.
    ''' It builds per-symbol magnitude thresholds, decides blnQAMDetect, splits the interleaved
    ''' symbols by carrier and runs each through Viterbi4PSK8QAMDecode to get a 48-byte block.
    ''' Blocks are then handled as in Decode4FSKData2, with a 40-byte data half, 4 first-pass
    ''' corrections and an 86-byte merged block; returns the carrier mask, 0 or -1, and -1 after any
    ''' exception.
    ''' </summary>
    Public Function DecodeV4PSK8QAMData(ByRef intPtr As Integer, ByRef dblI() As Double, ByRef dblQ() As Double, ByVal IntSymbolLength As Integer, ByVal intNumCar As Integer) As Integer

        ' intT records how far the method got and is written to the exception log by the Catch; it
        ' has no effect on decoding.
        Dim intT As Integer = -1
        Dim blnEraseMarks As Boolean
        Dim bytParity() As Byte = {}

        Try

            Dim dblPhases() As Double
            Dim dblMag() As Double
            Dim intOffset As Integer
            Dim intRetVal As Integer = 0
            Dim blnTestACK As Boolean = False
            Dim objStatus As New Status
            With objStatus
                .ControlName = "lblCarriers"
            End With

            ReDim dblPhases(0), dblMag(0)
            Select Case intNumCar
                Case 2
                    objDemodulate.DemodNCarPSKSymbols(intPtr, dblI, dblQ, IntSymbolLength, dblPhases, dblMag, 2)
                    objStatus.Text = "      "
                    intOffset = 3
                Case 8
                    objDemodulate.DemodNCarPSKSymbols(intPtr, dblI, dblQ, IntSymbolLength, dblPhases, dblMag, intMAXSUMS)
                    objStatus.Text = ""
                    intOffset = 0
                Case Else
                    Return -1
            End Select


            intT = 0
            ' The threshold array is re-created for this frame with one entry per demodulated
            ' symbol across all carriers.
            ReDim dblMagThreshold(dblMag.Length - 1)
            Dim blnK As Double = 0.1
            Dim dblThreshAdder(intNumCar - 1) As Double
            For i As Integer = 0 To intNumCar - 1
                ' Each carrier starts at the midpoint between its reference magnitude dblRefMag(i)
                ' and dblRefMag(i)*dblQAMRatio; a reference of 1 and a ratio of 0.5 give 0.75.
                dblThreshAdder(i) = dblRefMag(i) * 0.5 * (1 + dblQAMRatio)
            Next i

            Dim intCtHi As Integer
            Dim intCtLo As Integer
            Dim intCar As Integer
            ' Symbols alternate between carriers, so t1 Mod intNumCar picks the threshold to
            ' track. A symbol above it moves it 10% toward the midpoint implied if the symbol is
            ' on the larger level, one below moves it toward the midpoint implied if it is on the
            ' smaller level. With 0.75 and ratio 0.5, a magnitude of 1.1 gives 0.1*0.825 +
            ' 0.9*0.75 = 0.7575 and a following 0.5 gives 0.75675. A symbol exactly at the
            ' threshold is neither counted nor used.
            For t1 As Integer = 0 To dblMag.Length - 1
                intCar = t1 Mod intNumCar
                If dblMag(t1) > dblThreshAdder(intCar) Then
                    intCtHi += 1
                    dblThreshAdder(intCar) = (blnK * (dblMag(t1)) * 0.5 * (1 + dblQAMRatio)) + (1 - blnK) * dblThreshAdder(intCar)
                ElseIf dblMag(t1) < dblThreshAdder(intCar) Then
                    intCtLo += 1
                    dblThreshAdder(intCar) = (blnK * (dblMag(t1) * (0.5 * (1 + dblQAMRatio) / dblQAMRatio))) + (1 - blnK) * dblThreshAdder(intCar)
                End If
                ' Each symbol records the threshold as it stood after its own update, in the same
                ' index order as dblMag.
                dblMagThreshold(t1) = dblThreshAdder(intCar)
            Next t1
            intT = 1
            ' QAM is assumed only when more than a quarter of the symbols lie above and more than
            ' a quarter below; with 400 symbols both counts must exceed 100. The result goes into
            ' the shared blnQAMDetect and is passed to the Viterbi helper for every carrier.
            blnQAMDetect = (intCtHi > dblMag.Length \ 4) And (intCtLo > dblMag.Length \ 4)

            Dim intScore As Integer
            frmWMInterface.UpdatePhaseConstellation(dblPhases, dblMag, 4, intScore, Not blnQAMDetect)

            If WMCB.WMDebugLog Then WriteDebug("8QAMDetect=" & blnQAMDetect.ToString & "  MinCnt=" & intCtLo.ToString & "   MaxCnt=" & intCtHi.ToString & " SymCnt=" & dblMag.Length.ToString & "  Score=" & intScore.ToString)

            UpdateAvgScore(intAvg4PSKScore, intScore)
            ' Buffers for one carrier's symbols, reused for every carrier; the helper extends only
            ' its own ByVal reference, so their length stays the same between carriers.
            Dim dblLoadPhase(dblPhases.Length \ intNumCar - 1) As Double
            Dim dblLoadMag(dblPhases.Length \ intNumCar - 1) As Double

            Dim bytCarData() As Byte
            For carn As Integer = 0 To intNumCar - 1
                For x As Integer = 0 To dblLoadPhase.Length - 1
                    ' De-interleaves: carrier carn's symbol x sits at intNumCar*x + carn, so
                    ' carrier 3 of 8 at symbol 2 is index 19.
                    dblLoadPhase(x) = dblPhases((intNumCar * x) + carn)
                    dblLoadMag(x) = dblMag((intNumCar * x) + carn)
                Next x

                bytCarData = Viterbi4PSK8QAMDecode(dblLoadPhase, dblLoadMag, carn, intNumCar, blnQAMDetect)

                stcSessionStats.intDecodeAttempts += 1
                intT = 2

                ' Data block path as in Decode4FSKData2, but with 48 bytes corrected to 40 (38
                ' plus CRC) and a limit of 4 corrections.
                If bytCarData.Length = 48 AndAlso MatchingIDBits(bytCarData) >= intMATCHINGIDTHRESH Then
                    intT = 3
                    blnTestACK = True
                    If objRS8Decode.MaxCorrections <> 4 Then
                        objRS8Decode.MaxCorrections = 4
                    End If
                    bytCarData = objRS8Decode.RSDecode(bytCarData, blnEraseMarks)
                    intT = 4
                    If bytCarData.Length = 40 Then
                        intT = 5
                        If CRCCheck16(bytCarData, bytCarData.Length - 2) Then
                            intT = 6
                            stcSessionStats.intWeakRSDecodes += 1
                            If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                            objStatus.Text &= "| "
                            AddToIBPacketsInProcess2(bytCarData, intNumCar)
                            intRetVal = intRetVal Or CInt(Math.Pow(2, 7 - (carn + intOffset)))

                        Else        'failure of 4 pass decode
                            intT = 7
                            If cllDataParity.Contains(carn.ToString) Then
                                intT = 8
                                'we've got data on this carrier already
                                Dim objCIP As DataParity
                                objCIP = cllDataParity.Item(carn.ToString)
                                If objCIP.Parity.Length <> 48 Then
                                    intT = 9
                                    'we don't have the Parity part on this carrier yet, so store the Data
                                    objCIP.Data = bytCarData
                                    objCIP.CN = carn
                                    objCIP.Parity = bytParity
                                    If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                    cllDataParity.Add(objCIP, carn.ToString)
                                    objStatus.Text &= "+ "
                                Else
                                    intT = 10
                                    'The Parity portion is already in the collection, so lets marge the Data and Parity and try to decode
                                    Dim bytCar(bytCarData.Length + objCIP.Parity.Length - 3) As Byte
                                    Array.Copy(bytCarData, 0, bytCar, 0, bytCarData.Length)
                                    intT = 11
                                    Array.Copy(objCIP.Parity, 2, bytCar, bytCarData.Length, objCIP.Parity.Length - 2)
                                    If objRS8XDecode.MaxCorrections <> 23 Then
                                        objRS8XDecode.MaxCorrections = 23
                                    End If
                                    bytCarData = objRS8XDecode.RSDecode(bytCar, blnEraseMarks)
                                    intT = 12
                                    If CRCCheck16(bytCarData, bytCarData.Length - 2) Then
                                        intT = 13
                                        stcSessionStats.intStrongRSDecodes += 1
                                        If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                        objStatus.Text &= "P "
                                        AddToIBPacketsInProcess2(bytCarData, intNumCar)
                                        intRetVal = intRetVal Or CInt(Math.Pow(2, 7 - (carn + intOffset)))
                                    Else
                                        intT = 14
                                        objStatus.Text &= "- "
                                    End If
                                End If

                            Else
                                intT = 15
                                'we've never decoded this carrier before, and received Data only, store just the Data portion of collection until we receive the Parity information
                                Dim objCIP As New DataParity
                                objCIP.CN = carn
                                objCIP.Parity = bytParity
                                objCIP.Data = bytCarData
                                If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                cllDataParity.Add(objCIP, carn.ToString)
                                objStatus.Text &= "+ "
                            End If
                        End If
                    Else
                        WMLogs.Exception("[DecodeV4PSK8QAM]A bytCarData Length Error: Length=" & bytCarData.Length.ToString & "  intT=" & intT.ToString)
                    End If
                ElseIf bytCarData.Length = 48 AndAlso MatchingIDBits(bytCarData) <= 4 Then
                    intT = 20
                    blnTestACK = True
                    'got Parity, but no data!  Check for the Data part in collection
                    If cllDataParity.Contains(carn.ToString) Then    'we've got data on this carrier already
                        intT = 21
                        Dim objCIP As DataParity
                        objCIP = cllDataParity.Item(carn.ToString)
                        ' A stored entry without a 40-byte data half holds only parity, which the
                        ' new parity replaces.
                        If objCIP.Data.Length <> 40 Then
                            intT = 22
                            'we don't have the Data part on this carrier yet, so store the Parity information
                            objCIP.Parity = bytCarData
                            objCIP.Data = bytParity
                            objCIP.CN = carn
                            If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                            cllDataParity.Add(objCIP, carn.ToString)
                            objStatus.Text &= "+ "
                        Else
                            intT = 23
                            'The Data portion is already in the collection, so lets marge the Eata and Parity and try to decode
                            Dim bytCar(bytCarData.Length + objCIP.Data.Length - 3) As Byte
                            Array.Copy(objCIP.Data, 0, bytCar, 0, objCIP.Data.Length)
                            Array.Copy(bytCarData, 2, bytCar, objCIP.Data.Length, bytCarData.Length - 2)
                            If objRS8XDecode.MaxCorrections <> 23 Then
                                objRS8XDecode.MaxCorrections = 23
                            End If
                            Dim bytC() As Byte = objRS8XDecode.RSDecode(bytCar, blnEraseMarks)
                            If CRCCheck16(bytC, bytC.Length - 2) Then
                                intT = 24
                                stcSessionStats.intStrongRSDecodes += 1
                                If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                objStatus.Text &= "P "
                                AddToIBPacketsInProcess2(bytC, intNumCar)
                                intRetVal = intRetVal Or CInt(Math.Pow(2, 7 - (carn + intOffset)))
                            Else
                                intT = 25
                                objCIP.Parity = bytCarData
                                objCIP.CN = carn
                                objCIP.Data = bytParity
                                If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                cllDataParity.Add(objCIP, carn.ToString)
                                objStatus.Text &= "+ "
                            End If
                        End If
                    Else
                        intT = 26
                        'no data on this carrier yet, so just stick the parity in the collection and wait for data
                        Dim objCIP As New DataParity
                        objCIP.Parity = bytCarData
                        objCIP.CN = carn
                        objCIP.Data = bytParity
                        If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                        cllDataParity.Add(objCIP, carn.ToString)
                        objStatus.Text &= "+ "
                    End If
                ElseIf bytCarData.Length <> 48 Then
                    intT = 27
                    WMLogs.Exception("[DecodeV4PSK8QAM]B bytCarData Length Error: Length=" & bytCarData.Length.ToString & "  intT=" & intT.ToString)
                    objStatus.Text &= "- "
                Else
                    objStatus.Text &= "- "
                End If
            Next carn

            If intRetVal > 0 Then ProcessIBPacketsInProcess2()

            queTNCStatus.Enqueue(objStatus)

            If WMCB.WMDebugLog Then
                If blnTestACK Then
                    Dim strT As String = ""
                    ' The mask never exceeds 255, so intRetVal \ 16 stays a single hex digit.
                    strT &= "0123456789ABCDEF".Substring((intRetVal \ 16), 1)
                    strT &= "0123456789ABCDEF".Substring((intRetVal And 15), 1)
                    WriteDebug("[DecodeV4PSK8QAMData] intACK = " & strT)

                Else
                    WriteDebug("[DecodeV4PSK8QAMData] intACK = -1")
                End If
            End If

            objStatus.ControlName = "lblRcvFrame"
            If blnQAMDetect Then
                objStatus.Text = intNumCar.ToString & " Car V8QAM FEC Data"
            Else
                objStatus.Text = intNumCar.ToString & " Car V4PSK FEC Data"
            End If
            If blnTestACK Then
                objStatus.BackColor = Color.LightGreen
                queTNCStatus.Enqueue(objStatus)
                Return intRetVal
            Else
                objStatus.BackColor = Color.LightSalmon
                queTNCStatus.Enqueue(objStatus)
                Return -1
            End If
        Catch ex As Exception
            WMLogs.Exception("[DecodeV4PSK8QAMData] intT=" & intT.ToString & "  Err:  " & ex.ToString)
            Return -1
        End Try

    End Function    '\\Public Function DecodeV4PSK8QAMData

    ''' <summary>
    ''' Same flow as DecodeV4PSK8QAMData for 8PSK or 16QAM: each carrier's Viterbi8PSK16QAMDecode
    ''' result must be 94 bytes and is corrected with up to 8 errors to a 78-byte data half, and a
    ''' merged data-plus-parity block is allowed 46 corrections.
    ''' </summary>
    Public Function DecodeV8PSK16QAMData(ByRef intPtr As Integer, ByRef dblI() As Double, ByRef dblQ() As Double, ByVal IntSymbolLength As Integer, ByVal intNumCar As Integer) As Integer

        Dim intT As Integer = 0
        Dim blnEraseMarks As Boolean
        Dim bytParity() As Byte = {}

        Try

            Dim dblPhases() As Double
            Dim dblMag() As Double
            Dim intOffset As Integer
            Dim intRetVal As Integer = 0
            Dim blnTestACK As Boolean = False
            Dim objStatus As New Status
            objStatus.ControlName = "lblCarriers"
            ReDim dblPhases(0), dblMag(0)
            Select Case intNumCar
                Case 2
                    objDemodulate.DemodNCarPSKSymbols(intPtr, dblI, dblQ, IntSymbolLength, dblPhases, dblMag, 2)
                    objStatus.Text = "      "
                    intOffset = 3
                Case 8
                    objDemodulate.DemodNCarPSKSymbols(intPtr, dblI, dblQ, IntSymbolLength, dblPhases, dblMag, intMAXSUMS)
                    objStatus.Text = ""
                    intOffset = 0
                Case Else
                    Return -1
            End Select

            ' Same adaptive two-level threshold as the 4PSK decoder; dblMagThreshold must be
            ' filled before Viterbi8PSK16QAMDecode reads it inside the carrier loop.
            ReDim dblMagThreshold(dblMag.Length - 1)
            Dim blnK As Double = 0.1
            Dim dblThreshAdder(intNumCar - 1) As Double
            For i As Integer = 0 To intNumCar - 1
                dblThreshAdder(i) = dblRefMag(i) * 0.5 * (1 + dblQAMRatio)
            Next i

            Dim intCtHi As Integer
            Dim intCtLo As Integer
            Dim intCar As Integer
            For t1 As Integer = 0 To dblMag.Length - 1
                intCar = t1 Mod intNumCar
                If dblMag(t1) > dblThreshAdder(intCar) Then
                    intCtHi += 1
                    dblThreshAdder(intCar) = (blnK * (dblMag(t1)) * 0.5 * (1 + dblQAMRatio)) + (1 - blnK) * dblThreshAdder(intCar)
                ElseIf dblMag(t1) < dblThreshAdder(intCar) Then
                    intCtLo += 1
                    dblThreshAdder(intCar) = (blnK * (dblMag(t1) * (0.5 * (1 + dblQAMRatio) / dblQAMRatio))) + (1 - blnK) * dblThreshAdder(intCar)
                End If
                dblMagThreshold(t1) = dblThreshAdder(intCar)
            Next t1

            blnQAMDetect = (intCtHi > dblMag.Length \ 4) And (intCtLo > dblMag.Length \ 4)

            Dim intScore As Integer
            frmWMInterface.UpdatePhaseConstellation(dblPhases, dblMag, 8, intScore, Not blnQAMDetect)       ' \\ 16PSK Score approximation, QAM score is too low
            If WMCB.WMDebugLog Then WriteDebug("16QAMDetect=" & blnQAMDetect.ToString & "  MinCnt=" & intCtLo.ToString & "   MaxCnt=" & intCtHi.ToString & " SymCnt=" & dblMag.Length.ToString & "  Score=" & intScore.ToString)
            UpdateAvgScore(intAvg8PSKScore, intScore)
            Dim dblLoadPhase(dblPhases.Length \ intNumCar - 1) As Double
            Dim dblLoadMag(dblPhases.Length \ intNumCar - 1) As Double

            Dim bytCarData() As Byte
            For carn As Integer = 0 To intNumCar - 1
                For x As Integer = 0 To dblLoadPhase.Length - 1
                    dblLoadPhase(x) = dblPhases((intNumCar * x) + carn)
                    dblLoadMag(x) = dblMag((intNumCar * x) + carn)
                Next x

                bytCarData = Viterbi8PSK16QAMDecode(dblLoadPhase, dblLoadMag, carn, intNumCar, blnQAMDetect)
                stcSessionStats.intDecodeAttempts += 1

                If bytCarData.Length = 94 AndAlso MatchingIDBits(bytCarData) >= intMATCHINGIDTHRESH Then
                    intT = 10
                    blnTestACK = True
                    If objRS8Decode.MaxCorrections <> 8 Then
                        objRS8Decode.MaxCorrections = 8
                    End If
                    bytCarData = objRS8Decode.RSDecode(bytCarData, blnEraseMarks)
                    intT = 11
                    If bytCarData.Length = 78 Then
                        intT = 12
                        If CRCCheck16(bytCarData, bytCarData.Length - 2) Then
                            intT = 13
                            stcSessionStats.intWeakRSDecodes += 1
                            If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                            objStatus.Text &= "| "
                            AddToIBPacketsInProcess2(bytCarData, intNumCar)
                            intRetVal = intRetVal Or CInt(Math.Pow(2, 7 - (carn + intOffset)))
                            intT = 14
                        Else        'failure of 4 pass decode
                            intT = 15
                            If cllDataParity.Contains(carn.ToString) Then
                                intT = 16
                                'we've got data on this carrier already
                                Dim objCIP As DataParity
                                objCIP = cllDataParity.Item(carn.ToString)
                                ' A stored entry holding a 94-byte parity half can be merged with
                                ' this data half; otherwise the data half replaces what was
                                ' stored.
                                If objCIP.Parity.Length <> 94 Then
                                    intT = 17
                                    'we don't have the Parity part on this carrier yet, so store the Data
                                    objCIP.Data = bytCarData
                                    objCIP.CN = carn
                                    objCIP.Parity = bytParity
                                    If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                    cllDataParity.Add(objCIP, carn.ToString)
                                    objStatus.Text &= "+ "
                                Else
                                    intT = 18
                                    'The Parity portion is already in the collection, so lets marge the Data and Parity and try to decode
                                    Dim bytCar(bytCarData.Length + objCIP.Parity.Length - 3) As Byte
                                    Array.Copy(bytCarData, 0, bytCar, 0, bytCarData.Length)
                                    intT = 19
                                    Array.Copy(objCIP.Parity, 2, bytCar, bytCarData.Length, objCIP.Parity.Length - 2)
                                    If objRS8XDecode.MaxCorrections <> 46 Then
                                        objRS8XDecode.MaxCorrections = 46
                                    End If
                                    bytCarData = objRS8XDecode.RSDecode(bytCar, blnEraseMarks)
                                    If CRCCheck16(bytCarData, bytCarData.Length - 2) Then
                                        intT = 20
                                        stcSessionStats.intStrongRSDecodes += 1
                                        If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                        objStatus.Text &= "P "
                                        AddToIBPacketsInProcess2(bytCarData, intNumCar)
                                        intRetVal = intRetVal Or CInt(Math.Pow(2, 7 - (carn + intOffset)))
                                    Else
                                        intT = 21
                                        objStatus.Text &= "- "
                                    End If
                                End If
                            Else
                                intT = 22
                                'we've never decoded this carrier before, and received Data only, store just the Data portion of collection until we receive the Parity information
                                Dim objCIP As New DataParity
                                objCIP.CN = carn
                                objCIP.Parity = bytParity
                                objCIP.Data = bytCarData
                                If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                cllDataParity.Add(objCIP, carn.ToString)
                                objStatus.Text &= "+ "
                            End If
                        End If
                    Else
                        WMLogs.Exception("[DecodeV8PSK16QAM]A bytCarData Length Error: Length=" & bytCarData.Length.ToString & "  intT=" & intT.ToString)
                        objStatus.Text &= "- "
                    End If
                ElseIf bytCarData.Length = 94 AndAlso MatchingIDBits(bytCarData) <= 4 Then
                    intT = 30
                    blnTestACK = True
                    'got Parity, but no data!  Check for the Data part in collection
                    If cllDataParity.Contains(carn.ToString) Then    'we've got data on this carrier already
                        intT = 31
                        Dim objCIP As DataParity
                        objCIP = cllDataParity.Item(carn.ToString)
                        ' A stored entry without a 78-byte data half holds only parity, which the
                        ' new parity replaces.
                        If objCIP.Data.Length <> 78 Then
                            intT = 32
                            'we don't have the Data part on this carrier yet, so store the Parity information
                            objCIP.Parity = bytCarData
                            objCIP.Data = bytParity
                            objCIP.CN = carn
                            If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                            cllDataParity.Add(objCIP, carn.ToString)
                            objStatus.Text &= "+ "
                        Else
                            intT = 33
                            'The Data portion is already in the collection, so lets marge the Eata and Parity and try to decode
                            Dim bytCar(bytCarData.Length + objCIP.Data.Length - 3) As Byte
                            Array.Copy(objCIP.Data, 0, bytCar, 0, objCIP.Data.Length)
                            intT = 34
                            Array.Copy(bytCarData, 2, bytCar, objCIP.Data.Length, bytCarData.Length - 2)
                            If objRS8XDecode.MaxCorrections <> 46 Then
                                objRS8XDecode.MaxCorrections = 46
                            End If
                            intT = 35
                            Dim bytC() As Byte = objRS8XDecode.RSDecode(bytCar, blnEraseMarks)
                            If CRCCheck16(bytC, bytC.Length - 2) Then
                                intT = 36
                                stcSessionStats.intStrongRSDecodes += 1
                                If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                objStatus.Text &= "P "
                                AddToIBPacketsInProcess2(bytC, intNumCar)
                                intRetVal = intRetVal Or CInt(Math.Pow(2, 7 - (carn + intOffset)))
                            Else
                                intT = 37
                                objCIP.Parity = bytCarData
                                objCIP.CN = carn
                                objCIP.Data = bytParity
                                If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                cllDataParity.Add(objCIP, carn.ToString)
                                objStatus.Text &= "+ "
                            End If
                        End If
                    Else
                        intT = 38
                        'no data on this carrier yet, so just stick the parity in the collection and wait for data
                        Dim objCIP As New DataParity
                        objCIP.Parity = bytCarData
                        objCIP.CN = carn
                        objCIP.Data = bytParity
                        If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                        cllDataParity.Add(objCIP, carn.ToString)
                        objStatus.Text &= "+ "
                    End If
                ElseIf bytCarData.Length <> 94 Then
                    WMLogs.Exception("[DecodeV8PSK16QAM]B bytCarData Length Error: Length=" & bytCarData.Length.ToString & "  intT=" & intT.ToString)
                    objStatus.Text &= "- "
                Else
                    intT = 39
                    objStatus.Text &= "- "
                End If
            Next carn

            If intRetVal > 0 Then ProcessIBPacketsInProcess2()


            queTNCStatus.Enqueue(objStatus)

            If WMCB.WMDebugLog Then
                If blnTestACK Then
                    Dim strT As String = ""
                    strT &= "0123456789ABCDEF".Substring((intRetVal \ 16), 1)
                    strT &= "0123456789ABCDEF".Substring((intRetVal And 15), 1)
                    WriteDebug("[DecodeV8PSK16QAMData] intACK = " & strT)
                Else
                    WriteDebug("[DecodeV8PSK16QAMData] intACK = -1")
                End If
            End If

            objStatus.ControlName = "lblRcvFrame"
            If blnQAMDetect Then
                objStatus.Text = intNumCar.ToString & " Car V16QAM FEC Data"
            Else
                objStatus.Text = intNumCar.ToString & " Car V8PSK FEC Data"
            End If

            If blnTestACK Then
                objStatus.BackColor = Color.LightGreen
                queTNCStatus.Enqueue(objStatus)
                Return intRetVal
            Else
                objStatus.BackColor = Color.LightSalmon
                queTNCStatus.Enqueue(objStatus)
                Return -1
            End If
        Catch ex As Exception
            WMLogs.Exception("[DecodeV8PSK16QAMData] intT=" & intT.ToString & "  Err:  " & ex.ToString)
            Return -1
        End Try

    End Function    '\\ Public function DecodeV8PSK16QAMData

    ''' <summary>
    ''' 16PSK or 32QAM version of the same flow: carriers must give 140-byte blocks, corrected with
    ''' up to 13 errors to a 114-byte data half, and a merged block of 114 + 138 = 252 bytes is
    ''' allowed 69 corrections.
    ''' </summary>
    Public Function DecodeV16PSK32QAMData(ByRef intPtr As Integer, ByRef dblI() As Double, ByRef dblQ() As Double, ByVal IntSymbolLength As Integer, ByVal intNumCar As Integer) As Integer

        Dim intT As Integer = 0
        Dim blnEraseMarks As Boolean
        Dim bytParity() As Byte = {}

        Try

            Dim dblFreq() As Double
            Dim dblMag() As Double
            Dim intOffset As Integer
            Dim intRetVal As Integer = 0
            Dim blnTestACK As Boolean = False
            Dim objStatus As New Status
            objStatus.ControlName = "lblCarriers"

            ReDim dblFreq(0), dblMag(0)
            Select Case intNumCar
                Case 2
                    objDemodulate.DemodNCarPSKSymbols(intPtr, dblI, dblQ, IntSymbolLength, dblFreq, dblMag, 2)
                    objStatus.Text = "      "
                    intOffset = 3
                Case 8
                    objDemodulate.DemodNCarPSKSymbols(intPtr, dblI, dblQ, IntSymbolLength, dblFreq, dblMag, intMAXSUMS)
                    objStatus.Text = ""
                    intOffset = 0
                Case Else
                    Return -1
            End Select

            ReDim dblMagThreshold(dblMag.Length - 1)
            Dim blnK As Double = 0.1
            Dim dblThreshAdder(intNumCar - 1) As Double
            For i As Integer = 0 To intNumCar - 1
                dblThreshAdder(i) = dblRefMag(i) * 0.5 * (1 + dblQAMRatio)
            Next i

            intT = 1
            Dim intCtHi As Integer
            Dim intCtLo As Integer
            Dim intCar As Integer
            For t1 As Integer = 0 To dblMag.Length - 1
                intCar = t1 Mod intNumCar
                If dblMag(t1) > dblThreshAdder(intCar) Then
                    intCtHi += 1
                    dblThreshAdder(intCar) = (blnK * (dblMag(t1)) * 0.5 * (1 + dblQAMRatio)) + (1 - blnK) * dblThreshAdder(intCar)
                ElseIf dblMag(t1) < dblThreshAdder(intCar) Then
                    intCtLo += 1
                    dblThreshAdder(intCar) = (blnK * (dblMag(t1) * (0.5 * (1 + dblQAMRatio) / dblQAMRatio))) + (1 - blnK) * dblThreshAdder(intCar)
                End If
                dblMagThreshold(t1) = dblThreshAdder(intCar)
            Next t1
            blnQAMDetect = (intCtHi > dblMag.Length \ 4) And (intCtLo > dblMag.Length \ 4)

            Dim intScore As Integer
            frmWMInterface.UpdatePhaseConstellation(dblFreq, dblMag, 16, intScore, Not blnQAMDetect)
            If WMCB.WMDebugLog Then WriteDebug("32QAMDetect=" & blnQAMDetect.ToString & "  MinCnt=" & intCtLo.ToString & "   MaxCnt=" & intCtHi.ToString & " SymCnt=" & dblMag.Length.ToString & "  Score=" & intScore.ToString)
            UpdateAvgScore(intAvg16PSKScore, intScore)

            ' The limit is set before the carrier loop and checked again inside it; either way
            ' every carrier decodes with 13.
            If objRS8Decode.MaxCorrections <> 13 Then
                objRS8Decode.MaxCorrections = 13
            End If
            Dim dblLoadPhase(dblFreq.Length \ intNumCar - 1) As Double
            Dim dblLoadMag(dblFreq.Length \ intNumCar - 1) As Double

            Dim bytCarData() As Byte
            For carn As Integer = 0 To intNumCar - 1
                For x As Integer = 0 To dblLoadPhase.Length - 1
                    ' dblFreq holds the phases filled by DemodNCarPSKSymbols in the same slot the
                    ' other PSK decoders call dblPhases, interleaved by carrier.
                    dblLoadPhase(x) = dblFreq((intNumCar * x) + carn)
                    dblLoadMag(x) = dblMag((intNumCar * x + carn))
                Next x

                intT = 2
                bytCarData = Viterbi16PSK32QAMDecode(dblLoadPhase, dblLoadMag, carn, intNumCar, blnQAMDetect)
                stcSessionStats.intDecodeAttempts += 1
                intT = 3

                If bytCarData.Length = 140 AndAlso MatchingIDBits(bytCarData) >= intMATCHINGIDTHRESH Then
                    intT = 5
                    blnTestACK = True
                    If objRS8Decode.MaxCorrections <> 13 Then
                        objRS8Decode.MaxCorrections = 13
                    End If
                    bytCarData = objRS8Decode.RSDecode(bytCarData, blnEraseMarks)
                    intT = 6
                    If bytCarData.Length = 114 Then
                        intT = 7
                        If CRCCheck16(bytCarData, bytCarData.Length - 2) Then
                            intT = 8
                            stcSessionStats.intWeakRSDecodes += 1
                            If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                            objStatus.Text &= "| "
                            AddToIBPacketsInProcess2(bytCarData, intNumCar)
                            intRetVal = intRetVal Or CInt(Math.Pow(2, 7 - (carn + intOffset)))
                        Else        'failure of 4 pass decode
                            intT = 9
                            If cllDataParity.Contains(carn.ToString) Then
                                intT = 10
                                'we've got data on this carrier already
                                Dim objCIP As DataParity
                                objCIP = cllDataParity.Item(carn.ToString)
                                If objCIP.Parity.Length <> 140 Then
                                    intT = 11
                                    'we don't have the Parity part on this carrier yet, so store the Data
                                    objCIP.Data = bytCarData
                                    objCIP.CN = carn
                                    objCIP.Parity = bytParity
                                    If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                    cllDataParity.Add(objCIP, carn.ToString)
                                    objStatus.Text &= "+ "
                                Else
                                    intT = 12
                                    'The Parity portion is already in the collection, so lets marge the Data and Parity and try to decode
                                    Dim bytCar(bytCarData.Length + objCIP.Parity.Length - 3) As Byte
                                    Array.Copy(bytCarData, 0, bytCar, 0, bytCarData.Length)
                                    Array.Copy(objCIP.Parity, 2, bytCar, bytCarData.Length, objCIP.Parity.Length - 2)
                                    If objRS8XDecode.MaxCorrections <> 69 Then
                                        objRS8XDecode.MaxCorrections = 69
                                    End If
                                    Dim tmpCarrierData() As Byte
                                    tmpCarrierData = objRS8XDecode.RSDecode(bytCar, blnEraseMarks)
                                    If CRCCheck16(tmpCarrierData, tmpCarrierData.Length - 2) Then
                                        intT = 13
                                        stcSessionStats.intStrongRSDecodes += 1
                                        If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                        objStatus.Text &= "P "
                                        AddToIBPacketsInProcess2(tmpCarrierData, intNumCar)
                                        intRetVal = intRetVal Or CInt(Math.Pow(2, 7 - (carn + intOffset)))
                                    Else
                                        intT = 14
                                        objStatus.Text &= "- "
                                    End If
                                End If
                            Else
                                intT = 15
                                'we've never decoded this carrier before, and received Data only, store just the Data portion of collection until we receive the Parity information
                                Dim objCIP As New DataParity
                                objCIP.CN = carn
                                objCIP.Parity = bytParity
                                objCIP.Data = bytCarData
                                If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                cllDataParity.Add(objCIP, carn.ToString)
                                objStatus.Text &= "+ "
                            End If
                        End If
                    Else
                        WMLogs.Exception("[DecodeV16PSK32QAM]A bytCarData Length Error: Length=" & bytCarData.Length.ToString & "  intT=" & intT.ToString)
                    End If
                ElseIf bytCarData.Length = 140 AndAlso MatchingIDBits(bytCarData) <= 4 Then
                    intT = 20
                    blnTestACK = True
                    'got Parity, but no data!  Check for the Data part in collection
                    If cllDataParity.Contains(carn.ToString) Then    'we've got data on this carrier already
                        intT = 21
                        Dim objCIP As DataParity
                        objCIP = cllDataParity.Item(carn.ToString)
                        ' A stored entry without a 114-byte data half holds only parity, which the
                        ' new parity replaces.
                        If objCIP.Data.Length <> 114 Then
                            intT = 22
                            'we don't have the Data part on this carrier yet, so store the Parity information
                            objCIP.Parity = bytCarData
                            objCIP.Data = bytParity
                            objCIP.CN = carn
                            If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                            cllDataParity.Add(objCIP, carn.ToString)
                            objStatus.Text &= "+ "
                        Else
                            intT = 23
                            'The Data portion is already in the collection, so lets marge the Eata and Parity and try to decode
                            Dim bytCar(bytCarData.Length + objCIP.Data.Length - 3) As Byte
                            Array.Copy(objCIP.Data, 0, bytCar, 0, objCIP.Data.Length)
                            intT = 24
                            Array.Copy(bytCarData, 2, bytCar, objCIP.Data.Length, bytCarData.Length - 2)
                            If objRS8XDecode.MaxCorrections <> 69 Then
                                objRS8XDecode.MaxCorrections = 69
                            End If
                            Dim bytC() As Byte = objRS8XDecode.RSDecode(bytCar, blnEraseMarks)
                            intT = 25
                            If CRCCheck16(bytC, bytC.Length - 2) Then
                                intT = 26
                                stcSessionStats.intStrongRSDecodes += 1
                                If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                objStatus.Text &= "P "
                                AddToIBPacketsInProcess2(bytC, intNumCar)
                                intRetVal = intRetVal Or CInt(Math.Pow(2, 7 - (carn + intOffset)))
                            Else
                                intT = 27
                                objCIP.Parity = bytCarData
                                objCIP.CN = carn
                                objCIP.Data = bytParity
                                If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                                cllDataParity.Add(objCIP, carn.ToString)
                                objStatus.Text &= "+ "
                            End If
                        End If
                    Else
                        intT = 28
                        'no data on this carrier yet, so just stick the parity in the collection and wait for data
                        Dim objCIP As New DataParity
                        objCIP.Parity = bytCarData
                        objCIP.CN = carn
                        objCIP.Data = bytParity
                        If cllDataParity.Contains(carn.ToString) Then cllDataParity.Remove(carn.ToString)
                        cllDataParity.Add(objCIP, carn.ToString)
                        objStatus.Text &= "+ "
                    End If
                ElseIf bytCarData.Length <> 140 Then
                    intT = 27
                    WMLogs.Exception("[DecodeV16PSK32QAM]B bytCarData Length Error: Length=" & bytCarData.Length.ToString & "  intT=" & intT.ToString)
                    objStatus.Text &= "- "
                Else
                    objStatus.Text &= "- "
                End If
            Next carn

            If intRetVal > 0 Then ProcessIBPacketsInProcess2()


            queTNCStatus.Enqueue(objStatus)

            If WMCB.WMDebugLog Then
                If blnTestACK Then
                    Dim strT As String = ""
                    strT &= "0123456789ABCDEF".Substring((intRetVal \ 16), 1)
                    strT &= "0123456789ABCDEF".Substring((intRetVal And 15), 1)
                    WriteDebug("[DecodeV16PSK32QAMData] intACK = " & strT)

                Else
                    WriteDebug("[DecodeV16PSK32QAMData] intACK = -1")
                End If
            End If

            objStatus.ControlName = "lblRcvFrame"
            If blnQAMDetect = False Then
                objStatus.Text = intNumCar.ToString & " Car V16PSK FEC Data"
            Else
                objStatus.Text = intNumCar.ToString & " Car V32QAM FEC Data"
            End If
            If blnTestACK Then
                objStatus.BackColor = Color.LightGreen
                queTNCStatus.Enqueue(objStatus)
                Return intRetVal
            Else
                objStatus.BackColor = Color.LightSalmon
                queTNCStatus.Enqueue(objStatus)
                Return -1
            End If
        Catch ex As Exception
            WMLogs.Exception("[DecodeV16PSK32QAMData] intT=" & intT.ToString & "  Err:  " & ex.ToString)
            Return -1
        End Try

    End Function    '\\ Public Function DecodeV16PSK32QAMData

    ''' <summary>
    ''' Decodes a two-carrier 4FSK connect request. After up to 7 RS corrections and a CRC check,
    ''' bytes 0 to 5 give the calling station and bytes 6 to 11 the target. The request is accepted
    ''' only with Listen on and a target equal to MyCallsign with a positive Bandwidth, or found
    ''' among AuxCalls 0 to 9 with a nonzero AuxBW; then intSessionID is derived from both callsigns
    ''' and True is returned. Refused or CRC-failed requests are only shown as monitor lines and
    ''' give False.
    ''' </summary>
    Public Function DecodeConReq4FSK(ByRef intPtr As Integer, ByRef dblI() As Double, ByRef dblQ() As Double, ByRef strConnectingCall As String, ByRef intSessionID As Integer) As Boolean

        Try

            Dim blnEraseMarks As Boolean
            Dim bytData() As Byte = Nothing
            Dim dblFreq(0) As Double
            Dim dblMag(0) As Double
            Dim intScore As Integer
            Dim intRetVal As Integer = 0
            Dim blnTestACK As Boolean = False
            Dim objStatus As New Status

            Dim strToCall As String = ""
            objDemodulate.DemodNCar4FSKSymbols(intPtr, dblI, dblQ, 56, dblFreq, 2)     ' \\ Demodulate the frequency bins from the AFC array
            objStatus.ControlName = "lblCarriers"
            objStatus.Text = ""
            queTNCStatus.Enqueue(objStatus)
            objStatus.ControlName = "lblRcvFrame"
            frmWMInterface.UpdateFrequencyConstellation(dblFreq, intScore)
            UpdateAvgScore(intAvg4FSKScore, intScore)
            DecodeFreq2Bytes4FSK(dblFreq, bytData, 2)
            If objRS8Decode.MaxCorrections <> 7 Then
                objRS8Decode.MaxCorrections = 7
            End If

            ' bytData is replaced by the corrected block; CRCCheck16 then reads the CRC from its
            ' last two bytes.
            bytData = objRS8Decode.RSDecode(bytData, blnEraseMarks)
            If CRCCheck16(bytData, bytData.Length - 2) Then     ' \\ CRC Check good, record call data
                stcTuningStats.intGoodFrameDecode += 1

                Dim bytTo(5) As Byte    ' \\ Target Callsign
                Array.Copy(bytData, 6, bytTo, 0, 6)
                strToCall = DecodeCall(bytTo)

                Dim bytFrom(5) As Byte
                Array.Copy(bytData, 0, bytFrom, 0, 6)
                strConnectingCall = DecodeCall(bytFrom)
                ' The calling station is announced to the host even if the request is refused
                ' further on.
                objWMPort.SendCommand("MONCALL " & strConnectingCall & " ()")
                ' Cleared so the test after the AuxCalls search can tell whether any entry
                ' matched.
                stcConnectedCall.strTargetCallsign = ""

                ' Listen off: the request is shown but refused before any callsign match.
                If Not WMCB.Listen Then
                    objStatus.BackColor = Color.LightCyan
                    objStatus.Text = "Con Req; LISTEN = False"
                    queTNCStatus.Enqueue(objStatus)
                    Return False
                ElseIf strToCall = WMCB.MyCallsign.ToUpper.Trim Then
                    If WMCB.Bandwidth > 0 Then
                        stcConnectedCall.strTargetCallsign = strToCall
                        stcConnectedCall.intSessionBW = WMCB.Bandwidth
                    Else
                        objStatus.BackColor = Color.LightGreen
                        objStatus.Text = "mon: Con Req; " & strConnectingCall & " > " & strToCall
                        queTNCStatus.Enqueue(objStatus)
                        Return False
                    End If
                Else
                    Dim intx As Integer = 0
                    ' Examines AuxCalls indexes 0 to 9, skipping Nothing entries, and stops at the
                    ' first match.
                    Do
                        If Not IsNothing(AuxCalls(intx)) Then
                            If AuxCalls(intx).ToUpper.Trim = strToCall Then
                                stcConnectedCall.strTargetCallsign = strToCall
                                stcConnectedCall.intSessionBW = AuxBW(intx)
                                Exit Do
                            End If
                        End If
                        intx += 1
                    Loop Until intx > 9

                    ' An AuxCalls match whose AuxBW is 0 is refused the same way as no match.
                    If stcConnectedCall.strTargetCallsign = "" Or stcConnectedCall.intSessionBW = 0 Then
                        objStatus.BackColor = Color.LightGreen
                        objStatus.Text = "mon: Con Req; " & strConnectingCall & " > " & strToCall
                        queTNCStatus.Enqueue(objStatus)
                        If WMCB.WMDebugLog Then WriteDebug("[DecodeConReq4FSK] CRC OK, Connect request to: " & strToCall & "   Ignored")
                        Return False
                    End If
                End If


                ' The session ID is the CRC16 of the caller's callsign followed by the target's,
                ' high byte times 256 plus low byte, so it lies between 0 and 65535.
                Dim bytT() As Byte = GetBytes(strConnectingCall & strToCall)
                GenCRC16(bytT)
                intSessionID = (bytT(bytT.Length - 2) * 256) + bytT(bytT.Length - 1)
                objStatus.Text = "Con Req From: " & strConnectingCall
                objStatus.BackColor = Color.LightGreen
                queTNCStatus.Enqueue(objStatus)
                ' Half frames from earlier traffic are dropped only when no session is in
                ' progress.
                If enmWINMORState = ConnectionState.Disconnected Or enmWINMORState = ConnectionState.ConnectPending Then
                    ClearCollections()
                End If
                Return True

            Else        ' \\ CRC Fail, so display the connect request as a Monitor item
                ' The callsigns are still decoded from the failed block for the monitor line, so
                ' they may be garbled; a block shorter than 12 bytes makes the copy raise an
                ' exception, which the Catch turns into False.
                Dim bytTo(5) As Byte
                Array.Copy(bytData, 6, bytTo, 0, 6)
                strToCall = DecodeCall(bytTo)

                Dim bytFrom(5) As Byte
                Array.Copy(bytData, 0, bytFrom, 0, 6)
                strConnectingCall = DecodeCall(bytFrom)

                objStatus.BackColor = Color.LightSalmon
                objStatus.Text = "mon: Con Req; " & strConnectingCall & " > " & strToCall
                queTNCStatus.Enqueue(objStatus)
                ' Assigning the function name sets the False result and lets the debug line run
                ' before the function ends.
                DecodeConReq4FSK = False
                If WMCB.WMDebugLog Then WriteDebug("[DecodeConReq4FSK] CRC Fail on Connect Request Decode. Constellation score:" & intScore.ToString)
            End If

        Catch ex As Exception
            WMLogs.Exception("[DeocdConReq4FSK] Err: " & ex.ToString)
            Return False
        End Try

    End Function    '\\ Public Function DecodeConReq4FSK

    ''' <summary>
    ''' Decodes a two-carrier 4FSK ID frame with the same layout as a connect request: bytes 0 to 5
    ''' are the sending callsign and bytes 6 to 11 a qualifier shown in parentheses. A good CRC
    ''' announces the station to the host and shows it; True is returned only when the callsign
    ''' equals stcConnectedCall.strCallsign, compared without case under Option Compare Text.
    ''' </summary>
    Public Function DecodeID4FSK(ByRef intPtr As Integer, ByRef dblI() As Double, ByRef dblQ() As Double) As Boolean

        ' Static, so the count of good IDs persists across calls for the life of this instance; it
        ' only appears in the debug line.
        Static intNumQualityIDs As Integer = 0

        Try

            Dim blnEraseMarks As Boolean
            Dim bytData() As Byte = Nothing
            Dim dblFreq(0) As Double
            Dim dblMag(0) As Double
            Dim intScore As Integer
            Dim intRetVal As Integer = 0
            Dim blnTestACK As Boolean = False
            Dim objStatus As New Status

            objDemodulate.DemodNCar4FSKSymbols(intPtr, dblI, dblQ, 56, dblFreq, 2)     ' \\ Demodulate the frequency bins from the AFC array
            objStatus.ControlName = "lblCarriers"
            objStatus.Text = ""
            queTNCStatus.Enqueue(objStatus)
            objStatus.ControlName = "lblRcvFrame"
            frmWMInterface.UpdateFrequencyConstellation(dblFreq, intScore)
            UpdateAvgScore(intAvg4FSKScore, intScore)
            DecodeFreq2Bytes4FSK(dblFreq, bytData, 2)
            If objRS8Decode.MaxCorrections <> 7 Then
                objRS8Decode.MaxCorrections = 7
            End If

            bytData = objRS8Decode.RSDecode(bytData, blnEraseMarks)
            If CRCCheck16(bytData, bytData.Length - 2) Then     ' \\ CRC Check good, This is a Good Quality ID
                intNumQualityIDs += 1

                Dim bytCall(5) As Byte      ' \\ Get Connecting call from received frame
                Array.Copy(bytData, 0, bytCall, 0, 6)
                Dim strConnectingCall As String = DecodeCall(bytCall)
                Array.Copy(bytData, 6, bytCall, 0, 6)
                Dim strQualifier As String = "(" & DecodeCall(bytCall) & ")"

                ' Assigning the function name sets the result without leaving, so the status and
                ' host notice below still run.
                DecodeID4FSK = (strConnectingCall = stcConnectedCall.strCallsign)

                objStatus.Text = "ID From: " & strConnectingCall & " " & strQualifier
                If WMCB.WMDebugLog Then WriteDebug("[DecodeID4FSK] ID: " & strConnectingCall & " " & strQualifier & " Good: " & intNumQualityIDs.ToString)
                objWMPort.SendCommand("MONCALL " & strConnectingCall & " " & strQualifier)
                objStatus.BackColor = Color.White
                queTNCStatus.Enqueue(objStatus)
            Else
                If WMCB.WMDebugLog Then WriteDebug("[DecodeID4FSK] CRCCheck Fail")
                Return False
            End If

        Catch ex As Exception
            WMLogs.Exception("[DecodeID4FSK] Err: " & ex.ToString)
            Return False
        End Try

    End Function    '\\ Public Function DecodeID4FSK

    ''' <summary>
    ''' Counts how many of the 16 bits of the first two bytes, read high byte first, equal the
    ''' session ID's bits; only bits 0 to 15 of the XOR are examined, so higher session ID bits are
    ''' ignored. Session &amp;H1234 against a received &amp;H1235 differs in one bit and gives 15.
    ''' An empty array gives 0; any other array needs at least two bytes.
    ''' </summary>
    Private Function MatchingIDBits(ByRef bytData() As Byte) As Integer

        Dim intSessionID As Integer
        Dim intLocal As Integer
        Dim intCtMatch As Integer = 0

        If bytData.Length = 0 Then Return 0
        intSessionID = (bytData(0) * 256) + bytData(1)
        Dim Diff As Integer = intSessionID Xor stcConnectedCall.intSessionID

        For i As Integer = 0 To 15
            intLocal = CInt(Math.Pow(2, i))
            If (Diff And intLocal) = 0 Then intCtMatch += 1
        Next i

        Return intCtMatch

    End Function

    ''' <summary>
    ''' Releases stored packets in sequence order. Starting after intLastPSNPassed it hands each
    ''' occupied record to AppendToIBQueue, advances intLastPSNPassed and clears the record's
    ''' occupancy byte, stopping at the first empty record, so a gap holds back everything after it.
    ''' It then recomputes intIBBytesQueued as the payload total of the records still waiting.
    ''' </summary>
    Private Sub ProcessIBPacketsInProcess2()

        Dim intBase As Integer
        Dim intSeq As Integer

        For x As Integer = 0 To 255
            intSeq = stcConnectedCall.intLastPSNPassed + 1
            ' Sequence numbers run 1 to 255 and skip 0, so after 255 comes 1. With 254 passed and
            ' records 255 and 1 present but not 2, both are released and the loop stops at 2.
            If intSeq >= 256 Then intSeq = 1
            intBase = 128 * intSeq
            If bytIBPacketsInProcess(intBase + 2) = 0 Then Exit For
            ' Record length is the payload count at offset 3 plus 6: four header bytes, the
            ' payload and two further bytes.
            Dim bytT(bytIBPacketsInProcess(intBase + 3) + 5) As Byte
            Array.Copy(bytIBPacketsInProcess, intBase, bytT, 0, bytIBPacketsInProcess(intBase + 3) + 6)

            AppendToIBQueue(bytT)
            stcConnectedCall.intLastPSNPassed = intSeq
            bytIBPacketsInProcess(intBase + 2) = 0
        Next x

        stcConnectedCall.intIBBytesQueued = 0
        ' Record 0 is skipped because it is never filled.
        For x As Integer = 1 To (bytIBPacketsInProcess.Length \ 128) - 1
            intBase = 128 * x
            If bytIBPacketsInProcess(intBase + 2) <> 0 Then stcConnectedCall.intIBBytesQueued += CInt(bytIBPacketsInProcess(intBase + 3))
        Next x

    End Sub

    ''' <summary>
    ''' Extracts the payload from one record: offset 2 is the sequence number, offset 3 the count,
    ''' and the count bytes from offset 4 are added to intBytesSequenced and raised through
    ''' WMReceivedData. A zero count or sequence number delivers nothing, and a count larger than
    ''' the record length minus 6 is logged and dropped.
    ''' </summary>
    Private Sub AppendToIBQueue(ByVal NewData() As Byte)

        Dim Data() As Byte = {}
        Dim PSN As Integer = NewData(2)

        If NewData(3) = 0 Or PSN = 0 Then Exit Sub
        Try
            ' A 28-byte record allows at most 22 payload bytes; a count of 23 is refused here.
            If NewData(3) > (NewData.Length - 6) Then
                ReDim Data(NewData.Length - 7)
                Array.Copy(NewData, 4, Data, 0, NewData.Length - 6)
                WMLogs.Exception("[AppendToIBQueue] Byte Count Errror! PSN:" & PSN.ToString & "  Size:" & NewData(3).ToString & "/" & (NewData.Length - 6).ToString)
                Exit Sub
            End If

            ReDim Data(NewData(3) - 1)

            Array.Copy(NewData, 4, Data, 0, NewData(3))
            stcConnectedCall.intBytesSequenced += NewData(3)

            If WMCB.WMDebugLog Then
                WriteDebug("PSN: " & PSN.ToString & " ;" & NewData(3).ToString & " bytes appended to IB")
                If WMCB.Robust And Data.Length > 0 Then
                    ' In Robust mode the debug output shows carriage returns and line feeds as
                    ' <Cr> and <Lf>, so each payload stays on one log line.
                    Dim strData As String = GetString(Data).Replace(vbCr, "<Cr>").Replace(vbLf, "<Lf>")
                    WriteDebug("       [Data]" & strData)
                End If
            End If

            If Data.Length > 0 Then RaiseEvent WMReceivedData(Data)
        Catch ex As Exception
            WMLogs.Exception("[AppendToIBQueue] PSN:" & PSN.ToString & "  Size:" & NewData(3).ToString & " Err: " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Stores a CRC-checked block in the record named by its sequence byte, provided that sequence
    ''' is still ahead of intLastPSNPassed and not too far from it. Distances are counted on the
    ''' 1-to-255 cycle that ProcessIBPacketsInProcess2 follows; blocks already passed, copies of a
    ''' waiting record, and blocks more than 10*intNumCar steps away in either direction are not
    ''' stored.
    ''' </summary>
    Private Sub AddToIBPacketsInProcess2(ByVal Data() As Byte, ByVal intNumCar As Integer)

        Dim intBase As Integer
        ' Each sequence number owns a fixed 128-byte record: sequence 5 starts at byte 640.
        intBase = 128 * CInt(Data(2))
        Dim intPast As Integer = 0
        Dim intFuture As Integer = 0
        Dim intChk As Integer

        ' Sequence 0 is never stored, which keeps record 0 empty and lets a zero offset-2 byte
        ' mean an empty record.
        If Data(2) = 0 Then GoTo AddToIBExit

        ' intPast ends up holding how far the block is ahead of the last passed sequence,
        ' intFuture how far behind. Sequence 3 after 250 gives -247 and the last branch yields 255
        ' - 250 + 3 = 8 steps ahead (251 to 255, then 1 to 3); sequence 250 after 5 gives 245 and
        ' the first branch yields 255 - 250 + 5 = 10 behind.
        intChk = Data(2) - stcConnectedCall.intLastPSNPassed
        If intChk > 128 Then
            intFuture = 255 - Data(2) + stcConnectedCall.intLastPSNPassed
        ElseIf intChk <= 128 And intChk > 0 Then
            intPast = intChk
        ElseIf intChk > -128 Then
            intFuture = 0 - intChk
        ElseIf intChk <= -128 Then
            intPast = 255 - stcConnectedCall.intLastPSNPassed + CInt(Data(2))
        End If

        ' With 8 carriers the window is 80 sequence numbers either way, with 2 carriers 20.
        If intPast > (10 * intNumCar) Or intFuture > (10 * intNumCar) Then
            WMLogs.Exception("[AddToIBPacketsInProcess2] Distance Error.  PSN: " & Data(2).ToString & "  Last PSN Passed: " & stcConnectedCall.intLastPSNPassed.ToString)
            Exit Sub
        End If

        ' A sequence equal to the last passed one, or behind it, has already been handed on, so it
        ' is only logged.
        If intFuture > 0 Or intChk = 0 Then     ' \\ This data is from a frame already passed it's usefulness
            If WMCB.WMDebugLog Then WriteDebug("[AddToIBPacketsInProcess2] PSN: " & Data(2).ToString & "  Size: " & Data(3).ToString & " already Passed")
        ElseIf bytIBPacketsInProcess(intBase + 2) = 0 Then
            ' Each record is 128 bytes, so a longer block would spill into the next record; it is
            ' logged and dropped instead.
            If Data.Length > 128 Then
                WMLogs.Exception("[AddToIBPacketsInProcess2] Data length exceeds 128. PSN: " & Data(2).ToString)
                Exit Sub
            End If
            ' The whole block is copied, header included, so the record's offset-2 byte becomes
            ' the nonzero sequence number that marks it occupied.
            Array.Copy(Data, 0, bytIBPacketsInProcess, intBase, Data.Length)
            If WMCB.WMDebugLog Then WriteDebug("[AddToIBPacketsInProcess2] PSN: " & (intBase \ 128).ToString & "  Size: " & Data(3).ToString & " added to bytIBPacketsInProcess")
        Else
            ' The first copy received for a sequence is kept; later copies are ignored.
            If WMCB.WMDebugLog Then WriteDebug("[AddToIBPacketsInProcess2] PSN: " & (intBase \ 128).ToString & "  Size: " & Data(3).ToString & " already in bytIBPacketsInProcess")
        End If
AddToIBExit:

    End Sub

    ''' <summary>
    ''' Converts six callsign bytes to text with Bit6ToASCII and reads it as a 7-character callsign
    ''' plus one suffix character, so the converted string must have at least 8 characters. Suffix
    ''' "0" means none; a hex digit becomes "-" and its decimal value, so "B" gives "-11"; anything
    ''' else is appended upper-cased after "-". IndexOf compares with case regardless of Option
    ''' Compare Text, so a lowercase "b" takes the last branch and gives "-B".
    ''' </summary>
    Private Function DecodeCall(ByVal bytCall() As Byte) As String

        Dim strT As String = GetString(Bit6ToASCII(bytCall))

        If strT.Substring(7, 1) = "0" Then      ' \\no SSID
            Return strT.Substring(0, 7).Trim.ToUpper
        ElseIf "0123456789ABCDEF".IndexOf(strT.Substring(7, 1)) <> -1 Then  ' \\SSID is a number or a letter
            Return strT.Substring(0, 7).Trim.ToUpper & "-" & CStr("0123456789ABCDEF".IndexOf(strT.Substring(7, 1)))
        Else        ' \\could be a qualifier
            Return strT.Substring(0, 7).Trim.ToUpper & "-" & strT.Substring(7, 1).ToUpper
        End If

    End Function

    ''' <summary>
    ''' Maps an angle in radians onto a soft I/Q pair running around a square from (28, 28) at 0
    ''' through (28, 228) at π/2 and (228, 228) at π to (228, 28) at 3π/2. Within a quarter the
    ''' moving value changes by 200 per π/2; π/4 gives Q = 28 + CInt(100.5) = 128, since CInt rounds
    ''' halves to even. Angles below 0 land in the last branch and overflow CByte; the exception is
    ''' logged and bytI and bytQ keep the values they came in with.
    ''' </summary>
    Private Sub AngleToSoftIQ(ByVal dblAngle As Double, ByRef bytI As Byte, ByRef bytQ As Byte)

        ' \\ This sub maps appropriate soft I/Q values of a bipolar encoded byte into bytI and bytQ for a given phase angle.

        Try
            If dblAngle >= 0 And dblAngle < Math.PI / 2 Then
                bytI = 28
                bytQ = CByte(28 + CInt(0.5 + 200 * dblAngle / (Math.PI / 2)))
            ElseIf dblAngle >= Math.PI / 2 And dblAngle < Math.PI Then
                bytI = CByte(28 + CInt(0.5 + 200 * (dblAngle - (Math.PI / 2)) / (Math.PI / 2)))
                bytQ = 228
            ElseIf dblAngle >= Math.PI And dblAngle < (3 * Math.PI / 2) Then
                bytI = 228
                bytQ = CByte(228 - CInt(0.5 + 200 * (dblAngle - (Math.PI)) / (Math.PI / 2)))
            Else
                bytI = CByte(228 - CInt(0.5 + 200 * (dblAngle - (3 * Math.PI / 2)) / (Math.PI / 2)))
                bytQ = 28
            End If

        Catch ex As Exception
            WMLogs.Exception("[WMDecode.AngleToSoftIQ] Err: " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Turns one carrier's 4PSK phases into bytes. Each phase in -π..π becomes a soft pair on a
    ''' square with corners at 0, π/2, ±π and -π/2; the pairs are Viterbi-decoded and the last
    ''' decoded byte is dropped. When blnQAM is set, one magnitude bit per symbol is appended to the
    ''' decoded bytes, the whole is passed through a separate Reed-Solomon decode, and its result
    ''' replaces the bytes when it succeeds with the same length. An exception gives an empty array,
    ''' which the caller's length test rejects.
    ''' </summary>
    Private Function Viterbi4PSK8QAMDecode(ByVal dblViterbiPhases() As Double, ByVal dblViterbiMag() As Double, ByVal intCarNum As Integer, ByVal intNumberOfCarriers As Integer, ByVal blnQAM As Boolean) As Byte()

        ' \\ intCarNum is between 0 and intNumberofCarriers -1, must be used to generatethe proper blnThreshold index!  Remember, threshold array
        ' \\   contains the magnitude values across all carriers!

        Dim dblSumIQMag As Double = 0
        Dim dblSumIQFail As Double = 0
        Dim intCance As Integer
        Dim intDeter As Integer

        Try
            Dim bytThreeBits() As Byte
            ' Adds eight zero phases at the end, each becoming the pair (28, 28). The parameter is
            ' ByVal, so ReDim Preserve rebinds only this method's reference and the caller's
            ' reused buffer keeps its length.
            ReDim Preserve dblViterbiPhases(dblViterbiPhases.Length + 7)
            ' Two soft bytes per phase, including the eight padding phases.
            ReDim bytThreeBits(((2 * dblViterbiPhases.Length)) - 1)    ' \\Doubled Phases buffer, 2 entrys per phase
            Dim i As Integer

            For i = 0 To dblViterbiPhases.Length - 1
                ' Examples: π/4 gives (28, 128), -π/2 gives (228, 28), and both π and -π give
                ' (228, 228), so the mapping joins up at the seam.
                If 0 <= dblViterbiPhases(i) And dblViterbiPhases(i) < (Math.PI / 2) Then
                    bytThreeBits(2 * i) = 28
                    bytThreeBits((2 * i) + 1) = CByte(28 + CInt(0.5 + 200 * dblViterbiPhases(i) / (Math.PI / 2)))
                ElseIf (Math.PI / 2) <= dblViterbiPhases(i) And dblViterbiPhases(i) <= Math.PI Then
                    bytThreeBits(2 * i) = CByte(28 + CInt(0.5 + 200 * (dblViterbiPhases(i) - (Math.PI / 2)) / (Math.PI / 2)))
                    bytThreeBits((2 * i) + 1) = 228
                ElseIf (-Math.PI) <= dblViterbiPhases(i) And dblViterbiPhases(i) < (-Math.PI / 2) Then
                    bytThreeBits(2 * i) = 228
                    bytThreeBits((2 * i) + 1) = CByte(228 - CInt(0.5 + 200 * (Math.PI + dblViterbiPhases(i)) / (Math.PI / 2)))
                Else
                    bytThreeBits(2 * i) = CByte(228 - CInt(0.5 + 200 * ((Math.PI / 2) + dblViterbiPhases(i)) / (Math.PI / 2)))
                    bytThreeBits((2 * i) + 1) = 28
                End If
            Next
            Dim bytDecodedBytes() As Byte = objVBViterbi.DecodeFromSymbolBits(bytThreeBits)     ' \\ Viterbi decode the soft I and Q bytes
            ' An upper bound of Length - 2 removes the final decoded byte.
            ReDim Preserve bytDecodedBytes(bytDecodedBytes.Length - 2)

            If blnQAM Then      ' \\ Do magnitude work to detect 8QAM
                Dim bytMask As Byte = 128
                Dim bytQAM() As Byte
                ' One bit per symbol, eight symbols to a byte, highest bit first; a symbol whose
                ' magnitude exceeds its threshold sets its bit.
                ReDim bytQAM(dblViterbiMag.Length \ 8 - 1)
                For i = 0 To dblViterbiMag.Length - 1
                    If i Mod 8 = 0 Then
                        bytMask = 128
                    End If
                    ' The threshold for this carrier's symbol i sits at intNumberOfCarriers*i +
                    ' intCarNum in the all-carrier array: carrier 2 of 8 at symbol 5 reads index
                    ' 42.
                    If dblViterbiMag(i) > dblMagThreshold(intNumberOfCarriers * i + intCarNum) Then
                        bytQAM(i \ 8) += bytMask
                        dblSumIQMag += (dblViterbiMag(i) / dblMagThreshold(intNumberOfCarriers * i + intCarNum))
                        intCance += 1
                    Else
                        dblSumIQFail += (dblViterbiMag(i) / dblMagThreshold(intNumberOfCarriers * i + intCarNum))
                        intDeter += 1
                    End If
                    bytMask \= 2
                Next i

                Dim blnTestReturn As Boolean = False    ' \\ Reed Soloman decoding causes it to return 0 length array when it can't decode
                ' A new decoder per call, so its correction limit never touches objRS8Decode or
                ' objRS8XDecode.
                Dim objRSQAM As New WMReedSoloman8
                Dim bytTemp() As Byte
                ReDim bytTemp(bytDecodedBytes.Length + bytQAM.Length - 1)
                Array.Copy(bytDecodedBytes, 0, bytTemp, 0, bytDecodedBytes.Length)
                Array.Copy(bytQAM, 0, bytTemp, bytDecodedBytes.Length, bytQAM.Length)
                ' Allows half as many corrections as there are magnitude bytes.
                If objRSQAM.MaxCorrections <> bytQAM.Length \ 2 Then
                    objRSQAM.MaxCorrections = bytQAM.Length \ 2
                End If
                Dim bytRSDec() As Byte = objRSQAM.RSDecode(bytTemp, blnTestReturn)
                ' The magnitude correction is only used when RSDecode reports success through
                ' blnTestReturn and returns exactly the Viterbi output length; otherwise the plain
                ' Viterbi bytes are returned.
                If blnTestReturn And bytRSDec.Length = bytDecodedBytes.Length Then
                    If WMCB.WMDebugLog = False Then
                        bytDecodedBytes = bytRSDec
                    Else
                        ' In debug mode the bytes are replaced one by one so the changed bits can
                        ' be counted: a byte changing from &H0F to &H0C adds 2 to
                        ' intSymbolsCorrectedByQAM.
                        Dim intBits As Integer = 0
                        For i = 0 To bytDecodedBytes.Length - 1
                            If bytRSDec(i) <> bytDecodedBytes(i) Then
                                Dim bytFail As Byte = bytRSDec(i) Xor bytDecodedBytes(i)
                                Dim bytM As Byte = 128
                                For bytK As Integer = 0 To 7
                                    If (bytM And bytFail) > 0 Then intBits += 1
                                    bytM = CByte(bytM \ 2)
                                Next bytK
                                bytDecodedBytes(i) = bytRSDec(i)
                            End If
                        Next i
                        stcSessionStats.intSymbolsCorrectedByQAM += intBits
                        If intBits > 0 And WMCB.WMDebugLog Then WriteDebug("[Viterbi8QAMDecode] Car Num:" & intCarNum.ToString & "   " & intBits.ToString & " symbols corrected by QAM Parity")
                    End If
                End If


            End If

            Return bytDecodedBytes
        Catch ex As Exception
            WMLogs.Exception("[Viterbi8QAMDecode] Exception: " & ex.ToString)
            Dim bytError() As Byte = {}
            Return bytError
        End Try

    End Function    '\\ Private Function Viterbi4PSK8QAMDecode

    ''' <summary>
    ''' Turns one carrier's 8PSK phases into bytes. Doubling each phase makes phases π apart
    ''' identical, so the Viterbi step decodes a four-way signal as in the 4PSK helper, with the
    ''' same optional magnitude correction. The decoded bytes are re-encoded to find each symbol's
    ''' reference phase, and whether the received phase is π/2 or more from it becomes a second bit.
    ''' Output holds two bits per symbol, four symbols per byte, less two trailing bytes: 384
    ''' symbols give 96 bytes, cut to the 94 the caller expects.
    ''' </summary>
    Private Function Viterbi8PSK16QAMDecode(ByVal dblViterbiPhases() As Double, ByVal dblViterbiMag() As Double, ByVal intCarNum As Integer, ByVal intNumberOfCarriers As Integer, ByVal blnQAM As Boolean) As Byte()

        ' \\ intCarNum is between 0 and intNumberofCarriers -1, must be used to generatethe proper blnThreshold index!  Remember, blnThreshold array
        ' \\   contains the magnitude values across all carriers!

        Dim dblSumIQMag As Double = 0
        Dim dblSumIQFail As Double = 0
        Dim intCance As Integer
        Dim intDeter As Integer

        Try
            Dim i As Integer

            ' Eight extra zero phases pad the end as in the 4PSK helper. Doubling sends -π..π to
            ' -2π..2π and one wrap brings it back to -π..π: 3π/4 becomes 3π/2 and then -π/2.
            Dim dblQAMPhases(dblViterbiPhases.Length + 7) As Double
            For i = 0 To dblViterbiPhases.Length - 1
                dblQAMPhases(i) = 2 * dblViterbiPhases(i)
                If dblQAMPhases(i) > Math.PI Then
                    dblQAMPhases(i) -= (2 * Math.PI)
                ElseIf dblQAMPhases(i) < -Math.PI Then
                    dblQAMPhases(i) += (2 * Math.PI)
                End If
            Next

            Dim bytThreeBits() As Byte
            ReDim bytThreeBits(2 * dblQAMPhases.Length - 1)
            For i = 0 To dblQAMPhases.Length - 1
                If 0 <= dblQAMPhases(i) And dblQAMPhases(i) < (Math.PI / 2) Then
                    bytThreeBits(2 * i) = 28
                    bytThreeBits((2 * i) + 1) = CByte(28 + CInt(0.5 + 200 * dblQAMPhases(i) / (Math.PI / 2)))
                ElseIf (Math.PI / 2) <= dblQAMPhases(i) And dblQAMPhases(i) <= Math.PI Then
                    bytThreeBits(2 * i) = CByte(28 + CInt(0.5 + 200 * (dblQAMPhases(i) - (Math.PI / 2)) / (Math.PI / 2)))
                    bytThreeBits((2 * i) + 1) = 228
                ElseIf (-Math.PI) <= dblQAMPhases(i) And dblQAMPhases(i) < (-Math.PI / 2) Then
                    bytThreeBits(2 * i) = 228
                    bytThreeBits((2 * i) + 1) = CByte(228 - CInt(0.5 + 200 * (Math.PI + dblQAMPhases(i)) / (Math.PI / 2)))
                Else
                    bytThreeBits(2 * i) = CByte(228 - CInt(0.5 + 200 * ((Math.PI / 2) + dblQAMPhases(i)) / (Math.PI / 2)))
                    bytThreeBits((2 * i) + 1) = 28
                End If
            Next
            Dim bytDecodedBytes() As Byte = objVBViterbi.DecodeFromSymbolBits(bytThreeBits)     ' \\ Viterbi decode the soft I and Q bytes
            ' A failure in the magnitude step is logged and the plain Viterbi bytes are kept, so
            ' the phase work below still runs.
            Try
                If blnQAM Then      ' \\ Do magnitude work to detect 16QAM
                    Dim bytMask As Byte = 128
                    Dim bytQAM() As Byte
                    ReDim bytQAM(dblViterbiMag.Length \ 8 - 1)
                    For i = 0 To dblViterbiMag.Length - 1
                        If i Mod 8 = 0 Then
                            bytMask = 128
                        End If
                        If dblViterbiMag(i) > dblMagThreshold(intNumberOfCarriers * i + intCarNum) Then
                            bytQAM(i \ 8) += bytMask
                            dblSumIQMag += (dblViterbiMag(i) / dblMagThreshold(intNumberOfCarriers * i + intCarNum))
                            intCance += 1
                        Else
                            dblSumIQFail += (dblViterbiMag(i) / dblMagThreshold(intNumberOfCarriers * i + intCarNum))
                            intDeter += 1
                        End If
                        bytMask \= 2
                    Next i

                    Dim blnTestReturn As Boolean = False    ' \\ Reed Soloman decoding causes it to return 0 length array when it can't decode
                    Dim objRSQAM As New WMReedSoloman8
                    Dim bytTemp() As Byte
                    ReDim bytTemp(bytDecodedBytes.Length + bytQAM.Length - 1)
                    Array.Copy(bytDecodedBytes, 0, bytTemp, 0, bytDecodedBytes.Length)
                    Array.Copy(bytQAM, 0, bytTemp, bytDecodedBytes.Length, bytQAM.Length)
                    If objRSQAM.MaxCorrections <> bytQAM.Length \ 2 Then
                        objRSQAM.MaxCorrections = bytQAM.Length \ 2
                    End If
                    Dim bytRSDec() As Byte = objRSQAM.RSDecode(bytTemp, blnTestReturn)
                    If blnTestReturn And bytRSDec.Length = bytDecodedBytes.Length Then

                        If WMCB.WMDebugLog = False Then
                            bytDecodedBytes = bytRSDec
                        Else
                            Dim intBits As Integer = 0
                            For i = 0 To bytDecodedBytes.Length - 1
                                If bytRSDec(i) <> bytDecodedBytes(i) Then
                                    Dim bytFail As Byte = bytRSDec(i) Xor bytDecodedBytes(i)
                                    Dim bytM As Byte = 128
                                    For bytK As Integer = 0 To 7
                                        If (bytM And bytFail) > 0 Then intBits += 1
                                        bytM = CByte(bytM \ 2)
                                    Next bytK
                                    bytDecodedBytes(i) = bytRSDec(i)
                                End If
                            Next i
                            stcSessionStats.intSymbolsCorrectedByQAM += intBits
                            If intBits > 0 And WMCB.WMDebugLog Then WriteDebug("[Viterbi16QAMDecode] Car Num:" & intCarNum.ToString & "   " & intBits.ToString & " symbols corrected by QAM Parity")
                        End If
                    End If
                End If
                'ReGen Viterbi so we can remap ambiguity with sliced phases
            Catch ex As Exception
                WMLogs.Exception("[Viterbi16QAMDecode] Exception: " & ex.ToString)
            End Try

            ' Re-encoding gives two soft entries per symbol; the array is cut to 16 per byte so it
            ' lines up with the 8 symbols each decoded byte covers.
            bytThreeBits = objVBViterbi.EncodeBytesToSymbolBits(bytDecodedBytes, True)
            ReDim Preserve bytThreeBits(16 * bytDecodedBytes.Length - 1)

            Dim bytACorrectPhase() As Byte
            ReDim bytACorrectPhase(dblViterbiPhases.Length \ 4 - 1)
            Dim bytUnambiguousMask As Byte = 128
            Dim bytSourceMask As Byte = 128

            Dim dblTruePhase As Double
            Dim dblPhaseError As Double

            For i = 0 To dblViterbiPhases.Length - 1
                If i Mod 4 = 0 Then
                    bytUnambiguousMask = 128
                End If
                If i Mod 8 = 0 Then
                    bytSourceMask = 128
                End If

                ' The signs of the re-encoded pair pick the reference phase: low/low 0, low/high
                ' π/4, high/high π/2, high/low 3π/4.
                If bytThreeBits(2 * i) < 128 Then
                    If bytThreeBits(2 * i + 1) < 128 Then
                        dblTruePhase = 0
                    Else
                        dblTruePhase = Math.PI / 4
                    End If
                Else
                    If bytThreeBits(2 * i + 1) < 128 Then
                        dblTruePhase = (3 * Math.PI / 4)
                    Else
                        dblTruePhase = Math.PI / 2
                    End If
                End If
                dblPhaseError = dblViterbiPhases(i) - dblTruePhase
                If dblPhaseError < -Math.PI Then
                    dblPhaseError += (2 * Math.PI)
                ElseIf dblPhaseError > Math.PI Then
                    dblPhaseError -= (2 * Math.PI)
                End If

                ' An error of π/2 or more either way sets the upper bit of this symbol's pair.
                If dblPhaseError >= (Math.PI / 2) Or dblPhaseError < -(Math.PI / 2) Then
                    bytACorrectPhase(i \ 4) += bytUnambiguousMask
                End If

                ' \\ Mark ambiguity from QAM mag here (Use Sliced Phases) for this symbol
                If bytDecodedBytes(i \ 8) And bytSourceMask Then bytACorrectPhase(i \ 4) += CByte(bytUnambiguousMask \ 2)

                ' Each symbol's pair uses masks 128/64, 32/16, 8/4 or 2/1 by i Mod 4, and its
                ' lower bit copies bit i Mod 8 of decoded byte i \ 8: symbol 5 sets 16 in output
                ' byte 1 when decoded byte 0 has its 4 bit set.
                bytUnambiguousMask = CByte(bytUnambiguousMask \ 4)
                bytSourceMask \= 2
            Next i

            ' An upper bound of Length - 3 keeps all but the last two bytes.
            ReDim Preserve bytACorrectPhase(bytACorrectPhase.Length - 3)
            Return bytACorrectPhase

        Catch ex As Exception
            WMLogs.Exception("[Viterbi8PSK16QAMDecode] Err: " & ex.ToString)
            Dim bytError() As Byte = {}
            Return bytError
        End Try

    End Function    '\\ Private Function Viterbi8PSK16QAMDecode

    ''' <summary>
    ''' 16PSK counterpart: phases are multiplied by four so phases π/2 apart coincide,
    ''' Viterbi-decoded with the same optional magnitude correction, then re-encoded to find a
    ''' reference phase. Each symbol gets a 3-bit value, the phase-error sector 0, 2, 4 or 6 plus
    ''' the decoded bit, and eight symbols pack into three bytes; the last four bytes are dropped,
    ''' so 384 symbols give 144 bytes cut to the 140 the caller expects.
    ''' </summary>
    Private Function Viterbi16PSK32QAMDecode(ByVal dblViterbiPhases() As Double, ByVal dblViterbiMag() As Double, ByVal intCarNum As Integer, ByVal intNumberOfCarriers As Integer, ByVal blnQAM As Boolean) As Byte()

        ' \\ intCarNum is between 0 and intNumberofCarriers -1, must be used to generatethe proper blnThreshold index!  Remember, threshold array
        ' \\   contains the magnitude values across all carriers!

        Dim dblSumIQMag As Double = 0
        Dim dblSumIQFail As Double = 0
        Dim intCance As Integer
        Dim intDeter As Integer

        Try
            Dim i As Integer

            Dim dblQAMPhases(dblViterbiPhases.Length + 7) As Double
            For i = 0 To dblViterbiPhases.Length - 1
                ' Quadrupling takes -π..π to -4π..4π; the first wrap brings it within -2π..2π and
                ' the second within -π..π. 3π/4 becomes 3π, then π, and stays π.
                dblQAMPhases(i) = 4 * dblViterbiPhases(i)
                If dblQAMPhases(i) > (2 * Math.PI) Then
                    dblQAMPhases(i) -= (2 * Math.PI)
                ElseIf dblQAMPhases(i) < (-2 * Math.PI) Then
                    dblQAMPhases(i) += (2 * Math.PI)
                End If
                If dblQAMPhases(i) > Math.PI Then
                    dblQAMPhases(i) -= (2 * Math.PI)
                ElseIf dblQAMPhases(i) < -Math.PI Then
                    dblQAMPhases(i) += (2 * Math.PI)
                End If

            Next

            Dim bytThreeBits() As Byte
            ReDim bytThreeBits(2 * dblQAMPhases.Length - 1)
            For i = 0 To dblQAMPhases.Length - 1
                If 0 <= dblQAMPhases(i) And dblQAMPhases(i) < (Math.PI / 2) Then
                    bytThreeBits(2 * i) = 28
                    bytThreeBits((2 * i) + 1) = CByte(28 + CInt(0.5 + 200 * dblQAMPhases(i) / (Math.PI / 2)))
                ElseIf (Math.PI / 2) <= dblQAMPhases(i) And dblQAMPhases(i) <= Math.PI Then
                    bytThreeBits(2 * i) = CByte(28 + CInt(0.5 + 200 * (dblQAMPhases(i) - (Math.PI / 2)) / (Math.PI / 2)))
                    bytThreeBits((2 * i) + 1) = 228
                ElseIf (-Math.PI) <= dblQAMPhases(i) And dblQAMPhases(i) < (-Math.PI / 2) Then
                    bytThreeBits(2 * i) = 228
                    bytThreeBits((2 * i) + 1) = CByte(228 - CInt(0.5 + 200 * (Math.PI + dblQAMPhases(i)) / (Math.PI / 2)))
                Else
                    bytThreeBits(2 * i) = CByte(228 - CInt(0.5 + 200 * ((Math.PI / 2) + dblQAMPhases(i)) / (Math.PI / 2)))
                    bytThreeBits((2 * i) + 1) = 28
                End If
            Next
            Dim bytDecodedBytes() As Byte = objVBViterbi.DecodeFromSymbolBits(bytThreeBits)     ' \\ Viterbi decode the soft I and Q bytes
            Try
                If blnQAM Then      ' \\ Do magnitude work to detect 32QAM
                    Dim bytMask As Byte = 128
                    Dim bytQAM() As Byte
                    ReDim bytQAM(dblViterbiMag.Length \ 8 - 1)
                    For i = 0 To dblViterbiMag.Length - 1
                        If i Mod 8 = 0 Then
                            bytMask = 128
                        End If
                        If dblViterbiMag(i) > dblMagThreshold(intNumberOfCarriers * i + intCarNum) Then
                            bytQAM(i \ 8) += bytMask
                            dblSumIQMag += (dblViterbiMag(i) / dblMagThreshold(intNumberOfCarriers * i + intCarNum))
                            intCance += 1
                        Else
                            dblSumIQFail += (dblViterbiMag(i) / dblMagThreshold(intNumberOfCarriers * i + intCarNum))
                            intDeter += 1
                        End If
                        bytMask \= 2
                    Next i

                    Dim blnTestReturn As Boolean = False    ' \\ Reed Soloman decoding causes it to return 0 length array when it can't decode
                    Dim objRSQAM As New WMReedSoloman8
                    Dim bytTemp() As Byte
                    ReDim bytTemp(bytDecodedBytes.Length + bytQAM.Length - 1)
                    Array.Copy(bytDecodedBytes, 0, bytTemp, 0, bytDecodedBytes.Length)
                    Array.Copy(bytQAM, 0, bytTemp, bytDecodedBytes.Length, bytQAM.Length)
                    objRSQAM.MaxCorrections = bytQAM.Length \ 2
                    Dim bytRSDec() As Byte = objRSQAM.RSDecode(bytTemp, blnTestReturn)
                    If blnTestReturn And bytRSDec.Length = bytDecodedBytes.Length Then
                        If WMCB.WMDebugLog = False Then
                            bytDecodedBytes = bytRSDec
                        Else
                            Dim intBits As Integer = 0
                            For i = 0 To bytDecodedBytes.Length - 1
                                If bytRSDec(i) <> bytDecodedBytes(i) Then
                                    Dim bytFail As Byte = bytRSDec(i) Xor bytDecodedBytes(i)
                                    Dim bytM As Byte = 128
                                    For bytK As Integer = 0 To 7
                                        If (bytM And bytFail) > 0 Then intBits += 1
                                        bytM = CByte(bytM \ 2)
                                    Next bytK
                                    bytDecodedBytes(i) = bytRSDec(i)
                                End If
                            Next i
                            stcSessionStats.intSymbolsCorrectedByQAM += intBits
                            If intBits > 0 And WMCB.WMDebugLog Then WriteDebug("[Viterbi16PSK32QAMDecode] Car Num:" & intCarNum.ToString & "   " & intBits.ToString & " symbols corrected by QAM Parity")
                        End If
                    End If
                End If
            Catch ex As Exception
                WMLogs.Exception("[Viterbi16PSK32QAMDecode] Exception: " & ex.ToString)
            End Try
            bytThreeBits = objVBViterbi.EncodeBytesToSymbolBits(bytDecodedBytes, True)
            ReDim Preserve bytThreeBits(16 * bytDecodedBytes.Length - 1)


            ' One 3-bit value per symbol before packing; entries start at 0.
            Dim bytACorrectPhase(dblViterbiPhases.Length - 1) As Byte
            Dim bytUnambiguousMask As Byte = 128

            Dim dblTruePhase As Double
            Dim dblPhaseError As Double

            For i = 0 To dblViterbiPhases.Length - 1
                If i Mod 8 = 0 Then
                    bytUnambiguousMask = 128
                End If

                If bytThreeBits(2 * i) < 128 Then
                    If bytThreeBits(2 * i + 1) < 128 Then
                        dblTruePhase = 0
                    Else
                        ' Reference phases here are a quarter of the corner angles: low/low 0,
                        ' low/high π/8, high/high π/4, high/low 3π/8.
                        dblTruePhase = (Math.PI / 8)
                    End If
                Else
                    If bytThreeBits(2 * i + 1) < 128 Then
                        dblTruePhase = (3 * Math.PI / 8)
                    Else
                        dblTruePhase = (Math.PI / 4)
                    End If
                End If
                dblPhaseError = dblViterbiPhases(i) - dblTruePhase
                If dblPhaseError < -Math.PI Then
                    dblPhaseError += (2 * Math.PI)
                ElseIf dblPhaseError > Math.PI Then
                    dblPhaseError -= (2 * Math.PI)
                End If

                ' Sector of the phase error: π/4 up to 3π/4 gives 2, beyond ±3π/4 gives 4, -3π/4
                ' up to -π/4 gives 6, and within ±π/4 the entry stays 0.
                If dblPhaseError >= (Math.PI / 4) And dblPhaseError < (3 * Math.PI / 4) Then
                    bytACorrectPhase(i) = 2
                ElseIf dblPhaseError >= (3 * Math.PI / 4) Or dblPhaseError < -(3 * Math.PI / 4) Then
                    bytACorrectPhase(i) = 4
                ElseIf dblPhaseError >= -(3 * Math.PI / 4) And dblPhaseError < -(Math.PI / 4) Then
                    bytACorrectPhase(i) = 6
                End If

                ' \\ Mark ambiguity from QAM mag here (Use Sliced Phases) for this symbol
                If bytDecodedBytes(i \ 8) And bytUnambiguousMask Then bytACorrectPhase(i) += 1

                ' The same mask selects the source bit in decoded byte i \ 8, stepping from 128
                ' down to 1 across eight symbols.
                bytUnambiguousMask = CByte(bytUnambiguousMask \ 2)
            Next i

            Dim bytPackedBytes(bytACorrectPhase.Length * 3 \ 8 - 1) As Byte
            Dim intTemp As Integer
            ' Packs 3 bits per symbol into a 24-bit group, first symbol in bits 23 to 21: the mask
            ' steps &H200000, &H40000 and so on down to 1 and reaches 0 after the eighth symbol,
            ' when the three bytes are written high to low. Values 7, 0, 0, 0, 0, 0, 0, 1 give
            ' &HE00001.
            Dim intMaskS As Integer = &H200000      ' \\ Top 24 bit convert
            Dim intix As Integer
            For i = 0 To bytACorrectPhase.Length - 1
                intix += intMaskS * bytACorrectPhase(i)
                intMaskS \= 8
                If intMaskS = 0 Then
                    bytPackedBytes(intTemp) = CByte((intix And &HFF0000) \ &H10000)
                    bytPackedBytes(intTemp + 1) = CByte((intix And &HFF00) \ &H100)
                    bytPackedBytes(intTemp + 2) = CByte(intix And &HFF)
                    intTemp += 3
                    intix = 0
                    intMaskS = &H200000
                End If
            Next i

            ' An upper bound of Length - 5 keeps all but the last four bytes.
            ReDim Preserve bytPackedBytes(bytPackedBytes.Length - 5)
            Return bytPackedBytes

        Catch ex As Exception
            WMLogs.Exception("[Viterbi16PSK32QAMDecode] Err: " & ex.ToString)
            Dim bytError() As Byte = {}
            Return bytError
        End Try

    End Function    '\\ Private Function Viterbi16PSK32QAMDecode

    ''' <summary>
    ''' The interface reference must be set here before any decode, since every decoder draws its
    ''' constellation through it; the Viterbi metrics are generated once with fixed arguments.
    ''' </summary>
    Public Sub New(ByVal objWMInterfaceReference As WMInterface)

        frmWMInterface = objWMInterfaceReference
        objVBViterbi.GenerateMetrics(100, 5, 0, 4)

    End Sub

End Class   '\\ Public Class WMDecode
