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

    ' Runs xdotool (a real mouse or keyboard) inside a message loop of this thread, which, unlike
    ' DoEvents, hands Tab and Enter to the grid as the program's own loop does.
    Private Shared Sub Xdo(ByVal args As String)
        Dim p = Process.Start("xdotool", args)
        Dim loopEnd As New ApplicationContext()
        Dim timer As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler timer.Tick, Sub()
                                   If p.HasExited Then timer.Stop() : loopEnd.ExitThread()
                               End Sub
        timer.Start()
        Application.Run(loopEnd)
        timer.Dispose()
    End Sub

    Private Shared Sub ClickCell(ByVal dgv As DataGridView, ByVal col As String, ByVal row As Integer)
        Dim r = dgv.GetCellDisplayRectangle(dgv.Columns(col).Index, row, False)
        Dim p = dgv.PointToScreen(New Drawing.Point(r.X + r.Width \ 2, r.Y + r.Height \ 2))
        Xdo("mousemove " & p.X & " " & p.Y & " click 1")
    End Sub

    <Fact>
    Public Sub MachineListFillsMainWindowAndKeepsEdits()
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "grid-" & Guid.NewGuid().ToString("N"))).FullName
        ' The third row has no user and password, as the file has it when they were never set.
        File.WriteAllText("GridData.xml", "<Ds1>" &
            "<Dt1><Tx>memo</Tx><WS>\\WS71</WS><IP>127.0.0.1</IP><MAC>002264a48dd1</MAC><USER>admin</USER><PW>secret</PW></Dt1>" &
            "<Dt1><Tx>two</Tx><WS>\\WS72</WS><IP>127.0.0.2</IP><MAC>002264a48dd2</MAC><USER>root</USER><PW>pw2</PW></Dt1>" &
            "<Dt1><Tx>three</Tx><WS>\\WS73</WS><IP>127.0.0.3</IP><MAC>002264a48dd3</MAC></Dt1></Ds1>")
        Dim errors As New List(Of Exception)
        Dim onError As ThreadExceptionEventHandler = Sub(s, e) errors.Add(e.Exception)
        AddHandler Application.ThreadException, onError

        Dim main As New FmOnOff()
        main.Show()
        FmOnOffTests.Find(main, "BtDGV").PerformClick()
        FmOnOffTests.Find(main, "BtDGV").PerformClick()
        Assert.Equal(1, Application.OpenForms.OfType(Of FmGrid)().Count())
        Dim dgv As DataGridView = FmOnOffTests.Find(Grid(), "DGV1")
        Assert.Equal(3, dgv.Rows.Count)

        ' View mode: a click on a row fills the main window; a row without user and password too.
        ClickCell(dgv, "colIP", 1)
        Assert.Equal("\\WS72", FmOnOffTests.Find(main, "TbWs").Text)
        Assert.Equal("127.0.0.2", FmOnOffTests.Find(main, "TbIP").Text)
        Assert.Equal("002264a48dd2", FmOnOffTests.Find(main, "TbMac").Text)
        Assert.Equal("root", FmOnOffTests.Find(main, "TbUser").Text)
        Assert.Equal("pw2", FmOnOffTests.Find(main, "TbPw").Text)
        ClickCell(dgv, "colWS", 2)
        Assert.Equal("\\WS73", FmOnOffTests.Find(main, "TbWs").Text)
        Assert.Equal("", FmOnOffTests.Find(main, "TbUser").Text)
        Assert.Equal("", FmOnOffTests.Find(main, "TbPw").Text)
        ClickCell(dgv, "colTx", 0)
        Assert.Equal(3, dgv.Rows.Count)

        ' The checkbox hides the password column.
        Dim cb As CheckBox = FmOnOffTests.Find(Grid(), "CbPW")
        cb.Checked = False
        Assert.False(dgv.Columns("colPW").Visible)
        cb.Checked = True
        Assert.True(dgv.Columns("colPW").Visible)

        ' Edit mode: a row is added through the new row with the keyboard, two are removed.
        Dim bt As Button = FmOnOffTests.Find(Grid(), "BtEdit")
        Raise(dgv, "OnCellContentClick", "del", 0)
        Assert.Equal(3, dgv.Rows.Count)
        bt.PerformClick()
        Assert.Equal("編集終了", bt.Text)
        Assert.True(dgv.Columns("del").Visible)
        Assert.Equal(4, dgv.Rows.Count)
        ' The delete column's header and a row header remove nothing (Windows' grid raises
        ' CellContentClick for headers; Mono's does not, so the handler is called here).
        For Each cell In {New DataGridViewCellEventArgs(dgv.Columns("del").Index, -1), New DataGridViewCellEventArgs(-1, 0)}
            GetType(FmGrid).GetMethod("DGV1_CellContentClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Grid(), {dgv, cell})
        Next
        Assert.Equal(4, dgv.Rows.Count)
        ' The last row, just above the new row, is removed too.
        ClickCell(dgv, "del", 2)
        Assert.Equal(3, dgv.Rows.Count)
        ClickCell(dgv, "colTx", 2)
        Xdo("type --delay 50 new")
        Xdo("key Tab type --delay 50 WS74")
        Xdo("key Tab type --delay 50 127.0.0.4")
        Xdo("key Tab type --delay 50 002264a48dd4")
        Xdo("key Tab type --delay 50 user4")
        Xdo("key Tab type --delay 50 pw4")
        Xdo("key Return")
        Assert.Empty(errors)
        ClickCell(dgv, "del", 0)
        bt.PerformClick()
        Assert.Equal("編集", bt.Text)
        Assert.True(dgv.ReadOnly)

        ' Closing the main window closes the grid, which writes the file with the rows shown.
        Dim shown = dgv.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells("colTx").Value & "|" & r.Cells("colWS").Value & "|" & r.Cells("colPW").Value).ToArray()
        main.Close()
        Application.DoEvents()
        RemoveHandler Application.ThreadException, onError
        Assert.Empty(errors)
        Assert.Null(Grid())
        Dim saved As New Ds1()
        saved.ReadXml("GridData.xml")
        Dim savedRows = saved.Tables("Dt1").Rows.Cast(Of Data.DataRow)().Select(Function(r) r("Tx") & "|" & r("WS") & "|" & r("PW")).ToArray()
        Assert.Equal({"two|\\WS72|pw2", "new|WS74|pw4"}, savedRows)
        Assert.Equal(shown, savedRows)
    End Sub

    <Fact>
    Public Sub UnreadableFileIsOnlyViewedAndKept()
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "grid-" & Guid.NewGuid().ToString("N"))).FullName
        Dim damaged = "<Ds1><Dt1><Tx>one</Tx><WS>\\WS71</WS></Dt1><Dt1><Tx>two</Tx><WS>"
        File.WriteAllText("GridData.xml", damaged)
        ' Answers the message box that the load shows.
        Dim timer As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler timer.Tick, Sub()
                                   For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                       box.DialogResult = DialogResult.OK
                                   Next
                               End Sub
        timer.Start()
        Dim fm As New FmGrid()
        Try
            fm.Show()
            timer.Dispose()
            Assert.False(FmOnOffTests.Find(fm, "BtEdit").Enabled)
        Finally
            fm.Close()
        End Try
        Assert.Equal(damaged, File.ReadAllText("GridData.xml"))
    End Sub

    <Fact>
    Public Sub SecondStartAsksToEndTheFirst()
        Dim first = Start()
        Dim second = Start()
        Xdo("key Tab Return")    ' No: the new one closes.
        Assert.True(second.WaitForExit(10000))
        Assert.False(first.HasExited)
        second = Start()
        Xdo("key Return")        ' Yes: the first one is ended.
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
End Class
