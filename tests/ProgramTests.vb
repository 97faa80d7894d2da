Imports System.IO
Imports System.Net.Sockets

' The program as its users run it: started under Mono, driven over its control and data ports
Public Class ProgramTests

    <Fact>
    Public Sub ControlPortAnswersTheHostsCommands()
        ' Command returns the lines the control port sent back. A command that sets a value
        ' answers with no lines.
        Using objTNC As New TncProcess("")
            Assert.Empty(objTNC.Command("MYC W1AW"))
            Assert.Equal({"MYC W1AW"}, objTNC.Command("MYC"))
            Assert.StartsWith("FAULT Invalid radio callsign", objTNC.Command("MYC 123").Single)
            objTNC.Command("LISTEN FALSE")
            Assert.Equal({"LISTEN False"}, objTNC.Command("LISTEN"))
            Assert.StartsWith("FAULT Invalid parameter", objTNC.Command("DRIVELEVEL 101").Single)
            Assert.Equal({"FAULT parameter out of range"}, objTNC.Command("MAXCONREQ 16"))
            ' MYAUX drops empty list entries. AUXBW keeps them as 0 and fills the list to ten
            ' values. SUFFIX drops the slash.
            objTNC.Command("MYAUX K1ABC,,N0CALL-7")
            Assert.Equal({"MYAUX K1ABC,N0CALL-7"}, objTNC.Command("MYAUX"))
            objTNC.Command("AUXBW 500,,1600")
            Assert.Equal({"AUXBW 500,0,1600,0,0,0,0,0,0,0"}, objTNC.Command("AUXBW"))
            objTNC.Command("SUFFIX /P")
            Assert.Equal({"SUFFIX P"}, objTNC.Command("SUFFIX"))
            Assert.StartsWith("PORTS", objTNC.Command("PORTS").Single)
            Assert.Equal({"PROCESSID " & objTNC.Program.Id}, objTNC.Command("PROCESSID"))
            Assert.Matches("^VERSION \d+\.\d+\.\d+\.\d+$", objTNC.Command("VERSION").Single)
            Assert.Equal({"STATE Offline"}, objTNC.Command("STATE"))
            Assert.Equal({"ISREGISTERED False"}, objTNC.Command("ISREGISTERED"))
            ' An unknown command comes back upper-cased inside the fault.
            Assert.Equal({"FAULT Command not recognized (FOO BAR)"}, objTNC.Command("foo bar"))
            Assert.Equal({"SHOW True"}, objTNC.Command("SHOW"))
            objTNC.Command("SHOW FALSE")
            ' The SHOW change is only seen after a delay, hence the pause before the query.
            Threading.Thread.Sleep(500)
            Assert.Equal({"SHOW False"}, objTNC.Command("SHOW"))
            ' CLOSE gets no reply, and the process must then exit within 10 s.
            Assert.Empty(objTNC.Command("CLOSE"))
            Assert.True(objTNC.Program.WaitForExit(10000))
        End Using
    End Sub

    <Fact>
    Public Sub DataPortServesOnlyWhileAHostIsOnTheControlPort()
        Using objTNC As New TncProcess("")
            Using tcpData As TcpClient = objTNC.ConnectDataPort
                ' The data connection makes the TNC send CMD on the control port, which confirms
                ' that the host is seen.
                Assert.Equal("CMD", objTNC.ReadLine)
                objTNC.Control.Close()
                ' When the control connection closes, the TNC ends the data connection, so Read
                ' returns 0. After a pause the data port also refuses new connections.
                Assert.Equal(0, tcpData.GetStream.Read(New Byte(9) {}, 0, 10))
            End Using
            Threading.Thread.Sleep(500)
            Assert.Throws(Of SocketException)(Function() objTNC.ConnectDataPort)
        End Using
    End Sub

    <Fact>
    Public Sub BasicSetupSavesToTheIniAndTheNextStartReadsIt()
        Dim strFolder As String = Path.Combine(Path.GetTempPath, "tnc-setup-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strFolder)
        ' The INI file points at a fresh folder, so the dialog saves there. The TNC started below
        ' reads its settings from the same folder.
        objINIFile = New INIFile(Path.Combine(strFolder, "WINMOR TNC.ini"))
        ' A control port from 30000 to 31999, since the upper bound of Next is excluded.
        Dim intPort As Integer = New Random().Next(30000, 32000)
        Using dlgSetup As New BasicSetup
            dlgSetup.Show()
            ' Lower-case entries come back upper-cased from the TNC (K1ABC, FN31PR).
            dlgSetup.txtMycall.Text = "k1abc"
            dlgSetup.txtGridSquare.Text = "fn31pr"
            dlgSetup.txtTCIPControl.Text = intPort.ToString
            dlgSetup.txtTCPAddress.Text = "127.0.0.1"
            dlgSetup.cmbCapture.Text = "Virtual Line 2-a1"
            dlgSetup.cmbPlayback.Text = "Virtual Line 1-1a"
            ' The OK click must save the settings and close the dialog with OK.
            dlgSetup.OK_Button.PerformClick()
            Assert.Equal(System.Windows.Forms.DialogResult.OK, dlgSetup.DialogResult)
        End Using
        ' The running TNC takes the devices too: the dialog opened next shows them
        Using dlgNext As New BasicSetup
            dlgNext.Show()
            Assert.Equal({"Virtual Line 2-a1", "Virtual Line 1-1a"}, {dlgNext.cmbCapture.Text, dlgNext.cmbPlayback.Text})
        End Using
        Using objTNC As New TncProcess("", strFolder)
            Assert.Equal({"MYC K1ABC"}, objTNC.Command("MYC"))
            Assert.Equal({"GRIDSQUARE FN31PR"}, objTNC.Command("GRIDSQUARE"))
        End Using
    End Sub

End Class
