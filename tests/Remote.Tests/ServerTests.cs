using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Windows.Forms;
using Xunit;

// Login, keep-alive, gateway list, VPN and logout against the server stand-ins.
[Collection("remote")]
public class ServerTests
{
    static Remote.Remote LoggedIn(Server server, string account = "demo", string password = "pass")
    {
        Harness.SaveUser("127.0.0.1", account, password);
        return Harness.Start();
    }

    [Fact]
    public void LoginSucceeds()
    {
        using (var server = new Server())
        {
            var r = LoggedIn(server);
            try
            {
                Harness.WaitLog(r, "登录成功。");
                string log = Harness.Log(r);
                int i = 0;
                // Each IndexOf starts from the previous match, so the four steps must appear in
                // this order and not just somewhere in the log.
                foreach (string step in new[] { "正在连接 [127.0.0.1] ...", "已连接到[127.0.0.1]", "正在登录[demo]...", "登录成功。" })
                {
                    i = log.IndexOf(step, i);
                    Assert.True(i >= 0, step);
                }
            }
            finally
            {
                Harness.Exit(r);
            }
        }
    }

    [Fact]
    public void WrongPasswordIsRefusedAndTriedAgain()
    {
        using (var server = new Server())
        {
            var r = LoggedIn(server, "demo", "wrong");
            try
            {
                Harness.WaitLog(r, "登录失败，账号或密码错误。");
                // At least two "- 2" entries on the server show that the refused login was sent
                // again.
                Assert.True(Harness.WaitFor(() => server.Count("- 2") >= 2, 10000));
                Assert.DoesNotContain("登录成功。", Harness.Log(r));
            }
            finally
            {
                Harness.Exit(r);
            }
        }
    }

    [Fact]
    public void NoServerIsReportedAndTriedAgain()
    {
        var r = LoggedIn(null);
        try
        {
            Harness.WaitLog(r, "连接 [127.0.0.1] 失败，请检查服务器地址。--C01");
            // Two C01 lines within 5 s mean the failed connect is retried, while the status keeps
            // showing the same message.
            Assert.True(Harness.WaitFor(() => Harness.Log(r).Split('\n').Count(l => l.Contains("--C01")) >= 2, 5000));
            Assert.Equal("连接 [127.0.0.1] 失败，请检查服务器地址。--C01", Harness.Status(r));
        }
        finally
        {
            Harness.Exit(r);
        }
    }

    [Fact]
    public void KeepAliveWhileIdleAndReconnectAfterSilence()
    {
        using (var server = new Server("--silent-after 8"))
        {
            var r = LoggedIn(server);
            try
            {
                Assert.True(Harness.WaitFor(() => server.Count("demo 4") >= 1, 8000));
                Harness.WaitLog(r, "超时，与服务器断开。", 20000);
                // A second connected-to line in the log proves that the client reconnected after
                // the timeout.
                Assert.True(Harness.WaitFor(() => Harness.Log(r).Split('\n').Count(l => l.Contains("已连接到[127.0.0.1]")) >= 2, 5000));
            }
            finally
            {
                Harness.Exit(r);
            }
        }
    }

    /// <summary>
    /// Returns the first row whose SN column matches as text, or null once that gateway has left
    /// the table.
    /// </summary>
    static DataRow Row(Remote.Remote r, string sn)
    {
        return Harness.Gateways(r).Rows.Cast<DataRow>().FirstOrDefault(x => x["SN"].ToString() == sn);
    }

