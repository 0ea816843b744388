/*
 * Accepts TCP connections from gateways on SERVER_LISTEN_PORT and gives each one its own receive
 * thread. That thread splits the byte stream into messages, answers login and keepalive messages,
 * and writes serial data to the gateway's virtual RS-485 or RS-232 port. Data read from those
 * ports comes back through Gateway_VspcRecvCb and is sent over the gateway's socket. The same
 * partial class keeps the gateway list, a dictionary keyed by SN plus a DataTable bound to
 * gw_list, from server updates, and writes log and status lines. mGwDictionary is locked on itself
 * wherever other threads add, remove, or use entries.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.IO;
using System.Threading;
using System.Data;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using System.Security.Principal;
using System.IO.Ports;
using wyVspc;
using wyOpenvpn;
using wyCommon;
using lormeRex;
using wyLog;
using wyTcpClient;

namespace Remote
{
    public partial class Remote
    {
        /// <summary>
        /// Keyed by the remote endpoint string. This dictionary also serves as the lock for
        /// mClientRecvThread, since each gateway thread removes its own entries when it ends.
        /// </summary>
        private Dictionary<string, Socket> mClientSocket = new Dictionary<string, Socket>();
        private Dictionary<string, System.Threading.Thread> mClientRecvThread = new Dictionary<string, Thread>();
        private Thread mListenThread;
        private Socket mListenSocket;
        /// <summary>
        /// Created in Vpn_StartServer; every gateway thread uses it to convert bytes into message
        /// structs.
        /// </summary>
        private Common mCommObj;
        public Log mLogObj;
        public VspcCtrl mVspcCtrl;
        /// <summary>
        /// Keyed by gateway SN. Each entry owns the two virtual ports and, once the gateway has
        /// logged in over TCP, its socket.
        /// </summary>
        public Dictionary<string, GatewayInfo> mGwDictionary;
        /// <summary>
        /// One row per gateway, matching the dictionary entries. The "time" column holds the
        /// TickCount of the last update and is used by Gateway_CheckTimeout.
        /// </summary>
        public DataTable mGwDataTable;

        public bool Vpn_StartServer()
        {
            this.mCommObj = new Common();
            // Listens on all local IPv4 addresses.
            this.mListenSocket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
            IPEndPoint ipEndPoint = new IPEndPoint(IPAddress.Any, SERVER_LISTEN_PORT);  //本机预使用的IP和端口;
            try
            {
                // Set before Bind so the port can be bound again soon after a previous listener
                // closed.
                mListenSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
                mListenSocket.Bind(ipEndPoint);
                mListenSocket.Listen(50); //设定最多50个排队连接请求;
            }
            catch (SocketException se)
            {
                Log_AppendLog("启动VPN服务器失败：" + se.Message);
                // On a bind or listen failure, no thread is started and the caller gets false.
                mListenSocket.Close();
                return false;
            }
            //启动一个监听线程;
            this.mListenThread = new Thread(Vpn_ListenThread);
            // A background thread does not keep the process alive on exit.
            this.mListenThread.IsBackground = true;
            this.mListenThread.Start();
            return true;
        }

        public void Vpn_StopServer()
        {
            try
            {
                // Closing the socket unblocks Accept in Vpn_ListenThread, which then ends through
                // one of its catch blocks.
                this.mListenSocket.Close();
            }
            catch
            { }
        }

        //侦听网关连接;
        public void Vpn_ListenThread()
        {
            try
            {
                while (true)
                {
                    // Blocks until a gateway connects. Each accepted socket gets 2 s send and
                    // receive timeouts, which Vpn_ClientThread counts as idle intervals.
                    Socket tmpSocket = this.mListenSocket.Accept();
                    tmpSocket.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.Debug, true);
                    tmpSocket.SendTimeout = 2000;
                    tmpSocket.ReceiveTimeout = 2000;
                    Log_AppendLog("新网关接入：" + tmpSocket.RemoteEndPoint.ToString());
                    Thread tmpThread = new Thread(Vpn_ClientThread);
                    tmpThread.IsBackground = true;
                    //网关线程下线时会移除自己的项，先加入再启动线程
                    lock (mClientSocket)
                    {
                        // Adding both entries before Start guarantees that the thread's own Remove
                        // on exit finds them.
                        mClientSocket.Add(tmpSocket.RemoteEndPoint.ToString(), tmpSocket);
                        mClientRecvThread.Add(tmpSocket.RemoteEndPoint.ToString(), tmpThread);
                    }
                    tmpThread.Start(tmpSocket);
                }
            }
            catch (SocketException)
            {
                // Any socket error ends the accept loop, so no more gateways are accepted until
                // the server is started again.
                Log_AppendLog("VPN服务端异常--A01");
            }
            catch (ObjectDisposedException)
            {
                //Vpn_StopServer关闭了侦听（Mono下Accept抛出此异常）
            }
        }

        //发送，失败返回false;
        public bool Vpn_SendData(Socket sock, byte[] data, int len)
        {
            //发送请求;
            try
            {
                sock.Send(data, len, SocketFlags.None);
            }
            catch (SocketException)
            {
                return false;
            }
            return true;
        }

        public bool Vpn_Send2Net(Socket sock, MSG_TYPE_EN msgType, byte[] data, int dataLen)
        {
            // The payload is wrapped as a data request of the given type in a new 4096-byte buffer
            // and sent on the gateway's socket.
            lormeRex.Message message = new lormeRex.Message();
            byte[] body = new byte[4096];
            int bodyLen = message.Msg_BuildDataReq(body, msgType, 0, 0, data, (ushort)dataLen);
            return Vpn_SendData(sock, body, bodyLen);
        }

        //负责接收并处理某一网关的信息;
        public void Vpn_ClientThread(object param)
        {
            // The endpoint string is captured at the start because it is the key for removing this
            // thread's entries after the socket has closed.
            Socket sock = param as Socket;
            string endPoint = sock.RemoteEndPoint.ToString();
            byte[] recvBuf = new byte[4096];
            int recvLen = -1;
            byte[] sendBuf = new byte[4096];
            int sendLen = 0;
            int timeoutCnt = 0;
            int keepLen = 0; //上次接收留下的不完整报文长度，在recvBuf开头
            int msgStart = 0;
            int msgLen = 0;
            string gwSn = "";
            string gwVpnIp = "";
            lormeRex.Message message = new lormeRex.Message();

            IPEndPoint clientip = (IPEndPoint)sock.RemoteEndPoint;
            // The gateway's VPN address is the remote address it connected from. It is stored in
            // the dictionary when the login message arrives.
            gwVpnIp = clientip.Address.ToString();

            while (true)
            {
                //接收网关数据;
                try
                {
                    // New bytes are appended after any incomplete message kept from the previous
                    // pass.
                    recvLen = sock.Receive(recvBuf, keepLen, recvBuf.Length - keepLen, SocketFlags.None);

                    if (recvLen < 0)
                    {
                        Log_AppendLog("网络异常：" + gwSn, false);
                        break;
                    }
                    else if (recvLen == 0)
                    {
                        Log_AppendLog("未收到数据：" + gwSn, false);
                        break;
                    }
                    else if (keepLen + recvLen < recvBuf.Length)
                    {
                        // A NUL is written after the data only when there is room. The idle
                        // counter is reset in the same case.
                        recvBuf[keepLen + recvLen] = 0;
                        timeoutCnt = 0;
                    }
                    // From here on, recvLen counts the kept bytes plus the new ones.
                    recvLen += keepLen;
                }
                catch (SocketException se)
                {
                    Log_AppendLog(se.Message + gwSn, false);
                    // Each SocketException, such as a 2 s receive timeout, counts once. The 14th
                    // one in a row ends the thread, which comes to about 28 s with no data when
                    // every failure is a timeout.
                    if (timeoutCnt++ > 12)
                    {
                        Log_AppendLog("网关【" + gwSn + "】超时断开", false);
                        break;
                    }
                    // The kept partial message stays in place, because keepLen is unchanged when
                    // the loop continues.
                    recvLen = 0;
                    continue;
                }
                catch (Exception ex)
                {
                    Log_AppendLog(ex.Message + gwSn, false);
                    break;
                }

                //TCP是字节流：逐条处理完整的报文，不完整的留到下次接收;
                for (msgStart = 0; recvLen - msgStart >= Marshal.SizeOf(typeof(MSG_HEAD_ST)); msgStart += msgLen)
                {
                    sendLen = 0;
                    //如果有数据，那么开始处理数据;
                    MSG_HEAD_ST head = (MSG_HEAD_ST)mCommObj.COM_BytesToStruct(recvBuf, msgStart, recvLen, typeof(MSG_HEAD_ST));
                    if (head.msgType == (byte)MSG_TYPE_EN.MSG_GW_ONLINE)
                    {
                        msgLen = Marshal.SizeOf(typeof(MSG_ONLINE_ST));
                    }
                    else if (head.msgType == (byte)MSG_TYPE_EN.MSG_KEEP_ALIVE)
                    {
                        msgLen = Marshal.SizeOf(typeof(MSG_HEAD_ST));
                    }
                    else if (head.msgType == (byte)MSG_TYPE_EN.MSG_DATA_485 || head.msgType == (byte)MSG_TYPE_EN.MSG_DATA_232)
                    {
                        //头4 + packetTotal 2 + packetCur 2 + dataLen 2 + 数据，最长为MSG_DATA_ST的长度
                        msgLen = (recvLen - msgStart < 10) ? 10 : Math.Min(10 + BitConverter.ToUInt16(recvBuf, msgStart + 8), Marshal.SizeOf(typeof(MSG_DATA_ST)));
                    }
                    else
                    {
                        // An unknown type uses up everything that is left, so no bytes are kept
                        // after it.
                        msgLen = recvLen - msgStart; //其他报文丢弃余下数据
                    }
                    // Example: a data message whose length field at offset 8 is 12 needs 22 bytes
                    // (within the MSG_DATA_ST cap). If only 18 remain, the loop stops and those 18
                    // bytes wait for more data.
                    if (recvLen - msgStart < msgLen)
                    {
                        break;
                    }
                    switch (head.msgType)
                    {
                        //登录请求;
                        case (byte)MSG_TYPE_EN.MSG_GW_ONLINE:  //网关在线报文
                            {
                                // The SN arrives in the account field. From now on it labels this
                                // thread's data and its log lines.
                                MSG_ONLINE_ST devOnlineData = (MSG_ONLINE_ST)mCommObj.COM_BytesToStruct(recvBuf, msgStart, recvLen, typeof(MSG_ONLINE_ST));
                                gwSn = Encoding.Default.GetString(devOnlineData.account).TrimEnd('\0');
                                sendLen = message.Msg_BuildResp(sendBuf, MSG_TYPE_EN.MSG_GW_ONLINE, MSG_ERROR_CODE_EN.MSG_OK, null, 0);

                                // Attaches this socket to the gateway's dictionary entry, which is
                                // updated only if the server list already contains that SN.
                                Gateway_UpdateDictionary(gwSn, gwVpnIp, sock);
                                Log_AppendLog("网关【" + gwSn + "】上线：" + gwVpnIp);
                                break;
                            }
                        //心跳请求
                        case (byte)MSG_TYPE_EN.MSG_KEEP_ALIVE:
                            {
                                //组成回报文;
                                sendLen = message.Msg_BuildResp(sendBuf, MSG_TYPE_EN.MSG_KEEP_ALIVE, MSG_ERROR_CODE_EN.MSG_OK, null, 0);
                                break;
                            }
                        case (byte)MSG_TYPE_EN.MSG_DATA_485:
                            {
                                MSG_DATA_ST messageData = (MSG_DATA_ST)mCommObj.COM_BytesToStruct(recvBuf, msgStart, recvLen, typeof(MSG_DATA_ST));
                                // Before a login message, gwSn is empty, so the lookup in
                                // Gateway_Send2Com usually finds no gateway.
                                Gateway_Send2Com(gwSn, InterfaceType.IF_RS485, messageData.data, messageData.dataLen);
                                break;
                            }
                        case (byte)MSG_TYPE_EN.MSG_DATA_232:
                            {
                                MSG_DATA_ST messageData = (MSG_DATA_ST)mCommObj.COM_BytesToStruct(recvBuf, msgStart, recvLen, typeof(MSG_DATA_ST));
                                Gateway_Send2Com(gwSn, InterfaceType.IF_RS232, messageData.data, messageData.dataLen);
                                break;
                            }
                        default:
                            {
                                break;
                            }
                    }

                    //需要发送数据，数据不为空回复;
                    if (sendLen > 0)
                    {
                        // Only login and keepalive messages produce a reply; the result of the
                        // send is not checked.
                        Vpn_SendData(sock, sendBuf, sendLen);
                    }
                }
                // Example: with 40 bytes and messages handled up to offset 22, 18 bytes move to
                // the front and the next Receive appends after them.
                keepLen = recvLen - msgStart;
                Array.Copy(recvBuf, msgStart, recvBuf, 0, keepLen);
            }

            //连接异常，下线处理
            lock (mClientSocket)
            {
                // Removed under the same lock that Vpn_ListenThread holds while adding.
                mClientSocket.Remove(endPoint);
                mClientRecvThread.Remove(endPoint);
            }
            try
            {
                sock.Close();
            }
            catch
            { }
            // Remote_DisconnectGw receives the SN from the last login, or an empty string if none
            // arrived.
            Remote_DisconnectGw(gwSn);
            Log_AppendLog("网关" + gwSn + "下线");
        }

        #region Log_Process

        public void Log_Init()
        {
            // Every later Log_AppendLog call writes through this object, so it must be created
            // before the other modules start logging.
            mLogObj = new Log();
            Log_AppendLog("========系统启动========");
        }

        public void Log_Deinit()
        {
            Log_AppendLog("--------系统退出--------");
            // Called after the final shutdown line has been written.
            mLogObj.Dispose();
        }

        public void Log_AppendLog(string log, bool show = true)
        {
            // Worker threads log too, so the call is posted asynchronously to the UI thread and
            // the caller does not wait.
            if (this.InvokeRequired)
            {
                AppendLogDelegate logDelegate = new AppendLogDelegate(Log_AppendLog);    //创建代理，指定代理方法
                object[] objs = { log, show };                                        //参数
                this.BeginInvoke(logDelegate, objs);                                     //执行委托
                return;
            }

            string line = "[" + DateTime.Now.ToString() + "]: " + log + "\r\n";
            // Every line goes to the log file; show only controls whether it also appears in the
            // on-screen box.
            mLogObj.Write(line, MsgType.Information); //写日志;

            if (show == true)
            {
                logs.Text += line;
                logs.SelectionStart = logs.TextLength;
                logs.ScrollToCaret();
                // The on-screen box is emptied once it reaches 32000 characters. The file log
                // keeps everything.
                if (logs.TextLength >= 32000)
                {
                    logs.Clear();
                }
            }
        }

        public void Log_StripStatus(string statStr, bool show = true)
        {
            if (this.InvokeRequired)
            {
                AppendLogDelegate logDelegate = new AppendLogDelegate(Log_StripStatus);    //创建代理，指定代理方法
                object[] objs = { statStr, show };                                  //参数
                this.BeginInvoke(logDelegate, objs);                                     //执行委托
                return;
            }

            // The status text is also written to the log, and shown there when show is true.
            toolStripStatusLabel1.Text = statStr;
            Log_AppendLog(statStr, show);
        }
        #endregion Log_Process

        #region Gateway_Process

        public bool Gateway_Init()
        {
            this.mVspcCtrl = new VspcCtrl();
            // Without a working virtual serial port driver, the method stops here, leaving the
            // dictionary and table uncreated.
            if (mVspcCtrl.mDriverOk == false)
            {
                return false;
            }

            this.mGwDictionary = new Dictionary<string, GatewayInfo>(); //设备字典;

            //创建数据表;
            this.mGwDataTable = new DataTable();
            // The "state" column keeps the raw state byte, and the "stateShow" column is filled in
            // by Gateway_ListCellFormatting.
            this.mGwDataTable.Columns.Add("gwID", Type.GetType("System.UInt32"));
            this.mGwDataTable.Columns.Add("state", Type.GetType("System.Byte"));
            this.mGwDataTable.Columns.Add("name", Type.GetType("System.String"));
            this.mGwDataTable.Columns.Add("SN", Type.GetType("System.String"));
            this.mGwDataTable.Columns.Add("eth", Type.GetType("System.String"));
            this.mGwDataTable.Columns.Add("rs485", Type.GetType("System.String"));
            this.mGwDataTable.Columns.Add("rs232", Type.GetType("System.String"));
            this.mGwDataTable.Columns.Add("stateShow", Type.GetType("System.String"));
            this.mGwDataTable.Columns.Add("option", Type.GetType("System.String"));
            this.mGwDataTable.Columns.Add("time", Type.GetType("System.UInt32"));
            // Binding the table means every row change shows up in gw_list.
            gw_list.DataSource = mGwDataTable;
            return true;
        }

        public void Gateway_Deinit()
        {
            foreach (GatewayInfo gw in this.mGwDictionary.Values)
            {
                try
                {
                    // The empty catch also covers a gateway that never connected, whose vpnSocket
                    // is still null.
                    gw.vpnSocket.Close();
                }
                catch
                { }
                gw.com485.Vspc_Delete(this.mVspcCtrl.mCtrl);
                gw.com232.Vspc_Delete(this.mVspcCtrl.mCtrl);
            }
            // Both virtual ports of each gateway have been deleted before the entries are dropped.
            lock (this.mGwDictionary)
            {
                this.mGwDictionary.Clear();
            }
        }

        public bool Gateway_CheckNetIp(string gwSn)
        {
            bool result = true;
            //获取网段;
            string netIp = "";

            if (this.mGwDictionary.ContainsKey(gwSn))
            {
                GatewayInfo gw = this.mGwDictionary[gwSn];
                netIp = gw.ethip.Substring(0, gw.ethip.LastIndexOf(".") + 1) + "0";
                foreach (GatewayInfo tmp in this.mGwDictionary.Values)
                {
                    // Returns false if another connected gateway, with a different SN, sits on the
                    // same network. An unknown SN yields true.
                    if ((!tmp.sn.Equals(gw.sn)) && (tmp.state == GwState.connected))
                    {
                        string tmpIp = tmp.ethip.Substring(0, tmp.ethip.LastIndexOf(".") + 1) + "0";
                        if (netIp.Equals(tmpIp))
                        {
                            result = false;
                            break;
                        }
                    }
                }
            }
            return result;

        }

        public void Gateway_SetListState(int rowIdx, GwState state)
        {
            // Writes the enum into the bound "state" cell and repaints, so the status text is
            // formatted again.
            gw_list.Rows[rowIdx].Cells["state"].Value = state;
            gw_list.Refresh();
        }

        public string Gateway_GetListCellValue(int rowIdx, string cellName)
        {
            // Reads the displayed row by index, so the index must be within gw_list's current
            // rows.
            return gw_list.Rows[rowIdx].Cells[cellName].Value.ToString();
        }

        public void Gateway_SetListCellValue(int rowIdx, string cellName, string value)
        {
            gw_list.Rows[rowIdx].Cells[cellName].Value = value;
        }

        public GwState Gateway_GetState(string gwSn)
        {
            // An unknown SN reports offline.
            GwState state = GwState.offline;
            if (this.mGwDictionary.ContainsKey(gwSn))
            {
                GatewayInfo gw = this.mGwDictionary[gwSn];
                state = gw.state;
            }
            return state;
        }

        public void Gateway_SetState(string gwSn, GwState state)
        {
            if (this.mGwDictionary.ContainsKey(gwSn))
            {
                GatewayInfo gw = this.mGwDictionary[gwSn];
                gw.state = state;
            }
        }

        public void Gateway_SetCoverIp(string gwSn, string coverIp)
        {
            if (this.mGwDictionary.ContainsKey(gwSn))
            {
                GatewayInfo gw = this.mGwDictionary[gwSn];
                gw.coverip = coverIp;
            }
        }

        public void Gateway_ResetLastRoute(string gwSn)
        {
            if (this.mGwDictionary.ContainsKey(gwSn))
            {
                GatewayInfo gw = this.mGwDictionary[gwSn];
                // An empty coverip means there is nothing to restore.
                if (gw.coverip != "")
                {
                    // Passes the gateway's network, built the same way as in Gateway_CheckNetIp,
                    // together with the saved coverip to Route_Add. The saved value is then
                    // cleared so the route is added only once.
                    Route_Add(gw.ethip.Substring(0, gw.ethip.LastIndexOf(".") + 1) + "0", gw.coverip);
                    gw.coverip = "";
                }
            }
        }

        public string Gateway_GetVpnIp(string gwSn)
        {
            string vpnIp = "";
            if (this.mGwDictionary.ContainsKey(gwSn))
            {
                GatewayInfo gw = this.mGwDictionary[gwSn];
                vpnIp = gw.vpnIp;
            }
            return vpnIp;
        }

        public void Gateway_UpdateDictionary(string gwSn, string gwVpnIp, Socket vpnSocket)
        {
            lock (this.mGwDictionary) //网关线程调用，界面线程同时增删网关
            {
                // An SN that is not in the server's list is ignored, so that socket is served but
                // not attached to any gateway.
                if (this.mGwDictionary.ContainsKey(gwSn))
                {
                    GatewayInfo gw = this.mGwDictionary[gwSn];
                    gw.vpnIp = gwVpnIp;
                    gw.vpnSocket = vpnSocket;
                    gw.state = GwState.connected;
                }
            }
        }

        public void Gateway_Disconnect(string gwSn)
        {
            // Nulling vpnSocket under this lock makes Gateway_VspcRecvCb return false for this
            // gateway rather than send on a closed socket.
            lock (this.mGwDictionary) //串口线程同时使用vpnSocket
            {
                if (this.mGwDictionary.ContainsKey(gwSn))
                {
                    GatewayInfo gw = this.mGwDictionary[gwSn];
                    gw.vpnIp = "";
                    try
                    {
                        gw.vpnSocket.Close();
                    }
                    catch
                    { }
                    gw.vpnSocket = null;
                    gw.state = Remote.GwState.disconnected;
                }
            }
        }

        public bool Gateway_CreateVcom(string gwSn, string com485, string com232)
        {
            bool result = false;
            if (this.mGwDictionary.ContainsKey(gwSn))
            {
                GatewayInfo gw = this.mGwDictionary[gwSn];
                // The RS-485 port is created first. If the RS-232 port then fails, the RS-485 one
                // is deleted again, so the two ports exist together or not at all.
                result = gw.com485.Vspc_Create(this.mVspcCtrl.mCtrl, com485);
                if (result)
                {
                    result = gw.com232.Vspc_Create(this.mVspcCtrl.mCtrl, com232);
                    if (!result)
                    {
                        gw.com485.Vspc_Delete(this.mVspcCtrl.mCtrl);
                    }
                }
            }
            return result;
        }

        public void Gateway_DeleteVcom(string gwSn)
        {
            if (this.mGwDictionary.ContainsKey(gwSn))
            {
                GatewayInfo gw = this.mGwDictionary[gwSn];
                gw.com485.Vspc_Delete(this.mVspcCtrl.mCtrl);
                gw.com232.Vspc_Delete(this.mVspcCtrl.mCtrl);
            }
        }

        //绑定state的数据格式化处理
        public void Gateway_ListCellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            if (gw_list.Columns[e.ColumnIndex].Name == "stateShow")
            {
                //根据state获取状态的实际值（线路状态）
                byte s = Convert.ToByte(gw_list.Rows[e.RowIndex].Cells["state"].Value.ToString());
                // The state byte indexes the text and colour arrays. For example, a value of 2
                // shows mGwState[2] in colour mGwStateColor[2].
                e.Value = mGwState[s];
                e.CellStyle.ForeColor = mGwStateColor[s];
            }
        }
        #endregion Gateway_Process

        public void Gateway_AddList(uint id, string name, string sn, string ethip, byte state)
        {
            // New rows start with empty port names and the "连接" option, and the current tick
            // serves as the freshness time.
            DataRow row = this.mGwDataTable.NewRow();
            row["gwID"] = id;
            row["state"] = state;
            row["name"] = name;
            row["SN"] = sn;
            row["eth"] = ethip;
            row["rs485"] = "";
            row["rs232"] = "";
            row["stateShow"] = "";
            row["option"] = "连接";
            row["time"] = (uint)Environment.TickCount;
            mGwDataTable.Rows.Add(row);

            // The shared Gateway_VspcRecvCb is passed in, so both virtual ports of this gateway
            // report their data through it.
            GatewayInfo gw = new GatewayInfo(id, name, sn, ethip, (GwState)state, Gateway_VspcRecvCb);
            lock (this.mGwDictionary) //网关和串口线程也读此字典
            {
                this.mGwDictionary.Add(sn, gw);
            }
        }

        public void Gateway_UpdateList(uint id, string name, string sn, string ethip, byte state)
        {
            {
                foreach (DataRow row in mGwDataTable.Rows)
                {
                    if (Convert.ToUInt32(row["gwID"].ToString(), 10) == id)
                    {
                        GwState oldState = (GwState)Convert.ToByte(row["state"].ToString());
                        // The server's state replaces the old one only when the old state is
                        // offline, online, or disconnected. A locally held connected or connecting
                        // state is kept.
                        if (oldState == GwState.offline || oldState == GwState.online || oldState == GwState.disconnected)
                        {
                            row["state"] = state;
                        }
                        row["name"] = name;
                        row["SN"] = sn;
                        row["eth"] = ethip;
                        // The option text follows the state held before this update.
                        if (oldState != GwState.connected)
                        {
                            row["option"] = "连接";
                        }
                        else
                        {
                            row["option"] = "断开";
                        }

                        // Refreshing the time keeps the row out of Gateway_CheckTimeout's removal.
                        row["time"] = (uint)Environment.TickCount;
                        break;
                    }
                }

                // The entry is looked up by SN and takes the same state rule as the row.
                GatewayInfo gw = this.mGwDictionary[sn];
                if (gw != null)
                {
                    gw.id = id;
                    gw.name = name;
                    gw.sn = sn;
                    gw.ethip = ethip;
                    if (gw.state == GwState.offline || gw.state == GwState.online || gw.state == GwState.disconnected)
                    {
                        gw.state = (GwState)state;
                    }
                }
            }
        }

        public void Gateway_CheckTimeout(string sn)
        {
            uint curTime = (uint)Environment.TickCount;
            // Select() returns a separate array of rows, so rows can be removed from the table
            // inside this loop.
            foreach (DataRow row in mGwDataTable.Select())
            {
                // The unsigned subtraction still gives the right age when TickCount wraps. For
                // example, 10000 - 4294960000 gives 17296 ms; a row is stale at 120000 ms.
                if ((curTime - Convert.ToUInt32(row["time"].ToString(), 10)) >= 120000u)
                {
                    GwState curState = (GwState)Convert.ToByte(row["state"].ToString());
                    // Connected and connecting gateways are never removed, however old their row
                    // is.
                    if (curState != GwState.connected && curState != GwState.connecting)
                    {
                        string rowSn = row["SN"].ToString();
                        mGwDataTable.Rows.Remove(row);
                        if (this.mGwDictionary.ContainsKey(rowSn))
                        {
                            GatewayInfo gw = this.mGwDictionary[rowSn];
                            // The virtual ports are deleted before the entry is removed from the
                            // dictionary.
                            gw.com485.Vspc_Delete(this.mVspcCtrl.mCtrl);
                            gw.com232.Vspc_Delete(this.mVspcCtrl.mCtrl);
                            lock (this.mGwDictionary)
                            {
                                this.mGwDictionary.Remove(rowSn);
                            }
                        }
                    }
                }
            }
        }

        public void Gateway_ClearList()
        {
            // Deletes every virtual port, then empties the dictionary and the table together.
            foreach (GatewayInfo gw in this.mGwDictionary.Values)
            {
                gw.com485.Vspc_Delete(this.mVspcCtrl.mCtrl);
                gw.com232.Vspc_Delete(this.mVspcCtrl.mCtrl);
            }
            lock (this.mGwDictionary)
            {
                this.mGwDictionary.Clear();
            }
            this.mGwDataTable.Rows.Clear();
            gw_list.Refresh();
        }

        public void Gateway_HandleData(uint id, string name, string sn, string ethip, byte state)
        {
            // Unknown SNs are added, known ones are updated, and then every row is checked for
            // staleness.
            if (!this.mGwDictionary.ContainsKey(sn))
            {
                Gateway_AddList(id, name, sn, ethip, state);
            }
            else
            {
                Gateway_UpdateList(id, name, sn, ethip, state);
            }
            Gateway_CheckTimeout(sn);
            gw_list.Refresh();
        }

        public bool Gateway_Send2Com(string gwSn, InterfaceType ifType, byte[] data, int dataLen)
        {
            bool result = false;
            GatewayInfo gw;
            lock (this.mGwDictionary) //网关线程调用，界面线程同时增删网关
            {
                // The lookup is done under the lock. Writing to the port happens after the lock is
                // released.
                this.mGwDictionary.TryGetValue(gwSn, out gw);
            }
            if (gw != null)
            {
                if (ifType == InterfaceType.IF_RS485)
                {
                    gw.com485.Vspc_OnSend(data, dataLen);
                }
                else if (ifType == InterfaceType.IF_RS232)
                {
                    gw.com232.Vspc_OnSend(data, dataLen);
                }
                // Also true for an interface type that matches neither port. False only when the
                // SN is unknown.
                result = true;
            }
            return result;
        }

        public bool Gateway_VspcRecvCb(string gwSn, int ifType, byte[] recvData, int dataLen)
        {
            // The whole send runs under the dictionary lock, so Gateway_Disconnect cannot close
            // the socket while this callback is using it.
            lock (this.mGwDictionary) //串口线程调用，界面线程同时增删网关
            {
                if (this.mGwDictionary.ContainsKey(gwSn))
                {
                    GatewayInfo gw = this.mGwDictionary[gwSn];
                    // No gateway connection is available yet, so false is returned and the data is
                    // not sent.
                    if (gw.vpnSocket == null)
                    {
                        return false;
                    }

                    if (ifType == (int)wyVspc.InterfaceType.IF_RS485)
                    {
                        Vpn_Send2Net(gw.vpnSocket, MSG_TYPE_EN.MSG_DATA_485, recvData, dataLen);
                    }
                    else if (ifType == (int)wyVspc.InterfaceType.IF_RS232)
                    {
                        // A single byte of value 5 from the RS-232 port is not forwarded. It is
                        // answered on the same port with a single byte of value 6.
                        if ((1 == dataLen) && (5 == recvData[0]))
                        {
                            recvData[0] = 6;
                            gw.com232.Vspc_OnSend(recvData, 1);
                        }
                        else
                        {
                            Vpn_Send2Net(gw.vpnSocket, MSG_TYPE_EN.MSG_DATA_232, recvData, dataLen);
                        }
                    }
                }
            }

            // Also returned when the SN is unknown or when a send fails.
            return true;
        }
    }
}
