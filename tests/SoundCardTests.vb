' Two programs started as a user would, talking over crossed virtual audio lines
Public Class SoundCardTests

    Public Const LineSettingsA As String = "CaptureDevice=Virtual Line 2-a1" & vbLf & "PlaybackDevice=Virtual Line 1-1a" & vbLf
    Public Const LineSettingsB As String = "CaptureDevice=Virtual Line 1-1a" & vbLf & "PlaybackDevice=Virtual Line 2-a1" & vbLf

    <Fact>
    Public Sub TwoTncsHearEachOtherOnCrossedLines()
        Using objA As New TncProcess(LineSettingsA & "MyCallsign=K1AAA" & vbLf & "MyGridsquare=FN31PR"),
              objB As New TncProcess("MyCallsign=K2BBB" & vbLf & LineSettingsB)
            Assert.Equal({"CAPTUREDEVICES Virtual Line 1-1a,Virtual Line 2-a1,Virtual Line 3-b2,Virtual Line 4-98"}, objA.Command("CAPTUREDEVICES"))
            ' B's capture device is set to a line that does not exist, so turning the codec on
            ' must fail with FAULT; a valid line then lets it reach Disconnected.
            objB.Command("CAPTURE No Such Line")
            Assert.StartsWith("FAULT", objB.Command("CODEC TRUE").Single)
            objB.Command("CAPTURE Virtual Line 1-1a")
            Assert.Equal({"NEWSTATE Disconnected"}, objB.Command("CODEC TRUE"))
            Assert.Equal({"NEWSTATE Disconnected"}, objA.Command("CODEC TRUE"))

            ' SENDID produces no reply lines before its prompt; B must then hear the ID and report
            ' A's callsign and grid square from A's settings.
            Assert.Empty(objA.Command("SENDID 0"))
            Assert.Equal("MONCALL K1AAA (FN31PR)", objB.WaitFor("MONCALL"))

            Assert.Equal({"TWOTONETEST True"}, objA.Command("TWOTONETEST"))
            ' The pause gives B time to hear the two tones so it reports the channel busy.
            Threading.Thread.Sleep(2000)
            Assert.Equal({"BUSY True"}, objB.Command("BUSY"))

            Assert.Equal({"NEWSTATE Offline"}, objA.Command("CODEC FALSE"))
            Assert.Equal({"STATE Offline"}, objA.Command("STATE"))
        End Using
    End Sub

End Class
