' Placeholders for the modem members of WMInterface that later issues write.
Partial Public Class WMInterface
    Friend objEncode As New WMEncode
    Public Function GetDataMode() As String
        Throw New NotImplementedException
    End Function
End Class
