using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;

// The upgrade check against the update server stand-in, HTTPS on 127.0.0.1 (the hosts file points
// updates.example there), and the install command, through the host program stand-ins laid in the run folder.
[Collection("remote")]
public class UpgradeTests
{
    static readonly string Ran = Path.Combine(Harness.Dir, "ran.log");

    static string Ini(string app, string upgrade, string name)
    {
        return "[VERSION]\nAppVerCode=" + app + "\nUpgradeVerCode=" + upgrade + "\nUpgradeVerName=" + name + "\n";
    }

    static Process Http(string dir)
    {
        var p = Process.Start(new ProcessStartInfo("bash", Path.Combine(Harness.Root, "stubs/updates/start.sh") + " " + dir)
        { UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true });
        Assert.True(Harness.WaitFor(() => Harness.Listening(443), 10000));
        return p;
    }

    static void Tick(Remote.Remote r)
    {
        Harness.Call(r, "timerCheckVer_Tick", null, EventArgs.Empty);
    }

    [Fact]
    public void UpgradeCheckFetchesAndAsks()
    {
        // A unique temporary folder keeps the served files of separate runs apart.
        string web = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "web-" + Guid.NewGuid().ToString("N"))).FullName;
        Directory.CreateDirectory(Path.Combine(web, "pcTools/Remote"));
        Directory.CreateDirectory(Path.Combine(web, "pcTools/upgrade"));
        File.WriteAllText(Path.Combine(web, "pcTools/Remote/config.ini"), Ini("2", "3", "3.0"));
        File.WriteAllText(Path.Combine(web, "pcTools/upgrade/upgrade.exe"), File.ReadAllText(Path.Combine(Harness.Root, "stubs/host/record-run")));
        string ini = Path.Combine(Harness.Dir, "config.ini");
        File.WriteAllText(ini, Ini("1", "1", "1.0"));
        // Leftovers from an earlier run are removed, so the existence checks that follow only see
        // this run's files.
        File.Delete(Path.Combine(Harness.Dir, "config_.ini"));
        File.Delete(Ran);
        Harness.SaveUser("127.0.0.1", "demo", "pass");

        var r = Harness.Start();
        var timer = (Timer)Harness.Get(r, "timerCheckVer");
        timer.Stop();
        try
        {
            // No answer from the update address: nothing changes, the timer goes on.
            Tick(r);
            Assert.False(File.Exists(Path.Combine(Harness.Dir, "config_.ini")));
            // When a check fails, the timer stays enabled and keeps its interval.
            Assert.True(timer.Enabled);

            Process http = Http(web);
            try
            {
                // A configuration without its versions reads them as 0: nothing changes, the timer goes on.
                File.WriteAllText(Path.Combine(web, "pcTools/Remote/config.ini"), "[VERSION]\n");
                Tick(r);
                Assert.Equal(Ini("1", "1", "1.0"), File.ReadAllText(ini));
                Assert.True(timer.Enabled);
                File.WriteAllText(Path.Combine(web, "pcTools/Remote/config.ini"), Ini("2", "3", "3.0"));

                // The interval is set to 3000 so the next assertion can see the handler change it
                // to 600000.
                timer.Interval = 3000;
                using (var no = new Dialogs(DialogResult.No))
                {
                    Tick(r);
                    Assert.Equal(new[] { "发现新版本，是否立即升级？" }, no.Texts);
                    // On No, the local file takes the server's upgrade version and name but keeps
                    // its own app version 1, and the server's whole file is saved as config_.ini.
                    Assert.Equal(Ini("1", "3", "3.0"), File.ReadAllText(ini));
                    Assert.Equal(Ini("2", "3", "3.0"), File.ReadAllText(Path.Combine(Harness.Dir, "config_.ini")));
                    Assert.Equal(600000, timer.Interval);
                    Tick(r);    // the question comes on the first check only
                    Assert.Single(no.Texts);
                }
                timer.Interval = 3000;
                using (var yes = new Dialogs(DialogResult.Yes))
                {
                    Tick(r);
                }
                // On Yes, the form disposes itself and starts upgrade.exe with one argument: the
                // update URL, program, config and new config, joined by |.
                Assert.True(r.IsDisposed);
                Assert.True(Harness.WaitFor(() => File.Exists(Ran), 5000));
                Assert.Equal("upgrade.exe https://updates.example/pcTools/Remote/|Remote.exe|config.ini|config_.ini\n", File.ReadAllText(Ran));
            }
            finally
            {
                http.Kill();
            }
        }
        finally
        {
            Harness.Exit(r);
            // The local version file is put back, so later tests start from version 1 again.
            File.WriteAllText(ini, Ini("1", "1", "1.0"));
        }
    }

    [Theory]
    [InlineData(false, "openvpn-2.3.6-x64.exe \n")]
    [InlineData(true, "virtual-serial-port-control.msi \nopenvpn-2.3.6-x64.exe \n")]
    public void InstallStartsTheInstallers(bool driverAbsent, string ran)
    {
        File.Delete(Ran);
        // VSPC_DRIVER_ABSENT=1 selects the case in which the serial-port driver installer is also
        // expected to run.
        Environment.SetEnvironmentVariable("VSPC_DRIVER_ABSENT", driverAbsent ? "1" : null);
        try
        {
            // With the install argument, the constructor starts the installers and disposes the
            // form before it returns.
            var r = new Remote.Remote(new[] { "install" });
            Assert.True(r.IsDisposed);
            // Lines are sorted before the comparison, since the installers may be started in
            // either order.
            Func<string, string> sorted = t => string.Join("\n", t.Split('\n').OrderBy(l => l));
            Assert.True(Harness.WaitFor(() => File.Exists(Ran) && sorted(File.ReadAllText(Ran)) == sorted(ran), 5000));
        }
        finally
        {
            // The variable is cleared again, so later tests do not see the driver flag.
            Environment.SetEnvironmentVariable("VSPC_DRIVER_ABSENT", null);
        }
    }
}
