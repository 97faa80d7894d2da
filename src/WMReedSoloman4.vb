''' <summary>
''' Systematic Reed-Solomon code over GF(16), field polynomial x^4 + x + 1 (&H13), generator
''' roots α^1 .. α^2t, one nibble (0 to 15) per byte. The ACK and control frames use 12 -> 4, t = 4.
''' The members are those of WMReedSoloman8, which does the work for both fields.
''' </summary>
Public Class WMReedSoloman4
    Inherits WMReedSoloman8

    Public Sub New()
        MyBase.New(4, &H13)
    End Sub

End Class
