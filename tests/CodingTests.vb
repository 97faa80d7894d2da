Public Class CodingTests

    ' Changes intCount symbols spread over data and parity by nonzero values below intMax.
    Private Shared Function Corrupt(ByVal bytCode() As Byte, ByVal intCount As Integer, ByVal intMax As Integer) As Byte()
        Dim bytBad() As Byte = CType(bytCode.Clone(), Byte())
        For intI As Integer = 0 To intCount - 1
            Dim intPos As Integer = intI * bytCode.Length \ intCount
            bytBad(intPos) = CByte(bytBad(intPos) Xor (1 + (7 * intI) Mod (intMax - 1)))
        Next
        Return bytBad
    End Function

    ' Encodes random data as an n -> n-2t codeword, decodes it with 0, 1 and t wrong symbols, then
    ' checks that t+1 wrong symbols give blnOK False and the uncorrected data part.
    Private Shared Sub CheckRS(ByVal objRS As WMReedSoloman8, ByVal intN As Integer, ByVal intT As Integer, ByVal intMax As Integer)
        Dim objRnd As New Random(intN)
        Dim bytData(intN - 2 * intT - 1) As Byte
        For intI As Integer = 0 To bytData.Length - 1
            bytData(intI) = CByte(objRnd.Next(intMax))
        Next
        objRS.MaxCorrections = intT
        Dim bytCode() As Byte = objRS.RSEncode(bytData)
        Assert.Equal(intN, bytCode.Length)
        Assert.Equal(bytData, bytCode.Take(bytData.Length).ToArray())
        Assert.True(bytCode.All(Function(b) b < intMax))

        Dim blnOK As Boolean
        For Each intErrors As Integer In {0, 1, intT}
            Assert.Equal(bytData, objRS.RSDecode(Corrupt(bytCode, intErrors, intMax), blnOK))
            Assert.True(blnOK)
        Next
        Dim bytBad() As Byte = Corrupt(bytCode, intT + 1, intMax)
        Assert.Equal(bytBad.Take(bytData.Length).ToArray(), objRS.RSDecode(bytBad, blnOK))
        Assert.False(blnOK)
    End Sub

    <Fact>
    Public Sub RS8CorrectsUpToTAndReportsFailureBeyond()
        ' One object for all sizes, as the decoder shares objRS8Decode.
        Dim objRS As New WMReedSoloman8
        For Each intSize As Integer() In {New Integer() {28, 7}, New Integer() {48, 10}, New Integer() {252, 69}}
            CheckRS(objRS, intSize(0), intSize(1), 256)
        Next
    End Sub

    <Fact>
    Public Sub RS4CorrectsUpToTAndReportsFailureBeyond()
        CheckRS(New WMReedSoloman4, 12, 4, 16)
    End Sub

    <Fact>
    Public Sub ViterbiDecodesItsOwnEncodingWithFlippedAndErasedBits()
        Dim objViterbi As New Viterbi
        objViterbi.GenerateMetrics(100, 5, 0, 4)
        ' 48 random bytes and the zero tail byte, as MakeNCar4PSKData sends them.
        Dim objRnd As New Random(1)
        Dim bytData(48) As Byte
        For intI As Integer = 0 To 47
            bytData(intI) = CByte(objRnd.Next(256))
        Next
        objViterbi.ResetEncoder()
        Dim bytHard() As Byte = objViterbi.EncodeBytesToSymbolBits(bytData, False)
        Dim bytSoft() As Byte = objViterbi.EncodeBytesToSymbolBits(bytData, True)
        Assert.Equal(16 * bytData.Length, bytSoft.Length)
        For intI As Integer = 0 To bytSoft.Length - 1
            Assert.Equal(If(bytHard(intI) = 1, 228, 28), CInt(bytSoft(intI)))
        Next
        ' Without ResetEncoder every call still starts in state 0, as the decoder's re-encoding needs.
        Assert.Equal(objViterbi.EncodeBytesToSymbolBits({&HFF}, True), objViterbi.EncodeBytesToSymbolBits({&HFF}, True))

        ' Flip one soft bit in 23 and erase one in 31; the tail byte is dropped on decoding.
        For intI As Integer = 0 To bytSoft.Length - 1 Step 23
            bytSoft(intI) = CByte(256 - bytSoft(intI))
        Next
        For intI As Integer = 5 To bytSoft.Length - 1 Step 31
            bytSoft(intI) = 128
        Next
        Assert.Equal(bytData.Take(48).ToArray(), objViterbi.DecodeFromSymbolBits(bytSoft))
    End Sub

    <Fact>
    Public Sub FFTPutsToneInTheBinTheDemodulatorReads()
        Dim objFFT As New WMFFT
        For Each intN As Integer In {128, 256, 1024}
            ' Bin 12 of 128 is the leader centre after NCOMixIQ; the same frequency at each size.
            Dim intBin As Integer = 12 * intN \ 128
            Dim dblCos(intN - 1), dblSin(intN - 1), dblZero(intN - 1), dblRe(intN - 1), dblIm(intN - 1) As Double
            For intI As Integer = 0 To intN - 1
                dblCos(intI) = Math.Cos(2 * Math.PI * intBin * intI / intN)
                dblSin(intI) = -Math.Sin(2 * Math.PI * intBin * intI / intN)
            Next
            ' With the e^(+j) kernel, e^(-j2π·bin·n/N) lands in that bin alone, unscaled.
            objFFT.FourierTransform(intN, dblCos, dblSin, dblRe, dblIm, False)
            For intK As Integer = 0 To intN - 1
                Assert.Equal(If(intK = intBin, intN, 0), Math.Sqrt(dblRe(intK) ^ 2 + dblIm(intK) ^ 2), 6)
            Next
            ' The inverse brings the tone back.
            Dim dblBackRe(intN - 1), dblBackIm(intN - 1) As Double
            objFFT.FourierTransform(intN, dblRe, dblIm, dblBackRe, dblBackIm, True)
            For intI As Integer = 0 To intN - 1
                Assert.Equal(dblCos(intI), dblBackRe(intI), 9)
                Assert.Equal(dblSin(intI), dblBackIm(intI), 9)
            Next
            ' A real cosine shows half in the bin and half in its mirror N - bin.
            objFFT.FourierTransform(intN, dblCos, dblZero, dblRe, dblIm, False)
            For intK As Integer = 0 To intN - 1
                Assert.Equal(If(intK = intBin Or intK = intN - intBin, intN / 2, 0), Math.Sqrt(dblRe(intK) ^ 2 + dblIm(intK) ^ 2), 6)
            Next
        Next
    End Sub

End Class
