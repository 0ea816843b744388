using System;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Windows.Forms;
using Xunit;

// Connecting a gateway, its serial data, its route and disconnecting it, through the gateway,
// route.exe and serial port driver stand-ins.
[Collection("remote")]
public class GatewayTests
{
    /// <summary>
    /// A per-run file name keeps concurrent runs from sharing one route table.
    /// </summary>
    static readonly string Table = Path.Combine(Path.GetTempPath(), "routes-" + Guid.NewGuid().ToString("N"));

    static GatewayTests()
    {
        Environment.SetEnvironmentVariable("ROUTE_TABLE", Table);
        // Prepending stubs/route puts the route stub ahead of any other on the PATH; the colon is
        // the Unix separator.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Harness.Root, "stubs/route") + ":" + Environment.GetEnvironmentVariable("PATH"));
    }

    static Remote.Remote Ready(Server server, bool vpn = true)
    {
        File.WriteAllText(Table, "192.168.10.0 255.255.255.0 10.0.0.254\n");
        File.Delete(Path.Combine(server.Dir, "gateway-data.log"));
        Harness.SaveUser("127.0.0.1", "demo", "pass");
        var r = Harness.Start();
        // Waits up to 30 s for at least one gateway row and, unless vpn is false, for a connected
        // VPN.
        Assert.True(Harness.WaitFor(() => r.mGwDataTable.Rows.Count > 0 && (!vpn || r.mOpenvpn.Openvpn_IsConnected()), 30000));
        Harness.Pump(2500);     // no request of the client's is waiting for its reply
        return r;
    }

    // A click on the row's 连接/断开 button.
    static void Click(Remote.Remote r, int row)
    {
        var grid = Harness.Find<DataGridView>(r, "gw_list");
        grid.CurrentCell = grid.Rows[row].Cells["name"];
        var e = new DataGridViewCellEventArgs(grid.Columns["option"].Index, row);
        // OnCellContentClick is protected, so reflection raises the same CellContentClick event
        // that a button press would.
        typeof(DataGridView).GetMethod("OnCellContentClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(grid, new object[] { e });
    }

    static string Cell(Remote.Remote r, int row, string col)
    {
        return Harness.Find<DataGridView>(r, "gw_list").Rows[row].Cells[col].FormattedValue.ToString();
    }

    static Socket Port(int com)
    {
        var s = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp) { ReceiveTimeout = 5000 };
        s.Connect("127.0.0.1", 40000 + com);
        return s;
    }

    /// <summary>
    /// Keeps receiving until at least len bytes have arrived, which joins data split across reads:
    /// for "ABC" and then "DEFGHI", n goes 3 then 9 and Read(p485, 9) returns. len must stay within
    /// the 64-byte buffer, and the 5 s ReceiveTimeout makes a missing byte throw instead of hang.
    /// </summary>
    static string Read(Socket s, int len = 1)
    {
        var buf = new byte[64];
        int n = 0;
        do
        {
            n += s.Receive(buf, n, buf.Length - n, SocketFlags.None);
        } while (n < len);
        return Encoding.ASCII.GetString(buf, 0, n);
    }

    static void GatewaySends(string line)
    {
        using (var c = new System.Net.Sockets.TcpClient("127.0.0.1", 60929))
        using (var w = new StreamWriter(c.GetStream()))
        using (var rd = new StreamReader(c.GetStream()))
        {
            w.WriteLine(line);
            w.Flush();
            // Waiting for OK makes sure the line was taken before the test reads the port.
            Assert.Equal("OK", rd.ReadLine());
        }
    }

    static bool GatewayGot(Server server, string line)
    {
        string log = Path.Combine(server.Dir, "gateway-data.log");
        // Polls up to 5 s for an exact line; Ready deleted the log, so only this test's lines
        // count.
        return Harness.WaitFor(() => File.Exists(log) && File.ReadAllLines(log).Contains(line), 5000);
    }

