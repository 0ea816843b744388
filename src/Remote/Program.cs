using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Diagnostics;

using DevExpress.LookAndFeel;

namespace Remote
{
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
