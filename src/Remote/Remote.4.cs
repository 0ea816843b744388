using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Net.Sockets;

using System.Diagnostics;
using System.Reflection;

using System.Threading;

using lormeRex;
using wyVspc;
using wyLog;
using wyTcpClient;
using wyOpenvpn;

using DevExpress.XtraEditors;
using DevExpress.LookAndFeel;
using DevExpress.UserSkins;
using DevExpress.Skins;

namespace Remote
{
    //public class///////////////////////////////////////////////////
    public class GatewayInfo
    {
        public uint id;
        public string name;
        public string sn;
        public string ethip;
        public string coverip;

        public Remote.GwState state;

        public string vpnIp;       //net addr //接入网关的VPN网络地址
        public Socket vpnSocket;   //vpn connect socket;

        public Vspc com485;
        public Vspc com232;

        public GatewayInfo(uint gwId, string gwName, string gwSn, string gwEthip, Remote.GwState gwState, VspcRecvCallBack recvCb)
        {
            this.id = gwId;
            this.name = gwName;
            this.sn = gwSn;
            this.ethip = gwEthip;
            this.coverip = "";

            this.state = gwState;

            this.vpnIp = "";
            this.vpnSocket = null;

            com485 = new Vspc(recvCb, gwSn, (int)wyVspc.InterfaceType.IF_RS485);   
            com232 = new Vspc(recvCb, gwSn, (int)wyVspc.InterfaceType.IF_RS232); 
        }//end public GatewayInfo(...)

    }//end class GatewayInfo

    public class WaitDlg : DevExpress.XtraEditors.XtraForm
    {
        public delegate bool waitingFunc(object obj);

        private System.Threading.Thread waitThread = null;

        public bool waitExit = false;
        public int mParentX;
        public int mParentY;
        public int mParentW;
        public int mParentH;

        private System.ComponentModel.IContainer components = null;
        public System.Windows.Forms.Label label_gif;

        public WaitDlg(int x, int y, int w, int h)
        {
            InitializeComponent();
            mParentX = x;
            mParentY = y;
            mParentW = w;
            mParentH = h;
        }//end public WaitDlg(int x,int y,int w,int h)

        private void WaitDlg_Load(object sender, EventArgs e)
        {
            this.Location = new Point(mParentX + (mParentW - this.Width) / 2, mParentY + (mParentH - this.Height) / 2);
        }

        public void Wait_End()
        {
            waitExit = true;
            while (true == waitThread.IsAlive)
            {
                System.Threading.Thread.Sleep(120);
            }
        }//end public void wait_End()

        public void Wait_Start(WaitDlg obj)
        {
            waitThread = new System.Threading.Thread(new System.Threading.ParameterizedThreadStart(obj.Wait_Thread));
            waitThread.IsBackground = true;
            waitThread.Start(obj);
        }//end public void wait_Start(WaitDlg obj)

        public bool Wait_Cartoon(object obj)
        {
            bool ret = false;
            WaitDlg waitDlg = (WaitDlg)obj;

            if (waitDlg.label_gif.InvokeRequired)
            {
                waitingFunc func = new waitingFunc(waitDlg.Wait_Cartoon);
                waitDlg.Invoke(func, new object[] { waitDlg });
            }
            else
            {
                waitDlg.label_gif.Refresh();
                if (waitDlg.waitExit)
                {
                    waitDlg.Close();
                    ret = true;
                }
            }
            return ret;
        }//end public bool wait_Cartoon(object obj)

        public void Wait_Thread(object obj)
        {
            WaitDlg waitDlg = (WaitDlg)obj;

            waitDlg.Show();

            while (true)
            {
                if (Wait_Cartoon(obj))
                {
                    return;
                }

                System.Threading.Thread.Sleep(100);
            }

        }//end public void wait_Thread(object obj)

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.label_gif = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // label_gif
            // 
            this.label_gif.BackColor = System.Drawing.Color.Transparent;
            this.label_gif.Cursor = System.Windows.Forms.Cursors.WaitCursor;
            this.label_gif.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label_gif.Font = new System.Drawing.Font("Tahoma", 9F);
            this.label_gif.Image = global::Remote.Properties.Resources.waiting;
            this.label_gif.Location = new System.Drawing.Point(0, 0);
            this.label_gif.Margin = new System.Windows.Forms.Padding(0);
            this.label_gif.Name = "label_gif";
            this.label_gif.Size = new System.Drawing.Size(98, 98);
            this.label_gif.TabIndex = 1;
            this.label_gif.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // WaitDlg
            // 
            this.Appearance.BackColor = System.Drawing.Color.White;
            this.Appearance.Options.UseBackColor = true;
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 14F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.ClientSize = new System.Drawing.Size(98, 98);
            this.ControlBox = false;
            this.Controls.Add(this.label_gif);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "WaitDlg";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.TopMost = true;
            this.Load += new System.EventHandler(this.WaitDlg_Load);
            this.ResumeLayout(false);
        }
    }//end public class WaitDlg

    //static Class///////////////////////////////////////////
    static class Program
    {
        [DllImport("user32.dll", EntryPoint = "PostThreadMessage")]
        public static extern bool PostThreadMessage(int threadId, uint msg, IntPtr wParam, IntPtr lParam);

        /// <summary>
        /// 应用程序的主入口点。
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            
            DevExpress.UserSkins.BonusSkins.Register();
            DevExpress.Skins.SkinManager.EnableFormSkins();
            UserLookAndFeel.Default.SetSkinStyle("DevExpress Style");

            // Code statement for single instance check  
            Process thisProc = RunningInstance();

            if (thisProc == null)
            {
                // Run your application normally; the form is already disposed when its constructor
                // ended the program (install, no administrator, no serial port driver).
                Remote mainForm = new Remote(args);
                if (!mainForm.IsDisposed)
                {
                    Application.Run(mainForm);
                }
            }
            else
            {
                // Call procedure that communicates with the running instance of the application  
                HandleRunningInstance(thisProc);
            }
 
        }//static void Main()


        // function RunningInstance()        
        static Process RunningInstance()
        {
            Process thisProc = Process.GetCurrentProcess();
            Process[] arrProcesses;
            arrProcesses = Process.GetProcessesByName(thisProc.ProcessName);

            foreach (Process p in arrProcesses)
            {
                if (p.Id != thisProc.Id)
                {
                    if (System.Reflection.Assembly.GetExecutingAssembly().Location.
                                                    Replace("/", "\\") == p.MainModule.FileName)
                        return p;
                }
            }
            return null;
        }//end static Process RunningInstance()

        // function HandleRunningInstance procedure that communicates with the running instance          
        static void HandleRunningInstance(Process instance)
        {  
            Process[] processes = Process.GetProcessesByName(instance.ProcessName);
            Process curProc = System.Diagnostics.Process.GetCurrentProcess();
  
            if (processes.Length > 0)  
            {  
                int threadid;

                if (processes[0].Id == curProc.Id) 
                { 
                    System.Diagnostics.Process process = System.Diagnostics.Process.GetProcessById(processes[1].Id);
                    threadid = process.Threads[0].Id;
                }
                else 
                { 
                    System.Diagnostics.Process process = System.Diagnostics.Process.GetProcessById(processes[0].Id);
                    threadid = process.Threads[0].Id;
                }  

                Program.PostThreadMessage(threadid, 0xB0B0, IntPtr.Zero, IntPtr.Zero);
            } 

        }//end static void HandleRunningInstance(Process instance)
    }
}
