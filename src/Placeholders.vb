' Temporary: the coding classes (issue 3) and stubs arrive from their branches.
Public Class WMReedSoloman8
    Public Property MaxCorrections As Integer
    Public Function RSEncode(ByVal bytData() As Byte) As Byte()
        Throw New NotImplementedException
    End Function
    Public Function RSDecode(ByVal bytData() As Byte, ByRef blnOK As Boolean) As Byte()
        Throw New NotImplementedException
    End Function
End Class
Public Class WMReedSoloman4
    Inherits WMReedSoloman8
End Class
Public Class Viterbi
    Public Sub GenerateMetrics(ByVal a As Integer, ByVal b As Double, ByVal c As Integer, ByVal d As Integer)
    End Sub
    Public Sub ResetEncoder()
    End Sub
    Public Function EncodeBytesToSymbolBits(ByVal bytData() As Byte, ByVal blnSoft As Boolean) As Byte()
        Throw New NotImplementedException
    End Function
    Public Function DecodeFromSymbolBits(ByVal bytData() As Byte) As Byte()
        Throw New NotImplementedException
    End Function
End Class
Public Class WMFFT
    Public Sub FourierTransform(ByVal n As Integer, ByVal a() As Double, ByVal b() As Double, ByVal c() As Double, ByVal d() As Double, ByVal inv As Boolean)
        Throw New NotImplementedException
    End Sub
End Class