    [Fact]
    public void ConnectRelayAndDisconnect()
    {
        using (var server = new Server())
        using (new Vpn(server.Dir))
        {
            var r = Ready(server);
            var dialogs = new Dialogs(DialogResult.OK);
            try
            {
                Click(r, 0);
                Assert.Empty(dialogs.Texts);
                Harness.WaitLog(r, "网关【SN0001】上线：127.0.8.101");
                Harness.WaitLog(r, "已连接到网关。");
                Assert.Equal("已连接", Cell(r, 0, "stateShow"));
                Assert.Equal("COM1", Cell(r, 0, "rs485"));
                Assert.Equal("COM2", Cell(r, 0, "rs232"));
                Assert.Equal("断开", Cell(r, 0, "option"));
                Assert.Equal("192.168.10.0 255.255.255.0 127.0.8.101", File.ReadAllText(Table).Trim());

                // Idle past the PC's read timeout (13 × 2 s), the link lives on the gateway's keep-alives.
                Harness.Pump(30000);
                Assert.DoesNotContain("网关SN0001下线", Harness.Log(r));
                Assert.Equal("已连接", Cell(r, 0, "stateShow"));
                Assert.True(server.Count("SN0001 keep-alive answered") >= 2);

                using (Socket p485 = Port(1), p232 = Port(2))
                {
                    // Hex bytes sent for 485 come out of COM1, and those for 232 out of COM2.
                    GatewaySends("SN0001 485 414243");
                    Assert.Equal("ABC", Read(p485));
                    GatewaySends("SN0001 232 44");
                    Assert.Equal("D", Read(p232));
                    // Messages that come together in one read or split across two.
                    GatewaySends("SN0001 485 414243 444546 474849");
                    Assert.Equal("ABCDEFGHI", Read(p485, 9));
                    p485.Send(Encoding.ASCII.GetBytes("xyz"));
                    Assert.True(GatewayGot(server, "SN0001 485 78797a"));
                    // Byte 5 written to COM2 is answered with byte 6 on the same port and, as
                    // checked below, is never forwarded to the gateway.
                    p232.Send(new byte[] { 5 });
                    Assert.Equal("\u0006", Read(p232));
                    p232.Send(Encoding.ASCII.GetBytes("hi"));
                    Assert.True(GatewayGot(server, "SN0001 232 6869"));
                    Assert.False(GatewayGot(server, "SN0001 232 05"));
                    // Nothing goes to or comes from a gateway that is not in the list.
                    Assert.True(r.Gateway_VspcRecvCb("SN9999", 0, new byte[] { 1 }, 1));
                    r.Gateway_Send2Com("SN9999", Remote.InterfaceType.IF_RS485, new byte[] { 0x41 }, 1);
                    GatewaySends("SN0001 485 42");
                    Assert.Equal("B", Read(p485));
                }

                Click(r, 0);
                Harness.WaitLog(r, "网关SN0001下线");
                Assert.True(Harness.WaitFor(() => Cell(r, 0, "stateShow") == "已断开", 5000));
                Assert.Equal("连接", Cell(r, 0, "option"));
                Assert.Equal("192.168.10.0 255.255.255.0 10.0.0.254", File.ReadAllText(Table).Trim());
                // Nothing listening on 40001 shows that the COM1 port was deleted.
                Assert.False(Harness.Listening(40001));
                Assert.True(Harness.WaitFor(() => server.Count("demo 11") == 1, 5000));

                // A gateway that drops by itself goes the same way.
                Click(r, 0);
                Harness.WaitLog(r, "网关【SN0001】上线：127.0.8.101", 5000);
                GatewaySends("SN0001 drop");
                // Two offline lines in total, because the first came from the manual disconnect
                // above.
                Assert.True(Harness.WaitFor(() => Harness.Log(r).Split('\n').Count(l => l.Contains("网关SN0001下线")) == 2, 10000));
                Assert.True(Harness.WaitFor(() => Cell(r, 0, "option") == "连接", 5000));
                Assert.False(Harness.Listening(40001));
            }
            finally
            {
                dialogs.Dispose();
                Harness.Exit(r);
            }
        }
    }

    [Fact]
    public void RefusalsCreateNothing()
    {
        using (var server = new Server("--mute SN0003", "demo 1 GW-A SN0001 192.168.10.5 1\ndemo 2 GW-B SN0002 192.168.20.5 0\n" +
                                       "demo 3 GW-C SN0003 192.168.30.5 1\ndemo 4 GW-D SN0004 192.168.10.9 1\n"))
        {
            // No VPN is running yet, so the first click must be refused with the message that the
            // VPN is still being prepared.
            var r = Ready(server, false);
            var dialogs = new Dialogs(DialogResult.OK);
            try
            {
                Click(r, 0);
                Assert.Equal("正在准备连接VPN，请稍候再试。", dialogs.Texts.Last());
                using (new Vpn(server.Dir))
                {
                    Assert.True(Harness.WaitFor(() => r.mOpenvpn.Openvpn_IsConnected(), 30000));
                    Harness.Pump(2500);
                    Click(r, 1);
                    Assert.Equal("设备不在线，无法连接。", dialogs.Texts.Last());

                    // SN0003 is muted, so connecting fails and no COM port is created.
                    Click(r, 2);
                    Assert.Equal("连接失败。", dialogs.Texts.Last());
                    Assert.Equal("连接", Cell(r, 2, "option"));
                    Assert.False(Harness.Listening(40001));

                    Click(r, 0);
                    Harness.WaitLog(r, "已连接到网关。");
                    // Row 3 shares the subnet of row 0, which is now connected.
                    Click(r, 3);
                    Assert.Equal("已有相同网段的设备连接，该设备无法再次连接。", dialogs.Texts.Last());
                    Assert.Equal("连接", Cell(r, 3, "option"));
                    // Four boxes in all, so connecting row 0 opened none.
                    Assert.Equal(4, dialogs.Texts.Count);
                }
            }
            finally
            {
                dialogs.Dispose();
                Harness.Exit(r);
            }
        }
    }
}
