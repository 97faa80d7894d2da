''' <summary>
''' Radix-2 complex FFT. The forward transform is unscaled with a positive exponent,
''' X(k) = sum of x(n)·e^(+j2πkn/N), so a tone e^(-j2πkn/N) lands in bin k and the real cosine
''' of bin k shows in bins k and N-k. The inverse uses e^(-j2πkn/N) and scales by 1/N.
''' </summary>
Public Class WMFFT

    ''' <summary>
    ''' Transforms n points (a power of 2) of RealIn/ImagIn into RealOut/ImagOut, which the caller
    ''' sizes to at least n. The inputs are left unchanged.
    ''' </summary>
    Public Sub FourierTransform(ByVal n As Integer, ByVal RealIn() As Double, ByVal ImagIn() As Double, ByVal RealOut() As Double, ByVal ImagOut() As Double, ByVal Inverse As Boolean)
        Dim intBits As Integer = 0
        While (1 << intBits) < n
            intBits += 1
        End While

        ' Bit-reversed copy, then butterflies in place on the outputs.
        For intI As Integer = 0 To n - 1
            Dim intRev As Integer = 0
            For intB As Integer = 0 To intBits - 1
                If (intI And (1 << intB)) <> 0 Then intRev = intRev Or (1 << (intBits - 1 - intB))
            Next
            RealOut(intRev) = RealIn(intI)
            ImagOut(intRev) = ImagIn(intI)
        Next

        Dim dblSign As Double = If(Inverse, -1.0, 1.0)
        Dim intSpan As Integer = 1
        While intSpan < n
            For intK As Integer = 0 To intSpan - 1
                ' Twiddle e^(±jπk/intSpan), computed once per stage and k.
                Dim dblAngle As Double = dblSign * Math.PI * intK / intSpan
                Dim dblCos As Double = Math.Cos(dblAngle)
                Dim dblSin As Double = Math.Sin(dblAngle)
                For intTop As Integer = intK To n - 1 Step 2 * intSpan
                    Dim intBot As Integer = intTop + intSpan
                    Dim dblReal As Double = RealOut(intBot) * dblCos - ImagOut(intBot) * dblSin
                    Dim dblImag As Double = RealOut(intBot) * dblSin + ImagOut(intBot) * dblCos
                    RealOut(intBot) = RealOut(intTop) - dblReal
                    ImagOut(intBot) = ImagOut(intTop) - dblImag
                    RealOut(intTop) += dblReal
                    ImagOut(intTop) += dblImag
                Next
            Next
            intSpan *= 2
        End While

        If Inverse Then
            For intI As Integer = 0 To n - 1
                RealOut(intI) /= n
                ImagOut(intI) /= n
            Next
        End If
    End Sub

End Class
