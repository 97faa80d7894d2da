' Placeholders for the modem members of WMInterface that later issues write.
Partial Public Class WMInterface
    Friend objEncode As New WMEncode
    Public Function Break() As Boolean
        Throw New NotImplementedException
    End Function
    Public Function Over() As Boolean
        Throw New NotImplementedException
    End Function
    Public Function CaptureDevices() As String
        Throw New NotImplementedException
    End Function
    Public Function PlaybackDevices() As String
        Throw New NotImplementedException
    End Function
    Public Sub ClearOBQueue()
        Throw New NotImplementedException
    End Sub
    Public Function Codec() As Boolean
        Throw New NotImplementedException
    End Function
    Public Function StartCodec(ByRef strFault As String) As Boolean
        Throw New NotImplementedException
    End Function
    Public Function StopCodec(ByRef strFault As String) As Boolean
        Throw New NotImplementedException
    End Function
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
    Public Function SendDisconnectedID(ByRef strFault As String, ByVal intDelay As Integer) As Boolean
        Throw New NotImplementedException
    End Function
    Public Function SpeedTest() As Integer
        Throw New NotImplementedException
    End Function
    Public Function TwoToneTest() As Boolean
        Throw New NotImplementedException
    End Function
    Public Sub DataToSend(ByVal bytData() As Byte)
        Throw New NotImplementedException
    End Sub
End Class
