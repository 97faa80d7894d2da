''' <summary>
''' Time-stamped log lines appended to files beside the exe.
''' </summary>
Public Module WMLogs

    Private objLogLock As New Object

    Public Sub Exception(ByVal strText As String)
        AppendLine("TNC Exceptions.log", strText)
    End Sub

    Public Sub WriteDebug(ByVal strText As String)
        AppendLine("TNC Debug.log", strText)
    End Sub

    Private Sub AppendLine(ByVal strFile As String, ByVal strText As String)
        Try
            SyncLock objLogLock
                IO.File.AppendAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strFile), _
                    Date.UtcNow.ToString("yyyy/MM/dd HH:mm:ss.fff") & " " & strText & vbCrLf)
            End SyncLock
        Catch
            ' A log that cannot be written must not stop the TNC
        End Try
    End Sub

End Module
