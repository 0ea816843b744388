/*
 * Drives the Remote form through its own controls and the Harness helpers: startup, the first-run
 * settings dialog, changed settings, hiding to the tray, and the two ways to exit. Each test
 * writes the user file with Harness.SaveUser, starts the form with Harness.Start, and calls
 * Harness.Exit in a finally block, so a failed assertion does not leave a window or listener
 * behind for the next test. Dialogs are answered by a WinForms Timer whose Tick finds the open
 * Setting form, fills it and clicks a button. The "remote" collection stops xUnit from running
 * these tests in parallel with the other classes that use the same folder and ports.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Xunit;

// Start, settings, tray and exit of class Remote.
[Collection("remote")]
public class RemoteAppTests
{
    /// <summary>
    /// With a saved server, all of these must hold as soon as Start returns: the window title, a
    /// first log line with a bracketed prefix and the startup banner, the same banner in the log
    /// file, a listener on port 60944, and a bound gateway grid.
    /// </summary>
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

    /// <summary>
    /// An empty user file makes startup ask for settings; ok chooses between saving the typed
    /// values with OK and dropping them with Cancel.
    /// </summary>
    [Theory]
    [InlineData(true)]
    [InlineData(false)]
    public void FirstStartAsksForSettings(bool ok)
    {
        Harness.SaveUser("", "", "");
        // status is only read after Start returns, so the dialog appears while Start runs and the
        // timer has to be polling already; it checks every 300 ms until the dialog exists.
        var timer = new Timer { Interval = 300 };
        string status = null;
        timer.Tick += (s, e) =>
        {
            var dlg = Application.OpenForms.OfType<Remote.Setting>().FirstOrDefault();
            if (dlg == null) return;
            // The timer is stopped before the click so that a later tick cannot answer another
            // dialog.
            timer.Stop();
            // The owner's status text is taken while the dialog is still open, which is the moment
            // it asks for a server address.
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
                // Only the MD5 of the typed password is stored, never the password itself.
                Assert.Contains("Password=" + Harness.Md5("pass") + "\n", ini);
                Harness.WaitLog(r, "正在连接 [127.0.0.2] ...");
            }
            else
            {
                // After Cancel the empty server stays saved, and no connect attempt shows up in
                // the log within 1.5 s.
                Assert.Contains("Server=\n", ini);
                Assert.False(Harness.WaitFor(() => Harness.Log(r).Contains("正在连接"), 1500));
            }
        }
        finally
        {
            Harness.Exit(r);
        }
    }

    // 设置 as a user fills it: the boxes given (not null) are typed over, then OK.
    static void Settings(Remote.Remote r, string server, string account, string password)
    {
        // The timer is started before the settings button is clicked, so it is already polling
        // when the dialog opens.
        var timer = new Timer { Interval = 300 };
        timer.Tick += (s, e) =>
        {
            var dlg = Application.OpenForms.OfType<Remote.Setting>().FirstOrDefault();
            if (dlg == null) return;
            timer.Stop();
            string[] typed = { server, account, password };
            for (int i = 0; i < 3; i++)
            {
                // A null entry leaves that box as the dialog filled it; this keeps the stored
                // password hash when only the server changes.
                if (typed[i] != null) dlg.Controls.Find("txt_" + i, true)[0].Text = typed[i];
            }
            ((Button)dlg.Controls.Find("btn_ok", true)[0]).PerformClick();
        };
        timer.Start();
        Harness.Find<Button>(r, "btn_setting").PerformClick();
    }

    /// <summary>
    /// Reads the saved user file again on each call, so it shows what the last OK wrote.
    /// </summary>
    static string UserInfo()
    {
        return File.ReadAllText(Path.Combine(Harness.Dir, "config", "userinfo.ini"));
    }

    /// <summary>
    /// Each OK with changed values makes the client act on them: a new server causes a reconnect
    /// and a second successful login, and a new account causes a login as that account.
    /// </summary>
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
                // Only the server changed: the kept password stays as it is.
                Settings(r, "localhost", null, null);
                Harness.WaitLog(r, "正在连接 [localhost] ...");
                Assert.Contains("Password=" + Harness.Md5("pass"), UserInfo());
                // Two successful-login lines in the log mean the reconnect to localhost finished.
                Assert.True(Harness.WaitFor(() => Harness.Log(r).Split('\n').Count(l => l.Contains("登录成功。")) == 2, 10000));

                Settings(r, null, "other", "word");
                Harness.WaitLog(r, "正在登录[other]...");
                Assert.Contains("Password=" + Harness.Md5("word"), UserInfo());
                Assert.True(Harness.WaitFor(() => server.Count("other 4") > 0 || server.Count("other 8") > 0, 10000));
            }
            finally
            {
                Harness.Exit(r);
            }
        }
    }

    /// <summary>
    /// Closing only hides the form behind the tray icon; both the first tray menu item and a
    /// double-click on the icon bring it back.
    /// </summary>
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
            // The double-click handler is invoked by name through Harness.Call, with a left-button
            // event that has a click count of two.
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
            Harness.Pump(2500);
            // No request of the client's is due or waits for its reply, else the exit sends no 3
            string[] intervals = { "CLIENT_KEEPALIVE_INTERVAL", "CLIENT_UPDATE_GATEWAY_INTERVAL", "CLIENT_GET_VPN_ADDR_INTERVAL" };
            // The intervals are static, so their old values are kept here and put back in finally;
            // leaving them at int.MaxValue would slow down every later test.
            var saved = intervals.Select(name => Harness.Get(r, name)).ToArray();
            foreach (var name in intervals)
                Harness.SetStatic(name, int.MaxValue);
            try
            {
                // Exit only proceeds once mWorkState is no longer Sended, meaning no request is
                // waiting for its reply.
                Assert.True(Harness.WaitFor(() => Harness.Get(r, "mWorkState").ToString() != "Sended", 5000));
                if (how == "tray")
                {
                    r.notifyIcon1.ContextMenu.MenuItems[1].PerformClick();
                }
                else
                {
                    // Dialogs answers message boxes with Yes and collects their texts, so the test
                    // can check that exactly one confirmation was shown.
                    using (var dialogs = new Dialogs(DialogResult.Yes))
                    {
                        Harness.Find<Button>(r, "btn_exit").PerformClick();
                        Assert.Equal(new[] { "确定退出吗？" }, dialogs.Texts);
                    }
                }
            }
            finally
            {
                for (int i = 0; i < intervals.Length; i++)
                    Harness.SetStatic(intervals[i], saved[i]);
            }
            Assert.True(r.IsDisposed);
            Assert.False(Harness.Listening(60944));
            Assert.EndsWith("--------系统退出--------\r\n", File.ReadAllText(Harness.LogFile()));
            // The server must count exactly one 3 request from demo within 5 s, so exiting logs
            // out once and only once.
            Assert.True(Harness.WaitFor(() => server.Count("demo 3") == 1, 5000));
        }
    }

    // 退出 → Yes in Remote started as a process of its own, as the README's start does: the
    // process ends, and its openvpn with it.
    [Fact]
    public void ExitEndsTheProcess()
    {
        Harness.SaveUser("127.0.0.1", "demo", "pass");
        using (var server = new Server())
        {
            // Only log lines written by this run are read: start is the file length before the
            // launch, and log() skips that many bytes.
            long start = File.Exists(Harness.LogFile()) ? new FileInfo(Harness.LogFile()).Length : 0;
            Func<string> log = () => Encoding.UTF8.GetString(File.ReadAllBytes(Harness.LogFile()).Skip((int)start).ToArray());
            // Remote.exe runs under mono as a separate process, with the harness folder as its
            // working directory.
            var p = Process.Start(new ProcessStartInfo("mono", "Remote.exe") { UseShellExecute = false, WorkingDirectory = Harness.Dir });
            try
            {
                Assert.True(Harness.WaitFor(() => log().Contains("正在连接VPN..."), 20000));
                // xdotool waits for the visible window whose title ends in V1.2, clicks at fixed
                // coordinates inside it, and presses Return a second later to accept the
                // confirmation.
                Process.Start("xdotool", "search --sync --onlyvisible --name V1\\.2$ mousemove --window %1 236 40 click 1 sleep 1 key Return").WaitForExit();
                Assert.True(p.WaitForExit(10000), "Remote still runs after 退出");
                Assert.Equal(0, p.ExitCode);
                Assert.EndsWith("--------系统退出--------\r\n", log());
                // pgrep exits with 1 when no process matches, so an exit code of 1 means no
                // openvpn started with config/client.ovpn is still running.
                var openvpn = Process.Start("pgrep", "-f config/client.ovpn");
                openvpn.WaitForExit();
                Assert.Equal(1, openvpn.ExitCode);
            }
            finally
            {
                // The process is killed if it is still running, so a failed test does not leave
                // Remote behind.
                if (!p.HasExited) p.Kill();
            }
        }
    }
}