    [Fact]
    public void GatewayListFollowsTheServer()
    {
        using (var server = new Server())
        {
            var r = LoggedIn(server);
            try
            {
                Assert.True(Harness.WaitFor(() => Harness.Gateways(r).Rows.Count == 2, 10000));
                Assert.Equal("GW-A", Row(r, "SN0001")["name"]);
                Assert.Equal("192.168.10.5", Row(r, "SN0001")["eth"]);
                var grid = Harness.Find<DataGridView>(r, "gw_list");
                // The formatting handler is called directly for rows 0 and 1 to check the state
                // text and colour it chooses for each state value.
                foreach (var want in new[] { Tuple.Create(0, "在线", System.Drawing.Color.Green), Tuple.Create(1, "离线", System.Drawing.Color.Red) })
                {
                    var e = new DataGridViewCellFormattingEventArgs(grid.Columns["stateShow"].Index, want.Item1, "", typeof(string), new DataGridViewCellStyle());
                    r.Gateway_ListCellFormatting(grid, e);
                    Assert.Equal(want.Item2, e.Value);
                    Assert.Equal(want.Item3, e.CellStyle.ForeColor);
                }

                // A changed state shows after 刷新; a gateway no longer sent leaves after its two minutes.
                server.Gateways = "demo 2 GW-B SN0002 192.168.20.5 1\n";
                // TickCount is in milliseconds, so this backdates the row by 130 s, which is past
                // two minutes; the uint cast keeps the subtraction in the same wrapping unit as
                // the stored time.
                Row(r, "SN0001")["time"] = (uint)Environment.TickCount - 130000u;
                Harness.Find<Button>(r, "btn_refresh").PerformClick();
                Assert.True(Harness.WaitFor(() => Row(r, "SN0001") == null && Row(r, "SN0002")["state"].ToString() == "1", 10000));

                // An empty answer clears the list.
                server.Gateways = "";
                Harness.Find<Button>(r, "btn_refresh").PerformClick();
                Assert.True(Harness.WaitFor(() => Harness.Gateways(r).Rows.Count == 0, 10000));
            }
            finally
            {
                Harness.Exit(r);
            }
        }
    }

    /// <summary>
    /// Builds one OK reply of the given type into a 4096-byte scratch buffer and appends only the
    /// number of bytes that Msg_BuildResp returns.
    /// </summary>
    static void WriteReply(MemoryStream stream, lormeRex.MSG_TYPE_EN type, byte[] data)
    {
        byte[] buf = new byte[4096];
        stream.Write(buf, 0, new lormeRex.Message().Msg_BuildResp(buf, type, lormeRex.MSG_ERROR_CODE_EN.MSG_OK, data, data.Length));
    }

    [Fact]
    public void RepliesArrivingTogetherOrSplitAreEachHandled()
    {
        var listener = new TcpListener(IPAddress.Loopback, 60928);
        listener.Start();
        var r = LoggedIn(null);
        Socket pc = null;
        try
        {
            Assert.True(Harness.WaitFor(() => listener.Pending(), 10000));
            pc = listener.AcceptSocket();
            pc.Receive(new byte[4096]);     // the login request
            // Its reply and three lists of 33 gateways in one write: more than the client's
            // 4096-byte buffer holds, so the last list comes in two reads.
            var stream = new MemoryStream();
            WriteReply(stream, lormeRex.MSG_TYPE_EN.MSG_PC_ONLINE, new byte[0]);
            for (int list = 0; list < 3; list++)
            {
                var data = new MemoryStream();
                // Each record is 61 bytes: a 4-byte id, the name padded with NULs to 14 bytes, the
                // SN to 26, the address to 16, and a state byte of 1. 33 records make 2013 bytes
                // per list, and three lists make 6039 bytes, which is more than 4096.
                for (int i = 1; i <= 33; i++)
                {
                    string sn = "SN" + (list * 33 + i);
                    data.Write(BitConverter.GetBytes((uint)(list * 33 + i)), 0, 4);
                    foreach (var field in new[] { Tuple.Create("GW", 14), Tuple.Create(sn, 26), Tuple.Create("192.168.1.5", 16) })
                    {
                        data.Write(System.Text.Encoding.ASCII.GetBytes(field.Item1.PadRight(field.Item2, '\0')), 0, field.Item2);
                    }
                    data.WriteByte(1);
                }
                WriteReply(stream, lormeRex.MSG_TYPE_EN.MSG_UPDATE_GATEWAY, data.ToArray());
            }
            pc.Send(stream.ToArray());
            Harness.WaitLog(r, "登录成功。");
            Assert.True(Harness.WaitFor(() => Harness.Gateways(r).Rows.Count == 99, 10000));
            // SN99 is the last record of the third list, the one that arrived split across two
            // reads.
            Assert.NotNull(Row(r, "SN99"));
        }
        finally
        {
            Harness.Exit(r);
            // The socket is closed only after the form has exited, so the client sees no
            // disconnect while the assertions run.
            if (pc != null) pc.Close();
            listener.Stop();
        }
    }

