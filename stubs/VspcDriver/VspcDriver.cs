// Stand-in for the virtual serial port driver (a device). Each created COM port is a TCP endpoint
// on 127.0.0.1, port 40000 + the COM number (COM3 -> 40003), that a terminal program (socat, nc)
// connects to as the serial program: what the driver is given comes out to it, and what it
// writes is handed to the port's callback.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace VspcDriver
{
    public static class Driver
    {
        public const int PortBase = 40000;
        private static readonly Dictionary<string, Port> mPorts = new Dictionary<string, Port>();

        // The driver's handle; zero when the driver is not there, which a run can have by setting
        // VSPC_DRIVER_ABSENT.
        public static IntPtr Open()
        {
            return Environment.GetEnvironmentVariable("VSPC_DRIVER_ABSENT") == null ? new IntPtr(1) : IntPtr.Zero;
        }

        public static bool CreatePort(IntPtr ctrl, string name, Action<byte[], int> onWrite)
        {
            int num;
            if (ctrl == IntPtr.Zero || !name.StartsWith("COM") || !int.TryParse(name.Substring(3), out num))
            {
                return false;
            }
            lock (mPorts)
            {
                if (mPorts.ContainsKey(name))
                {
                    return false;
                }
                try
                {
                    mPorts[name] = new Port(PortBase + num, onWrite);
                    return true;
                }
                catch (SocketException)
                {
                    return false;
                }
            }
        }

        public static void DeletePort(IntPtr ctrl, string name)
        {
            lock (mPorts)
            {
                Port port;
                if (name != null && mPorts.TryGetValue(name, out port))
                {
                    port.Close();
                    mPorts.Remove(name);
                }
            }
        }

        public static void Write(IntPtr ctrl, string name, byte[] data, int len)
        {
            Port port;
            lock (mPorts)
            {
                if (name == null || !mPorts.TryGetValue(name, out port))
                {
                    return;
                }
            }
            port.Write(data, len);
        }

        private class Port
        {
            private readonly TcpListener mListener;
            private readonly Action<byte[], int> mOnWrite;
            private readonly List<Socket> mClients = new List<Socket>();

            public Port(int tcpPort, Action<byte[], int> onWrite)
            {
                mOnWrite = onWrite;
                mListener = new TcpListener(IPAddress.Loopback, tcpPort);
                mListener.Start();
                new Thread(Accept) { IsBackground = true }.Start();
            }

            private void Accept()
            {
                try
                {
                    while (true)
                    {
                        Socket s = mListener.AcceptSocket();
                        lock (mClients)
                        {
                            mClients.Add(s);
                        }
                        new Thread(() => Read(s)) { IsBackground = true }.Start();
                    }
                }
                catch (Exception)
                {
                }
            }

            private void Read(Socket s)
            {
                byte[] buf = new byte[2048];
                try
                {
                    int n;
                    while ((n = s.Receive(buf)) > 0)
                    {
                        byte[] data = new byte[n];
                        Array.Copy(buf, data, n);
                        mOnWrite(data, n);
                    }
                }
                catch (Exception)
                {
                }
                lock (mClients)
                {
                    mClients.Remove(s);
                }
                s.Close();
            }

            public void Write(byte[] data, int len)
            {
                lock (mClients)
                {
                    foreach (Socket s in mClients)
                    {
                        try
                        {
                            s.Send(data, len, SocketFlags.None);
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }

            public void Close()
            {
                mListener.Stop();
                lock (mClients)
                {
                    foreach (Socket s in mClients)
                    {
                        s.Close();
                    }
                    mClients.Clear();
                }
            }
        }
    }
}
