Imports System.Configuration
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports RemoteOnOff
Imports Xunit

' The forms as the program joins them, under Xvfb. The WMI stand-in (WbemScripting.dll,
' machines.txt) lies beside RemoteOnOff.exe in this folder and logs to shutdown.log.
<Collection("forms")>
Public Class FmOnOffTests
    Implements IDisposable

    ''' <summary>
    ''' Both LogLines and RunExe use this folder, so the log that a child RemoteOnOff process writes
    ''' is read from the same place the tests look.
    ''' </summary>
    Shared ReadOnly Dir As String = Path.GetDirectoryName(GetType(FmOnOffTests).Assembly.Location)
    ReadOnly Form As FmOnOff

    Public Sub New()
        ' Wake-on-LAN goes to 127.0.0.1, never to the broadcast address.
        Dim settings = CType(GetType(FmOnOff).Assembly.GetType("My.MySettings").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
        settings("WolAddress") = "127.0.0.1"
        ' A fresh temporary working directory for each test means any file the form opens by a
        ' relative path starts out absent.
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "onoff-" & Guid.NewGuid().ToString("N"))).FullName
        Form = New FmOnOff()
        Form.Show()
        ' Lets the messages queued by Show be handled before a test reads the controls, such as
        ' TbRes in StartShowsVersion.
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Close()
        Form.Dispose()
    End Sub

    ''' <summary>
    ''' Searches nested controls too and takes the first match; a name with no match throws. The
    ''' Object result is late bound, so callers can read .Text or assign it to a typed variable.
    ''' </summary>
    Friend Shared Function Find(ByVal owner As Control, ByVal name As String) As Object
        Return owner.Controls.Find(name, True)(0)
    End Function

    Private Function Result() As String
        Return Find(Form, "TbRes").Text
    End Function

    Private Sub Fill(ByVal host As String, ByVal user As String, ByVal pw As String)
        Find(Form, "TbWs").Text = host
        Find(Form, "TbUser").Text = user
        Find(Form, "TbPw").Text = pw
    End Sub

    ''' <summary>
    ''' The log is shared by every test and never cleared, so tests compare only its last line or
    ''' its length before and after; a missing log counts as empty.
    ''' </summary>
    Private Shared Function LogLines() As String()
        Dim log = Path.Combine(Dir, "shutdown.log")
        Return If(File.Exists(log), File.ReadAllLines(log), New String() {})
    End Function

    Private Shared Function Receive(ByVal udp As UdpClient) As Byte()
        ' With a five-second timeout, a packet that never comes makes Receive throw and fail the
        ' test instead of hanging.
        udp.Client.ReceiveTimeout = 5000
        Dim from As New IPEndPoint(IPAddress.Any, 0)
        Return udp.Receive(from)
    End Function

    Friend Shared Function RunExe(ByVal args As String) As String
        Dim p = Process.Start(New ProcessStartInfo(Path.Combine(Dir, "RemoteOnOff"), "RemoteOnOff.exe " & args) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Dir})
        ' Standard output is read to the end before waiting, so a full output pipe cannot block
        ' the child while the test waits for it to exit.
        Dim out = p.StandardOutput.ReadToEnd()
        Assert.True(p.WaitForExit(30000))
        Return out
    End Function

    <Fact>
    Public Sub StartShowsVersion()
        ' Matches, for example, "Ver 1.02.03" followed by CRLF at the very start of the result
        ' box.
        Assert.Matches("^Ver \d+\.\d\d\.\d\d\r\n", Result())
    End Sub

    <Fact>
    Public Sub PingByButtonAndByEnter()
        Find(Form, "TbIP").Text = "127.0.0.1"
        Find(Form, "BtPing").PerformClick()
        Assert.EndsWith("Ping 127.0.0.1: OK" & vbCrLf, Result())
        Find(Form, "TbIP").Text = "no-such-host.invalid"
        ' Calls the protected OnKeyPress with char 13, so the box's KeyPress handlers run as if
        ' Enter were typed.
        GetType(Control).GetMethod("OnKeyPress", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Find(Form, "TbIP"), {New KeyPressEventArgs(ChrW(13))})
        Assert.EndsWith("Ping no-such-host.invalid: Time Out" & vbCrLf, Result())
        Find(Form, "TbIP").Text = ""
        Find(Form, "BtPing").PerformClick()
        Assert.EndsWith("Ping : Time Out" & vbCrLf, Result())
    End Sub

    <Fact>
    Public Sub WakeOnLanSendsMagicPacket()
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 7779))
            Find(Form, "TbMac").Text = "002264a48dd1"
            Find(Form, "BtOn").PerformClick()
            Dim data = Receive(udp)
            ' 102 bytes = 6 bytes of FF + 16 copies of the 6-byte MAC (6 + 16 × 6).
            Assert.Equal(102, data.Length)
            Assert.Equal(New Byte() {&HFF, &HFF, &HFF, &HFF, &HFF, &HFF}, data.Take(6).ToArray())
            For i = 0 To 15
                ' Copy i starts at byte 6 + 6i (6, 12, …, 96) and holds the hex pairs of
                ' 002264a48dd1.
                Assert.Equal(New Byte() {&H0, &H22, &H64, &HA4, &H8D, &HD1}, data.Skip(6 + i * 6).Take(6).ToArray())
            Next
            Assert.EndsWith("Wake ON : 002264a48dd1" & vbCrLf, Result())
        End Using
    End Sub

    <Theory>
    <InlineData("00226")>
    <InlineData("00zz64a48dd1")>
    Public Sub WakeOnLanRejectsMalformedMac(ByVal mac As String)
        Find(Form, "TbMac").Text = mac
        Find(Form, "BtOn").PerformClick()
        Assert.EndsWith("Wake ON " & mac & ": エラー" & vbCrLf, Result())
    End Sub

    <Fact>
    Public Sub WakeOnLanFromCommandLine()
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 7779))
            Assert.Equal("On 002264a48dd1", RunExe("on 002264a48dd1").Trim())
            Assert.Equal(102, Receive(udp).Length)
        End Using
    End Sub

    <Fact>
    Public Sub EachShutdownOptionReachesWin32Shutdown()
        Fill("\\127.0.0.1", "admin", "secret")
        Dim options = {("RbLogOff", 0), ("RbFLogOff", 4), ("RbShutDown", 1), ("RbFShutDown", 5),
                       ("RbReboot", 2), ("RbFReboot", 6), ("RbPowerOff", 8), ("RbFPowerOff", 12)}
        For Each opt In options
            Dim rb As RadioButton = Find(Form, opt.Item1)
            rb.Checked = True
            Find(Form, "BtOff").PerformClick()
            Assert.Equal("127.0.0.1 " & opt.Item2, LogLines().Last())
            Assert.EndsWith(rb.Text & "\\127.0.0.1 : OK" & vbCrLf, Result())
        Next
    End Sub

    <Fact>
    Public Sub PasswordCharFollowsCheckbox()
        Dim cb As CheckBox = Find(Form, "CbPW")
        Assert.Equal("*"c, Find(Form, "TbPw").PasswordChar)
        cb.Checked = False
        Assert.Equal(ChrW(0), Find(Form, "TbPw").PasswordChar)
    End Sub

    <Fact>
    Public Sub ConnectionTestCallsNoShutdown()
        ' The connection test passes flag 256. A wrong password or an unknown host fails in
        ' ConnectServer. In none of these cases is Win32Shutdown reached, so the log length must
        ' not change.
        Dim before = LogLines().Length
        Fill("WS71", "admin", "secret")
        Find(Form, "BtConect").PerformClick()
        Assert.EndsWith("接続テストWS71 : OK" & vbCrLf, Result())
        Fill("WS71", "admin", "wrong")
        Find(Form, "BtConect").PerformClick()
        Assert.EndsWith("接続テストWS71 : Access is denied. (Exception from HRESULT: 0x80070005 (E_ACCESSDENIED))" & vbCrLf, Result())
        Fill("WS99", "admin", "secret")
        Find(Form, "BtOff").PerformClick()
        Assert.Contains("WS99 : The RPC server is unavailable.", Result())
        Assert.Equal(before, LogLines().Length)
    End Sub

    <Fact>
    Public Sub ShutdownFromCommandLine()
        Assert.Equal("ShutDown WS71 : OK", RunExe("off WS71 admin secret").Trim())
        ' Flag 5 is a forced shutdown (1 + 4).
        Assert.Equal("WS71 5", LogLines().Last())
    End Sub
End Class