    [Fact]
    public void VpnConnectsAndItsLossShows()
    {
        using (var server = new Server())
        using (var vpn = new Vpn(server.Dir))
        {
            var r = LoggedIn(server);
            try
            {
                Harness.WaitLog(r, "获取VPN服务器成功。");
                Harness.WaitLog(r, "VPN已连接【127.8.0.", 30000);
                Assert.True(r.mOpenvpn.Openvpn_IsConnected());
                vpn.Dispose();
                Assert.True(Harness.WaitFor(() => !r.mOpenvpn.Openvpn_IsConnected(), 20000));
                Assert.Equal("", r.mOpenvpn.Openvpn_LocalIp());
                Assert.True(Harness.WaitFor(() => Harness.Log(r).Split('\n').Count(l => l.Contains("正在连接VPN...")) >= 2, 15000));
            }
            finally
            {
                Harness.Exit(r);
            }
        }
    }

    /// <summary>
    /// A Disconnect event must log the logout before the disconnect line, clear the gateway table,
    /// and send one 3 request. After the next login, the second tray item must send a second 3 and
    /// leave no openvpn process running.
    /// </summary>
    [Fact]
    public void LogoutOnSettingsChangeAndOnExit()
    {
        using (var server = new Server())
        {
            var r = LoggedIn(server);
            Assert.True(Harness.WaitFor(() => Harness.Gateways(r).Rows.Count == 2, 10000));
            Harness.Pump(2500);     // no request of the client's is waiting for its reply
            bool cleared = false;
            // The handler is attached before the event is raised, so the clearing of the table
            // cannot be missed.
            Harness.Gateways(r).TableCleared += (s, e) => cleared = true;
            r.Client_AddEvent(Remote.Remote.ClientEvent.Disconnect);
            Harness.WaitLog(r, "与服务器连接断开。--D01");
            Assert.True(Harness.Log(r).IndexOf("账号已登出。--S03") < Harness.Log(r).IndexOf("与服务器连接断开。--D01"));
            Assert.True(Harness.WaitFor(() => cleared && server.Count("demo 3") == 1, 5000));
            Harness.WaitLog(r, "登录成功。");
            Harness.Pump(2500);
            r.notifyIcon1.ContextMenu.MenuItems[1].PerformClick();
            Assert.True(Harness.WaitFor(() => server.Count("demo 3") == 2, 5000));
            Assert.Empty(Process.GetProcessesByName("openvpn"));
        }
    }
}

// The VPN server stand-in (stubs/vpn/start.sh), checking accounts in the given folder.
public class Vpn : IDisposable
{
    readonly Process mProcess;

    public Vpn(string accountsDir)
    {
        mProcess = Process.Start(new ProcessStartInfo("bash", System.IO.Path.Combine(Harness.Root, "stubs/vpn/start.sh") + " " + accountsDir)
        { UseShellExecute = false, RedirectStandardOutput = true });
        // Standard output is read asynchronously so that the script is never blocked on a full
        // pipe.
        mProcess.BeginOutputReadLine();
    }

    public void Dispose()
    {
        if (!mProcess.HasExited)
        {
            // SIGTERM, so that openvpn tells its clients (explicit-exit-notify)
            Process.Start("kill", mProcess.Id.ToString()).WaitForExit();
            // The constructor's test waits until the script has ended, so the next test does not
            // start while it is still shutting down.
            mProcess.WaitForExit();
        }
    }
}
