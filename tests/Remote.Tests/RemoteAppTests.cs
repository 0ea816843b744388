using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;

// Start, settings, tray and exit of class Remote.
[Collection("remote")]
public class RemoteAppTests
{
    [Fact]
    public void StartOpensWindowLogsAndListens()
    {
        Harness.SaveUser("127.0.0.1", "demo", "pass");
        var r = Harness.Start();
        try
        {
            Assert.Equal("远程助手  V1.2", r.Text);
            Assert.StartsWith("[", Harness.Log(r));
            Assert.Contains("]: ========系统启动========", Harness.Log(r).Split('\n')[0]);
            Assert.Contains("========系统启动========", File.ReadAllText(Harness.LogFile()));
            Assert.True(Harness.Listening(60944));
            Assert.NotNull(Harness.Find<DataGridView>(r, "gw_list").DataSource);
        }
        finally
        {
            Harness.Exit(r);
        }
    }

    [Theory]
    [InlineData(true)]
    [InlineData(false)]
    public void FirstStartAsksForSettings(bool ok)
    {
        Harness.SaveUser("", "", "");
        var timer = new Timer { Interval = 300 };
        string status = null;
        timer.Tick += (s, e) =>
        {
            var dlg = Application.OpenForms.OfType<Remote.Setting>().FirstOrDefault();
            if (dlg == null) return;
            timer.Stop();
            status = Harness.Status((Remote.Remote)dlg.Owner);
            dlg.Controls.Find("txt_0", true)[0].Text = "127.0.0.2";
            dlg.Controls.Find("txt_1", true)[0].Text = "demo";
            dlg.Controls.Find("txt_2", true)[0].Text = "pass";
            ((Button)dlg.Controls.Find(ok ? "btn_ok" : "btn_cancel", true)[0]).PerformClick();
        };
        timer.Start();
        var r = Harness.Start();
        try
        {
            Assert.Equal("请设置服务器地址", status);
            string ini = File.ReadAllText(Path.Combine(Harness.Dir, "config", "userinfo.ini"));
            if (ok)
            {
                Assert.Contains("Server=127.0.0.2\n", ini);
                Assert.Contains("Account=demo\n", ini);
                Assert.Contains("Password=" + Harness.Md5("pass") + "\n", ini);
                Harness.WaitLog(r, "正在连接 [127.0.0.2] ...");
            }
            else
            {
                Assert.Contains("Server=\n", ini);
                Assert.False(Harness.WaitFor(() => Harness.Log(r).Contains("正在连接"), 1500));
            }
        }
        finally
        {
            Harness.Exit(r);
        }
    }

    [Fact]
    public void ChangedSettingsLogInAgain()
    {
        Harness.SaveUser("127.0.0.1", "demo", "pass");
        using (var server = new Server())
        {
            var r = Harness.Start();
            try
            {
                Harness.WaitLog(r, "登录成功。");
                var timer = new Timer { Interval = 300 };
                timer.Tick += (s, e) =>
                {
                    var dlg = Application.OpenForms.OfType<Remote.Setting>().FirstOrDefault();
                    if (dlg == null) return;
                    timer.Stop();
                    dlg.Controls.Find("txt_1", true)[0].Text = "other";
                    dlg.Controls.Find("txt_2", true)[0].Text = "word";
                    ((Button)dlg.Controls.Find("btn_ok", true)[0]).PerformClick();
                };
                timer.Start();
                Harness.Find<Button>(r, "btn_setting").PerformClick();
                Harness.WaitLog(r, "与服务器连接断开。--D01");
                Harness.WaitLog(r, "正在登录[other]...");
                Assert.Contains("Password=" + Harness.Md5("word"), File.ReadAllText(Path.Combine(Harness.Dir, "config", "userinfo.ini")));
                Assert.True(Harness.WaitFor(() => server.Count("other 4") > 0 || server.Count("other 8") > 0, 10000));
            }
            finally
            {
                Harness.Exit(r);
            }
        }
    }

    [Fact]
    public void ClosingHidesBehindTrayIcon()
    {
        Harness.SaveUser("127.0.0.1", "demo", "pass");
        var r = Harness.Start();
        try
        {
            r.Close();
            Harness.Pump(200);
            Assert.False(r.Visible);
            Assert.True(r.notifyIcon1.Visible);
            r.notifyIcon1.ContextMenu.MenuItems[0].PerformClick();
            Assert.True(r.Visible);
            Assert.Equal(FormWindowState.Normal, r.WindowState);
            r.Close();
            Harness.Call(r, "NotifyIcon1_MouseDoubleClick", null, new MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0));
            Assert.True(r.Visible);
            Assert.False(r.notifyIcon1.Visible);
        }
        finally
        {
            Harness.Exit(r);
        }
    }

    [Theory]
    [InlineData("tray")]
    [InlineData("button")]
    public void ExitEndsEverything(string how)
    {
        Harness.SaveUser("127.0.0.1", "demo", "pass");
        using (var server = new Server())
        {
            var r = Harness.Start();
            Harness.WaitLog(r, "登录成功。");
            Harness.Pump(2500);     // no request of the client's is waiting for its reply
            if (how == "tray")
            {
                r.notifyIcon1.ContextMenu.MenuItems[1].PerformClick();
            }
            else
            {
                using (var dialogs = new Dialogs(DialogResult.Yes))
                {
                    Harness.Find<Button>(r, "btn_exit").PerformClick();
                    Assert.Equal(new[] { "确定退出吗？" }, dialogs.Texts);
                }
            }
            Assert.True(r.IsDisposed);
            Assert.False(Harness.Listening(60944));
            Assert.EndsWith("--------系统退出--------\r\n", File.ReadAllText(Harness.LogFile()));
            Assert.True(Harness.WaitFor(() => server.Count("demo 3") == 1, 5000));
        }
    }
}
