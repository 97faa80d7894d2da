' Placeholders for the modem members of WMInterface that later issues write.
Partial Public Class WMInterface
    Friend objEncode As New WMEncode
End Class
