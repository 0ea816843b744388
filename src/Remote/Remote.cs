/*
 * Main window of a gateway remote-access tool that lists gateways and links the PC to a selected
 * one over a VPN, exposing the gateway's two serial ports as virtual COM ports. The constructor
 * checks for admin rights and a virtual serial driver, then starts the logging, gateway, VPN and
 * client parts in a fixed order; Remote_AppExit stops them again. Button and grid handlers do the
 * interactive work on the UI thread and pass requests to the client side as ClientEvent flags
 * through Client_AddEvent. mConnectGwSn carries the serial number of the gateway being acted on
 * between a handler and the event it raises. Connecting also points the gateway's /24 LAN route at
 * its VPN address with route.exe, and a timer compares version codes in a local and a downloaded
 * INI file to update the updater and offer an app upgrade.
 */
using System;
using System.Net.Sockets;
using System.Text;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Data;
using System.Diagnostics;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using System.Security.Principal;
using System.IO.Ports;
using wyVspc;
using wyOpenvpn;
using wyCommon;
using wyLog;
using wyTcpClient;
using wyUpgrade;

namespace Remote
{
    public partial class Remote : DevExpress.XtraEditors.XtraForm, IMessageFilter
    {
        #region Client_Defines

        public delegate void AppendLogDelegate(string log, bool show = true); //声明一个代理
        /// <summary>
        /// Lets Remote_DisconnectGw re-post itself to the UI thread with BeginInvoke when it is
        /// called from another thread.
        /// </summary>
        public delegate void DisconnectGwDelegate(string gwSn); //声明一个代理
        private delegate void UpdateGwListDelegate(byte[] data, ushort dataLen); //声明一个代理

        /// <summary>
        /// Joined with SW_VER_NAME in the constructor to form the window title.
        /// </summary>
        private const string TITLE_NAME = "远程助手  V";
        private const string SW_VER_NAME = "1.2";
        /// <summary>
        /// Section and keys read from both config.ini and config_.ini by timerCheckVer_Tick; a
        /// missing key reads as 0, so it always counts as older than any positive remote code.
        /// </summary>
        private const string INI_VER_SECTION = "VERSION";
        private const string APP_VERCODE_KEY = "AppVerCode";
        private const string UPGRADE_VERCODE_KEY = "UpgradeVerCode";
        private const string UPGRADE_VERNAME_KEY = "UpgradeVerName";
        
        /// <summary>
        /// Taken from the working directory at startup, not from the executable's location, and
        /// always ends in a backslash so file names can be appended directly.
        /// </summary>
        private static string mRunDir = System.Environment.CurrentDirectory + "\\";

        //升级相关（HTTPS：下载的升级程序会被运行）
        private static string mUpgradeExeUrl = "https://updates.example/pcTools/upgrade/"; 
        /// <summary>
        /// Remote folder holding the app and its version INI; it is used to download the INI and is
        /// also passed to the upgrade program.
        /// </summary>
        private static string mAppUrl = "https://updates.example/pcTools/Remote/"; 
        private static string mUpgradeName = "upgrade.exe";
        private static string mAppName = "Remote.exe";
        private static string mIniName = "config.ini";
        /// <summary>
        /// Name given to the freshly downloaded INI, so the local config.ini keeps the installed
        /// versions until an update succeeds.
        /// </summary>
        private static string mIniName_ = "config_.ini";
        /// <summary>
        /// Created with the run directory; timerCheckVer_Tick then reads the downloaded files from
        /// mRunDir.
        /// </summary>
        private wyUpgrade.Upgrade mUpgrade = new wyUpgrade.Upgrade(mRunDir);
        /// <summary>
        /// 600000 ms is 10 minutes, the check period used after the first tick; the designer starts
        /// the timer at 3000 ms.
        /// </summary>
        private static int TIMER_INTERVAL = 600000;//自动升级定时器时间

        //客户端通信参数;
        private static int CLIENT_CONNECT_PORT = 60928; //连接端口
        private static int CLIENT_TIMEOUT = 30000; //通信超时
        private static int CLIENT_CONNECT_INTERVAL = 5000; //连接间隔
        private static int CLIENT_ONLINE_INTERVAL = 20000; //上线间隔
        private static int CLIENT_KEEPALIVE_INTERVAL = 10000; //心跳间隔
        private static int CLIENT_UPDATE_GATEWAY_INTERVAL = 32000; //获取网关列表
        private static int CLIENT_GET_VPN_ADDR_INTERVAL = 60000; //获取VPN地址
        private static int CLIENT_NET_BUF_LEN = 4096; //网络缓冲区长度

        //网络错误代码;
        private static string[] mErrString =
        {
            "成功。",                                                     //MSG_OK,                             //成功
	        "失败。",                                                     //MSG_FAILED,                         //失败
	        "失败，版本不一致。",                                         //MSG_VERSION_ERR,                    //版本不一致
	        "失败，账号或密码错误。",                                     //MSG_ACCOUNT_OR_PASSWORD_ERR,        //账号或密码错误
	        "重复登录。",                                                 //MSG_REPEAT_ONLINE,                  //重复登录
        };

        //客户端状态;
        private enum ClientState
        {
            Unconnect,      //未连接状态，需连接服务器
            Connected,      //已连接状态，需发送上线请求
            Online,         //在线状态，需发送心跳
            Offline,        //离线状态，需发送上线请求
            Disconnect,     //需断开连接
        };

        //客户端工作状态;
        enum ClientWorkState
        {
            Idle,           //空闲；
            Sended,         //已发送；
            Recved,         //已接收；
            Timeout,        //超时；
        };

        //客户端事件;
        [Flags]
        public enum ClientEvent
        {
            None = 0,               //无事件；
            Disconnect = 1,         //断开事件；
            UpdateGateway = 2,      //更新网关事件；
            Exit = 4,               //退出事件；
            ConnectVpn = 8,         //连接VPN事件；
            DisconnectVpn = 16,     //断开VPN事件；
            CheckVpnState = 32,     //VPN事件；
        };

