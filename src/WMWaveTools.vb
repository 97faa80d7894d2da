''' <summary>
''' Wave files of 16 bit mono PCM at 12000 samples/s: the modulator's output, played by the sound
''' card.
''' </summary>
Public Class WMWaveTools

    Public Function WriteWave(ByVal strFilename As String, ByVal intSamples() As Short) As Boolean
        Try
            Using objWriter As New IO.BinaryWriter(IO.File.Create(strFilename))
                objWriter.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
                objWriter.Write(36 + 2 * intSamples.Length)
                objWriter.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
                objWriter.Write(16)                 ' format chunk length
                objWriter.Write(CShort(1))          ' PCM
                objWriter.Write(CShort(1))          ' mono
                objWriter.Write(12000)              ' samples/s
                objWriter.Write(24000)              ' bytes/s
                objWriter.Write(CShort(2))          ' bytes a sample
                objWriter.Write(CShort(16))         ' bits a sample
                objWriter.Write(Text.Encoding.ASCII.GetBytes("data"))
                objWriter.Write(2 * intSamples.Length)
                For Each intSample As Short In intSamples
                    objWriter.Write(intSample)
                Next
            End Using
            Return True
        Catch ex As Exception
            Exception("[WMWaveTools.WriteWave] " & strFilename & " Err: " & ex.ToString)
            Return False
        End Try
    End Function

    ' Returns the bytes of the file's data chunk (the samples), or none when it has none
    Public Function ReadWave(ByVal strFilename As String) As Byte()
        Dim bytFile() As Byte = IO.File.ReadAllBytes(strFilename)
        Dim intPtr As Integer = 12                  ' past "RIFF", the length and "WAVE"
        Do While intPtr + 8 <= bytFile.Length
            Dim intLength As Integer = BitConverter.ToInt32(bytFile, intPtr + 4)
            If Text.Encoding.ASCII.GetString(bytFile, intPtr, 4) = "data" Then
                Dim bytData(Math.Min(intLength, bytFile.Length - intPtr - 8) - 1) As Byte
                Array.Copy(bytFile, intPtr + 8, bytData, 0, bytData.Length)
                Return bytData
            End If
            intPtr += 8 + intLength + (intLength And 1)     ' chunks are padded to even lengths
        Loop
        Return New Byte() {}
    End Function

End Class
