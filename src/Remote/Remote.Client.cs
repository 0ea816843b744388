/*
 * Runs the connection to the central server on a background thread that loops every 100 ms. Each
 * pass sends at most one request chosen by mClientState, parses whatever responses have arrived,
 * enforces the silence timeout, and then acts on one pending ClientEvent flag. Connect, login,
 * keepalive, gateway-list and VPN-address requests are each rate-limited by a TickCount timestamp.
 * mWorkState acts as a gate: a send sets it to Sended, which blocks further requests until a
 * response arrives or 2 s pass. The UI thread never touches the socket; it only raises event flags
 * that the loop consumes. Responses update the gateway list, the login state, and the OpenVPN
 * session.
 */
using System;
using System.Text;
using System.Threading;
using System.Data;
using System.Runtime.InteropServices;
using System.Security.Principal;
using DevExpress.XtraEditors;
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
        /// Started with the server-supplied address once that arrives, stopped on disconnect and on
        /// exit, and polled to decide whether a VPN address request is needed.
        /// </summary>
        public wyOpenvpn.Openvpn mOpenvpn;
        public string mConnectGwSn;

        private TcpClient mTcpClient;
        private Thread mClientThread;
        private ClientNetInfo mNetInfo;

        /// <summary>
        /// Drives Client_SendRequest: Unconnect leads to connecting, Connected or Offline leads to
        /// login, Online leads to periodic requests, and Disconnect leads to teardown.
        /// </summary>
        private ClientState mClientState;
        /// <summary>
        /// Sended blocks new requests. Recved, set after data is received, or Timeout, set 2 s
        /// after a send, lets them go out again.
        /// </summary>
        private ClientWorkState mWorkState;
        /// <summary>
        /// Treated as bit flags, so several events can be pending at once. Each is cleared by the
        /// worker thread only after it has been handled.
        /// </summary>
        private ClientEvent mClientEvent;
        private readonly object mEventLock = new object(); //界面线程和工作线程都改事件

        /// <summary>
        /// All of these timestamps hold Environment.TickCount values in milliseconds. They are
        /// compared as Math.Abs(now - stamp) against an interval, and setting one to 0 makes the
        /// matching request due almost at once.
        /// </summary>
        private int mLastCommunicate; //最后一次通信时间
        private int mLastConnect; //最后一次连接时间
        private int mLastOnline; //最后一次上线时间
        private int mLastKeepalive; //最后一次心跳时间
        private int mLastUpdateGateway; //最后更新网关时间
        private int mLastGetVpnAddr; //最后获取VPN地址时间
        private int mLastUpdateWorkState; //最后更新状态机时间

        public string mServerAddr;
        public string mAccount;
        public string mPassword;
        public string mVpnAddress;

        //保存用户配置
        private void Client_SaveConfig(string server, string account, string password)
        {
            Common cm = new Common();
            mServerAddr = server;
            mAccount = account;
            mPassword = password.Equals(mPassword) ? password : cm.COM_Md5(password); //设置框预填的是保存的MD5，未改时原样保存
            Profile_WriteStringValue("USER_INFO", "Server", mServerAddr, mRunDir + "config\\userinfo.ini");
            Profile_WriteStringValue("USER_INFO", "Account", mAccount, mRunDir + "config\\userinfo.ini");
            Profile_WriteStringValue("USER_INFO", "Password", mPassword, mRunDir + "config\\userinfo.ini");
        }

        //读取用户配置
        private void Client_LoadConfig(ref string server, ref string account, ref string password)
        {
            // Each missing key comes back as whatever Profile_ReadStringValue returns. Client_Init
            // compares the results with "" to decide whether configuration is complete.
            server = Profile_ReadStringValue("USER_INFO", "Server", mRunDir + "config\\userinfo.ini");
            account = Profile_ReadStringValue("USER_INFO", "Account", mRunDir + "config\\userinfo.ini");
            password = Profile_ReadStringValue("USER_INFO", "Password", mRunDir + "config\\userinfo.ini");
        }

        public bool Client_Init()
        {
            // Loads the settings straight into the fields, then allocates send and receive buffers
            // of CLIENT_NET_BUF_LEN bytes.
            Client_LoadConfig(ref mServerAddr, ref mAccount, ref mPassword);
            this.mVpnAddress = "";
            this.mNetInfo = new ClientNetInfo();
            this.mNetInfo.recvLen = 0;
            this.mNetInfo.recvBuf = new byte[CLIENT_NET_BUF_LEN];
            this.mNetInfo.sendLen = 0;
            this.mNetInfo.sendBuf = new byte[CLIENT_NET_BUF_LEN];
            this.mWorkState = ClientWorkState.Idle;
            this.mClientState = ClientState.Unconnect;
            this.mClientEvent = ClientEvent.None;

            mTcpClient = new TcpClient(1000, 3000);

            // The worker starts even when the configuration is incomplete. With an empty server
            // address, Client_ConnectServer returns immediately, so the loop idles until settings
            // are saved.
            mClientThread = new Thread(ClientWorkThread);
            mClientThread.IsBackground = true;
            mClientThread.Start();

            // A false result only means the settings are incomplete; the thread is already
            // running.
            if (mServerAddr.Equals("") || mAccount.Equals("") || mPassword.Equals(""))
            {
                Log_StripStatus("请设置服务器地址");
                return false;
            }
            return true;
        }

        public void Client_Deinit()
        {
            // Sets Exit again every 100 ms until the worker thread leaves its loop. The thread
            // then stops OpenVPN, logs out, and closes the socket before it ends.
            while (mClientThread.IsAlive)
            {
                this.mClientEvent = ClientEvent.Exit;
                Thread.Sleep(100);
            }
        }

        public void Client_AddEvent(ClientEvent evt)
        {
            // Both the UI thread and the worker change the flags, so the read-modify-write runs
            // under mEventLock.
            lock (mEventLock)
            {
                // Example: with ConnectVpn already pending, adding UpdateGateway leaves both bits
                // set.
                mClientEvent |= evt;
            }
        }

        public void Client_RemoveEvent(ClientEvent evt)
        {
            lock (mEventLock)
            {
                // Clears only the given bits; for example, removing UpdateGateway from
                // UpdateGateway|ConnectVpn leaves ConnectVpn.
                mClientEvent &= ~evt;
            }
        }

        public bool Client_CheckEvent(ClientEvent evt)
        {
            // True if any bit of evt is set. This is a plain read, without the lock.
            return ((mClientEvent & evt) != 0);
        }

        public int Client_TcpSend(byte[] data, int offset, int size)
        {
            // A negative return from TcpSend means failure. The work state below changes either
            // way.
            int ret = mTcpClient.TcpSend(data, offset, size);
            // Sended is set even when the send fails, so the gate still closes until a response or
            // the 2 s timeout.
            this.mWorkState = ClientWorkState.Sended; //发送成功，更新工作状态为已发送状态
            mLastUpdateWorkState = Environment.TickCount;
            // Marking Disconnect makes the next loop pass log out, close the socket, stop the VPN,
            // and clear the gateway list.
            if (ret < 0)
            {
                this.mClientState = ClientState.Disconnect;
                Log_StripStatus("网络异常。--N02");
            }
            return ret;
        }

        public void Client_UpdateGwList(byte[] data, ushort dataLen)
        {
            // Called from the worker thread, so the call is re-posted asynchronously to the UI
            // thread, which owns the grid and its DataTable.
            if (this.InvokeRequired)
            {
                UpdateGwListDelegate updateDelegate = new UpdateGwListDelegate(Client_UpdateGwList);    //创建代理，指定代理方法
                object[] objs = {data, dataLen};                                            //参数
                this.BeginInvoke(updateDelegate, objs);                                                 //执行委托
                return;
            }

            GATEWAY_INFO_ST gw;

            // A zero length, as sent by the Disconnect path with null data, empties both the
            // dictionary and the table.
            if (dataLen == 0)
            {
                Gateway_ClearList();
                return;
            }

            Common cm = new Common();

            int idx = 0;
            // The payload is a sequence of fixed-size GATEWAY_INFO_ST records. For example, with
            // three records of size S, idx takes the values 0, S and 2S, and the loop stops at 3S.
            while(idx < dataLen)
            {
                gw = (GATEWAY_INFO_ST)cm.COM_BytesToStruct(data, idx, dataLen, typeof(GATEWAY_INFO_ST));
                idx += Marshal.SizeOf(typeof(GATEWAY_INFO_ST));
                // The fixed-width byte fields are decoded with the system default encoding and
                // padded with NULs, which are trimmed off.
                string name = Encoding.Default.GetString(gw.name).TrimEnd('\0');
                string sn = Encoding.Default.GetString(gw.sn).TrimEnd('\0');
                string ethip = Encoding.Default.GetString(gw.ethip).TrimEnd('\0');
                Gateway_HandleData(gw.id, name, sn, ethip, gw.state);
            }

        }

        public void Client_ConnectServer()
        {
            if (mServerAddr.Equals(""))
            {
                return;
            }

            //超过时间间隔则发起一次连接;
            if (Math.Abs(System.Environment.TickCount - this.mLastConnect) >= CLIENT_CONNECT_INTERVAL)
            {
                //未连接服务器，发起请求;
                Log_StripStatus("正在连接 [" + mServerAddr + "] ...");

                // mLastConnect is updated after both success and failure, so a failed attempt is
                // retried only after CLIENT_CONNECT_INTERVAL.
                if (mTcpClient.TcpConnect(mServerAddr, CLIENT_CONNECT_PORT))
                {
                    Log_StripStatus("已连接到[" + mServerAddr + "]");
                    this.mClientState = ClientState.Connected;
                    this.mNetInfo.recvLen = 0; //丢弃上一连接未处理完的数据

                    //重置上线时间，立刻发起上线请求;
                    this.mLastOnline = 0;
                    //更新通信时间;
                    this.mLastCommunicate = System.Environment.TickCount;
                    // Starting the gateway-list timer from now; a successful login resets it to 0
                    // anyway so the list is requested right away.
                    this.mLastUpdateGateway = System.Environment.TickCount;
                }
                else
                {
                    Log_StripStatus("连接 [" + mServerAddr + "] 失败，请检查服务器地址。--C01");
                }

                //更新连接时间;
                this.mLastConnect = System.Environment.TickCount;
            }
        }

        public void Client_Disconnect()
        {
            /* 关闭连接; */
            mTcpClient.TcpClose();
            this.mClientState = ClientState.Unconnect;
            Log_StripStatus("与服务器连接断开。--D01");
        }

        public void Client_OnlineReq(string version, string account, string md5Pwd)
        {
            //参数异常;
            if (account.Equals("") || md5Pwd.Equals(""))
            {
                return;
            }

            //发送已进入，直接退出;
            if (mWorkState == ClientWorkState.Sended)
            {
                return;
            }

            //超过时间间隔则发起一次上线请求;
            if (Math.Abs(System.Environment.TickCount - this.mLastOnline) >= CLIENT_ONLINE_INTERVAL)
            {
                // At most one login request goes out per CLIENT_ONLINE_INTERVAL. The state stays
                // Connected or Offline until Client_OnlineResp reports success.
                Log_StripStatus("正在登录[" + account + "]...");

                /* 打包登录报文 */
                Message request = new Message();
                // The message is built into the shared send buffer, and its length goes into
                // sendLen.
                mNetInfo.sendLen = request.Msg_BuildOnlineReq(this.mNetInfo.sendBuf, version, account, md5Pwd);

                /* 发送登录报文 */
                Client_TcpSend(this.mNetInfo.sendBuf, 0, this.mNetInfo.sendLen);

                // Only set when a request was actually sent, so a blocked or skipped pass does not
                // delay the next attempt.
                this.mLastOnline = System.Environment.TickCount;
            }
        }

        public void Client_OfflineReq()
        {
            //发送已进入，直接退出;
            if (mWorkState == ClientWorkState.Sended)
            {
                return;
            }

            /* 打包登出报文 */
            Message request = new Message();
            // Unlike the other requests, logout is not rate-limited. It is sent whenever the gate
            // is open.
            mNetInfo.sendLen = request.Msg_BuildOfflineReq(this.mNetInfo.sendBuf);

            /* 发送登出报文 */
            Client_TcpSend(this.mNetInfo.sendBuf, 0, this.mNetInfo.sendLen);

            // Offline is set right after sending, without waiting for a reply. The next pass
            // treats Offline like Connected and logs in again.
            this.mClientState = ClientState.Offline;
            Log_StripStatus("账号已登出。--S03");
        }

        /// <summary>
        /// Sends a keepalive only when the link has been quiet for CLIENT_KEEPALIVE_INTERVAL and no
        /// keepalive was sent within that interval. Any received data resets mLastCommunicate, so a
        /// busy link sends none.
        /// </summary>
        public void Client_KeepaliveReq()
        {
            //发送已进入，直接退出;
            if (mWorkState == ClientWorkState.Sended)
            {
                return;
            }

            //超过时间间隔且超过心跳时间则发送心跳;
            if ((Math.Abs(System.Environment.TickCount - this.mLastCommunicate) >= CLIENT_KEEPALIVE_INTERVAL) &&
                (Math.Abs(System.Environment.TickCount - this.mLastKeepalive) >= CLIENT_KEEPALIVE_INTERVAL))
            {
                /* 打包心跳报文 */
                Message request = new Message();
                mNetInfo.sendLen = request.Msg_BuildKeepAliveReq(this.mNetInfo.sendBuf);

                /* 发送心跳报文 */
                Client_TcpSend(this.mNetInfo.sendBuf, 0, this.mNetInfo.sendLen);

                this.mLastKeepalive = System.Environment.TickCount;
            }
        }

        /// <summary>
        /// Runs periodically while online. Client_OnlineResp and the UpdateGateway event zero
        /// mLastUpdateGateway to force an immediate request.
        /// </summary>
        public void Client_UpdateGatewayReq()
        {
            //发送已进入，直接退出;
            if (mWorkState == ClientWorkState.Sended)
            {
                return;
            }

            //超过时间间隔则更新网关列表;
            if (Math.Abs(System.Environment.TickCount - this.mLastUpdateGateway) >= CLIENT_UPDATE_GATEWAY_INTERVAL)
            {
                /* 打包网关更新报文 */
                Message request = new Message();
                mNetInfo.sendLen = request.Msg_BuildUpdateGatewayReq(this.mNetInfo.sendBuf);

                /* 发送网关更新报文 */
                Client_TcpSend(this.mNetInfo.sendBuf, 0, this.mNetInfo.sendLen);

                this.mLastUpdateGateway = System.Environment.TickCount;
            }
        }

        public void Client_GetVpnAddressReq()
        {
            //发送已进入，直接退出;
            if (mWorkState == ClientWorkState.Sended)
            {
                return;
            }

            //超过时间间隔则获取一次VPN地址;
            if (Math.Abs(System.Environment.TickCount - this.mLastGetVpnAddr) >= CLIENT_GET_VPN_ADDR_INTERVAL)
            {
                // The server is only asked for a VPN address while OpenVPN is not connected.
                if(mOpenvpn.Openvpn_IsConnected() == false)
                {
                    Log_StripStatus("获取VPN服务器...");

                    /* 打包获取VPN服务器地址报文 */
                    Message request = new Message();
                    mNetInfo.sendLen = request.Msg_BuildGetVpnAddrReq(this.mNetInfo.sendBuf);

                    /* 发送报文 */
                    Client_TcpSend(this.mNetInfo.sendBuf, 0, this.mNetInfo.sendLen);
                }
                // The timestamp is updated even when nothing was sent, so the connected check
                // repeats only once per CLIENT_GET_VPN_ADDR_INTERVAL.
                this.mLastGetVpnAddr = System.Environment.TickCount;
            }
        }

        /// <summary>
        /// Returns false when the gate is closed, so the worker keeps the ConnectVpn event set and
        /// retries on the next pass.
        /// </summary>
        public bool Client_ConnectVpnReq()
        {
            /* 发送已进入，直接退出 */
            if (mWorkState == ClientWorkState.Sended)
            {
                return false;
            }

            /* 打包连接VPN报文 */
            Message request = new Message();
            // Sends the selected gateway's SN, the VPN server address, and this machine's OpenVPN
            // address.
            mNetInfo.sendLen = request.Msg_BuildConnectVpnReq(this.mNetInfo.sendBuf, mConnectGwSn, mVpnAddress, mOpenvpn.Openvpn_LocalIp());

            /* 发送报文 */
            Client_TcpSend(this.mNetInfo.sendBuf, 0, this.mNetInfo.sendLen);

            return true;
        }

        /// <summary>
        /// Returns false under the same gate as Client_ConnectVpnReq, which keeps DisconnectVpn
        /// pending until it can be sent.
        /// </summary>
        public bool Client_DisconnectVpnReq()
        {
            /* 发送已进入，直接退出 */
            if (mWorkState == ClientWorkState.Sended)
            {
                return false;
            }

            /* 打包断开VPN报文 */
            Message request = new Message();
            mNetInfo.sendLen = request.Msg_BuildDisconnectVpnReq(this.mNetInfo.sendBuf, mConnectGwSn);

            /* 发送报文 */
            Client_TcpSend(this.mNetInfo.sendBuf, 0, this.mNetInfo.sendLen);

            return true;
        }

        //客户端发请求;
        private void Client_SendRequest()
        {
            // Each request sets Sended, so at most one request goes out per pass. Later requests
            // in the same case return at once.
            switch (mClientState)
            {
                case ClientState.Unconnect:
                    {
                        //未连接状态，发送连接请求;
                        Client_ConnectServer();
                        break;
                    }
                case ClientState.Connected:
                case ClientState.Offline:
                    {
                        //未登录状态，发送上线请求;
                        Client_OnlineReq(SW_VER_NAME, mAccount, mPassword);
                        break;
                    }
                // These are tried in this order. For example, while OpenVPN is down and the
                // address request is sent, the keepalive and list requests wait for a later pass.
                case ClientState.Online:
                    {
                        //登录状态，发送获取VPN地址请求
                        Client_GetVpnAddressReq();

                        //登录状态，发送心跳;
                        Client_KeepaliveReq();

                        //发送网关更新请求;
                        Client_UpdateGatewayReq();
                        break;
                    }
                // After Client_Disconnect the state is Unconnect, so a new connection is attempted
                // once the connect interval has passed.
                case ClientState.Disconnect:
                    {
                        //发送下线请求;
                        Client_OfflineReq();

                        //断开连接状态，需断开连接;
                        Client_Disconnect();

                        // The VPN session depends on the server login, so it is torn down here
                        // together with the local gateway list.
                        mOpenvpn.Openvpn_Stop();

                        //清空本地设备列表
                        Client_UpdateGwList(null, 0);
                        break;
                    }
            }
        }

        //登陆回复;
        public void Client_OnlineResp(byte errCode, byte[] data, ushort dataLen)
        {
            // Any other code leaves the state at Connected or Offline, and the login is retried
            // after the online interval.
            if (errCode == (byte)MSG_ERROR_CODE_EN.MSG_OK)
            {
                this.mClientState = ClientState.Online;
                // Makes the gateway list due at once after login.
                this.mLastUpdateGateway = 0;
            }
            // mErrString is indexed directly by the error code byte.
            Log_StripStatus("登录" + mErrString[errCode]);
        }

        //心跳回复;
        public void Client_KeepAliveResp(byte errCode, byte[] data, ushort dataLen)
        {
            // A refused keepalive triggers a logout. The resulting Offline state leads to a fresh
            // login.
            if (errCode != (byte)MSG_ERROR_CODE_EN.MSG_OK)
            {
                Log_StripStatus("心跳" + mErrString[errCode]);
                Client_OfflineReq();
            }
        }

        //网关列表更新回复;
        public void Client_UpdateGatewayResp(byte errCode, byte[] data, ushort dataLen)
        {
            // The response payload is the packed gateway record list that Client_UpdateGwList
            // parses.
            if (errCode == (byte)MSG_ERROR_CODE_EN.MSG_OK)
            {
                Client_UpdateGwList(data, dataLen);
            }
        }

        //获取VPN服务器地址回复;
        public void Client_GetVpnServerResp(byte errCode, byte[] data, ushort dataLen)
        {
            // The status line is written whether the request succeeded or failed.
            Log_StripStatus("获取VPN服务器" + mErrString[errCode]);
            if (errCode == (byte)MSG_ERROR_CODE_EN.MSG_OK)
            {
                if (mOpenvpn.Openvpn_IsConnected() == false)
                {
                    // The data is the VPN server address as text; dataLen limits the decode and
                    // trailing NULs are trimmed.
                    mVpnAddress = Encoding.Default.GetString(data, 0, dataLen).TrimEnd('\0');
                    // The stored MD5 password is passed to OpenVPN along with the account.
                    mOpenvpn.Openvpn_Start(mVpnAddress, mAccount, mPassword);
                    Log_StripStatus("正在连接VPN...");
                }
                // CheckVpnState stays set until the worker sees OpenVPN connected and logs the
                // local VPN address.
                this.Client_AddEvent(ClientEvent.CheckVpnState);
            }
        }

        //接收回复;
        private void Client_RecvResponse()
        {
            /* 检查是否有可接收的数据 */
            int recvBytes = mTcpClient.TcpAvailableLen();
            // No data is waiting, so the receive buffer keeps any partial response for a later
            // pass.
            if (recvBytes == 0)
            {
                return;
            }
            else if (recvBytes < 0)
            {
                // A negative available count means the connection failed, so teardown is queued
                // for the next pass.
                this.mClientState = ClientState.Disconnect;
                return;
            }

            /* 开始接收数据，接在上次未处理完的数据之后 */
            int recvLen = mTcpClient.TcpRecv(this.mNetInfo.recvBuf, this.mNetInfo.recvLen, Math.Min(recvBytes, this.mNetInfo.recvBuf.Length - this.mNetInfo.recvLen));
            // New bytes go after any leftover partial response, and the read is limited to the
            // free space in the buffer.
            if (recvLen > 0)
            {
                this.mNetInfo.recvLen += recvLen;
                this.mLastCommunicate = System.Environment.TickCount; //更新长连接时间;

                Message response = new Message();
                //TCP是字节流：逐条处理完整的回复（头4 + errorCode 1 + dataLen 2 + 数据，最长为MSG_RESP_ST的长度），不完整的留到下次接收
                int respLen = 0;
                // Example: with recvLen 30 and 20 read from bytes 5–6, respLen is 27 if
                // MSG_RESP_ST is at least that long. One response is handled and 3 bytes are kept;
                // fewer than 7 bytes, or fewer than respLen, stops the loop.
                while (this.mNetInfo.recvLen >= 7 && this.mNetInfo.recvLen >= (respLen = Math.Min(7 + BitConverter.ToUInt16(this.mNetInfo.recvBuf, 5), Marshal.SizeOf(typeof(MSG_RESP_ST)))))
                {
                    // Only respLen bytes are parsed. The message type in the head picks the
                    // handler below.
                    MSG_RESP_ST retData = response.Msg_GetResp(mNetInfo.recvBuf, respLen);

                    switch (retData.head.msgType)
                    {
                        case (byte)MSG_TYPE_EN.MSG_PC_ONLINE:  //登录回复;
                            {
                                Client_OnlineResp(retData.errorCode, retData.data, retData.dataLen);
                                break;
                            }
                        case (byte)MSG_TYPE_EN.MSG_KEEP_ALIVE:   //心跳回复;
                            {
                                Client_KeepAliveResp(retData.errorCode, retData.data, retData.dataLen);
                                break;
                            }
                        case (byte)MSG_TYPE_EN.MSG_UPDATE_GATEWAY:   //设备列表回复;
                            {
                                Client_UpdateGatewayResp(retData.errorCode, retData.data, retData.dataLen);
                                break;
                            }
                        case (byte)MSG_TYPE_EN.MSG_GET_VPN_ADDR:   //获取VPN服务器地址回复;
                            {
                                Client_GetVpnServerResp(retData.errorCode, retData.data, retData.dataLen);
                                break;
                            }
                        default:
                            {
                                break;
                            }
                    }

                    // Removes the handled response and shifts any remaining bytes to the start of
                    // the buffer.
                    this.mNetInfo.recvLen -= respLen;
                    Array.Copy(this.mNetInfo.recvBuf, respLen, this.mNetInfo.recvBuf, 0, this.mNetInfo.recvLen);
                }

                // Set whenever bytes arrive, even if no complete response was handled, which
                // reopens the request gate.
                this.mWorkState = ClientWorkState.Recved;
            }
        }

        //通信超时处理;
        private void Client_CheckTimeout()
        {
            //确保在连接上服务器的情形下检查通信超时;
            if (this.mClientState == ClientState.Unconnect)
            {
                return;
            }

            //检查通信超时，如果超时，断开服务器连接;
            if (Math.Abs(System.Environment.TickCount - mLastCommunicate) >= CLIENT_TIMEOUT)
            {
                // Without data for CLIENT_TIMEOUT the socket is closed here. The Disconnect state
                // then runs the logout and teardown on the next pass.
                mTcpClient.TcpClose();
                this.mClientState = ClientState.Disconnect;
                Log_StripStatus("超时，与服务器断开。");
            }
        }

        //工作状态处理;
        private void Client_UpdateWorkState()
        {
            if (this.mWorkState == ClientWorkState.Sended)
            {
                //更新状态机为超时状态;
                if (Math.Abs(System.Environment.TickCount - this.mLastUpdateWorkState) >= 2000)
                {
                    // Two seconds without a reply after a send releases the gate, so requests can
                    // go out again.
                    this.mWorkState = ClientWorkState.Timeout;
                }
            }
        }

        //客户端工作线程;
        private void ClientWorkThread()
        {
            // One pass: send, receive, timeout checks, then at most one event. The else-if chain
            // below serves events in order of priority.
            while (true)
            {
                //客户端发送请求；
                Client_SendRequest();

                //客户端处理应答：
                Client_RecvResponse();

                //客户端处理超时;
                Client_CheckTimeout();

                //客户端更新状态机;
                Client_UpdateWorkState();
                
                //执行事件
                if (Client_CheckEvent(ClientEvent.Exit))
                {
                    // Leaving the loop runs the shutdown sequence after it; Client_Deinit waits
                    // for that.
                    break;
                }
                // Disconnect has priority over every other event and is cleared at once.
                if (Client_CheckEvent(ClientEvent.Disconnect))
                {
                    mClientState = ClientState.Disconnect;
                    Client_RemoveEvent(ClientEvent.Disconnect);
                }
                else if(Client_CheckEvent(ClientEvent.UpdateGateway))
                {
                    // Zeroing the timer makes the next online pass request the gateway list.
                    mLastUpdateGateway = 0;
                    Client_RemoveEvent(ClientEvent.UpdateGateway);
                }
                else if (Client_CheckEvent(ClientEvent.CheckVpnState))
                {
                    // The flag stays set, and is checked again on each pass, until OpenVPN reports
                    // a connection.
                    if (mOpenvpn.Openvpn_IsConnected() == true)
                    {
                        Log_StripStatus("VPN已连接【" + mOpenvpn.Openvpn_LocalIp() + "】" );
                        Client_RemoveEvent(ClientEvent.CheckVpnState);
                    }
                }
                else if (Client_CheckEvent(ClientEvent.ConnectVpn))
                {
                    // The event is removed only if the request actually went out.
                    if (Client_ConnectVpnReq() == true)
                    {
                        Client_RemoveEvent(ClientEvent.ConnectVpn);
                    }
                }
                else if (Client_CheckEvent(ClientEvent.DisconnectVpn))
                {
                    if (Client_DisconnectVpnReq() == true)
                    {
                        Client_RemoveEvent(ClientEvent.DisconnectVpn);
                    }
                }

                //线程睡眠100毫秒;
                Thread.Sleep(100);
            }

            // The VPN is stopped first, then a logout is sent and the socket closed.
            mOpenvpn.Openvpn_Stop();
            Client_OfflineReq();
            Client_Disconnect();
        }
    }
}