        //网络信息;
        struct ClientNetInfo
        {
            public int recvLen;
            public byte[] recvBuf;
            public int sendLen;
            public byte[] sendBuf;
        };

        #endregion Client_Defines

        #region Gateway_Defines

        //服务端通信参数;
        private static int SERVER_LISTEN_PORT = 60944; //服务器端口

        //网关状态;
        public enum GwState
        {
            offline,        //离线状态；
            online,         //在线状态；
            connecting,     //正在连接；
            connected,      //已连接；
            disconnecting,  //正在断开；
            disconnected,   //已断开；
        };

        //网关状态名称;
        private static string[] mGwState =
        {
            "离线",   //offline,        //离线状态；
            "在线",   //online,         //在线状态；
            "正在连接",   //connecting,     //正在连接；
            "已连接",   //connected,      //已连接；
            "正在断开",   //disconnecting,  //正在断开；
            "已断开",   //disconnected,   //已断开；
        };

        /// <summary>
        /// One color per GwState value in declaration order, matching mGwState entry by entry, so a
        /// new state needs an entry in both arrays at the same position.
        /// </summary>
        private static Color[] mGwStateColor = 
        {
            Color.Red,   //offline,        //离线状态；
            Color.Green,   //online,         //在线状态；
            Color.Blue,   //connecting,     //正在连接；
            Color.Blue,   //connected,      //已连接；
            Color.Blue,   //disconnecting,  //正在断开；
            Color.Red,   //disconnected,   //已断开；
        };

        #endregion Gateway_Defines

        #region Form_Defines

        /// <summary>
        /// Windows INI file API from kernel32, used by the Profile_* helpers to read and write
        /// version codes.
        /// </summary>
        [DllImport("kernel32")]
        private static extern long WritePrivateProfileString(string section, string key, string val, string filePath);

        [DllImport("kernel32")]
        private static extern int GetPrivateProfileString(string section, string key, string defVal,
            System.Text.StringBuilder retVal, int size, string filePath);

        [DllImport("kernel32")]
        private static extern int GetPrivateProfileString(string section, string key, string defVal,
            Byte[] retVal, int size, string filePath);

        //重载CreateParams，使窗体双缓冲
        protected override CreateParams CreateParams
        {
            // Adds the WS_EX_COMPOSITED extended style (0x02000000), so Windows paints the form
            // and its child controls together off-screen, which cuts flicker when the grid and log
            // redraw.
            get
            {
                CreateParams cp = base.CreateParams;
                cp.ExStyle |= 0x02000000;
                return cp;
            }
        }

        #endregion Form_Defines

        #region Remote_Process

        /// <summary>
        /// Reached only when the program is started with the argument "install". It launches the
        /// virtual serial driver package only if VspcCtrl reports the driver missing, and picks the
        /// 64- or 32-bit VPN installer from the OS bitness. Installers are started by relative
        /// name, so they resolve against the working directory. Nothing waits for them before the
        /// app closes itself.
        /// </summary>
        private void Remote_Install()
        {
            //驱动是否存在
            VspcCtrl tmp = new VspcCtrl();
            if (tmp.mDriverOk == false)
            {
                Process.Start("virtual-serial-port-control.msi", "");
            }
            if (Environment.Is64BitOperatingSystem)
            {
                Process.Start("openvpn-2.3.6-x64.exe", "");
            }
            else
            {
                Process.Start("openvpn-2.3.6-x86.exe", "");
            }
            this.Close();
            Dispose(true);
            Application.Exit();
        }

        /// <summary>
        /// True only if the current Windows token is in the built-in Administrators role; the
        /// constructor refuses to continue without it.
        /// </summary>
        private bool Remote_IsAdmin()
        {
            WindowsIdentity wi = WindowsIdentity.GetCurrent();
            WindowsPrincipal wp = new WindowsPrincipal(wi);
            return wp.IsInRole(WindowsBuiltInRole.Administrator);
        }

        /// <summary>
        /// The order of calls matters. The "install" branch returns before any subsystem starts.
        /// Notify and Log start before the admin check, and Gateway_Init must succeed before the
        /// VPN and client start. If Gateway_Init returns false the driver package is launched and
        /// the app exits. If Client_Init returns false, the settings dialog is shown with the
        /// current values, and they are saved only when the user confirms.
        /// </summary>
        public Remote(string[] args)
        {
            InitializeComponent();
            CreateHandle(); //工作线程从一开始就通过BeginInvoke写日志

            if (args.Length > 0 && args[0].Equals("install"))
            {
                Remote_Install();
                return;
            }
            this.Text = TITLE_NAME + SW_VER_NAME;
            mConnectGwSn = "";

            Notify_Init();

            Log_Init();

            if (!Remote_IsAdmin())
            {
                MessageBox.Show("请以【管理员身份】运行此程序", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information);
                this.Close();
                Dispose(true);
                Application.Exit();
                return;
            }

            if (Gateway_Init() == false)
            {
                MessageBox.Show("未安装虚拟串口驱动，请安装后重新启动程序", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information);
                Process.Start("virtual-serial-port-control.msi", "");
                this.Close();
                Dispose(true);
                Application.Exit();
                return;
            }

            mOpenvpn = new Openvpn();
            Vpn_StartServer();

            if (Client_Init() == false)
            {
                Setting settingDlg = new Setting(this, mServerAddr, mAccount, mPassword);
                settingDlg.ShowDialog();
                if (settingDlg.mResult == true)
                {
                    Client_SaveConfig(settingDlg.mServer, settingDlg.mAccount, settingDlg.mPassword);
                }
            }
        }

        /// <summary>
        /// Hides the window first, then stops gateways, the VPN server, the VPN client and the
        /// server client. Logging is shut down last, after the other parts have stopped.
        /// </summary>
        private void Remote_AppExit()
        {
            this.Hide();
            Gateway_Deinit();
            Vpn_StopServer();
            mOpenvpn.Openvpn_Stop();
            Client_Deinit();
            Log_Deinit();
            this.Close();
            Dispose(true);
            Application.Exit();
        }

