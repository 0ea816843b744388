/*
 * Runs an external openvpn process against a given server and tracks its connection state from a
 * background thread. Openvpn_Start stops any earlier session, writes the credentials file, picks a
 * free loopback port for the management interface, launches the process and starts Openvpn_Thread.
 * The thread queries that port once a second and updates the volatile fields read by
 * Openvpn_IsConnected and Openvpn_LocalIp. Openvpn_Stop signals the thread through mThreadState,
 * joins it, kills the process and resets the state.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace wyOpenvpn
{
    //OpenVPN客户端：以账号和密码连接VPN服务器，用线程跟踪其状态
    public class Openvpn
    {
        private Process mProcess;
        private Thread mThread;
        private int mMgmtPort;
        /// <summary>
        /// Carries the stop request from Openvpn_Stop to the polling loop; volatile so the loop
        /// sees the change.
        /// </summary>
        private volatile VpnThreadState mThreadState = VpnThreadState.init;
        private volatile VpnConnectState mConnectState = VpnConnectState.disconnected;
        /// <summary>
        /// Empty unless the last state line read was CONNECTED.
        /// </summary>
        private volatile string mLocalIp = "";

        public void Openvpn_Start(string serverAddr, string account, string md5Password)
        {
            // Stopping first means a restart never leaves an earlier process or thread running.
            Openvpn_Stop();

            string runDir = Environment.CurrentDirectory;
            // The account goes on the first line and the password on the second, as
            // --auth-user-pass reads them; the config directory must already exist or this throws.
            File.WriteAllText(Path.Combine(runDir, "config", "auth.txt"), account + "\n" + md5Password + "\n");

            // Port 0 makes the OS choose a free port; the listener is stopped at once so openvpn
            // can bind that port.
            TcpListener free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            mMgmtPort = ((IPEndPoint)free.LocalEndpoint).Port;
            free.Stop();

            ProcessStartInfo info = new ProcessStartInfo();
            info.FileName = Environment.OSVersion.Platform == PlatformID.Unix ? "openvpn" : "openvpn.exe";
            info.Arguments = "--config " + Path.Combine("config", "client.ovpn") + " --remote " + serverAddr
                + " --auth-user-pass " + Path.Combine("config", "auth.txt")
                + " --management 127.0.0.1 " + mMgmtPort + " --log openvpn.log";
            info.WorkingDirectory = runDir;
            info.UseShellExecute = false;
            info.CreateNoWindow = true;
            try
            {
                mProcess = Process.Start(info);
            }
            catch (Exception)
            {
                // If launching fails, no thread starts, the state is exited and
                // Openvpn_IsConnected returns false.
                mConnectState = VpnConnectState.exited;
                return;
            }

            mConnectState = VpnConnectState.connecting;
            mThreadState = VpnThreadState.start;
            mThread = new Thread(Openvpn_Thread);
            mThread.IsBackground = true;
            mThread.Start();
        }

        public void Openvpn_Stop()
        {
            // Set before Join so the loop exits at its next check; Join can wait up to a
            // one-second sleep plus one query timeout.
            mThreadState = VpnThreadState.stop;
            if (mThread != null)
            {
                mThread.Join();
                mThread = null;
            }
            if (mProcess != null)
            {
                try
                {
                    if (!mProcess.HasExited)
                    {
                        mProcess.Kill();
                        // The wait is bounded at 5 seconds, and errors are swallowed because the
                        // process may already be gone.
                        mProcess.WaitForExit(5000);
                    }
                }
                catch (Exception)
                {
                }
                mProcess = null;
            }
            mConnectState = VpnConnectState.disconnected;
            mLocalIp = "";
            mThreadState = VpnThreadState.exit;
        }

        public bool Openvpn_IsConnected()
        {
            return mConnectState == VpnConnectState.connected;
        }

        public string Openvpn_LocalIp()
        {
            return mLocalIp;
        }

        //每秒通过管理接口读取一次状态，如 "1702828,CONNECTED,SUCCESS,10.8.0.6,127.0.0.1,1194,,"
        private void Openvpn_Thread()
        {
            mThreadState = VpnThreadState.running;
            while (mThreadState == VpnThreadState.running)
            {
                // When the process exits, the thread ends and the state becomes exited; the
                // process is not restarted.
                if (mProcess.HasExited)
                {
                    mConnectState = VpnConnectState.exited;
                    mLocalIp = "";
                    break;
                }
                string[] state = Openvpn_QueryState();
                if (state != null && state.Length > 3)
                {
                    if (state[1] == "CONNECTED")
                    {
                        mLocalIp = state[3];
                        mConnectState = VpnConnectState.connected;
                    }
                    else
                    {
                        mLocalIp = "";
                        // Any state other than CONNECTED or RECONNECTING counts as connecting.
                        mConnectState = (state[1] == "RECONNECTING") ? VpnConnectState.reconnecting : VpnConnectState.connecting;
                    }
                }
                // When a query returns null, the previous state stays until the next poll.
                Thread.Sleep(1000);
            }
        }

        private string[] Openvpn_QueryState()
        {
            try
            {
                using (System.Net.Sockets.TcpClient mgmt = new System.Net.Sockets.TcpClient())
                {
                    // Each query opens a new connection and disposes it afterwards.
                    mgmt.Connect(IPAddress.Loopback, mMgmtPort);
                    // A silent interface makes ReadLine throw after 2 seconds; the catch turns
                    // that into a null result.
                    mgmt.ReceiveTimeout = 2000;
                    StreamReader reader = new StreamReader(mgmt.GetStream());
                    StreamWriter writer = new StreamWriter(mgmt.GetStream());
                    writer.Write("state\n");
                    writer.Flush();
                    string line;
                    while ((line = reader.ReadLine()) != null && line != "END")
                    {
                        // Lines starting with ">" are real-time notifications that the management
                        // interface can interleave, so the first other line before END is taken as
                        // the state.
                        if (!line.StartsWith(">"))
                        {
                            return line.Split(',');
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            // Null on a connect failure, a timeout, or no state line before END.
            return null;
        }
    }
}
