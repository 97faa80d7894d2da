Imports System.Net.Sockets

' Two TNCs on crossed virtual audio lines (A plays on line 1 and hears line 2, B the other way),
' driven by their hosts over the control and data ports
Public Class ArqTests

    Private ReadOnly strAudioDir As String = IO.Path.Combine(IO.Path.GetTempPath, "tnc-audio-" & Guid.NewGuid.ToString("N"))

    Private Function StartTnc(ByVal strCall As String, ByVal strCapture As String, ByVal strPlayback As String) As TncProcess
        Return New TncProcess("MyCallsign=" & strCall & vbLf & "CaptureDevice=" & strCapture & vbLf & "PlaybackDevice=" & strPlayback, Nothing, strAudioDir)
    End Function

    Private Function OpenData(ByVal objTNC As TncProcess) As TcpClient
        Dim tcpData As TcpClient = objTNC.ConnectDataPort
        Assert.Equal("CMD", objTNC.ReadLine)
        Return tcpData
    End Function

    Private Shared Function ReadBytes(ByVal tcpData As TcpClient, ByVal intCount As Integer) As Byte()
        Dim bytData(intCount - 1) As Byte
        Dim intRead As Integer = 0
        While intRead < intCount
            Dim intNew As Integer = tcpData.GetStream.Read(bytData, intRead, intCount - intRead)
            If intNew = 0 Then Throw New IO.IOException("data port closed")
            intRead += intNew
        End While
        Return bytData
    End Function

    ' Repeats a query until its reply is the one expected (the link answers in its own time)
    Private Shared Sub WaitForReply(ByVal objTNC As TncProcess, ByVal strCommand As String, ByVal strReply As String)
        Dim dttGiveUp As Date = Now.AddSeconds(15)
        Do
            Dim strLast As String = objTNC.Command(strCommand).LastOrDefault(Function(strLine) strLine.StartsWith(strCommand))
            If strLast = strReply Then Exit Sub
            If Now > dttGiveUp Then Assert.Equal(strReply, strLast)
            Threading.Thread.Sleep(300)
        Loop
    End Sub

    <Fact>
    Public Sub ArqSessionConnectsCarriesDataAndDisconnects()
        Dim bytSent(299) As Byte
        Call New Random(6).NextBytes(bytSent)
        Using objA As TncProcess = StartTnc("A1AAA", "Virtual Line 2-a1", "Virtual Line 1-1a"),
              objB As TncProcess = StartTnc("B2BBB", "Virtual Line 1-1a", "Virtual Line 2-a1")
            Assert.Equal({"FAULT Connect Failure"}, objA.Command("CONNECT B2BBB"))
            objA.Command("CODEC TRUE")
            objB.Command("CODEC TRUE")
            objB.Command("LISTEN TRUE")
            objB.Command("MYAUX C3CCC")
            Using tcpA As TcpClient = OpenData(objA), tcpB As TcpClient = OpenData(objB)
                tcpA.GetStream.Write(bytSent, 0, bytSent.Length)
                WaitForReply(objA, "OUTQUEUED", "OUTQUEUED 300")
                Assert.Contains("CONNECT IN PROCESS", objA.Command("CONNECT B2BBB"))
                Assert.Equal("CONNECTED B2BBB 1600", objA.WaitFor("CONNECTED"))
                Assert.Equal({"FAULT not in DISCONNECTED state"}, objA.Command("SENDID 0").Where(Function(strLine) strLine.StartsWith("FAULT")))
                Assert.Equal(bytSent, ReadBytes(tcpB, 300))
                Assert.Equal("CONNECTED A1AAA 1600", objB.WaitFor("CONNECTED"))
                WaitForReply(objA, "BUFFERS", "BUFFERS 0 300 0 300 300")
                objA.Command("DISCONNECT")
                objA.WaitFor("DISCONNECTED")
                objB.WaitFor("DISCONNECTED")
                Assert.Equal({"STATE Disconnected"}, objB.Command("STATE"))

                ' A call given by MYAUX answers, at the 500 Hz that A's BW sets and B learns from
                ' A's first data frame; the IRS ends this session
                tcpA.GetStream.Write(bytSent, 0, 44)
                WaitForReply(objA, "OUTQUEUED", "OUTQUEUED 44")
                objA.Command("BW 500")
                objA.Command("CONNECT C3CCC")
                Assert.Equal("CONNECTED C3CCC 500", objA.WaitFor("CONNECTED"))
                Assert.Equal(bytSent.Take(44).ToArray, ReadBytes(tcpB, 44))
                Assert.Equal("CONNECTED A1AAA 500", objB.WaitFor("CONNECTED"))
                objB.Command("DISCONNECT")
                objB.WaitFor("DISCONNECTED")
                objA.WaitFor("DISCONNECTED")

                ' Nobody answers: MAXCONREQ tries (a request lasts 1.5 s), then Disconnected
                objA.Command("MAXCONREQ 3")
                Dim dttStart As Date = Now
                Assert.Contains("CONNECT IN PROCESS", objA.Command("CONNECT N0BODY"))
                objA.WaitFor("NEWSTATE Disconnected")
                Assert.InRange((Now - dttStart).TotalSeconds, 3 * 1.5, 20)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FecBroadcastReachesAListeningTnc()
        Dim bytSent(99) As Byte
        Call New Random(8).NextBytes(bytSent)
        Using objA As TncProcess = StartTnc("A1AAA", "Virtual Line 2-a1", "Virtual Line 1-1a"),
              objB As TncProcess = StartTnc("B2BBB", "Virtual Line 1-1a", "Virtual Line 2-a1")
            objA.Command("CODEC TRUE")
            objB.Command("CODEC TRUE")
            Assert.StartsWith("FAULT", objA.Command("FECSEND 700").Single)
            Using tcpA As TcpClient = OpenData(objA), tcpB As TcpClient = OpenData(objB)
                For Each strBW As String In {"500", "1600", "off"}
                    objB.Command("FECRCV " & If(strBW = "off", "FALSE", "TRUE"))
                    tcpA.GetStream.Write(bytSent, 0, bytSent.Length)
                    WaitForReply(objA, "OUTQUEUED", "OUTQUEUED 100")
                    objA.Command("FECSEND " & If(strBW = "off", "1600", strBW))
                    If strBW <> "off" Then
                        ' 100 bytes in whole frames of 16-byte blocks: 128 bytes, zero padded
                        Dim bytRcvd() As Byte = ReadBytes(tcpB, 128)
                        Assert.Equal(bytSent, bytRcvd.Take(100).ToArray)
                        Assert.All(bytRcvd.Skip(100), Sub(bytPad) Assert.Equal(0, CInt(bytPad)))
                    End If
                    objA.WaitFor("NEWSTATE Disconnected")
                Next
                Threading.Thread.Sleep(1500)
                Assert.Equal(0, tcpB.Available)
            End Using
        End Using
    End Sub

    ' The modes MODE names while the receiving host has not yet got intCount bytes
    Private Shared Function ModesWhileSending(ByVal objTNC As TncProcess, ByVal tcpData As TcpClient, ByVal intCount As Integer) As List(Of String)
        Dim lstModes As New List(Of String)
        Dim dttGiveUp As Date = Now.AddSeconds(60)
        While tcpData.Available < intCount And Now < dttGiveUp
            Threading.Thread.Sleep(500)
            lstModes.AddRange(objTNC.Command("MODE").Where(Function(strLine) strLine.StartsWith("MODE")))
        End While
        Return lstModes
    End Function

    <Fact>
    Public Sub ArqTurnsChangeWithBreakOverAndAutobreak()
        Dim bytFromA(1199), bytFromB(99), bytAuto(49), bytRobust(299) As Byte
        Call New Random(7).NextBytes(bytFromA)
        Call New Random(9).NextBytes(bytFromB)
        Call New Random(11).NextBytes(bytAuto)
        Call New Random(13).NextBytes(bytRobust)
        Using objA As TncProcess = StartTnc("A1AAA", "Virtual Line 2-a1", "Virtual Line 1-1a"),
              objB As TncProcess = StartTnc("B2BBB", "Virtual Line 1-1a", "Virtual Line 2-a1")
            objA.Command("CODEC TRUE")
            objB.Command("CODEC TRUE")
            Assert.Equal({"OVER Not in IRS or ISS state, Over request ignored"}, objA.Command("OVER"))
            Using tcpA As TcpClient = OpenData(objA), tcpB As TcpClient = OpenData(objB)
                tcpA.GetStream.Write(bytFromA, 0, bytFromA.Length)
                WaitForReply(objA, "OUTQUEUED", "OUTQUEUED 1200")
                objA.Command("CONNECT B2BBB")
                objA.WaitFor("CONNECTED")
                ' A long transfer climbs to the faster modes
                Assert.Contains(ModesWhileSending(objA, tcpB, 1200), Function(strMode) Not strMode.EndsWith("4FSK"))
                Assert.Equal(bytFromA, ReadBytes(tcpB, 1200))
                Assert.Equal({"BREAK - Not in IRS state, break request ignored"}, objA.Command("BREAK"))

                ' B's host breaks in and sends
                tcpB.GetStream.Write(bytFromB, 0, bytFromB.Length)
                WaitForReply(objB, "OUTQUEUED", "OUTQUEUED 100")
                Assert.Contains("BREAK - Break initiated", objB.Command("BREAK"))
                objB.WaitFor("NEWSTATE ISS")
                objA.WaitFor("NEWSTATE IRS")
                Assert.Equal(bytFromB, ReadBytes(tcpA, 100))

                ' With AUTOBREAK A takes the turn back when its host writes
                objA.Command("AUTOBREAK TRUE")
                tcpA.GetStream.Write(bytAuto, 0, bytAuto.Length)
                objA.WaitFor("NEWSTATE ISS")
                Assert.Equal(bytAuto, ReadBytes(tcpB, 50))

                ' ROBUST holds the ISS to 4FSK
                objA.Command("ROBUST TRUE")
                tcpA.GetStream.Write(bytRobust, 0, bytRobust.Length)
                ' (MODE names the last frame's mode: the one before ROBUST until the first frame)
                Dim lstRobust As List(Of String) = ModesWhileSending(objA, tcpB, 300).SkipWhile(Function(strMode) Not strMode.EndsWith("4FSK")).ToList
                Assert.NotEmpty(lstRobust)
                Assert.All(lstRobust, Sub(strMode) Assert.Equal("MODE 8 Car 4FSK", strMode))
                Assert.Equal(bytRobust, ReadBytes(tcpB, 300))

                ' OVER from the ISS hands the turn to B
                Assert.Contains("OVER OVER initiated", objA.Command("OVER"))
                objA.WaitFor("NEWSTATE IRS")
                objB.WaitFor("NEWSTATE ISS")
            End Using
        End Using
    End Sub

    ' Plays a tone (or noise, dblHz 0) on a virtual line from intFromMs to intToMs from now, as a
    ' third station would
    Private Sub PlayTone(ByVal intLine As Integer, ByVal dblHz As Double, ByVal intFromMs As Integer, ByVal intToMs As Integer)
        Dim objNoise As New Random(5)
        Dim lngStart As Long = CLng((DateTime.UtcNow - New DateTime(2024, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds * 12000) + 12 * intFromMs
        Dim intCount As Integer = 12 * (intToMs - intFromMs)
        Dim bytTone(2 * intCount - 1) As Byte
        For intN As Integer = 0 To intCount - 1
            Dim dblValue As Double = If(dblHz = 0, 2 * objNoise.NextDouble - 1, Math.Cos(2 * Math.PI * dblHz * intN / 12000))
            BitConverter.GetBytes(CShort(If(dblHz = 0, 30000, 10000) * dblValue)).CopyTo(bytTone, 2 * intN)
        Next
        Dim strFolder As String = IO.Path.Combine(strAudioDir, "line" & intLine)
        Dim strTemp As String = IO.Path.Combine(strFolder, Guid.NewGuid.ToString("N") & ".tmp")
        IO.Directory.CreateDirectory(strFolder)
        IO.File.WriteAllBytes(strTemp, bytTone)
        IO.File.Move(strTemp, IO.Path.Combine(strFolder, String.Format("{0}_{1}_12000_{2}_0.pcm", lngStart, intCount, Process.GetCurrentProcess.Id)))
    End Sub

    <Fact>
    Public Sub ArqMendsALostCarrierAndStepsDownInNoise()
        Dim bytSent(175), bytClimb(447), bytNoisy(299), bytAfter(99) As Byte     ' 176: one 4FSK frame of 8 packets
        For Each bytData As Byte() In {bytSent, bytClimb, bytNoisy, bytAfter}
            Call New Random(bytData.Length).NextBytes(bytData)
        Next
        Using objA As TncProcess = StartTnc("A1AAA", "Virtual Line 2-a1", "Virtual Line 1-1a"),
              objB As TncProcess = StartTnc("B2BBB", "Virtual Line 1-1a", "Virtual Line 2-a1")
            objA.Command("CODEC TRUE")
            objB.Command("CODEC TRUE")
            Using tcpA As TcpClient = OpenData(objA), tcpB As TcpClient = OpenData(objB)
                tcpA.GetStream.Write(bytSent, 0, bytSent.Length)
                WaitForReply(objA, "OUTQUEUED", "OUTQUEUED 176")
                objA.Command("CONNECT B2BBB")
                objA.WaitFor("CONNECTED")
                ' A tone on carrier 0 (843.75 Hz) over about 15 of its first 28 bytes in the first
                ' frame: more than its data block mends (10), fewer than data and parity block (23)
                Dim dttConnected As Date = Now
                PlayTone(1, 843.75, 750, 2000)
                Assert.Equal(bytSent, ReadBytes(tcpB, 176))
                ' The second frame's parity block mended it; the data block again would take a third
                Assert.InRange((Now - dttConnected).TotalSeconds, 8, 13.5)
                WaitForReply(objA, "BUFFERS", "BUFFERS 0 176 0 176 176")

                ' Two frames climb to 8PSK; in noise its frame and the repeat go unanswered, the
                ' mode steps down, and the next data goes in a slower mode
                tcpA.GetStream.Write(bytClimb, 0, bytClimb.Length)
                Assert.Equal(bytClimb, ReadBytes(tcpB, 448))
                PlayTone(1, 0, 0, 9000)
                tcpA.GetStream.Write(bytNoisy, 0, bytNoisy.Length)
                Assert.Contains("MODE 8 Car 8PSK", ModesWhileSending(objA, tcpB, 300))
                Assert.Equal(bytNoisy, ReadBytes(tcpB, 300))
                tcpA.GetStream.Write(bytAfter, 0, bytAfter.Length)
                Assert.Equal(bytAfter, ReadBytes(tcpB, 100))
                Assert.Contains(objA.Command("MODE").Last, {"MODE 8 Car 4FSK", "MODE 8 Car 4PSK", "MODE 8 Car 8QAM"})
            End Using
        End Using
    End Sub

End Class