        /// <summary>
        /// Only a user close is turned into hide-to-tray; other close reasons, such as
        /// Application.Exit, are left to close the form.
        /// </summary>
        private void Remote_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                this.WindowState = FormWindowState.Minimized;
                notifyIcon1.Visible = true;
                this.Hide();
            }

        }

        /// <summary>
        /// The config is rewritten only when server, account or password actually changed; in that
        /// case a Disconnect event is queued before the new values are saved. Cancelling, or
        /// confirming without changes, leaves the current connection alone.
        /// </summary>
        private void btn_setting_Click(object sender, EventArgs e)
        {
            Setting settingDlg = new Setting(this, mServerAddr, mAccount, mPassword);
            settingDlg.ShowDialog();
            if (settingDlg.mResult == true)
            {
                if (!mServerAddr.Equals(settingDlg.mServer) || !mAccount.Equals(settingDlg.mAccount) || !mPassword.Equals(settingDlg.mPassword))
                {
                    Client_AddEvent(ClientEvent.Disconnect);
                    Client_SaveConfig(settingDlg.mServer, settingDlg.mAccount, settingDlg.mPassword);
                }
            }
        }

        private void btn_refresh_Click(object sender, EventArgs e)
        {
            Client_AddEvent(ClientEvent.UpdateGateway);
        }

        private void btn_help_Click(object sender, EventArgs e)
        {
            Process.Start(mRunDir + "网关配置手册.pdf");
        }

        private void btn_exit_Click(object sender, EventArgs e)
        {
            if(DialogResult.Yes == MessageBox.Show("确定退出吗？", "询问", MessageBoxButtons.YesNo, MessageBoxIcon.Question))
            {
                Remote_AppExit();
            }
        }

        /// <summary>
        /// Scans COM1 to COM254 and returns the first two names that SerialPort.GetPortNames does
        /// not report. For example, with COM1 and COM3 present it returns {"COM2","COM4"}. A slot
        /// stays "" if fewer than two free names are found, which Remote_ConnectGw checks for.
        /// </summary>
        public string[] Remote_Get2FreePort()
        {
            string[] sSerialPort = SerialPort.GetPortNames(); //获取当前系统中可用的串口
            string[] freePort = {"",""};
            int foundCnt = 0;
            string curPort = "COM1";
            bool freeFlag = true;

            for (int i = 1; i < 255; i++)
            {
                curPort = "COM" + i.ToString();
                freeFlag = true;
                foreach (string port in sSerialPort)
                {
                    if (curPort.Equals(port))
                    {
                        freeFlag = false;
                        break;
                    }
                }
                if (freeFlag)
                {
                    //此端口可用
                    freePort[foundCnt] = curPort;
                    foundCnt++;
                    if (foundCnt >= 2)
                    {
                        break;
                    }
                }
            }

            return freePort;
        }

        /// <summary>
        /// Runs on the UI thread and checks in turn for a connected VPN, a gateway that is not
        /// offline, no other connected device in the same subnet (Gateway_CheckNetIp), two free COM
        /// names, and successful virtual-port creation. Only then does it mark the row as
        /// connecting and queue ConnectVpn. It then polls Gateway_GetState every 500 ms up to 40
        /// times, about 20 seconds, blocking the UI while the wait dialog shows. The row index
        /// comes from SelectedRows[0], which works because the grid allows one selected full row.
        /// </summary>
        private void Remote_ConnectGw()
        {
            int waitCnt = 0;

            if (mOpenvpn.Openvpn_IsConnected() == false)
            {
                MessageBox.Show("正在准备连接VPN，请稍候再试。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            // The hidden "state" column holds the numeric GwState value, not the display text.
            byte state = Convert.ToByte(gw_list.CurrentRow.Cells["state"].Value.ToString());

            if (state == (byte)GwState.offline)
            {
                MessageBox.Show("设备不在线，无法连接。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            // Stored in the shared field so the ConnectVpn event handled elsewhere knows which
            // gateway to connect.
            mConnectGwSn = gw_list.CurrentRow.Cells["SN"].Value.ToString();

            if (Gateway_CheckNetIp(mConnectGwSn) == false)
            {
                MessageBox.Show("已有相同网段的设备连接，该设备无法再次连接。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }

            string[] freePorts = Remote_Get2FreePort();

            //可用端口号
            if (freePorts[0].Length == 0 || freePorts[1].Length == 0)
            {
                MessageBox.Show("没有可用端口。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information);
                return; //端口不足
            }

            //创建对应虚拟串口
            if (Gateway_CreateVcom(mConnectGwSn, freePorts[0], freePorts[1]) == false)
            {
                MessageBox.Show("创建虚拟串口失败。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information);
                return;
            }
            WaitDlg waitDlg = new WaitDlg(this.Location.X, this.Location.Y, this.ClientSize.Width, this.ClientSize.Height);
            waitDlg.Wait_Start(waitDlg);

            //设置设备列表指定网关状态为正在连接
            Gateway_SetListState(gw_list.SelectedRows[0].Index, GwState.connecting);

            //发出连接VPN请求
            Client_AddEvent(ClientEvent.ConnectVpn);

            while(Gateway_GetState(mConnectGwSn) != GwState.connected)
            {
                Thread.Sleep(500);
                if (++waitCnt >= 40)
                {
                    break;
                }
            }

            //判断VPN是否完成连接
            if (Gateway_GetState(mConnectGwSn) == GwState.connected)
            {
                Gateway_SetState(mConnectGwSn, GwState.connected);

                // The first free port is shown as the 485 port and the second as the 232 port, in
                // the order Remote_Get2FreePort found them and Gateway_CreateVcom received them.
                Gateway_SetListCellValue(gw_list.SelectedRows[0].Index, "rs485", freePorts[0]);
                Gateway_SetListCellValue(gw_list.SelectedRows[0].Index, "rs232", freePorts[1]);
                Gateway_SetListCellValue(gw_list.SelectedRows[0].Index, "option", "断开");
                Gateway_SetListState(gw_list.SelectedRows[0].Index, GwState.connected);

                //保存原路由，并将网关网段路由指向网关VPN地址
                string eth = Gateway_GetListCellValue(gw_list.SelectedRows[0].Index, "eth");
                string key = eth.Substring(0, eth.LastIndexOf(".") + 1) + "0";
                // The gateway currently routed for that network is looked up and stored with the
                // gateway before the route is deleted and re-added through the gateway's VPN
                // address.
                string coverIp = Route_GetGw(key);
                Gateway_SetCoverIp(mConnectGwSn, coverIp);

                Route_Delete(key);
                Route_Add(key, Gateway_GetVpnIp(mConnectGwSn));

                waitDlg.Wait_End();
                Log_AppendLog("已连接到网关。");
            }
            else
            {
                // On timeout the virtual ports are removed, the row goes back to "连接" with state
                // disconnected, and a gateway list refresh is queued.
                Gateway_DeleteVcom(mConnectGwSn);
                Gateway_SetListCellValue(gw_list.SelectedRows[0].Index, "rs485", "");
                Gateway_SetListCellValue(gw_list.SelectedRows[0].Index, "rs232", "");
                Gateway_SetListCellValue(gw_list.SelectedRows[0].Index, "option", "连接");
                Gateway_SetListState(gw_list.SelectedRows[0].Index, GwState.disconnected);
                Client_AddEvent(ClientEvent.UpdateGateway);

                waitDlg.Wait_End();
                MessageBox.Show("连接失败。", "提示", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// Can be called from any thread; off the UI thread it re-posts itself with BeginInvoke and
        /// returns at once. It finds the row by matching SN in mGwDataTable and uses that row's
        /// position as the grid index, so table order and grid order must match. Gateway_Disconnect
        /// is called at the end even when no row matched.
        /// </summary>
        private void Remote_DisconnectGw(string gwSn)
        {
            if (this.InvokeRequired)
            {
                //转到界面线程执行
                DisconnectGwDelegate wd = new DisconnectGwDelegate(Remote_DisconnectGw);    //创建代理，指定代理方法
                object[] objs = { gwSn };                                                   //参数
                this.BeginInvoke(wd, objs);                                                 //执行委托
                return;
            }

            int curIdx = 0;
            string key = "";
            foreach (DataRow row in mGwDataTable.Rows)
            {
                if (gwSn.Equals(row["SN"].ToString()))
                {
                    Gateway_SetListState(curIdx, GwState.disconnecting);

                    // Set before queuing DisconnectVpn so the event handler acts on this gateway.
                    mConnectGwSn = gwSn;

                    //发出断开VPN请求
                    Client_AddEvent(ClientEvent.DisconnectVpn);

                    Thread.Sleep(200);

                    string eth = Gateway_GetListCellValue(curIdx, "eth");
                    // Same /24 derivation as on connect, so the route added then is the one
                    // deleted here.
                    key = eth.Substring(0, eth.LastIndexOf(".") + 1) + "0";
                    Route_Delete(key);

                    // The route for the gateway's network is deleted before Gateway_ResetLastRoute
                    // runs, and the virtual ports are removed after it.
                    Gateway_ResetLastRoute(gwSn);

                    Gateway_DeleteVcom(gwSn);
                    Gateway_SetListCellValue(curIdx, "rs485", "");
                    Gateway_SetListCellValue(curIdx, "rs232", "");
                    Gateway_SetListCellValue(curIdx, "option", "连接");
                    Gateway_SetListState(curIdx, GwState.disconnected);

                    mLastUpdateGateway = 0;
                    break;
                }
                curIdx++;
            }

            Gateway_Disconnect(gwSn);
        }

        /// <summary>
        /// Reacts only to clicks in the option column. The button text chooses the action: "连接"
        /// starts the blocking connect, and any other text disconnects the current row's gateway by
        /// serial number.
        /// </summary>
        private void gw_list_CellContentClick(object sender, DataGridViewCellEventArgs e)
        {
            if (e.ColumnIndex == gw_list.Columns["option"].Index)
            {
                string tmp = gw_list.CurrentRow.Cells["option"].Value.ToString();
                if (tmp.Equals("连接"))
                {
                    Remote_ConnectGw();
                }
                else
                {
                    Gateway_Disconnect(gw_list.CurrentRow.Cells["SN"].Value.ToString());
                }
            }
        }
        #endregion Remote_Process

        #region Notify_Process

        /// <summary>
        /// Registered by Notify_Init through Application.AddMessageFilter, so it sees messages
        /// before any control does. Returning true consumes the message; every other message
        /// returns false and is delivered normally.
        /// </summary>
        public bool PreFilterMessage(ref Message msg)
        {
            if (msg.Msg == 0xb0b0) //0xb0b0是一个自定义编号，根据其中一个自定义消息来判断是否点了icon区域
            {
                if (this.WindowState == FormWindowState.Minimized)
                {
                    notifyIcon1.Visible = false;
                    this.Show();
                    this.WindowState = FormWindowState.Normal;
                    this.Focus();
                }
                return true;
            }

            return false;
        }

        public void Notify_Show(object sender, EventArgs e)
        {
            //Mono下隐藏的窗口报告为Normal，所以也看是否隐藏
            if (this.WindowState == FormWindowState.Minimized || !this.Visible)
            {
                notifyIcon1.Visible = false;
                this.Show();
                this.WindowState = FormWindowState.Normal;
                this.Focus();
            }
        }

        public void Notify_Exit(object sender, EventArgs e)
        {
            Remote_AppExit();
            return;
        }

        /// <summary>
        /// Builds the tray context menu with an Open item and an Exit item; Exit is the default
        /// item and ends the app through Remote_AppExit.
        /// </summary>
        private void Notify_Init()
        {
            Application.AddMessageFilter(this);

            //定义右键菜单内容;
            MenuItem[] item = new MenuItem[2];
            item[0] = new MenuItem();
            item[0].Text = " 打 开";
            item[0].Click += new System.EventHandler(Notify_Show);
            item[1] = new MenuItem();
            item[1].Text = " 退 出";
            item[1].Click += new System.EventHandler(Notify_Exit);
            item[1].DefaultItem = true; //最后一个菜单默认为退出
            ContextMenu notifyMenu = new ContextMenu(item);
            notifyIcon1.ContextMenu = notifyMenu;
        }

        private void NotifyIcon1_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            notifyIcon1.Visible = false;
            this.Show();
            this.WindowState = FormWindowState.Normal;
            this.Focus();
        }
        #endregion Notify_Process

        #region Profile_Process

        /// <summary>
        /// Looks in HKLM's Run key for a value named after the executable's file name. It returns
        /// false if the executable path does not exist, the key is missing, or any exception
        /// occurs, since the catch is empty.
        /// </summary>
        private bool ReadRegistry()
        {
            bool found = false;
            String applicationPath = Application.ExecutablePath;
            try
            {
                if (File.Exists(applicationPath) == false)
                {
                    return found;
                }

                String applicationName = System.IO.Path.GetFileName(applicationPath);
                Microsoft.Win32.RegistryKey key;
                key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(
                    "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run", true);
                if (key != null)
                {
                    //找到项，执行相应操作
                    if (key.GetValue(applicationName) != null)
                    {
                        found = true;
                    }
                    key.Close();
                }
            }
            catch
            {
            }

            return found;
        }

        /// <summary>
        /// Creates the Run key if needed, then adds a value with the executable path for autoRun or
        /// deletes it otherwise. An existing value is never overwritten. It returns autoRun on
        /// success; on any exception, such as missing rights to HKLM, it shows a message and
        /// returns false.
        /// </summary>
        private bool WriteRegistry(bool autoRun)
        {
            bool found = false;
            String applicationPath = Application.ExecutablePath;
            try
            {
                if (File.Exists(applicationPath) == false)
                {
                    return found;
                }

                String applicationName = System.IO.Path.GetFileName(applicationPath);
                Microsoft.Win32.RegistryKey key;
                key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(
                    "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run", true);

                if (key == null)
                {
                    //创建项;
                    key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(
                        "SOFTWARE\\Microsoft\\Windows\\CurrentVersion\\Run");
                }

                if (autoRun)
                {
                    if (key.GetValue(applicationName) == null)
                    {
                        key.SetValue(applicationName, applicationPath);
                    }
                }
                else
                {
                    if (key.GetValue(applicationName) != null)
                    {
                        key.DeleteValue(applicationName, false);
                    }
                }
                found = autoRun;
                key.Close();
            }
            catch
            {
                MessageBox.Show("权限不够，请使用管理员权限打开程序", "提示", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            return found;
        }

        /// <summary>
        /// Reads at most 200 characters, as Windows truncates longer values. Text that int.TryParse
        /// rejects, such as "1.2", also yields 0.
        /// </summary>
        private int Profile_ReadIntValue(string section, string key, string filePath)
        {
            StringBuilder temp = new StringBuilder(200);
            GetPrivateProfileString(section, key, "", temp, 200, filePath);
            int value;
            int.TryParse(temp.ToString(), out value); //缺少或为空时为0
            return value;
        }

        private void Profile_WriteIntValue(string section, string key, int value, string filePath)
        {
            WritePrivateProfileString(section, key, value.ToString(), filePath);
        }

        private string Profile_ReadStringValue(string section, string key, string filePath)
        {
            StringBuilder temp = new StringBuilder(200);
            GetPrivateProfileString(section, key, "", temp, 200, filePath);
            return temp.ToString();
        }

        private void Profile_WriteStringValue(string section, string key, string value, string filePath)
        {
            WritePrivateProfileString(section, key, value, filePath);
        }
        #endregion Profile_Process

        #region Upgrade_Process
        //启动升级进程
        private void StartUpgradeProcess()
        {
            // The upgrade program receives one pipe-separated argument: app URL, app name, local
            // INI name and downloaded INI name. The client exits right after starting it.
            string arg = (mAppUrl + "|" + mAppName + "|" + mIniName + "|" + mIniName_);
            Process.Start(mRunDir + mUpgradeName, arg);

            //退出客户端;
            Remote_AppExit();
        }

        //定时检查更新处理
        private void timerCheckVer_Tick(object sender, EventArgs e)
        {
            // The timer is stopped while the handler runs, so a slow download or an open prompt
            // never overlaps the next tick.
            timerCheckVer.Stop();

            //下载最新的config文件
            if (mUpgrade.Upgrade_Download(mAppUrl, mIniName, mIniName_) == true)
            {
                // On a first run without a local config.ini, the downloaded copy becomes the local
                // one, so the version codes compare equal and no update starts.
                if (!System.IO.File.Exists(mRunDir + mIniName))
                {
                    System.IO.File.Copy(mRunDir + mIniName_, mRunDir + mIniName, true);
                }

                int tmpUpgradeVer = Profile_ReadIntValue(INI_VER_SECTION, UPGRADE_VERCODE_KEY, mRunDir + mIniName);
                int newUpgradeVer = Profile_ReadIntValue(INI_VER_SECTION, UPGRADE_VERCODE_KEY, mRunDir + mIniName_);

                // The upgrade program is replaced first, and its version code and name are written
                // to the local INI only after its download succeeded, so a failed download is
                // retried on the next tick.
                if (tmpUpgradeVer < newUpgradeVer)
                {
                    //下载新的升级程序，成功后修改本地升级程序版本
                    if (mUpgrade.Upgrade_Download(mUpgradeExeUrl, mUpgradeName, mUpgradeName))
                    {
                        Profile_WriteIntValue(INI_VER_SECTION, UPGRADE_VERCODE_KEY, newUpgradeVer, mRunDir + mIniName);
                        Profile_WriteStringValue(INI_VER_SECTION, UPGRADE_VERNAME_KEY, Profile_ReadStringValue(INI_VER_SECTION, UPGRADE_VERNAME_KEY, mRunDir + mIniName_), mRunDir + mIniName);
                    }
                }

                int tmpAppVer = Profile_ReadIntValue(INI_VER_SECTION, APP_VERCODE_KEY, mRunDir + mIniName);
                int newAppVer = Profile_ReadIntValue(INI_VER_SECTION, APP_VERCODE_KEY, mRunDir + mIniName_);

                // The prompt appears only while the interval is not yet TIMER_INTERVAL, which is
                // the first tick 3 seconds after start. Later ticks still refresh the upgrade
                // program but never offer the app upgrade. Declining leaves the local AppVerCode
                // unchanged.
                if (tmpAppVer < newAppVer)
                {
                    if (timerCheckVer.Interval != TIMER_INTERVAL)
                    {
                        if (DialogResult.Yes == MessageBox.Show("发现新版本，是否立即升级？", "询问", MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                        {
                            StartUpgradeProcess();
                        }
                    }
                }
             }

            timerCheckVer.Interval = TIMER_INTERVAL;
            timerCheckVer.Start();
        }
        #endregion Upgrade_Process

        #region Route_Process

        /// <summary>
        /// Runs route.exe hidden with the given arguments and waits for it to exit; the redirected
        /// output is never read.
        /// </summary>
        private void routeProcess(string routeArgs)
        {
            Process p = new Process();
            p.StartInfo.FileName = "route.exe";
            p.StartInfo.Arguments = routeArgs;
            p.StartInfo.UseShellExecute = false;
            p.StartInfo.RedirectStandardOutput = true;
            p.StartInfo.RedirectStandardError = true;
            p.StartInfo.CreateNoWindow = true;
            p.Start();

            p.WaitForExit();
            p.Close();
        }

        public void Route_Add(string dstNet, string nextIp)
        {
            string routeArgs = "add " + dstNet + " mask 255.255.255.0 " + nextIp;
            routeProcess(routeArgs);
        }

        public void Route_Delete(string dstNet)
        {
            string routeArgs = "delete " + dstNet;
            routeProcess(routeArgs);

        }

        private string routeGetGw(string cmdOut, string dstNet)
        {
            string gwIp = "";
            string maskAddr = "255.255.255.0";
            int size = 0;
            int idx = 0;
            //截取dstNet开始到结束的数据
            int netIdx = cmdOut.LastIndexOf(dstNet);
            if (netIdx < 0)
            {
                return gwIp;
            }
            cmdOut = cmdOut.Substring(netIdx);

            //截取mask地址到结束的数据
            cmdOut = cmdOut.Substring(cmdOut.IndexOf(maskAddr) + maskAddr.Length);

            foreach (var item in cmdOut)
            {
                if ((item == '1') || (item == '2'))
                {
                    cmdOut = cmdOut.Substring(size);
                    idx = cmdOut.IndexOf(" ");
                    gwIp = cmdOut.Substring(0, idx);
                    break;
                }
                size++;
            }

            return gwIp;

        }

        public string Route_GetGw(string dstNet)
        {
            string routeArgs = "print " + dstNet;
            string defaultNextIp = "";
            Process p = new Process();
            p.StartInfo.FileName = "route.exe";
            p.StartInfo.Arguments = routeArgs;
            p.StartInfo.UseShellExecute = false;
            p.StartInfo.RedirectStandardOutput = true;
            p.StartInfo.RedirectStandardError = true;
            p.StartInfo.CreateNoWindow = true;
            p.Start();

            // Output is read to the end before WaitForExit, so route.exe can never block on a full
            // output pipe while this side waits for it to exit.
            string sOut = p.StandardOutput.ReadToEnd();

            defaultNextIp = routeGetGw(sOut, dstNet);

            //等待程序执行完退出进程
            p.WaitForExit();
            p.Close();

            return defaultNextIp;

        }
        #endregion Route_Process

        #region Windows_Auto_Gen

        /// <summary> 
        /// 必需的设计器变量。
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Timer timerCheckVer;
        public System.Windows.Forms.NotifyIcon notifyIcon1;
        private System.Windows.Forms.ContextMenuStrip contextMenuStrip1;
        private System.Windows.Forms.Button btn_refresh;
        private System.Windows.Forms.Button btn_setting;
        private System.Windows.Forms.Button btn_exit;
        private System.Windows.Forms.StatusStrip statusStrip1;
        private System.Windows.Forms.ToolStripStatusLabel toolStripStatusLabel1;
        private System.Windows.Forms.SplitContainer splitContainer1;
        private System.Windows.Forms.DataGridView gw_list;
        private System.Windows.Forms.TextBox logs;
        private System.Windows.Forms.DataGridViewTextBoxColumn gwID;
        private System.Windows.Forms.DataGridViewTextBoxColumn state;
        private System.Windows.Forms.DataGridViewTextBoxColumn name;
        private System.Windows.Forms.DataGridViewTextBoxColumn SN;
        private System.Windows.Forms.DataGridViewTextBoxColumn eth;
        private System.Windows.Forms.DataGridViewTextBoxColumn rs485;
        private System.Windows.Forms.DataGridViewTextBoxColumn rs232;
        private System.Windows.Forms.DataGridViewTextBoxColumn stateShow;
        private System.Windows.Forms.DataGridViewTextBoxColumn time;
        private System.Windows.Forms.DataGridViewButtonColumn option;
        private Button btn_help;

        /// <summary> 
        /// 清理所有正在使用的资源。
        /// </summary>
        /// <param name="disposing">如果应释放托管资源，为 true；否则为 false。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
                // components.Dispose runs first, then the tray icon is disposed explicitly, both
                // only when disposing is true.
                notifyIcon1.Dispose(); //Mono的NotifyIcon(IContainer)不加入components；未释放的托盘图标在退出时由终结器线程移除，会卡死或崩溃
            }
            base.Dispose(disposing);
        }

        #region Windows 窗体设计器生成的代码

        /// <summary> 
        /// 设计器支持所需的方法 - 不要
        /// 使用代码编辑器修改此方法的内容。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Remote));
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            this.timerCheckVer = new System.Windows.Forms.Timer(this.components);
            this.notifyIcon1 = new System.Windows.Forms.NotifyIcon(this.components);
            this.statusStrip1 = new System.Windows.Forms.StatusStrip();
            this.toolStripStatusLabel1 = new System.Windows.Forms.ToolStripStatusLabel();
            this.contextMenuStrip1 = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.gw_list = new System.Windows.Forms.DataGridView();
            this.gwID = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.state = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.name = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.SN = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.eth = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.rs485 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.rs232 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.stateShow = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.time = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.option = new System.Windows.Forms.DataGridViewButtonColumn();
            this.logs = new System.Windows.Forms.TextBox();
            this.btn_help = new System.Windows.Forms.Button();
            this.btn_refresh = new System.Windows.Forms.Button();
            this.btn_setting = new System.Windows.Forms.Button();
            this.btn_exit = new System.Windows.Forms.Button();
            this.statusStrip1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gw_list)).BeginInit();
            this.SuspendLayout();
            // 
            // timerCheckVer
            // 
            this.timerCheckVer.Enabled = true;
            this.timerCheckVer.Interval = 3000;
            this.timerCheckVer.Tick += new System.EventHandler(this.timerCheckVer_Tick);
            // 
            // notifyIcon1
            // 
            this.notifyIcon1.Icon = ((System.Drawing.Icon)(resources.GetObject("notifyIcon1.Icon")));
            this.notifyIcon1.Text = "双击打开";
            this.notifyIcon1.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.NotifyIcon1_MouseDoubleClick);
            // 
            // statusStrip1
            // 
            this.statusStrip1.AutoSize = false;
            this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripStatusLabel1});
            this.statusStrip1.Location = new System.Drawing.Point(0, 539);
            this.statusStrip1.Name = "statusStrip1";
            this.statusStrip1.Size = new System.Drawing.Size(884, 22);
            this.statusStrip1.TabIndex = 14;
            // 
            // toolStripStatusLabel1
            // 
            this.toolStripStatusLabel1.Name = "toolStripStatusLabel1";
            this.toolStripStatusLabel1.Size = new System.Drawing.Size(0, 17);
            // 
            // contextMenuStrip1
            // 
            this.contextMenuStrip1.Name = "contextMenuStrip1";
            this.contextMenuStrip1.Size = new System.Drawing.Size(61, 4);
            // 
            // splitContainer1
            // 
            this.splitContainer1.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.splitContainer1.Location = new System.Drawing.Point(1, 68);
            this.splitContainer1.Name = "splitContainer1";
            this.splitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this.gw_list);
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this.logs);
            this.splitContainer1.Size = new System.Drawing.Size(882, 468);
            this.splitContainer1.SplitterDistance = 290;
            this.splitContainer1.SplitterWidth = 6;
            this.splitContainer1.TabIndex = 16;
            // 
            // gw_list
            // 
            this.gw_list.AllowUserToAddRows = false;
            this.gw_list.AllowUserToResizeRows = false;
            this.gw_list.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.gw_list.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.gw_list.BackgroundColor = System.Drawing.SystemColors.Control;
            this.gw_list.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.gw_list.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.gwID,
            this.state,
            this.name,
            this.SN,
            this.eth,
            this.rs485,
            this.rs232,
            this.stateShow,
            this.time,
            this.option});
            this.gw_list.GridColor = System.Drawing.SystemColors.Control;
            this.gw_list.Location = new System.Drawing.Point(2, 3);
            this.gw_list.MultiSelect = false;
            this.gw_list.Name = "gw_list";
            this.gw_list.ReadOnly = true;
            this.gw_list.RowHeadersVisible = false;
            this.gw_list.RowTemplate.Height = 23;
            this.gw_list.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.gw_list.Size = new System.Drawing.Size(879, 284);
            this.gw_list.TabIndex = 1;
            this.gw_list.TabStop = false;
            this.gw_list.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.gw_list_CellContentClick);
            this.gw_list.CellFormatting += new System.Windows.Forms.DataGridViewCellFormattingEventHandler(Gateway_ListCellFormatting);
            // 
            // gwID
            // 
            this.gwID.DataPropertyName = "gwID";
            this.gwID.HeaderText = "网关ID";
            this.gwID.Name = "gwID";
            this.gwID.ReadOnly = true;
            this.gwID.Visible = false;
            // 
            // state
            // 
            this.state.DataPropertyName = "state";
            this.state.HeaderText = "状态";
            this.state.Name = "state";
            this.state.ReadOnly = true;
            this.state.Visible = false;
            // 
            // name
            // 
            this.name.DataPropertyName = "name";
            this.name.FillWeight = 81.62529F;
            this.name.HeaderText = "网关名称";
            this.name.MaxInputLength = 16;
            this.name.Name = "name";
            this.name.ReadOnly = true;
            // 
            // SN
            // 
            this.SN.DataPropertyName = "SN";
            this.SN.FillWeight = 81.62529F;
            this.SN.HeaderText = "序列号";
            this.SN.Name = "SN";
            this.SN.ReadOnly = true;
            // 
            // eth
            // 
            this.eth.DataPropertyName = "eth";
            this.eth.FillWeight = 82.35258F;
            this.eth.HeaderText = "以太网口";
            this.eth.Name = "eth";
            this.eth.ReadOnly = true;
            // 
            // rs485
            // 
            this.rs485.DataPropertyName = "rs485";
            this.rs485.FillWeight = 81.62529F;
            this.rs485.HeaderText = "485口";
            this.rs485.Name = "rs485";
            this.rs485.ReadOnly = true;
            // 
            // rs232
            // 
            this.rs232.DataPropertyName = "rs232";
            this.rs232.FillWeight = 81.62529F;
            this.rs232.HeaderText = "232口";
            this.rs232.Name = "rs232";
            this.rs232.ReadOnly = true;
            // 
            // stateShow
            // 
            this.stateShow.DataPropertyName = "stateShow";
            this.stateShow.FillWeight = 81.62529F;
            this.stateShow.HeaderText = "状态";
            this.stateShow.Name = "stateShow";
            this.stateShow.ReadOnly = true;
            this.stateShow.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            // 
            // time
            // 
            this.time.DataPropertyName = "time";
            this.time.HeaderText = "更新时间";
            this.time.Name = "time";
            this.time.ReadOnly = true;
            this.time.Visible = false;
            // 
            // option
            // 
            this.option.DataPropertyName = "option";
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter;
            dataGridViewCellStyle1.NullValue = "连接";
            this.option.DefaultCellStyle = dataGridViewCellStyle1;
            this.option.FillWeight = 46.32302F;
            this.option.HeaderText = "操作";
            this.option.Name = "option";
            this.option.ReadOnly = true;
            this.option.Text = "";
            // 
            // logs
            // 
            this.logs.AcceptsReturn = true;
            this.logs.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.logs.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.logs.Location = new System.Drawing.Point(2, 2);
            this.logs.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.logs.Multiline = true;
            this.logs.Name = "logs";
            this.logs.ReadOnly = true;
            this.logs.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.logs.Size = new System.Drawing.Size(879, 166);
            this.logs.TabIndex = 1;
            // 
            // btn_help
            // 
            this.btn_help.BackColor = System.Drawing.Color.Transparent;
            this.btn_help.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.btn_help.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control;
            this.btn_help.FlatAppearance.BorderSize = 0;
            this.btn_help.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(192, 192, 255);
            this.btn_help.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLight;
            this.btn_help.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btn_help.Image = global::Remote.Properties.Resources.help;
            this.btn_help.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btn_help.Location = new System.Drawing.Point(138, 2);
            this.btn_help.Name = "btn_help";
            this.btn_help.Size = new System.Drawing.Size(59, 60);
            this.btn_help.TabIndex = 17;
            this.btn_help.Text = " 帮助";
            this.btn_help.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btn_help.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btn_help.UseVisualStyleBackColor = false;
            this.btn_help.Click += new System.EventHandler(this.btn_help_Click);
            // 
            // btn_refresh
            // 
            this.btn_refresh.BackColor = System.Drawing.Color.Transparent;
            this.btn_refresh.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.btn_refresh.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control;
            this.btn_refresh.FlatAppearance.BorderSize = 0;
            this.btn_refresh.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(192, 192, 255);
            this.btn_refresh.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLight;
            this.btn_refresh.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btn_refresh.Image = global::Remote.Properties.Resources.refresh;
            this.btn_refresh.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btn_refresh.Location = new System.Drawing.Point(70, 3);
            this.btn_refresh.Name = "btn_refresh";
            this.btn_refresh.Size = new System.Drawing.Size(59, 60);
            this.btn_refresh.TabIndex = 12;
            this.btn_refresh.Text = " 刷新";
            this.btn_refresh.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btn_refresh.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btn_refresh.UseVisualStyleBackColor = false;
            this.btn_refresh.Click += new System.EventHandler(this.btn_refresh_Click);
            // 
            // btn_setting
            // 
            this.btn_setting.BackColor = System.Drawing.Color.Transparent;
            this.btn_setting.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.btn_setting.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control;
            this.btn_setting.FlatAppearance.BorderSize = 0;
            this.btn_setting.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(192, 192, 255);
            this.btn_setting.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLight;
            this.btn_setting.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btn_setting.Image = global::Remote.Properties.Resources.setting;
            this.btn_setting.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btn_setting.Location = new System.Drawing.Point(2, 2);
            this.btn_setting.Name = "btn_setting";
            this.btn_setting.Size = new System.Drawing.Size(59, 60);
            this.btn_setting.TabIndex = 11;
            this.btn_setting.Text = "设置";
            this.btn_setting.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btn_setting.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btn_setting.UseVisualStyleBackColor = false;
            this.btn_setting.Click += new System.EventHandler(this.btn_setting_Click);
            // 
            // btn_exit
            // 
            this.btn_exit.BackColor = System.Drawing.Color.Transparent;
            this.btn_exit.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center;
            this.btn_exit.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control;
            this.btn_exit.FlatAppearance.BorderSize = 0;
            this.btn_exit.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(192, 192, 255);
            this.btn_exit.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.ControlLight;
            this.btn_exit.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btn_exit.Image = global::Remote.Properties.Resources.exit;
            this.btn_exit.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.btn_exit.Location = new System.Drawing.Point(206, 2);
            this.btn_exit.Name = "btn_exit";
            this.btn_exit.Size = new System.Drawing.Size(59, 60);
            this.btn_exit.TabIndex = 10;
            this.btn_exit.Text = "退出";
            this.btn_exit.TextAlign = System.Drawing.ContentAlignment.BottomCenter;
            this.btn_exit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText;
            this.btn_exit.UseVisualStyleBackColor = false;
            this.btn_exit.Click += new System.EventHandler(this.btn_exit_Click);
            // 
            // Remote
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 14F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(884, 561);
            this.Controls.Add(this.btn_help);
            this.Controls.Add(this.splitContainer1);
            this.Controls.Add(this.statusStrip1);
            this.Controls.Add(this.btn_refresh);
            this.Controls.Add(this.btn_setting);
            this.Controls.Add(this.btn_exit);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MinimumSize = new System.Drawing.Size(900, 600);
            this.Name = "Remote";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Remote_FormClosing);
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.Panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
            this.splitContainer1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gw_list)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion
        #endregion Windows_Auto_Gen
    }
}
