''' <summary>
''' Systematic Reed-Solomon code over GF(256), field polynomial x^8 + x^4 + x^3 + x^2 + 1 (&H11D),
''' generator roots α^1 .. α^2t. A codeword is the data followed by 2t parity symbols, first
''' symbol the highest power; shorter codewords than 255 are shortened codes. WMReedSoloman4
''' reuses all of this over GF(16).
''' </summary>
Public Class WMReedSoloman8

    Private intFieldMax As Integer          ' 2^m - 1: 255 here, 15 for GF(16)
    Private intExp() As Integer             ' α^i, doubled in length so products need no Mod
    Private intLog() As Integer
    Private intMaxCorrections As Integer    ' t
    Private intGenerator() As Integer = {1} ' g(x), highest power first, intGenerator(0) = 1

    Public Sub New()
        Me.New(8, &H11D)
    End Sub

    Protected Sub New(ByVal intBits As Integer, ByVal intFieldPoly As Integer)
        intFieldMax = (1 << intBits) - 1
        ReDim intExp(2 * intFieldMax - 1)
        ReDim intLog(intFieldMax)
        Dim intValue As Integer = 1
        For intI As Integer = 0 To intFieldMax - 1
            intExp(intI) = intValue
            intExp(intI + intFieldMax) = intValue
            intLog(intValue) = intI
            intValue <<= 1
            If intValue > intFieldMax Then intValue = intValue Xor intFieldPoly
        Next
    End Sub

    ''' <summary>
    ''' t, the number of symbol errors corrected; parity is 2t symbols. Setting it rebuilds
    ''' g(x) = (x - α)(x - α^2)..(x - α^2t).
    ''' </summary>
    Public Property MaxCorrections() As Integer
        Get
            Return intMaxCorrections
        End Get
        Set(ByVal value As Integer)
            intMaxCorrections = value
            ReDim intGenerator(2 * value)
            intGenerator(0) = 1
            For intRoot As Integer = 1 To 2 * value
                ' Multiply by (x + α^intRoot), working from the low end so each term is used once.
                For intJ As Integer = intRoot To 1 Step -1
                    intGenerator(intJ) = intGenerator(intJ) Xor Mult(intGenerator(intJ - 1), intExp(intRoot))
                Next
            Next
        End Set
    End Property

    ''' <summary>
    ''' Returns the data followed by the 2t parity symbols: the remainder of data(x)·x^2t divided
    ''' by g(x).
    ''' </summary>
    Public Function RSEncode(ByVal bytData() As Byte) As Byte()
        Dim intParityLen As Integer = 2 * intMaxCorrections
        Dim intParity(intParityLen) As Integer      ' one spare entry keeps the shift simple
        For Each bytSymbol As Byte In bytData
            Dim intFeedback As Integer = bytSymbol Xor intParity(0)
            For intJ As Integer = 0 To intParityLen - 1
                intParity(intJ) = intParity(intJ + 1) Xor Mult(intFeedback, intGenerator(intJ + 1))
            Next
        Next
        Dim bytCode(bytData.Length + intParityLen - 1) As Byte
        Array.Copy(bytData, bytCode, bytData.Length)
        For intJ As Integer = 0 To intParityLen - 1
            bytCode(bytData.Length + intJ) = CByte(intParity(intJ))
        Next
        Return bytCode
    End Function

    ''' <summary>
    ''' Returns the first n - 2t symbols of bytCodeword, corrected, with blnOK True when at most t
    ''' symbols were wrong. Otherwise blnOK is False and the data part comes back uncorrected. Uses
    ''' Berlekamp-Massey, a Chien search over the n positions and Forney, then checks the
    ''' syndromes of the result. An empty array only when there is no data part.
    ''' </summary>
    Public Function RSDecode(ByVal bytCodeword() As Byte, ByRef blnOK As Boolean) As Byte()
        Dim intT As Integer = intMaxCorrections
        Dim intN As Integer = bytCodeword.Length
        blnOK = False
        If intN <= 2 * intT Then Return New Byte() {}

        Dim intCode(intN - 1) As Integer
        For intI As Integer = 0 To intN - 1
            intCode(intI) = bytCodeword(intI)
        Next
        Dim intSyn() As Integer = Syndromes(intCode)
        If Array.TrueForAll(intSyn, Function(s) s = 0) Then
            blnOK = True
        Else
            ' Berlekamp-Massey: intLambda(x) is the error locator, lowest power first.
            Dim intLambda(2 * intT) As Integer
            Dim intPrev(2 * intT) As Integer
            intLambda(0) = 1
            intPrev(0) = 1
            Dim intL As Integer = 0
            Dim intShift As Integer = 1
            Dim intPrevDisc As Integer = 1
            For intK As Integer = 0 To 2 * intT - 1
                Dim intDisc As Integer = intSyn(intK)
                For intI As Integer = 1 To intL
                    intDisc = intDisc Xor Mult(intLambda(intI), intSyn(intK - intI))
                Next
                If intDisc = 0 Then
                    intShift += 1
                Else
                    Dim intCoef As Integer = Divide(intDisc, intPrevDisc)
                    Dim intSaved() As Integer = CType(intLambda.Clone(), Integer())
                    For intI As Integer = intShift To 2 * intT
                        intLambda(intI) = intLambda(intI) Xor Mult(intCoef, intPrev(intI - intShift))
                    Next
                    If 2 * intL <= intK Then
                        intL = intK + 1 - intL
                        intPrev = intSaved
                        intPrevDisc = intDisc
                        intShift = 1
                    Else
                        intShift += 1
                    End If
                End If
            Next
            If intL > intT Then Return DataPart(bytCodeword, intT)

            ' intOmega(x) = S(x)·Lambda(x) mod x^2t, the error evaluator.
            Dim intOmega(2 * intT - 1) As Integer
            For intI As Integer = 0 To 2 * intT - 1
                For intJ As Integer = 0 To intI
                    intOmega(intI) = intOmega(intI) Xor Mult(intLambda(intJ), intSyn(intI - intJ))
                Next
            Next

            ' Chien search: symbol intPos stands for x^(n-1-intPos), so its locator is
            ' X = α^(n-1-intPos) and Lambda(1/X) = 0 marks an error there. Forney gives the value
            ' Omega(1/X) / Lambda'(1/X) for roots starting at α^1.
            Dim intFound As Integer = 0
            For intPos As Integer = 0 To intN - 1
                Dim intXInv As Integer = intExp((intFieldMax - (intN - 1 - intPos) Mod intFieldMax) Mod intFieldMax)
                If Evaluate(intLambda, intXInv, 0) = 0 Then
                    intFound += 1
                    Dim intDeriv As Integer = Evaluate(intLambda, intXInv, 1)
                    If intDeriv = 0 Then Return DataPart(bytCodeword, intT)
                    intCode(intPos) = intCode(intPos) Xor Divide(Evaluate(intOmega, intXInv, 0), intDeriv)
                End If
            Next
            If intFound <> intL OrElse Not Array.TrueForAll(Syndromes(intCode), Function(s) s = 0) Then
                Return DataPart(bytCodeword, intT)
            End If
            blnOK = True
        End If

        Dim bytData(intN - 2 * intT - 1) As Byte
        For intI As Integer = 0 To bytData.Length - 1
            bytData(intI) = CByte(intCode(intI))
        Next
        Return bytData
    End Function

    ' S_i = c(α^i) for i = 1 .. 2t, by Horner over the symbols in order.
    Private Function Syndromes(ByVal intCode() As Integer) As Integer()
        Dim intSyn(2 * intMaxCorrections - 1) As Integer
        For intI As Integer = 0 To intSyn.Length - 1
            For Each intSymbol As Integer In intCode
                intSyn(intI) = Mult(intSyn(intI), intExp(intI + 1)) Xor intSymbol
            Next
        Next
        Return intSyn
    End Function

    ' Evaluates a polynomial (lowest power first) at intX. intStep 0 takes every term; intStep 1
    ' takes only the odd terms divided by x, which is the formal derivative in GF(2^m).
    Private Function Evaluate(ByVal intPoly() As Integer, ByVal intX As Integer, ByVal intStep As Integer) As Integer
        Dim intSum As Integer = 0
        For intI As Integer = intPoly.Length - 1 To intStep Step -1
            If intStep = 0 OrElse intI Mod 2 = 1 Then
                intSum = intSum Xor Mult(intPoly(intI), Power(intX, intI - intStep))
            End If
        Next
        Return intSum
    End Function

    Private Function DataPart(ByVal bytCodeword() As Byte, ByVal intT As Integer) As Byte()
        Dim bytData(bytCodeword.Length - 2 * intT - 1) As Byte
        Array.Copy(bytCodeword, bytData, bytData.Length)
        Return bytData
    End Function

    Private Function Mult(ByVal intA As Integer, ByVal intB As Integer) As Integer
        If intA = 0 OrElse intB = 0 Then Return 0
        Return intExp(intLog(intA) + intLog(intB))
    End Function

    Private Function Divide(ByVal intA As Integer, ByVal intB As Integer) As Integer
        If intA = 0 Then Return 0
        Return intExp(intLog(intA) + intFieldMax - intLog(intB))
    End Function

    Private Function Power(ByVal intX As Integer, ByVal intE As Integer) As Integer
        If intE = 0 Then Return 1
        If intX = 0 Then Return 0
        Return intExp((intLog(intX) * intE) Mod intFieldMax)
    End Function

End Class
