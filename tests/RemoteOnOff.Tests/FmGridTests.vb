Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports RemoteOnOff
Imports Xunit

<Collection("forms")>
Public Class FmGridTests

    Private Shared Function Grid() As FmGrid
        Return Application.OpenForms.OfType(Of FmGrid)().SingleOrDefault()
    End Function

    Private Shared Sub Raise(ByVal dgv As DataGridView, ByVal handler As String, ByVal col As String, ByVal row As Integer)
        Dim args As New DataGridViewCellEventArgs(dgv.Columns(col).Index, row)
        GetType(DataGridView).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dgv, {args})
    End Sub

    <Fact>
    Public Sub MachineListFillsMainWindowAndKeepsEdits()
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "grid-" & Guid.NewGuid().ToString("N"))).FullName
        Dim seed As New Ds1()
        seed.Tables("Dt1").Rows.Add("memo", "\\WS71", "127.0.0.1", "002264a48dd1", "admin", "secret")
        seed.Tables("Dt1").Rows.Add("two", "\\WS72", "127.0.0.2", "002264a48dd2", "root", "pw2")
        seed.WriteXml("GridData.xml")

        Dim main As New FmOnOff()
        main.Show()
        FmOnOffTests.Find(main, "BtDGV").PerformClick()
        FmOnOffTests.Find(main, "BtDGV").PerformClick()
        Assert.Equal(1, Application.OpenForms.OfType(Of FmGrid)().Count())
        Dim dgv As DataGridView = FmOnOffTests.Find(Grid(), "DGV1")
        Assert.Equal(2, dgv.Rows.Count)

        ' View mode: a click on a row fills the main window.
        Raise(dgv, "OnCellClick", "colIP", 1)
        Assert.Equal("\\WS72", FmOnOffTests.Find(main, "TbWs").Text)
        Assert.Equal("127.0.0.2", FmOnOffTests.Find(main, "TbIP").Text)
        Assert.Equal("002264a48dd2", FmOnOffTests.Find(main, "TbMac").Text)
        Assert.Equal("root", FmOnOffTests.Find(main, "TbUser").Text)
        Assert.Equal("pw2", FmOnOffTests.Find(main, "TbPw").Text)

        ' The checkbox hides the password column.
        Dim cb As CheckBox = FmOnOffTests.Find(Grid(), "CbPW")
        cb.Checked = False
        Assert.False(dgv.Columns("colPW").Visible)
        cb.Checked = True
        Assert.True(dgv.Columns("colPW").Visible)

        ' Edit mode: rows can be added and removed, then back to view mode.
        Dim bt As Button = FmOnOffTests.Find(Grid(), "BtEdit")
        Raise(dgv, "OnCellContentClick", "del", 0)
        Assert.Equal(2, dgv.Rows.Count)
        bt.PerformClick()
        Assert.Equal("編集終了", bt.Text)
        Assert.True(dgv.AllowUserToAddRows)
        Assert.True(dgv.Columns("del").Visible)
        Raise(dgv, "OnCellContentClick", "del", 0)
        Assert.Equal(2, dgv.Rows.Count)
        Assert.Equal("\\WS72", dgv.Rows(0).Cells("colWS").Value)
        bt.PerformClick()
        Assert.Equal("編集", bt.Text)
        Assert.True(dgv.ReadOnly)

        ' Closing the main window closes the grid, which writes the file.
        main.Close()
        Application.DoEvents()
        Assert.Null(Grid())
        Dim saved As New Ds1()
        saved.ReadXml("GridData.xml")
        Assert.Equal(1, saved.Tables("Dt1").Rows.Count)
        Assert.Equal("\\WS72", saved.Tables("Dt1").Rows(0)("WS"))
    End Sub

    <Fact>
    Public Sub SecondStartAsksToEndTheFirst()
        Dim first = Start()
        Dim second = Start()
        XdoKey("Tab Return")    ' No: the new one closes.
        Assert.True(second.WaitForExit(10000))
        Assert.False(first.HasExited)
        second = Start()
        XdoKey("Return")        ' Yes: the first one is ended.
        Assert.True(first.WaitForExit(10000))
        Assert.False(second.HasExited)
        second.Kill()
    End Sub

    Private Shared Function Start() As Process
        Dim dir = Path.GetDirectoryName(GetType(FmGridTests).Assembly.Location)
        Dim p = Process.Start(New ProcessStartInfo(Path.Combine(dir, "RemoteOnOff"), "RemoteOnOff.exe") With {.UseShellExecute = False, .WorkingDirectory = dir})
        Thread.Sleep(6000)
        Return p
    End Function

    Private Shared Sub XdoKey(ByVal keys As String)
        Process.Start("xdotool", "key " & keys).WaitForExit()
    End Sub
End Class
