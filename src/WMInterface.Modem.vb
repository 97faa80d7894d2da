' Placeholders for the modem members of WMInterface that later issues write.
Partial Public Class WMInterface
    Friend objEncode As New WMEncode
    Public Function Break() As Boolean
        Throw New NotImplementedException
    End Function
    Public Function Over() As Boolean
        Throw New NotImplementedException
    End Function
    Public Sub ClearOBQueue()
        Throw New NotImplementedException
    End Sub
    Public Function Connect(ByVal strCall As String) As Boolean
        Throw New NotImplementedException
    End Function
    Public Sub Disconnect()
        Throw New NotImplementedException
    End Sub
    Public Sub DirtyDisconnect()
        Throw New NotImplementedException
    End Sub
    Public Function FECSEND(ByRef strFault As String, ByVal strParameter As String) As Boolean
        Throw New NotImplementedException
    End Function
    Public Function GetDataMode() As String
        Throw New NotImplementedException
    End Function
    Public Function OneMinuteThroughput() As Integer
        Throw New NotImplementedException
    End Function
    Public Sub DataToSend(ByVal bytData() As Byte)
        Throw New NotImplementedException
    End Sub
End Class
