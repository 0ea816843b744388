using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

// Runs class Remote as Program.Main joins it, in this folder (its run folder), against the
// management server stand-in (stubs/server/server.py) started here with files in a temp folder.
public static class Harness
{
    public static readonly string Dir = Path.GetDirectoryName(typeof(Harness).Assembly.Location);
    /// <summary>
    /// The repository root, five folders above the test output folder; stub paths are built from
    /// it.
    /// </summary>
    public static readonly string Root = Path.GetFullPath(Path.Combine(Dir, "../../../../.."));
    const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

    static Harness()
    {
        // Relative paths then resolve against the output folder, the same one SaveUser and LogFile
        // use.
        Environment.CurrentDirectory = Dir;
        // Shorter waits than the program's, so that a test sees several rounds.
        SetStatic("CLIENT_CONNECT_INTERVAL", 1000);
        SetStatic("CLIENT_ONLINE_INTERVAL", 2000);
        SetStatic("CLIENT_KEEPALIVE_INTERVAL", 2000);
        SetStatic("CLIENT_TIMEOUT", 6000);
        SetStatic("CLIENT_UPDATE_GATEWAY_INTERVAL", 3000);
        SetStatic("CLIENT_GET_VPN_ADDR_INTERVAL", 5000);
    }

    public static void SetStatic(string name, object value)
    {
        // A wrong name makes GetField return null and SetValue throw.
        typeof(Remote.Remote).GetField(name, Any).SetValue(null, value);
    }

    public static object Get(object obj, string name)
    {
        return obj.GetType().GetField(name, Any).GetValue(obj);
    }

    public static object Call(object obj, string name, params object[] args)
    {
        return obj.GetType().GetMethod(name, Any).Invoke(obj, args);
    }

    public static T Find<T>(Control owner, string name) where T : Control
    {
        // Searches nested controls too and takes the first match; if nothing matches, it throws.
        return (T)owner.Controls.Find(name, true)[0];
    }

    public static string Md5(string s)
    {
        return new wyCommon.Common().COM_Md5(s);
    }

    public static void SaveUser(string server, string account, string password)
    {
        File.WriteAllText(Path.Combine(Dir, "config", "userinfo.ini"), string.Format(
            "[USER_INFO]\nServer={0}\nAccount={1}\nPassword={2}\n", server, account, password == "" ? "" : Md5(password)));
    }

    public static string LogFile()
    {
        return Path.Combine(Dir, DateTime.Now.ToString("yyyy-MM-dd") + ".log");
    }

    public static Remote.Remote Start()
    {
        Harness.Pump(300);
        var r = new Remote.Remote(new string[0]);
        r.Show();
        Pump(200);
        return r;
    }

    public static void Exit(Remote.Remote r)
    {
        if (!r.IsDisposed)
        {
            // Skipped once the form is disposed; otherwise the exit handler is called directly
            // with a null sender and null arguments.
            r.Notify_Exit(null, null);
        }
        Pump(200);
    }

    public static string Log(Remote.Remote r)
    {
        return Find<TextBox>(r, "logs").Text;
    }

    public static string Status(Remote.Remote r)
    {
        return ((ToolStripStatusLabel)Get(r, "toolStripStatusLabel1")).Text;
    }

    public static void Pump(int ms)
    {
        // With a condition that never holds, WaitFor becomes a sleep of ms that keeps pumping
        // messages.
        WaitFor(() => false, ms);
    }

    // Pumps the window messages until cond holds or ms pass; returns cond.
    public static bool WaitFor(Func<bool> cond, int ms)
    {
        // Checks after each DoEvents, sleeps 50 ms between rounds and checks once more after the
        // deadline; with ms 0 the loop is skipped and cond is tested once.
        var sw = Stopwatch.StartNew();
        while (sw.ElapsedMilliseconds < ms)
        {
            Application.DoEvents();
            if (cond()) return true;
            Thread.Sleep(50);
        }
        Application.DoEvents();
        return cond();
    }

    public static void WaitLog(Remote.Remote r, string text, int ms = 15000)
    {
        Assert.True(WaitFor(() => Log(r).Contains(text), ms), "log lacks: " + text + "\n" + Log(r));
    }

    public static bool Listening(int port)
    {
        // A completed connect shows that something is listening on the port.
        try { using (var c = new System.Net.Sockets.TcpClient("127.0.0.1", port)) return true; }
        catch (SocketException) { return false; }
    }

    public static DataTable Gateways(Remote.Remote r)
    {
        return r.mGwDataTable;
    }
}

// Answers each message box that opens on this thread and keeps its text.
public class Dialogs : IDisposable
{
    public readonly List<string> Texts = new List<string>();
    readonly System.Windows.Forms.Timer mTimer = new System.Windows.Forms.Timer { Interval = 200 };

    /// <summary>
    /// The timer ticks on this thread, and a shown message box's modal loop still dispatches those
    /// ticks, so every 200 ms each open MessageBoxForm has its private text recorded and its
    /// DialogResult set, which closes it; ToList takes a copy before the forms change.
    /// </summary>
    public Dialogs(DialogResult answer)
    {
        mTimer.Tick += (s, e) =>
        {
            foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
            {
                Texts.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
                box.DialogResult = answer;
            }
        };
        mTimer.Start();
    }

    public void Dispose()
    {
        mTimer.Dispose();
    }
}

// The management server stand-in, with its accounts and gateways in a folder of its own.
public class Server : IDisposable
{
    /// <summary>
    /// A fresh folder for each Server keeps the accounts, gateways and logs of each test apart.
    /// </summary>
    public readonly string Dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "srv-" + Guid.NewGuid().ToString("N"))).FullName;
    public readonly List<string> Requests = new List<string>();
    readonly Process mProcess;

    public Server(string args = "", string gateways = "demo 1 GW-A SN0001 192.168.10.5 1\ndemo 2 GW-B SN0002 192.168.20.5 0\n")
    {
        File.WriteAllText(Path.Combine(Dir, "accounts.txt"), "demo pass\nother word\n");
        Gateways = gateways;
        // -u keeps python's output unbuffered, so each request line reaches Requests as soon as it
        // is printed.
        var info = new ProcessStartInfo("python3", "-u " + Path.Combine(Harness.Root, "stubs/server/server.py") + " --dir " + Dir + " " + args)
        { UseShellExecute = false, RedirectStandardOutput = true };
        mProcess = Process.Start(info);
        // Lines arrive on another thread, hence the lock shared with Count.
        mProcess.OutputDataReceived += (s, e) => { if (e.Data != null) lock (Requests) Requests.Add(e.Data); };
        mProcess.BeginOutputReadLine();
        Assert.True(Harness.WaitFor(() => Harness.Listening(60928), 5000));
    }

    public string Gateways
    {
        set { File.WriteAllText(Path.Combine(Dir, "gateways.txt"), value); }
    }

    public int Count(string request)
    {
        lock (Requests) return Requests.Count(l => l == request);
    }

    public void Dispose()
    {
        mProcess.Kill();
        mProcess.WaitForExit();
        // Waits for port 60928 to close so that the next Server can bind it.
        Harness.WaitFor(() => !Harness.Listening(60928), 3000);
    }
}
