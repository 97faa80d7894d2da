Imports System.IO
Imports System.Net
Imports System.Net.Sockets

' The programs share the virtual audio lines, so tests run one at a time
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts a copy of the built program in a folder of its own, with its own ini, as a user would
''' (under Mono), and talks to its control port as a host does.
''' </summary>
Public Class TncProcess
    Implements IDisposable

    ''' <summary>
    ''' Each instance defaults to a fresh temp folder; the constructor replaces it when a folder is
    ''' passed in.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath, "tnc-test-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly ControlPort As Integer
    Public ReadOnly Program As Process
    Public ReadOnly Control As New TcpClient
    Private ReadOnly Shared objRandom As New Random

    ''' <summary>
    ''' When strFolder already holds an ini, that ini and its port are reused and strSettings is
    ''' ignored.
    ''' </summary>
    Public Sub New(ByVal strSettings As String, Optional ByVal strFolder As String = Nothing, Optional ByVal strAudioLinesDir As String = Nothing)
        If strFolder IsNot Nothing Then Folder = strFolder
        Directory.CreateDirectory(Folder)
        For Each strFile As String In {"WINMORTNC.exe", "WINMORTNC.exe.config", "Stubs.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, strFile), Path.Combine(Folder, strFile), True)
        Next
        Dim strIni As String = Path.Combine(Folder, "WINMOR TNC.ini")
        If Not File.Exists(strIni) Then
            ' A pair of ports is needed because the data port is the control port plus one.
            ControlPort = FreePortPair()
            File.WriteAllText(strIni, "[WINMOR TNC Form]" & vbLf & "TCP Control Port=" & ControlPort & vbLf & "TCP Address=127.0.0.1" & vbLf & strSettings)
        Else
            ' Takes the port from the existing ini's "TCP Control Port=" line; First throws if no
            ' such line exists.
            ControlPort = CInt(File.ReadAllLines(strIni).First(Function(l) l.StartsWith("TCP Control Port=")).Split("="c)(1))
        End If
        Dim objStart As New ProcessStartInfo("mono", """" & Path.Combine(Folder, "WINMORTNC.exe") & """") With {.UseShellExecute = False, .WorkingDirectory = Folder}
        If strAudioLinesDir IsNot Nothing Then objStart.EnvironmentVariables("VIRTUAL_AUDIO_LINES_DIR") = strAudioLinesDir
        Program = Process.Start(objStart)
        Dim dttGiveUp As Date = Now.AddSeconds(30)
        Do
            Try
                Control.Connect(IPAddress.Loopback, ControlPort)
                Exit Do
            Catch ex As SocketException When Now < dttGiveUp
                Threading.Thread.Sleep(200)
            End Try
        Loop
        ' Reads that get nothing for 20 seconds throw, which is how WaitFor and Command fail on a
        ' quiet port.
        Control.ReceiveTimeout = 20000
        ' The program greets each new control connection with a CMD prompt.
        Assert.Equal("CMD", ReadLine())
    End Sub

    Private Shared Function FreePortPair() As Integer
        Do
            ' The upper bound is exclusive, so intPort is 20000 to 39999 and its pair at most
            ' 40000.
            Dim intPort As Integer = objRandom.Next(20000, 40000)
            Try
                For Each intTry As Integer In {intPort, intPort + 1}
                    Dim tcpProbe As New TcpListener(IPAddress.Loopback, intTry)
                    ' Starting and stopping a listener shows each port can be bound; a
                    ' SocketException on either sends the loop to another random port.
                    tcpProbe.Start()
                    tcpProbe.Stop()
                Next
                Return intPort
            Catch ex As SocketException
            End Try
        Loop
    End Function

    ' One CR-terminated line from the control port
    Public Function ReadLine() As String
        Dim sbdLine As New Text.StringBuilder
        Do
            Dim intChar As Integer = Control.GetStream.ReadByte
            If intChar = -1 Then Throw New IOException("control port closed")
            If intChar = 13 Then Return sbdLine.ToString
            ' Line feeds are dropped, so both CR LF and LF CR endings give the same text; each
            ' byte becomes one character.
            If intChar <> 10 Then sbdLine.Append(ChrW(intChar))
        Loop
    End Function

    ' Sends a command and returns the lines that come before its CMD prompt
    Public Function Command(ByVal strCommand As String) As List(Of String)
        Dim bytCommand() As Byte = Text.Encoding.ASCII.GetBytes(strCommand & vbCr)
        Control.GetStream.Write(bytCommand, 0, bytCommand.Length)
        Dim lstReplies As New List(Of String)
        Do
            Dim strLine As String = ReadLine()
            ' Any unsolicited lines that arrive before the prompt are returned along with the
            ' command's own replies.
            If strLine = "CMD" Then Return lstReplies
            lstReplies.Add(strLine)
        Loop
    End Function

    ' Reads lines until one starts with the text given; fails when the control port goes quiet
    Public Function WaitFor(ByVal strStart As String) As String
        Do
            Dim strLine As String = ReadLine()
            ' Lines that do not match are discarded.
            If strLine.StartsWith(strStart) Then Return strLine
        Loop
    End Function

    Public Function ConnectDataPort() As TcpClient
        Dim tcpData As New TcpClient
        tcpData.Connect(IPAddress.Loopback, ControlPort + 1)
        tcpData.ReceiveTimeout = 60000
        Return tcpData
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Control.Close()
        ' Closing the control connection gives the program 100 ms to exit by itself before it is
        ' killed.
        If Not Program.WaitForExit(100) Then Program.Kill()
        Program.WaitForExit(5000)
        Try
            ' If files are still held, the folder is left behind rather than failing the test.
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
