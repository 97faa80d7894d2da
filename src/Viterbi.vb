''' <summary>
''' Rate 1/2, constraint length 7 convolutional code (polynomials &H4F and &H6D on a register
''' with the newest bit lowest, the usual 171/133 octal pair) with a soft-decision Viterbi
''' decoder. Input bits go MSB first; input bit j gives code bits 2j and 2j+1. Soft symbols are
''' offset binary bytes: 28 is a sure 0, 228 a sure 1, 128 unknown.
''' </summary>
Public Class Viterbi

    Private Const intPOLYA As Integer = &H4F
    Private Const intPOLYB As Integer = &H6D
    Private Const intSTATES As Integer = 64     ' 2^(K-1)

    Private intEncoderState As Integer
    Private intMetric(1, 255) As Integer        ' (code bit, soft byte) -> branch metric

    ''' <summary>
    ''' Fills the metric table: for soft byte s, scaled log2 of the likelihood of each code bit
    ''' against the average of both, for BPSK at ±intAmplitude around 128 in Gaussian noise at
    ''' dblEsN0 dB, less dblBias, times intScale and rounded.
    ''' </summary>
    Public Sub GenerateMetrics(ByVal intAmplitude As Integer, ByVal dblEsN0 As Double, ByVal dblBias As Double, ByVal intScale As Integer)
        ' Noise variance per dimension relative to the signal amplitude: N0/2 over Es.
        Dim dblVariance As Double = 0.5 / Math.Pow(10, dblEsN0 / 10)
        For intS As Integer = 0 To 255
            ' ln(p1 / p0) for x = (s - 128) / amplitude and means ±1.
            Dim dblLLR As Double = 2 * ((intS - 128) / intAmplitude) / dblVariance
            For intBit As Integer = 0 To 1
                Dim dblZ As Double = If(intBit = 1, -dblLLR, dblLLR)
                ' log2(2 p_bit / (p0 + p1)) = 1 - log2(1 + e^z), computed without overflow.
                Dim dblSoftPlus As Double = Math.Max(dblZ, 0) + Math.Log(1 + Math.Exp(-Math.Abs(dblZ)))
                intMetric(intBit, intS) = CInt(Math.Floor((1 - dblSoftPlus / Math.Log(2) - dblBias) * intScale + 0.5))
            Next
        Next
    End Sub

    Public Sub ResetEncoder()
        intEncoderState = 0
    End Sub

    ''' <summary>
    ''' Encodes bytData as one block from state 0, the state DecodeFromSymbolBits starts in (the
    ''' decoder re-encodes its output without calling ResetEncoder). No tail is added: 16 outputs
    ''' per byte, 0/1 values, or 28/228 soft bytes when blnSoft is True.
    ''' </summary>
    Public Function EncodeBytesToSymbolBits(ByVal bytData() As Byte, ByVal blnSoft As Boolean) As Byte()
        Dim bytSymbols(16 * bytData.Length - 1) As Byte
        ResetEncoder()
        For intBit As Integer = 0 To 8 * bytData.Length - 1
            intEncoderState = ((intEncoderState << 1) Or ((bytData(intBit \ 8) >> (7 - intBit Mod 8)) And 1)) And &H7F
            bytSymbols(2 * intBit) = CodeBit(intEncoderState, intPOLYA, blnSoft)
            bytSymbols(2 * intBit + 1) = CodeBit(intEncoderState, intPOLYB, blnSoft)
        Next
        Return bytSymbols
    End Function

    ''' <summary>
    ''' Decodes two soft bytes per input bit, starting in state 0 and taking the last 8 input bits
    ''' as a zero tail, so the path ends in state 0 and those bits are dropped: returns
    ''' (bytSoft.Length \ 16) - 1 bytes.
    ''' </summary>
    Public Function DecodeFromSymbolBits(ByVal bytSoft() As Byte) As Byte()
        Dim intSteps As Integer = 8 * (bytSoft.Length \ 16)
        If intSteps = 0 Then Return New Byte() {}
        Dim bytDecision(intSteps - 1, intSTATES - 1) As Byte     ' top bit of the chosen predecessor
        Dim intPath(intSTATES - 1) As Integer
        Dim intNext(intSTATES - 1) As Integer
        For intState As Integer = 1 To intSTATES - 1
            intPath(intState) = Integer.MinValue \ 2
        Next

        For intStep As Integer = 0 To intSteps - 1
            Dim bytA As Byte = bytSoft(2 * intStep)
            Dim bytB As Byte = bytSoft(2 * intStep + 1)
            For intState As Integer = 0 To intSTATES - 1
                ' The two predecessors differ only in the bit that leaves the register.
                Dim intBest As Integer = Integer.MinValue
                For intTop As Integer = 0 To 1
                    Dim intPrev As Integer = (intState >> 1) Or (intTop << 5)
                    Dim intReg As Integer = (intPrev << 1) Or (intState And 1)
                    Dim intSum As Integer = intPath(intPrev) + intMetric(Parity(intReg And intPOLYA), bytA) + intMetric(Parity(intReg And intPOLYB), bytB)
                    If intSum > intBest Then
                        intBest = intSum
                        bytDecision(intStep, intState) = CByte(intTop)
                    End If
                Next
                intNext(intState) = intBest
            Next
            Dim intSwap() As Integer = intPath
            intPath = intNext
            intNext = intSwap
        Next

        ' Trace back from state 0; the newest bit of each state is the input bit of that step.
        Dim bytData(intSteps \ 8 - 2) As Byte
        Dim intTrace As Integer = 0
        For intStep As Integer = intSteps - 1 To 0 Step -1
            If intStep < 8 * bytData.Length AndAlso (intTrace And 1) = 1 Then
                bytData(intStep \ 8) = bytData(intStep \ 8) Or CByte(128 >> (intStep Mod 8))
            End If
            intTrace = (intTrace >> 1) Or (CInt(bytDecision(intStep, intTrace)) << 5)
        Next
        Return bytData
    End Function

    Private Function CodeBit(ByVal intReg As Integer, ByVal intPoly As Integer, ByVal blnSoft As Boolean) As Byte
        Dim intBit As Integer = Parity(intReg And intPoly)
        If blnSoft Then Return CByte(If(intBit = 1, 228, 28))
        Return CByte(intBit)
    End Function

    Private Function Parity(ByVal intValue As Integer) As Integer
        intValue = intValue Xor (intValue >> 4)
        intValue = intValue Xor (intValue >> 2)
        intValue = intValue Xor (intValue >> 1)
        Return intValue And 1
    End Function

End Class
